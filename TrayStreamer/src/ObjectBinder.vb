' Resolves each deserialized type name against the currently executing assembly, whatever assembly
' name the serialized data recorded.
Imports System.Reflection, System.Runtime.Serialization

Public NotInheritable Class ObjectBinder
    Inherits SerializationBinder

    Public Overrides Function BindToType(ByVal assemblyName As String, ByVal typeName As String) As Type
        assemblyName = Assembly.GetExecutingAssembly().FullName
        Return Type.GetType(String.Format("{0}, {1}", typeName, assemblyName))
    End Function
End Class
