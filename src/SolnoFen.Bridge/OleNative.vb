' Declares private Win32 entry points for resolving a COM ProgID to a class id and fetching the
' running instance registered for that class.
Imports System.Runtime.InteropServices
Imports System.Security

Friend Module OleNative

    ''' <summary>
    ''' With PreserveSig off, a failing HRESULT is raised as an exception instead of being returned,
    ''' which is why these are Subs.
    ''' </summary>
    <DllImport("ole32.dll", EntryPoint:="CLSIDFromProgIDEx", PreserveSig:=False)>
    <SuppressUnmanagedCodeSecurity>
    <SecurityCritical>
    Private Sub CLSIDFromProgIDEx(<MarshalAs(UnmanagedType.LPWStr)> x_progId As String, <Out> ByRef x_clsid As Guid)
    End Sub

    <DllImport("ole32.dll", EntryPoint:="CLSIDFromProgID", PreserveSig:=False)>
    <SuppressUnmanagedCodeSecurity>
    <SecurityCritical>
    Private Sub CLSIDFromProgID(<MarshalAs(UnmanagedType.LPWStr)> x_progId As String, <Out> ByRef x_clsid As Guid)
    End Sub

    ''' <summary>
    ''' x_reserved must be IntPtr.Zero; the running object comes back through x_result.
    ''' </summary>
    <DllImport("oleaut32.dll", EntryPoint:="GetActiveObject", PreserveSig:=False)>
    <SuppressUnmanagedCodeSecurity>
    <SecurityCritical>
    Private Sub GetActiveObject(ByRef x_clsid As Guid, x_reserved As IntPtr, <MarshalAs(UnmanagedType.Interface)> <Out> ByRef x_result As Object)
    End Sub

End Module
