' Wraps Inventor API calls for design projects, dockable windows, progress bars, drawings and
' sheets, so that most failures come back as Nothing, an empty string, False or -1 instead of an
' exception. Several helpers take an optional project or sheet and fall back to the active one;
' the ByRef parameters send created or cleared objects back to the caller. Progress bar helpers
' pump UI events after each change so the bar repaints during long loops. A private cancel flag
' links the progress bar helpers: SetCancelClicked raises it and
' f_ProgressBar_CheckifCanelIsClicked reads it. The copy-paste sheet helper depends on a fixed
' order: activate the source, select, copy, activate the target, paste.
Imports SolnoFen.Shield
Imports Inventor

Partial Friend Class InventorHelpers

#Region "Project related Properties"
    ''' <summary>
    ''' oProject is ByRef, so a caller passing Nothing gets the active project back in its variable.
    ''' The templates path is only changed when f_Directory_exists accepts the new value; either way
    ''' the project's current path is returned.
    ''' </summary>
    Friend Function f_Project_TemplatesPath(Optional ByRef oProject As DesignProject = Nothing, Optional ByVal oNewTemplatesPath As String = Nothing) As String
        Try
            If oProject Is Nothing Then oProject = f_Active_Project()
            If oProject Is Nothing Then Return String.Empty

            If f_Directory_exists(oNewTemplatesPath) Then oProject.TemplatesPath = oNewTemplatesPath

            Return oProject.TemplatesPath
        Catch
        End Try

        Return String.Empty
    End Function

    Friend Function f_Active_Project_Name() As String
        Dim oProject As DesignProject = f_Active_Project()
        If oProject Is Nothing Then Return String.Empty
        Return oProject.Name
    End Function

    Friend Function f_Active_Project_WorkSpacePath() As String
        Dim oProject As DesignProject = f_Active_Project()
        If oProject Is Nothing Then Return String.Empty
        Return oProject.WorkspacePath
    End Function

    ''' <summary>
    ''' -1 is used both as the "do not change" default for oNewProjectType and as the return value
    ''' when no project is available or the call throws.
    ''' </summary>
    Friend Function f_Project_ProjectType(Optional ByVal oProject As DesignProject = Nothing, Optional oNewProjectType As Inventor.MultiUserModeEnum = -1) As MultiUserModeEnum
        Try
            If oProject Is Nothing Then oProject = f_Active_Project()
            If oProject Is Nothing Then Return CType(-1, MultiUserModeEnum)

            If oNewProjectType <> -1 Then oProject.ProjectType = oNewProjectType

            Return oProject.ProjectType

        Catch
        End Try

        Return CType(-1, MultiUserModeEnum)
    End Function


    ''' <summary>
    ''' Each library path is resolved against the project's workspace path, and paths that resolve
    ''' to empty are dropped. The result is Nothing when there is no project or an exception occurs,
    ''' but an empty list when the project simply has no usable library paths.
    ''' </summary>
    Friend Function f_Project_LibraryPaths(Optional ByVal oProject As DesignProject = Nothing) As List(Of String)
        Dim oTemp_Lib_Full_Path As String
        Try
            If oProject Is Nothing Then oProject = f_Active_Project()
            If oProject Is Nothing Then Return Nothing

            Dim oServerLibraryPaths As New List(Of String)
            For Each oLibPath_But_Relative As ProjectPath In oProject.LibraryPaths()
                oTemp_Lib_Full_Path = f_Path_GetAbsolutePath(oLibPath_But_Relative.Path, oProject.WorkspacePath)
                If f_String_IsNotEmptyAndNotNothing(oTemp_Lib_Full_Path) Then oServerLibraryPaths.Add(oTemp_Lib_Full_Path)
            Next

            Return oServerLibraryPaths
        Catch
        End Try

        Return Nothing

    End Function

    Friend Function f_Project_GetDrawingTemplateFile() As String
        Try
            ' Asks the FileManager for the drawing template that matches the default system of
            ' measure and drafting standard. The name is returned only if that file exists on
            ' disk.
            Dim oTSheetFormatFile As String = g_inventorApplication.FileManager.GetTemplateFile(DocumentTypeEnum.kDrawingDocumentObject, SystemOfMeasureEnum.kDefaultSystemOfMeasure, DraftingStandardEnum.kDefault_DraftingStandard)

            If f_File_exists(oTSheetFormatFile) Then Return oTSheetFormatFile
        Catch
        End Try

        Return String.Empty
    End Function

