' Wraps Inventor API calls for browser-pane nodes, drawing style managers, object visibility and a
' select-then-export step for the sheet-metal documents of an assembly. Nearly every helper
' catches any exception and returns a fallback value, such as Nothing, False, -1, True or 0.25, so
' callers test results instead of handling errors. Browser helpers build on one another: a pane is
' looked up by its key, its top node is walked, and each node's NativeObject is tested by type.
' The export path selects an occurrence, posts a file name as a private event and then runs a
' command, and judges success only by whether the file exists.
Imports System.Runtime.InteropServices
Imports Inventor

Partial Friend Class InventorHelpers

    ''' <summary>
    ''' Works through the documents in the order the collection already has them. Documents with no
    ''' occurrence in the assembly or without solids are skipped. Each file name is the result of
    ''' f_DocNameWithoutExtension followed by sFileSuffix, combined with sPath and passed through
    ''' f_File_IterateToGetFileName. The loop stops at the first failed export and returns False,
    ''' leaving later documents unexported. An empty collection returns True.
    ''' </summary>
    Private Function ExportAssemblyOccurrences(oSMCOMPDEF As AssemblyComponentDefinition, oSMCOMPDEF_SS As SelectSet, oSortedSheetMetalDocsOfAssembly As ObjectCollection, sPath As String, sFileSuffix As String) As Boolean
        For Each oSMDOC As Document In oSortedSheetMetalDocsOfAssembly
            Dim oRefCOMPOCC As Object = f_Assembly_OCCS_FirstOCC_OfDocument(oSMCOMPDEF, oSMDOC)
            If oRefCOMPOCC Is Nothing OrElse Not f_Document_HasSolids(oSMDOC) Then Continue For
            f_StatusBar(oSMDOC.DisplayName)
            Dim oFName As String = f_DocNameWithoutExtension(oSMDOC) & sFileSuffix
            Dim export_file = f_Path_Combine(New String() {sPath, oFName})
            Dim export_file_iterated As String = f_File_IterateToGetFileName(export_file)
            If Not SelectAndExportOccurrence(oRefCOMPOCC, oSMCOMPDEF_SS, export_file_iterated) Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' The order matters: the selection is cleared so only this occurrence is selected. The file
    ''' name is posted as a private event before the command runs, so the command can pick it up.
    ''' Private events are cleared again afterwards so the name is not left pending for a later
    ''' command. The result depends only on whether a file now exists at export_file_iterated, not
    ''' on any value returned by the command.
    ''' </summary>
    Private Function SelectAndExportOccurrence(ByRef aCCS_IN_SMDOC_NODE_COMPOCC As ComponentOccurrenceProxy, ByRef oSMCOMPDEF_SS As SelectSet, export_file_iterated As String) As Boolean

        f_Document_SelectSet_ClearSelection(oSMCOMPDEF_SS)
        S_App_CommandManager_DoSelect(aCCS_IN_SMDOC_NODE_COMPOCC)

        S_App_CommandManager_ClearPrivateEvents()
        S_CMDMgr_PostPrivateEvent(export_file_iterated, PrivateEventTypeEnum.kFileNameEvent)
        S_App_CommandManager_BendingMachineCmd(True, True)
        S_App_CommandManager_ClearPrivateEvents()
        Return f_File_exists(export_file_iterated)


    End Function

