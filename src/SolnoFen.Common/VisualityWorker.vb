' Runs a mode-selected operation over the occurrences of the active assembly, or of the assembly
' behind the active presentation's exploded view, that pass the content-member checks. The
' constructor reads the mode and flag from a rules dictionary. Run drives workingWorkerMain, which
' opens a transaction, silences the UI, resolves the assembly and walks its leaf occurrences.
' During that walk each referenced document is classified once and cached in the content or
' non-content list. In one looked-up mode a presentation is handled through browser nodes and
' publication subcomponents instead, with a design-view fallback. Run's Finally block ends the
' transaction and restores the UI on every path.
Imports Inventor


Friend Class VisualityWorker


#Region "Variables"

    ''' <summary>
    ''' Empty mode makes workingWorkerMain return at once, so Run returns True without touching any
    ''' document.
    ''' </summary>
    Private sMode As String = String.Empty
    ''' <summary>
    ''' Passed unchanged to the visibility, suppression and override-visible calls.
    ''' </summary>
    Private bIsActive As Boolean = False
    Private oPresentationDoc As PresentationDocument
    ''' <summary>
    ''' Set only when the active document is a presentation, so the presentation is updated after
    ''' the assembly pass.
    ''' </summary>
    Private bIsPresentation As Boolean
    Private oDoc As Document
    Private oAsmDoc As AssemblyDocument
    Private oAsmCdef As AssemblyComponentDefinition

    ''' <summary>
    ''' Opened by workingWorkerStart; workingWorkerEnd acts only while this is not Nothing, and both
    ''' workingWorkerMain and Run's Finally call it.
    ''' </summary>
    Private oTransaction As Transaction
    ''' <summary>
    ''' Filled by workingWorker_PresentationDoc_Manager; its name is the first key tried when
    ''' looking up the presentation's browser node.
    ''' </summary>
    Private oExplodedView As PresentationExplodedView
    ''' <summary>
    ''' Copy of the mode read by the Select Case in workingWorker_VisibleOccurence.
    ''' </summary>
    Private sModeCurrent As String

    ''' <summary>
    ''' Cache of documents already found to be content members; with the list below it limits the
    ''' content check to the first sighting of each document. Both lists are cleared at the start of
    ''' each run.
    ''' </summary>
    Private lContentMembers As New List(Of Document)
    Private lNoContentMembers As New List(Of Document)
    Private oPresentationSubCompo As PublicationComponent
    Private oPresentationScene As PresentationScene
    ''' <summary>
    ''' Stays True for the life of the instance after the user agrees once, so later calls skip the
    ''' associativity prompt.
    ''' </summary>
    Private bDesignvView As Boolean
    Private sSelectedDesignView As String
    Private oDesignViewDefinition As AssemblyComponentDefinition
    Private oDesignView As DesignViewRepresentation

#End Region

#Region "New"
    ''' <summary>
    ''' A Nothing dictionary leaves the mode empty and the flag False.
    ''' </summary>
    Friend Sub New(oRules As Dictionary(Of String, Object))
        If oRules Is Nothing Then Return
        sMode = ExtractValue(oRules, StringLookup.GetString(-703964469))
        bIsActive = ExtractBool(oRules, StringLookup.GetString(-703964480))
    End Sub

    ''' <summary>
    ''' A missing key or a Nothing value gives an empty string; a value CStr cannot convert throws,
    ''' and that is caught and also gives an empty string.
    ''' </summary>
    Private Function ExtractValue(oRules As Dictionary(Of String, Object), sKey As String) As String
        Try
            Dim o As Object = Nothing
            If oRules.TryGetValue(sKey, o) AndAlso o IsNot Nothing Then
                Return CStr(o)
            End If
        Catch
            Err.Clear()
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' For example, the string "True" gives True, while "abc" makes CBool throw, which is caught
    ''' and gives False.
    ''' </summary>
    Private Function ExtractBool(oRules As Dictionary(Of String, Object), sKey As String) As Boolean
        Try
            Dim o As Object = Nothing
            If oRules.TryGetValue(sKey, o) AndAlso o IsNot Nothing Then
                Return CBool(o)
            End If
        Catch
            Err.Clear()
        End Try
        Return False
    End Function

