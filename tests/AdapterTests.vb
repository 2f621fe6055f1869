''' <summary>
''' Tests the equipment manager's adapter data on the local database: top and bottom parts, their
''' pairings with each other and with articles, the numeric answers of the insert and check methods,
''' and the German-named methods that work by adapter number strings such as ME70. Top and Bottom
''' build part objects with defaults, so each test sets only the fields it checks. Each test takes a
''' fresh DataManager from NewDataManager. Each test also uses part ids and article numbers that no
''' other test in the file uses. As the assertions show, an adapter number is ME followed by the
''' part id, so parts set by number can later be paired by id.
''' </summary>
Public Class AdapterTests

    ''' <summary>
    ''' The defaults give a part that inserts cleanly: Top(11) in InsertErrorCodes answers 0.
    ''' </summary>
    Private Shared Function Top(pId As UInteger, Optional pDesc As String = "Oberteil", Optional pCount As UInteger = 1) As AdapterTopPart
        Return New AdapterTopPart With {.AdapterId = pId, .Description = pDesc, .Count = pCount}
    End Function

    ''' <summary>
    ''' A bottom part needs an article type, so this helper has no default for it.
    ''' </summary>
    Private Shared Function Bottom(pId As UInteger, pType As ArticleType, Optional pDesc As String = "Unterteil", Optional pCount As UInteger = 1) As AdapterBottomPart
        Return New AdapterBottomPart With {.AdapterId = pId, .ArticleType = pType, .Description = pDesc, .Count = pCount}
    End Function

    <Fact>
    Sub AdapterParts()
        Dim eq = NewDataManager()._EquipmentManager
        ' A successful insert answers 0; failures answer the negative codes listed in
        ' InsertErrorCodes.
        Assert.Equal(0, eq._InsertTopPart(Top(10, "Oberteil 10", 2)))
        Assert.Equal(0, eq._InsertBottomPart(Bottom(20, ArticleType.HFT_ZWEISTUFFIG, "Unterteil 20")))
        Dim part = eq._GetTopPartDescription(10)
        ' No adapter number is passed in, yet part 10 comes back as ME10.
        Assert.Equal({"Oberteil 10", "ME10"}, {part.Description, part.AdapterNr})
        Assert.Equal(2UI, part.Count)
        ' An unknown id gives a part with AdapterId 0 rather than Nothing.
        Assert.Equal(0UI, eq._GetTopPartDescription(19).AdapterId)
        Assert.Contains(eq._GetAllTopParts(), Function(p) p.AdapterId = 10 AndAlso p.Description = "Oberteil 10")
        Assert.Contains(eq._GetAllBottomParts(), Function(p) p.AdapterId = 20 AndAlso p.ArticleType = ArticleType.HFT_ZWEISTUFFIG)
    End Sub

    <Fact>
    Sub InsertErrorCodes()
        Dim dm = NewDataManager()
        Dim eq = dm._EquipmentManager
        ' Read pairwise: ids 0 and 256 give -10004, an empty description -10007, a count of 0
        ' -10006, the first clean id 11 gives 0, and inserting id 11 again gives -10000.
        Assert.Equal({-10004, -10004, -10007, -10006, 0, -10000},
                     {Top(0), Top(256), Top(11, ""), Top(11, "x", 0), Top(11), Top(11)}.Select(Function(p) eq._InsertTopPart(p)))
        ' Bottom parts follow the same pattern. Article type 7 answers -10008, and a repeated id
        ' 21 answers -10001 instead of -10000.
        Assert.Equal({-10004, -10007, -10006, -10008, 0, -10001},
                     {Bottom(0, ArticleType.FT), Bottom(21, ArticleType.FT, ""), Bottom(21, ArticleType.FT, "x", 0), Bottom(21, CType(7, ArticleType)),
                      Bottom(21, ArticleType.FT), Bottom(21, ArticleType.FT)}.Select(Function(p) eq._InsertBottomPart(p)))
        ' Top part 12 was never inserted, so pairing it with the existing bottom part 21 gives
        ' -10009.
        Assert.Equal(-10009, eq._InsertAdapterCorrelation(12, 21))
        ' Bottom part 22 does not exist, while top part 11 does, giving -10010.
        Assert.Equal(-10010, eq._InsertAdapterCorrelation(11, 22))
        ' Article 7011 is not in Article yet; after it is inserted below, the missing top part 12
        ' answers -10009 instead.
        Assert.Equal(-10013, eq._InsertAdapterArticleCorrelation(7011, 11))
        dm._Insert("Article", Row("ArtNr", "7011"))
        Assert.Equal(-10009, eq._InsertAdapterArticleCorrelation(7011, 12))
    End Sub

    <Fact>
    Sub Correlations()
        Dim dm = NewDataManager()
        Dim eq = dm._EquipmentManager
        dm._Insert("Article", Row("ArtNr", "7036"))
        eq._InsertTopPart(Top(30))
        eq._InsertBottomPart(Bottom(40, ArticleType.FT))
        eq._InsertBottomPart(Bottom(41, ArticleType.HFT_EINSTUFFIG))
        ' Top part 30 is paired with both bottom parts: 40 of type FT and 41 of type
        ' HFT_EINSTUFFIG.
        Assert.Equal(0, eq._InsertAdapterCorrelation(30, 40))
        Assert.Equal(0, eq._InsertAdapterCorrelation(30, 41))
        Assert.Equal(0, eq._InsertAdapterArticleCorrelation(7036, 30))
        Assert.Equal({30UI}, eq._GetTopPartsPassedToArticle("7036").Select(Function(p) p.AdapterId))
        ' The article-type filter leaves only bottom part 41 of the two paired with top part 30.
        Assert.Equal({41UI}, eq._GetBottomPartPassedToTopPart(30, ArticleType.HFT_EINSTUFFIG).Select(Function(p) p.AdapterId))
        ' The article number was written as the string 7036, but it comes back as an Integer.
        Assert.Equal({7036}, eq._GetArticlePassedToTopParts(30))
        Assert.Contains(eq._GetAllTop_BottomPartCorrelations(), Function(c) c.TopPartCode = 30 AndAlso c.BottomPartCode = 40)
        Assert.Contains(eq._GetAllArticle_TopPartCorrelations(), Function(c) c.ArticleNr = 7036 AndAlso c.TopPartCode = 30)
    End Sub

    <Fact>
    Sub CheckAdapterAnswers()
        Dim dm = NewDataManager()
        Dim eq = dm._EquipmentManager
        dm._Insert("Article", Row("ArtNr", "7037"))
        For Each id In {50UI, 51UI, 52UI}
            eq._InsertTopPart(Top(id))
        Next
        eq._InsertBottomPart(Bottom(60, ArticleType.FT))
        eq._InsertBottomPart(Bottom(61, ArticleType.HFT_EINSTUFFIG))
        eq._InsertAdapterCorrelation(50, 60)
        eq._InsertAdapterCorrelation(50, 61)
        eq._InsertAdapterCorrelation(52, 60)
        eq._InsertAdapterCorrelation(52, 61) ' 7038 reaches top part 52 through two mappings
        eq._InsertAdapterArticleCorrelation(7037, 50)
        eq._InsertAdapterArticleCorrelation(7037, 51)
        ' _SetZuordnung links 7038 to top part 52 on its own, although 7038 was never inserted
        ' into Article.
        eq._SetZuordnung("7038", 52)
        ' Article 7037 with its linked top part 50 and the FT bottom part 60 gives 0 with both
        ' flags False.
        Assert.Equal(0, eq.CheckAdapter("7037", 50, 60, False, False))
        ' With the HFT_EINSTUFFIG bottom part 61, the answer is 0 only when the first flag is
        ' True; with that flag False it is 2.
        Assert.Equal(0, eq.CheckAdapter("7037", 50, 61, True, False))
        Assert.Equal(2, eq.CheckAdapter("7037", 50, 61, False, False))
        ' Top part 51 is linked to 7037 but paired with no bottom part, which gives 6.
        Assert.Equal(6, eq.CheckAdapter("7037", 51, 60, False, False))
        ' An unknown top part 59 gives 1, and an unknown article 7030 gives 5 in the next line.
        Assert.Equal(1, eq.CheckAdapter("7037", 59, 60, False, False))
        Assert.Equal(5, eq.CheckAdapter("7030", 50, 60, False, False))
        Assert.Equal(0, eq.CheckAdapter("7038", 52, 60, False, False))
        Assert.Equal(0, eq.CheckAdapter("7038", 52, 61, True, False))
        ' Compared with the two lines above, setting the second flag True as well makes the answer
        ' 6.
        Assert.Equal(6, eq.CheckAdapter("7038", 52, 60, True, True))
        ' The UI suffix picks the overload with only article and top part. Linked pairs give 0,
        ' top part 52 (not linked to 7037) gives 4, and the unknown article 7030 gives 5.
        Assert.Equal({0, 0, 4, 5}, {eq.CheckAdapter("7037", 51UI), eq.CheckAdapter("7038", 52UI), eq.CheckAdapter("7037", 52UI), eq.CheckAdapter("7030", 50UI)})
    End Sub

    <Fact>
    Sub TestDevices()
        Dim dm = NewDataManager()
        ' The rows are written out of number order, and 83 belongs to another factory.
        dm._Insert("INSERT INTO TestCabinet (TestCabinetNr, Name, Factory) VALUES (82, 'PS A', 'Werk T'), (81, 'PS B', 'Werk T'), (83, 'PS C', 'Werk X')")
        ' The list comes back sorted as 81, 82, while the DataTable of the next line is expected
        ' in the order the rows were written.
        Assert.Equal(New Object() {81, 82}, dm._EquipmentManager._GetTestDeviceList("Werk T").ToArray())
        Assert.Equal(New Object() {82, 81}, dm._EquipmentManager._GetTestDevices("Werk T").Rows.Cast(Of DataRow).Select(Function(r) r("TestCabinetNr")))
    End Sub

    <Fact>
    Sub AdapterAdministration()
        Dim dm = NewDataManager()
        Dim eq = dm._EquipmentManager
        ' Success is an empty string. The row read back below shows that 2 became HFT-ZWEISTUFIG
        ' and the last argument, 4, the count.
        Assert.Equal("", eq._SetAdapterOberteil("ME70", "Oberteil 70", 3))
        Assert.Equal("", eq._SetAdapterUnterteil("ME71", "Unterteil 71", 2, 4))
        Assert.Equal(New Object() {"ME70", "Oberteil 70", 3}, eq._GetOberteil().Select("AdapterNr='ME70'")(0).ItemArray)
        Assert.Equal(New Object() {"ME71", "Unterteil 71", "HFT-ZWEISTUFIG", 4}, eq._GetUnterteil().Select("AdapterNr='ME71'")(0).ItemArray)
        Assert.Equal({"", "HFT-EINSTUFIG", "FT", "HFT-ZWEISTUFIG"}, eq._GetModulTyp())
        dm._Insert("Article", Row("ArtNr", "7039", "Description", "Busmodul"))
        ' Article.Description appears here under the column name ArtBez.
        Assert.Equal("Busmodul", eq._GetArtikelNr().Select("ArtNr='7039'")(0)("ArtBez"))
    End Sub

    <Fact>
    Sub SetAdapterPartInsertsThenUpdates()
        Dim eq = NewDataManager()._EquipmentManager
        ' Setting an existing number again updates the row instead of failing, and a repeat with
        ' unchanged values still answers an empty string.
        eq._SetAdapterOberteil("ME72", "alt", 3)
        Assert.Equal("", eq._SetAdapterOberteil("ME72", "neu", 5))
        Assert.Equal("", eq._SetAdapterOberteil("ME72", "neu", 5))
        Assert.Equal(New Object() {"ME72", "neu", 5}, eq._GetOberteil().Select("AdapterNr='ME72'")(0).ItemArray)
        ' Module type 0 is accepted when the part is inserted; the update replaces it with 1,
        ' which reads back as FT.
        eq._SetAdapterUnterteil("ME73", "alt", 0, 2)
        Assert.Equal("", eq._SetAdapterUnterteil("ME73", "neu", 1, 6))
        Assert.Equal(New Object() {"ME73", "neu", "FT", 6}, eq._GetUnterteil().Select("AdapterNr='ME73'")(0).ItemArray)
    End Sub

    <Fact>
    Sub ArticleAdapterAssignment()
        Dim eq = NewDataManager()._EquipmentManager
        eq._SetAdapterOberteil("ME90", "Oberteil 90")
        eq._SetAdapterUnterteil("ME91", "Unterteil 91", 1)
        ' ME90 and ME91 carry ids 90 and 91, so they can be paired by id right after being set by
        ' number.
        Assert.Equal(0, eq._InsertAdapterCorrelation(90, 91))
        Assert.False(eq._TopPartUsed("90"))
        Assert.Equal("", eq._SetZuordnung("7040", 90))
        Assert.True(eq._TopPartUsed("90"))
        ' One row per adapter pair of the article, holding the top number and description followed
        ' by the bottom number and description.
        Assert.Equal(New Object() {"ME90", "Oberteil 90", "ME91", "Unterteil 91"}, eq._GetAdapterList("7040").Rows(0).ItemArray)
        Assert.Equal(New Object() {"ME90", "ME91"}, eq._GetAdapterMapping(90).Rows(0).ItemArray)
        ' The pair is named as the top id and the bottom id joined by an underscore.
        Assert.True(eq._DeleteArtAdapterCorrel("7040", "90_91"))
        Assert.False(eq._TopPartUsed("90"))
        Assert.True(eq._DeleteAdapterCorrel("90", "91"))
        Assert.Empty(eq._GetAdapterMapping(90).Rows)
    End Sub

    <Fact>
    Sub DirectAccessThroughOwnConstructor()
        ' This class is built from a connection string and a provider name without a language
        ' code, and it offers the generic _Select, _SelectSingleValue and _Delete methods itself.
        Dim eq As New ValdalioAdapterData(ConStr, "MySqlConnector")
        eq._SetAdapterOberteil("ME95", "Oberteil 95")
        Assert.Equal("Oberteil 95", eq._Select("SELECT Bezeichnung FROM AdapterOberteil WHERE AdapterId=95").Rows(0)(0))
        Assert.Equal("ME95", eq._SelectSingleValue("AdapterNr", "AdapterOberteil", "AdapterId=95"))
        ' _Delete answers True for the removed row and False when the table does not exist.
        Assert.True(eq._Delete("AdapterOberteil", "AdapterId=95"))
        Assert.Null(eq._SelectSingleValue("AdapterNr", "AdapterOberteil", "AdapterId=95"))
        Assert.False(eq._Delete("NoSuchTable", "AdapterId=95"))
    End Sub

End Class
