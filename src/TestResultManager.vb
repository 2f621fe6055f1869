' Persists and reads production test results in a relational database, with serialized .OBJ files
' as a local fallback. A TestProtocol is saved in three steps: a header row through
' _AddTestProtocol, then one multi-row INSERT for its test case rows and one for its test step
' rows. On the way, each step description is resolved to an Id in the Constant table and created
' there when missing. _SaveTestResult diverts to a numbered file in the save folder when the
' server is unreachable or an insert fails, while _SaveTestResultToDb only reports False. The save
' folder is fixed once by a constructor and shared by both file writers, and text values in WHERE
' clauses go through _EscapeSqlValue.
Imports System.IO
Imports Microsoft.Win32
Imports IxraLio.Utilities
Imports IxraLio.Db
Public Class TestResultManager : Inherits Base.BaseObject

#Region "Constants"

    ''' <summary>
    ''' Table names used by the query helpers. The bulk INSERT strings in the two save methods spell
    ''' TestcaseResult and TeststepResult out literally, so renaming a table means changing both
    ''' places.
    ''' </summary>
    Private Const TAB_TESTORDER As String = "TestOrder"
    Private Const TAB_TESTPROTOCOL As String = "TestProtocol"
    Private Const TAB_TESTCASE As String = "TestcaseResult"
    Private Const TAB_TESTSTEP As String = "TeststepResult"
    Private Const TAB_CONSTANT As String = "Constant"

#End Region

#Region "Declarations"

    ''' <summary>
    ''' Every query and insert in this class goes through this object. It is set only by the
    ''' constructors and must be non-null before any method here runs.
    ''' </summary>
    Private mDb As DbDataManager = Nothing
    ''' <summary>
    ''' Writes whole TestProtocol objects to the .OBJ files of both file writers.
    ''' </summary>
    Private mObjectSerializer As New ObjectSerializer
    Public _DataManager As DataManager = Nothing
    ''' <summary>
    ''' File names are appended straight to this text, so the folder must end with a backslash. When
    ''' it is empty, both file writers do nothing.
    ''' </summary>
    Private mSaveDir As String = String.Empty

#End Region

