Imports Inventor

Partial Friend Class C_BendDims_MiniToolbar

    ''' <summary>Internal name of the toolbar's own offset slider, which the bend toolbar hides.</summary>
    Private Const s_Offset As String = "Offset"
    Private Const s_Operate_All As String = "Operate all"

    Private Enum Enum_Labels
        s_BendingDims
        s_FlangeLines
        s_FlangeEnds
        s_All
    End Enum

    Private Shared Function f_Labels(label As Enum_Labels) As String
        Select Case label
            Case Enum_Labels.s_BendingDims : Return "Bending dimensions"
            Case Enum_Labels.s_FlangeLines : Return "Flange lines"
            Case Enum_Labels.s_FlangeEnds : Return "Flange ends"
            Case Else : Return "All"
        End Select
    End Function

    Partial Private NotInheritable Class BendDimDialog

        ''' <summary>
        ''' Waits until the user ends the toolbar. Apply writes the chosen dimension type, corner
        ''' and continuous-running back and returns True; Cancel changes nothing and returns False.
        ''' The dimension type is the first combo's index less one, as f_BendDim_MiniToolBar set it; the
        ''' corner is the second combo's index into the corner list.
        ''' </summary>
        Friend Function f_BendMiniToolBarShow(oMiniToolBar As MiniToolbar, oComboBox1 As MiniToolbarComboBox, oComboBox2 As MiniToolbarComboBox, oCheckBox1 As MiniToolbarCheckBox, oComboBoxItems As List(Of String), ByRef oCorner As Integer, ByRef oSelLastDimArt As Integer, ByRef oContinusRunning As Boolean) As Boolean
            _oMiniToolBar = oMiniToolBar
            _oComboBox1 = oComboBox1
            _oComboBox2 = oComboBox2
            _oCheckBox1 = oCheckBox1
            _oComboBoxItems = oComboBoxItems
            AddHandler _oMiniToolBar.OnApply, Sub() s_Finish(True)
            AddHandler _oMiniToolBar.OnCancel, Sub() s_Finish(False)
            Do Until _bFinished
                GuiFactory.S_App_UserInterfaceManager_DoEvents()
            Loop
            If _bApplied Then
                oSelLastDimArt = _iSelLastDimArt
                oCorner = _iCorner
                oContinusRunning = _bContinusRunning
            End If
            Return _bApplied
        End Function

        ''' <summary>A choice that cannot be read counts as Cancel, so the wait always ends.</summary>
        Private Sub s_Finish(applied As Boolean)
            Try
                If applied Then
                    _iSelLastDimArt = CInt(_oComboBox1.SelectedIndex) - 1
                    _iCorner = CInt(_oComboBox2.SelectedIndex)
                    _sSelected = _oComboBoxItems(_iCorner)
                    _bContinusRunning = CBool(_oCheckBox1.Checked)
                End If
            Catch
                applied = False
            End Try
            _bApplied = applied
            _bCancelled = Not applied
            _bFinished = True
        End Sub

    End Class

End Class
