' Wraps Inventor document operations in helpers that return a Boolean, a document, a string or an
' enum value, so callers can branch on the result instead of handling COM exceptions. The helpers
' cover updating and rebuilding, version-migration checks, type classification, saving, opening
' and comparison. Many of them catch any exception, clear Err and return False, Nothing,
' String.Empty or -1, so a failure and a genuine negative answer look alike to the caller. Type
' classification relies on SubType strings and DocumentType values, with m_Document_TypeNames as
' the shared list whose index order the lookup functions depend on. Saving and opening helpers
' build on one another, for example the drawing save path ends in f_Document_SaveAS or f_Save_Doc.
Imports Inventor

Partial Friend Class InventorHelpers
    Private _activeAddIn As Inventor.ApplicationAddIn
    Private _messageTitle As String
    ''' <summary>
    ''' Index order is a contract: f_Document_GetDocumentTypeName returns entries by index, and both
    ''' f_Document_TypeNames_SubType and f_Document_TypeNames_TypeEnum match on the same indexes.
    ''' Reordering or inserting entries therefore changes every mapping at once.
    ''' </summary>
    Friend ReadOnly m_Document_TypeNames() As String = {"m_Standard_part", "m_Sheet_Metal", "m_Standard_Assembly", "m_Welded_Assembly", "m_Drawing", "m_Presentation"}
    Private _lastBrowsedFolder As String = String.Empty
    Private _addInHost As Inventor.ApplicationAddIn
    Private _cancelRequested As Boolean = False
    Private _buttonDefinition As Inventor.ButtonDefinition
    Private _userInputEvents As Inventor.UserInputEvents

    Friend g_apprentice As Inventor.ApprenticeServerComponent = Nothing
    Friend m_VLT_Connection As Object
    ''' <summary>
    ''' Each of these fourteen entries is the start of the entry at the same position in
    ''' m_VLT_AddinDefINames, so the two arrays must be edited in step.
    ''' </summary>
    Friend VaultCommands() As String = {"zmAXVLTNFF",
                        "zcAXVLTUserSetup",
                        "zcAXVLTNFSearch",
                        "zcAxVLTNFAUSearch",
                        "zcAxVLTNFPS", ' PreSearch
                        "zcAxVLTNFReplace",
                        "zcAxVLTPDMFolder",
                        "zcAxVLTPDMCreate",
                        "zcAXVLTDiag",
                        "zmAXVLTNFP",''NFP 
                        "zcAXVLTNFPLink",''NFP zcAXVLTNFPLInk
                        "zcAXVLTNFPLATSearch", ' NFP zcAXVLTNFPLATSearch
                        "zcAXVLTNFPDelete",''NFP
                        "zcAxVLTPDMProcessing"}
    ''' <summary>
    ''' Longer than VaultCommands: entries after position 13 have no counterpart there, and the list
    ''' ends with an empty string.
    ''' </summary>
    Friend m_VLT_AddinDefINames() As String = {"zmAXVLTNFFVB.Connect",
                            "zcAXVLTUserSetup",
                            "zcAXVLTNFSearch",
                            "zcAxVLTNFAUSearch",
                            "zcAxVLTNFPS", ' PreSearch
                            "zcAxVLTNFReplace",
                            "zcAxVLTPDMFolderVB.VLTPDMFolder",
                            "zcAxVLTPDMCreateVB.Connect",
                            "zcAXVLTDiag",
                            "zmAXVLTNFPVB.Connect",
                            "zcAXVLTNFPLink",
                            "zcAXVLTNFPLATSearch",
                            "zcAXVLTNFPDelete", ''zcAXVLTNFPDelete
                            "zcAxVLTPDMProcessingVB.PDMProcessing",
                            "zmAXVLTNFBVVB.Connect",
                            "zcAxIPTBoMGenCmd",
                            "zcAxIPTTIF2DGenCmd",
                            "zcAXLinkCvt",
                            "zcAXLinkCvtOptions",
                            "zcAXVLTDesign",
                            "zcAXVLTCompareAttributes",
                            "zcAXVLTCompareAttributesOptions",
                            "zcAXVLTBrowsePdm",
                            "zcAXVLTPostActions",
                            "zmAXVLTStrPD",
                            "zcAXVLTPDEdit",
                            ""}
    Private _marksAddedCount As Integer
    Private _centerlinesCreatedCount As Integer
    Private _attemptIndex As Integer
    Private _deletedCenterlineCount As Integer
    Private _eligibleViewNames As HashSet(Of String)
    Private _isBusy As Boolean
    Private _isCancelled As Boolean
    Private Labels() As String = {"", "", "", "", "", ""}
    Private _curveCache As Dictionary(Of String, CurveCacheEntry)
    Private _elapsedSeconds As Double
    Private _lastValue As Double
    Private _layerIndex As Integer
    Private _rowIndex As Integer
    Private _columnIndex As Integer
    Private _pageIndex As Integer
    Private _slotIndex As Integer
    Private _offsetTop As Double
    Private _widthPixels As Integer
    Private _heightPixels As Integer
    Private _marginLeft As Integer
    Private _marginTop As Integer
    Private _lengthValue As Double
    Private _selectionIndex As Integer

    ''' <summary>
    ''' Two date-time patterns, one day-first with dots and one month-first with slashes, both
    ''' 24-hour with seconds.
    ''' </summary>
    Friend oTFormat() As String = {"dd.MM.yyyy HH:mm:ss", "MM/dd/yyyy HH:mm:ss"}


    ''****************************************************************************************************************************
    Private Function GetApplication() As Inventor.Application
        ' Reads the shared application reference on each call, so it follows whatever
        ' QuaneRia.g_inventorApplication currently holds.
        Return QuaneRia.g_inventorApplication
    End Function


#Region "Doc_Standard_Properties"
    ''' <summary>
    ''' Returns True only when the document reported RequiresUpdate and the chosen update call
    ''' finished without throwing, so False covers both "nothing to do" and "update failed". Update2
    ''' is the default and receives oAcceptErrors; passing oUseUpdate2 as False uses plain Update,
    ''' which ignores oAcceptErrors.
    ''' </summary>
    Friend Function f_Document_UpdateIfRequired(ByRef oTDoc As Inventor.Document,
                                       Optional oAcceptErrors As Boolean = False,
                                       Optional oUseUpdate2 As Boolean = True
                                            ) As Boolean
        Try
            If Not f_Document_NeedsUpdate(oTDoc) Then Return False
            If oUseUpdate2 Then
                Return f_Document_Update2Document(oTDoc, oAcceptErrors)
            Else
                Return f_Document_UpdateDocument(oTDoc)
            End If
        Catch
            Err.Clear()
        End Try
        Return False
    End Function

    Friend Function f_Document_NeedsUpdate(oTDoc As Inventor.Document) As Boolean
        Try
            ' A document whose RequiresUpdate read throws is treated as not needing an update, so
            ' f_Document_UpdateIfRequired skips it.
            Return oTDoc.RequiresUpdate
        Catch
            Err.Clear()
        End Try
        Return False
    End Function
    Friend Function f_Document_Update2Document(ByRef oTDoc As Inventor.Document, Optional oAcceptErrors As Boolean = False) As Boolean
        Try
            oTDoc.Update2(oAcceptErrors)
            Return True
        Catch
            Err.Clear()
        End Try
        Return False
    End Function
    Friend Function f_Document_UpdateDocument(ByRef oTDoc As Inventor.Document) As Boolean
        Try
            oTDoc.Update()
            Return True
        Catch
            Err.Clear()
        End Try
        Return False
    End Function
    ''' <summary>
    ''' True only reports that Rebuild2 did not throw; errors are skipped by default through
    ''' oSkipErrors.
    ''' </summary>
    Friend Function f_Document_rebuild(oTDoc As Inventor.Document, Optional oSkipErrors As Boolean = True) As Boolean
        Try
            oTDoc.Rebuild2(oSkipErrors)
            Return True
        Catch
            Err.Clear()
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Decides whether a document's saved version counts as current for the running application.
    ''' The checks run from cheapest to most costly: the same SoftwareVersion object, then an
    ''' identical DisplayVersion, then identical non-empty four-character DisplayVersion prefixes.
    ''' If none of these match, the prefixes are converted to numbers. An older document prefix
    ''' gives False, and an equal or newer one gives True only when Major matches. A Nothing
    ''' document gives False, and exceptions from the version reads are not caught here.
    ''' </summary>
    Friend Function f_Migrated(oTDoc As Inventor.Document) As Boolean
        If oTDoc Is Nothing Then Return False
        Dim oDocSoftVers As Inventor.SoftwareVersion = oTDoc.SoftwareVersionSaved
        Dim oAppSoftVers As Inventor.SoftwareVersion = QuaneRia.g_inventorApplication.SoftwareVersion
        If oDocSoftVers Is oAppSoftVers Then Return True

        If oDocSoftVers.DisplayVersion = oAppSoftVers.DisplayVersion Then Return True

        Dim m_DisplayYears(1) As String
        m_DisplayYears(0) = f_String_Get_the_first_chars(oDocSoftVers.DisplayVersion, 4)
        m_DisplayYears(1) = f_String_Get_the_first_chars(oAppSoftVers.DisplayVersion, 4)

        ' And does not short-circuit, so all three conditions are evaluated; the empty checks stop
        ' two blank prefixes from counting as a match.
        If m_DisplayYears(0) = m_DisplayYears(1) And m_DisplayYears(0) <> String.Empty And m_DisplayYears(1) <> String.Empty Then Return True

        Dim m_Convert_DisplayYearToDouble(1) As Double

        m_Convert_DisplayYearToDouble(0) = f_Convert_string_to_double(m_DisplayYears(0))
        m_Convert_DisplayYearToDouble(1) = f_Convert_string_to_double(m_DisplayYears(1))
        ' Example: prefixes "1000" and "1001" convert to 1000 and 1001, the document value is
        ' lower, and the function returns False through the assignment to its name.
        If m_Convert_DisplayYearToDouble(0) < m_Convert_DisplayYearToDouble(1) Then
            f_Migrated = False
        Else
            If oDocSoftVers.Major = oAppSoftVers.Major Then
                Return True
            Else
                Return False
            End If
        End If
    End Function
    ''' <summary>
    ''' Converts the four-character DisplayVersion prefix to Double by implicit string conversion. A
    ''' non-numeric prefix throws here, which f_Application_SoftwareVersion_less_than_Year catches
    ''' and turns into False.
    ''' </summary>
    Friend Function f_Application_SoftwareVersion_Year() As Double
        Dim oAppSoftVers As Inventor.SoftwareVersion = QuaneRia.g_inventorApplication.SoftwareVersion
        Return f_String_Get_the_first_chars(oAppSoftVers.DisplayVersion, 4)
    End Function

    ''' <summary>
    ''' The comparison is strictly less-than, so an application year equal to oYear gives False, as
    ''' does any failure reading or converting the year.
    ''' </summary>
    Friend Function f_Application_SoftwareVersion_less_than_Year(ByVal oYear As Integer) As Boolean
        Try
            If f_Application_SoftwareVersion_Year() < oYear Then Return True
            Return False
        Catch
            Err.Clear()
        End Try
        Return False
    End Function
