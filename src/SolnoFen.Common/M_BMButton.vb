' Places two button definitions on an Inventor ribbon panel, starts a licence manager either
' in-process or as an external program, and keeps an in-memory list of add-in records whose
' enabled flag drives balloon tips and an icon swap on the add-in's commands.
' f_Check_if_BM_Button_is_Already_Added creates or re-reads the buttons. The button handlers call
' f_Start_BMLicenser or RunApManagerAction(4). RunApManagerAction dispatches by code to routines
' that find, add or replace tuples in oAdd_ins_TList, and most of those end in
' baM_Check_CMDS_BM_Licensing_and_Update_for_Max_3T_Retries, which swaps the command icons. State
' is shared through module-level fields, chiefly oAdd_ins_TList and the latched flags
' baP_App_Connection_Check, baA_BM_Addin_Add_in_Already_Added, tRating_Status_Notified_toUI and
' baOrg_Std_Icons_Saved, so call order changes results.
Imports Inventor
Imports stdole

Partial Friend Module M_BMButton
#Region "Consts, Structs, Enums"
    ''' <summary>
    ''' Four values that mark the special record: an input array equal to this one, element by
    ''' element, is stored under element 2 as its key instead of the caller's ID.
    ''' </summary>
    Dim baBAdd_ins_Only_Values_Define() As String = {StringLookup.GetString(-703961800), StringLookup.GetString(-703961823), StringLookup.GetString(-703978530), StringLookup.GetString(-703961640)}
    ''' <summary>
    ''' baM_Params, baM_Uni_Params and baM_Locs are read in parallel, with index 0 for button 1 and
    ''' index 1 for button 2; baM_Uni_Params(1) is also the key used to find button 2 among a
    ''' panel's CommandControls.
    ''' </summary>
    Dim baM_Params() As String = {StringLookup.GetString(-703961650), StringLookup.GetString(-703961602)}
    Dim baM_Uni_Params() As String = {StringLookup.GetString(-703961613), StringLookup.GetString(-703961632)}
    Dim baM_Locs() As String = {StringLookup.GetString(-703961716), StringLookup.GetString(-703961602)}
    ''' <summary>
    ''' Panel names, read in parallel with baM_C; both have one element, so one panel is built.
    ''' </summary>
    Dim baP_ML() As String = {StringLookup.GetString(-703961613)}
    Dim baM_C() As String = {StringLookup.GetString(-703961650)}
#End Region
#Region "Props"
    Dim baA_App_Events As ApplicationEvents
    Dim baButtonA As ButtonDefinition
    Dim baButtonB As ButtonDefinition

    Friend oCheckToUpdateUponLaunch As Boolean
    Friend oImPAddinName As String
    Friend oPlugin_location As String
    Friend oGBMLocation As String
    ''' <summary>
    ''' Each record holds Item1 = value array, Item2 = lookup key, Item3 = enabled flag, and Item4 =
    ''' extras, where element 0 is parsed as an integer rating and element 1 as a boolean status.
    ''' Tuples are immutable, so a change removes the record and appends a new one.
    ''' </summary>
    Friend oAdd_ins_TList As New List(Of Tuple(Of String(), String, Boolean, String()))


    Friend oPreviousLocation As String
    Friend oPluginFolderName As String

    Friend oLogCHK() As String
    ''' <summary>
    ''' Only indexes 2, 10 and 15 are read in this module, by
    ''' baM_Check_CMDS_BM_Licensing_and_Update.
    ''' </summary>
    Friend Messages() As String = {StringLookup.GetString(-703962761), StringLookup.GetString(-703961689), StringLookup.GetString(-703960464), StringLookup.GetString(-703960565), StringLookup.GetString(-703960544), StringLookup.GetString(-703960323), StringLookup.GetString(-703960438), StringLookup.GetString(-703960411), StringLookup.GetString(-703960207), StringLookup.GetString(-703960317), StringLookup.GetString(-703960275), StringLookup.GetString(-703960118), StringLookup.GetString(-703960152), StringLookup.GetString(-703960989), StringLookup.GetString(-703961042), StringLookup.GetString(-703960841)}
    ''' <summary>
    ''' Internal names of commands that keep their icons during the swap; it is replaced only when a
    ''' non-null list is passed to RunApManagerAction.
    ''' </summary>
    Dim baBal_List As List(Of String) = Nothing
    ''' <summary>
    ''' Makes the balloon-tip removal in baM_BM_AP_Mgr_Set_BMisInteractive_Mode_To_RelEnabledOnce
    ''' run once per session.
    ''' </summary>
    Dim baP_LM_Interactive_Not_Added As Boolean = False
    Dim baA_BM_Addin_Add_in_Already_Added As Boolean
    ''' <summary>
    ''' Latches to True after the first successful connectivity check and is never set back to False
    ''' here.
    ''' </summary>
    Dim baP_App_Connection_Check As Boolean
    Dim baA_BM_ClientID As String
    ''' <summary>
    ''' Counts enabled licence checks; at 150 it resets to 0 and triggers a full refresh.
    ''' </summary>
    Dim oCChecked_Value_Every_Time As Integer
    ''' <summary>
    ''' Stops the low-rating balloon from repeating until action 4 clears it.
    ''' </summary>
    Dim tRating_Status_Notified_toUI As Boolean
    ''' <summary>
    ''' Relative path joined to a location folder to form the executable started by the external
    ''' launch.
    ''' </summary>
    Dim baSPath As String = StringLookup.GetString(-703978735)
    Dim baOCollColl As New List(Of ObjectCollection)
    ''' <summary>
    ''' Starts True, so an early icon swap asking for True does nothing and only a request for False
    ''' applies the replacement icons first.
    ''' </summary>
    Dim baOrg_Std_Icons_Saved As Boolean = True
    Dim baOCtrl_Defs As ObjectCollection
#End Region
#Region "Control Defintions"
    ''' <summary>
    ''' The property wrappers let the definitions be passed where a variable is expected; if a
    ''' GuiFactory parameter is ByRef, VB writes the new value back through the setter.
    ''' </summary>
    Private Property baM_Button_Control_Definition_1 As ButtonDefinition
        Get
            Return baButtonA
        End Get
        Set(value As ButtonDefinition)
            baButtonA = value
        End Set
    End Property
    Private Property baM_Button_Control_Definition_2 As ButtonDefinition
        Get
            Return baButtonB
        End Get
        Set(value As ButtonDefinition)
            baButtonB = value
        End Set
    End Property
#End Region
#Region "TOGGLE Methods"
    ''' <summary>
    ''' Finds button 2 on the panel and runs its definition with Execute2(False), which does not
    ''' wait; its OnExecute handler then runs action 4. A missing panel makes the indexing throw,
    ''' and the method returns False.
    ''' </summary>
    Friend Function f_DeactivateAdd_ins() As Boolean
        Dim CDef As CommandControls
        CDef = baM_Button_CommandControls()
        Try
            Dim CCtrl As CommandControl
            CCtrl = CDef(baM_Uni_Params(1))
            CCtrl.ControlDefinition.Execute2(False)
            Return True
        Catch
            Err.Clear()
        End Try
        Return False
    End Function
