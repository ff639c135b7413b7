' Carries the relay's reply as a JSON shape whose wire names match the property names; the store
' serializes this same shape into the sealed state file and parses it back on recall.
Imports System.Text.Json.Serialization

''' <summary>
''' Relay response wire shape.
''' </summary>
Friend Class C_RelayResponse
    ''' <summary>
    ''' ServerMoment anchors the local trust window: a recalled copy expires Grace_Days times 24
    ''' hours after this moment, taken in UTC.
    ''' </summary>
    <JsonPropertyName("ServerMoment")> Public Property ServerMoment As Date
    <JsonPropertyName("Cache_Hours")> Public Property Cache_Hours As Integer
    <JsonPropertyName("Pulse_Minutes")> Public Property Pulse_Minutes As Integer
    <JsonPropertyName("AutoLink")> Public Property AutoLink As Boolean
    ''' <summary>
    ''' A zero or negative Grace_Days falls back to 6 days, so an omitted field still yields a
    ''' 144-hour window.
    ''' </summary>
    <JsonPropertyName("Grace_Days")> Public Property Grace_Days As Integer
    <JsonPropertyName("Grace_MaxLoads")> Public Property Grace_MaxLoads As Integer
    <JsonPropertyName("SwitchesLeft")> Public Property SwitchesLeft As Integer
    ''' <summary>
    ''' The store's setting lookup returns SwitchReset as an ISO string, while the numeric fields
    ''' come out through ToString.
    ''' </summary>
    <JsonPropertyName("SwitchReset")> Public Property SwitchReset As Date
    <JsonPropertyName("Modules")> Public Property Modules As Dictionary(Of String, C_ModRelay)
    <JsonPropertyName("Notices")> Public Property Notices As List(Of String)
    <JsonPropertyName("ListRev")> Public Property ListRev As String
    <JsonPropertyName("RevokedCerts")> Public Property RevokedCerts As List(Of String)
    <JsonPropertyName("MarkerA")> Public Property MarkerA As String
    <JsonPropertyName("MarkerB")> Public Property MarkerB As String
    <JsonPropertyName("RelayCheck")> Public Property RelayCheck As String
    ''' <summary>
    ''' The setting lookup hands out RelayToken and ListRev unchanged. It returns Nothing for
    ''' Modules, Notices, RevokedCerts, the markers, RelayCheck and Framework.
    ''' </summary>
    <JsonPropertyName("RelayToken")> Public Property RelayToken As String
    <JsonPropertyName("Framework")> Public Property Framework As C_FrameworkRelay
End Class