#End Region

#Region "Run"
    ''' <summary>
    ''' Returns True whenever workingWorkerMain finishes without throwing, including its early
    ''' returns. Each Finally step has its own Try, so a failure in the transaction end cannot skip
    ''' the UI restore.
    ''' </summary>
    Friend Function Run() As Boolean
        Try
            workingWorkerMain(sMode, bIsActive)
            Return True
        Catch
            Err.Clear()
        Finally
            Try : workingWorkerEnd() : Catch : End Try
            Try : GuiFactory.Deactive_Silent_IV(False) : Catch : End Try
        End Try
        Return False
    End Function
#End Region

#Region "Manager"
    Private Sub workingWorkerMain(sMode As String, bIsActive As Boolean)
        If Not GuiFactory.f_String_IsNotEmptyAndNotNothing(sMode) Then Return

        ' Resets per-run state so a reused instance does not carry documents or caches from an
        ' earlier run.
        oAsmDoc = Nothing
        oPresentationDoc = Nothing
        lContentMembers.Clear()
        lNoContentMembers.Clear()
        oDoc = Nothing
        oDoc = GuiFactory.f_Doc_Get_Active_Doc


        ' Returning here happens before any transaction or UI change exists.
        If oDoc Is Nothing Then Return

        ' The transaction is opened before the UI is silenced; workingWorkerEnd closes it on the
        ' normal paths, and Run closes it again as a fallback.
        workingWorkerStart(oDoc, sMode)

        workingWorkerUIInactive()

        sModeCurrent = sMode

        '-- Try Assembly?
        Try
            If GuiFactory.f_Is_Doc_an_Assembly(oDoc) Then

                bIsPresentation = False
                oAsmDoc = CType(oDoc, AssemblyDocument)

            ElseIf GuiFactory.f_Is_Doc_a_Presentation(oDoc) Then
                bIsPresentation = True

                oPresentationDoc = CType(oDoc, PresentationDocument)

                ' A presentation whose active exploded view does not resolve to an assembly ends
                ' the run here; Run does the cleanup.
                oAsmDoc = workingWorker_PresentationDoc_Manager(oPresentationDoc)
                If oAsmDoc Is Nothing Then Return

                ' Only this looked-up mode goes through the browser-node path; every other mode
                ' falls through and works on the referenced assembly's occurrences directly.
                If sMode = StringLookup.GetString(-703964429) Then
                    workingWorker_Presentation(sMode, bIsActive)
                    workingWorkerEnd()
                    Return
                End If

            End If


            workingWorker_AssemblyCompDefinitionDoc(oAsmDoc, bIsActive)


            If bIsPresentation Then
                GuiFactory.f_StatusBar(StringLookup.GetString(-703964446) & oPresentationDoc.DisplayName & StringLookup.GetString(-703964526))
                oPresentationDoc.Update()
            End If

            workingWorkerEnd()

        Catch
            ' Rethrown so Run sees the failure and returns False.
            Throw
        End Try

        ' The rethrow in the Catch and the early Returns above skip this line and
        ' leave the UI restore to Run.
        GuiFactory.f_StatusBar(StringLookup.GetString(-703964483))
        workingWorkerUIActive()

    End Sub



    Private Sub workingWorkerStart(oDoc As Document, sMode As String)
        Try
            oTransaction = Nothing
            ' The transaction name is a looked-up prefix followed by the mode. If starting fails,
            ' oTransaction stays Nothing and workingWorkerEnd skips it.
            GuiFactory.S_Start_Transaction(oTransaction, False, StringLookup.GetString(-703964498) & sMode, oDoc)
        Catch
            Err.Clear()
        End Try
    End Sub

    Private Sub workingWorkerEnd()
        Try
            If oTransaction IsNot Nothing Then GuiFactory.S_Transaction_NoChanges_are_Done(oTransaction)
        Catch
            Err.Clear()
        End Try
    End Sub


    ''' <summary>
    ''' Stores the active exploded view in oExplodedView for the later browser lookup and returns
    ''' the document it references. Any failure yields Nothing.
    ''' </summary>
    Private Function workingWorker_PresentationDoc_Manager(ByVal oPres As PresentationDocument) As AssemblyDocument
        oExplodedView = Nothing
        Try
            oExplodedView = GuiFactory.f_AI_Vis_GetActiveExplodedView(oPres)
            Return GuiFactory.f_AI_Obj_GetReferencedDocument(oExplodedView)
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

#End Region


#Region "VISIBLE"


    ''' <summary>
    ''' The leaf walk reads the field oAsmDoc rather than oAsm; both callers pass that same field,
    ''' so they match.
    ''' </summary>
    Private Sub workingWorker_AssemblyCompDefinitionDoc(ByVal oAsm As AssemblyDocument, bIsActive As Boolean)
        oAsmCdef = Nothing

        oAsmCdef = GuiFactory.f_Document_CDEF(oAsm)
        If Not oAsmCdef Is Nothing Then
            workingWorker_AllLeafOccurence(oAsmDoc, bIsActive)


            GuiFactory.f_StatusBar(StringLookup.GetString(-703964446) & oAsm.DisplayName)
            oAsm.Update()

        End If

    End Sub

    Private Sub workingWorkerUIInactive()
        GuiFactory.Active_Silent_IV(False)
    End Sub

    Private Sub workingWorkerUIActive()
        GuiFactory.Deactive_Silent_IV(False)
    End Sub

    ''' <summary>
    ''' Returns False on every path, and the caller does not use the result.
    ''' </summary>
    Private Function workingWorker_AllLeafOccurence(oAsmDoc As AssemblyDocument, bIsActive As Boolean) As Boolean

        Dim lAllOccs As List(Of ComponentOccurrence) = GuiFactory.f_AI_Asm_ListAllLeafOccurrences(GuiFactory.f_Document_CDEF(oAsmDoc))

        Dim oOcc As ComponentOccurrence
        If lAllOccs Is Nothing Then Return False
        Dim iCounter As Integer = 0
        Dim iTotal As Integer = lAllOccs.Count


        For Each oOcc In lAllOccs


            Try


                ' The counter is bumped before the status message, so three occurrences show 1/3,
                ' 2/3, 3/3.
                iCounter += 1
                workingWorker_VisibleOccName(oOcc.Name, iCounter, iTotal)

                ' DoEvents lets the UI run between occurrences. The escape check then tests the
                ' class field oDoc, not the local oDoc declared below, so the loop stops only if
                ' something clears that field.
                GuiFactory.S_App_UserInterfaceManager_DoEvents()
                If workingWorkerEscapeCheck(True) Then Return False

                Dim oDoc As Document = Nothing
                workingWorker_VisibleOccurence(oOcc, oDoc, bIsActive)

            Catch
                Err.Clear()
            End Try

        Next oOcc


    End Function


    ''' <summary>
    ''' Returns False when the document cannot be resolved or is a non-content document, and True
    ''' otherwise. For example, ten occurrences of one content part call
    ''' f_Assembly_OCCS_IS_ContentCenterMember once; the other nine are found in lContentMembers.
    ''' </summary>
    Private Function workingWorker_VisibleOccurence(ByRef oOcc As Object, ByRef oDoc As Document, ByRef bIsActive As Boolean) As Boolean
        oDoc = GuiFactory.f_Assembly_OCCS_OCC_REF_Doc(oOcc)
        If oDoc Is Nothing Then Return False

        Try

            Dim bContent_Member As Boolean = False
            Dim bIsFoundInContentCollection As Boolean = False '-- Doc Already in content collection?


            ' The non-content cache is checked first, so documents already rejected skip the
            ' member check entirely.
            If workingWorker_VisibleOccurrence_ExistsInCollection(lNoContentMembers, oDoc) Then Return False

            bIsFoundInContentCollection = workingWorker_VisibleOccurrence_ExistsInCollection(lContentMembers, oDoc)

            If Not bIsFoundInContentCollection Then
                bContent_Member = GuiFactory.f_Assembly_OCCS_IS_ContentCenterMember(oOcc)
            Else

                bContent_Member = True
            End If


            If Not bContent_Member Then '-- Not a Content Center Part


                lNoContentMembers.Add(oDoc)
                Return False
            End If


            '-- Just Add
            If Not bIsFoundInContentCollection Then lContentMembers.Add(oDoc)


            ' Only two looked-up modes change anything. Any other mode still classifies and caches
            ' the document and returns True.
            Select Case sModeCurrent

                Case StringLookup.GetString(-703964429)

                    GuiFactory.f_OCCS_Occ_Visibility(oOcc, True, bIsActive)

                    Return True

                Case StringLookup.GetString(-703981643)

                    GuiFactory.f_Assembly_oCC_Supression_alsoifProxy(oOcc, bIsActive)

            End Select

        Catch
            ' An error from the visibility or suppression call is dropped and the function still
            ' returns True.
            Err.Clear()
        End Try

        Return True
    End Function

    ''' <summary>
    ''' An exception from Contains is treated as not found.
    ''' </summary>
    Private Function workingWorker_VisibleOccurrence_ExistsInCollection(ByVal lCollection As List(Of Document), oDoc As Document) As Boolean
        Try
            If lCollection.Contains(oDoc) Then
                Return True
            End If
        Catch
            Err.Clear()
        End Try
        Return False
    End Function

    ''' <summary>
    ''' The status text is prefix, counter, separator, total, separator and occurrence name, each
    ''' separator being a looked-up string.
    ''' </summary>
    Private Function workingWorker_VisibleOccName(ByVal sOccName As String, iCounter As Integer, iTotal As Integer) As Boolean
        Dim sMessage As String = StringLookup.GetString(-703971969) &
                                 CStr(iCounter) &
                                 StringLookup.GetString(-703971977) &
                                 CStr(iTotal) &
                                 StringLookup.GetString(-703971985) &
                                 sOccName
        Return GuiFactory.f_StatusBar(sMessage)

    End Function

    ''' <summary>
    ''' With True it reports an escape, after restoring the UI, when the field oDoc is Nothing. With
    ''' False it clears that field and returns False.
    ''' </summary>
    Private Function workingWorkerEscapeCheck(ByVal bEscWanted As Boolean) As Boolean

        If bEscWanted Then
            If oDoc Is Nothing Then '-- if Pointer to Doc is Empty =>ESC
                GuiFactory.Deactive_Silent_IV(False)

                Return True
            Else
                Return False
            End If
        Else '-- is Used to empty Doc
            oDoc = Nothing
        End If

    End Function
