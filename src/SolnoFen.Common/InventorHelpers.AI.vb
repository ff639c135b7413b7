' Wraps single Inventor API reads and actions on documents, document descriptors, the
' application's FileManager and assembly occurrences. Each function catches any exception, clears
' Err and returns a fallback (False, Nothing, 0, -1 or kUnknownDocumentType) instead of raising.
' So a caller gets one value that can mean either a real answer or a failure, and must check it
' for each function. Reference and occurrence collections are gathered into new .NET Lists.
' Descriptors from f_AI_Doc_GetReferencedDocumentDescriptors or
' f_AI_Asm_GetOccReferencedDocumentDescriptor feed the f_AI_Doc_Descriptor* readers. The helpers
' that take an AssemblyComponentDefinition, other than f_AI_Asm_GetOccurrences itself, all call it
' first, and the FileManager helpers work on name or path strings through GetApplication rather
' than on an open Document.
Imports Inventor

Partial Friend Class InventorHelpers
    '-------------------------------------------------------------------------
    '- Document input functions: Inventor.Document
    '-------------------------------------------------------------------------
    Friend Function f_AI_Doc_SetDisplayName(ByVal oTDoc As Inventor.Document,
                                            ByVal oDisplayName As String) _
                                            As Boolean
        Try
            ' Assigns through the DisplayName property. True means only that the assignment raised
            ' no exception. Any failure, including a Nothing document, is swallowed by the Catch,
            ' which clears Err and reports False.
            oTDoc.DisplayName() = oDisplayName
            f_AI_Doc_SetDisplayName = True
        Catch
            Err.Clear()
            f_AI_Doc_SetDisplayName = False
        End Try
    End Function

    'get the FullDocumentName of oTDoc
    Friend Function f_AI_Doc_GetFullDocumentName(
    ByVal oTDoc As Inventor.Document) _
    As String
        Try
            ' The name is returned as Inventor reports it and can be turned into a file name by
            ' f_AI_Doc_GetFullFileNameFromDocName. On any exception the result is Nothing, so
            ' check it before calling string methods on it.
            f_AI_Doc_GetFullDocumentName = oTDoc.FullDocumentName
        Catch
            Err.Clear()
            f_AI_Doc_GetFullDocumentName = Nothing
        End Try
    End Function

    'get the document type of oTDoc
    Friend Function f_AI_Doc_GetDocumentType(
                                            ByVal oTDoc As Inventor.Document) _
                                            As Inventor.DocumentTypeEnum
        Try
            f_AI_Doc_GetDocumentType = oTDoc.DocumentType()
        Catch
            Err.Clear()
            ' kUnknownDocumentType doubles as the failure value, so a caller cannot tell a failed
            ' read from a document whose type is reported as unknown.
            f_AI_Doc_GetDocumentType = DocumentTypeEnum.kUnknownDocumentType
        End Try
    End Function

    'get the ComponentDefinition of oTDoc
    Friend Function f_AI_Doc_GetComponentDefinition(
    ByVal oTDoc As Inventor.Document) _
   As Inventor.ComponentDefinition
        Try
            ' The definition comes from f_Document_CDEF. Whatever that call throws is swallowed
            ' here and turned into Nothing, so callers see one failure signal whatever the cause.
            f_AI_Doc_GetComponentDefinition = f_Document_CDEF(oTDoc)
        Catch
            Err.Clear()
            f_AI_Doc_GetComponentDefinition = Nothing
        End Try
    End Function


    ''' <summary>
    ''' False is returned both for a clean document and when reading Dirty fails, so False does not
    ''' prove there are no unsaved changes.
    ''' </summary>
    Friend Function f_AI_Doc_IsDirty(ByVal oTDoc As Inventor.Document) As Boolean
        Try
            If oTDoc.Dirty() = True Then
                f_AI_Doc_IsDirty = True
            Else
                f_AI_Doc_IsDirty = False
            End If
        Catch
            Err.Clear()
            f_AI_Doc_IsDirty = False
        End Try
    End Function

    ''' <summary>
    ''' True reports that the assignment succeeded, not the resulting flag. For example,
    ''' f_AI_Doc_SetDirty(doc, False) returns True after clearing the flag, and returns False only
    ''' when setting it raised.
    ''' </summary>
    Friend Function f_AI_Doc_SetDirty(ByVal oTDoc As Inventor.Document,
                                      ByVal oDirty As Boolean) _
                                      As Boolean
        Try
            If oDirty = True Then
                oTDoc.Dirty = True
            Else
                oTDoc.Dirty = False
            End If
            f_AI_Doc_SetDirty = True
        Catch
            Err.Clear()
            f_AI_Doc_SetDirty = False
        End Try
    End Function

    'the NeedsMigrating() property will get the Needs Migration status of oTDoc
    Friend Function f_AI_Doc_NeedsMigrating(
    ByVal oTDoc As Document) As Boolean
        ' As with the other Boolean readers, a failed read returns False, which looks the same as
        ' "no migration needed". f_AI_Doc_Migrate is the matching action.
        Try
            If oTDoc.NeedsMigrating() = True Then
                f_AI_Doc_NeedsMigrating = True
            Else
                f_AI_Doc_NeedsMigrating = False
            End If
        Catch
            Err.Clear()
            f_AI_Doc_NeedsMigrating = False
        End Try
    End Function

    ''' <summary>
    ''' False covers both an up-to-date document and a failed read. When the result is True,
    ''' f_AI_Doc_Update or f_AI_Doc_Update2 perform the update.
    ''' </summary>
    Friend Function f_AI_Doc_RequiresUpdate(ByVal oTDoc As Inventor.Document) As Boolean
        Try
            If oTDoc.RequiresUpdate() = True Then
                f_AI_Doc_RequiresUpdate = True
            Else
                f_AI_Doc_RequiresUpdate = False
            End If
        Catch
            Err.Clear()
            f_AI_Doc_RequiresUpdate = False
        End Try
    End Function

    'the IsModifiable property will find if oTDoc can be changed
    Friend Function f_AI_Doc_IsModifiable(
    ByVal oTDoc As Inventor.Document) As Boolean
        ' A read failure returns False, so callers that gate edits on this result will skip the
        ' document rather than attempt a change.
        Try
            If oTDoc.IsModifiable() = True Then
                f_AI_Doc_IsModifiable = True
            Else
                f_AI_Doc_IsModifiable = False
            End If
        Catch
            Err.Clear()
            f_AI_Doc_IsModifiable = False
        End Try
    End Function

    'the HasReferencesMissing property will tell if oTDoc has missing references
    Friend Function f_AI_Doc_HasReferencesMissing(
    ByVal oTDoc As Inventor.Document) As Boolean
        Try
            ' The property is reached by late binding through CObj, so it is looked up on the
            ' runtime object, and CBool converts whatever comes back. If that object has no such
            ' member or the call fails, the exception is caught and False is returned.
            f_AI_Doc_HasReferencesMissing = CBool(CObj(oTDoc).HasReferencesMissing)
        Catch
            Err.Clear()
            f_AI_Doc_HasReferencesMissing = False
        End Try
    End Function

    'the ReservedForWrite property will tell the ownership status of oTDoc
    Friend Function f_AI_Doc_GetReservedForWrite(ByVal oTDoc As Inventor.Document) _
                                                 As Boolean
        Try
            ' False is returned both when the document is not reserved for write and when the
            ' property cannot be read.
            f_AI_Doc_GetReservedForWrite = oTDoc.ReservedForWrite()
        Catch
            Err.Clear()
            f_AI_Doc_GetReservedForWrite = False
        End Try
    End Function

    ''' <summary>
    ''' The parameter is Object, so RecentChanges is resolved by late binding at run time. Nothing,
    ''' or an object without that member, yields 0, the same value a caller would get for zero.
    ''' </summary>
    Friend Function f_AI_Doc_GetRecentChanges(ByVal oTDoc As Object) _
                                              As Integer
        Try
            f_AI_Doc_GetRecentChanges = oTDoc.RecentChanges()
        Catch
            Err.Clear()
            f_AI_Doc_GetRecentChanges = 0
        End Try
    End Function

    Friend Function f_AI_Doc_GetActivatedObject(ByVal oTDoc As Object) _
                                                 As Object
        Try
            ' This is also late-bound on an Object parameter, so any object exposing
            ' ActivatedObject is accepted. On any exception the result is Nothing.
            f_AI_Doc_GetActivatedObject = oTDoc.ActivatedObject()
        Catch
            Err.Clear()
            f_AI_Doc_GetActivatedObject = Nothing
        End Try
    End Function

    '-----------------------------------------------------------------------
    'File and document save functions: Inventor.Document
    '-----------------------------------------------------------------------

    'save the specified document oTDoc
    Friend Function f_AI_Doc_Save(
    ByVal oTDoc As Inventor.Document) As Boolean
        Try
            ' Saves under the document's current file. True means Save returned without raising,
            ' and False means it raised, with the exception details discarded.
            oTDoc.Save()
            f_AI_Doc_Save = True
        Catch
            Err.Clear()
            f_AI_Doc_Save = False
        End Try
    End Function

    'save the specified document oTDoc
    Friend Function f_AI_Doc_SaveAs(
                                   ByVal oTDoc As Inventor.Document,
                                   ByVal oFullFileName As String,
                                   Optional ByVal oSaveCopyAs As Boolean = False) _
                                   As Boolean
        Try
            ' oSaveCopyAs is passed as Inventor's SaveCopyAs argument. With the default False, the
            ' document is saved under oFullFileName. With True, a copy is written to that path.
            ' Errors such as a bad path are reported only as False.
            oTDoc.SaveAs(oFullFileName, oSaveCopyAs)
            f_AI_Doc_SaveAs = True
        Catch
            Err.Clear()
            f_AI_Doc_SaveAs = False
        End Try
    End Function

    '-----------------------------------------------------------------------
    'File and document closing and activation functions:
    'Inventor.Document
    '-----------------------------------------------------------------------

    'close the document oTDoc with or without saving it
    Friend Function f_AI_Doc_Close(
    ByVal oTDoc As Inventor.Document,
    Optional ByVal oSkipSave As Boolean = False) _
    As Boolean
        Try
            ' oSkipSave is passed straight to Inventor's SkipSave argument, where True closes
            ' without saving changes. True here only means Close did not raise.
            oTDoc.Close(oSkipSave)
            f_AI_Doc_Close = True
        Catch
            Err.Clear()
            f_AI_Doc_Close = False
        End Try
    End Function

    'activate a document within its environment (according to its document)
    Friend Function f_AI_Doc_Activate(ByVal oTDoc As Inventor.Document) _
                                      As Boolean
        Try
            ' True only when Activate returned without raising. Any failure is reported as False
            ' with no detail kept.
            oTDoc.Activate()
            f_AI_Doc_Activate = True
        Catch
            Err.Clear()
            f_AI_Doc_Activate = False
        End Try
    End Function

    '-----------------------------------------------------------------------
    ' Document update and rebuild functions: Inventor.Document
    '-----------------------------------------------------------------------

    'update all model data in oTDoc
    Friend Function f_AI_Doc_Update(
    ByVal oTDoc As Inventor.Document) As Boolean
        Try
            ' Update gives no value here, so True just means it did not raise. f_AI_Doc_Update2
            ' instead returns Inventor's own Boolean result.
            oTDoc.Update()
            f_AI_Doc_Update = True
        Catch
            Err.Clear()
            f_AI_Doc_Update = False
        End Try
    End Function

    'will Update() the oTDoc document
    Friend Function f_AI_Doc_Update2(
    ByVal oTDoc As Document,
    Optional ByVal oAcceptErrorsAndContinue As Boolean = False) As Boolean
        Try
            ' The Boolean comes from Update2 itself, with oAcceptErrorsAndContinue passed through.
            ' An exception also gives False, so False means either Inventor reported failure or
            ' the call raised.
            f_AI_Doc_Update2 = oTDoc.Update2(oAcceptErrorsAndContinue)
        Catch
            Err.Clear()
            f_AI_Doc_Update2 = False
        End Try
    End Function

    'rebuild all model data in oTDoc
    Friend Function f_AI_Doc_Rebuild(
    ByVal oTDoc As Inventor.Document) As Boolean
        Try
            ' The success rule matches f_AI_Doc_Update: True only means Rebuild did not raise.
            oTDoc.Rebuild()
            f_AI_Doc_Rebuild = True
        Catch
            Err.Clear()
            f_AI_Doc_Rebuild = False
        End Try
    End Function

    'migrate oTDoc
    Friend Function f_AI_Doc_Migrate(
    ByVal oTDoc As Document) As Boolean
        Try
            ' Pairs with f_AI_Doc_NeedsMigrating, which reports the status this acts on. The
            ' result only tells whether Migrate raised.
            oTDoc.Migrate()
            f_AI_Doc_Migrate = True
        Catch
            Err.Clear()
            f_AI_Doc_Migrate = False
        End Try
    End Function

    '----------------------------------------------------------------------
    'Reference resolution functions: Inventor.Document
    '----------------------------------------------------------------------

    'resolve reference files for oTDoc
    Friend Function f_AI_Doc_ResolveFile(
    ByVal oTDoc As Inventor.Document) _
    As Boolean
        Try
            ' ResolveFile is invoked late-bound through CObj, so the call is matched to a member
            ' on the runtime object. A missing member and a failed resolve both return False.
            Call CObj(oTDoc).ResolveFile()
            f_AI_Doc_ResolveFile = True
        Catch
            Err.Clear()
            f_AI_Doc_ResolveFile = False
        End Try
    End Function

    Friend Function f_AI_Doc_GetReferencedDocuments(ByVal oTDoc As Inventor.Document) _
                                        As List(Of Inventor.Document)
        Try
            ' The references are gathered into a new List. A document with no references yields an
            ' empty list. Any exception during enumeration discards the partial list and returns
            ' Nothing.
            Dim oReferencedDocuments As List(Of Inventor.Document) = New List(Of Inventor.Document)
            For Each oDoc As Inventor.Document In oTDoc.ReferencedDocuments
                oReferencedDocuments.Add(oDoc)
            Next
            f_AI_Doc_GetReferencedDocuments = oReferencedDocuments
        Catch
            Err.Clear()
            f_AI_Doc_GetReferencedDocuments = Nothing
        End Try
    End Function

    Friend Function f_AI_Doc_GetAllReferencedDocuments(ByVal oTDoc As Inventor.Document) _
                                        As List(Of Inventor.Document)
        Try
            Dim oReferencedDocuments As List(Of Inventor.Document) = New List(Of Inventor.Document)
            ' AllReferencedDocuments is used instead of ReferencedDocuments, so indirectly
            ' referenced documents are included as well. The empty and Nothing rules match
            ' f_AI_Doc_GetReferencedDocuments.
            For Each oDoc As Inventor.Document In oTDoc.AllReferencedDocuments
                oReferencedDocuments.Add(oDoc)
            Next
            f_AI_Doc_GetAllReferencedDocuments = oReferencedDocuments
        Catch
            Err.Clear()
            f_AI_Doc_GetAllReferencedDocuments = Nothing
        End Try
    End Function

    Friend Function f_AI_Doc_GetReferencedDocumentDescriptors(ByVal oTDoc As Inventor.Document) _
                                      As List(Of Inventor.DocumentDescriptor)
        Try
            Dim oReferencedDocumentDescriptors As List(Of Inventor.DocumentDescriptor) = New List(Of Inventor.DocumentDescriptor)
            ' Each gathered descriptor can be passed to the f_AI_Doc_Descriptor* helpers below to
            ' read its name, its document and its missing or suppressed state. An empty collection
            ' gives an empty list, and a failure gives Nothing.
            For Each oDoc As Inventor.DocumentDescriptor In oTDoc.ReferencedDocumentDescriptors
                oReferencedDocumentDescriptors.Add(oDoc)
            Next
            f_AI_Doc_GetReferencedDocumentDescriptors = oReferencedDocumentDescriptors
        Catch
            Err.Clear()
            f_AI_Doc_GetReferencedDocumentDescriptors = Nothing
        End Try
    End Function

    Friend Function f_AI_Doc_DescriptorReferencedDocument(ByVal oDescriptor As Inventor.DocumentDescriptor) _
                                        As Inventor.Document
        Try
            ' Any exception while reading ReferencedDocument yields Nothing, so a caller that
            ' needs the document must test for Nothing before using it.
            f_AI_Doc_DescriptorReferencedDocument = oDescriptor.ReferencedDocument
        Catch
            Err.Clear()
            f_AI_Doc_DescriptorReferencedDocument = Nothing
        End Try
    End Function

    Friend Function f_AI_Doc_DescriptorFullDocumentName(
                                      ByVal oDescriptor As Inventor.DocumentDescriptor) _
                                      As String
        Try
            ' Reads the name from the descriptor, not from the referenced document. The result can
            ' be passed to f_AI_Doc_GetFullFileNameFromDocName, and is Nothing on failure.
            f_AI_Doc_DescriptorFullDocumentName = oDescriptor.FullDocumentName
        Catch
            Err.Clear()
            f_AI_Doc_DescriptorFullDocumentName = Nothing
        End Try
    End Function

    Friend Function f_AI_Doc_DescriptorReferenceMissing(
                                        ByVal oDescriptor As Inventor.DocumentDescriptor) _
                                        As Boolean
        Try
            ' False is also the failure value, so a descriptor that cannot be read looks like one
            ' whose reference is present.
            f_AI_Doc_DescriptorReferenceMissing = oDescriptor.ReferenceMissing
        Catch
            Err.Clear()
            f_AI_Doc_DescriptorReferenceMissing = False
        End Try
    End Function

    Friend Function f_AI_Doc_DescriptorReferenceSuppressed(
                                    ByVal oDescriptor As Inventor.DocumentDescriptor) _
                                    As Boolean
        Try
            ' Same fallback as f_AI_Doc_DescriptorReferenceMissing: a read failure reports the
            ' reference as not suppressed.
            f_AI_Doc_DescriptorReferenceSuppressed = oDescriptor.ReferenceSuppressed
        Catch
            Err.Clear()
            f_AI_Doc_DescriptorReferenceSuppressed = False
        End Try
    End Function

    '------------------------------------------------------------------------
    'FileManager: Inventor.FileManager - Inventor.Application.FileManager
    '------------------------------------------------------------------------
    Friend Function f_AI_Doc_RefreshAllDocuments() As Boolean
        Try
            ' Goes through the application object from GetApplication. A failure in that call or
            ' in RefreshAllDocuments returns False.
            Call GetApplication().FileManager.RefreshAllDocuments()
            f_AI_Doc_RefreshAllDocuments = True
        Catch
            Err.Clear()
            f_AI_Doc_RefreshAllDocuments = False
        End Try
    End Function

    Friend Function f_AI_Doc_GetFullFileNameFromDocName(ByVal oFullDocumentName As String) As String
        Try
            ' Maps a full document name, such as one from f_AI_Doc_GetFullDocumentName or
            ' f_AI_Doc_DescriptorFullDocumentName, to a file name through
            ' FileManager.GetFullFileName. The result is Nothing on failure.
            f_AI_Doc_GetFullFileNameFromDocName = GetApplication().FileManager.GetFullFileName(oFullDocumentName)
        Catch
            Err.Clear()
            f_AI_Doc_GetFullFileNameFromDocName = Nothing
        End Try
    End Function

    Friend Function f_AI_Doc_IsInventorComponent(ByVal oFullFileName As String) _
                                        As Boolean
        Try
            ' Works on a path string rather than an open Document. A failed call is reported the
            ' same way as a non-component file, as False.
            f_AI_Doc_IsInventorComponent = GetApplication().FileManager.IsInventorComponent(oFullFileName)
        Catch
            Err.Clear()
            f_AI_Doc_IsInventorComponent = False
        End Try
    End Function

    Friend Function f_AI_Doc_GetModelStates(ByVal oFullFileName As String) As String()
        Try
            ' Returns the array from FileManager.GetModelStates for oFullFileName. Nothing signals
            ' failure, so do not index into the result without checking it.
            f_AI_Doc_GetModelStates = GetApplication().FileManager.GetModelStates(oFullFileName)
        Catch
            Err.Clear()
            f_AI_Doc_GetModelStates = Nothing
        End Try
    End Function

    Friend Function f_AI_Doc_ReferencedDocumentCount(ByVal oFullFileName As String) As Integer
        Try
            ' -1 marks failure and stays distinct from a genuine count of 0 references, so callers
            ' should test for a negative result.
            f_AI_Doc_ReferencedDocumentCount = GetApplication().FileManager.ReferencedDocumentCount(oFullFileName)
        Catch
            Err.Clear()
            f_AI_Doc_ReferencedDocumentCount = -1
        End Try
    End Function

    '----------------------------------------------------------------------
    ' Browser input functions: Inventor.BrowserPane
    '----------------------------------------------------------------------

    'the BrowserPanes property will find a specified pane
    Friend Function f_AI_Doc_GetBrowserPane(
    ByVal oTDoc As Inventor.Document,
    ByVal oName As String) As Inventor.BrowserPane
        Try
            ' On success, Return leaves the function. If the name lookup raises, execution falls
            ' past the Catch to the assignment below, so the function returns Nothing.
            Return oTDoc.BrowserPanes(oName)
        Catch
            Err.Clear()
        End Try
        f_AI_Doc_GetBrowserPane = Nothing
    End Function

    Friend Function f_AI_Doc_IsComponentDefContentMember(ByVal oTDoc As Inventor.Document) _
                                           As Boolean
        Try
            ' ComponentDefinition is looked up late-bound through CObj on the runtime document. If
            ' that lookup or IsContentMember raises, execution falls through to the False
            ' assignment below.
            Return CObj(oTDoc).ComponentDefinition.IsContentMember()
        Catch
            Err.Clear()
        End Try
        f_AI_Doc_IsComponentDefContentMember = False
    End Function

    '-------------------------------------------------------------------------
    '- Document input functions: Inventor.AssemblyDocument
    '-------------------------------------------------------------------------
    'return the ComponentOccurrences object of an assembly component definition
    Friend Function f_AI_Asm_GetOccurrences(
    ByVal oAsmDef As Inventor.AssemblyComponentDefinition) _
    As Inventor.ComponentOccurrences
        Try
            ' The helpers that take an AssemblyComponentDefinition all call this first. A Nothing
            ' definition or a failed read therefore reaches them as Nothing occurrences.
            f_AI_Asm_GetOccurrences = oAsmDef.Occurrences
        Catch
            Err.Clear()
            f_AI_Asm_GetOccurrences = Nothing
        End Try
    End Function

    Friend Function f_AI_Asm_ListTopLevelOccurrences(ByVal oAsmDef As Inventor.AssemblyComponentDefinition) As List(Of Inventor.ComponentOccurrence)
        Try
            Dim oOccs As Inventor.ComponentOccurrences = f_AI_Asm_GetOccurrences(oAsmDef)
            ' Nothing here means the definition was missing or unreadable, and it is passed on as
            ' Nothing. An assembly with no occurrences instead reaches the loop and returns an
            ' empty list.
            If oOccs Is Nothing Then Return Nothing
            Dim oResult As New List(Of Inventor.ComponentOccurrence)
            For Each oOcc As ComponentOccurrence In oOccs
                oResult.Add(oOcc)
            Next
            f_AI_Asm_ListTopLevelOccurrences = oResult
        Catch
            Err.Clear()
            f_AI_Asm_ListTopLevelOccurrences = Nothing
        End Try
    End Function

    Friend Function f_AI_Asm_ListAllLeafOccurrences(ByVal oAsmDef As Inventor.AssemblyComponentDefinition) As List(Of Inventor.ComponentOccurrence)
        Try
            Dim oOccs As Inventor.ComponentOccurrences = f_AI_Asm_GetOccurrences(oAsmDef)
            If oOccs Is Nothing Then Return Nothing
            Dim oResult As New List(Of Inventor.ComponentOccurrence)
            ' AllLeafOccurrences walks the whole hierarchy and yields only its bottom-level
            ' occurrences. Unlike f_AI_Asm_ListTopLevelOccurrences, subassembly occurrences
            ' themselves are left out.
            For Each oOcc As ComponentOccurrence In oOccs.AllLeafOccurrences
                oResult.Add(oOcc)
            Next
            f_AI_Asm_ListAllLeafOccurrences = oResult
        Catch
            Err.Clear()
            f_AI_Asm_ListAllLeafOccurrences = Nothing
        End Try
    End Function

    Friend Function f_AI_Asm_OccurrenceCount(ByVal oAsmDef As Inventor.AssemblyComponentDefinition) As Integer
        Try
            Dim oOccs As Inventor.ComponentOccurrences = f_AI_Asm_GetOccurrences(oAsmDef)
            ' Return Nothing in an Integer function returns 0. So a missing definition, a failed
            ' read in the Catch below and an empty assembly all give 0.
            If oOccs Is Nothing Then Return Nothing
            Return oOccs.Count
        Catch
            Err.Clear()
            Return 0
        End Try
    End Function

    Friend Function f_AI_Asm_FindOccurrenceByName(ByVal oAsmDef As Inventor.AssemblyComponentDefinition, ByVal oName As String) As Inventor.ComponentOccurrence
        Try
            Dim oOccs As Inventor.ComponentOccurrences = f_AI_Asm_GetOccurrences(oAsmDef)
            If oOccs Is Nothing Then Return Nothing
            ' Looks the name up in the collection from f_AI_Asm_GetOccurrences. Any exception from
            ' ItemByName returns Nothing, so Nothing covers both a missing definition and a failed
            ' lookup.
            Return oOccs.ItemByName(oName)
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

    Friend Function f_AI_Asm_GetSubOccurrences(ByVal oOcc As Inventor.ComponentOccurrence) As List(Of Inventor.ComponentOccurrence)
        Try
            Dim oResult As New List(Of Inventor.ComponentOccurrence)
            ' Collects only the next level down. Calling this again on each result walks deeper,
            ' whereas f_AI_Asm_ListAllLeafOccurrences flattens to the leaves in one call. A
            ' failure mid-loop returns Nothing.
            For Each oSub As ComponentOccurrence In oOcc.SubOccurrences
                oResult.Add(oSub)
            Next
            f_AI_Asm_GetSubOccurrences = oResult
        Catch
            Err.Clear()
            f_AI_Asm_GetSubOccurrences = Nothing
        End Try
    End Function

    Friend Function f_AI_Asm_GetOccName(ByVal oOcc As Inventor.ComponentOccurrence) As String
        Try
            f_AI_Asm_GetOccName = oOcc.Name()
        Catch
            Err.Clear()
            f_AI_Asm_GetOccName = Nothing
        End Try
    End Function

    Friend Function f_AI_Asm_OccParentDocument(ByVal oOcc As Inventor.ComponentOccurrence) As Inventor.AssemblyDocument
        Try
            ' Climbs two levels, the occurrence's Parent and then that object's Parent, which must
            ' convert to AssemblyDocument. If either step or the conversion fails, Nothing is
            ' returned.
            f_AI_Asm_OccParentDocument = oOcc.Parent.Parent
        Catch
            Err.Clear()
            f_AI_Asm_OccParentDocument = Nothing
        End Try
    End Function

    Friend Function f_AI_Asm_GetOccVisible(ByVal oOcc As Inventor.ComponentOccurrence) As Boolean
        Try
            ' False is returned both for a hidden occurrence and for a failed read.
            f_AI_Asm_GetOccVisible = oOcc.Visible
        Catch
            Err.Clear()
            f_AI_Asm_GetOccVisible = False
        End Try
    End Function

    Friend Function f_AI_Asm_GetOccSuppressed(ByVal oOcc As Inventor.ComponentOccurrence) As Boolean
        Try
            ' A failed read reports the occurrence as not suppressed, the same fallback the
            ' grounded and adaptive readers below use.
            f_AI_Asm_GetOccSuppressed = oOcc.Suppressed
        Catch
            Err.Clear()
            f_AI_Asm_GetOccSuppressed = False
        End Try
    End Function

    Friend Function f_AI_Asm_GetOccGrounded(ByVal oOcc As Inventor.ComponentOccurrence) As Boolean
        Try
            f_AI_Asm_GetOccGrounded = oOcc.Grounded
        Catch
            Err.Clear()
            f_AI_Asm_GetOccGrounded = False
        End Try
    End Function

    Friend Function f_AI_Asm_GetOccAdaptive(ByVal oOcc As Inventor.ComponentOccurrence) As Boolean
        Try
            f_AI_Asm_GetOccAdaptive = oOcc.Adaptive
        Catch
            Err.Clear()
            f_AI_Asm_GetOccAdaptive = False
        End Try
    End Function

    Friend Function f_AI_Asm_GetOccTransformation(ByVal oOcc As Inventor.ComponentOccurrence) As Inventor.Matrix
        Try
            ' Returns the occurrence's Transformation matrix as Inventor gives it. The result is
            ' Nothing on failure, so check it before reading the matrix.
            f_AI_Asm_GetOccTransformation = oOcc.Transformation
        Catch
            Err.Clear()
            f_AI_Asm_GetOccTransformation = Nothing
        End Try
    End Function

    Friend Function f_AI_Asm_GetOccDefinition(ByVal oOcc As Inventor.ComponentOccurrence) As Inventor.ComponentDefinition
        Try
            ' To be used with the f_AI_Asm_* list helpers, the returned definition must be an
            ' AssemblyComponentDefinition. Any read failure returns Nothing.
            f_AI_Asm_GetOccDefinition = oOcc.Definition
        Catch
            Err.Clear()
            f_AI_Asm_GetOccDefinition = Nothing
        End Try
    End Function

    Friend Function f_AI_Asm_GetOccReferencedDocumentDescriptor(ByVal oOcc As Inventor.ComponentOccurrence) As Inventor.DocumentDescriptor
        Try
            ' The descriptor can go to the f_AI_Doc_Descriptor* helpers to check whether the
            ' occurrence's file reference is missing or suppressed.
            f_AI_Asm_GetOccReferencedDocumentDescriptor = oOcc.ReferencedDocumentDescriptor
        Catch
            Err.Clear()
            f_AI_Asm_GetOccReferencedDocumentDescriptor = Nothing
        End Try
    End Function

    Friend Function f_AI_Asm_GetOccReferencedFileName(ByVal oOcc As Inventor.ComponentOccurrence) As String
        Try
            ' Builds on f_AI_Asm_GetOccReferencedDocumentDescriptor, which absorbs its own errors,
            ' so a Nothing from it is returned directly. The resulting full document name can be
            ' converted with f_AI_Doc_GetFullFileNameFromDocName.
            Dim oDesc As Inventor.DocumentDescriptor = f_AI_Asm_GetOccReferencedDocumentDescriptor(oOcc)
            If oDesc Is Nothing Then Return Nothing
            f_AI_Asm_GetOccReferencedFileName = oDesc.FullDocumentName
        Catch
            Err.Clear()
            f_AI_Asm_GetOccReferencedFileName = Nothing
        End Try
    End Function
End Class
