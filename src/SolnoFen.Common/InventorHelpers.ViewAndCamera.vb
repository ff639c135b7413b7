' Wraps Inventor view and camera calls so that each failure becomes a sentinel return (Nothing,
' False, -1 or an empty string) instead of an exception, because every Try ends in Err.Clear and a
' fallback value. Most property helpers work as combined getters and setters: they write the
' optional argument only when it differs from its default, then read the property back. Camera
' moves happen in two steps: f_Camera_Rotate changes Eye and UpVector, and nothing shows on screen
' until f_Camera_ApplyTransition or S_Camera_ApplyCamera runs. String names for ViewCube faces map
' both ways to ViewOrientationTypeEnum values, and an assembly region splits occurrence names and
' resolves referenced documents.
Partial Friend Class InventorHelpers

#Region "Safe array"


#End Region

#Region "View"

    ''' <summary>
    ''' Returns Nothing when the view is Nothing or the Camera property throws.
    ''' </summary>
    Friend Function f_App_View_Camera(oTView As Inventor.View) As Inventor.Camera
        Try
            Return oTView.Camera
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' The default Nothing collection makes the For Each throw, so the function returns False; it
    ''' also returns False if any single item is not an Inventor.View.
    ''' </summary>
    Friend Function f_App_View_ResetViewCube(Optional ByVal oTViews As Inventor.ObjectCollection = Nothing) As Boolean
        Try
            For Each oTView As Inventor.View In oTViews
                ' The Boolean from each per-view reset is ignored, so a True result only means the
                ' loop finished.
                f_View_ResetViewCube(oTView)
            Next
            Return True
        Catch
            Err.Clear()
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Calls ResetFront on the view and returns False when Inventor throws.
    ''' </summary>
    Friend Function f_View_ResetViewCube(ByRef oTView As Inventor.View) As Boolean
        Try
            oTView.ResetFront()
            Return True
        Catch
            Err.Clear()
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Finds a view for a document in three steps: the active view when the document is the active
    ''' one, the only view when there is exactly one, or the first view whose document matches. If
    ''' none matches, a new view is added.
    ''' </summary>
    Friend Function f_View_IterateToGetTheView(oTDoc As Inventor.Document) As Inventor.View
        Try
            If f_is_the_Same_Doc(f_Document_ActiveDocument, oTDoc) Then
                Return f_App_ActiveView()
            ElseIf (oTDoc.Views.Count = 1) Then
                Return oTDoc.Views.Item(1)
            Else
                For Each oTView As Inventor.View In oTDoc.Views
                    If f_is_the_Same_Doc(f_App_View_Document(oTView), oTDoc) Then
                        Return oTView
                    End If
                Next
            End If
            ' Reached only when no existing view matched; the result of adding a view is returned
            ' as is, so it may be Nothing.
            Return f_App_View_AddViewoFDoc(oTDoc)
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' The default of -1 and any zero or negative value skip the setter, so the call then reads
    ''' only. A return of -1 means the view could not be read or written.
    ''' </summary>
    Friend Function f_View_DisplayMode(ByRef oView As Inventor.View, Optional ByVal oDisplayModeEnum As Inventor.DisplayModeEnum = -1) As Inventor.DisplayModeEnum
        Try
            If oDisplayModeEnum > 0 Then oView.DisplayMode = oDisplayModeEnum
            Return oView.DisplayMode
        Catch
            Err.Clear()
        End Try
        Return -1
    End Function
    ''' <summary>
    ''' Works the same way as f_View_DisplayMode: only positive values are written, and -1 signals
    ''' failure.
    ''' </summary>
    Friend Function f_View_GroundShadow(ByRef oView As Inventor.View, Optional ByVal oGroundShadowEnum As Inventor.GroundShadowEnum = -1) As Inventor.GroundShadowEnum
        Try
            If oGroundShadowEnum > 0 Then oView.GroundShadow = oGroundShadowEnum
            Return oView.GroundShadow
        Catch
            Err.Clear()
        End Try
        Return -1
    End Function
    ''' <summary>
    ''' The value is an Object so that Nothing can mean "read only". Any non-Nothing value passes
    ''' through CBool, so a value that cannot convert throws and the function returns Nothing.
    ''' </summary>
    Friend Function f_View_RayTracing(ByRef oView As Inventor.View, Optional ByVal oRayTracing As Object = Nothing) As Object
        Try
            If oRayTracing IsNot Nothing Then oView.RayTracing = CBool(oRayTracing)
            Return oView.RayTracing
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Only positive quality values are written; -1 is both the read-only default and the failure
    ''' result.
    ''' </summary>
    Friend Function f_View_RayTracingQuality(ByRef oView As Inventor.View, Optional ByVal oRayTracingQuality As Inventor.RayTracingQualityEnum = -1) As Inventor.RayTracingQualityEnum
        Try
            If oRayTracingQuality > 0 Then oView.RayTracingQuality = oRayTracingQuality
            Return oView.RayTracingQuality
        Catch
            Err.Clear()
        End Try
        Return -1
    End Function
    ''' <summary>
    ''' This and the next three Show* helpers follow the same Object/CBool pattern: Nothing reads
    ''' the flag, any other value is converted and written, and Nothing comes back on failure.
    ''' </summary>
    Friend Function f_View_ShowAmbientShadows(ByRef oView As Inventor.View, Optional ByVal oShowAmbientShadows As Object = Nothing) As Object
        Try
            If oShowAmbientShadows IsNot Nothing Then oView.ShowAmbientShadows = CBool(oShowAmbientShadows)
            Return oView.ShowAmbientShadows
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    Friend Function f_View_ShowGroundPlane(ByRef oView As Inventor.View, Optional ByVal oShowGroundPlane As Object = Nothing) As Object
        Try
            If oShowGroundPlane IsNot Nothing Then oView.ShowGroundPlane = CBool(oShowGroundPlane)
            Return oView.ShowGroundPlane
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    Friend Function f_View_ShowGroundReflections(ByRef oView As Inventor.View, Optional ByVal oShowGroundReflections As Object = Nothing) As Object
        Try
            If oShowGroundReflections IsNot Nothing Then oView.ShowGroundReflections = CBool(oShowGroundReflections)
            Return oView.ShowGroundReflections
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    Friend Function f_View_ShowObjectShadows(ByRef oView As Inventor.View, Optional ByVal oShowObjectShadows As Object = Nothing) As Object
        Try
            If oShowObjectShadows IsNot Nothing Then oView.ShowObjectShadows = CBool(oShowObjectShadows)
            Return oView.ShowObjectShadows
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
#End Region

#Region "Camera"

    ''' <summary>
    ''' Returns Nothing when there is no active view, for example when no document is open.
    ''' </summary>
    Friend Function f_Camera_GetActiveCamera() As Inventor.Camera
        Try
            Return g_inventorApplication.ActiveView.Camera
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Passing Nothing reads the Eye point; a point assigns it first. The change is not visible
    ''' until the camera is applied.
    ''' </summary>
    Friend Function f_Camera_Eye(ByRef oCamera As Inventor.Camera, Optional ByVal oNewEye As Inventor.Point = Nothing) As Inventor.Point
        Try
            If oNewEye IsNot Nothing Then oCamera.Eye = oNewEye
            Return oCamera.Eye
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    Friend Function f_Camera_Target(ByRef oCamera As Inventor.Camera, Optional ByVal oNewTarget As Inventor.Point = Nothing) As Inventor.Point
        Try
            If oNewTarget IsNot Nothing Then oCamera.Target = oNewTarget
            Return oCamera.Target
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Same read/write pattern for UpVector, which is kept in step with Eye by f_Camera_Rotate.
    ''' </summary>
    Friend Function f_Camera_UpVector(ByRef oCamera As Inventor.Camera, Optional ByVal oUpVector As Inventor.UnitVector = Nothing) As Inventor.UnitVector
        Try
            If oUpVector IsNot Nothing Then oCamera.UpVector = oUpVector
            Return oCamera.UpVector
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Dispatches to Apply or ApplyWithoutTransition. Unlike f_Camera_ApplyTransition, it does not
    ''' pump UI events afterwards and does not report failure.
    ''' </summary>
    Friend Sub S_Camera_ApplyCamera(ByRef oCamera As Inventor.Camera, Optional ByVal oApplyWithoutTransition As Boolean = False)
        If oApplyWithoutTransition Then
            ApplyCameraWithoutTransition(oCamera)
        Else
            ApplyCameraWithTransition(oCamera)
        End If
    End Sub

    Private Sub ApplyCameraWithoutTransition(ByRef oCamera As Inventor.Camera)
        Try
            oCamera.ApplyWithoutTransition()
        Catch
            Err.Clear()
        End Try
    End Sub
    Private Sub ApplyCameraWithTransition(ByRef oCamera As Inventor.Camera)
        Try
            oCamera.Apply()
        Catch
            Err.Clear()
        End Try
    End Sub
    ''' <summary>
    ''' For an enum, the Nothing default is 0, so only non-zero values are written, and 0 is
    ''' returned on failure. f_Camera_ViewOrientationTypeEnum below uses -1 as the sentinel instead.
    ''' </summary>
    Friend Function f_Camera_ViewOrientationType(ByRef oCamera As Inventor.Camera, Optional ByVal oViewOrientationTypeEnum As Inventor.ViewOrientationTypeEnum = Nothing) As Inventor.ViewOrientationTypeEnum
        Try
            If oViewOrientationTypeEnum <> Nothing Then oCamera.ViewOrientationType = oViewOrientationTypeEnum
            Return oCamera.ViewOrientationType
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Builds the direction from the Eye vector to the Target vector and normalizes it. If Eye and
    ''' Target coincide, the conversion to a unit vector can throw, and the function returns
    ''' Nothing.
    ''' </summary>
    Friend Function f_Camera_ViewDirection(ByRef oCamera As Inventor.Camera) As Inventor.UnitVector
        Try
            Dim oEye As Inventor.Point = f_Camera_Eye(oCamera, Nothing)
            Dim oTarget As Inventor.Point = f_Camera_Target(oCamera, Nothing)
            Return oEye.VectorTo(oTarget).AsUnitVector()
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Rotates first and applies only if the rotation succeeded, so a failed rotation leaves the
    ''' screen unchanged and returns False.
    ''' </summary>
    Friend Function f_Camera_RotateAndApplyTransition(ByRef oCamera As Inventor.Camera, oRadRotation As Double, oRotateAxis As Inventor.Vector, Optional ByVal oCenter As Inventor.Point = Nothing, Optional ByVal oApplyWithoutTransition As Boolean = False) As Boolean
        If f_Camera_Rotate(oCamera, oRadRotation, oRotateAxis, oCenter) = False Then Return False
        Return f_Camera_ApplyTransition(oCamera, oApplyWithoutTransition)
    End Function
    ''' <summary>
    ''' Orbits the camera: the eye point and the up vector are turned by oRadRotation radians about
    ''' oRotateAxis through oCenter. Target is not changed, so with the default center the camera
    ''' circles the point it looks at. For example, a rotation of Math.PI/2 about the Z axis moves
    ''' an eye at (10,0,z) to (0,10,z) around a target on that axis.
    ''' </summary>
    Friend Function f_Camera_Rotate(ByRef oCamera As Inventor.Camera, oRadRotation As Double, oRotateAxis As Inventor.Vector, Optional ByVal oCenter As Inventor.Point = Nothing) As Boolean
        Try
            ''center of Rotation 
            If oCenter Is Nothing Then oCenter = f_Camera_Target(oCamera, Nothing)
            ' The matrix is created and then set in place by the rotate helper; the same matrix is
            ' used for both the eye and the up vector.
            Dim oMatrix As Inventor.Matrix = f_oTG_CreateMatrix()
            f_oTG_Matrix_RotateBy(oMatrix, oRadRotation, oRotateAxis, oCenter)

            Dim oEye As Inventor.Point = f_Camera_Eye(oCamera, Nothing)
            ' The transformed point is assigned back through f_Camera_Eye so that the camera
            ' receives the new position.
            oEye.TransformBy(oMatrix)
            f_Camera_Eye(oCamera, oEye)

            Dim oVector As Inventor.UnitVector = oCamera.UpVector
            ' The up vector must turn with the eye. Otherwise it would no longer stay
            ' perpendicular to the new view direction, and the view would appear to tilt.
            oVector.TransformBy(oMatrix)
            oCamera.UpVector = oVector
            Return True
        Catch
            Err.Clear()
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Applies either with or without the animated transition; True means both the apply and the
    ''' event pump ran without an exception.
    ''' </summary>
    Friend Function f_Camera_ApplyTransition(ByRef oCamera As Inventor.Camera, Optional ByVal oApplyWithoutTransition As Boolean = False) As Boolean
        Try
            '' getting an animation 
            If oApplyWithoutTransition Then
                oCamera.ApplyWithoutTransition()
            Else
                oCamera.Apply()
            End If
            '' let Inventor update the screen before we continue working
            S_App_UserInterfaceManager_DoEvents()
            Return True
        Catch
            Err.Clear()
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Width and height are Doubles but are rounded by CInt before the call, so 1920.6 becomes
    ''' 1921. Success is judged by the file existing afterwards, not by the call returning.
    ''' </summary>
    Friend Function f_Camera_SaveAsBitmap(oCamera As Inventor.Camera, ByVal oExporTFullName As String, Optional ByVal oWidth As Double = 1920, Optional ByVal oHeight As Double = 1080, Optional oTopColor As Object = Nothing, Optional oBottomColor As Object = Nothing) As String
        Try
            oCamera.SaveAsBitmap(oExporTFullName, CInt(oWidth), CInt(oHeight), oTopColor, oBottomColor)
            ' A call that did not throw but produced no file falls through and returns
            ' String.Empty.
            If f_File_exists(oExporTFullName) Then Return oExporTFullName
        Catch
            Err.Clear()
        End Try
        Return String.Empty
    End Function
    ''' <summary>
    ''' Unlike f_Camera_ViewOrientationType, this variant uses -1 as its "read only" and failure
    ''' sentinel, so 0 would be written if passed.
    ''' </summary>
    Friend Function f_Camera_ViewOrientationTypeEnum(ByRef oCamera As Inventor.Camera, Optional ByVal oViewOrientationTypeEnum As Inventor.ViewOrientationTypeEnum = -1) As Inventor.ViewOrientationTypeEnum
        Try
            If oViewOrientationTypeEnum <> -1 Then oCamera.ViewOrientationType = oViewOrientationTypeEnum
            Return oCamera.ViewOrientationType
        Catch
            Err.Clear()
        End Try
        Return -1
    End Function
    ''' <summary>
    ''' Uses the active camera when none is given. Returns String.Empty if there is no camera, for
    ''' example when there is no active view.
    ''' </summary>
    Friend Function f_Camera_ViewCube_ViewOrientationType(Optional ByVal oCamera As Inventor.Camera = Nothing) As String
        Try
            If oCamera Is Nothing Then oCamera = f_Camera_GetActiveCamera()
            Select Case oCamera.ViewOrientationType
                Case Inventor.ViewOrientationTypeEnum.kFrontViewOrientation
                    Return "Front"
                Case Inventor.ViewOrientationTypeEnum.kTopViewOrientation
                    Return "Top"
                Case Inventor.ViewOrientationTypeEnum.kRightViewOrientation
                    Return "Right"
                Case Inventor.ViewOrientationTypeEnum.kBackViewOrientation
                    Return "Back"
                Case Inventor.ViewOrientationTypeEnum.kBottomViewOrientation
                    Return "Bottom"
                Case Inventor.ViewOrientationTypeEnum.kLeftViewOrientation
                    Return "Left"
                ' Every orientation other than the six faces, including corners and the default
                ' orientation, is reported as "ISO".
                Case Else
                    Return "ISO"
            End Select
        Catch
            Err.Clear()
        End Try
        Return String.Empty
    End Function
    ''' <summary>
    ''' Matching ignores case because both the input and each label are lowercased. An unknown name
    ''' returns Nothing, which is 0 for this enum, and callers test for that with a positive check.
    ''' </summary>
    Friend Function f_Camera_ViewTypeEnumFromViewCube(ByVal oViewCubeTab As String) As Inventor.ViewOrientationTypeEnum
        oViewCubeTab = f_String_ToLower(oViewCubeTab)
        Select Case oViewCubeTab
            Case f_String_ToLower("Front")
                Return Inventor.ViewOrientationTypeEnum.kFrontViewOrientation
            Case f_String_ToLower("Back")
                Return Inventor.ViewOrientationTypeEnum.kBackViewOrientation
            Case f_String_ToLower("Top")
                Return Inventor.ViewOrientationTypeEnum.kTopViewOrientation
            Case f_String_ToLower("Bottom")
                Return Inventor.ViewOrientationTypeEnum.kBottomViewOrientation
            Case f_String_ToLower("Right")
                Return Inventor.ViewOrientationTypeEnum.kRightViewOrientation
            Case f_String_ToLower("Left")
                Return Inventor.ViewOrientationTypeEnum.kLeftViewOrientation
            Case f_String_ToLower("ISO")
                ' ISO, Home and Current are produced by casting their numeric values directly
                ' rather than by named enum members.
                Return CType(10763, Inventor.ViewOrientationTypeEnum)
            Case f_String_ToLower("Default")
                Return Inventor.ViewOrientationTypeEnum.kDefaultViewOrientation
            Case f_String_ToLower("Home")
                Return CType(10765, Inventor.ViewOrientationTypeEnum)
            Case f_String_ToLower("Current")
                Return CType(10766, Inventor.ViewOrientationTypeEnum)
            Case Else
                Return Nothing
        End Select
    End Function
    'https://help.autodesk.com/view/INVNTOR/2018/ENU/?guid=GUID-732A1324-7F15-4051-8BE0-178D8399C094
    Friend Function f_Camera_FP_ViewOrientationTypeEnum(ByVal Val As String) As Inventor.ViewOrientationTypeEnum
        ' Tries the ViewCube face names first; any positive result wins. Otherwise it matches the
        ' corner and diagonal names, and any other string falls back to the Front orientation, so
        ' this function never returns 0.
        Val = f_String_ToLower(Val)
        Dim d As Inventor.ViewOrientationTypeEnum = f_Camera_ViewTypeEnumFromViewCube(Val)
        If d > 0 Then Return d
        Select Case Val
            Case f_String_ToLower("TopLeft")
                Return CType(10768, Inventor.ViewOrientationTypeEnum)
            Case f_String_ToLower("TopRight")
                Return CType(10767, Inventor.ViewOrientationTypeEnum)
            Case f_String_ToLower("BottomRight")
                Return CType(10773, Inventor.ViewOrientationTypeEnum)
            Case f_String_ToLower("BottomLeft")
                Return CType(10772, Inventor.ViewOrientationTypeEnum)
            Case f_String_ToLower("Diagonal_Back_Top_Left")
                Return CType(10771, Inventor.ViewOrientationTypeEnum)
            Case f_String_ToLower("Diagonal_Back_Top_Right")
                Return CType(10770, Inventor.ViewOrientationTypeEnum)
            Case f_String_ToLower("Diagonal_Back_Bottom_Right")
                Return CType(10769, Inventor.ViewOrientationTypeEnum)
            Case Else
                ' Maps the fallback through the face lookup, so an unrecognised name such as "xyz"
                ' yields kFrontViewOrientation.
                Return f_Camera_ViewTypeEnumFromViewCube("Front")
        End Select
    End Function


