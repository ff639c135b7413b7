' Wraps single Inventor API reads and calls on surface bodies, faces, edges, work features and
' part features. Each one traps any exception and returns a fallback value. For value types the
' Nothing fallback turns into the type's default, so a failure looks like a real 0, False or the
' zero enum member. Parameters typed as Object are resolved late-bound at run time, so a missing
' member also ends in the fallback. The last region builds on these wrappers and on geometry
' helpers to find midpoints, tangent arc edges and faces that hold a given arc. The helpers keep
' no shared state, so they can be called in any order.
Imports SolnoFen.Shield
Imports System.Reflection
Imports Inventor

Partial Friend Class InventorHelpers
#Region "Surface Bodies"
    Friend Function f_AI_Feat_GetBodyName(ByVal oBody As Inventor.SurfaceBody) As String
        Try
            Return oBody.Name
        Catch
            ' Err.Clear resets the VB Err object that the Catch set, so code that later checks
            ' Err.Number does not see a failure that was already handled here; every helper below
            ' does the same.
            Err.Clear()
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Any failure, including a null body, returns False, the same as a body that is really hidden.
    ''' </summary>
    Friend Function f_AI_Feat_IsBodyVisible(ByVal oBody As Inventor.SurfaceBody) As Boolean
        Try
            Return oBody.Visible
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns True only if the assignment finishes; on any exception Nothing is converted to
    ''' False.
    ''' </summary>
    Friend Function f_AI_Feat_SetBodyVisible(ByVal oBody As Inventor.SurfaceBody,
                                             ByVal oVisible As Boolean) As Boolean
        Try
            oBody.Visible = oVisible
            Return True
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' The return type is Double, so the Nothing fallback comes back as 0, the same value as a real
    ''' zero volume.
    ''' </summary>
    Friend Function f_AI_Feat_GetBodyVolume(ByVal oBody As Inventor.SurfaceBody) As Double
        Try
            Return oBody.Volume()
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function
    Friend Function f_AI_Feat_IsBodySolid(ByVal oBody As Inventor.SurfaceBody) As Boolean
        Try
            Return oBody.IsSolid
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function
#End Region
#Region "Faces"
    Friend Function f_AI_Feat_GetFaces(ByVal oBody As Inventor.SurfaceBody) As Inventor.Faces
        Try
            Return oBody.Faces
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' A failed lookup returns 0, which cannot be told apart from a body with no faces.
    ''' </summary>
    Friend Function f_AI_Feat_CountFaces(ByVal oBody As Inventor.SurfaceBody) As Integer
        Try
            Return oBody.Faces.Count
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Copies each Face reference from the COM collection into a new List, so the list's size is
    ''' set when the call is made. A body with no faces gives an empty list, while a null Faces
    ''' collection or any exception gives Nothing.
    ''' </summary>
    Friend Function f_AI_Feat_ListFaces(ByVal oBody As Inventor.SurfaceBody) As List(Of Inventor.Face)
        Try
            Dim oFaces_Coll As Faces = oBody.Faces
            If oFaces_Coll Is Nothing Then Return Nothing

            Dim tmpFaces_COLL As New List(Of Inventor.Face)()

            For Each oFace As Inventor.Face In oFaces_Coll
                tmpFaces_COLL.Add(oFace)
            Next
            Return tmpFaces_COLL
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' The area is read from the face's evaluator rather than from the face itself; any failure
    ''' returns 0.
    ''' </summary>
    Friend Function f_AI_Feat_GetFaceArea(ByVal oFace As Inventor.Face) As Double
        Try
            Return oFace.Evaluator.Area
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' On failure this returns kUnknownSurface by name, not Nothing, so a caller can tell a failed
    ''' read from the enum's zero member.
    ''' </summary>
    Friend Function f_AI_Feat_GetFaceSurfaceType(ByVal oFace As Inventor.Face) As Inventor.SurfaceTypeEnum
        Try
            Return oFace.SurfaceType
        Catch
            Err.Clear()
            Return Inventor.SurfaceTypeEnum.kUnknownSurface
        End Try
    End Function
    Friend Function f_AI_Feat_GetFaceEdges(ByVal oFace As Inventor.Face) As Inventor.Edges
        Try
            Return oFace.Edges
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function
#End Region
#Region "Edges"
    Friend Function f_AI_Feat_GetEdges(ByVal oBody As Inventor.SurfaceBody) As Inventor.Edges
        Try
            Return oBody.Edges
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function
    Friend Function f_AI_Feat_CountEdges(ByVal oBody As Inventor.SurfaceBody) As Integer
        Try
            Return oBody.Edges.Count
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Works the same way as f_AI_Feat_ListFaces: an empty list means the body has no edges, and
    ''' Nothing means the collection was null or the read failed.
    ''' </summary>
    Friend Function f_AI_Feat_ListEdges(ByVal oBody As Inventor.SurfaceBody) As List(Of Inventor.Edge)
        Try
            Dim oEdges_Coll As Edges = oBody.Edges
            If oEdges_Coll Is Nothing Then Return Nothing
            Dim tmpEdges_Coll As New List(Of Inventor.Edge)()

            For Each oEdge As Inventor.Edge In oEdges_Coll
                tmpEdges_Coll.Add(oEdge)
            Next
            Return tmpEdges_Coll
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Measures the whole curve by asking the evaluator for the length between the lowest and
    ''' highest parameters of the edge. For example, extents of 0 and 1 cover the full edge. A null
    ''' evaluator or any exception returns 0.
    ''' </summary>
    Friend Function f_AI_Feat_GetEdgeLength(ByVal oEdge As Inventor.Edge) As Double
        Try
            Dim oCurveEvaluator As CurveEvaluator = oEdge.Evaluator
            If oCurveEvaluator Is Nothing Then Return Nothing
            Dim oMinParam As Double
            Dim oMaxParam As Double
            ' Both bounds are filled in through ByRef arguments and must be set before
            ' GetLengthAtParam uses them.
            oCurveEvaluator.GetParamExtents(oMinParam, oMaxParam)
            Dim oLength As Double = 0
            ' The length comes back through the ByRef third argument, not as a return value.
            oCurveEvaluator.GetLengthAtParam(oMinParam, oMaxParam, oLength)
            Return oLength
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function
#End Region
#Region "RangeBox"
    ''' <summary>
    ''' Returns the box around the whole part definition, while f_AI_Feat_GetBodyRangeBox covers a
    ''' single body.
    ''' </summary>
    Friend Function f_AI_Feat_GetRangeBox(ByVal oCompDef As Inventor.PartComponentDefinition) As Inventor.Box
        Try
            Return oCompDef.RangeBox
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function
    Friend Function f_AI_Feat_GetBodyRangeBox(ByVal oBody As Inventor.SurfaceBody) As Inventor.Box
        Try
            Return oBody.RangeBox
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function
#End Region
#Region "Work Axis"
    ''' <summary>
    ''' When oConstruction is left out, its Nothing default is False, so False is passed unless the
    ''' caller says otherwise. oLine and oPoint are passed on untyped, so the API decides which
    ''' entity types it accepts, and a rejection returns Nothing.
    ''' </summary>
    Friend Function f_AI_Feat_AddWorkAxisByLineAndPoint(ByVal oTCDEF As Inventor.PartComponentDefinition,
                                                        ByVal oLine As Object,
                                                        ByVal oPoint As Object,
                                                        Optional ByVal oConstruction As Boolean = Nothing) _
                                                        As Inventor.WorkAxis
        Try
            Return oTCDEF.WorkAxes.AddByLineAndPoint(oLine, oPoint, oConstruction)
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function
    Friend Function f_AI_Feat_AddWorkPlaneByTwoPlanes(ByVal oTCDEF As Inventor.PartComponentDefinition,
                                                      ByVal oPlane1 As Object,
                                                      ByVal oPlane2 As Object) _
                                                      As Inventor.WorkPlane
        Try
            ' Reflection.Missing.Value marks the optional third COM argument as omitted, so the
            ' API's own default is used.
            Return oTCDEF.WorkPlanes.AddByTwoPlanes(oPlane1, oPlane2, Reflection.Missing.Value)
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function
#End Region
#Region "Work Point"
    ''' <summary>
    ''' oEntities goes to AddAtCentroid untyped; oConstruction falls back to False in the same way
    ''' as in f_AI_Feat_AddWorkAxisByLineAndPoint.
    ''' </summary>
    Friend Function f_AI_Feat_AddWorkPointAtCentroid(ByVal oTCDEF As Inventor.PartComponentDefinition,
                                                     ByVal oEntities As Object,
                                                     Optional ByVal oConstruction As Boolean = Nothing) _
                                                     As Inventor.WorkPoint
        Try
            Return oTCDEF.WorkPoints.AddAtCentroid(oEntities, oConstruction)
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function
#End Region
#Region "Faces"
    ''' <summary>
    ''' Pass a face and get a collection of tangent faces
    ''' </summary>
    '''<param name="oFace">Part or Surface model face to query. Type: Object</param>
    '''<returns>Collection of faces. Type: Object</returns>
    Friend Function f_AI_Feat_GetFaceTangentFaces(ByVal oFace As Object) As Object
        ' oFace is an Object, so TangentFaces is looked up at run time; any object without that
        ' member throws here, and Nothing is returned.
        Try
            Return oFace.TangentFaces
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Pass a face and get the face internal name
    ''' </summary>
    '''<param name="oFace">Part or Surface model face to query. Type: Object</param>
    '''<returns>Internal Name. Type: String</returns>
    Friend Function f_AI_Feat_GetFaceInternalName(ByVal oFace As Object) As String
        Try
            Return oFace.InternalName
        Catch
            Err.Clear()
            ' Returns String.Empty instead of Nothing on failure, so callers can compare the
            ' result without checking for null.
            Return String.Empty
        End Try
    End Function
    ''' <summary>
    ''' Pass a face and get transient key
    ''' </summary>
    '''<param name="oFace">Part or Surface model face to query. Type: Object</param>
    '''<returns>Transient Key. Type: Integer</returns>
    Friend Function f_AI_Feat_GetFaceTransientKey(ByVal oFace As Object) As Integer
        Try
            Return oFace.TransientKey
        Catch
            Err.Clear()
            ' Failure returns 0, which looks like a real key value.
            Return Nothing
        End Try
    End Function
