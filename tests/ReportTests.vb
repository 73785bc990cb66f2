Imports System.IO.Compression
Imports OBRIVIA.Exceptions
Imports OBRIVIA.Objects
Imports OBRIVIA.Utilities.General
Imports OBRIVIA.Web

Public Class ReportTests
    ' The procedure and its param names are hidden strings: with an object the stand-in's two empty keys
    ' clash in the params; without one no procedure runs and no row is found.
    <Fact>
    Public Sub ReportConfigStopsAtTheHiddenProcedureAndParams()
        SignIn()
        Assert.Throws(Of ArgumentException)(Function() Report.GetReportConfig("CustomersExcel", "Customers", ""))
        Assert.Throws(Of ArgumentException)(Function() Report.GetReportConfig("CustomersExcel", "", ""))
        Dim config As New DataTable()
        Dim dm As New OBRIVIA.Data.DataManager("OBRIVIA")
        Assert.True(dm.ExecuteStoredResult("spGetReportConfig", New BaseCollection From {{"ReportName", "CustomersExcel"}, {"ObjectName", "Customers"}}, config))
        Assert.Equal({"ExcelReport", "customers"}, {config.Rows(0)("ViewName"), config.Rows(0)("FileName")})
        Assert.True(dm.ExecuteStoredResult("spGetReportConfig", New BaseCollection From {{"ReportName", "CustomersExcel"}, {"ObjectName", "Orders"}}, config))
        Assert.Empty(config.Rows)
    End Sub

    ' The report's settings object is named by a hidden string: the job stops at "Unknown object".
    <Fact>
    Public Sub ReportExcelStopsAtTheHiddenSettingsObject()
        SignIn()
        Assert.Equal("Unknown object .", Assert.Throws(Of LocalizedException)(Function() Report.GetReportExcel("Customers", "", "CustomersExcel")).Message)
    End Sub

    <Fact>
    Public Sub ReportViewIsWrittenAsASpreadsheet()
        SignIn()
        Dim data = New EntityCollection("Customers", "", GlobalVars.ConfToken).GetDataView("ExcelReport", 0, 1000000, "[customerid] in (1, 2)", "[customerid]").DataSet
        Dim file = GlobalVars.ConfToken.MapPath("reports/" & Guid.NewGuid().ToString("N") & ".xlsx")
        ' Outside a web server Mono's configuration fails while a request is current (see Session.vb), and the
        ' spreadsheet library reads its settings: the file is written and read with no request current.
        Dim request = HttpContext.Current
        HttpContext.Current = Nothing
        Try
            Assert.True(Util.DataSetToExcel(file, data))
            Using package As New OfficeOpenXml.ExcelPackage(New FileInfo(file))
                Dim sheet = package.Workbook.Worksheets(1)
                Assert.Equal({"customerid", "Acme Tools", "Blue Harbor", "2026-01-12"}, {sheet.Cells("A1").Text, sheet.Cells("B2").Text, sheet.Cells("B3").Text, sheet.Cells("E2").Text})
                Assert.Equal("A1:E3", sheet.Dimension.Address)
            End Using
        Finally
            HttpContext.Current = request
        End Try
        Using zip = ZipFile.OpenRead(file)
            Assert.Contains("xl/workbook.xml", zip.Entries.Select(Function(e) e.FullName))
        End Using
        IO.File.Delete(file)
        Assert.False(Util.DataSetToExcel(file, New DataSet()))
    End Sub

    ' GetReportConfig counts the records of a collection report; the count keeps the user's visibility filter.
    <Fact>
    Public Sub CollectionCountKeepsTheUsersVisibility()
        SignIn()
        Assert.Equal(2, New EntityCollection("Customers", "[customerid] in (1, 5)", GlobalVars.ConfToken).Count)
        SignIn("user", "user123")
        Assert.Equal(1, New EntityCollection("Customers", "[customerid] in (1, 5)", GlobalVars.ConfToken).Count)
    End Sub
End Class
