''' <summary>
''' Holds one order as loaded by MasterDataManager._GetOrder: order number, article number, four
''' quantities, HW and SW strings and a priority. All values are set once through the constructor
''' and then exposed only through read-only properties. The constructor's argument order must match
''' the order in which the caller passes the columns, since several parameters share the type
''' Integer or String and a swap would compile silently. The quantities are stored without checks,
''' so negative or inconsistent amounts are kept as given. Prio is kept as text rather than as a
''' number.
''' </summary>
Public Class OrderData

    Private mSapOrderNr As Integer
    Private mArtNr As String
    Private mAmount As Integer
    Private mStorageAmount As Integer
    Private mConfirmAmount As Integer
    Private mDefectAmount As Integer
    Private mHW As String
    Private mSW As String
    Private mPrio As String

    Sub New(pSapOrderNr As Integer, pArtNr As String, pAmount As Integer, pStorageAmount As Integer, pConfirmAmount As Integer, pDefectAmount As Integer, pHW As String, pSW As String, pPrio As String)
        mSapOrderNr = pSapOrderNr
        mArtNr = pArtNr
        mAmount = pAmount
        mStorageAmount = pStorageAmount
        mConfirmAmount = pConfirmAmount
        mDefectAmount = pDefectAmount
        mHW = pHW
        mSW = pSW
        mPrio = pPrio
    End Sub

    ReadOnly Property SapOrderNr As Integer
        Get
            Return mSapOrderNr
        End Get
    End Property

    ReadOnly Property ArtNr As String
        Get
            Return mArtNr
        End Get
    End Property

    ReadOnly Property Amount As Integer
        Get
            Return mAmount
        End Get
    End Property

    ReadOnly Property StorageAmount As Integer
        Get
            Return mStorageAmount
        End Get
    End Property

    ReadOnly Property ConfirmAmount As Integer
        Get
            Return mConfirmAmount
        End Get
    End Property

    ReadOnly Property DefectAmount As Integer
        Get
            Return mDefectAmount
        End Get
    End Property

    ReadOnly Property HW As String
        Get
            Return mHW
        End Get
    End Property

    ReadOnly Property SW As String
        Get
            Return mSW
        End Get
    End Property

    ReadOnly Property Prio As String
        Get
            Return mPrio
        End Get
    End Property

End Class
