Imports OBRIVIA.Configuration.Tokens
Imports OBRIVIA.Data
Imports OBRIVIA.Environment
Imports OBRIVIA.Globals.Consts
Imports OBRIVIA.Objects
Imports OBRIVIA.Objects.Enums.EntityEnums
Imports OBRIVIA.Utilities
Imports OBRIVIA.Utilities.General
Imports OBRIVIA.Utilities.SQL
Imports OBRIVIA.Web

#Region "Documentagem"
''' <summary>
''' Groups the shared document operations for business records. Each public entry point reads the
''' record type's configuration through GetConfiguration and sends the call to an FLX or an ERP
''' variant, chosen by StorageMode. The nested result classes carry the outcome back to the caller.
''' When access is refused, the variants return a result flagged with errors; other failures go
''' through LocalizedException.
''' </summary>
Public Class DocumentManager

#Region "Documents"

    ''' <summary>
    ''' Takes ObjectId before ObjectName, which is the reverse of DownloadAllDocuments. The storage
    ''' mode is read straight from GetConfiguration's result. If no configuration row exists for
    ''' ObjectName, GetConfiguration returns Nothing and reading StorageMode throws a
    ''' NullReferenceException; this method has no Try of its own to wrap it.
    ''' </summary>
    Shared Function GetDocument(ObjectId As String, ObjectName As String, Optional DocGuid As String = Nothing, Optional AdditionalWhere As String = Nothing, Optional CategoryId As String = "") As DocumentManager.DocumentResult()

        Dim _DocumentMode As String = GetConfiguration(ObjectName).StorageMode

        ' AdditionalWhere reaches this method encrypted and is decrypted before anything else.
        ' After that, every "?" becomes a single quote. For example, a decrypted text of CATEG=?7
        ' becomes CATEG='7. The variant methods later add a closing quote, which gives CATEG='7'.
        If Not Util.IsBlank(AdditionalWhere) Then AdditionalWhere = New Cryptography.Encryption().DeCrypt(AdditionalWhere)
        If Not Util.IsBlank(AdditionalWhere) AndAlso AdditionalWhere.Contains("?") Then
            AdditionalWhere = AdditionalWhere.Replace("?", "'")
        End If

        ' Only an exact match with DocumentMode.eFLX takes the FLX path. Any other value goes to
        ' the ERP variant, including a blank StorageMode.
        If _DocumentMode = DocumentMode.eFLX Then
            Return GetDocumentFLX(ObjectId, ObjectName, DocGuid, AdditionalWhere, CategoryId)
        Else
            Return GetDocumentERP(ObjectId, ObjectName, DocGuid, AdditionalWhere, CategoryId)
        End If

    End Function

    ''' <summary>
    ''' Builds the FLX document list for one parent record. Access needs two things: the FLX
    ''' permission entity must allow viewing the collection, and the parent record must be viewable.
    ''' On success the array holds one entry per row, in row order. An empty array means no
    ''' documents were found. A single entry with permissionError and documentError set means access
    ''' was refused.
    ''' </summary>
    Private Shared Function GetDocumentFLX(ObjParentId As String, ObjParentName As String, Optional docGuid As String = Nothing, Optional AdditionalWhere As String = Nothing, Optional CategoryId As String = "") As DocumentManager.DocumentResult()

        Try

            Dim _ret() As DocumentManager.DocumentResult = New DocumentResult() {}
            ' Built with only the token, this entity serves as the permission gate for the whole
            ' document collection.
            Dim permFlex As New EntityObject(OBRIVIA.Globals.Consts.ClsFlexEntityRecordPemission, OBRIVIA.Web.GlobalVars.ConfToken)
            Dim objDoc As New EntityObject(OBRIVIA.Globals.Consts.ClsEntityFlexDocument, OBRIVIA.Globals.Consts.ClsOBJECTNAME & "='" & SqlEscape(ObjParentName) & "'", OBRIVIA.Web.GlobalVars.ConfToken)
            Dim objParent As New EntityObject(ObjParentName, objDoc(OBRIVIA.Globals.Consts.ClsModule).ToString & ".CODE='" & SqlEscape(ObjParentId) & "'", OBRIVIA.Web.GlobalVars.ConfToken)

            ' Both checks are needed. A user who may list documents in general still sees nothing
            ' for a record they cannot view.
            If permFlex.CanViewCollection AndAlso objParent.CanView Then
                Dim strWhere As String = "WHERE [CODOBJERP]='" & SqlEscape(ObjParentId) & "' AND FWORKSDOCUMENTFLEX.OBJECTNAME='" & SqlEscape(ObjParentName) & "'"
                ' Only one extra filter is applied. docGuid has priority, then AdditionalWhere,
                ' then CategoryId. docGuid is tested with IsNothing, so an empty string still adds
                ' a [DOCGUID]='' condition.
                If Not IsNothing(docGuid) Then
                    strWhere &= " AND [DOCGUID]='" & SqlEscape(docGuid) & "'"
                ElseIf Not Util.IsBlank(AdditionalWhere) Then
                    ' The decrypted text is inserted as it is, followed by a closing quote. So it
                    ' must end inside an open quoted value, as in the CATEG='7 example traced in
                    ' GetDocument.
                    strWhere &= " AND " & AdditionalWhere & "'"
                ElseIf Not String.IsNullOrEmpty(CategoryId) Then
                    strWhere &= " AND CATEGID='" & SqlEscape(CategoryId) & "'"
                End If

                ' CurrentIndex is the next free slot. ReDim Preserve grows the array by one
                ' element per row, so the order of the result follows the order of the data view.
                Dim CurrentIndex As Integer = 0

                Dim dt As DataTable = New EntityCollection("EFWORKSDOCUMENTFLEX", strWhere, OBRIVIA.Web.GlobalVars.ConfToken).GetDataView(App.Strings.StringTable.CachedString791(), 0, 5000, OBRIVIA.Globals.Consts.ClsEmptyString, OBRIVIA.Globals.Consts.ClsEmptyString)

                ' A DBNull creation date makes Convert.ToDateTime throw. The whole call then ends
                ' in the Catch below rather than skipping that row.
                For Each dr As DataRow In dt.Rows
                    Dim doc As New DocumentManager.DocumentResult With {
                        .docGuid = dr(OBRIVIA.Globals.Consts.ClsDOCGUID).ToString(),
                        .name = dr(OBRIVIA.Globals.Consts.ClsName).ToString(),
                        .creationDate = Convert.ToDateTime(dr(OBRIVIA.Globals.Consts.ClsCreateDate)),
                        .category = (dr(OBRIVIA.Globals.Consts.ClsCategory)).ToString(),
                        .categoryId = (dr(OBRIVIA.Globals.Consts.ClsCateg)).ToString(),
                        .description = (dr(OBRIVIA.Globals.Consts.ClsMemo)).ToString(),
                        .origin = dr(OBRIVIA.Globals.Consts.CLsOrigin).ToString(),
                        .iconClass = dr(OBRIVIA.Globals.Consts.CLsIconClass).ToString()
                    }
                    ' inProgress is filled only when the view has that column. Otherwise it keeps
                    ' its default of False.
                    If dt.Columns.Contains(OBRIVIA.Globals.Consts.ClsInProgress) Then doc.inProgress = CBool(dr(OBRIVIA.Globals.Consts.ClsInProgress))
                    ' The extension runs from the last ClsDOT in the stored path to the end, with
                    ' the separator included. A path without ClsDOT leaves extension at its
                    ' default.
                    If dr(OBRIVIA.Globals.Consts.ClsDOCPATH).ToString.Contains(OBRIVIA.Globals.Consts.ClsDOT) Then
                        doc.extension = dr(OBRIVIA.Globals.Consts.ClsDOCPATH).ToString.Substring(dr(OBRIVIA.Globals.Consts.ClsDOCPATH).ToString.LastIndexOf(OBRIVIA.Globals.Consts.ClsDOT))
                    End If
                    doc.documentType = (dr(OBRIVIA.Globals.Consts.ClsDOCTYPE)).ToString()

                    ' The stored path is relative, so it is mapped to a physical location first.
                    ' The link stays valid for one hour, and the file is kept after it is
                    ' downloaded.
                    Dim _download As New Download With {
                        .Path = OBRIVIA.Web.GlobalVars.ConfToken.MapDocumentPath(dr(OBRIVIA.Globals.Consts.ClsDOCPATH).ToString()),
                        .DeleteAfterDownload = False,
                        .ExpiredDate = DateAndTime.Now.AddHours(1)
                    }
                    ' downloadLink and path are filled by two separate GetLink calls made with the
                    ' same arguments.
                    doc.downloadLink = _download.GetLink(False, Nothing)
                    doc.path = _download.GetLink(False, Nothing)

                    ReDim Preserve _ret(CurrentIndex)
                    _ret.SetValue(doc, CurrentIndex)
                    CurrentIndex += 1
                Next
                ' If no rows came back, this is the empty array created at the start. That is
                ' distinct from the one-element error array returned on refusal.
                Return _ret
            Else
                Dim ret As New DocumentResult With {
                    .permissionError = True,
                    .documentError = True
                }
                ReDim Preserve _ret(0)
                _ret.SetValue(ret, 0)
                Return _ret
            End If

        Catch ex As Exception
            ' Every failure, including a missing module column on objDoc, is passed to
            ' ThrowLocalizedException with error severity.
            Exceptions.LocalizedException.ThrowLocalizedException(ex, Exceptions.LocalizedException.SeverityTypes.eError)
        End Try
    End Function

    ''' <summary>
    ''' ERP counterpart of GetDocumentFLX. It differs in these ways: permissions come from the ERP
    ''' document entity; the object name in the filter is taken from the configuration's ClsOBJECT
    ''' column; only rows of origin ClsDocOrigin are kept; and document paths are used without
    ''' MapDocumentPath.
    ''' </summary>
    Private Shared Function GetDocumentERP(ObjParentId As String, ObjParentName As String, Optional docGuid As String = Nothing, Optional additionalWhere As String = Nothing, Optional CategoryId As String = "") As DocumentManager.DocumentResult()

        Try

            Dim _ret() As DocumentResult = New DocumentResult() {}
            Dim permErp As New EntityObject(OBRIVIA.Globals.Consts.ClsEntityDocumentErp, OBRIVIA.Web.GlobalVars.ConfToken)
            Dim objDoc As EntityObject = New OBRIVIA.Objects.EntityObject(OBRIVIA.Globals.Consts.ClsEntityFlexDocument, OBRIVIA.Globals.Consts.ClsOBJECTNAME & "='" & SqlEscape(ObjParentName) & "'", OBRIVIA.Web.GlobalVars.ConfToken)
            Dim objParent As New EntityObject(ObjParentName, objDoc(OBRIVIA.Globals.Consts.ClsModule).ToString & ".CODE='" & SqlEscape(ObjParentId) & "'", OBRIVIA.Web.GlobalVars.ConfToken)

            If permErp.CanViewCollection AndAlso objParent.CanView Then

                ' The OBJECTNAME filter uses the configured ERP object name, not ObjParentName.
                ' This matches SetDocumentERP and LinkDocument, which store
                ' ConfigResult.ERPObjectName, itself read from the same ClsOBJECT column.
                Dim strWhere As String = "WHERE CODOBJERP='" & SqlEscape(ObjParentId) & "' AND FWORKSDOCUMENTERPFLEX.OBJECTNAME='" & objDoc(OBRIVIA.Globals.Consts.ClsOBJECT).ToString & "'"

                If Not IsNothing(docGuid) Then
                    strWhere &= " AND [DOCGUID]='" & SqlEscape(docGuid) & "'"
                ElseIf Not Util.IsBlank(additionalWhere) Then
                    strWhere &= " AND " & additionalWhere & "'"
                ElseIf Not String.IsNullOrEmpty(CategoryId) Then
                    strWhere &= " AND CATEGID='" & SqlEscape(CategoryId) & "'"
                End If

                Dim CurrentIndex As Integer = 0

                ' This reads the ERP view named in the query, while the FLX branch reads
                ' EFWORKSDOCUMENTFLEX. The same filter precedence applies to both.
                Dim dt As DataTable = New EntityCollection("FWORKSDOCUMENTERPFLEX", strWhere, OBRIVIA.Web.GlobalVars.ConfToken).GetDataView(App.Strings.StringTable.CachedString791(), 0, 5000, OBRIVIA.Globals.Consts.ClsEmptyString, OBRIVIA.Globals.Consts.ClsEmptyString)

                For Each dr As DataRow In dt.Rows

                    ' This keeps only documents carrying the origin that SetDocumentERP writes.
                    ' Skipped rows do not advance CurrentIndex, so the array has no gaps.
                    If dr(OBRIVIA.Globals.Consts.ClsDOCORIGIN).ToString() = OBRIVIA.Globals.Consts.ClsDocOrigin Then

                        Dim Doc As New DocumentManager.DocumentResult With {
                            .docGuid = dr(OBRIVIA.Globals.Consts.ClsDOCGUID).ToString(),
                            .name = dr(OBRIVIA.Globals.Consts.ClsName).ToString(),
                            .creationDate = Convert.ToDateTime(dr(OBRIVIA.Globals.Consts.ClsCreateDate)),
                            .category = (dr(OBRIVIA.Globals.Consts.ClsCategory)).ToString(),
                            .categoryId = (dr(OBRIVIA.Globals.Consts.ClsCateg)).ToString(),
                            .description = dr(OBRIVIA.Globals.Consts.ClsDESCRIPTION).ToString(),
                            .origin = dr(OBRIVIA.Globals.Consts.ClsDOCORIGIN).ToString(),
                            .iconClass = dr(OBRIVIA.Globals.Consts.CLsIconClass).ToString()
                        }

                        ' The extension is computed in the same way as in the FLX branch, from the
                        ' last ClsDOT in DOCPATH.
                        If dr(OBRIVIA.Globals.Consts.ClsDOCPATH).ToString.Contains(OBRIVIA.Globals.Consts.ClsDOT) Then
                            Doc.extension = dr(OBRIVIA.Globals.Consts.ClsDOCPATH).ToString.Substring(dr(OBRIVIA.Globals.Consts.ClsDOCPATH).ToString.LastIndexOf(OBRIVIA.Globals.Consts.ClsDOT))
                        End If

                        ' Here the type comes from the view's document type name column, while the
                        ' FLX branch reads the raw DOCTYPE.
                        Doc.documentType = dr(OBRIVIA.Globals.Consts.ClsDocumentTypeName).ToString()
                        ' DOCPATH is used as the view returns it, with no MapDocumentPath call.
                        Dim _download As New Download With {
                            .Path = dr(OBRIVIA.Globals.Consts.ClsDOCPATH).ToString(),
                            .DeleteAfterDownload = False,
                            .ExpiredDate = DateAndTime.Now().AddHours(1)
                        }
                        Doc.downloadLink = _download.GetLink()
                        Doc.path = _download.GetLink()

                        ReDim Preserve _ret(CurrentIndex)
                        _ret.SetValue(Doc, CurrentIndex)
                        CurrentIndex += 1
                    End If
                Next
                ' Holds only the matching-origin rows. It is empty when none qualified.
                Return _ret

            Else
                ' Refusal has the same shape as in the FLX branch: a single element with both
                ' flags set.
                Dim ret As New DocumentResult With {
                    .permissionError = True,
                    .documentError = True
                }
                ReDim Preserve _ret(0)
                _ret.SetValue(ret, 0)
                Return _ret

            End If

        Catch ex As Exception
            Exceptions.LocalizedException.ThrowLocalizedException(ex, Exceptions.LocalizedException.SeverityTypes.eError)
        End Try
    End Function

    ''' <summary>
    ''' Appends one base64 chunk to an existing document file, so a large upload can arrive in
    ''' pieces. The chunks must be sent in order, because each call writes at the end of the file.
    ''' The FLX or ERP helper finds the file path and checks view and insert rights. The last chunk
    ''' in FLX mode also runs a stored procedure for the document. The method returns True when it
    ''' succeeds.
    ''' </summary>
    Shared Function AppendToDocument(ObjectName As String, ObjectId As String, DocumentId As String, Base64 As String, LastAppend As Boolean) As Boolean

        Dim _SupraUser As New OBRIVIA.Security.Impersonate

        Try
            ' Impersonation is started before the path is resolved and undone in Finally, so it
            ' stays active for both the file write and the database calls.
            _SupraUser.startImpersonation()

            Dim _Result As DocumentManager.ConfigResult = GetConfiguration(ObjectName)

            Dim DocumentPath As String = OBRIVIA.Globals.Consts.ClsEmptyString

            If _Result.StorageMode = DocumentMode.eFLX Then
                ' Both helpers throw a LocalizedException when the document is not found or rights
                ' are lacking, so DocumentPath is only used once it has been resolved.
                DocumentPath = AppendToDocumentFLX(ObjectName, ObjectId, DocumentId)
            Else
                DocumentPath = AppendToDocumentERP(ObjectName, ObjectId, DocumentId)
            End If

            ' The chunk is decoded before the file is opened. Malformed base64 therefore throws
            ' before anything is written.
            Dim _arrBase64 As Byte() = System.Convert.FromBase64String(Base64)
            ' FileMode.Append creates the file if it is missing and places the stream at its end.
            ' FileShare.ReadWrite lets other handles keep the file open while this chunk is
            ' written.
            Dim _fs As New System.IO.FileStream(DocumentPath, System.IO.FileMode.Append, System.IO.FileAccess.Write, System.IO.FileShare.ReadWrite)
            _fs.Write(_arrBase64, 0, _arrBase64.Length)
            _fs.Close()

            ' This step is only reached after the final chunk in FLX mode. It passes the document
            ' GUID to eAppendDocument. ERP mode has no step of this kind.
            If LastAppend AndAlso _Result.StorageMode = DocumentMode.eFLX Then
                Dim _configParams As New OBRIVIA.Utilities.General.BaseCollection
                _configParams.Add(OBRIVIA.Globals.Consts.DOCGUID, DocumentId)
                Dim _dataM As New OBRIVIA.Data.DataManager(OBRIVIA.Globals.Consts.ClsDataManager, False)
                _dataM.ExecuteStored(OBRIVIA.Globals.StoredProcedures.eAppendDocument, _configParams)
            End If

            Return True

        Catch ex As Exception
            Exceptions.LocalizedException.ThrowLocalizedException(ex, Exceptions.LocalizedException.SeverityTypes.eError)
        Finally
            _SupraUser.undoImpersonation()
        End Try

    End Function

    Private Shared Function AppendToDocumentERP(ObjectName As String, ObjectId As String, DocumentId As String) As String

        Dim DocumentPath As String = Nothing

        Try

            Dim permErp As New EntityObject(OBRIVIA.Globals.Consts.ClsEntityDocumentErp, OBRIVIA.Web.GlobalVars.ConfToken)
            Dim objDoc As New EntityObject(OBRIVIA.Globals.Consts.ClsEntityFlexDocument, OBRIVIA.Globals.Consts.ClsOBJECTNAME & "='" & SqlEscape(ObjectName) & "'", OBRIVIA.Web.GlobalVars.ConfToken)
            Dim objParent As New EntityObject(ObjectName, objDoc(OBRIVIA.Globals.Consts.ClsModule).ToString & ".CODE='" & SqlEscape(ObjectId) & "'", OBRIVIA.Web.GlobalVars.ConfToken)

            ' Three conditions must all hold: the user can view the ERP document collection, can
            ' insert into it, and can view the parent record.
            If permErp.CanViewCollection AndAlso permErp.CanInsert AndAlso objParent.CanView Then

                ' The filter matches on the parent code, the configured ERP object name and the
                ' document GUID. So a GUID that belongs to a different record is reported as not
                ' found.
                Dim strWhere As String = OBRIVIA.Globals.Consts.ClsWHERE & OBRIVIA.Globals.Consts.ClsCODOBJERP & "='" & SqlEscape(ObjectId) & "' AND FWORKSDOCUMENTERPFLEX.OBJECTNAME='" & objDoc(OBRIVIA.Globals.Consts.ClsOBJECT).ToString & "'"
                strWhere &= " AND " & OBRIVIA.Globals.Consts.ClsDOCGUID & "='" & SqlEscape(DocumentId) & "'"
                Dim objDocERPColl As New EntityCollection("FWORKSDOCUMENTERPFLEX", strWhere, OBRIVIA.Web.GlobalVars.ConfToken)

                ' The view is sorted by DOCGUID and its first row is taken. If several links
                ' match, one path is chosen in a predictable way.
                Dim dv As New DataView(objDocERPColl.GetDataView(App.Strings.StringTable.CachedString791(), 0, 5000, OBRIVIA.Globals.Consts.ClsEmptyString, OBRIVIA.Globals.Consts.ClsEmptyString)) With {
                    .Sort = OBRIVIA.Globals.Consts.ClsDOCGUID
                }

                If dv.Count > 0 Then
                    ' The stored path is relative and is mapped through the token before it is
                    ' returned.
                    DocumentPath = OBRIVIA.Web.GlobalVars.ConfToken.MapDocumentPath(dv(0)(OBRIVIA.Globals.Consts.ClsDOCPATH).ToString())
                Else
                    Throw New Exceptions.LocalizedException(Exceptions.Err.eDocumentNotFoundException, Exceptions.LocalizedException.SeverityTypes.eError)
                End If

            Else
                Throw New Exceptions.LocalizedException(Exceptions.Err.eInsuficientPermissionException, Exceptions.LocalizedException.SeverityTypes.eError)
            End If

        Catch ex As Exception
            Exceptions.LocalizedException.ThrowLocalizedException(ex, Exceptions.LocalizedException.SeverityTypes.eError)
        End Try

        ' Reached with a mapped path only on the success branch above.
        Return DocumentPath

    End Function

    ''' <summary>
    ''' FLX counterpart of AppendToDocumentERP. It filters on the caller's ObjectName rather than a
    ''' configured ERP name. It takes the first row of the unsorted table and returns the mapped
    ''' physical path. DownloadAllDocumentsFLX and sendSelectedDocumentsFLX also use it to locate
    ''' files.
    ''' </summary>
    Private Shared Function AppendToDocumentFLX(ObjectName As String, ObjectId As String, DocumentId As String) As String

        Dim DocumentPath As String = Nothing

        Try

            Dim permFlex As New EntityObject(OBRIVIA.Globals.Consts.ClsFlexEntityRecordPemission, OBRIVIA.Web.GlobalVars.ConfToken)
            Dim objDoc As New EntityObject(OBRIVIA.Globals.Consts.ClsEntityFlexDocument, OBRIVIA.Globals.Consts.ClsOBJECTNAME & "='" & SqlEscape(ObjectName) & "'", OBRIVIA.Web.GlobalVars.ConfToken)
            Dim objParent As New EntityObject(ObjectName, objDoc(OBRIVIA.Globals.Consts.ClsModule).ToString & ".CODE='" & SqlEscape(ObjectId) & "'", OBRIVIA.Web.GlobalVars.ConfToken)

            ' The same three-way rule as the ERP helper, applied to the FLX permission entity.
            If permFlex.CanViewCollection AndAlso permFlex.CanInsert AndAlso objParent.CanView Then

                Dim strWhere As String = OBRIVIA.Globals.Consts.ClsWHERE & OBRIVIA.Globals.Consts.ClsCODOBJERP & "='" & SqlEscape(ObjectId) & "' AND FWORKSDOCUMENTFLEX.OBJECTNAME='" & SqlEscape(ObjectName) & "'"
                strWhere &= " AND [DOCGUID]='" & SqlEscape(DocumentId) & "'"
                Dim dt As DataTable = New EntityCollection("EFWORKSDOCUMENTFLEX", strWhere, OBRIVIA.Web.GlobalVars.ConfToken).GetDataView(App.Strings.StringTable.CachedString791(), 0, 5000, OBRIVIA.Globals.Consts.ClsEmptyString, OBRIVIA.Globals.Consts.ClsEmptyString)

                ' If several rows match, the first row of the returned table is used.
                If dt.Rows.Count > 0 Then
                    Dim doc As DataRow = dt.Rows(0)
                    DocumentPath = OBRIVIA.Web.GlobalVars.ConfToken.MapDocumentPath(doc(OBRIVIA.Globals.Consts.ClsDOCPATH).ToString())
                Else
                    Throw New Exceptions.LocalizedException(Exceptions.Err.eDocumentNotFoundException, Exceptions.LocalizedException.SeverityTypes.eError)
                End If

            Else
                Throw New Exceptions.LocalizedException(Exceptions.Err.eInsuficientPermissionException, Exceptions.LocalizedException.SeverityTypes.eError)
            End If


        Catch ex As Exception
            Exceptions.LocalizedException.ThrowLocalizedException(ex, Exceptions.LocalizedException.SeverityTypes.eError)
        End Try

        Return DocumentPath

    End Function

    ''' <summary>
    ''' Entry point for adding a document. The default category comes from configuration and is
    ''' passed to both variants. Only FLX receives PartialUpload. Only ERP receives ERPObjectName,
    ''' which it stores as the link's object name. ConfToken can be Nothing, but both variants call
    ''' its methods when writing a file.
    ''' </summary>
    Shared Function SetDocument(ObjectName As String, ObjectId As String, DocumentName As String, DocumentType As String, Base64 As String, CloudId As String, CloudLink As String, DownloadLink As String, DocAction As String, PartialUpload As Boolean, Optional IgnoreIfExists As Boolean = False, Optional ConfToken As ConfToken = Nothing, Optional CategoryId As String = "") As DocumentManager.DocumentResult
        Dim _Result As DocumentManager.ConfigResult = GetConfiguration(ObjectName)

        If _Result.StorageMode = DocumentMode.eFLX Then
            Return SetDocumentFLX(ObjectName, ObjectId, DocumentName, DocumentType, Base64, CloudId, CloudLink, DownloadLink, DocAction, _Result.DefaultCategoryId, PartialUpload, IgnoreIfExists, ConfToken, CategoryId)
        Else
            Return SetDocumentERP(ObjectName, _Result.ERPObjectName, ObjectId, DocumentName, DocumentType, Base64, CloudId, CloudLink, DownloadLink, DocAction, _Result.DefaultCategoryId, IgnoreIfExists, ConfToken, CategoryId)
        End If

    End Function

    ''' <summary>
    ''' Public FLX upload. The steps run in this order: check rights and extension; look up the
    ''' permission flag for the action and type; build a unique target path for local or photo
    ''' files; record the document through eSetDocument; and only after that write the bytes. The
    ''' result is filled from the row the procedure returns. Most refusals come back as flagged
    ''' results, but a disallowed extension throws.
    ''' </summary>
    Shared Function SetDocumentFLX(ObjectName As String, ObjectId As String, DocumentName As String, DocumentType As String, Base64 As String, CloudId As String, CloudLink As String, DownloadLink As String, DocAction As String, DefaultCategory As String, PartialUpload As Boolean, Optional IgnoreIfExists As Boolean = False, Optional ConfToken As ConfToken = Nothing, Optional CategoryId As String = "") As DocumentManager.DocumentResult
        Dim _SupraUser As New OBRIVIA.Security.Impersonate

        Try

            Dim _ret As New System.Data.DataTable
            Dim Doc As New DocumentManager.DocumentResult
            Dim permFlex As EntityObject
            Dim objDoc As EntityObject
            Dim objParent As EntityObject
            Dim arrBase64 As Byte() = Nothing
            Dim _uniqueName As Integer
            Dim DocumentBoxPath As String
            Dim DocumentExtension As String
            Dim DocumentNameWithoutExt As String
            Dim DocumentPath As String
            Dim _suffix As String
            ' The regular expression removes unwanted characters from the base file name. The
            ' extension is split off first, so it is not affected.
            Dim _regexChars As New System.Text.RegularExpressions.Regex(RemoveCharsRegex)

            _SupraUser.startImpersonation()

            ' From here on the caller's ConfToken is used, not the global token that the read
            ' methods use.
            permFlex = New EntityObject(ClsFlexEntityRecordPemission, ConfToken)
            objDoc = New EntityObject(ClsEntityFlexDocument, ClsOBJECTNAME & "='" & SqlEscape(ObjectName) & "'", ConfToken)
            objParent = New EntityObject(ObjectName, objDoc(ClsModule).ToString & ".CODE='" & SqlEscape(ObjectId) & "'", ConfToken)

            If permFlex.CanInsert AndAlso objParent.CanView Then

                ' The allowed extensions come back as a single value separated by "|". Both the
                ' list and the file's extension are lowercased, so the check ignores case.
                Dim _allowedFiles As String = Convert.ToString(permFlex.DataManager.GetValue(String.Format(ClsSQL_SetDocumentFLX001, SqlEscape(ObjectName))))
                Dim arrAllowedFiles = _allowedFiles.ToLower.Split("|"c)

                ' A name without ClsDOT gives an extension of ClsEmptyString here. It can pass
                ' only if the list contains that value or the whole list equals ClsEmptyExtension.
                Dim _ext As String = If(DocumentName.Contains(ClsDOT), DocumentName.Substring(DocumentName.LastIndexOf(ClsDOT)).ToLower, ClsEmptyString)

                ' A match in the list, or a list equal to ClsEmptyExtension, lets the upload
                ' through. Any other case throws eInvalidDocumentExtensionException further down.
                If arrAllowedFiles.Contains(_ext) Or _allowedFiles = ClsEmptyExtension Then

                    ' Only the Create and Link actions are accepted. Any other DocAction returns
                    ' documentError without throwing.
                    Select Case DocAction
                        Case DocumentAction.Create
                            ' The name of the flag column is built from the type plus a suffix.
                            ' For example, a type T with the Create action reads column T &
                            ' ClsCreateSuffix. The Link action reads T & DocumentAction.Link.
                            _suffix = (DocumentType & ClsCreateSuffix)
                        Case DocumentAction.Link
                            _suffix = (DocumentType & DocumentAction.Link)
                        Case Else
                            Doc.documentError = True
                            Return Doc
                    End Select

                    ' When the configuration flag for this type and action is false, the upload is
                    ' refused with documentError only. permissionError is not set.
                    If Convert.ToBoolean(objDoc(_suffix)) Then

                        ' If a name without ClsDOT passed the extension check, it fails here.
                        ' LastIndexOf returns -1 and Substring throws, which ends as a localized
                        ' error.
                        DocumentExtension = DocumentName.Substring(DocumentName.LastIndexOf(ClsDOT)).ToLower
                        DocumentName = _regexChars.Replace(DocumentName.Substring(0, DocumentName.LastIndexOf(ClsDOT)), ClsEmptyString)
                        ' Holds the cleaned base name. The loop below can change it by adding a
                        ' number, while DocumentName stays as the root.
                        DocumentNameWithoutExt = DocumentName

                        Select Case DocumentType
                            Case eDocumentType.eLocal, eDocumentType.ePhoto

                                ' The bytes are decoded only for local and photo documents. For
                                ' other types arrBase64 stays Nothing, and it is only written for
                                ' these two types.
                                arrBase64 = System.Convert.FromBase64String(Base64)
                                _uniqueName = 0
                                ' The base folder for the record type comes from its configuration
                                ' row. A blank value refuses the upload with documentError.
                                DocumentBoxPath = Convert.ToString(objDoc(OBRIVIA.Globals.Consts.ClsDOCPATH))

                                If DocumentBoxPath.Length <> 0 Then
                                    ' A trailing separator is added when missing. The kind depends
                                    ' on the path: one that contains ClsSlash gets ClsSlash, and
                                    ' any other gets ClsBackslash.
                                    If Not DocumentBoxPath.EndsWith(ClsBackslash) AndAlso Not DocumentBoxPath.EndsWith(ClsSlash) Then
                                        If DocumentBoxPath.Contains(ClsSlash) Then
                                            DocumentBoxPath &= ClsSlash
                                        Else
                                            DocumentBoxPath &= ClsBackslash
                                        End If
                                    End If

                                    ' A path that does not start with ClsRoot or ClsUNCPath gets a
                                    ' prefix: ClsUNCPath if it contains ClsSlash, ClsRoot
                                    ' otherwise.
                                    If Not DocumentBoxPath.StartsWith(ClsRoot) AndAlso Not DocumentBoxPath.StartsWith(ClsUNCPath) Then
                                        If DocumentBoxPath.Contains(ClsSlash) Then
                                            DocumentBoxPath = ClsUNCPath & DocumentBoxPath
                                        Else
                                            DocumentBoxPath = ClsRoot & DocumentBoxPath
                                        End If
                                    End If

                                    ' With the level flag set, each parent record gets its own
                                    ' subfolder, named after ObjectId, using the same separator
                                    ' rule. For example, base B with ObjectId 42 gives B, then 42,
                                    ' then a separator.
                                    If CBool(objDoc(OBRIVIA.Globals.Consts.ClsDOCCREATLEVEL)) Then
                                        If DocumentBoxPath.Contains(ClsSlash) Then
                                            DocumentBoxPath = DocumentBoxPath & ObjectId & ClsSlash
                                        Else
                                            DocumentBoxPath = DocumentBoxPath & ObjectId & ClsBackslash
                                        End If
                                    End If
                                Else
                                    Doc.documentError = True
                                    Return Doc
                                End If

                                ' The folder path is passed through the parent record's
                                ' ParseString. Everything below works on that output.
                                DocumentBoxPath = objParent.ParseString(DocumentBoxPath, False)

                                ' CreateDirectory also builds any missing intermediate folders of
                                ' the mapped path.
                                If Not IO.Directory.Exists(ConfToken.MapDocumentPath(DocumentBoxPath)) Then
                                    Call System.IO.Directory.CreateDirectory(ConfToken.MapDocumentPath(DocumentBoxPath))
                                End If

                                ' This loop finds a free file name. If report plus the extension
                                ' exists, the next try is report & ClsUNDERSCORE & 1, then 2, and
                                ' so on. Each try is built from DocumentName, so the numbers never
                                ' pile up.
                                While System.IO.File.Exists(ConfToken.MapDocumentPath(DocumentBoxPath & DocumentNameWithoutExt & DocumentExtension))
                                    ' With IgnoreIfExists set, the first existing name ends the
                                    ' call with an empty result that has no error flags. No row is
                                    ' recorded and nothing is written.
                                    If IgnoreIfExists Then
                                        Return Doc
                                    End If

                                    _uniqueName += 1
                                    DocumentNameWithoutExt = DocumentName & ClsUNDERSCORE & _uniqueName
                                End While

                                DocumentPath = DocumentBoxPath & DocumentNameWithoutExt & DocumentExtension
                                DownloadLink = DocumentPath

                            ' Link and cloud types store the caller's CloudLink as the path and
                            ' keep the caller's DownloadLink. No file is written for them.
                            Case eDocumentType.eAttachment, eDocumentType.eLink, eDocumentType.eCloud, eDocumentType.eWebLink
                                DocumentPath = CloudLink

                            Case Else
                                Doc.documentError = True
                                Return Doc
                        End Select

                        ' The stored procedure receives the final unique base name and the
                        ' extension separately, plus the relative path and the download path.
                        Dim _Params As New OBRIVIA.Utilities.General.BaseCollection
                        _Params.Add(OBRIVIA.Globals.Consts.ClsDOCNAME, DocumentNameWithoutExt)
                        _Params.Add(OBRIVIA.Globals.Consts.DOCEXT, DocumentExtension)
                        _Params.Add(OBRIVIA.Globals.Consts.ClsOBJECTNAME, ObjectName)
                        _Params.Add(OBRIVIA.Globals.Consts.ClsDOCTYPE, DocumentType)
                        _Params.Add(OBRIVIA.Globals.Consts.ClsCODSUBJUNCTION, ObjectId)
                        _Params.Add(OBRIVIA.Globals.Consts.ClsDOCPATH, DocumentPath)
                        _Params.Add(OBRIVIA.Globals.Consts.ClsDOWNPATH, DownloadLink)
                        _Params.Add(OBRIVIA.Globals.Consts.DOCPARTIALUPLOAD, PartialUpload)

                        ' A CloudId of Nothing is stored as a database null rather than as an
                        ' empty string.
                        If (CloudId Is Nothing) Then
                            _Params.Add(OBRIVIA.Globals.Consts.ClsCLOUDGUID, DBNull.Value)
                        Else
                            _Params.Add(OBRIVIA.Globals.Consts.ClsCLOUDGUID, CloudId)
                        End If

                        ' The category is chosen in this order: the explicit CategoryId, then the
                        ' configured default, then a database null.
                        If Not Util.IsBlank(CategoryId) Then
                            _Params.Add(OBRIVIA.Globals.Consts.ClsCODCATEGORY2, CategoryId)
                        ElseIf Not Util.IsBlank(DefaultCategory) Then
                            _Params.Add(OBRIVIA.Globals.Consts.ClsCODCATEGORY2, DefaultCategory)
                        Else
                            _Params.Add(OBRIVIA.Globals.Consts.ClsCODCATEGORY2, DBNull.Value)
                        End If

                        ' The row is recorded before the bytes are written. If the procedure
                        ' reports failure, no file is created and documentError is returned.
                        If permFlex.DataManager.ExecuteStoredResult(OBRIVIA.Globals.StoredProcedures.eSetDocument, _Params, _ret) Then
                            If DocumentType = eDocumentType.eLocal OrElse DocumentType = eDocumentType.ePhoto Then
                                IO.File.WriteAllBytes(ConfToken.MapDocumentPath(DocumentPath), arrBase64)
                            End If

                            ' The extension in the result comes from DownloadLink. For local files
                            ' that is the generated path; for link types it is the caller's link.
                            If (DownloadLink.Contains(ClsDOT)) Then
                                Doc.extension = DownloadLink.Substring(DownloadLink.LastIndexOf(ClsDOT))
                            End If

                            ' DownloadLink is passed through MapDocumentPath for every type, and
                            ' the link stays valid for one hour.
                            Dim _download As New Download With {
                                .Path = ConfToken.MapDocumentPath(DownloadLink),
                                .DeleteAfterDownload = False,
                                .ExpiredDate = DateAndTime.Now.AddHours(1)
                            }

                            Doc.downloadLink = _download.GetLink()
                            Doc.path = _download.GetLink()
                            Doc.name = DocumentNameWithoutExt
                            Doc.documentType = DocumentType

                            ' The procedure's returned rows fill in the GUID, date, category and
                            ' origin. If there are several rows, the last one wins. If there are
                            ' none, these fields keep their defaults.
                            For Each dr As DataRow In _ret.Rows
                                Doc.docGuid = dr(OBRIVIA.Globals.Consts.ClsDOCGUID).ToString()
                                Doc.creationDate = Convert.ToDateTime(dr(OBRIVIA.Globals.Consts.ClsCreateDate))
                                Doc.category = (dr(OBRIVIA.Globals.Consts.ClsCategory)).ToString()
                                Doc.categoryId = (dr(OBRIVIA.Globals.Consts.ClsCateg)).ToString()
                                Doc.description = dr(OBRIVIA.Globals.Consts.ClsDESCRIPTION).ToString()
                                Doc.origin = dr(OBRIVIA.Globals.Consts.ClsDOCORIGIN).ToString()
                                Doc.iconClass = dr(OBRIVIA.Globals.Consts.CLsIconClass).ToString()
                            Next

                            Return Doc
                        Else
                            Doc.documentError = True
                            Return Doc
                        End If

                    Else
                        Doc.documentError = True
                        Return Doc
                    End If

                Else
                    ' Unlike the other refusals, a disallowed extension throws. The Catch below
                    ' passes it on as a localized error.
                    Throw New Exceptions.LocalizedException(Exceptions.Err.eInvalidDocumentExtensionException, Exceptions.LocalizedException.SeverityTypes.eError)
                End If

            Else
                ' When insert rights or the parent view are missing, both flags are set and
                ' nothing is written.
                Doc.documentError = True
                Doc.permissionError = True
                Return Doc
            End If

        Catch ex As Exception
            Exceptions.LocalizedException.ThrowLocalizedException(ex, Exceptions.LocalizedException.SeverityTypes.eError)
        Finally
            _SupraUser.undoImpersonation()
        End Try

    End Function

    ''' <summary>
    ''' ERP upload. Three rows are inserted inside one transaction: the ERP document, its FLX box
    ''' entry and the link to the parent record. Then the file is written to the path that
    ''' GetDocWithExt resolves. The transaction is committed only after the write succeeds. Any
    ''' exception before the commit leaves the transaction open, and Finally rolls it back.
    ''' </summary>
    Private Shared Function SetDocumentERP(ObjectName As String, ERPObjectName As String, ObjectId As String, DocumentName As String, DocumentType As String, Base64 As String, CloudId As String, CloudLink As String, DownloadLink As String, DocAction As String, DefaultCategory As String, Optional IgnoreIfExists As Boolean = False, Optional ConfToken As ConfToken = Nothing, Optional CategoryId As String = "") As DocumentManager.DocumentResult
        Dim _SupraUser As New OBRIVIA.Security.Impersonate
        Dim oTrans As DataManager = Nothing
        Try

            Dim _result As New DocumentManager.DocumentResult
            Dim docERP As New EntityObject("FWORKSDOCUMENTERPFLEX", ConfToken)
            Dim objDoc As New EntityObject(OBRIVIA.Globals.Consts.ClsEntityFlexDocument, OBRIVIA.Globals.Consts.ClsOBJECTNAME & "='" & SqlEscape(ObjectName) & "'", ConfToken)
            Dim objParent As New EntityObject(ObjectName, objDoc(OBRIVIA.Globals.Consts.ClsModule).ToString & ".CODE='" & SqlEscape(ObjectId) & "'", ConfToken)

            ' All inserts share docERP's data manager. The entities created later with oTrans
            ' therefore join the same transaction.
            oTrans = docERP.DataManager

            If docERP.CanInsert AndAlso objParent.CanView Then

                ' Uses the same allowed-extension query as the FLX upload, but runs it through the
                ' configuration entity's data manager.
                Dim _allowedFiles As String = Convert.ToString(objDoc.DataManager.GetValue(String.Format(ClsSQL_SetDocumentFLX001, SqlEscape(ObjectName))))
                Dim arrAllowedFiles = _allowedFiles.ToLower.Split("|"c)

                ' No ClsDOT check is made here. A name without one makes Substring throw, and the
                ' upload fails as a localized error.
                Dim _ext As String = DocumentName.Substring(DocumentName.LastIndexOf(OBRIVIA.Globals.Consts.ClsDOT)).ToLower

                If arrAllowedFiles.Contains(_ext) Or _allowedFiles = ClsEmptyExtension Then
                    ' Unlike _ext, this value has no separator and keeps the original case. For
                    ' example, Plan.PDF gives PDF here and .pdf as _ext.
                    Dim extension As String = DocumentName.Substring(DocumentName.LastIndexOf(OBRIVIA.Globals.Consts.ClsDOT) + 1)
                    docERP.Field(OBRIVIA.Globals.Consts.ClsDOCNAME) = DocumentName
                    ' GetDocExt never throws. An unknown extension stores ClsEmptyString in this
                    ' field.
                    docERP.Field(OBRIVIA.Globals.Consts.ClsDOCEXTENSION) = GetDocExt(oTrans, extension)
                    docERP.Field(OBRIVIA.Globals.Consts.ClsCreateDate) = DateAndTime.Now
                    ' The explicit CategoryId comes first, then the configured default. If both
                    ' are blank the field is left unset, where the FLX upload writes a null.
                    If Not Util.IsBlank(CategoryId) Then
                        docERP.Field(OBRIVIA.Globals.Consts.ClsCateg) = CategoryId
                    ElseIf Not Util.IsBlank(DefaultCategory) Then
                        docERP.Field(OBRIVIA.Globals.Consts.ClsCateg) = DefaultCategory
                    End If

                    ' The transaction starts only after the fields are set, so the failures above
                    ' leave nothing to roll back.
                    oTrans.BeginTrans()

                    If docERP.Insert Then
                        Dim docFlex As New EntityObject(OBRIVIA.Globals.Consts.ClsEntityDocumentFlex, ConfToken, oTrans)
                        ' The box identifier depends on the GUID that docERP.Insert fills in. It
                        ' joins that GUID and the extension with ClsUniqueSeparator.
                        Dim docBoxID As String = (docERP.Field(OBRIVIA.Globals.Consts.ClsDOCGUID)).ToString & ClsUniqueSeparator & extension
                        docFlex.Field(OBRIVIA.Globals.Consts.ClsDOCGUID) = docERP.Field(OBRIVIA.Globals.Consts.ClsDOCGUID)
                        docFlex.Field(OBRIVIA.Globals.Consts.ClsDOCORIGIN) = ClsDocOrigin
                        ' The box entry is marked as in progress. GetDocumentFLX shows this flag
                        ' wherever the view exposes it.
                        docFlex.Field(OBRIVIA.Globals.Consts.ClsInProgress) = True
                        docFlex.Field(OBRIVIA.Globals.Consts.ClsDOCTYPE) = ClsFILE
                        docFlex.Field(OBRIVIA.Globals.Consts.ClsDOCPATH) = docBoxID

                        If docFlex.Insert() Then
                            Dim docBoxFlexChild As New EntityObject(OBRIVIA.Globals.Consts.ClsEntityDocumentErp, ConfToken, oTrans)
                            docBoxFlexChild.Field(OBRIVIA.Globals.Consts.ClsDOCGUID) = docERP.Field(OBRIVIA.Globals.Consts.ClsDOCGUID)
                            ' The link stores the configured ERP object name. GetDocumentERP
                            ' filters on that same name.
                            docBoxFlexChild.Field(OBRIVIA.Globals.Consts.ClsOBJECTNAME) = ERPObjectName
                            docBoxFlexChild.Field(OBRIVIA.Globals.Consts.ClsCODOBJERP) = ObjectId

                            If docBoxFlexChild.Insert() Then
                                ' Resolves the box identifier to a full file path inside the open
                                ' transaction, so the rows inserted above are visible to the
                                ' query.
                                Dim documentPath As String = GetDocWithExt(oTrans, docBoxID)
                                ' Any failure in this block is reported as a missing write
                                ' permission on the document box, and the open transaction is then
                                ' rolled back in Finally. That includes bad base64, folder
                                ' creation or the write itself.
                                Try
                                    ' The folder is everything up to and including the last
                                    ' ClsSlash. A path without one gives an empty folder, which
                                    ' makes CreateDirectory throw.
                                    Dim documentFolder As String = documentPath.Substring(0, documentPath.LastIndexOf(OBRIVIA.Globals.Consts.ClsSlash) + 1)
                                    Dim _base64bytes As Byte() = System.Convert.FromBase64String(Base64)
                                    ' Impersonation covers only the folder creation and the file
                                    ' write. The database inserts above run under the caller's own
                                    ' identity.
                                    _SupraUser.startImpersonation()

                                    If Not IO.Directory.Exists(documentFolder) Then
                                        Call System.IO.Directory.CreateDirectory(documentFolder)
                                    End If

                                    IO.File.WriteAllBytes(documentPath, _base64bytes)
                                Catch ex As Exception
                                    Throw New Exceptions.LocalizedException(ex, Exceptions.Err.eDocumentBoxWithoutWritePermissionException, Exceptions.LocalizedException.SeverityTypes.eError)
                                End Try

                                ' The commit comes only after the file exists. After it, InTrans
                                ' is false, so the rollback in Finally does nothing.
                                If oTrans.InTrans Then oTrans.CommitTrans()

                                Dim _download As New Download With {
                                    .Path = documentPath,
                                    .DeleteAfterDownload = False,
                                    .ExpiredDate = DateAndTime.Now.AddHours(1)
                                }

                                _result.downloadLink = _download.GetLink()
                                _result.path = _download.GetLink()
                                _result.name = DocumentName
                                _result.documentType = DocumentType
                                _result.docGuid = docFlex.Field(OBRIVIA.Globals.Consts.ClsDOCGUID).ToString()
                                _result.creationDate = Convert.ToDateTime(docERP.Field(OBRIVIA.Globals.Consts.ClsCreateDate))
                                _result.categoryId = (docERP.Field(OBRIVIA.Globals.Consts.ClsCateg)).ToString()
                                ' origin receives the value stored in the extension field, that
                                ' is, what GetDocExt returned.
                                _result.origin = docERP.Field(OBRIVIA.Globals.Consts.ClsDOCEXTENSION).ToString()
                                _result.iconClass = OBRIVIA.Globals.Consts.LinkIcon

                                Return _result
                            Else
                                ' Each failed insert throws with that entity's LastException and
                                ' its own error code, so the caller can tell which of the three
                                ' steps failed.
                                Throw New Exceptions.LocalizedException(docBoxFlexChild.LastException, Exceptions.Err.eFlexDocumentBoxNotInsertedException, Exceptions.LocalizedException.SeverityTypes.eError)
                            End If
                        Else
                            Throw New Exceptions.LocalizedException(docFlex.LastException, Exceptions.Err.eDocumentBoxNotInsertedException, Exceptions.LocalizedException.SeverityTypes.eError)
                        End If
                    Else
                        Throw New Exceptions.LocalizedException(docERP.LastException, Exceptions.Err.eDocumentNotInsertedException, Exceptions.LocalizedException.SeverityTypes.eError)
                    End If
                Else
                    Throw New Exceptions.LocalizedException(Exceptions.Err.eInvalidDocumentExtensionException, Exceptions.LocalizedException.SeverityTypes.eError)
                End If

            Else
                _result.documentError = True
                _result.permissionError = True
                Return _result
            End If

        Catch ex As Exception
            Exceptions.LocalizedException.ThrowLocalizedException(ex, Exceptions.LocalizedException.SeverityTypes.eError)
        Finally

            ' Rolls back whenever an exception escaped before the commit. oTrans can be Nothing
            ' only if building the entities failed.
            If oTrans IsNot Nothing Then
                If oTrans.InTrans Then oTrans.RollbackTrans()
            End If

            _SupraUser.undoImpersonation()
        End Try
    End Function

    ''' <summary>
    ''' Runs the box-path query for the given identifier and returns its single value as text. A
    ''' null result makes ToString throw, which is reported as eCannotGetDocumentBoxException.
    ''' </summary>
    Private Shared Function GetDocWithExt(_dataManager As OBRIVIA.Data.DataManager, ByVal strValue As String) As String

        Try

            Return _dataManager.GetValue(String.Format(ClsSQL_GetDocWithExt001, SqlEscape(strValue))).ToString()

        Catch ex As Exception
            Throw New Exceptions.LocalizedException(ex, Exceptions.Err.eCannotGetDocumentBoxException, Exceptions.LocalizedException.SeverityTypes.eError)
        End Try

    End Function

    ''' <summary>
    ''' Looks up the value stored for a file extension. A blank result or any exception gives
    ''' ClsEmptyString, so the caller never has to handle an error from it.
    ''' </summary>
    Private Shared Function GetDocExt(_dataManager As OBRIVIA.Data.DataManager, ByVal strValue As String) As String

        Dim resValue As Object
        Try
            resValue = _dataManager.GetValue(String.Format(ClsSQL_GetDocExt001, SqlEscape(strValue)))

            If Util.IsBlank(resValue) Then
                resValue = ClsEmptyString
            End If
        Catch ex As Exception
            resValue = ClsEmptyString
        End Try

        Return resValue.ToString()

    End Function

    ''' <summary>
    ''' Dispatches on the configured storage mode. The ERP variant receives the caller's ObjectName
    ''' and resolves the ERP name itself.
    ''' </summary>
    Shared Function RemoveDocument(DocGuid As String, ObjectName As String, ObjectId As String) As DocumentManager.DocumentResult

        Dim _DocumentMode As String = GetConfiguration(ObjectName).StorageMode

        If _DocumentMode = DocumentMode.eFLX Then
            Return RemoveDocumentFLX(DocGuid, ObjectName, ObjectId)
        Else
            Return RemoveDocumentERP(DocGuid, ObjectName, ObjectId)
        End If

    End Function

    ''' <summary>
    ''' Removes an FLX document from one record. If the document is linked to more than one record,
    ''' only this link is deleted. Otherwise the file is deleted, and then the box row, under
    ''' impersonation. The outcome is reported through the result flags.
    ''' </summary>
    Private Shared Function RemoveDocumentFLX(DocumentId As String, ObjectName As String, ObjectId As String) As DocumentManager.DocumentResult

        Dim _SupraUser As New OBRIVIA.Security.Impersonate

        Try

            Dim result As New DocumentResult
            _SupraUser.startImpersonation()

            ' The DocumentBoxes, OBJECTNAME and CODSUBJUNCTION constants are joined with the
            ' escaped values into a single filter. The final "'" closes the last value.
            Dim objDocFlex As New EntityObject(OBRIVIA.Globals.Consts.ClsFlexEntityRecordPemission, OBRIVIA.Globals.Consts.DocumentBoxes & SqlEscape(DocumentId) & OBRIVIA.Globals.Consts.OBJECTNAME & SqlEscape(ObjectName) & OBRIVIA.Globals.Consts.CODSUBJUNCTION & SqlEscape(ObjectId) & "'", OBRIVIA.Web.GlobalVars.ConfToken)
            Dim objParent As New EntityObject(OBRIVIA.Globals.Consts.ClsEntityFlexDocument, OBRIVIA.Globals.Consts.ClsOBJECTNAME & "='" & objDocFlex(OBRIVIA.Globals.Consts.ClsOBJECTNAME).ToString & "'", OBRIVIA.Web.GlobalVars.ConfToken)

            If objDocFlex.CanDelete Then
                Dim objDoc_Coll As New EntityCollection("EFWORKSDOCUMENTFLEX", OBRIVIA.Globals.Consts.DocumentBoxes & SqlEscape(DocumentId) & "'", OBRIVIA.Web.GlobalVars.ConfToken)

                ' The count covers every link for this GUID, whichever record it belongs to. For
                ' example, a document shared by two records keeps its file when it is removed from
                ' one of them.
                If objDoc_Coll.Count > 1 Then
                    If objDocFlex.DeleteProcess(objDocFlex.TableName) Then
                        Return result
                    Else
                        result.documentError = True
                        Return result
                    End If
                Else
                    Dim objDocBox As New EntityObject(OBRIVIA.Globals.Consts.ClsEntityDocumentBox, OBRIVIA.Globals.Consts.ClsDOCGUID & "='" & SqlEscape(DocumentId) & "'", OBRIVIA.Web.GlobalVars.ConfToken)
                    Dim _path As String
                    ' The file path comes from its own query on the GUID, not from the link row.
                    _path = Convert.ToString(objDocBox.DataManager.GetValue(String.Format(ClsSQL_RemoveDocumentFLX001, SqlEscape(DocumentId))))

                    If IO.File.Exists(OBRIVIA.Web.GlobalVars.ConfToken.MapDocumentPath(_path)) Then
                        My.Computer.FileSystem.DeleteFile(OBRIVIA.Web.GlobalVars.ConfToken.MapDocumentPath(_path))
                    End If

                    ' The box row is deleted only when no file is left at the path, whether it was
                    ' just removed or never existed. This way a record never disappears while its
                    ' file remains.
                    If Not IO.File.Exists(OBRIVIA.Web.GlobalVars.ConfToken.MapDocumentPath(_path)) Then
                        If objDocBox.Delete Then
                            Return result
                        Else
                            result.documentError = True
                            Return result
                        End If
                    Else
                        result.documentError = True
                        Return result
                    End If
                End If
            Else
                result.documentError = True
                result.permissionError = True
                Return result
            End If

        Catch ex As Exception
            Exceptions.LocalizedException.ThrowLocalizedException(ex, Exceptions.LocalizedException.SeverityTypes.eError)
        Finally
            _SupraUser.undoImpersonation()
        End Try

    End Function

    ''' <summary>
    ''' Removes an ERP document link. The stored paths are read before the delete, because the
    ''' document query may no longer return them afterwards. Each listed file that exists is deleted
    ''' after the database delete succeeds. The paths are used without MapDocumentPath.
    ''' </summary>
    Private Shared Function RemoveDocumentERP(DocumentId As String, ObjectName As String, ObjectId As String) As DocumentManager.DocumentResult

        Dim _SupraUser As New OBRIVIA.Security.Impersonate

        Try

            Dim result As New DocumentResult()
            _SupraUser.startImpersonation()

            Dim objDoc As New EntityObject(OBRIVIA.Globals.Consts.ClsEntityFlexDocument, OBRIVIA.Globals.Consts.ClsOBJECTNAME & "='" & SqlEscape(ObjectName) & "'", OBRIVIA.Web.GlobalVars.ConfToken)
            ' The link is found by GUID, configured ERP object name and parent code, so CanDelete
            ' is judged on that exact link.
            Dim objDocERP As New EntityObject(OBRIVIA.Globals.Consts.ClsEntityDocumentErp, OBRIVIA.Globals.Consts.DocumentBoxes & SqlEscape(DocumentId) & OBRIVIA.Globals.Consts.OBJECTNAME & objDoc(OBRIVIA.Globals.Consts.ClsOBJECT).ToString & OBRIVIA.Globals.Consts.ClsANDCODOBJERP & SqlEscape(ObjectId) & "'", OBRIVIA.Web.GlobalVars.ConfToken)

            If objDocERP.CanDelete() Then
                Dim docPaths As DataTable = objDocERP.DataManager.DataTable(String.Format(ClsSQL_RemoveDocumentERP001, SqlEscape(DocumentId)))

                If objDocERP.Delete Then
                    For Each dr As DataRow In docPaths.Rows
                        Dim targetFile As String = dr(OBRIVIA.Globals.Consts.ClsDOCPATH).ToString()

                        ' Blank or missing paths are skipped without error. The database row is
                        ' already gone at this point.
                        If Util.IsBlank(targetFile) = False AndAlso IO.File.Exists(targetFile) Then My.Computer.FileSystem.DeleteFile(targetFile)

                    Next

                    Return result
                Else
                    result.documentError = True
                    Return result
                End If
            Else
                result.documentError = True
                result.permissionError = True
                Return result
            End If

        Catch ex As Exception
            Exceptions.LocalizedException.ThrowLocalizedException(ex, Exceptions.LocalizedException.SeverityTypes.eError)
        Finally
            _SupraUser.undoImpersonation()
        End Try

    End Function

    ''' <summary>
    ''' Dispatches on the configured storage mode. Both variants write Name, Description and
    ''' CategoryId together.
    ''' </summary>
    Shared Function UpdateDocument(DocGuid As String, ObjectName As String, ObjectId As String, Name As String, Description As String, CategoryId As String) As DocumentManager.DocumentResult

        Dim _DocumentMode As String = GetConfiguration(ObjectName).StorageMode

        If _DocumentMode = DocumentMode.eFLX Then
            Return UpdateDocumentFLX(DocGuid, ObjectName, ObjectId, Name, Description, CategoryId)
        Else
            Return UpdateDocumentERP(DocGuid, ObjectName, ObjectId, Name, Description, CategoryId)
        End If

    End Function

    ''' <summary>
    ''' Adds an existing document to another record. FLX links store ObjectName, while ERP links
    ''' store the configured ERP object name, matching what SetDocumentERP writes.
    ''' </summary>
    Shared Sub LinkDocument(DocGuid As String, ObjectName As String, ObjectId As String)

        Dim _Result As DocumentManager.ConfigResult = GetConfiguration(ObjectName)

        If _Result.StorageMode = DocumentMode.eFLX Then
            LinkDocumentFLX(DocGuid, ObjectName, ObjectId)
        Else
            LinkDocumentERP(DocGuid, _Result.ERPObjectName, ObjectId)
        End If

    End Sub

    ''' <summary>
    ''' Edits the FLX document box. The caller needs update rights on the link identified by GUID,
    ''' object name and code, and view rights on the parent record. The object name used for the
    ''' parent lookup is read from the link row.
    ''' </summary>
    Private Shared Function UpdateDocumentFLX(DocumentId As String, ObjectName As String, ObjectId As String, Name As String, Description As String, CategoryId As String) As DocumentManager.DocumentResult

        Try
            Dim result As New DocumentResult()
            Dim objDocFlex As New EntityObject(OBRIVIA.Globals.Consts.ClsFlexEntityRecordPemission, OBRIVIA.Globals.Consts.DocumentBoxes & SqlEscape(DocumentId) & OBRIVIA.Globals.Consts.OBJECTNAME & SqlEscape(ObjectName) & OBRIVIA.Globals.Consts.CODSUBJUNCTION & SqlEscape(ObjectId) & "'", OBRIVIA.Web.GlobalVars.ConfToken)
            Dim objParent As New EntityObject(OBRIVIA.Globals.Consts.ClsEntityFlexDocument, OBRIVIA.Globals.Consts.ClsOBJECTNAME & "='" & objDocFlex(OBRIVIA.Globals.Consts.ClsOBJECTNAME).ToString & "'", OBRIVIA.Web.GlobalVars.ConfToken)
            Dim objERPObject As New EntityObject(objDocFlex(OBRIVIA.Globals.Consts.ClsOBJECTNAME).ToString, objParent(OBRIVIA.Globals.Consts.ClsModule).ToString & ".CODE='" & SqlEscape(ObjectId) & "'", OBRIVIA.Web.GlobalVars.ConfToken)

            If objDocFlex.CanUpdate() AndAlso objERPObject.CanView() Then
                Dim objDocBox = New EntityObject(OBRIVIA.Globals.Consts.ClsEntityDocumentBox, " WHERE [DOCGUID]='" & SqlEscape(DocumentId) & "'", OBRIVIA.Web.GlobalVars.ConfToken)

                objDocBox.Field(OBRIVIA.Globals.Consts.ClsName) = Name
                objDocBox.Field(OBRIVIA.Globals.Consts.ClsDESCRIPTION) = Description
                ' CategoryId is written even when it is blank, so an empty value replaces the
                ' current category.
                objDocBox.Field(OBRIVIA.Globals.Consts.ClsCode_Category) = CategoryId

                If objDocBox.Update() Then
                    Return result
                Else
                    result.documentError = True
                    Return result
                End If
            Else
                result.documentError = True
                result.permissionError = True
                Return result

            End If

        Catch ex As Exception
            Exceptions.LocalizedException.ThrowLocalizedException(ex, Exceptions.LocalizedException.SeverityTypes.eError)
        End Try

    End Function

    ''' <summary>
    ''' Inserts a single FLX link row for the GUID and the record. A failed Insert throws its
    ''' LastException, which is then localized.
    ''' </summary>
    Private Shared Sub LinkDocumentFLX(DocGuid As String, ObjectName As String, ObjectId As String)

        Try

            Dim objDoc = New EntityObject(OBRIVIA.Globals.Consts.ClsFlexEntityRecordPemission, OBRIVIA.Web.GlobalVars.ConfToken)
            objDoc.Field(OBRIVIA.Globals.Consts.ClsDOCGUID) = DocGuid
            objDoc.Field(OBRIVIA.Globals.Consts.ClsOBJECTNAME) = ObjectName
            objDoc.Field(OBRIVIA.Globals.Consts.ClsCODSUBJUNCTION) = ObjectId
            If Not objDoc.Insert Then Throw objDoc.LastException

        Catch ex As Exception
            Exceptions.LocalizedException.ThrowLocalizedException(ex, Exceptions.LocalizedException.SeverityTypes.eError)
        End Try

    End Sub

    ''' <summary>
    ''' ERP version of the link insert. ObjectName here is already the configured ERP name that
    ''' LinkDocument passes in.
    ''' </summary>
    Private Shared Sub LinkDocumentERP(DocGuid As String, ObjectName As String, ObjectId As String)

        Try

            Dim objDoc = New EntityObject(OBRIVIA.Globals.Consts.ClsEntityDocumentErp, OBRIVIA.Web.GlobalVars.ConfToken)
            objDoc.Field(OBRIVIA.Globals.Consts.ClsDOCGUID) = DocGuid
            objDoc.Field(OBRIVIA.Globals.Consts.ClsOBJECTNAME) = ObjectName
            objDoc.Field(OBRIVIA.Globals.Consts.ClsCODOBJERP) = ObjectId
            If Not objDoc.Insert Then Throw objDoc.LastException

        Catch ex As Exception
            Exceptions.LocalizedException.ThrowLocalizedException(ex, Exceptions.LocalizedException.SeverityTypes.eError)
        End Try

    End Sub

    ''' <summary>
    ''' Edits an ERP document. Three checks must pass: update rights on the link, update rights on
    ''' the document row, and view rights on the parent record.
    ''' </summary>
    Private Shared Function UpdateDocumentERP(DocGuid As String, ObjectName As String, ObjectId As String, Name As String, Description As String, CategoryId As String) As DocumentManager.DocumentResult

        Try
            Dim objParent As EntityObject
            Dim result As New DocumentResult
            Dim objDoc As EntityObject
            Dim objERPParent As EntityObject
            objParent = New EntityObject(OBRIVIA.Globals.Consts.ClsEntityFlexDocument, OBRIVIA.Globals.Consts.ClsOBJECTNAME & "='" & SqlEscape(ObjectName) & "'", OBRIVIA.Web.GlobalVars.ConfToken)
            objDoc = New EntityObject("FWORKSDOCUMENTERPFLEX", " WHERE [DOCGUID]='" & SqlEscape(DocGuid) & "'", OBRIVIA.Web.GlobalVars.ConfToken)
            Dim objDocBox As New EntityObject(OBRIVIA.Globals.Consts.ClsEntityDocumentErp, OBRIVIA.Globals.Consts.DocumentBoxes & SqlEscape(DocGuid) & OBRIVIA.Globals.Consts.OBJECTNAME & objParent(OBRIVIA.Globals.Consts.ClsOBJECT).ToString & OBRIVIA.Globals.Consts.ClsANDCODOBJERP & SqlEscape(ObjectId) & "'", OBRIVIA.Web.GlobalVars.ConfToken)
            objERPParent = New EntityObject(ObjectName, objParent(OBRIVIA.Globals.Consts.ClsModule).ToString & ".CODE='" & SqlEscape(ObjectId) & "'", OBRIVIA.Web.GlobalVars.ConfToken)

            If objDocBox.CanUpdate AndAlso objDoc.CanUpdate AndAlso objERPParent.CanView Then
                ' The document row is loaded again after the checks, and only this new instance is
                ' changed and saved.
                objDoc = New EntityObject("FWORKSDOCUMENTERPFLEX", " WHERE [DOCGUID]='" & SqlEscape(DocGuid) & "'", OBRIVIA.Web.GlobalVars.ConfToken)

                ' The caller's Name is stored in the ClsCODDOC field, and the category in
                ' ClsCateg.
                objDoc.Field(OBRIVIA.Globals.Consts.ClsCODDOC) = Name
                objDoc.Field(OBRIVIA.Globals.Consts.ClsDESCRIPTION) = Description
                objDoc.Field(OBRIVIA.Globals.Consts.ClsCateg) = CategoryId

                If objDoc.Update Then
                    Return result
                Else
                    result.documentError = True
                    Return result
                End If
            Else
                result.documentError = True
                result.permissionError = True
                Return result
            End If

        Catch ex As Exception
            Exceptions.LocalizedException.ThrowLocalizedException(ex, Exceptions.LocalizedException.SeverityTypes.eError)
        End Try

    End Function

    ''' <summary>
    ''' Doubles every single quote so a value can sit inside a quoted SQL literal. For example, it's
    ''' becomes it''s. Nothing is returned unchanged.
    ''' </summary>
    Private Shared Function SqlEscape(value As String) As String
        If value Is Nothing Then Return Nothing
        Return value.Replace("'", "''")
    End Function

#End Region

#Region "Categories"

    ''' <summary>
    ''' The mode comes from the caller, not from configuration. Only the configuration's category
    ''' filter is used. An Objectname equal to ClsEmptyString returns an empty array without
    ''' querying.
    ''' </summary>
    Shared Function GetCategories(Mode As String, Objectname As String) As DocumentManager.CategoryResult()

        If Objectname = ClsEmptyString Then
            Return New CategoryResult() {}
        End If

        If Mode = DocumentMode.eFLX Then
            Return GetCategoriesFLX(GetConfiguration(Objectname).CategoryFilter)
        Else
            Return GetCategoriesERP(GetConfiguration(Objectname).CategoryFilter)
        End If

    End Function

    ''' <summary>
    ''' Runs the ERP category query, narrowed by the configured filter through SQLUtilities.AddWhere
    ''' when that filter is not blank. It returns one entry per row, in row order.
    ''' </summary>
    Private Shared Function GetCategoriesERP(_categoryFilter As String) As DocumentManager.CategoryResult()

        Try
            ' Uses the data manager named ClsDocumentManager. The FLX variant uses ClsDataManager
            ' instead.
            Dim _dataM As New OBRIVIA.Data.DataManager(OBRIVIA.Globals.Consts.ClsDocumentManager, False)
            Dim _ret As DataTable
            Dim result() As CategoryResult = New CategoryResult() {}
            Dim CurrentIndex As Integer = 0
            Dim _sql As String

            _sql = ClsSQL_GetCategoriesERP001
            If Not Util.IsBlank(_categoryFilter) Then _sql = SQLUtilities.AddWhere(_sql, _categoryFilter, True)
            _ret = _dataM.DataTable(_sql)
            For Each dr As DataRow In _ret.Rows
                Dim cat As New DocumentManager.CategoryResult With {
                    .categoryId = dr(OBRIVIA.Globals.Consts.ClsCateg).ToString(),
                    .category = dr(OBRIVIA.Globals.Consts.ClsMemo).ToString()
                }
                ReDim Preserve result(CurrentIndex)
                result.SetValue(cat, CurrentIndex)
                CurrentIndex += 1
            Next
            Return result

        Catch ex As Exception
            Exceptions.LocalizedException.ThrowLocalizedException(ex, Exceptions.LocalizedException.SeverityTypes.eError)
        End Try

    End Function

    ''' <summary>
    ''' The FLX category query, built the same way as the ERP one.
    ''' </summary>
    Private Shared Function GetCategoriesFLX(_categoryFilter As String) As DocumentManager.CategoryResult()

        Try
            Dim _dataM As New OBRIVIA.Data.DataManager(OBRIVIA.Globals.Consts.ClsDataManager, False)
            Dim _ret As DataTable
            Dim result() As CategoryResult = New CategoryResult() {}
            Dim CurrentIndex As Integer = 0
            Dim _sql As String

            _sql = ClsSQL_GetCategoriesFLX001
            If Not Util.IsBlank(_categoryFilter) Then _sql = SQLUtilities.AddWhere(_sql, _categoryFilter, True)
            _ret = _dataM.DataTable(_sql)
            For Each dr As DataRow In _ret.Rows
                Dim cat As New DocumentManager.CategoryResult With {
                    .categoryId = dr(OBRIVIA.Globals.Consts.ClsCateg).ToString(),
                    .category = dr(OBRIVIA.Globals.Consts.ClsMemo).ToString()
                }
                ReDim Preserve result(CurrentIndex)
                result.SetValue(cat, CurrentIndex)
                CurrentIndex += 1
            Next
            Return result

        Catch ex As Exception
            Exceptions.LocalizedException.ThrowLocalizedException(ex, Exceptions.LocalizedException.SeverityTypes.eError)
        End Try

    End Function

#End Region

#Region "Configuration"

    ''' <summary>
    ''' Public wrapper around the private configuration lookup. It also returns Nothing when the
    ''' record type has no configuration row.
    ''' </summary>
    Shared Function GetConfig(ObjectName As String) As DocumentManager.ConfigResult
        Return GetConfiguration(ObjectName)
    End Function

    ''' <summary>
    ''' Reads the configuration for one record type from the first row of its query. Every text
    ''' field is lowercased, so StorageMode and the ERP object name are compared and stored in lower
    ''' case. A DBNull flag column makes Convert.ToBoolean throw, and the error is localized.
    ''' </summary>
    Private Shared Function GetConfiguration(ObjectName As String) As DocumentManager.ConfigResult

        Try

            ' The query is built from a fixed prefix, the escaped ObjectName and ClsParenthesis.
            Dim _ret As DataTable = New DataManager(OBRIVIA.Globals.Consts.ClsDataManager, False).DataTable(String.Concat(ClsSQL_GetConfiguration001, SqlEscape(ObjectName), ClsParenthesis))

            If _ret.Rows.Count > 0 Then
                With _ret.Rows(0)
                    Return New ConfigResult With {
                        .StorageMode = _ret.Rows(0)(App.Strings.StringTable.GetText144()).ToString().ToLower(),
                        .dropboxFolderCreate = Convert.ToBoolean(_ret.Rows(0)(ClsdropboxFolderCreate)),
                        .dropboxFolderLink = Convert.ToBoolean(_ret.Rows(0)(ClsdropboxFolderLink)),
                        .dropboxFileCreate = Convert.ToBoolean(_ret.Rows(0)(ClsdropboxFileCreate)),
                        .dropboxFileLink = Convert.ToBoolean(_ret.Rows(0)(ClsdropboxFileLink)),
                        .driveFolderCreate = Convert.ToBoolean(_ret.Rows(0)(ClsdriveFolderCreate)),
                        .driveFolderLink = Convert.ToBoolean(_ret.Rows(0)(ClsdriveFolderLink)),
                        .driveFileCreate = Convert.ToBoolean(_ret.Rows(0)(ClsdriveFileCreate)),
                        .driveFileLink = Convert.ToBoolean(_ret.Rows(0)(CLsdriveFileLink)),
                        .diskFolderCreate = Convert.ToBoolean(_ret.Rows(0)(ClsdiskFolderCreate)),
                        .diskFolderLink = Convert.ToBoolean(_ret.Rows(0)(ClsdiskFolderLink)),
                        .diskFileCreate = Convert.ToBoolean(_ret.Rows(0)(ClsdiskFileCreate)),
                        .diskFileLink = Convert.ToBoolean(_ret.Rows(0)(ClsdiskFileLink)),
                        .ERPObjectName = _ret.Rows(0)(ClsOBJECT).ToString().ToLower(),
                        .DefaultCategoryId = _ret.Rows(0)(ClsDefaultCat).ToString().ToLower(),
                        .CategoryFilter = _ret.Rows(0)(ClsCategoryFilter).ToString().ToLower(),
                        .ExtensionId = _ret.Rows(0)(ClsExtensionId).ToString().ToLower(),
                        .Extensions = _ret.Rows(0)(ClsExtensions).ToString().ToLower()
                    }
                End With
            Else
                ' Callers such as GetDocument, SetDocument and RemoveDocument read StorageMode
                ' from this result directly. So a record type without configuration causes a
                ' NullReferenceException in those callers.
                Return Nothing
            End If

        Catch ex As Exception
            Exceptions.LocalizedException.ThrowLocalizedException(ex, Exceptions.LocalizedException.SeverityTypes.eError)
        End Try
    End Function

    Shared Function GetDriveAccount(Optional Code As String = Nothing) As Boolean

        Return Nothing

    End Function

    Shared Function GetDriveToken() As String

        Return Nothing

    End Function

