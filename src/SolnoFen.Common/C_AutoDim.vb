' Builds dimension sets for one drawing view. The entry point gathers the view's drawing curves,
' or takes curves the caller selected, and turns them into geometry intents at end, center and
' extreme points. For each requested side it sorts the intents, keeps one representative per
' coordinate, and hands them to the sheet's ordinate, baseline or chain dimension set helpers at a
' point beside the view. Private fields carry state between these steps. The full view curve list
' is loaded first and is searched later when deciding whether a point needs a dimension, so the
' entry point must run before the intent helpers.
Imports System.Globalization.CultureInfo
Imports Inventor


''' <summary>
'''  AutoDim of Views
''' </summary>
Friend Class C_AutoDim
    '##################################################################
#Region "AutoDim Baselines"

    ''' <summary>
    ''' Creates baseline dimensions to selected line/curve gemetries
    ''' </summary>
    ''' <param name="oTDrawView">Threaded Sheet view object to given dimensions from</param>
    ''' <param name="oDimArt">        0 = Ordinate, 1 = Base-Line dimension, 2= Chain -Dimension</param>
    ''' <param name="oSide">        {1,2}  = Dimsets from bottom to top,
    '''                                         {4,2}='Dimsets from top to bottom 
    '''                                         {1,3}  = dimsets from left to right;
    '''                                         {4,3} = dimsets from right to left
    '''                                 </param>
    ''' <param name="oSelectedDrawingCurves">Optional Drawing Curves to create the dimension lines</param>
    Friend Function f_Draw_Dims_DimensionSets(ByRef oTDrawView As DrawingView,
                                              Optional oDimArt As Integer = 0,
                                     Optional ByVal oSide() As Integer = Nothing,
                                     Optional ByVal oSelectedDrawingCurves As List(Of DrawingCurve) = Nothing,
                                     Optional oSkipHidden As Boolean = True,
                                     Optional oContinusRunning As Boolean = True,
                                        Optional oAddHolesInfo As Boolean = True) As ObjectCollection

        ' The default pair {1, 2} gives side mode 1 in f_DimSets_SideMode, so a caller that passes
        ' nothing gets sets for sides 1 and 2, both sorted ascending.
        If oSide Is Nothing Then oSide = {1, 2}

        '' Checks Obj
        Dim oTShitSheet As Sheet = GuiFactory.f_Sheet_View_Parent(oTDrawView)
        ' A view without a resolvable parent sheet cannot hold dimensions, so the whole call
        ' returns Nothing rather than an empty collection.
        If oTShitSheet Is Nothing Then Return Nothing

        '' Declare
        Dim oDCurves_List, oFiltered_DCurves_List, oFiltered_Holes_DCurves_List As List(Of DrawingCurve)
        Dim oGeoIntentList As List(Of GeometryIntent)
        Dim oCreatedDimensionSet_OBJColl As ObjectCollection
        Dim oDimSets_OBJColl As ObjectCollection
        ' These are set explicitly because they are passed ByRef and are filled only in the
        ' no-selection branch. In the selection branch the circle list, end-point list and hole
        ' list all stay Nothing.
        oDCurves_List = Nothing
        oFiltered_DCurves_List = Nothing
        oFiltered_Holes_DCurves_List = Nothing
        oGeoIntentList = Nothing


        '' Get all view curves
        If GuiFactory.f_List_CheckListIsNothingOrEmpty(oSelectedDrawingCurves) = True Then
            ' With no selection, the view is scanned and split into three lists: circles, curves
            ' with both end points, and hole-typed curves taken from that second list. The call
            ' ends here only when all three come out empty.
            If Not f_TDView_DrawingCurves(oTDrawView, oFiltered_DCurves_List, oDCurves_List, oFiltered_Holes_DCurves_List, oSkipHidden) Then Return Nothing
            oGeoIntentList = f_DimSets_CreateGeoIntent_internal(oTShitSheet, oFiltered_DCurves_List, oDCurves_List, oFiltered_Holes_DCurves_List)
        Else
            ' The full view curve list is loaded even when a selection is given.
            ' f_GeoIntent_IsDimensionPoint and f_DimSets_ArcNeighbour_IsParallel search it for
            ' curves that meet at a point, and without this load the field would be Nothing or
            ' still hold the curves of an earlier view.
            m_ListOf_ViewCurves = f_Sheet_VIEW_DrawCurves(oTDrawView)
            ' Only the selected curves are converted. Passing them as the middle list puts them
            ' through the same point-intent rules as the end-point curves.
            oGeoIntentList = f_DimSets_CreateGeoIntent_internal(oTShitSheet, Nothing, oSelectedDrawingCurves, Nothing)
        End If

        ' Nothing here means no curve produced any intent that has a sheet point.
        If oGeoIntentList Is Nothing Then Return Nothing


        '' Create the groups of connected curves
        '------------------------
        m_ListOf_ViewCurves_Sorted = f_Sheet_VIEW_DrawCurves_Sorted_Connected_Cancel(oDCurves_List)


        '' Create Dims
        '------------------------
        oCreatedDimensionSet_OBJColl = GuiFactory.f_OBJColl_Create_New_OBJColl
        ' Each side code in oSide yields at most one dimension set. They are moved into a fresh
        ' collection so the caller always gets one collection, whatever f_DimSets_DimensionSets
        ' returned.
        oDimSets_OBJColl = f_DimSets_DimensionSets(oTShitSheet, oTDrawView, oGeoIntentList, oDimArt, oSide, oContinusRunning)
        If Not oDimSets_OBJColl Is Nothing Then GuiFactory.S_OBJColl_Move_Items_to_source(oCreatedDimensionSet_OBJColl, oDimSets_OBJColl)


        ' retrun
        GuiFactory.S_OBJColl_UpdateIfEmpty(oCreatedDimensionSet_OBJColl)
        Return oCreatedDimensionSet_OBJColl
    End Function

    ''' <summary>
    ''' Fills the shared view curve field and derives three ByRef lists from it. Circles are picked
    ''' by projected type without needing end points. The second list requires start and end points
    ''' but accepts any type. Holes are the members of that second list whose edge type is 82689, so
    ''' a curve lacking end points can never be in the hole list. The function returns False only
    ''' when all three lists are empty.
    ''' </summary>
    Private Function f_TDView_DrawingCurves(oTDrawView As DrawingView,
                                               ByRef oFiltered_DCurves_List As List(Of DrawingCurve),
                                               ByRef oDCurves_List As List(Of DrawingCurve),
                                               ByRef oFiltered_Holes_DCurves_List As List(Of DrawingCurve),
                                               ByVal oSkipHidden As Boolean) As Boolean

        '' load all drawing Curves
        m_ListOf_ViewCurves = f_Sheet_VIEW_DrawCurves(oTDrawView)

        '' get filtered DCurv List
        oFiltered_DCurves_List = f_Sheet_VIEW_DrawingCurves_Filtered(oTDrawView,
                                                        New Curve2dTypeEnum() {Curve2dTypeEnum.kCircleCurve2d},
                                                        oContainsStartAndEndPoint:=False,
                                                        oIgnoreSketchCurves:=True,
                                                        oIgnoreHidden:=oSkipHidden)

        '' get DCurv List with start and end points
        oDCurves_List = f_Sheet_VIEW_DrawingCurves_Filtered(oTDrawView,
                                                        Nothing,
                                                        oContainsStartAndEndPoint:=True,
                                                        oIgnoreSketchCurves:=True,
                                                        oIgnoreHidden:=oSkipHidden)

        '' get hole DCurv List
        oFiltered_Holes_DCurves_List = oDCurves_List.Where(Function(oDCurve) oDCurve.EdgeType = CType(82689, DrawingEdgeTypeEnum)).ToList


        '' Check Output
        If oFiltered_DCurves_List.Count < 1 And oDCurves_List.Count < 1 And oFiltered_Holes_DCurves_List.Count < 1 Then Return False

        '' Retrun
        Return True
    End Function
#End Region

    ''' <summary>
    ''' Circle curves whose intents were built. It is assigned only when that list produced intents,
    ''' and f_Sheet_Holes_Features reads it.
    ''' </summary>
    Private m_ListOf_Circle_DCurves As List(Of DrawingCurve) = Nothing
    ''' <summary>
    ''' Curves with both end points whose intents were built. It is assigned under the same
    ''' condition, that their intent list was not empty.
    ''' </summary>
    Private m_ListOf_DCurves As List(Of DrawingCurve) = Nothing
    ''' <summary>
    ''' Hole-typed curves whose intents were built. f_Sheet_Holes_Features reads it.
    ''' </summary>
    Private m_ListOf_Holes_ListofArc As List(Of DrawingCurve)
    ''' <summary>
    ''' Every drawing curve of the current view, reloaded on each entry-point call. The filter,
    ''' dimension-point and arc-neighbour helpers all search this list, so it must be filled before
    ''' any of them runs.
    ''' </summary>
    Private m_ListOf_ViewCurves As List(Of DrawingCurve) = Nothing
    ''' <summary>
    ''' Groups of curves connected end to end, each inner list in the order the walk found them.
    ''' f_ViewCurves_Sorted_FindGroup searches it.
    ''' </summary>
    Private m_ListOf_ViewCurves_Sorted As List(Of List(Of DrawingCurve)) = Nothing
    ''' <summary>
    ''' The chain selector adds the first segment of each curve it appends to the chain to this
    ''' selection set.
    ''' </summary>
    Private m_SelectSet As SelectSet
    Private m_ListOfIntents As New List(Of GeometryIntent)

    ''' <summary>
    ''' Filters the cached view curve list, which must be loaded first, not the view itself. Edge
    ''' type 82692 is always skipped here because the last filter flag is passed as True. Any
    ''' exception, including one raised by a Nothing cache, becomes a Nothing result, and callers
    ''' have to handle that.
    ''' </summary>
    Friend Function f_Sheet_VIEW_DrawingCurves_Filtered(oTDrawView As DrawingView,
                                   Optional oProjectedCurve2dTypeEnum As IEnumerable(Of Curve2dTypeEnum) = Nothing,
                                   Optional oContainsStartAndEndPoint As Boolean = True,
                                   Optional oIgnoreSketchCurves As Boolean = True,
                                   Optional oIgnoreHidden As Boolean = True) As List(Of DrawingCurve)


        Dim oTempList As List(Of DrawingCurve)
        Try
            oTempList = m_ListOf_ViewCurves.FindAll(Function(oDCurve) f_DrawCurve_Filtered(oDCurve, oProjectedCurve2dTypeEnum, oIgnoreSketchCurves, oIgnoreHidden, oContainsStartAndEndPoint, True)).ToList
        Catch
            Err.Clear()
            oTempList = Nothing
        End Try
        Return oTempList


    End Function


    ''' <summary>
    ''' Predicate run once per curve, and the first check that fails rejects the curve. Example: a
    ''' hidden full circle with oIgnoreHidden True is rejected at the hidden-line test, before the
    ''' end-point test is reached. The DoEvents call on each invocation keeps the host UI responsive
    ''' during large scans.
    ''' </summary>
    Private Function f_DrawCurve_Filtered(oDCurve As DrawingCurve, oProjectedCurve2dTypeEnum As IEnumerable(Of Curve2dTypeEnum),
                                          oIgnoreSketchCurves As Boolean, oIgnoreHidden As Boolean, oContainsStartAndEndPoint As Boolean, oSkipExcludedEdges As Boolean) As Boolean

        GuiFactory.S_App_UserInterfaceManager_DoEvents()

        '' Filter
        If Not oProjectedCurve2dTypeEnum Is Nothing Then If Not oProjectedCurve2dTypeEnum.Contains(oDCurve.ProjectedCurveType) Then Return False
        ' Sketch curves are dropped when requested, so only curves of the model are dimensioned.
        If oIgnoreSketchCurves Then If GuiFactory.f_DrawCurves_DCurve_IsFromSketch(oDCurve) Then Return False
        If oIgnoreHidden Then
            If GuiFactory.f_DrawCurves_IsHiddenLine(oDCurve) Then Return False
            ' Only the first segment's visibility is checked, because the segment collection is
            ' indexed from 1.
            If oDCurve.Segments.Item(1).Visible = False Then Return False
        End If
        ' Curves that report no start point or no end point are dropped here whenever end points
        ' are required.
        If oContainsStartAndEndPoint Then If oDCurve.StartPoint Is Nothing = True Or oDCurve.EndPoint Is Nothing = True Then Return False
        ' Edge type 82692 is excluded on every call from this class, because the only caller
        ' passes True for this flag.
        If oSkipExcludedEdges Then If oDCurve.EdgeType = CType(82692, DrawingEdgeTypeEnum) Then Return False

        '' Return 
        Return True

    End Function

    ''' <summary>
    ''' Loads all curves of the view through GuiFactory. Any failure gives Nothing instead of an
    ''' exception, so later lookups in the cache go through their own error handling.
    ''' </summary>
    Private Function f_Sheet_VIEW_DrawCurves(oTDrawView As DrawingView) As List(Of DrawingCurve)

        '' list of the drawing curves
        Try
            f_Sheet_VIEW_DrawCurves = GuiFactory.f_Sheet_VIEW_DrawCurves(Of DrawingCurve)(oTDrawView)

        Catch ex As Exception
            Err.Clear()
            f_Sheet_VIEW_DrawCurves = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Splits the list into groups of connected curves. Each pass takes the first remaining curve
    ''' as a seed and walks its neighbours. The list passed in is consumed, because every grouped
    ''' curve is removed from it. A Nothing or empty input gives Nothing; otherwise the result is a
    ''' list of groups.
    ''' </summary>
    Private Function f_Sheet_VIEW_DrawCurves_Sorted_Connected_Cancel(ByVal oDrawCurver_List As List(Of DrawingCurve)) As List(Of List(Of DrawingCurve))

        Dim oResult_DrawCurves_Sorted As New List(Of List(Of DrawingCurve))
        Dim oTempList As List(Of DrawingCurve)
        If oDrawCurver_List Is Nothing OrElse oDrawCurver_List.Count < 1 Then Return Nothing

        '' count of all DCurves
        Dim iCount_Check_Old As Integer

        iCount_Check_Old = 0


        While True
            GuiFactory.S_App_UserInterfaceManager_DoEvents()

            '' Exit condition
            If oDrawCurver_List.Count = 0 Then Exit While

            '' Delete Items
            Dim oDCurv = oDrawCurver_List.Item(0)

            ' Guards against a seed that could not be removed. If the count has not changed since
            ' the last pass, the first curve is dropped without forming a group and the next one
            ' becomes the seed. Example: a pass on 3 curves removes nothing, the count stays 3, so
            ' item 0 is discarded and the loop goes on with 2.
            If iCount_Check_Old = oDrawCurver_List.Count Then
                oDrawCurver_List.Remove(oDCurv)
                oDCurv = oDrawCurver_List.Item(0)
            End If

            iCount_Check_Old = oDrawCurver_List.Count


            '' Sort them
            oTempList = New List(Of DrawingCurve)
            ' The walk adds the seed and every connected curve to oTempList, then removes all of
            ' them from the working list.
            Call f_Sheet_VIEW_DrawCurves_Sorted_Connected_Cancel(oDrawCurver_List, oTempList, oDCurv)

            If oTempList.Count < 1 Then Continue While
            oResult_DrawCurves_Sorted.Add(oTempList)
        End While


        Return oResult_DrawCurves_Sorted


    End Function
    ''' <summary>
    ''' Follows a chain from the seed. Each round finds the remaining curves that share an exact
    ''' start or end point with the last curve added, and appends those not yet visited. With at
    ''' most two matches a neighbour is taken directly; with more, only a curve on the same model
    ''' edge loop as the last curve is accepted. The loop stops when a round adds nothing. Every
    ''' collected curve, seed included, is then removed from the working list, and the function
    ''' returns True on every path.
    ''' </summary>
    Private Function f_Sheet_VIEW_DrawCurves_Sorted_Connected_Cancel(ByRef oDrawCurveList As List(Of DrawingCurve), ByRef oDCollStartListe As List(Of DrawingCurve),
                                                         ByVal oDrawCurve As DrawingCurve) As Boolean

        Dim oDCollTemp As IEnumerable(Of DrawingCurve)
        Dim oDCvTemp As DrawingCurve

        oDCollStartListe.Add(oDrawCurve)
        Dim oOLD_DCurvHole = oDrawCurve
        Dim oNew_DCurve As DrawingCurve

        While True
            GuiFactory.S_App_UserInterfaceManager_DoEvents()


            oNew_DCurve = Nothing

            'Find the curves connected to the end or start point of the last curve
            oDCollTemp = oDrawCurveList.Where(Function(oDCvArg) Not f_Sheet_VIEW_DrawCurves_NearestDistanzLine(oOLD_DCurvHole.EndPoint,
                                                                                      oOLD_DCurvHole.StartPoint, oDCvArg) Is Nothing)

            'Find DCurve Z in List which is no OLD_DCurvHole,  connected with OLD_DCurvHole and not in Template
            If oDCollTemp.Count < 1 Then Exit While

            For Each oDCvTemp In oDCollTemp
                If Not oDCvTemp Is oOLD_DCurvHole Then
                    If Not oDCollStartListe.Contains(oDCvTemp) Then

                        '' Add if two lines
                        If oDCollTemp.Count <= 2 Then
                            oNew_DCurve = oDCvTemp
                            oOLD_DCurvHole = oDCvTemp
                            oDCollStartListe.Add(oDCvTemp)
                        Else
                            '' test if new curve with old curve are on the same edge loop
                            If f_Sheet_VIEW_DrawCurves_Sorted_Connected_PointValidator(oOLD_DCurvHole, oDCvTemp) Then
                                oNew_DCurve = oDCvTemp
                                oOLD_DCurvHole = oDCvTemp
                                oDCollStartListe.Add(oDCvTemp)
                            End If

                        End If
                    End If
                End If
            Next

            '' Revieve Value to quit
            If oNew_DCurve Is Nothing = True Then Exit While
        End While

        'Remove from Drawcurveliste
        Call f_Sheet_VIEW_DrawCurves_Sorted_Connected_List_Delete(oDrawCurveList, oDCollStartListe)

        Return True
    End Function

    ''' <summary>
    ''' True when the second curve's model edge lies in any edge loop that uses the first curve's
    ''' model edge, meaning both curves bound the same loop. If either curve's model geometry is not
    ''' an Edge, the cast throws inside the Try and the result is False.
    ''' </summary>
    Private Function f_Sheet_VIEW_DrawCurves_Sorted_Connected_PointValidator(oDcurve1 As DrawingCurve, oDcurve2 As DrawingCurve) As Boolean

        Dim oEdgUse1 As EdgeUse
        Dim oEdge As Edge

        Try
            Dim oEdge1 As Edge = oDcurve1.ModelGeometry
            Dim oEdge2 As Edge = oDcurve2.ModelGeometry

            For Each oEdgUse1 In oEdge1.EdgeUses
                For Each oEdge In oEdgUse1.EdgeLoop.Edges
                    If oEdge Is oEdge2 Then Return True
                Next
            Next
        Catch
            Err.Clear()
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Returns the candidate curve if one of its ends coincides with the first point, and otherwise
    ''' tries the second point. Nothing means the candidate touches neither end of the reference
    ''' curve.
    ''' </summary>
    Private Function f_Sheet_VIEW_DrawCurves_NearestDistanzLine(oPoint2d As Point2d, oPoint2d2 As Point2d, oDCurv_Z As DrawingCurve) As DrawingCurve
        Dim oT_DCurve As DrawingCurve
        oT_DCurve = f_Sheet_VIEW_DrawCurves_NearestDistanzLine(oPoint2d, oDCurv_Z)

        If Not oT_DCurve Is Nothing Then
            Return oT_DCurve
        Else
            Return f_Sheet_VIEW_DrawCurves_NearestDistanzLine(oPoint2d2, oDCurv_Z)
        End If

    End Function

    ''' <summary>
    ''' Each end is tested in its own Try, so a curve with no start point can still match on its end
    ''' point. The tolerance is zero, so only an exact match counts.
    ''' </summary>
    Private Function f_Sheet_VIEW_DrawCurves_NearestDistanzLine(oPoint2d As Point2d, oDCurve As DrawingCurve) As DrawingCurve

        Try
            If oDCurve.StartPoint.IsEqualTo(oPoint2d, 0) Then Return oDCurve
        Catch
            Err.Clear()
        End Try

        Try
            If oDCurve.EndPoint.IsEqualTo(oPoint2d, 0) Then Return oDCurve
        Catch
            Err.Clear()
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Builds intents for each of the three curve lists separately and joins them in a fixed order:
    ''' circles, end-point curves, then holes. Later steps reorder them, but duplicates between
    ''' lists are kept. A hole curve is also in the end-point list, so its intents appear twice.
    ''' Each member field is assigned only when its list produced intents, so a field can still hold
    ''' a value from an earlier call.
    ''' </summary>
    Private Function f_DimSets_CreateGeoIntent_internal(oTShitSheet As Sheet, oFiltered_DCurves_List As List(Of DrawingCurve),
                                                   oDCurves_List As List(Of DrawingCurve),
                                                   oFiltered_Holes_DCurves_List As List(Of DrawingCurve)) As List(Of GeometryIntent)


        '' Build intents
        Dim oGeoIntentList_FilteredDCurves As New List(Of GeometryIntent)
        Dim oGeoIntentList_FilteredHolesDCurves As New List(Of GeometryIntent)
        Dim oGeoIntentList_AllDCurves As New List(Of GeometryIntent)
        ' Each call returns Nothing for a Nothing list or a list that yields no intents. The
        ' checks below treat that as nothing to add.
        oGeoIntentList_FilteredDCurves = f_DimSets_CreateIntent_internal(oTShitSheet, oFiltered_DCurves_List)
        oGeoIntentList_FilteredHolesDCurves = f_DimSets_CreateIntent_internal(oTShitSheet, oFiltered_Holes_DCurves_List)
        oGeoIntentList_AllDCurves = f_DimSets_CreateIntent_internal(oTShitSheet, oDCurves_List)


        '' Merge intents together
        Dim oGIntent_List As New List(Of GeometryIntent)

        If oGeoIntentList_FilteredDCurves Is Nothing = False Then
            m_ListOf_Circle_DCurves = oFiltered_DCurves_List
            oGIntent_List.AddRange(oGeoIntentList_FilteredDCurves.ToArray)
        End If

        If oGeoIntentList_AllDCurves Is Nothing = False Then
            m_ListOf_DCurves = oDCurves_List
            oGIntent_List.AddRange(oGeoIntentList_AllDCurves.ToArray)
        End If

        If oGeoIntentList_FilteredHolesDCurves Is Nothing = False Then
            m_ListOf_Holes_ListofArc = oFiltered_Holes_DCurves_List
            oGIntent_List.AddRange(oGeoIntentList_FilteredHolesDCurves.ToArray)
        End If

        If oGIntent_List.Count < 1 Then Return Nothing
        Return oGIntent_List
    End Function


    ''' <summary>
    ''' Converts curves to geometry intents according to their projected curve type. Circular and
    ''' elliptical curves get left, right, top and bottom extreme points, each kept only if the
    ''' point evaluates on the curve, plus end and start points. Full circles and hole-typed arcs
    ''' also get a center point. Lines get end and start points, and any other type, such as a
    ''' spline, gets none. The result is Nothing when the input is Nothing or no intent was made.
    ''' </summary>
    Private Function f_DimSets_CreateIntent_internal(oTShitSheet As Sheet, oDCurves_List As List(Of DrawingCurve)) As List(Of GeometryIntent)


        '' Build intents
        Dim oGIntentList As New List(Of GeometryIntent)
        If oDCurves_List Is Nothing Then Return Nothing

        ''convert all drawing curves to geometryIntents
        For Each oDCurve In oDCurves_List

            GuiFactory.S_App_UserInterfaceManager_DoEvents()
            Select Case oDCurve.ProjectedCurveType
                Case Curve2dTypeEnum.kCircleCurve2d, Curve2dTypeEnum.kCircularArcCurve2d, Curve2dTypeEnum.kEllipseFullCurve2d, Curve2dTypeEnum.kEllipticalArcCurve2d
                    ' Or evaluates both operands. A center point is added for a full circle of any
                    ' edge type and for a curve of edge type 82689.
                    If oDCurve.ProjectedCurveType = Curve2dTypeEnum.kCircleCurve2d Or oDCurve.EdgeType = CType(82689, DrawingEdgeTypeEnum) Then
                        f_DimSets_CreateGeoIntent(oTShitSheet, oDCurve, oGIntentList, PointIntentEnum.kCenterPointIntent, False) ' False= dont test for points
                    End If
                    f_DimSets_CreateGeoIntent(oTShitSheet, oDCurve, oGIntentList, PointIntentEnum.kCircularLeftPointIntent, True) ' True= test for points
                    f_DimSets_CreateGeoIntent(oTShitSheet, oDCurve, oGIntentList, PointIntentEnum.kCircularRightPointIntent, True) ' True= test for points
                    f_DimSets_CreateGeoIntent(oTShitSheet, oDCurve, oGIntentList, PointIntentEnum.kCircularTopPointIntent, True) ' True= test for points
                    f_DimSets_CreateGeoIntent(oTShitSheet, oDCurve, oGIntentList, PointIntentEnum.kCircularBottomPointIntent, True) ' True= test for points
                    ' End and start intents are requested for full circles too. If the sheet point
                    ' comes back Nothing or creation throws, f_DimSets_CreateGeoIntent adds
                    ' nothing.
                    f_DimSets_CreateGeoIntent(oTShitSheet, oDCurve, oGIntentList, PointIntentEnum.kEndPointIntent, False)
                    f_DimSets_CreateGeoIntent(oTShitSheet, oDCurve, oGIntentList, PointIntentEnum.kStartPointIntent, False)
                Case Curve2dTypeEnum.kLineCurve2d, Curve2dTypeEnum.kLineSegmentCurve2d
                    f_DimSets_CreateGeoIntent(oTShitSheet, oDCurve, oGIntentList, PointIntentEnum.kEndPointIntent, False) ' False= dont test for points
                    f_DimSets_CreateGeoIntent(oTShitSheet, oDCurve, oGIntentList, PointIntentEnum.kStartPointIntent, False) ' False = dont test for points
            End Select
        Next

        If oGIntentList.Count < 1 Then Return Nothing
        Return oGIntentList
    End Function

    ''' <summary>
    ''' Creates one intent through GuiFactory and appends it to the caller's list. The list is
    ''' passed ByVal, but it is a reference, so the caller sees the append. An intent without a
    ''' sheet point is never added. When otest is True, the intent is kept only if its point can be
    ''' evaluated back to a curve parameter. No caller in this class uses the return value, and any
    ''' failure is swallowed and gives Nothing.
    ''' </summary>
    Private Function f_DimSets_CreateGeoIntent(ByRef oTShitSheet As Sheet, oDCurve As DrawingCurve, ByVal oGeoIntentList_internal As List(Of GeometryIntent), oPointIntent As Object, otest As Boolean) As GeometryIntent
        Try
            '' create
            Dim oGeoIntent = GuiFactory.f_Sheet_GeometryIntent_CreateGeometryIntent(oTShitSheet, oDCurve, oPointIntent)
            If oGeoIntent.PointOnSheet Is Nothing Then Return Nothing

            '' Add the intent to the list, if tested only when its point lies on the curve
            If otest Then
                If f_DimSets_Test_create_Point(oGeoIntent) Then
                    oGeoIntentList_internal.Add(oGeoIntent)

                End If
            Else
                oGeoIntentList_internal.Add(oGeoIntent)
            End If


            Return oGeoIntent
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function



    ''' <summary>
    ''' Asks the curve's 2D evaluator for the parameter at the intent's point. The test is simply
    ''' whether that call succeeds; its outputs are discarded, and any exception rejects the intent.
    ''' </summary>
    Private Function f_DimSets_Test_create_Point(oGeoIntent As GeometryIntent) As Boolean

        Dim oDCurve As DrawingCurve = oGeoIntent.Geometry
        Dim oPoint As Point2d = oGeoIntent.PointOnSheet

        '' test if the point lies on the curve
        Dim oPosition(1) As Double
        ' Empty arrays are passed in for the evaluator to fill as outputs.
        Dim oParameter() As Double = {}
        Dim oMinDistance() As Double = {}
        Dim oMaxDistance() As Double = {}
        Dim oNatures() As SolutionNatureEnum = {}
        oPosition(0) = oPoint.X
        oPosition(1) = oPoint.Y

        Try
            oDCurve.Evaluator2D.GetParamAtPoint(oPosition, oParameter, oMinDistance, oMaxDistance, oNatures)
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' For each side code in oSide, in order, this keeps one intent per coordinate from the full
    ''' intent list, sorts them for that side, and creates one dimension set. A side that yields no
    ''' intents or no set is skipped. Example: oSide {4, 3} gives side mode 4, so side 4 is handled
    ''' first and then side 3, both with descending sorts.
    ''' </summary>
    Private Function f_DimSets_DimensionSets(ByRef oTShitSheet As Sheet,
                                            ByRef oTDrawView As DrawingView,
                                            oGeoIntentList As List(Of GeometryIntent),
                                            oDimArt As Integer,
                                            oSide() As Integer,
                                            oContinusRunning As Boolean) As ObjectCollection

        Dim oCreatedDimensionSet_OBJColl As ObjectCollection
        Dim oIReason As Integer

        '' Set Objs
        oCreatedDimensionSet_OBJColl = GuiFactory.f_OBJColl_Create_New_OBJColl
        ' The mode is computed once from the first two entries, so every side in the loop sorts in
        ' the same direction.
        Dim iSideMode As Integer = f_DimSets_SideMode(oSide)

        '' create the dimension lines
        For Each oIReason In oSide
            Dim oOBJ_DimensionSet As Object

            '' sort and filter the intents for the side
            Dim oSideIntents = f_DimSets_IntentList_SortAndGroup(oGeoIntentList, oIReason, iSideMode)
            If oSideIntents IsNot Nothing Then
                ' The list is sorted again because the grouping can append an intent out of order.
                Dim oSortedIntents = f_DimSets_SortIntentList_Intent(oSideIntents, oIReason, iSideMode)
                oOBJ_DimensionSet = f_DimSets_DimensionSets_SingleSide(oTShitSheet, oTDrawView, oSortedIntents, oDimArt, oIReason, oContinusRunning)

                If Not oOBJ_DimensionSet Is Nothing Then
                    GuiFactory.S_OBJColl_add_OBJ(oCreatedDimensionSet_OBJColl, oOBJ_DimensionSet)
                End If
            End If
        Next

        ' retrun
        GuiFactory.S_OBJColl_UpdateIfEmpty(oCreatedDimensionSet_OBJColl)
        Return oCreatedDimensionSet_OBJColl
    End Function

    ''' <summary>
    ''' Maps the side pair to a sort mode: {1,2} gives 1, {4,2} gives 2, {1,3} gives 3 and {4,3}
    ''' gives 4. Nothing, fewer than two entries, or any other pair gives 1. Modes 1 and 3 sort
    ''' ascending; modes 2 and 4 sort descending.
    ''' </summary>
    Private Function f_DimSets_SideMode(oSide() As Integer) As Integer

        If oSide Is Nothing Then
            Return 1
        ElseIf oSide.Length < 2 Then
            Return 1
        Else
            Dim iFirst As Integer = oSide(0)
            Dim iSecond As Integer = oSide(1)
            If iFirst = 1 And iSecond = 2 Then
                Return 1
            ElseIf iFirst = 4 And iSecond = 2 Then
                Return 2
            ElseIf iFirst = 1 And iSecond = 3 Then
                Return 3
            ElseIf iFirst = 4 And iSecond = 3 Then
                Return 4
            Else
                Return 1
            End If
        End If
    End Function

    ''' <summary>
    ''' Creates one dimension set for one side. The intents are copied into an ObjectCollection, a
    ''' placement point beside the view is computed for the side, and the orientation follows the
    ''' side code. oDimArt picks ordinate (0), baseline (1) or chain (2). Any other value creates
    ''' nothing and returns Nothing.
    ''' </summary>
    Private Function f_DimSets_DimensionSets_SingleSide(ByRef oTShitSheet As Sheet,
                                                            oTDrawView As DrawingView,
                                                            oGeoIntentList As List(Of GeometryIntent),
                                                            oDimArt As Integer,
                                                            oISide As Integer, oContinusRunning As Boolean) As Object

        ' A status bar message is shown before each side's set is built.
        GuiFactory.f_StatusBar(StringLookup.GetString(-703978998))

        Dim oOBJ_DimensionSet As Object
        Dim oIntents_OBJColl As ObjectCollection = f_OBJColl_from_IntentList(oGeoIntentList)
        If oIntents_OBJColl Is Nothing Then Return Nothing
        ' An empty collection yields no set.
        If oIntents_OBJColl.Count < 1 Then Return Nothing

        '' Get position for dimensionset
        Dim oDimLine_Position = f_Dims_Point2d_BesideView(oTDrawView, oISide)
        If oDimLine_Position Is Nothing Then Return Nothing

        '' Create the dimensionsets
        Dim oDimArt2 As DimensionTypeEnum
        Dim oChain As Boolean = False
        ' The orientation depends only on the side code: vertical for sides 1 and 4, horizontal
        ' otherwise.
        oDimArt2 = f_Dim_Style_Artikel(oISide, oChain)
        oOBJ_DimensionSet = Nothing
        Select Case oDimArt
            Case 0 '" Ordinate
                oOBJ_DimensionSet = GuiFactory.f_Sheet_Dims_OrdinateDimensionSets_Add(oTShitSheet, oIntents_OBJColl, oDimLine_Position, oDimArt2, Nothing, Nothing)
                '' disable auto dimensioning
                If Not oOBJ_DimensionSet Is Nothing Then GuiFactory.f_Sheet_Dims_OrdinateDimensionSet_continusRunning(oOBJ_DimensionSet, False, oContinusRunning)
            Case 1 '" BAseline
                oOBJ_DimensionSet = GuiFactory.f_Sheet_Dims_BaselineDimensionSets_Add(oTShitSheet, oIntents_OBJColl, oDimLine_Position, oDimArt2, Nothing, Nothing)
            Case 2 '" ChainDimension
                oOBJ_DimensionSet = GuiFactory.f_Sheet_Dims_ChainDimensionSets_Add(oTShitSheet, oIntents_OBJColl, oDimLine_Position, oDimArt2, Nothing, Nothing)
        End Select
        '' Revise if dimensionset was created
        If oOBJ_DimensionSet Is Nothing Then Return Nothing

        '' Retrun data
        Return oOBJ_DimensionSet

    End Function

    ''' <summary>
    ''' Sides 1 and 4 sort their intents by Y and get vertical dimensions. Every other side code
    ''' gets horizontal dimensions.
    ''' </summary>
    Private Function f_Dim_Style_Artikel(oISide As Integer, ByRef oChain As Boolean) As DimensionTypeEnum

        If oISide = 1 Or oISide = 4 Then
            oChain = False
            Return DimensionTypeEnum.kVerticalDimensionType
        Else
            oChain = True
            Return DimensionTypeEnum.kHorizontalDimensionType
        End If
    End Function

    ''' <summary>
    ''' Computes a placement point from the view's Position, moving one coordinate past an edge of
    ''' the view by oOffset, which defaults to 1. Example: a view at X 20 with width 10 on side 4
    ''' gives X = 20 + 5 + 1 = 26. Side 1 uses the left edge for X, side 2 the bottom for Y, and
    ''' side 3 the top for Y. An unknown side code leaves the result Nothing, which stops set
    ''' creation for that side. Exceptions are swallowed.
    ''' </summary>
    Friend Function f_Dims_Point2d_BesideView(oTDView As DrawingView,
                                          oISide As Integer,
                                          Optional oOffset As Double = 1) As Point2d

        Dim oPosition As Point2d = Nothing
        Try
            Select Case oISide

                Case 1  ' From Bottom to top
                    oPosition = oTDView.Position
                    oPosition.X = oTDView.Left - oOffset

                Case 2  ' From top to bottom
                    oPosition = oTDView.Position
                    oPosition.Y = oPosition.Y - oTDView.Height / 2 - oOffset

                Case 3  '' From Left to right
                    oPosition = oTDView.Position
                    oPosition.Y = oTDView.Top + oOffset
                Case 4  '' from right to Left
                    oPosition = oTDView.Position
                    oPosition.X = oPosition.X + oTDView.Width / 2 + oOffset

            End Select
        Catch
            Err.Clear()
        End Try
        Return oPosition
    End Function

