' Wraps Inventor API reads and edits on sketch points, constraints, profile paths and part
' component definitions so that each call returns either its value or a fallback, and no exception
' leaves these methods. Each method catches any exception, clears the VB Err object and returns
' Nothing, False, 0 or a fixed enum value. Some methods build on others: type filtering reads the
' full feature list, counting by type reads the filtered list, and the by-name suppress and
' unsuppress paths look the feature up and then call the single-feature methods. Callers must
' check for Nothing or False, and a failed count and an empty one both come back as 0.
Partial Friend Class InventorHelpers

#Region "Sketch - Point"

    ''' <summary>
    ''' The point arrives as Object, so IsHoleCenter is resolved at run time. If the object lacks
    ''' that member, or is Nothing, the exception is caught and the result is False.
    ''' </summary>
    Friend Function f_AI_Sk_IsPointHoleCenter(ByVal oSP As Object) As Boolean
        Try : Return oSP.IsHoleCenter
        Catch : Err.Clear() : End Try
        Return False
    End Function

    ''' <summary>
    ''' Reads Constraints late-bound. Nothing means the read failed, while a point with no
    ''' constraints still returns whatever collection the API hands back.
    ''' </summary>
    Friend Function f_AI_Sk_GetPointConstraints(ByVal oSP As Object) As Object
        Try : Return oSP.Constraints
        Catch : Err.Clear() : End Try
        Return Nothing
    End Function

#End Region

#Region "Sketch - Constraint"

    ''' <summary>
    ''' Any constraint object can be passed. A type without a CurveOrVertex member raises a run-time
    ''' exception, which comes back as Nothing.
    ''' </summary>
    Friend Function f_AI_Sk_GetMidpointConstraintArc(ByVal oConstraint As Object) As Object
        Try : Return oConstraint.CurveOrVertex
        Catch : Err.Clear() : End Try
        Return Nothing
    End Function

#End Region

#Region "Sketch - Profile"

    Friend Function f_AI_Sk_ProfilePathCount(ByVal oPath As Object) As Int32
        Try : Return oPath.Count
        Catch : Err.Clear() : End Try
        ' Return Nothing in a function typed Int32 yields 0, so a failed read looks the same as an
        ' empty path.
        Return Nothing
    End Function
    ''' <summary>
    ''' The index goes straight to Item with no range check. An out-of-range index throws inside the
    ''' call, and so does a result that cannot convert to ProfileEntity. Both cases return Nothing.
    ''' </summary>
    Friend Function f_AI_Sk_ProfilePathItem(ByVal oPath As Object,
                                            ByVal oIndex As Int32) As Inventor.ProfileEntity
        Try : Return oPath.Item(oIndex)
        Catch : Err.Clear() : End Try
        Return Nothing
    End Function
    Friend Function f_AI_Sk_ProfileEntitySketchEntity(ByVal oEnt As Object) As Object
        Try : Return oEnt.SketchEntity
        Catch : Err.Clear() : End Try
        Return Nothing
    End Function
    Friend Function f_AI_Sk_ProfileEntityCurveType(ByVal oEnt As Object) As Inventor.Curve2dTypeEnum
        Try : Return CType(oEnt.CurveType, Inventor.Curve2dTypeEnum)
        Catch : Err.Clear() : End Try
        ' Nothing converts to the enum's zero value, so a failed read cannot be told apart from a
        ' real CurveType of value zero.
        Return Nothing
    End Function

#End Region

