Imports Inventor

Partial Friend Module M_BMButton
    ''' <summary>
    ''' Hooks the application's quit event once, before the buttons are looked up.
    ''' </summary>
    Private Sub baM_Button_Prepare()
        If baA_App_Events IsNot Nothing OrElse g_inventorApplication Is Nothing Then Return
        baA_App_Events = g_inventorApplication.ApplicationEvents
        AddHandler baA_App_Events.OnQuit, AddressOf b_App_OnQuit
    End Sub
End Module
