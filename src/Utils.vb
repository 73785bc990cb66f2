Imports System.IO
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json
Imports OBRIVIA.Objects.Settings
Imports OBRIVIA.Sec.Security.Cryptography
Imports OBRIVIA.Utilities
Imports System.Security.Claims
Imports OBRIVIA.Web
Imports OBRIVIA.Utilities.Web
Imports System.IO.Compression
Imports OBRIVIA.Utilities.SQL
Imports OBRIVIA.WebUtils
Imports OBRIVIA.Utilities.General
Imports OBRIVIA.Utilities.General.Util
Imports OBRIVIA.Exceptions
Imports App.Strings

Public Class Utils
    ''' <summary>
    ''' Returns the module definition resolved for the given object context, page filter and defaults
    ''' </summary>
    Public Shared Function GetModuleInfo(ByRef ObjectName As String, ByRef ObjectWhere As String, ModuleName As String, PageName As String,
                                         Optional ByVal Defaults As OBRIVIA.Utilities.General.KeyValuePairs() = Nothing) As OBRIVIA.Environment.ModuleDefinition
        Try

            Dim Kanban_ObjectName As String = StringTable.GetText002()
            Dim Kanban_ObjectWhere As String = StringTable.GetText002()
            Dim Kanban_sqlSentence As String

            'Get setting for the widget module
            Dim mdef As OBRIVIA.Environment.ModuleDefinition = GlobalVars.ConfToken.EnvironmentSettings.GetModule(ModuleName)

            'Get the Module sql sentence
            Kanban_sqlSentence = If(mdef.SQLSentence, StringTable.GetText002())
            Dim FinalWhere As String = StringTable.GetText002()
            If ObjectName Is Nothing Then ObjectName = StringTable.GetText002()
            If ObjectWhere Is Nothing Then ObjectWhere = StringTable.GetText002()

            'Check if the Module defines an object an a filter for the object
            If Not IsBlank(mdef.ObjectName) Then Kanban_ObjectName = mdef.ObjectName
            If Not IsBlank(PageName) Then FinalWhere = If(mdef.GetPageFilter(PageName), StringTable.GetText002())
            If Not IsBlank(mdef.ObjectFilter) Then Kanban_ObjectWhere = mdef.ObjectFilter

            'If we do not find a definition the inherit the variables from parent object.
            If Kanban_ObjectName.ToLower = StringTable.GetText014() Then Kanban_ObjectName = ObjectName
            If Kanban_ObjectWhere.ToLower = StringTable.GetText015() Then Kanban_ObjectWhere = ObjectWhere

            'Check for default variables in the SqlSentence
            If Not IsBlank(Kanban_sqlSentence) AndAlso Kanban_sqlSentence.Contains(StringTable.GetText016()) Then Kanban_sqlSentence = GlobalVars.ConfToken.UserSecurity.ParseDefaultVars(Kanban_sqlSentence)
            If Not IsBlank(Kanban_ObjectName) AndAlso Kanban_ObjectName.Contains(StringTable.GetText016()) Then Kanban_ObjectName = GlobalVars.ConfToken.UserSecurity.ParseDefaultVars(Kanban_ObjectName)
            If Not IsBlank(Kanban_ObjectWhere) AndAlso Kanban_ObjectWhere.Contains(StringTable.GetText016()) Then Kanban_ObjectWhere = GlobalVars.ConfToken.UserSecurity.ParseDefaultVars(Kanban_ObjectWhere)
            If Not IsBlank(FinalWhere) AndAlso FinalWhere.Contains(StringTable.GetText016()) Then FinalWhere = GlobalVars.ConfToken.UserSecurity.ParseDefaultVars(FinalWhere)

            'Check for default object and variables in the SqlSentence
            If Kanban_ObjectName.Contains(StringTable.GetText016()) OrElse Kanban_ObjectWhere.Contains(StringTable.GetText016()) OrElse FinalWhere.Contains(StringTable.GetText016()) OrElse Kanban_sqlSentence.Contains(StringTable.GetText016()) Then
                If Not IsBlank(ObjectName) AndAlso Not IsBlank(ObjectWhere) Then
                    Dim eo As OBRIVIA.Objects.EntityObject = New OBRIVIA.Objects.EntityObject(ObjectName, ObjectWhere, GlobalVars.ConfToken)
                    If Kanban_ObjectName.Contains(StringTable.GetText016()) Then Kanban_ObjectName = eo.ParseString(Kanban_ObjectName, False)
                    If Kanban_ObjectWhere.Contains(StringTable.GetText016()) Then Kanban_ObjectWhere = eo.ParseString(Kanban_ObjectWhere, False)
                    If FinalWhere.Contains(StringTable.GetText016()) Then FinalWhere = eo.ParseString(FinalWhere, False)
                    If Kanban_sqlSentence.Contains(StringTable.GetText016()) Then Kanban_sqlSentence = eo.ParseString(Kanban_sqlSentence, False)
                End If

                'Parse defaults 
                If Not IsBlank(Defaults) AndAlso Kanban_sqlSentence.Contains(StringTable.GetText016()) Then Kanban_sqlSentence = ParseTextWithDefaults(Kanban_sqlSentence, Defaults)
                If Not IsBlank(Defaults) AndAlso Kanban_ObjectWhere.Contains(StringTable.GetText016()) Then Kanban_ObjectWhere = ParseTextWithDefaults(Kanban_ObjectWhere, Defaults)
            End If

            'Replace Object name and filter
            If Not IsBlank(Kanban_sqlSentence) AndAlso Kanban_sqlSentence.Contains(StringTable.GetText016()) Then
                Kanban_sqlSentence = ReplaceStr(Kanban_sqlSentence, StringTable.GetText014(), Kanban_ObjectName)
                Kanban_sqlSentence = ReplaceStr(Kanban_sqlSentence, StringTable.GetText015(), Kanban_ObjectWhere)
            End If

            'Add filter to the sql statement
            If Not IsBlank(Kanban_sqlSentence) AndAlso Not IsBlank(Kanban_ObjectWhere) Then Kanban_sqlSentence = SQLUtilities.AddWhere(Kanban_sqlSentence, Kanban_ObjectWhere, True)

            'Add filter to the sql statement
            If Not IsBlank(Kanban_sqlSentence) AndAlso Not IsBlank(FinalWhere) Then
                Kanban_sqlSentence = SQLUtilities.AddWhere(Kanban_sqlSentence, FinalWhere, True)
                'Aqui se añade para saber si la where tiene filtro de objecto
                Kanban_ObjectWhere = FinalWhere
            End If
            mdef.SQLSentence = Kanban_sqlSentence
            ObjectWhere = Kanban_ObjectWhere
            ObjectName = Kanban_ObjectName
            Return mdef

        Catch ex As Exception
            Throw New LocalizedException(ex, StringTable.CachedString891(), LocalizedException.SeverityTypes.High, Nothing)
        End Try
    End Function
    ''' <summary>
    ''' Gets the Path and creates it if it does not exists
    ''' </summary>
    Public Shared Function RoothPath(RootPath As String, RootPathType As String, Base64 As String, Name As String,
                                     FormValues As OBRIVIA.Utilities.General.KeyValuePairs()) As String
        Dim fileName As String = String.Empty
        Dim Count As Integer = 0
        Dim fileByteArray As Byte()

        If Not IsPlainName(Name) Then Throw New ArgumentException("Invalid file name.", "Name")

        ' *** Ensure that we have an ending separator in the path to add to our file
        If Not RootPath.EndsWith(StringTable.GetText231()) AndAlso Not RootPath.EndsWith(StringTable.GetText234()) Then
            If RootPath.Contains(StringTable.GetText234()) Then
                RootPath += StringTable.GetText234()
            Else
                RootPath += StringTable.GetText231()
            End If
        End If

        ' *** Retrieve the correct page path
        If RootPathType <> StringTable.LookupString705() AndAlso RootPathType <> StringTable.LookupString706() Then
            If Not RootPath.StartsWith(StringTable.GetText292()) AndAlso Not RootPath.StartsWith(StringTable.GetText293()) Then
                If RootPath.Contains(StringTable.GetText234()) Then
                    RootPath = StringTable.GetText293() + RootPath
                Else
                    RootPath = StringTable.GetText292() + RootPath
                End If
            End If
        End If
        Dim RootPathForReturn As String
        Dim RootPathMod = RootPath
        If FormValues IsNot Nothing Then
            For Each item In FormValues
                If item.Value IsNot Nothing Then
                    Dim itemValue As String = item.Value.ToString()
                    If itemValue.Length > 0 AndAlso Not IsPlainName(itemValue) Then Throw New ArgumentException("Invalid path value.", "FormValues")
                    RootPathMod = ReplaceStr(RootPathMod, StringTable.GetText016() + item.Key + StringTable.LookupString432(), itemValue)
                End If
            Next
        End If
        RootPath = GlobalVars.ConfToken.UserSecurity.ParseDefaultVars(RootPathMod)
        Dim extensionAt As Integer = If(Name.Contains(StringTable.GetText287()), Name.LastIndexOf(StringTable.GetText287()), Name.Length)
        Select Case RootPathType
            Case StringTable.LookupString707() ' *** in this case we're going to write to real physical disk
                ' *** Check to see if the directory exists, and if not create it
                If Not Directory.Exists(GlobalVars.ConfToken.MapPath(RootPath)) Then
                    Directory.CreateDirectory(GlobalVars.ConfToken.MapPath(RootPath))
                End If
                ' *** Check to see if the file exists, and if so, modify name and save it
                fileName = Name
                Do While IO.File.Exists(GlobalVars.ConfToken.MapPath(RootPath + fileName))
                    Count += 1
                    fileName = Name.Substring(0, extensionAt) +
                           StringTable.GetText294() + CStr(Count) +
                           Name.Substring(extensionAt).ToLower()
                Loop
                fileByteArray = Convert.FromBase64String(Base64)
                IO.File.WriteAllBytes(GlobalVars.ConfToken.MapPath(RootPath + fileName), fileByteArray)
                RootPathForReturn = RootPath + fileName
            Case StringTable.LookupString708()
                ' *** Check to see if the directory exists, and if not create it
                If Not Directory.Exists(GlobalVars.ConfToken.MapDocumentPath(RootPath)) Then
                    Directory.CreateDirectory(GlobalVars.ConfToken.MapDocumentPath(RootPath))
                End If
                ' *** Check to see if the file exists, and if so modify name and save it
                fileName = Name
                Do While IO.File.Exists(GlobalVars.ConfToken.MapDocumentPath(RootPath + fileName))
                    Count += 1
                    fileName = Name.Substring(0, extensionAt) +
                           StringTable.GetText294() + CStr(Count) +
                           Name.Substring(extensionAt).ToLower()
                Loop
                fileByteArray = Convert.FromBase64String(Base64)
                IO.File.WriteAllBytes(GlobalVars.ConfToken.MapDocumentPath(RootPath + fileName), fileByteArray)
                RootPathForReturn = RootPath + fileName
            Case StringTable.LookupString705(), StringTable.LookupString706()
                ' *** The classic RP
                ' *** Check to see if the directory exists, and if not create it
                If Not Directory.Exists(GlobalVars.ConfToken.UserSecurity.ParseDefaultVars(RootPath)) Then
                    Directory.CreateDirectory(GlobalVars.ConfToken.UserSecurity.ParseDefaultVars(RootPath))
                End If
                ' *** Check to see if the file exists, and if so modify name and save it
                fileName = Name
                Do While IO.File.Exists(GlobalVars.ConfToken.UserSecurity.ParseDefaultVars(RootPath) + fileName)
                    Count += 1
                    fileName = Name.Substring(0, extensionAt) + StringTable.GetText294() + CStr(Count) + Name.Substring(extensionAt).ToLower()
                Loop
                fileByteArray = Convert.FromBase64String(Base64)
                IO.File.WriteAllBytes(GlobalVars.ConfToken.UserSecurity.ParseDefaultVars(RootPath) + fileName, fileByteArray)
                RootPathForReturn = If(RootPathType = StringTable.LookupString705(), fileName, GlobalVars.ConfToken.UserSecurity.ParseDefaultVars(RootPath) + fileName)
            Case Else
                Throw New LocalizedException(StringTable.LookupString709(), LocalizedException.SeverityTypes.High, Nothing)
        End Select
        Return RootPathForReturn
    End Function

    ''' <summary>
    ''' Returns whether the value is a single file or folder name without any path part
    ''' </summary>
    Private Shared Function IsPlainName(Value As String) As Boolean
        Return Not String.IsNullOrEmpty(Value) AndAlso Value <> "." AndAlso Value <> ".." AndAlso
               Value.IndexOfAny(System.IO.Path.GetInvalidFileNameChars()) < 0
    End Function


    ''' <summary>
    ''' Parses a text with {} tokens. Replaces or not based on the provided dictionary
    ''' </summary>
    ''' <returns> String </returns>
    Public Shared Function ParseTextWithDefaults(ByVal Text As String, ByVal Defaults As OBRIVIA.Utilities.General.KeyValuePairs()) As String
        Dim defaultVars As New General.BaseCollection
        If Defaults IsNot Nothing Then
            For Each item In Defaults
                defaultVars.Add(item.Key, item.Value)
            Next
        End If
        Dim tokenRegex As New Regex(StringTable.GetText185())
        If Text.Contains(StringTable.GetText016()) Then
            Text = GlobalVars.ConfToken.UserSecurity.ParseDefaultVars(Text)
            If Text.Contains(StringTable.GetText016()) Then
                For Each tokenMatch As Match In tokenRegex.Matches(Text)
                    If defaultVars.ContainsKey(tokenMatch.Value.TrimStart("{"c).TrimEnd("}"c)) Then Text = Text.Replace(tokenMatch.Value, defaultVars.Item(tokenMatch.Value.TrimStart("{"c).TrimEnd("}"c)).ToString())
                Next
            End If
        End If
        Return Text.Replace(StringTable.GetText186(), StringTable.GetText187())
    End Function

#Region "Helper class"

    Public Class XSLHelper
        Public Function Translate(str As Object) As String
            Return New Localization.Translator().Translate(str.ToString(), Localization.eTranslation_Areas.UI)
        End Function
    End Class

#End Region
End Class

Public Class Upload

    ''' <summary>
    ''' Saves the file encoded in base 64 to the server path indicated by name.
    ''' </summary>
    Public Shared Function ProcessUpload(Base64 As String, Name As String, Path As String, Mode As String, ObjectName As String, PropertyName As String, FormValues As OBRIVIA.Utilities.General.KeyValuePairs()) As UploadResult

        Dim impersonator As OBRIVIA.Security.Impersonate = New OBRIVIA.Security.Impersonate
        Dim dm As Data.DataManager = Nothing
        Dim extensionAllowed As Boolean = False
        Try

            If ObjectName IsNot Nothing Then
                Dim confProp = Edit.GetPropConfig(Mode, ObjectName, PropertyName)

                dm = New Data.DataManager(StringTable.GetText022(), False, Nothing)
                Dim exts As String = Convert.ToString(dm.GetValue(String.Format(StringTable.LookupString703(), confProp.ExtensionId), Nothing))
                Dim allowedExts() As String = exts.ToLower.Split("|"c)
                Dim ext As String = Name.Substring(Name.LastIndexOf(StringTable.GetText287())).ToLower

                If allowedExts.Contains(ext) Or exts = StringTable.GetText288() Then
                    extensionAllowed = True
                Else
                    extensionAllowed = False
                End If

                If extensionAllowed Then
                    Dim result As New UploadResult
                    If Name.EndsWith(StringTable.CachedString892()) Then
                        Throw New LocalizedException(StringTable.CachedString893(), LocalizedException.SeverityTypes.High, Nothing)
                    Else
                        impersonator.startImpersonation()
                        If Path.Length Then
                            result.path = Utils.RoothPath(Path, confProp.RootPathType, Base64, Name, FormValues)
                            Return result
                        Else ' *** There was no path passed
                            result.uploadError = True
                            Return result
                        End If
                    End If
                Else
                    Throw New LocalizedException(StringTable.GetText296(), LocalizedException.SeverityTypes.High, Nothing)
                End If

            Else ' *** FN para subir a rutas de proyecto
                If extensionAllowed Then
                    Dim result As New UploadResult
                    If Name.EndsWith(StringTable.CachedString892()) Then
                        Throw New LocalizedException(StringTable.CachedString893(), LocalizedException.SeverityTypes.High, Nothing)
                    Else
                        impersonator.startImpersonation()
                        If Path.Length Then
                            result.path = Utils.RoothPath(Path, StringTable.LookupString707(), Base64, Name, FormValues)
                            Return result
                        Else ' *** There was no path passed
                            result.uploadError = True
                            Return result
                        End If
                    End If
                Else
                    Throw New LocalizedException(StringTable.GetText296(), LocalizedException.SeverityTypes.High, Nothing)
                End If
            End If

        Catch ex As Exception
            LocalizedException.ThrowLocalizedException(ex, LocalizedException.SeverityTypes.High, Nothing)
        Finally
            impersonator.undoImpersonation()
            If dm IsNot Nothing Then dm.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the configuration for the upload module
    ''' </summary>
    Public Shared Function GetConfig(ObjectName As String, ObjectWhere As String, ModuleName As String, PageName As String) As UploadConfig
        Try

            'Get the module definition depending on the context. It checks for a specific page context and Parent Object/Where clause
            Dim mdef As OBRIVIA.Environment.ModuleDefinition = Utils.GetModuleInfo(ObjectName, ObjectWhere, ModuleName, PageName, Nothing)
            Dim config As New UploadConfig
            config.cssText = mdef.CssText
            config.scriptText = mdef.ScriptText
            config.path = mdef.Path
            Return config

        Catch ex As Exception
            LocalizedException.ThrowLocalizedException(ex, LocalizedException.SeverityTypes.High, Nothing)
        End Try
    End Function

    Public Class UploadConfig
        Public cssText As String
        Public scriptText As String
        Public path As String
    End Class

    Public Class UploadResult
        Public path As String
        Public uploadError As Boolean = False
    End Class
End Class

Public Class EasyLine
    ''' <summary>
    ''' Returns the options, data and toolbar of an EasyLine module
    ''' </summary>
    ''' <param name="ObjectName">Name of the object that serves as parent for the current object</param>
    ''' <param name="ObjectWhere">Where condition that we'll use as filter for paren object</param>
    ''' <param name="ModuleName">Name of the module definition that the conroller is going to use to grab the configuration</param>
    ''' <param name="PageName">Name of the Page of the module that has fld definitions and filters that we need to use</param>
    ''' <returns>EasyLineHelper</returns>
    Public Shared Function GetHTML(ObjectName As String, ObjectWhere As String, ModuleName As String, PageName As String) As EasyLineHelper
        Try
            Dim Easyline_ObjectName As String = ObjectName

            If Not IsBlank(ObjectName) AndAlso GlobalVars.ConfToken.ObjectsConfiguration(ObjectName).IsCollection Then Easyline_ObjectName = GlobalVars.ConfToken.ObjectsConfiguration(ObjectName).DefaultChild

            'Get the Module definition depending on the context. It checks for a specific page context and Parent Object/Where clause
            Dim mdef As OBRIVIA.Environment.ModuleDefinition = Utils.GetModuleInfo(Easyline_ObjectName, ObjectWhere, ModuleName, PageName, Nothing)

            'Get the module object
            Dim o As OBRIVIA.Objects.EntityObject

            If Not IsBlank(Easyline_ObjectName) AndAlso Not IsBlank(ObjectWhere) Then
                o = New OBRIVIA.Objects.EntityObject(Easyline_ObjectName, ObjectWhere, GlobalVars.ConfToken)

                Dim helper As New EasyLineHelper
                helper.Options = mdef.JsonOptions
                helper.Data = SQLUtilities.DataTableToList(GetData(o, mdef), GlobalVars.ConfToken)
                helper.Buttons = o.GetToolBar(mdef.Toolbar, Nothing)
                Return helper

            Else
                Dim helper As New EasyLineHelper
                helper.Options = mdef.JsonOptions
                helper.Data = SQLUtilities.DataTableToList(GetData(Nothing, mdef), GlobalVars.ConfToken)
                helper.Buttons = mdef.Toolbar
                Return helper
            End If

        Catch ex As Exception
            LocalizedException.ThrowLocalizedException(ex, LocalizedException.SeverityTypes.High, Nothing)
        End Try
    End Function

    Private Shared Function GetData(o As OBRIVIA.Objects.EntityObject, mdef As OBRIVIA.Environment.ModuleDefinition) As DataTable
        If IsBlank(mdef.SQLSentence) Then Throw New LocalizedException(StringTable.CachedString894(), LocalizedException.SeverityTypes.High, Nothing)

        Dim sqlSentence As String = mdef.SQLSentence
        Dim moduleFilter As String = StringTable.GetText002()
        Dim dm As Data.DataManager = Nothing
        Try
            If o IsNot Nothing Then sqlSentence = o.ParseString(sqlSentence, False)
            If Not IsBlank(mdef.ObjectFilter) Then
                If o IsNot Nothing Then
                    moduleFilter = o.ParseString(mdef.ObjectFilter, False)
                Else
                    moduleFilter = mdef.ObjectFilter
                End If
            End If

            If Not IsBlank(moduleFilter) Then sqlSentence = SQLUtilities.AddWhere(sqlSentence, moduleFilter, True)
            dm = New Data.DataManager(mdef.ConnStringID, False, Nothing)
            GetData = dm.DataTable(sqlSentence, Nothing)
        Catch ex As Exception
            LocalizedException.ThrowLocalizedException(ex, LocalizedException.SeverityTypes.High, Nothing)
        Finally
            If dm IsNot Nothing Then dm.Close()
        End Try
    End Function

    <Serializable()>
    Public Class EasyLineHelper
        Public Data As List(Of BaseCollection)
        Public Options As String
        Public Buttons As Environment.ModuleToolbar
    End Class
End Class
