''' <summary>
''' Service broker between the host and its modules.
''' </summary>
Public Interface I_Broker
    Sub Publish(key As String, value As Object, source As Reflection.Assembly)
    Function Resolve(key As String) As Object
    Function CanDo(key As String, action As String) As Boolean
End Interface
