' Builds an Inventor mini toolbar for choosing bend dimensions, hands it to a nested dialog object
' for the interaction, then deletes it and returns the dialog's Boolean result. Any existing
' control keyed s_Offset is hidden. A label is added, then two combo boxes: one of dimension kinds
' and one of the Enum_Corner values as text. A checkbox follows, and the toolbar is placed at the
' view's top-left. The caller's oCorner, oSelLastDimArt and oContinusRunning are passed directly
' into the dialog call, together with the controls and the corner text list.
Option Explicit On

Imports Inventor

Partial Friend Class C_BendDims_MiniToolbar

#Region " Enum "

  ''' <summary>
  ''' Fixed order of the first combo box entries. The index stored in oSelLastDimArt is shifted by
  ''' one against this array when the selection is restored below.
  ''' </summary>
  Private _oEnumText As String() = New String() {f_Labels(Enum_Labels.s_BendingDims), f_Labels(Enum_Labels.s_FlangeLines), f_Labels(Enum_Labels.s_FlangeEnds), f_Labels(Enum_Labels.s_All)}

#End Region

#Region " Deklarationen "

  Private _oComboBoxItems As New List(Of String)

#End Region

#Region " Funktionen "

  ''' <summary>
  ''' Returns False without showing anything when the toolbar cannot be created. Otherwise it
  ''' returns whatever the dialog call yields, after the toolbar has been deleted.
  ''' </summary>
  Friend Function f_BendDim_MiniToolBar(ByVal oText As String, ByVal oBToolTipText As String, ByVal oCboToolTipText As String, Optional ByRef oLast_Values As List(Of Object) = Nothing, Optional ByRef oCorner As Integer = Nothing, Optional ByRef oSelLastDimArt As Integer = Nothing, Optional ByRef oContinusRunning As Boolean = True) As Boolean

    Dim oMiniToolBar As MiniToolbar = GuiFactory.f_CMD_MiniToolBar_Create
    If oMiniToolBar Is Nothing Then Return False

    If oMiniToolBar Is Nothing Then Return False

    'mini Board
    Call GuiFactory.f_CMD_MiniToolBar_ShowApply(oMiniToolBar, True)
    Call GuiFactory.f_CMD_MiniToolBar_ShowCancel(oMiniToolBar, True)
    Call GuiFactory.f_CMD_MiniToolBar_ShowOK(oMiniToolBar, False)

    'Combo Box
    Dim oEnumValues As List(Of Enum_Corner) = GuiFactory.f_Enum_GetEnumValues(Of Enum_Corner)()
    Dim oComboBoxItems As New List(Of String)
    For Each o As Enum_Corner In oEnumValues
      oComboBoxItems.Add(GuiFactory.f_Enum_ConvertEnumToString(o, ""))
    Next

    'Controls
    Dim oControls As MiniToolbarControls = GuiFactory.f_CMD_MiniToolBar_Controls(oMiniToolBar)
    ' The existing control keyed s_Offset is only fetched here so it can be hidden before the new
    ' controls are appended.
    Dim oHideSlider As MiniToolbarControl = GuiFactory.f_CMD_MiniToolBar_Controls_Item(oControls, s_Offset)

    Call GuiFactory.f_CMD_MiniToolBar_Control_changeVisible(oHideSlider, False)
    Call GuiFactory.f_CMD_MiniToolBar_Controls_AddLabel(oControls, oText, oBToolTipText, String.Empty, Nothing, Nothing)
    Call GuiFactory.f_CMD_MiniToolBar_Controls_AddNewLine(oControls)

    'Add ComboBoxex
    Dim oComboBox1 As MiniToolbarComboBox = GuiFactory.f_CMD_MiniToolBar_Controls_AddComboBox(oControls, String.Empty, False, True, 0)
    For n As Integer = LBound(_oEnumText) To UBound(_oEnumText)
      Call GuiFactory.f_CMD_MiniToolBar_Controls_ComboBox_MiniToolbarListItem(oComboBox1, _oEnumText(n), oCboToolTipText, String.Empty, False, Nothing, Nothing, 0)
    Next
    ' Worked example: an omitted oSelLastDimArt is 0, so index 1 is selected, which is the flange
    ' lines entry. A value of -1 selects the first entry, bending dims.
    oComboBox1.SelectedIndex = oSelLastDimArt + 1

    Call GuiFactory.f_CMD_MiniToolBar_Controls_AddNewLine(oControls)
    ' Second combo box lists one entry per Enum_Corner value, in the order f_Enum_GetEnumValues
    ' returns them. The same string list is also passed to the dialog.
    Dim oComboBox2 As MiniToolbarComboBox = GuiFactory.f_CMD_MiniToolBar_Controls_AddComboBox(oControls, String.Empty, False, True, 0)
    For Each o As String In oComboBoxItems
      Call GuiFactory.f_CMD_MiniToolBar_Controls_ComboBox_MiniToolbarListItem(oComboBox2, o.ToString, oCboToolTipText, String.Empty, False, Nothing, Nothing, 0)
    Next

    'Add CheckBoxex
    Dim oCheckBox1 As MiniToolbarCheckBox = GuiFactory.f_CMD_MiniToolBar_Controls_AddCheckBox(oControls, s_Operate_All, s_Operate_All, String.Empty, True, Nothing, Nothing)
    ' Starts from the caller's value, which is True when the argument is omitted.
    oCheckBox1.Checked = oContinusRunning

    'Position
    Dim oPoint2d As Point2d = GuiFactory.f_Points_View_TopLeftPosition_CreatePoint2D()
    Call GuiFactory.f_CMD_MiniToolBar_Position(oMiniToolBar, oPoint2d, True)
    oMiniToolBar.Visible = True

    Dim oDialog As New BendDimDialog
    Dim oReturn As Boolean = oDialog.f_BendMiniToolBarShow(oMiniToolBar, oComboBox1, oComboBox2, oCheckBox1, oComboBoxItems, oCorner, oSelLastDimArt, oContinusRunning)

    ' Any failure while deleting the toolbar is cleared, so the dialog's result is still returned.
    Try
      oMiniToolBar.Delete()
    Catch
      Err.Clear()
    End Try

    Return oReturn

  End Function

#End Region

  Partial Private NotInheritable Class BendDimDialog

    ''' <summary>
    ''' Per-dialog state: the toolbar and its controls, plus the corner, selection and run flags.
    ''' Only _oComboBoxItems and _bFinished have explicit initial values.
    ''' </summary>
    Private _oMiniToolBar As MiniToolbar
    Private _oComboBox1 As MiniToolbarComboBox
    Private _oComboBox2 As MiniToolbarComboBox
    Private _oCheckBox1 As MiniToolbarCheckBox
    Private _oCheckBox2 As MiniToolbarCheckBox
    Private _iCorner As Integer
    Private _iSelLastDimArt As Integer
    Private _iLastIndex As Integer
    Private _bContinusRunning As Boolean
    Private _bApplied As Boolean
    Private _bCancelled As Boolean
    Private _sSelected As String
    Private _oComboBoxItems As List(Of String) = Nothing
    Private _bFinished As Boolean = False

  End Class

End Class
