Imports System.Xml.Linq
Imports OBRIVIA.Configuration.Tokens
Imports OBRIVIA.Data
Imports OBRIVIA.Exceptions
Imports OBRIVIA.Objects
Imports OBRIVIA.Utilities.General

Namespace OBRIVIA.Enumerations

    ''' <summary>Names and SQL pieces of the image managers (db/45-images.sql). A piece that ends in a quote is
    ''' followed by a value and closes with C_WHERE_SQL_DELIMITER.</summary>
    Public Module ImageConstants
        Public Const C_EMPTY_STR As String = ""
        Public Const C_DB_MODULE_NAME As String = "OBRIVIA"
        Public Const C_EQUAL_STR As String = "='"
        Public Const C_WHERE_SQL_DELIMITER As String = "'"
        Public Const C_AND_LOGIC_OPERATOR As String = " and "
        Public Const C_OPEN_WHERE_CONDITION As String = " and ("
        Public Const C_CLOSE_WHERE_CONDITION As String = ")"
        Public Const C_POINT_STR As String = "."
        Public Const C_DIR_SEPARATOR As String = "/"
        Public Const C_DIR_SEPARATOR_ALT As String = "\"
        ''' <summary>The start of a path of the application ("~/"), and of a network share.</summary>
        Public Const C_APLHA_URL_SEPARATOR As String = "~/"
        Public Const C_URL_SEPARATOR As String = "\\"
        ''' <summary>An image configuration's allowedExtensions that allows any.</summary>
        Public Const C_ALL_EXT_ALLOWED As String = "*"
        Public Const C_DEFAULT_IMAGE_NAME As String = "image"
        Public Const STR_REG_EXT_DEFAULT As String = ".png"
        ''' <summary>What a file name keeps: letters, digits, "_" and "-".</summary>
        Public Const STR_REG_EX_NON_ALFN As String = "[^\w\-]"
        ''' <summary>Joins a name and its number (a second file of a name, the parts of a download's name).</summary>
        Public Const STR_REG_EX_COND As String = "_"

        ' Columns: of the image configuration (SubentityConfiguration), of Image, of ImageClassification.
        Public Const C_KEY_ID As String = "PrimaryKey"
        Public Const C_COLUMN_TABLE_NAME As String = "tableName"
        Public Const C_COLUMN_IMAGE_IDENTIFIER As String = "id"
        Public Const C_COLUMN_ENTITY_NAME As String = "ownerObjectName"
        Public Const C_COLUMN_TABLE_IDENTIFIER As String = "ownerObjectId"
        Public Const C_TABLE_ID_COLUMN As String = "ownerObjectId"
        Public Const C_COLUMN_NAME As String = "name"
        Public Const C_COLUMN_DESCRIPTION As String = "description"
        Public Const C_COLUMN_FILE_PATH As String = "path"
        Public Const C_COLUMN_IMAGE_CLASS_IDENTIFIER As String = "imageClassId"
        Public Const C_COLUMN_MAIN_IMAGE As String = "mainImage"
        Public Const C_COLUMN_ORDER_NUMBER As String = "orderNumber"
        Public Const C_AUX_CREATION_DATE As String = "createdOn"

        ''' <summary>The image configuration of an object (its instance and table), without those for internal use.</summary>
        Public Const ENTITYINSTANCE_SELECT As String = "select [instanceName], [tableName] from [ImageEntityConfiguration] where [name] = '"
        Public Const C_AND_CLAUSE_NOT_INTERNAL_USER As String = "' and [internalUse] = 0"
        ''' <summary>The folder of the instance's image files (blank when not set).</summary>
        Public Const DIR_PATH_SQL_SELECT As String = "select coalesce(max([value]), '') from [appsettings] where [settingkey] = 'InstanceImagesPath'"
        Public Const IMG_PATH_NOT_FOUND_EX As String = "The folder of the instance's images (setting InstanceImagesPath) is not set."
        ''' <summary>How many images keep a file: the file goes with the last of them.</summary>
        Public Const GET_IMAGE_USAGE As String = "select count(*) from [Image] where [path] = '"
        Public Const IMAGES_DELETE As String = "spDeleteImageELVAVEL"

        ' A download of all the images: a zip (Images_ddMMyyyy_HHmmss.zip) in the files' temporary folder, opened by the browser.
        Public Const DIR_IMG_PATH As String = "~/temp_download/"
        Public Const DOWNLOAD_IMG_TEMPLATE_NAME As String = "Images_"
        Public Const DOWNLOAD_IMG_TEMPLATE_FORMAT As String = "ddMMyyyy"
        Public Const DOWNLOAD_IMG_TEMPLATE_TIME_FORMAT As String = "HHmmss"
        Public Const DOWNLOAD_IMG_TEMPLATE_EXT As String = ".zip"
        Public Const JAVASCRIPT_CALL_DOWNLOAD As String = "<script>openInNewTab('{0}'); </script>"
    End Module

    ''' <summary>Objects, columns and SQL of the images: Image (the platform's own, by object and record) and
    ''' InstanceImage (an external instance's, by table and record id, files in one folder).</summary>
    Public NotInheritable Class Entities
        Public Const ENTITIES As String = "SubentityConfiguration"
        Public Const IMAGES_467 As String = "[name] = '"
        Public Const ENTITIES_INT_NAME As String = "instanceName"
        Public Const ENTITIES_371 As String = "defaultImageClassId"
        Public Const ENTITIES_497 As String = "subfolderById"
        Public Const ENTITYINSTANCE_SELECT_ERROR As String = "The image configuration could not be read."

        Public Const IMAGES As String = "Image"
        Public Const IMAGES_387 As String = "[id] = '{0}'"
        Public Const IMAGES_712 As String = "select [defaultRootPath] from [ImageEntityConfiguration] where [name] = '{0}'"
        Public Const IMAGES_714 As String = "select [allowedExtensions] from [ImageEntityConfiguration] where [name] = '{0}'"
        Public Const IMAGES_SET_IMAGE As String = "spInsertNewImage"
        ''' <summary>The main image of a record ({0} object, {1} record id).</summary>
        Public Const IMAGES_469 As String = "select [id] from [Image] where [ownerObjectName] = '{0}' and [ownerObjectId] = '{1}' and [mainImage] = 1 order by [orderNumber]"

        Public Const IMAGES_561 As String = "select [imageClassId], [description] from [ImageClassification] order by [imageClassId]"
        Public Const IMAGES_CLASSIFICATION_718 As String = "select [description] from [ImageClassification] where [imageClassId] = '{0}'"
        Public Const IMAGES_CLASSIFICATION_375 As String = IMAGES_CLASSIFICATION_718
        Public Const IMAGES_CLASSIFICATION_GENERAL_ID As String = "1"

        Public Const IMAGES_375 As String = "InstanceImage"
        Public Const IMAGES_375_ID As String = "id"
        Public Const IMAGES_375_INT_NAME As String = "tableName"
        Public Const IMAGES_375_INT_ID As String = "recordId"
        Public Const IMAGES_375_NAME As String = "fileName"
        Public Const IMAGES_375_IMG_CLS As String = "imageClassId"
        Public Const IMAGES_375_IS_MAIN_IMG As String = "mainImage"
        Public Const IMAGES_375_ORDER As String = "orderNumber"
        ''' <summary>A main image's flag as text.</summary>
        Public Const IMAGES_CLAUSE_MAIN_IMAGE As String = "True"
        Public Const IMAGES_387_375 As String = "[id] = '{0}'"
        Public Const IMAGES_709 As String = "[recordId] = '"
        Public Const IMAGES_710 As String = "' and [tableName] = '"
        Public Const IMAGES_709_375 As String = "[tableName] = '"
        Public Const IMAGES_710_375 As String = "' and [recordId] = '"
        ''' <summary>A new image's place (after the last) and whether the record has a main image (by record id, then table).</summary>
        Public Const IMAGES_MAX_ORDER As String = "select coalesce(max([orderNumber]), 0) + 1 from [InstanceImage] where [recordId] = '"
        Public Const IMAGES_MAX_MAIN_IMG As String = "select count(*) from [InstanceImage] where [recordId] = '"
        Public Const IMAGES_320 As String = "' and [tableName] = '"
        Public Const IMAGES_MAIN_IMG_CLAUSE As String = "' and [mainImage] = 1"
        ''' <summary>The main role passes to the record's first image but the one that just lost it, which the trigger
        ''' kept for the user and this takes (table, record id, twice).</summary>
        Public Const IMAGES_493 As String = "set @DemotedInstanceImage = (select [id] from [InstanceImageDemoted] where [userid] = coalesce(@UserId, 0)); " &
                                            "delete from [InstanceImageDemoted] where [userid] = coalesce(@UserId, 0); " &
                                            "update [InstanceImage] set [mainImage] = 1 where [tableName] = '"
        Public Const IMAGES_320_320 As String = "' and [recordId] = '"
        Public Const IMAGES_M As String = "' and [id] = (select [next].[id] from (select [id] from [InstanceImage] where [tableName] = '"
        Public Const IMAGES_M_END As String = "' and [id] <> coalesce(@DemotedInstanceImage, 0) order by [orderNumber] limit 1) as [next])"
        ''' <summary>The images after a removed one (table, record id, its place) move up one place.</summary>
        Public Const IMAGES_I As String = "update [InstanceImage] set [orderNumber] = [orderNumber] - 1 where [tableName] = '"
        Public Const IMAGES_MO As String = "' and [orderNumber] > "
        ''' <summary>A new main image: the record's others are not ({0} table, {1} record id, {2} the image).</summary>
        Public Const IMAGES_335 As String = "update [InstanceImage] set [mainImage] = 0 where [tableName] = '{0}' and [recordId] = '{1}' and [id] <> '{2}'"
        Public Const IMAGES_MAIN_IMG_COUNTER As String = "select count(*) from [InstanceImage] where [tableName] = '{0}' and [recordId] = '{1}' and [mainImage] = 1"
        ''' <summary>A record left without main image: its first other image becomes main.</summary>
        Public Const IMAGES_495 As String = "update [InstanceImage] set [mainImage] = 1 where [tableName] = '{0}' and [recordId] = '{1}' and [id] <> '{2}' order by [orderNumber] limit 1"
        ''' <summary>An image moved from one place to another: the record's images between them shift ({0}) by one
        ''' (moved up: they go down, + 1; moved down: - 1); {4} is "from and to".</summary>
        Public Const IMAGES_497 As String = "update [InstanceImage] set [orderNumber] = [orderNumber] {0} where [tableName] = '{1}' and [recordId] = '{2}' and [id] <> '{3}' and [orderNumber] between {4}"
        Public Const IMAGES_CLAUSE_GREATEROREQUAL As String = "+ 1"
        Public Const IMAGES_CLAUSE_LESSOREQUAL As String = "- 1"
        Public Const IMAGES_ADD As String = " and "
        Public Const IMAGES_ID As String = "select [id] from [InstanceImage] where [tableName] = '{0}' and [recordId] = '{1}' and [mainImage] = 1"
    End Class

    ''' <summary>The image managers' actions and messages.</summary>
    Public NotInheritable Class Strings
        Public Const getImages As String = "GetImages"
        Public Const IMAGES_GET_IMAGE As String = "The images could not be read."
        Public Const IMAGES_EXTENSION_NOT_ALLOWED As String = "Images of this kind are not allowed here."
        Public Const IMAGES_ERROR_SAVING As String = "The image could not be saved."
        Public Const IMAGES_ERROR_REMOVE_IMAGE As String = "The image could not be removed."
        Public Const IMAGES_UPDATE_ERROR As String = "The image could not be changed."
        Public Const IMAGES_LOADING_CLS_ERROR As String = "The image classifications could not be read."
        Public Const IMAGE_DELETE_ALL_ERROR As String = "The images could not be removed."
        Public Const IMAGE_DOWNLOAD_ALL_ERROR As String = "The images could not be put together for download."
    End Class
End Namespace

Namespace OBRIVIA.Objects.Data_Object.Settings
    ''' <summary>The action that the error log writes for the image recognition manager.</summary>
    Public NotInheritable Class eMailBodies
        Public Const UNKNWON_ERROR As String = "ImageRecognition"
    End Class

    ''' <summary>The image recognition manager's messages.</summary>
    Public NotInheritable Class exMessages
        Public Const UNKNWON_ERROR As String = "The images could not be handled."
        Public Const UNABLE_TO_UPDATE_IMAGE As String = "The image could not be changed."
        Public Const UNABLE_TO_DELETE_IMAGES As String = "The images could not be removed."
        Public Const UNABLE_TO_DOWNLOAD_IMAGES As String = "The images could not be put together for download."
    End Class
End Namespace

Namespace OBRIVIA.Utilities.General
    Partial Public NotInheritable Class Util
        Private Shared ReadOnly Upright As Drawing.RotateFlipType() = {Drawing.RotateFlipType.RotateNoneFlipNone, Drawing.RotateFlipType.RotateNoneFlipNone,
            Drawing.RotateFlipType.RotateNoneFlipX, Drawing.RotateFlipType.Rotate180FlipNone, Drawing.RotateFlipType.Rotate180FlipX,
            Drawing.RotateFlipType.Rotate90FlipX, Drawing.RotateFlipType.Rotate90FlipNone, Drawing.RotateFlipType.Rotate270FlipX, Drawing.RotateFlipType.Rotate270FlipNone}

        ''' <summary>A JPEG photo without its EXIF data, turned upright (saved again) when that data said it is turned;
        ''' any other bytes (another format, not a readable photo) come back as they are.</summary>
        Public Shared Function RotateAndDeleteExif(bytes As Byte()) As Byte()
            If bytes Is Nothing OrElse bytes.Length < 4 OrElse bytes(0) <> &HFF OrElse bytes(1) <> &HD8 Then Return bytes
            Try
                ' The segments before the image data, but the EXIF ones (APP1 "Exif"), whose orientation is kept.
                Dim kept As New IO.MemoryStream(), orientation = 1L, at = 2
                kept.Write(bytes, 0, 2)
                While bytes(at) = &HFF AndAlso bytes(at + 1) <> &HDA
                    Dim size = CInt(bytes(at + 2)) * 256 + bytes(at + 3)
                    If bytes(at + 1) = &HE1 AndAlso Text.Encoding.ASCII.GetString(bytes, at + 4, 4) = "Exif" Then
                        orientation = ExifOrientation(bytes, at + 10)
                    Else
                        kept.Write(bytes, at, size + 2)
                    End If
                    at += size + 2
                End While
                kept.Write(bytes, at, bytes.Length - at)
                If orientation <= 1 OrElse orientation >= Upright.Length Then Return kept.ToArray()
                Using photo = Drawing.Image.FromStream(New IO.MemoryStream(kept.ToArray())), output As New IO.MemoryStream()
                    photo.RotateFlip(Upright(CInt(orientation)))
                    photo.Save(output, Drawing.Imaging.ImageFormat.Jpeg)
                    Return output.ToArray()
                End Using
            Catch ex As Exception
                Return bytes
            End Try
        End Function

        ''' <summary>The orientation tag (0x112) of the first IFD of EXIF data's TIFF block; 1 when it has none.</summary>
        Private Shared Function ExifOrientation(b As Byte(), tiff As Integer) As Long
            Dim little = b(tiff) = &H49
            Dim read = Function(at As Long, size As Integer) As Long
                           Dim value = 0L
                           For i = 0 To size - 1
                               value = value * 256 + b(CInt(at) + If(little, size - 1 - i, i))
                           Next
                           Return value
                       End Function
            Dim ifd = tiff + read(tiff + 4, 4)
            For entry = ifd + 2 To ifd + 2 + read(ifd, 2) * 12 - 1 Step 12
                If read(entry, 2) = &H112 Then Return read(entry + 8, 2)
            Next
            Return 1
        End Function
    End Class
End Namespace

Namespace OBRIVIA.Processing
    Partial Public Class ProcessManager
        ''' <summary>Runs the process with the values given, for a record or none: a SQL process calls its stored
        ''' procedure with the form (FormXml) and the user's context (ContextVars) and answers the first table it gives;
        ''' a DLL process calls its Shared method with a FormSender and a ProcessHelper and answers Nothing. logRun
        ''' writes the run to the action log. A run that fails is an error.</summary>
        Public Function run(entity As EntityObject, params As KeyValuePairs(), logRun As Boolean) As DataTable
            Dim started = Date.Now
            Dim session = If(HttpContext.Current Is Nothing, Nothing, HttpContext.Current.Session)
            Dim token = If(entity IsNot Nothing, entity.ConfToken, If(session Is Nothing, Nothing, TryCast(session(Web.GlobalVars.OBRIVIAGlobalConfig.TokenName), ConfToken)))
            Dim values = Util.KeyValuePairsToCollection(params)
            Dim result As DataTable = Nothing
            If Config.TypeId = eProcessType.SQL Then
                Dim form As New XElement("form", New XAttribute("Name", If(entity Is Nothing, Config.ProcessName, entity.Name)),
                                         values.Select(Function(v) New XElement("value", New XAttribute("property", v.Key), New XAttribute("value", Convert.ToString(v.Value)))))
                Using dm As New DataManager(Config.ConnStringId)
                    Dim ds As DataSet = Nothing
                    If Not dm.ExecuteStoredResult(Config.StoredName, New BaseCollection From {{"FormXml", form.ToString(SaveOptions.DisableFormatting)},
                                                  {KEYWORD_CONTEXVAR, If(token Is Nothing, Nothing, token.UserSecurity.ContextVarsToXML())}}, ds) Then
                        Throw New LocalizedException(dm.LastException, "The process " & Config.ProcessName & " did not run.")
                    End If
                    result = ds.Tables(0)
                End Using
            Else
                Dim method = Reflection.Assembly.Load(IO.Path.GetFileNameWithoutExtension(Config.File)).GetType(Config.ClassName, True, True).GetMethod(Config.MethodName)
                If method Is Nothing Then Throw New LocalizedException(ERR_DEPENDENCY_METHOD_NOT_FOUND, {Config.MethodName})
                Dim helper As New ProcessHelper With {.ConfToken = token}
                method.Invoke(Nothing, {New FormSender With {.Entity = entity, .FormValues = values, .ProcessName = Config.ProcessName}, helper})
                If Not helper.Success Then Throw If(helper.LastException, New LocalizedException(ERR_DIALOG_BUSINESS))
            End If
            If logRun Then LogExternalAction(token, started, Date.Now, CONFIG_MODE_PROCESS, If(entity Is Nothing, "", entity.Name), Config.ProcessName, Config.ProcessDescrip)
            Return result
        End Function
    End Class
End Namespace
