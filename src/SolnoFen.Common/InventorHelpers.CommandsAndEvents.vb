' Wraps Inventor command-manager, ribbon, application-event and iLogic calls for the partial
' helper class. Command-control lookups walk ribbons, then tabs, then panels, then controls, and
' build a dictionary from each control definition to the ribbon controls that show it, all through
' AddControlToMap. The event filters reduce an event to a Boolean by comparing its timing and, for
' document events, also the document type and whether it is the active document, mostly through
' MatchDocumentEvent. The iLogic helpers find the add-in, activate it when needed and call its
' Automation object late-bound. Most wrappers swallow COM exceptions and return Nothing, False or
' an empty value instead.
Option Explicit On

Imports System.Runtime.InteropServices
Imports Inventor
Imports stdole

Partial Friend Class InventorHelpers


#Region "CommandManager"

#Region "Commadcontrol properties & values allback"
    ''' <summary>
    ''' Builds the definition-to-controls map starting from the add-in's own control definitions
    ''' rather than from the ribbons. The client ID falls back to AddInClientID(). It returns
    ''' Nothing when no ID or no definitions are found. It returns an empty dictionary when
    ''' definitions exist but none is referenced by any control, because those definitions are
    ''' skipped.
    ''' </summary>
    Friend Function f_CMDMgr_CommandControls_OfAddin_2(Optional ByVal oAddinClientID As String = "" _
                                                     ) As Dictionary(Of ControlDefinition, ObjectCollection)
        If Not f_String_IsNotEmptyAndNotNothing(oAddinClientID) Then oAddinClientID = AddInClientID()
        If Not f_String_IsNotEmptyAndNotNothing(oAddinClientID) Then Return Nothing
        Dim oCMDControls As New Dictionary(Of ControlDefinition, ObjectCollection)
        Dim oObjColl As ObjectCollection
        Dim oControlDefCol As ObjectCollection
        Dim oControlDef As ControlDefinition
        oObjColl = f_CMDMgr_ControlDefinitions_OfAddin(oAddinClientID)
        If f_OBJColl_IsNothingOrEmpty(oObjColl) Then Return Nothing
        For Each oControlDef In oObjColl
            oControlDefCol = f_UserInterfaceManager_AllReferencedControls(oControlDef)
            If f_OBJColl_IsNothingOrEmpty(oControlDefCol) Then Continue For
            oCMDControls.Add(oControlDef, oControlDefCol)
        Next
        Return oCMDControls
    End Function
    ''' <summary>
    ''' Scans every command control on the given ribbons and keeps those whose definition, or a
    ''' child's definition, has the add-in's client ID. A ribbon with three tabs of two panels each
    ''' means six panels are walked, and every control in each panel is tested. The result is never
    ''' Nothing once a client ID is available, though it can be empty.
    ''' </summary>
    Friend Function f_CMDMgr_CommandControls_OfAddin(Optional ByVal oAddinClientID As String = "" _
                                               , Optional ByVal oRibbons As ObjectCollection = Nothing _
                                               , Optional ByVal oRTabs As ObjectCollection = Nothing _
                                               , Optional ByVal oRibbonPanels As ObjectCollection = Nothing _
                                ) As Dictionary(Of ControlDefinition, ObjectCollection)
        If Not f_String_IsNotEmptyAndNotNothing(oAddinClientID) _
            Then oAddinClientID = AddInClientID()
        If Not f_String_IsNotEmptyAndNotNothing(oAddinClientID) _
               Then Return Nothing
        Dim oCMDControls As New Dictionary(Of ControlDefinition, ObjectCollection)
        Dim oControlDef As CommandControl
        Dim oChildControl As CommandControl
        Dim oCDefName As String
        Dim oFound As Boolean
        ' With no ribbons passed in, all ribbons of the user interface manager are copied into an
        ' ObjectCollection, so the same loop serves both cases.
        If f_OBJColl_IsNothingOrEmpty(oRibbons) Then
            oRibbons = f_OBJColl_CopyValuesFromOBJEnumsToObJColl(f_App_UserInterfaceManager.Ribbons)
        End If
        For Each oRibbon As Ribbon In oRibbons
            For Each oTab As RibbonTab In oRibbon.RibbonTabs
                For Each oRibbonPanel As RibbonPanel In oTab.RibbonPanels
                    For Each oControlDef In oRibbonPanel.CommandControls
                        oCDefName = ""
                        ' Any exception while reading this control's definition is discarded, and
                        ' the control's children are still examined afterwards.
                        Try
                            If oControlDef.ControlDefinition IsNot Nothing Then
                                oCDefName = oControlDef.ControlDefinition.ClientId
                                If f_String_Compare_2Value(oAddinClientID, oCDefName, False) Then
                                    Call Me.AddControlToMap(oCMDControls, oControlDef, _
                                                            oControlDef.ControlDefinition)
                                End If
                            End If
                        Catch
                        End Try
                        ' Child controls are checked for popups and similar containers. The first
                        ' matching child is filed under the parent control, so the container
                        ' itself is listed for that definition. Any later matching children are
                        ' filed under themselves. Example: popup P holds children A and B, both
                        ' from the add-in; A's definition maps to P and B's definition maps to B.
                        ' oFound is reset for each parent.
                        If oControlDef.ChildControls Is Nothing Then Continue For
                        oFound = False
                        For Each oChildControl In oControlDef.ChildControls
                            Try
                                If oChildControl.ControlDefinition IsNot Nothing Then
                                    Dim oChildName As String = oChildControl.ControlDefinition.ClientId
                                    If f_String_Compare_2Value(oAddinClientID, oChildName, False) Then
                                        If Not oFound Then
                                            Call Me.AddControlToMap(oCMDControls, oControlDef, _
                                                                    oChildControl.ControlDefinition)
                                            oFound = True
                                        Else
                                            Call Me.AddControlToMap(oCMDControls, oChildControl, _
                                                                    oChildControl.ControlDefinition)
                                        End If

                                    End If
                                End If
                            Catch
                            End Try
                        Next
                    Next
                Next
            Next
        Next
        Return oCMDControls
    End Function
    ''' <summary>
    ''' Appends the control to the collection already stored for the definition, or creates a
    ''' one-item collection and adds a new key. When no definition is passed, the control's own
    ''' definition is used as the key. Any exception is discarded, so a failed insert just leaves
    ''' that control out of the map. Callers ignore the Boolean result.
    ''' </summary>
    Private Function AddControlToMap(ByRef oCMDControls As Dictionary(Of ControlDefinition, ObjectCollection) _
                                         , ByVal oControlCdef As CommandControl _
                                         , ByVal oControlDefinition As ControlDefinition _
                                         ) As Boolean
        Try
            Dim oResult As ObjectCollection = Nothing
            If oControlDefinition Is Nothing Then oControlDefinition = oControlCdef.ControlDefinition
            If oCMDControls.TryGetValue(oControlDefinition, oResult) Then
                S_OBJColl_add_OBJ(oResult, oControlCdef)
            Else
                oResult = f_OBJColl_Create_New_OBJColl_AndAddItem(oControlCdef)
                oCMDControls.Add(oControlDefinition, oResult)
            End If
        Catch
            Err.Clear()
        End Try
    End Function
    ''' <summary>
    ''' Returns the definition's ClientId, or String.Empty when reading it throws. A Nothing
    ''' argument also lands here, through the NullReferenceException.
    ''' </summary>
    Friend Function f_CMDMgr_ControlDefinition_ClientID(ByVal oTControlDefinition As ControlDefinition) As String
        Try
            Return oTControlDefinition.ClientId
        Catch
            Err.Clear()

        End Try
        Return String.Empty
    End Function
    ''' <summary>
    ''' Collects one icon collection per definition and skips any definition for which the icon
    ''' helper yields Nothing. An empty outcome is returned as Nothing, not as an empty list.
    ''' </summary>
    Friend Function f_CMDMgr_ControlDefinitions_StandardAndLargeIcons(ByVal oControlDefs As ObjectCollection) As List(Of ObjectCollection)
        Dim oResult As New List(Of ObjectCollection)
        Dim oControlDef As ControlDefinition
        Dim oIcons As ObjectCollection
        For Each oControlDef In oControlDefs
            oIcons = f_CMDMgr_ControlDefinition_Icons(oControlDef)
            If IsNothing(oIcons) Then Continue For
            oResult.Add(oIcons)
        Next
        If oResult.Count < 1 Then Return Nothing
        Return oResult
    End Function
    ''' <summary>
    ''' The standard icon is stored at position 1 and the large icon at position 2, the 1-based
    ''' layout that f_CMDMgr_ControlDefinition_ChangeIcons reads back. If reading StandardIcon
    ''' throws, nothing is added. If only LargeIcon throws, the collection keeps just the standard
    ''' icon.
    ''' </summary>
    Friend Function f_CMDMgr_ControlDefinition_Icons(ByVal oTControlDefinition As ControlDefinition _
                                    ) As ObjectCollection
        Dim oICons As ObjectCollection = f_OBJColl_Create_New_OBJColl()
        Try
            oICons.Add(oTControlDefinition.StandardIcon)
            oICons.Add(oTControlDefinition.LargeIcon)
        Catch
            Err.Clear()
        End Try
        S_OBJColl_UpdateIfEmpty(oICons)
        Return oICons
    End Function
    ''' <summary>
    ''' ControlDefinitions.Item throws for an unknown internal name; that exception is caught, so a
    ''' missing name yields Nothing.
    ''' </summary>
    Private Function FindControlDefinition(ByVal oControlDefinitionName As String _
                                    ) As ControlDefinition
        Dim oTCMDControls As Inventor.ControlDefinitions = f_CMDMgr_ControlDefinitions()
        If oTCMDControls Is Nothing Then Return Nothing
        Try
            Return oTCMDControls.Item(oControlDefinitionName)
        Catch : Err.Clear()
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Expects a 1-based collection holding the standard icon first and the large icon second. If
    ''' the standard icon is set but item 2 is missing or not an IPictureDisp, the standard icon
    ''' stays changed and False is returned.
    ''' </summary>
    Friend Function f_CMDMgr_ControlDefinition_ChangeIcons(ByRef oTControlDefinition As ControlDefinition _
                                    , ByVal oCDefIcons As ObjectCollection _
                                    ) As Boolean
        Try
            oTControlDefinition.StandardIcon = CType(oCDefIcons.Item(1), stdole.IPictureDisp)
            oTControlDefinition.LargeIcon = CType(oCDefIcons.Item(2), stdole.IPictureDisp)
            Return True
        Catch
            Err.Clear()
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Same assignment as the function above but reports nothing. A failure on the large icon still
    ''' leaves the already-set standard icon in place.
    ''' </summary>
    Friend Sub S_CMDMgr_ControlDefinition_ChangeIcons(ByRef oTControlDefinition As ControlDefinition _
                                    , ByRef oStIcon As IPictureDisp _
                                    , ByRef oLIco As IPictureDisp)
        Try
            oTControlDefinition.StandardIcon = oStIcon
            oTControlDefinition.LargeIcon = oLIco
        Catch
            Err.Clear()
        End Try
    End Sub
    ''' <summary>
    ''' After a successful Delete, the caller's variable is set to Nothing through ByRef, so it no
    ''' longer points at the removed definition. On failure, the variable is left untouched and
    ''' False is returned.
    ''' </summary>
    Friend Function f_CMDMgr_ControlDefinition_Delete(ByRef oControlDefinition As ControlDefinition _
                                     ) As Boolean
        Try
            oControlDefinition.Delete()
            oControlDefinition = Nothing
            Return True
        Catch
            Err.Clear()
        End Try
        Return False
    End Function
    ''' <summary>
    ''' A Nothing or empty active command name gives False without any comparison being made.
    ''' </summary>
    Friend Function f_CMDMgr_ActiveCommand_Compare(ByVal oTCommandName As String) As Boolean
        Dim oCmdName As String = f_CMDMgr_ActiveCommand()
        If Not f_String_IsNotEmptyAndNotNothing(oCmdName) Then Return False
        Try
            Return f_String_Compare_2Value(oCmdName, oTCommandName, False)
        Catch
            Err.Clear()
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Finds the panel by internal name within the tab, then the control by internal name within
    ''' that panel. Nothing is returned when either one is absent.
    ''' </summary>
    Friend Function f_App_RibbonTab_GetCommandControl(ByVal oTab As RibbonTab, _
                                                   ByVal oPanelIName As String, _
                                                   ByVal oCMD_IName As String) _
                                                   As CommandControl
        Dim oTPanel As RibbonPanel = f_App_RibbonPanel(oTab, False, oPanelIName, String.Empty, String.Empty, False)
        If oTPanel Is Nothing Then Return Nothing
        Return Me.FindCommandControl(oTPanel, oCMD_IName)
    End Function
    Private Function FindCommandControl(ByVal oTPanel As RibbonPanel, _
                                            ByVal oInternalName As String) _
                                            As CommandControl
        Try
            ' CommandControls.Item throws when no control has this internal name, which is turned
            ' into Nothing below.
            Return oTPanel.CommandControls.Item(oInternalName)
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

