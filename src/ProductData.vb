''' <summary>
''' Groups a product's order number, serial number and its state, creation date and factory code in
''' public fields.
''' </summary>
Public Class ProductData
    Public OrderNr As Integer
    Public SerialNr As String
    Public SerialNrState As Integer
    Public DateOfCreate As Date
    Public FactoryCode As String

    'Defaultkonstruktor:
    Public Sub New()
    End Sub

End Class
