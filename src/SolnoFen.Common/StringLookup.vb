Imports System.Globalization

''' <summary>
''' Resolves the ids under which the code keeps its texts. The table is not part of the source, so an
''' id resolves to its own decimal text.
''' </summary>
Friend NotInheritable Class StringLookup
    Friend Shared Function GetString(id As Integer) As String
        Return id.ToString(CultureInfo.InvariantCulture)
    End Function
End Class
