' Wraps Inventor application calls in helper functions that catch errors and return Nothing, False
' or an empty string instead of throwing, so callers must check results rather than handle
' exceptions. The visibility functions each read one ObjectVisibility flag and write it first only
' when a Boolean is supplied. The file and folder dialogs share _lastBrowsedFolder as their start
' location, fall back to the active project workspace path, and store the folder of each accepted
' selection back into it. The add-in helpers find add-ins in the ApplicationAddIns collection by
' client id, display name or folder, and cache the plug-in name in _messageTitle. The FileManager
' helpers resolve template files from a document type name and open or create documents, switching
' on silent operation when the document should stay hidden.
Imports Inventor

Partial Friend Class InventorHelpers


#Region "Visibility"
    ''' <summary>
    ''' Combined getter and setter: a Boolean oNewValue is written to AllWorkFeatures, and any other
    ''' value, including the default Nothing, only reads it. The result is the current flag as
    ''' Object, or Nothing if access throws, so callers must tell Nothing apart from False.
    ''' </summary>
    Friend Function f_ObjectVisibility_AllWorkFeatures(ByRef oBJVis As ObjectVisibility, Optional oNewValue As Object = Nothing) As Object
        Try
            ' The type test keeps non-Boolean input from being assigned; for example, passing the
            ' string "True" leaves the flag unchanged and just returns it.
            If TypeOf (oNewValue) Is Boolean Then
                oBJVis.AllWorkFeatures = oNewValue
            End If
            Return oBJVis.AllWorkFeatures
        Catch
            Err.Clear()

        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Follows the same read and optional write pattern for ConstructionSurfaces, including the
    ''' Nothing result on failure.
    ''' </summary>
    Friend Function f_ObjectVisibility_ConstructionSurfaces(ByRef oBJVis As ObjectVisibility, Optional oNewValue As Object = Nothing) As Object
        Try
            If TypeOf (oNewValue) Is Boolean Then
                oBJVis.ConstructionSurfaces = oNewValue
            End If
            Return oBJVis.ConstructionSurfaces
        Catch
            Err.Clear()

        End Try
        Return Nothing
    End Function


    Friend Function f_ObjectVisibility_Sketches(ByRef oBJVis As ObjectVisibility, Optional oNewValue As Object = Nothing) As Object
        Try
            If TypeOf (oNewValue) Is Boolean Then
                oBJVis.Sketches = oNewValue
            End If
            Return oBJVis.Sketches
        Catch
            Err.Clear()

        End Try
        Return Nothing
    End Function

    Friend Function f_ObjectVisibility_Sketches3D(ByRef oBJVis As ObjectVisibility, Optional oNewValue As Object = Nothing) As Object
        Try
            If TypeOf (oNewValue) Is Boolean Then
                oBJVis.Sketches3D = oNewValue
            End If
            Return oBJVis.Sketches3D
        Catch
            Err.Clear()

        End Try
        Return Nothing
    End Function

    Friend Function f_ObjectVisibility_SketchDimensions(ByRef oBJVis As ObjectVisibility, Optional oNewValue As Object = Nothing) As Object
        Try
            If TypeOf (oNewValue) Is Boolean Then
                oBJVis.SketchDimensions = oNewValue
            End If
            Return oBJVis.SketchDimensions
        Catch
            Err.Clear()

        End Try
        Return Nothing
    End Function

    Friend Function f_ObjectVisibility_Annotations3D(ByRef oBJVis As ObjectVisibility, Optional oNewValue As Object = Nothing) As Object
        Try
            If TypeOf (oNewValue) Is Boolean Then
                oBJVis.Annotations3D = oNewValue
            End If
            Return oBJVis.Annotations3D
        Catch
            Err.Clear()

        End Try
        Return Nothing
    End Function


    ''' <summary>
    ''' Follows the same pattern for the weldment symbol flag, which is only meaningful where the
    ''' visibility object exposes weld data; a throw there gives Nothing.
    ''' </summary>
    Friend Function f_ObjectVisibility_WeldmentSymbols(ByRef oBJVis As ObjectVisibility, Optional oNewValue As Object = Nothing) As Object
        Try
            If TypeOf (oNewValue) Is Boolean Then
                oBJVis.WeldmentSymbols = oNewValue
            End If
            Return oBJVis.WeldmentSymbols
        Catch
            Err.Clear()

        End Try
        Return Nothing
    End Function

    Friend Function f_ObjectVisibility_Welds(ByRef oBJVis As ObjectVisibility, Optional oNewValue As Object = Nothing) As Object
        Try
            If TypeOf (oNewValue) Is Boolean Then
                oBJVis.Welds = oNewValue
            End If
            Return oBJVis.Welds
        Catch
            Err.Clear()

        End Try
        Return Nothing
    End Function

#End Region 'Visibility


#Region "Files"

#Region "BrowseForOpen"
    ''' <summary>
    ''' Opens the specified file dialog.
    ''' </summary>
    ''' <param name="oFileFilter">The file filter.</param>
    ''' <returns>PathToFile</returns>
    Friend Function OpenFile(oFileFilter As String) As String
        ' CreateFileDialog fills the ByRef argument with a new Inventor file dialog, so oFileDlg
        ' is only usable after this call.
        Dim oFileDlg As Inventor.FileDialog = Nothing
        g_inventorApplication.CreateFileDialog(oFileDlg)
        ' The start folder is the last browsed folder, or the active project workspace path when
        ' none is remembered; this function reads _lastBrowsedFolder but does not update it.
        Dim oStartUpLocation As String = _lastBrowsedFolder

        If Not f_String_IsNotEmptyAndNotNothing(oStartUpLocation) Then
            oStartUpLocation = f_Active_Project_WorkSpacePath()
        End If

        oFileDlg.InitialDirectory = oStartUpLocation


        ' With CancelError on, cancelling makes ShowOpen raise an error, and the Catch below turns
        ' that into String.Empty.
        oFileDlg.CancelError = True
        oFileDlg.Filter = oFileFilter

        oFileDlg.MultiSelectEnabled = False
        Try
            oFileDlg.ShowOpen()

            ' A selected path is returned as is; an empty FileName also gives String.Empty, so
            ' callers test for the empty string to detect that nothing was chosen.
            If oFileDlg.FileName <> String.Empty Then
                Return oFileDlg.FileName
            ElseIf oFileDlg.FileName = String.Empty Then
                Return String.Empty
            End If
        Catch
            Return String.Empty
        End Try
        Return String.Empty
    End Function
    ''' <summary>
    ''' Shows an open file dialog and returns the selected file path.
    ''' </summary>
    ''' <param name="oStartUpLocation">Start Location Example= C:\Temp</param>
    ''' <returns>Return Path Including FileName</returns>
    Friend Function f_File_BrowseForFileUsingOpenFileDialog(ByVal oFileFilter As String, Optional ByVal oStartUpLocation As String = "") As String
        Try
            ' Uses the Windows Forms dialog rather than Inventor's, and its start folder falls
            ' back only to _lastBrowsedFolder, not to the workspace path.
            Dim _FileBrowse As OpenFileDialog = New OpenFileDialog()

            If Not f_String_IsNotEmptyAndNotNothing(oStartUpLocation) Then
                oStartUpLocation = _lastBrowsedFolder
            End If

            _FileBrowse.InitialDirectory = oStartUpLocation
            _FileBrowse.Filter = oFileFilter


            ' Only an OK result remembers the chosen file's folder and returns the path; cancel or
            ' any exception falls through to String.Empty.
            If _FileBrowse.ShowDialog = DialogResult.OK Then
                _lastBrowsedFolder = f_File_Path(_FileBrowse.FileName, False)
                Return _FileBrowse.FileName
            End If
        Catch
            Err.Clear()
        End Try

        Return String.Empty
    End Function
#End Region 'BrowseForOpen

#Region "f_File_ShowOpenFileDialog"
    ''' <summary>
    ''' Returns an array of full paths built from the dialog's FileName value by
    ''' f_File_NamesFromNames, or Nothing when nothing is selected or the dialog is cancelled, so
    ''' callers must null-check the result.
    ''' </summary>
    Friend Function OpenFiles(oDPath As String, oFileFilter As String, oMultiSelect As Boolean) As String()
        Dim oFileDlg As Inventor.FileDialog = Nothing
        g_inventorApplication.CreateFileDialog(oFileDlg)
        ' A missing or non-existing oDPath is replaced by the last browsed folder, and failing
        ' that, by the active project workspace path.
        If Not f_Directory_exists(oDPath) Then
            If f_String_IsNotEmptyAndNotNothing(_lastBrowsedFolder) Then
                oDPath = _lastBrowsedFolder
            Else
                oDPath = f_Active_Project_WorkSpacePath()
            End If
        End If
        ' FileName is cleared before showing, so the check after ShowOpen reflects only what the
        ' user picked.
        oFileDlg.FileName = String.Empty
        oFileDlg.InitialDirectory = oDPath
        oFileDlg.CancelError = True
        oFileDlg.Filter = oFileFilter

        oFileDlg.MultiSelectEnabled = oMultiSelect
        Try

            oFileDlg.ShowOpen()

            If oFileDlg.FileName <> String.Empty Then

                Dim volist = f_File_NamesFromNames(oFileDlg.FileName)
                If volist IsNot Nothing AndAlso volist.Count > 0 Then
                    ' The folder of the first returned path becomes the new _lastBrowsedFolder for
                    ' later dialogs.
                    _lastBrowsedFolder = f_File_Path(volist(0), False)
                End If


                Return volist

            ElseIf oFileDlg.FileName = String.Empty Then
                Return Nothing
            End If
        Catch
            Return Nothing
        End Try
        Return Nothing
    End Function
