Imports Inventor

Partial Friend Class InventorHelpers


#Region "Public (Drawing) Curves"

'Not in the HELP of INVENTOR (Also not shown on IDE)
'Back Diameter02 Half sectional (41848) | Half sectional = 82691
' 1907 in case of a DrawingCurve on a NON sheet wide view | 1906 in case of a DrawingCurve SKETCH
' 82695 = SELECTION FAILS
' 82696 | Right mouse click no success | This is a Eyebolt

Friend Function f_DrawingCurve_EdgeType(oDC As Object) As DrawingEdgeTypeEnum

    'Public Property EdgeType() As Inventor.DrawingEdgeTypeEnum
    '    http://www.inventoronline.com/sdk/ref/Inventor~DrawingCurve~EdgeType.html

    Try
        ' Late bound on Object, so any object without an EdgeType member lands in the Catch.
        ' Callers get -1 as the failure marker instead of an exception.
        Return oDC.EdgeType()
    Catch
        Err.Clear()
    End Try
    Return -1

End Function



Friend Function f_DrawCurve_Evaluator2D(oDrawingCurve As DrawingCurve) As Curve2dEvaluator

    'Public Property Evaluator() As Inventor.Curve2dEvaluator
    'http://www.inventoronline.com/sdk/ref/Inventor~Curve2d~Evaluator.html
    Try
        ' Returns Nothing on any failure, so callers test for Nothing instead of catching.
        Return oDrawingCurve.Evaluator2D
    Catch
        Err.Clear()
    End Try
    Return Nothing

End Function

Friend Function f_DrawCurve_Evaluator2D_GetEndPoints( _
                                 ByRef oStartPoint As Point2d,
                                 ByRef oEndPoint As Point2d, _
                                 Optional oDrawingCurve As DrawingCurve = Nothing, _
                                 Optional oCurve2dEvaluator As Curve2dEvaluator = Nothing) As Boolean

    'Call Method: Inventor.Curve2dEvaluator.GetEndPoints() To OBTAIN StartPoint And EndPoint
    'http://www.inventoronline.com/sdk/ref/Inventor~Curve2dEvaluator~GetEndPoints.html
    Try

        ' An evaluator passed in takes precedence, and the drawing curve is only read when none is
        ' given. Either argument may be Nothing, but not both.
        If oCurve2dEvaluator Is Nothing Then
            oCurve2dEvaluator = f_DrawCurve_Evaluator2D(oDrawingCurve)
        End If

        ' On this early False return the ByRef points keep whatever the caller passed in.
        If oCurve2dEvaluator Is Nothing Then Return False

        ' Dim (1) gives two elements, because VB bounds are upper bounds. GetEndPoints fills index
        ' 0 with x and index 1 with y.
        Dim oTStartPoint(1) As Double    ' 0 ...
        Dim oTEndPoint(1) As Double     '   ... x,y

        oCurve2dEvaluator.GetEndPoints(oTStartPoint, oTEndPoint)

        oStartPoint = f_Points_CreatePoint2D(oTStartPoint(0), oTStartPoint(1))
        oEndPoint = f_Points_CreatePoint2D(oTEndPoint(0), oTEndPoint(1))

        Return True

    Catch
        Err.Clear()
    End Try
    Return False

End Function

