Imports System.Text.Json.Serialization

' Flat item per access key. Semua field opsi masuk di sini — nambah opsi
' baru cukup tambah property, parser lewat default property value.
Friend Class C_KeyOptions

    ''' <summary>
    ''' When the field is missing from the JSON, the value stays False and auto sign-in stays off.
    ''' </summary>
    <JsonPropertyName("autoSignIn")>
    Public Property AutoSignIn As Boolean = False

End Class

Friend Class C_KeyStore

    Public Sub New()
        Keys = New Dictionary(Of String, C_KeyOptions)(StringComparer.OrdinalIgnoreCase)
    End Sub

    ' Concrete Dictionary (bukan interface IDictionary) supaya serializer
    ' bisa instantiate via default ctor; Keys diisi dict kosong di ctor,
    ' key dibanding case-insensitive.
    <JsonPropertyName("keys"), JsonObjectCreationHandling(JsonObjectCreationHandling.Populate)>
    Public Property Keys As Dictionary(Of String, C_KeyOptions)

End Class
