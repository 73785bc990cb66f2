Imports System.Runtime.CompilerServices
Imports OBRIVIA.Exceptions
Imports OBRIVIA.Utilities.General
Imports OBRIVIA.Web

Public Class ChartTests
    ''' <summary>A file of the repository, found from this source file's place.</summary>
    Private Shared Function RepoPath(relative As String, <CallerFilePath> Optional source As String = "") As String
        ' The CallerFilePath attribute fills source with this file's path at compile time, so
        ' callers must leave it out. The folder of this file is stepped up once with "..", and
        ' relative is appended to it. GetFullPath then collapses the "..". Example: source
        ' …/repo/tests/ChartTests.vb with relative "web/files" gives …/repo/web/files.
        Return Path.GetFullPath(Path.Combine(Path.GetDirectoryName(source), "..", relative))
    End Function

    <Fact>
    Public Sub EasyPieGivesTheRecordsValuesAndButtons()
        SignIn()
        ' The where text narrows the pie to customer 1, so Data must hold exactly one row; Single
        ' fails the test on zero or several rows. The Edit button's Values carries that record's
        ' key, "1".
        Dim pie = EasyPie.GetHTML("Customers", "customerid=1", "CustomerPie", "")
        Assert.Equal(2L, CLng(pie.Data.Single()("orders")))
        Assert.Equal(1580.5D, CDec(pie.Data.Single()("amount")))
        Assert.Equal("1", pie.Buttons("Edit").Values)
        ' Options is plain text, checked only for holding the barColor key.
        Assert.Contains("barColor", pie.Options)
    End Sub

    <Fact>
    Public Sub MapGivesTheMarkersOfTheRecordOrOfAll()
        SignIn()
        ' With a where clause only that record's marker comes back. Its lat and lng are strings
        ' with six decimals, compared as text.
        Dim marker As Map.MarkerHelper = Map.GetHTML("Customers", "customerid=2", "CustomerMarkers", "").Markers.Cast(Of Map.MarkerHelper)().Single()
        Assert.Equal({"Blue Harbor", "Lisbon, Portugal", "38.722300", "-9.139300"}, {marker.title, marker.address, marker.lat, marker.lng})
        ' With an empty object name and where, markers of all records are returned, so the test
        ' only checks that one known record is among them.
        Dim all = Map.GetHTML("", "", "CustomerMarkers", "")
        Assert.Contains(all.Markers.Cast(Of Map.MarkerHelper)(), Function(m) m.title = "Evergreen Labs" AndAlso m.lat = "52.520000")
        ' Options is the module's JSON text and is compared exactly, quotes included.
        Assert.Equal("{""zoom"":5}", all.Options)
        ' A module with no marker configuration gives an empty Markers list rather than an
        ' exception.
        Assert.Empty(Map.GetHTML("", "", "NewsFeed", "").Markers)
    End Sub

    ' The chart jobs read their settings from an object whose name is a hidden string: with the stand-in
    ' (an empty name) they stop there, at "Unknown object", before the chart's query runs.
    <Fact>
    Public Sub ChartJobsStopAtTheHiddenSettingsObject()
        SignIn()
        ' Both jobs end with the same localized message. The failure therefore comes from the
        ' settings read they share, not from either job's own arguments.
        Assert.Equal("Unknown object .", Assert.Throws(Of LocalizedException)(Function() Chart.GetHTML("Customer", "customerid=1", "", "OrdersChart", "")).Message)
        Assert.Equal("Unknown object .", Assert.Throws(Of LocalizedException)(Function() Chart.GetSettings("MonthlyBars")).Message)
    End Sub

    <Fact>
    Public Sub ChartSettingsAndOptionsAreReadForTheModule()
        SignIn()
        ' GetModule reads a module's configuration without running the chart. This lets the chart
        ' settings be checked even though the chart jobs above never get that far.
        Dim chart = GlobalVars.ConfToken.EnvironmentSettings.GetModule("OrdersChart")
        ' Params comes back as its raw text "period=month", not split into pairs.
        Assert.Equal({"MonthlyBars", "bar", "month", "serie", "amount", "period=month"}, {chart.ChartSettingName, chart.ChartTypeId, chart.Labels, chart.Series, chart.ChartValues, chart.Params})
        Assert.Equal(60, chart.Cache)
        Assert.True(GlobalVars.ConfToken.EnvironmentSettings.GetModule("OrdersMixedChart").ChartLineFill)
        Dim plain = GlobalVars.ConfToken.EnvironmentSettings.GetModule("CustomerPie")
        ' Settings a module leaves unset read back as empty strings, not Nothing, and its flags
        ' read back as False.
        Assert.Equal({"", "", ""}, {plain.ChartSettingName, plain.MixedChartTypes, plain.TransformFilePath})
        Assert.False(plain.ChartLineBorderDash)
        ' The settings table is read directly through an EntityObject with a bracketed-column
        ' filter, bypassing the chart jobs.
        Dim settings = New OBRIVIA.Objects.EntityObject("ChartSettings", "[chartsettingname] = 'MonthlyBars'", GlobalVars.ConfToken).GetData().Tables(0)
        Assert.Equal("top", settings.Rows.Cast(Of DataRow)().Single()("legendposition"))
        ' A filter that matches no row still returns a table with the full column schema. Column
        ' names can therefore be read from an empty result.
        Dim none = New OBRIVIA.Objects.EntityObject("ChartSettings", "[chartsettingname] = 'None'", GlobalVars.ConfToken).GetData().Tables(0)
        Assert.Empty(none.Rows)
        Assert.Contains("aspectratio", none.Columns.Cast(Of DataColumn)().Select(Function(c) c.ColumnName))
    End Sub

    ' The template type of an org chart is a hidden string: the stand-in's empty text is no TemplateType.
    <Fact>
    Public Sub OrgChartStopsAtTheHiddenTemplateType()
        SignIn()
        ' GetNodes wraps the underlying failure in a LocalizedException. The org chart module ends
        ' with an InvalidCastException inside, while a module that is no org chart ends with
        ' another LocalizedException inside.
        Dim ex = Assert.Throws(Of LocalizedException)(Function() OrgChart.GetNodes("", "", "CompanyOrgChart", ""))
        Assert.IsType(Of InvalidCastException)(ex.InnerException)
        Assert.IsType(Of LocalizedException)(Assert.Throws(Of LocalizedException)(Function() OrgChart.GetNodes("", "", "NewsFeed", "")).InnerException)
    End Sub

    ' Both feeds name their XSL params by hidden strings: XsltArgumentList refuses the stand-in's empty name.
    ' A feed module without its address stops before, at its own check.
    <Fact>
    Public Sub FeedsStopAtTheHiddenParamName()
        SignIn()
        Dim news = Assert.Throws(Of LocalizedException)(Function() OBRIVIA.UI.Rss.GetHTML("", "", "NewsFeed", ""))
        Assert.Equal("name", DirectCast(news.GetBaseException(), ArgumentNullException).ParamName)
        ' SQLFeed fails the same way as the RSS feed, with a null "name" at the bottom of the
        ' exception chain.
        Dim feed = Assert.Throws(Of LocalizedException)(Function() SQLFeed.GetHTML("Customer", "customerid=1", "OrdersFeed", ""))
        Assert.Equal("name", DirectCast(feed.GetBaseException(), ArgumentNullException).ParamName)
        ' GetBaseException returns the innermost exception. Finding a LocalizedException there
        ' means no library exception lies beneath, so the job failed on its own check.
        Assert.IsType(Of LocalizedException)(Assert.Throws(Of LocalizedException)(Function() OBRIVIA.UI.Rss.GetHTML("", "", "OrdersFeed", "")).GetBaseException())
    End Sub

    <Fact>
    Public Sub FeedsAreReadFromThisMachineAndTransformed()
        SignIn()
        ' The test repeats the feed job's steps by hand. It reads the module's transform path and
        ' feed path, both relative to web/files, and adds the heading param itself.
        Dim feedModule = GlobalVars.ConfToken.EnvironmentSettings.GetModule("NewsFeed")
        Dim webFiles = RepoPath("web/files")
        Dim xsl = Path.GetFullPath(Path.Combine(webFiles, feedModule.TransformFilePath))
        Dim args As New Xml.Xsl.XsltArgumentList()
        args.AddParam("heading", "", "Orders")
        ' AbsoluteUri turns the full disk path into a file URI, so GetXMLFromUrl reads the feed
        ' from disk.
        Dim feedXml = Util.GetXMLFromUrl(New Uri(Path.GetFullPath(Path.Combine(webFiles, feedModule.Path))).AbsoluteUri)
        Assert.Contains("<a href=""#news-1"">New office in Lisbon</a>", Util.GetHtmlFromXML(xsl, args, feedXml.OuterXml))
        Dim orders = New OBRIVIA.Data.DataManager("OBRIVIA").DataSet("select [orderid], [amount] from [orders] where [orderid] = 1")
        ' The same XSL is applied to a DataSet's XML. Line breaks and spaces are stripped first so
        ' the comparison doesn't depend on the transform's indentation. The amount reads 1200.00,
        ' with its two stored decimals.
        Assert.Contains("<caption>Orders</caption><tr><th>orderid</th><th>amount</th></tr><tr><td>1</td><td>1200.00</td></tr>",
                        Util.GetHtmlFromXML(xsl, args, orders.GetXml()).Replace(vbCr, "").Replace(vbLf, "").Replace(" ", ""))
        ' A random file name under feeds/ keeps runs from colliding. The folder is created first
        ' because it may not exist yet.
        Dim local = "feeds/" & Guid.NewGuid().ToString("N") & ".xml"
        Directory.CreateDirectory(Path.GetDirectoryName(GlobalVars.ConfToken.MapPath(local)))
        IO.File.WriteAllText(GlobalVars.ConfToken.MapPath(local), "<rss><channel><title>t</title></channel></rss>")
        ' Given a relative name rather than a URI, GetXMLFromUrl resolves it through the same
        ' MapPath mapping used to write the file.
        Assert.Equal("t", Util.GetXMLFromUrl(local).SelectSingleNode("/rss/channel/title").InnerText)
        IO.File.Delete(GlobalVars.ConfToken.MapPath(local))
        ' An unreachable host ends in a LocalizedException from GetXMLFromUrl rather than a raw
        ' network exception.
        Assert.Throws(Of LocalizedException)(Function() Util.GetXMLFromUrl("http://example.invalid/feed.xml"))
    End Sub

    ' The tests' procedure is named by a hidden string: with the stand-in no procedure runs, the collection
    ' stays empty, GetTests lists nothing and ExecuteTest finds no test of the id.
    <Fact>
    Public Sub TestJobsFindNoCollectionWithoutTheHiddenProcedureName()
        SignIn()
        ' GetTests lists nothing, and ExecuteTest wraps a KeyNotFoundException, so the job's
        ' lookup by test id found no entry.
        Assert.Empty(Test.GetTests())
        Assert.IsType(Of KeyNotFoundException)(Assert.Throws(Of LocalizedException)(Function() Test.ExecuteTest("Runs", "Tests.ChartTests", "Demo")).InnerException)
        Dim tests As New DataTable()
        ' Calling the procedure directly fills the passed DataTable and returns True. The row for
        ' test Demo is in the database even though the jobs above see none.
        Assert.True(New OBRIVIA.Data.DataManager("OBRIVIA").ExecuteStoredResult("spGetUnitTests", New BaseCollection, tests))
        Assert.Equal("tests/OBRIVIA.Tests.dll", tests.Select("testid = 'Demo'").Single()("path"))
    End Sub
End Class
