Partial Friend NotInheritable Class AppConstants

    ''' <summary>
    ''' Built once during type initialization, in declaration order, then never changed.
    ''' </summary>
    Friend Shared ReadOnly FirstValue As String = BuildFirstValue()
    ''' <summary>
    ''' Set in declaration order, after FirstValue, so an exception in BuildInfo surfaces on first
    ''' use of AppConstants as a TypeInitializationException.
    ''' </summary>
    Friend Shared ReadOnly SecondValue As String = BuildSecondValue()
    Friend Shared ReadOnly ThirdValue As String = BuildThirdValue()

    Private Shared Function BuildFirstValue() As String
        ' Read once, so FirstValue keeps this value even if ProductName later returns something
        ' else.
        Return BuildInfo.ProductName
    End Function

    Private Shared Function BuildSecondValue() As String
        ' Copied once into SecondValue when the type initializes.
        Return BuildInfo.VersionText
    End Function

    Private Shared Function BuildThirdValue() As String
        ' Copied once into ThirdValue when the type initializes.
        Return BuildInfo.BuildStamp
    End Function

End Class
