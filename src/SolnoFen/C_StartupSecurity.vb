' Asks the Windows WinVerifyTrust API whether a file is trusted and returns its raw status code.
' VerifyFile copies the path and two request structures into unmanaged memory. It runs a verify
' pass, then a close pass that releases the state the verify pass left behind. A Finally block
' frees every block after the calls. The action identifier comes from StringTable, so the policy
' applied is set there. The caller gets the verify pass's code, where zero means success.
Imports System.Runtime.InteropServices


Friend NotInheritable Class TrustVerifier

    ''' <summary>
    ''' Sequential layout keeps fields in declared order, so this marshals as the native file-info
    ''' record the API reads.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure WintrustFileInfo
        Public StructSize As UInteger
        Public FilePath As IntPtr
        Public FileHandle As IntPtr
        Public KnownSubject As IntPtr
    End Structure

    ''' <summary>
    ''' Field order and widths must match the native trust-data record, because VerifyFile marshals
    ''' it field by field into unmanaged memory.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure WintrustData
        Public StructSize As UInteger
        Public PolicyCallbackData As IntPtr
        Public SipClientData As IntPtr
        Public UiChoice As UInteger
        Public RevocationChecks As UInteger
        Public UnionChoice As UInteger
        Public File As IntPtr
        Public StateAction As UInteger
        Public StateData As IntPtr
        Public UrlReference As IntPtr
        Public ProviderFlags As UInteger
        Public UiContext As UInteger
        Public SignatureSettings As IntPtr
    End Structure

    ''' <summary>
    ''' Policy identifier passed by reference to both WinVerifyTrust calls; being Shared ReadOnly,
    ''' it is read from StringTable once.
    ''' </summary>
    Private Shared ReadOnly ActionGuid As New Guid(StringTable.GetString(-1473312738))

    <DllImport("Wintrust.dll", EntryPoint:="WinVerifyTrust", ExactSpelling:=True, CharSet:=CharSet.Unicode)>
    Private Shared Function WinVerifyTrust(hwnd As IntPtr, ByRef actionId As Guid, data As IntPtr) As Integer
    End Function

    Friend Shared Function VerifyFile(path As String) As Integer
        Dim dataPtr As IntPtr
        Dim fileInfoPtr As IntPtr
        Dim pathPtr As IntPtr = Marshal.StringToHGlobalUni(path)
        Dim data As WintrustData
        Dim fileInfo As WintrustFileInfo
        fileInfo = New WintrustFileInfo
        ' The native side reads StructSize to know which layout it received, so it is set to the
        ' marshaled size.
        fileInfo.StructSize = CUInt(Marshal.SizeOf(GetType(WintrustFileInfo)))
        fileInfo.FilePath = pathPtr
        fileInfo.FileHandle = IntPtr.Zero
        fileInfo.KnownSubject = IntPtr.Zero
        fileInfoPtr = Marshal.AllocHGlobal(Marshal.SizeOf(GetType(WintrustFileInfo)))
        Marshal.StructureToPtr(fileInfo, fileInfoPtr, False)
        data = New WintrustData
        data.StructSize = CUInt(Marshal.SizeOf(GetType(WintrustData)))
        data.PolicyCallbackData = IntPtr.Zero
        data.SipClientData = IntPtr.Zero
        ' 2 asks for no user interface, and UnionChoice 1 makes File the pointer the API reads.
        data.UiChoice = 2UI
        data.RevocationChecks = 0UI
        data.UnionChoice = 1UI
        data.File = fileInfoPtr
        ' 1 is the verify action, which can leave state in StateData for the later close action.
        data.StateAction = 1UI
        data.StateData = IntPtr.Zero
        data.UrlReference = IntPtr.Zero
        data.ProviderFlags = 272UI
        data.UiContext = 0UI
        data.SignatureSettings = IntPtr.Zero
        dataPtr = Marshal.AllocHGlobal(Marshal.SizeOf(GetType(WintrustData)))
        Marshal.StructureToPtr(data, dataPtr, False)
        Try
            Dim actionId As Guid = ActionGuid
            Dim result As Integer = WinVerifyTrust(IntPtr.Zero, actionId, dataPtr)
            ' Re-read the block because the verify call writes StateData into it; the stale
            ' managed copy would hide that state from the close call.
            data = CType(Marshal.PtrToStructure(dataPtr, GetType(WintrustData)), WintrustData)
            ' 2 is the close action; its return value is dropped, so the caller always gets the
            ' verify result.
            data.StateAction = 2UI
            Marshal.StructureToPtr(data, dataPtr, False)
            WinVerifyTrust(IntPtr.Zero, actionId, dataPtr)
            Return result
        Finally
            ' Runs after both calls or on an exception, so none of the three unmanaged blocks
            ' outlives the method.
            Marshal.FreeHGlobal(dataPtr)
            Marshal.FreeHGlobal(fileInfoPtr)
            Marshal.FreeHGlobal(pathPtr)
        End Try
    End Function

End Class
