Imports Inventor

Partial Friend Class InventorHelpers
#Region "Delete Sheet Objects"
    ''' <summary>
    ''' Removes Drawings Views from the Sheet Objects
    ''' </summary>
    ''' <param name="oTSheet"></param>
    Friend Sub S_Sheet_Remove_DrawingViews(ByRef oTSheet As Inventor.Sheet)
        ' Each view is removed on its own, so a failure on one view is swallowed and the loop goes
        ' on to the next.
        For Each oDView As Inventor.DrawingView In oTSheet.DrawingViews
            Try
                f_Sheet_Remove_DrawingView(oDView)
            Catch : Err.Clear()
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Try to remove The Drawings View from the Sheet Objects
    ''' </summary>
    ''' <param name="oDView"></param>
    ''' <returns>bool</returns>
    Friend Function f_Sheet_Remove_DrawingView(ByRef oDView As Inventor.DrawingView) As Boolean
        Try
            oDView.Delete()
            ' Because the parameter is ByRef, the caller's variable is cleared once the delete
            ' succeeds.
            oDView = Nothing
            Return True
        Catch : Err.Clear()
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Removes Partslists from the Sheet Objects
    ''' </summary>
    ''' <param name="oTSheet"></param>
    Friend Sub S_Sheet_PL_Remove_Partslists(ByRef oTSheet As Inventor.Sheet)
        ' A parts list that fails to delete is skipped and the rest are still tried.
        For Each oPL As Inventor.PartsList In oTSheet.PartsLists
            Try
                oPL.Delete()
            Catch : Err.Clear()
            End Try
        Next
    End Sub
    ''' <summary>
    ''' Removes SymbolDefs  from the Sheet Objects
    ''' </summary>
    ''' <param name="oTSheet"></param>
    Friend Sub S_Sheet_Remove_Symbol_Defs(ByRef oTSheet As Inventor.Sheet)
        ' A symbol that fails to delete is skipped and the rest are still tried.
        For Each oSymb As Inventor.SketchedSymbol In oTSheet.SketchedSymbols
            Try
                oSymb.Delete()
            Catch : Err.Clear()
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Remove Revision Tables from the Sheet Objects
    ''' </summary>
    ''' <param name="oTSheet"></param>
    Friend Sub S_Sheet_Remove_Revisiontables(ByRef oTSheet As Inventor.Sheet)
        ' A revision table that fails to delete is skipped and the rest are still tried.
        For Each oTable As Inventor.RevisionTable In oTSheet.RevisionTables
            Try
                oTable.Delete()
            Catch : Err.Clear()
            End Try
        Next
    End Sub

#End Region

#Region "DrawingNotes"

    ''' <summary>
    ''' Drawing_Notes_Add BendNote From oCollection
    ''' </summary>
    ''' <param name="oTSheet"></param>
    ''' <param name="oDCurves"></param>
    ''' <returns>ObjectCollection</returns>
    Friend Function f_Sheet_DrawingNotes_AddToColl(ByRef oTSheet As Inventor.Sheet, ByRef oDCurves As Inventor.ObjectCollection) As Inventor.ObjectCollection

        ' The collection is created outside the Try, so the notes added before an exception are
        ' still returned.
        Dim oColl As Inventor.ObjectCollection = f_OBJColl_Create_New_OBJColl()

        Try
            For Each X As Inventor.DrawingCurve In oDCurves
                Dim XNote As Inventor.BendNote = f_Sheet_DrawingNotes_Add(oTSheet, X)
                ' Curves that cannot take a bend note yield Nothing and are skipped, so the result
                ' can hold fewer notes than there are input curves.
                If Not XNote Is Nothing Then S_OBJColl_add_OBJ(oColl, XNote)
            Next
        Catch : Err.Clear()
        End Try
        S_OBJColl_UpdateIfEmpty(oColl)
        Return oColl
    End Function

    '   part of above
    ''' <summary>
    ''' Add single DrawingNote BendNote
    ''' </summary>
    ''' <param name="oTSheet"></param>
    ''' <param name="oDCurve"></param>
    ''' <returns></returns>
    Friend Function f_Sheet_DrawingNotes_Add(ByRef oTSheet As Inventor.Sheet, ByRef oDCurve As Inventor.DrawingCurve) As Inventor.BendNote
        Try
            ' Any failure to add the note, such as a curve the sheet rejects, is swallowed and
            ' results in Nothing.
            Return oTSheet.DrawingNotes.BendNotes.Add(oDCurve)
        Catch : Err.Clear()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Drawing Notes_Add Bendnote Any matching
    ''' Flatpattern DrawingView.... 
    ''' </summary>
    ''' <param name="oTSheet"></param>
    ''' <param name="oFPDrawViews">..if nothing
    ''' all Flatpatterns collected</param>
    ''' <returns>ObjectCollecion</returns>
    Friend Function f_Sheet_DrawingNotes_AddtoAllFPViews(ByRef oTSheet As Inventor.Sheet,
                                                         Optional ByRef oFPDrawView As Inventor.DrawingView = Nothing,
                                                         Optional oFPDrawViews As Inventor.ObjectCollection = Nothing) As Inventor.ObjectCollection

        ' A given collection takes precedence. The single view is used only when no collection is
        ' passed, and all views from the sheet are gathered only when neither is given.
        If oFPDrawViews Is Nothing Then
            oFPDrawViews = f_OBJColl_Create_New_OBJColl()
            If Not oFPDrawView Is Nothing Then
                S_OBJColl_add_OBJ(oFPDrawViews, oFPDrawView)
            Else
                Dim oFPoll As Inventor.ObjectCollection = f_Sheet_View_AllViews(oTSheet, True, False, False, False)
                If Not oFPoll Is Nothing Then
                    S_OBJColl_Move_Items_to_source(oFPDrawViews, oFPoll)
                End If
            End If
        End If

        Dim oDCurves As Inventor.ObjectCollection = f_Sheet_Views_BendDrawCurves(oFPDrawViews)
        ' When no bend curves are found, Nothing is returned and no notes are added.
        If oDCurves Is Nothing Then Return Nothing
        Return f_Sheet_DrawingNotes_AddToColl(oTSheet, oDCurves)
    End Function

    ''' <summary>
    ''' Adds the HoleThread Note
    ''' </summary>
    ''' <param name="oTSheet"></param>
    ''' <param name="oPosition">Inventor Point2d</param>
    ''' <param name="OHoleOrThreadEge">Edge Or Intent</param>
    ''' <param name="oLinearDimType">Boolean</param>
    ''' <param name="oDimensionStyle">Inventor Dim Style</param>
    ''' <returns>The New HoleThread Note</returns>
    Friend Function f_Sheet_DrawingNotes_HoleThreadNotes_Add(ByRef oTSheet As Inventor.Sheet,
                                              oPosition As Inventor.Point2d,
                                              ByRef OHoleOrThreadEge As Object,
                                              Optional oLinearDimType As Boolean = False,
                                              Optional oDimensionStyle As Object = Nothing) As Inventor.HoleThreadNote
        Try
            ' A failed add results in Nothing rather than an exception.
            Return oTSheet.DrawingNotes.HoleThreadNotes.Add(oPosition, OHoleOrThreadEge, oLinearDimType, oDimensionStyle)
        Catch : Err.Clear()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Sets the TapDrill boolean or reads the Status
    ''' </summary>
    ''' <param name="oHoleThreadNote">The HoleThread</param>
    ''' <param name="oNewBooleanTapDrill">New Tapdrill boolean or Nothing</param>
    ''' <returns>True if TapDrill</returns>
    Friend Function f_Sheet_DrawingNotes_HoleThreadNote_TapDRill(ByRef oHoleThreadNote As Inventor.HoleThreadNote, Optional oNewBooleanTapDrill As Object = Nothing) As Boolean
        Try
            ' Passing Nothing only reads the value. A value that CBool cannot convert throws and
            ' ends in False, so False can mean either unset or failed.
            If Not oNewBooleanTapDrill Is Nothing Then oHoleThreadNote.TapDrill = CBool(oNewBooleanTapDrill)
            Return oHoleThreadNote.TapDrill
        Catch : Err.Clear()
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Sets the Boolean for Use Default Format 
    ''' in the Holethread Style Dialog
    ''' </summary>
    ''' <param name="oHoleThreadNote">The HoleThread</param>
    ''' <param name="oNewBooleanValue">New Boolean Value</param>
    ''' <returns></returns>
    Friend Function f_Sheet_DrawingNotes_HoleThreadNote_UseDefaultFormat(ByRef oHoleThreadNote As Inventor.HoleThreadNote, Optional oNewBooleanValue As Object = Nothing) As Boolean
        Try
            ' Passing Nothing only reads the value. A conversion or set failure returns False.
            If Not oNewBooleanValue Is Nothing Then oHoleThreadNote.UseDefaultFormat = CBool(oNewBooleanValue)
            Return oHoleThreadNote.UseDefaultFormat
        Catch : Err.Clear()
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Starts a Transaction on the given or the active Document
    ''' </summary>
    ''' <param name="transName">Name of the Transaction</param>
    ''' <param name="oDoc">The Document or Nothing for the active Document</param>
    ''' <returns>The Transaction or Nothing</returns>
    Friend Function f_Transaction_RunInTransactionIfNeeded(transName As String, Optional oDoc As Inventor.Document = Nothing) As Inventor.Transaction
        Try
            ' When no document is given, the active one is used. With neither, Nothing is
            ' returned.
            If oDoc Is Nothing Then oDoc = f_Document_ActiveDocument()
            If oDoc Is Nothing Then Return Nothing
            f_Transaction_CurrentTransaction()
            Dim oTR As Inventor.Transaction = Nothing
            ' The transaction is filled in through the ByRef argument, and it stays Nothing if it
            ' could not be started.
            StartDocumentTransaction(oTR, oDoc, transName)
            Return oTR
        Catch : Err.Clear()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Adds THe QTY to the Default Qty formating if not allready set
    ''' </summary>
    ''' <param name="oHoleThreadNote">The Hole Note</param>
    Friend Function f_Sheet_DrawingNotes_HoleThreadNote_AddQTY(ByRef oHoleThreadNote As Inventor.HoleThreadNote) As Boolean
        ' Declared outside the Try so the Finally block can reach the transaction.
        Dim oTR As Inventor.Transaction = Nothing
        Try
            Dim sText As String = oHoleThreadNote.FormattedHoleThreadNote
            Dim sQty = "<qty>   x "
            ' If the spaced quantity prefix is already present, this returns True without opening
            ' a transaction, so the note is left untouched.
            If f_String_Contains(sText, sQty, True) Then Return True
            Dim sQty_non_breaking = "<qty>x "
            ' The transaction is opened only after the early return above, so the
            ' already-formatted path never leaves one behind.
            StartDocumentTransaction(oTR, f_Document_ActiveDocument(), "HoleThreadNote Add QTY")

            ' The compact "<qty>x " form is widened to the spaced form; otherwise the prefix is
            ' prepended.
            If f_String_Contains(sText, sQty_non_breaking, True) Then sText = f_String_Replace(sText, sQty_non_breaking, "<qty>   x ") Else sText = sQty & sText

            oHoleThreadNote.FormattedHoleThreadNote = sText
            ' If the note's displayed text equals the format string just written, the change is
            ' rolled back and False is returned, even though the format was assigned.
            If f_String_Compare_2Value(oHoleThreadNote.Text.Text, sText, False) Then
                S_Transaction_Abort(oTR)
                Return False
            End If
            S_End_Transaction(oTR)
            Return True
        Catch : Err.Clear()
        Finally
            ' Any path that still holds a transaction here, including one left by a thrown
            ' exception, aborts it.
            If Not oTR Is Nothing Then S_Transaction_Abort(oTR)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Sets the Boolean Use Custom Thread Designation 
    ''' in the HoleThread Style Dialog
    ''' </summary>
    ''' <param name="oHoleThreadNote">The HoleThread</param>
    ''' <param name="oNewValue">new Boolean Value</param>
    ''' <returns></returns>
    Friend Function f_Sheet_DrawingNotes_HoleThreadNot_UseCustomThreadDesignation(ByRef oHoleThreadNote As Inventor.HoleThreadNote, Optional oNewValue As Object = Nothing) As Boolean
        Try
            ' Passing Nothing only reads the value. A conversion or set failure returns False.
            If Not oNewValue Is Nothing Then oHoleThreadNote.UseCustomThreadDesignation = CBool(oNewValue)
            Return oHoleThreadNote.UseCustomThreadDesignation
        Catch : Err.Clear()
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Get the HoleThread Collection
    ''' </summary>
    ''' <param name="oTSheet"></param>
    ''' <returns>inventor HoleThreadNotes Enumerator</returns>
    Friend Function f_Sheet_DrawingNotes_HoleThreadNotes(oTSheet As Inventor.Sheet) As Inventor.HoleThreadNotes
        Try
            Return oTSheet.DrawingNotes.HoleThreadNotes
        Catch : Err.Clear()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Get the Holethread Collection as collection
    ''' </summary>
    ''' <param name="oTSheet"></param>
    ''' <returns></returns>
    Friend Function f_Sheet_DrawingNotes_HoleThreadNotes_AsOBJColl(oTSheet As Inventor.Sheet) As Inventor.ObjectCollection
        Try
            Dim oEnums As Inventor.HoleThreadNotes = f_Sheet_DrawingNotes_HoleThreadNotes(oTSheet)
            Return f_OBJColl_CopyValuesFromOBJEnumsToObJColl(oEnums)
        Catch : Err.Clear()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Get the used model edges or faces from a holethreadnote collection
    ''' </summary>
    ''' <param name="oTSheet">Inventor Sheet</param>
    ''' <returns>Objectcollection of Faces</returns>
    Friend Function f_Sheet_DrawingNotes_HoleThreadNotes_UsedFaces(oTSheet As Inventor.Sheet) As Inventor.ObjectCollection
        Try
            Dim oColl As Inventor.ObjectCollection = f_Sheet_DrawingNotes_HoleThreadNotes_AsOBJColl(oTSheet)

            If f_OBJColl_IsNothingOrEmpty(oColl) Then Return Nothing

            Dim oOUTColl As Inventor.ObjectCollection = f_OBJColl_Create_New_OBJColl()

            ' Only faces of this surface type are kept from an edge's neighbours, so planar faces
            ' meeting the hole edge are ignored.
            Dim orEdgeFaces As Inventor.SurfaceTypeEnum() = f_SurfaceTypeEnum_RoundedFaces()
            For Each XHole As Inventor.HoleThreadNote In oColl
                Dim oAttachObj As Object = f_Sheet_DrawingNotes_HoleThreadNote_AttachedEntity(XHole)
                Dim oDrCurv As Inventor.DrawingCurve = Nothing

                ' A hole note may be attached by an intent or directly by a curve, and both are
                ' reduced to a drawing curve before the model geometry is read.
                If TypeOf oAttachObj Is Inventor.GeometryIntent Then
                    oDrCurv = f_Sheet_GeometryIntent_REFDrawCurve(oAttachObj)
                ElseIf TypeOf oAttachObj Is Inventor.DrawingCurve Then
                    oDrCurv = oAttachObj
                End If
                If Not oDrCurv Is Nothing Then
                    Dim oModGeo As Object = f_DrawCurves_DrawCurve_ModelGeometry(oDrCurv)
                    If TypeOf oModGeo Is Inventor.Face Or
                        TypeOf oModGeo Is Inventor.FaceProxy Then
                        S_OBJColl_add_OBJ(oOUTColl, oModGeo)
                    ElseIf TypeOf oModGeo Is Inventor.Edge _
                        OrElse TypeOf oModGeo Is Inventor.EdgeProxy Then
                        ' An edge is turned into its connected faces, so an edge-attached note
                        ' still yields a face.
                        Dim oList As List(Of Object) = f_OBJColl_ConvertToList(Of Object)(f_Edge_ConnectedFaces(oModGeo))
                        If f_List_CheckListIsNothingOrEmpty(oList) Then Continue For
                        ' find Only used Cylinder Faces
                        Dim oRoundedFacesList As List(Of Object) = f_List_Where(oList, Function(x) f_Faces_CheckMatchSurfaceType(x, orEdgeFaces))

                        If f_List_CheckListIsNothingOrEmpty(oRoundedFacesList) Then Continue For
                        ' A single rounded face needs no further choice.
                        If oRoundedFacesList.Count = 1 Then
                            S_OBJColl_add_OBJ(oOUTColl, f_List_FirstOrDefault(Of Object)(oRoundedFacesList))
                            Continue For
                        Else
                            ' The variable name aside, this keeps the rounded faces for which
                            ' f_Faces_CylindericalFaceIsExterior returns False, and the first of
                            ' them is used. If none match, the first rounded face is used instead.
                            ' Each note adds at most one face, and two notes on the same face add
                            ' it twice.
                            Dim ExteriorFaces As List(Of Object) = f_List_Where(oRoundedFacesList, Function(x) Not f_Faces_CylindericalFaceIsExterior(x, True))
                            If Not f_List_CheckListIsNothingOrEmpty(ExteriorFaces) Then
                                S_OBJColl_add_OBJ(oOUTColl, f_List_FirstOrDefault(Of Object)(ExteriorFaces))
                                Continue For
                            Else
                                S_OBJColl_add_OBJ(oOUTColl, f_List_FirstOrDefault(Of Object)(oRoundedFacesList))
                                Continue For
                            End If
                        End If
                    End If
                End If
            Next
            S_OBJColl_UpdateIfEmpty(oOUTColl)
            Return oOUTColl
        Catch : Err.Clear()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Gets the Geometry Intent
    ''' </summary>
    ''' <param name="oHoleThreadNote">The Hole Thread Note</param>
    ''' <param name="oIntent">the Intent or Nothing</param>
    ''' <returns>GeometryIntent</returns>
    Friend Function f_Sheet_DrawingNotes_HoleThreadNote_Intent(ByRef oHoleThreadNote As Inventor.HoleThreadNote,
                    Optional oIntent As Inventor.GeometryIntent = Nothing) As Inventor.GeometryIntent
        Try
            ' The intent is assigned only when one is passed. Otherwise this is a plain read.
            If Not oIntent Is Nothing Then oHoleThreadNote.Intent = oIntent
            Return oHoleThreadNote.Intent
        Catch : Err.Clear()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Gets The Edge
    ''' </summary>
    ''' <param name="oHoleThreadNote">The HoleThread</param>
    ''' <param name="oEdge">Edge the New Or Nothing</param>
    ''' <returns>Edge</returns>
    Friend Function f_Sheet_DrawingNotes_HoleThreadNote_Edge(ByRef oHoleThreadNote As Inventor.HoleThreadNote,
                    Optional oEdge As Inventor.GeometryIntent = Nothing) As Object
        Try
            If Not oEdge Is Nothing Then oHoleThreadNote.Edge = oEdge
            Return oHoleThreadNote.Edge
        Catch : Err.Clear()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Return the Attachet Gemeotry for the Holethread Note
    ''' </summary>
    ''' <param name="oHoleThreadNote">The Holethread Note</param>
    ''' <returns>Anjh of the Attached Geometry or Nothing</returns>
    Friend Function f_Sheet_DrawingNotes_HoleThreadNote_AttachedEntity(oHoleThreadNote As Inventor.HoleThreadNote) As Object
        Try
            ' The geometry intent is checked first, and the edge is used only when no intent is
            ' returned. Nothing means the note has neither.
            Dim oIntent As Inventor.GeometryIntent = f_Sheet_DrawingNotes_HoleThreadNote_Intent(oHoleThreadNote)
            If Not oIntent Is Nothing Then Return oIntent
            Dim oEdge As Object = f_Sheet_DrawingNotes_HoleThreadNote_Edge(oHoleThreadNote)
            If Not oEdge Is Nothing Then Return oEdge
        Catch : Err.Clear()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Get All Holethread Notes or the matching collection
    ''' </summary>
    ''' <param name="oTSheet">The Sheet</param>
    ''' <param name="oDViews">following Drawing Views Collections</param>
    ''' <returns>Holethread Note Collection</returns>
    Friend Function f_Sheet_DrawingNotes_HoleThreadNotes_GetAllOrCollection(oTSheet As Inventor.Sheet,
                                                                            Optional oDViews As Inventor.ObjectCollection = Nothing) As Inventor.ObjectCollection
        Try
            Dim oColl As Inventor.ObjectCollection = f_Sheet_DrawingNotes_HoleThreadNotes_AsOBJColl(oTSheet)
            If f_OBJColl_IsNothingOrEmpty(oColl) Then Return Nothing
            ' Without a view filter, every note on the sheet is returned.
            If f_OBJColl_IsNothingOrEmpty(oDViews) Then Return oColl
            Dim oNewColl As Inventor.ObjectCollection = f_OBJColl_Create_New_OBJColl()
            For Each oHolThreadNote As Inventor.HoleThreadNote In oColl
                Dim oAttachedEntity As Object = f_Sheet_DrawingNotes_HoleThreadNote_AttachedEntity(oHolThreadNote)
                ' Notes whose attached entity or view cannot be resolved are dropped from the
                ' filtered result rather than kept.
                If oAttachedEntity Is Nothing Then Continue For
                Dim ODrView As Inventor.DrawingView = Nothing
                If TypeOf oAttachedEntity Is Inventor.GeometryIntent Then
                    ODrView = f_Sheet_GeometryIntent_REFDView(oAttachedEntity)
                ElseIf TypeOf oAttachedEntity Is Inventor.DrawingCurve Then
                    ODrView = f_DrawCurves_DrawCurve_RefView(oAttachedEntity)
                End If
                If ODrView Is Nothing Then Continue For
                ' A note is kept only if its view is already in oDViews.
                If f_OBJColl_CheckItemExists(oDViews, ODrView) Then oNewColl.Add(oHolThreadNote)
            Next
            S_OBJColl_UpdateIfEmpty(oNewColl)
            Return oNewColl
        Catch : Err.Clear()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Removes all or the matching 
    ''' collection of Holethread Notes
    ''' </summary>
    ''' <param name="oTSheet"></param>
    ''' <param name="oHoleThreadNotes">..the Collection otherwise all are removed</param>
    ''' <returns></returns>
    Friend Function f_Sheet_DrawingNotes_HoleThreadNotes_RemoveAllOrCollection(ByRef oTSheet As Inventor.Sheet,
                                                                               Optional oHoleThreadNotes As Inventor.ObjectCollection = Nothing) As Boolean
        Try
            ' An empty collection is treated like Nothing, so every hole thread note on the sheet
            ' is removed.
            If f_OBJColl_IsNothingOrEmpty(oHoleThreadNotes) Then oHoleThreadNotes = f_Sheet_DrawingNotes_HoleThreadNotes_GetAllOrCollection(oTSheet)
            ' Having nothing to remove counts as success.
            If f_OBJColl_IsNothingOrEmpty(oHoleThreadNotes) Then Return True
            For Each oHoleThreadNote As Inventor.HoleThreadNote In oHoleThreadNotes
                ' The result of each removal is ignored, so True is returned even when some notes
                ' could not be deleted.
                f_Sheet_DrawingNotes_HoleThreadNotes_Remove(oHoleThreadNote)
            Next
            Return True
        Catch : Err.Clear()
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Remove the HolethreadNote
    ''' </summary>
    ''' <param name="oHoleThreadNote">HoleThreadNote</param>
    ''' <returns>true an success</returns>
    Friend Function f_Sheet_DrawingNotes_HoleThreadNotes_Remove(ByRef oHoleThreadNote As Inventor.HoleThreadNote) As Boolean
        Try
            oHoleThreadNote.Delete()
            ' Because the parameter is ByRef, the caller's variable is cleared once the delete
            ' succeeds.
            oHoleThreadNote = Nothing
            Return True
        Catch : Err.Clear()
        End Try
        Return False
    End Function
