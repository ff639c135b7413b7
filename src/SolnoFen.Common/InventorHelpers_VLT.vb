' Provides Vault helpers for a partial helper class: it maps Inventor documents to vault files,
' reads their file associations, picks drawing associations, and downloads files through Vault
' acquisition settings. Association lookups run paths through FindLatestFilesByPaths, then file
' Ids through GetFileAssociationsByIds, then association arrays, then each association's ParFile.
' Downloads wrap each file in a FileIteration, configure an AcquireFilesSettings object, add the
' iterations and call AcquireFiles. Vault objects are reached by late binding and reflection, and
' most methods swallow exceptions and return Nothing, an empty string, False or -1 instead.
Option Strict Off
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.IO
Imports Inventor

Partial Friend Class InventorHelpers


#Region "Vault Specialties"

    ''' <summary>
    ''' Builds a map from each model to the parent files of its associations. Matching is purely
    ''' positional: file result o pairs with model o+1, and association array p pairs with the p-th
    ''' entry of the model-file dictionary.
    ''' </summary>
    Friend Function f_VLT_GetFileAssocs_FormModels(oModels As ObjectCollection) As Dictionary(Of Document, Object())
        Try
            Dim oFullModelPaths As List(Of String) = f_VLT_GetAbsolutePath_OfDocuments(oModels, String.Empty)
            ' No resolvable paths means there is nothing to query, so the result is Nothing.
            If f_List_CheckListIsNothingOrEmpty(oFullModelPaths) Then Return Nothing

            Dim oWebServMan As Object = f_VLT_Connection_WebServiceManager(f_VLT_GetConnection(False))
            Dim oDocumentService As Object = f_VLT_WebServiceManager_DocumentService(oWebServMan)

            Dim oParDocs As Object() = f_VLT_DocumentService_FindLatestFilesByPaths(oDocumentService, oFullModelPaths.ToArray)
            If f_Array_IsNothingOrEmpty(oParDocs) Then Return Nothing

            Dim oModelFileDic As New Dictionary(Of Object, Document)
            Dim oParFileIDs As New List(Of Long)
            Dim o As Integer
            For o = 0 To oParDocs.Length - 1
                Dim oParFile As Object = oParDocs(o)
                ' The model collection is read 1-based, so vault result 0 pairs with model 1.
                Dim oModel As Document = f_OBJColl_Item(oModels, o + 1)

                ' An invalid vault file is kept as Nothing so its model still takes a dictionary
                ' slot, but its Id is not queried.
                If Not f_VLT_File_IsValid(oParFile) Then oParFile = Nothing
                f_List_Dictionary_Add(oModelFileDic, oParFile, oModel)
                If oParFile IsNot Nothing Then f_List_Add(oParFileIDs, oParFile.Id, True)
            Next
            ' When no model resolved to a valid vault file, the association query is skipped.
            If f_List_CheckListIsNothingOrEmpty(oParFileIDs) Then Return Nothing

            Dim oFileAssocs As Object() = f_VLT_DocumentService_GetFileAssociationsByIds(oDocumentService, oParFileIDs.ToArray)
            If f_Array_IsNothingOrEmpty(oFileAssocs) Then Return Nothing

            Dim oModelChildDic As New Dictionary(Of Document, Object())
            Dim p As Integer
            For p = 0 To oFileAssocs.Length - 1

                Dim oFileAssocArray As Object = oFileAssocs(p)
                Dim oFileAssoc_ As Object() = f_VLT_FileAssocArray_FileAssocs(oFileAssocArray)

                ' A model whose association array is empty gets no entry, so the result can be an
                ' empty dictionary rather than Nothing.
                If Not f_Array_IsNothingOrEmpty(oFileAssoc_) Then


                    ' ElementAt(p) takes the p-th dictionary entry to find the model that owns
                    ' association array p.
                    Dim oModel As Document = oModelFileDic.ElementAt(p).Value
                    Dim oFileAssocs_Child As New List(Of Object)
                    Dim Assoc_Child As Object
                    For Each Assoc_Child In oFileAssoc_
                        Dim File_Child As Object = f_VLT_FileAssoc_ParFile(Assoc_Child)
                        oFileAssocs_Child.Add(File_Child)
                    Next

                    f_List_Dictionary_Add(oModelChildDic, oModel, oFileAssocs_Child.ToArray)

                End If

            Next
            Return oModelChildDic

        Catch
            ' Any failure along the way yields Nothing for the whole map.
            Err.Clear()
        End Try
        Return Nothing
    End Function


    ''' <summary>
    ''' Keeps only drawing associations and returns the association objects, not their parent files.
    ''' An idw is always kept, and a dwg only when the association's RefType is 2.
    ''' </summary>
    Friend Function f_VLT_FileAssocs_GetDrawingFiles(oFileAssocs() As Object) As List(Of Object)
        Try
            Dim oDrawings As New List(Of Object)
            Dim oFileAssoc As Object
            For Each oFileAssoc In oFileAssocs
                Dim oParFile As Object = f_VLT_FileAssoc_ParFile(oFileAssoc)
                Dim fileExtension As String = f_File_extension(f_VLT_File_Name(oParFile))
                ' Not (Not A And Not B) equals A Or B, so only idw or dwg extensions pass this
                ' test.
                If Not (Not f_String_Compare_2Value(fileExtension, "idw", False) And Not f_String_Compare_2Value(fileExtension, "dwg", False)) Then
                    If f_String_Compare_2Value(fileExtension, "dwg", False) Then
                        ' Example: an association to a dwg with RefType 1 is dropped, while one
                        ' with RefType 2 is added.
                        If Not (oFileAssoc.RefType <> 2) Then
                            f_List_Add(oDrawings, oFileAssoc, True)
                        End If
                    Else
                        f_List_Add(oDrawings, oFileAssoc, True)
                    End If
                End If
            Next

            Return oDrawings
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Resolves one local file to its vault path under the top working folder, finds the latest
    ''' vault file, and downloads every drawing association through f_VLT_DownloadFiles, one file
    ''' per call. The returned list is Nothing on every path, so the downloads are the only effect.
    ''' </summary>
    Friend Function f_VLT_GetDrawFileAssocs_FormModel(oFullFileName As String) As List(Of String)
        Try
            Dim oWorkingFoldersManager As Object = f_VLT_Connection_WorkingFoldersManager_GetWorkingFolder(m_VLT_WorkFolder_Top)
            Dim sOriginPath As String = f_VLT_WorkingFoldersManager_FolderPathAbsolute_FullPath(oWorkingFoldersManager)
            Dim path = f_VLT_GetAbsolutePath(sOriginPath, oFullFileName)

            Dim oWebServMan As Object = f_VLT_Connection_WebServiceManager(f_VLT_GetConnection(False))
            Dim oDocumentService As Object = f_VLT_WebServiceManager_DocumentService(oWebServMan)

            Dim oParDocs As Object() = f_VLT_DocumentService_FindLatestFilesByPaths(oDocumentService, New String() {path})

            ' Only the first lookup result is used; if the lookup returns no entries, the
            ' exception is caught and the method returns Nothing.
            Dim oFileAssocs As Object() = f_VLT_DocumentService_GetFileAssociationsByIds(oDocumentService, New Long() {oParDocs(0).Id})
            If f_Array_IsNothingOrEmpty(oFileAssocs) Then Return Nothing

            For Each oFileAssocArray In oFileAssocs
                Dim oFileAssoc As Object() = f_VLT_FileAssocArray_FileAssocs(oFileAssocArray)
                If Not f_Array_IsNothingOrEmpty(oFileAssoc) Then
                    For Each Assoc_Child In oFileAssoc
                        Dim File_Child As Object = f_VLT_FileAssoc_ParFile(Assoc_Child)
                        Dim fileExtension As String = f_File_extension(f_VLT_File_Name(File_Child))
                        ' Applies the same drawing filter as f_VLT_FileAssocs_GetDrawingFiles (idw
                        ' always, dwg only with RefType 2).
                        If Not (Not f_String_Compare_2Value(fileExtension, "idw", False) And Not f_String_Compare_2Value(fileExtension, "dwg", False)) Then
                            If f_String_Compare_2Value(fileExtension, "dwg", False) Then
                                If Not (Assoc_Child.RefType <> 2) Then
                                    f_VLT_DownloadFiles(Of Object)(New Object() {File_Child})
                                End If
                            Else
                                f_VLT_DownloadFiles(Of Object)(New Object() {File_Child})
                            End If
                        End If
                    Next
                End If
            Next


        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Wraps a web-service file in the Vault FileIteration type, found by name and constructed with
    ''' the connection and the file. Returns Nothing if the type cannot be found or construction
    ''' fails.
    ''' </summary>
    Friend Function f_VLT_VDF_FileIteration(oWebServiceFile As Object) As Object
        Try
            Dim FileIteration As Type = f_VLT_VDF_GetVDFType("FileIteration")
            If FileIteration Is Nothing Then Return Nothing
            Return f_LB_New(FileIteration, {f_VLT_GetConnection(False), oWebServiceFile})
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Creates an AcquireFilesSettings object from the connection and the given flag, which
    ''' defaults to True.
    ''' </summary>
    Friend Function f_VLT_VDF_Settings_AcquireFilesSettings(Optional oUpdateFileRefernces As Boolean = True) As Object
        Try
            Dim AcquireFilesSettings As Type = f_VLT_VDF_GetVDFType("AcquireFilesSettings")
            If AcquireFilesSettings Is Nothing Then Return Nothing
            Return f_LB_New(AcquireFilesSettings, {f_VLT_GetConnection(False), oUpdateFileRefernces})
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Acts as both a setter and a getter: the default -1 only reads the value, while any other
    ''' value is written first. Example: passing 1 sets the option and returns 1. A failure returns
    ''' -1.
    ''' </summary>
    Friend Function f_VLT_VDF_Settings_AcquireFilesSettings_DefaultAcquisitionOption(ByRef oAcquireFilesSettings As Object, Optional oDefaultAcquisitionOption As Integer = -1 _
                                                                                    ) As Integer
        'Acquires the "Default Acquisition Option" of a "AcquireFilesSettings"-Object 
        Try
            If oDefaultAcquisitionOption <> -1 Then oAcquireFilesSettings.DefaultAcquisitionOption = oDefaultAcquisitionOption
            Return oAcquireFilesSettings.DefaultAcquisitionOption
        Catch
            Err.Clear()
        End Try
        Return -1
    End Function

    ''' <summary>
    ''' Nothing means read only; any other value is assigned before the current setting is returned.
    ''' A failure returns False.
    ''' </summary>
    Friend Function f_VLT_VDF_Settings_AcquireFilesSettings_OrganizeFilesRelativeToCommonVaultRoot(ByRef oAcquireFilesSettings As Object, _
                                                                                                   Optional oOrganizeFilesRelativeToCommonVaultRoot As Object = Nothing) As Boolean
        Try
            If oOrganizeFilesRelativeToCommonVaultRoot IsNot Nothing Then oAcquireFilesSettings.OrganizeFilesRelativeToCommonVaultRoot = oOrganizeFilesRelativeToCommonVaultRoot
            Return oAcquireFilesSettings.OrganizeFilesRelativeToCommonVaultRoot
        Catch
            Err.Clear()
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Adds each item to the settings through reflection. The method is chosen as the
    ''' AddEntityToAcquire overload with exactly one parameter named fileIteration. Returns True
    ''' even when every item was skipped, and False only if no such overload exists or an exception
    ''' occurs.
    ''' </summary>
    Friend Function f_VLT_VDF_Settings_AcquireFilesSettings_AddEntityToAcquire(ByRef oAcquireFilesSettings As Object, _
                                                                              oFileOrFilesIteration() As Object) As Boolean
        Try

            ' Ermitteln der Methode AddEntityToAcquire
            Dim addEntityMethod = oAcquireFilesSettings.GetType().GetMethods().
      Where(Function(m) m.Name = "AddEntityToAcquire" AndAlso
                        m.GetParameters().Length = 1 AndAlso
                        m.GetParameters()(0).Name = "fileIteration").FirstOrDefault()
            If addEntityMethod Is Nothing Then Return False

            ' Füge für jeden FileIteration aus oFilesIteration die Datei zum AcquireFilesSettings hinzu
            Dim oFile As Object
            Dim i As Integer
            For i = 0 To oFileOrFilesIteration.Length - 1
                oFile = oFileOrFilesIteration(i)
                If oFile Is Nothing Then Continue For
                Dim oTempFileIter = oFile
                ' Konvertieren, falls es sich um ein ViewObject handelt
                If oFile.GetType().FullName.Contains("ViewObject") Then
                    oTempFileIter = f_VLT_Convert_FileToIteration(oFile)
                End If

                If oTempFileIter Is Nothing Then Continue For

                ' Aufruf der Methode AddEntityToAcquire

                addEntityMethod.Invoke(oAcquireFilesSettings, {oTempFileIter})

            Next
            Return True
        Catch
            Err.Clear()
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Builds a FileIteration from the connection assembly's type by name. Activator chooses the
    ''' constructor that matches the connection and the file, and any failure returns Nothing.
    ''' </summary>
    Friend Function f_VLT_Convert_FileToIteration(oRawFile As Object) As Object
        Try
            Dim FileIteration = f_VLT_Connection_Assembly.GetType("Connectivity.Application.VaultBase.FileIteration")
            Dim FileIterationInstance = Activator.CreateInstance(FileIteration, f_VLT_GetConnection(False), oRawFile)
            Return FileIterationInstance
        Catch
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Downloads the given vault files and returns the acquisition's FileResults as a List(Of T).
    ''' Files that cannot be wrapped in a FileIteration are skipped, and if none can be wrapped the
    ''' method returns Nothing before any settings are built.
    ''' </summary>
    Friend Function f_VLT_DownloadFiles(Of T)(ParFiles() As Object) As List(Of T)

        Try
            Dim oParFiles As New List(Of Object)
            Dim ParFile As Object
            For Each ParFile In ParFiles
                ' The iteration built from the file is what gets added.
                Dim oFileIter As Object = f_VLT_VDF_FileIteration(ParFile)
                If oFileIter Is Nothing Then Continue For
                f_List_Add(oParFiles, oFileIter, True)
            Next

            If f_List_CheckListIsNothingOrEmpty(oParFiles) Then Return Nothing

            ' The settings are created with the default flag True from
            ' f_VLT_VDF_Settings_AcquireFilesSettings.
            Dim oAcquireFilesSettings As Object = f_VLT_VDF_Settings_AcquireFilesSettings()
            If oAcquireFilesSettings Is Nothing Then Return Nothing

            f_VLT_VDF_Settings_AcquireFilesSettings_DefaultAcquisitionOption(oAcquireFilesSettings, 1)
            f_VLT_VDF_Settings_AcquireFilesSettings_OrganizeFilesRelativeToCommonVaultRoot(oAcquireFilesSettings, True)
            ' Failures while adding entities stop the download before AcquireFiles is called.
            If Not f_VLT_VDF_Settings_AcquireFilesSettings_AddEntityToAcquire(oAcquireFilesSettings, oParFiles.ToArray) Then Return Nothing
            Dim oAcquisitionResults As Object = f_VLT_Connection_FileManager_AcquireFiles(oAcquireFilesSettings)
            Return f_OBJColl_ConvertToList(Of T)(oAcquisitionResults.FileResults)


        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Reads the local full path of one acquisition result, such as an item returned by
    ''' f_VLT_DownloadFiles, and returns an empty string on failure.
    ''' </summary>
    Friend Function f_VLT_VDF_Results_FileAcquisitionResult_LocalPath_FullPath(oFileAcquisitionResult As Object) As String
        Try
            Return oFileAcquisitionResult.LocalPath.FullPath
        Catch
            Err.Clear()
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Returns the first constructor, in GetConstructors order, with exactly paramCount parameters.
    ''' Returns Nothing for a null type or when no constructor matches; exceptions are ignored
    ''' without clearing Err.
    ''' </summary>
    Friend Function f_Reflection_Type_GetConstructor_ByCount(t As Type, paramCount As Integer) As ConstructorInfo
        If t Is Nothing Then Return Nothing
        Try
            Dim oConstructor As ConstructorInfo
            For Each oConstructor In t.GetConstructors()
                If oConstructor.GetParameters().Length = paramCount Then Return oConstructor
            Next
        Catch
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Makes a late-bound call on the document service with the id array and fixed positional
    ''' arguments. Callers treat the result as one association array per id, in id order, and any
    ''' exception yields Nothing.
    ''' </summary>
    Friend Function f_VLT_DocumentService_GetFileAssociationsByIds(oDocumentService As Object, fileIds() As Long) As Object()
        Try
            Return CallByName(oDocumentService, "", CallType.Method, fileIds, 1, False, 0, True, False, True)
        Catch
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Reads the FileAssocs array by late binding, so callers can chain lookups without their own
    ''' error handling.
    ''' </summary>
    Friend Function f_VLT_FileAssocArray_FileAssocs(oFileAssocArray As Object) As Object()
        Try
            Return oFileAssocArray.FileAssocs
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Takes a file association despite the parameter name, and returns its ParFile or Nothing.
    ''' </summary>
    Friend Function f_VLT_FileAssoc_ParFile(oParFile As Object) As Object
        Try
            Return oParFile.ParFile
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns an empty string on failure, so the extension checks above then match neither idw nor
    ''' dwg.
    ''' </summary>
    Friend Function f_VLT_File_Name(oFile As Object) As String
        Try
            Return oFile.Name
        Catch
            Err.Clear()
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Downloads a single vault drawing with reflection on the connection's own assembly, then
    ''' shows the local path of the first result in a message box. There is no error handler here,
    ''' so any failure, including a missing constructor match, reaches the caller.
    ''' </summary>
    Friend Function f_VLT_OpenVaultDrawing(conn As Object, drawingFile As Object, oVaultProjectPath As String)

        Dim autodeskAssembly As Assembly = conn.GetType().Assembly
        Dim typeFromAssembly_1 As Type = autodeskAssembly.GetType("Connectivity.Application.VaultBase.FileIteration")
        Dim typeFromAssembly_2 As Type = autodeskAssembly.GetType("Connectivity.Application.Vault.VDF.AcquireFilesSettings")

        Dim constructorFiletypes As ConstructorInfo() = typeFromAssembly_1.GetConstructors()
        ' The FileIteration is built with the first constructor that has exactly two parameters,
        ' given the connection and the drawing.
        Dim instanceFilelteration As Object = constructorFiletypes.FirstOrDefault(Function(c) c.GetParameters().Count() = 2).Invoke(New Object() {conn, drawingFile})

        Dim autodeskConstructorInfoConstructorInfoConstructors As ConstructorInfo() = typeFromAssembly_2.GetConstructors()
        ' Takes the first constructor with at least one parameter. A one-parameter match gets only
        ' the connection, and any larger one gets the connection and False.
        Dim autodeskConstructorInfo As ConstructorInfo = autodeskConstructorInfoConstructorInfoConstructors.FirstOrDefault(Function(c) c.GetParameters().Count() >= 1)

        Dim instanceFilelterationAcq As Object = Nothing

        If autodeskConstructorInfo.GetParameters().Count() = 1 Then
            instanceFilelterationAcq = autodeskConstructorInfo.Invoke(New Object() {conn})
        Else
            instanceFilelterationAcq = autodeskConstructorInfo.Invoke(New Object() {conn, False})
        End If

        instanceFilelterationAcq.DefaultAcquisitionOption = 1
        instanceFilelterationAcq.AddEntityToAcquire((instanceFilelteration))

        Dim acquireFiles = conn.FileManager.AcquireFiles(instanceFilelterationAcq)

        ' Only the first acquisition result is reported, because Exit For ends the loop.
        For Each file In acquireFiles.FileResults
            Dim temp = file.LocalPath.FullPath.ToString()
            MsgBox("Alles OK... " & temp)
            Exit For
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Looks up a control definition by the given command name, using the same lookup as
    ''' f_VLT_Addin_ControlDef.
    ''' </summary>
    Friend Function f_VLT_Commands(om_VaultCmds As String) As ControlDefinition
        Return f_CMDMgr_ControlDefinitions_Item(om_VaultCmds)
    End Function

    Friend Function f_VLT_Addin_ControlDef(m_VLT_AddinDefIName As String) As ControlDefinition
        Return f_CMDMgr_ControlDefinitions_Item(m_VLT_AddinDefIName)
    End Function


#End Region

End Class
