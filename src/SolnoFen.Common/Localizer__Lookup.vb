Imports System.Reflection

Partial Friend Module Localizer

    ' ---------------------------------------------------------------------------
    ' Oeffentliche API — Textauflosung
    ' ---------------------------------------------------------------------------
#Region "Lookup"

    ''' <summary>
    ''' Loest eine Lokalisierung.
    ''' </summary>
    ''' <param name="key">Schluessel im Format "Form_Main.txt_LogIn_User".</param>
    ''' <returns>Uebersetzter Text oder englischer Fallback.</returns>
    Friend Function Translate(moduleId As String, key As String, englishFallback As String) As String
        Try
            If String.IsNullOrEmpty(key) Then Return englishFallback

            SyncLock g_syncLock
                Dim map As Dictionary(Of String, String) = Nothing

                ' A null module id is looked up as "".
                If _moduleTexts.TryGetValue(If(moduleId, String.Empty), map) Then
                    Dim value As String = Nothing
                    ' An empty stored value counts as missing, so blank translations fall back to
                    ' the given English text.
                    If map.TryGetValue(key, value) AndAlso Not String.IsNullOrEmpty(value) Then
                        Return value
                    End If
                End If
            End SyncLock

        Catch

        End Try

        Return englishFallback
    End Function

    ''' <summary>
    ''' Loest eine Lokalisierung fuer das Modul der aufrufenden Assembly.
    ''' </summary>
    Friend Function Translate(key As String, englishFallback As String) As String
        ' The module comes from the assembly that called this overload. Calling it through another
        ' helper changes which module is used.
        Return Translate(GetModuleId(Assembly.GetCallingAssembly()), key, englishFallback)
    End Function

#End Region
End Module
