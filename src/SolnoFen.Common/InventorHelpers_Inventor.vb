' Wraps Inventor API calls for planar sketches, sketch text and solid faces so that callers get
' Nothing, False or a partial result instead of an exception. Most members late-bind through
' Object or CObj and clear any error in the Catch, so a failed call cannot be told apart from an
' empty result and callers must test return values. Sketch text is built as StyleOverride markup
' by f_Text_FormatedText and applied through S_PSketch_TextBox_Change_FormattedText. The face
' helpers collect faces from the visible surface bodies and any sheet-metal flat pattern. They
' also split a body's faces into internal or external sets from its concave or convex edges.
Imports System.Runtime.InteropServices
Imports Inventor

Partial Friend Class InventorHelpers


#Region "SketchAcces"

    ''' <summary>
    ''' Calls Sketches.Add late-bound on the component definition, so any definition exposing
    ''' Sketches works; any exception yields Nothing.
    ''' </summary>
    Friend Function f_PlanarSketch_Create_sketch(ByRef oCDEF As Inventor.ComponentDefinition, ByRef oPlanarEntity As Object, Optional oUseFaceEdges As Boolean = False) As Inventor.PlanarSketch
        Try
            Return CObj(oCDEF).Sketches.Add(oPlanarEntity, oUseFaceEdges)
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Each profile path contributes at most one sketch, found from the parent of its first profile
    ''' entity; paths whose entity or parent cannot be read are skipped.
    ''' </summary>
    Friend Function f_PlanarSketch_Get_Sketch_from_feature(ByVal oFeature As Inventor.PartFeature) As Inventor.ObjectCollection
        Dim oOBJETColl As Inventor.ObjectCollection = f_OBJColl_Create_New_OBJColl()
        For Each oFaceStart As Inventor.ProfilePath In CObj(oFeature).Profiles
            ' Inventor collections are 1-based, so Item(1) is the first entity of the path.
            Dim oSketchEntity As Inventor.SketchEntity = GetProfileSketchEntity(oFaceStart.Item(1))
            If oSketchEntity IsNot Nothing Then
                Dim oPlanarSketch As Inventor.PlanarSketch = GetParentObject(oSketchEntity)
                If oPlanarSketch IsNot Nothing Then oOBJETColl.Add(oPlanarSketch)
            End If
        Next
        S_OBJColl_UpdateIfEmpty(oOBJETColl)
        Return oOBJETColl
    End Function

    ''' <summary>
    ''' Wrapping the Parent read lets the profile loop skip an entity whose parent cannot be read
    ''' instead of aborting the whole collection.
    ''' </summary>
    Private Function GetParentObject(ByVal oSketchEntity As Inventor.SketchEntity) As Object
        Try
            Return oSketchEntity.Parent
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns Nothing when the profile entity has no readable sketch entity, which the caller
    ''' treats as a path to skip.
    ''' </summary>
    Private Function GetProfileSketchEntity(ByVal oProfileEntity As Inventor.ProfileEntity) As Inventor.SketchEntity
        Try
            Return oProfileEntity.SketchEntity
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    Friend Function f_PlanarSketch_AddByProjectingEntity(ByRef oSketch As Object, ByRef oEntity As Object) As SketchEntity
        Try
            Return oSketch.AddByProjectingEntity(oEntity)
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' A Nothing text style is passed straight through to AddFitted.
    ''' </summary>
    Friend Function f_PlanarSketch_TextBoxes_AddFitted(ByRef oSktech As Object, ByVal oInsertionPoint As Inventor.Point2d, ByVal oText As String, Optional oTextStyle As Object = Nothing) As Inventor.TextBox
        Try
            Return oSktech.TextBoxes.AddFitted(oInsertionPoint, oText, oTextStyle)
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Errors are cleared, so the caller gets no signal whether edit mode was entered; pair with
    ''' S_PlanarSketch_ExitEdit.
    ''' </summary>
    Friend Sub S_PlanarSketch_Edit(ByRef oSktech As Object)
        Try
            oSktech.Edit()
        Catch
            Err.Clear()
        End Try
    End Sub

    Friend Sub S_PlanarSketch_ExitEdit(ByRef oSktech As Object)
        Try
            oSktech.ExitEdit()
        Catch
            Err.Clear()
        End Try
    End Sub

    Friend Function f_PlanarSketch_SketchLines_AddBy2Points(ByRef oSktech As Object, ByVal oP1 As Inventor.Point2d, ByVal oP2 As Inventor.Point2d) As Inventor.SketchLine
        Try
            Return oSktech.SketchLines.AddByTwoPoints(oP1, oP2)
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' The caller's reference is set to Nothing only after Delete succeeds; on failure it still
    ''' points at the sketch.
    ''' </summary>
    Friend Sub S_PlanarSketch_Delete(ByRef oSktech As Object)
        Try
            oSktech.Delete()
            oSktech = Nothing
        Catch
            Err.Clear()
        End Try
    End Sub

    ''' <summary>
    ''' Bold and UnderLine are Booleans, so they always reach the formatter as non-Nothing values;
    ''' the text is therefore always wrapped in StyleOverride with Bold and Underline attributes.
    ''' </summary>
    Friend Sub S_PSketch_TextBox_Change_FormattedText(ByRef oTextBox As Inventor.TextBox, ByVal oFont As String, ByVal oFontSize As Double, ByVal oBold As Boolean, ByVal oUnderLine As Boolean, ByVal oText As String)
        Try
            oTextBox.FormattedText = f_Text_FormatedText(oFont, oFontSize, oBold, oUnderLine, oText)
        Catch
            Err.Clear()
        End Try
    End Sub

    ''' <summary>
    ''' TypeOf on Nothing is False, so a Nothing argument returns False without raising.
    ''' </summary>
    Friend Function f_Sketch_IsSketch(ByVal oSK As Object) As Boolean
        Try
            If TypeOf oSK Is Inventor.Sketch Then Return True
        Catch
            Err.Clear()
        End Try
        Return False
    End Function

    Friend Function f_Sketch_IsSketch3D(ByVal oSK As Object) As Boolean
        Try
            If TypeOf oSK Is Inventor.Sketch3D Then Return True
        Catch
            Err.Clear()
        End Try
        Return False
    End Function

    ''' <summary>
    ''' A 2D sketch yields a copy of SketchEntities and a 3D sketch a copy of SketchEntities3D; any
    ''' other object, or a failure, gives Nothing.
    ''' </summary>
    Friend Function f_Sketch_Entities(ByVal oSK As Object) As Inventor.ObjectCollection
        Try
            If f_Sketch_IsSketch(oSK) = True Then Return f_OBJColl_CopyValuesFromOBJEnumsToObJColl(oSK.SketchEntities)
            If f_Sketch_IsSketch3D(oSK) = True Then Return f_OBJColl_CopyValuesFromOBJEnumsToObJColl(oSK.SketchEntities3D)
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' When a value is supplied, Reference is written first and then read back, so the result
    ''' reflects what Inventor accepted; on failure Nothing converts to False.
    ''' </summary>
    Friend Function f_Sketch_Entity_Reference(ByRef oSKEntity As Object, Optional oNewFalseBoolean As Object = Nothing) As Boolean
        Try
            If oNewFalseBoolean IsNot Nothing Then oSKEntity.Reference = oNewFalseBoolean
            Return oSKEntity.Reference
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' ReferencedEntity may be a single object or an enumerable group; both cases come back as an
    ''' ObjectCollection, and Nothing means no referenced entity or a failed read.
    ''' </summary>
    Friend Function f_Sketch_Entity_ReferencedEntity(ByVal oSKEntity As Object) As Inventor.ObjectCollection
        Try
            Dim oEntity As Object = oSKEntity.ReferencedEntity
            If oEntity Is Nothing Then Return Nothing
            If f_Object_HasItems(oEntity) Then Return f_OBJColl_CopyValuesFromOBJEnumsToObJColl(oEntity)
            Return f_OBJColl_Create_New_OBJColl_AndAddItem(oEntity)
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns True and clears the caller's reference only when Delete succeeds.
    ''' </summary>
    Friend Function f_Sketch_Entity_Delete(ByRef oSKEntity As Object) As Boolean
        Try
            oSKEntity.Delete()
            oSKEntity = Nothing
            Return True
        Catch
            Err.Clear()
        End Try
        Return False
    End Function

    ''' <summary>
    ''' With oFont "Arial", oFontSize 3.5, oText "A" and the rest omitted, the result is
    ''' &lt;StyleOverride FaceName="Arial" CharacterHeight="3.5"&gt;A&lt;/StyleOverride&gt;. With no
    ''' formatting arguments, oText is returned unwrapped, or an empty string if it is empty. A size
    ''' of zero or less, including the default -1, omits CharacterHeight.
    ''' </summary>
    Friend Function f_Text_FormatedText(Optional ByVal oFont As String = "", Optional ByVal oFontSize As Double = -1, Optional ByVal oBold As Object = Nothing, Optional ByVal oUnderLine As Object = Nothing, Optional ByVal oText As String = "") As String
        Dim oisFormattedText As Boolean = False
        If f_String_IsNotEmptyAndNotNothing(oFont) OrElse oFontSize > 0 OrElse oBold IsNot Nothing OrElse oUnderLine IsNot Nothing Then oisFormattedText = True
        Dim oRealText As String = String.Empty
        If oisFormattedText Then oRealText = oRealText & "<StyleOverride"
        Dim oGT As String = Chr(34)
        If f_String_IsNotEmptyAndNotNothing(oFont) Then oRealText = oRealText & " FaceName=" & Chr(34) & oFont & oGT
        If oFontSize > 0 Then oRealText = oRealText & " CharacterHeight=" & Chr(34) & oFontSize.ToString & oGT
        If oBold IsNot Nothing Then oRealText = oRealText & " Bold=" & Chr(34) & oBold.ToString & oGT
        If oUnderLine IsNot Nothing Then oRealText = oRealText & " Underline=" & Chr(34) & oUnderLine.ToString & oGT
        If oisFormattedText Then oRealText = oRealText & ">"
        If Not String.IsNullOrEmpty(oText) Then oRealText = oRealText & oText
        If oisFormattedText Then oRealText = oRealText & "</StyleOverride>"
        Return oRealText
    End Function

    ''' <summary>
    ''' Returns the line-break tag to place between formatted segments when building multi-line
    ''' text.
    ''' </summary>
    Friend Function f_Text_FormatedText_NewLineCMD() As String
        Return "<br>"
    End Function

#End Region

#Region "Face Data"

    ''' <summary>
    ''' True selects ConcaveEdges and False ConvexEdges; an empty collection is normalised to
    ''' Nothing so callers need one test.
    ''' </summary>
    Friend Function f_SurfaceBody_InternalOrExternalEdges(ByVal oSBody As Inventor.SurfaceBody, ByVal oInternal As Boolean) As Inventor.EdgeCollection
        Try
            Dim oEdgeColl As Inventor.EdgeCollection
            If oInternal Then
                oEdgeColl = oSBody.ConcaveEdges
            Else
                oEdgeColl = oSBody.ConvexEdges
            End If
            If f_OBJColl_IsNothingOrEmpty(oEdgeColl) Then oEdgeColl = Nothing
            Return oEdgeColl
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' A Nothing filter keeps every face. If enumeration fails partway, the faces gathered so far
    ''' are returned.
    ''' </summary>
    Friend Function f_SurfaceBody_FacesAsList(ByVal oSBody As Inventor.SurfaceBody, Optional ByVal oSurfaceFilters As Inventor.SurfaceTypeEnum() = Nothing) As List(Of Object)
        Dim oList As New List(Of Object)
        Try
            For Each oFace As Inventor.Face In oSBody.Faces
                If oSurfaceFilters Is Nothing OrElse oSurfaceFilters.Contains(oFace.SurfaceType) Then
                    oList.Add(oFace)
                End If
            Next
        Catch
            Err.Clear()
        End Try
        Return oList
    End Function

    ''' <summary>
    ''' A single-face body has no inner faces, so it returns Nothing for internal and the face
    ''' itself for external.
    ''' </summary>
    Friend Function f_SurfaceBody_Faces_InternalOrExternalFaces(ByVal oSBody As Object, ByVal oInternal As Boolean) As Inventor.ObjectCollection
        Try
            If oSBody.Faces.Count < 1 Then Return Nothing
            Dim oFaces As Inventor.ObjectCollection = f_OBJColl_Create_New_OBJColl()
            If oSBody.Faces.Count = 1 Then
                If oInternal Then Return Nothing
                S_OBJColl_add_OBJ(oFaces, oSBody.Faces.Item(1))
                S_OBJColl_UpdateIfEmpty(oFaces)
                Return oFaces
            End If
            ' A Nothing result covers both no matching edges and a failed query, and both end the
            ' search with Nothing.
            Dim oEdgeCollection As Inventor.EdgeCollection = f_SurfaceBody_InternalOrExternalEdges(oSBody, oInternal)
            If oEdgeCollection Is Nothing Then Return Nothing
            For Each oEdge As Object In oEdgeCollection
                ' Faces are taken only when the second element of the result is Nothing. In that
                ' case, the face of every loop in the first element is added.
                Dim oResult As Inventor.ObjectCollection() = GetEdgeLoopGroups(oEdge)
                Dim oConnectedFacesColl As Inventor.ObjectCollection = oResult(0)
                If oResult(1) Is Nothing Then
                    For Each oLoop As Inventor.EdgeLoop In oConnectedFacesColl
                        S_OBJColl_add_OBJ(oFaces, oLoop.Face)
                    Next
                End If
            Next
            S_OBJColl_UpdateIfEmpty(oFaces)
            Return oFaces
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Faces come only from visible solid bodies, then, for sheet metal, from the flat pattern body
    ''' if it is visible.
    ''' </summary>
    Friend Function f_Faces_GetAllOrFilteredFaces(ByVal oPartDoc As Inventor.PartDocument, Optional ByVal oSurfaceFilters As Inventor.SurfaceTypeEnum() = Nothing) As List(Of Object)
        Dim oAllOrFilteredFacesList As List(Of Object) = New List(Of Object)
        Try
            Dim oCDEF As PartComponentDefinition = f_Document_CDEF(oPartDoc)
            'SurfaceBodies-------------------------------------------------------------------------------------
            For Each oSBody As SurfaceBody In oCDEF.SurfaceBodies
                If oSBody.Visible = True Then
                    Dim oFacesList As List(Of Object) = f_SurfaceBody_FacesAsList(oSBody, oSurfaceFilters)
                    If Not f_List_CheckListIsNothingOrEmpty(oFacesList) Then oAllOrFilteredFacesList.AddRange(oFacesList)
                End If
            Next
            'FlatPattern---------------------------------------------------------------------------------------
            If f_Is_Doc_a_Sheet_Metal(oPartDoc) Then
                Dim oFP As FlatPattern = f_SM_Check_FP(oCDEF, False)
                ' A sheet-metal part without a flat pattern still returns the faces gathered from
                ' its bodies.
                If oFP Is Nothing Then Return oAllOrFilteredFacesList
                Dim oFPFaceList As List(Of Object) = Nothing
                If oFP.Body.Visible Then oFPFaceList = f_SurfaceBody_FacesAsList(oFP.Body, oSurfaceFilters)
                If Not f_List_CheckListIsNothingOrEmpty(oFPFaceList) Then oAllOrFilteredFacesList.AddRange(oFPFaceList)
            End If
        Catch
            Err.Clear()
        End Try
        Return oAllOrFilteredFacesList
    End Function

    Friend Function f_Face_CreatedByFeature(ByVal oTFace As Object) As Object
        Try
            Return oTFace.CreatedByFeature
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' True only if every edge of the face is found in oEdges; a failure returns Nothing, which
    ''' converts to False.
    ''' </summary>
    Private Function AllItemsExistInCollection(ByVal oTFace As Object, ByVal oEdges As Inventor.EdgeCollection) As Boolean
        Try
            Dim oActs As Object = oTFace.Edges
            For Each oact As Object In oActs
                If f_OBJColl_CheckItemExists(oEdges, oact) = False Then Return False
            Next
            Return True
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    Friend Function f_Face_Edges(ByVal oTFace As Object) As Object
        Try
            Return oTFace.Edges
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    Friend Function f_Edge_ConnectedFaces(ByVal oTEdge As Object) As Object
        Try
            Return oTEdge.Faces
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Sends a status-bar message with the percentage of oCurrentItem over oTotalItems and returns
    ''' f_StatusBar's result.
    ''' </summary>
    Private Function ShowProgressStatus(ByVal oCurrentItem As Integer, ByVal oTotalItems As Integer) As Boolean
        Return f_StatusBar("Checking Faces: <--" & f_Math_GetProcent(oCurrentItem, oTotalItems, 0))
    End Function

    ''' <summary>
    ''' There is no Try here, so failures reach the caller. A face with no tangentially connected
    ''' faces returns True.
    ''' </summary>
    Friend Function f_Faces_TangentiallyConnectedFaces_AllFacesAreTheSameSurfaceType(ByVal oCylindericalFace As Object, ByVal oSurfaceType As Inventor.SurfaceTypeEnum) As Boolean
        Dim oFaces As Object = oCylindericalFace.GetTangentiallyConnectedFaces
        For Each [oF] As Object In oFaces
            If [oF].SurfaceType <> oSurfaceType Then Return False
        Next
        Return True
    End Function

#End Region

End Class
