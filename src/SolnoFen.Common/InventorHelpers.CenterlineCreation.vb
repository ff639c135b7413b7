' Builds centerlines and center marks on an Inventor drawing sheet from specs that carry curves, a
' label and optional trim points, and provides geometry tests for choosing curves.
' ProcessCenterlineSpecs hands each spec to CreateCenterlineForSpec. That method either reuses a
' centerline already on the view that lies along the same line and overlaps the points' range, or
' calls CreateCenterlineFromSpec. CreateCenterlineFromSpec picks a build method from the label and
' then trims the result through TrimCenterline. AddCenterMarks sorts curves, drops those sharing a
' center and adds one mark per remaining curve. The counters _centerlinesCreatedCount,
' _marksAddedCount and _attemptIndex are shared by these calls and are only ever increased here.
Imports System.Runtime.InteropServices

Partial Friend Class InventorHelpers


    ''' <summary>
    ''' Moves both ends of the centerline to the given points, using PairEndpoints to decide which
    ''' new point belongs to the start and which to the end. Returns False if pairing gives Nothing
    ''' or any call throws.
    ''' </summary>
    Private Function TrimCenterline(ByVal oCenterline As Inventor.Centerline, ByVal oFirstPoint As Inventor.Point2d, ByVal oSecondPoint As Inventor.Point2d) As Boolean

        Try
            ' Entries are read below by position 0 and 1, so the first entry's value becomes the
            ' new start and the second entry's value the new end; fewer than two entries make
            ' ElementAt throw, and False is returned.
            Dim olPairs As Dictionary(Of Inventor.Point2d, Inventor.Point2d) = Me.PairEndpoints(oCenterline.StartPoint, oCenterline.EndPoint, oFirstPoint, oSecondPoint)
            If olPairs Is Nothing Then
                Return False
            End If

            Dim oNewStart As Inventor.Point2d = QuaneRia.GuiFactory.f_List_Dictionary_KeyValuePair_Value(Of Inventor.Point2d, Inventor.Point2d)(QuaneRia.GuiFactory.f_List_Dictionary_KeyValuePair_ElementAt(Of Inventor.Point2d, Inventor.Point2d)(olPairs, 0))
            Dim oNewEnd As Inventor.Point2d = QuaneRia.GuiFactory.f_List_Dictionary_KeyValuePair_Value(Of Inventor.Point2d, Inventor.Point2d)(QuaneRia.GuiFactory.f_List_Dictionary_KeyValuePair_ElementAt(Of Inventor.Point2d, Inventor.Point2d)(olPairs, 1))

            ' The start is set before the end, so if setting the end throws, the start stays moved
            ' and False is still returned.
            oCenterline.StartPoint = oNewStart
            oCenterline.EndPoint = oNewEnd

            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Builds one centerline from a spec whose first item holds the curves and whose second item is
    ''' the label that picks the build method; the spec's third item is not read here, and trimming
    ''' uses olPoints instead. Returns Nothing for an empty curve list, an unmatched label or a
    ''' failed build.
    ''' </summary>
    Private Function CreateCenterlineFromSpec(ByVal oSheet As Inventor.Sheet, ByVal olCurveandTypeTuple As Tuple(Of List(Of Object), String, List(Of Object)), ByVal olPoints As List(Of Object)) As Inventor.Centerline

        Dim olist As List(Of Object) = olCurveandTypeTuple.Item1
        Dim sType As String = olCurveandTypeTuple.Item2
        'at least one curve
        If (QuaneRia.GuiFactory.f_List_CheckListIsNothingOrEmpty(olist) = True) Then
            Return Nothing
        End If

        Dim oCenterline As Inventor.Centerline = Nothing

        Try

            ' A label that matches no case leaves oCenterline as Nothing, and the Nothing check
            ' below handles it.
            Select Case sType

                ' The first and fifth labels both build the centerline straight from every curve
                ' in the list.
                Case Is = Labels(0), Labels(4)

                    ' create the inventor objects collection
                    Dim oColl As Inventor.ObjectCollection = QuaneRia.GuiFactory.f_OBJColl_CopyValuesFromOBJEnumsToObJColl(olist)

                    oCenterline = QuaneRia.GuiFactory.f_Sheet_Centerlines_Add(oSheet, oColl, Nothing, Nothing, False)

                Case Is = Labels(1)

                    ' A bisector needs the first two curves; a one-item list throws on olist(1),
                    ' lands in the catch and leaves oCenterline as Nothing.
                    oCenterline = QuaneRia.GuiFactory.f_Sheet_Centerlines_AddBisector(oSheet, olist(0), olist(1), Nothing, Nothing)

                ' For the sixth label the list is read as two lines given by four items; see
                ' CreateCenterlineFromPoints.
                Case Is = Labels(5)

                    'TWO PARALLEL LINES
                    oCenterline = CreateCenterlineFromPoints(oSheet, olist)

            End Select

        Catch ex As Exception

            Me.LogMessage(StringLookup.GetString(-703987261), String.Format(StringLookup.GetString(-703958516), sType, olist.Count, ex.Message))

        End Try

        ' This check also runs after a caught exception, so a thrown build reaches it too.
        If oCenterline Is Nothing Then
            Me.LogMessage(StringLookup.GetString(-703986796), String.Format(StringLookup.GetString(-703958297), sType, olist.Count))
        End If

        If Not oCenterline Is Nothing AndAlso Not olPoints Is Nothing AndAlso olPoints.Count >= 2 Then

            ' An entry that is not a Point2d becomes Nothing through TryCast, and then no trim is
            ' done.
            Dim oFirstPoint As Inventor.Point2d = TryCast(olPoints(0), Inventor.Point2d)
            Dim oSecondPoint As Inventor.Point2d = TryCast(olPoints(1), Inventor.Point2d)
            If oFirstPoint IsNot Nothing AndAlso oSecondPoint IsNot Nothing Then
                ' Trimming is best effort: its Boolean result is ignored, so an untrimmed
                ' centerline is still returned and counted.
                TrimCenterline(oCenterline, oFirstPoint, oSecondPoint)
            End If

        End If

        ' Counts every centerline returned, whether or not trimming worked.
        If oCenterline Is Nothing = False Then
            _centerlinesCreatedCount += 1
        End If

        Return oCenterline

    End Function

    ''' <summary>
    ''' Needs at least four items, taken as two lines. Only items 0 and 2 are used:
    ''' CreateCenterlineBetween builds the centerline from their center point intents. Items 1 and 3
    ''' are never read.
    ''' </summary>
    Private Function CreateCenterlineFromPoints(ByVal oSheet As Inventor.Sheet, olGeometryIntents As List(Of Object)) As Inventor.Centerline

        ' should contain at least 4 elements = two lines
        If QuaneRia.GuiFactory.f_List_CheckListIsNothingOrEmpty(olGeometryIntents) = True OrElse olGeometryIntents.Count < 4 Then
            Return Nothing
        End If

        Dim oCenterLineConnectedLines As Inventor.Centerline = CreateCenterlineBetween(oSheet, olGeometryIntents(0), olGeometryIntents(2), Inventor.PointIntentEnum.kCenterPointIntent, StringLookup.GetString(-703958357))

        ' A Nothing result is returned as is, and the caller's own Nothing check deals with it.
        If oCenterLineConnectedLines Is Nothing Then
            Me.LogMessage(StringLookup.GetString(-703986796), StringLookup.GetString(-703958180))
        End If

        Return oCenterLineConnectedLines

    End Function

    ''' <summary>
    ''' Turns two objects into geometry intents at the given point intent and adds a centerline
    ''' through the pair; sText only goes into messages. Returns Nothing if either intent can't be
    ''' made, if the add returns Nothing, or if any call throws.
    ''' </summary>
    Private Function CreateCenterlineBetween(ByVal oSheet As Inventor.Sheet, oIntent1 As Object, oIntent2 As Object, o_PointIntent As Inventor.PointIntentEnum, sText As String) As Inventor.Centerline

        Try
            ' Set geometry intent of start and end points
            Dim oGeometryIntent1 As Inventor.GeometryIntent = QuaneRia.GuiFactory.f_Sheet_GeometryIntent_CreateGeometryIntent(oSheet, oIntent1, o_PointIntent)
            Dim oGeometryIntent2 As Inventor.GeometryIntent = QuaneRia.GuiFactory.f_Sheet_GeometryIntent_CreateGeometryIntent(oSheet, oIntent2, o_PointIntent)

            ' Both intents must exist before the collection is built; one alone can't define the
            ' centerline.
            If (oGeometryIntent1 Is Nothing = True) OrElse (oGeometryIntent2 Is Nothing = True) Then

                Me.LogMessage(StringLookup.GetString(-703986796), String.Format(StringLookup.GetString(-703958046), sText))

                Return Nothing

            End If

            Dim oCenterLine As Inventor.Centerline = Nothing

            ' Get underlying Inventor object by using intent 
            ' and create the inventor objects collection
            Dim oColl As Inventor.ObjectCollection = QuaneRia.GuiFactory.f_OBJColl_CopyValuesFromOBJEnumsToObJColl(New List(Of Object) From {oGeometryIntent1, oGeometryIntent2})

            oCenterLine = QuaneRia.GuiFactory.f_Sheet_Centerlines_Add(oSheet, oColl, Nothing, Nothing, False)

            Me.LogMessage(StringLookup.GetString(-703986796), String.Format(StringLookup.GetString(-703958093), sText, If(oCenterLine Is Nothing = True, StringLookup.GetString(-703959023), StringLookup.GetString(-703959014))))

            Return oCenterLine
        Catch ex As Exception

            Me.LogMessage(StringLookup.GetString(-703987261), String.Format(StringLookup.GetString(-703959037), sText, ex.Message))

        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Adds one center mark per distinct center among the curves. Curves are sorted by radius, then
    ''' by two values read off each curve's center, all largest first, so of two curves sharing a
    ''' center the larger one is kept. The list passed in is cleared and refilled with the kept
    ''' curves, so the caller's list changes.
    ''' </summary>
    Private Function AddCenterMarks(ByVal oSheet As Inventor.Sheet, ByVal olCurves As List(Of Object)) As Boolean

        If QuaneRia.GuiFactory.f_List_CheckListIsNothingOrEmpty(olCurves) = True Then
            Return False
        End If

        Try
            Dim olSorted As List(Of Object) = olCurves.OrderByDescending(Function(oItem) QuaneRia.GuiFactory.f_DrawingCurve_Radius(CType(oItem, Inventor.DrawingCurve))) _
                .ThenByDescending(Function(oItem) CallByName(CallByName(oItem, StringLookup.GetString(-703979310), CallType.Get), StringLookup.GetString(-703979499), CallType.Get)) _
                .ThenByDescending(Function(oItem) CallByName(CallByName(oItem, StringLookup.GetString(-703979310), CallType.Get), StringLookup.GetString(-703979507), CallType.Get)) _
                .ToList()

            ' Clearing happens only after sorting, so the sorted copy still holds every curve;
            ' from here on olCurves is rebuilt without duplicate centers.
            olCurves.Clear()
            Dim olCenters As New List(Of Inventor.Point2d)

            For Each oCurve As Object In olSorted
                Dim oCenter As Inventor.Point2d = CType(CallByName(oCurve, StringLookup.GetString(-703979310), CallType.Get), Inventor.Point2d)
                Dim bDuplicate As Boolean = False
                For Each oKnownCenter As Inventor.Point2d In olCenters
                    ' Centers are compared by f_Points_2PointsAreTheSame with 6 as its last
                    ' argument, and the first curve in sorted order wins. Example: curves of
                    ' radius 5 and 3 at one center keep only the radius-5 curve.
                    If QuaneRia.GuiFactory.f_Points_2PointsAreTheSame(oCenter, oKnownCenter, 6) Then
                        bDuplicate = True
                        Exit For
                    End If
                Next
                If Not bDuplicate Then
                    olCenters.Add(oCenter)
                    olCurves.Add(oCurve)
                End If
            Next

            Dim oCurveColl As Inventor.ObjectCollection = QuaneRia.GuiFactory.f_OBJColl_CopyValuesFromOBJEnumsToObJColl(olCurves)
            ' The kept curves are passed to this sheet call with True; if the collection is
            ' Nothing or empty afterwards, the method returns True without adding marks.
            QuaneRia.GuiFactory.f_Sheet_CenterMarks_ThatAreUsedByEntitiesOrPoints(oSheet, oCurveColl, True)
            If QuaneRia.GuiFactory.f_OBJColl_IsNothingOrEmpty(oCurveColl) Then
                Return True
            End If

            For Each loCurve As Object In oCurveColl
                ' Set geometry intent of center 
                Dim oCentermark_GeometryIntent As Inventor.GeometryIntent = QuaneRia.GuiFactory.f_Sheet_GeometryIntent_CreateGeometryIntent(oSheet, loCurve, Inventor.PointIntentEnum.kCenterPointIntent)

                ' A curve whose center intent can't be made is skipped, and the remaining curves
                ' are still processed.
                If (oCentermark_GeometryIntent Is Nothing = False) Then
                    Dim oCenterMark As Inventor.CenterMark = QuaneRia.GuiFactory.f_Sheet_CenterMarks_Add(oSheet, oCentermark_GeometryIntent, True, True, Nothing, Nothing)
                    If (oCenterMark Is Nothing = False) Then
                        ' Only marks that the add call actually returns are counted.
                        _marksAddedCount += 1
                    End If
                End If
            Next
        Catch ex As Exception
            ' An exception stops the loop part way; marks already added stay on the sheet and in
            ' _marksAddedCount, yet False is returned.
            Return False
        End Try

        ' False is returned for Nothing or empty input, or when an exception stopped the work part
        ' way.
        Return True

    End Function

    ''' <summary>
    ''' Returns True for Nothing or empty input and False at the first curve that is not hidden. A
    ''' curve whose check throws, for example because CType to DrawingCurve fails, is skipped, so a
    ''' list where every check throws still yields True.
    ''' </summary>
    Private Function AreAllHiddenLines(ByVal oCenterLines As List(Of Object)) As Boolean

        If QuaneRia.GuiFactory.f_List_CheckListIsNothingOrEmpty(oCenterLines) = True Then
            Return True
        End If

        For Each oCurve As Object In oCenterLines
            Try
                If Not QuaneRia.GuiFactory.f_DrawCurves_IsHiddenLine(CType(oCurve, Inventor.DrawingCurve)) Then
                    Return False
                End If
            Catch ex As Exception
            End Try
        Next

        Return True

    End Function

    ''' <summary>
    ''' True for a segment whose ends meet and whose bounding box sides are within a factor of 1.5
    ''' of each other. Example: a 2 by 1.5 box gives 2 / 1.5 ≈ 1.33 and passes, while a 3 by 1.5 box
    ''' gives 2 and fails.
    ''' </summary>
    Private Function IsNearlySquareSegment(ByVal oCurve As Object) As Boolean

        Try
            Dim dWidth, dHeight As Double
            Dim oStart As Inventor.Point2d = CType(CallByName(oCurve, StringLookup.GetString(-703959003), CallType.Get), Inventor.Point2d)
            Dim oEnd As Inventor.Point2d = CType(CallByName(oCurve, StringLookup.GetString(-703958828), CallType.Get), Inventor.Point2d)

            If oStart Is Nothing OrElse oEnd Is Nothing Then
                Return False
            End If

            ' The two ends, read through looked-up property names, must lie within 0.01 of each
            ' other; an open segment is never counted as square.
            If oStart.DistanceTo(oEnd) > 0.01 Then
                Return False
            End If

            dWidth = 0
            dHeight = 0
            If Not Me.GetSegmentBoxSize(oCurve, dWidth, dHeight) Then
                Return False
            End If

            ' Guards the division below, so a box that is flat in either direction, at or under
            ' 0.0001, is never counted as square.
            If dWidth <= 0.0001 OrElse dHeight <= 0.0001 Then
                Return False
            End If

            Return If(dWidth >= dHeight, dWidth / dHeight, dHeight / dWidth) <= 1.5
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Reads a box through two looked-up properties of the segment's geometry and writes its X and
    ''' Y extents to the ByRef arguments. Both outputs are reset to zero first, so an early False
    ''' leaves them at 0.
    ''' </summary>
    Private Function GetSegmentBoxSize(ByVal oCurve As Object, ByRef dWidth As Double, ByRef dHeight As Double) As Boolean

        dWidth = 0
        dHeight = 0

        Try
            Dim oGeometry As Object = QuaneRia.GuiFactory.f_DrawCurves_Segment_Geometry(CType(oCurve, Inventor.DrawingCurve))
            If oGeometry Is Nothing Then
                Return False
            End If

            Dim oBox As Inventor.Box2d = TryCast(CallByName(CallByName(oGeometry, StringLookup.GetString(-703976069), CallType.Get), StringLookup.GetString(-703976085), CallType.Get), Inventor.Box2d)
            If oBox Is Nothing Then
                Return False
            End If

            dWidth = oBox.MaxPoint.X - oBox.MinPoint.X
            dHeight = oBox.MaxPoint.Y - oBox.MinPoint.Y

            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    Private Sub LogMessage(ByVal sMask As String, ByVal sText As String)
    End Sub

    ''' <summary>
    ''' Passes the elapsed milliseconds and sText to LogMessage, then restarts the stopwatch so that
    ''' consecutive calls time consecutive steps. A Nothing stopwatch is ignored, and exceptions are
    ''' swallowed.
    ''' </summary>
    Private Sub LogElapsed(ByVal sText As String, ByVal oStopwatch As Stopwatch)

        Try
            If oStopwatch Is Nothing Then
                Return
            End If

            Me.LogMessage(StringLookup.GetString(-703987514), String.Format(StringLookup.GetString(-703958843), sText, oStopwatch.ElapsedMilliseconds))
            oStopwatch.Restart()
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Runs CreateCenterlineForSpec for every spec and ignores its result; a spec that throws is
    ''' skipped so later specs still run. Returns True whether the specs succeed or fail.
    ''' </summary>
    Private Function ProcessCenterlineSpecs(ByVal oSheet As Inventor.Sheet, ByVal oDrawingView As Inventor.DrawingView, ByVal olSpecs As List(Of Tuple(Of List(Of Object), String, List(Of Object)))) As Boolean

        If QuaneRia.GuiFactory.f_List_CheckListIsNothingOrEmpty(olSpecs) Then
            Return True
        End If

        For Each oSpec As Tuple(Of List(Of Object), String, List(Of Object)) In olSpecs
            Try
                Me.CreateCenterlineForSpec(oSheet, oDrawingView, oSpec)
            Catch ex As Exception
            End Try
        Next

        Return True

    End Function

    ''' <summary>
    ''' Chooses between skipping, creating and reusing a centerline. With fewer than two points, the
    ''' spec is skipped or built untrimmed. With two Point2d points, the first existing centerline
    ''' on the view that lies along the same line and overlaps the points' range is returned; if
    ''' there is none, a new trimmed centerline is created.
    ''' </summary>
    Private Function CreateCenterlineForSpec(ByVal oSheet As Inventor.Sheet, ByVal oDrawingView As Inventor.DrawingView, ByVal oSpec As Tuple(Of List(Of Object), String, List(Of Object))) As Inventor.Centerline

        Dim olPoints As List(Of Object) = oSpec.Item3

        If QuaneRia.GuiFactory.f_List_CheckListIsNothingOrEmpty(olPoints) OrElse olPoints.Count < 2 Then

            ' A True result skips the spec. False, which also comes from empty input or an error,
            ' lets creation go ahead.
            If AreAllCenterlinesUnused(oSheet, oSpec.Item1) Then
                _attemptIndex += 1
                Me.LogMessage(StringLookup.GetString(-703986796), StringLookup.GetString(-703958797))
                Return Nothing
            Else
                ' Nothing is passed for the points, so the new centerline is not trimmed.
                Return Me.CreateCenterlineFromSpec(oSheet, oSpec, Nothing)
            End If

        End If

        Dim oFirstPoint As Inventor.Point2d = TryCast(olPoints(0), Inventor.Point2d)
        Dim oSecondPoint As Inventor.Point2d = TryCast(olPoints(1), Inventor.Point2d)
        If oFirstPoint Is Nothing OrElse oSecondPoint Is Nothing Then
            Return Nothing
        End If

        Dim oLine As Inventor.Line2d = Me.CreateLineFromPoints(oFirstPoint, oSecondPoint)
        ' When CreateLineFromPoints gives Nothing for the two points, the overlap search is
        ' skipped and a new trimmed centerline is created.
        If oLine Is Nothing Then
            Return Me.CreateCenterlineFromSpec(oSheet, oSpec, olPoints)
        End If

        Dim olExisting As List(Of Inventor.Centerline) = Me.FindOverlappingCenterlines(oSheet, oDrawingView, oLine, oFirstPoint, oSecondPoint)
        If QuaneRia.GuiFactory.f_List_CheckListIsNothingOrEmpty(olExisting) Then
            Return Me.CreateCenterlineFromSpec(oSheet, oSpec, olPoints)
        End If

        _attemptIndex += 1
        Me.LogMessage(StringLookup.GetString(-703986796), String.Format(StringLookup.GetString(-703958758), olExisting.Count))

        ' Reuse creates nothing and leaves _centerlinesCreatedCount unchanged; _attemptIndex is
        ' increased as in the skip case above.
        Return olExisting(0)

    End Function

    ''' <summary>
    ''' Copies the curves into an ObjectCollection, passes it to the sheet query with True, and
    ''' returns True only if the collection is then Nothing or empty. Empty input and exceptions
    ''' both give False.
    ''' </summary>
    Private Function AreAllCenterlinesUnused(ByVal oSheet As Inventor.Sheet, ByVal olCurves As List(Of Object)) As Boolean

        Try
            If QuaneRia.GuiFactory.f_List_CheckListIsNothingOrEmpty(olCurves) Then
                Return False
            End If

            Dim oColl As Inventor.ObjectCollection = QuaneRia.GuiFactory.f_OBJColl_CopyValuesFromOBJEnumsToObJColl(olCurves)
            If QuaneRia.GuiFactory.f_OBJColl_IsNothingOrEmpty(oColl) Then
                Return False
            End If

            QuaneRia.GuiFactory.f_Sheet_CenterLines_ThatAreUsedByEntitiesOrPoints(oSheet, oColl, True)

            Return QuaneRia.GuiFactory.f_OBJColl_IsNothingOrEmpty(oColl)
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' A failing sheet count falls back to 0, a Nothing collection counts as 0, and any other
    ''' exception is swallowed.
    ''' </summary>
    Private Sub LogCenterlineCount(ByVal oSheet As Inventor.Sheet, ByVal oDrawingView As Inventor.DrawingView, ByVal oCenterlines As Inventor.ObjectCollection)

        Try
            Dim iSheetCount As Integer = 0
            Try
                iSheetCount = oSheet.Centerlines.Count
            Catch exCount As Exception
            End Try

            Dim iViewCount As Integer = If(oCenterlines Is Nothing, 0, oCenterlines.Count)

            Me.LogMessage(StringLookup.GetString(-703986796), String.Format(StringLookup.GetString(-703958651), oDrawingView.Name, iSheetCount, iViewCount))
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Finds straight centerlines of the view that are parallel to oLine, lie on it, and overlap
    ''' the stretch between the two points. Each end is projected onto oLine's axis with
    ''' ProjectionOnAxis, and RangesOverlap compares the ordered ranges.
    ''' </summary>
    Private Function FindOverlappingCenterlines(ByVal oSheet As Inventor.Sheet, ByVal oDrawingView As Inventor.DrawingView, ByVal oLine As Inventor.Line2d, ByVal oFirstPoint As Inventor.Point2d, ByVal oSecondPoint As Inventor.Point2d) As List(Of Inventor.Centerline)

        Dim olFound As New List(Of Inventor.Centerline)

        Dim oViews As Inventor.ObjectCollection = QuaneRia.GuiFactory.f_OBJColl_Create_New_OBJColl_AndAddItem(oDrawingView)
        ' Only centerlines returned for this single view are checked.
        Dim oCenterlines As Inventor.ObjectCollection = QuaneRia.GuiFactory.f_Sheet_CenterLinesAndOrMarksThatBelongToDViews(oSheet, 1, oViews)

        Me.LogCenterlineCount(oSheet, oDrawingView, oCenterlines)

        If QuaneRia.GuiFactory.f_OBJColl_IsNothingOrEmpty(oCenterlines) Then
            Return olFound
        End If

        Dim oDirection As Inventor.Vector2d = oLine.Direction.AsVector()
        Dim oRoot As Inventor.Point2d = oLine.RootPoint

        Dim dFirst As Double = Me.ProjectionOnAxis(oFirstPoint, oRoot, oDirection)
        Dim dSecond As Double = Me.ProjectionOnAxis(oSecondPoint, oRoot, oDirection)
        ' Min and Max order the range, so points projecting to 4 and 1 give the same range, 1 to
        ' 4, as points projecting to 1 and 4.
        Dim dMin As Double = Math.Min(dFirst, dSecond)
        Dim dMax As Double = Math.Max(dFirst, dSecond)

        For Each oItem As Object In oCenterlines
            Dim oCenterline As Inventor.Centerline = TryCast(oItem, Inventor.Centerline)
            ' Only line-segment centerlines are compared; items of other geometry types or other
            ' classes are passed over.
            If oCenterline IsNot Nothing AndAlso oCenterline.GeometryType = Inventor.CurveTypeEnum.kLineSegmentCurve Then
                Try
                    Dim oOtherLine As Inventor.Line2d = Me.CreateLineFromPoints(oCenterline.StartPoint, oCenterline.EndPoint)
                    If oOtherLine Is Nothing Then
                        Continue For
                    End If

                    ' Parallelism is tested with tolerance 0.001, and the next test allows the
                    ' other start point to lie at most 0.005 from oLine; together they require the
                    ' two lines to coincide within those limits.
                    If Not oDirection.IsParallelTo(oOtherLine.Direction.AsVector(), 0.001) Then
                        Continue For
                    End If

                    If oLine.DistanceTo(oCenterline.StartPoint) > 0.005 Then
                        Continue For
                    End If

                    Dim dOtherStart As Double = Me.ProjectionOnAxis(oCenterline.StartPoint, oRoot, oDirection)
                    Dim dOtherEnd As Double = Me.ProjectionOnAxis(oCenterline.EndPoint, oRoot, oDirection)
                    Dim dOtherMin As Double = Math.Min(dOtherStart, dOtherEnd)
                    Dim dOtherMax As Double = Math.Max(dOtherStart, dOtherEnd)

                    If Me.RangesOverlap(dMin, dMax, dOtherMin, dOtherMax) Then
                        olFound.Add(oCenterline)
                    End If
                Catch ex As Exception
                End Try
            End If
        Next

        Return olFound

    End Function

    ''' <summary>
    ''' True when f_Face_CurveTypeEnum returns the circular arc or elliptical arc type; any other
    ''' type gives False.
    ''' </summary>
    Private Function HasCircularCurve(ByVal oObject As Object) As Boolean

        Dim eCurveType As Inventor.CurveTypeEnum = QuaneRia.GuiFactory.f_Face_CurveTypeEnum(oObject)
        Dim aArcTypes As Inventor.CurveTypeEnum() = {Inventor.CurveTypeEnum.kCircularArcCurve, Inventor.CurveTypeEnum.kEllipticalArcCurve}

        If aArcTypes.Contains(eCurveType) Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Keeps the items that have at least one face whose surface type is not in the list from
    ''' f_SurfaceTypeEnum_RoundedFaces, in input order. An item whose count, read through two
    ''' looked-up properties, is below 1 is dropped. An item that throws is dropped unless it was
    ''' already added. Returns Nothing, not an empty list, for Nothing or empty input.
    ''' </summary>
    Private Function FilterRoundedFaces(ByRef olItems As List(Of Object)) As List(Of Object)

        If QuaneRia.GuiFactory.f_List_CheckListIsNothingOrEmpty(olItems) Then
            Return Nothing
        End If

        Dim aRoundedTypes As Inventor.SurfaceTypeEnum() = QuaneRia.GuiFactory.f_SurfaceTypeEnum_RoundedFaces()
        Dim olResult As New List(Of Object)

        For Each oItem As Object In olItems
            Try
                If CallByName(CallByName(oItem, StringLookup.GetString(-703975449), CallType.Get), StringLookup.GetString(-703972002), CallType.Get) < 1 Then
                    Continue For
                End If

                For Each oFace As Object In CType(CallByName(oItem, StringLookup.GetString(-703975449), CallType.Get), IEnumerable)
                    ' The Contains check keeps each item only once, even when several of its faces
                    ' qualify.
                    If Not aRoundedTypes.Contains(CType(CallByName(oFace, StringLookup.GetString(-703979459), CallType.Get), Inventor.SurfaceTypeEnum)) AndAlso Not olResult.Contains(oItem) Then
                        olResult.Add(oItem)
                    End If
                Next
            Catch ex As Exception
                Err.Clear()
            End Try
        Next

        Return olResult

    End Function

End Class
