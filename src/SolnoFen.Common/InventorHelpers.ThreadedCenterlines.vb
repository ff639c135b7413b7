' Turns threaded features of an Inventor drawing view into centerline descriptions, and also
' exports documents through a translator add-in. The slot collector and the bore collector each
' append to two caller-owned lists. CenterLines receives drawing curves. MadeCenterLine_Infos
' receives tuples of (geometry intents or curves, a Labels entry, optional extended sheet points).
' The bore collector calls the private helpers: it groups each bore's faces into drawing curves,
' tallies their curve types, and then either picks the widest round curve or projects the bore
' axis onto the sheet, extends it by the center-mark overshoot and looks for curves to anchor it.
' Both collectors need initialized output lists, because they only append to them.
Imports System.Reflection
Imports Inventor


Partial Friend Class InventorHelpers

#Region "Windows API"


#End Region

    ''' <summary>
    ''' Each tuple holds a face collection (Item1) and a face count (Item2). Slot curves for the
    ''' faces are fetched, and only collections with at least four curves are kept. A face count
    ''' above 2 sends a collection to the large bucket, otherwise to the small bucket; each bucket
    ''' is then turned into centerline entries in its own way.
    ''' </summary>
    Private Function CollectThreadedSlotCenterlines(oView As DrawingView, oThreadedDicts As List(Of Tuple(Of ObjectCollection, Object)), ByRef CenterLines As List(Of Object), ByRef MadeCenterLine_Infos As List(Of Tuple(Of List(Of Object), String, List(Of Object)))) As Boolean

        Dim CurveColls As New List(Of ObjectCollection)
        Dim CurveColls_Large As New List(Of ObjectCollection)
        CurveColls.Clear()
        CurveColls_Large.Clear()
        Dim CurveColl As ObjectCollection
        Dim CurveColl_Small As ObjectCollection
        Dim CurveColl_Large As ObjectCollection

        Dim Temp_KeyValuePair As Tuple(Of ObjectCollection, Object)
        Dim Temp_Faces_Count As Integer
        Dim Temp_Threaded_Obj_Faces_Coll As ObjectCollection
        Dim CurveCollCount As Integer
        ' The sheet is resolved once because every geometry intent built for the large slots is
        ' created on it.
        Dim oSheet As Sheet = GuiFactory.f_Sheet_View_Parent(oView)

        LogMessage(System.Reflection.MethodBase.GetCurrentMethod().Name, $"View: {oView.Name}. Threaded_Data.Count: {If(oThreadedDicts Is Nothing, 0, oThreadedDicts.Count)}")

        Dim temp_Integer As Integer = 0
        For Each Temp_KeyValuePair In oThreadedDicts
            ' Each tuple is wrapped in its own Try, so an item whose curves or count cannot be
            ' read is skipped and the rest still run.
            Try
                temp_Integer += 1
                Temp_Threaded_Obj_Faces_Coll = Temp_KeyValuePair.Item1
                ' CInt throws when Item2 cannot be converted, which drops that item through the
                ' empty Catch.
                Temp_Faces_Count = CInt(Temp_KeyValuePair.Item2)
                'Get Curves
                CurveColl = GuiFactory.f_DrawCurves_Slot_Curves_ofFaceColl(oView, Temp_Threaded_Obj_Faces_Coll)
                CurveCollCount = If(CurveColl Is Nothing, 0, CurveColl.Count)
                LogMessage(System.Reflection.MethodBase.GetCurrentMethod().Name, $"#: {temp_Integer}. Faces Count in ThreadedDictItem: {Temp_Faces_Count}. FacesColl.Count: {If(Temp_Threaded_Obj_Faces_Coll Is Nothing, 0, Temp_Threaded_Obj_Faces_Coll.Count)}-- SlotCurv.Count: {CurveCollCount} {If(CurveCollCount < 4, " ----THIS ONE dID NOT WORK", String.Empty)})")

                ' Inventor ObjectCollection indices start at 1, so a count of at least 4
                ' guarantees that the items 1 to 4 read below exist.
                If CurveColl Is Nothing OrElse CurveColl.Count < 4 Then Continue For

                Dim SelectedCurves As DrawingCurve() = {CurveColl(1), CurveColl(3)}

                ' Example: an item with 3 faces goes to CurveColls_Large, while one with 2 faces
                ' goes to CurveColls.
                If Temp_Faces_Count > 2 Then    'large threaded holes
                    CurveColls_Large.Add(CurveColl)
                Else
                    CurveColls.Add(CurveColl)
                End If

            Catch
            End Try
        Next
        LogMessage(System.Reflection.MethodBase.GetCurrentMethod().Name, $"View: {oView.Name}. CurveColls_Large: {CurveColls_Large.Count}  CurveColls_Small: {CurveColls.Count}")
        Dim CurveColl_CenterLine As ObjectCollection = GuiFactory.f_OBJColl_Create_New_OBJColl
        If Not GuiFactory.f_List_CheckListIsNothingOrEmpty(CurveColls_Large) Then
            For Each CurveColl_Large In CurveColls_Large
                GuiFactory.S_OBJColl_Remove_all_Items(CurveColl_CenterLine)
                Try
                    ' For a large slot, the first and third curves are added to CenterLines as
                    ' they are.
                    Dim SelectedCurves As Object() = {CurveColl_Large(1), CurveColl_Large(3)}
                    GuiFactory.f_OBJColl_CopyValuesFromOBJEnumsToObJColl(SelectedCurves)
                    CenterLines.AddRange(SelectedCurves)
                    ' The second and fourth curves become geometry intents with no intent
                    ' argument, and these two intents form the tuple's first element.
                    Dim Points As Object() = {CurveColl_Large(2), CurveColl_Large(4)}
                    Dim GeometryIntents As Object() = {GuiFactory.f_Sheet_GeometryIntent_CreateGeometryIntent(oSheet, Points(0), Nothing), GuiFactory.f_Sheet_GeometryIntent_CreateGeometryIntent(oSheet, Points(1), Nothing)}
                    ' The third element is Nothing because slot entries carry no extended sheet
                    ' points, unlike entries from the bore path.
                    Dim Info As Tuple(Of List(Of Object), String, List(Of Object)) = Tuple.Create(Of List(Of Object), String, List(Of Object))(New List(Of Object) From {GeometryIntents(0), GeometryIntents(1)}, Labels(1), Nothing)
                    MadeCenterLine_Infos.Add(Info)
                Catch
                End Try
            Next
        End If
        If Not GuiFactory.f_List_CheckListIsNothingOrEmpty(CurveColls) Then
            For Each CurveColl_Small In CurveColls
                GuiFactory.S_OBJColl_Remove_all_Items(CurveColl_CenterLine)
                Try
                    ' Small slots pass all four raw curves, not intents, and are tagged with
                    ' Labels(5) instead of Labels(1).
                    Dim Info As Tuple(Of List(Of Object), String, List(Of Object)) = Tuple.Create(Of List(Of Object), String, List(Of Object))(New List(Of Object) From {CurveColl_Small(1), CurveColl_Small(2), CurveColl_Small(3), CurveColl_Small(4)}, Labels(5), Nothing)
                    MadeCenterLine_Infos.Add(Info)
                Catch
                End Try
            Next
        End If
    End Function

    ''' <summary>
    ''' Keys are read as the bore axis LineSegment in model space, and values as the list of faces
    ''' for that bore. For each bore, the curves of all its faces are tallied by type. When a
    ''' circle, an arc or a qualifying spline is present, the largest-radius visible curve goes to
    ''' CenterLines. Otherwise three strategies run in order until one produces a tuple: curves
    ''' found at both extended axis ends, then the first two non-thread curves of a single face,
    ''' then the closest same-face pair. The function returns True after the loop completes.
    ''' </summary>
    Private Function CollectThreadedBoreCenterlines(oView As DrawingView, oThreadedDicts As Dictionary(Of Object, List(Of Object)), ByRef CenterLines As List(Of Object), ByRef MadeCenterLine_Infos As List(Of Tuple(Of List(Of Object), String, List(Of Object)))) As Boolean

        Dim TheList As List(Of Object)
        Dim CurveCollLists As List(Of List(Of Object))

        Dim cylinderFace As List(Of Object)
        Dim aCurveList As List(Of Object)
        Dim UseDrawingCurve As Boolean
        Dim ScnCurve As List(Of Object)

        Dim BoreCurveInfo As List(Of Object)

        Dim Temp_ListIf As List(Of Object)
        Dim ScnCurve_2 As List(Of Object)
        For Each oKVP As KeyValuePair(Of Object, List(Of Object)) In oThreadedDicts
            ' Any exception inside one bore skips only that bore.
            Try
                TheList = GuiFactory.f_List_Dictionary_KeyValuePair_Value(oKVP)
                ' Faces with no drawing curves are dropped, so an empty result means nothing of
                ' this bore is drawn in the view.
                CurveCollLists = GroupCurvesByFace(oView, TheList)
                If GuiFactory.f_List_CheckListIsNothingOrEmpty(CurveCollLists) Then Continue For
                ' cylinderFace flattens every face's curves into one list, which feeds the tally
                ' and both curve pickers.
                cylinderFace = New List(Of Object)
                For Each ScnCurve In CurveCollLists
                    GuiFactory.f_List_AddRange(cylinderFace, ScnCurve)
                Next
                ScnCurve = GuiFactory.f_List_FirstOrDefault(CurveCollLists)
                ScnCurve_2 = GuiFactory.f_List_Last(CurveCollLists)
                ' With no reference face, the first face-backed curve of the first group sets the
                ' face that the other curves must match.
                aCurveList = CollectMatchingCurves(ScnCurve, Nothing)
                BoreCurveInfo = Nothing

                ' A bore whose first curve in the first group reports the CurveType value 5254
                ' produces no entry.
                If CInt(GuiFactory.f_List_FirstOrDefault(ScnCurve).CurveType) = 5254 Then Continue For


                ' This flag decides whether near-square splines count toward the round-curve path.
                UseDrawingCurve = AreAllHiddenLines(aCurveList)

                Dim CountCircle As Integer = 0
                Dim CountCircleArc As Integer = 0
                Dim CountSpline As Integer = 0
                Dim CountOtherSpline As Integer = 0
                Dim CountLine As Integer = 0
                Dim CountOther As Integer = 0
                Dim ContainsSplineOrOther As Boolean = False
                Dim cylinderFaceCurveType As Integer
                ' Each curve has its own Try, so an unreadable curve is left out of the counts
                ' rather than ending the tally. The counts themselves are only logged;
                ' ContainsSplineOrOther alone decides the branch.
                For Each ScnCurveItm As Object In cylinderFace
                    Try
                        cylinderFaceCurveType = CInt(ScnCurveItm.CurveType)
                        Select Case CType(cylinderFaceCurveType, Curve2dTypeEnum)
                            Case Curve2dTypeEnum.kCircleCurve2d
                                CountCircle += 1
                                ContainsSplineOrOther = True
                            Case Curve2dTypeEnum.kCircularArcCurve2d
                                CountCircleArc += 1
                                ContainsSplineOrOther = True
                            Case Curve2dTypeEnum.kBSplineCurve2d
                                If IsNearlySquareSegment(ScnCurveItm) Then
                                    CountSpline += 1
                                    If UseDrawingCurve Then
                                        ContainsSplineOrOther = True
                                    End If
                                Else
                                    CountOtherSpline += 1
                                End If
                            Case Curve2dTypeEnum.kLineSegmentCurve2d
                                CountLine += 1
                            Case Else
                                CountOther += 1
                        End Select
                    Catch
                    End Try
                Next
                LogMessage(System.Reflection.MethodBase.GetCurrentMethod().Name, $"View: {oView.Name}. cylinderFace.Count: {cylinderFace.Count} - CountCircle: {CountCircle}. CountCircleArc: {CountCircleArc}. CountSpline: {CountSpline}.  CountOtherSpline: {CountOtherSpline} CountLine: {CountLine} CountOther: {CountOther}. UseDrawingCurve: {UseDrawingCurve} ContainsSplineOrOther: {ContainsSplineOrOther} ")

                ' Example: an end view that shows a circle takes this path, while a side view with
                ' only line segments falls to the axis-based path below.
                If ContainsSplineOrOther Then
                    Dim SelectedDrawCurve As DrawingCurve
                    ' If no visible curve has a positive radius, the result is Nothing and this
                    ' bore adds nothing to either list.
                    SelectedDrawCurve = FindLargestRadiusCurve(cylinderFace)
                    LogMessage(System.Reflection.MethodBase.GetCurrentMethod().Name, $"SelectedCurve: {If(SelectedDrawCurve Is Nothing, "Nope", "Yep")}")
                    If Not SelectedDrawCurve Is Nothing Then
                        CenterLines.Add(SelectedDrawCurve)
                    End If
                Else
                    If UseDrawingCurve Then
                        LogMessage(System.Reflection.MethodBase.GetCurrentMethod().Name, "UseDrawing curve method was wrong. Used do also old way")
                    End If

                    ' Assigning the key to a LineSegment throws when the key is some other type,
                    ' and the outer Catch then skips the bore.
                    Dim aBoreCurve As LineSegment = oKVP.Key
                    'Get Sheet Start/End Points
                    Dim BoreStartSheetPoint As Inventor.Point
                    Dim BoreEndSheetPoint As Inventor.Point
                    BoreStartSheetPoint = aBoreCurve.StartPoint
                    BoreEndSheetPoint = aBoreCurve.EndPoint
                    Dim SheetStartPoint_1 As Inventor.Point2d = GuiFactory.f_Sheet_View_ModelToSheetSpace(oView, BoreStartSheetPoint)
                    Dim SheetEndPoint_1 As Inventor.Point2d = GuiFactory.f_Sheet_View_ModelToSheetSpace(oView, BoreEndSheetPoint)
                    ' Both projected ends are pushed outward along the axis, so the extended sheet
                    ' points are where curves are searched for and are also what BoreCurveInfo
                    ' carries.
                    Call ExtendByOvershoot(SheetStartPoint_1, SheetEndPoint_1)
                    ' Every tuple built after this point carries these two sheet points as its
                    ' third element.
                    BoreCurveInfo = New List(Of Object) From {SheetStartPoint_1, SheetEndPoint_1}

                    Dim CurveColl_Small_1 As List(Of Object) = GuiFactory.f_List_SelectMany(Of Object)(CurveCollLists)

                    Dim oSheet As Sheet = GuiFactory.f_Sheet_View_Parent(oView)
                    ' Sheet objects near each extended end are found within 0.001. Intersecting
                    ' them with this bore's own curves keeps curves of other features from being
                    ' chosen.
                    Dim ExtCurvesInfo_1 As ObjectCollection = GuiFactory.f_Sheet_FindUsingPoint(oSheet, SheetStartPoint_1, 0.001)
                    Dim ExtCurvesInfo_2 As ObjectCollection = GuiFactory.f_Sheet_FindUsingPoint(oSheet, SheetEndPoint_1, 0.001)
                    Dim GeometryIntents_Points As New List(Of Object)

                    Dim IntersectCurves_1 As List(Of Object)
                    Dim IntersectCurves_2 As List(Of Object)
                    Dim SelectedDrawCurve_1 As DrawingCurve
                    Dim SelectedDrawCurve_2 As DrawingCurve
                    Dim GeoIntent_3 As Inventor.GeometryIntent
                    Dim GeoIntent_4 As Inventor.GeometryIntent
                    ' Both ends must find candidates. If only one end matches, no intents are
                    ' added and the fallbacks below take over.
                    If Not GuiFactory.f_OBJColl_IsNothingOrEmpty(ExtCurvesInfo_1) And Not GuiFactory.f_OBJColl_IsNothingOrEmpty(ExtCurvesInfo_2) Then
                        Dim Temp_Coll1 As List(Of Object) = GuiFactory.f_OBJColl_ConvertToList(Of Object)(ExtCurvesInfo_1)
                        Dim Temp_Coll2 As List(Of Object) = GuiFactory.f_OBJColl_ConvertToList(Of Object)(ExtCurvesInfo_2)
                        IntersectCurves_1 = GuiFactory.f_List_Intersect(Temp_Coll1, CurveColl_Small_1)
                        IntersectCurves_2 = GuiFactory.f_List_Intersect(Temp_Coll2, CurveColl_Small_1)
                        If Not GuiFactory.f_List_CheckListIsNothingOrEmpty(IntersectCurves_1) And Not GuiFactory.f_List_CheckListIsNothingOrEmpty(IntersectCurves_2) Then
                            SelectedDrawCurve_1 = GuiFactory.f_List_FirstOrDefault(IntersectCurves_1)
                            SelectedDrawCurve_2 = GuiFactory.f_List_FirstOrDefault(IntersectCurves_2)
                            ' Each intent ties the chosen curve to the extended end point it was
                            ' found at.
                            GeoIntent_3 = GuiFactory.f_Sheet_GeometryIntent_CreateGeometryIntent(oSheet, SelectedDrawCurve_1, SheetStartPoint_1)
                            GeoIntent_4 = GuiFactory.f_Sheet_GeometryIntent_CreateGeometryIntent(oSheet, SelectedDrawCurve_2, SheetEndPoint_1)
                            GuiFactory.f_List_Add(GeometryIntents_Points, GeoIntent_3, True)
                            GuiFactory.f_List_Add(GeometryIntents_Points, GeoIntent_4, True)
                        End If
                    End If

                    ' When the end-point search succeeded, the entry is stored with Labels(0) and
                    ' the fallbacks are skipped.
                    If Not GuiFactory.f_List_CheckListIsNothingOrEmpty(GeometryIntents_Points) Then
                        Dim NewCenterline As Tuple(Of List(Of Object), String, List(Of Object))
                        NewCenterline = Tuple.Create(Of List(Of Object), String, List(Of Object))(GeometryIntents_Points, Labels(0), BoreCurveInfo)
                        MadeCenterLine_Infos.Add(NewCenterline)
                        Continue For
                    End If

                    ' For a bore with a single face, thread edges are removed first, and at least
                    ' two curves must remain. The first two are then used as intents with
                    ' Labels(1).
                    If TheList.Count = 1 Then
                        Call RemoveHiddenEdges(aCurveList)
                        If GuiFactory.f_List_CheckListIsNothingOrEmpty(aCurveList) OrElse aCurveList.Count < 2 Then Continue For
                        Dim NewCenterline As Tuple(Of List(Of Object), String, List(Of Object))
                        NewCenterline = Tuple.Create(Of List(Of Object), String, List(Of Object))(New List(Of Object) From {GuiFactory.f_Sheet_GeometryIntent_CreateGeometryIntent(GuiFactory.f_Sheet_View_Parent(oView), aCurveList(0), Nothing), GuiFactory.f_Sheet_GeometryIntent_CreateGeometryIntent(GuiFactory.f_Sheet_View_Parent(oView), aCurveList(1), Nothing)}, Labels(1), BoreCurveInfo)
                        MadeCenterLine_Infos.Add(NewCenterline)

                    Else

                        ' For a bore with several faces, the longest same-face pair of curves is
                        ' used, and nothing is stored when no such pair exists.
                        Temp_ListIf = FindClosestFacePair(cylinderFace, GuiFactory.f_Sheet_View_Parent(oView))
                        If Not GuiFactory.f_List_CheckListIsNothingOrEmpty(Temp_ListIf) Then
                            Dim NewCenterline As Tuple(Of List(Of Object), String, List(Of Object))
                            NewCenterline = Tuple.Create(Of List(Of Object), String, List(Of Object))(Temp_ListIf, Labels(1), BoreCurveInfo)
                            MadeCenterLine_Infos.Add(NewCenterline)
                        End If

                    End If

                End If

            Catch

            End Try

        Next

        Return True
    End Function

    ''' <summary>
    ''' For each face, the view's drawing curves are moved into a fresh collection and converted to
    ''' a list. Faces without curves are left out, so output positions do not line up with input
    ''' positions. Items that are not Face objects fail the For Each cast.
    ''' </summary>
    Private Function GroupCurvesByFace(oView As DrawingView, oFaces As List(Of Object)) As List(Of List(Of Object))
        Dim Threaded_ValidCurveColls As New List(Of List(Of Object))
        ''Selected Curves
        Dim CurveColl As ObjectCollection
        Dim All_DrawCurves As DrawingCurvesEnumerator
        Dim oFace As Face
        Dim CurveColl_2 As List(Of Object)

        For Each oFace In oFaces
            CurveColl = GuiFactory.f_OBJColl_Create_New_OBJColl
            All_DrawCurves = GuiFactory.f_Sheet_VIEW_DrawCurves_OfObject(oView, oFace)
            If Not GuiFactory.f_OBJColl_IsNothingOrEmpty(All_DrawCurves) Then
                GuiFactory.S_OBJColl_Move_Items_to_source(CurveColl, All_DrawCurves)
            End If


            If Not GuiFactory.f_OBJColl_IsNothingOrEmpty(CurveColl) Then
                CurveColl_2 = GuiFactory.f_List_ConvertObjectCollectionToList(Of Object)(CurveColl)
                Threaded_ValidCurveColls.Add(CurveColl_2)
            End If

        Next

        Return Threaded_ValidCurveColls
    End Function

    ''' <summary>
    ''' Keeps only curves whose model geometry is a Face or FaceProxy and matches the reference
    ''' face. With a Nothing reference, the first face-backed curve becomes the reference. Example:
    ''' curves A(face F1), B(edge), C(F1), D(F2) give A and C. oRefFace is passed ByVal, so the
    ''' caller's argument is not changed.
    ''' </summary>
    Private Function CollectMatchingCurves(oCurves As Object, oRefFace As Object) As List(Of Object)
        Dim Result As New List(Of Object)
        For Each oCurve As Object In oCurves
            Dim oGeometry As Object = GuiFactory.f_DrawCurves_DrawCurve_ModelGeometry(oCurve)
            If TypeOf oGeometry Is Face Or TypeOf oGeometry Is FaceProxy Then
                If oRefFace Is Nothing Then
                    oRefFace = oGeometry
                    Result.Add(oCurve)
                ElseIf GuiFactory.f_Faces_AreTheSame(oGeometry, oRefFace) Then
                    Result.Add(oCurve)
                End If
            End If
        Next
        Return Result
    End Function

    ''' <summary>
    ''' Returns the visible curve with the greatest radius, or Nothing. Circles and arcs use their
    ''' own radius, and splines use half the smaller side of their segment box. Example: a 4 by 6
    ''' box gives a radius of 2. MaxRadius starts at 0, so only positive radii count, and on a tie
    ''' the earlier curve wins.
    ''' </summary>
    Private Function FindLargestRadiusCurve(oCurves As Object) As Object
        Dim MaxRadius As Double
        Dim oCurve As Object
        Dim Radius As Double
        Dim LargestCurve As Object = Nothing
        For Each oCurve In oCurves
            Try
                ' A curve whose first segment is hidden is never chosen.
                If Not GuiFactory.f_DrawCurves_Segment(oCurve, 1).Visible Then Continue For
                Radius = 0
                Dim CurveType As Curve2dTypeEnum = CType(CInt(oCurve.CurveType), Curve2dTypeEnum)
                Select Case CurveType
                    Case Curve2dTypeEnum.kCircleCurve2d, Curve2dTypeEnum.kCircularArcCurve2d
                        Radius = GuiFactory.f_DrawingCurve_Radius(oCurve)
                    Case Curve2dTypeEnum.kBSplineCurve2d
                        Dim BoxWidth As Double = 0
                        Dim BoxHeight As Double = 0
                        If GetSegmentBoxSize(oCurve, BoxWidth, BoxHeight) Then
                            Radius = Math.Min(BoxWidth, BoxHeight) / 2
                        End If
                End Select
                ' Other curve types keep a radius of 0 and are skipped here, as are splines whose
                ' box size could not be read.
                If Radius <= 0 Then Continue For
                If Radius > MaxRadius Then
                    MaxRadius = Radius
                    LargestCurve = oCurve
                End If
            Catch
            End Try
        Next
        Return LargestCurve
    End Function

    ''' <summary>
    ''' The start point moves back and the end point moves forward along the unit direction from
    ''' start to end, each by the center-mark overshoot. Both ByRef points are replaced with new
    ''' objects. Example: (0,0) to (10,0) with an overshoot of 0.25 becomes (-0.25,0) to (10.25,0).
    ''' </summary>
    Private Function ExtendByOvershoot(ByRef oStartPoint As Point2d, ByRef oEndPoint As Point2d) As Boolean
        Dim ForwardVector As Vector2d
        Dim BackwardVector As Vector2d
        Dim Overshoot As Double = GetCenterMarkOvershoot()
        GuiFactory.f_Application_TransientGeometry()
        Dim Direction As Vector2d = oStartPoint.VectorTo(oEndPoint)
        Direction.Normalize()
        ForwardVector = Direction.Copy()
        ForwardVector.ScaleBy(Overshoot)
        BackwardVector = Direction.Copy()
        BackwardVector.ScaleBy(-Overshoot)
        Dim NewStartPoint As Point2d = GuiFactory.f_Points_CreatePoint2D(oStartPoint.X + BackwardVector.X, oStartPoint.Y + BackwardVector.Y)
        Dim NewEndPoint As Point2d = GuiFactory.f_Points_CreatePoint2D(oEndPoint.X + ForwardVector.X, oEndPoint.Y + ForwardVector.Y)
        oStartPoint = NewStartPoint
        oEndPoint = NewEndPoint
    End Function

    ''' <summary>
    ''' Uses the overshoot distance of the first in-use center mark style in the active document.
    ''' When no style is in use, it falls back to 0.25 in the API's internal length units.
    ''' </summary>
    Private Function GetCenterMarkOvershoot() As Double
        Dim Overshoot As Double
        Dim InUseStyles As ObjectCollection = GuiFactory.f_DrawingStlyeManager_CenterMarkStyles_InUse(GuiFactory.f_Document_ActiveDocument())
        If GuiFactory.f_OBJColl_IsNothingOrEmpty(InUseStyles) Then
            Overshoot = 0.25
        Else
            Overshoot = GuiFactory.f_DrawingStlyeManager_CenterMarkStyle_OvershootDistance(InUseStyles(1))
        End If
        Return Overshoot
    End Function

    ''' <summary>
    ''' Removes thread-edge curves from the caller's list in place. This happens only when the list
    ''' has more than two curves and the second curve's model geometry reports thread info. It
    ''' returns True only when that removal step ran.
    ''' </summary>
    Private Function RemoveHiddenEdges(oCurves As List(Of Object)) As Boolean
        Dim Result As Boolean
        Dim ThreadCurves As List(Of Object)
        Dim oCurve As Object
        Dim oSecondCurve As Object
        Dim oGeometry As Object
        Dim ThreadInfos As ObjectCollection
        If oCurves.Count <= 2 Then
            Result = False
        Else
            oSecondCurve = oCurves(1)
            oGeometry = GuiFactory.f_DrawCurves_ModelGeometry(oSecondCurve)
            ThreadInfos = GuiFactory.f_Faces_ThreadInfos(oGeometry)
            If GuiFactory.f_OBJColl_IsNothingOrEmpty(ThreadInfos) Then
                Result = False
            Else
                ThreadCurves = New List(Of Object)
                For Each oCurve In oCurves
                    If oCurve.EdgeType = DrawingEdgeTypeEnum.kThreadEdge Then
                        ThreadCurves.Add(oCurve)
                    End If
                Next
                GuiFactory.f_List_RemoveItems(oCurves, ThreadCurves)
                Result = True
            End If
        End If
        Return Result
    End Function

    ''' <summary>
    ''' Only face-backed, non-thread curves are considered. They are sorted longest first, and
    ''' adjacent pairs are checked for the same face; the first matching pair is returned as two
    ''' geometry intents. Example: lengths 10 (F1), 9 (F2), 8 (F2) skip the first pair and return
    ''' the F2 pair. Fewer than two candidates, or no match, gives Nothing.
    ''' </summary>
    Private Function FindClosestFacePair(oCurves As List(Of Object), oSheet As Sheet) As List(Of Object)
        Dim Index As Integer
        Dim SortedCurves As List(Of Object)
        Dim Result As List(Of Object)
        Dim ThreadCurves As List(Of Object)
        Dim oCurve As Object
        Dim oNextCurve As Object
        Dim FaceCurves As List(Of Object) = oCurves.Where(Function(y) IsFaceCurve(y)).ToList()
        ThreadCurves = oCurves.Where(Function(s) s.EdgeType = DrawingEdgeTypeEnum.kThreadEdge).ToList()
        If Not GuiFactory.f_List_CheckListIsNothingOrEmpty(ThreadCurves) Then
            GuiFactory.f_List_RemoveItems(FaceCurves, ThreadCurves)
        End If
        SortedCurves = FaceCurves.OrderByDescending(Function(s) GuiFactory.f_DrawCurve_CurveLength(s)).ToList()
        If SortedCurves.Count < 2 Then
            Result = Nothing
        Else
            For Index = 0 To SortedCurves.Count - 2
                oCurve = SortedCurves(Index)
                oNextCurve = SortedCurves(Index + 1)
                Dim oGeometry As Object = GuiFactory.f_DrawCurves_DrawCurve_ModelGeometry(oCurve)
                Dim oNextGeometry As Object = GuiFactory.f_DrawCurves_DrawCurve_ModelGeometry(oNextCurve)
                If GuiFactory.f_Faces_AreTheSame(oGeometry, oNextGeometry) Then
                    Dim StartIntent As GeometryIntent = GuiFactory.f_Sheet_GeometryIntent_CreateGeometryIntent(oSheet, oCurve, Nothing)
                    Dim EndIntent As GeometryIntent = GuiFactory.f_Sheet_GeometryIntent_CreateGeometryIntent(oSheet, oNextCurve, Nothing)
                    Result = New List(Of Object) From {StartIntent, EndIntent}
                    Return Result
                End If
            Next
            Result = Nothing
        End If
        Return Result
    End Function

    ''' <summary>
    ''' True when the curve's model geometry is a Face or FaceProxy, which means the curve was drawn
    ''' from a face rather than an edge.
    ''' </summary>
    Private Function IsFaceCurve(oCurve As Object) As Boolean
        Dim Result As Boolean
        Dim oGeometry As Object = GuiFactory.f_DrawCurves_DrawCurve_ModelGeometry(oCurve)
        If TypeOf oGeometry Is Face Or TypeOf oGeometry Is FaceProxy Then
            Result = True
        Else
            Result = False
        End If
        Return Result
    End Function

    ''' <summary>
    ''' Builds an infinite line through the start point along the direction of the segment from
    ''' start to end. It returns Nothing when no segment could be made.
    ''' </summary>
    Private Function CreateLineFromPoints(oStartPoint As Point2d, oEndPoint As Point2d) As Line2d
        Dim Result As Line2d
        Dim oSegment As LineSegment2d = f_oTG_CreateLineSegment2d(oStartPoint, oEndPoint)
        If oSegment Is Nothing Then
            Result = Nothing
        Else
            Dim Direction As UnitVector2d = oSegment.Direction
            Result = CreateLineFromDirection(oStartPoint, Direction)
        End If
        Return Result
    End Function

    ''' <summary>
    ''' Any exception from CreateLine2d is turned into a Nothing result.
    ''' </summary>
    Private Function CreateLineFromDirection(oPoint As Point2d, oDirection As UnitVector2d) As Line2d
        Dim Result As Line2d
        Dim oTG As TransientGeometry = GuiFactory.f_Application_TransientGeometry()
        Try
            Result = oTG.CreateLine2d(oPoint, oDirection)
        Catch
            Result = Nothing
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' The export target name is resolved by f_File_Copy_NewFileChecks, and an empty or Nothing
    ''' name afterwards returns False. The translator comes from f_Application_Plugin, and its
    ''' status must pass before a context, options and data medium are built. Any exception during
    ''' the export returns False.
    ''' </summary>
    Friend Function f_Export_STP(oTDoc As Document, Optional oUse_Source_path As Boolean = True, Optional oTPath As String = "", Optional oExportDocFullName As String = "") As Boolean
        Dim Result As Boolean
        Dim oTranslator As TranslatorAddIn
        Dim oContext As TranslationContext
        Dim oOptions As NameValueMap
        Dim oDataMedium As DataMedium
        Dim ExportExtension As String = ""
        f_File_Copy_NewFileChecks(oTDoc.FullFileName, ExportExtension, oTPath, oExportDocFullName)
        If Not f_String_IsNotEmptyAndNotNothing(oExportDocFullName) Then
            Result = False
        Else
            f_StatusBar("" & oExportDocFullName)
            Try
                oTranslator = f_Application_Plugin("")
                If oTranslator Is Nothing Then
                    Return False
                End If
                If Not f_Application_Plugin_Status(oTranslator, False, True) Then
                    Return False
                End If
                oContext = g_inventorApplication.TransientObjects.CreateTranslationContext()
                oOptions = g_inventorApplication.TransientObjects.CreateNameValueMap()
                ' The copy is written only when the translator reports save-copy options for this
                ' document. Result is set to True in either case.
                If oTranslator.HasSaveCopyAsOptions(oTDoc, oContext, oOptions) Then
                    oOptions.Value("") = 3
                    ' The file-browse mechanism, together with the data medium's FileName, directs
                    ' the output to oExportDocFullName.
                    oContext.Type = IOMechanismEnum.kFileBrowseIOMechanism
                    oDataMedium = g_inventorApplication.TransientObjects.CreateDataMedium()
                    oDataMedium.FileName = oExportDocFullName
                    oTranslator.SaveCopyAs(oTDoc, oContext, oOptions, oDataMedium)
                End If
                Result = True
            Catch
                Result = False
            End Try
        End If
        Return Result
    End Function
End Class
