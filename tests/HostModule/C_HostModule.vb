Imports SolnoFen.Global

''' <summary>
''' The smallest module for the host tests: it notes in the AppDomain each call the host makes, with
''' the access state as a number, and hands the host's broker to the test; it takes over one legacy add-in.
''' </summary>
Public Class C_HostModule
    Implements I_Module, I_LegacyMigrator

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
        AppDomain.CurrentDomain.SetData("HostBroker", broker)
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

    Public ReadOnly Property LegacyClientIds As IList(Of String) = {"{6A1F2E3D-5B4C-4A39-8E27-1D0C9B8A7F60}"} Implements I_LegacyMigrator.LegacyClientIds

    Public Sub MigrateLegacyState(legacyPath As String) Implements I_LegacyMigrator.MigrateLegacyState
        Note("Migrate")
    End Sub

    Public Function Capabilities() As List(Of String) Implements I_Module.Capabilities
        Return New List(Of String)()
    End Function
End Class
