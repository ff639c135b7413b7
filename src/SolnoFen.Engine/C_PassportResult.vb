''' <summary>
''' Ok is False unless validation passed. Cert is set only then.
''' </summary>
Friend Class C_PassportResult

#Region "Properties"

	Property Ok As Boolean

	Property Reason As String

	Property Cert As C_PassportCert

#End Region

End Class
