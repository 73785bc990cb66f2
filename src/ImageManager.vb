Imports System.IO
Imports System.IO.Compression
Imports System.Text.RegularExpressions
Imports OBRIVIA.Utilities
Imports OBRIVIA.Objects
Imports OBRIVIA.Configuration.Tokens
Imports OBRIVIA.Environment
Imports OBRIVIA.Utilities.General
Imports OBRIVIA.Exceptions
Imports OBRIVIA.Security
Imports OBRIVIA.Data
Imports OBRIVIA.Enumerations
Imports OBRIVIA.Web
Imports OBRIVIA.Localization

''' <summary>
''' Every public operation first resolves the object name through GetInstance and then picks one of
''' two storage variants. An empty ObjectType selects the ELVAVEL variant, which uses
''' Entities.IMAGES rows that each carry their own virtual file path, resolved through
''' ConfToken.MapImagePath. Any other ObjectType selects the Instance variant, which uses
''' Entities.IMAGES_375 rows that store only a file name under one directory read with
''' DIR_PATH_SQL_SELECT. The object name must have a row in GetInstance's query, because the
''' dispatchers read ObjectType from its result.
''' </summary>
Public Class ImageManager
    ''' <summary>
    ''' Process-wide lock object. Only SetImageInstance takes it, around the order-number read, the
    ''' file write and the insert. It serialises threads in this process only; other processes are
    ''' held only by the database transaction.
    ''' </summary>
    Private Shared imageLock = New Object
