' Part of the Inventor add-in host class. Declares two nested record types for button and control
' details, with no methods of their own.
Namespace Host
Partial Public Class C_Host
    Implements Inventor.ApplicationAddInServer

    ''' <summary>
    ''' Its Friend fields carry a button's module, client id, location, display name and matching
    ''' file list.
    ''' </summary>
    Friend NotInheritable Class ButtonDescriptor
        Private _id2 As String
        Private _displayName As String
        Private _description As String
        Private _tags As List(Of String)
        Private _iconPath As String
        Friend ModuleName As String
        Friend ClientId As String
        Friend Location As String
        Friend DisplayName As String
        Friend MatchingFiles As List(Of String)
    End Class

    Private NotInheritable Class ControlInfo
        Private _key As String
        Private _label As String
        Private _icon As Object
        Private _largeIcon As Object
        Private _enabled As Boolean
    End Class

End Class
End Namespace
