''' <summary>
''' One revision record for an article, filled by MasterDataManager._GetLastFtRevision. Its string
''' fields start as String.Empty, so a fresh instance holds no Nothing strings.
''' </summary>
Public Class FtRevisionData
    Public ArtNr As String = String.Empty
    Public TimeStamp As DateTime
    Public ChangeDescription As String = String.Empty
    Public EditorId As Integer
    Public MA As String = String.Empty
    Public BA As String = String.Empty
    Public PM As String = String.Empty
    Public INA As String = String.Empty
    Public VP As String = String.Empty
    Public DB As String = String.Empty
    Public SL As String = String.Empty
    Public HW As String = String.Empty
    Public SW As String = String.Empty
End Class
