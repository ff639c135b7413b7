' Looks up, kills and starts processes, parses and formats dates, and wraps small array and list
' operations for InventorHelpers. Most methods catch their own exceptions, clear Err and return a
' neutral value such as Nothing, False, String.Empty or a default Date instead of throwing. The
' process check runs from f_Process_MutiInventor_Processes through FilterBackgroundProcesses and
' ConfirmKillProcesses into f_Process_Kill_Processes_RetunOnceTerminated. That method then polls
' AreProcessesGone until the killed ids vanish from the lookup done by f_Process_Get_Process.
' Several date helpers fall back to the shared format oTFormat(0), and single list items go
' through f_List_Add, which skips duplicates by default.
Imports System.Globalization
Imports System.Reflection
Imports SolnoFen.Shield

Partial Class InventorHelpers

#Region "Process"


    ''' <summary>
    ''' Thin wrapper over GetProcessesByNameOrNull, so callers can treat Nothing as "no such
    ''' process" and never receive a zero-length array.
    ''' </summary>
    Friend Function f_Process_Get_Process(oProcessName As String) As Process()
        Try

            Dim a = GetProcessesByNameOrNull(oProcessName)
            Return a

        Catch ex As Exception
            Err.Clear()
        End Try
        Return Nothing
    End Function


    ''' <summary>
    ''' Scans every running process and keeps those whose ProcessName matches oProcess ignoring case
    ''' through ToLower. It returns Nothing when nothing matches or the enumeration fails; otherwise
    ''' the array is sized exactly to the matches, so three matches give indices 0 to 2.
    ''' </summary>
    Private Function ScanProcessesByName(oProcess As String) As Process()
        Dim ProcessList = New List(Of Process)


        Try

            For Each Item In System.Diagnostics.Process.GetProcesses

                If Item.ProcessName.ToLower = oProcess.ToLower Then
                    ProcessList.Add(Item)
                End If

            Next

            If ProcessList.Count < 1 Then Return Nothing

            Dim ReturnList = New Process(ProcessList.Count - 1) {}
            ProcessList.CopyTo(ReturnList)
            Return ReturnList


        Catch ex As Exception
            Err.Clear()
        End Try
        Return Nothing

    End Function

    Private Function GetProcessesByNameOrNull(oProcess As String) As Process()
        Dim foundProcesses As Process()
        Try
            foundProcesses = Diagnostics.Process.GetProcessesByName(oProcess)
            ' An empty array from GetProcessesByName falls through to Nothing, so callers only
            ' ever see Nothing or a non-empty array.
            If Not foundProcesses Is Nothing Then
                If foundProcesses.Length >= 1 Then
                    Return foundProcesses
                End If
            End If

        Catch ex As Exception
            Err.Clear()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Kill returns without waiting for the process to exit, which is why the multi-process path
    ''' polls separately. A Nothing process throws inside the Try and is reported as False.
    ''' </summary>
    Friend Function f_Process_Kill(ByRef oProcess As Process) As Boolean
        Try
            oProcess.Kill()
            Return True
        Catch ex As Exception
            Err.Clear()
        End Try
        Return False
    End Function


    Friend Function f_Process_Kill_Processes_RetunOnceTerminated(ByRef oProcesses As Process(), ByVal oPName As String) As Boolean
        Try

            ' A Nothing array counts as already terminated.
            If oProcesses Is Nothing Then Return True
            ' One slot per process; j walks alongside the For Each because that loop has no index.
            Dim procids(0 To oProcesses.Length - 1) As Integer
            Dim j = 0
            Dim failedIds As New List(Of Integer)

            For Each p In oProcesses
                procids(j) = p.Id
                ' A failed kill is only recorded; the remaining processes are still killed before
                ' the wait starts.
                If Not f_Process_Kill(p) Then failedIds.Add(p.Id)
                j += 1
            Next
            ' Blocks until none of the recorded ids is still listed under oPName, unless a process
            ' that could not be killed is still listed, which gives False. The ids are
            ' captured before Kill so the check does not depend on the killed Process objects.
            Do Until AreProcessesGone(procids, oPName)
                If failedIds.Count > 0 AndAlso Not AreProcessesGone(failedIds.ToArray(), oPName) Then Return False
            Loop

            Return True

        Catch ex As Exception
            Err.Clear()
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Returns False as soon as any process now listed under oProcessN has an id in oProcesses. For
    ''' example, ids 12 and 40 against listed ids 40 and 77 give False. No listing or a lookup error
    ''' counts as gone, so an error ends the caller's wait loop instead of keeping it spinning.
    ''' </summary>
    Private Function AreProcessesGone(oProcesses As Integer(), oProcessN As String) As Boolean
        Try

            Dim Processes = f_Process_Get_Process(oProcessN)
            If Processes Is Nothing Then Return True


            For Each p In Processes
                If oProcesses.Contains(p.Id) Then Return False
            Next
            Return True

        Catch ex As Exception
            Err.Clear()
        End Try
        Return True

    End Function
    ''' <summary>
    ''' Close releases the Process object's resources but leaves the underlying process running,
    ''' unlike f_Process_Kill.
    ''' </summary>
    Friend Function f_Process_Close(ByRef oProcess As Process) As Boolean
        Try

            oProcess.Close()
            Return True
        Catch ex As Exception
            Err.Clear()
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Returns True when at most one process named by BmConst.InventorProcessString runs. With
    ''' several, silent mode fails at once. Otherwise the user is first offered a kill of the
    ''' windowless instances and then asked to close the rest.
    ''' </summary>
    Friend Function f_Process_MutiInventor_Processes(Optional oTSilent As Boolean = False, Optional oTDisName As String = "Lorlato Sign Out") As Boolean

        Dim procs = f_Process_Get_Process(BmConst.InventorProcessString)
        If procs Is Nothing Then Return True

        If procs.Length <= 1 Then Return True
        ' Silent mode never prompts, so more than one process simply fails the check.
        If oTSilent Then Return False


        '--------------Seems there is more an one inventor open. We close those that are running in background
        Dim x_bgprocs = FilterBackgroundProcesses(procs)
        If Not x_bgprocs Is Nothing Then 'If there is any inventor running in background...terminate them
            ' A refused prompt, or a kill whose end cannot be confirmed, stops the whole check
            ' with False.
            If Not ConfirmKillProcesses(x_bgprocs, oTDisName) Then Return False
            procs = Nothing
            ' Re-query after the kill so the count reflects only the processes still alive.
            procs = f_Process_Get_Process(BmConst.InventorProcessString)
        End If

        If procs Is Nothing Then Return True
        If procs.Length <= 1 Then Return True


        '-------------- Still there is more than one, nothing was running in background
        Dim amsg = BmConst.EmojiMultuple & "Multiple Inventor.exe processes are running" & vbLf &
                    "[" & CStr(procs.Length) & "] Inventor.exe processes are running! Please close all Inventor.exe instances" & vbLf &
                    "and try it again." & vbLf & vbLf &
                    "--Please watch for the Inventor Hidden processes--"

        Dim answer = f_ASK_User(amsg,
                                vbAbortRetryIgnore + vbInformation,
                                oTDisName)
        ' Only Retry continues; Abort, Ignore or any other result returns False.
        If Not answer = MsgBoxResult.Retry Then
            Return False
        End If

        ' Retry re-runs the whole check recursively, including the background filter, so each
        ' attempt works on a fresh process list. The recursion ends only when the count drops to
        ' one or the user picks another button.
        Return f_Process_MutiInventor_Processes(oTSilent, oTDisName)

    End Function

    ''' <summary>
    ''' Asks the user before killing the given processes, then blocks until they vanish from the
    ''' process list. Only a Yes answer leads to the kill; any other answer returns False without
    ''' touching the processes.
    ''' </summary>
    Private Function ConfirmKillProcesses(ByRef oProcess As Process(), oTDisName As String) As Boolean
        Dim Amsgg = BmConst.EmojiMultuple & "SolnoFen has detected multiple hidden instances running [" & CStr(oProcess.Length) & "] of inventor.exe on your background" & vbLf &
                                      "Would you like to terminate the inventor  hidden processes that are running in background" & vbLf & vbLf &
                                      "--Please watch for the Inventor icon to be removed from the List--"

        If Not f_ASK_User(Amsgg,
                             MsgBoxStyle.Information + vbOKCancel + vbAbortRetryIgnore,
                             oTDisName) = MsgBoxResult.Yes Then
            Return False
        End If

        If Not f_Process_Kill_Processes_RetunOnceTerminated(oProcess, BmConst.InventorProcessString) Then
            Return False

        End If
        Return True
    End Function


    ''' <summary>
    ''' Keeps the processes that f_Process_IsRunningInBackground flags. An exception part-way keeps
    ''' those already collected, and an empty result becomes Nothing so the caller's Is Nothing test
    ''' decides whether anything needs killing.
    ''' </summary>
    Private Function FilterBackgroundProcesses(oProcesses As Process()) As Process()
        Dim ProcessList As New List(Of Process)
        Try
            For Each oTPro In oProcesses

                If f_Process_IsRunningInBackground(oTPro) Then ProcessList.Add(oTPro)

            Next


        Catch ex As Exception
            Err.Clear()
        End Try

        If ProcessList.Count < 1 Then Return Nothing

        Dim oTProcess(0 To ProcessList.Count - 1) As Process
        ProcessList.CopyTo(oTProcess)
        Return oTProcess
    End Function
    Friend Function f_Process_IsRunningInBackground(oTProcess As Process) As Boolean
        Try

            ' A process counts as background when f_String_IsNotEmptyAndNotNothing rejects its
            ' MainWindowTitle. If reading the title throws, the process is not treated as
            ' background.
            If Not f_String_IsNotEmptyAndNotNothing(oTProcess.MainWindowTitle) Then
                Return True
            End If

        Catch ex As Exception
            Err.Clear()
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Reads the description from the main module's version resource. Access to another process's
    ''' modules can fail, and that case returns String.Empty.
    ''' </summary>
    Friend Function f_Process_FileDescription(oTProcess As Process) As String
        Try
            Return oTProcess.MainModule.FileVersionInfo.FileDescription
        Catch ex As Exception
            Err.Clear()
        End Try
        Return String.Empty
    End Function


    Friend Sub S_Start_website(Optional oURL As String = "https://dormedex.de/")
        Try
            Dim myProcess = New Process()


            ' With UseShellExecute the file name is handed to the shell, so a URL opens in its
            ' default handler instead of being run as an executable.
            myProcess.StartInfo.UseShellExecute = True

            myProcess.StartInfo.FileName = oURL

            myProcess.Start()
        Catch ex As Exception
            Err.Clear()
        End Try

    End Sub


    Friend Function f_Start_Process(oProcessName As String) As Process

        Try

            ' oProcessName is passed as Explorer's argument, so the returned Process belongs to
            ' explorer.exe and not to the item it opens.
            Return Process.Start("explorer.exe", oProcessName)

        Catch ex As Exception
            Err.Clear()
        End Try
        Return Nothing
    End Function
    Friend Sub S_Process_Shell_Start(oProcessName As String)
        Try
            ' Shell runs the command line with a normal focused window; errors such as a missing
            ' file are swallowed.
            Shell(oProcessName, AppWinStyle.NormalFocus)
        Catch ex As Exception
            Err.Clear()
        End Try
    End Sub
    ''' <summary>
    ''' Without oBackgound the arguments go straight to Process.Start. With it, a hidden start with
    ''' no window is built from oSendCMD.ToString, so oSendCMD must be set in that mode or the call
    ''' returns Nothing.
    ''' </summary>
    Friend Function f_Process_Start_with_CMD(oFFileName As String, Optional oSendCMD As Object = Nothing, Optional oBackgound As Boolean = False) As Process
        Try
            If Not oBackgound Then
                Return Process.Start(oFFileName, oSendCMD)
            End If

            Dim Pr As New ProcessStartInfo(oFFileName) With {.Arguments = oSendCMD.ToString,
                                                                  .WindowStyle = ProcessWindowStyle.Hidden,
                                                                  .CreateNoWindow = True}
            Return Process.Start(Pr)

        Catch ex As Exception
            Err.Clear()
        End Try
        Return Nothing
    End Function
