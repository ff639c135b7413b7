' Helpers for an Inventor add-in that wrap Inventor API calls for hole and thread faces, sketch
' profiles, model states, parameters, enum text, renaming, centroid work points, work planes,
' edges and points. Almost every helper swallows errors and returns Nothing, False, -1 or an empty
' string, so callers must check the result. Work-point creation first calls the centroid lookup
' helpers, so a work point already built on the same edge loop is reused. Several helpers bind
' late through Object so one call works for more than one component definition type.
Imports SolnoFen.Shield.M_Librarys
Imports Inventor

Partial Friend Class InventorHelpers


#Region "AssemblyCheck"


#Region "Assembly_AccessPointCheck"


    ''' <summary>
    ''' Maps each hole feature, then each thread feature, to its faces. Hole features are copied
    ''' first and their faces pooled. A thread feature whose faces overlap any pooled face is left
    ''' out. An accepted thread feature's faces also join the pool, so a later thread feature
    ''' sharing them is dropped too. Returns Nothing when both collections are empty or any call
    ''' throws.
    ''' </summary>
    Friend Function f_Features_HoleAndThreadFeaturesAndTheirFaces(oTDoc As Document) As Dictionary(Of Object, List(Of Object))
        Try
            Dim oCDEF As ComponentDefinition = f_Document_CDEF(oTDoc)
            Dim oPFeats As PartFeatures = f_CDEF_PartFeatures(oCDEF)
            Dim oHFeats As HoleFeatures = f_Features_HoleFeatures(oPFeats)
            Dim oTFeats As ThreadFeatures = f_Features_ThreadFeatures(oPFeats)


            If f_OBJColl_IsNothingOrEmpty(oHFeats) And f_OBJColl_IsNothingOrEmpty(oTFeats) Then
                Return Nothing
            End If

            Dim oFeatsDict As New Dictionary(Of Object, List(Of Object))


            Dim oAllFacesFromInnerFeats As New List(Of Object)
            If Not f_OBJColl_IsNothingOrEmpty(oHFeats) Then

                ' The face lists gathered here seed the pool that later thread features are
                ' checked against.
                Dim oHoleFeatsWithFaces As Dictionary(Of Object, List(Of Object)) = f_Features_GetFaces(oHFeats)
                If Not f_List_CheckListIsNothingOrEmpty(oHoleFeatsWithFaces) Then
                    f_List_Dictionary_CopyFromOneListToAnother(oFeatsDict, oHoleFeatsWithFaces)
                    For Each oFeatWithFaces As KeyValuePair(Of Object, List(Of Object)) In oHoleFeatsWithFaces
                        If f_List_CheckListIsNothingOrEmpty(oFeatWithFaces.Value) Then Continue For

                        oAllFacesFromInnerFeats.AddRange(oFeatWithFaces.Value)
                    Next
                End If
            End If

            If oTFeats.Count > 0 Then
                Dim oThreadFeatsWithFaces As Dictionary(Of Object, List(Of Object)) = f_Features_GetFaces(oTFeats)

                If Not f_List_CheckListIsNothingOrEmpty(oThreadFeatsWithFaces) Then
                    For Each oTFeatWithFaces As KeyValuePair(Of Object, List(Of Object)) In oThreadFeatsWithFaces

                        ' -- Check if the faces where already found
                        If f_Faces_AnySameInList(oTFeatWithFaces.Value, oAllFacesFromInnerFeats) Then Continue For

                        ' Indexer assignment adds the thread feature or replaces an existing key.
                        ' It is stored before its own face list is checked for emptiness, so a
                        ' feature with no faces still gets an entry.
                        oFeatsDict(oTFeatWithFaces.Key) = oTFeatWithFaces.Value
                        If f_List_CheckListIsNothingOrEmpty(oTFeatWithFaces.Value) Then Continue For

                        oAllFacesFromInnerFeats.AddRange(oTFeatWithFaces.Value)
                    Next
                End If

            End If
            Return oFeatsDict
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function


#End Region

#Region "Geometry"


#Region "Sketch"


    ''' <summary>
    ''' Passing True to AddForSolid combines the sketch's closed loops into one profile. Returns
    ''' Nothing if the sketch has no usable closed loop.
    ''' </summary>
    Private Function CreateSolidProfile(ByRef oPlanarSketch As PlanarSketch) As Profile

        Try : Return oPlanarSketch.Profiles.AddForSolid(True)
        Catch : Err.Clear() : End Try
        Return Nothing
    End Function

#End Region

#Region "WantTo_Hide"

#Region "AssemblyCheck_Visibility"

#End Region

#End Region

#Region "ModelState"

#End Region

#Region "Part"

    ''' <summary>
    ''' The cast to Object makes the ModelStates access late-bound, so any definition type exposing
    ''' it works. Types without it fall through to Nothing.
    ''' </summary>
    Friend Function f_ModelStates_ActiveModelState(ByVal oCDEF As ComponentDefinition) As Object
        Try : Return CType(oCDEF, Object).ModelStates.ActiveModelState
        Catch : Err.Clear() : End Try
        Return Nothing
    End Function

    Friend Function f_ModelState_Name(ByVal oModelState As Object) As String
        Try : Return oModelState.Name
        Catch : Err.Clear() : End Try
        Return Nothing
    End Function


#End Region

#Region "Parameters"

    Friend Function f_Document_Parameters_OBJColl(ByVal oTDoc As Document) As ObjectCollection
        Try : Return f_OBJColl_CopyValuesFromOBJEnumsToObJColl(f_Document_Parameters(oTDoc))
        Catch : Err.Clear() : End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' A drawing keeps its parameters on the document itself, while parts and assemblies keep them
    ''' on their component definition.
    ''' </summary>
    Friend Function f_Document_Parameters(ByVal oTDoc As Document) As Parameters

        Try : If f_Is_Doc_a_Drawing(oTDoc) Then Return CType(oTDoc, DrawingDocument).Parameters
            Return CType(f_Document_CDEF(oTDoc), Object).Parameters
        Catch : Err.Clear() : End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Item looks up by name and throws when no parameter has that name, which maps to Nothing
    ''' here.
    ''' </summary>
    Friend Function f_Parameters_Get_Param(ByVal oParameters As Parameters, ByVal oPName As String) As Parameter
        Try : Return oParameters.Item(oPName)
        Catch : Err.Clear() : End Try
        Return Nothing
    End Function

#End Region

    Friend Function f_ObjTypeEnum_GetListOfObjTypeEnum(ByVal oTColl As IEnumerable(Of ObjectTypeEnum)) As List(Of ObjectTypeEnum)
        Dim oObjTEnums As New List(Of ObjectTypeEnum)
        oObjTEnums.AddRange(oTColl)
        Return oObjTEnums
    End Function

#Region "TypeEnum"

    ' -- Used to check DrawingObjects
    Friend Function f_ObjTypeEnum_DrawingViews_DrawViewsTypeEnums() As IEnumerable(Of ObjectTypeEnum)

        Return New ObjectTypeEnum() {ObjectTypeEnum.kBaseDrawingViewObject,
                                     ObjectTypeEnum.kDrawingViewObject,
                                     ObjectTypeEnum.kProjectedDrawingView}

    End Function

    Friend Function f_ObjTypeEnum_Sheet_Partslist_TypeEnums() As IEnumerable(Of ObjectTypeEnum)
        Return New ObjectTypeEnum() {ObjectTypeEnum.kPartsListObject}
    End Function

#End Region


#Region "Enums"


    ''' <summary>
    ''' Enum.Parse is case-sensitive here. On bad text the result is Nothing, which becomes the
    ''' default value of the type, for an enum its zero member.
    ''' </summary>
    Friend Function f_Enum_ConvertTextToEnum(Of Type)(ByVal oText As String) As Type
        Try : Return [Enum].Parse(GetType(Type), oText)
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Example with the default prefix: kPartsListObject loses its first character to give
    ''' PartsListObject. The regex then puts a space before each capital that follows a lowercase
    ''' letter or digit, giving "Parts List Object".
    ''' </summary>
    Friend Function f_Enum_ConvertEnumToString(ByVal value As Object, Optional ByVal oStartChar As String = "k") As String


        Try
            Dim s As String = value.ToString()
            ' Only one character is removed, and only when the text is longer than one character,
            ' so a lone "k" stays as it is.
            If oStartChar <> "" AndAlso s.ToLower.StartsWith(oStartChar.ToLower) AndAlso s.Length > 1 Then
                s = s.Substring(1)
            End If
            Return System.Text.RegularExpressions.Regex.Replace(s, "([a-z0-9])([A-Z])", "$1 $2")
        Catch
            Err.Clear()
            Return String.Empty
        End Try

    End Function


