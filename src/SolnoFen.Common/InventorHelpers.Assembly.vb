' Wraps Inventor API calls for assembly occurrences, component definitions, model states, derived
' parts and document or file descriptors, so that callers get a neutral default (Nothing, False or
' String.Empty) instead of an exception. The content-center check runs from
' F_Assembly_RefDoc_IS_ContentCenterMember through f_Assembly_OCCurrences_of_RefDoc to
' f_Assembly_OCCS_IS_ContentCenterMember. Suppression is switched around that check through
' f_Assembly_oCC_Supression_alsoifProxy and f_OCCS_Occ_Suppress. Where a loaded document cannot be
' reached from an occurrence, f_Doc_From_DocumentDescriptor resolves one from the descriptor.
Imports System.Runtime.InteropServices
Imports Inventor

Partial Friend Class InventorHelpers


#Region "Assembly OccurrencES  members"
    ''' <summary>
    ''' Resolves the occurrence's document first through f_Assembly_OCCS_OCC_REF_Doc and then
    ''' through its descriptor. It returns False when neither gives a document or when any
    ''' late-bound call throws.
    ''' </summary>
    Friend Function f_Assembly_OCCS_IS_ContentCenterMember(oCC As Object) As Boolean
        Try
            Dim oRefDoc As Document = f_Assembly_OCCS_OCC_REF_Doc(oCC)
            If oRefDoc Is Nothing Then oRefDoc = f_Doc_From_DocumentDescriptor(oCC.ReferencedDocumentDescriptor, False)
            If oRefDoc Is Nothing Then Return False
            ' CBool makes any nonzero BOMStructure value True. In that case the occurrence is
            ' suppressed before the flag is read and unsuppressed after it.
            Dim oABBSative As Boolean = CBool(oCC.BOMStructure)
            If oABBSative Then f_Assembly_oCC_Supression_alsoifProxy(oCC, True)
            Dim oCCIsContentCenter As Boolean = False
            ' GetNestedBoolFlag is consulted only for documents from the content center. Any other
            ' document leaves the result False.
            If f_Document_IS_From_ContentCenter(oRefDoc) = True Then oCCIsContentCenter = GetNestedBoolFlag(oCC)
            If oABBSative Then f_Assembly_oCC_Supression_alsoifProxy(oCC, False)
            Return oCCIsContentCenter
        Catch
            Err.Clear()
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Searches occurrences at every depth, not just the first level. A Nothing collection falls
    ''' back to the document-level check.
    ''' </summary>
    Friend Function F_Assembly_RefDoc_IS_ContentCenterMember(oAssDoc As AssemblyDocument, oRefDoc As Document) As Boolean
        Dim oAllOccs As ObjectCollection
        oAllOccs = f_Assembly_OCCurrences_of_RefDoc(oAssDoc, oRefDoc, False)
        If oAllOccs Is Nothing Then Return f_Document_IS_a_ContentCenterMember(oRefDoc)
        Dim oIsACCMember As Boolean = False
        Dim oOcc As Object
        ' Suppressed occurrences are skipped unless they are the last item, so the first
        ' unsuppressed one decides. With three occurrences all suppressed, the third is
        ' unsuppressed, checked, then suppressed again.
        For i As Integer = 1 To oAllOccs.Count
            oOcc = oAllOccs.Item(i)
            If Not (oOcc.Suppressed And i < oAllOccs.Count) Then
                ' oIsACCMember holds the Suppressed value here, so a suppressed occurrence is
                ' unsuppressed for the check and suppressed again after it.
                If oOcc.Suppressed Then
                    oIsACCMember = oOcc.Suppressed
                    f_Assembly_oCC_Supression_alsoifProxy(oOcc, False)
                End If
                Dim oRes As Boolean = f_Assembly_OCCS_IS_ContentCenterMember(oOcc)
                If oIsACCMember Then f_Assembly_oCC_Supression_alsoifProxy(oOcc, True)
                Return oRes
            End If
        Next
        ' Reached only for an empty collection, because the last item always passes the test
        ' above.
        Return f_Document_IS_a_ContentCenterMember(oRefDoc)
    End Function
    ''' <summary>
    ''' Always returns False, so callers cannot tell whether the change took effect. Objects other
    ''' than occurrences or occurrence proxies are ignored.
    ''' </summary>
    Friend Function f_Assembly_oCC_Supression_alsoifProxy(oCC As Object, oNewValue As Boolean) As Boolean
        Try
            Dim oSuppressOCC As ComponentOccurrence = Nothing
            If oCC.Type = ObjectTypeEnum.kComponentOccurrenceProxyObject Then
                ' A proxy is not suppressed itself. The first immediate occurrence of its
                ' ReferencedRow is suppressed instead.
                oSuppressOCC = CType(oCC.ReferencedRow, ComponentDefinitionReference).ImmediateOccurrences(1)
            ElseIf oCC.Type = ObjectTypeEnum.kComponentOccurrenceObject Then
                oSuppressOCC = oCC
            End If
            If oSuppressOCC IsNot Nothing Then f_OCCS_Occ_Suppress(oSuppressOCC, True, oNewValue)
        Catch
            Err.Clear()
        End Try
        Return False
    End Function
    ''' <summary>
    ''' oFirstLevel True limits the search to the assembly's top-level occurrences. False returns
    ''' every referenced occurrence at any depth.
    ''' </summary>
    Friend Function f_Assembly_OCCurrences_of_RefDoc(oAssDoc As AssemblyDocument, oRefDoc As Document, oFirstLevel As Boolean) As ObjectCollection
        Dim oCDEF As AssemblyComponentDefinition = f_Document_CDEF(oAssDoc)
        Try
            If oFirstLevel = False Then Return f_Assembly_oCCS_Alloccurences_of_Document(oCDEF, oRefDoc)
            Return f_Assembly_Get_FirstLevelOCCS_of_Ref_Document(oCDEF, oRefDoc)
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
#End Region

#Region "Component DEFinition members"
    ''' <summary>
    ''' Late binding through CObj lets any document type that exposes ComponentDefinition work here.
    ''' Types without it yield Nothing.
    ''' </summary>
    Friend Function f_Document_CDEF(oTDoc As Document) As ComponentDefinition
        Try
            Return CObj(oTDoc).ComponentDefinition
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    Friend Function f_CDEF_PartFeatures(oCDEF As PartComponentDefinition) As PartFeatures
        Try
            Return oCDEF.Features
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
#End Region

#Region "Component DEFinition ModelStates Members"
    ''' <summary>
    ''' Copies the ModelStates enumerable into an ObjectCollection. f_CDEF_ModelStates returns the
    ''' raw late-bound object instead.
    ''' </summary>
    Friend Function f_CDEF_ModelStates_Collection(oCDEF As ComponentDefinition) As ObjectCollection
        Try
            Return f_OBJColl_CopyValuesFromOBJEnumsToObJColl(CObj(oCDEF).ModelStates)
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    Friend Function f_CDEF_ModelStates(oCDEF As ComponentDefinition) As Object
        Try
            Return CObj(oCDEF).ModelStates
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
#End Region

#Region "Component DEFinition ReferenceComponents Members"
    Friend Function f_CDEF_ReferenceComponents(oCDEF As ComponentDefinition) As ReferenceComponents
        Try
            Return CObj(oCDEF).ReferenceComponents
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns Nothing both when ReferenceComponents cannot be read and when reading
    ''' DerivedPartComponents throws.
    ''' </summary>
    Friend Function f_CDEF_ReferenceComponents_DerivedPartComponents(oCDEF As ComponentDefinition) As DerivedPartComponents
        Try
            Dim oRefComps As ReferenceComponents = f_CDEF_ReferenceComponents(oCDEF)
            If oRefComps Is Nothing Then Return Nothing
            Return oRefComps.DerivedPartComponents
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    Friend Function f_DerivedPartComponents_Add(ByRef oDerivedPartComponents As DerivedPartComponents, oDefinition As DerivedPartDefinition) As DerivedPartComponent
        Try
            Return oDerivedPartComponents.Add(oDefinition)
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
#End Region

#Region "DerivedPartEntity"
    ''' <summary>
    ''' When a value is supplied, it is converted with CBool and written before being read back. A
    ''' False result can therefore mean either not included or a failure.
    ''' </summary>
    Friend Function f_DerivedPartEntity_IncludeEntity(ByRef oDerEntity As DerivedPartEntity, Optional oVerwriteValue As Object = Nothing) As Boolean
        Try
            If oVerwriteValue IsNot Nothing Then oDerEntity.IncludeEntity = CBool(oVerwriteValue)
            Return oDerEntity.IncludeEntity
        Catch
            Err.Clear()
        End Try
        Return False
    End Function
#End Region

#Region "DerivedPartUniformScaleDef"
    Friend Function f_CDEF_ReferenceComponents_DerivedPartComponents_CreateUniformScaleDef(ByRef derivedDefs As DerivedPartComponents, oFullFileName As String) As DerivedPartUniformScaleDef
        Try
            Return derivedDefs.CreateUniformScaleDef(oFullFileName)
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' An empty or Nothing name leaves the active design view unchanged, so the call only reads it.
    ''' </summary>
    Friend Function f_DerivedPartUniformScaleDef_ActiveDesignViewRepresentation(ByRef oDerivedPartUniformScaleDef As DerivedPartUniformScaleDef, Optional oDesignViewName As String = Nothing) As String
        Try
            If f_String_IsNotEmptyAndNotNothing(oDesignViewName) Then oDerivedPartUniformScaleDef.ActiveDesignViewRepresentation = oDesignViewName
            Return oDerivedPartUniformScaleDef.ActiveDesignViewRepresentation
        Catch
            Err.Clear()
        End Try
        Return String.Empty
    End Function
    ''' <summary>
    ''' Follows the same read-or-overwrite pattern as f_DerivedPartEntity_IncludeEntity: Nothing
    ''' reads, any other value is written through CBool.
    ''' </summary>
    Friend Function f_DerivedPartUniformScaleDef_ReducedMemoryMode(ByRef oDerivedPartUniformScaleDef As DerivedPartUniformScaleDef, Optional oReducedMemoryMode As Object = Nothing) As Boolean
        Try
            If oReducedMemoryMode IsNot Nothing Then oDerivedPartUniformScaleDef.ReducedMemoryMode = CBool(oReducedMemoryMode)
            Return oDerivedPartUniformScaleDef.ReducedMemoryMode
        Catch
            Err.Clear()
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Returns True only when ExcludeAll completes without throwing. IncludeAll below follows the
    ''' same rule.
    ''' </summary>
    Friend Function f_DerivedPartUniformScaleDef_ExcludeAll(ByRef oDerivedPartUniformScaleDef As DerivedPartUniformScaleDef) As Boolean
        Try
            oDerivedPartUniformScaleDef.ExcludeAll()
            Return True
        Catch
            Err.Clear()
        End Try
        Return False
    End Function
    Friend Function f_DerivedPartUniformScaleDef_IncludeAll(ByRef oDerivedPartUniformScaleDef As DerivedPartUniformScaleDef) As Boolean
        Try
            oDerivedPartUniformScaleDef.IncludeAll()
            Return True
        Catch
            Err.Clear()
        End Try
        Return False
    End Function
