Imports System.IO
Imports System.Text
Imports System.Text.Json
Imports SolnoFen.Global

Friend Module SettingsStore

#Region "[Attribute]"

    '-- Serialiser non compresse pour conserver le format JSON lisible humainement
    Private ReadOnly dim_xd_JsonOptions1 As New JsonSerializerOptions With {.WriteIndented = True}

#End Region

#Region "[Method]"

    ''' <summary>
    '''     Retourner le chemin du fichier de configuration
    ''' </summary>
    ''' <returns>Le chemin absolu vers config.json</returns>
    Friend Function GetSettingsPath() As String

        ' Shares the ".lorlato" folder with the cache removed by ClearCacheDirectory but sits
        ' outside its "CacheSolnoFen" subfolder, so clearing the cache keeps these settings.
        Return Path.Combine(FileAndHashHelpers.GetAppDataRoot(), ".lorlato", "config.json")
    End Function

    ''' <summary>
    '''     Load user config
    ''' </summary>
    ''' <returns>The user config in an AppSettings, empty by default</returns>
    Friend Function LoadSettings() As AppSettings

        ' Never throws: a missing or blank file, a JSON "null", or any read or parse error all
        ' give default settings, and only errors are logged.
        Try
            Dim settingsPath As String = GetSettingsPath()

            If Not File.Exists(settingsPath) Then Return New AppSettings

            Dim jsonText As String = File.ReadAllText(settingsPath, Encoding.UTF8)

            If FileAndHashHelpers.IsBlank(jsonText) Then Return New AppSettings

            Return If(JsonSerializer.Deserialize(Of AppSettings)(jsonText), New AppSettings)

        Catch ex As Exception
            FileAndHashHelpers.WriteLogEntry(E_Level.M_SetError, String.Format("Erreur lors du chargement de la configuration : {0}", ex.Message))

            Return New AppSettings
        End Try

    End Function

    ''' <summary>
    '''     Save user config on the disk
    ''' </summary>
    ''' <param name="_DIM_XD_Config">The data to save</param>
    Friend Sub SaveSettings(ByVal _DIM_XD_Config As AppSettings)

        Try
            ' Nothing writes no file and logs nothing.
            If _DIM_XD_Config Is Nothing Then Return

            Dim settingsPath As String = GetSettingsPath()

            ' The folder must exist first because WriteAllText does not create it.
            FileAndHashHelpers.EnsureDirectoryExists(Path.GetDirectoryName(settingsPath))

            ' Language values overwrite the caller's object only when non-empty, so an empty code
            ' keeps the loaded value; any failure here is ignored so the save still goes ahead.
            Try
                Dim languageCode As String = SolnoFen.Common.M_GlobalLanguage.f_get()
                If Not String.IsNullOrEmpty(languageCode) Then
                    _DIM_XD_Config.M_Language = languageCode
                End If

                Dim lastUsedLanguage As String = SolnoFen.Common.M_GlobalLanguage.f_getLastUsed()
                If Not String.IsNullOrEmpty(lastUsedLanguage) Then
                    _DIM_XD_Config.M_LastUsedLanguage = lastUsedLanguage
                End If
            Catch ex As Exception
            End Try

            File.WriteAllText(settingsPath, JsonSerializer.Serialize(_DIM_XD_Config, dim_xd_JsonOptions1), Encoding.UTF8)

        Catch ex As Exception
            FileAndHashHelpers.WriteLogEntry(E_Level.M_SetError, String.Format("Erreur lors de l'enregistrement de la configuration : {0}", ex.Message))
        End Try
    End Sub

    ''' <summary>
    '''     Delete the cache folder from disk
    ''' </summary>
    Friend Sub ClearCacheDirectory()
        Try
            Dim cacheFolder As String = Path.Combine(FileAndHashHelpers.GetAppDataRoot(), ".lorlato", "CacheSolnoFen")

            ' A missing folder is a silent no-op; otherwise the whole tree is deleted.
            If Directory.Exists(cacheFolder) Then
                Directory.Delete(cacheFolder, True)
                FileAndHashHelpers.WriteLogEntry(E_Level.M_EventSuccess, "Dossier cache supprimé")
            End If
        Catch ex As Exception
            FileAndHashHelpers.WriteLogEntry(E_Level.M_UnpredictedError, String.Format("Erreur lors de la suppression du dossier CacheaxionVault_: {0}", ex.Message))
        End Try
    End Sub

#End Region

End Module
