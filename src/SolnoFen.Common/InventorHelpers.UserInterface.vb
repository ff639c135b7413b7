' Wraps Inventor's UserInterfaceManager and CommandManager. It pumps UI messages, finds or creates
' balloon tips and shows and then deletes them, finds or adds ribbon tabs, panels, buttons, popups
' and separators, and lists or removes control definitions by add-in client ID. Nearly every
' method catches its own exceptions and reports failure as Nothing, False or an empty string
' instead of throwing. Balloon output runs f_BalloonTips_Simplified or f_BalloonTips_Titled, then
' f_App_UserInterfaceManager_BalloonTip (FindBalloonTip, else CreateBalloonTip and AddBalloonTip),
' then ChangeMsg, Display, DoEvents and Delete. Ribbon setup runs tab, then panel, then button,
' where the button definition comes from S_App_Add_ButtonToControlDefs. Several methods read the
' shared g_inventorApplication directly.
Imports System.Runtime.InteropServices
Imports System.Runtime.CompilerServices

Partial Friend Class InventorHelpers



#Region "App Events ____________________________________________________________________________________________________"


    '# Verfügbarkeit der App-Events 4 "UserInterfaceManager"

    '<func type="partial">
    '   <purpose>doevent ruft die doEvents Methode des UIMANAGER auf.</purpose>
    '<group>#App_Events</group>

    Friend Sub S_App_UserInterfaceManager_DoEvents()

        ' Any exception from fetching the manager or from DoEvents is swallowed, so callers may
        ' use this freely during add-in startup or shutdown.
        Try
            ' Without an application object there is nothing to pump, so the call is a silent
            ' no-op.
            If g_inventorApplication Is Nothing Then Return
            f_App_UserInterfaceManager().DoEvents()
        Catch
            Err.Clear()
        End Try

    End Sub

    ' <func type="partial">
    '   <purpose>Führt InventorApp.UserInterfaceManager.DoEvents mehrfach aus,
    '       mit einer kurzen Wartezeit nach jedem Durchlauf.
    '   </purpose>
    '</func>
    Friend Sub S_App_UserInterfaceManager_DoEvents_Loop(Optional oCycles As Integer = 25, Optional oYieldMs As Integer = 10)

        ' Pumps Inventor's UI messages several times with short sleeps in between. This gives the
        ' host time to finish pending work without freezing the UI.
        Try
            If g_inventorApplication Is Nothing Then Return

            Dim UIM As Inventor.UserInterfaceManager = f_App_UserInterfaceManager()
            If UIM Is Nothing Then Return

            ' Math.Max guarantees at least one pass, so a cycle count of 0 or -5 still pumps once.
            ' The defaults (25 cycles, 10 ms) block for roughly 250 ms plus the pumping time, and
            ' the retry in S_App_Add_ButtonToControlDefs uses 6 × 20 ms ≈ 120 ms.
            For i As Integer = 1 To Math.Max(1, oCycles)
                ' Each DoEvents has its own Try, so one failing pass does not end the remaining
                ' cycles.
                Try
                    UIM.DoEvents()
                Catch
                End Try

                ' A zero or negative wait skips sleeping entirely, and the loop then pumps back to
                ' back.
                If oYieldMs > 0 Then
                    Try
                        ' Sleep blocks the calling thread. Responsiveness comes only from the
                        ' DoEvents calls made between the sleeps.
                        Threading.Thread.Sleep(oYieldMs)

                    Catch
                    End Try
                End If
            Next

        Catch
            Err.Clear()
        End Try

    End Sub

    '<func type="Partial">
    '   <purpose>
    '        Abfrage des Status der App.UserInterfaceManager.DoEvents
    '   </purpose>

    Friend Function f_App_UserInterfaceManager_UserInteractionDisabled() As Boolean

        ' There is no Try or null check here, so an exception while obtaining the manager or
        ' reading the flag reaches the caller.
        Return f_App_UserInterfaceManager().UserInteractionDisabled

    End Function


#End Region


