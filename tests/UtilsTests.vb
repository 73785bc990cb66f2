Imports OBRIVIA.Exceptions
Imports OBRIVIA.Utilities.General
Imports OBRIVIA.Web

Public Class UtilsTests
    <Fact>
    Public Sub ModuleInfoInheritsTheParentAndFillsItsFilterFromTheRecord()
        SignIn()
        ' GetModuleInfo takes objectName and objectWhere by reference, so afterwards they hold the
        ' module's own object, Orders, and the filter built from the parent record.
        Dim objectName = "Customer", objectWhere = "customerid=1"
        Dim info = Utils.GetModuleInfo(objectName, objectWhere, "CustomerOrders", "")
        Assert.Equal("Orders", objectName)
        Assert.Equal("[customerid] = 1", objectWhere)
        Assert.Equal("collection", info.TypeId)
    End Sub

    <Fact>
    Public Sub RoothPathWritesThePlainNamedFileUnderTheFilesRoot()
        SignIn()
        ' The returned path is relative and maps to a file holding the decoded base64 text; the
        ' random name keeps runs from overwriting each other.
        Dim saved = Utils.RoothPath("uploads/tests/", "", Convert.ToBase64String(Text.Encoding.UTF8.GetBytes("hello")), Guid.NewGuid().ToString("N") & ".txt", Nothing)
        Assert.Equal("hello", IO.File.ReadAllText(GlobalVars.ConfToken.MapPath(saved)))
        ' A file name with .. or a .. value among the arguments throws ArgumentException, and a
        ' base path leading out of the files root throws LocalizedException.
        Assert.Throws(Of ArgumentException)(Function() Utils.RoothPath("uploads/tests/", "", "", "../up.txt", Nothing))
        Assert.Throws(Of ArgumentException)(Function() Utils.RoothPath("uploads/", "", "", "a.txt", {New KeyValuePairs("dir", "..")}))
        Assert.Throws(Of LocalizedException)(Function() Utils.RoothPath("../../../../tmp/x/", "", "", "a.txt", Nothing))
    End Sub

    <Fact>
    Public Sub UploadConfigIsTheModules()
        SignIn()
        ' The upload path comes from the CustomerFiles module.
        Assert.Equal("uploads/customers/", Upload.GetConfig("Customer", "customerid=1", "CustomerFiles", "").path)
    End Sub

    <Fact>
    Public Sub EasyLineGivesTheModulesRowsAndButtonsOfTheRecord()
        SignIn()
        Dim line = EasyLine.GetHTML("Customer", "customerid=1", "CustomerLine", "")
        ' The amounts are customer 1's two rows in query order, and the New button carries the
        ' record's where clause as its values.
        Assert.Equal({1200D, 380.5D}, line.Data.Select(Function(r) CDec(r("amount"))).ToArray())
        Assert.Equal("customerid=1", line.Buttons("New").Values)
        Assert.Equal("{""type"":""line""}", line.Options)
    End Sub

    ' These rest on hidden strings (the token marks and the upload's name check): with the
    ' StringTable stand-in they stop where the code first needs one.
    <Fact>
    Public Sub JobsOnHiddenStringsStopAtTheStandIn()
        SignIn()
        Assert.Throws(Of ArgumentException)(Function() Utils.ParseTextWithDefaults("Hi {x}", {New KeyValuePairs("x", "y")}))
        Assert.Throws(Of LocalizedException)(Function() Upload.ProcessUpload("aGVsbG8=", "b.txt", "uploads/x/", "", "Customer", "contract", Nothing))
    End Sub
End Class