#End Region 'f_File_ShowOpenFileDialog

#Region "Folder"
    ''' <summary>
    ''' Opens the folder.
    ''' </summary>
    ''' <param name="oUse_Project_path">if set to <c>true</c> the project workspace path is used.</param>
    ''' <param name="oTPath">The start path.</param>
    ''' <returns>Selected Folder as string</returns>
    Friend Function f_openFolder(
                               oUse_Project_path As Boolean,
                               Optional oTPath As String = "",
                               Optional oCheckInsideWorkSpace As Boolean = True,
                               Optional oDiscription As String = "Please Select a Folder!"
                                 ) As String

        ' The start path is chosen in this order: the caller's oTPath, then _lastBrowsedFolder,
        ' then the workspace path.
        If Not f_String_IsNotEmptyAndNotNothing(oTPath) Then
            If f_String_IsNotEmptyAndNotNothing(_lastBrowsedFolder) Then
                oTPath = _lastBrowsedFolder
            Else
                oTPath = f_Active_Project_WorkSpacePath()
            End If
        End If

        ' oUse_Project_path overrides every earlier choice, even an explicit oTPath.
        If oUse_Project_path Then
            oTPath = f_Active_Project_WorkSpacePath()
        End If

        Dim xFolderBrowse As New System.Windows.Forms.FolderBrowserDialog
        xFolderBrowse.SelectedPath = oTPath
        xFolderBrowse.ShowNewFolderButton = True
        xFolderBrowse.Description = oDiscription

        Dim oPath As String

        ' Shows the dialog again until the user accepts a folder, cancels, or picks a folder that
        ' passes the workspace check.
        Do
            oPath = String.Empty

            Try
                If xFolderBrowse.ShowDialog = DialogResult.OK Then
                    oPath = xFolderBrowse.SelectedPath
                End If
            Catch
                Err.Clear()
            End Try


            ' An empty result, from cancel or from a dialog error cleared by the Catch, returns
            ' String.Empty at once and leaves _lastBrowsedFolder unchanged.
            If Not f_String_IsNotEmptyAndNotNothing(oPath) Then
                Return oPath
            End If

            If oCheckInsideWorkSpace Then
                ' For a folder outside the workspace, a Cancel answer returns String.Empty, a Yes
                ' answer accepts the folder, and any other answer repeats the loop so the user can
                ' pick again.
                If Not f_Path_IsInsideActiveProject(oPath) Then
                    Dim versage = f_ASK_User(
                                             "The selected path is outside the active project workspace. Do you want to continue? " & vbNewLine & vbNewLine & "Folder path : " & vbNewLine & vbNewLine & oPath _
                                             & vbNewLine & vbNewLine & "Select [Yes] to continue with the selected path, or [No] to change the path manually.",
                                             vbOKCancel Or vbQuestion Or vbAbortRetryIgnore,
                                             String.Empty
                                             )

                    If versage = MsgBoxResult.Cancel Then
                        Return String.Empty
                    ElseIf versage = MsgBoxResult.Yes Then
                        Exit Do
                    End If

                    ' No: ask for the folder again
                Else
                    Exit Do
                End If
            Else
                Exit Do
            End If
        Loop

        ' Only accepted folders reach this point, so only they are remembered as the last browsed
        ' location.
        _lastBrowsedFolder = oPath
        Return oPath

    End Function

    Friend Function f_Path_IsInsideActiveProject(oTPath As String) As Boolean
        Dim xPath As String
        Try
            xPath = f_Active_Project_WorkSpacePath()
            ' The test is a case-insensitive substring match on the full path, so with workspace
            ' "C:\Work" both "c:\work\Parts" and "C:\WORK" count as inside; any exception, for
            ' example from a Nothing path, gives False.
            If oTPath.ToLower.Contains(xPath.ToLower) Then
                Return True
            End If
        Catch
            Err.Clear()
        End Try

        'Path Is Outside Workspace 
        Return False
    End Function

