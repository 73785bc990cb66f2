Imports System.Reflection
Imports Newtonsoft.Json.Linq
Imports OBRIVIA.Data
Imports OBRIVIA.Exceptions
Imports OBRIVIA.Utilities.General
Imports OBRIVIA.Web

' The jobs are called by name through the start, as the browser calls them. All but SetDocumentFLX and the drive
' calls first read the object's document configuration, whose storage mode sits in a column of hidden name: with
' the StringTable stand-in they stop there (an ArgumentException of the row). The file browser stops at its hidden
' check of the path. These tests assert where, and what SetDocumentFLX does for real.
Public Class DocumentTests
    Inherits RestoresTables

    Public Sub New()
        ' Names the two tables this class writes to; SetDocumentFLX adds rows to both.
        MyBase.New("documents", "documentlinks")
    End Sub

    Private Shared Function Job(name As String, args As Object) As Object
        ' The name is "Class.Method", split at its dot; a name without a dot fails at parts(1).
        ' Arguments already given as a JObject pass as they are, and anonymous objects are
        ' converted.
        Dim parts = name.Split("."c)
        Return Start.ApiHandler.CallJob(parts(0), parts(1), If(TryCast(args, JObject), JObject.FromObject(args)), GlobalVars.ConfToken)
    End Function

    ''' <summary>The exception a job ends with.</summary>
    Private Shared Function Stops(name As String, args As Object) As Exception
        ' CallJob invokes by reflection, so the TargetInvocationException is unwrapped to the
        ' job's own exception.
        Return Assert.Throws(Of TargetInvocationException)(Function() Job(name, args)).InnerException
    End Function

    ''' <summary>A job stops where it reads the hidden storage-mode column of the configuration row.</summary>
    Private Shared Sub StopsAtStorageMode(name As String, args As Object)
        Dim ex = Stops(name, args)
        Assert.IsType(Of LocalizedException)(ex)
        ' The innermost exception must be an ArgumentException, wrapped in a LocalizedException by
        ' the job.
        Assert.IsType(Of ArgumentException)(ex.GetBaseException())
    End Sub

    Private Shared Function Store(objectId As String, name As String, Optional type As String = "diskFile", Optional action As String = "Create",
                                  Optional link As String = Nothing, Optional inParts As Boolean = False, Optional ignore As Boolean = False) As Object
        ' Every call stores the same three bytes 1, 2, 3 on a Contract. Defaults create a disk
        ' file, and link fills both CloudLink and DownloadLink. The result is late-bound Object,
        ' so callers read members such as docGuid by name.
        Return Job("DocumentManager.SetDocumentFLX", New With {.ObjectName = "Contract", .ObjectId = objectId, .DocumentName = name, .DocumentType = type,
            .Base64 = Convert.ToBase64String({1, 2, 3}), .CloudId = CType(Nothing, String), .CloudLink = link, .DownloadLink = link, .DocAction = action,
            .DefaultCategory = "GEN", .PartialUpload = inParts, .IgnoreIfExists = ignore, .CategoryId = ""})
    End Function

    Private Shared Function Value(sql As String, guid As String) As Object
        Using dm As New DataManager(ConnectionStringCollection.ConfigurationId)
            ' Returns the single scalar of the query, with guid bound as @Guid.
            Return dm.GetValue(sql, New BaseCollection From {{"Guid", guid}})
        End Using
    End Function

    <Fact>
    Public Sub StoredDocumentLandsInTheRecordsBoxAndComesBackFromItsLink()
        SignIn()
        ' A fresh name each run keeps files left by earlier runs from forcing a numbered name.
        Dim name = "Offer " & Guid.NewGuid().ToString("N")
        Dim doc = Store("C-002", name & ".txt")
        Assert.False(doc.documentError)
        ' Category code GEN shows as "General", and the .txt extension picks the text icon.
        Assert.Equal({"General", ".txt", "fa-file-text-o"}, {doc.category, doc.extension, doc.iconClass})
        ' The file lands under the document root at contracts/2/C-002, named as given.
        Assert.Equal({CByte(1), CByte(2), CByte(3)}, IO.File.ReadAllBytes(GlobalVars.ConfToken.MapDocumentPath("contracts/2/C-002/" & name & ".txt")))
        ' The link row ties the stored document to the record's code.
        Assert.Equal("C-002", Value("select [CODSUBJUNCTION] from [documentlinks] where [DOCGUID] = @Guid", doc.docGuid))
        Dim fileName As String = Nothing, inline As Boolean
        ' The last segment of downloadLink is the token Take reads. It returns the bytes and sets
        ' fileName and inline by reference.
        Assert.Equal({CByte(1), CByte(2), CByte(3)}, OBRIVIA.Utilities.Download.Take(CStr(doc.downloadLink).Split("/"c).Last(), fileName, inline))
        ' The same name again is numbered; asked to ignore an existing one, nothing is stored.
        Assert.Equal(name & "_1", Store("C-002", name & ".txt").name)
        ' With IgnoreIfExists an existing name stores nothing, so docGuid comes back as Nothing.
        Assert.Null(Store("C-002", name & ".txt", ignore:=True).docGuid)
    End Sub

    <Fact>
    Public Sub StoringFollowsTheObjectsExtensionsKindsAndTheUsersRights()
        SignIn()
        ' An .exe is refused by throwing, unlike the refusals below, which come back as flags on
        ' the result.
        Assert.IsType(Of LocalizedException)(Assert.Throws(Of TargetInvocationException)(Function() Store("C-001", "tool.exe")).InnerException)
        ' Link and Move on a disk file given no link return documentError rather than throwing.
        Assert.True(Store("C-001", "copy.pdf", action:="Link").documentError)
        Assert.True(Store("C-001", "copy.pdf", action:="Move").documentError)
        ' A drive file stored as a link keeps the link itself as DOCPATH and gets the link icon.
        Dim link = Store("C-001", "site.pdf", "driveFile", "Link", "https://example.com/" & Guid.NewGuid().ToString("N") & "/site.pdf")
        Assert.Equal({"fa-link", link.docGuid}, {link.iconClass, Value("select [DOCGUID] from [documents] where [DOCPATH] like 'https://%' and [DOCGUID] = @Guid", link.docGuid)})
        Dim part = Store("C-001", "part" & Guid.NewGuid().ToString("N") & ".pdf", inParts:=True)
        ' PartialUpload stores the document marked INPROGRESS.
        Assert.True(CBool(Value("select [INPROGRESS] from [documents] where [DOCGUID] = @Guid", part.docGuid)))
        ' Signing in as another account switches the user for the rest of the test. That user's
        ' store comes back with both error flags set instead of throwing.
        SignIn("user", "user123")
        Dim denied = Store("C-001", "note.txt")
        Assert.True(denied.permissionError AndAlso denied.documentError)
    End Sub

    <Fact>
    Public Sub GetDocumentStopsAtTheStorageModeOrWithoutConfiguration()
        SignIn()
        StopsAtStorageMode("DocumentManager.GetDocument", New With {.ObjectId = "C-001", .ObjectName = "Contract"})
        ' An object without document configuration ends in a bare NullReferenceException, not a
        ' LocalizedException.
        Assert.IsType(Of NullReferenceException)(Stops("DocumentManager.GetDocument", New With {.ObjectId = "1", .ObjectName = "Customer"}))
    End Sub

    <Fact>
    Public Sub AppendToDocumentStopsAtTheStorageMode()
        SignIn()
        StopsAtStorageMode("DocumentManager.AppendToDocument", New With {.ObjectName = "Contract", .ObjectId = "C-001",
            .DocumentId = "d0c00000-0000-4000-8000-000000000001", .Base64 = "AQ==", .LastAppend = True})
    End Sub

    <Fact>
    Public Sub SetDocumentStopsAtTheStorageMode()
        SignIn()
        StopsAtStorageMode("DocumentManager.SetDocument", New With {.ObjectName = "Contract", .ObjectId = "C-001", .DocumentName = "a.txt",
            .DocumentType = "diskFile", .Base64 = "AQ==", .CloudId = "", .CloudLink = "", .DownloadLink = "", .DocAction = "Create", .PartialUpload = False})
    End Sub

    <Fact>
    Public Sub RemoveDocumentStopsAtTheStorageModeAndLeavesTheDocument()
        SignIn()
        StopsAtStorageMode("DocumentManager.RemoveDocument", New With {.DocGuid = "d0c00000-0000-4000-8000-000000000001", .ObjectName = "Contract", .ObjectId = "C-001"})
        ' After the stop the document row still carries its name, so nothing was removed.
        Assert.Equal("Terms", Value("select [NAME] from [documents] where [DOCGUID] = @Guid", "d0c00000-0000-4000-8000-000000000001"))
    End Sub

    <Fact>
    Public Sub UpdateDocumentStopsAtTheStorageMode()
        SignIn()
        StopsAtStorageMode("DocumentManager.UpdateDocument", New With {.DocGuid = "d0c00000-0000-4000-8000-000000000002", .ObjectName = "Contract",
            .ObjectId = "C-001", .Name = "Prices", .Description = "", .CategoryId = "GEN"})
    End Sub

    <Fact>
    Public Sub LinkDocumentStopsAtTheStorageMode()
        SignIn()
        StopsAtStorageMode("DocumentManager.LinkDocument", New With {.DocGuid = "d0c00000-0000-4000-8000-000000000001", .ObjectName = "Contract", .ObjectId = "C-003"})
    End Sub

    <Fact>
    Public Sub CategoriesOfNoObjectAreNoneOfAnObjectStopAtTheStorageMode()
        SignIn()
        ' An empty object name gives an empty result instead of reading any configuration.
        Assert.Empty(Job("DocumentManager.GetCategories", New With {.Mode = "flx", .Objectname = ""}))
        StopsAtStorageMode("DocumentManager.GetCategories", New With {.Mode = "flx", .Objectname = "Contract"})
    End Sub

    <Fact>
    Public Sub ConfigStopsAtTheStorageModeAndIsNothingWithoutDocuments()
        SignIn()
        StopsAtStorageMode("DocumentManager.GetConfig", New With {.ObjectName = "Contract"})
        ' For an object without documents GetConfig returns Nothing rather than failing.
        Assert.Null(Job("DocumentManager.GetConfig", New With {.ObjectName = "Customer"}))
    End Sub

    <Fact>
    Public Sub DriveCallsHaveNoDriveHere()
        SignIn()
        ' With no drive configured, GetDriveAccount returns False and GetDriveToken returns
        ' Nothing.
        Assert.False(CBool(Job("DocumentManager.GetDriveAccount", New With {.Code = "x"})))
        Assert.Null(Job("DocumentManager.GetDriveToken", New JObject()))
    End Sub

    <Fact>
    Public Sub DownloadAllDocumentsStopsAtTheStorageMode()
        SignIn()
        StopsAtStorageMode("DocumentManager.DownloadAllDocuments", New With {.ObjectName = "Contract", .ObjectId = "C-001"})
    End Sub

    <Fact>
    Public Sub SendSelectedDocumentsStopsAtTheStorageMode()
        SignIn()
        StopsAtStorageMode("DocumentManager.sendSelectedDocuments", New With {.ObjectName = "Contract", .ObjectId = "C-001",
            .Attachments = "d0c00000-0000-4000-8000-000000000001", .mailTo = "user@example.com", .mailSubject = "Terms", .mailBody = "See attached."})
    End Sub

    ' The file browser: a module's folder of files (its path), browsed, written and emptied.
    Private Shared Sub BrowserStops(name As String, args As Object)
        Dim ex = Stops(name, args)
        Assert.IsType(Of LocalizedException)(ex)
        ' Only two LocalizedException layers are checked here, nothing beneath them, unlike the
        ' storage-mode check.
        Assert.IsType(Of LocalizedException)(ex.InnerException)
    End Sub

    <Fact>
    Public Sub BrowserDataStopsAtTheHiddenPathCheck()
        SignIn()
        BrowserStops("FileBrowser.GetData", New With {.ObjectName = "Customer", .ObjectWhere = "customerid=1", .ModuleName = "CustomerFiles",
            .ActionType = "", .SelectedEntries = New String() {}, .NewFolderName = "", .Path = ""})
    End Sub

    <Fact>
    Public Sub BrowserSetDocumentStopsAtTheHiddenPathCheck()
        SignIn()
        BrowserStops("FileBrowser.SetDocument", New With {.ObjectName = "Customer", .ObjectWhere = "customerid=1", .ModuleName = "CustomerFiles",
            .DocumentName = "a.txt", .DocumentType = "", .Base64 = "AQ==", .DocAction = "", .PartialUpload = False, .CurrentPath = ""})
    End Sub

    <Fact>
    Public Sub BrowserAppendToDocumentStopsAtTheHiddenPathCheck()
        SignIn()
        BrowserStops("FileBrowser.AppendToDocument", New With {.ObjectName = "Customer", .ObjectWhere = "customerid=1", .ModuleName = "CustomerFiles",
            .DocumentName = "a.txt", .CurrentPath = "", .Base64 = "AQ==", .LastAppend = True})
    End Sub

    <Fact>
    Public Sub BrowserRemoveDocumentStopsAtTheModulesPathOrWithoutModule()
        SignIn()
        BrowserStops("FileBrowser.RemoveDocument", New With {.ObjectName = "Customer", .ObjectWhere = "customerid=1", .ModuleName = "CustomerFiles"})
        ' An unknown module ends in a NullReferenceException one layer down.
        Assert.IsType(Of NullReferenceException)(Stops("FileBrowser.RemoveDocument", New With {.ObjectName = "Customer", .ObjectWhere = "", .ModuleName = "NoSuchModule"}).InnerException)
    End Sub
End Class
