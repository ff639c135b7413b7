' Wraps Inventor document operations in small helpers that swallow exceptions and return False,
' Nothing or an enum's zero value, so callers test results instead of catching errors. The
' open-check and close helpers work together: a temporary document is closed only when it is not
' among the application's visible documents. Interest checks all go through the document's
' DocumentInterests and compare against names obtained from StringLookup. Selection helpers read a
' SelectSet into a list and can filter it. Naming helpers take a document's name from its saved
' path or, when unsaved, from its display name.
Imports Inventor
Imports SolnoFen.Shield

Partial Friend Class InventorHelpers



    ''' <summary>
    ''' Checks either a Document object or a full path against the visible documents, and the object
    ''' wins when both are given. With no object, a path that does not exist on disk returns False
    ''' at once.
    ''' </summary>
    Friend Function f_Is_Document_Opened(Optional oCheck_Doc As Document = Nothing,
                                Optional ByVal oTFullFileName As String = "") As Boolean

        Try
            Dim IsFilePath As Boolean = False

            If oCheck_Doc Is Nothing Then

                If Not f_File_exists(oTFullFileName) Then
                    Return False
                Else
                    IsFilePath = True
                End If

            End If

            ' In path mode a loaded document is compared only when its own FullFileName exists on
            ' disk, so unsaved visible documents never match a path. Any exception ends in False.
            For Each oDOC As Document In f_App_Documents.VisibleDocuments
                If Not IsFilePath Then

                    If f_is_the_Same_Doc(oDOC, oCheck_Doc) Then Return True

                Else
                    Dim oLoadedDocPath As String = oDOC.FullFileName

                    If f_File_exists(oLoadedDocPath) AndAlso
                        f_String_Compare_2Value(oLoadedDocPath, oTFullFileName, False) Then Return True
                End If
            Next

            Return False

        Catch
        End Try

        Return False

    End Function


    ''' <summary>
    ''' Scans all open documents, not only visible ones, and returns the open instance that
    ''' f_is_the_Same_Doc matches, or Nothing when none matches or the scan throws.
    ''' </summary>
    Friend Function f_App_Documents_GetDocument(oCheck_Doc As Document) As Document

        Try

            For Each oDOC As Document In f_App_Documents()

                If f_is_the_Same_Doc(oDOC, oCheck_Doc) Then Return oDOC

            Next

        Catch
        End Try

        Return Nothing

    End Function


    ''' <summary>
    ''' Closes a document opened out of sight for temporary work. When the document is still listed
    ''' among the visible documents it is left open, so a document the user can see is not closed.
    ''' Failures are ignored.
    ''' </summary>
    Friend Sub S_Temp_File_Check_to_close_if_loaded_in_BG(ByVal oTempDoc As Document,
                                                    ByVal oWithoutSave As Boolean)

        Try
            If oTempDoc Is Nothing Then Exit Sub

            If f_Is_Document_Opened(oTempDoc) Then Exit Sub

            f_close_Doc(oTempDoc, oWithoutSave)

        Catch
        End Try

    End Sub


    ''' <summary>
    ''' oWithoutSave is passed as Inventor's skip-save flag to Close. On success the caller's
    ''' variable is cleared through ByRef and must not be used afterwards. On failure it is left
    ''' unchanged and False is returned.
    ''' </summary>
    Friend Function f_close_Doc(ByRef oTDoc As Document,
                           ByVal oWithoutSave As Boolean) As Boolean

        Try
            oTDoc.Close(oWithoutSave)
            oTDoc = Nothing
            Return True
        Catch
        End Try

        Return False

    End Function


    ''' <summary>
    ''' Replaces the caller's reference with the document found by f_Doc_From_ItemBYName for its
    ''' FullDocumentName, then closes that looked-up instance. The variable ends as Nothing once the
    ''' close succeeds.
    ''' </summary>
    Friend Function f_Document_GetAndClose(ByRef oTDoc As Document, ByVal oWithout_dialog As Boolean) As Boolean

        Try
            oTDoc = f_Doc_From_ItemBYName(oTDoc.FullDocumentName)
            Return f_close_Doc(oTDoc, oWithout_dialog)
        Catch
        End Try

        Return False

    End Function


    Friend Function f_Doc_Get_Active_Doc() As Document

        Try
            Return g_inventorApplication.ActiveDocument
        Catch
        End Try

        Return Nothing

    End Function


    ''' <summary>
    ''' On failure Nothing converts to the zero value of DocumentTypeEnum, so callers must treat
    ''' that value as unknown rather than as a real type. f_Doc_Type and f_Document_Documenttype
    ''' behave the same way.
    ''' </summary>
    Friend Function f_Active_Doc_Type() As DocumentTypeEnum

        Try
            Return g_inventorApplication.ActiveDocumentType
        Catch
        End Try

        Return Nothing

    End Function


    Friend Function f_Doc_Type(oTDoc As Document) As DocumentTypeEnum

        Try
            Return oTDoc.DocumentType
        Catch
        End Try

        Return Nothing

    End Function


    ''' <summary>
    ''' Returns True only when the interests contain the name from StringLookup. A null document or
    ''' null interests collection throws inside the Try and yields False.
    ''' </summary>
    Friend Function f_Document_is_Frame_Generator_Component(oTDoc As Document) As Boolean

        Try
            If f_Document_DocumentInterests(oTDoc).HasInterest(StringLookup.GetString(-703976506)) Then Return True
        Catch
        End Try

        Return False

    End Function


    ''' <param name="oTDoc">if thedoc is a part in assembly</param>
    Friend Function f_DocumentInterests_DocumentInterest(oTDoc As Document, oIndexOrName As String) As DocumentInterest

        Try
            Return f_Document_DocumentInterests(oTDoc).Item(oIndexOrName)
        Catch
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Fetches the interest by the same StringLookup name that
    ''' f_Document_is_Frame_Generator_Component tests for, so the result is Nothing whenever that
    ''' test would be False.
    ''' </summary>
    Friend Function f_DocumentInterests_DocumentInterest_FrameGenerator(oTDoc As Document) As DocumentInterest

        Try
            Return f_DocumentInterests_DocumentInterest(oTDoc, StringLookup.GetString(-703976506))
        Catch
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Uses a two-step check. The document must first carry the interest tested by
    ''' f_Document_is_Frame_Generator_Component; that interest is then fetched and its Name compared
    ''' with a second StringLookup string. A null interest throws and yields False.
    ''' </summary>
    Friend Function f_Document_isFrameGeneratorFrame(oTDoc As Document) As Boolean

        If Not f_Document_is_Frame_Generator_Component(oTDoc) Then Return False

        Try

            Dim oDI As DocumentInterest = f_DocumentInterests_DocumentInterest_FrameGenerator(oTDoc)

            If f_String_Compare_2Value(oDI.Name, StringLookup.GetString(-703976551), False) Then Return True

        Catch
        End Try

        Return False

    End Function


    ''' <summary>
    ''' Follows the same two-step pattern as f_Document_isFrameGeneratorFrame and differs only in
    ''' the StringLookup string that the interest's Name is compared with.
    ''' </summary>
    Friend Function f_Document_isFrameGeneratorSolveAssemblyDoc(oTDoc As Document) As Boolean

        If Not f_Document_is_Frame_Generator_Component(oTDoc) Then Return False

        Try

            Dim oDI As DocumentInterest = f_DocumentInterests_DocumentInterest_FrameGenerator(oTDoc)

            If f_String_Compare_2Value(oDI.Name, StringLookup.GetString(-703976566), False) Then Return True

        Catch
        End Try

        Return False

    End Function

    ''' <summary>
    ''' When reading IsModifiable throws, Nothing converts to False, so an unreachable document
    ''' counts as not modifiable.
    ''' </summary>
    Friend Function f_Document_is_Modifiable(oTDoc As Document) As Boolean

        Try
            Return oTDoc.IsModifiable
        Catch
        End Try

        Return Nothing

    End Function


    ''' <summary>
    ''' Applies the same HasInterest test as f_Document_is_Frame_Generator_Component with a
    ''' different StringLookup name. A Nothing document gives False.
    ''' </summary>
    Friend Function f_Document_is_REF_Skeleton(oTDoc As Document) As Boolean

        Try
            If f_Document_DocumentInterests(oTDoc).HasInterest(StringLookup.GetString(-703976525)) Then Return True
        Catch
        End Try

        Return False

    End Function


    ''' <summary>
    ''' This Function returns false if you have created a assembly that contains virtual Compos or you have created a sub-assembly insite an other assembly
    ''' </summary>
    ''' <param name="oTDoc"></param>
    ''' <returns></returns>
    Friend Function f_Document_HasInterest_Tube_Pipe(oTDoc As Document) As Boolean

        Try
            If f_Document_DocumentInterests(oTDoc).HasInterest(StringLookup.GetString(-703976543)) Then Return True
        Catch
        End Try

        Return False

    End Function


    Friend Function f_Document_DocumentInterests(oTDoc As Document) As DocumentInterests

        Try
            Return oTDoc.DocumentInterests
        Catch
        End Try

        Return Nothing

    End Function


    ''' <summary>
    ''' Counts the surface bodies of the component definition returned by f_Document_CDEF. One or
    ''' more gives True. Zero, a missing definition or any error gives False.
    ''' </summary>
    Friend Function f_Document_HasSolids(oTDoc As Document) As Boolean

        Try
            If f_Document_CDEF(oTDoc).SurfaceBodies.Count >= 1 Then Return True
        Catch
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Reads DocumentInterests directly instead of through f_Document_DocumentInterests. The
    ''' outcome is the same because any exception is caught and gives False.
    ''' </summary>
    Friend Function f_Document_is_REF_EndPlate(oTDoc As Document) As Boolean

        Try
            If oTDoc.DocumentInterests.HasInterest(StringLookup.GetString(-703977356)) Then Return True
        Catch
        End Try

        Return False

    End Function


    ''' <summary>
    ''' Errors are swallowed, so a caller cannot tell whether any document was closed.
    ''' </summary>
    Friend Sub S_Documents_CloseAll(ByVal oUnReferencedOnly As Boolean)

        Try
            g_inventorApplication.Documents.CloseAll(oUnReferencedOnly)
        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Looks for a drawing next to a saved document by building candidate paths from its full name
    ''' with two replacement extensions taken from StringLookup. Unsaved documents return False at
    ''' once. oDrawFullName is written only when a candidate exists, so on False it keeps the value
    ''' the caller passed in.
    ''' </summary>
    Friend Function f_Document_Check_Drawing_exits_in_the_same_Path(oTDoc As Document, ByRef oDrawFullName As String) As Boolean

        If Not f_Is_Doc_Saved(oTDoc) Then Return False

        Dim oDocFullFileName As String = oTDoc.FullFileName
        Dim oDocExtension As String = f_File_extension(oDocFullFileName)

        Dim oTestDrawingFile As String = oDocFullFileName.Replace(oDocExtension, StringLookup.GetString(-703976930))

        If f_File_exists(oTestDrawingFile) Then

            oDrawFullName = oTestDrawingFile
            Return True

        ElseIf Not f_String_ReplaceCharsInString(oDocFullFileName, oTestDrawingFile, oDocExtension, StringLookup.GetString(-703976941), True) Then

            ' f_String_ReplaceCharsInString builds the second candidate into oTestDrawingFile.
            ' When it reports failure, the search ends without a second existence test.
            Return False

        ElseIf f_File_exists(oTestDrawingFile) Then

            oDrawFullName = oTestDrawingFile
            Return True

        Else
            Return False
        End If

    End Function


    Friend Function f_Document_ActiveDocument() As Document

        Try
            Return g_inventorApplication.ActiveDocument
        Catch
        End Try

        Return Nothing

    End Function


    Friend Function f_Document_ActiveEditDocument() As Document

        Try
            Return g_inventorApplication.ActiveEditDocument
        Catch
        End Try

        Return Nothing

    End Function


    Friend Function f_Document_ActiveEditObject() As Object

        Try
            Return g_inventorApplication.ActiveEditObject
        Catch
        End Try

        Return Nothing

    End Function


    Friend Function f_Document_Documenttype(oTDoc As Document) As DocumentTypeEnum

        Try
            Return oTDoc.DocumentType
        Catch
        End Try

        Return Nothing

    End Function


    ''' <summary>
    ''' Decides which document a caller continues with after a load. With no active document, it
    ''' first tries to activate the loaded one; failing that, it reopens it by path through
    ''' f_Doc_From_Open_CMD with the requested visibility. With an active document, it returns the
    ''' active one when it is the same document or when oGetActive is set, and otherwise returns the
    ''' argument unchanged.
    ''' </summary>
    Friend Function f_Document_Check_ChangeOfActiveDocument(ByVal oDocUponLoad As Document,
                                                          Optional ByVal oVisible As Boolean = True,
                                                          Optional oGetActive As Boolean = False) As Document

        Dim oActiveDoc As Document = f_Document_ActiveDocument()

        If oActiveDoc Is Nothing Then

            If f_Activate_Doc(oDocUponLoad, False) Then Return oDocUponLoad

            oDocUponLoad = f_Doc_From_Open_CMD(oDocUponLoad.FullFileName, oVisible)

            If oDocUponLoad Is Nothing Then Return Nothing

            Return oDocUponLoad

        ElseIf f_is_the_Same_Doc(oActiveDoc, oDocUponLoad) Then
            Return oActiveDoc
        ElseIf oGetActive Then
            Return oActiveDoc
        Else
            Return oDocUponLoad
        End If

    End Function


    ''' <summary>
    ''' Both type tests run because Or does not short-circuit. When neither matches, a StringLookup
    ''' message is shown unless oTSilent is set, and False is returned.
    ''' </summary>
    Friend Function f_Dcoument_CheckDocumentTypesIsAssOrPart(oTDoc As Document,
                                                           Optional oTSilent As Boolean = False) As Boolean

        If f_Is_Doc_an_Assembly(oTDoc) Or
          f_Is_Doc_a_Part(oTDoc) Then

            Return True
        End If

        If Not oTSilent Then
            S_Msgbox(StringLookup.GetString(-703977371), MsgBoxStyle.Information, Nothing)
        End If

        Return False

    End Function


    Friend Function f_Document_FullFileName(oTDoc As Document) As String

        Try
            Return oTDoc.FullFileName
        Catch
        End Try

        Return Nothing

    End Function


    Friend Function f_Document_FullDocumentName(oTDoc As Document) As String

        Try
            Return oTDoc.FullDocumentName
        Catch
        End Try

        Return Nothing

    End Function


    Friend Function f_Document_SelectSet(oTDoc As Document) As SelectSet

        Try
            Return oTDoc.SelectSet
        Catch
        End Try

        Return Nothing

    End Function


    ''' <summary>
    ''' Returns True when Select did not throw and False otherwise. The SelectMultiple and Clear
    ''' wrappers below follow the same rule.
    ''' </summary>
    Friend Function f_Document_SelectSet_Select(ByVal oSelSet As SelectSet,
                                             ByVal oTObj As Object) As Boolean

        Try
            oSelSet.Select(oTObj)
            Return True
        Catch
        End Try

        Return False

    End Function

    Friend Function f_Document_SelectSet_SelectMultiple(ByVal oSelSet As SelectSet,
                                                     ByVal oTEntities As ObjectCollection) As Boolean

        Try
            oSelSet.SelectMultiple(oTEntities)
            Return True
        Catch
        End Try

        Return False

    End Function


    Friend Function f_Document_SelectSet_ClearSelection(ByVal oSelSet As SelectSet) As Boolean

        Try
            oSelSet.Clear()
            Return True
        Catch
        End Try

        Return False

    End Function


    Friend Function f_Document_SelectSet_Item(ByVal oSelSet As SelectSet,
                                           ByVal oIndex As Integer) As Object

        Try
            Return oSelSet.Item(oIndex)
        Catch
        End Try

        Return Nothing

    End Function


    ''' <summary>
    ''' Indexes the SelectSet from 1 to Count. Items that f_Document_SelectSet_Item returns as
    ''' Nothing, including reads that throw, are skipped. An exception outside the per-item reads
    ''' returns Nothing rather than a partial list.
    ''' </summary>
    Friend Function f_Document_SelectSet_Items(ByVal oSelSet As SelectSet) As List(Of Object)

        Try
            Dim oList As List(Of Object) = New List(Of Object)
            Dim oSelObj As Object

            For i = 1 To oSelSet.Count

                oSelObj = f_Document_SelectSet_Item(oSelSet, i)

                If oSelObj Is Nothing Then Continue For

                f_List_Add(oList, oSelObj, False)

            Next
            Return oList
        Catch
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' With AllowDoubleObjects True, the default, the list is returned as read and allowedTypes is
    ''' not consulted. Otherwise items are gathered through S_OBJColl_add_OBJ into an
    ''' ObjectCollection and converted back to a list. An empty selection or an empty result gives
    ''' Nothing, not an empty list.
    ''' </summary>
    Friend Function f_Document_SelectSet_SelectedItems(ByVal oSelSet As SelectSet,
                                                    Optional ByVal allowedTypes As List(Of Type) = Nothing,
                                                    Optional ByVal AllowDoubleObjects As Boolean = True) As List(Of Object)
        Try

            Dim oSelObj As Object

            ' This flag is True when allowedTypes is Nothing or empty, meaning no type filter
            ' applies and every item is kept.
            Dim oOnlyAllowedTypesExists As Boolean = f_List_CheckListIsNothingOrEmpty(allowedTypes)

            Dim oList As List(Of Object) = f_Document_SelectSet_Items(oSelSet)

            If f_List_CheckListIsNothingOrEmpty(oList) Then Return Nothing

            If AllowDoubleObjects Then Return oList

            Dim oDeletedDoubleObjectsColl As ObjectCollection = f_OBJColl_Create_New_OBJColl()

            For Each oSelObj In oList

                If oSelObj Is Nothing Then Continue For

                If oOnlyAllowedTypesExists Then

                    S_OBJColl_add_OBJ(oDeletedDoubleObjectsColl, oSelObj)

                Else

                    For Each oType In allowedTypes

                        ' Compares exact runtime types with Is, so an object whose type only
                        ' derives from an allowed type is not added.
                        If oSelObj.GetType Is oType Then

                            S_OBJColl_add_OBJ(oDeletedDoubleObjectsColl, oSelObj)

                        End If

                    Next

                End If

            Next

            If f_OBJColl_IsNothingOrEmpty(oDeletedDoubleObjectsColl) Then Return Nothing

            Return f_OBJColl_ConvertToList(Of Object)(oDeletedDoubleObjectsColl)

        Catch
        End Try

        Return Nothing

    End Function


    ''' <summary>
    ''' A saved document takes its name from FullFileName. An unsaved one falls back to its display
    ''' name through f_Document_GetDocDisName.
    ''' </summary>
    Friend Function f_Document_Name(ByVal oTDoc As Document,
                                 Optional ByVal oWithoutExtension As Boolean = True) As String


        If f_Is_Doc_Saved(oTDoc) Then
            If oWithoutExtension Then
                Return f_FileNameWithoutExtension(oTDoc.FullFileName)
            Else
                Return f_FileNameWithExtension(oTDoc.FullFileName)
            End If

        Else
            Return f_Document_GetDocDisName(oTDoc, oWithoutExtension)
        End If

    End Function


    ''' <summary>
    ''' Returns an empty string when either the display name or the label from GetDocumentKindLabel
    ''' is empty.
    ''' </summary>
    Friend Function f_Document_GetDocDisName(ByVal oTDoc As Document,
                                          Optional ByVal oWithoutExtension As Boolean = True) As String

        Dim olname As String = oTDoc.DisplayName
        If Not f_String_IsNotEmptyAndNotNothing(olname) Then Return String.Empty

        Dim oExtension As String = GetDocumentKindLabel(oTDoc)

        If Not f_String_IsNotEmptyAndNotNothing(oExtension) Then Return String.Empty

        'workaround for Displayname
        If olname.ToLower.Contains(oExtension.ToLower) Then

            ' Strips the label only when the display name ends with it. For DisplayName
            ' "Bracket.xyz" and label ".xyz", Remove(0, 11 - 4) keeps ".xyz", which matches, and
            ' Remove(11 - 1 - 3) returns "Bracket". A name such as "a.xyz.b" contains the label
            ' elsewhere: the tail kept is "yz.b", so the whole name is returned.
            Dim oRuedString As String = olname.Remove(0, olname.Length - oExtension.Length)

            If f_String_Compare_2Value(oRuedString, oExtension, False) Then
                Return olname.Remove(olname.Length - 1 - (oExtension.Length - 1))
            Else
                Return olname
            End If
        Else
            Return olname
        End If


    End Function
    ''' <summary>
    ''' For a saved document the label is the file extension from f_File_extension. Otherwise it is
    ''' chosen by document type from StringLookup, with drawings split by
    ''' f_Drawing_is_an_Inventor_DWG. Other types give an empty string, which makes
    ''' f_Document_GetDocDisName return empty too.
    ''' </summary>
    Private Function GetDocumentKindLabel(oTDoc As Document) As String

        If f_Is_Doc_Saved(oTDoc) Then

            Return f_File_extension(oTDoc.FullFileName)

        ElseIf f_Is_Doc_an_Assembly(oTDoc) Then

            Return StringLookup.GetString(-703976694)

        ElseIf f_Is_Doc_a_Part(oTDoc) Then

            Return StringLookup.GetString(-703976635)

        ElseIf f_Is_Doc_a_Drawing(oTDoc) Then

            If f_Drawing_is_an_Inventor_DWG(oTDoc) Then
                Return StringLookup.GetString(-703976941)
            Else
                Return StringLookup.GetString(-703976930)
            End If

        ElseIf f_Is_Doc_a_Presentation(oTDoc) Then

            Return StringLookup.GetString(-703977435)

        End If

        Return String.Empty

    End Function


    Friend Function f_Document_Thumbnail(oTDoc As Document) As stdole.IPictureDisp

        Try
            Return oTDoc.Thumbnail
        Catch
        End Try

        Return Nothing

    End Function


    ''' <summary>
    ''' An empty template name is passed through to Documents.Add unchanged, and any failure returns
    ''' Nothing.
    ''' </summary>
    Friend Function f_Documents_Add(ByVal oDocumentTypeEnum As DocumentTypeEnum,
                                 Optional ByVal oTemplateFileName As String = "",
                                 Optional ByVal oCreateVisible As Boolean = True) As Document

        Try
            Return f_App_Documents.Add(oDocumentTypeEnum,
                                              oTemplateFileName,
                                              oCreateVisible)

        Catch
        End Try

        Return Nothing

    End Function


    Friend Function f_Document_ReferencedDocumentDescriptors(oTDoc As Document) As DocumentDescriptorsEnumerator

        Try
            Return oTDoc.ReferencedDocumentDescriptors
        Catch
        End Try

        Return Nothing

    End Function


    Friend Function f_DocumentDescriptor_Document(oDocumentDescriptor As DocumentDescriptor) As Document

        Try
            Return oDocumentDescriptor.ReferencedDocument
        Catch
        End Try

        Return Nothing

    End Function


    ''' <summary>
    ''' Updates each document referenced by oTDoc and shows each display name in the status bar.
    ''' Descriptors are first copied into an ObjectCollection. A document with no references returns
    ''' True, and descriptors whose document cannot be resolved are skipped. Any exception stops the
    ''' loop and returns False.
    ''' </summary>
    Friend Function f_Document_ReferencedDocuments_UpdateAll(ByRef oTDoc As Document,
                                                      Optional ByVal oForceUpdate As Boolean = False,
                                                      Optional ByVal oUseUpdate2 As Boolean = False) As Boolean

        Try

            Dim oRefDocsEnum As DocumentDescriptorsEnumerator = f_Document_ReferencedDocumentDescriptors(oTDoc)
            Dim oRefDocsCOLL As ObjectCollection = f_OBJColl_CopyValuesFromOBJEnumsToObJColl(oRefDocsEnum)

            If f_OBJColl_IsNothingOrEmpty(oRefDocsCOLL) Then Return True

            Dim oRefDoc As Document

            For Each oDocDESC As DocumentDescriptor In oRefDocsCOLL

                oRefDoc = f_DocumentDescriptor_Document(oDocDESC)
                If oRefDoc Is Nothing Then Continue For

                f_StatusBar(oRefDoc.DisplayName)
                ' The condition reduces to oForceUpdate Or needs-update. With both False the
                ' reference is skipped. With oForceUpdate True every resolved reference is
                ' updated. Because And does not short-circuit, f_Document_NeedsUpdate runs even
                ' when forcing.
                If Not (Not oForceUpdate And Not f_Document_NeedsUpdate(oRefDoc)) Then

                    ' oUseUpdate2 selects f_Document_Update2Document, called with True, instead of
                    ' f_Document_UpdateDocument.
                    If oUseUpdate2 Then
                        f_Document_Update2Document(oRefDoc, True)
                    Else
                        f_Document_UpdateDocument(oRefDoc)
                    End If

                End If

            Next

            Return True

        Catch
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Returns the application's active appearance library, or Nothing when it cannot be read.
    ''' </summary>
    Friend Function f_App_ActiveAppearanceLibrary() As AssetLibrary

        Try
            Return g_inventorApplication.ActiveAppearanceLibrary
        Catch
        End Try

        Return Nothing

    End Function


End Class
