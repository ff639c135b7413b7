' Builds an Inventor MiniToolbar with a label, two combo boxes filled from fixed string arrays and
' a check box, then places it at the view's top-left corner and shows it. Every toolbar call goes
' through QuaneRia.GuiFactory wrappers. The finished controls, the freeze option list and the
' index i are handed to a nested MiniToolbarState object. After that call the toolbar is deleted
' and True is returned; False comes back only when the factory yields no toolbar.
Imports Inventor

Partial Friend Class C_AtoDim_MiniToolbar
    ''' <summary>
    ''' Items are appended in array order, so the order here sets each entry's position in the first
    ''' combo box.
    ''' </summary>
    Private mo_CBO_Layer_List() As String = {"Spooling T-Shts", "Modal Assemblies", "All Parts & Assemblies"}
    ''' <summary>
    ''' This array fills the second combo box and is also passed whole to MiniToolbarState, so its
    ''' entries keep the same positions as that box's items; reordering it changes both together.
    ''' </summary>
    Private mp_CBO_Frz_List() As String = {"Yes", "Only if No Overrides", "If Movable & not Welded", "Never"}

    ''' <summary>
    ''' f_AutoDim_MiniToolBar - Creates and shows the AutoDim MiniToolbar.
    ''' </summary>
    ''' <param name="oText">Text used in the label of the MiniToolBar.</param>
    ''' <param name="oBToolTipText">Tooltip Text used in the MiniToolbar button.</param>
    ''' <param name="oCboToolTipText">Tooltip text being used in the MiniToolbar ComboBox.</param>
    Friend Function f_AutoDim_MiniToolBar(ByVal oText As String,
                                          ByVal oBToolTipText As String,
                                          ByVal oCboToolTipText As String,
                                          Optional ByVal i As Integer = 0,
                                          Optional ByRef oLast_Values As List(Of Object) = Nothing
                                          ) As Boolean

        Dim j As Integer
        Dim k As Integer
        Dim oMiniToolbar As Inventor.MiniToolbar

        ' The factory can return Nothing, and the check below turns that into a False result
        ' before any control is added.
        oMiniToolbar = QuaneRia.GuiFactory.f_CMD_MiniToolBar_Create

        If oMiniToolbar Is Nothing Then
            Return False
        End If

        If oMiniToolbar Is Nothing Then
            Return False
        End If

        ' Of the three standard buttons, only Cancel stays visible.
        QuaneRia.GuiFactory.f_CMD_MiniToolBar_ShowApply(oMiniToolbar, False)
        QuaneRia.GuiFactory.f_CMD_MiniToolBar_ShowCancel(oMiniToolbar, True)
        QuaneRia.GuiFactory.f_CMD_MiniToolBar_ShowOK(oMiniToolbar, False)

        Dim oToolbarControls As MiniToolbarControls

        oToolbarControls = QuaneRia.GuiFactory.f_CMD_MiniToolBar_Controls(oMiniToolbar)

        '  Hide the "Begin Export Translation" .
        QuaneRia.GuiFactory.f_CMD_MiniToolBar_Control_changeVisible(QuaneRia.GuiFactory.f_CMD_MiniToolBar_Controls_Item(oToolbarControls, "GAP_START_TWK_EXPORT"), False)

        '   Add Label to the miniToolBar
        QuaneRia.GuiFactory.f_CMD_MiniToolBar_Controls_AddLabel(oToolbarControls, oText, oBToolTipText, "", Nothing, Nothing)

        ' AddnewLine to miniToolbar
        QuaneRia.GuiFactory.f_CMD_MiniToolBar_Controls_AddNewLine(oToolbarControls)

        'Changing combobox
        Dim oCbo1 As MiniToolbarComboBox
        Dim oCbo2 As MiniToolbarComboBox

        oCbo1 = QuaneRia.GuiFactory.f_CMD_MiniToolBar_Controls_AddComboBox(oToolbarControls, "", False, True, 0)
        ' Every entry gets the same tooltip, oCboToolTipText; with three layer entries, j runs
        ' from 0 to 2.
        For j = 0 To mo_CBO_Layer_List.Length - 1
            QuaneRia.GuiFactory.f_CMD_MiniToolBar_Controls_ComboBox_MiniToolbarListItem(oCbo1, mo_CBO_Layer_List(j), oCboToolTipText, "", False, Nothing, Nothing, 0)
        Next j

        'Addnewline to miniToolbar
        QuaneRia.GuiFactory.f_CMD_MiniToolBar_Controls_AddNewLine(oToolbarControls)

        'Changing combobox
        oCbo2 = QuaneRia.GuiFactory.f_CMD_MiniToolBar_Controls_AddComboBox(oToolbarControls, "", False, True, 0)
        For k = 0 To mp_CBO_Frz_List.Length - 1
            QuaneRia.GuiFactory.f_CMD_MiniToolBar_Controls_ComboBox_MiniToolbarListItem(oCbo2, mp_CBO_Frz_List(k), oCboToolTipText, "", False, Nothing, Nothing, 0)
        Next k

        Dim oCchkView As MiniToolbarCheckBox
        ' No new line is added before this call, so the check box sits on the same row as the
        ' second combo box.
        oCchkView = QuaneRia.GuiFactory.f_CMD_MiniToolBar_Controls_AddCheckBox(oToolbarControls, "ChkFrz", "ChkFrz", "", True, Nothing, Nothing)

        'Show the toolbar at the top left corner of the screen
        Dim oPoint2d As Inventor.Point2d
        ' The position is set before Visible is turned on, so the toolbar first appears at the
        ' corner rather than at a default spot.
        oPoint2d = QuaneRia.GuiFactory.f_Points_View_TopLeftPosition_CreatePoint2D
        QuaneRia.GuiFactory.f_CMD_MiniToolBar_Position(oMiniToolbar, oPoint2d, True)
        oMiniToolbar.Visible = True

        Dim oMiniToolbarClass As New MiniToolbarState
        ' i is passed through unchanged and is 0 when the caller omits it.
        oMiniToolbarClass.f_MiniToolbar_WithView(oMiniToolbar, oCbo1, oCbo2, oCchkView, mp_CBO_Frz_List, i)

        ' Delete runs only after f_MiniToolbar_WithView returns, so the toolbar and its controls
        ' stay alive for that whole call.
        oMiniToolbar.Delete()

        Return True

    End Function

    Partial Private NotInheritable Class MiniToolbarState
        ''' <summary>
        ''' Holds the toolbar and controls built by f_AutoDim_MiniToolBar, which passes them to
        ''' f_MiniToolbar_WithView.
        ''' </summary>
        Private moMiniToolBar As Inventor.MiniToolbar
        Private moCbo1 As Inventor.MiniToolbarComboBox
        Private moCbo2 As Inventor.MiniToolbarComboBox
        Private moChkView As Inventor.MiniToolbarCheckBox
        Private mochkViewVisibility As Inventor.MiniToolbarCheckBox
        Private m_iFrzIndex As Integer
        Private m_sLayer As String
        Private m_sFrz As String
        Private m_bLayerF As Boolean
        Private m_bFrzF As Boolean
        Private m_bFrzOnly As Boolean
        Private m_sEvent As String
        ''' <summary>
        ''' This starts as Nothing rather than as an empty array, so any code that reads it must
        ''' check for Nothing before using Length.
        ''' </summary>
        Private m_arstrFrzArray() As String = Nothing
    End Class

End Class
