Imports System.IO
Imports System.Windows.Forms
Imports SolnoFen.Common
Imports SolnoFen.Global
Imports Xunit

Public Class HostBridgeTests

    <Fact>
    Public Sub TheHostLaunchesTheBridgeWhoseRibbonButtonOpensTheControlCentreListingTheInstalledModules()
        BridgeUi.s_run(Sub()
                           BridgeUi.s_install("ModA", "KEY-A")
                           Dim bridgeFolder As String = Path.Combine(LorlatoLib.f_modulesRoot(), QuaneRia.cc_LorlatoModuleId, "Framework", "v27.0.7.0_20250101")
                           Directory.CreateDirectory(bridgeFolder)
                           File.Copy(GetType(AddInModule).Assembly.Location, Path.Combine(bridgeFolder, QuaneRia.cc_LorlatoModuleId & ".dll"))
                           Dim app As New Inventor.Application()
                           Dim host As New SolnoFen.Host.C_Host()
                           host.Activate(New Inventor.ApplicationAddInSite With {.Application = app}, True)
                           Dim bridgePanels As Func(Of Integer) = Function() app.UserInterfaceManager.Ribbons.Items.Cast(Of Inventor.Ribbon)().
                               SelectMany(Function(r) r.RibbonTabs.Items.Cast(Of Inventor.RibbonTab)().Where(Function(t) t.InternalName = "BM.Ribbon.Tab.Main")).
                               SelectMany(Function(t) t.RibbonPanels.Items.Cast(Of Inventor.RibbonPanel)()).Count(Function(p) p.CommandControls.Count = 1 AndAlso p.CommandControls(1).InternalName = "cmd_BM_BridgeWorkshop")
                           Assert.Equal(4, bridgePanels())
                           Try
                               CType(app.CommandManager.ControlDefinitions("cmd_BM_BridgeWorkshop"), Inventor.ButtonDefinition).RaiseOnExecute(Nothing)
                               Dim frm As MainForm = Application.OpenForms.OfType(Of MainForm)().Single()
                               BridgeUi.s_until(Function() frm.progressLabel.Text.StartsWith("Rows"))
                               Dim row As MainForm.ModuleRow = BridgeUi.f_row(frm, "ModA")
                               ' The bridge's own folder is not listed; the host has no licence for ModA offline.
                               Assert.Equal(1, frm.moduleGrid.Rows.Count)
                               Assert.Equal("KEY-A", row.LicenseKey)
                               Assert.Equal({"v1.2.0_20250101"}, row.AvailableVersions.Skip(1))
                               Assert.Equal(QuaneRia.cc_NotAuthorized, row.Status)
                               frm.Close()
                           Finally
                               host.Deactivate()
                           End Try
                           ' Retiring takes the button and its panel off the tab they were made on.
                           Assert.Equal(0, bridgePanels())
                       End Sub)
    End Sub

End Class
