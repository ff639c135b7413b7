' Creates work axes through the middle of slot-shaped faces in an Inventor part, starting from the
' current selection or from faces the user picks one at a time. SubMain finds the part and its
' component definition for each chosen face. It groups that face with its tangentially connected
' faces into cFacesColls and hands the groups to BM_StatusBarWorking. Each group takes one of two
' paths: two centroid work points on the arc edges, joined by an axis, or an axis through a sketch
' midpoint point along a parallel reference line. The new points and axes are gathered in cWPs and
' cWAx, their browser nodes are moved relative to the feature, and they are appended to the parent
' features of the patterns in OC1, with most steps run inside transactions opened on oDoc.
Imports Inventor

Friend Class SlotMidAxisWorker

#Region "Fields"

    ''' <summary>
    ''' Part document that all transactions, rebuilds and browser lookups use; GetDoc sets it for
    ''' each chosen object, and SetWorker stops when it comes back Nothing.
    ''' </summary>
    Dim oDoc As PartDocument
    ''' <summary>
    ''' Component definition that owns the features, work points and work axes; GetDoc fills it as a
    ''' side effect, and every creation call passes it, so it must be set before any creation method
    ''' runs.
    ''' </summary>
    Dim oCdef1 As PartComponentDefinition = Nothing
    Dim oTG As TransientGeometry
    ''' <summary>
    ''' Name of the feature that made the current face, read in BM_StatusBarWorking; it is appended
    ''' to the DI_WP_ and DI_WA_ names of the points and axes created for that face.
    ''' </summary>
    Dim sFirstFaceName As String = Nothing

    Dim oPWP As Object
    Dim oWPs As WorkPoint
    Dim oWAx As WorkAxis
    Dim oWPl As WorkPlane = Nothing
    ''' <summary>
    ''' Work points and axes made or found for the current face collection.
    ''' Set_cWP_cAx_cWPl_PraticalyZero empties them before each face, and AddTangentFacesToCol
    ''' copies them into the pair that later feeds the pattern parents. FindExistingWorkAxis and
    ''' BM_Sk2MidPointAssociatedEdgeExist also add axes that already existed.
    ''' </summary>
    Dim cWPs As List(Of WorkPoint) = New List(Of WorkPoint)
    Dim cWAx As List(Of WorkAxis) = New List(Of WorkAxis)
    Dim cWPl As List(Of WorkPlane) = New List(Of WorkPlane)

    ''' <summary>
    ''' OC1 holds the selected feature and each ancestor with type code 83913728 that Set_OC1 finds.
    ''' OC2 holds ancestors of other types, added once for each face with a tangent count of 3, so
    ''' the same feature can appear more than once. ResetVariables replaces both with new
    ''' collections on every pass.
    ''' </summary>
    Dim OC1 As ObjectCollection
    Dim OC2 As ObjectCollection = Nothing
    ''' <summary>
    ''' Each entry is one face plus its tangentially connected faces;
    ''' M_Set_cFacesColls_byImportedFace skips a face already held in any entry, so each tangent
    ''' chain is processed once.
    ''' </summary>
    Dim cFacesColls As List(Of FaceCollection)

    ''' <summary>
    ''' Pairs a feature with the work points and axes made for it;
    ''' Create_SetWP_ByObj_AddingFaceswithTangent clears the list first, so it holds at most one
    ''' pair at a time.
    ''' </summary>
    Dim caDrivenByWPs As List(Of Tuple(Of Object, ObjectCollection)) = New List(Of Tuple(Of Object, ObjectCollection))
    Dim bpBrowserP As BrowserPane = Nothing

    ''' <summary>
    ''' Counts, by object identity, how many times each feature has received axes;
    ''' ReorderBrowserNodes uses the count to choose the target node for new axis nodes.
    ''' </summary>
    Dim cAdded As List(Of Tuple(Of Object, Integer)) = New List(Of Tuple(Of Object, Integer))
    ''' <summary>
    ''' Browser node of the last axis moved; it is kept across calls, so a later axis for a feature
    ''' counted twice or more is placed relative to it.
    ''' </summary>
    Dim bnLastNode As BrowserNode

    ''' <summary>
    ''' Set True when the feature that created the face has type code 83920896; in that case only
    ''' the chosen face is grouped, not every face of its feature.
    ''' </summary>
    Dim bIsNotExtruded As Boolean
    Dim oSelSet As SelectSet

    ''' <summary>
    ''' Line through the two arc-pair midpoints found by GetAxisReference;
    ''' Create_WP_WA_ConstructionForUserAxis sizes the new axis to its end points, and
    ''' create_2WorkPointsAtVertexByFirstFaceName_1Edge clears it for each face.
    ''' </summary>
    Dim oLS1 As LineSegment

    Dim oArc1 As Arc3d
    Dim oArc2 As Arc3d

    ''' <summary>
    ''' Two concentric arcs of the slot profile, written by IsSlotProfilePath as a side effect of
    ''' FindProfilePath and read right after in CreateAxisOnSketchArcs.
    ''' </summary>
    Dim oSk1 As SketchArc
    Dim oSk2 As SketchArc

    Dim iCounter As Integer
    Dim dApex As Double

#End Region 'Fields

