Imports OBRIVIA.Data
Imports OBRIVIA.Environment
Imports OBRIVIA.Objects
Imports OBRIVIA.Security

Namespace OBRIVIA.Configuration.Tokens
    ''' <summary>What a signed-in session holds: the user, and the application's configuration.</summary>
    <Serializable()>
    Public Class ConfToken
        Public ReadOnly UserSecurity As UserSecurity
        Public ReadOnly EnvironmentSettings As EnvironmentSettings

        Public Sub New(userSecurity As UserSecurity)
            Me.UserSecurity = userSecurity
            EnvironmentSettings = New EnvironmentSettings(ConfConnString, ConfDBType)
        End Sub

        Public ReadOnly Property ObjectsConfiguration As ObjectsConfiguration
            Get
                Return EnvironmentSettings.Objects
            End Get
        End Property

        Public ReadOnly Property ConfConnString As String
            Get
                Return UserSecurity.ConnectionStrings(ConnectionStringCollection.ConfigurationId).ConnString
            End Get
        End Property

        Public ReadOnly Property ConfDBType As eDBType
            Get
                Return UserSecurity.ConnectionStrings(ConnectionStringCollection.ConfigurationId).DBType
            End Get
        End Property

        ''' <summary>A path of the application's files (a "~/" or relative path) on disk, under the folder
        ''' that the setting names (relative to the application's folder); an error for a path that leaves it.</summary>
        Private Shared Function MapUnder(setting As String, path As String) As String
            Dim root = ApplicationSettings.Value(setting, "files")
            root = IO.Path.GetFullPath(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, root)).TrimEnd(IO.Path.DirectorySeparatorChar)
            Dim relative = If(path, "").Replace("\", "/").TrimStart("~"c).TrimStart("/"c)
            Dim result = IO.Path.Combine(root, relative.Replace("/"c, IO.Path.DirectorySeparatorChar))
            Dim full = IO.Path.GetFullPath(result).TrimEnd(IO.Path.DirectorySeparatorChar)
            If full <> root AndAlso Not full.StartsWith(root & IO.Path.DirectorySeparatorChar) Then
                Throw New Exceptions.LocalizedException("The path " & path & " leaves the application's folder.")
            End If
            Return result
        End Function

        Public Function MapPath(path As String) As String
            Return MapUnder("OBRIVIA.FilesRoot", path)
        End Function

        Public Function MapDocumentPath(path As String) As String
            Return MapUnder("OBRIVIA.DocumentsRoot", path)
        End Function

        ''' <summary>A link of the application ("api.axd/...", "~/...") as the browser reaches it from the site's root.</summary>
        Public Function ResolveUrl(url As String) As String
            If url Is Nothing OrElse url.Contains("://") OrElse url.StartsWith("/") Then Return url
            Dim root = If(Global.System.Web.Hosting.HostingEnvironment.ApplicationVirtualPath, "/")
            Return root.TrimEnd("/"c) & "/" & url.TrimStart("~"c).TrimStart("/"c)
        End Function

        Public Function MapImagePath(path As String) As String
            Return MapUnder("OBRIVIA.ImagesRoot", path)
        End Function

        Public Shared Widening Operator CType(token As ConfToken) As EnvironmentSettings
            Return token.EnvironmentSettings
        End Operator
    End Class
End Namespace

Namespace OBRIVIA.Web
    ''' <summary>The session's globals; a module, so that its members stand unqualified where OBRIVIA.Web is imported.</summary>
    Public Module GlobalVars

        Public Class GlobalConfig
            Public ReadOnly TokenName As String = Data.ApplicationSettings.Value("OBRIVIA.TokenName", "OBRIVIAToken")
        End Class

        Public ReadOnly OBRIVIAGlobalConfig As New GlobalConfig()

        ''' <summary>The token of the signed-in session; an error when no user has signed in.</summary>
        Public ReadOnly Property ConfToken As Configuration.Tokens.ConfToken
            Get
                Dim session = If(HttpContext.Current Is Nothing, Nothing, HttpContext.Current.Session)
                Dim token = If(session Is Nothing, Nothing, TryCast(session(OBRIVIAGlobalConfig.TokenName), Configuration.Tokens.ConfToken))
                If token Is Nothing Then Throw New Exceptions.LocalizedException("The session has no signed-in user.")
                Return token
            End Get
        End Property

        ''' <summary>Signs a user of the database in and keeps the token in the session.</summary>
        Public Function SignIn(userName As String, password As String) As Configuration.Tokens.ConfToken
            Dim token As New Configuration.Tokens.ConfToken(UserSecurity.SignIn(userName, password))
            HttpContext.Current.Session(OBRIVIAGlobalConfig.TokenName) = token
            Return token
        End Function
    End Module
End Namespace