#End Region
#Region "PPanel, Button, Add Methods"
    ''' <summary>
    ''' Ensures the buttons exist. It pumps UI events and prepares, then probes the panel. If the
    ''' panel is missing it creates both definitions and the panel, pumps events again and probes
    ''' once more, so it returns Nothing only when creation also failed. If the panel exists, only
    ''' definition 2 is re-read from its control.
    ''' </summary>
    Friend Function f_Check_if_BM_Button_is_Already_Added(ByRef oControlDefs As ControlDefinitions, oSmallIcon As IPictureDisp, oLargeIcon As IPictureDisp) As CommandControls
        GuiFactory.S_App_UserInterfaceManager_DoEvents()
        baM_Button_Prepare()
        Dim CS As CommandControls = baM_Button_CommandControls()
        If CS Is Nothing Then
            baM_Button_AddToCDefs(oControlDefs, oSmallIcon, oLargeIcon, StringLookup.GetString(-703960942), 43009)
            GuiFactory.S_App_UserInterfaceManager_DoEvents()
            CS = baM_Button_CommandControls()
        Else
            baM_Button_Read_Definition(CS)
        End If
        Return CS
    End Function
    ''' <summary>
    ''' Hands the quit event to GuiFactory and pumps UI events only when that call returns True.
    ''' </summary>
    Private Sub b_App_OnQuit(ByVal BeforeOrAfter As EventTimingEnum, ByVal Context As NameValueMap, ByRef HandlingCode As HandlingCodeEnum)
        If GuiFactory.m_Events_OnQuit(BeforeOrAfter, Context, HandlingCode, 4097) Then
            GuiFactory.S_App_UserInterfaceManager_DoEvents()
        End If
    End Sub
    ''' <summary>
    ''' Rebinds definition 2 from an existing panel control; a missing control or a failed cast
    ''' returns False.
    ''' </summary>
    Private Function baM_Button_Read_Definition(oCs As CommandControls) As Boolean
        Try
            baM_Button_Control_Definition_2 = CType(oCs(baM_Uni_Params(1)).ControlDefinition, ButtonDefinition)
            Return True
        Catch
            Err.Clear()
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Read-only probe: it asks for ribbon 0, then the tab and panel with the create flag False, so
    ''' any missing level or exception yields Nothing, which callers take to mean the buttons are
    ''' absent.
    ''' </summary>
    Private Function baM_Button_CommandControls() As CommandControls
        Try
            Dim RAPP As Ribbon = GuiFactory.f_App_Ribbon(0)
            If RAPP Is Nothing Then
                Return Nothing
            End If
            Dim RTab As RibbonTab = GuiFactory.f_App_RibbonTab(RAPP, False, StringLookup.GetString(-703960958), StringLookup.GetString(-703960913))
            If RTab Is Nothing Then
                Return Nothing
            End If
            Return GuiFactory.f_App_RibbonPanel(RTab, False, baP_ML(0), String.Empty, String.Empty, False).CommandControls
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Order matters: both definitions must exist before the panel adds them, and handlers are
    ''' attached last, so an exception in an earlier step leaves the buttons without handlers.
    ''' </summary>
    Private Sub baM_Button_AddToCDefs(ByRef oCDef As ControlDefinitions, oSm_Icon As IPictureDisp, oLrg_Icon As IPictureDisp, oTT As String, ByVal iCommandType As ButtonDisplayEnum)
        Try
            GuiFactory.S_App_Add_ButtonToControlDefs(oCDef, baM_Button_Control_Definition_1, baM_Params(0), baM_Uni_Params(0), baM_Locs(0), AddInClientID(), oSm_Icon, oLrg_Icon, oTT, iCommandType)
            GuiFactory.S_App_Add_ButtonToControlDefs(oCDef, baM_Button_Control_Definition_2, baM_Params(1), baM_Uni_Params(1), baM_Locs(1), AddInClientID(), oSm_Icon, oLrg_Icon, oTT, iCommandType)
            baM_Button_Create_Panel_and_Add_into_RIBB()
            ' Button 1 starts the licence manager; the hidden button 2, run by f_DeactivateAdd_ins, disables the add-ins.
            AddHandler baM_Button_Control_Definition_1.OnExecute, AddressOf baM_App_Events_OnQuit
            AddHandler baM_Button_Control_Definition_2.OnExecute, AddressOf baM_App_Events_OnStartComplete
        Catch
            Err.Clear()
        End Try
    End Sub
    ''' <summary>
    ''' With bounds 0 To 0 the outer body runs once, for ribbon index 0. For each panel name it
    ''' creates, or fetches, the tab and panel with the create flag True and adds the buttons. The
    ''' per-panel Try keeps one failure from stopping the rest.
    ''' </summary>
    Private Sub baM_Button_Create_Panel_and_Add_into_RIBB()
        Dim I As Integer
        For I = 0 To 0
            Dim RIndex As Integer
            If I = 0 Then
                RIndex = 0
            ElseIf I = 1 Then
                RIndex = 1
            ElseIf I = 2 Then
                RIndex = 2
            ElseIf I = 3 Then
                RIndex = 3
            Else
                RIndex = 4
            End If
            Dim x As Integer
            Dim RP As RibbonPanel
            Dim RAPP As Ribbon = GuiFactory.f_App_Ribbon(RIndex)
            If RAPP IsNot Nothing Then
                For x = 0 To baP_ML.Length - 1
                    Try
                        RP = Nothing
                        Dim RTab As RibbonTab = GuiFactory.f_App_RibbonTab(RAPP, True, StringLookup.GetString(-703960958), StringLookup.GetString(-703960913))
                        ' baM_C(x) must have at least as many elements as baP_ML; an index past
                        ' its end throws and is swallowed for that panel.
                        RP = GuiFactory.f_App_RibbonPanel(RTab, True, baP_ML(x), baM_C(x), String.Empty, False)
                        If RP Is Nothing Then
                        Else
                            baM_Button_Add_Button_Into_Panel(RP)
                        End If
                    Catch
                        Err.Clear()
                    End Try
                Next
            End If
        Next
    End Sub
    ''' <summary>
    ''' Adds both definitions to the panel, styles button 1 as a large icon without text and hides
    ''' button 2; button 2 is hidden only when button 1 was added.
    ''' </summary>
    Private Sub baM_Button_Add_Button_Into_Panel(ByRef oRPanel As RibbonPanel)
        Dim CC1 As CommandControl = GuiFactory.f_App_RibbonPanel_AddButton(oRPanel, baM_Button_Control_Definition_1, False, True, String.Empty, False)
        Dim CC2 As CommandControl = GuiFactory.f_App_RibbonPanel_AddButton(oRPanel, baM_Button_Control_Definition_2, False, True, String.Empty, False)
        If CC1 IsNot Nothing Then
            GuiFactory.S_App_CommandControl_LargeICon(CC1, True)
            GuiFactory.S_App_CommandControl_ShowText(CC1, False)
            If CC2 IsNot Nothing Then
                CC2.Visible = False
            End If
        End If
    End Sub
#End Region
#Region "APPEvents"
    ''' <summary>
    ''' Wired as button 1's OnExecute handler. A False result from the licenser start shows a plain,
    ''' non-silent balloon.
    ''' </summary>
    Private Sub baM_App_Events_OnQuit(ByVal Context As NameValueMap)
        If f_Start_BMLicenser(String.Empty, String.Empty) = False Then
            baM_Check_License_and_Update_CMD_create_Baloon_tip(StringLookup.GetString(-703960922), False, False)
        End If
    End Sub
    ''' <summary>
    ''' Wired as button 2's OnExecute handler; it runs action 4, which disables enabled records and
    ''' reloads from the client-ID record.
    ''' </summary>
    Private Sub baM_App_Events_OnStartComplete(ByVal Context As NameValueMap)
        RunApManagerAction(4, Nothing)
    End Sub
    ''' <summary>
    ''' Looks up an open WinForms form by name; FormCollection.Item returns Nothing when no form has
    ''' that name, and any exception also gives Nothing.
    ''' </summary>
    Private Function baM_Event_Forms_Check() As System.Windows.Forms.Form
        Dim oOPEN_FORMS As System.Windows.Forms.FormCollection = System.Windows.Forms.Application.OpenForms
        Dim oFORM As System.Windows.Forms.Form = Nothing
        Try
            oFORM = oOPEN_FORMS.Item(StringLookup.GetString(-703960736))
            If oFORM IsNot Nothing Then
                Return oFORM
            End If
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
#End Region
#Region "BM-Licenser"
    ''' <summary>
    ''' Returns True without launching when a licenser process or form is already present. When not
    ''' connected, it tries the external program first and, if that fails, the in-process start with
    ''' empty arguments. When connected, it tries in-process first and then external. Example:
    ''' offline with no external start → Start_BM("","") → internal → on failure External("","")
    ''' falls back to oGBMLocation or oPlugin_location.
    ''' </summary>
    Friend Function f_Start_BMLicenser(Optional oTLocation As String = "", Optional oCMD As String = "") As Boolean
        If baM_Start_BMLicenser_Check_if_LicMgr_Can_Work() = False Then
            Return True
        End If
        If baP_App_Connection_Check = False Then
            baM_Check_If_Inventor_Instance_Can_connect_to_App()
        End If
        ' An empty location becomes the active plugin path before either launch branch runs.
        If GuiFactory.f_String_IsNotEmptyAndNotNothing(oTLocation) = False Then
            oTLocation = GuiFactory.f_Active_Plugin_Path()
        End If
        If baP_App_Connection_Check = False Then
            If baM_Start_BMLicenser_Start_BM_External(oTLocation, oCMD) = False Then
                Return baM_Start_BMLicenser_Start_BM(String.Empty, String.Empty)
            End If
        Else
            Return baM_Start_BMLicenser_Start_BM(oTLocation, oCMD)
        End If
        Return True
    End Function