#End Region
#Region "Edges"
    Friend Function f_AI_Feat_GetEdgeGeometryType(ByVal oEdge As Object) As Inventor.CurveTypeEnum
        Try
            ' The late-bound value is converted to CurveTypeEnum. The Nothing fallback becomes the
            ' enum's zero member, which the arc checks below will not treat as kCircularArcCurve.
            Return oEdge.GeometryType
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function
    Friend Function f_AI_Feat_GetEdgePointOnEdge(ByVal oEdge As Object) As Inventor.Point
        Try
            ' f_AI_Feat_MidPointBetween2Edges uses this to get one point from each edge.
            Return oEdge.PointOnEdge
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function
#End Region
#Region "Features"
    Friend Function f_AI_Feat_GetFeatureFaces(ByVal oFeature As Object) As Object
        Try
            Return oFeature.Faces
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function
    Friend Function f_AI_Feat_GetFeatureProfile(ByVal oFeature As Object) As Object
        Try
            ' Two late-bound steps, Definition then Profile; a failure at either one returns
            ' Nothing, including for features whose definition has no Profile member.
            Return oFeature.Definition.Profile
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function
    Friend Function f_AI_Feat_GetFeatureSurfaceBody(ByVal oFeature As Object) As Object
        Try
            Return oFeature.SurfaceBody
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function
    Friend Sub f_AI_Feat_SetParentFeatures(ByVal oFeature As Object, ByVal oOBJColl As Inventor.ObjectCollection)
        Try
            ' Errors are swallowed, so the caller gets no sign of whether the parent features were
            ' assigned.
            oFeature.ParentFeatures = oOBJColl
        Catch
            Err.Clear()
        End Try
    End Sub
