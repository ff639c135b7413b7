Imports SolnoFen.Global

''' <summary>
''' The smallest module for the host tests: it notes in the AppDomain each call the host makes, with
''' the access state as a number.
''' </summary>
Public Class C_HostModule
    Implements I_Module

    Public ReadOnly Property ModuleId As String = "HostModule" Implements I_Module.ModuleId
    Public ReadOnly Property ModuleRev As String Implements I_Module.ModuleRev
    Public ReadOnly Property NeedsHostRev As String Implements I_Module.NeedsHostRev
    Public ReadOnly Property Description As String Implements I_Module.Description
    Public ReadOnly Property Website As String Implements I_Module.Website

    Private Sub Note(text As String)
        AppDomain.CurrentDomain.SetData(ModuleId, AppDomain.CurrentDomain.GetData(ModuleId) & text & " ")
    End Sub

    Public Sub Attach(broker As I_Broker) Implements I_Module.Attach
        Note("Attach")
    End Sub

    Public Sub Launch(access As C_Access) Implements I_Module.Launch
        Note("Launch " & CInt(access.State))
    End Sub

    Public Sub ApplyAccess(access As C_Access) Implements I_Module.ApplyAccess
        Note("ApplyAccess " & CInt(access.State))
    End Sub

    Public Sub Retire() Implements I_Module.Retire
        Note("Retire")
    End Sub

    Public Function Capabilities() As List(Of String) Implements I_Module.Capabilities
        Return New List(Of String)()
    End Function
End Class
