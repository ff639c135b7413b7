''' <summary>
''' Internal contracts for refreshing objects and for querying or resetting plugin state.
''' </summary>
Friend Interface IRefreshable
    Sub Refresh()
End Interface

Friend Interface IPluginBridge
    Function IsEnabled() As Boolean
    Function GetState() As Object
    Sub Reset()
End Interface
