' Installs signed zip packages of modules, taken either from a URL or from a local file. f_update
' downloads the zip into Store/_tmp and checks the whole archive's SHA-256 before handing it to
' mInstall. f_installFromFile first reads and verifies the signed manifest to learn
' ModuleId/Runtime/Version, and picks a runners root for LorlatoEngine. mInstall checks the
' signature, the metadata, the support window and each file's hash while writing files into a
' staging folder, then moves them into a new timestamped version folder. Locked targets are
' renamed to .pending.<utc> names, which s_sweepPending later deletes; f_installedHighest reads
' the version folders back.
Imports System.IO.Compression
Imports System.Net.Http
Imports SolnoFen.Global

Friend Class C_Install

    ''' <summary>
    ''' Used only to check manifest signatures through f_authentic. It is set once by the
    ''' constructor and shared by both install paths.
    ''' </summary>
    Private ReadOnly _pack As C_Pack

    Friend Sub New(pack As C_Pack)
        _pack = pack
    End Sub

    ''' <summary>
    ''' The five identity, URL and hash arguments must all be non-empty. The hash of the whole
    ''' downloaded file is compared with expectedSha256 before anything is extracted. mInstall then
    ''' also requires the signed manifest's ModuleId/Runtime/Version to equal these arguments. An
    ''' empty installRootOverride gives the default Modules/&lt;module&gt;/&lt;runtime&gt; layout.
    ''' </summary>
    Friend Function f_update(moduleId As String, runtime As String, version As String, url As String, expectedSha256 As String, Optional supportEndUtc As Date? = Nothing, Optional installRootOverride As String = Nothing) As C_InstallResult
        ' Prefilled with the identity fields so that every early return still reports which module
        ' and version failed.
        Dim result As New C_InstallResult With {.Success = False, .Version = version, .ModuleId = moduleId, .Runtime = runtime}
        ' Declared before the Try so the Finally block can delete the download on every exit,
        ' success included. mInstall has finished reading the zip by then.
        Dim downloadPath As String = Nothing

        Try
            If f_empty(moduleId) OrElse f_empty(runtime) OrElse f_empty(version) OrElse
               f_empty(url) OrElse f_empty(expectedSha256) Then
                result.Reason = "Manifest not valid (ModuleId/Runtime/Version/Url/Sha256 empty)."
                Return result
            End If

            ' Download package ke temp
            downloadPath = mDownload(moduleId, version, url)
            ' mDownload returns Nothing instead of throwing, after at most two attempts.
            If f_empty(downloadPath) Then
                result.Reason = "Download failed."
                Return result
            End If

            ' Verify sha256 SEBELUM extract
            If Not String.Equals(f_hash(f_read_b(downloadPath)), expectedSha256, StringComparison.OrdinalIgnoreCase) Then
                ' Reached when f_hash of the file bytes differs from expectedSha256 other than in
                ' letter case. The file is still removed by Finally.
                result.Reason = "SHA-256 mismatch."
                s_log(E_Level.Errors, $"sha256 mismatch: {moduleId}")
                Return result
            End If

            ' mInstall opens the same zip again and its result is returned unchanged, so Success,
            ' DestDir and Reason come from there.
            Return mInstall(downloadPath, moduleId, runtime, version, supportEndUtc, installRootOverride)

        Catch ex As Exception
            result.Reason = ex.Message
            s_log(E_Level.Exception, $"update error: {ex.Message}")
            Return result
        Finally
            ' Cleanup file temp download
            Try
                ' Delete errors are swallowed so cleanup never replaces the returned result. A
                ' leftover file with the same name is removed by the next mDownload for that
                ' module and version.
                If Not f_empty(downloadPath) AndAlso IO.File.Exists(downloadPath) Then IO.File.Delete(downloadPath)
            Catch
            End Try
        End Try
    End Function

    ''' <summary>
    ''' The identity comes from the package's own signed manifest, so the identity comparison in
    ''' mInstall matches it against itself here. The signature check and the per-file hashes are
    ''' what gate the install. There is no whole-archive hash check on this path.
    ''' </summary>
    Friend Function f_installFromFile(pkgPath As String, Optional supportEndUtc As Date? = Nothing) As C_InstallResult
        ' No identity fields are set yet, so failures before mInstall carry only Success=False and
        ' a Reason.
        Dim result As New C_InstallResult With {.Success = False}
        Try
            If f_empty(pkgPath) OrElse Not IO.File.Exists(pkgPath) Then
                result.Reason = "Package file not found."
                Return result
            End If

            ' Peek manifest untuk tau ModuleId/Runtime/Version tanpa extract.
            Dim manifest As C_Manifest = mPeekManifest(pkgPath)
            If manifest Is Nothing Then
                result.Reason = "_manifest.id tidak ditemukan atau sig invalid."
                Return result
            End If

            If f_empty(manifest.ModuleId) OrElse f_empty(manifest.Runtime) OrElse f_empty(manifest.Version) Then
                result.Reason = "Manifest tidak lengkap (ModuleId/Runtime/Version kosong)."
                Return result
            End If

            ' Self-update (LorlatoEngine generic): tembak ke runners biar drop-in.
            Dim root As String = Nothing
            ' For LorlatoEngine the root is a folder named "LorlatoEngine.dll" under runners. Each
            ' version then goes into a "@<ver>_<tag>" subfolder of it.
            If String.Equals(manifest.ModuleId, "LorlatoEngine", StringComparison.OrdinalIgnoreCase) Then
                ' Any other ModuleId leaves root as Nothing. mInstall then builds the default
                ' Modules root when f_empty reports the override empty.
                root = IO.Path.Combine(f_appData(), "runners", "LorlatoEngine.dll")
            End If

            ' The zip is opened a second time in mInstall, which re-verifies the signature instead
            ' of trusting the peek.
            Return mInstall(pkgPath, manifest.ModuleId, manifest.Runtime, manifest.Version, supportEndUtc, root)

        Catch ex As Exception
            result.Reason = ex.Message
            s_log(E_Level.Exception, $"installFromFile error: {ex.Message}")
            Return result
        End Try
    End Function

    ' Baca _manifest.id + _manifest.sig dari zip tanpa extract (single entry read).
    ' Verifikasi sig sebelum deserialize — kalau invalid, install ditolak total.
    Private Function mPeekManifest(pkgPath As String) As C_Manifest
        ' Every failure returns Nothing: missing entries, a bad signature, an unreadable zip, or
        ' any exception. The caller therefore reports all of them with one message.
        Try
            Using zip As ZipArchive = ZipFile.OpenRead(pkgPath)
                Dim idEntry As ZipArchiveEntry = zip.GetEntry("_manifest.id")
                Dim sigEntry As ZipArchiveEntry = zip.GetEntry("_manifest.sig")
                If idEntry Is Nothing OrElse sigEntry Is Nothing Then Return Nothing

                Dim idBytes As Byte() = mReadEntry(idEntry)
                Dim sigTxt As String = Text.Encoding.UTF8.GetString(mReadEntry(sigEntry))

                ' The raw id bytes are checked, and those same bytes are parsed below, so what
                ' gets deserialized is exactly what was signed.
                If Not _pack.f_authentic(idBytes, sigTxt) Then
                    s_log(E_Level.Errors, $"sig invalid untuk peek: {IO.Path.GetFileName(pkgPath)}")
                    Return Nothing
                End If

                ' f_parse may yield Nothing for bad JSON, and the caller handles that as a missing
                ' manifest.
                Return f_parse(Of C_Manifest)(Text.Encoding.UTF8.GetString(idBytes))
            End Using
        Catch ex As Exception
            s_log(E_Level.Warning, $"peekManifest gagal: {IO.Path.GetFileName(pkgPath)} - {ex.Message}")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Phase 1 reads the whole archive and checks signature, identity, support window, each file's
    ''' hash and Dest, writing files only into staging. The version folder is untouched until every
    ''' file passes. Phase 2 clears or renames an existing root, moves the staged files into place
    ''' and copies the manifest. Any exception ends as Success=False with its message in Reason.
    ''' </summary>
    Private Function mInstall(pkgPath As String, moduleId As String, runtime As String, version As String, supportEndUtc As Date?, _
    installRootOverride As String) As C_InstallResult
        Dim result As New C_InstallResult With {.Success = False, .Version = version, .ModuleId = moduleId, .Runtime = runtime}

        Try
            ' Install root: Modules/{mod}/{rt}/v{ver}_{utc} (default), where the host loads it,
            ' atau override (self-update LorlatoEngine → runners/LorlatoEngine.dll/@{ver}_{utc}).

            ' Staging buat extract + verify sebelum swap ke install root.
            Dim installRoot As String = If(f_empty(installRootOverride),
                mBuildInstallRoot(moduleId, runtime, version),
                mBuildOverrideStage(installRootOverride, version))
            ' installRoot, built just above, carries a second-resolution UTC stamp, so each
            ' install normally gets a new folder; the pre-cleanup below matters only when two
            ' installs land in the same second. The staging name depends only on moduleId and
            ' version, and a leftover from an earlier attempt is wiped before use.
            Dim stagingDir As String = IO.Path.Combine(f_appData(), "Store", "_tmp",
                $"{moduleId}_override_{version}")
            If IO.Directory.Exists(stagingDir) Then IO.Directory.Delete(stagingDir, True)
            IO.Directory.CreateDirectory(stagingDir)

            ' Phase 1: parse + verify manifest, validate metadata.
            Dim manifest As C_Manifest = Nothing
            ' Kept outside the Using so that, after the zip is closed, they can be copied byte for
            ' byte into installRoot, where the signature stays valid against them.
            Dim manifestIdBytes As Byte() = Nothing
            Dim manifestSigBytes As Byte() = Nothing
            Using zip As ZipArchive = ZipFile.OpenRead(pkgPath)
                Dim idEntry As ZipArchiveEntry = zip.GetEntry("_manifest.id")
                Dim sigEntry As ZipArchiveEntry = zip.GetEntry("_manifest.sig")

                If idEntry Is Nothing OrElse sigEntry Is Nothing Then
                    result.Reason = "_manifest.id or _manifest.sig not found."
                    Return result
                End If

                Dim idBytes As Byte() = mReadEntry(idEntry)
                Dim sigBytes As Byte() = mReadEntry(sigEntry)
                Dim sigText As String = Text.Encoding.UTF8.GetString(sigBytes)

                manifestIdBytes = idBytes
                manifestSigBytes = sigBytes

                ' Verify sig — reject pkg if tampered.
                If Not _pack.f_authentic(idBytes, sigText) Then
                    result.Reason = "Signature invalid."
                    s_log(E_Level.Errors, $"sig invalid saat install {moduleId}")
                    Return result
                End If

                manifest = f_parse(Of C_Manifest)(Text.Encoding.UTF8.GetString(idBytes))
                ' Files=Nothing is rejected, but an empty list passes: the loops do nothing and
                ' the install ends with only the manifest copies in installRoot.
                If manifest Is Nothing OrElse manifest.Files Is Nothing Then
                    result.Reason = "Manifest not valid or file list is empty."
                    Return result
                End If

                ' Validate ModuleId/Runtime/Version consistency sama pkg.
                If Not String.Equals(manifest.ModuleId, moduleId, StringComparison.OrdinalIgnoreCase) OrElse
                   Not String.Equals(manifest.Runtime, runtime, StringComparison.OrdinalIgnoreCase) OrElse
                   Not String.Equals(manifest.Version, version, StringComparison.OrdinalIgnoreCase) Then
                    ' Compared ignoring case; all three must match or nothing is staged.
                    result.Reason = "Manifest does not match manifest (moduleId/runtime/version)."
                    s_log(E_Level.Errors, $"metadata mismatch: got {manifest.ModuleId}/{manifest.Runtime}/{manifest.Version}")
                    Return result
                End If

                ' Reject pkg dengan BuiltAt lebih besar dari support_end_utc.
                If supportEndUtc.HasValue AndAlso Not f_empty(manifest.BuiltAt) Then
                    ' BuiltAt is parsed with the invariant culture, and a value without an offset
                    ' is taken as UTC. If supportEndUtc is absent, BuiltAt is empty, or parsing
                    ' fails, the window check is skipped and the install continues.
                    ' ToUniversalTime treats a supportEndUtc of Unspecified kind as local time.
                    ' For example, BuiltAt 10:00 UTC against a support end of 09:00 UTC on the
                    ' same day is rejected.
                    Dim pkgBuiltAt As DateTime
                    If DateTime.TryParse(manifest.BuiltAt, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.AdjustToUniversal Or Globalization.DateTimeStyles.AssumeUniversal, pkgBuiltAt) Then
                        If pkgBuiltAt > supportEndUtc.Value.ToUniversalTime() Then
                            result.Reason = "Package outside support window."
                            s_log(E_Level.Warning, $"install reject: pkg {moduleId}@{version} builtAt {pkgBuiltAt:o}" & $" > supportEndUtc {supportEndUtc.Value:o}")
                            Return result
                        End If
                    End If
                End If

                ' Validate setiap file entry: ada di zip dan sha cocok sebelum ditulis
                ' ke install root. (Phase 2 nanti.)
                For Each mf In manifest.Files
                    ' mf.Path is both the zip entry name and the relative file path under staging
                    ' and under the target folder.
                    Dim entry As ZipArchiveEntry = zip.GetEntry(mf.Path)
                    If entry Is Nothing Then
                        result.Reason = $"File not found in zip: {mf.Path}"
                        Return result
                    End If
                    ' Each entry is read fully into memory and hashed there, and the same bytes
                    ' are written to staging, so what is written is what was checked.
                    Dim fileBytes As Byte() = mReadEntry(entry)
                    If Not String.Equals(f_hash(fileBytes), mf.Sha256, StringComparison.OrdinalIgnoreCase) Then
                        result.Reason = $"SHA-256 mismatch for file : {mf.Path}"
                        s_log(E_Level.Errors, $"sha256 mismatch {moduleId} {mf.Path}")
                        Return result
                    End If

                    ' Defense path-traversal: file.dest dari manifest tidak boleh
                    ' mengandung "..", absolute, atau drive letter. Reject install total.
                    If Not f_empty(mf.Dest) AndAlso Not mValidDest(mf.Dest) Then
                        result.Reason = $"Path tidak valid: {mf.Dest}"
                        s_log(E_Level.Errors, $"path-traversal block: dest={mf.Dest} module={moduleId} file={mf.Path}")
                        Return result
                    End If

                    ' Tulis ke staging dir parallel struktur final.
                    Dim stagingPath As String
                    ' With Dest empty the file goes to staging\<Path>. With Dest set, "/" in Dest
                    ' becomes the platform separator and the file goes to
                    ' staging\normalize\<Dest>\<Path>. For example, Dest "lib/x" and Path "a.dll"
                    ' give staging\normalize\lib\x\a.dll.
                    If f_empty(mf.Dest) Then
                        ' Dest kosong = staging/<path>
                        stagingPath = IO.Path.Combine(stagingDir, mf.Path)
                    Else
                        Dim destPath As String = mf.Dest.Replace("/"c, IO.Path.DirectorySeparatorChar)
                        stagingPath = IO.Path.Combine(stagingDir, "normalize", destPath, mf.Path)
                    End If
                    f_folder(IO.Path.GetDirectoryName(stagingPath))
                    IO.File.WriteAllBytes(stagingPath, fileBytes)
                Next
            End Using

            ' Phase 2: install — pindah file per-file dari staging.
            ' File yang di-lock (IO Exception) di-rename ke .pending.<utc> biar
            ' runtime tetap bisa load file lama yang mungkin sedang dipakai app.

            ' Pre-cleanup: kalau installRoot udah ada (reinstall kondisi sama),
            ' hapus folder. Kalau gagal karena lock/ACL, folder di-rename ke
            ' .pending.<utc> dengan satu Directory.Move.
            If IO.Directory.Exists(installRoot) Then
                ' The Move keeps the same parent and appends .pending.<yyyyMMdd_HHmmss>, a name
                ' that mSweepDirs's "*.pending.*" pattern finds when it sweeps the Modules root or
                ' runners.
                Try
                    IO.Directory.Delete(installRoot, True)
                Catch ioEx As IO.IOException
                    ' High-Tier: rename dir ke pending biar wadah baru bebas.
                    Dim pendingDir$ = $"{installRoot}.pending.{mNowUtcTag()}"
                    Try
                        IO.Directory.Move(installRoot, pendingDir)
                        s_log(E_Level.Information, $"install{moduleId}/{version}: wadah lama di-lock → move ke {IO.Path.GetFileName(pendingDir)} (clean next startup)")
                    Catch mvEx As Exception
                        ' Returned before any file is moved, so the old folder and all Dest
                        ' targets are unchanged.
                        result.Reason = "The version directory cannot be moved."
                        s_log(E_Level.Warning, $"install {moduleId}: " & $"wadah lama di-lock, move juga gagal - {ioEx.Message} | {mvEx.Message}")
                        Return result
                    End Try
                Catch uaEx As UnauthorizedAccessException
                    ' Scenario sama untuk AppLocker/ACL block — folder .pending.*
                    ' dibersihkan saat startup berikutnya.
                    Dim pendingDir$ = $"{installRoot}.pending.{mNowUtcTag()}"
                    Try
                        IO.Directory.Move(installRoot, pendingDir)
                        s_log(E_Level.Information, $"install{moduleId}/{version}: wadah lama ACL-reject → move ke {IO.Path.GetFileName(pendingDir)}")
                    Catch mvEx As Exception
                        result.Reason = "Directory is ACL-frozen"
                        s_log(E_Level.Warning, $"install {moduleId}: " & $"wadah ACL-reject, move juga gagal - {uaEx.Message} | {mvEx.Message}")
                        Return result
                    End Try
                End Try
            End If
            ' Creates the now-absent root fresh, so it starts empty before files are moved in.
            f_folder(installRoot)

            Try
            ' Only Dest-less files land inside installRoot. A Dest file goes to
            ' appData\<Dest>\<Path>, so Dest "runners/x" with Path "a.dll" gives
            ' appData\runners\x\a.dll, outside the version folder.
            For Each mf In manifest.Files
                Dim installPath As String
                If f_empty(mf.Dest) Then
                    installPath = IO.Path.Combine(installRoot, mf.Path)
                Else
                    Dim dp As String = mf.Dest.Replace("/"c, IO.Path.DirectorySeparatorChar)
                    installPath = IO.Path.Combine(f_appData(), dp, mf.Path)
                End If

                f_folder(IO.Path.GetDirectoryName(installPath))

                ' Baca file content dari staging.
                Dim stagingPath As String
                ' Recomputed with the same rule as phase 1, so each Move finds exactly the file
                ' staged for that manifest entry.
                If f_empty(mf.Dest) Then
                    stagingPath = IO.Path.Combine(stagingDir, mf.Path)
                Else
                    Dim sp2 As String = mf.Dest.Replace("/"c, IO.Path.DirectorySeparatorChar)
                    stagingPath = IO.Path.Combine(stagingDir, "normalize", sp2, mf.Path)
                End If

                ' Kalau install target udah ada (overwrite kondisi sama), hapus dulu.
                ' Kalau di-lock (IO Exception = High-Tier; UnauthorizedAccess = ACL),
                ' rename ke .pending.<utc> biar runner masih bisa load file lama.
                If IO.File.Exists(installPath) Then
                    ' The order is delete, then rename to .pending.<tag>, then throw. A throw ends
                    ' the loop, the version folder is removed, and files moved earlier to Dest
                    ' targets stay there.
                    Try
                        IO.File.Delete(installPath)
                    Catch ioEx As IO.IOException
                        Dim pending As String = $"{installPath}.pending.{mNowUtcTag()}"
                        Try
                            ' Renamed within its own folder, so a process holding the old file
                            ' keeps using it while the new file takes the original name.
                            IO.File.Move(installPath, pending)
                            s_log(E_Level.Information, $"install: {IO.Path.GetFileName(installPath)} lock → move to {IO.Path.GetFileName(pending)} (clean next startup)")
                        Catch mvEx As Exception
                            ' The original lock error is kept as InnerException. The outer Catch
                            ' below rolls back installRoot and rethrows, and the final Catch
                            ' returns the message as Reason.
                            Throw New IO.IOException($"The file cannot be replaced or moved - {mvEx.Message}", ioEx)
                        End Try
                    Catch uaEx As UnauthorizedAccessException
                        Dim pending As String = $"{installPath}.pending.{mNowUtcTag()}"
                        Try
                            IO.File.Move(installPath, pending)
                            s_log(E_Level.Information, $"install: {IO.Path.GetFileName(installPath)} ACL reject → move to {IO.Path.GetFileName(pending)} (upgrade AppLocker/Defender policy untuk wadah ACL-frozen)")
                        Catch mvEx As Exception
                            Throw New IO.IOException($"The file cannot be moved by ACL - {mvEx.Message}", uaEx)
                        End Try
                    End Try
                End If

                ' Pindahin file dari staging ke final location.
                IO.File.Move(stagingPath, installPath)
            Next
            Catch
                Try
                    ' Only the version folder is removed. Delete errors are swallowed so that
                    ' Throw still rethrows the original exception with its stack.
                    IO.Directory.Delete(installRoot, True)
                Catch
                End Try
                Throw
            End Try

            ' Tulis manifest (id + sig) ke install root.
            Try
                ' Written even when every file went to a Dest target. A write failure only logs a
                ' warning, and the install still reports success.
                If manifestIdBytes IsNot Nothing AndAlso manifestSigBytes IsNot Nothing Then
                    Dim mIdPath As String = IO.Path.Combine(installRoot, "_manifest.id")
                    Dim mSigPath As String = IO.Path.Combine(installRoot, "_manifest.sig")
                    IO.File.WriteAllBytes(mIdPath, manifestIdBytes)
                    IO.File.WriteAllBytes(mSigPath, manifestSigBytes)
                End If
            Catch writeEx As Exception
                s_log(E_Level.Warning, $"install {moduleId} {version}: write manifest gagal - {writeEx.Message}")
            End Try

            ' Cleanup staging dir.
            Try
                ' Staging is removed only on this success path, with errors ignored.
                IO.Directory.Delete(stagingDir, True)
            Catch
            End Try

            ' DestDir is the version folder even when files were placed elsewhere through Dest.
            result.Success = True
            result.Reason = "Installed"
            result.DestDir = installRoot
            s_log(E_Level.Information, $"install ok: {moduleId} {version}/{runtime} → {installRoot}")
            Return result

        Catch ex As Exception
            result.Reason = ex.Message
            s_log(E_Level.Exception, $"install error: {ex.Message}")
            Return result
        End Try
    End Function

    ' Sweep leftover .pending.* dari install sebelumnya (folder di Store,
    ' folder + file di runners) yang di-lock oleh app yang sedang running
    ' saat upgrade/replace. Kegagalan silent (non-fatal), coba lagi next startup.
    Friend Shared Sub s_sweepPending()
        ' Each root is swept only if it exists. Folders matching *.pending.* are deleted in Store,
        ' in the Modules root and in runners, and such files are deleted only under runners. Only
        ' a failure outside the per-item handlers, such as in f_appData, is logged.
        Try
            Dim storeDir As String = IO.Path.Combine(f_appData(), "Store")
            If IO.Directory.Exists(storeDir) Then mSweepDirs(storeDir)
            If IO.Directory.Exists(f_modulesRoot()) Then mSweepDirs(f_modulesRoot())

            Dim modulesDir As String = IO.Path.Combine(f_appData(), "runners")
            If IO.Directory.Exists(modulesDir) Then
                mSweepDirs(modulesDir)
                mSweepFiles(modulesDir)
            End If
        Catch ex As Exception
            s_log(E_Level.Warning, $"sweep pending gagal: {ex.Message}")
        End Try
    End Sub

    Private Shared Sub mSweepDirs(folder As String)
        Try
            ' The list is collected up front. A pending folder nested in one already deleted then
            ' fails to delete because it is gone, and that error is swallowed like a lock.
            For Each dir As String In IO.Directory.GetDirectories(folder, "*.pending.*", IO.SearchOption.AllDirectories)
                Try
                    IO.Directory.Delete(dir, True)
                    s_log(E_Level.Information, $"sweep: {IO.Path.GetFileName(dir)}")
                Catch
                    ' Dir masih di-lock — coba lagi next startup.
                End Try
            Next
        Catch
        End Try
    End Sub

    Private Shared Sub mSweepFiles(folder As String)
        Try
            ' Same sweep for single files renamed in phase 2, with the list collected first and
            ' each delete tried separately.
            For Each file In IO.Directory.GetFiles(folder, "*.pending.*", IO.SearchOption.AllDirectories)
                Try
                    IO.File.Delete(file)
                    s_log(E_Level.Information, $"sweep: {IO.Path.GetFileName(file)}")
                Catch
                    ' File masih di-lock — coba lagi next startup.
                End Try
            Next
        Catch
        End Try
    End Sub

    Private Shared Function mNowUtcTag() As String
        ' The invariant culture keeps the digits ASCII so the sweep pattern always matches. The
        ' one-second resolution means two renames of the same path in one second would produce the
        ' same name.
        Return DateTime.UtcNow.ToString("yyyyMMdd_HHmmss", Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Saves to Store\_tmp\dl_&lt;module&gt;_&lt;version&gt;.zip, first deleting any file with that
    ''' name. Returns the path on success and Nothing on every failure, never throwing.
    ''' </summary>
    Private Shared Function mDownload(moduleId As String, version As String, url As String) As String
        Try
            Dim tmpDir As String = IO.Path.Combine(f_appData(), "Store", "_tmp")
            f_folder(tmpDir)
            Dim tmpPath As String = IO.Path.Combine(tmpDir, $"dl_{moduleId}_{version}.zip")
            If IO.File.Exists(tmpPath) Then IO.File.Delete(tmpPath)

            ' Retry sekali buat 5xx (CDN flakiness / origin transient). 4xx final
            ' (URL invalid, 404, dst) tidak di-retry karena kemungkinan besar
            ' pengulangan toh sama result-nya — hemat bandwidth. Cuma retriable
            ' error (5xx + network exception) yang di-retry.
            For attempt As Integer = 1 To 2
                ' At most two attempts. A 503 on attempt 1 is retried after 1.5 s, while a 404
                ' fails at once. Any failure on attempt 2 returns Nothing.
                Dim retryable As Boolean = False
                Dim statusCode As Integer = 0
                Dim retryReason As String = Nothing

                Try
                    ' A new handler and client are created for each attempt and disposed with it.
                    ' The call blocks through GetAwaiter().GetResult, and the 60-second timeout
                    ' surfaces as TaskCanceledException.
                    Using handler As New HttpClientHandler With {.AllowAutoRedirect = True},
                          client As New HttpClient(handler) With {.Timeout = TimeSpan.FromSeconds(60)},
                          resp As HttpResponseMessage = client.GetAsync(url).GetAwaiter().GetResult
                        statusCode = CInt(resp.StatusCode)
                        If resp.IsSuccessStatusCode Then
                            ' The whole body is buffered in memory before being written, so memory
                            ' use grows with package size.
                            Dim bytes As Byte() = resp.Content.ReadAsByteArrayAsync().GetAwaiter().GetResult
                            IO.File.WriteAllBytes(tmpPath, bytes)
                            Return tmpPath
                        Else
                            ' Retry hanya 5xx (5xx transient). 4xx = final.
                            retryable = statusCode >= 500 AndAlso statusCode <= 599
                        End If
                    End Using
                Catch ex As HttpRequestException
                    ' Network-level errors are always retryable, unlike 4xx responses.
                    retryable = True
                    retryReason = ex.Message
                Catch ex As TaskCanceledException
                    retryable = True
                    retryReason = "timeout"
                End Try

                ' Shows the exception text or "timeout" when one was caught; otherwise it shows
                ' the HTTP status, which stays 0 if no response arrived.
                Dim displayReason As String = If(retryReason, $"HTTP {statusCode}")
                If retryable AndAlso attempt = 1 Then
                    s_log(E_Level.Warning, $"download retry: {displayReason}")
                    Threading.Thread.Sleep(1500)
                    Continue For
                Else
                    s_log(E_Level.Warning, $"download final fail: {displayReason} (attempt {attempt}/2)")
                    Return Nothing
                End If
            Next

            Return Nothing
        Catch ex As Exception
            s_log(E_Level.Exception, $"download exception: {ex.Message}")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Copies the full entry into a byte array, and disposes both streams even when the copy
    ''' throws.
    ''' </summary>
    Private Shared Function mReadEntry(entry As ZipArchiveEntry) As Byte()
        Using s As IO.Stream = entry.Open(),
              ms As New IO.MemoryStream
            s.CopyTo(ms)
            Return ms.ToArray
        End Using
    End Function

    ''' <summary>
    ''' "lib/x" passes. "../x" fails on "..", "/x" or "\x" fails as rooted, and "C:x" fails on the
    ''' colon. Any name containing "..", such as "a..b", is also rejected. Callers reach this only
    ''' for non-empty Dest.
    ''' </summary>
    Private Shared Function mValidDest(dest As String) As Boolean
        If f_empty(dest) Then Return False
        If dest.Contains("..") Then Return False
        If IO.Path.IsPathRooted(dest) Then Return False
        ' Blok drive letter anywhere (":") — defense-in-depth
        ' kalau IsPathRooted miss edge case.
        If dest.Contains(":") Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Gives Modules\&lt;module&gt;\&lt;runtime&gt;\v&lt;version&gt;_&lt;yyyyMMdd_HHmmss&gt;, the
    ''' form that f_installedHighest lists and f_versionOfFolder parses.
    ''' </summary>
    Private Shared Function mBuildInstallRoot(moduleId As String, runtime As String, version As String) As String
        Dim ts As String = DateTime.UtcNow.ToString("yyyyMMdd_HHmmss")
        Return IO.Path.Combine(f_modulesRoot(),
                       moduleId, runtime, $"v{version}_{ts}")
    End Function

    ''' <summary>
    ''' Gives &lt;stageDir&gt;\@&lt;version&gt;_&lt;yyyyMMdd_HHmmss&gt;. These names start with "@",
    ''' so f_installedHighest never counts them.
    ''' </summary>
    Private Shared Function mBuildOverrideStage(stageDir As String, version As String) As String
        Dim ts As String = DateTime.UtcNow.ToString("yyyyMMdd_HHmmss")
        Return IO.Path.Combine(stageDir, $"@{version}_{ts}")
    End Function

    ' Baca folder installed untuk (moduleId, runtime), return versi tertinggi.
    ' Kalau folder gak ada/kosong, return String.Empty.
    Friend Shared Function f_installedHighest(moduleId As String, runtime As String) As String
        ' Returns empty for empty arguments, a missing folder, no usable "v*" folder, or any
        ' error. Ordering is left to f_below.
        Try
            If f_empty(moduleId) OrElse f_empty(runtime) Then Return String.Empty

            Dim modDir As String = IO.Path.Combine(f_modulesRoot(), moduleId, runtime)
            If Not IO.Directory.Exists(modDir) Then Return String.Empty

            Dim highest As String = String.Empty
            ' The "v*" pattern also matches folders renamed to "v<ver>_<tag>.pending.<tag>", and
            ' f_versionOfFolder maps them to the same version. Leftover pending folders therefore
            ' count here until they are swept.
            For Each vDir In IO.Directory.GetDirectories(modDir, "v*")
                Dim v As String = f_versionOfFolder(IO.Path.GetFileName(vDir))
                If f_empty(v) Then Continue For
                ' The first usable version seeds highest, and each later one replaces it only when
                ' f_below reports highest as lower.
                If f_empty(highest) OrElse f_below(highest, v) Then highest = v
            Next
            Return highest
        Catch ex As Exception
            s_log(E_Level.Warning, $"installedHighest error: {moduleId}/{runtime} - {ex.Message}")
            Return String.Empty
        End Try
    End Function

    ' Parse "v1.0.0_20260422_142031" → "1.0.0".
    Friend Shared Function f_versionOfFolder(folderName As String) As String
        ' The leading "v" is matched ignoring case. For example, "V2.1_x.pending.y" gives "2.1"
        ' and "v3" gives "3". "v_abc" keeps "_abc", because a separator at index 0 is not cut.
        If f_empty(folderName) OrElse Not folderName.StartsWith("v", StringComparison.OrdinalIgnoreCase) Then Return String.Empty
        Dim core As String = folderName.Substring(1)
        ' Potong di "_" pertama (timestamp dan suffix ".pending.*" ikut terbuang).
        Dim sepIdx As Integer = core.IndexOf("_"c)
        If sepIdx > 0 Then core = core.Substring(0, sepIdx)
        Return core
    End Function

End Class

''' <summary>
''' Carries the outcome of every install call. Reason holds text on both paths ("Installed" on
''' success), and DestDir is set only on success.
''' </summary>
Friend Class C_InstallResult

    Property Success As Boolean
    Property Reason As String
    Property Version As String
    Property DestDir As String
    Property ModuleId As String
    Property Runtime As String

End Class
