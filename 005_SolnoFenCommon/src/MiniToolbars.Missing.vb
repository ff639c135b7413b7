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
        ''' <summary>Takes the toolbar's controls and the caller's choices; True when the choices were applied.</summary>
        Public Function f_BendMiniToolBarShow(oMiniToolBar As MiniToolbar, oComboBox1 As MiniToolbarComboBox, oComboBox2 As MiniToolbarComboBox, oCheckBox1 As MiniToolbarCheckBox, oItems As Object, ByRef oCorner As Integer, ByRef oSelLastDimArt As Integer, ByRef oContinusRunning As Boolean) As Boolean
            _oMiniToolBar = oMiniToolBar
            _oComboBox1 = oComboBox1
            _oComboBox2 = oComboBox2
            _oCheckBox1 = oCheckBox1
            _iCorner = oCorner
            _iSelLastDimArt = oSelLastDimArt
            _bContinusRunning = oContinusRunning
            Return _bApplied
        End Function
    End Class
End Class

Partial Friend Class C_AtoDim_MiniToolbar
    Partial Private NotInheritable Class MiniToolbarState
        ''' <summary>Takes the toolbar's controls and the frozen-state choices.</summary>
        Public Sub f_MiniToolbar_WithView(oMiniToolBar As MiniToolbar, oCbo1 As MiniToolbarComboBox, oCbo2 As MiniToolbarComboBox, oChkView As MiniToolbarCheckBox, oFrzArray As String(), iIndex As Integer)
            moMiniToolBar = oMiniToolBar
            moCbo1 = oCbo1
            moCbo2 = oCbo2
            moChkView = oChkView
            m_arstrFrzArray = oFrzArray
            m_iFrzIndex = iIndex
        End Sub
    End Class
End Class
