Imports System.Drawing
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports stdole

Friend Module M_ModuleHelpers

    ''' <summary>
    ''' Retry-Wrapper für Inventor.ButtonDefinition.Add.
    ''' Fängt COMException mit dem Type-Mismatch-HRESULT ab und versucht es bis zu 5 Mal.
    ''' Vor jedem Retry werden onRetry aufgerufen und die Inventor-Oberfläche gepumpt.
    ''' Andere Fehler und Erfolg gehen unverändert durch.
    ''' </summary>
    Friend Function f_addButtonResilient(create As System.Func(Of Inventor.ButtonDefinition), Optional onRetry As Action(Of Integer, Integer) = Nothing) As Inventor.ButtonDefinition
        ' At most five attempts in total: the When filter only matches while k_retry is below 5,
        ' so the fifth mismatch and any other exception reach the caller.
        Dim k_retry As Integer = 0
Retry:
        k_retry += 1
        Try
            Return create()
        Catch ex As COMException When String.Equals(ex.HResult.ToString(StringLookup.GetString(-703980786)), StringLookup.GetString(-703980795), StringComparison.OrdinalIgnoreCase) AndAlso
                                      k_retry < 5
            ' Type-Mismatch am Inventor.ButtonDefinition.Add: Oberfläche pumpen und erneut versuchen.
            Try : onRetry?.Invoke(k_retry, 5) : Catch : End Try
            Try : GuiFactory.S_App_UserInterfaceManager_DoEvents_Loop(6, 20) : Catch : End Try
            Try : System.Windows.Forms.Application.DoEvents() : Catch : End Try
            GoTo Retry
        End Try
    End Function

