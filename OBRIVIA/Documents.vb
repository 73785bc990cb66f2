Imports OBRIVIA.Configuration.Tokens
Imports OBRIVIA.Data
Imports OBRIVIA.Objects.Settings
Imports OBRIVIA.Utilities.General

Namespace OBRIVIA.Globals
    ''' <summary>Names, SQL and texts of the documents of records (tables of db/40-documents.sql).</summary>
    Partial Public NotInheritable Class Consts
        ' Objects: the document configuration of an object, the boxes (documents), their links to records (flx)
        ' and to the ERP's records (erp).
        Public Const ClsEntityFlexDocument As String = "DocumentConfig"
        Public Const ClsEntityDocumentBox As String = "DocumentBox"
        Public Const ClsEntityDocumentFlex As String = "DocumentBox"
        Public Const ClsFlexEntityRecordPemission As String = "DocumentLink"
        Public Const ClsEntityRecordPemission As String = "DocumentLink"
        Public Const ClsEntityDocumentErp As String = "DocumentERPLink"

        ' Columns of the configuration: the table of the object's records (keyed by CODE), its ERP object, the box path,
        ' a folder per record, default category, categories' filter, extensions; the flags are its column names.
        Public Const ClsOBJECTNAME As String = "OBJECTNAME"
        Public Const ClsModule As String = "MODULE"
        Public Const ClsOBJECT As String = "OBJECT"
        Public Const ClsDOCCREATLEVEL As String = "DOCCREATLEVEL"
        Public Const ClsDefaultCat As String = "DEFAULTCATEGORY"
        Public Const ClsCategoryFilter As String = "CATEGORYFILTER"
        Public Const ClsExtensionId As String = "EXTENSIONID"
        Public Const ClsExtensions As String = "EXTENSIONS"
        Public Const ClsdropboxFolderCreate As String = "dropboxFolderCreate"
        Public Const ClsdropboxFolderLink As String = "dropboxFolderLink"
        Public Const ClsdropboxFileCreate As String = "dropboxFileCreate"
        Public Const ClsdropboxFileLink As String = "dropboxFileLink"
        Public Const ClsdriveFolderCreate As String = "driveFolderCreate"
        Public Const ClsdriveFolderLink As String = "driveFolderLink"
        Public Const ClsdriveFileCreate As String = "driveFileCreate"
        Public Const ClsdriveFileLink As String = "driveFileLink"
        Public Const ClsdiskFolderCreate As String = "diskFolderCreate"
        Public Const ClsdiskFolderLink As String = "diskFolderLink"
        Public Const ClsdiskFileCreate As String = "diskFileCreate"
        Public Const ClsdiskFileLink As String = "diskFileLink"
        ' The flag of creating a document of a type is the type and this (the action Link is its own suffix).
        Public Const ClsCreateSuffix As String = "Create"

        ' Columns of documents and links, and the parameters of spSetDocument / spAppendDocument.
        Public Const ClsDOCGUID As String = "DOCGUID"
        Public Const DOCGUID As String = "DOCGUID"
        Public Const ClsName As String = "NAME"
        Public Const ClsDOCNAME As String = "DOCNAME"
        Public Const DOCEXT As String = "DOCEXT"
        Public Const ClsDOCTYPE As String = "DOCTYPE"
        Public Const ClsDOCPATH As String = "DOCPATH"
        Public Const ClsDOWNPATH As String = "DOWNPATH"
        Public Const DOCPARTIALUPLOAD As String = "DOCPARTIALUPLOAD"
        Public Const ClsCLOUDGUID As String = "CLOUDGUID"
        Public Const ClsCODSUBJUNCTION As String = "CODSUBJUNCTION"
        Public Const ClsCODOBJERP As String = "CODOBJERP"
        Public Const ClsCODCATEGORY2 As String = "CODCATEGORY"
        Public Const ClsCode_Category As String = "CODCATEGORY"
        Public Const ClsCateg As String = "CATEGID"
        Public Const ClsCategory As String = "CATEGORY"
        Public Const ClsMemo As String = "MEMO"
        Public Const ClsDESCRIPTION As String = "DESCRIPTION"
        Public Const ClsCreateDate As String = "CREATEDATE"
        Public Const ClsInProgress As String = "INPROGRESS"
        Public Const ClsIconClass As String = "ICONCLASS"
        ' The origin column; the code compares it with its own name, so that is the origin of the ERP's documents.
        Public Const ClsDOCORIGIN As String = "DOCORIGIN"
        Public Const ClsOrigin As String = "DOCORIGIN"
        Public Const ClsCODDOC As String = "CODDOC"
        Public Const ClsDOCEXTENSION As String = "DOCEXTENSION"
        Public Const ClsDocumentTypeName As String = "DOCTYPENAME"
        Public Const ClsFILE As String = "diskFile"
        Public Const LinkIcon As String = "fa-link"

        ' Pieces of the wheres that find a document's link: [DOCGUID] = '…' AND [OBJECTNAME] = '…' AND [CODSUBJUNCTION|CODOBJERP] = '…'.
        Public Const ClsWHERE As String = "WHERE "
        Public Const DocumentBoxes As String = "[DOCGUID] = '"
        Public Const OBJECTNAME As String = "' AND [OBJECTNAME] = '"
        Public Const CODSUBJUNCTION As String = "' AND [CODSUBJUNCTION] = '"
        Public Const ClsANDCODOBJERP As String = "' AND [CODOBJERP] = '"

        ' SQL ({0} an escaped value).
        Public Const ClsSQL_GetConfiguration001 As String = "select d.*, coalesce(e.[Extensions], '') as [EXTENSIONS] from [documentconfig] d " &
            "left join [Sys_FileExtensions] e on e.[ExtensionId] = d.[EXTENSIONID] where d.[OBJECTNAME] in ('"
        Public Const ClsParenthesis As String = "')"
        Public Const ClsSQL_SetDocumentFLX001 As String = "select e.[Extensions] from [documentconfig] d join [Sys_FileExtensions] e on e.[ExtensionId] = d.[EXTENSIONID] where d.[OBJECTNAME] = '{0}'"
        Public Const ClsSQL_RemoveDocumentFLX001 As String = "select [DOCPATH] from [documents] where [DOCGUID] = '{0}'"
        Public Const ClsSQL_GetCategoriesFLX001 As String = "select [CATEGID], [MEMO] from [documentcategories] order by [MEMO]"
        Public Const ClsSQL_GetCategoriesERP001 As String = ClsSQL_GetCategoriesFLX001
        ' The ERP keeps its files under the folder of the setting ERPDocumentsFolder, named by the box id (guid.ext).
        Public Const ClsSQL_GetDocWithExt001 As String = "select concat([value], '{0}') from [appsettings] where [settingkey] = 'ERPDocumentsFolder'"
        Public Const ClsSQL_RemoveDocumentERP001 As String = "select concat(s.[value], d.[DOCPATH]) as [DOCPATH] from [documents] d " &
            "join [appsettings] s on s.[settingkey] = 'ERPDocumentsFolder' where d.[DOCGUID] = '{0}'"
        Public Const ClsSQL_GetDocExt001 As String = "select [EXTENSIONID] from [documentextensions] where [EXTENSION] = '{0}'"
        Public Const ClsUniqueSeparator As String = "."

        ' Paths and texts: a box path not rooted is taken from the documents' root; names lose the characters a path can't hold.
        Public Const ClsEmptyString As String = ""
        Public Const ClsEmptyExtension As String = ""
        Public Const ClsDOT As String = "."
        Public Const ClsSlash As String = "/"
        Public Const ClsBackslash As String = "\"
        Public Const ClsRoot As String = "~\"
        Public Const ClsUNCPath As String = "~/"
        Public Const ClsUNDERSCORE As String = "_"
        Public Const RemoveCharsRegex As String = "[\\/:*?""<>|#%&{}~]"
        Public Const ClsQuickDownloadDir As String = "~/downloads/"
        Public Const ClsZIPPED As String = "documents_"
        Public Const ClsDocManFolderFormat As String = "yyyyMMdd"
        Public Const ClsZipTimeFormat As String = "HHmmss"
        Public Const ClsZip As String = ".zip"
        Public Const ClsZipFolderLink As String = "window.open('{0}');"

        ' Connections (an unknown id is the configuration one) and the names the error log takes.
        Public Const ClsDataManager As String = "OBRIVIA"
        Public Const ClsDocumentManager As String = "DocumentManager"
        Public Const ClsDownload As String = "Download"
        Public Const ClsDownloadAll As String = "DownloadAll"
        Public Const Attach As String = "Attach"
    End Class

    ''' <summary>Stored procedures of the documents (db/40-documents.sql).</summary>
    Public NotInheritable Class StoredProcedures
        Public Const eSetDocument As String = "spSetDocument"
        Public Const eAppendDocument As String = "spAppendDocument"
    End Class