#End Region
#Region "Work Axis"
    Friend Function f_AI_Feat_GetWorkAxisDefinitionType(ByVal oWAxis As Object) As Inventor.WorkAxisDefinitionEnum
        Try
            Return oWAxis.DefinitionType
        Catch
            Err.Clear()
            ' On failure the Nothing fallback becomes the enum's zero member rather than a marked
            ' unknown value.
            Return Nothing
        End Try
    End Function
    Friend Function f_AI_Feat_GetWorkAxisDrivenBy(ByVal oWAxis As Object) As Object
        Try
            Return oWAxis.DrivenBy
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function
    Friend Function f_AI_Feat_IsWorkAxisCoordSysElement(ByVal oWAxis As Object) As Boolean
        Try
            Return oWAxis.IsCoordinateSystemElement
        Catch
            Err.Clear()
            ' This flag reader and the two below return False outright on failure, so a failed
            ' read looks like "not a coordinate-system, pattern or construction element".
            Return False
        End Try
    End Function
    Friend Function f_AI_Feat_IsWorkAxisPatternElement(ByVal oWAxis As Object) As Boolean
        Try
            Return oWAxis.IsPatternElement
        Catch
            Err.Clear()
            Return False
        End Try
    End Function
    Friend Function f_AI_Feat_IsWorkAxisConstruction(ByVal oWAxis As Object) As Boolean
        Try
            Return oWAxis.IsConstruction
        Catch
            Err.Clear()
            Return False
        End Try
    End Function
    Friend Function f_AI_Feat_GetWorkAxisLine(ByVal oWAxis As Object) As Inventor.Line
        Try
            Return oWAxis.Line
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function
    Friend Sub f_AI_Feat_SetWorkAxisSize(ByVal oWAxis As Object,
                                         ByVal oStartPoint As Object,
                                         ByVal oEndPoint As Object)
        Try
            ' oStartPoint and oEndPoint go to SetSize untyped; any rejection is swallowed without
            ' a signal.
            oWAxis.SetSize(oStartPoint, oEndPoint)
        Catch
            Err.Clear()
        End Try
    End Sub