#Region "C'tor"
    ''' <summary>
    ''' Initializes a new instance of the <see cref="TestResultManager"></see> class.
    ''' </summary>
    ''' <param name="pDbAccessObjRef">A reference to the database access object.</param>
    ''' <remarks></remarks>
    Public Sub New(pDbAccessObjRef As DbDataManager, pDataManager As DataManager)
        mDb = pDbAccessObjRef
        _DataManager = pDataManager
        Try
            ' OpenSubKey yields Nothing for a missing key, and GetValue yields Nothing for a
            ' missing value. Either makes the chained call throw, which lands in the Catch and
            ' selects the default folder.
            Using _Key As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\ValdalioSetup")
                mSaveDir = _Key.GetValue("MTS_SAVEDIR").ToString
            End Using
            ' An existing but empty registry value also falls back to the default folder, which is
            ' then created if absent.
            If mSaveDir = "" Then
                mSaveDir = "C:\TestResults\"
            End If
            If Not Directory.Exists(mSaveDir) Then
                Directory.CreateDirectory(mSaveDir)
            End If
        Catch ex As Exception
            ' Reached for a missing key or value and also when creating the folder throws; the
            ' default folder is assigned but not created here.
            mSaveDir = "C:\TestResults\"
        End Try
    End Sub
    Public Sub New(pDbAccessObjRef As DbDataManager, pDataManager As DataManager, pSaveDir As String)
        mDb = pDbAccessObjRef
        _DataManager = pDataManager
        Try
            ' The caller's path is used as given, with or without a trailing separator.
            mSaveDir = pSaveDir
            If Not Directory.Exists(mSaveDir) Then
                Directory.CreateDirectory(mSaveDir)
            End If
        Catch ex As Exception
            ' An empty folder turns off both file writers, which then return without writing
            ' anything.
            mSaveDir = String.Empty
        End Try
    End Sub
#End Region

#Region "Functions"

    ''' <summary>
    ''' Doubles backslashes and single quotes so the value can sit inside a quoted SQL literal; for
    ''' example, it's becomes it''s and a\b becomes a\\b. Null and empty input come back unchanged,
    ''' so a Nothing value concatenates as empty text.
    ''' </summary>
    Private Function _EscapeSqlValue(pValue As String) As String
        If String.IsNullOrEmpty(pValue) Then
            Return pValue
        End If
        Return pValue.Replace("\", "\\").Replace("'", "''")
    End Function

    ''' <summary>
    ''' Returns 0 when the order has no row or an empty SapOrderNr. A non-numeric value makes
    ''' Integer.Parse throw to the caller.
    ''' </summary>
    Private Function _GetSapOrderNr(pTestOrderId As String) As Integer
        Dim _Result As Integer = 0
        Dim _SapOrderNr As Object = mDb._DbSelectSingleValue("SapOrderNr", TAB_TESTORDER, "TestOrderId='" & _EscapeSqlValue(pTestOrderId) & "'")
        If Not _SapOrderNr Is Nothing Then
            If Not String.IsNullOrEmpty(_SapOrderNr.ToString) Then
                _Result = Integer.Parse(_SapOrderNr.ToString)
            End If
        End If
        Return _Result
    End Function

    ''' <summary>
    ''' Writes the protocol as ORDER_SERIAL_MODE_N.OBJ straight into the save folder, where N is the
    ''' first counter with no existing file, so earlier copies are never overwritten. With _0 and _1
    ''' present, _2 is written.
    ''' </summary>
    Private Sub SaveTestResultToFile(pTestResult As TestProtocol)
        If Not String.IsNullOrEmpty(mSaveDir) Then
            Dim _SaveDir As String = mSaveDir
            Dim _OrderNr As String = pTestResult.OrderNr.ToString
            Dim _SerialNr As String = ""
            ' In Visual Basic a Nothing string also equals "", so a missing serial gets the xxx_
            ' placeholder. Its own underscore plus the separator gives a double one; for example,
            ' order 4711 in FT mode becomes 4711_xxx__1_0.OBJ.
            If pTestResult.SerialNr = "" Then
                _SerialNr = "xxx" & "_"
            Else
                _SerialNr = pTestResult.SerialNr.ToString
            End If
            Dim _MatType As String = ""
            ' Only FT maps to 1; every other test mode is written as 0, so the file name does not
            ' tell those modes apart.
            If pTestResult.MaterialType = IxraLio.DataManagement._Enums._TestMode.FT Then
                _MatType = "1"
            Else
                _MatType = "0"
            End If
            ' Counts up from 0 until a name is free, so the loop runs once per existing copy of
            ' the same order, serial and mode.
            Dim cnt As Integer = 0
            While (File.Exists(_SaveDir & _OrderNr & "_" & _SerialNr & "_" & _MatType & "_" & cnt.ToString & ".OBJ"))
                cnt += 1
            End While
            mObjectSerializer.Save(pTestResult, _SaveDir & _OrderNr & "_" & _SerialNr & "_" & _MatType & "_" & cnt.ToString & ".OBJ")
        End If
    End Sub
    ''' <summary>
    ''' Same naming and counter scheme as SaveTestResultToFile, but in a Files subfolder created on
    ''' demand. It runs only when the caller asks for a file copy.
    ''' </summary>
    Private Sub SaveResultAsFile(pTestResult As TestProtocol)
        If Not String.IsNullOrEmpty(mSaveDir) Then
            If Not Directory.Exists(mSaveDir & "Files") Then
                Directory.CreateDirectory(mSaveDir & "Files")
                ' Pauses 100 ms after creating the subfolder, before the first existence check and
                ' write into it.
                Threading.Thread.Sleep(100)
            End If
            Dim _SaveDir As String = mSaveDir & "Files\"
            Dim _OrderNr As String = pTestResult.OrderNr.ToString
            Dim _SerialNr As String = ""
            If pTestResult.SerialNr = "" Then
                _SerialNr = "xxx" & "_"
            Else
                _SerialNr = pTestResult.SerialNr.ToString
            End If
            Dim _MatType As String = ""
            If pTestResult.MaterialType = IxraLio.DataManagement._Enums._TestMode.FT Then
                _MatType = "1"
            Else
                _MatType = "0"
            End If
            Dim cnt As Integer = 0
            While (File.Exists(_SaveDir & _OrderNr & "_" & _SerialNr & "_" & _MatType & "_" & cnt.ToString & ".OBJ"))
                cnt += 1
            End While
            mObjectSerializer.Save(pTestResult, _SaveDir & _OrderNr & "_" & _SerialNr & "_" & _MatType & "_" & cnt.ToString & ".OBJ")
        End If
    End Sub

    ''' <summary>
    ''' Returns False when the server does not answer the ping, when the header, test case or test
    ''' step insert reports failure, or when anything throws, such as a non-numeric Result or
    ''' DataType cell. A Nothing protocol with a reachable server returns True without writing. Rows
    ''' inserted before a failure stay in the database; this method does not remove them.
    ''' </summary>
    Public Function _SaveTestResultToDb(pResult As TestProtocol) As Boolean
        Try

            If Not mDb._PingDbServer Then
                Return False
            End If
            Dim _ReturnValue As Boolean = False
            If Not pResult Is Nothing Then

                ' The header is inserted before any case or step row, and those rows are only sent
                ' once it reports exactly one affected row.
                _ReturnValue = _AddTestProtocol(pResult.TestProtocolId, pResult.OrderNr, pResult.SerialNr, pResult.TestCabinetNr, pResult.StartTime, pResult.StopTime, pResult.Result, pResult.CustomSerialNr, pResult.MacId, pResult.MaterialType)
                If _ReturnValue = False Then
                    Return False
                End If
                'add the testcaseresults
                If pResult.TestcaseResults.Rows.Count > 0 Then
                    ' One INSERT with a value group per case row, for example
                    ' ('P1','C1','D1',1),('P1','C2','D2',0). Result is appended unquoted, so the
                    ' cell must hold a bare number. Step rows are written only inside this block,
                    ' so a protocol without case rows skips its steps as well.
                    Dim _Query As String = "INSERT INTO TestcaseResult (TestProtId,TestcaseId,TestcaseDescId,Result) VALUES "
                    For Each _TestCaseRow As DataRow In pResult.TestcaseResults.Rows
                        _Query &= "("
                        _Query &= "'" & _EscapeSqlValue(_TestCaseRow("TestProtId").ToString) & "',"
                        _Query &= "'" & _EscapeSqlValue(_TestCaseRow("TestcaseId").ToString) & "',"
                        _Query &= "'" & _EscapeSqlValue(_TestCaseRow("TestcaseDescId").ToString) & "',"
                        _Query &= _TestCaseRow("Result").ToString
                        _Query &= "),"
                    Next
                    ' Each group ends with a comma; the last one is cut off so the statement ends
                    ' with the closing parenthesis.
                    If _Query(_Query.Length - 1) = "," Then
                        _Query = _Query.Substring(0, _Query.Length - 1)
                    End If
                    ' _DbInsert signals failure with -1; any other count is taken as success here.
                    Dim i As Integer = mDb._DbInsert(_Query)
                    If i = -1 Then
                        Return False
                    End If
                    'add the testSteps results
                    Dim _Teststep As String = "INSERT INTO TeststepResult (TestcaseId,TeststepDescId,ActualValue,MustValueMin,MustValueMax,Result,UnitId,DataType) VALUES "
                    Dim TeststepDescId As String = String.Empty
                    Dim _DataType As _Enums._DataType
                    Dim _Result As _Enums._ResultValue
                    For Each _TeststepRow As DataRow In pResult.TeststepResults.Rows
                        ' Each step costs a lookup in Constant before the batch runs, plus an
                        ' insert there when the description is new. An empty id is written when
                        ' that insert fails.
                        TeststepDescId = _GetTeststepDescId(_TeststepRow("TeststepDesc").ToString)
                        ' Decimal commas become points, so 3,14 is stored as 3.14; the values are
                        ' stored as quoted text either way.
                        Dim _ActualValue As String = _TeststepRow("ActualValue").ToString.Replace(",", ".")
                        Dim _MustValueMin As String = _TeststepRow("MustValueMin").ToString.Replace(",", ".")
                        Dim _MustValueMax As String = _TeststepRow("MustValueMax").ToString.Replace(",", ".")

                        ' CType from String to an enum converts the text as a number, so the cell
                        ' must hold the numeric code, such as 1. A member name throws, and the
                        ' method returns False through the Catch.
                        _Result = CType(_TeststepRow("Result").ToString, _Enums._ResultValue)
                        _DataType = CType(_TeststepRow("DataType").ToString, _Enums._DataType)
                        _Teststep &= "("
                        _Teststep &= "'" & _EscapeSqlValue(_TeststepRow("TestcaseId").ToString) & "',"
                        _Teststep &= "'" & _EscapeSqlValue(TeststepDescId) & "',"
                        _Teststep &= "'" & _EscapeSqlValue(_ActualValue) & "',"
                        _Teststep &= "'" & _EscapeSqlValue(_MustValueMin) & "',"
                        _Teststep &= "'" & _EscapeSqlValue(_MustValueMax) & "',"
                        ' Format "d" writes the enum's numeric value, so the statement stores the
                        ' same code that was read from the row.
                        _Teststep &= [Enum].Format(GetType(_Enums._ResultValue), _Result, "d") & ","
                        _Teststep &= "'" & _EscapeSqlValue(_TeststepRow("UnitId").ToString) & "',"
                        _Teststep &= [Enum].Format(GetType(_Enums._DataType), _DataType, "d")
                        _Teststep &= "),"
                    Next
                    If _Teststep(_Teststep.Length - 1) = "," Then
                        _Teststep = _Teststep.Substring(0, _Teststep.Length - 1)
                    End If
                    ' A protocol whose cases have no step rows has no step statement to run.
                    If pResult.TeststepResults.Rows.Count > 0 Then i = mDb._DbInsert(_Teststep)
                    ' When there are no step rows, i still holds the case insert count, which is
                    ' not -1 at this point, so the check passes.
                    If i = -1 Then
                        Return False
                    End If
                End If
            End If
            ' Also reached for a Nothing protocol and for one without case rows; in the latter
            ' case only the header was written.
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same database path as _SaveTestResultToDb, but failures are absorbed. An unreachable server,
    ''' a failed header or batch insert, or an exception writes the protocol to a numbered file in
    ''' the save folder and returns True. The return value therefore does not tell the caller
    ''' whether the data reached the database.
    ''' </summary>
    Public Function _SaveTestResult(pResult As TestProtocol, pSaveAsFile As Boolean) As Boolean
        Try
            ' The optional copy in the Files subfolder is written before any database work, so it
            ' exists even when the database save succeeds.
            If pSaveAsFile Then
                SaveResultAsFile(pResult)
            End If
            If Not mDb._PingDbServer Then
                ' No database attempt is made at all; the whole protocol goes to the file.
                SaveTestResultToFile(pResult)
                Return True
            End If
            Dim _ReturnValue As Boolean = True
            If Not pResult Is Nothing Then

                ' False here means the header insert did not affect exactly one row. Nothing else
                ' has been written yet, so the file copy holds the complete protocol.
                _ReturnValue = _AddTestProtocol(pResult.TestProtocolId, pResult.OrderNr, pResult.SerialNr, pResult.TestCabinetNr, pResult.StartTime, pResult.StopTime, pResult.Result, pResult.CustomSerialNr, pResult.MacId, pResult.MaterialType)
                If _ReturnValue = False Then
                    SaveTestResultToFile(pResult)
                    Return True
                End If
                'add the testcaseresults
                If pResult.TestcaseResults.Rows.Count > 0 Then
                    Dim _Query As String = "INSERT INTO TestcaseResult (TestProtId,TestcaseId,TestcaseDescId,Result) VALUES "
                    For Each _TestCaseRow As DataRow In pResult.TestcaseResults.Rows
                        _Query &= "("
                        _Query &= "'" & _EscapeSqlValue(_TestCaseRow("TestProtId").ToString) & "',"
                        _Query &= "'" & _EscapeSqlValue(_TestCaseRow("TestcaseId").ToString) & "',"
                        _Query &= "'" & _EscapeSqlValue(_TestCaseRow("TestcaseDescId").ToString) & "',"
                        _Query &= _TestCaseRow("Result").ToString
                        _Query &= "),"
                    Next
                    If _Query(_Query.Length - 1) = "," Then
                        _Query = _Query.Substring(0, _Query.Length - 1)
                    End If
                    Dim i As Integer = mDb._DbInsert(_Query)
                    If i = -1 Then
                        ' The header row is already in the database at this point; the file copy
                        ' repeats it together with the cases and steps.
                        SaveTestResultToFile(pResult)
                        Return True
                    End If
                    'add the testSteps results
                    Dim _Teststep As String = "INSERT INTO TeststepResult (TestcaseId,TeststepDescId,ActualValue,MustValueMin,MustValueMax,Result,UnitId,DataType) VALUES "
                    Dim TeststepDescId As String = String.Empty
                    Dim _DataType As _Enums._DataType
                    Dim _Result As _Enums._ResultValue
                    ' Step rows are built exactly as in _SaveTestResultToDb, so a change to the
                    ' column list or value format must be made in both methods.
                    For Each _TeststepRow As DataRow In pResult.TeststepResults.Rows
                        TeststepDescId = _GetTeststepDescId(_TeststepRow("TeststepDesc").ToString)
                        Dim _ActualValue As String = _TeststepRow("ActualValue").ToString.Replace(",", ".")
                        Dim _MustValueMin As String = _TeststepRow("MustValueMin").ToString.Replace(",", ".")
                        Dim _MustValueMax As String = _TeststepRow("MustValueMax").ToString.Replace(",", ".")

                        _Result = CType(_TeststepRow("Result").ToString, _Enums._ResultValue)
                        _DataType = CType(_TeststepRow("DataType").ToString, _Enums._DataType)
                        _Teststep &= "("
                        _Teststep &= "'" & _EscapeSqlValue(_TeststepRow("TestcaseId").ToString) & "',"
                        _Teststep &= "'" & _EscapeSqlValue(TeststepDescId) & "',"
                        _Teststep &= "'" & _EscapeSqlValue(_ActualValue) & "',"
                        _Teststep &= "'" & _EscapeSqlValue(_MustValueMin) & "',"
                        _Teststep &= "'" & _EscapeSqlValue(_MustValueMax) & "',"
                        _Teststep &= [Enum].Format(GetType(_Enums._ResultValue), _Result, "d") & ","
                        _Teststep &= "'" & _EscapeSqlValue(_TeststepRow("UnitId").ToString) & "',"
                        _Teststep &= [Enum].Format(GetType(_Enums._DataType), _DataType, "d")
                        _Teststep &= "),"
                    Next
                    If _Teststep(_Teststep.Length - 1) = "," Then
                        _Teststep = _Teststep.Substring(0, _Teststep.Length - 1)
                    End If
                    ' With no step rows the statement is not sent, and i keeps the case insert
                    ' count, which passes the next check.
                    If pResult.TeststepResults.Rows.Count > 0 Then i = mDb._DbInsert(_Teststep)
                    If i = -1 Then
                        SaveTestResultToFile(pResult)
                        Return True
                    End If
                End If
            End If
            ' _ReturnValue can only be True here, since the False branch above has already
            ' returned.
            Return _ReturnValue
        Catch ex As Exception
            ' An exception anywhere above, such as a non-numeric Result cell, lands here and the
            ' protocol is kept as a file.
            SaveTestResultToFile(pResult)
            Return True
        End Try
    End Function


    ''' <summary>
    ''' Inserts one TestProtocol header row from a column-to-value map and reports True only when
    ''' exactly one row was affected. Enum arguments are stored as their decimal codes via Format
    ''' "d".
    ''' </summary>
    Public Function _AddTestProtocol(pTestProtId As String, pOrderNr As Integer, pSerialNr As String, pTestCabinetNr As Integer, pStart As DateTime, pStop As DateTime, pResult As _Enums._ResultValue, pCustomSerialNr As String, pMacId As String, pTestMode As _Enums._TestMode) As Boolean
        Dim _ReturnValue As Boolean = True

        Dim _HashTable As New Hashtable
        _HashTable.Add("TestProtId", pTestProtId)
        _HashTable.Add("OrderNr", pOrderNr)
        ' A missing serial is replaced by the order number, so a protocol for order 4711 without a
        ' serial is stored with SerialNr 4711. _GetTestProtocol will later find it under that
        ' value.
        If String.IsNullOrEmpty(pSerialNr) Then
            _HashTable.Add("SerialNr", pOrderNr)
        Else
            _HashTable.Add("SerialNr", pSerialNr)
        End If
        _HashTable.Add("TestCabinetNr", pTestCabinetNr)
        _HashTable.Add("StartTime", pStart)
        _HashTable.Add("StopTime", pStop)
        _HashTable.Add("Result", [Enum].Format(GetType(_Enums._ResultValue), pResult, "d"))
        _HashTable.Add("CustomSerialNr", pCustomSerialNr)
        _HashTable.Add("MacId", pMacId)
        _HashTable.Add("MaterialType", [Enum].Format(GetType(_Enums._TestMode), pTestMode, "d"))


        Dim i As Integer = mDb._DbInsert(TAB_TESTPROTOCOL, _HashTable)


        If i <> 1 Then
            _ReturnValue = False
        End If
        Return _ReturnValue
    End Function

    Public Function _GetTestProtocol(pSerialNr As String, pTestMode As _Enums._TestMode) As TestProtocol
        Dim _ReturnValue As TestProtocol = Nothing

        ' Only the newest protocol for that serial and mode is used (the StartTime column
        ' descending, not the day-first alias), and
        ' only its header fields are filled. Test case and step rows are not read. Dates come back
        ' as dd.mm.yyyy hh:mm:ss text.
        Dim _Dt As DataTable = mDb._DbSelect(False, {"CustomSerialNr", "MacId", "OrderNr", "Result", "SerialNr", "DATE_FORMAT(StartTime,'%d.%m.%Y %H:%i:%s') As StartTime", "DATE_FORMAT(StopTime,'%d.%m.%Y %H:%i:%s') As StopTime", "TestCabinetNr", "TestProtId", "MaterialType"}, TAB_TESTPROTOCOL, "SerialNr ='" & _EscapeSqlValue(pSerialNr) & "' AND MaterialType = " & CInt(pTestMode), "TestProtocol.StartTime Desc")
        ' Returns Nothing when the select yields no table or no row, so callers must check before
        ' using the result.
        If Not _Dt Is Nothing Then
            If _Dt.Rows.Count > 0 Then


                Dim _Result As New TestProtocol
                _Result.CustomSerialNr = _Dt.Rows(0)("CustomSerialNr").ToString
                _Result.MacId = _Dt.Rows(0)("MacId").ToString
                ' OrderNr, Result, TestCabinetNr and MaterialType are parsed from their text
                ' forms, so an empty or non-numeric cell throws to the caller.
                _Result.OrderNr = Integer.Parse(_Dt.Rows(0)("OrderNr").ToString)
                _Result.Result = CType(Integer.Parse(_Dt.Rows(0)("Result").ToString), _Enums._ResultValue)
                _Result.SerialNr = _Dt.Rows(0)("SerialNr").ToString
                ' A zero date from the server formats as text containing 00.00.0000. Such values
                ' are skipped and the property keeps its default; other values go through CDate,
                ' which reads the text with the current culture's date rules.
                If Not _Dt.Rows(0)("StartTime").ToString.Contains("00.00.0000") Then
                    _Result.StartTime = CDate(_Dt.Rows(0)("StartTime").ToString)
                End If
                If Not _Dt.Rows(0)("StopTime").ToString.Contains("00.00.0000") Then
                    _Result.StopTime = CDate(_Dt.Rows(0)("StopTime").ToString)
                End If
                _Result.TestCabinetNr = Short.Parse(_Dt.Rows(0)("TestCabinetNr").ToString)
                _Result.TestProtocolId = _Dt.Rows(0)("TestProtId").ToString
                _Result.MaterialType = CType(Short.Parse(_Dt.Rows(0)("MaterialType").ToString), _Enums._TestMode)
                _ReturnValue = _Result

            End If

        End If
        Return _ReturnValue
    End Function

    Public Function _GetTestProtocols(pOrderNr As String, pTestMode As _Enums._TestMode) As DataTable
        ' Returns every column of each protocol for the order and mode, sorted by serial and then
        ' newest first, so the first row of each serial is its latest run.
        Dim _ReturnValue As DataTable = mDb._DbSelect(False, {"*"}, TAB_TESTPROTOCOL, "OrderNr = '" & _EscapeSqlValue(pOrderNr) & "' AND MaterialType = " & CInt(pTestMode), "SerialNr, StartTime Desc")
        Return _ReturnValue
    End Function

    Public Function _TestDataInserted(pOrderNr As String) As Boolean
        Dim _ReturnValue As Boolean = False
        ' True when at least one TestProtocol row carries the order number. A missing scalar gives
        ' False, and non-numeric text makes Convert.ToInt32 throw.
        Dim _NrOfOrderTestDataRows As Object = mDb._DbSelectSingleValue("count(OrderNr)", TAB_TESTPROTOCOL, "OrderNr = '" & _EscapeSqlValue(pOrderNr) & "'")
        If Not _NrOfOrderTestDataRows Is Nothing Then
            If Convert.ToInt32(_NrOfOrderTestDataRows.ToString) > 0 Then
                _ReturnValue = True
            End If
        End If
        Return _ReturnValue
    End Function
    ''' <summary>
    ''' Gets the test result.
    ''' </summary>
    ''' <param name="pFactory">The factory location.</param>
    ''' <param name="pTestCabinetNr">The test cabinet nr.</param>
    ''' <param name="pOrderNr">The order nr.</param>
    ''' <param name="pDateFrom">From.</param>
    ''' <param name="pDateUntil">Until.</param>
    ''' <returns></returns>
    Public Function _GetTestResult(pFactory As String, pTestCabinetNr As String, pOrderNr As String, pDateFrom As DateTime, pDateUntil As DateTime) As DataTable
        Dim _ReturnValue As DataTable = Nothing

        Dim _Where As String = String.Empty
        Dim _OrderBy As String = "StopTime"
        ' The join condition opens the clause, so _Where is never empty below and every optional
        ' filter is prefixed with AND.
        _Where = "SapOrder.OrderNr = TestProtocol.OrderNr"
        If Not String.IsNullOrEmpty(pFactory) Then
            If _Where <> String.Empty Then
                _Where &= " AND "
            End If
            _Where &= "SapOrder.Location =" & "'" & _EscapeSqlValue(pFactory) & "'"
        End If
        If Not String.IsNullOrEmpty(pTestCabinetNr) Then
            If _Where <> String.Empty Then
                _Where &= " AND "
            End If
            _Where &= "TestCabinetNr = " & "'" & _EscapeSqlValue(pTestCabinetNr) & "'"
        End If
        If Not String.IsNullOrEmpty(pOrderNr) Then
            If _Where <> String.Empty Then
                _Where &= " AND "
            End If
            _Where &= "SapOrder.OrderNr = " & "'" & _EscapeSqlValue(pOrderNr) & "'"
        End If
        ' Always true because of the join condition, so the date range is appended as one more AND
        ' term.
        If _Where <> String.Empty Then
            _Where &= " AND "
        End If
        ' Dates are built as year.month.day with no zero padding; for example, month 3 and day 5
        ' become .3.5 after the year. The time parts of both arguments are dropped.
        Dim _StrDateUntil As String = pDateUntil.Year.ToString & "." & pDateUntil.Month.ToString & "." & pDateUntil.Day
        Dim _StrDateFrom As String = pDateFrom.Year.ToString & "." & pDateFrom.Month.ToString & "." & pDateFrom.Day
        ' The lower bound compares the full StartTime, while the upper one uses DATE(StartTime),
        ' so every run on the until day is included whatever its time.
        _Where = _Where & "StartTime >='" & _StrDateFrom & "' AND DATE(StartTime) <= '" & _StrDateUntil & "'"
        ' ModulTyp is selected as an empty placeholder column so the loop below can fill it per
        ' row.
        Dim _Result As DataTable = mDb._DbSelect(False, {"TestProtId", "SapOrder.OrderNr", "ArtNr", "'' As ModulTyp", "Amount As Menge", "StartTime as Start", "StopTime as Stop", "Result", "DATE(StartTime) As Datum", "TestProtocol.MaterialType As MatType"}, "SapOrder, TestProtocol", _Where, _OrderBy)

        If Not _Result Is Nothing Then
            For Each _Dr As DataRow In _Result.Rows
                Dim _MatType As String = _Dr("MatType").ToString
                ' MatType codes 0, 1 and 2 get a module type name; any other code leaves ModulTyp
                ' empty.
                If _MatType = "0" Then
                    _Dr("ModulTyp") = "HFT-EINSTUFIG"
                ElseIf _MatType = "1" Then
                    _Dr("ModulTyp") = "FT"
                ElseIf _MatType = "2" Then
                    _Dr("ModulTyp") = "HFT-ZWEISTUFIG"
                End If
            Next
        End If
        _ReturnValue = _Result
        Return _ReturnValue
    End Function
    ''' <summary>
    ''' Lists the protocols of one calendar month joined with their order rows, optionally for one
    ''' cabinet, ordered by start time and then id. Month and year go into the SQL as plain numbers,
    ''' so month 3 gives MONTH(StartTime) = 3.
    ''' </summary>
    Public Function _GetTestResult(pTestCabinetNr As String, pMonth As Integer, pYear As Integer) As DataTable
        Dim _ReturnValue As DataTable = Nothing

        Dim _Where As String = String.Empty
        Dim _OrderBy As String = "StartTime, TestProtId"
        ' The join term always opens the clause, so the cabinet filter and the month filter are
        ' both appended with AND.
        _Where = "SapOrder.OrderNr = TestProtocol.OrderNr "

        If Not String.IsNullOrEmpty(pTestCabinetNr) Then
            If _Where <> String.Empty Then
                _Where &= " AND "
            End If
            _Where &= "TestCabinetNr = " & "'" & _EscapeSqlValue(pTestCabinetNr) & "'"
        End If
        _Where = _Where & " AND MONTH(StartTime) = " & pMonth & " AND YEAR(StartTime) = " & pYear

        ' The first list item carries three column expressions separated by commas inside one
        ' string.
        Dim _Result As DataTable = mDb._DbSelect(False, {"TestProtId, SapOrder.OrderNr, StartTime as Start", "StopTime as Stop", "Result", "DATE(StartTime) As Datum"}, "SapOrder, TestProtocol", _Where, _OrderBy)
        _ReturnValue = _Result
        Return _ReturnValue
    End Function

    ''' <summary>
    ''' Inserts a single test case row and returns True only when exactly one row was affected. The
    ''' Result enum is stored as its decimal code.
    ''' </summary>
    Public Function _AddTestcase(pTestcaseId As String, pTestProtocolId As String, TestcaseDescId As String, pResult As _Enums._ResultValue) As Boolean
        Dim _ReturnValue As Boolean = False

        Dim _HashTable As New Hashtable
        _HashTable.Add("TestProtId", pTestProtocolId)
        _HashTable.Add("TestcaseDescId", TestcaseDescId)

        _HashTable.Add("Result", [Enum].Format(GetType(_Enums._ResultValue), pResult, "d"))
        _HashTable.Add("TestcaseId", pTestcaseId)
        Dim i As Integer = mDb._DbInsert(TAB_TESTCASE, _HashTable)


        If i = 1 Then
            _ReturnValue = True
        End If
        Return _ReturnValue
    End Function
    ''' <summary>
    ''' Single-row counterpart of the bulk step insert in the save methods. Unlike them, it stores
    ''' the values and TeststepDescId exactly as passed, without the decimal comma conversion or a
    ''' description lookup.
    ''' </summary>
    Public Function _AddTeststep(pTestcaseId As String, pTeststepDescId As String, pActualValue As String, pMustValueMin As String, pMustValueMax As String, pUnitId As String, pResult As _Enums._ResultValue, pDataType As _Enums._DataType) As Boolean
        Dim _ReturnValue As Boolean = False

        Dim _HashTable As New Hashtable
        _HashTable.Add("TestcaseId", pTestcaseId)
        _HashTable.Add("TeststepDescId", pTeststepDescId)

        _HashTable.Add("ActualValue", pActualValue)
        _HashTable.Add("MustValueMin ", pMustValueMin)
        _HashTable.Add("MustValueMax", pMustValueMax)
        _HashTable.Add("UnitId", pUnitId)
        _HashTable.Add("Result", [Enum].Format(GetType(_Enums._ResultValue), pResult, "d"))
        _HashTable.Add("DataType", [Enum].Format(GetType(_Enums._DataType), pDataType, "d"))
        Dim i As Integer = mDb._DbInsert(TAB_TESTSTEP, _HashTable)


        If i = 1 Then
            _ReturnValue = True
        End If
        Return _ReturnValue
    End Function

    ''' <summary>
    ''' Adds a TESTFALL description to Constant only when no Constant row of any group has this Id
    ''' and no TESTFALL row has this text. False therefore also means the entry, or a clash on the
    ''' Id, already exists, not only that an insert failed.
    ''' </summary>
    Public Function _AddTestcaseDesc(pTestcaseId As ULong, pTestcaseDesc As String) As Boolean
        Dim _ReturnValue As Boolean = False

        Dim _Where As String = String.Empty
        ' The ULong id is concatenated as a bare number, unquoted.
        _Where = "Id = " & pTestcaseId
        Dim _Id As Object = mDb._DbSelectSingleValue("Id", TAB_CONSTANT, _Where)
        If _Id Is Nothing Then
            _Where = "GroupName = 'TESTFALL' AND Description = '" & _EscapeSqlValue(pTestcaseDesc) & "'"
            Dim _Bez As Object = mDb._DbSelectSingleValue("Description", TAB_CONSTANT, _Where)
            If _Bez Is Nothing Then
                'INSERT TO DB
                Dim _HashTable As New Hashtable
                _HashTable.Add("GroupName", "TESTFALL")
                _HashTable.Add("Description", pTestcaseDesc)
                _HashTable.Add("Id", pTestcaseId)
                Dim _InsertCount As Integer = mDb._DbInsert(TAB_CONSTANT, _HashTable)


                If _InsertCount = 1 Then
                    _ReturnValue = True
                End If
            End If
        End If

        Return _ReturnValue
    End Function
    ''' <summary>
    ''' Same rule as _AddTestcaseDesc for the TESTSCHRITT group: the Id check spans all groups, the
    ''' text check only TESTSCHRITT, and an existing entry yields False.
    ''' </summary>
    Public Function _AddTeststepDesc(pTeststepId As ULong, pTeststepDesc As String) As Boolean
        Dim _ReturnValue As Boolean = False

        Dim _Where As String = String.Empty
        _Where = "Id = " & pTeststepId
        Dim _Id As Object = mDb._DbSelectSingleValue("Id", TAB_CONSTANT, _Where)
        If _Id Is Nothing Then
            _Where = "GroupName = 'TESTSCHRITT' AND Description = '" & _EscapeSqlValue(pTeststepDesc) & "'"
            Dim _Bez As Object = mDb._DbSelectSingleValue("Description", TAB_CONSTANT, _Where)
            If _Bez Is Nothing Then
                'INSERT TO DB
                Dim _HashTable As New Hashtable
                _HashTable.Add("GroupName", "TESTSCHRITT")
                _HashTable.Add("Description", pTeststepDesc)
                _HashTable.Add("Id", pTeststepId)
                Dim _InsertCount As Integer = mDb._DbInsert(TAB_CONSTANT, _HashTable)


                If _InsertCount = 1 Then
                    _ReturnValue = True
                End If

            End If
        End If

        Return _ReturnValue
    End Function

    ''' <summary>
    ''' Lookup only: returns the Id of the TESTFALL entry with exactly this text, or an empty string
    ''' when there is none. Nothing is created.
    ''' </summary>
    Public Function _GetTestcaseDescId(pTestcaseDesc As String) As String
        Dim _ReturnValue As String = String.Empty

        Dim _Where As String = "GroupName = 'TESTFALL' AND Description = '" & _EscapeSqlValue(pTestcaseDesc) & "'"
        Dim _BezID As Object = mDb._DbSelectSingleValue("Id", TAB_CONSTANT, _Where)
        If Not _BezID Is Nothing Then
            _ReturnValue = _BezID.ToString

        End If

        Return _ReturnValue
    End Function
    ''' <summary>
    ''' Lookup or create: an unknown step description is inserted into the TESTSCHRITT group with an
    ''' Id computed by IdCreator._CreateID from the description. The bulk save methods call this
    ''' once per step row, so new descriptions are registered while a protocol is being saved.
    ''' </summary>
    Public Function _GetTeststepDescId(pTeststepDesc As String) As String
        Dim _ReturnValue As String = String.Empty

        Dim _Where As String = "GroupName = 'TESTSCHRITT' AND Description = '" & _EscapeSqlValue(pTeststepDesc) & "'"
        Dim _BezID As Object = mDb._DbSelectSingleValue("Id", TAB_CONSTANT, _Where)

        If _BezID Is Nothing Then
            'INSERT TO DB
            Dim _HashTable As New Hashtable
            _HashTable.Add("GroupName", "TESTSCHRITT")
            _HashTable.Add("Description", pTeststepDesc)
            _HashTable.Add("Id", IdCreator._CreateID(pTeststepDesc))
            Dim _InsertCount As Integer = mDb._DbInsert(TAB_CONSTANT, _HashTable)


            ' The new Id is returned only when exactly one row was inserted. Otherwise the result
            ' stays empty, and the calling save method writes the step row with an empty
            ' TeststepDescId.
            If _InsertCount = 1 Then
                _ReturnValue = _HashTable("Id").ToString
            End If
        Else
            ' An existing entry's Id is returned as text, whatever its column type.
            _ReturnValue = _BezID.ToString

        End If

        Return _ReturnValue
    End Function


#End Region

End Class
