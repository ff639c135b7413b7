Imports System.Threading
Imports Inventor
Imports SolnoFen.Common
Imports Xunit

Public Class AutoDimensionTests

    <Fact>
    Public Sub TheToolbarsChoicesDimensionTheSelectedViewWithChainSets()
        Dim sheet As New Sheet
        Dim drawing As New DrawingDocument With {.DocumentType = DocumentTypeEnum.kDrawingDocumentObject, .ActiveSheet = sheet}
        g_inventorApplication = New Application With {.ActiveDocument = drawing}
        Dim view As DrawingView = sheet.DrawingViews.Store(New DrawingView With {.Parent = sheet, .Position = New Point2d With {.X = 5, .Y = 2}, .Width = 10, .Height = 4})
        For Each c In {New Curve(0, 0, 10, 0), New Curve(10, 0, 10, 4), New Curve(10, 4, 0, 4), New Curve(0, 4, 0, 0)}
            view.DrawingCurves.Store(c)
        Next
        drawing.SelectSet.Store(view)
        ' The user picks "chain" in the first combo and the first side order in the second (again until the toolbar
        ' listens), then cancels.
        Dim sets = sheet.DrawingDimensions.ChainDimensionSets
        Dim user = Tasks.Task.Run(
            Sub()
                Dim bars = g_inventorApplication.CommandManager.MiniToolbars
                Try
                    SpinWait.SpinUntil(Function() bars.Count > 0 AndAlso CType(bars(1), MiniToolbar).Visible, 10000)
                    Dim combos = CType(bars(1), MiniToolbar).Controls.Items.OfType(Of MiniToolbarComboBox)().ToArray()
                    combos(0).SelectedIndex = 2
                    combos(1).SelectedIndex = 0
                    For i = 1 To 20
                        combos(0).RaiseOnSelect()
                        combos(1).RaiseOnSelect()
                        If SpinWait.SpinUntil(Function() sets.Count > 0, 1000) Then Exit For
                    Next
                Finally
                    For Each bar As MiniToolbar In bars
                        bar.RaiseOnCancel()
                    Next
                End Try
            End Sub)

        Assert.True(GuiFactory.f_Sheet_Dims_AutoDim())
        user.Wait()

        Assert.Equal(2, sets.Count)
        Assert.Equal(0, sheet.DrawingDimensions.OrdinateDimensionSets.Count + sheet.DrawingDimensions.BaselineDimensionSets.Count)
        Assert.Empty(g_inventorApplication.CommandManager.MiniToolbars.Items)
    End Sub

End Class
