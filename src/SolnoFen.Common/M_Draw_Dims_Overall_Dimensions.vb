' Adds overall horizontal and vertical linear dimensions to an Inventor drawing view.
' Draw_Add_Overall_Dimensions stores the sheet and view in module fields and clears the shared
' intent list. intentum_evaluator then fills that list with point intents from the view's visible
' curves. The HZ and VK routines sort those intents by X or Y, pick the extreme ones through
' _GFilter_from_Keypoint, and place a dimension just outside the view. When both picked ends lie
' on the same circle, a diameter dimension is placed instead. Every call overwrites the module
' state, so the entry sub must run before the private routines.
Imports Inventor

Module M_Draw_Dims_Overall_Dimensions
    ''' <summary>
    ''' Helper whose filter narrows the collected intents to ones similar to a chosen keypoint.
    ''' </summary>
    Dim oAutoDim As New C_AutoDim

    Dim oSheet As Sheet
    Dim ofirstview As DrawingView
    ''' <summary>
    ''' Point intents collected from the current view; the layout routines read them after
    ''' intentum_evaluator fills them.
    ''' </summary>
    Dim objservation As New List(Of GeometryIntent)
    Dim oTG As TransientGeometry

    ''' <summary>A funkcio az Overall dimension generalasat vegzi!</summary>
    Friend Sub Draw_Add_Overall_Dimensions(ByRef oSheet As Inventor.Sheet,
                                           ByVal oView As Inventor.DrawingView,
                                           ByVal oHZ As Boolean,
                                           ByVal oVK As Boolean,
                       Optional ByRef oHZDim As LinearGeneralDimension = Nothing,
                       Optional ByRef oVKDim As LinearGeneralDimension = Nothing)
        ' Resets the sheet, view and intent list from the previous call before collecting intents
        ' for this view.
        oTG = g_inventorApplication.TransientGeometry

        M_Draw_Dims_Overall_Dimensions.oSheet = Nothing 'elozo ertek torlese
        M_Draw_Dims_Overall_Dimensions.oSheet = oSheet
        ofirstview = Nothing
        M_Draw_Dims_Overall_Dimensions.ofirstview = oView
        objservation.Clear()

        intentum_evaluator(oView)

        ' The horizontal pass runs first and receives oVK, so it only adds its diameter fallback
        ' when no vertical dimension was requested.
        If oHZ = True Then _Draw_Layout_HZ(oVK, oHZDim, oVKDim)

        If oVK = True Then _Draw_Layout_VK(oHZ, oHZDim, oVKDim)


    End Sub
    Private Sub _Draw_Layout_HZ(ByVal a_TopViewdim As Boolean,
                                ByRef a_HZdim As LinearGeneralDimension,
                                ByRef a_TotalHZDim As LinearGeneralDimension)
        GuiFactory.f_StatusBar("Top Dimension Generation")

        ' Sorted by descending X, so First is the rightmost intent and Last the leftmost.
        Dim oV = From s As GeometryIntent In objservation
                 Order By s.PointOnSheet.X Descending

        Dim fliptop As Boolean = True
        Dim oY = _Y_Defination_HZ(fliptop)
        Dim oG1 = _GFilter_from_Keypoint(oV, oV.First, True, fliptop)
        Dim oG2 = _GFilter_from_Keypoint(oV, oV.Last, True, fliptop)

        ' Midpoint X of the two ends, rounded to one decimal; for X values 12 and 4 this gives 12
        ' + (4 - 12) / 2 = 8.
        Dim bars = Math.Round(oG1.PointOnSheet.X + ((oG2.PointOnSheet.X - oG1.PointOnSheet.X) / 2), 1)
        'pont letrehozasa
        If _Check_DrawCurve_IntBetweenDimEnts(oG1.Geometry, oG2.Geometry) = False Then
            Dim d As Point2d = oTG.CreatePoint2d(bars, oY)
            a_HZdim = oSheet.DrawingDimensions.GeneralDimensions.AddLinear(d, oG1,
                                                                           oG2,
                                                                           DimensionTypeEnum.kHorizontalDimensionType, True)

            _Adjust_Dimentions_Size(a_HZdim)
            If a_HZdim.Attached = False Then a_HZdim.Delete()
        Else
            ' Both ends are on one circle, so a diameter dimension goes left of the view instead.
            ' The by-ref dimension passed in as oVKDim is deleted, and the error is swallowed if
            ' it is Nothing.
            If a_TopViewdim = False Then

                Dim d As Point2d = oTG.CreatePoint2d(ofirstview.Center.X - (ofirstview.Width / 2) - 1, ofirstview.Center.Y - 0.5)
                oSheet.DrawingDimensions.GeneralDimensions.AddDiameter(d, oG1)
                Try
                    a_TotalHZDim.Delete()
                Catch : Err.Clear()
                End Try


            End If
        End If

    End Sub
    ''' <summary>intent objektum analizise, illetve keypont kologatasa</summary>
    Private Function _GFilter_from_Keypoint(ByVal bfunctions As IOrderedEnumerable(Of GeometryIntent), ByVal obInte As GeometryIntent, ByVal f_X As Boolean, ByVal fliptop As Boolean) As GeometryIntent
        ' Copies the ordered sequence into a list for the filter call.
        Dim lisT As New List(Of GeometryIntent)
        lisT.AddRange(bfunctions)
        _GFilter_from_Keypoint = Nothing 'csak azert, hogy ne eroldjjon a vs

        If f_X = True Then 'xy
            ' Side code 2 is used when the dimension sits below the view and 3 when it sits above.
            Dim iSide As Integer = 2
            If fliptop = False Then iSide = 3
            Dim obs = oAutoDim.f_GetfilteredIntentsofSimilarIntent(lisT, obInte, iSide)
            Dim obsSorted = obs.OrderBy(Function(s) s.PointOnSheet.Y)
            ' Below the view the lowest-Y candidate is taken, above it the highest-Y one.
            If fliptop = True Then
                _GFilter_from_Keypoint = obsSorted.First
            Else
                _GFilter_from_Keypoint = obsSorted.Last
            End If
        Else
            ' Vertical pass: filters with code 1 and takes the candidate with the smallest X.
            Dim obs = oAutoDim.f_GetfilteredIntentsofSimilarIntent(lisT, obInte, 1)
            Dim obsSorted = obs.OrderBy(Function(s) s.PointOnSheet.X)
            _GFilter_from_Keypoint = obsSorted.First
        End If

        'ha nem mukodik az autokereso, akkor az intent visszaejtese
        If _GFilter_from_Keypoint Is Nothing Then
            Return obInte
        Else
            Return _GFilter_from_Keypoint
        End If

    End Function
    ''' <summary>alapadatok visszaadasa</summary>
    Private Function _Y_Defination_HZ(ByRef a As Boolean) As Double
        ' If the view label is at or above the view position, the dimension goes 2 units below the
        ' bottom edge and the flag is set True. Otherwise it goes 2 units above the top edge. With
        ' Position.Y 10 and Height 6, the first case gives 10 - 3 - 2 = 5.
        If _Check_View_LabelPosition_UpOrDown(ofirstview.Label, ofirstview.Position.Y) = True Then
            a = True
            Return Math.Round(ofirstview.Position.Y - ofirstview.Height / 2 - 2, 1)

        Else
            a = False
            Return Math.Round(ofirstview.Position.Y + ofirstview.Height / 2 + 2, 1)
        End If
    End Function
    Private Function _Check_View_LabelPosition_UpOrDown(ByVal alab As DrawingViewLabel, ByVal acomp As Double) As Boolean
        ' Ties count as up.
        If alab.Position.Y >= acomp Then Return True Else Return False
    End Function


    Private Sub _Draw_Layout_VK(ByVal a_lettop As Boolean, ByRef a_Vzaras As LinearGeneralDimension, ByRef a_vketaz As LinearGeneralDimension)
        GuiFactory.f_StatusBar("Left Dimension Generation")
        ' Sorted by descending Y, so First is the topmost intent and Last the bottommost.
        Dim oV = From s As GeometryIntent In objservation
                 Order By s.PointOnSheet.Y Descending

        Dim oG2 = _GFilter_from_Keypoint(oV, oV.Last, False, True)
        Dim oG1 = _GFilter_from_Keypoint(oV, oV.First, False, True)
        Dim bars = Math.Round(oG2.PointOnSheet.Y + ((oG1.PointOnSheet.Y - oG2.PointOnSheet.Y) / 2), 1)
        ' Dimension line X sits 2 units left of the view's left edge; with Center.X 10 and Width 8
        ' that is 10 - 4 - 2 = 4.
        Dim vyvonal As Double = Math.Round(ofirstview.Center.X - (ofirstview.Width / 2) - 2, 1)

        If _Check_DrawCurve_IntBetweenDimEnts(oG2.Geometry, oG1.Geometry) = False Then
            Dim d As Point2d = oTG.CreatePoint2d(vyvonal, bars)
            a_vketaz = oSheet.DrawingDimensions.GeneralDimensions.AddLinear(d, oG2,
                                                                            oG1,
                                                                            DimensionTypeEnum.kVerticalDimensionType, True)

            _Adjust_Dimentions_Size(a_vketaz)
            If a_vketaz.Attached = False Then a_vketaz.Delete()
        Else
            ' Diameter text is offset 1 right and 0.5 down from where the linear dimension would
            ' have gone.
            Dim d As Point2d = oTG.CreatePoint2d(vyvonal + 1, bars - 0.5)
            oSheet.DrawingDimensions.GeneralDimensions.AddDiameter(d, oG2)
        End If



    End Sub
    Private Function _Check_DrawCurve_IntBetweenDimEnts(ByVal a As DrawingCurve, ByVal B As DrawingCurve) As Boolean
        ' True only when both curves are circles and share the same first segment object, meaning
        ' the two ends lie on one circle; arcs and lines always yield False.
        If (a.ProjectedCurveType = Curve2dTypeEnum.kCircleCurve2d) And
           (B.ProjectedCurveType = Curve2dTypeEnum.kCircleCurve2d) Then
            If a.Segments.Item(1) Is B.Segments.Item(1) Then Return True
        End If
        Return False
    End Function
    ''' <summary>nem csak valid dimenzionalast pedzi, hanem ha nagyon kicsi teret foglal el, akkor kivulre rajzolja a nyilakat!</summary>
    Private Function _Adjust_Dimentions_Size(ByVal a As LinearGeneralDimension) As Boolean
        Try
            Dim oLen(1) As Double
            Dim oMinval(1) As Double
            Dim oMaxval(1) As Double

            ' oLine  = Dimension Line
            Dim oLine As LineSegment2d = a.DimensionLine
            ' oText = "Text Boundary",
            Dim oText = oTG.CreateLineSegment2d(a.Text.RangeBox.MinPoint, a.Text.RangeBox.MaxPoint)

            ' get the two parameters
            oText.Evaluator.GetParamExtents(oMinval(0), oMaxval(0))
            ' get the actual params
            oText.Evaluator.GetLengthAtParam(oMinval(0), oMaxval(0), oLen(0))

            oLine.Evaluator.GetParamExtents(oMinval(1), oMaxval(1))
            oLine.Evaluator.GetLengthAtParam(oMinval(1), oMaxval(1), oLen(1))

            ' Example: a text diagonal of 1.0 gives 1 + 0.3 = 1.3. A line of length 1.2 moves the
            ' arrows outside, while a line of 2.0 keeps them inside.
            If Math.Round(oLen(0), 0) + 0.3 * oLen(0) >= Math.Round(oLen(1), 2) Then a.ArrowheadsInside = False

        Catch
            Err.Clear()
        End Try
        Return False
    End Function

#Region "Intent evaluacio"
    Private Sub _Geometryintent_Evaluate(ByVal oObj As DrawingCurve, ByVal ointentTypes As Object, ByVal a_keypont As Boolean)
        ' Intents whose PointOnSheet is Nothing are dropped without being added.
        Dim newintent = oSheet.CreateGeometryIntent(oObj, ointentTypes)
        If Not newintent.PointOnSheet Is Nothing Then 'ha projektiv, vagy metszes 

            If a_keypont = True Then
                If _Is_DrawCurve_nearkeypont(newintent) = True Then objservation.Add(newintent)
            Else
                objservation.Add(newintent)

            End If

        End If


    End Sub
    ''' <summary>
    ''' Counts the intent as on its curve when GetParamAtPoint succeeds for the intent's sheet
    ''' point; any exception means False.
    ''' </summary>
    Private Function _Is_DrawCurve_nearkeypont(ByVal newintent As GeometryIntent) As Boolean
        Dim obs As DrawingCurve = newintent.Geometry
        Dim pObs = newintent.PointOnSheet
        Dim oPoints(1) As Double
        ' Empty guess and deviation arrays let the evaluator work without starting hints.
        Dim oGuessParams(-1) As Double
        Dim oMaxDeviations(-1) As Double
        Dim oParams(-1) As Double
        Dim oSolTypes(-1) As SolutionNatureEnum

        oPoints(0) = pObs.X
        oPoints(1) = pObs.Y

        Try
            obs.Evaluator2D.GetParamAtPoint(oPoints, oGuessParams, oMaxDeviations, oParams, oSolTypes)
        Catch
            Return False
        End Try

        Return True
    End Function
    Private Sub intentum_evaluator(ByVal oobject As DrawingView)
        For Each oCurve As DrawingCurve In oobject.DrawingCurves
            ' Hidden lines and curves coming from sketches are skipped entirely.
            If Not GuiFactory.f_DrawCurves_IsHiddenLine(oCurve) AndAlso Not GuiFactory.f_DrawCurves_DCurve_IsFromSketch(oCurve) Then
                Select Case oCurve.ProjectedCurveType
                    ' Unknown, B-spline and polyline curves contribute no intents.
                    Case Curve2dTypeEnum.kUnknownCurve2d
                    Case Curve2dTypeEnum.kBSplineCurve2d
                    Case Curve2dTypeEnum.kPolylineCurve2d
                    Case Curve2dTypeEnum.kCircleCurve2d,
                         Curve2dTypeEnum.kCircularArcCurve2d,
                         Curve2dTypeEnum.kEllipseFullCurve2d,
                         Curve2dTypeEnum.kEllipticalArcCurve2d

                        ' The four quadrant intents are kept only if the point checks out on the
                        ' curve; start and end intents below are added unchecked.
                        _Geometryintent_Evaluate(oCurve, PointIntentEnum.kCircularLeftPointIntent, True)
                        _Geometryintent_Evaluate(oCurve, PointIntentEnum.kCircularRightPointIntent, True)
                        _Geometryintent_Evaluate(oCurve, PointIntentEnum.kCircularTopPointIntent, True)
                        _Geometryintent_Evaluate(oCurve, PointIntentEnum.kCircularBottomPointIntent, True)


                        _Geometryintent_Evaluate(oCurve, PointIntentEnum.kEndPointIntent, False)
                        _Geometryintent_Evaluate(oCurve, PointIntentEnum.kStartPointIntent, False)

                    ' Straight lines contribute only their end and start points.
                    Case Curve2dTypeEnum.kLineCurve2d,
                         Curve2dTypeEnum.kLineSegmentCurve2d

                        _Geometryintent_Evaluate(oCurve, PointIntentEnum.kEndPointIntent, False)
                        _Geometryintent_Evaluate(oCurve, PointIntentEnum.kStartPointIntent, False)

                    Case Else
                End Select

            End If
        Next
    End Sub


#End Region

End Module