#End Region


    ''' <summary>
    ''' Tries the plain name first, then "Name (1)" up to "Name (oMax)", and stops at the first name
    ''' that takes. An empty name falls back to the plug-in display name. With oUseIndex False, the
    ''' first attempt's result is returned at once.
    ''' </summary>
    Friend Function f_Object_Rename(ByRef Obj As Object, Optional ByVal oNewName As String = "",
                         Optional ByVal oUseIndex As Boolean = True, Optional ByVal oMax As Integer = 1000) As Boolean
        If Not f_String_IsNotEmptyAndNotNothing(oNewName) Then oNewName = f_Plug_in_Active_Display_Name()
        Dim oOK As Boolean

        oOK = f_Object_RenameWithoutIteration(Obj, oNewName)
        If oOK = True OrElse oUseIndex = False Then
            Return oOK
        End If

        For Index As Integer = 1 To oMax
            oOK = f_Object_RenameWithoutIteration(Obj, oNewName & " (" & Index.ToString & ")")
            If oOK Then Exit For

        Next
        Return oOK
    End Function


    Friend Function f_Object_RenameWithoutIteration(ByRef Obj As Object, ByVal oName As String, Optional ByVal oUseIndex As Boolean = True) As Boolean
        ' A failed assignment is ignored here. Success is judged afterwards by reading the name
        ' back, so a rejected or altered name counts as failure.
        Try : Obj.Name = oName
        Catch : Err.Clear() : End Try
        Return f_String_Compare_2Value(Obj.Name, oName)
    End Function

#Region "Work Points"

    ''' <summary>
    ''' Reuses an existing centroid work point on the same edge loop before adding a new one. This
    ''' avoids duplicate points when called again on the same geometry.
    ''' </summary>
    Friend Function f_WPoints_Add_Using_Centroid(ByRef oCDEF As ComponentDefinition, ByRef oEdgeLoop As EdgeLoop,
                                Optional ByVal oConstruction As Boolean = False) As WorkPoint

        Try

            Dim oTWPtMarkerCheck As WorkPoint = f_WPoints_Centroid_Check_alreadyCreatedWP(oCDEF, oEdgeLoop)
            If oTWPtMarkerCheck Is Nothing = False Then Return oTWPtMarkerCheck

            Return CType(oCDEF, Object).WorkPoints.AddByCentroid(oEdgeLoop, oConstruction)
        Catch : Err.Clear() : End Try
        Return Nothing
    End Function

#End Region


#Region "WorkPlanes"

    ''' <summary>
    ''' Adds a work plane parallel to oPlane and tangent to oFace. oProximityPoint picks which
    ''' tangent position is used.
    ''' </summary>
    Friend Function f_WPlanes_AddByPlaneAndTangent(ByRef oCDEF As PartComponentDefinition, ByVal oPlane As Object,
                                  ByVal oFace As Face, ByVal oProximityPoint As Point,
                                  Optional ByVal oConstruction As Boolean = False) As WorkPlane
        Try : Return oCDEF.WorkPlanes.AddByPlaneAndTangent(oPlane, oFace, oProximityPoint, oConstruction)
        Catch : Err.Clear() : End Try
        Return Nothing
    End Function

#End Region

#Region "Edges"


#Region "Edge_Collection"


    Friend Function f_EdgeCollecction_CreateEColl() As EdgeCollection
        Try : Return g_inventorApplication.TransientObjects.CreateEdgeCollection()
        Catch : Err.Clear() : End Try
        Return Nothing
    End Function

#End Region

#Region "EdgeLoops"


    ''' <summary>
    ''' Returns Nothing when no collection can be created or when the loop has no edges, so callers
    ''' never get an empty collection.
    ''' </summary>
    Friend Function f_EdgeLoop_Convert_ELoopToEgeCollection(ByVal oEdgeLoop As EdgeLoop) As EdgeCollection
        Dim oEColl As EdgeCollection
        oEColl = f_EdgeCollecction_CreateEColl()


        If oEColl Is Nothing Then Return Nothing
        For Each oEdge As Edge In oEdgeLoop.Edges
            oEColl.Add(oEdge)
        Next : If oEColl.Count < 1 Then Return Nothing

        Return oEColl
    End Function

#End Region

#End Region

#Region "WPoint"

#Region "Centroid"

    ''' <summary>
    ''' Scans only user work points defined by centroid, skipping origin points. The per-point Try
    ''' keeps one unreadable point from ending the scan.
    ''' </summary>
    Friend Function f_WPoints_Centroid_Check_alreadyCreatedWP(ByVal oCDEF As ComponentDefinition, ByVal oEdgeLoop As EdgeLoop) As WorkPoint
        For Each oTWPt As WorkPoint In CType(oCDEF, Object).WorkPoints
            Try
                If oTWPt.IsCoordinateSystemElement = False And oTWPt.DefinitionType = WorkPointDefinitionTypeEnum.kCentroidWorkPointDefinitionType Then
                    If f_WPoints_Centroid_WPIsUsingSameELoop(oTWPt, oEdgeLoop) Then Return oTWPt
                End If
            Catch : Err.Clear() : End Try
        Next : Return Nothing
    End Function


    Friend Function f_WPoints_Centroid_WPIsUsingSameELoop(ByVal oWP As WorkPoint, ByVal oEdgeLoop As EdgeLoop) As Boolean
        Try
            Dim oDefin As Inventor.CentroidWorkPointDef
            oDefin = oWP.Definition : If oDefin Is Nothing Then Return False
            ' Compares by object identity, not by geometry, so an equivalent but separately
            ' obtained loop object does not match.
            If oDefin.Entities Is oEdgeLoop Then Return True
            Return False
        Catch : Err.Clear() : End Try
        Return False
    End Function


    ''' <summary>
    ''' True when any edge of the work point's centroid loop also appears in oEColl.
    ''' </summary>
    Private Function IsWorkPointUsingEdges(ByVal oWP As WorkPoint, ByVal oEColl As EdgeCollection) As Boolean
        Try : Dim oDefin As Inventor.CentroidWorkPointDef
            oDefin = oWP.Definition : If oDefin Is Nothing Then Return False
            Dim oELoop As EdgeLoop : oELoop = oDefin.Entities
            For Each oEdge As Edge In oELoop.Edges
                If ContainsEdge(oEdge, oEColl) Then Return True
            Next

            Return False
        Catch : Err.Clear() : End Try
        Return False
    End Function

    ''' <summary>
    ''' Linear scan using reference identity.
    ''' </summary>
    Private Function ContainsEdge(ByVal oEdge As Edge, ByVal oEColl As EdgeCollection) As Boolean
        For Each oE As Edge In oEColl
            If oE Is oEdge Then Return True
        Next : Return False
    End Function

#End Region


#End Region

    Friend Function f_WPlanes_WorkPlane_Plane(ByVal oTWP As WorkPlane) As Plane
        Try : Return oTWP.Plane
        Catch : Err.Clear() : End Try
        Return Nothing
    End Function

#Region "Point"

    ''' <summary>
    ''' Converts sketch-space 2D coordinates to a 3D model-space point through the sketch's own
    ''' transform.
    ''' </summary>
    Friend Function f_Points_GetPoint2dGlobalCooridnate(ByVal oSketch As PlanarSketch, ByVal oSKCoords As Point2d) As Point
        Try : Return oSketch.SketchToModelSpace(oSKCoords)
        Catch : Err.Clear() : End Try
        Return Nothing
    End Function

    Friend Function f_Points_CreatePoint2D(Optional ByVal oTX As Double = 0, Optional ByVal oTY As Double = 0) As Point2d
        Try : Return f_Application_TransientGeometry.CreatePoint2d(oTX, oTY)
        Catch : Err.Clear() : End Try
        Return Nothing
    End Function

    Friend Function f_Points_CreatePoint(Optional ByVal oXCoord As Double = 0,
                     Optional ByVal oYCoord As Double = 0, Optional ByVal oZCoord As Double = 0) As Point
        Return f_Application_TransientGeometry.CreatePoint(oXCoord, oYCoord, oZCoord)
    End Function

    Friend Function f_Points_Point_Copy(oPoint As Object) As Object
        Try : Return oPoint.Copy
        Catch : Err.Clear() : End Try
        Return Nothing
    End Function

    Friend Function f_Points_View_TopLeftPosition_CreatePoint2D() As Point2d
        Try : Dim oX As Double, oY As Double
            oX = f_App_ActiveView_PositionValues(0)
            oY = f_App_ActiveView_PositionValues(1)

            ' A coordinate that is exactly zero is treated as unavailable, so a view positioned on
            ' either axis also yields Nothing.
            If oX = 0 Or oY = 0 Then Return Nothing

            Return f_Application_TransientGeometry.CreatePoint2d(oX, oY)
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Same reference short-circuits to True. Otherwise each coordinate goes through f_Math_Ceil
    ''' with oDecimals before comparison, and Z joins in only when both are 3D points. A Point
    ''' paired with a Point2d returns False.
    ''' </summary>
    Friend Function f_Points_2PointsAreTheSame(ByVal oP1 As Object, ByVal oP2 As Object, Optional ByVal oDecimals As Integer = 6) As Boolean
        If oP1 Is oP2 Then Return True
        Dim oXValues() As Double : oXValues = {f_Math_Ceil(oP1.X, oDecimals), f_Math_Ceil(oP2.X, oDecimals)}
        Dim oYValues() As Double : oYValues = {f_Math_Ceil(oP1.Y, oDecimals), f_Math_Ceil(oP2.Y, oDecimals)}

        If TypeOf oP1 Is Point2d And TypeOf oP2 Is Point2d Then
            Return f_Math_ValuesAreEqual(oXValues, oYValues)
        End If
        If TypeOf oP1 Is Point And TypeOf oP2 Is Point Then
            Dim oZValues() As Double : oZValues = {f_Math_Ceil(oP1.Z, oDecimals), f_Math_Ceil(oP2.Z, oDecimals)}
            Return f_Math_ValuesAreEqual(oXValues, oYValues, oZValues)
        End If
        Return False
    End Function

    ''' <summary>
    ''' Left and Right sides sort by X; every other side sorts by Y. Returns -1 when reading the
    ''' point fails.
    ''' </summary>
    Friend Function f_Points2D_GetSoringCoordBySide(ByVal oPoint As Point2d, ByVal oSide As Enum_Side) As Double

        Try
            If oSide = Enum_Side.Left Or oSide = Enum_Side.Right Then
                Return oPoint.X
            End If
            Return oPoint.Y

        Catch : Err.Clear() : End Try
        Return -1
    End Function

    ''' <summary>
    ''' The first element decides the ordering: X, Y, Z for 3D points, otherwise X then Y. An empty
    ''' array throws on the index and yields Nothing. The lambdas bind late, so every element needs
    ''' X and Y members.
    ''' </summary>
    Friend Function f_Points_SortToList(ByVal oTPoints() As Object) As List(Of Object)

        Try : Dim oPoints As New List(Of Object) : oPoints.AddRange(oTPoints)
            If TypeOf (oTPoints(0)) Is Point Then
                Return oPoints.OrderBy(Function(p) p.X).ThenBy(Function(p) p.Y).ThenBy(Function(p) p.Z).ToList
            End If
            Return oPoints.OrderBy(Function(p) p.X).ThenBy(Function(p) p.Y).ToList
        Catch : Err.Clear() : End Try
        Return Nothing

    End Function

    ''' <summary>
    ''' Fills and returns a 3-element array for a Point or a 2-element array for a Point2d. For any
    ''' other object, oCoords keeps whatever the caller passed in.
    ''' </summary>
    Friend Function f_Points_GetPointData(ByVal oPoint3DOr2D As Object, Optional ByRef oCoords() As Double = Nothing) As Double()
        Try
            If TypeOf oPoint3DOr2D Is Inventor.Point Then
                Dim oPoint As Inventor.Point = CType(oPoint3DOr2D, Inventor.Point)
                Dim oCoords3D(2) As Double : oPoint.GetPointData(oCoords3D)
                oCoords = oCoords3D

            ElseIf TypeOf oPoint3DOr2D Is Inventor.Point2d Then
                Dim oPoint As Inventor.Point2d = CType(oPoint3DOr2D, Inventor.Point2d)
                Dim oCoords2D(1) As Double : oPoint.GetPointData(oCoords2D)

                oCoords = oCoords2D
            End If
        Catch
            Err.Clear()

        End Try
        Return oCoords
    End Function


#End Region

#End Region

#End Region

End Class