#Region "Icon-Helper"

    ''' <summary>
    ''' Entries are never removed, and the same Bitmap instance goes to every caller for that name,
    ''' so callers must not dispose the bmp they get back.
    ''' </summary>
    Private ReadOnly mDct_icons As Dictionary(Of String, Tuple(Of Bitmap, IPictureDisp)) =
    New Dictionary(Of String, Tuple(Of Bitmap, IPictureDisp))(StringComparer.Ordinal)

    Private ReadOnly mLock_icons As New Object()

    ''' <summary>
    ''' Lädt ein eingebettetes Icon aus den Ressourcen des aufrufenden Assemblys
    ''' (oder dieses Assemblys) und liefert es als IPictureDisp.
    ''' </summary>
    ''' <param name="bareName">Icon-Namensbasis ohne Pfad oder Erweiterung.</param>
    ''' <returns>Das geladene IPictureDisp oder Nothing, wenn das Icon nicht eingebettet ist.</returns>
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining)>
    Friend Function f_loadIcon(bareName As String, Optional ext As String = ".bmp") As IPictureDisp
        ' NoInlining on both overloads keeps GetCallingAssembly pointing at the add-in that
        ' called, not at this module.
        Dim dummy As Bitmap = Nothing
        Return f_loadIcon_core(Assembly.GetCallingAssembly(), bareName, dummy, ext)
    End Function

    ''' <summary>
    ''' Wie f_loadIcon, liefert zusätzlich die Quell-Bitmap über bmp.
    ''' </summary>
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining)>
    Friend Function f_loadIcon(bareName As String, ByRef bmp As Bitmap, Optional ext As String = ".bmp") As IPictureDisp
        Return f_loadIcon_core(Assembly.GetCallingAssembly(), bareName, bmp, ext)
    End Function

    ''' <summary>
    ''' Icon-Lader-Kern mit Cache. Sucht zuerst im Owner-Assembly, dann in diesem Assembly.
    ''' </summary>
    Private Function f_loadIcon_core(ownerAssembly As Assembly,
                                     bareName As String,
                                     ByRef bmp As Bitmap,
                                     ext As String) As IPictureDisp
        bmp = Nothing

        Try
            Dim AssemblyCommon As Assembly = GetType(M_PictureInterop).Assembly
            ' The cache key always uses the owner's name, even when the icon was found in this
            ' assembly. So each owner gets its own entry.
            Dim K_cmnName As String = If(ownerAssembly IsNot Nothing, ownerAssembly.GetName().Name, "SolnoFen.Common.fw")
            Dim K_resName As String = $"{K_cmnName}.Resources.{bareName}{ext}"

            SyncLock mLock_icons
                Dim cached As Tuple(Of Bitmap, IPictureDisp) = Nothing
                ' Only hits are cached. A name that is not embedded is searched again on every
                ' call.
                If mDct_icons.TryGetValue(K_resName, cached) AndAlso cached IsNot Nothing Then
                    ' Treffer im Cache.
                    bmp = cached.Item1
                    f_loadIcon_core = cached.Item2
                    Exit Function
                End If
            End SyncLock

            ' The lock is not held while loading. Two threads missing on the same name can both
            ' load it, and the later entry replaces the earlier one in the cache.
            Dim candidates As New List(Of Tuple(Of Assembly, String))
            If ownerAssembly IsNot Nothing AndAlso Not ReferenceEquals(ownerAssembly, AssemblyCommon) Then
                Dim ownerName As String = ownerAssembly.GetName().Name
                candidates.Add(Tuple.Create(ownerAssembly, $"{ownerName}.Resources.{bareName}{ext}"))
            End If
            ' This assembly is always searched last, so an owner resource with the same name takes
            ' precedence.
            candidates.Add(Tuple.Create(AssemblyCommon, $"SolnoFen.Common.fw.Resources.{bareName}{ext}"))

            For Each candidate As Tuple(Of Assembly, String) In candidates
                Using K_stream As Stream = candidate.Item1.GetManifestResourceStream(candidate.Item2)
                    If K_stream IsNot Nothing Then
                        Dim k_mem As New MemoryStream()
                        K_stream.CopyTo(k_mem)
                        k_mem.Position = 0
                        Dim loaded As New Bitmap(k_mem)
                        Dim pic As IPictureDisp = M_PictureInterop.f_bitmapToIPictureDisp(loaded)
                        bmp = loaded
                        SyncLock mLock_icons
                            mDct_icons(K_resName) = Tuple.Create(loaded, pic)
                        End SyncLock
                        f_loadIcon_core = pic
                        Exit Function
                    End If
                End Using
            Next

            Return Nothing

        Catch
            ' Any failure yields Nothing and bmp stays Nothing, as set above.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Hängt an den Versionsstring den UTC-Schreibzeitstempel (Ticks) des aufrufenden Assemblys an.
    ''' Ist das Assembly oder seine Datei nicht verfügbar, wird k_rev unverändert geliefert.
    ''' </summary>
    ''' <param name="k_rev">Versionsstring des Aufrufers.</param>
    Friend Function f_buildMark(k_rev As String) As String
        Try
            Dim asm = Assembly.GetCallingAssembly()
            If asm Is Nothing Then Return k_rev
            Dim Str_location As String = asm.Location
            If String.IsNullOrEmpty(Str_location) OrElse Not GuiFactory.f_File_exists(Str_location) Then
                Return k_rev
            End If
            ' Schreibzeitstempel in Ticks, ändert sich mit jedem Build.
            Dim modts = System.IO.File.GetLastWriteTimeUtc(Str_location).Ticks
            Return $"{k_rev} - {modts})"
        Catch
            Return k_rev
        End Try
    End Function

#End Region

#Region "Shield-Broker-Helpers"

    ''' <summary>
    ''' Registriert ein Icon-Paar für ein Steuerelement über den Broker-Slot.
    ''' Fehler werden verschluckt.
    ''' </summary>
    Friend Sub s_registerIcon(broker As SolnoFen.[Global].I_Broker,
                              moduleId As String,
                              controlInternalName As String,
                              smallIcon As Object,
                              largeIcon As Object,
                              alwaysLive As Boolean)
        Try
            ' TryCast gives Nothing when the slot is missing, the broker is Nothing or the
            ' delegate has another signature. In each case nothing is invoked.
            Dim registerIcon = TryCast(broker?.Resolve(StringLookup.GetString(-703967229)), Action(Of String, String, Object, Object, Boolean))
            registerIcon?.Invoke(moduleId, controlInternalName, smallIcon, largeIcon, alwaysLive)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Registriert das Standard-Icon-Paar über den Broker-Slot.
    ''' Fehler werden verschluckt.
    ''' </summary>
    Friend Sub s_registerLockedDefaults(broker As SolnoFen.[Global].I_Broker, smallIcon As Object, largeIcon As Object)
        Try
            Dim registerLocked = TryCast(broker?.Resolve(StringLookup.GetString(-703967193)), Action(Of Object, Object))
            registerLocked?.Invoke(smallIcon, largeIcon)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Ruft einen parameterlosen Broker-Slot auf, falls vorhanden. Fehler werden verschluckt.
    ''' </summary>
    Friend Sub s_invokeBroker(broker As SolnoFen.[Global].I_Broker, slotName As String)
        Try
            ' Only a parameterless Action matches. A slot holding a delegate of any other type is
            ' silently skipped.
            Dim invoke = TryCast(broker?.Resolve(slotName), Action)
            invoke?.Invoke()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Ruft den Broker-Slot für frischen Ribbon-Zugriff auf.
    ''' </summary>
    Friend Sub s_ensureFreshAccess(broker As SolnoFen.[Global].I_Broker)
        s_invokeBroker(broker, StringLookup.GetString(-703967036))
    End Sub

    ''' <summary>
    ''' Kopiert eine Legacy-Konfiguration samt Sicherungen in den aktuellen Modul-Konfigurationspfad.
    ''' Fehler werden verschluckt.
    ''' </summary>
    Friend Sub s_migrateLegacyConfig(moduleId As String, legacyLocation As String)
        Try
            If String.IsNullOrEmpty(moduleId) OrElse String.IsNullOrEmpty(legacyLocation) Then Exit Sub
            If Not IO.File.Exists(legacyLocation) Then Exit Sub

            Dim legacyDir As String = IO.Path.GetDirectoryName(legacyLocation)
            Dim legacyBase As String = IO.Path.GetFileNameWithoutExtension(legacyLocation)
            If String.IsNullOrEmpty(legacyDir) OrElse String.IsNullOrEmpty(legacyBase) Then Exit Sub

            Dim newPath As String = GuiFactory.f_Module_Config_Path(moduleId, False)
            If String.IsNullOrEmpty(newPath) Then Exit Sub
            Dim newDir As String = IO.Path.GetDirectoryName(newPath)
            If String.IsNullOrEmpty(newDir) Then Exit Sub
            If Not IO.Directory.Exists(newDir) Then IO.Directory.CreateDirectory(newDir)

            Dim k_newBase As String = IO.Path.GetFileNameWithoutExtension(IO.Path.GetFileName(newPath))
            ' One stamp is shared by every backup in this run, so all files displaced by one
            ' migration carry the same suffix.
            Dim ts As String = DateTime.UtcNow.ToString("yyyyMMddHHmmss")

            ' 1) Sicherungsdateien neben der Legacy-Konfiguration übernehmen.
            Dim bakFiles() As String
            Try
                bakFiles = IO.Directory.GetFiles(legacyDir, StringLookup.GetString(-703967088))
            Catch
                bakFiles = New String() {}
            End Try
            ' Backup files are copied before the live file, so newPath is written last.
            For Each k_file As String In bakFiles
                Try
                    Dim fileName As String = IO.Path.GetFileName(k_file)
                    Dim bakPrefix As String = legacyBase & "_"
                    ' The length test keeps at least one character of suffix and prevents a
                    ' negative Substring length.
                    If fileName.Length > bakPrefix.Length + 8 AndAlso
                       fileName.StartsWith(bakPrefix, StringComparison.OrdinalIgnoreCase) AndAlso
                       fileName.EndsWith(".json", StringComparison.OrdinalIgnoreCase) Then
                        ' The prefix and the last 8 characters are removed. For example, with
                        ' legacyBase "cfg", "cfg_A_bk.json" (13 chars) gives 13-4-8 = 1, so the
                        ' suffix is "A" and the target is "<newBase>_A.json".
                        Dim suffix As String = fileName.Substring(bakPrefix.Length, fileName.Length - bakPrefix.Length - 8)
                        Dim dstBak As String = IO.Path.Combine(newDir, $"{k_newBase}_{suffix}.json")
                        M_ModuleHelpers.s_migrateCopy(k_file, dstBak, ts)
                    End If
                Catch
                End Try
            Next

            ' 2) Live-Konfigurationsdatei: die erste vorhandene Variante wird übernommen.
            For Each candidate In New String() {IO.Path.Combine(legacyDir, legacyBase & ".json"),
                                                 IO.Path.Combine(legacyDir, legacyBase & ".xml"),
                                                 IO.Path.Combine(legacyDir, "settings.json")}
                If IO.File.Exists(candidate) Then
                    Try
                        ' The file is copied byte for byte, so an .xml source lands under newPath
                        ' unchanged.
                        M_ModuleHelpers.s_migrateCopy(candidate, newPath, ts)
                        Exit For
                    Catch
                    End Try
                End If
            Next
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Kopiert k_src nach dst. Eine vorhandene Zieldatei wird vorher mit Zeitstempel gesichert.
    ''' Fehler werden verschluckt.
    ''' </summary>
    Private Sub s_migrateCopy(k_src As String, dst As String, k_ts As String)
        Try
            If String.IsNullOrEmpty(k_src) OrElse String.IsNullOrEmpty(dst) Then Exit Sub
            If Not IO.File.Exists(k_src) Then Exit Sub
            If IO.File.Exists(dst) Then
                Try
                    ' With overwrite False, an existing backup with the same stamp (a rerun within
                    ' the same second) blocks this backup, but the copy below still overwrites
                    ' dst.
                    IO.File.Copy(dst, dst & ".migrated." & k_ts, False)
                Catch
                End Try
            End If
            IO.File.Copy(k_src, dst, True)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Ruft nacheinander zwei Broker-Slots auf, um die Ribbon-Oberfläche aufzufrischen.
    ''' </summary>
    Friend Sub s_nudgeOnce(broker As SolnoFen.[Global].I_Broker)
        ' The two slots are always invoked in this order. A failure in the first does not stop the
        ' second.
        s_invokeBroker(broker, StringLookup.GetString(-703966908))
        s_invokeBroker(broker, StringLookup.GetString(-703966872))
    End Sub

#End Region

End Module
