Partial Friend NotInheritable Class TextValues

    Private _firstText As String
    Private _secondText As String
    Private _thirdText As String
    Private _fourthText As String

    ''' <summary>
    ''' Values start as empty strings, never Nothing, so callers can use them without null checks.
    ''' </summary>
    Public Sub New()
        FirstText = String.Empty
        SecondText = String.Empty
        ThirdText = String.Empty
        FourthText = String.Empty
    End Sub

End Class
