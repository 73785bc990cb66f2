Imports OBRIVIA.Data
Imports OBRIVIA.Exceptions
Imports OBRIVIA.Objects.Settings
Imports OBRIVIA.Utilities.General

''' <summary>
''' Its tests change notice reads and the SQL of a module, so the base class writes back noticereads
''' and modules after each test.
''' </summary>
Public Class ViewTests
    Inherits RestoresTables

    Public Sub New()
        MyBase.New("noticereads", "modules")
    End Sub

    ''' <summary>
    ''' Runs a job that must throw a LocalizedException and returns its inner exception, failing
    ''' unless that inner exception is exactly of type T.
    ''' </summary>
    Private Shared Function Inner(Of T As Exception)(call_ As Func(Of Object)) As T
        Return Assert.IsType(Of T)(Assert.Throws(Of LocalizedException)(call_).InnerException)
    End Function

    <Fact>
    Public Sub HtmlFillsTheModulesTextsFromTheRecordOrTheUser()
        SignIn()
        ' The texts of ProjectSummary are filled from project 2: its name in the html, and its id
        ' in the header, CSS and script.
        Dim h = Job("Html/GetHTML", New With {.ObjectName = "Projects", .ObjectWhere = "projectid=2", .ModuleName = "ProjectSummary", .PageName = ""})
        Assert.Equal({"<h3>Warehouse</h3>", "<div id=""p2"">", "</div>", "#p2 h3 { color: navy; }", "var project = 2;"},
                     {h.HtmlText, h.HtmlHeader, h.HtmlFooter, h.CssText, h.ScriptText})
        Assert.True(h.Buttons.ContainsKey("New"))
        ' With no record, the text is filled from the signed-in user, giving Hello admin.
        Assert.Equal("Hello admin", Job("Html/GetHTML", New With {.ObjectName = "", .ObjectWhere = "", .ModuleName = "WelcomeNote", .PageName = ""}).HtmlText)
    End Sub

    <Fact>
    Public Sub FunnelGivesOneItemForEachRowOfTheModulesQueryOnTheRecord()
        SignIn()
        ' TasksFunnel gives three items on project 1; the additional where [priority] = 2 cuts
        ' them to two, and project 2 has one.
        Dim f = Job("Funnel/GetHTML", New With {.ObjectName = "Project", .ObjectWhere = "projectid=1", .AdditionalWhere = "", .ModuleName = "TasksFunnel", .PageName = ""})
        Assert.Equal(3, f.Data.Count)
        Assert.Equal("{""type"":""funnel""}", f.Options)
        Assert.Equal(2, Job("Funnel/GetHTML", New With {.ObjectName = "Project", .ObjectWhere = "projectid=1", .AdditionalWhere = "[priority] = 2",
                                                         .ModuleName = "TasksFunnel", .PageName = ""}).Data.Count)
        Assert.Equal(1, Job("Funnel/GetHTML", New With {.ObjectName = "Project", .ObjectWhere = "projectid=2", .AdditionalWhere = "",
                                                         .ModuleName = "TasksFunnel", .PageName = ""}).Data.Count)
    End Sub

    <Fact>
    Public Sub SparkLineGivesTheQuerysValuesAsTheyAre()
        SignIn()
        Dim s = Job("SparkLine/GetHTML", New With {.ObjectName = "Project", .ObjectWhere = "projectid=1", .ModuleName = "TaskPriorities", .PageName = ""})
        ' Values come back as strings, just as the query gives them; once the module's SQL halves
        ' each priority, the same call gives 2 as 1.0 and 1 as 0.5, so the SQL is read again on
        ' each call.
        Assert.Equal({"2", "1", "3", "2"}, CType(s.Values, ArrayList).Cast(Of String)().ToArray())
        Using dm As New DataManager(ConnectionStringCollection.ConfigurationId)
            Assert.True(dm.Execute("update [modules] set [sqlsentence] = 'select [priority] * 0.5 from [tasks] order by [startdate]' where [modulename] = 'TaskPriorities'", Nothing))
        End Using
        Assert.Equal({"1.0", "0.5", "1.5", "1.0"}, CType(Job("SparkLine/GetHTML", New With {.ObjectName = "Project", .ObjectWhere = "projectid=1", .ModuleName = "TaskPriorities", .PageName = ""}).Values, ArrayList).Cast(Of String)().ToArray())
        Assert.Equal("{""type"":""bar""}", s.Options)
        Assert.True(s.Buttons.ContainsKey("New"))
        ' WelcomeNote is refused by the SparkLine job.
        Assert.Throws(Of LocalizedException)(Function() Job("SparkLine/GetHTML", New With {.ObjectName = "", .ObjectWhere = "", .ModuleName = "WelcomeNote", .PageName = ""}))
    End Sub

    <Fact>
    Public Sub NoticesAreNodesOfTheirUsersAndReadingOneLowersTheBadge()
        SignIn()
        Using dm As New DataManager(ConnectionStringCollection.ConfigurationId)
            ' Deleting the admin's read of notice 1 makes the test start from an unread notice,
            ' whatever earlier runs left.
            dm.Execute("delete from [noticereads] where [noticeid] = 1 and [userid] = 1", Nothing)
        End Using
        Dim node = Job("Notify/GetNotice", New With {.NoticeId = "1"})
        Assert.Equal({"1", "Your boards are ready", "Home", "notice"}, {node.Id, node.Caption, node.PageName, node.NodeType})
        Assert.False(node.IsRead)
        ' The badge drops by one when notice 1 is marked read, and marking it a second time leaves
        ' the badge unchanged.
        Dim badge = CInt(Job("Notify/GetBadgeValue"))
        Assert.True(CBool(Job("Notify/SetNoticeIsRead", New With {.NoticeId = "1"})))
        Assert.Equal(badge - 1, CInt(Job("Notify/GetBadgeValue")))
        Assert.True(Job("Notify/GetNotice", New With {.NoticeId = "1"}).IsRead)
        Job("Notify/SetNoticeIsRead", New With {.NoticeId = "1"})
        Assert.Equal(badge - 1, CInt(Job("Notify/GetBadgeValue")))
        Assert.Equal("New master table: payment terms", Job("Notify/GetNotice", New With {.NoticeId = "2"}).Caption)
        ' Notice 4 is refused to the admin, and notice 2 is refused to the plain user.
        Assert.Throws(Of LocalizedException)(Function() Job("Notify/GetNotice", New With {.NoticeId = "4"}))
        ' Marking with a NoticeId of Nothing brings the badge to zero.
        Job("Notify/SetNoticeIsRead", New With {.NoticeId = CStr(Nothing)})
        Assert.Equal(0, CInt(Job("Notify/GetBadgeValue")))
        SignIn("user", "user123")
        Assert.Throws(Of LocalizedException)(Function() Job("Notify/GetNotice", New With {.NoticeId = "2"}))
    End Sub

    <Fact>
    Public Sub RelationsListTheRecordsRelatedObjectsProcessesAndReportsTheUserMayUse()
        SignIn("user", "user123")
        ' The plain user is shown only the Website relation and the Refresh button.
        Dim args = New With {.ObjectName = "Project", .ObjectWhere = "projectid=1", .ModuleName = "ProjectRelations", .PageName = "", .Mode = "view"}
        Dim h = Job("ObjectsRelations/GetHTML", args)
        Assert.Equal("<ul title=""Website""></ul>", h.HtmlText)
        Assert.Equal("ul { margin: 0; }", h.CssText)
        Assert.Equal("var related = true;", h.ScriptText)
        Assert.Equal({"Refresh"}, CType(h.Buttons.Keys, IEnumerable(Of String)).ToArray())
        ' Properties of a Visual Basic anonymous type without Key can be written, so the same
        ' arguments are reused in create mode, which gives the same html.
        args.Mode = "create"
        Assert.Equal("<ul title=""Website""></ul>", Job("ObjectsRelations/GetHTML", args).HtmlText)
    End Sub

    ' These rest on hidden strings: with the StringTable stand-in they stop where the code first needs one.
    ' Network, ParseToolbars: named values under blank keys (the second is a duplicate); Html with defaults: the
    ' marks of Utils.ParseTextWithDefaults; View.GetViewTemplate: the template type; ObjectsRelations: the marks it
    ' replaces in each related object's, process's or report's text.
    <Fact>
    Public Sub JobsOnHiddenStringsStopAtTheStandIn()
        SignIn()
        Dim net = New With {.ObjectName = "Tasks", .ObjectWhere = "", .ModuleName = "", .Details = True, .ParentId = 0, .MaxId = 10,
                            .ParentObjectName = "Project", .ParentObjectWhere = "projectid=3"}
        ' Project 3 has no tasks, so the network comes back empty; project 2 then throws with
        ' Details either on or off.
        Dim empty = Job("Network/GetData", net)
        Assert.Empty(empty.Nodes)
        Assert.Empty(empty.Edges)
        net.ParentObjectWhere = "projectid=2"
        Inner(Of ArgumentException)(Function() Job("Network/GetData", net))
        net.Details = False
        Inner(Of ArgumentException)(Function() Job("Network/GetData", net))
        ' ParseToolbars throws ArgumentException directly, not wrapped in a LocalizedException.
        Assert.Throws(Of ArgumentException)(Function() Job("View/ParseToolbars", New With {.template = New Template With {.Body = "{toolbar|TasksBoard}"}, .modEntity = CObj(Nothing)}))
        Inner(Of ArgumentException)(Function() Job("Html/GetHTML", New With {.ObjectName = "", .ObjectWhere = "", .ModuleName = "WelcomeNote", .PageName = "",
                                                                          .Defaults = Pairs("x", "y")}))
        ' An empty TemplateId ends in an InvalidCastException wrapped in a LocalizedException.
        Inner(Of InvalidCastException)(Function() Job("View/GetViewTemplate", New With {.ObjectName = "Project", .ObjectWhere = "projectid=1", .ModuleName = "ProjectSummary",
                                                                                         .PageName = "", .TemplateId = ""}))
        ' Each of the three modes stops with the same wrapped ArgumentException.
        For Each mode In {"view", "create", "edit"}
            Inner(Of ArgumentException)(Function() Job("ObjectsRelations/GetHTML", New With {.ObjectName = "Project", .ObjectWhere = "projectid=1", .ModuleName = "ProjectRelations",
                                                                                            .PageName = "", .Mode = mode}))
        Next
    End Sub
End Class
