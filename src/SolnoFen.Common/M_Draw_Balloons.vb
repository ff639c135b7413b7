' Places item balloons on the views of a drawing sheet and tidies them so they do not overlap or
' cross. For each view, the code finds every visible, unballooned parts-list row and picks the
' best visible edge of that row's components. It attaches a balloon's leader there and puts the
' balloon just outside the chosen side of the view. It can then write an item-number override into
' the balloon. Module fields carry shared state between these steps, so the entry points must set
' it first: the grid size, chosen side, view edge lines, offset and caller tuple list. Afterwards
' balloons are restacked along each view side, and leaders that cross are swapped.
Imports Inventor

Module M_Draw_Balloons

    Private m_BalloonOffset As Double
    Private m_VerticalSpacing As Double
    Private m_HorizontalSpacing As Double
    Private m_TopLine As LineSegment2d
    Private m_BottomLine As LineSegment2d
    Private m_RightLine As LineSegment2d
    Private m_LeftLine As LineSegment2d
    ''' <summary>
    ''' Holds one of the five keys returned by Get_IBalloonPlacementtemp; the key for input 4 and
    ''' above means no fixed side, so each balloon's direction is worked out from where it attaches.
    ''' </summary>
    Private m_BalloonSide As String
    Private m_SpaceWidth As Double
    ''' <summary>
    ''' Replaced outright by the caller's list in S_Draw_Sheets_AddBallonToView_StartVariables.
    ''' Lookups return Item1 as the item number and Item4 as component occurrences. They match on
    ''' Item3 as the document, Item2 by its parent assembly, and Item5 as a BOM row.
    ''' </summary>
    Private m_TuplesBOMList As New List(Of Tuple(Of String, BOMRow, Document, Object, Object))
    Private m_RowIndex As Integer
    Private m_Distance As Double
    Private m_FoundTuple As Tuple(Of String, BOMRow, Document, Object, Object)
    Private m_TupleCount As Integer
    ''' <summary>
    ''' Written by f_Get_Balloon_Position and read by f_Balloon_Set_ValueSet for the same balloon,
    ''' so a balloon's position has to be computed before its value set is written.
    ''' </summary>
    Private m_BalloonDirection As String
    ''' <summary>
    ''' Cached once by f_InitiateTg; collision_Check uses it directly, so an entry point must call
    ''' f_InitiateTg before any collision work.
    ''' </summary>
    Private m_TG As TransientGeometry
    ''' <summary>
    ''' Grid sizes from the caller; they choose the side-gap width for the offset and give the
    ''' half-grid tolerance in the restack offset tests.
    ''' </summary>
    Private m_GridX As Double
    Private m_GridY As Double
    Private m_MainPartsList As PartsList
    ''' <summary>
    ''' f_Draw_PL_Position only hands out entries 1 to 3; entry 0 is not read anywhere in this
    ''' module.
    ''' </summary>
    Private m_PLLevels As String() = {StringLookup.GetString(-703966663), StringLookup.GetString(-703966677), StringLookup.GetString(-703966502), StringLookup.GetString(-703966466)}
    ''' <summary>
    ''' Parts-list level key for the current sheet; an empty value stops
    ''' S_Draw_Sheets_AddBallonToView before any balloon is added.
    ''' </summary>
    Private m_PLLevel As String
    Private m_AllLevels As Boolean
    ''' <summary>
    ''' While zero, curves of rows nested under another row are looked up through the parent row's
    ''' occurrences in f_Get_DrawingCurves.
    ''' </summary>
    Private m_DrawCount As Integer
    Private m_ItemNumber As String
    ''' <summary>
    ''' Cached BOM view type; f_Get_BOMViewType reuses it only when it holds the structured or
    ''' parts-only type.
    ''' </summary>
    Private m_BOMViewType As BOMViewTypeEnum

    Private Property BalloonOffset As Double
        Get
            Return m_BalloonOffset
        End Get
        Set
            m_BalloonOffset = Value
        End Set
    End Property
    Private Property VerticalSpacing As Double
        Get
            Return m_VerticalSpacing
        End Get
        Set
            m_VerticalSpacing = Value
        End Set
    End Property
    Private Property HorizontalSpacing As Double
        Get
            Return m_HorizontalSpacing
        End Get
        Set
            m_HorizontalSpacing = Value
        End Set
    End Property
    Private Property TopLine As LineSegment2d
        Get
            Return m_TopLine
        End Get
        Set
            m_TopLine = Value
        End Set
    End Property
    Private Property BottomLine As LineSegment2d
        Get
            Return m_BottomLine
        End Get
        Set
            m_BottomLine = Value
        End Set
    End Property
    Private Property RightLine As LineSegment2d
        Get
            Return m_RightLine
        End Get
        Set
            m_RightLine = Value
        End Set
    End Property
    Private Property LeftLine As LineSegment2d
        Get
            Return m_LeftLine
        End Get
        Set
            m_LeftLine = Value
        End Set
    End Property
    Private Property BalloonSide As String
        Get
            Return m_BalloonSide
        End Get
        Set
            m_BalloonSide = Value
        End Set
    End Property
    Private Property SpaceWidth As Double
        Get
            Return m_SpaceWidth
        End Get
        Set
            m_SpaceWidth = Value
        End Set
    End Property

    ''' <summary>
    ''' Balloons every view that GuiFactory returns for the sheet. The first four view names in
    ''' StArr are paired by index with t_addBallooms, which decides whether that view gets balloons.
    ''' They are also paired with oCboVal, whose text picks the side. Any other view uses side 4.
    ''' </summary>
    Friend Sub S_Sheet_Add_Balloons_to_allViews(ByRef oTSheet As Sheet,
                                        Optional oTempX As Double = 1,
                                        Optional oTempY As Double = 1,
                                        Optional ByRef oTempMainPartslist As PartsList = Nothing,
                                        Optional ByRef oTempTuples_BOM_List As List(Of Tuple(Of String, BOMRow, Document, Object, Object)) = Nothing,
                                        Optional oTempAll_Levels As Boolean = False,
                                        Optional oTemoDrawCount As Integer = 0, Optional oValSet As Boolean = False, Optional t_addBallooms As Boolean() = Nothing, Optional oCboVal As String() = Nothing)

        Dim rqBL As Integer

        If oTSheet Is Nothing = False Then

            Dim vName As String

            ' Side 4 is the default; Get_IBalloonPlacementtemp turns it into the key that lets
            ' each balloon pick its own side.
            rqBL = 4

            Dim oVColl As ObjectCollection
            Dim oDView As DrawingView

            ' Without transient geometry, no edge lines or leaders can be built, so nothing is
            ' done.
            If f_InitiateTg() = True Then

                oVColl = GuiFactory.f_Sheet_View_GetAllViewsForBalloons(oTSheet)

                If oVColl Is Nothing = False Then

                    Dim StArr() As String
                    ' The position of a name in this array is what pairs a view with its entry in
                    ' t_addBallooms and oCboVal.
                    StArr = GuiFactory.f_Sheet_Get_all_ViewNames_in_Array(oTSheet)

                    For Each oDView In oVColl

                        ' Each view has its own Try, so a failure on one view only skips that view
                        ' and the loop goes on to the next.
                        Try

                            ' When either array is missing there is nothing to pair with, so every
                            ' view is ballooned on the automatic side.
                            If StArr Is Nothing Or t_addBallooms Is Nothing Then
                                rqBL = 4
                                S_Draw_Sheets_AddBallonToView(oTSheet, oDView, oTempX, oTempY, rqBL, oTempMainPartslist, oTempTuples_BOM_List, oTempAll_Levels, oTemoDrawCount, oValSet)
                            Else
                                vName = oDView.Name

                                ' Exit Try skips the ballooning call for a view whose flag is
                                ' False; the loop then moves to the next view.
                                If vName = StArr(0) Then
                                    If t_addBallooms(0) = False Then
                                        Exit Try
                                    End If
                                    rqBL = f_Draw_VW_Ballloon_Name_to_Number(oCboVal(0))
                                ElseIf vName = StArr(1) Then
                                    If t_addBallooms(1) = False Then
                                        Exit Try
                                    End If
                                    rqBL = f_Draw_VW_Ballloon_Name_to_Number(oCboVal(1))
                                ElseIf vName = StArr(2) Then
                                    If t_addBallooms(2) = False Then
                                        Exit Try
                                    End If
                                    rqBL = f_Draw_VW_Ballloon_Name_to_Number(oCboVal(2))
                                ElseIf vName = StArr(3) Then
                                    If t_addBallooms(3) = False Then
                                        Exit Try
                                    End If
                                    rqBL = f_Draw_VW_Ballloon_Name_to_Number(oCboVal(3))
                                Else
                                    rqBL = 4
                                End If

                                S_Draw_Sheets_AddBallonToView(oTSheet, oDView, oTempX, oTempY, rqBL, oTempMainPartslist, oTempTuples_BOM_List, oTempAll_Levels, oTemoDrawCount, oValSet)
                            End If

                        Catch
                        End Try

                    Next

                    ' Runs only after all views have balloons, so crossing leaders can be found
                    ' anywhere on the sheet.
                    GuiFactory.S_Sheets_Balloons_ReArrage_Balloons(oTSheet)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Fetches the transient geometry object only while the cache is empty, then reports whether
    ''' one is held; each entry point calls this before using m_TG.
    ''' </summary>
    Private Function f_InitiateTg() As Boolean

        If m_TG Is Nothing Then
            m_TG = GuiFactory.f_Application_TransientGeometry()
        End If

        If m_TG Is Nothing = False Then
            f_InitiateTg = True
        Else
            f_InitiateTg = False
        End If
    End Function

    ''' <summary>
    ''' Turns a side name chosen in the user interface into the number used by
    ''' Get_IBalloonPlacementtemp. Text matching none of the four keys gives 4, the automatic side.
    ''' </summary>
    Private Function f_Draw_VW_Ballloon_Name_to_Number(StVal As String) As Integer
        Select Case StVal
            Case StringLookup.GetString(-703966483)
                f_Draw_VW_Ballloon_Name_to_Number = 0

            Case StringLookup.GetString(-703966568)
                f_Draw_VW_Ballloon_Name_to_Number = 1

            Case StringLookup.GetString(-703966592)
                f_Draw_VW_Ballloon_Name_to_Number = 2

            Case StringLookup.GetString(-703966549)
                f_Draw_VW_Ballloon_Name_to_Number = 3

            Case Else
                f_Draw_VW_Ballloon_Name_to_Number = 4

        End Select
    End Function

    ''' <summary>
    ''' Adds one balloon per parts-list row that is visible and not yet ballooned, attached to this
    ''' view. The sheet must hold a parts list whose level maps to a known key. If the sheet's
    ''' balloon count grew, the view's balloons are then restacked.
    ''' </summary>
    Friend Sub S_Draw_Sheets_AddBallonToView(ByRef oTSheet As Sheet, View As DrawingView, Optional oTempX As Double = 1, Optional oTempY As Double = 1, Optional oIBLSide As Integer = 4, Optional ByRef oTempMainPartslist As PartsList = Nothing, Optional ByRef oTempTuples_BOM_List As List(Of Tuple(Of String, BOMRow, Document, Object, Object)) = Nothing, Optional oTempAll_Levels As Boolean = False, Optional oTemoDrawCount As Integer = 0, Optional oValSet As Boolean = False)

        Dim Oplist As PartsList = Nothing

        If f_InitiateTg() = True Then

            Oplist = GuiFactory.f_Sheet_PartsList_GetPL(oTSheet)

            If Oplist Is Nothing = False Then
                ' Only the three levels handled in f_Draw_PL_Position give a non-empty key; any
                ' other level leaves the view unchanged.
                m_PLLevel = f_Draw_PL_Position(Oplist)
                If m_PLLevel <> String.Empty Then

                    ' The start variables must come first, because the work variables read
                    ' BalloonSide and the grid sizes to work out SpaceWidth and BalloonOffset.
                    S_Draw_Sheets_AddBallonToView_StartVariables(oTempX, oTempY, oIBLSide, oTempMainPartslist, oTempTuples_BOM_List, oTempAll_Levels, oTemoDrawCount)
                    S_Draw_Sheets_AddBallonToView_WorkVariables(View, oTSheet)

                    ' Counts balloons on the whole sheet, so the later compare tells whether this
                    ' pass added any balloon at all.
                    Dim oBalloonsCount As Integer = oTSheet.Balloons.Count
                    Dim PLRowTtlCount As Integer = Oplist.PartsListRows.Count
                    Dim oRowCount As Integer
                    Dim i_PLRow As PartsListRow
                    Dim t_BOMRow As BOMRow

                    oRowCount = 1

                    For Each i_PLRow In Oplist.PartsListRows

                        ' Rows already carrying a balloon or hidden in the table are skipped and
                        ' leave the progress counter as it is.
                        If (i_PLRow.Ballooned = False) And (i_PLRow.Visible = True) Then

                            ' Progress shows the attempt counter against the total row count,
                            ' hidden and ballooned rows included.
                            GuiFactory.f_StatusBar(StringLookup.GetString(-703966377) & CStr(oRowCount) & StringLookup.GetString(-703971977) & CStr(PLRowTtlCount))

                            t_BOMRow = GuiFactory.f_Draw_PL_GetBOMRow_of_PLRow(i_PLRow)

                            If t_BOMRow Is Nothing = False Then

                                ' An expanded row is skipped when one of its child rows shows as a
                                ' visible row in the same parts list; the empty Then branch is
                                ' that skip.
                                If (i_PLRow.Expanded And f_BalloonedIsItVisible(t_BOMRow, i_PLRow)) = True Then
                                Else

                                    ' Insertion errors are only reported on the status bar, so one
                                    ' bad row does not stop the remaining rows.
                                    Try
                                        f_Draw_Balloon_Insert_Balloon(oTSheet, Oplist, i_PLRow, View, oValSet)
                                    Catch ex As Exception
                                        GuiFactory.f_StatusBar(StringLookup.GetString(-703966377) & ex.Message)
                                    End Try

                                    oRowCount = oRowCount + 1

                                End If

                            End If

                        End If

                    Next

                    ' The restack uses the 1.5 spacing set by the work variables and the grid
                    ' sizes stored by the start variables.
                    If oBalloonsCount < oTSheet.Balloons.Count Then
                        S_Sheet_Balloons_ArrangeBalloonsOnView(View, HorizontalSpacing, VerticalSpacing, m_GridX, m_GridY)
                    End If

                End If

            End If

        End If
    End Sub

    ''' <summary>
    ''' Copies the caller's settings into module state. The list and the other ByRef arguments are
    ''' stored as given, and BalloonSide is resolved from the side number here.
    ''' </summary>
    Private Sub S_Draw_Sheets_AddBallonToView_StartVariables(oTempX As Double, oTempY As Double, oIBLSide As Integer, ByRef oTempMainPartslist As PartsList, ByRef oTempTuples_BOM_List As List(Of Tuple(Of String, BOMRow, Document, Object, Object)), ByRef oTempAll_Levels As Boolean, ByRef oTemoDrawCount As Integer)

        m_GridX = oTempX
        m_GridY = oTempY

        BalloonSide = Get_IBalloonPlacementtemp(oIBLSide)

        m_MainPartsList = oTempMainPartslist
        m_TuplesBOMList = oTempTuples_BOM_List
        m_AllLevels = oTempAll_Levels
        m_DrawCount = oTemoDrawCount

    End Sub

    ''' <summary>
    ''' Maps the parts list's level value to an entry of m_PLLevels. Any level value other than the
    ''' three listed gives an empty string, which the caller treats as "do not balloon".
    ''' </summary>
    Private Function f_Draw_PL_Position(oPList As PartsList) As String

        Select Case GuiFactory.f_Sheet_PartslistLevel(oPList)
            Case CType(46593, PartsListLevelEnum) : f_Draw_PL_Position = m_PLLevels(1)
            Case CType(46595, PartsListLevelEnum) : f_Draw_PL_Position = m_PLLevels(2)
            Case CType(46594, PartsListLevelEnum) : f_Draw_PL_Position = m_PLLevels(3)
            Case Else : f_Draw_PL_Position = String.Empty
        End Select

    End Function

    ''' <summary>
    ''' Input 0 gives the key placed above the view, 1 below, 2 right and 3 left (as used in
    ''' f_Get_Balloon_Position). Any other number gives the automatic key.
    ''' </summary>
    Private Function Get_IBalloonPlacementtemp(oIBLSide As Integer) As String
        Select Case oIBLSide
            Case 0 : Get_IBalloonPlacementtemp = StringLookup.GetString(-703983114)
            Case 1 : Get_IBalloonPlacementtemp = StringLookup.GetString(-703966394)
            Case 2 : Get_IBalloonPlacementtemp = StringLookup.GetString(-703966343)
            Case 3 : Get_IBalloonPlacementtemp = StringLookup.GetString(-703983167)
            Case Else : Get_IBalloonPlacementtemp = StringLookup.GetString(-703966355)
        End Select
    End Function

    ''' <summary>
    ''' Builds the four edge lines of the view's frame and sets the balloon offset and stack spacing
    ''' for this view. Sheet Y grows upward here: the top edge is at View.Top and the bottom edge at
    ''' View.Top - View.Height.
    ''' </summary>
    Private Sub S_Draw_Sheets_AddBallonToView_WorkVariables(View As DrawingView, oTSheet As Sheet)

        Dim iDropRight As Integer

        ' The four points are, in order, top-left, top-right, bottom-left and bottom-right of the
        ' view frame.
        Dim oPosRC As Point2d = GuiFactory.f_Points_CreatePoint2D(View.Left, View.Top)
        Dim oPosRT As Point2d = GuiFactory.f_Points_CreatePoint2D(View.Left + View.Width, View.Top)
        Dim oPosLB As Point2d = GuiFactory.f_Points_CreatePoint2D(View.Left, View.Top - View.Height)
        Dim oPosRB As Point2d = GuiFactory.f_Points_CreatePoint2D(View.Left + View.Width, View.Top - View.Height)

        ' These lines feed f_Get_Length_of_Point_and_corelated_ProjectLine_on_Plane, which scores
        ' curve segments by their distance from the edge that balloons will sit beside.
        TopLine = GuiFactory.f_oTG_CreateLineSegment2d(oPosRC, oPosRT)
        BottomLine = GuiFactory.f_oTG_CreateLineSegment2d(oPosLB, oPosRB)
        LeftLine = GuiFactory.f_oTG_CreateLineSegment2d(oPosRC, oPosLB)
        RightLine = GuiFactory.f_oTG_CreateLineSegment2d(oPosRT, oPosRB)

        SpaceWidth = f_Draw_Sheets_Get_X_Y_SpaceWidth()

