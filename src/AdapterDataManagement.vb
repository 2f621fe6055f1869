' Holds the top and bottom parts of an adapter as value-type records, each with an adapter id, a
' count and a description, while the bottom part also carries an article type. Both expose the id
' as a display number prefixed with "ME", and both treat id 0 as no adapter.
Imports IxraLio.Db

Public Structure AdapterTopPart
    Public AdapterId As UInt32
    Public Count As UInt32

    Private mDescription As String
    Public Property Description As String
        Get
            ' A default-initialised structure leaves the backing field as Nothing, so the getter
            ' turns that into String.Empty for callers.
            If String.IsNullOrEmpty(mDescription) Then
                Return String.Empty
            End If
            Return mDescription
        End Get
        Set(value As String)
            ' String.Copy throws on Nothing, so assigning Nothing fails here instead of clearing
            ' the description.
            mDescription = String.Copy(value)
        End Set
    End Property

    Public ReadOnly Property AdapterNr As String
        Get
            ' Id 0 gives an empty number; otherwise the id is appended to the prefix, so id 1234
            ' gives "ME1234".
            If Me.AdapterId = 0 Then
                Return String.Empty
            End If
            Return "ME" & Me.AdapterId.ToString()
        End Get
    End Property
End Structure

Public Structure AdapterBottomPart
    Public AdapterId As UInt32
    Public Count As UInt32

    Private mDescription As String
    Public Property Description As String
        Get
            If String.IsNullOrEmpty(mDescription) Then
                Return String.Empty
            End If
            Return mDescription
        End Get
        Set(value As String)
            mDescription = String.Copy(value)
        End Set
    End Property

    Public ArticleType As ArticleType

    Public ReadOnly Property AdapterNr As String
        Get
            ' Same rule as the top part: 0 gives an empty string and 7 gives "ME7".
            If Me.AdapterId = 0 Then
                Return String.Empty
            End If
            Return "ME" & Me.AdapterId.ToString()
        End Get
    End Property
End Structure