#End Region

#Region "SendMail"

    ''' <summary>
    ''' The zip counterpart of GetDocument. It decrypts AdditionalWhere and turns "?" into quotes in
    ''' the same way before dispatching.
    ''' </summary>
    Shared Function DownloadAllDocuments(ObjectName As String, ObjectId As String, Optional AdditionalWhere As String = Nothing, Optional CategoryId As String = "") As DocumentManager.DocumentResult

        Dim _Result As DocumentManager.ConfigResult = GetConfiguration(ObjectName)

        If Not Util.IsBlank(AdditionalWhere) Then AdditionalWhere = New Cryptography.Encryption().DeCrypt(AdditionalWhere)
        If Not Util.IsBlank(AdditionalWhere) AndAlso AdditionalWhere.Contains("?") Then
            AdditionalWhere = AdditionalWhere.Replace("?", "'")
        End If

        If _Result.StorageMode = DocumentMode.eFLX Then
            Return DownloadAllDocumentsFLX(ObjectName, ObjectId, AdditionalWhere, CategoryId)
        Else
            Return DownloadAllDocumentsERP(ObjectName, ObjectId, AdditionalWhere, CategoryId)
        End If

    End Function

    ''' <summary>
    ''' Packs every viewable FLX document of a record into one zip. The zip is built in memory and
    ''' saved under the quick-download folder. A self-deleting download link is returned in
    ''' javacode. A single document the user cannot view stops the whole call with the permission
    ''' flags set, and no zip is written.
    ''' </summary>
    Private Shared Function DownloadAllDocumentsFLX(ObjParentName As String, ObjParentId As String, Optional AdditionalWhere As String = Nothing, Optional CategoryId As String = "") As DocumentManager.DocumentResult

        Dim result As New DocumentResult
        Dim _SupraUser As New OBRIVIA.Security.Impersonate

        Try
            _SupraUser.startImpersonation()
            Dim objDoc As New EntityObject(OBRIVIA.Globals.Consts.ClsEntityFlexDocument, OBRIVIA.Globals.Consts.ClsOBJECTNAME & "='" & SqlEscape(ObjParentName) & "'", OBRIVIA.Web.GlobalVars.ConfToken)
            Dim objParent As New EntityObject(ObjParentName, objDoc(OBRIVIA.Globals.Consts.ClsModule).ToString & ".CODE='" & SqlEscape(ObjParentId) & "'", OBRIVIA.Web.GlobalVars.ConfToken)

            Dim strWhere As String = OBRIVIA.Globals.Consts.ClsWHERE & OBRIVIA.Globals.Consts.ClsCODOBJERP & "='" & SqlEscape(ObjParentId) & "' AND FWORKSDOCUMENTFLEX.OBJECTNAME='" & SqlEscape(ObjParentName) & "'"

            ' This branch filters on CODCATEGORY, while GetDocument filters on CATEGID.
            ' AdditionalWhere still takes precedence.
            If Not Util.IsBlank(AdditionalWhere) Then
                strWhere &= " AND " & AdditionalWhere & "'"
            ElseIf Not String.IsNullOrEmpty(CategoryId) Then
                strWhere &= " AND CODCATEGORY='" & SqlEscape(CategoryId) & "'"
            End If

            Dim ObjDoc_Coll As New EntityCollection("EFWORKSDOCUMENTFLEX", strWhere, OBRIVIA.Web.GlobalVars.ConfToken)

            'path to save zip file with all document
            Dim _origin As String = OBRIVIA.Web.GlobalVars.ConfToken.MapPath(OBRIVIA.Globals.Consts.ClsQuickDownloadDir)
            ' The file name joins ClsZIPPED, the current date and time in two formats, and ClsZip.
            Dim _filename As String = OBRIVIA.Globals.Consts.ClsZIPPED & Format(DateAndTime.Now, OBRIVIA.Globals.Consts.ClsDocManFolderFormat) & OBRIVIA.Globals.Consts.ClsUNDERSCORE & Format(DateAndTime.Now, OBRIVIA.Globals.Consts.ClsZipTimeFormat) & OBRIVIA.Globals.Consts.ClsZip

            Using ms As New IO.MemoryStream()

                ' leaveOpen is True, so the memory stream survives when the archive is disposed.
                ' The archive must close before the copy, because disposing it completes the zip
                ' data in the stream.
                Using archive As New IO.Compression.ZipArchive(ms, System.IO.Compression.ZipArchiveMode.Create, True)

                    For Each _obj As EntityObject In ObjDoc_Coll

                        If _obj.CanView AndAlso objParent.CanView Then
                            ' Each path is resolved through AppendToDocumentFLX, so insert rights
                            ' are needed too. A document whose file is missing is left out of the
                            ' zip without error.
                            Dim _fullname As String = AppendToDocumentFLX(ObjParentName, ObjParentId, _obj(OBRIVIA.Globals.Consts.ClsDOCGUID).ToString())
                            If IO.File.Exists(_fullname) Then IO.Compression.ZipFileExtensions.CreateEntryFromFile(archive, _fullname, System.IO.Path.GetFileName(_fullname))
                        Else
                            result.documentError = True
                            result.permissionError = True
                            Return result
                        End If

                    Next

                End Using

                If Not IO.Directory.Exists(_origin) Then Call System.IO.Directory.CreateDirectory(_origin)
                ' An earlier file with the same name is deleted first. FileMode.Create would
                ' replace it in any case.
                If IO.File.Exists(_origin & _filename) Then IO.File.Delete(_origin & _filename)
                Using fs As New IO.FileStream(_origin & _filename, IO.FileMode.Create)
                    ms.Seek(0, IO.SeekOrigin.Begin)
                    ms.CopyTo(fs)
                End Using

            End Using

            ' -- Generate a download link pointing to the file stream.
            Dim _download As New Download With {
                .Path = _origin & _filename,
                .DeleteAfterDownload = True
            }

            ' No expiry is set on this link. The file is deleted once it has been downloaded.
            result.javacode = String.Format(OBRIVIA.Globals.Consts.ClsZipFolderLink, ObjDoc_Coll.ConfToken.ResolveUrl(_download.GetLink()))
            result.documentError = False
            Return result

        Catch ex As Exception
            ' The failure is logged with the record details and user before it is rethrown as
            ' eDownloadAllDocumentsException.
            Sentinel.logControllerErrors(ex, Sentinel.eErrorSeverity.eError, OBRIVIA.Globals.Consts.ClsDocumentManager, ObjParentName, ObjParentId, OBRIVIA.Globals.Consts.ClsDataManager, OBRIVIA.Globals.Consts.ClsDownloadAll, OBRIVIA.Web.GlobalVars.ConfToken.UserSecurity.UserName, OBRIVIA.Web.GlobalVars.ConfToken.UserSecurity.UserId, OBRIVIA.Globals.Consts.ClsEmptyString)
            Throw New Exceptions.LocalizedException(ex, Exceptions.Err.eDownloadAllDocumentsException, Exceptions.LocalizedException.SeverityTypes.eError)
        Finally
            _SupraUser.undoImpersonation()
        End Try

    End Function

    ''' <summary>
    ''' ERP version of the zip download. Paths come from AppendToDocumentERP. The ERP view is
    ''' filtered by the configured object name. Failures are rethrown through
    ''' ThrowLocalizedException instead of a dedicated error code.
    ''' </summary>
    Private Shared Function DownloadAllDocumentsERP(ObjParentName As String, ObjParentId As String, Optional AdditionalWhere As String = Nothing, Optional CategoryId As String = "") As DocumentManager.DocumentResult

        Dim result As New DocumentResult
        Dim _SupraUser As New OBRIVIA.Security.Impersonate

        Try
            _SupraUser.startImpersonation()
            Dim objDoc As New EntityObject(OBRIVIA.Globals.Consts.ClsEntityFlexDocument, OBRIVIA.Globals.Consts.ClsOBJECTNAME & "='" & SqlEscape(ObjParentName) & "'", OBRIVIA.Web.GlobalVars.ConfToken)
            Dim objParent As New EntityObject(ObjParentName, objDoc(OBRIVIA.Globals.Consts.ClsModule).ToString & ".CODE='" & SqlEscape(ObjParentId) & "'", OBRIVIA.Web.GlobalVars.ConfToken)
            Dim strWhere As String = OBRIVIA.Globals.Consts.ClsWHERE & OBRIVIA.Globals.Consts.ClsCODOBJERP & "='" & SqlEscape(ObjParentId) & "' AND FWORKSDOCUMENTERPFLEX.OBJECTNAME='" & objDoc(OBRIVIA.Globals.Consts.ClsOBJECT).ToString & "'"

            If Not Util.IsBlank(AdditionalWhere) Then
                strWhere &= " AND " & AdditionalWhere & "'"
            ElseIf Not String.IsNullOrEmpty(CategoryId) Then
                strWhere &= " AND CODCATEGORY='" & SqlEscape(CategoryId) & "'"
            End If

            Dim ObjDoc_Coll As New EntityCollection("FWORKSDOCUMENTERPFLEX", strWhere, OBRIVIA.Web.GlobalVars.ConfToken)

            'path to save zip file with all document
            Dim _origin As String = OBRIVIA.Web.GlobalVars.ConfToken.MapPath(OBRIVIA.Globals.Consts.ClsQuickDownloadDir)
            Dim _filename As String = OBRIVIA.Globals.Consts.ClsZIPPED & Format(DateAndTime.Now, OBRIVIA.Globals.Consts.ClsDocManFolderFormat) & OBRIVIA.Globals.Consts.ClsUNDERSCORE & Format(DateAndTime.Now, OBRIVIA.Globals.Consts.ClsZipTimeFormat) & OBRIVIA.Globals.Consts.ClsZip

            Using ms As New IO.MemoryStream()

                Using archive As New IO.Compression.ZipArchive(ms, System.IO.Compression.ZipArchiveMode.Create, True)

                    For Each _obj As EntityObject In ObjDoc_Coll

                        If _obj.CanView AndAlso objParent.CanView Then
                            Dim _fullname As String = AppendToDocumentERP(ObjParentName, ObjParentId, _obj(OBRIVIA.Globals.Consts.ClsDOCGUID).ToString())
                            If IO.File.Exists(_fullname) Then IO.Compression.ZipFileExtensions.CreateEntryFromFile(archive, _fullname, System.IO.Path.GetFileName(_fullname))
                        Else
                            result.documentError = True
                            result.permissionError = True
                            Return result
                        End If

                    Next

                End Using

                If Not IO.Directory.Exists(_origin) Then Call System.IO.Directory.CreateDirectory(_origin)
                If IO.File.Exists(_origin & _filename) Then IO.File.Delete(_origin & _filename)
                Using fs As New IO.FileStream(_origin & _filename, IO.FileMode.Create)
                    ms.Seek(0, IO.SeekOrigin.Begin)
                    ms.CopyTo(fs)
                End Using

            End Using

            ' -- Generate a download link pointing to the file stream.
            Dim _download As New Download With {
                .Path = _origin & _filename,
                .DeleteAfterDownload = True
            }

            result.javacode = String.Format(OBRIVIA.Globals.Consts.ClsZipFolderLink, ObjDoc_Coll.ConfToken.ResolveUrl(_download.GetLink()))
            result.documentError = False
            Return result

        Catch ex As Exception
            Sentinel.logControllerErrors(ex, Sentinel.eErrorSeverity.eError, OBRIVIA.Globals.Consts.ClsDocumentManager, ObjParentName, ObjParentId, OBRIVIA.Globals.Consts.ClsDataManager, OBRIVIA.Globals.Consts.ClsDownload, OBRIVIA.Web.GlobalVars.ConfToken.UserSecurity.UserName, OBRIVIA.Web.GlobalVars.ConfToken.UserSecurity.UserId, OBRIVIA.Globals.Consts.ClsEmptyString)
            Exceptions.LocalizedException.ThrowLocalizedException(ex, Exceptions.LocalizedException.SeverityTypes.eError)
        Finally
            _SupraUser.undoImpersonation()
        End Try

    End Function

    ''' <summary>
    ''' Sends an email with the chosen documents attached. Attachments is a comma-separated list of
    ''' document GUIDs. An empty list sends the mail without attachments.
    ''' </summary>
    Shared Function sendSelectedDocuments(ObjectName As String, ObjectId As String, Attachments As String, mailTo As String, mailSubject As String, mailBody As String, Optional CC As Object = "") As DocumentManager.DocumentResult

        If GetConfiguration(ObjectName).StorageMode = DocumentMode.eFLX Then
            Return sendSelectedDocumentsFLX(ObjectName, ObjectId, Attachments, mailTo, mailSubject, mailBody, CC)
        Else
            Return sendSelectedDocumentsERP(ObjectName, ObjectId, Attachments, mailTo, mailSubject, mailBody, CC)
        End If

    End Function

    ''' <summary>
    ''' For each GUID, the FLX link for this record is loaded and its path is resolved, which needs
    ''' view and insert rights. The file is attached under the name that Dir returns. Every failure,
    ''' including a failed send, is logged and rethrown as eSendSelectedAttachmentsException.
    ''' </summary>
    Private Shared Function sendSelectedDocumentsFLX(ObjParentName As String, ObjParentId As String, Attachments As String, mailTo As String, mailSubject As String, mailBody As String, Optional CC As Object = "") As DocumentManager.DocumentResult

        Try

            Dim permFLX As EntityObject
            Dim result As New DocumentResult
            Dim filesList
            Dim attachs As New List(Of System.Net.Mail.Attachment)

            If Not Util.IsBlank(Attachments) Then
                ' The GUIDs are split on commas and used as they are, so spaces around the commas
                ' become part of a GUID.
                filesList = Attachments.Split(","c)
                For Each file As String In filesList
                    permFLX = New EntityObject(OBRIVIA.Globals.Consts.ClsFlexEntityRecordPemission, OBRIVIA.Globals.Consts.DocumentBoxes & SqlEscape(file) & OBRIVIA.Globals.Consts.OBJECTNAME & SqlEscape(ObjParentName) & OBRIVIA.Globals.Consts.CODSUBJUNCTION & SqlEscape(ObjParentId) & "'", OBRIVIA.Web.GlobalVars.ConfToken)
                    Dim docPath As String = AppendToDocumentFLX(ObjParentName, ObjParentId, permFLX(OBRIVIA.Globals.Consts.ClsDOCGUID).ToString())
                    Try
                        attachs.Add(New System.Net.Mail.Attachment(docPath.ToString()) With {
                                    .Name = Dir(docPath).ToString()})
                    Catch ex As Exception
                        ' A file that cannot be opened as an attachment stops the whole send. The
                        ' message is taken from the insufficient-permission error code.
                        Throw New InvalidOperationException(Exceptions.Err.eInsuficientPermissionException, ex)
                    End Try
                Next
            End If

            ' mailBody is passed twice. CC is turned into text with ToString, so a CC of Nothing
            ' throws here.
            If (Not OBRIVIA.Mails.Mail.SendTemplateMail(mailTo.ToString, mailSubject.ToString, mailBody.ToString, mailBody.ToString, OBRIVIA.Globals.Consts.ClsEmptyString, attachs, Nothing, Nothing, Nothing, Nothing, CC.ToString, OBRIVIA.Globals.Consts.ClsEmptyString, Nothing)) Then
                result.documentError = True
                Throw New Exceptions.LocalizedException(Exceptions.Err.eMailException, Exceptions.LocalizedException.SeverityTypes.eError)
            End If

            result.documentError = False
            Return result

        Catch ex As Exception
            Sentinel.logControllerErrors(ex, Sentinel.eErrorSeverity.eError, OBRIVIA.Globals.Consts.ClsDocumentManager, ObjParentName, ObjParentId, OBRIVIA.Globals.Consts.CLsEntityRecordPemission, OBRIVIA.Globals.Consts.Attach, OBRIVIA.Web.GlobalVars.ConfToken.UserSecurity.UserName, OBRIVIA.Web.GlobalVars.ConfToken.UserSecurity.UserId, OBRIVIA.Globals.Consts.ClsEmptyString)
            Throw New Exceptions.LocalizedException(ex, Exceptions.Err.eSendSelectedAttachmentsException, Exceptions.LocalizedException.SeverityTypes.eError)
        End Try

    End Function

    ''' <summary>
    ''' ERP version of the mail send. For each GUID it loads the configuration entity and the ERP
    ''' link, then resolves the path through AppendToDocumentERP.
    ''' </summary>
    Private Shared Function sendSelectedDocumentsERP(ObjParentName As String, ObjParentId As String, Attachments As String, mailTo As String, mailSubject As String, mailBody As String, Optional CC As Object = "") As DocumentManager.DocumentResult

        Try

            Dim docERP As EntityObject
            Dim objDoc As EntityObject
            Dim result As New DocumentResult
            Dim filesList
            Dim attachs As New List(Of System.Net.Mail.Attachment)

            If Not Util.IsBlank(Attachments) Then
                filesList = Attachments.Split(","c)
                For Each file As String In filesList
                    objDoc = New EntityObject(OBRIVIA.Globals.Consts.ClsEntityFlexDocument, OBRIVIA.Globals.Consts.ClsOBJECTNAME & "='" & SqlEscape(ObjParentName) & "'", OBRIVIA.Web.GlobalVars.ConfToken)
                    docERP = New EntityObject(OBRIVIA.Globals.Consts.ClsEntityDocumentErp, OBRIVIA.Globals.Consts.DocumentBoxes & SqlEscape(file) & OBRIVIA.Globals.Consts.OBJECTNAME & objDoc(OBRIVIA.Globals.Consts.ClsOBJECT).ToString & OBRIVIA.Globals.Consts.ClsANDCODOBJERP & SqlEscape(ObjParentId) & "'", OBRIVIA.Web.GlobalVars.ConfToken)
                    Dim _path As String = AppendToDocumentERP(ObjParentName, ObjParentId, docERP(OBRIVIA.Globals.Consts.ClsDOCGUID).ToString())

                    Try
                        attachs.Add(New System.Net.Mail.Attachment(_path.ToString()) With {
                                    .Name = Dir(_path).ToString()})
                    Catch ex As Exception
                        Throw New InvalidOperationException(Exceptions.Err.eInsuficientPermissionException, ex)
                    End Try
                Next
            End If

            If (Not OBRIVIA.Mails.Mail.SendTemplateMail(mailTo.ToString, mailSubject.ToString, mailBody.ToString, mailBody.ToString, OBRIVIA.Globals.Consts.ClsEmptyString, attachs, Nothing, Nothing, Nothing, Nothing, CC.ToString, OBRIVIA.Globals.Consts.ClsEmptyString, Nothing)) Then
                result.documentError = True
                Throw New Exceptions.LocalizedException(Exceptions.Err.eMailException, Exceptions.LocalizedException.SeverityTypes.eError)
            End If

            result.documentError = False
            Return result

        Catch ex As Exception
            Sentinel.logControllerErrors(ex, Sentinel.eErrorSeverity.eError, OBRIVIA.Globals.Consts.ClsDocumentManager, ObjParentName, ObjParentId, OBRIVIA.Globals.Consts.CLsEntityRecordPemission, OBRIVIA.Globals.Consts.Attach, OBRIVIA.Web.GlobalVars.ConfToken.UserSecurity.UserName, OBRIVIA.Web.GlobalVars.ConfToken.UserSecurity.UserId, OBRIVIA.Globals.Consts.ClsEmptyString)
            Throw New Exceptions.LocalizedException(ex, Exceptions.Err.eSendSelectedAttachmentsException, Exceptions.LocalizedException.SeverityTypes.eError)
        End Try

    End Function

