Imports IxraLio.DataManagement._Enums

Public Class ProcessDataTests

    ''' <summary>
    ''' Every ticket built here has order 51000, type FT, description Kontakt and creator 7; only
    ''' cabinet, status and creation time vary.
    ''' </summary>
    Private Shared Function Ticket(pCabinet As Short, pStatus As _ServiceTicketState, pCreate As DateTime) As ServiceTicket
        Return New ServiceTicket With {.SapOrderNr = 51000, .MaterialType = _TestMode.FT, .TestCabinetNr = pCabinet,
                                       .ErrorDescription = "Kontakt", .CreatorId = 7, .CreateDate = pCreate, .Status = pStatus}
    End Function

    <Fact>
    Sub ServiceTickets()
        Dim pd = NewDataManager()._ProcessDataManager
        ' _AddServiceTicket answers the new ticket id, which is positive on success.
        Dim id = pd._AddServiceTicket(Ticket(51, _ServiceTicketState.Open, #12/16/2026 08:00#))
        Assert.True(id > 0)
        ' The Hashtable gives the columns to set on the ticket with that id.
        Assert.True(pd._ChangeServiceTicket(id, Row("Cause", "Stecker")))
        ' This form filters by status, creation day and cabinet; Status reads back as the German
        ' text Offen.
        Dim dt = pd._GetServiceTickets(_ServiceTicketState.Open, #12/16/2026#, 51)
        Assert.Equal(id, dt.Rows(0)("TicketId"))
        Assert.Equal("Stecker", dt.Rows(0)("Cause"))
        Assert.Equal("Offen", dt.Rows(0)("Status"))
        ' This form takes a range of days, here from the day before to the day after.
        Assert.Equal(id, pd._GetServiceTickets(_ServiceTicketState.Open, #12/15/2026#, #12/17/2026#, 51).Rows(0)("TicketId"))
    End Sub

    <Fact>
    Sub ServiceTicketFilters()
        Dim pd = NewDataManager()._ProcessDataManager
        ' The main tickets fall on one day: two open and one closed on cabinet 52 (a different
        ' cabinet for open2), plus a late-evening ticket six days earlier.
        Dim open1 = pd._AddServiceTicket(Ticket(52, _ServiceTicketState.Open, #10/16/2026 08:00#))
        Dim closed = pd._AddServiceTicket(Ticket(52, _ServiceTicketState.Closed, #10/16/2026 09:00#))
        Dim open2 = pd._AddServiceTicket(Ticket(53, _ServiceTicketState.Open, #10/16/2026 10:00#))
        Dim early = pd._AddServiceTicket(Ticket(52, _ServiceTicketState.Open, #10/10/2026 23:00#))
        ' The ids are sorted so the checks do not depend on row order.
        Dim ids = Function(dt As DataTable) dt.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("TicketId"))).OrderBy(Function(i) i).ToArray()
        Assert.Equal({open1}, ids(pd._GetServiceTickets(_ServiceTicketState.Open, #10/16/2026#, 52)))
        Assert.Equal({closed}, ids(pd._GetServiceTickets(_ServiceTicketState.Closed, #10/16/2026#, 52)))
        ' Without a cabinet, the filter covers every cabinet.
        Assert.Equal({open1, open2}, ids(pd._GetServiceTickets(_ServiceTicketState.Open, #10/16/2026#)))
        ' The range includes both end days. The late-evening ticket counts for its own day, so a
        ' range that starts one day later, in the next line, drops it.
        Assert.Equal({open1, early}, ids(pd._GetServiceTickets(_ServiceTicketState.Open, #10/10/2026#, #10/16/2026#, 52)))
        Assert.Equal({open1}, ids(pd._GetServiceTickets(_ServiceTicketState.Open, #10/11/2026#, #10/16/2026#, 52)))
        ' A range that ends the day before the main tickets holds only the early one.
        Assert.Equal({early}, ids(pd._GetServiceTickets(_ServiceTicketState.Open, #10/1/2026#, #10/15/2026#)))
    End Sub

    <Fact>
    Sub UnknownTicketIsReported()
        Dim pd = NewDataManager()._ProcessDataManager
        ' An unknown id gives False here, and each station-side string method gives a non-empty
        ' message.
        Assert.False(pd._ChangeServiceTicket(999999, Row("Cause", "x")))
        Assert.NotEmpty(pd.sendeBearbeitungsTicket("999999", "2026-12-16 09:00:00", "8", "In Bearbeitung"))
        Assert.NotEmpty(pd.sendeAbschliessenTicket("999999", "a", "b", "2026-12-16 09:00:00", "8", "Geschlossen", "3"))
        Assert.NotEmpty(pd.wartungAbschliessen("x", "2026-12-16 09:00:00", "999999"))
    End Sub

    <Fact>
    Sub StationTicketWorkflow()
        Dim dm = NewDataManager()
        Dim pd = dm._ProcessDataManager
        ' All arguments are strings. The fourth is the cabinet that getTickets filters by, and the
        ' last is the site that _GetServiceTicketUebersicht filters by; the call answers the new
        ' ticket id.
        Dim id = pd.setServiceTicket("7", "LED defekt", "2026-12-16 08:00:00", "61", "51001", "1", "Werk A")
        ' The columns come back with German names, and the third filter is left empty here.
        Dim open = pd.getTickets("61", "Offen", "")
        Assert.Equal(id, open.Rows(0)("TicketId"))
        Assert.Equal({"LED defekt", "51001", "1"}, {open.Rows(0)("Fehlerbeschreibung"), open.Rows(0)("AuftragNr").ToString(), open.Rows(0)("ModulTyp").ToString()})
        ' Setting In Bearbeitung takes the ticket off the Offen list and records the given time as
        ' BearbeitungVon.
        Assert.Equal("", pd.sendeBearbeitungsTicket(id, "2026-12-16 09:00:00", "8", "In Bearbeitung"))
        Assert.Empty(pd.getTickets("61", "Offen", "").Rows)
        Assert.Equal(#12/16/2026 09:00#, pd.getTickets("61", "In Bearbeitung", "").Rows(0)("BearbeitungVon"))
        ' Closing stores cause, action, operator, end time and error code, which come back typed
        ' even though they were passed as strings.
        Assert.Equal("", pd.sendeAbschliessenTicket(id, "Kabel", "getauscht", "2026-12-16 10:00:00", "8", "Geschlossen", "3"))
        Dim row = dm._Select(New String() {"Cause", "Action", "OperatorId", "ServiceEnd", "ErrorCode"}, "ServiceTicket", "TicketId=" & id, Nothing).Rows(0)
        Assert.Equal(New Object() {"Kabel", "getauscht", 8, #12/16/2026 10:00#, 3}, row.ItemArray)
    End Sub

    <Fact>
    Sub ServiceTicketReport()
        Dim pd = NewDataManager()._ProcessDataManager
        ' The overview is expected to show A-519, which only this SapOrder row holds.
        pd._DataManager._Insert("SapOrder", Row("OrderNr", 51900, "ArtNr", "A-519"))
        ' The fourth ticket is later reached as id + 3, so the test relies on consecutive ticket
        ' ids.
        Dim id = pd.setServiceTicket("7", "Fehler U", "2026-09-05 08:00:00", "62", "51900", "1", "Werk U")
        pd.setServiceTicket("7", "Fehler V", "2026-09-05 08:00:00", "62", "51900", "1", "Werk V")
        pd.setServiceTicket("7", "Fehler alt", "2026-08-01 08:00:00", "62", "51900", "1", "Werk U")
        pd.setServiceTicket("7", "Fehler bearbeitet", "2026-09-06 08:00:00", "62", "51900", "1", "Werk U")
        pd.sendeBearbeitungsTicket(id + 3, "2026-09-06 09:00:00", "8", "In Bearbeitung")
        ' Filtering by Offen, a start day and Werk U leaves one row: the Werk V ticket, the older
        ' ticket and the one moved to In Bearbeitung all drop out.
        Dim dt = pd._GetServiceTicketUebersicht("Offen", "2026-09-01", "Werk U")
        Assert.Equal(1, dt.Rows.Count)
        ' The first four columns are cabinet, order, article and description.
        Assert.Equal(New Object() {62, 51900, "A-519", "Fehler U"}, dt.Rows(0).ItemArray.Take(4).ToArray())
        ' Empty status and date strings remove those filters, leaving all three Werk U tickets.
        Assert.Equal(3, pd._GetServiceTicketUebersicht("", "", "Werk U").Rows.Count)
        pd.sendeAbschliessenTicket(id + 3, "Kabel", "getauscht", "2026-09-06 11:00:00", "8", "Geschlossen", "3")
        ' BearbeitungBis carries the close time given to sendeAbschliessenTicket.
        Assert.Equal(#9/6/2026 11:00#, pd._GetServiceTicketUebersicht("Geschlossen", "2026-09-06", "Werk U").Rows(0)("BearbeitungBis"))
    End Sub

    <Fact>
    Sub TransitTime()
        Dim pd = NewDataManager()._ProcessDataManager
        ' The entry time is kept to the second.
        Assert.True(pd._AddTransitTime("Label", 51002, #12/16/2026 09:05:03#))
        Assert.Equal(#12/16/2026 09:05:03#, pd._DataManager._SelectSingleValue("EntryTime", "TransitTime", "OrderNr=51002 AND Station='Label'"))
    End Sub

    <Fact>
    Sub RepairProtocol()
        Dim pd = NewDataManager()._ProcessDataManager
        Assert.True(pd._AddRepairProtocol("SN-2100", #12/16/2026 14:00#, "Rep", "Kondensator", 7))
        Dim row = pd._DataManager._Select(New String() {"CreateDate", "Station", "Description", "UserId"}, "RepairProtocol", "SerialNr='SN-2100'", Nothing).Rows(0)
        ' CreateDate comes back as the day alone; the hour that was passed in is not kept.
        Assert.Equal(New Object() {#12/16/2026#, "Rep", "Kondensator", 7}, row.ItemArray)
    End Sub

    <Fact>
    Sub ProductsAndSerialNumbers()
        Dim pd = NewDataManager()._ProcessDataManager
        ' States are stored as numbers: FtTestOk reads back as 24.
        Assert.True(pd._InsertProduct(52200, "SN-2201", _ProductState.FtTestOk))
        Assert.True(pd._InsertProduct(52200, "SN-2202", _ProductState.Initial))
        ' A product on another order must not count toward 52200.
        pd._InsertProduct(52201, "SN-2203", _ProductState.Initial)
        Dim dt = pd._GetSerialNr(52200)
        Assert.Equal(2, dt.Rows.Count)
        Assert.Equal(24, dt.Select("SerialNr='SN-2201'")(0)("State"))
        Assert.Equal(2, pd._GetSerialNrCount(52200))
        Assert.Equal(52200, pd._GetOrderBySerialNr("SN-2201"))
        ' An unknown serial number gives order 0, not Nothing.
        Assert.Equal(0, pd._GetOrderBySerialNr("SN-2209"))
        Assert.True(pd._CheckSerialNr(52200, "SN-2201"))
        ' The one-argument form only needs the serial number to exist on some order; the
        ' two-argument form also needs the order to match, as SerialNumberOfAnotherOrder shows.
        Assert.True(pd._CheckSerialNr("SN-2203"))
        Assert.False(pd._CheckSerialNr("SN-2209"))
    End Sub

    <Fact>
    Sub SerialNumberOfAnotherOrder()
        Dim pd = NewDataManager()._ProcessDataManager
        pd._InsertProduct(52210, "SN-2211", _ProductState.Initial)
        Assert.False(pd._CheckSerialNr(52211, "SN-2211"))
    End Sub

    <Fact>
    Sub ProductStateAndInfo()
        Dim pd = NewDataManager()._ProcessDataManager
        pd._InsertProduct(52300, "SN-2301", _ProductState.Initial)
        Dim state = Function() pd._DataManager._SelectSingleValue("State", "Product", "SerialNr='SN-2301'")
        ' FtLabelled reads back as 30 and FtPacked as 31.
        Assert.True(pd._UpdateProductState("SN-2301", _ProductState.FtLabelled))
        Assert.Equal(30, state())
        Assert.True(pd._UpdateFactoryCode("SN-2301", "F2"))
        Assert.Equal("F2", pd._GetProductInfo("SN-2301").FactoryCode)
        ' Factory code and state are set in one call.
        Assert.True(pd._UpdateProductInfo("SN-2301", "F3", _ProductState.FtPacked))
        Assert.Equal(31, state())
        Dim info = pd._GetProductInfo("SN-2301")
        Assert.Equal({"F3", "SN-2301", "52300"}, {info.FactoryCode, info.SerialNr, info.OrderNr.ToString()})
        ' DateOfCreate is accepted anywhere within five minutes of now.
        Assert.InRange(info.DateOfCreate, Now.AddMinutes(-5), Now.AddMinutes(5))
        Assert.Null(pd._GetProductInfo("SN-2309"))
    End Sub

    <Fact>
    Sub ProductUpdatesThatReachNoRow()
        Dim pd = NewDataManager()._ProcessDataManager
        ' An empty serial number answers False without recording an error, while an unknown one
        ' records an error.
        Assert.False(pd._UpdateProductState("", _ProductState.FtLabelled))
        Assert.Equal("", pd._GetError().DevErrText)
        Assert.False(pd._UpdateProductState("SN-2309", _ProductState.FtLabelled))
        Assert.NotEmpty(pd._GetError().DevErrText)
    End Sub

    <Fact>
    Sub MacIds()
        Dim dm = NewDataManager()
        Dim pd = dm._ProcessDataManager
        ' The fourth value is LastIssue and the fifth gives the first three bytes of each id. The
        ' next suffix is LastIssue plus one with carry, so 00-00-FF becomes 00-01-00.
        dm._Insert("INSERT INTO MacId VALUES ('OPP', '00-00-00', 'FF-FF-FF', '00-00-FF', '00-1A-2B')")
        ' The answer is six hex byte strings: the three fixed bytes, then the new suffix.
        Assert.Equal({"00", "1A", "2B", "00", "01", "00"}, pd._GetMacId())
        Assert.Equal("00-01-00", dm._SelectSingleValue("LastIssue", "MacId", "Location='OPP'"))
        ' Without a separator the bytes are joined directly, and the suffix moves on to 00-01-01.
        Assert.Equal("001A2B000101", pd._GetMacIdAsString())
        ' An id that is put back is issued again by the next call before a new suffix is taken.
        pd._PutBackMacId("001A2B000101")
        Assert.Equal("001A2B000101", pd._GetMacIdAsString())
        Dim macId = pd._GetMacId()
        Assert.Equal("02", macId(5))
        ' The array form behaves the same: the id comes back unchanged and LastIssue stays at
        ' 00-01-02.
        pd._PutBackMacId(macId)
        Assert.Equal(macId, pd._GetMacId())
        Assert.Equal("00-01-02", dm._SelectSingleValue("LastIssue", "MacId", "Location='OPP'"))
    End Sub

    <Fact>
    Sub MacIdSeparatorsAndReturns()
        Dim dm = NewDataManager()
        Dim pd = dm._ProcessDataManager
        dm._Insert("INSERT INTO MacId VALUES ('STOL', '00-00-00', '00-FF-FF', '00-0A-FE', '02-00-00')")
        ' The separator joins the bytes and the hex comes out in lower case. 00-0A-FE plus one is
        ' 00-0A-FF, and the next call carries over to 00-0B-00.
        Assert.Equal("02-00-00-00-0a-ff", pd._GetMacIdAsString(_Location.STOL, "-"))
        Assert.Equal("02:00:00:00:0b:00", pd._GetMacIdAsString(_Location.STOL, ":"))
        ' Not issued by this instance: ignored.
        NewDataManager()._ProcessDataManager._PutBackMacId("02-00-00-00-0b-00", _Location.STOL)
        ' 0b-07 was never issued, so it is ignored as well, and the pool holds nothing for STOL.
        pd._PutBackMacId("02-00-00-00-0b-07", _Location.STOL)
        Assert.Null(dm._SelectSingleValue("MacId", "MacIdPool", "Location='STOL'"))
        ' 0b-00, issued by pd, is accepted: it is issued first, then issuing resumes after
        ' LastIssue with 0b-01.
        pd._PutBackMacId("02-00-00-00-0b-00", _Location.STOL)
        Assert.Equal("020000000b00", pd._GetMacIdAsString(_Location.STOL))
        Assert.Equal("020000000b01", pd._GetMacIdAsString(_Location.STOL))
        Assert.Equal("00-0B-01", dm._SelectSingleValue("LastIssue", "MacId", "Location='STOL'"))
    End Sub

    <Fact>
    Sub MacIdsOfTwoThreadsAndAUsedUpRange()
        Dim dm = NewDataManager()
        ' Hex 32 is 50, so from LastIssue 00-00-00 the suffixes 01 through 32 remain.
        dm._Insert("INSERT INTO MacId VALUES ('STOD', '00-00-00', '00-00-32', '00-00-00', '02-00-01')")
        Dim ids As New Concurrent.ConcurrentBag(Of String)
        Dim draw = Sub()
                       ' Each thread has its own DataManager, so the two threads meet only in the
                       ' database.
                       Dim pd = NewDataManager()._ProcessDataManager
                       For i As Integer = 1 To 25
                           ids.Add(pd._GetMacIdAsString(_Location.STOD))
                       Next
                   End Sub
        Dim threads = {New Threading.Thread(draw), New Threading.Thread(draw)}
        For Each t In threads : t.Start() : Next
        For Each t In threads : t.Join() : Next
        ' The range holds 50 ids: each is issued once, then none is left.
        Assert.Equal(50, ids.Distinct().Count())
        ' Once the range is used up, both forms answer Nothing.
        Assert.Null(dm._ProcessDataManager._GetMacId(_Location.STOD))
        Assert.Null(dm._ProcessDataManager._GetMacIdAsString(_Location.STOD))
    End Sub

    <Fact>
    Sub TestCabinetsAndOrders()
        Dim dm = NewDataManager()
        Dim pd = dm._ProcessDataManager
        dm._Insert("INSERT INTO TestCabinet (TestCabinetNr, Name, Factory) VALUES (72, 'PS 72', 'Werk P'), (71, 'PS 71', 'Werk P')")
        ' 71 must come before 72 even though it was written second; rows of other tests may sit
        ' between them.
        Dim cabinets = pd.getPruefgeraete().Cast(Of Integer).ToList()
        Assert.InRange(cabinets.IndexOf(71), 0, cabinets.IndexOf(72) - 1)
        ' 52500 has both a TestProtocol and a SapOrder row, while 52501 has neither.
        dm._Insert("TestProtocol", Row("TestProtId", "P-525", "OrderNr", 52500))
        dm._Insert("SapOrder", Row("OrderNr", 52500, "ArtNr", "1234567"))
        Assert.True(pd.auftragsNrInDBvorhanden(52500))
        Assert.False(pd.auftragsNrInDBvorhanden(52501))
        ' The article number stored as a string comes back as an Integer, and an unknown order
        ' gives 0.
        Assert.Equal(1234567, pd.getArtikelNrZuAuftragsNr(52500))
        Assert.Equal(0, pd.getArtikelNrZuAuftragsNr(52501))
    End Sub

    <Fact>
    Sub ErrorCatalogue()
        Dim dm = NewDataManager()
        Dim pd = dm._ProcessDataManager
        dm._Insert("INSERT INTO ErrorCategory (CatId, Description) VALUES (31, 'Bestueckung'), (32, 'Loetung')")
        dm._Insert("INSERT INTO ErrorCodes (ErrorId, ErrorText, CatId) VALUES (3101, 'Bauteil fehlt', 31), (3102, 'Bauteil verdreht', 31), (3201, 'Kurzschluss', 32)")
        Assert.Equal("Loetung", pd.GetErrorCategory().Select("CatId=32")(0)("Description"))
        ' The category id is passed as a string.
        Assert.Equal({3101, 3102}, pd.GetErrorCodes("31").Rows.Cast(Of DataRow).Select(Function(r) CInt(r("ErrorId"))).OrderBy(Function(i) i))
        ' The lookups by text answer the id as a string.
        Assert.Equal("31", pd.GetErrorCategoryId("Bestueckung"))
        Assert.Equal("3102", pd.getErrorCodeId("Bauteil verdreht"))
    End Sub

    <Fact>
    Sub CabinetMaintenance()
        Dim dm = NewDataManager()
        Dim pd = dm._ProcessDataManager
        ' The maintenance ticket starts directly in status In Bearbeitung, and the call answers
        ' its id.
        Dim id = pd.wartungEintragen("8", "Luefter", "2026-12-16 07:00:00", "73")
        Assert.Equal("In Bearbeitung", pd.getTickets("73", "In Bearbeitung", "").Rows(0)("Status"))
        ' Closing replaces ErrorDescription with the given text.
        Assert.Equal("", pd.wartungAbschliessen("Luefter getauscht", "2026-12-16 08:00:00", id))
        Dim row = dm._Select(New String() {"ErrorDescription", "OrderNr", "ServiceBegin", "ServiceEnd", "TestCabinetNr", "OperatorId", "Status", "ServiceArt"},
                             "ServiceTicket", "TicketId=" & id, Nothing).Rows(0)
        ' The row shows order 8888888, cabinet 73, operator 8, status Geschlossen and ServiceArt
        ' 1, with both times as passed in.
        Assert.Equal(New Object() {"Luefter getauscht", 8888888, #12/16/2026 07:00#, #12/16/2026 08:00#, 73, 8, "Geschlossen", 1}, row.ItemArray)
    End Sub

End Class
