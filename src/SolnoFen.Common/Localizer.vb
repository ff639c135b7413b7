Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms

Partial Friend Module Localizer

    ''' <summary>
    ''' Diagnose-Hook: der Host kann hier ein Logging-Delegate setzen, um
    ''' Modul-Init und Sprachwechsel zu protokollieren.
    ''' </summary>
    Friend g_logHook As Action(Of String)

    ''' <summary>
    ''' Any exception from the host delegate is swallowed, so a faulty hook never breaks loading or
    ''' drawing. A null hook does nothing.
    ''' </summary>
    Private Sub WriteLog(a As String)
        Try
            g_logHook?.Invoke(a)
        Catch
            ' Logging darf nie crashen
        End Try
    End Sub

    ' ---------------------------------------------------------------------------
    ' Interne Datenstrukturen
    ' ---------------------------------------------------------------------------

    ' moduleId -> flaches Schluesselverzeichnis (Dot-Notation), z.B.
    ' "Form_Main.btn_Save.Text" -> "Speichern"
    Private ReadOnly _moduleTexts As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)

    ' moduleId -> Host-Assembly (fuer Ressourcen-Zugriff beim Sprachwechsel)
    Private ReadOnly _moduleAssemblies As New Dictionary(Of String, Assembly)(StringComparer.OrdinalIgnoreCase)

    ' moduleId -> aktuell gebundene Culture (normalisiert)
    Private ReadOnly _moduleCultures As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' One lock guards the three module maps and both registration sets. Translate takes it too, so
    ''' every lookup waits while a module is being initialized.
    ''' </summary>
    Private ReadOnly g_syncLock As New Object()

    ' Bereits mit DrawItem-Handler versehene ComboBoxen — verhindert doppelte
    ' Registrierung, wenn s_localizeComboItems mehrfach auf derselben ComboBox aufgerufen wird
    Private ReadOnly _localizedComboBoxes As New HashSet(Of ComboBox)()

    ' Analoger Tracker fuer DataGridViewComboBoxColumn-CellFormatting
    Private ReadOnly _localizedDgvComboCols As New HashSet(Of DataGridViewComboBoxColumn)()

    ' Unterstuetzte Sprachen (Code, Anzeigename). Der erste Eintrag ist der Fallback.
    Private ReadOnly _cultures As (String, String)() = {
        ("en", "English"),
        (StringDecoder.GetString(-703974302), StringDecoder.GetString(-703974375)),
        (StringDecoder.GetString(-703974389), StringDecoder.GetString(-703974398)),
        (StringDecoder.GetString(-703974351), StringDecoder.GetString(-703974360)),
        (StringDecoder.GetString(-703974183), StringDecoder.GetString(-703974192)),
        (StringDecoder.GetString(-703974206), StringDecoder.GetString(-703974151)),
        (StringDecoder.GetString(-703974166), StringDecoder.GetString(-703974175)),
        (StringDecoder.GetString(-703974252), StringDecoder.GetString(-703974261)),
        (StringDecoder.GetString(-703974213), StringDecoder.GetString(-703974222)),
        (StringDecoder.GetString(-703974057), StringDecoder.GetString(-703974066)),
        (StringDecoder.GetString(-703974077), StringDecoder.GetString(-703974022))
    }

    ''' <summary>Liefert die unterstuetzten Sprachen in Tabellenreihenfolge.</summary>
    Friend Function f_supportedCultures() As IList(Of C_LocItem)
        ' Each call builds a new list, so callers may change it without touching the language
        ' table.
        Dim result = New List(Of C_LocItem)(_cultures.Length)
        For Each e In _cultures
            result.Add(New C_LocItem(e.Item1, e.Item2))
        Next
        Return result
    End Function

    ' ---------------------------------------------------------------------------
    ' Modul- und Sprachkennung
    ' ---------------------------------------------------------------------------

    ''' <summary>
    ''' Leitet die Modulkennung aus dem Assembly-Namen ab.
    ''' </summary>
    Private Function GetModuleId(asm As Assembly) As String
        Try
            If asm Is Nothing Then Return String.Empty
            Dim name = asm.GetName().Name
            If String.IsNullOrEmpty(name) Then Return String.Empty
            ' The cut of three characters assumes the suffix tested here is three characters long;
            ' change both together.
            If name.EndsWith(StringDecoder.GetString(-703973937), StringComparison.OrdinalIgnoreCase) Then
                name = name.Substring(0, name.Length - 3)
            End If
            Return name
        Catch
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Normalisiert einen Sprach-Kandidaten auf einen Eintrag der Sprachtabelle;
    ''' ohne Treffer wird die aktuelle UI-Kultur gepruefft, sonst "".
    ''' </summary>
    Private Function NormalizeCulture(culture As String) As String
        ' Search order is the argument, then the full UI culture name, then its two-letter
        ' language. A hit returns the table's own spelling, e.g. "EN" or a UI culture "en-US" both
        ' give "en".
        Try
            If Not String.IsNullOrWhiteSpace(culture) Then
                For Each e In _cultures
                    If e.Item1.Equals(culture, StringComparison.OrdinalIgnoreCase) Then Return e.Item1
                Next
            End If

            Dim ui = Thread.CurrentThread.CurrentUICulture
            If ui Is Nothing Then Return String.Empty

            For Each e In _cultures
                If e.Item1.Equals(ui.Name, StringComparison.OrdinalIgnoreCase) Then Return e.Item1
            Next

            For Each e In _cultures
                If e.Item1.Equals(ui.TwoLetterISOLanguageName, StringComparison.OrdinalIgnoreCase) Then Return e.Item1
            Next
        Catch
        End Try
        ' An empty result means nothing matched. BuildDictionary then uses English, and s_init
        ' leaves the thread culture unchanged.
        Return String.Empty
    End Function

    ' ---------------------------------------------------------------------------
    ' Core: Fallback-Kette aufbauen
    ' ---------------------------------------------------------------------------
    Private Function BuildDictionary(moduleId As String, moduleAsm As Assembly, culture As String) As Dictionary(Of String, String)

        Dim result As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Try
            ' invariant → "" → Englisch
            Dim effective = culture
            ' An empty culture loads only the English table.
            If String.IsNullOrEmpty(effective) Then effective = _cultures(0).Item1

            ' Englisch zuerst als Basis (spaetere Dateien ueberschreiben)
            If Not String.Equals(effective, _cultures(0).Item1, StringComparison.OrdinalIgnoreCase) Then
                LoadDictionary(moduleId, moduleAsm, _cultures(0).Item1, result)
            End If

            ' Normalisierte Sprache ueberschreibt Englisch
            LoadDictionary(moduleId, moduleAsm, effective, result)
        Catch
        End Try

        ' On failure this returns whatever was merged so far, possibly empty, but never Nothing.
        Return result
    End Function

    ''' <summary>
    ''' Laedt die Ressourcen-Datei ({moduleId}.Msg.{culture}.json) in eine
    ''' bereits initialisierte Zielmap. Vorhandene Keys werden von spaeteren
    ''' (spezifischeren) Dateien ueberschrieben.
    ''' </summary>
    Private Sub LoadDictionary(moduleId As String, moduleAsm As Assembly, culture As String, target As Dictionary(Of String, String))

        Try
            ' Manifest resource names are case-sensitive, e.g. module "MyApp" with culture "en"
            ' needs "MyApp.Msg.en.json".
            Dim rsceRele = moduleId & ".Msg." & culture & ".json"

            ' --- Embedded resource
            Using strm As Stream = moduleAsm.GetManifestResourceStream(rsceRele)

                If strm Is Nothing Then
                    WriteLog(String.Format("[Loc][Log_LoadDict] moduleId={0}: !!! Missing Resource-File '{2}' for culture ""{1}"" of module ""{0}""", moduleId, culture, rsceRele))
                Else
                    Dim count0 = target.Count
                    Dim success As Boolean
                    ' Embedded Resource enthaelt UTF-8-JSON als Stream; das Zusammenfuehren
                    ' in die flache Map uebernimmt f_AI_Json_Node_MergeFlatStringDict.
                    Using rdr = New StreamReader(strm)
                        success = MergeJson(rdr.ReadToEnd(), target, String.Format("[Loc][Merge] {0}/{1} (embedded stream) :  Important Warnings: ", moduleId, culture))
                    End Using
                    ' Keys that only overwrite existing English entries leave Count unchanged, so
                    ' a valid translation file can still produce this log.
                    If Not success OrElse target.Count = count0 Then
                        WriteLog(String.Format("[Loc][Log_LoadDict] moduleId={0}, culture={1}, success={2}: !!! no Keys loaded", moduleId, culture, success))
                    End If

                End If
            End Using
        Catch ex As Exception
            WriteLog(String.Format("[Loc][Log_LoadDict] moduleId={0}, culture={1}, ex: !!! ex.GetType().Name = {2}, ex.Message = {3}", moduleId, culture, ex.GetType().Name, ex.Message))
        End Try

        ' Resource-Datei im Dateisystem ueberschreibt gleiche Keys
        Try
            ' This runs in its own Try after the embedded file, so a user file applies even if the
            ' resource is missing or failed. For a non-English culture the merge order is embedded
            ' English, user English, embedded target, user target, and the last one wins.
            Dim rsceUsr = Path.Combine(GetUserOverrideFolder(moduleId), StringDecoder.GetString(-703972587), culture & ".json")
            If File.Exists(rsceUsr) Then
                ' UTF-8-JSON-Text von Disk: gleicher Weg wie der embedded Zweig.
                MergeJson(File.ReadAllText(rsceUsr), target, String.Format("[Loc][Merge] {0}/{1} (Datei) :  Important Warnings: ", moduleId, culture))
            End If
        Catch ex As Exception
            WriteLog(String.Format("[Loc][Log_LoadDict] moduleId={0}, culture={1}, ex: !!! ex.GetType().Name = {2}, ex.Message = {3}", moduleId, culture, ex.GetType().Name, ex.Message))
        End Try

    End Sub

    ''' <summary>
    ''' Fuehrt JSON-Text in die flache Zielmap zusammen.
    ''' </summary>
    ''' <param name="strJsonDocKernSeamFlatten">JSON-Text (Resource-Stream oder Datei)</param>
    Private Function MergeJson(strJsonDocKernSeamFlatten As String, stdicTarget As Dictionary(Of String, String), strWarnCnt As String) As Boolean
        ' Merge exceptions reported through the callback only go to the log. The caller gets the
        ' helper's result.
        Return QuaneRia.GuiFactory.f_AI_Json_Node_MergeFlatStringDict(strJsonDocKernSeamFlatten, stdicTarget,
                        Sub(ex) WriteLog(String.Format("{0} '" & "' ignoring collisions ({1}: {2}) ", strWarnCnt, ex.GetType().Name, ex.Message)))
    End Function

    ''' <summary>
    ''' Benutzerdefinierter Ordner fuer Uebersetzungs-Overrides eines Moduls.
    ''' </summary>
    Private Function GetUserOverrideFolder(moduleId As String) As String
        Try
            ' The override folder sits under the per-user roaming application data folder. Any
            ' failure returns "", which makes the override path relative.
            Dim appData = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
            Return Path.Combine(appData, "M‘Tree", "modules", "Loc", "Src", moduleId)
        Catch
            Return String.Empty
        End Try
    End Function

End Module
