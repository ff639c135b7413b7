Imports System.Globalization
Imports System.Reflection
Imports System.Threading

Partial Friend Module Localizer

    ' ---------------------------------------------------------------------------
    ' Oeffentliche API — Cultureswitch
    ' ---------------------------------------------------------------------------
#Region "oeffentliche API"

    ''' <summary>
    ''' Initialisiert ein Modul und laedt dessen Texte.
    ''' </summary>
    ''' <param name="moduleId">Eindeutiger Modulname, z.B. "MyApp"</param>
    ''' <param name="moduleAsm">Assembly des Hosts (fuer Ressourcen-Zugriff)</param>
    ''' <param name="culture">Gewuenschte UI-Sprache; ohne Treffer gilt die aktuelle UI-Kultur bzw. Englisch</param>
    Friend Sub s_init(moduleId As String, moduleAsm As Assembly, culture As String)
        Try
            ' A missing id or assembly returns without registering, so a later s_setCulture for
            ' this id returns False.
            If String.IsNullOrWhiteSpace(moduleId) OrElse moduleAsm Is Nothing Then Return

            Dim key = NormalizeCulture(culture)

            ' Assembly, culture and texts are replaced together under the lock, so readers never
            ' see a new culture with an old map. File and resource reading happens inside the lock
            ' and blocks concurrent Translate calls.
            SyncLock g_syncLock
                _moduleAssemblies(moduleId) = moduleAsm
                _moduleCultures(moduleId) = key
                _moduleTexts(moduleId) = BuildDictionary(moduleId, moduleAsm, key)
            End SyncLock

            ' Leerer Schluessel: UI-Kultur bleibt unveraendert.
            Try
                If Not String.IsNullOrEmpty(key) Then
                    ' This affects only the calling thread's UI culture.
                    Thread.CurrentThread.CurrentUICulture = CultureInfo.GetCultureInfo(key)
                End If
            Catch
                ' Graceful degradation
            End Try

        Catch
            ' kein Throw im Resource-Pfad
        End Try
    End Sub

    ''' <summary>
    ''' Wechselt die aktive Sprache zur Laufzeit.
    ''' </summary>
    ''' <param name="moduleId">Eindeutiger Modulname, z.B. "MyApp"</param>
    ''' <param name="culture">Neue UI-Sprache.</param>
    ''' <returns>True wenn erfolgreich, False wenn Modul nicht initialisiert ist.</returns>
    Friend Function s_setCulture(moduleId As String, culture As String) As Boolean
        Try
            If String.IsNullOrWhiteSpace(moduleId) Then Return False

            ' moduleAsm unter dem gleichen Lock lesen, mit dem sie in s_init geschrieben wird.
            Dim moduleAsm As Assembly = Nothing
            SyncLock g_syncLock
                ' Only modules registered by s_init can switch; a missing id returns before any
                ' loading.
                If Not _moduleAssemblies.TryGetValue(moduleId, moduleAsm) OrElse moduleAsm Is Nothing Then
                    Return False
                End If
            End SyncLock

            ' This re-runs the full init outside the lock. It returns True even when no language
            ' matched and English was used.
            s_init(moduleId, moduleAsm, culture)
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Liefert die aktuell gebundene Sprache eines Moduls oder "".
    ''' </summary>
    Friend Function f_currentCulture(moduleId As String) As String
        Try
            If String.IsNullOrWhiteSpace(moduleId) Then Return String.Empty

            SyncLock g_syncLock
                Dim value As String = Nothing
                If _moduleCultures.TryGetValue(moduleId, value) AndAlso value IsNot Nothing Then
                    Return value
                End If
            End SyncLock
        Catch
        End Try
        Return String.Empty
    End Function
#End Region


End Module
