Imports Inventor

''' <summary>A drawing curve of a test's view (the stand-in's DrawingCurve is an interface): a visible line from one sheet point to another.</summary>
Friend Class Curve
    Implements DrawingCurve
    Private ReadOnly _segments As New DrawingCurveSegments
    Public Sub New(x1 As Double, y1 As Double, x2 As Double, y2 As Double)
        StartPoint = New Point2d With {.X = x1, .Y = y1}
        EndPoint = New Point2d With {.X = x2, .Y = y2}
        _segments.Store(New DrawingCurveSegment With {.Visible = True, .Parent = Me})
    End Sub
    Public Property CenterPoint As Point2d Implements DrawingCurve.CenterPoint
    Public Property CurveType As CurveTypeEnum Implements DrawingCurve.CurveType
    Public Property EdgeType As DrawingEdgeTypeEnum Implements DrawingCurve.EdgeType
    Public Property EndPoint As Point2d Implements DrawingCurve.EndPoint
    Public Property Evaluator2D As Curve2dEvaluator Implements DrawingCurve.Evaluator2D
    Public Property MidPoint As Point2d Implements DrawingCurve.MidPoint
    Public Property ModelGeometry As Object Implements DrawingCurve.ModelGeometry
    Public Property Parent As Object Implements DrawingCurve.Parent
    Public Property ProjectedCurveType As Curve2dTypeEnum = Curve2dTypeEnum.kLineSegmentCurve2d Implements DrawingCurve.ProjectedCurveType
    Public Property StartPoint As Point2d Implements DrawingCurve.StartPoint
    Public Function Segments(Optional a0 As Object = Nothing) As DrawingCurveSegments Implements DrawingCurve.Segments
        Return _segments
    End Function
End Class
