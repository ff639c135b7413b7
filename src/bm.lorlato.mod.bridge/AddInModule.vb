' Connects the Bridge Workshop module to the host through the I_Module contract. Attach stores the
' broker and the Inventor application and hooks UI events. Launch places the ribbon button and
' publishes an open-window action through the broker, and Retire takes the button back off each
' ribbon and drops the references. The command is defined once in bm_Button and placed on a tab
' and panel in every ribbon named in bm_Ribbons, and a ribbon reset rebuilds it. Both the button
' click and the published action end in ShowMainWindow. It reuses one shared MainForm, can hand
' off to a broker-provided desk action when offline, and checks the form's instance gate before
' creating a new form.
Imports System.Windows.Forms
Imports SolnoFen.Global
Imports SolnoFen.Shield
Imports SolnoFen.Engine

Imports Inventor
Imports Ribbon = Inventor.Ribbon

Partial Friend NotInheritable Class AddInModule
    Implements SolnoFen.Global.I_Module

    ''' <summary>
    ''' Set in Attach and cleared in Retire. It publishes the open command, resolves the offline
    ''' hooks and is passed into each new MainForm; while it is Nothing, ShowMainWindow stops before
    ''' creating anything.
    ''' </summary>
    Private Property m_Broker As SolnoFen.Global.I_Broker
    ''' <summary>
    ''' Stays Nothing when the broker has no INVENTOR_APP entry; in that case UI events are not
    ''' hooked and the form is shown without an owner window.
    ''' </summary>
    Private Property oApp As Inventor.Application
    Private Property m_Access As SolnoFen.Global.C_Access

    ''' <summary>
    ''' Assigning this WithEvents field wires UI_ResetRibbonInterface, and setting it to Nothing in
    ''' Retire unhooks it.
    ''' </summary>
    Private WithEvents oUIEvents As Inventor.UserInterfaceEvents

    ''' <summary>
    ''' Shared, so a single main window is kept across instances of this class; the form's close
    ''' handler resets it to Nothing.
    ''' </summary>
    Private Shared frm As MainForm
    ''' <summary>
    ''' Command definition behind every placed button, with its OnExecute handled by
    ''' bm_Button_BridgeWorkshop_Click; Nothing means it must be defined again before buttons are
    ''' placed.
    ''' </summary>
    Private WithEvents bm_Button As Inventor.ButtonDefinition
    ' The ribbons that carry the Bridge Workshop button.
    Private Shared ReadOnly bm_Ribbons As String() = {"ZeroDoc", "Part", "Assembly", "Drawing"}

    Friend ReadOnly Property ModuleId As String Implements SolnoFen.Global.I_Module.ModuleId
        Get
            Return "bm.lorlato.mod.bridge"
        End Get
    End Property
    Friend ReadOnly Property ModuleRev As String Implements SolnoFen.Global.I_Module.ModuleRev
        Get
            Return "27.0.7.0"
        End Get
    End Property
    ''' <summary>
    ''' Minimum host engine revision this module declares it needs.
    ''' </summary>
    Friend ReadOnly Property NeedsHostRev As String Implements SolnoFen.Global.I_Module.NeedsHostRev
        Get
            Return "1.1.0" ' Engine rev
        End Get
    End Property

    Friend ReadOnly Property Description As String Implements SolnoFen.Global.I_Module.Description
        Get
            Return "Bridge Workshop – lorlato core cockpit module"
        End Get
    End Property
    Friend ReadOnly Property Website As String Implements SolnoFen.Global.I_Module.Website
        Get
            Return "https://vendor.example/product"
        End Get
    End Property

    ''' <summary>
    ''' Every step after storing the broker is guarded, so a failure in settings or event binding is
    ''' logged or swallowed and never aborts attach. The null-conditional call leaves oApp Nothing
    ''' when no broker is given.
    ''' </summary>
    Friend Sub Attach(broker As SolnoFen.Global.I_Broker) Implements SolnoFen.Global.I_Module.Attach
        Try
            ' Store Broker
            m_Broker = broker

            'Store Inventor Application
            oApp = TryCast(broker?.Resolve("INVENTOR_APP"), Inventor.Application)
            If oApp IsNot Nothing Then
                ' Only overwritten when an application was found, so an earlier value stays in
                ' place otherwise.
                QuaneRia.g_inventorApplication = oApp
            End If

            SettingsStore.ClearCacheDirectory()

            'Bind Events
            Try : AppSettings2.SubscribeGlobal() : Catch : End Try
            ' Each settings call has its own empty Catch, so one failing does not stop the other
            ' or the event hookup below.
            Try : AppSettings2.ApplySavedCulture() : Catch : End Try
            Try
                If oApp IsNot Nothing Then
                    oUIEvents = oApp.UserInterfaceManager.UserInterfaceEvents
                End If
            Catch ex As Exception
                FileAndHashHelpers.WriteLogEntry(SolnoFen.Global.E_Level.Warning, $"Attach: Failed to subscribe to UI events — {ex.Message}")
            End Try
        Catch ex As Exception
            FileAndHashHelpers.WriteLogEntry(SolnoFen.Global.E_Level.Error, $"Attach: Failed to initialize Interface Dependency: — {ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' The ribbon is built first and sits in the same outer Try as ApplyAccess and publishing, so a
    ''' throw while building the ribbon skips both and only logs an error, though m_Access is
    ''' already set.
    ''' </summary>
    Friend Sub Launch(access As SolnoFen.Global.C_Access) Implements SolnoFen.Global.I_Module.Launch
        Try
            m_Access = access
            bm_Tab_resolve()
            ApplyAccess(access)
            Try
                ' The published action wraps ShowMainWindow, so callers reaching it through the
                ' broker open the same single window as the ribbon button.
                Dim execOpen As Action = Sub() ShowMainWindow()
                m_Broker?.Publish("action.command.bm_Button_BridgeWorkshop", execOpen, GetType(AddInModule).Assembly)
            Catch ex As Exception
                FileAndHashHelpers.WriteLogEntry(SolnoFen.Global.E_Level.Warning, $"Launch: Failed to publish command — {ex.Message}")
            End Try

        Catch ex As Exception
            FileAndHashHelpers.WriteLogEntry(SolnoFen.Global.E_Level.Error, $"Launch: Failed to initialize Interface Dependency — {ex.Message}")
        End Try
    End Sub

    Friend Sub ApplyAccess(access As SolnoFen.Global.C_Access) Implements SolnoFen.Global.I_Module.ApplyAccess
        m_Access = access
    End Sub

    ''' <summary>
    ''' Buttons are removed from each ribbon before oApp is dropped, and each removal is guarded on
    ''' its own, so a missing ribbon does not stop the loop.
    ''' </summary>
    Friend Sub Retire() Implements SolnoFen.Global.I_Module.Retire
        Try
            Try : AppSettings2.UnsubscribeGlobal() : Catch : End Try
            For Each sRibbon As String In bm_Ribbons
                Remove_BridgeWorkshopButton(sRibbon)
            Next
            ' Dropping the WithEvents reference detaches the reset handler, so a later ribbon
            ' reset cannot rebuild the button.
            oUIEvents = Nothing

            m_Access = Nothing
            oApp = Nothing
            m_Broker = Nothing
        Catch ex As Exception
            FileAndHashHelpers.WriteLogEntry(SolnoFen.Global.E_Level.Error, $"Retire: Failed to unload Add-In — {ex.Message}")
        End Try
    End Sub

    Friend Function Capabilities() As System.Collections.Generic.List(Of String) Implements SolnoFen.Global.I_Module.Capabilities
        Return New List(Of String) From {"Main"}
    End Function

    ' Defines the Bridge Workshop command once, then puts its button on each ribbon.
    Private Sub bm_Tab_resolve()
        ' The definition is created only while bm_Button is Nothing, so repeated Launch calls
        ' reuse it, while a ribbon reset clears the field first to force a new one. oApp must be
        ' set here, otherwise the call throws into the caller's handler.
        If bm_Button Is Nothing Then QuaneRia.oGF.S_App_Add_ButtonToControlDefs(oApp.CommandManager.ControlDefinitions, bm_Button, "Bridge Workshop", "cmd_BM_BridgeWorkshop", Description, QuaneRia.AddInClientID())
        For Each sRibbon As String In bm_Ribbons
            Insert_BridgeWorkshopButton(sRibbon)
        Next
    End Sub

    ''' <summary>
    ''' Inside this method, oApp is the ribbon name taken from bm_Ribbons and hides the application
    ''' field.
    ''' </summary>
    Private Sub Insert_BridgeWorkshopButton(oApp As String)
        Try
            Dim oRibbon As Inventor.Ribbon = QuaneRia.oGF.f_App_Ribbon(oApp)
            If oRibbon Is Nothing Then Exit Sub

            Dim oTab As Inventor.RibbonTab = Insert_BridgeTab(oRibbon, oApp)
            If oTab Is Nothing Then Exit Sub

            Dim oPanel As Inventor.RibbonPanel = Insert_BridgePanel(oTab, oApp)
            If oPanel Is Nothing Then Exit Sub

            ' Create the Bridge button
            Dim oCommCtrl As Inventor.CommandControl = Nothing
            ' Indexing a missing control throws, so the Catch turns not-found into Nothing.
            Try : oCommCtrl = oPanel.CommandControls("cmd_BM_BridgeWorkshop") : Catch : oCommCtrl = Nothing : End Try

            If oCommCtrl IsNot Nothing Then
                Try
                    ' Reading InternalName checks whether the control is still live; if the read
                    ' throws, the control counts as orphaned and a new button is added.
                    Dim _discard = oCommCtrl.InternalName
                Catch
                    FileAndHashHelpers.WriteLogEntry(SolnoFen.Global.E_Level.Information, $"Insert_BridgeWorkshopButton: Orphaned command '{oApp}' will be recreated")
                    oCommCtrl = Nothing
                End Try
            End If

            If oCommCtrl Is Nothing Then
                ' A button is added only when no usable control exists, so running this twice on
                ' one ribbon still leaves one button.
                QuaneRia.oGF.f_App_RibbonPanel_AddButton(oPanel, bm_Button, True, True, String.Empty, False)
                FileAndHashHelpers.WriteLogEntry(SolnoFen.Global.E_Level.Information, $"Insert_BridgeWorkshopButton: ""Bridge Workshop"" command was created in '{oApp}' > 'BM.Ribbon.Panel.Main'")
            End If

        Catch ex As System.Exception
            FileAndHashHelpers.WriteLogEntry(SolnoFen.Global.E_Level.Warning, $"Insert_BridgeWorkshopButton: Error — > ""{oApp}"" — {ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' Finding or creating the tab is left to M_BMRibbon, which gets two log callbacks so it can
    ''' write information and warning entries through the same logger.
    ''' </summary>
    Private Function Insert_BridgeTab(oRibbon As Inventor.Ribbon, ByVal sApplication As String) As Inventor.RibbonTab
        Return M_BMRibbon.f_resolveBMTab(oRibbon, "BM.Ribbon.Tab.Main", QuaneRia.AddInClientID(), sApplication, Sub(s) FileAndHashHelpers.WriteLogEntry(SolnoFen.Global.E_Level.Information, s), Sub(s) FileAndHashHelpers.WriteLogEntry(SolnoFen.Global.E_Level.Warning, s))
    End Function

    Private Function Insert_BridgePanel(oTab As Inventor.RibbonTab, ByVal sApplication As String) As Inventor.RibbonPanel
        'Log existing panels before you modify the tab
        Try
            ' The panel listing is for diagnostics only, and its errors are swallowed so they
            ' cannot stop the panel lookup below.
            Dim names As New List(Of String)
            For Each existingPanel As Inventor.RibbonPanel In oTab.RibbonPanels
                Try
                    names.Add(existingPanel.InternalName)
                Catch
                    names.Add("(unnamed)")
                End Try
            Next
            FileAndHashHelpers.WriteLogEntry(SolnoFen.Global.E_Level.Information, $"Insert_BridgePanel: '{sApplication}' has {oTab.RibbonPanels.Count} panel(s): {String.Join(", ", names)}")
        Catch
            ' no-op; logging should never break flow
        End Try

        Try
            'Get Panel
            Dim oPanel As Inventor.RibbonPanel = QuaneRia.oGF.f_App_RibbonPanel(oTab, True, "cBM_PnlBridge", "BM.Ribbon.Panel.Main")

            If oPanel Is Nothing Then
                FileAndHashHelpers.WriteLogEntry(SolnoFen.Global.E_Level.Warning, $"Insert_BridgePanel: Get panel was empty in Tab '{sApplication}' ")
                Return Nothing
            End If

            Try
                ' As with the button, a throwing InternalName read marks the panel as unusable and
                ' the caller gets Nothing.
                Dim _panelName = oPanel.InternalName
            Catch
                FileAndHashHelpers.WriteLogEntry(SolnoFen.Global.E_Level.Warning, $"Insert_BridgePanel: Panel was empty in Tab '{sApplication}' ")
                Return Nothing
            End Try

            FileAndHashHelpers.WriteLogEntry(SolnoFen.Global.E_Level.Information, $"Insert_BridgePanel: '{sApplication}' > 'BM.Ribbon.Panel.Main' was created'")

            ' Assigning to the function name sets the return value, which is returned when control
            ' reaches End Function.
            Insert_BridgePanel = oPanel
        Catch ex As Exception
            FileAndHashHelpers.WriteLogEntry(SolnoFen.Global.E_Level.Warning, $"Insert_BridgePanel: Tab '{sApplication}' — {ex.Message}")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Follows the insert path without creating anything, and each missing ribbon, tab or panel
    ''' ends it quietly, so it also runs for ribbons that never got the button.
    ''' </summary>
    Private Sub Remove_BridgeWorkshopButton(ByVal sApplication As String)
        Try
            Dim oRibbon As Inventor.Ribbon = QuaneRia.oGF.f_App_Ribbon(sApplication)
            If oRibbon Is Nothing Then Exit Sub
            Dim oTab As Inventor.RibbonTab = QuaneRia.oGF.f_App_RibbonTab(oRibbon, False, "BM.Ribbon.Tab.Main")
            If oTab Is Nothing Then Exit Sub

            Dim oPanel As Inventor.RibbonPanel = Nothing
            Try
                oPanel = oTab.RibbonPanels("cBM_PnlBridge")
            Catch
                Exit Sub
            End Try

            Dim oCommCtrl As Inventor.CommandControl = Nothing
            ' A missing button leaves oCommCtrl Nothing, so the empty-panel check below still
            ' runs.
            Try
                oCommCtrl = oPanel.CommandControls("cmd_BM_BridgeWorkshop")
            Catch
            End Try

            If Not oCommCtrl Is Nothing Then
                Try
                    oCommCtrl.Delete()
                    FileAndHashHelpers.WriteLogEntry(SolnoFen.Global.E_Level.Information, "Remove_BridgeWorkshopButton: Button 'cBM_BridgeWorkshop' was removed from '" & sApplication & "' > 'BM.Ribbon.Panel.Main'")
                Catch ex As System.Exception
                    FileAndHashHelpers.WriteLogEntry(SolnoFen.Global.E_Level.Warning, "bm_Button_BridgeWorkshop_Click: Error deleting Button Command '" & sApplication & "' > 'cmd_BM_BridgeWorkshop' — " & ex.Message)
                End Try
            End If

            Try
                ' The panel is deleted only when no controls remain on it, and any failure here is
                ' ignored.
                If oPanel.CommandControls.Count = 0 Then
                    oPanel.Delete()
                    FileAndHashHelpers.WriteLogEntry(SolnoFen.Global.E_Level.Information, "Remove_BridgeWorkshopButton: Panel 'cBM_PnlBridge' Is empty was removed from '" & sApplication & "'")
                End If
            Catch
            End Try

        Catch ex As System.Exception
            FileAndHashHelpers.WriteLogEntry(SolnoFen.Global.E_Level.Warning, "bm_Button_BridgeWorkshop_Click: Error deleting Button Command '" & sApplication & "' > 'cmd_BM_BridgeWorkshop' — " & ex.Message)
        End Try
    End Sub

    Private Sub bm_Button_BridgeWorkshop_Click(context As Inventor.NameValueMap) Handles bm_Button.OnExecute
        Try
            ' Lets pending window messages be processed before the window opens; a failure here is
            ' ignored so the window still opens.
            System.Windows.Forms.Application.DoEvents()
        Catch
        End Try
        ShowMainWindow()
    End Sub

    ''' <summary>
    ''' Resolves the BridgeForm via DI, guarding with service presence and permissions.
    ''' Logs clearly if the service is not registered.
    ''' </summary>
    Friend Sub ShowMainWindow()
        Try
            ' STEP 1: Handle existing form
            If frm IsNot Nothing AndAlso Not frm.IsDisposed Then
                ' A live form is only restored, shown and focused, never recreated; errors here
                ' are ignored and the call still returns.
                Try
                    If frm.WindowState = FormWindowState.Minimized Then
                        frm.WindowState = FormWindowState.Normal
                    End If

                    If Not frm.Visible Then frm.Show()
                    frm.BringToFront()
                    frm.Activate()

                Catch
                End Try
                Exit Sub
            End If

            ' STEP 2: Resolve via Broker if needed
            If m_Broker Is Nothing Then
                ' This is the state after Retire, or when Attach got no broker, so the call ends
                ' without any message.
                Exit Sub
            End If

            ' STEP 3: Resolve service factory
            If Not C_NetStatus.f_isOnlineNow(700) Then
                ' Reached only when the online check fails. If the desk action exists and runs,
                ' the call returns without opening MainForm; otherwise it falls through to the
                ' normal form path.
                Dim propOffline = TryCast(m_Broker.Resolve("Net:DeskAvailable"), Func(Of Boolean))

                ' A missing Net:DeskAvailable entry counts as allowed, so only an explicit False
                ' blocks the hand-off.
                If propOffline Is Nothing OrElse propOffline() Then
                    Dim fnGetBridgeForm = TryCast(m_Broker.Resolve("Action:OpenDesk"), Action)
                    If fnGetBridgeForm IsNot Nothing Then
                        FileAndHashHelpers.WriteLogEntry(SolnoFen.Global.E_Level.Information, "ShowMainWindow: Offline mode — EXT_BRIDGE_SERVICE will be triggered.")
                        fnGetBridgeForm()
                        Return
                    Else
                        FileAndHashHelpers.WriteLogEntry(SolnoFen.Global.E_Level.Warning, "ShowMainWindow: EXT_BRIDGE_SERVICE was requested but not registered — aborting form resolution.")
                    End If
                Else
                    FileAndHashHelpers.WriteLogEntry(SolnoFen.Global.E_Level.Information, "ShowMainWindow: Offline operations blocked — no attempt to resolve BridgeForm.")
                End If
            End If

            ' STEP 4: Permission check
            If Not MainForm.TryAcquireInstance() Then
                ' When the instance gate refuses, a running instance is activated if one exists,
                ' and the permission message appears only when that also fails.
                If MainForm.ActivateRunningInstance() Then Exit Sub
                MessageBox.Show("SolnoFen requires additional license rights." & vbNewLine & "Please contact your administrator or license owner to enable this feature.", "Insufficient Permissions", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If

            frm = New MainForm(m_Broker)

            ' STEP 4: Wire reset and show
            AddHandler frm.FormClosed, Sub(sender, e)
                                           Try
                                               ' Disposing and clearing the shared field on close
                                               ' makes the next call build a fresh form instead of
                                               ' touching a disposed one.
                                               frm?.Dispose()
                                           Catch
                                           End Try
                                           frm = Nothing
                                       End Sub

            Dim bShown As Boolean = False
            Try
                If oApp IsNot Nothing Then
                    ' Showing with the Inventor main frame as owner keeps the form above that
                    ' window. A zero handle, a missing application or an error leaves bShown
                    ' False, and the form is then shown without an owner.
                    Dim hParent As IntPtr = CType(oApp.MainFrameHWND, IntPtr)
                    If hParent <> IntPtr.Zero Then
                        frm.Show(New C_WindowWrapper(hParent))
                        bShown = True
                    End If
                End If
            Catch ex As Exception
                FileAndHashHelpers.WriteLogEntry(SolnoFen.Global.E_Level.Warning, $"ShowMainWindow: Failed to show modeless with Inventor parent — {ex.Message}")
            End Try

            If Not bShown Then frm.Show()
        Catch ex As Exception
            FileAndHashHelpers.WriteLogEntry(SolnoFen.Global.E_Level.Error, $"ShowMainWindow: Failed to open the main window — {ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' Clearing bm_Button makes bm_Tab_resolve define the command again and then re-add the tab,
    ''' panel and button on every ribbon in bm_Ribbons.
    ''' </summary>
    Private Sub UI_ResetRibbonInterface(context As Inventor.NameValueMap) Handles oUIEvents.OnResetRibbonInterface
        Try
            FileAndHashHelpers.WriteLogEntry(SolnoFen.Global.E_Level.Information, "ui_ResetRibbonInterface start")

            ' The Inventor Ribbon was reset so there is no need to try and delete the Ribbon Commands. 
            bm_Button = Nothing
            bm_Tab_resolve()
        Catch ex As Exception
            FileAndHashHelpers.WriteLogEntry(SolnoFen.Global.E_Level.Error, $"UI_ResetRibbonInterface Error: {ex.Message}")
        End Try
    End Sub

End Class
