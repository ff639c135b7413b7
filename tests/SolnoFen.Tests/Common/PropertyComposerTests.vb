Imports System.Windows.Forms
Imports SolnoFen.Common
Imports Xunit

Public Class PropertyComposerTests

    <Fact>
    Public Sub TheComposerOpensOnAPartAndItsComposedValueIsWrittenIntoThePropertySet()
        Dim doc As New Inventor.PartDocument With {.DocumentType = Inventor.DocumentTypeEnum.kPartDocumentObject, .SubType = "PRODUCT_COMPONENT_VERSION"}
        Dim design As Inventor.PropertySet = doc.PropertySets.Store(New Inventor.PropertySet With {.Name = "Design Tracking Properties", .DisplayName = "Project"})
        design.Store(New Inventor.Property With {.Name = "Part Number", .DisplayName = "Part Number", .Value = "P-100", .Parent = design})
        Dim user As Inventor.PropertySet = doc.PropertySets.Store(New Inventor.PropertySet With {.Name = "Inventor User Defined Properties", .DisplayName = "Custom"})
        Dim composed As Inventor.Property = user.Store(New Inventor.Property With {.Name = "Composed", .DisplayName = "Composed", .Value = String.Empty, .Parent = user})
        QuaneRia.g_inventorApplication = New Inventor.Application With {.ActiveDocument = doc}

        Using frm As New fPropertyComposer()
            frm.f_PropertyComposer_FormStart()
            frm.Show()
            Application.DoEvents()
            frm.cmbPropertySet.Text = "Design Tracking Properties"
            frm.cmbProperty.Text = "Part Number"
            frm.btnAddProperty.PerformClick()
            frm.rtbTemplate.AppendText("-A")
            frm.btnSelect.PerformClick()

            Assert.True(frm._Select_Clicked)
            Assert.Equal("Part Number-A", frm._oSelectedText)
            QuaneRia.oGF.f_PropertySet_Property_Value_GetOrSet(QuaneRia.oGF.f_PropertySet_Custom_Property(doc, "Composed"), QuaneRia.oGF.f_RichTextBox_GetValuesFromList(frm._SelectedTemplateSegments, doc))
        End Using
        Assert.Equal("Part Number-A", composed.Value)
    End Sub

End Class
