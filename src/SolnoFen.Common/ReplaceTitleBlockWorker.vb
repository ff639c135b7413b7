' Copies chosen title block and border definitions from one source drawing into other drawings,
' either replacing definitions of the same name or adding them as new ones. The constructor reads
' every setting and shared list from a rules dictionary. Run hands control to UpdateDrawings,
' which first picks the source definitions named in the update log. It then walks either the list
' of sketched drawing documents or the list of project file paths, preparing each target, copying
' definitions into it, and saving or closing it. Failures go into the shared error log as (path,
' message) pairs. Silent mode is switched on at the start of a run and off again at the end, and
' the progress bar is closed at the end.
Imports Inventor

Friend Class ReplaceTitleBlockWorker
    ''' <summary>
    ''' Source drawing whose definitions are copied out; when it is Nothing, UpdateDrawings does
    ''' nothing at all.
    ''' </summary>
    Private bm_oDrawing As DrawingDocument
    ''' <summary>
    ''' Chooses the target set: True walks bm_oProjects by path, False walks bm_oSketchedDoc.
    ''' </summary>
    Private bm_UpdateAllActiveProject As Boolean
    ''' <summary>
    ''' File paths of target documents; empty strings in it are skipped.
    ''' </summary>
    Private bm_oProjects As List(Of String)
    ''' <summary>
    ''' Target drawings for the False branch; the source drawing and any non-drawings are removed
    ''' from this list before the loop runs.
    ''' </summary>
    Private bm_oSketchedDoc As List(Of DrawingDocument)
    ''' <summary>
    ''' Each entry is matched on Item1 (definition name) and Item2 (a suffix entry);
    ''' IsReplaceAllowed also checks Item3 against the first title tag.
    ''' </summary>
    Private bm_Titleblock_Border_To_Update_Log As List(Of Tuple(Of String, String, String, String))
    ''' <summary>
    ''' Shared error log of (path or display name, message) pairs; LogError never adds the same pair
    ''' twice.
    ''' </summary>
    Private bm_Error_Log As List(Of Tuple(Of String, String))

    Private bm_UpdateTitleBlockFragment As Boolean
    Private bm_CopyTitleBlockFragment As Boolean

    ''' <summary>
    ''' Passed as bOpen to SaveAndCloseDrawing after a target is processed; when False, targets are
    ''' neither saved nor closed by this class.
    ''' </summary>
    Private bm_Derived_Doc_Update_LogOpen As Boolean

    ''' <summary>
    ''' Passed through to the attribute helper in HasFragmentAttribute; it stays Nothing when the
    ''' rules do not supply it.
    ''' </summary>
    Private bm_FileName_Prefix As String
    Private bm_ProgressBar As Inventor.ProgressBar
    ''' <summary>
    ''' Messages used by index: 0 when a target is Nothing, 1 for a non-drawing, 2 and 3 as prefixes
    ''' with the definition name appended, 5 for read-only files.
    ''' </summary>
    Private ReadOnly Name As String()
    ''' <summary>
    ''' Index 1 is compared for title blocks and index 0 for borders; both entries hold the same
    ''' value as written, so a log entry's Item2 matches either kind.
    ''' </summary>
    Private ReadOnly bm_TitleBlock_Suffix As String()
    Private ReadOnly bm_Ingineering_X_Title_Tag As String()

    ''' <summary>
    ''' Missing keys give Nothing, so Boolean settings become False and the three lists are replaced
    ''' with new empty ones; lists that are supplied are the caller's own objects, so removals and
    ''' logged errors show up on the caller's side.
    ''' </summary>
    Friend Sub New(ByVal oRules As Dictionary(Of String, Object))

        Name = {"1-Drawing is Read Only.",
        "2-Probabli the Corresponding Drawing no longer was an Drawing .",
        "Create the Title Block Style   ",
        "Create the Border Style",
        "Update Title Block Style",
        "6-Drawing is Read Only."}
        bm_TitleBlock_Suffix = {"x", "x"}
        bm_Ingineering_X_Title_Tag = {"-x", "-x"}

        bm_oDrawing = GetRuleValue(oRules, "bm_oDrawing")
        bm_UpdateAllActiveProject = GetRuleValue(oRules, "bm_UpdateAllActiveProject")
        bm_oProjects = GetRuleValue(oRules, "bm_oProjects")
        If bm_oProjects Is Nothing Then
            bm_oProjects = New List(Of String)
        End If

        bm_oSketchedDoc = GetRuleValue(oRules, "bm_oSketchedDoc")
        If bm_oSketchedDoc Is Nothing Then
            bm_oSketchedDoc = New List(Of DrawingDocument)
        End If
        bm_Titleblock_Border_To_Update_Log = GetRuleValue(oRules, "bm_Titleblock_Border_To_Update_Log")
        If bm_Titleblock_Border_To_Update_Log Is Nothing Then
            bm_Titleblock_Border_To_Update_Log = New List(Of Tuple(Of String, String, String, String))
        End If

        ' The error log is read under its own key, not under the field's name like the other
        ' settings.
        bm_Error_Log = GetRuleValue(oRules, "aoZ")
        If bm_Error_Log Is Nothing Then
            bm_Error_Log = New List(Of Tuple(Of String, String))
        End If

        bm_Derived_Doc_Update_LogOpen = GetRuleValue(oRules, "bm_Derived_Doc_Update_LogOpen")
        bm_FileName_Prefix = GetRuleValue(oRules, "bm_FileName_Prefix")
        bm_UpdateTitleBlockFragment = GetRuleValue(oRules, "bm_UpdateTitleBlockFragment")
        bm_CopyTitleBlockFragment = GetRuleValue(oRules, "bm_CopyTitleBlockFragment")

    End Sub
    ''' <summary>
    ''' Returns Nothing when the dictionary is Nothing, when the key is missing, or when the lookup
    ''' throws, so callers only need to test for Nothing.
    ''' </summary>
    Private Function GetRuleValue(ByVal oRules As Dictionary(Of String, Object), ByVal myKey As String) As Object

        Try
            Dim oVal As Object = Nothing
            If oRules IsNot Nothing Then
                If oRules.TryGetValue(myKey, oVal) Then
                    Return oVal
                End If
            End If
        Catch

            Err.Clear()
        End Try
        Return Nothing

    End Function

    Friend Sub Run()

        'copy update fragment
        UpdateDrawings(bm_UpdateAllActiveProject, bm_oProjects)

    End Sub

#Region "Real Sub"
    ''' <summary>
    ''' Both parameters come from fields; the source drawing's definitions are collected once and
    ''' then applied to every target in turn.
    ''' </summary>
    Private Sub UpdateDrawings(ByVal UpdateAllActiveProject1 As Boolean, ByVal oProjects1 As List(Of String))
        ' Lets the Select Case below use a Case label equal to True for the project-path branch.
        Dim True1 As Boolean = True
        Dim DrawingDocx As Inventor.DrawingDocument
        If bm_oDrawing IsNot Nothing Then

            'leave all silent
            QuaneRia.GuiFactory.Active_Silent_IV(True)

            ' Records whether the source was already open, so it is closed at the end only if this
            ' run opened it.
            Dim bDocOpen As Boolean = QuaneRia.GuiFactory.f_Is_Document_Opened(bm_oDrawing, String.Empty)
            ' Takes the source out of the target list so its own definitions are not copied back
            ' into it.
            RemoveFromSketchedDocs(bm_oDrawing)

            'collect all title block and border
            Dim oTitleBlockDefs As List(Of Inventor.TitleBlockDefinition) = New List(Of Inventor.TitleBlockDefinition)
            ' The new list made on the line above is replaced by the filtered result.
            oTitleBlockDefs = GetTitleBlockDefsToUpdate(bm_oDrawing)

            Dim oBorderDefs As List(Of Inventor.BorderDefinition) = New List(Of Inventor.BorderDefinition)
            oBorderDefs = GetBorderDefsToUpdate(bm_oDrawing)

            'close the procedure in case no title block and no border block
            If oBorderDefs.Count < 1 And oTitleBlockDefs.Count < 1 Then
                If bDocOpen = False Then
                    QuaneRia.GuiFactory.f_close_Doc(bm_oDrawing, True)
                End If
                QuaneRia.GuiFactory.Deactive_Silent_IV(True)
                Exit Sub
            End If

            Dim oDoc As Inventor.Document
            Dim i As Integer = 0

            'Unload progress bar
            bm_ProgressBar = Nothing

            'Start update replace all doc drawing
            Select Case UpdateAllActiveProject1
                Case False
                    ' Non-drawings are pruned before counting, so iCountReferencedDocs matches the
                    ' number of items the loop visits.
                    RemoveNonDrawings()
                    Dim iCountReferencedDocs As Integer = bm_oSketchedDoc.Count
                    For Each DrawingDocx In bm_oSketchedDoc
                        ' i is 1-based and goes up for every item, including read-only ones; it
                        ' drives the progress message and the show-once test.
                        i = i + 1

                        'check if the drawing is read only
                        If QuaneRia.GuiFactory.f_Is_File_read_only(QuaneRia.GuiFactory.f_Document_FullFileName(DrawingDocx)) Then
                            LogError(DrawingDocx, QuaneRia.GuiFactory.f_Document_FullFileName(DrawingDocx), Name(5))

                        Else
                            'Progress bar regression
                            If bm_ProgressBar IsNot Nothing Then
                                ' Checked before each item after the first; leaving the loop still
                                ' falls through to the cleanup after End Select.
                                If QuaneRia.GuiFactory.f_ProgressBar_CheckifCanelIsClicked(bm_ProgressBar, True) Then

                                    'cancel is clicked, exit
                                    Exit For
                                End If
                            End If
                            ' The bar appears only on item 1 and only when there is more than one
                            ' target; with one target, or with a read-only first item, no bar is
                            ' shown and PrepareDrawing skips its progress update.
                            If bm_ProgressBar Is Nothing And i < 2 And iCountReferencedDocs > 1 Then
                                ShowProgressBar(iCountReferencedDocs, String.Empty, True)

                            End If
                            'load doc derived doc title fragments
                            DrawingDocx = QuaneRia.GuiFactory.f_Get_Doc_also_if_not_saved(DrawingDocx, QuaneRia.GuiFactory.f_Document_FullFileName(DrawingDocx), False)

                            ' An exception in one drawing is shown on the status bar and logged,
                            ' and the drawing is not saved; one loaded in the background is closed.
                            Try
                                'Copy title block fragment in remained doc
                                If PrepareDrawing(DrawingDocx, QuaneRia.GuiFactory.f_Document_FullFileName(DrawingDocx), i, iCountReferencedDocs, oTitleBlockDefs, oBorderDefs) = False Then
                                    ' With False, SaveAndCloseDrawing neither saves nor closes, so
                                    ' the drawing is left as PrepareDrawing left it.
                                    SaveAndCloseDrawing(DrawingDocx, False)
                                    Continue For
                                End If
                                'copy all other title block fragment in other aso_docs
                                CopyDefinitions(DrawingDocx, oTitleBlockDefs, oBorderDefs)
                            Catch ex As Exception
                                QuaneRia.GuiFactory.f_StatusBar(ex.Message)
                                LogError(DrawingDocx, QuaneRia.GuiFactory.f_Document_FullFileName(DrawingDocx), ex.Message)
                                Err.Clear()
                                ' On an exception the drawing is not saved; the helper is called
                                ' with the drawing before moving on to the next one.
                                QuaneRia.GuiFactory.S_Temp_File_Check_to_close_if_loaded_in_BG(DrawingDocx, True)
                                Continue For
                            End Try
                            'save if was open, close if was closed
                            SaveAndCloseDrawing(DrawingDocx, bm_Derived_Doc_Update_LogOpen)
                        End If
                    Next

                Case True1
                    ' The count includes empty path strings, which are skipped without increasing
                    ' i; for example, 3 paths with one empty string process 2 items but report
                    ' progress out of 3.
                    Dim iCountReferencedFiles As Integer = oProjects1.Count
                    For Each rProjecName As String In oProjects1
                        If rProjecName <> String.Empty Then
                            i = i + 1
                            'Progress bar regression
                            If bm_ProgressBar IsNot Nothing Then
                                If QuaneRia.GuiFactory.f_ProgressBar_CheckifCanelIsClicked(bm_ProgressBar, True) Then

                                    'cancel is clicked, exit
                                    Exit For
                                End If
                            End If

                            If bm_ProgressBar Is Nothing And i < 2 And iCountReferencedFiles > 1 Then
                                ShowProgressBar(iCountReferencedFiles, String.Empty, True)

                            End If
                            ' The read-only test works on the path, and the error is logged with
                            ' Nothing so that LogError records the path itself.
                            If QuaneRia.GuiFactory.f_Is_File_read_only(rProjecName) Then
                                LogError(Nothing, rProjecName, Name(5))

                            Else
                                oDoc = QuaneRia.GuiFactory.f_get_Document(rProjecName, False, False, False)

                                'check if the Doc is valid AND DrawingDocument AND not the main drawing
                                If oDoc IsNot Nothing AndAlso QuaneRia.GuiFactory.f_Is_Doc_a_Drawing(oDoc) = True AndAlso Not IsMainDrawing(oDoc) Then
                                    Try
                                        'Copy title block fragment in remained doc
                                        If PrepareDrawing(oDoc, rProjecName, i, iCountReferencedFiles, oTitleBlockDefs, oBorderDefs) = False Then
                                            SaveAndCloseDrawing(oDoc, False)
                                            Continue For
                                        End If
                                        'copy all other title block fragment in other aso_docs
                                        CopyDefinitions(oDoc, oTitleBlockDefs, oBorderDefs)
                                    Catch ex As Exception
                                        QuaneRia.GuiFactory.f_StatusBar(ex.Message)
                                        LogError(oDoc, rProjecName, ex.Message)
                                        Err.Clear()
                                        QuaneRia.GuiFactory.S_Temp_File_Check_to_close_if_loaded_in_BG(oDoc, True)
                                        Continue For
                                    End Try
                                    'save if was open, close if was closed
                                    SaveAndCloseDrawing(oDoc, bm_Derived_Doc_Update_LogOpen)

                                ElseIf oDoc IsNot Nothing AndAlso QuaneRia.GuiFactory.f_Is_Doc_a_Drawing(oDoc) = False Then
                                    LogError(oDoc, rProjecName, Name(1))
                                    If QuaneRia.GuiFactory.f_Is_Document_Opened(oDoc, String.Empty) = False Then
                                        QuaneRia.GuiFactory.f_close_Doc(oDoc, True)
                                    End If
                                End If
                            End If
                        End If
                    Next
            End Select

            'Restore Doc not Visible
            If bDocOpen = False Then
                ' Cleanup runs after a normal finish and after a cancel: close the source if this
                ' run opened it, leave silent mode, then close the progress bar.
                QuaneRia.GuiFactory.f_close_Doc(bm_oDrawing, True)
            End If
            'unload silent mode
            QuaneRia.GuiFactory.Deactive_Silent_IV(True)

            'unload progress bar
            QuaneRia.GuiFactory.F_ProgressBar_Close(bm_ProgressBar)
        End If

    End Sub

    ''' <summary>
    ''' Compares the given document with bm_oDrawing through the shared helper, so the project
    ''' branch can skip the source drawing.
    ''' </summary>
    Private Function IsMainDrawing(ByVal oDoc As Inventor.Document) As Boolean

        'True  if is the Main drawing doc is With the oBjeect

        'False if is NOT the main drawing doc is With the oBjeect
        IsMainDrawing = QuaneRia.GuiFactory.f_is_the_Same_Doc(bm_oDrawing, oDoc)

    End Function


    ''' <summary>
    ''' With bOpen False nothing happens. Otherwise the open state is read before saving, and the
    ''' document is closed only when the save reports success and it was not open beforehand.
    ''' </summary>
    Private Sub SaveAndCloseDrawing(ByVal oDrawing As Inventor.DrawingDocument, ByVal bOpen As Boolean)
        If bOpen Then
            Dim iIs_Open As Boolean = QuaneRia.GuiFactory.f_Is_Document_Opened(oDrawing, String.Empty)
            If QuaneRia.GuiFactory.f_Save_locally_saved_Document(oDrawing, False) Then
                If iIs_Open = False Then
                    QuaneRia.GuiFactory.f_close_Doc(oDrawing, True)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns False only when oDoc is Nothing or when CheckInventorDrawing rejects it; both cases
    ''' are logged. RefCountIx and RefCountIy are only used for the progress message.
    ''' </summary>
    Private Function PrepareDrawing(ByVal oDoc As Inventor.DrawingDocument,
                                   ByVal oFullPathEs As String,
                                   ByVal RefCountIx As Integer,
                                   ByVal RefCountIy As Integer,
                                   ByVal oTitleBlockDefs As List(Of Inventor.TitleBlockDefinition),
                                   ByVal oBorderDefs As List(Of Inventor.BorderDefinition)) As Boolean

        If oDoc Is Nothing Then
            LogError(oDoc, oFullPathEs, Name(0))
            Return False

        Else

            Dim bDocOpen As Boolean = QuaneRia.GuiFactory.f_Is_Document_Opened(oDoc, String.Empty)
            'progress bar regression
            If bm_ProgressBar IsNot Nothing Then
                ' Progress shows the document's display name as item RefCountIx of RefCountIy.
                QuaneRia.GuiFactory.F_ProgressBar_UpdateMsg(bm_ProgressBar, QuaneRia.GuiFactory.f_AI_Doc_GetDisplayName(oDoc), RefCountIx, RefCountIy, 0)
            End If
            ' A file whose lower-cased extension equals this literal is accepted without the
            ' drawing-format check.
            If QuaneRia.GuiFactory.f_File_extension(QuaneRia.GuiFactory.f_Document_FullFileName(oDoc)).ToLower = "-x" Then
                Return True
            End If
            If CheckInventorDrawing(oDoc, bDocOpen) = False Then
                LogError(oDoc, oFullPathEs, Name(1))
                Return False
            End If
        End If
        Return True

    End Function

    ''' <summary>
    ''' Only called on the first item; the cancel checks and progress updates run only when
    ''' bm_ProgressBar is non-Nothing after this call.
    ''' </summary>
    Private Sub ShowProgressBar(ByVal iCount As Integer, ByVal sMessage As String, ByVal bShow As Boolean)

        QuaneRia.GuiFactory.S_Progress_Bar(bm_ProgressBar, False, iCount, sMessage, bShow)
    End Sub

    ''' <summary>
    ''' Uses the given path when oDoc is Nothing; otherwise it uses the document's full file name,
    ''' or its display name when the file name is empty. If that lookup throws, the entry is logged
    ''' with an empty path.
    ''' </summary>
    Private Function LogError(ByVal oDoc As Inventor.Document, ByVal oFullPathEs As String, ByVal oMessages As String) As Boolean
        Dim myFullPathName As String = String.Empty
        If oDoc Is Nothing Then
            myFullPathName = oFullPathEs
        Else
            Try
                If QuaneRia.GuiFactory.f_Document_FullFileName(oDoc) = String.Empty Then
                    myFullPathName = QuaneRia.GuiFactory.f_AI_Doc_GetDisplayName(oDoc)

                Else
                    myFullPathName = QuaneRia.GuiFactory.f_Document_FullFileName(oDoc)

                End If

            Catch
                Err.Clear()

            End Try
        End If

        Dim A1 As Tuple(Of String, String) = Tuple.Create(myFullPathName, oMessages)
        ' Tuple equality compares the items, so the same path and message are recorded only once
        ' however often they fail.
        If Not bm_Error_Log.Contains(A1) Then
            bm_Error_Log.Add(A1)
        End If

    End Function

    ''' <summary>
    ''' Nothing is ignored; otherwise the first matching entry is removed from the shared target
    ''' list.
    ''' </summary>
    Private Function RemoveFromSketchedDocs(ByVal oDoc As Inventor.DrawingDocument) As Boolean
        If oDoc Is Nothing Then
            Return False
        End If
        If bm_oSketchedDoc.Contains(oDoc) Then
            bm_oSketchedDoc.Remove(oDoc)
        End If

    End Function

    ''' <summary>
    ''' Keeps each title block definition of the source whose name appears in the update log with
    ''' title block suffix entry 1.
    ''' </summary>
    Private Function GetTitleBlockDefsToUpdate(ByVal oDoc As Inventor.DrawingDocument) As List(Of Inventor.TitleBlockDefinition)

        Dim oTitleBlockDefn As List(Of Inventor.TitleBlockDefinition) = New List(Of Inventor.TitleBlockDefinition)
        For Each oTitleBlockDef As Inventor.TitleBlockDefinition In QuaneRia.GuiFactory.f_AI_Dwg_GetTitleBlockDefinitions(oDoc)
            If IsTitleBlockDefToUpdate(oTitleBlockDef) Then
                oTitleBlockDefn.Add(oTitleBlockDef)
            End If
        Next
        Return oTitleBlockDefn
    End Function

    ''' <summary>
    ''' Default borders are never selected; the rest are kept when their name is in the update log
    ''' with suffix entry 0.
    ''' </summary>
    Private Function GetBorderDefsToUpdate(ByVal oDoc As Inventor.DrawingDocument) As List(Of Inventor.BorderDefinition)

        Dim oBorderDefn As List(Of Inventor.BorderDefinition) = New List(Of Inventor.BorderDefinition)
        For Each oBorderDef As Inventor.BorderDefinition In QuaneRia.GuiFactory.f_AI_Dwg_GetBorderDefinitions(oDoc)
            If Not QuaneRia.GuiFactory.f_AI_Dwg_BorderDef_IsDefault(oBorderDef) Then
                If IsBorderDefToUpdate(oBorderDef) Then
                    oBorderDefn.Add(oBorderDef)

                End If

            End If
        Next
        Return oBorderDefn

    End Function

    ''' <summary>
    ''' Returns False only for a document that fails the format check and was not open, and that
    ''' document is closed first; an open document that fails the check still returns True.
    ''' </summary>
    Private Function CheckInventorDrawing(ByRef oDoc As Inventor.DrawingDocument, ByVal bIsOpen As Boolean) As Boolean
        If QuaneRia.GuiFactory.f_Drawing_is_an_Inventor_DWG(oDoc) = False Then
            If bIsOpen = False Then
                QuaneRia.GuiFactory.f_close_Doc(oDoc, True)
                Return False
            End If
        End If
        Return True

    End Function
    ''' <summary>
    ''' Indexes are collected first and removed afterwards, because removing from a List while For
    ''' Each walks it throws InvalidOperationException.
    ''' </summary>
    Private Function RemoveNonDrawings() As Boolean
        Dim Idex As Integer()
        ' Assigning Nothing to an Integer gives 0, so both counters start at zero.
        Dim oIx As Integer = Nothing
        Dim i As Integer = Nothing
        Dim oDoc As Inventor.Document
        For Each oDoc In bm_oSketchedDoc
            If QuaneRia.GuiFactory.f_Is_Doc_a_Drawing(oDoc) = False Then
                ' The array grows by one for each hit; ReDim to upper bound oIx gives length oIx +
                ' 1, and Preserve keeps the earlier indexes.
                ReDim Preserve Idex(oIx)
                Idex(oIx) = i
                oIx = oIx + 1

            End If
            i = i + 1

        Next

        ' Idex stays Nothing when every entry is a drawing.
        If Idex Is Nothing Then
            Return True

        Else
            ' Removing from the highest index down keeps lower indexes valid; with non-drawings at
            ' positions 1 and 3, position 3 is removed first, then position 1.
            For k As Integer = Idex.Length - 1 To 0 Step -1
                Dim iRemove As Integer = Idex(k)

                LogError(bm_oSketchedDoc(iRemove), QuaneRia.GuiFactory.f_Document_FullFileName(bm_oSketchedDoc(iRemove)), Name(1))
                bm_oSketchedDoc.RemoveAt(iRemove)

            Next
        End If

    End Function


    ''' <summary>
    ''' Title blocks are processed before borders; an empty list skips its step entirely.
    ''' </summary>
    Private Sub CopyDefinitions(ByVal oDoc As Inventor.DrawingDocument,
                                ByVal oTitleBlockDefs As List(Of Inventor.TitleBlockDefinition),
                                ByVal oBorderDefs As List(Of Inventor.BorderDefinition))

        If oTitleBlockDefs.Count > 0 Then
            CopyTitleBlockDefs(oDoc, oTitleBlockDefs)
        End If

        If oBorderDefs.Count > 0 Then
            CopyBorderDefs(oDoc, oBorderDefs)
        End If

    End Sub

#Region "LOW Level Sub"
    ''' <summary>
    ''' A definition is processed when copying is forced or the target has no fragment attribute for
    ''' that name. If no definition of that name exists, it is copied only when
    ''' bm_UpdateTitleBlockFragment is set; otherwise the existing one is replaced.
    ''' </summary>
    Private Function CopyTitleBlockDefs(ByRef oDoc As Inventor.DrawingDocument, ByVal oTitleBlockDefs As List(Of Inventor.TitleBlockDefinition)) As Boolean
        For Each oTitleBlockDef As Inventor.TitleBlockDefinition In oTitleBlockDefs
            If bm_CopyTitleBlockFragment OrElse Not HasFragmentAttribute(oDoc, QuaneRia.GuiFactory.f_AI_Dwg_TitleBlockDef_GetName(oTitleBlockDef), False, False) Then
                If Not TitleBlockDefExists(oDoc, QuaneRia.GuiFactory.f_AI_Dwg_TitleBlockDef_GetName(oTitleBlockDef)) Then
                    If bm_UpdateTitleBlockFragment Then
                        CopyNewTitleBlockDef(oDoc, oTitleBlockDef)
                    End If
                Else
                    ReplaceTitleBlockDef(oTitleBlockDef, oDoc)
                End If
            End If
        Next

    End Function

    ''' <summary>
    ''' Looks up an attribute named after the definition, with bm_FileName_Prefix and the two flags
    ''' passed through; the check paths pass False, False and use the result, while the copy paths
    ''' pass True, True and ignore it.
    ''' </summary>
    Private Function HasFragmentAttribute(ByRef oDrawing As Inventor.DrawingDocument, ByVal oTitleBlockDef As String, ByVal Brake2 As Boolean, ByVal Brake1 As Boolean) As Boolean

        Dim oDefAtt As Inventor.Attribute
        oDefAtt = QuaneRia.GuiFactory.f_Document_AttributeSet_Attribute(oDrawing, oTitleBlockDef, Inventor.ValueTypeEnum.kStringType,
                                                                           bm_FileName_Prefix, True, String.Empty,
                                                                           Brake2, Brake1)

        If oDefAtt Is Nothing Then
            Return False
        End If
        Return True

    End Function

    ''' <summary>
    ''' Copies with False as the third argument, then calls the attribute helper with both flags
    ''' True. If the copy comes back under a different name, RenameTitleBlockDef gives it the source
    ''' name or the next free variant. Any exception is logged as Name(2) plus the source name.
    ''' </summary>
    Private Sub CopyNewTitleBlockDef(ByRef oDoc As Inventor.DrawingDocument, ByVal oTitleBlockDef As Inventor.TitleBlockDefinition)
        Try
            Dim oNewTitleBlock As Inventor.TitleBlockDefinition = QuaneRia.GuiFactory.f_AI_Dwg_TitleBlockDef_CopyTo(oTitleBlockDef, oDoc, False)
            HasFragmentAttribute(oDoc, QuaneRia.GuiFactory.f_AI_Dwg_TitleBlockDef_GetName(oTitleBlockDef), True, True)
            If QuaneRia.GuiFactory.f_AI_Dwg_TitleBlockDef_GetName(oNewTitleBlock) = QuaneRia.GuiFactory.f_AI_Dwg_TitleBlockDef_GetName(oTitleBlockDef) Then
                Exit Sub
            End If
            RenameTitleBlockDef(oDoc, oNewTitleBlock, QuaneRia.GuiFactory.f_AI_Dwg_TitleBlockDef_GetName(oTitleBlockDef))
        Catch
            LogError(oDoc, QuaneRia.GuiFactory.f_Document_FullFileName(oDoc), Name(2) + QuaneRia.GuiFactory.f_AI_Dwg_TitleBlockDef_GetName(oTitleBlockDef))

        End Try

    End Sub

    ''' <summary>
    ''' Uses the source name when no title block definition in the target has it. Otherwise it tries
    ''' the source name with the literal pieces and i = 1, 2, … appended until a name is unused, so
    ''' a second and third clash give counters 1 and 2 for successive copies.
    ''' </summary>
    Private Function RenameTitleBlockDef(ByRef oDoc As Inventor.DrawingDocument, ByRef NewTitleName As Inventor.TitleBlockDefinition, ByVal oSrc_TitleBlockName As String) As Boolean
        Dim i As Integer = Nothing
        Dim oString As String = oSrc_TitleBlockName
        If TitleBlockDefExists(oDoc, oString) = False Then
            QuaneRia.GuiFactory.f_AI_Dwg_TitleBlockDef_SetName(NewTitleName, oString)
            Return True
        End If

        Do
            i = i + 1
            oString = oSrc_TitleBlockName + "x" + CStr(i) + "-x"

        Loop Until TitleBlockDefExists(oDoc, oString) = False

        QuaneRia.GuiFactory.f_AI_Dwg_TitleBlockDef_SetName(NewTitleName, oString)
        Return True
    End Function

    ''' <summary>
    ''' Compares names exactly and returns the default False when nothing matches; the scan includes
    ''' the copy just made.
    ''' </summary>
    Private Function TitleBlockDefExists(ByVal oDoc As Inventor.DrawingDocument, ByVal IsIsExcluded As String) As Boolean

        For Each oTitleBlockDef As Inventor.TitleBlockDefinition In QuaneRia.GuiFactory.f_AI_Dwg_GetTitleBlockDefinitions(oDoc)
            If QuaneRia.GuiFactory.f_AI_Dwg_TitleBlockDef_GetName(oTitleBlockDef) = IsIsExcluded Then
                Return True

            End If
        Next
    End Function

    ''' <summary>
    ''' The third copy argument comes from IsReplaceAllowed for this name with title block suffix
    ''' entry 1. After the copy the attribute helper runs, and a differently named result is renamed
    ''' the same way as a new copy.
    ''' </summary>
    Private Sub ReplaceTitleBlockDef(ByVal oTitleBlockDef As Inventor.TitleBlockDefinition, ByRef oDoc As Inventor.DrawingDocument)
        Try
            Dim oNewBlockDef As Inventor.TitleBlockDefinition = QuaneRia.GuiFactory.f_AI_Dwg_TitleBlockDef_CopyTo(oTitleBlockDef, oDoc,
                                                                                                                   IsReplaceAllowed(QuaneRia.GuiFactory.f_AI_Dwg_TitleBlockDef_GetName(oTitleBlockDef), bm_TitleBlock_Suffix(1)))
            HasFragmentAttribute(oDoc, QuaneRia.GuiFactory.f_AI_Dwg_TitleBlockDef_GetName(oTitleBlockDef), True, True)
            If QuaneRia.GuiFactory.f_AI_Dwg_TitleBlockDef_GetName(oNewBlockDef) = QuaneRia.GuiFactory.f_AI_Dwg_TitleBlockDef_GetName(oTitleBlockDef) Then
                Exit Sub
            End If

            RenameTitleBlockDef(oDoc, oNewBlockDef, QuaneRia.GuiFactory.f_AI_Dwg_TitleBlockDef_GetName(oTitleBlockDef))
        Catch ex As Exception
            LogError(oDoc, QuaneRia.GuiFactory.f_Document_FullFileName(oDoc), Name(2) + QuaneRia.GuiFactory.f_AI_Dwg_TitleBlockDef_GetName(oTitleBlockDef))
            QuaneRia.GuiFactory.f_StatusBar(ex.Message)
            Err.Clear()
        End Try

    End Sub

    ''' <summary>
    ''' True only when some log entry has Item1 = Key1, Item2 = Key2 and Item3 equal to the first
    ''' title tag; otherwise it returns the default False.
    ''' </summary>
    Private Function IsReplaceAllowed(ByVal Key1 As String, ByVal Key2 As String) As Boolean

        For Each oResult As Tuple(Of String, String, String, String) In bm_Titleblock_Border_To_Update_Log
            If oResult.Item1 = Key1 And oResult.Item2 = Key2 AndAlso oResult.Item3 = bm_Ingineering_X_Title_Tag(0) Then

                Return True

            End If

        Next

    End Function


    ''' <summary>
    ''' Follows the title block rules.
    ''' </summary>
    Private Sub CopyBorderDefs(ByRef oDoc As Inventor.DrawingDocument, ByVal oBorderDefs As List(Of Inventor.BorderDefinition))

        ' Follows the title block rules, with two differences: the attribute helper runs before
        ' the replace step, and the definition to copy is looked up again by name in oBorderDefs.
        Dim oNewBorderDef As Inventor.BorderDefinition
        For Each oBorderDef As Inventor.BorderDefinition In oBorderDefs
            ' The list passed in already excludes default borders, so this test repeats the
            ' selection rule.
            If Not QuaneRia.GuiFactory.f_AI_Dwg_BorderDef_IsDefault(oBorderDef) Then

                If bm_CopyTitleBlockFragment OrElse Not HasFragmentAttribute(oDoc, QuaneRia.GuiFactory.f_AI_Dwg_BorderDef_GetName(oBorderDef), False, False) Then
                    If BorderDefExists(oDoc, QuaneRia.GuiFactory.f_AI_Dwg_BorderDef_GetName(oBorderDef)) = False Then

                        ' A border that is missing from the target is only added when
                        ' bm_UpdateTitleBlockFragment is set; either way the loop moves on to the
                        ' next border.
                        If bm_UpdateTitleBlockFragment = False Then
                            Continue For
                        Else
                            CopyNewBorderDef(oDoc, oBorderDef)
                            Continue For
                        End If
                    End If

                    ' For an existing border, the attribute call is made here and not inside
                    ' ReplaceBorderDef.
                    HasFragmentAttribute(oDoc, QuaneRia.GuiFactory.f_AI_Dwg_BorderDef_GetName(oBorderDef), True, True)

                    ' Returns the first entry in the list with the same name, which is this border
                    ' itself unless two borders share a name.
                    oNewBorderDef = FindBorderDef(oBorderDefs, oBorderDef)
                    If oNewBorderDef IsNot Nothing Then
                        ReplaceBorderDef(oNewBorderDef, oDoc)
                    End If
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Exact name match over the target's border definitions; returns the default False when
    ''' nothing matches.
    ''' </summary>
    Private Function BorderDefExists(ByVal oDoc As Inventor.DrawingDocument, ByVal oBorderDefName As String) As Boolean
        For Each oBorderDef As Inventor.BorderDefinition In QuaneRia.GuiFactory.f_AI_Dwg_GetBorderDefinitions(oDoc)
            If QuaneRia.GuiFactory.f_AI_Dwg_BorderDef_GetName(oBorderDef) = oBorderDefName Then
                Return True

            End If
        Next

    End Function

    ''' <summary>
    ''' Mirror of CopyNewTitleBlockDef for borders; failures are logged as Name(3) plus the border
    ''' name and cleared.
    ''' </summary>
    Private Sub CopyNewBorderDef(ByRef oDoc As Inventor.DrawingDocument, ByVal oBorderDef As Inventor.BorderDefinition)
        Try
            Dim oBorderDefName As Inventor.BorderDefinition = QuaneRia.GuiFactory.f_AI_Dwg_BorderDef_CopyTo(oBorderDef, oDoc, False)
            HasFragmentAttribute(oDoc, QuaneRia.GuiFactory.f_AI_Dwg_BorderDef_GetName(oBorderDef), True, True)
            If QuaneRia.GuiFactory.f_AI_Dwg_BorderDef_GetName(oBorderDefName) = QuaneRia.GuiFactory.f_AI_Dwg_BorderDef_GetName(oBorderDef) Then
                Exit Sub
            End If

            RenameBorderDef(oDoc, oBorderDefName, QuaneRia.GuiFactory.f_AI_Dwg_BorderDef_GetName(oBorderDef))
        Catch
            LogError(oDoc, QuaneRia.GuiFactory.f_Document_FullFileName(oDoc), Name(3) + QuaneRia.GuiFactory.f_AI_Dwg_BorderDef_GetName(oBorderDef))
            Err.Clear()

        End Try

    End Sub

    ''' <summary>
    ''' Same naming scheme as RenameTitleBlockDef, checked against the target's border definitions.
    ''' </summary>
    Private Function RenameBorderDef(ByRef oDoc As Inventor.DrawingDocument, ByRef NewBorderDef As Inventor.BorderDefinition, ByVal oSrc_BorderName As String) As Boolean
        Dim i As Integer = Nothing
        Dim oString As String = oSrc_BorderName
        If BorderDefExists(oDoc, oString) = False Then
            QuaneRia.GuiFactory.f_AI_Dwg_BorderDef_SetName(NewBorderDef, oString)
            Return True
        End If

        Do
            i = i + 1
            oString = oSrc_BorderName + "x" + CStr(i) + "-x"

        Loop Until BorderDefExists(oDoc, oString) = False

        QuaneRia.GuiFactory.f_AI_Dwg_BorderDef_SetName(NewBorderDef, oString)
        Return True
    End Function

    ''' <summary>
    ''' Returns Nothing when no entry has the same name, and the caller then skips the replace step.
    ''' </summary>
    Private Function FindBorderDef(ByVal oBorderDefs As List(Of Inventor.BorderDefinition), ByVal oBorderDef As Inventor.BorderDefinition) As Inventor.BorderDefinition

        For Each NewBorderDef As Inventor.BorderDefinition In oBorderDefs
            If QuaneRia.GuiFactory.f_AI_Dwg_BorderDef_GetName(NewBorderDef) = QuaneRia.GuiFactory.f_AI_Dwg_BorderDef_GetName(oBorderDef) Then
                Return NewBorderDef
            End If
        Next
        Return Nothing
    End Function


    ''' <summary>
    ''' The third copy argument comes from IsReplaceAllowed with border suffix entry 0; a result
    ''' with a different name is renamed to the source name or the next free variant.
    ''' </summary>
    Private Sub ReplaceBorderDef(ByVal oBorderDef As Inventor.BorderDefinition, ByRef oDrawing As Inventor.DrawingDocument)
        Try
            Dim oBorderDefn As Inventor.BorderDefinition = QuaneRia.GuiFactory.f_AI_Dwg_BorderDef_CopyTo(oBorderDef, oDrawing, IsReplaceAllowed(QuaneRia.GuiFactory.f_AI_Dwg_BorderDef_GetName(oBorderDef), bm_TitleBlock_Suffix(0)))

            If QuaneRia.GuiFactory.f_AI_Dwg_BorderDef_GetName(oBorderDefn) = QuaneRia.GuiFactory.f_AI_Dwg_BorderDef_GetName(oBorderDef) Then
                Exit Sub
            End If

            RenameBorderDef(oDrawing, oBorderDefn, QuaneRia.GuiFactory.f_AI_Dwg_BorderDef_GetName(oBorderDef))
        Catch ex As Exception
            LogError(oDrawing, QuaneRia.GuiFactory.f_Document_FullFileName(oDrawing), Name(3) + QuaneRia.GuiFactory.f_AI_Dwg_BorderDef_GetName(oBorderDef))
            QuaneRia.GuiFactory.f_StatusBar(ex.Message)
            Err.Clear()
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' True when any log entry names this definition with suffix entry 1; otherwise it returns the
    ''' default False.
    ''' </summary>
    Private Function IsTitleBlockDefToUpdate(ByVal oDocRefPath As Inventor.TitleBlockDefinition) As Boolean

        For Each oResult As Tuple(Of String, String, String, String) In bm_Titleblock_Border_To_Update_Log
            If oResult.Item1 = QuaneRia.GuiFactory.f_AI_Dwg_TitleBlockDef_GetName(oDocRefPath) And oResult.Item2 = bm_TitleBlock_Suffix(1) Then

                Return True

            End If

        Next

    End Function

    ''' <summary>
    ''' Same test for borders with suffix entry 0; it returns the default False when nothing
    ''' matches.
    ''' </summary>
    Private Function IsBorderDefToUpdate(ByVal oDocRefPath As Inventor.BorderDefinition) As Boolean
        For Each oResult As Tuple(Of String, String, String, String) In bm_Titleblock_Border_To_Update_Log
            If oResult.Item1 = QuaneRia.GuiFactory.f_AI_Dwg_BorderDef_GetName(oDocRefPath) And oResult.Item2 = bm_TitleBlock_Suffix(0) Then

                Return True

            End If

        Next
    End Function


#End Region

End Class
