' Creates one MySQL-backed database access object and shares it with the test-result, master-data,
' process-data, user and equipment managers. It passes itself to all of these except the equipment
' manager, so they can reach each other. Its own methods forward generic select, insert, update
' and delete calls to that shared object. The boolean insert, update and delete overloads report
' success only when exactly one row was affected.
Imports IxraLio.Db

Public Class DataManager

    '**************************************************************
    '***   ATTRIBUTE
    '**************************************************************
    'ALLGEMEIN:
    Private mDb As DbDataManager

    ''' <summary>
    ''' These manager fields are public and are assigned once in the constructor, all over the same
    ''' mDb instance.
    ''' </summary>
    Public _TestResultManager As TestResultManager
    Public _MasterDataManager As MasterDataManager
    Public _ProcessDataManager As ProcessDataManager
    Public _UserManager As UserManagement.UserManager
    Public _EquipmentManager As ValdalioAdapterData

    '**************************************************************
    '***   METHODE
    '**************************************************************
    'ALLGEMEIN:
    Public Sub New(pDbConStr As String, pDbProviderName As String, pLanguageCode As Base.MessageProvider.LanguageCode)

        'Sql-Manager initialisieren:
        mDb = New MySqlDbDataManager(pDbConStr, pDbProviderName, pLanguageCode)

        'Test-Result-Manager initialisieren:
        _TestResultManager = New TestResultManager(mDb, Me)

        'Master-Data-Manager initialisieren:
        _MasterDataManager = New MasterDataManager(mDb, Me)

        'Process-Manager initialisieren:
        _ProcessDataManager = New ProcessDataManager(mDb, Me)

        'User-Manager initialisieren:
        _UserManager = New UserManagement.UserManager(mDb, Me)

        'Equipment-Manager initialisieren:
        _EquipmentManager = New ValdalioAdapterData(mDb)

    End Sub


    ''' <summary>
    ''' The _Select overloads differ in the flag passed first to _DbSelect. Here it is False with a
    ''' column array, yielding a DataTable. The array is passed ByRef, so the callee may replace the
    ''' caller's array.
    ''' </summary>
    Public Function _Select(ByRef pColDefs As Array, pTable As String, pCondition As String, pOrderBy As String) As DataTable
        Dim mDt As DataTable = mDb._DbSelect(False, pColDefs, pTable, pCondition, pOrderBy)
        Return mDt
    End Function

    ''' <summary>
    ''' Passes True with a single column name and returns the values as an ArrayList rather than a
    ''' DataTable.
    ''' </summary>
    Public Function _Select(pColumnName As String, pTable As String, pCondition As String, pOrderBy As String) As ArrayList
        Dim mAl As ArrayList = mDb._DbSelect(True, pColumnName, pTable, pCondition, pOrderBy)
        Return mAl
    End Function

    ''' <summary>
    ''' Runs the given expression as a complete statement, with no table or condition added.
    ''' </summary>
    Public Function _Select(pExp As String) As DataTable
        Dim mDt As DataTable = mDb._DbSelect(pExp)
        Return mDt
    End Function

    ''' <summary>
    ''' Returns the raw Object from the database layer, so callers check for Nothing before
    ''' converting, as MasterDataManager does.
    ''' </summary>
    Public Function _SelectSingleValue(pExp As String, pTableName As String, pCondition As String) As Object
        Dim mObj As Object = mDb._DbSelectSingleValue(pExp, pTableName, pCondition)
        Return mObj
    End Function

    Public Function _Insert(pTableName As String, pData As Hashtable) As Boolean
        Dim mRowsAffected As Integer = 0
        Dim mInsertResult As Boolean = False

        mRowsAffected = mDb._DbInsert(pTableName, pData)

        ' Exactly one affected row counts as success. Zero rows and two or more rows both return
        ' False, even though the statement ran.
        If mRowsAffected = 1 Then
            mInsertResult = True
        End If

        Return mInsertResult
    End Function

    ''' <summary>
    ''' Unlike the Hashtable overload, this returns the count from _DbInsert unchanged and does no
    ''' success check.
    ''' </summary>
    Public Function _Insert(pSqlStmt As String) As Integer
        Dim mResult As Integer = mDb._DbInsert(pSqlStmt)
        Return mResult
    End Function

    Public Function _Update(pTableName As String, pUpdData As Hashtable, pCondition As String) As Boolean
        Dim mRowsAffected As Integer = 0
        Dim mUpdateResult As Boolean = False

        mRowsAffected = mDb._DbUpdate(pTableName, pUpdData, pCondition)

        ' If _DbUpdate reports 3 affected rows for a broad condition, the result is still False,
        ' because only exactly 1 counts.
        If mRowsAffected = 1 Then
            mUpdateResult = True
        End If

        Return mUpdateResult
    End Function

    Public Function _Delete(pTableName As String, pCondition As String) As Boolean
        Dim mRowsAffected As Integer = 0
        Dim mDeleteResult As Boolean = False

        mRowsAffected = mDb._DbDelete(pTableName, pCondition)

        ' A condition matching no row returns False, and so does one matching several rows.
        If mRowsAffected = 1 Then
            mDeleteResult = True
        End If

        Return mDeleteResult
    End Function

    Public Function _ConnectionState() As Integer 'ConnectionState
        Return mDb._ConnectionState()
    End Function

End Class
