Imports Inventor
Imports SolnoFen.Common
Imports Xunit

Public Class TitleBlockTests

    <Fact>
    Public Sub TheLoggedTitleBlocksOfTheMasterReplaceOrJoinThoseOfTheTargetDrawing()
        g_inventorApplication = New Application
        Dim master As New DrawingDocument With {.DocumentType = DocumentTypeEnum.kDrawingDocumentObject, .FullFileName = "/m.idw", .FullDocumentName = "/m.idw"}
        Dim target As New DrawingDocument With {.DocumentType = DocumentTypeEnum.kDrawingDocumentObject, .FullFileName = "/t.idw", .FullDocumentName = "/t.idw"}
        g_inventorApplication.Documents.VisibleDocuments.Store(master)
        g_inventorApplication.Documents.VisibleDocuments.Store(target)
        For Each name In {"A", "B", "C"}
            master.TitleBlockDefinitions.Store(New TitleBlockDefinition With {.Name = name})
        Next
        Dim old = target.TitleBlockDefinitions.Store(New TitleBlockDefinition With {.Name = "A"})
        Dim errs As New List(Of Tuple(Of String, String))
        Dim rules As New Dictionary(Of String, Object) From {
            {"bm_oDrawing", master}, {"aoZ", errs}, {"bm_oSketchedDoc", New List(Of DrawingDocument) From {master, target}},
            {"bm_UpdateTitleBlockFragment", True},
            {"bm_Titleblock_Border_To_Update_Log", New List(Of Tuple(Of String, String, String, String)) From {
                Tuple.Create("A", "x", "-x", ""), Tuple.Create("B", "x", "", "")}}}

        Call New ReplaceTitleBlockWorker(rules).Run()

        Dim defs = target.TitleBlockDefinitions.Items.Cast(Of TitleBlockDefinition)()
        Assert.Equal({"A", "B"}, defs.Select(Function(d) d.Name))
        Assert.DoesNotContain(old, defs)
        Assert.Equal(3, master.TitleBlockDefinitions.Count)
        Assert.Empty(errs)
    End Sub

    <Fact>
    Public Sub ALoggedBorderMissingFromTheTargetIsCopiedOnce()
        g_inventorApplication = New Application
        Dim master As New DrawingDocument With {.DocumentType = DocumentTypeEnum.kDrawingDocumentObject, .FullFileName = "/m.idw"}
        Dim target As New DrawingDocument With {.DocumentType = DocumentTypeEnum.kDrawingDocumentObject, .FullFileName = "/t.idw"}
        g_inventorApplication.Documents.VisibleDocuments.Store(target)
        master.BorderDefinitions.Store(New BorderDefinition With {.Name = "D"})
        Dim rules As New Dictionary(Of String, Object) From {
            {"bm_oDrawing", master}, {"bm_oSketchedDoc", New List(Of DrawingDocument) From {target}}, {"bm_UpdateTitleBlockFragment", True},
            {"bm_Titleblock_Border_To_Update_Log", New List(Of Tuple(Of String, String, String, String)) From {Tuple.Create("D", "x", "", "")}}}

        Call New ReplaceTitleBlockWorker(rules).Run()

        Assert.Equal({"D"}, target.BorderDefinitions.Items.Cast(Of BorderDefinition)().Select(Function(d) d.Name))
    End Sub

    <Fact>
    Public Sub WithNothingLoggedToCopyTheSilentModeEnds()
        g_inventorApplication = New Application
        Dim master As New DrawingDocument With {.DocumentType = DocumentTypeEnum.kDrawingDocumentObject, .FullFileName = "/m.idw"}
        master.TitleBlockDefinitions.Store(New TitleBlockDefinition With {.Name = "A"})

        Call New ReplaceTitleBlockWorker(New Dictionary(Of String, Object) From {{"bm_oDrawing", master}}).Run()

        Assert.False(g_inventorApplication.SilentOperation)
    End Sub

End Class
