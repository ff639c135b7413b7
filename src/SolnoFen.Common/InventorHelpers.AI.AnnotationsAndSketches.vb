' Wraps Inventor API calls for drawing annotations (dimensions, general and bend notes, balloons,
' parts lists, title blocks, borders, revision tables and their definitions) and for planar
' sketches in part models, as one partial piece of the shared helper class. Each method makes a
' single API call or short chain inside Try/Catch, clears the VB Err object in the Catch, and
' returns a fallback: Nothing, False, 0 or a fixed enum value. So no method in this file throws,
' and callers can only tell success from failure by checking that fallback. The sketch methods
' share one path: f_AI_Sk_GetSketches resolves the component definition through f_Document_CDEF,
' and the count, name, lookup and add methods build on that result.
Imports Inventor

Partial Friend Class InventorHelpers


#Region "   Drawings"

#Region "    Dimension"
    ''' <summary>
    ''' Setzt den formatierten Text einer Bemaßung.
    ''' </summary>
    Friend Function f_AI_Dwg_SetDimensionTextOverride(ByVal oDim As DrawingDimension, oFormattedText As String) As Boolean
        Try

            ' The Text object is held as Object, so FormattedText below is bound at run time
            ' rather than checked at compile time. A dimension with no Text object returns False
            ' without raising an error.
            Dim oTextObj As Object = oDim.Text
            If oTextObj Is Nothing Then Return False
            oTextObj.FormattedText = oFormattedText
            Return True
        Catch
            ' The Catch block fills the VB Err object, so it is cleared here to keep later Err
            ' checks from seeing this swallowed failure; every Catch in this file does the same.
            Err.Clear()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Löscht Bemaßungen
    ''' </summary>
    Friend Function f_AI_Dwg_DeleteDimension(ByVal oDim As DrawingDimension) As Boolean
        Try
            ' Returns True only if Delete raised no exception; any failure gives False.
            oDim.Delete()
            Return True
        Catch
            Err.Clear()
            Return False
        End Try
    End Function

#End Region


#Region "    GeneralNote"
    ''' <summary>
    ''' Holt die GeneralNotes einer Drawing-Sheet
    ''' </summary>
    Friend Function f_AI_Dwg_GetGeneralNotes(ByVal oTSheet As Sheet) As GeneralNotes
        Try
            ' Gives the live collection from the sheet's DrawingNotes; a sheet that cannot be read
            ' gives Nothing instead of an error.
            Return oTSheet.DrawingNotes.GeneralNotes
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Liste der General-Notes
    ''' </summary>
    Friend Function f_AI_Dwg_ListGeneralNotes(ByVal oTSheet As Sheet) As List(Of GeneralNote)
        Try
            ' Copies the notes into a .NET list so callers can use list operations; if any step of
            ' the enumeration fails, the whole result is Nothing, never a partly filled list.
            Dim oRet As New List(Of GeneralNote)

            For Each oNote As GeneralNote In oTSheet.DrawingNotes.GeneralNotes
                oRet.Add(oNote)
            Next
            Return oRet
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Fügt der Zeichnung eine GeneralNote hinzu
    ''' </summary>
    Friend Function f_AI_Dwg_AddGeneralNote(ByVal oTSheet As Sheet, ByVal oPosition As Point2d, ByVal oFormattedText As String, Optional ByVal oTextStyle As Object = Nothing) As GeneralNote
        Try
            ' The text style is passed through as given, so the default Nothing is handed on to
            ' AddFitted unchanged; the new note is placed at oPosition.
            Return oTSheet.DrawingNotes.GeneralNotes.AddFitted(oPosition, oFormattedText, oTextStyle)
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

    Friend Function f_AI_Dwg_GetNoteText(ByVal oNote As GeneralNote) As String
        Try
            ' Reads Text, while f_AI_Dwg_SetNoteText writes FormattedText, so a value read here
            ' and written back is treated as formatted text.
            Return oNote.Text
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

    Friend Function f_AI_Dwg_SetNoteText(ByVal oNote As GeneralNote, ByVal oFormattedText As String) As Boolean
        Try
            ' Returns True once the assignment raises no exception.
            oNote.FormattedText = oFormattedText
            Return True
        Catch
            Err.Clear()
            Return False
        End Try
    End Function

    Friend Function f_AI_Dwg_DeleteNote(ByVal oNote As GeneralNote) As Boolean
        Try
            oNote.Delete()
            Return True
        Catch
            Err.Clear()
            Return False
        End Try
    End Function
#End Region

#Region "    BendNote"
    Friend Function f_AI_Dwg_AddBendNote(ByVal oTSheet As Sheet, ByVal oCurve As DrawingCurve) As BendNote
        Try
            ' The bend note is created from the given drawing curve; if Add throws for that curve,
            ' the result is Nothing.
            Return oTSheet.DrawingNotes.BendNotes.Add(oCurve)
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function
#End Region

#Region "   Balloon"
    ''' <summary>
    ''' Liste der Balloons
    ''' </summary>
    Friend Function f_AI_Dwg_ListBalloons(ByVal oTSheet As Sheet) As List(Of Balloon)
        Try
            ' Same copy-to-list pattern as the note list: a complete list of the sheet's balloons,
            ' or Nothing on any failure.
            Dim oRet As New List(Of Balloon)

            For Each oBlln As Balloon In oTSheet.Balloons
                oRet.Add(oBlln)
            Next
            Return oRet
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

    Friend Function f_AI_Dwg_GetBalloonValueSets(ByVal oBalloon As Balloon) As BalloonValueSets
        Try
            ' Returns the balloon's value sets collection as is; Nothing only when reading the
            ' property fails.
            Return oBalloon.BalloonValueSets
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

    Friend Function f_AI_Dwg_DeleteBalloon(ByVal oBalloon As Balloon) As Boolean
        Try
            oBalloon.Delete()
            Return True
        Catch
            Err.Clear()
            Return False
        End Try
    End Function