#Region " f_Draw_VW_Smallest_offset_Value "
        ' Example: one view with a gap width of 10 gives offset 2. With several views, a width of
        ' 3 gives 2, and a width of 1.5 gives 1.1.
        If oTSheet.DrawingViews.Count = 1 Then

            BalloonOffset = SpaceWidth / 5

        Else

            If SpaceWidth >= 2 Then

                If SpaceWidth <= 4 Then
                    BalloonOffset = 2
                Else
                    ' Divides the width by 1, 2, 3… until the result is 3 or less. Example: 10
                    ' gives 10, 5, 3.33, then 2.5, so the offset is 2.5.
                    For iDropRight = 1 To 1000

                        BalloonOffset = (SpaceWidth / iDropRight)

                        If BalloonOffset <= 3 Then
                            Exit For
                        End If
                    Next
                End If

            Else

                If SpaceWidth < 2 Then
                    BalloonOffset = 1.1
                End If
            End If

        End If

#End Region

        ' Fixed stack spacing; it is passed on to the restack step in
        ' S_Draw_Sheets_AddBallonToView.
        VerticalSpacing = 1.5
        HorizontalSpacing = 1.5

    End Sub

    ''' <summary>
    ''' Above and below sides use the vertical grid size, left and right use the horizontal one, and
    ''' the automatic side takes the smaller of the two.
    ''' </summary>
    Private Function f_Draw_Sheets_Get_X_Y_SpaceWidth() As Double

        Select Case BalloonSide

            Case StringLookup.GetString(-703983114), StringLookup.GetString(-703966394) : f_Draw_Sheets_Get_X_Y_SpaceWidth = m_GridY

            Case StringLookup.GetString(-703966343), StringLookup.GetString(-703983167) : f_Draw_Sheets_Get_X_Y_SpaceWidth = m_GridX

            Case Else

                If m_GridX <= m_GridY Then
                    f_Draw_Sheets_Get_X_Y_SpaceWidth = m_GridX
                Else
                    f_Draw_Sheets_Get_X_Y_SpaceWidth = m_GridY
                End If

        End Select

    End Function

