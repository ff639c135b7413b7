' Creates drawing dimensions on the active Inventor sheet: bend dimensions for a set of chosen
' drawing views, and ordinate, baseline and chain dimension sets through thin wrappers.
' f_Draw_Dims_BndDims maps the sheet's existing dimensions to their views and opens a mini toolbar
' when a view has none. It then gathers bend candidates per view, hands each batch to a
' controller, and merges all results into one collection. The set-level helpers (FromMember,
' FirstMember, AddMember, AddMembers, OriginPoint) test which kind of set they were given and
' route to the matching wrapper. Most helpers swallow every exception and return Nothing, so
' callers must check for Nothing rather than catch errors.
Imports System.Runtime.InteropServices
Imports Inventor

Partial Friend Class InventorHelpers


#Region "Bend-Dimensions"


    ''' <summary>
    ''' Returns Nothing, without creating anything, when the view collection is null or empty, the
    ''' active document is not a drawing, there is no active sheet, or the toolbar returns False. It
    ''' also returns Nothing when any exception occurs, and then the dimensions gathered for earlier
    ''' views are not returned. The three optional settings are ByRef, so any change made to them by
    ''' callees that take them by reference reaches the caller.
    ''' </summary>
    Friend Function f_Draw_Dims_BndDims(ByVal oFPDViews As Inventor.ObjectCollection,
                                        Optional ByRef oDefaultSelCorner As Integer = 0,
                                        Optional ByRef oDefaultSelLastDimArt As Integer = 1,
                                        Optional ByRef oDefaultContinusRunning As Boolean = True,
                                        Optional ByVal oSilent As Boolean = True) As Inventor.ObjectCollection

        Try

            If f_OBJColl_IsNothingOrEmpty(oFPDViews) = True Then Return Nothing
            If f_Is_Doc_a_Drawing(f_Document_ActiveDocument) = False Then Return Nothing


            ' The active document is fetched a second time here; the cast to DrawingDocument only
            ' holds because the drawing check above already passed.
            Dim oTSheet As Inventor.Sheet = f_Sheet_GetActiveSheet(CType(f_Document_ActiveDocument, Inventor.DrawingDocument))
            If oTSheet Is Nothing Then Return Nothing

            ' ordinate Bemaßung werden immer an die oberste Ansichtskante geschoben
            ' und von rechts nach links angelegt
            ' deswegen sollte die Oberste-Rechte Ecke als Ursprungspoint angegeben werden

            ' Start-Bending Viewzuordnung 
            Dim oViewDimensions As Dictionary(Of Inventor.DrawingView, Inventor.ObjectCollection) = f_Sheet_Dims_ViewsDimensionsToDrawViews(oTSheet)

            ' Check ob zu allen markierten Ansichten, die passende Dimensionen zugewiesen wurden...
            If AnyViewLacksDims(oViews:=oFPDViews, oViewDimensions:=oViewDimensions) Then
                ' The toolbar opens only if at least one chosen view has no dimensions mapped to
                ' it. A False result aborts the whole run before any view is processed.
                Dim oClass_BndDims_MiniToolbar As New C_BendDims_MiniToolbar
                If oClass_BndDims_MiniToolbar.f_BendDim_MiniToolBar("temp_Toolbar",
                                                                     "temp_Toolbar",
                                                                     "Procedure_Running_",
                                                                     Nothing,
                                                                     oDefaultSelCorner,
                                                                     oDefaultSelLastDimArt,
                                                                     oDefaultContinusRunning) = False Then Return Nothing
            End If

            ' Liste aller Eckpunkte
            Dim oEnumTypeCorners As List(Of Enum_Corner) = f_Enum_GetEnumValues(Of Enum_Corner)()

            ' Die Gesamtliste aller erzeugten Bemaßungen, wird hier zusammengestellt.
            Dim oTResultDims As Inventor.ObjectCollection = f_OBJColl_Create_New_OBJColl()


            ' ***************************************
            ' Flag, prüft, ob Geometrie-Objektset, aktive DrawView = Null
            Dim oAnyDrawViewWithoutGeoSelection As Boolean = False

            ' Alle markierten Ansichten durchlaufen...
            Dim oDrawView As Inventor.DrawingView
            ' These holders are declared outside the loop and reused for every view, so they must
            ' be reset at the start of each pass.
            Dim oMembers As Inventor.ObjectCollection
            Dim oFOBJColls As Inventor.ObjectCollection
            Dim OBJColl_ByPass_FirstObject_Start As Inventor.ObjectCollection
            Dim OBJColl_ByPass_FirstObject_End As Inventor.ObjectCollection

            For Each oDrawView In oFPDViews

                oMembers = f_List_Dictionary_TryGetValue(oViewDimensions, oDrawView)

                ' Den Object-Type, der oben angeklickt wurde....
                Dim oSelectedObjectType As Inventor.ObjectTypeEnum = -1

                ' Bend.Dimension beziehen sich immer auf den startpunkt
                Dim oStartBendObjectType As Inventor.ObjectTypeEnum = -1

                ' Die Kandidaten, die bearbeitet werden sollen...
                OBJColl_ByPass_FirstObject_Start = Nothing
                ' Both ByPass collections and both type variables are reset before the call,
                ' because they are handed to the collector as arguments it may fill. Without the
                ' reset, values from the previous view could carry into this one.
                OBJColl_ByPass_FirstObject_End = Nothing

                ' For a view with no entry in the dictionary, oMembers is whatever the TryGetValue
                ' helper returns for a missing key, and that goes straight to the collector.
                oFOBJColls = CollectBendOrdinateMembers(oDrawView,
                                                        oMembers,
                                                        oSelectedObjectType,
                                                        oStartBendObjectType,
                                                        OBJColl_ByPass_FirstObject_Start,
                                                        OBJColl_ByPass_FirstObject_End)


                ' The flag is set to True as soon as any single view yields candidates, and it is
                ' never reset. One such view is therefore enough to suppress the warning after the
                ' loop.
                If f_OBJColl_IsNothingOrEmpty(oFOBJColls) = False Then

                    ' oFOBJColls ist die Gesamtliste von allen Objekten (Bends), die Bemaßt werden sollen

                    oAnyDrawViewWithoutGeoSelection = True

                    ' GetFirstItem yields Nothing for a null or empty collection, so both first
                    ' objects may be Nothing when the collector filled no ByPass collection.
                    Dim oFirstObject_Start As Object = GetFirstItem(OBJColl_ByPass_FirstObject_Start)
                    Dim oFirstObject_End As Object = GetFirstItem(OBJColl_ByPass_FirstObject_End)

                    ' oDefaultSelCorner is used as a position in the list of Enum_Corner values,
                    ' not as an enum value. For example, 0 picks the first declared corner. An
                    ' index past the end of the list throws, and the outer Catch then returns
                    ' Nothing for the whole run.
                    Dim oTResultDims_Temp As Inventor.ObjectCollection = f_Sheet_Dims_BendDims_AddDimTopController(
                        oDefaultSelLastDimArt,
                        oDrawView,
                        oFOBJColls,
                        oEnumTypeCorners(oDefaultSelCorner),
                        oDefaultSelLastDimArt,
                        oDefaultContinusRunning,
                        1.1,
                        oSelectedObjectType,
                        oStartBendObjectType,
                        oFirstObject_Start,
                        oFirstObject_End)


                    ' Each view's results are moved into the running total, so the returned
                    ' collection holds the dimensions of all views in view order.
                    If f_OBJColl_IsNothingOrEmpty(oTResultDims_Temp) = False Then
                        S_OBJColl_Move_Items_to_source(oTResultDims,
                                                       oTResultDims_Temp)
                    End If
                End If

            Next


            ' The balloon appears only when the caller asked for non-silent mode and no view
            ' produced any candidates.
            If oSilent = False And oAnyDrawViewWithoutGeoSelection = False Then
                f_BalloonTips_Simplified("BegDim: Es wurden keine abzuwickelnden Kurven selektiert?")
            End If

            Return oTResultDims

        Catch : End Try

        ' Reached only after an exception inside the Try, because every normal path returns
        ' earlier.
        Return Nothing


    End Function

    ' Prüft, ob zu einer der Ansichten keine Dimensionen zugeordnet sind
    Private Function AnyViewLacksDims(ByVal oViews As Object,
                                      ByVal oViewDimensions As Dictionary(Of Inventor.DrawingView, Inventor.ObjectCollection)) As Boolean
        ' Stops at the first view whose dictionary lookup gives a null or empty collection. For
        ' two views where only the second is unmapped, it returns True on the second pass. An
        ' empty view list gives False.
        Try

            ' The loop variable is typed, so an element that is not a DrawingView throws. That
            ' lands in the Catch and yields False, which means the toolbar is not shown.
            For Each oDrawView As Inventor.DrawingView In oViews
                Dim oMembers As Inventor.ObjectCollection = f_List_Dictionary_TryGetValue(oViewDimensions, oDrawView)
                If f_OBJColl_IsNothingOrEmpty(oMembers) Then Return True
            Next

            Return False

        Catch : End Try

        Return False
    End Function

    ' Liefert das erste Objekt einer ObjectCollection
    Private Function GetFirstItem(ByVal oObjColl As Inventor.ObjectCollection) As Object
        ' Returns Nothing for a null or empty collection and also on any failure, so callers
        ' cannot tell those cases apart.
        Try

            If f_OBJColl_IsNothingOrEmpty(oObjColl) Then Return Nothing

            ' Inventor collections are 1-based, so index 1 is the first element.
            Return f_OBJColl_Item(oObjColl, 1)

        Catch : End Try

        Return Nothing
    End Function

#End Region

#Region "DrawView-Dimensions-Set"


    ''' <summary>
    ''' Tests the member as ordinate first, then chain, then baseline, and returns the set that owns
    ''' it. Returns Nothing when no test matches or a call throws.
    ''' </summary>
    Friend Function f_Sheet_Dims_DimensionSets_FromMember(ByVal oSetMember As Object) As Object
        Try

            If f_Sheet_Dims_Dimension_IsOrdinateDimension(oSetMember) = True Then
                Return f_Sheet_Dims_Dimension_OrdinateDimensionSet(oSetMember)
            End If

            If f_Sheet_Dims_Dimension_IsChainSetMember(oSetMember) = True Then
                Return f_Sheet_Dims_Dimension_ChainDimensionSet(oSetMember)
            End If

            If f_Sheet_Dims_Dimension_IsBaselineSetMember(oSetMember) = True Then
                Return f_Sheet_Dims_Dimension_BaselineDimensionSet(oSetMember)
            End If

        Catch : End Try

        Return Nothing
    End Function


    ''' <summary>
    ''' Has no Try, so exceptions from the checks or the toolbar reach the caller. Return Nothing in
    ''' a Boolean function yields False, so an invalid document and a declined toolbar both give
    ''' False.
    ''' </summary>
    Friend Function f_Sheet_Dims_AutoDim() As Boolean

        ' Teste auf ein gültiges Dokument..
        If f_Is_Doc_a_Drawing(f_Document_ActiveDocument) = False Then Return Nothing

        ' den Activesheet bereits holen...
        Dim oactiveSheet As Inventor.Sheet = f_Sheet_GetActiveSheet(CType(f_Document_ActiveDocument, Inventor.DrawingDocument))
        ' The sheet is fetched only as a precondition and is not passed on; the toolbar receives
        ' Nothing for that argument.
        If oactiveSheet Is Nothing Then Return Nothing

        Dim oClass_AtoDims_MiniToolbar As New C_AtoDim_MiniToolbar

        If oClass_AtoDims_MiniToolbar.f_AutoDim_MiniToolBar("temp_Minitoolbar",
                                                             "temp_Minitoolbar",
                                                             "Procedure_Running_",
                                                             0,
                                                             Nothing) = True Then

            Return True

        Else
            Return False
        End If

    End Function