Friend Function f_DrawCurve_Evaluator2D_GetParamAtPoint(oDCurve As DrawingCurve, ByRef oPoints() As Double,
                                   Optional ByRef oGuessParams() As Double = Nothing,
                                   Optional ByRef oMaxDeviations() As Double = Nothing,
                                   Optional ByRef oParams() As Double = Nothing,
                                   Optional ByRef oSolTypes() As SolutionNatureEnum = Nothing) As Boolean

    'Description
    ' Given a point, return the closest parameter. Point must be on, or extremely close to, the curve.
    ' The parameter returned will be the closest parameter to the GuessParams. You must supply one guess for each of the incoming positions: the method does not check - it will crash if the ith guess is missing.
    'Call
    ' http://www.inventoronline.com/sdk/ref/Inventor~Curve2dEvaluator~GetParamAtPoint.html
    'By
    ' Dim oDCurve As DrawCurve = oSheet.DrawingCurves.Item(1)
    ' f_DrawCurve_Evaluator2D_GetParamAtPoint(oDCurve,ByRef oTMP, oTParams)
    'Parameter
    ' oGuessParams: For each incoming query point, an associated guess for the point parameter value. If there is only one entry in GuessParams, it is used for all the incoming query points.
    ' oSolTypes The SolutionTypes for each point

    'Notes
    ' Usage note
    '  The method returns true for all query points. However, if one or more of the query points is not on the curve, the closest approximation is returned In GuessParams and the corresponding SolTypes parameter is set To kPathEndPointSolution or kNotOnCurveSolution.

    Try

        ' The points are required. The optional ByRef arrays are replaced when Nothing or empty,
        ' and the caller reads the filled params and solution types back through them.
        If f_Array_IsNothingOrEmpty(oPoints) Then Return False
        If f_Array_IsNothingOrEmpty(oGuessParams) Then oGuessParams = f_Array_CreateNewArray(Of Double)()
        If f_Array_IsNothingOrEmpty(oMaxDeviations) Then oMaxDeviations = f_Array_CreateNewArray(Of Double)()
        If f_Array_IsNothingOrEmpty(oParams) Then oParams = f_Array_CreateNewArray(Of Double)()
        If f_Array_IsNothingOrEmpty(oSolTypes) Then oSolTypes = f_Array_CreateNewArray(Of SolutionNatureEnum)()

        oDCurve.Evaluator2D.GetParamAtPoint(oPoints, oGuessParams, oMaxDeviations, oParams, oSolTypes)

        Return True

    Catch
        Err.Clear()
    End Try
    Return False

End Function

Friend Function f_DrawCurves_DC_MG_ContainingOccurrence(oTDrawCurve As DrawingCurve) As Object
    'Public ReadOnly Property ContainingOccurrence() As Inventor.ComponentOccurrence
    'http://www.inventoronline.com/sdk/ref/Inventor~BasicTopologyProxy~ContainingOccurrence.html
    Try
        Dim oEdgeProxy As Object = f_DrawCurves_DrawCurve_ModelGeometry(oTDrawCurve)
        If oEdgeProxy Is Nothing Then Return Nothing

        ' ModelGeometry that is not a proxy has no ContainingOccurrence. The late-bound call then
        ' throws and the result is Nothing.
        Return oEdgeProxy.ContainingOccurrence

    Catch
        Err.Clear()
    End Try
    Return Nothing

End Function

Friend Function f_DrawCurves_DrawCurve_ModelGeometry(oTDrawCurve As DrawingCurve) As Object
    'Returns a model edge corresponding To this drawing curve if one exists | e.g. Inventor.BasicTopologyProxy

    '    Public ReadOnly Property ModelGeometry() As Object
    'http://www.inventoronline.com/sdk/ref/Inventor~DrawingCurve~ModelGeometry.html
    Try
        Return oTDrawCurve.ModelGeometry
    Catch
        Err.Clear()
    End Try
    Return Nothing

End Function

Friend Function f_DrawCurves_DrawCurve_ModelEdge(oTEdgeProxy As Object) As Object
    'Returns ModelEdge(oTEdgeProxy.ModelEdge)

    '    Public ReadOnly Property ModelEdge() As Inventor.Edge
    'http://www.inventoronline.com/sdk/ref/Inventor~BasicTopologyProxy~ModelEdge.html
    Try
        Return oTEdgeProxy.ModelEdge
    Catch
        Err.Clear()
    End Try
    Return Nothing

End Function

Friend Function f_DrawCurves_DrawCurve_EdgeRefSurfaceBody(oTEdge As Object) As Object

    'Public ReadOnly Property ReferencedSurfaceBody() As Inventor.SurfaceBody
    'http://www.inventoronline.com/sdk/ref/Inventor~Edge~ReferencedSurfaceBody.html
    Try
        Return oTEdge.ReferencedSurfaceBody
    Catch
        Err.Clear()
    End Try
    Return Nothing

