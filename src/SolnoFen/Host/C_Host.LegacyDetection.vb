#Region "Imports"
Imports System.IO
Imports System.Text
Imports System.Windows.Forms
Imports SD = System.Drawing
Imports SolnoFen.Common
Imports SolnoFen.Engine
Imports SolnoFen.Global

#End Region ' Imports

Namespace Host
    Partial Public Class C_Host
        Implements Inventor.ApplicationAddInServer

#Region "Legacy detection"

        ''' <summary>
        ''' Looks up legacy configuration for the given client, asks the user
        ''' whether to retire it, and renames the matching files to backups
        ''' only if the user consents.
        ''' </summary>
        Friend Sub PromptAndMigrate(clientId As String)
            Try
                If Logger.IsEmpty(clientId) Then Return

                Dim folders As String() = Nothing
                If Not _legacyClientMap.TryGetValue(clientId, folders) Then Return
                If folders Is Nothing OrElse folders.Length = 0 Then Return
                Dim addIns = CollectAddInsByClientIds(clientId, folders)
                If addIns Is Nothing OrElse addIns.Count = 0 Then Return

                ' Build a note for the user.
                Dim listing = String.Join(StringTable.GetString(-1473254238), addIns.Select(
                    Function(item) String.Format(StringTable.GetString(-1473274414), If(Logger.IsEmpty(item.DisplayName), item.ModuleName, item.DisplayName))))
                ' The hidden owner form keeps the dialog from opening without a parent window. It
                ' may be Nothing, and then MessageBox shows an unowned dialog.
                Dim message = String.Format(StringTable.GetString(-1473254229), clientId) & StringTable.GetString(-1473254297) & listing & StringTable.GetString(-1473254379)
                Dim owner As Form
                owner = CreateHiddenOwnerForm()
                Try
                    If MessageBox.Show(owner, message, String.Format(StringTable.GetString(-1473254088), clientId), MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = DialogResult.Yes Then

                        ' User accepted: back up each legacy file by renaming it.
                        Dim count As Integer = 0
                        ' Remember the source of the first entry for the stored settings.
                        Dim source As String = String.Empty
                        For Each addIn In addIns
                            If Logger.IsEmpty(source) Then source = addIn.Location
                            For Each legacyFile In addIn.MatchingFiles
                                Try
                                    Dim backup As String = legacyFile & StringTable.GetString(-1473310628)
                                    ' Deleting an old backup is best effort. If it fails,
                                    ' File.Move throws because the target exists, and the catch
                                    ' below logs the file and leaves it unrenamed.
                                    If File.Exists(backup) Then
                                        Try : File.Delete(backup) : Catch : End Try
                                    End If
                                    File.Move(legacyFile, backup)
                                    ' Counts renamed files, not add-ins, so one add-in can add
                                    ' several.
                                    count += 1
                                    Logger.Log(E_Level.Info, String.Format(StringTable.GetString(-1473310612), addIn.ModuleName, legacyFile))
                                Catch ex As Exception
                                    Logger.Log(E_Level.Warning, String.Format(StringTable.GetString(-1473310251), addIn.ModuleName, legacyFile, ex.Message))
                                End Try
                            Next
                        Next

                        ' Settings and the session mark change only when at least one file was
                        ' renamed. Otherwise the user gets a warning and nothing is stored.
                        If count > 0 Then
                            Try
                                Dim settings = M_Settings.f_get(clientId)
                                ' A Nothing result from f_get is replaced with fresh settings so
                                ' the source can still be written.
                                If settings Is Nothing Then settings = New C_Settings()
                                settings.PendingLegacyConfigSource = source
                                M_Settings.s_write(clientId, settings)
                            Catch ex As Exception
                                Logger.Log(E_Level.Warning, String.Format(StringTable.GetString(-1473308894), clientId, ex.Message))
                            End Try

                            ' Failure here is ignored because the settings write above has already
                            ' happened.
                            Try : M_LegacySession.s_markAccepted(clientId) : Catch : End Try

                            MessageBox.Show(owner, String.Format(StringTable.GetString(-1473253757), count) & StringTable.GetString(-1473253706),
                                    StringTable.GetString(-1473253782),
                                    MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Else
                            MessageBox.Show(owner, StringTable.GetString(-1473253853), StringTable.GetString(-1473253475), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        End If
                    End If
                Finally
                    ' Disposed in Finally so the hidden form never outlives the dialogs, even if
                    ' one throws. The null check covers a failed creation.
                    owner?.Dispose()
                End Try

                ' Runs whether or not the user accepted. Its failure is logged and never cancels
                ' the migration.
                Try
                    Dim pending As Action
                    ' The action is copied under the lock and invoked outside it, so its code
                    ' never runs while holding _syncLock.
                    SyncLock _syncLock
                        pending = _pendingAction
                    End SyncLock
                    If pending IsNot Nothing Then pending.Invoke()
                Catch ex As Exception
                    Logger.Log(E_Level.Warning, String.Format(StringTable.GetString(-1473308489), clientId, ex.Message))
                End Try

            Catch ex As Exception
                ' No exception escapes to the caller. Everything is logged instead.
                Logger.Log(E_Level.Error, String.Format(StringTable.GetString(-1473308612), clientId, ex.Message))
            End Try
        End Sub

        ''' <summary>An invisible, centred parent form for the modal dialogs.</summary>
        Private Function CreateHiddenOwnerForm() As Form
            Try
                Dim primary = Screen.PrimaryScreen
                ' Centre of the primary screen with integer division. For example, 1920x1080 at
                ' the origin gives (960, 540). With no primary screen it uses (0, 0).
                Dim x = If(primary Is Nothing, 0, primary.Bounds.Left + (primary.Bounds.Width \ 2))
                Dim y = If(primary Is Nothing, 0, primary.Bounds.Top + (primary.Bounds.Height \ 2))
                ' A 1x1, fully transparent window that stays off the taskbar. It is invisible to
                ' the user but still a real window that can own dialogs.
                Dim owner As New Form() With {
                    .FormBorderStyle = FormBorderStyle.None,
                    .ShowInTaskbar = False,
                    .StartPosition = FormStartPosition.Manual,
                    .Location = New SD.Point(x, y),
                    .Size = New SD.Size(1, 1),
                    .Opacity = 0.0,
                    .TopMost = False
                }
                owner.Show()
                Return owner
            Catch
                ' Returning Nothing lets callers fall back to unowned dialogs.
                Return Nothing
            End Try
        End Function

        ''' <summary>Derives this add-in installation's root folder: three
        ''' directory levels above the assembly's folder.</summary>
        Friend Shared Function GetAddInRootFolder() As String
            Try
                Dim location = QuaneRia.oGF.f_File_Path(GetType(C_Host).Assembly.Location, False)
                If Logger.IsEmpty(location) Then Return String.Empty
                Try
                    ' For example, C:\A\B\C\D gives C:\A. Near a drive root GetDirectoryName
                    ' yields Nothing, and the location itself is returned instead.
                    Dim root = Path.GetDirectoryName(Path.GetDirectoryName(Path.GetDirectoryName(location)))
                    If Not Logger.IsEmpty(root) Then Return root
                Catch
                End Try
                Return location
            Catch
                Return String.Empty
            End Try
        End Function

        ''' <summary>Returns the loaded module registered under the given name.</summary>
        Private Function FindModule(moduleName As String) As I_Module
            Try
                If Logger.IsEmpty(moduleName) OrElse _modules Is Nothing Then Return Nothing
                For Each entry In _modules
                    ' Entries that are Nothing, fail up(), or have no uq() are skipped. Names
                    ' compare case-insensitively and the first match wins.
                    If entry IsNot Nothing AndAlso entry.IsValid() AndAlso entry.GetModule() IsNot Nothing AndAlso
                   String.Equals(entry.GetModuleId(), moduleName, StringComparison.OrdinalIgnoreCase) Then
                        Return entry.GetModule()
                    End If
                Next
            Catch
            End Try
            Return Nothing
        End Function

        ''' <summary>Keeps only the hex digits of a string, in lower case.</summary>
        Private Shared Function NormalizeHexDigits(text As String) As String
            If Logger.IsEmpty(text) Then Return String.Empty
            Try
                Dim builder As New StringBuilder()
                For Each c As Char In text
                    Dim code As Integer = Convert.ToInt32(c)
                    ' Accepts the code points of '0'-'9', 'a'-'f' and 'A'-'F' only. For example,
                    ' "A1-b2" becomes "a1b2".
                    If (code >= 48 AndAlso code <= 57) OrElse (code >= 97 AndAlso code <= 102) OrElse (code >= 65 AndAlso code <= 70) Then
                        builder.Append(Char.ToLowerInvariant(c))
                    End If
                Next
                Return builder.ToString()
            Catch
                Return String.Empty
            End Try
        End Function

        ''' <summary>Searches the application data folders and the parent chain
        ''' of the given path for files whose hex digits contain those of the
        ''' given value.</summary>
        Private Shared Function FindFilesContainingHash(startPath As String, value As String) As List(Of String)
            Dim matches As New List(Of String)()
            Try
                If Logger.IsEmpty(value) Then Return matches
                Dim hexValue = NormalizeHexDigits(value)
                ' Without this check, a value with no hex digits would leave an empty search
                ' string, and Contains("") matches every file.
                If Logger.IsEmpty(hexValue) Then Return matches

                Dim folders As New List(Of String)()

                Dim appData As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
                Dim commonData As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)

                For Each root In New String() {appData, commonData}
                    If Logger.IsEmpty(root) Then Continue For

                    Dim configFolder As String = Path.Combine(root, StringTable.GetString(-1473277041), StringTable.GetString(-1473277026))
                    If Directory.Exists(configFolder) Then folders.Add(configFolder)

                    Dim dataFolder As String = Path.Combine(root, StringTable.GetString(-1473277041))
                    If Directory.Exists(dataFolder) Then
                        Try
                            For Each subFolder In Directory.GetDirectories(dataFolder, StringTable.GetString(-1473308177))
                                Dim childFolder As String = Path.Combine(subFolder, StringTable.GetString(-1473308168))
                                If Directory.Exists(childFolder) Then folders.Add(childFolder)
                            Next
                        Catch
                        End Try
                    End If
                Next

                ' Walk up the parent chain of the given path.
                If Not Logger.IsEmpty(startPath) Then
                    Dim current As String = Path.GetDirectoryName(startPath)
                    ' Four folders at most: the path's own folder and three parents. For example,
                    ' C:\a\b\c\d\f.txt checks C:\a\b\c\d down to C:\a.
                    For level = 0 To 3
                        If Logger.IsEmpty(current) Then Exit For
                        If Directory.Exists(current) AndAlso Not folders.Contains(current) Then folders.Add(current)
                        Try
                            current = Path.GetDirectoryName(current)
                        Catch
                            Exit For
                        End Try
                    Next
                End If

                ' Folders can nest or overlap, so the same file may be listed more than once. Only
                ' matched files enter this set, so each match is added once.
                Dim seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                For Each folder In folders
                    Try
                        If Not Directory.Exists(folder) Then Continue For
                        ' If any subfolder cannot be read, GetFiles throws and the whole folder is
                        ' skipped.
                        For Each candidate In Directory.GetFiles(folder, StringTable.GetString(-1473308275), SearchOption.AllDirectories)
                            If Not seen.Contains(candidate) Then
                                Try
                                    ' Both sides are reduced to lower-case hex digits, so case and
                                    ' separators in the file do not matter. Unreadable files are
                                    ' skipped.
                                    If NormalizeHexDigits(File.ReadAllText(candidate)).Contains(hexValue) Then
                                        matches.Add(candidate)
                                        seen.Add(candidate)
                                    End If
                                Catch
                                End Try
                            End If
                        Next
                    Catch
                    End Try
                Next

            Catch
            End Try
            ' After an exception, the matches found so far are still returned.
            Return matches
        End Function

#End Region ' Legacy detection

    End Class
End Namespace