#Region "Public"

    ''' <summary>
    ''' Returns the images of one owner record as an array. AdditionalWhere is expected in encrypted
    ''' form. It is decrypted and each "(" (Chr(40)) is replaced with C_WHERE_SQL_DELIMITER before
    ''' it reaches either variant. The other filters pass through unchanged.
    ''' </summary>
    Public Shared Function GetImages(ObjectId As String, ObjectName As String, Optional ImageId As String = Nothing, Optional AdditionalWhere As String = Nothing, Optional imageClassId As String = "") As ImageResult()

        ' The mapping is resolved before AdditionalWhere is decoded, so a lookup failure raises
        ' the LocalizedException from GetInstance before any decryption is attempted.
        Dim objEntInstance As ObjectMapping = GetInstance(ObjectName)

        '# tratamiento caracteres especiales
        If Not IsNothing(AdditionalWhere) Then
            ' Only a non-Nothing AdditionalWhere is decrypted. Nothing skips both the decryption
            ' and the character replacement and leaves the filter out downstream.
            AdditionalWhere = New Cryptography.Encryption().DeCrypt(AdditionalWhere)
            If AdditionalWhere.Contains(Chr(40)) Then
                AdditionalWhere = AdditionalWhere.Replace(Chr(40), C_WHERE_SQL_DELIMITER)
            End If
        End If

        ' C_EMPTY_STR in ObjectType is the switch between the two storage layouts. The same
        ' comparison is repeated in SetImage, RemoveImage, UpdateImage, RemoveAllImages and
        ' DownloadAllImages.
        If objEntInstance.ObjectType = C_EMPTY_STR Then
            Return GetImagesELVAVEL(ObjectId, ObjectName, ImageId, AdditionalWhere, imageClassId)
        Else
            Return GetImagesInstance(ObjectId, ObjectName, ImageId, AdditionalWhere, imageClassId)
        End If

    End Function

    ''' <summary>
    ''' Reads Entities.IMAGES rows for one owner. Access needs both the view-collection right on the
    ''' image entity and the view right on the owner record. Without both, the method returns a
    ''' one-element array whose item has permissionError and imageError set, instead of throwing.
    ''' Any exception is logged and rethrown as a LocalizedException with Strings.IMAGES_GET_IMAGE.
    ''' </summary>
    Private Shared Function GetImagesELVAVEL(ObjectId As String, objectName As String, Optional ImageId As String = Nothing, Optional AdditionalWhere As String = Nothing, Optional imageClassId As String = "") As ImageResult()
        Try
            ' Declaring with upper bound -1 starts a zero-length array. When no rows match, the
            ' caller gets an empty array, not Nothing.
            Dim result(-1) As ImageResult
            Dim objImage As New EntityObject(Entities.IMAGES, GlobalVars.ConfToken)
            ' Loads the entity definition row for objectName. Its C_KEY_ID column holds the name
            ' of the owner table's key column, which is used on the next statement to load the
            ' owner record itself.
            Dim objEntity As New EntityObject(Entities.ENTITIES, Entities.IMAGES_467 & SqlValue(objectName) & C_WHERE_SQL_DELIMITER, GlobalVars.ConfToken)
            Dim strWhere As String
            Dim objRelation As EntityObject
            Dim tableData As List(Of BaseCollection)

            ' The owner record is loaded by its own key column equal to ObjectId. Its CanView
            ' drives the permission test below, so image access follows access to the owner.
            objRelation = New EntityObject(objectName, objEntity(C_KEY_ID).ToString & C_EQUAL_STR & SqlValue(ObjectId) & C_WHERE_SQL_DELIMITER, GlobalVars.ConfToken)
            If objImage.CanViewCollection AndAlso objRelation.CanView Then
                ' The base filter ties the images to the owner by table id and entity name. Every
                ' value goes through SqlValue so embedded single quotes are doubled.
                strWhere = C_TABLE_ID_COLUMN & C_EQUAL_STR & SqlValue(ObjectId) & C_WHERE_SQL_DELIMITER & C_AND_LOGIC_OPERATOR & C_COLUMN_ENTITY_NAME & C_EQUAL_STR & SqlValue(objectName) & C_WHERE_SQL_DELIMITER

                ' Only one optional filter is applied, with precedence ImageId, then
                ' AdditionalWhere, then imageClassId. For example, when both ImageId and
                ' imageClassId are supplied, only ImageId narrows the result.
                If Not IsNothing(ImageId) Then
                    strWhere &= C_AND_LOGIC_OPERATOR & C_COLUMN_IMAGE_IDENTIFIER & C_EQUAL_STR & SqlValue(ImageId) & C_WHERE_SQL_DELIMITER
                ElseIf Not IsNothing(AdditionalWhere) Then
                    ' Unlike the other two branches, no C_AND_LOGIC_OPERATOR is prepended here.
                    ' The decrypted text is placed between C_OPEN_WHERE_CONDITION and
                    ' C_CLOSE_WHERE_CONDITION as it stands.
                    strWhere &= C_OPEN_WHERE_CONDITION & AdditionalWhere & C_CLOSE_WHERE_CONDITION
                ElseIf Not String.IsNullOrEmpty(imageClassId) Then
                    strWhere &= C_AND_LOGIC_OPERATOR & C_COLUMN_IMAGE_CLASS_IDENTIFIER & C_EQUAL_STR & SqlValue(imageClassId) & C_WHERE_SQL_DELIMITER
                End If

                Dim objImageColl As New EntityCollection(Entities.IMAGES, strWhere, GlobalVars.ConfToken)
                Dim counter As Integer = 0

                ' Rows are read through the collection's edit-list template, called with the
                ' arguments 0 and 100, and not by enumerating the collection.
                tableData = objImageColl.GetDefaultEditListTemplate(0, 100, C_EMPTY_STR, Nothing, C_EMPTY_STR).TableData

                For Each item In tableData
                    Dim resultItem As New ImageResult

                    resultItem.imageId = item(C_COLUMN_IMAGE_IDENTIFIER).ToString
                    resultItem.objectName = item(C_COLUMN_ENTITY_NAME).ToString
                    resultItem.objectId = item(C_COLUMN_TABLE_IDENTIFIER).ToString
                    resultItem.name = item(C_COLUMN_NAME).ToString
                    resultItem.descrip = item(C_COLUMN_DESCRIPTION).ToString
                    resultItem.classId = Convert.ToString(item(C_COLUMN_IMAGE_CLASS_IDENTIFIER))
                    ' The class description takes one extra query per row, formatted from
                    ' IMAGES_CLASSIFICATION_718 with the row's class id. A list of n images
                    ' therefore issues n additional lookups.
                    resultItem.classDescrip = Convert.ToString(objImageColl.DataManager.GetValue(String.Format(Enumerations.Entities.IMAGES_CLASSIFICATION_718, SqlValue(Convert.ToString(item(C_COLUMN_IMAGE_CLASS_IDENTIFIER)))), Nothing))
                    ' Convert.ToBoolean and Convert.ToInt16 throw on DBNull. The main-image and
                    ' order columns must be populated, or the whole call ends in the Catch below.
                    resultItem.mainImage = Convert.ToBoolean(item(C_COLUMN_MAIN_IMAGE))
                    resultItem.orderNumber = Convert.ToInt16(item(C_COLUMN_ORDER_NUMBER))

                    Dim downloadImage As Utilities.Download
                    ' The stored path is virtual and is mapped to a physical path here. The link
                    ' keeps the file after download and expires one hour after this call.
                    downloadImage = New Utilities.Download() With {.Path = GlobalVars.ConfToken.MapImagePath(item(C_COLUMN_FILE_PATH).ToString), .DeleteAfterDownload = False, .ExpiredDate = Now.AddHours(1)}
                    resultItem.path = downloadImage.GetLink(False, Nothing)

                    ' The array grows by one slot per row, with ReDim Preserve copying it each
                    ' time. After the third row it has length 3 (indices 0 to 2), and counter is
                    ' 3.
                    ReDim Preserve result(counter)
                    result.SetValue(resultItem, counter)
                    counter += 1
                Next
                Return result
            Else
                ' A permission failure is reported as data, not as an exception. Callers must
                ' check permissionError on the first element before treating it as an image.
                Dim objResult As New ImageResult With {.permissionError = True, .imageError = True}
                ReDim Preserve result(0)
                result.SetValue(objResult, 0)
                Return result
            End If
        Catch ex As Exception
            ' Every method in this class logs under NameOf(GetImages) and Strings.getImages,
            ' whichever operation failed. The user is taken from GlobalVars.ConfToken.
            Sentinel.logControllerErrors(ex, Sentinel.eErrorSeverity.Error, NameOf(GetImages), objectName, ObjectId, C_DB_MODULE_NAME, Strings.getImages, GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId, C_EMPTY_STR)
            Throw New LocalizedException(ex, Strings.IMAGES_GET_IMAGE, LocalizedException.SeverityTypes.Error, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Instance variant of the image listing. The rows come from Entities.IMAGES_375, and each file
    ''' is located as the shared image directory plus the row's file-name column. Permission
    ''' handling and the one-element error array match GetImagesELVAVEL. Exceptions go through
    ''' LocalizedException.ThrowLocalizedException instead of a fixed message key.
    ''' </summary>
    Private Shared Function GetImagesInstance(ObjectId As String, objectName As String, Optional ImageId As String = Nothing, Optional AdditionalWhere As String = Nothing, Optional imageClassId As String = "") As ImageResult()
        Try

            Dim result(-1) As ImageResult
            Dim objImage As New EntityObject(Entities.IMAGES_375, GlobalVars.ConfToken)
            Dim objEntity As New EntityObject(Entities.ENTITIES, Entities.IMAGES_467 & SqlValue(objectName) & C_WHERE_SQL_DELIMITER, GlobalVars.ConfToken)
            Dim strWhere As String
            Dim objRelation As EntityObject
            Dim tableData As List(Of BaseCollection)

            objRelation = New EntityObject(objectName, objEntity(C_KEY_ID).ToString & C_EQUAL_STR & SqlValue(ObjectId) & C_WHERE_SQL_DELIMITER, GlobalVars.ConfToken)
            If objImage.CanViewCollection AndAlso objRelation.CanView Then

                ' Reads the root directory of all instance images. An empty value raises
                ' InvalidOperationException, which the Catch below logs and converts.
                Dim objImg = objImage.DataManager.GetValue(DIR_PATH_SQL_SELECT, Nothing).ToString

                If String.IsNullOrEmpty(objImg) Then
                    Throw New InvalidOperationException(IMG_PATH_NOT_FOUND_EX)
                Else
                    ' Trailing-separator rule, repeated in every Instance method. A path that ends
                    ' in neither separator gets C_DIR_SEPARATOR_ALT appended if it contains that
                    ' character anywhere, and C_DIR_SEPARATOR otherwise. A path that already ends
                    ' in either separator is left as it is.
                    If Not objImg.EndsWith(C_DIR_SEPARATOR) AndAlso Not (objImg.EndsWith(C_DIR_SEPARATOR_ALT)) Then
                        If objImg.Contains(C_DIR_SEPARATOR_ALT) Then
                            objImg = objImg & C_DIR_SEPARATOR_ALT
                        Else
                            objImg = objImg & C_DIR_SEPARATOR
                        End If
                    End If
                End If

                ' Unlike the ELVAVEL filter, the owner side is matched on the table name from the
                ' entity definition row (C_COLUMN_TABLE_NAME), not on objectName.
                strWhere = Enumerations.Entities.IMAGES_709 & SqlValue(ObjectId) & Enumerations.Entities.IMAGES_710 & SqlValue(objEntity(C_COLUMN_TABLE_NAME).ToString) & C_WHERE_SQL_DELIMITER

                ' The same single-filter precedence applies here: ImageId, then AdditionalWhere,
                ' then imageClassId.
                If Not IsNothing(ImageId) Then
                    strWhere &= C_AND_LOGIC_OPERATOR & C_COLUMN_IMAGE_IDENTIFIER & C_EQUAL_STR & SqlValue(ImageId) & C_WHERE_SQL_DELIMITER
                ElseIf Not IsNothing(AdditionalWhere) Then
                    strWhere &= C_OPEN_WHERE_CONDITION & AdditionalWhere & C_CLOSE_WHERE_CONDITION
                ElseIf Not String.IsNullOrEmpty(imageClassId) Then
                    strWhere &= C_AND_LOGIC_OPERATOR & C_COLUMN_IMAGE_CLASS_IDENTIFIER & C_EQUAL_STR & SqlValue(imageClassId) & C_WHERE_SQL_DELIMITER
                End If

                Dim objImageColl As New EntityCollection(Entities.IMAGES_375, strWhere, GlobalVars.ConfToken)
                Dim counter As Integer = 0

                ' Same template read as the ELVAVEL variant, with the arguments 0 and 100.
                tableData = objImageColl.GetDefaultEditListTemplate(0, 100, C_EMPTY_STR, Nothing, C_EMPTY_STR).TableData

                For Each item In tableData
                    Dim resultItem As New ImageResult

                    ' This table's columns are named by the IMAGES_375_* constants. Only the
                    ' description column shares the C_COLUMN_DESCRIPTION name with the ELVAVEL
                    ' table.
                    resultItem.imageId = item(Entities.IMAGES_375_ID).ToString
                    resultItem.objectName = item(Entities.IMAGES_375_INT_NAME).ToString
                    resultItem.objectId = item(Entities.IMAGES_375_INT_ID).ToString
                    resultItem.name = item(Entities.IMAGES_375_NAME).ToString
                    resultItem.descrip = item(C_COLUMN_DESCRIPTION).ToString
                    resultItem.classId = item(Entities.IMAGES_375_IMG_CLS).ToString
                    ' The class description uses the IMAGES_CLASSIFICATION_375 query, not
                    ' IMAGES_CLASSIFICATION_718, and runs once per row.
                    resultItem.classDescrip = Convert.ToString(objImage.DataManager.GetValue(String.Format(Enumerations.Entities.IMAGES_CLASSIFICATION_375, SqlValue(item(Entities.IMAGES_375_IMG_CLS).ToString)), Nothing))
                    ' The value is converted through its text. Convert.ToBoolean(String) accepts
                    ' only "True" or "False" (case-insensitive) and throws FormatException on text
                    ' such as "1".
                    resultItem.mainImage = Convert.ToBoolean(item(Entities.IMAGES_375_IS_MAIN_IMG).ToString)
                    ' Convert.ToInt16 limits order numbers to 32767. A larger stored value raises
                    ' OverflowException, although ImageResult.orderNumber is Int32.
                    resultItem.orderNumber = Convert.ToInt16(item(Entities.IMAGES_375_ORDER).ToString)

                    Dim downloadImage As Utilities.Download
                    ' The link path is the directory plus the stored file name, with no
                    ' MapImagePath call. DIR_PATH_SQL_SELECT must therefore yield a path the
                    ' download helper can open directly.
                    downloadImage = New Utilities.Download() With {.Path = objImg & item(Entities.IMAGES_375_NAME).ToString, .DeleteAfterDownload = False, .ExpiredDate = Now.AddHours(1)}
                    resultItem.path = downloadImage.GetLink(False, Nothing)

                    ReDim Preserve result(counter)
                    result.SetValue(resultItem, counter)
                    counter += 1
                Next
                Return result
            Else
                Dim objResult As New ImageResult With {.permissionError = True, .imageError = True}
                ReDim Preserve result(0)
                result.SetValue(objResult, 0)
                Return result
            End If
        Catch ex As Exception
            Sentinel.logControllerErrors(ex, Sentinel.eErrorSeverity.Error, NameOf(GetImages), objectName, ObjectId, C_DB_MODULE_NAME, Strings.getImages, GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId, C_EMPTY_STR)
            ' ThrowLocalizedException wraps the original exception, so the caller sees its
            ' message, not a fixed image-specific key.
            LocalizedException.ThrowLocalizedException(ex, LocalizedException.SeverityTypes.Error, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Stores one Base64-encoded image for an owner and returns its metadata. When ConfToken is
    ''' Nothing, the global token is used, and this method resolves it before dispatching so both
    ''' variants receive a non-Nothing token. Only the ELVAVEL variant receives creationDate. Only
    ''' the Instance variant receives the mapped EntityName.
    ''' </summary>
    Public Shared Function SetImage(ObjectName As String, ObjectId As String, Name As String, Base64 As String, Optional IgnoreIfExists As Boolean = False, Optional ConfToken As ConfToken = Nothing, Optional imageClassId As String = "", Optional creationDate As String = "") As ImageResult
        If ConfToken Is Nothing Then ConfToken = OBRIVIA.Web.GlobalVars.ConfToken
        Dim objEntInstance As ObjectMapping = GetInstance(ObjectName)

        If objEntInstance.ObjectType = C_EMPTY_STR Then
            Return SetImageELVAVEL(ObjectName, ObjectId, Name, Base64, IgnoreIfExists, ConfToken, imageClassId, creationDate, C_EMPTY_STR)
        Else
            Return SetImageInstance(ObjectName, objEntInstance.EntityName, ObjectId, Name, Base64, IgnoreIfExists, ConfToken, imageClassId)
        End If
    End Function

    ''' <summary>
    ''' Public ELVAVEL upload path. The steps run in this order: permission check, extension check,
    ''' Base64 decode, target-directory build, unique file-name choice, EXIF handling, disk write,
    ''' then a stored-procedure insert. If the insert fails, the file just written is deleted, so
    ''' disk and table stay aligned. All file work runs under impersonation, which is undone in
    ''' Finally.
    ''' </summary>
    Public Shared Function SetImageELVAVEL(ObjectName As String, ObjectId As String, Name As String, Base64 As String, Optional IgnoreIfExists As Boolean = False, Optional ConfToken As ConfToken = Nothing, Optional imageClassId As String = "", Optional creationDate As String = "", Optional Descrip As String = "") As ImageResult
        If ConfToken Is Nothing Then ConfToken = OBRIVIA.Web.GlobalVars.ConfToken

        ' Numeric suffix for name collisions. It starts at 0, and the first collision produces
        ' suffix 1.
        Dim internalCounter As Integer
        Dim SecImpersonator As New Impersonate
        Try
            Dim objZE_IMAGES As EntityObject
            Dim objEntity As EntityObject
            Dim objRelation As EntityObject

            Dim objImg As String
            Dim fileExt As String
            Dim imgFileName As String
            Dim BinImgContent As Byte()
            Dim fullPath As String
            Dim col As New BaseCollection
            Dim dt As New DataTable
            Dim result As New ImageResult
            ' Every match of STR_REG_EX_NON_ALFN is removed from the base name, not the extension.
            ' This only happens when the supplied name contains a dot.
            Dim regex As New Regex(STR_REG_EX_NON_ALFN)

            SecImpersonator.startImpersonation()

            objZE_IMAGES = New EntityObject(Entities.IMAGES, ConfToken)
            objEntity = New EntityObject(Entities.ENTITIES, Entities.IMAGES_467 & SqlValue(ObjectName) & C_WHERE_SQL_DELIMITER, ConfToken)
            objRelation = New EntityObject(ObjectName, objEntity(C_KEY_ID).ToString & C_EQUAL_STR & SqlValue(ObjectId) & C_WHERE_SQL_DELIMITER, ConfToken)

            If objZE_IMAGES.CanInsert AndAlso objRelation.CanView Then
                ' The per-object list of allowed extensions is pipe-separated and lowercased
                ' before splitting. Because fileExt keeps its leading dot, the list entries must
                ' include the dot to match.
                Dim objUploadImg As String = Convert.ToString(objZE_IMAGES.DataManager.GetValue(String.Format(Entities.IMAGES_714, SqlValue(ObjectName)), Nothing))
                Dim arrExtensions = objUploadImg.ToLower.Split("|"c)

                ' The split uses the last dot. "photo.JPG" gives extension ".jpg" and base
                ' "photo", and "a.b.png" gives ".png" and "a.b". A name with no dot gets
                ' STR_REG_EXT_DEFAULT, and a blank one also gets C_DEFAULT_IMAGE_NAME.
                If Name.LastIndexOf(C_POINT_STR) = -1 Then
                    fileExt = STR_REG_EXT_DEFAULT
                    If General.Util.IsBlank(Name) Then
                        Name = C_DEFAULT_IMAGE_NAME
                    End If
                    imgFileName = Name
                Else
                    fileExt = Name.Substring(Name.LastIndexOf(C_POINT_STR)).ToLower()
                    ' If the regex removes every character of the base, Name becomes empty and the
                    ' file is named by its extension plus any collision suffix.
                    Name = regex.Replace(Name.Substring(0, Name.LastIndexOf(C_POINT_STR)), C_EMPTY_STR)
                    imgFileName = Name
                End If

                ' The upload passes when its extension is in the list or when the whole configured
                ' value equals C_ALL_EXT_ALLOWED. Otherwise the LocalizedException below is
                ' thrown, caught by this method's Catch, logged and rethrown.
                If arrExtensions.Contains(fileExt) OrElse objUploadImg = C_ALL_EXT_ALLOWED Then
                    ' Invalid Base64 raises FormatException here, before anything touches the
                    ' disk.
                    BinImgContent = Convert.FromBase64String(Base64)
                    ' Per-object upload directory. Unlike the Instance variant, an empty value
                    ' ends with imageError instead of an exception.
                    objImg = Convert.ToString(objZE_IMAGES.DataManager.GetValue(String.Format(Entities.IMAGES_712, SqlValue(ObjectName)), Nothing))
                    If objImg.Length <> 0 Then

                        '################ Definicion del path
                        If Not objImg.EndsWith(C_DIR_SEPARATOR) AndAlso Not (objImg.EndsWith(C_DIR_SEPARATOR_ALT)) Then
                            If objImg.Contains(C_DIR_SEPARATOR_ALT) Then
                                objImg = objImg & C_DIR_SEPARATOR_ALT
                            Else
                                objImg = objImg & C_DIR_SEPARATOR
                            End If
                        End If

                        ' Makes the path start with C_APLHA_URL_SEPARATOR or C_URL_SEPARATOR. When
                        ' neither is present, the prefix is chosen by the same C_DIR_SEPARATOR_ALT
                        ' test as the trailing separator.
                        If Not objImg.StartsWith(C_APLHA_URL_SEPARATOR) AndAlso Not objImg.StartsWith(C_URL_SEPARATOR) Then
                            If objImg.Contains(C_DIR_SEPARATOR_ALT) Then
                                objImg = C_URL_SEPARATOR & objImg
                            Else
                                objImg = C_APLHA_URL_SEPARATOR & objImg
                            End If
                        End If

                        ' When the ENTITIES_497 column of the entity definition is true, each
                        ' owner gets its own subfolder named by ObjectId, with the matching
                        ' separator appended.
                        If objEntity(Entities.ENTITIES_497) Then
                            If objImg.Contains(C_DIR_SEPARATOR_ALT) Then
                                objImg = objImg & ObjectId & C_DIR_SEPARATOR_ALT
                            Else
                                objImg = objImg & ObjectId & C_DIR_SEPARATOR
                            End If
                        End If

                        '################ Definicion del path

                        objImg = objRelation.ParseString(objImg, False)

                        ' The directory is created on the mapped physical path, while objImg
                        ' itself stays virtual because it is stored in the table later.
                        If Not Directory.Exists(ConfToken.MapImagePath(objImg)) Then
                            Directory.CreateDirectory(ConfToken.MapImagePath(objImg))
                        End If

                        ' Collision loop. With IgnoreIfExists, an existing file returns a result
                        ' with only imageError False: no write, no row and no metadata. Otherwise
                        ' names are tried as Name, Name & STR_REG_EX_COND & 1, then & 2, and so
                        ' on. Each suffix is built from Name, so suffixes do not pile up.
                        Do While IO.File.Exists(ConfToken.MapImagePath(objImg & imgFileName & fileExt))
                            If IgnoreIfExists Then
                                result.imageError = False
                                Return result
                            End If
                            internalCounter += 1
                            imgFileName = Name & STR_REG_EX_COND & internalCounter
                        Loop

                        ' Any exception from the rotation and EXIF step is swallowed, and the
                        ' decoded bytes are then written unchanged.
                        Try
                            BinImgContent = General.Util.RotateAndDeleteExif(BinImgContent)
                        Catch : End Try

                        ' fullPath is the virtual path stored in C_COLUMN_FILE_PATH. It is mapped
                        ' only for disk access, and GetImagesELVAVEL maps it again when reading.
                        fullPath = objImg & imgFileName & fileExt
                        IO.File.WriteAllBytes(ConfToken.MapImagePath(fullPath), BinImgContent)

                        ' The existence check after the write decides between recording the row
                        ' and reporting imageError.
                        If IO.File.Exists(ConfToken.MapImagePath(fullPath)) Then

                            ' Class id fallback order: the argument, then the entity's
                            ' ENTITIES_371 column, then IMAGES_CLASSIFICATION_GENERAL_ID.
                            If String.IsNullOrEmpty(imageClassId) Then
                                imageClassId = objEntity(Entities.ENTITIES_371).ToString

                                If String.IsNullOrEmpty(imageClassId) Then
                                    imageClassId = Enumerations.Entities.IMAGES_CLASSIFICATION_GENERAL_ID
                                End If
                            End If

                            If General.Util.IsBlank(creationDate) Then
                                ' creationDate is a String, so Now() is stored as its string
                                ' conversion in the current culture's format.
                                creationDate = Now()
                            End If

                            If General.Util.IsBlank(Descrip) Then
                                Descrip = C_EMPTY_STR
                            End If

                            ' Parameters of the IMAGES_SET_IMAGE stored procedure. The main flag
                            ' and the order number are not passed, so the table data returned by
                            ' the procedure supplies them.
                            col.Add(C_COLUMN_ENTITY_NAME, ObjectName)
                            col.Add(C_COLUMN_TABLE_IDENTIFIER, ObjectId)
                            col.Add(C_COLUMN_NAME, imgFileName)
                            col.Add(C_COLUMN_DESCRIPTION, Descrip)
                            col.Add(C_COLUMN_FILE_PATH, fullPath)
                            col.Add(C_COLUMN_IMAGE_CLASS_IDENTIFIER, imageClassId)
                            col.Add(C_AUX_CREATION_DATE, creationDate)

                            ' The result is filled from the returned rows. With several rows the
                            ' last one wins. With none, the result keeps imageError False and
                            ' empty fields.
                            If objZE_IMAGES.DataManager.ExecuteStoredResult(Entities.IMAGES_SET_IMAGE, col, dt) Then
                                For Each row As DataRow In dt.Rows

                                    result.imageId = row(C_COLUMN_IMAGE_IDENTIFIER).ToString
                                    result.objectName = row(C_COLUMN_ENTITY_NAME).ToString
                                    result.objectId = row(C_COLUMN_TABLE_IDENTIFIER).ToString
                                    result.name = row(C_COLUMN_NAME).ToString
                                    result.descrip = row(C_COLUMN_DESCRIPTION).ToString
                                    result.classId = Convert.ToString(row(C_COLUMN_IMAGE_CLASS_IDENTIFIER))
                                    result.classDescrip = Convert.ToString(objZE_IMAGES.DataManager.GetValue(String.Format(Enumerations.Entities.IMAGES_CLASSIFICATION_718, SqlValue(Convert.ToString(row(C_COLUMN_IMAGE_CLASS_IDENTIFIER)))), Nothing))
                                    result.mainImage = Convert.ToBoolean(row(C_COLUMN_MAIN_IMAGE))
                                    result.orderNumber = Convert.ToInt16(row(C_COLUMN_ORDER_NUMBER))

                                    ' The returned file path is mapped to a physical path for a
                                    ' one-hour download link, as in GetImagesELVAVEL.
                                    Dim downloadImage = New Utilities.Download() With {.Path = ConfToken.MapImagePath(row(C_COLUMN_FILE_PATH).ToString), .DeleteAfterDownload = False, .ExpiredDate = Now.AddHours(1)}
                                    result.path = downloadImage.GetLink(False, Nothing)
                                    result.imageError = False
                                Next

                                Return result
                            Else
                                ' When the stored procedure reports failure, the file written
                                ' above is removed so no unreferenced file stays on disk.
                                If IO.File.Exists(ConfToken.MapImagePath(fullPath)) Then
                                    My.Computer.FileSystem.DeleteFile(ConfToken.MapImagePath(fullPath))
                                End If
                                result.imageError = True
                                Return result
                            End If
                        Else
                            result.imageError = True
                            Return result
                        End If
                    Else
                        result.imageError = True
                        Return result
                    End If
                Else
                    ' Thrown inside the Try, so it is logged by the Catch below and rethrown
                    ' through Throw ex.
                    Throw New LocalizedException(Strings.IMAGES_EXTENSION_NOT_ALLOWED, LocalizedException.SeverityTypes.Error, Nothing)
                End If
            Else
                result.imageError = True
                result.permissionError = True
                Return result
            End If
        Catch ex As Exception
            ' Logging reads the user from GlobalVars.ConfToken, not from the ConfToken parameter
            ' this method otherwise uses.
            Sentinel.logControllerErrors(ex, Sentinel.eErrorSeverity.Error, NameOf(GetImages), ObjectName, ObjectId, C_DB_MODULE_NAME, Strings.getImages, GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId, C_EMPTY_STR)
            Throw ex
        Finally
            ' Runs on every exit, including the early returns for IgnoreIfExists and permission
            ' failure.
            SecImpersonator.undoImpersonation()
        End Try

    End Function

    ''' <summary>
    ''' Instance upload path, reached only from SetImage, which has already replaced a Nothing
    ''' ConfToken. The order number and the main flag are derived from existing rows, and then the
    ''' file is written and the row inserted. All of this happens under imageLock and inside one
    ''' transaction. Any early return or exception leaves the transaction open for Finally to roll
    ''' back.
    ''' </summary>
    Private Shared Function SetImageInstance(objectName As String, entityName As String, ObjectId As String, Name As String, Base64 As String, Optional IgnoreIfExists As Boolean = False, Optional ConfToken As ConfToken = Nothing, Optional imageClassId As String = "") As ImageResult

        Dim internalCounter As Integer
        Dim SecImpersonator As New Impersonate
        ' Declared outside the Try so the Finally can test InTrans and roll back whatever the body
        ' left open.
        Dim intdbMgr As DataManager = Nothing
        Dim objImage As EntityObject
        Dim objEntity As EntityObject
        Dim objRelation As EntityObject
        Dim regex As New Regex(STR_REG_EX_NON_ALFN)
        Try
            Dim fileExt As String
            Dim imgFileName As String
            Dim result As New ImageResult

            objImage = New EntityObject(Entities.IMAGES_375, ConfToken)
            objEntity = New EntityObject(Entities.ENTITIES, Entities.IMAGES_467 & SqlValue(objectName) & C_WHERE_SQL_DELIMITER, ConfToken)
            objRelation = New EntityObject(objectName, objEntity(C_KEY_ID).ToString & C_EQUAL_STR & SqlValue(ObjectId.ToString) & C_WHERE_SQL_DELIMITER, ConfToken)
            ' The transaction is opened on objImage's DataManager, and the commit follows
            ' objImage.Insert on the same manager.
            intdbMgr = objImage.DataManager

            If objImage.CanInsert AndAlso objRelation.CanView Then
                ' The allowed-extension query runs through objEntity's DataManager here, and
                ' through the image object's in the ELVAVEL variant. It uses the same IMAGES_714
                ' format.
                Dim objUploadImg As String = Convert.ToString(objEntity.DataManager.GetValue(String.Format(Entities.IMAGES_714, SqlValue(objectName)), Nothing))
                Dim arrExtensions = objUploadImg.ToLower.Split("|"c)

                ' File-name and extension parsing is the same as in SetImageELVAVEL. For example,
                ' "Scan.PNG" gives ".png" and base "Scan".
                If Name.LastIndexOf(C_POINT_STR) = -1 Then
                    fileExt = STR_REG_EXT_DEFAULT
                    If General.Util.IsBlank(Name) Then
                        Name = C_DEFAULT_IMAGE_NAME
                    End If
                    imgFileName = Name
                Else
                    fileExt = Name.Substring(Name.LastIndexOf(C_POINT_STR)).ToLower()
                    Name = regex.Replace(Name.Substring(0, Name.LastIndexOf(C_POINT_STR)), C_EMPTY_STR)
                    imgFileName = Name
                End If

                ' The same extension gate applies, with C_ALL_EXT_ALLOWED letting any extension
                ' through.
                If arrExtensions.Contains(fileExt) OrElse objUploadImg = C_ALL_EXT_ALLOWED Then
                    Dim BinImgContent = Convert.FromBase64String(Base64)

                    'Obtener el consecutivo de la imagen
                    SyncLock imageLock 'Se sincroniza la obtencion del consecutivo para evitar que este duplicado
                        ' The transaction starts before the order-number read. Together with the
                        ' lock, this keeps two uploads in this process from reading the same
                        ' consecutive value before either inserts.
                        intdbMgr.BeginTrans()
                        ' The query result must be numeric text. Integer.Parse throws on an empty
                        ' or Nothing value. The value is stored unchanged as the new row's order
                        ' number and returned as orderNumber.
                        Dim objMaxConsecutive As Integer = Integer.Parse(intdbMgr.GetValue(Entities.IMAGES_MAX_ORDER & SqlValue(ObjectId) & Entities.IMAGES_320 & SqlValue(entityName) & C_WHERE_SQL_DELIMITER, Nothing).ToString)
                        ' Result of the owner's main-image query. When it is 0 the new image
                        ' becomes the main one: the first upload for an owner with no main image
                        ' gets flag 1, and later uploads get 0.
                        Dim objMaxMainImg As Integer = Integer.Parse(intdbMgr.GetValue(Entities.IMAGES_MAX_MAIN_IMG & SqlValue(ObjectId) & Entities.IMAGES_320 & SqlValue(entityName) & Entities.IMAGES_MAIN_IMG_CLAUSE, Nothing).ToString)

                        ' An empty directory setting throws here, while the transaction is open,
                        ' and the Finally rolls it back.
                        Dim objImg = intdbMgr.GetValue(DIR_PATH_SQL_SELECT, Nothing).ToString
                        If String.IsNullOrEmpty(objImg) Then
                            Throw New InvalidOperationException(IMG_PATH_NOT_FOUND_EX)
                        End If

                        ' The class id fallback matches the ELVAVEL path: argument, then
                        ' ENTITIES_371, then IMAGES_CLASSIFICATION_GENERAL_ID.
                        If String.IsNullOrEmpty(imageClassId) Then
                            imageClassId = objEntity(Entities.ENTITIES_371).ToString

                            If String.IsNullOrEmpty(imageClassId) Then
                                imageClassId = Enumerations.Entities.IMAGES_CLASSIFICATION_GENERAL_ID
                            End If
                        End If

                        ' Every failure in directory creation, naming or writing is rethrown as
                        ' InvalidOperationException with Strings.IMAGES_ERROR_SAVING and the
                        ' original exception as its inner exception.
                        Try
                            '################ Definicion del path
                            If Not objImg.EndsWith(C_DIR_SEPARATOR) AndAlso Not (objImg.EndsWith(C_DIR_SEPARATOR_ALT)) Then
                                If objImg.Contains(C_DIR_SEPARATOR_ALT) Then
                                    objImg = objImg & C_DIR_SEPARATOR_ALT
                                Else
                                    objImg = objImg & C_DIR_SEPARATOR
                                End If
                            End If

                            ' Impersonation starts only here, after the database reads, and lasts
                            ' until the Finally. The file system work and the insert run under it.
                            SecImpersonator.startImpersonation()

                            ' In this variant objImg is used directly as a physical path, with no
                            ' MapImagePath call.
                            If Not Directory.Exists(objImg) Then
                                Directory.CreateDirectory(objImg)
                            End If

                            ' Same collision loop as the ELVAVEL path. Its IgnoreIfExists return
                            ' leaves the SyncLock, and the Finally rolls back the transaction and
                            ' ends impersonation.
                            Do While IO.File.Exists(objImg & imgFileName & fileExt)
                                If IgnoreIfExists Then
                                    result.imageError = False
                                    Return result
                                End If
                                internalCounter += 1
                                imgFileName = Name & STR_REG_EX_COND & internalCounter
                            Loop

                            ' From here on objImg holds the full physical file path, used for the
                            ' download link and for cleanup if the insert fails.
                            objImg = objImg & imgFileName & fileExt

                            Try
                                BinImgContent = General.Util.RotateAndDeleteExif(BinImgContent)
                            Catch : End Try
                            IO.File.WriteAllBytes(objImg, BinImgContent)
                        Catch ex As Exception
                            Throw New InvalidOperationException(Strings.IMAGES_ERROR_SAVING, ex)
                        End Try

                        ' The name column stores only the file name with extension. The directory
                        ' comes from DIR_PATH_SQL_SELECT at read time, unlike the ELVAVEL table,
                        ' which stores the whole path.
                        objImage.Item(Entities.IMAGES_375_INT_NAME) = entityName
                        objImage.Item(Entities.IMAGES_375_NAME) = imgFileName & fileExt
                        objImage.Item(Entities.IMAGES_375_INT_ID) = ObjectId
                        objImage.Item(Entities.IMAGES_375_ORDER) = objMaxConsecutive
                        objImage.Item(C_COLUMN_DESCRIPTION) = C_EMPTY_STR
                        ' imageClassId must be integer text here. Integer.Parse throws
                        ' FormatException otherwise, and the outer Catch converts it.
                        objImage.Item(Entities.IMAGES_375_IMG_CLS) = Integer.Parse(imageClassId)
                        If objMaxMainImg = 0 Then
                            objImage.Item(Entities.IMAGES_375_IS_MAIN_IMG) = 1
                        Else
                            objImage.Item(Entities.IMAGES_375_IS_MAIN_IMG) = 0
                        End If

                        ' The commit happens only after a successful insert. InTrans is checked
                        ' because Insert may have ended the transaction itself.
                        If objImage.Insert(True, Nothing, Nothing) Then
                            If intdbMgr.InTrans Then
                                intdbMgr.CommitTrans()
                            End If
                            Dim downloadImage = New Utilities.Download() With {.Path = objImg, .DeleteAfterDownload = False, .ExpiredDate = Now.AddHours(1)}
                            result.path = downloadImage.GetLink(False, Nothing)
                            result.name = imgFileName & fileExt
                            ' The new row's id is read back from objImage after Insert.
                            result.imageId = objImage.Item(Entities.IMAGES_375_ID).ToString
                            result.objectName = entityName
                            result.objectId = ObjectId
                            result.descrip = C_EMPTY_STR
                            result.classId = objImage.Item(Entities.IMAGES_375_IMG_CLS).ToString
                            ' The class description is read after the commit through the same
                            ' DataManager.
                            result.classDescrip = Convert.ToString(intdbMgr.GetValue(String.Format(Enumerations.Entities.IMAGES_CLASSIFICATION_375, SqlValue(objImage.Item(Entities.IMAGES_375_IMG_CLS).ToString)), Nothing))
                            ' mainImage reflects the flag chosen from objMaxMainImg, and
                            ' orderNumber the consecutive read under the lock.
                            result.mainImage = Convert.ToBoolean(objImage.Item(Entities.IMAGES_375_IS_MAIN_IMG))
                            result.orderNumber = objMaxConsecutive
                            Return result
                        Else
                            ' When the insert fails, the written file is deleted. The Return then
                            ' reaches the Finally, which rolls back the open transaction.
                            If IO.File.Exists(objImg) Then
                                My.Computer.FileSystem.DeleteFile(objImg)
                            End If
                            result.imageError = True
                            Return result
                        End If
                    End SyncLock
                Else
                    Throw New LocalizedException(Strings.IMAGES_EXTENSION_NOT_ALLOWED, LocalizedException.SeverityTypes.Error, Nothing)
                End If
            Else
                result.imageError = True
                result.permissionError = True
                Return result
            End If
        Catch ex As Exception
            ' Unlike the other methods' logging, the user here comes from the ConfToken parameter.
            Sentinel.logControllerErrors(ex, Sentinel.eErrorSeverity.Error, NameOf(GetImages), objectName, ObjectId, C_DB_MODULE_NAME, Strings.getImages, ConfToken.UserSecurity.UserName, ConfToken.UserSecurity.UserId, C_EMPTY_STR)
            LocalizedException.ThrowLocalizedException(ex, LocalizedException.SeverityTypes.Error, Nothing)
        Finally
            ' After a commit InTrans is false and nothing happens. On exceptions, early returns or
            ' a failed insert, the open transaction is rolled back.
            If Not intdbMgr Is Nothing AndAlso intdbMgr.InTrans Then
                intdbMgr.RollbackTrans()
            End If

            SecImpersonator.undoImpersonation()
        End Try
    End Function

    ''' <summary>
    ''' Deletes one image. The two-argument overload dispatches on the mapping, and the one-argument
    ''' overload below is the ELVAVEL implementation.
    ''' </summary>
    Public Shared Function RemoveImage(ImageId As String, ObjectName As String) As ImageResult
        Dim objEntInstance As ObjectMapping = GetInstance(ObjectName)

        If objEntInstance.ObjectType = C_EMPTY_STR Then
            Return RemoveImage(ImageId)
        Else
            Return RemoveImageInstance(ImageId, ObjectName)
        End If
    End Function

    ''' <summary>
    ''' ELVAVEL removal. The image row is loaded by IMAGES_387, and only CanDelete on it is checked.
    ''' The row is deleted by the IMAGES_DELETE stored procedure, and the disk file is removed only
    ''' when no remaining row references the same path.
    ''' </summary>
    Private Shared Function RemoveImage(ImageId As String) As ImageResult
        Dim SecImpersonator As New Impersonate

        Try
            Dim objImages As EntityObject
            Dim objEntity As EntityObject

            Dim path As String
            Dim col As New BaseCollection
            Dim dt As New DataTable
            Dim result As New ImageResult

            SecImpersonator.startImpersonation()

            ' The row is loaded first because the owner's entity name comes from its
            ' C_COLUMN_ENTITY_NAME column.
            objImages = New EntityObject(Entities.IMAGES, String.Format(Entities.IMAGES_387, SqlValue(ImageId)), GlobalVars.ConfToken)
            objEntity = New EntityObject(Entities.ENTITIES, Entities.IMAGES_467 & SqlValue(objImages.Item(C_COLUMN_ENTITY_NAME).ToString) & C_WHERE_SQL_DELIMITER, GlobalVars.ConfToken)

            If objImages.CanDelete Then
                ' The path is read before the delete, while the row still exists.
                path = objImages(C_COLUMN_FILE_PATH).ToString

                ' ImageId must be GUID text. Guid.Parse throws FormatException otherwise, and the
                ' Catch converts it to IMAGES_ERROR_REMOVE_IMAGE.
                col.Add(C_COLUMN_IMAGE_IDENTIFIER, Guid.Parse(ImageId))

                If objImages.DataManager.ExecuteStoredResult(IMAGES_DELETE, col, dt) Then
                    ' The stored procedure's returned rows supply imageId. With several rows the
                    ' last one wins.
                    For Each row As DataRow In dt.Rows
                        result.imageId = row(C_COLUMN_IMAGE_IDENTIFIER).ToString
                        result.imageError = False

                    Next
                    ' The usage count is taken after the delete, so it counts only the other rows.
                    ' With two rows on one path, removing the first leaves count 1 and keeps the
                    ' file. Removing the second gives 0 and deletes it.
                    If objImages.DataManager.GetValue(GET_IMAGE_USAGE & SqlValue(path) & C_WHERE_SQL_DELIMITER, Nothing) = 0 AndAlso IO.File.Exists(GlobalVars.ConfToken.MapImagePath(path)) Then
                        My.Computer.FileSystem.DeleteFile(GlobalVars.ConfToken.MapImagePath(path))
                    End If
                    Return result
                Else
                    result.imageError = True
                    Return result
                End If
            Else
                result.imageError = True
                result.permissionError = True
                Return result
            End If
        Catch ex As Exception
            Sentinel.logControllerErrors(ex, Sentinel.eErrorSeverity.Error, NameOf(GetImages), Entities.IMAGES, ImageId, C_DB_MODULE_NAME, Strings.getImages, GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId, C_EMPTY_STR)
            Throw New LocalizedException(ex, Strings.IMAGES_ERROR_REMOVE_IMAGE, LocalizedException.SeverityTypes.Error, Nothing)
        Finally
            SecImpersonator.undoImpersonation()
        End Try
    End Function

    ''' <summary>
    ''' Instance removal. If the image is the main one, its flag is cleared and follow-up SQL is run
    ''' for the owner. The row is then deleted, a second owner-level statement is run with the
    ''' removed order number, and the file is deleted from the shared directory. No transaction is
    ''' opened, so the steps commit independently.
    ''' </summary>
    Private Shared Function RemoveImageInstance(ImageId As String, ObjectName As String) As ImageResult
        Dim SecImpersonator As New Impersonate
        Dim intdbMgr As DataManager = Nothing

        Try
            Dim objImages As EntityObject
            Dim objEntity As EntityObject
            Dim objImg As String
            Dim result As New ImageResult

            SecImpersonator.startImpersonation()

            objImages = New EntityObject(Entities.IMAGES_375, String.Format(Enumerations.Entities.IMAGES_387_375, SqlValue(ImageId)), GlobalVars.ConfToken)
            objEntity = New EntityObject(Entities.ENTITIES, Entities.IMAGES_467 & SqlValue(ObjectName) & C_WHERE_SQL_DELIMITER, GlobalVars.ConfToken)
            intdbMgr = objImages.DataManager

            If objImages.CanDelete Then
                'Obtener la ruta del directorio donde se guardan las imagenes
                objImg = intdbMgr.GetValue(DIR_PATH_SQL_SELECT, Nothing).ToString

                If String.IsNullOrEmpty(objImg) Then
                    Throw New InvalidOperationException(IMG_PATH_NOT_FOUND_EX)
                End If

                If Not objImg.EndsWith(C_DIR_SEPARATOR) AndAlso Not (objImg.EndsWith(C_DIR_SEPARATOR_ALT)) Then
                    If objImg.Contains(C_DIR_SEPARATOR_ALT) Then
                        objImg = objImg & C_DIR_SEPARATOR_ALT
                    Else
                        objImg = objImg & C_DIR_SEPARATOR
                    End If
                End If

                ' Owner name, owner id, order number and file name are captured before the update
                ' and delete below change the row.
                Dim objInstanceName As String = objImages(Entities.IMAGES_375_INT_NAME).ToString
                Dim objInstanceId As String = objImages(Entities.IMAGES_375_INT_ID).ToString
                Dim objOrderNumber As String = objImages(Entities.IMAGES_375_ORDER).ToString
                Dim strPath As String = objImages(Entities.IMAGES_375_NAME).ToString


                ' The flag is compared as text against IMAGES_CLAUSE_MAIN_IMAGE, not as a Boolean.
                If objImages(Entities.IMAGES_375_IS_MAIN_IMG).ToString = Enumerations.Entities.IMAGES_CLAUSE_MAIN_IMAGE Then
                    objImages(Entities.IMAGES_375_IS_MAIN_IMG) = 0
                    ' The owner-level statement built from IMAGES_493, IMAGES_M and IMAGES_M_END
                    ' runs only when clearing the flag succeeded. It is assembled by concatenation
                    ' with the owner name and id, each quoted twice.
                    If objImages.Update(True, Nothing, Nothing) Then
                        intdbMgr.ExecuteSql(Enumerations.Entities.IMAGES_493 & SqlValue(objInstanceName) & Enumerations.Entities.IMAGES_320_320 & SqlValue(objInstanceId) & Enumerations.Entities.IMAGES_M & SqlValue(objInstanceName) & Enumerations.Entities.IMAGES_320_320 & SqlValue(objInstanceId) & Enumerations.Entities.IMAGES_M_END)
                    End If
                End If

                ' The order-based statement and the file deletion run only after a successful row
                ' delete. The returned result then has imageError at its default False.
                If objImages.Delete(True, Nothing, Nothing) Then
                    intdbMgr.ExecuteSql(Enumerations.Entities.IMAGES_I & SqlValue(objInstanceName) & Enumerations.Entities.IMAGES_320_320 & SqlValue(objInstanceId) & Enumerations.Entities.IMAGES_MO & SqlValue(objOrderNumber))
                    ' The file is deleted whenever it exists. This variant has no shared-path
                    ' usage check like the one in the ELVAVEL removal.
                    If IO.File.Exists(objImg & strPath) Then
                        My.Computer.FileSystem.DeleteFile(objImg & strPath)
                    End If
                    Return result
                Else
                    result.imageError = True
                    Return result
                End If
            Else
                result.imageError = True
                result.permissionError = True
                Return result
            End If
        Catch ex As Exception
            Sentinel.logControllerErrors(ex, Sentinel.eErrorSeverity.Error, NameOf(GetImages), Entities.IMAGES_375, ImageId, C_DB_MODULE_NAME, Strings.getImages, GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId, C_EMPTY_STR)
            LocalizedException.ThrowLocalizedException(ex, LocalizedException.SeverityTypes.Error, Nothing)
        Finally
            SecImpersonator.undoImpersonation()
        End Try
    End Function

    ''' <summary>
    ''' Changes one image's main flag and order position, dispatching like the other public
    ''' operations.
    ''' </summary>
    Public Shared Function UpdateImage(ImageId As String, MainImage As Boolean, OrderNumber As Integer, ObjectName As String) As ImageResult
        Dim objEntInstance As ObjectMapping = GetInstance(ObjectName)

        If objEntInstance.ObjectType = C_EMPTY_STR Then
            Return UpdateImage(ImageId, MainImage, OrderNumber)
        Else
            Return UpdateImageInstance(ImageId, MainImage, OrderNumber, ObjectName)
        End If
    End Function

    ''' <summary>
    ''' ELVAVEL update. The owner is found through the image row's entity name and table id, and the
    ''' method needs CanUpdate on the image and CanView on the owner. It writes the two columns
    ''' directly and makes no adjustment to sibling images.
    ''' </summary>
    Private Shared Function UpdateImage(ImageId As String, MainImage As Boolean, OrderNumber As Integer) As ImageResult
        Try

            Dim objImages As EntityObject
            Dim objEntity As EntityObject
            Dim objRelation As EntityObject

            Dim result As New ImageResult

            objImages = New EntityObject(Entities.IMAGES, String.Format(Entities.IMAGES_387, SqlValue(ImageId)), GlobalVars.ConfToken)
            objEntity = New EntityObject(Entities.ENTITIES, Entities.IMAGES_467 & SqlValue(objImages.Item(C_COLUMN_ENTITY_NAME).ToString) & C_WHERE_SQL_DELIMITER, GlobalVars.ConfToken)
            objRelation = New EntityObject(objImages.Item(C_COLUMN_ENTITY_NAME).ToString, objEntity.Item(C_KEY_ID).ToString & C_EQUAL_STR & SqlValue(objImages.Item(C_COLUMN_TABLE_IDENTIFIER).ToString) & C_WHERE_SQL_DELIMITER, GlobalVars.ConfToken)

            If objImages.CanUpdate AndAlso objRelation.CanView Then
                ' Owner name and id are captured for the query that fills result.imageId after the
                ' update.
                Dim ownerObjectName = objImages.Item(C_COLUMN_ENTITY_NAME).ToString
                Dim tableId = objImages.Item(C_COLUMN_TABLE_IDENTIFIER).ToString

                objImages(C_COLUMN_MAIN_IMAGE) = MainImage
                objImages(C_COLUMN_ORDER_NUMBER) = OrderNumber
                If objImages.Update(True, Nothing, Nothing) Then
                    ' result.imageId comes from the IMAGES_469 query keyed by owner name and table
                    ' id, not from the ImageId argument.
                    result.imageId = Convert.ToString(objImages.DataManager.GetValue(String.Format(Enumerations.Entities.IMAGES_469, SqlValue(ownerObjectName), SqlValue(tableId)), Nothing))
                    Return result
                Else
                    result.imageError = True
                    Return result
                End If
            Else
                result.imageError = True
                result.permissionError = True
                Return result
            End If
        Catch ex As Exception
            Sentinel.logControllerErrors(ex, Sentinel.eErrorSeverity.Error, NameOf(GetImages), Entities.IMAGES, ImageId, C_DB_MODULE_NAME, Strings.getImages, GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId, C_EMPTY_STR)
            Throw New LocalizedException(ex, Strings.IMAGES_UPDATE_ERROR, LocalizedException.SeverityTypes.Error, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Instance update. The new main flag and order are written to the row, and then separate
    ''' statements adjust the owner's other images according to what changed. The order number
    ''' argument is shifted up by one before use: a caller value of 0 is stored and compared as 1.
    ''' </summary>
    Private Shared Function UpdateImageInstance(ImageId As String, MainImage As Boolean, OrderNumber As Integer, DefaultObjectName As String) As ImageResult
        Try

            Dim objImages As EntityObject
            Dim objEntity As EntityObject
            Dim objRelation As EntityObject

            Dim result As New ImageResult

            ' The row is loaded by IMAGES_387_375. The owner check uses DefaultObjectName with the
            ' instance id taken from the row.
            objImages = New EntityObject(Entities.IMAGES_375, String.Format(Enumerations.Entities.IMAGES_387_375, SqlValue(ImageId)), GlobalVars.ConfToken)
            objEntity = New EntityObject(Entities.ENTITIES, Entities.IMAGES_467 & SqlValue(DefaultObjectName) & C_WHERE_SQL_DELIMITER, GlobalVars.ConfToken)
            objRelation = New EntityObject(DefaultObjectName, objEntity.Item(C_KEY_ID).ToString & C_EQUAL_STR & SqlValue(objImages.Item(Entities.IMAGES_375_INT_ID).ToString) & C_WHERE_SQL_DELIMITER, GlobalVars.ConfToken)
            OrderNumber = OrderNumber + 1

            If objImages.CanUpdate AndAlso objRelation.CanView Then
                Dim strUpdateObjectName As String = objImages.Item(Entities.IMAGES_375_INT_NAME).ToString
                Dim strUpdateObjectId As String = objImages.Item(Entities.IMAGES_375_INT_ID).ToString
                Dim strInsSign As String
                Dim strSQLInsValues As String

                ' Original values are read before the assignments below, because the follow-up
                ' statements depend on the difference between old and new.
                Dim blOrigMainImage As Boolean = Convert.ToBoolean(objImages.Item(Entities.IMAGES_375_IS_MAIN_IMG).ToString)
                Dim iOrigOrdNumber As Int16 = Convert.ToInt16(objImages.Item(Entities.IMAGES_375_ORDER).ToString)

                objImages(Entities.IMAGES_375_IS_MAIN_IMG) = MainImage
                objImages(Entities.IMAGES_375_ORDER) = OrderNumber

                If objImages.Update(True, Nothing, Nothing) Then

                    ' Only a changed flag triggers extra SQL. Setting it runs IMAGES_335 with the
                    ' owner and this image's id. Clearing it runs IMAGES_495, but only when the
                    ' IMAGES_MAIN_IMG_COUNTER query reports 0 for the owner.
                    If MainImage <> blOrigMainImage Then
                        If MainImage Then
                            objImages.DataManager.ExecuteSql(String.Format(Enumerations.Entities.IMAGES_335, SqlValue(strUpdateObjectName), SqlValue(strUpdateObjectId), SqlValue(ImageId)))
                        ElseIf Convert.ToInt16(objImages.DataManager.GetValue(String.Format(Enumerations.Entities.IMAGES_MAIN_IMG_COUNTER, SqlValue(strUpdateObjectName), SqlValue(strUpdateObjectId)), Nothing)) = 0 Then
                            objImages.DataManager.ExecuteSql(String.Format(Enumerations.Entities.IMAGES_495, SqlValue(strUpdateObjectName), SqlValue(strUpdateObjectId), SqlValue(ImageId)))
                        End If
                    End If

                    ' The moved range depends on direction. Moving from 5 to caller value 1
                    ' (stored 2) gives IMAGES_CLAUSE_GREATEROREQUAL with "2" & IMAGES_ADD & "5".
                    ' Moving from 2 to caller value 5 (stored 6) gives IMAGES_CLAUSE_LESSOREQUAL
                    ' with "2" & IMAGES_ADD & "6".
                    If OrderNumber <> iOrigOrdNumber Then
                        If OrderNumber < iOrigOrdNumber Then
                            strInsSign = Enumerations.Entities.IMAGES_CLAUSE_GREATEROREQUAL
                            strSQLInsValues = OrderNumber & Enumerations.Entities.IMAGES_ADD & iOrigOrdNumber
                        Else
                            strInsSign = Enumerations.Entities.IMAGES_CLAUSE_LESSOREQUAL
                            strSQLInsValues = iOrigOrdNumber & Enumerations.Entities.IMAGES_ADD & OrderNumber
                        End If
                        ' IMAGES_497 takes, in order, the comparison sign, owner name, owner id,
                        ' this image's id and the range text.
                        objImages.DataManager.ExecuteSql(String.Format(Enumerations.Entities.IMAGES_497, strInsSign, SqlValue(strUpdateObjectName), SqlValue(strUpdateObjectId), SqlValue(ImageId), strSQLInsValues))
                    End If
                    ' As in the ELVAVEL update, the returned imageId comes from an owner-keyed
                    ' query (IMAGES_ID), not from the argument.
                    result.imageId = Convert.ToString(objImages.DataManager.GetValue(String.Format(Enumerations.Entities.IMAGES_ID, SqlValue(strUpdateObjectName), SqlValue(strUpdateObjectId)), Nothing))
                    Return result
                Else
                    result.imageError = True
                    Return result
                End If
            Else
                result.imageError = True
                result.permissionError = True
                Return result
            End If
        Catch ex As Exception
            Sentinel.logControllerErrors(ex, Sentinel.eErrorSeverity.Error, NameOf(GetImages), Entities.IMAGES_375, ImageId, C_DB_MODULE_NAME, Strings.getImages, GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId, C_EMPTY_STR)
            Throw New LocalizedException(ex, Strings.IMAGES_UPDATE_ERROR, LocalizedException.SeverityTypes.Error, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Lists all image classifications from the IMAGES_561 query on a new DataManager. No
    ''' permission check runs, and failures are not logged before being wrapped with
    ''' IMAGES_LOADING_CLS_ERROR. An empty table yields a zero-length array.
    ''' </summary>
    Public Shared Function GetClassification() As ClassificationResult()
        Try
            Dim intdbMgr As New DataManager(C_DB_MODULE_NAME, False, Nothing)
            Dim result(-1) As ClassificationResult
            Dim counter As Integer = 0

            Dim dtImgCls As DataTable = intdbMgr.DataTable(Enumerations.Entities.IMAGES_561, Nothing)

            For Each row As DataRow In dtImgCls.Rows
                Dim resultItem = New ClassificationResult

                resultItem.imageClassId = Convert.ToString(row(C_COLUMN_IMAGE_CLASS_IDENTIFIER))
                resultItem.Descrip = row(C_COLUMN_DESCRIPTION).ToString

                ' The array grows by one element per row, as in GetImagesELVAVEL.
                ReDim Preserve result(counter)
                result.SetValue(resultItem, counter)
                counter += 1
            Next
            Return result
        Catch ex As Exception
            Throw New LocalizedException(ex, Strings.IMAGES_LOADING_CLS_ERROR, LocalizedException.SeverityTypes.Error, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Deletes every image of an owner, optionally narrowed by the encrypted AdditionalWhere or by
    ''' a class id. AdditionalWhere is decoded exactly as in GetImages.
    ''' </summary>
    Public Shared Function RemoveAllImages(ObjectName As String, ObjectId As String, Optional AdditionalWhere As String = Nothing, Optional imageClassId As String = "") As ImageResult

        Dim objEntInstance As ObjectMapping = GetInstance(ObjectName)

        '# tratamiento caracteres especiales
        If Not IsNothing(AdditionalWhere) Then
            AdditionalWhere = New Cryptography.Encryption().DeCrypt(AdditionalWhere)
            If AdditionalWhere.Contains(Chr(40)) Then
                AdditionalWhere = AdditionalWhere.Replace(Chr(40), C_WHERE_SQL_DELIMITER)
            End If
        End If
        ' The Instance branch also receives the mapped EntityName, which its filter uses.
        If objEntInstance.ObjectType = C_EMPTY_STR Then
            Return RemoveAllImagesELVAVEL(ObjectName, ObjectId, AdditionalWhere, imageClassId)
        Else
            Return RemoveAllImagesInstance(ObjectName, objEntInstance.EntityName, ObjectId, AdditionalWhere, imageClassId)
        End If
    End Function

    ''' <summary>
    ''' ELVAVEL bulk removal. Images are deleted one by one through IMAGES_DELETE, each followed by
    ''' the same shared-path usage check as the single removal. The first failure returns at once.
    ''' Images already processed stay deleted, since no transaction spans the loop.
    ''' </summary>
    Private Shared Function RemoveAllImagesELVAVEL(objectName As String, ObjectId As String, Optional AdditionalWhere As String = Nothing, Optional imageClassification As String = "") As ImageResult
        Dim SecImpersonator As New Impersonate

        Try
            Dim objImages As EntityCollection
            Dim objEntity As EntityObject
            Dim objObject As EntityObject

            Dim path As String

            Dim result As New ImageResult

            SecImpersonator.startImpersonation()

            ' AdditionalWhere takes precedence over the class filter, and there is no per-image id
            ' option here.
            Dim strWhere As String = C_TABLE_ID_COLUMN & C_EQUAL_STR & SqlValue(ObjectId) & C_WHERE_SQL_DELIMITER & C_AND_LOGIC_OPERATOR & C_COLUMN_ENTITY_NAME & C_EQUAL_STR & SqlValue(objectName) & C_WHERE_SQL_DELIMITER
            If Not IsNothing(AdditionalWhere) Then
                strWhere &= C_OPEN_WHERE_CONDITION & AdditionalWhere & C_CLOSE_WHERE_CONDITION
            ElseIf Not String.IsNullOrEmpty(imageClassification) Then
                strWhere &= C_AND_LOGIC_OPERATOR & C_COLUMN_IMAGE_CLASS_IDENTIFIER & C_EQUAL_STR & SqlValue(imageClassification) & C_WHERE_SQL_DELIMITER
            End If
            objImages = New EntityCollection(Entities.IMAGES, strWhere, GlobalVars.ConfToken)
            objEntity = New EntityObject(Entities.ENTITIES, Entities.IMAGES_467 & SqlValue(objectName.ToString()) & C_WHERE_SQL_DELIMITER, GlobalVars.ConfToken)
            objObject = New EntityObject(objectName.ToString(), objEntity.Item(C_KEY_ID).ToString & C_EQUAL_STR & SqlValue(ObjectId.ToString()) & C_WHERE_SQL_DELIMITER, GlobalVars.ConfToken)

            ' With an empty collection the loop body never runs and the method reports success
            ' without any permission check.
            For Each objImage As EntityObject In objImages
                ' The owner check gives the same answer on every pass. If it fails, the first
                ' image returns permissionError and nothing is deleted.
                If objImage.CanDelete AndAlso objObject.CanView Then
                    path = objImage.Item(C_COLUMN_FILE_PATH).ToString

                    Dim col As New BaseCollection
                    ' The id column is parsed with Guid.Parse, so a non-GUID value throws and is
                    ' converted to IMAGE_DELETE_ALL_ERROR.
                    col.Add(C_COLUMN_IMAGE_IDENTIFIER, Guid.Parse(objImage.Item(C_COLUMN_IMAGE_IDENTIFIER).ToString))

                    If objImage.DataManager.ExecuteStored(IMAGES_DELETE, col) Then
                        ' The usage count runs after the stored delete, so a file shared with rows
                        ' outside this owner stays on disk.
                        If objImage.DataManager.GetValue(GET_IMAGE_USAGE & SqlValue(path) & C_WHERE_SQL_DELIMITER, Nothing) = 0 AndAlso IO.File.Exists(GlobalVars.ConfToken.MapImagePath(path)) Then
                            My.Computer.FileSystem.DeleteFile(GlobalVars.ConfToken.MapImagePath(path))
                        End If
                    Else
                        result.imageError = True
                        Return result
                    End If
                Else
                    result.imageError = True
                    result.permissionError = True
                    Return result
                End If
            Next
            ' This is reached only when every image in the collection was deleted.
            result.imageError = False
            Return result

        Catch ex As Exception
            Sentinel.logControllerErrors(ex, Sentinel.eErrorSeverity.Error, NameOf(GetImages), objectName, ObjectId, C_DB_MODULE_NAME, Strings.getImages, GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId, C_EMPTY_STR)
            Throw New LocalizedException(ex, Strings.IMAGE_DELETE_ALL_ERROR, LocalizedException.SeverityTypes.Error, Nothing)
        Finally
            SecImpersonator.undoImpersonation()
        End Try
    End Function

    ''' <summary>
    ''' Instance bulk removal. The filter names the owner by EntityName and ObjectId through
    ''' IMAGES_709_375 and IMAGES_710_375. Each image is unflagged if it is the main one, then
    ''' deleted, and its file is removed from the shared directory. The loop stops at the first
    ''' failure without undoing earlier deletions.
    ''' </summary>
    Private Shared Function RemoveAllImagesInstance(objectName As String, entityName As String, ObjectId As String, Optional AdditionalWhere As String = Nothing, Optional imageClassId As String = "") As ImageResult
        Dim SecImpersonator As New Impersonate

        Try
            Dim objImages As EntityCollection
            Dim objEntity As EntityObject
            Dim objObject As EntityObject
            Dim objImg As String

            Dim result As New ImageResult

            SecImpersonator.startImpersonation()

            ' The entity name comes first in this pair of constants, while GetImagesInstance uses
            ' IMAGES_709 and IMAGES_710 with ObjectId first.
            Dim strWhere = Enumerations.Entities.IMAGES_709_375 & SqlValue(entityName) & Enumerations.Entities.IMAGES_710_375 & SqlValue(ObjectId) & C_WHERE_SQL_DELIMITER
            If Not IsNothing(AdditionalWhere) Then
                strWhere &= C_OPEN_WHERE_CONDITION & AdditionalWhere & C_CLOSE_WHERE_CONDITION
            ElseIf Not String.IsNullOrEmpty(imageClassId) Then
                strWhere &= C_AND_LOGIC_OPERATOR & C_COLUMN_IMAGE_CLASS_IDENTIFIER & C_EQUAL_STR & SqlValue(imageClassId) & C_WHERE_SQL_DELIMITER
            End If
            objImages = New EntityCollection(Entities.IMAGES_375, strWhere, GlobalVars.ConfToken)
            objEntity = New EntityObject(Entities.ENTITIES, Entities.IMAGES_467 & SqlValue(objectName) & C_WHERE_SQL_DELIMITER, GlobalVars.ConfToken)
            objObject = New EntityObject(objectName, objEntity.Item(C_KEY_ID).ToString & C_EQUAL_STR & SqlValue(ObjectId.ToString) & C_WHERE_SQL_DELIMITER, GlobalVars.ConfToken)

            'Obtener la ruta del directorio donde se guardan las imagenes
            objImg = objImages.DataManager.GetValue(DIR_PATH_SQL_SELECT, Nothing).ToString

            ' A missing directory setting aborts before any image is touched.
            If String.IsNullOrEmpty(objImg) Then
                Throw New InvalidOperationException(IMG_PATH_NOT_FOUND_EX)
            End If

            If Not objImg.EndsWith(C_DIR_SEPARATOR) AndAlso Not (objImg.EndsWith(C_DIR_SEPARATOR_ALT)) Then
                If objImg.Contains(C_DIR_SEPARATOR_ALT) Then
                    objImg = objImg & C_DIR_SEPARATOR_ALT
                Else
                    objImg = objImg & C_DIR_SEPARATOR
                End If
            End If

            For Each objImage As EntityObject In objImages
                ' The file name is read before the row is deleted.
                Dim lstrImgPath As String = objImage.Item(Entities.IMAGES_375_NAME).ToString
                If objImage.CanDelete AndAlso objObject.CanView Then
                    ' The main flag is cleared before the delete and the Update result is not
                    ' checked. Unlike RemoveImageInstance, no owner-level follow-up statements run
                    ' here.
                    If objImage.Item(Entities.IMAGES_375_IS_MAIN_IMG).ToString = Enumerations.Entities.IMAGES_CLAUSE_MAIN_IMAGE Then
                        objImage.Item(Entities.IMAGES_375_IS_MAIN_IMG) = 0
                        objImage.Update(True, Nothing, Nothing)
                    End If
                    ' The file is removed only when its row was deleted. A row delete failure
                    ' returns imageError, leaving earlier deletions in place.
                    If objImage.Delete(True, Nothing, Nothing) Then
                        If IO.File.Exists(objImg & lstrImgPath) Then
                            My.Computer.FileSystem.DeleteFile(objImg & lstrImgPath)
                        End If
                    Else
                        result.imageError = True
                        Return result
                    End If
                Else
                    result.imageError = True
                    result.permissionError = True
                    Return result
                End If
            Next
            result.imageError = False
            Return result

        Catch ex As Exception
            Sentinel.logControllerErrors(ex, Sentinel.eErrorSeverity.Error, NameOf(GetImages), objectName, ObjectId, C_DB_MODULE_NAME, Strings.getImages, GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId, C_EMPTY_STR)
            LocalizedException.ThrowLocalizedException(ex, LocalizedException.SeverityTypes.Error, Nothing)
        Finally
            SecImpersonator.undoImpersonation()
        End Try
    End Function

    ''' <summary>
    ''' Builds a zip of an owner's images and returns JavaScript that starts its download. The
    ''' filters and AdditionalWhere decoding match RemoveAllImages.
    ''' </summary>
    Public Shared Function DownloadAllImages(ObjectName As String, ObjectId As String, Optional AdditionalWhere As String = Nothing, Optional imageClassId As String = "") As ImageResult

        Dim objEntInstance As ObjectMapping = GetInstance(ObjectName)

        '# tratamiento caracteres especiales
        If Not IsNothing(AdditionalWhere) Then
            AdditionalWhere = New Cryptography.Encryption().DeCrypt(AdditionalWhere)
            If AdditionalWhere.Contains(Chr(40)) Then
                AdditionalWhere = AdditionalWhere.Replace(Chr(40), C_WHERE_SQL_DELIMITER)
            End If
        End If
        If objEntInstance.ObjectType = C_EMPTY_STR Then
            Return DownloadAllImagesELVAVEL(ObjectName, ObjectId, AdditionalWhere, imageClassId)
        Else
            Return DownloadAllImagesInstance(ObjectName, objEntInstance.EntityName, ObjectId, AdditionalWhere, imageClassId)
        End If
    End Function

    ''' <summary>
    ''' ELVAVEL zip download. Each image file that exists is added to an in-memory archive. The
    ''' archive is then written under MapPath(DIR_IMG_PATH), and a one-time link to it is wrapped in
    ''' JAVASCRIPT_CALL_DOWNLOAD. A permission failure on any image returns before a zip file is
    ''' written.
    ''' </summary>
    Private Shared Function DownloadAllImagesELVAVEL(objectName As String, ObjectId As String, Optional AdditionalWhere As String = Nothing, Optional imageClassification As String = "") As ImageResult
        Dim result As New ImageResult
        Dim SecImpersonator As New Impersonate

        Try
            SecImpersonator.startImpersonation()
            Dim objImages As EntityCollection
            Dim objEntity As EntityObject
            Dim objObject As EntityObject

            Dim strWhere = C_TABLE_ID_COLUMN & C_EQUAL_STR & SqlValue(ObjectId) & C_WHERE_SQL_DELIMITER & C_AND_LOGIC_OPERATOR & C_COLUMN_ENTITY_NAME & C_EQUAL_STR & SqlValue(objectName) & C_WHERE_SQL_DELIMITER
            If Not IsNothing(AdditionalWhere) Then
                strWhere &= C_OPEN_WHERE_CONDITION & AdditionalWhere & C_CLOSE_WHERE_CONDITION
            ElseIf Not String.IsNullOrEmpty(imageClassification) Then
                strWhere &= C_AND_LOGIC_OPERATOR & C_COLUMN_IMAGE_CLASS_IDENTIFIER & C_EQUAL_STR & SqlValue(imageClassification) & C_WHERE_SQL_DELIMITER
            End If

            objImages = New EntityCollection(Entities.IMAGES, strWhere, GlobalVars.ConfToken)
            objEntity = New EntityObject(Entities.ENTITIES, Entities.IMAGES_467 & SqlValue(objectName.ToString()) & C_WHERE_SQL_DELIMITER, GlobalVars.ConfToken)
            objObject = New EntityObject(objectName.ToString(), objEntity.Item(C_KEY_ID).ToString & C_EQUAL_STR & SqlValue(ObjectId.ToString()) & C_WHERE_SQL_DELIMITER, GlobalVars.ConfToken)

            ' pathTemp is concatenated directly with fileName, so the mapped directory must end
            ' with a separator.
            Dim pathTemp As String = GlobalVars.ConfToken.MapPath(DIR_IMG_PATH)
            ' The name is built from two reads of Now. Two downloads that produce the same date
            ' and time text share one file name, and the later one replaces the earlier file
            ' below.
            Dim fileName = DOWNLOAD_IMG_TEMPLATE_NAME & Format(Now, DOWNLOAD_IMG_TEMPLATE_FORMAT) & STR_REG_EX_COND & Format(Now, DOWNLOAD_IMG_TEMPLATE_TIME_FORMAT) & DOWNLOAD_IMG_TEMPLATE_EXT
            Dim download As Utilities.Download
            Using stream = New MemoryStream
                ' leaveOpen True keeps the MemoryStream usable after the archive is disposed. The
                ' archive completes its contents on disposal, so the copy to disk must follow this
                ' inner End Using.
                Using zfile = New ZipArchive(stream, ZipArchiveMode.Create, True)
                    For Each objImg As EntityObject In objImages
                        ' Each image needs CanView, and the owner check is repeated per image. An
                        ' empty collection produces an empty zip and reports success.
                        If objImg.CanView AndAlso objObject.CanView Then
                            Dim filePath = GlobalVars.ConfToken.MapImagePath(objImg.Item(C_COLUMN_FILE_PATH).ToString)
                            ' Files missing on disk are skipped silently, not reported.
                            If IO.File.Exists(filePath) Then
                                ' Entries carry only the file name, without directories, so the
                                ' zip is flat.
                                zfile.CreateEntryFromFile(filePath, Path.GetFileName(filePath))
                            End If
                        Else
                            result.imageError = True
                            result.permissionError = True
                            Return result
                        End If
                    Next
                End Using

                If Not Directory.Exists(pathTemp) Then
                    Directory.CreateDirectory(pathTemp)
                End If
                ' An existing zip with the same name is deleted first, and FileMode.Create would
                ' also truncate it.
                If IO.File.Exists(pathTemp & fileName) Then
                    IO.File.Delete(pathTemp & fileName)
                End If
                Using fs As FileStream = New FileStream(pathTemp & fileName, FileMode.Create)
                    ' Writing the archive left the stream position at its end, so it is rewound
                    ' before copying.
                    stream.Seek(0, SeekOrigin.Begin)
                    stream.CopyTo(fs)
                End Using
            End Using

            ' This link deletes the zip after download and sets no ExpiredDate, unlike the
            ' per-image links.
            download = New Utilities.Download() With {.Path = pathTemp & fileName, .DeleteAfterDownload = True}
            ' The link is resolved to a URL and inserted into the JAVASCRIPT_CALL_DOWNLOAD format,
            ' and javacode is the only field set here besides imageError.
            result.javacode = String.Format(JAVASCRIPT_CALL_DOWNLOAD, objImages.ConfToken.ResolveUrl(download.GetLink(False, Nothing)))
            result.imageError = False

            Return result

        Catch ex As Exception
            Sentinel.logControllerErrors(ex, Sentinel.eErrorSeverity.Error, NameOf(GetImages), objectName, ObjectId, C_DB_MODULE_NAME, Strings.getImages, GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId, C_EMPTY_STR)
            Throw New LocalizedException(ex, Strings.IMAGE_DOWNLOAD_ALL_ERROR, LocalizedException.SeverityTypes.Error, Nothing)
        Finally
            SecImpersonator.undoImpersonation()
        End Try
    End Function

    ''' <summary>
    ''' Instance zip download. It follows the ELVAVEL steps, but it reads files as the shared image
    ''' directory plus each row's file name and fails early when that directory setting is empty.
    ''' </summary>
    Private Shared Function DownloadAllImagesInstance(objectName As String, entityName As String, ObjectId As String, Optional AdditionalWhere As String = Nothing, Optional imageClassId As String = "") As ImageResult
        Dim result As New ImageResult
        Dim SecImpersonator As New Impersonate

        Try
            SecImpersonator.startImpersonation()
            Dim objImages As EntityCollection
            Dim objEntity As EntityObject
            Dim objObject As EntityObject

            ' Same owner filter as RemoveAllImagesInstance, with AdditionalWhere taking precedence
            ' over the class id.
            Dim strWhere As String = Enumerations.Entities.IMAGES_709_375 & SqlValue(entityName) & Enumerations.Entities.IMAGES_710_375 & SqlValue(ObjectId) & C_WHERE_SQL_DELIMITER
            If Not IsNothing(AdditionalWhere) Then
                strWhere &= C_OPEN_WHERE_CONDITION & AdditionalWhere & C_CLOSE_WHERE_CONDITION
            ElseIf Not String.IsNullOrEmpty(imageClassId) Then
                strWhere &= C_AND_LOGIC_OPERATOR & C_COLUMN_IMAGE_CLASS_IDENTIFIER & C_EQUAL_STR & SqlValue(imageClassId) & C_WHERE_SQL_DELIMITER
            End If

            objImages = New EntityCollection(Entities.IMAGES_375, strWhere, GlobalVars.ConfToken)
            objEntity = New EntityObject(Entities.ENTITIES, Entities.IMAGES_467 & SqlValue(objectName) & C_WHERE_SQL_DELIMITER, GlobalVars.ConfToken)
            objObject = New EntityObject(objectName, objEntity.Item(C_KEY_ID).ToString & C_EQUAL_STR & SqlValue(ObjectId.ToString) & C_WHERE_SQL_DELIMITER, GlobalVars.ConfToken)

            Dim pathTemp As String = GlobalVars.ConfToken.MapPath(DIR_IMG_PATH)
            Dim fileName = DOWNLOAD_IMG_TEMPLATE_NAME & Format(Now, DOWNLOAD_IMG_TEMPLATE_FORMAT) & STR_REG_EX_COND & Format(Now, DOWNLOAD_IMG_TEMPLATE_TIME_FORMAT) & DOWNLOAD_IMG_TEMPLATE_EXT
            Dim download As Utilities.Download

            'Obtener la ruta del directorio donde se guardan las imagenes
            Dim objImg = objImages.DataManager.GetValue(DIR_PATH_SQL_SELECT, Nothing).ToString

            ' An empty directory setting throws before the archive is created, so no zip file is
            ' written.
            If String.IsNullOrEmpty(objImg) Then
                Throw New InvalidOperationException(IMG_PATH_NOT_FOUND_EX)
            End If

            ' Same trailing-separator rule as the other Instance methods.
            If Not objImg.EndsWith(C_DIR_SEPARATOR) AndAlso Not (objImg.EndsWith(C_DIR_SEPARATOR_ALT)) Then
                If objImg.Contains(C_DIR_SEPARATOR_ALT) Then
                    objImg = objImg & C_DIR_SEPARATOR_ALT
                Else
                    objImg = objImg & C_DIR_SEPARATOR
                End If
            End If

            Using stream = New MemoryStream
                Using zfile = New ZipArchive(stream, ZipArchiveMode.Create, True)
                    ' A permission failure returns from inside both Using blocks. Both are
                    ' disposed, and the zip is never written to disk.
                    For Each objImage As EntityObject In objImages
                        If objImage.CanView AndAlso objObject.CanView Then
                            ' The path is the physical directory plus the stored name, with no
                            ' MapImagePath call.
                            Dim filePath = objImg & objImage.Item(Entities.IMAGES_375_NAME).ToString
                            If IO.File.Exists(filePath) Then
                                zfile.CreateEntryFromFile(filePath, Path.GetFileName(filePath))
                            End If
                        Else
                            result.imageError = True
                            result.permissionError = True
                            Return result
                        End If
                    Next
                End Using

                If Not Directory.Exists(pathTemp) Then
                    Directory.CreateDirectory(pathTemp)
                End If
                If IO.File.Exists(pathTemp & fileName) Then
                    IO.File.Delete(pathTemp & fileName)
                End If
                ' The rewind and copy follow the archive's disposal, as in the ELVAVEL variant.
                Using fs As FileStream = New FileStream(pathTemp & fileName, FileMode.Create)
                    stream.Seek(0, SeekOrigin.Begin)
                    stream.CopyTo(fs)
                End Using

            End Using
            ' The zip is deleted after download, and javacode wraps the resolved link.
            download = New Utilities.Download() With {.Path = pathTemp & fileName, .DeleteAfterDownload = True}
            result.javacode = String.Format(JAVASCRIPT_CALL_DOWNLOAD, objImages.ConfToken.ResolveUrl(download.GetLink(False, Nothing)))
            result.imageError = False

            Return result

        Catch ex As Exception
            Sentinel.logControllerErrors(ex, Sentinel.eErrorSeverity.Error, NameOf(GetImages), objectName, ObjectId, C_DB_MODULE_NAME, Strings.getImages, GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId, C_EMPTY_STR)
            LocalizedException.ThrowLocalizedException(ex, LocalizedException.SeverityTypes.Error, Nothing)
        Finally
            SecImpersonator.undoImpersonation()
        End Try
    End Function

#End Region

#Region "Private"
    ''' <summary>
    ''' Looks up how objectName is stored, through ENTITYINSTANCE_SELECT joined with
    ''' C_AND_CLAUSE_NOT_INTERNAL_USER. Only the first row is used, with both values lowercased.
    ''' With no rows it returns Nothing, which the public dispatchers do not check before reading
    ''' ObjectType.
    ''' </summary>
    Private Shared Function GetInstance(objectName As String) As ObjectMapping
        Try
            ' Each call opens its own DataManager on C_DB_MODULE_NAME, independent of any image
            ' entity's manager.
            Dim intdbMgr As New DataManager(C_DB_MODULE_NAME, False, Nothing)

            Dim objResult As DataTable = intdbMgr.DataTable(ENTITYINSTANCE_SELECT & SqlValue(objectName) & C_AND_CLAUSE_NOT_INTERNAL_USER, Nothing)

            If objResult.Rows.Count > 0 Then
                ' ObjectType comes from ENTITIES_INT_NAME and EntityName from C_COLUMN_TABLE_NAME.
                ' An empty ENTITIES_INT_NAME selects the ELVAVEL branch.
                Return New ObjectMapping With {.ObjectType = objResult.Rows.Item(0).Item(Entities.ENTITIES_INT_NAME).ToString().ToLower(), .EntityName = objResult.Rows.Item(0).Item(C_COLUMN_TABLE_NAME).ToString().ToLower}
            Else
                Return Nothing
            End If
        Catch ex As Exception
            ' Query failures are rethrown with the ENTITYINSTANCE_SELECT_ERROR key, before any
            ' image work starts.
            Throw New LocalizedException(ex, Entities.ENTITYINSTANCE_SELECT_ERROR, LocalizedException.SeverityTypes.Error, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Doubles each single quote, the standard escaping for text inside a quoted SQL literal: it's
    ''' becomes it''s. Nothing passes through as Nothing, and concatenating Nothing into a String
    ''' yields an empty segment.
    ''' </summary>
    Private Shared Function SqlValue(value As String) As String
        If value Is Nothing Then
            Return Nothing
        End If
        Return value.Replace("'", "''")
    End Function

#End Region


#Region "ImageResult"
    ''' <summary>
    ''' Result of GetInstance. ObjectType chooses the storage variant, and EntityName is passed to
    ''' the Instance setters, bulk removers and downloaders.
    ''' </summary>
    <Serializable()>
    Private Class ObjectMapping
        Friend ObjectType As String
        Public EntityName As String
    End Class

    ''' <summary>
    ''' Return shape shared by every image operation. Errors are reported through imageError and
    ''' permissionError instead of exceptions where the methods choose to. Fields a given operation
    ''' does not fill stay Nothing, False or 0.
    ''' </summary>
    <Serializable()>
    Public Class ImageResult
        Public imageId As String
        Public objectName As String
        Public objectId As String
        Public name As String
        Public descrip As String
        ''' <summary>
        ''' Filled by a per-row classification lookup in the list and upload paths, and left empty
        ''' by the update and remove operations.
        ''' </summary>
        Public classDescrip As String
        Public classId As String
        Public mainImage As Boolean
        ''' <summary>
        ''' Int32, although both list paths fill it through Convert.ToInt16, so listed values stay
        ''' within Int16 range.
        ''' </summary>
        Public orderNumber As Int32
        ''' <summary>
        ''' A time-limited download link for the single image, not a file-system path.
        ''' </summary>
        Public path As String
        ''' <summary>
        ''' Defaults to False, so a result returned without setting it reads as success, for example
        ''' the IgnoreIfExists early return, which carries no other data.
        ''' </summary>
        Public imageError As Boolean = False
        ''' <summary>
        ''' Set together with imageError whenever a permission check fails. It is never set on its
        ''' own.
        ''' </summary>
        Public permissionError As Boolean = False
        ''' <summary>
        ''' Set only by the zip-download operations, holding the JAVASCRIPT_CALL_DOWNLOAD text with
        ''' the resolved link.
        ''' </summary>
        Public javacode As String
    End Class

    ''' <summary>
    ''' One row of the IMAGES_561 classification query, as returned by GetClassification.
    ''' </summary>
    <Serializable()>
    Public Class ClassificationResult
        Public imageClassId As String
        Public Descrip As String
    End Class
#End Region

End Class
