Imports Inventor
Imports SolnoFen.Common
Imports Xunit

Public Class PartsListTests

    <Fact>
    Public Sub EmptyColumnsAreRemovedAndTheBalloonsOfHiddenRowsDeleted()
        Dim sheet As New Sheet
        Dim pl As PartsList = sheet.PartsLists.Store(New PartsList)
        Dim item = pl.PartsListColumns.Add(), blank = pl.PartsListColumns.Add(), hiddenOnly = pl.PartsListColumns.Add()
        Dim balloons As New List(Of Balloon)
        For Each cells In {({"1", "", ""}, True), ({"2", " ", "x"}, False)}
            Dim row As PartsListRow = pl.PartsListRows.Store(New PartsListRow With {.Visible = cells.Item2, .Ballooned = True})
            For Each v In cells.Item1
                row.Store(New PartsListCell With {.Value = v})
            Next
            Dim bomRow As New DrawingBOMRow With {.BOMRow = New BOMRow}
            row.ReferencedRows.Store(bomRow)
            Dim b As Balloon = sheet.Balloons.Add()
            b.BalloonValueSets.Add().ReferencedRow = bomRow
            balloons.Add(b)
        Next

        Assert.True(GuiFactory.f_sheet_Partslist_PartsListColumns_DeleteEmptyColumns_AllOrSpecific(sheet, True))
        GuiFactory.S_Sheets_Balloons_Delete_Hidden_Rows_Balloons(sheet, pl)

        Assert.Equal({item}, pl.PartsListColumns.Items)
        Assert.Equal({balloons(0)}, sheet.Balloons.Items)
    End Sub

End Class
