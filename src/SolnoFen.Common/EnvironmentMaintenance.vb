' Keeps plugin DLLs consistent across sibling install folders that share one parent. A folder
' counts only if it holds VersionInfo.dll and is not the Auto_Update folder.
' AlignSiblingComponents first deletes leftover .bak files. It then overwrites every older copy of
' each tracked DLL with the highest-version copy, keeping a .bak until the copy succeeds.
' DeployToCentralRepository copies the highest version of each DLL into the Auto_Update folder
' when it is newer there or missing. A DLL whose name ends with the vendor name counts only where
' both extra DLLs sit beside it, and those extras are copied along with it. Failures are traced or
' swallowed, never thrown to the caller.
Option Strict On
Option Explicit On

Imports System.IO
Imports System.Diagnostics

Friend Class EnvironmentMaintenance
  ''' <summary>
  ''' DllFiles_Hotfolder_about_ribbon_plugin holds the extra files. A vendor-named DLL needs all of
  ''' them present in its folder and carries them with it when copied.
  ''' </summary>
  Private Shared ReadOnly Ribbon_PlugIn_Files() As String = New String() {S_FILE_DLL_RIBBON_PLUGIN, S_FILE_DLL_NAV_UTILITY, S_FILE_DLL_NAV_IMPORT}
  Private Shared ReadOnly DllFiles_Hotfolder_about_ribbon_plugin() As String = New String() {S_FILE_DLL_NAV_UTILITY, S_FILE_DLL_RIBBON_PLUGIN}
  ''' <summary>
  ''' Auto_Update is both the deploy target and excluded from sibling scans. It is matched by
  ''' EndsWith, so any folder whose path ends with this name is skipped.
  ''' </summary>
  Private Shared ReadOnly Application_Auto_UpdateFolder As String = "Auto_Update"
  Private Shared ReadOnly VersionInfoFileName As String = "VersionInfo.dll"
  Private Shared ReadOnly BackupSuffix As String = ".bak"