#End Region

#Region "Private Implementation"
    ''' <summary>
    ''' Walks only the top-level Occurrences. A suppressed occurrence is resolved through its
    ''' descriptor, and others go through f_Assembly_OCCS_OCC_REF_Doc with the descriptor as
    ''' fallback.
    ''' </summary>
    Friend Function f_Assembly_Get_FirstLevelOCCS_of_Ref_Document(oCDEF As AssemblyComponentDefinition, ByVal oRefDoc As Document) As ObjectCollection
        Dim oFirstOccs As ObjectCollection = f_OBJColl_Create_New_OBJColl()
        For Each oCC As ComponentOccurrence In oCDEF.Occurrences
            Dim oTDoc As Document
            If oCC.Suppressed Then
                oTDoc = f_Doc_From_DocumentDescriptor(oCC.ReferencedDocumentDescriptor, False)
            Else
                oTDoc = f_Assembly_OCCS_OCC_REF_Doc(oCC)
            End If
            If oTDoc Is Nothing Then oTDoc = f_Doc_From_DocumentDescriptor(oCC.ReferencedDocumentDescriptor, False)
            Try
                ' Skips occurrences whose resolved document name differs from the descriptor's
                ' name. Occurrences where the comparison throws, such as when no document was
                ' resolved, are skipped too.
                If oCC.ReferencedDocumentDescriptor.FullDocumentName <> oTDoc.FullDocumentName Then Continue For
            Catch
                Continue For
            End Try
            If f_is_the_Same_Doc(oTDoc, oRefDoc) Then oFirstOccs.Add(oCC)
        Next
        S_OBJColl_UpdateIfEmpty(oFirstOccs)
        Return oFirstOccs
    End Function
    ''' <summary>
    ''' AllReferencedOccurrences can return occurrences from nested subassemblies, which may be
    ''' proxies. f_Assembly_oCC_Supression_alsoifProxy accepts that case.
    ''' </summary>
    Friend Function f_Assembly_oCCS_Alloccurences_of_Document(oCDEF As AssemblyComponentDefinition, oRefDoc As Document) As ObjectCollection
        Try
            Return f_OBJColl_CopyValuesFromOBJEnumsToObJColl(oCDEF.Occurrences.AllReferencedOccurrences(oRefDoc))
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
#End Region

#Region "Component Occurrence Assembly Members"
    ''' <summary>
    ''' Without oVerwrite it only reads. When writing, Visible is set only if it differs, and the
    ''' value read back afterwards is returned.
    ''' </summary>
    Friend Function f_OCCS_Occ_Visibility(oCC As Object, Optional oVerwrite As Boolean = False, Optional oNewValue As Boolean = True) As Boolean
        Try
            If oVerwrite = False Then Return oCC.Visible
            If oCC.Visible <> oNewValue Then oCC.Visible = oNewValue
            Return oCC.Visible
        Catch
            Err.Clear()
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Reads by default. With oVerwrite, oNewValue False unsuppresses and True suppresses, each
    ''' only when the state differs, and the state read back afterwards is returned.
    ''' </summary>
    Friend Function f_OCCS_Occ_Suppress(oCC As Object, Optional oVerwrite As Boolean = False, Optional oNewValue As Boolean = False) As Boolean
        Try
            If oVerwrite = False Then
                Return oCC.Suppressed
            ElseIf oNewValue = False Then
                If oCC.Suppressed Then oCC.Unsuppress()
            Else
                If oCC.Suppressed = False Then oCC.Suppress()
            End If
            Return oCC.Suppressed
        Catch
            Err.Clear()
        End Try
        Return False
    End Function
    Friend Function f_OCCS_Occ_Edit(oCC As Object) As Boolean
        Try
            oCC.Edit()
            ' Lets the user interface process pending events after entering in-place edit.
            ' f_OCCS_Occ_ExitEdit does the same on exit.
            S_App_UserInterfaceManager_DoEvents()
            Return True
        Catch
            Err.Clear()
        End Try
        Return False
    End Function
    Friend Function f_OCCS_Occ_ExitEdit(oCC As Object, Optional oExitTypeEnum As ExitTypeEnum = ExitTypeEnum.kExitToParent) As Boolean
        Try
            oCC.ExitEdit(oExitTypeEnum)
            S_App_UserInterfaceManager_DoEvents()
            Return True
        Catch
            Err.Clear()
        End Try
        Return False
    End Function
    ''' <summary>
    ''' oGrounded is compared late-bound and written only when supplied and different from the
    ''' current value.
    ''' </summary>
    Friend Function f_OCCS_Occ_Grounded(ByRef oCC As Object, Optional oGrounded As Object = Nothing) As Boolean
        Try
            If oGrounded IsNot Nothing AndAlso oCC.Grounded <> oGrounded Then oCC.Grounded = oGrounded
            Return oCC.Grounded
        Catch
            Err.Clear()
        End Try
        Return False
    End Function
    Friend Function f_OCCS_Occ_ParentOccurrence(oCC As Object) As Object
        Try
            Return oCC.ParentOccurrence
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
#End Region

#Region "Component OCCurrenceS Assembly Members"
    Friend Function f_Assembly_CDEF_OCCS(oCDEF As AssemblyComponentDefinition) As ComponentOccurrences
        Try
            Return oCDEF.Occurrences
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Adds a new occurrence of the named file, placed by the given transformation matrix. Nothing
    ''' is returned if the occurrences collection or the add fails.
    ''' </summary>
    Friend Function f_OCCS_Add(ByRef oCDEF As AssemblyComponentDefinition, oFullDocumentName As String, oPosition As Matrix) As ComponentOccurrence
        Try
            Return f_Assembly_CDEF_OCCS(oCDEF).Add(oFullDocumentName, oPosition)
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' oReplaceAll is passed straight to Replace. The function returns False on any exception.
    ''' </summary>
    Friend Function f_Assembly_Replace_Components(oCC As ComponentOccurrence, oNewFile As String, oReplaceAll As Boolean) As Boolean
        Try
            oCC.Replace(oNewFile, oReplaceAll)
            Return True
        Catch
            Err.Clear()
            f_Assembly_Replace_Components = False
        End Try
    End Function
