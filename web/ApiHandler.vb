Imports System.IO
Imports System.Reflection
Imports System.Web.SessionState
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports OBRIVIA.Configuration.Tokens
Imports OBRIVIA.Environment
Imports OBRIVIA.Objects
Imports OBRIVIA.Security
Imports OBRIVIA.Web

Namespace Start
    ''' <summary>The start: POST api.axd/login signs a user in; POST api.axd/{Class}/{Function} calls that
    ''' public Shared function of OBRIVIA.UI with the JSON body's parameters by name and answers JSON;
    ''' GET api.axd/download/{token} sends the file of a download link.</summary>
    Public Class ApiHandler
        Implements IHttpHandler, IRequiresSessionState

        ''' <summary>
        ''' Ignoring reference loops skips a property that would lead back to an object already
        ''' being written, so object graphs with back-references serialize instead of throwing.
        ''' </summary>
        Private Shared ReadOnly Settings As New JsonSerializerSettings With {.ReferenceLoopHandling = ReferenceLoopHandling.Ignore}

        Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
            Get
                ' The handler keeps no instance fields, only the shared settings, so ASP.NET may
                ' let one instance serve many requests.
                Return True
            End Get
        End Property

        Public Sub ProcessRequest(context As HttpContext) Implements IHttpHandler.ProcessRequest
            ' PathInfo is the part after api.axd; "/download/abc" becomes {"download", "abc"}.
            ' This check compares "download" case-sensitively and runs before the body is read.
            Dim path = context.Request.PathInfo.Trim("/"c).Split("/"c)
            If path.Length = 2 AndAlso path(0) = "download" Then
                SendDownload(path(1), context.Response)
                Return
            End If
            Using reader As New StreamReader(context.Request.InputStream)
                Respond(context.Request.PathInfo, reader.ReadToEnd(), context.Response)
            End Using
        End Sub

        ''' <summary>Answers one call: login, or a job of the signed-in session; an error answers 500.</summary>
        Public Shared Sub Respond(pathInfo As String, body As String, response As HttpResponse)
            response.ContentType = "application/json"
            Try
                ' An empty or whitespace body becomes an empty object so parameterless calls work;
                ' malformed JSON throws and is answered with 500.
                Dim args = If(String.IsNullOrWhiteSpace(body), New JObject(), JObject.Parse(body))
                Dim path = pathInfo.Trim("/"c).Split("/"c)
                Dim result As Object
                ' Login is matched case-insensitively, so "/Login" also signs in.
                If path.Length = 1 AndAlso path(0).Equals("login", StringComparison.OrdinalIgnoreCase) Then
                    Dim token = GlobalVars.SignIn(CStr(args("user")), CStr(args("password")))
                    ' Only the user's id and name are answered, not the whole token.
                    result = New With {.UserId = token.UserSecurity.UserId, .UserName = token.UserSecurity.UserName}
                ElseIf path.Length = 2 Then
                    ' Any two-segment path is a job call, e.g. "/Customers/List" calls List on
                    ' OBRIVIA.UI.Customers with the token GlobalVars holds.
                    result = CallJob(path(0), path(1), args, GlobalVars.ConfToken)
                Else
                    Throw New ArgumentException("Call api.axd/login or api.axd/{Class}/{Function}.")
                End If
                response.Write(JsonConvert.SerializeObject(result, Settings))
            Catch ex As Exception
                ' MethodInfo.Invoke wraps an exception thrown by the called function in a
                ' TargetInvocationException; unwrapping it answers that function's own message.
                If TypeOf ex Is TargetInvocationException AndAlso ex.InnerException IsNot Nothing Then ex = ex.InnerException
                response.StatusCode = 500
                response.Write(JsonConvert.SerializeObject(New With {.error = ex.Message}))
            End Try
        End Sub

        ''' <summary>Sends the file of a download link; 404 for an unknown or expired link.</summary>
        Public Shared Sub SendDownload(token As String, response As HttpResponse)
            Dim fileName As String = Nothing, inline As Boolean
            ' Take fills fileName and inline through its ByRef parameters; Nothing in place of
            ' bytes means the link is not known.
            Dim bytes = OBRIVIA.Utilities.Download.Take(token, fileName, inline)
            If bytes Is Nothing Then
                response.StatusCode = 404
                Return
            End If
            response.ContentType = MimeMapping.GetMimeMapping(fileName)
            ' Double quotes are removed from the file name so it cannot close the quoted filename
            ' value early.
            response.AddHeader("Content-Disposition", If(inline, "inline", "attachment") & "; filename=""" & fileName.Replace("""", "") & """")
            response.BinaryWrite(bytes)
        End Sub

        ''' <summary>Calls the public Shared function; the session's token, its settings and user stand for
        ''' parameters of those types, a module or a collection given by name is read from the configuration, and
        ''' a record given as {"ObjectName": …, "ObjectWhere": …} is read by its where.</summary>
        Public Shared Function CallJob(className As String, functionName As String, args As JObject, token As ConfToken) As Object
            ' The two True arguments make the lookup throw when the class is missing and ignore
            ' case, so "customers" finds OBRIVIA.UI.Customers in the same assembly as
            ' OBRIVIA.UI.Security.
            Dim type = GetType(OBRIVIA.UI.Security).Assembly.GetType("OBRIVIA.UI." & className, True, True)
            ' A case-insensitive dictionary lets JSON names match parameter names in any case; of
            ' two names differing only in case, the later one wins.
            Dim given = New Dictionary(Of String, JToken)(StringComparer.OrdinalIgnoreCase)
            For Each p In args.Properties()
                given(p.Name) = p.Value
            Next
            ' A function qualifies when each of its parameters is optional, given, or a context
            ' type; with {a, b} given, F(a, b) ranks above F(a). OrderByDescending is stable, so a
            ' tie keeps reflection's order.
            Dim candidates = type.GetMethods(BindingFlags.Public Or BindingFlags.Static).
                Where(Function(m) m.Name.Equals(functionName, StringComparison.OrdinalIgnoreCase) AndAlso
                                  m.GetParameters().All(Function(p) p.IsOptional OrElse given.ContainsKey(p.Name) OrElse IsContext(p.ParameterType))).
                OrderByDescending(Function(m) m.GetParameters().Count(Function(p) given.ContainsKey(p.Name))).ToList()
            If candidates.Count = 0 Then Throw New MissingMethodException(className & "." & functionName & " with these parameters")
            Dim method = candidates(0)
            Dim values = method.GetParameters().Select(Function(p) Argument(p, given, token)).ToArray()
            Return method.Invoke(Nothing, values)
        End Function

        Private Shared Function IsContext(type As Type) As Boolean
            Return type Is GetType(ConfToken) OrElse type Is GetType(EnvironmentSettings) OrElse type Is GetType(UserSecurity)
        End Function

        Private Shared Function Argument(p As ParameterInfo, given As Dictionary(Of String, JToken), token As ConfToken) As Object
            ' A ByRef parameter is converted to its element type; whatever the function writes
            ' back is not answered.
            Dim type = If(p.ParameterType.IsByRef, p.ParameterType.GetElementType(), p.ParameterType)
            Dim value As JToken = Nothing
            If Not given.TryGetValue(p.Name, value) Then
                ' A context type is taken from the token only when the body does not name that
                ' parameter.
                If type Is GetType(ConfToken) Then Return token
                If type Is GetType(EnvironmentSettings) Then Return token.EnvironmentSettings
                If type Is GetType(UserSecurity) Then Return token.UserSecurity
                Return If(p.HasDefaultValue, p.DefaultValue, Nothing)
            End If
            If value.Type = JTokenType.String Then
                ' A string given for a module is resolved by name through the token's settings,
                ' and a string for a collection becomes an EntityCollection of that name.
                If type Is GetType(ModuleDefinition) Then Return token.EnvironmentSettings.GetModule(CStr(value))
                If type Is GetType(EntityCollection) Then Return New EntityCollection(CStr(value), Nothing, token)
            End If
            If value.Type = JTokenType.Object AndAlso type Is GetType(EntityObject) Then
                Return New EntityObject(CStr(value("ObjectName")), CStr(value("ObjectWhere")), token)
            End If
            ' Anything else is converted by Json.NET; a value that does not fit the type throws
            ' and is answered with 500.
            Return value.ToObject(type)
        End Function
    End Class
End Namespace
