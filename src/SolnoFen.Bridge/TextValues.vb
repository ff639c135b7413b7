Partial Friend NotInheritable Class TextValues

    ''' <summary>
    ''' Each backing field is read and written only through its matching property below.
    ''' </summary>
    Private _firstText As String
    Private _secondText As String
    Private _thirdText As String
    Private _fourthText As String

    ''' <summary>
    ''' Values start as empty strings, never Nothing, so callers can use them without null checks.
    ''' </summary>
    Public Sub New()
        ' The constructor assigns through the properties, so any logic later added to a setter
        ' also runs for these starting values.
        FirstText = String.Empty
        SecondText = String.Empty
        ThirdText = String.Empty
        FourthText = String.Empty
    End Sub

    ''' <summary>
    ''' Friend, so only code in this assembly can read or replace the value.
    ''' </summary>
    Friend Property FirstText As String
        Get
            Return _firstText
        End Get
        Set(value As String)
            ' The value is stored unchanged, with no trimming or conversion.
            _firstText = value
        End Set
    End Property

    Friend Property SecondText As String
        Get
            Return _secondText
        End Get
        Set(value As String)
            _secondText = value
        End Set
    End Property

    Friend Property ThirdText As String
        Get
            Return _thirdText
        End Get
        Set(value As String)
            _thirdText = value
        End Set
    End Property

    Friend Property FourthText As String
        Get
            Return _fourthText
        End Get
        Set(value As String)
            ' Like the other setters, this keeps whatever the caller passes.
            _fourthText = value
        End Set
    End Property

End Class