#End Region

#Region "Document Descriptor"
    Private Function GetReferencedDocument(oDDescriptor As DocumentDescriptor) As Document
        Try
            Return oDDescriptor.ReferencedDocument
        Catch
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Tries the already loaded ReferencedDocument first, then a lookup by full document name using
    ''' oVisible. Next it looks up by file name and by document name again, with True as the second
    ''' argument each time.
    ''' </summary>
    Friend Function f_Doc_From_DocumentDescriptor(oDDescriptor As DocumentDescriptor, oVisible As Boolean) As Document
        If oDDescriptor Is Nothing Then Return Nothing
        Dim oTDoc As Document = GetReferencedDocument(oDDescriptor)
        If oTDoc IsNot Nothing Then Return oTDoc
        Dim oFullDocumentName As String = oDDescriptor.FullDocumentName
        oTDoc = f_get_Document(oFullDocumentName, oVisible, False, False)
        If oTDoc IsNot Nothing Then Return oTDoc
        Dim oTDoc1 As Document
        oTDoc1 = f_get_Document(oDDescriptor.ReferencedFileDescriptor.FullFileName, True, False, False)
        Dim oTDoc2 As Document = f_get_Document(oFullDocumentName, True, False, False)
        ' The second document-name result wins over the file-name result. The file lookup runs
        ' even when its result is discarded.
        If oTDoc2 IsNot Nothing Then Return oTDoc2
        Return oTDoc1
    End Function
#End Region

#Region "FileDescriptor"
    ''' <summary>
    ''' Returns the file's available documents as a DocumentsEnumerator typed as Object. It gives
    ''' Nothing when the descriptor or its file cannot be read.
    ''' </summary>
    Friend Function f_Docs_From_FileDescriptor(oFDescriptor As FileDescriptor, Optional oVisible As Boolean = False) As Object
        If oFDescriptor Is Nothing Then Return Nothing
        Dim oFile As File = GetReferencedFile(oFDescriptor)
        If oFile Is Nothing Then Return Nothing
        Return GetAvailableDocuments(oFile)
    End Function
    Private Function GetReferencedFile(oFDescriptor As FileDescriptor) As File
        Try
            Return oFDescriptor.ReferencedFile
        Catch
        End Try
        Return Nothing
    End Function
#End Region

#Region "File"
    Private Function GetAvailableDocuments(oFile As File) As DocumentsEnumerator
        Try
            Return oFile.AvailableDocuments
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
#End Region

End Class
