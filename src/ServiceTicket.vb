''' <summary>
''' Service-Ticket Data Objekt.
''' </summary>
Public Class ServiceTicket
    Public TicketId As Integer
    Public SapOrderNr As Integer
    Public MaterialType As _Enums._TestMode
    Public TestCabinetNr As Short
    Public ErrorDescription As String
    Public CreatorId As Integer
    ''' <summary>
    ''' CreateDate and the service and pending times are DateTime values, so an unset one reads as
    ''' DateTime.MinValue, not Nothing.
    ''' </summary>
    Public CreateDate As DateTime
    ''' <summary>
    ''' A new instance starts at the zero value of the _ServiceTicketState enum.
    ''' </summary>
    Public Status As _Enums._ServiceTicketState
    Public OperatorId As Integer
    Public ServiceBegin As DateTime
    Public ServiceEnd As DateTime
    Public Cause As String
    Public Action As String
    Public ErrorCode As Integer
    Public PendingBegin As DateTime
    Public PendingEnd As DateTime


End Class
