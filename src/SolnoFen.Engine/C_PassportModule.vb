Imports System.Text.Json.Serialization

''' <summary>
''' A module entry in a certificate, with its capability names.
''' </summary>
Friend Class C_PassportModule

#Region "Properties"

	<JsonPropertyName("module_id")>
	Property ModuleId As String

	<JsonPropertyName("capabilities")>
	Property Capabilities As List(Of String)

#End Region

#Region "Declarations"

#End Region

#Region "Methods"

#End Region

End Class