#Region " Sheet - Draw - Add Balloons,,, "

    ''' <summary>
    ''' Creates one balloon for a parts-list row: attach intent, then outside position, then the
    ''' leader, then the value set. It returns False when no intent or position is found. It also
    ''' returns False when the value-set step fails, but in that case the balloon has already been
    ''' added.
    ''' </summary>
    Private Function f_Draw_Balloon_Insert_Balloon(oTSheet As Sheet, oPList As PartsList, oRow As PartsListRow, View As DrawingView, oValSet As Boolean) As Boolean

        Dim oIntent As GeometryIntent = f_Get_balloonGeometryIntent(oRow, View)

        If oIntent Is Nothing Then
            Return False
        End If

        ' This call also stores m_BalloonDirection, which f_Balloon_Set_ValueSet reads further
        ' down.
        Dim oPos As Point2d = f_Get_Balloon_Position(oIntent.PointOnSheet, View)

        If oPos Is Nothing Then
            Return False
        End If

        ' The leader runs from the balloon's place outside the view to the intent on the
        ' component's edge.
        Dim oLeaderPoints As ObjectCollection = GuiFactory.f_OBJColl_Create_New_OBJColl()
        oLeaderPoints.Add(oPos)
        oLeaderPoints.Add(oIntent)

        ' The balloon is created at the parts list's own level.
        Dim oBalloon As Balloon = View.Parent.Balloons.Add(oLeaderPoints, , oPList.Level)

        ' Errors while writing the value set are swallowed; the balloon stays in place and False
        ' is returned.
        Try
            Return f_Balloon_Set_ValueSet(oTSheet, oRow, oBalloon, oValSet)
        Catch
            Err.Clear()
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Works on a copy of the attach point so the intent's own point is left as it is. The
    ''' coordinate across the chosen side is pulled 20% toward the view centre. The other coordinate
    ''' is set BalloonOffset beyond that edge.
    ''' </summary>
    Private Function f_Get_Balloon_Position(oPoint As Point2d, View As DrawingView) As Point2d

        Dim oPos As Point2d = oPoint.Copy
        Dim oFactor As Double = 0.8

        m_BalloonDirection = Nothing
        m_BalloonDirection = f_Get_BalloonLableDirection(oPoint, View)

        Select Case m_BalloonDirection

            Case StringLookup.GetString(-703983114)
                oPos.Y = View.Top + BalloonOffset
                ' Example: view centre X 10, attach X 15, offset 2, top edge 8 gives the balloon X
                ' 10 + 5 × 0.8 = 14 and Y 10.
                oPos.X = View.Center.X + (oPoint.X - View.Center.X) * oFactor

            Case StringLookup.GetString(-703966394)
                oPos.Y = View.Top - View.Height - BalloonOffset
                oPos.X = View.Center.X + (oPoint.X - View.Center.X) * oFactor

            Case StringLookup.GetString(-703983167)
                oPos.X = View.Left - BalloonOffset
                oPos.Y = View.Center.Y + (oPoint.Y - View.Center.Y) * oFactor

            Case StringLookup.GetString(-703966343)
                oPos.X = View.Left + View.Width + BalloonOffset
                oPos.Y = View.Center.Y + (oPoint.Y - View.Center.Y) * oFactor

            ' The fallback key from f_Get_BalloonLableDirection has no side, so no position is
            ' given and no balloon is made for that row.
            Case StringLookup.GetString(-703966368)
                Return Nothing

        End Select

        Return oPos

    End Function

    ''' <summary>
    ''' Sets the cached view type back to 0, so f_Get_BOMViewType works it out again unless 0 is one
    ''' of its two accepted types.
    ''' </summary>
    Private Function f_Reset_BOMViewType() As Boolean
        m_BOMViewType = CType(0, BOMViewTypeEnum)
        Return True
    End Function

    ''' <summary>
    ''' Writes an item-number override into a newly made balloon. It first returns False for the
    ''' m_PLLevels(3) level, and for the m_PLLevels(1) level unless all levels were asked for. It
    ''' also returns False when the sheet's front view does not show an assembly.
    ''' </summary>
    Private Function f_Balloon_Set_ValueSet(oTSheet As Sheet, oRow As PartsListRow, oBalloon As Balloon, oValSet As Boolean) As Boolean

        If m_PLLevel = m_PLLevels(3) Then
            Return False
        ElseIf m_PLLevel = m_PLLevels(1) And Not m_AllLevels Then
            Return False
        End If

        Dim oDBRow As DrawingBOMRow
        Dim oDirection As BalloonDirectionEnum

        Dim oFrontView As DrawingView = GuiFactory.f_Drawing_Sheets_Front_View(oTSheet)

        If oFrontView Is Nothing Then
            Return False
        End If

        Dim oAsmDoc As Document = CType(oFrontView.ReferencedFile.ReferencedDocument, Document)

        If oAsmDoc.DocumentType <> DocumentTypeEnum.kAssemblyDocumentObject Then
            Return False
        End If

        ' The row's first referenced drawing BOM row stands for the whole parts-list row.
        oDBRow = CType(oRow.ReferencedRows(1), DrawingBOMRow)
        Dim oBrow As BOMRow = oDBRow.BOMRow

        ' For an expanded row with no visible child, the row is added as a value set. Then the
        ' first value set in the collection, which precedes the one just added, is deleted, so the
        ' balloon keeps only the added row.
        If oRow.Expanded And Not f_BalloonedIsItVisible(oBrow, oRow) Then
            oBalloon.BalloonValueSets.Add(oDBRow)
            oBalloon.BalloonValueSets(1).Delete()
            Return True
        ElseIf Not oValSet Then
            Return False
        End If

        Dim oRowDoc As Document = CType(oBrow.ComponentDefinitions(1).Document, Document)

        m_ItemNumber = String.Empty
        ' Looks up the number in the caller's tuple list for the row's component document under
        ' this assembly. An empty result means no override.
        m_ItemNumber = f_Get_BOM_ItemNumber_from_Doc_on_Same_BomRow_Level(oRowDoc, oAsmDoc)

        If m_ItemNumber Is String.Empty Then
            Return False
        End If

        ' Only the above and below directions force a placement direction value; left, right and
        ' automatic keep the balloon's current direction.
        If m_BalloonDirection = StringLookup.GetString(-703983114) Then
            oDirection = CType(48385, BalloonDirectionEnum)
        ElseIf m_BalloonDirection = StringLookup.GetString(-703966394) Then
            oDirection = CType(48386, BalloonDirectionEnum)
        Else
            oDirection = oBalloon.PlacementDirection
        End If

        Dim oValueSet As BalloonValueSet

        ' If adding the value set or setting its override fails, the balloon is left without an
        ' override and False is returned.
        Try
            oValueSet = oBalloon.BalloonValueSets.Add(oDBRow)
            oValueSet.OverrideValue = m_ItemNumber
        Catch
            Err.Clear()
            Return False
        End Try

        ' The direction is set through the value set's parent, which is the balloon itself.
        Try
            oValueSet.Parent.PlacementDirection = oDirection
            Return True
        Catch
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Reports whether the row's BOM row has a parent whose late-bound property equals object type
    ''' 100674816. This is the same check used in the tuple lookups. Any error counts as False.
    ''' </summary>
    Private Function is_there_Special_PartsListRow(PLRow As PartsListRow) As Boolean

        Try
            If CallByName(CType(PLRow.ReferencedRows(1), DrawingBOMRow).BOMRow.Parent, StringLookup.GetString(-703981619), CallType.Get) = CType(100674816, ObjectTypeEnum) Then
                Return True
            End If

        Catch
            Err.Clear()
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Returns True when a child of the BOM row appears as a visible row of the same parts list. A
    ''' row with no children, or any error, gives False.
    ''' </summary>
    Private Function f_BalloonedIsItVisible(oBrow As BOMRow, oRow As PartsListRow) As Boolean

        Try
#Region " IterationBrow and Balloon "

            If oBrow.ChildRows Is Nothing Then
                Return False
            End If

            Dim oItt_PartsListRow As PartsListRow
            Dim oPartsList As PartsList = oRow.Parent

            Dim oChildBrow As BOMRow

            ' For each child row, the table is scanned for its matching row. A match that is
            ' hidden ends the scan for that child, and the next child is tried.
            For Each oChildBrow In oBrow.ChildRows

                For Each oItt_PartsListRow In oPartsList.PartsListRows

                    Dim oBrowPartsList As BOMRow = CType(oItt_PartsListRow.ReferencedRows(1), DrawingBOMRow).BOMRow

                    If oChildBrow Is oBrowPartsList Then

                        If oItt_PartsListRow.Visible = False Then
                            Exit For
                        Else
                            Return True
                        End If

                    End If
                Next

            Next
