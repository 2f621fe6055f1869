' Reads master data (orders, articles, FtRevision rows and factory names) from fixed tables
' through the database access object handed in by DataManager. It maps the first matching row into
' plain data objects such as OrderData, ArticleData and FtRevisionData. Each lookup builds its SQL
' condition by concatenation: string article numbers pass through SqlEscape first, while integer
' order numbers are inserted directly. Missing rows give Nothing, False, an empty string or
' UNKNOWN, while unparsable numeric columns still throw.
Imports IxraLio.Db

Public Class MasterDataManager : Inherits Base.BaseObject

    'ALLGEMEIN:
    Private Const TAB_ORDER As String = "SapOrder"
    Private Const TAB_ARTICLE As String = "Article"
    ''' <summary>
    ''' HftArticle and FtArticle are separate article lists consulted only by _IsHFTArticle and
    ''' _IsFTArticle.
    ''' </summary>
    Private Const TAB_HFT_ARTICLE As String = "HftArticle"
    Private Const TAB_FT_ARTICLE As String = "FtArticle"
    Private Const TAB_HFTREVISION As String = "HftRevision"
    Private Const TAB_FTREVISION As String = "FtRevision"
    ''' <summary>
    ''' Read by _GetFactories, which filters it on GroupName.
    ''' </summary>
    Private Const VIEW_FACTORY As String = "Factory"

    Public _DataManager As DataManager
    Private mDb As DbDataManager


    ''' <summary>
    ''' Keeps the access object created by DataManager instead of building its own, so all managers
    ''' share the same connection settings.
    ''' </summary>
    Public Sub New(pDbAccessObjRef As DbDataManager, pDataManager As IxraLio.DataManagement.DataManager)
        mDb = pDbAccessObjRef
        _DataManager = pDataManager
    End Sub

    Public Function _GetOrder(pSapOrderNr As Integer) As OrderData

        Dim mOrderData As OrderData = Nothing

        Dim mDt As DataTable
        ' The integer is quoted as a string literal, so order 4711 gives OrderNr = '4711'.
        Dim mCondition As String = "OrderNr = '" & pSapOrderNr & "'"
        Dim mColDefs() As String = {
           "OrderNr",
           "ArtNr",
           "Amount",
           "StorageAmount",
           "ConfirmAmount",
           "DefectAmount",
           "HW",
           "SW",
           "Prio"
        }

        mDt = mDb._DbSelect(True, mColDefs, TAB_ORDER, mCondition, Nothing)

        If mDt IsNot Nothing Then
            If mDt.Rows.Count > 0 Then
                ' Only the first row is used. Numeric columns go through ToString and CInt, so a
                ' NULL amount (DBNull gives an empty string) throws instead of becoming 0.
                mOrderData = New OrderData(CInt(mDt.Rows(0)("OrderNr").ToString),
                     mDt.Rows(0)("ArtNr").ToString,
                     CInt(mDt.Rows(0)("Amount").ToString),
                     CInt(mDt.Rows(0)("StorageAmount").ToString),
                     CInt(mDt.Rows(0)("ConfirmAmount").ToString),
                     CInt(mDt.Rows(0)("DefectAmount").ToString),
                     mDt.Rows(0)("HW").ToString,
                     mDt.Rows(0)("SW").ToString,
                     mDt.Rows(0)("Prio").ToString)
            End If
        End If

        Return mOrderData

    End Function

    Public Function _IsOrder(pSapOrderNr As Integer) As Boolean
        Dim mExists As Boolean = False
        ' Unlike _GetOrder, the number is inserted unquoted here, giving OrderNr = 4711.
        Dim mObj As Object = mDb._DbSelectSingleValue("OrderNr", TAB_ORDER, "OrderNr = " & pSapOrderNr)
        If mObj IsNot Nothing Then
            Dim mOrderNr As Integer = 0
            ' The order counts as existing only if the returned value parses as an integer and
            ' equals the requested number. A missing row or non-numeric value gives False.
            If Integer.TryParse(mObj.ToString, mOrderNr) = True Then
                If mOrderNr = pSapOrderNr Then
                    mExists = True
                End If
            End If
        End If
        Return mExists
    End Function

    Public Function _GetMaterialType(pArtNr As String) As _Enums._MaterialType

        Dim mMaterialType As _Enums._MaterialType = _Enums._MaterialType.UNKNOWN

        Dim mDt As DataTable
        Dim mCondition As String = "Artnr = '" & SqlEscape(pArtNr) & "'"
        Dim mColDefs() As String = {"ArtNr", "Description", "MaterialType"}

        mDt = mDb._DbSelect(True, mColDefs, TAB_ARTICLE, mCondition, Nothing)

        If mDt IsNot Nothing Then
            If mDt.Rows.Count > 0 Then
                ' A NULL MaterialType reads as an empty string through DBNull.ToString, so it
                ' takes the description fallback below.
                If Not String.IsNullOrEmpty(mDt.Rows(0)("MaterialType").ToString) Then
                    ' HALB maps to HFT, FERT to FT and ROH to ROH. Any other non-empty code leaves
                    ' UNKNOWN.
                    Select Case mDt.Rows(0)("MaterialType").ToString()
                        Case "HALB"
                            mMaterialType = _Enums._MaterialType.HFT
                        Case "FERT"
                            mMaterialType = _Enums._MaterialType.FT
                        Case "ROH"
                            mMaterialType = _Enums._MaterialType.ROH
                    End Select
                Else
                    ' With no material code, a description containing "software" in any letter
                    ' case, such as "Software Update", yields SW. Otherwise the result stays
                    ' UNKNOWN.
                    If mDt.Rows(0)("Description").ToString.ToUpper.Contains("SOFTWARE") Then
                        mMaterialType = _Enums._MaterialType.SW
                    End If
                End If

            End If
        End If

        Return mMaterialType


    End Function


    Public Function _GetArticleDesc(pArtNr As String) As String
        Dim mDesc As String = String.Empty
        Dim mObj As Object = mDb._DbSelectSingleValue("Description", TAB_ARTICLE, "ArtNr = '" & SqlEscape(pArtNr) & "'")
        If mObj IsNot Nothing Then
            mDesc = mObj.ToString
        End If
        ' A missing article gives String.Empty, so callers cannot tell it apart from an article
        ' with an empty description.
        Return mDesc
    End Function

    Public Function _IsArticle(pArtNr As String) As Boolean
        Dim mExists As Boolean = False
        Dim mObj As Object = mDb._DbSelectSingleValue("ArtNr", TAB_ARTICLE, "ArtNr = '" & SqlEscape(pArtNr) & "'")
        If mObj IsNot Nothing Then
            ' Existence requires the stored number to equal pArtNr under VB string comparison. No
            ' row gives False.
            If mObj.ToString = pArtNr Then
                mExists = True
            End If
        End If
        Return mExists
    End Function

    Public Function _GetArtData(pArtNr As String) As ArticleData

        Dim mArtData As ArticleData = Nothing

        Dim mDt As DataTable
        Dim mCondition As String = "ArtNr ='" & SqlEscape(pArtNr) & "'"
        Dim mColDefs() As String = {"ArtNr", "Description", "MaterialType"}

        mDt = mDb._DbSelect(True, mColDefs, TAB_ARTICLE, mCondition, Nothing)

        If mDt IsNot Nothing Then
            If mDt.Rows.Count > 0 Then
                Dim mMaterialType As _Enums._MaterialType = _Enums._MaterialType.UNKNOWN
                ' Unlike _GetMaterialType, there is no description fallback, so an empty or
                ' unknown code stays UNKNOWN, even for software articles.
                Select Case mDt.Rows(0)("MaterialType").ToString()
                    Case "FERT"
                        mMaterialType = _Enums._MaterialType.FT
                    Case "HALB"
                        mMaterialType = _Enums._MaterialType.HFT
                    Case "ROH"
                        mMaterialType = _Enums._MaterialType.ROH
                End Select
                mArtData = New ArticleData(mDt.Rows(0)("ArtNr").ToString, mDt.Rows(0)("Description").ToString, mMaterialType)
            End If
        End If

        Return mArtData

    End Function

    Public Function _GetLastFtRevision(pArtNr As String) As FtRevisionData

        Dim mFtRevData As FtRevisionData = Nothing

        Dim mDt As DataTable
        Dim mCondition As String = "ArtNr='" & SqlEscape(pArtNr) & "'"
        Dim mColDefs() As String = {
           "ArtNr",
           "DATE_FORMAT(FtRevision.TimeStamp,'%d.%m.%Y %H:%i:%s') As TimeStamp",
           "ChangeDescription",
           "EditorId",
           "MA",
           "BA",
           "PM",
           "INA",
           "VP",
           "DB",
           "SL",
           "HW",
           "SW"
        }

        ' Sorting by TimeStamp descending puts the newest revision in row 0, which is the only row
        ' read.
        mDt = mDb._DbSelect(False, mColDefs, TAB_FTREVISION, mCondition, "FtRevision.TimeStamp Desc")

        If mDt IsNot Nothing Then
            If mDt.Rows.Count > 0 Then
                mFtRevData = New FtRevisionData
                mFtRevData.ArtNr = mDt.Rows(0)("ArtNr").ToString
                mFtRevData.ChangeDescription = mDt.Rows(0)("ChangeDescription").ToString
                ' Integer.Parse throws if EditorId is NULL or non-numeric, so a damaged row fails
                ' the whole lookup.
                mFtRevData.EditorId = Integer.Parse(mDt.Rows(0)("EditorId").ToString)
                ' The formatted text is converted implicitly to DateTime, which relies on the
                ' current culture accepting day.month.year order.
                mFtRevData.TimeStamp = mDt.Rows(0)("TimeStamp").ToString
                mFtRevData.BA = mDt.Rows(0)("BA").ToString
                mFtRevData.MA = mDt.Rows(0)("MA").ToString
                mFtRevData.PM = mDt.Rows(0)("PM").ToString
                mFtRevData.INA = mDt.Rows(0)("INA").ToString
                mFtRevData.VP = mDt.Rows(0)("VP").ToString
                mFtRevData.DB = mDt.Rows(0)("DB").ToString
                mFtRevData.SL = mDt.Rows(0)("SL").ToString
                mFtRevData.HW = mDt.Rows(0)("HW").ToString
                mFtRevData.SW = mDt.Rows(0)("SW").ToString
            End If
        End If

        Return mFtRevData

    End Function

    Public Function _IsFTArticle(pArtNr As String) As Boolean
        Dim mExists As Boolean = False
        Dim mObj As Object = mDb._DbSelectSingleValue("ArtNr", TAB_FT_ARTICLE, "ArtNr = '" & SqlEscape(pArtNr) & "'")
        If mObj IsNot Nothing Then
            ' Same exact-match check as _IsArticle, but against the FtArticle table.
            If mObj.ToString = pArtNr Then
                mExists = True
            End If
        End If
        Return mExists
    End Function

    Public Function _IsHFTArticle(pArtNr As String) As Boolean
        Dim mExists As Boolean = False
        Dim mObj As Object = mDb._DbSelectSingleValue("ArtNr", TAB_HFT_ARTICLE, "ArtNr = '" & SqlEscape(pArtNr) & "'")
        If mObj IsNot Nothing Then
            ' Same exact-match check as _IsArticle, but against the HftArticle table.
            If mObj.ToString = pArtNr Then
                mExists = True
            End If
        End If
        Return mExists
    End Function

    Public Function _GetFactories() As ArrayList
        ' Returns one column of descriptions for the STANDORT group, sorted by description.
        Dim mData As ArrayList = mDb._DbSelect(True, "Description", VIEW_FACTORY, "GroupName='STANDORT'", "Description")
        Return mData
    End Function

    'Escapes a value for use inside a quoted SQL string literal:
    Private Shared Function SqlEscape(pValue As String) As String
        If pValue Is Nothing Then
            ' Nothing passes through unchanged, and the caller's concatenation then treats it as
            ' an empty value.
            Return pValue
        End If
        ' Backslashes are doubled as well as quotes, since MySQL treats backslash as an escape
        ' character inside string literals. For example, ab'c\d becomes ab''c\\d.
        Return pValue.Replace("\", "\\").Replace("'", "''")
    End Function

End Class
