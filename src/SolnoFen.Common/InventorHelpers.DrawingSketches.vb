' Wraps Autodesk Inventor drawing API calls for drawing sketches, layers, views and sheets so that
' a failing COM call yields a fallback value (Nothing, False, 0 or an empty string) instead of an
' exception. Several helpers chain together: the layer lookup falls back from the current layer to
' a named style and then to a copy of the layer, the on-sheet test compares a view's range box
' with the sheet's range box, and the sketch search builds on the collector that merges
' sheet-level and view-level sketches. No state is kept between calls; each helper works only on
' the objects passed in.
Imports Inventor
Imports System.Runtime.InteropServices
Partial Friend Class InventorHelpers


#Region "<DrawingSketch>"



#Region "<ChangeLayer>"
    ''' <summary>
    ''' Returns True both when the line is already on the target layer and when the assignment
    ''' succeeds, and False only if an Inventor call throws. Pending UI events are processed before
    ''' the layer is read.
    ''' </summary>
    Friend Function f_DrawingSketch_Object_ChangeLayer(ByRef oObj As Inventor.SketchLine, ByRef oNewLayer As Inventor.Layer) As Boolean
        Try
            S_App_UserInterfaceManager_DoEvents()
            If oObj.Layer Is oNewLayer Then
                Return True
            End If
            oObj.Layer = oNewLayer
            Return True
        Catch : Err.Clear()
        End Try
        Return False
    End Function
#End Region


#Region "<Layer>"
    ''' <summary>
    ''' Resolves a layer for any object exposing a Layer property. It returns the object's current
    ''' layer if its name matches oLayerName or its internal name matches oInternalName. Otherwise
    ''' it looks for a style named oLayerName in the styles manager that owns the layer, and if
    ''' there is none it copies the current layer under that name. Both string comparisons pass
    ''' False as the third argument to f_String_Compare_2Value.
    ''' </summary>
    Private Function f_DrawingSketch_Layer(ByVal oObject As Object,
                                           ByVal oLayerName As String,
                                           ByVal oInternalName As String) As Inventor.Layer
        Try


            ' With no readable layer there is no styles manager to search or layer to copy, so the
            ' lookup stops here.
            Dim tLayer As Inventor.Layer = f_DrawingSketch_Layer(oObject)
            If tLayer Is Nothing Then Return Nothing
            If f_String_Compare_2Value(tLayer.Name, oLayerName, False) Then Return tLayer
            ' The internal-name test runs only when an internal name is given, so an empty
            ' argument never matches by accident.
            If f_String_IsNotEmptyAndNotNothing(oInternalName) Then
                If f_String_Compare_2Value(tLayer.InternalName, oInternalName, False) Then Return tLayer
            End If

            ' The layer's Parent is cast to DrawingStylesManager so its Styles collection can be
            ' searched by name; if the cast fails, the outer Catch returns Nothing.
            Dim tStyle As Inventor.Style = f_DrawingSketch_Layer_Style_Try(DirectCast(tLayer.Parent, Inventor.DrawingStylesManager), oLayerName)
            'CheckLayerName After First check on the layer name
            If tStyle IsNot Nothing Then Return tStyle
            ' Copy creates the new layer from the current one, so it starts with that layer's
            ' other settings.
            tStyle = f_DrawingSketch_Layer_Add(tLayer, oLayerName)
            Dim tReturn As Inventor.Layer = tStyle
            If tReturn IsNot Nothing Then Return tReturn
            Return tStyle
        Catch : Err.Clear()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Reads Layer through late binding, so it accepts any object with that property and returns
    ''' Nothing if the object has none.
    ''' </summary>
    Private Function f_DrawingSketch_Layer(ByVal oObject As Object) As Inventor.Layer
        Try
            Return oObject.Layer
        Catch : Err.Clear()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns Nothing if Copy throws, for example when the new name cannot be used.
    ''' </summary>
    Private Function f_DrawingSketch_Layer_Add(ByVal oLayer As Inventor.Layer, ByVal oNewName As String) As Inventor.Style
        Try
            Dim rStyle As Inventor.Style = Nothing
            rStyle = oLayer.Copy(oNewName)
            Return rStyle
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Styles.Item throws for an unknown name; the Catch turns that into Nothing, so callers can
    ''' test the result to tell whether a style exists.
    ''' </summary>
    Private Function f_DrawingSketch_Layer_Style(ByVal oStylesManager As Inventor.DrawingStylesManager, ByVal oStyleName As String) As Inventor.Style

        Try
            Return oStylesManager.Styles.Item(oStyleName)
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    Private Function f_DrawingSketch_Layer_Style_Try(ByVal oStylesManager As Inventor.DrawingStylesManager, ByVal oStyleName As String) As Inventor.Style
        Try
            Return f_DrawingSketch_Layer_Style(oStylesManager, oStyleName)

        Catch : Err.Clear()
        End Try
        Return Nothing
    End Function
#End Region


#Region "<Sketches>"
    ''' <summary>
    ''' Adds an empty drawing sketch owned by the sheet itself rather than by a view; returns
    ''' Nothing on failure.
    ''' </summary>
    Friend Function f_Sheet_Sketches_Add(ByRef oTSheet As Inventor.Sheet) As Inventor.DrawingSketch
        Try
            Return oTSheet.Sketches.Add()
        Catch : Err.Clear()
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Same as the sheet version, but the new sketch belongs to the view, so its geometry follows
    ''' the view.
    ''' </summary>
    Friend Function f_Sheet_View_Sketches_Add(ByRef oDrawView As Inventor.DrawingView) As Inventor.DrawingSketch
        Try
            Return oDrawView.Sketches.Add()
        Catch : Err.Clear()
        End Try

        Return Nothing
    End Function
#End Region

#Region "<Sketch_Edit>"
    ''' <summary>
    ''' With the default oEdit = False the sketch leaves edit mode; pass True to enter it. Returns
    ''' False if the call throws, for example when the sketch is not in the expected edit state.
    ''' </summary>
    Friend Function f_Sheet_View_Sketch_EditOrExitEdit(ByRef oDrawingSketch As Inventor.DrawingSketch, Optional ByVal oEdit As Boolean = False) As Boolean
        Try
            If oEdit Then
                oDrawingSketch.Edit()
                Return True
            Else
                oDrawingSketch.ExitEdit()
                Return True
            End If
        Catch : Err.Clear()
        End Try

        Return False
    End Function

#End Region

#End Region

#Region "Rotate_View"
    ''' <summary>
    ''' Decides whether a view fits the model better when turned 90 degrees, by summing the size
    ''' mismatch for each orientation. Example: view 100 x 50, model 48 x 102, sensitivity 0.02: di0
    ''' = 52 + 2 = 54, di90 = 2 + 0 = 2, tolerance = 48 * 0.02 = 0.96, and 2 &lt; 54 - 0.96, so the
    ''' result is True.
    ''' </summary>
    Friend Function f_Sheet_View_ShouldRotateViewDynamic(ByVal viewW As Double, ByVal viewH As Double, ByVal modelW As Double, ByVal modelH As Double, Optional ByVal sensitivity As Double = 0.02) As Boolean
        Try
            'optimal case: use abs values to compare both orientations
            Dim di0 As Double = f_Math_ABSValue(viewW - modelW) + f_Math_ABSValue(viewH - modelH)
            Dim di90 As Double = f_Math_ABSValue(viewW - modelH) + f_Math_ABSValue(viewH - modelW)
            ' The tolerance scales with the smaller model dimension, so rotation is suggested only
            ' when it helps by more than that margin; nearly equal cases return False.
            Dim tolerance As Double = f_Math_Min(modelW, modelH) * sensitivity

            If di90 < di0 - tolerance Then
                Return True
            End If
        Catch : Err.Clear()
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Returns True only when both the X and the Y sizes differ after rounding to oPrecision
    ''' decimals. Example with precision 2: view 10.004 x 5 and model 10.001 x 7 give 10.00 = 10.00
    ''' for X, so the result is False even though Y differs.
    ''' </summary>
    Friend Function f_Sheet_View_CheckToRotate(ByVal oDView_X As Double, ByVal oDView_Y As Double,
                                               ByVal oS_Model_X As Double, ByVal oS_Model_Y As Double,
                                               Optional ByVal oPrecision As Integer = 2) As Boolean
        Try
            Dim oValue_array_Double() As Double = {
                f_Math_Round(oDView_X, oPrecision), f_Math_Round(oS_Model_X, oPrecision),
                f_Math_Round(oDView_Y, oPrecision), f_Math_Round(oS_Model_Y, oPrecision)}
            If oValue_array_Double(0) <> oValue_array_Double(1) And
                oValue_array_Double(2) <> oValue_array_Double(3) Then
                Return True
            End If
        Catch : Err.Clear()
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Forwards to DrawingView.RotateByAngle; clockwise by default, and False if Inventor rejects
    ''' the rotation.
    ''' </summary>
    Friend Function f_Sheet_View_RotateByAngle(ByRef oTDrawView As Inventor.DrawingView, ByVal oTAngle As Double, Optional ByVal oTClockwise As Boolean = True) As Boolean
        Try
            oTDrawView.RotateByAngle(oTAngle, oTClockwise)
            Return True
        Catch : Err.Clear()
        End Try


        Return False
    End Function

