' Wraps Inventor API calls for asset libraries, document materials, range boxes and part features
' in helpers that swallow exceptions and return Nothing. Range-box data comes from the component
' definition's RangeBox (via f_Document_CDEF) and is turned into min/max points, per-axis sizes,
' corners and centers. For view-aligned sizes, f_RangeBox_Sizes_ModelSizesToDViews activates the
' document, orients and optionally rolls its camera, then calls f_RangeBox_Sizes_From_CameraView,
' which may also move the camera target. Feature helpers build a solid profile from a sketch and
' try one extent direction before the other. Option Strict Off allows the late-bound member access
' on Object parameters used throughout.
Option Strict Off

Imports Inventor
Imports System.Runtime.InteropServices

Partial Friend Class InventorHelpers

    ''' <summary>
    ''' oNameOrIndex is passed as Object so either a name or a numeric index reaches the collection
    ''' indexer; any exception from the lookup, such as an unknown name, is swallowed and Nothing is
    ''' returned.
    ''' </summary>
    Friend Function f_App_AssetLibrary(ByVal oNameOrIndex As Object) As AssetLibrary
        Try
            'get asset library of the application by name or index
            Return QuaneRia.g_inventorApplication.AssetLibraries(oNameOrIndex)
        Catch
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Index values other than 1, 2 or 3 fall through the Select and reach Return Nothing, as does
    ''' a null library, whose member access throws inside the Try.
    ''' </summary>
    Friend Function f_AssetLibrary_AssetsEnumerator(ByVal oAssetLibrary As AssetLibrary, ByVal oIndex As Integer) As AssetsEnumerator
        Try
            'get assets of library: 1 = appearance, 2 = material, 3 = physical
            Select Case oIndex
                Case 1
                    Return oAssetLibrary.AppearanceAssets
                Case 2
                    Return oAssetLibrary.MaterialAssets
                Case 3
                    Return oAssetLibrary.PhysicalAssets
            End Select
        Catch
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' The document is cast to Object so ActiveMaterial is resolved at run time; a document whose
    ''' runtime type lacks that property throws, and Nothing comes back.
    ''' </summary>
    Friend Function f_Document_ActiveMaterial(ByVal oTDoc As Document) As Inventor.Asset
        Try
            'get active material of document
            Return CType(oTDoc, Object).ActiveMaterial
        Catch
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Same late-bound pattern as f_Document_ActiveMaterial: documents without MaterialAssets give
    ''' Nothing instead of an error.
    ''' </summary>
    Friend Function f_Document_MaterialAssets(ByVal oTDoc As Document) As AssetsEnumerator
        Try
            'get material assets of document
            Return CType(oTDoc, Object).MaterialAssets
        Catch
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Fails to Nothing both when f_Document_CDEF gives no definition and when reading RangeBox
    ''' throws.
    ''' </summary>
    Friend Function f_Document_RangeBox(ByVal oTDoc As Document) As Inventor.Box
        Try
            'get range box of document part or assembly
            Return f_Document_CDEF(oTDoc).RangeBox
        Catch
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Sizes are the absolute extents along the model X, Y and Z axes, each passed to f_Math_Round
    ''' with oDigits (default 1). For min (0,0,0) and max (10.25,4,0.04), the unrounded extents are
    ''' 10.25, 4 and 0.04.
    ''' </summary>
    Friend Function f_Document_RangeBox_sizes(ByVal oTDoc As Document, Optional ByVal oDigits As Integer = 1) As Double()
        Dim tBox As Box = f_Document_RangeBox(oTDoc)

        If tBox Is Nothing Then Return Nothing
        Try
            ' If either point comes back Nothing, the member access below throws, is caught, and
            ' the method returns Nothing.
            Dim tMinPoint As Point = f_Document_RangeBox_MinPoint(tBox)
            Dim tMaxPoint As Point = f_Document_RangeBox_MaxPoint(tBox)

            Dim tX As Double = f_Math_Round(f_Math_ABSValue(tMaxPoint.X - tMinPoint.X), oDigits)
            Dim tY As Double = f_Math_Round(f_Math_ABSValue(tMaxPoint.Y - tMinPoint.Y), oDigits)
            Dim tZ As Double = f_Math_Round(f_Math_ABSValue(tMaxPoint.Z - tMinPoint.Z), oDigits)

            Return {tX, tY, tZ}
        Catch
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Uses 3 digits by default, finer than the 1-digit default of f_Document_RangeBox_sizes, so
    ''' thin extents are less likely to round to zero before the test. A missing box gives False.
    ''' </summary>
    Friend Function f_Document_RangeBox_HasValues(ByVal oTDoc As Document, Optional ByVal oDigits As Integer = 3) As Boolean
        Dim tDoSizes() As Double = f_Document_RangeBox_sizes(oTDoc, oDigits)
        If tDoSizes Is Nothing Then Return False

        ' A single positive axis is enough, so a flat box counts as having values; only three zero
        ' extents give False.
        For Each tD As Double In tDoSizes
            If tD > 0 Then Return True
        Next
        Return False
    End Function
    Friend Function f_Document_RangeBox_MinPoint(ByVal oRBox As Inventor.Box) As Inventor.Point
        Try
            'get min point of RangeBox
            Return oRBox.MinPoint
        Catch
        End Try
        Return Nothing
    End Function
    Friend Function f_Document_RangeBox_MaxPoint(ByVal oRBox As Inventor.Box) As Inventor.Point
        Try
            'get max point of RangeBox
            Return oRBox.MaxPoint
        Catch
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Each corner becomes a position vector from the model origin with the same coordinates.
    ''' f_RangeBox_Sizes_From_CameraView needs vectors for its dot products. Order matches
    ''' f_Document_RangeBox_CornerPoints.
    ''' </summary>
    Friend Function f_Document_RangeBox_CornerVectors(ByVal oRBox As Inventor.Box) As Vector()
        Try
            Dim tPoints() As Point = f_Document_RangeBox_CornerPoints(oRBox)
            Dim tVectors(7) As Vector
            For idx As Integer = 0 To 7
                Dim tP As Point = tPoints(idx)
                Dim dummy() As Double = Nothing
                Dim tData() As Double = f_Points_GetPointData(tP, dummy)
                ' Elements 0, 1 and 2 of the point data are taken as X, Y and Z.
                tVectors(idx) = f_oTG_CreateVector(tData(0), tData(1), tData(2))
            Next
            Return tVectors
        Catch
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Corners follow binary counting over (X,Y,Z), with min as 0 and max as 1 and Z changing
    ''' fastest. For example, index 5 (binary 101) is (maxX, minY, maxZ), and index 7 is the max
    ''' point.
    ''' </summary>
    Friend Function f_Document_RangeBox_CornerPoints(ByVal oRBox As Inventor.Box) As Point()
        Try
            Dim tMinPoint As Point = f_Document_RangeBox_MinPoint(oRBox)
            Dim tMaxPoint As Point = f_Document_RangeBox_MaxPoint(oRBox)

            Return {
                     f_Points_CreatePoint(tMinPoint.X, tMinPoint.Y, tMinPoint.Z),
                     f_Points_CreatePoint(tMinPoint.X, tMinPoint.Y, tMaxPoint.Z),
                     f_Points_CreatePoint(tMinPoint.X, tMaxPoint.Y, tMinPoint.Z),
                     f_Points_CreatePoint(tMinPoint.X, tMaxPoint.Y, tMaxPoint.Z),
                     f_Points_CreatePoint(tMaxPoint.X, tMinPoint.Y, tMinPoint.Z),
                     f_Points_CreatePoint(tMaxPoint.X, tMinPoint.Y, tMaxPoint.Z),
                     f_Points_CreatePoint(tMaxPoint.X, tMaxPoint.Y, tMinPoint.Z),
                     f_Points_CreatePoint(tMaxPoint.X, tMaxPoint.Y, tMaxPoint.Z)
                    }
        Catch
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Projects the eight box corners onto the camera's right, up and view axes and returns the
    ''' spread along each: width, height and depth as seen from this camera. Without a box argument,
    ''' it falls back to the range box of the document shown in the camera's view.
    ''' </summary>
    Friend Function f_RangeBox_Sizes_From_CameraView(ByVal oCamera As Camera, Optional ByVal oRangeBox As Inventor.Box = Nothing) As Double()
        Try
            Dim t_View As Inventor.View = oCamera.SceneObject
            If oRangeBox Is Nothing Then
                Dim t_ModelDoc As Inventor.Document = f_App_View_Document(t_View)
                If t_ModelDoc Is Nothing Then Return Nothing
                oRangeBox = f_Document_RangeBox(t_ModelDoc)
            End If
            If oRangeBox Is Nothing Then Return Nothing

            Dim tVertices() As Vector = f_Document_RangeBox_CornerVectors(oRangeBox)

            ' Called here with Nothing, the helper's result is used as the current target; the
            ' same helper is called below with a point to set the target.
            Dim t_BoxCenter As Inventor.Point = f_Camera_Target(oCamera, Nothing)

            'the RangeBox has to be re-centered about the origin of the part
            Dim t_RangeBoxCenter As Inventor.Point = f_RangeBox_GetBoxCenter(oRangeBox)
            ' Moving the target changes the camera as a side effect of this size query. It happens
            ' only when the two centers are not judged the same at precision argument 6.
            If Not f_Points_2PointsAreTheSame(t_BoxCenter, t_RangeBoxCenter, 6) Then
                'move the camera target to the center of the RangeBox
                f_Camera_Target(oCamera, t_RangeBoxCenter)
            End If

            'Create a coordinate system based on this view
            'by finding three mutually orthogonal unit vectors
            Dim t_ViewDirectionVector As Inventor.UnitVector = f_Camera_ViewDirection(oCamera)
            Dim t_Eye As Inventor.Point = f_Camera_Eye(oCamera, Nothing)
            Dim t_UpVector As Inventor.UnitVector = oCamera.UpVector
            'create the right vector using the cross product to calculate the third, orthogonal, vector
            Dim t_RightVector As Inventor.UnitVector = t_UpVector.CrossProduct(t_ViewDirectionVector)

            'now find the MINmaxes of the RangeBox vertices projected into the eyes coordinates
            Dim t_ViewMinX As Double = 1.0E+308
            Dim t_ViewMinY As Double = 1.0E+308
            Dim t_ViewMinZ As Double = 1.0E+308
            Dim t_ViewMaxX As Double = -1.0E+308
            Dim t_ViewMaxY As Double = -1.0E+308
            Dim t_ViewMaxZ As Double = -1.0E+308
            Dim t_Current As Double
            Dim t_Current2 As Double
            Dim t_Current3 As Double
            ' Example: for the unit cube from (0,0,0) to (1,1,1) and a right axis of
            ' (0.707,0.707,0), corners at (0,0,z) project to 0 and corners at (1,1,z) to 1.414.
            ' The width is 1.414, the cube's X-Y diagonal.
            For Each Verter As Vector In tVertices
                ' Rotate the range box to match the view orientation.
                t_Current = Verter.DotProduct(t_RightVector.AsVector())
                t_Current2 = Verter.DotProduct(t_UpVector.AsVector())
                t_Current3 = Verter.DotProduct(t_ViewDirectionVector.AsVector())
                ' Keep track of the max values in respect to x, y, and z.
                If t_Current < t_ViewMinX Then t_ViewMinX = t_Current
                If t_Current > t_ViewMaxX Then t_ViewMaxX = t_Current
                If t_Current2 < t_ViewMinY Then t_ViewMinY = t_Current2
                If t_Current2 > t_ViewMaxY Then t_ViewMaxY = t_Current2
                If t_Current3 < t_ViewMinZ Then t_ViewMinZ = t_Current3
                If t_Current3 > t_ViewMaxZ Then t_ViewMaxZ = t_Current3
            Next
            'height, width and depth of the rotated range box.
            Dim tX As Double = t_ViewMaxX - t_ViewMinX
            Dim tY As Double = t_ViewMaxY - t_ViewMinY
            Dim tZ As Double = t_ViewMaxZ - t_ViewMinZ
            Return {tX, tY, tZ}

        Catch
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Steps run in order: activate the document, find its view, optionally reset the view cube to
    ''' front, apply the named orientation, optionally roll the camera, then measure. A missing view
    ''' or camera shows a balloon tip and returns Nothing.
    ''' </summary>
    Friend Function f_RangeBox_Sizes_ModelSizesToDViews(ByRef oModelDoc As Document, Optional ByVal oCurrentView_Name As String = "FRONT", Optional ByVal oFilpNr As Integer = 0, Optional ByVal t_ViewCubeReset As Boolean = False) As List(Of Double)
        Try

            Dim tAngle As Double = f_Math_RotationAngle_By45(2)

            f_Activate_Doc(oModelDoc, True)

            Dim tView As Inventor.View = f_View_IterateToGetTheView(oModelDoc)
            If tView Is Nothing Then
                f_BalloonTips_Simplified($"No View of the modeldocument found. RangeBox not calculated!")
                Return Nothing
            End If

            If t_ViewCubeReset Then
                S_App_CommandManager_AppViewCubeViewResetToFrontCmd()
            End If

            Dim tCamera As Camera = f_App_View_Camera(tView)
            If tCamera Is Nothing Then
                f_BalloonTips_Simplified($"No View of the modeldocument found. RangeBox not calculated!")
                Return Nothing
            End If

            'set the right viewcubeOrientation
            Dim tViewCube_Orientation As Inventor.ViewOrientationTypeEnum = f_Camera_ViewTypeEnumFromViewCube(oCurrentView_Name)
            f_Camera_ViewOrientationType(tCamera, tViewCube_Orientation)

            ' oFilpNr counts quarter turns: 1 gives 90 degrees, 2 gives 180; zero or negative
            ' skips the roll. The camera is rotated with its view direction as axis and the
            ' range-box center as pivot.
            If oFilpNr > 0 Then
                Dim tRadi As Double = f_Math_ConvertdegreesToRadians(oFilpNr * 90)
                Dim tBoxCenter As Inventor.Point = CType(f_RangeBox_GetBoxCenter(f_Document_CDEF(oModelDoc).RangeBox), Point)
                Dim tAngeledVector As Inventor.Vector = f_Camera_ViewDirection(tCamera).AsVector
                f_Camera_Rotate(tCamera, tRadi, tAngeledVector, tBoxCenter)
            End If

            ' Passing Nothing makes the measuring method take the range box from the camera's view
            ' document.
            Dim tSizes() As Double = f_RangeBox_Sizes_From_CameraView(tCamera, Nothing)

            ' If no sizes came back, ToList throws on Nothing, is caught, and the method returns
            ' Nothing.
            Return tSizes.ToList

        Catch
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Late-bound, so any box object exposing MinPoint and MaxPoint works; a null box returns
    ''' Nothing directly rather than via an exception.
    ''' </summary>
    Friend Function f_RangeBox_GetBoxCenter(ByVal oBox) As Object
        Try
            If oBox Is Nothing Then Return Nothing
            Return f_RangeBox_GetBoxCenterFromPoints(oBox.MinPoint, oBox.MaxPoint)
        Catch
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Midpoint of two points, e.g. (0,0,0) and (10,4,2) give (5,2,1). Only oP1 is type-checked: a
    ''' Point2d there yields a 2D point and skips Z.
    ''' </summary>
    Friend Function f_RangeBox_GetBoxCenterFromPoints(ByVal oP1, ByVal oP2) As Object
        Try
            Dim tX As Double = (oP1.X + oP2.X) / 2
            Dim tY As Double = (oP1.Y + oP2.Y) / 2

            If TypeOf oP1 Is Point2d Then
                Return f_Points_CreatePoint2D(tX, tY)
            End If

            Dim tZ As Double = (oP1.Z + oP2.Z) / 2
            Return f_Points_CreatePoint(tX, tY, tZ)
        Catch
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Works like f_Document_RangeBox_sizes but takes the box directly, defaults to 3 digits, and
    ''' also writes the rounded extents through the ByRef arguments. Those outputs keep -1 if the
    ''' box cannot be read.
    ''' </summary>
    Friend Function f_RangeBox_Size(ByVal oRangeBox As Inventor.Box, Optional ByRef oTLength_X As Double = -1, Optional ByRef oTLength_Y As Double = -1, Optional ByRef oTLength_Z As Double = -1, Optional ByVal oDigits As Integer = 3) As SizeD
        Try
            'get the min and max point to calculate x/y/z sizes
            Dim tMaxPoint As Inventor.Point = oRangeBox.MaxPoint
            Dim tMinpoint As Inventor.Point = oRangeBox.MinPoint


            oTLength_X = f_Math_Round(f_Math_ABSValue(tMaxPoint.X - tMinpoint.X), oDigits)
            oTLength_Y = f_Math_Round(f_Math_ABSValue(tMaxPoint.Y - tMinpoint.Y), oDigits)
            oTLength_Z = f_Math_Round(f_Math_ABSValue(tMaxPoint.Z - tMinpoint.Z), oDigits)

            'new size object to get easy access to height/width that actually matter
            Dim tRBSize As New SizeD(oTLength_X, oTLength_Y, oTLength_Z)
            Return tRBSize
        Catch
        End Try
    End Function
    ''' <summary>
    ''' Late-bound SurfaceBody read; an object without that member gives Nothing.
    ''' </summary>
    Friend Function f_SurfaceBody_Of_Face(ByVal oTFace) As Object
        Try
            'get surfacebody of oTFace
            Return oTFace.SurfaceBody
        Catch
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds a solid profile from the sketch and tries the extrude, a cut by default, in the
    ''' negative direction first. A positive-direction attempt follows only when the first gives
    ''' Nothing.
    ''' </summary>
    Friend Function f_Features_Assembly_AddExtrude(ByRef oCDEF As AssemblyComponentDefinition, ByRef oSketch As PlanarSketch, Optional ByVal oPartFeatureOperationEnum As PartFeatureOperationEnum = PartFeatureOperationEnum.kCutOperation) As ExtrudeFeature
        Dim tProfile As Profile = CreateSolidProfile(oSketch)
        If tProfile Is Nothing Then Return Nothing

        Dim tExtrudeDef As ExtrudeFeature = CreateExtrudeFeature(oCDEF, tProfile, oPartFeatureOperationEnum, PartFeatureExtentDirectionEnum.kNegativeExtentDirection)
        If tExtrudeDef Is Nothing Then tExtrudeDef = CreateExtrudeFeature(oCDEF, tProfile, oPartFeatureOperationEnum, PartFeatureExtentDirectionEnum.kPositiveExtentDirection)
        Return tExtrudeDef
    End Function
    Private Function CreateExtrudeFeature(ByRef oCDEF As AssemblyComponentDefinition, ByRef oProfile As Profile, ByVal oOperation As PartFeatureOperationEnum, ByVal oDirection As PartFeatureExtentDirectionEnum) As ExtrudeFeature
        Try
            'create extrude definition with a fixed distance and add the feature
            Dim tDefinition As ExtrudeDefinition = oCDEF.Features.ExtrudeFeatures.CreateExtrudeDefinition(oProfile, oOperation)
            If tDefinition Is Nothing Then Return Nothing

            ' The Inventor API works in centimeters, so this fixed 0.01 extent is 0.1 mm whatever
            ' the caller's sketch size.
            tDefinition.SetDistanceExtent(0.01, oDirection)
            Return oCDEF.Features.ExtrudeFeatures.Add(tDefinition)
        Catch
        End Try
        Return Nothing
    End Function


    ''' <summary>
    ''' Failures, including a null features object, come back as Nothing.
    ''' </summary>
    Friend Function f_Features_HoleFeatures(ByVal oFeatures As PartFeatures) As HoleFeatures
        Try
            'get HoleFeatures of part
            Return oFeatures.HoleFeatures
        Catch
        End Try
        Return Nothing
    End Function
    Friend Function f_Features_ThreadFeatures(ByVal oFeatures As PartFeatures) As ThreadFeatures
        Try
            'get ThreadFeatures of part
            Return oFeatures.ThreadFeatures
        Catch
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Late-bound so any ComponentDefinition with Features can be searched. An unknown name throws
    ''' in Item and gives Nothing.
    ''' </summary>
    Friend Function f_PartFeature_get_Feature(ByVal oCDEF As ComponentDefinition, ByVal oName As String) As PartFeature
        Try
            'get PartFeature of part by name
            Return CType(oCDEF, Object).Features.Item(oName)
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Tries the exact name, then oName.1 up to oName.1000. If "Cut" and "Cut.1" are taken, the
    ''' feature ends up as "Cut.2". False means all 1001 attempts failed.
    ''' </summary>
    Friend Function F_Feature_Iterate_to_rename(ByRef oFeature As PartFeature, ByVal oName As String) As Boolean
        If F_Feature_Rename(oFeature, oName) = True Then Return True

        'the name of the feature is taken
        'iterate to find a name that is free
        For i As Integer = 1 To 1000
            'check if the next name is available (try to rename)
            Dim t_NewAdjustedName As String = oName & "." & i
            ' Any rename exception counts as the name being taken, so a feature that cannot be
            ' renamed at all runs through every suffix before False.
            If F_Feature_Rename(oFeature, t_NewAdjustedName) = True Then Return True
        Next
        Return False
    End Function
    ''' <summary>
    ''' Every exception from setting Name, not only a duplicate name, is reported as False.
    ''' </summary>
    Friend Function F_Feature_Rename(ByRef oFeature As PartFeature, ByVal oName As String) As Boolean
        Try
            'rename feature
            oFeature.Name = oName
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds a solid profile and tries the emboss in the positive direction first, then negative.
    ''' oTDeep is in API centimeters, so the default is 0.1 mm.
    ''' </summary>
    Friend Function f_Features_AddEmbossFeature_Engraver(ByRef oCDEF As ComponentDefinition, ByRef oSketch As PlanarSketch, ByRef oFace As Object, Optional ByVal oTDeep As Double = 0.01) As EmbossFeature
        Dim tProfile As Profile = CreateSolidProfile(oSketch)
        If tProfile Is Nothing Then Return Nothing

        Dim tEmbossFeature As EmbossFeature = CreateEmbossFeature(oCDEF, tProfile, True, oFace, oTDeep)
        If tEmbossFeature Is Nothing Then tEmbossFeature = CreateEmbossFeature(oCDEF, tProfile, False, oFace, oTDeep)

        Return tEmbossFeature
    End Function
    ''' <summary>
    ''' The Boolean maps to the extent direction. The late-bound AddUsingDistanceExtent call returns
    ''' Nothing on any exception so the caller can retry the other way.
    ''' </summary>
    Private Function CreateEmbossFeature(ByRef oCDEF As ComponentDefinition, ByRef oProfile As Profile, ByVal oPositive As Boolean, ByRef oFace As Object, ByVal oDepth As Double) As EmbossFeature
        Dim tDirection As PartFeatureExtentDirectionEnum
        If oPositive Then
            tDirection = PartFeatureExtentDirectionEnum.kPositiveExtentDirection
        Else
            tDirection = PartFeatureExtentDirectionEnum.kNegativeExtentDirection
        End If
        Try
            CreateEmbossFeature = CType(oCDEF, Object).Features.EmbossFeatures.AddUsingDistanceExtent(oProfile, oDepth, tDirection)
        Catch
            CreateEmbossFeature = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Late-bound ParentFeatures read; failure gives Nothing.
    ''' </summary>
    Friend Function f_Feature_ParentFeatures(ByVal oTFeature) As ObjectCollection
        Try
            'get parent feature of part
            Return oTFeature.ParentFeatures
        Catch
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Keys are the feature objects themselves. Features yielding no faces, including suppressed
    ''' ones, are left out. A repeated key makes Add throw, and the whole result becomes Nothing.
    ''' </summary>
    Friend Function f_Features_GetFaces(ByVal oPartFeatures) As Dictionary(Of Object, List(Of Object))
        Try
            'get all faces of each feature with the feature as key
            Dim t As New Dictionary(Of Object, List(Of Object))

            For Each T_Part As Object In oPartFeatures
                Dim tContainerColl As Inventor.ObjectCollection = f_PartFeature_Faces(T_Part, True)
                If f_OBJColl_IsNothingOrEmpty(tContainerColl) = True Then Continue For
                Dim tList As List(Of Object) = f_List_ConvertObjectCollectionToList(Of Object)(tContainerColl)

                t.Add(T_Part, tList)
            Next

            Return t

        Catch
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' With oSkipSuppressed set, a suppressed feature gives Nothing, so callers treat it like a feature with no faces.
    ''' </summary>
    Friend Function f_PartFeature_Faces(ByVal oPartFeature As Object, Optional ByVal oSkipSuppressed As Boolean = True) As ObjectCollection
        Try
            ' AndAlso means Suppressed is read only when skipping is requested.
            If oSkipSuppressed AndAlso oPartFeature.Suppressed Then Return Nothing
            ' Faces are handed to f_OBJColl_CopyValuesFromOBJEnumsToObJColl, which returns them as
            ' an ObjectCollection for callers such as f_Features_GetFaces.
            Return f_OBJColl_CopyValuesFromOBJEnumsToObJColl(oPartFeature.Faces)
        Catch
        End Try
        Return Nothing
    End Function
End Class