#Region "Intent"

    ''' <summary>
    ''' Sorts a copy of the intents for the side, then reduces it to one representative per
    ''' coordinate line.
    ''' </summary>
    Private Function f_DimSets_IntentList_SortAndGroup(oGeoIntentList As List(Of GeometryIntent), oISide As Integer, iSideMode As Integer) As List(Of GeometryIntent)

        Dim oSorted_IntentList As List(Of GeometryIntent) = f_DimSets_SortIntentList_Intent(oGeoIntentList, oISide, iSideMode)
        Return f_DimSets_GeoIntentList_sort_ordinate_base(oSorted_IntentList, oISide, iSideMode)
    End Function

    ''' <summary>
    ''' Returns a new sorted list and does not reorder the ByRef input. Example: side 2 in mode 1
    ''' orders by X ascending; side 4 in mode 4 orders by Y descending.
    ''' </summary>
    Private Function f_DimSets_SortIntentList_Intent(ByRef oBaseGeoIntentList_temp As List(Of GeometryIntent), oISide As Integer, iSideMode As Integer) As List(Of GeometryIntent)

        Dim oSorted_IntentList As New List(Of GeometryIntent)

        ' Sides 1 and 4 order by Y, ascending in modes 1 and 3. Sides 2 and 3 order by X,
        ' ascending in modes 1 and 3. All other cases sort descending.
        If oISide = 1 Or oISide = 4 Then
            If iSideMode = 1 Or iSideMode = 3 Then
                oSorted_IntentList = oBaseGeoIntentList_temp.OrderBy(Function(oGeoIntent) oGeoIntent.PointOnSheet.Y).ToList
            Else
                oSorted_IntentList = oBaseGeoIntentList_temp.OrderByDescending(Function(oGeoIntent) oGeoIntent.PointOnSheet.Y).ToList
            End If
        ElseIf iSideMode = 1 Or iSideMode = 3 Then
            oSorted_IntentList = oBaseGeoIntentList_temp.OrderBy(Function(oGeoIntent) oGeoIntent.PointOnSheet.X).ToList
        Else
            oSorted_IntentList = oBaseGeoIntentList_temp.OrderByDescending(Function(oGeoIntent) oGeoIntent.PointOnSheet.X).ToList
        End If

        Return oSorted_IntentList

    End Function

    ''' <summary>
    ''' Walks the sorted list from the front and consumes it. Each pass takes the first intent,
    ''' gathers every intent that shares its coordinate on the side's axis, picks one representative
    ''' of that group, and removes the whole group. Once the first representative is in, the last
    ''' remaining intent's group is also consumed and its first member added, so the far end of the
    ''' range is taken right after the start. Exceptions in a pass are swallowed and the loop goes
    ''' on. The result is Nothing when no representative was found.
    ''' </summary>
    Private Function f_DimSets_GeoIntentList_sort_ordinate_base(oGeoIntentList As List(Of GeometryIntent), oISide As Integer, iSideMode As Integer) As List(Of GeometryIntent)

        Dim oSorted_IntentList As New List(Of GeometryIntent)
        Dim oAnyPoint As GeometryIntent
        Dim oFilteredGeoIntentList As List(Of GeometryIntent)
        Dim oNewGeoIntent As GeometryIntent
        Dim oIndex As Integer = 0
        Dim oNextGeoIntent As GeometryIntent
        Dim oEdgeLoops As List(Of EdgeLoop) = Nothing

        ''Start
        While True
            GuiFactory.S_App_UserInterfaceManager_DoEvents()

            Try

                '' break condition
                If oGeoIntentList.Count < 1 Then Exit While

                '' loop Condition
                oAnyPoint = oGeoIntentList.Item(0)
                ' Stall guard. If the previous pass removed nothing, the count still equals oIndex
                ' and the head intent is dropped, so the loop cannot spin on it. Example: with 5
                ' intents a pass throws before removing anything, so the next pass sees count 5
                ' equal to oIndex and discards item 0.
                If oGeoIntentList.Count = oIndex Then
                    f_DimSets_Intent_Remove_from_Tempoaray_List(oGeoIntentList, oAnyPoint)
                    oAnyPoint = oGeoIntentList.Item(0)
                End If
                oIndex = oGeoIntentList.Count

                ''Point test 
                If oAnyPoint.PointOnSheet Is Nothing Then
                    f_DimSets_Intent_Remove_from_Tempoaray_List(oGeoIntentList, oAnyPoint)
                    Continue While
                End If

                '' Get intents by position
                oFilteredGeoIntentList = f_GetfilteredIntentsofSimilarIntent(oGeoIntentList, oAnyPoint, oISide)
                If oFilteredGeoIntentList Is Nothing Then
                    f_DimSets_Intent_Remove_from_Tempoaray_List(oGeoIntentList, oAnyPoint)
                    Continue While
                End If


                '' Get Nearst Point
                oNewGeoIntent = f_GetNearestIntent_from_List_to_center(oGeoIntentList, oSorted_IntentList, oFilteredGeoIntentList, oEdgeLoops)
                If oNewGeoIntent Is Nothing = False Then
                    '' Add GeoInten 
                    If Not oSorted_IntentList.Contains(oNewGeoIntent) Then
                        oSorted_IntentList.Add(oNewGeoIntent)
                    End If
                End If

                '' remove all Similar intents
                For Each oGeoIntentTemp In oFilteredGeoIntentList
                    f_DimSets_Intent_Remove_from_Tempoaray_List(oGeoIntentList, oGeoIntentTemp)
                Next

                '' If only one intent is in the list, add the next intent
                If oSorted_IntentList.Count = 1 Then
                    oNextGeoIntent = f_GetFilteredIntent_internal(oGeoIntentList, oISide)
                    If Not oSorted_IntentList.Contains(oNextGeoIntent) Then
                        oSorted_IntentList.Add(oNextGeoIntent)
                    End If
                End If
            Catch
                Err.Clear()
            End Try
        End While


        If oSorted_IntentList.Count < 1 Then Return Nothing
        Return oSorted_IntentList


    End Function

    Private Function f_GetNearestIntent_from_List_to_center(oGeoIntentList As List(Of GeometryIntent),
                                                            oSorted_IntentList As List(Of GeometryIntent),
                                                            oFilteredGeoIntentList As List(Of GeometryIntent),
                                                            oEdgeLoops As List(Of EdgeLoop)) As GeometryIntent

        ' The group's first member is the one f_GetfilteredIntentsofSimilarIntent ordered to the
        ' front for this side.
        Dim oFirstIntent As GeometryIntent = oFilteredGeoIntentList.Item(0)
        Dim oDCurve As DrawingCurve = oFirstIntent.Geometry

        ' For the very first group the first member is taken without further checks; after that
        ' the best-candidate rules apply.
        If oSorted_IntentList.Count < 1 Then Return oFirstIntent
        Return f_GetFilteredIntent_Best(oFirstIntent, oFilteredGeoIntentList)
    End Function

    ''' <summary>
    ''' Chooses a group's representative in two passes. First, any center or midpoint intent of a
    ''' full circle or a hole-typed arc wins at once. Intents on edge type 82694 and the outer
    ''' points of those circle-like curves are kept out of the second pass. The remaining intents
    ''' are then tested in order, and the first real dimension point is returned. If none qualifies,
    ''' the result is Nothing.
    ''' </summary>
    Private Function f_GetFilteredIntent_Best(oGeoIntent As GeometryIntent, oFilteredGeoIntentList As List(Of GeometryIntent)) As GeometryIntent

        Dim oCandidates As New List(Of GeometryIntent)

        '' circle intents first
        For Each oIntent In oFilteredGeoIntentList
            ' The flag is reset for each intent, because the circle test can only clear it.
            Dim bAddCandidate As Boolean = True
            If f_GeoIntent_CircleIntent(oIntent, bAddCandidate) IsNot Nothing Then Return oIntent
            If bAddCandidate Then oCandidates.Add(oIntent)
        Next

        '' then the points of the other curves
        For Each oIntent In oCandidates
            If f_GeoIntent_IsDimensionPoint(oIntent, oCandidates) Then Return oIntent
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Matches only the center intent, whereas f_GeoIntent_IsOuterPoint treats midpoints as inner
    ''' points too.
    ''' </summary>
    Private Function f_GeoIntent_IsCenterPoint(oGeoIntent As GeometryIntent) As Boolean

        Dim oDCurve As DrawingCurve = oGeoIntent.Geometry
        If oGeoIntent.Intent = PointIntentEnum.kCenterPointIntent Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns the intent itself when it is a center or midpoint of a circle-like curve, meaning a
    ''' full circle or an arc of edge type 82689; otherwise it returns Nothing. The ByRef flag tells
    ''' the caller whether the intent may still compete as a plain point. It is cleared for curves
    ''' of edge type 82694 and for outer points of circle-like curves. Example: the left extreme
    ''' point of a hole arc returns Nothing with the flag False, so that arc is represented only by
    ''' its center.
    ''' </summary>
    Private Function f_GeoIntent_CircleIntent(oGeoIntent As GeometryIntent, ByRef oAddCandidate As Boolean) As GeometryIntent

        Dim oDCurve As DrawingCurve = oGeoIntent.Geometry
        Dim bCircle As Boolean = False

        If oDCurve.EdgeType = CType(82694, DrawingEdgeTypeEnum) Then
            oAddCandidate = False
            Return Nothing
        End If

        Select Case oDCurve.ProjectedCurveType
            Case Curve2dTypeEnum.kCircleCurve2d
                bCircle = True
            Case Curve2dTypeEnum.kCircularArcCurve2d
                If oDCurve.EdgeType = CType(82689, DrawingEdgeTypeEnum) Then
                    bCircle = True
                End If
        End Select

        If bCircle AndAlso Not f_GeoIntent_IsOuterPoint(oGeoIntent) Then
            Return oGeoIntent
        Else
            If bCircle Then oAddCandidate = False
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Every intent other than center or midpoint counts as outer, including start, end and the
    ''' four circular extreme points.
    ''' </summary>
    Private Function f_GeoIntent_IsOuterPoint(oGeoIntent As GeometryIntent) As Boolean

        If oGeoIntent.Intent = PointIntentEnum.kCenterPointIntent Then
            Return False
        ElseIf oGeoIntent.Intent = PointIntentEnum.kMidPointIntent Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Decides whether a plain point needs a dimension by looking at the view curves that start or
    ''' end exactly there, ignoring edge type 82694. A single curve, an open end, or more than two
    ''' curves, a junction, qualifies. With exactly two curves, two arcs qualify, and an arc with a
    ''' non-arc defers to the arc-neighbour test. Two other curves qualify unless
    ''' f_DrawCurves_IsParallel_InList reports them parallel. Example: two perpendicular rectangle
    ''' sides meeting at a corner are not parallel, so the corner qualifies.
    ''' </summary>
    Private Function f_GeoIntent_IsDimensionPoint(oGeoIntent As GeometryIntent, oIntentList As List(Of GeometryIntent)) As Boolean

        Dim oFirstCurve, oSecondCurve As DrawingCurve
        Dim oDCurve As DrawingCurve = oGeoIntent.Geometry

        '' all curves through the point of the intent
        Dim oPointCurves = m_ListOf_ViewCurves.Where(Function(s) f_DrawCurve_HasPoint(s, oGeoIntent.PointOnSheet, True)).ToList
        Dim oRemoveCurves As New List(Of DrawingCurve)

        For Each oCurve In oPointCurves
            If oCurve.EdgeType = CType(82694, DrawingEdgeTypeEnum) Then
                oRemoveCurves.Add(oCurve)
            End If
        Next

        ' Removal happens after the scan because a List cannot be changed while For Each is
        ' enumerating it.
        For Each oCurve In oRemoveCurves
            oPointCurves.Remove(oCurve)
        Next

        ' With no curve at the point, it is not a dimension point.
        If oPointCurves.Count < 1 Then Return False
        If oPointCurves.Count > 2 Or oPointCurves.Count = 1 Then Return True

        ' Orders the pair so that oFirstCurve is the intent's own curve whenever that curve is one
        ' of the two.
        If oPointCurves.Item(0) Is oDCurve Then
            oFirstCurve = oPointCurves.Item(0)
            oSecondCurve = oPointCurves.Item(1)
        Else
            oFirstCurve = oPointCurves.Item(1)
            oSecondCurve = oPointCurves.Item(0)
        End If

        If oFirstCurve.ProjectedCurveType = Curve2dTypeEnum.kCircularArcCurve2d And oSecondCurve.ProjectedCurveType = Curve2dTypeEnum.kCircularArcCurve2d Then
            Return True
        ElseIf oFirstCurve.ProjectedCurveType = Curve2dTypeEnum.kCircularArcCurve2d Or oSecondCurve.ProjectedCurveType = Curve2dTypeEnum.kCircularArcCurve2d Then
            Return f_DimSets_ArcNeighbour_IsParallel(oGeoIntent.PointOnSheet, oFirstCurve, oSecondCurve)
        ElseIf f_DrawCurves_IsParallel_InList(oFirstCurve, oSecondCurve, oIntentList) Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' For a point where an arc meets another curve, this finds the arc's opposite end and takes a
    ''' non-arc curve that ends there. It then reports whether that curve is parallel to the non-arc
    ''' curve at the given point. Example: an end arc of a slot joining two parallel lines gives
    ''' True, so the point where the arc meets the line is dimensioned. If several non-arc curves
    ''' end there, the last one found is used; if none does, the result is False.
    ''' </summary>
    Private Function f_DimSets_ArcNeighbour_IsParallel(oPoint2d As Point2d, oDCurve1 As DrawingCurve, oDCurve2 As DrawingCurve) As Boolean

        Dim oArcCurve As DrawingCurve = Nothing
        Dim oOtherCurve As DrawingCurve = Nothing

        If oDCurve1.ProjectedCurveType = Curve2dTypeEnum.kCircularArcCurve2d Then
            oArcCurve = oDCurve1
            oOtherCurve = oDCurve2
        Else
            oArcCurve = oDCurve2
            oOtherCurve = oDCurve1
        End If

        If oArcCurve Is Nothing Then Return False

        '' the other end of the arc
        Dim oSearchPoint As Point2d = oArcCurve.StartPoint
        ' If the arc's start coincides with the given point, its end is the far side; otherwise
        ' its start is taken as the far side.
        If oSearchPoint.IsEqualTo(oPoint2d, 0) Then
            oSearchPoint = oArcCurve.EndPoint
        End If

        Dim oEndCurves = m_ListOf_ViewCurves.Where(Function(s) f_DrawCurve_HasPoint(s, oSearchPoint, True)).ToList
        Dim oNeighbourCurve As DrawingCurve = Nothing

        For Each oCurve In oEndCurves
            If oCurve.ProjectedCurveType <> Curve2dTypeEnum.kCircularArcCurve2d Then
                oNeighbourCurve = oCurve
            End If
        Next

        If oNeighbourCurve Is Nothing Then Return False
        Return f_DrawCurves_IsParallel(oOtherCurve, oNeighbourCurve)
    End Function

    ''' <summary>
    ''' A linear search over the connected groups that returns the first group containing the curve,
    ''' or Nothing. m_ListOf_ViewCurves_Sorted must be set before this runs.
    ''' </summary>
    Private Function f_ViewCurves_Sorted_FindGroup(oDCurve As DrawingCurve) As List(Of DrawingCurve)

        For Each oCurveGroup In m_ListOf_ViewCurves_Sorted
            If oCurveGroup.Contains(oDCurve) Then Return oCurveGroup
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Compares either end with the point for an exact match. A curve with no start point returns
    ''' False at once, without testing its end point.
    ''' </summary>
    Private Function f_DrawCurve_HasPoint(oDCurve As DrawingCurve, oPoint2d As Point2d, oCheckEnds As Boolean) As Boolean

        Try
            If oDCurve.StartPoint Is Nothing Then Return False
            If oDCurve.StartPoint.IsEqualTo(oPoint2d, 0) Then Return True
        Catch
            Err.Clear()
        End Try

        Try
            If oDCurve.EndPoint.IsEqualTo(oPoint2d, 0) Then Return True
        Catch
            Err.Clear()
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Two parallel straight curves are reported as parallel here only if the intent list has fewer
    ''' than two entries or holds an intent on a curve other than oDCurve1. Curves that are not
    ''' straight lines fail the cast in f_DrawCurves_IsParallel and give False.
    ''' </summary>
    Private Function f_DrawCurves_IsParallel_InList(oDCurve1 As DrawingCurve, oDCurve2 As DrawingCurve, oIntentList As List(Of GeometryIntent)) As Boolean

        Try
            If Not f_DrawCurves_IsParallel(oDCurve1, oDCurve2) Then Return False
            If oIntentList.Count < 2 Then Return True

            Dim bOtherCurve As Boolean = False
            For Each oGeoIntent In oIntentList
                If oDCurve1 IsNot oGeoIntent.Geometry Then
                    bOtherCurve = True
                    Exit For
                End If
            Next

            If Not bOtherCurve Then Return False
            Return True
        Catch
            Err.Clear()
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Parallel test within a connected group. It gives True when the first curve is in no group,
    ''' and False when the second curve is not in the first curve's group. Otherwise it gives True
    ''' only if the first curve is parallel to every other member. Example: in the group of a
    ''' rectangle's four sides, starting from a horizontal side, the vertical sides are not
    ''' parallel, so the result is False.
    ''' </summary>
    Private Function f_DrawCurves_IsParallel_InGroup(oDCurve1 As DrawingCurve, oDCurve2 As DrawingCurve) As Boolean

        Dim oCurveGroup As List(Of DrawingCurve) = f_ViewCurves_Sorted_FindGroup(oDCurve1)

        If oCurveGroup Is Nothing Then
            Return True
        ElseIf Not oCurveGroup.Contains(oDCurve2) Then
            Return False
        Else
            For Each oCurve In oCurveGroup
                If oCurve IsNot oDCurve1 AndAlso oCurve IsNot oDCurve2 AndAlso Not f_DrawCurves_IsParallel(oDCurve1, oCurve) Then Return False
            Next
            Return True
        End If
    End Function

    ''' <summary>
    ''' Compares the directions of the two curves' first segments as 2D line segments, with zero
    ''' tolerance. If either first segment is not a LineSegment2d, the cast throws, the exception is
    ''' caught, and the result is False.
    ''' </summary>
    Private Function f_DrawCurves_IsParallel(oDCurve1 As DrawingCurve, oDCurve2 As DrawingCurve) As Boolean

        Try
            Dim oSegment1 As DrawingCurveSegment = oDCurve1.Segments.Item(1)
            Dim oSegment2 As DrawingCurveSegment = oDCurve2.Segments.Item(1)
            Dim oDirection1 As UnitVector2d = CType(oSegment1.Geometry, LineSegment2d).Direction
            Dim oDirection2 As UnitVector2d = CType(oSegment2.Geometry, LineSegment2d).Direction
            Return oDirection1.IsParallelTo(oDirection2, 0)
        Catch
            Err.Clear()
        End Try

        Return False
    End Function

#End Region

#Region "Intent Chain - filter and analyze"

    ''' <summary>
    ''' Collects every intent whose coordinate on the side's axis exactly equals that of the given
    ''' intent: Y for sides 1 and 4, X for sides 2 and 3. A single match is returned as it is.
    ''' Several matches are ordered along the other axis, ascending for sides 1 and 2 and descending
    ''' for sides 3 and 4. Example: on side 1, intents at (2,5), (7,5) and (4,5) come back ordered X
    ''' 2, 4, 7. No match, an unknown side code or an exception gives Nothing.
    ''' </summary>
    Friend Function f_GetfilteredIntentsofSimilarIntent(oIntentList As List(Of GeometryIntent), oIntent As GeometryIntent, oISide As Integer) As List(Of GeometryIntent)
        Dim otePosition As Double = 0
        Dim oFilteredList As New List(Of GeometryIntent)

        Try
            '' Define
            If oISide = 1 Or oISide = 4 Then '- Hori
                otePosition = oIntent.PointOnSheet.Y
                oFilteredList = (From oIntent_p In oIntentList
                               Where oIntent_p.PointOnSheet.Y = otePosition).ToList
            Else
                otePosition = oIntent.PointOnSheet.X
                oFilteredList = (From oIntent_p In oIntentList
                               Where oIntent_p.PointOnSheet.X = otePosition).ToList

            End If

            '' set break
            If oFilteredList.Count < 1 Then Return Nothing
            If oFilteredList.Count = 1 Then Return oFilteredList


            '' Order List if its a point for the sectionline
            Select Case oISide

                Case 1  ' From Bottom to top
                    Return (From oTupel In oFilteredList Order By oTupel.PointOnSheet.X).ToList

                Case 2  ' From top to bottom
                    Return (From oTupel In oFilteredList Order By oTupel.PointOnSheet.Y).ToList
                Case 3  '' From Left to right
                    Return (From oTupel In oFilteredList Order By oTupel.PointOnSheet.X Descending).ToList
                Case 4  '' from right to Left
                    Return (From oTupel In oFilteredList Order By oTupel.PointOnSheet.Y Descending).ToList
            End Select
        Catch
            Err.Clear()
        End Try

        Return Nothing

    End Function

