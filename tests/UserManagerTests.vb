Imports IxraLio.UserManagement

Public Class UserManagerTests

    Private Function NewUsers(pBez As String, pToken As String, ParamArray pNames() As String) As UserManager
        Dim um = NewDataManager()._UserManager
        ' Token comes before the department name.
        um._AddDepartment(pToken, pBez)
        For Each n In pNames
            Assert.True(um._AddUser(n, n & "@ixralio.test", pBez))
        Next
        Return um
    End Function

    <Fact>
    Sub UserLookups()
        ' "lk-b" is added before "lk-a" so that the list assertions can show sorting by name.
        Dim um = NewUsers("Lookup", "LK", "lk-b", "lk-a")
        Dim id = um._GetUserId("lk-a")
        Dim groupId = um._GetDepartmentIdByBez("Lookup")
        Assert.Equal("lk-a", um._GetUser(id))
        ' An unknown id gives an empty name, and an unknown name gives id -1.
        Assert.Equal("", um._GetUser(-5))
        Assert.Equal(-1, um._GetUserId("lk-none"))
        ' Users of the group come back sorted by name, not in insertion order.
        Assert.Equal(New Object() {"lk-a", "lk-b"}, um._GetUserList(groupId).ToArray())
        Assert.Contains("lk-b", um._GetUserList().ToArray())
        Assert.Equal(New Object() {"lk-a", "lk-b"}, um._GetUserByGroup(groupId).ToArray())
        Dim info = um._GetUserInfoList("UserName='lk-a'")
        Assert.Equal("lk-a@ixralio.test", info.Rows(0)("Email"))
        Assert.Equal(CInt(groupId), um._GetDeptIdOfUser("lk-a"))
    End Sub

    <Fact>
    Sub LoginThroughOwnConstructor()
        NewUsers("Login", "LG", "lg-a")
        ' A manager built from a connection string, provider name and language, not taken from a
        ' data manager.
        Dim um As New UserManager(ConStr, "MySqlConnector", IxraLio.Base.MessageProvider.LanguageCode.DE)
        ' _AddUser gives each new user the password "1234".
        Assert.True(um._IsUser("lg-a", "1234"))
        ' A correct login returns the user id as a string. A wrong password or an unknown user
        ' returns "-1".
        Assert.Equal(um._GetUserId("lg-a").ToString(), um._CheckUserPwd("lg-a", "1234"))
        Assert.False(um._IsUser("lg-a", "4321"))
        Assert.Equal("-1", um._CheckUserPwd("lg-a", "4321"))
        Assert.Equal("-1", um._CheckUserPwd("lg-none", "1234"))
    End Sub

    <Fact>
    Sub AddUserWithDefaultPassword()
        Dim um = NewUsers("Neu", "NU", "nu-a")
        Assert.True(um._IsUser("nu-a", "1234"))
        Assert.Equal("Neu", um._GetDepartment(um._GetUserId("nu-a")))
        ' The column holds 40 letters: nothing is written, so the answer is False.
        Assert.False(um._AddUser(New String("n"c, 45), "nu@ixralio.test", "Neu"))
    End Sub

    <Fact>
    Sub ChangePassword()
        Dim um = NewUsers("Passwort", "PW", "pw-a")
        ' A wrong old password changes nothing, and "1234" still works.
        Assert.False(um._ChangeUserPassword("pw-a", "falsch", "geheim"))
        Assert.True(um._IsUser("pw-a", "1234"))
        ' A new password containing an apostrophe is stored and accepted later.
        Assert.True(um._ChangeUserPassword("pw-a", "1234", "ge'heim"))
        Assert.False(um._IsUser("pw-a", "1234"))
        Assert.True(um._IsUser("pw-a", "ge'heim"))
    End Sub

    <Fact>
    Sub DeleteUser()
        Dim um = NewUsers("Loeschen", "DL", "dl-a")
        ' Deleting needs the user's password.
        Assert.False(um._DeleteUser("dl-a", "falsch"))
        Assert.True(um._DeleteUser("dl-a", "1234"))
        Assert.Equal(-1, um._GetUserId("dl-a"))
        ' A second delete of the same user returns False.
        Assert.False(um._DeleteUser("dl-a", "1234"))
    End Sub

    <Fact>
    Sub EmailAddresses()
        Dim um = NewUsers("Mail", "ML", "ml-a", "ml-b")
        Dim id = um._GetUserId("ml-a")
        Assert.Equal("ml-a@ixralio.test", um._GetEmailOfSender(id))
        Assert.Equal("ml-b@ixralio.test", um._GetEmail("ml-b"))
        ' Recipients are selected by department token and returned comma-joined. Their order is
        ' not fixed, so they are sorted before comparing.
        Assert.Equal({"ml-a@ixralio.test", "ml-b@ixralio.test"}, um._GetEMailOfRecipients("ML").Split(","c).OrderBy(Function(s) s))
    End Sub

    <Fact>
    Sub Departments()
        Dim um = NewUsers("Abteilung", "AB", "ab-a")
        um._AddDepartment("XY", "Andere")
        Dim groupId = um._GetDepartmentIdByToken("AB")
        Assert.Equal(groupId, um._GetDepartmentIdByBez("Abteilung"))
        Assert.Equal("AB", um._GetDepartmentTokenByGroupId(groupId))
        Assert.Equal("Abteilung", um._GetDepartmentBezByGroupId(groupId))
        Assert.Contains("Andere", um._GetDepartmentsBez().ToArray())
        Assert.Equal("XY", um._GetDepartments().Select("Bez='Andere'")(0)("Token"))
        ' The arguments are new token, new name and the group id whose row is changed.
        um._SaveDepartmentChanges("AC", "Abteilung C", groupId)
        Assert.Equal("Abteilung C", um._GetDepartmentBezByGroupId(groupId))
        Assert.Equal("AC", um._GetDepartmentTokenByGroupId(groupId))
        Dim id = um._GetUserId("ab-a")
        ' The user is moved by department name, not by id.
        um._SaveUserDepartment(id, "Andere")
        Assert.Equal("Andere", um._GetDepartment(id))
    End Sub

    <Fact>
    Sub AccessRights()
        Dim um = NewUsers("Rechte", "RE", "re-a")
        ' Both applications share a name and differ by task.
        um._DataManager._Insert("INSERT INTO Application (ApplicationId, ApplName, ApplTask) VALUES (81, 'Label', 'Druck'), (82, 'Label', 'Admin')")
        Dim userId = um._GetUserId("re-a").ToString()
        ' The application id is found by name and task together.
        Assert.Equal("82", um._GetApplID("Label", "Admin"))
        um._SaveRechte("81", userId, "1")
        Assert.Equal("1", um._GetAccess("81", userId))
        ' Saving again for the same application and user replaces the access value.
        um._SaveRechte("81", userId, "2")
        Assert.Equal("2", um._GetAccess("81", userId))
        Dim rights = um._GetAlleRechte(userId)
        Assert.Equal("2", rights.Select("ApplicationId=81")(0)("Access"))
        ' Applications with no saved right still appear, with a DBNull access value.
        Assert.True(IsDBNull(rights.Select("ApplicationId=82")(0)("Access")))
    End Sub

End Class
