' Places hole and thread notes on an Inventor drawing sheet next to each given drawing curve. For
' each curve it tries four diagonal directions and picks the one whose predicted text box, leader
' and anchor collide least with sheet obstacles and with notes already placed in the same batch.
' The batch entry point collects obstacles once, then evaluates candidate cells for each curve,
' scores them, reuses or creates a note, and records that note's measured box, leader and anchor
' in three dictionaries keyed by note. Those dictionaries are the shared state: later placements
' are scored against earlier ones, and the relocation pass reads and rewrites them as it replaces
' notes that still score 100 or more.
Imports System.Runtime.InteropServices

Imports Inventor

Imports SolnoFen
Imports SolnoFen.Shield

Partial Friend Class InventorHelpers

#Region "~> HoleandThreadNotes"

    ''' <summary>
    ''' Crea un GeometryIntent gestionando casos entrantes
    ''' que son CenterMarks y devuelve su punto en la hoja.
    ''' </summary>
    Private Function FindIntentPoint(oTSheet As Sheet, _
                                     oDC As Object) As Point2d
        ' Falls back from a midpoint intent to a center intent only when the curve reports no
        ' midpoint and is a circle, circular arc or B-spline. Any exception, including a
        ' late-bound property missing on oDC, yields Nothing instead of propagating.
        Try
            Dim oPit As PointIntentEnum = PointIntentEnum.kMidPointIntent

            ' Los centermarks son curvas de tipo circulo que no admiten
            ' un kMidPointIntent ... ¿por qué?
            If f_DrawCurve_MidPoint(oDC) Is Nothing Then
                ' oDC is late bound, so CurveType is resolved at run time, and an object without
                ' it throws into the Catch below.
                If oDC.CurveType = Curve2dTypeEnum.kCircleCurve2d OrElse _
                   oDC.CurveType = Curve2dTypeEnum.kCircularArcCurve2d OrElse _
                   oDC.CurveType = Curve2dTypeEnum.kBSplineCurve2d Then
                    oPit = PointIntentEnum.kCenterPointIntent
                End If
            End If

            Dim oGE As GeometryIntent = f_Sheet_GeometryIntent_CreateGeometryIntent(oTSheet, _
                                                                                    oDC, _
                                                                                    oPit)
            If oGE Is Nothing Then Return Nothing

            FindIntentPoint = oGE.PointOnSheet
        Catch
            FindIntentPoint = Nothing
        End Try
    End Function


    ''' <summary>
    ''' Extrae de un objeto DrawCurve la información necesaria para crear
    ''' una hash para establecer groups de notas de agujero.
    ''' </summary>
    Private Function BuildCurveKey(oDC As Object) As String
        ' Joins edge type, curve type and scaled radius with a separator, so curves that match on
        ' all three get the same key. Each part falls back on its own when it cannot be read:
        ' empty text for the types and -1 for the radius.
        Try
            Dim sTy As String = String.Empty

            Try
                sTy = oDC.Type.ToString
            Catch

            End Try

            Dim sCT As String = String.Empty

            Try
                sCT = oDC.CurveType.ToString
            Catch

            End Try

            Dim dR As Double = -1

            Try
                ' If the radius cannot be read, dR stays -1 and the radius part of the key becomes
                ' -100.
                dR = f_DrawingCurve_Radius(oDC)
            Catch

            End Try

            ' Si vemos los radios de las circunferencias,
            ' los encontramos variables de 5 a 7 decimales.
            ' Multiplicar por 100 creo que es suficiente ...
            Dim iR As Long = CLng(dR * 100)

            ' The radius is scaled by 100 and rounded to the nearest whole number by CLng, so
            ' small decimal noise collapses. For example, 2.49996 becomes 249.996 and then 250,
            ' the same as 2.5.
            BuildCurveKey = sTy & StringLookup.GetString(-703974800) & sCT & StringLookup.GetString(-703974800) & iR.ToString
        Catch
            BuildCurveKey = Nothing
        End Try
    End Function


    ''' <summary>
    ''' Stores a candidate note rectangle and leader corner relative to an end point, with x extents
    ''' scaled by cb.StartY/dO and y extents by cb.EndX/dTargetLineY. Radius and SpanX receive min
    ''' and max x, Angle and SpanY receive min and max y, Offset and Length hold the anchor, and
    ''' Width and Height hold the leader corner. IsExterior records whether a leader corner applies,
    ''' and EndY records the offset the geometry was built for.
    ''' </summary>
    Private Sub SetCellBounds(cb As HoleNoteEntry,
                              dEndX As Double, dEndY As Double,
                              dCX As Double, dCY As Double,
                              dCW As Double, dCH As Double,
                              dOX As Double, dOY As Double,
                              bHas25 As Boolean,
                              [dO] As Double, dTargetLineY As Double,
                              dFixAng As Double)

        ' Factores de conversión de las coordenadas de referencia
        Dim dWF As Double = If([dO] = 0, 1, cb.StartY / [dO])
        ' Each factor becomes 1 when its divisor is zero, so a zero reference never divides.
        Dim dHF As Double = If(dTargetLineY = 0, 1, cb.EndX / dTargetLineY)

        Dim dAX As Double = dCX * dWF
        Dim dCX_ As Double = dCW * dWF

        Dim dAY As Double = dCY * dHF
        Dim dCY_ As Double = dCH * dHF

        ' Min and Max keep the bounds ordered even when the width is negative. For example, with
        ' dEndX 10, dAX -2 and dCX_ 6, Radius is 8 and SpanX is 16.
        cb.Radius = dEndX + Math.Min(dAX, dCX_)
        cb.SpanX = dEndX + Math.Max(dAX, dCX_)
        cb.Angle = dEndY + Math.Min(dAY, dCY_)
        cb.SpanY = dEndY + Math.Max(dAY, dCY_)

        ' The anchor is stored unscaled; only the box and the leader corner use the scale factors.
        cb.Offset = dEndX
        cb.Length = dEndY
        cb.Width = dEndX + dOX * dWF
        cb.Height = dEndY + dOY * dHF
        cb.IsExterior = bHas25
        ' TryGetCellGeometry later shifts the geometry by the difference between a requested
        ' offset and this stored one.
        cb.EndY = dFixAng
        ' The placement loops and TryGetCellGeometry skip any entry without this flag.
        cb.IsFixed = True
    End Sub

    ''' <summary>
    ''' Recupera la caja, la polilínea y el punto de anclaje
    ''' de una celda para un offset determinado.
    ''' </summary>
    Private Function TryGetCellGeometry(cb As HoleNoteEntry,
                                        dFixAng As Double,
                                        ByRef oBox As Inventor.Box2d,
                                        ByRef oPoly As Tuple(Of Inventor.Point2d, Inventor.Point2d),
                                        ByRef oPoint As Inventor.Point2d) As Boolean

        ' All outputs are cleared first, so on any False return the caller sees Nothing in every
        ' ByRef argument.
        oBox = Nothing
        oPoly = Nothing
        oPoint = Nothing

        If cb Is Nothing OrElse cb.IsFixed = False Then Return False

        ' Con el dO (offset) de la caja recuperamos los offset de los puntos
        Dim dOffsetX As Double = (dFixAng - cb.EndY) * cb.StartY
        ' The shift grows linearly with the gap between the requested offset and the stored EndY,
        ' using StartY and EndX as per-unit x and y rates. For example, stored 2.5, requested 3.5
        ' and both rates 0.7 move the box up and right by 0.7. Asking for the stored offset gives
        ' no shift.
        Dim dOffsetY As Double = (dFixAng - cb.EndY) * cb.EndX

        ' Clonamos la caja
        oBox = f_Box2d_CreateBox2d(cb.Radius + dOffsetX, _
                                   cb.Angle + dOffsetY, _
                                   cb.SpanX + dOffsetX, _
                                   cb.SpanY + dOffsetY)
        ' Only a failed box aborts; the anchor and leader below may still end up Nothing.
        If oBox Is Nothing Then Return False

        ' Clonamos (cambió?) el punto de anclaje
        oPoint = f_Points_CreatePoint2D(cb.Offset, _
                                        cb.Length)

        ' Clonamos la polilinea quebrada
        If cb.IsExterior Then
            ' Only the leader corner moves with the offset, and the anchor stays put. When
            ' IsExterior is False, oPoly stays Nothing, so scoring skips every leader crossing
            ' test for this candidate.
            Dim oCPX As Point2d = f_Points_CreatePoint2D(cb.Width + dOffsetX, _
                                                         cb.Height + dOffsetY)

            oPoly = New Tuple(Of Point2d, Point2d)(oPoint, oCPX)
        End If

        ' Returns True once the box exists, whether or not a leader was built.
        TryGetCellGeometry = True
    End Function


    ''' <summary>
    ''' Reutiliza la nota de la celda elegida si el offset coincide;
    ''' elimina las demás notas y, si no hay ninguna, crea una nueva.
    ''' </summary>
    Private Function ReuseOrCreateNote(oTSheet As Sheet, _
                                       oDC As Object, _
                                       oCells As Dictionary(Of Double, HoleNoteEntry), _
                                       dAng As Double, _
                                       dOff As Double) As HoleThreadNote
        ' At most one existing note survives this call: the one at the chosen angle, and only if
        ' its stored offset is within 0.0001 of dOff. Every other note held by the cells is
        ' deleted, and a new note is created only when none was kept.
        Dim oBest As HoleNoteEntry
        Dim oHTN As HoleThreadNote = Nothing
        oBest = Nothing

        ' Keys are Doubles compared exactly; they match because callers use the same angle
        ' literals for evaluation and choice.
        If oCells.ContainsKey(dAng) Then
            oBest = oCells(dAng)
        End If

        Dim oCell As HoleNoteEntry
        Dim bReuse As Boolean = oBest IsNot Nothing AndAlso oBest.IsFixed AndAlso _
                                oBest.HoleNote IsNot Nothing AndAlso Math.Abs(dOff - oBest.EndY) < 0.0001

        For Each oKV As KeyValuePair(Of Double, HoleNoteEntry) In oCells
            oCell = oKV.Value
            If oCell.HoleNote IsNot Nothing Then
                ' Is compares identity, so only the chosen entry's note is spared even if another
                ' cell holds an equal value.
                If bReuse AndAlso oCell Is oBest Then
                    oHTN = oCell.HoleNote
                Else
                    Try
                        ' Delete failures are swallowed, so a note that refuses deletion stays on
                        ' the sheet untracked.
                        oCell.HoleNote.Delete()
                    Catch
                    End Try
                End If
            End If
        Next

        If oHTN Is Nothing Then
            Try
                ' Creation failures leave oHTN as Nothing, which the caller treats as no note
                ' placed.
                oHTN = CreateHoleNote(oTSheet, oDC, dAng, dOff)
            Catch
            End Try
        End If

        Return oHTN
    End Function


    ''' <summary>
    ''' Builds the obstacle set and the three tracking dictionaries once per call, then places each
    ''' curve's note against everything placed before it, so list order affects the result. Failures
    ''' for a single curve are swallowed and that curve is skipped. Only non-Nothing notes enter the
    ''' returned collection.
    ''' </summary>
    Friend Function f_HoleAndThreadNotes_AddFromDCs(ByRef oTSheet As Sheet, _
                                                    oListofDC As Object) As ObjectCollection
        Dim oColl As ObjectCollection = f_OBJColl_Create_New_OBJColl()
        Dim iTotal, iCount As Integer
        Dim oHTN As HoleThreadNote
        ' Obstacles are collected before any note is placed, so notes placed in this batch are
        ' tracked only through the dictionaries, not through oFO.
        Dim oFO As FixObstacles = CollectObstacleBoxes(oTSheet)
        Dim oBoxes As New Dictionary(Of HoleThreadNote, Box2d)
        Dim oLeaders As New Dictionary(Of HoleThreadNote, Tuple(Of Point2d, Point2d))
        Dim oInfos As New Dictionary(Of HoleThreadNote, BatchNoteInfo)
        _curveCache = New Dictionary(Of String, CurveCacheEntry)

        iTotal = 0
        Try
            ' The total is read through a late-bound property whose name comes from the lookup. If
            ' the read fails, iTotal stays 0, progress messages are suppressed, and the loop still
            ' runs.
            iTotal = CInt(CallByName(oListofDC, StringLookup.GetString(-703972002), CallType.Get))
        Catch
        End Try

        iCount = 0
        ' Late-bound enumeration: oListofDC only needs to be enumerable, and each item is handled
        ' as Object.
        For Each oDC As Object In oListofDC
            iCount += 1
            If iTotal > 0 Then
                f_StatusBar(StringLookup.GetString(-703954964) & CStr(iCount) & StringLookup.GetString(-703971977) & CStr(iTotal))
            End If

            Try
                oHTN = PlaceNoteAvoidingObstacles(oTSheet, oDC, oFO, oBoxes, oLeaders, oInfos)
                If oHTN IsNot Nothing Then
                    S_OBJColl_add_OBJ(oColl, oHTN)
                End If
            Catch
            End Try
        Next

        S_OBJColl_UpdateIfEmpty(oColl)
        Return oColl
    End Function


    ''' <summary>
    ''' Busca la dirección y el offset con menor penalización
    ''' y coloca la nota de agujero.
    ''' </summary>
    Private Function PlaceNoteAvoidingObstacles(oTSheet As Sheet, _
                                                oDC As Object, _
                                                oFO As FixObstacles, _
                                                oBoxes As Dictionary(Of HoleThreadNote, Box2d), _
                                                oLeaders As Dictionary(Of HoleThreadNote, Tuple(Of Point2d, Point2d)), _
                                                oInfos As Dictionary(Of HoleThreadNote, BatchNoteInfo)) As HoleThreadNote
        ' Angles are tried in the order 45, 135, -135, -45, and the first candidate scoring under
        ' 100 wins at once. Otherwise the lowest score wins, and if no cell yields geometry, 45 at
        ' the first offset is used. Because any collision adds at least 500 and the direction bias
        ' is at most 30, a score under 100 means no collision.
        Dim oHTN As HoleThreadNote
        Dim dAng As Double
        Dim oCells As Dictionary(Of Double, HoleNoteEntry)
        Dim dBestAng, dBestOff As Double
        ' With a single offset the outer loop runs once, and cells are evaluated only at
        ' dOffsets(0).
        Dim dOffsets() As Double = {2.5}
        Dim dOff, dScore As Double
        Dim dAngles() As Double = {45, 135, -135, -45}

        ' If cells cannot be evaluated, no note is placed for this curve.
        oCells = EvaluateNoteCells(oTSheet, oDC, dAngles, dOffsets(0))
        If oCells Is Nothing Then Return Nothing

        dBestAng = 45
        dBestOff = dOffsets(0)
        Dim dBestScore As Double = Double.MaxValue
        Dim bFound As Boolean = False

        Dim oCell As HoleNoteEntry
        Dim oNoteBox As Box2d
        Dim oNoteLeader As Tuple(Of Point2d, Point2d)
        Dim oNotePoint As Point2d

        For Each dOff In dOffsets
            For Each dAng In dAngles
                If oCells.ContainsKey(dAng) Then
                    oCell = oCells(dAng)
                    If oCell.IsFixed Then
                        Dim oBox As Box2d = Nothing
                        Dim oLeader As Tuple(Of Point2d, Point2d) = Nothing
                        Dim oAnchor As Point2d = Nothing

                        If TryGetCellGeometry(oCell, dOff, oBox, oLeader, oAnchor) Then
                            ' Passing Nothing as the note means every stored note counts against
                            ' the candidate.
                            dScore = ScoreNotePlacement(Nothing, oBox, oLeader, oAnchor, dAng, oFO, oBoxes, oLeaders, oInfos)

                            ' Exit For leaves only the angle loop; bFound then breaks the offset
                            ' loop.
                            If dScore < 100 Then
                                dBestAng = dAng
                                dBestOff = dOff
                                bFound = True
                                Exit For
                            End If

                            ' The strict comparison keeps the earlier angle on ties, so preference
                            ' follows the array order.
                            If dScore < dBestScore Then
                                dBestScore = dScore
                                dBestAng = dAng
                                dBestOff = dOff
                            End If
                        End If
                    End If
                End If
            Next

            If bFound Then Exit For
        Next

        ' The note is created from the chosen cell, but the geometry recorded below is measured
        ' from the real note, not taken from the predicted cell.
        oHTN = ReuseOrCreateNote(oTSheet, oDC, oCells, dBestAng, dBestOff)
        If oHTN Is Nothing Then Return Nothing

        ' If the text box cannot be read, no box is stored, and later notes ignore this one in
        ' box-overlap checks.
        oNoteBox = GetNoteTextBox(oHTN)
        oNoteLeader = GetLeaderEndpoints(oHTN)
        oNotePoint = GetDimensionLinePoint(oHTN)

        StoreNotePlacement(oHTN, oNoteBox, oNoteLeader, oNotePoint, dBestAng, dBestOff, oDC, oBoxes, oLeaders, oInfos)

        Return oHTN
    End Function


    ''' <summary>
    ''' Recoloca las notas que siguen solapando con obstáculos u otras notas.
    ''' </summary>
    Private Sub RelocateOverlappingNotes(oTSheet As Sheet, _
                                         oFO As FixObstacles, _
                                         oBoxes As Dictionary(Of HoleThreadNote, Box2d), _
                                         oLeaders As Dictionary(Of HoleThreadNote, Tuple(Of Point2d, Point2d)), _
                                         oInfos As Dictionary(Of HoleThreadNote, BatchNoteInfo), _
                                         oColl As ObjectCollection)
        ' Re-scores every tracked note against all others. Each note that still reaches 100 or
        ' more is deleted and replaced with the best candidate, judged against the remaining
        ' notes. A candidate wins only if it beats the old score; otherwise the note is recreated
        ' at its old direction and offset.
        Dim oNew As HoleThreadNote
        Dim oInfo As BatchNoteInfo
        Dim oCells As Dictionary(Of Double, HoleNoteEntry)
        Dim dAng As Double
        Dim oDC As Object
        Dim dBestAng, dBestOff, dScore, dBestScore As Double
        Dim dOffsets(), dAngles() As Double
        Dim dOff As Double
        Dim oCell As HoleNoteEntry
        Dim dCScore As Double
        ' The loop runs over a snapshot of the keys because the dictionaries change inside it;
        ' replacement notes added during the pass are not revisited.
        Dim oNotes As New List(Of HoleThreadNote)(oInfos.Keys)
        Dim oBox As Box2d
        Dim oLeader As Tuple(Of Point2d, Point2d)
        Dim oCBox As Box2d
        Dim oCLeader As Tuple(Of Point2d, Point2d)
        Dim oCPoint As Point2d
        Dim oNBox As Box2d
        Dim oNLeader As Tuple(Of Point2d, Point2d)
        Dim oNPoint As Point2d

        For Each oHTN As HoleThreadNote In oNotes
            ' Notes already removed, or stored without a box, are skipped.
            If oInfos.ContainsKey(oHTN) AndAlso oBoxes.ContainsKey(oHTN) Then
                oInfo = oInfos(oHTN)
                oBox = oBoxes(oHTN)
                oLeader = If(oLeaders.ContainsKey(oHTN), oLeaders(oHTN), Nothing)

                dScore = ScoreNotePlacement(oHTN, oBox, oLeader, oInfo.HoleAttach, oInfo.Direction, oFO, oBoxes, oLeaders, oInfos)

                ' The threshold matches the initial placement, where any collision pushes the
                ' score to 500 or more.
                If Not (dScore < 100) Then
                    oDC = oInfo.Curve
                    dBestAng = oInfo.Direction
                    dBestOff = oInfo.Distance
                    dBestScore = dScore

                    ' The note is removed from tracking before candidates are scored, so it does
                    ' not penalize its own replacement.
                    oBoxes.Remove(oHTN)
                    oLeaders.Remove(oHTN)
                    oInfos.Remove(oHTN)

                    Try
                        oHTN.Delete()
                    Catch
                    End Try

                    dOffsets = New Double() {2.5}
                    dAngles = New Double() {45, 135, -135, -45}

                    ' Cells are evaluated afresh for the note's original curve, taken from the
                    ' stored info.
                    oCells = EvaluateNoteCells(oTSheet, oDC, dAngles, dOffsets(0))
                    oNew = Nothing

                    If oCells IsNot Nothing Then
                        For Each dOff In dOffsets
                            For Each dAng In dAngles
                                If oCells.ContainsKey(dAng) Then
                                    oCell = oCells(dAng)
                                    If oCell.IsFixed Then
                                        oCBox = Nothing
                                        oCLeader = Nothing
                                        oCPoint = Nothing

                                        If TryGetCellGeometry(oCell, dOff, oCBox, oCLeader, oCPoint) Then
                                            dCScore = ScoreNotePlacement(Nothing, oCBox, oCLeader, oCPoint, dAng, oFO, oBoxes, oLeaders, oInfos)

                                            ' dBestScore starts at the old score, so only a
                                            ' strictly better candidate replaces the old direction
                                            ' and offset.
                                            If dCScore < dBestScore Then
                                                dBestScore = dCScore
                                                dBestAng = dAng
                                                dBestOff = dOff
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                        Next

                        ' ReuseOrCreateNote also deletes any notes held by the freshly evaluated
                        ' cells before creating one.
                        oNew = ReuseOrCreateNote(oTSheet, oDC, oCells, dBestAng, dBestOff)
                    End If

                    ' Falls back to the original direction and offset when no cells were evaluated
                    ' or the reuse/create step produced nothing.
                    If oNew Is Nothing Then
                        dBestAng = oInfo.Direction
                        dBestOff = oInfo.Distance
                        Try
                            oNew = CreateHoleNote(oTSheet, oDC, dBestAng, dBestOff)
                        Catch
                        End Try
                    End If

                    ' The deleted note leaves the returned collection; a replacement, if any,
                    ' takes its place.
                    RemoveObjectFromCollection(oColl, oHTN)

                    ' The replacement is tracked like a new placement, so notes later in the
                    ' snapshot are scored against it.
                    If oNew IsNot Nothing Then
                        oNBox = GetNoteTextBox(oNew)
                        oNLeader = GetLeaderEndpoints(oNew)
                        oNPoint = GetDimensionLinePoint(oNew)

                        StoreNotePlacement(oNew, oNBox, oNLeader, oNPoint, dBestAng, dBestOff, oDC, oBoxes, oLeaders, oInfos)

                        S_OBJColl_add_OBJ(oColl, oNew)
                    End If
                End If
            End If
        Next
    End Sub


    ''' <summary>
    ''' Crea una nota de agujero desplazada en la dirección indicada.
    ''' </summary>
    Private Function CreateHoleNote(oTSheet As Sheet, _
                                    oDC As Object, _
                                    dAng As Double, _
                                    dOff As Double) As HoleThreadNote
        ' Uses the same midpoint or center intent rule as FindIntentPoint. It then offsets the
        ' note diagonally by dOff on both axes according to the direction: a point (10, 20) with
        ' -135 and dOff 2.5 gives (7.5, 17.5). Unknown angles behave like 45.
        Dim oGE As GeometryIntent
        Dim dX, dY As Double
        Dim oHTN As HoleThreadNote
        Dim oPit As PointIntentEnum = PointIntentEnum.kMidPointIntent

        If f_DrawCurve_MidPoint(oDC) Is Nothing Then
            ' Unlike FindIntentPoint, this has no Try, so a late-bound failure here reaches the
            ' caller, and both callers wrap the call.
            If oDC.CurveType = Curve2dTypeEnum.kCircleCurve2d OrElse _
               oDC.CurveType = Curve2dTypeEnum.kCircularArcCurve2d OrElse _
               oDC.CurveType = Curve2dTypeEnum.kBSplineCurve2d Then
                oPit = PointIntentEnum.kCenterPointIntent
            End If
        End If

        oGE = f_Sheet_GeometryIntent_CreateGeometryIntent(oTSheet, oDC, oPit)
        If oGE Is Nothing Then Return Nothing

        ' Select Case on a Double matches exactly, which holds because callers pass the literal
        ' angle values.
        Select Case dAng
            Case 45
                dX = dOff
                dY = dOff
            Case 135
                dX = -dOff
                dY = dOff
            Case -135
                dX = -dOff
                dY = -dOff
            Case -45
                dX = dOff
                dY = -dOff
            Case Else
                dX = dOff
                dY = dOff
        End Select

        Dim oPos As Point2d = f_Points_CreatePoint2D(oGE.PointOnSheet.X + dX, oGE.PointOnSheet.Y + dY)

        oHTN = f_Sheet_DrawingNotes_HoleThreadNotes_Add(oTSheet, oPos, oGE, False, Nothing)

        If oHTN Is Nothing Then
            ' If the add helper returns Nothing, a second helper is asked for a note on the same
            ' curve.
            oHTN = f_HoleAndThreadNotes_HoleThreadNote(oTSheet, oDC)
        End If

        If oHTN Is Nothing Then Return Nothing

        Try
            ' Formatting is applied only when the default-format helper returns False. Errors here
            ' are swallowed, and the note is still returned.
            If Not f_Sheet_DrawingNotes_HoleThreadNote_UseDefaultFormat(oHTN, Nothing) Then
                ' The tap drill option is set only for edges of type kUnknownEdge.
                If oDC.Type = DrawingEdgeTypeEnum.kUnknownEdge Then
                    f_Sheet_DrawingNotes_HoleThreadNote_TapDRill(oHTN, True)
                End If

                f_Sheet_DrawingNotes_HoleThreadNote_AddQTY(oHTN)
                f_Sheet_DrawingNotes_HoleThreadNot_UseCustomThreadDesignation(oHTN, True)
            End If
        Catch
        End Try

        Return oHTN
    End Function


    ''' <summary>
    ''' Calcula la penalización de una posición de nota según
    ''' los solapes con obstáculos, otras notas y sus directrices.
    ''' </summary>
    Private Function ScoreNotePlacement(oHTN As HoleThreadNote, _
                                        oBox As Box2d, _
                                        oLeader As Tuple(Of Point2d, Point2d), _
                                        oAnchor As Point2d, _
                                        dAng As Double, _
                                        oFO As FixObstacles, _
                                        oBoxes As Dictionary(Of HoleThreadNote, Box2d), _
                                        oLeaders As Dictionary(Of HoleThreadNote, Tuple(Of Point2d, Point2d)), _
                                        oInfos As Dictionary(Of HoleThreadNote, BatchNoteInfo)) As Double
        ' Sums penalties: 1000 for each obstacle box or other note box that overlaps, 800 for each
        ' obstacle edge or disc that touches the box, and 500 for each crossed leader or nearby
        ' same-direction anchor. A direction bias is then added. For example, overlapping one note
        ' and one edge at 135 gives 1000 + 800 + 10 = 1810.
        Dim dScore As Double = 0
        Dim oInfo As BatchNoteInfo

        ' A missing box gets a flat 10000, so such a candidate loses to any box with fewer than
        ' ten overlaps.
        If oBox Is Nothing Then Return 10000

        For Each oObs As Box2d In oFO.Boxes
            If BoxesOverlap(oBox, oObs) Then
                dScore += 1000
            End If
        Next

        For Each oKV As KeyValuePair(Of HoleThreadNote, Box2d) In oBoxes
            ' oHTN excludes the note's own entry during relocation; during first placement it is
            ' Nothing, so every stored note is compared.
            If oKV.Key IsNot oHTN AndAlso BoxesOverlap(oBox, oKV.Value) Then
                dScore += 1000
            End If
        Next

        For Each oEdge As Tuple(Of Point2d, Point2d) In oFO.Edges
            If LineIntersectsBox(oEdge.Item1, oEdge.Item2, oBox) Then
                dScore += 800
            End If
        Next

        For Each oDisc As Tuple(Of Point2d, Double) In oFO.Discs
            If CircleIntersectsBox(oBox, oDisc.Item1, oDisc.Item2) Then
                dScore += 800
            End If
        Next

        ' Leader crossings are checked only when a leader is known; a Nothing leader adds no
        ' leader penalty.
        If oLeader IsNot Nothing Then
            For Each oL As Tuple(Of Point2d, Point2d) In oFO.Leaders
                If SegmentsIntersect(oLeader.Item1, oLeader.Item2, oL.Item1, oL.Item2) Then
                    dScore += 500
                End If
            Next

            For Each oKV As KeyValuePair(Of HoleThreadNote, Tuple(Of Point2d, Point2d)) In oLeaders
                If oKV.Key IsNot oHTN AndAlso SegmentsIntersect(oLeader.Item1, oLeader.Item2, oKV.Value.Item1, oKV.Value.Item2) Then
                    dScore += 500
                End If
            Next
        End If

        If oAnchor IsNot Nothing Then
            For Each oKV As KeyValuePair(Of HoleThreadNote, BatchNoteInfo) In oInfos
                If oKV.Key IsNot oHTN Then
                    oInfo = oKV.Value
                    ' Penalizes two notes whose anchors lie within 3 units and point the same way
                    ' (within 0.1), since they would likely stack.
                    If oInfo.HoleAttach IsNot Nothing AndAlso oAnchor.DistanceTo(oInfo.HoleAttach) < 3 AndAlso _
                       Math.Abs(oInfo.Direction - dAng) < 0.1 Then
                        dScore += 500
                    End If
                End If
            Next
        End If

        ' The bias orders otherwise equal directions as 45, 135, -135, -45, and unknown angles add
        ' nothing.
        Select Case dAng
            Case 45
                dScore += 0
            Case 135
                dScore += 10
            Case -135
                dScore += 20
            Case -45
                dScore += 30
        End Select

        Return dScore
    End Function


    ''' <summary>
    ''' Guarda la caja, la directriz y la información de lote de una nota.
    ''' </summary>
    Private Sub StoreNotePlacement(oHTN As HoleThreadNote, _
                                   oBox As Box2d, _
                                   oLeader As Tuple(Of Point2d, Point2d), _
                                   oAnchor As Point2d, _
                                   dAng As Double, _
                                   dOff As Double, _
                                   oDC As Object, _
                                   oBoxes As Dictionary(Of HoleThreadNote, Box2d), _
                                   oLeaders As Dictionary(Of HoleThreadNote, Tuple(Of Point2d, Point2d)), _
                                   oInfos As Dictionary(Of HoleThreadNote, BatchNoteInfo))
        ' The box and leader are stored only when present, but info is always stored, so a note
        ' can be tracked in oInfos without a box.
        If oBox IsNot Nothing Then
            oBoxes(oHTN) = oBox
        End If

        If oLeader IsNot Nothing Then
            oLeaders(oHTN) = oLeader
        End If

        Dim oInfo As New BatchNoteInfo
        oInfo.HoleAttach = oAnchor
        oInfo.Direction = dAng
        oInfo.Distance = dOff
        oInfo.Curve = oDC
        oInfos(oHTN) = oInfo
    End Sub


    ''' <summary>
    ''' Returns the text range box; a missing text or any exception yields Nothing.
    ''' </summary>
    Private Function GetNoteTextBox(oHTN As HoleThreadNote) As Box2d
        Try
            If oHTN.Text IsNot Nothing Then
                Return oHTN.Text.RangeBox
            End If
        Catch
        End Try

        Return Nothing
    End Function


    Private Function GetLeaderEndpoints(oHTN As HoleThreadNote) As Tuple(Of Point2d, Point2d)
        Try
            ' The leader is approximated as one segment, from a dimension-line point read through
            ' a late-bound property named by the lookup to the text origin.
            Dim oP1 As Point2d = CType(CallByName(oHTN.DimensionLine, StringLookup.GetString(-703959003), CallType.Get), Point2d)
            Dim oP2 As Point2d = oHTN.Text.Origin

            If oP1 IsNot Nothing AndAlso oP2 IsNot Nothing Then
                Return New Tuple(Of Point2d, Point2d)(oP1, oP2)
            End If
        Catch
        End Try

        Return Nothing
    End Function


    ''' <summary>
    ''' Reads the same dimension-line point as the leader start; placement stores it as the note's
    ''' anchor.
    ''' </summary>
    Private Function GetDimensionLinePoint(oHTN As HoleThreadNote) As Point2d
        Try
            GetDimensionLinePoint = CType(CallByName(oHTN.DimensionLine, StringLookup.GetString(-703959003), CallType.Get), Point2d)
        Catch
            GetDimensionLinePoint = Nothing
        End Try
    End Function


    ''' <summary>
    ''' For each node from the enumerator, walks up through Parent links collecting positions, then
    ''' appends a segment for each consecutive pair of positions to dLPL. A chain of three positions
    ''' adds two segments. Any outer failure stops the walk, but segments already added stay in
    ''' dLPL.
    ''' </summary>
    Private Sub CollectLeaderSegments(oLN As Object, _
                                      dLPL As List(Of Tuple(Of Point2d, Point2d)))

        Try
            Dim oNodes As LeaderNodesEnumerator = CType(CallByName(oLN, StringLookup.GetString(-703955054), CallType.Get), LeaderNodesEnumerator)
            Dim dPoints As New List(Of Point2d)

            For Each oLNode As LeaderNode In oNodes
                ' The buffer is cleared for each starting node, so each chain is segmented
                ' separately; parents shared by several nodes can add the same segment more than
                ' once.
                dPoints.Clear()

                Do While Not oLNode Is Nothing
                    Try
                        ' A position that cannot be read is skipped, so its neighbours become
                        ' consecutive and are joined directly.
                        dPoints.Add(oLNode.Position)
                    Catch
                    End Try

                    Try
                        oLNode = oLNode.Parent
                    Catch
                        oLNode = Nothing
                    End Try
                Loop

                ' With fewer than two positions the loop range is empty and nothing is added.
                For idP = 0 To dPoints.Count - 2
                    If Not dPoints(idP) Is Nothing Then
                        If Not dPoints(idP + 1) Is Nothing Then
                            dLPL.Add(New Tuple(Of Point2d, Point2d)(dPoints(idP), dPoints(idP + 1)))
                        End If
                    End If
                Next
            Next
        Catch

        End Try
    End Sub

#End Region

End Class