#End Region

#Region "Assembly of document"

    ''' <summary>
    ''' Collects every occurrence of oTRefDoc under the component definition. It returns the first
    ''' one for which f_OCCS_Occ_Suppress(d, False, False) returns False, otherwise the first item.
    ''' An empty collection makes Item(1) throw, and the function returns Nothing.
    ''' </summary>
    Public Function f_Assembly_OCCS_FirstOCC_OfDocument(oCDEF As Inventor.ComponentDefinition, oTRefDoc As Inventor.Document) As Object
        Try
            Dim oCCs As Inventor.ObjectCollection = f_Assembly_oCCS_Alloccurences_of_Document(oCDEF, oTRefDoc)
            If oCCs Is Nothing Then Return Nothing
            For Each d In oCCs
                If f_OCCS_Occ_Suppress(d, False, False) = False Then Return d
            Next
            Return oCCs.Item(1)
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' The occurrence is late-bound as Object, so members are resolved at run time. When a
    ''' ReferencedDocumentDescriptor exists, it is preferred over Definition.Document.
    ''' </summary>
    Public Function f_Assembly_OCCS_OCC_REF_Doc(ByVal oCC As Object) As Inventor.Document
        Try
            If oCC.ReferencedDocumentDescriptor IsNot Nothing Then Return f_Doc_From_DocumentDescriptor(oCC.ReferencedDocumentDescriptor, False)
            Return oCC.Definition.Document
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns String.Empty when the object has no Definition.FullDocumentName, for example when it
    ''' is not an occurrence.
    ''' </summary>
    Public Function f_Assembly_OCCS_OCC_REF_FullDocName(ByVal oCC As Object) As String
        Try
            Return oCC.Definition.FullDocumentName
        Catch
            Err.Clear()
        End Try
        Return String.Empty
    End Function
    ''' <summary>
    ''' True only when the definition type is kVirtualComponentDefinitionObject; a throw counts as
    ''' False.
    ''' </summary>
    Public Function f_Assembly_OCCS_OCC_Is_VirtualComponent(ByVal oCC As Inventor.ComponentOccurrence) As Boolean
        Try
            If oCC.Definition.Type = Inventor.ObjectTypeEnum.kVirtualComponentDefinitionObject Then Return True
        Catch
            Err.Clear()
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Splits an occurrence name on ":", so "Bolt:3" gives the name "Bolt", and the second part "3"
    ''' is handed with oTIndex to f_String_ConvertTo_Integer. Parts after the second are ignored,
    ''' and a name without ":" sets only oTDisName.
    ''' </summary>
    Friend Sub S_Assembly_OCCS_OCC_GetDisNameWithoutIndexAndItsIndex(oCCName As String, Optional ByRef oTDisName As String = "", Optional ByRef oTIndex As Integer = 0)
        Dim d As String() = f_Assembly_OCCS_OCC_Split_oCCName(oCCName)
        If d Is Nothing Then
            oTDisName = oCCName
            Exit Sub
        End If
        If d.Length > 0 Then oTDisName = d(0)
        If d.Length > 1 Then f_String_ConvertTo_Integer(d(1), oTIndex)
    End Sub
    ''' <summary>
    ''' Returns the Split result, or Nothing if Split throws; the caller then uses the whole name
    ''' unchanged.
    ''' </summary>
    Friend Function f_Assembly_OCCS_OCC_Split_oCCName(oCCName As String) As String()
        Try
            Return Split(oCCName, ":")
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function


    ''' <summary>
    ''' Reads Suppressed from the occurrence's parent by late binding and returns False when the
    ''' parent has no such property.
    ''' </summary>
    Private Function GetNestedBoolFlag(ByVal oCC As Object) As Boolean
        Try
            Return oCC.Parent.Suppressed
        Catch
            Err.Clear()
        End Try
        Return False
    End Function

#End Region
End Class
