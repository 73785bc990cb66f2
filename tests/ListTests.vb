Imports OBRIVIA.Environment
Imports OBRIVIA.Filtering
Imports OBRIVIA.Objects
Imports OBRIVIA.Objects.Settings
Imports OBRIVIA.Utilities.Cryptography
Imports OBRIVIA.Web

Public Class ListTests
    ''' <summary>
    ''' Id of a saved search definition, used both as GetSearch's search id and as the key into
    ''' LoadFilters' answer.
    ''' </summary>
    Private Const CustomerSearch As String = "5e1a0c3b-7d2f-4a61-9b84-1c0d2e3f4a01"

    Private Shared Function Names(rows As IEnumerable(Of OBRIVIA.Utilities.General.BaseCollection)) As String()
        ' Keeps row order, so assertions can check how a list is sorted.
        Return rows.Select(Function(r) r("name").ToString()).ToArray()
    End Function

    Private Shared Function CustomersList(Optional order As List(Of PropertyOrder) = Nothing, Optional where As String = "", Optional presetId As String = Nothing) As List.ListHelper
        ' Calls GetList for the CustomersList module at page 0, leaving the other arguments empty
        ' so that tests set only the order, the where and the preset.
        Return List.GetList("", where, "CustomersList", "", 0, order, "", "", Nothing, Nothing, "", "", Nothing, presetId)
    End Function

    <Fact>
    Public Sub ListPagesAreOrderedAndTheEncryptedQueryGivesTheNextPageAndTheCount()
        SignIn()
        ' Sorting by name descending, the first page is expected to hold three rows.
        Dim found = CustomersList(New List(Of PropertyOrder) From {New PropertyOrder With {.PropertyName = "name", .Asc = False}})
        Assert.Equal({"Evergreen Labs", "Delta Foods", "Cedar & Co"}, Names(found.Template.TableData))
        Assert.Equal("CustomerCards", found.Template.Id)
        Assert.Equal("Customer", found.ChildObjectName)
        Assert.Equal({"New", "Basket"}, found.Buttons.Keys.ToArray())
        Assert.True(found.TemplateToolbarCollection.Contains("CustomersRow"))
        ' TableSQL is the list's encrypted query; with five customers and a page size of 3, page 0
        ' holds rows 1 to 3 and page 1 holds the last two.
        Dim nextPage = List.GetPageList("Customers", found.Template.TableSQL, 1, 3, True, Nothing, "", "")
        Assert.Equal({"Blue Harbor", "Acme Tools"}, Names(nextPage))
        ' Rows come back without the raw customerid key.
        Assert.False(nextPage(0).ContainsKey("customerid"))
        Assert.Equal(5, List.GetCount("Customers", found.Template.TableSQL, Nothing, "", ""))
        ' A query string that is not encrypted is refused with LocalizedException.
        Assert.Throws(Of OBRIVIA.Exceptions.LocalizedException)(Function() List.GetCount("Customers", "not encrypted", Nothing, "", ""))
    End Sub

    <Fact>
    Public Sub ListsKeepToTheProfilesVisibleRecordsAndButtons()
        SignIn("user", "user123")
        Dim found = CustomersList()
        ' The plain user's profile is expected to see 4 of the 5 customers, only the Basket button
        ' and no row buttons.
        Assert.Equal(4, List.GetCount("Customers", found.Template.TableSQL, Nothing, "", ""))
        Assert.Equal({"Basket"}, found.Buttons.Keys.ToArray())
        Assert.Empty(found.RowButtons)
    End Sub

    <Fact>
    Public Sub AnEncryptedWhereAndAPresetFilterTheList()
        SignIn()
        Dim enc As New Encryption()
        Assert.Equal({"Blue Harbor"}, Names(CustomersList(where:=enc.Encrypt("[city] = 'Lisbon'")).Template.TableData))
        ' The where must be encrypted, and the same clause in plain text throws.
        Assert.Throws(Of OBRIVIA.Exceptions.LocalizedException)(Function() CustomersList(where:="[city] = 'Lisbon'"))
        ' The Spanish preset filters the list to two rows and is listed among the answer's
        ' Presets.
        Dim spanish = CustomersList(presetId:="Spanish")
        Assert.Equal({"Acme Tools", "Delta Foods"}, Names(spanish.Template.TableData))
        Assert.True(spanish.Presets.ContainsKey("Spanish"))
    End Sub

    <Fact>
    Public Sub AModuleWithItsOwnQueryListsTheQuerysRows()
        SignIn()
        Dim found = List.GetList("", "", "OrdersByCountry", "", 0, Nothing, "", "", Nothing, Nothing, "", "")
        ' A module with its own query is expected to get the default grid template.
        Assert.True(found.Template.IsDefaultGrid)
        Assert.Equal({"Portugal", "Spain"}, found.Template.TableData.Select(Function(r) r("country").ToString()).OrderBy(Function(c) c).ToArray())
        Assert.Equal("Orders by country", found.Title)
    End Sub

    <Fact>
    Public Sub SearchesApplyTheFilterValues()
        SignIn()
        ' The filterHelper limits country to Spain, and the template type becomes Search.
        Dim found = List.GetSearch("", "", "CustomersList", "", 0, Nothing, "", "", CustomerSearch,
                                   {New filterHelper With {.ObjectName = "Customer", .PropertyName = "country", .Values = {"Spain"}}})
        Assert.Equal({"Acme Tools", "Delta Foods"}, Names(found.Template.TableData))
        Assert.Equal(TemplateType.Search, found.Template.TemplateType)
        Dim noCollection = Assert.Throws(Of OBRIVIA.Exceptions.LocalizedException)(Function() List.GetSearch("", "", "UsersList", "", 0, Nothing, "", "", Nothing, Nothing))
        ' UsersList without a search id is expected to throw a LocalizedException that wraps
        ' another LocalizedException.
        Assert.IsType(Of OBRIVIA.Exceptions.LocalizedException)(noCollection.InnerException)
    End Sub

    <Fact>
    Public Sub FiltersAndSavedSearchesAreThoseOfTheUser()
        SignIn("user", "user123")
        ' LoadFilters answers searches keyed by id; the user's filters include country but not
        ' createdon.
        Dim filters = List.LoadFilters("Customers")(CustomerSearch).Properties.Values.Select(Function(p) p.PropertyName).ToArray()
        Assert.Contains("country", filters)
        Assert.DoesNotContain("createdon", filters)
        ' The user's saved searches are expected in this order.
        Assert.Equal({"Portugal", "Iberia"}, List.LoadUserSavedSearches("Customers").Values.Select(Function(s) s.Name).ToArray())
    End Sub

    <Fact>
    Public Sub TheEditModeAnswersTheDropdownsWithTheirValues()
        SignIn()
        ' Passing edit as the eighth argument is expected to fill each property's DropDownValues.
        Dim found = List.GetList("", "", "CustomersList", "", 0, Nothing, "", "edit", Nothing, Nothing, "", "")
        Assert.Equal({"France", "Germany", "Portugal", "Spain"}, found.Properties("country").DropDownValues.Select(Function(v) v("country").ToString()))
        Assert.True(found.CanInsert)
    End Sub

    <Fact>
    Public Sub TableDataKeysBecomeTokensOfTheRecords()
        SignIn()
        Dim rows = List.SetTableDataKeys(New List(Of OBRIVIA.Utilities.General.BaseCollection) From {
            New OBRIVIA.Utilities.General.BaseCollection From {{"customerid", 2}, {"name", "Blue Harbor"}}}, "Customers", True)
        Assert.False(rows(0).ContainsKey("customerid"))
        Assert.Equal("Customer", rows(0)("ReferencedObjectName"))
        ' The raw key is replaced by a reference object name, an encrypted select sentence that
        ' decrypts to the customerid test and UniqueKeyValue 2.
        Assert.Equal("([customers].[customerid] = 2)", New Encryption().DeCrypt(rows(0)("KeySelectSentence").ToString()))
        Assert.Equal(2, CInt(rows(0)("UniqueKeyValue")))
    End Sub

    <Fact>
    Public Sub BagPageHasTheIdsOfTheRecordsOfTheWhere()
        SignIn()
        ' Unlike GetList, GetBagPage takes a plain where clause and answers the matching ids, here
        ' 1 and 4.
        Assert.Equal({1, 4}, List.GetBagPage("Customer", "[country] = 'Spain'").Select(Function(id) CInt(id)).ToArray())
    End Sub

    <Fact>
    Public Sub ToolbarsNamedInATemplateAreLoadedWithTheUsersRights()
        SignIn("user", "user123")
        ' Toolbar markers in both the header and the body are expected to be found.
        Dim template As New Template With {.Header = "{toolbar|CustomersRow}", .Body = "{toolbar|OrdersList}{name}"}
        Dim toolbars = List.ParseToolbars(template, New EntityCollection("Customers", Nothing, GlobalVars.ConfToken))
        Assert.Equal({"CustomersRow", "OrdersList"}, toolbars.Keys.OrderBy(Function(k) k).ToArray())
        ' For the plain user, CustomersRow is expected to load with an empty toolbar.
        Assert.Empty(toolbars("CustomersRow").Toolbar)
    End Sub
End Class

Public Class ListModuleTests
    Inherits RestoresTables

    Public Sub New()
        ' Hands the base the modules table, which this test rewrites.
        MyBase.New("modules")
    End Sub

    <Fact>
    Public Sub AModuleWithItsOwnQueryAndATemplateGivesThePageAsked()
        SignIn()
        Using dm As New OBRIVIA.Data.DataManager(OBRIVIA.Data.ConnectionStringCollection.ConfigurationId)
            ' Gives CustomersList its own query, ordered by customerid, and the card template.
            Assert.True(dm.Execute("update [modules] set [sqlsentence] = 'select [customerid], [name] from [customers] order by [customerid]', [templateid] = 'CustomerCards' where [modulename] = 'CustomersList'", Nothing))
        End Using
        ' Page 1 (the fifth argument), at three rows a page, is expected to hold customers four
        ' and five.
        Dim second = List.GetList("", "", "CustomersList", "", 1, Nothing, "", "", Nothing, Nothing, "", "")
        Assert.Equal({"Delta Foods", "Evergreen Labs"}, second.Template.TableData.Select(Function(r) r("name").ToString()).ToArray())
    End Sub
End Class
