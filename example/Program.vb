''' <summary>
''' A station's first steps: one DataManager on the local database (IXRALIO_DB overrides the
''' connection string), a few calls across its managers.
''' </summary>
Module Program

    ''' <summary>
    ''' The data manager is built on the connection string chosen above and the German language
    ''' code, and every call below goes through one of its sub-managers.
    ''' </summary>
    Sub Main()
        ' The two-argument If falls back to the local default only when the variable is missing
        ' (Nothing); a set value is used as it is.
        Dim conStr As String = If(Environment.GetEnvironmentVariable("IXRALIO_DB"),
            "Server=127.0.0.1;Port=3307;Database=ixralio;User ID=ixralio;Password=ixralio;SslMode=None")
        Dim dm As New DataManager(conStr, "MySqlConnector", IxraLio.Base.MessageProvider.LanguageCode.DE)

        dm._Insert("SapOrder", New Hashtable From {{"OrderNr", 4711}, {"ArtNr", "1000"}, {"Amount", 5}})
        ' Appending Now.Ticks gives the serial number a different suffix on each run.
        dm._ProcessDataManager._InsertProduct(4711, "SN-4711-" & Now.Ticks, _Enums._ProductState.Initial)
        ' _ConnectionState answers an Integer, so it is cast back to ConnectionState to print the
        ' state's name instead of its number.
        Console.WriteLine("Connection state: " & CType(dm._ConnectionState(), Data.ConnectionState).ToString())
        Console.WriteLine("Order 4711 known: " & dm._MasterDataManager._IsOrder(4711))
        Console.WriteLine("Serial numbers of order 4711: " & dm._ProcessDataManager._GetSerialNrCount(4711))
        Console.WriteLine("Departments: " & String.Join(", ", dm._UserManager._GetDepartmentsBez().ToArray()))
        Console.WriteLine("Module types: " & String.Join(", ", dm._EquipmentManager._GetModulTyp()))
        Console.WriteLine("Test data of order 4711: " & dm._TestResultManager._TestDataInserted("4711"))
    End Sub

End Module
