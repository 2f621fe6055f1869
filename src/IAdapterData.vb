''' <summary>
''' Declares three contracts for adapter data. The writer inserts top parts, bottom parts, and the
''' top-to-bottom and article-to-top correlations, and returns an Integer from each insert. The
''' reader returns the same four kinds of data, either filtered by a code or article number, or as
''' full lists. The checker checks an article against part codes.
''' </summary>
Public Interface IAdapterDataWriter

    Function _InsertTopPart(pTopPart As AdapterTopPart) As Integer

    Function _InsertBottomPart(pTopPart As AdapterBottomPart) As Integer

    Function _InsertAdapterCorrelation(pTopPartCode As UInt32, pBottomPartCode As Integer) As Integer

    Function _InsertAdapterArticleCorrelation(pArticleNr As UInt32, pTopPartCode As UInt32) As Integer
End Interface

Public Interface IAdapterDataReader

    Function _GetTopPartDescription(pTopAdapterCode As UInt32) As AdapterTopPart

    Function _GetBottomPartPassedToTopPart(pTopAdapterCode As UInt32, pPartType As ArticleType) As List(Of AdapterBottomPart)

    ''' <summary>
    ''' Article numbers are passed as String here but as UInt32 to _InsertAdapterArticleCorrelation,
    ''' so callers convert between the two forms.
    ''' </summary>
    Function _GetTopPartsPassedToArticle(pArticleNr As String) As List(Of AdapterTopPart)

    Function _GetArticlePassedToTopParts(pTopPartCoder As UInt32) As Integer()

    Function _GetAllTopParts() As List(Of AdapterTopPart)

    Function _GetAllBottomParts() As List(Of AdapterBottomPart)

    Function _GetAllTop_BottomPartCorrelations() As List(Of Top_BottomPartCorrelation)

    Function _GetAllArticle_TopPartCorrelations() As List(Of Article_TopPartCorrelation)

End Interface

Public Interface IAdapterDataChecker

    ''' <summary>
    ''' The overloads differ in their arguments: this one takes a top code, a bottom code and two
    ''' flags, and the other takes a single part code.
    ''' </summary>
    Function CheckAdapter(pArticleNr As String, pTopPartCode As Integer, pBottomPartCode As UInt32, pIsHFT As Boolean, pIsZweistuffig As Boolean) As Integer

    Function CheckAdapter(pArticleNr As String, pPartCode As UInt32) As Integer

End Interface