#End Region

#Region "DockableWindows (DoC)"
    Friend Function f_App_DockableWindows_GetDoCWin_Using_IName(ByVal oIName As String) As DockableWindow
        Dim oTUserInterfaceMgr As UserInterfaceManager = f_App_UserInterfaceManager()

        Try
            ' Item by internal name throws when no window has that name, and the Catch turns that
            ' into Nothing.
            Return oTUserInterfaceMgr.DockableWindows.Item(oIName)
        Catch
        End Try
        Return Nothing

    End Function
    ''' <summary>
    ''' Looks the window up by internal name first and creates it only when the lookup gives
    ''' Nothing. oCreated is only ever set to True; when the window already exists the caller's
    ''' variable keeps whatever value it had.
    ''' </summary>
    Friend Function f_App_DockableWindows_GetOrCreateDoCWin(ByVal oClientId As String, ByVal oIName As String, ByVal oTitle As String, Optional ByRef oCreated As Boolean = False) As DockableWindow
        Dim oTUserInterfaceMgr As UserInterfaceManager = f_App_UserInterfaceManager()

        Dim oResult As DockableWindow = f_App_DockableWindows_GetDoCWin_Using_IName(oIName)
        If oResult IsNot Nothing Then Return oResult

        oCreated = True
        Return f_App_DockableWindows_CreateDoCWin(oUserInterfaceMgr:=oTUserInterfaceMgr, oClientId:=oClientId, oIName:=oIName, oTitle:=oTitle)
    End Function
    Friend Function f_App_DockableWindows_CreateDoCWin(ByRef oUserInterfaceMgr As UserInterfaceManager, ByVal oClientId As String, ByVal oIName As String, ByVal oTitle As String) As DockableWindow
        Try
            Return oUserInterfaceMgr.DockableWindows.Add(oClientId, oIName, oTitle)
        Catch
        End Try
        Return Nothing
    End Function
    Friend Sub S_App_DockableWindows_DisabledDockingStates(ByRef oDockableWindow As DockableWindow, ByVal oDockingStateEnum As DockingStateEnum)
        Try
            oDockableWindow.DisabledDockingStates = oDockingStateEnum
        Catch
        End Try
    End Sub
    Friend Sub S_App_DockableWindows_Visibility(ByRef oDockableWindow As DockableWindow, ByVal oVisible As Boolean)
        Try
            ' Returns early when the window already has the requested visibility, so the property
            ' is only written on an actual change.
            If oDockableWindow.Visible = oVisible Then Exit Sub
            oDockableWindow.Visible = oVisible
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Reads the size into the ByRef arguments; if the read throws, they keep the values the caller
    ''' passed in.
    ''' </summary>
    Friend Sub S_App_DockableWindows_WidthAndHeight(ByRef oDockableWindow As DockableWindow, ByRef oWidth As Double, ByRef oHeight As Double)
        Try
            oWidth = oDockableWindow.Width
            oHeight = oDockableWindow.Height
        Catch
        End Try
    End Sub
#End Region


#Region "ProgressBar"
    Friend Function F_ProgressBar_UpdateProgress(ByRef oProgressBar As Inventor.ProgressBar) As Boolean
        Try
            oProgressBar.UpdateProgress()
            ' Pumping UI events lets the bar repaint while the calling loop keeps the UI thread
            ' busy.
            S_App_UserInterfaceManager_DoEvents()
            Return True
        Catch
        End Try

        Return False
    End Function
    Friend Function F_ProgressBar_Message(ByRef oProgressBar As Inventor.ProgressBar, Optional ByVal oMsg As String = "") As String

        Try
            ' An empty or Nothing message leaves the bar text unchanged, which makes the call a
            ' plain read of the current message.
            If f_String_IsNotEmptyAndNotNothing(oMsg) Then oProgressBar.Message = oMsg : S_App_UserInterfaceManager_DoEvents()
            Return oProgressBar.Message
        Catch
        End Try

        Return String.Empty
    End Function
    ''' <summary>
    ''' Builds the text with f_String_UpdateProgressMsg from the message, index, count and digit
    ''' arguments, sets it, then advances the bar. Events are pumped again at the end, even though
    ''' both helpers already pump them.
    ''' </summary>
    Friend Function F_ProgressBar_UpdateMsg(ByRef oProgressBar As Inventor.ProgressBar, Optional ByVal oTMsg As String = "", Optional ByVal oTi As Integer = 0, Optional ByVal oTCount As Integer = 0, Optional ByVal oTDigit As Integer = 0) As Boolean

        Try
            Dim oOutMsg As String = f_String_UpdateProgressMsg(oTMsg, oTi, oTCount, oTDigit)
            F_ProgressBar_Message(oProgressBar, oOutMsg)
            F_ProgressBar_UpdateProgress(oProgressBar)
            S_App_UserInterfaceManager_DoEvents()
            Return True
        Catch

        End Try
        Return False
    End Function
    ''' <summary>
    ''' Sets the flag that f_ProgressBar_CheckifCanelIsClicked reads.
    ''' </summary>
    Private Sub SetCancelClicked()
        _cancelRequested = True
    End Sub

    ''' <summary>
    ''' When no cancel is requested this returns False and leaves the bar alone. When a cancel is
    ''' requested and oTerminatePBar is True, it returns the result of closing the bar, which is
    ''' True on success and False if Close failed. With oTerminatePBar False it returns the flag,
    ''' which is True at that point.
    ''' </summary>
    Friend Function f_ProgressBar_CheckifCanelIsClicked(ByRef oProgressBar As Inventor.ProgressBar, Optional ByVal oTerminatePBar As Boolean = True) As Boolean
        Try
            If Not (_cancelRequested) Then Return False
            If oTerminatePBar Then Return F_ProgressBar_Close(oProgressBar)
        Catch

        End Try

        Return _cancelRequested
    End Function
    Friend Function F_ProgressBar_Close(ByRef oProgressBar As Inventor.ProgressBar) As Boolean
        Try
            oProgressBar.Close()
            ' Clears the caller's reference through ByRef, so the closed bar cannot be used again.
            ' This only happens after a successful Close.
            oProgressBar = Nothing
            S_App_UserInterfaceManager_DoEvents()
            Return True
        Catch
        End Try
        Return False
    End Function
#End Region

#Region "Drawing"
    Friend Sub S_Get_Drawing_Template(ByRef oTDrawDoc As DrawingDocument, ByVal oSpecific_file As String, ByVal oTVisible As Boolean)

        Dim oTDrawing_Template As String = oSpecific_file
        ' In VB a Nothing string also compares equal to String.Empty, so both fall back to the
        ' default template returned by F_FullFileName_of_Draw_Temp.
        If oTDrawing_Template = String.Empty Then oTDrawing_Template = F_FullFileName_of_Draw_Temp()
        Try

            ' The new document reaches the caller only through ByRef; if Add throws, oTDrawDoc
            ' keeps its previous value.
            oTDrawDoc = DirectCast(g_inventorApplication.Documents.Add(DocumentTypeEnum.kDrawingDocumentObject, oTDrawing_Template, oTVisible), DrawingDocument)

        Catch
        End Try
    End Sub

    Friend Function f_Drawing_FirstRefDocument(ByVal oTDrawDoc As DrawingDocument) As Document
        Try
            ' Inventor collections are 1-based, so this is the first reference. A drawing with no
            ' references throws and returns Nothing.
            Return oTDrawDoc.ReferencedDocuments.Item(1)
        Catch
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the first sheet format whose size matches. There is no Try, so an exception while
    ''' enumerating goes back to the caller.
    ''' </summary>
    Friend Function f_Drawing_Sheets_get_SheetFormat_from_SHSize(ByVal oTDrawDoc As DrawingDocument, ByVal oSize As DrawingSheetSizeEnum) As SheetFormat
        For Each oTSheetFormat As SheetFormat In oTDrawDoc.SheetFormats

            If oTSheetFormat.Size = oSize Then Return oTSheetFormat
        Next
        Return Nothing
    End Function
    Friend Function f_Drawing_Activate_Sheet(ByVal oTSheet As Sheet) As Boolean
        Try
            oTSheet.Activate()
            Return True
        Catch

        End Try
        Return False
    End Function


    ''' <summary>
    ''' oIndex is 1-based; an index out of range is caught and returns Nothing.
    ''' </summary>
    Friend Function f_Drawing_Sheets_GetSheetByIndex(ByVal oTDrawDoc As DrawingDocument, ByVal oIndex As Integer) As Sheet
        Try
            Return oTDrawDoc.Sheets.Item(oIndex)
        Catch
        End Try
        Return Nothing
    End Function
    Friend Function f_Drawing_Sheets(ByVal oTDrawDoc As DrawingDocument) As Sheets
        Try
            Return oTDrawDoc.Sheets
        Catch
        End Try
        Return Nothing
    End Function

    Friend Function f_Drawing_Sheets_Sheet_Delete(ByRef oTSheet As Sheet) As Boolean
        Try
            oTSheet.Delete(False)
            ' The caller's reference is set to Nothing only after Delete succeeds.
            oTSheet = Nothing : Return True
        Catch
        End Try
        Return False
    End Function

    ''' <summary>
    ''' The referenced documents are updated first, then every sheet, and only then the drawing
    ''' itself, so the drawing update sees current references. An exception at any step skips the
    ''' remaining steps and returns False.
    ''' </summary>
    Friend Function f_Drawing_UpdateAllDocs(ByRef oTDrawDoc As DrawingDocument, Optional ByVal oForceUpdate As Boolean = False, Optional ByVal oUseUpdate2 As Boolean = False) As Boolean
        Try
            f_Document_ReferencedDocuments_UpdateAll(oTDrawDoc, oForceUpdate, oUseUpdate2)
            S_Sheet_UpdateAllSheets(oTDrawDoc, Nothing)

            f_StatusBar(oTDrawDoc.DisplayName)

            Dim oNeedsUpdate As Boolean

            oNeedsUpdate = GuiFactory.f_Document_NeedsUpdate(oTDrawDoc)
            ' The drawing's own update runs when oForceUpdate is True or the drawing
            ' reports that it needs one.
            If (oForceUpdate) Or (oNeedsUpdate) Then

                If oUseUpdate2 Then
                    f_Document_Update2Document(oTDrawDoc, True)
                Else
                    f_Document_UpdateDocument(oTDrawDoc)
                End If
            End If
            Return True
        Catch
        End Try

        Return False

    End Function
#End Region

#Region "Sheet"
    Friend Function f_Sheet_GetActiveSheet(ByRef oTDrawDoc As DrawingDocument) As Sheet
        Try
            Return oTDrawDoc.ActiveSheet
        Catch
        End Try
        Return Nothing
    End Function

    Friend Function f_Sheet_CopyTo(ByVal oSourceSheet As Sheet, ByRef oTargetDrawDoc As DrawingDocument) As Sheet
        Try
            Return oSourceSheet.CopyTo(oTargetDrawDoc)
        Catch
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' When no collection is given, only the active sheet of the source is copied. As a side effect
    ''' this activates both documents and clears the source's current selection.
    ''' </summary>
    Friend Function f_Sheet_CopyTo_UsingCopyPaste(ByVal oSourceDrawDoc As DrawingDocument, ByRef oTargetDrawDoc As DrawingDocument, Optional ByVal oTSheetsToCopy As ObjectCollection = Nothing) As ObjectCollection
        Try
            If oTSheetsToCopy Is Nothing Then
                oTSheetsToCopy = f_OBJColl_Create_New_OBJColl()
                Dim oActiveSheet As Sheet = f_Sheet_GetActiveSheet(oSourceDrawDoc)
                If oActiveSheet Is Nothing Then Return Nothing
                S_OBJColl_add_OBJ(oTSheetsToCopy, oActiveSheet)
            End If

            ' The count is taken before pasting so the new sheets can be found afterwards, on the
            ' assumption that they are added at the end.
            Dim oSheetCountBefore As Integer = oTargetDrawDoc.Sheets.Count
            If oTSheetsToCopy.Count < 1 Then Return Nothing

            f_Activate_Doc(oSourceDrawDoc, True)
            Dim oSelectSet As SelectSet = f_Document_SelectSet(oSourceDrawDoc)
            f_Document_SelectSet_ClearSelection(oSelectSet)
            f_Document_SelectSet_SelectMultiple(oSelectSet, oTSheetsToCopy)
            ' Copy and paste run as application commands on the active document, which is why each
            ' document is activated just before its command.
            S_App_CommandManager_AppCopyCmd()

            f_Activate_Doc(oTargetDrawDoc, True)
            S_App_CommandManager_AppPasteCmd()

            ' An unchanged sheet count means nothing was pasted, and the result is Nothing.
            If oTargetDrawDoc.Sheets.Count = oSheetCountBefore Then Return Nothing

            Dim oCopiedSheets As ObjectCollection = f_OBJColl_Create_New_OBJColl()
            ' Example: a target with 3 sheets before the paste and 5 after yields sheets 4 and 5.
            For oIndex As Integer = oSheetCountBefore + 1 To oTargetDrawDoc.Sheets.Count
                Dim oNewSheet As Sheet = oTargetDrawDoc.Sheets.Item(oIndex)
                S_OBJColl_add_OBJ(oCopiedSheets, oNewSheet)
            Next

            S_OBJColl_UpdateIfEmpty(oCopiedSheets)
            Return oCopiedSheets
        Catch
        End Try

        Return Nothing
    End Function

    Friend Function f_Drawing_Sheets_AddUsingSheetFormat(ByRef oTDrawDoc As DrawingDocument, ByVal oSHFormat As SheetFormat, Optional ByVal oModel As Object = Nothing, Optional ByVal oSHName As String = "", Optional ByVal oAddOptions As Object = Nothing, Optional ByVal oTBPromptSett As Object = Nothing, Optional ByVal oBorderPromptSett As Object = Nothing) As Sheet
        Try
            ' Passes the optional Object arguments straight to AddUsingSheetFormat, so Nothing
            ' values reach Inventor as given.
            Return oTDrawDoc.Sheets.AddUsingSheetFormat(oSHFormat, oModel, oSHName, oAddOptions, oTBPromptSett, oBorderPromptSett)
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Copies one sheet from a template drawing into oTDrawDoc, using the default template when
    ''' oTemplateFile is empty. f_get_Document reports whether the template was already open, and
    ''' only a template this call opened is closed afterwards, unless oKeepTempOpend is True.
    ''' </summary>
    Friend Function f_Drawing_Sheets_CopyDefaultSheetToDraw(ByRef oTDrawDoc As DrawingDocument, Optional ByVal oTemplateFile As String = "", Optional ByVal oTVisible As Boolean = False, Optional ByVal oKeepTempOpend As Boolean = False) As Sheet
        Dim oTDocWasOpen As Boolean
        Dim oTDefaultFlag As Boolean
        Try
            If Not f_String_IsNotEmptyAndNotNothing(oTemplateFile) Then oTemplateFile = F_FullFileName_of_Draw_Temp()
            If Not f_File_exists(oTemplateFile) Then Return Nothing

            Dim oTemplateDrawDoc As DrawingDocument = CType(f_get_Document(oTemplateFile, oTVisible, oTDocWasOpen, oTDefaultFlag), DrawingDocument)
            If oTemplateDrawDoc Is Nothing Then Return Nothing
            If oTemplateDrawDoc.Sheets.Count < 1 Then Return Nothing

            Dim oSourceSheet As Sheet = f_Sheet_GetActiveSheet(oTemplateDrawDoc)
            ' The template's active sheet is preferred; sheet 1 is used if that cannot be read.
            If oSourceSheet Is Nothing Then oSourceSheet = oTemplateDrawDoc.Sheets.Item(1)

            Dim oNewSheet As Sheet = f_Sheet_CopyTo(oSourceSheet, oTDrawDoc)
            ' A failed copy from a template that was already open returns at once. A failed copy
            ' from a template this call opened goes on to the close step and then returns Nothing.
            If oNewSheet Is Nothing And oTDocWasOpen Then Return Nothing

            If Not oKeepTempOpend AndAlso Not oTDocWasOpen Then f_close_Doc(oTemplateDrawDoc, True)

            Return oNewSheet
        Catch
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Grows the array by one slot for each named view, so views "A", "" and "B" give {"A","B"}.
    ''' When no view has a name the result is Nothing, not an empty array. A view whose name cannot
    ''' be read is skipped by its own Try.
    ''' </summary>
    Friend Function f_Sheet_Get_all_ViewNames_in_Array(ByVal oTsheet As Sheet) As String()
        Dim oCount As Integer
        Dim oViewNames() As String = Nothing
        oCount = 0

        For Each oTView As DrawingView In oTsheet.DrawingViews
            Dim oViewName As String
            Try
                oViewName = oTView.Name
                If oViewName = String.Empty Then Continue For

                oCount += 1
                ReDim Preserve oViewNames(oCount - 1)
                oViewNames(oCount - 1) = oViewName
            Catch
            End Try
        Next

        Return oViewNames
    End Function

    Friend Function f_Sheet_Size_GetOrSet(ByRef oTSheet As Sheet, Optional ByVal oShSize As DrawingSheetSizeEnum = Nothing, Optional ByRef oSH_Height As Double = Nothing, Optional ByRef oSH_Width As Double = Nothing) As DrawingSheetSizeEnum
        Try
            ' Nothing for an enum parameter is its zero value, so a zero oShSize means get only.
            ' Height and width are written only when the sheet ends up with the custom size.
            If oShSize <> Nothing Then
                oTSheet.Size = oShSize

                If oTSheet.Size = DrawingSheetSizeEnum.kCustomDrawingSheetSize Then
                    oTSheet.Height = oSH_Height
                    oTSheet.Width = oSH_Width
                End If

            End If

            ' The ByRef height and width always receive the sheet's current dimensions, including
            ' after a set.
            oSH_Height = oTSheet.Height
            oSH_Width = oTSheet.Width
            Return oTSheet.Size

        Catch
        End Try

        Return Nothing

    End Function
    Friend Function f_Sheet_Orientation_GetOrSet(ByRef oTSheet As Sheet, Optional ByVal oSHOrientation As PageOrientationTypeEnum = Nothing) As PageOrientationTypeEnum

        Try
            ' Writes only when a non-zero orientation is given and it differs from the current
            ' one.
            If oSHOrientation <> Nothing AndAlso oTSheet.Orientation <> oSHOrientation Then oTSheet.Orientation = oSHOrientation
            Return oTSheet.Orientation
        Catch
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' The Object parameter lets Nothing mean read only; any other value is assigned to
    ''' ExcludeFromCount. A failure returns False, which looks the same as a real False.
    ''' </summary>
    Friend Function f_Sheet_ExFromCount(ByRef oTSheet As Sheet, Optional ByVal oExFromCount As Object = Nothing) As Boolean
        Try
            If oExFromCount IsNot Nothing Then oTSheet.ExcludeFromCount = oExFromCount
            Return oTSheet.ExcludeFromCount
        Catch
        End Try
        Return False
    End Function
    Friend Function f_Sheet_ExFromPrint(ByRef oTSheet As Sheet, Optional ByVal oExFromPrint As Object = Nothing) As Boolean
        Try
            If oExFromPrint IsNot Nothing Then oTSheet.ExcludeFromPrinting = oExFromPrint
            Return oTSheet.ExcludeFromPrinting
        Catch
        End Try
        Return False
    End Function


    ''' <summary>
    ''' The optional tolerance goes to FindUsingPoint unchanged, and the hits are copied into a new
    ''' ObjectCollection. Nothing is returned on failure.
    ''' </summary>
    Friend Function f_Sheet_FindUsingPoint(ByRef oTSheet As Sheet, ByVal oPoint2D As Point2d, Optional ByVal oProximityTolerance_Double As Object = Nothing) As ObjectCollection
        Dim oTObjectsEnumerator As ObjectsEnumerator

        Try

            oTObjectsEnumerator = oTSheet.FindUsingPoint(oPoint2D, oProximityTolerance_Double)
            Return f_OBJColl_CopyValuesFromOBJEnumsToObJColl(oTObjectsEnumerator)
        Catch
        End Try

        Return Nothing
    End Function
    ''' <summary>
    ''' Same get-or-set pattern as the exclude flags: Nothing reads, anything else is assigned.
    ''' String.Empty is returned on failure.
    ''' </summary>
    Friend Function f_Sheet_Revision(ByRef oTSheet As Sheet, Optional ByVal oRev As Object = Nothing) As String
        Try
            If oRev IsNot Nothing Then oTSheet.Revision = oRev
            Return oTSheet.Revision
        Catch
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Clears the sheet in this order: drawing views, parts lists, symbol definitions, revision
    ''' tables, then drawing notes. There is no Try here, so each helper decides for itself how its
    ''' failures are handled.
    ''' </summary>
    Friend Sub S_Sheet_Remove_Sheet_Entities(ByRef oTSheet As Sheet)
        S_Sheet_Remove_DrawingViews(oTSheet)
        S_Sheet_PL_Remove_Partslists(oTSheet)
        S_Sheet_Remove_Symbol_Defs(oTSheet)
        S_Sheet_Remove_Revisiontables(oTSheet)
        S_Sheet_Remove_DrawingNotes(oTSheet, False)
    End Sub
#End Region

End Class
