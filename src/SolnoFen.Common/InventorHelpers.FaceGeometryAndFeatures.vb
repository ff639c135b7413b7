' Helpers for faces of Inventor parts and assemblies. They let the user pick a face or work plane
' and turn the camera onto it, build an axis line or a box-clipped axis segment from a round face,
' walk a face's creating feature up its parent chain to the root features, group faces by that
' root, and test whether a point lies inside a face's shell. Most accessors wrap one late-bound
' property read in Try/Catch and return Nothing on any failure, so callers test for Nothing
' instead of catching exceptions. The axis helpers chain f_Faces_FaceGeometry,
' f_Faces_FaceGeometry_AxisVector and f_Faces_RoundFace_CenterPoint. The feature helpers chain
' f_Faces_ParentFeatures into f_Face_SourceFeatures_Only, and that into f_Face_SourceFeature_Only.
#If Not Version_Dotnet Then
Imports System.IO.Path
#End If
Imports Inventor


Partial Friend Class InventorHelpers

    ''' <summary>
    ''' Returns True as soon as one edge of the face has Circle geometry. An error while enumerating
    ''' edges or reading their geometry is swallowed, and the result is then False.
    ''' </summary>
    Private Function HasCircularEdge(ByVal oTFace As Object) As Boolean
        Try
            Dim mEdgeGeometry As Object
            For Each sEdge As Object In f_Face_Edges(oTFace)
                mEdgeGeometry = f_Edge_Geometry(sEdge)
                If Not mEdgeGeometry Is Nothing AndAlso TypeOf mEdgeGeometry Is Circle Then Return True
            Next
        Catch
            Err.Clear()
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Lets the user pick a face, or a work plane when oUSeFace is False, and turns the view onto
    ''' it. The pick repeats through the together label until it is accepted. oTDoc is ByRef and may
    ''' be replaced by the document check. The result is Nothing when that check fails, when the
    ''' document is neither an assembly nor a part, or when the pick is cancelled.
    ''' </summary>
    Friend Function f_PicObjectForCameraView(ByRef oTDoc As Document,
                                             Optional ByVal oUSeFace As Boolean = True,
                                             Optional ByVal oResetViewCube As Boolean = False) As Object

        oTDoc = f_Document_Check_ChangeOfActiveDocument(oTDoc, True, False)
        If oTDoc Is Nothing Then Return Nothing
        If Not f_Dcoument_CheckDocumentTypesIsAssOrPart(oTDoc, False) Then Return Nothing

        Dim mTObj As Object
        Dim mG As Object
        Dim oViewOrientation As String

