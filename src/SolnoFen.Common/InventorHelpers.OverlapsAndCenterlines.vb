' Detects overlaps among objects on an Inventor drawing sheet, places hole/thread note text, and
' wraps the sheet's centerline and centermark calls. CollectObstacleBoxes gathers text and
' title-block boxes, leader segments, discs and straight edges into one FixObstacles holder, and
' the geometric tests that follow it work on those same shapes. Note placement runs from
' PositionNoteText through FindBestTextOrigin and CountOverlappingNotes to RectanglesOverlap. The
' centerline and centermark helpers create, list, filter and delete these annotations, and they
' return Nothing or False when a call fails. The whole class part compiles only when the
' Inventor_App symbol is defined.
#If (Inventor_App) Then
Imports System.Runtime.InteropServices
Imports Inventor
Partial Friend Class InventorHelpers


#Region "Check Sheet objects for overlaps or hits"

    ''' <summary>
    ''' Fills one FixObstacles from the notes, dimensions, balloons, title block and view curves on
    ''' the sheet. Each category and each single item has its own Try, so an object that throws only
    ''' drops itself. The result can be partial, but the function always returns the holder and
    ''' never Nothing.
    ''' </summary>
    Private Function CollectObstacleBoxes(oTSheet As Inventor.Sheet) As FixObstacles
        Dim Obstacles As New FixObstacles
        'Notes:
        Try
            Dim oHTNote As HoleThreadNote
            For Each oHTNote In oTSheet.DrawingNotes.HoleThreadNotes
                Try
                    ' The text box is added without a Nothing check. If reading it throws, only
                    ' the box is lost, and the leader below is still tried.
                    Obstacles.Boxes.Add(oHTNote.Text.RangeBox)
                Catch
                End Try
                Try
                    ' The leader of a hole/thread note is stored as one straight segment, from its
                    ' DimensionLine point to its text origin.
                    Dim oPo1 As Inventor.Point2d = oHTNote.DimensionLine
                    Dim oPo2 As Inventor.Point2d = oHTNote.Text.Origin
                    If oPo1 IsNot Nothing AndAlso oPo2 IsNot Nothing Then
                        Obstacles.Leaders.Add(Tuple.Create(oPo1, oPo2))
                    End If
                Catch
                End Try
            Next
        Catch
        End Try

        Try
            Dim oGNote As GeneralNote
            For Each oGNote In oTSheet.DrawingNotes.GeneralNotes
                ' Only the box of a general note is recorded, because this loop reads no leader
                ' for it.
                If oGNote.RangeBox IsNot Nothing Then Obstacles.Boxes.Add(oGNote.RangeBox)
            Next
        Catch
        End Try

        Try
            Dim oLNote As LeaderNote
            For Each oLNote In oTSheet.DrawingNotes.LeaderNotes
                Try
                    If oLNote.RangeBox IsNot Nothing Then
                        Obstacles.Boxes.Add(oLNote.RangeBox)
                    End If
                Catch
                End Try
                Try
                    If oLNote.Leader IsNot Nothing Then
                        CollectLeaderSegments(oLNote.Leader, Obstacles.Leaders)
                    End If
                Catch
                End Try
            Next
        Catch
        End Try

        Try
            Dim oDDim As DrawingDimension
            For Each oDDim In oTSheet.DrawingDimensions
                Try
                    If oDDim.Text IsNot Nothing Then
                        ' Only the dimension text counts as an obstacle. Dimension and extension
                        ' lines are not collected.
                        Obstacles.Boxes.Add(oDDim.Text.RangeBox)
                    End If
                Catch
                End Try
            Next
        Catch
        End Try

        'Add Balloons
        Try
            For Each oBallon As Balloon In oTSheet.Balloons
                Try
                    ' RangeBox is read late-bound through CObj. A balloon whose late-bound call
                    ' fails is skipped by the inner Catch.
                    Obstacles.Boxes.Add(CObj(oBallon).RangeBox)
                Catch
                End Try
            Next
        Catch
        End Try

        'Add titleblock as Box obstacle
        Try
            If oTSheet.TitleBlock IsNot Nothing AndAlso oTSheet.TitleBlock.RangeBox IsNot Nothing Then
                Obstacles.Boxes.Add(oTSheet.TitleBlock.RangeBox)
            End If
        Catch
        End Try

        'Add view edges and curves as Circle/Disc or Edge obstacles
        Try
            Dim oDView As DrawingView
            For Each oDView In oTSheet.DrawingViews
                Try
                    Dim oDCurve As DrawingCurve
                    For Each oDCurve In oDView.DrawingCurves()
                        Try
                            'Check on DrawingCurve 
                            Dim oCurveType As Inventor.Curve2dTypeEnum = oDCurve.ProjectedCurveType
                            ' Curves whose projected type is one of these two values become discs,
                            ' built from the center and the radius returned by
                            ' f_DrawingCurve_Radius. A disc is kept only when the center exists
                            ' and the radius is positive. Every other curve type is stored as a
                            ' straight edge from its start to its end, even if it is curved.
                            If oCurveType = 5252 OrElse oCurveType = 5253 Then
                                Dim oCenter As Inventor.Point2d = oDCurve.CenterPoint

                                Dim oRadius As Double = f_DrawingCurve_Radius(oDCurve)
                                If oCenter IsNot Nothing AndAlso oRadius > 0 Then
                                    Obstacles.Discs.Add(Tuple.Create(oCenter, oRadius))
                                End If
                            Else
                                'An EDGE
                                Dim oStart As Inventor.Point2d = oDCurve.StartPoint
                                Dim oEnd As Inventor.Point2d = oDCurve.EndPoint
                                If oStart IsNot Nothing AndAlso oEnd IsNot Nothing Then
                                    Obstacles.Edges.Add(Tuple.Create(oStart, oEnd))
                                End If
                            End If
                        Catch
                        End Try
                    Next
                Catch
                End Try
            Next
        Catch
        End Try
        Return Obstacles
    End Function
    ''' <summary>
    ''' This is an axis-aligned box test. Because it uses strict less-than, boxes that only touch
    ''' still count as overlapping. For example, A.MaxPoint.X = 5 and B.MinPoint.X = 5 pass the
    ''' horizontal check. Either box being Nothing gives False.
    ''' </summary>
    Private Function BoxesOverlap(A As Inventor.Box2d, B As Inventor.Box2d) As Boolean
        If A Is Nothing OrElse B Is Nothing Then Return False
        ' separated horizontally?
        If A.MaxPoint.X < B.MinPoint.X Then Return False
        If B.MaxPoint.X < A.MinPoint.X Then Return False
        ' separated vertically?
        If A.MaxPoint.Y < B.MinPoint.Y Then Return False
        If B.MaxPoint.Y < A.MinPoint.Y Then Return False
        ' otherwise they overlap
        Return True
    End Function
    ''' <summary>
    ''' Returns True only for a proper crossing, where each segment's endpoints lie strictly on
    ''' opposite sides of the other segment. Collinear or endpoint-touching cases give a zero cross
    ''' value and return False. Example: P1(0,0), P2(2,2), P3(0,2), P4(2,0) give d1=-4, d2=4, d3=4,
    ''' d4=-4, so the result is True.
    ''' </summary>
    Private Function SegmentsIntersect(P1 As Inventor.Point2d, P2 As Inventor.Point2d, P3 As Inventor.Point2d, P4 As Inventor.Point2d) As Boolean
        'Vars
        Dim d1 As Double = OrientationCross(P3, P4, P1)
        Dim d2 As Double = OrientationCross(P3, P4, P2)
        Dim d3 As Double = OrientationCross(P1, P2, P3)
        Dim d4 As Double = OrientationCross(P1, P2, P4)
        'Test
        If ((d1 > 0 AndAlso d2 < 0) OrElse (d1 < 0 AndAlso d2 > 0)) AndAlso
               ((d3 > 0 AndAlso d4 < 0) OrElse (d3 < 0 AndAlso d4 > 0)) Then Return True
        Return False
    End Function
    ''' <summary>
    ''' Gives the z component of the cross product of A→B and A→C. It is positive when C lies left
    ''' of A→B, negative when C lies to the right, and zero when the three points are collinear.
    ''' Example: A(0,0), B(1,0), C(0,1) gives 1·1 − 0·0 = 1.
    ''' </summary>
    Private Function OrientationCross(A As Inventor.Point2d, B As Inventor.Point2d, C As Inventor.Point2d) As Double
        Return (B.X - A.X) * (C.Y - A.Y) - (B.Y - A.Y) * (C.X - A.X)
    End Function
    ''' <summary>
    ''' Clamps the circle center into the box to get the nearest box point, then compares squared
    ''' distance with squared radius, so no square root is needed. A center inside the box gives
    ''' distance 0. Tangency counts because the test uses &lt;=. Example: box (0,0)-(4,4), center
    ''' (6,2), radius 2 gives nearest point (4,2), and 4 &lt;= 4 is True.
    ''' </summary>
    Private Function CircleIntersectsBox(ByVal b As Inventor.Box2d, ByVal center As Inventor.Point2d, ByVal radius As Double) As Boolean
        'Vars
        Dim x As Double
        Dim y As Double
        'Function
        If b Is Nothing OrElse center Is Nothing Then Return False
        ' find closest point to circle within rectangle
        x = Math.Max(b.MinPoint.X, Math.Min(center.X, b.MaxPoint.X))
        y = Math.Max(b.MinPoint.Y, Math.Min(center.Y, b.MaxPoint.Y))
        ' compare the distance to the radius
        Dim dx As Double = center.X - x
        Dim dy As Double = center.Y - y
        Return (dx * dx + dy * dy) <= (radius * radius)
    End Function
    ''' <summary>
    ''' Clips the segment to the box with four Liang-Barsky steps that share t0 and t1. It then
    ''' requires the clipped part to be longer than half the box's smaller side, so a segment that
    ''' only grazes a corner does not count. Example: box (0,0)-(10,4) and segment (-5,2)-(15,2)
    ''' give t0=0.25 and t1=0.75, so the clipped length is 0.5·20 = 10. That is greater than 2, so
    ''' the result is True.
    ''' </summary>
    Private Function LineIntersectsBox(ByVal p1 As Inventor.Point2d, ByVal p2 As Inventor.Point2d, ByVal Box As Inventor.Box2d) As Boolean
        If Box Is Nothing Then Return False
        'Vars
        Dim dx As Double = p2.X - p1.X
        Dim dy As Double = p2.Y - p1.Y
        Dim t0 As Double = 0.0
        Dim t1 As Double = 1.0
        'Function
        ' clip the segment against the rectangle sides
        If Not ClipLineParameter(-dx, p1.X - Box.MinPoint.X, t0, t1) Then Return False
        If Not ClipLineParameter(dx, Box.MaxPoint.X - p1.X, t0, t1) Then Return False
        If Not ClipLineParameter(-dy, p1.Y - Box.MinPoint.Y, t0, t1) Then Return False
        If Not ClipLineParameter(dy, Box.MaxPoint.Y - p1.Y, t0, t1) Then Return False
        ' clipped length must exceed half the smaller rectangle side
        Dim minsize As Double = Math.Min(Box.MaxPoint.X - Box.MinPoint.X, Box.MaxPoint.Y - Box.MinPoint.Y)
        Dim len As Double = Math.Sqrt(dx * dx + dy * dy)
        Return (t1 - t0) * len > minsize * 0.5
    End Function
    ''' <summary>
    ''' Handles one box side. q is the distance from the start point to that side, and p is the
    ''' matching direction component. A near-zero p means the segment runs parallel to the side, so
    ''' it survives only if the start is inside (q &gt;= 0). A negative p means the segment is
    ''' entering, so t0 is raised. A positive p means it is leaving, so t1 is lowered. The result is
    ''' False as soon as t0 would pass t1. Because t0 and t1 are ByRef, the four calls narrow the
    ''' same range.
    ''' </summary>
    Private Function ClipLineParameter(p As Double, q As Double, ByRef t0 As Double, ByRef t1 As Double) As Boolean
        ' Liang-Barsky clipping step
        If Math.Abs(p) < 0.0000001 Then Return q >= 0
        Dim r As Double = q / p
        If p < 0.0 Then
            If r > t1 Then
                Return False
            ElseIf r > t0 Then
                t0 = r
            End If
        Else
            If r < t0 Then
                Return False
            ElseIf r < t1 Then
                t1 = r
            End If
        End If
        Return True
    End Function

#End Region
#Region "Dimensions"


#End Region
#Region "Notes"


#Region "Hole/Thread Notes"

    Friend Function f_HoleAndThreadNotes_HoleThreadNote(oTsheet As Inventor.Sheet,
                                                       ByVal oDCurve As Object
                                                       ) As Inventor.HoleThreadNote ' Return Values
        Try
            Dim oPoint As Inventor.Point2d
            ' For curves with this edge type, the anchor is the curve's own CenterPoint. Any other
            ' curve gets a geometry intent with the given point intent, and its PointOnSheet is
            ' used instead.
            If oDCurve.EdgeType = CType(82689, Inventor.DrawingEdgeTypeEnum) Then
                oPoint = oDCurve.CenterPoint
            Else
                oPoint = QuaneRia.GuiFactory.f_Sheet_GeometryIntent_CreateGeometryIntent(oTsheet, oDCurve, CType(57863, Inventor.PointIntentEnum)).PointOnSheet
            End If
            ' The anchor point is shifted by +2 in X and Y before the note is added, so the note
            ' is not placed exactly on the anchor. Any exception in this function returns Nothing.
            oPoint.X = oPoint.X + 2
            oPoint.Y = oPoint.Y + 2

            Return f_Sheet_DrawingNotes_HoleThreadNotes_Add(oTsheet,
                                                            oPoint,
                                                            oDCurve,
                                                            False,
                                                            Nothing
                                                           )
        Catch ex As Exception
            Err.Clear()
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Finds the best of four diagonal positions for the note text, moves the text there and
    ''' returns that point. If anything throws, the function falls through without a Return and
    ''' gives Nothing.
    ''' </summary>
    Private Function PositionNoteText(ByRef oTSheet As Inventor.Sheet, ByRef oHTNote As Inventor.HoleThreadNote, Origin0 As Inventor.Point2d) As Inventor.Point2d
        Try

            'TEXT: Offset angles: northeast, northwest, southwest, southeast
            Dim oOffsetAngleList As New List(Of Double) From {
                0.785,
                2.356,
                3.926,
                5.497
            }
            ' The angles are in radians, close to π/4, 3π/4, 5π/4 and 7π/4. The list order sets
            ' tie-breaking in FindBestTextOrigin, which favours the earlier angle.
            Dim oOrigin As Inventor.Point2d = FindBestTextOrigin(oHTNote, Origin0, oOffsetAngleList, oTSheet)
            oHTNote.Text.Origin = oOrigin
            Return oOrigin
        Catch
            Err.Clear()
        End Try
    End Function
    ''' <summary>
    ''' Candidate positions lie on a circle around Origin, with a radius equal to the text's current
    ''' distance from Origin. Each candidate is scored by CountOverlappingNotes. Only a strictly
    ''' lower score replaces the best, so on a tie the earlier angle wins. The loop stops at the
    ''' first zero score. Since bestScore starts at Double.MaxValue, the first candidate is always
    ''' taken, and the current origin is returned only when the angle list is empty. Example: offset
    ''' 10 at angle 0.785 gives about (Origin.X+7.07, Origin.Y+7.07).
    ''' </summary>
    Private Function FindBestTextOrigin(
        ByVal Note As Inventor.HoleThreadNote,
        ByVal Origin As Inventor.Point2d,
        ByVal OffsetAngles As List(Of Double),
        ByVal oTSheet As Inventor.Sheet
    ) As Inventor.Point2d

        Dim tg = f_Application_TransientGeometry()

        ' If the text already sits on Origin, the offset is 0 and all four candidates collapse
        ' onto Origin.
        Dim offset As Double = Origin.VectorTo(Note.Text.Origin).Length
        ' The width and height come from the text's current box and are reused for every
        ' candidate. This assumes the text size does not change when it moves.
        Dim box As Inventor.Box2d = Note.Text.RangeBox
        Dim width As Double = box.MaxPoint.X - box.MinPoint.X
        Dim height As Double = box.MaxPoint.Y - box.MinPoint.Y



        Dim bestPoint As Inventor.Point2d = Note.Text.Origin
        Dim bestScore As Double = Double.MaxValue

        For Each ang As Double In OffsetAngles
            Dim newX = Origin.X + Math.Cos(ang) * offset
            Dim newY = Origin.Y + Math.Sin(ang) * offset
            Dim newOrigin = QuaneRia.GuiFactory.f_Points_CreatePoint2D(newX, newY)

            Dim score As Double = CountOverlappingNotes(newOrigin, width, height, oTSheet, Note)

            If score < bestScore Then
                bestScore = score
                bestPoint = newOrigin
            End If

            If bestScore = 0 Then Exit For
        Next

        Return bestPoint
    End Function
    ''' <summary>
    ''' Builds a Width×Height rectangle centered on P and adds 100 for each other hole/thread note
    ''' whose text box overlaps it. The note being placed is skipped by reference. Example: two
    ''' overlapping neighbours give a score of 200.
    ''' </summary>
    Private Function CountOverlappingNotes(P As Inventor.Point2d, ByVal Width As Double, ByVal Height As Double, oTSheet As Inventor.Sheet, ByVal Note As Inventor.HoleThreadNote) As Double
        Dim PenaltyScore As Double = 0
        Dim Min As Inventor.Point2d = QuaneRia.GuiFactory.f_Points_CreatePoint2D(P.X - Width / 2, P.Y - Height / 2)
        Dim Max As Inventor.Point2d = QuaneRia.GuiFactory.f_Points_CreatePoint2D(P.X + Width / 2, P.Y + Height / 2)
        Dim oHTNote As Inventor.HoleThreadNote
        For Each oHTNote In oTSheet.DrawingNotes.HoleThreadNotes
            If oHTNote Is Note Then Continue For
            Dim ob As Inventor.Box2d = oHTNote.Text.RangeBox
            If RectanglesOverlap(Min, Max, ob.MinPoint, ob.MaxPoint) Then PenaltyScore += 100
        Next
        Return PenaltyScore
    End Function
    Private Function RectanglesOverlap(Min As Inventor.Point2d, Max As Inventor.Point2d, MinIN As Inventor.Point2d, MaxIN As Inventor.Point2d) As Boolean
        ' Uses strict inequalities, so rectangles that only share an edge do not overlap. Example:
        ' Max.X = 5 and MinIN.X = 5 gives False. BoxesOverlap treats touching boxes the other way.
        Return (Min.X < MaxIN.X AndAlso Max.X > MinIN.X AndAlso Min.Y < MaxIN.Y AndAlso Max.Y > MinIN.Y)
    End Function

#End Region

#End Region
#Region "Centerlines & Centermarks"

#Region "Centerlines"

    ''' <summary>
    ''' Adds automated centerlines to the given views, or to the views returned by
    ''' f_Sheet_View_AllViews when none are passed. For each view, the first call to the settings
    ''' helper is expected to fill oCenterSetting, and a view is skipped when it stays Nothing. The
    ''' second call, made with the prepared settings, returns the created objects. All created
    ''' objects from every view are gathered into one collection. An exception stops processing of
    ''' the remaining views but still returns what was collected.
    ''' </summary>
    Friend Function f_Sheet_CenterLines_CenterMarks_AddUsingSettings(ByRef oTSheet As Inventor.Sheet,
                                                               Optional ByVal oDViews As Inventor.ObjectCollection = Nothing,
                                                               Optional ByVal oAddSheetDefaults As Boolean = False,
                                                               Optional ByVal ApplyToBends As Boolean = False,
                                                               Optional ByVal ApplyToCylinders As Boolean = False,
                                                               Optional ByVal ApplyToFillets As Boolean = False,
                                                               Optional ByVal ApplyToPunches As Boolean = False,
                                                               Optional ByVal ApplyToRectangularPatterns As Boolean = True,
                                                               Optional ByVal ApplyToRevolutions As Boolean = False,
                                                               Optional ByVal ApplyToSketches As Boolean = False,
                                                               Optional ByVal ApplyToWorkFeatures As Boolean = False,
                                                               Optional ByVal ApplyToCircularPatterns As Boolean = True,
                                                               Optional ByVal ApplyToHoles As Boolean = True,
                                                               Optional ByVal ProjectionNormalAxis As Boolean = True,
                                                               Optional ByVal ProjectionParallelAxis As Boolean = True
                                                             ) As Inventor.ObjectCollection

        If oDViews Is Nothing Then oDViews = f_Sheet_View_AllViews(oTSheet, True, False, False, False)

        If oDViews Is Nothing Then Return Nothing
        Dim oCenterlines As Inventor.ObjectCollection : oCenterlines = f_OBJColl_Create_New_OBJColl()
        Try
            f_StatusBar("Add Centerlines to DViews")
            Dim oDView As DrawingView
            For Each oDView In oDViews

                Dim oCenterSetting As Inventor.AutomatedCenterlineSettings = Nothing
                'CHECK AND GET AUTOCENTER SETTINGS FROM DVIEW
                f_Sheet_View_GetOrSetAutomatedCenterlineSettings(oDView, oCenterSetting)

                'IF VALID
                If oCenterSetting IsNot Nothing Then
                    ' With oAddSheetDefaults True, the settings read from the view are used
                    ' unchanged, and every Apply and Projection argument is ignored.
                    If Not oAddSheetDefaults Then
                        'SET THE SETTINGS
                        oCenterSetting.ApplyToBends = ApplyToBends
                        oCenterSetting.ApplyToCylinders = ApplyToCylinders
                        oCenterSetting.ApplyToFillets = ApplyToFillets
                        ' OPTIONS => Projected and Parenting
                        oCenterSetting.ApplyToPunches = ApplyToPunches
                        oCenterSetting.ApplyToRectangularPatterns = ApplyToRectangularPatterns
                        oCenterSetting.ApplyToRevolutions = ApplyToRevolutions
                        oCenterSetting.ApplyToSketches = ApplyToSketches
                        oCenterSetting.ApplyToWorkFeatures = ApplyToWorkFeatures
                        oCenterSetting.ApplyToCircularPatterns = ApplyToCircularPatterns
                        oCenterSetting.ApplyToHoles = ApplyToHoles
                        ' OPTIONS => Projection Direction
                        oCenterSetting.ProjectionNormalAxis = ProjectionNormalAxis
                        oCenterSetting.ProjectionParallelAxis = ProjectionParallelAxis
                    End If
                    ' CREATE THE CENTERLINES
                    Dim oCenterResults As Inventor.ObjectsEnumerator
                    ' The same helper is called again, now with the settings filled in. Its return
                    ' value holds the centerlines and marks it created.
                    oCenterResults = f_Sheet_View_GetOrSetAutomatedCenterlineSettings(oDView, oCenterSetting)
                    If oCenterResults IsNot Nothing AndAlso
                       oCenterResults.Count >= 1 Then
                        Dim o As Object
                        For Each o In oCenterResults
                            S_OBJColl_add_OBJ(oCenterlines, o)
                        Next
                    End If
                End If
            Next
        Catch
        End Try
        S_OBJColl_UpdateIfEmpty(oCenterlines)
        Return oCenterlines
    End Function
    Friend Function f_Sheet_Centerlines_AsList(oTSheet As Inventor.Sheet) As List(Of Inventor.Centerline)
        Try
            ' OfType filters and copies the sheet's centerlines into a new List, so later changes
            ' on the sheet do not affect it. A sheet with no centerlines gives an empty list,
            ' while a failure gives Nothing.
            Return oTSheet.Centerlines.OfType(Of Inventor.Centerline).ToList
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    Friend Function f_Sheet_Centerlines_Add(ByRef oTSheet As Inventor.Sheet,
                                            ByVal oCenterEntities As Inventor.ObjectCollection,
                                            Optional ByVal oCenterMarkStyle As Object = Nothing,
                                            Optional ByVal oLayer As Object = Nothing,
                                            Optional ByVal oClosed As Boolean = False
                                           ) As Inventor.Centerline
        Try
            ' The arguments are passed straight to Centerlines.Add. Any failure is swallowed and
            ' the function returns Nothing.
            Return oTSheet.Centerlines.Add(oCenterEntities, oCenterMarkStyle, oLayer, oClosed)
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    Friend Function f_Sheet_Centerlines_AddBisector(ByRef oTSheet As Inventor.Sheet,
                                                    ByVal oEntity1 As Inventor.GeometryIntent,
                                                    ByVal oEntity2 As Inventor.GeometryIntent,
                                                    Optional ByVal oCenterMarkStyle As Object = Nothing,
                                                    Optional ByVal oLayer As Object = Nothing
                                                   ) As Inventor.Centerline
        Try
            ' The two intents are passed straight to AddBisector. Any failure returns Nothing.
            Return oTSheet.Centerlines.AddBisector(oEntity1, oEntity2, oCenterMarkStyle, oLayer)

        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' For each centerline on the sheet, the function looks up its first two entities in oEntities,
    ''' matching by drawing curve. When both are found and oRemoveExistingCurves is True, those
    ''' entries are removed from oEntities. oEntities is ByRef and is changed in place, and the same
    ''' collection is returned. The result is the input minus the entities already used by a
    ''' centerline. With oRemoveExistingCurves False, the input comes back unchanged.
    ''' </summary>
    Friend Function f_Sheet_CenterLines_ThatAreUsedByEntitiesOrPoints(ByVal oTSheet As Inventor.Sheet,
                                                                 ByRef oEntities As Inventor.ObjectCollection,
                                                                 Optional ByVal oRemoveExistingCurves As Boolean = True
                                                                ) As Inventor.ObjectCollection ' Return Values

        Dim oCenterlines As Inventor.ObjectCollection : oCenterlines = f_OBJColl_Create_New_OBJColl()
        Dim oCenterline As Inventor.Centerline

        For Each oCenterline In oTSheet.Centerlines
            Dim oArr As Inventor.GeometryIntent() = f_Sheet_CenterLines_Entities(oCenterline)

            If oArr IsNot Nothing Then
                Dim oGeomIntent01 As Inventor.GeometryIntent = FindMatchingIntent(oEntities, oArr(0))
                Dim oGeomIntent02 As Inventor.GeometryIntent = FindMatchingIntent(oEntities, oArr(1))
                If oGeomIntent01 IsNot Nothing And oGeomIntent02 IsNot Nothing Then
                    If oRemoveExistingCurves Then
                        RemoveObjectFromCollection(oEntities, oGeomIntent01)
                        RemoveObjectFromCollection(oEntities, oGeomIntent02)
                    End If
                End If
            End If
        Next
        S_OBJColl_UpdateIfEmpty(oEntities)

        Return oEntities
    End Function
    ''' <summary>
    ''' Returns the first entry in oEntities that references the same drawing curve as
    ''' oGeometryIntent. It returns Nothing when no entry matches or when the enumeration throws,
    ''' for example on an item that is not a GeometryIntent.
    ''' </summary>
    Private Function FindMatchingIntent(ByVal oEntities As Inventor.ObjectCollection, ByVal oGeometryIntent As Inventor.GeometryIntent) As Inventor.GeometryIntent

        Try
            Dim oGeomIntent As Inventor.GeometryIntent

            For Each oGeomIntent In oEntities
                If IsSameDrawingCurve(oGeomIntent, oGeometryIntent) Then

                    Return oGeomIntent

                End If

            Next
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Resolves both intents to their drawing curves and compares them by object identity with Is.
    ''' An exception while resolving gives False.
    ''' </summary>
    Private Function IsSameDrawingCurve(ByVal oIntentA As Inventor.GeometryIntent, ByVal oIntentB As Inventor.GeometryIntent) As Boolean
        Dim oDCrvA As Inventor.DrawingCurve
        Dim oDCrvB As Inventor.DrawingCurve
        Try
            oDCrvA = f_Sheet_GeometryIntent_REFDrawCurve(oIntentA)
            oDCrvB = f_Sheet_GeometryIntent_REFDrawCurve(oIntentB)
            If oDCrvA Is oDCrvB Then
                Return True
            End If
        Catch
            Err.Clear()
        End Try
        Return False
    End Function

#End Region

#Region "Centermarks"


    Friend Function f_Sheet_CenterMarks_AsList(oTSheet As Inventor.Sheet) As List(Of Inventor.Centermark)
        Try
            ' Copies the sheet's centermarks into a new List. A sheet without centermarks gives an
            ' empty list, while a failure gives Nothing.
            Return oTSheet.Centermarks.OfType(Of Inventor.Centermark).ToList
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    Friend Function f_Sheet_CenterMarks_Add(ByRef oTSheet As Inventor.Sheet,
                                            ByVal oIntent As Inventor.GeometryIntent,
                                    Optional ByVal oExtensionLinesVisible As Boolean = True,
                                    Optional ByVal AtPunchCenter As Boolean = True,
                                    Optional ByVal oCenterMarkStyle As Object = Nothing,
                                    Optional ByVal oLayer As Object = Nothing
                                           ) As Inventor.Centermark
        Try
            ' The arguments are passed straight to Centermarks.Add. Any failure returns Nothing.
            Return oTSheet.Centermarks.Add(oIntent, oExtensionLinesVisible, AtPunchCenter, oCenterMarkStyle, oLayer)
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Collects the centermarks that belong to the given curves and, when oRemoveExistingCurves is
    ''' True, removes those curves from the caller's ByRef oDCurves. A mark counts when its attached
    ''' curve is itself in oDCurves. Otherwise it counts when any curve in oDCurves shares a center
    ''' point with that attached curve, and in that case every such concentric curve is removed. The
    ''' function returns the marks, not the curves that remain.
    ''' </summary>
    Friend Function f_Sheet_CenterMarks_ThatAreUsedByEntitiesOrPoints(ByVal oTSheet As Inventor.Sheet,
                                                                 ByRef oDCurves As Inventor.ObjectCollection,
                                                                 Optional ByVal oRemoveExistingCurves As Boolean = True
                                                               ) As Inventor.ObjectCollection ' Return Values

        Dim oCenterMarks As Inventor.ObjectCollection : oCenterMarks = f_OBJColl_Create_New_OBJColl()
        Dim oDrawingCurve As Inventor.DrawingCurve
        Dim oCenterMark As Inventor.Centermark
        'CHECK DrawingCurves Against Centermarks
        For Each oCenterMark In oTSheet.Centermarks
            Try
                Dim oGeometryIntent As Inventor.GeometryIntent = oCenterMark.AttachedEntity

                ' A mark with no attached entity cannot be matched to a curve, so it is skipped.
                If oGeometryIntent Is Nothing Then Continue For

                oDrawingCurve = f_Sheet_GeometryIntent_REFDrawCurve(oGeometryIntent)

                If f_OBJColl_CheckItemExists(oDCurves, oDrawingCurve) Then
                    S_OBJColl_add_OBJ(oCenterMarks, oCenterMark)
                    If oRemoveExistingCurves Then
                        RemoveObjectFromCollection(oDCurves, oDrawingCurve)
                    End If
                ElseIf oDrawingCurve Is Nothing Then
                    Continue For

                Else
                    'Gather Compare curves
                    Dim oDrawingCurve2 As Inventor.DrawingCurve
                    Dim oMarkAdded As Boolean = False
                    ' The loop runs over a ToList snapshot, so removing curves from oDCurves
                    ' inside it does not break the enumeration.
                    For Each oDrawingCurve2 In oDCurves.Cast(Of Inventor.DrawingCurve).ToList

                        'Get CenterPair
                        Dim oPair As Inventor.ObjectCollection = f_OBJColl_CopyValuesFromOBJEnumsToObJColl(New Inventor.DrawingCurve() {oDrawingCurve, oDrawingCurve2})

                        'Check
                        If f_DrawCurves_CircleArcOrCurve_HasTheSameCenterPoint(oPair) Then
                            ' oMarkAdded ensures the mark is added only once, even when several
                            ' curves share its center.
                            If Not oMarkAdded Then S_OBJColl_add_OBJ(oCenterMarks, oCenterMark)
                            oMarkAdded = True
                            If oRemoveExistingCurves Then
                                RemoveObjectFromCollection(oDCurves, oDrawingCurve2)
                            End If
                        End If
                    Next

                End If

            Catch
                Err.Clear()
            End Try

        Next ' end of On Centermarks

        S_OBJColl_UpdateIfEmpty(oCenterMarks)

        Return oCenterMarks
    End Function
    ''' <summary>
    ''' Deletes the centerlines and/or centermarks returned by
    ''' f_Sheet_CenterLinesAndOrMarksThatBelongToDViews for oInput and the given views. A delete
    ''' that throws is ignored, and the loop moves on to the next element. The function returns True
    ''' whenever the collection was obtained, even if some deletes failed. It returns False only
    ''' when that collection is Nothing.
    ''' </summary>
    Friend Function f_Sheet_Remove_CenterLinesAndOrMarks(ByRef oTSheet As Inventor.Sheet,
                                                         ByVal oInput As Integer,
                                                          Optional ByVal ODViews As Inventor.ObjectCollection = Nothing
                                                ) _
                                                                        As Boolean ' Function Returns boolean

        Dim oCenterElements As Inventor.ObjectCollection =
            f_Sheet_CenterLinesAndOrMarksThatBelongToDViews(oTSheet, oInput, ODViews)

        If oCenterElements Is Nothing Then Return False


        Dim o As Object
        For Each o In oCenterElements
            Try
                o.Delete()
            Catch
                Err.Clear()
            End Try
        Next

        Return True
    End Function


#End Region

#End Region

End Class
#End If