#Region "1. Check is BM LicMgr can be Worked."
    ''' <summary>
    ''' True only when the process lookup returns Nothing and no matching form is open; either one
    ''' present blocks a new launch.
    ''' </summary>
    Private Function baM_Start_BMLicenser_Check_if_LicMgr_Can_Work() As Boolean
        Dim aProcessArray As Process() = GuiFactory.f_Process_Get_Process(StringLookup.GetString(-703960816))
        Dim oForm As System.Windows.Forms.Form = baM_Event_Forms_Check()
        If (aProcessArray Is Nothing) And (oForm Is Nothing) Then
            Return True
        End If
        Return False
    End Function
#End Region
#Region "To Start BM Interactive"
    ''' <summary>
    ''' In-process start first; any failure, thrown or returned, falls through to the external
    ''' launch with the same arguments.
    ''' </summary>
    Private Function baM_Start_BMLicenser_Start_BM(oTLocation As String, oCMD As String) As Boolean
        Try
            If baM_Start_BMLicenser_Start_BM_Internal() Then
                Return True
            End If
        Catch
            Err.Clear()
        End Try
        Return baM_Start_BMLicenser_Start_BM_External(oTLocation, oCMD)
    End Function
    ''' <summary>
    ''' Uses the stored client ID, or AddInClientID() when that is empty, and reports False if the
    ''' licenser call throws.
    ''' </summary>
    Private Function baM_Start_BMLicenser_Start_BM_Internal() As Boolean
        Try
            Dim STARTID As String = baA_BM_ClientID
            If GuiFactory.f_String_IsNotEmptyAndNotNothing(baA_BM_ClientID) = False Then
                STARTID = AddInClientID()
            End If
            Licenser.S_Start_BMLicenserFromInternal(g_inventorApplication, STARTID)
            Return True
        Catch
            Err.Clear()
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Fills an empty location from oGBMLocation, then oPlugin_location, and gives up with False if
    ''' both are empty. CObj on the argument selects the Object overload, so this does not call
    ''' itself.
    ''' </summary>
    Private Function baM_Start_BMLicenser_Start_BM_External(oTLocation As String, oCMD As String) As Boolean
        If GuiFactory.f_String_IsNotEmptyAndNotNothing(oTLocation) = False Then
            If GuiFactory.f_String_IsNotEmptyAndNotNothing(oGBMLocation) Then
                oTLocation = oGBMLocation
            Else
                oTLocation = oPlugin_location
            End If
        End If
        If GuiFactory.f_String_IsNotEmptyAndNotNothing(oTLocation) = False Then
            Return False
        End If
        Return baM_Start_BMLicenser_Start_BM_External(oTLocation, CObj(oCMD))
    End Function
    ''' <summary>
    ''' Success means the process helper returned a non-Nothing process for the combined path.
    ''' </summary>
    Private Function baM_Start_BMLicenser_Start_BM_External(oTLocation As String, oCMD As Object) As Boolean
        If (GuiFactory.f_Process_Start_with_CMD(GuiFactory.f_Path_Combine(New String() {oTLocation, baSPath}), oCMD, False)) IsNot Nothing Then
            Return True
        End If
        Return False
    End Function
