' Places bend-line dimensions on a drawing sheet next to a drawing view.
' f_Sheet_Dims_BendDims_AddDimTopController uses the dimension types and the existing dimension
' sets passed in by reference to choose one of three paths: general bend dimensions, extending
' existing sets with bend intents, or building new sets through f_Sheet_Dims_AddBendDims. Bend
' curves are split by orientation into three geometry-intent lists. New sets receive their
' references in this order: first outer intent, bend intents, ordinate intents, last outer intent.
' Corners and sides are found by comparing sheet points with the view position, and most methods
' catch their own exceptions and return Nothing, False or a -1 enum value instead of throwing.
Imports System.Runtime.InteropServices
Imports Inventor

Partial Friend Class InventorHelpers


#Region "Old Korr"

    ''' <summary>
    ''' Eine Zeichnungsbemassung aus dem Array "DimensionLine" generieren
    ''' </summary>
    Friend Function f_Sheet_Dims_DimensionLine(ByVal oDim As Object) As Object
        Try

            ' oDim is typed Object, so DimensionLine is resolved late-bound at run time. An object
            ' without that member throws, the exception is cleared and the function returns
            ' Nothing.
            Return oDim.DimensionLine
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

#End Region

#Region "FindOuterGemIntents for Dim"


    ''' <summary>
    ''' Groups the given dimensions by the drawing curves they reference and keeps only curves that
    ''' f_Object_ItemExists finds in oRefView. Dimensions are first grouped by
    ''' f_Sheet_Dims_Entities. Those groups are then re-keyed by referenced curve of type T, and the
    ''' curve keys are filtered against the view. Returns Nothing when either grouping step yields
    ''' nothing or on any exception; otherwise it returns a dictionary that may be empty.
    ''' </summary>
    Private Function f_Sheet_Dims_DimensionSets_GetAllDimSets_forViewsDims(Of T)(ByVal oRefView As Object, ByVal oDims As ObjectCollection) As Dictionary(Of T, ObjectCollection)
        Try
            Dim oReturnDict As New Dictionary(Of T, ObjectCollection)

            Dim dimSectByView As Dictionary(Of Object, ObjectCollection) = f_Sheet_Dims_Entities(Of Object)(oDims)
            ' Returns Nothing rather than an empty dictionary when no dimension yields an entity
            ' group.
            If f_List_CheckListIsNothingOrEmpty(dimSectByView) Then Return Nothing 'kein dims vorhanden

            Dim listOfDimSets As List(Of ObjectCollection) = f_List_Dictionary_GetValues(dimSectByView)
            Dim DimSetbyDCurve As Dictionary(Of T, ObjectCollection) = f_Sheet_GeometryIntents_REFDrawCurves(Of T)(listOfDimSets)
            If f_List_CheckListIsNothingOrEmpty(DimSetbyDCurve) Then Return Nothing

            Dim listOfDCurve As List(Of T) = f_List_Dictionary_GetKeys(DimSetbyDCurve, Nothing)

            Dim nDimSet As ObjectCollection = Nothing

            For Each oCurve As T In listOfDCurve
                If f_Object_ItemExists(oRefView, oCurve) Then
                    ' If the curve already has an entry in the result, the new group's items are
                    ' moved into that collection instead of replacing it. Otherwise the collection
                    ' object from DimSetbyDCurve itself is stored.
                    nDimSet = f_List_Dictionary_TryGetValue(oReturnDict, oCurve)
                    If nDimSet IsNot Nothing Then
                        S_OBJColl_Move_Items_to_source(nDimSet, DimSetbyDCurve(oCurve))
                    Else
                        nDimSet = DimSetbyDCurve(oCurve)
                        f_List_Dictionary_Add(oReturnDict, oCurve, nDimSet)
                    End If
                End If
            Next

            Return oReturnDict
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Add Bendimg dims for one side of selected view,
    '''  all arguments are from outside to insid of view example Dim oCorner as Enum_Corner = Enum_Corner.BottomLeft
    ''' <para> this metode use only for one part of style "Angumsen"</para>
    ''' </summary>
    ''' <param name="oDView">DrawingView</param>
    ''' <param name="oListOfGeometryIntent_OuterCurves">the DCurve of the outer contour of the curvecollection gives the part from outside to inside, For each view only
    '''  one partial curve corresponds to the desired outer side.</param>
    ''' <param name="oBendDCurves">Bendline curves for sellected outerside. Curves must be Ordinate Strict</param>
    ''' <param name="oCorner">Corner for bend dimension</param>
    ''' <param name="oDimArtIndex">example 0 = ordinate  <para>1 = baseline, 2 = chain</para>  </param>
    ''' <remarks>in the case of ordinate dim style, the function handles only one vertical and or horizontal dimension dependent on the parameter "oBendDCurves". Both sides are not added if one is Nothing</remarks>
    Friend Function f_Sheet_Dims_AddBendDims(ByRef oDView As DrawingView, ByVal oListOfGeometryIntent_OuterCurves As List(Of GeometryIntent),
                                                         ByVal oBendDCurves As ObjectCollection,
                                                         Optional ByVal oCorner As Enum_Corner = Enum_Corner.BottomLeft,
                                                         Optional ByVal oDimArtIndex As Integer = Nothing,
                                                         Optional ByVal oContinusRunning As Boolean = True,
                                                         Optional ByVal oOffsetFromView As Double = 1.5,
                                                         Optional ByVal oVKSet As Object = Nothing,
                                                         Optional ByVal oHZSet As Object = Nothing) As ObjectCollection
        ' Splits the corner into a left/right side and a top/bottom side, sorts the bend curves
        ' into intent lists, and takes the outer intents for each direction. It then computes one
        ' insertion point beside the view per side and builds at most one new set per side. A set
        ' passed in through oVKSet or oHZSet is not recreated; it is only added to the returned
        ' collection. oDimArtIndex defaults to Nothing, which for an Integer is 0.
        Try

            Dim oSheet As Sheet = f_Sheet_View_Parent(oDView)

            ' Without outer intents there is no start or end reference for a set, so nothing is
            ' added.
            If f_List_CheckListIsNothingOrEmpty(oListOfGeometryIntent_OuterCurves) Then Return Nothing

            Dim oSideVerticaly As Enum_Side
            Dim oSideHorizontaly As Enum_Side

            Dim aSides() As Enum_Side = f_Enums_Corners_GetSidesFromCorner(oCorner)
            ' f_Enums_Corners_GetSidesFromCorner puts the left/right side at index 0 and the
            ' top/bottom side at index 1; for BottomLeft these are Left and Bottom.
            oSideVerticaly = aSides(0)
            oSideHorizontaly = aSides(1)
            '----------------------------------------------------

            Dim oReturnBendDims As ObjectCollection
            Dim listOfBCurves As List(Of DrawingCurve) = f_OBJColl_ConvertToList(Of DrawingCurve)(oBendDCurves)
            Dim oListOfBend_Hz As List(Of GeometryIntent) = Nothing
            Dim oListOfBend_VK As List(Of GeometryIntent) = Nothing
            ' All three lists start as Nothing because S_Sheet_Dims_GetGeometryIntent_OfBendCurves
            ' fills them by reference and appends to whatever they already hold.
            Dim oListOfBend_Ord As List(Of GeometryIntent) = Nothing
            '--
            'Get the list of intents
            Call S_Sheet_Dims_GetGeometryIntent_OfBendCurves(oSheet, oBendDCurves, oListOfBend_VK, oListOfBend_Hz, oListOfBend_Ord)
            '--
            Dim OListOfOutside_Vertical_ofIntents As List(Of GeometryIntent) = f_Sheet_Dims_AddBendDim_PartOf_Of_Outside_Intents(oListOfGeometryIntent_OuterCurves, oCorner, True, True)
            ' Both calls read the same outer list with the same corner; only the third argument
            ' differs, True for the left/right set and False for the top/bottom set.
            Dim oListOfOutside_Horizontaly_ofIntents As List(Of GeometryIntent) = f_Sheet_Dims_AddBendDim_PartOf_Of_Outside_Intents(oListOfGeometryIntent_OuterCurves, oCorner, False, True)
            '--
            Dim ptVKPos As Point2d = f_Draw_Dims_InsertionPoint2d_BesideView(oDView, oSideVerticaly, oOffsetFromView)
            Dim ptHzPoint As Point2d = f_Draw_Dims_InsertionPoint2d_BesideView(oDView, oSideHorizontaly, oOffsetFromView)

            ' The method stops only when both insertion points are missing. If just one is
            ' missing, the set for that side is still requested with a Nothing point.
            If ptVKPos Is Nothing And ptHzPoint Is Nothing Then Return Nothing

            oReturnBendDims = f_OBJColl_Create_New_OBJColl()
            Dim nColl As ObjectCollection
            ' The ordinate intents are placed into both the left/right and the top/bottom
            ' collections, between the bend intents and the last outer intent.
            nColl = S_Sheet_Dims_AddBend_WithoutCurvesAndOrdDims(oOutside_Intents:=OListOfOutside_Vertical_ofIntents, oBend_Line_Intents:=oListOfBend_VK, oListOfOrdinateIntent:=oListOfBend_Ord)
            If Not f_OBJColl_IsNothingOrEmpty(nColl) Then
                If (oVKSet Is Nothing) Then
                    ' oVKSet is ByVal, so a newly created set reaches the caller only through the
                    ' returned collection.
                    oVKSet = f_Sheet_Dims_DimensionSets_Add(oSheet, nColl, ptVKPos, f_Sheet_Dims_DimensionTypeEnum_TypeEnumAccordingToSide(oSideVerticaly), oDimArtIndex, oContinusRunning)
                End If
            End If

            If oVKSet IsNot Nothing Then
                S_OBJColl_add_OBJ(oReturnBendDims, oVKSet)
            End If

            '-----
            nColl = S_Sheet_Dims_AddBend_WithoutCurvesAndOrdDims(oOutside_Intents:=oListOfOutside_Horizontaly_ofIntents, oBend_Line_Intents:=oListOfBend_Hz, oListOfOrdinateIntent:=oListOfBend_Ord)
            If Not f_OBJColl_IsNothingOrEmpty(nColl) Then
                If (oHZSet Is Nothing) Then
                    oHZSet = f_Sheet_Dims_DimensionSets_Add(oSheet, nColl, ptHzPoint, f_Sheet_Dims_DimensionTypeEnum_TypeEnumAccordingToSide(oSideHorizontaly), oDimArtIndex, oContinusRunning)
                End If
            End If

            If oHZSet IsNot Nothing Then
                S_OBJColl_add_OBJ(oReturnBendDims, oHZSet)
            End If

            S_OBJColl_UpdateIfEmpty(oReturnBendDims)
            ' The returned collection holds zero, one or two dimension sets, the left/right set
            ' first.
            Return oReturnBendDims

        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Add Bend dimensions, In the case of ordinate, the Outer dims are also added. 
    ''' The selected corner determines the running of the corners of the five curves.
    ''' Outer dimensions are first added and then secondary dimensions are added depending on the DimArtIndex.
    ''' </summary>
    ''' <param name="oSelLastDimArt">Method only, if current dims style is base line or ordinate.Muss bei ordinate eine Branch eingefügt werden (Bei Baseline nicht);(0 = ordinate, 1 = Basislinie, 2 = Kettenmaß)  </param>
    ''' <param name="oDView">drawing view for adding the dimensions</param>
    ''' <param name="oBendDCurves">Drawing Curve Collection for bend V is a type Inventor.ObjectCollection only for method </param>
    ''' <param name="oCorner">Enum_Corner, corner of start dimension add from outside to inside</param>
    ''' <param name="oDimArtIndex">the same index as f_Ribbon_DropDownmenu_GetSelectedIndex</param>
    ''' <param name="oContinusRunning">Bemaßung im Zuge der Entfernung wird ab und zu ausgerichtet, da sie sonst verrutschen. conti. running is necessary</param>
    ''' <param name="oVkDimSet">the return list add plus originally draw Bend dims if it is necessary</param>
    ''' <param name="oHZDimSet">the return list</param>
    Friend Function f_Sheet_Dims_BendDims_AddDimTopController(ByVal oSelLastDimArt As Integer, ByRef oDView As DrawingView, ByVal oBendDCurves As ObjectCollection,
                Optional ByVal oCorner As Enum_Corner = Enum_Corner.BottomLeft, Optional ByVal oDimArtIndex As Integer = Nothing,
                Optional oContinusRunning As Boolean = True, Optional ByVal oOffsetFromView As Double = 1.1,
                Optional ByRef oVKDimType As Inventor.ObjectTypeEnum = CType(-1, Inventor.ObjectTypeEnum),
                Optional ByRef oHZDimType As Inventor.ObjectTypeEnum = CType(-1, Inventor.ObjectTypeEnum),
                Optional ByRef oVkDimSet As Object = Nothing,
                Optional ByRef oHZDimSet As Object = Nothing) As ObjectCollection

        ' Has three outcomes. Mode 3 returns general bend dimensions. If no dimension type is
        ' supplied, new sets are built from the view's outer intents. If a type is supplied, an
        ' existing set is extended and the missing side is built new. oSelLastDimArt, oCorner and
        ' oContinusRunning may be overwritten from an existing set before they are used.
        Try

            ' Both type arguments default to -1, and bFirstColl becomes True once either holds a
            ' real type. Example: oVKDimType = -1 and oHZDimType = -1 give True And True, so
            ' bFirstColl is False.
            Dim bFirstColl As Boolean = Not (oVKDimType < 0 And oHZDimType < 0)
            If bFirstColl Then
                ' A supplied type equal to this ObjectTypeEnum value on either side forces mode 3,
                ' the same as passing oSelLastDimArt = 3.
                If oVKDimType = 117474560 Or oHZDimType = 117474560 Then
                    oSelLastDimArt = 3
                End If
            End If
            ' Mode 3 skips all corner and set handling; only the view and the bend curves are
            ' passed on.
            If oSelLastDimArt = 3 Then
                Return f_Sheet_Dims_BendDimensions_GeneralDims(oDView, oBendDCurves)
            End If
            '--
            'Get the List of geometry intent for add bend dims
            'Es muss nur angegeben werden ob Entweder von VK(VK Set Nothing) oder von HZ(HZ Set Nothing) oder von beide liste(VK und HZ set angegeben)

            Dim bOneHasNothingForAddingOuterIntents As Boolean
            '--
            If bFirstColl Then
                ' A missing set only counts when a type was supplied. When both sets are supplied
                ' the flag stays False, no outer intents are computed, and both sides are extended
                ' in place.
                If oVkDimSet Is Nothing OrElse oHZDimSet Is Nothing Then
                    bOneHasNothingForAddingOuterIntents = True
                End If
            End If
            '--
            Dim oListOfPartOf_Outside_Intents As List(Of GeometryIntent) = Nothing
            If bOneHasNothingForAddingOuterIntents Then
                oListOfPartOf_Outside_Intents = f_Sheet_GeometryIntent_OuterGeometryIntents(oDView, Nothing)
            End If
            '--
            'Wenn der andere Liste von Dims NICHT Nothing ist, dann wird es umgerechnet
            If Not bFirstColl Then
                ' On this path the flag was never set, so the list is still Nothing and the outer
                ' intents are computed here. The offset is fixed at 1.5 and oSelLastDimArt is
                ' passed as the dimension art, so oOffsetFromView and oDimArtIndex play no part on
                ' this path.
                If f_List_CheckListIsNothingOrEmpty(oListOfPartOf_Outside_Intents) Then oListOfPartOf_Outside_Intents = f_Sheet_GeometryIntent_OuterGeometryIntents(oDView, Nothing)
                If f_List_CheckListIsNothingOrEmpty(oListOfPartOf_Outside_Intents) Then Return Nothing
                Return f_Sheet_Dims_AddBendDims(oDView, oListOfPartOf_Outside_Intents, oBendDCurves, oCorner, oSelLastDimArt, oContinusRunning, 1.5)
            End If
            '--
            'einer muss gerechnet werden
            Dim oRetunColl As ObjectCollection = f_OBJColl_Create_New_OBJColl()
            If bOneHasNothingForAddingOuterIntents Then
                'nicht vergessen nothing für eine Seite VK oder HZ. Man kann kein VK und HZ auf gleichzeit als Nothing oder Nicht als Nothing übergeben.In die Funktion<
                If Not oVkDimSet Is Nothing Then
                    ' Reads the existing set back into oSelLastDimArt, oCorner and
                    ' oContinusRunning, so the side built next matches the style, corner and
                    ' running mode of the set already on the sheet. At most one of the two sets is
                    ' non-Nothing in this branch.
                    S_Sheet_Dims_Check_Dim_Val(oDView, oVkDimSet, oSelLastDimArt, oCorner, oContinusRunning) 'muss zuletzt stehen
                End If
                If Not oHZDimSet Is Nothing Then
                    S_Sheet_Dims_Check_Dim_Val(oDView, oHZDimSet, oSelLastDimArt, oCorner, oContinusRunning) 'muss zuletzt stehen
                End If
            End If
            '----

            Dim oKeepHZ As Object = oHZDimSet
            ' These copies are taken before any adding call. They are passed to
            ' f_Sheet_Dims_AddBendDims so the side whose set already exists is not recreated
            ' there, and that set appears in its result.
            Dim oKeepVK As Object = oVkDimSet

            'Add BendDims
            If oVkDimSet IsNot Nothing Then
                ' An existing vertical-side set is extended with bend intents on its side; False
                ' selects the vk intent list.
                S_OBJColl_Move_Items_to_source(oRetunColl, S_Sheet_Dims_AddBend_WithOrdinateOuterDims(oDView, oBendDCurves, oVkDimSet, False))
            Else
                ' With no vertical-side set, new sets are built from the outer intents gathered
                ' above, using the style, corner and running values that may have been read from
                ' the other set.
                S_OBJColl_Move_Items_to_source(oRetunColl, f_Sheet_Dims_AddBendDims(oDView, oListOfPartOf_Outside_Intents, oBendDCurves, oCorner, oSelLastDimArt, oContinusRunning, oOffsetFromView, oKeepVK, oKeepHZ))
            End If
            If oHZDimSet IsNot Nothing Then
                ' True selects the Hz intent list for the existing horizontal-side set.
                S_OBJColl_Move_Items_to_source(oRetunColl, S_Sheet_Dims_AddBend_WithOrdinateOuterDims(oDView, oBendDCurves, oHZDimSet, True))
            Else
                S_OBJColl_Move_Items_to_source(oRetunColl, f_Sheet_Dims_AddBendDims(oDView, oListOfPartOf_Outside_Intents, oBendDCurves, oCorner, oSelLastDimArt, oContinusRunning, oOffsetFromView, oKeepVK, oKeepHZ))
            End If
            Return oRetunColl
            '----

        Catch
            Err.Clear()
        End Try
        Return Nothing

    End Function

    ''' <summary>
    ''' Derives the dimension art, the corner and, for ordinate sets, the continuous-running flag
    ''' from an existing set, and writes them through the ByRef parameters. Art values are 0 for
    ''' ordinate, 1 for baseline and 2 for chain; any other set type leaves oLastDimArt unchanged.
    ''' The corner comes from the set's origin point relative to the view position. Returns True on
    ''' success and False if a step throws, in which case some parameters may already be updated.
    ''' </summary>
    Private Function S_Sheet_Dims_Check_Dim_Val(ByVal oDView As DrawingView, ByVal oSet As Object, ByRef oLastDimArt As Integer, ByRef oCorner As Enum_Corner, ByRef bContinusRunning As Boolean) As Boolean
        Try

            Dim ptPoint As Point2d = f_Sheet_GeometryIntent_PointOnSheet(f_Sheet_Dims_DimensionSet_OriginPoint(oSet))
            If TypeOf oSet Is OrdinateDimensionSet Then
                oLastDimArt = 0
                ' Late-bound read; for baseline and chain sets bContinusRunning keeps the caller's
                ' value.
                bContinusRunning = oSet.ContinuousRunning
            ElseIf TypeOf oSet Is BaselineDimensionSet Then
                oLastDimArt = 1
            ElseIf TypeOf oSet Is ChainDimensionSet Then
                oLastDimArt = 2
            End If


            oCorner = f_Sheet_View_GetPointCorner(oDView, ptPoint)
            Return True
        Catch
            Err.Clear()
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Adds bend intents as members to an existing dimension set. Non-empty ordinate intents go in
    ''' first, then the Hz list when bHorizontal is True or the vk list otherwise.
    ''' f_GeometryIntent_GetFilteredIntentsBySide then reduces the combined list to the side where
    ''' the set sits. Returns Nothing when no intents remain or on any exception; otherwise it
    ''' returns the result of f_Sheet_Dims_DimensionSet_AddMembers.
    ''' </summary>
    Private Function S_Sheet_Dims_AddBend_WithOrdinateOuterDims(ByRef oDView As DrawingView, ByVal oBendDCurves As ObjectCollection, ByRef oDimSet As Object, ByVal bHorizontal As Boolean) As ObjectCollection
        Try
            Dim oDimType As ObjectTypeEnum = f_Sheet_Dims_DimensionType(oDimSet)
            Dim oAllDCurves As List(Of DrawingCurve) = f_OBJColl_ConvertToList(Of DrawingCurve)(oBendDCurves)
            Dim oSheet As Sheet = f_Sheet_View_Parent(oDView)

            'Use ordinate dim oniy for Bend dim
            Dim oListOfGeometryIntent_Hz, oListOfGeometryIntent_vk, oListOfGeometryIntent_ord As List(Of GeometryIntent)
            ' The lists are set to Nothing because the helper appends to the lists it receives.
            oListOfGeometryIntent_Hz = Nothing
            oListOfGeometryIntent_vk = Nothing
            oListOfGeometryIntent_ord = Nothing
            '--
            'Get the list of intents
            Call S_Sheet_Dims_GetGeometryIntent_OfBendCurves(oSheet, oBendDCurves, oListOfGeometryIntent_vk, oListOfGeometryIntent_Hz, oListOfGeometryIntent_ord)
            '--
            Dim oAllIntent As New List(Of GeometryIntent)
            If Not f_List_CheckListIsNothingOrEmpty(oListOfGeometryIntent_ord) Then Call f_List_AddRange(oAllIntent, oListOfGeometryIntent_ord)
            If bHorizontal Then
                If Not f_List_CheckListIsNothingOrEmpty(oListOfGeometryIntent_Hz) Then Call f_List_AddRange(oAllIntent, oListOfGeometryIntent_Hz)
            Else
                If Not f_List_CheckListIsNothingOrEmpty(oListOfGeometryIntent_vk) Then Call f_List_AddRange(oAllIntent, oListOfGeometryIntent_vk)
            End If
            If f_List_CheckListIsNothingOrEmpty(oAllIntent) Then Return Nothing
            '--
            Dim oSide As Enum_Side = S_Sheet_Dims_View_GetSideOfDim(oDimSet, oDView)
            Dim oFilteredIntents As List(Of GeometryIntent) = f_GeometryIntent_GetFilteredIntentsBySide(oAllIntent, oSide)
            ' An empty filter result means no bend intent lies on the set's side, so the set is
            ' left untouched.
            If f_List_CheckListIsNothingOrEmpty(oFilteredIntents) Then Return Nothing
            Dim oGeoColl As ObjectCollection = f_OBJColl_CopyValuesFromOBJEnumsToObJColl(oFilteredIntents)
            Return f_Sheet_Dims_DimensionSet_AddMembers(oDimSet, oGeoColl)
        Catch
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Determines which side of the view a dimension set lies on. The orientation of its first
    ''' member's dimension line picks the axis, and the set origin is compared with the view
    ''' position on that axis. Example: vertical orientation, origin X = 10 and view X = 15 give
    ''' Left, while an origin exactly at the view X gives Right. Any other orientation, or an
    ''' exception, returns -1.
    ''' </summary>
    Private Function S_Sheet_Dims_View_GetSideOfDim(ByVal oDimSet As Object, ByVal oDView As DrawingView) As Enum_Side
        Try
            Dim oOrientation As Enum_CurveOrientation = f_Sheet_Dims_DimensionLine_CurveOrientation_WOrdinateCheck(f_Sheet_Dims_DimensionSet_FirstMember(oDimSet))
            Dim oSetOriginPoint As Point2d = f_Sheet_GeometryIntent_PointOnSheet(f_Sheet_Dims_DimensionSet_OriginPoint(oDimSet))
            Dim ptCenter As Point2d = f_Sheet_View_Position(oDView, Nothing)
            Dim bl As Boolean = oSetOriginPoint.X < ptCenter.X
            Dim bb As Boolean = oSetOriginPoint.Y < ptCenter.Y
            Select Case oOrientation
                Case Enum_CurveOrientation.Vertical
                    If bl Then Return Enum_Side.Left Else Return Enum_Side.Right
                Case Enum_CurveOrientation.Horizontal
                    If bb Then Return Enum_Side.Bottom Else Return Enum_Side.Top
                Case Else
                    Return CType(-1, Enum_Side)
            End Select
        Catch
            Err.Clear()
        End Try
        Return CType(-1, Enum_Side)
    End Function

    ''' <summary>
    ''' Classifies a sheet point into a quadrant around the view position, with points exactly on a
    ''' centre line counting as right or top. Example: view at (5, 5) and point (3, 8) give bl True
    ''' and bb False, so TopLeft. Returns -1 only if an exception occurs.
    ''' </summary>
    Friend Function f_Sheet_View_GetPointCorner(ByVal oDView As DrawingView, ByVal pt As Point2d) As Enum_Corner
        Try

            Dim ptCenter As Point2d = f_Sheet_View_Position(oDView, Nothing)
            Dim bl As Boolean = pt.X < ptCenter.X
            Dim bb As Boolean = pt.Y < ptCenter.Y

            If bl Then
                If bb Then
                    Return Enum_Corner.BottomLeft
                End If
            End If
            If Not bl Then
                If bb Then
                    Return Enum_Corner.BottomRight
                End If
            End If
            If bl Then
                If Not bb Then
                    Return Enum_Corner.TopLeft
                End If
            End If
            ' Reached only when both bl and bb are False.
            Return Enum_Corner.TopRight
        Catch
            Err.Clear()
        End Try
        Return CType(-1, Enum_Corner)
    End Function

    ''' <summary>
    ''' Outside => Inside => Outside
    ''' </summary>
    Private Sub S_Sheet_Dims_GetGeometryIntent_OfBendCurves(ByRef oSheet As Sheet, ByRef oBendDCurves As ObjectCollection, ByRef oListOfGeometryIntent_vk As List(Of GeometryIntent), ByRef oListOfGeometryIntent_Hz As List(Of GeometryIntent), ByRef oListOfGeometryIntent_ord As List(Of GeometryIntent))

        ' Splits the bend curves by orientation. Horizontal curves are removed from the working
        ' list first, then vertical ones, and whatever remains becomes the ordinate group. Each
        ' group is turned into intents on oSheet and appended to the ByRef output lists, which
        ' first pass through f_List_ReturnUsableList. Existing contents are kept, so callers pass
        ' Nothing lists to get only this call's intents.
        Try
            Dim listOfBendCurve As List(Of DrawingCurve) = f_OBJColl_ConvertToList(Of DrawingCurve)(oBendDCurves)

            'Get all Edges of hoz curves
            Dim listOfBendCurve_Hz As List(Of DrawingCurve) = f_List_Where(listOfBendCurve, Function(p) f_DrawCurve_CurveOrientation(p) = Enum_CurveOrientation.Horizontal)
            ' Removing the matched curves from listOfBendCurve is what leaves the ordinate
            ' remainder at the end.
            Call f_List_RemoveItems(listOfBendCurve, listOfBendCurve_Hz)
            '--
            'Get all Edges of vertical curves
            Dim listOfBendCurve_vk As List(Of DrawingCurve) = f_List_Where(listOfBendCurve, Function(q) f_DrawCurve_CurveOrientation(q) = Enum_CurveOrientation.Vertical)
            Call f_List_RemoveItems(listOfBendCurve, listOfBendCurve_vk)
            '--
            'Calculate the intent
            Dim oHzIntens As List(Of GeometryIntent) = Nothing
            Dim oVkIntens As List(Of GeometryIntent) = Nothing
            Dim oOrdinateIntens As List(Of GeometryIntent) = Nothing
            If Not f_List_CheckListIsNothingOrEmpty(listOfBendCurve_Hz) Then
                oHzIntens = f_Sheet_GeometryIntent_IntentListFromDCurves(oSheet, listOfBendCurve_Hz)
            End If
            If Not f_List_CheckListIsNothingOrEmpty(listOfBendCurve_vk) Then
                oVkIntens = f_Sheet_GeometryIntent_IntentListFromDCurves(oSheet, listOfBendCurve_vk)
            End If
            If Not f_List_CheckListIsNothingOrEmpty(listOfBendCurve) Then
                oOrdinateIntens = f_Sheet_GeometryIntent_IntentListFromDCurves(oSheet, listOfBendCurve)
            End If
            '--
            Call f_List_ReturnUsableList(oListOfGeometryIntent_vk)
            Call f_List_ReturnUsableList(oListOfGeometryIntent_Hz)
            Call f_List_ReturnUsableList(oListOfGeometryIntent_ord)
            ' Intents of horizontal bend curves are appended to the vk output, and intents of
            ' vertical bend curves to the Hz output.
            If Not f_List_CheckListIsNothingOrEmpty(oHzIntens) Then Call f_List_AddRange(oListOfGeometryIntent_vk, oHzIntens)
            If Not f_List_CheckListIsNothingOrEmpty(oVkIntens) Then Call f_List_AddRange(oListOfGeometryIntent_Hz, oVkIntens)
            If Not f_List_CheckListIsNothingOrEmpty(oOrdinateIntens) Then Call f_List_AddRange(oListOfGeometryIntent_ord, oOrdinateIntens)

        Catch
            Err.Clear()
        End Try

    End Sub

    ''' <summary>
    ''' Builds the ordered reference collection for a new set: first outer intent, bend intents,
    ''' ordinate intents, then last outer intent. The bend and ordinate lists may be empty or
    ''' Nothing, in which case they are skipped. Returns Nothing on any exception.
    ''' </summary>
    Private Function S_Sheet_Dims_AddBend_WithoutCurvesAndOrdDims(ByVal oOutside_Intents As List(Of GeometryIntent), ByVal oBend_Line_Intents As List(Of GeometryIntent), ByVal oListOfOrdinateIntent As List(Of GeometryIntent)) As ObjectCollection
        Try

            Dim oGeoColl As ObjectCollection = f_OBJColl_Create_New_OBJColl()
            Call S_OBJColl_add_OBJ(oGeoColl, f_List_FirstOrDefault(oOutside_Intents))
            If Not f_List_CheckListIsNothingOrEmpty(oBend_Line_Intents) Then Call S_OBJColl_Move_Items_to_source(oGeoColl, oBend_Line_Intents)
            If Not f_List_CheckListIsNothingOrEmpty(oListOfOrdinateIntent) Then Call S_OBJColl_Move_Items_to_source(oGeoColl, oListOfOrdinateIntent)
            Call S_OBJColl_add_OBJ(oGeoColl, f_List_Last(oOutside_Intents))
            Return oGeoColl
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Maps a corner to its two adjacent sides, left/right first and top/bottom second, and
    ''' f_Sheet_Dims_AddBendDims relies on this order. Example: TopRight gives {Right, Top}.
    ''' BottomLeft, and any other value including -1, gives {Left, Bottom}.
    ''' </summary>
    Friend Function f_Enums_Corners_GetSidesFromCorner(ByVal oCorner As Enum_Corner) As Enum_Side()
        Select Case oCorner
            Case Enum_Corner.TopLeft : Return {Enum_Side.Left, Enum_Side.Top}
            Case Enum_Corner.TopRight : Return {Enum_Side.Right, Enum_Side.Top}
            Case Enum_Corner.BottomRight : Return {Enum_Side.Right, Enum_Side.Bottom}
            Case Else : Return {Enum_Side.Left, Enum_Side.Bottom}
        End Select
    End Function

#End Region

End Class
