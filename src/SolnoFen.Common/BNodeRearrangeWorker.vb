' Reorders the model browser tree of an Inventor assembly inside one transaction. Run gathers
' every referenced document with a kind label and a file name, and orders that list by kind and
' name. It then walks the top browser node and each folder. Children are split into occurrence,
' folder and other lists, content-center occurrences are moved into a named folder, and the rest
' are chained one after another in the order the reorder rules give. The reference-document list,
' browser pane, top node and start node are shared fields that later steps read, so CollectRefDocs
' and SortRefDocsByKind must run before RearrangeNodes.
Imports Inventor

Friend Class BNodeRearrangeWorker

#Region "Member Variables & Constructors"

    ' Inventor COM Objects

    Private _assemblyDoc As AssemblyDocument
    Private _browserPane As BrowserPane
    Private _topNode As BrowserNode
    ''' <summary>
    ''' Anchor after which reordered nodes are chained. SetStartNode sets it for each parent.
    ''' Because RepositionNodes takes it ByRef, it ends up holding the last node moved.
    ''' </summary>
    Private _startNode As BrowserNode
    ''' <summary>
    ''' Handed to the GuiFactory transaction helpers in Run; its child count decides whether the
    ''' document is updated.
    ''' </summary>
    Private _transaction As Transaction

    ' Status variables

    Private _sortedFolderCreated As Boolean = False

    ' Ref Docs Collections

    Private _refDocItems As List(Of Tuple(Of Document, String, String)) = New List(Of Tuple(Of Document, String, String))
    Private _occItems As List(Of Tuple(Of ComponentOccurrence, String, Boolean)) = New List(Of Tuple(Of ComponentOccurrence, String, Boolean))

    ' Private Constants

    Private _docKinds As String() = New String() {"Assembly (welded)", "Assembly (unwelded)", "Parts (single models)", "Parts (single sheet metal models)", "Parts (content center)"}
    ''' <summary>
    ''' Index 0 selects folder nodes, and indexes 1 to 4 select occurrences of the matching document
    ''' kind. Any other reorder entry is routed to SortOtherNodes, including "All Others" and the
    ''' content-center label of _docKinds, which has no place here.
    ''' </summary>
    Private _ruleKinds As String() = New String() {"Node Folders", "Assembly (welded)", "Assembly (unwelded)", "Parts (single models)", "Parts (single sheet metal models)", "All Others"}

    ' Rules Information
    Private _reorderList As String() = New String() {"Node Folders", "Assembly (welded)", "Assembly (unwelded)", "Parts (single models)", "Parts (single sheet metal models)", "All Others"}
    ''' <summary>
    ''' When True, CollectNodesInfo deletes empty browser folders instead of listing them.
    ''' </summary>
    Private _moveEmptyFolders As Boolean = True
    ''' <summary>
    ''' Name of the folder that receives content-center occurrences; it is looked up by this name
    ''' before a new one is created.
    ''' </summary>
    Private _sortedObjectsFolderName As String = "+++ Sorted Objects"

    ''' <summary>
    ''' Overrides defaults from the rules dictionary. "ReOrderList" is used only when it is a
    ''' non-empty String array, "MoveEmptyFolders" goes through CBool, and "SortedObjectsFolderName"
    ''' is used only when non-empty. Keys are read in that order, so a value that fails conversion,
    ''' such as non-boolean text for MoveEmptyFolders, is swallowed by the Catch and leaves every
    ''' later key at its default. A Nothing dictionary keeps all defaults.
    ''' </summary>
    Friend Sub New(oAssemblyDoc As AssemblyDocument, oRules As Dictionary(Of String, Object))
        Me._assemblyDoc = oAssemblyDoc

        Try
            If (oRules IsNot Nothing) Then
                If (oRules.ContainsKey("ReOrderList")) Then
                    ' TryCast yields Nothing for any other type, so a List or a single string is
                    ' ignored rather than raising.
                    Dim CopyOfReOrderList = TryCast(oRules("ReOrderList"), String())
                    If (CopyOfReOrderList IsNot Nothing) Then
                        If (CopyOfReOrderList.Length > 0) Then
                            Me._reorderList = CopyOfReOrderList
                        End If
                    End If
                End If
                If (oRules.ContainsKey("MoveEmptyFolders")) Then
                    Me._moveEmptyFolders = CBool(oRules("MoveEmptyFolders"))
                End If

                If (oRules.ContainsKey("SortedObjectsFolderName")) Then
                    Dim CopyOfSortedObjectsFolderName = CStr(oRules("SortedObjectsFolderName"))
                    If (CopyOfSortedObjectsFolderName IsNot Nothing) Then
                        If (CopyOfSortedObjectsFolderName <> String.Empty) Then
                            Me._sortedObjectsFolderName = CopyOfSortedObjectsFolderName
                        End If
                    End If
                End If
            End If
        Catch
            Err.Clear()
        End Try

    End Sub

#End Region

#Region "BNode Rearrange Run"

    ''' <summary>
    ''' Returns False before the transaction starts when the document, browser pane, reference
    ''' documents, top node or child nodes are missing, or when the document is a frame generator
    ''' frame. It also returns False on any exception, and True only after the transaction path
    ''' completes.
    ''' </summary>
    Friend Function Run() As Boolean
        Try

            If (Me._assemblyDoc Is Nothing) Then
                Return False
            End If

            ' Not Frame Generator Preview Doc
            If (GuiFactory.f_Document_isFrameGeneratorFrame(Me._assemblyDoc)) Then
                Return False
            End If

            Me._browserPane = GuiFactory.f_BNodes_ModelPane(Me._assemblyDoc)
            If (Me._browserPane Is Nothing) Then
                Return False
            End If
            ' Collect Ref Docs
            If (Not Me.CollectRefDocs()) Then
                Return False
            End If
            ' Sort Ref Docs
            Me.SortRefDocsByKind()

            ' Get the Top Browser Node of the Current Document
            Me._topNode = GuiFactory.f_BNodes_TopNode(Me._browserPane)
            If (Me._topNode Is Nothing) Then
                Return False
            End If
            ' Get Total Child Nodes of the top node.
            Dim oChilds = GuiFactory.f_AI_Browser_GetChildNodes(Me._topNode)

            If (oChilds Is Nothing) Then
                Return False
            ElseIf (oChilds.Count < 1) Then
                Return False
            Else
                ' Start Transaction 
                GuiFactory.S_Start_Transaction(Me._transaction, False, "Re Order Browser Nodes", Me._assemblyDoc)
                ' The first pass may create the sorted-objects folder, but its folder list was
                ' gathered before that folder existed. The second pass orders the new folder among
                ' the other folders and recurses into it.
                Me.RearrangeNodes(Me._topNode, 0)
                If (Me._sortedFolderCreated) Then
                    Me.RearrangeNodes(Me._topNode, 0)
                End If
                ' Update document if needed
                If (GuiFactory.f_Transaction_No_of_Childs(Me._transaction) > 0) Then
                    ' The document is updated only when the transaction recorded at least one
                    ' change.
                    GuiFactory.f_Document_UpdateDocument(Me._assemblyDoc)
                End If
                ' Reached on every successful path, whether or not any node moved.
                GuiFactory.S_Transaction_NoChanges_are_Done(Me._transaction)

                Return True
            End If

        Catch
            Err.Clear()
        End Try
        Return False
    End Function

#Region "Collect Ref Docs"

    ''' <summary>
    ''' Rebuilds _refDocItems from the assembly's referenced document descriptors, as tuples of
    ''' document, kind label and file name without extension. Returns False when the
    ''' unsaved-documents check fails or when no document was collected. A descriptor whose document
    ''' can't be resolved or described is skipped.
    ''' </summary>
    Private Function CollectRefDocs() As Boolean
        Try

            ' Clear References
            Me._refDocItems.Clear()
            Me._occItems.Clear()

            ' Check
            If (Not GuiFactory.f_check_if_unsaved_Docs(Me._assemblyDoc)) Then
                Return False
            End If

            For Each oRefDocDesc As DocumentDescriptor In GuiFactory.f_Document_ReferencedDocumentDescriptors(Me._assemblyDoc)
                ' Check if we had Stop from the User
                GuiFactory.S_App_UserInterfaceManager_DoEvents()
                Dim oRefDoc = GuiFactory.f_Doc_From_DocumentDescriptor(oRefDocDesc, False)

                If (oRefDoc IsNot Nothing) Then
                    Try
                        ' GetDocumentKind returns an empty string for documents outside the five
                        ' kinds; such entries are kept here but dropped later by
                        ' SortRefDocsByKind.
                        Dim oRefDocItes = Tuple.Create(Of Document, String, String)(oRefDoc, Me.GetDocumentKind(oRefDoc), GuiFactory.f_FileNameWithoutExtension(GuiFactory.f_Document_FullFileName(oRefDoc)))
                        Me._refDocItems.Add(oRefDocItes)
                    Catch
                        Err.Clear()
                    End Try
                End If
            Next

            If (Me._refDocItems.Count > 0) Then
                Return True
            End If


        Catch
            Err.Clear()
        End Try
        Return False
    End Function

#End Region

#Region "Sort Ref Docs"

#Region "Sort Ref Docs by Prog Id"

    ''' <summary>
    ''' Sorts in place: mode 1 by kind label, mode 2 by file name, and any other mode leaves the
    ''' list untouched. String.CompareTo is culture-aware and List.Sort is not stable, so items with
    ''' equal keys may change relative order.
    ''' </summary>
    Private Function SortRefDocs(ByVal sortMode As Integer, ByVal items As List(Of Tuple(Of Document, String, String))) As Boolean

        Select Case sortMode
            Case 1
                items.Sort(Function(p, q) p.Item2.CompareTo(q.Item2))
            Case 2
                items.Sort(Function(p, q) p.Item3.CompareTo(q.Item3))
        End Select
    End Function

