Imports IxraLio.DataManagement
Imports IxraLio.Db
Imports IxraLio.Base

Namespace Global.IxraLio.UserManagement

    ''' <summary>
    ''' Every method builds a WHERE condition as text and hands it to one of mDb's select, insert,
    ''' update or delete calls. String inputs go through EscapeSql before they are placed inside
    ''' quoted literals. Password checks compare the stored column with the database function
    ''' Password() applied to the given text.
    ''' </summary>
    Public Class UserManager

#Region "Member"
        ''' <summary>
        ''' The only route to the database; both constructors set it.
        ''' </summary>
        Private mDb As DbDataManager
        ''' <summary>
        ''' Only the first constructor sets this; the second leaves it Nothing, and no method in
        ''' this class reads it.
        ''' </summary>
        Public _DataManager As DataManagement.DataManager = Nothing

#End Region

#Region "Constructor"
        Public Sub New(ByVal pDbAccessObjRef As DbDataManager, pDataManager As DataManagement.DataManager)

            mDb = pDbAccessObjRef
            _DataManager = pDataManager

        End Sub

        ''' <summary>
        ''' Creates its own MySqlDbDataManager from the connection string, provider and language.
        ''' </summary>
        Public Sub New(ByVal pDbConStr As String, ByVal pDbDataProvider As String, ByVal pLangeuage As MessageProvider.LanguageCode)

            mDb = New MySqlDbDataManager(pDbConStr, pDbDataProvider, pLangeuage)

        End Sub

#End Region

