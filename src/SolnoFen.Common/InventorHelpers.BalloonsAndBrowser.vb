' Wraps Inventor API calls for drawing-sheet balloons, model-browser nodes and folders, and view
' visibility in small helpers that catch errors and return Nothing, False or an empty string
' instead of throwing. Balloon lookups follow one chain: the balloon's first value set gives a
' DrawingBOMRow, its BOMRow is read, and that row is compared by reference with the BOMRow of a
' parts-list row. Deleting balloons of hidden rows and matching balloons to parts-list rows both
' rely on this chain. Functions that return balloon or position sets build an ObjectCollection
' with f_OBJColl_Create_New_OBJColl and pass it through S_OBJColl_UpdateIfEmpty before returning
' it.
Imports Inventor
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic.Information

Partial Friend Class InventorHelpers

#Region "Sheets_Balloons"


    ''' <summary>
    ''' For each parts-list row that is ballooned but hidden, resolves the row's BOMRow and removes
    ''' every balloon on the sheet that points to that BOMRow. A failure on one row is cleared and
    ''' the loop goes on with the next row.
    ''' </summary>
    Friend Sub S_Sheets_Balloons_Delete_Hidden_Rows_Balloons(ByRef oTSheet As Sheet, oTPL As PartsList)

        For Each plRow As PartsListRow In oTPL.PartsListRows
            Try
                ' VB's And does not short-circuit, so both properties are read. If either read
                ' throws, the Catch below swallows the error for this row.
                If plRow.Ballooned = True And plRow.Visible = False Then
                    Dim tBomRow As BOMRow = f_Draw_PL_GetBOMRow_of_PLRow(plRow)
                    ' A hidden row with no resolvable BOMRow is skipped, since no balloon could be
                    ' matched to it.
                    If tBomRow Is Nothing Then Continue For
                    DeleteBalloonsForRow(oTSheet, tBomRow)
                End If

            Catch
                Err.Clear()
            End Try
        Next

    End Sub

    ''' <summary>
    ''' Matches by reference identity (Is), so a balloon is deleted only when its chain yields the
    ''' same BOMRow object passed in. Unlike the other helpers here, errors are shown in the status
    ''' bar before being cleared.
    ''' </summary>
    Private Sub DeleteBalloonsForRow(ByRef oTSheet As Sheet, ByRef oBomRow As BOMRow)

        For Each tB As Balloon In oTSheet.Balloons
            Try
                Dim tRefRow As BOMRow = f_Sheets_Balloons_GetReferencingBOMRow_from_Balloon(tB)
                If tRefRow Is oBomRow Then
                    tB.Delete()
                End If
            Catch ex As Exception
                f_StatusBar(ex.Message)
                Err.Clear()
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Index is 1-based, as in Inventor collections. An out-of-range index or a failing read yields
    ''' Nothing.
    ''' </summary>
    Private Function GetBalloonValueSet(oTBalloon As Balloon, oIndex As Integer) As BalloonValueSet
        Try
            Return oTBalloon.BalloonValueSets.Item(oIndex)
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the value of the balloon's value set at the given index.
    ''' </summary>
    Friend Function f_Sheets_Balloons_GetBalloonValSetValue(oTBalloon As Balloon, Optional oIndex As Integer = 1) As String
        ' A missing value set and a value set with an empty value both come back as String.Empty,
        ' so callers cannot tell the two apart.
        Try
            Dim tValueset As BalloonValueSet = GetBalloonValueSet(oTBalloon, oIndex)
            If tValueset Is Nothing Then Return String.Empty
            Return tValueset.Value
        Catch
            Err.Clear()
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Returns the value sets of the balloon.
    ''' </summary>
    Private Function GetBalloonValueSets(oTBalloon As Balloon) As BalloonValueSets
        ' Returns Nothing when the collection cannot be read.
        Try
            Return oTBalloon.BalloonValueSets
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the values of all value sets of the balloon.
    ''' </summary>
    Friend Function f_Sheets_Balloons_GetBalloonValSetsValues(oTBalloon As Balloon) As String()
        ' Sizes the array from Count and reads each set at its 1-based position. With 3 value
        ' sets, tCntBalloonSets is 2, the array holds indices 0 to 2, and slot i reads set i+1.
        Try
            Dim tCntBalloonSets As Integer = oTBalloon.BalloonValueSets.Count - 1
            ' A balloon with no value sets returns Nothing rather than an empty array. Callers
            ' test the result for Nothing.
            If tCntBalloonSets < 0 Then Return Nothing
            Dim tStrings(tCntBalloonSets) As String
            For i = 0 To tCntBalloonSets
                tStrings(i) = f_Sheets_Balloons_GetBalloonValSetValue(oTBalloon, i + 1)
            Next
            Return tStrings
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the drawing BOM row referenced by the value set.
    ''' </summary>
    Private Function GetReferencedDrawingRow(oValueSet As BalloonValueSet) As DrawingBOMRow
        ' Returns Nothing when given Nothing, because the property access throws and is caught.
        Try
            Return oValueSet.ReferencedRow
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Second step of the balloon-to-BOM chain. A Nothing drawing row gives Nothing through the
    ''' caught exception.
    ''' </summary>
    Private Function GetReferencedBOMRow(oBOMRow As DrawingBOMRow) As BOMRow
        Try
            Return oBOMRow.BOMRow
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the drawing BOM row referenced by the balloon's first value set.
    ''' </summary>
    Friend Function f_Sheets_Balloons_GetReferencingDrawBOMRow_from_Balloon(oTBalloon As Balloon) As DrawingBOMRow
        ' Only value set 1 is consulted, so a balloon that carries several items is linked to its
        ' first item's row.
        Try
            Dim tValueSet As BalloonValueSet = GetBalloonValueSet(oTBalloon, 1)
            Return GetReferencedDrawingRow(tValueSet)
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Combines the two steps of the chain. Nothing at any step gives Nothing as the result.
    ''' </summary>
    Friend Function f_Sheets_Balloons_GetReferencingBOMRow_from_Balloon(oTBalloon As Balloon) As BOMRow
        Try
            Dim tDrawBomRow As DrawingBOMRow = f_Sheets_Balloons_GetReferencingDrawBOMRow_from_Balloon(oTBalloon)
            Return GetReferencedBOMRow(tDrawBomRow)
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Collects the sheet's balloons that carry at least one overridden value set, as decided by
    ''' HasOverriddenValueSet.
    ''' </summary>
    Friend Function f_Sheets_Balloons_that_has_ValueSet_overridden(oTSheet As Sheet) As ObjectCollection
        Dim tOBJColl As ObjectCollection = f_OBJColl_Create_New_OBJColl()
        For Each tBalloon As Balloon In oTSheet.Balloons
            If HasOverriddenValueSet(tBalloon) Then
                tOBJColl.Add(tBalloon)
            End If
        Next
        S_OBJColl_UpdateIfEmpty(tOBJColl)
        Return tOBJColl
    End Function

    ''' <summary>
    ''' A value set counts as not overridden only when its OverrideValue is empty and
    ''' ReferencedFiles is present. Any other value set returns True at once. A value set whose read
    ''' throws is skipped. A balloon with no value sets returns False.
    ''' </summary>
    Private Function HasOverriddenValueSet(oTBalloon As Balloon) As Boolean
        For Each tValueset As BalloonValueSet In oTBalloon.BalloonValueSets
            Try
                If tValueset.OverrideValue = String.Empty And tValueset.ReferencedFiles IsNot Nothing Then Continue For
                Return True
            Catch
                Err.Clear()
            End Try
        Next
        Return False
    End Function

    ''' <summary>
    ''' Forwards every argument unchanged and in the same order to
    ''' M_Draw_Balloons.S_Sheet_Balloons_NeedsUpdate. The defaults declared here are what that call
    ''' receives when callers omit them.
    ''' </summary>
    Friend Sub S_Draw_Sheet_Balloons_UpdateBalloons(ByRef oTSheet As Sheet,
                                                       Optional oTempX As Double = 1,
                                                       Optional oTempY As Double = 1,
                                                       Optional ByRef oTempMainPartslist As PartsList = Nothing,
                                                       Optional ByRef oTempTuples_BOM_List As List(Of Tuple(Of String, BOMRow, Document, Object, Object)) = Nothing,
                                                       Optional oTempAll_Levels As Boolean = False,
                                                       Optional oTemoDrawCount As Integer = 0,
                                                       Optional t_AddBaL As Boolean = True,
                                                       Optional t_addBalloons() As Boolean = Nothing,
                                                       Optional oCboVal() As String = Nothing)

        M_Draw_Balloons.S_Sheet_Balloons_NeedsUpdate(oTSheet, oTempX, oTempY, oTempMainPartslist, oTempTuples_BOM_List, oTempAll_Levels, oTemoDrawCount, t_AddBaL, t_addBalloons, oCboVal)

    End Sub

    Friend Function f_Sheets_Balloons_that_has_ValueSet_SameToInput(oTsheet As Sheet, oBalloonValue As String) As ObjectCollection

        ' An empty or missing search value returns Nothing, not an empty collection.
        If Not f_String_IsNotEmptyAndNotNothing(oBalloonValue) Then Return Nothing

        Dim tOBJColl As ObjectCollection = f_OBJColl_Create_New_OBJColl()

        For Each tBalloon As Balloon In oTsheet.Balloons

            Dim tCbo As String() = f_Sheets_Balloons_GetBalloonValSetsValues(tBalloon)
            If tCbo Is Nothing Then Continue For

            ' The inner loop stops after the first match, so a balloon whose values match twice is
            ' added once.
            For Each str As String In tCbo
                ' Empty value-set entries, which stand for unreadable sets, are never compared.
                If Not f_String_IsNotEmptyAndNotNothing(str) Then Continue For

                If f_String_Compare_2Value(str, oBalloonValue, False) Then
                    tOBJColl.Add(tBalloon)
                    Exit For
                End If
            Next
        Next

        S_OBJColl_UpdateIfEmpty(tOBJColl)

        Return tOBJColl
    End Function

    ''' <summary>
    ''' When a collection is passed, only its items are read and the sheet's balloons are ignored.
    ''' Positions are added in the order of the source.
    ''' </summary>
    Friend Function f_Sheet_Balloons_GetBalloonPositions(oTSheet As Sheet, Optional oTBJColl As ObjectCollection = Nothing) As ObjectCollection

        Dim tOBJColl As ObjectCollection = f_OBJColl_Create_New_OBJColl()

        ' Every item in oTBJColl is cast to Balloon by the For Each.
        If oTBJColl IsNot Nothing Then

            For Each Bal As Balloon In oTBJColl
                tOBJColl.Add(Bal.Position)
            Next
        Else

            For Each Bal As Balloon In oTSheet.Balloons
                tOBJColl.Add(Bal.Position)
            Next
        End If
        S_OBJColl_UpdateIfEmpty(tOBJColl)

        Return tOBJColl
    End Function

    ''' <summary>
    ''' oTSheet is required when oTBalloons is Nothing, because the sheet's balloons are walked in
    ''' that case. Values are kept distinct in first-seen order. For example, balloons with values
    ''' {"1","2"} and {"2"} give {"1","2"}.
    ''' </summary>
    Friend Function f_Sheet_Balloons_GetAllBalloonsValues(Optional oTSheet As Sheet = Nothing, Optional oTBalloons As Inventor.ObjectCollection = Nothing) As List(Of String)

        Dim tListofBalValues As New List(Of String)

        If oTBalloons Is Nothing Then

            For Each Bal As Balloon In oTSheet.Balloons

                Dim tVal As String() = f_Sheets_Balloons_GetBalloonValSetsValues(Bal)
                If tVal Is Nothing Then Continue For

                For Each str As String In tVal
                    ' List.Contains uses the default string equality, so "a" and "A" are both
                    ' kept.
                    If tListofBalValues.Contains(str) Then Continue For
                    tListofBalValues.Add(str)
                Next
            Next
        Else
            For Each Bal As Balloon In oTBalloons

                Dim tVal As String() = f_Sheets_Balloons_GetBalloonValSetsValues(Bal)
                If tVal Is Nothing Then Continue For

                For Each str As String In tVal
                    If tListofBalValues.Contains(str) Then Continue For
                    tListofBalValues.Add(str)
                Next
            Next
        End If

        ' An empty result is returned as Nothing, so callers must check for Nothing and not for
        ' Count = 0.
        If tListofBalValues.Count < 1 Then Return Nothing

        Return tListofBalValues
    End Function

    ''' <summary>
    ''' Returns the first balloon on the sheet whose first value set leads to the same BOMRow object
    ''' as the parts-list row. Other balloons for that row are ignored.
    ''' </summary>
    Friend Function f_Sheet_Balloons_GetRefBalloonUsingPLRow(oTSheet As Sheet, oTPLRow As PartsListRow) As Balloon

        Dim tBOMRow As BOMRow = f_Draw_PL_GetBOMRow_of_PLRow(oTPLRow)
        If tBOMRow Is Nothing Then Return Nothing

        For Each existBal As Balloon In oTSheet.Balloons
            Dim tRefBOMlist As DrawingBOMRow = f_Sheets_Balloons_GetReferencingDrawBOMRow_from_Balloon(existBal)
            If tRefBOMlist Is Nothing Then Continue For

            Dim tRefBOM As BOMRow = GetReferencedBOMRow(tRefBOMlist)
            If tRefBOM Is Nothing Then Continue For

            If tBOMRow Is tRefBOM Then Return existBal
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns Nothing when the sheet has no parts list. Otherwise it walks only ballooned rows and
    ''' adds at most one balloon per row, the first one found.
    ''' </summary>
    Friend Function f_Sheet_Balloons_GetBalloonsAccordingToPl(oTSheet As Sheet) As ObjectCollection

        Dim tPL As PartsList = f_Sheet_PartsList_GetPL(oTSheet)
        If tPL Is Nothing Then Return Nothing

        Dim tOBJColl As ObjectCollection = f_OBJColl_Create_New_OBJColl()

        For Each tPLRow As PartsListRow In tPL.PartsListRows
            If tPLRow.Ballooned = False Then Continue For

            Dim tbalRow As Balloon = f_Sheet_Balloons_GetRefBalloonUsingPLRow(oTSheet, tPLRow)
            If tbalRow Is Nothing Then Continue For
            S_OBJColl_add_OBJ(tOBJColl, tbalRow)
        Next

        S_OBJColl_UpdateIfEmpty(tOBJColl)

        Return tOBJColl
    End Function

#End Region

    ''' <summary>
    ''' Returns Nothing if the transaction cannot be started. Callers must check for Nothing before
    ''' ending or aborting it.
    ''' </summary>
    Friend Function f_AI_Trans_StartGlobal(oTDoc As Document, oName As String) As Transaction
        Try
            Return g_inventorApplication.TransactionManager.StartGlobalTransaction(oTDoc, oName)
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Late-bound read of Type. Return Nothing in an enum-typed function yields the enum's default
    ''' zero value.
    ''' </summary>
    Friend Function f_AI_Obj_GetType(oObj As Object) As ObjectTypeEnum
        Try
            Return oObj.Type
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns Nothing for objects without a NativeObject, such as plain browser nodes.
    ''' </summary>
    Friend Function f_AI_Obj_GetNativeObject(oObj As Object) As Object
        Try
            Return oObj.NativeObject
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Late-bound, so any object with a Name property works. Other objects give an empty string.
    ''' </summary>
    Friend Function f_AI_Obj_GetName(oObj As Object) As String
        Try
            Return oObj.Name
        Catch
            Err.Clear()
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Result is left untyped as Object. Nothing means the object has no BrowserNodes.
    ''' </summary>
    Friend Function f_AI_Browser_GetChildNodes(oBNode As Object) As Object
        Try
            Return oBNode.BrowserNodes
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Reads Suppressed from the node's native object. Nodes whose native object lacks that
    ''' property report False.
    ''' </summary>
    Friend Function f_AI_Browser_IsNodeSuppressed(oBNode As Inventor.BrowserNode) As Boolean
        Try
            Return oBNode.NativeObject.Suppressed
        Catch
            Err.Clear()
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Returns the parent only when it is itself a browser node. A top node whose parent is some
    ''' other object gives Nothing.
    ''' </summary>
    Friend Function f_AI_Browser_ParentNode(oBNode As Inventor.BrowserNode) As Inventor.BrowserNode
        Try
            If oBNode.Parent.Type = Inventor.ObjectTypeEnum.kBrowserNodeObject Then
                Return oBNode.Parent
            End If
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Child index 1 is the first node. A node with no children gives Nothing through the caught
    ''' error.
    ''' </summary>
    Friend Function f_AI_Browser_FirstChildNode(oBNode As BrowserNode) As BrowserNode
        Try
            Return oBNode.BrowserNodes(1)
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Uses Count as the last 1-based index. With 4 children it reads BrowserNodes(4). With 0
    ''' children the read fails and Nothing is returned.
    ''' </summary>
    Friend Function f_AI_Browser_LastChildNode(oBNode As BrowserNode) As BrowserNode
        Try
            Dim nliste As Integer = oBNode.BrowserNodes.Count
            Return oBNode.BrowserNodes(nliste)
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    Friend Function f_AI_Browser_IsOccurrencePattern(oBNode As BrowserNode) As Boolean
        Try
            ' Or does not short-circuit, so NativeObject.Type is read twice. A node without a
            ' native object gives False.
            If oBNode.NativeObject.Type = Inventor.ObjectTypeEnum.kRectangularOccurrencePatternObject _
            Or oBNode.NativeObject.Type = Inventor.ObjectTypeEnum.kCircularOccurrencePatternObject Then
                Return True
            End If
        Catch
            Err.Clear()
        End Try
        Return False
    End Function

    ''' <summary>
    ''' False is returned both when reordering is disallowed and when the property cannot be read.
    ''' </summary>
    Friend Function f_AI_Browser_FolderAllowReorder(oBFolder As BrowserFolder) As Boolean
        Try
            Return oBFolder.AllowReorder
        Catch
            Err.Clear()
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Returns Nothing when the folder's node cannot be read.
    ''' </summary>
    Friend Function f_AI_Browser_FolderNode(oBFolder As BrowserFolder) As BrowserNode
        Try
            Return oBFolder.BrowserNode
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Inserts oNode relative to oTargetNode, passing False as the API's third argument. A failure
    ''' leaves the folder unchanged and is not reported.
    ''' </summary>
    Friend Sub f_AI_Browser_FolderAddNode(oBFolder As BrowserFolder, oNode As BrowserNode, oTargetNode As BrowserNode)
        Try
            oBFolder.Add(oNode, oTargetNode, False)
        Catch
            Err.Clear()
        End Try
    End Sub

    ''' <summary>
    ''' oNodes is passed through as given. A failure such as a duplicate name returns Nothing.
    ''' </summary>
    Friend Function f_AI_Browser_AddFolder(oPane As Inventor.BrowserPane, oFolderName As String, oNodes As Object) As BrowserFolder
        Try
            Return oPane.AddBrowserFolder(oFolderName, oNodes)
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Looks up the folder by name under the given node. An unknown name gives Nothing.
    ''' </summary>
    Friend Function f_AI_Browser_GetFolderByName(oBNode As BrowserNode, oFolderName As String) As BrowserFolder
        Try
            Return oBNode.BrowserFolders.Item(oFolderName)
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' False is returned both for hidden work axes and for a failed read.
    ''' </summary>
    Friend Function f_AI_Vis_GetUserWorkAxes(oOV As ObjectVisibility) As Boolean
        Try
            Return oOV.UserWorkAxes
        Catch
            Err.Clear()
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Errors from setting the flag are cleared and not reported.
    ''' </summary>
    Friend Sub f_AI_Vis_SetUserWorkAxes(oOV As ObjectVisibility, oVisible As Boolean)
        Try
            oOV.UserWorkAxes = oVisible
        Catch
            Err.Clear()
        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing when the presentation document has no readable active exploded view.
    ''' </summary>
    Friend Function f_AI_Vis_GetActiveExplodedView(oPresDoc As PresentationDocument) As PresentationExplodedView
        Try
            Return oPresDoc.ActiveExplodedView
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns Nothing when the active scene cannot be read.
    ''' </summary>
    Friend Function f_AI_Vis_GetActiveScene(oPresDoc As PresentationDocument) As PresentationScene
        Try
            Return oPresDoc.ActiveScene
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' A failed read reports False, the same as a scene that is not associative.
    ''' </summary>
    Friend Function f_AI_Vis_GetSceneDesignViewAssociative(oScene As PresentationScene) As Boolean
        Try
            Return oScene.DesignViewAssociative
        Catch
            Err.Clear()
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Errors from setting the flag are cleared and not reported.
    ''' </summary>
    Friend Sub f_AI_Vis_SetSceneDesignViewAssociative(oScene As PresentationScene, oAssociative As Boolean)
        Try
            oScene.DesignViewAssociative = oAssociative
        Catch
            Err.Clear()
        End Try
    End Sub

    ''' <summary>
    ''' Result is left untyped as Object, and Nothing means the sub-components could not be read.
    ''' </summary>
    Friend Function f_AI_Vis_GetPublicationSubComponents(oPubComp As PublicationComponent) As Object
        Try
            Return oPubComp.SubComponents
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

End Class
