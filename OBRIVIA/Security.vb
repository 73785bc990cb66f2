Imports OBRIVIA.Data
Imports OBRIVIA.Environment
Imports OBRIVIA.Exceptions
Imports OBRIVIA.Utilities.General
Imports OBRIVIA.User.Interface.UserNavigateNodes

Namespace OBRIVIA.Security

    ''' <summary>A profile: the security elements it may use (its matrix) and the menus they open.</summary>
    <Serializable()>
    Public Class Profile
        Public ProfileId As Integer
        Public Name As String
        ''' <summary>
        ''' An administrator never reaches the database in UserSecurity's rights checks: objects get
        ''' ObjectRights.All, and page, module and property checks answer True at once.
        ''' </summary>
        Public IsAdministrator As Boolean
        Public IsDesigner As Boolean
        ''' <summary>
        ''' Name given to UserInterface when SignIn builds ActiveInterface.
        ''' </summary>
        Public InterfaceName As String
        Public ActiveInterface As UserInterface
        ''' <summary>
        ''' Security element ids granted to the profile, kept as text in the seid order that Load
        ''' reads them in.
        ''' </summary>
        Public SeIds As New List(Of String)
        ''' <summary>
        ''' Menus whose seid is granted to the profile, in ordering and then menuid order.
        ''' </summary>
        Public MenuCollection As New MenuCollection()

        ''' <summary>
        ''' Joins the ids with commas, so ids 3 and 7 give "3,7"; an empty list gives an empty
        ''' string.
        ''' </summary>
        Public Function GetSeIdString() As String
            Return String.Join(",", SeIds)
        End Function

        ''' <summary>
        ''' Reads the profile through the caller's DataManager in three queries that share one
        ''' argument collection. The profile row must exist, because Rows(0) of an empty table
        ''' throws. A menu is added once for each profilesecurity row that grants its seid.
        ''' </summary>
        Friend Shared Function Load(dm As DataManager, profileId As Integer) As Profile
            Dim args As New BaseCollection From {{"ProfileId", profileId}}
            Dim row = dm.DataTable("select [profileid], [name], [isadministrator], [isdesigner], [interfacename] from [profiles] where [profileid] = @ProfileId", args).Rows(0)
            Dim result As New Profile With {.ProfileId = profileId, .Name = row("name").ToString(), .IsAdministrator = CBool(row("isadministrator")), .IsDesigner = CBool(row("isdesigner")), .InterfaceName = row("interfacename").ToString()}
            For Each se As DataRow In dm.DataTable("select [seid] from [profilesecurity] where [profileid] = @ProfileId order by [seid]", args).Rows
                result.SeIds.Add(se("seid").ToString())
            Next
            Dim menus = dm.DataTable("select m.* from [menus] m join [profilesecurity] p on p.[seid] = m.[seid] where p.[profileid] = @ProfileId order by m.[ordering], m.[menuid]", args)
            For Each m As DataRow In menus.Rows
                ' A null parentid stays Nothing and does not become the empty string that ToString
                ' gives for DBNull; mobile is read as a Boolean.
                result.MenuCollection.Add(New MenuItem With {
                    .Id = m("menuid").ToString(), .ParentId = If(IsDBNull(m("parentid")), Nothing, m("parentid").ToString()),
                    .SeId = m("seid").ToString(), .Caption = m("caption").ToString(), .ModuleName = m("modulename").ToString(),
                    .Icon = m("icon").ToString(), .Mobile = CBool(m("mobile"))})
            Next
            Return result
        End Function
    End Class

    ''' <summary>
    ''' Five independent rights on one object. A new instance has all five False, which is what
    ''' GetObjectRights answers when no row grants anything.
    ''' </summary>
    <Serializable()>
    Public Class ObjectRights
        Public CanView, CanViewCollection, CanInsert, CanUpdate, CanDelete As Boolean

        ''' <summary>
        ''' Builds a new instance on each read, so a caller that changes the result does not change
        ''' later results.
        ''' </summary>
        Public Shared ReadOnly Property All As ObjectRights
            Get
                Return New ObjectRights With {.CanView = True, .CanViewCollection = True, .CanInsert = True, .CanUpdate = True, .CanDelete = True}
            End Get
        End Property
    End Class

    ''' <summary>The signed-in user: identity, profile, connections and password rules.</summary>
    <Serializable()>
    Partial Public Class UserSecurity
        Public UserId As Integer
        Public UserName As String
        Public EntityDbConnId As String
        Public Profile As Profile
        ''' <summary>
        ''' This field is not serialized. The ConnectionStrings getter creates a fresh collection
        ''' whenever the field is Nothing, for example after deserialization.
        ''' </summary>
        <NonSerialized()> Private _connections As ConnectionStringCollection

        ''' <summary>
        ''' Lower bound used by NewPasswordError: 6 characters pass and 5 fail.
        ''' </summary>
        Public Const MinPasswordLength As Integer = 6

        Public ReadOnly Property ConnectionStrings As ConnectionStringCollection
            Get
                If _connections Is Nothing Then _connections = New ConnectionStringCollection()
                Return _connections
            End Get
        End Property

        ''' <summary>
        ''' Reads through Profile, so Profile must be set before any rights check runs; SignIn sets
        ''' it.
        ''' </summary>
        Public ReadOnly Property IsAdministrator As Boolean
            Get
                Return Profile.IsAdministrator
            End Get
        End Property

        Public ReadOnly Property IsDesigner As Boolean
            Get
                Return Profile.IsDesigner
            End Get
        End Property

        ''' <summary>The text with the user's {UserId}, {UserName} and {ProfileId} filled in.</summary>
        Public Function ParseDefaultVars(text As String) As String
            ' Replaces each placeholder in turn with Util.FormatedReplace; the ProfileId step
            ' needs Profile to be set.
            text = Util.FormatedReplace(text, "{UserId}", UserId.ToString(), Nothing)
            text = Util.FormatedReplace(text, "{UserName}", UserName, Nothing)
            Return Util.FormatedReplace(text, "{ProfileId}", Profile.ProfileId.ToString(), Nothing)
        End Function

        ''' <summary>The profile's rights on an object; an administrator has them all, an object without rights none.</summary>
        Public Function GetObjectRights(objectName As String) As ObjectRights
            ' An administrator never reaches the database. For any other user, only the first
            ' objectrights row for the pair counts.
            If IsAdministrator Then Return ObjectRights.All
            Using dm As New DataManager(ConnectionStringCollection.ConfigurationId)
                Dim rows = dm.DataTable("select * from [objectrights] where [profileid] = @ProfileId and [objectname] = @ObjectName",
                                        New BaseCollection From {{"ProfileId", Profile.ProfileId}, {"ObjectName", objectName}})
                ' A Nothing table or a missing row yields a new ObjectRights with every right
                ' False.
                If rows Is Nothing OrElse rows.Rows.Count = 0 Then Return New ObjectRights()
                Dim row = rows.Rows(0)
                Return New ObjectRights With {.CanView = CBool(row("canview")), .CanViewCollection = CBool(row("canviewcollection")),
                                              .CanInsert = CBool(row("caninsert")), .CanUpdate = CBool(row("canupdate")), .CanDelete = CBool(row("candelete"))}
            End Using
        End Function

        ''' <summary>
        ''' Runs a full GetObjectRights lookup, and so one query, on every call.
        ''' </summary>
        Public Function CanViewCollection(objectName As String) As Boolean
            Return GetObjectRights(objectName).CanViewCollection
        End Function

        ''' <summary>An administrator views every page; another profile the pages granted to it.</summary>
        Public Function CanViewPage(pageName As String) As Boolean
            ' Grant-based: a non-administrator sees a page only when at least one pagerights row
            ' names it for the profile.
            If IsAdministrator Then Return True
            Using dm As New DataManager(ConnectionStringCollection.ConfigurationId)
                Return CInt(dm.GetValue("select count(*) from [pagerights] where [profileid] = @ProfileId and [pagename] = @PageName",
                                        New BaseCollection From {{"ProfileId", Profile.ProfileId}, {"PageName", pageName}})) > 0
            End Using
        End Function

        ''' <summary>A module is shown unless the profile's module rights deny it.</summary>
        Public Function CanViewObjectModule(settings As Objects.Settings.IObjectSettings, objectWhere As String, moduleName As String, entity As Object) As Boolean
            ' Deny-based, unlike CanViewPage: only a modulerights row with canview = 0 hides the
            ' module, so a module with no row is shown.
            If IsAdministrator Then Return True
            Using dm As New DataManager(ConnectionStringCollection.ConfigurationId)
                Return CInt(dm.GetValue("select count(*) from [modulerights] where [profileid] = @ProfileId and [modulename] = @ModuleName and [canview] = 0",
                                        New BaseCollection From {{"ProfileId", Profile.ProfileId}, {"ModuleName", moduleName}})) = 0
            End Using
        End Function

        ''' <summary>
        ''' Matches the name and the Util.Hash of the password in one query, so the plain password
        ''' never goes into the SQL arguments. A Nothing table is treated as a read failure and
        ''' wrapped with dm.LastException. No row gives the same message for an unknown name and for
        ''' a wrong password.
        ''' </summary>
        Public Shared Function SignIn(userName As String, password As String) As UserSecurity
            Using dm As New DataManager(ConnectionStringCollection.ConfigurationId)
                Dim users = dm.DataTable("select [userid], [username], [entitydbconnid], [profileid] from [users] where [username] = @UserName and [password] = @Password",
                                         New BaseCollection From {{"UserName", userName}, {"Password", Util.Hash(password)}})
                If users Is Nothing Then Throw New LocalizedException(dm.LastException, "The user could not be read.")
                If users.Rows.Count = 0 Then Throw New LocalizedException("Unknown user or wrong password.")
                ' Only the first matching user row is used.
                Dim row = users.Rows(0)
                ' Profile.Load runs on this same DataManager before the Using block disposes it.
                Dim result As New UserSecurity With {
                    .UserId = CInt(row("userid")), .UserName = row("username").ToString(),
                    .EntityDbConnId = row("entitydbconnid").ToString(), .Profile = Profile.Load(dm, CInt(row("profileid")))}
                ' Built last, once the profile and its InterfaceName are loaded, and given the
                ' finished user object.
                result.Profile.ActiveInterface = New UserInterface(result.Profile.InterfaceName, result)
                Return result
            End Using
        End Function

        ''' <summary>
        ''' True only when exactly one users row has this user's id together with the hash of the
        ''' given password.
        ''' </summary>
        Private Function PasswordMatches(dm As DataManager, password As String) As Boolean
            Return CInt(dm.GetValue("select count(*) from [users] where [userid] = @UserId and [password] = @Password",
                                   New BaseCollection From {{"UserId", UserId}, {"Password", Util.Hash(password)}})) = 1
        End Function

        ''' <summary>Checks the signed-in user's password (before a change of it, or of anything that asks
        ''' for it again); a wrong one is an error.</summary>
        Public Sub checkUserPassword(ChangePassword As Boolean, ConPassword As String)
            ' Unlike getChangePasswordScript, a mismatch throws a LocalizedException instead of
            ' returning an answer.
            Using dm As New DataManager(ConnectionStringCollection.ConfigurationId)
                If Not PasswordMatches(dm, ConPassword) Then Throw New LocalizedException("Wrong password.")
            End Using
        End Sub

        ''' <summary>Why two new passwords can't be taken, or Nothing.</summary>
        Private Shared Function NewPasswordError(pass1 As String, pass2 As String) As String
            ' The match is checked first, so "abc" and "abd" report a mismatch and not the length,
            ' while "abc" twice fails on length (3 < 6). Nothing and an empty string compare equal
            ' here, and both count as length 0.
            If pass1 <> pass2 Then Return "The passwords do not match."
            If If(pass1, String.Empty).Length < MinPasswordLength Then Return "The password must have at least " & MinPasswordLength & " characters."
            Return Nothing
        End Function

        ''' <summary>
        ''' Reply shape used by both scripts: Success plus Message, where a Nothing message becomes
        ''' an empty string.
        ''' </summary>
        Private Shared Function Answer(success As Boolean, message As String) As BaseCollection
            Return New BaseCollection From {{"Success", success}, {"Message", If(message, String.Empty)}}
        End Function

        ''' <summary>Changes the signed-in user's password: the current one must match, the new two agree.</summary>
        Public Function getChangePasswordScript(Current As String, Pass1 As String, Pass2 As String) As BaseCollection
            Using dm As New DataManager(ConnectionStringCollection.ConfigurationId)
                ' The current password is checked before the new pair is judged, so a wrong
                ' current password hides any problem with the new ones.
                If Not PasswordMatches(dm, Current) Then Return Answer(False, "Wrong password.")
                Dim problem = NewPasswordError(Pass1, Pass2)
                If problem IsNot Nothing Then Return Answer(False, problem)
                ' User mistakes come back as Answer(False, …). Only a failed update throws, and it
                ' carries dm.LastException.
                If Not dm.Execute("update [users] set [password] = @Password where [userid] = @UserId",
                                  New BaseCollection From {{"UserId", UserId}, {"Password", Util.Hash(Pass1)}}) Then
                    Throw New LocalizedException(dm.LastException, "The password could not be changed.")
                End If
                Return Answer(True, Nothing)
            End Using
        End Function

        ''' <summary>The password fields of a user's edit form (template Tpl): a new user needs both, an
        ''' existing one keeps the stored password when both are empty. Answers the value to store.</summary>
        Public Function getEditUserScript(NewMode As Boolean, Password1 As String, Password2 As String, Tpl As String) As BaseCollection
            ' When an existing user is edited with both fields empty, the reply is success with no
            ' Password and no Template key, so the stored password stays. A new user with empty
            ' fields goes on and fails the length rule.
            If Not NewMode AndAlso String.IsNullOrEmpty(Password1) AndAlso String.IsNullOrEmpty(Password2) Then Return Answer(True, Nothing)
            Dim problem = NewPasswordError(Password1, Password2)
            ' A failed reply still gets Template but no Password. On success, Password holds the
            ' hash of Password1; for example, "secret1" typed twice gives Success True and that
            ' hash.
            Dim result = Answer(problem Is Nothing, problem)
            If problem Is Nothing Then result("Password") = Util.Hash(Password1)
            result("Template") = Tpl
            Return result
        End Function
    End Class
End Namespace