' This is the loop target. mTObj and mG are reset on each pass so that a failed geometry read
' never leaves the previous pick's geometry in place.
together:
        mTObj = Nothing
        mG = Nothing
        If oUSeFace Then
            mTObj = f_App_CommandManager_Pick(SelectionFilterEnum.kPartFaceFilter, aVar.aStr32)
            If mTObj Is Nothing Then Return Nothing
            ' For a non-planar face, this geometry may have no normal. The axis test below then
            ' gives Nothing, and the user is asked to pick again.
            mG = f_Faces_FaceGeometry(mTObj)
        Else
            mTObj = f_App_CommandManager_Pick(SelectionFilterEnum.kWorkPlaneFilter, aVar.aStr33)
            If mTObj Is Nothing Then Return Nothing
            mG = f_WPlanes_WorkPlane_Plane(mTObj)
        End If

        f_SelectOBJeAndLookAtSelOBJ(oTDoc, mTObj, oResetViewCube)
        S_App_UserInterfaceManager_DoEvents()

        ' When the current view orientation is a non-empty string that differs from aVar.aStr34,
        ' the pick is accepted without the normal test.
        oViewOrientation = f_Camera_ViewCube_ViewOrientationType(Nothing)

        If f_String_IsNotEmptyAndNotNothing(oViewOrientation) Then
            If oViewOrientation <> aVar.aStr34 Then Return mTObj
        End If

        ' Otherwise, and also when the orientation string is empty, the pick is accepted only if
        ' the geometry's normal lies along a global axis.
        If f_SelectedObjectIsNormalToOneOfOriginAxies(mG) Is Nothing = False Then
            Return mTObj
        Else
            ' After the message the pick starts over. The loop ends only when a pick is accepted
            ' or cancelled.
            S_Msgbox(aVar.aStr35, MsgBoxStyle.Information, Nothing)

            GoTo together
        End If

    End Function
    ''' <summary>
    ''' The object is accepted when any component of .normal has an absolute value of exactly 1. For
    ''' example, (0,0,-1) passes and (0,0.7071,0.7071) fails. Geometry without a normal makes the
    ''' late-bound read throw, which gives Nothing. The normal itself is returned, so callers test
    ''' for Nothing rather than a Boolean.
    ''' </summary>
    Friend Function f_SelectedObjectIsNormalToOneOfOriginAxies(ByVal oTSurfaceGeometry As Object) As Object
        Try
                If Math.Abs(oTSurfaceGeometry.normal.X) = 1 _
                    Or Math.Abs(oTSurfaceGeometry.normal.Y) = 1 _
                    Or Math.Abs(oTSurfaceGeometry.normal.Z) = 1 Then Return oTSurfaceGeometry.normal
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' The object is selected alone before Look At runs, because that command acts on the current
    ''' selection. The view cube is then optionally reset to front, the view is zoomed to fit, and
    ''' the selection is cleared again. A failed clear or select returns Nothing, which converts to
    ''' False.
    ''' </summary>
    Friend Function f_SelectOBJeAndLookAtSelOBJ(ByVal oTDoc As Document, ByVal oTSurface As Object, Optional ByVal oResetViewCube As Boolean = False) As Boolean
        Dim oSelSet As SelectSet
        oSelSet = f_Document_SelectSet(oTDoc)

        If Not f_Document_SelectSet_ClearSelection(oSelSet) Then Return Nothing
        If Not f_Document_SelectSet_Select(oSelSet, oTSurface) Then Return Nothing
        S_App_CommandManager_LookAtSelectedCMD()
        If oResetViewCube Then S_App_CommandManager_AppViewCubeViewResetToFrontCmd()
        S_App_CommandManager_AppZoomAll()
        f_Document_SelectSet_ClearSelection(oSelSet)
        Return True
    End Function
    ''' <summary>
    ''' The axis helpers and f_PicObjectForCameraView rely on this returning Nothing when the
    ''' Geometry read fails.
    ''' </summary>
    Friend Function f_Faces_FaceGeometry(ByVal oTFace As Object) As Object
        Try
            Return oTFace.Geometry
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Geometry without an Axis member makes the late-bound read fail, and Nothing is returned.
    ''' </summary>
    Friend Function f_Faces_FaceGeometry_AxisVector(ByVal oGeometry As Object) As UnitVector
        Try
            Return oGeometry.Axis
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Builds an unbounded line through the face's center point along its axis. If the axis or the
    ''' center is Nothing, .AsVector or the line creation throws, and the empty Catch yields
    ''' Nothing.
    ''' </summary>
    Friend Function f_Faces_Face_AxisLine(ByVal oTFace As Object) As Line
        Try
            Dim mFaceGeom As Object
            Dim mAxisVector As UnitVector
            Dim mCenterPoint As Point

            mFaceGeom = f_Faces_FaceGeometry(oTFace)
            mAxisVector = f_Faces_FaceGeometry_AxisVector(mFaceGeom)
            mCenterPoint = f_Faces_RoundFace_CenterPoint(oTFace)

            Return f_oTG_CreateLine(mCenterPoint, mAxisVector.AsVector)
        Catch

        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Uses the same axis and center as f_Faces_Face_AxisLine, but trims the line to the face's
    ''' range box, giving a finite segment.
    ''' </summary>
    Friend Function f_Faces_Face_LineSegment(ByVal oTFace As Object) As LineSegment
        Try
            Dim mFaceGeom As Object
            Dim mAxisVector As UnitVector
            Dim mFaceBox As Box
            Dim mCenterPoint As Point


            mFaceGeom = f_Faces_FaceGeometry(oTFace)
            mAxisVector = f_Faces_FaceGeometry_AxisVector(mFaceGeom)
            mFaceBox = f_Face_Evaluator_RangeBox(oTFace)
            mCenterPoint = f_Faces_RoundFace_CenterPoint(oTFace)

            Return ClipLineToBox(mCenterPoint, mAxisVector.AsVector, mFaceBox)
        Catch

        End Try

        Return Nothing
    End Function
    ''' <summary>
    ''' Uses the slab method. For each coordinate, the line parameter t is limited to the interval
    ''' where that coordinate lies between the box's min and max. The segment runs from the largest
    ''' entry value to the smallest exit value, with points at center + t * unit direction.
    ''' </summary>
    Private Function ClipLineToBox(ByVal oCenterPoint As Point, ByVal oAxisVector As Vector, ByVal oFaceBox As Box) As LineSegment
        Try
            Dim mUnitVector As UnitVector
            Dim mTmin As Double
            Dim mTmax As Double
            Dim mPoint As Point
            Dim mOrigin As Double()
            Dim mDirection As Double()
            Dim mBoxMin As Double()
            Dim mBoxMax As Double()
            Dim mIndex As Integer
            Dim mPoint1 As Point
            Dim mPoint2 As Point
            Dim mVectorP1 As Vector
            Dim mVectorP2 As Vector

            mUnitVector = oAxisVector.AsUnitVector

            ' Starting fully open lets the first non-parallel axis set the interval.
            mTmin = Double.MinValue
            mTmax = Double.MaxValue

            mPoint = oCenterPoint
            mOrigin = {mPoint.X, mPoint.Y, mPoint.Z}
            mDirection = {mUnitVector.X, mUnitVector.Y, mUnitVector.Z}

            mBoxMin = {oFaceBox.MinPoint.X, oFaceBox.MinPoint.Y, oFaceBox.MinPoint.Z}
            mBoxMax = {oFaceBox.MaxPoint.X, oFaceBox.MaxPoint.Y, oFaceBox.MaxPoint.Z}

            ' Example: origin (1,1,0), direction (0,0,1), box from (0,0,-2) to (3,3,5). For x and
            ' y the direction is 0, and the origin lies inside both ranges. For z, t1 = -2 and t2
            ' = 5, so the segment runs from z = -2 to z = 5.
            For mIndex = 0 To 2
                ' Components below 1e-7 count as parallel to that slab, which avoids dividing by a
                ' value near zero.
                If Math.Abs(mDirection(mIndex)) > 0.0000001 Then
                    Dim mT1 As Double = (mBoxMin(mIndex) - mOrigin(mIndex)) / mDirection(mIndex)
                    Dim mT2 As Double = (mBoxMax(mIndex) - mOrigin(mIndex)) / mDirection(mIndex)

                    ' Min and Max order t1 and t2, since a negative direction component makes t1
                    ' greater than t2.
                    mTmin = Math.Max(mTmin, Math.Min(mT1, mT2))
                    mTmax = Math.Min(mTmax, Math.Max(mT1, mT2))
                Else
                    ' A line that runs parallel to a slab and starts outside it never enters the
                    ' box.
                    If mOrigin(mIndex) < mBoxMin(mIndex) Or mOrigin(mIndex) > mBoxMax(mIndex) Then
                        Return Nothing
                    End If
                End If
            Next

            ' Copies are moved so the caller's center point stays unchanged by TranslateBy.
            mPoint1 = oCenterPoint.Copy
            mPoint2 = oCenterPoint.Copy

            mVectorP1 = mUnitVector.AsVector
            mVectorP1.ScaleBy(mTmin)
            mPoint1.TranslateBy(mVectorP1)

            mVectorP2 = mUnitVector.AsVector
            mVectorP2.ScaleBy(mTmax)
            mPoint2.TranslateBy(mVectorP2)

            Return f_Application_TransientGeometry.CreateLineSegment(mPoint1, mPoint2)
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Sphere and torus faces yield their center point, and cylinder and cone faces their base
    ''' point. Any other surface type falls back to the center of the face's range box. Each TryCast
    ''' matches the SurfaceType it is guarded by.
    ''' </summary>
    Friend Function f_Faces_RoundFace_CenterPoint(ByVal oFace As Object) As Point
        Try
            Dim mGeom As Object
            Dim mSurfaceType As Object
            mGeom = f_Faces_FaceGeometry(oFace)
            mSurfaceType = oFace.SurfaceType
            If mSurfaceType = SurfaceTypeEnum.kSphereSurface Then Return TryCast(mGeom, Sphere).CenterPoint
            If mSurfaceType = SurfaceTypeEnum.kTorusSurface Then Return TryCast(mGeom, Torus).CenterPoint
            If mSurfaceType = SurfaceTypeEnum.kCylinderSurface Then Return TryCast(mGeom, Cylinder).BasePoint
            If mSurfaceType = SurfaceTypeEnum.kConeSurface Then Return TryCast(mGeom, Cone).BasePoint
            Return f_RangeBox_GetBoxCenter(f_Face_Evaluator(oFace).RangeBox)
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    Friend Function f_Face_PointOnFace(ByVal oTFace As Object) As Point
        Try
            Return oTFace.PointOnFace
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' On failure this returns Nothing. ClipLineToBox then throws on MinPoint, and
    ''' f_Faces_Face_LineSegment returns Nothing.
    ''' </summary>
    Friend Function f_Face_Evaluator_RangeBox(ByVal oTFace As Object) As Box
        Try
            Return oTFace.Evaluator.RangeBox
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns the creating feature's parent features when there are any. Otherwise it returns a
    ''' new collection holding only the creating feature. A face with no creating feature gives
    ''' Nothing.
    ''' </summary>
    Friend Function f_Faces_ParentFeatures(ByVal oTFace As Object) As ObjectCollection
        Try
            Dim mOC As ObjectCollection
            Dim oPartFeature As PartFeature
            Dim mObjC As ObjectCollection

            mOC = f_OBJColl_Create_New_OBJColl()

            oPartFeature = f_Faces_CreatedByFeature(oTFace)

            If oPartFeature Is Nothing Then Return Nothing

            S_OBJColl_add_OBJ(mOC, oPartFeature)

            mObjC = f_Feature_ParentFeatures(oPartFeature)

            If f_OBJColl_IsNothingOrEmpty(mObjC) Then Return mOC

            Return mObjC
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    Friend Function f_Faces_CreatedByFeature(ByVal oTFace As Object) As PartFeature
        Try
            Return oTFace.CreatedByFeature
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Reduces the root features found by f_Face_SourceFeatures_Only to a single object.
    ''' </summary>
    Friend Function f_Face_SourceFeature_Only(ByVal oTFace As Object) As Object
        Dim mObjC As ObjectCollection
        Dim mFaceEvaluator1 As SurfaceEvaluator
        Dim mFaceEvaluator2 As SurfaceEvaluator

        Try
            mObjC = f_Face_SourceFeatures_Only(oTFace)

            ' A face whose feature chain yields no root gives Nothing.
            If QuaneRia.GuiFactory.f_OBJColl_IsNothingOrEmpty(mObjC) Then Return Nothing

            ' With one root it is returned directly. With several, the first root whose .Faces
            ' item has an evaluator area within 0.0001 of this face's area wins. Items without an
            ' evaluator are skipped.
            If mObjC.Count = 1 Then
                Return mObjC.Item(1)
            Else
                For Each sObj As Object In mObjC
                    For Each eObj As Object In sObj.Faces
                        mFaceEvaluator1 = f_Face_Evaluator(oTFace)
                        mFaceEvaluator2 = f_Face_Evaluator(eObj)

                        If mFaceEvaluator1 Is Nothing Or mFaceEvaluator2 Is Nothing Then Continue For

                        If f_Math_IsEqual(mFaceEvaluator1.Area, mFaceEvaluator2.Area, 0.0001) Then Return sObj
                    Next
                Next

            End If
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Walks the feature tree upward one level per pass. In each pass, features without parents go
    ''' into mFeatures, while the parents of the others are gathered as the next pass's work list.
    ''' Example: a face made by C, whose parent is B, whose parent A has none. The start list is
    ''' {B}. Pass 1 gathers {A}. Pass 2 puts A into mFeatures and gathers nothing, so the result is
    ''' {A}.
    ''' </summary>
    Friend Function f_Face_SourceFeatures_Only(ByVal oTFace As Object) As ObjectCollection

        Dim mFeatures As ObjectCollection
        Dim mschonFeature As ObjectCollection
        Dim mHoleThreadFaces As ObjectCollection
        Dim mCC As Object


        Try
            mFeatures = f_OBJColl_Create_New_OBJColl()

            mschonFeature = f_Faces_ParentFeatures(oTFace)

            ' mHoleThreadFaces is the work list of the current pass, and mschonFeature collects
            ' the parents found during it. It is emptied at the start of every pass.
            mHoleThreadFaces = f_OBJColl_CopyValuesFromOBJEnumsToObJColl(mschonFeature)

Next_Step:
            S_OBJColl_Remove_all_Items(mschonFeature)

            For Each sObj As Object In mHoleThreadFaces
                Dim mParent As ObjectCollection

                mParent = f_Feature_ParentFeatures(sObj)

                If f_OBJColl_IsNothingOrEmpty(mParent) Then
                    mCC = mFeatures
                    S_OBJColl_add_OBJ(mCC, sObj)
                    mFeatures = mCC
                Else
                    mCC = mschonFeature
                    S_OBJColl_Move_Items_to_source(mCC, mParent)
                    mschonFeature = mCC
                End If

            Next

            ' A pass that finds no further parents ends the walk.
            If f_OBJColl_IsNothingOrEmpty(mschonFeature) Then GoTo Exit_Step

            ' The collected parents replace the finished work list, and the next pass starts.
            S_OBJColl_Remove_all_Items(mHoleThreadFaces)

            mCC = mHoleThreadFaces
            S_OBJColl_Move_Items_to_source(mCC, mschonFeature)
            mHoleThreadFaces = mCC

            GoTo Next_Step
Exit_Step:
            S_OBJColl_UpdateIfEmpty(mFeatures)
            Return mFeatures

        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Groups faces by their root feature. A face whose root is already a key in
    ''' oListOfHoleAndThreadFeatureAndFaces is appended to that list, which changes the caller's
    ''' dictionary. Other faces go into a new dictionary keyed by root, and that dictionary is
    ''' returned. Faces with no root are dropped.
    ''' </summary>
    Friend Function f_Faces_CheckParentFeatureAndAddToList(ByRef oListOfRoundedFaces As List(Of Object),
                                                           ByRef oListOfHoleAndThreadFeatureAndFaces As Dictionary(Of Object, List(Of Object))) As Dictionary(Of Object, List(Of Object))
        Try
            Dim mFaceObject As Object
            Dim mHoleThreadFeature As Object
            Dim mRoundFacesDoc As New Dictionary(Of Object, List(Of Object))
            Dim mListOfRoundFace As List(Of Object)
            Dim mListOfRoundHoleFaceSucces As List(Of Object)

            For Each mFaceObject In oListOfRoundedFaces
                mHoleThreadFeature = QuaneRia.GuiFactory.f_Face_SourceFeature_Only(mFaceObject)

                If Not mHoleThreadFeature Is Nothing Then

                    mListOfRoundHoleFaceSucces = Nothing

                    If oListOfHoleAndThreadFeatureAndFaces.TryGetValue(mHoleThreadFeature, mListOfRoundHoleFaceSucces) Then
                        mListOfRoundHoleFaceSucces.Add(mFaceObject)
                    Else

                        mListOfRoundFace = Nothing

                        If mRoundFacesDoc.TryGetValue(mHoleThreadFeature, mListOfRoundFace) Then
                            mListOfRoundFace.Add(mFaceObject)
                        Else
                            Dim mList As New List(Of Object) From {mFaceObject}
                            mRoundFacesDoc.Add(mHoleThreadFeature, mList)
                        End If

                    End If

                End If
            Next

            Return mRoundFacesDoc

        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    Friend Function f_Face_Evaluator(ByVal oTFace As Object) As SurfaceEvaluator
        Try
            Return oTFace.Evaluator
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' True only when IsPointInside returns exactly 30979L for the point. Any other result, a
    ''' missing shell or an error gives False.
    ''' </summary>
    Friend Function f_FaceShell_Point_OnContainment(ByVal oCDEF As ComponentDefinition, ByVal oFace As Face, ByVal oInsPoint As Point) As Boolean
        Dim mFaceShell As FaceShell
        Dim mP() As Double
        Try

            mFaceShell = GetFaceShell(oCDEF, oFace)
            If mFaceShell Is Nothing Then Return False
            mP = {oInsPoint.X, oInsPoint.Y, oInsPoint.Z}

            If mFaceShell.IsPointInside(mP, True) = 30979L Then Return True
        Catch
            Err.Clear()
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Performs the same containment test as f_FaceShell_Point_OnContainment, after mapping the 2D
    ''' sketch point to model coordinates through oSketch.
    ''' </summary>
    Friend Function f_FaceShell_Point2D_OnContainment(ByVal oCDEF As ComponentDefinition, ByVal oFace As Face, ByVal oInsPoint As Point2d, ByVal oSketch As PlanarSketch) As Boolean
        Dim mFaceShell As FaceShell
        Dim mP() As Double
        Dim mTPoint As Point

        Try

            mFaceShell = GetFaceShell(oCDEF, oFace)
            If mFaceShell Is Nothing Then Return False

            mTPoint = f_Points_GetPoint2dGlobalCooridnate(oSketch, oInsPoint)

            mP = {mTPoint.X, mTPoint.Y, mTPoint.Z}

            If mFaceShell.IsPointInside(mP, True) = 30979L Then Return True
        Catch
            Err.Clear()
        End Try
        Return False
    End Function
    Private Function GetFaceShell(ByVal oCDEF As ComponentDefinition, ByVal oFace As Face) As FaceShell
        Try
            Return oFace.FaceShell
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' On error, Nothing is returned, which converts to False, so a failed read is reported as a
    ''' non-void shell.
    ''' </summary>
    Friend Function f_FaceShell_IsVoid(ByVal oFaceShell As FaceShell) As Boolean
        Try
            Return oFaceShell.IsVoid = True
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
End Class