#Region "Methods"

    ''' <summary>
    ''' Entry point: a negative i does nothing, and any other value starts one run.
    ''' </summary>
    Friend Sub BM_SMA_Start(Optional ByVal i As Integer = 0, Optional ByVal oSilent As Boolean = False)
        If i < 0 Then
        Else
            SubMain()
        End If
    End Sub

    ''' <summary>
    ''' With objects already selected, each one is checked once and the selection is cleared. With
    ''' no selection, the user picks a face, it is processed, and SubMain calls itself, so picking
    ''' repeats until SelectPart returns Nothing.
    ''' </summary>
    Private Sub SubMain()

        ' State from the previous pass is emptied first, so each picked face starts with its own
        ' OC1, OC2, cFacesColls and tracking lists.
        ResetVariables()

        oSelSet = GuiFactory.f_Document_SelectSet(GuiFactory.f_Document_ActiveDocument())

        oTG = GuiFactory.f_Application_TransientGeometry()

        BM_StatusBar(" ~ BM_SMA started. ")

        Dim bHasSelection As Boolean = oSelSet.Count > 0

        If bHasSelection Then
            SetWorker()
        Else
            Dim oTmp = SelectPart()
            If oTmp Is Nothing Then Return

            SetWorker(oTmp)
        End If

        ' The rebuild runs once after all selected objects, or once after each single pick, and
        ' before the selection is cleared.
        UpdateViaGF()

        GuiFactory.f_Document_SelectSet_ClearSelection(oSelSet)
        ' The recursion forms the repeated pick loop; each call starts again with ResetVariables.
        If Not bHasSelection Then SubMain()

    End Sub

    Private Sub ResetVariables()
        ' cFacesColls has no initializer, so it is created on first use; errors during the reset
        ' are swallowed so the pass can still start.
        If cFacesColls Is Nothing Then cFacesColls = New List(Of FaceCollection)

        Try
            cFacesColls.Clear()

            OC2 = GuiFactory.f_OBJColl_Create_New_OBJColl()
            OC1 = GuiFactory.f_OBJColl_Create_New_OBJColl()

            caDrivenByWPs.Clear()
            cAdded.Clear()

        Catch
            Err.Clear()
        End Try

    End Sub

    Private Sub SetWorker()

        ' Selection set items are read by 1-based index, so the loop runs from 1 to Count.
        For i As Integer = 1 To oSelSet.Count
            Dim oObj = GuiFactory.f_Document_SelectSet_Item(oSelSet, i)
            CheckSelectedObj(oObj)
        Next

    End Sub

    Private Sub CheckSelectedObj(ByVal oObj As Object)

        Try
            ' Only objects of these type codes are passed on. The Catch keeps one bad selection from
            ' stopping the loop in SetWorker.
            If GuiFactory.f_AI_Obj_GetType(oObj) = 67119408 Or GuiFactory.f_AI_Obj_GetType(oObj) = 67119520 Then
                Dim oTmp = oObj
                SetWorker(oTmp)
            End If
        Catch
            Err.Clear()
        End Try
    End Sub

    Private Function GetDocType() As DocumentTypeEnum

        Return GuiFactory.f_Active_Doc_Type()

    End Function

    ''' <summary>
    ''' Resolves the part document that owns oObj and stores its component definition in oCdef1. In
    ''' a part, the active document is used. In an assembly, the native object of oObj is walked up
    ''' two parents to its component definition, and that definition's Document is returned. Any
    ''' other document type, or any exception, gives Nothing.
    ''' </summary>
    Private Function GetDoc(ByVal oObj As Object) As PartDocument
        Try
            Dim oDocType = GetDocType()

            Select Case oDocType
                Case DocumentTypeEnum.kPartDocumentObject
                    oCdef1 = GuiFactory.f_Document_CDEF(GuiFactory.f_Document_ActiveDocument())
                    GetDoc = GuiFactory.f_Document_ActiveDocument()
                    Exit Function

                Case DocumentTypeEnum.kAssemblyDocumentObject
                    oCdef1 = GuiFactory.f_Object_Parent(GuiFactory.f_Object_Parent(GuiFactory.f_AI_Obj_GetNativeObject(oObj)))
                    GetDoc = oCdef1.Document
                    Exit Function

                Case Else
                    GetDoc = Nothing
                    Exit Function
            End Select
        Catch
            GetDoc = Nothing
        End Try
    End Function

    Private Function SelectPart() As Object

        ' The pick uses the filter code 15877; SubMain treats a Nothing result as the end of
        ' picking.
        SelectPart = GuiFactory.f_App_CommandManager_Pick(CType(15877, SelectionFilterEnum), "Extrude")

    End Function

    ''' <summary>
    ''' Turns one object into face collections and starts axis creation for them. Type code 67119520
    ''' is unwrapped to its native face, 67119408 is used as is, and any other code exits. The
    ''' face's tangent count must be exactly 3. The feature that created the face then decides the
    ''' path: a feature passing m_bIsExtrusion goes through OC1 and OC2, and any other feature has
    ''' its faces grouped directly. A face with no creating feature is left alone.
    ''' </summary>
    Private Sub SetWorker(ByVal oObj As Object)
        If oObj Is Nothing Then Return

        oDoc = Nothing
        oDoc = GetDoc(oObj)

        If oDoc Is Nothing Then Return

        Try
            ' A missing Model pane only reports the error; ReorderBrowserNodes checks bpBrowserP
            ' for Nothing and then moves no nodes.
            bpBrowserP = GuiFactory.f_AI_Doc_GetBrowserPane(oDoc, "Model")
        Catch
            BM_StatusBar(Err.Description)
            Err.Clear()
        End Try

        Dim oFaces As Face

        If GuiFactory.f_AI_Obj_GetType(oObj) = 67119520 Then
            oFaces = GuiFactory.f_AI_Obj_GetNativeObject(oObj)
        ElseIf GuiFactory.f_AI_Obj_GetType(oObj) = 67119408 Then
            oFaces = oObj
        Else
            Exit Sub
        End If

        ' The count from GetFacesNumber(Face) must be exactly 3; for example, a count of 5 stops
        ' here with the status message.
        If Me.GetFacesNumber(oFaces) <> 3 Then
            BM_StatusBar(" ~ Error! FirstFace is NOT cylindrical, MidAxis can be created on Cylinder faced only. ")

            Exit Sub
        End If

        Dim VobjImp = f_GetCreatedByFaceFeature(oFaces)

        If VobjImp IsNot Nothing Then

            If GuiFactory.f_AI_Obj_GetType(VobjImp) = 83920896 Then
                BM_StatusBar(" ~ BM_SMA_Split not executed! Creation by Fillet is not supported ")
                bIsNotExtruded = True

            Else
                bIsNotExtruded = False

            End If

            ' For these two type codes, the feature itself goes into OC1 and Set_OC1 walks its
            ' ancestors. The faces of the features collected in OC2 are then grouped and
            ' processed, and the plain grouping below is skipped.
            If m_bIsExtrusion(VobjImp) Then
                BM_StatusBar(" BM_SMA_Split executed, Common face is Extruded ")

                OC1.Add(VobjImp)

                Set_OC1(VobjImp)

                BM_StatusBarSetWorker()
                Exit Sub

            End If

            ' Either every face of the creating feature is grouped, or, when bIsNotExtruded was
            ' set above, only the chosen face.
            If Not bIsNotExtruded Then

                For Each oFace As Face In GuiFactory.f_AI_Feat_GetFeatureFaces(VobjImp)
                    M_Set_cFacesColls_byImportedFace(oFace)
                Next
            Else
                M_Set_cFacesColls_byImportedFace(oFaces)
            End If

            BM_StatusBarWorking()

        End If

    End Sub

    ''' <summary>
    ''' A Nothing face gives Nothing without calling GuiFactory.
    ''' </summary>
    Private Function f_GetCreatedByFaceFeature(obj As Face) As Object

        If obj Is Nothing Then
            Return Nothing
        End If

        Return GuiFactory.f_Face_CreatedByFeature(obj)

    End Function

    ''' <summary>
    ''' True for the two type codes that AddTangentFacesToTuple also casts to
    ''' RectangularPatternFeature and CircularPatternFeature.
    ''' </summary>
    Private Function m_bIsExtrusion(ByVal obj As Object) As Boolean

        If GuiFactory.f_AI_Obj_GetType(obj) = 83913728 Or
            GuiFactory.f_AI_Obj_GetType(obj) = 83909632 Then

            m_bIsExtrusion = True
        Else
            m_bIsExtrusion = False
        End If

    End Function

    ''' <summary>
    ''' Walks the parent features of obj recursively. A parent with type code 83913728 joins OC1,
    ''' and its own parents are walked in turn. Any other parent is added to OC2 once for each of
    ''' its faces with a tangent count of 3; for example, a parent with two such faces appears twice
    ''' in OC2. An error while reading a parent's faces skips the rest of that parent.
    ''' </summary>
    Private Sub Set_OC1(ByVal obj As Object)

        For Each oFeat In GuiFactory.f_Feature_ParentFeatures(obj)

            Dim Vfeat = GuiFactory.f_AI_Obj_GetType(oFeat)

            If Vfeat = 83913728 Then
                OC1.Add(oFeat)

                Set_OC1(oFeat)

            Else

                Try
                    For Each oFace As Face In GuiFactory.f_AI_Feat_GetFeatureFaces(oFeat)
                        If Me.GetFacesNumber(oFace) = 3 Then
                            OC2.Add(oFeat)
                        End If
                    Next
                Catch
                    Err.Clear()
                End Try

            End If

        Next

    End Sub

    Private Sub BM_StatusBarSetWorker()

        m_BNodeFaceMS()

        BM_StatusBarWorking()

    End Sub

    ''' <summary>
    ''' Groups every face of every feature in OC2; a feature listed twice adds no extra collections,
    ''' because faces already held are skipped.
    ''' </summary>
    Private Sub m_BNodeFaceMS()

        BM_StatusBar(" ~ Start Work on OC1, cycling on every FeatureObject to find the right Face ")

        For Each oFeatObj In OC2

            For Each oFace As Face In GuiFactory.f_AI_Feat_GetFeatureFaces(oFeatObj)
                M_Set_cFacesColls_byImportedFace(oFace)
            Next

        Next

    End Sub

    ''' <summary>
    ''' Handles one face collection at a time. The first face of each collection is matched to a
    ''' face of its creating feature, and that face's tangent faces are gathered. Once an axis is
    ''' made, the feature is counted and its axis nodes are moved in the browser. The new points and
    ''' axes are then stored with the feature, and each OC1 pattern whose parents include that
    ''' feature receives them before the document is updated.
    ''' </summary>
    Private Sub BM_StatusBarWorking()

        Dim oFace As Face = Nothing
        Dim iColl As Integer
        Dim oTangentColl As FaceCollection = Nothing

        For Each oFaceColl As FaceCollection In cFacesColls

            Dim oFeature As Object
            Dim iIndex As Integer

            iColl += 1
            ' The status text is a looked-up string followed by the 1-based number of the
            ' collection.
            BM_StatusBar(StringLookup.GetString(-703966183) & iColl)

            oFeature = Nothing

            ' Every path through this body ends in Exit For, so only the first face of the
            ' collection is handled here.
            For Each oCollFace As Face In oFaceColl
                Try
                    Dim oCreatedBy = f_GetCreatedByFaceFeature(oCollFace)
                    oFace = GetCorrespondingFaceByFaceName(oCreatedBy, oCollFace)
                    oFeature = f_GetCreatedByFaceFeature(oFace)
                    oTangentColl = GuiFactory.f_Application_TransientObjects_CreateFaceCollection()
                    AddFaceAndTangentsToColl(oFace, oTangentColl)
                    ' The name comes from the feature found for the matching face, not from the
                    ' face itself, and becomes the suffix of the created points and axes.
                    sFirstFaceName = m_sGetNameFromImpFace(oFeature)
                Catch
                    oFeature = Nothing
                    Exit For
                End Try

                ' The lists are cleared just before creation, so cWAx holds only what this face
                ' produces. An existing axis found by FindExistingWorkAxis or
                ' BM_Sk2MidPointAssociatedEdgeExist also stays in cWAx when creation then returns
                ' False, and it is passed to the pattern step below.
                Set_cWP_cAx_cWPl_PraticalyZero()

                ' On False, the feature is neither counted nor moved in the browser.
                If Not CreateMidAxisForFace(oFace, oTangentColl, oFeature) Then Exit For

                AddToAddedList(oFeature)
                ReorderBrowserNodes(oFeature)
                Exit For
            Next

            ' Runs whether or not an axis was made, so the stored pair may carry an empty set.
            Create_SetWP_ByObj_AddingFaceswithTangent(oFeature)

            ' OC1 is walked from its last item to its first; each pattern whose parents include
            ' oFeature receives the type-83891200 items of the stored set.
            For iIndex = OC1.Count To 1 Step -1
                BM_StatusBar(" ~ Start WorkOn Specific OC1 [= Known Created by Feat. WP], cycling on every FeatureObject")
                Dim oItem = OC1.Item(iIndex)
                SetWPFor_FeatFace_ByParents(oItem, oFeature)
            Next

            GuiFactory.f_Document_UpdateDocument(oDoc)
        Next

    End Sub

    ''' <summary>
    ''' Fills oFaceColl with oFace followed by its tangent faces; the caller passes a new empty
    ''' collection each time.
    ''' </summary>
    Private Sub AddFaceAndTangentsToColl(ByVal oFace As Face, ByVal oFaceColl As FaceCollection)

        oFaceColl.Add(oFace)

        For Each oFceTgnt As Face In GuiFactory.f_AI_Feat_GetFaceTangentFaces(oFace)
            oFaceColl.Add(oFceTgnt)
        Next

    End Sub

    ''' <summary>
    ''' Finds oFeatObj among all features of oCdef1 by identity and returns its face whose internal
    ''' name and transient key both equal those of VFirstFaceName. If no face matches, the last face
    ''' of that feature is returned: with five faces and no match, oInt reaches 5 on the fifth face
    ''' and that face comes back. If the feature is not found, the result is Nothing.
    ''' </summary>
    Private Function GetCorrespondingFaceByFaceName(ByVal oFeatObj As Object, ByVal VFirstFaceName As Face) As Face

        Dim oFeatPDF = GuiFactory.f_AI_Feat_GetFeatures(oCdef1)

        Dim oInt As Integer

        For Each Feat In oFeatPDF

            If Feat Is oFeatObj Then
                For Each oFace As Face In GuiFactory.f_AI_Feat_GetFeatureFaces(Feat)

                    oInt += 1

                    If GuiFactory.f_AI_Feat_GetFaceInternalName(oFace) = GuiFactory.f_AI_Feat_GetFaceInternalName(VFirstFaceName) And
                            GuiFactory.f_AI_Feat_GetFaceTransientKey(oFace) = GuiFactory.f_AI_Feat_GetFaceTransientKey(VFirstFaceName) Then
                        GetCorrespondingFaceByFaceName = oFace
                        Exit Function

                    ElseIf oInt = GuiFactory.f_AI_Feat_GetFeatureFaces(Feat).Count Then

                        GetCorrespondingFaceByFaceName = oFace
                        Exit Function

                    End If

                Next
            End If

        Next

        GetCorrespondingFaceByFaceName = Nothing

    End Function

    ''' <summary>
    ''' Replaces the single stored pair with oObj and a new collection holding the current work
    ''' points followed by the current work axes.
    ''' </summary>
    Private Sub Create_SetWP_ByObj_AddingFaceswithTangent(ByVal oObj As Object)

        caDrivenByWPs.Clear()

        Dim oObjCollTangentFaces As ObjectCollection = GuiFactory.f_OBJColl_Create_New_OBJColl()

        AddTangentFacesToCol(oObjCollTangentFaces)

        Dim oTuple = Tuple.Create(Of Object, ObjectCollection)(oObj, oObjCollTangentFaces)

        Me.caDrivenByWPs.Add(oTuple)

    End Sub

    Private Sub AddTangentFacesToCol(ByVal oObjColl As ObjectCollection)

        For Each ocWP_item As WorkPoint In cWPs
            oObjColl.Add(ocWP_item)
        Next

        For Each ocWA_item As WorkAxis In cWAx
            oObjColl.Add(ocWA_item)
        Next

    End Sub

    ''' <summary>
    ''' Looks for a parent of the pattern ofeature that is the same object as oObjFace. For the
    ''' first one found, the stored pair keyed by it is located and its items are appended to the
    ''' pattern's parents, and then the method stops.
    ''' </summary>
    Private Sub SetWPFor_FeatFace_ByParents(ByVal ofeature As Object, ByVal oObjFace As Object)

        For Each oFeat In GuiFactory.f_Feature_ParentFeatures(ofeature)
            If oFeat Is oObjFace Then
                For Each otuple In caDrivenByWPs
                    If otuple.Item1 Is oFeat Then
                        AddTangentFacesToTuple(ofeature, otuple)
                        Exit Sub
                    End If
                Next
            End If
        Next
    End Sub

    Private Sub Set_cWP_cAx_cWPl_PraticalyZero()

        cWPs.Clear()
        cWAx.Clear()
        cWPl.Clear()

    End Sub

    ''' <summary>
    ''' Chooses the creation path by counting, over the face and its tangent faces, those with a
    ''' given surface type code. Exactly two of type 5890 selects the centroid path; otherwise,
    ''' exactly four of type 5891 or four of type 5893 selects the sketch-arc path. For example,
    ''' types 5890, 5891, 5891 and 5890 count 2 for 5890 and take the centroid path. Any other mix,
    ''' or a failed path, returns False.
    ''' </summary>
    Private Function CreateMidAxisForFace(ByVal oFace As Face, ByVal oFaceColl As FaceCollection, ByVal oFeature As Object) As Boolean

        If GetFacesNumber(oFace, CType(5890, SurfaceTypeEnum)) = 2 Then
            BM_StatusBar(StringLookup.GetString(-703966164))
            If CreateAxisOnSlotFaces(oFaceColl) Then Return True

        ElseIf GetFacesNumber(oFace, CType(5891, SurfaceTypeEnum)) = 4 Or GetFacesNumber(oFace, CType(5893, SurfaceTypeEnum)) = 4 Then
            BM_StatusBar(StringLookup.GetString(-703965998))
            If create_2WorkPointsAtVertexByFirstFaceName_1Edge(oFeature, oFaceColl) Then Return True

        End If

        Return False

    End Function

    ''' <summary>
    ''' Moves the browser nodes of the axes in cWAx inside one transaction. For a feature counted
    ''' once in cAdded, each axis node is reordered against the feature's node. From the second
    ''' count on, each axis node is reordered against bnLastNode. bnLastNode follows every node
    ''' moved, and with no pane, feature node or cAdded entry, nothing moves.
    ''' </summary>
    Private Sub ReorderBrowserNodes(ByVal oFeature As Object)

        BM_StatusBar(StringLookup.GetString(-703965963))

        Dim oNode As BrowserNode
        Dim oFeatNode As BrowserNode
        Dim oAdded As Tuple(Of Object, Integer)
        Dim oTrans As Transaction = f_StartTransaction(StringLookup.GetString(-703966059))
        Dim oAx As WorkAxis

        If bpBrowserP IsNot Nothing Then
            oFeatNode = GetBrowserNode(oFeature)
            If oFeatNode IsNot Nothing Then
                oAdded = GetAddedTuple(oFeature)
                If oAdded IsNot Nothing Then

                    For Each oAx In cWAx
                        oNode = GetBrowserNode(oAx)
                        If oAdded.Item2 < 2 Then
                            ReorderNode(oFeatNode, oNode)
                        Else
                            ReorderNode(bnLastNode, oNode)
                        End If
                        bnLastNode = oNode
                    Next

                End If
            End If
        End If

        CloseTransaction(oTrans)

    End Sub

    ''' <summary>
    ''' GuiFactory is asked for the node first; only when that call throws are the top node's direct
    ''' children scanned for one whose native object is oObj.
    ''' </summary>
    Private Function GetBrowserNode(ByVal oObj As Object) As BrowserNode

        Try
            Return GuiFactory.f_BNodes_GetBrowserNodeFromObject(bpBrowserP, oObj)
        Catch
            BM_StatusBar(Err.Description)
            Err.Clear()
        End Try

        For Each oChild As BrowserNode In GuiFactory.f_AI_Browser_GetChildNodes(GuiFactory.f_BNodes_TopNode(bpBrowserP))
            If GuiFactory.f_AI_Obj_GetNativeObject(oChild) Is oObj Then
                Return oChild
            End If
        Next

        Return Nothing

    End Function

    Private Function GetBrowserNodeByOffset(ByVal oObj As Object, ByVal iOffset As Integer) As BrowserNode

        Dim oPartNode As BrowserNode
        Dim bFound As Boolean = False

        oPartNode = Nothing

        For Each oPartNode In bpBrowserP.TopNode.BrowserNodes
            If oPartNode.NativeObject Is oCdef1 Then
                Exit For
            End If
        Next

        For Each oChild As BrowserNode In oPartNode.BrowserNodes
            If Not bFound Then
                Try
                    If oChild.NativeObject Is oObj Then
                        bFound = True
                        iOffset -= 1
                    Else
                        iOffset -= 1
                        If iOffset = 0 Then
                            Return oChild
                        End If
                    End If
                Catch
                    Err.Clear()
                End Try
            End If
        Next

        Return Nothing

    End Function

    ''' <summary>
    ''' Returns the cAdded entry whose feature is oObj by identity, or Nothing.
    ''' </summary>
    Private Function GetAddedTuple(ByVal oObj As Object) As Tuple(Of Object, Integer)

        For Each oItem In cAdded
            If oItem.Item1 Is oObj Then
                Return oItem
            End If
        Next

        Return Nothing

    End Function

    Private Sub ReorderNode(ByVal oNode As BrowserNode, ByVal oTargetNode As BrowserNode)

        Try
            GuiFactory.S_BNodes_Reorder_BNode(bpBrowserP, oNode, False, oTargetNode, Nothing)
        Catch
            BM_StatusBar(Err.Description)
            Err.Clear()
        End Try

    End Sub

    ''' <summary>
    ''' Starts a feature at count 1 or raises its count by one. Tuples cannot be changed, so
    ''' IncrementAdded removes the old entry at its index and appends a new one; for example,
    ''' [(A,1),(B,1)] with A added again becomes [(B,1),(A,2)]. iIdx counts the entries passed
    ''' before the match, so RemoveAt removes the right one.
    ''' </summary>
    Private Sub AddToAddedList(ByVal oObj As Object)

        Dim iIdx As Integer
        Dim oNew = Tuple.Create(Of Object, Integer)(oObj, 1)
        Dim bFound As Boolean = False

        For Each oItem In cAdded
            If oItem.Item1 Is oNew.Item1 Then
                IncrementAdded(iIdx, oItem)
                bFound = True
                Exit For
            End If
            iIdx += 1
        Next

        If Not bFound Then
            cAdded.Add(oNew)
        End If

    End Sub

    Private Sub IncrementAdded(ByVal iIdx As Integer, ByVal oItem As Tuple(Of Object, Integer))

        Dim oNew = Tuple.Create(Of Object, Integer)(oItem.Item1, oItem.Item2 + 1)

        Try
            cAdded.RemoveAt(iIdx)
        Catch
            Err.Clear()
        End Try

        cAdded.Add(oNew)

    End Sub

    ''' <summary>
    ''' Builds a collection of the face and its tangent faces. It keeps the collection only when the
    ''' face is not already in a stored one, so a face reached again through the same chain adds
    ''' nothing.
    ''' </summary>
    Private Sub M_Set_cFacesColls_byImportedFace(ByVal oImpFace As Face)

        Dim oFacesColl As FaceCollection = GuiFactory.f_Application_TransientObjects_CreateFaceCollection()
        oFacesColl.Clear()
        oFacesColl.Add(oImpFace)

        For Each oFceTgnt As Face In GuiFactory.f_AI_Feat_GetFaceTangentFaces(oImpFace)

            oFacesColl.Add(oFceTgnt)

        Next

        If Not IsFaceFromTangentFaces(oFacesColl, oImpFace) Then
            Me.cFacesColls.Add(oFacesColl)
        End If

    End Sub

    ''' <summary>
    ''' Tests oFace by identity against every face of every stored collection.
    ''' </summary>
    Private Function IsFaceFromTangentFaces(ByVal oFaceColl As FaceCollection, ByVal oFace As Face) As Boolean

        For Each oColl As FaceCollection In cFacesColls
            For Each oItem As Face In oColl
                If oItem Is oFace Then
                    Return True
                End If
            Next
        Next

        Return False

    End Function

    ''' <summary>
    ''' Takes the first face of type 5891 or 5893 from the collection. When a matching work axis
    ''' already exists, it returns False with a status message, and that axis is still added to
    ''' cWAx. Otherwise it creates two centroid work points and an axis through them.
    ''' </summary>
    Private Function CreateAxisOnSlotFaces(ByVal oFaceColl As FaceCollection) As Boolean

        Dim oSurfType As SurfaceTypeEnum
        Dim oFace As Face = Nothing

        For Each oFace In oFaceColl
            If GuiFactory.f_AI_Feat_GetFaceSurfaceType(oFace) = 5891 Or GuiFactory.f_AI_Feat_GetFaceSurfaceType(oFace) = 5893 Then
                oSurfType = GuiFactory.f_AI_Feat_GetFaceSurfaceType(oFace)
                Exit For
            End If
        Next

        If oFace IsNot Nothing Then

            If OC1.Count > 0 Then
                If FindExistingWorkAxis(oFace, oSurfType, True) Then
                    BM_StatusBar(StringLookup.GetString(-703966078))
                    Return False
                End If
            ElseIf FindExistingWorkAxis(oFace, oSurfType, True) Then
                BM_StatusBar(StringLookup.GetString(-703966078))
                Return False
            End If

            If Not CreateAxisByCentroids(oFace) Then
                BM_StatusBar(StringLookup.GetString(-703966047))
                Return False
            Else
                BM_StatusBar(StringLookup.GetString(-703965882))
                Return True
            End If

        End If

        Return False

    End Function

    ''' <summary>
    ''' Searches the part's work axes for one with definition type 12547, skipping pattern elements,
    ''' coordinate-system axes and construction axes. The axis must be driven by a centroid work
    ''' point on an arc edge of oFace, or on edges tangent to that arc. The first match is added to
    ''' cWAx when bAddToList is True, and True is returned either way. An axis whose checks throw is
    ''' reported and skipped.
    ''' </summary>
    Private Function FindExistingWorkAxis(ByVal oFace As Face, ByVal oSurfType As SurfaceTypeEnum, ByVal bAddToList As Boolean) As Boolean

        For Each oAx As WorkAxis In GuiFactory.f_AI_Feat_GetWorkAxes(oCdef1)

            If Not GuiFactory.f_AI_Feat_IsWorkAxisPatternElement(oAx) AndAlso
                    Not GuiFactory.f_AI_Feat_IsWorkAxisCoordSysElement(oAx) AndAlso
                    Not GuiFactory.f_AI_Feat_IsWorkAxisConstruction(oAx) Then
                Try
                    If GuiFactory.f_AI_Feat_GetWorkAxisDefinitionType(oAx) = 12547 Then

                        Dim oWP As WorkPoint = GetDrivingWorkPoint(oAx)
                        If oWP Is Nothing Then Continue For

                        If IsWorkPointOnFaceArc(oFace, oSurfType, oWP) Then
                            If bAddToList Then
                                cWAx.Add(oAx)
                                Return True
                            End If
                            Return True
                        End If

                    End If
                Catch
                    BM_StatusBar(Err.Description)
                    Err.Clear()
                End Try
            End If

        Next

        Return False

    End Function

    ''' <summary>
    ''' Returns the first object driving the axis that has type code 83893504, or Nothing.
    ''' </summary>
    Private Function GetDrivingWorkPoint(ByVal oAx As WorkAxis) As WorkPoint

        For Each oItem In GuiFactory.f_AI_Feat_GetWorkAxisDrivenBy(oAx)
            If GuiFactory.f_AI_Obj_GetType(oItem) = 83893504 Then
                Return oItem
            End If
        Next

        Return Nothing

    End Function

    ''' <summary>
    ''' Takes each edge of geometry type 5125 while the face has oSurfType. The edge and its
    ''' tangentially connected edges are collected, and the method checks whether oWP is a centroid
    ''' of any of them.
    ''' </summary>
    Private Function IsWorkPointOnFaceArc(ByVal oFace As Face, ByVal oSurfType As SurfaceTypeEnum, ByVal oWP As WorkPoint) As Boolean

        For Each oEdge As Edge In GuiFactory.f_Face_Edges(oFace)

            Dim oEC As EdgeCollection

            If GuiFactory.f_AI_Feat_GetEdgeGeometryType(oEdge) = 5125 AndAlso GuiFactory.f_AI_Feat_GetFaceSurfaceType(oFace) = oSurfType Then

                oEC = GuiFactory.f_EdgeCollecction_CreateEColl()
                oEC.Clear()
                oEC.Add(oEdge)

                For Each oTgEdge As Edge In GuiFactory.f_Edges_Edge_TangentiallyConnectedEdges(oEdge)
                    oEC.Add(oTgEdge)
                Next

                If IsWorkPointOnEdges(oWP, oEC) Then
                    Return True
                End If

            End If

        Next

        Return False

    End Function

    ''' <summary>
    ''' Creates a hidden work point at the centroid of each arc edge (type 5125) of the face, taken
    ''' together with its tangent chain. A work axis is then made through the first two points and
    ''' sized between them. The array has two slots, so a third arc edge makes the assignment to
    ''' aWPs(2) throw, and the Catch returns False. A missing point also returns False before any
    ''' axis is made.
    ''' </summary>
    Private Function CreateAxisByCentroids(ByVal oFace As Face) As Boolean

        Dim iIdx As Integer
        Dim aWPs(1) As WorkPoint
        Dim oTrans As Transaction
        Dim oAx As WorkAxis

        For Each oEdge As Edge In GuiFactory.f_Face_Edges(oFace)

            If GuiFactory.f_AI_Feat_GetEdgeGeometryType(oEdge) = 5125 Then

                Try
                    aWPs(iIdx) = m_CreateWorkPointAtCentroid(GuiFactory.f_Edges_Edge_TangentiallyConnectedEdges(oEdge), oEdge, sFirstFaceName)

                    If aWPs(iIdx) Is Nothing Then
                        Return False
                    End If

                    RenameWorkPoint(aWPs(iIdx), sFirstFaceName)
                    cWPs.Add(aWPs(iIdx))
                Catch
                    Err.Clear()
                    Return False
                End Try

                iIdx += 1

            End If

        Next

        ' Axis creation and axis sizing run in separate transactions, and the size is set only
        ' once the axis exists.
        oTrans = f_StartTransaction(StringLookup.GetString(-703965922))
        oAx = m_CreateWorkAxisOfTwoPoint(aWPs(0), aWPs(1))
        CloseTransaction(oTrans)

        If oAx Is Nothing Then
            Return False
        Else
            oTrans = Nothing
            oTrans = f_StartTransaction(StringLookup.GetString(-703965944))
            GuiFactory.f_AI_Feat_SetWorkAxisSize(oAx, GuiFactory.f_AI_Feat_GetWorkPointPoint(aWPs(0)), GuiFactory.f_AI_Feat_GetWorkPointPoint(aWPs(1)))
            CloseTransaction(oTrans)

            ' The axis name reuses sFirstFaceName, so its suffix matches the two work points.
            RenameWorkAxis(oAx, sFirstFaceName)
            cWAx.Add(oAx)
            Return True
        End If

    End Function

    ''' <summary>
    ''' oEdge is added to the collection of its tangentially connected edges, so the centroid covers
    ''' the arc and its tangent chain together.
    ''' </summary>
    Private Function m_CreateWorkPointAtCentroid(ByVal oEC As EdgeCollection, ByVal oEdge As Edge, ByVal oName As String) As WorkPoint

        oEC.Add(oEdge)

        Dim oTrans As Transaction = f_StartTransaction(" Create  WorkPoint ")

        Dim oWP As WorkPoint = GuiFactory.f_AI_Feat_AddWorkPointAtCentroid(oCdef1, oEC, False)

        CloseTransaction(oTrans)

        m_CreateWorkPointAtCentroid = oWP

    End Function

    ''' <summary>
    ''' Hides the point and renames it to DI_WP_ plus oName through GuiFactory.
    ''' </summary>
    Private Sub RenameWorkPoint(ByVal oWP As WorkPoint, ByVal oName As String)

        GuiFactory.f_AI_Feat_SetWorkPointVisible(oWP, False)

        GuiFactory.f_Object_Rename(oWP, ("DI_WP_" & oName), True, 2000)

    End Sub

    Private Sub RenameWorkPoint(ByVal oEC As EdgeCollection, ByVal oName As String)

        oWPs = Nothing

        oWPs = oCdef1.WorkPoints.AddAtCentroid(oEC, False)
        oWPs.Visible = False
        Try
            oWPs.Name = ("DI_WP_" & oName)
        Catch
            Err.Clear()
        End Try
    End Sub

    ''' <summary>
    ''' A Nothing result here makes CreateAxisByCentroids return False.
    ''' </summary>
    Private Function m_CreateWorkAxisOfTwoPoint(ByVal oWP1 As WorkPoint, ByVal oWP2 As WorkPoint) As WorkAxis
        Return GuiFactory.f_AI_Feat_AddWorkAxisByTwoPoints(oCdef1, oWP1, oWP2, False)

    End Function

    Private Sub RenameWorkAxis(ByVal oAx As WorkAxis, ByVal oName As String)
        GuiFactory.f_Object_Rename(oAx, ("DI_WA_" & oName), True, 2000)
    End Sub

    Private Function m_sGetNameFromImpFace(ByVal obj As Object) As String
        Return GuiFactory.f_AI_Obj_GetName(obj)
    End Function

    ''' <summary>
    ''' Makes a work plane from the first two distinct faces of type 5890 in the collection, then
    ''' hides it and names it DI_WPl_ plus oName; on an error the result stays Nothing.
    ''' </summary>
    Private Function CreateWP_OnMiddlePlaneByImportedFaces(ByVal oFaceColl As FaceCollection, ByVal oName As String) As WorkPlane
        Dim [oF](1) As Face

        [oF](0) = GetFaceFromFaceColl(oFaceColl)
        [oF](1) = GetFaceFromFaceColl(oFaceColl, [oF](0))

        Try
            Dim wpTmp As WorkPlane = GuiFactory.f_AI_Feat_AddWorkPlaneByTwoPlanes(oCdef1, [oF](0), [oF](1))

            RenameWorkPlane(wpTmp, oName)

            CreateWP_OnMiddlePlaneByImportedFaces = wpTmp
        Catch
        End Try

    End Function

    Private Sub RenameWorkPlane(ByVal oWp As WorkPlane, ByVal oName As String)

        GuiFactory.f_AI_Feat_SetWorkPlaneVisible(oWp, False)
        GuiFactory.f_Object_Rename(oWp, ("DI_WPl_" & oName), True, 2000)
    End Sub

    ''' <summary>
    ''' Returns the first face of type 5890 that is not [oF]; with no such face, the function
    ''' returns Nothing.
    ''' </summary>
    Private Function GetFaceFromFaceColl(ByVal oFaceColl As FaceCollection, Optional ByVal [oF] As Face = Nothing) As Face

        For Each oItem As Face In oFaceColl

            If GuiFactory.f_AI_Feat_GetFaceSurfaceType(oItem) = 5890 And Not oItem Is [oF] Then

                GetFaceFromFaceColl = oItem
                Exit Function

            End If
        Next

    End Function

    ''' <summary>
    ''' Uses the first face in the collection for which GetAxisReference finds a reference, passing
    ''' it to CreateAxisOnSketchArcs. The result stays False when no reference is found or when that
    ''' call fails.
    ''' </summary>
    Private Function create_2WorkPointsAtVertexByFirstFaceName_1Edge(ByVal oFeature As Object, ByVal oFaceColl As FaceCollection) As Boolean

        Dim oObje As Object = Nothing
        Dim oEge As Face = Nothing

        oLS1 = Nothing

        For Each oEge In oFaceColl

            oObje = GetAxisReference(oEge, oFeature)

            If oObje IsNot Nothing Then
                GuiFactory.f_AI_Feat_GetFaceSurfaceType(oEge)
                Exit For
            End If

        Next

        If oObje Is Nothing Then
            create_2WorkPointsAtVertexByFirstFaceName_1Edge = False
        ElseIf CreateAxisOnSketchArcs(oEge, oFeature, oObje) Then
            create_2WorkPointsAtVertexByFirstFaceName_1Edge = True
        End If

    End Function

    ''' <summary>
    ''' Builds the reference direction for the new axis. Each arc edge (type 5125) of the face must
    ''' have a tangent arc edge with the same center, and the midpoint between each pair is
    ''' recorded. One arc without a partner ends the search with Nothing. With two or more
    ''' midpoints, a line through the first two is stored in oLS1; a parallel coordinate-system axis
    ''' is preferred, and otherwise a parallel linear edge from FindParallelEdge is returned.
    ''' </summary>
    Private Function GetAxisReference(ByVal oFace As Face, ByVal oFeature As Object) As Object

        Dim aPoints As List(Of Inventor.Point) = New List(Of Inventor.Point)
        Dim oRef As Object

        For Each oEdge As Edge In GuiFactory.f_Face_Edges(oFace)

            If GuiFactory.f_AI_Feat_GetEdgeGeometryType(oEdge) = 5125 Then

                Dim oArcEdge As Edge = oEdge
                Dim oOtherEdge As Edge = GuiFactory.f_AI_Feat_TangentArcEdgeSameCenter(GuiFactory.f_Edge_Geometry(oArcEdge), oEdge)

                If oOtherEdge IsNot Nothing Then
                    aPoints.Add(GuiFactory.f_AI_Feat_MidPointBetween2Edges(oArcEdge, oOtherEdge))
                Else
                    Return Nothing
                End If

            End If

        Next

        If aPoints.Count < 2 Then Return Nothing

        oLS1 = GuiFactory.f_AI_Geo_CreateLineSegment(aPoints(0), aPoints(1))

        oRef = FindParallelCoordSysAxis(oLS1)

        If oRef IsNot Nothing Then
            Return oRef
        Else
            oRef = FindParallelEdge(oLS1, oFeature)
            If oRef IsNot Nothing Then
                Return oRef
            End If
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Finds the slot profile behind the face, which sets oSk1 and oSk2, and then a third arc in
    ''' the same sketch with the same center point. A sketch point with a midpoint constraint on
    ''' that arc is reused, or a new one is added. If a work axis is already driven by the reused
    ''' point, nothing is created. Otherwise the new axis uses oRef as its line and the sketch point
    ''' as its point.
    ''' </summary>
    Private Function CreateAxisOnSketchArcs(ByVal oFace As Face, ByVal oFeature As Object, ByVal oRef As Object) As Boolean

        oArc1 = Nothing
        oArc2 = Nothing

        If FindProfilePath(oFeature, oFace) Is Nothing Then
            BM_StatusBar(StringLookup.GetString(-703965703))
            Return False
        ElseIf oSk1 Is Nothing Or oSk2 Is Nothing Then
            Return False
        End If

        oArc1 = GuiFactory.f_AI_Sk_GetArcGeometry3d(oSk1)
        oArc2 = GuiFactory.f_AI_Sk_GetArcGeometry3d(oSk2)

        Dim oOtherArc As SketchArc
        Dim oSk2Middle As SketchPoint
        Dim oPlanarSketch As PlanarSketch

        Try
            oPlanarSketch = GuiFactory.f_Object_Parent(oSk1)
        Catch
            Err.Clear()
            BM_StatusBar("BM_SMA_Split: Err01 -> Cannot parent Planar sketch for Arc Sk1: ")
            Return False
        End Try

        ' The third arc must share oSk1's center point object and be neither oSk1 nor oSk2;
        ' without it, no midpoint point can be placed.
        oOtherArc = BM_GetAnotherSk2Archs(oPlanarSketch, oSk1, oSk2)
        If oOtherArc Is Nothing Then
            Return False
        End If

        Dim oBMPoint3 As Point2d = GuiFactory.f_AI_Sk_GetArcGeometry2d(oOtherArc).Center

        oSk2Middle = BM_GetMidPointOfSketchArc(oPlanarSketch, oOtherArc)

        If oSk2Middle IsNot Nothing Then

            If BM_Sk2MidPointAssociatedEdgeExist(oSk2Middle) Then

                BM_StatusBar(" ~ Axis on CONVEX SLOT or BSf already  exist! (WorkAxis + WP + MidPointSk2) ")

                Return False

            End If

        Else
            ' The new point starts at the arc's center coordinates, and the midpoint constraint
            ' added in BM_AddMidPointToSketchArc ties it to the arc.
            oSk2Middle = BM_AddMidPointToSketchArc(oPlanarSketch, oOtherArc, oBMPoint3)
        End If

        If Create_WP_WA_ConstructionForUserAxis(oRef, oSk2Middle) Then
            BM_StatusBar(StringLookup.GetString(-703965882))
            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' Adds a sketch point at a copy of oCenter's coordinates and a midpoint constraint between
    ''' that point and oArc, all in one transaction.
    ''' </summary>
    Private Function BM_AddMidPointToSketchArc(ByVal oSketch As PlanarSketch, ByVal oArc As SketchArc, ByVal oCenter As Point2d) As SketchPoint

        Dim oTrans As Transaction = f_StartTransaction(StringLookup.GetString(-703965786))

        Dim oPt As Point2d = GuiFactory.f_Points_CreatePoint2D(oCenter.X, oCenter.Y)

        Dim oSkPoint As SketchPoint = GuiFactory.f_AI_Sk_AddPoint(oSketch, oPt, False)

        GuiFactory.f_AI_Sk_AddMidPointToArc(oSketch, oSkPoint, oArc)

        CloseTransaction(oTrans)

        Return oSkPoint

    End Function

    ''' <summary>
    ''' Scans the sketch points that are not hole centers for a constraint with type code 83902720
    ''' whose arc is oArc by identity; constraints whose arc lookup throws are skipped.
    ''' </summary>
    Private Function BM_GetMidPointOfSketchArc(ByVal oSketch As PlanarSketch, ByVal oArc As SketchArc) As SketchPoint

        For Each oPoint As SketchPoint In GuiFactory.f_AI_Sk_GetSketchPointsColl(oSketch)

            If Not GuiFactory.f_AI_Sk_IsPointHoleCenter(oPoint) Then

                For Each oConstr In GuiFactory.f_AI_Sk_GetPointConstraints(oPoint)

                    If GuiFactory.f_AI_Obj_GetType(oConstr) = 83902720 Then
                        Try
                            If GuiFactory.f_AI_Sk_GetMidpointConstraintArc(oConstr) Is oArc Then
                                Return oPoint
                            End If
                        Catch
                            Err.Clear()
                        End Try
                    End If

                Next

            End If

        Next

        Return Nothing

    End Function

    ''' <summary>
    ''' Looks for a non-coordinate-system work axis with definition type 12554 that is driven by
    ''' oSkPoint itself (type code 83896576, not a hole center). When one is found, it joins cWAx
    ''' and True is returned, so the existing axis still reaches the pattern step.
    ''' </summary>
    Private Function BM_Sk2MidPointAssociatedEdgeExist(ByVal oSkPoint As SketchPoint) As Boolean

        For Each oAx As WorkAxis In GuiFactory.f_AI_Feat_GetWorkAxes(oCdef1)

            If Not GuiFactory.f_AI_Feat_IsWorkAxisCoordSysElement(oAx) Then
                Try
                    If GuiFactory.f_AI_Feat_GetWorkAxisDefinitionType(oAx) = 12554 Then

                        For Each oItem In GuiFactory.f_AI_Feat_GetWorkAxisDrivenBy(oAx)
                            If GuiFactory.f_AI_Obj_GetType(oItem) = 83896576 AndAlso
                                    Not GuiFactory.f_AI_Sk_IsPointHoleCenter(oItem) AndAlso
                                    oSkPoint Is oItem Then
                                cWAx.Add(oAx)
                                Return True
                            End If
                        Next

                    End If
                Catch
                    BM_StatusBar(Err.Description)
                    Err.Clear()
                End Try
            End If

        Next

        Return False

    End Function

    ''' <summary>
    ''' Returns the first profile path of the feature that IsSlotProfilePath accepts for the face; a
    ''' profile that can't be read gives a status message and Nothing.
    ''' </summary>
    Private Function FindProfilePath(ByVal oFeature As Object, ByVal oFace As Face) As ProfilePath

        Try
            For Each oPath As ProfilePath In GuiFactory.f_AI_Feat_GetFeatureProfile(oFeature)
                If IsSlotProfilePath(oPath, oFace) Then
                    Return oPath
                End If
            Next
        Catch
            Err.Clear()
            BM_StatusBar(StringLookup.GetString(-703964589))
            Return Nothing
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Accepts only paths with exactly four entities. For each index, oSk1 and oSk2 are cleared,
    ''' then an arc entity (curve type 5253) and another entity with the same center point are
    ''' looked for, and the first such pair ends the loop. The pair counts only if oSk1's 3D arc
    ''' lies on the face or its tangent faces. Because the fields are cleared on every round, a path
    ''' without a pair leaves oSk2 Nothing and gives False.
    ''' </summary>
    Private Function IsSlotProfilePath(ByVal oPath As ProfilePath, ByVal oFace As Face) As Boolean

        Dim bResult As Boolean

        If GuiFactory.f_AI_Sk_ProfilePathCount(oPath) <> 4 Then
            bResult = False
        Else
            For i As Integer = 1 To GuiFactory.f_AI_Sk_ProfilePathCount(oPath)
                oSk1 = Nothing
                oSk2 = Nothing

                Dim oEntity As ProfileEntity = GetArcProfileEntity(oPath, i)

                If oEntity IsNot Nothing Then
                    oSk1 = GuiFactory.f_AI_Sk_ProfileEntitySketchEntity(oEntity)
                    oSk2 = GetConcentricSketchArc(oSk1, oPath)
                    If oSk2 IsNot Nothing Then Exit For
                End If
            Next

            If oSk1 Is Nothing Or oSk2 Is Nothing Then
                bResult = False
            Else
                Dim oArc As Arc3d = GuiFactory.f_AI_Sk_GetArcGeometry3d(oSk1)
                If GuiFactory.f_AI_Feat_FaceOrTangentsHaveArc3d(oFace, oArc) Then
                    bResult = True
                End If
            End If
        End If

        Return bResult

    End Function

    ''' <summary>
    ''' Returns the entity at iIndex only when its curve type code is 5253; lookup errors give
    ''' Nothing.
    ''' </summary>
    Private Function GetArcProfileEntity(ByVal oPath As ProfilePath, ByVal iIndex As Integer) As ProfileEntity

        Dim oResult As ProfileEntity = Nothing

        Try
            Dim oEntity As ProfileEntity = GuiFactory.f_AI_Sk_ProfilePathItem(oPath, iIndex)
            If GuiFactory.f_AI_Sk_ProfileEntityCurveType(oEntity) = 5253 Then
                oResult = oEntity
            End If
        Catch
            Err.Clear()
        End Try

        Return oResult

    End Function

    ''' <summary>
    ''' Center points are compared with Is, so the other arc must use the same sketch point object
    ''' as oArc, not just a point at the same place.
    ''' </summary>
    Private Function GetConcentricSketchArc(ByVal oArc As SketchArc, ByVal oPath As ProfilePath) As SketchArc

        Dim oItem As SketchArc
        Dim oResult As SketchArc = Nothing

        For i As Integer = 1 To GuiFactory.f_AI_Sk_ProfilePathCount(oPath)
            Dim oEntity As ProfileEntity = GuiFactory.f_AI_Sk_ProfilePathItem(oPath, i)
            oItem = GuiFactory.f_AI_Sk_ProfileEntitySketchEntity(oEntity)

            If oItem IsNot oArc AndAlso GuiFactory.f_AI_Sk_GetArcCenterPoint(oItem) Is GuiFactory.f_AI_Sk_GetArcCenterPoint(oArc) Then
                oResult = oItem
                Exit For
            End If
        Next

        Return oResult

    End Function

    ''' <summary>
    ''' Applies the same center-point identity test as GetConcentricSketchArc to every arc of the
    ''' sketch, excluding both given arcs.
    ''' </summary>
    Private Function BM_GetAnotherSk2Archs(ByVal oSketch As PlanarSketch, ByVal oFirstArc As SketchArc, ByVal oSecondArc As SketchArc) As SketchArc

        For Each oArc As SketchArc In GuiFactory.f_AI_Sk_GetSketchArcsColl(oSketch)
            If GuiFactory.f_AI_Sk_GetArcCenterPoint(oArc) Is GuiFactory.f_AI_Sk_GetArcCenterPoint(oFirstArc) AndAlso
                    (oArc IsNot oFirstArc And oArc IsNot oSecondArc) Then
                Return oArc
            End If
        Next

        Return Nothing

    End Function

    Private Function GetLineGeometries(ByVal oEC As EdgeCollection) As ObjectCollection

        Dim oColl As ObjectCollection = GuiFactory.f_OBJColl_Create_New_OBJColl()

        For Each oEdge As Edge In oEC
            If oEdge.CurveType = 5122 Then
                oColl.Add(CallByName(oEdge.Geometry, StringLookup.GetString(-703955009), CallType.Get))
            End If
        Next

        Return oColl

    End Function

    ''' <summary>
    ''' Returns the first coordinate-system work axis whose line direction IsParallel accepts for
    ''' oLS.
    ''' </summary>
    Private Function FindParallelCoordSysAxis(ByVal oLS As LineSegment) As WorkAxis

        For Each oAx As WorkAxis In GuiFactory.f_AI_Feat_GetWorkAxes(oCdef1)
            If GuiFactory.f_AI_Feat_IsWorkAxisCoordSysElement(oAx) Then
                Dim oDir As UnitVector = GuiFactory.f_AI_Geo_LineDirection(GuiFactory.f_AI_Feat_GetWorkAxisLine(oAx))
                If IsParallel(oLS, oDir) Then
                    Return oAx
                End If
            End If
        Next

        Return Nothing

    End Function

    ''' <summary>
    ''' Searches in this order: the edges of the feature's faces, then every edge of the feature's
    ''' body, then the edges of the other bodies under the body's parent. The first linear edge
    ''' parallel to oLS is returned, and a failed parent lookup ends with Nothing.
    ''' </summary>
    Private Function FindParallelEdge(ByVal oLS As LineSegment, ByVal oFeature As Object) As Edge

        Dim oBody As SurfaceBody
        Dim oCompDef As PartComponentDefinition

        For Each oFace As Face In GuiFactory.f_AI_Feat_GetFeatureFaces(oFeature)
            For Each oEdge As Edge In GuiFactory.f_Face_Edges(oFace)
                If IsEdgeParallel(oEdge, oLS) Then
                    Return oEdge
                End If
            Next
        Next

        oBody = GuiFactory.f_AI_Feat_GetFeatureSurfaceBody(oFeature)

        For Each oBodyEdge As Edge In GuiFactory.f_AI_Feat_GetEdges(oBody)
            If IsEdgeParallel(oBodyEdge, oLS) Then
                Return oBodyEdge
            End If
        Next

        Try
            oCompDef = GuiFactory.f_Object_Parent(oBody)
        Catch
            Err.Clear()
            Return Nothing
        End Try

        For Each oOtherBody As SurfaceBody In GuiFactory.f_AI_Feat_GetSurfaceBodies(oCompDef)
            If oOtherBody IsNot oBody Then
                For Each oOtherEdge As Edge In GuiFactory.f_AI_Feat_GetEdges(oOtherBody)
                    If IsEdgeParallel(oOtherEdge, oLS) Then
                        Return oOtherEdge
                    End If
                Next
            End If
        Next

        Return Nothing

    End Function

    ''' <summary>
    ''' Only edges of geometry type 5123 are tested, by comparing their line direction with oLS.
    ''' </summary>
    Private Function IsEdgeParallel(ByVal oEdge As Edge, ByVal oLS As LineSegment) As Boolean

        Dim bResult As Boolean

        If GuiFactory.f_AI_Feat_GetEdgeGeometryType(oEdge) = 5123 Then
            Dim oLine As LineSegment = GuiFactory.f_Edge_Geometry(oEdge)
            Dim oDir As UnitVector = GuiFactory.f_AI_Geo_LineDirection(oLine)
            If IsParallel(oLS, oDir) Then
                bResult = True
            End If
        End If

        Return bResult

    End Function

    Private Function IsParallel(ByVal oLS As LineSegment, ByVal oDir As UnitVector) As Boolean

        Dim bResult As Boolean

        ' 0.001 is the tolerance passed to the GuiFactory parallel test.
        If GuiFactory.f_AI_Geo_LineSegIsParallelTo(oLS, oDir, 0.001) Then
            bResult = True
        End If

        Return bResult

    End Function

    ''' <summary>
    ''' Creates the axis with oRef as its line and oSkPoint as its point, and adds it to cWAx. It
    ''' then sizes the axis to oLS1's start and end points when oLS1 is set, and renames it with
    ''' sFirstFaceName. Only a Nothing axis returns False.
    ''' </summary>
    Private Function Create_WP_WA_ConstructionForUserAxis(ByVal oRef As Object, ByVal oSkPoint As SketchPoint) As Boolean

        Dim oTrans As Transaction = f_StartTransaction(StringLookup.GetString(-703965922))

        Dim oAx As WorkAxis = GuiFactory.f_AI_Feat_AddWorkAxisByLineAndPoint(oCdef1, oRef, oSkPoint, False)

        CloseTransaction(oTrans)

        If oAx Is Nothing Then
            Return False
        End If

        cWAx.Add(oAx)

        oTrans = Nothing
        oTrans = f_StartTransaction(StringLookup.GetString(-703965944))

        If oLS1 IsNot Nothing Then
            GuiFactory.f_AI_Feat_SetWorkAxisSize(oAx, GuiFactory.f_AI_Geo_CurveStartPoint(oLS1), GuiFactory.f_AI_Geo_CurveEndPoint(oLS1))
        End If

        CloseTransaction(oTrans)

        RenameWorkAxis(oAx, sFirstFaceName)

        Return True

    End Function

    ''' <summary>
    ''' Takes the parent features of the pattern oObj and appends each item of the stored set that
    ''' has type code 83891200. The collection is then written back through the overload for the
    ''' pattern's type code, and an object with neither code gets nothing written.
    ''' </summary>
    Private Sub AddTangentFacesToTuple(ByVal oObj As Object, ByVal oTuple As Tuple(Of Object, ObjectCollection))

        Dim oParentFeatColl As ObjectCollection = GuiFactory.f_Feature_ParentFeatures(oObj)

        For Each oItem In oTuple.Item2
            If GuiFactory.f_AI_Obj_GetType(oItem) = 83891200 Then
                oParentFeatColl.Add(oItem)
            End If
        Next

        If GuiFactory.f_AI_Obj_GetType(oObj) = 83913728 Then
            SetParentFeatures(CType(oObj, RectangularPatternFeature), oParentFeatColl)
            Exit Sub
        End If

        If GuiFactory.f_AI_Obj_GetType(oObj) = 83909632 Then
            SetParentFeatures(CType(oObj, CircularPatternFeature), oParentFeatColl)
        End If

    End Sub

    Private Sub SetParentFeatures(ByVal oPattern As RectangularPatternFeature, ByVal oParentFeatColl As ObjectCollection)

        GuiFactory.f_AI_Feat_SetParentFeatures(oPattern, oParentFeatColl)

    End Sub

    Private Sub SetParentFeatures(ByVal oPattern As CircularPatternFeature, ByVal oParentFeatColl As ObjectCollection)

        GuiFactory.f_AI_Feat_SetParentFeatures(oPattern, oParentFeatColl)

    End Sub

    Private Function ResetPatternVisibility(ByVal oPatternElement As FeaturePatternElement) As Object

        Dim oRectPattern As RectangularPatternFeature
        Dim oParent As Object
        Dim oElem As FeaturePatternElement
        Dim oParents As ObjectCollection
        Dim oResultFeat As Object

        For Each oRectPattern In OC1

            Try
                oParents = oRectPattern.ParentFeatures
            Catch
                Err.Clear()
                Continue For
            End Try

            For Each oParent In oParents
                Try
                    If IsWorkFeature(oParent) Then
                        UncheckCylindersParetFeatNoCircleSk_check(oParent, False)
                    End If
                Catch
                End Try
            Next

            For Each oElem In oRectPattern.PatternElements
                If oElem.ResultFeatures IsNot Nothing Then
                    For Each oResultFeat In oElem.ResultFeatures
                        UncheckCylindersParetFeatNoCircleSk_check(oResultFeat, False)
                    Next
                End If
            Next

        Next

        Return Nothing

    End Function

    Private Function IsWorkFeature(ByVal oObj As Object) As Boolean

        Dim bResult As Boolean

        If oObj.Type = 83891200 Or oObj.Type = 83887616 Or oObj.Type = 83893504 Then
            bResult = True
        End If

        Return bResult

    End Function

    Private Sub UncheckCylindersParetFeatNoCircleSk_check(ByVal oFeatureImp As Object, ByVal bValue As Boolean)

        If CallByName(oFeatureImp, StringLookup.GetString(-703981619), CallType.Get) = 83891200 Then
            SolidFeatureViz(oFeatureImp, True)
            Exit Sub
        End If

        SolidFeatureViz(oFeatureImp, False)

    End Sub

    ''' <summary>
    ''' Reads a property whose name comes from StringLookup and writes bValue to it only when it
    ''' differs; errors are swallowed.
    ''' </summary>
    Private Sub SolidFeatureViz(ByVal objFeat As Object, Optional ByVal bValue As Boolean = False)

        Try
            If CallByName(objFeat, StringLookup.GetString(-703981693), CallType.Get) <> bValue Then
                CallByName(objFeat, StringLookup.GetString(-703981693), CallType.Let, bValue)
            End If

        Catch
            Err.Clear()
        End Try

    End Sub

    Private Function IsFaceInFaces(ByVal oFaces As Faces, ByVal oFace As Face) As Boolean

        For Each oItem As Face In oFaces
            If oItem Is oFace Then
                Return True
            End If
        Next

        Return False

    End Function

    ''' <summary>
    ''' Every transaction is opened on oDoc with a name starting with BM_SMA_Split, so GetDoc must
    ''' already have set oDoc.
    ''' </summary>
    Private Function f_StartTransaction(ByVal oTransName As String) As Transaction

        f_StartTransaction = GuiFactory.f_AI_Trans_StartGlobal(oDoc, "BM_SMA_Split" & oTransName)

    End Function

    Private Sub CloseTransaction(ByVal oTrans As Transaction)

        GuiFactory.S_End_Transaction(oTrans)

    End Sub

    ''' <summary>
    ''' Rebuilds and updates the part, then updates the active document, which is a different
    ''' document when working in an assembly. In an assembly, the visibility settings come from the
    ''' assembly instead. User work axes display is then switched on, and visibility errors are
    ''' swallowed so the transaction still closes.
    ''' </summary>
    Private Sub UpdateViaGF()

        BM_StatusBar(" ~ BM_SMA Working... ")

        Dim oTrans As Transaction = f_StartTransaction(" Update  Document  ")

        GuiFactory.f_Document_rebuild(oDoc, True)

        GuiFactory.f_Document_UpdateDocument(oDoc)

        GuiFactory.f_Document_UpdateDocument(GuiFactory.f_Document_ActiveDocument())

        Try

            Dim objObjVisibility = GuiFactory.f_Document_ObjectVisibility(oDoc)

            If GetDocType() = DocumentTypeEnum.kAssemblyDocumentObject Then

                Dim oAsmDoc As AssemblyDocument = GuiFactory.f_Document_ActiveDocument()

                objObjVisibility = GuiFactory.f_Document_ObjectVisibility(oAsmDoc)

            End If

            SetWAxVisibility(objObjVisibility)

        Catch
            Err.Clear()
        End Try

        CloseTransaction(oTrans)

        BM_StatusBar(" ~ BM_SMA Done! ")

    End Sub

    ''' <summary>
    ''' The setting is written only when user work axes are currently hidden.
    ''' </summary>
    Private Sub SetWAxVisibility(ByVal objObjVisibility As ObjectVisibility)
        If GuiFactory.f_AI_Vis_GetUserWorkAxes(objObjVisibility) Then
        Else
            GuiFactory.f_AI_Vis_SetUserWorkAxes(objObjVisibility, True)
        End If
    End Sub

    ''' <summary>
    ''' Returns the GuiFactory count of tangentially connected faces; SetWorker and Set_OC1 require
    ''' it to equal 3.
    ''' </summary>
    Private Function GetFacesNumber(ByVal oFaces As Face) As Integer
        Return GuiFactory.f_Faces_TangentiallyConnectedFaces_Count(oFaces)
    End Function

    ''' <summary>
    ''' Counts the face itself and each tangent face whose surface type equals oSurfaceType,
    ''' starting from 0. For example, a face of that type with two tangent faces, one of which
    ''' matches, gives 2.
    ''' </summary>
    Private Function GetFacesNumber(ByVal oFaces As Face, ByVal oSurfaceType As SurfaceTypeEnum) As Integer
        If GuiFactory.f_AI_Feat_GetFaceSurfaceType(oFaces) = oSurfaceType Then
            GetFacesNumber += 1
        End If

        For Each oFaceObj As Face In GuiFactory.f_AI_Feat_GetFaceTangentFaces(oFaces)
            If GuiFactory.f_AI_Feat_GetFaceSurfaceType(oFaceObj) = oSurfaceType Then
                GetFacesNumber += 1
            End If

        Next
    End Function

    Private Sub BM_StatusBar(ByVal sStr As String)

        GuiFactory.f_StatusBar(sStr)

    End Sub

    Private Function GetActivePartSelectedObj() As Object

        GetActivePartSelectedObj = g_inventorApplication.CommandManager.Pick(CType(15884, SelectionFilterEnum), "Create User Axis")

    End Function

    Private Function m_ObjectTypeEnum(ByVal obj As Object) As ObjectTypeEnum

        m_ObjectTypeEnum = obj.Type

    End Function

    Private Sub FillFaceCollsFromFeature(ByVal oFeature As Object)

        For Each oFace As Face In CallByName(oFeature, StringLookup.GetString(-703977166), CallType.Get)

            If (oFace.SurfaceType = 5891 Or oFace.SurfaceType = 5893) AndAlso Not IsFaceInFacesColls(oFace) Then

                Dim oFacesColl As FaceCollection = GuiFactory.f_Application_TransientObjects_CreateFaceCollection()
                oFacesColl.Clear()
                oFacesColl.Add(oFace)

                AddTangentFaces(oFace, oFacesColl)

                cFacesColls.Add(oFacesColl)

            End If

        Next

        BM_StatusBarWorking()

    End Sub

    Private Function IsFaceInFacesColls(ByVal oFace As Face) As Boolean

        For Each oColl As FaceCollection In cFacesColls
            For Each oItem As Face In oColl
                If oItem Is oFace Then
                    Return True
                End If
            Next
        Next

        Return False

    End Function

    Private Sub AddTangentFaces(ByVal oFace As Face, ByVal oFacesColl As FaceCollection)

        For Each oTgFace As Face In oFace.TangentiallyConnectedFaces
            oFacesColl.Add(oTgFace)
        Next

    End Sub

    Private Function GetFirstLinearEdge(ByVal oFace As Face) As Edge

        For Each oEdge As Edge In oFace.Edges
            If oEdge.GeometryType = 5123 Then
                Return oEdge
            End If
        Next

        Return Nothing

    End Function

    Private Function IsCentroidWorkPointExisting(ByVal oEC As EdgeCollection) As Boolean

        For Each oWP As WorkPoint In oCdef1.WorkPoints
            Try
                If Not oWP.IsCoordinateSystemElement And oWP.DefinitionType = 12811 AndAlso IsWorkPointOnEdges(oWP, oEC) Then
                    Return True
                End If
            Catch
                Err.Clear()
            End Try
        Next

        Return False

    End Function

    ''' <summary>
    ''' True when oWP has a centroid definition and one of its defining edges is in oEC by identity;
    ''' any other definition type, a Nothing definition or an error gives False.
    ''' </summary>
    Private Function IsWorkPointOnEdges(ByVal oWP As WorkPoint, ByVal oEC As EdgeCollection) As Boolean

        Try
            Dim oDef As CentroidWorkPointDef = GuiFactory.f_AI_Feat_GetWorkPointDefinition(oWP)

            If oDef Is Nothing Then
                Return False
            End If

            Dim oDefEdges As EdgeCollection = GuiFactory.f_AI_Feat_GetCentroidWPDefEntities(oDef)

            For Each oEdge As Edge In oDefEdges
                If IsEdgeInColl(oEdge, oEC) Then
                    Return True
                End If
            Next
        Catch
            Err.Clear()
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Tests oEdge by identity against every edge in oEC.
    ''' </summary>
    Private Function IsEdgeInColl(ByVal oEdge As Edge, ByVal oEC As EdgeCollection) As Boolean

        For Each oItem As Edge In oEC
            If oItem Is oEdge Then
                Return True
            End If
        Next

        Return False

    End Function

    Private Function GetPatternElementOfFace(ByVal oFace As Face) As Object

        For Each oPattern In OC1

            For Each oElem As FeaturePatternElement In CallByName(oPattern, StringLookup.GetString(-703964614), CallType.Get)
                For Each oItem As Face In oElem.Faces
                    If oItem Is oFace Then
                        Return oElem
                    End If
                Next
            Next

        Next

        Return Nothing

    End Function

    Private Sub AddParentFeature(ByVal oPattern As RectangularPatternFeature, ByVal oObj As Object)

        Try
            oPattern.ParentFeatures.Add(oObj)
        Catch
        End Try

    End Sub

    Private Sub AddPickedAxisToPattern()

        oDoc = g_inventorApplication.ActiveDocument
        oCdef1 = oDoc.ComponentDefinition

        Dim oPattern As RectangularPatternFeature = g_inventorApplication.CommandManager.Pick(CType(15884, SelectionFilterEnum), StringLookup.GetString(-703964636))

        Dim oParents As ObjectCollection = oPattern.ParentFeatures

        Dim oAx As WorkAxis = g_inventorApplication.CommandManager.Pick(CType(16384, SelectionFilterEnum), StringLookup.GetString(-703964458))

        oParents.Add(oAx)

        ApplyParentFeatures(oPattern, oParents)

    End Sub

    Private Sub ApplyParentFeatures(ByVal oPattern As RectangularPatternFeature, ByVal oParents As ObjectCollection)

        Try
            oPattern.ParentFeatures = oParents
        Catch
            GuiFactory.S_Msgbox(Err.Description, MsgBoxStyle.Information, Nothing)
        End Try

        Try
            Dim oCheck As ObjectCollection = oPattern.ParentFeatures
        Catch
        End Try

        Try
            oPattern.ParentFeatures.Remove(0)
        Catch
        End Try

        Try
            oPattern.ParentFeatures.Remove(1)
        Catch
        End Try

    End Sub

#End Region

End Class 'SlotMidAxisWorker
