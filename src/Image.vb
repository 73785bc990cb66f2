Imports OBRIVIA.Objects
Imports OBRIVIA.Security
Imports OBRIVIA.Data
Imports OBRIVIA.Exceptions
Imports OBRIVIA.Web.GlobalVars
Imports OBRIVIA.Utilities.General
Imports System.IO
Imports System.Text.RegularExpressions
Imports OBRIVIA.Utilities
Imports App.Strings

Public Class Image
    ''' <summary>
    ''' Value is the stored file reference. Text is what the caller shows, either the same path or a
    ''' one-hour download link.
    ''' </summary>
    Public Class ImageRetHelper
        Public Value As String
        Public Text As String
    End Class

    ''' <summary>
    ''' Checks the extension of Name against the property's allow list, then decodes the Base64
    ''' content. It then works out the target file reference and writes the bytes under
    ''' impersonation. Objects other than GetText302 get a fresh, non-colliding file name under the
    ''' expanded root path. For GetText302, CurrentValue is reused after a path check. How the path
    ''' is mapped to disk depends on prop.RootPathType, and the naming step and the writing step
    ''' must agree on it.
    ''' </summary>
    Public Shared Function SaveFile(Mode As String, ObjectName As String, PropertyName As String, FileName As String, Base64 As String,
                                    CurrentValue As String, FormValues As KeyValuePairs(), Name As String) As ImageRetHelper
        Dim imp As New Impersonate
        Dim retValue As New ImageRetHelper
        Dim dbManager As DataManager = Nothing
        Try
            Dim prop As Settings.ObjectProperty = Edit.GetPropConfig(Mode, ObjectName, PropertyName)
            dbManager = New DataManager(StringTable.GetText022(), False, Nothing)
            Dim allowFiles As String
            allowFiles = Convert.ToString(dbManager.GetValue(String.Format(StringTable.LookupString703(), prop.ExtensionId), Nothing))
            Dim allowFilesArr() As String = allowFiles.ToLower.Split(New Char() {"|"})
            ' The extension check uses Name, while the saved file name is built from FileName.
            Dim FileExt As String = Name.Substring(Name.LastIndexOf(StringTable.GetText287())).ToLower
            If allowFilesArr.Contains(FileExt) Or allowFiles = StringTable.GetText288() Then


                Dim fileNameRegex As New Regex(StringTable.GetText285())

                Dim RootPath As String = prop.RootPath

                imp.startImpersonation()

                'Convert the file from base64
                Dim bytes() As Byte = Convert.FromBase64String(Base64)

                'Save the file and sets the filename
                If ObjectName <> StringTable.GetText302() Then
                    ' FileName is cleaned by removing every match of the GetText285 pattern, then
                    ' the LookupString704 suffix is appended. The retry loop below splits the name
                    ' at its last GetText287 marker.
                    FileName = fileNameRegex.Replace(FileName, StringTable.GetText002()) & StringTable.LookupString704()
                    Dim fileCount As Integer
                    Dim newFileName As String
                    fileCount = 0

                    ' With an empty RootPath, nothing is written. Value becomes LookupString710
                    ' and the method returns at once.
                    If RootPath.Length <> 0 Then
                        ' A trailing separator is added when missing. GetText234 is used if the
                        ' path already contains it, and GetText231 otherwise, so the style already
                        ' in the path is kept.
                        If Not RootPath.EndsWith(StringTable.GetText231()) AndAlso Not RootPath.EndsWith(StringTable.GetText234()) Then
                            If RootPath.Contains(StringTable.GetText234()) Then
                                RootPath += StringTable.GetText234()
                            Else
                                RootPath += StringTable.GetText231()
                            End If
                        End If
                        ' Except for the LookupString705 and LookupString706 types, the root gets
                        ' a GetText293 or GetText292 prefix, chosen by the same separator test,
                        ' unless it already starts with one.
                        If prop.RootPathType <> StringTable.LookupString705() AndAlso prop.RootPathType <> StringTable.LookupString706() AndAlso
                        Not RootPath.StartsWith(StringTable.GetText292()) AndAlso Not RootPath.StartsWith(StringTable.GetText293()) Then
                            If RootPath.Contains(StringTable.GetText234()) Then
                                RootPath = StringTable.GetText293() & RootPath
                            Else
                                RootPath = StringTable.GetText292() & RootPath
                            End If
                        End If

                        Dim tmpPath As String = RootPath
                        ' Each key wrapped in GetText016 and LookupString432 is replaced by its
                        ' form value. Any value with a parent-directory segment aborts the save
                        ' before it is substituted. A null value is skipped, which leaves its
                        ' placeholder in the path.
                        If Not FormValues Is Nothing Then
                            For Each pair As KeyValuePairs In FormValues
                                If Not pair.Value Is Nothing Then
                                    If HasParentSegment(pair.Value.ToString) Then
                                        Throw New LocalizedException(StringTable.LookupString709(), LocalizedException.SeverityTypes.Exclamation, Nothing)
                                    End If
                                    tmpPath = Util.ReplaceStr(tmpPath, StringTable.GetText016() & pair.Key & StringTable.LookupString432(), pair.Value.ToString)
                                End If
                            Next
                        End If

                        RootPath = ConfToken.UserSecurity.ParseDefaultVars(tmpPath)

                        ' Each type maps the root differently: MapPath, MapImagePath, or
                        ' ParseDefaultVars used as a literal path. Each one creates the directory
                        ' when it is missing.
                        Select Case prop.RootPathType
                            Case StringTable.LookupString707()
                                If Not Directory.Exists(ConfToken.MapPath(RootPath)) Then Directory.CreateDirectory(ConfToken.MapPath(RootPath))
                                newFileName = FileName
                                ' The counter grows until a name is free. For example, if the base
                                ' name and the variants with counters 1 and 2 already exist, the
                                ' loop stops at 3 and inserts GetText294 and 3 before the
                                ' lowercased extension.
                                While System.IO.File.Exists(ConfToken.MapPath(RootPath & newFileName))
                                    fileCount += 1
                                    newFileName = FileName.Substring(0, FileName.LastIndexOf(StringTable.GetText287())) & StringTable.GetText294() & fileCount & FileName.Substring(FileName.LastIndexOf(StringTable.GetText287())).ToLower
                                End While
                                retValue.Value = RootPath & newFileName
                            Case StringTable.LookupString708()
                                If Not Directory.Exists(ConfToken.MapImagePath(RootPath)) Then Directory.CreateDirectory(ConfToken.MapImagePath(RootPath))
                                newFileName = FileName
                                While System.IO.File.Exists(ConfToken.MapImagePath(RootPath & newFileName))
                                    fileCount += 1
                                    newFileName = FileName.Substring(0, FileName.LastIndexOf(StringTable.GetText287())) & StringTable.GetText294() & fileCount & FileName.Substring(FileName.LastIndexOf(StringTable.GetText287())).ToLower
                                End While
                                retValue.Value = RootPath & newFileName
                            Case StringTable.LookupString705(), StringTable.LookupString706()
                                If Not Directory.Exists(ConfToken.UserSecurity.ParseDefaultVars(RootPath)) Then Directory.CreateDirectory(ConfToken.UserSecurity.ParseDefaultVars(RootPath))
                                newFileName = FileName
                                While System.IO.File.Exists(ConfToken.UserSecurity.ParseDefaultVars(RootPath) & newFileName)
                                    fileCount += 1
                                    newFileName = FileName.Substring(0, FileName.LastIndexOf(StringTable.GetText287())) & StringTable.GetText294() & fileCount & FileName.Substring(FileName.LastIndexOf(StringTable.GetText287())).ToLower
                                End While
                                ' LookupString705 stores only the file name, because the write
                                ' step prepends the expanded root again. LookupString706 stores
                                ' the full expanded path.
                                retValue.Value = If(prop.RootPathType = StringTable.LookupString705(), newFileName, ConfToken.UserSecurity.ParseDefaultVars(RootPath) & newFileName)
                            Case Else
                                Throw New LocalizedException(StringTable.LookupString709(), LocalizedException.SeverityTypes.Exclamation, Nothing)

                        End Select

                    Else
                        retValue.Value = StringTable.LookupString710()
                        Return retValue
                    End If
                ElseIf HasParentSegment(CurrentValue) OrElse (IO.Path.IsPathRooted(CurrentValue) AndAlso (Util.IsBlank(RootPath) OrElse Not CurrentValue.StartsWith(ConfToken.UserSecurity.ParseDefaultVars(RootPath)))) Then
                    Throw New LocalizedException(StringTable.LookupString709(), LocalizedException.SeverityTypes.Exclamation, Nothing)
                Else
                    retValue.Value = CurrentValue
                End If


                ' The write mirrors the naming branch for the same RootPathType. Any other type is
                ' refused, as it was in naming.
                Select Case prop.RootPathType
                    Case StringTable.LookupString707()
                        System.IO.File.WriteAllBytes(ConfToken.MapPath(retValue.Value), bytes)

                        retValue.Text = retValue.Value

                    Case StringTable.LookupString708()
                        System.IO.File.WriteAllBytes(ConfToken.MapImagePath(retValue.Value), bytes)

                        ' The link points at the mapped file, keeps the file after download and
                        ' expires one hour from now.
                        Dim dwl As New Download
                        dwl.Path = ConfToken.MapImagePath(retValue.Value)
                        dwl.DeleteAfterDownload = False
                        dwl.ExpiredDate = Now.AddHours(1)
                        retValue.Text = dwl.GetLink(False, Nothing)

                    Case StringTable.LookupString705()
                        System.IO.File.WriteAllBytes(ConfToken.UserSecurity.ParseDefaultVars(RootPath) & retValue.Value, bytes)

                        Dim dwl As New Download
                        dwl.Path = ConfToken.UserSecurity.ParseDefaultVars(RootPath) & retValue.Value
                        dwl.DeleteAfterDownload = False
                        dwl.ExpiredDate = Now.AddHours(1)
                        retValue.Text = dwl.GetLink(False, Nothing)

                    Case StringTable.LookupString706()
                        ' For LookupString706, Value already holds the full expanded path, so it
                        ' is written as is.
                        System.IO.File.WriteAllBytes(retValue.Value, bytes)

                        Dim dwl As New Download
                        dwl.Path = retValue.Value
                        dwl.DeleteAfterDownload = False
                        dwl.ExpiredDate = Now.AddHours(1)
                        retValue.Text = dwl.GetLink(False, Nothing)

                    Case Else
                        Throw New LocalizedException(StringTable.LookupString709(), LocalizedException.SeverityTypes.Exclamation, Nothing)
                End Select

                Return retValue
            Else
                Throw New LocalizedException(StringTable.GetText296(), LocalizedException.SeverityTypes.Exclamation, Nothing)
            End If


        Catch ex As Exception
            LocalizedException.ThrowLocalizedException(ex, LocalizedException.SeverityTypes.Exclamation, Nothing)
        Finally
            imp.undoImpersonation()
            If Not dbManager Is Nothing Then dbManager.Close()
        End Try
    End Function

    ''' <summary>
    ''' A segment counts as a parent reference when it contains ".." and only dots and spaces
    ''' remain. For example, "a/ .. /b" gives " .. ", which trims to empty and returns True. "a..b"
    ''' keeps four characters and passes.
    ''' </summary>
    Private Shared Function HasParentSegment(value As String) As Boolean
        For Each segment As String In value.Split(New Char() {"/"c, "\"c})
            If segment.Contains("..") AndAlso segment.Trim().Trim("."c).Trim().Length = 0 Then
                Return True
            End If
        Next
        Return False
    End Function

End Class
