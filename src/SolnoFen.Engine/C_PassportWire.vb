Imports System.Text.Json.Serialization

''' <summary>
''' S is checked against D's UTF-8 text. D is base64 certificate ciphertext.
''' </summary>
Friend Class C_PassportWire

#Region "Properties"

	<JsonPropertyName("d")>
	Property D As String

	<JsonPropertyName("s")>
	Property S As String

	<JsonPropertyName("v")>
	Property V As String

#End Region

End Class