#Region "App BalloonTip ________________________________________________________________________________________________"

    ''' <summary>
    ''' Returns Nothing when no manager is available. FindBalloonTip accepts that and reports no
    ''' match.
    ''' </summary>
    Private Function GetBalloonTips() As Inventor.BalloonTips

        Dim UIM As Inventor.UserInterfaceManager = f_App_UserInterfaceManager()
        If UIM IsNot Nothing Then Return UIM.BalloonTips

        Return Nothing

    End Function

    '<func type="partial">
    '   <purpose></purpose>
    '   <parameters>
    '       oTMsg: The string that defines the text portion of the balloon tip 
    '       oBTipName: Dieser Name wird als "ClientData-Value fest vergeben" (Dies ist für automatisch ermittelte Balloontips)
    '       oTitel: The name of the dialog which displays the balloon tip
    '       oCreateIfMiss: Wird von der Funktion das BalloonTip nicht gefunden wird Ihm eins erzeugt
    '       oInternalName: Der Parameter fordert eine aufrufende Funktion zwingend auf einen internen Namen zu vergeben.
    '   </parameters>
    '</func>
    Friend Function f_App_UserInterfaceManager_BalloonTip(oTMsg As String,
                                  Optional oBTipName As String = "",
                                  Optional oTitel As String = "",
                                  Optional oCreateIfMiss As Boolean = True,
                                  Optional oInternalName As String = "") As Inventor.BalloonTip

        '  Mit dem Namen wird festgelegt in welchem Balloontip die Meldung angezeigt werden soll.
        Dim bTMgr As Inventor.BalloonTips = GetBalloonTips()

        ' With no name given, the plug-in's active display name is used. It then serves as the
        ' lookup key stored in ClientData, and also as the default title.
        If Not f_String_IsNotEmptyAndNotNothing(oBTipName) Then oBTipName = f_Plug_in_Active_Display_Name()
        ' An internal name, when given, takes precedence and the lookup is done by it. Otherwise
        ' tips are matched by their ClientData.
        Dim bTip As Inventor.BalloonTip = FindBalloonTip(bTMgr, oBTipName, oInternalName)
        ' An existing tip is returned as found and its message is not changed here. The callers
        ' below therefore call ChangeMsg afterwards.
        If bTip IsNot Nothing Then Return bTip

        ' A False oCreateIfMiss turns this into a pure lookup.
        If Not oCreateIfMiss Then Return Nothing ' wenn der BT nicht gefunden wurde! Weil nichts zutrifft.

        ' Wenn die Title nicht gesetzt wurde, setzen wir Sie hier.
        If Not f_String_IsNotEmptyAndNotNothing(oTitel) Then oTitel = oBTipName

        ' If bTMgr is Nothing, every Add attempt fails inside AddBalloonTip and Nothing comes
        ' back.
        bTip = f_App_UserInterfaceManager_BalloonTips_CreateBalloonTip(bTMgr, oBTipName, oTMsg, oTitel, oInternalName)
        ' Wenn bTip nicht Nothing dann ClientData setzen
        If bTip IsNot Nothing Then TrySetBalloonTipClientData(bTip, oBTipName)

        ' The caller receives the tip but has not displayed it yet. Display is a separate step.
        Return bTip

    End Function

    '<func type="partial">
    '   <purpose>
    '       Ändert den Text des Balloontips.
    '   </purpose>
    '</func>
    Friend Function f_App_UserInterfaceManager_BalloonTip_ChangeMsg(ByRef oBTip As Inventor.BalloonTip,
                                        oTMsg As String) As Boolean
        ' Returns False rather than throwing when the tip is Nothing or the COM object rejects the
        ' new text.
        Try
            oBTip.Message = oTMsg

            Return True
        Catch
            Err.Clear()
        End Try

        ' Reached only after a caught failure.
        Return False

    End Function

    ''' <summary>
    ''' Stores the display name in ClientData so that a later FindBalloonTip call without an
    ''' internal name can find this tip again. The Boolean result is ignored by its caller.
    ''' </summary>
    Private Function TrySetBalloonTipClientData(ByRef oBTip As Inventor.BalloonTip,
                                                oBTipName As String) As Boolean

        Try
            oBTip.ClientData = oBTipName

            Return True
        Catch
            Err.Clear()
        End Try

        Return False

    End Function


    ''' <summary>
    ''' Creates a tip in one of two modes. A caller-supplied internal name gets exactly one attempt.
    ''' Otherwise a numbered internal name is generated until an Add succeeds.
    ''' </summary>
    Friend Function f_App_UserInterfaceManager_BalloonTips_CreateBalloonTip(ByRef oBalloonTips As Inventor.BalloonTips,
                                                                            oBTipName As String,
                                                                            oTMsg As String,
                                                                            Optional oTitel As String = "",
                                                                            Optional oBTipIName As String = "") As Inventor.BalloonTip

        Dim oBalloonTip As Inventor.BalloonTip
        Dim i As Integer
        ' u is True only when the caller supplied an internal name.
        Dim u As Boolean = False ' Wird benötigt um festzustellen ob .add erfolgreich versucht wurde.

        If Not f_String_IsNotEmptyAndNotNothing(oBTipIName) Then
            oBTipIName = "oBalloonTip"
        Else
            u = True
        End If

        ' The title falls back to the plug-in display name. When reached through
        ' f_App_UserInterfaceManager_BalloonTip the title is already filled, so this only matters
        ' for direct callers.
        If Not f_String_IsNotEmptyAndNotNothing(oTitel) Then oTitel = f_Plug_in_Active_Display_Name()

        ' The explicit internal name is used unchanged, so if Add rejects it (for example because
        ' the name is taken) the result is Nothing and no suffix is tried.
        If u Then
            oBalloonTip = f_App_UserInterfaceManager_BalloonTips_AddBalloonTip(oBalloonTips,
                                                                               oTMsg,
                                                                               oBTipIName,
                                                                               oTitel)
            Return oBalloonTip

        End If


        ' Tries "oBalloonTip1", "oBalloonTip2" and so on up to "oBalloonTip10000", treating any
        ' failed Add as a taken name. For example, if the tips ending in 1 and 2 already make Add
        ' fail, the new tip is created as "oBalloonTip3".
        For i = 1 To 10000

            Dim w As String
            w = oBTipIName & i.ToString

            oBalloonTip = f_App_UserInterfaceManager_BalloonTips_AddBalloonTip(oBalloonTips, oTMsg, w, oTitel)

            If oBalloonTip IsNot Nothing Then Return oBalloonTip
        Next

        ' All 10000 attempts failed.
        Return Nothing ' Es konnte kein BalloonTip erstellt werden

    End Function


    Friend Function f_App_UserInterfaceManager_BalloonTips_AddBalloonTip(ByRef oBalloonTips As Inventor.BalloonTips,
                                                                         oTMsg As String,
                                                                         oBTipIName As String,
                                                                         oTitel As String) As Inventor.BalloonTip
        ' BalloonTips.Add takes its arguments as internal name, title and message. Any COM error
        ' is turned into Nothing, which the numbering loop above relies on.
        Try
            Return oBalloonTips.Add(oBTipIName, oTitel, oTMsg)
        Catch
            Err.Clear()
        End Try

        Return Nothing

    End Function

    '<func type="partial">
    '   <purpose>Ermittelt ob das BalloonTip bereits existiert</purpose>
    '</func>
    Private Function FindBalloonTip(ByRef oBalloontips As Inventor.BalloonTips,
                                    oBTipName As String,
                                    oBTipIName As String) As Inventor.BalloonTip
        ' A missing collection, an empty collection or an Item call that throws for an unknown
        ' internal name all end in Nothing.
        Try
            If oBalloontips Is Nothing Then Return Nothing

            ' Sind überhaupt BalloonTips vorhanden?
            If oBalloontips.Count < 1 Then Return Nothing

            ' Wenn ein interner Name angegeben wurde wird dieser gesucht.
            If f_String_IsNotEmptyAndNotNothing(oBTipIName) Then Return oBalloontips.Item(oBTipIName) ' Suche nach internem Namen.

            ' Ansonsten Suche nach BalloonTips über den ClientData anhand des Anzeigenamen.
            For Each bT As Inventor.BalloonTip In oBalloontips
                ' When no internal name is given, the first tip in enumeration order whose
                ' ClientData equals the display name wins. Tips sharing that name after it are
                ' never returned.
                If bT.ClientData = oBTipName Then Return bT ' Suche nach Anzeigenamen
            Next
        Catch
            ' Errors during enumeration or comparison are treated as "not found".
            Err.Clear()
        End Try

        ' Also reached when the ClientData scan finds no match.
        Return Nothing

    End Function


    '<func type="partial">
    '   <purpose>
    '       Zeigt eine Meldung in einem BalloonTip an, der über den Anzeigenamen
    '       der aufrufenden Assembly ermittelt oder erstellt wird,
    '       und löscht den BalloonTip danach wieder.
    '   </purpose>
    '</func>
    <MethodImpl(MethodImplOptions.NoInlining)> Friend Function f_BalloonTips_Simplified(oTMsg As String) As Boolean

        ' NoInlining keeps this method as its own stack frame. The calling assembly's display name
        ' is used as lookup key and title, so each calling assembly reuses its own tip.
        Dim oAssemblyDisplayName As String = f_CallingAssemblyDisplayName() ' Wird als "ClientData" an das Balloon zugewiesen.

        ' Balloon ermitteln oder erstellen und Textmeldung ändern.
        Dim oBTip As Inventor.BalloonTip = f_App_UserInterfaceManager_BalloonTip(oTMsg, oAssemblyDisplayName, oAssemblyDisplayName, True, String.Empty)
        ' The tip could be neither found nor created.
        If oBTip Is Nothing Then Return False

        ' Text setzten
        If Not f_App_UserInterfaceManager_BalloonTip_ChangeMsg(oBTip, oTMsg) Then Return False

        ' Balloon anzeigen
        S_App_UserInterfaceManager_DisplayBalloonTip(oBTip)

        ' This pumps once more after Display, which already pumps once, so the tip is processed
        ' before it is deleted.
        S_App_UserInterfaceManager_DoEvents()

        ' Balloon Löschen
        f_App_UserInterfaceManager_BalloonTip_Delete(oBTip)

        ' True means the tip was shown; the result of Delete is not reflected.
        Return True

    End Function

    Friend Function f_BalloonTips_Titled(oTMsg As String,
                                         oTitle As String) As Boolean

        ' Like f_BalloonTips_Simplified, but the caller's title acts as both the lookup key and
        ' the displayed title.
        Dim oBTip As Inventor.BalloonTip = f_App_UserInterfaceManager_BalloonTip(oTMsg, oTitle, oTitle, True, String.Empty)
        If oBTip Is Nothing Then Return False

        ' Text setzten
        If Not f_App_UserInterfaceManager_BalloonTip_ChangeMsg(oBTip, oTMsg) Then Return False

        Try
            ' Late-bound assignment that sets ClientData to the title again. It also applies when
            ' an existing tip was reused, and failures are ignored.
            CObj(oBTip).ClientData = oTitle

        Catch
        End Try

        ' Balloon anzeigen
        S_App_UserInterfaceManager_DisplayBalloonTip(oBTip)

        S_App_UserInterfaceManager_DoEvents()

        ' Balloon Löschen
        f_App_UserInterfaceManager_BalloonTip_Delete(oBTip)

        ' Delete has already run and its outcome does not affect the result.
        Return True

    End Function