#End Region

#Region "Date"
    Friend Function f_Date_ConvertStringToDate(oDateString As String) As Date
        Try
            ' Date.Parse uses the current culture. Unparseable input yields New Date, which
            ' callers cannot tell apart from a real date of that value.
            Return Date.Parse(oDateString)
        Catch ex As Exception
            Err.Clear()
        End Try
        Return New Date
    End Function
    Friend Function f_Date_difference(oOldDateString As Date,
                                           oNewestDateString As Date,
                                           ByRef oDateDiff As Integer,
                                           Optional oDinterval As DateInterval = DateInterval.Day) As Boolean

        Try

            ' DateDiff returns its third argument minus its second, and the newest date is passed
            ' second, so the result is old minus newest. With old three days before newest,
            ' oDateDiff becomes -3. A CInt overflow on a fine interval over a huge span returns
            ' False and leaves oDateDiff unchanged.
            Dim x = CInt(DateDiff(oDinterval, oNewestDateString, oOldDateString))
            oDateDiff = x
            Return True

        Catch ex As Exception
            Err.Clear()
        End Try
        Return False
    End Function
    Friend Function f_Date_TodaysDate_String(Optional oTimeFormat As String = "") As String
        Try
            If Not f_String_IsNotEmptyAndNotNothing(oTimeFormat) Then oTimeFormat = oTFormat(0)
            ' Today carries a midnight time, so any time specifiers in the format print zeros.
            Return CDate(Today).ToString(oTimeFormat)
        Catch ex As Exception
            Err.Clear()
        End Try
        Return String.Empty
    End Function
    Friend Function f_Date_ConvertDateToString(oDate As Date, Optional oTimeFormat As String = "") As String
        Try
            If Not f_String_IsNotEmptyAndNotNothing(oTimeFormat) Then oTimeFormat = oTFormat(0)
            Return oDate.ToString(oTimeFormat)
        Catch ex As Exception
            Err.Clear()
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Adds oNrOfDays to today or to the parsed oSDate_String and formats the result with
    ''' oTFormat(0); a negative count goes back in time. A string that IsDate rejects gives
    ''' String.Empty.
    ''' </summary>
    Friend Function f_Date_GetDate_afterAddingNrOfDays(oNrOfDays As Integer, Optional oSDate_String As String = "") As String

        Try

            Dim x_OldDate As Date
            If Not f_String_IsNotEmptyAndNotNothing(oSDate_String) Then
                x_OldDate = CDate(Today)
            Else

                ' Checked first because f_Date_ConvertStringToDate would otherwise turn bad input
                ' silently into the default Date.
                If Not f_Date_ISDate(oSDate_String) Then Return String.Empty
                x_OldDate = f_Date_ConvertStringToDate(oSDate_String)

            End If


            Return x_OldDate.AddDays(oNrOfDays).ToString(oTFormat(0))


        Catch ex As Exception
            Err.Clear()
        End Try
        Return String.Empty
    End Function


    Friend Function f_Date_ISDate(oIDate As Object) As Boolean

        Try

            Return IsDate(oIDate)


        Catch ex As Exception
            Err.Clear()
        End Try
        Return False
    End Function


    ''' <summary>
    ''' Unlike f_Date_difference, the result here is newest minus old in whole days, so old two days
    ''' before newest gives 2. The IsDate checks run before the Try, and Or evaluates both of them.
    ''' </summary>
    Friend Function f_Date_DateDiff_BetweenTwoStrings(oNewestDateString As String,
                                                           oOldDateString As String,
                                                           ByRef oDDiff As Integer) As Boolean
        If Not f_Date_ISDate(oNewestDateString) Or Not f_Date_ISDate(oOldDateString) Then Return False
        Try

            Dim dates(1) As Date

            dates(0) = f_Date_ConvertStringToDate(oOldDateString)
            dates(1) = f_Date_ConvertStringToDate(oNewestDateString)
            ' DateDiff returns Long; the day count between any two valid dates fits the implicit
            ' narrowing to Integer.
            oDDiff = DateDiff(DateInterval.Day, dates(0), dates(1))
            Return True

        Catch ex As Exception
            Err.Clear()
        End Try
        Return False
    End Function
    ''' <summary>
    ''' CompareTo returns a negative number, zero or a positive number as the first date is earlier
    ''' than, equal to or later than the second.
    ''' </summary>
    Friend Function f_Date_CompareTo(oTDateToCompareto As Date, oTDatetobeCompared As Date) As Integer
        Try
            Return oTDateToCompareto.CompareTo(oTDatetobeCompared)
        Catch ex As Exception
            Err.Clear()
        End Try
    End Function
    Friend Function f_Date_Now() As Date
        Try
            Return Date.Now
        Catch ex As Exception
            Err.Clear()
        End Try
        Return CDate(String.Empty)
    End Function


    ''' <summary>
    ''' The parameter oTFormat hides the shared default format used by the other date helpers.
    ''' Without a culture, the current culture formats the value.
    ''' </summary>
    Friend Function f_Date_TimeNow_ToString(oTFormat As String, Optional oCulture As CultureInfo = Nothing) As String

        Try
            Dim x_date = Me.f_Date_Now

            If oCulture Is Nothing Then Return x_date.ToString(oTFormat)

            Return x_date.ToString(oTFormat, oCulture)


        Catch ex As Exception
            Err.Clear()
        End Try

        Return String.Empty
    End Function
    ''' <summary>
    ''' Builds a custom format string for Date.ToString, not a formatted time. Date and time
    ''' specifiers are collected separately in list order and joined with their own separators. With
    ''' the default separators, Year, Month, Day, Hour and Minute give "yyyy-MM-dd_HH-mm", and Hour
    ''' with Second alone gives "HH-ss".
    ''' </summary>
    Friend Function f_Date_GetFormattedTimestamp(parts As List(Of Enum_DatePart),
                                              Optional dateSep As String = "-",
                                              Optional timeSep As String = "-",
                                              Optional dateTimeSep As String = "_") As String
        Try


            Dim dateParts As New List(Of String)
            Dim timeParts As New List(Of String)

            For Each part In parts
                Select Case part
                    Case Enum_DatePart.Year
                        dateParts.Add("yyyy")
                    Case Enum_DatePart.Month
                        dateParts.Add("MM")
                    Case Enum_DatePart.Day
                        dateParts.Add("dd")
                    Case Enum_DatePart.Hour
                        timeParts.Add("HH")
                    Case Enum_DatePart.Minute
                        timeParts.Add("mm")
                    Case Enum_DatePart.Second
                        timeParts.Add("ss")
                End Select
            Next

            Dim datePart As String = String.Join(dateSep, dateParts)
            Dim timePart As String = String.Join(timeSep, timeParts)

            ' dateTimeSep is inserted only when both groups are non-empty. With one group empty,
            ' only the other group is returned, and an empty parts list returns String.Empty.
            If dateParts.Count > 0 And timeParts.Count > 0 Then
                Return String.Format("{0}{1}{2}", datePart, dateTimeSep, timePart)
            Else
                Return datePart & timePart
            End If


        Catch ex As Exception
            Err.Clear()
        End Try
        Return String.Empty
    End Function


    ''' <summary>
    ''' With oIncreaseBy1 the array grows by one slot and keeps its values, so length 3 becomes 4.
    ''' Otherwise it is resized to oNewSize, truncating or padding with Nothing. A Nothing array
    ''' first becomes a one-slot array, which already counts as the grown result in increase mode. A
    ''' negative oNewSize makes Array.Resize throw, which returns False.
    ''' </summary>
    Friend Function f_Array_String_ArrayReSize(ByRef oTArray() As String, Optional oIncreaseBy1 As Boolean = True, Optional oNewSize As Integer = 0) As Boolean
        Try

            If oTArray Is Nothing Then
                ReDim oTArray(0)
                If oIncreaseBy1 Then Return True
            End If

            If oIncreaseBy1 Then oNewSize = oTArray.Length + 1
            Array.Resize(oTArray, oNewSize)

            Return True
        Catch ex As Exception
            Err.Clear()
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Same rules as the String version, with new slots set to 0.
    ''' </summary>
    Friend Function f_Array_Double_ArrayReSize(ByRef oTArray() As Double, Optional oIncreaseBy1 As Boolean = True, Optional oNewSize As Integer = 0) As Boolean
        Try

            If oTArray Is Nothing Then
                ReDim oTArray(0)
                If oIncreaseBy1 Then Return True
            End If

            If oIncreaseBy1 Then oNewSize = oTArray.Length + 1
            Array.Resize(oTArray, oNewSize)

            Return True
        Catch ex As Exception
            Err.Clear()
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Nothing and zero length both count as empty, and an error also reports True.
    ''' </summary>
    Friend Function f_Array_IsNothingOrEmpty(ByRef oArray As System.Array) As Boolean
        Try
            If oArray Is Nothing Then Return True
            If oArray.Length <= 0 Then Return True
            Return False
        Catch ex As Exception
            Err.Clear()
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Returns a zero-length array rather than Nothing.
    ''' </summary>
    Friend Function f_Array_CreateNewArray(Of T)() As T()
        Try
            Return New T() {}
        Catch ex As Exception
            Err.Clear()
        End Try
        Return Nothing
    End Function
    '----------------------------------------------------------------
    '----------------------------------------------------------------
    '--                     LIST functions
    '----------------------------------------------------------------
    '----------------------------------------------------------------
    Friend Function f_List_CreateNewList(Of T)() As List(Of T)
        Try
            Return New List(Of T)
        Catch ex As Exception
            Err.Clear()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' oItem goes through f_List_Add, so the duplicate check applies to it. oItems is appended
    ''' afterwards through f_List_AddRange.
    ''' </summary>
    Friend Function f_List_CreateNewAndAddItems(Of T)(Optional oItem As T = Nothing,
                                                           Optional oItems() As T = Nothing) As List(Of T)
        Try
            Dim ReturnList = f_List_CreateNewList(Of T)()
            If Not oItem Is Nothing Then
                f_List_Add(ReturnList, oItem)
            End If
            If Not oItems Is Nothing Then
                f_List_AddRange(ReturnList, oItems)
            End If


            Return ReturnList

        Catch ex As Exception
            Err.Clear()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Source and target share TTarget, so each item is copied into a fresh TTarget. Every writable
    ''' property is set from the same-named property on the item's runtime type. Values are assigned
    ''' as they are, so reference-type properties stay shared with the source. Any exception, such
    ''' as a Nothing item or an indexed property, discards the whole result and returns Nothing.
    ''' </summary>
    Friend Function f_List_AutoConvertList(Of TTarget As New)(sourceList As List(Of TTarget)) As List(Of TTarget)
        Try


            Dim targetList As New List(Of TTarget)
            Dim i As Integer
            For Each item In sourceList
                Dim newItem As New TTarget()
                Dim sourceProps = GetType(TTarget).GetProperties()
                For i = 0 To sourceProps.Length - 1
                    Dim targetProp = sourceProps(i)
                    Dim sourceProp = item.GetType().GetProperty(targetProp.Name)
                    If sourceProp IsNot Nothing AndAlso targetProp.CanWrite Then
                        targetProp.SetValue(newItem, sourceProp.GetValue(item))
                    End If
                Next
                targetList.Add(newItem)
            Next

            Return targetList

        Catch ex As Exception
            Err.Clear()
        End Try
        Return Nothing
    End Function
    Friend Function f_List_Contains(Of TTarget)(oTList As List(Of TTarget), oItem As TTarget) As Boolean
        Try
            ' Uses the default equality comparer; a Nothing list throws here and reports False.
            Return oTList.Contains(oItem)
        Catch
            Err.Clear()
        End Try
        Return False
    End Function

    Friend Function f_List_Contains(oTList As Object, oItem As Object) As Boolean
        Try

            ' Late-bound call, so any object whose Contains member accepts oItem works. An object
            ' without one fails at run time and reports False.
            Return oTList.Contains(oItem)

        Catch
            Err.Clear()
        End Try
        Return False
    End Function
    ''' <summary>
    ''' With oContainsCheck, an item already in the list is rejected with False; with the check off,
    ''' duplicates are appended. A Nothing list passes the Contains check as False, then the Add
    ''' throws, so the result is still False.
    ''' </summary>
    Friend Function f_List_Add(Of TTarget)(ByRef oTList As List(Of TTarget),
                                                oItem As TTarget,
                                                Optional oContainsCheck As Boolean = True) As Boolean

        Try
            If oContainsCheck Then

                If f_List_Contains(oTList, oItem) Then Return False

                oTList.Add(oItem)
                Return True

            End If

            oTList.Add(oItem)
            Return True


        Catch
            Err.Clear()
        End Try
        Return False


    End Function

#End Region

End Class