#End Region

#Region "<TransiantGeometry_Model_Coordinates>"

    ''' <summary>
    ''' Maps a 3D model point into the view's own 2D space; Nothing on failure.
    ''' </summary>
    Friend Function f_Sheet_View_ModelToDrawingViewSpace(ByVal oTDrawView As Inventor.DrawingView, ByVal oModelCoordinate As Inventor.Point) As Inventor.Point2d
        Try
            Return oTDrawView.ModelToDrawingViewSpace(oModelCoordinate)
        Catch : Err.Clear()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Maps a 3D model point into sheet coordinates, which include the view's position on the
    ''' sheet; Nothing on failure.
    ''' </summary>
    Friend Function f_Sheet_View_ModelToSheetSpace(ByVal oTDrawView As Inventor.DrawingView, ByVal oModelCoordinate As Inventor.Point) As Inventor.Point2d
        Try
            Return oTDrawView.ModelToSheetSpace(oModelCoordinate)
        Catch : Err.Clear()
        End Try
        Return Nothing
    End Function

#End Region

#Region "View"

#Region "<View>"

    ''' <summary>
    ''' Writes only when oGet is False and oNewName is not empty; it then returns the name read
    ''' back, or an empty string if any call throws.
    ''' </summary>
    Friend Function f_Sheet_View_Name(ByRef oTDrawView As Inventor.DrawingView, Optional ByVal oGet As Boolean = True, Optional ByVal oNewName As String = "") As String
        Try
            If Not oGet And f_String_IsNotEmptyAndNotNothing(oNewName) Then oTDrawView.Name = oNewName
            Return oTDrawView.Name
        Catch
            Err.Clear()
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Packs the view's width and height into a SizeD with 0 as the third value; returns Nothing on
    ''' failure.
    ''' </summary>
    Friend Function f_Sheet_View_Size(ByVal oTDrawView As Inventor.DrawingView) As SizeD
        Try
            Dim DwgX As Double = oTDrawView.Width
            Dim DwgY As Double = oTDrawView.Height
            Return New SizeD(DwgX, DwgY, 0)
        Catch : Err.Clear()
        End Try

        Return Nothing
    End Function


    ''' <summary>
    ''' Returns the value read back after writing, so False can mean either that the setting is off
    ''' or that the call failed.
    ''' </summary>
    Friend Function f_Sheet_View_Include3DAnnotation(ByRef oDView As Inventor.DrawingView, ByVal oAction As Boolean) As Boolean
        Try
            oDView.Include3DAnnotations = oAction
            Return oDView.Include3DAnnotations
        Catch
            Err.Clear()
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Same write-then-read pattern as the 3D annotation helper, applied to the view label.
    ''' </summary>
    Friend Function f_Sheet_View_ShowLabel(ByRef oDView As Inventor.DrawingView, ByVal oAction As Boolean) As Boolean
        Try
            oDView.ShowLabel = oAction
            Return oDView.ShowLabel
        Catch
            Err.Clear()
        End Try
        Return False
    End Function

    ''' <summary>
    ''' A non-positive oNewScale, such as the default -1, only reads the scale. On failure the
    ''' function returns Nothing, which as a Double is 0.
    ''' </summary>
    Friend Function f_Sheet_View_Scale(ByRef oDView As Inventor.DrawingView, Optional ByVal oNewScale As Double = -1) As Double
        Try
            If oNewScale > 0 Then oDView.Scale = oNewScale
            Return oDView.Scale
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' With no point given this is a plain getter; otherwise it moves the view and returns the
    ''' position read back.
    ''' </summary>
    Friend Function f_Sheet_View_Position(ByRef oDView As Inventor.DrawingView, Optional ByVal oNewPosition As Inventor.Point2d = Nothing) As Inventor.Point2d
        Try
            If oNewPosition IsNot Nothing Then oDView.Position = oNewPosition
            Return oDView.Position
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function


    ''' <summary>
    ''' Fails silently if the view does not accept the setting.
    ''' </summary>
    Friend Sub S_Sheet_View_DisplayTangentEdges(ByRef oDrawView As Inventor.DrawingView, ByVal oEnable_TangentEdges As Boolean)
        Try
            oDrawView.DisplayTangentEdges = oEnable_TangentEdges
        Catch : Err.Clear()
        End Try
    End Sub
    Friend Sub S_Sheet_View_DisplayForeshortenedTangentEdges(ByRef oDrawView As Inventor.DrawingView, ByVal oEnable_ForeshortenedTangentEdges As Boolean)
        Try
            oDrawView.DisplayForeshortenedTangentEdges = oEnable_ForeshortenedTangentEdges
        Catch : Err.Clear()
        End Try
    End Sub

#End Region

#Region "<SurfaceBody>"
    ''' <summary>
    ''' The flag is typed Object so that Nothing means read only; any other value is converted with
    ''' CBool before it is written.
    ''' </summary>
    Friend Function f_Sheet_View_IncludeSurfaceBodies(ByRef oDrawView As Inventor.DrawingView, Optional ByVal oIncludeSurfaceBodies As Object = Nothing) As Boolean
        Try
            If oIncludeSurfaceBodies IsNot Nothing Then oDrawView.IncludeSurfaceBodies = CBool(oIncludeSurfaceBodies)
            Return oDrawView.IncludeSurfaceBodies
        Catch : Err.Clear()
        End Try
        Return False
    End Function

#End Region

#Region "<MeshBodies>"
    ''' <summary>
    ''' Same optional-setter pattern as the surface body helper, applied to mesh bodies.
    ''' </summary>
    Friend Function f_Sheet_View_IncludeMeshBodies(ByRef oDrawView As Inventor.DrawingView, Optional ByVal oIncludeMeshBodies As Object = Nothing) As Boolean
        Try
            If oIncludeMeshBodies IsNot Nothing Then oDrawView.IncludeMeshBodies = CBool(oIncludeMeshBodies)
            Return oDrawView.IncludeMeshBodies
        Catch : Err.Clear()
        End Try
        Return False
    End Function
