''' <summary>
''' Holds the record of one test run: header fields such as order, serial and cabinet numbers, plus
''' two DataTables. The case table is keyed by TestcaseId, and each step row points to its case
''' through that same id. Call _SetTestProtocol before adding steps, because case ids are built from
''' TestProtocolId. Each _AddTestStepResult call appends a step and creates its case row when
''' needed. The first non-Ok step result is copied into both the case row and the overall Result.
''' _Clear empties everything for reuse, but StartTime and StopTime keep their values.
''' </summary>
<Serializable()>
    Public Class TestProtocol

        Public TestProtocolId As String = String.Empty


        Public OrderNr As Integer
        Public SerialNr As String
        Public TestCabinetNr As Short
        Public StartTime As Date
        Public StopTime As Date
        Public MacId As String = String.Empty
        Public CustomSerialNr As String = String.Empty
        ''' <summary>
        ''' Only _AddTestStepResult and _Clear set this, so until then it holds the enum's zero
        ''' value.
        ''' </summary>
        Public Result As _Enums._ResultValue
        Public MaterialType As _Enums._TestMode
        ''' <summary>
        ''' Columns added by name only are String columns, so results and data types are stored as
        ''' enum numbers in text form.
        ''' </summary>
        Public TestcaseResults As New DataTable
        Public TeststepResults As New DataTable

        Public Sub New()
            Call DefineTestcaseResultDataTable()
            Call DefineTeststepResultDataTable()
        End Sub


        Private Sub DefineTestcaseResultDataTable()

            TestcaseResults.Columns.Add("TestProtId")
            TestcaseResults.Columns.Add("TestcaseDescId")
            TestcaseResults.Columns.Add("Result")

            TestcaseResults.Columns.Add("TestcaseId")

            Dim AuxColArr(0) As DataColumn
            AuxColArr(0) = TestcaseResults.Columns.Item("TestcaseId")
            ' The key lets _AddTestStepResult look up cases with Rows.Find; adding a second row
            ' with the same TestcaseId would throw.
            TestcaseResults.PrimaryKey = AuxColArr

        End Sub


        Private Sub DefineTeststepResultDataTable()

            TeststepResults.Columns.Add("TestcaseId")
            TeststepResults.Columns.Add("TeststepDescId")
            TeststepResults.Columns.Add("TeststepDesc")
            TeststepResults.Columns.Add("ActualValue")
            TeststepResults.Columns.Add("MustValueMin")
            TeststepResults.Columns.Add("MustValueMax")
            TeststepResults.Columns.Add("UnitId")
            TeststepResults.Columns.Add("Result")
            TeststepResults.Columns.Add("ResultType")
            TeststepResults.Columns.Add("DataType")
        End Sub

        Public Sub _SetTestProtocol(ByVal pOrderNr As Integer, ByVal pSerialNr As String, ByVal pTestCabinetNr As Short, _
      ByVal pStartTime As DateTime, ByVal pMacId As String,
      ByVal pCustomSerialNr As String, ByVal pMaterialType As _Enums._TestMode)

            OrderNr = pOrderNr
            SerialNr = pSerialNr
            TestCabinetNr = pTestCabinetNr
            StartTime = pStartTime

            MacId = pMacId
            CustomSerialNr = pCustomSerialNr
            MaterialType = pMaterialType

            ' The id uses the current clock rather than pStartTime. The cabinet number is appended
            ' as plain text, so ticks 500 and cabinet 12 give "50012".
            TestProtocolId = Now.Ticks.ToString & pTestCabinetNr.ToString
        End Sub

        Public Sub _SetProtocolEndTime(ByVal pStopTime As Date)
            StopTime = pStopTime
        End Sub

        Public Sub _AddTestStepResult(pTestcaseDescId As String, ByVal pTestStepDesc As String, _
                                      ByVal pActualValue As String, ByVal pMustValueMin As String, _
                                      ByVal pMustValueMax As String, ByVal pUnitId As String, _
                                      pResult As _Enums._ResultValue, ByVal pDataType As _Enums._DataType)

            ' A step joins the case of pTestcaseDescId where that case is already in the table.
            ' A new case id is the protocol id plus the current number of case rows, so the ids run
            ' 0, 1, 2… after the protocol id. For example, protocol id "9007" with 3 rows gives
            ' "90073".
            Dim NewTestcaseId As String = Me.TestProtocolId & Me.TestcaseResults.Rows.Count.ToString
            ' The description id is matched by text, and any later match overwrites an earlier
            ' one.
            For Each CaseRow As DataRow In Me.TestcaseResults.Rows
                If CaseRow.Item("TestcaseDescId").ToString = pTestcaseDescId Then NewTestcaseId = CaseRow.Item("TestcaseId").ToString
            Next

            ' This is Nothing both for an unseen description and on the first call after _Clear,
            ' so a new case row is made.
            If Me.TestcaseResults.Rows.Find(NewTestcaseId) Is Nothing Then
                Dim newRow As DataRow = TestcaseResults.NewRow()

                newRow.Item("TestProtId") = TestProtocolId
                newRow.Item("TestcaseDescId") = pTestcaseDescId
                newRow.Item("TestcaseId") = NewTestcaseId

                ' Each new case starts as Ok and is only downgraded by failing steps below.
                newRow.Item("Result") = System.Enum.Format(GetType(_Enums._ResultValue), _Enums._ResultValue.Ok, "d")

                TestcaseResults.Rows.Add(newRow)
            End If

            'add teststepresults
            Dim newRowStep As DataRow = TeststepResults.NewRow()

            newRowStep.Item("TestcaseId") = NewTestcaseId
            newRowStep.Item("TeststepDesc") = pTestStepDesc
            newRowStep.Item("ActualValue") = pActualValue
            newRowStep.Item("MustValueMin") = pMustValueMin
            newRowStep.Item("MustValueMax") = pMustValueMax
            newRowStep.Item("UnitId") = pUnitId
            newRowStep.Item("Result") = System.Enum.Format(GetType(_Enums._ResultValue), pResult, "d")
            newRowStep.Item("DataType") = System.Enum.Format(GetType(_Enums._DataType), pDataType, "d")

            TeststepResults.Rows.Add(newRowStep)

            Dim AuxResultEnum As _Enums._ResultValue

            ' Ok steps never change stored results, so one earlier failure survives any number of
            ' later passes.
            If pResult <> _Enums._ResultValue.Ok Then
                With Me.TestcaseResults.Rows.Find(NewTestcaseId)
                    ' Reads the stored numeric text back into the enum so it can be compared with
                    ' Ok.
                    AuxResultEnum = System.Enum.Format(GetType(_Enums._ResultValue), Integer.Parse(.Item("Result").ToString), "d")


                    ' Only the case's first non-Ok result is kept. For example, if the case is Ok
                    ' and a step reports a failure, the case takes that failure, and a later
                    ' different failure leaves it unchanged.
                    If AuxResultEnum = _Enums._ResultValue.Ok Then
                        .Item("Result") = System.Enum.Format(GetType(_Enums._ResultValue), pResult, "d")
                    End If

                    ' The whole protocol follows the same rule: the first non-Ok step across all
                    ' cases decides Result.
                    If Result = _Enums._ResultValue.Ok Then
                        Result = pResult
                    End If
                End With
            End If

        End Sub


        Public Sub _Clear()
            TestProtocolId = String.Empty

            OrderNr = 0
            SerialNr = String.Empty
            TestCabinetNr = 0
            MacId = String.Empty
            CustomSerialNr = String.Empty
            Result = _Enums._ResultValue.Ok
            MaterialType = _Enums._TestMode.None

            ' Clear removes rows but keeps the columns and primary key, so the tables are ready
            ' for a new run.
            TestcaseResults.Clear()
            TeststepResults.Clear()
        End Sub


    End Class