#End Region

#Region "ApplicationEvent_connection"
    ''' <summary>
    ''' Reads the event source from the shared application object and returns Nothing when that
    ''' access fails.
    ''' </summary>
    Friend Function f_App_ApplicationEvents() As ApplicationEvents
        Try
            Return QuaneRia.g_inventorApplication.ApplicationEvents
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function


    ''' <summary>
    ''' True only when the event's timing equals the requested one, which defaults to kAfter. For
    ''' example, a kBefore notification gives False unless kBefore is passed in. Context and
    ''' HandlingCode are not read or changed.
    ''' </summary>
    Friend Function m_Events_OnReady(ByVal BeforeOrAfter As EventTimingEnum, _
                                   ByVal Context As Inventor.NameValueMap, _
                                   ByRef HandlingCode As HandlingCodeEnum,
                           Optional ByVal oEventTiming As EventTimingEnum = EventTimingEnum.kAfter) As Boolean

        Try
            If BeforeOrAfter = oEventTiming Then Return True
        Catch
            Err.Clear()
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Same timing test as OnReady, but the default is kBefore, so without an argument only the
    ''' before-quit notification gives True.
    ''' </summary>
    Friend Function m_Events_OnQuit(ByVal BeforeOrAfter As EventTimingEnum, _
                                              ByVal Context As Inventor.NameValueMap, _
                                              ByRef HandlingCode As HandlingCodeEnum _
                                                 , Optional ByVal oEventTiming As Inventor.EventTimingEnum = EventTimingEnum.kBefore) As Boolean
        Try
            If BeforeOrAfter = oEventTiming Then
                Return True
            End If
        Catch
            Err.Clear()
        End Try
        Return False
    End Function
    ''' <summary>
    ''' The view object is not inspected; only the timing decides the result.
    ''' </summary>
    Friend Function m_Events_OnActivateView(ByVal oViewObject As Inventor.View, ByVal BeforeOrAfter As EventTimingEnum, _
                                   ByVal Context As Inventor.NameValueMap, _
                                   ByRef HandlingCode As HandlingCodeEnum,
                           Optional ByVal oEventTiming As EventTimingEnum = EventTimingEnum.kAfter) As Boolean
        Try
            If BeforeOrAfter = oEventTiming Then Return True
        Catch
            Err.Clear()
        End Try
        Return False
    End Function

