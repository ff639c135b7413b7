Imports System.Globalization
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports System.Text.RegularExpressions

''' <summary>
''' Most helpers here catch their own exceptions and signal failure through the return value
''' (Nothing, False, String.Empty or True, as noted) instead of throwing.
''' </summary>
Module LorlatoLib

    ''' <summary>
    ''' Group 1 is the literal "/Users/" and group 3 is the optional rest of the path. The pattern
    ''' is anchored at the end and ".*" stops at a line break, so only a path that runs to the end
    ''' of the message can match.
    ''' </summary>
    Private ReadOnly AnonRe As New Regex("(/Users/)([^/]+)((?:/.*)?)$", RegexOptions.Compiled)

    Private s_rotateDone As Boolean = False
    ' rotate guard; resets per process; no mid-run repeats.

    Friend Function f_hashName(s As String) As String

        ' Returns the first two bytes of the UTF-8 SHA-256 as four uppercase hex digits. Only
        ' 65,536 values exist, so different inputs can share a tag. Blank input comes back
        ' unchanged.
        If f_empty(s) = True Then

            Return s
        End If

        Try

            Dim b As Byte() = Encoding.UTF8.GetBytes(s)
            ' BitConverter gives "AB-CD" for two bytes; removing the dash leaves four hex digits.
            Using h As SHA256 = SHA256.Create
                Return BitConverter.ToString(h.ComputeHash(b), 0, 2).Replace("-", String.Empty)
            End Using
        Catch
            Return s
        End Try
    End Function

    Private Function s_anon(msg As String) As String

        ' On blank input or any failure the message is returned as is.
        If f_empty(msg) = True Then

            Return msg
        End If

        Try

            Dim m As Match = AnonRe.Match(msg)
            If m.Success = False Then Return msg
            Dim name As String = m.Groups(2).Value
            Dim suffix As String = m.Groups(3).Value
            Dim rep As String
            ' With nothing after the user segment the replacement has one tag; otherwise a second
            ' tag stands for the whole remaining path, which also hides its depth.
            If f_empty(suffix) = True Then
                rep = $"/Users/{f_hashName(name)}"
            Else : rep = $"/Users/{f_hashName(name)}/{f_hashName(suffix)}"
            End If
            ' Text before the match is kept; the replacement runs to the end of the match.
            Return msg.Substring(0, m.Index) & rep & msg.Substring(m.Index + m.Length)
        Catch
            Return msg
        End Try
    End Function

    ''' <summary>
    ''' Writes one UTF-8 line "[time][level] text" to Trace\apps.log. The time is UTC and the level
    ''' is the enum name.
    ''' </summary>
    Friend Sub s_log(level As E_Level, msg As String)

        ' apps.log gate: always on; failures silent.
        Try

            ' Anonymize before anything touches disk.
            Dim m As String = s_anon(msg)
            Dim p As String = f_tracePath() & "apps.log"
            Dim t As String = DateTime.UtcNow.ToString("yyyy-MM-dd HH:mm:ss")
            Dim line As String = String.Format("[{0}][{1}] {2}{3}", t, level, m, Environment.NewLine)
            ' Order matters: old archives are pruned once, then an oversized file is archived,
            ' then the new line goes into the fresh file.
            s_rotate(p)
            s_capBody(p)

            Call f_folder(IO.Path.GetDirectoryName(p))
            ' ensure folder exists before append.
            IO.File.AppendAllText(p, line, Encoding.UTF8)
        Catch
            Return
            ' silent fail: no log, no throw.
        End Try
    End Sub

    ''' <summary>
    ''' Once apps.log reaches 5 * 1024 * 1024 = 5,242,880 bytes, the next write moves it to
    ''' apps.log.2 and restarts it with a header plus the kept lines.
    ''' </summary>
    Private Sub s_capBody(p As String)

        Try

            If IO.File.Exists(p) = False Then Return
            Dim fi As New IO.FileInfo(p)
            If fi.Length < 5 * 1024 * 1024 Then Return
            Dim all As String() = IO.File.ReadAllLines(p, Encoding.UTF8)
            Dim kept As String() = all.Where(Function(l) l.Contains("][" & E_Level.Alert.ToString() & "] ")).ToArray()
            ' keep alert lines only, under the name that s_log writes for their level
            Dim arch As String = p & ".2"
            ' File.Move on .NET Standard 2.0 cannot overwrite, so the old archive is deleted
            ' first. Only one archive generation exists.
            If IO.File.Exists(arch) = True Then IO.File.Delete(arch)
            IO.File.Move(p, arch)
            Dim hdr As String = $"# {ProductInfo.Summary} trace."
            Dim rows As New List(Of String)({hdr})
            ' When no lines were kept, the new file holds the header alone.
            If kept.Length > 0 Then
                rows.Add("# prior-run alert+session tail.")
                rows.AddRange(kept)
            End If
            IO.File.WriteAllLines(p, rows, Encoding.UTF8)
        Catch
            Return
            ' silent fail, log path must never throw.
        End Try
    End Sub

    ''' <summary>
    ''' Deletes *.2 files in the trace folder whose local last-write time is more than 30 days
    ''' before today's midnight.
    ''' </summary>
    Private Sub s_rotate(p As String)

        ' rotate guard: once per process.
        If s_rotateDone = True Then Return

        ' The flag is set before the work, so a pass that fails is not retried in this process.
        s_rotateDone = True
        Try

            Dim dir As String = IO.Path.GetDirectoryName(p)
            If String.IsNullOrEmpty(dir) OrElse IO.Directory.Exists(dir) = False Then Return
            Dim cut As DateTime = DateTime.Today.AddDays(-30)
            Dim fs As String() = IO.Directory.GetFiles(dir, "*.2")
            Dim i As Integer = 0
            While i < fs.Length

                Dim f As String = fs(i)
                ' Per-file catch: a locked or vanished archive does not stop the rest.
                Try

                    If New IO.FileInfo(f).LastWriteTime < cut Then IO.File.Delete(f)
                Catch

                End Try

                i = i + 1
            End While
        Catch
            Return
            ' silent fail.
        End Try
    End Sub

    ''' <summary>
    ''' Gives 64 lowercase hex digits; null input is logged and gives Nothing.
    ''' </summary>
    Friend Function f_hash(text As String) As String

        Try

            Dim b As Byte() = Encoding.UTF8.GetBytes(text)
            Using h As SHA256 = SHA256.Create
                Return f_hex(h.ComputeHash(b))
            End Using
        Catch ex As Exception
            s_log(E_Level.Fault, $"Hash failed: {ex.Message}")
            Return Nothing
        End Try
    End Function

    Friend Function f_hash(data As Byte()) As String

        Try

            Using h As SHA256 = SHA256.Create
                Return f_hex(h.ComputeHash(data))
            End Using
        Catch ex As Exception
            s_log(E_Level.Fault, $"Hash failed: {ex.Message}")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Key and message are both UTF-8 encoded. The result is 64 lowercase hex digits, or Nothing on
    ''' null input.
    ''' </summary>
    Friend Function f_hmac(text As String, key As String) As String

        Try

            Dim k As Byte() = Encoding.UTF8.GetBytes(key)
            Dim m As Byte() = Encoding.UTF8.GetBytes(text)
            Using h As New HMACSHA256(k)
                Return f_hex(h.ComputeHash(m))
            End Using
        Catch ex As Exception
            s_log(E_Level.Fault, $"Hmac failed: {ex.Message}")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' A count of 0 gives an empty array; a negative count fails and returns Nothing.
    ''' </summary>
    Friend Function f_random(count As Integer) As Byte()

        Try

            ' VB array bounds are inclusive, so count - 1 yields exactly count bytes.
            Dim b As Byte() = New Byte(count - 1) {}
            Using g As RandomNumberGenerator = RandomNumberGenerator.Create
                g.GetBytes(b)
            End Using

            Return b
        Catch ex As Exception
            s_log(E_Level.Fault, $"Random failed: {ex.Message}")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' For example, {&amp;HAB, &amp;H01} gives "ab01". Empty input gives an empty string; null
    ''' gives Nothing.
    ''' </summary>
    Friend Function f_hex(data As Byte()) As String

        Try

            Return BitConverter.ToString(data).Replace("-", String.Empty).ToLowerInvariant()
        Catch ex As Exception
            s_log(E_Level.Fault, $"Hex failed: {ex.Message}")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Accepts either case. An odd trailing digit is dropped, so "abc" gives one byte, &amp;HAB. A
    ''' non-hex pair or null input gives Nothing.
    ''' </summary>
    Friend Function f_bytes(hex As String) As Byte()

        Try

            Dim b As Byte() = New Byte(hex.Length \ 2 - 1) {}
            Dim i As Integer = 0
            While i < b.Length

                b(i) = Convert.ToByte(hex.Substring(i * 2, 2), 16)
                i = i + 1
            End While

            Return b
        Catch ex As Exception
            s_log(E_Level.Fault, $"Bytes failed: {ex.Message}")
            Return Nothing
        End Try
    End Function

    Friend Function f_json(obj As Object) As String

        Try
            Return JsonSerializer.Serialize(obj)

        Catch ex As Exception
            s_log(E_Level.Fault, $"Json failed: {ex.Message}")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' On failure this returns Nothing, which for a value type T is its default (0 for Integer) and
    ''' cannot be told apart from a real zero.
    ''' </summary>
    Friend Function f_parse(Of T)(json As String) As T

        Try
            Return JsonSerializer.Deserialize(Of T)(json)

        Catch ex As Exception
            s_log(E_Level.Fault, $"Parse failed: {ex.Message}")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Whitespace-only counts as empty.
    ''' </summary>
    Friend Function f_empty(s As String) As Boolean

        Try

            Return String.IsNullOrWhiteSpace(s)
        Catch
            Return True
        End Try
    End Function

    ''' <summary>
    ''' A max at or above the length returns s unchanged. A negative max throws inside, and s comes
    ''' back whole.
    ''' </summary>
    Friend Function f_trunc(s As String, max As Integer) As String

        Try
            ' guard against null/empty input
            If String.IsNullOrEmpty(s) = True OrElse s.Length <= max Then Return s

            Return s.Substring(0, max)
        Catch ex As Exception
            s_log(E_Level.Fault, $"Trunc failed: {ex.Message}")
            Return s
        End Try
    End Function

    Friend Function f_now() As DateTime

        Try

            Return DateTime.UtcNow
        Catch ex As Exception
            s_log(E_Level.Fault, $"Clock failed: {ex.Message}")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' A value of Unspecified kind is treated as local time and shifted to UTC. Output is
    ''' round-trip "O" format.
    ''' </summary>
    Friend Function ToIsoString(dt As DateTime) As String

        Try

            Return dt.ToUniversalTime.ToString("O")
        Catch ex As Exception
            s_log(E_Level.Fault, $"Iso failed: {ex.Message}")
            Return Nothing
        End Try
    End Function

    Friend Function ParseUtc(s As String) As DateTime?

        Try

            ' RoundtripKind keeps a Z or an offset; text without one is parsed with the current
            ' culture as local time, then converted. Null or unparsable input gives Nothing.
            Return DateTime.Parse(s, Nothing, DateTimeStyles.RoundtripKind).ToUniversalTime
        Catch ex As Exception
            s_log(E_Level.Fault, $"Parse failed: {ex.Message}")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The subtraction ignores Kind, so stamp should be UTC. The test is strict: with hours = 24,
    ''' exactly 24 elapsed hours is not expired, 24.5 is. Any failure counts as expired.
    ''' </summary>
    Friend Function f_expired(stamp As DateTime, hours As Integer) As Boolean

        Try

            Return (DateTime.UtcNow - stamp).TotalHours > hours
        Catch ex As Exception
            s_log(E_Level.Fault, $"Expiry failed: {ex.Message}")
            Return True
        End Try
    End Function

    ''' <summary>
    ''' A missing file returns Nothing without a log entry. A read error also returns Nothing but is
    ''' logged.
    ''' </summary>
    Friend Function f_read(path As String) As String

        Try

            If IO.File.Exists(path) = False Then Return Nothing
            Return IO.File.ReadAllText(path, Encoding.UTF8)
        Catch ex As Exception
            s_log(E_Level.Fault, $"Read failed: {ex.Message}")
            Return Nothing
        End Try
    End Function

    Friend Function f_read_b(path As String) As Byte()

        Try

            If IO.File.Exists(path) = False Then Return Nothing
            Return IO.File.ReadAllBytes(path)
        Catch ex As Exception
            s_log(E_Level.Fault, $"Read failed: {ex.Message}")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The parent folder is created first; False comes only from the write itself throwing.
    ''' </summary>
    Friend Function f_write(path As String, content As String) As Boolean

        Try

            Call f_folder(IO.Path.GetDirectoryName(path))
            IO.File.WriteAllText(path, content, Encoding.UTF8)
            Return True
        Catch ex As Exception
            s_log(E_Level.Fault, $"Write failed: {ex.Message}")
            Return False
        End Try
    End Function

    Friend Function f_write_b(path As String, data As Byte()) As Boolean

        Try

            Call f_folder(IO.Path.GetDirectoryName(path))
            IO.File.WriteAllBytes(path, data)
            Return True
        Catch ex As Exception
            s_log(E_Level.Fault, $"Write failed: {ex.Message}")
            Return False
        End Try
    End Function

    <ThreadStatic> Private s_folderLogging As Boolean

    Friend Function f_folder(path As String) As Boolean

        Try

            If IO.Directory.Exists(path) = False Then IO.Directory.CreateDirectory(path)
            Return True
        Catch ex As Exception
            ' The log call resolves the trace folder through here, so a nested failure is not logged again.
            If s_folderLogging = True Then Return False
            s_folderLogging = True
            Try
                s_log(E_Level.Fault, $"Folder failed: {ex.Message}")
            Finally
                s_folderLogging = False
            End Try
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Both sides are UTC, so time zone changes do not affect the age. A missing file gives
    ''' Nothing.
    ''' </summary>
    Friend Function f_age(path As String) As TimeSpan?

        Try

            If IO.File.Exists(path) = False Then Return Nothing
            Return DateTime.UtcNow - IO.File.GetLastWriteTimeUtc(path)
        Catch ex As Exception
            s_log(E_Level.Fault, $"Age failed: {ex.Message}")
            Return Nothing
        End Try
    End Function

    Friend Function f_stamp(path As String) As DateTime?

        Try

            If IO.File.Exists(path) = False Then Return Nothing
            Return IO.File.GetLastWriteTimeUtc(path)
        Catch ex As Exception
            s_log(E_Level.Fault, $"Stamp failed: {ex.Message}")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The leaf name must start with lowercase "v", and only the part before the first "_" is
    ''' parsed, so "v2.1.0_beta" gives 2.1.0. System.Version needs at least two parts, so "v2" gives
    ''' Nothing.
    ''' </summary>
    Friend Function ParseVersionFolder(folder As String) As Version

        Try

            Dim leaf As String = IO.Path.GetFileName(folder)
            If leaf.StartsWith("v") = False Then Return Nothing
            ' TrimStart strips every leading "v", not just one.
            Dim core As String() = leaf.TrimStart("v"c).Split("_"c)
            Return New Version(core(0))
        Catch ex As Exception
            s_log(E_Level.Fault, $"Folder parse failed: {ex.Message}")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Folders that do not parse are skipped, each logging a Fault. Equal versions fall back to the
    ''' folder name, descending, so "v1.2_b" beats "v1.2_a". An empty list or no match gives
    ''' Nothing.
    ''' </summary>
    Friend Function f_latest(folders As List(Of String)) As String

        Try

            ' Version ranks a missing part below zero, so "v1.2.0" sorts above "v1.2".
            Return folders.Where(Function(f) ParseVersionFolder(f) IsNot Nothing).OrderByDescending(Function(f) ParseVersionFolder(f)).ThenByDescending(Function(f) IO.Path.GetFileName(f)).FirstOrDefault()
        Catch ex As Exception
            s_log(E_Level.Fault, $"Latest failed: {ex.Message}")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Compares part by part as numbers, so "1.9" is below "1.10". An unparsable value counts as
    ''' below the minimum.
    ''' </summary>
    Friend Function f_below(installed As String, minimum As String) As Boolean

        Try

            Return New Version(installed) < New Version(minimum)
        Catch ex As Exception
            s_log(E_Level.Alert, $"Baseline parse failed: {ex.Message}")
            Return True
        End Try
    End Function

    ''' <summary>
    ''' %AppData%\&lt;Company&gt;\Shield\framework\ with a trailing separator; the folder is created
    ''' on every call.
    ''' </summary>
    Friend Function f_appData() As String

        Try

            Dim root As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), ProductInfo.Company, "Shield", "framework") & IO.Path.DirectorySeparatorChar

            f_folder(root)
            Return root
        Catch ex As Exception
            s_log(E_Level.Fault, $"AppData failed: {ex.Message}")
            Return String.Empty
        End Try
    End Function

    Friend Function f_modPath(moduleId As String) As String

        Try

            Return IO.Path.Combine(f_modulesRoot(), moduleId) & IO.Path.DirectorySeparatorChar
        Catch ex As Exception
            s_log(E_Level.Fault, $"ModPath failed: {ex.Message}")
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Uses parent\expectedName if it exists and passes matches. Otherwise it takes the first
    ''' passing subfolder of parent. Failing both, it falls back to the canonical path, even if that
    ''' path is absent.
    ''' </summary>
    Friend Function f_resolveFolder(parent As String, expectedName As String, matches As Func(Of String, Boolean)) As String

        Try

            If String.IsNullOrEmpty(parent) OrElse String.IsNullOrEmpty(expectedName) Then Return IO.Path.Combine(If(parent, String.Empty), If(expectedName, String.Empty))
            ' resolver cache: same folders probed repeatedly; a cached path is reused only while it still exists.
            Dim cacheKey As String = parent.ToLowerInvariant() & "|" & expectedName.ToLowerInvariant()
            ' Keys are lowercased, so parents differing only in case share one entry. The lock
            ' covers only dictionary access; probing and matches run unlocked.
            SyncLock s_folderCacheLock

                If s_folderCache Is Nothing Then s_folderCache = New Dictionary(Of String, String)(StringComparer.Ordinal)
                Dim cachedPath As String = Nothing
                If s_folderCache.TryGetValue(cacheKey, cachedPath) = True AndAlso IO.Directory.Exists(cachedPath) = True Then Return cachedPath
            End SyncLock

            Dim result As String = Nothing
            Dim canonical As String = IO.Path.Combine(parent, expectedName)
            If IO.Directory.Exists(canonical) = True AndAlso (matches Is Nothing OrElse matches.Invoke(canonical) = True) Then
                result = canonical
            End If

            If result Is Nothing AndAlso matches IsNot Nothing AndAlso IO.Directory.Exists(parent) = True Then
                Dim dir As String
                ' GetDirectories order is not guaranteed, so with several matching subfolders the
                ' pick can vary.
                For Each candidate As String In IO.Directory.GetDirectories(parent)
                    dir = candidate
                    If matches.Invoke(dir) = True Then
                        ' log why canonical was skipped.
                        result = dir
                        s_log(E_Level.Info, $"ResolveFolderName: '{expectedName}' mapped via digest match from '{parent}' parent, marker found in '{IO.Path.GetFileName(dir)}' subfolder despite canonical marker absence.")
                        Exit For
                    End If
                Next

            End If

            ' The fallback is cached too. A cached path that does not exist is ignored at lookup,
            ' so a missing folder is probed again next time.
            If String.IsNullOrEmpty(result) = True Then result = canonical
            SyncLock s_folderCacheLock

                s_folderCache(cacheKey) = result
            End SyncLock

            Return result
        Catch ex As Exception
            s_log(E_Level.Fault, $"ResolveFolderName failed: '{parent}' / '{expectedName}': {ex.Message}.")
            Return IO.Path.Combine(If(parent, String.Empty), If(expectedName, String.Empty))
        End Try
    End Function

    Private ReadOnly s_folderCacheLock As New Object
    Private s_folderCache As Dictionary(Of String, String) = Nothing

    Friend Function f_libsRoot(installRoot As String) As String

        Return f_resolveFolder(installRoot, "libs", Function(d) IO.Directory.Exists(IO.Path.Combine(d, "framework")) = True OrElse IO.Directory.Exists(IO.Path.Combine(d, "packages")) = True)
    End Function

    Friend Function f_frameworkRoot(libsRoot As String) As String

        ' A framework folder is recognised by at least one "v*" subfolder; errors count as no
        ' match.
        Return f_resolveFolder(libsRoot, "framework", Function(d)
                                                          Try

                                                              Return IO.Directory.GetDirectories(d, "v*").Length > 0
                                                          Catch
                                                              Return False
                                                          End Try
                                                      End Function)
    End Function

    Friend Function f_packagesRoot(libsRoot As String) As String

        Return f_resolveFolder(libsRoot, "packages", Function(d)
                                                         Try

                                                             ' A folder with "v*" subfolders has the framework
                                                             ' layout, so it is rejected here to keep the two
                                                             ' roots apart.
                                                             If IO.Directory.GetDirectories(d, "v*").Length > 0 Then Return False
                                                             ' Looks two levels down (namespace\module) for any
                                                             ' *.manifest.json.
                                                             For Each ns As String In IO.Directory.GetDirectories(d)

                                                                 For Each mod_ As String In IO.Directory.GetDirectories(ns)
                                                                     If IO.Directory.GetFiles(mod_, "*.manifest.json").Length > 0 Then Return True
                                                                 Next

                                                             Next
                                                         Catch
                                                         End Try

                                                         Return False
                                                     End Function)
    End Function

    Friend Function f_modulesRoot() As String

        ' Matches when any child has PublicLibraries or PrivateLibraries.
        Return f_resolveFolder(f_appData(), "Modules", Function(d)
                                                           Try

                                                               For Each sub_ As String In IO.Directory.GetDirectories(d)
                                                                   If IO.Directory.Exists(IO.Path.Combine(sub_, "PublicLibraries")) = True OrElse IO.Directory.Exists(IO.Path.Combine(sub_, "PrivateLibraries")) = True Then Return True
                                                               Next

                                                           Catch
                                                           End Try

                                                           Return False
                                                       End Function)
    End Function

    ''' <summary>
    ''' Returns the path only; the folder is not created here.
    ''' </summary>
    Friend Function f_settingsPath(moduleId As String) As String

        Try

            Return IO.Path.Combine(f_appData(), "TrimBox", moduleId) & IO.Path.DirectorySeparatorChar
        Catch ex As Exception
            s_log(E_Level.Fault, $"SettingsPath failed: {ex.Message}")
            Return String.Empty
        End Try
    End Function

    Friend Function f_statePath() As String

        Try

            Return IO.Path.Combine(f_appData(), "State") & IO.Path.DirectorySeparatorChar
        Catch ex As Exception
            s_log(E_Level.Fault, $"StatePath failed: {ex.Message}")
            Return String.Empty
        End Try
    End Function

    Friend Function f_tracePath() As String

        Try

            Return IO.Path.Combine(f_appData(), "Trace") & IO.Path.DirectorySeparatorChar
        Catch ex As Exception
            s_log(E_Level.Fault, $"TracePath failed: {ex.Message}")
            Return String.Empty
        End Try
    End Function

    Friend Function f_backupRoot() As String

        Try

            ' This lives under LocalApplicationData, apart from the ApplicationData framework
            ' tree, so removing that tree leaves backups in place.
            Return IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), ProductInfo.Company, "Backups") & IO.Path.DirectorySeparatorChar
        Catch ex As Exception
            s_log(E_Level.Fault, $"BackupRoot failed: {ex.Message}")
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Copies TrimBox and State into the backup root, overwriting same-named files. Files deleted
    ''' from the source stay in the backup.
    ''' </summary>
    Friend Sub s_backupUserData()

        Try

            ' best-effort: vault lock, copy trees.
            Dim backupRoot As String = f_backupRoot()
            If String.IsNullOrEmpty(backupRoot) = True Then Return
            ' Copies run inside the C_VaultLock scope, which is disposed even when a copy throws.
            Using lock_ As New C_VaultLock()
                For Each sub_ As String In {"TrimBox", "State"}
                    Dim src As String = IO.Path.Combine(f_appData(), sub_)
                    If IO.Directory.Exists(src) = False Then Continue For
                    ' A source tree with no files at all is skipped, so no empty backup folder is
                    ' made.
                    If IO.Directory.GetFiles(src, "*", IO.SearchOption.AllDirectories).Length = 0 Then Continue For
                    s_copyTree(src, IO.Path.Combine(backupRoot, sub_), True)
                Next
            End Using

        Catch ex As Exception
            s_log(E_Level.Alert, $"User data backup failed: {ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' Copies back only files missing from the data folder and never replaces existing ones.
    ''' Returns the number copied, which is partial if a failure stops it.
    ''' </summary>
    Friend Function s_restoreUserDataIfMissing() As Integer

        Dim total As Integer = 0
        Try

            Dim backupRoot As String = f_backupRoot()
            If String.IsNullOrEmpty(backupRoot) = True OrElse IO.Directory.Exists(backupRoot) = False Then Return 0
            For Each sub_ As String In {"TrimBox", "State"}
                Dim src As String = IO.Path.Combine(backupRoot, sub_)
                If IO.Directory.Exists(src) = False Then Continue For
                total = total + s_copyTree(src, IO.Path.Combine(f_appData(), sub_))
            Next

            If total > 0 Then s_log(E_Level.Alert, $"Reinstall auto-restore: {total} files restored from backup (vault key / state / trace).")
        Catch ex As Exception
            s_log(E_Level.Alert, $"User data restore failed: {ex.Message}.")
        End Try

        Return total
    End Function

    ' overwrite copy + count (backup path).
    Private Function s_copyTree(src As String, dst As String, overwrite As Boolean) As Integer

        ' A failing file stops the rest of this folder and its subfolders, but the count so far is
        ' still returned. Each subfolder catches its own errors.
        Dim finalCount As Integer = 0
        Try
            ' dst is created even when src holds no files.
            f_folder(dst)
            For Each f As String In IO.Directory.GetFiles(src)
                IO.File.Copy(f, IO.Path.Combine(dst, IO.Path.GetFileName(f)), overwrite)
                finalCount = finalCount + 1
            Next

            For Each sub_ As String In IO.Directory.GetDirectories(src)
                finalCount = finalCount + s_copyTree(sub_, IO.Path.Combine(dst, IO.Path.GetFileName(sub_)), overwrite)
            Next

        Catch ex As Exception
            s_log(E_Level.Alert, $"Copy tree failed '{src}': {ex.Message}.")
        End Try

        Return finalCount
    End Function

    ' missing-only pass (restore path): skip existing, no overwrite; caller logs once.
    Private Function s_copyTree(src As String, dst As String) As Integer

        Dim finalCount As Integer = 0
        Try
            For Each f As String In IO.Directory.GetFiles(src)
                Dim target As String = IO.Path.Combine(dst, IO.Path.GetFileName(f))
                If IO.File.Exists(target) = True Then Continue For
                ' The target folder is created only when a file is actually copied, so empty
                ' source folders leave nothing behind.
                f_folder(dst)
                IO.File.Copy(f, target, False)
                finalCount = finalCount + 1
            Next
            For Each sub_ As String In IO.Directory.GetDirectories(src)
                finalCount = finalCount + s_copyTree(sub_, IO.Path.Combine(dst, IO.Path.GetFileName(sub_)))
            Next

        Catch ex As Exception
            s_log(E_Level.Alert, $"Copy tree failed '{src}': {ex.Message}.")
        End Try

        Return finalCount
    End Function

End Module
