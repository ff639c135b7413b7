''' <summary>
''' The vendor suffix that marks the ribbon plug-in's own DLL among the files EnvironmentMaintenance aligns.
''' </summary>
Friend NotInheritable Class C_AddIn_GUID
    Friend Const Ribbon_PlugIn_Project_VendorName As String = ".DormeDex.dll"
End Class

''' <summary>
''' The ribbon plug-in's DLL and its companion DLLs, which EnvironmentMaintenance keeps aligned.
''' </summary>
Friend Module M_PlugInFiles
    Friend Const S_FILE_DLL_RIBBON_PLUGIN As String = "RibbonPlugIn" & C_AddIn_GUID.Ribbon_PlugIn_Project_VendorName
    Friend Const S_FILE_DLL_NAV_UTILITY As String = "NavUtility.dll"
    Friend Const S_FILE_DLL_NAV_IMPORT As String = "NavImport.dll"
End Module
