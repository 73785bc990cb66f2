' Gathers everything a timeline view needs: an object filter, a stored timeline configuration, the
' items to plot and the groups they fall into, plus defaults, toolbar, search settings and saved
' searches. GetTimeline decrypts the caller's filter, resolves module info and constructs a
' TimelineHelper. That constructor loads a TimelineSetting, which builds a
' TimelineEntityConfiguration, then combines the object filter with any search filter through
' GetValueWhere and ConcatWhere before querying items and groups. Configuration and user security
' are read throughout from the shared GlobalVars.ConfToken. The object filter stays plain text
' inside the helper and is re-encrypted whenever it is read through ObjectWhere.
Imports System.ComponentModel
Imports OBRIVIA.Localization.LES.Entities
Imports OBRIVIA.Utilities.SQL
Imports OBRIVIA.Data
Imports OBRIVIA.Security
Imports OBRIVIA.Utilities.General
Imports OBRIVIA.Environment
Imports OBRIVIA.Environment.UIObjects
Imports OBRIVIA.Objects.Settings
Imports OBRIVIA.Objects
Imports OBRIVIA.Utilities
Imports OBRIVIA.Web
Imports OBRIVIA.Localization
Imports OBRIVIA.Exceptions
Imports OBRIVIA.Utilities.Cryptography
Imports Newtonsoft.Json
Imports System.Web.Script.Serialization
Public Class Timeline
    ''' <summary>
    ''' Any non-blank ObjectWhere must already be in encrypted form; a plain-text clause is rejected
    ''' with the invalid-configuration error before anything is queried. Every exception raised
    ''' here, including those from the TimelineHelper constructor, is passed to
    ''' LocalizedException.ThrowLocalizedException.
    ''' </summary>
    Public Shared Function GetTimeline(PageName As String, ModuleName As String, ObjectName As String, ObjectWhere As String, SearchId As String, FilterValues() As filterHelper) As TimelineHelper
        Dim ret As TimelineHelper
        Try
            Dim encrypter As New Encryption
            If Not Util.IsBlank(ObjectWhere) Then
                If Not encrypter.IsEncrypted(ObjectWhere) Then
                    Throw New LocalizedException(TRANSLATIONS.C_SELECTOR_INVALID_CONFIGURATION, LocalizedException.SeverityTypes.Errors, Nothing)
                End If
                ' From here on ObjectWhere holds the decrypted clause, and TimelineHelper receives
                ' it in that form.
                ObjectWhere = encrypter.DeCrypt(ObjectWhere)
            End If
            Utils.GetModuleInfo(ObjectName, ObjectWhere, ModuleName, PageName, Nothing)

            ' The setting name and toolbar both come from the environment's module entry for
            ' ModuleName. A blank setting name is rejected inside the TimelineHelper constructor,
            ' not here.
            ret = New TimelineHelper(ObjectName, ObjectWhere,
                                         GlobalVars.ConfToken.EnvironmentSettings.GetModule(ModuleName).TimelineSettingName,
                                         SearchId,
                                         FilterValues,
                                         GlobalVars.ConfToken.EnvironmentSettings.GetModule(ModuleName).Toolbar)
        Catch ex As Exception
            LocalizedException.ThrowLocalizedException(ex, LocalizedException.SeverityTypes.Errors, Nothing)
        End Try
        Return ret
    End Function
    Public Shared Function GetItems() As String
        Return Nothing
    End Function