End Function

Friend Function f_DrawCurves_ModelGeometry(oTDrawCurve As DrawingCurve) As Object
    Try

        Return oTDrawCurve.ModelGeometry

    Catch
        Err.Clear()
    End Try
    Return Nothing

End Function

''' <summary>
''' True only when every curve is a circle or arc whose centre matches the first curve's centre. An
''' empty collection makes Item(1) throw and gives False; a single circle or arc gives True.
''' </summary>
Friend Function f_DrawCurves_CircleArcOrCurve_HasTheSameCenterPoint(oTDrawCurves As ObjectCollection) As Boolean

    Try

        Dim oFirstDCurve As DrawingCurve = oTDrawCurves.Item(1)
        Dim oSearchCenterPoint As Point2d = Nothing

        If oFirstDCurve.ProjectedCurveType = Curve2dTypeEnum.kCircleCurve2d Or _
           oFirstDCurve.ProjectedCurveType = Curve2dTypeEnum.kCircleArcCurve2d Then
            oSearchCenterPoint = oFirstDCurve.CenterPoint
        End If
        If oSearchCenterPoint Is Nothing Then Return False

        For Each oDCurve As DrawingCurve In oTDrawCurves

            ' The first curve is skipped by reference so it is not compared with itself.
            If oDCurve Is oFirstDCurve Then Continue For

            If oDCurve.ProjectedCurveType = Curve2dTypeEnum.kCircleCurve2d Or _
               oDCurve.ProjectedCurveType = Curve2dTypeEnum.kCircleArcCurve2d Then

                If f_Points_2PointsAreTheSame(oSearchCenterPoint, oDCurve.CenterPoint, 6) Then
                    Continue For
                Else
                    Return False
                End If

            Else
                ' Any non-circular curve in the collection makes the whole test False.
                Return False
            End If

        Next

        Return True

    Catch
        Err.Clear()
    End Try
    Return False


End Function

Friend Function f_DrawCurves_Segment(oTDrawCurve As DrawingCurve, Optional oItemNr As Integer = 1) As DrawingCurveSegment

    'http://www.inventoronline.com/sdk/ref/Inventor~DrawingCurveSegments~Item(da029e54-9502-0d75-9cf2-1a7a883a6bf6)(Pos)_IV0_DrawingCurveSegments_Item.html
    Try
        ' Item is 1-based, so the default of 1 is the first segment. An index out of range gives
        ' Nothing.
        Return oTDrawCurve.Segments.Item(oItemNr)
    Catch
        Err.Clear()
    End Try
    Return Nothing

End Function

Friend Function f_DrawCurves_Segment_ParentDrawingCurve(oDrawingCurveSegment As DrawingCurveSegment) As DrawingCurve
    'Public ReadOnly Property Parent() As Object
    'http://www.inventoronline.com/sdk/ref/Inventor~DrawingCurve~Parent.html

    Try
        Return oDrawingCurveSegment.Parent
    Catch
        Err.Clear()
    End Try
    Return Nothing

End Function
Friend Function f_DrawCurves_Segment_Geometry(oTDrawCurve As DrawingCurve) As Object
    ' Descriptions:
    ' Returns Circle OR CircleArc Object | You find the Method in the .html

    'Call: Circle | Inventor Interface Reference
    'Public Property Geometry() As Inventor.Circle
    'http://www.inventoronline.com/sdk/ref/Inventor~Circle~Geometry.html

    Try
        ' Only the first segment's geometry is read, so a curve with several segments reports just
        ' that one.
        Return f_DrawCurves_Segment(oTDrawCurve).Geometry
    Catch
        Err.Clear()
    End Try
    Return Nothing

End Function

#Region "Sorting & Filtering"

