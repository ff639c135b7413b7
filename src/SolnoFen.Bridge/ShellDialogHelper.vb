' Opens the Windows common file dialog in folder-pick mode through COM interop and returns the
' chosen file system paths. CollectSelectedPaths creates the dialog object, sets options, an
' optional title and a starting folder if it exists, shows it modally, then reads a path from each
' item in the result array. The private interfaces declare COM members that are bound by position,
' and the COM objects used are released with ReleaseComObject. Errors are reported through
' SettingsHelpers.Report, and the caller gets whatever paths were gathered.
Imports System.Runtime.InteropServices
Imports SolnoFen.[Global]

' ================================================================================================
' ---------------------------------------- SHELL EXPLORER ----------------------------------------
' ================================================================================================
Partial Friend Module ShellDialogHelper

    ''' <summary>
    ''' PreserveSig False makes a failing HRESULT throw instead of returning, so a bad initial path
    ''' surfaces in the Catch around the call. riid is passed by reference as the native call
    ''' expects, and ppv receives the created item.
    ''' </summary>
    <DllImport("shell32.dll", EntryPoint:="SHCreateItemFromParsingName", CharSet:=CharSet.Unicode, PreserveSig:=False)>
    Private Sub SHCreateItemFromParsingName(
        <[In]> <MarshalAs(UnmanagedType.LPWStr)> pszPath As String,
        <[In]> pbc As IntPtr,
        <[In]> ByRef riid As Guid,
        <Out> <MarshalAs(UnmanagedType.Interface)> ByRef ppv As IShellItemNode)
    End Sub

    ''' <summary>
    ''' Interface id read once when the module initialises and passed as riid when creating the
    ''' starting-folder item.
    ''' </summary>
    Private ReadOnly attIShellItemGuid As Guid = New Guid(StringResolver.Resolve(-2098233597))

    ' Path: SolnoFen.Bridge/ShellDialogHelper.CollectSelectedPaths
    ''' <summary>Shows the native Windows folder dialog (IFileOpenDialog) and returns the selected paths.</summary>
    Friend Function CollectSelectedPaths(ByVal parentHandle As IntPtr,
                                         ByVal dialogTitle As String,
                                         ByVal allowMultiselect As Boolean,
                                         ByVal initialDirectory As String) As IReadOnlyList(Of String)

        Dim filePaths As New List(Of String)

        'Create FileOpenDialog
        Dim openfiledialognet As IFileDialogControl = Nothing

        Try
            ' Casting the runtime-callable wrapper to the interface queries the COM object for it;
            ' a failure lands in the outer Catch.
            openfiledialognet = DirectCast(New FileOpenDialogRCW(), IFileDialogControl)

            ' set options
            Dim options As FileDialSO =
                FileDialSO.FOS_PICKFOLDERS Or
                FileDialSO.FOS_FORCEFILESYSTEM Or
                FileDialSO.FOS_DONTADDTORECENT
            If allowMultiselect Then
                options = options Or FileDialSO.FOS_ALLOWMULTISELECT
            End If
            openfiledialognet.SetOptions(options)

            ' A blank title leaves the dialog's default caption.
            If Not SettingsHelpers.IsBlank(dialogTitle) Then
                openfiledialognet.SetTitle(dialogTitle)
            End If

            'Set initial directory if provided.
            ' Only call SetFolder for paths that exist so a stale or deleted path
            ' falls back to the dialog default.
            If Not SettingsHelpers.IsBlank(initialDirectory) AndAlso
               QuaneRia.oGF.f_Directory_exists(initialDirectory) Then
                Dim dialogPlace As IShellItemNode = Nothing
                Try
                    dialogPlace = Nothing
                    ' The native call takes the id ByRef, so a local copy is passed rather than
                    ' the shared ReadOnly field.
                    Dim dialogPlaceGuid As Guid = attIShellItemGuid
                    SHCreateItemFromParsingName(initialDirectory, IntPtr.Zero, dialogPlaceGuid, dialogPlace)
                    If Not dialogPlace Is Nothing Then
                        openfiledialognet.SetFolder(dialogPlace)
                        ' By COM convention the dialog keeps its own reference to what it holds,
                        ' so this wrapper can be released straight away.
                        Runtime.InteropServices.Marshal.ReleaseComObject(dialogPlace)
                    End If
                Catch ex2 As Exception
                    SettingsHelpers.Report(E_Level.Info, String.Format(StringResolver.Resolve(-2098233544), ex2.Message))
                End Try
            End If

            ' show the dialog
            If openfiledialognet.Show(parentHandle) <> 0 Then
                Return filePaths
            End If

            Dim selectionResult As IShellItemList = Nothing
            ' GetResults fills an array of the chosen items; with multiselect off it holds a
            ' single entry.
            openfiledialognet.GetResults(selectionResult)
            If selectionResult Is Nothing Then
                Return filePaths
            End If

            'Get count of items, loop over them
            Dim fileCount As UInteger = 0
            selectionResult.GetCount(fileCount)

            ' Items are read by index from 0 to the count reported by GetCount, minus one.
            For ctl As UInteger = 0UI To fileCount - 1UI
                Dim fileShellItem As IShellItemNode = Nothing
                selectionResult.GetItemAt(ctl, fileShellItem)
                ' An index that returns no item is skipped rather than ending the loop.
                If fileShellItem Is Nothing Then
                    Continue For
                End If

                'Get path of item and add to list (SIGDN_FILESYSPATH)
                Dim path As String = String.Empty
                fileShellItem.GetDisplayName(&H80058000UI, path)
                ' Items without a file system path come back blank and are left out.
                If Not SettingsHelpers.IsBlank(path) Then
                    filePaths.Add(path)
                End If
                ' Each item is released inside the loop, once its path has been read.
                Runtime.InteropServices.Marshal.ReleaseComObject(fileShellItem)
            Next

            Runtime.InteropServices.Marshal.ReleaseComObject(selectionResult)

        Catch ex As Exception
            ' On error the list collected so far is returned, so a failure partway through yields
            ' the paths read before it.
            SettingsHelpers.Report(E_Level.Error, String.Format(StringResolver.Resolve(-2098233346), ex.Message))
        Finally
            ' Runs on every exit, including the early returns above, so the dialog object is
            ' released exactly once.
            If Not openfiledialognet Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(openfiledialognet)
            End If
        End Try

        Return filePaths

    End Function

    ''' <summary>
    ''' COM interface bound by slot: declaration order must follow the native vtable, so unused
    ''' members hold their places. Removing or reordering any member shifts every member after it.
    ''' </summary>
    <ComImport>
    <Guid("b63ea76d-1f85-456f-a19c-48159efa858b")>
    <InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Private Interface IShellItemList
        Sub BindToHandler(<[In]> pbc As IntPtr, <[In]> ByRef bhid As Guid, <[In]> ByRef riid As Guid, <Out> ByRef ppvOut As IntPtr)
        Sub GetPropertyStore(<[In]> flags As Integer, <[In]> ByRef riid As Guid, <Out> ByRef ppv As IntPtr)
        Sub GetPropertyDescriptionList(<[In]> ByRef keyType As IntPtr, <[In]> ByRef riid As Guid, <Out> ByRef ppv As IntPtr)
        Sub GetAttributes(<[In]> attribFlags As Integer, <[In]> sfgaoMask As UInteger, <Out> ByRef psfgaoAttribs As UInteger)
        Sub GetCount(<Out> ByRef pdwNumItems As UInteger)
        Sub GetItemAt(<[In]> dwIndex As UInteger, <Out, MarshalAs(UnmanagedType.Interface)> ByRef ppsi As IShellItemNode)
        Sub EnumItems(<Out> ByRef ppenumShellItems As IntPtr)
    End Interface

    ''' <summary>
    ''' Same slot rule as above; members run in base-interface order from the modal Show through the
    ''' open-dialog methods. Only Show keeps its HRESULT; the others throw on failure.
    ''' </summary>
    <ComImport>
    <Guid("d57c7288-d4ad-4768-be02-9d969532d960")>
    <InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Private Interface IFileDialogControl

        'IModalWindow
        <PreserveSig> Function Show(<[In]> parent As IntPtr) As Integer

        'IFileDialog
        Sub SetFileTypes(<[In]> cFileTypes As UInteger, <[In]> rgFilterSpec As IntPtr)
        Sub SetFileTypeIndex(<[In]> iFileType As UInteger)
        Sub GetFileTypeIndex(<Out> ByRef piFileType As UInteger)
        Sub Advise(<[In], MarshalAs(UnmanagedType.Interface)> pfde As Object, <Out> ByRef pdwCookie As UInteger)
        Sub Unadvise(<[In]> dwCookie As UInteger)
        Sub SetOptions(<[In]> fos As FileDialSO)
        Sub GetOptions(<Out> ByRef pfos As FileDialSO)
        Sub SetDefaultFolder(<[In], MarshalAs(UnmanagedType.Interface)> psi As IShellItemNode)
        Sub SetFolder(<[In], MarshalAs(UnmanagedType.Interface)> psi As IShellItemNode)
        Sub GetFolder(<Out, MarshalAs(UnmanagedType.Interface)> ByRef ppsi As IShellItemNode)
        Sub GetCurrentSelection(<Out, MarshalAs(UnmanagedType.Interface)> ByRef ppsi As IShellItemNode)
        Sub SetFileName(<[In], MarshalAs(UnmanagedType.LPWStr)> pszName As String)
        Sub GetFileName(<Out, MarshalAs(UnmanagedType.LPWStr)> ByRef pszName As String)
        Sub SetTitle(<[In], MarshalAs(UnmanagedType.LPWStr)> pszTitle As String)
        Sub SetOkButtonLabel(<[In], MarshalAs(UnmanagedType.LPWStr)> pszText As String)
        Sub SetFolder(<[In], MarshalAs(UnmanagedType.LPWStr)> pszText As String)
        Sub GetResult(<Out, MarshalAs(UnmanagedType.Interface)> ByRef ppsi As IShellItemNode)
        Sub AddPlace(<[In], MarshalAs(UnmanagedType.Interface)> psi As IShellItemNode, <[In]> fdap As Integer)
        Sub SetFileNameLabel(<[In], MarshalAs(UnmanagedType.LPWStr)> pszText As String)
        Sub Close(<[In]> hr As Integer)
        Sub SetClientGuid(<[In]> ByRef guid As Guid)
        Sub ClearClientData()
        Sub SetFilter(<[In], MarshalAs(UnmanagedType.Interface)> pFilter As Object)

        'IFileOpenDialog
        Sub GetResults(<Out, MarshalAs(UnmanagedType.Interface)> ByRef ppenum As IShellItemList)
        Sub GetSelectedItems(<Out, MarshalAs(UnmanagedType.Interface)> ByRef ppsai As IShellItemList)

    End Interface

    ''' <summary>
    ''' Item interface used for the starting folder and for each selected result; its member order
    ''' follows the same slot rule.
    ''' </summary>
    <ComImport>
    <Guid("43826d1e-e718-42ee-bc55-a1e261c37bfe")>
    <InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Private Interface IShellItemNode
        Sub BindToHandler(<[In]> pbc As IntPtr, <[In]> ByRef bhid As Guid, <[In]> ByRef riid As Guid, <Out> ByRef ppv As IntPtr)
        Sub GetParent(<Out, MarshalAs(UnmanagedType.Interface)> ByRef ppsi As IShellItemNode)
        ''' <summary>
        ''' The first argument picks the name form, and the name comes back as a native wide string
        ''' marshalled to a String.
        ''' </summary>
        Sub GetDisplayName(<[In]> sigdnName As UInteger, <Out, MarshalAs(UnmanagedType.LPWStr)> ByRef ppszName As String)
        Sub GetAttributes(<[In]> sfgaoMask As UInteger, <Out> ByRef psfgaoAttribs As UInteger)
        Sub Compare(<[In], MarshalAs(UnmanagedType.Interface)> psi As IShellItemNode, <[In]> hint As UInteger, <Out> ByRef piOrder As Integer)
    End Interface

End Module
