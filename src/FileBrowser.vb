Imports OBRIVIA.Web
Imports System.IO
Imports OBRIVIA.Utilities
Imports OBRIVIA.Utilities.General
Imports OBRIVIA.Objects
Imports OBRIVIA.Exceptions
Imports OBRIVIA.Security
Imports System.Runtime.InteropServices
Imports OBRIVIA.Localization
Imports App.Strings

Public Class FileBrowser

    Enum DirEntryType
        Dir
        File
    End Enum

    <Serializable>
    Class DirEntriesResult
        Public Name As String
        Public Url As String
        Public Type As Integer

    End Class

    <Serializable>
    Class DocumentResult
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
        Public extension As String = StringTable.GetText002()
        Public inProgress As Boolean = False
    End Class

    ''' <summary>
    ''' Copies each selected entry into a temporary folder under BasePath &amp; Path, builds an
    ''' archive next to it from that folder, then deletes the folder so only the archive remains.
    ''' Entries are relative to BasePath, not to Path, so a selection made inside a subfolder must
    ''' carry its subfolder prefix.
    ''' </summary>
    Private Shared Sub Zip(BasePath As String, Path As String, listOfFilesToZip As List(Of String))
        CheckOnDirectoryEscape(listOfFilesToZip)
        Dim docGuid = StringTable.GetText229()
        Dim tempFolder = BasePath & Path & docGuid
        Dim tempZip = BasePath & Path & StringTable.GetText230()
        ' ZipFile.CreateFromDirectory throws when the target archive already exists, and File.Copy
        ' without overwrite throws on an existing target, so leftovers from an earlier call are
        ' removed first.
        If Directory.Exists(tempFolder) Then Directory.Delete(tempFolder, True)
        If IO.File.Exists(tempZip) Then IO.File.Delete(tempZip)

        Directory.CreateDirectory(tempFolder)

        ' Entries that are neither an existing file nor an existing folder are skipped without
        ' error.
        For Each fileToZip In listOfFilesToZip
            Dim FileFullpath = BasePath & fileToZip
            If IO.File.Exists(FileFullpath) Then
                ' Only the segment after the last '/' is kept, so "a/b/report.pdf" lands as
                ' report.pdf directly in the temporary folder. Two selected files with the same
                ' final name make the second File.Copy throw.
                Dim fileSplitted = fileToZip.Split(New Char() {"/"c})
                Dim filename = StringTable.GetText231() & fileSplitted(fileSplitted.Length - 1)
                Dim destinyFile = BasePath & Path & docGuid & filename
                IO.File.Copy(FileFullpath, destinyFile)
            Else
                If Directory.Exists(FileFullpath) Then
                    Dim fileSplitted = fileToZip.Split(New Char() {"/"c})
                    Dim filename = StringTable.GetText231() & fileSplitted(fileSplitted.Length - 1)
                    Dim destinyFile = BasePath & Path & docGuid & filename
                    ' Folders are copied recursively, with overwrite set to True, under their last
                    ' path segment.
                    My.Computer.FileSystem.CopyDirectory(FileFullpath, destinyFile, True)
                End If

            End If
        Next
        ' The archive gets the GetText230 name, which AddItem matches to give its download link a
        ' 30-second expiry and delete-after-download.
        IO.Compression.ZipFile.CreateFromDirectory(tempFolder, tempZip)

        If Directory.Exists(tempFolder) Then Directory.Delete(tempFolder, True)
    End Sub

    ''' <summary>
    ''' Any nonzero count throws, so one matching entry rejects the whole list before a file is
    ''' touched. A Nothing list throws a NullReferenceException in the For Each.
    ''' </summary>
    Private Shared Sub CheckOnDirectoryEscape(listOfFiles As List(Of String))
        Dim found = 0
        For Each fileToCheck In listOfFiles
            If fileToCheck.Contains(StringTable.GetText232()) Then
                found = found + 1
            End If
        Next
        If found > 0 Then
            Throw New LocalizedException(StringTable.GetText233(), LocalizedException.SeverityTypes.Error, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Files are deleted directly, folders recursively, and missing entries are ignored. Nothing is
    ''' rolled back: an exception partway through leaves earlier entries deleted.
    ''' </summary>
    Private Shared Sub RemoveDoc(BasePath As String, listOfFilesToDelete As List(Of String))
        CheckOnDirectoryEscape(listOfFilesToDelete)
        For Each fileToDelete In listOfFilesToDelete
            Dim FullPath = BasePath & fileToDelete
            If IO.File.Exists(FullPath) Then
                IO.File.Delete(FullPath)
            Else
                If Directory.Exists(FullPath) Then
                    Directory.Delete(FullPath, True)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Both the existing-folder case and any creation failure end in the same GetText235 message.
    ''' The Throw inside the Try is caught by the Catch below and wrapped again.
    ''' </summary>
    Private Shared Sub CreateFolder(ByVal BasePath As String, ByVal NewFolderName As String)
        CheckOnDirectoryEscape(NewFolderName)
        Try
            Dim createFullPath = BasePath & StringTable.GetText234() & NewFolderName
            If Directory.Exists(createFullPath) Then
                Throw New LocalizedException(StringTable.GetText235(), LocalizedException.SeverityTypes.Error, Nothing)
            End If
            Directory.CreateDirectory(createFullPath)
        Catch ex As Exception
            Throw New LocalizedException(ex, StringTable.GetText235(), LocalizedException.SeverityTypes.Error, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Single-string overload of the list check above; a Nothing argument throws a
    ''' NullReferenceException rather than the localized error.
    ''' </summary>
    Private Shared Sub CheckOnDirectoryEscape(ByVal Path As String)
        If Path.Contains(StringTable.GetText232()) Then
            Throw New LocalizedException(StringTable.GetText233(), LocalizedException.SeverityTypes.Error, Nothing)
        End If
    End Sub
    ''' <summary>
    ''' Resolves the module root again through GetPath and appends FolderEx. A file yields one
    ''' entry, a folder yields its direct files and subfolders, and a missing path yields an empty
    ''' list. The array holds one element, so the loop runs once.
    ''' </summary>
    Private Shared Function LoadFiles(ByVal _objectName As String, ByVal ObjectWhere As String, ByVal ModuleName As String, Optional ByVal FolderEx As String = "") As List(Of DirEntriesResult)

        Try
            Dim result As New List(Of DirEntriesResult)
            Dim FullPath = GetPath(_objectName, ObjectWhere, ModuleName)
            Dim CompletePath As String() = {FullPath & FolderEx}
            For Each _path In CompletePath

                If IO.File.Exists(_path) Then
                    AddFile(_path, result)

                ElseIf IO.Directory.Exists(_path) Then
                    AddDir(_path, result)
                End If
            Next
            Return result
        Catch ex As Exception

            ' The Return Nothing below is reached only if this call returns instead of throwing.
            LocalizedException.ThrowLocalizedException(ex, LocalizedException.SeverityTypes.Error, Nothing)

        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Dispatches on ActionType: list, delete, create folder or zip. After any change it returns a
    ''' fresh listing of Path, so the caller always gets the post-action state. An unknown action
    ''' throws.
    ''' </summary>
    Public Shared Function GetData(ByVal ObjectName As String,
                                    ByVal ObjectWhere As String,
                                    ByVal ModuleName As String,
                                    ByVal ActionType As String,
                                    ByVal SelectedEntries As List(Of String),
                                    ByVal NewFolderName As String,
                                    Optional ByVal Path As String = "") As List(Of DirEntriesResult)
        Try
            ' Path is checked once here; LoadFiles, CreateFolder and Zip then use it without
            ' checking it again.
            CheckOnDirectoryEscape(Path)
            Dim BasePath = GetPath(ObjectName, ObjectWhere, ModuleName)
            ' Creating the module root on first use gives later delete, create and zip actions an
            ' existing base folder.
            If Not Directory.Exists(BasePath) Then
                Directory.CreateDirectory(BasePath)
            End If
            Select Case ActionType
                Case StringTable.GetText227()
                    Return LoadFiles(ObjectName, ObjectWhere, ModuleName, Path)
                Case StringTable.GetText236()
                    RemoveDoc(BasePath, SelectedEntries)
                    Return LoadFiles(ObjectName, ObjectWhere, ModuleName, Path)
                Case StringTable.GetText237()
                    ' The folder is created under BasePath, the GetText231 separator and Path.
                    ' CreateFolder then inserts GetText234 before NewFolderName, which it checks
                    ' itself.
                    CreateFolder(BasePath & StringTable.GetText231() & Path, NewFolderName)
                    Return LoadFiles(ObjectName, ObjectWhere, ModuleName, Path)
                Case StringTable.GetText238()
                    Zip(BasePath, Path, SelectedEntries)
                    Return LoadFiles(ObjectName, ObjectWhere, ModuleName, Path)

                Case Else
                    Throw New LocalizedException(StringTable.GetText233(), LocalizedException.SeverityTypes.Error, Nothing)
            End Select
        Catch ex As Exception
            LocalizedException.ThrowLocalizedException(ex, LocalizedException.SeverityTypes.Error, Nothing)

        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Decodes the whole Base64 payload and writes it to BasePath &amp; CurrentPath &amp;
    ''' DocumentName, replacing any existing file. The write happens only when DocumentType equals
    ''' one of two configured values. Any other type writes nothing and still returns a default
    ''' DocumentResult.
    ''' </summary>
    Public Shared Function SetDocument(ByVal ObjectName As String,
               ByVal ObjectWhere As String,
               ByVal ModuleName As String,
               ByVal DocumentName As String,
               ByVal DocumentType As String,
               ByVal Base64 As String,
               ByVal DocAction As String,
               ByVal PartialUpload As Boolean,
               ByVal CurrentPath As String) As DocumentResult
        Try
            Dim FileResult = New DocumentResult

            Dim bytearraycontent As Byte() = Nothing
            ' The joined string is checked, so a marker split across CurrentPath and DocumentName
            ' is also caught.
            CheckOnDirectoryEscape(CurrentPath & DocumentName)
            Dim BasePath As String = GetPath(ObjectName, ObjectWhere, ModuleName)
            Select Case DocumentType
                Case StringTable.GetText239(), StringTable.GetText240()
                    ' Invalid Base64 raises a FormatException, which the Catch wraps with the
                    ' GetText241 message.
                    bytearraycontent = System.Convert.FromBase64String(Base64)
                    System.IO.File.WriteAllBytes(BasePath & CurrentPath & DocumentName, bytearraycontent)

                    Return FileResult

            End Select
            Return FileResult
        Catch ex As Exception
            Throw New LocalizedException(ex, StringTable.GetText241(), LocalizedException.SeverityTypes.Error, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Appends one decoded chunk to the end of the target file. FileMode.Append creates the file if
    ''' it is absent, so the first chunk starts it, and callers must send chunks in order because
    ''' each call reopens the file and writes at its end. Impersonation wraps all file access and is
    ''' undone in Finally, even on failure.
    ''' </summary>
    Public Shared Function AppendToDocument(ByVal ObjectName As String,
               ByVal ObjectWhere As String,
               ByVal ModuleName As String,
               ByVal DocumentName As String,
               ByVal CurrentPath As String,
               ByVal Base64 As String,
               ByVal LastAppend As Boolean) As Boolean
        Dim _impersonate As New Impersonate
        Try
            _impersonate.startImpersonation()
            CheckOnDirectoryEscape(CurrentPath & DocumentName)
            Dim FullPath As String = GetPath(ObjectName, ObjectWhere, ModuleName) & CurrentPath & DocumentName
            Dim bytearraycontent = System.Convert.FromBase64String(Base64)
            ' FileShare.ReadWrite lets other readers or writers keep the same file open while this
            ' chunk is written.
            Using fs As New FileStream(FullPath, FileMode.Append, FileAccess.Write, FileShare.ReadWrite)
                fs.Write(bytearraycontent, 0, bytearraycontent.Length)
            End Using
            Return True
        Catch ex As Exception
            ' The underlying exception text is appended to the localized prefix, so the caller
            ' sees the concrete cause.
            Throw New LocalizedException(ex, StringTable.GetText242() & ex.Message, LocalizedException.SeverityTypes.Error, Nothing)
        Finally
            _impersonate.undoImpersonation()
        End Try

    End Function

    ''' <summary>
    ''' Deletes the file at the resolved module path itself, not a file below it. If that path is a
    ''' folder or does not exist, nothing is deleted and a default DocumentResult is still returned.
    ''' </summary>
    Public Shared Function RemoveDocument(ByVal ObjectName As String, ByVal ObjectWhere As String, ByVal ModuleName As String) As DocumentResult
        Dim _impersonate As New Impersonate
        Try
            Dim FileResult = New DocumentResult
            _impersonate.startImpersonation()
            Dim BasePath As String = GetPath(ObjectName, ObjectWhere, ModuleName)
            If IO.File.Exists(BasePath) Then
                My.Computer.FileSystem.DeleteFile(BasePath)
            End If
            Return FileResult
        Catch ex As Exception
            Throw New LocalizedException(ex, StringTable.GetText243(), LocalizedException.SeverityTypes.Error, Nothing)
        Finally
            _impersonate.undoImpersonation()
        End Try
    End Function

    ''' <summary>
    ''' Looks up the module configuration and accepts its Path only if it starts with the GetText244
    ''' marker and lacks the GetText232 marker; otherwise it throws. The path first gets the user's
    ''' default variables. If the GetText016 placeholder marker remains, it is expanded through an
    ''' EntityObject built from the module's object name and filter. The result is mapped by
    ''' ConfToken.MapDocumentPath.
    ''' </summary>
    Private Shared Function GetPath(_objectName As String, _ObjectWhere As String, _moduleName As String) As String

        Dim MD = ConfToken.EnvironmentSettings.GetModule(_moduleName)

        If MD.Path.StartsWith(StringTable.GetText244()) AndAlso Not MD.Path.Contains(StringTable.GetText232()) Then
            Dim path = ConfToken.UserSecurity.ParseDefaultVars(MD.Path)

            If path.Contains(StringTable.GetText016()) Then

                Dim l_objectname = _objectName

                If Not Util.IsBlank(_objectName) Then
                    ' For a collection object, its DefaultChild is used in place of the
                    ' collection, both as the keyword substitute and to build the EntityObject
                    ' below.
                    If ConfToken.ObjectsConfiguration(_objectName).IsCollection Then
                        l_objectname = ConfToken.ObjectsConfiguration(_objectName).DefaultChild
                    End If
                End If

                ' A Nothing filter becomes the GetText002 value before it is used to build entity
                ' objects.
                If _ObjectWhere Is Nothing Then _ObjectWhere = StringTable.GetText002()
                Dim modOName = MD.ObjectName
                Dim modOFilter = MD.ObjectFilter


                ' Only the configured side is lower-cased, so the keyword match is
                ' case-insensitive on the module's value. A match makes the module use the
                ' caller's object name or filter.
                If modOName.ToLower = StringTable.GetText014() Then
                    modOName = l_objectname
                End If
                If modOFilter.ToLower = StringTable.GetText015() Then
                    modOFilter = _ObjectWhere
                End If
                ' Placeholders left in the name or filter are resolved against the caller's object
                ' when one is given, otherwise against the user's default variables.
                If (modOName.Contains(StringTable.GetText016()) OrElse modOFilter.Contains(StringTable.GetText016())) Then

                    If Not Util.IsBlank(l_objectname) Then
                        Dim objectEO = New EntityObject(l_objectname, _ObjectWhere, ConfToken)
                        If modOName.Contains(StringTable.GetText016()) Then modOName = objectEO.ParseString(modOName, False)
                        If modOFilter.Contains(StringTable.GetText016()) Then modOFilter = objectEO.ParseString(modOFilter, False)
                    Else
                        If modOName.Contains(StringTable.GetText016()) Then modOName = ConfToken.UserSecurity.ParseDefaultVars(modOName)
                        If modOFilter.Contains(StringTable.GetText016()) Then modOFilter = ConfToken.UserSecurity.ParseDefaultVars(modOFilter)
                    End If

                End If
                ' This second EntityObject is built only from the resolved name and filter, and
                ' serves solely to expand the remaining placeholders in the path template.
                Dim fakeEO = New EntityObject(modOName, modOFilter, ConfToken)

                path = fakeEO.ParseString(path, False)
            End If

            Return ConfToken.MapDocumentPath(path)
        Else
            Throw New LocalizedException(StringTable.GetText245(), LocalizedException.SeverityTypes.Error, Nothing)
        End If

    End Function


    ''' <summary>
    ''' Lists one level only, with all files first and then subfolders; entries keep the order the
    ''' Directory methods return.
    ''' </summary>
    Private Shared Sub AddDir(_dirName As String, ByRef Dirlist As List(Of DirEntriesResult))

        Dim listOfFiles As String() = Directory.GetFiles(_dirName)
        Dim listOfSubFolders As String() = Directory.GetDirectories(_dirName)
        For Each filePath In listOfFiles
            AddFile(filePath, Dirlist)
        Next
        For Each dirPAth In listOfSubFolders
            AddItem(dirPAth, DirEntryType.Dir, Dirlist)
        Next

    End Sub

    ''' <summary>
    ''' Name is the last path segment. Folders get an empty Url, and files get a download link whose
    ''' path is mapped through ConfToken.MapDocumentPath. The archive name from Zip gets a 30-second
    ''' link that deletes the file after download; every other file gets an 8-hour link that keeps
    ''' it.
    ''' </summary>
    Private Shared Sub AddItem(_itemName As String, _itemType As Integer, ByRef Dirlist As List(Of DirEntriesResult))

        Dim result As New DirEntriesResult
        result.Name = Path.GetFileName(_itemName)
        result.Type = _itemType

        Dim dwnLink As New Utilities.Download
        dwnLink.Path = ConfToken.MapDocumentPath(_itemName)

        If result.Name = StringTable.GetText230() Then
            dwnLink.DeleteAfterDownload = True
            dwnLink.ExpiredDate = Now.AddSeconds(30)
        Else
            dwnLink.DeleteAfterDownload = False
            dwnLink.ExpiredDate = Now.AddHours(8)
        End If

        ' _itemType arrives as an Integer, so it is compared with the enum values. A value
        ' matching neither leaves Url unset.
        If _itemType = DirEntryType.Dir Then
            result.Url = StringTable.GetText002()

        ElseIf _itemType = DirEntryType.File Then
            result.Url = dwnLink.GetLink(False, Nothing)

        End If

        Dirlist.Add(result)
    End Sub

    Private Shared Sub AddFile(_fieName As String, ByRef Filist As List(Of DirEntriesResult))
        AddItem(_fieName, DirEntryType.File, Filist)
    End Sub

End Class
