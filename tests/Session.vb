Imports System.Web.SessionState
Imports OBRIVIA.Web

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>A browser session outside the web server, signed in through the start's own code.</summary>
Public Module Session
    Public Function NewSession() As HttpContext
        ' Outside a web server Mono reads no configuration once System.Web has started: read it first.
        Dim unused = OBRIVIA.Data.ConnectionStringCollection.ConfigurationId & GlobalVars.OBRIVIAGlobalConfig.TokenName
        Dim ctx As New HttpContext(New HttpRequest("", "http://localhost/api.axd", ""), New HttpResponse(New StringWriter()))
        SessionStateUtility.AddHttpSessionStateToContext(ctx, New HttpSessionStateContainer(Guid.NewGuid().ToString(), New SessionStateItemCollection(),
            New HttpStaticObjectsCollection(), 20, True, HttpCookieMode.UseCookies, SessionStateMode.InProc, False))
        HttpContext.Current = ctx
        Return ctx
    End Function

    Public Sub SignIn(Optional user As String = "admin", Optional password As String = "admin123")
        NewSession()
        GlobalVars.SignIn(user, password)
    End Sub

    ''' <summary>One call through the start: its HTTP status and JSON answer.</summary>
    Public Function CallStart(pathInfo As String, body As String) As Tuple(Of Integer, String)
        Dim writer As New StringWriter()
        Dim response As New HttpResponse(writer)
        Start.ApiHandler.Respond(pathInfo, body, response)
        Return Tuple.Create(response.StatusCode, writer.ToString())
    End Function
End Module

''' <summary>A test class whose tests change rows of the demo: each test ends with those tables as they were before it.</summary>
Public MustInherit Class RestoresTables
    Implements IDisposable
    Private ReadOnly _saved As New Dictionary(Of String, DataTable)

    Protected Sub New(ParamArray tables As String())
        Using dm As New OBRIVIA.Data.DataManager(OBRIVIA.Data.ConnectionStringCollection.ConfigurationId)
            For Each table In tables
                _saved(table) = dm.DataTable("select * from [" & table & "]")
            Next
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Using dm As New OBRIVIA.Data.DataManager(OBRIVIA.Data.ConnectionStringCollection.ConfigurationId)
            For Each saved In _saved
                Assert.True(dm.Execute("delete from [" & saved.Key & "]", Nothing))
                For Each row As DataRow In saved.Value.Rows
                    Dim args As New OBRIVIA.Utilities.General.BaseCollection()
                    For Each column As DataColumn In saved.Value.Columns
                        args(column.ColumnName) = row(column)
                    Next
                    Assert.True(dm.Execute("insert into [" & saved.Key & "] ([" & String.Join("], [", args.Keys) & "]) values (@" & String.Join(", @", args.Keys) & ")", args))
                Next
            Next
        End Using
    End Sub
End Class
