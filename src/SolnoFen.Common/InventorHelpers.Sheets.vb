' Collects, filters and creates center lines and center marks on an Inventor drawing sheet, and
' groups the model faces those annotations are built from. Existing center lines and marks are
' matched to drawing views through their fit points or attached geometry intents, with a
' midpoint-in-view-range fallback for center lines. Automatic creation clears the sheet's center
' annotations, then goes through each view: circle and arc drawing curves, the faces they
' reference, the interior slot faces among those, and finally CreateCenterGroups. Separate face
' helpers sort cylindrical faces into interior and exterior ones, find shared edges, and cluster
' rounded faces by common axis and overlapping axial range. Many helpers swallow errors and return
' Nothing or partial results.
Partial Friend Class InventorHelpers


#Region "CenterLines_and_Marks"

    ''' <summary>
    ''' oInput chooses what to collect: 1 for center lines only, 2 for center marks only, 3 for
    ''' both. Any other value collects nothing. oDViews is passed unchanged to both collectors, and
    ''' Nothing there means every item on the sheet.
    ''' </summary>
    Friend Function f_Sheet_CenterLinesAndOrMarksThatBelongToDViews(ByRef oTSheet As Inventor.Sheet, ByVal oInput As Integer, Optional ByVal oDViews As Inventor.ObjectCollection = Nothing) As Inventor.ObjectCollection
        Dim oReturn As Inventor.ObjectCollection = f_OBJColl_Create_New_OBJColl()
        Dim oCenterLinesColl As Inventor.ObjectCollection = Nothing
        Dim oCenterMarksColl As Inventor.ObjectCollection = Nothing
        If oInput = 1 Or oInput = 3 Then
            oCenterLinesColl = f_Sheet_CenterLinesAllOrThatBelongToDViews(oTSheet, oDViews)
        End If
        If oInput = 2 Or oInput = 3 Then
            oCenterMarksColl = f_Sheet_CenterMarksAllOrThatBelongToDViews(oTSheet, oDViews)
        End If
        ' Center lines are appended before center marks, so lines come first in the combined
        ' result.
        If oCenterLinesColl IsNot Nothing Then S_OBJColl_Move_Items_to_source(oReturn, oCenterLinesColl)
        If oCenterMarksColl IsNot Nothing Then S_OBJColl_Move_Items_to_source(oReturn, oCenterMarksColl)
        S_OBJColl_UpdateIfEmpty(oReturn)
        Return oReturn
    End Function

    ''' <summary>
    ''' With no oDViews every center line on the sheet is returned. Otherwise a line is kept only
    ''' when the view it resolves to is an item of oDViews. An exception on one center line skips
    ''' that line and the loop continues.
    ''' </summary>
    Friend Function f_Sheet_CenterLinesAllOrThatBelongToDViews(ByRef oTSheet As Inventor.Sheet, Optional ByVal oDViews As Inventor.ObjectCollection = Nothing) As Inventor.ObjectCollection
        Dim oReturn As Inventor.ObjectCollection = f_OBJColl_Create_New_OBJColl()
        For Each oCenterLine As Inventor.CenterLine In oTSheet.CenterLines
            Try
                If oDViews Is Nothing Then
                    S_OBJColl_add_OBJ(oReturn, oCenterLine)
                Else
                    ' Resolution through the fit points is tried first. The midpoint test is a
                    ' fallback, and a line that neither method can place is skipped.
                    Dim oView As Inventor.DrawingView = f_Sheet_CenterLines_GetParentView(oCenterLine)
                    If oView Is Nothing Then oView = f_Sheet_CenterLine_GetParentView_ByMidpoint(oCenterLine, oDViews)
                    If oView Is Nothing Then Continue For
                    If f_OBJColl_CheckItemExists(oDViews, oView) Then S_OBJColl_add_OBJ(oReturn, oCenterLine)
                End If
            Catch
                Err.Clear()
            End Try
        Next
        S_OBJColl_UpdateIfEmpty(oReturn)
        Return oReturn
    End Function

    ''' <summary>
    ''' Walks the fit points from 1 to Count, since Inventor collections are 1-based, and returns
    ''' the first view that resolves. A fit point whose lookup throws is passed over. The result is
    ''' Nothing when fit points are unavailable or none resolves.
    ''' </summary>
    Friend Function f_Sheet_CenterLines_GetParentView(oCenterLine As Inventor.CenterLine) As Inventor.DrawingView
        Try
            Dim oFitPoints As Inventor.ObjectsEnumerator = f_Sheet_CenterLines_FitPoints(oCenterLine)
            If oFitPoints Is Nothing Then Return Nothing
            Dim oFitPointsCount As Integer = oFitPoints.Count
            For i As Integer = 1 To oFitPointsCount
                Dim oParentView As Inventor.DrawingView
                Try
                    oParentView = f_Sheet_FitPoint_GetParentView(oFitPoints(i))
                Catch ex As Exception
                    Continue For
                End Try
                If oParentView IsNot Nothing Then Return oParentView
            Next
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function


    ''' <summary>
    ''' Takes the straight midpoint between the start and end points and returns the first view, in
    ''' collection order, whose range box contains it. Where views overlap, the earlier one wins.
    ''' Example: start (2,4) and end (6,4) give midpoint (4,4), which lies inside a view with range
    ''' (3,1)-(10,8).
    ''' </summary>
    Friend Function f_Sheet_CenterLine_GetParentView_ByMidpoint(ByVal oCenterLine As Inventor.CenterLine, ByVal oDViews As Inventor.ObjectCollection) As Inventor.DrawingView
        Try
            If oCenterLine Is Nothing OrElse f_OBJColl_IsNothingOrEmpty(oDViews) Then Return Nothing

            ' Get the midpoint of the center line in sheet coordinates
            Dim oCenterLineStartPoint As Inventor.Point2d = oCenterLine.StartPoint
            Dim oCenterLineEndPoint As Inventor.Point2d = oCenterLine.EndPoint
            If oCenterLineStartPoint Is Nothing OrElse oCenterLineEndPoint Is Nothing Then Return Nothing
            Dim midpointX As Double = (oCenterLineStartPoint.X + oCenterLineEndPoint.X) / 2
            Dim midpointY As Double = (oCenterLineStartPoint.Y + oCenterLineEndPoint.Y) / 2

            ' Check each drawing view to see if its view range contains the midpoint.
            For Each oItem As Object In oDViews
                ' Items that are not DrawingView objects are ignored.
                Dim oDView As Inventor.DrawingView = TryCast(oItem, Inventor.DrawingView)
                If oDView Is Nothing Then Continue For
                Dim oRange() As Inventor.Point2d = f_Sheet_View_RangeBox(oDView)
                If oRange Is Nothing OrElse oRange.Length < 2 Then Continue For
                ' oRange(0) is treated as the minimum corner and oRange(1) as the maximum corner.
                ' The comparisons are inclusive, so a midpoint exactly on the boundary counts as
                ' inside.
                If midpointX >= oRange(0).X AndAlso midpointX <= oRange(1).X AndAlso
                   midpointY >= oRange(0).Y AndAlso midpointY <= oRange(1).Y Then
                    Return oDView
                End If
            Next

        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Dispatches on the late-bound Type. A geometry intent and a drawing curve resolve directly, a
    ''' center mark resolves through its attached entity, and a curve segment through its parent
    ''' curve. Any other type, or an exception, yields Nothing.
    ''' </summary>
    Friend Function f_Sheet_FitPoint_GetParentView(oObj As Object) As Inventor.DrawingView
        Try
            If oObj Is Nothing Then Return Nothing
            Select Case oObj.Type
                Case Inventor.ObjectTypeEnum.kGeometryIntentObject
                    Return f_Sheet_GeometryIntent_REFDView(oObj)
                Case Inventor.ObjectTypeEnum.kCentermarkObject
                    Dim oCenterMark As Inventor.CenterMark = oObj
                    Return f_Sheet_GeometryIntent_REFDView(oCenterMark.AttachedEntity)
                Case Inventor.ObjectTypeEnum.kDrawingCurveObject
                    Return f_DrawCurves_DrawCurve_RefView(oObj)
                Case Inventor.ObjectTypeEnum.kDrawingCurveSegmentObject
                    Dim oDrawCurveSegment As Inventor.DrawingCurveSegment = oObj
                    If oDrawCurveSegment IsNot Nothing AndAlso oDrawCurveSegment.Parent IsNot Nothing Then
                        Return f_DrawCurves_DrawCurve_RefView(oDrawCurveSegment.Parent)
                    End If
            End Select
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function


    ''' <summary>
    ''' The array has one slot per fit point, and fit point i goes to index i-1. A geometry intent
    ''' is stored as is, a center mark is replaced by its attached entity, and any other type leaves
    ''' Nothing in its slot, so callers must expect Nothing entries. Any exception makes the whole
    ''' call return Nothing.
    ''' </summary>
    Friend Function f_Sheet_CenterLines_Entities(oCenterLine As Inventor.CenterLine) As Inventor.GeometryIntent()
        Try
            Dim oFitPoints As Inventor.ObjectsEnumerator = f_Sheet_CenterLines_FitPoints(oCenterLine)
            If oFitPoints Is Nothing Then Return Nothing
            Dim oLines(oFitPoints.Count - 1) As Inventor.GeometryIntent
            For i As Integer = 1 To oFitPoints.Count
                Dim oLine As Inventor.GeometryIntent = Nothing
                Dim oFitPoint As Object = oFitPoints(i)
                If oFitPoint.Type <> Inventor.ObjectTypeEnum.kGeometryIntentObject Then
                    If oFitPoint.Type = Inventor.ObjectTypeEnum.kCentermarkObject Then
                        oLine = CType(oFitPoint, Inventor.CenterMark).AttachedEntity
                    End If
                Else
                    oLine = oFitPoint
                End If
                If oLine IsNot Nothing Then oLines(i - 1) = oLine
            Next
            Return oLines
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Wraps FitPoints so that callers get Nothing instead of an exception.
    ''' </summary>
    Friend Function f_Sheet_CenterLines_FitPoints(oCenterLine As Inventor.CenterLine) As Inventor.ObjectsEnumerator
        Try
            Return oCenterLine.FitPoints
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' GetBisectorEntities fills both slots by reference, which gives a two-element array. If the
    ''' call throws, the result is Nothing instead.
    ''' </summary>
    Friend Function f_Sheet_CenterLines_GetBisectorEntities(oCenterLine As Inventor.CenterLine) As Inventor.GeometryIntent()
        Try
            Dim oLines(1) As Inventor.GeometryIntent
            oCenterLine.GetBisectorEntities(oLines(0), oLines(1))
            Return oLines
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Uses the same filtering pattern as the center-line collector, but the view comes only from
    ''' the mark's attached entity, with no midpoint fallback.
    ''' </summary>
    Friend Function f_Sheet_CenterMarksAllOrThatBelongToDViews(ByRef oTSheet As Inventor.Sheet, Optional ByVal oDViews As Inventor.ObjectCollection = Nothing) As Inventor.ObjectCollection
        Dim oReturn As Inventor.ObjectCollection = f_OBJColl_Create_New_OBJColl()
        For Each oCenterMark As Inventor.CenterMark In oTSheet.CenterMarks
            Try
                If oDViews Is Nothing Then
                    S_OBJColl_add_OBJ(oReturn, oCenterMark)
                Else
                    Dim oDView As Inventor.DrawingView = f_Sheet_GeometryIntent_REFDView(oCenterMark.AttachedEntity)
                    If oDView Is Nothing Then Continue For
                    If f_OBJColl_CheckItemExists(oDViews, oDView) Then S_OBJColl_add_OBJ(oReturn, oCenterMark)
                End If
            Catch
                Err.Clear()
            End Try
        Next
        S_OBJColl_UpdateIfEmpty(oReturn)
        Return oReturn
    End Function

    ''' <summary>
    ''' Existing center lines and marks are removed before anything is analysed. Views are fetched
    ''' from the sheet when none are given. Each view runs through the pipeline on its own, and the
    ''' resulting collections are concatenated. A view that fails or yields nothing at any step is
    ''' skipped without stopping the others. Nothing is returned only when no view collection is
    ''' available.
    ''' </summary>
    Friend Function f_Sheet_Add_CenterLinesAndMarksFromDrawingViews(ByRef oTSheet As Inventor.Sheet, Optional oDviews As Inventor.ObjectCollection = Nothing) As List(Of Inventor.ObjectCollection)
        f_Sheet_RemoveAllCenterLinesAndMarks(oTSheet, True)
        If oDviews Is Nothing Then oDviews = f_Sheet_View_AllViews(oTSheet, True, False, False, False)

        If oDviews Is Nothing Then
            Return Nothing
        Else
            Dim oCenterLinesList As New List(Of Inventor.ObjectCollection)
            For Each oDview As Inventor.DrawingView In oDviews
                ' Pumping UI messages keeps the interface responsive and lets each status-bar
                ' update show during long per-view analysis.
                S_App_UserInterfaceManager_DoEvents()
                f_StatusBar("Analyse View: " & oDview.Name)
                Try
                    ' Curven aus den Views holen (nur Kreise und Kreisbögen)
                    Dim oDrawCurves As List(Of Object) = f_Sheet_VIEW_DrawCurves(Of Object)(oDview)
                    If f_List_CheckListIsNothingOrEmpty(oDrawCurves) Then Continue For

                    ' Only circular arcs and full circles pass the filter, because center
                    ' annotations belong to round geometry.
                    Dim oDrawCurvesFiltered As List(Of Object) = f_DrawingCurves_Filtered(Of Object)(oDrawCurves,
                                                                                                         {Inventor.Curve2dTypeEnum.kCircularArcCurve2d,
                                                                                                          Inventor.Curve2dTypeEnum.kCircleCurve2d},
                                                                                                         True,
                                                                                                         False,
                                                                                                         True,
                                                                                                         False)
                    If f_List_CheckListIsNothingOrEmpty(oDrawCurvesFiltered) Then Continue For

                    'Hole zu jeder Curve die referenzierten Faces
                    Dim oListOfRoundedFaces As List(Of Object) = f_DrawingCurves_CurvesRefFaces(oDrawCurvesFiltered)
                    If f_List_CheckListIsNothingOrEmpty(oListOfRoundedFaces) Then Continue For

                    'Finde alle Zylindrischen Slot- Flächen und Entferne diese aus der Sammelliste
                    Dim oAllSlotFaces As List(Of Object) = oListOfRoundedFaces.Where(Function(i) f_Faces_TangentiallyConnectedFaces_Count(i) = 3).ToList
                    If Not f_List_CheckListIsNothingOrEmpty(oAllSlotFaces) Then
                        ' The items of the first list are removed from the second list.
                        f_List_RemoveItems(oAllSlotFaces, oListOfRoundedFaces)
                    End If

                    ' Äußere Zylinder herausfiltern
                    Dim oListExteriorSlotFaces As New List(Of Object)
                    ' Gathers the exterior slot faces and then removes them, so only interior
                    ' faces reach CreateCenterGroups. An empty oAllSlotFaces passes through
                    ' unchanged.
                    For Each oFace As Inventor.Face In oAllSlotFaces
                        If Not f_Faces_CylindericalFaceIsExterior(oFace, True) Then Continue For
                        oListExteriorSlotFaces.Add(oFace)
                    Next
                    f_List_RemoveItems(oListExteriorSlotFaces, oAllSlotFaces)

                    f_StatusBar("Bohrungen sammeln")

                    Dim oRet_ObjColl As Inventor.ObjectCollection = f_OBJColl_Create_New_OBJColl()
                    f_StatusBar("Mittellinien einfügen ")
                    S_OBJColl_UpdateIfEmpty(oRet_ObjColl)

                    f_StatusBar("Mittellinien einfügen")
                    ' A view whose grouping comes back Nothing or empty adds nothing to the
                    ' result.
                    Dim oNewCenterLinesColl As List(Of Inventor.ObjectCollection) = CreateCenterGroups(oAllSlotFaces, oDview)
                    If f_List_CheckListIsNothingOrEmpty(oNewCenterLinesColl) Then Continue For
                    oCenterLinesList.AddRange(oNewCenterLinesColl)
                Catch
                    Err.Clear()
                End Try
            Next
            Return oCenterLinesList
        End If
    End Function
    ''' <summary>
    ''' Returns False only when the face normal at PointOnFace points toward the axis, meaning
    ''' material lies outside, as in a bore. Non-axial geometry, a zero dot product and any
    ''' exception all return True. Example: axis along Z through the origin and point (5,0,0), so
    ''' the vector to the axis is (-5,0,0). An outward normal (1,0,0) gives -5, which returns True,
    ''' while a normal (-1,0,0) gives 5, which returns False.
    ''' </summary>
    Friend Function f_Faces_CylindericalFaceIsExterior(oFace As Inventor.Face, Optional oSilent As Boolean = True) As Boolean
        Try
            Dim oTG As Inventor.TransientGeometry = f_Application_TransientGeometry()

            ' Hole die Zylinder-, Kegel- oder Torus-Geometrie der Fläche
            Dim oGeom As Object = oFace.Geometry
            Dim oAxisLine As Inventor.Line = Nothing

            ' Definiere die Zylinderachse aus den Geometrie-Daten
            If TypeOf oGeom Is Inventor.Cylinder Then
                Dim oZylinder As Inventor.Cylinder = oGeom
                oAxisLine = QuaneRia.GuiFactory.f_AI_Geo_CreateLine(oZylinder.BasePoint, oZylinder.AxisVector.AsVector())
            ElseIf TypeOf oGeom Is Inventor.Cone Then
                Dim oCone As Inventor.Cone = oGeom
                oAxisLine = QuaneRia.GuiFactory.f_AI_Geo_CreateLine(oCone.BasePoint, oCone.AxisVector.AsVector())
            ElseIf TypeOf oGeom Is Inventor.Torus Then
                Dim oTorus As Inventor.Torus = oGeom
                oAxisLine = QuaneRia.GuiFactory.f_AI_Geo_CreateLine(oTorus.CenterPoint, oTorus.AxisVector.AsVector())
            Else
                ' Fläche ist nicht zylindrisch, also keine gültige Bohrung
                Return True
            End If

            ' Ermittle die Oberflächennormale im Punkt auf der Fläche
            Dim oPoint As Inventor.Point = oFace.PointOnFace
            Dim oTrial(1) As Double
            Dim oNormal(2) As Double
            Dim oFaceEvaluator As Inventor.SurfaceEvaluator = oFace.Evaluator

            ' Maps the 3D point to surface parameters in oTrial, with empty guess and tolerance
            ' arrays. GetNormal then evaluates the normal at those parameters.
            oFaceEvaluator.GetParamAtPoint(
                                           New Double() {oPoint.X, oPoint.Y, oPoint.Z},
                                           New Double() {},
                                           New Double() {},
                                           oTrial,
                                           New Inventor.SolutionNatureEnum() {}
                                               )

            oFace.Evaluator.GetNormal(oTrial, oNormal)
            Dim orealnormal As Inventor.Vector = QuaneRia.GuiFactory.f_AI_Geo_CreateVector(oNormal(0), oNormal(1), oNormal(2))

            ' Berechne den projizierten Punkt auf der Achse
            Dim oAP As Inventor.Vector = oAxisLine.RootPoint.VectorTo(oPoint)
            Dim UAL As Inventor.Vector = oAxisLine.Direction.AsVector()
            Dim oRP As Double = oAP.DotProduct(UAL)
            Dim oSP As Inventor.Vector = UAL.Copy()
            oSP.ScaleBy(oRP)
            Dim oCP As Inventor.Point = oAxisLine.RootPoint.Copy
            oCP.TranslateBy(oSP)

            'Prüfe Normale
            Dim Result As Double = orealnormal.DotProduct(oPoint.VectorTo(oCP))
            If Result > 0 Then
                Return False
            Else
                Return True
            End If
        Catch
            Return True
        End Try
    End Function


    ''' <summary>
    ''' Selects faces with exactly three tangentially connected neighbours and returns Nothing when
    ''' there are none. When oRemoveExteriorFaces is True, the exterior faces are removed. Errors
    ''' are swallowed and give Nothing.
    ''' </summary>
    Friend Function f_Faces_AllSlotFacesGrouped(ByRef oListOfAllRoundedFaces As List(Of Object), Optional oRemoveExteriorFaces As Boolean = True) As List(Of List(Of Object))
        Try
            ' Finde alle Slot-Flächen und sortiere sie nach zylindrischen Flächen
            Dim oAllSlotFaces As List(Of Object) = oListOfAllRoundedFaces.Where(Function(i) f_Faces_TangentiallyConnectedFaces_Count(i) = 3).ToList()
            If f_List_CheckListIsNothingOrEmpty(oAllSlotFaces) Then Return Nothing
            ' Vorbereitung für das Sammeln der tangential verbundenen Flächen
            Dim oAllGroupedTangentialFaces_List As New List(Of List(Of Object))


            ' Entferne äußere zylindrische Flächen, wenn gewünscht
            If oRemoveExteriorFaces Then
                ' Where keeps the exterior faces, which the next call then removes from
                ' oAllSlotFaces.
                Dim _oAllSlotFaces As List(Of Object) = oAllSlotFaces.Where(Function(i) f_Faces_CylindericalFaceIsExterior(i, True)).ToList()
                f_List_RemoveItems(_oAllSlotFaces, oAllSlotFaces)
            End If

            For Each oZylFace As Inventor.Face In oAllSlotFaces
            Next


            Return oAllGroupedTangentialFaces_List
        Catch
            ' Fehler abfangen und nichts zurückgeben
            Err.Clear()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the edges shared by every face in the list, and Nothing for fewer than two faces.
    ''' Intersect is deferred, so all comparisons actually run inside ToList, where the Try still
    ''' catches their failures.
    ''' </summary>
    Friend Function f_Faces_GetCommonEdges(oFaces As List(Of Object)) As List(Of Object)
        Try
            If oFaces Is Nothing OrElse oFaces.Count < 2 Then
                Return Nothing
            End If

            ' Hole die Kanten der ersten Fläche als Ausgangspunkt
            Dim commonEdges As IEnumerable(Of Object) = CType(oFaces(0).Edges, System.Collections.IEnumerable).Cast(Of Object)()

            ' Iteriere durch alle folgenden Flächen und bilde die Schnittmenge der Kanten
            For i As Integer = 1 To oFaces.Count - 1
                ' Each pass narrows the running set. Example: A{e1,e2,e3}, B{e2,e3,e4} and C{e3}
                ' leave {e3}.
                commonEdges = commonEdges.Intersect(CType(oFaces(i).Edges, System.Collections.IEnumerable).Cast(Of Object)())
            Next

            ' Rückgabe der gemeinsamen Kanten als Liste von EDGE-Objekten
            Return commonEdges.ToList()
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' A two-face version of the common-edge search that converts both Edges collections to lists
    ''' before intersecting them.
    ''' </summary>
    Friend Function f_Faces_GetMutualEdges(oFace1 As Object, oFace2 As Object) As List(Of Object)

        Try
            If oFace1 Is Nothing Or oFace2 Is Nothing Then Return Nothing
            Dim oFace1Edges As List(Of Object) = f_OBJColl_ConvertToList(Of Object)(oFace1.Edges)
            Dim oFace2Edges As List(Of Object) = f_OBJColl_ConvertToList(Of Object)(oFace2.Edges)
            Return oFace1Edges.Intersect(oFace2Edges).ToList
        Catch
            Err.Clear()
        End Try
        Return Nothing

    End Function


    ''' <summary>
    ''' Groups the faces first by collinear axis, then into clusters of overlapping ranges along
    ''' that axis. Each cluster is keyed by the axis clipped to the cluster bounds, with its faces
    ''' ordered by the group's distance selector. Faces without an axis line are dropped. Any
    ''' failure outside the inner loops returns Nothing.
    ''' </summary>
    Friend Function f_Faces_Rounded_GroupedBySameAxis(oListOfAllRoundedFaces As List(Of Object)) As Dictionary(Of Object, List(Of Object))
        Dim oGroup As GroupContext = Nothing
        Try
            Dim dictFacesByAxis As New Dictionary(Of Inventor.Line, List(Of Object))()

            ' Schritt 1: Gruppierung der Faces nach kolinearer Achse
            For Each oFace As Object In oListOfAllRoundedFaces
                Dim axisLine As Inventor.Line = f_Faces_Face_AxisLine(oFace)

                ' Wenn die Axis nicht gefunden wurde, ignorieren
                If axisLine Is Nothing Then Continue For
                ' Finde, ob bereits eine Gruppe mit dieser Achse existiert
                Dim groupExists As Boolean = False

                ' Check auf kolineare Achsen und bereits gruppierte Faces
                For Each existingAxis As Inventor.Line In dictFacesByAxis.Keys
                    ' A face joins the first existing axis that is collinear within 0.0001.
                    ' Otherwise it starts a new key.
                    If existingAxis.IsColinearTo(axisLine, 0.0001) Then
                        ' Gruppe existiert bereits, füge das Face hinzu
                        dictFacesByAxis(existingAxis).Add(oFace)
                        groupExists = True
                        Exit For
                    End If
                Next

                ' Wenn keine Gruppe existiert, eine neue Gruppe erstellen
                If Not groupExists Then
                    Me.f_List_Dictionary_Add(dictFacesByAxis, axisLine, f_List_CreateNewAndAddItems(Of Object)(oFace, Nothing))
                End If
            Next


            Dim GroupedByRadius_Dictionary As New Dictionary(Of Object, List(Of Object))

            For Each kvp As KeyValuePair(Of Inventor.Line, List(Of Object)) In dictFacesByAxis
                'Für jede Kreisbahn
                oGroup = New GroupContext(oGroup)
                oGroup.Owner = Me
                oGroup.ReferenceLine = f_List_Dictionary_KeyValuePair_Key(kvp)
                Dim rawFaces As List(Of Object) = f_List_Dictionary_KeyValuePair_Value(kvp)

                ' Schritt 2: Flächen Objekte erstellen mit Bereich auf der Achse
                Dim facePositions As New List(Of BoundsState)

                For Each oFace As Object In rawFaces
                    facePositions.Add(New BoundsState(New List(Of Object) From {oFace}, oGroup.ReferenceLine))
                Next

                ' Schritt 3: Sortieren nach Anfang des Bereichs
                facePositions = f_List_OrderBy(facePositions, Function(i) i.MinValue, False, Nothing)

                ' Schritt 4: Clusterbildung
                Dim groupedFaces As New List(Of BoundsState)

                If facePositions.Count > 0 Then

                    ' Starte das erste Cluster
                    Dim currentZFace As BoundsState = facePositions(0)
                    ' The next face merges while its MinValue is no more than 0.5 beyond the
                    ' current MaxValue. Example: with a current MaxValue of 2, a face starting at
                    ' 2.3 merges because 2.3 ≤ 2.5, while one starting at 2.6 opens a new cluster.
                    Dim oCircleTolerance As Double = 0.5
                    For i As Integer = 1 To facePositions.Count - 1
                        Try
                            Dim nextZFace As BoundsState = facePositions(i)

                            If nextZFace.MinValue <= currentZFace.MaxValue + oCircleTolerance Then
                                ' Füge Face zum aktuellen Cluster hinzu
                                currentZFace.Merge(nextZFace, oGroup.ReferenceLine)

                            Else
                                ' Neues Cluster starten
                                groupedFaces.Add(currentZFace)
                                currentZFace = nextZFace
                            End If
                        Catch
                            Err.Clear()
                        End Try
                    Next

                    ' Füge das letzte Cluster hinzu
                    Me.f_List_Add(groupedFaces, currentZFace, True)
                End If

                For Each oZface As BoundsState In groupedFaces
                    ' Schritt 5: Achse auf den Bereich des Clusters beschneiden
                    Dim oAxisSegment As Inventor.LineSegment = Me.ClipLineToBox(oGroup.ReferenceLine.RootPoint, oGroup.ReferenceLine.Direction.AsVector(), oZface.Bounds)
                    If oAxisSegment Is Nothing Then Continue For

                    ' Schritt 6: Face-Objekte nach Distanz sortieren
                    If oGroup.DistanceSelector Is Nothing Then oGroup.DistanceSelector = AddressOf oGroup.ComputeDistance
                    Dim sortedFaces As List(Of Object) = f_List_OrderBy(oZface.Items, oGroup.DistanceSelector, True, Nothing)
                    If Not f_List_CheckListIsNothing(sortedFaces) Then
                        Me.f_List_Dictionary_Add(Of Object, List(Of Object))(GroupedByRadius_Dictionary, oAxisSegment, sortedFaces)
                    End If
                Next
            Next
            Return GroupedByRadius_Dictionary
        Catch
        End Try

        Return Nothing
    End Function

#End Region

End Class
