Imports IxraLio.Db

''' <summary>
''' Stores and queries adapter top parts, bottom parts and their links to articles and to each
''' other, all through the one DbDataManager held in mDbManager. The insert methods first validate
''' input with the private Check methods. They then confirm that the referenced rows exist, or that
''' the new one doesn't, insert a Hashtable of column values, and turn the manager's positive result
''' into 0. The reader methods select ids from a link table and then fetch the matching part rows
''' one id at a time, building typed lists that CheckAdapter compares against expected codes. The
''' later region works with raw DataTables, DataRows and error-message strings instead of error
''' codes, using AdapterNr-derived ids, MappingId values and EscapeSql-quoted where clauses.
''' </summary>
Public Class ValdalioAdapterData
    Implements IAdapterDataReader, IAdapterDataWriter, IAdapterDataChecker

    ''' <summary>
    ''' Every select, insert, update and delete in the class goes through this one manager, so a
    ''' constructor must set it before any other call.
    ''' </summary>
    Private mDbManager As DbDataManager

    ''' <summary>
    ''' Uses the caller's manager as it is, so connection and error state are shared with the
    ''' caller; ByRef would let this constructor reassign the caller's variable, but it only reads
    ''' it.
    ''' </summary>
    Public Sub New(ByRef pDbManager As DbDataManager)
        mDbManager = pDbManager
    End Sub

    ''' <summary>
    ''' Builds a MySqlDbDataManager from the given connection string and provider name, with English
    ''' chosen as the language for its messages.
    ''' </summary>
    Public Sub New(ByVal pConnectionString As String, ByVal pDbProviderName As String)
        mDbManager = New MySqlDbDataManager(pConnectionString, pDbProviderName, IxraLio.Base.MessageProvider.LanguageCode.EN)
    End Sub

    ''' <summary>
    ''' Makes a value usable inside a single-quoted SQL literal by doubling backslashes and single
    ''' quotes, e.g. a\b'c becomes a\\b''c; Nothing becomes an empty string, so callers still build
    ''' a literal such as ''.
    ''' </summary>
    Private Shared Function EscapeSql(ByVal pValue As String) As String
        If pValue Is Nothing Then
            Return String.Empty
        End If
        Return pValue.Replace("\", "\\").Replace("'", "''")
    End Function

#Region "Insert methods"
    ''' <summary>
    ''' Links an article to a top part in artadapterzuord once both are found. Returns 0 on success,
    ''' ARTICLE_NOT_FOUND or ADAPTER_TOP_PART_NOT_FOUND when a lookup fails, and otherwise the
    ''' manager's non-positive insert result. An article number above Integer.MaxValue makes CInt
    ''' throw an OverflowException before any query.
    ''' </summary>
    Public Function _InsertAdapterArticleCorrelation(ByVal pArticleNr As UInteger, ByVal pTopPartCode As UInteger) As Integer Implements IAdapterDataWriter._InsertAdapterArticleCorrelation
        Dim ht As Hashtable = New Hashtable
        Dim errCode As Integer = 0
        'check if pArticleNr has value
        errCode = CheckArticleExists(CInt(pArticleNr))
        If errCode <> 0 Then
            Return AdapterDataError.ARTICLE_NOT_FOUND
        End If
        'check if TopPart exists
        errCode = CheckTopPartExists(pTopPartCode)
        If errCode <> 0 Then
            Return AdapterDataError.ADAPTER_TOP_PART_NOT_FOUND
        End If

        ht.Add("ArtNr", pArticleNr)
        ht.Add("AdapterId", pTopPartCode)
        errCode = mDbManager._DbInsert("artadapterzuord", ht)
        ' A positive insert result is turned into 0, matching the Check methods' convention that 0
        ' means no error.
        If errCode > 0 Then
            Return 0
        Else
            Return errCode
        End If

    End Function

    ''' <summary>
    ''' Links a top part to a bottom part in adapterunterteilzuord after both are found; a negative
    ''' bottom code makes CUInt throw an OverflowException before the lookup.
    ''' </summary>
    Public Function _InsertAdapterCorrelation(ByVal pTopPartCode As UInteger, ByVal pBottomPartCode As Integer) As Integer Implements IAdapterDataWriter._InsertAdapterCorrelation
        Dim ht As Hashtable = New Hashtable
        Dim errCode As Integer = 0
        'Check TopPartExists
        errCode = CheckTopPartExists(pTopPartCode)
        If errCode <> 0 Then
            Return AdapterDataError.ADAPTER_TOP_PART_NOT_FOUND
        End If
        'check BottomPart Exists
        errCode = CheckBottomPartExists(CUInt(pBottomPartCode))
        If errCode <> 0 Then
            Return AdapterDataError.ADAPTER_BOTTOM_PART_NOT_FOUND
        End If

        ht.Add("AdapterId", pTopPartCode)
        ht.Add("UnterteilId", pBottomPartCode)
        ' MappingId joins both codes with an underscore, e.g. top 3 and bottom 7 give 3_7;
        ' _SetZuordnung copies these ids into ArtAdapterZuord and _GetAdapterList joins on them.
        ht.Add("MappingId", CStr(pTopPartCode) & "_" & CStr(pBottomPartCode))
        errCode = mDbManager._DbInsert("adapterunterteilzuord", ht)
        If errCode > 0 Then
            Return 0
        Else
            Return errCode
        End If


    End Function

    ''' <summary>
    ''' Validates the bottom part, refuses an AdapterId that is already taken, then inserts it with
    ''' its type stored as the integer value of ArticleType. Validation codes come back unchanged,
    ''' so the first broken rule decides the result.
    ''' </summary>
    Public Function _InsertBottomPart(ByVal pBottomPart As AdapterBottomPart) As Integer Implements IAdapterDataWriter._InsertBottomPart
        Dim ht As Hashtable = New Hashtable
        Dim errCode As Integer = 0
        'check if all data are Ok
        errCode = CheckBottomPartData(pBottomPart)
        If errCode <> 0 Then
            Return errCode
        End If
        'check if part already exists
        errCode = CheckBottomPartExists(pBottomPart.AdapterId)
        ' CheckBottomPartExists returns 0 when a row is found, so here 0 means the id is already
        ' taken.
        If errCode = 0 Then
            'PArt already Exists
            Return AdapterDataError.ADAPTER_BOTTOM_PART_ALREADY_EXISTS
        End If

        ht.Add("AdapterId", pBottomPart.AdapterId)
        ht.Add("Bezeichnung", pBottomPart.Description)
        ht.Add("AdapterNr", pBottomPart.AdapterNr)
        ht.Add("Anzahl", pBottomPart.Count)
        ht.Add("Typ", CInt(pBottomPart.ArticleType))

        errCode = mDbManager._DbInsert("adapterunterteil", ht)
        If errCode > 0 Then
            Return 0
        Else
            Return errCode
        End If

    End Function

    ''' <summary>
    ''' Same flow as _InsertBottomPart for adapteroberteil, which has no Typ column: validate,
    ''' refuse duplicates, insert, and map a positive result to 0.
    ''' </summary>
    Public Function _InsertTopPart(ByVal pTopPart As AdapterTopPart) As Integer Implements IAdapterDataWriter._InsertTopPart
        Dim ht As Hashtable = New Hashtable
        Dim errCode As Integer = 0
        'Check If all needed information are there
        errCode = CheckTopPartData(pTopPart)
        If errCode <> 0 Then
            Return errCode
        End If
        'Check if part already exists
        errCode = CheckTopPartExists(pTopPart.AdapterId)
        If errCode = 0 Then
            'Part Already exists
            Return AdapterDataError.ADAPTER_TOP_PART_ALREADY_EXISTS
        End If

        ht.Add("AdapterId", pTopPart.AdapterId)
        ht.Add("Bezeichnung", pTopPart.Description)
        ht.Add("AdapterNr", pTopPart.AdapterNr)
        ht.Add("Anzahl", pTopPart.Count)

        errCode = mDbManager._DbInsert("adapteroberteil", ht)
        If errCode > 0 Then
            Return 0
        Else
            Return errCode
        End If

    End Function
#End Region


#Region "Select methods"
    ''' <summary>
    ''' Returns the top parts linked to an article. AdapterId values are read from artadapterzuord
    ''' and cut at the first underscore, and then each one is looked up in adapteroberteil with a
    ''' separate query.
    ''' </summary>
    Public Function _GetTopPartsPassedToArticle(ByVal pArticleNr As String) As System.Collections.Generic.List(Of AdapterTopPart) Implements IAdapterDataReader._GetTopPartsPassedToArticle
        ' Built before the empty check, but EscapeSql turns Nothing into an empty string, so this
        ' line cannot fail on a null argument.
        Dim whereString As String = "ArtNr = '" & EscapeSql(pArticleNr) & "'"
        Dim lst As List(Of AdapterTopPart) = New List(Of AdapterTopPart)
        Dim topPart As AdapterTopPart
        ' A null or empty article number returns an empty list without any query; both
        ' CheckAdapter overloads report this as TOP_PART_NOT_FOUND.
        If String.IsNullOrEmpty(pArticleNr) Then
            Return lst
        End If
        Dim aL As ArrayList = mDbManager._DbSelect(True, "AdapterId", "artadapterzuord", whereString, String.Empty)
        For i = 0 To aL.Count - 1
            ' Keeps only the text before the first underscore, so 3_7 becomes 3 and 12 stays 12;
            ' the result goes unquoted into the numeric where clause below.
            aL(i) = aL(i).ToString().Split("_"c)(0)
        Next

        If aL.Count > 0 Then
            ' One DataTable per link id; an id without a matching top part yields no rows and adds
            ' nothing to the list.
            Dim dt(aL.Count - 1) As DataTable
            Dim cols(3) As String
            cols(0) = "AdapterId"
            cols(1) = "Bezeichnung"
            cols(2) = "AdapterNr"
            cols(3) = "Anzahl"
            For i = 0 To aL.Count - 1
                dt(i) = mDbManager._DbSelect(True, cols, "adapteroberteil", cols(0) & "=" & aL(i).ToString, String.Empty)
            Next

            ' The result follows the order of the link rows first and then the row order within
            ' each table.
            For i = 0 To dt.Length - 1
                For ii = 0 To dt(i).Rows.Count - 1
                    topPart = New AdapterTopPart
                    topPart.AdapterId = CUInt(dt(i).Rows(ii)(cols(0)))
                    topPart.Description = CStr(dt(i).Rows(ii)(cols(1)))
                    topPart.Count = CUInt(dt(i).Rows(ii)(cols(3)))
                    lst.Add(topPart)
                Next
            Next
        End If

        Return lst
    End Function

    ''' <summary>
    ''' Returns the bottom parts linked to a top part that have the requested type. Link ids come
    ''' from adapterunterteilzuord, and each one is fetched from adapterunterteil with both id and
    ''' Typ in the where clause, so linked parts of another type are left out. An empty list means
    ''' either no links or none of that type.
    ''' </summary>
    Public Function _GetBottomPartPassedToTopPart(ByVal pTopAdapterCode As UInteger, ByVal pPartType As ArticleType) As System.Collections.Generic.List(Of AdapterBottomPart) Implements IAdapterDataReader._GetBottomPartPassedToTopPart
        Dim whereString As String = "AdapterId=" & CStr(pTopAdapterCode)
        Dim lst As List(Of AdapterBottomPart) = New List(Of AdapterBottomPart)
        Dim BottomPart As AdapterBottomPart

        Dim aL As ArrayList = mDbManager._DbSelect(True, "UnterteilId", "adapterunterteilzuord", whereString, String.Empty)

        If aL.Count > 0 Then
            Dim cols(4) As String
            cols(0) = "AdapterId"
            cols(1) = "Bezeichnung"
            cols(2) = "AdapterNr"
            cols(3) = "Anzahl"
            cols(4) = "Typ"
            Dim dt(aL.Count - 1) As DataTable
            For i = 0 To aL.Count - 1

                ' Typ is compared with the enum's integer value, the same value _InsertBottomPart
                ' stores.
                dt(i) = mDbManager._DbSelect(True, cols, "adapterunterteil", cols(0) & "=" & aL(i).ToString & " and " & cols(4) & "=" & CInt(pPartType).ToString(), String.Empty)
            Next

            For i = 0 To dt.Length - 1
                For ii = 0 To dt(i).Rows.Count - 1
                    BottomPart = New AdapterBottomPart
                    BottomPart.AdapterId = CUInt(dt(i).Rows(ii)(cols(0)))
                    BottomPart.Description = CStr(dt(i).Rows(ii)(cols(1)))
                    BottomPart.Count = CUInt(dt(i).Rows(ii)(cols(3)))
                    ' The stored integer is cast back to ArticleType without any range check.
                    BottomPart.ArticleType = CType(CInt(dt(i).Rows(ii)(cols(4))), ArticleType)
                    lst.Add(BottomPart)
                Next
            Next
        End If

        Return lst
    End Function

    ''' <summary>
    ''' Returns a new AdapterTopPart with default fields when no row matches; if several rows
    ''' matched, each loop pass overwrites the same object, so the last row read wins.
    ''' </summary>
    Public Function _GetTopPartDescription(ByVal pTopAdapterCode As UInteger) As AdapterTopPart Implements IAdapterDataReader._GetTopPartDescription
        Dim whereString As String = "AdapterId=" & CStr(pTopAdapterCode)
        Dim dTable As DataTable
        Dim cols(3) As String
        cols(0) = "AdapterId"
        cols(1) = "Bezeichnung"
        cols(2) = "AdapterNr"
        cols(3) = "Anzahl"

        dTable = mDbManager._DbSelect(True, cols, "adapteroberteil", whereString, String.Empty)
        Dim topPart As AdapterTopPart = New AdapterTopPart

        If (dTable IsNot Nothing) Then
            For i = 0 To dTable.Rows.Count - 1
                topPart.AdapterId = CUInt(dTable.Rows(i)(cols(0)))
                topPart.Description = CStr(dTable.Rows(i)(cols(1)))
                topPart.Count = CUInt(dTable.Rows(i)(cols(3)))

            Next
        End If
        Return topPart
    End Function

    ''' <summary>
    ''' Reads every top part in a single unfiltered, unordered select and copies AdapterId,
    ''' Description and Count into a new object per row.
    ''' </summary>
    Public Function _GetAllTopParts() As System.Collections.Generic.List(Of AdapterTopPart) Implements IAdapterDataReader._GetAllTopParts
        Dim lst As List(Of AdapterTopPart) = New List(Of AdapterTopPart)
        Dim dTable As DataTable
        Dim cols(3) As String
        cols(0) = "AdapterId"
        cols(1) = "Bezeichnung"
        cols(2) = "AdapterNr"
        cols(3) = "Anzahl"

        dTable = mDbManager._DbSelect(True, cols, "adapteroberteil", String.Empty, String.Empty)
        Dim topPart As AdapterTopPart

        'fill the list
        For i = 0 To dTable.Rows.Count - 1
            topPart = New AdapterTopPart
            topPart.AdapterId = CUInt(dTable.Rows(i)(cols(0)))
            topPart.Description = CStr(dTable.Rows(i)(cols(1)))
            topPart.Count = CUInt(dTable.Rows(i)(cols(3)))
            lst.Add(topPart)
        Next
        Return lst
    End Function

    ''' <summary>
    ''' Same as _GetAllTopParts for bottom parts, additionally casting the stored Typ integer back
    ''' to ArticleType.
    ''' </summary>
    Public Function _GetAllBottomParts() As System.Collections.Generic.List(Of AdapterBottomPart) Implements IAdapterDataReader._GetAllBottomParts
        Dim lst As List(Of AdapterBottomPart) = New List(Of AdapterBottomPart)
        Dim dTable As DataTable
        Dim cols(4) As String
        cols(0) = "AdapterId"
        cols(1) = "Bezeichnung"
        cols(2) = "AdapterNr"
        cols(3) = "Anzahl"
        cols(4) = "Typ"

        dTable = mDbManager._DbSelect(True, cols, "adapterunterteil", String.Empty, String.Empty)
        Dim bPart As AdapterBottomPart

        'fill the list
        For i = 0 To dTable.Rows.Count - 1
            bPart = New AdapterBottomPart
            bPart.AdapterId = CUInt(dTable.Rows(i)(cols(0)))
            bPart.Description = CStr(dTable.Rows(i)(cols(1)))
            bPart.Count = CUInt(dTable.Rows(i)(cols(3)))
            bPart.ArticleType = CType(CInt(dTable.Rows(i)(cols(4))), ArticleType)
            lst.Add(bPart)
        Next
        Return lst
    End Function

    ''' <summary>
    ''' Returns the article numbers linked to a top part; with no links, aL.Count - 1 is -1, which
    ''' declares a zero-length array, so the caller never gets Nothing here.
    ''' </summary>
    Public Function _GetArticlePassedToTopParts(ByVal pTopPartCode As UInteger) As Integer() Implements IAdapterDataReader._GetArticlePassedToTopParts
        Dim whereString As String = "AdapterId=" & CStr(pTopPartCode)
        Dim aL As ArrayList = mDbManager._DbSelect(True, "ArtNr", "artadapterzuord", whereString, String.Empty)
        Dim aInt(aL.Count - 1) As Integer
        For i = 0 To aInt.Length - 1
            aInt(i) = CInt(aL(i))
        Next


        Return aInt
    End Function

    ''' <summary>
    ''' Reads every top/bottom link row as a pair of UnterteilId and AdapterId; MappingId is not
    ''' read.
    ''' </summary>
    Public Function _GetAllTop_BottomPartCorrelations() As System.Collections.Generic.List(Of Top_BottomPartCorrelation) Implements IAdapterDataReader._GetAllTop_BottomPartCorrelations
        Dim lst As List(Of Top_BottomPartCorrelation) = New List(Of Top_BottomPartCorrelation)

        'get Data from Db
        Dim colsToSelect(1) As String
        colsToSelect(0) = "AdapterId"
        colsToSelect(1) = "UnterteilId"

        Dim dt As DataTable = mDbManager._DbSelect(True, colsToSelect, "adapterunterteilzuord", String.Empty, String.Empty)
        Dim correlation As Top_BottomPartCorrelation = New Top_BottomPartCorrelation
        For i = 0 To dt.Rows.Count - 1
            correlation.BottomPartCode = CUInt(dt.Rows(i)("UnterteilId"))
            correlation.TopPartCode = CUInt(dt.Rows(i)("AdapterId"))
            lst.Add(correlation)
        Next

        Return lst
    End Function

    ''' <summary>
    ''' Reads every article/top-part link row; ArtNr goes through CInt, so a value that is not a
    ''' whole number makes the conversion throw.
    ''' </summary>
    Public Function _GetAllArticle_TopPartCorrelations() As System.Collections.Generic.List(Of Article_TopPartCorrelation) Implements IAdapterDataReader._GetAllArticle_TopPartCorrelations
        Dim lst As List(Of Article_TopPartCorrelation) = New List(Of Article_TopPartCorrelation)

        'get Data from Db
        Dim colsToSelect(1) As String
        colsToSelect(0) = "ArtNr"
        colsToSelect(1) = "AdapterId"

        Dim dt As DataTable = mDbManager._DbSelect(True, colsToSelect, "artadapterzuord", String.Empty, String.Empty)
        Dim correlation As Article_TopPartCorrelation = New Article_TopPartCorrelation
        For i = 0 To dt.Rows.Count - 1
            correlation.ArticleNr = CInt(dt.Rows(i)("ArtNr"))
            correlation.TopPartCode = CUInt(dt.Rows(i)("AdapterId"))
            lst.Add(correlation)
        Next

        Return lst
    End Function
#End Region

#Region "Checker methods"
    ''' <summary>
    ''' Rules for a new top part, checked in this order: AdapterId in 1..255, non-empty Description,
    ''' Count at least 1. The first broken rule decides the code; e.g. AdapterId 0 with an empty
    ''' Description gives WRONG_ADAPTER_CODE. Returns 0 when all rules pass.
    ''' </summary>
    Private Function CheckTopPartData(ByVal pTopPart As AdapterTopPart) As Integer
        If pTopPart.AdapterId < 1 Or pTopPart.AdapterId > 255 Then
            Return AdapterDataError.WRONG_ADAPTER_CODE
        End If
        If String.IsNullOrEmpty(pTopPart.Description) Then
            Return AdapterDataError.ADAPTER_DESCRIPTION_IS_EMPTY
        End If
        If pTopPart.Count < 1 Then
            Return AdapterDataError.WRONG_ADAPTER_COUNT
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Same three rules as CheckTopPartData, with the type check applied only after they pass.
    ''' </summary>
    Private Function CheckBottomPartData(ByVal pBottomPart As AdapterBottomPart) As Integer
        If pBottomPart.AdapterId < 1 Or pBottomPart.AdapterId > 255 Then
            Return AdapterDataError.WRONG_ADAPTER_CODE
        End If
        If String.IsNullOrEmpty(pBottomPart.Description) Then
            Return AdapterDataError.ADAPTER_DESCRIPTION_IS_EMPTY
        End If
        If pBottomPart.Count < 1 Then
            Return AdapterDataError.WRONG_ADAPTER_COUNT
        End If

        ' Only FT, HFT_EINSTUFFIG and HFT_ZWEISTUFFIG are accepted; any other enum value gives
        ' WRONG_BOTTOM_PART_TYPE.
        Select Case pBottomPart.ArticleType
            Case ArticleType.FT, ArticleType.HFT_EINSTUFFIG, ArticleType.HFT_ZWEISTUFFIG
                'Everything OK
            Case Else
                ' Any other
                Return AdapterDataError.WRONG_BOTTOM_PART_TYPE
        End Select
        Return 0
    End Function

    ''' <summary>
    ''' Returns 0 when the article table holds at least one row with this ArtNr, else
    ''' ARTICLE_NOT_FOUND; the insert methods rely on 0 meaning found.
    ''' </summary>
    Private Function CheckArticleExists(ByVal pArticleNr As Integer) As Integer
        Dim aL As ArrayList = mDbManager._DbSelect(True, "ArtNr", "article", "ArtNr=" & pArticleNr.ToString, String.Empty)
        If aL.Count < 1 Then
            Return AdapterDataError.ARTICLE_NOT_FOUND
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Same pattern against adapteroberteil: _InsertTopPart reads 0 as a duplicate, while the
    ''' correlation inserts read non-zero as missing.
    ''' </summary>
    Private Function CheckTopPartExists(ByVal pTopPartCode As UInteger) As Integer
        Dim aL As ArrayList = mDbManager._DbSelect(True, "AdapterId", "adapteroberteil", "AdapterId=" & pTopPartCode.ToString, String.Empty)
        If aL.Count < 1 Then
            Return AdapterDataError.ADAPTER_TOP_PART_NOT_FOUND
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Same pattern against adapterunterteil, used both to refuse duplicate bottom parts and to
    ''' require an existing one for a link.
    ''' </summary>
    Private Function CheckBottomPartExists(ByVal pBottomPartCode As UInteger) As Integer
        Dim aL As ArrayList = mDbManager._DbSelect(True, "AdapterId", "adapterunterteil", "AdapterId=" & pBottomPartCode.ToString, String.Empty)
        If aL.Count < 1 Then
            Return AdapterDataError.ADAPTER_BOTTOM_PART_NOT_FOUND
        End If
        Return 0
    End Function
#End Region

#Region "hier fängt alter code an"
    ''' <summary>
    ''' Test cabinet numbers for one factory, sorted by number and returned as the flat ArrayList of
    ''' the single selected column.
    ''' </summary>
    Public Function _GetTestDeviceList(ByVal pFactory As String) As System.Collections.ArrayList
        Dim aL As ArrayList = mDbManager._DbSelect(True, "TestCabinetNr", "testcabinet", "Factory='" & EscapeSql(pFactory) & "'", "TestCabinetNr")
        Return aL
    End Function

    ''' <summary>
    ''' Number and Name of each test cabinet in the factory, sorted by Name.
    ''' </summary>
    Public Function _GetTestDevices(ByVal pFactory As String) As DataTable
        Dim colNames() As String = New String() {"TestCabinetNr", "Name"}

        Dim strWhere = "Factory='" & EscapeSql(pFactory) & "'"
        Dim dataTab As DataTable = mDbManager._DbSelect(True, colNames, "testcabinet", strWhere, "Name")
        Return dataTab
    End Function

    ''' <summary>
    ''' Checks that a top part code is among the article's top parts: TOP_PART_NOT_FOUND when the
    ''' article has none, OK at the first match, and WRONG_ADAPTER otherwise.
    ''' </summary>
    Public Function CheckAdapter(ByVal pArticleNr As String, ByVal pPartCode As UInteger) As Integer Implements IAdapterDataChecker.CheckAdapter
        Dim lstTopPart As List(Of AdapterTopPart) = _GetTopPartsPassedToArticle(pArticleNr)
        If lstTopPart.Count < 1 Then
            'No toppart available means no adapter connected.
            Return AdapterDataCheckerError.TOP_PART_NOT_FOUND
        Else

            For i = 0 To lstTopPart.Count - 1
                If lstTopPart(i).AdapterId = pPartCode Then
                    Return AdapterDataCheckerError.OK
                End If
            Next
        End If
        Return AdapterDataCheckerError.WRONG_ADAPTER

    End Function

    ''' <summary>
    ''' Checks a full top/bottom pair for an article. It picks the required ArticleType from the two
    ''' flags, maps each of the article's top parts to its bottom parts of that type, then looks for
    ''' both codes. Example: top parts 3 and 5, with bottom parts 7 and 9 under 5: asking 5/7 gives
    ''' OK, 5/8 gives WRONG_BOTTOM_PART, 4/7 gives WRONG_TOP_PART, and 5 without bottom parts of
    ''' that type gives BOTTOM_PART_NOT_FOUND.
    ''' </summary>
    Public Function CheckAdapter(ByVal pArticleNr As String, ByVal pTopPartCode As Integer, ByVal pBottomPartCode As UInteger, ByVal pIsHFT As Boolean, ByVal pIsZweistuffig As Boolean) As Integer Implements IAdapterDataChecker.CheckAdapter
        Dim articleType As ArticleType
        Dim bottomPartMatch As Boolean = False
        Dim topPartMatch As Boolean = False
        Dim retCode As Integer
        Dim lstTopPart As List(Of AdapterTopPart)
        Dim dctBottomParts As Dictionary(Of UInteger, List(Of AdapterBottomPart)) = New Dictionary(Of UInteger, List(Of AdapterBottomPart))

        'determine the needed ArticleType
        If pIsHFT And pIsZweistuffig Then
            articleType = ArticleType.HFT_ZWEISTUFFIG
        ElseIf pIsHFT And Not pIsZweistuffig Then
            articleType = ArticleType.HFT_EINSTUFFIG
        ElseIf Not pIsHFT Then
            articleType = ArticleType.FT
        End If


        lstTopPart = _GetTopPartsPassedToArticle(pArticleNr)
        If lstTopPart.Count < 1 Then
            'No toppart available means no adapter connected.
            Return AdapterDataCheckerError.TOP_PART_NOT_FOUND
        Else
            'fill the dictionary
            For i = 0 To lstTopPart.Count - 1
                ' Each top part costs one more lookup through _GetBottomPartPassedToTopPart, whose
                ' list is already filtered to the required type.
                dctBottomParts.Add(lstTopPart(i).AdapterId, _GetBottomPartPassedToTopPart(lstTopPart(i).AdapterId, articleType))
            Next
        End If
        For Each keyT As UInteger In dctBottomParts.Keys
            ' pTopPartCode is an Integer compared with a UInteger key; both widen to Long, so a
            ' negative code never matches.
            If keyT = pTopPartCode Then
                ' topPart found
                topPartMatch = True
                ' A matching top part with no bottom parts of the required type ends the check at
                ' once.
                If dctBottomParts(keyT).Count < 1 Then
                    retCode = AdapterDataCheckerError.BOTTOM_PART_NOT_FOUND
                    Return retCode
                Else
                    'Check the bottom part
                    For i = 0 To dctBottomParts(keyT).Count - 1
                        ' The loop keeps running after a match; the flag only has to be set once.
                        If dctBottomParts(keyT)(i).AdapterId = pBottomPartCode Then
                            bottomPartMatch = True
                        End If
                    Next
                End If
            End If
        Next

        If topPartMatch And bottomPartMatch Then
            Return AdapterDataCheckerError.OK
        ElseIf topPartMatch And Not bottomPartMatch Then
            'top Part could be found, bottom part doesn't match
            Return AdapterDataCheckerError.WRONG_BOTTOM_PART
        ElseIf Not topPartMatch Then
            'top part couldn't be found
            Return AdapterDataCheckerError.WRONG_TOP_PART
        End If

        Return retCode
    End Function

    ''' <summary>
    ''' All top parts with AdapterNr, Bezeichnung and Anzahl, sorted by AdapterNr, returned as a
    ''' DataTable.
    ''' </summary>
    Public Function _GetOberteil() As DataTable
        Dim colNames() As String = New String() {"AdapterNr", "Bezeichnung", "Anzahl"}

        Dim dt As DataTable = mDbManager._DbSelect(True, colNames, "Adapteroberteil", Nothing, "AdapterNr")
        Return dt
    End Function

    ''' <summary>
    ''' First top-part row whose AdapterId equals the given text, or Nothing when none matches;
    ''' _SetAdapterOberteil uses Nothing to choose insert over update.
    ''' </summary>
    Private Function _GetOberteil(ByVal pAdapterId As String) As DataRow
        Dim dataRow As DataRow = Nothing
        Dim colNames() As String = New String() {"AdapterNr", "Bezeichnung", "Anzahl"}
        Dim strWhere As String = "AdapterId='" & EscapeSql(pAdapterId) & "'"
        Dim dataTab As DataTable = mDbManager._DbSelect(True, colNames, "Adapteroberteil", strWhere, Nothing)
        If dataTab.Rows.Count > 0 Then
            dataRow = dataTab.Rows(0)
        End If
        Return dataRow
    End Function

    ''' <summary>
    ''' All bottom parts sorted by AdapterNr, with Typ passed through the SelectModulType database
    ''' expression and returned under the alias Modultyp.
    ''' </summary>
    Public Function _GetUnterteil() As DataTable
        Dim colNames() As String = New String() {"AdapterNr", "Bezeichnung", "SelectModulType(Typ) as Modultyp", "Anzahl"}
        Dim dt As DataTable = mDbManager._DbSelect(True, colNames, "Adapterunterteil", Nothing, "AdapterNr")
        Return dt
    End Function

    ''' <summary>
    ''' Like the private _GetOberteil for bottom parts, but it also returns the raw Typ column so
    ''' _SetAdapterUnterteil can compare it as a number.
    ''' </summary>
    Private Function _GetUnterteil(ByVal pAdapterId As String) As DataRow
        Dim dataRow As DataRow = Nothing
        Dim dataTab As DataTable
        Dim colNames() As String = New String() {"AdapterNr", "Bezeichnung", "SelectModulType(Typ) as Modultyp", "Typ", "Anzahl"}
        Dim strWhere As String = "AdapterId='" & EscapeSql(pAdapterId) & "'"
        dataTab = mDbManager._DbSelect(True, colNames, "Adapterunterteil", strWhere, "AdapterNr")
        If dataTab.Rows.Count > 0 Then
            dataRow = dataTab.Rows(0)
        End If
        Return dataRow
    End Function


    ''' <summary>
    ''' Builds a new four-element array on each call, so a caller may change it without affecting
    ''' later calls; index 0 holds an empty label.
    ''' </summary>
    Public Function _GetModulTyp() As String()
        Dim strModulTyp() As String = New String() {"", "HFT-EINSTUFIG", "FT", "HFT-ZWEISTUFIG"}
        Return strModulTyp
    End Function

    ''' <summary>
    ''' Creates or updates a top part keyed by AdapterNr without its first two characters, e.g. AB12
    ''' gives AdapterId 12. Returns an empty string on success or when nothing changed, otherwise
    ''' the manager's error message. An AdapterNr shorter than two characters makes Substring throw.
    ''' </summary>
    Public Function _SetAdapterOberteil(ByVal pAdapterNr As String, ByVal pBezeichnung As String, Optional ByVal pAnzahl As Integer = 1) As String
        Dim lastErr As String = String.Empty
        Dim OberteilId As String = pAdapterNr.Substring(2)
        Dim DataRowOberTeil As DataRow = _GetOberteil(OberteilId)

        If DataRowOberTeil Is Nothing Then
            Dim ht As New Hashtable()
            ht("Anzahl") = pAnzahl
            ht("AdapterNr") = pAdapterNr
            ht("Bezeichnung") = pBezeichnung
            ht("AdapterId") = pAdapterNr.Substring(2)
            Dim retVal As Integer = mDbManager._DbInsert("Adapteroberteil", ht)
            ' Success means exactly one row inserted; any other result is reported through
            ' GetErrMsg.
            If retVal <> 1 Then
                lastErr = mDbManager.GetErrMsg()
            End If
        Else
            Dim ht As New Hashtable()
            ' Anzahl is compared as a number, so a stored 3 equals pAnzahl 3, while Bezeichnung is
            ' compared as text. Only changed columns go into the update, and an empty Hashtable
            ' skips the update.
            If CDbl(DataRowOberTeil("Anzahl").ToString) <> pAnzahl Then
                ht("Anzahl") = pAnzahl
            End If
            If DataRowOberTeil("Bezeichnung").ToString <> pBezeichnung Then
                ht("Bezeichnung") = pBezeichnung
            End If
            If ht.Count > 0 Then
                ' The update is keyed by the derived AdapterId, written as a quoted string
                ' literal.
                Dim retVal As Integer = mDbManager._DbUpdate("AdapterOberteil", ht, "AdapterId='" & EscapeSql(OberteilId) & "'")
                If retVal <> 1 Then
                    lastErr = mDbManager.GetErrMsg()
                End If
            End If
        End If
        Return lastErr
    End Function

    ''' <summary>
    ''' Bottom-part counterpart of _SetAdapterOberteil with the extra Typ column, which is inserted
    ''' as given and updated only when the stored value differs as a number.
    ''' </summary>
    Public Function _SetAdapterUnterteil(ByVal pAdpaterNr As String, ByVal pBezeichnung As String, ByVal pModulTyp As Integer, Optional ByVal pAnzahl As Integer = 1) As String
        Dim lastErr As String = String.Empty
        Dim UnterteilId As String = pAdpaterNr.Substring(2)
        Dim DataRowUnterTeil As DataRow = _GetUnterteil(UnterteilId)
        If DataRowUnterTeil Is Nothing Then
            Dim ht As New Hashtable()
            ht("Anzahl") = pAnzahl
            ht("AdapterNr") = pAdpaterNr
            ht("Bezeichnung") = pBezeichnung
            ht("Typ") = pModulTyp
            ht("AdapterId") = UnterteilId
            Dim retVal As Integer = mDbManager._DbInsert("Adapterunterteil", ht)
            If retVal <> 1 Then
                lastErr = mDbManager.GetErrMsg()
            End If
        Else
            Dim ht As New Hashtable()
            If CDbl(DataRowUnterTeil("Anzahl").ToString) <> pAnzahl Then
                ht("Anzahl") = pAnzahl
            End If
            If DataRowUnterTeil("Bezeichnung").ToString <> pBezeichnung Then
                ht("Bezeichnung") = pBezeichnung
            End If
            If CDbl(DataRowUnterTeil("Typ").ToString) <> pModulTyp Then
                ht("Typ") = pModulTyp
            End If
            If ht.Count > 0 Then
                Dim retVal As Integer = mDbManager._DbUpdate("Adapterunterteil", ht, "AdapterId='" & EscapeSql(UnterteilId) & "'")
                If retVal <> 1 Then
                    lastErr = mDbManager.GetErrMsg()
                End If
            End If
        End If
        Return lastErr
    End Function

    ''' <summary>
    ''' ArtNr and ArtBez for every row of BusModuleArticleView, with no filter or sort.
    ''' </summary>
    Public Function _GetArtikelNr() As DataTable
        Dim colNames() As String = New String() {"ArtNr", "ArtBez"}
        Dim reVal As DataTable = mDbManager._DbSelect(True, colNames, "BusModuleArticleView", Nothing, Nothing)
        Return reVal
    End Function

    ''' <summary>
    ''' Assigns an article to every top/bottom mapping of a top part. Each MappingId linked to
    ''' pOberteilId is checked against ArtAdapterZuord and inserted only if the article lacks it, so
    ''' a second run adds nothing. lastErr keeps only the message of the last failed insert.
    ''' </summary>
    Public Function _SetZuordnung(ByVal pArtNr As String, ByVal pOberteilId As Integer) As String
        Dim lastErr As String = String.Empty
        Dim ht As New Hashtable()
        Dim strWhere As String = String.Empty
        strWhere = "AdapterId='" & pOberteilId & "'"
        Dim ColArtAdapterZuord As ArrayList = Nothing

        ColArtAdapterZuord = mDbManager._DbSelect(True, "MappingId", "AdapterunterteilZuord", strWhere, Nothing)
        If ColArtAdapterZuord.Count > 0 Then
            Dim retVal As Integer = 0
            Dim tmpValue As Object
            Dim isInteger As Boolean = False
            For Each ArtAdapterZuord As String In ColArtAdapterZuord
                tmpValue = mDbManager._DbSelectSingleValue("Count(ArtNr) As Cnt", "ArtAdapterZuord", "ArtNr='" & EscapeSql(pArtNr) & "' AND MappingId='" & EscapeSql(ArtAdapterZuord) & "'")
                ' A count that does not parse as an integer is treated like zero, so the row is
                ' inserted.
                isInteger = Integer.TryParse(tmpValue.ToString, retVal)
                If (Not isInteger) Or retVal = 0 Then
                    ' The same Hashtable is reused across mappings, so it is cleared before each
                    ' insert.
                    ht.Clear()
                    ht("ArtNr") = pArtNr
                    ht("MappingId") = ArtAdapterZuord
                    ht("AdapterId") = pOberteilId
                    If mDbManager._DbInsert("ArtAdapterZuord", ht) <> 1 Then
                        lastErr = mDbManager.GetErrMsg()
                    End If
                End If

            Next
        End If


        Return lastErr
    End Function

    ''' <summary>
    ''' Lists top and bottom part numbers and descriptions for every mapping assigned to an article.
    ''' The four tables are joined in the where clause: article row to mapping by MappingId, mapping
    ''' to top part by AdapterId, and to bottom part by UnterteilId. O and U aliases keep apart the
    ''' AdapterNr and Bezeichnung columns, which both part tables share.
    ''' </summary>
    Public Function _GetAdapterList(ByVal pArtNr As String) As DataTable
        Dim colNames() As String = New String() {"Adapteroberteil.AdapterNr As OAdapterNr", "Adapteroberteil.Bezeichnung As OBezeichnung", "Adapterunterteil.AdapterNr as UAdapterNr", "Adapterunterteil.Bezeichnung As UBezeichnung"}
        Dim strWhere As String = "ArtAdapterZuord.ArtNr = '" & EscapeSql(pArtNr) & "' AND "
        strWhere = strWhere & "ArtAdapterZuord.MappingId = AdapterUnterteilZuord.MappingId AND "
        strWhere = strWhere & "AdapterUnterteilZuord.AdapterId = AdapterOberteil.AdapterId AND "
        strWhere = strWhere & "AdapterUnterteilZuord.UnterteilId = AdapterUnterteil.AdapterId"
        Dim reVal As DataTable = mDbManager._DbSelect(True, colNames, "AdapterOberteil, Adapterunterteil,AdapterUnterteilZuord, ArtAdapterZuord", strWhere, Nothing)
        Return reVal
    End Function

    ''' <summary>
    ''' Returns the top and bottom AdapterNr pairs for one top part, using the same join as
    ''' _GetAdapterList but sent as one complete query through the single-argument _DbSelect.
    ''' </summary>
    Public Function _GetAdapterMapping(ByVal pTopPartId As Integer) As DataTable
        Dim reVal As DataTable
        Dim strQuery As String = String.Empty
        strQuery = "SELECT AdapterOberteil.AdapterNr as OberteilNr, AdapterUnterteil.AdapterNr as UnterteilNr "
        strQuery = strQuery & "FROM  AdapterUnterteilZuord, AdapterOberteil, AdapterUnterteil "
        strQuery = strQuery & "WHERE AdapterunterteilZuord.AdapterId = AdapterOberteil.AdapterId AND AdapterUnterteilZuord.UnterteilId = AdapterUnterteil.AdapterId AND "
        strQuery = strQuery & "AdapterUnterteilZuord.AdapterId = '" & pTopPartId & "'"
        reVal = mDbManager._DbSelect(strQuery)
        Return reVal
    End Function

    ''' <summary>
    ''' True only when exactly one row is deleted; no match, or more than one matching row, gives
    ''' False.
    ''' </summary>
    Public Function _DeleteArtAdapterCorrel(ByVal pArtNr As String, ByVal pMappingId As String) As Boolean
        Dim reVal As Boolean = False
        Dim strWhere As String
        Dim delVal As Integer
        strWhere = "ArtNr='" & EscapeSql(pArtNr) & "' AND MappingId = '" & EscapeSql(pMappingId) & "'"
        delVal = mDbManager._DbDelete("ArtAdapterZuord", strWhere)
        If delVal = 1 Then reVal = True
        Return reVal
    End Function

    ''' <summary>
    ''' Same one-row rule as _DeleteArtAdapterCorrel, applied to the link between a top and a bottom
    ''' part.
    ''' </summary>
    Public Function _DeleteAdapterCorrel(ByVal pTopPartId As String, ByVal pBottomPartId As String) As Boolean
        Dim reVal As Boolean = False
        Dim strWhere As String
        Dim delVal As Integer
        strWhere = "AdapterId='" & EscapeSql(pTopPartId) & "' AND UnterteilId = '" & EscapeSql(pBottomPartId) & "'"
        delVal = mDbManager._DbDelete("AdapterunterteilZuord", strWhere)
        If delVal = 1 Then reVal = True
        Return reVal
    End Function

    ''' <summary>
    ''' True when at least one article row references the top part; a count that is Nothing or not
    ''' an integer gives False.
    ''' </summary>
    Public Function _TopPartUsed(ByVal pTopPartId As String) As Boolean
        Dim reVal As Boolean = False
        Dim strWhere As String = "AdapterId='" & EscapeSql(pTopPartId) & "'"
        Dim hVal As Object = mDbManager._DbSelectSingleValue("Count(ArtNr) As Cnt", "ArtAdapterZuord", strWhere)
        If hVal IsNot Nothing Then
            Dim tmpValue As Integer = -1
            Dim isInteger As Boolean = Integer.TryParse(CStr(hVal), tmpValue)
            If isInteger Then
                If tmpValue > 0 Then
                    reVal = True
                End If
            End If
        End If
        Return reVal
    End Function

    ''' <summary>
    ''' Hands a complete query string to the manager and returns its DataTable unchanged.
    ''' </summary>
    Public Function _Select(ByVal pQuery As String) As DataTable
        Dim reVal As DataTable
        reVal = mDbManager._DbSelect(pQuery)
        Return reVal
    End Function

    ''' <summary>
    ''' Pass-through to _DbSelectSingleValue; pExp is a select expression such as the Count(ArtNr)
    ''' As Cnt form used elsewhere in this class.
    ''' </summary>
    Public Function _SelectSingleValue(ByVal pExp As String, ByVal pTabName As String, ByVal pCondition As String) As Object
        Dim reVal As Object
        reVal = mDbManager._DbSelectSingleValue(pExp, pTabName, pCondition)
        Return reVal
    End Function
    ''' <summary>
    ''' Unlike the two correlation deletes, any result of zero or more counts as success, so
    ''' deleting no rows returns True; only a negative result gives False.
    ''' </summary>
    Public Function _Delete(ByVal pTabName As String, ByVal pCondition As String) As Boolean
        Dim reVal As Boolean = False
        Dim retVal As Integer
        retVal = mDbManager._DbDelete(pTabName, pCondition)
        If retVal >= 0 Then
            reVal = True
        End If
        Return reVal
    End Function
#End Region

End Class