#End Region

#Region "   PartsList"
    ''' <summary>
    ''' Holt die PartsLists einer Sheet
    ''' </summary>
    Friend Function f_AI_Dwg_GetPartsLists(ByVal oTSheet As Sheet) As PartsLists
        Try
            ' The live PartsLists collection, unlike f_AI_Dwg_ListPartsLists, which returns a
            ' copied list.
            Return oTSheet.PartsLists
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Liste der PartsLists
    ''' </summary>
    Friend Function f_AI_Dwg_ListPartsLists(ByVal oTSheet As Sheet) As List(Of PartsList)
        Try
            ' An empty list means the sheet has no parts lists, while Nothing means the read or
            ' the enumeration failed.
            Dim oRet As New List(Of PartsList)

            For Each oPList As PartsList In oTSheet.PartsLists
                oRet.Add(oPList)
            Next
            Return oRet
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' PartList hinzufügen
    ''' </summary>
    ''' <param name="oViewOrModel">View oder Model</param>
    Friend Function f_AI_Dwg_AddPartsList(ByVal oTSheet As Sheet, ByVal oViewOrModel As Object, ByVal oPlacementPoint As Point2d, _
                                          Optional ByVal oLevel As PartsListLevelEnum = PartsListLevelEnum.kPartsOnly) As PartsList
        Try
            ' oViewOrModel is typed Object so either a drawing view or a model can be passed
            ' straight to Add; the level defaults to kPartsOnly when the caller leaves it out.
            Return oTSheet.PartsLists.Add(oViewOrModel, oPlacementPoint, oLevel)
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Anzahl der Zeilen der PartsList
    ''' </summary>
    Friend Function f_AI_Dwg_PartsListRowCount(ByVal oPartsList As PartsList) As Integer
        Try
            ' A failed read also gives 0, so 0 cannot be told apart from a parts list with no
            ' rows.
            Return oPartsList.PartsListRows.Count
        Catch
            Err.Clear()
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Exportiert eine PartsList
    ''' </summary>
    Friend Function f_AI_Dwg_ExportPartsList(ByVal oPartsList As PartsList, ByVal oFileName As String, ByVal oFileFormat As PartsListFileFormatEnum, Optional ByVal oOptions As Object = Nothing) As Boolean
        Try
            ' oOptions defaults to Nothing and is passed to Export as given; the format comes from
            ' PartsListFileFormatEnum.
            oPartsList.Export(oFileName, oFileFormat, oOptions)
            Return True
        Catch
            Err.Clear()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Partlist löschen
    ''' </summary>
    Friend Function f_AI_Dwg_DeletePartsList(ByVal oPartsList As PartsList) As Boolean
        Try
            oPartsList.Delete()
            Return True
        Catch
            Err.Clear()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Position der Partlist setzen
    ''' </summary>
    Friend Function f_AI_Dwg_SetPartsListPosition(ByVal oPartsList As PartsList, ByVal oPosition As Point2d) As Boolean
        Try
            ' Moves the parts list by assigning a new Position point; True means the assignment
            ' raised no exception.
            oPartsList.Position = oPosition
            Return True
        Catch
            Err.Clear()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Zellenanzahl einer Zeile der PartsList
    ''' </summary>
    Friend Function f_AI_Dwg_PartsListRowCellCount(ByVal oRow As PartsListRow) As Integer
        Try
            ' Returns the cell count from the row's Count; 0 on failure, the same value an empty
            ' row would give.
            Return oRow.Count
        Catch
            Err.Clear()
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Setzt den Spaltenkopf einer PartsList 
    ''' </summary>
    Friend Function f_AI_Dwg_SetColumnHeader(ByVal oColumn As PartsListColumn, ByVal oTitle As String) As Boolean
        Try
            ' True once the column title is assigned without an exception.
            oColumn.Title = oTitle
            Return True
        Catch
            Err.Clear()
            Return False
        End Try
    End Function
