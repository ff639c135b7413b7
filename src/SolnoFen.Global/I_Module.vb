''' <summary>
''' Contract of every module that the host loads.
''' </summary>
Public Interface I_Module
    ReadOnly Property ModuleId As String
    ReadOnly Property ModuleRev As String
    ReadOnly Property NeedsHostRev As String
    ReadOnly Property Description As String
    ReadOnly Property Website As String
    Sub Attach(broker As I_Broker)
    Sub Launch(access As C_Access)
    Sub ApplyAccess(access As C_Access)
    Sub Retire()
    Function Capabilities() As List(Of String)
End Interface