#Region "BalloonTips displayed – Simplified ____________________________________________________________________________"

    '<group>#App.UserInterfaceManager.BalloonTips – Displayed</group>

    Friend Sub S_App_UserInterfaceManager_DisplayBalloonTip(ByRef oBalloonTip As Inventor.BalloonTip)

        ' Display and the following pump share one Try, so a failed Display also skips the pump.
        Try
            ' Displays the tip with an empty string argument.
            oBalloonTip.Display(String.Empty)
            S_App_UserInterfaceManager_DoEvents()
        Catch
            Err.Clear()
        End Try

    End Sub

    ''' <summary>
    ''' Because the parameter is ByRef, a successful delete also clears the caller's variable to
    ''' Nothing. On failure the variable keeps its reference and False is returned.
    ''' </summary>
    Friend Function f_App_UserInterfaceManager_BalloonTip_Delete(ByRef oBalloonTip As Inventor.BalloonTip) As Boolean

        Try
            oBalloonTip.Delete()
            oBalloonTip = Nothing
            Return True
        Catch
            Err.Clear()
        End Try

        Return False

    End Function

#End Region


#End Region


#Region "App CommandManager, Buttons ___________________________________________________________________________________"


#Region "App.CommandManager.ControlDefinitions.Buttons _________________________________________________________________"


    '# Button Definitions

    'Add Buttondefinitions to the inventor App - If Button is missing
    '   oControlDefs = oUI.CommandManager.ControlDefinitions
    '   oBTN = ButtonDefinition
    '   oDisName = The display name of the button definition. 
    '                   Internal name of the button is used by default 
    '                   if specified display name is an empty string.
    '   oIName = The internal name of the button definition.
    '   oTAddinGUID = The clientID of the AddIn
    '   oDescriptionText = The descriptive tooltip text for the command. 
    '                           -The description text is placed in a yellow ToolTip. 
    '                           -Marking text is done with <b></b> Tags
    '                           -Headers for Description sections use <h></h>
    '                           - Should use itemized syntax where appropriate.
    '-------------------------------------------------------------------------------------
    '   oBtnInfo = "Name:" & me.cAddInName & 
    '          "--FileName:" & System.Reflection.MethodInfo.GetBaseDefinition.name & "-" &
    '          "--MachineName:" & InvApp.MachineName
    '   oSmallIcon.LoadPicture(Application.StartupPath & "\" & "XXXXXXX.ico") or HighIconFile 16X16
    '   oLargeIcon As stdole.IPictureDisp = as above but => "_32.ico" 32x32
    '   oButtonDisplayEnum = DirectShow/Popup
    '
    ' Example: oControlDefs.AddButtonDefinition(oDisName, oIName, CommandTypesEnum.kShapeEditCmdType, oClientId, oDesc, oToolTip, oSmallIcon, oLargeIcon,ButtonDisplayEnum.kAlwaysDisplayText)

    Friend Sub S_App_Add_ButtonToControlDefs(ByRef oControlDefs As Inventor.ControlDefinitions,
                                             ByRef oBTN As Inventor.ButtonDefinition,
                                             oDisName As String,
                                             oIName As String,
                                             oBtnInfo As String,
                                             Optional oTAddinGUID As String = "",
                                             Optional oSmallIcon As stdole.IPictureDisp = Nothing,
                                             Optional oLargeIcon As stdole.IPictureDisp = Nothing,
                                             Optional oDescriptionText As String = "DormeDex",
                                             Optional oButtonDisplayEnum As Inventor.ButtonDisplayEnum = CType(43009, Inventor.ButtonDisplayEnum))

        ' At most five AddButtonDefinition attempts are made.
        Const oMAX_steps As Integer = 5

        Try
            ' An existing definition with the same internal name is reused through the ByRef oBTN.
            ' Its display name, icons and texts are left unchanged.
            oBTN = f_CMDMgr_ControlDefinitions_Item(oIName)
            If oBTN IsNot Nothing Then Return

            Dim oSteps As Integer = 0

            ' Erneuter Versuch, solange der COM-Server die Anlage noch nicht zulässt.

            Do
                ' The counter is raised before each attempt, so the first attempt runs with oSteps
                ' = 1.
                oSteps = oSteps + 1

                Try
                    ' Anlage eines neuen Buttons
                    oBTN = oControlDefs.AddButtonDefinition(oDisName, oIName, Inventor.CommandTypesEnum.kShapeEditCmdType,
                                                            oTAddinGUID, oDescriptionText, oBtnInfo,
                                                            oSmallIcon, oLargeIcon, oButtonDisplayEnum)

                    ' Leaves the loop on the first successful Add.
                    Exit Do
                Catch ex As System.Runtime.InteropServices.COMException When String.Equals(ex.HResult.ToString("X8"), "80004001", StringComparison.OrdinalIgnoreCase) AndAlso (oSteps < oMAX_steps)
                    ' Verzögerung ohne UI zu blockieren
                    Try
                        ' Only a COMException with that specific HResult, raised while oSteps < 5,
                        ' is retried after this pause. Any other exception, or a fifth failure,
                        ' skips the filter and falls to the outer Catch, leaving oBTN Nothing. In
                        ' total that means up to five Add calls and four pauses.
                        S_App_UserInterfaceManager_DoEvents_Loop(oCycles:=6, oYieldMs:=20)

                    Catch
                    End Try

                    ' Dem COM Server Zeit geben sich zu erholen bevor erneut versucht wird
                    Try
                        ' Also pumps the add-in's own Windows Forms message queue, beside
                        ' Inventor's UI queue above.
                        System.Windows.Forms.Application.DoEvents()

                    Catch
                    End Try


                End Try
            Loop

        Catch
            ' Every failure path ends here silently, and the caller checks oBTN for Nothing.
            Err.Clear()
        End Try

    End Sub


