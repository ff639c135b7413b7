''' <summary>
''' Exposes a single entry point taking the Inventor application and an add-in identifier.
''' </summary>
Friend Module Licenser
    Friend Sub S_Start_BMLicenserFromInternal(app As Inventor.Application, addInId As String)

    End Sub

End Module