#End Region
#End Region
#Region "Add-in Management"
    ''' <summary>
    ''' Codes: 1 reload, 2 add, 3 set status, 4 disable and rating reload, 5 button probe, 6 run
    ''' button 2. Every call first stores the free-button list, waits for the application, and
    ''' checks connectivity, which can itself run action 4 once. Codes 4 and 6, unknown codes and
    ''' exceptions all return False.
    ''' </summary>
    Friend Function RunApManagerAction(oIn As Integer, oTVals() As String, Optional oTID As String = "", Optional oNewVal As Boolean = False, Optional oSilent As Boolean = False, Optional oTListOfFreeBtns As List(Of String) = Nothing) As Boolean
        Try
            baM_BM_AP_Mgr_Set_Free_Addin_btns(oTListOfFreeBtns)
            GuiFactory.f_App_Do_UntillAPPIsReady()
            baM_Check_If_Inventor_Instance_Can_connect_to_App()
            Dim I As Integer = oIn
            Select Case I
                Case 1
                    Return baM_BM_AP_Mgr_Reload_Register(oTVals, oTID, oNewVal, oSilent)
                Case 2
                    baM_BM_AP_Mgr_Set_BMisInteractive_Mode_To_RelEnabledOnce()
                    Return baM_BM_AP_Mgr_Add_Value_in_Register(oTVals, oTID, oNewVal, oSilent)
                Case 3
                    Return baM_BM_AP_Mgr_Set_Add_ins_Status_to_Register(oTVals, oTID, oNewVal, Nothing)
                Case 4
                    baM_BM_AP_Mgr_Set_BMisInteractive_Mode_To_Disabled()
                    baM_BM_AP_Mgr_Set_RatingCheck()
                Case 5
                    Return f_BM_LicMgr_CMDControls_Exists()
                Case 6
                    baM_BM_AP_Mgr_Execute_Always_Touch()
            End Select
        Catch
            Err.Clear()
        End Try
        Return False
    End Function
    ''' <summary>
    ''' A Nothing list keeps the previously stored one.
    ''' </summary>
    Private Sub baM_BM_AP_Mgr_Set_Free_Addin_btns(oTListOfFreeBtns As List(Of String))
        Try
            If oTListOfFreeBtns Is Nothing Then
                Exit Sub
            End If
            baBal_List = oTListOfFreeBtns
        Catch
            Err.Clear()
        End Try
    End Sub
    ''' <summary>
    ''' Calls ManageBalloonTip with add False and remove True, once for each ID, so both tips are
    ''' deleted; the flag then makes later calls return at once.
    ''' </summary>
    Private Function baM_BM_AP_Mgr_Set_BMisInteractive_Mode_To_RelEnabledOnce() As Boolean
        If (baP_LM_Interactive_Not_Added = True) Then
            Return True
        End If
        ManageBalloonTip(True, False, False, False, True)
        ManageBalloonTip(True, True, False, False, True)
        baP_LM_Interactive_Not_Added = True

        Return True
    End Function
    ''' <summary>
    ''' Returns the found record's enabled flag. After the record is checked and found enabled, the
    ''' counter rises; on the 150th such call it resets to 0, silently runs action 4, fetches the
    ''' record again and rechecks it, and still returns the first result.
    ''' </summary>
    Private Function baM_Check_License_and_Update_CMD(oVal() As String, oTID As String, oNewVal As Boolean) As Boolean
        Dim oBln As Boolean
        Dim oToBeCheckedValInTList As Tuple(Of String(), String, Boolean, String())
        ' This lookup can append a disabled record for oTID when none exists.
        oToBeCheckedValInTList = baM_BM_AP_Mgr_this_value_exists_already_in_Register_list_of_Tuples(oVal, oTID, False)

        oBln = False
        If oToBeCheckedValInTList IsNot Nothing Then
            oBln = baM_Check_CMDS_BM_Licensing_and_Update(oToBeCheckedValInTList, oNewVal)
        End If

        If oBln = False Then
            Return oBln
        Else
            oCChecked_Value_Every_Time = baM_Check_CMDS_BM_Licensing_and_Update_increase_count(oCChecked_Value_Every_Time)
            If oCChecked_Value_Every_Time < 150 Then
            Else
                oCChecked_Value_Every_Time = 0
                RunApManagerAction(4, oVal, oTID, False, True)
                oToBeCheckedValInTList = baM_BM_AP_Mgr_this_value_exists_already_in_Register_list_of_Tuples(oVal, oTID, True)
                If oToBeCheckedValInTList IsNot Nothing Then
                    baM_Check_CMDS_BM_Licensing_and_Update(oToBeCheckedValInTList, oNewVal)
                End If
            End If
            Return oBln
        End If
    End Function
    ''' <summary>
    ''' Shows balloons only when oNewVal is False and no rating balloon has been shown yet. A rating
    ''' of 0 or less picks message 2 when the status is True and message 15 otherwise. A rating from
    ''' 1 to 29 shows message 10 with the number, for example 12, and sets the notified flag. A
    ''' rating of 30 or more shows nothing. It returns the record's enabled flag either way.
    ''' </summary>
    Private Function baM_Check_CMDS_BM_Licensing_and_Update(oTuples As Tuple(Of String(), String, Boolean, String()), oNewVal As Boolean) As Boolean
        If oNewVal = False AndAlso tRating_Status_Notified_toUI = False Then
            ' True when the record's values equal the special array, which makes the balloon an
            ' error tip.
            Dim Balloonerr As Boolean = baM_BM_AP_Mgr_Set_Add_ins_Status_to_Register_Check_Default_Values_Availability(oTuples.Item1)
            Dim oSetup1 As String() = oTuples.Item4
            If oSetup1 IsNot Nothing Then
                Dim ORating_Str As String = oSetup1(0)
                Dim ORating As Integer
                If GuiFactory.f_String_ConvertTo_Integer(ORating_Str, ORating) Then
                    Dim oTStatus As String = oSetup1(1)
                    Dim OStatus_INT As Boolean
                    If GuiFactory.f_Convertable_to_Boolean(oTStatus, OStatus_INT) Then
                        If ORating <= 0 Then
                            If OStatus_INT Then
                                baM_Check_License_and_Update_CMD_create_Baloon_tip(Messages(2), Balloonerr, oNewVal)
                            Else
                                baM_Check_License_and_Update_CMD_create_Baloon_tip(Messages(15), Balloonerr, oNewVal)
                            End If
                        Else
                            If ORating < 30 Then
                                baM_Check_License_and_Update_CMD_create_Baloon_tip(Messages(10) & ORating & StringLookup.GetString(-703960770), Balloonerr, oNewVal)
                                tRating_Status_Notified_toUI = True
                            End If
                        End If
                    End If
                End If
            End If
        End If
        Return oTuples.Item3
    End Function
    ''' <summary>
    ''' Silent returns False without display. An error tip with minor text is tried first, and if it
    ''' cannot be built a plain tip is used instead.
    ''' </summary>
    Private Function baM_Check_License_and_Update_CMD_create_Baloon_tip(oText As String, oIsErr As Boolean, oSilent As Boolean) As Boolean
        If oSilent Then Return False
        Dim OMinor As String = String.Empty
        If oIsErr Then
            OMinor = StringLookup.GetString(-703961650)
        End If
        Try
            Dim BatP As BalloonTip = Nothing
            If oIsErr Then
                BatP = GuiFactory.f_App_UserInterfaceManager_BalloonTip(oText, OMinor, OMinor, True, String.Empty)
                If BatP Is Nothing Then
                Else
                    GuiFactory.S_App_UserInterfaceManager_DisplayBalloonTip(BatP)
                    Return True
                End If
            End If
            BatP = GuiFactory.f_App_UserInterfaceManager_BalloonTip(oText, String.Empty, String.Empty, True, String.Empty)
            If BatP Is Nothing Then
            Else
                GuiFactory.S_App_UserInterfaceManager_DisplayBalloonTip(BatP)
                Return True
            End If
        Catch
            Err.Clear()
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Does nothing when oMAPP is False. The ID depends on oTSIgnOut. The checks run in order:
    ''' remove first and return True, then add False returns True without display, then display when
    ''' oDisp is set.
    ''' </summary>
    Friend Function ManageBalloonTip(oMAPP As Boolean, oTSIgnOut As Boolean, Optional oTAdd As Boolean = True, Optional oDisp As Boolean = True, Optional oRemove As Boolean = False) As Boolean
        If oMAPP = False Then
            Return False
        End If
        Dim oIDName As String
        If oTSIgnOut = False Then
            oIDName = StringLookup.GetString(-703960784)
        Else
            oIDName = StringLookup.GetString(-703960616)
        End If
        Dim oBTL As BalloonTip = GuiFactory.f_App_UserInterfaceManager_BalloonTip(StringLookup.GetString(-703960640), StringLookup.GetString(-703961650), StringLookup.GetString(-703961650), oTAdd, oIDName)
        If oBTL Is Nothing Then
            Return False
        End If
        If oRemove Then
            GuiFactory.f_App_UserInterfaceManager_BalloonTip_Delete(oBTL)
            Return True
        End If
        If oTAdd = False Then
            Return True
        End If
        If oDisp Then
            GuiFactory.S_App_UserInterfaceManager_DisplayBalloonTip(oBTL)
        End If
        Return True
    End Function
    Private Function baM_Check_CMDS_BM_Licensing_and_Update_increase_count(oCount As Integer) As Integer
        Return oCount + 1
    End Function
    ''' <summary>
    ''' Action 2. It returns True early when the licence check or the existing record reports
    ''' enabled. Otherwise it tries enabling. If no special record was found, it launches the
    ''' licenser when enabling failed and oRegEit is False, then returns the icon-swap result.
    ''' Otherwise it re-checks the record and finally enables it with the True flag.
    ''' </summary>
    Private Function baM_BM_AP_Mgr_Add_Value_in_Register(oTVals() As String, oTID As String, oNewVal As Boolean, oRegEit As Boolean) As Boolean
        If baM_Check_License_and_Update_CMD(oTVals, oTID, False) Then
            Return True
        End If
        Dim oMatched_Tuple As Tuple(Of String(), String, Boolean, String())
        oMatched_Tuple = baM_BM_AP_Mgr_this_value_exists_already_in_Register_list_of_Tuples(oTVals, oTID, False)
        If oMatched_Tuple IsNot Nothing Then
            If oMatched_Tuple.Item3 Then
                Return True
            End If
        End If
        Dim baQ_Conn_Bln As Boolean = False
        baQ_Conn_Bln = baM_BM_AP_Mgr_Set_BMisInteractive_Mode_To_RelEnabled(oTVals, oTID, False, True)
        If baA_BM_Addin_Add_in_Already_Added = False Then
            If baQ_Conn_Bln = False And oRegEit = False Then
                f_Start_BMLicenser()
            End If
            Return baM_Check_CMDS_BM_Licensing_and_Update_for_Max_3T_Retries(baQ_Conn_Bln)
        End If
        oMatched_Tuple = baM_BM_AP_Mgr_this_value_exists_already_in_Register_list_of_Tuples(oTVals, oTID, False)
        If oMatched_Tuple IsNot Nothing Then
            If oMatched_Tuple.Item3 Then
                Return True
            End If
        End If
        Return baM_Check_CMDS_BM_Licensing_and_Update_for_Max_3T_Retries(baM_BM_AP_Mgr_Set_BMisInteractive_Mode_To_RelEnabled(oTVals, oTID, True, oRegEit))
    End Function
    ''' <summary>
    ''' Walks the list by index and sets each enabled record it reaches to disabled, then allows the
    ''' rating balloon again.
    ''' </summary>
    Private Function baM_BM_AP_Mgr_Set_BMisInteractive_Mode_To_Disabled() As Boolean
        Try
            For I As Integer = 0 To oAdd_ins_TList.Count - 1
                Dim ITuples As Tuple(Of String(), String, Boolean, String()) = oAdd_ins_TList(I)
                If ITuples.Item3 Then
                    baM_BM_AP_Mgr_Set_Add_ins_Status_to_Register(ITuples.Item1, ITuples.Item2, False, Nothing)
                End If
            Next
            tRating_Status_Notified_toUI = False
        Catch
            Err.Clear()
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Finds or appends a disabled record for oTID, then prefers the special record if one exists.
    ''' The second lookup also sets baA_BM_Addin_Add_in_Already_Added.
    ''' </summary>
    Private Function baM_BM_AP_Mgr_this_value_exists_already_in_Register_list_of_Tuples(oVal() As String, oTID As String, oNewVal As Boolean) As Tuple(Of String(), String, Boolean, String())
        Dim oTupleVall As Tuple(Of String(), String, Boolean, String())
        oTupleVall = baM_BM_AP_Mgr_Set_Add_ins_Status_to_Register_Update_Tuple_value(oVal, oTID, False, Nothing)
        Dim oTFound As Tuple(Of String(), String, Boolean, String())
        oTFound = baM_BM_AP_Mgr_this_value_exists_already_in_Register_list_of_Tuples()
        If oTFound Is Nothing = False Then
            Return oTFound
        End If
        If oTupleVall Is Nothing Then
            Return Nothing
        End If
        Return oTupleVall
    End Function
    ''' <summary>
    ''' Finds or appends the record and replaces it only when the flag differs. A newly appended
    ''' record already carries oNewVal. It returns oNewVal either way.
    ''' </summary>
    Private Function baM_BM_AP_Mgr_Set_Add_ins_Status_to_Register(oVal As String(), oTID As String, oNewVal As Boolean, oOL() As String) As Boolean
        Dim oTuple As Tuple(Of String(), String, Boolean, String())
        oTuple = baM_BM_AP_Mgr_Set_Add_ins_Status_to_Register_Update_Tuple_value(oVal, oTID, oNewVal, oOL)
        If oTuple.Item3 = oNewVal Then
            Return oNewVal
        End If

        baM_BM_AP_Mgr_Set_Add_ins_Status_to_Register_Update_Tuple_value(oTuple, oNewVal, Nothing)
        Return oNewVal
    End Function
    ''' <summary>
    ''' Sets baA_BM_Addin_Add_in_Already_Added to whether the special record is in the list.
    ''' </summary>
    Private Function baM_BM_AP_Mgr_this_value_exists_already_in_Register_list_of_Tuples() As Tuple(Of String(), String, Boolean, String())
        Dim oTuple As Tuple(Of String(), String, Boolean, String())
        oTuple = baM_BM_AP_Mgr_Set_Add_ins_Status_to_Register_list_of_Tuples_if_F001_exists_return_Moni_Values()
        If oTuple Is Nothing Then
            baA_BM_Addin_Add_in_Already_Added = False
            Return Nothing
        End If
        baA_BM_Addin_Add_in_Already_Added = True
        Return oTuple

    End Function
    Private Function baM_BM_AP_Mgr_Set_Add_ins_Status_to_Register_BMisInteractive_Mode_To_Available() As Boolean
        If baM_BM_AP_Mgr_Set_Add_ins_Status_to_Register_list_of_Tuples_if_F001_exists_return_Moni_Values() Is Nothing Then
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' The special record is keyed by element 2 of the special array.
    ''' </summary>
    Private Function baM_BM_AP_Mgr_Set_Add_ins_Status_to_Register_list_of_Tuples_if_F001_exists_return_Moni_Values() As Tuple(Of String(), String, Boolean, String())
        Return baM_BM_AP_Mgr_Set_Add_ins_Status_to_Register_list_of_Tuples_find_l_using_string_val(baBAdd_ins_Only_Values_Define(2))
    End Function
    ''' <summary>
    ''' Action 1. On an empty list it stores the client ID, falling back to AddInClientID(),
    ''' refreshes connectivity and tries enabling; when no special record resulted, it returns the
    ''' swap result. Otherwise it finds or appends the record and passes its flag to the swap.
    ''' </summary>
    Private Function baM_BM_AP_Mgr_Reload_Register(oVal() As String, oTID As String, oNewVal As Boolean, oSilent As Boolean) As Boolean
        Dim oTupleValue_Added As Boolean = False
        If oAdd_ins_TList.Count < 1 Then
            baA_BM_ClientID = oTID
            If GuiFactory.f_String_IsNotEmptyAndNotNothing(baA_BM_ClientID) = False Then
                baA_BM_ClientID = AddInClientID()
            End If
            baM_Check_If_Inventor_Instance_Can_connect_to_App_check_Mtx_Sync_Conn_Bln(False)
            oTupleValue_Added = baM_BM_AP_Mgr_Set_BMisInteractive_Mode_To_RelEnabled(oVal, oTID, False, oSilent)
            If baA_BM_Addin_Add_in_Already_Added = False Then
                Return baM_Check_CMDS_BM_Licensing_and_Update_for_Max_3T_Retries(oTupleValue_Added)
            End If
        End If

        Dim oNewTuple As Tuple(Of String(), String, Boolean, String())
        oNewTuple = baM_BM_AP_Mgr_this_value_exists_already_in_Register_list_of_Tuples(oVal, oTID, False)
        If oNewTuple IsNot Nothing Then
            Return baM_Check_CMDS_BM_Licensing_and_Update_for_Max_3T_Retries(oNewTuple.Item3)
        End If
        Return baM_Check_CMDS_BM_Licensing_and_Update_for_Max_3T_Retries(baM_BM_AP_Mgr_Set_BMisInteractive_Mode_To_RelEnabled(oVal, oTID, True, oSilent))
    End Function
    ''' <summary>
    ''' Clears the special flag, then validates, returning False on Nothing. Validated values equal
    ''' to the special array are stored under the special key and set the flag. The record is found
    ''' or appended and then updated with the validated flag and extras. It returns the validated
    ''' flag.
    ''' </summary>
    Private Function baM_BM_AP_Mgr_Set_BMisInteractive_Mode_To_RelEnabled(oVal() As String, oTID As String, oNewVal As Boolean, oRegEit As Boolean) As Boolean
        baA_BM_Addin_Add_in_Already_Added = False
        Dim oBool_Output As Tuple(Of String(), Boolean, String())
        oBool_Output = baM_BM_AP_Mgr_Set_Add_ins_Status_to_Register_Validate_value(oVal, oTID, oNewVal, oRegEit)
        If oBool_Output Is Nothing Then
            Return False
        End If
        Dim oTuple As Tuple(Of String(), String, Boolean, String()) = Nothing
        If baM_BM_AP_Mgr_Set_Add_ins_Status_to_Register_Check_Default_Values_Availability(oBool_Output.Item1) Then
            baA_BM_Addin_Add_in_Already_Added = True
            oTuple = baM_BM_AP_Mgr_Set_Add_ins_Status_to_Register_Update_Tuple_value(baBAdd_ins_Only_Values_Define, String.Empty, oBool_Output.Item2, oBool_Output.Item3)
        Else
            oTuple = baM_BM_AP_Mgr_Set_Add_ins_Status_to_Register_Update_Tuple_value(oVal, oTID, oBool_Output.Item2, oBool_Output.Item3)
        End If
        If oTuple IsNot Nothing Then
            baM_BM_AP_Mgr_Set_Add_ins_Status_to_Register_Update_Tuple_value(oTuple, oBool_Output.Item2, oBool_Output.Item3)
        End If
        Return oBool_Output.Item2
    End Function

    Private Function baM_BM_AP_Mgr_Set_Add_ins_Status_to_Register_Validate_value(oVal() As String, oTID As String, oNewVal As Boolean, oRegEit As Boolean) As Tuple(Of String(), Boolean, String())
        Return Nothing
    End Function
    ''' <summary>
    ''' Compares only the first four elements. A shorter or Nothing array throws inside the Try and
    ''' yields False, and longer arrays can still match.
    ''' </summary>
    Private Function baM_BM_AP_Mgr_Set_Add_ins_Status_to_Register_Check_Default_Values_Availability(ByVal tNewValList() As String) As Boolean
        Try
            For I As Integer = 0 To baBAdd_ins_Only_Values_Define.Length - 1
                If GuiFactory.f_String_Compare_2Value(baBAdd_ins_Only_Values_Define(I), tNewValList(I), False) = False Then
                    Return False
                End If
            Next
            Return True
        Catch
            Err.Clear()
        End Try
        Return False
    End Function
    ''' <summary>
    ''' After the first successful check the flag is latched, so the nested RunApManagerAction(4)
    ''' sees it set and skips this branch, which limits the recursion to one level; when offline it
    ''' returns False and runs nothing.
    ''' </summary>
    Private Function baM_Check_If_Inventor_Instance_Can_connect_to_App() As Boolean
        If baP_App_Connection_Check Then
        Else
            If baM_Check_If_Inventor_Instance_Can_connect_to_App_check_Mtx_Sync_Conn_Bln(False) = False Then
                Return False
            End If
            RunApManagerAction(4, Nothing)
        End If
        Return True
    End Function
    ''' <summary>
    ''' Returns the current connectivity but only ever raises the latched flag.
    ''' </summary>
    Private Function baM_Check_If_Inventor_Instance_Can_connect_to_App_check_Mtx_Sync_Conn_Bln(ByVal FromCloud As Boolean) As Boolean
        Dim oConn As Boolean = GuiFactory.f_Internet_Connection_Check(FromCloud, False)
        If (baP_App_Connection_Check = False) And (oConn) Then
            baP_App_Connection_Check = oConn
        End If
        Return oConn
    End Function
    ''' <summary>
    ''' Find-or-append keyed by oTID, or by the special key when the values match the special array.
    ''' An existing record is returned as it is, without applying oNewVal or oOL. A new record is
    ''' appended with both.
    ''' </summary>
    Private Function baM_BM_AP_Mgr_Set_Add_ins_Status_to_Register_Update_Tuple_value(ByVal oToBeCheckedValInTList() As String, ByVal oTID As String, ByVal oNewVal As Boolean, oOL() As String) As Tuple(Of String(), String, Boolean, String())
        If baM_BM_AP_Mgr_Set_Add_ins_Status_to_Register_Check_Default_Values_Availability(oToBeCheckedValInTList) Then
            oTID = baBAdd_ins_Only_Values_Define(2)
        End If
        Dim ORet As Tuple(Of String(), String, Boolean, String())
        ORet = baM_BM_AP_Mgr_Set_Add_ins_Status_to_Register_list_of_Tuples_find_l_using_string_val(oTID)
        If ORet Is Nothing Then
            ORet = baM_BM_AP_Mgr_Set_Add_ins_Status_to_Register_list_of_Tuples(oToBeCheckedValInTList, oTID, oNewVal, oOL)
            Return ORet
        End If
        If (ORet IsNot Nothing) Then

            Return ORet
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Linear scan that returns the first record whose key equals oTNew, or Nothing.
    ''' </summary>
    Private Function baM_BM_AP_Mgr_Set_Add_ins_Status_to_Register_list_of_Tuples_find_l_using_string_val(ByVal oTNew As String) As Tuple(Of String(), String, Boolean, String())
        For Each oTupl As Tuple(Of String(), String, Boolean, String()) In oAdd_ins_TList
            If oTupl.Item2 = oTNew Then
                Return oTupl
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Appends without a duplicate check; callers look up first.
    ''' </summary>
    Private Function baM_BM_AP_Mgr_Set_Add_ins_Status_to_Register_list_of_Tuples(ByVal oTValsList() As String, ByVal oTNew As String, ByVal oNewVal As Boolean, oOL() As String) As Tuple(Of String(), String, Boolean, String())
        Try
            Dim ONewTuple As Tuple(Of String(), String, Boolean, String())
            ONewTuple = Tuple.Create(oTValsList, oTNew, oNewVal, oOL)
            oAdd_ins_TList.Add(ONewTuple)
            Return ONewTuple
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' List.Remove uses Tuple equality, which compares each component and compares arrays by
    ''' reference; the caller's variable is then cleared.
    ''' </summary>
    Private Function f_BM_TList_Remove(ByRef oTuple As Tuple(Of String(), String, Boolean, String())) As Boolean
        Try
            oAdd_ins_TList.Remove(oTuple)
            oTuple = Nothing
            Return True
        Catch
            Err.Clear()
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Replaces a record's flag. An unchanged flag returns at once. A Nothing oOL keeps the old
    ''' extras. The old tuple is removed and the new one is appended through find-or-add, and the
    ''' caller's ByRef variable receives it. Example: (v,"K",False,{"5","True"}) set True → the same
    ''' values with True are appended at the end.
    ''' </summary>
    Private Function baM_BM_AP_Mgr_Set_Add_ins_Status_to_Register_Update_Tuple_value(ByRef oTuple As Tuple(Of String(), String, Boolean, String()), oNewVal As Boolean, ByVal oOL() As String) As Boolean
        Try
            If oTuple.Item3 = oNewVal Then
                Return True
            End If
            If oOL Is Nothing Then
                oOL = oTuple.Item4
            End If
            Dim oTupleNew As Tuple(Of String(), String, Boolean, String())
            oTupleNew = Tuple.Create(oTuple.Item1, oTuple.Item2, oNewVal, oOL)
            oAdd_ins_TList.Remove(oTuple)
            oTuple = Nothing
            oTuple = baM_BM_AP_Mgr_Set_Add_ins_Status_to_Register_Update_Tuple_value(oTupleNew.Item1, oTupleNew.Item2, oTupleNew.Item3, oOL)
            Return True
        Catch
            Err.Clear()
        End Try
        Return False
    End Function

    ''' <summary>
    ''' True only when the panel exists and holds button 2's control; an indexing exception counts
    ''' as absent.
    ''' </summary>
    Friend Function f_BM_LicMgr_CMDControls_Exists() As Boolean
        Dim CS As CommandControls = baM_Button_CommandControls()
        If CS Is Nothing Then
            Return False
        End If
        Dim CCtrl As CommandControl = Nothing
        Try
            CCtrl = CS(baM_Uni_Params(1))
        Catch
            Err.Clear()
        End Try
        If CCtrl IsNot Nothing Then
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Action 6: runs button 2's definition, whose handler runs action 4.
    ''' </summary>
    Private Function baM_BM_AP_Mgr_Execute_Always_Touch() As Boolean
        Dim CDef As CommandControls = baM_Button_CommandControls()
        Try
            CDef(baM_Uni_Params(1)).ControlDefinition.Execute()
            Return True
        Catch
            Err.Clear()
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Part of action 4. If the client-ID record exists, it clears the whole list and silently
    ''' reruns action 1 with that record's values and ID, rebuilding the list from it.
    ''' </summary>
    Private Function baM_BM_AP_Mgr_Set_RatingCheck() As Boolean
        Dim oONEw_Tup As Tuple(Of String(), String, Boolean, String())
        oONEw_Tup = baM_BM_AP_Mgr_Set_Add_ins_Status_to_Register_list_of_Tuples_find_l_using_string_val(baA_BM_ClientID)
        If oONEw_Tup Is Nothing Then
            Return False
        End If
        oAdd_ins_TList.Clear()
        RunApManagerAction(1, oONEw_Tup.Item1, oONEw_Tup.Item2, False, True)
        Return True
    End Function
    ''' <summary>
    ''' Swaps icons only when the add-in's control definitions could be cached; otherwise it returns
    ''' the flag unchanged.
    ''' </summary>
    Private Function baM_Check_CMDS_BM_Licensing_and_Update_for_Max_3T_Retries(oNewVal As Boolean) As Boolean
        If f_BMCMDsCtrls_IS_CxOrDo_Fdl_CMD(String.Empty) Then
            Return baM_Check_CMDS_BM_Licensing_and_Update_for_Max_3T_Retries_Swap_Std_with_Org_CTRLS(oNewVal)
        End If
        Return oNewVal
    End Function
    ''' <summary>
    ''' Caches once. After baOCtrl_Defs is set it returns True on every later call even if
    ''' baOCollColl came back Nothing, in which case the swap returns False.
    ''' </summary>
    Private Function f_BMCMDsCtrls_IS_CxOrDo_Fdl_CMD(IdName As String) As Boolean
        If baOCtrl_Defs Is Nothing = False Then
            Return True
        End If
        baOCtrl_Defs = GuiFactory.f_CMDMgr_ControlDefinitions_OfAddin(String.Empty)
        If baOCtrl_Defs Is Nothing Then
            Return False
        End If
        baOCollColl = GuiFactory.f_CMDMgr_ControlDefinitions_StandardAndLargeIcons(baOCtrl_Defs)
        If baOCollColl Is Nothing Then
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' baOrg_Std_Icons_Saved records which icon set is shown. Asking for the state already shown
    ''' returns False. True puts the saved icons from baOCollColl back, indexed by I, which advances
    ''' only after a successful change. False applies the two resource pictures to each control.
    ''' Commands named in baBal_List are skipped. Example: first False applies the replacements; a
    ''' later True restores them.
    ''' </summary>
    Private Function baM_Check_CMDS_BM_Licensing_and_Update_for_Max_3T_Retries_Swap_Std_with_Org_CTRLS(ByRef oIIsEval As Boolean) As Boolean
        If baOCtrl_Defs Is Nothing Or baOCollColl Is Nothing Then
            Return False
        End If
        If baOrg_Std_Icons_Saved = oIIsEval Then
            Return False
        End If
        Dim oSml_B0 As ObjectCollection = baM_Check_CMDS_BM_Licensing_and_Update_for_Max_3T_Retries_Swap_Std_with_Org_CTRLS_Get_EvalStdIcCTRLDE()
        If oIIsEval = False And oSml_B0 Is Nothing Then
            Return False
        End If
        Dim I As Integer = 0
        For Each OC As ControlDefinition In baOCtrl_Defs
            ' UI events are pumped around each change to keep Inventor responsive during the loop.
            GuiFactory.S_App_UserInterfaceManager_DoEvents()
            If baM_Check_CMDS_BM_Licensing_and_Update_for_Max_3T_Retries_Swap_Std_with_Org_CTRLS_Invk_Bln(OC) Then
            Else
                Try
                    If oIIsEval Then
                        GuiFactory.f_CMDMgr_ControlDefinition_ChangeIcons(OC, baOCollColl(I))
                    Else
                        GuiFactory.f_CMDMgr_ControlDefinition_ChangeIcons(OC, oSml_B0)
                    End If
                    I = I + 1
                Catch
                    Err.Clear()
                End Try
                GuiFactory.S_App_UserInterfaceManager_DoEvents()
            End If

        Next
        baOrg_Std_Icons_Saved = oIIsEval
        Return oIIsEval
    End Function
    ''' <summary>
    ''' True when the control's internal name is in the free-button list; a Nothing list or an empty
    ''' name gives False.
    ''' </summary>
    Private Function baM_Check_CMDS_BM_Licensing_and_Update_for_Max_3T_Retries_Swap_Std_with_Org_CTRLS_Invk_Bln(oCtrl As ControlDefinition) As Boolean
        Try
            If baBal_List Is Nothing Then
                Return False
            End If
            Dim oCMDNam As String = oCtrl.InternalName
            If GuiFactory.f_String_IsNotEmptyAndNotNothing(oCMDNam) = False Then
                Return False
            End If
            Return baBal_List.Contains(oCMDNam)
        Catch
            Err.Clear()
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Builds a two-picture collection from embedded bitmap resources, small first; a failed load
    ''' leaves it partly filled before S_OBJColl_UpdateIfEmpty runs.
    ''' </summary>
    Private Function baM_Check_CMDS_BM_Licensing_and_Update_for_Max_3T_Retries_Swap_Std_with_Org_CTRLS_Get_EvalStdIcCTRLDE() As ObjectCollection
        Dim oSml_B0 As ObjectCollection = GuiFactory.f_OBJColl_Create_New_OBJColl()
        Try
            Dim oSml_SB As IPictureDisp = GuiFactory.f_PIC_Resources_GetIPictureDispFromName(GuiFactory.f_String_Resources_AddAssemblyNameToResourceName(StringLookup.GetString(-703960684), GuiFactory.f_PIC_GetExtensionFromFormat(System.Drawing.Imaging.ImageFormat.Bmp)))
            Dim ObyM1 As IPictureDisp = GuiFactory.f_PIC_Resources_GetIPictureDispFromName(GuiFactory.f_String_Resources_AddAssemblyNameToResourceName(StringLookup.GetString(-703960697), GuiFactory.f_PIC_GetExtensionFromFormat(System.Drawing.Imaging.ImageFormat.Bmp)))
            oSml_B0.Add(oSml_SB)
            oSml_B0.Add(ObyM1)
        Catch
            Err.Clear()
        End Try
        GuiFactory.S_OBJColl_UpdateIfEmpty(oSml_B0)
        Return oSml_B0
    End Function
#End Region
End Module