#Region "<-filter creations"
    ''' <summary>
    ''' Open, close and save all forward to MatchDocumentEvent with the active-document check
    ''' switched on. FullDocumentName, Context and HandlingCode play no part.
    ''' </summary>
    Friend Function m_Events_OnOpenDocument(ByVal DocumentObject As Inventor._Document, ByVal FullDocumentName As String, ByVal BeforeOrAfter As EventTimingEnum, ByVal Context As Inventor.NameValueMap, ByRef HandlingCode As HandlingCodeEnum,
                           oEventTiming As Inventor.EventTimingEnum, Optional oTDocTypes As Inventor.DocumentTypeEnum() = Nothing) As Boolean
        Return MatchDocumentEvent(DocumentObject, BeforeOrAfter, oEventTiming, oTDocTypes, True)
    End Function
    Friend Function m_Events_OnCloseDocument(ByVal DocumentObject As Inventor._Document, ByVal FullDocumentName As String, ByVal BeforeOrAfter As EventTimingEnum, ByVal Context As Inventor.NameValueMap, ByRef HandlingCode As HandlingCodeEnum,
                           oEventTiming As Inventor.EventTimingEnum, Optional oTDocTypes As Inventor.DocumentTypeEnum() = Nothing) As Boolean
        Return MatchDocumentEvent(DocumentObject, BeforeOrAfter, oEventTiming, oTDocTypes, True)
    End Function
    Friend Function m_AppEvents_OnSaveDocument(ByVal DocumentObject As Inventor._Document, _
                                               ByVal BeforeOrAfter As EventTimingEnum,
                                               ByVal Context As Inventor.NameValueMap,
                                               ByRef HandlingCode As HandlingCodeEnum,
                           oEventTiming As Inventor.EventTimingEnum, Optional oTDocTypes As Inventor.DocumentTypeEnum() = Nothing) As Boolean
        Return MatchDocumentEvent(DocumentObject, BeforeOrAfter, oEventTiming, oTDocTypes, True)
    End Function
    ''' <summary>
    ''' Checks run in this order: timing, then document type, then the active document, and the
    ''' first failing check returns False. Example: timing matches and the types are
    ''' {kPartDocumentObject}, but the document is an assembly, so the result is False. An empty
    ''' type array, unlike Nothing, matches nothing and therefore gives False.
    ''' </summary>
    Private Function MatchDocumentEvent(ByVal DocumentObject As Inventor._Document, _
                                              ByVal BeforeOrAfter As EventTimingEnum, oEventTiming As Inventor.EventTimingEnum, oTDocTypes As Inventor.DocumentTypeEnum(), ByVal oCheckActiveDOc As Boolean) As Boolean
        Try
            If BeforeOrAfter <> oEventTiming Then Return False
            Dim isTHeRightType As Boolean = False
            If oTDocTypes IsNot Nothing Then
                For Each oType As DocumentTypeEnum In oTDocTypes
                    If oType = f_Doc_Type(DocumentObject) Then
                        isTHeRightType = True
                        Exit For
                    End If

                Next
                If isTHeRightType = False Then Return False

            End If
            ' Without the active-document check, the result is True once the timing matched and
            ' either no type list was given or the type matched.
            If Not oCheckActiveDOc Then Return True
            ' If the event document is not the active one, execution falls through to the final
            ' False.
            Dim oActiveDOc As Document = f_Document_ActiveDocument()
            If f_is_the_Same_Doc(DocumentObject, oActiveDOc) = True Then Return True
        Catch
            Err.Clear()
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Passes False for the active-document check, so any document whose timing and type match
    ''' qualifies, even when it is not the active document.
    ''' </summary>
    Friend Function f_m_AppEvents_OnActivateDocument(ByVal DocumentObject As Inventor.Document, ByVal BeforeOrAfter As EventTimingEnum, ByVal Context As Inventor.NameValueMap, ByRef HandlingCode As HandlingCodeEnum,
                           oEventTiming As Inventor.EventTimingEnum, Optional oTDocTypes As Inventor.DocumentTypeEnum() = Nothing) As Boolean
        Return MatchDocumentEvent(DocumentObject, BeforeOrAfter, oEventTiming, oTDocTypes, False)
    End Function
