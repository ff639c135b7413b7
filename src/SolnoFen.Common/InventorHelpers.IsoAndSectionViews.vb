' Groups drawing-view helpers for four jobs: waiting on view updates, recognising isometric views,
' estimating isometric extents and building section views from a sketched cutting line. The
' simplified section method drives the section path. It names and creates the cutting sketch,
' passes it to f_Sheet_View_AddSectionView with a style from GetAlternateViewStyle, reverses the
' view for first-angle projection, and then hides the sketch curves in the parent view.
' f_Sheet_View_AddSectionalLine and SetSketchLineLayer build a single constrained line across a
' view and move it to a styled layer. Several methods clear errors and return Nothing or False
' instead of throwing.
Option Explicit On
Imports Inventor

Partial Friend Class InventorHelpers

#Region "Sheet View Busy/Updated"

    ''' <summary>
    ''' Pumps UI events between checks so the view can finish updating, and returns True once
    ''' IsUpdateComplete is set; the loop has no other exit.
    ''' </summary>
    Friend Function f_Sheet_View_DoUntil(ByRef oDrawView As DrawingView) As Boolean
        Do
            If oDrawView.IsUpdateComplete Then
                f_Sheet_View_DoUntil = True
                Exit Function
            End If
            S_App_UserInterfaceManager_DoEvents()
        Loop

    End Function

#End Region

#Region "ISO ANGLE MAX"
    ''' <summary>
    ''' A view counts as isometric when its camera uses one of the four iso orientation enums, or
    ''' when an arbitrary camera's eye-to-target direction is within 0.01 per component of one of
    ''' the eight cube diagonals. Flat-pattern views are rejected first, and an exception returns
    ''' Nothing.
    ''' </summary>
    Friend Function f_Sheet_View_IsISO(oDrawView As DrawingView)
        Try

            If f_Sheet_View_IsFlatPatternView(oDrawView) Then Return False

            Dim isoLorlatoAngles As New Dictionary(Of String, UnitVector)

            f_Application_TransientGeometry()

            ' CreateUnitVector normalises its input, so each entry has components of about
            ' ±0.5774, on the same scale as the normalised camera direction.
            isoLorlatoAngles.Add("+X+Y+Z", GuiFactory.f_oTG_CreateUnitVector(1.0, 1.0, 1.0))
            isoLorlatoAngles.Add("-X+Y+Z", GuiFactory.f_oTG_CreateUnitVector(-1.0, +1.0, +1.0))
            isoLorlatoAngles.Add("+X-Y+Z", GuiFactory.f_oTG_CreateUnitVector(+1.0, -1.0, +1.0))
            isoLorlatoAngles.Add("-X-Y+Z", GuiFactory.f_oTG_CreateUnitVector(-1.0, -1.0, +1.0))
            isoLorlatoAngles.Add("-X-Y-Z", GuiFactory.f_oTG_CreateUnitVector(-1.0, -1.0, -1.0))
            isoLorlatoAngles.Add("+X-Y-Z", GuiFactory.f_oTG_CreateUnitVector(+1.0, -1.0, -1.0))
            isoLorlatoAngles.Add("-X+Y-Z", GuiFactory.f_oTG_CreateUnitVector(-1.0, +1.0, -1.0))
            isoLorlatoAngles.Add("+X+Y-Z", GuiFactory.f_oTG_CreateUnitVector(+1.0, +1.0, -1.0))

            Dim precison = 0.01

            Dim currentCam As Camera = oDrawView.Camera

            ' The eye-to-target direction is normalised so it can be compared component by
            ' component with the diagonal table.
            Dim vector As UnitVector = currentCam.Eye.VectorTo(currentCam.Target).AsUnitVector()
            Dim isNormalView As Boolean = True

            Select Case currentCam.ViewOrientationType

                Case ViewOrientationTypeEnum.kArbitraryViewOrientation

                    For Each kvp As KeyValuePair(Of String, UnitVector) In isoLorlatoAngles

                        Dim lorlatoUV As UnitVector = kvp.Value

                        ' The test is per component, not by angle: each component must lie within
                        ' 0.01 of the diagonal's component.
                        If Not (f_Math_ABSValue(vector.X - lorlatoUV.X) < precison AndAlso
                                f_Math_ABSValue(vector.Y - lorlatoUV.Y) < precison AndAlso
                                f_Math_ABSValue(vector.Z - lorlatoUV.Z) < precison) Then Continue For


                        Return isNormalView

                    Next
                    ' No diagonal matched, so the arbitrary camera is not isometric.
                    isNormalView = False
                ' The four iso orientation cases have empty bodies, so isNormalView stays True for
                ' them.
                Case ViewOrientationTypeEnum.kIsoTopRightViewOrientation
                Case ViewOrientationTypeEnum.kIsoTopLeftViewOrientation
                Case ViewOrientationTypeEnum.kIsoBottomRightViewOrientation
                Case ViewOrientationTypeEnum.kIsoBottomLeftViewOrientation
                Case Else
                    isNormalView = False
            End Select

            Return isNormalView
        Catch
            Err.Clear()
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the on-sheet width and height of a W×H×D box after the isometric rotation: 45
    ''' degrees about the vertical axis, then a tilt whose sine is 1/√3. The eight corners are
    ''' projected, their X and Y ranges are taken and then multiplied by scale. Example: a unit cube
    ''' gives about 1.414 by 1.633.
    ''' </summary>
    Friend Function f_Sheet_View_ISO_GetInventorIsoSize(W As Double, H As Double, D As Double, Optional scale As Double = 1) As SizeD

        Dim x4, y5 As Double

        Dim cosX, sinX As Double
        Dim sinY, cosY As Double

        sinX = 0.70710678
        cosX = 0.70710678

        sinY = 0.57735027
        cosY = 0.81649658

        Dim P(0 To 7, 0 To 2) As Double
        P(0, 0) = 0 : P(0, 1) = 0 : P(0, 2) = 0
        P(1, 0) = W : P(1, 1) = 0 : P(1, 2) = 0
        P(2, 0) = 0 : P(2, 1) = H : P(2, 2) = 0
        P(3, 0) = 0 : P(3, 1) = 0 : P(3, 2) = D
        P(4, 0) = W : P(4, 1) = H : P(4, 2) = 0
        P(5, 0) = W : P(5, 1) = 0 : P(5, 2) = D
        P(6, 0) = 0 : P(6, 1) = H : P(6, 2) = D
        P(7, 0) = W : P(7, 1) = H : P(7, 2) = D

        Dim xmin As Double = Double.MaxValue
        Dim xmax As Double = Double.MinValue
        Dim ymin As Double = Double.MaxValue
        Dim ymax As Double = Double.MinValue

        Dim I As Integer
        For I = 0 To 7
            Dim x, y, z1 As Double
            x = P(I, 0)
            y = P(I, 1)
            z1 = P(I, 2)

            ' Only the two screen coordinates are computed, because projected depth does not
            ' affect the extents.
            x4 = x * cosX + z1 * sinX
            y5 = x * (-sinX * sinY) + y * cosY + z1 * (cosX * sinY)

            If (x4 < xmin) Then xmin = x4
            If (x4 > xmax) Then xmax = x4
            If (y5 < ymin) Then ymin = y5
            If (y5 > ymax) Then ymax = y5
        Next I

        Return New SizeD((xmax - xmin) * scale, (ymax - ymin) * scale, 0)
    End Function

