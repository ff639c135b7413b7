' Groups drawing dimensions by the ordinate, baseline or chain set that owns them, and tests which
' kind of dimension or set an object is. These tests feed CollectBendOrdinateMembers, which finds
' the bend curves of a view that no existing dimension references yet. It also picks one dimension
' kind for each side, vertical as side one and horizontal as side two, and returns the owning sets
' of the chosen members through ByRef arguments. S_Draw_Dims_OrdinateSet_Delete_Similar_dimensions
' tidies an ordinate set by deleting off-centre and duplicate members, then re-places the text of
' what is left. Nearly every helper catches its own errors and returns False, Nothing or -1 in
' place of throwing.
Imports Inventor

Partial Friend Class InventorHelpers



#Region "DimensionSets"
    ''' <summary>
    ''' Builds a map from each owning dimension set to the collection of members that belong to it.
    ''' Members with no set are skipped. For example, A and B in set S1 and C in no set give {S1:
    ''' [A, B]}.
    ''' </summary>
    Friend Function f_Sheet_Dims_DimensionSets_FromMembers(
                                                       oSetMembers As Object) As Dictionary(Of Object, Inventor.ObjectCollection)

        Dim oReturnValue As Dictionary(Of Object, ObjectCollection)

        Try
            oReturnValue = New Dictionary(Of Object, Inventor.ObjectCollection)
            Dim oMember As Object, oDimSet As Object
            Dim oDimSetMembers As ObjectCollection
            ' oSetMembers is enumerated late-bound, so it can be any enumerable collection. An
            ' error on any item returns Nothing and drops the partial map.
            For Each oMember In oSetMembers

                oDimSet = f_Sheet_Dims_DimensionSets_FromMember(oMember)

                If oDimSet IsNot Nothing Then
                    ' The first member of a set creates the set's collection with that member in
                    ' it; later members of the same set are appended to it.
                    oDimSetMembers = f_List_Dictionary_TryGetValue(oReturnValue, oDimSet)
                    If oDimSetMembers Is Nothing Then
                        f_List_Dictionary_Add(oReturnValue,
                                              oDimSet,
                                              f_OBJColl_Create_New_OBJColl_AndAddItem(oMember))
                    Else
                        S_OBJColl_add_OBJ(oDimSetMembers, oMember)
                    End If
                End If
            Next

        Catch
            Err.Clear()
            Return Nothing
        End Try

        Return oReturnValue

    End Function

    ''' <summary>
    ''' Only an OrdinateDimensionSet instance gives True; Nothing and any other type give False.
    ''' </summary>
    Friend Function f_Sheet_Dims_DimensionSet_IsOrdinateDimensionSet(
                                                                oDimSet As Object) _
                                                                            As Boolean
        Try
            If TypeOf oDimSet Is Inventor.OrdinateDimensionSet Then
                Return True
            Else
                Return False
            End If
        Catch
            Err.Clear()
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Only an OrdinateDimension instance gives True. SplitOrdinateAndLinearDimensions and the
    ''' orientation check use this test.
    ''' </summary>
    Friend Function f_Sheet_Dims_Dimension_IsOrdinateDimension(
                                                      oDim As Object) As Boolean


        Try
            If TypeOf oDim Is Inventor.OrdinateDimension Then
                Return True
            End If

        Catch
            Err.Clear()
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Reads the set's AlignMembers flag, and writes it first when a value is supplied. A supplied
    ''' value passes through CBool, so 0 or "False" turns alignment off. On any error the Nothing
    ''' return becomes False.
    ''' </summary>
    Friend Function f_Sheet_Dims_Dimension_OrdinateDimensionSet_AlignMembers(
                                                        ByRef oDimSet As Inventor.OrdinateDimensionSet,
                                                        Optional oAlignMembers As Object = Nothing) As Boolean

        Try
            If oAlignMembers IsNot Nothing Then
                oDimSet.AlignMembers = CBool(oAlignMembers)
            End If
            Return oDimSet.AlignMembers
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads OrdinateDimensionSet late-bound, so an object without that member raises an error and
    ''' gives Nothing.
    ''' </summary>
    Friend Function f_Sheet_Dims_Dimension_OrdinateDimensionSet(
                                                        oDim As Object) As Inventor.OrdinateDimensionSet

        Try
            Return CType(oDim.OrdinateDimensionSet, Inventor.OrdinateDimensionSet)

        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

#End Region

#Region "DimensionLine - Baselines/Chains"
    ''' <summary>
    ''' Only a LinearGeneralDimension instance gives True. Baseline and chain membership are read
    ''' from linear dimensions like this.
    ''' </summary>
    Friend Function f_Sheet_Dims_Dimension_IsLinearGeneralDimension(
                                                        oDim As Object) As Boolean

        Try
            If TypeOf oDim Is Inventor.LinearGeneralDimension Then
                Return True
            End If

        Catch
            Err.Clear()
        End Try
        Return False
    End Function

    ''' <summary>
    ''' This tests the type of the set object itself, not whether a dimension belongs to a baseline
    ''' set.
    ''' </summary>
    Friend Function f_Sheet_Dims_DimensionSet_IsBaselineSetMember(
                                                            oDimSet As Object) As Boolean
        Try
            If TypeOf oDimSet Is Inventor.BaselineDimensionSet Then
                Return True
            Else
                Return False
            End If
        Catch
            Err.Clear()
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Reads IsBaselineSetMember late-bound, so an object lacking that member gives False.
    ''' </summary>
    Friend Function f_Sheet_Dims_Dimension_IsBaselineSetMember(
                                                 oLinearGeneralDimension As Object) As Boolean

        Try
            Return oLinearGeneralDimension.IsBaselineSetMember

        Catch
            Err.Clear()
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns the baseline set that owns the dimension, or Nothing when the property cannot be
    ''' read.
    ''' </summary>
    Friend Function f_Sheet_Dims_Dimension_BaselineDimensionSet(
                                                 oLinearGeneralDimension As Object) As Inventor.BaselineDimensionSet

        Try
            Return CType(oLinearGeneralDimension.BaselineDimensionSet, Inventor.BaselineDimensionSet)

        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Tests the set object's type, like the baseline test above.
    ''' </summary>
    Friend Function f_Sheet_Dims_DimensionSet_IsChainSetMember(
                                                                oDimSet As Object) As Boolean
        Try
            If TypeOf oDimSet Is Inventor.ChainDimensionSet Then
                Return True
            Else
                Return False
            End If
        Catch
            Err.Clear()
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Reads IsChainSetMember late-bound. A missing member or any other error gives False.
    ''' </summary>
    Friend Function f_Sheet_Dims_Dimension_IsChainSetMember(
                                                 oLinearGeneralDimension As Object) As Boolean

        Try
            Return oLinearGeneralDimension.IsChainSetMember

        Catch
            Err.Clear()
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Returns the chain set that owns the dimension, or Nothing when the property cannot be read.
    ''' </summary>
    Friend Function f_Sheet_Dims_Dimension_ChainDimensionSet(
                                             oLinearGeneralDimension As Object) As Inventor.ChainDimensionSet

        Try
            Return CType(oLinearGeneralDimension.ChainDimensionSet, Inventor.ChainDimensionSet)

        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads IsInspectionDimension late-bound. Any object without that member gives False.
    ''' </summary>
    Friend Function f_Sheet_Dims_Dimension_IsInspectionDimension(
                                                 oLinearGeneralDimension As Object) As Boolean

        Try
            Return oLinearGeneralDimension.IsInspectionDimension

        Catch
            Err.Clear()
            Return False
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Maps a side to the dimension direction that measures along it. Left and Right give vertical
    ''' dimensions, Top and Bottom give horizontal ones.
    ''' </summary>
    Friend Function f_Sheet_Dims_DimensionTypeEnum_TypeEnumAccordingToSide(
                                                oISide As Enum_Side) _
                                                                  As Inventor.DimensionTypeEnum

        Select Case oISide
            Case Enum_Side.Left, Enum_Side.Right
                Return Inventor.DimensionTypeEnum.kVerticalDimensionType

            Case Enum_Side.Top, Enum_Side.Bottom
                Return Inventor.DimensionTypeEnum.kHorizontalDimensionType


            ' Any other side returns -1 cast to the enum, a sentinel that callers test for.
            Case Else
                Return CType(-1, Inventor.DimensionTypeEnum)

        End Select


    End Function
    ''' <summary>
    ''' Reads the late-bound Type property as a DimensionTypeEnum. If the read fails, the sentinel
    ''' -1 is returned.
    ''' </summary>
    Friend Function f_Sheet_Dims_DimensionType(
                                                oDim As Object) As Inventor.DimensionTypeEnum

        Try
            Return CType(oDim.Type, Inventor.DimensionTypeEnum)

        Catch
            Err.Clear()
            Return CType(-1, Inventor.DimensionTypeEnum)
        End Try
    End Function

    ''' <summary>
    ''' Reads the same Type property as the function above, but casts it to ObjectTypeEnum. Errors
    ''' give -1.
    ''' </summary>
    Friend Function f_Sheet_Dims_ObjectTypeEnum(
                                                oDim As Object) As Inventor.ObjectTypeEnum

        Try
            Return CType(oDim.Type, Inventor.ObjectTypeEnum)

        Catch
            Err.Clear()
            Return -1
        End Try
    End Function


    ''' <summary>
    ''' Deletes the whole ordinate set that owns the dimension, not just the one dimension. A
    ''' missing set or a failed delete is ignored.
    ''' </summary>
    Private Sub DeleteOrdinateDimensionSet(
                    ByRef oDim As Inventor.OrdinateDimension)

        Dim oOrdinateDimensionSet = GetOwnerDimensionSet(oDim)
        If oOrdinateDimensionSet Is Nothing = False Then
            Try
                oOrdinateDimensionSet.Delete()
            Catch
                Err.Clear()
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Returns Nothing in place of throwing when the owning set cannot be read.
    ''' </summary>
    Private Function GetOwnerDimensionSet(
                        oDim As Inventor.OrdinateDimension) As Inventor.OrdinateDimensionSet
        Try
            Return oDim.OrdinateDimensionSet

        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Cleans an ordinate set along one axis: oHZ True compares X values, False compares Y values.
    ''' Each member whose geometry centre does not match its first jog point is deleted. Any later
    ''' member whose ModelValue repeats one already kept is also deleted. The text of the remaining
    ''' members is then re-placed.
    ''' </summary>
    Friend Sub S_Draw_Dims_OrdinateSet_Delete_Similar_dimensions(
                        ByRef oOrdinateSet As Inventor.OrdinateDimensionSet,
                    oHZ As Boolean)

        Dim oDim As Inventor.OrdinateDimension

        ' Holds the ModelValue of each member kept so far, and is used to detect duplicates.
        Dim oList As New List(Of Double)

        For Each oDim In oOrdinateSet.Members

            Dim oPosition() As Double = Nothing

            Try

                ' When the intent geometry is not a DrawingCurve, or a point cannot be read, the
                ' empty Catch skips the centre test and the member goes on to the duplicate check.
                Dim oGeometry As Inventor.DrawingCurve =
                                CType(oDim.Intent.Geometry, Inventor.DrawingCurve)

                If oHZ = True Then

                    oPosition = {oGeometry.CenterPoint.X, oDim.JogPointOne.X}
                Else

                    oPosition = {oGeometry.CenterPoint.Y, oDim.JogPointOne.Y}

                End If

                ' The values are compared within the point tolerance of the geometry, so a centre
                ' and a jog that differ only by rounding count as equal.
                If f_Points_CreatePoint2D(oPosition(0), 0).IsEqualTo(
                        f_Points_CreatePoint2D(oPosition(1), 0)) = False Then

                    ' An off-centre member is deleted and skips the duplicate check, so its value
                    ' is never added to oList.
                    oDim.Delete()

                    Continue For
                End If

            Catch

            End Try

            ' Values are compared with the same point tolerance. With 10.0 already kept, a member
            ' of 10.0 is deleted and one of 12.5 is kept and recorded.
            If ListHasEqualValue(oList, oDim.ModelValue) = False Then
                oList.Add(oDim.ModelValue)
            Else
                oDim.Delete()

            End If


        Next

        ' Runs after all deletions, so only the surviving members get new text origins.
        ShiftOrdinateTextOrigins(oOrdinateSet, oHZ)

    End Sub

    ''' <summary>
    ''' Wraps each value as the X of a point at Y 0 so that Point2d.IsEqualTo supplies the
    ''' tolerance, in place of an exact Double comparison.
    ''' </summary>
    Private Function ListHasEqualValue(oList As List(Of Double), oValue As Double) As Boolean
        Dim oPoint As Inventor.Point2d = f_Points_CreatePoint2D(oValue, 0)
        Return oList.Exists(Function(v As Double) f_Points_CreatePoint2D(v, 0).IsEqualTo(oPoint))
    End Function
    ''' <summary>
    ''' Moves each member's text to a corner made from its two jog points. With oHZ True the text
    ''' takes JogPointOne's X and JogPointTwo's Y; otherwise it takes JogPointTwo's X and
    ''' JogPointOne's Y. A failure on one member skips only that member.
    ''' </summary>
    Private Sub ShiftOrdinateTextOrigins(ByRef oSet As Inventor.OrdinateDimensionSet,
                   oHZ As Boolean)

        Dim oTG As Inventor.TransientGeometry =
                        g_inventorApplication.TransientGeometry

        For Each oMember As Inventor.OrdinateDimension In oSet.Members


            Try
                Dim oPoint As Inventor.Point2d = Nothing

                If oHZ = True Then
                    oPoint = f_Points_CreatePoint2D(oMember.JogPointOne.X,
                                                    oMember.JogPointTwo.Y)
                Else
                    oPoint = f_Points_CreatePoint2D(oMember.JogPointTwo.X,
                                                    oMember.JogPointOne.Y)
                End If

                oMember.Text.Origin = oPoint
            Catch
                Err.Clear()
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Returns the view's bend curves that no dimension among oVisableEnts references yet, or
    ''' Nothing when there are no bend curves or all of them are already dimensioned. Vertical
    ''' dimensions set side one and horizontal dimensions set side two. For each side it writes the
    ''' chosen kind to the DimType argument and the owning sets to the OrdinateDims argument. Any
    ''' error returns Nothing.
    ''' </summary>
    Private Function CollectBendOrdinateMembers(
                oView As Inventor.DrawingView,
                oVisableEnts As Inventor.ObjectCollection,
                ByRef oSideOne_DimType As Inventor.ObjectTypeEnum,
                ByRef oSideTwo_DimType As Inventor.ObjectTypeEnum,
                ByRef oOutput_SideOne_OrdinateDims As Inventor.ObjectCollection,
                ByRef oOutput_SideTwo_OrdinateDims As Inventor.ObjectCollection) _
                                                        As ObjectCollection

        Try



            Dim oBendDrawCurves As Inventor.ObjectCollection =
                             f_Sheet_Views_BendDrawCurves(
                                f_OBJColl_Create_New_OBJColl_AndAddItem(oView))

            ' With no bend curves there is nothing to dimension. With no visible entities, every
            ' bend curve is still open, so all are returned and the ByRef outputs are left
            ' untouched.
            If f_OBJColl_IsNothingOrEmpty(oBendDrawCurves) Then
                Return Nothing
            ElseIf f_OBJColl_IsNothingOrEmpty(oVisableEnts) Then
                Return oBendDrawCurves
            End If

            ' Maps each key to a collection. The keys are later classified as dimensions, and the
            ' values are resolved to drawing curves below.
            Dim oDic_ExistingEntities_Dims As _
                                Dictionary(Of Object, Inventor.ObjectCollection) =
                                    f_Sheet_Dims_Entities(Of Object)(oVisableEnts)

            If f_List_CheckListIsNothingOrEmpty(oDic_ExistingEntities_Dims) Then
                Return oBendDrawCurves
            End If

            ' Collects the keys that reference at least one bend curve. A key touching several
            ' bend curves is added once per curve.
            Dim oEntsWithBendCurves As Inventor.ObjectCollection =
                        f_OBJColl_Create_New_OBJColl

            For Each oKVP As KeyValuePair(Of Object, Inventor.ObjectCollection) _
                                                        In oDic_ExistingEntities_Dims

                Dim oKey As Object =
                            f_List_Dictionary_KeyValuePair_Key(oKVP)

                Dim oValues As Inventor.ObjectCollection =
                            f_List_Dictionary_KeyValuePair_Value(oKVP)

                If f_OBJColl_IsNothingOrEmpty(oValues) Then
                    Continue For
                End If


                ' Resolves the key's values to the drawing curves they reference. A key with no
                ' values or no resolved curves is skipped.
                Dim oDic_DrawCurves As Dictionary(Of Inventor.DrawingCurve, Inventor.ObjectCollection) =
                                       f_Sheet_GeometryIntents_REFDrawCurves(Of Inventor.DrawingCurve)(oValues)

                If f_List_CheckListIsNothingOrEmpty(oDic_DrawCurves) Then
                    Continue For
                End If

                For Each oKVP_UnderNeath As KeyValuePair(Of Inventor.DrawingCurve, Inventor.ObjectCollection) In oDic_DrawCurves

                    Dim oDrawCurve As Inventor.DrawingCurve = f_List_Dictionary_KeyValuePair_Key(oKVP_UnderNeath)


                    If f_DrawCurve_IsBEndCurve(oDrawCurve) = True Then

                        S_OBJColl_add_OBJ(oEntsWithBendCurves, oKey)

                        ' A bend curve that is already referenced no longer needs a dimension, so
                        ' it is dropped from the result.
                        RemoveObjectFromCollection(oBendDrawCurves, oDrawCurve)
                    End If

                Next

            Next

            ' Every bend curve is already referenced, so there is nothing left to return.
            If f_OBJColl_IsNothingOrEmpty(oBendDrawCurves) Then
                Return Nothing
            End If

            'get entities
            Dim oEntities As List(Of Object) =
                            f_OBJColl_ConvertToList(Of Object)(oEntsWithBendCurves)

            ' When no dimension touches a bend curve, all keys are classified in their place. The
            ' sides then follow the dimensions already on the view.
            If f_List_CheckListIsNothingOrEmpty(oEntities) = True Then

                oEntities = f_List_Dictionary_GetKeys(oDic_ExistingEntities_Dims)

            End If

            If f_List_CheckListIsNothingOrEmpty(oEntities) Then
                Return oBendDrawCurves

            End If

            ' Sorts the entities by orientation. Ordinate dimensions have their orientation
            ' swapped by the check function, and entities of unknown orientation fall into neither
            ' list.
            Dim oVerticalEntities As List(Of Object) =
                    f_List_Where(Of Object)(oEntities,
                               Function(vertO As Object) As Boolean

                                   Return f_Sheet_Dims_DimensionLine_CurveOrientation_WOrdinateCheck(vertO) =
                                       Enum_CurveOrientation.Vertical
                               End Function
                                           )

            Dim oHorizEntities As List(Of Object) =
                f_List_Where(Of Object)(oEntities,
                               Function(horiz As Object) As Boolean

                                   Return f_Sheet_Dims_DimensionLine_CurveOrientation_WOrdinateCheck(horiz) =
                                       Enum_CurveOrientation.Horizontal
                               End Function
                                           )

            ' When neither list has entries, both sides are set to 117474560, the same value
            ' SelectDimensionGroup gives for plain linear members. This happens only if some key
            ' is a LinearGeneralDimension; otherwise the types are left unchanged.
            If f_List_CheckListIsNothingOrEmpty(oVerticalEntities) = True And
                f_List_CheckListIsNothingOrEmpty(oHorizEntities) = True Then

                Dim doDimSets_FromLinearDimension As Dictionary(Of Object, Inventor.ObjectCollection) =
                                                    oDic_ExistingEntities_Dims

                Dim oDictionary_DimTypes_Entities As Dictionary(Of Object, Inventor.ObjectCollection) =
                                    f_List_Dictionary_Where(doDimSets_FromLinearDimension,
                                                            Function(odkvp As KeyValuePair(Of Object, Inventor.ObjectCollection)) TypeOf odkvp.Key Is Inventor.LinearGeneralDimension)

                If f_List_CheckListIsNothingOrEmpty(oDictionary_DimTypes_Entities) Then
                    Return oBendDrawCurves
                End If

                oSideOne_DimType = CType(117474560, Inventor.ObjectTypeEnum)

                oSideTwo_DimType = CType(117474560, Inventor.ObjectTypeEnum)

                Return oBendDrawCurves
            End If

            Dim oVertical_OrdinateEntities As List(Of Object) = Nothing
            Dim oVertical_BaseEntities As List(Of Object) = Nothing
            Dim oVertical_ChainEntities As List(Of Object) = Nothing
            Dim oVertical_LinearEntities As List(Of Object) = Nothing

            ' Splits each orientation's entities into ordinate, baseline, chain and plain linear
            ' groups. The split may also remove items from oVerticalEntities and oHorizEntities.
            SplitOrdinateAndLinearDimensions(oVerticalEntities,
                     oVertical_OrdinateEntities,
                     oVertical_BaseEntities,
                     oVertical_ChainEntities,
                     oVertical_LinearEntities)


            Dim oHoriz_OrdinateEntities As List(Of Object) = Nothing
            Dim oHoriz_BaseEntities As List(Of Object) = Nothing
            Dim oHoriz_ChainEntities As List(Of Object) = Nothing
            Dim oHoriz_LinearEntities As List(Of Object) = Nothing

            SplitOrdinateAndLinearDimensions(oHorizEntities,
                     oHoriz_OrdinateEntities,
                     oHoriz_BaseEntities,
                     oHoriz_ChainEntities,
                     oHoriz_LinearEntities)


            ' Chooses one group per side, and SelectDimensionGroup writes that group's kind into
            ' the side's DimType argument.
            Dim oVertical_Entities As List(Of Object) =
                            SelectDimensionGroup(oSideOne_DimType,
                               oVertical_OrdinateEntities,
                               oVertical_BaseEntities,
                               oVertical_ChainEntities,
                               oVertical_LinearEntities)

            Dim oHoriz_Entities As List(Of Object) =
                            SelectDimensionGroup(oSideTwo_DimType,
                               oHoriz_OrdinateEntities,
                               oHoriz_BaseEntities,
                               oHoriz_ChainEntities,
                               oHoriz_LinearEntities)

            ' Owning sets are gathered only for ordinate, chain or baseline choices. Plain linear
            ' members and the -1 sentinel leave the side's output collection unassigned.
            If oSideOne_DimType <> CType(117474560, Inventor.ObjectTypeEnum) _
                And oSideOne_DimType <> CType(-1, Inventor.ObjectTypeEnum) Then

                Dim oDictionary_DimSets As Dictionary(Of Object, Inventor.ObjectCollection) =
                            f_Sheet_Dims_DimensionSets_FromMembers(oVertical_Entities)

                If f_List_CheckListIsNothingOrEmpty(oDictionary_DimSets) = False Then

                    Dim oDimSets_Keys As List(Of Object) =
                            f_List_Dictionary_GetKeys(oDictionary_DimSets)

                    ' The output holds the distinct owning sets, not the member dimensions.
                    oOutput_SideOne_OrdinateDims =
                            f_OBJColl_CopyValuesFromOBJEnumsToObJColl(oDimSets_Keys)

                End If

            End If

            If oSideTwo_DimType <> CType(117474560, Inventor.ObjectTypeEnum) _
                And oSideTwo_DimType <> CType(-1, Inventor.ObjectTypeEnum) Then

                Dim oDictionary_DimSets As Dictionary(Of Object, Inventor.ObjectCollection) =
                        f_Sheet_Dims_DimensionSets_FromMembers(oHoriz_Entities)

                If f_List_CheckListIsNothingOrEmpty(oDictionary_DimSets) = False Then

                    Dim oDimSets_Keys As List(Of Object) =
                        f_List_Dictionary_GetKeys(oDictionary_DimSets)

                    oOutput_SideTwo_OrdinateDims =
                            f_OBJColl_CopyValuesFromOBJEnumsToObJColl(oDimSets_Keys)
                End If
            End If

            ' When exactly one side has a negative type, that side takes the other side's kind so
            ' that both sides match. If both are negative, the curves are returned with the types
            ' unchanged.
            If oSideOne_DimType <> oSideTwo_DimType Then

                If oSideOne_DimType < 0 And
                    oSideTwo_DimType < 0 Then

                    Return oBendDrawCurves
                End If

                If oSideOne_DimType < 0 Then

                    oSideOne_DimType = oSideTwo_DimType

                ElseIf oSideTwo_DimType < 0 Then

                    oSideTwo_DimType = oSideOne_DimType
                End If

            End If


            Return oBendDrawCurves
        Catch
            Err.Clear()
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Picks the first non-empty group in the order ordinate, chain, baseline, plain linear, and
    ''' writes its kind to oPrimaryDimType. For example, two chain members and one baseline member
    ''' give 117493248 and the two chain members.
    ''' </summary>
    Private Function SelectDimensionGroup(
                        ByRef oPrimaryDimType As Inventor.ObjectTypeEnum,
                        oOrdinate_Entities As List(Of Object),
                        oBase_Entities As List(Of Object),
                        oChain_Entities As List(Of Object),
                        oLinear_Entities As List(Of Object)) As List(Of Object)

        Dim oOutputList As List(Of Object)
        If f_List_CheckListIsNothingOrEmpty(oOrdinate_Entities) = False Then
            oPrimaryDimType = CType(117484800, Inventor.ObjectTypeEnum)
            oOutputList = oOrdinate_Entities
        ElseIf f_List_CheckListIsNothingOrEmpty(oChain_Entities) = False Then
            oPrimaryDimType = CType(117493248, Inventor.ObjectTypeEnum)
            oOutputList = oChain_Entities
        ElseIf f_List_CheckListIsNothingOrEmpty(oBase_Entities) = False Then
            oPrimaryDimType = CType(117488896, Inventor.ObjectTypeEnum)
            oOutputList = oBase_Entities
        ElseIf f_List_CheckListIsNothingOrEmpty(oLinear_Entities) = False Then
            oPrimaryDimType = CType(117474560, Inventor.ObjectTypeEnum)
            oOutputList = oLinear_Entities
        Else
            ' When every group is empty, oPrimaryDimType keeps the value the caller passed in and
            ' Nothing is returned.
            oOutputList = Nothing
        End If

        Return oOutputList

    End Function
    ''' <summary>
    ''' Fills the four ByRef lists from oList. Ordinate dimensions are taken first, then linear
    ''' general dimensions. Baseline members and then chain members are moved out of the linear
    ''' list, so a dimension lands in at most one of those three.
    ''' </summary>
    Private Function SplitOrdinateAndLinearDimensions(
                        oList As List(Of Object),
                        ByRef oList_OrdinateDimensions As List(Of Object),
                        ByRef oList_BaseLineDimensions As List(Of Object),
                        ByRef oList_ChainDimensions As List(Of Object),
                        ByRef olist_LinearDimensions As List(Of Object)) _
                                                                        As Boolean

        Try


            oList_OrdinateDimensions =
                                f_List_Where(Of Object)(oList,
                                   Function(m As Object)

                                       Return f_Sheet_Dims_Dimension_IsOrdinateDimension(m)

                                   End Function)

            ' Ordinate members are removed from oList, which is the caller's own list, before the
            ' linear filter runs.
            If f_List_CheckListIsNothingOrEmpty(oList_OrdinateDimensions) = False Then

                Me.f_List_RemoveItems(oList, oList_OrdinateDimensions)
            End If

            olist_LinearDimensions =
                        f_List_Where(Of Object)(oList,
                                        Function(m As Object)

                                            Return f_Sheet_Dims_Dimension_IsLinearGeneralDimension(m)

                                        End Function)


            ' With no linear dimensions, the baseline and chain lists are left as they were passed
            ' in; the caller passes them in as Nothing.
            If f_List_CheckListIsNothingOrEmpty(olist_LinearDimensions) =
                                True Then

                Return True
            End If

            oList_BaseLineDimensions =
                        f_List_Where(Of Object)(olist_LinearDimensions,
                                        Function(m As Object)

                                            Return f_Sheet_Dims_Dimension_IsBaselineSetMember(m)

                                        End Function)

            If f_List_CheckListIsNothingOrEmpty(oList_BaseLineDimensions) = False Then

                Me.f_List_RemoveItems(olist_LinearDimensions, oList_BaseLineDimensions)
            End If

            ' Chain membership is tested only on linear members that are not in a baseline set.
            oList_ChainDimensions =
                                f_List_Where(Of Object)(olist_LinearDimensions,
                                       Function(m As Object)

                                           Return f_Sheet_Dims_Dimension_IsChainSetMember(m)

                                       End Function)

            If f_List_CheckListIsNothingOrEmpty(oList_ChainDimensions) = False Then

                Me.f_List_RemoveItems(olist_LinearDimensions, oList_ChainDimensions)
            End If

            Return True

        Catch
            Err.Clear()
            ' The Nothing return of this Boolean function becomes False; the ByRef lists keep
            ' whatever was assigned before the error.
            Return Nothing
        End Try


    End Function

    ''' <summary>
    ''' Returns a dimension's orientation, with horizontal and vertical swapped for ordinate
    ''' dimensions. An ordinate dimension whose type reads vertical is reported as horizontal and so
    ''' is sorted to side two. Unknown stays unknown, and errors give UnKnown.
    ''' </summary>
    Friend Function f_Sheet_Dims_DimensionLine_CurveOrientation_WOrdinateCheck(
                                                    oDimension As Object) _
                                                        As Enum_CurveOrientation
        Try

            Dim oOrientation As Enum_CurveOrientation = GetDimensionCurveOrientation(oDimension)

            If f_Sheet_Dims_Dimension_IsOrdinateDimension(oDimension) Then

                Select Case oOrientation

                    Case Enum_CurveOrientation.Vertical
                        Return Enum_CurveOrientation.Horizontal

                    Case Enum_CurveOrientation.Horizontal
                        Return Enum_CurveOrientation.Vertical

                End Select
            End If

            Return oOrientation

        Catch
            Err.Clear()
            Return Enum_CurveOrientation.UnKnown
        End Try

    End Function

    ''' <summary>
    ''' Horizontal and vertical dimension types map straight to an orientation. Any other type,
    ''' including the -1 returned on a failed read, falls back to the direction of the dimension
    ''' line.
    ''' </summary>
    Private Function GetDimensionCurveOrientation(oDim As Object) As Enum_CurveOrientation
        Try
            Select Case f_Sheet_Dims_DimensionType(oDim)

                Case DimensionTypeEnum.kHorizontalDimensionType
                    Return Enum_CurveOrientation.Horizontal

                Case DimensionTypeEnum.kVerticalDimensionType
                    Return Enum_CurveOrientation.Vertical

                Case Else
                    ' A line or direction that cannot be read makes the orientation come from
                    ' whatever the unit-vector helper returns for Nothing, or the Catch returns
                    ' UnKnown.
                    Dim oDimLine = f_Sheet_Dims_DimensionLine(oDim)
                    Dim oDirection As Inventor.UnitVector2d = f_Sheet_LineSegment2d_Direction(oDimLine)

                    Return f_UnitVector2d_CurveOrientation(oDirection)
            End Select
        Catch
            Err.Clear()
            Return Enum_CurveOrientation.UnKnown
        End Try
    End Function


    ''' <summary>
    ''' Reads Direction late-bound from any line-like object, and returns Nothing when the object
    ''' has no such member.
    ''' </summary>
    Friend Function f_Sheet_LineSegment2d_Direction(
                                                         oLineSegment2d As Object) As Inventor.UnitVector2d
        Try
            Return oLineSegment2d.Direction

        Catch
            Err.Clear()
            Return Nothing
        End Try

    End Function


End Class
