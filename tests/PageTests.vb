Imports OBRIVIA.Exceptions
Imports OBRIVIA.Utilities.General

Public Class PageTests
    ''' <summary>
    ''' Passes only when the call throws a LocalizedException whose inner exception is itself a
    ''' LocalizedException of Warning severity, the shape each refusal in this class shares.
    ''' </summary>
    Private Shared Sub AssertRefused(call_ As Action)
        Dim refused = Assert.Throws(Of LocalizedException)(call_)
        Assert.Equal(LocalizedException.SeverityTypes.Warning, Assert.IsType(Of LocalizedException)(refused.InnerException).Severity)
    End Sub

    <Fact>
    Public Sub PageByNameDropsOtherTabsTranslatesTheTitleAndAddsTheGlobalScripts()
        SignIn()
        ' Only the modules of the Customer tab are kept, the title is the Customer caption, and
        ' the script opens with the culture and closes with the page name.
        Dim p = Page.GetPageByName("CustomerView", "Customer", "customerid=1")
        Assert.Equal({"CustomerForm", "CustomerTabs"}, p.Modules.Keys.ToArray())
        Assert.Equal("Customer", p.Descrip)
        Assert.StartsWith("var culture = ""en"";", p.Script)
        Assert.EndsWith("var page = ""CustomerView"";", p.Script)
        SignIn("user", "user123")
        ' The same page for the plain user gives the translated title Cliente, so the title
        ' follows the signed-in user.
        Assert.Equal("Cliente", Page.GetPageByName("CustomerView", "Customer", "customerid=1").Descrip)
        ' For the plain user, OrdersPage and CustomerView asked with the Order or Orders objects
        ' are all refused with a warning.
        AssertRefused(Sub() Page.GetPageByName("OrdersPage", "", ""))
        AssertRefused(Sub() Page.GetPageByName("CustomerView", "Order", "orderid=1"))
        AssertRefused(Sub() Page.GetPageByName("CustomerView", "Orders", ""))
    End Sub

    <Fact>
    Public Sub PageByObjectFindsAPageTheUserMayViewAndFillsRelatedDefaults()
        SignIn()
        ' For a collection with no where clause, CustomerOrdersEdit gets no defaults at all.
        Assert.Null(Page.GetPageByObject("Edit", "Customers", "", False).Modules("CustomerOrdersEdit").ObjectDefaults)
        ' Record customerid=1 exists, so CustomerOrdersEdit gets customerid 1 as a default and
        ' stays shown; customerid=99 finds no record, so that module starts hidden while
        ' CustomerForm does not.
        Dim edit = Page.GetPageByObject("Edit", "Customer", "customerid=1", False)
        Assert.Equal("CustomerEdit", edit.PageName)
        Assert.Equal(1, CInt(edit.Modules("CustomerOrdersEdit").ObjectDefaults("customerid")))
        Assert.False(edit.Modules("CustomerOrdersEdit").InitHidden)
        Dim created = Page.GetPageByObject("Edit", "Customer", "customerid=99", False)
        Assert.True(created.Modules("CustomerOrdersEdit").InitHidden)
        Assert.False(created.Modules("CustomerForm").InitHidden)
        SignIn("user", "user123")
        ' Asking for the View type of Customer finds CustomerView for the plain user, while Order
        ' is refused.
        Assert.Equal("CustomerView", Page.GetPageByObject("View", "Customer", "customerid=2", False).PageName)
        AssertRefused(Sub() Page.GetPageByObject("View", "Order", "orderid=1", False))
    End Sub

    <Fact>
    Public Sub ObjectDefaultsNeedAPageTypeThatExists()
        SignIn("user", "user123")
        ' Defaults come from record customerid=4 even for the plain user; an unknown page type
        ' such as Print throws.
        Dim p = Page.GetPageObjectDefaults("Edit", "Customer", "customerid=4")
        Assert.Equal(4, CInt(p.Modules("CustomerOrdersEdit").ObjectDefaults("customerid")))
        Assert.Throws(Of LocalizedException)(Sub() Page.GetPageObjectDefaults("Print", "Customer", "customerid=4"))
    End Sub

    <Fact>
    Public Sub TabModulesAreThoseOfTheTabFilledFromTheRecord()
        SignIn()
        ' Only the modules of CustomerTabs come back, in that order; the notes module's enabled
        ' SQL carries the record's filter written as [customerid] = 2, and the orders module gets
        ' customerid 2 as a default.
        Dim tabs = Page.GetPageTabModules("Customer", "customerid=2", "CustomerTabs")
        Assert.Equal({"CustomerOrders", "CustomerNotes"}, tabs.Keys.ToArray())
        Assert.Contains("[customerid] = 2", tabs("CustomerNotes").SQLEnabled)
        Assert.Equal(2, CInt(tabs("CustomerOrders").ObjectDefaults("customerid")))
    End Sub

    <Fact>
    Public Sub ModuleManagerAndPageConfigAreForDesignersOnly()
        SignIn()
        ' The admin gets the two modules of Home; the plain user is refused both the module
        ' manager and saving the page config.
        Assert.Equal(2, Page.GetModuleManagerModules("Home").Modules.Count)
        SignIn("user", "user123")
        AssertRefused(Sub() Page.GetModuleManagerModules("Home"))
        AssertRefused(Sub() Page.SavePageConfig("Home", "OneColumn", "", Nothing))
    End Sub

    <Fact>
    Public Sub HelpPageIsReadById()
        SignIn("user", "user123")
        Assert.Equal("Customers", Page.GetHelpById("customers").Title)
        ' An unknown help id answers Nothing rather than throwing.
        Assert.Null(Page.GetHelpById("none"))
    End Sub

    ' These jobs rest on hidden strings (queries, procedure and parameter names): with the
    ' StringTable stand-in they stop where the code first needs one.
    <Fact>
    Public Sub JobsOnHiddenStringsStopAtTheStandIn()
        SignIn()
        Assert.Throws(Of NullReferenceException)(Sub() Page.GetSetModuleViewers("1", "CustomerForm", "Customer", "customerid=1"))
        Dim ex = Assert.Throws(Of Exception)(Sub() Page.GetExternalAuth("Maps"))
        Assert.Contains("Maps", ex.Message)
        Assert.NotNull(ex.InnerException)
        Assert.Throws(Of ArgumentException)(Function() Page.ParseStringByValues("Hello {name}", {New KeyValuePairs("name", "Ann")}))
    End Sub
End Class

''' <summary>
''' Kept apart from PageTests because it edits objectrights, which the base class writes back after
''' the test.
''' </summary>
Public Class PageRightsTests
    Inherits RestoresTables

    Public Sub New()
        MyBase.New("objectrights")
    End Sub

    <Fact>
    Public Sub ObjectDefaultsNeedTheRightToViewTheRecord()
        Using dm As New OBRIVIA.Data.DataManager(OBRIVIA.Data.ConnectionStringCollection.ConfigurationId)
            ' Takes away the view right of profile 2 on Customer; afterwards the plain user is
            ' refused the defaults of customer 4 that PageTests shows it can read.
            Assert.True(dm.Execute("update [objectrights] set [canview] = 0 where [profileid] = 2 and [objectname] = 'Customer'", Nothing))
        End Using
        SignIn("user", "user123")
        Assert.Throws(Of LocalizedException)(Function() Page.GetPageObjectDefaults("Edit", "Customer", "customerid=4"))
    End Sub
End Class