#End Region

#Region "Sort Ref Docs Folder"

    ''' <summary>
    ''' Regroups _refDocItems in _docKinds order, each group sorted by file name. Example: (welded,
    ''' "B"), (part, "A"), (welded, "A"), (empty kind, "C") become welded A, welded B, part A. The
    ''' empty-kind entry belongs to no group and is gone afterwards. If no item matches any kind,
    ''' the list stays as the mode-1 sort left it.
    ''' </summary>
    Private Function SortRefDocsByKind() As Boolean

        Dim i As Integer
        Dim oRefDocsItems As New List(Of Tuple(Of Document, String, String))

        ' Perform the sort by Internal Name

        Me.SortRefDocs(1, Me._refDocItems)
        ' The outer loop fixes the group order; the inner loop scans the whole list once per kind.
        For i = 0 To (Me._docKinds.Length - 1)
            ' Check If the User Request Stop
            GuiFactory.S_App_UserInterfaceManager_DoEvents()
            Dim oTempRDocItes = New List(Of Tuple(Of Document, String, String))
            For Each oRDocItes In Me._refDocItems
                ' Check If the User Request Stop
                GuiFactory.S_App_UserInterfaceManager_DoEvents()
                If (oRDocItes.Item2 = Me._docKinds(i)) Then
                    oTempRDocItes.Add(oRDocItes)
                End If
            Next

            If (oTempRDocItes.Count >= 1) Then
                ' Perform Sort Again by Disp Name 
                Me.SortRefDocs(2, oTempRDocItes)
                ' Combine the Items
                Me.CombineItems(oTempRDocItes, oRefDocsItems)
            End If
        Next

        ' after worked clear the doc
        If (oRefDocsItems.Count >= 1) Then
            Me._refDocItems.Clear()
            Me.CombineItems(oRefDocsItems, Me._refDocItems)
        End If


    End Function

#End Region

#Region "Combine Items"

    ''' <summary>
    ''' Appends source to target in order through an array copy, then empties source. With an empty
    ''' source the array has no elements and target is unchanged.
    ''' </summary>
    Private Function CombineItems(ByRef source As List(Of Tuple(Of Document, String, String)), ByRef target As List(Of Tuple(Of Document, String, String))) As Boolean
        Dim oItemsToMove As Tuple(Of Document, String, String)()

        ' Copy Items
        ReDim oItemsToMove(0 To source.Count - 1)
        source.CopyTo(oItemsToMove)
        target.AddRange(oItemsToMove)

        ' Release Copy Items
        source.Clear()
    End Function
#End Region

#End Region

#End Region

#Region "Browser Nodes Rearrange Main Method"

    ''' <summary>
    ''' Orders the children of one parent, then recurses into each folder child with level raised by
    ''' one. The steps run in this order: set the anchor, classify the children, move content-center
    ''' occurrences to the sorted folder, build one collection by walking _reorderList, and chain
    ''' that collection after the anchor. The order of entries in _reorderList is therefore the
    ''' order of groups in the browser.
    ''' </summary>
    Private Sub RearrangeNodes(ByRef parentNode As BrowserNode, ByVal level As Integer)
        Dim oProgId As String
        Dim oOCCS As ObjectCollection
        Dim i As Integer
        Dim oOBJ As ObjectCollection

        Dim oNodesSorted As New List(Of Tuple(Of BrowserNode, Document, String, String, String))
        Dim oNodeFoldersTuples As New List(Of Tuple(Of BrowserNode, String, Boolean))
        Dim oOthersWithoutTypeTuple As New List(Of Tuple(Of BrowserNode, String, Boolean))

        Try

            ' Must run before CollectNodesInfo, which at level 0 relies on _startNode to skip
            ' everything up to it.
            Me.SetStartNode(parentNode)

            Dim oChildren = GuiFactory.f_AI_Browser_GetChildNodes(parentNode)
            Me.CollectNodesInfo(oChildren, level, oNodesSorted, oNodeFoldersTuples, oOthersWithoutTypeTuple)


            oOBJ = GuiFactory.f_OBJColl_Create_New_OBJColl
            ' Content-center occurrences are taken out first. At level 0 they go into the sorted
            ' folder; under a folder MoveToSortedObjectsFolder does nothing, because their parent
            ' isn't the top node. They stay in oNodesSorted, but no reorder entry selects them
            ' again, since only kinds 1 to 4 are routed to GetKindNodes.
            Dim oContentCenterItems = Me.GetKindNodes(oNodesSorted, Me._docKinds(4))

            If (oContentCenterItems IsNot Nothing) Then
                Me.MoveToSortedObjectsFolder(oContentCenterItems)
            End If


            For i = 0 To (Me._reorderList.Length - 1)

                oProgId = Me._reorderList(i)

                ' Check If the User Request Stop
                GuiFactory.S_App_UserInterfaceManager_DoEvents()

                oOCCS = Nothing

                ' With the default list: folders first, then welded and unwelded assemblies,
                ' single parts, sheet metal parts, and finally every other node grouped by object
                ' type.
                If (oProgId = Me._ruleKinds(1) Or oProgId = Me._ruleKinds(2) Or oProgId = Me._ruleKinds(3) Or oProgId = Me._ruleKinds(4)) Then
                    oOCCS = Me.GetKindNodes(oNodesSorted, oProgId)
                ElseIf (oProgId = Me._ruleKinds(0)) Then
                    oOCCS = Me.GetFolderNodes(oNodeFoldersTuples)
                Else
                    oOCCS = Me.SortOtherNodes(oOthersWithoutTypeTuple)
                End If

                If (oOCCS IsNot Nothing) Then
                    ' Appends the group's nodes to oOBJ; a Nothing group, such as a kind with no
                    ' occurrences, adds nothing.
                    GuiFactory.S_OBJColl_Move_Items_to_source(oOBJ, oOCCS)
                End If

            Next

            ' Because the anchor is passed ByRef, _startNode holds the last moved node once this
            ' returns.
            Me.RepositionNodes(oOBJ, Me._startNode)

            level = level + 1
            If (oNodeFoldersTuples.Count > 0) Then
                ' Cleared so that each recursive call starts from the anchor its own SetStartNode
                ' finds.
                Me._startNode = Nothing
                For Each oNodeFolders In oNodeFoldersTuples
                    ' Check If the User Request Stop
                    GuiFactory.S_App_UserInterfaceManager_DoEvents()
                    Me.RearrangeNodes(oNodeFolders.Item1, level)
                Next
            End If
        Catch
            Err.Clear()
        End Try
    End Sub

#End Region

#Region "Get BrowserNodes Info"

    ''' <summary>
    ''' Sorts each child into one of three lists. Non-virtual occurrences with a referenced document
    ''' become (node, document, file name, occurrence name, kind). Folders become (node, folder
    ''' name, reorder-allowed flag), after empty ones are deleted when _moveEmptyFolders is True.
    ''' Every other node with a native object, virtual components included, becomes (node, display
    ''' name, suppressed flag). Nodes without a native object, and occurrences lacking an occurrence
    ''' or document, are left out. Each node is collapsed first, and a stop request ends the scan
    ''' with the lists as filled so far.
    ''' </summary>
    Private Sub CollectNodesInfo(ByRef childNodes As Object, ByVal level As Integer, ByRef sortedNodes As List(Of Tuple(Of BrowserNode, Document, String, String, String)), ByRef folderNodes As List(Of Tuple(Of BrowserNode, String, Boolean)), ByRef otherNodes As List(Of Tuple(Of BrowserNode, String, Boolean)))
        Dim oBRowser As BrowserNode
        Dim oRefDoc As Document
        Dim oOCC As ComponentOccurrence
        Dim iCount As Integer = 0
        Dim oNodeFolder As BrowserFolder
        Dim oCanContinue As Boolean = True
        Dim oDisplayName As String
        Dim oFLName As String
        Dim oItemNames As String
        Dim oNProgId As String
        ' childNodes is typed Object, so Count and the For Each below are late bound.
        Dim oItemsCount As Integer = childNodes.Count
        Dim oSortedBrowserNode As Tuple(Of BrowserNode, Document, String, String, String)
        Dim oIsNodeSuppressed As Boolean
        For Each oBRowser In childNodes

            ' Check If the User Request Stop
            GuiFactory.S_App_UserInterfaceManager_DoEvents()

            ' check for stop
            If (Me.IsStopRequested(True)) Then
                Return
            End If

            iCount = iCount + 1

            Try

                ' Collapse the node when its expanded
                GuiFactory.S_BNodes_Collapse_Node(oBRowser)

                ' At level 0 every node up to and including the anchor is skipped, so only nodes
                ' after it are sorted. If no anchor was found, _startNode is Nothing and no child
                ' matches it, which leaves all three lists empty.
                If (level = 0 And oCanContinue) Then
                    If (oBRowser Is Me._startNode) Then
                        oCanContinue = False
                    End If
                    Continue For
                End If
                ' Do Not Process Objects That Does not Have NativeObject
                If (GuiFactory.f_AI_Obj_GetNativeObject(oBRowser) Is Nothing) Then
                    Continue For

                Else
                    oDisplayName = GuiFactory.f_BNodes_BNode_NativeObject_Display_Name(oBRowser)
                    GuiFactory.f_StatusBar("Collecting BrowserNodes Info... " + CStr(iCount) + " of " + CStr(oItemsCount) + "  Items:  " + oDisplayName)
                    oRefDoc = Nothing
                    oFLName = String.Empty
                    oOCC = Nothing
                    oItemNames = String.Empty
                    oNProgId = String.Empty
                    ' Get Referenced Document
                    If (GuiFactory.f_BNodes_BNode_Refobject_is_occ(oBRowser)) Then
                        oRefDoc = GuiFactory.f_BNodes_BNodeREfDoc(oBRowser)
                        oOCC = GuiFactory.f_BNodes_BNode_OCC(oBRowser)
                        If (oOCC Is Nothing) Then
                            Continue For
                        ElseIf (Not GuiFactory.f_Assembly_OCCS_OCC_Is_VirtualComponent(oOCC)) Then
                            If (oRefDoc Is Nothing) Then
                                Continue For
                            End If
                            oFLName = GuiFactory.f_FileNameWithoutExtension(GuiFactory.f_Document_FullFileName(oRefDoc))
                            oItemNames = GuiFactory.f_AI_Asm_GetOccName(oOCC)
                            oNProgId = Me.GetDocumentKind(oRefDoc)
                            oSortedBrowserNode = Tuple.Create(Of BrowserNode, Document, String, String, String)(oBRowser, oRefDoc, oFLName, oItemNames, oNProgId)
                            sortedNodes.Add(oSortedBrowserNode)
                            Continue For
                        End If
                        ' Virtual components go with all others

                    ElseIf (GuiFactory.f_BNodes_BNode_is_a_folder(oBRowser)) Then
                        oNodeFolder = CType(GuiFactory.f_AI_Obj_GetNativeObject(oBRowser), BrowserFolder)
                        ' Check if we need to delete empty folder
                        If (GuiFactory.f_BNodes_Folders_Is_empty(oNodeFolder) And Me._moveEmptyFolders = True) Then
                            ' The deleted folder is not listed, so RearrangeNodes neither
                            ' positions it nor recurses into it.
                            GuiFactory.S_BNodes_Delete_Browserfolder(oNodeFolder)
                            Continue For
                        End If

                        Dim oSBrowserfolderTuple As Tuple(Of BrowserNode, String, Boolean) = Tuple.Create(Of BrowserNode, String, Boolean)(oBRowser, GuiFactory.f_AI_Obj_GetName(oNodeFolder), GuiFactory.f_AI_Browser_FolderAllowReorder(oNodeFolder))
                        folderNodes.Add(oSBrowserfolderTuple)
                        Continue For
                    End If

                    oIsNodeSuppressed = GuiFactory.f_AI_Browser_IsNodeSuppressed(oBRowser)

                    Dim oSOtherBrowserTuple As Tuple(Of BrowserNode, String, Boolean) = Tuple.Create(Of BrowserNode, String, Boolean)(oBRowser, oDisplayName, oIsNodeSuppressed)
                    otherNodes.Add(oSOtherBrowserTuple)

                End If

            Catch
                Err.Clear()
            End Try
        Next
    End Sub

#End Region

#Region "Rules Methods"

    ''' <summary>
    ''' Checks run in this order: assembly (welded or not), content-center membership in this
    ''' assembly, standard part, sheet metal. The first match wins, so a content-center part is
    ''' never labeled as a single model. Anything else gets an empty string, which matches none of
    ''' the kind labels.
    ''' </summary>
    Private Function GetDocumentKind(doc As Document) As String
        If (GuiFactory.f_Is_Doc_an_Assembly(doc)) Then
            If (GuiFactory.f_Is_Doc_a_Welded_Assembly(doc)) Then
                Return Me._docKinds(0)
            Else
                Return Me._docKinds(1)
            End If
        ElseIf (GuiFactory.F_Assembly_RefDoc_IS_ContentCenterMember(Me._assemblyDoc, doc)) Then
            Return Me._docKinds(4)
        ElseIf (GuiFactory.f_Is_Doc_a_Standard_Part(doc)) Then
            Return Me._docKinds(2)
        ElseIf (GuiFactory.f_Is_Doc_a_Sheet_Metal(doc)) Then
            Return Me._docKinds(3)
        End If
        Return String.Empty
    End Function

#End Region

#Region "Browser Nodes Re Arrange"

#Region "BrowserNode Move"

    ''' <summary>
    ''' Returns the folder nodes sorted by folder name as a collection, or Nothing when there are no
    ''' folders or adding fails. The list is sorted in place, so when the Node Folders rule runs,
    ''' the recursion in RearrangeNodes also visits folders in name order.
    ''' </summary>
    Private Function GetFolderNodes(ByRef folderNodes As List(Of Tuple(Of BrowserNode, String, Boolean))) As ObjectCollection
        Dim oOBJ As ObjectCollection = Nothing

        If (folderNodes.Count < 1) Then
            ' No Items collected
            Return oOBJ
        End If

        oOBJ = GuiFactory.f_OBJColl_Create_New_OBJColl

        ' Sort OList to get them in order
        folderNodes.Sort(Function(p, q) p.Item2.CompareTo(q.Item2))
        Try

            ' Add Each Item on the passed List to ObjectCollection
            For Each oRDocItes In folderNodes
                ' Check If the User Request Stop
                GuiFactory.S_App_UserInterfaceManager_DoEvents()
                oOBJ.Add(oRDocItes.Item1)
            Next

            ' Perfom update if empty
            GuiFactory.S_OBJColl_UpdateIfEmpty(oOBJ)

            Return oOBJ

        Catch
            Err.Clear()
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns occurrences of one kind ordered by the reference-document list. Returns Nothing if
    ''' the list is empty, the kind isn't one of _docKinds, or no occurrence matches. The shared
    ''' list is first sorted in place by kind label; the loop over _docKinds only confirms that the
    ''' kind is known.
    ''' </summary>
    Private Function GetKindNodes(ByRef kindNodes As List(Of Tuple(Of BrowserNode, Document, String, String, String)), ByVal kind As String) As ObjectCollection

        Dim oOBJ As ObjectCollection = Nothing

        If (kindNodes.Count < 1) Then
            ' No Items collected
            Return oOBJ
        End If

        ' Sort OList to get them in order

        kindNodes.Sort(Function(p, q) p.Item5.CompareTo(q.Item5))

        For Each oProgId In Me._docKinds
            ' Check If the User Request Stop
            GuiFactory.S_App_UserInterfaceManager_DoEvents()

            If (oProgId = kind) Then

                Dim oTempItems As New List(Of Tuple(Of BrowserNode, Document, String, String, String))
                ' Collect items to sort
                If (Me.CollectNodesOfKind(oTempItems, kindNodes, oProgId)) Then
                    oOBJ = Me.SortNodesByRefDoc(oTempItems)
                    If (oOBJ IsNot Nothing) Then
                        Exit For
                    End If
                End If
            End If
        Next

        Return oOBJ
    End Function

#End Region

#Region "Create Folder"

    ''' <summary>
    ''' Acts only when the first node's parent is the top node. If a folder with the configured name
    ''' exists, the nodes are added to it. Otherwise a new folder is created holding them, and
    ''' _sortedFolderCreated is set so that Run makes a second pass. ObjectCollection is 1-based, so
    ''' nodes(1) is the first item.
    ''' </summary>
    Private Sub MoveToSortedObjectsFolder(ByRef nodes As ObjectCollection)
        Dim oFirstChildNode As BrowserNode = nodes(1)
        Dim oStartPoint As BrowserNode
        Dim oNewFL As BrowserFolder
        Try
            oStartPoint = GuiFactory.f_AI_Browser_ParentNode(oFirstChildNode)

            If (oStartPoint Is Me._topNode) Then
                ' Collect Node with Reference Docs Folder
                oNewFL = GuiFactory.f_AI_Browser_GetFolderByName(Me._topNode, Me._sortedObjectsFolderName)
                ' If we do not Find our RefDocs Node folder
                If (oNewFL Is Nothing) Then
                    ' Create it and add it to the Model Start Point
                    oNewFL = GuiFactory.f_AI_Browser_AddFolder(Me._browserPane, Me._sortedObjectsFolderName, nodes)
                    If (oNewFL IsNot Nothing) Then
                        Me._sortedFolderCreated = True
                    End If
                    Return
                End If
                ' Move The Rest of our Node References

                Dim oSPBN As BrowserNode
                Dim i As Integer
                ' The folder's current last child is the fixed anchor for every insert below.
                Dim oLastChildNode = GuiFactory.f_AI_Browser_LastChildNode(GuiFactory.f_AI_Browser_FolderNode(oNewFL))

                ' An empty folder first takes the first node, which then serves as its last child.
                Dim oLowIndex As Integer = 1
                If (oLastChildNode Is Nothing) Then
                    oNewFL.Add(CType(nodes(1), BrowserNode))
                    oLastChildNode = CType(nodes(1), BrowserNode)
                    oLowIndex = 2
                End If

                ' Walks the collection from its last item back to oLowIndex, adding each node
                ' relative to the same anchor. Example with three nodes and an empty folder: node
                ' 1 is added and becomes the anchor, then nodes 3 and 2 are added.
                For i = nodes.Count To oLowIndex Step -1
                    GuiFactory.S_App_UserInterfaceManager_DoEvents()
                    Try
                        oSPBN = CType(nodes(i), BrowserNode)
                        If (oLastChildNode Is Nothing) Then
                            Me.RepositionNode(oSPBN, oLastChildNode)
                        Else
                            GuiFactory.f_AI_Browser_FolderAddNode(oNewFL, oSPBN, oLastChildNode)
                        End If
                    Catch
                        Err.Clear()
                    End Try

                Next

            End If
        Catch
            Err.Clear()
        End Try
    End Sub

#End Region

#End Region

#Region "Sort Browser Nodes Data"

#Region "Sort Browser Nodes by DispName"

    ''' <summary>
    ''' Appends to target every entry of source whose kind label equals kind, then sorts target by
    ''' file name. Returns True when anything was found.
    ''' </summary>
    Private Function CollectNodesOfKind(ByRef target As List(Of Tuple(Of BrowserNode, Document, String, String, String)), ByVal source As List(Of Tuple(Of BrowserNode, Document, String, String, String)), ByVal kind As String) As Boolean

        For Each oRefDocItes In source
            ' Check If the User Request Stop
            GuiFactory.S_App_UserInterfaceManager_DoEvents()
            If (oRefDocItes.Item5 = kind) Then
                target.Add(oRefDocItes)
            End If
        Next

        If (target.Count < 1) Then
            Return False
        Else
            target.Sort(Function(q, r) q.Item3.CompareTo(r.Item3))
            Return True
        End If
    End Function

#End Region

#Region "Sort Browser Nodes go to own RefDoc and its own disp name order"

    ''' <summary>
    ''' Output order follows _refDocItems: for each document in turn, the nodes referencing it are
    ''' gathered, ordered by occurrence index and appended. Nodes whose document isn't in
    ''' _refDocItems never appear, and a stop request returns Nothing. Example: documents ordered
    ''' Frame, Bolt with nodes Bolt index 2, Frame index 1 and Bolt index 1 give Frame 1, Bolt 1,
    ''' Bolt 2.
    ''' </summary>
    Private Function SortNodesByRefDoc(nodes As List(Of Tuple(Of BrowserNode, Document, String, String, String))) As ObjectCollection
        Dim oSortedOBJ As ObjectCollection
        Dim oResultedOBJColl As ObjectCollection = GuiFactory.f_OBJColl_Create_New_OBJColl
        For Each oRefDoc In Me._refDocItems

            If Me.IsStopRequested(True) Then
                Return Nothing
            End If

            Try
                GuiFactory.S_App_UserInterfaceManager_DoEvents()

                Dim oTempNodesCol As New List(Of Tuple(Of BrowserNode, Document, String, String, String))

                oSortedOBJ = GuiFactory.f_OBJColl_Create_New_OBJColl

                For Each oBROWserNItes In nodes
                    ' Check If the User Request Stop
                    GuiFactory.S_App_UserInterfaceManager_DoEvents()
                    If (GuiFactory.f_is_the_Same_Doc(oRefDoc.Item1, oBROWserNItes.Item2)) Then
                        oTempNodesCol.Add(oBROWserNItes)
                    End If
                Next

                If (oTempNodesCol.Count < 1) Then
                    Continue For
                End If

                oSortedOBJ = Me.SortNodesByIndex(oTempNodesCol)

                If (oSortedOBJ Is Nothing) Then
                    Continue For
                End If

                GuiFactory.S_OBJColl_Move_Items_to_source(oResultedOBJColl, oSortedOBJ)

            Catch
                Err.Clear()
            End Try
        Next

        GuiFactory.S_OBJColl_UpdateIfEmpty(oResultedOBJColl)

        Return oResultedOBJColl
    End Function

    ''' <summary>
    ''' Splits each occurrence name into a base name and an index through the helper, then sorts by
    ''' that index alone. oNum starts at 0 for every node. A node that throws is dropped, and a stop
    ''' request returns Nothing.
    ''' </summary>
    Private Function SortNodesByIndex(nodes As List(Of Tuple(Of BrowserNode, Document, String, String, String))) As ObjectCollection

        Dim oTk As Tuple(Of BrowserNode, String, Integer)
        Dim oTempTuples As New List(Of Tuple(Of BrowserNode, String, Integer))
        Dim oDispName As String
        Dim oNum As Integer
        For Each oSAO In nodes
            ' Check If the User Request Stop
            If (Me.IsStopRequested(True)) Then
                Return Nothing
            End If
            Try
                GuiFactory.S_App_UserInterfaceManager_DoEvents()
                Dim oBN As BrowserNode = oSAO.Item1
                oDispName = oSAO.Item4
                oNum = 0
                ' Get Original DispName
                GuiFactory.S_Assembly_OCCS_OCC_GetDisNameWithoutIndexAndItsIndex(oDispName, String.Empty, oNum)
                oTk = Tuple.Create(Of BrowserNode, String, Integer)(oBN, oDispName, oNum)
                oTempTuples.Add(oTk)
            Catch
                Err.Clear()
            End Try

        Next
        Return Me.CreateSortedCollection(oTempTuples, True)

    End Function

#End Region

#Region "Sort Browser Nodes Collections"

    ''' <summary>
    ''' Sorts the list in place, by index when byIndex is True and by name otherwise, then copies
    ''' the nodes into a new collection in that order. Returns Nothing on failure. The sort is
    ''' unstable, so equal keys keep no guaranteed order.
    ''' </summary>
    Private Function CreateSortedCollection(ByRef nodes As List(Of Tuple(Of BrowserNode, String, Integer)), ByVal byIndex As Boolean) As ObjectCollection
        Dim oOBJ As ObjectCollection = GuiFactory.f_OBJColl_Create_New_OBJColl
        Try
            If (byIndex) Then
                nodes.Sort(Function(p, q) p.Item3.CompareTo(q.Item3))
            Else
                nodes.Sort(Function(p, q) p.Item2.CompareTo(q.Item2))
            End If

            For Each oNodeItem In nodes
                ' Check If the User Request Stop
                GuiFactory.S_App_UserInterfaceManager_DoEvents()
                oOBJ.Add(oNodeItem.Item1)
            Next

            ' Perfom update if empty
            GuiFactory.S_OBJColl_UpdateIfEmpty(oOBJ)

            Return oOBJ
        Catch
            Err.Clear()
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Groups nodes by native object type, taking the type of the first remaining node each round,
    ''' then sorts each group by name and appends it. Groups appear in the order of their first
    ''' member: types W, P, W, Q give the W group, then P, then Q. The passed list is emptied, so a
    ''' second reorder entry routed here gets Nothing.
    ''' </summary>
    Private Function SortOtherNodes(otherNodes As List(Of Tuple(Of BrowserNode, String, Boolean))) As ObjectCollection
        Dim i As Integer

        If (otherNodes.Count < 1) Then
            Return Nothing
        End If

        Dim oSameTypeNodes As New List(Of Tuple(Of BrowserNode, String, Boolean))
        Dim oResultedOBJColl As ObjectCollection = GuiFactory.f_OBJColl_Create_New_OBJColl
        Try
            Do
                ' check for stop
                If (Me.IsStopRequested(True)) Then
                    Return Nothing
                End If
                GuiFactory.S_App_UserInterfaceManager_DoEvents()
                oSameTypeNodes.Clear()
                If (otherNodes.Count < 1) Then
                    Exit Do
                End If

                Dim oLastIndex As Integer
                Dim oNodeItem As Tuple(Of BrowserNode, String, Boolean)
                Dim oSortedOBJ As ObjectCollection
                Dim oType As ObjectTypeEnum = GuiFactory.f_BNodes_BNode_NativeObjectType(otherNodes(0).Item1)

                ' Collect all Nodes with the same Object Type
                oLastIndex = otherNodes.Count - 1
                ' A VB For evaluates its To bound once, so lowering oLastIndex doesn't shorten the
                ' loop. The Count check ends it after removals, and stepping i back revisits the
                ' slot that a removal shifted into.
                For i = 0 To oLastIndex
                    If (otherNodes.Count <= i) Then
                        Exit For
                    End If
                    oNodeItem = otherNodes(i)
                    ' Check If the User Request Stop
                    GuiFactory.S_App_UserInterfaceManager_DoEvents()
                    Dim oBN As BrowserNode = oNodeItem.Item1
                    If (GuiFactory.f_BNodes_BNode_NativeObjectType(oBN) = oType) Then
                        oSameTypeNodes.Add(oNodeItem)
                        otherNodes.Remove(oNodeItem)
                        i = i - 1
                        oLastIndex = oLastIndex - 1
                    End If
                Next

                oSortedOBJ = Me.SortNodesByName(oSameTypeNodes)
                GuiFactory.S_OBJColl_UpdateIfEmpty(oSortedOBJ)
                If (oSortedOBJ IsNot Nothing) Then
                    GuiFactory.S_OBJColl_Move_Items_to_source(oResultedOBJColl, oSortedOBJ)
                End If
            Loop
        Catch
            Err.Clear()
        End Try

        GuiFactory.S_OBJColl_UpdateIfEmpty(oResultedOBJColl)

        Return oResultedOBJColl
    End Function

    ''' <summary>
    ''' Builds (node, base name, number) tuples through GetNodeNameAndIndex, ignoring its result.
    ''' Without any occurrence pattern the group is sorted by name alone. With at least one pattern
    ''' it goes to GroupNodesByName, so that same-named nodes are ordered by number.
    ''' </summary>
    Private Function SortNodesByName(nodes As List(Of Tuple(Of BrowserNode, String, Boolean))) As ObjectCollection
        Dim oNum As Integer
        Dim oBN As BrowserNode
        Dim oTempTuples As New List(Of Tuple(Of BrowserNode, String, Integer))
        Dim oHasPattern As Boolean = False
        Try
            For Each oNodeItem In nodes
                ' Check If the User Request Stop
                GuiFactory.S_App_UserInterfaceManager_DoEvents()
                If (Me.IsStopRequested(True)) Then
                    Return Nothing
                End If
                oBN = oNodeItem.Item1
                If (GuiFactory.f_AI_Browser_IsOccurrencePattern(oBN)) Then
                    oHasPattern = True
                End If
                Dim oDispName As String = oNodeItem.Item2
                Me.GetNodeNameAndIndex(oBN, oDispName, oNum)
                Dim oTk As Tuple(Of BrowserNode, String, Integer) = Tuple.Create(Of BrowserNode, String, Integer)(oBN, oDispName, oNum)
                oTempTuples.Add(oTk)
            Next

            If (Not oHasPattern) Then
                Return Me.CreateSortedCollection(oTempTuples, False)
            End If

            Return Me.GroupNodesByName(oTempTuples)
        Catch
            Err.Clear()
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Sorts by name, then repeatedly removes every node sharing the first remaining name, orders
    ''' that batch by number and appends it. Example: A2, B1, A1 give batch A (A1, A2), then batch
    ''' B. The outer loop runs at most the starting count of times, which is enough because each
    ''' round removes at least one node; the list is empty afterwards.
    ''' </summary>
    Private Function GroupNodesByName(nodes As List(Of Tuple(Of BrowserNode, String, Integer))) As ObjectCollection
        Dim j As Integer

        If (nodes.Count < 1) Then
            Return Nothing
        End If

        nodes.Sort(Function(p, q) p.Item2.CompareTo(q.Item2))

        Dim oResultedOBJColl As ObjectCollection
        Dim i As Integer
        Dim oLastIndex As Integer
        Dim oNodeItem As Tuple(Of BrowserNode, String, Integer)
        Dim oSameNameNodes As New List(Of Tuple(Of BrowserNode, String, Integer))
        oResultedOBJColl = GuiFactory.f_OBJColl_Create_New_OBJColl
        Dim oSortedOBJ As ObjectCollection
        Dim oCount As Integer = nodes.Count - 1
        Try
            For i = 0 To oCount
                GuiFactory.S_App_UserInterfaceManager_DoEvents()
                ' check for stop
                If (Me.IsStopRequested(True)) Then
                    Return Nothing
                End If
                oSameNameNodes.Clear()
                If (nodes.Count < 1) Then
                    Exit For
                End If

                ' Collect all Nodes with the same Name
                Dim oName As String = nodes(0).Item2
                oLastIndex = nodes.Count
                ' The bound is read once and is one past the last index; the Count check is what
                ' ends the scan.
                For j = 0 To oLastIndex
                    GuiFactory.S_App_UserInterfaceManager_DoEvents()
                    If (Me.IsStopRequested(True)) Then
                        Return Nothing
                    End If
                    If (nodes.Count <= j) Then
                        Exit For
                    End If
                    oNodeItem = nodes(j)
                    If (oName = oNodeItem.Item2) Then
                        oSameNameNodes.Add(oNodeItem)
                        nodes.Remove(oNodeItem)
                        j = j - 1
                        oLastIndex = oLastIndex - 1
                    End If
                Next

                oSortedOBJ = Me.CreateSortedCollection(oSameNameNodes, True)
                GuiFactory.S_OBJColl_UpdateIfEmpty(oSortedOBJ)
                If (oSortedOBJ IsNot Nothing) Then
                    GuiFactory.S_OBJColl_Move_Items_to_source(oResultedOBJColl, oSortedOBJ)
                End If
            Next
        Catch
            Err.Clear()
        End Try

        GuiFactory.S_OBJColl_UpdateIfEmpty(oResultedOBJColl)

        Return oResultedOBJColl
    End Function

#End Region

#Region "Sort Browser Nodes by Disp Name"

    ''' <summary>
    ''' For a pattern node, the helper's base name is split further into letters and digits by
    ''' SplitNameAndNumber. It returns False when either step yields an empty name, leaving name as
    ''' it stood at that point. For other nodes, index comes from the helper and its separate name
    ''' output oNewDispName is not kept.
    ''' </summary>
    Private Function GetNodeNameAndIndex(node As BrowserNode, ByRef name As String, ByRef index As Integer) As Boolean
        Dim oBnodeName As String
        Dim oNewDispName As String

        If (GuiFactory.f_AI_Browser_IsOccurrencePattern(node)) Then
            oBnodeName = String.Empty
            ' The index argument is a literal, so any number the helper writes is lost; the number
            ' comes from SplitNameAndNumber below.
            GuiFactory.S_Assembly_OCCS_OCC_GetDisNameWithoutIndexAndItsIndex(name, oBnodeName, 0)
            If (Not GuiFactory.f_String_IsNotEmptyAndNotNothing(oBnodeName)) Then
                Return False
            End If
            name = oBnodeName

            Me.SplitNameAndNumber(name, oBnodeName, index)

            If (Not GuiFactory.f_String_IsNotEmptyAndNotNothing(oBnodeName)) Then
                Return False
            End If

            name = oBnodeName

        Else
            oNewDispName = String.Empty

            GuiFactory.S_Assembly_OCCS_OCC_GetDisNameWithoutIndexAndItsIndex(name, oNewDispName, index)
        End If

        Return True
    End Function

    ''' <summary>
    ''' number gets every digit of text joined together, and letters gets every letter in order.
    ''' Example: "Rect Pattern 12" gives "RectPattern" and 12, and "Pattern1-3" gives 13. With no
    ''' digits, or with more digits than an Integer holds, Parse throws and number keeps its prior
    ''' value.
    ''' </summary>
    Private Function SplitNameAndNumber(text As String, ByRef letters As String, ByRef number As Integer) As Boolean

        Try
            number = Integer.Parse((System.Text.RegularExpressions.Regex.Replace(text, "[^\d]", String.Empty)))

        Catch
            Err.Clear()
        End Try

        Try
            letters = New String((From char1 In text Where Char.IsLetter(char1)).ToArray())

        Catch
            Err.Clear()
        End Try
    End Function

#End Region

#Region "Reposition BrowserNodes"

    ''' <summary>
    ''' Chains each node of the collection onto the previous one, starting at targetNode, while
    ''' showing progress in the status bar. A stop request ends it, leaving the nodes moved so far
    ''' in place.
    ''' </summary>
    Private Sub RepositionNodes(ByVal nodes As ObjectCollection, ByRef targetNode As BrowserNode)
        Dim oNum As Integer
        Dim oCount As Integer

        Try

            oNum = 0
            oCount = nodes.Count
            For Each oBN As BrowserNode In nodes
                oNum = oNum + 1

                ' Check If the User Request Stop
                GuiFactory.S_App_UserInterfaceManager_DoEvents()
                ' check for stop
                If (Me.IsStopRequested(True)) Then
                    Return
                End If
                Dim oBrowserNodeName = GuiFactory.f_BNodes_BNode_NativeObject_Display_Name(oBN)
                GuiFactory.f_StatusBar("Collecting BrowserNodes Info... " + CStr(oNum) + " of " + CStr(oCount) + "  Items:  " + oBrowserNodeName)
                Me.RepositionNode(oBN, targetNode)

            Next

        Catch
            Err.Clear()
        End Try
    End Sub

    Private Sub RepositionNode(ByRef node As BrowserNode, ByRef targetNode As BrowserNode)

        If (Me.IsStopRequested(True)) Then
            Return
        End If

        Try
            ' targetNode becomes the node just moved, so the next call anchors on it. Because
            ' targetNode is ByRef through RepositionNodes, the caller's variable advances too.
            ' Example: with anchor S and nodes A, B, C, A goes relative to S, B to A, and C to B.
            GuiFactory.S_BNodes_Reorder_BNode(Me._browserPane, targetNode, False, node, Nothing)
            targetNode = Nothing
            targetNode = node
        Catch
            Err.Clear()
        End Try
    End Sub

#End Region

#End Region

#Region "Sub Methods"

    ''' <summary>
    ''' For the top node the anchor is the end-of-features or last feature node, and for a folder it
    ''' is the folder's first child. Anything else, or a failure, leaves Nothing.
    ''' </summary>
    Private Sub SetStartNode(ByVal parentNode As BrowserNode)

        Me._startNode = Nothing

        Try
            If (parentNode Is Me._topNode) Then
                Me._startNode = GuiFactory.f_BNodes_EndOfFeatures_or_LastFeatureNode(Me._assemblyDoc, False)
            ElseIf (GuiFactory.f_BNodes_BNode_is_a_folder(parentNode)) Then
                Me._startNode = GuiFactory.f_AI_Browser_FirstChildNode(parentNode)
            End If
        Catch
            Err.Clear()
        End Try
    End Sub

    ''' <summary>
    ''' With checkOnly True it reports a stop when _assemblyDoc is Nothing. With False it clears
    ''' _assemblyDoc, which makes every later check report a stop. Every call in this class passes
    ''' True.
    ''' </summary>
    Private Function IsStopRequested(ByVal checkOnly As Boolean) As Boolean
        If (checkOnly) Then
            If (Me._assemblyDoc Is Nothing) Then
                Return True
            Else
                Return False
            End If
        End If
        Me._assemblyDoc = Nothing
    End Function

#End Region

End Class
