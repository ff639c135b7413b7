' Wraps translator add-in saves and parts list handling on drawing sheets. The translator path
' runs through f_App_Translator, which fetches and checks the add-in and creates any missing
' context or options. SaveWithTranslator then loads default options, sets the file-browse
' mechanism, adds an option and saves through f_Transltor_SaveCopyAs, returning the file name from
' the data medium. The parts list part creates, copies and finds lists, and maps list levels to
' BOM view activation. It follows each list row to its drawing BOM row, BOM row and referenced
' document to set visibility, and removes empty columns. Most members catch errors and return
' Nothing, False or an empty string.
Imports SolnoFen.Shield
Imports Inventor
Imports System.Environment


Partial Friend Class InventorHelpers

    'CopyTanslation Context into oContext and Options into oOptions variables
    'try to call the Plugin addin
    Friend Function f_App_Translator(ByVal oTranslatorId As String, Optional ByRef oContext As Inventor.TranslationContext = Nothing, Optional ByRef oOptions As Inventor.NameValueMap = Nothing) As TranslatorAddIn
        ' Returns Nothing when the add-in is not found or f_Application_Plugin_Status reports
        ' False. Context and options are created only when the caller passed Nothing, so objects
        ' the caller already holds are kept and returned through ByRef.
        Try
            Dim oTranslator As TranslatorAddIn = f_Application_Plugin(oTranslatorId)

            If oTranslator Is Nothing Then Return Nothing

            If f_Application_Plugin_Status(oTranslator, False, True) = False Then Return Nothing

            'We want to fill Parameters if they are not
            If oContext Is Nothing Then oContext = f_App_oTO_CreateTranslationContext()
            If oOptions Is Nothing Then oOptions = f_App_oTO_CreateNameValueMap()

            Return oTranslator

        Catch
            Err.Clear()
        End Try

        Return Nothing
    End Function

    Private Function SaveWithTranslator(ByVal oTranslator As TranslatorAddIn, ByVal oTDoc As Object, ByVal oFullFilename As String, ByRef oContext As TranslationContext, ByRef oNameValueMap As Inventor.NameValueMap) As String
        ' HasSaveCopyAsOptions fills oNameValueMap with the translator's defaults, so it must run
        ' before the option below is added on top of them.
        If f_Transltor_HasSaveCopyAsOptions(oTranslator, oTDoc, oContext, oNameValueMap) = False Then Return Nothing
        f_App_oTO_TranslationContext_Type(oContext, IOMechanismEnum.kFileBrowseIOMechanism)

        ' This option is added for every translator passed here, not only STEP.
        S_App_NameValueMap_Add(oNameValueMap, "SaveAsSTEPVersion", 3)

        Dim oDataMedium As DataMedium = f_App_oTO_CreateDataMedium()
        f_TransientObjects_DataMedium_FileName(oDataMedium, oFullFilename)

        ' Returns the file name from the data medium, or an empty string if the save throws.
        Return f_Transltor_SaveCopyAs(oTranslator, oTDoc, oContext, oNameValueMap, oDataMedium)
    End Function

    'return true if we can set the output option
    Friend Function f_Transltor_HasSaveCopyAsOptions(ByVal oTranslator As TranslatorAddIn, ByVal oSourceObject As Object, ByRef oContext As Inventor.TranslationContext, ByRef oDefaultOptions As Inventor.NameValueMap) As Boolean
        Try
            Return oTranslator.HasSaveCopyAsOptions(oSourceObject, oContext, oDefaultOptions)
        Catch
            Err.Clear()
        End Try

        Return False
    End Function

    Friend Function f_Transltor_SaveCopyAs(ByVal oTranslator As TranslatorAddIn, ByVal oSourceObject As Object, ByVal oContext As Inventor.TranslationContext, ByVal oDefaultOptions As Inventor.NameValueMap, ByVal oTargetData As Inventor.DataMedium) As String
        Try
            oTranslator.SaveCopyAs(oSourceObject, oContext, oDefaultOptions, oTargetData)
            ' The name returned comes from the data medium after the save, so
            ' f_Export_XT_XB_ParaSolid can test that this file exists.
            Return f_TransientObjects_DataMedium_FileName(oTargetData, String.Empty)
        Catch
            Err.Clear()
        End Try

        Return String.Empty
    End Function

