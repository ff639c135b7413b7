Imports Inventor

Partial Friend Class InventorHelpers


#Region "FEATURES - EXTRUDE"
    ''' <summary>Gets the extrude feature collection in specified document.</summary>
    ''' <param name="oTDoc">The document to be examined.</param>
    ''' <returns>InventorFeatures type collection. If error, returns nothing.</returns>
    Friend Function f_AI_Feat_ExtrudeGetCollection(ByVal oTDoc As Inventor.Document) As Inventor.ExtrudeFeatures
        Try
            ' A Nothing from f_AI_Feat_GetPartFeatures ends the call here with Nothing. The Catch
            ' path gives the same result, so callers see one outcome for both.
            Dim oTFeats As Inventor.PartFeatures = f_AI_Feat_GetPartFeatures(oTDoc)
            If oTFeats Is Nothing Then Return Nothing
            Return oTFeats.ExtrudeFeatures
        Catch
            ' Err.Clear resets the Visual Basic Err object. Code that checks Err.Number afterwards
            ' does not see this swallowed exception.
            Err.Clear()
            Return Nothing
        End Try
    End Function
    ''' <summary>Returns extrude feature count in specified document.</summary>
    ''' <param name="oTDoc">The document to be examined.</param>
    ''' <returns>Integer value, if error 0 is returned.</returns>
    Friend Function f_AI_Feat_ExtrudeCount(ByVal oTDoc As Inventor.Document) As Integer
        Try
            Dim oTFeats As Inventor.ExtrudeFeatures = f_AI_Feat_ExtrudeGetCollection(oTDoc)
            ' Nothing converted to Integer is 0. A missing collection therefore returns the same 0
            ' as the Catch path and as a document that has no extrudes.
            If oTFeats Is Nothing Then Return Nothing
            Return oTFeats.Count
        Catch
            Err.Clear()
            Return 0
        End Try
    End Function
    ''' <summary>Gets extrude feature list in specified document.</summary>
    ''' <param name="oTDoc">The document to be examined.</param>
    ''' <returns>List(Of InventorExtrudeFeature) type value. If error, returns nothing.</returns>
    Friend Function f_AI_Feat_ExtrudeList(ByVal oTDoc As Inventor.Document) As List(Of Inventor.ExtrudeFeature)
        Try
            Dim oTFeats As Inventor.ExtrudeFeatures = f_AI_Feat_ExtrudeGetCollection(oTDoc)
            If oTFeats Is Nothing Then Return Nothing
            ' The features are copied into a new List. Features added to the document afterwards
            ' do not appear in it, and an empty collection yields an empty list rather than
            ' Nothing.
            Dim oFeats As New List(Of Inventor.ExtrudeFeature)
            ' An exception partway through the loop discards the partial list and returns Nothing.
            For Each oFeat As Inventor.ExtrudeFeature In oTFeats
                oFeats.Add(oFeat)
            Next
            Return oFeats
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function
    ''' <summary>Adds extrude feature to specified document.</summary>
    ''' <param name="oTDoc">The document where features will be added.</param>
    ''' <param name="oProfile">The profile based on that the sketch to be created.</param>
    ''' <param name="oDistance">The extrude distance parameter or string (4mm and more).</param>
    ''' <param name="oOperation">The extrude feature operation enumerator (kCutOperation, kJoinOperation, kIntersectOperation).</param>
    ''' <param name="oDirection">Optional. Default value is kPositiveExtentDirection.</param>
    ''' <param name="oTaperAngle">Otional. Default value is Nothing. The taper angle parameter or angle string.</param>
    ''' <returns>InventorExtrudeFeature type value. If not created, retursn nothing.</returns>
    Friend Function f_AI_Feat_ExtrudeAdd(ByVal oTDoc As Inventor.Document, ByVal oProfile As Inventor.Profile, ByVal oDistance As Object, ByVal oOperation As Inventor.PartFeatureOperationEnum, Optional ByVal oDirection As Inventor.PartFeatureExtentDirectionEnum = PartFeatureExtentDirectionEnum.kPositiveExtentDirection, Optional ByVal oTaperAngle As Object = Nothing) As Inventor.ExtrudeFeature
        Try
            Dim oTFeats As Inventor.ExtrudeFeatures = f_AI_Feat_ExtrudeGetCollection(oTDoc)
            If oTFeats Is Nothing Then Return Nothing
            ' AddByDistanceExtent takes direction before operation, which is the reverse of this
            ' method's parameter order. Keep the arguments mapped by meaning if either order
            ' changes.
            Return oTFeats.AddByDistanceExtent(oProfile, oDistance, oDirection, oOperation, oTaperAngle)
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function
    ''' <summary>Adds extrude feature to specified document.</summary>
    ''' <param name="oTDoc">The document where features will be added.</param>
    ''' <param name="oProfile">The profile based on that the sketch to be created.</param>
    ''' <param name="oOperation">The extrude feature operation enumerator (kCutOperation, kJoinOperation, kIntersectOperation).</param>
    ''' <param name="oDirection">Optional. Default value is kSymmetricExtentDirection.</param>
    ''' <param name="oTaperAngle">Otional. Default value is Nothing. The taper angle parameter or angle string.</param>
    ''' <returns>InventorExtrudeFeature type value. If not created, retursn nothing.</returns>
    Friend Function f_AI_Feat_ExtrudeAddThroughAll(ByVal oTDoc As Inventor.Document, ByVal oProfile As Inventor.Profile, ByVal oOperation As Inventor.PartFeatureOperationEnum, Optional ByVal oDirection As Inventor.PartFeatureExtentDirectionEnum = PartFeatureExtentDirectionEnum.kSymmetricExtentDirection, Optional ByVal oTaperAngle As Object = Nothing) As Inventor.ExtrudeFeature
        Try
            Dim oTFeats As Inventor.ExtrudeFeatures = f_AI_Feat_ExtrudeGetCollection(oTDoc)
            If oTFeats Is Nothing Then Return Nothing
            ' AddByThroughAllExtent also takes direction before operation. It takes no distance,
            ' and this method defaults the direction to symmetric rather than positive.
            Return oTFeats.AddByThroughAllExtent(oProfile, oDirection, oOperation, oTaperAngle)
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function
    ''' <summary>Gets extrude feature profile.</summary>
    ''' <param name="oFeat">The extrude feature to be evaluated.</param>
    ''' <returns>InventorProfile object, if error nothing is returned.</returns>
    Friend Function f_AI_Feat_ExtrudeGetProfile(ByVal oFeat As Inventor.ExtrudeFeature) As Inventor.Profile
        Try
            ' A Nothing feature raises inside the Try, so it also returns Nothing instead of
            ' propagating.
            Return oFeat.Profile
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function
    ''' <summary>Gets extrude feature extent type.</summary>
    ''' <param name="oFeat">The extrude feature to be evaluated.</param>
    ''' <returns>InventorPartFeatureExtentEnum type value.</returns>
    Friend Function f_AI_Feat_ExtrudeGetExtentType(ByVal oFeat As Inventor.ExtrudeFeature) As Inventor.PartFeatureExtentEnum
        Try
            Return oFeat.ExtentType
        Catch
            Err.Clear()
            ' On failure this returns kDistanceExtent, which is also a valid extent. The result
            ' alone cannot tell a failed read from a real distance extrusion.
            Return PartFeatureExtentEnum.kDistanceExtent
        End Try
    End Function
    ''' <summary>Gets extrude feature operation.</summary>
    ''' <param name="oFeat">The extrude feature to be evaluated.</param>
    ''' <returns>InventorPartFeatureOperationEnum type value.</returns>
    Friend Function f_AI_Feat_ExtrudeGetOperation(ByVal oFeat As Inventor.ExtrudeFeature) As Inventor.PartFeatureOperationEnum
        Try
            Return oFeat.Operation
        Catch
            Err.Clear()
            ' kJoinOperation is the fallback, so a failed read looks the same as a genuine join
            ' feature.
            Return PartFeatureOperationEnum.kJoinOperation
        End Try
    End Function
    ''' <summary>Gets extrude feature taper angle.</summary>
    ''' <param name="oFeat">The extrude feature to be modified.</param>
    ''' <returns>InventorParameter object. If any error, or feature does not have taper angle, nothing is returned.</returns>
    Friend Function f_AI_Feat_ExtrudeGetTaperAngleParam(ByVal oFeat As Inventor.ExtrudeFeature) As Inventor.Parameter
        Try
            ' Any failure reading TaperAngle, including a Nothing feature, returns Nothing. A
            ' Nothing result does not show which case occurred.
            Return oFeat.TaperAngle
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function
    ''' <summary>Gets extrude feature distance parameter, if it is a distance type extrusion.</summary>
    ''' <param name="oFeat">The extrude feature to be modified.</param>
    ''' <returns>InventorParameter object. If any error, or feature does not have distance property, nothing is returned.</returns>
    Friend Function f_AI_Feat_ExtrudeGetDistanceParam(ByVal oFeat As Inventor.ExtrudeFeature) As Inventor.Parameter
        Try
            ' TryCast yields Nothing for any extent that is not a DistanceExtent. Extrusions with
            ' any other extent type return Nothing here without raising an error.
            Dim oDist As Inventor.DistanceExtent = TryCast(oFeat.Extent, Inventor.DistanceExtent)
            If oDist Is Nothing Then Return Nothing
            Return oDist.Distance
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function
    ''' <summary>Gets extrude definition of specified extrude feature.</summary>
    ''' <param name="oFeat">The extrude feature to be evaluated.</param>
    ''' <returns>InventorExtrudeDefinition type value. If any error, returns nothing.</returns>
    Friend Function f_AI_Feat_ExtrudeGetDefinition(ByVal oFeat As Inventor.ExtrudeFeature) As Inventor.ExtrudeDefinition
        Try
            ' The definition is returned as read. Edits to it reach the feature only when assigned
            ' back, as f_AI_Feat_ExtrudeSetDistance does.
            Return oFeat.Definition
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function
    ''' <summary>Sets extrude feature distance extent.</summary>
    ''' <param name="oFeat">The extrude feature to be modified.</param>
    ''' <param name="oDistance">The extrude distance parameter or string (4mm and more).</param>
    ''' <param name="oDirection">Optional. Default value is kPositiveExtentDirection.</param>
    ''' <returns>True, if sucess.</returns>
    Friend Function f_AI_Feat_ExtrudeSetDistance(ByVal oFeat As Inventor.ExtrudeFeature, ByVal oDistance As Object, Optional oDirection As Inventor.PartFeatureExtentDirectionEnum = PartFeatureExtentDirectionEnum.kPositiveExtentDirection) As Boolean
        Try
            ' The definition is read, edited and written back in that order. True is returned only
            ' after the assignment to oFeat.Definition completes without raising.
            Dim oDef As Inventor.ExtrudeDefinition = oFeat.Definition
            If oDef Is Nothing Then Return False
            oDef.SetDistanceExtent(oDistance, oDirection)
            ' A failure in SetDistanceExtent skips this assignment, so the feature keeps its
            ' previous definition and the function returns False.
            oFeat.Definition = oDef
            Return True
        Catch
            Err.Clear()
            Return False
        End Try
    End Function


#End Region
#Region "FEATURES - REVOLVE"
    ''' <summary>Gets the revolve feature collection in specified document.</summary>
    ''' <param name="oTDoc">The document to be examined.</param>
    ''' <returns>InventorFeatures type collection. If error, returns nothing.</returns>
    Friend Function f_AI_Feat_RevolveGetCollection(ByVal oTDoc As Inventor.Document) As Inventor.RevolveFeatures
        Try
            Dim oTFeats As Inventor.PartFeatures = f_AI_Feat_GetPartFeatures(oTDoc)
            If oTFeats Is Nothing Then Return Nothing
            Return oTFeats.RevolveFeatures
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function
    ''' <summary>Returns revolve feature count in specified document.</summary>
    ''' <param name="oTDoc">The document to be examined.</param>
    ''' <returns>Integer value, if error 0 is returned.</returns>
    Friend Function f_AI_Feat_RevolveCount(ByVal oTDoc As Inventor.Document) As Integer
        Try
            Dim oTFeats As Inventor.RevolveFeatures = f_AI_Feat_RevolveGetCollection(oTDoc)
            ' Nothing converts to 0 for an Integer return, the same value as the Catch path and as
            ' an empty collection.
            If oTFeats Is Nothing Then Return Nothing
            Return oTFeats.Count
        Catch
            Err.Clear()
            Return 0
        End Try
    End Function
    ''' <summary>Gets revolve feature list in specified document.</summary>
    ''' <param name="oTDoc">The document to be examined.</param>
    ''' <returns>List(Of InventorRevolveFeature) type value. If error, returns nothing.</returns>
    Friend Function f_AI_Feat_RevolveList(ByVal oTDoc As Inventor.Document) As List(Of Inventor.RevolveFeature)
        Try
            Dim oTFeats As Inventor.RevolveFeatures = f_AI_Feat_RevolveGetCollection(oTDoc)
            If oTFeats Is Nothing Then Return Nothing
            ' The features are copied into a new List, so an empty collection yields an empty list
            ' and a failure mid-loop yields Nothing.
            Dim oFeats As New List(Of Inventor.RevolveFeature)
            For Each oFeat As Inventor.RevolveFeature In oTFeats
                oFeats.Add(oFeat)
            Next
            Return oFeats
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function
    ''' <summary>Adds revolve feature to specified document.</summary>
    ''' <param name="oTDoc">The document where features will be added.</param>
    ''' <param name="oProfile">The profile that the revolve feature based on.</param>
    ''' <param name="oAxis">The axis geometry. Can be a line, cylinder, cone, etc. surface geoemtry.</param>
    ''' <param name="oAngle">The angle parameter or text.</param>
    ''' <param name="oOperation">The feature operation enumerator (kCutOperation, kIntersectOperation, kJoinOperation)</param>
    ''' <param name="oDirection">Optional. Default value is kPositiveExtentDirection.</param>
    ''' <returns>InventorRevolveFeautre type value. If error, retursn nothing.</returns>
    Friend Function f_AI_Feat_RevolveAddByAngle(ByVal oTDoc As Inventor.Document, ByVal oProfile As Inventor.Profile, ByVal oAxis As Object, ByVal oAngle As Object, ByVal oOperation As Inventor.PartFeatureOperationEnum, Optional oDirection As Inventor.PartFeatureExtentDirectionEnum = PartFeatureExtentDirectionEnum.kPositiveExtentDirection) As Inventor.RevolveFeature
        Try
            Dim oTFeats As Inventor.RevolveFeatures = f_AI_Feat_RevolveGetCollection(oTDoc)
            If oTFeats Is Nothing Then Return Nothing
            ' AddByAngle takes the angle, then direction, then operation. This differs from this
            ' method's parameter order, where operation comes before direction.
            Return oTFeats.AddByAngle(oProfile, oAxis, oAngle, oDirection, oOperation)
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function
    ''' <summary>Adds full revolve feature to specified document.</summary>
    ''' <param name="oTDoc">The document where features will be added.</param>
    ''' <param name="oProfile">The profile that the revolve feature based on.</param>
    ''' <param name="oAxis">The axis geometry. Can be a line, cylinder, cone, etc. surface geoemtry.</param>
    ''' <param name="oOperation">The feature operation enumerator (kCutOperation, kIntersectOperation, kJoinOperation)</param>
    ''' <returns>InventorRevolveFeautre type value. If error, retursn nothing.</returns>
    Friend Function f_AI_Feat_RevolveAddFull(ByVal oTDoc As Inventor.Document, ByVal oProfile As Inventor.Profile, ByVal oAxis As Object, ByVal oOperation As Inventor.PartFeatureOperationEnum) As Inventor.RevolveFeature
        Try
            Dim oTFeats As Inventor.RevolveFeatures = f_AI_Feat_RevolveGetCollection(oTDoc)
            If oTFeats Is Nothing Then Return Nothing
            ' AddFull takes no angle or direction, so the only choices left to the caller are
            ' profile, axis and operation.
            Return oTFeats.AddFull(oProfile, oAxis, oOperation)
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function
    ''' <summary>Gets the profile of revolve feature.</summary>
    ''' <param name="oFeat">The revolve feature to be evaluated.</param>
    ''' <returns>InventorProfile object. If any error, returns nothing.</returns>
    Friend Function f_AI_Feat_RevolveGetProfile(ByVal oFeat As Inventor.RevolveFeature) As Inventor.Profile
        Try
            Return oFeat.Profile
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function
    ''' <summary>Gets the axis entity of revolve feature profile.</summary>
    ''' <param name="oFeat">The revolve feature to be evaluated.</param>
    ''' <returns>Anyobject type entity. If any error, returns nothing.</returns>
    Friend Function f_AI_Feat_RevolveGetAxisEntity(ByVal oFeat As Inventor.RevolveFeature) As Object
        Try
            ' The result is typed Object because the axis can be different entity kinds. Callers
            ' must test the type before using it.
            Return oFeat.AxisEntity
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function
    ''' <summary>Gets revolve feature extent type.</summary>
    ''' <param name="oFeat">The revolve feature to be evaluated.</param>
    ''' <returns>InventorPartFeatureExtentEnum type value. LIf any error, returns kDistanceExtent</returns>
    Friend Function f_AI_Feat_RevolveGetExtentType(ByVal oFeat As Inventor.RevolveFeature) As Inventor.PartFeatureExtentEnum
        Try
            Return oFeat.ExtentType
        Catch
            Err.Clear()
            ' As with extrudes, kDistanceExtent on failure cannot be told apart from a real value.
            Return PartFeatureExtentEnum.kDistanceExtent
        End Try
    End Function
    ''' <summary>Gets revolve feature operation.</summary>
    ''' <param name="oFeat">The revolve feature to be evaluated.</param>
    ''' <returns>InventorPartFeatureOperationEnum type value. If any error, retrusn kJoinOperation.</returns>
    Friend Function f_AI_Feat_RevolveGetOperation(ByVal oFeat As Inventor.RevolveFeature) As Inventor.PartFeatureOperationEnum
        Try
            Return oFeat.Operation
        Catch
            Err.Clear()
            ' A failed read returns kJoinOperation, the same value a join revolve reports.
            Return PartFeatureOperationEnum.kJoinOperation
        End Try
    End Function
    ''' <summary>Sets revolve feature angle.</summary>
    ''' <param name="oFeat">The revolve feature to be modified.</param>
    ''' <param name="oAngle">The angle parameter or text.</param>
    ''' <param name="oDirection">Optional. Default value is kPositiveExtentDirection</param>
    ''' <returns>True, if success.</returns>
    Friend Function f_AI_Feat_RevolveSetAngle(ByVal oFeat As Inventor.RevolveFeature, ByVal oAngle As Object, Optional oDirection As Inventor.PartFeatureExtentDirectionEnum = PartFeatureExtentDirectionEnum.kPositiveExtentDirection) As Boolean
        Try
            ' The angle is set directly on the feature, without the definition round-trip used in
            ' f_AI_Feat_ExtrudeSetDistance. Any failure, including a Nothing feature, returns
            ' False.
            oFeat.SetAngleExtent(oAngle, oDirection)
            Return True
        Catch
            Err.Clear()
            Return False
        End Try
    End Function

#End Region
#Region "FEATURES - SWEEP"
    ''' <summary>Gets the sweep feature collection in specified document.</summary>
    ''' <param name="oTDoc">The document to be examined.</param>
    ''' <returns>InventorFeatures type collection. If error, returns nothing.</returns>
    Friend Function f_AI_Feat_SweepGetCollection(ByVal oTDoc As Inventor.Document) As Inventor.SweepFeatures
        Try
            Dim oTFeats As Inventor.PartFeatures = f_AI_Feat_GetPartFeatures(oTDoc)
            If oTFeats Is Nothing Then Return Nothing
            Return oTFeats.SweepFeatures
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function
    ''' <summary>Returns sweep feature count in specified document.</summary>
    ''' <param name="oTDoc">The document to be examined.</param>
    ''' <returns>Integer value, if error 0 is returned.</returns>
    Friend Function f_AI_Feat_SweepCount(ByVal oTDoc As Inventor.Document) As Integer
        Try
            Dim oTFeats As Inventor.SweepFeatures = f_AI_Feat_SweepGetCollection(oTDoc)
            ' Nothing converts to 0 for an Integer return, the same value as the Catch path and as
            ' an empty collection.
            If oTFeats Is Nothing Then Return Nothing
            Return oTFeats.Count
        Catch
            Err.Clear()
            Return 0
        End Try
    End Function
    ''' <summary>Gets sweep feature list in specified document.</summary>
    ''' <param name="oTDoc">The document to be examined.</param>
    ''' <returns>List(Of InventorSweepFeature) type value. If error, returns nothing.</returns>
    Friend Function f_AI_Feat_SweepList(ByVal oTDoc As Inventor.Document) As List(Of Inventor.SweepFeature)
        Try
            Dim oTFeats As Inventor.SweepFeatures = f_AI_Feat_SweepGetCollection(oTDoc)
            If oTFeats Is Nothing Then Return Nothing
            ' The features are copied into a new List, so an empty collection yields an empty list
            ' and a failure mid-loop yields Nothing.
            Dim oFeats As New List(Of Inventor.SweepFeature)
            For Each oFeat As Inventor.SweepFeature In oTFeats
                oFeats.Add(oFeat)
            Next
            Return oFeats
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function
    ''' <summary>Creates sweep feature in specified document.</summary>
    ''' <param name="oTDoc">The document where the sweep feature should be created.</param>
    ''' <param name="oProfile">Profile on that the sweep feature based on.</param>
    ''' <param name="oPath">The path on that the profile should be sweeped.</param>
    ''' <param name="oOperation">The feature operation enumerator.</param>
    ''' <param name="oOrientation">Optional. Default value is kParallelToOriginalProfile.</param>
    ''' <param name="oTaperAngle">Optional. Default value is Nothing. Taper angle parameter or expression string.</param>
    ''' <returns>InventorSweepFeature type value. If not created, returns nothing.</returns>
    Friend Function f_AI_Feat_SweepAddUsingPath(ByVal oTDoc As Inventor.Document, ByVal oProfile As Inventor.Profile, ByVal oPath As Inventor.Path, ByVal oOperation As Inventor.PartFeatureOperationEnum, Optional ByVal oOrientation As Inventor.SweepProfileOrientationEnum = SweepProfileOrientationEnum.kParallelToOriginalProfile, Optional ByVal oTaperAngle As Object = Nothing) As Inventor.SweepFeature
        Try
            Dim oTFeats As Inventor.SweepFeatures = f_AI_Feat_SweepGetCollection(oTDoc)
            If oTFeats Is Nothing Then Return Nothing
            ' The arguments go in the same order as this method's parameters: profile, path,
            ' operation, orientation, taper angle.
            Return oTFeats.AddUsingPath(oProfile, oPath, oOperation, oOrientation, oTaperAngle)
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function
    ''' <summary>Gets the profile the sweep feature based on.</summary>
    ''' <param name="oFeat">The sweep feature to be evaluated.</param>
    ''' <returns>InventorProfile type value. If not found, return nothing.</returns>
    Friend Function f_AI_Feat_SweepGetProfile(ByVal oFeat As Inventor.SweepFeature) As Inventor.Profile
        Try
            Return oFeat.Profile
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function
    ''' <summary>Gets sweep feature path.</summary>
    ''' <param name="oFeat">The sweep feature to be evaluated.</param>
    ''' <returns>InventorPath type value. If any problem occurs, returns nothing.</returns>
    Friend Function f_AI_Feat_SweepGetPath(ByVal oFeat As Inventor.SweepFeature) As Inventor.Path
        Try
            ' A Nothing feature raises inside the Try and returns Nothing, the same result as any
            ' other failure.
            Return oFeat.Path
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function
    ''' <summary>Gets sweep feature operation.</summary>
    ''' <param name="oFeat">The sweep feature to be evaluated.</param>
    ''' <returns>InventorPartFeatureOperationEnum type value. If not found returns kJoinOperation.</returns>
    Friend Function f_AI_Feat_SweepGetOperation(ByVal oFeat As Inventor.SweepFeature) As Inventor.PartFeatureOperationEnum
        Try
            Return oFeat.Operation
        Catch
            Err.Clear()
            ' A failed read returns kJoinOperation, the same value a join sweep reports.
            Return PartFeatureOperationEnum.kJoinOperation
        End Try
    End Function
    ''' <summary>Gets sweep feature taper angle parameter.</summary>
    ''' <param name="oFeat">The sweep feature to be evaluated.</param>
    ''' <returns>InventorParameter type object. If error, returns nothing.</returns>
    Friend Function f_AI_Feat_SweepGetTaperAngleParam(ByVal oFeat As Inventor.SweepFeature) As Inventor.Parameter
        Try
            ' Any failure reading TaperAngle, including a Nothing feature, returns Nothing.
            Return oFeat.TaperAngle
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function


