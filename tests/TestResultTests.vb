Imports System.IO
Imports IxraLio.DataManagement._Enums
Imports IxraLio.Utilities
Imports Microsoft.Win32

Public Class TestResultTests

    ''' <summary>
    ''' The key is read from HKLM, so the test class cannot load where it is missing: OpenSubKey
    ''' then returns Nothing and GetValue throws. File names are appended with no separator, so the
    ''' stored path must end with one.
    ''' </summary>
    Private Shared ReadOnly SaveDir As String = Registry.LocalMachine.OpenSubKey("SOFTWARE\ValdalioSetup").GetValue("MTS_SAVEDIR").ToString()

    ''' <summary>
    ''' Builds a finished protocol with two cases, 901 passing and 902 failing with LedError, on
    ''' cabinet 11, with custom serial "C-" plus the serial, ending two minutes after pStart.
    ''' </summary>
    Private Shared Function NewProtocol(pSerialNr As String, pStart As DateTime, pOrderNr As Integer, Optional pMode As _TestMode = _TestMode.FT) As TestProtocol
        Dim p As New TestProtocol
        ' The argument order is order number, serial, cabinet, start, MAC, custom serial and mode.
        p._SetTestProtocol(pOrderNr, pSerialNr, 11, pStart, "00-1A-2B-00-00-01", "C-" & pSerialNr, pMode)
        ' The limits are written with a decimal comma; SaveProtocolToDb shows them stored with a
        ' point.
        p._AddTestStepResult("901", "Spannung", "3,3", "3,1", "3,5", "V", _ResultValue.Ok, _DataType._Double)
        p._AddTestStepResult("902", "LED rot", "0", "1", "1", "", _ResultValue.LedError, _DataType._Boolean)
        p._SetProtocolEndTime(pStart.AddMinutes(2))
        Threading.Thread.Sleep(2) ' the next protocol's id comes from another tick
        Return p
    End Function

    <Fact>
    Sub BuildProtocolInMemory()
        Dim p As New TestProtocol
        p._SetTestProtocol(61000, "SN-28", 12, #12/16/2026 08:00#, "mac", "C-28", _TestMode.HFT)
        ' The protocol id ends with the cabinet number that was passed, here 12.
        Assert.EndsWith("12", p.TestProtocolId)
        p._AddTestStepResult("901", "Spannung", "3,3", "3,1", "3,5", "V", _ResultValue.Ok, _DataType._Double)
        p._AddTestStepResult("902", "LED", "0", "1", "1", "", _ResultValue.LedError, _DataType._Boolean)
        ' This step opens a third case. Case ids are the protocol id plus a zero-based case index,
        ' so case 903 gets the suffix "2".
        p._AddTestStepResult("903", "Strom", "9", "1", "2", "A", _ResultValue.ToleranceError, _DataType._Double)
        ' A second step of case 903 joins that case.
        p._AddTestStepResult("903", "Strom 2", "1", "1", "2", "A", _ResultValue.Ok, _DataType._Double)
        ' Four steps but three cases, because both 903 steps share one case row.
        Assert.Equal(3, p.TestcaseResults.Rows.Count)
        ' The fourth step, "Strom 2", carries the same case id as the first 903 step.
        Assert.Equal(p.TestProtocolId & "2", p.TeststepResults.Rows(3)("TestcaseId"))
        p._SetProtocolEndTime(#12/16/2026 08:02#)
        ' The protocol result is LedError even though case 903 failed with ToleranceError.
        Assert.Equal(_ResultValue.LedError, p.Result)
        ' Case results in insertion order are Ok, LedError and ToleranceError, stored as 0, 1 and
        ' 3.
        Assert.Equal({"0", "1", "3"}, p.TestcaseResults.Rows.Cast(Of DataRow).Select(Function(r) r("Result").ToString()))
        Assert.Equal(p.TestProtocolId & "2", p.TeststepResults.Rows(2)("TestcaseId"))
        Assert.Equal(#12/16/2026 08:02#, p.StopTime)
        ' Clearing empties both tables and resets the result to Ok and the id to an empty string.
        p._Clear()
        Assert.Equal({0, 0}, {p.TestcaseResults.Rows.Count, p.TeststepResults.Rows.Count})
        Assert.Equal(_ResultValue.Ok, p.Result)
        Assert.Equal("", p.TestProtocolId)
    End Sub

    <Fact>
    Sub SaveProtocolToDb()
        Dim dm = NewDataManager()
        Dim p = NewProtocol("SN-29", #12/16/2026 08:00#, 61029)
        Assert.True(dm._TestResultManager._SaveTestResultToDb(p))
        ' The stored protocol result is 1, the LedError of case 902.
        Assert.Equal(1, dm._SelectSingleValue("Result", "TestProtocol", "TestProtId='" & p.TestProtocolId & "'"))
        Dim cases = dm._Select(New String() {"TestcaseId", "TestcaseDescId", "Result"}, "TestcaseResult", "TestProtId='" & p.TestProtocolId & "'", "TestcaseId")
        ' The second case row, ordered by TestcaseId, is 902 with suffix "1" and result 1.
        Assert.Equal(New Object() {p.TestProtocolId & "1", "902", 1}, cases.Rows(1).ItemArray)
        ' Suffix "0" selects the steps of case 901, that is the single "Spannung" step.
        Dim steps = dm._Select(New String() {"TeststepDescId", "ActualValue", "MustValueMin", "Result", "UnitId", "DataType"}, "TeststepResult", "TestcaseId='" & p.TestProtocolId & "0'", Nothing)
        ' The step description id is the IdCreator id of the description text. "3,3" and "3,1" are
        ' stored as "3.3" and "3.1", and a _Double step stores DataType 9.
        Assert.Equal(New Object() {IdCreator._CreateID("Spannung").ToString(), "3.3", "3.1", 0, "V", 9}, steps.Rows(0).ItemArray)
        ' An unreachable server makes the save return False instead of throwing.
        Assert.False(NewDataManager(DownConStr)._TestResultManager._SaveTestResultToDb(NewProtocol("SN-29", #12/16/2026 08:00#, 61029)))
        ' A case without steps is stored too.
        Dim q As New TestProtocol
        q._SetTestProtocol(61029, "SN-29b", 11, #12/16/2026 08:00#, "", "", _TestMode.FT)
        ' A case row added by hand, with no steps, in the column order protocol id, description
        ' id, result, case id.
        q.TestcaseResults.Rows.Add(q.TestProtocolId, "901", "0", q.TestProtocolId & "0")
        Assert.True(dm._TestResultManager._SaveTestResultToDb(q))
        Assert.Equal(1, CInt(dm._SelectSingleValue("COUNT(*)", "TestcaseResult", "TestProtId='" & q.TestProtocolId & "'")))
    End Sub

    <Fact>
    Sub SaveWithFileFallback()
        ' Ticks make the serial, and so the file name, new on every run.
        Dim serial = "SN-30-" & Now.Ticks
        Dim p = NewProtocol(serial, #12/16/2026 08:00#, 61030)
        ' With the server down the whole protocol goes to a file.
        Assert.True(NewDataManager(DownConStr)._TestResultManager._SaveTestResult(p, False))
        ' The fallback file is named from the order number and serial plus the suffix "_1_0",
        ' directly in SaveDir.
        Dim saved As TestProtocol = New ObjectSerializer().Load(SaveDir & "61030_" & serial & "_1_0.OBJ")
        Assert.Equal({p.TestProtocolId, serial}, {saved.TestProtocolId, saved.SerialNr})
        Assert.Equal(_ResultValue.LedError, saved.Result)
        Assert.Equal("Spannung", saved.TeststepResults.Rows(0)("TeststepDesc"))
        Dim dm = NewDataManager()
        ' With the server up and the second argument True, the protocol is written to the
        ' database.
        Assert.True(dm._TestResultManager._SaveTestResult(p, True))
        ' A copy of the file exists under the Files subfolder.
        Assert.True(File.Exists(SaveDir & "Files\61030_" & serial & "_1_0.OBJ"))
        ' No second file with suffix "_1_1" appears.
        Assert.False(File.Exists(SaveDir & "61030_" & serial & "_1_1.OBJ"))
        ' The two cases are stored once, not twice.
        Assert.Equal(2, CInt(dm._SelectSingleValue("COUNT(*)", "TestcaseResult", "TestProtId='" & p.TestProtocolId & "'")))
        ' Saving to a file that holds an object replaces it.
        Dim serializer As New ObjectSerializer
        serializer.Save("alt", SaveDir & serial & ".OBJ")
        serializer.Save("neu", SaveDir & serial & ".OBJ")
        Assert.Equal("neu", serializer.Load(SaveDir & serial & ".OBJ"))
    End Sub

    <Fact>
    Sub ReadProtocolsNewestByRealTime()
        Dim trm = NewDataManager()._TestResultManager
        Dim dec = NewProtocol("SN-31", #12/16/2026 08:00#, 61031)
        ' January 2027 is later than December 2026 in real time, though "1/2" sorts before "12/16"
        ' as text. The test checks that the real date wins.
        Dim jan = NewProtocol("SN-31", #1/2/2027 07:00#, 61031)
        ' This HFT protocol lies between the other two but must be ignored by the FT queries.
        Dim hft = NewProtocol("SN-31", #12/20/2026 07:00#, 61031, _TestMode.HFT)
        For Each p In {dec, jan, hft}
            Assert.True(trm._SaveTestResultToDb(p))
        Next
        ' The newest protocol by start time is looked up for a serial and one test mode.
        Dim newest = trm._GetTestProtocol("SN-31", _TestMode.FT)
        Assert.Equal(jan.TestProtocolId, newest.TestProtocolId)
        ' The stop time is start plus two minutes, as set in NewProtocol.
        Assert.Equal({#1/2/2027 07:00#, #1/2/2027 07:02#}, {newest.StartTime, newest.StopTime})
        Assert.Equal({"C-SN-31", "00-1A-2B-00-00-01", "61031", "11"}, {newest.CustomSerialNr, newest.MacId, newest.OrderNr.ToString(), newest.TestCabinetNr.ToString()})
        Assert.Equal(_ResultValue.LedError, newest.Result)
        ' The test mode comes back in MaterialType.
        Assert.Equal(_TestMode.FT, newest.MaterialType)
        ' An unknown serial gives Nothing rather than an empty protocol.
        Assert.Null(trm._GetTestProtocol("SN-39", _TestMode.FT))
        ' Listing by order number returns FT protocols newest first; the HFT one is left out.
        Assert.Equal({jan.TestProtocolId, dec.TestProtocolId}, trm._GetTestProtocols("61031", _TestMode.FT).Rows.Cast(Of DataRow).Select(Function(r) r("TestProtId").ToString()))
        Assert.True(trm._TestDataInserted("61031"))
        Assert.False(trm._TestDataInserted("61039"))
    End Sub

    <Fact>
    Sub ResultReports()
        Dim dm = NewDataManager()
        Dim trm = dm._TestResultManager
        dm._Insert("SapOrder", Row("OrderNr", 61032, "ArtNr", "A-632", "Amount", 5, "Location", "Werk R"))
        dm._Insert("SapOrder", Row("OrderNr", 61033, "ArtNr", "A-633", "Amount", 6, "Location", "Werk S"))
        ' The protocol id is "R" plus the start day plus the cabinet, so 11/3 on cabinet 21 gives
        ' "R321".
        Dim add = Sub(order As Integer, cabinet As Short, mode As Integer, start As DateTime) trm._AddTestProtocol("R" & start.Day & cabinet, order, "SN-32", cabinet, start, start.AddMinutes(1), _ResultValue.Ok, "", "", mode)
        add(61032, 21, 0, #11/3/2026 08:00#)
        add(61032, 21, 1, #11/4/2026 08:00#)
        add(61032, 22, 2, #11/5/2026 08:00#)
        add(61033, 21, 1, #11/6/2026 08:00#)
        Dim labels = Function(dt As DataTable) dt.Rows.Cast(Of DataRow).Select(Function(r) r("ModulTyp").ToString()).ToArray()
        ' Location "Werk R" selects only order 61032, in start order. Modes 0, 1 and 2 appear as
        ' HFT-EINSTUFIG, FT and HFT-ZWEISTUFIG.
        Assert.Equal({"HFT-EINSTUFIG", "FT", "HFT-ZWEISTUFIG"}, labels(trm._GetTestResult("Werk R", "", "", #11/1/2026#, #11/30/2026#)))
        ' A from-day of 11/4 drops the 11/3 protocol.
        Assert.Equal({"FT", "HFT-ZWEISTUFIG"}, labels(trm._GetTestResult("Werk R", "", "", #11/4/2026#, #11/30/2026#)))
        ' Filtering by cabinet "21" spans both orders.
        Assert.Equal({"HFT-EINSTUFIG", "FT", "FT"}, labels(trm._GetTestResult("", "21", "", #11/1/2026#, #11/30/2026#)))
        Dim byOrder = trm._GetTestResult("", "", "61033", #11/1/2026#, #11/30/2026#)
        ' The first five columns are protocol id, order number, article number, mode label and
        ' order amount.
        Assert.Equal(New Object() {"R621", 61033, "A-633", "FT", 6}, byOrder.Rows(0).ItemArray.Take(5).ToArray())
        ' The until day is included whole, so a report of one day holds what was started after midnight.
        add(61033, 23, 1, #12/2/2026 09:00#)
        Assert.Equal(1, trm._GetTestResult("Werk S", "", "", #12/2/2026#, #12/2/2026#).Rows.Count)
        ' The month overload filters by cabinet, month and year, so the December protocol on
        ' cabinet 23 is not counted.
        Assert.Equal({"R321", "R421", "R621"}, trm._GetTestResult("21", 11, 2026).Rows.Cast(Of DataRow).Select(Function(r) r("TestProtId").ToString()))
        Assert.Equal(1, trm._GetTestResult("22", 11, 2026).Rows.Count)
        Assert.Empty(trm._GetTestResult("21", 10, 2026).Rows)
    End Sub

    <Fact>
    Sub SingleRows()
        Dim dm = NewDataManager()
        Dim trm = dm._TestResultManager
        ' The arguments are id, order, serial (empty here), cabinet, start, stop, result, custom
        ' serial, MAC and mode.
        Assert.True(trm._AddTestProtocol("P-33", 61034, "", 13, #12/16/2026 08:00#, #12/16/2026 08:01#, _ResultValue.ContactError, "C-33", "mac", _TestMode.HFT))
        ' An empty serial number stores the order number.
        Assert.Equal("61034", dm._SelectSingleValue("SerialNr", "TestProtocol", "TestProtId='P-33'"))
        Assert.True(trm._AddTestcase("P-33-0", "P-33", "905", _ResultValue.ContactError))
        Assert.True(trm._AddTeststep("P-33-0", "906", "1,5", "1", "2", "V", _ResultValue.Ok, _DataType._Double))
        ' The case keeps ContactError, stored as 4, after a passing step is added.
        Assert.Equal(4, dm._SelectSingleValue("Result", "TestcaseResult", "TestcaseId='P-33-0'"))
        Assert.Equal("1", dm._SelectSingleValue("MustValueMin", "TeststepResult", "TestcaseId='P-33-0'"))
    End Sub

    <Fact>
    Sub CaseAndStepDescriptions()
        Dim trm = NewDataManager()._TestResultManager
        Assert.True(trm._AddTestcaseDesc(3401UL, "Funktionstest"))
        Assert.Equal("3401", trm._GetTestcaseDescId("Funktionstest"))
        ' An unknown case description gives an empty string and is not created.
        Assert.Equal("", trm._GetTestcaseDescId("Unbekannt"))
        Assert.True(trm._AddTeststepDesc(3402UL, "Messung 1"))
        Assert.Equal("3402", trm._GetTeststepDescId("Messung 1"))
    End Sub

    <Fact>
    Sub KnownDescriptionsAreNotAddedAgain()
        Dim trm = NewDataManager()._TestResultManager
        trm._AddTestcaseDesc(3411UL, "Fall A")
        ' A known id is refused even with a new text.
        Assert.False(trm._AddTestcaseDesc(3411UL, "Fall B"))
        ' A known text is refused even with a new id.
        Assert.False(trm._AddTestcaseDesc(3412UL, "Fall A"))
        trm._AddTeststepDesc(3413UL, "Schritt A")
        Assert.False(trm._AddTeststepDesc(3413UL, "Schritt B"))
        Assert.False(trm._AddTeststepDesc(3414UL, "Schritt A"))
        ' Unlike case descriptions, an unknown step description is created on lookup, with the
        ' IdCreator id of its text.
        Dim id = trm._GetTeststepDescId("Schritt neu")
        Assert.Equal(IdCreator._CreateID("Schritt neu").ToString(), id)
        Assert.Equal(id, trm._GetTeststepDescId("Schritt neu"))
        ' Repeated lookups store the description only once in the Constant table.
        Assert.Equal(1, CInt(trm._DataManager._SelectSingleValue("COUNT(*)", "Constant", "Description='Schritt neu'")))
    End Sub

End Class
