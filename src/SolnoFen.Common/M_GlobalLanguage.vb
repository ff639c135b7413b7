Option Strict On
Option Explicit On
Option Infer Off

Imports System.IO

Module M_GlobalLanguage

#Region "State (observability)"

    Private ReadOnly lockEvents As New Object()
    Private ReadOnly evListeners As New List(Of Action(Of String))

    ''' <summary>Last write result for tests; null = no write attempted yet.</summary>
    Friend g_lastWriteOk As Boolean? = Nothing

    ''' <summary>Last write error message (ok=False). String.Empty otherwise.</summary>
    Friend g_lastWriteError As String = String.Empty

    ''' <summary>UTC stamp of the last writer call. Null = no write yet.</summary>
    Friend g_lastEntryStamp As Date? = Nothing

    ''' <summary>Absolute path of the JSON file used by the last writer call. String.Empty
    ''' if path could not be resolved. Diagnostic only.</summary>
    Friend g_lastPath As String = String.Empty

#End Region

    ''' <summary>
    ''' Full absolute path of the Language.json file under the user's AppData folder. Returns String.Empty if it cannot be resolved.
    ''' </summary>
    Friend Function f_path() As String
        Try
            Dim sAppData As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
            Return Path.Combine(sAppData, StringDecoder.GetString(-703973698), StringDecoder.GetString(-703973713), StringDecoder.GetString(-703973546), StringDecoder.GetString(-703973561), StringDecoder.GetString(-703973512))
        Catch
            ' Callers treat an empty path as "no file"; writes then fail with a recorded
            ' error.
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Reads the current global culture code from Language.json. Returns String.Empty if the file/key is absent or invalid.
    ''' </summary>
    Friend Function f_get() As String
        Return ReadLanguageField(StringDecoder.GetString(-703973530))
    End Function

    ''' <summary>
    ''' Reads the last-used culture code from Language.json. Returns String.Empty if the file/key is absent or invalid.
    ''' </summary>
    Friend Function f_getLastUsed() As String
        Return ReadLanguageField(StringDecoder.GetString(-703973609))
    End Function

    ''' <summary>
    ''' Sets the global culture in Language.json and notifies the subscribers. An empty culture also clears the last-used culture.
    ''' </summary>
    Friend Sub s_set(ByVal culture As String)
        Try
            Dim use As String = If(culture, String.Empty)
            ' A null culture is stored as empty. Empty also clears the last-used culture.
            NotifyAndWriteLanguage(use, Nothing, String.IsNullOrEmpty(use))
            ' Runs after the write, so listeners that call f_get see the new value if the
            ' write succeeded. Listeners are notified even when the write failed, because that
            ' failure is only recorded in g_lastWriteOk.
            NotifyListeners(use)

        Catch ex As Exception
            g_lastWriteOk = False
            g_lastWriteError = String.Format(StringDecoder.GetString(-703973632), ex.GetType().FullName, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Number of active subscribers to the language-changed event. For diagnostic/test use.
    ''' </summary>
    Friend Function f_subscriberCount() As Integer
        SyncLock lockEvents
            Return evListeners.Count
        End SyncLock
    End Function

    ''' <summary>
    ''' Persists the last culture used in Language.json without modifying the current selection.
    ''' </summary>
    Friend Sub s_setLastUsed(ByVal culture As String)
        Try
            ' Null or empty input is ignored, so this never clears the last-used culture. Only
            ' s_set with an empty culture does that.
            If String.IsNullOrEmpty(culture) Then Return
            ' The case-insensitive match skips rewriting the file when only the casing
            ' differs.
            If String.Equals(f_getLastUsed(), culture, StringComparison.OrdinalIgnoreCase) Then Return
            NotifyAndWriteLanguage(Nothing, culture, False)
        Catch
        End Try
    End Sub

    Friend Sub s_subscribe(ByVal handler As Action(Of String))
        If handler Is Nothing Then Return
        SyncLock lockEvents
            ' A delegate that is already registered is not added again, so each handler runs
            ' once per change.
            If Not evListeners.Contains(handler) Then evListeners.Add(handler)
        End SyncLock
    End Sub

    Friend Sub s_unsubscribe(ByVal handler As Action(Of String))
        If handler Is Nothing Then Return
        SyncLock lockEvents
            evListeners.Remove(handler)
        End SyncLock
    End Sub

    Private Sub NotifyListeners(ByVal culture As String)
        Dim snapshot As List(Of Action(Of String))
        SyncLock lockEvents
            ' Handlers run on a copy outside the lock, so a handler may subscribe or
            ' unsubscribe without changing the list during the loop.
            snapshot = New List(Of Action(Of String))(evListeners)
        End SyncLock
        For Each handler As Action(Of String) In snapshot
            Try
                If handler IsNot Nothing Then handler(culture)
            Catch
                ' swallow: one failing subscriber must not stop others
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Reads the specified string field from Language.json. Returns String.Empty when absent/invalid.
    ''' </summary>
    Private Function ReadLanguageField(ByVal field As String) As String
        Return QuaneRia.GuiFactory.f_AI_Json_Node_ReadField(f_path(), field)
    End Function

    ''' <summary>
    ''' Writes the culture fields to Language.json under the module lock.
    ''' </summary>
    Private Sub NotifyAndWriteLanguage(ByVal sCulture As String, ByVal sLastUsed As String, ByVal bClearLastUsed As Boolean)
        ' Writes share the listener lock, so file updates and subscriber changes never
        ' interleave. Listeners are always called after this lock is released.
        SyncLock lockEvents
            Try
                ' Reset first, so the diagnostics never show a result left over from an
                ' earlier call.
                g_lastWriteOk = Nothing
                g_lastWriteError = String.Empty
                g_lastEntryStamp = DateTime.UtcNow

                Dim sPath As String = f_path()
                g_lastPath = If(sPath, String.Empty)
                If String.IsNullOrEmpty(sPath) Then
                    g_lastWriteOk = False
                    g_lastWriteError = StringDecoder.GetString(-703973590)
                    Return
                End If

                ' Flat key/value pairs, each key followed by its value. For example, setting
                ' "de-DE" with a clear gives four entries: culture key, "de-DE", last-used
                ' key, "".
                Dim aFields As New List(Of String)
                ' Nothing means leave the current culture unchanged, so only the last-used
                ' field is written.
                If sCulture IsNot Nothing Then
                    aFields.Add(StringDecoder.GetString(-703973530))
                    aFields.Add(sCulture)
                End If
                If bClearLastUsed Then
                    aFields.Add(StringDecoder.GetString(-703973609))
                    aFields.Add(String.Empty)
                ElseIf sLastUsed IsNot Nothing Then
                    aFields.Add(StringDecoder.GetString(-703973609))
                    aFields.Add(sLastUsed)
                End If

                ' Nothing to write counts as success, and the file is not touched.
                If aFields.Count = 0 Then
                    g_lastWriteOk = True
                    Return
                End If

                Dim ok As Boolean = QuaneRia.GuiFactory.s_AI_Json_Node_WriteFields(sPath, aFields.ToArray())
                g_lastWriteOk = ok
                If Not ok Then
                    g_lastWriteError = StringDecoder.GetString(-703973419)
                End If

            Catch ex As Exception
                g_lastWriteOk = False
                g_lastWriteError = String.Format(StringDecoder.GetString(-703973403), ex.GetType().Name, ex.Message)
            End Try
        End SyncLock
    End Sub

End Module
