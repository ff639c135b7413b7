Imports Inventor

Partial Friend Class C_BendDims_MiniToolbar
    ''' <summary>Captions of the first combo box, in its order.</summary>
    Private Enum Enum_Labels
        s_BendingDims
        s_FlangeLines
        s_FlangeEnds
        s_All
    End Enum

    Private Const s_Offset As String = "Offset"
    Private Const s_Operate_All As String = "OperateAll"

    Private Shared Function f_Labels(oLabel As Enum_Labels) As String
        Return oLabel.ToString()
    End Function

    Partial Private NotInheritable Class BendDimDialog
        ''' <summary>
        ''' Waits until the toolbar's Apply or Cancel is pressed. On Apply the choices go back to the
        ''' caller: the dimension type (the first combo's index less one), the corner (the Enum_Corner
        ''' at the second combo's index, the order the items were listed in) and the checkbox.
        ''' </summary>
        Public Function f_BendMiniToolBarShow(oMiniToolBar As MiniToolbar, oComboBox1 As MiniToolbarComboBox, oComboBox2 As MiniToolbarComboBox, oCheckBox1 As MiniToolbarCheckBox, oItems As List(Of String), ByRef oCorner As Integer, ByRef oSelLastDimArt As Integer, ByRef oContinusRunning As Boolean) As Boolean
            _oMiniToolBar = oMiniToolBar
            _oComboBox1 = oComboBox1
            _oComboBox2 = oComboBox2
            _oCheckBox1 = oCheckBox1
            _oComboBoxItems = oItems
            _iCorner = oCorner
            _iSelLastDimArt = oSelLastDimArt
            _bContinusRunning = oContinusRunning
            AddHandler _oMiniToolBar.OnApply, AddressOf OnApply
            AddHandler _oMiniToolBar.OnCancel, AddressOf OnCancel
            Do Until _bFinished
                GuiFactory.S_App_UserInterfaceManager_DoEvents()
                Threading.Thread.Sleep(10)
            Loop
            RemoveHandler _oMiniToolBar.OnApply, AddressOf OnApply
            RemoveHandler _oMiniToolBar.OnCancel, AddressOf OnCancel
            If _bApplied Then
                oSelLastDimArt = _iSelLastDimArt
                oCorner = _iCorner
                oContinusRunning = _bContinusRunning
            End If
            Return _bApplied
        End Function

        Private Sub OnApply()
            _iSelLastDimArt = CInt(_oComboBox1.SelectedIndex) - 1
            _sSelected = _oComboBoxItems(CInt(_oComboBox2.SelectedIndex))
            _iCorner = CInt(GuiFactory.f_Enum_GetEnumValues(Of Enum_Corner)()(CInt(_oComboBox2.SelectedIndex)))
            _bContinusRunning = CBool(_oCheckBox1.Checked)
            _bApplied = True
            _bFinished = True
        End Sub

        Private Sub OnCancel()
            _bCancelled = True
            _bFinished = True
        End Sub
    End Class
End Class

Partial Friend Class C_AtoDim_MiniToolbar
    Partial Private NotInheritable Class MiniToolbarState
        ''' <summary>
        ''' Shows the frozen-state entry at index iIndex and waits until the toolbar's Cancel, its only
        ''' button, is pressed; the choices are then read into the fields.
        ''' </summary>
        Public Sub f_MiniToolbar_WithView(oMiniToolBar As MiniToolbar, oCbo1 As MiniToolbarComboBox, oCbo2 As MiniToolbarComboBox, oChkView As MiniToolbarCheckBox, oFrzArray As String(), iIndex As Integer)
            moMiniToolBar = oMiniToolBar
            moCbo1 = oCbo1
            moCbo2 = oCbo2
            moChkView = oChkView
            m_arstrFrzArray = oFrzArray
            m_iFrzIndex = iIndex
            moCbo2.SelectedIndex = iIndex
            AddHandler moMiniToolBar.OnCancel, AddressOf OnCancel
            Do While m_sEvent Is Nothing
                QuaneRia.GuiFactory.S_App_UserInterfaceManager_DoEvents()
                Threading.Thread.Sleep(10)
            Loop
            RemoveHandler moMiniToolBar.OnCancel, AddressOf OnCancel
        End Sub

        Private Sub OnCancel()
            m_iFrzIndex = CInt(moCbo2.SelectedIndex)
            m_sFrz = m_arstrFrzArray(m_iFrzIndex)
            m_bFrzOnly = CBool(moChkView.Checked)
            m_sEvent = "Cancel"
        End Sub
    End Class
End Class
