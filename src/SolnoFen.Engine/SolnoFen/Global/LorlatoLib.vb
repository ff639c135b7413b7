Imports SolnoFen.Engine
Imports System.IO
Imports System.Text
Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports System.Security.Cryptography
Imports Microsoft.Win32

Namespace Global.SolnoFen.Global
    Module LorlatoLib
        ' ===================================================================
        '  LorlatoLib.vb - Global Helper Functions
        '  Contains: Logging, Hashing, JSON, File IO, File Retention
        ' ===================================================================

        ' ===================================================================
        '  Trace Name Protection
        ' ===================================================================

        Private ReadOnly trace_extractor As New Regex("^(?<mod>.+?)(?:\\(?<lib>.+?))?:", RegexOptions.Compiled)
        ''' <summary>
        ''' Set once by f_traceRetention and never reset here, so retention runs at most once per
        ''' process.
        ''' </summary>
        Private traceRetentionChecked As Boolean = False
        <ThreadStatic> Private inLog As Boolean

        ''' <summary> Hashes a name to a 4-char uppercase hex prefix, so folder/file names in shared traces don't reveal the naming scheme. </summary>
        Friend Function f_hashName(ByVal s As String) As String
            ' Empty or whitespace names are returned unchanged rather than hashed.
            If f_empty(s) Then Return s
            Try
                Dim d As Byte() = Encoding.UTF8.GetBytes(s)
                ' Two bytes of the digest give "XX-XX", and removing the dash leaves 4 uppercase
                ' hex characters. With only 65,536 possible values, different names can map to the
                ' same prefix.
                Using h As SHA256 = SHA256.Create()
                    Return BitConverter.ToString(h.ComputeHash(d), 0, 2).Replace("-", String.Empty)
                End Using
            Catch
                Return s
            End Try
        End Function

        ''' <summary> Replaces the leading folder/file-name portion of a "name:" trace entry with hashed names. Only the entry's prefix is touched, so any paths or hashes inside the message text are left untouched. </summary>
        Private Function f_hashTraceEntry(ByVal d As String) As String
            If f_empty(d) Then Return d
            Try
                ' The pattern is anchored at the start and stops at the first colon, so only the
                ' text before that colon is rewritten.
                Dim ex As Match = trace_extractor.Match(d)
                If Not ex.Success Then Return d
                Dim modName As String = ex.Groups(1).Value
                Dim libName As String = ex.Groups("lib").Value
                Dim hashed As String
                If f_empty(libName) Then
                    hashed = $"{f_hashName(modName)}:"
                Else
                    hashed = $"{f_hashName(modName)}\{f_hashName(libName)}:"
                End If
                ' Because the match starts at index 0, its length is the index just after the
                ' colon. The rest of the entry is kept as it is.
                Return hashed & d.Substring(ex.Length)
            Catch
                Return d
            End Try
        End Function

        ' ===================================================================
        '  Logging
        ' ===================================================================

        ''' <summary> Logs a timestamped entry to the trace file in the Logs folder. </summary>
        Friend Sub s_log(ByVal level As E_Level, ByVal msg As String)
            If inLog Then Exit Sub
            inLog = True
            Try
                Dim loggedMsg As String = f_hashTraceEntry(msg)
                Dim file_path As String = f_tracePath() & "Trace.log"
                Dim line As String = $"[{Date.UtcNow.ToString("yyyy-MM-dd HH:mm:ss")} UTC] [{level}] {loggedMsg}{Environment.NewLine}"

                ' cleans old logs and rotates away the current one, if it grew too large
                f_traceRetention(file_path)
                f_traceRotate(file_path)

                ' The folder is checked on each call, so logging resumes if the Logs folder is
                ' deleted while running.
                f_folder(Path.GetDirectoryName(file_path))
                File.AppendAllText(file_path, line, Encoding.UTF8)
            Catch
                ' logging must never throw
            Finally
                inLog = False
            End Try
        End Sub

        ''' <summary> If the trace file reached 5 MB, moves it to an "Error" sibling file and starts a fresh file with a header and the lines that carry the marker text. </summary>
        Private Sub f_traceRotate(ByVal file_path As String)
            Try
                If Not File.Exists(file_path) Then Exit Sub
                Dim file_info As New FileInfo(file_path)
                ' 5 * 1024 * 1024 = 5,242,880 bytes. The check runs before appending, so the file
                ' can exceed the limit by one entry.
                If file_info.Length < 5 * 1024 * 1024 Then Exit Sub

                ' the lines that carry the marker text
                Dim lines As String() = File.ReadAllLines(file_path, Encoding.UTF8)
                ' Lines carrying this text are copied into the new file, so they survive each
                ' reset.
                Dim errlines As String() = lines.Where(Function(l) l.Contains("Trace file size reached 5MB")).ToArray

                ' archives the trace as a sibling file, leaving the main file free
                Dim rotated_path As String = file_path & ".Error"
                ' File.Move does not overwrite in .NET Standard 2.0, so the previous archive is
                ' deleted first. Only one archived file is ever kept.
                If File.Exists(rotated_path) Then File.Delete(rotated_path)
                File.Move(file_path, rotated_path)

                ' fresh trace file carrying the kept lines
                Dim header As String = $"Trace file reset. {ProductInfo.Summary}"
                Dim content As New List(Of String) From {header}
                If errlines.Length > 0 Then
                    content.Add("Error trace lines (below):")
                    content.AddRange(errlines)
                End If
                File.WriteAllLines(file_path, content, Encoding.UTF8)
            Catch
                ' logging must never throw
            End Try
        End Sub

        ''' <summary> Deletes trace log files older than 30 days from the same folder, once per session. </summary>
        Private Sub f_traceRetention(ByVal file_path As String)
            If traceRetentionChecked Then Exit Sub
            ' The flag is set before the scan, so a failed scan is not retried in this process.
            traceRetentionChecked = True
            Try
                Dim log_folder As String = Path.GetDirectoryName(file_path)
                If String.IsNullOrEmpty(log_folder) OrElse Not Directory.Exists(log_folder) Then Exit Sub
                ' Date.Today and LastWriteTime are both local time, so the 30-day cutoff is
                ' counted in local days.
                Dim cutoff As Date = Date.Today.AddDays(-30)
                Dim trace_file As String
                For Each trace_file In Directory.GetFiles(log_folder, "Trace_*.log")
                    Try
                        If New FileInfo(trace_file).LastWriteTime < cutoff Then File.Delete(trace_file)
                    Catch
                    End Try
                Next
            Catch
            End Try
        End Sub

        ' ===================================================================
        '  Hashing
        ' ===================================================================

        ''' <summary> Computes a SHA-256 hash and returns hex. </summary>
        Friend Function f_hash(ByVal text As String) As String
            Try
                Dim b As Byte() = Encoding.UTF8.GetBytes(text)
                Using h As SHA256 = SHA256.Create()
                    Return f_hex(h.ComputeHash(b))
                End Using
            Catch ex As Exception
                s_log(E_Level.Error, $"Hash: {ex.Message}")
                Return Nothing
            End Try
        End Function
        Friend Function f_hash(ByVal data As Byte()) As String
            Try
                Using h As SHA256 = SHA256.Create()
                    Return f_hex(h.ComputeHash(data))
                End Using
            Catch ex As Exception
                s_log(E_Level.Error, $"Hash(Bytes): {ex.Message}")
                Return Nothing
            End Try
        End Function

        ''' <summary> Computes an HMAC-SHA256 and returns hex. </summary>
        Friend Function f_hmac(ByVal text As String, ByVal key As String) As String
            Try
                Dim kb As Byte() = Encoding.UTF8.GetBytes(key)
                Dim data As Byte() = Encoding.UTF8.GetBytes(text)
                Using h As New HMACSHA256(kb)
                    Return f_hex(h.ComputeHash(data))
                End Using
            Catch ex As Exception
                s_log(E_Level.Error, $"Hmac: {ex.Message}")
                Return Nothing
            End Try
        End Function

        ''' <summary> Returns count random bytes from the cryptographic RNG. </summary>
        Friend Function f_random(ByVal count As Integer) As Byte()
            Try
                ' A count of 0 yields an empty array. A negative count fails the array bound and
                ' returns Nothing.
                Dim res(count - 1) As Byte
                Using rng As RandomNumberGenerator = RandomNumberGenerator.Create
                    rng.GetBytes(res)
                End Using
                Return res
            Catch ex As Exception
                s_log(E_Level.Error, $"Random: {ex.Message}")
                Return Nothing
            End Try
        End Function

        ' ===================================================================
        '  Encoding
        ' ===================================================================

        ''' <summary> Converts a byte array to a lowercase hex string. </summary>
        Friend Function f_hex(ByVal data As Byte()) As String
            Try
                ' Output is lowercase, unlike the uppercase prefix from f_hashName. Null data
                ' returns Nothing.
                Return BitConverter.ToString(data).Replace("-", String.Empty).ToLowerInvariant()
            Catch ex As Exception
                s_log(E_Level.Error, $"Hex: {ex.Message}")
                Return Nothing
            End Try
        End Function

        ''' <summary> Converts a hex string to a byte array. </summary>
        Friend Function f_bytes(ByVal hex As String) As Byte()
            Try
                ' Integer division drops a trailing odd character, so "abc" gives 1 byte, 0xAB. An
                ' empty string gives an empty array. Null or non-hex input returns Nothing.
                Dim res(hex.Length \ 2 - 1) As Byte
                For i As Integer = 0 To res.Length - 1
                    res(i) = Convert.ToByte(hex.Substring(i * 2, 2), 16)
                Next
                Return res
            Catch ex As Exception
                s_log(E_Level.Error, $"Bytes: {ex.Message}")
                Return Nothing
            End Try
        End Function

        ' ===================================================================
        '  JSON
        ' ===================================================================

        ''' <summary> Serializes obj to a JSON string. </summary>
        Friend Function f_json(ByVal obj As Object) As String
            Try
                Return JsonSerializer.Serialize(obj)
            Catch ex As Exception
                s_log(E_Level.Error, $"Json: {ex.Message}")
                Return Nothing
            End Try
        End Function

        ''' <summary> Parses a JSON string into type T. </summary>
        Friend Function f_parse(Of T)(ByVal json As String) As T
            Try
                ' On failure this returns the default of T, which for value types is a value such
                ' as 0, not Nothing. JsonSerializer's default options match property names
                ' case-sensitively.
                Return JsonSerializer.Deserialize(Of T)(json)
            Catch ex As Exception
                s_log(E_Level.Error, $"Parse: {ex.Message}")
                Return Nothing
            End Try
        End Function

        ' ===================================================================
        '  String Helpers
        ' ===================================================================

        ''' <summary> Returns True if s is Nothing, empty, or consists only of whitespace. </summary>
        Friend Function f_empty(ByVal s As String) As Boolean
            Try
                Return String.IsNullOrWhiteSpace(s)
            Catch
                Return True
            End Try
        End Function

        ''' <summary> Returns s truncated to max characters, or s if already short enough. </summary>
        Friend Function f_trunc(ByVal s As String, ByVal max As Integer) As String
            Try
                ' A negative max makes Substring throw, and the catch then returns s unchanged.
                If String.IsNullOrEmpty(s) OrElse s.Length <= max Then Return s
                Return s.Substring(0, max)
            Catch ex As Exception
                s_log(E_Level.Error, $"Trunc: {ex.Message}")
                Return s
            End Try
        End Function

        ' ===================================================================
        '  Date / Time
        ' ===================================================================

        ''' <summary> Returns the current UTC date/time. </summary>
        Friend Function f_now() As Date
            Try
                Return Date.UtcNow
            Catch ex As Exception
                s_log(E_Level.Error, $"Now: {ex.Message}")
            End Try
            Return Date.MinValue
        End Function

        ''' <summary> Formats a date/time as ISO 8601 UTC (yyyy-MM-ddTHH:mm:ss.fffZ). </summary>
        Friend Function f_iso(ByVal dt As Date) As String
            Try
                ' A Date of Unspecified kind is treated as local time by ToUniversalTime.
                Return dt.ToUniversalTime.ToString("yyyy-MM-ddTHH:mm:ss.fffZ")
            Catch ex As Exception
                s_log(E_Level.Error, $"Iso: {ex.Message}")
                Return Nothing
            End Try
        End Function

        ''' <summary> Parses an ISO 8601 string and returns the UTC date/time. </summary>
        Friend Function f_dt(ByVal s As String) As Date?
            Try
                ' RoundtripKind keeps a "Z" or an offset. A string with neither is Unspecified,
                ' and ToUniversalTime treats it as local time. Parsing uses the current culture.
                Return Date.Parse(s, Nothing, Globalization.DateTimeStyles.RoundtripKind).ToUniversalTime
            Catch ex As Exception
                s_log(E_Level.Error, $"Dt: {ex.Message}")
                Return Nothing
            End Try
        End Function

        ''' <summary> Returns True if stamp is older than hours hours. </summary>
        Friend Function f_expired(ByVal stamp As Date, ByVal hours As Integer) As Boolean
            Try
                ' The stamp must be UTC. The comparison is strict, so a stamp exactly hours old is
                ' not yet expired. An error counts as expired.
                Return (Date.UtcNow - stamp).TotalHours > hours
            Catch ex As Exception
                s_log(E_Level.Error, $"Expired: {ex.Message}")
                Return True
            End Try
        End Function

        ' ===================================================================
        '  File IO
        ' ===================================================================

        ''' <summary> Reads a text file as UTF-8. </summary>
        Friend Function f_read(ByVal path As String) As String
            Try
                If Not File.Exists(path) Then Return Nothing
                Return File.ReadAllText(path, Encoding.UTF8)
            Catch ex As Exception
                s_log(E_Level.Error, $"Read: {ex.Message}")
                Return Nothing
            End Try
        End Function
        ''' <summary> Reads a binary file. </summary>
        Friend Function f_read_b(ByVal path As String) As Byte()
            Try
                If Not File.Exists(path) Then Return Nothing
                Return File.ReadAllBytes(path)
            Catch ex As Exception
                s_log(E_Level.Error, $"Read_b: {ex.Message}")
                Return Nothing
            End Try
        End Function

        ''' <summary> Writes a text file as UTF-8, creates the folder if needed. </summary>
        Friend Function f_write(ByVal path As String, ByVal content As String) As Boolean
            Try
                ' For a bare file name GetDirectoryName returns an empty string. f_folder then
                ' fails and logs, but its result is ignored and the write still runs.
                f_folder(IO.Path.GetDirectoryName(path))
                File.WriteAllText(path, content, Encoding.UTF8)
                Return True
            Catch ex As Exception
                s_log(E_Level.Error, $"Write: {ex.Message}")
                Return False
            End Try
        End Function
        ''' <summary> Writes a binary file, creates the folder if needed. </summary>
        Friend Function f_write_b(ByVal path As String, ByVal data As Byte()) As Boolean
            Try
                f_folder(IO.Path.GetDirectoryName(path))
                File.WriteAllBytes(path, data)
                Return True
            Catch ex As Exception
                s_log(E_Level.Error, $"Write_b: {ex.Message}")
                Return False
            End Try
        End Function

        ''' <summary> Creates the folder at path if it does not exist. </summary>
        Friend Function f_folder(ByVal path As String) As Boolean
            Try
                ' An empty or null path makes CreateDirectory throw, so this returns False after
                ' logging.
                If Not Directory.Exists(path) Then Directory.CreateDirectory(path)
                Return True
            Catch ex As Exception
                s_log(E_Level.Error, $"Folder: {ex.Message}")
                Return False
            End Try
        End Function

        ''' <summary> Returns the age of the file at path, or Nothing. </summary>
        Friend Function f_age(ByVal path As String) As TimeSpan?
            Try
                If Not File.Exists(path) Then Return Nothing
                ' The result is negative if the last write time lies in the future.
                Return Date.UtcNow - File.GetLastWriteTimeUtc(path)
            Catch ex As Exception
                s_log(E_Level.Error, $"Age: {ex.Message}")
                Return Nothing
            End Try
        End Function

        ''' <summary> Returns the last write UTC timestamp of the file at path, or Nothing. </summary>
        Friend Function f_stamp(ByVal path As String) As Date?
            Try
                If Not File.Exists(path) Then Return Nothing
                Return File.GetLastWriteTimeUtc(path)
            Catch ex As Exception
                s_log(E_Level.Error, $"Stamp: {ex.Message}")
                Return Nothing
            End Try
        End Function

        ' ===================================================================
        '  Version / Comparison (folder name: v{version}_{versionId})
        ' ===================================================================

        ''' <summary> Extracts the version from a folder path. Folder format: v{version}_{versionId}. Returns Nothing if invalid. </summary>
        Friend Function f_ver(ByVal folder As String) As Version
            Try
                Dim name As String = Path.GetFileName(folder)
                ' The check is case-sensitive, and TrimStart removes every leading "v". For
                ' example, "v1.2.3_abc" yields Version 1.2.3. Version needs 2 to 4 parts, so
                ' "v1_abc" fails and returns Nothing after logging an error.
                If Not name.StartsWith("v") Then Return Nothing
                Dim parts() As String = name.TrimStart("v"c).Split("_"c)
                Return New Version(parts(0))
            Catch ex As Exception
                s_log(E_Level.Error, $"Ver: {ex.Message}")
                Return Nothing
            End Try
        End Function

        ''' <summary> Returns the highest v{version} folder from a list, or Nothing. Prefers the highest folder name on version tie. </summary>
        Friend Function f_latest(ByVal folders As List(Of String)) As String
            Try
                ' f_ver runs several times per folder, so each invalid name is logged more than
                ' once. "1.2" sorts below "1.2.0" because an unset build part counts as lower. On
                ' a version tie the name decides, so v2.0_b comes before v2.0_a.
                Return folders.Where(Function(f) f_ver(f) IsNot Nothing).OrderByDescending(Function(f) f_ver(f)).ThenByDescending(Function(f) Path.GetFileName(f)).FirstOrDefault
            Catch ex As Exception
                s_log(E_Level.Error, $"Latest: {ex.Message}")
                Return Nothing
            End Try
        End Function

        ''' <summary> Returns True if installed is older than minimum. </summary>
        Friend Function f_below(ByVal installed As String, ByVal minimum As String) As Boolean
            Try
                ' Compared as versions, "1.9" is below "1.10". An unparsable value counts as below
                ' the minimum.
                Return New Version(installed) < New Version(minimum)
            Catch ex As Exception
                s_log(E_Level.Warn, $"Below: {ex.Message}")
                Return True
            End Try
        End Function

        ' ===================================================================
        '  Paths
        ' ===================================================================

        ''' <summary> Returns the AppData base path of the framework and creates it if needed. </summary>
        Friend Function f_appData() As String
            Try
                Dim p As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "JalmeRel", "Lorlato", "Framework") & Path.DirectorySeparatorChar
                ' The folder is created on every call, so callers need not create it.
                f_folder(p)
                Return p
            Catch ex As Exception
                s_log(E_Level.Error, $"AppData: {ex.Message}")
                Return String.Empty
            End Try
        End Function

        ''' <summary> Returns the module path: {Modules}\{moduleId}\ </summary>
        Friend Function f_modPath(ByVal moduleId As String) As String
            Try
                ' The Modules folder is resolved on every call through f_modulesRoot, which scans
                ' AppData whenever no live cache entry exists.
                Return Path.Combine(f_modulesRoot, moduleId) & Path.DirectorySeparatorChar
            Catch ex As Exception
                s_log(E_Level.Error, $"ModPath: {ex.Message}")
                Return String.Empty
            End Try
        End Function

        ' ===================================================================
        '  Case-insensitive folder resolution (load path)
        ' ===================================================================

        Private ReadOnly folderCacheLock As New Object()
        Private folderCache As Dictionary(Of String, String) = Nothing

        ''' <summary> Memoizes the first-match per (parent,name). If the cached path no longer exists (deleted or renamed), it resolves again, falling back to a scan of the parent's folders. </summary>
        Friend Function f_resolveFolder(ByVal parent As String, ByVal expectedName As String, ByVal matches As Func(Of String, Boolean)) As String
            Try
                ' Null or empty input skips the cache and returns the plain combination. For an
                ' empty name that is just the parent.
                If String.IsNullOrEmpty(parent) OrElse String.IsNullOrEmpty(expectedName) Then Return Path.Combine(If(parent, String.Empty), If(expectedName, String.Empty))
                ' The key is lowercased, so parent and name spellings that differ only in case
                ' share one cache entry.
                Dim cacheKey As String = parent.ToLowerInvariant & "|" & expectedName.ToLowerInvariant
                SyncLock folderCacheLock
                    If folderCache Is Nothing Then folderCache = New Dictionary(Of String, String)(StringComparer.Ordinal)
                    Dim cached As String = Nothing
                    ' A cached path is used only while it still exists on disk. A cached fallback
                    ' that was never created misses here and is resolved again on the next call.
                    If folderCache.TryGetValue(cacheKey, cached) AndAlso Directory.Exists(cached) Then Return cached
                End SyncLock
                ' The lock is not held during the disk probe below, so two callers can resolve the
                ' same key at once. The later write to the cache wins.
                Dim resolved As String = Nothing
                Dim direct As String = Path.Combine(parent, expectedName)
                If Directory.Exists(direct) Then
                    ' With no predicate, the exact-name folder is accepted whenever it exists, and
                    ' no scan happens.
                    If matches Is Nothing OrElse matches(direct) Then resolved = direct
                End If
                If resolved Is Nothing AndAlso matches IsNot Nothing AndAlso Directory.Exists(parent) Then
                    ' The first subfolder that passes the predicate wins, whatever its name.
                    ' GetDirectories does not promise any order, so with several passing folders
                    ' the choice is not fixed.
                    For Each f As String In Directory.GetDirectories(parent)
                        If matches(f) Then
                            resolved = f
                            s_log(E_Level.Debug, $"Folder match: requested {expectedName} in {parent}" & $" -> actual {Path.GetFileName(f)}")
                            Exit For
                        End If
                    Next
                End If
                ' When nothing matched, the unverified parent\name path is returned and cached, so
                ' callers must still check that it exists.
                If String.IsNullOrEmpty(resolved) Then resolved = direct
                SyncLock folderCacheLock
                    folderCache(cacheKey) = resolved
                End SyncLock
                Return resolved
            Catch ex As Exception
                s_log(E_Level.Error, $"Resolve: {parent}/{expectedName}: {ex.Message}")
                Return Path.Combine(If(parent, String.Empty), If(expectedName, String.Empty))
            End Try
        End Function
        ''' <summary> Resolves the Libs folder. </summary>
        Friend Function f_libsRoot(ByVal installRoot As String) As String
            ' The Libs folder is recognised by its contents: any subfolder of the install root
            ' holding a Framework or Packages folder can be picked.
            Return f_resolveFolder(installRoot, "Libs", Function(d) Directory.Exists(Path.Combine(d, "Framework")) OrElse Directory.Exists(Path.Combine(d, "Packages")))
        End Function
        ''' <summary> Resolves the Framework folder. </summary>
        Friend Function f_frameworkRoot(ByVal libsRoot As String) As String
            Return f_resolveFolder(libsRoot, "Framework", Function(d)
                                                              Try
                                                                  Return Directory.GetDirectories(d, "v*").Length > 0
                                                              Catch
                                                                  Return False
                                                              End Try
                                                          End Function)
        End Function
        ''' <summary> Resolves the Packages folder. </summary>
        Friend Function f_packagesRoot(ByVal libsRoot As String) As String
            Return f_resolveFolder(libsRoot, "Packages", Function(d)
                                                             Try
                                                                 ' A folder with v* subfolders is taken to be a
                                                                 ' Framework folder and rejected, so this predicate
                                                                 ' and the Framework one cannot both accept the same
                                                                 ' folder.
                                                                 If Directory.GetDirectories(d, "v*").Length > 0 Then Return False
                                                                 ' Accepts the layout Packages\{x}\{y}\*.lz77: at
                                                                 ' least one grandchild folder must hold a .lz77
                                                                 ' file.
                                                                 For Each ex As String In Directory.GetDirectories(d)
                                                                     For Each v As String In Directory.GetDirectories(ex)
                                                                         If Directory.GetFiles(v, "*.lz77").Length > 0 Then Return True
                                                                     Next
                                                                 Next
                                                             Catch
                                                             End Try
                                                             Return False
                                                         End Function)
        End Function
        ''' <summary> Resolves the Modules folder. </summary>
        Friend Function f_modulesRoot() As String
            Return f_resolveFolder(f_appData, "Modules", Function(d)
                                                             Try
                                                                 ' Accepts the folder when any module subfolder
                                                                 ' contains a Framework or Packages folder.
                                                                 For Each md As String In Directory.GetDirectories(d)
                                                                     If Directory.Exists(Path.Combine(md, "Framework")) OrElse Directory.Exists(Path.Combine(md, "Packages")) Then Return True
                                                                 Next
                                                             Catch
                                                             End Try
                                                             Return False
                                                         End Function)
        End Function

        ''' <summary> Returns the per-module settings folder: {AppData}\Settings\{moduleId}\ </summary>
        Friend Function f_settingsPath(ByVal moduleId As String) As String
            Try
                Return Path.Combine(f_appData(), "Settings", moduleId) & Path.DirectorySeparatorChar
            Catch ex As Exception
                s_log(E_Level.Error, $"SettingsPath: {ex.Message}")
                Return String.Empty
            End Try
        End Function

        ''' <summary> Returns the frame state folder (not under Settings): {AppData}\State\ </summary>
        Friend Function f_statePath() As String
            Try
                Return Path.Combine(f_appData(), "State") & Path.DirectorySeparatorChar
            Catch ex As Exception
                s_log(E_Level.Error, $"StatePath: {ex.Message}")
                Return String.Empty
            End Try
        End Function

        ''' <summary> Returns the trace log folder: {AppData}\Logs\ </summary>
        Friend Function f_tracePath() As String
            Try
                Return Path.Combine(f_appData(), "Logs") & Path.DirectorySeparatorChar
            Catch ex As Exception
                s_log(E_Level.Error, $"TracePath: {ex.Message}")
                Return String.Empty
            End Try
        End Function

        ' ===================================================================
        '  User Data Backup / Restore (survives an uninstall)
        ' ===================================================================

        Friend Function f_backupRoot() As String
            Try
                Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "SoftwareSolnoFen", "UserDataBackup") & Path.DirectorySeparatorChar
            Catch ex As Exception
                s_log(E_Level.Error, $"BackupRoot: {ex.Message}")
                Return String.Empty
            End Try
        End Function

        Friend Sub s_backupUserData()
            Try
                Dim backup_root As String = f_backupRoot()
                If String.IsNullOrEmpty(backup_root) Then Exit Sub
                ' The copying happens inside the Using block, so the C_VaultLock instance is
                ' disposed even when a copy throws.
                Using v As New C_VaultLock
                    Dim sd As String
                    Dim sp As String
                    For Each sd In {"Settings", "State"}
                        sp = Path.Combine(f_appData(), sd)
                        ' Folders with no files anywhere below them are skipped, which leaves
                        ' their earlier backup untouched. With overwrite on, existing backup files
                        ' are replaced. Files deleted locally stay in the backup.
                        If Not Directory.Exists(sp) OrElse Directory.GetFiles(sp, "*", SearchOption.AllDirectories).Length = 0 Then Continue For
                        f_copyTree(sp, Path.Combine(backup_root, sd), True)
                    Next
                End Using
            Catch ex As Exception
                s_log(E_Level.Warn, $"BackupUserData: {ex.Message}")
            End Try
        End Sub

        Friend Function s_restoreUserDataIfMissing() As Integer
            Dim res As Integer = 0
            Try
                Dim backup_root As String = f_backupRoot()
                If String.IsNullOrEmpty(backup_root) OrElse Not Directory.Exists(backup_root) Then Return 0
                Dim ad As String
                Dim sp As String
                For Each ad In {"Settings", "State"}
                    sp = Path.Combine(backup_root, ad)
                    If Not Directory.Exists(sp) Then Continue For
                    ' Only files missing locally are copied, and existing files are never
                    ' overwritten. The result counts the copied files across both folders.
                    res += f_restoreTree(sp, Path.Combine(f_appData(), ad))
                Next
                If res > 0 Then s_log(E_Level.Warn, $"RestoreUserData: restored {res} missing file(s) from backup." & " Empty Lib folders will be restored on next launch.")
            Catch ex As Exception
                s_log(E_Level.Warn, $"RestoreUserData: {ex.Message}")
            End Try
            Return res
        End Function

        Private Function f_copyTree(ByVal source As String, ByVal destination As String, ByVal overwrite As Boolean) As Integer
            Dim res As Integer = 0
            Try
                ' Destination folders are created even for empty source subfolders.
                f_folder(destination)
                Dim sf As String
                ' An exception stops the copy of this folder and its remaining subfolders. The
                ' count returned covers only the files copied before it.
                For Each sf In Directory.GetFiles(source)
                    File.Copy(sf, Path.Combine(destination, Path.GetFileName(sf)), overwrite)
                    res += 1
                Next
                Dim sd As String
                For Each sd In Directory.GetDirectories(source)
                    res += f_copyTree(sd, Path.Combine(destination, Path.GetFileName(sd)), overwrite)
                Next
            Catch ex As Exception
                s_log(E_Level.Warn, $"CopyTree: {source}: {ex.Message}")
            End Try
            Return res
        End Function

        Private Function f_restoreTree(ByVal source As String, ByVal destination As String) As Integer
            Dim res As Integer = 0
            Try
                Dim sf As String
                Dim tf As String
                For Each sf In Directory.GetFiles(source)
                    tf = Path.Combine(destination, Path.GetFileName(sf))
                    ' All three statements after Then run only when the target is missing, so
                    ' destination folders are created only when a file goes into them. A file
                    ' created between the check and the copy makes File.Copy throw, which ends
                    ' this folder's restore.
                    If Not File.Exists(tf) Then f_folder(destination) : File.Copy(sf, tf, False) : res += 1
                Next
                Dim sd As String
                For Each sd In Directory.GetDirectories(source)
                    res += f_restoreTree(sd, Path.Combine(destination, Path.GetFileName(sd)))
                Next
            Catch ex As Exception
                s_log(E_Level.Warn, $"RestoreTree: {source}: {ex.Message}")
            End Try
            Return res
        End Function

    End Module
End Namespace