#End Region

#Region "Entities"

#Region "DocumentResult"

    ''' <summary>
    ''' Carries one document, or the outcome of an operation, back to the caller. Every method that
    ''' sets permissionError also sets documentError. javacode is filled only by the zip downloads,
    ''' and inProgress only by GetDocumentFLX.
    ''' </summary>
    <Serializable()>
    Public Class DocumentResult
        Public docGuid As String
        Public creationDate As DateTime
        Public category As String
        Public categoryId As String
        Public description As String
        Public downloadLink As String
        Public name As String
        Public path As String
        Public origin As String
        Public iconClass As String
        Public documentType As String
        Public documentError As Boolean = False
        Public permissionError As Boolean = False
        ''' <summary>
        ''' Starts as ClsEmptyString and is filled only when the path or link contains ClsDOT. The
        ''' separator is included.
        ''' </summary>
        Public [extension] As String = ClsEmptyString
        Public inProgress As Boolean = False
        Public javacode As String

    End Class

#End Region

#Region "CategoryResult"

    ''' <summary>
    ''' One category row: its code and the text from the ClsMemo column.
    ''' </summary>
    <Serializable()>
    Public Class CategoryResult
        Public categoryId As String
        Public category As String
    End Class

#End Region

#Region "ConfigResult"

    ''' <summary>
    ''' Holds one configuration row for a record type. GetConfiguration lowercases every text field.
    ''' StorageMode is Friend, so only code in this assembly can read the mode that the dispatchers
    ''' compare with DocumentMode.eFLX.
    ''' </summary>
    <Serializable()>
    Public Class ConfigResult
        Friend StorageMode As String
        Public ERPObjectName As String
        Public DefaultCategoryId As String
        Public CategoryFilter As String
        Public dropboxFolderCreate As Boolean
        Public dropboxFolderLink As Boolean
        Public dropboxFileCreate As Boolean
        Public dropboxFileLink As Boolean
        Public driveFolderCreate As Boolean
        Public driveFolderLink As Boolean
        Public driveFileCreate As Boolean
        Public driveFileLink As Boolean
        Public diskFolderCreate As Boolean
        Public diskFolderLink As Boolean
        Public diskFileCreate As Boolean
        Public diskFileLink As Boolean
        Public ExtensionId As String
        Public Extensions As String
    End Class

#End Region

#End Region

End Class
#End Region
