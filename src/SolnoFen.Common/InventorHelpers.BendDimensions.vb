' Places general dimensions across the bend lines of a sheet-metal drawing view, along with the
' geometry helpers this needs. The main method takes the view's straight non-bend edges, keeps
' those whose endpoints both lie on the convex hull of all edge endpoints, and groups them by the
' direction key from Vector2Angle. For each direction it chains the bend curves of that angle by
' nearest distance, starting from an outline edge. CreateDimensions then dimensions consecutive
' curves of that chain and keeps the longest valid span. f_Draw_Dims_Y_Placement_Value gives a Y
' coordinate clear of the view, on the side away from its label.
Option Explicit On
Imports System.Collections.Generic
Imports System.Data
Imports Inventor

Partial Friend Class InventorHelpers
#Region "SHEET DIMENSIONS (DRDIMENSIONS)"
#Region ". AddGeneralDimension BEND DIMENSIONING"

    ''' <summary>
    ''' Collects the dimension chosen for each outline-edge angle that also has bend curves. Bend
    ''' curves supplied by the caller are used as given; otherwise they are fetched for this view
    ''' alone.
    ''' </summary>
    Friend Function f_Sheet_Dims_BendDimensions_GeneralDims(ByRef oView As DrawingView, Optional oBendCurves As ObjectCollection = Nothing) As ObjectCollection

        Dim oSheet As Sheet = Nothing

        Dim oAllViewCurves As IEnumerable(Of DrawingCurve) = Nothing
        Dim normalCurves As List(Of DrawingCurve)
        Dim allBendCurves As List(Of DrawingCurve)
        Dim deduplicatedBendCurves As List(Of DrawingCurve)
        Dim oConvexHullPoints As List(Of Point2d)
        Dim oAllPoints As List(Of Point2d)

        Dim oSDims As ObjectCollection = Nothing

        Dim oCBCurvesStartPoint As List(Of Point2d)
        Dim oCBCurvesEndPoint As List(Of Point2d)

        oSheet = f_Sheet_View_Parent(oView)

        oAllViewCurves = f_Sheet_VIEW_DrawCurves(Of DrawingCurve)(oView)

        If f_OBJColl_IsNothingOrEmpty(oBendCurves) Then
            oBendCurves = f_Sheet_Views_BendDrawCurves(f_OBJColl_Create_New_OBJColl_AndAddItem(oView))
        End If

        ' Still empty after the lookup means the view has no bends, so nothing is dimensioned.
        If f_OBJColl_IsNothingOrEmpty(oBendCurves) Then Return Nothing

        allBendCurves = f_OBJColl_ConvertToList(Of DrawingCurve)(oBendCurves)

        ' Only straight edges that are not bend lines feed the hull, so the outline comes from
        ' these edges alone.
        normalCurves = oAllViewCurves.Where(Function(curve) curve.EdgeType = BendFlatPatternEdgeTypeEnum.kNormalEdge And
                                                            (curve.CurveType = CurveTypeEnum.kLineCurve Or curve.CurveType = CurveTypeEnum.kLineSegmentCurve)).ToList()

        oCBCurvesStartPoint = normalCurves.Select(Function(curve) curve.StartPoint).ToList()
        oCBCurvesEndPoint = normalCurves.Select(Function(curve) curve.EndPoint).ToList()

        ' Shared corners appear twice in the combined list; the hull step drops duplicates because
        ' a zero cross product pops the point.
        oCBCurvesStartPoint.AddRange(oCBCurvesEndPoint)

        oAllPoints = oCBCurvesStartPoint

        ' GetConvexHull sorts this list in place, so oAllPoints is reordered as a side effect.
        oConvexHullPoints = GetConvexHull(oAllPoints)

        deduplicatedBendCurves = New List(Of DrawingCurve)

        For Each oCurve As DrawingCurve In normalCurves

            ' An edge counts as an outline edge only when both of its endpoints are hull vertices.
            ' If a straight side is split into two edges, the collinear middle point is not a hull
            ' vertex, so neither half matches.
            If ContainsCurve(oConvexHullPoints, oCurve) Then
                deduplicatedBendCurves.Add(oCurve)
            End If
        Next

        oSDims = f_OBJColl_Create_New_OBJColl()

        ' Distinct works on the rounded keys, so outline edges that differ only in sign of
        ' direction fall into one group. Segments(1) is the first entry of the API's one-based
        ' collection.
        Dim angles As List(Of Double) = deduplicatedBendCurves.Select(Function(a) Vector2Angle(a.Segments(1).Geometry.Direction)).Distinct().ToList

        For Each oAngleValue As Double In angles
            '---------------------------------------------------------------------------------------------------------------------------------

            Dim allAvaliableBendCurves As List(Of DrawingCurve) = allBendCurves.Where(Function(curve)
                                                                                          Return Vector2Angle(curve.Segments(1).Geometry.Direction) = oAngleValue
                                                                                      End Function).ToList()

            ' An outline direction with no bend curve at exactly the same key gets no dimension.
            If allAvaliableBendCurves.Count = 0 Then Continue For

            Dim validBendCurves = deduplicatedBendCurves.Where(Function(curve) Vector2Angle(curve.Segments(1).Geometry.Direction) = oAngleValue).ToList()

            If validBendCurves.Count = 0 Then Continue For

            Dim selectedCurves As New List(Of DrawingCurve)

            Dim last As DrawingCurve = validBendCurves.First()
            selectedCurves.Add(last)

            Dim minValue As Double
            Dim closest As DrawingCurve
            Dim distance As Double

            ' Greedy nearest-neighbour ordering: each pass takes the remaining bend curve closest
            ' to the last chosen curve and removes it. Example: an outline edge at x=0 with bends
            ' at x=30, 10 and 20 is chained 0, 10, 20, 30.
            While allAvaliableBendCurves.Count <> 0
                minValue = Double.MaxValue
                closest = Nothing

                For Each current In allAvaliableBendCurves
                    distance = QuaneRia.g_inventorApplication.MeasureTools.GetMinimumDistance(last, current, InferredTypeEnum.kInferredPoint, InferredTypeEnum.kInferredPoint)
                    If distance < minValue Then
                        minValue = distance
                        closest = current
                    End If
                Next

                selectedCurves.Add(closest)
                allAvaliableBendCurves.Remove(closest)
                last = closest
            End While

            ' With more than one outline edge at this angle, the last one in list order closes the
            ' chain.
            If validBendCurves.Count > 1 Then
                selectedCurves.Add(validBendCurves.Last())
            End If

            Dim oGDim As GeneralDimension = CreateDimensions(oSheet, selectedCurves)

            If selectedCurves.Count > 1 Then
                f_Draw_Dims_delete_dimension(oGDim)
            End If

            S_OBJColl_add_OBJ(oSDims, oGDim)
            '---------------------------------------------------------------------------------------------------------------------------------
        Next

        f_Sheet_Dims_BendDimensions_GeneralDims = oSDims

    End Function

    ''' <summary>
    ''' Creates an aligned dimension between each consecutive pair, so n curves give up to n-1
    ''' dimensions. Invalid ones are deleted and the rest stay on the sheet, but only the longest by
    ''' ModelValue is returned. Fewer than two curves gives Nothing.
    ''' </summary>
    Friend Function CreateDimensions(ByRef sheet As Sheet, list As List(Of DrawingCurve)) As GeneralDimension

        Dim longesLinearGeneralDimension As GeneralDimension = Nothing

        For i As Integer = 0 To list.Count - 2
            ' A failure on one pair is cleared by the Catch below, and the loop moves on to the
            ' next pair.
            Try

                Dim firstCurve = list(i)
                Dim secondCurve = list(i + 1)

                Dim firstIntent As GeometryIntent = QuaneRia.GuiFactory.f_Sheet_GeometryIntent_CreateGeometryIntent(sheet, firstCurve, Nothing)
                Dim secondIntent As GeometryIntent = QuaneRia.GuiFactory.f_Sheet_GeometryIntent_CreateGeometryIntent(sheet, secondCurve, Nothing)

                ' The text point is the midpoint between the first curve's lower X and Y and the
                ' second curve's upper X and Y. Example: a first curve at x 0, y 0..50 and a
                ' second at x 20, y 0..50 put the text at (10, 25).
                Dim minX As Double = Math.Min(firstCurve.StartPoint.X, firstCurve.EndPoint.X)
                Dim maxX As Double = Math.Max(secondCurve.StartPoint.X, secondCurve.EndPoint.X)
                Dim minY As Double = Math.Min(firstCurve.StartPoint.Y, firstCurve.EndPoint.Y)
                Dim maxY As Double = Math.Max(secondCurve.StartPoint.Y, secondCurve.EndPoint.Y)

                Dim midX As Double = (minX + maxX) / 2
                Dim midY As Double = (minY + maxY) / 2
                Dim oPoint = QuaneRia.GuiFactory.f_Points_CreatePoint2D(midX, midY)

                Dim bendDimension As LinearGeneralDimension = QuaneRia.GuiFactory.f_Sheet_Dims_GeneralDimensions_AddLinear(sheet, oPoint, firstIntent, secondIntent, DimensionTypeEnum.kAlignedDimensionType)

                If bendDimension Is Nothing Then Continue For

                ' Non-positive spans are deleted at once, so they neither stay on the sheet nor
                ' win the longest comparison.
                If IsDimensionInvalid(bendDimension) Then
                    bendDimension.Delete()
                    Continue For
                End If

                If longesLinearGeneralDimension Is Nothing Then
                    longesLinearGeneralDimension = bendDimension

                Else
                    ' Only a strictly longer span replaces the kept one, so on a tie the earliest
                    ' pair wins.
                    If longesLinearGeneralDimension.ModelValue < bendDimension.ModelValue Then
                        longesLinearGeneralDimension = bendDimension
                    End If
                End If

            Catch
                Err.Clear()
            End Try
        Next

        CreateDimensions = longesLinearGeneralDimension
    End Function

    ''' <summary>
    ''' A dimension is invalid when its displayed text parses to zero or less, or its model value is
    ''' zero or less. If reading either one throws, the dimension counts as valid.
    ''' </summary>
    Private Function IsDimensionInvalid(dimension As LinearGeneralDimension) As Boolean
        Try
            If f_Convert_string_to_double(dimension.Text.Text) <= 0 Or dimension.ModelValue <= 0 Then
                Return True
            End If
        Catch
            Err.Clear()
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Produces a grouping key: the line angle in radians in [0, PI), rounded to 7 places. Example:
    ''' direction (0.7071, 0.7071) gives 0.7853982. Opposite directions share a key, while slopes
    ''' +m and -m do not. A vertical direction yields 1.5707963.
    ''' </summary>
    Public Function Vector2Angle(vector As UnitVector2d) As Double

        Dim angleValue As Double = Math.Atan2(vector.Y, vector.X)

        If angleValue < 0 Then
            angleValue += Math.PI
        End If

        angleValue = Math.Round(angleValue, 7)

        ' Example of the fold: direction (-1, 0.0000000001) has an atan2 just under PI, which
        ' rounds to 3.1415927 and so becomes 0, grouping it with horizontal lines.
        If angleValue >= Math.Round(Math.PI, 7) Then
            angleValue = 0
        End If

        Return angleValue

    End Function

    ''' <summary>
    ''' Uses exact coordinate equality, which matches because the hull points come from the same
    ''' StartPoint and EndPoint values of these curves.
    ''' </summary>
    Friend Function ContainsCurve(points As List(Of Point2d), curve As DrawingCurve)

        Dim startPointOnHull As Boolean = False
        Dim endPointOnHull As Boolean = False

        For Each point In points
            If ComparePoint(curve.StartPoint, point) Then
                startPointOnHull = True
            End If

            If ComparePoint(curve.EndPoint, point) Then
                endPointOnHull = True
            End If
        Next

        Return startPointOnHull And endPointOnHull
    End Function

    Friend Function ComparePoint(v1 As Point2d, v2 As Point2d) As Boolean

        If Equals(v1.X, v2.X) And Equals(v1.Y, v2.Y) Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Z component of (A-O)×(B-O): positive for a counter-clockwise turn O→A→B, negative for
    ''' clockwise, zero when collinear. Example: O(0,0), A(1,0), B(1,1) gives 1.
    ''' </summary>
    Friend Function cross(O As Point2d, A As Point2d, B As Point2d) As Double
        Return (A.X - O.X) * (B.Y - O.Y) - (A.Y - O.Y) * (B.X - O.X)
    End Function

    ''' <summary>
    ''' Monotone-chain hull: sorts by X then Y, builds the lower hull left to right and the upper
    ''' hull right to left, and returns the vertices counter-clockwise without repeating the first.
    ''' Nothing returns Nothing, and a list of zero or one point is returned as is.
    ''' </summary>
    Friend Function GetConvexHull(points As List(Of Point2d)) As List(Of Point2d)

        If points Is Nothing Then Return Nothing
        If points.Count <= 1 Then Return points

        Dim n As Integer = points.Count()

        Dim k As Integer = 0

        ' Pre-filled with 2n Nothing slots so indexes can be assigned directly; k counts the slots
        ' in use.
        Dim hull As New List(Of Point2d)(New Point2d(2 * n - 1) {})

        points.Sort(Function(a, b)
                        If a.X <> b.X Then
                            Return a.X.CompareTo(b.X)
                        Else
                            Return a.Y.CompareTo(b.Y)
                        End If
                    End Function)

        For i As Integer = 0 To n - 1

            While k >= 2 AndAlso cross(hull(k - 2), hull(k - 1), points(i)) <= 0
                k -= 1
            End While

            ' Increment raises k and returns the new value, and k - 1 is then read after the
            ' increment, so Min selects the old k. Example: with k = 2 the point lands in hull(2)
            ' and k becomes 3.
            hull(System.Math.Min(System.Threading.Interlocked.Increment(k), k - 1)) = points(i)

        Next

        ' t marks where the upper pass begins, so popping never removes lower-hull vertices. The
        ' pass starts at n-2 because the rightmost point already ends the lower hull.
        Dim t As Integer = k + 1
        For i As Integer = n - 2 To 0 Step -1
            While k >= t AndAlso cross(hull(k - 2), hull(k - 1), points(i)) <= 0
                k -= 1
            End While

            hull(System.Math.Min(System.Threading.Interlocked.Increment(k), k - 1)) = points(i)

        Next

        ' The upper pass ends by re-adding the first sorted point, so the last slot repeats
        ' hull(0) and is dropped. Example: four square corners end with k = 5 and return four
        ' vertices.
        Return hull.Take(k - 1).ToList()
    End Function

    ''' <summary>
    ''' Returns a Y two sheet units past the view's bottom edge when the label is at or above the
    ''' view centre, otherwise two units past the top edge, rounded to one decimal. Example: centre
    ''' Y 15, height 10, label above gives 8.0. Any exception yields 0.
    ''' </summary>
    Friend Function f_Draw_Dims_Y_Placement_Value(ByVal oView As DrawingView) As Double
        Try
            If IsLabelAbove(oView.Label, oView.Position.Y) Then
                f_Draw_Dims_Y_Placement_Value = Math.Round(oView.Position.Y - oView.Height / 2 - 2, 1)
            Else
                f_Draw_Dims_Y_Placement_Value = Math.Round(oView.Position.Y + oView.Height / 2 + 2, 1)
            End If
            Exit Function
        Catch
            Err.Clear()
        End Try

        f_Draw_Dims_Y_Placement_Value = 0
    End Function

    Private Function IsLabelAbove(label As DrawingViewLabel, positionY As Double) As Boolean
        If label.Position.Y >= positionY Then
            Return True
        End If

        Return False
    End Function

#End Region
#End Region
End Class
