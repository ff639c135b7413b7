' Wraps Inventor planar-sketch API calls so that any exception comes back as a plain value:
' Nothing, False, or a zero number, with the Err object cleared. Creation runs in one direction:
' the coordinate helpers build Point2d objects through f_Points_CreatePoint2D, then hand them to
' the object-based add helpers, which call the sketch's collection Add methods. The getters either
' hand back Inventor's own collections or copy them into new Lists. None of these methods reads or
' writes class fields, so the only shared state is the Inventor sketch that callers pass in.
Partial Friend Class InventorHelpers
#Region "CATEGORY: Sketch - Plannar Sketch"

    ''' <summary>
    ''' Creates new planar sketch on the specified work plane.
    ''' </summary>
    Friend Function f_AI_Sk_AddOnWorkPlane(oTDoc As Inventor.Document, oWorkPlane As Inventor.WorkPlane) As Inventor.PlanarSketch
        ' Passes the work plane on as the planar entity, with False as the third argument; any
        ' exception surfaces only as Nothing, so callers must test the result before using it.
        Try
            Return f_AI_Sk_AddOnPlanarEntity(oTDoc, oWorkPlane, False)

        Catch
            ' The caught exception also fills the VB Err object, and clearing it keeps later code
            ' that checks Err.Number from seeing this already-handled failure.
            Err.Clear()
            Return Nothing
        End Try
    End Function

#End Region

#Region "CATEGORY: Sketch - Common Functions"
    ''' <summary>
    ''' Gets common Name
    ''' </summary>
    ''' <param name="oSketch">Inventor.Sketch</param>
    ''' <returns>Sketch.Name</returns>
    Friend Function f_AI_Sk_GetName(oSketch As Inventor.PlanarSketch) As String
        Try
            Return oSketch.Name
        Catch
            Err.Clear()
            ' For a String result, Nothing is a null reference, so a failed read can be told apart
            ' from an empty name.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Sets common Name
    ''' </summary>
    ''' <param name="oSketch">Inventor.Sketch</param>
    ''' <param name="oName">String</param>
    ''' <returns>Boolean</returns>
    Friend Function f_AI_Sk_SetName(oSketch As Inventor.PlanarSketch, oName As String) As Boolean
        Try
            ' If Inventor rejects the new name, callers get only False; the exception details are
            ' lost.
            oSketch.Name = oName
            Return True
        Catch
            Err.Clear()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Gets common Visible
    ''' </summary>
    ''' <param name="oSketch">Inventor.Sketch</param>
    ''' <returns>Sketch.Visible</returns>
    Friend Function f_AI_Sk_GetVisible(oSketch As Inventor.PlanarSketch) As Boolean
        Try
            Return oSketch.Visible
        Catch
            Err.Clear()
            ' Nothing converts to False in a Boolean function, so a failed read looks the same as
            ' a hidden sketch.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Sets common Visible
    ''' </summary>
    ''' <param name="oSketch">Inventor.Sketch</param>
    ''' <param name="oVisible">Boolean</param>
    ''' <returns>Boolean</returns>
    Friend Function f_AI_Sk_SetVisible(oSketch As Inventor.PlanarSketch, oVisible As Boolean) As Boolean
        Try
            oSketch.Visible = oVisible
            Return True
        Catch
            Err.Clear()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Calls Sketch.Edit method. Makes sketch current for editing.
    ''' </summary>
    ''' <param name="oSketch">Inventor.Sketch</param>
    ''' <returns>Boolean</returns>
    Friend Function f_AI_Sk_Edit(oSketch As Inventor.PlanarSketch) As Boolean
        Try
            ' Returns True only when Edit raised no exception; f_AI_Sk_ExitEdit is the matching
            ' call that leaves edit mode.
            oSketch.Edit()
            Return True
        Catch
            Err.Clear()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Calls Sketch.ExitEdit method. Exits editing of current sketch.
    ''' </summary>
    ''' <param name="oSketch">Inventor.Sketch</param>
    ''' <returns>Boolean</returns>
    Friend Function f_AI_Sk_ExitEdit(oSketch As Inventor.PlanarSketch) As Boolean
        Try
            oSketch.ExitEdit()
            Return True
        Catch
            Err.Clear()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Calls Sketch.Solve method. Solves constraints of sketch.
    ''' </summary>
    ''' <param name="oSketch">Inventor.Sketch</param>
    ''' <returns>Boolean</returns>
    Friend Function f_AI_Sk_Solve(oSketch As Inventor.PlanarSketch) As Boolean
        Try
            oSketch.Solve()
            Return True
        Catch
            Err.Clear()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Calls Sketch.Delete method. Deletes sketch.
    ''' </summary>
    Friend Function f_AI_Sk_Delete(oSketch As Inventor.PlanarSketch) As Boolean
        Try
            ' After a successful delete, the caller's reference points to a removed sketch, so
            ' later helper calls on it report their failure values.
            oSketch.Delete()
            Return True
        Catch
            Err.Clear()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns Inventor's collection itself, covering every entity type, rather than a copy like
    ''' the typed List getters below.
    ''' </summary>
    Friend Function f_AI_Sk_GetEntities(oSketch As Inventor.PlanarSketch) As Inventor.SketchEntitiesEnumerator
        Try
            Return oSketch.SketchEntities
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

    Friend Function f_AI_Sk_EntityCount(oSketch As Inventor.PlanarSketch) As Integer
        Try
            Return oSketch.SketchEntities.Count
        Catch
            Err.Clear()
            ' Nothing converts to 0 for an Integer result, so a failed count looks the same as a
            ' sketch with no entities.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Copies the lines into a new List, so the result does not change when lines are later added
    ''' to or removed from the sketch; if the loop fails partway, the partial list is discarded and
    ''' Nothing is returned.
    ''' </summary>
    Friend Function f_AI_Sk_GetLines(oSketch As Inventor.PlanarSketch) As List(Of Inventor.SketchLine)
        Try
            Dim oResult As New List(Of Inventor.SketchLine)
            For Each oSketchLine As Inventor.SketchLine In oSketch.SketchLines
                oResult.Add(oSketchLine)
            Next
            Return oResult
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same snapshot pattern as f_AI_Sk_GetLines, applied to the sketch's circles.
    ''' </summary>
    Friend Function f_AI_Sk_GetCircles(oSketch As Inventor.PlanarSketch) As List(Of Inventor.SketchCircle)
        Try
            Dim oResult As New List(Of Inventor.SketchCircle)
            For Each oSketchCircle As Inventor.SketchCircle In oSketch.SketchCircles
                oResult.Add(oSketchCircle)
            Next
            Return oResult
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same snapshot pattern as f_AI_Sk_GetLines, applied to the sketch's arcs.
    ''' </summary>
    Friend Function f_AI_Sk_GetArcs(oSketch As Inventor.PlanarSketch) As List(Of Inventor.SketchArc)
        Try
            Dim oResult As New List(Of Inventor.SketchArc)
            For Each oSketchArc As Inventor.SketchArc In oSketch.SketchArcs
                oResult.Add(oSketchArc)
            Next
            Return oResult
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same snapshot pattern as f_AI_Sk_GetLines, applied to the sketch's points.
    ''' </summary>
    Friend Function f_AI_Sk_GetPoints(oSketch As Inventor.PlanarSketch) As List(Of Inventor.SketchPoint)
        Try
            Dim oResult As New List(Of Inventor.SketchPoint)
            For Each oSketchPoint As Inventor.SketchPoint In oSketch.SketchPoints
                oResult.Add(oSketchPoint)
            Next
            Return oResult
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The Point2d is in the sketch's own 2D coordinate system, not model space.
    ''' </summary>
    Friend Function f_AI_Sk_GetPointGeometry(oPoint As Inventor.SketchPoint) As Inventor.Point2d
        Try
            Return oPoint.Geometry
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

