Imports IxraLio.Db
Imports IxraLio.Base

Public Class DataManagerTests

    <Fact>
    Sub GenericReads()
        Dim dm = NewDataManager()
        ' The Hashtable form of _Insert answers a Boolean.
        Assert.True(dm._Insert("Article", Row("ArtNr", "DM-2", "Description", "Beta")))
        Assert.True(dm._Insert("Article", Row("ArtNr", "DM-1", "Description", "Alpha")))
        ' DM-2 is inserted first, but ordering by ArtNr puts DM-1 in the first row.
        Dim dt = dm._Select(New String() {"ArtNr", "Description"}, "Article", "ArtNr LIKE 'DM-%'", "ArtNr")
        Assert.Equal("DM-1", dt.Rows(0)("ArtNr"))
        Assert.Equal("Beta", dt.Rows(1)("Description"))
        ' With a single column name, the answer is a list of that column's values, here ordered by
        ' Description.
        Assert.Equal(New Object() {"Alpha", "Beta"}, dm._Select("Description", "Article", "ArtNr LIKE 'DM-%'", "Description").ToArray())
        Assert.Equal(2, dm._Select("SELECT * FROM Article WHERE ArtNr LIKE 'DM-%'").Rows.Count)
        Assert.Equal("Beta", dm._SelectSingleValue("Description", "Article", "ArtNr='DM-2'"))
        Assert.Null(dm._SelectSingleValue("Description", "Article", "ArtNr='DM-9'"))
    End Sub

    <Fact>
    Sub GenericWrites()
        Dim dm = NewDataManager()
        ' The statement form of _Insert answers the row count, which is 2 for a two-row VALUES
        ' list.
        Assert.Equal(2, dm._Insert("INSERT INTO ErrorCategory (CatId, Description) VALUES (901, 'a'), (902, 'b')"))
        Assert.True(dm._Update("ErrorCategory", Row("Description", "c"), "CatId = 901"))
        Assert.Equal("c", dm._SelectSingleValue("Description", "ErrorCategory", "CatId = 901"))
        ' Several rows: written, but False.
        Assert.False(dm._Update("ErrorCategory", Row("Description", "d"), "CatId IN (901, 902)"))
        Assert.Equal("d", dm._SelectSingleValue("Description", "ErrorCategory", "CatId = 901"))
        Assert.True(dm._Delete("ErrorCategory", "CatId = 901"))
        ' A second delete of the same row finds nothing and answers False.
        Assert.False(dm._Delete("ErrorCategory", "CatId = 901"))
        ' CatId 902 already exists from the statement above, so the insert fails.
        Assert.False(dm._Insert("ErrorCategory", Row("CatId", 902, "Description", "twice")))
    End Sub

    <Fact>
    Sub ConnectionState()
        Dim dm = NewDataManager()
        ' In ConnectionState, 0 is Closed and 1 is Open: the connection stays closed until the
        ' first query opens it.
        Assert.Equal(0, dm._ConnectionState())
        dm._Select("SELECT 1")
        Assert.Equal(1, dm._ConnectionState())
        Dim down = NewDataManager(DownConStr)
        ' A query that cannot connect answers Nothing and leaves the connection closed.
        Assert.Null(down._Select("SELECT 1"))
        Assert.Equal(0, down._ConnectionState())
    End Sub

    <Fact>
    Sub FailuresAreAnsweredAndRecorded()
        Dim db As New MySqlDbDataManager(ConStr, "MySqlConnector", MessageProvider.LanguageCode.EN)
        ' Run records the server's exception message, which names the missing table.
        Assert.Null(db._DbSelect("SELECT * FROM NoSuchTable"))
        Assert.Contains("nosuchtable", db.GetErrMsg().ToLower())
        Assert.Empty(db._DbSelect(True, "x", "NoSuchTable", Nothing, Nothing))
        ' A NULL value answers Nothing yet records no error, because Run clears the error and only
        ' an exception sets it.
        Assert.Null(db._DbSelectSingleValue("NULL", "Article", Nothing))
        Assert.Equal("", db._GetError().DevErrText)
        Assert.Equal(-1, db._DbInsert("INSERT INTO NoSuchTable VALUES (1)"))
        Assert.Equal(-1, db._DbInsert("NoSuchTable", Row("a", 1)))
        Assert.NotEmpty(db._GetError().DevErrText)
        ' An update that matches no row answers 0, and Execute still records an error for it.
        Assert.Equal(0, db._DbUpdate("Article", Row("Description", "x"), "ArtNr = 'none'"))
        Assert.NotEmpty(db._GetError().DevErrText)
        Assert.Equal(0, db._DbDelete("Article", "ArtNr = 'none'"))
        Assert.NotEmpty(db.GetErrMsg())
        ' The successful ping starts by clearing the error left by the delete.
        Assert.True(db._PingDbServer)
        Assert.Equal("", db.GetErrMsg())
        Dim down As New MySqlDbDataManager(DownConStr, "MySqlConnector", MessageProvider.LanguageCode.EN)
        Assert.False(down._PingDbServer)
        Assert.NotEmpty(down.GetErrMsg())
    End Sub

End Class
