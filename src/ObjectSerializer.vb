Imports System.IO
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary

''' <summary>
''' Writes an object graph to a file and reads it back with BinaryFormatter; Load expects a file
''' written by Save, and the saved types must be serializable.
''' </summary>
Public Class ObjectSerializer

    Public Sub Save(ByVal pObject As Object, ByVal pFileName As String)

        Dim formatter As IFormatter = New BinaryFormatter()
        ' FileMode.Create replaces an existing file.
        Using stream As Stream = New FileStream(pFileName, FileMode.Create, FileAccess.Write)

            formatter.Serialize(stream, pObject)
        End Using

    End Sub

    Public Function Load(ByVal pFileName As String) As Object

        Dim formatter As IFormatter = New BinaryFormatter()
        Dim objectLoaded As Object
        ' FileMode.Open throws if the file does not exist.
        Using stream As Stream = New FileStream(pFileName, FileMode.Open, FileAccess.Read)

            objectLoaded = formatter.Deserialize(stream)
        End Using

        Return objectLoaded

    End Function

End Class
