Imports OBRIVIA.Objects
Imports OBRIVIA.Objects.Settings
Imports OBRIVIA.Security
Imports OBRIVIA.Utilities.General
Imports System.Data.Common
Imports System.Text
Imports OBRIVIA.Utilities.Cryptography
Imports OBRIVIA.Utilities.SQL
Imports OBRIVIA.Environment
Imports OBRIVIA.Data
Imports OBRIVIA.Exceptions
Imports OBRIVIA.Utilities
Imports OBRIVIA.Web
Imports OBRIVIA.Filtering
Imports OBRIVIA.Localization

''' <summary>
''' Builds list and search screens for configured objects and serves the later paging and counting
''' of those lists. GetList and GetSearch decrypt the incoming where clauses, load the module
''' definition, merge preset and saved-search conditions into one where, and fill a ListHelper with
''' a template, filters, saved searches, toolbars and presets. For module-driven SQL, the statement
''' is returned encrypted in Template.TableSQL, so GetPageList and GetCount can decrypt it to fetch
''' more pages or a row count. SetTableDataKeys adds addressing entries to every row, and all
''' methods read configuration and user security from GlobalVars.ConfToken.
''' </summary>
Public Class List
    ''' <summary>
    ''' Serializable result that GetList and GetSearch fill and return, carrying everything one list
    ''' page needs.
    ''' </summary>
    <Serializable>
    Public Class ListHelper
        ''' <summary>
        ''' The chosen template; its TableData, TableColumns and TableSQL hold the rows, translated
        ''' columns and encrypted SQL.
        ''' </summary>
        Public Template As Template

        ''' <summary>
        ''' Created empty, so the Count checks in GetList work when nothing is loaded. Filled only
        ''' when ObjectName is a collection and the module fixes no template.
        ''' </summary>
        Public TemplateList As New BaseCollection
        Public ViewList As New BaseCollection
        Public Pager As ModulePager
        Public Buttons As ModuleToolbar
        Public SearchSettings As SearchSettingsCollection
        Public SavedSearches As UserSavedSearchesCollection
        ''' <summary>
        ''' Row-level buttons built from the module's GridBar.
        ''' </summary>
        Public RowButtons As ModuleToolbar
        Public ObjectName As String
        ''' <summary>
        ''' DefaultChild of a collection, or ObjectName itself. Set only when ObjectName is given.
        ''' </summary>
        Public ChildObjectName As String
        ''' <summary>
        ''' The final combined where, built after decryption from origWhere and AdditionalWhere.
        ''' </summary>
        Public ObjectWhere As String
        Public Title As String
        Public Searcher As Boolean

        Public Properties As ObjectPropertyCollection
        Public Presets As BaseCollection
        ''' <summary>
        ''' The three rights are set only in edit mode.
        ''' </summary>
        Public CanInsert As Boolean
        Public CanUpdate As Boolean
        Public CanDelete As Boolean
        ''' <summary>
        ''' Filled only when the module has ModuleViewers set.
        ''' </summary>
        Public CurrentViewers As BaseCollection

        ''' <summary>
        ''' Toolbars referenced by variables inside the template, built by ParseToolbars.
        ''' </summary>
        Public TemplateToolbarCollection As TemplateToolbarCollection
    End Class

    ''' <summary>
    ''' Loads a complete list for a module. The order of steps matters: decrypt the where clauses,
    ''' load the module info, merge filters into origWhere, resolve the page size, then choose the
    ''' template. The template comes from one of three paths: edit mode, collection templates when
    ''' the module has no SQLSentence, or the module's own SQL. Any exception is logged with the
    ''' page, module, search id and additional where, then passed to ThrowLocalizedException as a
    ''' warning.
    ''' </summary>
    Public Shared Function GetList(ObjectName As String, ObjectWhere As String, ModuleName As String, PageName As String,
                                   Page As Integer, OrderInfo As List(Of PropertyOrder), AdditionalWhere As String,
                                   Mode As String, SearchId As Object, FilterValues() As filterHelper,
                                   TemplateId As String, ViewId As String, Optional PageSize As Integer? = Nothing, Optional PresetId As String = Nothing,
                                   Optional GroupsInfo As Dictionary(Of String, TemplateGroup) = Nothing, Optional Defaults As KeyValuePairs() = Nothing) As ListHelper
        Try
            Dim enc As New Encryption
            'the expressions received are accepted only encrypted: DeCrypt refuses plain text
            If Not Util.IsBlank(ObjectWhere) Then
                ObjectWhere = enc.DeCrypt(ObjectWhere)
            End If
            If Not Util.IsBlank(AdditionalWhere) Then
                AdditionalWhere = enc.DeCrypt(AdditionalWhere)
            End If
            'get moduleinfo
            Dim ModuleDef As ModuleDefinition = Utils.GetModuleInfo(ObjectName, ObjectWhere, ModuleName, PageName, Defaults)

            'when there is a defined template we will override its value
            If Not Util.IsBlank(ModuleDef.TemplateId) Then
                TemplateId = ModuleDef.TemplateId
                ViewId = "" ' reset viewid to ensure it is not used later
            End If

            ' origWhere gathers every condition. It starts as the decrypted ObjectWhere, and each
            ' non-blank preset or search condition is ANDed on with both sides in parentheses. For
            ' example, ObjectWhere a=1 and preset b=2 give (a=1) AND (b=2).
            Dim origWhere As String = ObjectWhere
            Dim onlyWhere As String = ConstantData.Empty
            'load preset values
            Dim objCollection As EntityCollection = Nothing
            ' Presets apply only when both a PresetId and an ObjectName are given.
            If Not Util.IsBlank(PresetId) AndAlso Not Util.IsBlank(ObjectName) Then
                objCollection = New EntityCollection(ObjectName, Nothing, GlobalVars.ConfToken)
                ' The preset row is found by its name and by the child object that owns it, both
                ' formatted as quoted strings through FormatField. The collection built above is
                ' what supplies that owner name.
                Dim p As New EntityObject(PresetToken.PresetsCollection, PresetToken.PresetName & SQLUtilities.FormatField(GetType(String), PresetId, 0, True, True, "") & PresetToken.PresetsOwner & SQLUtilities.FormatField(GetType(String), objCollection.ChildConfiguration.ObjectName, 0, True, True, ""), GlobalVars.ConfToken)
                ' The stored preset where passes through the user's ParseDefaultVars before it is
                ' merged.
                onlyWhere = GlobalVars.ConfToken.UserSecurity.ParseDefaultVars(p(PresetToken.PresetsWhere).ToString())
                If Not Util.IsBlank(onlyWhere) Then
                    If Util.IsBlank(origWhere) Then
                        origWhere = onlyWhere
                    Else
                        origWhere = "(" + origWhere + ") AND (" + onlyWhere + ")"
                    End If
                End If
            End If

            ' A saved search applies only when both a SearchId and a FilterValues array are given.
            ' The search row supplies a stored where that GetSearchWhere combines with the filter
            ' values and the user id.
            If Not Util.IsBlank(SearchId) AndAlso Not FilterValues Is Nothing Then
                Dim SearchObject = New EntityObject(SearchToken.Searches, SearchToken.SearchIdFilter & SQLUtilities.FormatField(GetType(String), SearchId, 0, True, True, ""), GlobalVars.ConfToken) 'the search id is carried as string, not as integer
                onlyWhere = Search.GetSearchWhere(CStr(SearchId), SearchObject(SearchToken.SearchWhere).ToString(), FilterValues, ObjectName, GlobalVars.ConfToken.UserSecurity.UserId)
                If Not Util.IsBlank(onlyWhere) Then
                    If Util.IsBlank(origWhere) Then
                        origWhere = onlyWhere
                    Else
                        origWhere = "(" + origWhere + ") AND (" + onlyWhere + ")"
                    End If
                End If

            End If


            ' An explicit PageSize wins. Otherwise the profile's interface default is used,
            ' replaced by the module PageSize when that is positive. For example, a default of 20
            ' with a module value of 50 gives 50, and a module value of 0 keeps 20.
            If Not PageSize.HasValue Then
                PageSize = GlobalVars.ConfToken.UserSecurity.Profile.ActiveInterface.DefaultPageSize
                If ModuleDef.PageSize > 0 Then
                    PageSize = ModuleDef.PageSize
                End If
            End If
            Dim result As New ListHelper
            Dim Collection As EntityCollection = Nothing
            'Load List of templates
            If Not Util.IsBlank(ObjectName) AndAlso GlobalVars.ConfToken.ObjectsConfiguration(ObjectName).IsCollection Then
                ' The collection is built over origWhere, so preset and search conditions already
                ' restrict its data.
                Collection = New Objects.EntityCollection(ObjectName, origWhere, GlobalVars.ConfToken)
                Dim dm As New DataManager(Collection.Configuration.ConnStringId, False, Nothing)

                If Util.IsBlank(ModuleDef.TemplateId) Then
                    result.TemplateList = Collection.GetBasicTemplateList(TemplateType.Grid)
                    result.ViewList = Collection.GetBasicViewList()
                End If

            End If
            ' A requested TemplateId that is not among the offered templates is cleared, so the
            ' default loads. When no templates or views are offered, the requested id is kept
            ' unchecked.
            If Not result Is Nothing AndAlso (result.TemplateList.Count > 0 OrElse result.ViewList.Count > 0) Then
                If Not Util.IsBlank(TemplateId) AndAlso Not result.TemplateList.ContainsKey(TemplateId) Then
                    TemplateId = "" 'ensure the actual template is loaded as default
                End If
            End If
            ' default is the Id given to the generated grid template further down, so a client
            ' sending it back lands in the no-template branch.
            If TemplateId = "default" Then
                TemplateId = ""
            End If
            ' Edit mode relies on the collection built above. It builds an editable list, loads
            ' list values for every property, and reports the insert, update and delete rights.
            ' AdditionalWhere is passed separately, because origWhere is already inside the
            ' collection.
            If Mode = "edit" Then
                result.Template = Collection.GetDefaultEditListTemplate(Page, PageSize.Value, AdditionalWhere, OrderInfo, "")
                For Each prop As ObjectProperty In Collection.Properties.Values
                    prop.LoadListValues(GlobalVars.ConfToken)
                Next
                result.Properties = Collection.Properties
                result.CanInsert = Collection.CanInsert
                result.CanUpdate = Collection.CanUpdate
                result.CanDelete = Collection.CanDelete
            ElseIf Util.IsBlank(ModuleDef.SQLSentence) Then
                If Util.IsBlank(TemplateId) Then
                    If Collection Is Nothing Then
                        ' A module that names neither a collection object nor SQL is rejected as
                        ' an invalid definition.
                        Throw New LocalizedException(My.Resources.InvalidModuleDefinition, LocalizedException.SeverityTypes.Warning, Nothing)
                    End If
                    If Util.IsBlank(ViewId) Then
                        If Not Util.IsBlank(ModuleDef.TemplateId) Then
                            result.Template = Collection.GetTemplate(ModuleDef.TemplateId, False, Page, PageSize.Value, AdditionalWhere, OrderInfo, GroupsInfo)
                        Else
                            result.Template = Collection.GetTemplateType(TemplateType.Grid, Page, PageSize.Value, AdditionalWhere, OrderInfo, "", False, GroupsInfo)
                        End If
                    Else
                        result.Template = Collection.GetTemplateType(TemplateType.Grid, Page, PageSize.Value, AdditionalWhere, OrderInfo, ViewId, False, GroupsInfo)
                    End If
                Else 'we have defined a template, otherwise we would have used the default template created by GetTemplateType
                    If Collection Is Nothing Then
                        Throw New LocalizedException(My.Resources.InvalidModuleDefinition, LocalizedException.SeverityTypes.Warning, Nothing)
                    End If
                    result.Template = Collection.GetTemplate(TemplateId, False, Page, PageSize.Value, AdditionalWhere, OrderInfo, GroupsInfo)
                End If
            Else
                If Util.IsBlank(ModuleDef.ConnStringID) Then
                    Throw New LocalizedException(My.Resources.ModuleMustSpecifyConnString, LocalizedException.SeverityTypes.Warning, Nothing)
                End If
                Dim enc1 As New Encryption
                Dim sql As String = ModuleDef.SQLSentence
                ' AdditionalWhere is always added to the module SQL. origWhere is added only for
                ' collection-type modules that have an ObjectName.
                If Not Util.IsBlank(AdditionalWhere) Then
                    sql = SQLUtilities.AddWhere(sql, AdditionalWhere, True)
                End If

                If ModuleDef.TypeId.ToLower() = "collection" AndAlso Not Util.IsBlank(origWhere) AndAlso Not Util.IsBlank(ObjectName) Then
                    sql = SQLUtilities.AddWhere(sql, origWhere, True)
                End If

                ' The layout has four possible sources: a generated default grid (no module
                ' template, no HTML, no collection), the collection's default grid, the module's
                ' custom HTML, or the module's named template. Each source runs the SQL through
                ' GetTemplateDataTable and stores the SQL encrypted in TableSQL.
                If Util.IsBlank(ModuleDef.TemplateId) Then
                    If Util.IsBlank(ModuleDef.HTMLText) Then
                        If Collection Is Nothing Then
                            'check if default template is grid, otherwise specify as default
                            Dim TemplateDef As DefaultTemplate = GlobalVars.ConfToken.EnvironmentSettings.DefaultTemplates(TemplateType.Grid)
                            ' Copies the environment's default grid definition and marks it
                            ' IsDefaultGrid. That flag later makes SetTableDataKeys strip key
                            ' columns from the rows.
                            Dim gridTemplate As New Template
                            gridTemplate.PageSize = PageSize.Value
                            ' This Id is the value that the default check above maps back to a
                            ' blank TemplateId.
                            gridTemplate.Id = "default"
                            gridTemplate.TemplateType = TemplateDef.TemplateType
                            gridTemplate.Body = TemplateDef.Body
                            gridTemplate.Header = TemplateDef.Header
                            gridTemplate.Footer = TemplateDef.Footer
                            gridTemplate.Description = TemplateDef.Description
                            gridTemplate.IsDefaultGrid = True
                            result.Template = gridTemplate
                            ' sql is passed ByRef, and GetTemplateDataTable may append ORDER BY to
                            ' it. The TableSQL encrypted just below therefore already includes the
                            ' ordering.
                            Dim dtData As DataTable = GetTemplateDataTable(sql, ModuleDef.ConnStringID, Page, PageSize.Value, OrderInfo)
                            ' Column names are translated for ObjectName from the columns the
                            ' query actually returned.
                            result.Template.TableColumns = ColumnUtils.TranslateColumnNames(ObjectName, dtData, GlobalVars.ConfToken)
                            result.Template.TableData = SQLUtilities.DataTableToList(dtData, GlobalVars.ConfToken)
                            ' GetPageList and GetCount later decrypt this value to page through or
                            ' count the same statement.
                            result.Template.TableSQL = enc1.Encrypt(sql)
                        Else 'we have defined a collection so we will load default collection grid if any, if not, the general default grid
                            ' The collection supplies only the layout here; TableData is replaced
                            ' by the module SQL rows right after.
                            result.Template = Collection.GetTemplateType(TemplateType.Grid, Page, PageSize.Value, AdditionalWhere, OrderInfo, "", True, Nothing)
                            Dim dtData As DataTable = GetTemplateDataTable(sql, ModuleDef.ConnStringID, Page, PageSize.Value, OrderInfo)
                            result.Template.TableColumns = ColumnUtils.TranslateColumnNames(ObjectName, dtData, GlobalVars.ConfToken)
                            result.Template.TableData = SQLUtilities.DataTableToList(dtData, GlobalVars.ConfToken)
                            result.Template.TableSQL = enc1.Encrypt(sql)
                        End If

                    Else
                        Dim dtData As DataTable = GetTemplateDataTable(sql, ModuleDef.ConnStringID, Page, PageSize.Value, OrderInfo)
                        ' Custom HTML modules get a Custom template whose body, header, footer,
                        ' empty text, script and CSS all come from the module definition.
                        result.Template = New Template With {.Body = ModuleDef.HTMLText, .TemplateType = TemplateType.Custom}
                        result.Template.Header = ModuleDef.Header
                        result.Template.Footer = ModuleDef.Footer
                        result.Template.Empty = ModuleDef.Empty
                        result.Template.ScriptText = ModuleDef.ScriptText
                        result.Template.CSSText = ModuleDef.CssText
                        result.Template.TableData = SQLUtilities.DataTableToList(dtData, GlobalVars.ConfToken)
                        result.Template.TableColumns = ColumnUtils.TranslateColumnNames(ObjectName, dtData, GlobalVars.ConfToken)
                        result.Template.TableSQL = enc1.Encrypt(sql)
                    End If
                Else
                    If Collection Is Nothing Then
                        Throw New LocalizedException(My.Resources.InvalidModuleDefinition, LocalizedException.SeverityTypes.Warning, Nothing)
                    End If
                    ' The module's named template gives the layout, while the data again comes
                    ' from the module SQL.
                    result.Template = Collection.GetTemplate(ModuleDef.TemplateId, True, Page, PageSize.Value, AdditionalWhere, OrderInfo, Nothing)
                    Dim dtData As DataTable = GetTemplateDataTable(sql, ModuleDef.ConnStringID, Page, PageSize.Value, OrderInfo)
                    result.Template.TableColumns = ColumnUtils.TranslateColumnNames(ObjectName, dtData, GlobalVars.ConfToken)
                    result.Template.TableData = SQLUtilities.DataTableToList(dtData, GlobalVars.ConfToken)
                    result.Template.TableSQL = enc1.Encrypt(sql)
                End If
                ' For every SQL-driven layout, page size, object name and description are taken
                ' from the module.
                With result.Template
                    .PageSize = PageSize.Value
                    .ObjectName = ModuleDef.ObjectName
                    .Description = ModuleDef.Descrip
                End With
            End If
            ' Filters load only for a named object. SavedSearches may be Nothing when the user has
            ' none, because LoadUserSavedSearches returns Nothing in that case.
            result.SearchSettings = If(Not Util.IsBlank(ObjectName), LoadFilters(ObjectName), New SearchSettingsCollection)
            result.SavedSearches = LoadUserSavedSearches(ObjectName)
            result.Pager = ModuleDef.Pager
            ' Toolbar, row buttons, presets and template toolbars all need a collection; without
            ' one these members stay Nothing.
            If Not ModuleDef.Toolbar Is Nothing AndAlso Not Collection Is Nothing Then result.Buttons = Collection.GetToolBar(ModuleDef.Toolbar, Defaults)
            If Not ModuleDef.GridBar Is Nothing AndAlso Not Collection Is Nothing Then
                result.RowButtons = Collection.GetToolBar(ModuleDef.GridBar, Nothing)
            End If
            If Not ModuleDef.Toolbar Is Nothing AndAlso Not Collection Is Nothing Then result.Presets = GetPresetForToolbar(Collection)
            If Not result.Template Is Nothing AndAlso Not Collection Is Nothing Then result.TemplateToolbarCollection = ParseToolbars(result.Template, Collection)

            result.ObjectName = ObjectName
            ' For collection-type modules with a blank ObjectName, the first Create button is
            ' removed. Leaving the loop right after Remove avoids enumerating a collection that
            ' has just changed.
            If Not result.Buttons Is Nothing AndAlso ModuleDef.TypeId.ToLower() = "collection" AndAlso Util.IsBlank(result.ObjectName) Then
                For Each button As ToolBarButton In result.Buttons.Values
                    If button.TypeId = ToolbarToken.Create Then
                        result.Buttons.Remove(button)
                        Exit For
                    End If
                Next
            End If

            ' Both conditions are combined through the ConstantData.Brackets format. With only
            ' AdditionalWhere, that value is used; otherwise origWhere is used, which may be
            ' blank.
            If Not Util.IsBlank(AdditionalWhere) AndAlso Not Util.IsBlank(origWhere) Then
                result.ObjectWhere = String.Format(ConstantData.Brackets, origWhere, AdditionalWhere)
            ElseIf Not Util.IsBlank(AdditionalWhere) Then
                result.ObjectWhere = AdditionalWhere
            Else
                result.ObjectWhere = origWhere
            End If
            ' The module title is a fallback; a collection's description, translated in the Title
            ' area, replaces it.
            result.Title = ModuleDef.Title
            Dim tr As New Translator
            If Not Collection Is Nothing Then result.Title = tr.Translate(Collection.Description, eTranslation_Areas.Title)
            result.Searcher = ModuleDef.Searcher
            'Clean-up tabledata
            If Not Util.IsBlank(ObjectName) Then
                ' Rows get keys only for a named object. IsDefaultGrid decides whether key columns
                ' are stripped, and RemoveKeys reports that choice to the client.
                result.Template.TableData = SetTableDataKeys(result.Template.TableData, ObjectName, result.Template.IsDefaultGrid)
                result.Template.RemoveKeys = result.Template.IsDefaultGrid
                'get childobjectname in case the origname is a collection in order to use it for new 
                If GlobalVars.ConfToken.ObjectsConfiguration(ObjectName).IsCollection Then
                    result.ChildObjectName = GlobalVars.ConfToken.ObjectsConfiguration(ObjectName).DefaultChild
                Else
                    result.ChildObjectName = ObjectName
                End If
            End If


            'verify if we have module viewers and then add records to the Database.
            If Not Util.IsBlank(ModuleDef) Then
                If ModuleDef.ModuleViewers Then

                    ' The decrypted ObjectWhere is passed here, not the combined origWhere.
                    Dim viewersCollection As BaseCollection = OBRIVIA.UI.Page.GetSetModuleViewers(GlobalVars.ConfToken.UserSecurity.UserId, ModuleName, ObjectName, ObjectWhere, False)
                    result.CurrentViewers = New BaseCollection
                    result.CurrentViewers = viewersCollection
                End If

            End If
            Return result
        Catch ex As Exception
            ' Logs with warning severity and includes the page, module, search id and additional
            ' where in the message.
            Sentinel.logControllerErrors(ex, Sentinel.eErrorSeverity.Warning, My.Resources.List, ObjectName, ObjectWhere, My.Resources.ActionLoad, ConstantData.Gen_String_GetList, GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId, String.Format(My.Resources.List_GetList, PageName, ModuleName, SearchId, AdditionalWhere))
            LocalizedException.ThrowLocalizedException(ex, LocalizedException.SeverityTypes.Warning, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Search-mode counterpart of GetList. It shares the decryption, module lookup and saved-search
    ''' merge, but has no presets, template choice or SQL modules. It always requires a collection
    ''' and loads its Search template. The page size is the profile default or a positive module
    ''' PageSize, with no caller override.
    ''' </summary>
    Public Shared Function GetSearch(ObjectName As String, ObjectWhere As String, ModuleName As String, PageName As String, Page As Integer, OrderInfo As List(Of PropertyOrder), AdditionalWhere As String, Mode As String, SearchId As Object, FilterValues() As filterHelper) As ListHelper
        Try
            Dim enc As New Encryption
            'the expressions received are accepted only encrypted: DeCrypt refuses plain text
            If Not Util.IsBlank(ObjectWhere) Then
                ObjectWhere = enc.DeCrypt(ObjectWhere)
            End If
            If Not Util.IsBlank(AdditionalWhere) Then
                AdditionalWhere = enc.DeCrypt(AdditionalWhere)
            End If
            'get moduleinfo
            Dim ModuleDef As ModuleDefinition = Utils.GetModuleInfo(ObjectName, ObjectWhere, ModuleName, PageName, Nothing)
            Dim origWhere As String = ObjectWhere
            Dim onlyWhere As String = ConstantData.Empty
            If Not Util.IsBlank(SearchId) AndAlso Not FilterValues Is Nothing Then
                Dim SearchObject = New EntityObject(SearchToken.Searches, SearchToken.SearchIdFilter & SQLUtilities.FormatField(GetType(String), SearchId, 0, True, True, ""), GlobalVars.ConfToken) 'the search id is carried as string, not as integer
                onlyWhere = Search.GetSearchWhere(CStr(SearchId), SearchObject(SearchToken.SearchWhere).ToString(), FilterValues, ObjectName, GlobalVars.ConfToken.UserSecurity.UserId)
                If Not Util.IsBlank(onlyWhere) Then
                    If Util.IsBlank(origWhere) Then
                        origWhere = onlyWhere
                    Else
                        origWhere = "(" + origWhere + ") AND (" + onlyWhere + ")"
                    End If
                End If

            End If

            Dim PageSize As Integer = GlobalVars.ConfToken.UserSecurity.Profile.ActiveInterface.DefaultPageSize
            If ModuleDef.PageSize > 0 Then
                PageSize = ModuleDef.PageSize
            End If
            Dim result As New ListHelper
            Dim Collection As EntityCollection = Nothing
            'Load List of templates
            If Not Util.IsBlank(ObjectName) AndAlso GlobalVars.ConfToken.ObjectsConfiguration(ObjectName).IsCollection Then
                Collection = New Objects.EntityCollection(ObjectName, origWhere, GlobalVars.ConfToken)
                ' Only views are offered; the template list stays empty.
                result.ViewList = Collection.GetBasicViewList()
            End If
            If Collection Is Nothing Then
                Throw New LocalizedException(My.Resources.InvalidModuleDefinition, LocalizedException.SeverityTypes.Warning, Nothing)
            End If
            ' AdditionalWhere goes to the template call, and origWhere is already in the
            ' collection.
            result.Template = Collection.GetTemplateType(TemplateType.Search, Page, PageSize, AdditionalWhere, OrderInfo, "", False, Nothing)
            result.SearchSettings = If(Not Util.IsBlank(ObjectName), LoadFilters(ObjectName), New SearchSettingsCollection)
            result.Pager = ModuleDef.Pager
            If Not ModuleDef.Toolbar Is Nothing AndAlso Not Collection Is Nothing Then result.Buttons = Collection.GetToolBar(ModuleDef.Toolbar, Nothing)
            If Not ModuleDef.GridBar Is Nothing AndAlso Not Collection Is Nothing Then
                result.RowButtons = Collection.GetToolBar(ModuleDef.GridBar, Nothing)
            End If
            If Not ModuleDef.Toolbar Is Nothing AndAlso Not Collection Is Nothing Then result.Presets = GetPresetForToolbar(Collection)
            result.ObjectName = ObjectName
            ' Unlike GetList, AdditionalWhere is not merged into the returned ObjectWhere.
            result.ObjectWhere = origWhere
            result.Title = ModuleDef.Title
            ' The collection description is used untranslated here.
            If Not Collection Is Nothing Then result.Title = Collection.Description
            result.Searcher = ModuleDef.Searcher
            'Clean-up tabledata
            If Not Util.IsBlank(ObjectName) Then
                ' Keys stay in the rows because removeKey is False, and RemoveKeys tells the
                ' client the same.
                result.Template.TableData = SetTableDataKeys(result.Template.TableData, ObjectName, False)
                result.Template.RemoveKeys = False
            End If

            Return result
        Catch ex As Exception
            Sentinel.logControllerErrors(ex, Sentinel.eErrorSeverity.Warning, My.Resources.List, ObjectName, ObjectWhere, My.Resources.ActionLoad, ConstantData.Gen_String_GetList, GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId, String.Format(My.Resources.List_GetList, PageName, ModuleName, SearchId, AdditionalWhere))
            LocalizedException.ThrowLocalizedException(ex, LocalizedException.SeverityTypes.Warning, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Search settings come from the default child when CollectionName is a collection. Each
    ''' setting's properties are filtered through CanViewFilterProperty into a new list, which is
    ''' set on the clone at the same position. The visible properties placed in the clone are the
    ''' same objects taken from result, so a Config filled in here is seen through both.
    ''' </summary>
    Public Shared Function LoadFilters(ByVal CollectionName As String) As SearchSettingsCollection
        'Recover the search settings for the collection; only the properties allowed to this user are kept
        Dim result As New SearchSettingsCollection
        Dim objChild As String = CollectionName
        If GlobalVars.ConfToken.ObjectsConfiguration(CollectionName).IsCollection Then
            objChild = GlobalVars.ConfToken.ObjectsConfiguration(CollectionName).DefaultChild
        End If

        result = GlobalVars.ConfToken.ObjectsConfiguration(objChild).SearchSettings(GlobalVars.ConfToken.UserSecurity)

        ' The filtered property lists are written to the clone and matched to result by the
        ' counter i. Both must therefore list their settings in the same order.
        Dim localResult = result.Clone()

        Dim dm As New DataManager(GlobalVars.ConfToken.ConfConnString, GlobalVars.ConfToken.ConfDBType)

        If Not Util.IsBlank(result) Then
            Dim i As Integer = 0
            For Each setting As SearchSettings In result.Values
                Dim properties As New SearchPropertyCollection
                For Each prop As KeyValuePair(Of String, SearchProperty) In setting.Properties
                    If GlobalVars.ConfToken.UserSecurity.CanViewFilterProperty(setting.SearchId, prop.Value.ObjectName, prop.Value.PropertyName) Then
                        properties.Add(prop.Key, prop.Value)
                        ' Config is loaded only for visible properties that lack one.
                        ' GetObjectPropertyConfiguration also applies view rights and
                        ' translations.
                        If Util.IsBlank(prop.Value.Config) Then prop.Value.Config = GetObjectPropertyConfiguration(prop.Value.ObjectName, prop.Value.PropertyName)
                    End If
                Next
                localResult.Values.ElementAtOrDefault(i).Properties = properties
                i += 1
            Next
        End If

        Return localResult
    End Function

    ''' <summary>
    ''' Reads the presets of the collection's child object through the PresetGetPresets procedure
    ''' and keys each by its preset name. Returns Nothing when no rows come back. When the call
    ''' fails with a LastException, that exception is logged and thrown instead.
    ''' </summary>
    Private Shared Function GetPresetForToolbar(dcollection As EntityCollection) As BaseCollection
        Dim result As New BaseCollection
        Dim dm As New DataManager(GlobalVars.ConfToken.ConfConnString, GlobalVars.ConfToken.ConfDBType)
        Dim dt As New DataTable

        Dim collection = New BaseCollection
        collection.Add(PresetToken.ObjectName, dcollection.ChildConfiguration.ObjectName)

        If dm.ExecuteStoredResult(PresetToken.PresetGetPresets, collection, dt) AndAlso dt.Rows.Count > 0 Then
            Dim translator As Translator = New Translator
            For Each dr As DataRow In dt.Rows
                Dim preset As New PresetSetting
                preset.PresetName = dr(PresetToken.PresetName).ToString()
                ' Titles are translated in the Presets area; the other fields are copied as text.
                preset.Title = translator.Translate(dr(PresetToken.Title).ToString(), eTranslation_Areas.Presets)
                preset.ObjectName = dr(PresetToken.ObjectName).ToString()
                preset.IconClass = dr(PresetToken.IconClass).ToString()
                preset.IconName = dr(PresetToken.IconName).ToString()
                preset.TitleClass = dr(PresetToken.TitleClass).ToString()
                ' Order passes through ToString and then CInt. A null Order becomes an empty
                ' string, and CInt of an empty string throws InvalidCastException.
                preset.Order = CInt(dr(PresetToken.Order).ToString())
                result.Add(preset.PresetName, preset)

            Next
            Return result
        Else
            If Not Util.IsBlank(dm.LastException) Then
                Sentinel.logControllerErrors(dm.LastException, Sentinel.eErrorSeverity.Information, My.Resources.List, dcollection.Name, ConstantData.Empty, My.Resources.ActionLoad, My.Resources.List_GetPresets, GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId, ConstantData.Empty)
                Throw New LocalizedException(dm.LastException, My.Resources.CSCErrorLoadingSearch, dcollection.Name)
            End If
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Builds a per-user view of one configured property. It works on a new ObjectProperty filled
    ''' through CloneFrom rather than on the configured instance. Failures are logged with the
    ''' property name and wrapped in a LocalizedException that names the object.
    ''' </summary>
    Private Shared Function GetObjectPropertyConfiguration(objectname As String, propertyName As String) As ObjectProperty
        Dim result As ObjectProperty
        Try
            Dim translator As New Translator
            result = New ObjectProperty
            result.CloneFrom(GlobalVars.ConfToken.ObjectsConfiguration(objectname).Properties(propertyName))
            'Here we must check if the current property can be viewed
            If Not GlobalVars.ConfToken.UserSecurity.CanViewProperty(objectname, propertyName) Then
                ' A property the user may not view is kept but marked Hide.
                result.Hide = True
            End If
            ' For drop-down and list-check properties that name a SecurityObject, the list SQL is
            ' narrowed by the user's visible filter for that object before list values load. For a
            ' collection, the filter of its default child is used.
            If result.ControlType = eControlType.DropDown OrElse result.ControlType = eControlType.listCheck Then
                If Not Util.IsBlank(result.SecurityObject) Then
                    Dim obj As String = result.SecurityObject
                    If GlobalVars.ConfToken.ObjectsConfiguration.Objects(obj).IsCollection Then
                        obj = GlobalVars.ConfToken.ObjectsConfiguration.Objects(obj).DefaultChild
                    End If
                    If Not Util.IsBlank(result._SQlSentence) Then
                        result._SQlSentence = SQLUtilities.AddWhere(result._SQlSentence, GlobalVars.ConfToken.UserSecurity.GetCollectionVisibleFilter(obj), True)
                    End If
                    result._SQLEditSentence = ""
                    result.LoadListValues(GlobalVars.ConfToken)
                End If
            End If
            ' Label, placeholder and required message are translated in the ObjectField area.
            result.Label = translator.Translate(result.Label, eTranslation_Areas.ObjectField)
            result.PlaceHolder = translator.Translate(result.PlaceHolder, eTranslation_Areas.ObjectField)
            result.IsRequiredMessage = translator.Translate(result.IsRequiredMessage, eTranslation_Areas.ObjectField)
            Return result
        Catch ex As Exception
            Sentinel.logControllerErrors(ex, Sentinel.eErrorSeverity.Error, My.Resources.List, objectname, "", My.Resources.ActionLoad, My.Resources.ErrorGettingProperty, GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId, My.Resources.PropertyNameSpace + propertyName)
            Throw New LocalizedException(ex, My.Resources.CSCErrorLoadingPropertyConfig, objectname)
        End Try
    End Function

    ''' <summary>
    ''' Returns the user's saved searches for an object, keyed by id. When the procedure returns no
    ''' rows the result is Nothing, not an empty collection. When the call fails with a
    ''' LastException, that exception is logged and thrown.
    ''' </summary>
    Public Shared Function LoadUserSavedSearches(ObjectName As String) As UserSavedSearchesCollection
        Dim result As New UserSavedSearchesCollection

        'Now we will load the past used searches for that user in the collection
        Dim dm2 As New DataManager(GlobalVars.ConfToken.ConfConnString, GlobalVars.ConfToken.ConfDBType)
        Dim dt2 As New DataTable
        Dim collection2 As New BaseCollection
        collection2.Add("ObjectName", ObjectName)
        collection2.Add("UserId", GlobalVars.ConfToken.UserSecurity.UserId)

        If (dm2.ExecuteStoredResult("spGetSavedSearches", collection2, dt2) AndAlso dt2.Rows.Count > 0) Then
            For Each dr2 As DataRow In dt2.Rows
                Dim ss As New UserSavedSearches
                ss.Id = dr2("id").ToString()
                ss.SearchId = dr2("searchid").ToString()
                ss.Name = dr2("name").ToString()
                ss.Values = dr2("values").ToString()
                ' Convert.ToBoolean throws InvalidCastException on a DBNull value, so generic must
                ' be filled in every row.
                ss.Generic = Convert.ToBoolean(dr2("generic"))
                result.Add(ss.Id, ss)
            Next
        Else
            If Not Util.IsBlank(dm2.LastException) Then
                Sentinel.logControllerErrors(dm2.LastException, Sentinel.eErrorSeverity.Error, My.Resources.List, ObjectName, ConstantData.Empty, My.Resources.ActionLoad, My.Resources.List_LoadSearches, GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId, ConstantData.Empty)
                Throw New LocalizedException(dm2.LastException, My.Resources.CSCErrorLoadingSearch, ObjectName)
            End If
            ' Callers must handle Nothing here; GetList stores it in SavedSearches as is.
            result = Nothing
        End If

        Return result

    End Function

    ' Method: GetPageList
    ' Purpose: To execute the SQL sentence required to fill the screen
    ' Input: ObjectName <String> The objet name of the module, SQL <String> The data context, DataSet 
    ' Returns: List(Of BaseCollection)
    Public Shared Function GetPageList(ObjectName As String, CryptedSql As String, Page As Integer, PageSize As Integer, RemoveKeys As Boolean, Filters() As KeyValuePairs, ModuleName As String, PageName As String) As List(Of BaseCollection)
        Dim dm As DataManager = Nothing
        Dim enc As New Encryption
        Try
            Dim connection As UserConnection
            If Not Util.IsBlank(ObjectName) Then
                connection = GlobalVars.ConfToken.UserSecurity.ConnectionStrings(GlobalVars.ConfToken.ObjectsConfiguration.Objects(ObjectName).ConnStringId)
            Else
                'get moduleinfo
                Dim ModuleDef As ModuleDefinition = Utils.GetModuleInfo(Nothing, Nothing, ModuleName, PageName, Nothing)
                connection = GlobalVars.ConfToken.UserSecurity.ConnectionStrings(ModuleDef.ConnStringID)

            End If
            If connection.SQLContext Is Nothing Then
                dm = New DataManager(connection.ConnString, connection.DBType)
            Else
                dm = New DataManager(connection.ConnString, connection.DBType, True, connection.SQLContext)
            End If
            ' CryptedSql must be a value Encryption produced. The decrypted statement already
            ' carries any ORDER BY added by GetTemplateDataTable.
            Dim ds As System.Data.DataSet = dm.DataSet(enc.DeCrypt(CryptedSql), Page, PageSize, Nothing)
            Dim rst As List(Of BaseCollection) = SQLUtilities.DataTableToList(ds.Tables(0), GlobalVars.ConfToken)
            If Not Util.IsBlank(ObjectName) Then
                Return SetTableDataKeys(rst, ObjectName, RemoveKeys)
            Else
                Return rst
            End If
        Catch ex As Exception
            LocalizedException.ThrowLocalizedException(ex, LocalizedException.SeverityTypes.Warning, Nothing)
        Finally
            ' The Finally closes the DataManager on every path, including after an exception.
            If Not dm Is Nothing Then dm.Close()
        End Try
    End Function

    ''' <summary>
    ''' Counts the rows of the same encrypted SQL, with the same connection choice as GetPageList,
    ''' and closes the DataManager in Finally.
    ''' </summary>
    Public Shared Function GetCount(ObjectName As String, CryptedSql As String, Filters() As KeyValuePairs, ModuleName As String, PageName As String) As Integer
        Dim dm As DataManager = Nothing
        Dim enc As New Encryption
        Try
            Dim connection As UserConnection
            If Not Util.IsBlank(ObjectName) Then
                connection = GlobalVars.ConfToken.UserSecurity.ConnectionStrings(GlobalVars.ConfToken.ObjectsConfiguration.Objects(ObjectName).ConnStringId)
            Else
                'get moduleinfo
                Dim ModuleDef As ModuleDefinition = Utils.GetModuleInfo(Nothing, Nothing, ModuleName, PageName, Nothing)
                connection = GlobalVars.ConfToken.UserSecurity.ConnectionStrings(ModuleDef.ConnStringID)

            End If
            If connection.SQLContext Is Nothing Then
                dm = New DataManager(connection.ConnString, connection.DBType)
            Else
                dm = New DataManager(connection.ConnString, connection.DBType, True, connection.SQLContext)
            End If
            Return dm.RecordCount(enc.DeCrypt(CryptedSql), Nothing)
        Catch ex As Exception
            LocalizedException.ThrowLocalizedException(ex, LocalizedException.SeverityTypes.Warning, Nothing)
        Finally
            If Not dm Is Nothing Then dm.Close()
        End Try
    End Function

    ' Purpose: To execute the required SQL sentence and get a DataTable as result
    ' Returns: DataTable
    Private Shared Function GetTemplateDataTable(ByRef sql As String, connectionId As String, Page As Integer, PageSize As Integer, OrderInfo As List(Of PropertyOrder)) As DataTable
        Dim dm As DataManager = Nothing
        Try
            Dim connection As UserConnection = GlobalVars.ConfToken.UserSecurity.ConnectionStrings(connectionId)
            If connection.SQLContext Is Nothing Then
                dm = New DataManager(connection.ConnString, connection.DBType)
            Else
                dm = New DataManager(connection.ConnString, connection.DBType, True, connection.SQLContext)
            End If
            ' Ordering is by column position. TestSql runs the statement into tbListFields to
            ' learn its columns, and each requested PropertyName that matches a column
            ' case-insensitively adds that column's 1-based index. For example, with columns Id,
            ' Name and Date, ordering by Name ascending then Id descending gives 2 plus ord_asc, a
            ' Comma, then 1 plus ord_desc. Names with no matching column are skipped.
            If Not OrderInfo Is Nothing AndAlso OrderInfo.Count > 0 Then
                Dim tbListFields As New DataTable
                If Not dm.TestSql(sql, tbListFields, Nothing) Then
                    Throw dm.LastException
                End If
                Dim OrderByString As New StringBuilder()
                For Each order As PropertyOrder In OrderInfo
                    For j = 0 To tbListFields.Columns.Count - 1
                        If order.PropertyName.ToLower() = tbListFields.Columns(j).ColumnName.ToLower() Then
                            If Not Util.IsBlank(OrderByString.ToString()) Then OrderByString.Append(ConstantData.Comma)
                            OrderByString.Append((j + 1) & IIf(order.Asc, ConstantData.ord_asc, ConstantData.ord_desc).ToString())
                        End If
                    Next
                Next
                sql = SQLUtilities.addOrderBy(sql, OrderByString.ToString())
            End If

            Dim ds As System.Data.DataSet = dm.DataSet(sql, Page, PageSize, Nothing)
            ' The Finally below also closes dm when an earlier step throws.
            dm.Close()
            ' A Nothing DataSet is turned into an exception that carries the SQL, so the catch
            ' logs it.
            If ds Is Nothing Then
                Throw New LocalizedException(My.Resources.ErrorModuleDataset + sql, LocalizedException.SeverityTypes.Warning, Nothing)
            End If
            Return ds.Tables(0)

        Catch ex As Exception
            Sentinel.logControllerErrors(ex, Sentinel.eErrorSeverity.Warning, My.Resources.List, String.Empty, String.Empty, connectionId, My.Resources.List_GetTemplateDataTable, GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId, My.Resources.ErrorGettingTemplateDT + sql)
            LocalizedException.ThrowLocalizedException(ex, LocalizedException.SeverityTypes.Warning, Nothing)
        Finally
            If Not dm Is Nothing Then dm.Close()
        End Try
    End Function

    ' Purpose: To clean up the table keys and set the objectname back as key to allow posible transactions
    ' Input: TableData <List(Of BaseCollection)>, ObjectName <String>, removeKey <Boolean>
    ' Returns: List(Of BaseCollection)
    Public Shared Function SetTableDataKeys(TableData As List(Of BaseCollection), ObjectName As String, removeKey As Boolean) As List(Of BaseCollection)
        Dim connId As String = ConstantData.Empty
        Try
            Dim enc As New Encryption
            Dim uniqueIdProperty As Object
            ' For a collection, the unique identifier is taken from its default child's
            ' configuration.
            If GlobalVars.ConfToken.ObjectsConfiguration(ObjectName).IsCollection Then
                uniqueIdProperty = GlobalVars.ConfToken.ObjectsConfiguration(GlobalVars.ConfToken.ObjectsConfiguration(ObjectName).DefaultChild).UniqueIdentifier
            Else
                uniqueIdProperty = GlobalVars.ConfToken.ObjectsConfiguration(ObjectName).UniqueIdentifier
            End If
            For Each basecol As BaseCollection In TableData
                Dim FinalObject As String = ConstantData.Empty

                'Now get the connectionId of the object
                connId = GlobalVars.ConfToken.ObjectsConfiguration(ObjectName).ConnStringId

                ' This DataManager supplies only the OpenQuote and CloseQuote used around
                ' identifiers.
                Dim dm = New DataManager(connId, False, Nothing)
                'Now we will get the real ObjectName
                If GlobalVars.ConfToken.ObjectsConfiguration(ObjectName).IsCollection Then
                    FinalObject = GlobalVars.ConfToken.ObjectsConfiguration(ObjectName).DefaultChild
                Else
                    FinalObject = ObjectName
                End If
                Dim UniqueIdValue As Object = Nothing
                If Not Util.IsBlank(uniqueIdProperty) AndAlso basecol.Keys.Contains(uniqueIdProperty.ToString) Then
                    UniqueIdValue = basecol(uniqueIdProperty.ToString)
                End If

                Dim sb As New StringBuilder()
                ' Produces the quoted table and field followed by ConstantData.Eq. With quotes [
                ' and ], table Orders and key Id, it starts [Orders].[Id].
                Dim selectfieldString As String = dm.OpenQuote + "{0}" + dm.CloseQuote + "." + dm.OpenQuote + "{1}" + dm.CloseQuote + ConstantData.Eq
                Dim selectKeysString As String
                Try
                    ' Keys are joined with ConstantData.AndSQL. If any key is missing from the
                    ' row, the clause is cleared and the loop stops, so no partial key clause is
                    ' emitted. Keys already removed from that row stay removed.
                    For Each Properties As KeyValuePair(Of String, FieldSettings) In GlobalVars.ConfToken.ObjectsConfiguration(ObjectName).Keys
                        If basecol.Keys.Contains(Properties.Key) Then
                            If Not Util.IsBlank(sb.ToString()) Then
                                sb.Append(ConstantData.AndSQL)
                            End If
                            Dim val As Object = basecol(Properties.Key)
                            'as dates are now saved as datetimeoffset, formatfield reads is as a date string. HAs to be converted in order to build key properly
                            If val.GetType().ToString.ToLower.Contains("date") AndAlso Not val Is Nothing Then
                                val = CDate(val).ToUniversalTime ' in order to be consistent with vars on the framework
                            End If

                            sb.Append(String.Format(selectfieldString, GlobalVars.ConfToken.ObjectsConfiguration(ObjectName).TableName, Properties.Key, SQLUtilities.FormatField(val, 0, True, True)))
                            If removeKey Then basecol.Remove(Properties.Key)
                        Else
                            sb.Clear()
                            sb.Append(ConstantData.Empty)
                            Exit For
                        End If
                    Next
                    ' A non-empty clause is wrapped between ConstantData.Brackets2 and BracketEnd.
                    selectKeysString = sb.ToString()
                    If Not selectKeysString = ConstantData.Empty Then
                        selectKeysString = ConstantData.Brackets2 + selectKeysString + ConstantData.BracketEnd
                    End If
                Catch ex As Exception
                    selectKeysString = ConstantData.Empty
                End Try

                ' These entries are added even when the key clause is empty. ObjectToken.Generate
                ' works from the same unencrypted clause that is stored encrypted.
                basecol.Add(ConstantData.ReferencedObjectName, FinalObject)
                basecol.Add(ConstantData.KeySelectSentence, enc.Encrypt(selectKeysString))
                basecol.Add(ConstantData.ObjectToken, Objects.Settings.ObjectToken.Generate(FinalObject, selectKeysString))
                ' The unique id is added only when the row held a non-blank value for it.
                If Not Util.IsBlank(UniqueIdValue) Then
                    basecol.Add(ConstantData.UniqueKeyValue, UniqueIdValue)
                End If
            Next
            Return TableData
        Catch exc As Exception
            Sentinel.logControllerErrors(exc, Sentinel.eErrorSeverity.Warning, My.Resources.List, ObjectName, String.Empty, connId, My.Resources.SetTableDataKeys, GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId, String.Empty)
            LocalizedException.ThrowLocalizedException(exc, LocalizedException.SeverityTypes.Warning, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Returns the unique identifier values of every row in the parent collection that matches
    ''' ObjectWhere, in query order. The parent comes from ObjectName's ParentName, while the column
    ''' read is ObjectName's UniqueIdentifier, so that column must appear in the parent's identifier
    ''' SQL. With no rows the array is declared with upper bound -1, which makes it empty.
    ''' </summary>
    Public Shared Function GetBagPage(ObjectName As String, ObjectWhere As String) As Object()
        Dim parentname As String = GlobalVars.ConfToken.ObjectsConfiguration(ObjectName).ParentName
        Dim uniqueId As String = GlobalVars.ConfToken.ObjectsConfiguration(ObjectName).UniqueIdentifier
        Dim oCollection As EntityCollection = New EntityCollection(parentname, ObjectWhere, GlobalVars.ConfToken)
        Dim sql As String = oCollection.GetIdentifierSQL()
        Dim dt As DataTable = oCollection.DataManager.DataTable(sql, Nothing)
        Dim rv(dt.Rows.Count - 1) As Object
        For i As Integer = 0 To dt.Rows.Count - 1
            rv(i) = dt.Rows(i)(uniqueId)
        Next
        Return rv
    End Function
    ''' <summary>
    ''' Scans the template body, header, footer, and each group's header and footer for variables
    ''' matched by RegExp_VariablesCollection. Each variable containing ConstantData.Toolbar names a
    ''' toolbar id as its second |-separated part. Each id is loaded once through the collection's
    ''' GetToolBar and added under that id.
    ''' </summary>
    Public Shared Function ParseToolbars(ByVal template As Template, ByVal modCollection As EntityCollection) As TemplateToolbarCollection
        Dim regexps As New Text.RegularExpressions.Regex(ConstantData.RegExp_VariablesCollection)

        Dim result As New TemplateToolbarCollection
        Dim parts As New BaseCollection
        parts.Add(ConstantData.Body, regexps.Matches(template.Body))
        parts.Add(ConstantData.Header, regexps.Matches(template.Header))
        parts.Add(ConstantData.Footer, regexps.Matches(template.Footer))
        For Each grouping As KeyValuePair(Of String, TemplateGroup) In template.GroupList
            parts.Add(ConstantData.GroupHeader & grouping.Key, regexps.Matches(template.GroupList(grouping.Key).Header))
            parts.Add(ConstantData.GroupFooter & grouping.Key, regexps.Matches(template.GroupList(grouping.Key).Footer))
        Next

        For Each part As KeyValuePair(Of String, Object) In parts
            For Each match As Text.RegularExpressions.Match In part.Value
                ' The braces are trimmed from the match, so {A|B} becomes A|B and the id is B. A
                ' toolbar variable without a | makes the index 1 lookup throw.
                Dim var As String = match.Value.TrimStart("{"c).TrimEnd("}"c)
                If var.Contains(ConstantData.Toolbar) Then
                    Dim modid As String = var.Split("|"c)(1)
                    ' The Contains check loads a toolbar only once when several template parts
                    ' reference the same id.
                    If Not result.Contains(modid) Then
                        Dim tb As ModuleToolbar = modCollection.GetToolBar(New ModuleToolbar(modid, GlobalVars.ConfToken.ConfConnString, GlobalVars.ConfToken.ConfDBType, GlobalVars.ConfToken.UserSecurity), Nothing)
                        Dim modtool As New TemplateToolbar
                        modtool.ToolbarId = modid
                        modtool.Toolbar = tb
                        result.Add(modid, modtool)
                    End If
                End If
            Next
        Next

        Return result
    End Function

End Class
