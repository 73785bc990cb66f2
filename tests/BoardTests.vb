Imports System.Reflection
Imports Newtonsoft.Json.Linq
Imports OBRIVIA.Exceptions
Imports OBRIVIA.Localization.LES.Entities
Imports OBRIVIA.Objects
Imports OBRIVIA.Utilities.Cryptography
Imports OBRIVIA.Utilities.General
Imports OBRIVIA.Web

''' <summary>Calls a job as the start does (class and function by name, parameters by name from JSON), so that these
''' tests build while the jobs' files wait outside the build; an error comes out as the job threw it.</summary>
Friend Module BoardJobs
    ''' <summary>
    ''' Splits the path at the slash into class and function names, so a path without a slash fails
    ''' on parts(1); the anonymous args object becomes a JObject whose property names are matched to
    ''' the job's parameters, Nothing gives an empty JObject, and the call runs with whatever token
    ''' the last SignIn left.
    ''' </summary>
    Function Job(path As String, Optional args As Object = Nothing) As Object
        Dim parts = path.Split("/"c)
        Try
            Return Start.ApiHandler.CallJob(parts(0), parts(1), If(args Is Nothing, New JObject(), JObject.FromObject(args)), GlobalVars.ConfToken)
        Catch ex As TargetInvocationException
            Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(ex.InnerException).Throw()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Casts the late-bound rows to BaseCollection rows and converts each row's field with CInt,
    ''' keeping row order, so assertions on the array also check the order; rows of another type
    ''' fail the cast.
    ''' </summary>
    Function Ids(rows As Object, field As String) As Integer()
        Return CType(rows, IEnumerable(Of BaseCollection)).Select(Function(r) CInt(r(field))).ToArray()
    End Function

    ''' <summary>
    ''' Reads the arguments as name, value, name, value: Pairs("name", n, "days", 45) gives two
    ''' pairs, Pairs() gives none, and an odd last argument is dropped because 5 \ 2 is 2.
    ''' </summary>
    Function Pairs(ParamArray values As Object()) As KeyValuePairs()
        Return Enumerable.Range(0, values.Length \ 2).Select(Function(i) New KeyValuePairs(CStr(values(2 * i)), values(2 * i + 1))).ToArray()
    End Function
End Module

Public Class BoardTests
    Private Const TaskSearch As String = "5e1a0c3b-7d2f-4a61-9b84-1c0d2e3f4b01"

    ''' <summary>
    ''' Builds the GetKanban call for one project, where project 1 gives ObjectWhere "projectid=1";
    ''' the result is Object, so members such as Columns and Cards are resolved late, at run time.
    ''' </summary>
    Private Shared Function Board(Optional project As Integer = 1, Optional extra As String = Nothing, Optional searchId As String = Nothing, Optional filters As filterHelper() = Nothing) As Object
        Return Job("Kanban/GetKanban", New With {.ObjectName = "Projects", .ObjectWhere = "projectid=" & project, .ModuleName = "ProjectBoard",
                                                 .AdditionalWhere = extra, .searchId = searchId, .filterValues = filters})
    End Function

    <Fact>
    Public Sub KanbanGivesTheColumnsAndTheRecordsCardsInTheSettingsOrder()
        SignIn()
        Dim b = Board()
        Assert.Equal({"To do", "Doing", "Done", "Cancelled"}, CType(b.Columns, List(Of BaseCollection)).Select(Function(c) CStr(c("name"))).ToArray())
        Assert.Equal({2, 4, 1, 3}, Ids(b.Cards, "taskid"))
        Assert.Equal("1", b.BoardId)
        Assert.Equal("3,2,1,4", b.BoardOrder)
        Assert.Equal("Website", b.Title)
        Assert.Equal("Tasks of project 1", b.Descrip)
        ' The plain where sent in comes back rewritten with brackets and spaces, and Defaults
        ' carries the project id for new cards.
        Assert.Equal("[projectid] = 1", b.FilterObjectWhere)
        Assert.Equal(1, CInt(b.Defaults("projectid")))
        Assert.True(b.Buttons.ContainsKey("New"))
        ' Project 2 has no stored order, so BoardOrder is Nothing rather than an empty string.
        Assert.Null(Board(2).BoardOrder)
        ' Under the other user task 2 and the New button both disappear, so rights narrow the
        ' cards and the toolbar alike.
        SignIn("user", "user123")
        b = Board()
        Assert.Equal({4, 1, 3}, Ids(b.Cards, "taskid"))
        Assert.False(b.Buttons.ContainsKey("New"))
    End Sub

    <Fact>
    Public Sub KanbanCardsTakeTheSearchsOwnWhereItsFiltersAndTheAdditionalWhere()
        SignIn()
        Dim title = {New filterHelper With {.PropertyName = "title", .Values = {"the"}}}
        ' The title filter "the" narrows the searched cards to 2 and 1; adding "[priority] > 2"
        ' leaves only 2 and appears inside FilterObjectWhere, while the search without filters
        ' returns all four in board order.
        Assert.Equal({2, 1}, Ids(Board(1, Nothing, TaskSearch, title).Cards, "taskid"))
        Dim b = Board(1, "[priority] > 2", TaskSearch, title)
        Assert.Equal({2}, Ids(b.Cards, "taskid"))
        Assert.Contains("[priority] > 2", b.FilterObjectWhere)
        Assert.Equal({2, 4, 1, 3}, Ids(Board(1, Nothing, TaskSearch, Nothing).Cards, "taskid"))
    End Sub

    <Fact>
    Public Sub KanbanColumnGivesTheCardsOfOneColumnOfTheBoard()
        SignIn()
        ' CStr(Nothing) and CType(Nothing, filterHelper()) give these anonymous properties a type,
        ' and since they are not Key properties the steps below can assign new values between
        ' calls.
        Dim args = New With {.ObjectName = "Project", .ObjectWhere = "projectid=1", .ModuleName = "ProjectBoard", .AdditionalWhere = "", .ColumnId = "2",
                             .searchId = CStr(Nothing), .filterValues = CType(Nothing, filterHelper())}
        ' Column 2 of project 1 holds tasks 2 and 3, and adding a search id with a title filter
        ' leaves that result unchanged.
        Assert.Equal({2, 3}, Ids(Job("Kanban/GetKanbanColumn", args).Cards, "taskid"))
        args.searchId = "5e1a0c3b-7d2f-4a61-9b84-1c0d2e3f4a01" : args.filterValues = {New filterHelper With {.PropertyName = "title", .Values = {"the"}}}
        Assert.Equal({2, 3}, Ids(Job("Kanban/GetKanbanColumn", args).Cards, "taskid"))
        args.searchId = Nothing : args.filterValues = Nothing
        args.ObjectWhere = "projectid=2" : args.ColumnId = "1"
        ' Column 1 of project 2 holds task 5, but the other user sees no cards in it.
        Assert.Equal({5}, Ids(Job("Kanban/GetKanbanColumn", args).Cards, "taskid"))
        SignIn("user", "user123")
        Assert.Empty(Job("Kanban/GetKanbanColumn", args).Cards)
    End Sub

    <Fact>
    Public Sub KanbanNeedsAModuleWithASetting()
        SignIn()
        ' WelcomeNote has no kanban setting, so the job refuses it.
        Assert.Throws(Of LocalizedException)(Function() Job("Kanban/GetKanban", New With {.ObjectName = "Project", .ObjectWhere = "projectid=1", .ModuleName = "WelcomeNote",
                                                                                           .AdditionalWhere = "", .searchId = "", .filterValues = New filterHelper() {}}))
    End Sub

    Private Shared Function Timeline(moduleName As String, objectName As String, where As String) As Object
        ' The where is encrypted before it is sent, because GetTimeline refuses a plain where.
        Return Job("Timeline/GetTimeline", New With {.PageName = "", .ModuleName = moduleName, .ObjectName = objectName,
                                                     .ObjectWhere = New Encryption().Encrypt(where), .SearchId = "", .FilterValues = CType(Nothing, filterHelper())})
    End Function

    <Fact>
    Public Sub TimelineGivesTheModulesItemsWithTheListPropertysWholeValueListAsGroups()
        SignIn()
        Dim t = Timeline("TasksTimeline", "Project", "projectid=1")
        Assert.Equal({1, 2, 3, 4}, Ids(t.Items, "taskid"))
        ' Every item carries an ObjectToken, and the groups are the whole stage list 1 to 4, not
        ' only the stages the items use.
        Assert.True(CType(t.Items, List(Of BaseCollection)).All(Function(i) i.ContainsKey("ObjectToken")))
        Assert.Equal({1, 2, 3, 4}, Ids(t.Groups, "stageid"))
        Assert.Equal("stageid", t.TimelineSetting.GroupIdField)
        Assert.Equal("name", t.TimelineSetting.GroupDescripField)
        Assert.Equal("{""user"":""admin""}", t.TimelineSetting.CustomOptions)
        ' The returned ObjectWhere is encrypted again; decrypted it is the rewritten "[projectid]
        ' = 1".
        Assert.Equal("[projectid] = 1", New Encryption().DeCrypt(t.ObjectWhere))
        Assert.True(t.TimelineSetting.EntityConfiguration.CanInsert)
        Assert.True(t.TimelineSetting.CanEditPropertyStartDate)
        Assert.True(t.Toolbar.ContainsKey("New"))
        ' GetItems called with no arguments returns Nothing.
        Assert.Null(Job("Timeline/GetItems"))
        SignIn("user", "user123")
        t = Timeline("TasksTimeline", "Project", "projectid=1")
        ' The other user loses task 2 and the right to insert or move start dates, so the setting
        ' follows the signed-in user's rights.
        Assert.Equal({1, 3, 4}, Ids(t.Items, "taskid"))
        Assert.False(t.TimelineSetting.EntityConfiguration.CanInsert)
        Assert.False(t.TimelineSetting.CanEditPropertyStartDate)
    End Sub

    <Fact>
    Public Sub TimelineGroupsAreTheItemsValuesOrTheGroupViewsRows()
        SignIn()
        Dim byPriority = Timeline("TasksPriorityTimeline", "Task", "[projectid] = 1")
        ' Priority groups come from the items' own values in no fixed order, so they are sorted
        ' before comparing.
        Assert.Equal({1, 2, 3}, Ids(byPriority.Groups, "priority").OrderBy(Function(p) p).ToArray())
        Dim plan = Timeline("ProjectPlanTimeline", "Project", "projectid=1")
        ' The plan has two items, yet its groups are the three stages taken from the group view's
        ' rows.
        Assert.Equal(2, plan.Items.Count)
        Assert.Equal({1, 2, 3}, Ids(plan.Groups, "stageid"))
        Assert.Null(plan.TimelineSetting.GroupContentTemplate)
    End Sub

    <Fact>
    Public Sub TimelineRefusesAPlainWhereAndASettingOfAnotherObject()
        SignIn()
        Dim plain = Assert.Throws(Of LocalizedException)(Function() Job("Timeline/GetTimeline", New With {.PageName = "", .ModuleName = "TasksTimeline", .ObjectName = "Project",
            .ObjectWhere = "projectid=1", .SearchId = "", .FilterValues = CType(Nothing, filterHelper())}))
        ' A plain where and a setting for another object both give
        ' C_SELECTOR_INVALID_CONFIGURATION, while a module without any setting gives
        ' C_PLEASE_SPECIFY_SETTINGNAME.
        Assert.Equal(TRANSLATIONS.C_SELECTOR_INVALID_CONFIGURATION, plain.Message)
        Assert.Equal(TRANSLATIONS.C_SELECTOR_INVALID_CONFIGURATION, Assert.Throws(Of LocalizedException)(Function() Timeline("ProjectTimelineMismatch", "Project", "projectid=1")).Message)
        Assert.Equal(TRANSLATIONS.C_PLEASE_SPECIFY_SETTINGNAME, Assert.Throws(Of LocalizedException)(Function() Timeline("WelcomeNote", "Project", "projectid=1")).Message)
    End Sub

    <Fact>
    Public Sub MasterTableRowIsInsertedReadUpdatedAndDeleted()
        SignIn()
        Dim settings = Job("MasterTable/GetSettings", New With {.TableName = "paymentterms"})
        Assert.Equal("Payment terms", settings.Title)
        Assert.Equal({"termid", "name", "days"}, CType(settings.Columns, IEnumerable(Of Object)).Select(Function(c) CStr(c.Name)).ToArray())
        ' A Guid in "N" form makes the name unique, so repeated runs never meet an earlier row of
        ' the same name.
        Dim name = "Term " & Guid.NewGuid().ToString("N")
        Dim row = Job("MasterTable/Insert", New With {.TableName = "paymentterms", .values = Pairs("name", name, "days", 45)})
        Dim id = CInt(row("termid"))
        Assert.Equal(45, CInt(row("days")))
        Dim rows = CType(Job("MasterTable/GetTableData", New With {.TableName = "paymentterms"}), List(Of BaseCollection))
        Assert.Equal(name, CStr(rows.Single(Function(r) CInt(r("termid")) = id)("name")))
        ' The values also try to set termid to 1, yet the returned row keeps its own id, so key
        ' columns in the values do not move the row.
        Dim updated = Job("MasterTable/Update", New With {.TableName = "paymentterms", .keys = Pairs("termid", id), .values = Pairs("days", 90, "termid", 1)})
        Assert.Equal(90, CInt(updated("days")))
        Assert.Equal(id, CInt(updated("termid")))
        ' The first delete reports True; the second finds no row and reports False.
        Assert.True(CBool(Job("MasterTable/Delete", New With {.TableName = "paymentterms", .keys = Pairs("termid", id)})))
        Assert.False(CBool(Job("MasterTable/Delete", New With {.TableName = "paymentterms", .keys = Pairs("termid", id)})))
        Assert.DoesNotContain(CType(Job("MasterTable/GetTableData", New With {.TableName = "paymentterms"}), List(Of BaseCollection)), Function(r) CInt(r("termid")) = id)
    End Sub

    <Fact>
    Public Sub MasterTableTakesOnlyItsColumnsWithTheirRequiredValuesFromItsProfiles()
        SignIn()
        ' Each insert is refused in turn: a missing name, an empty name, an unknown column rate,
        ' and days given as text.
        Assert.Throws(Of LocalizedException)(Function() Job("MasterTable/Insert", New With {.TableName = "paymentterms", .values = Pairs("days", 5)}))
        Assert.Throws(Of LocalizedException)(Function() Job("MasterTable/Insert", New With {.TableName = "paymentterms", .values = Pairs("name", "", "days", 5)}))
        Assert.Throws(Of LocalizedException)(Function() Job("MasterTable/Insert", New With {.TableName = "paymentterms", .values = Pairs("name", "x", "rate", 5)}))
        ' Strict mode: a value that is not one of the column's is refused, not stored as another.
        Assert.Throws(Of LocalizedException)(Function() Job("MasterTable/Insert", New With {.TableName = "paymentterms", .values = Pairs("name", "x", "days", "lots")}))
        ' An update without keys is refused, and so is users as a master table.
        Assert.Throws(Of LocalizedException)(Function() Job("MasterTable/Update", New With {.TableName = "paymentterms", .keys = Pairs(), .values = Pairs("days", 5)}))
        Assert.Throws(Of LocalizedException)(Function() Job("MasterTable/GetSettings", New With {.TableName = "users"}))
        SignIn("user", "user123")
        ' The other user is refused the table data; the refusal wraps an inner LocalizedException
        ' of Warning severity.
        Dim refused = Assert.Throws(Of LocalizedException)(Function() Job("MasterTable/GetTableData", New With {.TableName = "paymentterms"}))
        Assert.Equal(LocalizedException.SeverityTypes.Warning, Assert.IsType(Of LocalizedException)(refused.InnerException).Severity)
    End Sub
End Class
