Imports Inventor
Imports SolnoFen.Common
Imports Xunit

Public Class OverallDimensionTests

    <Fact>
    Public Sub AHorizontalAndAVerticalDimensionSpanTheView()
        g_inventorApplication = New Application
        Dim sheet As New Sheet
        Dim view As New DrawingView With {.Position = New Point2d With {.X = 5, .Y = 2}, .Center = New Point2d With {.X = 5, .Y = 2}, .Width = 10, .Height = 4,
                                          .Label = New DrawingViewLabel With {.Position = New Point2d With {.Y = 5}}}
        For Each c In {New Curve(0, 0, 10, 0), New Curve(10, 0, 10, 4), New Curve(10, 4, 0, 4), New Curve(0, 4, 0, 0)}
            view.DrawingCurves.Store(c)
        Next
        Dim hz As LinearGeneralDimension = Nothing, vk As LinearGeneralDimension = Nothing

        GuiFactory.S_Draw_Dims_Overall_Dimension(sheet, view, True, True, hz, vk)

        Dim ends = Function(d As GeneralDimension) String.Join(" ", {d.IntentOne, d.IntentTwo}.Select(Function(i) i.PointOnSheet.X & "," & i.PointOnSheet.Y))
        Assert.Equal({hz, vk}, sheet.DrawingDimensions.GeneralDimensions.Items)
        Assert.Equal({DimensionTypeEnum.kHorizontalDimensionType, DimensionTypeEnum.kVerticalDimensionType}, {hz.DimensionType, vk.DimensionType})
        Assert.Equal({"10,0 0,0", "0,0 0,4"}, {ends(hz), ends(vk)})
    End Sub

    <Fact>
    Public Sub WithTheLabelBelowTheViewTheHorizontalDimensionTakesTheTopCorners()
        g_inventorApplication = New Application
        Dim sheet As New Sheet
        Dim view As New DrawingView With {.Position = New Point2d With {.X = 5, .Y = 2}, .Center = New Point2d With {.X = 5, .Y = 2}, .Width = 10, .Height = 4,
                                          .Label = New DrawingViewLabel With {.Position = New Point2d With {.Y = -5}}}
        For Each c In {New Curve(10, 4, 0, 4), New Curve(10, 0, 10, 4), New Curve(0, 0, 10, 0), New Curve(0, 0, 0, 4)}
            view.DrawingCurves.Store(c)
        Next
        Dim hz As LinearGeneralDimension = Nothing

        GuiFactory.S_Draw_Dims_Overall_Dimension(sheet, view, True, False, hz)

        Assert.Equal({"10,4", "0,4"}, {hz.IntentOne, hz.IntentTwo}.Select(Function(i) i.PointOnSheet.X & "," & i.PointOnSheet.Y))
    End Sub

End Class
