Imports System.Text.Json.Serialization

''' <summary>
''' One seat's module set and its trial overrides, keyed case-insensitively
''' by module name.
''' </summary>
Friend Class C_SeatRecord
    ''' <summary>
    ''' Both dictionaries start with case-insensitive keys, so names differing only in case share
    ''' one entry.
    ''' </summary>
    <JsonPropertyName("modules"), JsonObjectCreationHandling(JsonObjectCreationHandling.Populate)> Public Property Modules As New Dictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)
    <JsonPropertyName("trialOverride"), JsonObjectCreationHandling(JsonObjectCreationHandling.Populate)> Public Property TrialOverride As New Dictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)
End Class
