Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports SolnoFen.Common
Imports SolnoFen.Engine
Imports SolnoFen.Global
Imports Xunit

''' <summary>The module catalogue on the broker of an activated host, which reaches the relay stand-in's two packages.</summary>
Public Class CatalogTests
    Implements IClassFixture(Of RelayFixture), IDisposable

    Public Sub New(fixture As RelayFixture)
        Environment.SetEnvironmentVariable(C_Courier.Relay_Setting, fixture.Relay.BaseUrl)
        Environment.SetEnvironmentVariable(C_Pack.Trust_Setting, fixture.Relay.PublicKey)
    End Sub

    ''' <summary>The catalogue shown once it has listed the packages; then the host is deactivated.</summary>
    Private Shared Sub s_catalog(body As Action(Of CatalogForm, I_Broker), Optional listed As String = "2 modules")
        BridgeUi.s_run(Sub() BridgeUi.s_onHost(Sub(broker)
                                                   Dim frm As New CatalogForm(broker)
                                                   frm.Show()
                                                   BridgeUi.s_until(Function() frm.StatusLabel.Text = listed)
                                                   body(frm, broker)
                                               End Sub))
    End Sub

    ''' <summary>Clicks the install button; the text of the report that follows, once the list is loaded again.</summary>
    Private Shared Function f_install(frm As CatalogForm, Optional confirm As Boolean = False) As String
        Dim report As String = Nothing
        Dim close As Action(Of Form) = Sub(box)
                                           report = CStr(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box))
                                           box.Close()
                                       End Sub
        BridgeUi.s_answer(If(confirm, Sub(box)
                                          BridgeUi.s_answer(close)
                                          BridgeUi.f_find(Of Button)(box, "Yes").PerformClick()
                                      End Sub, close))
        frm.Button_New.PerformClick()
        BridgeUi.s_until(Function() report IsNot Nothing AndAlso frm.Button_New.Enabled)
        Return report
    End Function

    Private Shared Function f_install(frm As CatalogForm, moduleId As String) As String
        frm.CatalogGrid.ClearSelection()
        f_row(frm, moduleId).Selected = True
        Return f_install(frm)
    End Function

    Private Shared Function f_row(frm As CatalogForm, moduleId As String) As DataGridViewRow
        Return frm.CatalogGrid.Rows.Cast(Of DataGridViewRow)().Single(Function(r) CType(r.DataBoundItem, CatalogForm.CatalogRow).ModuleId = moduleId)
    End Function

    <Fact>
    Public Sub BothPackagesAreListedWithVersionDescriptionAndIcon()
        s_catalog(Sub(frm, broker)
                      Assert.Equal({"ModA 1.2.0 ModA tools", "ModB 2.0.1 ModB tools"}, frm.CatalogGrid.Rows.Cast(Of DataGridViewRow)().
                          Select(Function(r) $"{r.Cells("ModuleId").Value} {r.Cells("Version").Value} {r.Cells("Description").Value}").OrderBy(Function(t) t))
                      Assert.IsAssignableFrom(Of Drawing.Image)(f_row(frm, "ModA").Cells("Icons").Value)
                      ' ModB's own icon, downloaded from the stand-in's IconUrl.
                      BridgeUi.s_until(Function() TryCast(f_row(frm, "ModB").Cells("Icons").Value, Drawing.Bitmap)?.GetPixel(8, 8).ToArgb() = Drawing.Color.Red.ToArgb())
                  End Sub)
    End Sub

    <Fact>
    Public Sub AnInstalledModuleLandsInTheModulesFolderIsMarkedAndListedInTheControlCentre()
        s_catalog(Sub(frm, broker)
                      ' After the install the host's loader is asked for the module: it finds no module file in it.
                      Assert.Contains(Global.StringTable.GetString(-1473256635), f_install(frm, "ModA"))
                      Assert.Single(Directory.GetFiles(Path.Combine(LorlatoLib.f_modulesRoot(), "ModA"), "ModA.txt", SearchOption.AllDirectories))
                      Assert.Equal({"1.2.0", ""}, {f_row(frm, "ModA").Cells("InstalledVersion").Value, f_row(frm, "ModB").Cells("InstalledVersion").Value})
                      BridgeUi.f_row(BridgeUi.f_open(broker), "ModA")
                  End Sub)
    End Sub

    <Fact>
    Public Sub SeveralSelectedModulesAreInstalledAfterOneConfirmation()
        s_catalog(Sub(frm, broker)
                      frm.SelectAllButton.PerformClick()
                      f_install(frm, True)
                      Assert.Equal({"1.2.0", "2.0.1"}, {f_row(frm, "ModA").Cells("InstalledVersion").Value, f_row(frm, "ModB").Cells("InstalledVersion").Value})
                  End Sub)
    End Sub

    <Fact>
    Public Sub AFailedDownloadShowsTheErrorAndInstallsNothing()
        s_catalog(Sub(frm, broker)
                      Environment.SetEnvironmentVariable(C_Courier.Relay_Setting, $"http://127.0.0.1:{RelayFixture.f_freePort()}/")
                      Assert.Contains("Could not reach the relay.", f_install(frm, "ModB"))
                      Assert.Empty(Directory.GetFiles(Environment.GetEnvironmentVariable("XDG_CONFIG_HOME"), "ModB.txt", SearchOption.AllDirectories))
                  End Sub)
    End Sub

    ' The catalogue comes back at once (empty) and is shown before the window is: the window still takes it.
    <Fact>
    Public Sub WithoutTheRelayTheEmptyCatalogueIsShownAndTheButtonsWork()
        Environment.SetEnvironmentVariable(C_Courier.Relay_Setting, Nothing)
        s_catalog(Sub(frm, broker) Assert.True(frm.Button_New.Enabled AndAlso frm.RefreshButton.Enabled), "0 modules")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.SetEnvironmentVariable(C_Courier.Relay_Setting, Nothing)
    End Sub
End Class
