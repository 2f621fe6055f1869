Imports IxraLio.DataManagement._Enums

Public Class MasterDataTests

    <Fact>
    Sub Orders()
        Dim dm = NewDataManager()
        dm._Insert("SapOrder", Row("OrderNr", 41001, "ArtNr", "A-410", "Amount", 10, "StorageAmount", 2, "ConfirmAmount", 3,
                                   "DefectAmount", 1, "HW", "H1", "SW", "S1", "Prio", "P"))
        ' An unknown order at 618 gives Nothing instead of an object.
        Dim order = dm._MasterDataManager._GetOrder(41001)
        Assert.Equal("A-410", order.ArtNr)
        Assert.Equal({10, 2, 3, 1}, {order.Amount, order.StorageAmount, order.ConfirmAmount, order.DefectAmount})
        Assert.Equal("H1 S1 P", order.HW & " " & order.SW & " " & order.Prio)
        Assert.Null(dm._MasterDataManager._GetOrder(41002))
        Assert.True(dm._MasterDataManager._IsOrder(41001))
        Assert.False(dm._MasterDataManager._IsOrder(41002))
    End Sub

    <Fact>
    Sub Articles()
        Dim md = NewDataManager()._MasterDataManager
        ' The code FERT is read back as _MaterialType.FT.
        md._DataManager._Insert("Article", Row("ArtNr", "A-420", "Description", "Modul", "MaterialType", "FERT"))
        Dim art = md._GetArtData("A-420")
        Assert.Equal({"A-420", "Modul"}, {art.ArtNr, art.ArtDesc})
        Assert.Equal(_MaterialType.FT, art.MaterialType)
        Assert.Null(md._GetArtData("A-429"))
        Assert.Equal("Modul", md._GetArticleDesc("A-420"))
        ' An unknown article gives an empty description, whereas _GetArtData gives Nothing for it.
        Assert.Equal("", md._GetArticleDesc("A-429"))
        Assert.True(md._IsArticle("A-420"))
        Assert.False(md._IsArticle("A-429"))
        Assert.Equal(_MaterialType.FT, md._GetMaterialType("A-420"))
    End Sub

    <Fact>
    Sub MaterialTypeCodesAndSoftwareFallback()
        Dim md = NewDataManager()._MasterDataManager
        ' Each array holds an article number, a material type code and a description.
        For Each a In {({"A-431", "HALB", "x"}), ({"A-432", "ROH", "x"}), ({"A-433", "", "Firmware Software"}),
                       ({"A-434", "XYZ", "Software"}), ({"A-435", "", "Kabel"})}
            md._DataManager._Insert("Article", Row("ArtNr", a(0), "MaterialType", a(1), "Description", a(2)))
        Next
        ' HALB maps to HFT and ROH to ROH. An empty code with Software in the description gives
        ' SW, while the unknown code XYZ gives UNKNOWN despite the same word. An empty code
        ' without the word, and a missing article, also give UNKNOWN.
        Assert.Equal({_MaterialType.HFT, _MaterialType.ROH, _MaterialType.SW, _MaterialType.UNKNOWN, _MaterialType.UNKNOWN, _MaterialType.UNKNOWN},
                     {"A-431", "A-432", "A-433", "A-434", "A-435", "A-439"}.Select(Function(n) md._GetMaterialType(n)).ToArray())
        ' _GetArtData has no SOFTWARE fallback.
        Assert.Equal(_MaterialType.HFT, md._GetArtData("A-431").MaterialType)
        ' A-433 gives SW through _GetMaterialType but UNKNOWN here.
        Assert.Equal(_MaterialType.UNKNOWN, md._GetArtData("A-433").MaterialType)
    End Sub

    <Fact>
    Sub ArticleMatchIsExactAndCaseSensitive()
        Dim md = NewDataManager()._MasterDataManager
        md._DataManager._Insert("Article", Row("ArtNr", "A-44a"))
        ' The same lower-case number goes into FtArticle, so the upper-case lookups fail against
        ' rows that do exist.
        md._DataManager._Insert("FtArticle", Row("ArtNr", "A-44a"))
        Assert.True(md._IsArticle("A-44a"))
        Assert.False(md._IsArticle("A-44A"))
        Assert.False(md._IsFTArticle("A-44A"))
    End Sub

    <Fact>
    Sub FtAndHftArticles()
        Dim md = NewDataManager()._MasterDataManager
        ' Each number is in one table only, so each check is True for one table and False for the
        ' other.
        md._DataManager._Insert("FtArticle", Row("ArtNr", "A-450"))
        md._DataManager._Insert("HftArticle", Row("ArtNr", "A-451"))
        Assert.True(md._IsFTArticle("A-450"))
        Assert.False(md._IsFTArticle("A-451"))
        Assert.True(md._IsHFTArticle("A-451"))
        Assert.False(md._IsHFTArticle("A-450"))
    End Sub

    <Fact>
    Sub LatestFtRevisionByRealTime()
        Dim md = NewDataManager()._MasterDataManager
        ' The row expected as the latest is the second one written, not the last; its
        ' ChangeDescription identifies it in the check below.
        For Each r In {({"2026-11-20 08:00:00", "November", "1"}), ({"2026-12-05 09:30:00", "Dezember", "2"}), ({"2025-12-30 10:00:00", "2025", "3"})}
            ' CDate makes TimeStamp a DateTime value rather than text.
            md._DataManager._Insert("FtRevision", Row("ArtNr", "A-460", "TimeStamp", CDate(r(0)), "ChangeDescription", r(1), "EditorId", r(2),
                                                      "MA", "ma", "BA", "ba", "PM", "pm", "INA", "ina", "VP", "vp", "DB", "db", "SL", "sl", "HW", "hw", "SW", "sw"))
        Next
        Dim rev = md._GetLastFtRevision("A-460")
        Assert.Equal(New DateTime(2026, 12, 5, 9, 30, 0), rev.TimeStamp)
        Assert.Equal({"Dezember", "A-460", "ma ba pm ina vp db sl hw sw"},
                     {rev.ChangeDescription, rev.ArtNr, String.Join(" ", rev.MA, rev.BA, rev.PM, rev.INA, rev.VP, rev.DB, rev.SL, rev.HW, rev.SW)})
        ' EditorId was written as the string 2 and is expected back as an Integer.
        Assert.Equal(2, rev.EditorId)
        Assert.Null(md._GetLastFtRevision("A-469"))
    End Sub

    <Fact>
    Sub Factories()
        Dim dm = NewDataManager()
        ' Two STANDORT rows are written out of order and a third belongs to another group; only
        ' the STANDORT descriptions come back, sorted.
        dm._Insert("INSERT INTO Constant (Id, GroupName, Description) VALUES (471, 'STANDORT', 'Werk B'), (472, 'STANDORT', 'Werk A'), (473, 'TESTFALL', 'Werk C')")
        Assert.Equal(New Object() {"Werk A", "Werk B"}, dm._MasterDataManager._GetFactories().ToArray())
    End Sub

End Class
