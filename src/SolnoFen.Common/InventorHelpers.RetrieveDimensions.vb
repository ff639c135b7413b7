' Retrieves model dimensions into drawing views of part documents, then filters, deduplicates and
' arranges them. f_Retrieve_v2 takes the given views, or else the active document's selected views
' or the views on its active sheet. It orders them with OrderViewsByType and groups them by
' referenced part document. For each view it drops retrievable dimensions tied to reference
' parameters or to hole and thread features, then retrieves the rest onto the sheet. Retrieved
' dimensions of one document are grouped by rounded value, and those with the same parent,
' parallel lines and matching positions are reduced to one.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports Inventor

Partial Friend Class InventorHelpers


    ''' <summary>
    ''' Returns True once retrieval completes and False when no views are found or an exception
    ''' occurs. When none of the views reference a part, it returns the message helper's result,
    ''' which is False when oSilent is set. A non-empty oViews limits the work to those views.
    ''' </summary>
    Friend Function f_Retrieve_v2(Optional ByVal oViews As Inventor.ObjectCollection = Nothing, Optional ByVal oSilent As Boolean = False) As Boolean
        Dim oObjColl_ToRetrieve As Inventor.ObjectCollection
        Dim oSheetPartViews_And_THeirViews_dic As Dictionary(Of Inventor.Document, List(Of Inventor.DrawingView))
        ' Running total of duplicates deleted, summed from
        ' Process_Duplicate_Dimensions_With_Filter once per document.
        Dim Num_Of_Dims As Integer
        ' Collects every dimension retrieved across all documents; its emptiness decides whether
        ' any sheet gets arranged at the end.
        Dim oRetrieved_DimsColl As Inventor.ObjectCollection
        Dim oPar_Prop As Inventor.Parameter

        Try


            '.................................Enhanced Speed Start..................................
            'whole function

            If QuaneRia.GuiFactory.f_OBJColl_IsNothingOrEmpty(oViews) = False Then
                ' Caller-supplied views are filtered and reordered the same way as views found
                ' automatically.
                oObjColl_ToRetrieve = OrderViewsByType(oViews)
            Else
                ' Nothing makes GetViewsForDocument fall back to the active document.
                oObjColl_ToRetrieve = GetViewsForDocument(Nothing)
            End If


            If QuaneRia.GuiFactory.f_OBJColl_IsNothingOrEmpty(oObjColl_ToRetrieve) = True Then
                Return False
            End If


            '................................BEGIN........................
            oSheetPartViews_And_THeirViews_dic = QuaneRia.GuiFactory.f_Sheet_Views_Referencing_DocsAndtTheirViews(oObjColl_ToRetrieve)


            ' Entries whose key document fails the part check are dropped, so views of other
            ' document kinds are never processed below.
            oSheetPartViews_And_THeirViews_dic = QuaneRia.GuiFactory.f_List_Dictionary_Where(Of Inventor.Document, List(Of Inventor.DrawingView))(oSheetPartViews_And_THeirViews_dic,
                                                                                         Function(kv) QuaneRia.GuiFactory.f_Is_Doc_a_Part(kv.Key))
            If QuaneRia.GuiFactory.f_List_CheckListIsNothingOrEmpty(oSheetPartViews_And_THeirViews_dic) = True Then
                Return ShowMessageUnlessSilent("No Part Views Selected!", oSilent)
            End If

            oRetrieved_DimsColl = QuaneRia.GuiFactory.f_OBJColl_Create_New_OBJColl()

            Dim Sht_DimsColl As ObjectCollection
            Dim Is_Part_SM As Boolean
            Dim oThickParam As Parameter

            Num_Of_Dims = 0

            ' Sheets that received dimensions, keyed by sheet name, so each sheet is arranged once
            ' after all documents even when several of its views were processed.
            Dim ShtDimsCol_Dic As New Dictionary(Of String, Inventor.Sheet)


            For Each kvp As KeyValuePair(Of Inventor.Document, List(Of Inventor.DrawingView)) In oSheetPartViews_And_THeirViews_dic
                Dim oDoc As Inventor.Document = QuaneRia.GuiFactory.f_List_Dictionary_KeyValuePair_Key(kvp)

                If Not oDoc Is Nothing Then


                    Is_Part_SM = QuaneRia.GuiFactory.f_Is_Doc_a_Sheet_Metal(oDoc)

                    '...COLLECT THE SHEET PART VIEWS AND THEIR DIMS...


                    Dim oView_Collection As List(Of Inventor.DrawingView) = QuaneRia.GuiFactory.f_List_Dictionary_KeyValuePair_Value(kvp)
                    If QuaneRia.GuiFactory.f_List_CheckListIsNothingOrEmpty(oView_Collection) = False Then
                        ' Maps each view to the retrievable dimensions still to be retrieved;
                        ' views with none never get an entry.
                        Dim MyDic As New Dictionary(Of Inventor.DrawingView, ObjectCollection)
                        For Each oView As Inventor.DrawingView In oView_Collection
                            Sht_DimsColl = QuaneRia.GuiFactory.f_OBJColl_Create_New_OBJColl()
                            QuaneRia.GuiFactory.S_OBJColl_Move_Items_to_source(Sht_DimsColl, QuaneRia.GuiFactory.f_Sheet_GeneralDimensions_GetRetrievableDimensions(oView, Nothing))
                            If QuaneRia.GuiFactory.f_OBJColl_IsNothingOrEmpty(Sht_DimsColl) = False Then
                                MyDic(oView) = Sht_DimsColl
                            End If

                        Next


                        ' No view of this document had retrievable dimensions, so the document is
                        ' skipped before any thickness lookup.
                        If MyDic.Count = 0 Then
                            Continue For
                        End If

                        oThickParam = Nothing
                        If Is_Part_SM = True Then
                            ' The thickness parameter is fetched only when Is_Part_SM is set; it
                            ' exempts that one reference parameter from removal below.
                            oThickParam = QuaneRia.GuiFactory.f_SM_ThicknessParam(oDoc)
                        End If

                        'this collection of views will be used to remove empty Dimension collections from  MyDic
                        Dim oView_To_Remove_Coll As New List(Of Inventor.DrawingView)

                        For Each kvp1 As KeyValuePair(Of Inventor.DrawingView, ObjectCollection) In MyDic
                            Dim oDimColl As ObjectCollection
                            oDimColl = kvp1.Value

                            Dim tempColl As ObjectCollection

                            tempColl = QuaneRia.GuiFactory.f_OBJColl_Create_New_OBJColl()
                            For Each vObj As Object In oDimColl
                                oPar_Prop = AsParameter(vObj)
                                ' Items whose parameter is a ReferenceParameter are marked for
                                ' removal, except the one whose name matches the thickness
                                ' parameter, which stays to be retrieved.
                                If Not oPar_Prop Is Nothing AndAlso TypeOf oPar_Prop Is Inventor.ReferenceParameter Then
                                    If oThickParam Is Nothing OrElse oThickParam.Name <> oPar_Prop.Name Then
                                        QuaneRia.GuiFactory.S_OBJColl_add_OBJ(tempColl, vObj)
                                    End If
                                Else
                                    ' Items with no readable parameter are judged by their parent:
                                    ' those owned by a HoleFeature or ThreadFeature are removed
                                    ' here, and hole and thread notes are added separately at the
                                    ' end.
                                    Dim oDimParent As Object = QuaneRia.GuiFactory.f_Object_Parent(vObj)
                                    If Not oDimParent Is Nothing Then
                                        If TypeOf oDimParent Is Inventor.HoleFeature OrElse TypeOf oDimParent Is Inventor.ThreadFeature Then
                                            QuaneRia.GuiFactory.S_OBJColl_add_OBJ(tempColl, vObj)
                                        End If
                                    End If

                                End If
                            Next

                            If QuaneRia.GuiFactory.f_OBJColl_IsNothingOrEmpty(tempColl) = False Then
                                ' The marked items leave the view's collection in place, so
                                ' MyDic's value now holds only what will be retrieved.
                                QuaneRia.GuiFactory.S_OBJColl_Remove_Collection_From_AnotherCollection(oDimColl, tempColl)
                            End If

                            'If after the deletion of tempcoll from oDimColl, nothing is left, then remove the view from MyDic
                            If QuaneRia.GuiFactory.f_OBJColl_IsNothingOrEmpty(oDimColl) = True Then
                                oView_To_Remove_Coll.Add(kvp1.Key)
                            End If
                        Next

                        '................remove views with empty dim collections from MyDic
                        For Each v As Inventor.DrawingView In oView_To_Remove_Coll
                            ' Removal happens in a separate pass because changing MyDic while its
                            ' For Each loop runs would throw InvalidOperationException.
                            MyDic.Remove(v)
                        Next


                        If MyDic.Count = 0 Then
                            Continue For
                        End If
                        '.........................for MyDic

                        Dim oDimColl_ToAdd As New List(Of Inventor.DrawingDimension)
                        For Each kvp1 As KeyValuePair(Of Inventor.DrawingView, ObjectCollection) In MyDic
                            Dim oView As Inventor.DrawingView
                            Dim oDimColl As ObjectCollection
                            oView = kvp1.Key
                            oDimColl = kvp1.Value


                            ' A view whose parent sheet cannot be resolved is skipped without
                            ' retrieving its dimensions.
                            Dim oSheet As Inventor.Sheet = QuaneRia.GuiFactory.f_Sheet_View_Parent(oView)
                            If Not oSheet Is Nothing Then
                                'Retrieve view dims
                                Dim oSheet_Dim_Coll As Inventor.GeneralDimensionsEnumerator = QuaneRia.GuiFactory.f_Sheet_Dims_Retrieve(oSheet, oView, oDimColl)

                                If Not oSheet_Dim_Coll Is Nothing Then
                                    'for arranging dimensions
                                    If ShtDimsCol_Dic.ContainsKey(oSheet.Name) = False Then
                                        ' Only the first sheet seen under a given name is stored.
                                        ShtDimsCol_Dic(oSheet.Name) = oSheet
                                    End If

                                    For Each o As Inventor.DrawingDimension In oSheet_Dim_Coll
                                        If Not o Is Nothing Then
                                            oDimColl_ToAdd.Add(o)
                                            ' Each retrieved dimension goes both to this
                                            ' document's list, so duplicate removal never compares
                                            ' dimensions from different documents, and to the
                                            ' overall collection.
                                            QuaneRia.GuiFactory.S_OBJColl_add_OBJ(oRetrieved_DimsColl, o)
                                        End If
                                    Next
                                End If

                            End If
                        Next

                        '...................................


                        If oDimColl_ToAdd.Count <> 0 Then
                            'finally remove duplicate dimensions among the retrieved ones
                            Num_Of_Dims += Process_Duplicate_Dimensions_With_Filter(oDimColl_ToAdd)
                        End If

                    End If

                End If

            Next

            '...arrange dimensions...
            If QuaneRia.GuiFactory.f_OBJColl_IsNothingOrEmpty(oRetrieved_DimsColl) = False Then
                ' Arranging runs only when at least one dimension was retrieved, and once per
                ' recorded sheet.
                For Each oSheetToPropagate As Inventor.Sheet In ShtDimsCol_Dic.Values
                    QuaneRia.GuiFactory.Draw_Center_ArrangeAllDims(oSheetToPropagate)
                Next
            End If

            ' Runs over the full ordered view collection, whether or not any dimension was
            ' retrieved.
            QuaneRia.GuiFactory.f_HolesAndThreadNotes_AddHolesAndThreadNotes_OnlyParts(oObjColl_ToRetrieve, False)
            Return True

        Catch ex As Exception
            Try
                ' Reports the failure with a fixed label plus the exception text; the inner Try
                ' discards any failure of the message itself, so the function still returns False.
                QuaneRia.GuiFactory.f_BalloonTips_Simplified("TBaddInModule.M2_BMForms.S_Retrieve_Part_Dims_Selected_Views()" & vbNewLine &
                              ex.Message)
            Catch ex2 As Exception

            End Try
            Return False

        End Try

    End Function

    Private Function GetViewsForDocument(ByVal oDoc As Inventor.Document) As Inventor.ObjectCollection

        'uses the selected views of the document, or else all the views of its active sheet

        Try

            ' With no document given, the active document is used; if there is none, the result is
            ' Nothing.
            If oDoc Is Nothing Then
                oDoc = QuaneRia.GuiFactory.f_Document_ActiveDocument()
            End If
            If oDoc Is Nothing Then
                Return Nothing
            End If

            Dim oViewsColl As Inventor.ObjectCollection = GetSelectedDrawingViews(oDoc)
            ' Selected views take priority; the whole active sheet is used only when nothing
            ' usable is selected.
            If QuaneRia.GuiFactory.f_OBJColl_IsNothingOrEmpty(oViewsColl) Then
                Dim oSheet As Inventor.Sheet = QuaneRia.GuiFactory.f_Sheet_GetActiveSheet(oDoc)
                If oSheet Is Nothing Then
                    Return Nothing
                End If
                oViewsColl = QuaneRia.GuiFactory.f_Sheet_View_AllViews(oSheet, True, True, False, True)
            End If

            ' Both sources pass through the same ordering and filtering, so the result can be
            ' Nothing if every view is filtered out.
            Return OrderViewsByType(oViewsColl)

        Catch ex As Exception
            Err.Clear()
        End Try
        Return Nothing


    End Function

    ''' <summary>
    ''' Returns Nothing when no select set can be obtained; otherwise it returns the selected
    ''' objects whose Type is in the drawing-view type list.
    ''' </summary>
    Private Function GetSelectedDrawingViews(ByVal oDoc As Inventor.Document) As Inventor.ObjectCollection


        Dim retColl As Inventor.ObjectCollection = QuaneRia.GuiFactory.f_OBJColl_Create_New_OBJColl()

        Try
            Dim oSelSet As Inventor.SelectSet
            oSelSet = QuaneRia.GuiFactory.f_Document_SelectSet(oDoc)
            If oSelSet Is Nothing Then
                Return Nothing
            End If

            ' The allowed types come from the helper's drawing-view enumeration, turned into a
            ' list for the Contains test.
            Dim oTypeColl As List(Of Inventor.ObjectTypeEnum) = QuaneRia.GuiFactory.f_ObjTypeEnum_GetListOfObjTypeEnum(QuaneRia.GuiFactory.f_ObjTypeEnum_DrawingViews_DrawViewsTypeEnums())

            Dim obj As Object
            For Each obj In oSelSet
                ' A per-object Try keeps one unreadable selection item, whose late-bound Type read
                ' fails, from ending the whole loop.
                Try
                    If obj Is Nothing Then Continue For
                    If oTypeColl.Contains(obj.Type) Then QuaneRia.GuiFactory.S_OBJColl_add_OBJ(retColl, obj)
                Catch ex As Exception
                    Err.Clear()
                End Try
            Next
        Catch ex As Exception
            Err.Clear()
        End Try

        QuaneRia.GuiFactory.S_OBJColl_UpdateIfEmpty(retColl)
        Return retColl

    End Function

    ''' <summary>
    ''' Returns Nothing for a null or empty input. Otherwise it returns views that pass both
    ''' filters, in three buckets: those matching the first Type value, then those matching the
    ''' second, then all others, each keeping input order.
    ''' </summary>
    Private Function OrderViewsByType(ByVal oDimObjects As Inventor.ObjectCollection) As Inventor.ObjectCollection

        If QuaneRia.GuiFactory.f_OBJColl_IsNothingOrEmpty(oDimObjects) = True Then Return Nothing

        Dim Sheet_partView_list As New List(Of Inventor.DrawingView)
        Dim Sheet_Flat_partView_list As New List(Of Inventor.DrawingView)
        Dim Sheet_view_list As New List(Of Inventor.DrawingView)

        For Each kvp As Inventor.DrawingView In oDimObjects
            ' Views failing the ISO or flat-pattern checks are left out entirely, so they never
            ' receive retrieved dimensions.
            If QuaneRia.GuiFactory.f_Sheet_View_IsISO(kvp) Then Continue For
            If QuaneRia.GuiFactory.f_Sheet_View_IsFlatPatternView(kvp) = True Then Continue For
            Select Case kvp.Type
                Case CType(117463296, Inventor.ObjectTypeEnum)
                    Sheet_partView_list.Add(kvp)
                Case CType(117474304, Inventor.ObjectTypeEnum)
                    Sheet_Flat_partView_list.Add(kvp)
                Case Else
                    Sheet_view_list.Add(kvp)

            End Select

        Next

        ' Bucket order sets processing order, which fixes the order of documents and views in the
        ' dictionary built from this collection.
        Dim oObjColl As Inventor.ObjectCollection = QuaneRia.GuiFactory.f_OBJColl_Create_New_OBJColl()

        For Each oSheetpv As Inventor.DrawingView In Sheet_partView_list
            QuaneRia.GuiFactory.S_OBJColl_add_OBJ(oObjColl, oSheetpv)
        Next

        For Each oSheetpv As Inventor.DrawingView In Sheet_Flat_partView_list
            QuaneRia.GuiFactory.S_OBJColl_add_OBJ(oObjColl, oSheetpv)
        Next

        For Each oSheetv As Inventor.DrawingView In Sheet_view_list
            QuaneRia.GuiFactory.S_OBJColl_add_OBJ(oObjColl, oSheetv)
        Next

        QuaneRia.GuiFactory.S_OBJColl_UpdateIfEmpty(oObjColl)

        Return oObjColl


    End Function

    ''' <summary>
    ''' Reads Parameter late-bound; an object without that member, or with a value that is not a
    ''' Parameter, yields Nothing, which sends the caller to its parent-feature test.
    ''' </summary>
    Private Function AsParameter(ByVal oDimobj As Object) As Inventor.Parameter
        Dim oParameter As Inventor.Parameter
        Try
            oParameter = CType(oDimobj.Parameter, Inventor.Parameter)
        Catch ex As Exception
            Err.Clear()
            Return Nothing
        End Try
        Return oParameter

    End Function

    ''' <returns>Number deleted</returns>
    Private Function Process_Duplicate_Dimensions_With_Filter(oDimensions As List(Of DrawingDimension)) As Integer
        Dim DelCount As Integer = 0
        ' Fewer than two dimensions cannot contain a duplicate, so nothing is deleted.
        If oDimensions Is Nothing OrElse oDimensions.Count < 2 Then Return 0

        ' Only dimensions with equal rounded values are ever compared, which keeps the pairwise
        ' test inside small groups.
        Dim dimDict = GroupDimensionsByValue(oDimensions)
        If dimDict Is Nothing OrElse dimDict.Count = 0 Then Return 0

        For Each dimList In dimDict.Values
            If dimList.Count < 2 Then Continue For


            'Used to avoid dummy loop
            Dim IgnoreList As New HashSet(Of DrawingDimension)

            For i = 0 To dimList.Count - 1
                Dim curr As DrawingDimension = dimList(i)

                ' IgnoreList holds dimensions already kept or deleted in this value group, so none
                ' is grouped twice or deleted after being kept.
                If IgnoreList.Contains(curr) Then Continue For
                Dim valGroup As New List(Of DrawingDimension) From {curr}
                For j = i + 1 To dimList.Count - 1
                    Dim dim2 = dimList(j)
                    If IgnoreList.Contains(dim2) Then Continue For
                    ' Every candidate is compared with curr only, not with each other; a match
                    ' needs the same Parent object, parallel dimension lines and positions that
                    ' agree within 0.001 along curr's line.
                    If curr.Parent Is dim2.Parent AndAlso AreParallel(curr, dim2) AndAlso AreAlignedWithinTolerance(curr, dim2, 0.001) Then
                        valGroup.Add(dim2)
                    End If
                Next

                ' A dimension with no match stays untouched and is not added to IgnoreList, so
                ' later dimensions can still match it as dim2.
                If valGroup.Count < 2 Then Continue For

                'prefer keeping a dimension whose parameter is not a reference parameter
                Dim dimToKeep As DrawingDimension = valGroup.FirstOrDefault(Function(x) Not IsReferenceDimension(x))
                If dimToKeep Is Nothing Then dimToKeep = valGroup(0) 'if none was found then keep first in list

                ' The kept dimension is excluded so a later curr in this group cannot pick it up
                ' and delete it.
                IgnoreList.Add(dimToKeep)


                For Each dim3 In valGroup
                    If Not dim3 Is dimToKeep Then
                        Try
                            ' A failed Delete is ignored and not counted, but the dimension is
                            ' still marked so it is not retried.
                            dim3.Delete()
                            DelCount += 1
                        Catch ex As Exception

                        End Try
                        IgnoreList.Add(dim3)

                    End If
                Next


            Next

        Next
        Return DelCount
    End Function

    ''' <summary>
    ''' Dimensions whose value cannot be read are left out of every group, so they are never deleted
    ''' as duplicates.
    ''' </summary>
    Private Function GroupDimensionsByValue(oDimensions As List(Of DrawingDimension)) As Dictionary(Of Double, List(Of DrawingDimension))
        Dim dict As New Dictionary(Of Double, List(Of DrawingDimension))

        Dim RoundedVal As Double
        Dim Val As Double
        For Each dim1 In oDimensions
            If TryGetDimensionValue(dim1, Val) = True Then
                ' Snaps values to a 0.0001 grid so near-equal readings share a key: 2.54003 /
                ' 0.0001 = 25400.3, rounds to 25400, times 0.0001 gives 2.54. Math.Round rounds
                ' halves to even.
                RoundedVal = Math.Round(Val / 0.0001) * 0.0001
                If Not dict.ContainsKey(RoundedVal) Then
                    dict(RoundedVal) = New List(Of DrawingDimension)
                End If
                dict(RoundedVal).Add(dim1)
            End If
        Next
        Return dict
    End Function

    ''' <summary>
    ''' Returns False and leaves RetVal unchanged when no parameter or no numeric value can be read.
    ''' </summary>
    Private Function TryGetDimensionValue(ByVal oDim As DrawingDimension, ByRef RetVal As Double) As Boolean
        Try
            Dim oPar As Parameter = Nothing
            Try
                ' RefParam.Parameter is tried first; the plain Parameter member is the fallback,
                ' so a dimension exposing both is valued by the former.
                oPar = CObj(oDim).RefParam.Parameter
            Catch
            End Try

            If oPar Is Nothing Then
                Try
                    oPar = CObj(oDim).Parameter
                Catch
                End Try
            End If

            If oPar Is Nothing Then Return False

            Dim oVal As Object = oPar.Value
            If oVal Is Nothing Then Return False

            Try
                ' CDbl throws on a value that cannot be converted to Double, and that is reported
                ' as False.
                RetVal = CDbl(oVal)
                Return True
            Catch
                Return False
            End Try
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Both dimension lines must be LineSegment2d; other shapes, or lines shorter than 0.000001,
    ''' are never considered parallel.
    ''' </summary>
    Private Function AreParallel(dim1 As DrawingDimension, dim2 As DrawingDimension) As Boolean
        Try
            Dim line1 As LineSegment2d = Nothing
            Dim line2 As LineSegment2d = Nothing
            Try
                line1 = CType(dim1.DimensionLine, LineSegment2d)
            Catch
            End Try
            Try
                line2 = CType(dim2.DimensionLine, LineSegment2d)
            Catch
            End Try
            If line1 Is Nothing OrElse line2 Is Nothing Then Return False
            Dim dx1 As Double = line1.EndPoint.X - line1.StartPoint.X
            Dim dy1 As Double = line1.EndPoint.Y - line1.StartPoint.Y
            Dim dx2 As Double = line2.EndPoint.X - line2.StartPoint.X
            Dim dy2 As Double = line2.EndPoint.Y - line2.StartPoint.Y
            Dim length1 As Double = Math.Sqrt(dx1 * dx1 + dy1 * dy1)
            Dim length2 As Double = Math.Sqrt(dx2 * dx2 + dy2 * dy2)
            If length1 < 0.000001 OrElse length2 < 0.000001 Then Return False
            ' The cross product divided by both lengths is the sine of the angle between the
            ' lines, so opposite directions also count. For example, (0,0)-(2,0) and (1,1)-(4,1)
            ' give 2*0 - 0*3 = 0, which is parallel.
            Dim crossProduct As Double = (dx1 * dy2 - dy1 * dx2) / (length1 * length2)
            Return Math.Abs(crossProduct) < 0.000001
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Only dim1's line is needed: its direction defines the axis onto which all four points are
    ''' projected.
    ''' </summary>
    Private Function AreAlignedWithinTolerance(dim1 As DrawingDimension, dim2 As DrawingDimension, tolerance As Double) As Boolean
        Try
            Dim line1 As LineSegment2d = Nothing
            Try
                line1 = CType(dim1.DimensionLine, LineSegment2d)
            Catch
            End Try
            If line1 Is Nothing Then Return False

            ' Text.Origin and Origin are read late-bound; a dimension lacking either member makes
            ' the outer Catch return False.
            Dim p1 As Point2d = CObj(dim1).Text.Origin
            Dim p2 As Point2d = CObj(dim1).Origin
            Dim p3 As Point2d = CObj(dim2).Text.Origin
            Dim p4 As Point2d = CObj(dim2).Origin

            Dim vx As Double = line1.EndPoint.X - line1.StartPoint.X
            Dim vy As Double = line1.EndPoint.Y - line1.StartPoint.Y
            Dim len As Double = Math.Sqrt(vx * vx + vy * vy)
            If len < 0.000001 Then Return False

            Dim ux As Double = vx / len
            Dim uy As Double = vy / len

            ' Each projection is a point's coordinate along dim1's unit direction, so offsets
            ' across the line do not matter.
            Dim proj1 As Double = (p1.X * ux) + (p1.Y * uy)
            Dim proj2 As Double = (p2.X * ux) + (p2.Y * uy)
            Dim proj3 As Double = (p3.X * ux) + (p3.Y * uy)
            Dim proj4 As Double = (p4.X * ux) + (p4.Y * uy)

            ' Either the text and origin points match pairwise, or they match crosswise. For
            ' example, along the X axis dim1 at text 5 and origin 2, and dim2 at text 2.0005 and
            ' origin 5, satisfy condition2 with a tolerance of 0.001.
            Dim condition1 As Boolean = (Math.Abs(proj1 - proj3) <= tolerance) AndAlso (Math.Abs(proj2 - proj4) <= tolerance)
            Dim condition2 As Boolean = (Math.Abs(proj1 - proj4) <= tolerance) AndAlso (Math.Abs(proj2 - proj3) <= tolerance)

            Return (condition1 OrElse condition2)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Uses the same lookup order as TryGetDimensionValue, RefParam.Parameter then Parameter, and
    ''' returns False when neither yields a parameter or when anything throws.
    ''' </summary>
    Private Function IsReferenceDimension(ByVal oDim As DrawingDimension) As Boolean
        Dim isReference As Boolean
        Try
            Dim opar As Parameter = Nothing
            Try
                opar = CObj(oDim).RefParam.Parameter
            Catch
            End Try
            If opar Is Nothing Then
                Try
                    opar = CObj(oDim).Parameter
                Catch
                End Try
            End If

            ' True only when a parameter was found and it is a ReferenceParameter;
            ' Process_Duplicate_Dimensions_With_Filter keeps the first dimension for which this is
            ' False.
            isReference = Not opar Is Nothing AndAlso TypeOf opar Is Inventor.ReferenceParameter


        Catch
            Return False

        End Try
        Return isReference
    End Function

    Private Function ShowMessageUnlessSilent(ByVal Message As String, ByVal oSilent As Boolean) As Boolean
        ' When oSilent is True no message is shown and the function returns the Boolean default,
        ' False.
        If oSilent = False Then
            Return QuaneRia.GuiFactory.f_BalloonTips_Simplified(Message)
        End If
    End Function

End Class
