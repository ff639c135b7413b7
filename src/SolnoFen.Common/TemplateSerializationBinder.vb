''' <summary>
''' Maps serialized type names to types in the executing assembly, ignoring the assembly name, and
''' defers to the default Newtonsoft binder when no such type exists.
''' </summary>
<Serializable()>
Friend Class TemplateSerializationBinder
    Inherits Newtonsoft.Json.Serialization.DefaultSerializationBinder

    Public Overrides Function BindToType(assemblyName As String, typeName As String) As Type
        Dim requestedType As Type = System.Reflection.Assembly.GetExecutingAssembly().GetType(typeName)
        If requestedType Is Nothing Then
            Return MyBase.BindToType(assemblyName, typeName)
        Else
            Return requestedType
        End If
    End Function
End Class
