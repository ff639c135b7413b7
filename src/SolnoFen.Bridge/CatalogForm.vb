' Shows catalog modules in a grid and applies the results of install, batch-update, catalog-load
' and icon-download jobs on the form's thread. Each job is a nested class that holds its inputs
' and an Owner or Host form. Its work method invokes a supplied delegate, packs the outcome into a
' result object and posts that object's method with BeginInvoke. That method then clears the busy
' state, sets the status label, shows a message box and usually reloads the catalog. Blank failure
' text from a delegate means success, and downloaded icons share one cache and one HttpClient.
Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports System.IO
Imports System.Net.Http
Imports System.Text
Imports SolnoFen.Common
Imports SolnoFen.Global

Partial Friend NotInheritable Class CatalogForm

    Private ReadOnly _broker As I_Broker
    Private _rows As BindingList(Of CatalogRow)
    ''' <summary>
    ''' Shared by every instance; when an icon download produces no image, the image from
    ''' GetFallbackIcon is shown instead.
    ''' </summary>
    Private Shared _fallbackIcon As Image
    Private Shared _iconsInitialized As Boolean
    ''' <summary>
    ''' Keys compare case-insensitively, so URLs that differ only in letter case share one image.
    ''' Entries are added with TryAdd, so when two downloads of the same URL finish, the first
    ''' stored image is kept.
    ''' </summary>
    Private Shared ReadOnly IconCache As ConcurrentDictionary(Of String, Image) = New ConcurrentDictionary(Of String, Image)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Created once when the class is first used and shared by all icon downloads.
    ''' </summary>
    Private Shared ReadOnly IconHttpClient As HttpClient = CreateHttpClient()

    ''' <summary>
    ''' The broker is assigned before any setup step runs. The grid is set up and events are wired
    ''' before rows are loaded and the catalog reload starts.
    ''' </summary>
    Friend Sub New(x_broker As I_Broker)
        _broker = x_broker
        InitializeComponent()
        z_applyResources()
        z_setupGrid()
        z_wireEvents()
        z_loadRows()
        z_reloadCatalog()
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        ' Resource and localization failures are swallowed so the form still loads. The base
        ' OnLoad runs afterwards, so Load handlers see the localized form.
        Try
            s_ensureIconGatewayResourceLoaded()

            s_localizeForm(Me)
        Catch
        End Try

        MyBase.OnLoad(e)
    End Sub

    Protected Overrides Sub OnDpiChanged(e As DpiChangedEventArgs)
        ' The base handler runs first, and any failure while rescaling is ignored.
        MyBase.OnDpiChanged(e)
        Try
            z_applyDpiChanged()
        Catch
        End Try
    End Sub

    Protected Overrides Sub OnHandleCreated(e As EventArgs)
        ' Runs after the base call, once the native window exists. Any failure is ignored.
        MyBase.OnHandleCreated(e)
        Try
            s_applyWindowChrome(Me)
        Catch
        End Try
    End Sub

    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)

        Try
            ' The inner Try keeps a failure in s_apply from skipping z_applyCatalogChrome. Only a
            ' failure of the latter is logged, as a warning carrying the exception message.
            Try
                s_apply(Me)
            Catch
            End Try

            z_applyCatalogChrome()
        Catch ex As Exception
            SettingsHelpers.Log(E_Level.Warning, String.Format(StringResolver.Resolve(-2098201546), ex.Message))
        End Try
    End Sub

    Private Sub z_onCloseClick(sender As Object, e As EventArgs)
        z_closeForm()
    End Sub

    Private Sub z_closeForm()
        MyBase.Close()
    End Sub

    Private Sub z_onRefresh()
        z_refreshFromSource()
    End Sub

    ''' <summary>
    ''' A copy made from Nothing leaves Factor at 0, so Scale then returns 0 for every input.
    ''' </summary>
    Friend NotInheritable Class DpiScale
        Public Factor As Single

        Public Sub New(x_other As DpiScale)
            If x_other IsNot Nothing Then
                Factor = x_other.Factor
            End If
        End Sub

        ''' <summary>
        ''' CInt rounds half to even: with Factor 1.25, 10 gives 12.5 and becomes 12, while 14 gives
        ''' 17.5 and becomes 18. A product outside Integer range throws OverflowException.
        ''' </summary>
        Friend Function Scale(x_value As Integer) As Integer
            Return CInt(x_value * Factor)
        End Function
    End Class

    ''' <summary>
    ''' Carries one install outcome from InstallRequest.Execute. ShowResult is posted to the form
    ''' and reads every other value through _request.
    ''' </summary>
    Friend NotInheritable Class ActionResultDialog
        Public _failureText As String
        Public _request As InstallRequest

        Friend Sub ShowResult()
            ' The busy state is cleared before either branch, so the form is unblocked on success
            ' and on failure alike.
            _request.Owner.z_setBusy(False, String.Empty)
            If SettingsHelpers.IsBlank(_failureText) Then
                Dim statusText, title, message, footer As String
                Try
                    ' If with two arguments only replaces Nothing, so an empty LatestRev is saved
                    ' as is. A failed save is only logged, and the success message is still shown.
                    CatalogForm.z_saveInstalledVersion(_request.Row.ModuleId, _request.Version2, If(_request.Row.LatestRev, _request.Version2))
                Catch ex As Exception
                    SettingsHelpers.Log(E_Level.Warning, String.Format(StringResolver.Resolve(-2098205129), ex.Message))
                End Try
                If _request.IsRemoved Then
                    statusText = StringResolver.Resolve(-2098205036)
                Else
                    statusText = _request.Owner.z_loadInstalledModule(_request.Row.ModuleId)
                End If
                ' Upgrade is tested before downgrade, so a request with both flags set gets the
                ' upgrade wording. Only the downgrade message includes CurrentVersion.
                If _request.IsUpgrade Then
                    title = StringResolver.Resolve(-2098204839)
                    message = String.Format(StringResolver.Resolve(-2098204829), _request.Row.Title, _request.Version2) & Environment.NewLine & Environment.NewLine & If(_request.IsRemoved, StringResolver.Resolve(-2098204899), statusText)
                    footer = String.Format(StringResolver.Resolve(-2098204730), _request.Row.Title, _request.Version2)
                ElseIf _request.IsDowngrade Then
                    title = StringResolver.Resolve(-2098204691)
                    message = String.Format(StringResolver.Resolve(-2098204688), _request.Row.Title, _request.Version2, _request.CurrentVersion) & Environment.NewLine & Environment.NewLine & If(_request.IsRemoved, StringResolver.Resolve(-2098205036), statusText)
                    footer = String.Format(StringResolver.Resolve(-2098204754), _request.Row.Title, _request.Version2)
                Else
                    title = StringResolver.Resolve(-2098204748)
                    message = String.Format(StringResolver.Resolve(-2098204754), _request.Row.Title, _request.Version2) & Environment.NewLine & Environment.NewLine & statusText
                    footer = String.Format(StringResolver.Resolve(-2098204754), _request.Row.Title, _request.Version2)
                End If
                _request.Owner.StatusLabel.Text = footer
                MessageBox.Show(_request.Owner, message, String.Format(StringResolver.Resolve(-2098206627), title), MessageBoxButtons.OK, MessageBoxIcon.Information)
                ' Only the success path reloads the catalog; the failure path below leaves the
                ' grid as it was.
                _request.Owner.z_reloadCatalog()
                Return
            End If
            _request.Owner.StatusLabel.Text = String.Format(StringResolver.Resolve(-2098206598), _failureText)
            MessageBox.Show(_request.Owner, String.Format(StringResolver.Resolve(-2098206677), _request.Row.Title) & Environment.NewLine & Environment.NewLine & CatalogForm.FormatErrorText(_failureText), StringResolver.Resolve(-2098206514), MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Sub
    End Class

    ''' <summary>
    ''' Same scaling rules as DpiScale: a copy from Nothing has Factor 0, and rounding is half to
    ''' even.
    ''' </summary>
    Friend NotInheritable Class LayoutScale
        Public Factor As Single

        Public Sub New(x_other As LayoutScale)
            If x_other IsNot Nothing Then
                Factor = x_other.Factor
            End If
        End Sub

        Friend Function Scale(x_value As Integer) As Integer
            Return CInt(x_value * Factor)
        End Function
    End Class

    ''' <summary>
    ''' The copy constructor copies Rows and VersionSelector but not Owner, so Owner must be set
    ''' before RunBatch posts the report.
    ''' </summary>
    Friend NotInheritable Class BatchUpdateContext
        Public Rows As List(Of CatalogRow)
        Public VersionSelector As Func(Of C_CatalogItem, String)
        Public Owner As CatalogForm

        Public Sub New(x_other As BatchUpdateContext)
            If x_other IsNot Nothing Then
                Rows = x_other.Rows
                VersionSelector = x_other.VersionSelector
            End If
        End Sub

        ''' <summary>
        ''' Runs the selector once per row and tallies the results. Example: 3 rows where 2
        ''' selectors return blank text give SuccessCount 2, FailureCount 1 and 3 report lines.
        ''' </summary>
        Friend Sub RunBatch()
            Dim row As CatalogRow
            Dim report As New BatchReport(Nothing)
            report.Context = Me
            report.Lines = New List(Of String)
            report.SuccessCount = 0
            report.FailureCount = 0
            Dim version, failure As String
            Dim item As C_CatalogItem
            For Each row In Rows
                ' A Nothing version becomes an empty string, and surrounding spaces are trimmed
                ' before the version is used as SelectedVersion and in the report.
                version = If(row.Version, String.Empty).Trim()
                item = New C_CatalogItem With {
                    .ModuleId = row.ModuleId,
                    .Title = row.Title,
                    .Description = row.Description,
                    .Runtime = row.Runtime,
                    .LatestRev = If(SettingsHelpers.IsBlank(row.LatestRev), version, row.LatestRev),
                    .BuiltAt = row.BuiltAt,
                    .SelectedVersion = version
                }
                ' If the selector throws, failure keeps this preset resolved message and the
                ' exception is logged with the module id.
                failure = StringResolver.Resolve(-2098207312)
                Try
                    failure = VersionSelector.Invoke(item)
                Catch ex As Exception
                    SettingsHelpers.Log(E_Level.Error, String.Format(StringResolver.Resolve(-2098206475), row.ModuleId, ex.Message))
                End Try
                If SettingsHelpers.IsBlank(failure) Then
                    report.SuccessCount += 1
                    report.Lines.Add(String.Format(StringResolver.Resolve(-2098206554), CatalogForm.z_getRowDisplayName(row), version))
                    ' A failed save is logged but the row still counts as a success. Both Continue
                    ' For branches keep a successful row from reaching the failure counting below,
                    ' even when reloading the module throws.
                    Try
                        CatalogForm.z_saveInstalledVersion(row.ModuleId, version, If(row.LatestRev, version))
                    Catch ex As Exception
                        SettingsHelpers.Log(E_Level.Warning, String.Format(StringResolver.Resolve(-2098206393), row.ModuleId, ex.Message))
                    End Try
                    Try
                        Owner.z_loadInstalledModule(row.ModuleId)
                        Continue For
                    Catch
                        Continue For
                    End Try
                End If
                report.FailureCount += 1
                report.Lines.Add(String.Format(StringResolver.Resolve(-2098206352), CatalogForm.z_getRowDisplayName(row), CatalogForm.FormatErrorText(failure)))
            Next
            ' The report is built in full before it is posted, and its ShowReport then runs on the
            ' form's thread.
            Owner.BeginInvoke(New Action(AddressOf report.ShowReport))
        End Sub
    End Class

    Friend NotInheritable Class InstallRequest
        Public Resolver As Func(Of C_CatalogItem, String)
        Public Item As C_CatalogItem
        Public Row As CatalogRow
        Public Version2 As String
        Public IsRemoved As Boolean
        Public IsUpgrade As Boolean
        Public IsDowngrade As Boolean
        Public CurrentVersion As String
        Public Owner As CatalogForm

        ''' <summary>
        ''' Same pattern as RunBatch for a single item: blank resolver text means success. If the
        ''' resolver throws, the preset resolved message stays as the failure text.
        ''' </summary>
        Friend Sub Execute()
            Dim dialog As New ActionResultDialog()
            dialog._request = Me
            dialog._failureText = StringResolver.Resolve(-2098207312)
            Try
                dialog._failureText = Resolver.Invoke(Item)
            Catch ex As Exception
                SettingsHelpers.Log(E_Level.Error, String.Format(StringResolver.Resolve(-2098205159), ex.Message))
            End Try
            Owner.BeginInvoke(New Action(AddressOf dialog.ShowResult))
        End Sub
    End Class

    Friend NotInheritable Class BatchReport
        Public SuccessCount As Integer
        Public FailureCount As Integer
        Public Lines As List(Of String)
        Public Context As BatchUpdateContext

        ''' <summary>
        ''' Lines is copied by reference, so both reports share one list. Context is not copied and
        ''' must be set before ShowReport.
        ''' </summary>
        Public Sub New(x_other As BatchReport)
            If x_other IsNot Nothing Then
                SuccessCount = x_other.SuccessCount
                FailureCount = x_other.FailureCount
                Lines = x_other.Lines
            End If
        End Sub

        Friend Sub ShowReport()
            ' The busy status is formatted from the two counts, and a zero FailureCount selects
            ' both the title and the information icon.
            Context.Owner.z_setBusy(False, String.Format(StringResolver.Resolve(-2098206417), SuccessCount, FailureCount))
            Dim title As String = If(FailureCount = 0, StringResolver.Resolve(-2098206234), StringResolver.Resolve(-2098206258))
            Dim text As New StringBuilder()
            ' The headline compares SuccessCount with Context.Rows.Count. The per-row lines follow
            ' between blank lines, then a closing resolved message.
            text.AppendLine(String.Format(StringResolver.Resolve(-2098206322), SuccessCount, Context.Rows.Count))
            text.AppendLine()
            For Each line As String In Lines
                text.AppendLine(line)
            Next
            text.AppendLine()
            text.Append(StringResolver.Resolve(-2098206318))
            MessageBox.Show(Context.Owner, text.ToString(), String.Format(StringResolver.Resolve(-2098206627), title), MessageBoxButtons.OK, If(FailureCount = 0, MessageBoxIcon.Information, MessageBoxIcon.Warning))
            Context.Owner.z_reloadCatalog()
        End Sub
    End Class

    Friend NotInheritable Class CatalogLoadResult
        Public [Error] As String
        Public Items As List(Of C_CatalogItem)
        Public Context As CatalogLoadContext

        Friend Sub Finish()
            Try
                ' The buttons are re-enabled before the error check, so they come back whether or
                ' not the load failed.
                Context.Owner.InstallButton.Enabled = True
                Context.Owner.UpdateAllButton.Enabled = True
                ' Only a non-Nothing Error skips population. Items that are Nothing without an
                ' error are passed on as is.
                If [Error] IsNot Nothing Then
                    Context.Owner.StatusLabel.Text = StringResolver.Resolve(-2098205266)
                    Return
                End If
                Context.Owner.z_populateRows(Items, Context.SelectedIds, Context.ExcludedIds)
            Catch ex As Exception
                SettingsHelpers.Log(E_Level.Error, String.Format(StringResolver.Resolve(-2098205077), ex.Message))
            End Try
        End Sub
    End Class

    Friend NotInheritable Class ThumbnailUpdate
        Public Thumbnail As Image
        Public Loader As IconDownloader

        ''' <summary>
        ''' Copies only the image; Loader must be set separately, since ShowThumbnail reads both the
        ''' form and the key through it.
        ''' </summary>
        Public Sub New(x_other As ThumbnailUpdate)
            If x_other IsNot Nothing Then
                Thumbnail = x_other.Thumbnail
            End If
        End Sub

        Friend Sub ShowThumbnail()
            ' The row is matched by CacheKey, while the cache itself is keyed by Url.
            Loader.Context.Owner.z_setRowIcon(Loader.CacheKey, Thumbnail)
        End Sub
    End Class

    Friend NotInheritable Class CatalogLoadContext
        Public CatalogSource As Func(Of List(Of C_CatalogItem))
        Public SelectedIds As HashSet(Of String)
        Public ExcludedIds As HashSet(Of String)
        Public Owner As CatalogForm

        ''' <summary>
        ''' An exception is turned into Error text with Items left Nothing. Finish then runs on
        ''' Owner's thread either way.
        ''' </summary>
        Friend Sub LoadCatalogInBackground()
            Dim result As New CatalogLoadResult()
            result.Context = Me
            result.Items = Nothing
            result.Error = Nothing
            Try
                result.Items = CatalogSource.Invoke()
            Catch ex As Exception
                result.Error = ex.Message
                SettingsHelpers.Log(E_Level.Warning, String.Format(StringResolver.Resolve(-2098205185), ex.Message))
            End Try
            Owner.BeginInvoke(New Action(AddressOf result.Finish))
        End Sub
    End Class

    Friend NotInheritable Class ViewRefs
        Public Host As CatalogForm
        Public Owner As CatalogForm

        ''' <summary>
        ''' Only Host is copied; IconDownloader posts through Host, not Owner.
        ''' </summary>
        Public Sub New(x_other As ViewRefs)
            If x_other IsNot Nothing Then
                Host = x_other.Host
            End If
        End Sub
    End Class

    Friend NotInheritable Class IconDownloader
        Public Url As String
        Public CacheKey As String
        Public Context As ViewRefs

        Public Sub New(x_other As IconDownloader)
            If x_other IsNot Nothing Then
                Url = x_other.Url
                CacheKey = x_other.CacheKey
            End If
        End Sub

        ''' <summary>
        ''' ConfigureAwait(False) lets the rest of the method run off the form's thread, so the grid
        ''' is updated only through Host.BeginInvoke.
        ''' </summary>
        Friend Async Function FetchIconAsync() As Task
            Dim update As New ThumbnailUpdate(Nothing)
            update.Loader = Me
            update.Thumbnail = Nothing
            Try
                Dim data As Byte() = Await CatalogForm.IconHttpClient.GetByteArrayAsync(Url).ConfigureAwait(False)
                ' Empty or missing data leaves Thumbnail Nothing and leads to the fallback icon.
                If data IsNot Nothing AndAlso data.Length > 0 Then
                    Using stream As New MemoryStream(data)
                        Using source As New Bitmap(stream)
                            ' Copying into a new Bitmap gives an image that does not depend on the
                            ' stream or the source bitmap, which are both disposed right after.
                            update.Thumbnail = IconImaging.Normalize(New Bitmap(source))
                        End Using
                    End Using
                End If
            Catch
                update.Thumbnail = Nothing
            End Try
            If update.Thumbnail IsNot Nothing Then
                ' Only downloaded images are cached. The fallback is never stored, so a later
                ' fetch of the same URL tries the download again.
                CatalogForm.IconCache.TryAdd(Url, update.Thumbnail)
            Else
                update.Thumbnail = CatalogForm.GetFallbackIcon()
            End If
            If update.Thumbnail IsNot Nothing Then
                Try
                    ' The catch covers the form being closed between this check and the
                    ' BeginInvoke call.
                    If Context.Host.IsHandleCreated AndAlso Not Context.Host.IsDisposed Then
                        Context.Host.BeginInvoke(New Action(AddressOf update.ShowThumbnail))
                    End If
                Catch
                End Try
            End If
        End Function
    End Class

    ''' <summary>
    ''' Only the Public properties are visible to data binding through the BindingList. The Friend
    ''' ones carry state that only code reads.
    ''' </summary>
    Friend Class CatalogRow
        Public Property ModuleId As String
        Public Property Title As String
        Public Property Version As String
        Public Property Description As String
        Public Property Installed As Boolean
        Friend Property Runtime As String
        Friend Property BuiltAt As String
        Friend Property InstalledVersion As String
        Friend Property IsLoaded As Boolean
        Friend Property AvailableVersions As List(Of String)
        Friend Property LatestRev As String
    End Class

End Class