#End Region
        Catch
            Err.Clear()
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Returns Item1 of the first tuple that meets four tests. Its Item3 has object type 50332160
    ''' and is the same document as oBOMRowDef. Its Item5 passes the 100674816 parent-type check.
    ''' Item5's first component definition document is the same as oRow. When no tuple matches, it
    ''' returns an empty string.
    ''' </summary>
    Private Function f_Get_BOM_ItemNumber_from_Doc_on_Same_BomRow_Level(oBOMRowDef As Document, oRow As Document) As String

        For Each oTupleData In m_TuplesBOMList

            If oTupleData.Item3.Type = CType(50332160, ObjectTypeEnum) Then

                If GuiFactory.f_is_the_Same_Doc(oTupleData.Item3, oBOMRowDef) = True Then

                    If CallByName(oTupleData.Item5, StringLookup.GetString(-703981619), CallType.Get) = CType(100674816, ObjectTypeEnum) Then

                        Dim oTmpsTupleData3 As Document = CType(CType(oTupleData.Item5, BOMRow).ComponentDefinitions(1).Document, Document)

                        If GuiFactory.f_is_the_Same_Doc(oTmpsTupleData3, oRow) = True Then

                            Return oTupleData.Item1

                        End If

                    End If
                End If

            End If

        Next

        Return String.Empty
    End Function

    ''' <summary>
    ''' Returns the first row whose first component definition document is the same object as oDoc,
    ''' compared by reference, or Nothing.
    ''' </summary>
    Private Function f_BOMRows_Find_Row_of_Doc(oRows As BOMRowsEnumerator, oDoc As Document) As BOMRow

        For Each oBrow As BOMRow In oRows

            If oBrow.ComponentDefinitions(1).Document Is oDoc Then
                Return oBrow
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Uses the cached type when it is already structured or parts-only; otherwise it derives one
    ''' from the current parts-list level.
    ''' </summary>
    Private Function f_Get_BOMViewType(oBOM As BOM) As BOMViewTypeEnum

        If m_BOMViewType = BOMViewTypeEnum.kStructuredBOMViewType Or m_BOMViewType = BOMViewTypeEnum.kPartsOnlyBOMViewType Then
            Return m_BOMViewType
        Else
            Return f_BOM_Prepare_ViewType(m_PLLevel, oBOM)
        End If

    End Function

    ''' <summary>
    ''' Switches the BOM to match the level. Entry 2 turns first-level-only off and entry 1 turns it
    ''' on, both giving the structured type. Entry 3 enables the parts-only view. Other levels and
    ''' errors give 0.
    ''' </summary>
    Private Function f_BOM_Prepare_ViewType(sLevel As String, oBOM As BOM) As BOMViewTypeEnum

        Try
            Select Case sLevel
                Case m_PLLevels(2)
                    If oBOM.StructuredViewFirstLevelOnly Then
                        GuiFactory.f_BOM_StructuredViewFirstLevelOnly(oBOM, False, False)
                    End If
                    Return BOMViewTypeEnum.kStructuredBOMViewType

                Case m_PLLevels(1)
                    If Not oBOM.StructuredViewFirstLevelOnly Then
                        GuiFactory.f_BOM_StructuredViewFirstLevelOnly(oBOM, False, True)
                    End If
                    Return BOMViewTypeEnum.kStructuredBOMViewType

                Case m_PLLevels(3)
                    If Not oBOM.PartsOnlyViewEnabled Then
                        GuiFactory.f_BOM_PartsOnlyViewEnabled(oBOM, False, True)
                    End If
                    Return BOMViewTypeEnum.kPartsOnlyBOMViewType
            End Select
        Catch
            Err.Clear()
        End Try

        Return CType(0, BOMViewTypeEnum)

    End Function

    ''' <summary>
    ''' Returns the first view of the BOM whose type matches, or Nothing.
    ''' </summary>
    Private Function f_BOM_Get_BOMView(oBOM As BOM, oViewType As BOMViewTypeEnum) As BOMView

        For Each oBOMView As BOMView In oBOM.BOMViews
            If oBOMView.ViewType = oViewType Then
                Return oBOMView
            End If
        Next

        Return Nothing

    End Function

    ''' <summary>
    ''' Resolves the parts-list row's document through GuiFactory, then searches the given BOM row's
    ''' children for it.
    ''' </summary>
    Private Function f_BOMRow_Get_ItemNumber_of_PLRow(oBrow As BOMRow, oRow As PartsListRow) As String

        Dim oDoc As Document = GuiFactory.f_Draw_PL_Row_Ref_Doc(oRow)

        Return f_BOMRow_Get_ItemNumber_of_Doc(oBrow, oDoc)

    End Function

    ''' <summary>
    ''' Only the direct children are searched, not deeper levels; a hit returns that child's item
    ''' number, and a miss returns an empty string.
    ''' </summary>
    Private Function f_BOMRow_Get_ItemNumber_of_Doc(oParentBrow As BOMRow, oDoc As Document) As String

        For Each oBrow As BOMRow In oParentBrow.ChildRows

            If oBrow.ComponentDefinitions(1).Document Is oDoc Then
                Return oBrow.ItemNumber
            End If
        Next

        Return String.Empty
    End Function

    ''' <summary>
    ''' Overload with the arguments swapped; it forwards to the point-first version.
    ''' </summary>
    Private Function f_Get_BalloonLableDirection(View As DrawingView, oPos As Point2d) As String
        Return f_Get_BalloonLableDirection(oPos, View)
    End Function

    ''' <summary>
    ''' BalloonSide wins whenever it is a fixed side. In automatic mode, the angle from the view
    ''' centre to the point is compared with the angle to the view's top-right corner. That picks
    ''' the side whose edge the point faces.
    ''' </summary>
    Private Function f_Get_BalloonLableDirection(oPos As Point2d, View As DrawingView) As String

        ' Example: width 20, height 10 gives a corner angle of 0.464 rad. A point 2 right of and 5
        ' above the centre has angle 1.19 rad, which lies between 0.464 and π − 0.464, so it gets
        ' the above key.
        Dim oH_V As Double = Math.Atan2(View.Height, View.Width)
        Dim oPos_point As Double = Math.Atan2(oPos.Y - View.Center.Y, oPos.X - View.Center.X)

        If BalloonSide <> StringLookup.GetString(-703966355) Then
            f_Get_BalloonLableDirection = BalloonSide
        ElseIf oPos_point < oH_V AndAlso oPos_point > -oH_V Then
            f_Get_BalloonLableDirection = StringLookup.GetString(-703966343)
        ElseIf oPos_point > oH_V AndAlso oPos_point < Math.PI - oH_V Then
            f_Get_BalloonLableDirection = StringLookup.GetString(-703983114)
        ElseIf oPos_point > Math.PI - oH_V Or oPos_point < -Math.PI + oH_V Then
            f_Get_BalloonLableDirection = StringLookup.GetString(-703983167)
        ElseIf oPos_point > -Math.PI + oH_V AndAlso oPos_point < -oH_V Then
            f_Get_BalloonLableDirection = StringLookup.GetString(-703966394)
        Else
            ' Reached only when the angle falls exactly on a corner diagonal; this key makes
            ' f_Get_Balloon_Position return Nothing.
            f_Get_BalloonLableDirection = StringLookup.GetString(-703966368)
        End If
    End Function

    ''' <summary>
    ''' Finds where a row's leader should attach in this view. It gathers the row's component
    ''' occurrences and their visible curves, picks the best-scoring segment and makes an intent on
    ''' it. It returns Nothing at any empty step.
    ''' </summary>
    Private Function f_Get_balloonGeometryIntent(oRow As PartsListRow, View As DrawingView) As GeometryIntent

        Dim oBrow As BOMRow = CType(oRow.ReferencedRows(1), DrawingBOMRow).BOMRow

        If oBrow Is Nothing Then
            Return Nothing
        End If

#Region " Get BOMRow's DrawingCurves.."

        Dim i_oCCs As Object

        ' When the row's ComponentOccurrences property throws, the occurrences are taken from the
        ' caller's tuple list instead.
        Try
            i_oCCs = oBrow.ComponentOccurrences
        Catch
            i_oCCs = Gfm_BOMRowComp_oCCs_AssemblyOnly(oBrow)
        End Try

        If i_oCCs Is Nothing Then
            Return Nothing
        End If

        Dim oDrawingCurves As List(Of DrawingCurve) = f_Get_DrawingCurves(i_oCCs, View, oBrow)

        If oDrawingCurves Is Nothing OrElse oDrawingCurves.Count < 1 Then
            Return Nothing
        End If

#End Region

        'Find Longest DrawingCurves...
        Return f_Create_GeometryIntent_OnDrawingCurveSegment(f_Get_LargestDrawingCurveSegment(oDrawingCurves))

    End Function

    ''' <summary>
    ''' Returns Item4 of the first tuple whose Item3 is the row's referenced document and whose
    ''' Item2 lies under the same parent assembly as this row. It returns Nothing if either document
    ''' cannot be found or no tuple matches.
    ''' </summary>
    Private Function Gfm_BOMRowComp_oCCs_AssemblyOnly(ByVal oBOMRow As BOMRow) As Object

        Dim oTupleData As Tuple(Of String, BOMRow, Document, Object, Object)
        Dim oDocRefFile As Document = GuiFactory.f_Assembly_BOM_BOMRow_REFDoc(oBOMRow, False)
        Dim oBOMRow_ref_Sub_Parent_Assembly_Doc As AssemblyDocument = GuiFactory.f_Assembly_BOM_Get_Parent_Assembly_of_BOMRow(oBOMRow)

        If (oDocRefFile Is Nothing) Or (oBOMRow_ref_Sub_Parent_Assembly_Doc Is Nothing) Then
            Return Nothing
        End If

        For Each oTupleData In m_TuplesBOMList

            If GuiFactory.f_is_the_Same_Doc(oDocRefFile, oTupleData.Item3) = True Then

                Dim oTupleData_Ref_Sub_Parent_Assembly_Doc As AssemblyDocument = GuiFactory.f_Assembly_BOM_Get_Parent_Assembly_of_BOMRow(oTupleData.Item2)

                If oTupleData_Ref_Sub_Parent_Assembly_Doc Is Nothing = False Then
                    If GuiFactory.f_is_the_Same_Doc(oTupleData_Ref_Sub_Parent_Assembly_Doc, oBOMRow_ref_Sub_Parent_Assembly_Doc) = True Then

                        Return oTupleData.Item4

                    End If
                End If
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Reference match on Item3 against the row's first component definition document. A hit is
    ''' stored in m_FoundTuple. Each miss adds to m_TupleCount, which nothing in this module resets.
    ''' </summary>
    Private Function f_BOMRow_in_BOMTupleDoc_List(oRowDef As BOMRow) As Boolean

        For Each oTupleData In m_TuplesBOMList

            If oTupleData.Item3 Is oRowDef.ComponentDefinitions(1).Document Then

                m_FoundTuple = oTupleData
                Return True
            End If
            m_TupleCount = m_TupleCount + 1
        Next

        Return False

    End Function