End Namespace

Namespace OBRIVIA.Objects.Enums.EntityEnums
    ''' <summary>Where an object keeps its documents (documentconfig.STORAGEMODE): here (flx) or in the ERP's register.</summary>
    Public NotInheritable Class DocumentMode
        Public Const eFLX As String = "flx"
    End Class

    ''' <summary>What is done with a document: a new one stored, or one linked from elsewhere.</summary>
    Public NotInheritable Class DocumentAction
        Public Const Create As String = "Create"
        Public Const Link As String = "Link"
    End Class

    ''' <summary>Kinds of document; each has the flags [kind]Create and [kind]Link in documentconfig. Files and photos
    ''' are stored in the object's box, the others keep the link they came with.</summary>
    Public NotInheritable Class eDocumentType
        Public Const eLocal As String = "diskFile"
        Public Const ePhoto As String = "diskPhoto"
        Public Const eAttachment As String = "diskAttachment"
        Public Const eLink As String = "diskFolder"
        Public Const eCloud As String = "dropboxFile"
        Public Const eWebLink As String = "driveFile"
    End Class
End Namespace

Namespace OBRIVIA.Exceptions
    ''' <summary>Messages of the documents' errors.</summary>
    Public NotInheritable Class Err
        Public Const eDocumentNotFoundException As String = "The document was not found."
        Public Const eInsuficientPermissionException As String = "You have no permission on this document."
        Public Const eInvalidDocumentExtensionException As String = "Documents of this type are not allowed here."
        Public Const eDocumentNotInsertedException As String = "The document could not be saved."
        Public Const eDocumentBoxNotInsertedException As String = "The document's box could not be saved."
        Public Const eFlexDocumentBoxNotInsertedException As String = "The document could not be linked to the record."
        Public Const eDocumentBoxWithoutWritePermissionException As String = "The document's file could not be written."
        Public Const eCannotGetDocumentBoxException As String = "The document's box could not be read."
        Public Const eDownloadAllDocumentsException As String = "The documents could not be gathered for download."
        Public Const eMailException As String = "The mail could not be sent."
        Public Const eSendSelectedAttachmentsException As String = "The documents could not be sent."
    End Class
End Namespace

Namespace OBRIVIA.Data
    Partial Public Class DataManager
        ''' <summary>A connection of web.config by id (the configuration one when unknown), without the request's context.</summary>
        Public Sub New(connId As String, useContext As Boolean)
            Me.New(connId)
        End Sub
    End Class
