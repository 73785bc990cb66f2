Imports OBRIVIA.Environment
Imports OBRIVIA.Exceptions
Imports OBRIVIA.Exceptions.LocalizedException
Imports OBRIVIA.Objects
Imports OBRIVIA.Objects.Data_Object.Settings
Imports OBRIVIA.Security
Imports OBRIVIA.Utilities
Imports OBRIVIA.Utilities.General
Imports OBRIVIA.Web.GlobalVars
Imports System.IO

''' <summary>
''' Static entry points that list, add, reorder, delete and zip images attached to an owner record,
''' which is identified by an entity name and an id. Each public method forwards to an ELVAVEL
''' counterpart. Results come back as ImageResult objects whose imageError and permissionError flags
''' report refusals and failed database calls. Unexpected exceptions are logged and rethrown.
''' </summary>
Public Class ImageRecognitionManager

    Private Shared _lock As New Object

    ''' <summary>
    ''' AdditionalWhere arrives encrypted. It is decrypted here, and every __ID__ token becomes a
    ''' single quote before the text is handed on as a raw filter clause.
    ''' </summary>
    Public Shared Function GetImages(ByVal ObjectId As String, ByVal ObjectName As String, Optional ImageId As String = Nothing, Optional AdditionalWhere As String = Nothing, Optional imageClassId As String = "") As ImageResult()
        ' A Nothing filter skips decryption and stays Nothing, which the callee reads as "no extra
        ' clause".
        If Not IsNothing(AdditionalWhere) Then AdditionalWhere = New Cryptography.Encryption().DeCrypt(AdditionalWhere)
        If Not IsNothing(AdditionalWhere) AndAlso AdditionalWhere.Contains("__ID__") Then
            AdditionalWhere = AdditionalWhere.Replace("__ID__", "'")
        End If
        Return GetImagesELVAVEL(ObjectId, ObjectName, ImageId, AdditionalWhere, imageClassId)
    End Function

    ''' <summary>
    ''' Returns every matching image for the owner, or a single-element array flagged with
    ''' permissionError when viewing is refused. Callers must inspect the first element before
    ''' treating the array as data.
    ''' </summary>
    Private Shared Function GetImagesELVAVEL(ByVal ObjectId As String, ByVal ObjectName As String, Optional ImageId As String = Nothing, Optional AdditionalWhere As String = Nothing, Optional imageClassId As String = "") As ImageResult()
        Try
            Dim images() As ImageResult = {}

            'Check permisions
            Dim objCfgEntity As New EntityObject("Image", ConfToken)

            ' Reads the SubentityConfiguration row for ObjectName to learn which column is the
            ' owner's primary key. Quotes are doubled so the name stays inside the SQL literal.
            Dim objSubEntity As New EntityObject("SubentityConfiguration", "name='" & Replace(ObjectName, "'", "''") & "'", ConfToken)

            ' Loads the owner record through that key so its view right can be checked. For
            ' example, PrimaryKey "employeeId" and ObjectId "42" give the filter employeeId='42'.
            Dim objCfgEntityToMap As New EntityObject(ObjectName, objSubEntity("PrimaryKey").ToString() & "='" & Replace(ObjectId, "'", "''") & "'", ConfToken)

            ' Both rights are required: viewing the Image collection, and viewing this particular
            ' owner record.
            If objCfgEntity.CanViewCollection AndAlso objCfgEntityToMap.CanView Then

                ' The base filter always pins results to this owner, for example
                ' ownerObjectId='42' and ownerObjectName='Employee'.
                Dim strWhere As String = "ownerObjectId='" & Replace(ObjectId, "'", "''") & "' and ownerObjectName='" & Replace(ObjectName, "'", "''") & "'"
                ' An explicit ImageId takes precedence, and AdditionalWhere is then ignored
                ' entirely.
                If Not IsNothing(ImageId) Then
                    strWhere &= " and id='" & Replace(ImageId, "'", "''") & "'"
                Else
                    If Not IsNothing(AdditionalWhere) Then
                        ' The extra clause is wrapped in parentheses so that an OR inside it is
                        ' grouped on its own rather than combining with the owner conditions.
                        strWhere &= " and (" & AdditionalWhere & ")"
                    End If
                End If

                Dim objColImages As New EntityCollection("ImageCollection", strWhere, ConfToken)

                Dim imagesCount As Integer = 0

                ' Rows come from the collection's default edit-list template, called with 0 and
                ' 100. Each row is a BaseCollection keyed by column name.
                For Each item As BaseCollection In objColImages.GetDefaultEditListTemplate(0, 100, "", Nothing, "").TableData
                    Dim haveFaceEncoding As Integer
                    ' A DBNull or empty encoding gives 0, otherwise 1. The value is set explicitly
                    ' because ImageResult defaults this field to 1.
                    If item("faceRecognitionEncoding").ToString().Length > 0 Then
                        haveFaceEncoding = 1
                    Else
                        haveFaceEncoding = 0
                    End If

                    ' orderNumber goes through Convert.ToInt16, so a stored value outside
                    ' -32768..32767 throws OverflowException, which ends up in the Catch below.
                    Dim img As New ImageResult() With {
                        .imageId = item("id").ToString(),
                        .objectName = item("ownerObjectName").ToString(),
                        .objectId = item("ownerObjectId").ToString(),
                        .name = item("name").ToString(),
                        .orderNumber = Convert.ToInt16(item("orderNumber")),
                        .haveFaceEncoding = haveFaceEncoding,
                        .lastError = item("lastError").ToString()
                    }
                    ' The stored relative path is mapped to a physical path. The link keeps the
                    ' file after download and expires one hour from now.
                    Dim downloadLink As New Utilities.Download() With {
                        .Path = ConfToken.MapImagePath(item("path").ToString()),
                        .DeleteAfterDownload = False,
                        .ExpiredDate = Now.AddHours(1)
                    }
                    ' The path field returned to callers is this download link, not the file's
                    ' location on disk.
                    img.path = downloadLink.GetLink(False, Nothing)

                    ' The array grows by one slot per row, and imagesCount is both the next index
                    ' and the running length. On the third row, for example, ReDim images(2) gives
                    ' length 3.
                    ReDim Preserve images(imagesCount)
                    images.SetValue(img, imagesCount)
                    imagesCount += 1
                Next

                ' With no matching rows this is the initial empty array, not Nothing.
                Return images

            Else

                ' A refusal is reported as one element with both flags set, rather than as an
                ' exception.
                Dim img As New ImageResult() With {.permissionError = True, .imageError = True}

                ReDim Preserve images(0)
                images.SetValue(img, 0)
                Return images

            End If

        Catch ex As Exception
            ' The error is logged with the current user from the global ConfToken before being
            ' wrapped.
            Sentinel.logControllerErrors(ex, Sentinel.eErrorSeverity.Error, "ImageRecognitionManager", ObjectName, ObjectId, "GetImages", eMailBodies.UNKNWON_ERROR, ConfToken.UserSecurity.UserName, ConfToken.UserSecurity.UserId, "")
            ' The original exception is kept as the inner exception of the localized one.
            Throw New LocalizedException(ex, exMessages.UNKNWON_ERROR, LocalizedException.SeverityTypes.Error, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Forwards every argument unchanged.
    ''' </summary>
    Public Shared Function SetImage(ObjectName As String, ObjectId As String, Name As String, Base64 As String, Optional IgnoreIfExists As Boolean = False, Optional ConfToken As Configuration.Tokens.ConfToken = Nothing, Optional imageClassId As String = "") As ImageResult
        Return SetImageELVAVEL(ObjectName, ObjectId, Name, Base64, IgnoreIfExists, ConfToken, imageClassId)
    End Function

    ''' <summary>
    ''' Saves a Base64 image as a file in a per-owner folder under the configured root, registers it
    ''' with spInsertNewImageELVAVEL, and then starts face-encoding generation in the background.
    ''' All work runs under impersonation, which the Finally block undoes on every exit path.
    ''' </summary>
    Public Shared Function SetImageELVAVEL(ObjectName As String, ObjectId As String, Name As String, Base64 As String, Optional IgnoreIfExists As Boolean = False, Optional ConfToken As Configuration.Tokens.ConfToken = Nothing, Optional imageClassId As String = "") As ImageResult
        ' When no token is passed, the global one is used. The Catch block logs with the global
        ' token in either case.
        If ConfToken Is Nothing Then ConfToken = OBRIVIA.Web.GlobalVars.ConfToken

        Dim impersonate As New Impersonate
        Try
            ' This pattern strips the listed path and wildcard characters from the whole name. A
            ' dot is not in the set, so the extension survives for the checks below.
            Dim regexCheck As New Text.RegularExpressions.Regex("[|<>:|/\\*?\\]")
            ' Only these specific accented vowels are flattened; other accented characters pass
            ' through to the filename unchanged.
            Name = Name.Replace("à", "a").Replace("À", "A").Replace("è", "e").Replace("È", "E").Replace("é", "e")
            Name = Name.Replace("É", "E").Replace("ì", "i").Replace("Ì", "I").Replace("ò", "o").Replace("Ò", "O")
            Name = regexCheck.Replace(Name, "")

            Dim obj As New BaseCollection
            Dim dt As New DataTable
            Dim imgResult As New ImageResult
            ' This second pattern also contains a dot and is applied only to the base name. For
            ' example, "my.photo.JPG" yields extension ".jpg" and base name "myphoto".
            Dim regexName As New Text.RegularExpressions.Regex("[|<>:|/\\*?.\\]")

            ' Impersonation starts before any entity lookup or file access, so permission checks
            ' and disk writes run under the same identity.
            impersonate.startImpersonation()

            Dim objCfgEntity As New EntityObject("Image", ConfToken)

            Dim objSubEntity As New EntityObject("SubentityConfiguration", "name='" & Replace(ObjectName, "'", "''") & "'", ConfToken)

            Dim objCfgEntityToMap As New EntityObject(ObjectName, objSubEntity("PrimaryKey").ToString() & "='" & Replace(ObjectId, "'", "''") & "'", ConfToken)

            ' Uploading needs insert rights on Image plus view rights on the owner record.
            ' Otherwise a permission result is returned.
            If objCfgEntity.CanInsert AndAlso objCfgEntityToMap.CanView Then

                ' The setting is a pipe-separated, lower-cased list such as ".jpg|.png", or "*"
                ' for any extension. Entries must include the leading dot because they are
                ' compared with extensions like ".jpg". If it converts to an empty string, nothing
                ' matches and the upload is rejected.
                Dim allowedExtensions As String = Convert.ToString(objCfgEntity.DataManager.GetValue($"SELECT [allowedExtensions] FROM ImageEntityConfiguration where name='{Replace(ObjectName, "'", "''")}'", Nothing))

                Dim allExt As String() = allowedExtensions.ToLower().Split("|"c)
                Dim extension As String
                ' A name without a dot is treated as a PNG for the extension check.
                If Name.LastIndexOf(".") = -1 Then
                    extension = ".png"
                Else
                    extension = Name.Substring(Name.LastIndexOf(".")).ToLower()
                End If

                ' A failed check throws the exception below instead of returning a flagged result.
                If allExt.Contains(extension) Or allowedExtensions = "*" Then

                    ' Invalid Base64 throws FormatException here, before any folder or file is
                    ' created.
                    Dim imageBytes As Byte() = Convert.FromBase64String(Base64)

                    Dim fileExt As String
                    Dim filename As String
                    ' The extension is derived again, in the same way as for the check. A dotless
                    ' blank name becomes "NameMissed". A name that is only an extension, such as
                    ' ".png", leaves an empty base name.
                    If Name.LastIndexOf(".") = -1 Then
                        fileExt = ".png"
                        If Util.IsBlank(Name) Then Name = "NameMissed"
                        filename = Name
                    Else
                        fileExt = Name.Substring(Name.LastIndexOf(".")).ToLower()
                        Name = regexName.Replace(Name.Substring(0, Name.LastIndexOf(".")), "")
                        filename = Name
                    End If

                    ' An empty defaultRootPath skips all file work and returns imageError via the
                    ' final Else branch.
                    Dim dir As String = Convert.ToString(objCfgEntity.DataManager.GetValue($"SELECT [defaultRootPath] FROM ImageEntityConfiguration where name='{Replace(ObjectName, "'", "''")}'", Nothing))

                    ' The separator follows the configured style: if any backslash is present,
                    ' backslashes are used, otherwise forward slashes. For example, "images"
                    ' becomes "images/" and "share\pics" becomes "share\pics\".
                    If dir.Length() <> 0 Then
                        If Not dir.EndsWith("/") AndAlso Not dir.EndsWith("\") Then
                            If dir.Contains("\") Then
                                dir = dir & "\"
                            Else
                                dir = dir & "/"
                            End If
                        End If

                        ' Relative roots get an application-root prefix and backslash roots get a
                        ' UNC prefix. So "images/" becomes "~/images/" and "share\pics\" becomes
                        ' "\\share\pics\".
                        If Not dir.StartsWith("~/") AndAlso Not dir.StartsWith("\\") Then
                            If dir.Contains("\") Then
                                dir = "\\" & dir
                            Else
                                dir = "~/" & dir
                            End If
                        End If

                        ' Each owner gets its own subfolder. With ObjectId 42, "~/images/" becomes
                        ' "~/images/42/".
                        If dir.Contains("\") Then
                            dir = dir & ObjectId & "\"
                        Else
                            dir = dir & ObjectId & "/"
                        End If

                        ' Folders are created on the mapped physical path, while the unmapped form
                        ' is what gets stored in the database.
                        If Not Directory.Exists(ConfToken.MapImagePath(dir)) Then
                            Directory.CreateDirectory(ConfToken.MapImagePath(dir))
                        End If

                        ' count starts at 0, so the first alternative name gets suffix _1.
                        Dim count As Integer
                        ' If the name is taken, the suffix is raised until a free name is found:
                        ' "photo" is followed by "photo_1", then "photo_2". Name still holds the
                        ' bare base, so suffixes never accumulate.
                        While IO.File.Exists(ConfToken.MapImagePath(dir & filename & fileExt))

                            ' With IgnoreIfExists, an existing file yields a success result with
                            ' no imageId, and nothing is written or registered.
                            If IgnoreIfExists Then
                                imgResult.imageError = False
                                Return imgResult
                            Else
                                count = count + 1
                                filename = Name & "_" & count
                            End If

                        End While

                        Dim fileToWrite As String = dir & filename & fileExt
                        ' The bytes written to disk are the output of RotateAndDeleteExif, not the
                        ' raw decoded upload.
                        imageBytes = Utilities.General.Util.RotateAndDeleteExif(imageBytes)
                        IO.File.WriteAllBytes(ConfToken.MapImagePath(fileToWrite), imageBytes)

                        ' The record is only inserted once the file is confirmed on disk.
                        If IO.File.Exists(ConfToken.MapImagePath(fileToWrite)) Then

                            ' The unmapped path is stored, which is why readers apply MapImagePath
                            ' when building links.
                            obj.Add("ownerObjectName", ObjectName)
                            obj.Add("ownerObjectId", ObjectId)
                            obj.Add("name", filename)
                            obj.Add("path", fileToWrite)

                            ' The procedure's result rows fill the returned object. If several
                            ' rows come back, the last one wins.
                            If objCfgEntity.DataManager.ExecuteStoredResult("spInsertNewImageELVAVEL", obj, dt) Then
                                For Each dr As DataRow In dt.Rows
                                    imgResult.imageId = dr("id").ToString()
                                    imgResult.objectName = dr("ownerObjectName").ToString()
                                    imgResult.objectId = dr("ownerObjectId").ToString()
                                    imgResult.name = dr("name").ToString()
                                    imgResult.orderNumber = Convert.ToInt16(dr("orderNumber"))
                                    Dim downloadLink As New Utilities.Download() With {
                                        .Path = ConfToken.MapImagePath(dr("path").ToString()),
                                        .DeleteAfterDownload = False,
                                        .ExpiredDate = Now.AddHours(1)
                                    }
                                    imgResult.path = downloadLink.GetLink(False, Nothing)
                                    imgResult.imageError = False
                                Next

                                ' Encoding generation is started on a background task and not
                                ' awaited, so this method returns before it finishes and its
                                ' exceptions do not reach the caller.
                                Task.Run(Sub() GenerateEncodings(objCfgEntity.ConfToken))

                                Return imgResult
                            Else
                                ' When registration fails, the file just written is removed so
                                ' that no unregistered file stays in the folder.
                                If (IO.File.Exists(ConfToken.MapImagePath(fileToWrite))) Then
                                    My.Computer.FileSystem.DeleteFile(ConfToken.MapImagePath(fileToWrite))
                                End If
                                imgResult.imageError = True
                                Return imgResult
                            End If

                        Else
                            imgResult.imageError = True
                            Return imgResult
                        End If
                    Else
                        imgResult.imageError = True
                        Return imgResult
                    End If

                Else
                    ' This exception goes through the Catch below, is logged, and is rethrown as
                    ' it is.
                    Throw New LocalizedException(" Unexpected file extension: ", LocalizedException.SeverityTypes.Error, Nothing)
                End If

            Else
                imgResult.imageError = True
                imgResult.permissionError = True
                Return imgResult
            End If
        Catch ex As Exception
            ' Logging uses the global token's user even when a different ConfToken was passed in.
            Sentinel.logControllerErrors(ex, Sentinel.eErrorSeverity.Error, "ImageRecognitionManager", ObjectName, ObjectId, "GetImages", eMailBodies.UNKNWON_ERROR, Web.GlobalVars.ConfToken.UserSecurity.UserName, Web.GlobalVars.ConfToken.UserSecurity.UserId, "")
            Throw ex
        Finally
            ' Impersonation is undone on success, on early returns and on exceptions alike.
            impersonate.undoImpersonation()
        End Try
    End Function

    ''' <summary>
    ''' Runs the process named ImageFaceRecognitionEncodingGen with no parameters, using the
    ''' supplied token.
    ''' </summary>
    Public Shared Sub GenerateEncodings(ConfToken As Configuration.Tokens.ConfToken)
        Dim pm As New Processing.ProcessManager("ImageFaceRecognitionEncodingGen", ConfToken)
        Dim ps As KeyValuePairs() = Nothing
        pm.run(Nothing, ps, True)
    End Sub

    ''' <summary>
    ''' The owner does not need to be passed in, because the image record itself names it.
    ''' </summary>
    Public Shared Function RemoveImage(ImageId As String, ObjectName As String) As ImageResult
        Return RemoveImageELVAVEL(ImageId)
    End Function

    ''' <summary>
    ''' Deletes one image record through spDeleteImageELVAVEL and then its file. The file is touched
    ''' only after the database deletion succeeds.
    ''' </summary>
    Private Shared Function RemoveImageELVAVEL(ImageId As String) As ImageResult
        Dim impersonate As New Impersonate
        Try
            Dim obj As New BaseCollection
            Dim dt As New DataTable
            Dim imgResult As New ImageResult

            impersonate.startImpersonation()

            ' The image is loaded by id. Its stored path is needed later, after the record is
            ' gone.
            Dim objEntityImage As New EntityObject("Image", $"id='{Replace(ImageId, "'", "''")}'", ConfToken)

            Dim objSubEntity As New EntityObject("SubentityConfiguration", "name='" & objEntityImage.Item("ownerObjectName").ToString() & "'", ConfToken)

            If objEntityImage.CanDelete() Then

                ' The path is read before the procedure runs, because the row no longer exists
                ' afterwards.
                Dim path As String = objEntityImage.Item("path").ToString()

                ' A non-GUID ImageId throws FormatException here, which is logged and wrapped as
                ' UNKNWON_ERROR.
                obj.Add("id", Guid.Parse(ImageId))
                If objEntityImage.DataManager.ExecuteStoredResult("spDeleteImageELVAVEL", obj, dt) Then

                    For Each dr As DataRow In dt.Rows
                        imgResult.imageId = dr("id").ToString()
                        imgResult.imageError = False
                    Next

                    ' A file already missing from disk is not an error; the result still reports
                    ' success.
                    If (IO.File.Exists(ConfToken.MapImagePath(path))) Then
                        My.Computer.FileSystem.DeleteFile(ConfToken.MapImagePath(path))
                    End If

                    Return imgResult
                Else
                    imgResult.imageError = True
                    Return imgResult
                End If
            Else
                imgResult.imageError = True
                imgResult.permissionError = True
                Return imgResult
            End If
        Catch ex As Exception
            Sentinel.logControllerErrors(ex, Sentinel.eErrorSeverity.Error, "ImageRecognitionManager", "Image", ImageId, "GetImages", eMailBodies.UNKNWON_ERROR, ConfToken.UserSecurity.UserName, ConfToken.UserSecurity.UserId, "")
            Throw New LocalizedException(ex, exMessages.UNKNWON_ERROR, LocalizedException.SeverityTypes.Error, Nothing)
        Finally
            impersonate.undoImpersonation()
        End Try
    End Function

    ''' <summary>
    ''' Only ImageId and OrderNumber are forwarded to the update.
    ''' </summary>
    Public Shared Function UpdateImage(ImageId As String, MainImage As Boolean, OrderNumber As Integer, ObjectName As String) As ImageResult
        Return UpdateImageELVAVEL(ImageId, OrderNumber)
    End Function

    ''' <summary>
    ''' Changes only the image's orderNumber, after checking update rights on the image and view
    ''' rights on its owner. Unlike the other write methods, it runs without impersonation.
    ''' </summary>
    Private Shared Function UpdateImageELVAVEL(ImageId As String, OrderNumber As Integer) As ImageResult
        Try
            Dim imgResult As New ImageResult

            Dim objEntityImage As New EntityObject("Image", $"id='{Replace(ImageId, "'", "''")}'", ConfToken)

            Dim objEntity As New EntityObject("SubentityConfiguration", "name='" & objEntityImage.Item("ownerObjectName").ToString & "'", ConfToken)

            ' The owner record is located from the image's own ownerObjectName and ownerObjectId,
            ' using that owner type's configured primary-key column.
            Dim objEntityToView As New EntityObject(objEntityImage.Item("ownerObjectName").ToString, objEntity.Item("PrimaryKey").ToString & "='" & objEntityImage.Item("ownerObjectId").ToString & "'", ConfToken)

            If objEntityImage.CanUpdate AndAlso objEntityToView.CanView Then

                ' This is the only field changed before Update is called.
                objEntityImage.Item("orderNumber") = OrderNumber

                ' On success, only imageId is filled in; the other result fields keep their
                ' defaults.
                If (objEntityImage.Update(True, Nothing, Nothing)) Then
                    imgResult.imageId = objEntityImage.Item("id").ToString
                    Return imgResult
                Else
                    imgResult.imageError = True
                    Return imgResult
                End If
            Else
                imgResult.imageError = True
                imgResult.permissionError = True
                Return imgResult
            End If
        Catch ex As Exception
            Sentinel.logControllerErrors(ex, Sentinel.eErrorSeverity.Error, "ImageRecognitionManager", "Image", ImageId, "GetImages", eMailBodies.UNKNWON_ERROR, ConfToken.UserSecurity.UserName, ConfToken.UserSecurity.UserId, "")
            ' Any failure, including a missing image or owner, surfaces as UNABLE_TO_UPDATE_IMAGE.
            Throw New LocalizedException(ex, exMessages.UNABLE_TO_UPDATE_IMAGE, LocalizedException.SeverityTypes.Error, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Decrypts AdditionalWhere and expands __ID__ in the same way as GetImages.
    ''' </summary>
    Public Shared Function RemoveAllImages(ObjectName As String, ObjectId As String, Optional AdditionalWhere As String = Nothing, Optional imageClassId As String = "") As ImageResult
        If Not IsNothing(AdditionalWhere) Then AdditionalWhere = New Cryptography.Encryption().DeCrypt(AdditionalWhere)
        If Not IsNothing(AdditionalWhere) AndAlso AdditionalWhere.Contains("__ID__") Then
            AdditionalWhere = AdditionalWhere.Replace("__ID__", "'")
        End If
        Return RemoveAllImagesELVAVEL(ObjectName, ObjectId, AdditionalWhere, imageClassId)
    End Function

    ''' <summary>
    ''' Deletes every image matched by the owner filter, one at a time. It stops at the first
    ''' refusal or failed procedure, and images deleted before that point stay deleted.
    ''' </summary>
    Private Shared Function RemoveAllImagesELVAVEL(ObjectName As String, ObjectId As String, Optional AdditionalWhere As String = Nothing, Optional imageClassId As String = "") As ImageResult
        Dim impersonate As New Impersonate
        Try
            Dim imgResult As New ImageResult
            Dim imagePath As String

            impersonate.startImpersonation()

            Dim strWhere As String = "ownerObjectId='" & Replace(ObjectId, "'", "''") & "' and ownerObjectName='" & Replace(ObjectName, "'", "''") & "'"
            If Not IsNothing(AdditionalWhere) Then
                strWhere &= " and (" & AdditionalWhere & ")"
            End If

            Dim objColImages As New EntityCollection("ImageCollection", strWhere, ConfToken)

            Dim objSubEntity As New EntityObject("SubentityConfiguration", "name='" & Replace(ObjectName.ToString, "'", "''") & "'", ConfToken)

            Dim objEntityToView As New EntityObject(ObjectName.ToString, objSubEntity.Item("PrimaryKey").ToString & "='" & Replace(ObjectId.ToString, "'", "''") & "'", ConfToken)

            ' Rights are checked per image, and the owner's view right is evaluated again on each
            ' iteration.
            For Each objToDelete As EntityObject In objColImages

                If objToDelete.CanDelete() AndAlso objEntityToView.CanView() Then

                    imagePath = objToDelete.Item("path").ToString()

                    Dim obj As New BaseCollection()
                    obj.Add("id", Guid.Parse(objToDelete.Item("id").ToString()))

                    ' ExecuteStored is used here because no result rows are needed, unlike the
                    ' single-image delete.
                    If objToDelete.DataManager.ExecuteStored("spDeleteImageELVAVEL", obj) Then
                        If (IO.File.Exists(ConfToken.MapImagePath(imagePath))) Then
                            My.Computer.FileSystem.DeleteFile(ConfToken.MapImagePath(imagePath))
                        End If
                    Else
                        imgResult.imageError = True
                        Return imgResult
                    End If

                Else
                    imgResult.imageError = True
                    imgResult.permissionError = True
                    Return imgResult
                End If

            Next

            ' An empty collection also reaches this line and counts as success.
            imgResult.imageError = False
            Return imgResult
        Catch ex As Exception
            Sentinel.logControllerErrors(ex, Sentinel.eErrorSeverity.Error, "ImageRecognitionManager", ObjectName, ObjectId, "GetImages", eMailBodies.UNKNWON_ERROR, ConfToken.UserSecurity.UserName, ConfToken.UserSecurity.UserId, "")
            Throw New LocalizedException(ex, exMessages.UNABLE_TO_DELETE_IMAGES, LocalizedException.SeverityTypes.Error, Nothing)
        Finally
            impersonate.undoImpersonation()
        End Try
    End Function


    ''' <summary>
    ''' Decrypts AdditionalWhere and expands __ID__ in the same way as GetImages.
    ''' </summary>
    Public Shared Function DownloadAllImages(ObjectName As String, ObjectId As String, Optional AdditionalWhere As String = Nothing, Optional imageClassId As String = "") As ImageResult
        If Not IsNothing(AdditionalWhere) Then AdditionalWhere = New Cryptography.Encryption().DeCrypt(AdditionalWhere)
        If Not IsNothing(AdditionalWhere) AndAlso AdditionalWhere.Contains("__ID__") Then
            AdditionalWhere = AdditionalWhere.Replace("__ID__", "'")
        End If
        Return DownloadAllImagesELVAVEL(ObjectName, ObjectId, AdditionalWhere, imageClassId)
    End Function

    ''' <summary>
    ''' Zips all permitted image files for the owner in memory, writes the archive to
    ''' ~/temp_download/, and returns a script that opens a one-time download link for it.
    ''' </summary>
    Private Shared Function DownloadAllImagesELVAVEL(ObjectName As String, ObjectId As String, Optional AdditionalWhere As String = Nothing, Optional imageClassId As String = "") As ImageResult
        Dim imgResult As New ImageResult
        Dim impersonate As New Impersonate
        Dim filePath As String

        Try
            impersonate.startImpersonation()

            Dim strWhere As String = "ownerObjectId='" & Replace(ObjectId, "'", "''") & "' and ownerObjectName='" & Replace(ObjectName, "'", "''") & "'"
            If Not IsNothing(AdditionalWhere) Then
                strWhere &= " and (" & AdditionalWhere & ")"
            End If

            Dim objColImages As New EntityCollection("ImageCollection", strWhere, ConfToken)

            Dim objSubEntity As New EntityObject("SubentityConfiguration", "name='" & Replace(ObjectName.ToString, "'", "''") & "'", ConfToken)

            Dim objEntityToView As New EntityObject(ObjectName.ToString, objSubEntity.Item("PrimaryKey").ToString & "='" & Replace(ObjectId.ToString, "'", "''") & "'", ConfToken)

            ' This is a physical path, so the file calls below operate on disk directly.
            Dim folder As String = ConfToken.MapPath("~/temp_download/")
            ' The name carries day-month-year and hour-minute-second, so two requests within the
            ' same second share a name. The older file is then deleted below.
            Dim filename As String = "Images_" & Format(Now, "ddMMyyyy") & "_" & Format(Now, "HHmmss") & ".zip"

            Using compressedFileStream As New MemoryStream()
                ' leaveOpen is True so the MemoryStream stays usable after the archive is
                ' disposed. The archive must be disposed first, so the zip is complete before it
                ' is copied out.
                Using zipArchive As New System.IO.Compression.ZipArchive(compressedFileStream, System.IO.Compression.ZipArchiveMode.Create, True)

                    For Each objToDownload As EntityObject In objColImages

                        ' A single refused image aborts the whole download. The Using blocks still
                        ' dispose both streams, and no zip is written.
                        If objToDownload.CanView() AndAlso objEntityToView.CanView() Then

                            filePath = ConfToken.MapImagePath(objToDownload.Item("path").ToString())

                            ' Records whose file is missing from disk are skipped, and nothing
                            ' reports them.
                            If IO.File.Exists(filePath) Then
                                ' Each entry is named after the bare file name, so folder
                                ' structure is not kept inside the archive.
                                zipArchive.CreateEntryFromFile(filePath, Path.GetFileName(filePath))
                            End If

                        Else
                            imgResult.imageError = True
                            imgResult.permissionError = True
                            Return imgResult
                        End If

                    Next
                End Using

                If Not Directory.Exists(folder) Then
                    Directory.CreateDirectory(folder)
                End If

                If IO.File.Exists(folder & filename) Then
                    IO.File.Delete(folder & filename)
                End If

                Using fileStream As New FileStream(folder & filename, FileMode.Create)
                    ' Writing the archive left the position at the end, so the stream is rewound
                    ' before copying.
                    compressedFileStream.Seek(0, SeekOrigin.Begin)
                    compressedFileStream.CopyTo(fileStream)
                End Using
            End Using
            ' This link deletes the zip once downloaded and, unlike the image links, sets no
            ' expiry.
            Dim downloadLink As New Utilities.Download() With {
                .Path = folder & filename,
                .DeleteAfterDownload = True
            }

            ' The caller receives client-side script that calls openInNewTab with the resolved
            ' link URL, rather than a file path.
            imgResult.javacode = $"<script>openInNewTab('{objColImages.ConfToken.ResolveUrl(downloadLink.GetLink(False, Nothing))}'); </script>"
            imgResult.imageError = False
            Return imgResult
        Catch ex As Exception
            Sentinel.logControllerErrors(ex, Sentinel.eErrorSeverity.Error, "ImageRecognitionManager", ObjectName, ObjectId, "GetImages", eMailBodies.UNKNWON_ERROR, ConfToken.UserSecurity.UserName, ConfToken.UserSecurity.UserId, "")
            Throw New LocalizedException(ex, exMessages.UNABLE_TO_DOWNLOAD_IMAGES, LocalizedException.SeverityTypes.Error, Nothing)
        Finally
            impersonate.undoImpersonation()
        End Try
    End Function

    ''' <summary>
    ''' Result object shared by every operation above. Callers read the error flags before trusting
    ''' the other fields.
    ''' </summary>
    <Serializable>
    Public Class ImageResult
        Public imageId As String
        Public objectName As String
        Public objectId As String
        Public name As String
        Public orderNumber As Integer
        Public path As String
        ''' <summary>
        ''' Set when the operation did not complete, either alone or together with permissionError.
        ''' </summary>
        Public imageError As Boolean
        ''' <summary>
        ''' Set together with imageError when a rights check refused the operation.
        ''' </summary>
        Public permissionError As Boolean
        ''' <summary>
        ''' Filled only by DownloadAllImages, with a script tag.
        ''' </summary>
        Public javacode As String
        ''' <summary>
        ''' 1 or 0 as set in GetImages. Other operations leave the constructor default.
        ''' </summary>
        Public haveFaceEncoding As Integer
        Public lastError As String
        ''' <summary>
        ''' haveFaceEncoding starts at 1, so results from upload, update and delete report 1 even
        ''' though they never inspect an encoding.
        ''' </summary>
        Public Sub New()
            imageError = False
            permissionError = False
            haveFaceEncoding = 1
        End Sub
    End Class

End Class