#End Region 'Folder



#End Region 'Files

#Region "Documents" 'Opened in INV
    ''' <summary>
    ''' Returns the application's document collection, or Nothing when the application reference
    ''' cannot be read.
    ''' </summary>
    Friend Function f_App_Documents() As Documents
        Try
            Return g_inventorApplication.Documents
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    Friend Function f_Documents_VisibleDocuments() As ObjectCollection
        Try
            ' Copies the visible documents into a new ObjectCollection; if f_App_Documents
            ' returned Nothing, the member access throws and the function returns Nothing.
            Return f_OBJColl_CopyValuesFromOBJEnumsToObJColl(f_App_Documents().VisibleDocuments)
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

#End Region 'Documents

#Region "Application"
    Friend Function f_App_Do_UntillAPPIsReady() As Boolean
        ' Returns False only when there is no application reference; otherwise it returns True
        ' after waiting.
        If g_inventorApplication Is Nothing Then
            Return False
        End If

        Dim xAppIsready As Boolean = False
        ' Each pass pumps pending UI messages and then polls Ready; there is no time limit, so the
        ' call returns only once Ready becomes True.
        Do
            S_App_UserInterfaceManager_DoEvents()
            xAppIsready = g_inventorApplication.Ready
        Loop Until xAppIsready

        Return True
    End Function
    ''' <summary>
    ''' Gets the DLL display name.
    ''' </summary>
    ''' <returns></returns>
    Friend Function f_Active_Plug_in_DisplayName() As String

        ' The name is loaded lazily on first use and cached in _messageTitle for later calls.
        If Not f_String_IsNotEmptyAndNotNothing(_messageTitle) Then
            EnsurePluginName()
        End If

        Return _messageTitle
    End Function
    ''' <summary>
    ''' Finds the add-in of this plug-in by its client id.
    ''' </summary>
    ''' <returns></returns>
    Friend Function f_Addin() As Inventor.ApplicationAddIn
        Dim xClientID As String

        ' The client id from AddInClientID is looked up through ItemById; a missing add-in or a
        ' failed lookup gives Nothing.
        xClientID = AddInClientID()

        Try
            Return f_Application_Plugin(xClientID)
        Catch
            Return Nothing
        End Try
    End Function

    Friend Function f_Application_Plugin(ItemID As String) As ApplicationAddIn
        Try
            ' ItemById throws for an unknown id, and the Catch turns that into Nothing.
            Return f_Application_ApplicationAddIns().ItemById(ItemID)
        Catch
            Return Nothing
        End Try
    End Function

    Friend Function f_Application_ApplicationAddIns() As ApplicationAddIns

        Try
            Return g_inventorApplication.ApplicationAddIns
        Catch
            Err.Clear()
        End Try

        Return Nothing

    End Function


    Friend Function f_Application_Plugins_GetPluginsColl_UsingPath(oLocs() As String) As ObjectCollection


        Dim oAdins As ObjectCollection = f_OBJColl_Create_New_OBJColl()

        ' Each add-in's folder (its Location without the file name) is compared to oLocs with the
        ' array's default string equality, so matches are exact and case-sensitive.
        For Each oAddIn As ApplicationAddIn In f_Application_ApplicationAddIns()
            Dim otlocation = f_Plug_in_FullPath(oAddIn)
            If oLocs.Contains(otlocation) Then
                oAdins.Add(oAddIn)
            End If
        Next
        S_OBJColl_UpdateIfEmpty(oAdins)

        Return oAdins

    End Function

    Friend Function f_Application_Plugins_GetAddinUsingDisName(oTName As String) As ApplicationAddIn
        Try
            ' An exact display-name match wins; otherwise oTName is tried as a client id through
            ' ItemById, and Nothing results if neither matches.
            For Each oAddIn As ApplicationAddIn In f_Application_ApplicationAddIns()
                If oAddIn.DisplayName = oTName Then
                    Return oAddIn
                End If
            Next
            Return f_Application_Plugin(oTName)
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function


