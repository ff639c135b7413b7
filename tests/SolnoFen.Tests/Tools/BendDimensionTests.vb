Imports System.Threading
Imports Inventor
Imports SolnoFen.Common
Imports Xunit

Public Class BendDimensionTests

    <Fact>
    Public Sub TheBendLinesOfAFlatPatternGetTheDimensionSetsChosenInTheToolbar()
        Dim sheet As New Sheet
        Dim drawing As New DrawingDocument With {.DocumentType = DocumentTypeEnum.kDrawingDocumentObject, .ActiveSheet = sheet}
        g_inventorApplication = New Application With {.ActiveDocument = drawing}
        Dim view As DrawingView = sheet.DrawingViews.Store(New DrawingView With {.Parent = sheet, .IsFlatPatternView = True,
            .Position = New Point2d With {.X = 5, .Y = 2}, .Center = New Point2d With {.X = 5, .Y = 2}, .Width = 10, .Height = 4})
        For Each c In {New Curve(0, 0, 10, 0), New Curve(10, 0, 10, 4), New Curve(10, 4, 0, 4), New Curve(0, 4, 0, 0)}
            view.DrawingCurves.Store(c)
        Next
        ' Two bend lines (the edge type is read as the CAD program's number).
        For Each x In {3, 7}
            view.DrawingCurves.Store(New Curve(x, 0, x, 4) With {.EdgeType = CType(82691, DrawingEdgeTypeEnum)})
        Next
        Dim views As New ObjectCollection
        views.Add(view)
        ' The view has no dimensions yet, so the toolbar asks: the user picks chain (the fourth entry) and applies.
        Dim bars = g_inventorApplication.CommandManager.MiniToolbars
        Dim user = Tasks.Task.Run(
            Sub()
                SpinWait.SpinUntil(Function() bars.Count > 0 AndAlso CType(bars(1), MiniToolbar).Visible, 10000)
                Dim bar As MiniToolbar = bars(1)
                bar.Controls.Items.OfType(Of MiniToolbarComboBox)().First().SelectedIndex = 3
                For i = 1 To 20
                    bar.RaiseOnApply()
                    If SpinWait.SpinUntil(Function() bars.Count = 0, 1000) Then Exit For
                Next
            End Sub)
        Dim dimArt As Integer = 1

        Dim result = GuiFactory.f_Draw_Dims_BndDims(views, 0, dimArt)
        user.Wait()

        Assert.Equal(2, dimArt)
        Assert.Equal(2, result.Count)
        Assert.Equal(result.Items, sheet.DrawingDimensions.ChainDimensionSets.Items)
        Assert.Equal(0, sheet.DrawingDimensions.OrdinateDimensionSets.Count + sheet.DrawingDimensions.BaselineDimensionSets.Count)
    End Sub

    <Fact>
    Public Sub ADimensionWithoutGeometryBelongsToTheViewAtItsPoint()
        g_inventorApplication = New Application
        Dim sheet As New Sheet
        Dim view As DrawingView = sheet.DrawingViews.Store(New DrawingView With {.Parent = sheet, .Position = New Point2d With {.X = 5, .Y = 2}, .Width = 10, .Height = 4})
        Dim dimension = sheet.DrawingDimensions.Store(New LinearGeneralDimension With {.Parent = sheet, .IntentOne = New GeometryIntent With {.PointOnSheet = New Point2d With {.X = 8, .Y = 3}}})

        Dim byView = GuiFactory.f_Sheet_Dims_ViewsDimensionsToDrawViews(sheet)

        Assert.Equal({dimension}, byView(view).Items)
    End Sub

    <Fact>
    Public Sub BendLinesOfMirroredSlopesAreNotGroupedAsOneDirection()
        Dim rising = GuiFactory.Vector2Angle(New UnitVector2d With {.X = 0.6, .Y = 0.8})
        Assert.NotEqual(rising, GuiFactory.Vector2Angle(New UnitVector2d With {.X = 0.6, .Y = -0.8}))
        Assert.Equal(rising, GuiFactory.Vector2Angle(New UnitVector2d With {.X = -0.6, .Y = -0.8}))
    End Sub

End Class