#Region "PartsList Assembly partslist"
#Region "PartsList Filters"

    ''' <summary>
    ''' Checks the BOM for the requested level first, then activates the sheet's parent document so
    ''' the list is added there. oUseDoc chooses between building the list from the model document
    ''' and building it from the drawing view. Returns Nothing if Add throws.
    ''' </summary>
    Friend Function f_Draw_Create_Parts_List(ByVal oTModelDoc As Document, ByRef oTSheet As Sheet, ByVal oUseDoc As Boolean, ByVal oInSertionPoint As Point2d, Optional oLevel As PartsListLevelEnum = PartsListLevelEnum.kStructured, Optional ByVal oTDrawView As DrawingView = Nothing, Optional oNumberingScheme As Object = Nothing, Optional ByVal oNumberOfSections As Integer = 1, Optional ByVal oWrapLeft As Boolean = True) As PartsList
        Try
            'Check Level
            f_Sheet_Partslist_CheckBOMForPartsList(oLevel, oTDrawView, oTModelDoc)

            ' Set a reference to the Active document, so that destimation is the one which will reeive the PL
            f_Activate_Doc(oTSheet.Parent, False)

            If oUseDoc Then
                Return oTSheet.PartsLists.Add(oTModelDoc, oInSertionPoint, oLevel, oNumberingScheme, oNumberOfSections, oWrapLeft)
            Else
                Return oTSheet.PartsLists.Add(oTDrawView, oInSertionPoint, oLevel, oNumberingScheme, oNumberOfSections, oWrapLeft)
            End If

        Catch
            Err.Clear()
        End Try

        Return Nothing
    End Function

    Friend Function f_Sheet_Partslist_CopyTo(ByVal oTPL As PartsList, ByRef oTargetSheet As Sheet) As PartsList
        Try
            Return oTPL.CopyTo(oTargetSheet)
        Catch
            Err.Clear()
        End Try

        Return Nothing
    End Function

    Friend Function f_Sheet_Partslist_CheckBOMForPartsList(ByVal oLevel As PartsListLevelEnum, Optional ByRef oTDrawView As DrawingView = Nothing, Optional ByRef oTModelDoc As Document = Nothing) As Boolean
        ' Levels that LevelToBomDepth does not map give 0, which ends the check with False.
        Dim oBOMType As Integer = LevelToBomDepth(oLevel)
        If oBOMType = 0 Then Return False

        ' At least one of view or document is needed; when only the view is given, the document is
        ' taken from it and handed back through ByRef.
        If oTDrawView Is Nothing And oTModelDoc Is Nothing Then Return False

        'Checking that BomEnums to All Views so print unreferenced Parts list
        'Check that the Bom BomStructureoEnum to All if possible otherwise what is in the 3D
        If oTModelDoc Is Nothing Then oTModelDoc = f_Sheet_View_Referencing_Doc(oTDrawView)

        If oTModelDoc Is Nothing Then Return False

        ' The check succeeds only when f_BOM_View_Activation returns a view for this depth.
        Dim oBomView As BOMView = f_BOM_View_Activation(oTModelDoc, oBOMType)

        If oBomView Is Nothing Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' kStructured maps to 1, kStructuredAllLevels to 2 and kPartsOnly to 3; any other level gives
    ''' 0, which callers treat as failure.
    ''' </summary>
    Private Function LevelToBomDepth(ByVal oLevel As PartsListLevelEnum) As Integer
        'Need to set to the to the right BomTyoe

        Select Case oLevel
            Case PartsListLevelEnum.kStructuredAllLevels
                Return 2
            Case PartsListLevelEnum.kStructured
                Return 1
            Case PartsListLevelEnum.kPartsOnly
                Return 3
        End Select

        Return 0
    End Function

    'Set the PL rows visible only if they are meant to be in this document
    Friend Sub S_Draw_PL_ShowDocRows(ByVal oTDoc As Document, ByRef oTPL As PartsList)
        ' A row is shown only when it is not suppressed, has a referenced document and that
        ' document is oTDoc; all other rows are hidden. Visible is written only when it would
        ' change.
        For Each oPrtCol As PartsListRow In oTPL.PartsListRows

            Dim oTRefDoc As Document = f_Draw_PL_Row_Ref_Doc(oPrtCol)

            If f_Draw_PL_Suppressed_PLRow(oPrtCol) Or oTRefDoc Is Nothing Then
                If oPrtCol.Visible Then oPrtCol.Visible = False
            Else
                If f_is_the_Same_Doc(oTRefDoc, oTDoc) Then
                    If oPrtCol.Visible = False Then oPrtCol.Visible = True
                Else
                    If oPrtCol.Visible Then oPrtCol.Visible = False
                End If
            End If

        Next

    End Sub

    'Return true if a row of the PL can be expanded but is collapsed
    Private Function HasCollapsedRows(ByVal oPL As PartsList) As Boolean
        ' Returns True at the first row that is expandable but not expanded; an empty list gives
        ' False.
        For Each oPLRow As PartsListRow In oPL.PartsListRows
            If oPLRow.Expandable AndAlso Not oPLRow.Expanded Then Return True
        Next

        Return False
    End Function

    'Return the PartListRow List
    Friend Function f_Sheet_PL_PartsListRows(ByVal oPL As PartsList) As PartsListRows
        Try
            Return oPL.PartsListRows
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    Friend Function f_Sheet_PL_PartsListRows_Item(ByVal oPL As PartsList, ByVal oIndex As Integer) As PartsListRow
        Try
            ' The index goes straight to the rows collection, where 1 is the first row; an index
            ' out of range gives Nothing.
            Return f_Sheet_PL_PartsListRows(oPL)(oIndex)
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    'Return the Document referenced by the PL row
    Friend Function f_Draw_PL_Row_Ref_Doc(ByVal oPLRow As PartsListRow) As Document
        Try
            ' Only the first referenced file is used; a row without one gives Nothing.
            Return oPLRow.ReferencedFiles(1).ReferencedDocument
        Catch
            Return Nothing
        End Try
    End Function

    'Return true if the BOM row behind the PL row has no quantity
    Friend Function f_Draw_PL_Suppressed_PLRow(ByVal oPLRow As PartsListRow) As Boolean
        Try
            Dim oDrawingBOMRow As DrawingBOMRow = f_Draw_PL_DrawBom_row(oPLRow)
            ' A row whose BOM row has an ItemQuantity of 0 counts as suppressed. Any exception is
            ' shown on the status bar and the row counts as not suppressed.
            If QuaneRia.GuiFactory.f_Draw_PL_Bom_row_Of_DrawingBOMRow(oDrawingBOMRow).ItemQuantity = 0 Then Return True
        Catch ex As Exception
            f_StatusBar(ex.Message)
            Err.Clear()
        End Try

        Return False
    End Function

    'Return the BOMView related ti the PL
    Friend Function f_Sheet_PL_BOMView(ByVal oPL As PartsList) As BOMView
        Try
            ' The BOM view is taken from the first row only, so a list with no rows gives Nothing.
            Return f_BOM_BOMViewOfBOMRow(f_Draw_PL_GetBOMRow_of_PLRow(f_Sheet_PL_PartsListRows_Item(oPL, 1)))
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    'influence the PartListRow Visibility
    Friend Function f_Sheet_PL_PartsListRow_Visible(ByRef oPlRow As Inventor.PartsListRow, Optional oVisible As Object = Nothing) As Boolean
        Try
            ' Visibility is changed only when oVisible is given; the current value is returned,
            ' and True is returned when the row cannot be read.
            If Not oVisible Is Nothing Then oPlRow.Visible = oVisible
            Return oPlRow.Visible
        Catch
            Err.Clear()
        End Try

        Return True
    End Function

    Friend Function f_Sheet_PL_DrawingBOM(ByVal oPL As PartsList) As Inventor.DrawingBOM
        Try
            ' The drawing BOM is found as the Parent of the first row's drawing BOM row.
            Return f_Draw_PL_DrawBom_row(QuaneRia.GuiFactory.f_Sheet_PL_PartsListRows_Item(oPL, 1)).Parent
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    Friend Function f_Drawing_DrawingBOM(ByVal oDrawDoc As DrawingDocument, Optional ByVal oIndex As Integer = 1) As DrawingBOM
        Try
            Return oDrawDoc.DrawingBOMs(oIndex)
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function


    Friend Function f_Draw_PL_DrawBom_row(ByVal oPLRow As PartsListRow) As DrawingBOMRow
        Try
            ' Only the first referenced drawing BOM row is used.
            Return oPLRow.ReferencedRows(1)
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

    Friend Function f_Draw_PL_Bom_row_Of_DrawingBOMRow(ByVal oDrawingBOMRow As DrawingBOMRow) As BOMRow
        Try
            Return oDrawingBOMRow.BOMRow
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    Friend Function f_Draw_PL_GetBOMRow_of_PLRow(ByVal oPLRow As PartsListRow) As BOMRow
        Try
            Dim oDrawingBOMRow As DrawingBOMRow = f_Draw_PL_DrawBom_row(oPLRow)
            ' A row without a drawing BOM row stops the chain here with Nothing.
            If oDrawingBOMRow Is Nothing Then Return Nothing

            Return f_Draw_PL_Bom_row_Of_DrawingBOMRow(oDrawingBOMRow)
        Catch
            Err.Clear()
        End Try

        Return Nothing
    End Function


    Friend Function f_PartsList_RefDocument(ByVal oPl As PartsList) As Document
        Try
            Return oPl.ReferencedDocumentDescriptor.ReferencedDocument
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

    Friend Function f_Draw_PartsList_GetPLUsingRefDoc(ByVal oTDrawDoc As DrawingDocument, ByVal oTREFDoc As Document) As PartsList
        Try
            ' Sheets and their lists are searched in order, and the first list whose referenced
            ' document matches oTREFDoc is returned.
            For Each oTSht As Sheet In oTDrawDoc.Sheets
                For Each oPL As PartsList In oTSht.PartsLists
                    Dim oDoc = f_PartsList_RefDocument(oPL)
                    If f_is_the_Same_Doc(oDoc, oTREFDoc) Then Return oPL
                Next
            Next
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    Friend Function f_Sheet_PartslistLevel(ByVal oPl As PartsList) As PartsListLevelEnum
        Try
            Return oPl.Level
        Catch
            Err.Clear()
        End Try
        Return 0
    End Function

    Friend Function f_Sheet_PartsList_GetPL(ByVal oTSheet As Sheet) As PartsList
        Try
            ' A sheet with one list returns it directly. With several lists, the one attached to
            ' the sheet's front view is chosen, and Nothing is returned when none is.
            If oTSheet.PartsLists.Count < 1 Then Return Nothing
            If oTSheet.PartsLists.Count = 1 Then Return oTSheet.PartsLists(1)

            Dim oFrontView As DrawingView = f_Drawing_Sheets_Front_View(oTSheet)

            For Each oTPL As PartsList In oTSheet.PartsLists
                If oTPL.ParentView Is oFrontView Then Return oTPL
            Next
        Catch
            Err.Clear()
        End Try

        Return Nothing
    End Function

#End Region

#Region "Partslist columns"
    ''' <summary>
    ''' Looks the column up by oPropIdentifier first; DeleteEmptyColumnsInList passes a column index
    ''' here. A column is added only when the lookup fails and oCreateIfMissing is set, using the
    ''' given property type, set id, target index and insert-before flag. The result is Nothing if
    ''' both steps fail.
    ''' </summary>
    Friend Function f_sheet_Partslist_PartsListColumns_GetOrAdd(ByVal oTPl As PartsList, ByVal oPropIdentifier As Object, Optional oCreateIfMissing As Boolean = False, Optional oPropertyType As PropertyTypeEnum = PropertyTypeEnum.kFileProperty, Optional oPropertySetId As String = "", Optional oTargetIndex As Integer = 0, Optional oInsertBefore As Boolean = True) As PartsListColumn
        Dim oTC As PartsListColumn = Nothing

        Try
            oTC = oTPl.PartsListColumns(oPropIdentifier)
        Catch
            Err.Clear()
        End Try

        If Not oCreateIfMissing OrElse oTC IsNot Nothing Then Return oTC

        Try
            oTC = oTPl.PartsListColumns.Add(oPropertyType, oPropertySetId, oPropIdentifier, oTargetIndex, oInsertBefore)
        Catch
            Err.Clear()
        End Try

        Return oTC
    End Function

    ''' <summary>
    ''' When oPL is given, only that list is processed; otherwise every list on the sheet is, and
    ''' the result is True if any column was removed.
    ''' </summary>
    Friend Function f_sheet_Partslist_PartsListColumns_DeleteEmptyColumns_AllOrSpecific(ByRef oTSheet As Sheet, Optional ByVal oSkipHiddenRows As Boolean = False, Optional ByRef oPL As PartsList = Nothing) As Boolean
        Dim oTFileSav As Boolean = False

        If Not oPL Is Nothing Then Return DeleteEmptyColumnsInList(oPL, oSkipHiddenRows)

        For Each oTLst As PartsList In oTSheet.PartsLists
            ' And evaluates both sides, so DeleteEmptyColumnsInList still runs for every list
            ' after one has returned True.
            If DeleteEmptyColumnsInList(oTLst, oSkipHiddenRows) And oTFileSav = False Then oTFileSav = True
        Next

        Return oTFileSav

    End Function

    Private Function DeleteEmptyColumnsInList(ByRef oPL As PartsList, ByVal oSkipHiddenRows As Boolean) As Boolean
        Dim oTFileSav As Boolean = False
        ' Columns are walked from last to first, so deleting one does not shift the ones still to
        ' visit: with 5 columns, deleting column 3 leaves columns 1 and 2 at the same indexes.
        For i = oPL.PartsListColumns.Count To 1 Step -1
            Dim oPLC As PartsListColumn = f_sheet_Partslist_PartsListColumns_GetOrAdd(oPL, i)
            If Not oPLC Is Nothing Then
                ' Emptiness is judged by IsPartsListColumnEmpty, which is given the
                ' skip-hidden-rows flag.
                If IsPartsListColumnEmpty(oPL, i, oSkipHiddenRows) Then
                    oTFileSav = True

                    f_sheet_Partslist_PartsListColumns_DeleteColumn(oPLC)
                End If
            End If
        Next
        Return oTFileSav
    End Function

    Friend Function f_PL_RowCell(ByVal oTRow As PartsListRow, ByVal oColumnIndex As Integer) As PartsListCell
        Try

            ' Cells are indexed by column position starting at 1; an index out of range gives
            ' Nothing.
            Return oTRow(oColumnIndex)
        Catch
            Err.Clear()
        End Try

        Return Nothing
    End Function

    Friend Function f_PL_RowCell_Value(ByRef oPLCell As PartsListCell, Optional oStringVal As Object = Nothing) As String
        Try
            ' The value is written only when oStringVal is given; the value read afterwards is
            ' returned, or an empty string on failure.
            If Not oStringVal Is Nothing Then oPLCell.Value = oStringVal

            Return oPLCell.Value
        Catch
            Err.Clear()
        End Try

        Return String.Empty
    End Function

#End Region

#End Region

End Class