#End Region

#Region "Presentation ViewRep"

    ''' <summary>
    ''' Picks a top browser node by the exploded view's name, then by the scene's name, then the
    ''' only node if exactly one exists. It then works through the node's first child. Failures on
    ''' the child fall back to workingWorker_PresentationDesignView, and errors are shown only when
    ''' that fallback also fails.
    ''' </summary>
    Private Function workingWorker_Presentation(sMode As String, bIsActive As Boolean) As Boolean
        oPresentationScene = Nothing
        oPresentationScene = workingWorker_Presentation_getActiveScene()

        Dim oBNode As BrowserNode()
        Dim oBrowserNodeDef As BrowserNodesEnumerator
        Dim oBrowserP As BrowserPane = GuiFactory.f_AI_Doc_GetBrowserPane(oPresentationDoc, StringLookup.GetString(-703964327))

        oBrowserNodeDef = GuiFactory.f_BNodes_TopNode(oBrowserP).BrowserNodes
        ' Two slots: index 0 holds the top node and index 1 its first child.
        ReDim oBNode(1)

        Try
            oBNode(0) = oBrowserNodeDef(oExplodedView.Name)
        Catch
            Err.Clear()
            Try
                oBNode(0) = oBrowserNodeDef(oPresentationScene.Name)
            Catch
                ' With two or more top nodes and no name match the choice is ambiguous, so the
                ' user gets a message and nothing is changed.
                If oBrowserNodeDef.Count = 1 Then
                    oBNode(0) = oBrowserNodeDef(1)
                Else
                    MsgBox(StringLookup.GetString(-703964345), MsgBoxStyle.Information, StringLookup.GetString(-703964390))
                    Return False
                End If
            End Try
        End Try

        Try
            ' DesignViewAssociative is read late-bound on the child's NativeObject. False only
            ' posts a status message; an exception, such as a missing child, triggers the
            ' design-view fallback.
            oBNode(1) = oBNode(0).BrowserNodes(1)
            If oBNode(1).NativeObject.DesignViewAssociative = False Then
                '-- ViewRep Not Associative =Exploded View
                GuiFactory.f_StatusBar(StringLookup.GetString(-703964409))
                Exit Function
            End If

        Catch ex As Exception
            If Not workingWorker_PresentationDesignView(oAsmDoc, sMode, bIsActive) Then
                workingWorker_LogError(ex, StringLookup.GetString(-703964375))
            End If
            Exit Function
        End Try


        Try
            ' A NativeObject that cannot be assigned to PublicationComponent takes the same
            ' fallback as above.
            oPresentationSubCompo = oBNode(1).NativeObject
        Catch ex As Exception
            If Not workingWorker_PresentationDesignView(oAsmDoc, sMode, bIsActive) Then
                workingWorker_LogError(ex, StringLookup.GetString(-703964195))
            End If
            Exit Function
        End Try


        Try
            workingWorker_VisibleOccurrenceInPresentation(bIsActive)
        Catch ex As Exception
            workingWorker_LogError(ex, StringLookup.GetString(-703964214))
        End Try

        Try
            oPresentationDoc.Update()
        Catch
            Err.Clear()
        End Try

    End Function

    ''' <summary>
    ''' Returns True only after a design view is in effect and the assembly pass has run; sMode is
    ''' not read.
    ''' </summary>
    Private Function workingWorker_PresentationDesignView(ByVal oAsmDoc As AssemblyDocument, sMode As String, ByVal bIsActive As Boolean) As Boolean
        If workingWorker_GetDesignView() Then
            workingWorker_AssemblyCompDefinitionDoc(oAsmDoc, bIsActive)
            oPresentationDoc.Update()
            Return True
        End If

    End Function

    Private Function workingWorker_Presentation_getActiveScene() As PresentationScene
        Dim oActivePresScene As PresentationScene
        Try
            oActivePresScene = GuiFactory.f_AI_Vis_GetActiveScene(oPresentationDoc)
        Catch
            Err.Clear()
            oActivePresScene = Nothing
        End Try
        Return oActivePresScene
    End Function

    Private Sub workingWorker_LogError(ByVal exp As Exception, ByVal sExtra As String)
        GuiFactory.S_Msgbox(exp.Message, MsgBoxStyle.Information, sExtra)

    End Sub

    ''' <summary>
    ''' Walks the publication subcomponents from index 1. Parts must pass both content checks before
    ''' their override visibility is set. Assemblies whose override visibility is on are descended
    ''' into by pointing oPresentationSubCompo at them and recursing. The outer loop keeps its own
    ''' oPresCompOCcs, so it continues unaffected after the recursion returns.
    ''' </summary>
    Private Function workingWorker_VisibleOccurrenceInPresentation(bIsActive As Boolean) As Boolean
        Dim oPresentationOcc As Object
        Dim oDoc As Document
        Dim oPresCompOCcs As Object = GuiFactory.f_AI_Vis_GetPublicationSubComponents(oPresentationSubCompo)

        Dim iCounter As Integer = 0
        Dim iOccPresCount As Integer = oPresCompOCcs.Count
        For i As Integer = 1 To oPresCompOCcs.Count
            iCounter += 1

            Try

                GuiFactory.S_App_UserInterfaceManager_DoEvents()
                ' Same escape rule as the leaf walk: the loop stops only if the class field oDoc
                ' has been cleared.
                If workingWorkerEscapeCheck(True) Then Return False


                oPresentationOcc = oPresCompOCcs.Item(i)
                oDoc = GuiFactory.f_AI_Obj_GetReferencedDocument(oPresentationOcc)

                If GuiFactory.f_Is_Doc_a_Part(oDoc) Then
                    If Not GuiFactory.f_Document_IS_From_ContentCenter(oDoc) Then Continue For
                    If Not GuiFactory.f_AI_Doc_IsComponentDefContentMember(oDoc) Then Continue For


                    Try
                        workingWorker_VisibleOccName(GuiFactory.f_AI_Obj_GetName(oPresentationOcc), iCounter, iOccPresCount)
                        GuiFactory.f_AI_Vis_SetOverrideVisible(oPresentationOcc, bIsActive)

                        Continue For

                    Catch
                        Err.Clear()
                        Continue For

                    End Try
                End If


                ' And evaluates both sides, so the override-visible getter is called for
                ' non-assemblies as well. Any exception is swallowed by the empty Catch below, and
                ' the next item follows.
                If GuiFactory.f_Is_Doc_an_Assembly(oDoc) And GuiFactory.f_AI_Vis_GetOverrideVisible(oPresentationOcc) Then
                    oPresentationSubCompo = oPresentationOcc
                    workingWorker_VisibleOccurrenceInPresentation(bIsActive)

                End If

            Catch
            End Try

        Next i

    End Function

    ''' <summary>
    ''' Only a Yes answer is acted on by the caller; No and Cancel both leave associativity off.
    ''' </summary>
    Private Function VisualityWorker_ContentMember_Inspect() As MsgBoxResult
        Dim oMsgBoxRep As MsgBoxResult
        oMsgBoxRep = MsgBox(StringLookup.GetString(-703964165),
                            MsgBoxStyle.YesNoCancel + MsgBoxStyle.ApplicationModal, StringLookup.GetString(-703965089))
        Return oMsgBoxRep

    End Function


    ''' <summary>
    ''' The view name is parsed from the assembly's design-view info, and associativity is then
    ''' ensured. If the active view already has that name nothing is activated; otherwise the view
    ''' is searched for by name and activated.
    ''' </summary>
    Private Function workingWorker_GetDesignView() As Boolean
        sSelectedDesignView = workingWorker_GetDesignView_ViewRepFromAsmDefinition(oAsmDoc)
        ' Nothing and "" both compare equal to vbNullString, so a missing marker and an empty
        ' parse both show the message.
        If sSelectedDesignView = vbNullString Then
            MsgBox(StringLookup.GetString(-703965107), MsgBoxStyle.Information, StringLookup.GetString(-703965133))
            Return False
        End If


        If Not workingWorker_GetDesignView_PresentationAssociative() Then Return False
        oDesignViewDefinition = workingWorker_GetDesignView_Definition()

        If workingWorker_Activate_ViewRepByName() Then
            Return True
        ElseIf workingWorker_GetDesignView_ActiveNameFinder() Then
            Try
                oDesignView.Activate()
                Return True
            Catch
                Err.Clear()
                Return False
            End Try
        End If

        Return False


    End Function


    ''' <summary>
    ''' After a No or a Cancel the function returns False. A Yes whose assignment fails shows a
    ''' message and returns False.
    ''' </summary>
    Private Function workingWorker_GetDesignView_PresentationAssociative() As Boolean
        If Not bDesignvView Then
            If VisualityWorker_ContentMember_Inspect() = vbYes Then
                Try
                    ' Throws if no active scene was found, which leads to the message below.
                    oPresentationScene.DesignViewAssociative = True
                Catch
                    Err.Clear()
                    MsgBox(StringLookup.GetString(-703965151), MsgBoxStyle.Information, StringLookup.GetString(-703965022))
                    Return False
                End Try
                bDesignvView = True
                Return True
            End If
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Reading starts one character past the end of the marker, and each step appends character i
    ''' only when character i+1 is not the terminator. For example, if the characters at 15, 16 and
    ''' 17 are X, Y and the terminator, then i=15 appends X and i=16 exits, giving "X".
    ''' </summary>
    Private Function workingWorker_GetDesignView_ViewRepFromAsmDefinition(ByVal oAsmDoc As AssemblyDocument) As String

        Dim sDesignViewRepresentation As String
        '-- From Inside assemblyDoc
        Dim sReadOnlyInfo As String
        sReadOnlyInfo = GuiFactory.f_AI_Vis_GetAssemblyDesignViewInfo(oAsmDoc)

        Dim sDesignViewName As String = StringLookup.GetString(-703964860)

        Dim iIndex As Integer = sReadOnlyInfo.IndexOf(sDesignViewName)

        If iIndex = -1 Then
            sDesignViewRepresentation = Nothing
            Return Nothing
        End If

        Dim sFinalString As String = Nothing


        For i As Integer = iIndex + sDesignViewName.Length + 1 To sReadOnlyInfo.Length
            If CStr(sReadOnlyInfo(i + 1)) = StringLookup.GetString(-703975624) Then Exit For

            Dim sAdd As String = sReadOnlyInfo(i).ToString

            sFinalString += sAdd

        Next i

        sDesignViewRepresentation = sFinalString

        Return sDesignViewRepresentation

    End Function

    Private Function workingWorker_GetDesignView_Definition() As AssemblyComponentDefinition
        Dim oDefinition As AssemblyComponentDefinition = GuiFactory.f_Document_CDEF(oAsmDoc)
        Return oDefinition
    End Function

    ''' <summary>
    ''' Keeps the first representation whose name matches in oDesignView and returns True. No match
    ''' returns False.
    ''' </summary>
    Private Function workingWorker_GetDesignView_ActiveNameFinder() As Boolean
        '-- Does the asm Document Contain our DesignViewName?

        For Each oViewRep As DesignViewRepresentation In GuiFactory.f_ViewReps(oAsmDoc)
            If oViewRep.Name = sSelectedDesignView Then
                oDesignView = oViewRep
                Return True
            End If
        Next

    End Function


    ''' <summary>
    ''' True only when the active representation already has the selected name; no activation
    ''' happens here.
    ''' </summary>
    Private Function workingWorker_Activate_ViewRepByName() As Boolean
        Dim oViewRep As DesignViewRepresentation = GuiFactory.f_ViewReps_Active_ViewRep(oAsmDoc)
        If oViewRep.Name = sSelectedDesignView Then
            Return True
        End If

    End Function
#End Region

End Class

#Region "Enum"
''' <summary>
''' Powers of two, so members can be combined bitwise; for example, Year Or Month gives 3.
''' </summary>
Friend Enum Enum_DatePart
    Year = 1
    Month = 2
    Day = 4
    Hour = 8
    Minute = 16
    Second = 32
End Enum

''' <summary>
''' Each Description attribute holds the .NET date/time format string for its member.
''' </summary>
Friend Enum Enum_DateTimeStyle
    <ComponentModel.Description("yyyy-MM-dd")> YYYY_MM_DD

    <ComponentModel.Description("yyyy-MM-dd_HH-mm-ss")> YYYY_MM_DD_HH_mm_ss

    <ComponentModel.Description("yyyyMMdd")> YYYYMMDD

    <ComponentModel.Description("HH_mm_ss")> HH_mm_ss

    <ComponentModel.Description("yyyy-MM")> YYYY_MM

End Enum


Friend Enum Enum_Side
    Left
    Top
    Right
    Bottom
End Enum

Friend Enum Enum_Corner
    BottomLeft
    TopLeft
    BottomRight
    TopRight
End Enum

Friend Enum Enum_CurveOrientation
    Horizontal
    Vertical
    Inclined
    UnKnown
End Enum
#End Region
