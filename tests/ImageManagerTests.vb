Imports System.IO.Compression
Imports System.Text.RegularExpressions
Imports OBRIVIA.Data
Imports OBRIVIA.Exceptions
Imports OBRIVIA.Utilities.Cryptography
Imports OBRIVIA.Utilities.General
Imports OBRIVIA.Web

''' <summary>What the image tests share: a small file, the bytes behind a download link.</summary>
Public Module ImageFiles
    ''' <summary>
    ''' A few bytes, base64-encoded, serve as the content of every test image; stored and downloaded
    ''' files are compared against their decoded form.
    ''' </summary>
    Public ReadOnly ImagePng As String = Convert.ToBase64String({137, 80, 78, 71, 13, 10, 26, 10, 1, 2})

    ''' <summary>Removes a record's images, and then any file that an earlier run left in its folder.</summary>
    Public Sub ClearImages(removeAll As Func(Of Boolean), folder As String)
        ' Signs in before calling removeAll, a lambda that callers pass to answer the removal's
        ' error flag, which must be False.
        SignIn()
        Assert.False(removeAll())
        Dim onDisk = GlobalVars.ConfToken.MapImagePath(folder)
        ' Existence is checked first because Directory.Delete throws DirectoryNotFoundException on
        ' a missing folder; True deletes the folder's contents along with it.
        If Directory.Exists(onDisk) Then Directory.Delete(onDisk, True)
    End Sub

    ''' <summary>
    ''' Takes the text after the link's last slash as the download key; a link ending in /abc gives
    ''' abc, and a link with no slash gives -1 + 1 = 0, so the whole link is used.
    ''' </summary>
    Public Function Downloaded(link As String) As Byte()
        Dim name As String = Nothing, inline As Boolean
        ' Take also fills the name and inline outputs, but only its bytes are kept.
        Return OBRIVIA.Utilities.Download.Take(link.Substring(link.LastIndexOf("/"c) + 1), name, inline)
    End Function

    ''' <summary>The names of the files in the zip behind the link of a download's script.</summary>
    Public Function ZippedNames(javacode As String) As String()
        ' The regex takes the first single-quoted text in the script as the link; with no quoted
        ' text, Groups(1).Value is empty and Downloaded gets an empty key.
        Using zip As New ZipArchive(New MemoryStream(Downloaded(Regex.Match(javacode, "'([^']+)'").Groups(1).Value)))
            ' Entry names are sorted so the assertions do not depend on the order the zip stores
            ' them, and ToArray runs before the archive is disposed.
            Return zip.Entries.Select(Function(e) e.Name).OrderBy(Function(n) n).ToArray()
        End Using
    End Function
End Module

''' <summary>ImageManager: customer 3's images (a folder per customer under the images root); customer 1 has the demo's
''' two; orders keep theirs in the ERP instance's table, in the folder of the InstanceImagesPath setting.</summary>
Public Class ImageManagerTests
    Inherits RestoresTables

    Public Sub New()
        ' Hands the base class the three tables these tests write to.
        MyBase.New("Image", "InstanceImage", "InstanceImageDemoted")
    End Sub

    Private Shared Function Token() As OBRIVIA.Configuration.Tokens.ConfToken
        Return GlobalVars.ConfToken
    End Function

    Private Shared Sub Fresh()
        ' Clears customer 3 through ImageManager and then on disk, so each test's expected names
        ' and order numbers start from an empty record.
        ClearImages(Function() ImageManager.RemoveAllImages("Customer", "3").imageError, "~/customers/3/")
    End Sub

    Private Shared Function Names(images As IEnumerable(Of ImageManager.ImageResult)) As String()
        ' Sorted by name so comparisons ignore the order the listing returns.
        Return images.Select(Function(i) i.name).OrderBy(Function(n) n).ToArray()
    End Function

    <Fact>
    Public Sub SetImageStoresTheFileInTheRecordsFolderTheFirstAsMain()
        Fresh()
        Dim first = ImageManager.SetImage("Customer", "3", "Front view.png", ImagePng, False, Token())
        Dim second = ImageManager.SetImage("Customer", "3", "Front view.png", ImagePng, False, Token())
        ' Both saves use the same file name; the space is expected to be dropped and the second
        ' save to gain a _1 suffix, so Front view.png gives Frontview and then Frontview_1.
        Assert.Equal({"Frontview", "Frontview_1"}, {first.name, second.name})
        ' Only the record's first image is expected to be main, and order numbers follow save
        ' order, 1 then 2.
        Assert.Equal({True, False}, {first.mainImage, second.mainImage})
        Assert.Equal({1, 2}, {first.orderNumber, second.orderNumber})
        ' With no class passed, the class is expected to be General.
        Assert.Equal("General", first.classDescrip)
        ' The suffixed name keeps the .png extension on disk, and the file holds exactly the
        ' decoded content.
        Assert.Equal(Convert.FromBase64String(ImagePng), IO.File.ReadAllBytes(Token().MapImagePath("~/customers/3/Frontview_1.png")))
        ' The same call with True as the fifth argument is expected to answer no imageId, and the
        ' count below shows that no third row was added.
        Assert.Null(ImageManager.SetImage("Customer", "3", "Front view.png", ImagePng, True, Token()).imageId)
        Assert.Equal(2, ImageManager.GetImages("3", "Customer").Length)
    End Sub

    <Fact>
    Public Sub SetImageELVAVELKeepsDescriptionAndClassAndRefusesOtherKinds()
        Fresh()
        ' Passes class 2, a time-stamp string and a description, and expects the description, the
        ' class id and class 2's description back.
        Dim saved = ImageManager.SetImageELVAVEL("Customer", "3", "box.jpg", ImagePng, False, Token(), "2", "2026-02-01 09:30:00", "Box")
        Assert.Equal({"Box", "2", "Product"}, {saved.descrip, saved.classId, saved.classDescrip})
        ' The refusal rests on the name, since the same content under box.jpg was accepted above.
        Assert.Throws(Of LocalizedException)(Function() ImageManager.SetImageELVAVEL("Customer", "3", "box.pdf", ImagePng, False, Token()))
    End Sub

    ''' <summary>A JPEG whose EXIF data says it is turned 90 degrees lands upright and without that data.</summary>
    <Fact>
    Public Sub SetImageTurnsAPhotoUprightAndDropsItsExif()
        Fresh()
        Dim jpeg As New MemoryStream()
        ' A blank bitmap 4 wide and 2 high is encoded as JPEG into the stream; the Using disposes
        ' the bitmap, while the stream stays open for splicing.
        Using photo As New Drawing.Bitmap(4, 2)
            photo.Save(jpeg, Drawing.Imaging.ImageFormat.Jpeg)
        End Using
        Dim exif As Byte() = {&HFF, &HE1, 0, 34, 69, 120, 105, 102, 0, 0, 73, 73, 42, 0, 8, 0, 0, 0, 1, 0, &H12, 1, 3, 0, 1, 0, 0, 0, 6, 0, 0, 0, 0, 0, 0, 0}
        ' The extra segment goes right after the JPEG's first two bytes, ahead of everything else
        ' the encoder wrote, so a reader meets it before the image data.
        Dim turned = jpeg.ToArray().Take(2).Concat(exif).Concat(jpeg.ToArray().Skip(2)).ToArray()
        ImageManager.SetImage("Customer", "3", "photo.jpg", Convert.ToBase64String(turned), False, Token())
        Dim stored = IO.File.ReadAllBytes(Token().MapImagePath("~/customers/3/photo.jpg"))
        Using upright = Drawing.Image.FromStream(New MemoryStream(stored))
            ' Width and height are expected to swap, so the 4 by 2 source comes back 2 wide and 4
            ' high.
            Assert.Equal({2, 4}, {upright.Width, upright.Height})
        End Using
        ' Reading the raw bytes as ASCII text checks that no Exif marker text is left anywhere in
        ' the stored file.
        Assert.DoesNotContain("Exif", Text.Encoding.ASCII.GetString(stored))
    End Sub

    <Fact>
    Public Sub GetImagesListsTheRecordsImagesWithLinksToTheirFiles()
        Fresh()
        ' The short overload, without the flag and token, is expected to store just as the longer
        ' one does.
        ImageManager.SetImage("Customer", "3", "a.png", ImagePng)
        Dim b = ImageManager.SetImageELVAVEL("Customer", "3", "b.png", ImagePng, False, Token(), "2")
        Dim all = ImageManager.GetImages("3", "Customer")
        Assert.Equal({"a", "b"}, Names(all))
        ' all(0) may be either image, but both hold the same bytes, so the comparison holds
        ' whichever comes first.
        Assert.Equal(Convert.FromBase64String(ImagePng), Downloaded(all(0).path))
        ' The third argument narrows the listing to a single image id.
        Assert.Equal(b.imageId, ImageManager.GetImages("3", "Customer", b.imageId).Single().imageId)
        ' imageClassId 2 matches only b, the one saved with that class.
        Assert.Equal("b", ImageManager.GetImages("3", "Customer", imageClassId:="2").Single().name)
        ' AdditionalWhere is accepted only when encrypted with Encryption; the encrypted clause
        ' narrows the listing to a, while the same text in plain form below throws.
        Assert.Equal("a", ImageManager.GetImages("3", "Customer", AdditionalWhere:=New Encryption().Encrypt("name=(a(")).Single().name)
        Assert.Throws(Of LocalizedException)(Function() ImageManager.GetImages("3", "Customer", AdditionalWhere:="name=(a("))
        ' Fresh never touches customer 1, so its images stay listed whatever this test saved.
        Assert.Equal({"catalogue", "storefront"}, Names(ImageManager.GetImages("1", "Customer")))
    End Sub

    <Fact>
    Public Sub RemoveImageTakesRowAndFileAndPassesTheMainRoleOn()
        Fresh()
        Dim a = ImageManager.SetImage("Customer", "3", "a.png", ImagePng, False, Token())
        Dim b = ImageManager.SetImage("Customer", "3", "b.png", ImagePng, False, Token())
        ' Removing a, the main image, reports no error.
        Assert.False(ImageManager.RemoveImage(a.imageId, "Customer").imageError)
        Assert.False(IO.File.Exists(Token().MapImagePath("~/customers/3/a.png")))
        Dim left = ImageManager.GetImages("3", "Customer").Single()
        ' b is expected to take over as main and move up to place 1; the values are compared as
        ' strings because the array mixes an id with a Boolean and a number.
        Assert.Equal({b.imageId, "True", "1"}, {left.imageId, left.mainImage.ToString(), left.orderNumber.ToString()})
        ' A random GUID matches no image, so the removal is expected to report an error rather
        ' than throw.
        Assert.True(ImageManager.RemoveImage(Guid.NewGuid().ToString(), "Customer").imageError)
    End Sub

    <Fact>
    Public Sub UpdateImageSetsPlaceAndMainAndAnswersTheMainImage()
        Fresh()
        Dim a = ImageManager.SetImage("Customer", "3", "a.png", ImagePng, False, Token())
        Dim b = ImageManager.SetImage("Customer", "3", "b.png", ImagePng, False, Token())
        ' Arguments are id, main flag, place and kind; b goes to place 5 without becoming main,
        ' and the answer is the record's main image, which stays a.
        Assert.Equal(a.imageId, ImageManager.UpdateImage(b.imageId, False, 5, "Customer").imageId)
        Assert.Equal(5, ImageManager.GetImages("3", "Customer", b.imageId).Single().orderNumber)
    End Sub

    <Fact>
    Public Sub GetClassificationListsTheClasses()
        SignIn()
        ' Only the first three classes are compared, so any further rows do not affect the test.
        Assert.Equal({"1", "2", "3"}, ImageManager.GetClassification().Take(3).Select(Function(c) c.imageClassId))
    End Sub

    <Fact>
    Public Sub RemoveAllImagesOfAClassLeavesTheOthers()
        Fresh()
        ImageManager.SetImage("Customer", "3", "a.png", ImagePng, False, Token())
        ImageManager.SetImageELVAVEL("Customer", "3", "b.png", ImagePng, False, Token(), "2")
        ' Removing class 2 alone is expected to take b's row and file and leave a, saved with the
        ' default class.
        Assert.False(ImageManager.RemoveAllImages("Customer", "3", imageClassId:="2").imageError)
        Assert.Equal({"a"}, Names(ImageManager.GetImages("3", "Customer")))
        Assert.False(IO.File.Exists(Token().MapImagePath("~/customers/3/b.png")))
    End Sub

    <Fact>
    Public Sub DownloadAllImagesZipsTheRecordsFiles()
        Fresh()
        ImageManager.SetImage("Customer", "3", "a.png", ImagePng, False, Token())
        ImageManager.SetImage("Customer", "3", "b.png", ImagePng, False, Token())
        ' javacode holds the quoted link to a zip, which ZippedNames pulls out and lists; the
        ' entries keep their extensions.
        Assert.Equal({"a.png", "b.png"}, ZippedNames(ImageManager.DownloadAllImages("Customer", "3").javacode))
    End Sub

    <Fact>
    Public Sub AUserWithoutRightsSeesImagesButChangesNone()
        ' The plain user is expected to read images but be refused every change.
        SignIn("user", "user123")
        Dim demo = ImageManager.GetImages("1", "Customer")
        Assert.Equal(2, demo.Length)
        ' Each change is expected to answer with permissionError set rather than throw.
        Assert.True(ImageManager.SetImage("Customer", "1", "x.png", ImagePng, False, Token()).permissionError)
        Assert.True(ImageManager.UpdateImage(demo(0).imageId, True, 1, "Customer").permissionError)
        Assert.True(ImageManager.RemoveImage(demo(0).imageId, "Customer").permissionError)
        Assert.True(ImageManager.RemoveAllImages("Customer", "1").permissionError)
        ' For orders even the listing is refused, as a single result carrying permissionError.
        Assert.True(ImageManager.GetImages("1", "Order").Single().permissionError)
        ' Listing again shows that none of the refused calls changed the demo record's images.
        Assert.Equal(2, ImageManager.GetImages("1", "Customer").Length)
    End Sub

    Private Shared Sub SetInstanceFolder(folder As String)
        Using dm As New DataManager(ConnectionStringCollection.ConfigurationId)
            ' Writes the InstanceImagesPath setting through a parameter; Execute answers True on
            ' success, and the Finally blocks pass Nothing to put the setting back.
            Assert.True(dm.Execute("update [appsettings] set [value] = @Folder where [settingkey] = 'InstanceImagesPath'", New BaseCollection From {{"Folder", folder}}))
        End Using
    End Sub

    ''' <summary>An order's images a, b and c, saved afresh in the instance's table and folder; answers a's.</summary>
    Private Shared Function SaveOrderImages(orderId As String) As ImageManager.ImageResult
        ' Clears the order's images and the erp/ folder, which is the folder the tests set as
        ' InstanceImagesPath; unlike the customers' paths it has no ~/ prefix.
        ClearImages(Function() ImageManager.RemoveAllImages("Order", orderId).imageError, "erp/")
        Dim a = ImageManager.SetImage("Order", orderId, "a.png", ImagePng, False, Token())
        ImageManager.SetImage("Order", orderId, "b.png", ImagePng, False, Token())
        ImageManager.SetImage("Order", orderId, "c.png", ImagePng, False, Token())
        Return a
    End Function

    ''' <summary>Order 2's images in the instance's table: first is main, the configuration's class; a move shifts the
    ''' others; a removed main passes the role to the first; files come back from links and the zip.</summary>
    <Fact>
    Public Sub InstanceImagesKeepPlacesAndMainInTheInstancesTable()
        SignIn()
        ' Before any folder is configured, listing an order's images is expected to throw.
        Assert.Throws(Of LocalizedException)(Function() ImageManager.GetImages("2", "Order"))
        ' The setting takes the disk path that MapImagePath gives for erp/.
        SetInstanceFolder(Token().MapImagePath("erp/"))
        Try
            Dim a = SaveOrderImages("2")
            ' The first instance image is expected to be main, at place 1, with class Product.
            Assert.Equal({"True", "1", "Product"}, {a.mainImage.ToString(), a.orderNumber.ToString(), a.classDescrip})
            ' Sorting by order number gives the ids in place order, so ids(0) is a, ids(1) is b
            ' and ids(2) is c.
            Dim ids = ImageManager.GetImages("2", "Order").OrderBy(Function(i) i.orderNumber).Select(Function(i) i.imageId).ToArray()
            Assert.Equal(ids(0), a.imageId)
            ' Moves c to place 0 without making it main, ahead of a and b.
            ImageManager.UpdateImage(ids(2), False, 0, "Order")
            Assert.False(ImageManager.RemoveImage(ids(0), "Order").imageError)
            Dim left = ImageManager.GetImages("2", "Order").OrderBy(Function(i) i.orderNumber).ToArray()
            ' Traced: a1 b2 c3, then c moves to 0 and leads; removing a, the main image, is
            ' expected to pass the main role to c, and places renumber to c 1, b 2; instance names
            ' keep the extension.
            Assert.Equal({"c.png:1:True", "b.png:2:False"}, left.Select(Function(i) i.name & ":" & i.orderNumber & ":" & i.mainImage))
            ' After the sort, left(1) is b, and its link gives back the original bytes.
            Assert.Equal(Convert.FromBase64String(ImagePng), Downloaded(left(1).path))
            Assert.False(IO.File.Exists(Token().MapImagePath("erp/a.png")))
            Assert.Equal({"b.png", "c.png"}, ZippedNames(ImageManager.DownloadAllImages("Order", "2").javacode))
        Finally
            ' Runs even when an assertion fails, so the setting never stays pointed at the test
            ' folder.
            SetInstanceFolder(Nothing)
        End Try
    End Sub

    <Fact>
    Public Sub RemovingTheMainImageFirstInPlacePassesTheRoleToTheNext()
        SignIn()
        SetInstanceFolder(Token().MapImagePath("erp/"))
        Try
            ' Removes a, which is both main and first in place, straight after the three saves.
            Assert.False(ImageManager.RemoveImage(SaveOrderImages("3").imageId, "Order").imageError)
            Dim left = ImageManager.GetImages("3", "Order").OrderBy(Function(i) i.orderNumber)
            ' b is expected to move up to place 1 and become main, with c following at 2.
            Assert.Equal({"b.png:1:True", "c.png:2:False"}, left.Select(Function(i) i.name & ":" & i.orderNumber & ":" & i.mainImage))
            ' Clears order 3's remaining images before the folder setting is reset.
            Assert.False(ImageManager.RemoveAllImages("Order", "3").imageError)
        Finally
            SetInstanceFolder(Nothing)
        End Try
    End Sub
End Class

''' <summary>ImageRecognitionManager: customer 4's images, in the same table and folders.</summary>
Public Class ImageManagerRecognitionTests
    Inherits RestoresTables

    Public Sub New()
        ' Only the Image table goes to the base, since these tests use no instance tables.
        MyBase.New("Image")
    End Sub

    Private Shared Sub Fresh()
        ' Uses customer 4 and its folder, apart from customer 3 in the class above.
        ClearImages(Function() ImageRecognitionManager.RemoveAllImages("Customer", "4").imageError, "~/customers/4/")
    End Sub

    Private Shared Function Save(name As String) As ImageRecognitionManager.ImageResult
        ' Every save goes through Encoded, which waits for the encoding run that the save starts.
        Return Encoded(Function() ImageRecognitionManager.SetImage("Customer", "4", name, ImagePng, False, GlobalVars.ConfToken))
    End Function

    Private Shared Function EncodingRuns() As Integer
        Using dm As New DataManager(ConnectionStringCollection.ConfigurationId)
            ' Counts the log rows of encoding runs; a rise means a new run has been logged.
            Return CInt(dm.GetValue("select count(*) from [actionlog] where [action] = 'ImageFaceRecognitionEncodingGen'"))
        End Using
    End Function

    ''' <summary>A save, once the encoding run that it starts in the background is logged: no run is left to change
    ''' the images after the test puts them back.</summary>
    Private Shared Function Encoded(save As Func(Of ImageRecognitionManager.ImageResult)) As ImageRecognitionManager.ImageResult
        ' The count is taken before the save, so any later rise belongs to this save's run.
        Dim before = EncodingRuns()
        Dim result = save()
        Dim waited = Stopwatch.StartNew()
        ' Polls every 20 ms for up to 5000 ms; if no new row appears in that time, the loop gives
        ' up and the result is answered anyway, so a slow run cannot hang the test.
        While EncodingRuns() = before AndAlso waited.ElapsedMilliseconds < 5000
            Threading.Thread.Sleep(20)
        End While
        Return result
    End Function

    <Fact>
    Public Sub SetImageStoresTheFileUnderTheRecordsFolder()
        Fresh()
        Dim saved = Save("face.png")
        ' The name drops the extension, and the order number is compared as text.
        Assert.Equal({"face", "1"}, {saved.name, saved.orderNumber.ToString()})
        Assert.Equal(Convert.FromBase64String(ImagePng), Downloaded(saved.path))
        Assert.True(IO.File.Exists(GlobalVars.ConfToken.MapImagePath("~/customers/4/face.png")))
    End Sub

    <Fact>
    Public Sub SetImageELVAVELNumbersSameNamesAndRefusesOtherKinds()
        Fresh()
        Save("face.png")
        ' A second face.png in the same record is expected to be numbered face_1.
        Assert.Equal("face_1", Encoded(Function() ImageRecognitionManager.SetImageELVAVEL("Customer", "4", "face.png", ImagePng, False, GlobalVars.ConfToken)).name)
        ' With the fifth argument True, no imageId is expected, and this call is not waited on
        ' through Encoded.
        Assert.Null(ImageRecognitionManager.SetImageELVAVEL("Customer", "4", "face.png", ImagePng, True, GlobalVars.ConfToken).imageId)
        Assert.Throws(Of LocalizedException)(Function() ImageRecognitionManager.SetImageELVAVEL("Customer", "4", "face.pdf", ImagePng, False, GlobalVars.ConfToken))
        SignIn("user", "user123")
        ' After signing in as the plain user, the same save is expected to answer permissionError.
        Assert.True(ImageRecognitionManager.SetImageELVAVEL("Customer", "4", "face.png", ImagePng, False, GlobalVars.ConfToken).permissionError)
    End Sub

    <Fact>
    Public Sub GetImagesListsTheRecordsImages()
        Fresh()
        Dim saved = Save("face.png")
        Save("side.png")
        Assert.Equal({"face", "side"}, ImageRecognitionManager.GetImages("4", "Customer").Select(Function(i) i.name).OrderBy(Function(n) n))
        Assert.Equal("face", ImageRecognitionManager.GetImages("4", "Customer", saved.imageId).Single().name)
        Assert.Equal("side", ImageRecognitionManager.GetImages("4", "Customer", AdditionalWhere:=New Encryption().Encrypt("name=__ID__side__ID__")).Single().name)
        ' The clause with __ID__ markers is accepted only in encrypted form, and the plain text
        ' throws.
        Assert.Throws(Of LocalizedException)(Function() ImageRecognitionManager.GetImages("4", "Customer", AdditionalWhere:="name=__ID__side__ID__"))
    End Sub

    ''' <summary>Called as the browser calls it, the configured process gives the images their encodings and logs the run.</summary>
    <Fact>
    Public Sub GenerateEncodingsRunsTheConfiguredProcess()
        Fresh()
        Save("face.png")
        Dim before = EncodingRuns()
        ' CallStart posts an empty JSON body to the route, and Item1 is checked for status 200.
        Assert.Equal(200, CallStart("/ImageRecognitionManager/GenerateEncodings", "{}").Item1)
        ' The test expects the run to be logged by the time the call answers, so no waiting is
        ' needed here.
        Assert.True(EncodingRuns() > before)
        Dim listed = ImageRecognitionManager.GetImages("4", "Customer").Single()
        ' haveFaceEncoding is expected to read 1 and lastError to be empty.
        Assert.Equal({"1", ""}, {listed.haveFaceEncoding.ToString(), listed.lastError})
    End Sub

    <Fact>
    Public Sub RemoveImageTakesRowAndFile()
        Fresh()
        Dim saved = Save("face.png")
        ' RemoveImage is expected to answer the id of the image it removed.
        Assert.Equal(saved.imageId, ImageRecognitionManager.RemoveImage(saved.imageId, "Customer").imageId)
        Assert.Empty(ImageRecognitionManager.GetImages("4", "Customer"))
        Assert.False(IO.File.Exists(GlobalVars.ConfToken.MapImagePath("~/customers/4/face.png")))
        ' A second removal of the same id is expected to report an error.
        Assert.True(ImageRecognitionManager.RemoveImage(saved.imageId, "Customer").imageError)
    End Sub

    <Fact>
    Public Sub UpdateImageSetsThePlace()
        Fresh()
        Dim saved = Save("face.png")
        Dim other = Encoded(Function() ImageRecognitionManager.SetImage("Customer", "4", "side.png", ImagePng))
        ' Each call sets its image as main at a new place and answers the id it was given, so the
        ' places become 7 and 8.
        Assert.Equal(saved.imageId, ImageRecognitionManager.UpdateImage(saved.imageId, True, 7, "Customer").imageId)
        Assert.Equal(other.imageId, ImageRecognitionManager.UpdateImage(other.imageId, True, 8, "Customer").imageId)
        Assert.Equal({7, 8}, ImageRecognitionManager.GetImages("4", "Customer").Select(Function(i) CInt(i.orderNumber)).OrderBy(Function(n) n))
    End Sub

    <Fact>
    Public Sub RemoveAllImagesOfTheRecordTakesThemAll()
        Fresh()
        Save("face.png")
        Save("side.png")
        ' The third argument is a where clause that must be encrypted; plain text throws, while
        ' the encrypted form removes only face.
        Assert.Throws(Of LocalizedException)(Function() ImageRecognitionManager.RemoveAllImages("Customer", "4", "name=__ID__face__ID__"))
        Assert.False(ImageRecognitionManager.RemoveAllImages("Customer", "4", New Encryption().Encrypt("name=__ID__face__ID__")).imageError)
        Assert.Equal("side", ImageRecognitionManager.GetImages("4", "Customer").Single().name)
        Assert.False(ImageRecognitionManager.RemoveAllImages("Customer", "4").imageError)
        Assert.Empty(ImageRecognitionManager.GetImages("4", "Customer"))
    End Sub

    <Fact>
    Public Sub DownloadAllImagesZipsTheRecordsFiles()
        Fresh()
        Save("face.png")
        Save("side.png")
        Assert.Equal({"face.png", "side.png"}, ZippedNames(ImageRecognitionManager.DownloadAllImages("Customer", "4").javacode))
        Assert.Equal({"face.png"}, ZippedNames(ImageRecognitionManager.DownloadAllImages("Customer", "4", New Encryption().Encrypt("name=__ID__face__ID__")).javacode))
        ' The download's where clause follows the same rule: encrypted narrows the zip to
        ' face.png, and plain throws.
        Assert.Throws(Of LocalizedException)(Function() ImageRecognitionManager.DownloadAllImages("Customer", "4", "name=__ID__face__ID__"))
    End Sub
End Class