#Region "BrowserNodes"

    Friend Function f_BNodes_ModelPane(oTDoc As Document) As BrowserPane
        Try
            ' Looks up the pane by a one-character key built from a character code. A missing pane
            ' raises an exception, which is turned into Nothing.
            Return oTDoc.BrowserPanes.Item(ChrW(3))
        Catch
            Err.Clear()
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Walks only the direct children of the pane's top node. Nodes before the end-of-features
    ''' marker are ignored. If oEndOfFeatures is True, the marker node itself is returned. Otherwise
    ''' each PartFeature node after the marker replaces output, and the first non-feature node ends
    ''' the walk. Example: [Extrusion1, marker, Fillet1, Fillet2, Folder] gives Fillet2, or the
    ''' marker when oEndOfFeatures is True. With no feature after the marker, the marker is
    ''' returned. With no marker at all, the result is Nothing.
    ''' </summary>
    Friend Function f_BNodes_EndOfFeatures_or_LastFeatureNode(oTDoc As Document, oEndOfFeatures As Boolean) As BrowserNode
        Dim oModelPane As BrowserPane = f_BNodes_ModelPane(oTDoc)
        If oModelPane Is Nothing Then Return Nothing
        Dim oTopNode As BrowserNode = oModelPane.TopNode
        Dim oBNode As BrowserNode
        Dim output As BrowserNode = Nothing
        Dim oEOP_found As Boolean
        For Each oBNode In oTopNode.BrowserNodes ' Part -Features
            Try
                ' Nodes with no native object are skipped without affecting the marker search or
                ' the last-feature tracking.
                If oBNode.NativeObject Is Nothing Then Continue For
                If Not oEOP_found Then
                    If f_BNodes_Is_Node_EndOfFeatures(oBNode) Then
                        oEOP_found = True
                        output = oBNode
                        If Not oEndOfFeatures Then Continue For
                        Return oBNode
                    End If
                Else
                    If TypeOf oBNode.NativeObject Is PartFeature Then
                        output = oBNode
                    Else
                        Return output
                    End If
                End If
            Catch
                Err.Clear()
            End Try
        Next
        Return output
    End Function

    Friend Function f_BNodes_Is_Node_EndOfFeatures(oBNode As BrowserNode) As Boolean
        Try
            If TypeOf oBNode.NativeObject Is EndOfFeatures Then Return True
        Catch
            Err.Clear()
        End Try
        Return False
    End Function

    Friend Function f_BNodes_GetBrowserNodeFromObject(oModelPane As BrowserPane, oCC As Object) As BrowserNode
        Try
            Return oModelPane.GetBrowserNodeFromObject(oCC)
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' The end node argument is never forwarded. Missing.Value is always passed, so the pane
    ''' decides how many sequential nodes to move from oStartNode.
    ''' </summary>
    Friend Sub S_BNodes_Reorder_BNode(ByRef oBrowserPane As BrowserPane, ByRef oTargetNode As BrowserNode, oBefore As Boolean, ByRef oStartNode As BrowserNode, Optional ByRef oEndNode As Object = Nothing)
        ' oEndNodeNode is not given or Missing
        ' it may move several sequential Nodes starting from the oStartNode
        Try
            oBrowserPane.Reorder(oTargetNode, oBefore, oStartNode, System.Reflection.Missing.Value)
        Catch
            Err.Clear()
        End Try
    End Sub

    Friend Function f_BNodes_TopNode(oBrowserPane As BrowserPane) As BrowserNode
        Try
            Return oBrowserPane.TopNode
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Only a count below 1 returns True. A non-empty folder, or any exception, reaches the end of
    ''' the function and returns the Boolean default, False.
    ''' </summary>
    Friend Function f_BNodes_Folders_Is_empty(oBrowserFolder As BrowserFolder) As Boolean
        Try
            If oBrowserFolder.BrowserNode.BrowserNodes.Count < 1 Then Return True
        Catch
            Err.Clear()
        End Try
    End Function

    Friend Sub S_BNodes_Delete_Browserfolder(ByRef oBrowserFolder As BrowserFolder)
        Try
            oBrowserFolder.Delete(True)
        Catch
            Err.Clear()
        End Try
    End Sub

    ''' <summary>
    ''' Non-occurrence nodes give Nothing for the occurrence, and that Nothing is handed straight to
    ''' f_Assembly_OCCS_OCC_REF_Doc.
    ''' </summary>
    Friend Function f_BNodes_BNodeREfDoc(oBNode As BrowserNode) As Document
        Dim oRefOCC = f_BNodes_BNode_OCC(oBNode)
        Return f_Assembly_OCCS_OCC_REF_Doc(oRefOCC)
    End Function

    Friend Function f_BNodes_BNode_Refobject_is_occ(oBNode As BrowserNode) As Boolean
        Try
            If oBNode.NativeObject Is Nothing Then Return False
            ' Late-bound access to the type property, so any native object that exposes one can be
            ' tested.
            If oBNode.NativeObject.type = ObjectTypeEnum.kComponentOccurrenceObject Then Return True
        Catch
            Err.Clear()
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Returning Nothing from an enum-typed function yields 0. A caller therefore gets 0 both for a
    ''' node with no native object and for a failed lookup.
    ''' </summary>
    Friend Function f_BNodes_BNode_NativeObjectType(oBNode As BrowserNode) As ObjectTypeEnum
        Try
            If oBNode.NativeObject Is Nothing Then Return Nothing
            Return oBNode.NativeObject.type
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    Friend Function f_BNodes_BNode_OCC(oBNode As BrowserNode) As ComponentOccurrence
        ' Checks the type first, so the cast below is only attempted on native objects that report
        ' themselves as component occurrences.
        If Not f_BNodes_BNode_Refobject_is_occ(oBNode) Then Return Nothing
        Try
            Return CType(oBNode.NativeObject, ComponentOccurrence)
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' A False result covers both non-folder nodes and nodes whose native object cannot be read,
    ''' since both paths end with the Boolean default.
    ''' </summary>
    Friend Function f_BNodes_BNode_is_a_folder(oNode As BrowserNode) As Boolean
        Try
            If oNode.NativeObject.type = ObjectTypeEnum.kBrowserFolderObject Then Return True
        Catch
            Err.Clear()
        End Try
    End Function

    Friend Function f_BNodes_BNode_NativeObject_Display_Name(oBNode As BrowserNode) As String
        Try
            Return oBNode.NativeObject.DisplayName
        Catch
            Err.Clear()
        End Try
        Return String.Empty
    End Function

    Friend Sub S_BNodes_Collapse_Node(ByRef oBNode As BrowserNode)
        Try
            ' Writes the property only when the node is expanded, so collapsed nodes are not
            ' touched.
            If oBNode.Expanded Then oBNode.Expanded = False
        Catch
            Err.Clear()
        End Try
    End Sub

    ''' <summary>
    ''' With oVisible left as Nothing, the node is only queried. Any other value is converted with
    ''' CBool and applied before the current Visible value is read back. If no node is found for
    ''' oRefObject, reading Visible throws, and the result is False.
    ''' </summary>
    Friend Function f_BNodes_BNode_Visibility(ByRef oPane As BrowserPane, ByRef oRefObject As Object, Optional oVisible As Object = Nothing) As Boolean
        Try
            Dim oBNode As BrowserNode = f_BNodes_GetBrowserNodeFromObject(oPane, oRefObject)
            If Not oVisible Is Nothing Then oBNode.Visible = CBool(oVisible)
            Return oBNode.Visible
        Catch
            Err.Clear()
        End Try
        Return False
    End Function
#End Region

#Region "Drawing BNODES"

    Friend Function f_BNodes_DrawingModelPane(oTDoc As DrawingDocument) As BrowserPane
        Try
            ' Uses a different one-character key than the part/assembly model pane lookup, because
            ' drawing panes are keyed separately.
            Return oTDoc.BrowserPanes.Item(ChrW(2))
        Catch
            Err.Clear()
            Return Nothing
        End Try

    End Function

    Friend Function f_BNodes_SheetsNodesCollapseOrExpand(ByRef oTDoc As DrawingDocument, Optional oExpand As Boolean = False) As ObjectCollection
        Dim oModelPane As BrowserPane = f_BNodes_DrawingModelPane(oTDoc)
        If oModelPane Is Nothing Then Return Nothing
        Dim oTopNode As BrowserNode = f_BNodes_TopNode(oModelPane)
        If oTopNode Is Nothing Then Return Nothing
        Return f_BNodes_CollapseOrExpand(oTopNode, oExpand)
    End Function

    ''' <summary>
    ''' Each direct child of oTopNode is added to the returned collection and then set to oExpand
    ''' only when its state differs. DoEvents after each node lets the user interface update between
    ''' changes. An exception ends the loop early, but the nodes collected so far are still
    ''' returned.
    ''' </summary>
    Friend Function f_BNodes_CollapseOrExpand(ByRef oTopNode As BrowserNode, Optional oExpand As Boolean = False) As ObjectCollection
        Dim oOBJColl As ObjectCollection = f_OBJColl_Create_New_OBJColl()
        Try
            Dim oSheetBNode As BrowserNode
            For Each oSheetBNode In oTopNode.BrowserNodes
                S_OBJColl_add_OBJ(oOBJColl, oSheetBNode)
                If oSheetBNode.Expanded <> oExpand Then oSheetBNode.Expanded = oExpand
                S_App_UserInterfaceManager_DoEvents()
            Next
        Catch
            Err.Clear()
        End Try
        S_OBJColl_UpdateIfEmpty(oOBJColl)
        Return oOBJColl
    End Function

    Friend Function f_BNodes_SheetNodeVisibility(ByRef oTDrawDoc As Document, ByRef oRefObject As Object, Optional oVisible As Object = Nothing) As Boolean
        Try
            Dim oModelPane As BrowserPane = f_BNodes_DrawingModelPane(oTDrawDoc)
            If oModelPane Is Nothing Then Return False
            Return f_BNodes_BNode_Visibility(oModelPane, oRefObject, oVisible)
        Catch
            Err.Clear()
        End Try
        Return False
    End Function
#End Region

#Region "DrawingStylesManager"
    ''' <summary>
    ''' Results come back through ByRef arguments. Style names are appended to oTxtStyleListOfNames,
    ''' which is created only when the caller passes Nothing. oActive_style ends up as the last
    ''' in-use style in enumeration order, and it is left unchanged if none is in use. If the
    ''' document exposes no text styles, both the list and the active style are left as passed in.
    ''' </summary>
    Friend Sub S_Styles_TextBox_AllStyles_in_list(oTDoc As Document, ByRef oActive_style As TextStyle, Optional ByRef oTextStylesEnumerator As TextStylesEnumerator = Nothing, Optional ByRef oTxtStyleListOfNames As List(Of String) = Nothing)
        oTextStylesEnumerator = GetTextStylesEnumerator(oTDoc)
        If Not oTextStylesEnumerator Is Nothing Then
            If oTxtStyleListOfNames Is Nothing Then oTxtStyleListOfNames = New List(Of String)
            Dim oTextStyle As TextStyle
            For Each oTextStyle In oTextStylesEnumerator
                oTxtStyleListOfNames.Add(oTextStyle.Name)
                If oTextStyle.InUse Then oActive_style = oTextStyle
            Next
        End If
    End Sub

    Private Function GetTextStylesEnumerator(oTDoc As Document) As TextStylesEnumerator
        Try
            ' CObj forces late binding, because the generic Document type does not declare
            ' TextStyles. Any document type that lacks the property throws, and the function
            ' returns Nothing.
            Return CObj(oTDoc).TextStyles
        Catch
        End Try
        Return Nothing
    End Function

    Friend Function f_Styles_TextBox_GetTextStyleUsingName(oTDoc As Document, oName As String) As TextStyle
        Try
            ' An unknown style name makes Item throw, which is turned into Nothing.
            Return CObj(oTDoc).TextStyles.Item(oName)
        Catch
            Return Nothing
        End Try
    End Function

    Friend Function f_DrawingStlyeManager_FirstAngleProjection(oTDoc As DrawingDocument) As Boolean
        Try
            Return f_Drawing_DrawingStlyeManager_DrawingStandardStyle(oTDoc).FirstAngleProjection
        Catch
            Err.Clear()
        End Try
        ' A failure to read the standard style falls back to True, meaning first-angle projection.
        Return True
    End Function
    ''' <summary>
    ''' A failure anywhere in the chain returns Nothing, which is 0 for this enum. The inner helper
    ''' instead returns -1 on its own failure.
    ''' </summary>
    Friend Function f_Drawing_DrawingStlyeManager_DrawingStandardStyle_FrontViewPlane_GetOrSet(oDDoc As DrawingDocument, Optional oFrontViewPlaneEnum As FrontViewPlaneEnum = -1) As FrontViewPlaneEnum
        Try
            Dim oDrawingStyleManager As DrawingStylesManager = f_Drawing_DrawingStlyeManager(oDDoc)
            Dim oDrawingStandardStyle As DrawingStandardStyle = f_DrawingStlyeManager_DrawingStandardStyle(oDrawingStyleManager)
            Return f_Drawing_DrawingStlyeManager_FrontViewPlane_GetOrSet(oDrawingStandardStyle, oFrontViewPlaneEnum)
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    Friend Function f_Drawing_DrawingStlyeManager_FrontViewPlane_GetOrSet(oDrawingStandardStyle As DrawingStandardStyle, Optional oFrontViewPlaneEnum As FrontViewPlaneEnum = -1) As FrontViewPlaneEnum
        Try
            ' Only positive enum values are written. The default -1, and any value of 0 or below,
            ' turns the call into a pure read. The property is assigned only when it differs from
            ' the current value.
            If oFrontViewPlaneEnum > 0 Then
                If oDrawingStandardStyle.FrontViewPlane <> oFrontViewPlaneEnum Then oDrawingStandardStyle.FrontViewPlane = oFrontViewPlaneEnum
            End If
            Return oDrawingStandardStyle.FrontViewPlane
        Catch
            Err.Clear()
        End Try
        Return -1
    End Function

    Friend Function f_Drawing_DrawingStlyeManager_DrawingStandardStyle(oDDoc As DrawingDocument) As DrawingStandardStyle
        Try
            Dim oDrawingStyleManager As DrawingStylesManager = f_Drawing_DrawingStlyeManager(oDDoc)
            Return f_DrawingStlyeManager_DrawingStandardStyle(oDrawingStyleManager)
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    Friend Function f_Drawing_DrawingStlyeManager(oTDoc As DrawingDocument) As DrawingStylesManager
        Try
            Return oTDoc.StylesManager
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    Friend Function f_DrawingStlyeManager_DrawingStandardStyle(oDrawingStyleManager As DrawingStylesManager) As DrawingStandardStyle
        Try
            Return oDrawingStyleManager.ActiveStandardStyle
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

#Region "Centermarkstyle"

    Friend Function f_DrawingStlyeManager_CenterMarkStyles(oDStyleManager As DrawingStylesManager) As CentermarkStylesEnumerator
        Try
            Return oDStyleManager.CentermarkStyles
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' If the styles manager or its centermark styles cannot be read, iterating Nothing throws, and
    ''' the function returns Nothing rather than an empty collection.
    ''' </summary>
    Friend Function f_DrawingStlyeManager_CenterMarkStyles_InUse(oTDoc As DrawingDocument) As ObjectCollection
        Try
            Dim oDStyleManager As DrawingStylesManager = f_Drawing_DrawingStlyeManager(oTDoc)
            Dim oCMStyles As CentermarkStylesEnumerator = f_DrawingStlyeManager_CenterMarkStyles(oDStyleManager)
            Dim oCMStyle As CentermarkStyle
            Dim oOBJColl As ObjectCollection = f_OBJColl_Create_New_OBJColl()
            For Each oCMStyle In oCMStyles
                If f_DrawingStlyeManager_CenterMarkStyle_InUse(oCMStyle) Then
                    S_OBJColl_add_OBJ(oOBJColl, oCMStyle)
                End If
            Next
            S_OBJColl_UpdateIfEmpty(oOBJColl)
            Return oOBJColl
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    Friend Function f_DrawingStlyeManager_CenterMarkStyle_InUse(oCMStyle As CentermarkStyle) As Boolean
        Try
            Return oCMStyle.InUse
        Catch
            Err.Clear()
        End Try
        ' Nothing converts to False here, so a style whose InUse cannot be read is left out of the
        ' in-use collection.
        Return Nothing
    End Function

    Friend Function f_DrawingStlyeManager_CenterMarkStyle_OvershootDistance(oCMStyle As CentermarkStyle) As Double
        Try
            Return oCMStyle.OvershootDistance
        Catch
            Err.Clear()
        End Try
        ' Falls back to 0.25 when the style's overshoot distance cannot be read.
        Return 0.25
    End Function

#End Region

#End Region

#Region "Document_ObjectVisibility"
#Region "New Features"

    Friend Function f_Document_ObjectVisibility(oTDoc As Document) As ObjectVisibility
        Try
            ' Late-bound, because ObjectVisibility is not declared on the generic Document type.
            ' Documents without it yield Nothing.
            Return CObj(oTDoc).ObjectVisibility
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Each argument left as Nothing leaves that visibility category untouched. The others are
    ''' applied in parameter order. An exception from any setter stops the remaining ones, already
    ''' applied settings stay in place, and the function returns False. True means every requested
    ''' setter ran without throwing.
    ''' </summary>
    Friend Function f_ObjectVisibility_Set_VisibilityState(ByRef oBJVis As ObjectVisibility, Optional AllWorkFeatures As Object = Nothing, Optional ConstructionSurfaces As Object = Nothing, Optional Sketches As Object = Nothing, Optional Sketches3D As Object = Nothing, Optional SketchDimensions As Object = Nothing, Optional Annotations3D As Object = Nothing, Optional WeldmentSymbols As Object = Nothing, Optional Welds As Object = Nothing) As Boolean
        Try
            If AllWorkFeatures IsNot Nothing Then f_ObjectVisibility_AllWorkFeatures(oBJVis, AllWorkFeatures)
            If ConstructionSurfaces IsNot Nothing Then f_ObjectVisibility_ConstructionSurfaces(oBJVis, ConstructionSurfaces)
            If Sketches IsNot Nothing Then f_ObjectVisibility_Sketches(oBJVis, Sketches)
            If Sketches3D IsNot Nothing Then f_ObjectVisibility_Sketches3D(oBJVis, Sketches3D)
            If SketchDimensions IsNot Nothing Then f_ObjectVisibility_SketchDimensions(oBJVis, SketchDimensions)
            If Annotations3D IsNot Nothing Then f_ObjectVisibility_Annotations3D(oBJVis, Annotations3D)
            If WeldmentSymbols IsNot Nothing Then f_ObjectVisibility_WeldmentSymbols(oBJVis, WeldmentSymbols)
            If Welds IsNot Nothing Then f_ObjectVisibility_Welds(oBJVis, Welds)
            Return True
        Catch
            Err.Clear()
        End Try
        Return False
    End Function


#End Region
#End Region
End Class
