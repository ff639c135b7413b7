Imports System.IO
Imports System.Reflection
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
                           ' The host publishes every service the bridge reads, under the key the bridge reads it by.
                           Dim broker = CType(GetType(SolnoFen.Host.C_Host).GetField("_broker", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(host), I_Broker)
                           For Each key As String In {"INVENTOR_APP", "Access:Snapshot", "Modules:LoadState", "Net:DeskAvailable", "Action:OpenDesk", "Action:StartTrial", "bridge_ia_dispo_git", "install_GitHub_module"}.
                               Concat({1110161204, 1110161526, 1110154887, 1110174622, 1110173313, 1110176800, 1110150170, 1110150005}.Select(Function(id) Global.StringTable.GetString(id)))
                               Assert.True(broker.Resolve(key) IsNot Nothing, key)
                           Next
                           Try
                               CType(app.CommandManager.ControlDefinitions("cmd_BM_BridgeWorkshop"), Inventor.ButtonDefinition).RaiseOnExecute(Nothing)
                               Dim frm As MainForm = Application.OpenForms.OfType(Of MainForm)().Single()
                               BridgeUi.s_until(Function() frm.progressLabel.Text.StartsWith("Rows"))
                               Dim row As MainForm.ModuleRow = BridgeUi.f_row(frm, "ModA")
                               ' The bridge's own folder is not listed; the host has no licence for ModA offline.
                               Assert.Equal(1, frm.moduleGrid.Rows.Count)
                               Assert.Equal("KEY-A", row.LicenseKey)
                               Assert.Equal({"1.2.0"}, row.AvailableVersions)
                               Assert.Equal(QuaneRia.cc_NotAuthorized, row.Status)
                               frm.Close()
                           Finally
                               host.Deactivate()
                               HotLoaderTests.s_forgetBroker()
                           End Try
                           ' Retiring takes the button and its panel off the tab they were made on.
                           Assert.Equal(0, bridgePanels())
                       End Sub)
    End Sub

    ' Five days since the relay last answered: the host's offline warning, which only the control centre's deferred checks run.
    <Fact>
    Public Sub TheControlCentresDeferredChecksRunTheHostsOfflineWarning()
        BridgeUi.s_run(Sub()
                           LorlatoLib.f_write(Path.Combine(LorlatoLib.f_statePath(), "connectivity.json"), LorlatoLib.f_json(New SolnoFen.Engine.C_ConnectivityState With {.LastOnline = Date.UtcNow.AddDays(-5)}))
                           BridgeUi.s_onHost(Sub(broker)
                                                 BridgeUi.f_open(broker)
                                                 BridgeUi.s_until(Function() File.ReadAllText(Path.Combine(LorlatoLib.f_tracePath(), "Trace.log")).Contains(Global.StringTable.GetString(-1473263232)))
                                             End Sub)
                       End Sub)
    End Sub

End Class
