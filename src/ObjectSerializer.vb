Imports System.IO
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary

Public Class ObjectSerializer

    Public Sub Save(ByVal pObject As Object, ByVal pFileName As String)

        Dim formatter As IFormatter = New BinaryFormatter()
        Dim stream As Stream = New FileStream(pFileName, FileMode.Append, FileAccess.Write)

        formatter.Serialize(stream, pObject)
        stream.Close()

    End Sub

    Public Function Load(ByVal pFileName As String) As Object

        Dim formatter As IFormatter = New BinaryFormatter()
        Dim objectLoaded As Object
        Dim stream As Stream = New FileStream(pFileName, FileMode.Open, FileAccess.Read)

        objectLoaded = formatter.Deserialize(stream)
        stream.Close()

        Return objectLoaded

    End Function

End Class
