' Wraps single Inventor API calls for sheet metal part definitions and drawing documents so that
' each call hands back a fallback value instead of throwing. Each method runs one property read,
' property write or method call inside Try; on an exception it clears the Err object and returns
' Nothing, 0, False or a fixed enum member. Getters return the Inventor object or value, the List
' helpers copy a COM collection into a List(Of T) snapshot, and setters report success as a
' Boolean. A few methods build on others: flange count and listing go through
' f_AI_SM_GetFlangeFeatures, the hem, contour flange and punch tool getters go through
' f_AI_SM_GetSheetMetalFeatures, and the active style name goes through f_AI_SM_GetActiveStyle. No
' state is kept between calls, so they can be called in any order.
Partial Friend Class InventorHelpers

#Region "Sheet Metal Utilities"

    ''' <summary>
    ''' Returns 0 both when f_AI_SM_GetFlangeFeatures yields Nothing and when reading Count throws,
    ''' so a 0 cannot tell a part with no flanges from a failed lookup.
    ''' </summary>
    Friend Function f_AI_SM_GetFlangeFeatureCount(oSMDef As Inventor.SheetMetalComponentDefinition) As Integer
        Try
            Dim oFeatures As Inventor.FlangeFeatures = f_AI_SM_GetFlangeFeatures(oSMDef)
            If oFeatures Is Nothing Then Return 0
            Return oFeatures.Count
        Catch
            Err.Clear()
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing when the collection is missing or a call fails, but an empty list when the
    ''' collection exists with no flanges, which lets callers tell those cases apart.
    ''' </summary>
    Friend Function f_AI_SM_ListFlangeFeatures(oSMDef As Inventor.SheetMetalComponentDefinition) As List(Of Inventor.FlangeFeature)
        Try
            Dim oFeatures As Inventor.FlangeFeatures = f_AI_SM_GetFlangeFeatures(oSMDef)
            If oFeatures Is Nothing Then Return Nothing

            Dim oList As New List(Of Inventor.FlangeFeature)
            ' If enumeration throws partway through, the partially filled list is dropped and the
            ' Catch returns Nothing.
            For Each oFeature As Inventor.FlangeFeature In oFeatures
                oList.Add(oFeature)
            Next

            Return oList
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The hem, contour flange and punch tool getters share one pattern: a Nothing from
    ''' f_AI_SM_GetSheetMetalFeatures is passed on as Nothing without touching the property.
    ''' </summary>
    Friend Function f_AI_SM_GetHemFeatures(oSMDef As Inventor.SheetMetalComponentDefinition) As Inventor.HemFeatures
        Try
            Dim oFeatures As Inventor.SheetMetalFeatures = f_AI_SM_GetSheetMetalFeatures(oSMDef)
            If oFeatures Is Nothing Then Return Nothing

            Return oFeatures.HemFeatures
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

    Friend Function f_AI_SM_GetContourFlangeFeatures(oSMDef As Inventor.SheetMetalComponentDefinition) As Inventor.ContourFlangeFeatures
        Try
            Dim oFeatures As Inventor.SheetMetalFeatures = f_AI_SM_GetSheetMetalFeatures(oSMDef)
            If oFeatures Is Nothing Then Return Nothing

            Return oFeatures.ContourFlangeFeatures
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

    Friend Function f_AI_SM_GetPunchToolFeatures(oSMDef As Inventor.SheetMetalComponentDefinition) As Inventor.PunchToolFeatures
        Try
            Dim oFeatures As Inventor.SheetMetalFeatures = f_AI_SM_GetSheetMetalFeatures(oSMDef)
            If oFeatures Is Nothing Then Return Nothing

            Return oFeatures.PunchToolFeatures
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' A Nothing oBend makes the Name read throw, which ends in the Catch and returns Nothing.
    ''' </summary>
    Friend Function f_AI_SM_GetBendFeatureName(oBend As Inventor.BendFeature) As String
        Try
            Return oBend.Name
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

    Friend Function f_AI_SM_GetBendFeatureDefinition(oBend As Inventor.BendFeature) As Inventor.BendDefinition
        Try
            Return oBend.Definition
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' False is returned both for an unsuppressed bend and for a failed read, so the result cannot
    ''' show that the read failed.
    ''' </summary>
    Friend Function f_AI_SM_IsBendFeatureSuppressed(oBend As Inventor.BendFeature) As Boolean
        Try
            Return oBend.Suppressed
        Catch
            Err.Clear()
            Return False
        End Try
    End Function

    Friend Function f_AI_SM_GetActiveStyle(oSMDef As Inventor.SheetMetalComponentDefinition) As Inventor.SheetMetalStyle
        Try
            Return oSMDef.ActiveSheetMetalStyle
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Checking for Nothing here returns early before Name is read, instead of relying on the
    ''' exception path.
    ''' </summary>
    Friend Function f_AI_SM_GetActiveStyleName(oSMDef As Inventor.SheetMetalComponentDefinition) As String
        Try
            Dim oStyle As Inventor.SheetMetalStyle = f_AI_SM_GetActiveStyle(oSMDef)
            If oStyle Is Nothing Then Return Nothing

            Return oStyle.Name
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' As with the flange list, Nothing means the style collection was missing or a call failed,
    ''' while an empty list means the part has no styles.
    ''' </summary>
    Friend Function f_AI_SM_ListStyles(oSMDef As Inventor.SheetMetalComponentDefinition) As List(Of Inventor.SheetMetalStyle)
        Try
            Dim oStyles As Inventor.SheetMetalStyles = oSMDef.SheetMetalStyles
            If oStyles Is Nothing Then Return Nothing

            Dim oList As New List(Of Inventor.SheetMetalStyle)
            For Each oStyle As Inventor.SheetMetalStyle In oStyles
                oList.Add(oStyle)
            Next

            Return oList
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

    Friend Function f_AI_SM_GetStyleThickness(oStyle As Inventor.SheetMetalStyle) As String
        Try
            Return oStyle.Thickness
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

    Friend Function f_AI_SM_GetStyleBendRadius(oStyle As Inventor.SheetMetalStyle) As String
        Try
            Return oStyle.BendRadius
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' True only means Activate returned without raising an exception.
    ''' </summary>
    Friend Function f_AI_SM_ActivateStyle(oStyle As Inventor.SheetMetalStyle) As Boolean
        Try
            oStyle.Activate()
            Return True
        Catch
            Err.Clear()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing when the definition cannot be read.
    ''' </summary>
    Friend Function f_AI_SM_GetActiveUnfoldMethod(oSMDef As Inventor.SheetMetalComponentDefinition) As Inventor.UnfoldMethod
        Try
            Return oSMDef.UnfoldMethod
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

#End Region

#Region "Drawing Utilities"

    Friend Function f_AI_Dwg_GetSheets(oDDoc As Inventor.DrawingDocument) As Inventor.Sheets
        Try
            Return oDDoc.Sheets
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Return Nothing in an Integer function yields 0, so a failed read reports zero sheets.
    ''' </summary>
    Friend Function f_AI_Dwg_SheetCount(oDDoc As Inventor.DrawingDocument) As Integer
        Try
            Return oDDoc.Sheets.Count
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Sheets is not checked for Nothing here; a missing collection throws inside Try and the
    ''' method returns Nothing rather than an empty list.
    ''' </summary>
    Friend Function f_AI_Dwg_ListSheets(oDDoc As Inventor.DrawingDocument) As List(Of Inventor.Sheet)
        Try
            Dim oList As New List(Of Inventor.Sheet)
            For Each oSheet As Inventor.Sheet In oDDoc.Sheets
                oList.Add(oSheet)
            Next
            Return oList
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

    Friend Function f_AI_Dwg_GetActiveSheet(oDDoc As Inventor.DrawingDocument) As Inventor.Sheet
        Try
            Return oDDoc.ActiveSheet
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The index goes straight to Sheets.Item; Inventor collections are 1-based, so 1 is the first
    ''' sheet, and an index of 0 or above Count throws and yields Nothing.
    ''' </summary>
    Friend Function f_AI_Dwg_GetSheetByIndex(oDDoc As Inventor.DrawingDocument, oIndex As Integer) As Inventor.Sheet
        Try
            Return oDDoc.Sheets.Item(oIndex)
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Orientation defaults to landscape, and a Nothing oName is forwarded unchanged to Sheets.Add;
    ''' the new sheet is returned, or Nothing if Add throws.
    ''' </summary>
    Friend Function f_AI_Dwg_AddSheet(oDDoc As Inventor.DrawingDocument, oSize As Inventor.DrawingSheetSizeEnum,
                                      Optional oOrientation As Inventor.PageOrientationTypeEnum = Inventor.PageOrientationTypeEnum.kLandscapePageOrientation,
                                      Optional oName As String = Nothing) As Inventor.Sheet
        Try
            Return oDDoc.Sheets.Add(oSize, oOrientation, oName)
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

    Friend Function f_AI_Dwg_ActivateSheet(oTSheet As Inventor.Sheet) As Boolean
        Try
            oTSheet.Activate()
            Return True
        Catch
            Err.Clear()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' oRetainDependentViews defaults to False and is forwarded to Sheet.Delete as is.
    ''' </summary>
    Friend Function f_AI_Dwg_DeleteSheet(oTSheet As Inventor.Sheet, Optional oRetainDependentViews As Boolean = False) As Boolean
        Try
            oTSheet.Delete(oRetainDependentViews)
            Return True
        Catch
            Err.Clear()
            Return False
        End Try
    End Function

    Friend Function f_AI_Dwg_GetSheetName(oTSheet As Inventor.Sheet) As String
        Try
            Return oTSheet.Name
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' True only when the assignment did not throw.
    ''' </summary>
    Friend Function f_AI_Dwg_SetSheetName(oTSheet As Inventor.Sheet, oName As String) As Boolean
        Try
            oTSheet.Name = oName
            Return True
        Catch
            Err.Clear()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The fallback kCustomDrawingSheetSize is also a real size, so a custom sheet and a failed
    ''' read return the same value.
    ''' </summary>
    Friend Function f_AI_Dwg_GetSheetSize(oTSheet As Inventor.Sheet) As Inventor.DrawingSheetSizeEnum
        Try
            Return oTSheet.Size
        Catch
            Err.Clear()
            Return Inventor.DrawingSheetSizeEnum.kCustomDrawingSheetSize
        End Try
    End Function

    Friend Function f_AI_Dwg_SetSheetSize(oTSheet As Inventor.Sheet, oSize As Inventor.DrawingSheetSizeEnum) As Boolean
        Try
            oTSheet.Size = oSize
            Return True
        Catch
            Err.Clear()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A failed read returns kDefaultPageOrientation rather than the sheet's actual orientation.
    ''' </summary>
    Friend Function f_AI_Dwg_GetSheetOrientation(oTSheet As Inventor.Sheet) As Inventor.PageOrientationTypeEnum
        Try
            Return oTSheet.Orientation
        Catch
            Err.Clear()
            Return Inventor.PageOrientationTypeEnum.kDefaultPageOrientation
        End Try
    End Function

    Friend Function f_AI_Dwg_SetSheetOrientation(oTSheet As Inventor.Sheet, oOrientation As Inventor.PageOrientationTypeEnum) As Boolean
        Try
            oTSheet.Orientation = oOrientation
            Return True
        Catch
            Err.Clear()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Width and height reads return 0 on failure, a value no real sheet has, so 0 can be treated
    ''' as an error.
    ''' </summary>
    Friend Function f_AI_Dwg_GetSheetWidth(oTSheet As Inventor.Sheet) As Double
        Try
            Return oTSheet.Width
        Catch
            Err.Clear()
            Return 0
        End Try
    End Function

    Friend Function f_AI_Dwg_GetSheetHeight(oTSheet As Inventor.Sheet) As Double
        Try
            Return oTSheet.Height
        Catch
            Err.Clear()
            Return 0
        End Try
    End Function

    Friend Function f_AI_Dwg_GetDrawingViews(oTSheet As Inventor.Sheet) As Inventor.DrawingViews
        Try
            Return oTSheet.DrawingViews
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Copies the views into a new list at call time; an empty list means the sheet has no views,
    ''' Nothing means the read failed.
    ''' </summary>
    Friend Function f_AI_Dwg_ListDrawingViews(oTSheet As Inventor.Sheet) As List(Of Inventor.DrawingView)
        Try
            Dim oList As New List(Of Inventor.DrawingView)
            For Each oView As Inventor.DrawingView In oTSheet.DrawingViews
                oList.Add(oView)
            Next
            Return oList
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' All arguments are forwarded in the same order to DrawingViews.AddBaseView; a Nothing
    ''' oModelViewName is passed through unchanged.
    ''' </summary>
    Friend Function f_AI_Dwg_AddBaseView(oTSheet As Inventor.Sheet, oModel As Inventor.Document,
                                         oPosition As Inventor.Point2d, oScale As Double,
                                         oViewOrientation As Inventor.ViewOrientationTypeEnum,
                                         oViewStyle As Inventor.DrawingViewStyleEnum,
                                         Optional oModelViewName As String = Nothing) As Inventor.DrawingView
        Try
            Return oTSheet.DrawingViews.AddBaseView(oModel, oPosition, oScale, oViewOrientation, oViewStyle, oModelViewName)
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' oScale is typed Object and defaults to Nothing, which is forwarded unchanged to
    ''' AddProjectedView.
    ''' </summary>
    Friend Function f_AI_Dwg_AddProjectedView(oTSheet As Inventor.Sheet, oParentView As Inventor.DrawingView,
                                    oPosition As Inventor.Point2d, oViewStyle As Inventor.DrawingViewStyleEnum,
                                    Optional oScale As Object = Nothing) As Inventor.DrawingView
        Try
            Return oTSheet.DrawingViews.AddProjectedView(oParentView, oPosition, oViewStyle, oScale)
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Return Nothing in a Double function yields 0, so a failed read reports a scale of 0.
    ''' </summary>
    Friend Function f_AI_Dwg_GetViewScale(oView As Inventor.DrawingView) As Double
        Try
            Return oView.Scale
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

    Friend Function f_AI_Dwg_SetViewScale(oView As Inventor.DrawingView, oScale As Double) As Boolean
        Try
            oView.Scale = oScale
            Return True
        Catch
            Err.Clear()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the Point2d from Position, or Nothing if the read throws.
    ''' </summary>
    Friend Function f_AI_Dwg_GetViewPosition(oView As Inventor.DrawingView) As Inventor.Point2d
        Try
            Return oView.Position
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

    Friend Function f_AI_Dwg_SetViewPosition(oView As Inventor.DrawingView, oPosition As Inventor.Point2d) As Boolean
        Try
            oView.Position = oPosition
            Return True
        Catch
            Err.Clear()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The fallback kHiddenLineDrawingViewStyle is indistinguishable from a view that really uses
    ''' hidden-line style.
    ''' </summary>
    Friend Function f_AI_Dwg_GetViewStyle(oView As Inventor.DrawingView) As Inventor.DrawingViewStyleEnum
        Try
            Return oView.ViewStyle
        Catch
            Err.Clear()
            Return Inventor.DrawingViewStyleEnum.kHiddenLineDrawingViewStyle
        End Try
    End Function

    ''' <summary>
    ''' Return Nothing in this Boolean function converts to False, so failure reads the same as in
    ''' the other setters.
    ''' </summary>
    Friend Function f_AI_Dwg_SetViewStyle(oView As Inventor.DrawingView, oViewStyle As Inventor.DrawingViewStyleEnum) As Boolean
        Try
            oView.ViewStyle = oViewStyle
            Return True
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

    Friend Function f_AI_Dwg_GetViewName(oView As Inventor.DrawingView) As String
        Try
            Return oView.Name
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' As in f_AI_Dwg_SetViewStyle, the Catch's Nothing becomes False.
    ''' </summary>
    Friend Function f_AI_Dwg_SetViewName(oView As Inventor.DrawingView, oName As String) As Boolean
        Try
            oView.Name = oName
            Return True
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' True only when Delete returned without an exception.
    ''' </summary>
    Friend Function f_AI_Dwg_DeleteView(oView As Inventor.DrawingView) As Boolean
        Try
            oView.Delete()
            Return True
        Catch
            Err.Clear()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Return Nothing in an Integer function yields 0, so a failed read looks like a sheet with no
    ''' views.
    ''' </summary>
    Friend Function f_AI_Dwg_SheetViewCount(oTSheet As Inventor.Sheet) As Integer
        Try
            Return oTSheet.DrawingViews.Count
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

    Friend Function f_AI_Dwg_GetViewWidth(oView As Inventor.DrawingView) As Double
        Try
            Return oView.Width
        Catch
            Err.Clear()
            Return 0
        End Try
    End Function

    Friend Function f_AI_Dwg_GetViewHeight(oView As Inventor.DrawingView) As Double
        Try
            Return oView.Height
        Catch
            Err.Clear()
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' False is returned both for an unaligned view and for a failed read.
    ''' </summary>
    Friend Function f_AI_Dwg_GetViewAligned(oView As Inventor.DrawingView) As Boolean
        Try
            Return oView.Aligned
        Catch
            Err.Clear()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' True means the DisplayThreadFeatures assignment was accepted, whichever value oShow held.
    ''' </summary>
    Friend Function f_AI_Dwg_SetViewDisplayThreadFeatures(oView As Inventor.DrawingView, oShow As Boolean) As Boolean
        Try
            oView.DisplayThreadFeatures = oShow
            Return True
        Catch
            Err.Clear()
            Return False
        End Try
    End Function

    Friend Function f_AI_Dwg_GetDrawingDimensions(oTSheet As Inventor.Sheet) As Inventor.DrawingDimensions
        Try
            Return oTSheet.DrawingDimensions
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same snapshot rule as the view list: an empty list means no dimensions, Nothing means the
    ''' read failed.
    ''' </summary>
    Friend Function f_AI_Dwg_ListDrawingDimensions(oTSheet As Inventor.Sheet) As List(Of Inventor.DrawingDimension)
        Try
            Dim oList As New List(Of Inventor.DrawingDimension)
            For Each oDim As Inventor.DrawingDimension In oTSheet.DrawingDimensions
                oList.Add(oDim)
            Next
            Return oList
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads ModelValue, not any override set through f_AI_Dwg_SetDimensionOverrideValue; a failed
    ''' read returns 0.
    ''' </summary>
    Friend Function f_AI_Dwg_GetDimensionModelValue(oDim As Inventor.DrawingDimension) As Double
        Try
            Return oDim.ModelValue
        Catch
            Err.Clear()
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' The override flag is set before the value, so if the first assignment succeeds and the
    ''' second throws, the flag stays True while the method returns False; with oValue 25.4, both
    ''' steps succeed and return True.
    ''' </summary>
    Friend Function f_AI_Dwg_SetDimensionOverrideValue(oDim As Inventor.DrawingDimension, oValue As Double) As Boolean
        Try
            oDim.ModelValueOverridden = True
            oDim.OverrideModelValue = oValue
            Return True
        Catch
            Err.Clear()
            Return False
        End Try
    End Function

#End Region

End Class
