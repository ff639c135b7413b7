' Adds centerlines and center marks to the views of an Inventor drawing sheet, then refines them
' around rounded faces and slots of the referenced parts. f_CenterLinesAndMarks_v2 picks the
' views, clears the sheet's existing centerlines and marks, and notes which views then have none.
' It then adds marks from settings and hands the views to ProcessViewsByDocument. That routine
' works once per referenced document: it finds rounded faces and slots, groups the faces by shared
' axis, and for each view calls TrimViewCenterlines, BuildCurveSegments, ProcessLineGroups,
' AddCenterMarks and ProcessCenterlineSpecs in that order. TrimViewCenterlines splits a centerline
' that runs along two or more coaxial face groups into one centerline per group, using
' FindOverlappingSpans and BuildSpanIntent. The class fields _isBusy, _isCancelled,
' _eligibleViewNames and the counters are set by the entry function and read or updated by the
' helpers, so the helpers only make sense inside one entry call.
Imports Inventor

Partial Friend Class InventorHelpers


#Region " Center Lines and Marks V2 Routines "



    ''' <summary>
    ''' Returns True once the whole pass has run and been logged. Returns False if a call is already
    ''' running, if no drawing view or sheet can be found, or if an exception occurs. When oViews is
    ''' given, the sheet comes from the first DrawingView in it, while every DrawingView in the
    ''' collection is processed later. When oViews is empty, all views of the active sheet are used.
    ''' </summary>
    Friend Function f_CenterLinesAndMarks_v2(Optional oViews As Inventor.ObjectCollection = Nothing, Optional oSilent As Boolean = False) As Boolean
        ' Guards against re-entry. _isBusy is cleared in Finally, so an early Return inside Try
        ' still releases it.
        If _isBusy Then Return False
        _isBusy = True
        ' The silent flag is kept in _isCancelled because ProcessViewsByDocument reads it to
        ' decide whether face grouping is skipped when a part has more than 300 rounded faces.
        _isCancelled = oSilent
        Dim i_new_sw As Stopwatch
        Dim oSheet As Inventor.Sheet
        Dim oDV As Inventor.DrawingView
        Dim oOBjColl As Inventor.ObjectCollection
        Dim oDoc As Inventor.Document
        Dim oTXN As Inventor.Transaction = Nothing
        Dim oCenterLinesCount_before As Integer
        Dim o_centerMarksCount_before As Integer
        Dim oCenterLinesCount_after As Integer
        Dim o_centerMarksCount_after As Integer

        Try
            i_new_sw = Stopwatch.StartNew()
            oDoc = GuiFactory.f_Document_ActiveDocument()

            ' Only the first item that casts to DrawingView is used to find the sheet; items that
            ' are not views are skipped here and again in the eligibility loop.
            If Not GuiFactory.f_OBJColl_IsNothingOrEmpty(oViews) Then
                oOBjColl = oViews
                oDV = Nothing
                For Each x As Object In oOBjColl
                    oDV = TryCast(x, Inventor.DrawingView)
                    If oDV IsNot Nothing Then Exit For
                Next
                If oDV Is Nothing Then Return False
                oSheet = GuiFactory.f_Sheet_View_Parent(oDV)
            Else
                oSheet = GuiFactory.f_Sheet_GetActiveSheet(oDoc)
                If oSheet Is Nothing Then Return False
                oOBjColl = GuiFactory.f_Sheet_View_AllViews(oSheet,
                                                    True, True, False, False)
            End If

            If GuiFactory.f_OBJColl_IsNothingOrEmpty(oOBjColl) Then Return False
            If oSheet Is Nothing Then Return False

            ' These counters are reset before the helpers run and are reported in the summary log;
            ' TrimViewCenterlines adds one to _deletedCenterlineCount for each centerline it
            ' removes.
            _marksAddedCount = 0
            _centerlinesCreatedCount = 0
            _attemptIndex = 0
            _deletedCenterlineCount = 0

            ' The transaction is opened before anything on the sheet is removed, so the removal
            ' and all later additions are recorded together; the Catch aborts it on any exception.
            Call S_Start_Transaction(oTXN, False, "f_CenterLinesAndMarks_v2", oDoc)
            ' Existing centerlines and marks are removed first, so the automatic pass below starts
            ' from an empty sheet.
            Call GuiFactory.f_Sheet_RemoveAllCenterLinesAndMarks(oSheet, True)
            ' The eligibility set is filled after the removal and before the automatic add. A view
            ' is eligible only if CountViewCenterlines reports zero for it at this point. Because
            ' that count is 0 on any error, a view whose count fails is also treated as eligible.
            ' TrimViewCenterlines later skips views that are not in the set.
            _eligibleViewNames = New HashSet(Of String)
            For Each oView As Object In oOBjColl
                Dim oDV_i = TryCast(oView, Inventor.DrawingView)
                If oDV_i Is Nothing Then Continue For
                Dim oSheet_i = GuiFactory.f_Sheet_View_Parent(oDV_i)
                If CountViewCenterlines(oSheet_i, oDV_i) = 0 Then
                    _eligibleViewNames.Add(oDV_i.Name)
                End If
            Next


            oCenterLinesCount_before = 0
            o_centerMarksCount_before = 0
            ' Each count read is wrapped on its own, so if one collection cannot be read its value
            ' stays 0 and the other is still read.
            Try
                oCenterLinesCount_before = oSheet.Centermarks.Count
            Catch : End Try
            Try
                o_centerMarksCount_before = oSheet.Centerlines.Count
            Catch : End Try


            ' The settings-based add creates the general centerlines that TrimViewCenterlines
            ' later inspects and may split.
            Call GuiFactory.f_Sheet_CenterLines_CenterMarks_AddUsingSettings(oSheet, Nothing, False, False, False, False, False, True, False, False, False, True, True, True, True)

            Call ProcessViewsByDocument(oOBjColl)

            ' The after-values start as the before-values, so if a read fails the logged
            ' difference is 0 instead of a negative number.
            oCenterLinesCount_after = oCenterLinesCount_before
            o_centerMarksCount_after = o_centerMarksCount_before
            Try
                oCenterLinesCount_after = oSheet.Centermarks.Count
            Catch : End Try
            Try
                o_centerMarksCount_after = oSheet.Centerlines.Count
            Catch : End Try

            Call S_End_Transaction(oTXN)

            ' The log line compares the sheet count differences with the helper counters, followed
            ' by the attempt index and the number of deleted centerlines. For example, 12 new
            ' sheet centerlines against 10 counted by the helpers shows 2 that came from another
            ' step.
            Call LogMessage("f_CenterLinesAndMarks", String.Format("CL/CM={0}/{1}:{2}/{3}: {4}/{5}",
                                      New Object() {(oCenterLinesCount_after - oCenterLinesCount_before), _marksAddedCount, (o_centerMarksCount_after - o_centerMarksCount_before), _centerlinesCreatedCount, _attemptIndex, _deletedCenterlineCount}))
            Call LogMessage("f_CenterLinesAndMarks", String.Format("f_CenterLinesAndMarks_v2 time= {0}", i_new_sw.ElapsedMilliseconds))
            ' The balloon tip is shown only in an interactive run; a silent run writes only the
            ' log lines.
            If oSilent = False Then
                Call GuiFactory.f_BalloonTips_Simplified(String.Format("CL/CM={0}/{1}", (oCenterLinesCount_after - oCenterLinesCount_before), (o_centerMarksCount_after - o_centerMarksCount_before)))
            End If
            Return True
        Catch ex As Exception

            ' Any exception inside the pass rolls back the open transaction, so a failed run
            ' leaves none of its changes on the sheet.
            Call S_Transaction_Abort(oTXN)

            If oSilent = False Then
                Try
                    Call GuiFactory.f_BalloonTips_Simplified("f_CenterLinesAndMarks_v2 (ERROR): " & ex.Message)
                Catch : End Try
            End If
            Return False
        Finally
            ' If oTXN is still set, the Finally block ends the transaction whichever way the Try
            ' block was left.
            If oTXN IsNot Nothing Then
                S_End_Transaction(oTXN)
            End If

            _isBusy = False
        End Try

    End Function
    ''' <summary>
    ''' Nothing is returned on every path, so the caller relies only on what this routine adds to
    ''' and removes from the sheet. Views are grouped by the document they reference, so the face
    ''' and slot analysis runs once per document and is then applied to each of that document's
    ''' views.
    ''' </summary>
    Private Function ProcessViewsByDocument(ByVal oViews As Inventor.ObjectCollection) As Inventor.ObjectCollection
        Call LogMessage("f_CenterLinesAndMarks", "*** BEGIN ***")

        If GuiFactory.f_OBJColl_IsNothingOrEmpty(oViews) Then Return Nothing
        Dim oViews_Dictionaries As Dictionary(Of Inventor.Document, List(Of Inventor.DrawingView))
        Dim oFaces_With_FilletSurftype As List(Of Object)
        Dim oSlots As List(Of Tuple(Of Inventor.ObjectCollection, Object))
        Dim oViews_LST As List(Of Inventor.DrawingView)
        Dim oSubViews As Inventor.ObjectCollection
        Dim oSheet As Inventor.Sheet
        Dim oFaces_grouped_by_same_axis As Dictionary(Of Object, List(Of Object))

        ' The dictionary maps each referenced document to its views on the sheet; an empty result
        ' ends the routine before any zoom.
        oViews_Dictionaries = GuiFactory.f_Sheet_Views_Referencing_DocsAndtTheirViews(oViews)
        If GuiFactory.f_List_CheckListIsNothingOrEmpty(oViews_Dictionaries) Then Return Nothing

        For Each keyvalue_kvp In oViews_Dictionaries

            ' Each document is wrapped in its own Try, so an error skips the rest of that document
            ' and does not stop the others.
            Try
                Dim oPartDoc = GuiFactory.f_List_Dictionary_KeyValuePair_Key(keyvalue_kvp)
                oViews_LST = GuiFactory.f_List_Dictionary_KeyValuePair_Value(keyvalue_kvp)
                oSubViews = GuiFactory.f_OBJColl_CopyValuesFromOBJEnumsToObJColl(oViews_LST)
                If GuiFactory.f_OBJColl_IsNothingOrEmpty(oSubViews) Then Continue For

                Dim sw0 As Stopwatch = Stopwatch.StartNew()
                Dim i_surf_cnt As Integer
                Dim i_slot_LST_cnt As Integer
                Dim i_faces_cnt As Integer
                Dim i_group_cnt As Integer
                Dim i_skipped_cnt As Integer
                Dim bTooManyFaces As Boolean

                Dim oround_face_surftypes As Inventor.SurfaceTypeEnum() = GuiFactory.f_SurfaceTypeEnum_RoundedFaces()
                ' The document key is cast to PartDocument here, so a key of another document type
                ' throws and falls into the document's Catch.
                oFaces_With_FilletSurftype = GuiFactory.f_Faces_GetAllOrFilteredFaces(CType(oPartDoc, Inventor.PartDocument), oround_face_surftypes)
                i_surf_cnt = If(oFaces_With_FilletSurftype Is Nothing, 0, oFaces_With_FilletSurftype.Count)

                LogElapsed(String.Format("1 - Init - FILLET Faces found={0}", i_surf_cnt), sw0)

                ' Slots are looked up among the same rounded faces before those faces are filtered
                ' below, so slot detection still sees every rounded face.
                oSlots = GuiFactory.f_Faces_SLots_GetAllSLots(oFaces_With_FilletSurftype, True)
                i_slot_LST_cnt = If(oSlots Is Nothing, 0, oSlots.Count)
                LogElapsed(String.Format("2 - Slots found={0}", i_slot_LST_cnt), sw0)

                ' Only faces that pass HasCircularCurve are given to FilterRoundedFaces. The faces
                ' it returns are removed from the main list and counted as skipped; the remaining
                ' faces are the ones grouped by axis.
                Dim SelectedFaces As List(Of Object) = oFaces_With_FilletSurftype.Where(Function(ex As Object) HasCircularCurve(ex)).ToList
                Dim oILARGE_DCS As List(Of Object) = Me.FilterRoundedFaces(SelectedFaces)
                If GuiFactory.f_List_CheckListIsNothingOrEmpty(oILARGE_DCS) = False Then
                    GuiFactory.f_List_RemoveItems(oFaces_With_FilletSurftype, oILARGE_DCS)
                End If

                i_skipped_cnt = If(oILARGE_DCS Is Nothing, 0, oILARGE_DCS.Count)

                LogElapsed(String.Format("3 - Remove SmallFaces skipped={0}", i_skipped_cnt), sw0)

                i_faces_cnt = If(oFaces_With_FilletSurftype Is Nothing, 0, oFaces_With_FilletSurftype.Count)
                bTooManyFaces = False

                ' A part with more than 300 remaining faces is handled by run mode. In a silent
                ' run, bTooManyFaces becomes True and an empty dictionary replaces the axis
                ' grouping. In an interactive run, only a warning and a balloon are shown,
                ' bTooManyFaces stays False, and the grouping below still runs.
                If i_faces_cnt > 300 Then
                    If _isCancelled Then
                        ' Note: the following message can only appear during CLM Silent run
                        bTooManyFaces = True
                        LogMessage("f_Sheet_CL_CM_AddCL_CM_PartsWith_FilletFaces_v2", String.Format("*** WARNING *** Rounded faces found={0}; exceeds RoundedFacesMax={1} (silent run - group analysis bypassed)", i_faces_cnt, 300))
                    Else
                        LogMessage("f_Sheet_CL_CM_AddCL_CM_PartsWith_FilletFaces_v2", String.Format("*** WARNING *** Rounded faces found={0}; exceeds RoundedFacesMax={1} (group analysis will be bypassed)", i_faces_cnt, 300))
                        Try
                            Call GuiFactory.f_BalloonTips_Simplified(String.Format("Too many rounded faces ({0}).", i_faces_cnt))
                        Catch : End Try
                    End If
                End If

                'Grouping Existing Fillet faces BY IDENTICAL AXIS 
                oFaces_grouped_by_same_axis = If(bTooManyFaces, New Dictionary(Of Object, List(Of Object)), GuiFactory.f_Faces_Rounded_GroupedBySameAxis(oFaces_With_FilletSurftype))
                ' With an empty group dictionary, TrimViewCenterlines and ProcessLineGroups both
                ' do nothing for this document, so only slots are processed.
                i_group_cnt = If(oFaces_grouped_by_same_axis Is Nothing, 0, oFaces_grouped_by_same_axis.Count)

                LogElapsed(String.Format("4 - Grouped by same Axis: Rounded faces={0} GROUPS={1} bTooManyFaces={2}", i_faces_cnt, i_group_cnt, bTooManyFaces), sw0)

                LogMessage("f_CenterLinesAndMarks", String.Format("REPORT--->" & vbCrLf &
                                                                                       "TOTAL SCANNED Rounded faces Found = {0}" & vbCrLf &
                                                                                       "TOTAL Slots Found                = {1}" & vbCrLf &
                                                                                       "TOTAL Rounded Faces (Excluded Slot Side faces) = {2}" & vbCrLf &
                                                                                       "TOTAL Groups                     = {3}",
                                                                                       i_surf_cnt,
                                                                                       i_slot_LST_cnt,
                                                                                       If(oFaces_With_FilletSurftype Is Nothing, 0, oFaces_With_FilletSurftype.Count),
                                                                                       i_group_cnt))

                ' The sheet is looked up per view, because the views of one document can come from
                ' a collection that spans sheets.
                For Each oDV_ob In oSubViews

                    Dim oDV As Inventor.DrawingView = CType(oDV_ob, Inventor.DrawingView)

                    oSheet = GuiFactory.f_Sheet_View_Parent(oDV)
                    If oSheet Is Nothing Then Continue For

                    ' Errors in one view are swallowed so that the remaining views of the same
                    ' document are still processed.
                    Try
                        Dim dv_sw As Stopwatch = Stopwatch.StartNew()
                        ' Trimming runs before the slot and face lists are built, so the
                        ' centerlines it creates and deletes are already on the sheet when marks
                        ' are added.
                        Call TrimViewCenterlines(oSheet, oDV, oFaces_grouped_by_same_axis)
                        LogElapsed("*** DV=" & oDV.Name & " SLOTS ***", dv_sw)

                        Dim SLOTS_CL_point_tuples_LST As New List(Of Object)
                        Dim FACES_CL_point_tuples_LST As New List(Of Tuple(Of List(Of Object), String, List(Of Object)))

                        'Must do SLOTS first then create another list for Rounded Faces. 
                        'Reason being, Slots - line is added pt to pt.
                        'Instersection point between Slot Line and Combined Line could grab the Combined line of a Rounded Face (as that line is resized later).
                        If GuiFactory.f_List_CheckListIsNothingOrEmpty(oSlots) = False Then Call BuildCurveSegments(oDV, oSlots, SLOTS_CL_point_tuples_LST, FACES_CL_point_tuples_LST)

                        If GuiFactory.f_List_CheckListIsNothingOrEmpty(oFaces_grouped_by_same_axis) = False Then Call ProcessLineGroups(oDV, oFaces_grouped_by_same_axis, SLOTS_CL_point_tuples_LST, FACES_CL_point_tuples_LST)
                        LogElapsed("*** DV=" & oDV.Name & " ROUNDED FACES ***", dv_sw)
                        LogMessage("f_CenterLinesAndMarks", String.Format("5 - ROUNDED FACES FOR DV ={0} slot lines added={1} rounded face lines added ={2} ", oDV.Name, SLOTS_CL_point_tuples_LST.Count, FACES_CL_point_tuples_LST.Count))

                        ' The slot list feeds AddCenterMarks and the face list feeds
                        ' ProcessCenterlineSpecs. The slot list is filled first so that slot
                        ' geometry is in place before the face specs are turned into centerlines.
                        Call AddCenterMarks(oSheet, SLOTS_CL_point_tuples_LST)
                        Call ProcessCenterlineSpecs(oSheet, oDV, FACES_CL_point_tuples_LST)
                        LogElapsed("*** DV=" & oDV.Name & " CENTER MARKS ***", dv_sw)

                    Catch : End Try

                Next
            Catch : End Try

        Next

        ' After all documents are processed, the application zooms to show everything.
        Call GuiFactory.S_App_CommandManager_AppZoomAll()

        Return Nothing
    End Function
    ''' <summary>
    ''' Pairs the ends of two roughly parallel segments by choosing the pairing with the smaller
    ''' total distance. For example, with P1=(0,0), P2=(10,0), P3=(0,1) and P4=(10,1), the
    ''' same-order sum is 1+1=2 and the opposite sum is about 10.05+10.05, so P1 maps to P3 and P2
    ''' maps to P4. Returns Nothing if any distance call throws.
    ''' </summary>
    Private Function PairEndpoints(ByVal oP1_FirstLine As Inventor.Point2d,
      ByVal oP2_FirstLine As Inventor.Point2d,
      ByVal oP3_SecondLine As Inventor.Point2d,
      ByVal oP4_SecondLine As Inventor.Point2d) As Dictionary(Of Inventor.Point2d, Inventor.Point2d)

        Try
            Dim oDistP1_to_P3_plus_P2_to_P4 = oP1_FirstLine.DistanceTo(oP3_SecondLine) + oP2_FirstLine.DistanceTo(oP4_SecondLine)

            Dim oDistP1_to_P4_plus_P2_to_P3 = oP1_FirstLine.DistanceTo(oP4_SecondLine) + oP2_FirstLine.DistanceTo(oP3_SecondLine)

            Dim oIntersectionPointDict As New Dictionary(Of Inventor.Point2d, Inventor.Point2d)

            ' On an exact tie the opposite-order pairing is chosen, because the comparison is
            ' strict.
            If oDistP1_to_P3_plus_P2_to_P4 < oDistP1_to_P4_plus_P2_to_P3 Then
                'Line 1 and Line 2 start  and end points are in the same order.
                oIntersectionPointDict.Add(oP1_FirstLine, oP3_SecondLine)
                ' Dictionary.Add throws on a duplicate key. If P1 and P2 are the same object, the
                ' Catch returns Nothing.
                oIntersectionPointDict.Add(oP2_FirstLine, oP4_SecondLine)
            Else
                'Line 1 and Line 2 start  and end points are in the opposite order.
                oIntersectionPointDict.Add(oP1_FirstLine, oP4_SecondLine)
                oIntersectionPointDict.Add(oP2_FirstLine, oP3_SecondLine)
            End If

            Return oIntersectionPointDict
        Catch
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Returns the signed distance along the axis from oLinePoint to the foot of oPoint. This
    ''' equals a length only when oLineVector has unit length. Example: with root (2,0), vector
    ''' (1,0) and point (5,3), the result is (5-2)*1+(3-0)*0=3.
    ''' </summary>
    Private Function ProjectionOnAxis(ByVal oPoint As Inventor.Point2d, ByVal oLinePoint As Inventor.Point2d, ByVal oLineVector As Inventor.Vector2d) As Double
        Return (oPoint.X - oLinePoint.X) * oLineVector.X + (oPoint.Y - oLinePoint.Y) * oLineVector.Y
    End Function
    ''' <summary>
    ''' Treats [first, second] and [third, fourth] as intervals on one axis. It expects each pair
    ''' already ordered low to high, and lets them count as overlapping across a gap of up to 0.05.
    ''' Example: [0,5] and [5.03,8] overlap because 5+0.05=5.05 is not below 5.03, while [0,5] and
    ''' [5.1,8] do not.
    ''' </summary>
    Private Function RangesOverlap(ByVal oFirstPoint As Double, ByVal oSecondPoint As Double, ByVal oThirdPoint As Double, ByVal oFourthPoint As Double) As Boolean
        Const i_tolerance = 0.05
        If oSecondPoint + i_tolerance < oThirdPoint Then Return False
        If oFourthPoint + i_tolerance < oFirstPoint Then Return False
        Return True
    End Function
    ''' <summary>
    ''' Counts the centerlines and marks that belong to one view by wrapping the view in a one-item
    ''' collection for the sheet query. An empty result and any exception both give 0, so a failed
    ''' count makes the view eligible in the entry function.
    ''' </summary>
    Private Function CountViewCenterlines(oSheet As Inventor.Sheet, ByVal oDrawingView As Inventor.DrawingView) As Integer
        Try
            Dim oObjCollection As Inventor.ObjectCollection
            oObjCollection = GuiFactory.f_OBJColl_Create_New_OBJColl_AndAddItem(oDrawingView)
            Dim oSheetCenter_LinesOrCenterMarksOnly As Inventor.ObjectCollection
            oSheetCenter_LinesOrCenterMarksOnly = GuiFactory.f_Sheet_CenterLinesAndOrMarksThatBelongToDViews(oSheet, 1, oObjCollection)
            If GuiFactory.f_OBJColl_IsNothingOrEmpty(oSheetCenter_LinesOrCenterMarksOnly) Then
                Return 0
            Else
                Return oSheetCenter_LinesOrCenterMarksOnly.Count
            End If
        Catch
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' For one view, each automatic straight centerline that lies along two or more coaxial face
    ''' groups is replaced by one centerline per group. The original is deleted only after every
    ''' replacement has been created. Views outside the eligibility set, views with no groups, views
    ''' without centerlines and views with more than 60 of them are left untouched.
    ''' </summary>
    Private Sub TrimViewCenterlines(oSheet As Inventor.Sheet, oDrawingView As Inventor.DrawingView, ByVal oFaces_grouped_by_same_axis As Dictionary(Of Object, List(Of Object)))


        Try


            If _eligibleViewNames Is Nothing OrElse _eligibleViewNames.Contains(oDrawingView.Name) = False Then
                LogMessage("f_CenterLinesAndMarks", String.Format("1 - SKIP DV={0} (earlier than another V_Base)", oDrawingView.Name))
                Exit Sub
            End If

            If GuiFactory.f_List_CheckListIsNothingOrEmpty(oFaces_grouped_by_same_axis) Then
                LogMessage("f_CenterLinesAndMarks", String.Format("1 - SKIP DV={0} (no grouped Fillet Edges)", oDrawingView.Name))
                Exit Sub
            End If

            ' Get all CenterMarks/CenterLines belonging to this specific DRAWING view.
            Dim oSheetCenter_LinesOrCenterMarksOnly As Inventor.ObjectCollection
            Dim oObjCollection As Inventor.ObjectCollection
            oObjCollection = GuiFactory.f_OBJColl_Create_New_OBJColl_AndAddItem(oDrawingView)
            oSheetCenter_LinesOrCenterMarksOnly = GuiFactory.f_Sheet_CenterLinesAndOrMarksThatBelongToDViews(oSheet, 1, oObjCollection)
            If GuiFactory.f_OBJColl_IsNothingOrEmpty(oSheetCenter_LinesOrCenterMarksOnly) Then
                LogMessage("f_CenterLinesAndMarks", "1 - No Marks or Lines found - no further analysis")
                Exit Sub
            End If
            ' A view with more than 60 centerlines and marks is skipped to limit the pairwise span
            ' matching that follows.
            If oSheetCenter_LinesOrCenterMarksOnly.Count > 60 Then
                LogMessage("f_Sheet_CL_CM_AddCL_CM_PartsWith_FilletFaces_v2", String.Format("*** WARNING ** DV={0} General Line cnt={1} exceeds GeneralLinesMax={2} - no further analysis", oDrawingView.Name, oSheetCenter_LinesOrCenterMarksOnly.Count, 60))
                Exit Sub
            End If


            'get all lines from all faces with same axis
            Dim oFaceGroupLines As New List(Of f_v2_IslandSpan)
            Dim i_skipped As Integer = 0

            ' Each group key must be a LineSegment axis; its two model endpoints are mapped into
            ' sheet space to form a 2D span for this view.
            For Each oKeyvalue In oFaces_grouped_by_same_axis
                Try
                    Dim oAxis = TryCast(GuiFactory.f_List_Dictionary_KeyValuePair_Key(oKeyvalue), Inventor.LineSegment)
                    If oAxis Is Nothing Then Continue For
                    Dim oS3d = GuiFactory.f_Sheet_View_ModelToSheetSpace(oDrawingView, oAxis.StartPoint)
                    Dim oE3d = GuiFactory.f_Sheet_View_ModelToSheetSpace(oDrawingView, oAxis.EndPoint)
                    If oS3d Is Nothing OrElse oE3d Is Nothing Then Continue For
                    ' Skip zero-length transformed lines
                    If oS3d.DistanceTo(oE3d) < 0.005 Then i_skipped += 1 : Continue For
                    Dim oS2d = oS3d
                    Dim oE2d = oE3d
                    Dim oAxisLine2d = Me.CreateLineFromPoints(oS2d, oE2d)
                    If oAxisLine2d Is Nothing Then Continue For
                    ' The span keeps the model axis, its projected end points, the 2D line through
                    ' them and the group's faces, which BuildSpanIntent later resolves into view
                    ' curves.
                    Dim o As New f_v2_IslandSpan
                    o.axis3D = oAxis
                    o.StartPoint2d = oS2d
                    o.EndPoint2d = oE2d
                    o.axis2d = oAxisLine2d
                    o.group = GuiFactory.f_List_Dictionary_KeyValuePair_Value(oKeyvalue)
                    oFaceGroupLines.Add(o)
                Catch ex As Exception
                    LogMessage("f_Sheet_CL_CM_AddCL_CM_PartsWith_FilletFaces_v2", "ERROR : " & ex.Message)
                End Try
            Next


            LogMessage("f_CenterLinesAndMarks", String.Format("1 - DV={0} IslandSpans={1} skipped(zero-length)={2} input groups={3}", oDrawingView.Name, oFaceGroupLines.Count, i_skipped, oFaces_grouped_by_same_axis.Count))

            ' At least two spans are needed, because a centerline is split only when it covers two
            ' or more groups.
            If oFaceGroupLines.Count < 2 Then
                LogMessage("f_CenterLinesAndMarks", "2 - No Fillet EDGES found - no further analysis")
                Exit Sub
            End If
            LogMessage("f_CenterLinesAndMarks", String.Format("2 - Found Center Marks/Lines={0}", oSheetCenter_LinesOrCenterMarksOnly.Count))

            Dim oCenterLinesToDelete As New List(Of Inventor.Centerline)
            Dim i_line_idx As Integer = 0
            ' The loop only collects centerlines to delete. Deleting inside the loop would change
            ' the sheet's centerlines while they are being matched.
            For Each oSheetCenter_LineOrCenterMark As Object In oSheetCenter_LinesOrCenterMarksOnly

                i_line_idx += 1
                Dim x_oSheetCenterLine As Inventor.Centerline = TryCast(oSheetCenter_LineOrCenterMark, Inventor.Centerline)
                If x_oSheetCenterLine Is Nothing Then Continue For

                ' Only straight centerlines are matched, since the span test uses a line direction
                ' and projections onto it.
                If x_oSheetCenterLine.GeometryType <> Inventor.CurveTypeEnum.kLineSegmentCurve Then
                    LogMessage("f_CenterLinesAndMarks", String.Format("3 - [CL={0}] Skip Geometry Type: {1}", i_line_idx, x_oSheetCenterLine.GeometryType))
                    Continue For
                End If

                Dim oFaceIslands As List(Of f_v2_IslandSpan)
                oFaceIslands = FindOverlappingSpans(x_oSheetCenterLine, oFaceGroupLines)

                ' Fewer than two overlapping spans means the centerline already belongs to one
                ' group or to none, so it is kept as is.
                If oFaceIslands.Count < 2 Then
                    LogMessage("f_CenterLinesAndMarks", String.Format("4 - [CL={0}] Found SpansInFaces={1}; REQ=2: NO ACTION", i_line_idx, oFaceIslands.Count))
                Else

                    LogMessage("f_CenterLinesAndMarks", String.Format("3 - [CL={0}] Found SpansInFaces={1}: IMPLEMENT CL/CMs", i_line_idx, oFaceIslands.Count))
                    Dim oLinesAndMarksIntentTuples_LST As New List(Of Tuple(Of List(Of Object), String, List(Of Object)))
                    Dim bValidationFailed As Boolean = False
                    ' Validate all faces before adding any entities
                    For Each face_State In oFaceIslands
                        Dim oIntentTuple = Me.BuildSpanIntent(oSheet, oDrawingView, face_State)
                        If oIntentTuple Is Nothing Then
                            LogMessage("f_Sheet_CL_CM_AddCL_CM_PartsWith_FilletFaces_v2", String.Format("5 - [CL={0}] Face[{1},{2}] no LF found: ABORT BEFORE any geom entities added", i_line_idx, face_State.StartPoint2d.X, face_State.StartPoint2d.Y))
                            bValidationFailed = True
                            Exit For
                        End If
                        oLinesAndMarksIntentTuples_LST.Add(oIntentTuple)
                    Next

                    ' The count check also rejects a partial list if the loop ended early without
                    ' the flag being set.
                    If bValidationFailed = False AndAlso oLinesAndMarksIntentTuples_LST.Count = oFaceIslands.Count Then

                        ' All faces validated: add entities for every face
                        Dim bAllCreated As Boolean = True
                        For Each param_Tuple As Tuple(Of List(Of Object), String, List(Of Object)) In oLinesAndMarksIntentTuples_LST
                            ' The span's two end points are passed as the third argument next to
                            ' the spec itself, matching what CreateCenterlineFromSpec receives
                            ' from CreateCenterlineForSpan.
                            If CreateCenterlineFromSpec(oSheet, param_Tuple, param_Tuple.Item3) Is Nothing Then bAllCreated = False
                        Next
                        LogMessage("f_CenterLinesAndMarks", String.Format("5 - [CL={0}] ADD CL between {1} Sheet Points", i_line_idx, oFaceIslands.Count))
                        ' The original is deleted only when every replacement was created. If one
                        ' creation fails, the ones that did succeed stay on the sheet alongside
                        ' the original.
                        If bAllCreated Then oCenterLinesToDelete.Add(x_oSheetCenterLine)

                    Else
                        LogMessage("f_CenterLinesAndMarks", String.Format("5 - [CL={0}] VALIDATION FAILURE: Found LF/Total-Faces={1}/{2}: NO GEOMETRY ADDED", i_line_idx, oLinesAndMarksIntentTuples_LST.Count, oFaceIslands.Count))

                    End If
                End If
            Next

            ' Delete x_oSheetCenterLines only after loop
            For Each oLine As Inventor.Centerline In oCenterLinesToDelete
                Try
                    ' Each deletion is tried on its own, so one failure does not stop the others;
                    ' only successful deletions are added to the class counter.
                    oLine.Delete()
                    _deletedCenterlineCount += 1
                Catch ex As Exception
                    LogMessage("f_Sheet_CL_CM_AddCL_CM_PartsWith_FilletFaces_v2", "ERROR while deleting Centerline: " & ex.Message)
                End Try
            Next

            ' The reported number is the count queued for deletion and includes any deletion that
            ' failed above.
            LogMessage("f_CenterLinesAndMarks", String.Format("6 - REPORT--->  DV={0} CLs removed={1}", oDrawingView.Name, oCenterLinesToDelete.Count))

        Catch ex As Exception
            LogMessage("f_Sheet_CL_CM_AddCL_CM_PartsWith_FilletFaces_v2", "ERROR: " & ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Returns the spans that lie on the centerline's own line and overlap it along that line. An
    ''' empty list is returned when the centerline's ends cannot be read, are Nothing, or are closer
    ''' than 0.005, or when no 2D line can be built from them.
    ''' </summary>
    Private Function FindOverlappingSpans(ByVal oCenterline As Inventor.Centerline, ByVal oFaceGroupLinesSpan_lst As List(Of f_v2_IslandSpan)) As List(Of f_v2_IslandSpan)
        Dim oFaceGroupLineSpan_islands_only_lst As New List(Of f_v2_IslandSpan)
        Dim oStart As Inventor.Point2d
        Dim oEnd As Inventor.Point2d
        Try
            oStart = oCenterline.StartPoint
            oEnd = oCenterline.EndPoint
        Catch
            Return oFaceGroupLineSpan_islands_only_lst
        End Try
        If oStart Is Nothing OrElse oEnd Is Nothing Then Return oFaceGroupLineSpan_islands_only_lst
        If oStart.DistanceTo(oEnd) < 0.005 Then Return oFaceGroupLineSpan_islands_only_lst
        Dim oAxisLine2d As Inventor.Line2d = Me.CreateLineFromPoints(oStart, oEnd)
        If oAxisLine2d Is Nothing Then Return oFaceGroupLineSpan_islands_only_lst
        ' The projections use the line's direction as a vector and its root point as origin. Both
        ' the centerline and each span are measured from the same root, so their ranges can be
        ' compared directly.
        Dim oAxisVector As Inventor.Vector2d = oAxisLine2d.Direction.AsVector()
        Dim oCenterRoot As Inventor.Point2d = oAxisLine2d.RootPoint
        Dim oCenterStartProj As Double = ProjectionOnAxis(oStart, oCenterRoot, oAxisVector)
        Dim oCenterEndProj As Double = ProjectionOnAxis(oEnd, oCenterRoot, oAxisVector)
        For Each oFaceLine As f_v2_IslandSpan In oFaceGroupLinesSpan_lst
            Try
                ' A span must be parallel within 0.001 and its start point within 0.005 of the
                ' centerline's infinite line. Since the lines are parallel, checking one end is
                ' enough to show the span is collinear.
                If oAxisVector.IsParallelTo(oFaceLine.axis2d.Direction.AsVector(), 0.001) Then
                    If Not oAxisLine2d.DistanceTo(oFaceLine.StartPoint2d) > 0.005 Then
                        Dim oStartProj = ProjectionOnAxis(oFaceLine.StartPoint2d, oCenterRoot, oAxisVector)
                        Dim oEndProj = ProjectionOnAxis(oFaceLine.EndPoint2d, oCenterRoot, oAxisVector)
                        ' Both ranges are sorted with Min and Max first, because either end of a
                        ' centerline or span can come first along the axis.
                        If RangesOverlap(Math.Min(oCenterStartProj, oCenterEndProj), Math.Max(oCenterStartProj, oCenterEndProj), Math.Min(oStartProj, oEndProj), Math.Max(oStartProj, oEndProj)) Then
                            oFaceGroupLineSpan_islands_only_lst.Add(oFaceLine)
                        End If

                    End If
                End If
            Catch : End Try
        Next
        Return oFaceGroupLineSpan_islands_only_lst
    End Function
    ''' <summary>
    ''' Builds the spec for one span as a tuple of two geometry intents, the label of the policy
    ''' that produced them, and the span's two end points after ExtendByOvershoot. Returns Nothing
    ''' when the group's faces give no curves in the view or when neither policy finds two intents,
    ''' which makes TrimViewCenterlines abandon that centerline.
    ''' </summary>
    Private Function BuildSpanIntent(oSheet As Inventor.Sheet, oDrawingView As Inventor.DrawingView, oFaceIsland As f_v2_IslandSpan) As Tuple(Of List(Of Object), String, List(Of Object))
        Try

            Dim oLineMarkIntents_lst As List(Of Object)
            Dim oGeomIntents_lst As List(Of List(Of Object)) = Me.GroupCurvesByFace(oDrawingView, oFaceIsland.group)
            If GuiFactory.f_List_CheckListIsNothingOrEmpty(oGeomIntents_lst) Then
                LogMessage("f_CenterLinesAndMarks", "5.1 ERROR Forced Abort")
                Return Nothing
            End If
            Dim oFlattenGeomIntents_LST As List(Of Object) = GuiFactory.f_List_SelectMany(Of Object)(oGeomIntents_lst)
            If GuiFactory.f_List_CheckListIsNothingOrEmpty(oFlattenGeomIntents_LST) Then
                LogMessage("f_CenterLinesAndMarks", "5.2 ERROR Forced Abort")
                Return Nothing
            End If

            Call GuiFactory.f_Application_TransientGeometry()

            ' New points are built from the span's coordinates rather than passing the span's own
            ' point objects to ExtendByOvershoot.
            Dim s2d As Inventor.Point2d = GuiFactory.f_Points_CreatePoint2D(oFaceIsland.StartPoint2d.X, oFaceIsland.StartPoint2d.Y)
            Dim e2d As Inventor.Point2d = GuiFactory.f_Points_CreatePoint2D(oFaceIsland.EndPoint2d.X, oFaceIsland.EndPoint2d.Y)

            Me.ExtendByOvershoot(s2d, e2d)

            'policy
            Dim oS2d_E2d_LST As New List(Of Object) From {s2d, e2d}


            oLineMarkIntents_lst = Nothing
            'FIRST Policy
            Dim PolicySelect As String = Labels(0)

            'checking for both points intersect a single edge of the same active soruce document
            Dim oStartObject As Inventor.ObjectCollection = GuiFactory.f_Sheet_FindUsingPoint(oSheet, s2d, 0.001)
            Dim oEndObject As Inventor.ObjectCollection = GuiFactory.f_Sheet_FindUsingPoint(oSheet, e2d, 0.001)

            If Not GuiFactory.f_OBJColl_IsNothingOrEmpty(oStartObject) AndAlso Not GuiFactory.f_OBJColl_IsNothingOrEmpty(oEndObject) Then
                Dim oListStartObject As List(Of Object) = GuiFactory.f_List_Intersect(GuiFactory.f_OBJColl_ConvertToList(Of Object)(oStartObject), oFlattenGeomIntents_LST)
                Dim oListEndObject As List(Of Object) = GuiFactory.f_List_Intersect(GuiFactory.f_OBJColl_ConvertToList(Of Object)(oEndObject), oFlattenGeomIntents_LST)
                'check list is nothing or empty.
                If Not GuiFactory.f_List_CheckListIsNothingOrEmpty(oListStartObject) AndAlso Not GuiFactory.f_List_CheckListIsNothingOrEmpty(oListEndObject) Then
                    Dim oDrawCrvstart As Inventor.DrawingCurve = CType(GuiFactory.f_List_FirstOrDefault(oListStartObject), Inventor.DrawingCurve)
                    Dim oDrawCrvEnd As Inventor.DrawingCurve = CType(GuiFactory.f_List_FirstOrDefault(oListEndObject), Inventor.DrawingCurve)
                    Dim oGeomIntent_StartPt = GuiFactory.f_Sheet_GeometryIntent_CreateGeometryIntent(oSheet, oDrawCrvstart, s2d)
                    Dim oGeomIntent_EndPt = GuiFactory.f_Sheet_GeometryIntent_CreateGeometryIntent(oSheet, oDrawCrvEnd, e2d)
                    If Not oGeomIntent_StartPt Is Nothing AndAlso Not oGeomIntent_EndPt Is Nothing Then
                        oLineMarkIntents_lst = New List(Of Object) From {oGeomIntent_StartPt, oGeomIntent_EndPt}
                    End If
                End If
            End If

            ' Second policy, used only if the first gave nothing: the first two visible curves
            ' from the first face group are used as whole curves, with no point given for the
            ' intent. Fewer than two visible curves leaves the list empty.
            If GuiFactory.f_List_CheckListIsNothingOrEmpty(oLineMarkIntents_lst) Then

                'Second check policy (if first fails)
                Dim oFirstGroup As List(Of Object) = GuiFactory.f_List_FirstOrDefault(oGeomIntents_lst)
                Dim oGroupCurves As List(Of Object) = CollectMatchingCurves(oFirstGroup, Nothing)
                RemoveHiddenEdges(oGroupCurves)

                If Not GuiFactory.f_List_CheckListIsNothingOrEmpty(oGroupCurves) AndAlso oGroupCurves.Count >= 2 Then
                    Dim oGeomIntent_FirstCrv = GuiFactory.f_Sheet_GeometryIntent_CreateGeometryIntent(oSheet, oGroupCurves(0), Nothing)
                    Dim oGeomIntent_SecondCrv = GuiFactory.f_Sheet_GeometryIntent_CreateGeometryIntent(oSheet, oGroupCurves(1), Nothing)
                    If Not oGeomIntent_FirstCrv Is Nothing AndAlso Not oGeomIntent_SecondCrv Is Nothing Then
                        oLineMarkIntents_lst = New List(Of Object) From {oGeomIntent_FirstCrv, oGeomIntent_SecondCrv}
                        ' The label changes only when the second policy succeeds, so the tuple
                        ' shows which rule produced the intents.
                        PolicySelect = Labels(1)
                    End If
                End If
            End If

            If GuiFactory.f_List_CheckListIsNothingOrEmpty(oLineMarkIntents_lst) Then
                LogMessage("f_CenterLinesAndMarks", "5.3 ERROR Forced Abort")
                Return Nothing
            End If

            Return Tuple.Create(oLineMarkIntents_lst, PolicySelect, oS2d_E2d_LST)


        Catch ex As Exception
            LogMessage("f_Sheet_CL_CM_AddCL_CM_PartsWith_FilletFaces_v2", "ERROR : " & ex.Message)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Builds one span's spec and creates its centerline in one call. Returns Nothing and logs the
    ''' policy label when creation fails, or returns Nothing without a log when no spec could be
    ''' built.
    ''' </summary>
    Private Function CreateCenterlineForSpan(oSheet As Inventor.Sheet, oDrawingView As Inventor.DrawingView, oFaceIsland As f_v2_IslandSpan) As Inventor.Centerline
        Dim oLineMarkIntents_and_Points = BuildSpanIntent(oSheet, oDrawingView, oFaceIsland)
        If oLineMarkIntents_and_Points Is Nothing Then Return Nothing
        Dim oCLine = Me.CreateCenterlineFromSpec(oSheet, oLineMarkIntents_and_Points, oLineMarkIntents_and_Points.Item3)
        If oCLine Is Nothing Then LogMessage("f_CenterLinesAndMarks", "f_Sheet_CL_CM_AddCL_CM_PartsWith_FilletFaces_DrawingView:" & oLineMarkIntents_and_Points.Item2 & "----> NO CL/CM ADDED")
        Return oCLine
    End Function


#End Region


End Class