#End Region
#Region "Work Point"
    Friend Function f_AI_Feat_GetWorkPointPoint(ByVal oWP As Object) As Inventor.Point
        Try
            Return oWP.Point
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function
    Friend Function f_AI_Feat_GetWorkPointDefinition(ByVal oWP As Object) As Object
        Try
            Return oWP.Definition
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function
    Friend Function f_AI_Feat_GetCentroidWPDefEntities(ByVal oDef As Object) As Object
        Try
            ' Reads Entities from a definition such as one returned by
            ' f_AI_Feat_GetWorkPointDefinition; a definition without that member returns Nothing.
            Return oDef.Entities
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function
#End Region
#Region "New"
    Friend Function f_AI_Feat_MidPointBetween2Edges(ByVal oE1 As Inventor.Edge,
                                                    ByVal oE2 As Inventor.Edge) As Inventor.Point
        Try
            ' Builds a segment from one point on each edge and returns its midpoint, so the result
            ' depends on which points PointOnEdge picks. If either point is Nothing, the outcome
            ' depends on how the geometry helpers handle that, and any exception gives Nothing.
            Dim m_LineSegment As Inventor.LineSegment = f_AI_Geo_CreateLineSegment(f_AI_Feat_GetEdgePointOnEdge(oE1), f_AI_Feat_GetEdgePointOnEdge(oE2))
            Return f_AI_Geo_LineSegMidPoint(m_LineSegment)
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function
    Friend Function f_AI_Feat_TangentArcEdgeSameCenter(ByVal oArc As Inventor.Arc3d,
                                                       ByVal oEdge As Inventor.Edge) _
                                                       As Inventor.Edge
        Try
            ' Returns the first arc edge, in the order of this collection, whose centre matches
            ' oArc's centre; so when several edges qualify, the collection order decides which one
            ' wins.
            For Each m_Edge As Inventor.Edge In f_Edges_Edge_TangentiallyConnectedEdges(oEdge)
                ' Only circular arc edges other than oEdge itself are compared; Is compares object
                ' references, not geometry.
                If f_AI_Feat_GetEdgeGeometryType(m_Edge) = Inventor.CurveTypeEnum.kCircularArcCurve And Not m_Edge Is oEdge Then
                    ' This CType throws if the geometry is not an Arc3d, and since the Try wraps
                    ' the whole loop, that ends the entire search with Nothing rather than just
                    ' skipping this edge.
                    Dim tmpPointArc1 = f_Geometry_Center(CType(f_Edge_Geometry(m_Edge), Inventor.Arc3d))
                    Dim tmpPointArc2 = f_Geometry_Center(oArc)
                    ' Each coordinate pair matches when it differs by less than 0.01, in the API's
                    ' internal length units. So 1.234 and 1.2349 match, and 1.234 and 1.236 match
                    ' too, as they are only 0.002 apart.
                    If Math.Abs(tmpPointArc1.X - tmpPointArc2.X) < 0.01 And Math.Abs(tmpPointArc1.Y - tmpPointArc2.Y) < 0.01 And Math.Abs(tmpPointArc1.Z - tmpPointArc2.Z) < 0.01 Then
                        Return m_Edge
                    End If
                End If
            Next
        Catch
            ' After an exception in the loop, control falls through to the Nothing below, so any
            ' remaining candidates are never checked.
            Err.Clear()
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns True at the first circular arc edge of oTFace that f_AI_Geo_Arc3dSameStartPoint
    ''' accepts against oFound_ARC3d. Other curve types are skipped, and no match or any exception
    ''' returns False.
    ''' </summary>
    Friend Function f_AI_Feat_FaceHasArc3dEdge(ByVal oTFace As Inventor.Face, ByVal oFound_ARC3d As Inventor.Arc3d) As Boolean
        Try
            For Each oEdge As Inventor.Edge In f_Face_Edges(oTFace)
                If f_AI_Feat_GetEdgeGeometryType(oEdge) = Inventor.CurveTypeEnum.kCircularArcCurve Then
                    Dim oArc3d As Inventor.Arc3d = CType(f_Edge_Geometry(oEdge), Inventor.Arc3d)
                    If f_AI_Geo_Arc3dSameStartPoint(oArc3d, oFound_ARC3d) Then
                        Return True
                    End If
                End If
            Next
        Catch
            Err.Clear()
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Checks the face itself first, then each of its tangent faces, and stops at the first match.
    ''' </summary>
    Friend Function f_AI_Feat_FaceOrTangentsHaveArc3d(ByVal oTempFace As Inventor.Face, ByVal oFound_ARC3d As Inventor.Arc3d) As Boolean
        Try
            If f_AI_Feat_FaceHasArc3dEdge(oTempFace, oFound_ARC3d) Then Return True
            ' If TangentFaces cannot be read, the helper returns Nothing, the For Each over it
            ' throws, and the Catch returns False. Errors inside f_AI_Feat_FaceHasArc3dEdge are
            ' handled inside that function and never reach this Catch.
            For Each oTFace As Inventor.Face In CType(f_AI_Feat_GetFaceTangentFaces(oTempFace), IEnumerable)
                If f_AI_Feat_FaceHasArc3dEdge(oTFace, oFound_ARC3d) Then Return True
            Next
        Catch
            Err.Clear()
        End Try
        Return False
    End Function
#End Region
End Class