#End Region

#Region "Document Type"

    ''' <summary>
    ''' Any failure, including a Nothing document, gives False.
    ''' </summary>
    Friend Function f_Is_Doc_an_Assembly(ByVal oTDoc As Inventor.Document) As Boolean
        Try
            If oTDoc.DocumentType = Inventor.DocumentTypeEnum.kAssemblyDocumentObject Then Return True
        Catch
            Err.Clear()
        End Try
        Return False
    End Function

    ''' <summary>
    ''' The tests run in index order and the first match wins. Parts and assemblies are classified
    ''' by SubType, drawings and presentations by DocumentType. A document that matches none of the
    ''' six tests gives an empty string, and so does Nothing, because each test catches the failure
    ''' and returns False.
    ''' </summary>
    Friend Function f_Document_GetDocumentTypeName(ByVal oDoc As Inventor.Document) As String

        If f_Is_Doc_a_Standard_Part(oDoc) Then Return m_Document_TypeNames(0)
        If f_Is_Doc_a_Sheet_Metal(oDoc) Then Return m_Document_TypeNames(1)
        If f_Is_Doc_a_Standard_Assembly(oDoc) Then Return m_Document_TypeNames(2)
        If f_Is_Doc_a_Welded_Assembly(oDoc) Then Return m_Document_TypeNames(3)
        If f_Is_Doc_a_Drawing(oDoc) Then Return m_Document_TypeNames(4)
        If f_Is_Doc_a_Presentation(oDoc) Then Return m_Document_TypeNames(5)

        Return ""
    End Function

    ''' <summary>
    ''' Maps a type name back to its SubType string. Drawing, presentation and unrecognised names
    ''' give String.Empty.
    ''' </summary>
    Friend Function f_Document_TypeNames_SubType(ByVal om_Document_TypeNames As String) As String
        ' Cases compare against the array entries rather than literals, so renaming an entry in
        ' m_Document_TypeNames keeps the mapping. The SubType strings returned are the same ones
        ' the f_Is_Doc_a_* tests compare against.
        Select Case om_Document_TypeNames
            Case m_Document_TypeNames(0)
                Return "PRODUCT_COMPONENT_VERSION"

            Case m_Document_TypeNames(1)
                Return "SM_COMPONENT_VERSION"

            Case m_Document_TypeNames(2)
                Return "PRODUCT_VERSION"

            Case m_Document_TypeNames(3)
                Return "VPE_WELDED_ASSEMBLY"

            Case m_Document_TypeNames(4)
                Return String.Empty

            Case Else
                Return String.Empty
        End Select
    End Function
    ''' <summary>
    ''' Sheet metal and standard part both map to the part type, and welded and standard assembly
    ''' both map to the assembly type, so the result cannot distinguish sub-types;
    ''' f_Document_TypeNames_SubType keeps that distinction.
    ''' </summary>
    Friend Function f_Document_TypeNames_TypeEnum(ByVal om_Document_TypeNames As String) As Inventor.DocumentTypeEnum
        Try
            Select Case om_Document_TypeNames
                Case m_Document_TypeNames(0)
                    ''"m_Standard_part",
                    Return Inventor.DocumentTypeEnum.kPartDocumentObject

                Case m_Document_TypeNames(1)
                    'm_Sheet_Metal"
                    Return Inventor.DocumentTypeEnum.kPartDocumentObject

                Case m_Document_TypeNames(2)
                    ''m_Standard_Assembly
                    Return Inventor.DocumentTypeEnum.kAssemblyDocumentObject

                Case m_Document_TypeNames(3)
                    '"m_Welded_Assembly",
                    Return Inventor.DocumentTypeEnum.kAssemblyDocumentObject

                Case m_Document_TypeNames(4)
                    '"m_Drawing",
                    Return Inventor.DocumentTypeEnum.kDrawingDocumentObject

                Case m_Document_TypeNames(5)
                    '"m_Presentation"
                    Return Inventor.DocumentTypeEnum.kPresentationDocumentObject
            End Select

        Catch
            Err.Clear()
        End Try
        ' An unrecognised name falls through the Select and returns -1 converted to the enum, a
        ' value that none of the listed cases produce.
        Return -1
    End Function

    Friend Function f_Is_Doc_a_Welded_Assembly(ByVal oTDoc As Inventor.Document) As Boolean
        Try
            If oTDoc.SubType = "VPE_WELDED_ASSEMBLY" Then Return True
        Catch
            Err.Clear()
        End Try
        Return False
    End Function
    Friend Function f_Is_Doc_a_Standard_Assembly(ByVal oTDoc As Inventor.Document) As Boolean
        Try
            If oTDoc.SubType = "PRODUCT_VERSION" Then Return True
        Catch
            Err.Clear()
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Unlike the SubType tests around it, this checks DocumentType, so it is True for standard and
    ''' sheet-metal parts alike.
    ''' </summary>
    Friend Function f_Is_Doc_a_Part(ByVal oTDoc As Inventor.Document) As Boolean
        Try
            If oTDoc.DocumentType = Inventor.DocumentTypeEnum.kPartDocumentObject Then Return True
        Catch
            Err.Clear()
        End Try
        Return False
    End Function
    Friend Function f_Is_Doc_a_Sheet_Metal(ByVal oTDoc As Inventor.Document) As Boolean
        Try
            If oTDoc.SubType = "SM_COMPONENT_VERSION" Then Return True
        Catch
            Err.Clear()
        End Try
        Return False
    End Function
    Friend Function f_Is_Doc_a_Drawing(ByVal oTDoc As Inventor.Document) As Boolean
        Try
            If oTDoc.DocumentType = Inventor.DocumentTypeEnum.kDrawingDocumentObject Then Return True
        Catch
            Err.Clear()
        End Try
        Return False
    End Function
    Friend Function f_Is_Doc_a_Standard_Part(ByVal oTDoc As Inventor.Document) As Boolean
        Try
            If oTDoc.SubType = "PRODUCT_COMPONENT_VERSION" Then Return True
        Catch
            Err.Clear()
        End Try
        Return False
    End Function
    Friend Function f_Is_Doc_a_Presentation(ByVal oTDoc As Inventor.Document) As Boolean
        Try
            If oTDoc.DocumentType = Inventor.DocumentTypeEnum.kPresentationDocumentObject Then Return True
        Catch
            Err.Clear()
        End Try
        Return False
    End Function
