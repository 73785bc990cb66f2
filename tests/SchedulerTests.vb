Imports MySqlConnector
Imports OBRIVIA.Exceptions

' The scheduler jobs rest on hidden strings: the name of the scheduler settings object, the query of a
' scheduler's objects and the comparisons of a date range. With the StringTable stand-in each job stops
' where it first needs one; these tests assert where, and what the code computes before it.
Public Class SchedulerTests
    ''' <summary>
    ''' Runs a job that must throw a LocalizedException and hands that exception back, so each test
    ''' can check its message or its base exception.
    ''' </summary>
    Private Shared Function Stops(job As Func(Of Object)) As LocalizedException
        Return Assert.Throws(Of LocalizedException)(Function() job())
    End Function

    ''' <summary>
    ''' Calls GetSchedulerResult over a February-to-April range with fixed appointment field names,
    ''' so only the object and view names differ between tests.
    ''' </summary>
    Private Shared Function Result(objectName As String, viewName As String) As Object
        Return Scheduler.GetSchedulerResult(objectName, viewName, "2026-02-01", "2026-04-01", "startdate", "enddate", "starttime", "endtime", "duration",
                                            "{subject}", {"appointmentid"}, "color", "userid", "", "textcolor", Nothing, "UserId", "allday")
    End Function

    ''' <summary>
    ''' Builds the one scheduler config passed to GetSchedulerViewConfig: the Appointment object and
    ''' Schedule view, with startdate, color and appointmentid as its start field, colour field and
    ''' key.
    ''' </summary>
    Private Shared Function Appointments() As SchedulerView.SchedulerConfigResult()
        Return {New SchedulerView.SchedulerConfigResult With {.ObjectName = "Appointment", .ViewName = "Schedule", .StartDateField = "startdate",
                                                              .ColorField = "color", .Key = New List(Of String) From {"appointmentid"}}}
    End Function

    <Fact>
    Public Sub TemplateOfASchedulerModuleStopsAtTheHiddenSettingsObject()
        SignIn()
        ' A module that has a scheduler stops when its settings object is looked up, with an
        ' Unknown object message.
        Assert.StartsWith("Unknown object", Stops(Function() Scheduler.GetSchedulerTemplate("AppointmentsCalendar")).Message)
    End Sub

    <Fact>
    Public Sub TemplateOfAModuleWithoutSchedulerReadsTheModulesOwnObject()
        SignIn()
        ' AppointmentsList has no scheduler, so the message names its own Appointments object; an
        ' unknown module ends in a null reference as the base exception.
        Assert.Contains("of Appointments", Stops(Function() Scheduler.GetSchedulerTemplate("AppointmentsList")).Message)
        Assert.IsType(Of NullReferenceException)(Stops(Function() Scheduler.GetSchedulerTemplate("NoSuchModule")).GetBaseException())
    End Sub

    <Fact>
    Public Sub SchedulerObjectsStopAtTheirHiddenQuery()
        SignIn()
        ' The scheduler's name alone is no query: its rows are Nothing.
        Assert.IsType(Of NullReferenceException)(Stops(Function() Scheduler.GetSchedulerConfig("DemoCalendar")).GetBaseException())
    End Sub

    <Fact>
    Public Sub ResultStopsAtTheDateRangeWhoseComparisonsAreHidden()
        SignIn()
        ' The object and the view are both known, so the call reaches the database and the base
        ' exception is a MySqlException.
        Assert.IsType(Of MySqlException)(Stops(Function() Result("Appointment", "Schedule")).GetBaseException())
    End Sub

    <Fact>
    Public Sub ResultNamesAnUnknownObjectOrViewBeforeItQueries()
        SignIn()
        ' An unknown object or view is named in the message before any query runs.
        Assert.StartsWith("Unknown object Appointmentz", Stops(Function() Result("Appointmentz", "Schedule")).Message)
        Assert.Equal("Unknown view Agenda.", Stops(Function() Result("Appointment", "Agenda")).Message)
    End Sub

    <Fact>
    Public Sub ViewConfigStopsAtTheHiddenSettingsObject()
        SignIn()
        Assert.StartsWith("Unknown object", Stops(Function() SchedulerView.GetSchedulerConfig("AppointmentsCalendar")).Message)
    End Sub

    <Fact>
    Public Sub ViewEventsComeThroughTheStartAndStopAtTheHiddenDateRange()
        NewSession()
        CallStart("/login", "{""user"":""admin"",""password"":""admin123""}")
        ' Through the start, an empty SchedulerConfig answers 200 with an empty JSON array, while
        ' the direct call with one config reaches the database and throws.
        Dim none = CallStart("/SchedulerView/GetSchedulerViewConfig", "{""ObjName"":""Appointments"",""ObjectWhere"":"""",""ModuleName"":""AppointmentsCalendar""," &
                             """Start"":""2026-02-01"",""End"":""2026-04-01"",""AdditionalWhere"":null,""SchedulerConfig"":[]}")
        Assert.Equal(Tuple.Create(200, "[]"), none)
        Dim ex = Stops(Function() SchedulerView.GetSchedulerViewConfig("Appointments", "", "AppointmentsCalendar", "2026-02-01", "2026-04-01", Nothing, Appointments()))
        Assert.IsType(Of MySqlException)(ex.GetBaseException())
    End Sub

    <Fact>
    Public Sub HolidaysStopAtTheHiddenSettingsObject()
        SignIn()
        ' The holidays, the year config and the combo all stop at the lookup of the settings
        ' object, with an Unknown object message.
        Assert.StartsWith("Unknown object", Stops(Function() SchedulerYear.GetSchedulerHolidays("AppointmentsYear", "2026-01-01", "2027-01-01")).Message)
    End Sub

    <Fact>
    Public Sub YearConfigStopsAtTheHiddenSettingsObject()
        SignIn()
        Assert.StartsWith("Unknown object", Stops(Function() SchedulerYear.GetSchedulerYearConfig("Appointments", "", "AppointmentsYear", "2026-01-01", "2027-01-01", Nothing, "")).Message)
    End Sub

    <Fact>
    Public Sub ComboStopsAtTheHiddenSettingsObject()
        SignIn()
        Assert.StartsWith("Unknown object", Stops(Function() SchedulerYear.GetSchedulerCombo("AppointmentsCalendar")).Message)
    End Sub
End Class
