' Helpers for Inventor drawing dimensions: they collect the geometry intents behind dimensions,
' group intents by the curve they reference, find the drawing view a dimension belongs to, arrange
' dimension sets and general dimensions on a sheet, delete dimensions and compute placement points
' beside a view. Containers are handled either as Inventor ObjectCollection or as generic List
' through the f_OBJColl_ and f_List_ helpers, so the same add and exists calls serve both. Nearly
' every method catches its own errors and clears Err, so failures show up as Nothing, False or a
' partly filled result rather than as exceptions.
Imports System.Runtime.InteropServices
Imports Inventor

Partial Friend Class InventorHelpers


#Region "Dimensions"

    ''' <summary>
    ''' Maps each dimension in oDims to the collection of its entities, and skips dimensions whose
    ''' collection is Nothing or empty. If any step throws, the function ends without a Return and
    ''' yields Nothing, so the entries gathered so far are lost.
    ''' </summary>
    Friend Function f_Sheet_Dims_Entities(Of T)(oDims) As Dictionary(Of T, ObjectCollection)
        Try
            Dim lDic As New Dictionary(Of T, ObjectCollection)
            For Each oDDim As T In oDims
                Dim lColl = f_Sheet_Dim_Entities(oDDim)
                If GuiFactory.f_OBJColl_IsNothingOrEmpty(lColl) = True Then
                    Continue For
                End If
                f_List_Dictionary_Add(lDic, oDDim, lColl)
            Next
            Return lDic
        Catch
            Err.Clear()
        End Try
    End Function

    ''' <summary>
    ''' Linear and angular general dimensions return their intent collection. An ordinate
    ''' dimension's single intent, fetched with index 1, is wrapped in a one-item collection. Any
    ''' other type, or an error, yields Nothing.
    ''' </summary>
    Friend Function f_Sheet_Dim_Entities(oDDim As Object) As ObjectCollection
        Try
            f_OBJColl_Create_New_OBJColl()
            If TypeOf oDDim Is LinearGeneralDimension Or TypeOf oDDim Is AngularGeneralDimension Then
                Return f_Sheet_Dims_GeneralDimension_Intents(oDDim)
            ElseIf TypeOf oDDim Is OrdinateDimension Then
                Return f_OBJColl_Create_New_OBJColl_AndAddItem(f_Sheet_Dims_OrdinateDimension_Intent(oDDim, 1))
            End If
        Catch
            Err.Clear()
        End Try
    End Function

    ''' <summary>
    ''' Inverts the empty check. An exception leaves the Boolean at its default, False.
    ''' </summary>
    Friend Function f_Object_HasItems(oTObject As Object) As Boolean
        Try
            Return Not f_OBJColl_IsNothingOrEmpty(oTObject)
        Catch
            Err.Clear()
        End Try
    End Function

    ''' <summary>
    ''' Matches only a constructed List(Of T). Other generic types fail the definition test, and
    ''' Nothing throws on GetType, which the catch turns into False.
    ''' </summary>
    Friend Function f_Object_IsList(oTObject As Object) As Boolean
        Try
            If oTObject.GetType().IsGenericType AndAlso oTObject.GetType().GetGenericTypeDefinition() = GetType(List(Of )) Then
                Return True
            End If
        Catch
            Err.Clear()
        End Try
        Return False
    End Function

    Friend Function f_Object_IsObjectCollection(oTObject As Object) As Boolean
        Try
            If TypeOf oTObject Is ObjectCollection Then
                Return True
            End If
        Catch
            Err.Clear()
        End Try
        Return False
    End Function

    Friend Function f_Object_IsArray(oTObject As Object) As Boolean
        Try
            If TypeOf oTObject Is System.Array Then
                Return True
            End If
        Catch
            Err.Clear()
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Arrays are added as a whole, and single items are added one by one. oContainsCheck reaches
    ''' only the List path. The result is True whenever nothing throws, even when oContainer is
    ''' neither an ObjectCollection nor a List and nothing was added.
    ''' </summary>
    Friend Function f_Object_AddValuesToColl(ByRef oContainer As Object,
                                             oItems As Object, Optional oContainsCheck As Boolean = True) As Boolean
        Try
            If f_Object_IsObjectCollection(oContainer) Then
                If f_Object_IsArray(oItems) Then
                    S_OBJColl_Move_Items_to_source(oContainer, oItems)
                Else
                    S_OBJColl_add_OBJ(oContainer, oItems)
                End If
            ElseIf f_Object_IsList(oContainer) Then
                If f_Object_IsArray(oItems) Then
                    f_List_AddRange(oContainer, oItems)
                Else
                    f_List_Add(oContainer, oItems, oContainsCheck)
                End If
            End If
            Return True
        Catch
            Err.Clear()
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Any container that is neither an ObjectCollection nor a List gives False.
    ''' </summary>
    Friend Function f_Object_ItemExists(oContainer As Object, oItem As Object) As Boolean
        Try
            If f_Object_IsObjectCollection(oContainer) Then
                Return f_OBJColl_CheckItemExists(oContainer, oItem)
            ElseIf f_Object_IsList(oContainer) Then
                Return f_List_Contains(oContainer, oItem)
            End If
        Catch
            Err.Clear()
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Groups intents by the curve that f_Sheet_GeometryIntent_REFDrawCurve returns for them. An
    ''' intent whose key is Nothing is dropped. The first intent for a key creates a new collection,
    ''' and later ones are appended. For example, A and B on curve C1 and D on C2 give {C1: [A, B],
    ''' C2: [D]}.
    ''' </summary>
    Friend Function f_Sheet_GeometryIntents_REFDrawCurves(Of TKey)(oGeometryIntents As Object) As Dictionary(Of TKey, ObjectCollection)
        Try
            Dim lANew As New Dictionary(Of TKey, ObjectCollection)
            For Each oGeometryIntent As GeometryIntent In oGeometryIntents
                Dim lKey As TKey = f_Sheet_GeometryIntent_REFDrawCurve(oGeometryIntent)
                If lKey Is Nothing Then
                    Continue For
                End If
                Dim lColl As ObjectCollection = f_List_Dictionary_TryGetValue(lANew, lKey)
                If lColl IsNot Nothing Then
                    f_Object_AddValuesToColl(lColl, oGeometryIntent)
                Else
                    Dim lNewColl As ObjectCollection = f_OBJColl_Create_New_OBJColl_AndAddItem(oGeometryIntent)
                    f_List_Dictionary_Add(lANew, lKey, lNewColl)
                End If
            Next
            Return lANew
        Catch
            Err.Clear()
        End Try
    End Function

    ''' <summary>
    ''' Resolves the view through the geometry of the first intent (or of the only intent for
    ''' ordinates). When there is no geometry but the dimension has a Parent, it falls back to
    ''' hit-testing the sheet's views with IntentOne's sheet point.
    ''' </summary>
    Friend Function f_Draw_Dims_Check_Entity_Parent(oDDim As Object) As Object
        Try
            Dim lDrawntity As Object = Nothing
            If TypeOf oDDim Is LinearGeneralDimension Or TypeOf oDDim Is AngularGeneralDimension Then
                lDrawntity = oDDim.IntentOne.Geometry
            ElseIf TypeOf oDDim Is OrdinateDimension Then
                lDrawntity = oDDim.Intent.Geometry
            End If
            If lDrawntity IsNot Nothing Then
                Return f_DrawCurves_DrawCurve_RefView(lDrawntity)
            ElseIf oDDim.Parent IsNot Nothing Then
                Dim lPosition2d As Point2d = oDDim.IntentOne.PointOnSheet
                Dim lsheet As Sheet = f_Sheet_FromDimensions(oDDim)
                Dim lview = FindViewAtPoint(lsheet, lPosition2d)
                Return lview
            End If
        Catch
            Err.Clear()
        End Try
    End Function

    ''' <summary>
    ''' A view's position is treated as its centre, and the box spans half its size each way, with
    ''' inclusive edges. For example, centre (10, 8) and size 6×4 accept x from 7 to 13 and y from 6
    ''' to 10. The first matching view in DrawingViews order wins. An error returns Nothing without
    ''' clearing Err.
    ''' </summary>
    Private Function FindViewAtPoint(oSheet As Sheet, oPoint As Point2d) As Object
        Try
            For Each oView As DrawingView In oSheet.DrawingViews
                Dim position As Point2d = f_Sheet_View_Position(oView, Nothing)
                Dim size As SizeD = f_Sheet_View_Size(oView)
                Dim lHalfWidth As Double = size.Width * 0.5
                Dim lHalfHeight As Double = size.Height * 0.5
                If oPoint.X >= position.X - lHalfWidth AndAlso oPoint.X <= position.X + lHalfWidth AndAlso oPoint.Y >= position.Y - lHalfHeight AndAlso oPoint.Y <= position.Y + lHalfHeight Then
                    Return oView
                End If
            Next
        Catch
        End Try
        Return Nothing
    End Function

    Private Function IsDrawingViewType(oObject As Object) As Boolean
        Return TypeOf oObject Is DrawingView Or TypeOf oObject Is DetailDrawingView Or TypeOf oObject Is SectionDrawingView
    End Function

    ''' <summary>
    ''' Only linear and angular general dimensions get their extension lines unsuppressed, through a
    ''' late-bound call. Other types are left unchanged.
    ''' </summary>
    Private Sub RefreshLinearDimension(ByRef oDimension As DrawingDimension)
        Try
            If TypeOf oDimension Is LinearGeneralDimension Or TypeOf oDimension Is AngularGeneralDimension Then
                CObj(oDimension).UnsuppressExtensionLines()
            End If
        Catch
            Err.Clear()
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Performs the same arrangement pass twice. Each pass arranges baseline set text, then chain
    ''' sets, then all linear general dimensions together in one Arrange call. An error inside a
    ''' pass is cleared, and the next pass still runs.
    ''' </summary>
    Friend Sub S_Draw_Dims_ArrangeAllDims(ByRef oTSheet As Sheet)

        For i = 0 To 1
            Try
                With oTSheet.DrawingDimensions
                    For Each oDim As BaselineDimensionSet In .BaselineDimensionSets
                        f_Sheet_Dims_BaselineDimensionSets_ArrangeText(oDim)
                    Next
                    For Each oDim As ChainDimensionSet In .ChainDimensionSets
                        f_Sheet_Dims_ChainDimensionSet_Arrange(oDim, Nothing)
                    Next
                    Dim lLineCollection As ObjectCollection = f_OBJColl_Create_New_OBJColl()
                    For Each oDim As GeneralDimension In .GeneralDimensions
                        If TypeOf oDim Is LinearGeneralDimension Then
                            lLineCollection.Add(oDim)
                        End If
                    Next
                    ' If S_OBJColl_UpdateIfEmpty leaves the collection as Nothing, Exit For leaves
                    ' the outer pass loop, so no further pass runs.
                    S_OBJColl_UpdateIfEmpty(lLineCollection)
                    If lLineCollection Is Nothing Then Exit For
                    .Arrange(lLineCollection)
                End With
            Catch
                Err.Clear()
            End Try
        Next

    End Sub

    ''' <summary>
    ''' Returns False for empty input, a missing sheet or an error. It returns True once the sets
    ''' are arranged, even when no general dimension needed arranging.
    ''' </summary>
    Friend Function f_Sheet_Dims_ArrangeDims(oDimsObjColl As Object) As Boolean
        Try
            If f_OBJColl_IsNothingOrEmpty(oDimsObjColl) Then
                Return False
            End If
            Dim lCollection As ObjectCollection = f_OBJColl_Create_New_OBJColl()
            For Each odim In oDimsObjColl
                ' Replaces a member of a dimension set with the set itself, so that the set is
                ' arranged as one unit by its own routine below.
                Dim oAssociatedDim As Object = f_Sheet_Dims_DimensionSets_FromMember(odim)
                If oAssociatedDim IsNot Nothing Then
                    S_OBJColl_add_OBJ(lCollection, oAssociatedDim)
                Else
                    S_OBJColl_add_OBJ(lCollection, odim)
                End If
            Next
            If f_OBJColl_IsNothingOrEmpty(lCollection) = True Then
                Return False
            End If
            ' Linear and angular general dimensions are gathered here and arranged in a single
            ' call. Other types left in the collection are ignored.
            Dim lNewColl As ObjectCollection = f_OBJColl_Create_New_OBJColl()
            For Each oItem In lCollection
                If TypeOf oItem Is BaselineDimensionSet Then
                    f_Sheet_Dims_BaselineDimensionSets_ArrangeText(oItem)
                ElseIf TypeOf oItem Is ChainDimensionSet Then
                    f_Sheet_Dims_ChainDimensionSet_Arrange(oItem, Nothing)
                ElseIf TypeOf oItem Is OrdinateDimensionSet Then
                    f_Sheet_Dims_Dimension_OrdinateDimensionSet_AlignMembers(oItem, Nothing)
                ElseIf TypeOf oItem Is LinearGeneralDimension Or TypeOf oItem Is AngularGeneralDimension Then
                    S_OBJColl_add_OBJ(lNewColl, oItem)
                End If
            Next
            If f_OBJColl_IsNothingOrEmpty(lNewColl) = True Then
                Return True
            End If
            ' The sheet comes from the first general dimension only. All dimensions in lNewColl
            ' are arranged through that sheet's DrawingDimensions.
            Dim lsheet As Sheet = f_Sheet_FromDimensions(f_OBJColl_Item(lNewColl, 1))
            If lsheet Is Nothing Then
                Return False
            End If
            lsheet.DrawingDimensions.Arrange(lNewColl)

            Return True
        Catch
            Err.Clear()
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Accepts a Parent that is a Sheet directly. Otherwise it tries the Parent of the dimension
    ''' set that contains oDim. Any other case yields Nothing.
    ''' </summary>
    Friend Function f_Sheet_FromDimensions(oDim As Object) As Sheet
        Try
            Dim lsheet = oDim.Parent
            If lsheet Is Nothing Then
                Return Nothing
            ElseIf TypeOf lsheet Is Sheet Then
                Return lsheet
            Else
                Dim lAssocDimSets As Object = f_Sheet_Dims_DimensionSets_FromMember(oDim)
                If lAssocDimSets IsNot Nothing Then
                    If TypeOf lAssocDimSets.Parent Is Sheet Then
                        Return lAssocDimSets.Parent
                    End If
                End If
            End If
        Catch
            Err.Clear()
        End Try
    End Function

    Public Sub S_Draw_Dims_Overall_Dimension(ByRef oSheet As Sheet, oView As DrawingView, oHZ As Boolean, oVK As Boolean, Optional ByRef oHZDim As LinearGeneralDimension = Nothing, Optional ByRef oVKDim As LinearGeneralDimension = Nothing)
        M_Draw_Dims_Overall_Dimensions.Draw_Add_Overall_Dimensions(oSheet, oView, oHZ, oVK, oHZDim, oVKDim)
    End Sub

    ''' <summary>
    ''' Returns False only when the view has more curves than oMaxoCurves. For example, 600 curves
    ''' against a limit of 500 gives False. Equal counts and errors give True.
    ''' </summary>
    Friend Function f_Draw_DrawCurves_Count(oDrawView As DrawingView, oMaxoCurves As Integer) As Boolean
        Try
            If oDrawView.DrawingCurves().Count > oMaxoCurves Then
                Return False
            End If
        Catch
            Err.Clear()
        End Try
        Return True
    End Function

    ''' <summary>
    ''' When onlySick is True, suppressed dimensions are skipped and left in place. When oAll is
    ''' True, every other dimension is deleted, and ordinate ones go through
    ''' DeleteOrdinateDimensionSet. Otherwise only those whose Type equals oDimType are deleted.
    ''' Each dimension has its own Try block, so one failure does not stop the loop.
    ''' </summary>
    Friend Sub S_Draw_Dims_Delete_Dimensions(ByRef oSheet As Sheet, oAll As Boolean, Optional oDimType As ObjectTypeEnum = Nothing, Optional onlySick As Boolean = False)
        For Each lDim As Object In oSheet.DrawingDimensions
            Try
                If lDim.Suppressed And onlySick = True Then Continue For
                If oAll = True Then
                    If lDim.Type = ObjectTypeEnum.kOrdinateDimensionObject Then
                        Dim lOrd As OrdinateDimension = lDim
                        DeleteOrdinateDimensionSet(lOrd)
                        ' Copies back the reference that the ByRef helper may have changed.
                        lDim = lOrd
                    Else
                        Dim lsdim As DrawingDimension = lDim
                        f_Draw_Dims_delete_dimension(lsdim)
                        lDim = lsdim

                    End If
                    Continue For
                End If

                If lDim.Type = oDimType Then
                    Dim lsdim As DrawingDimension = lDim
                    f_Draw_Dims_delete_dimension(lsdim)
                    lDim = lsdim
                End If
            Catch
                Err.Clear()
            End Try
        Next
    End Sub

    ''' <summary>
    ''' On success, the caller's variable is set to Nothing through ByRef and the result is True. On
    ''' failure, the reference is kept and the result is False.
    ''' </summary>
    Friend Function f_Draw_Dims_delete_dimension(ByRef oDimension As DrawingDimension) As Boolean
        Try
            oDimension.Delete()
            oDimension = Nothing
            Return True
        Catch
            Err.Clear()
            Return False
        End Try
    End Function

#Region "Insertion Points"

    ''' <summary>
    ''' Moves the view's centre point out past the chosen edge by oOffset. Left and Top take the
    ''' view's Left and Top properties, while Bottom and Right use the centre plus or minus half the
    ''' size. For example, centre (20, 15), size 10×6 and offset 1 give Bottom (20, 11) and Right
    ''' (26, 15). An unlisted side returns Nothing.
    ''' </summary>
    Friend Function f_Draw_Dims_InsertionPoint2d_BesideView(oTDView As DrawingView, oSide As Enum_Side, Optional oOffset As Double = 1) As Point2d
        Dim lPoint2d As Point2d = Nothing
        Try
            Dim lDim As SizeD = GuiFactory.f_Sheet_View_Size(oTDView)
            Select Case oSide
                Case = Enum_Side.Left
                    lPoint2d = oTDView.Position
                    lPoint2d.X = oTDView.Left - oOffset
                Case = Enum_Side.Bottom
                    lPoint2d = oTDView.Position
                    lPoint2d.Y = lPoint2d.Y - lDim.Height / 2 - oOffset
                Case = Enum_Side.Top
                    lPoint2d = oTDView.Position
                    lPoint2d.Y = oTDView.Top + oOffset
                Case = Enum_Side.Right
                    lPoint2d = oTDView.Position
                    lPoint2d.X = lPoint2d.X + lDim.Width / 2 + oOffset
            End Select
        Catch
            Err.Clear()
        End Try
        Return lPoint2d
    End Function

#End Region

End Class
