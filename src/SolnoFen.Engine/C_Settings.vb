Imports System.Text.Json.Serialization

''' <summary>
''' The seat's settings file. SignedOut and TrialOverride are runtime-only
''' and never written.
''' </summary>
Friend Class C_Settings
    ''' <summary>
    ''' These initial values remain when the file omits a field, so a missing entry leaves the seat
    ''' enabled with auto-update on.
    ''' </summary>
    <JsonPropertyName("licenseKey")> Public Property LicenseKey As String = String.Empty
    <JsonPropertyName("enabled")> Public Property Enabled As Boolean = True
    <JsonPropertyName("autoUpdate")> Public Property AutoUpdate As Boolean = True
    ''' <summary>
    ''' JsonIgnore keeps these two out of the file, so every load starts them at False.
    ''' </summary>
    <JsonIgnore> Public Property SignedOut As Boolean = False
    <JsonIgnore> Public Property TrialOverride As Boolean = False
    ''' <summary>
    ''' Off by default.
    ''' </summary>
    <JsonPropertyName("autoSignIn")> Public Property AutoSignIn As Boolean = False
    <JsonPropertyName("pinnedVersion")> Public Property PinnedVersion As String = String.Empty
    ''' <summary>
    ''' Which license key a pin was recorded for.
    ''' </summary>
    <JsonPropertyName("pinnedLicenseKey")> Public Property PinnedLicenseKey As String = String.Empty
    <JsonPropertyName("forceVersion")> Public Property ForceVersion As Boolean = False
    <JsonPropertyName("installedButtonMark")> Public Property InstalledButtonMark As String = String.Empty
    <JsonPropertyName("pendingUninstall")> Public Property PendingUninstall As Boolean = False
    <JsonPropertyName("deferredByLegacy")> Public Property DeferredByLegacy As Boolean = False
    ''' <summary>
    ''' The legacy settings file that was deferred to.
    ''' </summary>
    <JsonPropertyName("pendingLegacyConfigSource")> Public Property PendingLegacyConfigSource As String = String.Empty
End Class
