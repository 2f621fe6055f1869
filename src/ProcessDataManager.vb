Imports IxraLio.Base
Imports IxraLio.Db
Imports IxraLio.DataManagement._Enums


Public Class ProcessDataManager
    Inherits Base.BaseObject

    '----------------------------------------------------------------------------
    '   PRIVATE DB-TABELLENNAMEN
    '----------------------------------------------------------------------------
    Private Const TAB_MACID As String = "MacId"
    Private Const TAB_MACID_POOL As String = "MacIdPool"
    Private Const TAB_PRODUCT As String = "Product"
    Private Const TAB_SERVICETICKET As String = "ServiceTicket"
    Private Const TAB_TRANSITTIME As String = "TransitTime"
    Private Const TAB_REPAIRPROTOCOL As String = "RepairProtocol"
    Private Const TAB_ERRORCATEGORY As String = "ErrorCategory"
    Private Const TAB_ERRORCODES As String = "ErrorCodes"
    Private Const TAB_SAPORDER As String = "SapOrder"


#Region ":: LOKALE VARIABLEN"
    ' Statustexte für die Spalte Status des Servicetickets
    Private ServiceTicketStateText() As Object = {"Offen", "In Bearbeitung", "Geschlossen"}

    Public _DataManager As DataManager = Nothing

    Private mDb As DbDataManager = Nothing

    ''' <summary>
    ''' Holds the ids issued by this instance, in dash-separated form. _PutBackMacId accepts only
    ''' ids listed here. The list lives in memory only, so an id issued by another instance cannot
    ''' be returned through this one.
    ''' </summary>
    Private mIssuedMacId As ArrayList = New ArrayList()

    ' Taken by _CreateMacId of every instance in this process while it reads and moves the pool
    ' and the range.
    Private Shared ReadOnly mMacIdLock As New Object


#End Region ' LOKALE VARIABLEN

    ' Konstruktor
    Sub New(ByVal pDbAccessObjRef As DbDataManager, ByVal pDataManager As DataManager)
        ' Every query goes through this reference, so passing Nothing makes every later call
        ' throw.
        Me.mDb = pDbAccessObjRef
        Me._DataManager = pDataManager
    End Sub

    ''' <summary>
    ''' Maskiert einen Textwert für die Verwendung in einer SQL-Bedingung
    ''' </summary>
    ''' <param name="pValue">Zu maskierender Wert</param>
    ''' <returns>Maskierter Wert</returns>
    Private Shared Function EscapeSqlText(pValue As String) As String
        If pValue Is Nothing Then
            Return pValue
        End If
        ' Doubles backslashes and single quotes so the value stays a single literal inside '...';
        ' for example "O'Neil" becomes "O''Neil". Nothing is returned unchanged.
        Return pValue.Replace("\", "\\").Replace("'", "''")
    End Function

#Region "SERVICETICKET"

    ''' <summary>
    ''' Anlegen eines serviceTickets
    ''' </summary>
    ''' <param name="pServiceTicket">ServiceTicket object</param>
    ''' <returns>ID of Ticket or 0 on error/exception</returns>
    Public Function _AddServiceTicket(pServiceTicket As ServiceTicket) As Integer
        Dim ticketid As Integer = 0

        Dim serviceTicketData As New Hashtable()
        serviceTicketData("OrderNr") = pServiceTicket.SapOrderNr
        serviceTicketData("MaterialType") = pServiceTicket.MaterialType
        serviceTicketData("TestCabinetNr") = pServiceTicket.TestCabinetNr
        serviceTicketData("ErrorDescription") = pServiceTicket.ErrorDescription
        serviceTicketData("CreatorId") = pServiceTicket.CreatorId
        serviceTicketData("CreateDate") = pServiceTicket.CreateDate
        ' Stored as text, not as the enum number; see ServiceTicketStateText.
        serviceTicketData("Status") = Me.ServiceTicketStateText(CShort(pServiceTicket.Status))
        serviceTicketData("ServiceBegin") = pServiceTicket.ServiceBegin
        serviceTicketData("ServiceEnd") = pServiceTicket.ServiceEnd
        serviceTicketData("Cause") = pServiceTicket.Cause
        serviceTicketData("Action") = pServiceTicket.Action
        serviceTicketData("ErrorCode") = pServiceTicket.ErrorCode

        Dim tmpSuccess As Integer = Me.mDb._DbInsertWithGetLastId(TAB_SERVICETICKET, serviceTicketData)
        ' LastInsertID is read only after a reported single-row insert; otherwise the caller gets
        ' 0.
        If tmpSuccess = 1 Then
            ticketid = Me.mDb.LastInsertID
        End If

        Return ticketid
    End Function


    ''' <summary>
    ''' Bearbeitung eines Servicetickets
    ''' </summary>
    ''' <param name="pTicketId">ID des Tickets</param>
    ''' <param name="pServiceTicketData">Hashtable mit den zu ändernden Daten</param>
    ''' <returns>Erfolg/Misserfolg der Operation</returns>
    Public Function _ChangeServiceTicket(pTicketId As Integer, pServiceTicketData As System.Collections.Hashtable) As Boolean

        Dim functionReturnValue As Boolean = False

        Dim whereClause As String = "TicketId=" & pTicketId
        Dim dbReturnValue As Integer = Me.mDb._DbUpdate(TAB_SERVICETICKET, pServiceTicketData, whereClause)
        ' Success only when exactly one row changed. Zero rows (unknown TicketId) and several rows
        ' both give False. The keys of pServiceTicketData are used as column names.
        If dbReturnValue = 1 Then
            functionReturnValue = True
        End If

        Return functionReturnValue
    End Function

    ''' <summary>
    '''     _GetServiceticket
    ''' Returns a list of service tickets for a cabinet at a certain date
    ''' </summary>
    ''' <param name="pServiceTicketState">The state of the service ticket requested</param>
    ''' <param name="pDate">Date for Service Tickets</param>
    ''' <param name="pTestCabinetNr">No. of Cabinet in question</param>
    ''' <returns>Datatable with the service tickets of that cabinet</returns>
    Public Function _GetServiceTickets(pServiceTicketState As IxraLio.DataManagement._Enums._ServiceTicketState, _
                                       pDate As DateTime, Optional ByVal pTestCabinetNr As Integer = 0) As DataTable

        Dim functionReturnValue As DataTable = Nothing
        Dim TabellenFeldnamen() As String
        Dim whereClause As String = String.Empty

        ' 0 means no cabinet filter.
        If pTestCabinetNr <> 0 Then
            whereClause &= "TestCabinetNr=" & pTestCabinetNr
        End If
        If Not String.IsNullOrEmpty(CShort(pServiceTicketState)) Then
            If Not String.IsNullOrEmpty(whereClause) Then
                whereClause &= " AND "
            End If
            whereClause &= "Status='" & ServiceTicketStateText(CShort(pServiceTicketState)) & "'"
        End If
        ' The date condition is always added, so it needs a joining AND when an earlier filter
        ' exists.
        If Not String.IsNullOrEmpty(whereClause) Then
            whereClause &= " AND "
        End If

        ' The date is written as Year.Month.Day without zero padding, so month 3 appears as "3".
        ' DATE() drops the time part, so every ticket created that day matches.
        whereClause &= "DATE(CreateDate)='" & pDate.Year.ToString() & "." & pDate.Month.ToString() & "." & pDate.Day.ToString() & "'"

        TabellenFeldnamen = New String() {"*"}
        functionReturnValue = Me.mDb._DbSelect(True, TabellenFeldnamen, TAB_SERVICETICKET, whereClause, Nothing)

        Return functionReturnValue
    End Function

    ''' <summary>
    '''     _GetServiceticket
    ''' Returns a list of service tickets for a cabinet at a certain date
    ''' </summary>
    ''' <param name="pServiceTicketState">The state of the service ticket requested</param>
    ''' <param name="pDateFrom">From Date </param>
    ''' <param name="pDateTo">To Date </param>
    ''' <returns>Datatable with the service tickets of that cabinet</returns>
    Public Function _GetServiceTickets(pServiceTicketState As IxraLio.DataManagement._Enums._ServiceTicketState, _
                                       pDateFrom As DateTime, pDateTo As DateTime, Optional ByVal pTestCabinetNr As Integer = 0) As DataTable

        Dim functionReturnValue As DataTable = Nothing
        Dim TabellenFeldnamen() As String
        Dim whereClause As String = String.Empty

        If pTestCabinetNr <> 0 Then
            whereClause &= "TestCabinetNr=" & pTestCabinetNr
        End If
        If Not String.IsNullOrEmpty(CShort(pServiceTicketState)) Then
            If Not String.IsNullOrEmpty(whereClause) Then
                whereClause &= " AND "
            End If
            whereClause &= "Status='" & ServiceTicketStateText(CShort(pServiceTicketState)) & "'"
        End If
        If Not String.IsNullOrEmpty(whereClause) Then
            whereClause &= " AND "
        End If
        whereClause &= "DATE(CreateDate)>='" & pDateFrom.Year.ToString() & "." & pDateFrom.Month.ToString() & "." & pDateFrom.Day.ToString() & "'"

        whereClause &= " AND DATE(CreateDate)<='" & pDateTo.Year.ToString() & "." & pDateTo.Month.ToString() & "." & pDateTo.Day.ToString() & "'"


        TabellenFeldnamen = New String() {"*"}
        functionReturnValue = Me.mDb._DbSelect(True, TabellenFeldnamen, TAB_SERVICETICKET, whereClause, Nothing)

        Return functionReturnValue
    End Function

#End Region ' SERVICETICKET

#Region "PRODUCT PATH"

    ''' <summary>
    '''     To be used with Insert function, no update functionality
    ''' Only moduls that pass a certain point in an assembly get inserted,
    ''' this information provides also in what way the product passed.
    ''' location insert function makes no sense, but must be in paramters as
    '''    first parameter name inside table is not allowed as column name
    ''' </summary>
    ''' <param name="pStation">Location where this transit has been completed</param>
    ''' <param name="pSapOrderNr">Sap number associated with this  process stop</param>
    ''' <param name="pTimestamp">Timestamp of event. Note: Monary database might differentiate spring/summer time</param>
    ''' <returns>Success of the operation</returns>
    Public Function _AddTransitTime(pStation As String, pSapOrderNr As Integer, pTimestamp As DateTime) As Boolean
        _AddTransitTime = False

        Dim transitTimeData As New Hashtable()
        Dim tmpSuccess As Integer

        transitTimeData("OrderNr") = pSapOrderNr
        transitTimeData("Station") = pStation
        ' Written as "Year.Month.Day Hour:Minute:Second" without zero padding; fractions of a
        ' second are dropped.
        transitTimeData("EntryTime") = pTimestamp.Year.ToString() & "." & pTimestamp.Month.ToString() & "." & pTimestamp.Day.ToString() & " " & _
                                       pTimestamp.Hour & ":" & pTimestamp.Minute & ":" & pTimestamp.Second

        tmpSuccess = Me.mDb._DbInsert(TAB_TRANSITTIME, transitTimeData)
        ' Any affected-row count other than 1 leaves the result False.
        If tmpSuccess = 1 Then
            Return True
        End If

    End Function

#End Region ' PRODUCT PATH

#Region "REPAIR PROTOCOL"
    ''' <summary>
    '''     Repair protocol of any recorded repair. Status of open tickets maybe?
    ''' RepairProtocol cannot be changed from the outside, but information is cumulative
    ''' </summary>
    ''' <param name="pSerialNr">Serial number of modul</param>
    ''' <param name="pCreateDate">Date on which this protocol row has been created</param>
    ''' <param name="pStation">Station where this has been done</param>
    ''' <param name="pDescription">Description for the repair</param>
    ''' <param name="pUserId">User responsible for this repair</param>
    ''' <returns>Success of the operation, true/false</returns>
    Public Function _AddRepairProtocol(pSerialNr As String, pCreateDate As DateTime, pStation As String, _
                                       pDescription As String, pUserId As Integer) As Boolean
        _AddRepairProtocol = False

        Dim repairProtocolData As New Hashtable()
        Dim tmpSuccess As Integer

        repairProtocolData("SerialNr") = pSerialNr
        ' Only the day is stored; the time part of pCreateDate is dropped.
        repairProtocolData("CreateDate") = pCreateDate.Year.ToString() & "." & pCreateDate.Month.ToString() & "." & pCreateDate.Day.ToString()
        repairProtocolData("Station") = pStation
        repairProtocolData("Description") = pDescription
        repairProtocolData("UserId") = pUserId

        tmpSuccess = Me.mDb._DbInsert(TAB_REPAIRPROTOCOL, repairProtocolData)
        If tmpSuccess = 1 Then
            Return True
        End If

    End Function
#End Region ' REPAIR PROTOCOL


#Region "PRODUCT TABELLE"

    ''' <summary>
    ''' Seriennummern zu Auftrag 
    ''' </summary>
    ''' <param name="pOrderNr">Auftrag</param>
    ''' <returns></returns>
    Public Function _GetSerialNr(pOrderNr As Integer) As DataTable
        _GetSerialNr = Nothing
        Dim Where As String = "OrderNr='" & pOrderNr & "'"
        Dim TabellenFeldnamen() As String = {"OrderNr", "SerialNr", "State", "DateOfCreate", "FactoryCode"}
        Dim dtSerialNr As DataTable = Me.mDb._DbSelect(True, TabellenFeldnamen, TAB_PRODUCT, Where, Nothing)
        Return dtSerialNr
    End Function

    ''' <summary>
    ''' Checks for order number and a serial nr to find out, if any data set
    ''' </summary>
    ''' <param name="pSapOrderNr">5 stelliger Auftrag</param>
    ''' <returns></returns>
    Public Function _GetSerialNrCount(pSapOrderNr As Integer) As Integer
        _GetSerialNrCount = 0

        ' Anzahl der Seriennummern aus der Product Datenbank 
        Dim Anzahl As Object = Me.mDb._DbSelectSingleValue("Count(SerialNr)", "Product", "OrderNr = " & pSapOrderNr)

        ' Wandelt den Rückgabewert der Datenbank in einen Int Wert um
        If Anzahl IsNot Nothing Then
            Dim AnzahlIntWert As Integer = 0
            ' A Nothing result, or text that is not an integer, gives 0.
            If Integer.TryParse(Anzahl.ToString, AnzahlIntWert) Then
                _GetSerialNrCount = AnzahlIntWert
            End If
        End If

    End Function

    ''' <summary>
    ''' Liefert 0 wenn Auftragsnummer nicht vorhanden
    ''' </summary>
    ''' <param name="pSerialNr"></param>
    ''' <returns></returns>
    Public Function _GetOrderBySerialNr(pSerialNr As String) As Integer
        _GetOrderBySerialNr = 0

        ' Auftragsnummer zur Seriennummer aus der Product Datenbank 
        Dim AuftragNr As Object = Me.mDb._DbSelectSingleValue("OrderNr", "Product", "SerialNr = '" & EscapeSqlText(pSerialNr) & "'")

        ' Wandelt den Rückgabewert der Datenbank in einen Int Wert um
        If AuftragNr IsNot Nothing Then
            Dim AuftragNrIntWert As Integer = 0
            If Integer.TryParse(AuftragNr.ToString, AuftragNrIntWert) Then
                _GetOrderBySerialNr = AuftragNrIntWert
            End If
        End If

    End Function


    ''' <summary>
    ''' Checks if combination of order number and serial number is inside db. 
    ''' </summary>
    ''' <param name="pSapOrderNr">Sap order number to check</param>
    ''' <param name="pSerialNr">Any serial number to check</param>
    ''' <returns>Even if OrderNr doesn't exist, a false on pSerialNr means the scanner has scanned a wrong serialnr</returns>
    Public Function _CheckSerialNr(pSapOrderNr As Integer, pSerialNr As String) As Boolean
        _CheckSerialNr = False

        ' Seriennummer aus der Product Datenbank 
        Dim tmpSerialNrValue As Object = Me.mDb._DbSelectSingleValue("SerialNr", TAB_PRODUCT, "OrderNr=" & pSapOrderNr & _
                                                                                               " AND SerialNr='" & EscapeSqlText(pSerialNr) & "'")

        ' Prüft, ob die Datenbank einen Wert zurückgegeben hat
        If tmpSerialNrValue IsNot Nothing AndAlso _
            Not String.IsNullOrEmpty(tmpSerialNrValue.ToString) AndAlso _
            tmpSerialNrValue.ToString.Length > 0 Then
            ' True only when the query returns a non-empty SerialNr for this order. A serial
            ' number stored under another order gives False.
            _CheckSerialNr = True
        End If

    End Function

    ''' <summary>
    '''  Überprüfung der Seriennummer
    ''' Look if Serial number is already inside DB
    ''' </summary>
    ''' <param name="pSerialNr">Serial number for module</param>
    ''' <returns>Boolean</returns>
    Public Function _CheckSerialNr(pSerialNr As String) As Boolean
        _CheckSerialNr = False

        ' Seriennummer aus der Product Datenbank 
        Dim QueryValue As Object = Me.mDb._DbSelectSingleValue("SerialNr", "Product", "SerialNr='" & EscapeSqlText(pSerialNr) & "'")

        ' Prüft, ob die Datenbank einen Wert zurückgegeben hat
        If QueryValue IsNot Nothing AndAlso _
            Not String.IsNullOrEmpty(QueryValue.ToString) AndAlso _
            QueryValue.ToString.Length > 0 Then
            _CheckSerialNr = True
        End If

    End Function


    ''' <summary>
    ''' Adds modul to command and production combination
    ''' Adds a new modul to a production order. Caller is responsible for completeness of parameters. Insert does not make sense
    ''' If caller does check that before call, there is no need of of Return value and Function can be changed to Sub. If removing occurs here,
    ''' a boolean parameter should be added which is set on success and created (insert)
    ''' </summary>
    ''' <param name="pSapOrderNr">5 stellige Sap order Nr</param>
    ''' <param name="pSerialNr">Serial nr. Not null at least checked by caller</param>
    ''' <param name="pProductState">initally not neaded. Not needed unless parameter not nothing</param>
    ''' <returns>Erfolg der Ausführung</returns>
    Public Function _InsertProduct(pSapOrderNr As Integer, pSerialNr As String, pProductState As _Enums._ProductState) As Boolean

        _InsertProduct = False

        Dim productData As New Hashtable()
        productData("OrderNr") = pSapOrderNr
        productData("SerialNr") = pSerialNr
        productData("State") = pProductState

        Dim tmpSuccess As Integer = Me.mDb._DbInsert(TAB_PRODUCT, productData)
        If tmpSuccess = 1 Then
            Return True
        End If

    End Function

    ''' <summary>
    ''' Updates state of product
    ''' </summary>
    ''' <param name="pSerialNr">Serial number</param>
    ''' <param name="pProductState">State of the product to be set</param>
    ''' <returns>Success of the operation</returns>
    Public Function _UpdateProductState(pSerialNr As String, pProductState As _Enums._ProductState) As Boolean
        _UpdateProductState = False

        ' An empty serial number returns False before any update is sent.
        If String.IsNullOrEmpty(pSerialNr) Then
            Exit Function
        End If

        Dim whereClause As String = "SerialNr='" & EscapeSqlText(pSerialNr) & "'"
        Dim productData As New Hashtable()

        productData("State") = _Enums._ProductState.Initial

        If Not String.IsNullOrEmpty(pProductState) Then
            ' Format "d" writes the enum's numeric value as text, e.g. a member with value 2 is
            ' stored as "2".
            productData("State") = [Enum].Format(GetType(_Enums._ProductState), pProductState, "d")
        End If

        Dim tmpSuccess As Integer = Me.mDb._DbUpdate(TAB_PRODUCT, productData, whereClause)

        ' On failure, the database layer's error is copied to this object so that callers can read
        ' it through _GetError.
        If tmpSuccess = 1 Then
            Return True
        Else
            'Fehler-Übergabe
            Me._SetError(Me.mDb._GetError())
        End If
    End Function

    ''' <summary>
    ''' Function reads some product info from DB.
    ''' It's purpose was to read the product factory code, which gives the location.
    ''' In the context of Monary it directly derived from serial number and therefore should not be used
    ''' In the context of E90 the program needed the code to further work.
    ''' if someone ever is to change something in the E90 database and reads it if info is not in CypConfig, the seriennummer must be read.
    ''' Reading with serienummer is duty to make.
    ''' </summary>
    ''' <param name="pSerialNr">Reads info about product</param>
    ''' <returns></returns>
    Public Function _GetProductInfo(pSerialNr As String) As ProductData
        _GetProductInfo = Nothing
        Dim whereClause As String = "SerialNr='" & EscapeSqlText(pSerialNr) & "'"
        Dim tmpProdInfo As DataTable = mDb._DbSelect(True, New String() {"*"}, TAB_PRODUCT, whereClause, String.Empty)

        ' Only the first matching row is read; Nothing is returned when no row matches.
        If tmpProdInfo IsNot Nothing AndAlso tmpProdInfo.Rows.Count > 0 Then
            Dim tmpProductData As New ProductData
            tmpProductData.FactoryCode = tmpProdInfo.Rows(0)("FactoryCode").ToString()
            ' Integer.Parse and DateTime.Parse throw when OrderNr or DateOfCreate is empty or
            ' cannot be parsed. DateTime.Parse uses the current culture.
            tmpProductData.OrderNr = Integer.Parse(tmpProdInfo.Rows(0)("OrderNr").ToString())
            tmpProductData.SerialNr = pSerialNr
            tmpProductData.DateOfCreate = DateTime.Parse(tmpProdInfo.Rows(0)("DateOfCreate").ToString())

            _GetProductInfo = tmpProductData
        End If
    End Function


    ''' <summary>
    ''' Updates factory code for sn and sap order
    ''' </summary>
    ''' <param name="pSerialNr">Serial no which to update</param>
    ''' <param name="pFactoryCode">Code to set, can be null</param>
    ''' <returns>Success of the operation</returns>
    Public Function _UpdateFactoryCode(pSerialNr As String, pFactoryCode As String) As Boolean
        _UpdateFactoryCode = False

        If String.IsNullOrEmpty(pSerialNr) Then
            Exit Function
        End If
        Dim whereClause As String = "SerialNr='" & EscapeSqlText(pSerialNr) & "'"

        Dim productData As New Hashtable()
        ' Explicitly set to emtpy string if value is null or empty
        productData("FactoryCode") = String.Empty
        If Not String.IsNullOrEmpty(pFactoryCode) Then
            productData("FactoryCode") = pFactoryCode
        End If

        Dim tmpSuccess As Integer = Me.mDb._DbUpdate(TAB_PRODUCT, productData, whereClause)

        If tmpSuccess = 1 Then
            Return True
        Else
            'Fehler-Übergabe
            Me._SetError(Me.mDb._GetError())
        End If
    End Function

    ''' <summary>
    ''' Updates asspciated info of product.
    ''' </summary>
    ''' <param name="pSerialNr">Serial number</param>
    ''' <param name="pFactoryCode">Factory code, may be null</param>
    ''' <param name="pProductState">State of product</param>
    ''' <returns>Success of operation</returns>
    Public Function _UpdateProductInfo(pSerialNr As String, pFactoryCode As String, pProductState As _Enums._ProductState) As Boolean
        _UpdateProductInfo = False

        If String.IsNullOrEmpty(pSerialNr) Then
            Exit Function
        End If
        Dim whereClause As String = "SerialNr='" & EscapeSqlText(pSerialNr) & "'"

        Dim productData As New Hashtable()
        ' Explicitly set to emtpy string if value is null or empty
        productData("FactoryCode") = String.Empty
        If Not String.IsNullOrEmpty(pFactoryCode) Then
            productData("FactoryCode") = pFactoryCode
        End If
        If Not String.IsNullOrEmpty(pProductState) Then
            productData("State") = [Enum].Format(GetType(_Enums._ProductState), pProductState, "d")
        End If

        Dim tmpSuccess As Integer = Me.mDb._DbUpdate(TAB_PRODUCT, productData, whereClause)

        If tmpSuccess = 1 Then
            Return True
        Else
            'Fehler-Übergabe
            Me._SetError(Me.mDb._GetError())
        End If
    End Function

#End Region 'PRODUCT


#Region "MACID CLASS"

    '----------------------------------------------------------------------------
    '   MACID POOL FUNCTIONS
    '----------------------------------------------------------------------------
    ''' <summary>
    ''' Converts hexadecimal string to integer
    ''' </summary>
    ''' <param name="pHexString">Hexadecimal string containing the number to convert</param>
    ''' <returns>Integer equivalent</returns>
    Private Shared Function HexToInt(pHexString As String) As Integer
        ' Reads the string from its last character, so pow is each digit's place value: "1A3"
        ' gives 1*256 + 10*16 + 3 = 419. Characters outside 0-9 and A-F add nothing but still move
        ' the place by one.
        Dim retVal As Integer = 0
        Dim pow As Short = 0
 
        For i As Integer = pHexString.Length - 1 To 0 Step -1
            If pHexString.Chars(i) >= "0" And pHexString.Chars(i) <= "9" Then
                retVal += Integer.Parse(pHexString.Chars(i)) * Math.Pow(16, pow)
 
            ElseIf (pHexString(i).ToString().ToUpper() >= "A" And pHexString(i).ToString().ToUpper() <= "F") Then
                Select Case pHexString.Chars(i).ToString().ToUpper()
                    Case "A"
                        retVal += 10 * Math.Pow(16, pow)
                    Case "B"
                        retVal += 11 * Math.Pow(16, pow)
                    Case "C"
                        retVal += 12 * Math.Pow(16, pow)
                    Case "D"
                        retVal += 13 * Math.Pow(16, pow)
                    Case "E"
                        retVal += 14 * Math.Pow(16, pow)
                    Case "F"
                        retVal += 15 * Math.Pow(16, pow)
                End Select
            End If
            pow += 1
        Next
        Return retVal
    End Function

    ''' <summary>
    ''' Tries to get a mac id from the id pool
    ''' </summary>
    ''' <returns>MacID represented as string array</returns>
    Private Shared Function _GetMacIdFromPool(pDb As DbDataManager, pLocation As _Enums._Location) As String()

        _GetMacIdFromPool = Nothing

        Dim fieldNames() As String = {TAB_MACID}
        Dim whereClause As String = "Location='" & pLocation.ToString() & "'"
        ' Takes the first pooled row for the location. That row is then deleted by its MacId
        ' value, so the id leaves the pool once it is issued.
        Dim dt As DataTable = pDb._DbSelect(True, fieldNames, TAB_MACID_POOL, whereClause, Nothing)
        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
            ' Pool entries are split on "-", so they must be dash-separated, which is the form
            ' _PutBackMacId writes.
            Dim result() As String = dt.Rows(0)(TAB_MACID).ToString().Split("-"c)
            _GetMacIdFromPool = result
            whereClause = "MacId='" & dt.Rows(0)(TAB_MACID).ToString() & "'"
            pDb._DbDelete(TAB_MACID_POOL, whereClause)
        End If
    End Function

    ''' <summary>
    ''' Creates a new MacId
    ''' </summary>
    ''' <returns>MacID represented as array if success, null otherwise</returns>
    Private Shared Function _CreateMacId(pDb As DbDataManager, Optional pLocation As _Enums._Location = _Enums._Location.OPP) As String()

        ' Returns Nothing when the pool has no id and the range row for pLocation is missing, used
        ' up, or its LastIssue update fails. Otherwise the octets from index 0 come from
        ' PrefixMacId and the octets from index 3 come from the incremented LastIssue.
        _CreateMacId = Nothing
        Dim macId(5) As String

        '** CAUTION
        ' Not synchronized with other processes, may cause problems, may run in synchro locking fashion
        ' Allows parallel processing by different workplaces without locking ressource
        SyncLock mMacIdLock

            ' Check id pool
            macId = _GetMacIdFromPool(pDb, pLocation)
            ' Pooled ids are handed out before the range counter moves, so returned ids are used
            ' up before LastIssue grows.
            If macId IsNot Nothing Then
                _CreateMacId = macId
                Exit Function
            End If

            ' The failed pool lookup left macId as Nothing, so the six slots (indices 0 to 5) must
            ' be allocated again.
            ReDim macId(5)

            Dim macIdFields() As String = {"MinValue", "`MaxValue`", "LastIssue", "PrefixMacId"}
            Dim whereClause As String = "Location = '" & pLocation.ToString() & "'"

            Dim dt As DataTable = pDb._DbSelect(True, macIdFields, TAB_MACID, whereClause, String.Empty)

            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                Dim lastIssue As String = dt.Rows(0)("LastIssue").ToString()
                Dim maxValue As String = dt.Rows(0)("MaxValue").ToString()
                Dim prefix As String = dt.Rows(0)("PrefixMacId").ToString()

                ' Convert from Hex to int
                Dim lastIssueInt As Integer = HexToInt(lastIssue.Replace("-", ""))
                ' Dashes are stripped before conversion, so LastIssue "12-34-FF" is read as
                ' 0x1234FF.
                Dim maxValueInt As Integer = HexToInt(maxValue.Replace("-", ""))

                ' PrefixMacId is split on "-", so it must be stored as dash-separated octets.
                For j As Integer = 0 To prefix.Split("-"c).Length - 1
                    macId(j) = prefix.Split("-"c)(j)
                Next

                ' Increment
                If lastIssueInt + 1 <= maxValueInt Then

                    ' Only reached while the next value stays within MaxValue. Once LastIssue
                    ' equals MaxValue, no new id comes from the range.
                    lastIssueInt += 1

                    ' Convert the lastIssueInt from int to hex

                    lastIssue = String.Format("{0:x6}", lastIssueInt)

                    ' "{0:x6}" gives the three counter octets, e.g. 0x100 gives "000100". A
                    ' leading "0" keeps every Substring(i * 2, 2) a whole octet.
                    If lastIssue.Length Mod 2 = 1 Then
                        lastIssue = "0" & lastIssue
                    End If

                    Dim lastIssueWithDash As String = String.Empty

                    ' Converts in BIOS readable (comparable) format
                    For i As Integer = 0 To lastIssue.Length / 2 - 1
                        ' Counter octets start at index 3, after the prefix. 0x1234FF + 1 =
                        ' 0x123500 gives macId(3..5) = "12", "35", "00" and a stored LastIssue of
                        ' "12-35-00".
                        macId(i + 3) = lastIssue.Substring(i * 2, 2)
                        lastIssueWithDash += lastIssue.Substring(i * 2, 2)
                        If i < lastIssue.Length / 2 - 1 Then
                            lastIssueWithDash += "-"
                        End If
                    Next

                    Dim fieldValues As New Hashtable()
                    ' LastIssue is stored upper-case, while the octets in macId keep the
                    ' lower-case digits from the format string.
                    fieldValues("LastIssue") = lastIssueWithDash.ToUpper()

                    ' whereClause still holds the Location filter, so only this location's range
                    ' row is updated. The id is returned only when the update reports success.
                    If pDb._DbUpdate(TAB_MACID, fieldValues, whereClause) Then
                        _CreateMacId = macId
                    End If
                End If
            End If
        End SyncLock
    End Function

    ''' <summary>
    ''' Gets a mac id as string array
    ''' </summary>
    ''' <returns>MacID as string array, Nothing when none can be issued</returns>
    Public Function _GetMacId(Optional pLocation As _Enums._Location = _Enums._Location.OPP) As String()
        Dim macId = _CreateMacId(Me.mDb, pLocation)
        Dim macStr As String = String.Empty
        If macId Is Nothing Then
            Return Nothing
        End If

        For i As Integer = 0 To macId.Length - 1
            macStr += macId(i)
            If i < macId.Length - 1 Then
                macStr += "-"
            End If
        Next
        ' Recorded in dash form because _PutBackMacId compares against that form.
        mIssuedMacId.Add(macStr)

        Return macId
    End Function

    ''' <summary>
    ''' Returns a mac id packed to a string. Returns null if error or concat as needed separated by separator or not at all
    ''' if separator is empty string
    ''' </summary>
    ''' <param name="pLocation">Gives location, default is OPP</param>
    ''' <param name="pSeparator">Must be "-", "" or "\:" (userdefined separator)</param>
    ''' <returns></returns>
    Public Function _GetMacIdAsString(Optional pLocation As _Enums._Location = _Enums._Location.OPP, _
                                      Optional pSeparator As String = "") As String
        _GetMacIdAsString = String.Empty

        Dim macId = _CreateMacId(Me.mDb, pLocation)
        Dim macStr As String = String.Empty
        If macId Is Nothing Then
            Return Nothing
        End If

        For i As Integer = 0 To macId.Length - 1
            macStr += macId(i)
            If Not String.IsNullOrEmpty(pSeparator) AndAlso i < macId.Length - 1 Then
                macStr += pSeparator
            End If
        Next
        ' Create usual tracking list without marker for whether converted or not
        If String.IsNullOrEmpty(pSeparator) Then
            ' The tracking entry is always dash-separated, whatever separator the caller asked
            ' for, so that _PutBackMacId can find it.
            Dim custSepMacStr As String = String.Empty
            For i As Integer = 0 To macId.Length - 1
                custSepMacStr += macId(i)
                If i < macId.Length - 1 Then
                    custSepMacStr += "-"
                End If
            Next
            mIssuedMacId.Add(custSepMacStr)
        Else
            ' If replaced separator
            Dim trackedMacStr As String = macStr.Replace(pSeparator, "-")
            ' Replacing the custom separator restores the dash form: with ":" as separator,
            ' "0A:1B" becomes "0A-1B".
            mIssuedMacId.Add(trackedMacStr)
        End If

        Return macStr
    End Function

    ''' <summary>
    ''' Returns a mac id to the mac id pool (needs to be activated)
    ''' </summary>
    ''' <param name="pMacId">6 byte macId to be included in the pool</param>
    ''' <param name="pLocation">OPP or MLS</param>
    Public Sub _PutBackMacId(pMacId As String, Optional pLocation As _Enums._Location = _Enums._Location.OPP)

        If String.IsNullOrEmpty(pMacId) Then
            Exit Sub
        End If

        ' 12 characters is six two-character octets without separators; 17 is the same six octets
        ' plus five separators.
        If Not (pMacId.Length = 12 Or pMacId.Length = 17) Then
            Exit Sub
        End If

        Dim macStr As String = String.Empty
        ' Inserts a dash after every pair, e.g. "001A2B3C4D5E" becomes "00-1A-2B-3C-4D-5E".
        If pMacId.Length = 12 Then
            ' Autoconvert from different format
            ' Create usual tracking list without marker for whether converted or not
            For i As Integer = 0 To pMacId.Length / 2 - 1
                macStr += pMacId.Substring(i * 2, 2)
                If i < pMacId.Length / 2 - 1 Then
                    macStr += "-"
                End If
            Next
        Else
            ' If not replaced separator
            macStr = pMacId
        End If

        ' ArrayList.Contains compares strings case-sensitively. The id must therefore use the same
        ' letter case as when it was issued, and in the 17-character form it must use dashes. Ids
        ' not issued by this instance are ignored without any message.
        If mIssuedMacId.Contains(macStr) Then
            Dim fieldValues As New Hashtable
            fieldValues("Location") = pLocation.ToString()
            fieldValues(TAB_MACID) = macStr
            Me.mDb._DbInsert(TAB_MACID_POOL, fieldValues)
            ' The entry is removed after the insert, so putting the same id back a second time is
            ' ignored.
            mIssuedMacId.Remove(macStr)
        End If
    End Sub


    ''' <summary>
    ''' Returns a mac id to the mac id pool (needs to be activated)
    ''' </summary>
    ''' <param name="pMacId">6 byte macId to be included in the pool</param>
    ''' <param name="pLocation">OPP or MLS</param>
    Public Sub _PutBackMacId(pMacId As String(), Optional pLocation As _Enums._Location = _Enums._Location.OPP)

        If pMacId Is Nothing Then
            Exit Sub
        End If

        ' Only a six-octet array is accepted; any other length is ignored.
        If Not pMacId.Length = 6 Then
            Exit Sub
        End If

        Dim macStr As String = String.Empty
        For i As Integer = 0 To pMacId.Length - 1
            macStr += pMacId(i)
            If i < pMacId.Length - 1 Then
                macStr += "-"
            End If
        Next
        If mIssuedMacId.Contains(macStr) Then
            Dim fieldValues As New Hashtable()
            fieldValues("Location") = pLocation.ToString()
            fieldValues(TAB_MACID) = macStr
            Me.mDb._DbInsert(TAB_MACID_POOL, fieldValues)
            mIssuedMacId.Remove(macStr)
        End If
    End Sub

#End Region 'MACID


#Region "Pruefschrank Functions"

    ''' <summary>
    ''' Gibt eine Lister mit Pruefschränken zurück
    ''' </summary>
    ''' <returns>Die Pruefschränke</returns>
    Public Function getPruefgeraete() As ArrayList
        ' Uses the _DbSelect overload that takes a single field name and returns an ArrayList.
        Return Me.mDb._DbSelect(True, "PruefSchrankNr", "Pruefschrank", Nothing, "PruefschrankNr ASC")
    End Function

    ''' <summary>
    ''' überprüfung ob die Auftragsnummer in db ist 
    ''' </summary>
    ''' <param name="auftragNr"></param>
    ''' <returns></returns>
    Public Function auftragsNrInDBvorhanden(ByRef auftragNr As Integer) As Boolean
        auftragsNrInDBvorhanden = False
        ' Any nonzero row count converts to True.
        If Me.mDb._DbSelect(True, "OrderNr", "TestProtocol", "OrderNr ='" & auftragNr & "'", "OrderNr ASC").Count Then
            auftragsNrInDBvorhanden = True
        End If
    End Function

    Public Function getArtikelNrZuAuftragsNr(ByVal auftragNr As Integer) As Integer
        Dim suchErgebnis As ArrayList = Me.mDb._DbSelect(True, "ArtNr", "Auftrag", "AuftragNr ='" & auftragNr & "'", "ArtNr ASC")
        ' 0 means no Auftrag row exists for this number. Otherwise the first ArtNr in ascending
        ' order is returned, and CInt throws if it is not numeric.
        If suchErgebnis.Count = 0 Then
            Return 0
        End If
        Return CInt(suchErgebnis(0).ToString)
    End Function

    ''' <summary>
    ''' Setzt ein Ticket für eine Reparatur auf
    ''' </summary>
    Public Function setServiceTicket(erfasserId As String, fehlerbeschreibung As String, datum As String, pruefgeraet As String, auftragNr As String, modultyp As String, pFactory As String) As Integer
        Dim Parameters As New Hashtable()

        ' Hinzufügen des Parameters zum Alternativ Data Array
        Parameters.Add("OrderNr", auftragNr)
        Parameters.Add("TestcabinetNr", pruefgeraet)
        Parameters.Add("ErrorDescription", fehlerbeschreibung)
        Parameters.Add("CreatorId", erfasserId)
        Parameters.Add("CreateDate", datum)
        ' Matches the first ServiceTicketStateText entry, so the Status filters find new tickets.
        Parameters.Add("Status", "Offen")

        Parameters.Add("MaterialType", modultyp)
        Parameters.Add("Factory", pFactory)

        Me.mDb._DbInsertWithGetLastId("serviceticket", Parameters)

        Return Me.mDb.LastInsertID
    End Function

    Public Function getTickets(vPruefschrankNr As String, vStatus As String, vServiceArt As String) As DataTable
        Dim TabellenFeldnamen() As String = (New String() {"TicketId", "OrderNr As AuftragNr", _
                                                           "MaterialType As ModulTyp", "TestCabinetNr As PruefschrankNr", _
                                                           "ErrorDescription As Fehlerbeschreibung", "CreatorId As ErfasserId", _
                                                           " CreateDate As Erfassungsdatum", _
                                                           "Status", "ServiceBegin As BearbeitungVon"})

        Dim whereClause As String = "TestCabinetNr ='" & EscapeSqlText(vPruefschrankNr) & _
                               "'AND Status='" & EscapeSqlText(vStatus) & "'"

        Return Me.mDb._DbSelect(True, TabellenFeldnamen, "serviceticket", whereClause, Nothing)
    End Function

    Public Function sendeBearbeitungsTicket(ticketId As String, datumUhrzeitVon As String, bearbeiterId As String, status As String) As String
        sendeBearbeitungsTicket = String.Empty

        Dim neueDaten As New System.Collections.Hashtable

        neueDaten.Add("OperatorId", bearbeiterId)
        neueDaten.Add("ServiceBegin", datumUhrzeitVon)
        neueDaten.Add("Status", status)

        Dim erfolg As Integer = Me.mDb._DbUpdate("serviceticket", neueDaten, "TicketID ='" & EscapeSqlText(ticketId) & "'")

        ' An empty return means success. Otherwise the database layer's developer error text is
        ' returned.
        If erfolg < 1 Then
            Dim fehler As ErrInfo = Me.mDb._GetError()
            sendeBearbeitungsTicket = fehler.DevErrText
        End If
    End Function

    Public Function sendeAbschliessenTicket(ticketId As String, festgestellteUrsache As String, maßnahme As String, datumUhrzeitBis As String, bearbeiterId As String, status As String, errorCode As String) As String
        sendeAbschliessenTicket = String.Empty

        Dim neueDaten As New System.Collections.Hashtable

        neueDaten.Add("Cause", festgestellteUrsache)
        neueDaten.Add("Action", maßnahme)
        neueDaten.Add("OperatorId", bearbeiterId)
        neueDaten.Add("ServiceEnd", datumUhrzeitBis)
        neueDaten.Add("Status", status)
        neueDaten.Add("ErrorCode", errorCode)

        Dim erfolg As Integer = Me.mDb._DbUpdate("serviceticket", neueDaten, "TicketID ='" & EscapeSqlText(ticketId) & "'")

        If erfolg < 1 Then
            Dim fehler As ErrInfo = Me.mDb._GetError()
            sendeAbschliessenTicket = fehler.DevErrText
        End If
    End Function

    ''' <summary>
    ''' Gibt alle Fehlerkategorien aus der DB zurück
    ''' </summary>
    ''' <returns></returns>
    Public Function GetErrorCategory() As DataTable
        ' ErrorCodeAusgabe aus DB laden
        Dim TabellenFeldnamen() As String = (New String() {"CatId", "Description"})
        Return Me.mDb._DbSelect(True, TabellenFeldnamen, TAB_ERRORCATEGORY, Nothing, Nothing)
    End Function

    ''' <summary>
    ''' Gibt alle Fehlercodes via CategoryId aus der DB zurück
    ''' </summary>
    ''' <returns></returns>
    Public Function GetErrorCodes(pCategoryId As String) As DataTable
        ' ErrorCodeAusgabe aus DB laden
        Dim TabellenFeldnamen() As String = (New String() {"ErrorId", "ErrorText", "CatId"})
        Dim whereClause As String = "CatId ='" & EscapeSqlText(pCategoryId) & "'"
        Return Me.mDb._DbSelect(True, TabellenFeldnamen, TAB_ERRORCODES, whereClause, Nothing)
    End Function

    ''' <summary>
    ''' Gibt die CategorieId 
    ''' </summary>
    ''' <param name="pCategoryDesc"></param>
    ''' <returns></returns>
    Public Function GetErrorCategoryId(pCategoryDesc As String) As String
        ' ErrorCodeAusgabe aus DB laden
        Dim whereClause = "Description ='" & EscapeSqlText(pCategoryDesc) & "'"
        Return Me.mDb._DbSelectSingleValue("CatId", TAB_ERRORCATEGORY, whereClause)
    End Function

    ''' <summary>
    ''' Gibt die errorCodeId zu einem entsprechende errorCodeText zurück
    ''' </summary>
    ''' <returns></returns>
    Public Function getErrorCodeId(errorCodeText As String) As String
        ' ErrorCodeAusgabe aus DB laden
        Dim whereClause = "ErrorText ='" & EscapeSqlText(errorCodeText) & "'"
        Return Me.mDb._DbSelectSingleValue("ErrorId", "errorCodes", whereClause)
    End Function

    ''' <summary>
    ''' Trägt eine Wartungsarbeit eines Pruefschankes ein
    ''' </summary>
    Public Function wartungEintragen(vbearbeiterId As String, vWartungsBericht As String, vDatumVon As String, vPruefgeraetNr As String) As String
        Dim Parameters As New Hashtable()

        ' Hinzufügen des Parameters zum Alternativ Data Array
        Parameters.Add("ErrorDescription", vWartungsBericht)
        Parameters.Add("OrderNr", "8888888")
        Parameters.Add("ServiceBegin", vDatumVon)
        Parameters.Add("TestCabinetNr", vPruefgeraetNr)
        Parameters.Add("OperatorId", vbearbeiterId)
        Parameters.Add("Status", "In Bearbeitung")
        Parameters.Add("ServiceArt", "1")

        Me.mDb._DbInsertWithGetLastId("serviceticket", Parameters)
        wartungEintragen = Me.mDb.LastInsertID
    End Function

    ''' <summary>
    ''' Trägt das Ergebnis einer Wartungs nach Beendigung in die DB ein
    ''' </summary>
    ''' <param name="vDatumBis"></param>
    ''' <param name="vTicketId"></param>
    ''' <returns></returns>
    Public Function wartungAbschliessen(vWartungsBericht As String, vDatumBis As String, vTicketId As String) As String
        wartungAbschliessen = String.Empty

        Dim Parameters As New Hashtable()

        ' Hinzufügen des Parameters zum Alternativ Data Array
        Parameters.Add("ErrorDescription", vWartungsBericht)
        Parameters.Add("ServiceEnd", vDatumBis)
        ' Same text as the last ServiceTicketStateText entry.
        Parameters.Add("Status", "Geschlossen")

        Dim erfolg As Integer = Me.mDb._DbUpdate("serviceticket", Parameters, "TicketID ='" & EscapeSqlText(vTicketId) & "'")
        If erfolg < 1 Then
            Dim fehler As ErrInfo = Me.mDb._GetError()
            wartungAbschliessen = fehler.DevErrText
        End If
    End Function

#End Region

#Region ":: Report für Service Ticket"
    ''' <summary>
    ''' DataTable Serviceticket Übersicht
    ''' </summary>
    ''' <returns></returns>
    Public Function _GetServiceTicketUebersicht(pStatus As String, pDatumVon As String, pStandort As String) As DataTable
        _GetServiceTicketUebersicht = Nothing

        Dim tabFieldnames() As String = {"TestCabinetNr As PruefschrankNr", "SapOrder.OrderNr As AuftragNr", "ArtNr", "ErrorDescription As Fehlerbeschreibung", _
                                         "Cause As Fehlerart", "Action As Bearbeitungsprotokoll", "CreateDate As ErfassungsDatum", "ServiceEnd As BearbeitungBis"}
        Dim whereClause As String = String.Empty
        ' The two tables are joined through this condition. whereClause is therefore never empty,
        ' and every later filter is joined with AND.
        whereClause = "SapOrder.OrderNr = ServiceTicket.OrderNr "
        ' VB compares Nothing as equal to String.Empty, so a Nothing argument also skips the
        ' filter.
        If pStatus <> String.Empty Then
            whereClause &= "AND Status = '" & EscapeSqlText(pStatus) & "'"
        End If

        If pDatumVon <> String.Empty Then
            If whereClause <> String.Empty Then
                whereClause &= " AND "
            End If
            ' pDatumVon is compared as text, so it must be in a format the database can compare
            ' against CreateDate.
            whereClause &= " CreateDate >='" & EscapeSqlText(pDatumVon) & "'"
        End If

        If pStandort <> String.Empty Then
            If whereClause <> String.Empty Then
                whereClause &= " AND "
            End If
            whereClause &= "Factory = '" & EscapeSqlText(pStandort) & "'"
        End If
        ' Rows are sorted by Factory, then cabinet, then CreateDate.
        Dim dt As DataTable = Me.mDb._DbSelect(True, tabFieldnames, "ServiceTicket,SapOrder", whereClause, "Factory, TestCabinetNr, CreateDate")
        _GetServiceTicketUebersicht = dt
    End Function


#End Region ' Report für Service Ticket
End Class