#Region " Public Methods "

  ''' <summary>
  ''' Works on the parent of currentPath, so currentPath's own folder is one of the siblings
  ''' compared. An empty or missing path falls back to the active plugin path.
  ''' </summary>
  Friend Shared Sub AlignSiblingComponents(Optional ByVal currentPath As String = "")
    Try
      If Not GuiFactory.f_Directory_exists(currentPath) Then currentPath = GuiFactory.f_Active_Plugin_Path()
      If Not GuiFactory.f_Directory_exists(currentPath) Then Return

      Dim parentPath As String = Directory.GetParent(currentPath)?.FullName
      If String.IsNullOrEmpty(parentPath) Then Return

      ' Clears backups left by earlier runs before this pass creates new ones in BackupFile.
      RemoveTempBackupFiles(parentPath)

      Dim siblingDirectories() As String = Directory.GetDirectories(parentPath, $"*.*", SearchOption.TopDirectoryOnly)

      For Each fileName In Ribbon_PlugIn_Files
        Dim fileInfos As New List(Of FileInfo)
        For Each siblingDirectory In siblingDirectories
          If siblingDirectory.EndsWith(Application_Auto_UpdateFolder, StringComparison.OrdinalIgnoreCase) Then Continue For
          If Not File.Exists(Path.Combine(siblingDirectory, VersionInfoFileName)) Then Continue For
          Dim filePath As String = Path.Combine(siblingDirectory, fileName)

          If fileName.EndsWith(C_AddIn_GUID.Ribbon_PlugIn_Project_VendorName, StringComparison.OrdinalIgnoreCase) Then
            If File.Exists(filePath) AndAlso DirectoryContainsExtraFiles(siblingDirectory) Then
              fileInfos.Add(New FileInfo(filePath))
            End If
          Else
            If File.Exists(filePath) Then
              fileInfos.Add(New FileInfo(filePath))
            End If
          End If
        Next

        If fileInfos.Count > 1 Then
          Dim dllWithHighestVersion As FileInfo = fileInfos.OrderByDescending(Function(f) GetFileVersion(f.FullName)).FirstOrDefault
          If Not dllWithHighestVersion Is Nothing Then
            Dim highestVersion As Version = GetFileVersion(dllWithHighestVersion.FullName)

            For Each otherFileInfo In fileInfos
              If otherFileInfo.FullName = dllWithHighestVersion.FullName Then Continue For
              If GetFileVersion(otherFileInfo.FullName) < highestVersion Then
                BackupFile(dllWithHighestVersion.FullName, otherFileInfo.FullName)

                ' For the vendor-named DLL, the target folder also receives the extra DLLs from
                ' the winning folder.
                If fileName.EndsWith(C_AddIn_GUID.Ribbon_PlugIn_Project_VendorName, StringComparison.OrdinalIgnoreCase) Then CopyExtraFiles(dllWithHighestVersion.DirectoryName, otherFileInfo.DirectoryName)
              End If
            Next
          End If
        End If
      Next
    Catch ex As Exception
      ' An exception ends the whole pass. Files already replaced before it stay replaced.
      Trace.WriteLine($"{NameOf(AlignSiblingComponents)} Failed: {ex.Message}")
    End Try
  End Sub

  ''' <summary>
  ''' Returns True once every DLL has been considered, even if nothing was copied. Returns False
  ''' when no usable parent path exists or when an exception occurs.
  ''' </summary>
  Friend Shared Function DeployToCentralRepository(ByVal currentPath As String) As Boolean
    Try
      If Not GuiFactory.f_Directory_exists(currentPath) Then currentPath = GuiFactory.f_Active_Plugin_Path()
      If Not GuiFactory.f_Directory_exists(currentPath) Then Return False

      Dim parentPath As String = Directory.GetParent(currentPath)?.FullName
      If String.IsNullOrEmpty(parentPath) Then Return False

      Dim centralPath As String = Path.Combine(parentPath, Application_Auto_UpdateFolder)
      If Not Directory.Exists(centralPath) Then Directory.CreateDirectory(centralPath)

      For Each fileName In Ribbon_PlugIn_Files
        Dim sourceFileInfo As FileInfo = GetDllWithHighestVersion(parentPath, fileName)
        If sourceFileInfo Is Nothing Then Continue For

        Dim destinationFile As String = Path.Combine(centralPath, fileName)
        Dim sourceVersion As Version = GetFileVersion(sourceFileInfo.FullName)
        Dim destinationVersion As Version = GetFileVersion(destinationFile)

        If sourceVersion > destinationVersion OrElse Not File.Exists(destinationFile) Then
          If fileName.EndsWith(C_AddIn_GUID.Ribbon_PlugIn_Project_VendorName, StringComparison.OrdinalIgnoreCase) Then
            If DirectoryContainsExtraFiles(sourceFileInfo.DirectoryName) Then
              File.Copy(sourceFileInfo.FullName, destinationFile, True)
              ' Attributes are reset so a read-only source does not leave a copy that later
              ' overwrites or deletes cannot touch.
              GuiFactory.f_File_SetAttributes(destinationFile, FileAttributes.Normal)
              CopyVersionInfoFile(sourceFileInfo.DirectoryName, centralPath)
              CopyExtraFiles(sourceFileInfo.DirectoryName, centralPath)
            End If
          Else
            File.Copy(sourceFileInfo.FullName, destinationFile, True)
            GuiFactory.f_File_SetAttributes(destinationFile, FileAttributes.Normal)
          End If
        End If
      Next
      Return True
    Catch ex As Exception
      Trace.WriteLine($"{NameOf(DeployToCentralRepository)} Failed: {ex.Message}")
    End Try
    Return False
  End Function

#End Region

