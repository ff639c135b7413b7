Imports System.Runtime.InteropServices
Imports SolnoFen.Global

<Assembly: Guid("5D1A2B3C-4E5F-4061-8273-94A5B6C7D8E9")>

''' <summary>
''' The smallest module for the hot-loader test: it tells the AppDomain what the loader called.
''' </summary>
Public Class C_HotModule
    Implements I_Module

    Public ReadOnly Property ModuleId As String = "HotModule" Implements I_Module.ModuleId
    Public ReadOnly Property ModuleRev As String Implements I_Module.ModuleRev
    Public ReadOnly Property NeedsHostRev As String Implements I_Module.NeedsHostRev
    Public ReadOnly Property Description As String Implements I_Module.Description
    Public ReadOnly Property Website As String Implements I_Module.Website

    Public Sub Attach(broker As I_Broker) Implements I_Module.Attach
        AppDomain.CurrentDomain.SetData(ModuleId, "Attach")
    End Sub

    Public Sub Launch(access As C_Access) Implements I_Module.Launch
        AppDomain.CurrentDomain.SetData(ModuleId, AppDomain.CurrentDomain.GetData(ModuleId) & " Launch " & access.State.ToString())
    End Sub

    Public Sub ApplyAccess(access As C_Access) Implements I_Module.ApplyAccess
    End Sub

    Public Sub Retire() Implements I_Module.Retire
        AppDomain.CurrentDomain.SetData(ModuleId, AppDomain.CurrentDomain.GetData(ModuleId) & " Retire")
    End Sub

    Public Function Capabilities() As List(Of String) Implements I_Module.Capabilities
        Return New List(Of String)()
    End Function
End Class
