''' <summary>
''' Carries an article number, its description and its material type, all set together by the
''' constructor and kept in public fields.
''' </summary>
Public Class ArticleData
    Public ArtNr As String
    Public ArtDesc As String
    Public MaterialType As _Enums._MaterialType

    Sub New(pArtNr As String, pArtDesc As String, pMaterialType As _Enums._MaterialType)
        ArtNr = pArtNr
        ArtDesc = pArtDesc
        MaterialType = pMaterialType
    End Sub
End Class