#End Region

    ''' <summary>
    ''' Groups curves a second way. Every full circle and every curve of edge type 82689 forms the
    ''' first group and is removed from the list; the rest is then split into connected chains by
    ''' the same walk. The list passed in is consumed, and each pass relies on the walk removing its
    ''' seed to make progress.
    ''' </summary>
    Private Function f_Sheet_VIEW_DrawCurves_Sorted_Connected(ByVal oDrawCurve_List As List(Of DrawingCurve)) As List(Of List(Of DrawingCurve))

        Dim oResult_DrawCurves_Sorted As New List(Of List(Of DrawingCurve))

        '' circles first
        Dim oCircle_List As List(Of DrawingCurve) = f_DrawCurves_Circles(oDrawCurve_List)
        ' ToList never returns Nothing, so only the count needs checking.
        If oCircle_List.Count > 0 Then
            oResult_DrawCurves_Sorted.Add(oCircle_List)
            f_Sheet_VIEW_DrawCurves_Sorted_Connected_List_Delete(oDrawCurve_List, oCircle_List)
        End If

        While True
            If oDrawCurve_List.Count = 0 Then Exit While

            Dim oDCurv = oDrawCurve_List.Item(0)
            Dim oTempList As New List(Of DrawingCurve)
            f_Sheet_VIEW_DrawCurves_Sorted_Connected_Cancel(oDrawCurve_List, oTempList, oDCurv)
            oResult_DrawCurves_Sorted.Add(oTempList)
        End While

        Return oResult_DrawCurves_Sorted
    End Function

    ''' <summary>
    ''' Selects full circles and curves of edge type 82689 into a new list, leaving the input
    ''' unchanged.
    ''' </summary>
    Private Function f_DrawCurves_Circles(ByRef oDrawCurve_List As List(Of DrawingCurve)) As List(Of DrawingCurve)

        Return oDrawCurve_List.Where(Function(oDCurve) oDCurve.ProjectedCurveType = Curve2dTypeEnum.kCircleCurve2d Or oDCurve.EdgeType = CType(82689, DrawingEdgeTypeEnum)).ToList
    End Function

    ''' <summary>
    ''' Removes each listed curve from the working list, matching by reference. Entries that are not
    ''' present are skipped, and the function returns True on every path.
    ''' </summary>
    Private Function f_Sheet_VIEW_DrawCurves_Sorted_Connected_List_Delete(ByRef oDrawCurveList As List(Of DrawingCurve), oDelete_List As List(Of DrawingCurve)) As Boolean

        For Each oDCurve In oDelete_List
            If oDrawCurveList.Contains(oDCurve) Then
                oDrawCurveList.Remove(oDCurve)
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Builds fewer intents than the other overload. Full circles and curves of edge type 82689 get
    ''' only a center intent, and lines get end and start intents. Other arcs and ellipses fall
    ''' through the Case and get nothing. Errors are swallowed per curve, so one failing curve does
    ''' not stop the rest.
    ''' </summary>
    Private Function f_DimSets_CreateGeoIntent_internal(ByRef oTShitSheet As Sheet, oDCurveList As List(Of DrawingCurve), ByVal blub As Boolean) As List(Of GeometryIntent)


        '' Build intents
        Dim oGIntent_List_Buffer As New List(Of GeometryIntent)

        ''convert all drawing curves to geometryIntents
        For Each oDCurve In oDCurveList
            Try
                Select Case oDCurve.ProjectedCurveType
                    Case Curve2dTypeEnum.kCircleCurve2d, Curve2dTypeEnum.kCircularArcCurve2d, Curve2dTypeEnum.kEllipseFullCurve2d, Curve2dTypeEnum.kEllipticalArcCurve2d
                        If oDCurve.ProjectedCurveType = Curve2dTypeEnum.kCircleCurve2d Or oDCurve.EdgeType = CType(82689, DrawingEdgeTypeEnum) Then
                            f_DimSets_CreateGeoIntent(oTShitSheet, oDCurve, oGIntent_List_Buffer, PointIntentEnum.kCenterPointIntent, False) ' False= dont test for points
                            Continue For
                        End If
                    Case Curve2dTypeEnum.kLineCurve2d, Curve2dTypeEnum.kLineSegmentCurve2d
                        f_DimSets_CreateGeoIntent(oTShitSheet, oDCurve, oGIntent_List_Buffer, PointIntentEnum.kEndPointIntent, False) ' False= dont test for points
                        f_DimSets_CreateGeoIntent(oTShitSheet, oDCurve, oGIntent_List_Buffer, PointIntentEnum.kStartPointIntent, False) ' False = dont test for points
                End Select
            Catch
                Err.Clear()
            End Try
        Next

        If oGIntent_List_Buffer.Count < 1 Then Return Nothing
        Return oGIntent_List_Buffer
    End Function

    ''' <summary>
    ''' Collects visible curves backed by model geometry that are either of edge type 82689 or lie
    ''' on one of the given edge loops. Each edge-loop match also has its first segment added to the
    ''' drawing document's selection; curves of type 82689 are collected but not selected. The
    ''' result is Nothing when nothing matches.
    ''' </summary>
    Private Function f_Sheet_VIEW_DrawCurves_OnEdgeLoops(oTShitSheet As Sheet, oTDrawView As DrawingView, oEdgeLoops_OBJColl As ObjectCollection) As List(Of DrawingCurve)

        Dim oDCurve As DrawingCurve
        Dim oResult_List As List(Of DrawingCurve)
        ' The sheet's parent is cast to DrawingDocument, so a sheet held by any other kind of
        ' parent makes the cast throw.
        Dim oSelectSet As SelectSet = CType(oTShitSheet.Parent, DrawingDocument).SelectSet
        oResult_List = New List(Of DrawingCurve)

        For Each oDCurve In oTDrawView.DrawingCurves
            If Not oDCurve.Segments.Item(1).HiddenLine AndAlso oDCurve.ModelGeometry IsNot Nothing Then
                If oDCurve.EdgeType = CType(82689, DrawingEdgeTypeEnum) Then
                    oResult_List.Add(oDCurve)
                ElseIf f_EdgeLoops_ContainsEdge(oEdgeLoops_OBJColl, oDCurve.ModelGeometry) Then
                    oResult_List.Add(oDCurve)
                    oSelectSet.Select(oDCurve.Segments.Item(1))
                End If
            End If
        Next

        If oResult_List.Count < 1 Then Return Nothing
        Return oResult_List
    End Function

    ''' <summary>
    ''' Compares the model geometry by identity against every edge of every loop. Geometry that is
    ''' not an Edge returns False without looping.
    ''' </summary>
    Private Function f_EdgeLoops_ContainsEdge(oEdgeLoops_OBJColl As ObjectCollection, oModelGeometry As Object) As Boolean

        If TypeOf oModelGeometry Is Edge Then
            For Each oEdgeLoop As EdgeLoop In oEdgeLoops_OBJColl
                For Each oEdge As Edge In oEdgeLoop.Edges
                    If oEdge Is oModelGeometry Then Return True
                Next
            Next
        End If

        Return False
    End Function

    ''' <summary>
    ''' Gathers the outer edge loop of every face of every body in the part. The DoEvents calls
    ''' between faces and loops keep the UI responsive on large parts.
    ''' </summary>
    Private Function f_PartDoc_OuterEdgeLoops(oPartDoc As PartDocument) As ObjectCollection

        Dim oSelectSet As SelectSet = oPartDoc.SelectSet
        Dim oEdgeLoops_OBJColl As ObjectCollection = GuiFactory.f_OBJColl_Create_New_OBJColl
        Dim oEdgeLoop As EdgeLoop
        Dim oCDef As PartComponentDefinition = GuiFactory.f_Document_CDEF(oPartDoc)

        For Each oBody As SurfaceBody In oCDef.SurfaceBodies
            For Each oFace As Face In oBody.Faces
                GuiFactory.S_App_UserInterfaceManager_DoEvents()
                For Each oEdgeLoop In oFace.EdgeLoops
                    GuiFactory.S_App_UserInterfaceManager_DoEvents()
                    If oEdgeLoop.IsOuterEdgeLoop Then
                        GuiFactory.S_OBJColl_add_OBJ(oEdgeLoops_OBJColl, oEdgeLoop)
                    End If
                Next
            Next
        Next

        GuiFactory.S_OBJColl_UpdateIfEmpty(oEdgeLoops_OBJColl)
        Return oEdgeLoops_OBJColl
    End Function

    ''' <summary>
    ''' Extends a chain by one curve per recursion. It probes the sheet at the last curve's range
    ''' box minimum corner with tolerance up to 0.1, then at the maximum corner with tolerance up to
    ''' 0.2, and keeps found curves that are not yet in the chain. The chain must already hold at
    ''' least one curve. Recursion ends and returns True when nothing new is found; it returns False
    ''' only when the first probe finds no objects.
    ''' </summary>
    Private Function f_Sheet_DrawCurves_Chain_Select(oTShitSheet As Sheet, ByRef oChain_List As List(Of DrawingCurve)) As Boolean

        Dim oFoundCurves As List(Of DrawingCurve)
        Dim oFoundObjects As ObjectsEnumerator
        Dim oLastCurve As DrawingCurve = oChain_List.Item(oChain_List.Count - 1)
        Dim oPoint2d As Point2d = oLastCurve.Evaluator2D.RangeBox.MinPoint

        ' The tolerances tried are 0 and then 0.1, because the step of 1 is capped at the maximum.
        oFoundObjects = f_Sheet_FindCurveSegments(oTShitSheet, oPoint2d, 0.1)
        If oFoundObjects Is Nothing Then Return False

        oFoundCurves = f_DrawCurves_FromFoundObjects(oFoundObjects, oChain_List, oLastCurve)
        If oFoundCurves Is Nothing Then
            oPoint2d = oLastCurve.Evaluator2D.RangeBox.MaxPoint
            oFoundObjects = f_Sheet_FindCurveSegments(oTShitSheet, oPoint2d, 0.2)
            If oFoundObjects IsNot Nothing Then
                oFoundCurves = f_DrawCurves_FromFoundObjects(oFoundObjects, oChain_List, oLastCurve)
            End If
        End If

        If oFoundCurves Is Nothing Then Return True
        If oFoundCurves.Count < 1 Then Return True

        Dim oNextCurve As DrawingCurve
        If oFoundCurves.Count = 1 Then
            oNextCurve = oFoundCurves.Item(0)
            m_SelectSet.Select(oNextCurve.Segments.Item(1))
            oChain_List.Add(oNextCurve)
            Return f_Sheet_DrawCurves_Chain_Select(oTShitSheet, oChain_List)
        Else
            ' Several candidates are ranked by their range box maximum X, then by Y, and the
            ' smallest wins. Example: maximum points (5,3) and (5,1) tie on X, so Y decides and
            ' (5,1) is chosen.
            oNextCurve = oFoundCurves.OrderBy(Function(s) s.Evaluator2D.RangeBox.MaxPoint.X).ThenBy(Function(s) s.Evaluator2D.RangeBox.MaxPoint.Y).ToList.Item(0)
            m_SelectSet.Select(oNextCurve.Segments.Item(1))
            oChain_List.Add(oNextCurve)
            Return f_Sheet_DrawCurves_Chain_Select(oTShitSheet, oChain_List)
        End If
    End Function

    ''' <summary>
    ''' Maps the found sheet objects to their drawing curves through a property read by name. Only
    ''' curve segments whose curve is neither the last curve nor already in the chain are kept. A
    ''' curve can appear more than once if several of its segments were hit.
    ''' </summary>
    Private Function f_DrawCurves_FromFoundObjects(oFoundObjects As ObjectsEnumerator, oChain_List As List(Of DrawingCurve), oLastCurve As DrawingCurve) As List(Of DrawingCurve)

        Dim oResult_List As New List(Of DrawingCurve)
        Dim oDCurve As DrawingCurve

        For Each oObj In oFoundObjects
            If TypeOf oObj Is DrawingCurveSegment Then
                oDCurve = CallByName(oObj, StringLookup.GetString(-703978960), CallType.Get)
                If oDCurve IsNot oLastCurve AndAlso Not oChain_List.Contains(oDCurve) Then
                    oResult_List.Add(oDCurve)
                End If
            End If
        Next

        If oResult_List.Count < 1 Then Return Nothing
        Return oResult_List
    End Function

    ''' <summary>
    ''' Probes the sheet at the point, starting at tolerance 0 and adding 1 each round without going
    ''' past oMaxTolerance, until a curve segment appears. It returns the first result that contains
    ''' a segment, or else the result of the final probe, which may hold no segment.
    ''' </summary>
    Private Function f_Sheet_FindCurveSegments(oTShitSheet As Sheet, oPoint2d As Point2d, oMaxTolerance As Double) As ObjectsEnumerator

        Dim iTolerance As Double = 0

        While True
            Dim oFoundObjects As ObjectsEnumerator = f_Sheet_FindUsingPoint(oTShitSheet, oPoint2d, iTolerance)
            For Each oObj In oFoundObjects
                If TypeOf oObj Is DrawingCurveSegment Then Return oFoundObjects
            Next

            If iTolerance >= oMaxTolerance Then Return oFoundObjects
            iTolerance = System.Math.Min(iTolerance + 1, oMaxTolerance)
        End While

        Return Nothing
    End Function

    ''' <summary>
    ''' Wraps FindUsingPoint so that a failure in the call gives Nothing instead of an exception.
    ''' </summary>
    Private Function f_Sheet_FindUsingPoint(oTShitSheet As Sheet, oPoint2d As Point2d, oTolerance As Double) As ObjectsEnumerator

        Try
            Return oTShitSheet.FindUsingPoint(oPoint2d, oTolerance)
        Catch
            Err.Clear()
        End Try

        Return Nothing
    End Function

    Private Function f_DimSets_IntentList_Sheet(oTShitSheet As Sheet, ByRef oGeoIntentList As List(Of GeometryIntent)) As List(Of GeometryIntent)

    End Function

    ''' <summary>
    ''' Return the next most important geometry intent in the list
    ''' </summary>
    ''' <param name="oGeoIntentList">The list with the geointents</param>
    Private Function f_GetFilteredIntent_internal(ByRef oGeoIntentList As List(Of GeometryIntent), oISide As Integer) As GeometryIntent

        Dim oFilteredGeoIntentList As List(Of GeometryIntent)
        Dim oGeoIntent As GeometryIntent
        ' Takes the last intent of the working list, which after sorting is the far end of the
        ' range. It gathers that intent's coordinate group, removes the whole group from the list,
        ' and returns the group's first member. An empty list or a Nothing group throws, and the
        ' caller's Try absorbs it.
        oGeoIntent = oGeoIntentList.Item(oGeoIntentList.Count - 1)

        oFilteredGeoIntentList = f_GetfilteredIntentsofSimilarIntent(oGeoIntentList, oGeoIntent, oISide)
        Dim oMaxIntent = oFilteredGeoIntentList.Item(0)

        Dim oGeoIntent2 As GeometryIntent
        For Each oGeoIntent2 In oFilteredGeoIntentList
            f_DimSets_Intent_Remove_from_Tempoaray_List(oGeoIntentList, oGeoIntent2)
        Next
        Return oMaxIntent
    End Function

    ''' <summary>
    ''' True when the curve's model edge is one of the edges of any given loop. Model geometry that
    ''' is not an Edge fails the conversion on the first line, and nothing in this method catches
    ''' that.
    ''' </summary>
    Private Function f_DimListBuilder_OnEdge(oDCurve As DrawingCurve, oEdgeLoopList As List(Of EdgeLoop)) As Boolean

        Dim oEdge1 As Edge = oDCurve.ModelGeometry

        For Each oEdgeLoop_Main In oEdgeLoopList
            For Each oEdge2 As Edge In oEdgeLoop_Main.Edges
                If oEdge2 Is oEdge1 Then Return True
            Next
        Next

        Return False
    End Function

    ''' <summary>
    ''' Tests parallelism through late binding. It reads a named property of each curve's first
    ''' segment geometry, then calls a named method on the first result with the second, all through
    ''' CallByName. Any failure, including geometry that lacks the member, gives False.
    ''' </summary>
    Private Function f_DrawCurves_IsParallel_LateBound(oDCurve1 As DrawingCurve, oDCurve2 As DrawingCurve) As Boolean

        Try
            Dim oDirection1 As Object = CallByName(oDCurve1.Segments.Item(1).Geometry, StringLookup.GetString(-703978973), CallType.Get)
            Dim oDirection2 As Object = CallByName(oDCurve2.Segments.Item(1).Geometry, StringLookup.GetString(-703978973), CallType.Get)
            If CBool(CallByName(oDirection1, StringLookup.GetString(-703978797), CallType.Method, oDirection2)) Then Return True
        Catch
            Err.Clear()
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Removes the intent from the working list
    ''' </summary>
    Private Function f_DimSets_Intent_Remove_from_Tempoaray_List(ByRef oGeoIntentList As List(Of GeometryIntent), ByVal oDCurve As GeometryIntent) As Boolean

        Try
            ' List.Remove returns False when the intent is absent, so removing a group member that
            ' is already gone leaves the list unchanged, and this method passes that result on.
            Return oGeoIntentList.Remove(oDCurve)
        Catch
            Err.Clear()
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Orders curves by their start point, by X for sides 1 and 4 and by Y otherwise, always
    ''' ascending whatever the side mode. A curve with no start point makes the key selector throw
    ''' when ToList runs.
    ''' </summary>
    Private Function f_DrawCurves_SortBySide(oDrawCurve_List As List(Of DrawingCurve), oISide As Integer) As List(Of DrawingCurve)

        Dim oSorted_List As New List(Of DrawingCurve)

        If oISide = 1 Or oISide = 4 Then
            oSorted_List = oDrawCurve_List.OrderBy(Function(s) s.StartPoint.X).ToList
        Else
            oSorted_List = oDrawCurve_List.OrderBy(Function(s) s.StartPoint.Y).ToList
        End If

        Return oSorted_List
    End Function

    ''' <summary>
    ''' Copies the intents, keeping their sorted order, into an ObjectCollection, the form the
    ''' GuiFactory dimension set helpers take.
    ''' </summary>
    Private Function f_OBJColl_from_IntentList(oGeoIntentList As List(Of GeometryIntent)) As ObjectCollection

        Dim oIntents_OBJColl As ObjectCollection = GuiFactory.f_OBJColl_Create_New_OBJColl

        For Each oGeoIntent In oGeoIntentList
            GuiFactory.S_OBJColl_add_OBJ(oIntents_OBJColl, oGeoIntent)
        Next

        GuiFactory.S_OBJColl_UpdateIfEmpty(oIntents_OBJColl)
        Return oIntents_OBJColl
    End Function

    ''' <summary>
    ''' Resolves the features behind the cached hole curves and circle curves. Circle entries whose
    ''' feature was already found for a hole are dropped, and the lists are then combined with the
    ''' hole features first.
    ''' </summary>
    Private Function f_Sheet_Holes_Features(oTShitSheet As Sheet) As ObjectCollection

        Dim oResult As ObjectCollection = Nothing
        Dim oFeature_List As New List(Of Tuple(Of DrawingCurve, PartFeature))
        Dim oHoleFeatures As List(Of Tuple(Of DrawingCurve, PartFeature)) = Nothing
        Dim oCircleFeatures As List(Of Tuple(Of DrawingCurve, PartFeature)) = Nothing

        If m_ListOf_Holes_ListofArc IsNot Nothing Then oHoleFeatures = f_DrawCurves_Features(m_ListOf_Holes_ListofArc)
        If m_ListOf_Circle_DCurves IsNot Nothing Then oCircleFeatures = f_DrawCurves_Features(m_ListOf_Circle_DCurves)

        If oHoleFeatures Is Nothing And oCircleFeatures Is Nothing Then
            oResult = Nothing
        Else
            If oCircleFeatures IsNot Nothing And oHoleFeatures IsNot Nothing Then
                ' ByRef lets the helper set the circle list to Nothing when every entry was a
                ' duplicate, and the AddRange guard below then skips it.
                f_Features_Remove_Duplicates(oCircleFeatures, oHoleFeatures)
            End If
            If oHoleFeatures IsNot Nothing Then oFeature_List.AddRange(oHoleFeatures.ToArray)
            If oCircleFeatures IsNot Nothing Then oFeature_List.AddRange(oCircleFeatures.ToArray)
            If oFeature_List.Count < 1 Then oResult = Nothing
        End If

        Return oResult
    End Function

    ''' <summary>
    ''' Removes entries whose feature also appears in the compare list, matching by object identity.
    ''' Entries with no feature are kept. When the list ends up empty, the caller's variable becomes
    ''' Nothing. The function returns True on every path.
    ''' </summary>
    Private Function f_Features_Remove_Duplicates(ByRef oFeature_List As List(Of Tuple(Of DrawingCurve, PartFeature)), oCompare_List As List(Of Tuple(Of DrawingCurve, PartFeature))) As Boolean

        Dim oRemove_List As New List(Of Tuple(Of DrawingCurve, PartFeature))
        Dim oFeature As PartFeature

        For Each oItem In oFeature_List
            oFeature = oItem.Item2
            If oFeature IsNot Nothing AndAlso f_Features_ContainsFeature(oCompare_List, oFeature) Then
                oRemove_List.Add(oItem)
            End If
        Next

        If oRemove_List.Count < 1 Then Return True

        For Each oItem In oRemove_List
            Try
                oFeature_List.Remove(oItem)
            Catch
                Err.Clear()
            End Try
        Next

        If oFeature_List.Count < 1 Then oFeature_List = Nothing
        Return True
    End Function

    ''' <summary>
    ''' Pairs each curve with its feature and keeps only the first curve for each distinct feature,
    ''' so a hole drawn as several arcs yields one entry. The result is Nothing when no curve
    ''' resolves to a feature.
    ''' </summary>
    Private Function f_DrawCurves_Features(oDCurve_List As List(Of DrawingCurve)) As List(Of Tuple(Of DrawingCurve, PartFeature))

        Dim oResult_List As New List(Of Tuple(Of DrawingCurve, PartFeature))
        Dim oFeature As PartFeature

        For Each oDCurve In oDCurve_List
            oFeature = f_DrawCurve_Feature(oDCurve)
            If oFeature IsNot Nothing AndAlso Not f_Features_ContainsFeature(oResult_List, oFeature) Then
                oResult_List.Add(New Tuple(Of DrawingCurve, PartFeature)(oDCurve, oFeature))
            End If
        Next

        If oResult_List.Count > 0 Then Return oResult_List
        Return Nothing
    End Function

    Private Function f_Features_ContainsFeature(oFeature_List As List(Of Tuple(Of DrawingCurve, PartFeature)), oFeature As PartFeature) As Boolean

        For Each oItem In oFeature_List
            ' Features are compared by object identity, not by value.
            If oItem.Item2 IsNot Nothing AndAlso oItem.Item2 Is oFeature Then Return True
        Next

        Return False
    End Function

    ''' <summary>
    ''' A curve backed by a face reads a named property of that face, casts it to PartFeature and
    ''' refines it. A curve backed by an edge searches the faces next to the edge. Any other model
    ''' geometry gives Nothing.
    ''' </summary>
    Private Function f_DrawCurve_Feature(oDCurve As DrawingCurve) As PartFeature

        Dim oModelGeometry As Object = oDCurve.ModelGeometry

        If TypeOf oModelGeometry Is Face Then
            Return f_Feature_FaceFeature(CType(CallByName(oModelGeometry, StringLookup.GetString(-703978811), CallType.Get), PartFeature), CType(oModelGeometry, Face))
        ElseIf TypeOf oModelGeometry Is Edge Then
            Return f_Edge_Feature(CType(oModelGeometry, Edge))
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Only cylindrical or spherical faces next to the edge are considered, and the first such face
    ''' with a creating feature decides the result.
    ''' </summary>
    Private Function f_Edge_Feature(oEdge As Edge) As PartFeature

        Dim oFace As Face
        Dim oFeature As PartFeature

        For Each oFace In oEdge.Faces
            If oFace.SurfaceType = SurfaceTypeEnum.kCylinderSurface Or oFace.SurfaceType = SurfaceTypeEnum.kSphereSurface Then
                oFeature = oFace.CreatedByFeature
                If oFeature IsNot Nothing Then Return f_Feature_FaceFeature(oFeature, oFace)
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Refines a feature through a collection property read by name. If that property is Nothing,
    ''' the feature itself is returned. If a second named property of the collection equals 1, the
    ''' item at index 1 is returned. Otherwise the sub-feature that has a face whose area exactly
    ''' equals the given face's area is returned. Any failure, or no match, falls back to the
    ''' feature.
    ''' </summary>
    Private Function f_Feature_FaceFeature(oFeature As PartFeature, oFace As Face) As PartFeature

        Try
            If CallByName(oFeature, StringLookup.GetString(-703978770), CallType.Get) Is Nothing Then Return oFeature

            If CallByName(CallByName(oFeature, StringLookup.GetString(-703978770), CallType.Get), StringLookup.GetString(-703978855), CallType.Get) = 1 Then
                Return CType(CallByName(CallByName(oFeature, StringLookup.GetString(-703978770), CallType.Get), StringLookup.GetString(-703978867), CallType.Get, 1), PartFeature)
            End If

            For Each oSubFeature As PartFeature In CType(CallByName(oFeature, StringLookup.GetString(-703978770), CallType.Get), IEnumerable)
                For Each oSubFace As Face In oSubFeature.Faces
                    ' Areas are compared with exact Double equality, so faces whose areas differ
                    ' only by rounding do not match.
                    If oSubFace.Evaluator.Area.Equals(oFace.Evaluator.Area) Then Return oSubFeature
                Next
            Next
        Catch
            Err.Clear()
        End Try

        Return oFeature
    End Function
End Class
