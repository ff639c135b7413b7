Imports Inventor
Imports SolnoFen.Common
Imports Xunit

Public Class VisualityTests

    <Fact>
    Public Sub TheContentCenterPartsOfTheActiveAssemblyAreHiddenOrSuppressed()
        Dim asm As New AssemblyDocument With {.DocumentType = DocumentTypeEnum.kAssemblyDocumentObject, .ComponentDefinition = New AssemblyComponentDefinition}
        g_inventorApplication = New Application With {.ActiveDocument = asm}
        Dim bolt As New PartDocument, plate As New PartDocument
        bolt.PropertySets.Store(New PropertySet With {.Name = Enum_Content_Center_Parts_IProperties.Parent_Property_Set_Name})
        ' The member check reads the Suppressed flag of the occurrence's parent (GetNestedBoolFlag).
        Dim occs = {bolt, plate, bolt}.Select(Function(d) asm.ComponentDefinition.Occurrences.AllLeafOccurrences.Store(
            New ComponentOccurrence With {.Visible = True, .Parent = New ComponentOccurrence With {.Suppressed = True},
                                          .ReferencedDocumentDescriptor = New DocumentDescriptor With {.ReferencedDocument = d}})).ToArray()
        Dim rules As New Dictionary(Of String, Object) From {
            {StringLookup.GetString(-703964469), StringLookup.GetString(-703964429)}, {StringLookup.GetString(-703964480), False}}

        Assert.True(New VisualityWorker(rules).Run())

        Assert.Equal({False, True, False}, occs.Select(Function(o) o.Visible))
        rules(StringLookup.GetString(-703964469)) = StringLookup.GetString(-703981643)
        rules(StringLookup.GetString(-703964480)) = True
        Assert.True(New VisualityWorker(rules).Run())
        Assert.Equal({True, False, True}, occs.Select(Function(o) o.Suppressed))
    End Sub

End Class