#End Region

#Region "DrawingViews"

    ''' <summary>
    ''' Gathers All Drawcurves of given EdgeType
    ''' </summary>
    ''' <param name="oTDrawView">Drawing View</param>
    ''' <param name="oDrawingEdgeTypeEnum">Drawing Edge Type Enumeration</param>
    ''' <param name="onlyVisible"></param>
    ''' <returns>Objectcollection of DrawCurves</returns>
    Friend Function f_Sheet_VIEW_DrawCurves(oTDrawView As Inventor.DrawingView,
                                            oDrawingEdgeTypeEnum As IEnumerable(Of Inventor.DrawingEdgeTypeEnum),
                                            Optional onlyVisible As Boolean = True) As Inventor.ObjectCollection

        Dim oColl As Inventor.ObjectCollection = f_OBJColl_Create_New_OBJColl()
        Try
            ' A missing edge type list returns Nothing rather than an empty collection.
            If oDrawingEdgeTypeEnum Is Nothing Then Return Nothing
            For Each X As Inventor.DrawingCurve In oTDrawView.DrawingCurves()
                ' A curve is added once for each matching entry, so a type listed twice adds the
                ' curve twice.
                For Each y As Inventor.DrawingEdgeTypeEnum In oDrawingEdgeTypeEnum
                    If X.EdgeType = y Then
                        ' With onlyVisible, hidden-line curves are left out. The Continue For only
                        ' moves on to the next edge type.
                        If onlyVisible AndAlso f_DrawCurves_IsHiddenLine(X) Then Continue For
                        S_OBJColl_add_OBJ(oColl, X)
                    End If
                Next
            Next
        Catch : Err.Clear()
        End Try
        S_OBJColl_UpdateIfEmpty(oColl)
        Return oColl
    End Function

    ''' <summary>
    ''' Gets Specific Draw Curves of Model Objects
    ''' </summary>
    ''' <param name="oTDrawView">The Drawing View</param>
    ''' <param name="oObject">The Specific Object</param>
    ''' <returns>the DrawingCurves Enumerator</returns>
    Friend Function f_Sheet_VIEW_DrawCurves_OfObject(oTDrawView As Inventor.DrawingView, ByVal oObject As Object) As Inventor.DrawingCurvesEnumerator
        Dim oEnum As Inventor.DrawingCurvesEnumerator
        Try
            ' An object the view does not show makes this call throw, and the result is then
            ' Nothing.
            oEnum = oTDrawView.DrawingCurves(oObject)
            Return oEnum
        Catch : Err.Clear()
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Gets All DrawCurves Group(s)
    ''' of Specific Model Object Collection(s)
    ''' </summary>
    ''' <param name="oTDrawView"></param>
    ''' <param name="oObjects"></param>
    ''' <returns>Objectcollection of GroupDefinitions</returns>
    Friend Function f_Sheet_VIEW_DrawCurves_OfObjects(ByVal oTDrawView As Inventor.DrawingView, ByVal oObjects As Object) As Inventor.ObjectCollection
        Try
            Dim OColl = f_OBJColl_Create_New_OBJColl()

            ' oObjects is enumerated late-bound, so a value that is not enumerable throws and
            ' Nothing is returned.
            For Each oObject As Object In oObjects
                Dim odrawEnums As Inventor.DrawingCurvesEnumerator = f_Sheet_VIEW_DrawCurves_OfObject(oTDrawView, oObject)
                If Not f_OBJColl_IsNothingOrEmpty(odrawEnums) Then S_OBJColl_Move_Items_to_source(OColl, odrawEnums)
            Next
            S_OBJColl_UpdateIfEmpty(OColl)
            Return OColl
        Catch : Err.Clear()
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Get the DraView of the DrawCurve
    ''' </summary>
    ''' <param name="oTDrawCurve">The Drawing Curve</param>
    ''' <returns>The DrawingView</returns>
    Friend Function f_DrawCurves_DrawCurve_RefView(oTDrawCurve As Inventor.DrawingCurve) As Inventor.DrawingView
        ' The curve's Parent is returned as its drawing view.
        Try : Return oTDrawCurve.Parent : Catch : Err.Clear() : End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Gets the refernce model document 
    ''' from the Draw Curve
    ''' </summary>
    ''' <param name="oTDrawCurve">The Drawing Curve</param>
    ''' <returns>Inventor Document</returns>
    Friend Function f_DrawCurves_DrawCurve_RefDoc(oTDrawCurve As Inventor.DrawingCurve) As Inventor.Document
        Try
            Dim oModEdge As Object = f_DrawCurves_DrawCurve_ModelGeometry(oTDrawCurve)
            If oModEdge Is Nothing Then Return Nothing
            Dim oModDoc As Object = f_DrawCurves_DrawCurve_ModelEdge(oModEdge)
        Catch : Err.Clear()
        End Try
        Return Nothing
    End Function
#End Region


End Class