#Region "nvSetup"

    ''' <summary>
    ''' Assigns the plug-in name.
    ''' </summary>
    ''' <returns>True if the plug-in name is set</returns>
    Private Function EnsurePluginName() As Boolean
        Return LoadPluginName()
    End Function

    Private Function LoadPluginName() As Boolean
        Try
            If Not f_String_IsNotEmptyAndNotNothing(_messageTitle) Then
                ' The name is the executing DLL's file name without its extension, and it is
                ' computed only while _messageTitle is still empty.
                _messageTitle = f_FileNameWithoutExtension(f_Dll_ActiveDllFullFileName())
            End If

            ' Returns True only if a non-empty name was obtained.
            Return f_String_IsNotEmptyAndNotNothing(_messageTitle)
        Catch
            Err.Clear()
        End Try

        Return False
    End Function

    Friend Function f_Plug_in_Display_Name(oTPlug_in As Inventor.ApplicationAddIn) As String

        Try
            Return oTPlug_in.DisplayName
        Catch
            Return String.Empty
        End Try

        Return String.Empty
    End Function

    Private Function GetAddInLocation(addIn As Inventor.ApplicationAddIn) As String
        Try
            ' Returns the add-in's Location, or an empty string when reading it throws.
            Return addIn.Location
        Catch
            Return String.Empty
        End Try
        Return String.Empty
    End Function

    Friend Function f_Dll_ActiveDllFullFileName() As String

        'Find The Plug-in based on the Dll Location

        Try
            ' The location of the assembly that contains this code is the full path of the plug-in
            ' DLL itself.
            Return System.Reflection.Assembly.GetExecutingAssembly().Location
        Catch
            Err.Clear()
        End Try
        Return String.Empty
    End Function

    Friend Function f_Plug_in_FullPath(oTPlug_in As Inventor.ApplicationAddIn) As String

        Try
            Dim xlocat = GetAddInLocation(oTPlug_in)

            ' Only the folder part of the add-in's location is returned, which is what the
            ' location filter compares against.
            Return f_File_Path(xlocat, False)
        Catch
            Return String.Empty
        End Try
        Return String.Empty
    End Function

    Friend Function f_Active_Plugin_Path() As String
        Try
            ' Gives the folder of the running plug-in DLL, or an empty string on failure.
            Return f_File_Path(f_Dll_ActiveDllFullFileName(), False)
        Catch
            Err.Clear()
        End Try
        Return String.Empty

    End Function


    Friend Function f_Plug_in_Active_Display_Name() As String

        ' Calls EnsurePluginName when _activeAddIn is Nothing and then returns the cached
        ' _messageTitle.
        If _activeAddIn Is Nothing Then
            EnsurePluginName()
        End If
        Try
            Return _messageTitle
        Catch
            Return String.Empty
        End Try

        Return String.Empty
    End Function

    ''' <summary>
    ''' Works in three modes: with oReadOnly it only reports Activated; otherwise oActivate True
    ''' activates the add-in if needed and False deactivates it. It returns the resulting state, and
    ''' an error also returns False, which looks the same as a deactivated add-in.
    ''' </summary>
    Friend Function f_Application_Plugin_Status(ByRef oApplicationAddIn As ApplicationAddIn, Optional oReadOnly As Boolean = False, Optional oActivate As Boolean = True) As Boolean
        Try
            If oReadOnly Then
                Return oApplicationAddIn.Activated
            Else
                If oActivate Then
                    If Not oApplicationAddIn.Activated Then
                        oApplicationAddIn.Activate()
                    End If
                End If

                If Not oActivate Then
                    If oApplicationAddIn.Activated Then
                        oApplicationAddIn.Deactivate()
                    End If
                End If
                Return oApplicationAddIn.Activated
            End If
        Catch
            Err.Clear()
        End Try
        Return False
    End Function

    Friend Sub Active_Silent_IV(Optional oDeactivateValut As Boolean = True)
        ' Active_Silent_IV and Deactive_Silent_IV are a pair: one switches SilentOperation on and
        ' optionally calls Deactivate_Vault, the other switches it off and optionally calls
        ' activate_Vault.
        If g_inventorApplication.SilentOperation = False Then
            g_inventorApplication.SilentOperation = True
        End If
        If oDeactivateValut Then
            Deactivate_Vault()
        End If
    End Sub
    Friend Sub Deactive_Silent_IV(Optional oActivateValut As Boolean = True)
        If g_inventorApplication.SilentOperation = True Then
            g_inventorApplication.SilentOperation = False
        End If
        If oActivateValut Then
            activate_Vault()
        End If
    End Sub

#End Region 'nvSetup
#Region "User Interface Manager"
    ''' <summary>
    ''' Set StatusBar Text Message
    ''' </summary>
    ''' <param name="oText">Your Text.</param>
    ''' <returns>
    ''' True Or False depending on results
    ''' </returns>
    ''' <remarks>
    '''The text is prefixed with the display name of the calling assembly. To clear the text, set the text to String.Empty.      
    ''' </remarks>
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)>
    Friend Function f_StatusBar(oText As String) As Boolean
        ' NoInlining keeps this method as its own stack frame, so the caller lookup done by
        ' f_CallingAssemblyDisplayName is not moved by JIT inlining.
        Try
            Dim callerName = f_CallingAssemblyDisplayName()
            ' Produces text such as "Name : Saving " with a trailing space; passing String.Empty
            ' leaves only the caller prefix.
            g_inventorApplication.StatusBarText = callerName & " : " & oText & " "
            Return True
        Catch
            Err.Clear()
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Gets the active color scheme of the application.
    ''' </summary>
    ''' <returns>ColorScheme</returns>
    Friend Function f_Application_ActiveColorScheme() As ColorScheme
        Try
            ' Returns the active color scheme, or Nothing when it cannot be read.
            Return g_inventorApplication.ActiveColorScheme

        Catch
            Err.Clear()
        End Try
        Return Nothing

    End Function

#End Region 'User Interface Manager


    Friend Function f_App_FileManager() As FileManager
        Try
            ' Returns the application's FileManager, or Nothing when it cannot be read.
            Return g_inventorApplication.FileManager
        Catch
            Err.Clear()
        End Try

        Return Nothing
    End Function


    Friend Sub S_FileManager_CopyFile(oSourceFullFileName As String, oDestinationFullFileName As String, Optional oFileManagementEnum As FileManagementEnum = Nothing)

        Try
            ' The omitted enum argument is passed as Nothing, which becomes the enum's zero value;
            ' any failure is swallowed, so callers cannot tell whether the copy happened.
            f_App_FileManager().CopyFile(oSourceFullFileName, oDestinationFullFileName, oFileManagementEnum)
        Catch
            Err.Clear()
        End Try
    End Sub
    Friend Sub S_FileManager_DeleteFile(oFullFileName As String, Optional oFileManagementEnum As FileManagementEnum = Nothing)
        Try
            ' Deletes through FileManager in the same way, and a failed delete also goes
            ' unreported.
            f_App_FileManager().DeleteFile(oFullFileName, oFileManagementEnum)
        Catch
            Err.Clear()
        End Try
    End Sub
    ''' <summary>
    ''' The Inventor.FileManager object provides access to file name and folder information.
    ''' </summary>
    ''' <param name="oFullFileName">The File Full Name </param>
    ''' <returns>True or False as Boolean </returns>
    Friend Function f_FileManager_IsInventorDWG(oFullFileName As String) As Object

        Try
            ' The Object result is the Boolean from IsInventorDWG, or Nothing when the check
            ' throws.
            Return f_App_FileManager().IsInventorDWG(oFullFileName)
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    Friend Function f_FileManager_LoadTemplate(om_Document_TypeNames As String,
                                         Optional ByRef oOpend As Boolean = False,
                                         Optional oVisible As Boolean = False) As Document

        Try
            ' Resolves the template path for the type name; an unrecognised name yields an empty
            ' path.
            Dim xFullPath As String = f_FileManager_GetTempFile_Simplified(om_Document_TypeNames)

            ' A hidden load turns on silent operation without calling Deactivate_Vault, and this
            ' function does not switch it back off.
            If Not oVisible Then
                Active_Silent_IV(False)
            End If
            Dim xDoc As Document = Nothing

            ' With no template path, or a path to a missing file, a new blank document of the
            ' matching type is created; otherwise the template is opened through f_get_Document,
            ' which receives oOpend ByRef.
            If Not f_String_IsNotEmptyAndNotNothing(xFullPath) Or Not f_File_exists(xFullPath) Then
                xDoc = f_Documents_Add(f_Document_TypeNames_TypeEnum(om_Document_TypeNames), String.Empty, oVisible)
            Else
                xDoc = f_get_Document(xFullPath, oVisible, oOpend, False)
            End If

            Return xDoc
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    Friend Function f_FileManager_GetTempFile_Simplified(om_Document_TypeNames As String) As String

        Dim oDocTypeEnum As DocumentTypeEnum = f_Document_TypeNames_TypeEnum(om_Document_TypeNames)

        ' A negative enum value marks a type name that f_Document_TypeNames_TypeEnum did not
        ' recognise.
        If oDocTypeEnum < 0 Then
            Return String.Empty
        Else
            ' The first four type names share one call that passes their sub-type; name 4 maps to
            ' the drawing template and name 5 to the presentation template. For example, a name
            ' equal to m_Document_TypeNames(5) asks for the kPresentationDocumentObject template,
            ' and any other name gives an empty string.
            Select Case om_Document_TypeNames
                Case m_Document_TypeNames(0), m_Document_TypeNames(1), m_Document_TypeNames(2), m_Document_TypeNames(3)
                    Return f_FileManager_GetTemplateFile(oDocTypeEnum, , , f_Document_TypeNames_SubType(om_Document_TypeNames))
                Case m_Document_TypeNames(4)
                    Return f_FileManager_GetTemplateFile(DocumentTypeEnum.kDrawingDocumentObject)
                Case m_Document_TypeNames(5)
                    Return f_FileManager_GetTemplateFile(DocumentTypeEnum.kPresentationDocumentObject)
                Case Else
                    Return String.Empty
            End Select
        End If

    End Function
    ''' <summary>
    ''' Gets the template file for an Inventor document type.
    ''' </summary>
    ''' <param name="oDocumentTypeEnum">A Standard Inventor.DocumentTypeEnum</param>
    ''' <param name="oSystemOfMeasureEnum"></param>
    ''' <param name="oDraftingStandardEnum"></param>
    ''' <param name="oDocumentSubType"></param>
    ''' <param name="oMoreOptions"></param>
    ''' <returns>Return FullName of File</returns>
    ''' <remarks>https://help.autodesk.com/cloudhelp/2018/ENU/Inventor-VBA/files/GUID-62F43A05-8F4D-4973-975F-BC2701FCB105.htm</remarks>
    Friend Function f_FileManager_GetTemplateFile(
        oDocumentTypeEnum As DocumentTypeEnum,
        Optional oSystemOfMeasureEnum As SystemOfMeasureEnum = SystemOfMeasureEnum.kDefaultSystemOfMeasure,
        Optional oDraftingStandardEnum As DraftingStandardEnum = DraftingStandardEnum.kDefault_DraftingStandard,
        Optional oDocumentSubType As Object = Nothing,
        Optional oMoreOptions As Object = Nothing) As String
        Try
            Dim xFM As Inventor.FileManager = f_App_FileManager()
            ' Without oMoreOptions the early-bound four-argument call is used.
            If oMoreOptions Is Nothing Then
                Return xFM.GetTemplateFile(oDocumentTypeEnum, oSystemOfMeasureEnum, oDraftingStandardEnum, oDocumentSubType)
            Else
                ' Casting to Object makes this a late-bound call, so the fifth argument is
                ' resolved at runtime instead of through the compiled signature; any failure
                ' returns String.Empty.
                Return CObj(xFM).GetTemplateFile(oDocumentTypeEnum, oSystemOfMeasureEnum, oDraftingStandardEnum, oDocumentSubType, oMoreOptions)
            End If

        Catch
            Err.Clear()
        End Try

        Return String.Empty
    End Function

#End Region 'Application

End Class
