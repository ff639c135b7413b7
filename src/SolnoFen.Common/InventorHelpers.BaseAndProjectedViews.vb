' Wraps the Inventor DrawingViews calls that place base and projected views on a sheet so that
' callers get a DrawingView or Nothing instead of an exception. Each wrapper forwards its
' arguments to AddBaseView or AddProjectedView, clears the error on failure and falls through to
' return Nothing. The flat-pattern variant differs only in building a default options map when the
' caller gives none.
Imports Inventor

Partial Friend Class InventorHelpers

#Region "ADD"
#Region "SHEET VIEWS ADD (DRDOCUMENTS SHEETS DRAWING VIEWS)"
#Region "AddBaseView"

    ''' <summary>
    ''' Forwards every argument unchanged to AddBaseView, including the empty model view name and
    ''' the Nothing camera and options defaults.
    ''' </summary>
    Friend Function f_Sheet_View_AddBaseView_Detailed(ByRef oTSheet As Sheet,
                                                      ByVal oModel As Document,
                                                      ByVal oPosition As Point2d,
                                                      ByVal oTS As Double,
                                                      ByVal oViewOrient As ViewOrientationTypeEnum,
                                                      ByVal oVieStyle As DrawingViewStyleEnum,
                                                      Optional ByVal oModelViewName As String = "",
                                                      Optional ByVal oCamera As Object = Nothing,
                                                      Optional ByVal oBaseViewOptions As NameValueMap = Nothing) As DrawingView
        Try
            f_Sheet_View_AddBaseView_Detailed = oTSheet.DrawingViews.AddBaseView(oModel, oPosition, oTS, oViewOrient, oVieStyle, oModelViewName, oCamera, oBaseViewOptions)
            Exit Function
        Catch
            ' An exception from AddBaseView is cleared so control reaches the Nothing return below
            ' instead of propagating to the caller.
            Err.Clear()
        End Try

        f_Sheet_View_AddBaseView_Detailed = Nothing
    End Function

    Friend Function f_Sheet_View_AddBaseView_FP_Detailed(ByRef oTSheet As Sheet,
                                                  ByVal oModel As Document,
                                                  ByVal oPosition As Point2d,
                                                  ByVal oTS As Double,
                                                  ByVal oViewOrient As ViewOrientationTypeEnum,
                                                  ByVal oVieStyle As DrawingViewStyleEnum,
                                                  Optional ByVal oModelViewName As String = "",
                                                  Optional ByVal oCamera As Object = Nothing,
                                                  Optional ByVal oBaseViewOptions As NameValueMap = Nothing) As DrawingView
        Try

            ' Only a missing map gets the default; a map passed in by the caller is used
            ' untouched, so it must already carry every option the caller needs.
            If IsNothing(oBaseViewOptions) Then
                oBaseViewOptions = f_App_oTO_CreateNameValueMap()
                ' The default map holds a single option, keyed by a string from StringLookup and
                ' set to False.
                oBaseViewOptions.Add(StringLookup.GetString(-703956566), False)
            End If

            f_Sheet_View_AddBaseView_FP_Detailed = oTSheet.DrawingViews.AddBaseView(oModel, oPosition, oTS, oViewOrient, oVieStyle, oModelViewName, oCamera, oBaseViewOptions)
            Exit Function
        Catch
            Err.Clear()
        End Try

        f_Sheet_View_AddBaseView_FP_Detailed = Nothing
    End Function

#End Region
#Region "AddProjectedView"

    ''' <summary>
    ''' Projects a child view from an existing parent view; by default the style follows the base
    ''' view and the scale is passed through as Nothing.
    ''' </summary>
    Friend Function f_Sheet_View_AddProjectedView(ByRef oTSheet As Sheet,
                                                  ByVal oParentView As DrawingView,
                                                  ByVal oPosition As Point2d,
                                                  Optional ByVal oVieStyle As DrawingViewStyleEnum = DrawingViewStyleEnum.kFromBaseDrawingViewStyle,
                                                  Optional ByVal oTScale As Object = Nothing) As DrawingView
        Try
            f_Sheet_View_AddProjectedView = oTSheet.DrawingViews.AddProjectedView(oParentView, oPosition, oVieStyle, oTScale)
            Exit Function
        Catch
            Err.Clear()
        End Try

        ' Reached only when AddProjectedView threw, so a Nothing result means no view was created.
        f_Sheet_View_AddProjectedView = Nothing
    End Function

#End Region
#End Region
#End Region

End Class