#End Region  '


#Region "App.CommandManager.Ribbons ____________________________________________________________________________________"


    ' <func>
    Friend Function f_App_Ribbon(ByVal oRIndex As Object) As Inventor.Ribbon

        ' Accepts either a ribbon name or a small number that is mapped to a name before the
        ' lookup.
        Dim icRname As String = ConvertIndexToRibbonName(oRIndex)

        Try
            ' Reads g_inventorApplication directly. A Nothing application, an unknown name or the
            ' empty string from the converter all throw and yield Nothing.
            Return g_inventorApplication.UserInterfaceManager.Ribbons.Item(icRname)
        Catch
            Err.Clear()
        End Try

        Return Nothing

    End Function

    ' <func>
    Friend Function f_App_Ribon(ByVal oRIndex As Object) As Inventor.Ribbon

        Try
            ' Unlike f_App_Ribbon, the index goes to Ribbons.Item unconverted. A number is
            ' therefore interpreted by Inventor's collection itself, not by the mapping below.
            Return f_App_UserInterfaceManager().Ribbons.Item(oRIndex)
        Catch
            Err.Clear()
        End Try

        Return Nothing

    End Function


    ''' <summary>
    ''' Maps 0 to 3 to fixed ribbon names. For example, 2 gives "Sheet metal" and 7 gives "Other".
    ''' </summary>
    Private Function ConvertIndexToRibbonName(oRIndex As Object) As String
        Try
            Dim icRname As String

            ' Strings pass through unchanged, so "Drawing" and 3 both lead to "Drawing".
            If TypeOf oRIndex Is String Then Return CStr(oRIndex)

            ' Select Case compares the Object late bound. A value that cannot be compared with a
            ' number throws, and the method returns String.Empty.
            Select Case oRIndex
                Case 0 : icRname = "Assembly"
                Case 1 : icRname = "Part"
                Case 2 : icRname = "Sheet metal"
                Case 3 : icRname = "Drawing"
                Case Else : icRname = "Other"
            End Select

            Return icRname

        Catch
            Err.Clear()
        End Try

        Return String.Empty

    End Function


    ' <func type="partial">
    '   <purpose></purpose>
    '   <parameters>
    '       oTabName      : JALRERIX
    '       oTabIName     : 0002_BM_0001
    '   </parameters>
    '</func>
    Friend Function f_App_RibbonTab(ByRef oRibbon As Inventor.Ribbon,
                                    oAddifMissing As Boolean,
                                    Optional oTabIName As String = "0002_BM_0001",
                                    Optional oTabName As String = "JALRERIX") As Inventor.RibbonTab

        ' Tabs are looked up by internal name only; the display name plays no part in finding an
        ' existing tab.
        Dim oRTab As Inventor.RibbonTab = FindRibbonTab(oRibbon, oTabIName)

        ' Returns the found tab. It also returns Nothing when the tab is absent and adding is not
        ' allowed.
        If Not oAddifMissing Or oRTab IsNot Nothing Then Return oRTab

        ' The new tab is registered under the add-in client ID. A failed Add yields Nothing.
        oRTab = AddRibbonTab(oRibbon, oTabName, oTabIName)

        Return oRTab

    End Function


    ' <func>
    Private Function FindRibbonTab(ByRef oRibbons As Inventor.Ribbon,
                                   oIName As String) As Inventor.RibbonTab

        Try
            ' Item throws for an unknown internal name, which is turned into Nothing.
            Return oRibbons.RibbonTabs.Item(oIName)
        Catch
            Err.Clear()
        End Try

        Return Nothing

    End Function

    ' <func>
    Private Function AddRibbonTab(ByRef oRibbons As Inventor.Ribbon,
                                  oRTabName As String,
                                  oRTabIName As String) As Inventor.RibbonTab

        Try
            ' Adds the tab with no target tab and both trailing Boolean flags False.
            Return oRibbons.RibbonTabs.Add(oRTabName, oRTabIName, AddInClientID(), String.Empty, False, False)
        Catch
            Err.Clear()
        End Try

        Return Nothing

    End Function


    Friend Function f_App_RibbonPanel(ByRef oRibbonTab As Inventor.RibbonTab,
                                      oAddifMissing As Boolean,
                                      oPanelIName As String,
                                      Optional oPanelDisName As String = "",
                                      Optional oTargetPanelIName As String = "",
                                      Optional oInsertBeforeTarget As Boolean = False) As Inventor.RibbonPanel

        ' Mirrors f_App_RibbonTab for panels, with optional placement relative to another panel.
        Try

            Dim oRibbonPanel As Inventor.RibbonPanel = FindRibbonPanel(oRibbonTab,
                                                                       oPanelIName)

            ' Returns the existing panel, or Nothing when it is missing and adding is not allowed.
            If Not oAddifMissing Or oRibbonPanel IsNot Nothing Then Return oRibbonPanel

            ' Display name, target panel and insert-before flag matter only when a new panel is
            ' created.
            oRibbonPanel = AddRibbonPanel(oRibbonTab, oPanelIName,
                     oPanelDisName, oTargetPanelIName, oInsertBeforeTarget)

            Return oRibbonPanel

        Catch
            Err.Clear()
        End Try

        Return Nothing

    End Function

    Private Function FindRibbonPanel(ByRef oRibbonTab As Inventor.RibbonTab,
                                     oPanelIName As String) As Inventor.RibbonPanel
        Try
            ' An unknown internal name makes Item throw, which is reported as Nothing.
            Return oRibbonTab.RibbonPanels.Item(oPanelIName)
        Catch
            Err.Clear()
        End Try

        Return Nothing

    End Function

    Private Function AddRibbonPanel(ByRef oRibbonTab As Inventor.RibbonTab,
                                    oPanelIName As String,
                                    oPanelDisName As String,
                                    oTargetPanelIName As String,
                                    oInsertBeforeTarget As Boolean) As Inventor.RibbonPanel

        Try
            ' Adds the panel under the add-in client ID, passing an empty display name or target
            ' through unchanged.
            Return oRibbonTab.RibbonPanels.Add(oPanelDisName, oPanelIName,
                                               AddInClientID(), oTargetPanelIName, oInsertBeforeTarget)
        Catch
            Err.Clear()
        End Try

        Return Nothing

    End Function


    '# Add Button

    Friend Function f_App_RibbonPanel_AddButton(ByRef oRPanel As Inventor.RibbonPanel,
                                                ByVal oBTN As Inventor.ButtonDefinition,
                                                Optional oUseLargeIcon As Boolean = False,
                                                Optional oShowText As Boolean = True,
                                                Optional oTargetControlName As String = "",
                                                Optional oInsertBeforeTarget As Boolean = False) _
                                                                        As Inventor.CommandControl
        ' Places the button definition on the panel, optionally before or after the control named
        ' as target. Any COM error yields Nothing.
        Try
            Return oRPanel.CommandControls.AddButton(oBTN, oUseLargeIcon, oShowText,
                                                     oTargetControlName, oInsertBeforeTarget)
        Catch
            Err.Clear()
        End Try

        Return Nothing

    End Function

    '# Add Popup Button

    Friend Function f_App_RibbonPanel_AddPopup(ByRef oRPanel As Inventor.RibbonPanel,
                                               ByRef oBTN As Inventor.ButtonDefinition,
                                               oBTNDefs As Inventor.ObjectCollection,
                                               Optional oUseLargeIcon As Boolean = False,
                                               Optional oShowText As Boolean = True,
                                               Optional oTargetControlName As String = "",
                                               Optional oInsertBeforeTarget As Boolean = False) As Inventor.CommandControl
        Try
            ' oBTN acts as the popup's own definition and oBTNDefs supplies the definitions listed
            ' inside it.
            Return oRPanel.CommandControls.AddPopup(oBTN, oBTNDefs, oUseLargeIcon, oShowText,
                                                    oTargetControlName, oInsertBeforeTarget)
        Catch
            Err.Clear()
        End Try

        Return Nothing

    End Function


    Friend Sub S_App_CommandControl_LargeICon(ByRef oCommandControl As Inventor.CommandControl,
                                              oUseLargeIcon As Boolean)
        Try
            ' Failures, including a Nothing control, are ignored silently.
            oCommandControl.UseLargeIcon = oUseLargeIcon
        Catch
            Err.Clear()
        End Try
    End Sub

    Friend Sub S_App_CommandControl_ShowText(ByRef oCommandControl As Inventor.CommandControl,
                                             oShowText As Boolean)
        Try
            ' Same pattern as S_App_CommandControl_LargeICon, applied to the text label.
            oCommandControl.ShowText = oShowText
        Catch
            Err.Clear()
        End Try
    End Sub


    '   oRPanel.CommandControls.AddSeparator(
    '         oTargetControlIName, <<asString
    '         oInsertBeforeControl) 'True
    Friend Function f_App_CommandControls_AddSep(ByRef oRPanel As Inventor.RibbonPanel,
                                                 Optional oTargetControlIName As String = "",
                                                 Optional oInsertBeforeControl As Boolean = False) As Inventor.CommandControl
        Try
            ' With the default empty target and False flag, the separator's position is left to
            ' Inventor.
            Return oRPanel.CommandControls.AddSeparator(oTargetControlIName,
                                                        oInsertBeforeControl)
        Catch
            Err.Clear()
        End Try

        Return Nothing

    End Function


    Friend Function f_App_CommandControl_Delete(ByRef oCommandControl As Inventor.CommandControl) As Boolean

        Try
            ' On success the ByRef variable is cleared. In the For Each loop of
            ' f_CMDMgr_ControlDefinitions_OfAddin_Delete this clears only the loop variable, not
            ' the collection.
            oCommandControl.Delete()
            oCommandControl = Nothing
            Return True
        Catch
            Err.Clear()
        End Try

        Return False

    End Function

#End Region  ' </group>


#Region "App.CommandManager.ControlDefinitions _________________________________________________________________________"


    '# CommandManager

    Friend Function f_CMDMgr_ActiveCommand() As String

        Try
            ' Returns the active command's name, or an empty string when the command manager
            ' cannot be reached.
            Return GetCommandManager().ActiveCommand
        Catch
            Err.Clear()
        End Try

        Return String.Empty

    End Function


    ' Get The ControlDefinitions Collection from the CommandManager

    '   CommandManager.ControlDefinitions

    Friend Function f_CMDMgr_ControlDefinitions() As Inventor.ControlDefinitions

        Try
            ' Callers must handle Nothing, because f_CMDMgr_ControlDefinitions_Item and
            ' f_CMDMgr_ControlDefinitions_OfAddin depend on this result.
            Return GetCommandManager().ControlDefinitions
        Catch
            Err.Clear()
        End Try

        Return Nothing
    End Function

    '   CommandManager.ControlDefinitions.Item Comand By DisplayName

    Friend Function f_CMDMgr_GeomToDXFCommand() As Inventor.ControlDefinition

        Try
            ' A fixed internal name is looked up through the generic Item helper.
            Return f_CMDMgr_ControlDefinitions_Item("GeomToDXFCommand")
        Catch
            Err.Clear()
        End Try

        Return Nothing
    End Function


    '   CommandManager.ControlDefinitions.Item Command By DisplayName

    Friend Function f_CMDMgr_ControlDefinitions_Item(oIndex As Object) As Inventor.ControlDefinition

        Try
            ' The index is whatever ControlDefinitions.Item accepts. A missing entry throws and
            ' becomes Nothing, which S_App_Add_ButtonToControlDefs reads as "not yet defined".
            Return f_CMDMgr_ControlDefinitions().Item(oIndex)
        Catch
            Err.Clear()
        End Try

        Return Nothing
    End Function

    Friend Sub S_CMDMgr_PostPrivateEvent(oData As Object,
                                         Optional oDataType As Inventor.PrivateEventTypeEnum = CType(6657, Inventor.PrivateEventTypeEnum))
        Try
            ' Uses g_inventorApplication directly, with the default event type given as a numeric
            ' enum value.
            g_inventorApplication.CommandManager.PostPrivateEvent(oDataType, oData)
        Catch
            Err.Clear()
        End Try
    End Sub

    '<func>
    Friend Function f_CMDMgr_ControlDefinitions_OfAddin_Delete(Optional oAddinClientID As String = "",
                                                               Optional oRibbons As Inventor.ObjectCollection = Nothing,
                                                               Optional oRTabs As Inventor.ObjectCollection = Nothing,
                                                               Optional oRibbonPanels As Inventor.ObjectCollection = Nothing) As Boolean

        ' Each definition's controls are deleted first and the definition afterwards. Failures
        ' inside those helpers are swallowed. Only an exception escaping this loop returns False
        ' and skips the remaining entries.
        Try
            'Alle ControlDefinitions filtern die mit dem AddIn geladen wurden.
            Dim oCDefs As Dictionary(Of Inventor.ControlDefinition, Inventor.ObjectCollection) =
                                                f_CMDMgr_CommandControls_OfAddin_2(oAddinClientID)

            ' Nothing to remove counts as success.
            If f_List_CheckListIsNothingOrEmpty(oCDefs) Then Return True

            For Each oDefinition As KeyValuePair(Of Inventor.ControlDefinition, Inventor.ObjectCollection) In oCDefs

                ' Pumps UI messages before each definition, so the host can process earlier
                ' deletions.
                S_App_UserInterfaceManager_DoEvents()

                Dim oControlDefin As Inventor.ControlDefinition = oDefinition.Key
                Dim oControls As Inventor.ObjectCollection = oDefinition.Value

                ' Controls referencing the definition are removed before the definition itself.
                For Each oControl As Inventor.CommandControl In oControls
                    f_App_CommandControl_Delete(oControl)
                Next

                ' Runs even if some of the controls above could not be deleted.
                f_CMDMgr_ControlDefinition_Delete(oControlDefin)
            Next

            Return True

        Catch
            Err.Clear()
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Collects the control definitions whose client ID matches the given ID, defaulting to this
    ''' add-in's own client ID.
    ''' </summary>
    Friend Function f_CMDMgr_ControlDefinitions_OfAddin(Optional oAddinClientID As String = "") As Inventor.ObjectCollection

        If Not f_String_IsNotEmptyAndNotNothing(oAddinClientID) Then oAddinClientID = AddInClientID()
        ' Without any client ID no filtering is possible, so Nothing is returned.
        If Not f_String_IsNotEmptyAndNotNothing(oAddinClientID) Then Return Nothing

        ' Definitions that match are gathered in a fresh ObjectCollection.
        Dim oCDefs As Inventor.ObjectCollection = f_OBJColl_Create_New_OBJColl()

        Dim oControls As Inventor.ControlDefinitions = f_CMDMgr_ControlDefinitions()

        ' Returns Nothing, not an empty collection, when the definitions cannot be read.
        If oControls Is Nothing Then Return Nothing

        For Each oControl As Inventor.ControlDefinition In oControls
            ' Definitions without a readable client ID are skipped before the comparison.
            Dim oID As String = f_CMDMgr_ControlDefinition_ClientID(oControl)
            If Not f_String_IsNotEmptyAndNotNothing(oID) Then Continue For
            ' Only exact matches according to f_String_Compare_2Value are kept.
            If Not f_String_Compare_2Value(oAddinClientID, oID, False) Then Continue For
            oCDefs.Add(oControl)
        Next

        ' The collection is passed to S_OBJColl_UpdateIfEmpty before it is returned.
        S_OBJColl_UpdateIfEmpty(oCDefs)

        Return oCDefs

    End Function


    '<func type="selfGenerated">
    '   <purpose>enumerates the CommandControls used by the input ControlDefinition.</purpose>
    '   <parameters>
    '       oDefinition: Defines the control to evaluate.
    '   </parameters>
    '</func>
    Friend Function f_UserInterfaceManager_AllReferencedControls(oDefinition As Inventor.ControlDefinition) As Inventor.ObjectCollection

        Try
            ' AllReferencedControls yields an enumerator. Its items are copied into an
            ' ObjectCollection so callers can iterate it like the other results here.
            Dim oControls As Inventor.CommandControlsEnumerator = f_App_UserInterfaceManager().AllReferencedControls(oDefinition)

            ' Any failure, including a Nothing definition, is reported as Nothing.
            Return f_OBJColl_CopyValuesFromOBJEnumsToObJColl(oControls)

        Catch
            Err.Clear()
        End Try

        Return Nothing

    End Function

#End Region


#End Region


End Class
