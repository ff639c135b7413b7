Imports System.IO
Imports System.IO.Compression
Imports System.Reflection
Imports System.Windows.Forms
Imports SolnoFen.Common
Imports SolnoFen.Engine
Imports SolnoFen.Global
Imports SolnoFen.Host
Imports Xunit

''' <summary>The control centre's jobs, on the host's broker with the services the host publishes for it.</summary>
Public Class ControlCentreTests

    Private ReadOnly m_broker As New AccessBroker()

    Private Sub s_access(moduleId As String, access As C_Access)
        access.ModuleId = moduleId
        m_broker.Publish("Access:Snapshot", New Func(Of Dictionary(Of String, C_Access))(Function() New Dictionary(Of String, C_Access) From {{moduleId, access}}), Nothing)
    End Sub

    Private Shared Sub s_raise(target As Object, method As String, args As EventArgs)
        target.GetType().GetMethod(method, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(target, {args})
    End Sub

    <Fact>
    Public Sub StartUpShowsTheDeviceTheModulesWithSettingsVersionAndAccessTheirCatalogueTextAndTheLanguages()
        BridgeUi.s_run(Sub()
                           BridgeUi.s_install("ModA", "KEY-A")
                           s_access("ModA", New C_Access With {.State = E_Access.Licensed})
                           m_broker.Publish(Global.StringTable.Lookup(1110161526), New Func(Of List(Of C_CatalogItem))(Function() New List(Of C_CatalogItem) From {New C_CatalogItem With {.ModuleId = "ModA", .Description = "Alpha tools"}}), Nothing)
                           Dim frm As MainForm = BridgeUi.f_open(m_broker)
                           Dim row As MainForm.ModuleRow = BridgeUi.f_row(frm, "ModA")
                           Assert.Equal(New C_Device().f_id(), frm.searchBox.Text)
                           Assert.Equal({"KEY-A", "1.2.0", MainForm.AccessLabel(E_Access.Licensed)}, {row.LicenseKey, row.AvailableVersions.Last(), row.Status})
                           Assert.True(frm.moduleGrid.Rows(0).Height >= frm.moduleGrid.Rows(0).MinimumHeight)
                           BridgeUi.s_until(Function() frm.supportLink.Text = "Alpha tools")
                           Assert.Equal(Localizer.f_supportedCultures().Count, frm.moduleFilter.Items.Count)
                       End Sub)
    End Sub

    <Fact>
    Public Sub ChoosingALicenceInTheDialogPinsItsKeyAndRefreshesTheHost()
        BridgeUi.s_run(Sub()
                           Dim refreshed As Integer = 0
                           BridgeUi.s_install("ModA")
                           s_access("ModA", New C_Access With {.State = E_Access.Licensed, .Candidates = New List(Of C_LicenseCandidate) From {
                               New C_LicenseCandidate With {.Key = "KEY-0001-AAAA-BBBB", .PlanLabel = "Pro"}, New C_LicenseCandidate With {.Key = "KEY-0002-CCCC-DDDD", .PlanLabel = "Team"}}})
                           m_broker.Publish(Global.StringTable.Lookup(1110176800), New Action(Sub() refreshed += 1), Nothing)
                           Dim frm As MainForm = BridgeUi.f_open(m_broker)
                           Dim listed As Integer = 0
                           BridgeUi.s_answer(Sub(dialog)
                                                 Dim grid As DataGridView = CType(dialog, LicenseSelectDialog).PlanGrid
                                                 listed = grid.Rows.Count
                                                 s_raise(grid, "OnCellContentClick", New DataGridViewCellEventArgs(3, 1))
                                             End Sub)
                           s_raise(frm.helpLink, "OnLinkClicked", New LinkLabelLinkClickedEventArgs(Nothing))
                           Assert.Equal(2, listed)
                           Assert.Equal("KEY-0002-CCCC-DDDD", M_Settings.f_get("ModA").PinnedLicenseKey)
                           Assert.Equal(1, refreshed)
                       End Sub)
    End Sub

    <Fact>
    Public Sub ResettingActivationsAsksFirstThenHandsTheKeyToTheHost()
        BridgeUi.s_run(Sub()
                           Dim handed As String = Nothing, loaded As String = Nothing
                           BridgeUi.s_install("ModA", "KEY-0001-AAAA-BBBB")
                           m_broker.Publish(Global.StringTable.GetString(1110173313), New Action(Of String, Boolean)(Sub(id, enabled) loaded = id), Nothing)
                           m_broker.Publish(Global.StringTable.GetString(1110150170), New Func(Of String, Integer)(Function(key)
                                                                                                                  handed = key
                                                                                                                  Return 1
                                                                                                              End Function), Nothing)
                           Dim frm As MainForm = BridgeUi.f_open(m_broker)
                           BridgeUi.s_answer(Sub(dialog)
                                                 BridgeUi.s_answer(Sub(box) BridgeUi.f_find(Of Button)(box, "Yes").PerformClick())
                                                 s_raise(CType(dialog, LicenseSelectDialog).PlanGrid, "OnCellContentClick", New DataGridViewCellEventArgs(4, 0))
                                             End Sub)
                           s_raise(frm.helpLink, "OnLinkClicked", New LinkLabelLinkClickedEventArgs(Nothing))
                           BridgeUi.s_until(Function() frm.progressLabel.Text = Global.StringTable.GetString(1110150334))
                           Assert.Equal({"KEY-0001-AAAA-BBBB", "ModA"}, {handed, loaded})
                       End Sub)
    End Sub

    <Fact>
    Public Sub ATrialForTheSelectedModuleIsAskedOfTheHostAndItsRefusalShown()
        BridgeUi.s_run(Sub()
                           Dim asked As String = Nothing
                           BridgeUi.s_install("ModA")
                           m_broker.Publish("Action:StartTrial", New Func(Of String, String, C_TrialResult)(Function(moduleId, contact)
                                                                                                               asked = moduleId & " " & contact
                                                                                                               Return New C_TrialResult With {.ModuleId = moduleId, .Reason = "trial_refused"}
                                                                                                           End Function), Nothing)
                           Dim frm As MainForm = BridgeUi.f_open(m_broker)
                           frm.profileNameBox.Text = "user@example.org"
                           Dim told As Boolean = False
                           BridgeUi.s_answer(Sub(box)
                                                 told = True
                                                 BridgeUi.f_find(Of Button)(box, "OK").PerformClick()
                                             End Sub)
                           frm.saveProfileButton.PerformClick()
                           BridgeUi.s_until(Function() told AndAlso frm.saveProfileButton.Enabled)
                           Assert.Equal("ModA user@example.org", asked)
                           Assert.Equal(Global.StringTable.GetString(1110149529), frm.profileLabel.Text)
                       End Sub)
    End Sub

    <Fact>
    Public Sub SignInWithTheTypedKeyKeepsItAsTheModulesAndShowsTheHostsRefusal()
        BridgeUi.s_run(Sub()
                           Dim asked As String = Nothing
                           BridgeUi.s_install("ModA")
                           m_broker.Publish("Action:TrySignInBlocking", New Func(Of String, E_SignInResult)(Function(key)
                                                                                                              asked = key
                                                                                                              Return E_SignInResult.Refused
                                                                                                          End Function), Nothing)
                           Dim frm As MainForm = BridgeUi.f_open(m_broker)
                           frm.detailsPathBox.Text = "KEY-B"
                           frm.applyButton.PerformClick()
                           BridgeUi.s_until(Function() frm.statusLabel.Text = "Refused")
                           Assert.Equal({"KEY-B", "KEY-B"}, {asked, M_Settings.f_get("ModA").LicenseKey})
                       End Sub)
    End Sub

    <Fact>
    Public Sub DisableAndEnableWriteTheModulesSettingAndTellTheHost()
        BridgeUi.s_run(Sub()
                           Dim told As New List(Of String)
                           BridgeUi.s_install("ModA")
                           m_broker.Publish(Global.StringTable.GetString(1110173313), New Action(Of String, Boolean)(Sub(id, enabled) told.Add(id & " " & enabled)), Nothing)
                           Dim frm As MainForm = BridgeUi.f_open(m_broker)
                           frm.disableButton.PerformClick()
                           Assert.False(M_Settings.f_get("ModA").Enabled)
                           frm.enableButton.PerformClick()
                           BridgeUi.s_until(Function() told.Count = 2)
                           Assert.True(M_Settings.f_get("ModA").Enabled)
                           Assert.Equal({"ModA False", "ModA True"}, told)
                       End Sub)
    End Sub

    <Fact>
    Public Sub SaveKeepsTheGridsEdits()
        BridgeUi.s_run(Sub()
                           BridgeUi.s_install("ModA")
                           Dim frm As MainForm = BridgeUi.f_open(m_broker)
                           frm.moduleGrid.Rows(0).Cells("AutoUpdate").Value = False
                           frm.openFolderButton.PerformClick()
                           Assert.False(M_Settings.f_get("ModA").AutoUpdate)
                       End Sub)
    End Sub

    <Fact>
    Public Sub UninstallOnceConfirmedMarksTheModuleForRemoval()
        BridgeUi.s_run(Sub()
                           BridgeUi.s_install("ModA")
                           Dim frm As MainForm = BridgeUi.f_open(m_broker)
                           BridgeUi.s_answer(Sub(box) BridgeUi.f_find(Of Button)(box, "Yes").PerformClick())
                           frm.uninstallButton.PerformClick()
                           Assert.True(M_Settings.f_get("ModA").PendingUninstall)
                           Assert.False(M_Settings.f_get("ModA").Enabled)
                       End Sub)
    End Sub

    <Fact>
    Public Sub UpdateHasTheHostInstallTheCataloguesNewerVersion()
        BridgeUi.s_run(Sub()
                           Dim installed As C_CatalogItem = Nothing
                           BridgeUi.s_install("ModA")
                           m_broker.Publish(Global.StringTable.Lookup(1110161526), New Func(Of List(Of C_CatalogItem))(Function() New List(Of C_CatalogItem) From {New C_CatalogItem With {.ModuleId = "ModA", .LatestRev = "2.0.0"}}), Nothing)
                           m_broker.Publish("install_GitHub_module", New Func(Of C_CatalogItem, String)(Function(item)
                                                                                                           installed = item
                                                                                                           Return String.Empty
                                                                                                       End Function), Nothing)
                           Dim frm As MainForm = BridgeUi.f_open(m_broker)
                           frm.updateButton.PerformClick()
                           BridgeUi.s_until(Function() frm.progressLabel.Text = "2.0.0")
                           Assert.Equal("ModA", installed.ModuleId)
                       End Sub)
    End Sub

    <Fact>
    Public Sub ReloadAsksTheHostToRefreshAndReadsTheModuleInfosAgain()
        BridgeUi.s_run(Sub()
                           Dim refreshed As Integer = 0, read As Integer = 0
                           m_broker.Publish(Global.StringTable.Lookup(1110176800), New Action(Sub() refreshed += 1), Nothing)
                           m_broker.Publish(Global.StringTable.Lookup(1110161204), New Func(Of Dictionary(Of String, C_ModuleInfo))(Function()
                                                                                                                                    read += 1
                                                                                                                                    Return New Dictionary(Of String, C_ModuleInfo)
                                                                                                                                End Function), Nothing)
                           Dim frm As MainForm = BridgeUi.f_open(m_broker)
                           frm.reloadButton.PerformClick()
                           BridgeUi.s_until(Function() read = 2)
                           Assert.Equal(1, refreshed)
                       End Sub)
    End Sub

    <Fact>
    Public Sub TheCatalogueWindowOpens()
        BridgeUi.s_run(Sub()
                           Dim frm As MainForm = BridgeUi.f_open(m_broker)
                           Dim opened As Boolean = False
                           BridgeUi.s_answer(Sub(dialog)
                                                 opened = TypeOf dialog Is CatalogForm
                                                 dialog.Close()
                                             End Sub)
                           frm.searchButton.PerformClick()
                           Assert.True(opened)
                       End Sub)
    End Sub

    <Fact>
    Public Sub ChoosingALanguageSavesItAndAppliesItToTheModule()
        BridgeUi.s_run(Sub()
                           Dim frm As MainForm = BridgeUi.f_open(m_broker)
                           Dim second As String = Localizer.f_supportedCultures()(1).Key
                           frm.moduleFilter.SelectedIndex = 1
                           Assert.Equal(second, M_GlobalLanguage.f_get())
                           Assert.Equal(second, Localizer.f_currentCulture(GetType(MainForm).Assembly.GetName().Name))
                       End Sub)
    End Sub

    <Fact>
    Public Sub BackupCopiesEachDataFolderWithItsMarkerIntoTheChosenFolder()
        BridgeUi.s_run(Sub()
                           Dim data As String = Path.Combine(FileAndHashHelpers.GetAppDataRoot(), Global.StringTable.GetString(1110153444), "Vault1")
                           Directory.CreateDirectory(data)
                           File.WriteAllText(Path.Combine(data, Global.StringTable.GetString(1110173994)), "marker")
                           File.WriteAllText(Path.Combine(data, "notes.txt"), "notes")
                           Dim target As String = Path.Combine(Environment.GetEnvironmentVariable("XDG_CONFIG_HOME"), "backup")
                           Dim frm As MainForm = BridgeUi.f_open(m_broker)
                           BridgeUi.s_answer(Sub(dialog)
                                                 CType(dialog.GetType().GetField("owner", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(dialog), FolderBrowserDialog).SelectedPath = target
                                                 BridgeUi.f_find(Of Button)(dialog, "OK").PerformClick()
                                             End Sub)
                           frm.checkButton.PerformClick()
                           Assert.Equal({"marker", "notes"}, {Global.StringTable.GetString(1110173994), "notes.txt"}.Select(Function(f) File.ReadAllText(Path.Combine(target, Global.StringTable.GetString(1110153444), "Vault1", f))))
                       End Sub)
    End Sub

    ' The import's folder picker is the Windows shell dialog: here it cannot start, nothing is copied
    ' and the status line says the import failed.
    <Fact>
    Public Sub ImportWithoutTheShellPickerReportsTheFailure()
        BridgeUi.s_run(Sub()
                           Dim frm As MainForm = BridgeUi.f_open(m_broker)
                           frm.repairButton.PerformClick()
                           Assert.Equal(Global.StringTable.GetString(1110152116), frm.progressLabel.Text)
                       End Sub)
    End Sub

    ' The save dialog's filter is a hidden text, which is no filter: the dialog cannot open and the
    ' status line says the export failed. The archive is written by the code the button runs; the data and
    ' config files it would add are chosen by hidden search patterns and match none here.
    <Fact>
    Public Sub SupportExportZipsTheModuleReportAndTheReadme()
        BridgeUi.s_run(Sub()
                           Dim zipPath As String = Path.Combine(Environment.GetEnvironmentVariable("XDG_CONFIG_HOME"), "support.zip")
                           Dim frm As MainForm = BridgeUi.f_open(m_broker)
                           frm.resetButton.PerformClick()
                           Assert.Equal(Global.StringTable.GetString(1110151317), frm.progressLabel.Text)
                           GetType(MainForm).GetMethod("CreateArchive", BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, {zipPath, "device", m_broker})
                           Using zip As ZipArchive = ZipFile.OpenRead(zipPath)
                               Assert.Equal({Global.StringTable.GetString(1110175298), Global.StringTable.GetString(1110175425)}, zip.Entries.Select(Function(e) e.FullName))
                           End Using
                       End Sub)
    End Sub

    ' The file is typed into the save dialog's name box and saved, as a user would.
    <Fact>
    Public Sub ExportWritesTheModulesReportIntoTheChosenFile()
        BridgeUi.s_run(Sub()
                           BridgeUi.s_install("ModA")
                           Dim target As String = Path.Combine(Environment.GetEnvironmentVariable("XDG_CONFIG_HOME"), "modules.txt")
                           Dim frm As MainForm = BridgeUi.f_open(m_broker)
                           BridgeUi.s_answer(Sub(dialog)
                                                 Dim owner As Object = dialog.GetType().GetField("owner", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(dialog)
                                                 CType(GetType(FileDialog).GetField("fileNameComboBox", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(owner), ComboBox).Text = target
                                                 BridgeUi.f_find(Of Button)(dialog, "Save").PerformClick()
                                             End Sub)
                           frm.exportButton.PerformClick()
                           Assert.Equal({Global.StringTable.GetString(1110174470), Global.StringTable.GetString(1110174296)}, File.ReadAllLines(target).Where(Function(l, i) i = 0 OrElse i = 3))
                       End Sub)
    End Sub

    <Fact>
    Public Sub TheWebsiteLinkIsFollowed()
        BridgeUi.s_run(Sub()
                           Dim frm As MainForm = BridgeUi.f_open(m_broker)
                           s_raise(frm.updateLink, "OnLinkClicked", New LinkLabelLinkClickedEventArgs(Nothing))
                           Assert.True(frm.updateLink.LinkVisited)
                       End Sub)
    End Sub

    ' A module icon whose border is already transparent, as most are: its black pixels stay.
    <Fact>
    Public Sub AnIconWithATransparentBorderKeepsItsBlackPixels()
        Using icon As New Drawing.Bitmap(32, 32)
            icon.SetPixel(16, 16, Drawing.Color.Black)
            Assert.Equal(Drawing.Color.Black.ToArgb(), CType(MainForm.MakeEdgeColorTransparent(icon), Drawing.Bitmap).GetPixel(16, 16).ToArgb())
        End Using
    End Sub

End Class
