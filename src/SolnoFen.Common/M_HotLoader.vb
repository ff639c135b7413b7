' Loads plug-in assemblies from a DLL path at run time and turns each into a running module
' recorded as a C_HotSession. Each load passes a broker-supplied admission check, then picks the
' first concrete class implementing I_Module, creates it, attaches it to the broker and launches
' it with a full-access grant. In debug mode the assembly comes from a shadow copy under the temp
' directory and goes into a collectible load context, so the original file stays writable and the
' code can later be unloaded. Otherwise it goes into the default context, with a dependency
' resolver registered once per directory. s_init must supply the broker first, since loading and
' access changes stop early without one; after f_unload, f_probeRelease waits for the shadow copy
' to be freed and deletes it.
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Runtime.Loader
Imports SolnoFen.Global

Friend Module M_HotLoader

    ''' <summary>
    ''' Set once by s_init and never replaced afterwards; every load and access change depends on it
    ''' being non-null.
    ''' </summary>
    Private m_broker As I_Broker

    Private ReadOnly m_sessions As New List(Of C_HotSession)()
    ''' <summary>
    ''' Guards every read and write of m_sessions, because loads and unloads can run on different
    ''' threads.
    ''' </summary>
    Private ReadOnly m_sessionsLock As New Object()

    ''' <summary>
    ''' Directories that already have a Resolving handler on the default context. Add returns False
    ''' for a repeat, so each directory gets exactly one handler, and the comparison ignores case.
    ''' The set itself is the lock object.
    ''' </summary>
    Private ReadOnly m_resolveDirs As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Simple assembly names that C_DebugLoadContext takes from the default context instead of
    ''' loading again from the plug-in folder. They are matched case-insensitively against the
    ''' requested name.
    ''' </summary>
    Private ReadOnly m_sharedAssemblyNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        StringDecoder.GetString(-509940901),
        StringDecoder.GetString(-509941039),
        StringDecoder.GetString(-509940891),
        StringDecoder.GetString(-509941617),
        StringDecoder.GetString(-509941585),
        StringDecoder.GetString(-509941598),
        StringDecoder.GetString(-509941555),
        StringDecoder.GetString(-509941551),
        StringDecoder.GetString(-509941519),
        StringDecoder.GetString(-509941738),
        StringDecoder.GetString(-509941728),
        StringDecoder.GetString(-509941711)
        }

    Friend Sub s_init(ByVal broker As I_Broker)

        ' The first non-null broker wins. A null argument or a later call with another broker is
        ' ignored.
        If m_broker Is Nothing AndAlso broker IsNot Nothing Then
            m_broker = broker
        End If

    End Sub

    Friend Sub s_setHotLoadAccess(ByVal moduleId As String, ByVal granted As Boolean)

        Try

            ' Silently does nothing without a broker or a module id. It also does nothing when the
            ' resolved entry is not an Action(Of String, Boolean), and any exception is swallowed.
            If m_broker Is Nothing OrElse String.IsNullOrEmpty(moduleId) Then
                Return
            End If

            Dim f = TryCast(m_broker.Resolve(StringDecoder.GetString(-509941665)), Action(Of String, Boolean))
            If f IsNot Nothing Then
                f.Invoke(moduleId, granted)
            End If

        Catch
        End Try

    End Sub

    Friend Function f_sessions() As List(Of C_HotSession)

        SyncLock m_sessionsLock
            ' Returns a copy made under the lock, so callers can iterate while other threads add
            ' or remove sessions. The C_HotSession objects themselves are still shared, not
            ' copied.
            Return m_sessions.ToList()
        End SyncLock

    End Function

    ''' <summary>
    ''' Returns the new session, or Nothing with reason describing the failure; reason is cleared
    ''' first, so empty means success. Each failure after the debug context is created tries to
    ''' unload that context before returning.
    ''' </summary>
    Friend Function f_load(ByVal dllPath As String, ByVal debugMode As Boolean, ByRef reason As String) As C_HotSession

        reason = String.Empty

        Try

            If String.IsNullOrEmpty(dllPath) OrElse Not File.Exists(dllPath) Then
                reason = StringDecoder.GetString(-509941663)
                Return Nothing
            End If

            If m_broker Is Nothing Then
                reason = StringDecoder.GetString(-509941353)
                Return Nothing
            End If

            '   Shield admission gate.
            Try

                ' The admission delegate receives the DLL's directory and full path and returns an
                ' error text, where empty means admitted. If the broker has no such delegate, the
                ' load is refused rather than allowed.
                Dim d As Func(Of String, String, String) = TryCast(m_broker.Resolve(StringDecoder.GetString(-509941432)), Func(Of String, String, String))
                If d Is Nothing Then
                    reason = StringDecoder.GetString(-509941420)
                    Return Nothing
                End If

                Dim e As String = d.Invoke(Path.GetDirectoryName(dllPath), dllPath)

                If Not String.IsNullOrEmpty(e) Then
                    reason = String.Format(StringDecoder.GetString(-509942251), e)
                    Return Nothing
                End If

            Catch ex As Exception

                ' An exception thrown by the admission check also refuses the load, with its
                ' message carried in reason.
                reason = String.Format(StringDecoder.GetString(-509942197), ex.Message)
                Return Nothing

            End Try

            '   Load assembly (debug = isolated context, release = main).
            Dim asm As Assembly = Nothing
            ' Stays Nothing in release mode, which makes every later ctx?.Unload() a no-op on that
            ' path.
            Dim ctx As AssemblyLoadContext = Nothing
            Dim shad As String = String.Empty

            If debugMode Then

                ' The name joins the file name with the current UTC time, so repeated debug loads
                ' of the same DLL get distinct contexts. The probe directory is the original DLL's
                ' folder, so dependencies resolve from beside the original, not from the shadow
                ' folder.
                ctx = New C_DebugLoadContext(String.Format(StringDecoder.GetString(-509942170), Path.GetFileNameWithoutExtension(dllPath), DateTime.UtcNow), Path.GetDirectoryName(dllPath))

                Try

                    ' If the shadow copy fails (empty result), the bytes are read into memory
                    ' instead. That also leaves no file handle on the original, but it means there
                    ' is no shadow folder to clean up later.
                    shad = f_shadowCopy(dllPath)

                    If Not String.IsNullOrEmpty(shad) Then
                        asm = ctx.LoadFromAssemblyPath(shad)
                    Else
                        Dim bytes As Byte() = File.ReadAllBytes(dllPath)
                        Using ms As New MemoryStream(bytes)
                            asm = ctx.LoadFromStream(ms)
                        End Using
                    End If

                Catch ex As Exception

                    ' Unloads the half-built context and removes any shadow folder, so a failed
                    ' load leaves nothing behind.
                    reason = String.Format(StringDecoder.GetString(-509941881), ex.Message)
                    Try
                        ctx.Unload()
                    Catch
                    End Try
                    Try
                        s_deleteShadow(shad)
                    Catch
                    End Try
                    Return Nothing

                End Try

            Else

                Try

                    ' Default-context fallback resolver: bagimlilik bulunamazsa dll'in dizininden yukler
                    Dim probeDir As String = Path.GetDirectoryName(dllPath)
                    SyncLock m_resolveDirs
                        If m_resolveDirs.Add(probeDir) Then
                            ' The lambda captures probeDir, so each handler searches only its own
                            ' directory. It fires only when the default context cannot find a
                            ' dependency itself, and no code removes it.
                            AddHandler AssemblyLoadContext.Default.Resolving, Function(loadCtx, name) f_resolveFromDirectory(loadCtx, name, probeDir)
                        End If
                    End SyncLock
                    ' Loads into the default context, which cannot be unloaded; a release session
                    ' therefore has no Context, and unloading it only retires the instance.
                    asm = Assembly.LoadFrom(dllPath)

                Catch ex As Exception

                    reason = String.Format(StringDecoder.GetString(-509941847), ex.Message)
                    Return Nothing

                End Try

            End If

            If asm Is Nothing Then
                reason = StringDecoder.GetString(-509941819)
                Try
                    ctx?.Unload()
                Catch
                End Try
                Return Nothing
            End If

            '   Locate implementation type.
            Dim moduleType As Type = Nothing

            Try

                ' The first match in GetTypes order wins, so if an assembly has several
                ' implementations only one is used.
                For Each t As Type In asm.GetTypes()
                    If t.IsClass AndAlso Not t.IsAbstract AndAlso GetType(I_Module).IsAssignableFrom(t) Then
                        moduleType = t
                        Exit For
                    End If
                Next

            Catch ex As Reflection.ReflectionTypeLoadException

                ' Teshis: gercek LoaderExceptions mesajini goster.
                Dim le = If(ex.LoaderExceptions IsNot Nothing AndAlso ex.LoaderExceptions.Length > 0, ex.LoaderExceptions(0)?.Message, ex.Message)
                ' The first loader exception usually names the dependency that failed to load,
                ' which says more than the outer message.
                reason = String.Format(StringDecoder.GetString(-509941790), le)
                Try
                    ctx?.Unload()
                Catch
                End Try
                Return Nothing

            Catch ex As Exception

                reason = String.Format(StringDecoder.GetString(-509941997), ex.Message)
                Try
                    ctx?.Unload()
                Catch
                End Try
                Return Nothing

            End Try

            If moduleType Is Nothing Then
                reason = String.Format(StringDecoder.GetString(-509941968), Path.GetFileName(dllPath))
                Try
                    ctx?.Unload()
                Catch
                End Try
                Return Nothing
            End If

            '   Instantiate + Attach + Launch.
            Dim inst As I_Module = Nothing

            Try

                ' Needs a public parameterless constructor; otherwise CreateInstance throws and
                ' the message is returned through reason.
                inst = TryCast(Activator.CreateInstance(moduleType), I_Module)

            Catch ex As Exception

                reason = String.Format(StringDecoder.GetString(-509941891), moduleType.FullName, ex.Message)
                Try
                    ctx?.Unload()
                Catch
                End Try
                Return Nothing

            End Try

            If inst Is Nothing Then
                reason = StringDecoder.GetString(-509942614)
                Try
                    ctx?.Unload()
                Catch
                End Try
                Return Nothing
            End If

            Try

                ' If Attach throws, Retire is still called so the instance can release what it
                ' took, and only then is the context unloaded.
                inst.Attach(m_broker)

            Catch ex As Exception

                reason = String.Format(StringDecoder.GetString(-509942725), ex.Message)
                Try
                    inst.Retire()
                Catch
                End Try
                Try
                    ctx?.Unload()
                Catch
                End Try
                Return Nothing

            End Try

            Try

                ' Every hot-loaded module gets E_Access.Full, a fixed plan label, a default trial
                ' and an empty rights list, whatever the module is.
                Dim a As New C_Access With {
                    .ModuleId = inst.ModuleId,
                    .State = E_Access.Full,
                        .Plan = New C_Plan With {.Label = StringDecoder.GetString(-509942717)},
                        .Trial = New C_Trial(),
                        .Rights = New C_Rights With {.Items = New List(Of String)()}
                        }

                inst.Launch(a)

            Catch ex As Exception

                reason = String.Format(StringDecoder.GetString(-509942699), ex.Message)
                Try
                    inst.Retire()
                Catch
                End Try
                Try
                    ctx?.Unload()
                Catch
                End Try
                Return Nothing

            End Try

            '   ClientGuid read (CMDMgr registration cleanup).
            Dim i As String = String.Empty

            Try

                ' Reads the assembly-level GuidAttribute and wraps its value between two fixed
                ' strings to form the client id. f_unload passes this id on to delete the add-in's
                ' command definitions. Any failure here leaves the id empty, and unload then skips
                ' that cleanup.
                Dim guidAttrs As Object() = asm.GetCustomAttributes(GetType(GuidAttribute), False)

                If guidAttrs IsNot Nothing AndAlso guidAttrs.Length > 0 Then

                    Dim ga As GuidAttribute = TryCast(guidAttrs(0), GuidAttribute)
                    If ga IsNot Nothing AndAlso Not String.IsNullOrEmpty(ga.Value) Then
                        i = StringDecoder.GetString(-509942659) & ga.Value & StringDecoder.GetString(-509942667)
                    End If

                End If

            Catch
            End Try

            ' ModuleName falls back to the assembly's simple name when ModuleId is Nothing. Mode
            ' holds one of two fixed labels chosen by debugMode.
            Dim sess As New C_HotSession With {
                .ModuleName = If(inst.ModuleId, asm.GetName().Name),
                .DllPath = dllPath,
                .Mode = If(debugMode, StringDecoder.GetString(-509942369), StringDecoder.GetString(-509942387)),
                .Instance = inst,
                .Context = ctx,
                .ClientId = i,
                .ShadowPath = shad
                }

            ' Only sessions that launched without error are recorded; every failure returned
            ' before this point.
            SyncLock m_sessionsLock
                m_sessions.Add(sess)
            End SyncLock

            Return sess

        Catch ex As Exception

            reason = String.Format(StringDecoder.GetString(-509942381), ex.Message)
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Steps run in this order: retire, delete command definitions, drop the instance, unload the
    ''' context, collect. shadowForProbe hands back the shadow path so the caller can pass it to
    ''' f_probeRelease. A failed context unload still returns True, with reason set.
    ''' </summary>
    Friend Function f_unload(ByVal sess As C_HotSession, ByRef reason As String, Optional ByRef shadowForProbe As String = Nothing) As Boolean

        reason = String.Empty
        shadowForProbe = Nothing

        If sess Is Nothing Then
            reason = StringDecoder.GetString(-509942341)
            Return False
        End If

        shadowForProbe = sess.ShadowPath

        Try

            Try
                sess.Instance?.Retire()
            Catch
            End Try

            If Not String.IsNullOrEmpty(sess.ClientId) Then
                Try
                    oGF.f_CMDMgr_ControlDefinitions_OfAddin_Delete(sess.ClientId, Nothing, Nothing, Nothing)
                Catch
                End Try
            End If

            ' Clearing the reference before Unload lets the collectible context actually be freed;
            ' a live instance would keep its types, and so the context, reachable.
            sess.Instance = Nothing

            If sess.Context IsNot Nothing Then

                Try

                    sess.Context.Unload()

                Catch ex As Exception

                    reason = String.Format(StringDecoder.GetString(-509942327), ex.Message)

                End Try

                sess.Context = Nothing

                ' Context unload only completes once nothing references it, so a collection plus
                ' waiting for finalizers gives it a chance to finish now.
                GC.Collect()
                GC.WaitForPendingFinalizers()

            End If

            SyncLock m_sessionsLock
                m_sessions.Remove(sess)
            End SyncLock

            Return True

        Catch ex As Exception

            reason = String.Format(StringDecoder.GetString(-509942291), ex.Message)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Splits budgetMs into 100 ms attempts, each of which collects and then tests the file: 1500
    ''' gives 15 attempts, and 50 gives 0, raised to 1 by Math.Max. An empty path, or any exception,
    ''' counts as released.
    ''' </summary>
    Friend Function f_probeRelease(ByVal shadowPath As String, Optional ByVal budgetMs As Integer = 1500) As Boolean

        Try

            If String.IsNullOrEmpty(shadowPath) Then
                Return True
            End If

            Dim n As Integer = Math.Max(1, budgetMs \ 100)

            For j As Integer = 1 To n
                GC.Collect()
                GC.WaitForPendingFinalizers()
                If f_isReleased(shadowPath) Then
                    ' Deletes the shadow folder as soon as the file can be opened exclusively, and
                    ' reports success.
                    s_deleteShadow(shadowPath)
                    Return True
                End If
                Threading.Thread.Sleep(100)
            Next

            ' The final check after the loop reports the state but does not delete; the next debug
            ' load's purge of the shadow root clears such leftovers.
            Return f_isReleased(shadowPath)

        Catch
            Return True
        End Try

    End Function

    ''' <summary>
    ''' Returns ModuleId, Description and Website, or three empty strings with reason set. The
    ''' assembly is loaded from bytes, so no file handle is held, and the loaded assembly is not
    ''' unloaded afterwards.
    ''' </summary>
    Friend Function f_readMetadata(ByVal dllPath As String, ByRef reason As String) As Tuple(Of String, String, String)

        reason = String.Empty

        Try

            If String.IsNullOrEmpty(dllPath) OrElse Not File.Exists(dllPath) Then
                reason = StringDecoder.GetString(-509941663)
                Return Tuple.Create(String.Empty, String.Empty, String.Empty)
            End If

            Dim b As Byte() = File.ReadAllBytes(dllPath)
            Dim asm As Assembly = Nothing

            Try

                asm = Assembly.Load(b)

            Catch ex As Exception

                reason = String.Format(StringDecoder.GetString(-509942285), ex.Message)
                Return Tuple.Create(String.Empty, String.Empty, String.Empty)

            End Try

            If asm Is Nothing Then
                reason = StringDecoder.GetString(-509942483)
                Return Tuple.Create(String.Empty, String.Empty, String.Empty)
            End If

            Dim f As Type = Nothing

            Try

                For Each t As Type In asm.GetTypes()
                    If t.IsClass AndAlso Not t.IsAbstract AndAlso GetType(I_Module).IsAssignableFrom(t) Then
                        f = t
                        Exit For
                    End If
                Next

            Catch ex As Reflection.ReflectionTypeLoadException

                ' When some types fail to load, the types that did load are still searched. This
                ' fallback checks only non-abstract and I_Module, not IsClass like the main loop.
                f = ex.Types.Where(Function(t) t IsNot Nothing).FirstOrDefault(Function(t) Not t.IsAbstract AndAlso GetType(I_Module).IsAssignableFrom(t))

            Catch ex As Exception

                reason = String.Format(StringDecoder.GetString(-509942457), ex.Message)
                Return Tuple.Create(String.Empty, String.Empty, String.Empty)

            End Try

            If f Is Nothing Then
                reason = StringDecoder.GetString(-509942427)
                Return Tuple.Create(String.Empty, String.Empty, String.Empty)
            End If

            Try

                ' Creates a throwaway instance only to read its properties, so its constructor
                ' runs, but it is never attached or launched.
                Dim p As I_Module = TryCast(Activator.CreateInstance(f), I_Module)

                If p Is Nothing Then
                    reason = StringDecoder.GetString(-509943139)
                    Return Tuple.Create(String.Empty, String.Empty, String.Empty)
                End If

                ' Properties that are Nothing become empty strings, so callers always get three
                ' non-null values.
                Return Tuple.Create(If(p.ModuleId, String.Empty), If(p.Description, String.Empty), If(p.Website, String.Empty))

            Catch ex As Exception

                reason = String.Format(StringDecoder.GetString(-509943093), ex.Message)
                Return Tuple.Create(String.Empty, String.Empty, String.Empty)

            End Try

        Catch ex As Exception

            reason = String.Format(StringDecoder.GetString(-509943071), ex.Message)
            Return Tuple.Create(String.Empty, String.Empty, String.Empty)

        End Try

    End Function

    ''' <summary>
    ''' Every outcome returns an array, empty on failure. A resource that does not exist also gives
    ''' an empty array but leaves reason empty, which is how callers can tell it apart from an
    ''' error.
    ''' </summary>
    Friend Function f_readEmbeddedResourceBytes(ByVal dllPath As String, ByVal resourceName As String, ByRef reason As String) As Byte()

        reason = String.Empty

        Try

            If String.IsNullOrEmpty(dllPath) OrElse Not File.Exists(dllPath) Then
                reason = StringDecoder.GetString(-509943295)
                Return New Byte() {}
            End If

            If String.IsNullOrEmpty(resourceName) Then
                reason = StringDecoder.GetString(-509943252)
                Return New Byte() {}
            End If

            Dim b As Byte() = File.ReadAllBytes(dllPath)
            Dim asm As Assembly = Nothing

            Try

                asm = Assembly.Load(b)

            Catch ex As Exception

                reason = String.Format(StringDecoder.GetString(-509942285), ex.Message)
                Return New Byte() {}

            End Try

            If asm Is Nothing Then
                reason = StringDecoder.GetString(-509942483)
                Return New Byte() {}
            End If

            Try

                ' The name must match the manifest resource name exactly, since
                ' GetManifestResourceStream compares case-sensitively.
                Using stream As Stream = asm.GetManifestResourceStream(resourceName)

                    If stream Is Nothing Then
                        Return New Byte() {}
                    End If

                    Using ms As New MemoryStream()
                        stream.CopyTo(ms)
                        Return ms.ToArray()
                    End Using

                End Using

            Catch ex As Exception

                reason = String.Format(StringDecoder.GetString(-509943248), ex.Message)
                Return New Byte() {}

            End Try

        Catch ex As Exception

            reason = String.Format(StringDecoder.GetString(-509943215), ex.Message)
            Return New Byte() {}

        End Try

    End Function

    Private Function f_shadowRoot() As String
        ' All shadow copies live under one fixed folder in the user's temp directory.
        Return Path.Combine(Path.GetTempPath(), StringDecoder.GetString(-509942908))
    End Function

    Private Function f_shadowCopy(ByVal sourcePath As String) As String

        Try

            Dim SHADOWROOT As String = f_shadowRoot()
            Directory.CreateDirectory(SHADOWROOT)

            ' Clears earlier copies first. Folders still locked by a loaded context fail to delete
            ' and are skipped, so active sessions keep their copies.
            s_purgeShadowRoot(SHADOWROOT)

            ' A subfolder named by UTC ticks keeps each copy's file name the same as the original
            ' while separating it from other copies. Any failure returns an empty string, which
            ' the caller treats as "load from memory".
            Dim dirCopy As String = Path.Combine(SHADOWROOT, DateTime.UtcNow.Ticks.ToString())
            Directory.CreateDirectory(dirCopy)

            Dim CopyFile As String = Path.Combine(dirCopy, Path.GetFileName(sourcePath))
            File.Copy(sourcePath, CopyFile, True)

            Return CopyFile

        Catch
            Return String.Empty
        End Try

    End Function

    Private Sub s_deleteShadow(ByVal shadowPath As String)

        Try

            If String.IsNullOrEmpty(shadowPath) Then
                Return
            End If

            ' Removes the whole tick-named folder, not just the file, since f_shadowCopy created
            ' that folder for this one copy.
            Dim dirCopy As String = Path.GetDirectoryName(shadowPath)

            If Not String.IsNullOrEmpty(dirCopy) AndAlso Directory.Exists(dirCopy) Then
                Directory.Delete(dirCopy, True)
            End If

        Catch
        End Try

    End Sub

    Private Sub s_purgeShadowRoot(ByVal rootPath As String)
        Try
            ' Each folder is deleted on its own, so one locked folder does not stop the rest from
            ' being removed.
            For Each dir As String In Directory.GetDirectories(rootPath)
                Try
                    Directory.Delete(dir, True)
                Catch
                End Try
            Next
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' The runtime keeps a file loaded from a path open. An exclusive write open succeeds only once
    ''' that handle is gone, and a missing file counts as released.
    ''' </summary>
    Private Function f_isReleased(ByVal filePath As String) As Boolean

        Try

            If String.IsNullOrEmpty(filePath) OrElse Not File.Exists(filePath) Then
                Return True
            End If

            Using FS As FileStream = File.Open(filePath, FileMode.Open, FileAccess.Write, FileShare.None)
            End Using

            Return True

        Catch
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Looks in the directory for the requested simple name joined with a fixed suffix. Returning
    ''' Nothing lets any other handler try, or lets the load fail as usual.
    ''' </summary>
    Private Function f_resolveFromDirectory(ByVal loadContext As AssemblyLoadContext, ByVal assemblyName As AssemblyName, ByVal directoryPath As String) As Assembly

        Try

            If String.IsNullOrEmpty(directoryPath) OrElse assemblyName Is Nothing Then
                Return Nothing
            End If

            Dim d As String = Path.Combine(directoryPath, assemblyName.Name & StringDecoder.GetString(-509940922))

            If File.Exists(d) Then
                Return loadContext.LoadFromAssemblyPath(d)
            End If

        Catch
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Collectible, so f_unload can unload every assembly loaded here once nothing references them.
    ''' </summary>
    Private NotInheritable Class C_DebugLoadContext
        Inherits AssemblyLoadContext

        Private ReadOnly m_probeDirectory As String

        Friend Sub New(ByVal contextName As String, ByVal probeDirectory As String)
            MyBase.New(contextName, isCollectible:=True)
            m_probeDirectory = probeDirectory
        End Sub

        ''' <summary>
        ''' Called for each dependency the plug-in needs inside this context. Listed shared names
        ''' are taken first from the default context's already loaded assemblies, then loaded by
        ''' name there. Everything else comes from the original DLL's folder, and Nothing hands the
        ''' request back to the runtime's default resolution.
        ''' </summary>
        Protected Overrides Function Load(ByVal assemblyName As AssemblyName) As Assembly

            Try

                ' Debug shadow-copy: shared assembly'leri disk'ten yeniden yukleme; paylasim CLR'e birakilir
                If assemblyName IsNot Nothing AndAlso m_sharedAssemblyNames.Contains(assemblyName.Name) Then

                    For Each a As Assembly In AssemblyLoadContext.[Default].Assemblies
                        If String.Equals(a.GetName().Name, assemblyName.Name, StringComparison.OrdinalIgnoreCase) Then
                            Return a
                        End If
                    Next

                    Try
                        Return AssemblyLoadContext.Default.LoadFromAssemblyName(assemblyName)
                    Catch
                    End Try

                End If

                ' Also reached for a shared name when neither default-context lookup found it, so
                ' it may then be loaded privately from the probe folder.
                Dim b As String = Path.Combine(m_probeDirectory, assemblyName.Name & StringDecoder.GetString(-509940922))

                If File.Exists(b) Then
                    Return LoadFromAssemblyPath(b)
                End If

            Catch
            End Try

            Return Nothing

        End Function
    End Class

End Module