#End Region
#End Region

#Region "iLogic_Plugin"
    Friend Function f_Application_iLogic_Addin() As Inventor.ApplicationAddIn
        Return f_Application_Plugin("")
    End Function
    ''' <summary>
    ''' Returns the iLogic Automation object, activating the add-in first if it is inactive. The
    ''' result is Nothing when the add-in is not found or activation fails.
    ''' </summary>
    Friend Function f_Application_ilogic_automation() As Object
        Dim oApp As Inventor.ApplicationAddIn = Me.f_Application_iLogic_Addin()
        If Not Me.EnsureAddInActive(oApp) Then Return Nothing
        Return Me.f_Application_Plugin_automation(oApp)
    End Function
    ''' <summary>
    ''' The result lists the configured external rule file names first, then every .txt or .iLogicVb
    ''' file found in each external rule directory, in directory order. When no directories are
    ''' configured, only the file names are returned, which may be an empty list.
    ''' </summary>
    Friend Function f_Application_ilogic_listOfAllExternalRules() As List(Of String)
        Dim oResult As New List(Of String)
        Dim oTempResult As List(Of String)
        Dim oHasDefaultRule As String() = Me.GetExternalRuleFileNames
        If oHasDefaultRule IsNot Nothing Then S_List_Add_strings_to_list(oResult, oHasDefaultRule)
        Dim oILogDirectories As String() = Me.f_Application_iLogic_Ext_Directiories
        If oILogDirectories Is Nothing Then Return oResult

        oTempResult = New List(Of String)
        Dim allExtensions As String() = {".txt", ".iLogicVb"}
        For Each oiLCdirectory As String In oILogDirectories
            oTempResult.Clear()
            oTempResult = Me.f_Get_Files_from_folder(oiLCdirectory, True, allExtensions)
            If oTempResult.Count > 0 Then
                ' The temporary list's contents are appended before the next directory replaces
                ' that list.
                Dim oTRes As String() = New String(oTempResult.Count - 1) {}
                oTempResult.CopyTo(oTRes)
                oResult.AddRange(oTRes)
            End If
        Next
        Return oResult
    End Function
    ''' <summary>
    ''' Any exception from iLogicOptions is discarded, and Nothing is returned instead.
    ''' </summary>
    Friend Function f_Application_iLogic_Ext_Directiories() As String()
        Try
            Return QuaneRia.g_inventorApplication.iLogicOptions.ExternalRuleDirectories
        Catch
        End Try
        Return Nothing
    End Function
    Private Function GetExternalRuleFileNames() As String()
        Try
            Return QuaneRia.g_inventorApplication.iLogicOptions.ExternalRuleFileNames
        Catch
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' There is no Nothing check here; f_Application_ilogic_automation calls it only after
    ''' EnsureAddInActive has confirmed the add-in.
    ''' </summary>
    Friend Function f_Application_Plugin_automation(ByVal oAddin As ApplicationAddIn) As Object
        Return oAddin.Automation
    End Function

    ''' <summary>
    ''' run an ilogic rule
    ''' </summary>
    Friend Sub S_Application_iLogic_Run_rules(ByVal oTDoc As Inventor.Document, ByVal oInternal As Boolean _
                                                      , ByVal oRuleName() As String)

        ' Returns silently when iLogic is unavailable. Otherwise the rules run in array order, and
        ' because each failure is swallowed in RunILogicRule, later rules still run. The rule-name
        ' array must not be Nothing, since For Each over Nothing throws outside any Try.
        Dim oILogicAutomation As Object = f_Application_ilogic_automation()
        If oILogicAutomation Is Nothing Then
            Return
        End If


        For Each s As String In oRuleName
            Call RunILogicRule(oILogicAutomation, oInternal, oTDoc, s)
        Next


    End Sub
    ''' <summary>
    ''' Both calls are late-bound on Object. An internal rule runs by name alone, with no document
    ''' argument. An external rule is run on oTDoc. Exceptions are discarded, so a missing or
    ''' failing rule gives no signal.
    ''' </summary>
    Private Sub RunILogicRule(ByVal oILogicAutomation As Object, _
                                               ByVal oInternal As Boolean, _
                                               ByVal oTDoc As Inventor.Document,
                                               ByVal oRuleName As String)
        If oInternal Then
            Try
                oILogicAutomation.RunRule(oRuleName)
            Catch
            End Try
        Else
            Try

                oILogicAutomation.RunExternalRuleOnDoc(oTDoc, oRuleName)

            Catch
            End Try
        End If

    End Sub
    ''' <summary>
    ''' Activates the add-in only when it is currently inactive and then reports whether activation
    ''' succeeded. An add-in that is already active gives True right away.
    ''' </summary>
    Private Function EnsureAddInActive(ByVal oApp As Inventor.ApplicationAddIn) As Boolean
        If oApp Is Nothing Then Return False
        If oApp.Activated = False Then
            Return SetAddInActivation(oApp, True)
        End If
        Return True
    End Function
    ''' <summary>
    ''' When Activate or Deactivate throws, the function ends without a Return statement, so it
    ''' yields the Boolean default, False.
    ''' </summary>
    Private Function SetAddInActivation(ByRef oApp As Inventor.ApplicationAddIn _
                                    , ByVal oNewStatus As Boolean) As Boolean
        Try
            If oNewStatus Then
                oApp.Activate()
            Else : oApp.Deactivate()
            End If
            Return True
        Catch
        End Try
    End Function

