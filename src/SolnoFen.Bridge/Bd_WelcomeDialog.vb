''' <summary>The first-run welcome. With wantDocs it also opens the Bridge's website when shown.</summary>
Friend NotInheritable Class Bd_WelcomeDialog
    Inherits Form

    Private ReadOnly _wantDocs As Boolean

    Friend Sub New(broker As SolnoFen.[Global].I_Broker, wantDocs As Boolean)
        _wantDocs = wantDocs
        Dim okButton As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Dock = DockStyle.Bottom}
        Controls.Add(New Label With {.Text = BuildInfo.GetVersionLabel(), .Dock = DockStyle.Fill, .TextAlign = Drawing.ContentAlignment.MiddleCenter})
        Controls.Add(okButton)
        AcceptButton = okButton
        Text = StringResolver.Resolve(-2098237022)
        StartPosition = FormStartPosition.CenterScreen
        FormBorderStyle = FormBorderStyle.FixedDialog
    End Sub

    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        If _wantDocs Then QuaneRia.oGF.S_Start_website(New AddInModule().Website)
    End Sub

End Class