#End Region


    ''' <summary>
    ''' Returns False both for ordinary views and when the property cannot be read.
    ''' </summary>
    Friend Function f_Sheet_View_IsFlatPatternView(ByVal oDView As Inventor.DrawingView) As Boolean
        Try

            Return oDView.IsFlatPatternView
        Catch : Err.Clear()
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Gathers the sheet's views grouped by type, in the order of the type list from
    ''' f_ObjTypeEnum_DrawingViews_DrawViewsTypeEnums; views whose type is not on that list are left
    ''' out. A sheet with no views returns Nothing.
    ''' </summary>
    Friend Function f_Sheet_View_GetAllViewsForBalloons(ByVal oTSheet As Inventor.Sheet) As Inventor.ObjectCollection
        If oTSheet.DrawingViews.Count < 1 Then Return Nothing

        Dim oBaseObjectColl As Inventor.ObjectCollection = f_OBJColl_Create_New_OBJColl()
        Dim oDrawViews As IEnumerable(Of ObjectTypeEnum) = f_ObjTypeEnum_DrawingViews_DrawViewsTypeEnums()
        Dim oTempBaseObjectColl As Inventor.ObjectCollection
        For Each tvalue As ObjectTypeEnum In oDrawViews
            oTempBaseObjectColl = f_OBJColl_Create_New_OBJColl()
            oTempBaseObjectColl = f_Sheet_View_AllViewsThathasSameViewType(oTSheet, tvalue)
            If oTempBaseObjectColl IsNot Nothing Then S_OBJColl_Move_Items_to_source(oBaseObjectColl, oTempBaseObjectColl)
        Next
        S_OBJColl_UpdateIfEmpty(oBaseObjectColl)
        Return oBaseObjectColl
    End Function
    ''' <summary>
    ''' Compares each view's Type with the requested object type; the default selects views of type
    ''' kDrawingViewObject.
    ''' </summary>
    Friend Function f_Sheet_View_AllViewsThathasSameViewType(ByVal oTSheet As Inventor.Sheet, Optional ByVal oViewType As Inventor.ObjectTypeEnum = ObjectTypeEnum.kDrawingViewObject) As Inventor.ObjectCollection
        Dim oReturnColl As Inventor.ObjectCollection = f_OBJColl_Create_New_OBJColl

        For Each tview As Inventor.DrawingView In oTSheet.DrawingViews
            If tview.Type = oViewType Then oReturnColl.Add(tview)
        Next
        S_OBJColl_UpdateIfEmpty(oReturnColl)
        Return oReturnColl
    End Function

    ''' <summary>
    ''' Filters the sheet's views in a fixed order: first the on-sheet test, then the flat pattern
    ''' rules, then the ISO test. When oOlyFP is set, only flat pattern views are returned and the
    ''' ISO filter is not applied to them.
    ''' </summary>
    Friend Function f_Sheet_View_AllViews(ByVal oTSheet As Inventor.Sheet, Optional ByVal onlyViewsOnSheet As Boolean = True, Optional ByVal oSkipIso As Boolean = False,
                                   Optional ByVal oOlyFP As Boolean = False, Optional ByVal oSkipFP As Boolean = False) As Inventor.ObjectCollection
        Dim tBaseObject As Inventor.ObjectCollection = f_OBJColl_Create_New_OBJColl
        Dim oDrawView As Inventor.DrawingView
        For Each oDrawView In oTSheet.DrawingViews
            If onlyViewsOnSheet Then
                ' Views for which the on-sheet check does not give True are skipped.
                If f_Sheet_View_IsOnDrawArea(oDrawView) <> True Then Continue For
            End If
            Dim bisFP As Boolean = f_Sheet_View_IsFlatPatternView(oDrawView)
            If oOlyFP And bisFP Then S_OBJColl_add_OBJ(tBaseObject, oDrawView) : Continue For
            If oOlyFP Then Continue For
            If oSkipFP And bisFP Then Continue For
            If oSkipIso AndAlso f_Sheet_View_IsISO(oDrawView) Then Continue For
            S_OBJColl_add_OBJ(tBaseObject, oDrawView)
        Next
        S_OBJColl_UpdateIfEmpty(tBaseObject)
        Return tBaseObject
    End Function

    ''' <summary>
    ''' Returns True or False for whether the view's range box overlaps the sheet's range box, and
    ''' Nothing if either box cannot be built. Comparisons are strict, so a view that only touches
    ''' an edge is off the sheet: on a sheet 42 wide, a view whose box starts at X = 42 returns
    ''' False.
    ''' </summary>
    Friend Function f_Sheet_View_IsOnDrawArea(ByVal oDView As Inventor.DrawingView) As Object
        Try
            Dim oSheet As Inventor.Sheet = f_Sheet_View_Parent(oDView)
            Dim oSBox() As Inventor.Point2d = Nothing
            Dim oVBox() As Inventor.Point2d = Nothing
            Dim oSBoxStart As Inventor.Point2d
            Dim oSBoxEnds As Inventor.Point2d
            Dim oVBoxStart As Inventor.Point2d
            Dim oVBoxEnds As Inventor.Point2d
            oSBox = f_Sheet_RangeBox(oSheet)
            ' The two boxes come back as {lower-left, upper-right}, so index 0 is the start and
            ' index 1 the end.
            If oSBox Is Nothing Then Return Nothing Else : oSBoxStart = oSBox(0) : oSBoxEnds = oSBox(1)
            oVBox = f_Sheet_View_RangeBox(oDView)
            If oVBox Is Nothing Then Return Nothing Else : oVBoxStart = oVBox(0) : oVBoxEnds = oVBox(1)
            'If The Range Box of the View Is Not In the WrhiteArea
            If oSBoxStart.X >= oVBoxEnds.X Then Return False  '|-)
            If oSBoxEnds.X <= oVBoxStart.X Then Return False   '(-|
            If oSBoxStart.Y >= oVBoxEnds.Y Then Return False
            If oSBoxEnds.Y <= oVBoxStart.Y Then Return False
            Return True
        Catch
            Err.Clear()
        End Try

        Return Nothing
    End Function


#Region "<RangeBox>"

    ''' <summary>
    ''' Builds the view's box from its center plus or minus half its width and height. Example:
    ''' center (10, 8), width 6, height 4 give (7, 6) and (13, 10), returned lower-left first.
    ''' </summary>
    Friend Function f_Sheet_View_RangeBox(ByVal oDView As Inventor.DrawingView) As Inventor.Point2d()
        Try
            Dim oCentertPoint As Inventor.Point2d = oDView.Center
            Dim oRstart0 As Double = oDView.Width / 2
            Dim oRstart1 As Double = oDView.Height / 2
            Dim oRpoint As Inventor.Point2d = f_Points_CreatePoint2D(oCentertPoint.X + oRstart0, oCentertPoint.Y + oRstart1)
            Dim cRpoint As Inventor.Point2d = f_Points_CreatePoint2D(oCentertPoint.X - oRstart0, oCentertPoint.Y - oRstart1)
            Return {cRpoint, oRpoint}
        Catch
            Err.Clear()
        End Try

        Return Nothing
    End Function


    ''' <summary>
    ''' The sheet box runs from the origin to (Width, Height), in the same order as the view box.
    ''' </summary>
    Friend Function f_Sheet_RangeBox(ByVal oTSheet As Inventor.Sheet) As Inventor.Point2d()
        Try
            Dim tstoppoint As Inventor.Point2d = f_Points_CreatePoint2D(oTSheet.Width, oTSheet.Height)
            Dim tstartpoint As Inventor.Point2d = f_Points_CreatePoint2D(0, 0)
            Return {tstartpoint, tstoppoint}
        Catch : Err.Clear()
        End Try

        Return Nothing
    End Function