#End Region

#Region "Actions"
    ''' <summary>
    ''' This getter has no Try, so a failing application reference throws to the caller; every shown
    ''' caller wraps the call in Try.
    ''' </summary>
    Private Function GetCommandManager() As Inventor.CommandManager
        Return QuaneRia.g_inventorApplication.CommandManager
    End Function
    ''' <summary>
    ''' Looks up a built-in command by internal name and executes it through
    ''' S_App_CommandManager_ControlDefinition_Excute. An unknown name throws inside Item, and that
    ''' exception is swallowed with the rest.
    ''' </summary>
    Friend Sub S_App_CommandManager_AssemblyBillOfMaterialsCmd()
        Try
            Dim oControldef As ControlDefinition = GetCommandManager.ControlDefinitions.Item("AssemblyBillOfMaterialsCmd")
            If oControldef Is Nothing Then Return
            Call S_App_CommandManager_ControlDefinition_Excute(oControldef, True, True)
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Returns whatever PickWithCancel yields, or Nothing when it throws.
    ''' </summary>
    Friend Function f_App_CommandManager_Pick(ByVal oFilter As SelectionFilterEnum, ByVal oText As String) As Object
        Try
            Return Me.PickWithCancel(oFilter, oText)
        Catch
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Repeats single picks, numbering each prompt as "1 text", "2 text" and so on, and pumps UI
    ''' events before each one. The loop stops at the first Nothing, for example a cancel. Each pick
    ''' must convert to T, because a failed CType throws and is not caught here.
    ''' </summary>
    Friend Function f_App_CommandManager_MultiPick(Of T)(ByVal oFilter As SelectionFilterEnum, ByVal oText As String) As List(Of T)
        Dim oResult As List(Of T) = Me.f_List_CreateNewList(Of T)
        Dim Count As Integer = 1
        Do
            QuaneRia.GuiFactory.S_App_UserInterfaceManager_DoEvents()
            ' Goes through the shared GuiFactory instance rather than Me, so the pick runs on that
            ' object.
            Dim oTemp As Object = QuaneRia.GuiFactory.f_App_CommandManager_Pick(oFilter, Count.ToString + " " + oText)
            If oTemp Is Nothing Then Exit Do
            f_List_Add(oResult, CType(oTemp, T), True)
            Count += 1
        Loop
        Return oResult
    End Function

    Friend Sub S_App_CommandManager_LookAtSelectedCMD()
        Try
            Dim oControldef As ControlDefinition = GetCommandManager.ControlDefinitions.Item("AppLookAtSelectedCmd")
            If oControldef Is Nothing Then Return
            Call S_App_CommandManager_ControlDefinition_Excute(oControldef, True, True)
        Catch
        End Try
    End Sub
    Friend Sub S_App_CommandManager_AppZoomAll()
        Try
            Dim oControldef As ControlDefinition = GetCommandManager.ControlDefinitions.Item("AppZoomAllCmd")
            If oControldef Is Nothing Then Return
            Call S_App_CommandManager_ControlDefinition_Excute(oControldef, True, True)
        Catch : Err.Clear()
        End Try
    End Sub
    Friend Sub S_App_CommandManager_CancelCmd()
        Try
            Dim oControldef As ControlDefinition = GetCommandManager.ControlDefinitions.Item("AppCancelCmd")
            If oControldef Is Nothing Then Return
            Call S_App_CommandManager_ControlDefinition_Excute(oControldef, True, True)
        Catch : Err.Clear()
        End Try
    End Sub
    ''' <summary>
    ''' Unlike the other command wrappers, this one passes both execute flags through from the
    ''' caller, each defaulting to True.
    ''' </summary>
    Friend Sub S_App_CommandManager_BendingMachineCmd(Optional ByVal oEX2 As Boolean = True, _
                                                      Optional ByVal oSync As Boolean = True)
        Try
            Dim oControldef As ControlDefinition = GetCommandManager.ControlDefinitions.Item("BrakePressCmd")
            If oControldef Is Nothing Then Return
            Call S_App_CommandManager_ControlDefinition_Excute(oControldef, oEX2, oSync)
        Catch : Err.Clear()
        End Try
    End Sub
    Friend Sub S_App_CommandManager_AppCopyCmd()
        Try
            Dim oControldef As ControlDefinition = GetCommandManager.ControlDefinitions.Item("AppCopyCmd")
            If oControldef Is Nothing Then Return
            Call S_App_CommandManager_ControlDefinition_Excute(oControldef, True, True)
        Catch : Err.Clear()
        End Try
    End Sub
    ''' <summary>
    ''' Calls the command manager directly, and any failure is discarded.
    ''' </summary>
    Friend Sub S_App_CommandManager_ClearPrivateEvents()
        Try
            GetCommandManager().ClearPrivateEvents()
        Catch : Err.Clear()
        End Try
    End Sub
    Friend Sub S_App_CommandManager_StopActiveCommand()
        Try
            GetCommandManager().StopActiveCommand()
        Catch : Err.Clear()
        End Try
    End Sub
    Friend Sub S_App_CommandManager_DoSelect(ByVal oEntity As Object)
        Try
            GetCommandManager().DoSelect(oEntity)
        Catch : Err.Clear()
        End Try
    End Sub
    Friend Sub S_App_CommandManager_SketchCopyCmd()
        Try
            Dim oControldef As ControlDefinition = GetCommandManager.ControlDefinitions.Item("SketchCopyCmd")
            If oControldef Is Nothing Then Return
            Call S_App_CommandManager_ControlDefinition_Excute(oControldef, True, True)
        Catch : Err.Clear()
        End Try
    End Sub
#End Region
#End Region

End Class
