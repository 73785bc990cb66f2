Imports OBRIVIA.Data
Imports OBRIVIA.Exceptions
Imports OBRIVIA.Objects
Imports OBRIVIA.Objects.Settings
Imports OBRIVIA.Utilities.Cryptography
Imports OBRIVIA.Utilities.General
Imports OBRIVIA.Web

Public Class EditTests
    Inherits RestoresTables

    Public Sub New()
        ' Names the two configuration tables that the layout and dependency tests write to.
        MyBase.New("Sys_ObjectsPropertyConfig", "Sys_FilterDependencies")
    End Sub

    ''' <summary>
    ''' Id of a seeded search; the filter-dependency calls below take it as their first argument.
    ''' </summary>
    Private Const CustomerSearch As String = "5e1a0c3b-7d2f-4a61-9b84-1c0d2e3f4a01"

    Private Shared Function Pairs(ParamArray values As String()) As KeyValuePairs()
        ' Alternating name and value strings become pairs, e.g. Pairs("city", "Rome") gives one
        ' pair. Integer division drops a trailing odd value.
        Return Enumerable.Range(0, values.Length \ 2).Select(Function(i) New KeyValuePairs(values(2 * i), values(2 * i + 1))).ToArray()
    End Function

    Private Shared Function Config(objectName As String) As ObjectPropertyCollection
        ' The configuration is read anew on each call, so checks after a change see its current
        ' state.
        Return GlobalVars.ConfToken.ObjectsConfiguration(objectName).Properties
    End Function

    <Fact>
    Public Sub EditTemplateReadsTheRecordFillsDefaultsOfANewOneAndClearsTheKeysOfAClone()
        SignIn()
        Dim existing = Edit.GetEditTemplate("Customer", "customerid=1", "", Nothing, "", False)
        Assert.Equal("CustomerForm", existing.Template.Id)
        Assert.Equal("Acme Tools", existing.Template.Data("name").Value)
        Assert.Contains("auto", existing.TemplateList.Keys)
        ' A new record takes the given city, Rome, and the object's default country, Spain. Asking
        ' for "auto" yields the template with Id "default".
        Dim created = Edit.GetEditTemplate("Customer", "", "", Pairs("city", "Rome"), "auto", False)
        Assert.Equal("default", created.Template.Id)
        Assert.Equal("Rome", created.Template.Data("city").Value)
        Assert.Equal("Spain", created.Template.Data("country").Value)
        ' A clone clears the key and ObjectWhere but keeps the record's other values.
        Dim clone = Edit.GetEditTemplate("Customer", "customerid=1", "", Nothing, "", True)
        Assert.Null(clone.Template.Data("customerid").Value)
        Assert.Equal("", clone.ObjectWhere)
        Assert.Equal("Acme Tools", clone.Template.Data("name").Value)
    End Sub

    <Fact>
    Public Sub ReportParamsTakeTheirDefaultsAndTheModulesButtons()
        SignIn()
        Dim report = Edit.GetReportParamsTemplate("Customer", "customerid=1", "CustomerOrders", "CustomerOrders", Nothing)
        Assert.Equal({"CustomerId", "FromDate"}, report.Properties.Keys.ToArray())
        Assert.Equal("Orders of a customer", report.Title)
        Assert.Equal("customerid=1", report.Buttons("New").Values)
        ' Both report params come back even though only CustomerId is given.
        Dim params = Edit.ReportParamsDefaults(New ReportSettings("CustomerOrders").Params, Nothing, Pairs("CustomerId", "4"))
        Assert.Equal(2, params.Count)
        ' An unknown report name is refused with a LocalizedException.
        Assert.Throws(Of LocalizedException)(Function() Edit.GetReportParamsTemplate("", "", "CustomerOrders", "NoSuchReport", Nothing))
    End Sub

    <Fact>
    Public Sub PropertyConfigIsTheObjectsOrTheProcesssOrTheReports()
        SignIn()
        ' The first argument picks the source: empty for the object, "process" or "report". A
        ' Nothing object name throws.
        Assert.Equal("Country", Edit.GetPropConfig("", "Customer", "country").Label)
        Assert.Equal("CustomerCityChange", Edit.GetPropConfig("process", "CustomersByCountry", "City").OnChangeProcessName)
        Assert.Equal("System.DateTime", Edit.GetPropConfig("report", "CustomerOrders", "FromDate").DataType)
        Assert.Throws(Of LocalizedException)(Function() Edit.GetPropConfig("", Nothing, "name"))
    End Sub

    <Fact>
    Public Sub CombosListTheValuesOfTheEncryptedQueryAndOfViews()
        SignIn()
        ' The last argument is an extra filter. An encrypted filter narrows the list to one row,
        ' while plain text is refused with a LocalizedException.
        Dim countries = Edit.GetComboData("", "Customer", "country", Edit.GetPropConfig("", "Customer", "country").SQLSentence, "", "", 0, "")
        Assert.Equal({"France", "Germany", "Portugal", "Spain"}, countries.Select(Function(r) r("country").ToString()).ToArray())
        Dim spain = New Encryption().Encrypt("[country] = 'Spain'")
        Assert.Single(Edit.GetComboData("", "Customer", "country", Edit.GetPropConfig("", "Customer", "country").SQLSentence, "", "", 0, spain))
        Assert.Throws(Of LocalizedException)(Function() Edit.GetComboData("", "Customer", "country", Edit.GetPropConfig("", "Customer", "country").SQLSentence, "", "", 0, "[country] = 'Spain'"))
        Dim byView = DirectCast(Edit.GetComboTextByView("Customer", "Countries", "country", "Spain"), List(Of BaseCollection))
        Assert.Equal("Spain", Assert.Single(byView)("country"))
        ' Unfiltered, the view gives all four countries. The encrypted LIKE filter leaves only
        ' Portugal, and the same filter as plain text is refused.
        Assert.Equal(4, Edit.GetComboDataView("Customer", "Countries", "country", "", 0, "", "", "", "").Count)
        Assert.Equal({"Portugal"}, Edit.GetComboDataView("Customer", "Countries", "country", "", 0, "", New Encryption().Encrypt("[country] like 'P%'"), "", "").Select(Function(r) r("country").ToString()).ToArray())
        Assert.Throws(Of LocalizedException)(Function() Edit.GetComboDataView("Customer", "Countries", "country", "", 0, "", "[country] like 'P%'", "", ""))
    End Sub

    <Fact>
    Public Sub DependenciesChangeTheDependingPropertiesFromTheValues()
        SignIn()
        ' Spain makes City visible. Its newSQL comes back encrypted and holds the country value in
        ' its filter.
        Dim actions = Edit.ProcessDependencies("", "CustomersByCountry", "", "Country", Pairs("Country", "Spain"))
        Dim city = Assert.Single(actions)
        Assert.Equal("City", city.PropertyName)
        Assert.True(city.changeVisibility AndAlso city.newVisibility)
        Assert.Contains("[country] = 'Spain'", New Encryption().DeCrypt(city.newSQL))
        ' Italy leaves City hidden.
        Assert.False(Edit.ProcessAllDependencies("", "CustomersByCountry", "", True, False, Pairs("Country", "Italy"))(0).newVisibility)
        ' Results for a list of rows come back keyed by each row's RowId.
        Dim byRow = Edit.ProcessAllListDependencies(New List(Of Edit.ObjectRowDependencyHelper) From {
            New Edit.ObjectRowDependencyHelper With {.RowId = "r1", .ObjectName = "Customer", .IsNew = True, .Properties = Pairs("country", "Spain")}})
        Assert.True(byRow.ContainsKey("r1"))
        Dim filters = Edit.ProcessFilterDependencies(CustomerSearch, "Customers", "Customer", "country", Pairs("country", "Spain"))
        Assert.Equal("city", Assert.Single(filters).PropertyName)
        Assert.Contains("[country] = 'Spain'", New Encryption().DeCrypt(filters(0).newSQL))
    End Sub

    <Fact>
    Public Sub ValidatorsRunTheirQueryOnTheValues()
        SignIn()
        ' The validator fails for a name that already exists and passes for a new one.
        Assert.False(Edit.ValidateProperty("Customer", "", "", "name", Pairs("name", "Acme Tools")))
        Assert.True(Edit.ValidateProperty("Customer", "", "", "name", Pairs("name", "Zeta Works")))
    End Sub

    <Fact>
    Public Sub DesignCallsAreForDesignersOnly()
        SignIn("user", "user123")
        ' A plain user is refused with an inner LocalizedException of Info severity. The other
        ' design calls below throw the same way.
        Dim refused = Assert.Throws(Of LocalizedException)(Function() Edit.InsertSeparator("", "Customer", "city", 1))
        Assert.Equal(LocalizedException.SeverityTypes.Info, DirectCast(refused.InnerException, LocalizedException).Severity)
        Assert.Throws(Of LocalizedException)(Function() Edit.GetNewProperties("Customer"))
        Assert.Throws(Of LocalizedException)(Function() Edit.SaveDependenciesConfig("Customer", "", "", "country", Nothing))
    End Sub

    <Fact>
    Public Sub LayoutChangesShowInTheNextReadOfTheConfiguration()
        SignIn()
        ' The new width is visible in the configuration read right after the resize.
        Assert.True(Edit.ResizeProperties("", {New Edit.PropertyResize With {.Name = "Customer", .PropertyName = "city", .PositionX = 1, .PositionY = 2, .Width = 3, .Height = 2}}))
        Assert.Equal(3, Config("Customer")("city").Width)
        Dim before = Config("Customer").Count
        ' The separator and the placeholder each add one property, hence the count rises by two.
        Assert.True(Edit.InsertSeparator("", "Customer", "city", 1))
        Assert.True(Edit.InsertPlaceHolder("", "Customer", "name", 0))
        Assert.Equal(before + 2, Config("Customer").Count)
        ' GetNewProperties lists the table's columns that are not yet configured properties.
        Assert.Equal({"customerid", "createdon"}, Edit.GetNewProperties("Customers").Take(2).ToArray())
    End Sub

    <Fact>
    Public Sub NewFieldsBecomeColumnsWithTheirProperties()
        SignIn()
        ' "f" plus eight hex characters gives a unique column name that is a valid identifier.
        Dim field = "f" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Try
            ' Type 1 is accepted and 999 is refused. The Finally block drops the new column,
            ' because customers is not among the tables this class restores.
            Assert.True(Edit.AddNewFields("Customer", field, 1))
            Assert.True(Config("Customer")(field).HasDefinition)
            Assert.DoesNotContain(field, Edit.GetNewProperties("Customer"))
            Assert.Throws(Of LocalizedException)(Function() Edit.AddNewFields("Customer", field & "x", 999))
        Finally
            Using dm As New DataManager(ConnectionStringCollection.ConfigurationId)
                dm.Execute("alter table [customers] drop column if exists [" & field & "]", Nothing)
            End Using
        End Try
    End Sub

    <Fact>
    Public Sub SavedDependenciesAreThoseTheNextEvaluationRuns()
        SignIn()
        ' The saved SQLVisible replaces {country} with the value, so Germany makes city hidden.
        Assert.True(Edit.SaveDependenciesConfig("Customer", "", "", "country", {New Edit.DependencyHelper With {
            .ObjectName = "Customer", .PropertyName = "country", .DependingPropertyName = "city", .Order = 1, .Active = True,
            .SQLVisible = "select '{country}' <> 'Germany'", .ConnStringId = "OBRIVIA"}}))
        Assert.False(Edit.ProcessDependencies("Customer", "", "", "country", Pairs("country", "Germany"))(0).newVisibility)
        ' Saving Nothing clears the object's dependencies, so the next evaluation returns no
        ' actions.
        Assert.True(Edit.SaveDependenciesConfig("Customer", "", "", "country", Nothing))
        Assert.Empty(Edit.ProcessDependencies("Customer", "", "", "country", Pairs("country", "Germany")))
        ' The filter dependency is saved under the search id; ProcessFilterDependencies then
        ' returns exactly one action for it.
        Assert.True(Edit.SaveFilterDependenciesConfig(CustomerSearch, "Customer", "country", {New Edit.DependencyFilterHelper With {
            .ObjectName = "Customer", .PropertyName = "country", .DependingObjectName = "Customer", .DependingPropertyName = "city", .Active = True,
            .SQLComboSentence = "select distinct [city], [city] from [customers] where [country] = {country} order by [city]", .Order = 1, .ConnStringId = "OBRIVIA"}}))
        Assert.Single(Edit.ProcessFilterDependencies(CustomerSearch, "Customers", "Customer", "country", Pairs("country", "Spain")))
    End Sub

    <Fact>
    Public Sub EditConfigIsTheObjectsPropertiesWithTheBasicTemplate()
        SignIn()
        Dim config = Edit.GetEditConfig("Customers")
        ' The edit configuration of the collection carries a Collection template and the object's
        ' properties.
        Assert.Equal(TemplateType.Collection, config.Template.TemplateType)
        Assert.True(config.Properties.Contains("name"))
    End Sub

    ' These rest on hidden strings (a default template's name, the parameter names of a combo's text,
    ' the object of detached properties): with the StringTable stand-in they stop there.
    <Fact>
    Public Sub JobsOnHiddenStringsStopAtTheStandIn()
        SignIn()
        Assert.Throws(Of LocalizedException)(Function() Edit.GetProcessParamsTemplate("", "", "CustomerOrders", "CustomersByCountry", Nothing))
        ' GetComboText returns DBNull.Value here rather than throwing.
        Assert.Equal(DBNull.Value, Edit.GetComboText("", "Customer", "country", Edit.GetPropConfig("", "Customer", "country").SQLSentence, "", "Spain", 0, "", "country"))
        Assert.Throws(Of LocalizedException)(Function() Edit.AddNewDetachedProperty("Customer", "notes", "Notes"))
    End Sub
End Class
