Imports IxraLio.Base

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Helpers of the tests, which run on the local database that db/start.sh resets (IXRALIO_DB
''' overrides the connection string).
''' </summary>
Friend Module Db

    Friend ReadOnly ConStr As String = If(Environment.GetEnvironmentVariable("IXRALIO_DB"),
        "Server=127.0.0.1;Port=3307;Database=ixralio;User ID=ixralio;Password=ixralio;SslMode=None")

    ' Where nothing listens:
    Friend Const DownConStr As String = "Server=127.0.0.1;Port=1;Database=ixralio;User ID=ixralio;Password=ixralio;SslMode=None"

    Friend Function NewDataManager(Optional pConStr As String = Nothing) As DataManager
        Return New DataManager(If(pConStr, ConStr), "MySqlConnector", MessageProvider.LanguageCode.DE)
    End Function

    ' A Hashtable of column-value pairs.
    Friend Function Row(ParamArray pPairs() As Object) As Hashtable
        Dim mRow As New Hashtable
        For i As Integer = 0 To pPairs.Length - 1 Step 2
            mRow(pPairs(i)) = pPairs(i + 1)
        Next
        Return mRow
    End Function

End Module
