' Helpers that work on Inventor drawing curves, geometry intents and drawing notes: they classify
' curves (hidden, from a sketch, bend edge), switch segment visibility, build point intents on a
' sheet and pick, sort or thin out intents by side or corner. Nearly every helper catches its own
' exceptions with Err.Clear and returns a fallback (False, Nothing or a -1 enum), so callers must
' check results rather than rely on exceptions. Outer intents flow from a view to its parent sheet
' and its curves, then through IntentListFromDCurves (which uses AddCurveIntent and
' IntentIsOnCurve), then through GetAllPointsOnSide for each requested side. SortByCorner and
' GetDistinctByCorner call each other, but the inner call always passes oDistinct False, so the
' recursion stops after one level.
Imports System.Runtime.InteropServices
Imports Inventor

Partial Friend Class InventorHelpers


    ''' <summary>
    ''' Gives True only when no segment is visible-style; a curve with zero segments also gives True
    ''' because the loop never runs, and any exception gives False.
    ''' </summary>
    Friend Function f_DrawCurves_IsHiddenLine(ByVal oDrawCurve As DrawingCurve) As Boolean
        Try
            For Each tSegments As DrawingCurveSegment In oDrawCurve.Segments
                If tSegments.HiddenLine = False Then Return False
            Next
            Return True
        Catch
            Err.Clear()
        End Try
        Return False
    End Function


    ''' <summary>
    ''' Each segment gets the same flag; if one segment throws, the segments already changed keep
    ''' the new value and False is returned.
    ''' </summary>
    Friend Function f_DrawCurves_DCurve_Visible(ByRef oDCurve As DrawingCurve, ByVal oVisible As Boolean) As Boolean
        Try
            For Each sCurveSegment As DrawingCurveSegment In oDCurve.Segments
                sCurveSegment.Visible = oVisible
            Next
            Return True
        Catch
            Err.Clear()
        End Try
        Return False
    End Function

    ''' <summary>
    ''' A curve without model geometry, or with a parent lacking Type, throws here and ends as
    ''' False.
    ''' </summary>
    Friend Function f_DrawCurves_DCurve_IsFromSketch(ByVal oDrawCurve As DrawingCurve) As Boolean
        Try
            If oDrawCurve.ModelGeometry.Parent.Type = ObjectTypeEnum.kPlanarSketchObject Then Return True
        Catch
            Err.Clear()
        End Try
        Return False
    End Function


    ''' <summary>
    ''' Returns the EdgeType of the DrawingCurve
    ''' [#113591#] 
    ''' </summary>
    Friend Function f_DrawCurve_EdgeType(ByVal oDC As DrawingCurve) As DrawingEdgeTypeEnum
        Try
            Return oDC.EdgeType
        Catch
            Err.Clear()
        End Try
        ' The -1 cast is the failure marker, so callers can tell a failed lookup from a real edge
        ' type by comparing against -1.
        Return CType(-1, DrawingEdgeTypeEnum)
    End Function


    ''' <summary>
    ''' Gets all DrawingEdgeTypeEnums which are defined as BEnd EdgeTypes. Basically all Edges with a curvature
    ''' </summary>
    Friend Function f_DrawCurve_BendEdgeTypeEnums() As List(Of DrawingEdgeTypeEnum)
        Try
            Dim tDEdgeTypeE As New List(Of DrawingEdgeTypeEnum)
            ' A fresh list is built on every call, so a caller may change the returned list
            ' without affecting later calls.
            f_List_AddRange(tDEdgeTypeE, {DrawingEdgeTypeEnum.kBendCurve, DrawingEdgeTypeEnum.kFlatlyBendArea})
            Return tDEdgeTypeE
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' [#113591#] 
    ''' </summary>
    Friend Function f_DrawCurve_IsBEndCurve(ByVal oDC As DrawingCurve) As Boolean
        Try
            Dim tBendEnums As List(Of DrawingEdgeTypeEnum) = f_DrawCurve_BendEdgeTypeEnums()
            ' The edge type, including the -1 failure marker, is checked against the two bend
            ' members only.
            Return f_List_Contains(tBendEnums, f_DrawCurve_EdgeType(oDC))
        Catch
            Err.Clear()
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Geometry is returned as Object; callers here assign it to DrawingCurve, so geometry of
    ''' another type fails in the caller's own Try block.
    ''' </summary>
    Friend Function f_Sheet_GeometryIntent_REFDrawCurve(ByVal oEntity As GeometryIntent) As Object

        Try
            Return oEntity.Geometry
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    Friend Function f_Sheet_GeometryIntent_REFDView(ByVal oEntity As GeometryIntent) As DrawingView

        Try
            Dim tDCurve As DrawingCurve = f_Sheet_GeometryIntent_REFDrawCurve(oEntity)
            If tDCurve Is Nothing Then Return Nothing
            ' The parent of a drawing curve is the drawing view that owns it.
            Return tDCurve.Parent
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Leaving oIntent as Nothing passes no intent, letting the sheet choose how the geometry is
    ''' referenced.
    ''' </summary>
    Friend Function f_Sheet_GeometryIntent_CreateGeometryIntent(ByVal oTSheet As Sheet, ByVal oGeometry As Object, Optional ByVal oIntent As Object = Nothing) As GeometryIntent
        Try
            Return oTSheet.CreateGeometryIntent(oGeometry, oIntent)
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    Friend Function f_Sheet_GeometryIntent_PointOnSheet(ByVal oGeometryIntent As Object) As Point2d
        Try
            ' The property is read late-bound, so any object exposing PointOnSheet works; others
            ' throw and give Nothing.
            Return oGeometryIntent.PointOnSheet
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns a List of all Outermost Points of a DView Based on the given List of Enum_Sides. If none are given it will return all points.
    ''' </summary>
    Friend Function f_Sheet_GeometryIntent_OuterGeometryIntents(ByVal oDView As DrawingView, Optional ByVal oEnum_Sides As List(Of Enum_Side) = Nothing) As List(Of GeometryIntent)
        Try
            Dim tTSheet As Sheet = f_Sheet_View_Parent(oDView)
            Dim tCurves As List(Of DrawingCurve) = f_Sheet_VIEW_DrawCurves(Of DrawingCurve)(oDView)
            Dim tIntents As List(Of GeometryIntent) = f_Sheet_GeometryIntent_IntentListFromDCurves(tTSheet, tCurves)
            ' A view with no usable intents yields Nothing, not an empty list.
            If f_List_CheckListIsNothingOrEmpty(tIntents) Then Return Nothing
            ' No sides given means every Enum_Side value is used.
            If f_List_CheckListIsNothingOrEmpty(oEnum_Sides) Then oEnum_Sides = f_Enum_GetEnumValues(Of Enum_Side)()

            Dim tOuterIntents As New List(Of GeometryIntent)
            ' A point extreme on two sides, such as one that is both leftmost and topmost, is
            ' added once per side, so the result can hold duplicates.
            For Each sSide As Enum_Side In oEnum_Sides
                Dim tSideIntent As List(Of GeometryIntent) = f_Sheet_GeometryIntent_GetAllPointsOnSide(tIntents, sSide)
                If Not f_List_CheckListIsNothingOrEmpty(tSideIntent) Then f_List_AddRange(tOuterIntents, tSideIntent)
            Next
            Return tOuterIntents
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Gets the outermost Points (GeometryIntents) of the given List on the given Side.
    ''' </summary>
    Friend Function f_Sheet_GeometryIntent_GetAllPointsOnSide(ByVal intents As List(Of GeometryIntent), ByVal oSide As Enum_Side) As List(Of GeometryIntent)
        Try
            Dim tCoordinate As Double
            If f_List_CheckListIsNothingOrEmpty(intents) Then Return Nothing
            Dim oQualifyingGeometry As List(Of GeometryIntent)
            Select Case oSide
                Case Enum_Side.Left
                    ' Top takes the largest Y and Bottom the smallest Y, matching a sheet whose Y
                    ' grows upward.
                    tCoordinate = intents.Min(Function(i As GeometryIntent) i.PointOnSheet.X)
                Case Enum_Side.Right
                    tCoordinate = intents.Max(Function(i As GeometryIntent) i.PointOnSheet.X)
                Case Enum_Side.Top
                    tCoordinate = intents.Max(Function(i As GeometryIntent) i.PointOnSheet.Y)
                Case Enum_Side.Bottom
                    tCoordinate = intents.Min(Function(i As GeometryIntent) i.PointOnSheet.Y)
            End Select
            ' Matching uses exact equality: for Left with points (0,0), (0,5) and (3,2) the
            ' minimum X is 0 and both of the first two are returned, but a point at X 0.0000001
            ' would not be. One intent with no PointOnSheet makes Min throw, so the whole call
            ' returns Nothing.
            oQualifyingGeometry = f_List_Where(intents, Function(i As GeometryIntent) If(oSide = Enum_Side.Left Or oSide = Enum_Side.Right, i.PointOnSheet.X, i.PointOnSheet.Y) = tCoordinate)
            Return oQualifyingGeometry
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function


    ''' <summary>
    ''' Gets all Intents of any DrawingCurve within a given List of DrawCurves (Start and Endpoints, for arcs and circles also the Center and the circular Points)
    ''' </summary>
    Friend Function f_Sheet_GeometryIntent_IntentListFromDCurves(ByVal oTsheet As Sheet, ByVal oListOfCircleCurves As Object) As List(Of GeometryIntent)
        Try
            Dim tIntentList As New List(Of GeometryIntent)
            Dim tProjectedType As Curve2dTypeEnum
            ' The list is read late-bound, so any collection with Count that enumerates
            ' DrawingCurve items is accepted.
            Dim tMaxCount As Integer = oListOfCircleCurves.Count
            Dim tCount As Integer = 0
            For Each tDrawCurve As DrawingCurve In oListOfCircleCurves
                ' This inner Try lets one failing curve skip its remaining intents while the loop
                ' carries on with the next curve.
                Try
                    ' Progress is reported before tCount is raised, so the first curve shows 0 of
                    ' tMaxCount.
                    f_StatusBar(f_String_StatusBar_ProcentToText(String.Empty, tCount, tMaxCount, 0))
                    tProjectedType = tDrawCurve.ProjectedCurveType
                    Select Case tProjectedType
                        Case Curve2dTypeEnum.kLineCurve2d, Curve2dTypeEnum.kLineSegmentCurve2d
                            ' Straight curves only get their two end points, added without the
                            ' on-curve check.
                            Call AddCurveIntent(oTsheet, tDrawCurve, tIntentList, PointIntentEnum.kEndPointIntent, False)
                            Call AddCurveIntent(oTsheet, tDrawCurve, tIntentList, PointIntentEnum.kStartPointIntent, False)
                        Case Curve2dTypeEnum.kCircleCurve2d, Curve2dTypeEnum.kCircularArcCurve2d, Curve2dTypeEnum.kEllipseFullCurve2d, Curve2dTypeEnum.kEllipticalArcCurve2d
                            ' Centers are added only for full circles or bend center lines, so
                            ' arcs and ellipses of other edge types contribute no center.
                            If tDrawCurve.ProjectedCurveType = Curve2dTypeEnum.kCircleCurve2d Or tDrawCurve.EdgeType = DrawingEdgeTypeEnum.kBendCenterLine Then Call AddCurveIntent(oTsheet, tDrawCurve, tIntentList, PointIntentEnum.kCenterPointIntent, False)
                            ' The four circular extreme points are checked against the curve
                            ' because on an arc such a point can fall outside the drawn part.
                            Call AddCurveIntent(oTsheet, tDrawCurve, tIntentList, PointIntentEnum.kCircularLeftPointIntent, True)
                            Call AddCurveIntent(oTsheet, tDrawCurve, tIntentList, PointIntentEnum.kCircularRightPointIntent, True)
                            Call AddCurveIntent(oTsheet, tDrawCurve, tIntentList, PointIntentEnum.kCircularTopPointIntent, True)
                            Call AddCurveIntent(oTsheet, tDrawCurve, tIntentList, PointIntentEnum.kCircularBottomPointIntent, True)
                            Call AddCurveIntent(oTsheet, tDrawCurve, tIntentList, PointIntentEnum.kEndPointIntent, False)
                            Call AddCurveIntent(oTsheet, tDrawCurve, tIntentList, PointIntentEnum.kStartPointIntent, False)
                    End Select
                Catch
                    Err.Clear()
                End Try
                tCount += 1
            Next
            Return tIntentList
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' An intent is discarded when it has no sheet point or, if asked, when it does not lie on its
    ''' curve; only accepted intents are added to oIntentList.
    ''' </summary>
    Private Function AddCurveIntent(ByRef oTSheet As Sheet, ByVal oDrawCurve As DrawingCurve, ByVal oIntentList As List(Of GeometryIntent), ByVal oIntentType As Object, ByVal oCheckOnCurve As Boolean) As GeometryIntent
        Try
            Dim tGInt As GeometryIntent = oTSheet.CreateGeometryIntent(oDrawCurve, oIntentType)
            If tGInt.PointOnSheet Is Nothing Then Return Nothing
            If oCheckOnCurve AndAlso Not f_Sheet_GeometryIntent_IntentIsOnCurve(tGInt) Then Return Nothing
            f_List_Add(oIntentList, tGInt, False)
            Return tGInt
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    Friend Function f_Sheet_GeometryIntent_IntentIsOnCurve(ByVal intent As GeometryIntent) As Boolean
        Try
            Dim tDCurve As DrawingCurve = f_Sheet_GeometryIntent_REFDrawCurve(intent)
            Dim tPoint2d As Point2d = f_Sheet_GeometryIntent_PointOnSheet(intent)
            ' The sheet point's X and Y are handed to the evaluator helper as a two-element array,
            ' and its result, converted to Boolean, is the answer.
            Dim tParamArray(1) As Double
            tParamArray(0) = tPoint2d.X
            tParamArray(1) = tPoint2d.Y
            Return f_DrawCurve_Evaluator2D_GetParamAtPoint(tDCurve, tParamArray, Nothing, Nothing, Nothing, Nothing)
        Catch
            Err.Clear()
        End Try
        Return False
    End Function

    Private Function SortByCorner(ByVal oIntents As List(Of GeometryIntent), ByVal oCorner As Enum_Corner, ByVal oVerticalFirst As Boolean, ByVal oDistinct As Boolean) As List(Of GeometryIntent)
        ' Two rules are built, a primary and a secondary key; the flag given to each is True for a
        ' left corner on the X rule and for a bottom corner on the Y rule.
        Dim tRul As New List(Of SortRule(Of GeometryIntent))

        Dim tLeft As Boolean = oCorner = Enum_Corner.BottomLeft Or oCorner = Enum_Corner.TopLeft
        Dim tBottom As Boolean = oCorner = Enum_Corner.BottomLeft Or oCorner = Enum_Corner.BottomRight

        Dim sign As Integer = 3 'comparing type one round position is not the same as rounded one: e.g current 1.02 and newer one: 1.01661 so that filteres does not work!
        If oVerticalFirst Then
            tRul.Add(New SortRule(Of GeometryIntent)(Function(gi As GeometryIntent) Math.Round(gi.PointOnSheet.Y, sign), tBottom))
            tRul.Add(New SortRule(Of GeometryIntent)(Function(gi As GeometryIntent) Math.Round(gi.PointOnSheet.X, sign), tLeft))
        Else
            tRul.Add(New SortRule(Of GeometryIntent)(Function(gi As GeometryIntent) Math.Round(gi.PointOnSheet.X, sign), tLeft))
            tRul.Add(New SortRule(Of GeometryIntent)(Function(gi As GeometryIntent) Math.Round(gi.PointOnSheet.Y, sign), tBottom))
        End If

        ' Keys are rounded to three decimals, so coordinates such as 1.0204 and 1.0196 tie at 1.02
        ' and the secondary key decides their order.
        Dim tMostOutSide As List(Of GeometryIntent) = f_List_Sort_Universal(oIntents, tRul).ToList 'first Step--> sorted list


        If Not oDistinct OrElse tMostOutSide.Count = 0 Then Return tMostOutSide
        ' The distinct step re-sorts with oDistinct False, so this pair of calls ends after one
        ' more sort.
        Return GetDistinctByCorner(tMostOutSide, oCorner, oVerticalFirst)
    End Function

    ''' <summary>
    ''' Keeps only the first intent of each run sharing the same rounded primary coordinate (Y when
    ''' vertical-first, otherwise X).
    ''' </summary>
    Private Function GetDistinctByCorner(ByVal oIntents As List(Of GeometryIntent), ByVal oCorner As Enum_Corner, ByVal oVerticalFirst As Boolean) As List(Of GeometryIntent)
        Dim tList As New List(Of GeometryIntent)
        Dim tGI As GeometryIntent
        Dim sign As Integer = 3

        Dim tMostOutSide As List(Of GeometryIntent) = SortByCorner(oIntents, oCorner, oVerticalFirst, False)
        If tMostOutSide.Count = 0 Then Return tList
        ' The start value lets the first intent through unless its rounded coordinate is exactly
        ' -999999.
        Dim tLast As Double = -999999
        Dim tCurrent As Double
        For Each tGI In tMostOutSide
            tCurrent = CDbl(Math.Round(If(oVerticalFirst, tGI.PointOnSheet.Y, tGI.PointOnSheet.X), sign))
            ' Example: rounded Y values 1.02, 1.02, 2.5 keep the first and third intents only.
            If tCurrent <> tLast Then tList.Add(tGI) : tLast = tCurrent
        Next
        Return tList
    End Function

    Friend Function f_GeometryIntent_GetFilteredIntentsBySide(ByVal intents As IEnumerable(Of GeometryIntent), ByVal side As Enum_Side) As List(Of GeometryIntent)
        ' Null intents and intents without a sheet point are dropped first, so the sorts below
        ' never meet a missing point.
        Dim filteredList As List(Of GeometryIntent) = intents.Where(Function(gi) gi IsNot Nothing AndAlso gi.PointOnSheet IsNot Nothing).ToList()
        If filteredList.Count = 0 Then Return New List(Of GeometryIntent)
        Dim filteredAndSorted As List(Of GeometryIntent)
        Select Case side
            Case Enum_Side.Left
                filteredAndSorted = filteredList.OrderBy(Function(i) i.PointOnSheet.X).ThenBy(Function(i) i.PointOnSheet.Y).ToList()
            Case Enum_Side.Right
                filteredAndSorted = filteredList.OrderByDescending(Function(i) i.PointOnSheet.X).ThenBy(Function(i) i.PointOnSheet.Y).ToList()
            Case Enum_Side.Bottom
                filteredAndSorted = filteredList.OrderBy(Function(i) i.PointOnSheet.Y).ThenBy(Function(i) i.PointOnSheet.X).ToList()
            Case Enum_Side.Top
                filteredAndSorted = filteredList.OrderByDescending(Function(i) i.PointOnSheet.Y).ThenBy(Function(i) i.PointOnSheet.X).ToList()
        End Select
        Dim oList As New List(Of GeometryIntent)
        Dim tCurrent As GeometryIntent
        Dim tPropVal As Double
        Dim tLastPropVal As Double = -9999.99
        ' Points closer than 0.05 along the side's direction to the last kept point are dropped.
        Dim incr As Double = 0.05
        For Each tCurrent In filteredAndSorted
            If side = Enum_Side.Left Or side = Enum_Side.Right Then
                tPropVal = tCurrent.PointOnSheet.Y
            Else
                tPropVal = tCurrent.PointOnSheet.X
            End If
            ' Example for Left: points (0,0), (0,0.03), (0,1) sort by X then Y; Y 0 is kept, 0.03
            ' is within 0.05 and dropped, 1 is kept. The comparison is with the last kept point,
            ' not the previous point, so a slow chain of small steps still yields a kept point
            ' every time the gap passes 0.05.
            If Math.Abs(tPropVal - tLastPropVal) > incr Then
                oList.Add(tCurrent)
                tLastPropVal = tPropVal
            End If
        Next
        Return oList
    End Function

    ''' <summary>
    ''' Removes all DrawingNotes and its Copies
    ''' </summary>
    Friend Sub S_Sheet_Remove_DrawingNotes(ByRef oTSheet As Sheet, Optional ByVal onlySick As Boolean = False)
        ' Each note has its own Try block, so one failed delete does not stop the rest; with
        ' onlySick True only notes judged unattached are deleted.
        For Each tDNote As DrawingNote In oTSheet.DrawingNotes
            Try
                If onlySick AndAlso IsNoteAttached(tDNote) Then Continue For
                tDNote.Delete()
            Catch
                Err.Clear()
            End Try
        Next
    End Sub

    Private Function IsNoteAttached(ByVal tDNote As DrawingNote) As Boolean
        Try
            ' Note copies always count as attached, so they are never deleted when onlySick is
            ' True.
            If tDNote.Type = ObjectTypeEnum.kDrawingNoteCopyObject Then Return True
            Select Case tDNote.Type
                Case ObjectTypeEnum.kDrawingSpotfaceNoteObject, ObjectTypeEnum.kDrawingSymbolNoteObject
                    ' Spotface and symbol notes report attachment themselves through a late-bound
                    ' property.
                    Return CObj(tDNote).IsNoteAttachedToGeometry
            End Select

            ' Other notes count as unattached only when the geometry lookup returns Nothing.
            If f_Sheet_Notes_attached_Geometery(tDNote) Is Nothing Then Return False
        Catch
            Err.Clear()
        End Try
        ' Any exception also lands here, so a note whose state cannot be read is treated as
        ' attached and kept.
        Return True
    End Function


End Class
