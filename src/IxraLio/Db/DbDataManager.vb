Imports System.Data.Common
Imports System.Text.RegularExpressions
Imports IxraLio.Base

Namespace Global.IxraLio.Db

    ''' <summary>
    ''' Database access shared by the managers. Table names, column names, conditions and orders go
    ''' into the statements as the callers give them; values go in as parameters. No member throws
    ''' a database error: each call clears the last error, and a failure records it (_GetError) and
    ''' answers Nothing, an empty list or -1. The connection is opened on first use and kept.
    ''' </summary>
    Public MustInherit Class DbDataManager : Inherits BaseObject

        ' A value that calls PASSWORD(), as UserManager writes it, is SQL and not data:
        Private Shared ReadOnly mPasswordCall As New Regex("^Password\('.*'\)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)

        Private ReadOnly mDbConStr As String
        Private mConnection As DbConnection
        Private mLastInsertID As Integer

        Protected Sub New(ByVal pDbConStr As String)
            mDbConStr = pDbConStr
        End Sub

        Protected MustOverride ReadOnly Property Factory As DbProviderFactory

        ''' <summary>
        ''' The AUTO_INCREMENT id of the last _DbInsertWithGetLastId, 0 when it failed.
        ''' </summary>
        Public ReadOnly Property LastInsertID As Integer
            Get
                Return mLastInsertID
            End Get
        End Property

        ' Runs pWork on the open connection. A failure is recorded, closes the connection so that
        ' the next call opens it anew, and gives pFailure.
        Private Function Run(Of T)(ByVal pWork As Func(Of DbConnection, T), ByVal pFailure As T) As T
            _SetError(New ErrInfo)
            Try
                If mConnection Is Nothing Then
                    mConnection = Factory.CreateConnection()
                    mConnection.ConnectionString = mDbConStr
                End If
                If mConnection.State <> ConnectionState.Open Then
                    mConnection.Close()
                    mConnection.Open()
                End If
                Return pWork(mConnection)
            Catch ex As Exception
                _SetError(New ErrInfo(ex.Message))
                If mConnection IsNot Nothing Then
                    mConnection.Close()
                End If
                Return pFailure
            End Try
        End Function

        Private Shared Function NewCommand(ByVal pConnection As DbConnection, ByVal pSql As String) As DbCommand
            Dim mCmd As DbCommand = pConnection.CreateCommand()
            mCmd.CommandText = pSql
            Return mCmd
        End Function

        ' Adds pValue to pCmd as a parameter and returns its name; a PASSWORD() call comes back as
        ' it is.
        Private Shared Function AddValue(ByVal pCmd As DbCommand, ByVal pValue As Object) As String
            If TypeOf pValue Is String AndAlso mPasswordCall.IsMatch(pValue) Then
                Return pValue
            End If
            Dim mParam As DbParameter = pCmd.CreateParameter()
            mParam.ParameterName = "@p" & pCmd.Parameters.Count
            mParam.Value = If(pValue, DBNull.Value)
            pCmd.Parameters.Add(mParam)
            Return mParam.ParameterName
        End Function

        Private Shared Function Clauses(ByVal pCondition As String, ByVal pOrderBy As String) As String
            Dim mSql As String = String.Empty
            If Not String.IsNullOrEmpty(pCondition) Then
                mSql &= " WHERE " & pCondition
            End If
            If Not String.IsNullOrEmpty(pOrderBy) Then
                mSql &= " ORDER BY " & pOrderBy
            End If
            Return mSql
        End Function

        ' Runs a statement that changes rows; reaching no row is recorded as an error too.
        Private Function Execute(ByVal pCommand As Func(Of DbConnection, DbCommand)) As Integer
            Dim mRows As Integer = Run(Function(pCon) pCommand(pCon).ExecuteNonQuery(), -1)
            If mRows = 0 Then
                _SetError(New ErrInfo("The statement reached no row."))
            End If
            Return mRows
        End Function

        ''' <summary>
        ''' The rows of a whole SELECT statement, without schema constraints; Nothing on failure.
        ''' </summary>
        Public Function _DbSelect(ByVal pStatement As String) As DataTable
            Return Run(Function(pCon)
                           Dim mDt As New DataTable
                           Using mDa As DbDataAdapter = Factory.CreateDataAdapter()
                               mDa.SelectCommand = NewCommand(pCon, pStatement)
                               mDa.Fill(mDt)
                           End Using
                           Return mDt
                       End Function, Nothing)
        End Function

        ''' <summary>
        ''' SELECT [DISTINCT] columns FROM table [WHERE condition] [ORDER BY order].
        ''' </summary>
        Public Function _DbSelect(ByVal pDistinct As Boolean, ByVal pColumns As Array, ByVal pTable As String, ByVal pCondition As String, ByVal pOrderBy As String) As DataTable
            Return _DbSelect("SELECT " & If(pDistinct, "DISTINCT ", "") & String.Join(", ", pColumns.Cast(Of Object)) &
                             " FROM " & pTable & Clauses(pCondition, pOrderBy))
        End Function

        ''' <summary>
        ''' The values of one column; an empty list on failure.
        ''' </summary>
        Public Function _DbSelect(ByVal pDistinct As Boolean, ByVal pColumnName As String, ByVal pTable As String, ByVal pCondition As String, ByVal pOrderBy As String) As ArrayList
            Dim mValues As New ArrayList
            Dim mDt As DataTable = _DbSelect(pDistinct, {pColumnName}, pTable, pCondition, pOrderBy)
            If mDt IsNot Nothing Then
                For Each mRow As DataRow In mDt.Rows
                    mValues.Add(mRow(0))
                Next
            End If
            Return mValues
        End Function

        ''' <summary>
        ''' The first column of the first row; Nothing for no row, NULL or a failure.
        ''' </summary>
        Public Function _DbSelectSingleValue(ByVal pExp As String, ByVal pTable As String, ByVal pCondition As String) As Object
            Dim mDt As DataTable = _DbSelect(False, {pExp}, pTable, pCondition, Nothing)
            If mDt Is Nothing OrElse mDt.Rows.Count = 0 OrElse IsDBNull(mDt.Rows(0)(0)) Then
                Return Nothing
            End If
            Return mDt.Rows(0)(0)
        End Function

        ''' <summary>
        ''' Inserts one row of column-value pairs; the rows affected, -1 on failure.
        ''' </summary>
        Public Function _DbInsert(ByVal pTable As String, ByVal pData As Hashtable) As Integer
            Return Execute(Function(pCon)
                               Dim mCmd As DbCommand = NewCommand(pCon, Nothing)
                               Dim mValues As New List(Of String)
                               For Each mKey As Object In pData.Keys
                                   mValues.Add(AddValue(mCmd, pData(mKey)))
                               Next
                               mCmd.CommandText = "INSERT INTO " & pTable & " (" & String.Join(", ", pData.Keys.Cast(Of Object)) &
                                                  ") VALUES (" & String.Join(", ", mValues) & ")"
                               Return mCmd
                           End Function)
        End Function

        ''' <summary>
        ''' Runs a whole statement; the rows affected, -1 on failure.
        ''' </summary>
        Public Function _DbInsert(ByVal pStatement As String) As Integer
            Return Execute(Function(pCon) NewCommand(pCon, pStatement))
        End Function

        Public Function _DbInsertWithGetLastId(ByVal pTable As String, ByVal pData As Hashtable) As Integer
            mLastInsertID = 0
            Dim mRows As Integer = _DbInsert(pTable, pData)
            If mRows > 0 Then
                mLastInsertID = Run(Function(pCon) CInt(NewCommand(pCon, "SELECT LAST_INSERT_ID()").ExecuteScalar()), 0)
            End If
            Return mRows
        End Function

        ''' <summary>
        ''' Sets the columns of pData where pCondition holds; the rows matched, -1 on failure.
        ''' </summary>
        Public Function _DbUpdate(ByVal pTable As String, ByVal pData As Hashtable, ByVal pCondition As String) As Integer
            Return Execute(Function(pCon)
                               Dim mCmd As DbCommand = NewCommand(pCon, Nothing)
                               Dim mSets As New List(Of String)
                               For Each mKey As Object In pData.Keys
                                   mSets.Add(mKey & " = " & AddValue(mCmd, pData(mKey)))
                               Next
                               mCmd.CommandText = "UPDATE " & pTable & " SET " & String.Join(", ", mSets) & Clauses(pCondition, Nothing)
                               Return mCmd
                           End Function)
        End Function

        Public Function _DbDelete(ByVal pTable As String, ByVal pCondition As String) As Integer
            Return Execute(Function(pCon) NewCommand(pCon, "DELETE FROM " & pTable & Clauses(pCondition, Nothing)))
        End Function

        ''' <summary>
        ''' True when the server answers.
        ''' </summary>
        Public Function _PingDbServer() As Boolean
            Return Run(Function(pCon) NewCommand(pCon, "SELECT 1").ExecuteScalar() IsNot Nothing, False)
        End Function

        ''' <summary>
        ''' The state of the connection, as the Integer of System.Data.ConnectionState.
        ''' </summary>
        Public Function _ConnectionState() As Integer
            If mConnection Is Nothing Then
                Return ConnectionState.Closed
            End If
            Return mConnection.State
        End Function

        Public Function GetErrMsg() As String
            Return _GetError().DevErrText
        End Function

    End Class

End Namespace
