''' <summary>
''' Shared helpers for logging, hashing, hex/JSON conversion, file access and
''' application data folder resolution.
''' </summary>
Friend Module FileAndHashHelpers

    ' Pattern used to recognise identifiers whose leading groups are replaced by short hashes.
    Private ReadOnly IdentifierPattern As New System.Text.RegularExpressions.Regex(
        StringTable.GetString(1110128190),
        System.Text.RegularExpressions.RegexOptions.Compiled)

    ' Triggers the purge sweep once per process run. Deletes log files older than
    ' 30 days so the log folder does not grow without bound.
    ' See <see cref="PurgeOldLogs"/> for the sweep.
    Private purgeDone As Boolean = False

    ' Set while the current thread is writing a log line, so helpers called from
    ' <see cref="WriteLogEntry"/> do not write a nested line.
    <ThreadStatic> Private isLogging As Boolean

    ' Synchronizes access to <see cref="directoryCache"/> below.
    Private ReadOnly cacheLock As New Object()
    ' Caches resolved folders so repeated lookups do not rescan the file system.
    ' Keyed on the lowercased base folder and sub folder; the value is the resolved
    ' folder, or the plain combined path when no match was found.
    Private directoryCache As Dictionary(Of String, String) = Nothing

    ''' <summary>
    ''' Short, non-reversible token for an identifier: the first two bytes of its SHA-256
    ''' digest over UTF-8, as uppercase hex without separators.
    ''' Not a cryptographic digest - never use this for integrity, authentication, or password storage.
    ''' </summary>
    ''' <param name="value">The raw identifier to digest. Blank values are returned unchanged.</param>
    ''' <returns>
    ''' A 4-character hex token. On unexpected failure returns the input unchanged so the
    ''' caller still produces a usable log line.
    ''' </returns>
    Friend Function ComputeShortHash(value As String) As String
        If IsBlank(value) Then Return value
        Try
            ' Hashing the UTF-8 bytes makes the same identifier produce the same token across runs
            ' and machines, so masked log lines can still be correlated.
            Dim bytes = Text.Encoding.UTF8.GetBytes(value)
            ' Only 2 of the 32 digest bytes are kept, which allows 65,536 distinct tokens.
            ' Different identifiers can therefore share a token, so tokens are not unique keys.
            Using sha = Security.Cryptography.SHA256.Create()
                Return BitConverter.ToString(sha.ComputeHash(bytes), 0, 2).
                    Replace(StringTable.GetString(1110128338), String.Empty)
            End Using
        Catch
            Return value
        End Try
    End Function

    ' Replaces the groups matched by IdentifierPattern with short hashes and keeps the rest
    ' of the text. Text that does not match is returned unchanged.
    Private Function MaskIdentifier(ByVal value As String) As String
        If IsBlank(value) Then Return value
        Try
            Dim m As System.Text.RegularExpressions.Match = IdentifierPattern.Match(value)
            If Not m.Success Then Return value
            ' Only groups 1 and 3 are hashed. The rest of the matched span is replaced by the
            ' format text, and group 2 does not appear in the output.
            Dim firstPart = m.Groups(1).Value, thirdPart = m.Groups(3).Value
            Dim maskedPrefix As String
            If IsBlank(thirdPart) Then
                maskedPrefix = String.Format(StringTable.GetString(1110128330), ComputeShortHash(firstPart))
            Else
                maskedPrefix = String.Format(StringTable.GetString(1110128381), ComputeShortHash(firstPart), ComputeShortHash(thirdPart))
            End If
            ' The tail is cut at m.Length, which lines up with the end of the match when the match
            ' starts at the first character.
            Return maskedPrefix & value.Substring(m.Length)
        Catch
            Return value
        End Try
    End Function

    ''' <summary>
    ''' Appends a line with the UTC timestamp, the level and the masked message to the log file.
    ''' </summary>
    ''' <param name="level">The level to stamp on the line.</param>
    ''' <param name="message">The free-form message body.</param>
    Friend Sub WriteLogEntry(ByVal level As SolnoFen.[Global].E_Level, ByVal message As String)
        If isLogging Then Return
        isLogging = True
        Try
            Dim maskedMessage As String = MaskIdentifier(message), logPath As String = GetConfigDirectory() & StringTable.GetString(1110128365), stamp As String = DateTime.UtcNow.ToString(StringTable.GetString(1110128285)),
            line As String = String.Format(StringTable.GetString(1110128263), stamp, level, maskedMessage, System.Environment.NewLine)
            ' Enforce retention + size ceiling before appending so the active file stays lean.
            PurgeOldLogs(logPath) : RotateLogIfTooLarge(logPath) : EnsureDirectoryExists(System.IO.Path.GetDirectoryName(logPath))
            System.IO.File.AppendAllText(logPath, line, System.Text.Encoding.UTF8)
        Catch
            ' Silent on purpose - must not recurse back into logging.
        Finally
            isLogging = False
        End Try
    End Sub

    Private Sub RotateLogIfTooLarge(logPath As String)
        Try
            If Not System.IO.File.Exists(logPath) Then Return
            Dim info As New System.IO.FileInfo(logPath)
            ' The rotation threshold is 5,242,880 bytes, which is 5 × 1024 × 1024 (5 MiB). A file
            ' just under the limit still takes the next line, so the active file can end slightly
            ' above it.
            If info.Length < 5242880L Then Return
            ' Only lines containing the fixed marker text are carried into the fresh file. Every
            ' other line survives only in the archive written below.
            Dim allLines = System.IO.File.ReadAllLines(logPath, System.Text.Encoding.UTF8), keptLines = allLines.Where(Function(line) line.Contains(StringTable.GetString(1110128242))).ToArray()
            ' Only one archive generation is kept. Each rotation deletes the previous archive
            ' before the move, because File.Move throws when the target already exists.
            Dim archivePath = logPath & StringTable.GetString(1110128292) : If System.IO.File.Exists(archivePath) Then System.IO.File.Delete(archivePath)
            ' The file is moved before the fresh file is written, so the line being appended by
            ' WriteLogEntry lands after the new header rather than in the archive.
            System.IO.File.Move(logPath, archivePath)
            Dim header = String.Format(StringTable.GetString(1110127965), BuildInfo.GetVersionLabel()),
                newLines As New List(Of String) From {header}
            ' The separator line is written only when at least one line was kept, so a rotation
            ' with nothing to carry over leaves just the header.
            If keptLines.Length > 0 Then newLines.Add(StringTable.GetString(1110127945)) : newLines.AddRange(keptLines)
            System.IO.File.WriteAllLines(logPath, newLines, System.Text.Encoding.UTF8)
        Catch
            ' Never throw from rotation; losing a rotation should not break the caller.
        End Try
    End Sub

    Private Sub PurgeOldLogs(logPath As String)
        If purgeDone Then Return
        ' The flag is set before the sweep runs, so a sweep that throws or returns early is not
        ' retried for the rest of the process.
        purgeDone = True
        ' We intentionally swallow all exceptions: this sweep is best-effort hygiene, not
        ' a must-succeed path, and we never want a file-system failure to break logging.
        Try
            Dim logFolder = System.IO.Path.GetDirectoryName(logPath)
            If String.IsNullOrEmpty(logFolder) OrElse Not System.IO.Directory.Exists(logFolder) Then Return

            ' The cutoff is local midnight of today minus 30 days, compared against the local
            ' LastWriteTime. A file therefore survives between 30 and 31 days, depending on the
            ' time of day.
            Dim cutoff = DateTime.Today.AddDays(-30)
            For Each logFile In System.IO.Directory.GetFiles(logFolder, StringTable.GetString(1110127922))
                Try
                    If New System.IO.FileInfo(logFile).LastWriteTime < cutoff Then System.IO.File.Delete(logFile)
                Catch
                    ' Skip unreadable or locked files; one file should not fail the entire sweep.
                End Try
            Next
        Catch
        End Try
    End Sub

    ' 64-char lowercase hex SHA-256 digest of a UTF-8 string.
    Friend Function ComputeSha256Hex(value As String) As String
        Try
            Using sha = Security.Cryptography.SHA256.Create()
                Return ToLowerHex(sha.
                    ComputeHash(System.Text.Encoding.UTF8.GetBytes(value)))
            End Using
        Catch ex As Exception
            ' A Nothing input reaches this catch through GetBytes, so it yields Nothing with an
            ' error line rather than a digest.
            WriteLogEntry(SolnoFen.[Global].E_Level.ERR, String.Format(StringTable.GetString(1110127907), ex.Message))
            Return Nothing
        End Try
    End Function

    ' 64-char lowercase hex SHA-256 digest of a raw byte array.
    Friend Function ComputeSha256HexFromBytes(data As Byte()) As String
        Try
            Using sha = Security.Cryptography.SHA256.Create()
                Return ToLowerHex(sha.
                    ComputeHash(data))
            End Using
        Catch ex As Exception
            WriteLogEntry(SolnoFen.[Global].E_Level.ERR, String.Format(StringTable.GetString(1110128077), ex.Message))
            Return Nothing
        End Try
    End Function

    ' Lowercase hex HMAC-SHA256 of message under key; UTF-8 key/message.
    Friend Function ComputeHmacSha256(message As String, key As String) As String
        Try
            ' Key and message may be any length. HMAC hashes a key longer than the 64-byte SHA-256
            ' block before use, so that key gives the same result as its digest.
            Using hmac As New System.Security.Cryptography.HMACSHA256(System.Text.Encoding.UTF8.GetBytes(key))
                Return ToLowerHex(hmac.
                    ComputeHash(System.Text.Encoding.UTF8.GetBytes(message)))
            End Using
        Catch ex As Exception
            WriteLogEntry(SolnoFen.[Global].E_Level.ERR, String.Format(StringTable.GetString(1110128118), ex.Message))
            Return Nothing
        End Try
    End Function

    ' Generates cryptographically secure random bytes of the given length using
    ' System.Security.Cryptography.RandomNumberGenerator.
    Friend Function CreateRandomBytes(length As Integer) As Byte()
        Try
            ' A length of 0 gives an empty array. Lengths below 0 throw and yield Nothing.
            Dim buffer As Byte() = New Byte(length - 1) {}
            Using rng = Security.Cryptography.RandomNumberGenerator.Create()
                rng.GetBytes(buffer)
            End Using
            Return buffer
        Catch ex As Exception
            WriteLogEntry(SolnoFen.[Global].E_Level.ERR, String.Format(StringTable.GetString(1110128096), ex.Message))
            Return Nothing
        End Try
    End Function

    ' Lowercase hex-encode a byte array. Inverse of HexToBytes().
    Friend Function ToLowerHex(data As Byte()) As String
        Try
            Return BitConverter.ToString(data).Replace(StringTable.GetString(1110128338), String.Empty).ToLowerInvariant()
        Catch ex As Exception
            WriteLogEntry(SolnoFen.[Global].E_Level.ERR, String.Format(StringTable.GetString(1110128012), ex.Message))
            Return Nothing
        End Try
    End Function

    ' Decode a hex string into a byte array via Convert.ToByte(pair, 16).
    Friend Function HexToBytes(hex As String) As Byte()
        Try
            ' Integer division drops a trailing odd character: "abc" decodes to one byte from
            ' "ab". Upper- and lowercase digits are both accepted. A non-hex pair throws, which
            ' yields Nothing.
            Dim data As Byte() = New Byte(hex.Length \ 2 - 1) {}
            For i As Integer = 0 To data.Length - 1
                data(i) = Convert.ToByte(hex.Substring(i * 2, 2), 16)
            Next
            Return data
        Catch ex As Exception
            WriteLogEntry(SolnoFen.[Global].E_Level.ERR, String.Format(StringTable.GetString(1110128061), ex.Message))
            Return Nothing
        End Try
    End Function

    ' Serialize an object to JSON using System.Text.Json.JsonSerializer with default
    ' options; on failure return Nothing.
    Friend Function SerializeToJson(value As Object) As String
        Try
            Return Text.Json.JsonSerializer.Serialize(value)
        Catch ex As Exception
            WriteLogEntry(SolnoFen.[Global].E_Level.ERR, String.Format(StringTable.GetString(1110128040), ex.Message))
            Return Nothing
        End Try
    End Function

    ' Deserialize JSON to T using System.Text.Json.JsonSerializer with default options.
    ' Returns the default of T on failure.
    Friend Function DeserializeJson(Of T)(json As String) As T
        Try
            ' On failure the generic Return Nothing gives the default of T, which is 0 or False
            ' for value types rather than Nothing. JSON text "null" also yields the default
            ' without logging.
            Return Text.Json.JsonSerializer.Deserialize(Of T)(json)
        Catch ex As Exception
            WriteLogEntry(SolnoFen.[Global].E_Level.ERR, String.Format(StringTable.GetString(1110127706), ex.Message))
            Return Nothing
        End Try
    End Function

    ' True for Nothing, empty or whitespace-only strings.
    Friend Function IsBlank(value As String) As Boolean
        Try
            Return String.IsNullOrWhiteSpace(value)
        Catch
            Return True
        End Try
    End Function

    ''' <summary>
    ''' Cuts a string to at most the given number of characters.
    ''' </summary>
    ''' <param name="value">The value to shorten.</param>
    ''' <param name="maxLength">Maximum length in characters. Values at or above <c>value.Length</c> pass through unchanged.</param>
    ''' <returns>
    ''' <c>value.Substring(0, maxLength)</c> when <c>value.Length &gt; maxLength</c>,
    ''' otherwise <paramref name="value"/> unchanged. On exception returns <paramref name="value"/> untouched.
    ''' </returns>
    Friend Function TruncateString(value As String, maxLength As Integer) As String
        Try
            ' A negative maxLength reaches Substring, which throws. The catch then returns the
            ' value uncut.
            If String.IsNullOrEmpty(value) OrElse value.Length <= maxLength Then Return value
            Return value.Substring(0, maxLength)
        Catch ex As Exception
            WriteLogEntry(SolnoFen.[Global].E_Level.ERR, String.Format(StringTable.GetString(1110127685), ex.Message))
            Return value
        End Try
    End Function

    ' UTC "now" wrapper so callers use one source of truth (no local vs UTC mixing).
    ' Returns DateTime.MinValue on exception.
    Friend Function GetUtcNowSafe() As DateTime
        Try
            Return DateTime.UtcNow
        Catch ex As Exception
            WriteLogEntry(SolnoFen.[Global].E_Level.ERR, String.Format(StringTable.GetString(1110127728), ex.Message))
            Return DateTime.MinValue
        End Try
    End Function

    ' Formats a timestamp as UTC text, suitable for stable file output.
    Friend Function FormatUtcIso(value As DateTime) As String
        Try
            ' A value of Unspecified kind is treated as local time by ToUniversalTime and shifted
            ' by the local offset.
            Return value.ToUniversalTime().ToString(StringTable.GetString(1110127713))
        Catch ex As Exception
            WriteLogEntry(SolnoFen.[Global].E_Level.ERR, String.Format(StringTable.GetString(1110127620), ex.Message))
            Return Nothing
        End Try
    End Function

    ' Parse text into a UTC System.DateTime?, honouring the round-trip Kind.
    ' Returns Nothing on parse failure.
    Friend Function ParseUtcDateTime(text As String) As DateTime?
        Try
            ' A Nothing provider means the current culture. A trailing "Z" stays UTC, an explicit
            ' offset is converted, and text with no zone is Unspecified, which ToUniversalTime
            ' treats as local time.
            Return DateTime.Parse(text, Nothing,
                                  Globalization.DateTimeStyles.RoundtripKind).ToUniversalTime()
        Catch ex As Exception
            WriteLogEntry(SolnoFen.[Global].E_Level.ERR, String.Format(StringTable.GetString(1110127669), ex.Message))
            Return Nothing
        End Try
    End Function

    ' True when (DateTime.UtcNow - value) exceeds the given hours. True on exception.
    Friend Function IsOlderThanHours(value As DateTime, hours As Integer) As Boolean
        Try
            ' No Kind check is made, so value is expected to be UTC. A local value would be off by
            ' the UTC offset. DateTime.MinValue from GetUtcNowSafe always counts as older.
            Return (DateTime.UtcNow - value).TotalHours > hours
        Catch ex As Exception
            WriteLogEntry(SolnoFen.[Global].E_Level.ERR, String.Format(StringTable.GetString(1110127653), ex.Message))
            Return True
        End Try
    End Function

    ' Read a file as UTF-8; returns Nothing when the file does not exist.
    Friend Function ReadAllTextOrNull(path As String) As String
        Try
            If Not System.IO.File.Exists(path) Then Return Nothing
            Return System.IO.File.ReadAllText(path, System.Text.Encoding.UTF8)
        Catch ex As Exception
            WriteLogEntry(SolnoFen.[Global].E_Level.ERR, String.Format(StringTable.GetString(1110127826), ex.Message))
            Return Nothing
        End Try
    End Function

    ' Byte counterpart of ReadAllTextOrNull. Returns Nothing when the file does not exist.
    Friend Function ReadAllBytesOrNull(ByVal path As String) As Byte()
        Try
            If Not System.IO.File.Exists(path) Then Return Nothing
            Return System.IO.File.ReadAllBytes(path)
        Catch ex As Exception
            WriteLogEntry(SolnoFen.[Global].E_Level.ERR, String.Format(StringTable.GetString(1110127868), ex.Message))
            Return Nothing
        End Try
    End Function

    ' Writes text as UTF-8, ensuring the parent folder exists first.
    ' True on success, False on any failure.
    Friend Function WriteTextFile(ByVal path As String, content As String) As Boolean
        Try
            ' The result is not checked. A path without a folder part gives an empty directory
            ' name, which logs an error here, and the write below still proceeds.
            EnsureDirectoryExists(System.IO.Path.GetDirectoryName(path))
            System.IO.File.WriteAllText(path, content, System.Text.Encoding.UTF8)
            Return True
        Catch ex As Exception
            WriteLogEntry(SolnoFen.[Global].E_Level.ERR, String.Format(StringTable.GetString(1110127848), ex.Message))
            Return False
        End Try
    End Function

    ' Byte counterpart of <see cref="WriteTextFile"/>. Same semantics; no encoding step.
    Friend Function WriteBytesFile(ByVal path As String, data As Byte()) As Boolean
        Try
            EnsureDirectoryExists(System.IO.Path.GetDirectoryName(path))
            System.IO.File.WriteAllBytes(path, data)
            Return True
        Catch ex As Exception
            WriteLogEntry(SolnoFen.[Global].E_Level.ERR, String.Format(StringTable.GetString(1110127771), ex.Message))
            Return False
        End Try
    End Function

    ' Creates the directory when it does not exist yet.
    ' Returns True when the directory exists after the call, False on error.
    Friend Function EnsureDirectoryExists(path As String) As Boolean
        Try
            If Not System.IO.Directory.Exists(path) Then System.IO.Directory.CreateDirectory(path)
            Return True
        Catch ex As Exception
            WriteLogEntry(SolnoFen.[Global].E_Level.ERR, String.Format(StringTable.GetString(1110127744), ex.Message))
            Return False
        End Try
    End Function

    ' Returns the age of a file since its last write (UTC), or Nothing when the file does not exist.
    Friend Function GetFileAge(path As String) As TimeSpan?
        Try
            If Not System.IO.File.Exists(path) Then Return Nothing
            Return DateTime.UtcNow - System.IO.File.GetLastWriteTimeUtc(path)
        Catch ex As Exception
            WriteLogEntry(SolnoFen.[Global].E_Level.ERR, String.Format(StringTable.GetString(1110127788), ex.Message))
            Return Nothing
        End Try
    End Function

    ' Returns the LastWriteTimeUtc timestamp of a file or Nothing when the file does not exist.
    Friend Function GetFileLastWriteUtc(ByVal path As String) As DateTime?
        Try
            If Not System.IO.File.Exists(path) Then Return Nothing
            Return System.IO.File.GetLastWriteTimeUtc(path)
        Catch ex As Exception
            WriteLogEntry(SolnoFen.[Global].E_Level.ERR, String.Format(StringTable.GetString(1110127453), ex.Message))
            Return Nothing
        End Try
    End Function

    ' Extracts the version from a file name of the form "v<version>_..." and returns it as a
    ' System.Version, or Nothing when the name does not have the expected prefix.
    Friend Function ParseVersionFromFileName(ByVal path As String) As Version
        Try
            Dim fileName As String = System.IO.Path.GetFileName(path)
            If Not fileName.StartsWith(StringTable.GetString(1110161212)) Then Return Nothing
            ' TrimStart removes every leading "v", and only the text before the first "_" is
            ' parsed. For example, "v2.3.1_setup.zip" gives 2.3.1. System.Version needs two to
            ' four parts, so "v1_x" throws and yields Nothing.
            Dim parts = fileName.TrimStart("v"c).Split("_"c), version = New Version(parts(0))
            Return version
        Catch ex As Exception
            WriteLogEntry(SolnoFen.[Global].E_Level.ERR, String.Format(StringTable.GetString(1110127432), ex.Message))
            Return Nothing
        End Try
    End Function

    ' Returns the path with the highest version (ties broken by file name),
    ' or Nothing when none qualifies or on error.
    Friend Function PickLatestVersionFile(paths As List(Of String)) As String
        Try
            ' Each name is parsed twice, once to filter and once to sort. Version("1.2") sorts
            ' below Version("1.2.0"), because an absent build number ranks lower than 0. An empty
            ' list yields Nothing.
            Dim ordered = paths.Where(Function(p) ParseVersionFromFileName(p) IsNot Nothing).
                OrderByDescending(Function(p) ParseVersionFromFileName(p)).
                ThenByDescending(Function(p) System.IO.Path.GetFileName(p)) : Return ordered.FirstOrDefault()
        Catch ex As Exception
            WriteLogEntry(SolnoFen.[Global].E_Level.ERR, String.Format(StringTable.GetString(1110127481), ex.Message))
            Return Nothing
        End Try
    End Function

    ' True when current is strictly older than latest, using System.Version.
    ' True on parse errors as well.
    Friend Function IsVersionOlder(current As String, latest As String) As Boolean
        Try
            ' As in the sort above, "1.2" counts as older than "1.2.0". An unparsable value on
            ' either side is treated as outdated.
            Return New Version(current) < New Version(latest)
        Catch ex As Exception
            WriteLogEntry(SolnoFen.[Global].E_Level.WARN, String.Format(StringTable.GetString(1110127461), ex.Message))
            Return True
        End Try
    End Function

    ' Root folder under the roaming AppData folder, created when needed. Empty on failure.
    Friend Function GetAppDataRoot() As String
        Try
            Dim rootPath As String = System.IO.Path.Combine(
                Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData),
                StringTable.GetString(1110127376), StringTable.GetString(1110127367), StringTable.GetString(1110154203)
            ) & System.IO.Path.DirectorySeparatorChar
            ' The path is returned even when creation failed. The trailing separator lets callers
            ' append a file name directly, as WriteLogEntry does.
            EnsureDirectoryExists(rootPath) : Return rootPath
        Catch ex As Exception
            WriteLogEntry(SolnoFen.[Global].E_Level.ERR, String.Format(StringTable.GetString(1110127400), ex.Message))
            Return String.Empty
        End Try
    End Function

    ' Named subfolder under the resolved install folder.
    Friend Function GetAppDataSubPath(name As String) As String
        Try
            ' The install folder resolver can return a combined path that does not exist, so this
            ' subfolder may not exist either.
            Return System.IO.Path.Combine(ResolveInstallDirectory(), name) & System.IO.Path.DirectorySeparatorChar
        Catch ex As Exception
            WriteLogEntry(SolnoFen.[Global].E_Level.ERR, String.Format(StringTable.GetString(1110127573), ex.Message))
            Return String.Empty
        End Try
    End Function

    ' Resolves subFolder under baseFolder. When the direct path does not exist or does not
    ' satisfy the predicate, the first child folder of baseFolder that satisfies it is used.
    ' Falls back to the plain combined path. Results are cached per base and sub folder.
    Friend Function ResolveCachedDirectory(baseFolder As String, subFolder As String, matches As Func(Of String, Boolean)) As String
        Try
            If String.IsNullOrEmpty(baseFolder) OrElse String.IsNullOrEmpty(subFolder) Then
                Return System.IO.Path.Combine(If(baseFolder, String.Empty), If(subFolder, String.Empty))
            End If
            ' Both parts are lowercased, so paths that differ only in casing share one cache entry
            ' under the ordinal comparer.
            Dim cacheKey As String = baseFolder.ToLowerInvariant() & StringTable.GetString(1110177822) & subFolder.ToLowerInvariant()
            SyncLock cacheLock
                If directoryCache Is Nothing Then
                    directoryCache = New Dictionary(Of String, String)(StringComparer.Ordinal)
                End If
                Dim cached As String = Nothing
                ' A cached entry is reused only while that folder still exists. A fallback path
                ' that does not exist never passes this check, so a missing folder is rescanned on
                ' every call.
                If directoryCache.TryGetValue(cacheKey, cached) AndAlso System.IO.Directory.Exists(cached) Then
                    Return cached
                End If
            End SyncLock
            Dim resolved As String = Nothing
            Dim directPath As String = System.IO.Path.Combine(baseFolder, subFolder)
            ' With no predicate, an existing direct path is accepted and the child scan is skipped
            ' entirely.
            If System.IO.Directory.Exists(directPath) AndAlso (matches Is Nothing OrElse matches(directPath)) Then
                resolved = directPath
            ElseIf matches IsNot Nothing AndAlso System.IO.Directory.Exists(baseFolder) Then
                ' Enumeration order comes from the file system. When several children match, which
                ' one counts as first is not fixed by this code.
                For Each candidate In System.IO.Directory.GetDirectories(baseFolder)
                    If matches(candidate) Then
                        resolved = candidate
                        WriteLogEntry(SolnoFen.[Global].E_Level.INFO, String.Format(StringTable.GetString(1110127554), subFolder, baseFolder) & String.Format(StringTable.GetString(1110127507), System.IO.Path.GetFileName(candidate)))
                        Exit For
                    End If
                Next
            End If
            If String.IsNullOrEmpty(resolved) Then resolved = directPath
            SyncLock cacheLock
                directoryCache(cacheKey) = resolved
            End SyncLock
            Return resolved
        Catch ex As Exception
            WriteLogEntry(SolnoFen.[Global].E_Level.ERR, String.Format(StringTable.GetString(1110127537), baseFolder, subFolder, ex.Message))
            Return System.IO.Path.Combine(If(baseFolder, String.Empty), If(subFolder, String.Empty))
        End Try
    End Function

    ' Resolves a folder under baseFolder that contains one of the two marker subfolders.
    Friend Function ResolveFolderWithMarkers(baseFolder As String) As String
        Return ResolveCachedDirectory(baseFolder, StringTable.GetString(1110127181), Function(folder) System.IO.Directory.Exists(System.IO.Path.Combine(folder, StringTable.GetString(1110154203))) OrElse System.IO.Directory.Exists(System.IO.Path.Combine(folder, StringTable.GetString(1110128224))))
    End Function

    ' Resolves a folder under baseFolder that has at least one matching subfolder.
    Friend Function ResolveFolderWithSubdirs(baseFolder As String) As String
        Return ResolveCachedDirectory(baseFolder, StringTable.GetString(1110154203),
            Function(folder)
                Try
                    Return System.IO.Directory.GetDirectories(folder, StringTable.GetString(1110128151)).Length > 0
                Catch
                    Return False
                End Try
            End Function)
    End Function

    ' Resolves a folder under baseFolder without matching subfolders but with matching files
    ' two levels down.
    Friend Function ResolveFolderWithNestedFiles(baseFolder As String) As String
        Return ResolveCachedDirectory(baseFolder, StringTable.GetString(1110128224),
            Function(folder)
                Try
                    ' A folder that has the subfolders counted by ResolveFolderWithSubdirs is
                    ' rejected here. Because both use the same pattern, the two resolvers never
                    ' accept the same folder.
                    If System.IO.Directory.GetDirectories(folder, StringTable.GetString(1110128151)).Length > 0 Then Return False
                    For Each child In System.IO.Directory.GetDirectories(folder)
                        For Each grandchild In System.IO.Directory.GetDirectories(child)
                            If System.IO.Directory.GetFiles(grandchild, StringTable.GetString(1110128138)).Length > 0 Then Return True
                        Next
                    Next
                Catch
                End Try
                Return False
            End Function)
    End Function

    ' Locates the install folder under the AppData root; only folders with a child that
    ' contains one of the two marker subfolders qualify.
    Friend Function ResolveInstallDirectory() As String
        Return ResolveCachedDirectory(GetAppDataRoot(), StringTable.GetString(1110161166),
            Function(folder)
                Try
                    For Each child In System.IO.Directory.GetDirectories(folder)
                        If System.IO.Directory.Exists(System.IO.Path.Combine(child, StringTable.GetString(1110178541))) OrElse System.IO.Directory.Exists(System.IO.Path.Combine(child, StringTable.GetString(1110178534))) Then Return True
                    Next
                Catch
                End Try
                Return False
            End Function)
    End Function

    ' Named subfolder of the shared data folder under the AppData root. Empty on failure.
    Friend Function GetAppDataSubDir(name As String) As String
        Try
            Return System.IO.Path.Combine(GetAppDataRoot(), StringTable.GetString(1110153444), name) & System.IO.Path.DirectorySeparatorChar
        Catch ex As Exception
            WriteLogEntry(SolnoFen.[Global].E_Level.ERR, String.Format(StringTable.GetString(1110127168), ex.Message))
            Return String.Empty
        End Try
    End Function

    ' Returns a fixed folder under the AppData root.
    Friend Function GetLogDirectory() As String
        Try
            Return System.IO.Path.Combine(GetAppDataRoot(), StringTable.GetString(1110127210)) & System.IO.Path.DirectorySeparatorChar
        Catch ex As Exception
            WriteLogEntry(SolnoFen.[Global].E_Level.ERR, String.Format(StringTable.GetString(1110127134), ex.Message))
            Return String.Empty
        End Try
    End Function

    ' Returns a fixed folder under the AppData root; the log file lives here.
    Friend Function GetConfigDirectory() As String
        Try
            Return System.IO.Path.Combine(GetAppDataRoot(), StringTable.GetString(1110127109)) & System.IO.Path.DirectorySeparatorChar
        Catch ex As Exception
            WriteLogEntry(SolnoFen.[Global].E_Level.ERR, String.Format(StringTable.GetString(1110127161), ex.Message))
            Return String.Empty
        End Try
    End Function

    ' Returns the application folder under LocalAppData, or empty string on error.
    Friend Function GetLocalAppDataDirectory() As String
        Try
            Return System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), StringTable.GetString(1110127136), StringTable.GetString(1110127319)) & System.IO.Path.DirectorySeparatorChar
        Catch ex As Exception
            WriteLogEntry(SolnoFen.[Global].E_Level.ERR, String.Format(StringTable.GetString(1110127357), ex.Message))
            Return String.Empty
        End Try
    End Function

    ' Copies the shared data folders that contain files from the AppData root into the
    ' LocalAppData folder, overwriting existing files, while holding the single-instance guard.
    Friend Sub MigrateUserData()
        Try
            Dim localRoot As String = GetLocalAppDataDirectory()
            If String.IsNullOrEmpty(localRoot) Then Return
            ' The guard is held across both folder copies, so they are not interleaved with
            ' another guarded run.
            Using guard As New SingleInstanceGuard()
                For Each folderName In New String() {StringTable.GetString(1110153444), StringTable.GetString(1110127210)}
                    Dim sourceFolder As String = System.IO.Path.Combine(GetAppDataRoot(), folderName)
                    ' The search is recursive, so a folder that holds only empty subfolders is
                    ' skipped.
                    If System.IO.Directory.Exists(sourceFolder) AndAlso System.IO.Directory.GetFiles(sourceFolder, StringTable.GetString(1110175686), System.IO.SearchOption.AllDirectories).Length <> 0 Then
                        ' Overwrite is on here. Roaming copies replace LocalAppData files, the
                        ' opposite direction and policy from CopyMissingUserFiles.
                        CopyDirectory(sourceFolder, System.IO.Path.Combine(localRoot, folderName), True)
                    End If
                Next
            End Using
        Catch ex As Exception
            WriteLogEntry(SolnoFen.[Global].E_Level.WARN, String.Format(StringTable.GetString(1110127333), ex.Message))
        End Try
    End Sub

    ' Copies files that are missing in the AppData root from the LocalAppData folder and
    ' returns how many were copied. Existing destination files win (no overwrite).
    Friend Function CopyMissingUserFiles() As Integer
        Dim total = 0    ' total copied files
        Try
            Dim localRoot As String = GetLocalAppDataDirectory()
            If String.IsNullOrEmpty(localRoot) OrElse Not System.IO.Directory.Exists(localRoot) Then Return 0
            For Each folderName In New String() {StringTable.GetString(1110153444), StringTable.GetString(1110127210)}
                Dim sourceFolder As String = System.IO.Path.Combine(localRoot, folderName)
                ' This runs LocalAppData to roaming, and files that already exist at the
                ' destination are never replaced.
                If System.IO.Directory.Exists(sourceFolder) Then total = total + CopyMissingFiles(sourceFolder, System.IO.Path.Combine(GetAppDataRoot(), folderName))
            Next
            If total > 0 Then WriteLogEntry(SolnoFen.[Global].E_Level.WARN, String.Format(StringTable.GetString(1110127241), total) & StringTable.GetString(1110126898))
        Catch ex As Exception
            WriteLogEntry(SolnoFen.[Global].E_Level.WARN, String.Format(StringTable.GetString(1110127102), ex.Message))
        End Try
        ' The count is declared outside the Try, so after an exception it still reports the files
        ' copied before the failure.
        Return total
    End Function

    ' Recursively copies sourceFolder to targetFolder, creating directories as needed,
    ' and returns the number of files copied.
    Friend Function CopyDirectory(sourceFolder As String, targetFolder As String, overwrite As Boolean) As Integer
        Dim total = 0
        Try
            ' The target is created even for a source folder with no files, unlike
            ' CopyMissingFiles, which creates a folder only when it copies into it.
            EnsureDirectoryExists(targetFolder)
            For Each entry In System.IO.Directory.GetFiles(sourceFolder)
                ' With overwrite off, an existing target throws. That ends this folder's remaining
                ' files and subfolders, and the count made so far is returned.
                System.IO.File.Copy(entry, System.IO.Path.Combine(targetFolder, System.IO.Path.GetFileName(entry)), overwrite) : total += 1
            Next
            For Each entry In System.IO.Directory.GetDirectories(sourceFolder)
                ' Each recursive call catches its own errors, so a failing subfolder does not stop
                ' its siblings.
                total = total + CopyDirectory(entry, System.IO.Path.Combine(targetFolder, System.IO.Path.GetFileName(entry)), overwrite)
            Next
        Catch ex As Exception
            WriteLogEntry(SolnoFen.[Global].E_Level.WARN, String.Format(StringTable.GetString(1110126996), sourceFolder, ex.Message))
        End Try
        Return total
    End Function

    ' Recursive copy that only copies files that do not already exist in the destination.
    ' Recursion preserves subfolder hierarchy.
    Private Function CopyMissingFiles(sourceFolder As String, targetFolder As String) As Integer
        Dim total = 0    ' total files copied
        Try
            For Each entry In System.IO.Directory.GetFiles(sourceFolder)
                Dim targetFile = System.IO.Path.Combine(targetFolder, System.IO.Path.GetFileName(entry))
                If Not System.IO.File.Exists(targetFile) Then
                    ' The folder is created only when a file is actually copied, so source
                    ' subfolders with nothing missing are not recreated.
                    EnsureDirectoryExists(targetFolder) : System.IO.File.Copy(entry, targetFile) : total = total + 1
                End If
            Next
            For Each entry In System.IO.Directory.GetDirectories(sourceFolder)
                total = total + CopyMissingFiles(entry, System.IO.Path.Combine(targetFolder, System.IO.Path.GetFileName(entry)))
            Next
        Catch ex As Exception
            WriteLogEntry(SolnoFen.[Global].E_Level.WARN, String.Format(StringTable.GetString(1110127039), sourceFolder, ex.Message))
        End Try
        Return total
    End Function

End Module
