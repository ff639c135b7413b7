''' <summary>
''' Holds a private, assignable callback that takes log text strings.
''' </summary>
Friend Module AppStartup

    Private _logSink As Action(Of String)

End Module
