Imports Inventor

Partial Friend Class C_AtoDim_MiniToolbar

    Partial Private NotInheritable Class MiniToolbarState

        ''' <summary>The four sort modes of C_AutoDim, in the order of the second combo's entries.</summary>
        Private Shared ReadOnly m_aSides As Integer()() = {New Integer() {1, 2}, New Integer() {4, 2}, New Integer() {1, 3}, New Integer() {4, 3}}

        ''' <summary>
        ''' Runs the toolbar until Cancel. Once both combos are chosen, the drawing views selected
        ''' on the active sheet are dimensioned by C_AutoDim: the first combo gives the dimension
        ''' type (ordinate, baseline, chain), the second the sides, the checkbox continuous
        ''' running. Combo indexes count from 0, in the order the entries were added.
        ''' </summary>
        Friend Function f_MiniToolbar_WithView(oMiniToolbar As MiniToolbar, oCbo1 As MiniToolbarComboBox, oCbo2 As MiniToolbarComboBox, oChkView As MiniToolbarCheckBox, arstrFrzArray() As String, i As Integer) As Boolean
            moMiniToolBar = oMiniToolbar
            moCbo1 = oCbo1
            moCbo2 = oCbo2
            moChkView = oChkView
            m_arstrFrzArray = arstrFrzArray
            m_iFrzIndex = i
            AddHandler moCbo1.OnSelect, Sub() m_bLayerF = True
            AddHandler moCbo2.OnSelect, Sub() m_bFrzF = True
            AddHandler moMiniToolBar.OnCancel, Sub() m_sEvent = NameOf(moMiniToolBar.OnCancel)
            Do While m_sEvent Is Nothing
                GuiFactory.S_App_UserInterfaceManager_DoEvents()
                If m_bLayerF AndAlso m_bFrzF Then
                    m_bLayerF = False
                    m_bFrzF = False
                    ' A run that fails is dropped, so the toolbar stays usable until Cancel.
                    Try
                        m_iFrzIndex = CInt(moCbo2.SelectedIndex)
                        m_sFrz = m_arstrFrzArray(m_iFrzIndex)
                        For Each oSelected As Object In GuiFactory.f_Document_SelectSet(GuiFactory.f_Document_ActiveDocument)
                            Dim oView As DrawingView = TryCast(oSelected, DrawingView)
                            If oView IsNot Nothing Then Call New C_AutoDim().f_Draw_Dims_DimensionSets(oView, CInt(moCbo1.SelectedIndex), m_aSides(m_iFrzIndex), Nothing, True, CBool(moChkView.Checked))
                        Next
                    Catch
                        Err.Clear()
                    End Try
                End If
            Loop
            Return True
        End Function

    End Class

End Class
