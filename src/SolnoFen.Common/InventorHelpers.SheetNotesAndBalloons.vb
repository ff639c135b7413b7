' Sheet-level helpers for an Inventor drawing: they delete annotations (dimensions, center marks,
' balloons, notes, surface texture symbols), create and edit general notes, name sheets after the
' document they show, measure the lowest view edges, refresh sheets and add or rearrange balloons.
' Almost every Inventor call sits in a Try whose Catch only calls Err.Clear, so a failing item is
' skipped and the loop goes on, or the helper returns a default such as Nothing, False or an empty
' string. S_Sheet_Clear_Sicks runs the per-type removers in a fixed order with onlySick True, so
' only annotations that have lost their geometry are removed. Sheet renaming flows from
' S_Draw_Sheets_Rename_all_Sheets through S_Sheet_ReName, which resolves the name source with
' f_Sheet_REFDoc.
Option Strict Off
Option Explicit On


Imports Inventor
Imports System.Runtime.InteropServices

Partial Friend Class InventorHelpers


    ''' <summary>
    ''' With onlySick False every bend note is deleted; with True a note is kept when
    ''' f_Sheet_Notes_attached_Geometery finds an attached entity, and deleted when it returns
    ''' Nothing, including when the lookup throws. The Try around each note lets the loop continue
    ''' when one delete fails.
    ''' </summary>
    Friend Sub S_Sheet_Remove_BendNotes(ByRef oTSheet As Sheet, Optional ByVal onlySick As Boolean = False)
        For Each t_BendNote As BendNote In oTSheet.DrawingNotes.BendNotes
            Try
                If onlySick And f_Sheet_Notes_attached_Geometery(t_BendNote) IsNot Nothing Then Continue For
                t_BendNote.Delete()
            Catch
                Err.Clear()
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Unlike bend, chamfer, leader and punch notes, hole and thread notes are judged by their own
    ''' Attached flag rather than by the late-bound AttachedEntity lookup.
    ''' </summary>
    Friend Sub S_Sheet_Remove_HoleNotes(ByRef oTSheet As Sheet, Optional ByVal onlySick As Boolean = False)
        For Each t_HoleNote As HoleThreadNote In oTSheet.DrawingNotes.HoleThreadNotes
            Try
                If onlySick And t_HoleNote.Attached Then Continue For
                t_HoleNote.Delete()
            Catch
                Err.Clear()
            End Try
        Next
    End Sub

    Friend Sub S_Sheet_Remove_ChamferNotes(ByRef oTSheet As Sheet, Optional ByVal onlySick As Boolean = False)
        For Each t_ChamferNote As ChamferNote In oTSheet.DrawingNotes.ChamferNotes
            Try
                If onlySick And f_Sheet_Notes_attached_Geometery(t_ChamferNote) IsNot Nothing Then Continue For
                t_ChamferNote.Delete()
            Catch
                Err.Clear()
            End Try
        Next
    End Sub
    ''' <summary>
    ''' Has no onlySick filter, so every general note on the sheet is removed, and
    ''' S_Sheet_Clear_Sicks never calls it.
    ''' </summary>
    Friend Sub S_Sheet_Remove_GeneralNotes(ByRef oTSheet As Sheet)
        For Each t_GeneralNote As GeneralNote In oTSheet.DrawingNotes.GeneralNotes
            Try
                t_GeneralNote.Delete()
            Catch
                Err.Clear()
            End Try
        Next
    End Sub
    ''' <summary>
    ''' Returns True whatever happens, so the result says nothing about how many symbols were
    ''' deleted. AndAlso means the leader helpers run only when onlySick is set; a symbol survives
    ''' only if its leader has a root node and its last node is attached to geometry.
    ''' </summary>
    Friend Function f_Sheet_Remove_SurfaceTextureSymbol(ByRef oTSheet As Sheet, Optional ByVal onlySick As Boolean = False) As Boolean
        For Each t_Surface_Texture_Symbol As SurfaceTextureSymbol In oTSheet.SurfaceTextureSymbols
            Try
                Dim t_Leader As Leader = t_Surface_Texture_Symbol.Leader
                If onlySick AndAlso f_Sheet_Leader_HasRootNode(t_Leader) AndAlso GetLastLeaderCurve(t_Leader) IsNot Nothing Then Continue For
                t_Surface_Texture_Symbol.Delete()
            Catch
                Err.Clear()
            End Try
        Next
        Return True
    End Function

    ''' <summary>
    ''' Inventor collections are 1-based, so Item(Count) is the last leader node. An empty node list
    ''' makes Item(0) throw, and the Catch turns that into Nothing.
    ''' </summary>
    Private Function GetLastLeaderCurve(ByVal oTLeader As Leader) As DrawingCurve
        Try
            Dim t_LN As LeaderNode = oTLeader.AllNodes.Item(oTLeader.AllNodes.Count)
            If t_LN Is Nothing Then Return Nothing
            ' A node without an attached GeometryIntent yields Nothing, which counts as detached
            ' for the caller.
            Dim tGeoIntent As GeometryIntent = t_LN.AttachedEntity
            If tGeoIntent Is Nothing Then Return Nothing

            Return tGeoIntent.Geometry
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function


    ''' <summary>
    ''' Any exception while reading HasRootNode gives False, so a leader that cannot be read is
    ''' treated as detached.
    ''' </summary>
    Friend Function f_Sheet_Leader_HasRootNode(ByVal oTLeader As Leader) As Boolean
        Try
            Return oTLeader.HasRootNode
        Catch
            Err.Clear()
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Passing oTextStyle as Nothing is handed on to AddFitted unchanged. Any failure returns
    ''' Nothing instead of raising, so callers must check the result.
    ''' </summary>
    Friend Function f_Sheet_DrawingNotes_GeneralNotes_AddFitted(ByRef oTSheet As Sheet, ByVal oInsertPoint As Point2d, ByVal oFormattedText As String, Optional ByVal oTextStyle As TextStyle = Nothing) As GeneralNote
        Try
            Return oTSheet.DrawingNotes.GeneralNotes.AddFitted(oInsertPoint, oFormattedText, oTextStyle)
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    Friend Function f_Sheet_DrawingNotes_GeneralNotes_AddByRectangle(ByRef oTSheet As Sheet, ByVal oCornerOne As Point2d, ByVal oCornerTwo As Point2d, ByVal oFormattedText As String, Optional ByVal oTextStyle As TextStyle = Nothing) As GeneralNote
        Try
            Return oTSheet.DrawingNotes.GeneralNotes.AddByRectangle(oCornerOne, oCornerTwo, oFormattedText, oTextStyle)
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Works as a getter and setter: with oString_FormattedText Nothing it only reads. Failure
    ''' returns String.Empty, which cannot be told apart from a note whose text is empty.
    ''' </summary>
    Friend Function f_Sheet_DrawingNotes_GeneralNotes_FormattedText(ByRef oGNote As GeneralNote, Optional ByVal oString_FormattedText As Object = Nothing) As String
        Try
            If oString_FormattedText IsNot Nothing Then oGNote.FormattedText = oString_FormattedText

            Return oGNote.FormattedText
        Catch
            Err.Clear()
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Returned as Object so that Nothing can signal failure; the Height helper below follows the
    ''' same rule.
    ''' </summary>
    Friend Function f_Sheet_DrawingNotes_GeneralNote_Width(ByVal oGNote As GeneralNote) As Object
        Try
            Return oGNote.Width
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    Friend Function f_Sheet_DrawingNotes_GeneralNote_Height(ByVal oGNote As GeneralNote) As Object
        Try
            Return oGNote.Height
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Same get/set pattern as the formatted text helper: a Nothing colour leaves the note
    ''' untouched and returns its current colour.
    ''' </summary>
    Friend Function f_Sheet_DrawingNotes_GeneralNote_Color(ByRef oGNote As GeneralNote, Optional ByVal oNewColor As Inventor.Color = Nothing) As Inventor.Color
        Try
            If oNewColor IsNot Nothing Then oGNote.Color = oNewColor

            Return oGNote.Color
        Catch
            Err.Clear()
        End Try

        Return Nothing
    End Function
    ''' <summary>
    ''' On success the caller's variable is set to Nothing through ByRef. On failure it is left as
    ''' it was and False is returned.
    ''' </summary>
    Friend Function f_Sheet_DrawingNotes_GeneralNote_Delete(ByRef oGNote As GeneralNote) As Boolean
        Try
            oGNote.Delete()

            oGNote = Nothing

            Return True
        Catch
            Err.Clear()
        End Try

        Return False
    End Function

    Friend Sub S_Sheet_Remove_LeaderNotes(ByRef oTSheet As Sheet, Optional ByVal onlySick As Boolean = False)
        For Each t_LeaderNote As LeaderNote In oTSheet.DrawingNotes.LeaderNotes
            Try
                If onlySick And f_Sheet_Notes_attached_Geometery(t_LeaderNote) IsNot Nothing Then Continue For
                t_LeaderNote.Delete()
            Catch
                Err.Clear()
            End Try
        Next
    End Sub

    Friend Sub S_Sheet_Remove_PunchNotes(ByRef oTSheet As Sheet, Optional ByVal onlySick As Boolean = False)
        For Each t_PunchNote As PunchNote In oTSheet.DrawingNotes.PunchNotes
            Try
                If onlySick And f_Sheet_Notes_attached_Geometery(t_PunchNote) IsNot Nothing Then Continue For
                t_PunchNote.Delete()
            Catch
                Err.Clear()
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Option Strict Off allows this late-bound AttachedEntity read on a plain Object, so one
    ''' helper serves every note type that has the property. A missing property, an exception or a
    ''' Nothing value all return Nothing.
    ''' </summary>
    Friend Function f_Sheet_Notes_attached_Geometery(ByVal oNote As Object) As Object
        Try
            Return oNote.AttachedEntity
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function


    ''' <summary>
    ''' Every flag defaults to True, so a call with just the sheet runs each cleanup. Each remover
    ''' except the dimension call gets True as its onlySick or equivalent argument.
    ''' </summary>
    Friend Sub S_Sheet_Clear_Sicks(ByRef oTsheet As Sheet,
                                       Optional ByVal oDel_Dims As Boolean = True,
                                       Optional ByVal oDel_CenterMarks As Boolean = True,
                                       Optional ByVal oDel_Balloons As Boolean = True,
                                       Optional ByVal oDel_Centerlines As Boolean = True,
                                       Optional ByVal oDel_BendNotes As Boolean = True,
                                       Optional ByVal oDel_HoleNotes As Boolean = True,
                                       Optional ByVal oDel_ChamferNotes As Boolean = True,
                                       Optional ByVal oDel_LeaderNotes As Boolean = True,
                                       Optional ByVal oDel_PunchNotes As Boolean = True,
                                       Optional ByVal oDel_SurfaceTextureSymbol As Boolean = True)
        If oDel_Dims Then S_Draw_Dims_Delete_Dimensions(oTsheet, True, Nothing, True)
        If oDel_CenterMarks Then S_Sheet_Remove_CenterMarks(oTsheet, True)
        If oDel_Balloons Then S_Sheet_Balloons_Delete_Balloons(oTsheet, True)
        If oDel_Centerlines Then S_Sheet_Remove_CenterLines(oTsheet, True)
        ' Runs whatever the flags say, because no option controls it.
        S_Sheet_Remove_DrawingNotes(oTsheet, True)
        If oDel_BendNotes Then S_Sheet_Remove_BendNotes(oTsheet, True)
        If oDel_HoleNotes Then S_Sheet_Remove_HoleNotes(oTsheet, True)
        If oDel_ChamferNotes Then S_Sheet_Remove_ChamferNotes(oTsheet, True)
        If oDel_LeaderNotes Then S_Sheet_Remove_LeaderNotes(oTsheet, True)
        If oDel_PunchNotes Then S_Sheet_Remove_PunchNotes(oTsheet, True)
        If oDel_SurfaceTextureSymbol Then f_Sheet_Remove_SurfaceTextureSymbol(oTsheet, True)
    End Sub


    ''' <summary>
    ''' Sheets are numbered from 1 in the order the Sheets collection enumerates them. Nothing is
    ''' passed so that each sheet resolves its own referenced document.
    ''' </summary>
    Friend Sub S_Draw_Sheets_Rename_all_Sheets(ByRef oTDrawDoc As DrawingDocument)
        Dim t_i As Integer = 0
        For Each t_SH As Sheet In oTDrawDoc.Sheets
            t_i = t_i + 1
            S_Sheet_ReName(t_SH, t_i, Nothing)
        Next
    End Sub
    ''' <summary>
    ''' Uses the document of the first drawing view. Only a sheet with no views falls back to the
    ''' first parts list, and a sheet with neither returns Nothing.
    ''' </summary>
    Friend Function f_Sheet_REFDoc(ByVal oTSheet As Sheet) As Document
        Dim oSheetDef As Document = Nothing
        Try
            If oTSheet.DrawingViews.Count < 1 Then
                If oTSheet.PartsLists.Count > 0 Then oSheetDef = f_PartsList_RefDocument(oTSheet.PartsLists.Item(1))
            Else
                oSheetDef = f_Sheet_View_Referencing_Doc(oTSheet.DrawingViews.Item(1))
            End If
        Catch
            Err.Clear()
        End Try
        Return oSheetDef
    End Function
    Friend Function f_Sheet_REFDocs(ByVal oTSheet As Sheet) As ObjectCollection
        Try
            Dim oocRet_ReferencedDocuments As ObjectCollection
            oocRet_ReferencedDocuments = f_OBJColl_Create_New_OBJColl()

            Dim t_REFDoc As Document
            ' Views whose referenced document cannot be resolved are skipped rather than added as
            ' Nothing.
            For Each t_DV As DrawingView In oTSheet.DrawingViews
                t_REFDoc = f_Sheet_View_Referencing_Doc(t_DV)
                If t_REFDoc IsNot Nothing Then S_OBJColl_add_OBJ(oocRet_ReferencedDocuments, t_REFDoc)
            Next
            S_OBJColl_UpdateIfEmpty(oocRet_ReferencedDocuments)
            Return oocRet_ReferencedDocuments
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    Friend Function f_Sheet_REFDocsAndtTheirViews(ByVal oTSheet As Sheet) As System.Collections.Generic.Dictionary(Of Document, System.Collections.Generic.List(Of DrawingView))
        Try

            ' The views are copied into an ObjectCollection first, because the grouping helper
            ' takes a collection rather than the sheet.
            Dim t_OBJC As ObjectCollection = f_OBJColl_CopyValuesFromOBJEnumsToObJColl(oTSheet.DrawingViews)
            If t_OBJC Is Nothing Then Return Nothing
            Return f_Sheet_Views_Referencing_DocsAndtTheirViews(t_OBJC)
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' The name source is the file name without its extension, or the document name if that is
    ''' empty; if both are empty the sheet keeps its name. oShIndex is never appended here and only
    ''' shortens the length budget.
    ''' </summary>
    Friend Sub S_Sheet_ReName(ByRef oTSheet As Sheet, Optional ByVal oShIndex As Integer = 1, Optional ByVal oSheetRefDoc As Document = Nothing)
        If oSheetRefDoc Is Nothing Then oSheetRefDoc = f_Sheet_REFDoc(oTSheet)

        If oSheetRefDoc IsNot Nothing Then
            Try
                Dim tSindexstr As String = oSheetRefDoc.FullFileName
                tSindexstr = f_FileNameWithoutExtension(tSindexstr)

                If Not f_String_IsNotEmptyAndNotNothing(tSindexstr) Then tSindexstr = f_Document_Name(oSheetRefDoc, True)

                If Not f_String_IsNotEmptyAndNotNothing(tSindexstr) Then Exit Sub

                ' The full, uncut name is tried first, and the method stops as soon as the sheet
                ' accepts it.
                If f_Sheet_TryToRename(oTSheet, tSindexstr) Then Exit Sub

                ' Names longer than the budget are cut to 25 minus the index digit count. Example:
                ' a 40-character name with index 3 gives 40+1+1=42>30, so Remove(24) keeps the
                ' first 24 characters.
                If tSindexstr.Length + oShIndex.ToString.Length + 1 > 30 Then
                    tSindexstr = tSindexstr.Remove(25 - oShIndex.ToString.Length)
                End If

                oTSheet.Name = tSindexstr

                ' Acceptance is tested with Contains, so a stored name that the application
                ' extends still counts as set. If the file-based name is rejected, the display
                ' name is used instead, with its last four characters removed when it contains
                ' .dwf or .dwg.
                If oTSheet.Name.Contains(tSindexstr) = False Then
                    If oSheetRefDoc.DisplayName.Contains(".dwf") Or oSheetRefDoc.DisplayName.Contains(".dwg") Then
                        tSindexstr = oSheetRefDoc.DisplayName.Substring(0, oSheetRefDoc.DisplayName.Length - 4)
                    Else
                        tSindexstr = oSheetRefDoc.DisplayName
                    End If
                    If tSindexstr.Length + oShIndex.ToString.Length + 1 > 30 Then
                        tSindexstr = tSindexstr.Remove(25 - oShIndex.ToString.Length)
                    End If
                    oTSheet.Name = tSindexstr
                    ' If the display name is rejected as well, the generic name "Sheet" is used as
                    ' a last resort.
                    If oTSheet.Name.Contains(tSindexstr) = False Then
                        oTSheet.Name = "Sheet"
                    End If
                End If
            Catch
                Err.Clear()
            End Try

        End If
    End Sub

    ''' <summary>
    ''' Returns True only when the name read back contains the requested text; a rejected assignment
    ''' that throws gives False.
    ''' </summary>
    Friend Function f_Sheet_TryToRename(ByRef oTSheet As Sheet, ByVal oName As String) As Boolean
        Try
            oTSheet.Name = oName
            Return oTSheet.Name.Contains(oName)
        Catch
            Err.Clear()
        End Try
        Return False
    End Function

    ''' <summary>
    ''' The border helper fills oBOffset_X and oBOffset_Y through ByRef first, and those offsets are
    ''' then subtracted from the view edges.
    ''' </summary>
    Friend Sub S_Sheet_Get_Min_X_Y_Values(ByVal oTSheet As Sheet, ByRef oTX As Double, ByRef oTY As Double, ByRef oBOffset_X As Double, ByRef oBOffset_Y As Double, Optional ByVal oMinOffsetX As Double = 1, Optional ByVal oMinOffsetY As Double = 1)
        f_Drawing_Sheets_Borders_Border_INfo(oTSheet, oBOffset_X, oBOffset_Y, oMinOffsetX, oMinOffsetY)

        oTX = GetMinViewEdge(oTSheet, True, oBOffset_X, oBOffset_Y)
        oTY = GetMinViewEdge(oTSheet, False, oBOffset_X, oBOffset_Y)
    End Sub

    ''' <summary>
    ''' Gives the smallest view Left minus the X offset, or the smallest view Top minus the Y
    ''' offset; a sheet with no views gives 0. Example: views with Left 5 and 3 and offset 1 give 4,
    ''' then 2, so 2 is returned.
    ''' </summary>
    Private Function GetMinViewEdge(ByVal oTSheet As Sheet, ByVal oTX As Boolean, ByVal oBorderOFFSET As Double, ByVal oBorderOFFSET_Y As Double) As Double
        Dim First As Boolean = True
        Dim oMinVal As Double = 0
        Dim i As Integer = 0

        For Each oTV As DrawingView In oTSheet.DrawingViews
            Select Case oTX
                Case True
                    ' oTX is True inside this branch and First never changes, so this test always
                    ' passes.
                    If oTX = First Then
                        If i = 0 Then
                            oMinVal = oTV.Left - (oBorderOFFSET)
                        ElseIf oMinVal > oTV.Left - (oBorderOFFSET) Then
                            oMinVal = oTV.Left - (oBorderOFFSET)
                        End If
                    End If
                Case False
                    If i = 0 Then
                        oMinVal = oTV.Top - (oBorderOFFSET_Y)
                    ElseIf oMinVal > oTV.Top - (oBorderOFFSET_Y) Then
                        oMinVal = oTV.Top - (oBorderOFFSET_Y)
                    End If
            End Select
            i = i + 1
        Next
        Return oMinVal
    End Function

    Friend Sub S_Sheet_Update(ByRef oTSheet As Sheet)
        Try
            oTSheet.Update()
        Catch
            Err.Clear()
        End Try
    End Sub
    ''' <summary>
    ''' When oSheets is Nothing or empty it is filled from the drawing's sheets, and because it is
    ''' ByRef the caller gets that collection back. The status bar shows each sheet's name after it
    ''' is updated.
    ''' </summary>
    Friend Sub S_Sheet_UpdateAllSheets(Optional ByRef oDrawDoc As DrawingDocument = Nothing, Optional ByRef oSheets As ObjectCollection = Nothing)
        Try
            If f_OBJColl_IsNothingOrEmpty(oSheets) Then oSheets = f_OBJColl_CopyValuesFromOBJEnumsToObJColl(f_Drawing_Sheets(oDrawDoc))

            If f_OBJColl_IsNothingOrEmpty(oSheets) = True Then
                Exit Sub
            End If

            For Each oT_sh As Sheet In oSheets
                S_Sheet_Update(oT_sh)
                f_StatusBar(oT_sh.Name)
            Next
        Catch
            Err.Clear()
        End Try
    End Sub

    ''''''''''BALLOONS

    Friend Function f_Sheet_Balloon_SheetHasBalloons(ByVal oTSheet As Sheet, Optional ByVal oTSilent As Boolean = False) As Boolean
        ' Inventor exceptions are caught here, so the False returned after the Catch also covers a
        ' sheet whose Balloons cannot be read. The message is shown only when oTSilent is False.
        Try
            If oTSheet.Balloons.Count < 1 Then
                If oTSilent = False Then f_BalloonTips_Simplified("No Balloon Available in Sheet")
                Return False
            End If
            Return True
        Catch
            Err.Clear()
        End Try
        Return False
    End Function

    Friend Function f_Sheet_Balloon_referenced_doc(ByVal oTBalloon As Balloon) As Document
        ' Returns the document of the first referenced file from the first value set that has
        ' referenced files. A value set that throws is passed over and the next is tried; if none
        ' qualifies the result is Nothing.
        For Each tbvs As BalloonValueSet In oTBalloon.BalloonValueSets
            Try
                If tbvs.ReferencedFiles IsNot Nothing Then Return tbvs.ReferencedFiles.Item(1).ReferencedDocument
            Catch
            End Try
        Next
        Return Nothing
    End Function

    Friend Function f_Sheet_Balloon_referenced_DrawingView(ByVal oTBalloon As Balloon) As DrawingView
        Try
            Return oTBalloon.ParentView
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    Friend Sub S_Sheets_addORUpdateBalloons(ByRef oTSheet As Sheet, ByVal oTView As DrawingView, Optional ByRef oTX As Double = 1.0, Optional ByRef oTY As Double = 1.0, Optional ByVal oIBLSide As Integer = 4, Optional ByRef oTMainPartslist As PartsList = Nothing, Optional ByRef oTuples_BOM_List As List(Of Tuple(Of String, BOMRow, Document, Object, Object)) = Nothing, Optional ByRef oTAll_Levels As Boolean = False, Optional ByRef oTDrawCount As Integer = 0, Optional ByVal oValSet As Boolean = False)
        ' Balloons are added first, and then the whole sheet is rearranged, not just the given
        ' view.
        S_Draw_Sheets_AddBallonToView(oTSheet, oTView, oTX, oTY, oIBLSide, oTMainPartslist, oTuples_BOM_List,
                               oTAll_Levels, oTDrawCount, oValSet)

        S_Sheets_Balloons_ReArrage_Balloons(oTSheet)
    End Sub

    Friend Sub S_Draw_Sheet_Add_Balloons_to_allViews(ByRef oTSheet As Sheet, Optional ByVal oTempX As Double = 1.0, Optional ByVal oTempY As Double = 1.0, Optional ByRef oTempMainPartslist As PartsList = Nothing, Optional ByVal oSheet_Update As Boolean = False, Optional ByRef oTempTuples_BOM_List As List(Of Tuple(Of String, BOMRow, Document, Object, Object)) = Nothing, Optional ByVal oTempAll_Levels As Boolean = False, Optional ByVal oTemoDrawCount As Integer = 0, Optional ByVal oValSet As Boolean = False, Optional ByVal t_addBallooms() As Boolean = Nothing, Optional ByVal oCboVal() As String = Nothing)

        ' Rearrangement runs once, after balloons have been added to all views.
        S_Sheet_Add_Balloons_to_allViews(oTSheet, oTempX, oTempY, oTempMainPartslist, oTempTuples_BOM_List, oTempAll_Levels, oTemoDrawCount, oValSet, t_addBallooms, oCboVal)
        S_Sheets_Balloons_ReArrage_Balloons(oTSheet)
    End Sub

    Friend Sub S_Sheets_Balloons_ReArrage_Balloons(ByRef oTSheet As Sheet)
        S_Balloons_ReArrage_Balloons(oTSheet)
    End Sub

    Friend Sub S_Sheet_Balloons_Delete_Balloons(ByRef oTSheet As Sheet, Optional onlySick As Boolean = False)
        For Each t_Balloon As Balloon In oTSheet.Balloons
            Try
                ' With onlySick True, attached balloons are kept, so only detached ones are
                ' deleted.
                If onlySick And t_Balloon.Attached Then Continue For
                t_Balloon.Delete()
            Catch
                Err.Clear()
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Clears the caller's balloon reference through ByRef when the delete succeeds; the sheet
    ''' argument is not read.
    ''' </summary>
    Friend Function f_Sheet_Balloons_Delete_Balloon(ByRef oTSheet As Sheet, ByRef oBalloon As Balloon) As Boolean
        Try
            oBalloon.Delete()
            oBalloon = Nothing
            Return True
        Catch
            Err.Clear()
        End Try
        Return False
    End Function

End Class