#Region " DrawingCurve Longest "

    ''' <summary>
    ''' Collects the distinct curves of the given occurrences that this view draws. Any curve whose
    ''' first segment is hidden is left out. An error on one occurrence skips only that occurrence.
    ''' </summary>
    Private Function f_Get_DrawingCurves(oCCS As Object, View As DrawingView, oBrow As BOMRow) As List(Of DrawingCurve)
        Dim oDrawingCurves As New List(Of DrawingCurve)
        Try
            For Each oCCo As Object In oCCS
                Try

                    ' Occurrences for which this late-bound property is True are passed over.
                    If Not CallByName(oCCo, StringLookup.GetString(-703977213), CallType.Get) Then

                        Dim i_oCCs As Object
                        Dim oMainRow As BOMRow
                        Dim o_Occs As Object = Nothing

                        ' For a row nested under another row, and only while m_DrawCount is zero,
                        ' the occurrence is swapped for the one found by GetOCC through the parent
                        ' row. If the top row cannot be found, the whole method gives Nothing,
                        ' which the caller treats as no curves.
                        If f_Draw_bl_CheckChildsRow(oBrow) And m_DrawCount = 0 Then
                            oMainRow = GuiFactory.f_BOM_BOMRow_TopMainBOMRowOfChildBOMRow(oBrow)
                            If oMainRow Is Nothing Then
                                Return Nothing
                            End If
                            Dim M_Occs = GuiFactory.f_BOM_BOMRowComp_oCCs(oMainRow, Nothing)

                            'Get sub   (Sub level)
                            GetOCC(oBrow, oCCo, o_Occs)
                            i_oCCs = o_Occs
                        Else

                            i_oCCs = oCCo
                        End If

                        If i_oCCs Is Nothing Then
                            Continue For
                        End If

                        Try
                            ' View.DrawingCurves takes the occurrence and returns only the curves
                            ' drawn for it in this view.
                            For Each oCurve As DrawingCurve In View.DrawingCurves(i_oCCs)

                                If (Not oDrawingCurves.Contains(oCurve)) And (oCurve.Segments(1).HiddenLine = False) Then
                                    oDrawingCurves.Add(oCurve)
                                End If

                            Next
                        Catch
                            Err.Clear()
                        End Try
                    End If

                Catch
                End Try
            Next
        Catch
        End Try

        Return oDrawingCurves

    End Function

    ''' <summary>
    ''' Finds the parent row's occurrence for oOcc. The match is returned through oOcc2 when the
    ''' parent's child rows contain oOcc. If not, the parent's first occurrence's sub-occurrences
    ''' are searched by display name. Nothing is returned when the parent has no occurrences or
    ''' oOcc's document is missing or fails the range-box check.
    ''' </summary>
    Private Function GetOCC(ByVal oBOMRows As BOMRow, oOcc As Object, ByRef oOcc2 As Object) As Object

        Dim oParentRow As BOMRow = oBOMRows.Parent
        Dim oCRowVekt As Object = GuiFactory.f_BOM_BOMRowComp_oCCs(oParentRow, Nothing)

        If oCRowVekt Is Nothing Then
            Return Nothing
        End If

#Region " Apre Beillesztes "

        Dim oRefDoc As Document = GuiFactory.f_Assembly_OCCS_OCC_REF_Doc(oOcc)

        If oRefDoc Is Nothing Then
            GetOCC = Nothing
            Exit Function
        Else
            If GuiFactory.f_Document_RangeBox_HasValues(oRefDoc, 3) = False Then
                GetOCC = Nothing
                Exit Function
            End If
        End If

#End Region

        ' The child search does not depend on oCompOcc, so a hit always comes on the first pass;
        ' oOcc2 then gets the parent's first occurrence.
        For Each oCompOcc As Object In oCRowVekt
            If GuiFactory.f_BOM_CheckChildsRow(oParentRow) = True Then
                Dim oOcc4 = MasterOccToOcc(oParentRow.ChildRows, oOcc)
                If oOcc4 Is Nothing Then
                Else
                    oOcc2 = oCompOcc
                    GetOCC = oOcc4

                    Exit Function
                End If
            End If
        Next

        ' This fallback returns the matching sub-occurrence, but it leaves oOcc2 unchanged.
        For Each oCOccSub As ComponentOccurrenceProxy In oParentRow.ComponentOccurrences(1).SubOccurrences

            If CallByName(oOcc, StringLookup.GetString(-703966457), CallType.Get) = oCOccSub._DisplayName Then
                GetOCC = oCOccSub

                Exit Function
            End If

        Next

        GetOCC = Nothing
    End Function

    ''' <summary>
    ''' Depth-first search through child rows and their children for an occurrence that is the same
    ''' object as oOcC; it returns the first hit, or Nothing.
    ''' </summary>
    Private Function MasterOccToOcc(ByVal oBOMRowChildRows As BOMRowsEnumerator, oOcC As Object) As Object

        For Each oChildBrow As BOMRow In oBOMRowChildRows

            Dim oChildCompOccs As Object = GuiFactory.f_BOM_BOMRowComp_oCCs(oChildBrow, Nothing)

            If oChildCompOccs Is Nothing = False Then
                For Each oCOccs As Object In oChildCompOccs
                    If oOcC Is oCOccs Then
                        MasterOccToOcc = oCOccs
                        Exit Function
                    End If
                Next
                If GuiFactory.f_BOM_CheckChildsRow(oChildBrow) = True Then
                    Dim oSubOcc As Object = MasterOccToOcc(oChildBrow.ChildRows, oOcC)
                    If oSubOcc IsNot Nothing Then
                        MasterOccToOcc = oSubOcc
                        Exit Function
                    End If
                End If
            End If
        Next
        MasterOccToOcc = Nothing
    End Function

    ''' <summary>
    ''' Reads a late-bound property of the row's parent. It returns True only when that value equals
    ''' object type 100674816, and False for 100674304 or any other value.
    ''' </summary>
    Private Function f_Draw_bl_CheckChildsRow(ByVal oBRow As BOMRow) As Boolean

        Dim Parent_Row_Type As Object = oBRow.Parent

        If CallByName(Parent_Row_Type, StringLookup.GetString(-703979999), CallType.Get) = CType(100674304, ObjectTypeEnum) Then
            Return False
        ElseIf CallByName(Parent_Row_Type, StringLookup.GetString(-703979999), CallType.Get) = CType(100674816, ObjectTypeEnum) Then
            Return True
        End If

        Return False

    End Function