#End Region
#Region "FEATURES - LOFT"
    ''' <summary>Gets the loft feature collection in specified document.</summary>
    ''' <param name="oTDoc">The document to be examined.</param>
    ''' <returns>InventorFeatures type collection. If error, returns nothing.</returns>
    Friend Function f_AI_Feat_LoftGetCollection(ByVal oTDoc As Inventor.Document) As Inventor.LoftFeatures
        Try
            Dim oTFeats As Inventor.PartFeatures = f_AI_Feat_GetPartFeatures(oTDoc)
            If oTFeats Is Nothing Then Return Nothing
            Return oTFeats.LoftFeatures
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function
    ''' <summary>Returns loft feature count in specified document.</summary>
    ''' <param name="oTDoc">The document to be examined.</param>
    ''' <returns>Integer value, if error 0 is returned.</returns>
    Friend Function f_AI_Feat_LoftCount(ByVal oTDoc As Inventor.Document) As Integer
        Try
            Dim oTFeats As Inventor.LoftFeatures = f_AI_Feat_LoftGetCollection(oTDoc)
            ' Nothing converts to 0 for an Integer return, the same value as the Catch path and as
            ' an empty collection.
            If oTFeats Is Nothing Then Return Nothing
            Return oTFeats.Count
        Catch
            Err.Clear()
            Return 0
        End Try
    End Function
    ''' <summary>Gets loft feature list in specified document.</summary>
    ''' <param name="oTDoc">The document to be examined.</param>
    ''' <returns>List(Of InventorLoftFeature) type value. If error, returns nothing.</returns>
    Friend Function f_AI_Feat_LoftList(ByVal oTDoc As Inventor.Document) As List(Of Inventor.LoftFeature)
        Try
            Dim oTFeats As Inventor.LoftFeatures = f_AI_Feat_LoftGetCollection(oTDoc)
            If oTFeats Is Nothing Then Return Nothing
            ' The features are copied into a new List, so an empty collection yields an empty list
            ' and a failure mid-loop yields Nothing.
            Dim oFeats As New List(Of Inventor.LoftFeature)
            For Each oFeat As Inventor.LoftFeature In oTFeats
                oFeats.Add(oFeat)
            Next
            Return oFeats
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function
    ''' <summary>Creates loft definition in specified document.</summary>
    ''' <param name="oTDoc">The document where loft feature will be created.</param>
    ''' <param name="oSections">List of sections. Must be defined in specified order.</param>
    ''' <param name="oOperation">The feature operation.</param>
    ''' <returns>InventorLoftDefinition type object or error returns nothing.</returns>
    Friend Function f_AI_Feat_LoftCreateDefinition(ByVal oTDoc As Inventor.Document, ByVal oSections As Inventor.ObjectCollection, ByVal oOperation As Inventor.PartFeatureOperationEnum) As Inventor.LoftDefinition
        Try
            Dim oTFeats As Inventor.LoftFeatures = f_AI_Feat_LoftGetCollection(oTDoc)
            If oTFeats Is Nothing Then Return Nothing
            ' This only builds a definition, and no feature exists until it is passed to
            ' f_AI_Feat_LoftAdd. oSections is passed through unchanged, so its item order must
            ' already be the one the caller wants.
            Return oTFeats.CreateLoftDefinition(oSections, oOperation)
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function
    ''' <summary>Adds loft feature to specified document.</summary>
    ''' <param name="oTDoc">The document to be processed.</param>
    ''' <param name="oDefinition">The loft definition.</param>
    ''' <returns>InventorLoftFeature type object. If fails, returns nothing.</returns>
    Friend Function f_AI_Feat_LoftAdd(ByVal oTDoc As Inventor.Document, ByVal oDefinition As Inventor.LoftDefinition) As Inventor.LoftFeature
        Try
            Dim oTFeats As Inventor.LoftFeatures = f_AI_Feat_LoftGetCollection(oTDoc)
            If oTFeats Is Nothing Then Return Nothing
            ' The collection of oTDoc is fetched again here. The definition should come from
            ' f_AI_Feat_LoftCreateDefinition on the same document.
            Return oTFeats.Add(oDefinition)
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function
    ''' <summary>Gets loft feature operation.</summary>
    ''' <param name="oFeat">The loft feature to be evaluated.</param>
    ''' <returns>The operation, if error return kJoinOperation.</returns>
    Friend Function f_AI_Feat_LoftGetOperation(ByVal oFeat As Inventor.LoftFeature) As Inventor.PartFeatureOperationEnum
        Try
            Return oFeat.Operation
        Catch
            Err.Clear()
            ' A failed read returns kJoinOperation, the same value a join loft reports.
            Return PartFeatureOperationEnum.kJoinOperation
        End Try
    End Function
    ''' <summary>Gets loft feature definition and sections.</summary>
    ''' <param name="oFeat">The loft feature to be evaluated.</param>
    ''' <returns>InventorObjectCollection type object. If error returns nothing.</returns>
    Friend Function f_AI_Feat_LoftGetSections(ByVal oFeat As Inventor.LoftFeature) As Inventor.ObjectCollection
        Try
            ' Any failure reading Sections, including a Nothing feature, returns Nothing rather
            ' than an empty collection.
            Return oFeat.Sections
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function