#End Region

    ''' <summary>
    ''' Reaches the model through the view's ReferencedDocumentDescriptor; views without a
    ''' referenced document, or whose document cannot be read, give Nothing.
    ''' </summary>
    Friend Function f_Sheet_View_Referencing_Doc(ByVal oDrawView As Inventor.DrawingView) As Inventor.Document
        Try
            Return CType(oDrawView.ReferencedDocumentDescriptor.ReferencedDocument, Inventor.Document)
        Catch : Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Groups the given views by referenced document; each list keeps the input order, and views
    ''' without a document are dropped. Returns Nothing if enumeration throws, for example when the
    ''' collection holds something other than drawing views.
    ''' </summary>
    Friend Function f_Sheet_Views_Referencing_DocsAndtTheirViews(ByVal oDViews As Inventor.ObjectCollection) As Dictionary(Of Inventor.Document, List(Of Inventor.DrawingView))
        Try


            Dim oReturnDictionary As New Dictionary(Of Inventor.Document, List(Of Inventor.DrawingView))
            Dim oViewDoc As Inventor.Document
            For Each OView As Inventor.DrawingView In oDViews
                oViewDoc = f_Sheet_View_Referencing_Doc(OView)
                If oViewDoc Is Nothing Then Continue For
                If Not oReturnDictionary.ContainsKey(oViewDoc) Then oReturnDictionary.Add(oViewDoc, New List(Of Inventor.DrawingView))
                oReturnDictionary(oViewDoc).Add(OView)
            Next
            Return oReturnDictionary
        Catch : Err.Clear()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the first view on the sheet whose referenced document matches according to
    ''' f_is_the_Same_Doc, or Nothing when none does.
    ''' </summary>
    Friend Function f_Sheet_View_get_View_to_refDoc(ByVal oTSheet As Inventor.Sheet, ByVal oTDoc As Inventor.Document) As Inventor.DrawingView
        Dim oRDoc As Inventor.Document
        For Each tview As Inventor.DrawingView In oTSheet.DrawingViews
            oRDoc = Nothing
            oRDoc = f_Sheet_View_Referencing_Doc(tview)
            If f_is_the_Same_Doc(oRDoc, oTDoc) Then Return tview
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Inventor collections are 1-based, so this is the first view in the sheet's collection; an
    ''' empty sheet gives Nothing.
    ''' </summary>
    Friend Function f_Drawing_Sheets_Front_View(ByVal oTSheet As Inventor.Sheet) As Inventor.DrawingView
        Try
            Return oTSheet.DrawingViews.Item(1)
        Catch
            Return Nothing
        End Try
    End Function


    Friend Function f_Sheet_View_Parent(ByVal oTDrawView As Inventor.DrawingView) As Inventor.Sheet
        Try
            Return oTDrawView.Parent
        Catch
            Return Nothing
        End Try
    End Function


#Region "<CreateDrawingSketch>"
    ''' <summary>
    ''' With oCenterlineSettings set to Nothing, the view's current settings are written back
    ''' through the ByRef argument and the function returns Nothing. Otherwise the given settings
    ''' are applied, and the enumerator returned by SetAutomatedCenterlineSettings is passed on.
    ''' </summary>
    Friend Function f_Sheet_View_GetOrSetAutomatedCenterlineSettings(ByRef oDView As Inventor.DrawingView, ByRef oCenterlineSettings As Inventor.AutomatedCenterlineSettings) As Inventor.ObjectsEnumerator
        Try
            If oCenterlineSettings Is Nothing Then
                oDView.GetAutomatedCenterlineSettings(oCenterlineSettings)
            Else : Return oDView.SetAutomatedCenterlineSettings(oCenterlineSettings)
            End If
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Delegates line creation to f_Sheet_View_AddSectionalLine and returns the line's Parent,
    ''' which is the sketch holding it, or Nothing if no line was made.
    ''' </summary>
    Friend Function f_Sheet_View_AddSectionalDrawingSketch(ByRef oDrawView As Inventor.DrawingView, ByVal oTHZ As Boolean, Optional ByVal oNewName As String = "") As Inventor.DrawingSketch
        Dim oSketchLine As Inventor.SketchLine = f_Sheet_View_AddSectionalLine(oDrawView, oTHZ, 1, oNewName)
        If oSketchLine Is Nothing Then Return Nothing
        Return oSketchLine.Parent
    End Function