#Region " f_Get_LargestDrawingCurveSegment "

    ''' <summary>
    ''' Keeps the segment whose score is strictly highest across all curves. Curves that throw are
    ''' skipped, and Nothing comes back when no segment scores above zero.
    ''' </summary>
    Private Function f_Get_LargestDrawingCurveSegment(oCurves As List(Of DrawingCurve)) As DrawingCurveSegment
        'Finds the segment with the highest density over all curves.
        Dim maxDensity As Double = 0
        Dim bestSegment As DrawingCurveSegment = Nothing

        For Each oDrawingCurve As DrawingCurve In oCurves
            Dim oSegment As DrawingCurveSegment
            Dim dDensity As Double
            Try
                oSegment = f_Get_Longest_DrawingCurve_Segments_on_Plane(oDrawingCurve, dDensity)

                If dDensity > maxDensity Then
                    bestSegment = oSegment
                    maxDensity = dDensity
                End If
            Catch
                Err.Clear()
            End Try
        Next

        Return bestSegment

    End Function

    ''' <summary>
    ''' Scores each visible segment as its length divided by (average distance to the view edge ×
    ''' the smallest distance squared). Long segments close to the balloon edge win. The smallest
    ''' distance is carried across this curve's segments, not reset for each one.
    ''' </summary>
    Private Function f_Get_Longest_DrawingCurve_Segments_on_Plane(oDrawingCurve As DrawingCurve, ByRef oDensity As Double) As DrawingCurveSegment

        Dim oLargestDrawingCurveSegment As DrawingCurveSegment = Nothing
        Dim oParamPoints As List(Of Point2d)
        Dim oCalcDensity As Double
        Dim oMinDistance As Double
        Dim oSegmentLength As Double
        Dim oSumDist As Double
        Dim oDist As Double
        Dim oAvgDist As Double

        oDensity = 0
        oMinDistance = Double.PositiveInfinity

        For Each oDrawingCurveSegment As DrawingCurveSegment In oDrawingCurve.Segments
            Try
                If oDrawingCurveSegment.HiddenLine = False Then

                    oSegmentLength = f_Get_Length_of_DrawingCurveSegment(oDrawingCurveSegment)
                    oParamPoints = f_Get_Distances_of_Points_To_ViewPlaneLine(oDrawingCurveSegment, 10)

                    If oParamPoints.Count < 1 Then
                        Continue For
                    End If

                    oSumDist = 0

                    For Each oParamPoint As Point2d In oParamPoints

                        oDist = f_Get_Length_of_Point_and_corelated_ProjectLine_on_Plane(oParamPoint, oDrawingCurve.Parent)

                        If oDist < oMinDistance Then
                            oMinDistance = oDist
                        End If

                        oSumDist += oDist

                    Next

                    oAvgDist = oSumDist / oParamPoints.Count

                    ' Example: length 4, average distance 2 and smallest distance 1 give 4 / (2 ×
                    ' 1²) = 2. If the smallest distance halves to 0.5, the score rises to 8.
                    oCalcDensity = (oSegmentLength / (oAvgDist * (Math.Pow(oMinDistance, 2))))
                    ' Curves of edge type 82694 have their score cut to a tenth, so they rarely
                    ' win against other edges.
                    If oDrawingCurve.EdgeType = CType(82694, CurveEdgeTypeEnum) Then
                        oCalcDensity = oCalcDensity / 10
                    End If

                    If oCalcDensity > oDensity Then
                        oLargestDrawingCurveSegment = oDrawingCurveSegment
                        oDensity = oCalcDensity
                    End If
                End If
            Catch

            End Try
        Next

        Return oLargestDrawingCurveSegment

    End Function

    ''' <summary>
    ''' Samples the segment at evenly spaced parameters from start to end inclusive. With 10 steps
    ''' that makes 11 points, each (end − start) / 10 apart. A point that fails to evaluate is left
    ''' out.
    ''' </summary>
    Private Function f_Get_Distances_of_Points_To_ViewPlaneLine(oDrawingCurveSegment As DrawingCurveSegment, oMAXParamSteps As Integer) As List(Of Point2d)
        'Get n Points of a segment

        Dim oParamPointsList As New List(Of Point2d)
        Dim oStartParam As Double
        Dim oEndParam As Double

        Call CType(CallByName(oDrawingCurveSegment.Geometry, StringLookup.GetString(-703976069), CallType.Get), Curve2dEvaluator).GetParamExtents(oStartParam, oEndParam)

        Dim oStepParam As Integer
        Dim oTmpsTupleData4P() As Double

        For oStepParam = 0 To oMAXParamSteps
            Try
                oTmpsTupleData4P = New Double(1) {}
                Call CType(CallByName(oDrawingCurveSegment.Geometry, StringLookup.GetString(-703976069), CallType.Get), Curve2dEvaluator).GetPointAtParam(New Double() {oStartParam + oStepParam * (oEndParam - oStartParam) / oMAXParamSteps}, oTmpsTupleData4P)
                oParamPointsList.Add(GuiFactory.f_Points_CreatePoint2D(oTmpsTupleData4P(0), oTmpsTupleData4P(1)))
            Catch
                Err.Clear()
            End Try
        Next

        Return oParamPointsList
    End Function

    ''' <summary>
    ''' A fixed side measures the distance to that edge line only. The automatic side sorts the four
    ''' edge distances and takes the smallest. The View argument is not read.
    ''' </summary>
    Private Function f_Get_Length_of_Point_and_corelated_ProjectLine_on_Plane(oPoint As Point2d, View As DrawingView) As Double

        Select Case BalloonSide

            Case StringLookup.GetString(-703983114) : Return TopLine.DistanceTo(oPoint)

            Case StringLookup.GetString(-703966394) : Return BottomLine.DistanceTo(oPoint)

            Case StringLookup.GetString(-703966343) : Return RightLine.DistanceTo(oPoint)

            Case StringLookup.GetString(-703983167) : Return LeftLine.DistanceTo(oPoint)

            Case Else

                Dim oDist() As Double = {TopLine.DistanceTo(oPoint), BottomLine.DistanceTo(oPoint), LeftLine.DistanceTo(oPoint), RightLine.DistanceTo(oPoint)}

                'Find the smallest 
                Array.Sort(oDist)
                Return oDist(0)
        End Select

    End Function

    ''' <summary>
    ''' For geometry type 5250 the straight distance between the end points is used; every other
    ''' type is measured along the curve by its evaluator.
    ''' </summary>
    Private Function f_Get_Length_of_DrawingCurveSegment(oCurvSegment As DrawingCurveSegment) As Double

        If oCurvSegment.GeometryType = CType(5250, Curve2dTypeEnum) Then
            Return oCurvSegment.EndPoint.DistanceTo(oCurvSegment.StartPoint)
        End If

        Return f_Get_Length_of_CurveEvaluator2d(CType(CallByName(oCurvSegment.Geometry, StringLookup.GetString(-703976069), CallType.Get), Curve2dEvaluator))

    End Function

    ''' <summary>
    ''' Gets the total arc length, then the parameter at half that length from the start, then the
    ''' point there. So the midpoint is by length, not by parameter.
    ''' </summary>
    Private Function f_Get_Longest_Curv_MidPoint(oCurvSegment As DrawingCurveSegment) As Point2d

        Dim oCurveEv As Curve2dEvaluator = CType(CallByName(oCurvSegment.Geometry, StringLookup.GetString(-703976069), CallType.Get), Curve2dEvaluator)

        Dim oStartParam As Double
        Dim oEndParam As Double
        Dim oHalfParam(0) As Double
        Dim oMiddlePoint_of_segment(1) As Double

        oCurveEv.GetParamExtents(oStartParam, oEndParam)

        Dim oHalfParamLength As Double
        oCurveEv.GetLengthAtParam(oStartParam, oEndParam, oHalfParamLength)
        oCurveEv.GetParamAtLength(oStartParam, oHalfParamLength / 2, oHalfParam(0))
        oCurveEv.GetPointAtParam(oHalfParam, oMiddlePoint_of_segment)

        Return GuiFactory.f_Points_CreatePoint2D(oMiddlePoint_of_segment(0), oMiddlePoint_of_segment(1))

    End Function

    ''' <summary>
    ''' Full arc length between the evaluator's start and end parameters.
    ''' </summary>
    Private Function f_Get_Length_of_CurveEvaluator2d(oCurveEv As Curve2dEvaluator) As Double

        Dim oStartParam_of_segment As Double
        Dim oEndParam_of_segment As Double

        oCurveEv.GetParamExtents(oStartParam_of_segment, oEndParam_of_segment)

        Dim oHalfParamLength As Double
        oCurveEv.GetLengthAtParam(oStartParam_of_segment, oEndParam_of_segment, oHalfParamLength)

        Return oHalfParamLength

    End Function

    ''' <summary>
    ''' Builds the leader attach intent on the chosen segment's curve. Geometry types 5252 and 5254
    ''' get a fixed point intent picked by the direction of a point read from their geometry. Any
    ''' other type, or a direction with no case, attaches at the segment's midpoint by length.
    ''' </summary>
    Private Function f_Create_GeometryIntent_OnDrawingCurveSegment(oCurvSegment As DrawingCurveSegment) As GeometryIntent

        If oCurvSegment Is Nothing Then
            Return Nothing
        End If

        ' Goes up three parent levels, segment to curve to view to sheet, to get the sheet the
        ' intent is built on.
        Dim oDrawing As Sheet = oCurvSegment.Parent.Parent.Parent

        If oCurvSegment.GeometryType = CType(5252, Curve2dTypeEnum) Or oCurvSegment.GeometryType = CType(5254, Curve2dTypeEnum) Then

            Select Case f_Get_BalloonLableDirection(CType(CallByName(oCurvSegment.Geometry, StringLookup.GetString(-703976133), CallType.Get), Point2d), oCurvSegment.Parent.Parent)

                Case StringLookup.GetString(-703983114) : Return GuiFactory.f_Sheet_GeometryIntent_CreateGeometryIntent(oDrawing, oCurvSegment.Parent, CType(57863, PointIntentEnum))

                Case StringLookup.GetString(-703966394) : Return GuiFactory.f_Sheet_GeometryIntent_CreateGeometryIntent(oDrawing, oCurvSegment.Parent, CType(57864, PointIntentEnum))

                Case StringLookup.GetString(-703983167) : Return GuiFactory.f_Sheet_GeometryIntent_CreateGeometryIntent(oDrawing, oCurvSegment.Parent, CType(57861, PointIntentEnum))

                Case StringLookup.GetString(-703966343) : Return GuiFactory.f_Sheet_GeometryIntent_CreateGeometryIntent(oDrawing, oCurvSegment.Parent, CType(57862, PointIntentEnum))

                Case StringLookup.GetString(-703966368) : Return GuiFactory.f_Sheet_GeometryIntent_CreateGeometryIntent(oDrawing, oCurvSegment.Parent, CType(57860, PointIntentEnum))

            End Select

        End If

        Return GuiFactory.f_Sheet_GeometryIntent_CreateGeometryIntent(oDrawing, oCurvSegment.Parent, f_Get_Longest_Curv_MidPoint(oCurvSegment))

    End Function

#End Region

#End Region

#End Region

    ''' <summary>
    ''' Runs up to 11 passes of the leader-crossing check over every balloon on the sheet. It stops
    ''' after the first pass in which no pair had to be swapped.
    ''' </summary>
    Friend Sub S_Balloons_ReArrage_Balloons(ByRef oTSheet As Sheet)

        Dim oLoopCount As Integer

        If f_InitiateTg() = True Then

            Dim oBalloonCount As Integer
            Dim oColTest As Boolean
            Dim oMaxLoops As Integer = 10

            For oLoopCount = 0 To oMaxLoops

                oColTest = False
                oBalloonCount = 1

                Dim oTotalCount As Integer = oTSheet.Balloons.Count

                For Each oBalloon As Balloon In oTSheet.Balloons

                    GuiFactory.f_StatusBar(StringLookup.GetString(-703966264) & CStr(oBalloonCount) & StringLookup.GetString(-703971977) & CStr(oTotalCount) & StringLookup.GetString(-703966226) & CStr(oLoopCount) & StringLookup.GetString(-703966235))

                    collision_Check(oBalloon, oColTest, oTSheet)

                    oBalloonCount = oBalloonCount + 1

                Next

                If Not oColTest Then
                    Exit For
                End If

            Next

        End If

    End Sub

    ''' <summary>
    ''' Swaps this balloon's position with any other balloon in the same view whose leader line
    ''' crosses its own. It sets oColTest when a swap happens. A balloon whose leader line cannot be
    ''' built is left untouched.
    ''' </summary>
    Public Sub collision_Check(oBalloon As Balloon, ByRef oColTest As Boolean, oTSheet As Sheet)

        Dim oOtherBalloon As Balloon
        Dim oLines() As LineSegment2d
        Dim oIntersections As ObjectsEnumerator
        Dim oPositions() As Point2d
        Dim oIntersection As Point2d
        Dim oTolerance As Double = 0.0000001

        oIntersections = Nothing
        oIntersection = Nothing
        oOtherBalloon = Nothing
        oLines = New LineSegment2d(1) {}

        Try
            oLines(0) = Nothing
            ' The leader is taken as a straight line from the balloon to its first leaf node.
            oLines(0) = m_TG.CreateLineSegment2d(oBalloon.Position, oBalloon.Leader.AllLeafNodes(1).Position)
        Catch
            Exit Sub
        End Try

        For Each oOtherBalloon In oTSheet.Balloons

            If oOtherBalloon IsNot oBalloon AndAlso oOtherBalloon.ParentView Is oBalloon.ParentView Then

                oLines(1) = Nothing
                oIntersections = Nothing
                oIntersection = Nothing

                Try
                    oLines(1) = m_TG.CreateLineSegment2d(oOtherBalloon.Position, oOtherBalloon.Leader.AllLeafNodes(1).Position)
                Catch
                    Err.Clear()
                    Continue For
                End Try

                Try
                    ' A tolerance of 1e-7 counts only real crossings; a missing result means these
                    ' two leaders do not meet.
                    oIntersections = oLines(0).IntersectWithCurve(oLines(1), oTolerance)

                    If oIntersections Is Nothing Then
                        Continue For
                    End If

                    oIntersection = CType(oIntersections(1), Point2d)
                Catch
                End Try

                If Not IsNothing(oIntersection) Then
                    oPositions = New Point2d(2) {}
                    oPositions(0) = oBalloon.Position
                    oPositions(1) = oOtherBalloon.Position
                    oBalloon.Position = oPositions(1)
                    oOtherBalloon.Position = oPositions(0)
                    oColTest = True
                    ' The line is rebuilt from the new position, so later compares in this loop
                    ' use where the balloon now sits.
                    oLines(0) = m_TG.CreateLineSegment2d(oBalloon.Position, oBalloon.Leader.AllLeafNodes(1).Position)
                End If

            End If

        Next

    End Sub

#Region " Update "

    ''' <summary>
    ''' Rebuilds a sheet's balloons. GuiFactory helpers run first on the sheet balloons and
    ''' hidden-row balloons. If allowed and the parts list shows an assembly, all views are
    ''' ballooned again. Afterwards, override values are refreshed from the tuple list.
    ''' </summary>
    Friend Sub S_Sheet_Balloons_NeedsUpdate(ByRef oTSheet As Sheet, Optional oTempX As Double = 1, Optional oTempY As Double = 1, Optional ByRef oTempMainPartslist As PartsList = Nothing, Optional ByRef oTempTuples_BOM_List As List(Of Tuple(Of String, BOMRow, Document, Object, Object)) = Nothing, Optional oTempAll_Levels As Boolean = False, Optional oTemoDrawCount As Integer = 0, Optional t_AddBaL As Boolean = True, Optional t_addBalloons As Boolean() = Nothing, Optional oCboVal As String() = Nothing)

        If f_InitiateTg() = True Then

            GuiFactory.S_Sheet_Balloons_Delete_Balloons(oTSheet, True)

            Dim oPList As PartsList = GuiFactory.f_Sheet_PartsList_GetPL(oTSheet)

            If oPList Is Nothing = False Then

                GuiFactory.S_Sheets_Balloons_Delete_Hidden_Rows_Balloons(oTSheet, oPList)

                Dim oDoc As Document = GuiFactory.f_PartsList_RefDocument(oPList)

                If oDoc Is Nothing = False Then

                    If f_Sheet_Balloons_NeedsUpdate(oDoc, oTSheet, t_AddBaL) = True Then

                        Dim HiddenPartsListballoonVektor As ObjectCollection = GuiFactory.f_OBJColl_Create_New_OBJColl()

                        ' The collection created just above is replaced by this result. Whether
                        ' the result exists decides both the value-set request passed to the add
                        ' step and the later refresh.
                        HiddenPartsListballoonVektor = GuiFactory.f_Sheets_Balloons_that_has_ValueSet_overridden(oTSheet)
                        Dim oTempAddDrawCount As Boolean

                        If HiddenPartsListballoonVektor Is Nothing Then
                            oTempAddDrawCount = False
                        Else
                            oTempAddDrawCount = True
                        End If

                        S_Sheet_Add_Balloons_to_allViews(oTSheet, oTempX, oTempY, oTempMainPartslist, oTempTuples_BOM_List, oTempAll_Levels, oTemoDrawCount, oTempAddDrawCount, t_addBalloons, oCboVal)

                        If HiddenPartsListballoonVektor Is Nothing = False Then

                            f_ValueSet_Depends_on_BOMRow_Instances(HiddenPartsListballoonVektor, oTSheet, oDoc)

                        End If

                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' True only when the action flag is set and the document is an assembly.
    ''' </summary>
    Private Function f_Sheet_Balloons_NeedsUpdate(ByVal oDoc As Document, ByVal oTSheet As Sheet, ByVal t_Action As Boolean) As Boolean

        If t_Action = True And GuiFactory.f_Is_Doc_an_Assembly(oDoc) Then
            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' For each balloon whose referenced document can be found, its override values are refreshed
    ''' against the parts list's document. The collection argument is not read.
    ''' </summary>
    Private Function f_ValueSet_Depends_on_BOMRow_Instances(HiddenPartsListballoonVektor As ObjectCollection, oTSheet As Sheet, oDoc As Document) As Boolean

        For Each oTSheetBalloon As Balloon In oTSheet.Balloons

            Dim oPaDocRef As Document = GuiFactory.f_Sheet_Balloon_referenced_doc(oTSheetBalloon)

            If oPaDocRef Is Nothing = False Then
                f_Balloon_ValueSet(oTSheetBalloon, oPaDocRef, oDoc)
            End If

        Next

    End Function

    ''' <summary>
    ''' Only value sets with no referenced files are touched. Their override is replaced with the
    ''' looked-up item number when that number is non-empty and differs from the current value.
    ''' </summary>
    Private Function f_Balloon_ValueSet(oTSheetBalloon As Balloon, oBalloonRefDoc As Document, oDoc As Document) As Boolean

        For Each oValueSet As BalloonValueSet In oTSheetBalloon.BalloonValueSets

            If oValueSet.ReferencedFiles Is Nothing Then

                m_ItemNumber = f_Get_BOM_ItemNumber_from_Doc_on_Same_BomRow_Level(oBalloonRefDoc, oDoc)

                If m_ItemNumber IsNot String.Empty And oValueSet.OverrideValue <> m_ItemNumber Then
                    oValueSet.OverrideValue = m_ItemNumber
                End If

                ' Cleared after each value set so a number found for one value set cannot carry
                ' over to the next.
                m_ItemNumber = String.Empty

            End If

        Next

    End Function

    ''' <summary>
    ''' Same lookup as f_Get_BOM_ItemNumber_from_Doc_on_Same_BomRow_Level: it returns Item1 of the
    ''' first matching tuple or an empty string.
    ''' </summary>
    Private Function f_BOMRow_Get_Tuple_of_BOMRow(oBOMRowDef As Document, oRow As Document) As String

        For Each oTupleData In m_TuplesBOMList

            If oTupleData.Item3.Type = CType(50332160, ObjectTypeEnum) Then

                If GuiFactory.f_is_the_Same_Doc(oTupleData.Item3, oBOMRowDef) = True Then

                    If CallByName(oTupleData.Item5, StringLookup.GetString(-703981619), CallType.Get) = CType(100674816, ObjectTypeEnum) Then

                        Dim oTmpsTupleData3 As Document = CType(CType(oTupleData.Item5, BOMRow).ComponentDefinitions(1).Document, Document)

                        If GuiFactory.f_is_the_Same_Doc(oTmpsTupleData3, oRow) = True Then

                            Return oTupleData.Item1

                        End If

                    End If
                End If

            End If

        Next

        Return String.Empty
    End Function

#End Region

#Region " Balloon's Rows Arrange and Collisions Control "

    ''' <summary>
    ''' Sorts the view's balloons into left, right, top and bottom groups by where they sit against
    ''' the view frame. Any group with more than one balloon is then restacked. Balloons inside the
    ''' frame join no group.
    ''' </summary>
    Friend Sub S_Sheet_Balloons_ArrangeBalloonsOnView(ByRef oDView As DrawingView, Optional oBlnHZOffset As Double = 1.5, Optional oBlnVKOffset As Double = 1.5, Optional oTempX As Double = 2, Optional oTempY As Double = 2)

        S_Sheet_Balloons_ArrangeBalloonsOnView_StartVariables(oBlnHZOffset, oBlnVKOffset, oTempX, oTempY)

        Dim oLeft As New List(Of Balloon)
        Dim oRight As New List(Of Balloon)
        Dim oTop As New List(Of Balloon)
        Dim oBottom As New List(Of Balloon)

        Dim oBalloon As Balloon

        For Each oBalloon In oDView.Parent.Balloons
            If oBalloon.ParentView Is oDView Then

                ' Left and right are tested first, so a balloon past a corner counts as a side
                ' balloon, not a top or bottom one.
                If oBalloon.Position.X <= oDView.Left Then
                    oLeft.Add(oBalloon)
                ElseIf oBalloon.Position.X >= oDView.Left + oDView.Width Then
                    oRight.Add(oBalloon)
                ElseIf oBalloon.Position.Y >= oDView.Top Then
                    oTop.Add(oBalloon)
                ElseIf oBalloon.Position.Y <= oDView.Top - oDView.Height Then
                    oBottom.Add(oBalloon)
                End If

            End If
        Next

        If oLeft.Count > 1 Then
            S_Sheet_Balloons_Arrange_Balloons_Vertically(oLeft, oDView)
        End If

        If oRight.Count > 1 Then
            S_Sheet_Balloons_Arrange_Balloons_Vertically(oRight, oDView)
        End If

        If oTop.Count > 1 Then
            S_Sheet_Balloons_Arrange_Balloons_Horizontally(oTop, oDView)
        End If

        If oBottom.Count > 1 Then
            S_Sheet_Balloons_Arrange_Balloons_Horizontally(oBottom, oDView)
        End If

    End Sub

    ''' <summary>
    ''' Stores the spacing and grid values for the restack and makes sure transient geometry is
    ''' cached.
    ''' </summary>
    Private Sub S_Sheet_Balloons_ArrangeBalloonsOnView_StartVariables(oBlnHZOffset As Double, oBlnVKOffset As Double, oTempX As Double, oTempY As Double)

        HorizontalSpacing = oBlnHZOffset
        VerticalSpacing = oBlnVKOffset

        m_GridX = oTempX
        m_GridY = oTempY

        f_InitiateTg()

    End Sub

    ''' <summary>
    ''' Sorts from top to bottom, then pushes apart balloons closer than VerticalSpacing. If the
    ''' stack then reaches more than half a grid beyond the view, the top balloon is moved toward
    ''' centre and every balloon below is restacked at exact spacing.
    ''' </summary>
    Private Sub S_Sheet_Balloons_Arrange_Balloons_Vertically(ByVal oBalloons As List(Of Balloon), oDView As DrawingView)

        oBalloons.Sort(Function(x, y) y.Position.Y.CompareTo(x.Position.Y))

        Dim oLoopCount As Integer

        For oLoopCount = 0 To 1

            If oLoopCount = 0 Then

                f_Sheet_Balloons_Arrange_Balloons_Vertically_ColTest(oBalloons, True)

            ElseIf f_Sheet_Balloons_Arrange_Balloons_Vertically_is_Offset_needed(oBalloons, oDView) = True Then

                ' The shift is the view centre Y minus the middle of the first-to-last line,
                ' rounded to 0.1. Example: centre 5, balloons at 12 and 6 give a middle of 9, so
                ' the shift is −4.
                Dim oNewDist As Double = f_Sheet_Balloons_Arrange_Balloons_Vertically_Find_Offset_Distance(oBalloons, oDView)

                ' A zero shift, from rounding or a failed line, is replaced by HorizontalSpacing,
                ' so the top balloon still moves up by that spacing.
                If oNewDist = 0 Then
                    oNewDist = HorizontalSpacing
                End If

                Dim pnt As Point2d = GuiFactory.f_Points_CreatePoint2D(oBalloons(0).Position.X, oBalloons(0).Position.Y + oNewDist)

                oBalloons(0).Position = pnt
                f_Sheet_Balloons_Arrange_Balloons_Vertically_ColTest(oBalloons, False)

            End If

        Next

    End Sub

    ''' <summary>
    ''' Walks the sorted list in order, so each moved balloon is placed from the already-corrected
    ''' one above it. In test mode only pairs closer than VerticalSpacing move; otherwise every
    ''' balloon is set exactly one spacing below the previous.
    ''' </summary>
    Private Function f_Sheet_Balloons_Arrange_Balloons_Vertically_ColTest(oLst As List(Of Balloon), oTest As Boolean) As Boolean

        'Resolve Balloon Collision
        For index As Integer = 1 To oLst.Count - 1
            ' Example with spacing 1.5: Y values 10, 9.5 and 9 become 10, 8.5 and 7.
            If oLst(index - 1).Position.Y - oLst(index).Position.Y < VerticalSpacing And oTest = True Then
                Call f_Sheet_Balloons_Move_Balloons_ColTest_Vertically(oLst, index)
            End If
            If oTest = False Then
                Call f_Sheet_Balloons_Move_Balloons_ColTest_Vertically(oLst, index)
            End If
        Next
    End Function

    ''' <summary>
    ''' Keeps the X of the balloon above and sets Y one VerticalSpacing lower.
    ''' </summary>
    Private Function f_Sheet_Balloons_Move_Balloons_ColTest_Vertically(oBalloons As List(Of Balloon), oBalloonIndex As Integer) As Boolean
        Dim newPos As Point2d = oBalloons(oBalloonIndex - 1).Position.Copy
        newPos.Y = oBalloons(oBalloonIndex - 1).Position.Y - VerticalSpacing
        oBalloons(oBalloonIndex).Position = newPos
    End Function

    ''' <summary>
    ''' Same pass as the vertical version along X. The list is sorted right to left, so each balloon
    ''' is placed HorizontalSpacing left of the previous one.
    ''' </summary>
    Private Function f_Sheet_Balloons_Arrange_Balloons_Horizontally_ColTest(oLst As List(Of Balloon), oTest As Boolean) As Boolean

        For index As Integer = 1 To oLst.Count - 1
            If oLst(index - 1).Position.X - oLst(index).Position.X < HorizontalSpacing And oTest = True Then
                Call f_Sheet_Balloons_Move_Balloons_Colltest_Horizontal(oLst, index)
            End If
            If oTest = False Then
                Call f_Sheet_Balloons_Move_Balloons_Colltest_Horizontal(oLst, index)
            End If
        Next

    End Function

    ''' <summary>
    ''' Keeps the Y of the previous balloon and sets X one HorizontalSpacing further left.
    ''' </summary>
    Private Function f_Sheet_Balloons_Move_Balloons_Colltest_Horizontal(oBalloons As List(Of Balloon), oBalloonIndex As Integer) As Boolean
        Dim oNewPos As Point2d = oBalloons(oBalloonIndex - 1).Position.Copy
        oNewPos.X = oBalloons(oBalloonIndex - 1).Position.X - HorizontalSpacing
        oBalloons(oBalloonIndex).Position = oNewPos
    End Function

    ''' <summary>
    ''' True when the top balloon is more than half a vertical grid above the top edge, or the last
    ''' one is more than half a grid below the bottom edge.
    ''' </summary>
    Private Function f_Sheet_Balloons_Arrange_Balloons_Vertically_is_Offset_needed(oBalloons As List(Of Balloon), oDView As DrawingView) As Boolean

        If oBalloons(0).Position.Y > oDView.Top + m_GridY / 2 Then
            Return True
        ElseIf oBalloons(oBalloons.Count - 1).Position.Y < oDView.Center.Y - (oDView.Height / 2) - m_GridY / 2 Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Distance that would bring the middle of the stack onto the view centre's Y, rounded to 0.1;
    ''' errors give 0.
    ''' </summary>
    Private Function f_Sheet_Balloons_Arrange_Balloons_Vertically_Find_Offset_Distance(oBalloons As List(Of Balloon), oDView As DrawingView) As Double
        Try
            Dim oTempMidLine As LineSegment2d = GuiFactory.f_oTG_CreateLineSegment2d(oBalloons(0).Position, oBalloons(oBalloons.Count - 1).Position)

            Return Math.Round(oDView.Center.Y - oTempMidLine.MidPoint.Y, 1)
        Catch
            Err.Clear()
        End Try

        Return 0
    End Function

    ''' <summary>
    ''' True when the first (rightmost) balloon is more than half a horizontal grid past the right
    ''' edge, or the last is more than half a grid left of the left edge.
    ''' </summary>
    Private Function f_Sheet_Balloons_Arrange_Balloons_Horizontally_is_Offset_needed(oBalloons As List(Of Balloon), oDView As DrawingView) As Boolean

        If oBalloons(0).Position.X > oDView.Center.X + (oDView.Width / 2) + m_GridX / 2 Then
            Return True
        ElseIf oBalloons(oBalloons.Count - 1).Position.X < oDView.Left - m_GridX / 2 Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Distance in X from the middle of the first-to-last line to the view centre, rounded to 0.1.
    ''' </summary>
    Private Function f_Sheet_Balloons_Arrange_Balloons_Horizontally_Find_Offset_Distance(oBalloons As List(Of Balloon), oDView As DrawingView) As Double

        Dim oTempMidLine As LineSegment2d = GuiFactory.f_oTG_CreateLineSegment2d(oBalloons(0).Position, oBalloons(oBalloons.Count - 1).Position)

        Return Math.Round(oDView.Center.X - oTempMidLine.MidPoint.X, 1)

    End Function

    ''' <summary>
    ''' Sorts right to left and removes overlaps. Then, if the row spills past the view by more than
    ''' half a grid, it shifts the first balloon toward centre and respaces the rest from it.
    ''' </summary>
    Private Sub S_Sheet_Balloons_Arrange_Balloons_Horizontally(ByVal oBalloons As List(Of Balloon), oDView As DrawingView)

        oBalloons.Sort(Function(x, y) y.Position.X.CompareTo(x.Position.X))

        Dim oLoopCount As Integer

        For oLoopCount = 0 To 1

            If oLoopCount = 0 Then
                f_Sheet_Balloons_Arrange_Balloons_Horizontally_ColTest(oBalloons, True)
            ElseIf f_Sheet_Balloons_Arrange_Balloons_Horizontally_is_Offset_needed(oBalloons, oDView) = True Then

                Dim oNewPos As Point2d = GuiFactory.f_Points_CreatePoint2D(oBalloons(0).Position.X + f_Sheet_Balloons_Arrange_Balloons_Horizontally_Find_Offset_Distance(oBalloons, oDView), oBalloons(0).Position.Y)

                oBalloons(0).Position = oNewPos
                f_Sheet_Balloons_Arrange_Balloons_Horizontally_ColTest(oBalloons, False)

            End If
        Next
    End Sub

#End Region

End Module
