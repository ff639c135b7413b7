Imports SolnoFen.Common

' The user settings kept in config.json (SettingsStore).
Friend Class AppSettings
    Public Property FilterText As String = String.Empty
    Public Property M_Language As String = String.Empty
    Public Property M_LastUsedLanguage As String = String.Empty
End Class

' The module's language: the global language (M_GlobalLanguage) applied to this module's texts.
Friend Module AppSettings2

    Private ReadOnly m_Language As New C_ModuleLanguage(GetType(AppSettings2).Assembly.GetName().Name, GetType(AppSettings2).Assembly)

    Friend Function GetSavedCulture() As String
        Return M_GlobalLanguage.f_get()
    End Function

    Friend Function GetDefaultCulture() As String
        Return m_Language.f_resolveActiveLanguage()
    End Function

    Friend Sub SaveCulture(culture As String)
        M_GlobalLanguage.s_set(culture)
        ApplySavedCulture()
    End Sub

    Friend Sub ApplySavedCulture()
        m_Language.s_applyActiveLanguage()
    End Sub

    Friend Sub Reload()
        ApplySavedCulture()
    End Sub

    ' Start-up: follow the language changes made in other modules.
    Friend Sub SubscribeGlobal()
        m_Language.s_subscribeGlobal()
    End Sub

    ' Shut-down.
    Friend Sub UnsubscribeGlobal()
        m_Language.s_unsubscribeGlobal()
    End Sub

End Module