#End Region

    ''' <summary>
    ''' In case-sensitive mode a sketch must match the name exactly. Otherwise it is kept when its
    ''' name passes the f_String_Contains test. Both view-owned and sheet-owned sketches are
    ''' searched.
    ''' </summary>
    Friend Function f_Sheet_View_DrawingSketches(ByRef oTSheet As Inventor.Sheet, ByVal oName As String, Optional ByVal oSensetive As Boolean = False) As Inventor.ObjectCollection

        Dim oGetAllDrawingSketches As Inventor.ObjectCollection = f_Sheet_GetAllDrawingSketches(oTSheet, False)
        If oGetAllDrawingSketches Is Nothing Then Return Nothing
        Dim ReturnObjectCollection As Inventor.ObjectCollection = f_OBJColl_Create_New_OBJColl()
        For Each oDrawingSketch As Inventor.DrawingSketch In oGetAllDrawingSketches
            If oSensetive Then
                If f_String_Compare_2Value(oDrawingSketch.Name, oName, oSensetive) Then S_OBJColl_add_OBJ(ReturnObjectCollection, oDrawingSketch)
            Else
                If f_String_Contains(oDrawingSketch.Name, oName, True) Then S_OBJColl_add_OBJ(ReturnObjectCollection, oDrawingSketch)
            End If
        Next
        S_OBJColl_UpdateIfEmpty(ReturnObjectCollection)
        Return ReturnObjectCollection
    End Function
    ''' <summary>
    ''' Collects sheet-owned sketches first and then each view's sketches in view order. With
    ''' oOnlySheetAsParent the sheet-level copy is returned at once, without the view sketches and
    ''' without the empty-collection update applied at the end.
    ''' </summary>
    Friend Function f_Sheet_GetAllDrawingSketches(ByVal oTSheet As Inventor.Sheet, Optional ByVal oOnlySheetAsParent As Boolean = False) As Inventor.ObjectCollection
        Try
            Dim ReturnObjectCollection As Inventor.ObjectCollection = f_OBJColl_Create_New_OBJColl()
            Dim oGetAll As Inventor.ObjectCollection = f_OBJColl_CopyValuesFromOBJEnumsToObJColl(f_Sheet_Sketches(oTSheet))
            If oOnlySheetAsParent Then Return oGetAll
            If oGetAll IsNot Nothing Then S_OBJColl_Move_Items_to_source(ReturnObjectCollection, oGetAll)

            For Each oDrawView As Inventor.DrawingView In oTSheet.DrawingViews
                Dim ogetView As Inventor.ObjectCollection = f_OBJColl_CopyValuesFromOBJEnumsToObJColl(f_Sheet_View_Sketches(oDrawView))
                If ogetView IsNot Nothing Then S_OBJColl_Move_Items_to_source(ReturnObjectCollection, ogetView)
            Next
            S_OBJColl_UpdateIfEmpty(ReturnObjectCollection)
            Return ReturnObjectCollection
        Catch : Err.Clear()
        End Try
        Return Nothing
    End Function

#End Region


End Class
