''' <summary>
''' Implemented by a module that takes over the state of a legacy add-in.
''' </summary>
Public Interface I_LegacyMigrator
    ReadOnly Property LegacyClientIds As IList(Of String)
    Sub MigrateLegacyState(legacyPath As String)
End Interface
