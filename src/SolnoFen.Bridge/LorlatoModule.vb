' Connects this module to a host broker and an Inventor application, then drives its lifecycle
' through the I_Module calls. Attach stores the broker, resolves the host application, initializes
' settings, runs startup tasks and subscribes to UI events. Launch stores the access bundle,
' builds the UI and publishes a ready callback through the broker. Retire undoes these steps and
' clears the references that Attach and Launch set. Launch relies on the broker that Attach
' stored.
Imports System.Windows.Forms

Imports Inventor

Imports SolnoFen.Global

Partial Friend NotInheritable Class LorlatoModule
    Implements SolnoFen.Global.I_Module

#Region "Identity (Required)"


#Region "Identity"

    Friend ReadOnly Property ModuleId As String _
        Implements I_Module.ModuleId
        Get
            Return ("BM_AX_Bridge")
        End Get
    End Property

    Friend ReadOnly Property ModuleRev As String _
        Implements I_Module.ModuleRev
        Get
            Return ("26.0.4.0")
        End Get
    End Property

    ''' <summary>
    ''' Reported through I_Module and currently equal to ModuleRev.
    ''' </summary>
    Friend ReadOnly Property NeedsHostRev As String _
        Implements I_Module.NeedsHostRev
        Get
            Return ("26.0.4.0")
        End Get
    End Property

    Friend ReadOnly Property Description As String _
        Implements I_Module.Description
        Get
            Return ("Event and Command Bridge Module")
        End Get
    End Property

    Friend ReadOnly Property Website As String _
        Implements I_Module.Website
        Get
            Return ("https://modules.example/bridge")
        End Get
    End Property

#End Region

#End Region

#Region "Module Interface Methods (Required)"

    Friend Sub Attach(h As I_Broker) _
        Implements I_Module.Attach
        Try

            ' Keep broker reference
            broker = h

            ' Resolve host services
            inventorApplication = TryCast(h?.Resolve("Host.Application"), Inventor.Application)
            ' The shared field is only overwritten when resolution succeeds, so a missing broker
            ' or wrong type leaves any earlier value in place.
            If inventorApplication IsNot Nothing Then QuaneRia.g_inventorApplication = inventorApplication

            ' Initialize settings (no UI reliance)
            JsonSettings.aag()

            ' Startup tasks
            Try
                ' Each startup task has its own empty Catch, so a failure in uk does not stop ui
                ' or the event subscription, and such failures go unreported.
                AppStartup.uk()
            Catch
            End Try

            Try
                AppStartup.ui()
            Catch
            End Try

            ' Event subscriptions are OK here as long as UI existence isn't assumed
            Try
                ' Skipped when no host application was resolved; a failure here is only a warning
                ' and Attach still completes.
                If inventorApplication IsNot Nothing Then AttachUiEvents(inventorApplication.UserInterfaceManager.UserInterfaceEvents)
            Catch ex As Exception
                SettingsHelpers.Report(E_Level.Warn, $"Attach: event subscription failed: {ex.Message}")
            End Try

        Catch ex As Exception
            ' Reached only if the broker resolve or settings initialization throws; later steps
            ' are then skipped.
            SettingsHelpers.Report(E_Level.Error, $"Attach failed: {ex.Message}")
        End Try
    End Sub



    Friend Sub Launch(h As C_Access) _
        Implements I_Module.Launch
        Try
            ' Store access bundle reference
            access = h

            ' Build UI
            BuildUi()

            ' Apply new access bundle
            ApplyAccess(h)


            ' Publish ready signal. We expect a Delegate (Action):
            Try
                ' Wrapping OnReady in an Action lets the receiver invoke it later; the assembly is
                ' passed with it.
                Dim ready As System.Action = Sub() OnReady()
                ' With no broker from Attach, the null-conditional skips publishing without any
                ' report.
                broker?.Publish(M_BMBus.ModuleReady, ready, GetType(LorlatoModule).Assembly)
            Catch ex As Exception
                SettingsHelpers.Report(E_Level.Warn, $"Launch: ready signal failed: {ex.Message}")
            End Try

        Catch ex As Exception
            SettingsHelpers.Report(E_Level.Error, $"Launch failed: {ex.Message}")
        End Try
    End Sub

    'Apply New Access Bundle
    Friend Sub ApplyAccess(h As C_Access) _
        Implements I_Module.ApplyAccess
        'Accepts new access bundle
        access = h
    End Sub

    Friend Sub Retire() _
        Implements I_Module.Retire
        Try
            ' Shut down startup tasks (best-effort)
            Try
                ' Tasks stop before the UI closes and events are detached.
                AppStartup.uj()
            Catch
            End Try

            ' Dispose form/UI
            CloseUi()

            ' Unsubscribe from any events
            AttachUiEvents(Nothing)

            ' Clear references
            access = Nothing
            ' Cleared after unsubscribing, so AttachUiEvents(Nothing) still runs while state is
            ' intact.
            inventorApplication = Nothing
            broker = Nothing

        Catch ex As Exception
            SettingsHelpers.Report(E_Level.Error, $"Retire failed: {ex.Message}")
        End Try

    End Sub

    Friend Function Capabilities() As List(Of String) _
        Implements I_Module.Capabilities
        ' Exactly one capability is advertised.
        Return New List(Of String) From {M_BMBus.BridgeInstalled}
    End Function

#End Region


End Class
