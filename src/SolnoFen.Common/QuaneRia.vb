Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Array
Imports Inventor

Friend Module QuaneRia
    Friend g_inventorApplication As Inventor.Application
    Friend GuiFactory As InventorHelpers = New InventorHelpers

    ''' <summary>
    ''' The name the other parts call GuiFactory by: one instance under both names.
    ''' </summary>
    Friend ReadOnly Property oGF As InventorHelpers
        Get
            Return GuiFactory
        End Get
    End Property

    ' The bridge (core cockpit) module's id, and the access text shown before a module's access is known.
    Friend Const cc_LorlatoModuleId As String = "bm.lorlato.mod.bridge"
    Friend Const cc_NotAuthorized As String = "Not authorized"

    'add-in GUIDs
    Friend g_addInClientId As String = "{A646FED5-2CC0-41FC-BD6D-192012D73736}" 'default value

    Private ReadOnly _ignoredShared As String() = {"Microsoft.VisualBasic", "System", "mscorlib", "stdole", "envdte"}

    ''' <summary>
    ''' Returns the GuidAttribute of the first assembly on the call stack whose name starts with
    ''' "BM_", upper-cased and wrapped in braces.
    ''' </summary>
    Friend Function AddInClientID() As String
        Try
            ' False skips file and line info, since only the declaring types are read.
            Dim st As New StackTrace(False)
            For idx As Integer = 0 To st.FrameCount - 1
                Dim asm As Assembly = st.GetFrame(idx)?.GetMethod()?.DeclaringType?.Assembly
                If asm IsNot Nothing Then
                    Dim AssemblyName As String = asm.GetName().Name

                    If (AssemblyName IsNot Nothing AndAlso
                        AssemblyName.StartsWith("BM_", System.StringComparison.Ordinal) AndAlso
                        Not IndexOf(_ignoredShared, AssemblyName) >= 0) Then
                        Dim AttributeArray = asm.GetCustomAttributes(GetType(GuidAttribute), False)
                        If AttributeArray.Length > 0 Then 'just use the first GuidAttribute
                            Return "{" & (DirectCast(AttributeArray(0), GuidAttribute)).Value.ToUpperInvariant & "}"
                        End If
                    End If
                End If
            Next
        Catch
        End Try

        ' Falls back to the default when no frame matches or the stack walk throws.
        Return g_addInClientId
    End Function
End Module