#End Region


#Region "Document Save"
    ''' <summary>
    ''' For an assembly, only the documents in AllReferencedDocuments are tested, one at a time. The
    ''' status bar shows each name and UI events are pumped between them, and the loop stops at the
    ''' first unsaved one. Any other document type is tested itself. True means every tested
    ''' document has a file on disk; False is returned after the unsaved message has been shown.
    ''' </summary>
    Friend Function f_check_if_unsaved_Docs(ByVal oTDoc As Inventor.Document) As Boolean
        If f_Is_Doc_an_Assembly(oTDoc) Then
            For Each oRefDoc As Inventor.Document In oTDoc.AllReferencedDocuments
                f_StatusBar(oRefDoc.DisplayName)
                S_App_UserInterfaceManager_DoEvents()
                If Not f_Is_Doc_Saved(oRefDoc) Then
                    ShowUnsavedMessage()
                    Return False
                End If
            Next
        Else
            If Not f_Is_Doc_Saved(oTDoc) Then
                ShowUnsavedMessage()
                Return False
            End If
        End If
        Return True
    End Function

    Friend Function f_Is_Doc_Saved(ByVal oTDoc As Inventor.Document) As Boolean
        Try
            ' A document with an empty FullFileName is reported unsaved, and so is one whose named
            ' file no longer exists on disk. Exceptions are swallowed without Err.Clear and also
            ' give False.
            If Not f_String_IsNotEmptyAndNotNothing(oTDoc.FullFileName) Then Return False
            If f_File_exists(oTDoc.FullFileName) Then Return True
        Catch
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Only documents already present on disk are saved, always through Save2; for any other
    ''' document nothing is written and False is returned.
    ''' </summary>
    Friend Function f_Save_locally_saved_Document(oTDoc As Inventor.Document, oSaveDependents As Boolean) As Boolean
        If f_Is_Doc_Saved(oTDoc) Then
            Return f_Save_Doc(oTDoc, True, oSaveDependents)
        End If
        Return False
    End Function

    ''' <summary>
    ''' True only means the save call returned without throwing. With oUseSave2, the dependents flag
    ''' and the document list go to Save2; plain Save ignores both.
    ''' </summary>
    Friend Function f_Save_Doc(ByRef oTDoc As Inventor.Document,
                       Optional oUseSave2 As Boolean = True,
                       Optional oSaveDependents As Boolean = False,
                       Optional oTDocumentsToSave As Object = Nothing
                      ) As Boolean
        Try
            If oUseSave2 Then
                oTDoc.Save2(oSaveDependents, oTDocumentsToSave)
            Else
                oTDoc.Save()
            End If
            Return True
        Catch
            Err.Clear()
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Builds the drawing file name from the model. The folder is that of oTDoc unless
    ''' oSaveToRefModel is False and oSavePath exists; the base name comes from oTDoc; the extension
    ''' is DWG or IDW depending on the drawing itself. Example: with defaults, model
    ''' Parts\Bracket.ipt gives Parts\Bracket.idw, or Parts\Bracket.dwg for an Inventor DWG drawing.
    ''' A non-empty oSaveFullFileName replaces the derived name. Returns the path used, or
    ''' String.Empty when the folder is missing or SaveAs fails.
    ''' </summary>
    Friend Function f_Document_Drawing_SaveAs(ByRef oDDoc As Inventor.DrawingDocument,
                                              oTDoc As Inventor.Document,
                                              Optional oSaveToRefModel As Boolean = True,
                                              Optional oSavePath As String = "",
                                        Optional oSaveFullFileName As String = "") As String
        Try
            Dim m_SavePath As String = f_File_Path(oTDoc.FullFileName, False)
            If oSaveToRefModel = False And f_Directory_exists(oSavePath) Then
                m_SavePath = oSavePath
            End If

            ' The folder check runs even when oSaveFullFileName is supplied, so a missing model or
            ' override folder stops the save before any write.
            If Not f_Directory_exists(m_SavePath) Then Return String.Empty

            Dim m_FileName As String = f_FileNameWithoutExtension(oTDoc.FullFileName)
            Dim m_Extension As String = C_fl_Extension_Doc_IDW
            If f_Drawing_is_an_Inventor_DWG(oDDoc) Then m_Extension = C_fl_Extension_Doc_DWG

            If Not f_String_IsNotEmptyAndNotNothing(oSaveFullFileName) Then
                oSaveFullFileName = f_Path_Combine(m_SavePath, m_FileName + m_Extension)
            End If

            ' When the target file already exists, the drawing is saved in place with Save2 after
            ' Deactive_Silent_IV(False). The target path is returned whatever that save reports.
            If f_File_exists(oSaveFullFileName) Then
                Deactive_Silent_IV(False)
                f_Save_Doc(oDDoc)
                Return oSaveFullFileName
            End If

            ' SaveAs is called with the copy flag False, so the open drawing takes the new file
            ' name afterwards.
            If f_Document_SaveAS(oDDoc, oSaveFullFileName, False) Then
                Return oSaveFullFileName
            End If

        Catch
            Err.Clear()
        End Try
        Return String.Empty
    End Function


    ''' <summary>
    ''' oSaveCopyAs defaults to True, which writes a copy while the source keeps its own name;
    ''' callers that want the document itself renamed pass False.
    ''' </summary>
    Public Function f_Document_SaveAS(ByVal oSourceDoc As Document, ByVal oNewDocFPath As String, Optional oSaveCopyAs As Boolean = True) As Boolean
        Try
            oSourceDoc.SaveAs(oNewDocFPath, oSaveCopyAs)
            Return True
        Catch
            Err.Clear()
        End Try
        Return False
    End Function


    ''' <summary>
    ''' There is no Try here, so a Nothing document throws to the caller.
    ''' </summary>
    Friend Function f_Document_Save_counter(oTDoc As Inventor.Document) As Integer
        Return oTDoc.FileSaveCounter
    End Function

    Friend Function f_Document_Save_if_necessary(ByRef oTDoc As Inventor.Document,
                                       Optional oUseSave2 As Boolean = True,
                                       Optional oSaveDependents As Boolean = False,
                                       Optional oTDocumentsToSave As Object = Nothing
                                            ) As Boolean
        ' A counter below 1, for example 0, means no save is attempted, and the False returned is
        ' the same value as a failed save.
        If f_Document_Save_counter(oTDoc) < 1 Then Return False
        Return f_Save_Doc(oTDoc, oUseSave2, oSaveDependents, oTDocumentsToSave)
    End Function

    ''' <summary>
    ''' Shows an information box titled with _messageTitle; f_check_if_unsaved_Docs ignores its
    ''' return value.
    ''' </summary>
    Private Function ShowUnsavedMessage() As Boolean ' - call by f_check_if_unsaved_Docs
        Try
            MsgBox("", MsgBoxStyle.Information, _messageTitle)
            Return True
        Catch
            Err.Clear()
        End Try
        Return False
    End Function
#End Region

#Region "Document Get"
    ''' <summary>
    ''' Prefers a document from f_Documents_VisibleDocuments that matches oTDoc by reference or full
    ''' document name, so an in-memory document is returned as it is. Only when nothing matches does
    ''' it fall back to f_get_Document with oStr. The opened flag is passed there as a literal, so
    ''' its result is discarded.
    ''' </summary>
    Friend Function f_Get_Doc_also_if_not_saved(oTDoc As Inventor.Document,
                                       oStr As String,
                                       oVis As Boolean
                                       ) As Inventor.Document
        For Each oSeachDoc As Inventor.Document In f_Documents_VisibleDocuments()
            If f_is_the_Same_Doc(oTDoc, oSeachDoc) Then
                Return oSeachDoc
            End If
        Next
        Return f_get_Document(oStr, oVis, False)
    End Function
    ''' <summary>
    ''' Looks the name up among loaded documents first and opens it from disk only when that lookup
    ''' gives Nothing, with oVis setting the visibility of the open. For a loaded document, oOpend
    ''' receives the answer of f_Is_Document_Opened. When oVis is set, an already opened document is
    ''' only activated; otherwise a view is added and then activated if the view was created. oOpend
    ''' is not assigned on the open-from-disk path. The result is Nothing when both the lookup and
    ''' the open fail.
    ''' </summary>
    Friend Function f_get_Document(ByVal oStr As String,
                                   ByVal oVis As Boolean,
                                   Optional ByRef oOpend As Boolean = False,
                                   Optional oBGload As Boolean = False
                                             ) As Inventor.Document
        Dim oDoc As Inventor.Document

        oDoc = f_Doc_From_ItemBYName(oStr)

        If oDoc Is Nothing Then
            oDoc = f_Doc_From_Open_CMD(oStr, oVis)
        Else
            oOpend = f_Is_Document_Opened(oDoc, String.Empty)
            If oVis Then
                If oOpend Then
                    f_Activate_Doc(oDoc)
                    Return oDoc
                End If
                If f_App_View_AddViewoFDoc(oDoc) IsNot Nothing Then
                    f_Activate_Doc(oDoc)
                End If
            End If
        End If
        Return oDoc
    End Function

    ''' <summary>
    ''' With oUseLoop, the method pumps UI events and calls Activate repeatedly, and the loop ends
    ''' only once f_is_the_Same_Doc finds the active document equal to oTDoc. Either way, the method
    ''' returns False only when Activate or the comparison path throws.
    ''' </summary>
    Friend Function f_Activate_Doc(ByVal oTDoc As Inventor.Document, Optional oUseLoop As Boolean = False) As Boolean
        Try
            If oUseLoop Then
                Do
                    S_App_UserInterfaceManager_DoEvents()
                    oTDoc.Activate()
                Loop Until f_is_the_Same_Doc(f_Document_ActiveDocument(), oTDoc)
                Return True
            End If
            oTDoc.Activate()
            Return True
        Catch
            Err.Clear()
        End Try
        Return False
    End Function

    ''' <summary>
    ''' A lookup that throws, such as for a name that is not loaded, becomes Nothing, which
    ''' f_get_Document takes as its cue to open the file.
    ''' </summary>
    Friend Function f_Doc_From_ItemBYName(ByVal oFlDocName As String) As Inventor.Document
        Try
            Return f_App_Documents().ItemByName(oFlDocName)
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    Friend Function f_Doc_From_Open_CMD(ByVal oFlDocName As String, ByVal oVis As Boolean) As Inventor.Document
        Try
            Return f_App_Documents().Open(oFlDocName, oVis)
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds a NameValueMap whose keys depend on the file extension and passes it to
    ''' Documents.OpenWithOptions. DWG and IDW files get deferred updates, IPT and IAM files get the
    ''' representation and model-state keys, and any other extension is opened with an empty map.
    ''' Returns Nothing on any failure.
    ''' </summary>
    Friend Function f_Doc_OpenWithOptions(ByVal oFlFileName As String,
                                       Optional ByVal oVis As Boolean = False,
                                       Optional ByVal oDesignViewRepresentation As String = "",
                                       Optional ByVal oPositionalRepresentation As String = "",
                                       Optional ByVal oModelState As String = "",
                                       Optional ByVal oDrawDeferUpdates As Boolean = True, ' True -Open options for DWG files
                                       Optional ByVal oFileVersionOption As FileVersionEnum = CType(57858, FileVersionEnum),
                                        Optional ByVal oDwgImportNonInventorDWG As Boolean = True, ' True - Affect the DWG and IDW formats. If true, the DWG file will be opened with the drawing importer.
                                        Optional ByVal oPassword As String = "", ' OPen options for IDV files.
                                        Optional oAssExpressModeBehavior As String = "OpenDefault", 'Open options for IAM assembly files.
                                        Optional oSkipAllUnresolvedFiles As Boolean = True,
                                       Optional oDeferFlatPatternUpdate As Boolean = True  ''Open options for IPT part files
                                                 ) As Inventor.Document
        Try
            Dim oTO As Inventor.NameValueMap = f_App_oTO_CreateNameValueMap()

            Dim m_Doc_Extension As String = f_File_extension(oFlFileName)

            ' Only DWG receives the import flag for non-Inventor DWG files; the IDW branch below
            ' leaves it out.
            If f_String_Compare_2Value(m_Doc_Extension, C_fl_Extension_Doc_DWG, False) Then
                'Drawing - DWG - Open options
                S_App_NameValueMap_Add(oTO, C_oTO_DeferUpdates, oDrawDeferUpdates)
                S_App_NameValueMap_Add(oTO, C_oTO_FileVersionOption, oFileVersionOption)
                S_App_NameValueMap_Add(oTO, C_oTO_DwgImportNonInventorDWG, oDwgImportNonInventorDWG)
                S_App_NameValueMap_Add(oTO, C_oTO_Password, oPassword)
                S_App_NameValueMap_Add(oTO, C_oTO_SkipAllUnresolvedFiles, oSkipAllUnresolvedFiles)
            ElseIf f_String_Compare_2Value(m_Doc_Extension, C_fl_Extension_Doc_IDW, False) Then
                'Drawing - IDW - Open options
                S_App_NameValueMap_Add(oTO, C_oTO_DeferUpdates, oDrawDeferUpdates)
                S_App_NameValueMap_Add(oTO, C_oTO_FileVersionOption, oFileVersionOption)
                S_App_NameValueMap_Add(oTO, C_oTO_Password, oPassword)
                S_App_NameValueMap_Add(oTO, C_oTO_SkipAllUnresolvedFiles, oSkipAllUnresolvedFiles)

            ElseIf f_String_Compare_2Value(m_Doc_Extension, C_fl_Extension_Doc_IPT, False) Then
                'Part
                S_App_NameValueMap_Add(oTO, C_oTO_DesignViewRepresentation, oDesignViewRepresentation)
                S_App_NameValueMap_Add(oTO, C_oTO_ModelState, oModelState)
                S_App_NameValueMap_Add(oTO, C_oTO_FileVersionOption, oFileVersionOption)
                S_App_NameValueMap_Add(oTO, C_oTO_Password, oPassword)
                S_App_NameValueMap_Add(oTO, C_oTO_SkipAllUnresolvedFiles, oSkipAllUnresolvedFiles)
                ' This flat-pattern key is a literal string rather than one of the C_oTO_
                ' constants used for the other keys.
                S_App_NameValueMap_Add(oTO, "DeferFlatPatternUpdate", oDeferFlatPatternUpdate)
            ElseIf f_String_Compare_2Value(m_Doc_Extension, C_fl_Extension_Doc_IAM, False) Then
                'Assembly
                S_App_NameValueMap_Add(oTO, C_oTO_DesignViewRepresentation, oDesignViewRepresentation)
                ' The positional representation and express-mode behaviour are added only for
                ' assemblies.
                S_App_NameValueMap_Add(oTO, C_oTO_PositionalRepresentation, oPositionalRepresentation)
                S_App_NameValueMap_Add(oTO, C_oTO_ModelState, oModelState)
                S_App_NameValueMap_Add(oTO, C_oTO_FileVersionOption, oFileVersionOption)
                S_App_NameValueMap_Add(oTO, C_oTO_Password, oPassword)
                S_App_NameValueMap_Add(oTO, C_oTO_AssExpressModeBehavior, oAssExpressModeBehavior)
                S_App_NameValueMap_Add(oTO, C_oTO_SkipAllUnresolvedFiles, oSkipAllUnresolvedFiles)
            End If

            Return QuaneRia.g_inventorApplication.Documents.OpenWithOptions(oFlFileName, oTO, oVis)
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
#End Region

#Region "Document Comperison"
    ''' <summary>
    ''' Two Nothing arguments are equal by reference and give True. A single Nothing makes the name
    ''' read throw, which is caught and gives False; Or evaluates both sides, so that read always
    ''' happens. Otherwise the documents count as the same when the references are equal or the
    ''' non-empty full document names match, so two different documents with blank names never
    ''' match.
    ''' </summary>
    Friend Function f_is_the_Same_Doc(ByVal oTempRefDoc As Inventor.Document, ByVal oTDoc As Inventor.Document) As Boolean
        Try
            If oTempRefDoc Is oTDoc Then Return True
            If Not f_String_IsNotEmptyAndNotNothing(oTempRefDoc.FullDocumentName) Or Not f_String_IsNotEmptyAndNotNothing(oTDoc.FullDocumentName) Then Return False
            If f_String_Compare_2Value(oTempRefDoc.FullDocumentName, oTDoc.FullDocumentName, False) Then Return True

        Catch
            Err.Clear()
        End Try
        Return False
    End Function

#End Region


End Class
