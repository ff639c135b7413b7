Imports Inventor
Imports SolnoFen.Common
Imports Xunit

Public Class BrowserNodeTests

    <Fact>
    Public Sub PartsAreSortedByNameContentCenterPartsFoldedAwayAndEmptyFoldersDeleted()
        g_inventorApplication = New Application
        Dim asm As New AssemblyDocument With {.DocumentType = DocumentTypeEnum.kAssemblyDocumentObject, .ComponentDefinition = New AssemblyComponentDefinition}
        For i = 1 To 3
            asm.BrowserPanes.Store(New BrowserPane)
        Next
        ' The model pane is asked for as ChrW(3).
        Dim top As New BrowserNode
        asm.BrowserPanes(3).TopNode = top
        Dim node = Function(native As Object) top.BrowserNodes.Store(New BrowserNode With {.NativeObject = native, .Parent = top})
        Dim occ = Function(name As String) As BrowserNode
                      Dim doc As New PartDocument With {.FullFileName = "/p/" & name & ".ipt", .SubType = "PRODUCT_COMPONENT_VERSION"}
                      asm.ReferencedDocumentDescriptors.Store(New DocumentDescriptor With {.ReferencedDocument = doc})
                      Return node(New ComponentOccurrence With {.Name = name & ":1", .Definition = New PartComponentDefinition With {.Document = doc}})
                  End Function
        Dim eof = node(New EndOfFeatures), b = occ("b")
        Dim empty As New BrowserFolder With {.Name = "old"}
        empty.BrowserNode = node(empty)
        Dim a = occ("a"), bolt = occ("bolt")
        bolt.NativeObject.Definition.Document.PropertySets.Store(New PropertySet With {.Name = Enum_Content_Center_Parts_IProperties.Parent_Property_Set_Name}).Store(
            New [Property] With {.Name = Enum_Content_Center_Parts_IProperties.Cascade_Delete_Is_Disabled, .Value = "False"})

        Assert.True(New BNodeRearrangeWorker(asm, Nothing).Run())

        Dim sorted As BrowserFolder = top.BrowserFolders("+++ Sorted Objects")
        Assert.Equal({eof, sorted.BrowserNode, a, b}, top.BrowserNodes.Items)
        Assert.Equal({bolt}, sorted.BrowserNode.BrowserNodes.Items)
    End Sub

    <Fact>
    Public Sub ASuppressedOccurrenceStaysSuppressedAfterItsKindIsRead()
        g_inventorApplication = New Application
        Dim asm As New AssemblyDocument With {.DocumentType = DocumentTypeEnum.kAssemblyDocumentObject, .ComponentDefinition = New AssemblyComponentDefinition}
        For i = 1 To 3
            asm.BrowserPanes.Store(New BrowserPane)
        Next
        Dim doc As New PartDocument With {.FullFileName = "/p/a.ipt", .SubType = "PRODUCT_COMPONENT_VERSION"}
        asm.ReferencedDocumentDescriptors.Store(New DocumentDescriptor With {.ReferencedDocument = doc})
        Dim occ = asm.ComponentDefinition.Occurrences.Store(New ComponentOccurrence With {.Name = "a:1", .Definition = New PartComponentDefinition With {.Document = doc}, .Suppressed = True})

        Call New BNodeRearrangeWorker(asm, Nothing).Run()

        Assert.True(occ.Suppressed)
    End Sub

End Class