#Region "Helper"
        ''' <summary>
        ''' Doubles backslashes and single quotes so the value can sit inside a '...' literal, e.g.
        ''' O'Br\x becomes O''Br\\x. Nothing stays Nothing, which VB concatenation treats as an
        ''' empty string.
        ''' </summary>
        Private Shared Function EscapeSql(ByVal pValue As String) As String

            If pValue Is Nothing Then
                Return Nothing
            End If

            Return pValue.Replace("\", "\\").Replace("'", "''")

        End Function

#End Region

#Region "User Functions"
        ''' <summary>
        ''' userId is an Integer, so it goes into the condition without escaping; the result is an
        ''' empty string when no value or DBNull comes back.
        ''' </summary>
        Public Function _GetUser(ByVal userId As Integer) As String

            Dim result As String = String.Empty
            Dim obj As Object = mDb._DbSelectSingleValue("Username", "User", "UserId='" & userId & "'")

            If IsDBNull(obj) = False AndAlso obj IsNot Nothing Then

                result = obj.ToString

            End If

            Return result

        End Function

        Public Function _GetUserId(ByVal pUserName As String) As Integer

            Dim obj As Object = mDb._DbSelectSingleValue("UserId", "User", "UserName='" & EscapeSql(pUserName) & "'")

            ' -1 marks "no such user name"; _GetEmail passes that on unchanged.
            If obj IsNot Nothing Then
                Return Convert.ToInt32(obj.ToString)
            Else
                Return -1
            End If

        End Function

        Public Function _GetUserList(Optional ByVal pDepartment As String = Nothing) As ArrayList

            Dim userList As ArrayList = Nothing

            ' In VB, comparing a string with = Nothing is also true for "", so an empty argument
            ' lists every user. The filter is applied to GroupId.
            If pDepartment = Nothing Then

                userList = mDb._DbSelect(True, "UserName", "User", Nothing, "UserName ASC")

            Else

                userList = mDb._DbSelect(True, "UserName", "User", "GroupId='" & EscapeSql(pDepartment) & "'", "UserName ASC")

            End If

            Return userList

        End Function

        ''' <summary>
        ''' pCondition is inserted into the query as given, with no escaping, so the caller must
        ''' pass valid SQL. The result has the five columns listed below.
        ''' </summary>
        Public Function _GetUserInfoList(ByVal pCondition As String) As System.Data.DataTable

            Dim userInfoList As DataTable = Nothing
            Dim colNames() As String = {"UserId", "UserName", "GroupId", "Email", "BarCode"}

            userInfoList = mDb._DbSelect(True, colNames, "User", pCondition, Nothing)

            Return userInfoList

        End Function

        ''' <summary>
        ''' Überprüfen ob Benutzername und password in der datenbank vorhanden sind
        ''' </summary>
        ''' <param name="pUserName">Benutzername</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function _IsUser(ByVal pUserName As String, ByVal pPassword As String) As Boolean

            Dim isUser As Boolean = False
            Dim obj As Object = mDb._DbSelectSingleValue("UserName", "User", "UserName='" & EscapeSql(pUserName) & "' AND UserPassword=Password('" & EscapeSql(pPassword) & "')")

            ' Any returned value counts as a match, so the result is True when the name and
            ' password pair exists.
            If obj IsNot Nothing Then
                isUser = True
            End If

            Return isUser

        End Function

        ''' <summary>
        ''' Anlegen eines neuen Benutzers
        ''' </summary>
        ''' <param name="pUserName">Benutzername</param>
        ''' <param name="pEmail">Emailadresse des Benutzers</param>
        ''' <param name="pBez">Abteilungsname das Benutzers</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function _AddUser(ByVal pUserName As String, ByVal pEmail As String, ByVal pBez As String) As Boolean

            Dim userhash As Hashtable = Nothing
            Dim isInst As Boolean
            ' Abteilungsname ->Abteilungs Id
            Dim groupId As String = mDb._DbSelectSingleValue("GroupId", "department", "Bez='" & EscapeSql(pBez) & "'")

            userhash = New Hashtable

            userhash.Add("UserName", pUserName)
            ' The default password is the application setting DefaultPassword, 1234 where it is not set.
            userhash.Add("UserPassword", "Password('" & EscapeSql(If(Configuration.ConfigurationManager.AppSettings("DefaultPassword"), "1234")) & "')")
            userhash.Add("GroupId", groupId)
            userhash.Add("Email", pEmail)
            ' Counts as success only when exactly one row was inserted. The password value is the
            ' text of a Password('...') expression with its argument escaped.
            isInst = mDb._DbInsert("user", userhash) = 1

            Return isInst

        End Function

        ''' <summary>
        ''' Ändern des benutzerpasswortes
        ''' </summary>
        ''' <param name="pUserName"></param>
        ''' <param name="pPassword"></param>
        ''' <param name="pNewPassword"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function _ChangeUserPassword(ByVal pUserName As String, ByVal pPassword As String, ByVal pNewPassword As String) As Boolean

            Dim isDone As Boolean = False

            ' The old password is checked first, and the update condition repeats that check. A
            ' result of 1 therefore means the single user with that name and old password was
            ' changed; more than one matching row gives False.
            If _IsUser(pUserName, pPassword) Then

                Dim hash As New Hashtable
                Dim rowsUpdated As Integer

                hash("UserPassword") = "Password('" & EscapeSql(pNewPassword) & "')"
                rowsUpdated = mDb._DbUpdate("User", hash, "UserName='" & EscapeSql(pUserName) & "' AND UserPassword=Password('" & EscapeSql(pPassword) & "')")

                If rowsUpdated = 1 Then
                    isDone = True
                End If

            End If

            Return isDone

        End Function

        Public Function _DeleteUser(ByVal pUserName As String, ByVal pPassword As String) As Boolean

            Dim isDeleted As Boolean = False

            ' Deletes only rows whose name and password both match; returns True only when exactly
            ' one row went.
            If mDb._DbDelete("User", "UserName='" & EscapeSql(pUserName) & "' AND UserPassword=Password('" & EscapeSql(pPassword) & "')") = 1 Then
                isDeleted = True
            End If

            Return isDeleted

        End Function

        '''<summary>
        ''' Überprüfen Sie Benutzernamen und Passwort fur die angemeldeten Benutzer
        ''' </summary>
        ''' <param name="username"></param>
        ''' <param name="password"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function _CheckUserPwd(ByVal username As String, ByVal password As String) As String

            ' Returns "-1" as text when nothing matches, otherwise the first UserId, unlike
            ' _GetUserId, which returns an Integer.
            Dim userIdList As ArrayList = mDb._DbSelect(True, "UserId", "User", "UserName='" & EscapeSql(username) & "'AND UserPassword=PASSWORD('" & EscapeSql(password) & "')", Nothing)

            If userIdList.Count = 0 Then
                Return "-1"
            Else
                Return userIdList.Item(0).ToString
            End If

        End Function

        Public Function _GetEmailOfSender(pUserId As String) As String

            Dim Email As String = mDb._DbSelectSingleValue("EMail", "User", "UserId='" & EscapeSql(pUserId) & "'")
            Return Email

        End Function

        ''' <summary>
        ''' Resolves the department token to a GroupId, then joins the email of every user in that
        ''' group. With members a, b and c the result is "a,b,c"; with no members it is an empty
        ''' string.
        ''' </summary>
        Public Function _GetEMailOfRecipients(pDepToken As String) As String

            Dim email As String = String.Empty

            Dim groupId As String = mDb._DbSelectSingleValue("GroupId", "department", "Token='" & EscapeSql(pDepToken) & "'")
            Dim arr As ArrayList = mDb._DbSelect(True, "EMail", "User", "GroupId = '" & EscapeSql(groupId) & "'", Nothing)
            If arr.Count > 0 Then
                For i = 0 To arr.Count - 1
                    email = email & arr(i)
                    ' The separator is added after every element except the last, so there is no
                    ' trailing comma.
                    If (i < arr.Count - 1) Then
                        email = email & ","
                    End If
                Next
            End If

            Return email

        End Function

        Public Function _GetEmail(pUserName As String) As String

            ' An unknown name yields -1 here, which then becomes the text "-1" in the email
            ' lookup's condition.
            Dim userId As String = _GetUserId(pUserName)
            Dim email As String = _GetEmailOfSender(userId)
            Return email

        End Function

        Public Function _GetUserByGroup(ByVal pUserGroupId As String) As ArrayList

            Dim userList As ArrayList

            ' As in _GetUserList, an empty or Nothing group id returns every user, sorted by name.
            If pUserGroupId = Nothing Then

                userList = mDb._DbSelect(True, "Username", "User", Nothing, "Username ASC")

            Else

                userList = mDb._DbSelect(True, "Username", "User", "GroupId='" & EscapeSql(pUserGroupId) & "'", "Username ASC")
            End If

            Return userList

        End Function

        Public Function _GetDeptIdOfUser(ByVal pUserName As String) As Integer

            Dim deptId As Integer = 0
            Dim obj As Object = mDb._DbSelectSingleValue("GroupId", "User", "UserName='" & EscapeSql(pUserName) & "'")

            If obj IsNot Nothing Then
                ' Returns 0 when the user is not found; Integer.Parse throws if the stored GroupId
                ' is not numeric text.
                deptId = Integer.Parse(obj.ToString)
            End If

            Return deptId

        End Function

        Public Sub _SaveUserDepartment(ByVal pUserId As String, ByVal pBez As String)

            ' The department name is turned into its GroupId first, because the user row stores
            ' the id rather than the name.
            Dim groupId As String = mDb._DbSelectSingleValue("GroupId", "department", "Bez='" & EscapeSql(pBez) & "'")
            Dim hash As New Hashtable

            hash.Add("Groupid", groupId)
            mDb._DbUpdate("user", hash, "UserId='" & EscapeSql(pUserId) & "'")

        End Sub

        Public Function _GetDepartment(ByVal puserId As Integer) As String

            ' Two lookups: the user's GroupId, then that department's bez.
            Dim groupId As String = mDb._DbSelectSingleValue("GroupId", "User", "UserId='" & puserId & "'")
            Dim Deptname As String = mDb._DbSelectSingleValue("bez", "department", "GroupId='" & EscapeSql(groupId) & "'")
            Return Deptname

        End Function

        Public Sub _AddDepartment(ByVal pKuerzel As String, ByVal pBez As String)

            Dim hash As New Hashtable

            hash.Add("Token", pKuerzel)
            hash.Add("Bez", pBez)
            ' The insert's return value is discarded, so a failed insert is not reported to the
            ' caller.
            mDb._DbInsert("department", hash)

        End Sub

        Public Function _GetDepartmentsBez() As ArrayList

            ' Sorted by GroupId, so the names come back in department-id order rather than
            ' alphabetically.
            Dim deptList As ArrayList = mDb._DbSelect(True, "Bez", "department", Nothing, "GroupId ASC")
            Return deptList

        End Function

        Public Function _GetDepartments() As DataTable

            Dim colNames() As String = {"Bez", "GroupId", "Token"}
            Dim deptInfoList As DataTable = mDb._DbSelect(True, colNames, "department", Nothing, "GroupId ASC")
            Return deptInfoList

        End Function

        Public Function _GetDepartmentIdByBez(pBez As String) As String

            Dim groupId As String = mDb._DbSelectSingleValue("GroupId", "Department", "Bez='" & EscapeSql(pBez) & "'")
            Return groupId

        End Function

        Public Function _GetDepartmentIdByToken(pToken As String) As String

            Dim groupId As String = mDb._DbSelectSingleValue("GroupId", "Department", "Token='" & EscapeSql(pToken) & "'")
            Return groupId

        End Function


        Public Function _GetDepartmentTokenByGroupId(pGroupId As String) As String

            Dim token As String = mDb._DbSelectSingleValue("Token", "Department", "GroupId='" & EscapeSql(pGroupId) & "'")
            Return token

        End Function

        Public Function _GetDepartmentBezByGroupId(pGroupId As String) As String

            Dim bez As String = mDb._DbSelectSingleValue("Bez", "Department", "GroupId='" & EscapeSql(pGroupId) & "'")
            Return bez

        End Function

        Public Sub _SaveDepartmentChanges(ByVal pToken As String, ByVal pBez As String, ByVal pGroupId As String)

            Dim condition As String = "GroupId='" & EscapeSql(pGroupId) & "' "
            Dim hash As New Hashtable

            hash.Add("token", pToken)
            hash.Add("Bez", pBez)

            ' Both Token and Bez are overwritten on the row whose GroupId matches.
            mDb._DbUpdate("department", hash, condition)

        End Sub

        ''' ********************************************************************************************
        '''  Access
        ''' *********************************************************************************************
        Public Function _GetApplID(ByVal pApplName As String, ByVal pApplTask As String) As String

            ' An application is identified by its name and task together.
            Dim ApplId As String = mDb._DbSelectSingleValue("ApplicationId", "application", "ApplName='" & EscapeSql(pApplName) & "' AND ApplTask='" & EscapeSql(pApplTask) & "'")
            Return ApplId

        End Function

        Public Function _GetAccess(ByVal pApplicationId As String, ByVal pUserId As String) As String

            Dim access As String = mDb._DbSelectSingleValue("Access", "accessdef", "ApplicationId='" & EscapeSql(pApplicationId) & "' AND UserId='" & EscapeSql(pUserId) & "'")
            Return access

        End Function

        Public Function _GetAlleRechte(ByVal pUserId As String) As System.Data.DataTable

            ' The fourth column calls the database function SelectAccess once per application row
            ' with this user id, named Access in the result, so every application is listed with
            ' this user's access.
            Dim colNames() As String = {"ApplicationId", "Applname", "ApplTask", "SelectAccess(ApplicationId,'" & EscapeSql(pUserId) & "')as Access"}
            Dim rightList As System.Data.DataTable = mDb._DbSelect(True, colNames, "application", Nothing, "ApplicationId ASC")
            Return rightList

        End Function

        Public Sub _SaveRechte(ByVal pApplicationId As String, ByVal pUserId As String, ByVal pAccess As String)

            ' der zugriff überprüfen
            Dim condition As String = "Applicationid='" & EscapeSql(pApplicationId) & "' AND UserId ='" & EscapeSql(pUserId) & "'"
            ' The same condition is used for this read and for the update below, so both act on
            ' the same application and user row.
            Dim accessCheck As String = mDb._DbSelectSingleValue("access", "accessDef", condition)

            ' Wenn der Zugriff leer ist dann speichern
            If accessCheck = String.Empty Then

                Dim hash As New Hashtable

                hash.Add("ApplicationId", pApplicationId)
                hash.Add("UserId", pUserId)
                hash.Add("Access", pAccess)
                mDb._DbInsert("accessdef", hash)

            Else
                'Speicherung des Zugriffs
                Dim hash As New Hashtable

                hash.Add("Access", pAccess)

                ' Update der Zugriffe für die Angemeldeten Benutzer
                mDb._DbUpdate("accessdef", hash, condition)
            End If

        End Sub

#End Region

    End Class

End Namespace
