Imports Inventor
Imports SolnoFen.Common
Imports Xunit

Public Class BalloonTests

    <Fact>
    Public Sub UpdatingDeletesDetachedBalloonsAndThoseOfHiddenRows()
        g_inventorApplication = New Application
        Dim asm As New AssemblyDocument With {.DocumentType = DocumentTypeEnum.kAssemblyDocumentObject}
        Dim sheet As New Sheet
        ' A structured parts list (the level is read as the CAD program's number).
        Dim pl As PartsList = sheet.PartsLists.Store(New PartsList With {.Level = CType(46593, PartsListLevelEnum),
            .ReferencedDocumentDescriptor = New DocumentDescriptor With {.ReferencedDocument = asm}})
        Dim balloon = Function(attached As Boolean, row As DrawingBOMRow) As Balloon
                          Dim b As Balloon = sheet.Balloons.Add()
                          b.Attached = attached
                          b.BalloonValueSets.Add().ReferencedRow = row
                          Return b
                      End Function
        Dim kept As Balloon = Nothing
        For Each visible In {True, False}
            Dim row As New DrawingBOMRow With {.BOMRow = New BOMRow}
            pl.PartsListRows.Store(New PartsListRow With {.Visible = visible, .Ballooned = True}).ReferencedRows.Store(row)
            If visible Then kept = balloon(True, row) Else balloon(True, row)
        Next
        balloon(False, Nothing)

        GuiFactory.S_Draw_Sheet_Balloons_UpdateBalloons(sheet)

        Assert.Equal({kept}, sheet.Balloons.Items)
    End Sub

End Class