#End Region

#Region "   Sheet"

#Region "   TitleBlocks"
    ''' <summary>
    ''' Holt den Schriftfeldkopf einer Sheet
    ''' </summary>
    Friend Function f_AI_Dwg_GetTitleBlock(ByVal oTSheet As Sheet) As TitleBlock
        Try
            ' Returns whatever the sheet reports as its title block, or Nothing if the read
            ' throws.
            Return oTSheet.TitleBlock
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Fügt der Zeichnung einen Schriftfeldkopf hinzu
    ''' </summary>
    Friend Function f_AI_Dwg_AddTitleBlock(ByVal oTSheet As Sheet, ByVal oTitleBlockDefinition As Object, Optional ByVal oLocation As Object = Nothing, Optional ByVal oPromptStrings As Object = Nothing) As TitleBlock
        Try
            ' Location and prompt strings default to Nothing and are passed through to
            ' AddTitleBlock; compare f_AI_Dwg_AddBorder, whose prompt default is an empty string.
            Return oTSheet.AddTitleBlock(oTitleBlockDefinition, oLocation, oPromptStrings)
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function
#End Region

#Region "   Borders"
    ''' <summary>
    ''' Holt einen Border einer Sheet
    ''' </summary>
    Friend Function f_AI_Dwg_GetBorder(ByVal oTSheet As Sheet) As Border
        Try
            ' Returns the sheet's Border, or Nothing if the read throws.
            Return oTSheet.Border
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function
#End Region

    Friend Function f_AI_Dwg_GetRevisionTables(ByVal oTSheet As Sheet) As RevisionTables
        Try
            ' The live RevisionTables collection of the sheet; f_AI_Dwg_ListRevisionTables gives a
            ' copied list instead.
            Return oTSheet.RevisionTables
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

    Friend Function f_AI_Dwg_ListRevisionTables(ByVal oTSheet As Sheet) As List(Of RevisionTable)
        Try
            ' Nothing on any failure, otherwise one entry per revision table in collection order.
            Dim oRet As New List(Of RevisionTable)

            For Each oTable As RevisionTable In oTSheet.RevisionTables
                oRet.Add(oTable)
            Next
            Return oRet
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

    Friend Function f_AI_Dwg_ExportRevisionTable(ByVal oRevTable As RevisionTable, ByVal oFileName As String, ByVal oFileFormat As FileFormatEnum, Optional ByVal oOptions As Object = Nothing) As Boolean
        Try
            ' Unlike the parts list export, the format here is typed as FileFormatEnum; options
            ' default to Nothing and are passed to Export as given.
            oRevTable.Export(oFileName, oFileFormat, oOptions)
            Return True
        Catch
            Err.Clear()
            Return False
        End Try
    End Function

#Region "   Definitions"
    ''' <summary>
    ''' TitleBlockDefinitions einer DrawingDocument
    ''' </summary>
    Friend Function f_AI_Dwg_GetTitleBlockDefinitions(ByVal oDraw As DrawingDocument) As TitleBlockDefinitions
        Try
            ' Returns the drawing document's title block definitions, or Nothing if the read
            ' throws.
            Return oDraw.TitleBlockDefinitions
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' BorderDefinitions einer DrawingDocument
    ''' </summary>
    Friend Function f_AI_Dwg_GetBorderDefinitions(ByVal oDraw As DrawingDocument) As BorderDefinitions
        Try
            ' Returns the drawing document's border definitions, or Nothing if the read throws.
            Return oDraw.BorderDefinitions
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Kopiert eine TitleBlockDefinitions in eine andere DrawingDocument
    ''' </summary>
    ''' <param name="oReplace">Vorhandene Defintion wird durch neue ersetzt</param>
    Friend Function f_AI_Dwg_TitleBlockDef_CopyTo(ByVal oTBDef As TitleBlockDefinition, ByVal oTargetDraw As DrawingDocument, ByVal oReplace As Boolean) As TitleBlockDefinition
        Try
            ' Returns the definition that CopyTo reports in the target document; oReplace is
            ' passed through unchanged, and any failure gives Nothing.
            Return oTBDef.CopyTo(oTargetDraw, oReplace)
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Kopiert eine BorderDefinitions in eine andere DrawingDocument
    ''' </summary>
    ''' <param name="oReplace">Vorhandene Defintion wird durch neue ersetzt</param>
    Friend Function f_AI_Dwg_BorderDef_CopyTo(ByVal oBDDef As BorderDefinition, ByVal oTargetDraw As DrawingDocument, ByVal oReplace As Boolean) As BorderDefinition
        Try
            ' Same as the title block copy: the result of CopyTo, or Nothing on failure.
            Return oBDDef.CopyTo(oTargetDraw, oReplace)
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

    Friend Function f_AI_Dwg_TitleBlockDef_GetName(ByVal oTBDef As Object) As String
        Try
            ' oTBDef is typed Object, so Name is resolved at run time and any object with a
            ' readable Name works; Nothing on failure.
            Return oTBDef.Name
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

    Friend Sub f_AI_Dwg_TitleBlockDef_SetName(ByVal oTBDef As Object, ByVal oName As String)
        Try
            ' Being a Sub, a failed rename is swallowed and the caller gets no signal; read the
            ' name back to confirm.
            oTBDef.Name = oName
        Catch
            Err.Clear()
        End Try
    End Sub

    Friend Function f_AI_Dwg_BorderDef_GetName(ByVal oBDDef As Object) As String
        Try
            ' Late-bound like the title block variant; Nothing when Name cannot be read.
            Return oBDDef.Name
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

    Friend Sub f_AI_Dwg_BorderDef_SetName(ByVal oBDDef As Object, ByVal oName As String)
        Try
            ' Failure is silent here too; the caller gets no result to check.
            oBDDef.Name = oName
        Catch
            Err.Clear()
        End Try
    End Sub

    Friend Function f_AI_Dwg_BorderDef_IsDefault(ByVal oBDDef As Object) As Boolean
        Try
            ' False both for a definition that is not the default and for a read that failed.
            Return oBDDef.IsDefault
        Catch
            Err.Clear()
            Return False
        End Try
    End Function

    Friend Function f_AI_Dwg_Def_GetType(ByVal oDef As Object) As ObjectTypeEnum
        Try
            ' Type is read late-bound into an Integer, then returned as ObjectTypeEnum through an
            ' implicit conversion.
            Dim oType As Integer = oDef.Type
            Return oType
        Catch
            Err.Clear()
            ' On failure a fixed constant is returned instead of a read type, so callers can test
            ' for this exact value.
            Return 2130706483
        End Try
    End Function
#End Region

#Region "     TitleBlock"
    Friend Function f_AI_Dwg_GetTitleBlockLocation(ByVal oTitleBlock As TitleBlock) As TitleBlockLocationEnum
        Try
            ' Returns the title block's Location as read from the object.
            Return oTitleBlock.Location
        Catch
            Err.Clear()
            ' The fallback is kBottomRightPosition, so a failed read looks the same as a title
            ' block that really sits bottom right.
            Return TitleBlockLocationEnum.kBottomRightPosition
        End Try
    End Function

    Friend Function f_AI_Dwg_GetTitleBlockRangeBox(ByVal oTitleBlock As TitleBlock) As Box2d
        Try
            ' The range box of the title block, or Nothing if it cannot be read.
            Return oTitleBlock.RangeBox
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function
#End Region

#Region "     Border"
    Friend Function f_AI_Dwg_GetBorderRangeBox(ByVal oBorder As Border) As Box2d
        Try
            ' The range box of the border, or Nothing if it cannot be read.
            Return oBorder.RangeBox
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

    Friend Function f_AI_Dwg_AddBorder(ByVal oTSheet As Sheet, ByVal oBorderDefinition As Object, Optional ByVal oPromptStrings As Object = "") As Border
        Try
            ' oPromptStrings defaults to an empty string rather than Nothing and is passed to
            ' AddBorder as given.
            Return oTSheet.AddBorder(oBorderDefinition, oPromptStrings)
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function
#End Region

#End Region


#End Region


#Region "   Part"
#Region "   Sketches"

    ''' <summary>
    ''' Holt zur aktuellen Modellgeometrie die Skizzen
    ''' </summary>
    ''' <param name="oTDoc">TrägerDokument oder Nothing für ActiveEditDocument</param>
    ''' <returns>PlanarSketches</returns>
    Friend Function f_AI_Sk_GetSketches(ByVal oTDoc As Document) As PlanarSketches
        Try
            ' The component definition comes from f_Document_CDEF for oTDoc; when it returns
            ' Nothing, so does this method, before Sketches is touched.
            Dim oCDef As ComponentDefinition = f_Document_CDEF(oTDoc)
            If oCDef Is Nothing Then Return Nothing
            ' CObj switches to late binding, so Sketches is looked up at run time on the actual
            ' definition object and the result is converted to PlanarSketches on return.
            Return CObj(oCDef).Sketches
        Catch
            Err.Clear()
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Anzahl der Skizzen im Part
    ''' </summary>
    ''' <param name="oTDoc">TrägerDokument oder Nothing für ActiveEditDocument</param>
    ''' <returns>Anzahl</returns>
    Friend Function f_AI_Sk_Count(ByVal oTDoc As Document) As Integer
        Try
            ' Builds on f_AI_Sk_GetSketches; a missing collection and a failed count both give 0,
            ' the same as a model with no sketches.
            Dim oPSks As PlanarSketches = f_AI_Sk_GetSketches(oTDoc)
            If oPSks Is Nothing Then Return 0

            Return oPSks.Count
        Catch
            Err.Clear()
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Liste der Skizzen-Namen im Part
    ''' </summary>
    ''' <param name="oTDoc">TrägerDokument oder Nothing für ActiveEditDocument</param>
    ''' <returns>Liste aus Namen</returns>
    Friend Function f_AI_Sk_ListNames(ByVal oTDoc As Document) As List(Of String)
        Try
            Dim oPSks As PlanarSketches = f_AI_Sk_GetSketches(oTDoc)
            ' Nothing when no sketches collection could be obtained, while a model with no
            ' sketches gives an empty list.
            If oPSks Is Nothing Then Return Nothing

            Dim oRet As New List(Of String)
            ' Names are added in collection order, one per sketch.
            For Each oPSk As PlanarSketch In oPSks
                oRet.Add(oPSk.Name)
            Next oPSk

            Return oRet
        Catch
            Err.Clear()
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Liefert eine Skizze 
    ''' </summary>
    ''' <param name="oTDoc">TrägerDokument oder Nothing für ActiveEditDocument</param>
    ''' <param name="oName">Skizzenname</param>
    ''' <returns>Skizze oder Nothing</returns>
    Friend Function f_AI_Sk_FindByName(ByVal oTDoc As Document, ByVal oName As String) As PlanarSketch
        Try
            Dim oPSks As PlanarSketches = f_AI_Sk_GetSketches(oTDoc)
            If oPSks Is Nothing Then Return Nothing

            ' A name that matches no sketch makes Item throw, which the Catch turns into Nothing.
            Return oPSks.Item(oName)
        Catch
            Err.Clear()
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Liefert eine Skizze 
    ''' </summary>
    ''' <param name="oTDoc">TrägerDokument oder Nothing für ActiveEditDocument</param>
    ''' <param name="oIndex">Index der Skizze</param>
    ''' <returns>Skizze oder Nothing</returns>
    Friend Function f_AI_Sk_GetByIndex(ByVal oTDoc As Document, ByVal oIndex As Integer) As PlanarSketch
        Try
            Dim oPSks As PlanarSketches = f_AI_Sk_GetSketches(oTDoc)
            If oPSks Is Nothing Then Return Nothing

            ' Inventor collections are 1-based, so index 1 is the first sketch; 0 or an index
            ' above the count makes Item throw, giving Nothing.
            Return oPSks.Item(oIndex)
        Catch
            Err.Clear()
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Skizze im Modell hinzufügen
    ''' </summary>
    ''' <param name="oTDoc">TrägerDokument oder Nothing für ActiveEditDocument</param>
    ''' <param name="oPlanarEntity">PlanarEntity</param>
    ''' <param name="oPlanarEntityIsOnSketchPlane">Flag ob PlanarEntity im Skizzenplane liegt oder die entsprechende Berechnung gemacht werden soll</param>
    ''' <returns>Skizze oder Nothing</returns>
    Friend Function f_AI_Sk_AddOnPlanarEntity(ByVal oTDoc As Document, ByVal oPlanarEntity As Object, _
                                              Optional ByVal oPlanarEntityIsOnSketchPlane As Boolean = False) As PlanarSketch
        Try
            Dim oCDef As ComponentDefinition = f_Document_CDEF(oTDoc)
            ' Returns Nothing before creating anything if no component definition is found.
            If oCDef Is Nothing Then Return Nothing

            ' The definition, planar entity and flag go to f_PlanarSketch_Create_sketch, which
            ' builds the sketch; its result is returned unchanged.
            Return f_PlanarSketch_Create_sketch(oCDef, oPlanarEntity, oPlanarEntityIsOnSketchPlane)
        Catch
            Err.Clear()
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Skizze im Modell hinzufügen
    ''' </summary>
    ''' <param name="oTDoc">TrägerDokument oder Nothing für ActiveEditDocument</param>
    ''' <param name="oFace">Fläche</param>
    ''' <param name="oPlanarEntityIsOnSketchPlane">Flag ob PlanarEntity im Skizzenplane liegt oder die entsprechende Berechnung gemacht werden soll</param>
    ''' <returns>Skizze oder Nothing</returns>
    Friend Function f_AI_Sk_AddOnFace(ByVal oTDoc As Document, ByVal oFace As Face, _
                                      Optional ByVal oPlanarEntityIsOnSketchPlane As Boolean = False) As PlanarSketch
        Try
            ' The face goes on as the Object planar entity; f_AI_Sk_AddOnPlanarEntity already
            ' catches its own errors, so this Try only guards the call itself.
            Return f_AI_Sk_AddOnPlanarEntity(oTDoc, oFace, oPlanarEntityIsOnSketchPlane)
        Catch
            Err.Clear()
            Return Nothing
        End Try

    End Function

#End Region
#End Region

End Class
