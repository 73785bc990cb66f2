Imports OBRIVIA.Objects
Imports OBRIVIA.Security
Imports OBRIVIA.Data
Imports OBRIVIA.Exceptions
Imports OBRIVIA.Web.GlobalVars
Imports OBRIVIA.Utilities.General
Imports System.IO
Imports OBRIVIA.Utilities
Imports App.Strings

Public Class File

    ''' <summary>
    ''' path receives whatever Utils.RoothPath returns. fileError is set, with path left unset, when
    ''' the property has no RootPath.
    ''' </summary>
    Public Class FileResult
        Public path As String
        Public fileError As Boolean = False
    End Class

    ''' <summary>
    ''' Loads the property's allowed-extension list from the database by its ExtensionId and checks
    ''' Name against it. When the check passes, the Base64 content, name and form values go to
    ''' Utils.RoothPath under impersonation.
    ''' </summary>
    Public Shared Function SaveFile(Mode As String, ObjectName As String, PropertyName As String, Base64 As String, Name As String, FormValues As KeyValuePairs()) As FileResult
        Dim imp As New Impersonate
        Dim dbManager As DataManager = Nothing
        Try
            Dim prop As Settings.ObjectProperty = Edit.GetPropConfig(Mode, ObjectName, PropertyName)
            dbManager = New DataManager(StringTable.GetText022(), False, Nothing)
            Dim allowFiles As String
            allowFiles = Convert.ToString(dbManager.GetValue(String.Format(StringTable.LookupString703(), prop.ExtensionId), Nothing))
            ' The allow list is split on pipes and lowercased. The extension is the lowercased
            ' tail of Name from its last GetText287 marker, so matching ignores case. A list equal
            ' to GetText288 accepts any extension.
            Dim allowFilesArr() As String = allowFiles.ToLower.Split(New Char() {"|"})
            Dim FileExt As String = If(Name.Contains(StringTable.GetText287()), Name.Substring(Name.LastIndexOf(StringTable.GetText287())).ToLower, StringTable.GetText002())
            If allowFilesArr.Contains(FileExt) Or allowFiles = StringTable.GetText288() Then

                Dim FileResult As New FileResult

                imp.startImpersonation()

                ' A missing RootPath is reported through fileError rather than an exception.
                If Not String.IsNullOrEmpty(prop.RootPath) Then
                    FileResult.path = Utils.RoothPath(prop.RootPath, prop.RootPathType, Base64, Name, FormValues)
                Else
                    FileResult.fileError = True
                    Return FileResult
                End If

                Return FileResult
            Else
                Throw New LocalizedException(StringTable.GetText296(), LocalizedException.SeverityTypes.Exclamation, Nothing)
            End If


        Catch ex As Exception
            LocalizedException.ThrowLocalizedException(ex, LocalizedException.SeverityTypes.Exclamation, Nothing)
        Finally
            ' Impersonation is undone and the connection closed on every exit, including the early
            ' Return and a rejected extension.
            imp.undoImpersonation()
            If Not dbManager Is Nothing Then dbManager.Close()
        End Try
    End Function
End Class
