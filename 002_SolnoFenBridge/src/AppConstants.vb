Partial Friend NotInheritable Class AppConstants

    ''' <summary>
    ''' Built once during type initialization, in declaration order, then never changed.
    ''' </summary>
    Friend Shared ReadOnly FirstValue As String = BuildFirstValue()
    Friend Shared ReadOnly SecondValue As String = BuildSecondValue()
    Friend Shared ReadOnly ThirdValue As String = BuildThirdValue()

End Class