#Region "Features"

    ''' <summary>
    ''' Gets the definition from f_Document_CDEF, then applies TryCast. Any definition that is not a
    ''' PartComponentDefinition becomes Nothing instead of raising a cast exception.
    ''' </summary>
    Friend Function f_AI_Feat_GetPartCompDef(ByVal oTDoc As Inventor.Document) As Inventor.PartComponentDefinition
        Try : Return TryCast(f_Document_CDEF(oTDoc), Inventor.PartComponentDefinition)
        Catch : Err.Clear() : Return Nothing : End Try
    End Function

    Friend Function f_AI_Feat_GetFeatures(ByVal oCompDef As Inventor.PartComponentDefinition) As Inventor.PartFeatures
        Try : Return oCompDef.Features
        Catch : Err.Clear() : Return Nothing : End Try
    End Function
    Friend Function f_AI_Feat_Count(ByVal oCompDef As Inventor.PartComponentDefinition) As Int32
        ' If the definition is Nothing, the NullReferenceException is caught, and the Nothing
        ' returned from Catch converts to 0 for Int32.
        Try : Return oCompDef.Features.Count()
        Catch : Err.Clear() : Return Nothing : End Try
    End Function
    Friend Function f_AI_Feat_ListAll(ByVal oCompDef As Inventor.PartComponentDefinition) As List(Of Inventor.PartFeature)
        Try

            Dim tFeats As Inventor.PartFeatures = oCompDef.Features
            ' A missing Features collection gives Nothing, while a part with zero features gives
            ' an empty list, so callers can tell the two cases apart.
            If tFeats Is Nothing Then Return Nothing
            Dim objList As New List(Of Inventor.PartFeature)()
            ' The loop runs from 1 to Count, matching the one-based Item indexing of the Inventor
            ' collection. With Count = 3 it reads Item(1), Item(2) and Item(3). With Count = 0 it
            ' does not run, and an empty list is returned.
            For i = 1 To tFeats.Count()
                objList.Add(tFeats.Item(i))
            Next i
            ' If any single Item call throws, the partly filled list is discarded and the Catch
            ' returns Nothing.
            Return objList

        Catch : Err.Clear() : Return Nothing : End Try
    End Function
    Friend Function f_AI_Feat_ListNames(ByVal oCompDef As Inventor.PartComponentDefinition) As List(Of String)
        Try

            Dim tFeats As Inventor.PartFeatures = oCompDef.Features
            If tFeats Is Nothing Then Return Nothing
            Dim objList As New List(Of String)()
            For i = 1 To tFeats.Count()
                ' Reads each name in collection order. One unreadable feature makes the whole
                ' result Nothing, not a shorter list.
                objList.Add(tFeats.Item(i).Name)
            Next i
            Return objList

        Catch : Err.Clear() : Return Nothing : End Try
    End Function

    ''' <summary>
    ''' Does the lookup through f_PartFeature_get_Feature. Any exception it raises becomes Nothing
    ''' here.
    ''' </summary>
    Friend Function f_AI_Feat_FindByName(ByVal oCompDef As Inventor.PartComponentDefinition,
                                         ByVal oName As String) As Inventor.PartFeature
        Try : Return f_PartFeature_get_Feature(oCompDef, oName)
        Catch : Err.Clear() : Return Nothing : End Try
    End Function
    Friend Function f_AI_Feat_Exists(ByVal oCompDef As Inventor.PartComponentDefinition,
                                     ByVal oName As String) As Boolean
        ' Not binds more loosely than Is, so this reads as Not (result Is Nothing). A failed
        ' lookup therefore also gives False.
        Try : Return Not f_AI_Feat_FindByName(oCompDef, oName) Is Nothing
        Catch : Err.Clear() : Return False : End Try
    End Function

    Friend Function f_AI_Feat_ListByType(ByVal oCompDef As Inventor.PartComponentDefinition,
                                         ByVal oFeatType As Inventor.ObjectTypeEnum) As List(Of Inventor.PartFeature)
        Try

            ' Reuses the full listing, so a Nothing from it passes straight through as Nothing.
            Dim tFeats As List(Of Inventor.PartFeature) = f_AI_Feat_ListAll(oCompDef)
            If tFeats Is Nothing Then Return Nothing
            Dim objList As New List(Of Inventor.PartFeature)()
            ' This is a .NET List, so indexing is zero-based: three features are read at 0, 1 and
            ' 2.
            For i = 0 To tFeats.Count - 1
                ' Keeps a feature only when its Type equals the requested ObjectTypeEnum value
                ' exactly.
                If tFeats.Item(i).Type = oFeatType Then objList.Add(tFeats.Item(i))
            Next i
            Return objList

        Catch : Err.Clear() : Return Nothing : End Try
    End Function
    Friend Function f_AI_Feat_CountByType(ByVal oCompDef As Inventor.PartComponentDefinition,
                                          ByVal oFeatType As Inventor.ObjectTypeEnum) As Int32
        Try

            Dim tFeats As List(Of Inventor.PartFeature) = f_AI_Feat_ListByType(oCompDef, oFeatType)
            ' Returns 0 both when there are no matches and when the listing failed. The Catch path
            ' also yields 0, because Nothing converts to 0 for Int32.
            If tFeats Is Nothing Then Return 0
            Return tFeats.Count()

        Catch : Err.Clear() : Return Nothing : End Try
    End Function

    Friend Function f_AI_Feat_GetName(ByVal oFeat As Inventor.PartFeature) As String
        Try : Return oFeat.Name
        Catch : Err.Clear() : Return Nothing : End Try
    End Function
    Friend Function f_AI_Feat_GetFeatureType(ByVal oFeat As Inventor.PartFeature) As Inventor.ObjectTypeEnum
        Try : Return oFeat.Type
        Catch : Err.Clear() : Return CType(2130706483, Inventor.ObjectTypeEnum) : End Try
    End Function
    Friend Function f_AI_Feat_IsSuppressed(ByVal oFeat As Inventor.PartFeature) As Boolean
        ' A failed read returns False, the same value as a feature that is not suppressed.
        Try : Return oFeat.Suppressed
        Catch : Err.Clear() : Return False : End Try
    End Function
    Friend Function f_AI_Feat_GetHealthStatus(ByVal oFeat As Inventor.PartFeature) As Inventor.HealthStatusEnum
        Try : Return oFeat.HealthStatus
        Catch : Err.Clear() : Return CType(11778, Inventor.HealthStatusEnum) : End Try
    End Function

    Friend Function f_AI_Feat_Suppress(ByVal oCompDef As Inventor.PartComponentDefinition,
                                       ByVal oFeat As Inventor.PartFeature) As Boolean
        Try

            ' SuppressFeatures takes a collection, so the single feature is wrapped in a new
            ' ObjectCollection by the helper. If the helper gives Nothing, the definition is left
            ' untouched and the result is False.
            Dim tOColl As Inventor.ObjectCollection = f_OBJColl_Create_New_OBJColl_AndAddItem(oFeat)
            If tOColl Is Nothing Then Return False
            oCompDef.SuppressFeatures(tOColl)
            ' True only means SuppressFeatures returned without throwing.
            Return True

        Catch : Err.Clear() : Return False : End Try
    End Function
    Friend Function f_AI_Feat_Unsuppress(ByVal oCompDef As Inventor.PartComponentDefinition,
                                         ByVal oFeat As Inventor.PartFeature) As Boolean
        Try

            ' Same wrapping as in suppression, but passed to UnsuppressFeatures.
            Dim tOColl As Inventor.ObjectCollection = f_OBJColl_Create_New_OBJColl_AndAddItem(oFeat)
            If tOColl Is Nothing Then Return False
            oCompDef.UnsuppressFeatures(tOColl)
            Return True

        Catch : Err.Clear() : Return False : End Try
    End Function
    Friend Function f_AI_Feat_SuppressByName(ByVal oCompDef As Inventor.PartComponentDefinition,
                                             ByVal oName As String) As Boolean
        Try

            ' Looks the feature up first. An unknown name returns False without calling
            ' suppression, and otherwise the result of f_AI_Feat_Suppress is passed through.
            Dim tFeat As Inventor.PartFeature = f_AI_Feat_FindByName(oCompDef, oName)
            If tFeat Is Nothing Then Return False
            Return f_AI_Feat_Suppress(oCompDef, tFeat)

        Catch : Err.Clear() : Return False : End Try
    End Function
    Friend Function f_AI_Feat_UnsuppressByName(ByVal oCompDef As Inventor.PartComponentDefinition,
                                               ByVal oName As String) As Boolean
        Try

            ' Same lookup-then-delegate order as the suppress-by-name path, ending in
            ' f_AI_Feat_Unsuppress.
            Dim tFeat As Inventor.PartFeature = f_AI_Feat_FindByName(oCompDef, oName)
            If tFeat Is Nothing Then Return False
            Return f_AI_Feat_Unsuppress(oCompDef, tFeat)

        Catch : Err.Clear() : Return False : End Try
    End Function
    Friend Function f_AI_Feat_Delete(ByVal oFeat As Inventor.PartFeature) As Boolean
        ' All three Boolean arguments of Delete are passed as False. True means only that the call
        ' returned without throwing.
        Try : oFeat.Delete(False, False, False) : Return True
        Catch : Err.Clear() : Return False : End Try
    End Function

    Friend Function f_AI_Feat_Rename(ByVal oFeat As Inventor.PartFeature,
                                     ByVal oNewName As String) As Boolean
        ' The new name is not checked here. If the API rejects it by throwing, the result is False
        ' and the old name stays.
        Try : oFeat.Name = oNewName : Return True
        Catch : Err.Clear() : Return False : End Try
    End Function

    Friend Function f_AI_Feat_GetWorkPlanes(ByVal oCompDef As Inventor.PartComponentDefinition) As Inventor.WorkPlanes
        Try : Return oCompDef.WorkPlanes
        Catch : Err.Clear() : Return Nothing : End Try
    End Function
    Friend Function f_AI_Feat_CountWorkPlanes(ByVal oCompDef As Inventor.PartComponentDefinition) As Int32
        ' A missing definition or collection gives 0, the same value as having no work planes.
        Try : Return oCompDef.WorkPlanes.Count
        Catch : Err.Clear() : Return 0 : End Try
    End Function
    Friend Function f_AI_Feat_ListWorkPlanes(ByVal oCompDef As Inventor.PartComponentDefinition) As List(Of Inventor.WorkPlane)
        Try

            Dim tFeats As Inventor.WorkPlanes = oCompDef.WorkPlanes
            If tFeats Is Nothing Then Return Nothing
            Dim objList As New List(Of Inventor.WorkPlane)()
            ' For Each enumerates the collection directly, so unlike the feature listing no index
            ' base is involved.
            For Each e As Inventor.WorkPlane In tFeats
                objList.Add(e)
            Next e
            Return objList

        Catch : Err.Clear() : Return Nothing : End Try
    End Function
    Friend Function f_AI_Feat_AddWorkPlaneByOffset(ByVal oCompDef As Inventor.PartComponentDefinition,
                                                   ByVal oPlane As Object,
                                                   ByVal oOffset As Object,
                                        Optional ByVal oConstruction As Boolean = False) As Inventor.WorkPlane
        ' The plane and offset are passed late-bound as Object, so the API alone decides which
        ' inputs it accepts. Rejected input returns Nothing, and oConstruction defaults to False.
        Try : Return oCompDef.WorkPlanes.AddByPlaneAndOffset(oPlane, oOffset, oConstruction)
        Catch : Err.Clear() : Return Nothing : End Try
    End Function
    Friend Function f_AI_Feat_AddWorkPlaneByThreePoints(ByVal oCompDef As Inventor.PartComponentDefinition,
                                                        ByVal oPoint1 As Object,
                                                        ByVal oPoint2 As Object,
                                                        ByVal oPoint3 As Object,
                                             Optional ByVal oConstruction As Boolean = False) As Inventor.WorkPlane
        ' The three points go unchecked to AddByThreePoints. Points the API refuses, for example
        ' ones it cannot build a plane through, throw and return Nothing.
        Try : Return oCompDef.WorkPlanes.AddByThreePoints(oPoint1, oPoint2, oPoint3, oConstruction)
        Catch : Err.Clear() : Return Nothing : End Try
    End Function
    Friend Function f_AI_Feat_SetWorkPlaneVisible(ByVal oWPlane As Inventor.WorkPlane,
                                                  ByVal oVisible As Boolean) As Boolean
        ' True means only that the Visible assignment did not throw.
        Try : oWPlane.Visible = oVisible : Return True
        Catch : Err.Clear() : Return False : End Try
    End Function

    Friend Function f_AI_Feat_GetWorkAxes(ByVal oCompDef As Inventor.PartComponentDefinition) As Inventor.WorkAxes
        Try : Return oCompDef.WorkAxes
        Catch : Err.Clear() : Return Nothing : End Try
    End Function
    Friend Function f_AI_Feat_CountWorkAxes(ByVal oCompDef As Inventor.PartComponentDefinition) As Int32
        ' Any failure, including a Nothing definition, gives 0.
        Try : Return oCompDef.WorkAxes.Count
        Catch : Err.Clear() : Return 0 : End Try
    End Function
    Friend Function f_AI_Feat_ListWorkAxes(ByVal oCompDef As Inventor.PartComponentDefinition) As List(Of Inventor.WorkAxis)
        Try

            Dim tFeats As Inventor.WorkAxes = oCompDef.WorkAxes
            If tFeats Is Nothing Then Return Nothing
            Dim objList As New List(Of Inventor.WorkAxis)()
            ' Copies each axis in enumeration order into a new list. A failure partway through
            ' discards the list and returns Nothing.
            For Each e As Inventor.WorkAxis In tFeats
                objList.Add(e)
            Next e
            Return objList

        Catch : Err.Clear() : Return Nothing : End Try
    End Function
    Friend Function f_AI_Feat_AddWorkAxisByTwoPoints(ByVal oCompDef As Inventor.PartComponentDefinition,
                                                     ByVal oPoint1 As Object,
                                                     ByVal oPoint2 As Object,
                                          Optional ByVal oConstruction As Boolean = False) As Inventor.WorkAxis
        ' Both points are passed unchecked to AddByTwoPoints. A refused pair throws and comes back
        ' as Nothing.
        Try : Return oCompDef.WorkAxes.AddByTwoPoints(oPoint1, oPoint2, oConstruction)
        Catch : Err.Clear() : Return Nothing : End Try
    End Function
    Friend Function f_AI_Feat_SetWorkAxisVisible(ByVal oWAxis As Inventor.WorkAxis,
                                                 ByVal oVisible As Boolean) As Boolean
        Try : oWAxis.Visible = oVisible : Return True
        Catch : Err.Clear() : Return False : End Try
    End Function

    Friend Function f_AI_Feat_GetWorkPoints(ByVal oCompDef As Inventor.PartComponentDefinition) As Inventor.WorkPoints
        Try : Return oCompDef.WorkPoints
        Catch : Err.Clear() : Return Nothing : End Try
    End Function
    Friend Function f_AI_Feat_CountWorkPoints(ByVal oCompDef As Inventor.PartComponentDefinition) As Int32
        ' Gives 0 on failure, the same value as having no work points.
        Try : Return oCompDef.WorkPoints.Count
        Catch : Err.Clear() : Return 0 : End Try
    End Function
    Friend Function f_AI_Feat_ListWorkPoints(ByVal oCompDef As Inventor.PartComponentDefinition) As List(Of Inventor.WorkPoint)
        Try

            Dim tFeats As Inventor.WorkPoints = oCompDef.WorkPoints
            If tFeats Is Nothing Then Return Nothing
            Dim objList As New List(Of Inventor.WorkPoint)()
            For Each e As Inventor.WorkPoint In tFeats
                objList.Add(e)
            Next e
            Return objList

        Catch : Err.Clear() : Return Nothing : End Try
    End Function
    Friend Function f_AI_Feat_AddWorkPointByPoint(ByVal oCompDef As Inventor.PartComponentDefinition,
                                                  ByVal oPoint As Object,
                                       Optional ByVal oConstruction As Boolean = False) As Inventor.WorkPoint
        ' The point is passed late-bound. If the API does not accept it, the exception becomes
        ' Nothing.
        Try : Return oCompDef.WorkPoints.AddByPoint(oPoint, oConstruction)
        Catch : Err.Clear() : Return Nothing : End Try
    End Function
    Friend Function f_AI_Feat_SetWorkPointVisible(ByVal oWPoint As Inventor.WorkPoint,
                                                  ByVal oVisible As Boolean) As Boolean
        Try : oWPoint.Visible = oVisible : Return True
        Catch : Err.Clear() : Return False : End Try
    End Function

    Friend Function f_AI_Feat_GetSurfaceBodies(ByVal oCompDef As Inventor.PartComponentDefinition) As Inventor.SurfaceBodies
        Try : Return oCompDef.SurfaceBodies
        Catch : Err.Clear() : Return Nothing : End Try
    End Function
    Friend Function f_AI_Feat_CountBodies(ByVal oCompDef As Inventor.PartComponentDefinition) As Int32
        ' Any failure gives 0, the same value as a part with no surface bodies.
        Try : Return oCompDef.SurfaceBodies.Count
        Catch : Err.Clear() : Return 0 : End Try
    End Function
    Friend Function f_AI_Feat_ListBodies(ByVal oCompDef As Inventor.PartComponentDefinition) As List(Of Inventor.SurfaceBody)
        Try

            Dim tFeats As Inventor.SurfaceBodies = oCompDef.SurfaceBodies
            If tFeats Is Nothing Then Return Nothing
            Dim objList As New List(Of Inventor.SurfaceBody)()
            ' Enumerates the bodies directly. A Nothing collection was already turned into a
            ' Nothing result above, and an empty collection gives an empty list.
            For Each e As Inventor.SurfaceBody In tFeats
                objList.Add(e)
            Next e
            Return objList

        Catch : Err.Clear() : Return Nothing : End Try
    End Function

#End Region

End Class