End Namespace

Namespace OBRIVIA.Objects.Settings
    Partial Public Interface IObjectSettings
        ReadOnly Property ParsedDescription As String
    End Interface

    Partial Public Class ObjectSettings
        ''' <summary>How a record is written by InsertProcess.</summary>
        Public Enum eUpdateType
            Standard = 0
        End Enum

        ''' <summary>The description as a text for a record's {fields}; the object's name when it has none.</summary>
        Public ReadOnly Property ParsedDescription As String Implements IObjectSettings.ParsedDescription
            Get
                Return If(Util.IsBlank(Description), ObjectName, Description)
            End Get
        End Property
    End Class
End Namespace

Namespace OBRIVIA.Objects
    Partial Public MustInherit Class EntityBase
        ''' <summary>Runs the entity's reads and writes on that DataManager (one in a transaction, say).</summary>
        Protected Sub UseDataManager(dm As DataManager)
            _dm = dm
        End Sub
    End Class

    Partial Public Class EntityObject
        ''' <summary>A new record whose writes run on the DataManager given (and in its transaction).</summary>
        Public Sub New(objectName As String, token As ConfToken, dm As DataManager)
            Me.New(objectName, Nothing, token)
            UseDataManager(dm)
        End Sub

        ''' <summary>Inserts the values set on a new record into a table of the object (its own, or one with those
        ''' columns). False with LastException on an error.</summary>
        Public Function InsertProcess(tableName As String, updateType As ObjectSettings.eUpdateType, processName As String) As Boolean
            Dim columns = Changed()
            Dim args As New BaseCollection()
            For i = 0 To columns.Count - 1
                args("p" & i) = _values(columns(i))
            Next
            Return Write("insert into [" & tableName.Replace("]", "") & "] (" & String.Join(", ", columns.Select(Function(c) "[" & c & "]")) & ") values (" &
                         String.Join(", ", columns.Select(Function(c, i) "@p" & i)) & ")", args, False, Nothing)
        End Function

        ''' <summary>Deletes the record, found by its keys, from a table of the object. False with LastException on an error.</summary>
        Public Function DeleteProcess(tableName As String) As Boolean
            Dim args As New BaseCollection()
            Return Write("delete from [" & tableName.Replace("]", "") & "] where " & KeyWhere(args), args, False, Nothing)
        End Function
    End Class
End Namespace

Namespace OBRIVIA.Utilities.General
    Partial Public NotInheritable Class Util
        ''' <summary>An image file as a data URI (base64), to put into a mail; blank when there is no such file.</summary>
        Public Shared Function imgPathToB64(path As String) As String
            If IsBlank(path) OrElse Not IO.File.Exists(path) Then Return String.Empty
            Return "data:" & MimeMapping.GetMimeMapping(path) & ";base64," & Convert.ToBase64String(IO.File.ReadAllBytes(path))
        End Function
    End Class
End Namespace
