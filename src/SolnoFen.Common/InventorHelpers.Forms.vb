Partial Friend Class InventorHelpers
    ''' <summary>Shows or hides the form; False when that fails.</summary>
    Friend Function f_Form_Visible(oForm As Form, oVisible As Boolean) As Boolean
        Try
            oForm.Visible = oVisible
            Return True
        Catch
            Err.Clear()
        End Try
        Return False
    End Function
End Class