#End Region
#Region "FEATURES - COIL"
    ''' <summary>Gets the coil feature collection in specified document.</summary>
    ''' <param name="oTDoc">The document to be examined.</param>
    ''' <returns>InventorFeatures type collection. If error, returns nothing.</returns>
    Friend Function f_AI_Feat_CoilGetCollection(ByVal oTDoc As Inventor.Document) As Inventor.CoilFeatures
        Try
            Dim oTFeats As Inventor.PartFeatures = f_AI_Feat_GetPartFeatures(oTDoc)
            If oTFeats Is Nothing Then Return Nothing
            Return oTFeats.CoilFeatures
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function
    ''' <summary>Returns coil feature count in specified document.</summary>
    ''' <param name="oTDoc">The document to be examined.</param>
    ''' <returns>Integer value, if error 0 is returned.</returns>
    Friend Function f_AI_Feat_CoilCount(ByVal oTDoc As Inventor.Document) As Integer
        Try
            Dim oTFeats As Inventor.CoilFeatures = f_AI_Feat_CoilGetCollection(oTDoc)
            ' Nothing converts to 0 for an Integer return, the same value as the Catch path and as
            ' an empty collection.
            If oTFeats Is Nothing Then Return Nothing
            Return oTFeats.Count
        Catch
            Err.Clear()
            Return 0
        End Try
    End Function
    ''' <summary>Gets coil feature list in specified document.</summary>
    ''' <param name="oTDoc">The document to be examined.</param>
    ''' <returns>List(Of InventorCoilFeature) type value. If error, returns nothing.</returns>
    Friend Function f_AI_Feat_CoilList(ByVal oTDoc As Inventor.Document) As List(Of Inventor.CoilFeature)
        Try
            Dim oTFeats As Inventor.CoilFeatures = f_AI_Feat_CoilGetCollection(oTDoc)
            If oTFeats Is Nothing Then Return Nothing
            ' The features are copied into a new List, so an empty collection yields an empty list
            ' and a failure mid-loop yields Nothing.
            Dim oFeats As New List(Of Inventor.CoilFeature)
            For Each oFeat As Inventor.CoilFeature In oTFeats
                oFeats.Add(oFeat)
            Next
            Return oFeats
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function
    ''' <summary>Adds coil feature with specified pitch and height in specified doc.</summary>
    ''' <param name="oTDoc">The document to be processed.</param>
    ''' <param name="oProfile">The profile based on that the coil should be created.</param>
    ''' <param name="oAxis">The axis based on that the coil should be created. Can be line, cylinder or cone.</param>
    ''' <param name="oPitch">The coil feature pitch parameter or string.</param>
    ''' <param name="oHeight">The coil feature height parameter or string.</param>
    ''' <param name="oOperation">The coil feature operation enumerator.</param>
    ''' <returns>InventorCoilFeature type object, if any error returns nothing.</returns>
    Friend Function f_AI_Feat_CoilAddByPitchAndHeight(ByVal oTDoc As Inventor.Document, ByVal oProfile As Inventor.Profile, ByVal oAxis As Object, ByVal oPitch As Object, ByVal oHeight As Object, ByVal oOperation As Inventor.PartFeatureOperationEnum) As Inventor.CoilFeature
        Try
            Dim oTFeats As Inventor.CoilFeatures = f_AI_Feat_CoilGetCollection(oTDoc)
            If oTFeats Is Nothing Then Return Nothing
            ' Pitch and height follow the axis in that order, matching this method's parameters.
            ' Swapping them in a call would swap the meanings.
            Return oTFeats.AddByPitchAndHeight(oProfile, oAxis, oPitch, oHeight, oOperation)
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function


#End Region
End Class
