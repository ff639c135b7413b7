Imports System.Runtime.Loader
Imports SolnoFen.Global

''' <summary>
''' One module loaded by M_HotLoader, kept until f_unload.
''' </summary>
Friend Class C_HotSession
    Friend Property ModuleName As String
    Friend Property DllPath As String
    Friend Property Mode As String
    Friend Property ClientId As String
    Friend Property ShadowPath As String
    Friend Property Instance As I_Module
    Friend Property Context As AssemblyLoadContext
End Class