''' <summary>
''' T must convert to DrawingCurve for f_DrawingCurve_Radius. Curves whose radius fails get -1 and
''' sort last when descending, first when ascending. A failing conversion aborts the sort and
''' returns Nothing.
''' </summary>
Friend Function f_DrawingCurve_Radius_Sorted(Of T)(oListOfCircularAndCirleArcs As List(Of T), Optional OrderByDescending As Boolean = True) As List(Of T)
    Try
        If OrderByDescending Then
            Return oListOfCircularAndCirleArcs.OrderByDescending(Function(a As T) f_DrawingCurve_Radius(a)).ToList()
        Else
            Return oListOfCircularAndCirleArcs.OrderBy(Function(a As T) f_DrawingCurve_Radius(a)).ToList()
        End If
    Catch
        Err.Clear()
    End Try
    Return Nothing
End Function

Friend Function f_DrawingCurve_Radius(oDC As DrawingCurve) As Double

    Try
        Return f_DrawCurves_Segment_Geometry(oDC).Radius()
    Catch
        Err.Clear()
    End Try
    ' -1 marks failure, e.g. a line segment whose geometry has no Radius.
    Return -1

End Function

Friend Function f_DrawCurve_CurveLength(oDC As Object) As Double

    Try

        ' Only line segments get a length. Every other type gives -1, which differs from the 0
        ' that f_DrawCurve_Length returns when it finds no segment.
        If CType(oDC.ProjectedCurveType, Curve2dTypeEnum) = Curve2dTypeEnum.kLineSegmentCurve2d Then
            Return f_DrawCurve_Length(oDC)
        End If

    Catch
    End Try
    Return -1
End Function

Friend Function f_DrawCurve_CenterPoint(oDC As Object) As Point2d

    Try
        Return oDC.CenterPoint
    Catch
        Err.Clear()
    End Try
    Return Nothing

End Function

Friend Function f_DrawCurve_Length(oDCurve As DrawingCurve) As Double

    Dim dLength As Double = 0
    Try
        Dim oMDCurveSegment As DrawingCurveSegment = f_DrawCurves_Segment(oDCurve, 1)
        ' Returns 0 when the curve has no first segment. A first segment that is not a
        ' LineSegment2d makes TryCast give Nothing, the evaluator call throws, and 0 is also
        ' returned.
        If oMDCurveSegment Is Nothing Then Return 0
        Dim oMDGLineSegment As LineSegment2d = TryCast(oMDCurveSegment.Geometry, LineSegment2d)
        Dim dGuessStart As Double
        Dim dGuessEnd As Double
        oMDGLineSegment.Evaluator.GetParamExtents(dGuessStart, dGuessEnd)
        ' Measured between the parameter extents, so this is the full length of the segment.
        oMDGLineSegment.Evaluator.GetLengthAtParam(dGuessStart, dGuessEnd, dLength)

    Catch
    End Try
    Return dLength

End Function

Friend Function f_DrawCurve_CurveOrientation(oDC As DrawingCurve) As Enum_CurveOrientation

    'Family of Lines has the same Orientation
    Try
        ' Only line segments get an orientation. Other types and any failure give UnKnown.
        If f_DrawCurves_Segment(oDC, 1).GeometryType = Curve2dTypeEnum.kLineSegmentCurve2d Then
            Dim oDLine As LineSegment2d = f_DrawCurves_Segment_Geometry(oDC)
            Dim oUVECT2d As UnitVector2d = f_Sheet_LineSegment2d_Direction(oDLine)
            Return f_UnitVector2d_CurveOrientation(oUVECT2d)
        End If
    Catch
        Err.Clear()
    End Try
    Return Enum_CurveOrientation.UnKnown

End Function

Friend Function f_UnitVector2d_CurveOrientation(oDir As UnitVector2d) As Enum_CurveOrientation

    Try
        ' Tolerance on a component of the unit vector. A direction with |Y| = 0.001 is about 0.057
        ' degrees off horizontal, so anything closer counts as Horizontal. A unit vector cannot
        ' pass both tests, so the order of the checks does not change the result.
        Dim dEpsilon As Double = 0.001

        ' Horizontal
        If f_Math_ABSValue(oDir.Y) < dEpsilon Then Return Enum_CurveOrientation.Horizontal
        ' Vertical
        If f_Math_ABSValue(oDir.X) < dEpsilon Then Return Enum_CurveOrientation.Vertical
        ' Inclined
        Return Enum_CurveOrientation.Inclined
    Catch
        Err.Clear()
    End Try
    Return Enum_CurveOrientation.UnKnown

End Function

Friend Function f_Sheet_VIEW_DrawCurves(Of T)(oTDrawView As DrawingView) As List(Of T)

    'Returns ALL Curves
    'Public Property DrawingCurves() As Inventor.ObjectCollection
    Try
        ' OfType drops items that are not of type T instead of throwing.
        Return oTDrawView.DrawingCurves().OfType(Of T)().ToList()
    Catch
        Err.Clear()
    End Try
    Return Nothing

End Function

Friend Function f_DrawingCurves_Filtered(Of T)(oListOfDrawCurves As List(Of T), Optional oProjectedCurve2dTypeEnum As IEnumerable(Of Curve2dTypeEnum) = Nothing,
                                         Optional oIgnoreSketchCurves As Boolean = True,
                                         Optional oIgnoreHidden As Boolean = True, _
                                         Optional IgnoreBendExtends As Boolean = True,
                                         Optional oCheckContainsStartAndEndPoint As Boolean = False) As List(Of T)

    Try

        ' One exception in any item's filter aborts the whole call and returns Nothing, not a
        ' partial list.
        Return oListOfDrawCurves.FindAll(Function(oItem As T) f_DrawCurve_CheckFilter(oItem, oProjectedCurve2dTypeEnum, oIgnoreSketchCurves, oIgnoreHidden, IgnoreBendExtends, oCheckContainsStartAndEndPoint)).ToList()

    Catch
        Err.Clear()
    End Try
    Return Nothing

End Function

Friend Function f_DrawCurve_CheckFilter(oDCurve As DrawingCurve,
                                        oProjectedCurve2dTypeEnum As IEnumerable(Of Curve2dTypeEnum),
                                        oIgnoreSketchCurves As Boolean,
                                        IgnoreHidden As Boolean,
                                        Optional IgnoreBendExtends As Boolean = True,
                                        Optional oCheckContainsStartAndEndPoint As Boolean = False) As Boolean

    'DrawCurve     curve 2d type
    '=========     =============
    'circle        kCircleCurve2d
    'circle arc    kCircleArcCurve2d
    'ellipse       kEllipseCurve2d
    'line segment  kLineSegmentCurve2d
    'spline        kSplineCurve2d
    'String        kStringCurve2d

    If oProjectedCurve2dTypeEnum IsNot Nothing Then
        ' Nothing for the type list lets every projected type pass, while an empty list rejects
        ' every curve.
        If oProjectedCurve2dTypeEnum.Contains(oDCurve.ProjectedCurveType) = False Then Return False
    End If
    ' This function has no Try, so exceptions from these checks reach the caller.
    If oIgnoreSketchCurves = True AndAlso f_DrawCurves_DCurve_IsFromSketch(oDCurve) = True Then Return False
    If IgnoreHidden Then

        If f_DrawCurves_IsHiddenLine(oDCurve) = True Then Return False

        ' Visibility is taken from the first segment only.
        If oDCurve.Segments.Item(1).Visible = False Then Return False

    End If
    If oCheckContainsStartAndEndPoint Then
        ' Or evaluates both properties even when the first is already Nothing.
        If oDCurve.StartPoint Is Nothing Or oDCurve.EndPoint Is Nothing Then Return False
    End If

    If IgnoreBendExtends Then
        '- Free-Bend Centerline (Back of Steps)
        '- Bend extents (Bent Parts only)(Edges of Flat Pattern that represent Bend Lines)
        If oDCurve.EdgeType = CType(82692, DrawingEdgeTypeEnum) Then Return False
    End If
    Return True

End Function


Friend Function f_DrawCurves_GetCircleOnes(Of T)(oListOfDCS As List(Of T)) As List(Of T)

    Try

        ' kBSplineCurve2d is kept together with full circles. Sketch, hidden and excluded
        ' edge-type curves are removed.
        Return oListOfDCS.Where(Function(a) f_DrawCurve_CheckFilter(a, {Curve2dTypeEnum.kCircleCurve2d, Curve2dTypeEnum.kBSplineCurve2d}, True, True, True, False)).ToList()

    Catch
        Err.Clear()
    End Try
    Return Nothing

End Function

#Region "BendDrawCurves | DrawCurves Using Edge Type"

Friend Function f_DrawCurves_UsingEdge(oDView As DrawingView, oListOfEdgeTypes As List(Of DrawingEdgeTypeEnum)) As List(Of DrawingCurve)

    Dim oTDrawCurves As ObjectCollection = f_Sheet_Views_BendDrawCurves()

End Function

''' <summary>
''' A face is kept only if its surface type matches the one derived from the curve's projected type.
''' A curve whose model geometry is not an Edge is skipped, and the others are still processed.
''' </summary>
Friend Function f_DrawingCurves_CurvesRefFaces(oTListOfDrawCurves As List(Of Object)) As List(Of Object)
    'Returns a list of model faces referenced by this list of drawing curves.
    'http://www.inventoronline.com/sdk/ref/Inventor~DrawingCurve~ModelGeometry.html

    Dim oTModelFaces As New List(Of Object)

    For Each oDC As DrawingCurve In oTListOfDrawCurves
        Try

            Dim oBasicEdgeProxy As Edge = CType(f_DrawCurves_DrawCurve_ModelGeometry(oDC), Edge)

            Dim oDCurveType As Curve2dTypeEnum = oDC.ProjectedCurveType
            Dim oNeedSurfaceType As SurfaceTypeEnum = f_DrawingCurves_ConvertCurveTypeEnumToSurfaceType(oDCurveType)

            'Public ReadOnly Property Faces() As Inventor.Faces
            'http://www.inventoronline.com/sdk/ref/Inventor~Edge~Faces.html

            For Each oFace As Face In oBasicEdgeProxy.Faces

                'Test if there is a other surfacetype | kCylinderSurface    Like Eyebolt
                If oFace.SurfaceType = oNeedSurfaceType Then
                    ' Contains keeps the list free of duplicates when two curves share a face.
                    If oTModelFaces.Contains(oFace) = False Then oTModelFaces.Add(oFace)
                End If

            Next

        Catch
            Err.Clear()
        End Try
    Next

    Return oTModelFaces

End Function

Friend Function f_DrawingCurves_ConvertCurveTypeEnumToSurfaceType(oDCureveTypeEnum As Curve2dTypeEnum) As SurfaceTypeEnum
    Dim oSurfaceTypeEnum As SurfaceTypeEnum
    Select Case oDCureveTypeEnum
        Case Curve2dTypeEnum.kCircleCurve2d, Curve2dTypeEnum.kCircleArcCurve2d
            oSurfaceTypeEnum = SurfaceTypeEnum.kCylinderSurface
        Case Else
            ' Every type other than circle and arc maps to the enum's default value. The face
            ' filter then compares against that value.
            oSurfaceTypeEnum = Nothing
    End Select
    Return oSurfaceTypeEnum
End Function

Friend Function f_Sheet_Views_BendDrawCurves(Optional oDrawViews As ObjectCollection = Nothing) As ObjectCollection

    'Hint it is needed for the "Bend Front or Side"
    Dim oTDrawCurves_Bends As ObjectCollection = f_OBJColl_Create_New_OBJColl()
    If oDrawViews Is Nothing Then oDrawViews = f_OBJColl_Create_New_OBJColl()

    For Each oDView As DrawingView In oDrawViews

        Try

            ' Only flat pattern views contribute. A failure on one view skips just that view.
            If f_Sheet_View_IsFlatPatternView(oDView) = False Then Continue For

            Dim oTObjCol_Each_BendView As ObjectCollection = _
                f_Sheet_VIEW_DrawCurves(oDView, {CType(82691, DrawingEdgeTypeEnum), CType(82690, DrawingEdgeTypeEnum)}, True)
            If oTObjCol_Each_BendView IsNot Nothing Then S_OBJColl_Move_Items_to_source(oTDrawCurves_Bends, oTObjCol_Each_BendView)

        Catch
            Err.Clear()
        End Try

    Next oDView

    S_OBJColl_UpdateIfEmpty(oTDrawCurves_Bends)
    Return oTDrawCurves_Bends

End Function

Private Function FilterDrawingCurves(ByVal oDView As DrawingView, ByVal oSkipHidden As Boolean, ByVal oSkipSketchCurves As Boolean, ByVal oSkipBendExtends As Boolean) As List(Of DrawingCurve)

    Dim oTDCurves As List(Of DrawingCurve) = New List(Of DrawingCurve)

    ' One failing curve is skipped and the rest of the view is still filtered.
    For Each oDC As DrawingCurve In oDView.DrawingCurves

        Try

            'HIDDEN EDGES | PLEASE SKIP THEM
            If oSkipHidden AndAlso f_DrawCurves_IsHiddenLine(oDC) Then Continue For

            '> Additionally => Exclude (SketchCurves) in Views
            'How can I extract "IsSketchCurve" from DrawingCurves.Item(i) ?
            'http://forums.autodesk.com/t5/visual-basic-lt-net/what-is-the-approved-way-to-check-is-drawing-curve-is-sketch/m-p/5071880#M1271
            If oSkipSketchCurves AndAlso f_DrawCurves_DCurve_IsFromSketch(oDC) Then Continue For

            'Skipping Bend Extends
            If oSkipBendExtends AndAlso Me.IsBendExtendEdge(oDC) Then
                Continue For
            End If

            oTDCurves.Add(oDC)

        Catch
            Err.Clear()
        End Try
    Next
    ' Returns Nothing rather than an empty list, so callers must test for Nothing.
    If oTDCurves.Count < 1 Then Return Nothing
    Return oTDCurves


End Function

Private Function IsBendExtendEdge(oDC As DrawingCurve) As Boolean
    Try

        If oDC.EdgeType = CType(82694, DrawingEdgeTypeEnum) Then Return True

    Catch
        Err.Clear()
    End Try
    Return False
End Function

Friend Function f_DrawCurves_GetAccordingToType(oTDrawView As DrawingView,
                                                Optional oDrawingCurveTypeEnum As IEnumerable(Of CurveTypeEnum) = Nothing,
                                                Optional oSkipHidden As Boolean = True,
                                                Optional oSkipSketchCurves As Boolean = True) As List(Of DrawingCurve)

    Dim oTDCurves As List(Of DrawingCurve) = New List(Of DrawingCurve)
    ' Bend extends are always skipped here, because True is passed.
    oTDCurves = Me.FilterDrawingCurves(oTDrawView, oSkipHidden, oSkipSketchCurves, True)

    If oTDCurves Is Nothing Then Return Nothing
    If oDrawingCurveTypeEnum Is Nothing Then Return oTDCurves

    Dim oTFilteredCurves As List(Of DrawingCurve) = New List(Of DrawingCurve)

    ' Results are grouped in the order of the type list, then in view order. A type listed twice
    ' adds its curves twice.
    For Each oCurveType As CurveTypeEnum In oDrawingCurveTypeEnum
        Dim oTMatches As IEnumerable(Of DrawingCurve) = oTDCurves.Where(Function(oDC As DrawingCurve) oDC.CurveType = oCurveType)
        If oTMatches IsNot Nothing Then oTFilteredCurves.AddRange(oTMatches)
    Next

    If oTFilteredCurves.Count < 1 Then Return Nothing
    Return oTFilteredCurves

End Function

#End Region

#End Region

Friend Function f_DrawCurve_MidPoint(oDC As DrawingCurve) As Point2d

    Try
        Return oDC.MidPoint
    Catch
        Err.Clear()
    End Try
    Return Nothing

End Function

#End Region

End Class