#Region " Not Public Methods "

  ''' <summary>
  ''' True only when every extra file exists in the folder.
  ''' </summary>
  Private Shared Function DirectoryContainsExtraFiles(ByVal directoryPath As String) As Boolean
    For Each extraFile As String In DllFiles_Hotfolder_about_ribbon_plugin
      If Not File.Exists(Path.Combine(directoryPath, extraFile)) Then Return False
    Next
    Return True
  End Function

  ''' <summary>
  ''' Each extra file is copied on its own, so one failure skips only that file.
  ''' </summary>
  Private Shared Sub CopyExtraFiles(ByVal sourceDirectory As String, ByVal destinationDirectory As String)
    For Each extraFile As String In DllFiles_Hotfolder_about_ribbon_plugin
      Try
        Dim sourceFilePath As String = Path.Combine(sourceDirectory, extraFile)
        Dim destinationFilePath As String = Path.Combine(destinationDirectory, extraFile)
        GuiFactory.f_AI_File_CopyOverwrite(sourceFilePath, destinationFilePath)
        GuiFactory.f_File_SetAttributes(destinationFilePath, FileAttributes.Normal)
      Catch
        ' Ignore any exceptions
      End Try
    Next

  End Sub

  ''' <summary>
  ''' Applies the same folder and vendor filter as AlignSiblingComponents. Returns Nothing when no
  ''' folder qualifies.
  ''' </summary>
  Private Shared Function GetDllWithHighestVersion(ByVal parentPath As String, ByVal fileName As String) As FileInfo
    Dim fileInfos As New List(Of FileInfo)
    For Each subDirectory In Directory.GetDirectories(parentPath, $"*.*", SearchOption.TopDirectoryOnly)
      If subDirectory.EndsWith(Application_Auto_UpdateFolder, StringComparison.OrdinalIgnoreCase) Then Continue For
      If Not File.Exists(Path.Combine(subDirectory, VersionInfoFileName)) Then Continue For

      Dim filePath As String = Path.Combine(subDirectory, fileName)
      If File.Exists(filePath) AndAlso (Not fileName.EndsWith(C_AddIn_GUID.Ribbon_PlugIn_Project_VendorName, StringComparison.OrdinalIgnoreCase) OrElse DirectoryContainsExtraFiles(subDirectory)) Then fileInfos.Add(New FileInfo(filePath))
    Next
    Return fileInfos.OrderByDescending(Function(f) GetFileVersion(f.FullName)).FirstOrDefault
  End Function

  Private Shared Sub CopyVersionInfoFile(ByVal sourceDirectory As String, ByVal destinationDirectory As String)
    Try
      Dim sourceVersionInfoPath As String = Path.Combine(sourceDirectory, VersionInfoFileName)
      Dim destinationVersionInfoPath As String = Path.Combine(destinationDirectory, VersionInfoFileName)

      If File.Exists(sourceVersionInfoPath) Then
        GuiFactory.f_AI_File_CopyOverwrite(sourceVersionInfoPath, destinationVersionInfoPath)
        GuiFactory.f_File_SetAttributes(destinationVersionInfoPath, FileAttributes.Normal)
      End If
    Catch
      ' Ignore any exceptions
    End Try
  End Sub

  ''' <summary>
  ''' Only looks at the top level of each sibling folder, for names matching "*.*.bak".
  ''' </summary>
  Private Shared Sub RemoveTempBackupFiles(ByVal parentPath As String)
    Try
      For Each subDirectory In Directory.GetDirectories(parentPath, $"*.*", SearchOption.TopDirectoryOnly)
        For Each oBakFilePath As String In Directory.GetFiles(subDirectory, $"*.*" & BackupSuffix, SearchOption.TopDirectoryOnly)
          Try
            GuiFactory.f_File_SetAttributes(oBakFilePath, FileAttributes.Normal)
            File.Delete(oBakFilePath)
          Catch
            ' Ignore any exceptions
          End Try
        Next
      Next
    Catch
      ' Ignore any exceptions
    End Try
  End Sub

  ''' <summary>
  ''' Replaces destinationFile with sourceFile. The old file is kept as destinationFile.bak, and any
  ''' earlier .bak is discarded first. If the copy fails, the .bak is moved back and the rethrown
  ''' error is swallowed by the outer catch. After success the .bak stays until the next
  ''' RemoveTempBackupFiles.
  ''' </summary>
  Private Shared Sub BackupFile(ByVal sourceFile As String, ByVal destinationFile As String)
    Try
      If File.Exists(destinationFile) Then GuiFactory.f_File_SetAttributes(destinationFile, FileAttributes.Normal)

      Dim bakFile As String = destinationFile & BackupSuffix
      If File.Exists(bakFile) Then
        GuiFactory.f_File_SetAttributes(bakFile, FileAttributes.Normal)
        File.Delete(bakFile)
      End If

      File.Move(destinationFile, bakFile)
      Try
        GuiFactory.f_AI_File_CopyOverwrite(sourceFile, destinationFile)
      Catch
        If File.Exists(destinationFile) Then File.Delete(destinationFile)
        File.Move(bakFile, destinationFile)
        Throw
      End Try
      GuiFactory.f_File_SetAttributes(destinationFile, FileAttributes.Normal)
    Catch
      ' Ignore any exceptions
    End Try
  End Sub

  Private Shared Function GetFileVersion(ByVal filePath As String) As Version
    Try
      If Not File.Exists(filePath) Then Return New Version(0, 0, 0, 0)
      Return New Version(FileVersionInfo.GetVersionInfo(filePath).FileVersion)
    Catch
      Return New Version(0, 0, 0, 0)
    End Try
  End Function

#End Region

End Class
