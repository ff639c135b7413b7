''' <summary>
''' Per-AddIn module language glue.
'''  - Reads the global language code from the central Lorlato.Language hub.
'''  - Falls back to Inventor's active culture, then last-used.
'''  - Hard-pins the resolved code onto the AddIn assembly so Localizer resolves strings for this module.
'''  - Subscribes to global language changes and re-applies + refreshes the ribbon.
''' </summary>
Friend NotInheritable Class C_ModuleLanguage

    Private ReadOnly m_ModuleId As String
    Private ReadOnly m_ModuleAsm As Reflection.Assembly

    Private m_OnLanguageChanged As Action(Of String)
    Private m_OnRefreshRibbon As Action

    Friend Sub New(moduleId As String, moduleAsm As Reflection.Assembly)
        m_ModuleId = moduleId
        m_ModuleAsm = moduleAsm
    End Sub

    ''' <summary>Caller wires this to the module's ribbon refresh routine.</summary>
    Friend Property RefreshRibbon As Action
        Get
            Return m_OnRefreshRibbon
        End Get
        Set(value As Action)
            m_OnRefreshRibbon = value
        End Set
    End Property

    ''' <summary>
    ''' The stored delegate guards against subscribing twice. It is also the same instance later
    ''' passed to s_unsubscribe.
    ''' </summary>
    Friend Sub s_subscribeGlobal()
        If m_OnLanguageChanged IsNot Nothing Then Return

        m_OnLanguageChanged = Sub(code As String)
                                  ' The code carried by the event is ignored, and the language
                                  ' is resolved again through the global, Inventor and
                                  ' last-used order.
                                  Try
                                      s_applyActiveLanguage()
                                  Catch
                                  End Try
                                  ' An exception from the ribbon refresh is swallowed so it
                                  ' does not escape the change handler.
                                  Try
                                      ' RefreshRibbon is read at event-fire time so callers can
                                      ' wire the delegate after Attach and still receive notifications.
                                      RefreshRibbon?.Invoke()
                                  Catch
                                  End Try
                              End Sub
        M_GlobalLanguage.s_subscribe(m_OnLanguageChanged)

    End Sub

    Friend Sub s_unsubscribeGlobal()
        If m_OnLanguageChanged Is Nothing Then Return

        M_GlobalLanguage.s_unsubscribe(m_OnLanguageChanged)
        ' Cleared so that s_subscribeGlobal can subscribe again after a detach.
        m_OnLanguageChanged = Nothing

    End Sub

    ' Resolves the active language code for this module. Check global, then Inventor default,
    ' then last-used.
    Friend Function f_resolveActiveLanguage() As String

        ' Any exception stops the chain and yields an empty code, so the later fallbacks are
        ' not tried.
        Try

            Dim globalCode As String = M_GlobalLanguage.f_get()
            If Not String.IsNullOrEmpty(globalCode) Then Return globalCode

            Dim inventorCode As String = QuaneRia.GuiFactory.f_AI_Inventor_NormalizedCultureCode()
            If Not String.IsNullOrEmpty(inventorCode) Then Return inventorCode

            Dim lastUsedCode As String = M_GlobalLanguage.f_getLastUsed()
            If Not String.IsNullOrEmpty(lastUsedCode) Then Return lastUsedCode

        Catch
        End Try

        Return String.Empty
    End Function

    Friend Sub s_applyActiveLanguage()

        Try

            Dim resolved As String = f_resolveActiveLanguage()

            ' Hard pin: apply the resolved code to this module assembly, even when resolved is empty.
            Localizer.s_init(m_ModuleId, m_ModuleAsm, resolved)

            ' Remember the resolved code as last-used.
            If Not String.IsNullOrEmpty(resolved) Then
                ' Empty results are skipped so an unresolved language does not overwrite the
                ' stored last-used code.
                M_GlobalLanguage.s_setLastUsed(resolved)
            End If


        Catch
            Throw
        End Try

    End Sub


    Friend Sub s_attachAndSubscribe(refreshRibbonAction As Action, logCallback As Action(Of String))

        Try
            s_applyActiveLanguage()
        Catch ex As Exception
            If logCallback IsNot Nothing Then
                logCallback.Invoke($"Error During Setting Up Language Objects: {ex.Message}")
            End If
        End Try

        Try
            s_subscribeGlobal()
        Catch ex As Exception
            If logCallback IsNot Nothing Then
                logCallback.Invoke($"Error Trying To Subscribe to Language Event: {ex.Message}")
            End If
        End Try

        ' Assigned after the initial apply, so attaching does not refresh the ribbon. Only
        ' later language changes invoke it.
        RefreshRibbon = refreshRibbonAction

    End Sub

    Friend Sub s_detachAndUnsubscribe()
        Try
            s_unsubscribeGlobal()
        Catch
        End Try

        ' Cleared after unsubscribing. A change event arriving in between either finds the
        ' delegate or skips it through the null check.
        RefreshRibbon = Nothing
    End Sub

End Class