#Region "Private"
    ''' <summary>
    ''' Returns Nothing when the value is blank or no filters are supplied, so ConcatWhere then
    ''' leaves the object filter untouched. A value with a Nothing filter array also yields Nothing.
    ''' Otherwise the value is formatted as a string literal and used to look up a record in
    ''' TRAB_VIEWS.C_VIEW_SCHEMA. That record's C_VIEW_STABLE column, the filters, the entity name
    ''' and the current user id are handed to Search.GetSearchWhere, which builds the clause.
    ''' </summary>
    Private Shared Function GetValueWhere(pValue As Object, pFilters() As filterHelper, pEntity As EntityCollection) As String
        If Not Util.IsBlank(pValue) AndAlso pFilters IsNot Nothing Then
            Dim tmpEnt As New EntityObject(TRAB_VIEWS.C_VIEW_SCHEMA, TRAB_VIEWS.f_SEARCH_ID & SQLUtilities.FormatField(GetType(String), pValue, 0, True, True, C_EMPTY_STRING), GlobalVars.ConfToken)
            GetValueWhere = OBRIVIA.Filtering.Search.GetSearchWhere(CStr(pValue), tmpEnt(TRAB_VIEWS.C_VIEW_STABLE).ToString, pFilters, pEntity.Name, GlobalVars.ConfToken.UserSecurity.UserId)
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' ANDs two optional SQL conditions, wrapping each in parentheses so an OR inside either one
    ''' cannot bind across the join. For example, "A=1" and "B=2" become "(A=1)", then C_AND, then
    ''' "(B=2)". A blank pWhere2 returns pWhere unchanged, even when pWhere is blank too, and a
    ''' blank pWhere returns pWhere2 without parentheses.
    ''' </summary>
    Private Shared Function ConcatWhere(ByVal pWhere As String, ByVal pWhere2 As String) As String
        If Util.IsBlank(pWhere2) = False Then
            If Util.IsBlank(pWhere) Then
                pWhere = pWhere2
            Else
                pWhere = C_OPEN_PARENTHESIS & pWhere & C_CLOSE_PARENTHESIS & _
                            C_AND & C_OPEN_PARENTHESIS & pWhere2 & C_CLOSE_PARENTHESIS
            End If
        End If
        Return pWhere
    End Function
#End Region
#Region "Helper"
    ''' <summary>
    ''' Result object for the timeline page. It is filled entirely by its constructor, and every
    ''' ReadOnly property is set through its backing field there.
    ''' </summary>
    Public Class TimelineHelper
        Public ReadOnly Property TimelineSetting As TimelineSetting
        ''' <summary>
        ''' Starts as an empty list so a timeline without groups still exposes an empty collection
        ''' rather than Nothing.
        ''' </summary>
        Public ReadOnly Property Groups As List(Of BaseCollection) = New List(Of BaseCollection)
        Public Property Items As List(Of BaseCollection) = New List(Of BaseCollection)
        Public ReadOnly Property Defaults As BaseCollection
        Public ReadOnly Property Toolbar As ModuleToolbar

        ''' <summary>
        ''' Plain-text filter used by the constructor's queries; callers outside see it only through
        ''' the encrypting ObjectWhere getter.
        ''' </summary>
        Private _objectWhere As String
        Public Property ObjectWhere As String
            Get
                Dim encrypter As New Encryption
                ' Encrypts on every read, so serialized output carries the same encrypted form
                ' that GetTimeline requires on input.
                Return encrypter.Encrypt(_objectWhere)

            End Get
            Set(value As String)
                Me._objectWhere = value
            End Set
        End Property
        Private _filterWhere As String
        ''' <summary>
        ''' FilterWhere is kept out of both JavaScriptSerializer and Json.NET output, so the built
        ''' search clause is not sent with the helper.
        ''' </summary>
        <ScriptIgnore>
        <JsonIgnore>
        Public Property FilterWhere As String
            Get
                Return _filterWhere
            End Get
            Set(value As String)
                _filterWhere = value
            End Set
        End Property
        Public ReadOnly Property SearchSettings As SearchSettingsCollection
        Public ReadOnly Property SavedSearches As UserSavedSearchesCollection

        ''' <summary>
        ''' The order of steps matters. The setting is loaded first because the object-name check,
        ''' the collection and both query paths depend on it. The filters are set before the items
        ''' are read, and the items before groups, because the non-list-box group path derives its
        ''' groups from the loaded items.
        ''' </summary>
        Public Sub New(ObjectName As String, ObjectWhere As String, TimelineSettingName As String, searchId As String, filterValues() As filterHelper, Toolbar As ModuleToolbar)
            Try
                If Util.IsBlank(TimelineSettingName) Then Throw New LocalizedException(TRANSLATIONS.C_PLEASE_SPECIFY_SETTINGNAME, LocalizedException.SeverityTypes.Errors, Nothing)


                _TimelineSetting = New TimelineSetting(TimelineSettingName)
                ' The setting's configured object must be the one requested; a mismatch raises the
                ' same invalid-configuration error GetTimeline uses.
                If Me.TimelineSetting.EntityConfiguration.ObjectName <> ObjectName Then
                    Throw New LocalizedException(TRANSLATIONS.C_SELECTOR_INVALID_CONFIGURATION, LocalizedException.SeverityTypes.Errors, Nothing)
                End If
                ' The collection is built from the parent name of the setting's object. Item data,
                ' defaults, toolbar and the group view's connection all come from it.
                Dim tmpEnt As New EntityCollection(GlobalVars.ConfToken.ObjectsConfiguration(Me.TimelineSetting.EntityConfiguration.ObjectName).ParentName, GlobalVars.ConfToken)
                'Determinar el WHERE
                Me.ObjectWhere = ObjectWhere
                ' This is Nothing unless a search id and filters were both supplied; see
                ' GetValueWhere.
                Me.FilterWhere = GetValueWhere(searchId, filterValues, tmpEnt)

                ' Both branches read page 0 with at most MaxItems rows and the same combined
                ' filter. A non-advanced setting reads the collection's own page data, while an
                ' advanced one reads the data view named by ItemViewName.
                Me.Items = SQLUtilities.DataTableToList(If(Not Me.TimelineSetting.Advanced, tmpEnt.GetPageData(0, Me.TimelineSetting.MaxItems, ConcatWhere(Me._objectWhere, Me.FilterWhere), True, C_EMPTY_STRING, False, False), tmpEnt.GetDataView(Me.TimelineSetting.ItemViewName, 0, Me.TimelineSetting.MaxItems, ConcatWhere(Me._objectWhere, Me.FilterWhere), C_EMPTY_STRING)), GlobalVars.ConfToken)
                If Not Me.TimelineSetting.Advanced Then
                    If Me.TimelineSetting.WithGroups Then
                        ' A group property shown as a list box takes its groups from the
                        ' property's own list values, so groups without any items still appear.
                        ' Other properties fall back to the distinct values found among the loaded
                        ' items.
                        If GlobalVars.ConfToken.ObjectsConfiguration(Me.TimelineSetting.EntityConfiguration.ObjectName).Properties(Me.TimelineSetting.PropertyGroup).ControlType = WEB_CONTROLS.P_CONTROLTYPE_CLASSICLISTBOX OrElse GlobalVars.ConfToken.ObjectsConfiguration(Me.TimelineSetting.EntityConfiguration.ObjectName).Properties(Me.TimelineSetting.PropertyGroup).ControlType = WEB_CONTROLS.P_CONTROLTYPE_LISTBOX Then
                            Dim oProp As New ObjectProperty
                            ' Working on a clone keeps the changes to DropDownRows and SQLSentence
                            ' off the property held in the shared configuration.
                            oProp.CloneFrom(GlobalVars.ConfToken.ObjectsConfiguration(Me.TimelineSetting.EntityConfiguration.ObjectName).Properties(Me.TimelineSetting.PropertyGroup))
                            oProp.DropDownRows = Integer.MaxValue
                            If Not Util.IsBlank(oProp.SecurityObject) Then
                                ' When the property names a security object, the current user's
                                ' visible filter for that object's default child is added to the
                                ' list SQL, so the groups come from the rows that filter selects.
                                oProp.SQLSentence = SQLUtilities.AddWhere(oProp._SQlSentence, GlobalVars.ConfToken.UserSecurity.GetCollectionVisibleFilter(GlobalVars.ConfToken.ObjectsConfiguration.Objects(oProp.SecurityObject).DefaultChild), True)
                            End If
                            oProp.LoadListValues(GlobalVars.ConfToken)
                            ' This replaces the initial empty list with the loaded list values.
                            _Groups = oProp.DropDownValues
                        Else
                            ' Built from Items, so these groups cover only values present in the
                            ' at most MaxItems rows loaded, one group per distinct value.
                            For Each grp In (From item As BaseCollection In Items Select item(Me.TimelineSetting.PropertyGroup)).Distinct
                                _Groups.Add(New BaseCollection From {
                                    {Me.TimelineSetting.PropertyGroup, grp}
                                })
                            Next

                        End If
                    End If
                Else
                    If Me.TimelineSetting.WithGroups Then
                        Dim dm As DataManager = Nothing
                        Try
                            ' The connection id comes from the group view's definition on the
                            ' collection's child object. An existing SQL context on the user's
                            ' connection is reused; otherwise a new DataManager is opened without
                            ' one.
                            Dim connId As String = GlobalVars.ConfToken.ObjectsConfiguration(tmpEnt.ChildConfiguration.ObjectName).DataViews(Me.TimelineSetting.GroupViewName).ConnStringId
                            If tmpEnt.UserConnectionString.SQLContext Is Nothing Then
                                dm = New DataManager(connId, False, Nothing)
                            Else
                                dm = New DataManager(connId, True, tmpEnt.UserConnectionString.SQLContext)
                            End If
                            ' The f_OBJECT_WHERE marker in the group view's SQL is replaced with
                            ' the constructor's plain-text ObjectWhere parameter, not the
                            ' encrypted property. At most 50000 rows are read, starting at row 0,
                            ' from the first table of the result.
                            _Groups = SQLUtilities.DataTableToList(dm.DataSet(Util.ParseString(tmpEnt.buildSQLViewSentence(Me.TimelineSetting.GroupViewName, C_EMPTY_STRING, C_EMPTY_STRING), New BaseCollection From {
                                                                            {f_OBJECT_WHERE, ObjectWhere}
                                                                        }, False), 0, 50000, Nothing).Tables(0), GlobalVars.ConfToken)
                        Catch ex As Exception
                            ' The rethrown error names the group view that failed to load.
                            Throw New LocalizedException(ex, TRANSLATIONS.C_ERROR_LOADING_GROUPS, Me.TimelineSetting.GroupViewName)
                        Finally
                            ' Runs on success and on failure alike; dm stays Nothing if the
                            ' connection id lookup threw first, hence the check.
                            If dm IsNot Nothing Then dm.Close()
                        End Try


                    End If
                End If
                _Defaults = tmpEnt.ParentDefaults
                ' A toolbar is built only when the module names one; otherwise the property stays
                ' Nothing.
                _Toolbar = If(Not Util.IsBlank(Toolbar), tmpEnt.GetToolBar(Toolbar, Nothing), Nothing)
                ' Search settings and saved searches are both keyed on the parent name of the
                ' setting's object, the same name used for the collection.
                _SearchSettings = List.LoadFilters(GlobalVars.ConfToken.ObjectsConfiguration(Me.TimelineSetting.EntityConfiguration.ObjectName).ParentName)
                _SavedSearches = List.LoadUserSavedSearches(GlobalVars.ConfToken.ObjectsConfiguration(Me.TimelineSetting.EntityConfiguration.ObjectName).ParentName)

            Catch ex As Exception
                ' Any failure in the constructor, including the localized errors thrown above,
                ' goes through ThrowLocalizedException.
                LocalizedException.ThrowLocalizedException(ex, LocalizedException.SeverityTypes.Errors, Nothing)
            End Try
        End Sub
    End Class
#End Region
#Region "TimelineSetting"
    ''' <summary>
    ''' Read-only timeline configuration loaded by name from a stored procedure. The constructor
    ''' also folds in the current user's edit rights and translations.
    ''' </summary>
    Public Class TimelineSetting
        Public ReadOnly Property TimelineSettingName As String
        Public ReadOnly Property TimelineSettingDescrip As String
        Public ReadOnly Property EntityConfiguration As TimelineEntityConfiguration
        Public ReadOnly Property Advanced As Boolean
        Public ReadOnly Property Editable As Boolean
        Public ReadOnly Property EventPageTypeId As String
        Public ReadOnly Property WithGroups As Boolean
        Public ReadOnly Property ShowItemsWithoutGroup As Boolean
        Public ReadOnly Property TitleItemsWithoutGroup As String
        Public ReadOnly Property LayoutName As String
        Public ReadOnly Property DefaultRangeName As String
        Public ReadOnly Property ShowControls As Boolean
        Public ReadOnly Property OnInsertOpenNewWithDefaults As Boolean
        Public ReadOnly Property PropertyDescrip As String
        Public ReadOnly Property PropertyStartDate As String
        Public ReadOnly Property CanEditPropertyStartDate As Boolean
        Public ReadOnly Property PropertyEndDate As String
        Public ReadOnly Property CanEditPropertyEndDate As Boolean
        Public ReadOnly Property PropertyGroup As String
        Public ReadOnly Property CanEditPropertyGroup As Boolean
        Public ReadOnly Property GroupViewName As String
        Public ReadOnly Property GroupIdField As String
        Public ReadOnly Property GroupDescripField As String
        Public ReadOnly Property GroupClassNameField As String
        Public ReadOnly Property GroupStyleField As String
        Public ReadOnly Property GroupContentTemplate As String
        Public ReadOnly Property ItemViewName As String
        Public ReadOnly Property ItemDescripField As String
        Public ReadOnly Property ItemStartDateField As String
        Public ReadOnly Property ItemEndDateField As String
        Public ReadOnly Property ItemGroupField As String
        Public ReadOnly Property ItemEditableField As String
        Public ReadOnly Property ItemClassNameField As String
        Public ReadOnly Property ItemStyleField As String
        Public ReadOnly Property ItemTypeField As String
        Public ReadOnly Property ItemContentTemplate As String
        Public ReadOnly Property ItemVisibleFrameTemplate As String
        Public ReadOnly Property OnMovingFunction As String
        Public ReadOnly Property OnMoveFunction As String
        Public ReadOnly Property OnDropObjectOnItemFunction As String
        Public ReadOnly Property OnDeleteFunction As String
        Public ReadOnly Property OnAddFunction As String
        Public ReadOnly Property CustomOptions As String
        Public ReadOnly Property DefaultTime As String
        Public ReadOnly Property MaxItems As Integer

        ''' <summary>
        ''' Only the first returned row is read. An unknown name yields no rows, and the resulting
        ''' indexing error is wrapped in C_ERROR_LOADING_TIMELINESETTING like any other failure.
        ''' </summary>
        Public Sub New(TimelineSettingName As String)
            Try

                Dim oTransl As New Translator
                Dim oDT As New DataTable
                ' The settings are read through the connection string the user's security holds
                ' under C_MODULE_LIST.
                Dim dm As New DataManager(GlobalVars.ConfToken.UserSecurity.ConnectionStrings(C_MODULE_LIST))

                dm.ExecuteStoredResult(TIMELINES.C_SP_GET_TIMELINESETTING, New BaseCollection From {
                                            {TIMELINES.C_FLD_TIMELINE_SETTINGNAME, TimelineSettingName}
                                        }, oDT)

                _TimelineSettingName = oDT.Rows(0)(TIMELINES.C_FLD_TIMELINE_SETTINGNAME).ToString()
                ' The description and the title for items without a group are translated in the
                ' ObjectDefinition area; templates below go through TranslateMarker instead.
                _TimelineSettingDescrip = oTransl.Translate(oDT.Rows(0)(TIMELINES.C_FLD_TIMELINE_SETTINGDESCRIP).ToString, eTranslation_Areas.ObjectDefinition)
                ' The C_FLD_NAME column gives the object name; building its entity configuration
                ' checks the user's insert, update and delete rights.
                _EntityConfiguration = New TimelineEntityConfiguration(oDT.Rows(0)(C_FLD_NAME).ToString)
                _Advanced = Convert.ToBoolean(oDT.Rows(0)(TIMELINES.C_FLD_TIMELINE_ADVANCED))
                _Editable = Convert.ToBoolean(oDT.Rows(0)(TIMELINES.C_FLD_TIMELINE_EDITABLE))
                _EventPageTypeId = oDT.Rows(0)(TIMELINES.C_FLD_TIMELINE_EVENTPAGETYPEID).ToString
                _WithGroups = Convert.ToBoolean(oDT.Rows(0)(TIMELINES.C_FLD_TIMELINE_WITHGROUPS))
                _ShowItemsWithoutGroup = Convert.ToBoolean(oDT.Rows(0)(TIMELINES.C_FLD_TIMELINE_SHOWITEMSWITHOUTGROUP))
                _TitleItemsWithoutGroup = oTransl.Translate(oDT.Rows(0)(TIMELINES.C_FLD_TIMELINE_TITLEITEMSWITHOUTGROUP).ToString, eTranslation_Areas.ObjectDefinition)
                _LayoutName = oDT.Rows(0)(TIMELINES.C_FLD_TIMELINE_LAYOUTNAME).ToString
                _DefaultRangeName = oDT.Rows(0)(TIMELINES.C_FLD_TIMELINE_DEFAULTRANGENAME).ToString
                _ShowControls = Convert.ToBoolean(oDT.Rows(0)(TIMELINES.C_FLD_TIMELINE_SHOWCONTROLS))
                _OnInsertOpenNewWithDefaults = Convert.ToBoolean(oDT.Rows(0)(TIMELINES.C_FLD_TIMELINE_ONINSERTOPENNEWWITHDEFAULTS))
                _PropertyDescrip = oDT.Rows(0)(TIMELINES.C_FLD_TIMELINE_PROPERTYDESCRIP).ToString
                _PropertyStartDate = oDT.Rows(0)(TIMELINES.C_FLD_TIMELINE_PROPERTYSTARTDATE).ToString
                ' Each CanEdit flag asks user security about the property name just read, so each
                ' flag must follow the assignment of its property name.
                _CanEditPropertyStartDate = GlobalVars.ConfToken.UserSecurity.CanEditProperty(EntityConfiguration.ObjectName, PropertyStartDate)
                _PropertyEndDate = oDT.Rows(0)(TIMELINES.C_FLD_TIMELINE_PROPERTYENDDATE).ToString
                _CanEditPropertyEndDate = GlobalVars.ConfToken.UserSecurity.CanEditProperty(EntityConfiguration.ObjectName, PropertyEndDate)
                _PropertyGroup = oDT.Rows(0)(TIMELINES.C_FLD_TIMELINE_PROPERTYGROUP).ToString
                _CanEditPropertyGroup = GlobalVars.ConfToken.UserSecurity.CanEditProperty(EntityConfiguration.ObjectName, PropertyGroup)
                _GroupViewName = oDT.Rows(0)(TIMELINES.C_FLD_TIMELINE_GROUPVIEWNAME).ToString
                ' In non-advanced mode a list-box group property takes its id field, display field
                ' and template from the property's configuration. GoTo readProps then skips the
                ' row's group columns, so GroupClassNameField and GroupStyleField stay Nothing on
                ' that path.
                If Not Me.Advanced AndAlso Me.WithGroups Then
                    If GlobalVars.ConfToken.ObjectsConfiguration(EntityConfiguration.ObjectName).Properties(PropertyGroup).ControlType = WEB_CONTROLS.P_CONTROLTYPE_CLASSICLISTBOX OrElse GlobalVars.ConfToken.ObjectsConfiguration(EntityConfiguration.ObjectName).Properties(PropertyGroup).ControlType = WEB_CONTROLS.P_CONTROLTYPE_LISTBOX Then
                        _PropertyGroup = oDT.Rows(0)(TIMELINES.C_FLD_TIMELINE_PROPERTYGROUP).ToString
                        _GroupIdField = GlobalVars.ConfToken.ObjectsConfiguration(EntityConfiguration.ObjectName).Properties(PropertyGroup).SQLValueField
                        _GroupDescripField = GlobalVars.ConfToken.ObjectsConfiguration(EntityConfiguration.ObjectName).Properties(PropertyGroup).SQLDisplayField
                        _GroupContentTemplate = oTransl.TranslateMarker(GlobalVars.ConfToken.ObjectsConfiguration(EntityConfiguration.ObjectName).Properties(PropertyGroup).Template)
                        GoTo readProps
                    End If
                End If
                _GroupIdField = oDT.Rows(0)(TIMELINES.C_FLD_TIMELINE_GROUPIDFIELD).ToString
                _GroupDescripField = oDT.Rows(0)(TIMELINES.C_FLD_TIMELINE_GROUPDESCRIPFIELD).ToString
                _GroupClassNameField = oDT.Rows(0)(TIMELINES.C_FLD_TIMELINE_GROUPCLASSNAMEFIELD).ToString
                _GroupStyleField = oDT.Rows(0)(TIMELINES.C_FLD_TIMELINE_GROUPSTYLEFIELD).ToString
                ' Advanced settings get no group content template.
                _GroupContentTemplate = If(Not Me.Advanced, oTransl.TranslateMarker(oDT.Rows(0)(TIMELINES.C_FLD_TIMELINE_GROUPCONTENTTEMPLATE).ToString), Nothing)

' Item fields are read on both group paths.
readProps:
                _ItemViewName = oDT.Rows(0)(TIMELINES.C_FLD_TIMELINE_ITEMVIEWNAME).ToString
                _ItemDescripField = oDT.Rows(0)(TIMELINES.C_FLD_TIMELINE_ITEMDESCRIPFIELD).ToString
                _ItemStartDateField = oDT.Rows(0)(TIMELINES.C_FLD_TIMELINE_ITEMSTARTDATEFIELD).ToString()
                _ItemEndDateField = oDT.Rows(0)(TIMELINES.C_FLD_TIMELINE_ITEMENDDATEFIELD).ToString()
                _ItemGroupField = oDT.Rows(0)(TIMELINES.C_FLD_TIMELINE_ITEMGROUPFIELD).ToString()
                _ItemEditableField = oDT.Rows(0)(TIMELINES.C_FLD_TIMELINE_ITEMEDITABLEFIELD).ToString()
                _ItemClassNameField = oDT.Rows(0)(TIMELINES.C_FLD_TIMELINE_ITEMCLASSNAMEFIELD).ToString()
                _ItemStyleField = oDT.Rows(0)(TIMELINES.C_FLD_TIMELINE_ITEMSTYLEFIELD).ToString()
                _ItemTypeField = oDT.Rows(0)(TIMELINES.C_FLD_TIMELINE_ITEMTYPEFIELD).ToString()
                _ItemContentTemplate = oTransl.TranslateMarker(oDT.Rows(0)(TIMELINES.C_FLD_TIMELINE_ITEMCONTENTTEMPLATE).ToString())
                _ItemVisibleFrameTemplate = oTransl.TranslateMarker(oDT.Rows(0)(TIMELINES.C_FLD_TIMELINE_ITEMVISIBLEFRAMETEMPLATE).ToString())
                _OnMovingFunction = oDT.Rows(0)(TIMELINES.C_FLD_TIMELINE_ONMOVINGFUNCTION).ToString
                ' The move, delete and add function columns are optional in the result; when a
                ' column is absent the property stays Nothing.
                If oDT.Columns.Contains(TIMELINES.C_FLD_TIMELINE_ONMOVEFUNCTION) Then
                    _OnMoveFunction = oDT.Rows(0)(TIMELINES.C_FLD_TIMELINE_ONMOVEFUNCTION).ToString
                End If
                _OnDropObjectOnItemFunction = oDT.Rows(0)(TIMELINES.C_FLD_TIMELINE_ONDROPOBJECTONITEMFUNCTION).ToString
                If oDT.Columns.Contains(TIMELINES.C_FLD_TIMELINE_ONDELETEFUNCTION) Then
                    _OnDeleteFunction = oDT.Rows(0)(TIMELINES.C_FLD_TIMELINE_ONDELETEFUNCTION).ToString
                End If
                If oDT.Columns.Contains(TIMELINES.C_FLD_TIMELINE_ONADDFUNCTION) Then
                    _OnAddFunction = oDT.Rows(0)(TIMELINES.C_FLD_TIMELINE_ONADDFUNCTION).ToString
                End If

                ' Custom options go through the user's ParseDefaultVars before they are stored.
                _CustomOptions = GlobalVars.ConfToken.UserSecurity.ParseDefaultVars(oDT.Rows(0)(TIMELINES.C_FLD_TIMELINE_CUSTOMOPTIONS).ToString)
                _DefaultTime = Convert.ToInt32(oDT.Rows(0)(TIMELINES.C_FLD_SETTING_DEFAULTTIME))
                ' MaxItems falls back to 5000 when the column is missing or holds no value.
                If oDT.Columns.Contains(TIMELINES.C_FLD_SETTING_MAXITEMS) AndAlso Not Util.IsBlank(oDT.Rows(0)(TIMELINES.C_FLD_SETTING_MAXITEMS)) Then
                    Me._MaxItems = Convert.ToInt32(oDT.Rows(0)(TIMELINES.C_FLD_SETTING_MAXITEMS))
                Else
                    Me._MaxItems = 5000
                End If


            Catch ex As Exception
                ' Every failure while loading, including a missing row or a failed conversion, is
                ' wrapped in one C_ERROR_LOADING_TIMELINESETTING error that keeps the original as
                ' its inner cause.
                Throw New LocalizedException(ex, TRANSLATIONS.C_ERROR_LOADING_TIMELINESETTING, LocalizedException.SeverityTypes.Errors, Nothing)
            End Try
        End Sub


    End Class
#End Region
#Region "TimelineEntityConfiguration"
    ''' <summary>
    ''' Object identity and the current user's effective permissions for the timeline's object.
    ''' </summary>
    Public Class TimelineEntityConfiguration
        Public ReadOnly Property ObjectName As String
        Public ReadOnly Property CollectionName As String
        Public ReadOnly Property TableName As String
        Public ReadOnly Property ObjectKeys As ArrayList

        Public ReadOnly Property CanInsert As Boolean
        Public ReadOnly Property CanUpdate As Boolean
        Public ReadOnly Property CanDelete As Boolean

        Public Sub New(ObjectName As String)
            Try
                _ObjectName = ObjectName
                With GlobalVars.ConfToken.ObjectsConfiguration(ObjectName)
                    _CollectionName = .ParentName
                    _TableName = .TableName

                    _ObjectKeys = .KeyFields
                    ' Each permission holds only when the object's configuration allows the
                    ' operation and user security also grants it for this user. For example, an
                    ' object with CanInsert False gives CanInsert False without consulting
                    ' security at all, because AndAlso short-circuits.
                    _CanInsert = .CanInsert AndAlso GlobalVars.ConfToken.UserSecurity.CanInsertObject(GlobalVars.ConfToken.ObjectsConfiguration(ObjectName), Nothing, Nothing, Nothing)
                    _CanUpdate = .CanUpdate AndAlso GlobalVars.ConfToken.UserSecurity.CanUpdateObject(GlobalVars.ConfToken.ObjectsConfiguration(ObjectName), Nothing, Nothing)
                    _CanDelete = .CanDelete AndAlso GlobalVars.ConfToken.UserSecurity.CanDeleteObject(GlobalVars.ConfToken.ObjectsConfiguration(ObjectName), Nothing, Nothing)
                End With
            Catch ex As Exception
                ' A missing object name or a failing security check is reported as
                ' C_ERROR_LOADING_ENTITY_CONF, keeping the original exception inside it.
                Throw New LocalizedException(ex, TRANSLATIONS.C_ERROR_LOADING_ENTITY_CONF, LocalizedException.SeverityTypes.Errors, Nothing)
            End Try
        End Sub
    End Class
#End Region
End Class
