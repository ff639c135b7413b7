' Nested classes that carry state for module, catalog and trial work and hand the results back to
' the form. Each worker calls the form's load and state-reload methods, then queues a
' parameterless UI step with BeginInvoke. The UI step refreshes the module list and details and
' clears the loading and busy flags, so control updates run on the form's thread whichever thread
' ran the worker. Errors go to the log, and some workers queue a fallback that still resets the
' busy state. The remaining classes capture one value so that an instance method can serve as a
' LINQ predicate over module rows, names, trial results or license candidates.
Imports SolnoFen.Global

Partial Friend NotInheritable Class MainForm
    Inherits Form

    ''' <summary>
    ''' Carries ActivationWorker's outcome to the UI step; Count holds the broker resolver's result,
    ''' or 0 when no resolver was found or it threw.
    ''' </summary>
    Friend NotInheritable Class LoadStatusUpdater
        Public Count As Integer
        Public Loader As ActivationWorker

        ''' <summary>
        ''' Queued through BeginInvoke; lists and details refresh and the flags clear before the
        ''' progress label is written, so the label is the last change made.
        ''' </summary>
        Friend Sub ApplyLoadStatus()
            Loader.Host.RefreshModules()
            Loader.Host.RefreshDetails()
            Loader.Host.SetLoading(False)
            Loader.Host.SetBusyState(False, String.Empty)
            ' The module name is shown only after MaskLicenseKey has processed it, and it fills
            ' format slot 0 while Count fills slot 1.
            Loader.Host.progressLabel.Text = String.Format(StringTable.GetString(1110150334), MainForm.MaskLicenseKey(Loader.ModuleName), Count)
        End Sub
    End Class

    ''' <summary>
    ''' Gives StatusTextUpdater its form through Context.Host.
    ''' </summary>
    Friend NotInheritable Class StatusTarget
        Public Message As String
        Public Host As MainForm
    End Class

    ''' <summary>
    ''' Turns the items returned by CatalogSource into a module-id-to-description map and hands it
    ''' to Owner.
    ''' </summary>
    Friend NotInheritable Class CatalogLoadState
        Public CatalogSource As Func(Of List(Of C_CatalogItem))
        Public Owner As MainForm

        ''' <summary>
        ''' Copies only CatalogSource; Owner must be assigned before LoadCatalog, because it is read
        ''' after the source returns, and passing Nothing leaves every field empty.
        ''' </summary>
        Public Sub New(other As CatalogLoadState)
            If other IsNot Nothing Then
                CatalogSource = other.CatalogSource
            End If
        End Sub

        Friend Sub LoadCatalog()
            Dim updater As CatalogDescriptionUpdater = Nothing
            Dim item As C_CatalogItem
            Dim items As List(Of C_CatalogItem)
            Try
                ' Built from Nothing, so the updater starts empty and gets a back-reference to
                ' this state.
                updater = New CatalogDescriptionUpdater(updater)
                updater.State = Me
                items = CatalogSource.Invoke()
                ' A null list ends the load quietly, so nothing is posted and
                ' _fallbackDescriptions keeps its old value.
                If items Is Nothing Then
                    Return
                End If
                ' The map ignores case, so ids that differ only in case share an entry and the
                ' later item wins; items "abc" then "ABC" leave the second item's description.
                updater.Descriptions = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                For Each item In items
                    ' Null items, and items whose id or description IsBlank rejects, are skipped
                    ' rather than stored.
                    If item IsNot Nothing AndAlso Not FileAndHashHelpers.IsBlank(item.ModuleId) AndAlso Not FileAndHashHelpers.IsBlank(item.Description) Then
                        updater.Descriptions(item.ModuleId) = item.Description
                    End If
                Next
                ' BeginInvoke needs a live window handle, so without one, or after disposal, the
                ' map is stored in _fallbackDescriptions directly instead of being applied.
                If Owner.IsHandleCreated AndAlso Not Owner.IsDisposed Then
                    Owner.BeginInvoke(New MethodInvoker(AddressOf updater.ApplyDescriptions))
                Else
                    Owner._fallbackDescriptions = updater.Descriptions
                End If
            Catch ex As Exception
                FileAndHashHelpers.WriteLogEntry(E_Level.Warning, String.Format(StringTable.GetString(1110150235), ex.Message))
            End Try
        End Sub
    End Class

    Friend NotInheritable Class ActivationWorker
        Public ModuleName As String
        Public ModuleId As String
        Public Host As MainForm

        ''' <summary>
        ''' The steps run in order: resolve a count, load the module, reload states, then post
        ''' ApplyLoadStatus. Each of the first three sits in its own Try, so one failing does not
        ''' stop the rest, and only an error outside them reaches the outer handler.
        ''' </summary>
        Friend Sub StartModuleLoad()
            Try
                Dim status As New LoadStatusUpdater()
                status.Loader = Me
                status.Count = 0
                Try
                    ' With no broker, ?. gives Nothing, and TryCast also gives Nothing when the
                    ' resolved object is not a Func(Of String, Integer); either way Count stays 0.
                    Dim resolver As Func(Of String, Integer) = TryCast(Host._broker?.Resolve(StringTable.GetString(1110150170)), Func(Of String, Integer))
                    If resolver IsNot Nothing Then
                        status.Count = resolver.Invoke(ModuleName)
                    End If
                Catch ex As Exception
                    FileAndHashHelpers.WriteLogEntry(E_Level.Warning, String.Format(StringTable.GetString(1110150200), ex.Message))
                End Try
                Try
                    ' Errors from LoadModule and ReloadModuleStates are dropped, so
                    ' ApplyLoadStatus is still posted and the busy state still clears.
                    Host.LoadModule(ModuleId)
                Catch ex As Exception
                End Try
                Try
                    Host.ReloadModuleStates(True)
                Catch ex As Exception
                End Try
                Host.BeginInvoke(New MethodInvoker(AddressOf status.ApplyLoadStatus))
            Catch ex As Exception
                FileAndHashHelpers.WriteLogEntry(E_Level.Error, String.Format(StringTable.GetString(1110150373), ex.Message))
                ' The outer failure path only clears the loading and busy flags, without
                ' refreshing the lists or touching the progress label.
                Host.BeginInvoke(New MethodInvoker(Sub()
                                                       Host.SetLoading(False)
                                                       Host.SetBusyState(False, String.Empty)
                                                   End Sub))
            End Try
        End Sub
    End Class

    Friend NotInheritable Class ModuleActivator
        Public TargetModule As String
        Public ReadyText As String
        Public Host As MainForm

        ''' <summary>
        ''' Copies TargetModule and ReadyText but not Host, which the caller must set before
        ''' ActivateModule.
        ''' </summary>
        Public Sub New(other As ModuleActivator)
            If other IsNot Nothing Then
                TargetModule = other.TargetModule
                ReadyText = other.ReadyText
            End If
        End Sub

        Friend Sub ActivateModule()
            Try
                ' A blank target skips the load, but states are still reloaded and ShowReady still
                ' runs. Unlike ActivationWorker, a throwing LoadModule here skips the reload and
                ' takes the error path.
                If Not FileAndHashHelpers.IsBlank(TargetModule) Then Host.LoadModule(TargetModule)
                Host.ReloadModuleStates(True)
                Host.BeginInvoke(New MethodInvoker(AddressOf ShowReady))
            Catch ex As Exception
                FileAndHashHelpers.WriteLogEntry(E_Level.Error, String.Format(StringTable.GetString(1110150059), ex.Message))
                ' The error path shows a fixed message in red in the status label and passes the
                ' same text to SetBusyState.
                Host.BeginInvoke(New MethodInvoker(Sub()
                                                       Host.statusLabel.Text = StringTable.GetString(1110129698)
                                                       Host.statusLabel.ForeColor = Color.Firebrick
                                                       Host.SetLoading(False)
                                                       Host.SetBusyState(False, StringTable.GetString(1110129698))
                                                   End Sub))
            End Try
        End Sub

        ''' <summary>
        ''' Runs on the form's thread; ReadyText is drawn in GrayText, the normal, non-error colour
        ''' in this file.
        ''' </summary>
        Friend Sub ShowReady()
            Host.statusLabel.Text = ReadyText
            Host.statusLabel.ForeColor = SystemColors.GrayText
            Host.RefreshModules()
            Host.RefreshDetails()
            Host.SetLoading(False)
            Host.SetBusyState(False, String.Empty)
        End Sub
    End Class

    Friend NotInheritable Class ModuleInfoLoader
        Public ModuleInfoSource As Func(Of Dictionary(Of String, C_ModuleInfo))
        Public Host As MainForm

        ''' <summary>
        ''' Reads the info map from ModuleInfoSource and applies it through ModuleInfoApplier.
        ''' </summary>
        Friend Sub LoadModuleInfo()
            Try
                Dim applier As New ModuleInfoApplier()
                applier.Loader = Me
                applier.ModuleInfos = ModuleInfoSource.Invoke()
                ' A null map returns early and leaves the form's _moduleInfos unchanged.
                If applier.ModuleInfos Is Nothing Then
                    Return
                End If
                ' Same handle check as LoadCatalog; without a handle the map is assigned directly
                ' and RefreshDetails is not called.
                If Host.IsHandleCreated AndAlso Not Host.IsDisposed Then
                    Host.BeginInvoke(New MethodInvoker(AddressOf applier.ApplyModuleInfos))
                Else
                    Host._moduleInfos = applier.ModuleInfos
                End If
            Catch ex As Exception
                FileAndHashHelpers.WriteLogEntry(E_Level.Warning, String.Format(StringTable.GetString(1110150541), ex.Message))
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' Binds a module name so that a callback taking one string can pin that value as the module's
    ''' license key through PinLicenseKey.
    ''' </summary>
    Friend NotInheritable Class ModuleClosure
        Public ModuleName As String
        Public Host As MainForm

        Friend Sub ApplyValue(value As String)
            Host.PinLicenseKey(ModuleName, value)
        End Sub
    End Class

    Friend NotInheritable Class TrialSummary
        Public Results As List(Of C_TrialResult)
        Public Context As TrialCheckRunner

        ''' <summary>
        ''' Copies only Results; Context is assigned by RunTrialChecks before the summary is posted.
        ''' </summary>
        Public Sub New(other As TrialSummary)
            If other IsNot Nothing Then
                Results = other.Results
            End If
        End Sub

        Friend Sub ShowTrialSummary()
            Dim predicates As TrialPredicates = Nothing
            Try
                predicates = New TrialPredicates(predicates)
                ' A result counts as ok if its Ok flag is set, or if its Reason matches one fixed
                ' text exactly (ordinal) and DaysLeft is above zero; a null result never counts as
                ' ok.
                predicates.OkPredicate = Function(result As C_TrialResult) result IsNot Nothing AndAlso (result.Ok OrElse (String.Equals(result.Reason, StringTable.GetString(1110150626), StringComparison.Ordinal) AndAlso result.DaysLeft > 0))
                Dim okCount As Integer = Results.Where(New Func(Of C_TrialResult, Boolean)(AddressOf predicates.IsOk)).Count()
                Dim total As Integer = Results.Count
                ' There are three outcomes: all ok (gray), one failing result (red plus a message
                ' box), or several results with some failing (orange). An empty list gives 0 = 0
                ' and so takes the first branch with a count of 0.
                If okCount = total Then
                    ' With exactly one result its DaysLeft is shown; with any other count the
                    ' total is shown instead.
                    Context.Host.profileLabel.Text = If(total = 1, String.Format(StringTable.GetString(1110149414), Results(0).DaysLeft), String.Format(StringTable.GetString(1110149376), total))
                    Context.Host.profileLabel.ForeColor = SystemColors.GrayText
                ElseIf total = 1 Then
                    Dim reasonText As String = MainForm.DescribeTrialReason(Results(0).Reason)
                    Context.Host.profileLabel.Text = String.Format(StringTable.GetString(1110149529), reasonText)
                    Context.Host.profileLabel.ForeColor = Color.Firebrick
                    MessageBox.Show(Context.Host, String.Format(StringTable.GetString(1110149210), Results(0).ModuleId) & Environment.NewLine & Environment.NewLine & reasonText, StringTable.GetString(1110149230), MessageBoxButtons.OK, MessageBoxIcon.Information)
                Else
                    ' The first result that fails the same predicate supplies the reason; if none
                    ' is found the text is empty. For example, 2 ok out of 3 formats as 2, 3 and
                    ' that reason.
                    Dim firstFailed As C_TrialResult = Results.FirstOrDefault(New Func(Of C_TrialResult, Boolean)(AddressOf predicates.IsNotOk))
                    Dim failedReason As String = If(firstFailed Is Nothing, String.Empty, MainForm.DescribeTrialReason(firstFailed.Reason))
                    Context.Host.profileLabel.Text = String.Format(StringTable.GetString(1110149175), okCount, total, failedReason)
                    Context.Host.profileLabel.ForeColor = Color.DarkOrange
                End If
                ' Both buttons are re-enabled whatever the outcome, and the detailed result list
                ' opens only when more than one module was checked.
                Context.Host.saveProfileButton.Enabled = True
                Context.Host.installButton.Enabled = True
                Context.Host.RefreshModules()
                Context.Host.RefreshDetails()
                Context.Host.SetBusyState(False, String.Empty)
                If total > 1 Then
                    Context.Host.ShowTrialResults(Results)
                End If
            Catch ex As Exception
                FileAndHashHelpers.WriteLogEntry(E_Level.Error, String.Format(StringTable.GetString(1110149370), ex.Message))
            End Try
        End Sub
    End Class

    Friend NotInheritable Class ModuleIdFilter
        Public ModuleId2 As String

        ''' <summary>
        ''' The row must not be Nothing, because row.ModuleId is read directly; ModuleKeyFilter
        ''' returns False for Nothing instead.
        ''' </summary>
        Friend Function MatchesModuleId(row As ModuleRow) As Boolean
            Return String.Equals(row.ModuleId, ModuleId2, StringComparison.OrdinalIgnoreCase)
        End Function
    End Class

    Friend NotInheritable Class ModuleInfoApplier
        Public ModuleInfos As Dictionary(Of String, C_ModuleInfo)
        Public Loader As ModuleInfoLoader

        ''' <summary>
        ''' Posted by LoadModuleInfo; replaces the form's whole info map, then redraws the details
        ''' from it.
        ''' </summary>
        Friend Sub ApplyModuleInfos()
            Loader.Host._moduleInfos = ModuleInfos
            Loader.Host.RefreshDetails()
        End Sub
    End Class

    Friend NotInheritable Class ModuleKeyFilter
        Public ModuleKey As String

        Friend Function MatchesModuleKey(row As ModuleRow) As Boolean
            Return row IsNot Nothing AndAlso String.Equals(row.ModuleId, ModuleKey, StringComparison.OrdinalIgnoreCase)
        End Function
    End Class

    ''' <summary>
    ''' Wraps one Func so that IsOk and IsNotOk, which are exact complements, can be passed as
    ''' method delegates to Where and FirstOrDefault.
    ''' </summary>
    Friend NotInheritable Class TrialPredicates
        Public OkPredicate As Func(Of C_TrialResult, Boolean)

        ''' <summary>
        ''' Copies only the predicate; OkPredicate must be set before IsOk or IsNotOk is called.
        ''' </summary>
        Public Sub New(other As TrialPredicates)
            If other IsNot Nothing Then
                OkPredicate = other.OkPredicate
            End If
        End Sub

        Friend Function IsOk(result As C_TrialResult) As Boolean
            Return OkPredicate.Invoke(result)
        End Function

        Friend Function IsNotOk(result As C_TrialResult) As Boolean
            Return Not OkPredicate.Invoke(result)
        End Function
    End Class

    Friend NotInheritable Class PendingModuleFilter
        Public ModuleId3 As String

        Public Sub New(other As PendingModuleFilter)
            If other IsNot Nothing Then
                ModuleId3 = other.ModuleId3
            End If
        End Sub

        ''' <summary>
        ''' Same case-insensitive id test as ModuleIdFilter, with the same requirement that the row
        ''' is not Nothing.
        ''' </summary>
        Friend Function MatchesModuleId(row As ModuleRow) As Boolean
            Return String.Equals(row.ModuleId, ModuleId3, StringComparison.OrdinalIgnoreCase)
        End Function
    End Class

    Friend NotInheritable Class ColorTally
        Public ColorCounts As Dictionary(Of Integer, Integer)

        Public Sub New(other As ColorTally)
            If other IsNot Nothing Then
                ColorCounts = other.ColorCounts
            End If
        End Sub

        ''' <summary>
        ''' Counts how many times each RGB colour is seen; ColorCounts must be created before the
        ''' first call.
        ''' </summary>
        Friend Sub CountColor(pixelColor As Color)
            ' Packs RGB into 24 bits and drops alpha, so colours that differ only in alpha share a
            ' count; R=255, G=128, B=0 gives 16711680 + 32768 + 0 = 16744448.
            Dim key As Integer = (CInt(pixelColor.R) << 16) Or (CInt(pixelColor.G) << 8) Or CInt(pixelColor.B)
            Dim count As Integer = 0
            ' For a new key TryGetValue leaves count at 0, so the first sighting stores 1.
            ColorCounts.TryGetValue(key, count)
            ColorCounts(key) = count + 1
        End Sub
    End Class

    Friend NotInheritable Class TrialCheckRunner
        Public ModuleIds As List(Of String)
        Public TrialChecker As Func(Of String, String, C_TrialResult)
        Public LicenseKey2 As String
        Public Host As MainForm

        ''' <summary>
        ''' Copies the ids, the checker and the key but not Host, which must be set before
        ''' RunTrialChecks.
        ''' </summary>
        Public Sub New(other As TrialCheckRunner)
            If other IsNot Nothing Then
                ModuleIds = other.ModuleIds
                TrialChecker = other.TrialChecker
                LicenseKey2 = other.LicenseKey2
            End If
        End Sub

        ''' <summary>
        ''' Checks every module against the same LicenseKey2, reloads states, and always posts
        ''' ShowTrialSummary at the end.
        ''' </summary>
        Friend Sub RunTrialChecks()
            Dim summary As TrialSummary = Nothing
            summary = New TrialSummary(summary)
            summary.Context = Me
            summary.Results = New List(Of C_TrialResult)()
            Dim result As C_TrialResult
            Dim moduleName As String
            Try
                For Each moduleName In ModuleIds
                    result = TrialChecker.Invoke(moduleName, LicenseKey2)
                    ' A null result becomes a failed result with the module id and a fixed reason,
                    ' so each checked module adds exactly one entry.
                    If result Is Nothing Then
                        result = New C_TrialResult() With {.ModuleId = moduleName, .Ok = False, .Reason = StringTable.GetString(1110149443)}
                    End If
                    summary.Results.Add(result)
                Next
            Catch ex As Exception
                FileAndHashHelpers.WriteLogEntry(E_Level.Error, String.Format(StringTable.GetString(1110149485), ex.Message))
            End Try
            Try
                Host.ReloadModuleStates(True)
            Catch ex As Exception
            End Try
            ' Posted even when the checks or the reload failed, so the busy state is cleared
            ' through ShowTrialSummary.
            Host.BeginInvoke(New MethodInvoker(AddressOf summary.ShowTrialSummary))
        End Sub
    End Class

    Friend NotInheritable Class ModuleRowMatcher
        Public ModuleId4 As String

        Friend Function MatchesModuleId(row As ModuleRow) As Boolean
            ' Same case-insensitive id comparison as the other row filters; the row must not be
            ' Nothing.
            Return String.Equals(row.ModuleId, ModuleId4, StringComparison.OrdinalIgnoreCase)
        End Function
    End Class

    Friend NotInheritable Class PendingChangeState
        Private HasPendingChange As Boolean
        Private PendingKey As String
        Private PendingVersion As String
    End Class

    Friend NotInheritable Class DpiScaler
        Public ScaleFactor As Single

        Public Sub New(other As DpiScaler)
            If other IsNot Nothing Then
                ScaleFactor = other.ScaleFactor
            End If
        End Sub

        ''' <summary>
        ''' Returns value times ScaleFactor, rounded by CInt.
        ''' </summary>
        Friend Function ScaleValue(value As Integer) As Integer
            ' CInt rounds half to even, so 10 × 1.25 = 12.5 gives 12, while 11 × 1.25 = 13.75
            ' gives 14; a ScaleFactor of 0 maps every value to 0.
            Return CInt(value * ScaleFactor)
        End Function
    End Class

    Friend NotInheritable Class ExcludedNameFilter
        Public ExcludedName As String

        Public Sub New(other As ExcludedNameFilter)
            If other IsNot Nothing Then
                ExcludedName = other.ExcludedName
            End If
        End Sub

        ''' <summary>
        ''' The comparison ignores case, and String.Equals treats two Nothing values as equal, so
        ''' Nothing is excluded when ExcludedName is Nothing.
        ''' </summary>
        Friend Function IsNotExcluded(name As String) As Boolean
            Return Not String.Equals(name, ExcludedName, StringComparison.OrdinalIgnoreCase)
        End Function
    End Class

    Friend NotInheritable Class ModuleStarter
        Public ModuleName As String
        Public Host As MainForm

        ''' <summary>
        ''' The first reload sits outside the inner Try, so if it throws, the broker call and second
        ''' reload are skipped and the error path runs.
        ''' </summary>
        Friend Sub StartModule()
            Try
                Host.ReloadModuleStates(True)
                Try
                    If Not FileAndHashHelpers.IsBlank(ModuleName) Then
                        ' The resolver is looked up only for a non-blank name, and the count is
                        ' logged only when it is positive.
                        Dim resolver As Func(Of String, Integer) = TryCast(Host._broker?.Resolve(StringTable.GetString(1110150005)), Func(Of String, Integer))
                        Dim count As Integer = If(resolver IsNot Nothing, resolver.Invoke(ModuleName), 0)
                        If count > 0 Then
                            FileAndHashHelpers.WriteLogEntry(E_Level.Info, String.Format(StringTable.GetString(1110149913), count))
                        End If
                    End If
                Catch ex As Exception
                    FileAndHashHelpers.WriteLogEntry(E_Level.Warning, String.Format(StringTable.GetString(1110150104), ex.Message))
                End Try
                ' The second reload runs after the broker call, and its errors are dropped so that
                ' ShowModuleLoaded is still posted.
                Try
                    Host.ReloadModuleStates(True)
                Catch ex As Exception
                End Try
                Host.BeginInvoke(New MethodInvoker(AddressOf ShowModuleLoaded))
            Catch ex As Exception
                FileAndHashHelpers.WriteLogEntry(E_Level.Error, String.Format(StringTable.GetString(1110150023), ex.Message))
                ' The failure path shows a fixed red status message and passes the same text to
                ' SetBusyState.
                Host.BeginInvoke(New MethodInvoker(Sub()
                                                       Host.statusLabel.Text = StringTable.GetString(1110129716)
                                                       Host.statusLabel.ForeColor = Color.Firebrick
                                                       Host.SetLoading(False)
                                                       Host.SetBusyState(False, StringTable.GetString(1110129716))
                                                   End Sub))
            End Try
        End Sub

        ''' <summary>
        ''' Lists and details are refreshed before SelectModuleRow, so selection works on the
        ''' refreshed rows; the buttons update and the start notice is sent last.
        ''' </summary>
        Friend Sub ShowModuleLoaded()
            Host.RefreshModules()
            Host.RefreshDetails()
            Host.SelectModuleRow(ModuleName)
            Host.SetLoading(False)
            Host.SetBusyState(False, String.Empty)
            Host.UpdateActionButtons()
            Host.NotifyModuleStarted(ModuleName)
        End Sub
    End Class

    Friend NotInheritable Class TrialState
        Private IsTrialActive As Boolean
        Private TrialKey As String
        Private TrialDays As Integer
        Private TrialExpiry As DateTime?
    End Class

    Friend NotInheritable Class BusyStateArgs
        Public Enabled2 As Boolean
        Public StatusText As String
        Public Host As MainForm

        ''' <summary>
        ''' Lets SetBusyState, which takes two arguments, be posted as a parameterless
        ''' MethodInvoker.
        ''' </summary>
        Friend Sub ApplyEnabledState()
            Host.SetBusyState(Enabled2, StatusText)
        End Sub
    End Class

    Friend NotInheritable Class StatusTextUpdater
        Public StatusText As String
        Public Context As StatusTarget

        ''' <summary>
        ''' Blank text shows a fixed red message. Other text shows red when it starts with one fixed
        ''' prefix (case ignored), and gray otherwise. SetBusyState is not called here, only
        ''' SetLoading.
        ''' </summary>
        Friend Sub ApplyStatusText()
            If FileAndHashHelpers.IsBlank(StatusText) Then
                Context.Host.statusLabel.Text = StringTable.GetString(1110149815)
                Context.Host.statusLabel.ForeColor = Color.Firebrick
            Else
                Dim isError As Boolean = StatusText.StartsWith(StringTable.GetString(1110149465), StringComparison.OrdinalIgnoreCase)
                Context.Host.statusLabel.Text = StatusText
                Context.Host.statusLabel.ForeColor = If(isError, Color.Firebrick, SystemColors.GrayText)
            End If
            Context.Host.RefreshModules()
            Context.Host.RefreshDetails()
            Context.Host.SetLoading(False)
        End Sub
    End Class

    Friend NotInheritable Class CandidateResolver
        Public Row As ModuleRow

        Public Sub New(other As CandidateResolver)
            If other IsNot Nothing Then
                Row = other.Row
            End If
        End Sub

        ''' <summary>
        ''' A candidate matches when it is non-null, its Key is not blank, its State equals one
        ''' fixed value (case ignored), and its PlanLabel (Nothing read as empty) equals
        ''' Row.Plan.Label (case ignored). Row and Row.Plan must both be set.
        ''' </summary>
        Friend Function MatchesLicenseCandidate(candidate As C_LicenseCandidate) As Boolean
            If candidate IsNot Nothing AndAlso Not FileAndHashHelpers.IsBlank(candidate.Key) AndAlso String.Equals(candidate.State, StringTable.GetString(1110149952), StringComparison.OrdinalIgnoreCase) Then
                Return String.Equals(If(candidate.PlanLabel, String.Empty), Row.Plan.Label, StringComparison.OrdinalIgnoreCase)
            End If
            Return False
        End Function
    End Class

    Partial Friend Class ModuleRow
        Public Property Selected As Boolean
        Public Property AutoUpdate As Boolean
        Public Property Icon As Image
        ''' <summary>
        ''' Every row filter in this file compares this value using OrdinalIgnoreCase.
        ''' </summary>
        Public Property ModuleId As String
        Public Property Version As String
        Public Property ForceVersion As Boolean
        Public Property Enabled As Boolean
        Public Property LicenseKey As String
        Public Property Status As String
        Friend Property State As E_Access
        Friend Property Reason As String
        Friend Property KeyReason As String
        Friend Property Plan As C_Plan
        Friend Property Trial As C_Trial
        Friend Property Caps As List(Of String)
        Friend Property AutoSignIn As Boolean
        Friend Property SignedOut As Boolean
        Friend Property AvailableVersions As List(Of String)
        Friend Property DeferredByLegacy As Boolean
        ''' <summary>
        ''' Each Was property has a same-named, same-typed current counterpart above (Enabled,
        ''' LicenseKey, AutoUpdate, Version, AutoSignIn, ForceVersion), so the row can hold two
        ''' values for each of these settings.
        ''' </summary>
        Friend Property WasEnabled As Boolean
        Friend Property WasKey As String
        Friend Property WasAutoUpdate As Boolean
        Friend Property WasVersion As String
        Friend Property WasAutoSignIn As Boolean
        Friend Property WasForceVersion As Boolean
        Friend Property LoadBlocked As Boolean
        Friend Property LoadReason As String
        Friend Property Candidates As List(Of C_LicenseCandidate)
    End Class
End Class