#End Region

#Region "CATEGORY: Sketch - Circle"
    Friend Function f_AI_Sk_GetCircleRadius(oCircle As Inventor.SketchCircle) As Double
        Try
            Return oCircle.Radius
        Catch
            Err.Clear()
            ' Nothing converts to 0.0 for a Double, so a failed read is indistinguishable from a
            ' zero radius.
            Return Nothing
        End Try
    End Function

#End Region

#Region "CATEGORY: Sketch - Lines"
    Friend Function f_AI_Sk_GetLineLength(oLine As Inventor.SketchLine) As Double
        Try
            Return oLine.Length
        Catch
            Err.Clear()
            ' As with the radius getter, a failure returns 0.0.
            Return Nothing
        End Try
    End Function

#End Region

#Region "CATEGORY: Sketch - Add Geometry"

    ''' <summary>
    ''' The points are typed Object so that either a Point2d or an existing SketchPoint can be
    ''' passed; Inventor's AddByTwoPoints accepts both.
    ''' </summary>
    Friend Function f_AI_Sk_AddLineByTwoPoints(oSketch As Inventor.PlanarSketch, oStartPoint As Object, oEndPoint As Object) As Inventor.SketchLine
        Try
            Return oSketch.SketchLines.AddByTwoPoints(oStartPoint, oEndPoint)
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' For example, (0, 0, 10, 5) builds Point2d (0,0) and (10,5) and adds a line between them;
    ''' because these are free points, the line's ends are not tied to any existing SketchPoint.
    ''' </summary>
    Friend Function f_AI_Sk_AddLineByCoords(oSketch As Inventor.PlanarSketch, oX1 As Double, oY1 As Double, oX2 As Double, oY2 As Double) As Inventor.SketchLine
        Dim oWP1 As Inventor.Point2d
        Dim oWP2 As Inventor.Point2d

        Try
            oWP1 = f_Points_CreatePoint2D(oX1, oY1)
            oWP2 = f_Points_CreatePoint2D(oX2, oY2)

            ' Stops before the Inventor call if f_Points_CreatePoint2D could not build either
            ' point.
            If oWP1 Is Nothing Then Return Nothing
            If oWP2 Is Nothing Then Return Nothing

            ' The inner helper catches its own exceptions, so the surrounding Catch here only
            ' guards point creation.
            Return f_AI_Sk_AddLineByTwoPoints(oSketch:=oSketch, oStartPoint:=oWP1, oEndPoint:=oWP2)
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The two corners are diagonally opposite, for example (0,0) and (4,2) give a 4 by 2
    ''' rectangle; the result enumerates the created edges, not a single entity.
    ''' </summary>
    Friend Function f_AI_Sk_AddRectangleByTwoPoints(oSketch As Inventor.PlanarSketch, oCornerOne As Object, oCornerTwo As Object) As Inventor.SketchEntitiesEnumerator
        Try
            Return oSketch.SketchLines.AddAsTwoPointRectangle(oCornerOne, oCornerTwo)
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The radius is passed on unchanged in Inventor API length units, which are centimeters.
    ''' </summary>
    Friend Function f_AI_Sk_AddCircleByCenterRadius(oSketch As Inventor.PlanarSketch, oCenterPoint As Object, oRadius As Double) As Inventor.SketchCircle
        Try
            Return oSketch.SketchCircles.AddByCenterRadius(oCenterPoint, oRadius)
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' For example, (5, 5, 2) builds center Point2d (5,5) and adds a circle of radius 2 around it.
    ''' </summary>
    Friend Function f_AI_Sk_AddCircleByCenterRadiusCoords(oSketch As Inventor.PlanarSketch, oCenterX As Double, oCenterY As Double, oRadius As Double) As Inventor.SketchCircle
        Try
            Dim oCenter As Inventor.Point2d

            oCenter = f_Points_CreatePoint2D(oCenterX, oCenterY)
            If oCenter Is Nothing Then Return Nothing

            Return f_AI_Sk_AddCircleByCenterRadius(oSketch, oCenter, oRadius)
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' The middle argument is typed Point2d, unlike the Object end points; it is a location the arc
    ''' passes through between its ends.
    ''' </summary>
    Friend Function f_AI_Sk_AddArcByThreePoints(oSketch As Inventor.PlanarSketch, oStartPoint As Object, oMidPoint As Inventor.Point2d, oEndPoint As Object) As Inventor.SketchArc
        Try
            Return oSketch.SketchArcs.AddByThreePoints(oStartPoint, oMidPoint, oEndPoint)
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Direction picks which of the two possible arcs is created: with center (0,0), start (1,0)
    ''' and end (0,1), True gives the quarter arc and False gives the three-quarter arc.
    ''' </summary>
    Friend Function f_AI_Sk_AddArcByCenterStartEnd(oSketch As Inventor.PlanarSketch, oCenterPoint As Object, oStartPoint As Object, oEndPoint As Object, Optional oCounterClockwise As Boolean = True) As Inventor.SketchArc
        Try
            Return oSketch.SketchArcs.AddByCenterStartEndPoint(oCenterPoint, oStartPoint, oEndPoint, oCounterClockwise)
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' The radius is passed on as an untyped Object, and the two picked points are given to
    ''' Inventor exactly as supplied.
    ''' </summary>
    Friend Function f_AI_Sk_AddFillet(oSketch As Inventor.PlanarSketch, oEntityOne As Inventor.SketchEntity, oEntityTwo As Inventor.SketchEntity, oRadius As Object, oPointOnEntityOne As Inventor.Point2d, oPointOnEntityTwo As Inventor.Point2d) As Inventor.SketchArc
        Try
            Return oSketch.SketchArcs.AddByFillet(oEntityOne, oEntityTwo, oRadius, oPointOnEntityOne, oPointOnEntityTwo)

        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Creates new sketch point.
    ''' </summary>
    Friend Function f_AI_Sk_AddPoint(oSketch As Inventor.PlanarSketch, oPoint As Inventor.Point2d, Optional oHoleCenter As Boolean = False) As Inventor.SketchPoint
        Try
            ' The optional flag goes straight to SketchPoints.Add and defaults to an ordinary
            ' point, not a hole center.
            Return oSketch.SketchPoints.Add(oPoint, oHoleCenter)
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds the Point2d from the two coordinates, then delegates to f_AI_Sk_AddPoint, passing the
    ''' hole-center flag through.
    ''' </summary>
    Friend Function f_AI_Sk_AddPointByCoords(oSketch As Inventor.PlanarSketch, oX As Double, oY As Double, Optional oHoleCenter As Boolean = False) As Inventor.SketchPoint
        Dim oWP1 As Inventor.Point2d

        Try
            oWP1 = f_Points_CreatePoint2D(oX, oY)
            If oWP1 Is Nothing Then Return Nothing

            Return f_AI_Sk_AddPoint(oSketch, oWP1, oHoleCenter)
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

#End Region

#Region "CATEGORY: Sketch - Profiles"

    ''' <summary>
    ''' Returns the sketch's live Profiles collection rather than a copy.
    ''' </summary>
    Friend Function f_AI_Sk_GetProfiles(oSketch As Inventor.PlanarSketch) As Inventor.Profiles
        Try
            Return oSketch.Profiles
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

    Friend Function f_AI_Sk_ProfileCount(oSketch As Inventor.PlanarSketch) As Integer
        Try
            Return oSketch.Profiles.Count
        Catch
            Err.Clear()
            ' A failure returns 0, the same as a sketch with no profiles.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The combine flag defaults to True and goes to AddForSolid unchanged; a failure, such as a
    ''' sketch with no usable loop, returns Nothing.
    ''' </summary>
    Friend Function f_AI_Sk_AddProfileForSolid(oSketch As Inventor.PlanarSketch, Optional oCombine As Boolean = True) As Inventor.Profile
        Try
            Return oSketch.Profiles.AddForSolid(oCombine)
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Unlike the solid variant, this takes no options.
    ''' </summary>
    Friend Function f_AI_Sk_AddProfileForSurface(oSketch As Inventor.PlanarSketch) As Inventor.Profile
        Try

            Return oSketch.Profiles.AddForSurface()
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

#End Region

#Region "CATEGORY: Sketch - Constraints"
    ''' <summary>
    ''' Returns Inventor's live constraint collection, so the constraints added below appear in it.
    ''' </summary>
    Friend Function f_AI_Sk_GetGeometricConstraints(oSketch As Inventor.PlanarSketch) As Inventor.GeometricConstraints
        Try
            Return oSketch.GeometricConstraints
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Each constraint helper in this region returns the new constraint object, or Nothing when
    ''' Inventor refuses the constraint for the given entities.
    ''' </summary>
    Friend Function f_AI_Sk_AddCoincident(oSketch As Inventor.PlanarSketch, oEntityOne As Inventor.SketchEntity, oEntityTwo As Inventor.SketchEntity) As Inventor.CoincidentConstraint
        Try
            Return oSketch.GeometricConstraints.AddCoincident(oEntityOne, oEntityTwo)
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

    Friend Function f_AI_Sk_AddHorizontal(oSketch As Inventor.PlanarSketch, oEntity As Inventor.SketchEntity) As Inventor.HorizontalConstraint
        Try
            Return oSketch.GeometricConstraints.AddHorizontal(oEntity)
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

    Friend Function f_AI_Sk_AddVertical(oSketch As Inventor.PlanarSketch, oEntity As Inventor.SketchEntity) As Inventor.VerticalConstraint
        Try
            Return oSketch.GeometricConstraints.AddVertical(oEntity)
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function


    Friend Function f_AI_Sk_AddParallel(oSketch As Inventor.PlanarSketch, oEntityOne As Inventor.SketchEntity, oEntityTwo As Inventor.SketchEntity) As Inventor.ParallelConstraint
        Try
            Return oSketch.GeometricConstraints.AddParallel(oEntityOne, oEntityTwo)
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

    Friend Function f_AI_Sk_AddPerpendicular(oSketch As Inventor.PlanarSketch, oEntityOne As Inventor.SketchEntity, oEntityTwo As Inventor.SketchEntity) As Inventor.PerpendicularConstraint
        Try
            Return oSketch.GeometricConstraints.AddPerpendicular(oEntityOne, oEntityTwo)
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function


    Friend Function f_AI_Sk_AddTangent(oSketch As Inventor.PlanarSketch, oEntityOne As Inventor.SketchEntity, oEntityTwo As Inventor.SketchEntity) As Inventor.TangentSketchConstraint
        Try
            Return oSketch.GeometricConstraints.AddTangent(oEntityOne, oEntityTwo)
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

    Friend Function f_AI_Sk_AddConcentric(oSketch As Inventor.PlanarSketch, oEntityOne As Inventor.SketchEntity, oEntityTwo As Inventor.SketchEntity) As Inventor.ConcentricConstraint
        Try
            Return oSketch.GeometricConstraints.AddConcentric(oEntityOne, oEntityTwo)
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The parameters are typed SketchLine, so only lines can be passed here, unlike the
    ''' SketchEntity parameters of the other helpers.
    ''' </summary>
    Friend Function f_AI_Sk_AddEqualLength(oSketch As Inventor.PlanarSketch, oLineOne As Inventor.SketchLine, oLineTwo As Inventor.SketchLine) As Inventor.EqualLengthConstraint
        Try

            Return oSketch.GeometricConstraints.AddEqualLength(oLineOne, oLineTwo)

        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' As a Sub, this returns nothing, so callers cannot see whether the constraint was added or
    ''' failed.
    ''' </summary>
    Friend Sub f_AI_Sk_AddMidPointToArc(oSketch As Inventor.PlanarSketch, oPoint As Object, oArc As Object)
        Try

            oSketch.GeometricConstraints.AddMidPointToArc(oPoint, oArc)

        Catch
            Err.Clear()
        End Try
    End Sub

    ''' <summary>
    ''' The Object parameter is late-bound, so any object with a SketchPoints member works; if the
    ''' member is missing, the runtime error is caught and Nothing is returned.
    ''' </summary>
    Friend Function f_AI_Sk_GetSketchPointsColl(oSketch As Object) As Object
        'Sketch.SketchPoints collection
        Try
            Return oSketch.SketchPoints
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Late-bound in the same way as f_AI_Sk_GetSketchPointsColl, but reads SketchArcs.
    ''' </summary>
    Friend Function f_AI_Sk_GetSketchArcsColl(oSketch As Object) As Object
        'Sketch.SketchArcs collection
        Try
            Return oSketch.SketchArcs
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The late-bound value is converted to Arc3d on return, so a failed conversion is also caught
    ''' and returns Nothing.
    ''' </summary>
    Friend Function f_AI_Sk_GetArcGeometry3d(oArc As Object) As Inventor.Arc3d
        'Arc.Geometry3d property
        Try
            Return oArc.Geometry3d
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads the arc's 2D geometry in sketch coordinates, whereas f_AI_Sk_GetArcGeometry3d reads
    ''' the model-space arc.
    ''' </summary>
    Friend Function f_AI_Sk_GetArcGeometry2d(oArc As Object) As Inventor.Arc2d
        'Arc.Geometry property
        Try
            Return oArc.Geometry
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The center comes back as a SketchPoint, which can be passed straight to constraint helpers
    ''' such as f_AI_Sk_AddCoincident.
    ''' </summary>
    Friend Function f_AI_Sk_GetArcCenterPoint(oArc As Object) As Inventor.SketchPoint
        'Arc.CenterPoint property (Object)
        Try
            Return oArc.CenterPoint
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

#End Region

End Class
