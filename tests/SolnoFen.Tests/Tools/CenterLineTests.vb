Imports Inventor
Imports SolnoFen.Common
Imports Xunit

Public Class CenterLineTests

    <Fact>
    Public Sub DetachedMarksAndLinesGoAndEachViewGetsTheAutomatedCenterlineSettings()
        g_inventorApplication = New Application
        Dim sheet As New Sheet With {.Width = 42, .Height = 29.7}
        Dim view As DrawingView = sheet.DrawingViews.Store(New DrawingView With {.Parent = sheet, .Name = "A", .Center = New Point2d With {.X = 15, .Y = 17}, .Width = 10, .Height = 5})
        Dim kept = sheet.Centermarks.Add()
        kept.Attached = True
        sheet.Centermarks.Add()
        sheet.Centerlines.Add()
        Dim views As New ObjectCollection
        views.Add(view)

        Assert.True(GuiFactory.f_CenterLinesAndMarks_v2(views, True))

        Assert.Equal({kept}, sheet.Centermarks.Items)
        Assert.Empty(sheet.Centerlines.Items)
        Dim s As AutomatedCenterlineSettings = Nothing
        view.GetAutomatedCenterlineSettings(s)
        Assert.Equal({True, True, True, False, False, False}, {s.ApplyToHoles, s.ApplyToCircularPatterns, s.ApplyToRectangularPatterns, s.ApplyToCylinders, s.ApplyToFillets, s.ApplyToBends})
    End Sub

End Class
