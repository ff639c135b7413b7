Imports SolnoFen.Common

' The user settings kept in config.json (SettingsStore).
Friend Class AppSettings
    Public Property FilterText As String = String.Empty
    Public Property M_Language As String = String.Empty
    Public Property M_LastUsedLanguage As String = String.Empty
End Class

' The module's language: the global language file (M_GlobalLanguage) applied to the Localizer.
Friend Module AppSettings2

    Private ReadOnly _onLanguageChanged As Action(Of String) = Sub(culture) ApplySavedCulture()

    Friend Function GetSavedCulture() As String
        Return M_GlobalLanguage.f_get()
    End Function

    Friend Function GetDefaultCulture() As String
        Return M_GlobalLanguage.f_getLastUsed()
    End Function

    Friend Sub SaveCulture(culture As String)
        M_GlobalLanguage.s_set(culture)
        M_GlobalLanguage.s_setLastUsed(culture)
        ApplySavedCulture()
    End Sub

    Friend Sub ApplySavedCulture()
        Dim asm As Reflection.Assembly = GetType(AppSettings2).Assembly
        Localizer.s_init(asm.GetName().Name, asm, GetSavedCulture())
    End Sub

    Friend Sub Reload()
        ApplySavedCulture()
    End Sub

    ' Start-up: follow language changes made by other modules.
    Friend Sub ux()
        M_GlobalLanguage.s_subscribe(_onLanguageChanged)
    End Sub

    ' Start-up: apply the saved language.
    Friend Sub uv()
        ApplySavedCulture()
    End Sub

    ' Shut-down.
    Friend Sub uw()
        M_GlobalLanguage.s_unsubscribe(_onLanguageChanged)
    End Sub

End Module