#Region "Dimension GeneralDimensions Add Funktions"

    'oDrawing.DrawingDocument.DrawingDimensions.GeneralDimensions
    Friend Function f_Sheet_Dims_GeneralDimensions_AddLinear(ByRef oTSheet As Inventor.Sheet,
                                                       ByVal oTextOrigin As Inventor.Point2d,
                                                       ByVal ointent1 As Inventor.GeometryIntent,
                                                       ByVal ointent2 As Inventor.GeometryIntent,
                                                       Optional ByVal oDimensionTypeEnum As Inventor.DimensionTypeEnum = Inventor.DimensionTypeEnum.kAlignedDimensionType) _
                                                   As Inventor.LinearGeneralDimension
        Try

            ' Any failure in AddLinear, such as intents that cannot be dimensioned, gives Nothing
            ' instead of an exception. Without an explicit type, the dimension is placed as
            ' aligned.
            Return oTSheet.DrawingDimensions.GeneralDimensions.AddLinear(oTextOrigin,
                                                                         ointent1,
                                                                         ointent2,
                                                                         oDimensionTypeEnum)

        Catch : End Try

        Return Nothing
    End Function


    ' oDrawing.DrawingDocument.DrawingDimensions.OrdinateDimensionSets
    Friend Function f_Sheet_Dims_OrdinateDimensionSets_Add(ByRef oTSheet As Inventor.Sheet,
                                                       ByVal oIntentOBJColl As Inventor.ObjectCollection,
                                                       ByVal oTextOrigin As Inventor.Point2d,
                                                       ByVal oDimensionTypeEnum As Inventor.DimensionTypeEnum,
                                                      Optional ByVal oDimensionStyle As Object = Nothing,
                                                      Optional ByVal oLayer As Object = Nothing) As Inventor.OrdinateDimensionSet
        Try

            ' Style and layer default to Nothing and are passed through unchanged to the Inventor
            ' Add call.
            Return oTSheet.DrawingDimensions.OrdinateDimensionSets.Add(
                                              oIntentOBJColl,
                                              oTextOrigin,
                                              oDimensionTypeEnum,
                                              oDimensionStyle,
                                              oLayer)

        Catch : End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Adds one geometry intent to an existing ordinate set and returns the new ordinate dimension,
    ''' or Nothing on failure.
    ''' </summary>
    Friend Function f_Sheet_Dims_OrdinateDimensionSet_AddMember(ByRef oOrdinateDimSet As Inventor.OrdinateDimensionSet,
                                                                ByVal oMember As Inventor.GeometryIntent) As Inventor.OrdinateDimension
        Try

            Return oOrdinateDimSet.AddMember(oMember)

        Catch : End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' The origin member is the ordinate dimension the other members are measured from; FirstMember
    ''' uses it as the set's first member.
    ''' </summary>
    Friend Function f_Sheet_Dims_OrdinateDimensionSet_OriginMember(ByRef oOrdinateDimSet As Inventor.OrdinateDimensionSet) As Inventor.OrdinateDimension
        Try

            Return oOrdinateDimSet.OriginMember

        Catch : End Try

        Return Nothing
    End Function


    ''' <summary>
    ''' Acts as both getter and setter. With oReadValue True it only reads; with False it writes
    ''' oNewValue and then reads the value back. Return Nothing converts to False, so a failure
    ''' looks the same as a set that is not continuous.
    ''' </summary>
    Friend Function f_Sheet_Dims_OrdinateDimensionSet_continusRunning(ByRef oOrdinateDimensionSet As Inventor.OrdinateDimensionSet,
                                                                        Optional ByVal oReadValue As Boolean = True,
                                                                        Optional ByVal oNewValue As Boolean = True) As Boolean
        Try

            If oReadValue = False Then
                oOrdinateDimensionSet.ContinuousRunning = oNewValue
            End If

            Return oOrdinateDimensionSet.ContinuousRunning

        Catch : End Try

        Return Nothing
    End Function


    ' oDrawing.DrawingDocument.DrawingDimensions.BaselineDimensionSets
    Friend Function f_Sheet_Dims_BaselineDimensionSets_Add(ByRef oTSheet As Inventor.Sheet,
                                                       ByVal oIntentOBJColl As Inventor.ObjectCollection,
                                                       ByVal oPlacementPoint As Inventor.Point2d,
                                                       ByVal oDimensionTypeEnum As Inventor.DimensionTypeEnum,
                                                      Optional ByVal oDimensionStyle As Object = Nothing,
                                                      Optional ByVal oLayer As Object = Nothing) As Inventor.BaselineDimensionSet
        ' Same pass-through pattern as the ordinate wrapper, but the point is a placement point
        ' for the baseline set.
        Try

            Return oTSheet.DrawingDimensions.BaselineDimensionSets.Add(
                                              oIntentOBJColl,
                                              oPlacementPoint,
                                              oDimensionTypeEnum,
                                              oDimensionStyle,
                                              oLayer)

        Catch : End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns True after ArrangeText succeeds; on failure, Nothing converts to False.
    ''' </summary>
    Friend Function f_Sheet_Dims_BaselineDimensionSets_ArrangeText(ByRef oBaselineDimensionSet As Inventor.BaselineDimensionSet) As Boolean
        Try

            oBaselineDimensionSet.ArrangeText()
            Return True

        Catch : End Try

        Return Nothing
    End Function


    ''' <summary>
    ''' Accepts either an existing dimension or geometry, as the parameter type is Object, and
    ''' returns the resulting linear dimension or Nothing.
    ''' </summary>
    Friend Function f_Sheet_Dims_BaselineDimensionSet_AddMember(ByRef oBaselineDimensionSet As Inventor.BaselineDimensionSet,
                                                                ByVal DimensionOrGeometry As Object) As Inventor.LinearGeneralDimension
        Try

            Return oBaselineDimensionSet.AddMember(DimensionOrGeometry)

        Catch : End Try

        Return Nothing
    End Function


    ''' <summary>
    ''' oIndex is 1-based, and an index outside the member range ends in the Catch and returns
    ''' Nothing.
    ''' </summary>
    Friend Function f_Sheet_Dims_BaselineDimensionSet_Member(ByRef oBaselineDimensionSet As Inventor.BaselineDimensionSet,
                                                             Optional ByVal oIndex As Integer = 1) As Inventor.LinearGeneralDimension
        Try

            Return f_OBJColl_Item(oBaselineDimensionSet.Members, oIndex)

        Catch : End Try

        Return Nothing
    End Function

    ' oDrawing.DrawingDocument.DrawingDimensions.ChainDimensionSets
    Friend Function f_Sheet_Dims_ChainDimensionSets_Add(ByRef oTSheet As Inventor.Sheet,
                                                       ByVal oIntentOBJColl As Inventor.ObjectCollection,
                                                       ByVal oPlacementPoint As Inventor.Point2d,
                                                       ByVal oDimensionTypeEnum As Inventor.DimensionTypeEnum,
                                                      Optional ByVal oDimensionStyle As Object = Nothing,
                                                      Optional ByVal oLayer As Object = Nothing) As Inventor.ChainDimensionSet
        ' Same pass-through pattern as the baseline wrapper, creating a chain set from the intent
        ' collection.
        Try

            Return oTSheet.DrawingDimensions.ChainDimensionSets.Add(
                                              oIntentOBJColl,
                                              oPlacementPoint,
                                              oDimensionTypeEnum,
                                              oDimensionStyle,
                                              oLayer)

        Catch : End Try

        Return Nothing
    End Function


    ''' <summary>
    ''' When no base dimension is given, the set's first member is used as the reference for
    ''' Arrange. True means Arrange ran without throwing; a failure gives False.
    ''' </summary>
    Friend Function f_Sheet_Dims_ChainDimensionSet_Arrange(ByRef oChainDimensionSet As Inventor.ChainDimensionSet,
                                                           Optional ByVal oBaseDimension As Inventor.LinearGeneralDimension = Nothing) As Boolean
        Try

            If oBaseDimension Is Nothing Then oBaseDimension = f_Sheet_Dims_ChainDimensionSet_Member(oChainDimensionSet, 1)

            oChainDimensionSet.Arrange(oBaseDimension)

            Return True

        Catch : End Try

        Return Nothing

    End Function
    ''' <summary>
    ''' AddMembers takes a collection, so a single dimension or geometry object is wrapped in a new
    ''' one-item collection first. The result is an enumerator of the added dimensions, not one
    ''' dimension.
    ''' </summary>
    Friend Function f_Sheet_Dims_ChainDimensionSet_AddMembers(ByRef oChainDimensionSet As Inventor.ChainDimensionSet,
                                                              ByVal oDimensionOrGeometry As Object) As Inventor.GeneralDimensionsEnumerator
        Try

            If f_Object_IsObjectCollection(oDimensionOrGeometry) = False Then
                ' Schließe die einzelnen linearen Dims zusammen
                oDimensionOrGeometry = f_OBJColl_Create_New_OBJColl_AndAddItem(oDimensionOrGeometry)
            End If

            Return oChainDimensionSet.AddMembers(oDimensionOrGeometry)

        Catch : End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Same 1-based member lookup as the baseline variant, returning Nothing on a bad index.
    ''' </summary>
    Friend Function f_Sheet_Dims_ChainDimensionSet_Member(ByRef oChainDimensionSet As Inventor.ChainDimensionSet,
                                                        Optional ByVal oIndex As Integer = 1) As Inventor.LinearGeneralDimension
        Try

            Return f_OBJColl_Item(oChainDimensionSet.Members, oIndex)

        Catch : End Try

        Return Nothing
    End Function


    ''' <summary>
    ''' Tests for ordinate, baseline and chain in that order. An ordinate set answers with its
    ''' origin member; the other two answer with member 1. Any other object gives Nothing.
    ''' </summary>
    Friend Function f_Sheet_Dims_DimensionSet_FirstMember(ByVal oDimSets As Object) As Object
        Try

            ' find first oMember...
            If f_Sheet_Dims_DimensionSet_IsOrdinateDimensionSet(oDimSets) Then
                Return f_Sheet_Dims_OrdinateDimensionSet_OriginMember(oOrdinateDimSet:=oDimSets)
            End If

            If f_Sheet_Dims_DimensionSet_IsBaselineSetMember(oDimSets) Then
                Return f_Sheet_Dims_BaselineDimensionSet_Member(oBaselineDimensionSet:=oDimSets,
                                                                oIndex:=1)
            End If

            If f_Sheet_Dims_DimensionSet_IsChainSetMember(oDimSets) Then
                Return f_Sheet_Dims_ChainDimensionSet_Member(oChainDimensionSet:=oDimSets,
                                                             oIndex:=1)
            End If

        Catch : End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Has no Try, so it relies on the wrappers' own Catch blocks. Index 0 creates an ordinate set,
    ''' 1 a baseline set and 2 a chain set. Any other index returns Nothing without touching the
    ''' sheet.
    ''' </summary>
    Friend Function f_Sheet_Dims_DimensionSets_Add(ByRef oTSheet As Inventor.Sheet,
                                            ByVal oIntentOBJColl As Inventor.ObjectCollection,
                                            ByVal oPlacementPoint As Inventor.Point2d,
                                            ByVal oDimensionTypeEnum As Inventor.DimensionTypeEnum,
                                            Optional ByVal oDimArtIndex As Integer = 0,
                                            Optional ByVal oContinusRunning As Boolean = True) As Object

        Dim oDimSets As Object = Nothing

        Select Case oDimArtIndex
            Case 0

                ' https://forums.autodesk.com/t5/inventor-forum/ordinate-set-dimensions-control-orientation-of-dim-annotations/m-p/11673705#M556536
                ' https://eng.autodesk.com/t5/inventor-customization/first-member-of-inventor-api-ordinatedimensionset/m-p/11496589#M54792
                oDimSets = f_Sheet_Dims_OrdinateDimensionSets_Add(oTSheet:=oTSheet,
                                                                  oIntentOBJColl:=oIntentOBJColl,
                                                                  oTextOrigin:=oPlacementPoint,
                                                                  oDimensionTypeEnum:=oDimensionTypeEnum)
                ' The continuous-running setting is applied only to ordinate sets, and only when
                ' creation succeeded. For baseline and chain sets, oContinusRunning has no effect.
                If oDimSets Is Nothing = False Then
                    f_Sheet_Dims_OrdinateDimensionSet_continusRunning(oOrdinateDimensionSet:=oDimSets,
                                                                      oReadValue:=False,
                                                                      oNewValue:=oContinusRunning)
                End If

            Case 1

                oDimSets = f_Sheet_Dims_BaselineDimensionSets_Add(oTSheet:=oTSheet,
                                                                  oIntentOBJColl:=oIntentOBJColl,
                                                                  oPlacementPoint:=oPlacementPoint,
                                                                  oDimensionTypeEnum:=oDimensionTypeEnum)

            Case 2
                ' https://forums.autodesk.com/t5/inventor-forum/problem-programming-double-driven-dimension/m-p/10887913#M6932

                oDimSets = f_Sheet_Dims_ChainDimensionSets_Add(oTSheet:=oTSheet,
                                                               oIntentOBJColl:=oIntentOBJColl,
                                                               oPlacementPoint:=oPlacementPoint,
                                                               oDimensionTypeEnum:=oDimensionTypeEnum)

        End Select

        Return oDimSets
    End Function


    ''' <summary>
    ''' The return type depends on the set kind. Ordinate and baseline sets give a single dimension,
    ''' while a chain set gives the enumerator from AddMembers. An unknown set kind gives Nothing.
    ''' </summary>
    Friend Function f_Sheet_Dims_DimensionSet_AddMember(ByRef oDimSets As Object, ByRef oMember As Object) As Object
        Try

            If f_Sheet_Dims_DimensionSet_IsOrdinateDimensionSet(oDimSets) Then
                Return f_Sheet_Dims_OrdinateDimensionSet_AddMember(oOrdinateDimSet:=oDimSets,
                                                                   oMember:=oMember)
            End If

            If f_Sheet_Dims_DimensionSet_IsBaselineSetMember(oDimSets) Then
                Return f_Sheet_Dims_BaselineDimensionSet_AddMember(oBaselineDimensionSet:=oDimSets,
                                                                   DimensionOrGeometry:=oMember)
            End If

            If f_Sheet_Dims_DimensionSet_IsChainSetMember(oDimSets) Then
                Return f_Sheet_Dims_ChainDimensionSet_AddMembers(oChainDimensionSet:=oDimSets,
                                                                  oDimensionOrGeometry:=oMember)
            End If

        Catch : End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Adds each intent separately and collects the results. A result that is an ObjectCollection
    ''' is flattened into oColl, and Nothing results are skipped. For example, three intents on an
    ''' ordinate set where one add fails give two items. A non-GeometryIntent element throws, and
    ''' then the partial results are lost and Nothing is returned.
    ''' </summary>
    Friend Function f_Sheet_Dims_DimensionSet_AddMembers(ByRef oDimSets As Object, oIntents As Object) As Inventor.ObjectCollection
        Try

            Dim oColl As Inventor.ObjectCollection = f_OBJColl_Create_New_OBJColl()

            For Each oIntent As Inventor.GeometryIntent In oIntents
                Dim oTemp As Object = f_Sheet_Dims_DimensionSet_AddMember(oDimSets:=oDimSets,
                                                                          oMember:=oIntent)
                If oTemp Is Nothing = False Then

                    If f_Object_IsObjectCollection(oTemp) = True Then
                        S_OBJColl_Move_Items_to_source(oColl,
                                                       oTemp)
                    Else
                        S_OBJColl_add_OBJ(oColl,
                                          oTemp)
                    End If
                End If
            Next

            Return oColl

        Catch : End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' The three type tests are separate Ifs, not ElseIf, so if more than one matched, the last
    ''' match would decide the result. The calls on oDimSets are late-bound because the parameter is
    ''' Object.
    ''' </summary>
    Friend Function f_Sheet_Dims_DimensionSet_OriginPoint(ByVal oDimSets As Object) As Inventor.GeometryIntent
        Try

            Dim oOriginPoint As Inventor.GeometryIntent = Nothing

            If f_Sheet_Dims_DimensionSet_IsOrdinateDimensionSet(oDimSets) Then
                ' For an ordinate set, the origin comes from its origin member, not from the set
                ' itself.
                oOriginPoint = CType(oDimSets.OriginMember.OriginPoint, Inventor.GeometryIntent)
            End If

            If f_Sheet_Dims_DimensionSet_IsBaselineSetMember(oDimSets) Then
                oOriginPoint = CType(oDimSets.OriginPoint, Inventor.GeometryIntent)
            End If

            If f_Sheet_Dims_DimensionSet_IsChainSetMember(oDimSets) Then
                ' A chain set's origin is taken from its first member (index 1). An empty set
                ' makes Item(1) throw, and the Catch then returns Nothing.
                oOriginPoint = CType(oDimSets.Members.Item(1).OriginPoint, Inventor.GeometryIntent)
            End If

            Return oOriginPoint

        Catch : End Try

        Return Nothing
    End Function

#End Region
#End Region

End Class
