Partial Friend Class InventorHelpers

    '-------------------------------------------------------------------------------------------------------------------------------------
    ' IO Parameter Query
    '-------------------------------------------------------------------------------------------------------------------------------------

    '''<summary>Takes a string and resolves it, returning either a value or nothing if invalid.
    ''' GV: On failure, returns Nothing
    '''</summary>
    Friend Function f_AI_Param_GetValueFromExpression(ByVal oTDoc As Inventor.Document, oExpression As String, oUnitsSpecifier As Object) As Object
        Try
            ' A document without parameters returns Nothing here, the same result as an expression
            ' that fails to evaluate, so callers cannot tell the two apart.
            Dim oTPars As Inventor.Parameters = f_Document_Parameters(oTDoc) : If oTPars Is Nothing Then Return Nothing
            ' The result goes to the function name and leaves at End Function; any error from the
            ' expression jumps to Catch before that.
            f_AI_Param_GetValueFromExpression = oTPars.GetValueFromExpression(oExpression, oUnitsSpecifier)
        Catch
            ' Clearing Err stops this handled failure from being seen by later code that checks
            ' Err.Number.
            Err.Clear()
            Return Nothing
        End Try
    End Function

    '''<summary>Takes a string and tests whether it is a valid expression.
    ''' GV: On failure, returns False
    '''</summary>
    Friend Function f_AI_Param_IsExpressionValid(ByVal oTDoc As Inventor.Document, oExpression As String, oUnitsSpecifier As Object) As Boolean
        Try
            ' A missing parameters collection gives False, the same answer as an invalid
            ' expression.
            Dim oTPars As Inventor.Parameters = f_Document_Parameters(oTDoc) : If oTPars Is Nothing Then Return False
            f_AI_Param_IsExpressionValid = oTPars.IsExpressionValid(oExpression, oUnitsSpecifier)
        Catch
            Err.Clear()
            Return False
        End Try
    End Function

End Class
