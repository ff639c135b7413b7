Option Strict Off
Option Explicit On

Imports System.Collections.Concurrent
Imports System.IO
Imports System.Reflection
Imports System.Runtime.CompilerServices

Namespace Host

    '-----------------------------------------------------------------------
    '  C_Shim: Inventor automation entry point.
    '
    '  The Shim ships minimally in SolnoFen.Spark.Shim.dll. The working DLL
    '  lives in a versioned subfolder below the host root.
    '
    '  Activate resolves the implementation (ApplicationAddInServer) from the
    '  newest version folder, checks it via C_Trust and forwards Activate,
    '  Deactivate, ExecuteCommand and Automation to it.
    '-----------------------------------------------------------------------
    <Global.System.Runtime.InteropServices.ComVisibleAttribute(True)> _
    <Global.System.Runtime.InteropServices.GuidAttribute("8A3F6D2E-4C1B-4A7E-9D5F-1B2E3C4D5F61")> _
    <Global.System.Runtime.InteropServices.ClassInterfaceAttribute(Global.System.Runtime.InteropServices.ClassInterfaceType.None)> _
    <Global.System.Runtime.InteropServices.ProgId("SolnoFen.Spark")> _
    Public NotInheritable Class C_Shim
        Implements Inventor.ApplicationAddInServer ' Pflichtbestandteil

        Private o_server As Inventor.ApplicationAddInServer ' Die Implementierung; nach Deactivate Nothing.
        Private Shared k_assemblyPathIndex As Dictionary(Of String, String)
        Private Shared k_folderCache As Dictionary(Of String, String)
        Private Shared k_resolverRegistered As Boolean = False
        Private Shared ReadOnly k_assemblyIndexLock As New Object
        Private Shared ReadOnly k_folderCacheLock As New Object

        Public Sub Activate(site As Inventor.ApplicationAddInSite, firstTime As Boolean) Implements Inventor.ApplicationAddInServer.Activate

            Try

                f_ensureAssemblyResolver()

                ' Die Implementierung anlegen.
                o_server = f_createInventorServer()
                If o_server IsNot Nothing Then
                    o_server.Activate(site, firstTime)
                End If

            Catch
            End Try

        End Sub

        Private Shared Sub f_ensureAssemblyResolver()

            If k_resolverRegistered Then Return

            Try
                AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf f_handleAssemblyResolve
                k_resolverRegistered = True
            Catch
            End Try

        End Sub

        Private Shared Function f_handleAssemblyResolve(ByVal sender As Object, ByVal args As ResolveEventArgs) As Assembly

            Dim requestedName As String

            Try

                requestedName = New AssemblyName(args.Name).Name
                If String.IsNullOrEmpty(requestedName) Then
                    Return Nothing
                End If

                If String.Equals(requestedName, "SolnoFen.Global", StringComparison.OrdinalIgnoreCase) Then

                    ' Bootstrap path: el host Shim debe resolver Global desde el AppDomain actual
                    ' y no intentar cargar SolnoFen.Global desde el root de versiones.
                    Dim loadedAssemblies As Assembly() = AppDomain.CurrentDomain.GetAssemblies()

                    For Each loadedAssembly As Assembly In loadedAssemblies
                        If String.Equals(loadedAssembly.GetName().Name, "SolnoFen.Global", StringComparison.OrdinalIgnoreCase) Then
                            Return loadedAssembly
                        End If
                    Next

                    Return Nothing
                End If

                Dim executingAssemblyPath As String
                Dim executingAssemblyFolder As String
                Dim hostRootFolder As String
                Dim versionRootFolder As String

                executingAssemblyPath = Assembly.GetExecutingAssembly().Location
                If String.IsNullOrEmpty(executingAssemblyPath) Then Return Nothing

                executingAssemblyFolder = Path.GetDirectoryName(executingAssemblyPath)
                If String.IsNullOrEmpty(executingAssemblyFolder) Then Return Nothing

                hostRootFolder = f_findBinaryHostRoot(executingAssemblyFolder)
                If Not Directory.Exists(hostRootFolder) Then Return Nothing

                versionRootFolder = f_resolveInventorRuntimeIndexFolder(hostRootFolder)
                If Not Directory.Exists(versionRootFolder) Then Return Nothing

                Return f_resolveNamedAssemblyFromVersionsRoot(versionRootFolder, requestedName)

            Catch
                Return Nothing
            End Try

        End Function

        Private Shared Function f_resolveNamedAssemblyFromVersionsRoot(ByVal versionRootFolder As String, ByVal requestedName As String) As Assembly

            Dim assemblyPath As String = Nothing
            Dim hasKnownPath As Boolean = False

            Try

                ' Cache-Hit per Assembly path zunächst versuchen.
                SyncLock k_assemblyIndexLock
                    If k_assemblyPathIndex Is Nothing Then
                        k_assemblyPathIndex = f_buildAssemblyPathIndex(versionRootFolder)
                    End If

                    hasKnownPath = k_assemblyPathIndex.TryGetValue(requestedName, assemblyPath)
                End SyncLock
                If hasKnownPath AndAlso Not String.IsNullOrEmpty(assemblyPath) AndAlso File.Exists(assemblyPath) Then
                    Return Assembly.LoadFrom(assemblyPath)
                End If

                ' Falls Dateien seit Bootstrap-Start ausgetauscht oder ergänzt wurden:
                ' Index einmalig refreshen und erneut probieren.
                SyncLock k_assemblyIndexLock
                    k_assemblyPathIndex = f_buildAssemblyPathIndex(versionRootFolder)
                    hasKnownPath = k_assemblyPathIndex.TryGetValue(requestedName, assemblyPath)
                End SyncLock

                If hasKnownPath AndAlso Not String.IsNullOrEmpty(assemblyPath) AndAlso File.Exists(assemblyPath) Then
                    Return Assembly.LoadFrom(assemblyPath)
                End If

            Catch
            End Try

            Return Nothing

        End Function

        Private Shared Function f_resolveInventorRuntimeIndexFolder(ByVal rootFolder As String, ByVal subfolderName As String, ByVal hasValidSubfolder As Func(Of String, Boolean)) As String

            Dim normalizedRootFolder As String = rootFolder
            Dim normalizedSubfolderName As String = subfolderName

            Try

                ' MVP sanity: Missing input goes to deterministic fallback.
                If String.IsNullOrEmpty(normalizedRootFolder) OrElse String.IsNullOrEmpty(normalizedSubfolderName) Then
                    Return Path.Combine(If(normalizedRootFolder, String.Empty), If(normalizedSubfolderName, String.Empty))
                End If

                Dim cacheKey As String
                Dim candidateFolder As String

                ' Cache keeps resolving cheap after warm hits.
                cacheKey = normalizedRootFolder.ToLowerInvariant() & "||" & normalizedSubfolderName.ToLowerInvariant()

                SyncLock k_folderCacheLock
                    If k_folderCache Is Nothing Then
                        k_folderCache = New Dictionary(Of String, String)(StringComparer.Ordinal)
                    End If

                    Dim cachedFolder As String = Nothing
                    If k_folderCache.TryGetValue(cacheKey, cachedFolder) AndAlso Directory.Exists(cachedFolder) Then
                        Return cachedFolder
                    End If
                End SyncLock

                Dim resolvedFolder As String = Nothing

                ' Fast path: direct child folder with the expected name.
                candidateFolder = Path.Combine(rootFolder, normalizedSubfolderName)
                If Directory.Exists(candidateFolder) Then
                    If hasValidSubfolder Is Nothing OrElse hasValidSubfolder(candidateFolder) Then
                        resolvedFolder = candidateFolder
                    End If
                End If

                ' Scan mode: first subfolder that passes the test.
                If resolvedFolder Is Nothing AndAlso hasValidSubfolder IsNot Nothing AndAlso Directory.Exists(rootFolder) Then
                    For Each subFolder As String In Directory.GetDirectories(rootFolder)
                        If hasValidSubfolder(subFolder) Then
                            resolvedFolder = subFolder
                            Exit For
                        End If
                    Next
                End If

                If String.IsNullOrEmpty(resolvedFolder) Then
                    resolvedFolder = candidateFolder
                End If

                SyncLock k_folderCacheLock
                    k_folderCache(cacheKey) = resolvedFolder
                End SyncLock
                Return resolvedFolder

            Catch
                ' MVP-Comment: deterministic Return on error.
                Return Path.Combine(If(normalizedRootFolder, String.Empty), If(normalizedSubfolderName, String.Empty))
            End Try
        End Function

        Private Shared Function f_findBinaryHostRoot(ByVal assemblyFolder As String) As String

            Dim currentFolder As String = assemblyFolder

            Return f_resolveInventorRuntimeIndexFolder(currentFolder, "SolnoFen.Host",
                Function(candidateFolder As String)
                    Return Directory.Exists(Path.Combine(candidateFolder, "_Inventor Libraries")) OrElse Directory.Exists(Path.Combine(candidateFolder, "in_Inventor"))
                End Function)

        End Function

        Private Shared Function f_resolveInventorVersionContainerFolder(ByVal inventorRuntimeFolder As String) As String

            Return f_resolveInventorRuntimeIndexFolder(inventorRuntimeFolder, "_Inventor Libraries",
                Function(candidateFolder As String)
                    Try
                        Return Directory.GetDirectories(candidateFolder, "v*").Length > 0
                    Catch
                        Return False
                    End Try
                End Function)

        End Function

        Private Shared Function f_resolveInventorRuntimeIndexFolder(ByVal hostFolder As String) As String

            Return f_resolveInventorRuntimeIndexFolder(hostFolder, "in_Inventor",
                Function(candidateFolder As String)
                    Try
                        If Directory.GetDirectories(candidateFolder, "v*").Length > 0 Then
                            Return False
                        End If

                        For Each subFolder As String In Directory.GetDirectories(candidateFolder)
                            For Each leafFolder As String In Directory.GetDirectories(subFolder)
                                If Directory.GetFiles(leafFolder, "*.dll").Length > 0 Then
                                    Return True
                                End If
                            Next
                        Next
                    Catch
                    End Try

                    Return False
                End Function)

        End Function

        Private Shared Function f_buildAssemblyPathIndex(ByVal versionRootFolder As String) As Dictionary(Of String, String)

            Dim index As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

            Try

                If Not Directory.Exists(versionRootFolder) Then
                    Return index
                End If

                For Each filePath As String In Directory.EnumerateFiles(versionRootFolder, "*.dll", SearchOption.AllDirectories)

                    Dim currentAssemblyName As String = Nothing
                    Try
                        currentAssemblyName = AssemblyName.GetAssemblyName(filePath).Name
                    Catch
                        ' MVP-Comment: Non-assembly files during scan.
                    End Try
                    If String.IsNullOrEmpty(currentAssemblyName) Then
                        Continue For
                    End If

                    ' Keep first hit; avoids silent reload from deeper conflicting folders.
                    If index.ContainsKey(currentAssemblyName) Then
                        Continue For
                    End If

                    index(currentAssemblyName) = filePath
                Next

            Catch

            End Try

            Return index

        End Function

        Public Sub Deactivate() Implements Inventor.ApplicationAddInServer.Deactivate
            Try
                o_server?.Deactivate()
            Catch
            End Try
            o_server = Nothing
        End Sub
        '-------------------------
        Public Sub ExecuteCommand(ByVal commandID As Integer) Implements Inventor.ApplicationAddInServer.ExecuteCommand
            Try
                o_server?.ExecuteCommand(commandID)
            Catch
            End Try
        End Sub
        '-------------------------
        Public ReadOnly Property Automation As Object Implements Inventor.ApplicationAddInServer.Automation
            Get
                Try
                    Return If(o_server Is Nothing, Nothing, o_server.Automation)
                Catch
                    Return Nothing
                End Try
            End Get
        End Property

        Private Shared Function f_createInventorServer() As Inventor.ApplicationAddInServer

            Try
                Dim binFolder As String
                Dim hostRootFolder As String
                Dim versionRootFolder As String
                Dim versionFolder As String
                Dim versionedDllPath As String

                binFolder = Assembly.GetExecutingAssembly().Location
                If String.IsNullOrEmpty(binFolder) Then Return Nothing

                binFolder = Path.GetDirectoryName(binFolder)
                If String.IsNullOrEmpty(binFolder) Then Return Nothing

                hostRootFolder = f_findBinaryHostRoot(binFolder)
                If Not Directory.Exists(hostRootFolder) Then Return Nothing

                versionRootFolder = f_resolveInventorVersionContainerFolder(hostRootFolder)
                If Not Directory.Exists(versionRootFolder) Then Return Nothing

                versionFolder = f_selectVersionFolder(binFolder, versionRootFolder)
                If String.IsNullOrEmpty(versionFolder) Then Return Nothing

                versionFolder = Path.Combine(versionRootFolder, versionFolder)

                ' In-folder check
                versionedDllPath = Path.Combine(versionFolder, "SolnoFen.dll")
                If Not File.Exists(versionedDllPath) Then Return Nothing

                ' vT_Trust: Prüfung der Versions-DLL vor dem Laden.
                Dim detail As String = Nothing
                If Not SolnoFen.Global.C_Trust.f_mayLoad(versionFolder, versionedDllPath, detail) Then
                    Return Nothing
                End If

                Dim implType As Type = f_resolveInventorServerType(Assembly.LoadFrom(versionedDllPath), GetType(Inventor.ApplicationAddInServer))
                If implType Is Nothing Then Return Nothing

                Return CType(Activator.CreateInstance(implType), Inventor.ApplicationAddInServer)
            Catch
                Return Nothing
            End Try

        End Function

        Private Shared Function f_resolveInventorServerType(ByVal sourceAssembly As Assembly, ByVal serverType As Type) As Type

            Dim candidateType As Type
            Dim allowedTypes() As Type

            Try

                allowedTypes = Nothing
                Try
                    allowedTypes = sourceAssembly.GetTypes()
                Catch ex As ReflectionTypeLoadException
                    allowedTypes = ex.Types
                End Try

                If allowedTypes Is Nothing Then
                    Return Nothing
                End If

                Dim serverFullName As String = serverType.FullName

                For Each candidateType In allowedTypes

                    If candidateType Is Nothing Then Continue For
                    If candidateType.IsAbstract OrElse candidateType.IsInterface Then Continue For

                    For Each candidateInterface As Type In candidateType.GetInterfaces()
                        If String.Equals(candidateInterface.FullName, serverFullName, StringComparison.Ordinal) Then
                            Return candidateType
                        End If
                    Next
                Next

            Catch
            End Try

            Return Nothing

        End Function

        Private Shared Function f_selectVersionFolder(ByVal rootFolder As String, ByVal versionRootFolder As String) As String

            ' Auswahl des Versionsordners: zuerst die Branch-Datei, sonst die höchste Version.
            Try
                Dim branchResolverFile As String = Path.Combine(rootFolder, "_in_Inventor_branch.txt")
                If File.Exists(branchResolverFile) Then
                    Dim branchIndexRaw As String = File.ReadAllText(branchResolverFile).Trim()
                    If Not String.IsNullOrEmpty(branchIndexRaw) Then
                        If Directory.Exists(Path.Combine(versionRootFolder, branchIndexRaw)) Then
                            Return branchIndexRaw
                        End If
                    End If
                End If

            Catch
            End Try

            Try
                Dim x_Candidate As String
                Dim k_x_AvailableVersions As List(Of String)
                k_x_AvailableVersions = Directory.GetDirectories(versionRootFolder).
                                    Select(Function(i) Path.GetFileName(i)).
                                    Where(Function(i) i.StartsWith("v", StringComparison.OrdinalIgnoreCase)).
                                    Where(Function(i) Not File.Exists(Path.Combine(versionRootFolder, i, "e_Reference.txt"))).
                                    OrderByDescending(Function(i) f_parseVersionLabel(i)).
                                    ThenByDescending(Function(i) i, StringComparer.OrdinalIgnoreCase).
                                    ToList()
                If k_x_AvailableVersions.Count > 0 Then
                    x_Candidate = k_x_AvailableVersions(0)
                    Return x_Candidate
                End If
            Catch
            End Try

            Return Nothing

        End Function

        Private Shared Function f_parseVersionLabel(ByVal versionLabel As String) As Version
            ' Versionsnummer aus dem Ordnernamen (vN_..).
            Dim parsedVersion As Version
            Dim versionText As String
            Dim separatorIndex As Integer
            Const k_x_Prefix As String = "v"
            Const k_x_Separator As Char = "_"c
            Try
                If String.IsNullOrEmpty(versionLabel) Then
                    Return New Version(0, 0, 0)
                End If

                If Not versionLabel.StartsWith(k_x_Prefix, StringComparison.OrdinalIgnoreCase) Then
                    Return New Version(0, 0, 0)
                End If

                versionText = versionLabel.Substring(1)
                separatorIndex = versionText.IndexOf(k_x_Separator)
                Dim parsePart As String = If(separatorIndex > 0, versionText.Substring(0, separatorIndex), versionText)

                parsedVersion = Nothing
                If Version.TryParse(parsePart, parsedVersion) AndAlso Not parsedVersion Is Nothing Then
                    Return parsedVersion
                End If

                Dim majorOnly As Integer
                If Integer.TryParse(parsePart, majorOnly) AndAlso majorOnly >= 0 Then
                    Return New Version(majorOnly, 0, 0)
                End If
            Catch
            End Try

            Return New Version(0, 0, 0)

        End Function

    End Class

End Namespace