#End Region
#Region "SECTION VIEW METHODS"

    Friend Function f_Sheet_View_AddSectionView_simplified(ByRef oTsheet As Sheet,
                                           ByRef oParentView As DrawingView,
                                           ByVal oInsertionPoint As Point2d,
                                           ByVal oHZ As Boolean,
                                           ByVal oTFirstAngleProjection As Boolean) As Inventor.SectionDrawingView

        Try
            Dim sectionalLineName As String = f_Plug_in_Active_Display_Name() & StringLookup.GetString(-703955126)

            '---------------------------------------------CREATE SECTIONAL LINE
            Dim oDrawingSketch As Inventor.DrawingSketch = f_Sheet_View_AddSectionalDrawingSketch(oParentView, oHZ, sectionalLineName)

            ' Without a cutting sketch no section can be made, so Nothing is returned before the
            ' sheet is touched.
            If oDrawingSketch Is Nothing Then
                Return Nothing
            End If
            '----------------------------------------------------------------------------------

            Dim oSecView As Inventor.SectionDrawingView = f_Sheet_View_AddSectionView(oTsheet, oParentView, oDrawingSketch, oInsertionPoint, GetAlternateViewStyle(oParentView), oReserved:=False, oFullDepth:=True)

            ' The sketch curves are hidden only when the view was created; otherwise the sketch
            ' stays visible in the parent view.
            If Not oSecView Is Nothing Then
                If oTFirstAngleProjection Then
                    ' With first-angle projection the section's viewing direction is flipped.
                    oSecView.ReverseDirection()
                End If
                HideSketchCurves(oParentView, oDrawingSketch)
            End If

            '------
            f_Sheet_View_AddSectionView_simplified = oSecView
            '------
            Exit Function
        Catch
            Err.Clear()
        End Try

        f_Sheet_View_AddSectionView_simplified = Nothing
    End Function

    ''' <summary>
    ''' Hidden-line styles become hidden-line-removed and both shaded styles become plain shaded, so
    ''' the section shows no hidden lines. Any other style defers to the base view.
    ''' </summary>
    Private Function GetAlternateViewStyle(view As DrawingView) As DrawingViewStyleEnum
        Select Case view.ViewStyle
            Case DrawingViewStyleEnum.kHiddenLineDrawingViewStyle, DrawingViewStyleEnum.kHiddenLineRemovedDrawingViewStyle
                Return DrawingViewStyleEnum.kHiddenLineRemovedDrawingViewStyle

            Case DrawingViewStyleEnum.kShadedDrawingViewStyle, DrawingViewStyleEnum.kShadedHiddenLineDrawingViewStyle
                Return DrawingViewStyleEnum.kShadedDrawingViewStyle

            Case Else
                Return DrawingViewStyleEnum.kFromBaseDrawingViewStyle

        End Select
    End Function

    ''' <summary>
    ''' Hides every drawing curve the parent view produced from the sketch. Returns False when none
    ''' are found or when any step throws.
    ''' </summary>
    Private Function HideSketchCurves(ByRef oParentView As DrawingView, ByVal oDrawSketch As DrawingSketch) As Boolean
        Try

            Dim oDCurves As DrawingCurvesEnumerator = f_Sheet_VIEW_DrawCurves_OfObject(oParentView, oDrawSketch)

            If oDCurves Is Nothing Then
                Return False
            End If

            For Each oDCurve As DrawingCurve In oDCurves

                f_DrawCurves_DCurve_Visible(oDCurve, False)

            Next

            HideSketchCurves = True
            Exit Function
        Catch
            Err.Clear()

        End Try

        HideSketchCurves = False

    End Function

    Friend Function f_Sheet_View_AddSectionView(ByRef oTSheet As Sheet,
                                                ByVal oParentView As DrawingView,
                                                ByVal oSectionLineSketch As DrawingSketch,
                                                ByVal oPosition As Point2d,
                                                Optional ByVal oVieStyle As DrawingViewStyleEnum = DrawingViewStyleEnum.kFromBaseDrawingViewStyle,
                                                Optional ByVal oTScale As Object = Nothing,
                                                Optional ByVal oShowLabel As Boolean = True,
                                                Optional ByVal oName As String = "",
                                                Optional ByVal oReserved As Boolean = False,
                                                Optional ByVal oFullDepth As Boolean = True,
                                                Optional ByVal oSectionDepth As Object = Nothing) As SectionDrawingView

        Try

            ' Every option is passed through unchanged, and the early Return means the Nothing
            ' assignment below runs only after an exception.
            Dim oSectionalView = oTSheet.DrawingViews.AddSectionView(oParentView, oSectionLineSketch, oPosition, oVieStyle, oTScale, oShowLabel, oName, oReserved, oFullDepth, oSectionDepth)

            Return oSectionalView

        Catch
            Err.Clear()
        End Try

        f_Sheet_View_AddSectionView = Nothing
    End Function

    ''' <summary>
    ''' Returns False for documents using first-angle projection and True otherwise.
    ''' </summary>
    Friend Function f_SectionViewReservedAccordingToProjectionAngle(oTDrawDoc As DrawingDocument) As Boolean

        If f_DrawingStlyeManager_FirstAngleProjection(oTDrawDoc) Then
            f_SectionViewReservedAccordingToProjectionAngle = False
            Exit Function
        End If

        f_SectionViewReservedAccordingToProjectionAngle = True
    End Function

#End Region
#Region "SheetView_AddSectionalLine"

    ''' <summary>
    ''' Adds a sketch to the view and draws one line through the sketch origin that spans the view
    ''' plus a margin: horizontal when oTHZ is True, vertical otherwise. Sheet sizes are divided by
    ''' the view scale to get model lengths, and the margin is one sheet unit. Example: a view 10
    ''' wide at scale 0.5 gives half-width 10 and margin 2, so the line runs from -12 to 12.
    ''' </summary>
    Friend Function f_Sheet_View_AddSectionalLine(ByRef oDrawView As DrawingView,
                                                  oTHZ As Boolean,
                                                  Optional oFixingMethod As Integer = 1,
                                                  Optional oNewName As String = "") As SketchLine

        Dim oODrawingSketch As DrawingSketch = Nothing
        Dim oOSketchLine As SketchLine = Nothing

        Try
            oODrawingSketch = f_Sheet_View_Sketches_Add(oDrawView)

            If oODrawingSketch Is Nothing Then
                Return Nothing
            End If

            ' The sketch must be in edit mode while the line and constraints are added; it leaves
            ' edit mode again before being renamed.
            f_Sheet_View_Sketch_EditOrExitEdit(oODrawingSketch, True)

            Dim oViewScale As Double = f_Sheet_View_Scale(oDrawView, -1)

            Dim oVSize = f_Sheet_View_Size(oDrawView)

            Dim oHeight As Double = oVSize.Height / oViewScale
            Dim oWidth As Double = oVSize.Width / oViewScale

            Dim oThickness As Double = 1 / oViewScale

            Dim oPoint1 As Point2d
            Dim oPoint2 As Point2d

            If oTHZ Then
                oPoint1 = f_Points_CreatePoint2D(-oWidth / 2 - oThickness, 0)
                oPoint2 = f_Points_CreatePoint2D(oWidth / 2 + oThickness, 0)
            Else
                oPoint1 = f_Points_CreatePoint2D(0, oHeight / 2 + oThickness)
                oPoint2 = f_Points_CreatePoint2D(0, -oHeight / 2 - oThickness)
            End If

            oOSketchLine = oODrawingSketch.SketchLines.AddByTwoPoints(oPoint1, oPoint2)

            ' A sketch without its line is deleted so no empty sketch is left on the view.
            If oOSketchLine Is Nothing Then
                f_Sheet_DrawingSketch_Delete(oODrawingSketch)
                Return Nothing
            End If

            If f_String_IsNotEmptyAndNotNothing(oNewName) Then
                ' Only named lines go to a layer, which is set not to plot and given a line weight
                ' of 0.018.
                SetSketchLineLayer(ByRef_SketchLine:=oOSketchLine, oNewName:=oNewName, oLineWeight:=0.018, oVisible:=False, oType:=LineTypeEnum.kDefaultLineType)
            End If

            ' The constraint locks the line to the same orientation it was drawn in.
            If oTHZ Then
                oODrawingSketch.GeometricConstraints.AddHorizontal(Entity:=oOSketchLine, AlignUsingClosestPoints:=True)
            Else
                oODrawingSketch.GeometricConstraints.AddVertical(Entity:=oOSketchLine, AlignUsingClosestPoints:=True)
            End If

            ' Fixing method 1 grounds the line; any other value leaves it unfixed.
            If oFixingMethod = 1 Then
                oODrawingSketch.GeometricConstraints.AddGround(Entity:=oOSketchLine)
            End If

            f_Sheet_View_Sketch_EditOrExitEdit(oODrawingSketch, False)

            With oODrawingSketch
                If f_String_IsNotEmptyAndNotNothing(oNewName) Then
                    f_Object_Rename(oODrawingSketch, oNewName, True, 1000)
                End If
            End With

            f_Sheet_View_AddSectionalLine = oOSketchLine

            Exit Function

        Catch
            Err.Clear()
            ' On failure the partly built sketch leaves edit mode and is deleted. Errors during
            ' this clean-up are ignored, so the method still returns Nothing.
            If oODrawingSketch IsNot Nothing Then
                Try
                    f_Sheet_View_Sketch_EditOrExitEdit(oODrawingSketch, False)
                    f_Sheet_DrawingSketch_Delete(oODrawingSketch)
                Catch
                    Err.Clear()
                End Try
            End If

        End Try

        f_Sheet_View_AddSectionalLine = Nothing

    End Function

    ''' <summary>
    ''' Gets a layer named oNewName for the sketch line and styles it with the given weight, plot
    ''' flag and line type plus a red colour. It then moves the line to that layer and returns
    ''' whether the move succeeded.
    ''' </summary>
    Private Function SetSketchLineLayer(ByRef ByRef_SketchLine As SketchLine, oNewName As String, oLineWeight As Double, oVisible As Boolean, oType As LineTypeEnum) As Boolean
        Try

            Dim oLayer As Inventor.Layer = f_DrawingSketch_Layer(ByRef_SketchLine, oNewName, "")

            If oLayer Is Nothing Then
                Return False
            End If

            oLayer.LineWeight = oLineWeight

            oLayer.Plot = oVisible

            oLayer.LineType = oType

            Dim oColor = GuiFactory.f_Application_TransientObjects_CreateColor(255, 0, 0, 1)

            oLayer.Color = oColor

            ' Lets pending UI work run after the layer edits and before the line changes layer.
            S_App_UserInterfaceManager_DoEvents()

            SetSketchLineLayer = f_DrawingSketch_Object_ChangeLayer(ByRef_SketchLine, oLayer)

            Exit Function
        Catch
            Err.Clear()
        End Try

        SetSketchLineLayer = False
    End Function

#End Region

End Class
