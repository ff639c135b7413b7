Imports Inventor
Imports SolnoFen.Common
Imports Xunit

Public Class BomTests

    Private Shared Function Row(number As String, doc As Document, Optional parentSuppressed As Boolean = False) As BOMRow
        Dim def As New PartComponentDefinition With {.Document = doc,
            .RangeBox = New Box With {.MinPoint = New Point, .MaxPoint = New Point With {.X = 1}}}
        doc.ComponentDefinition = def
        Dim r As New BOMRow With {.ItemNumber = number}
        r.ComponentDefinitions.Store(def)
        ' The content-centre check reads the Suppressed flag of the occurrence's parent (GetNestedBoolFlag).
        r.ComponentOccurrences.Store(New ComponentOccurrence With {.Definition = def, .Parent = New ComponentOccurrence With {.Suppressed = parentSuppressed}})
        Return r
    End Function

    <Fact>
    Public Sub TheBomIsReadDepthFirstWithEachDocumentOnceAndWithoutContentCenterParts()
        g_inventorApplication = New Application
        Dim docs = {"plate", "bolt", "sub", "pin"}.Select(Function(n) New PartDocument With {.FullFileName = "/p/" & n, .FullDocumentName = "/p/" & n}).ToArray()
        docs(1).PropertySets.Store(New PropertySet With {.Name = Enum_Content_Center_Parts_IProperties.Parent_Property_Set_Name})
        Dim view As New BOMView
        Dim children As New BOMRowsEnumerator
        children.Store(Row("3.1", docs(0)))
        children.Store(Row("3.2", docs(3)))
        view.BOMRows.Store(Row("1", docs(0)))
        view.BOMRows.Store(Row("2", docs(1), True))
        view.BOMRows.Store(Row("3", docs(2))).ChildRows = children

        Dim tuples = GuiFactory.f_BOM_Read_Tuples_Filtered(New AssemblyDocument, view)

        Assert.Equal({"1", "3", "3.2"}, tuples.Select(Function(t) t.Item1))
        Assert.Equal({docs(0), docs(2), docs(3)}, tuples.Select(Function(t) t.Item3))
    End Sub

    <Fact>
    Public Sub TheTubeExportStartedFromAPartEndsWithoutAnError()
        g_inventorApplication = New Application With {.ActiveDocument = New PartDocument With {.DocumentType = DocumentTypeEnum.kPartDocumentObject}}
        Assert.Null(Record.Exception(Sub() GuiFactory.f_TubesPipes_Export_BendingMachineOutputs()))
    End Sub

End Class
