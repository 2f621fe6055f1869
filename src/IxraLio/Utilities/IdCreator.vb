Imports System.Security.Cryptography
Imports System.Text

Namespace Global.IxraLio.Utilities

    Public Class IdCreator

        ''' <summary>
        ''' Id of a text: the first eight bytes of the SHA-256 hash of its UTF-8 bytes, read big
        ''' endian, so the same on every run and machine.
        ''' </summary>
        Public Shared Function _CreateID(ByVal pText As String) As ULong
            Dim mId As ULong = 0
            Using mSha As SHA256 = SHA256.Create()
                Dim mHash() As Byte = mSha.ComputeHash(Encoding.UTF8.GetBytes(If(pText, String.Empty)))
                For i As Integer = 0 To 7
                    mId = (mId << 8) Or mHash(i)
                Next
            End Using
            Return mId
        End Function

    End Class

End Namespace
