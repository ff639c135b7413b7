Imports System.Text.Json.Serialization

''' <summary>
''' Certificate decrypted from the wire's D field. f_validate requires a non-empty CertId and a
''' DeviceId equal to the current device id, ignoring case.
''' </summary>
Friend Class C_PassportCert

#Region "Properties"

	<JsonPropertyName("cert_id")>
	Property CertId As String

	<JsonPropertyName("cert_ver")>
	Property CertVer As String

	<JsonPropertyName("license_key")>
	Property LicenseKey As String

	<JsonPropertyName("device_id")>
	Property DeviceId As String

	<JsonPropertyName("issued_at")>
	Property IssuedAt As DateTime?

	<JsonPropertyName("expires_at")>
	Property ExpiresAt As DateTime?

	<JsonPropertyName("issuer")>
	Property Issuer As String

	<JsonPropertyName("modules")>
	Property Modules As List(Of C_PassportModule)

#End Region

#Region "Declarations"

#End Region

#Region "Methods"

#End Region

End Class
