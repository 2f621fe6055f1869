Namespace _Enums

    ''' <summary>
    ''' Numbering starts at 1, so 0 is not a named location.
    ''' </summary>
    Public Enum _Location
        OPP = 1
        STOL = 2
        STOD = 3
    End Enum

    Public Enum _TestMode
        ''' <summary>
        ''' With None at -1, HFT takes 0 and FT takes 1.
        ''' </summary>
        None = -1
        HFT
        FT
    End Enum

    Public Enum _ResultValue
        Ok
        LedError
        BitValueError
        ToleranceError
        ContactError
        MiscellaneousError
    End Enum

    Public Enum _MaterialType
        UNKNOWN = 0
        FT      'Fertigteil
        HFT     'Halbfertigteil
        SW      'Software
        ROH     'Roware
    End Enum

    Public Enum _ServiceTicketState As Short
        Open = 0
        Processing = 1
        Closed = 2
    End Enum

    ''' <summary>
    ''' Product state
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum _ProductState
        ''' <summary>
        ''' States are grouped by tens, and unnumbered members count up from the one before.
        ''' HftTestOk is 14, FtTestOk is 24 and FtPacked is 31.
        ''' </summary>
        Initial = 0
        HftTestFailed = 10
        HftTestRepairing
        HftTestRepaired
        HftTestDefect
        HftTestOk
        FtTestFailed = 20
        FtTestRepairing
        FtTestRepaired
        FftTestDefect
        FtTestOk
        FtLabelled = 30
        FtPacked
    End Enum

    ''' <summary>
    ''' Available workstation
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum _WorkStation
        ''' <summary>
        ''' Starts at 1, so HftTestStation is 2 and FtTestStation is 3.
        ''' </summary>
        ProductLabelling = 1
        HftTestStation
        FtTestStation
    End Enum

    ''' <summary>
    ''' Data type to be serialized
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum _DataType
        _Boolean = 1
        ''' <summary>
        ''' Takes 2 implicitly; every other member has a fixed value from 1 to 10.
        ''' </summary>
        _UShort
        _Short = 3
        _UInt = 4
        _Int = 5
        _ULong = 6
        _Long = 7
        _UDouble = 8
        _Double = 9
        _String = 10
    End Enum

End Namespace
