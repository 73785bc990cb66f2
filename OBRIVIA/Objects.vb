Imports OBRIVIA.Configuration.Tokens
Imports OBRIVIA.Data
Imports OBRIVIA.Environment
Imports OBRIVIA.Objects.Settings
Imports OBRIVIA.Utilities.Cryptography
Imports OBRIVIA.Utilities.General
Imports OBRIVIA.Utilities.SQL

Namespace OBRIVIA.Objects.Settings

    ''' <summary>
    ''' Read-only view of an object's settings that IEntity.Configuration hands to pages and
    ''' modules. ObjectSettings is the class that implements it.
    ''' </summary>
    Public Interface IObjectSettings
        ReadOnly Property ObjectName As String
        ReadOnly Property IsCollection As Boolean
        ReadOnly Property ConnStringId As String
    End Interface

    ''' <summary>An object of the application: its table, key, connection, and for a collection its default child.</summary>
    <Serializable()>
    Partial Public Class ObjectSettings
        Implements IObjectSettings

        ''' <summary>
        ''' The kinds of reload that ObjectsConfiguration.Reload(objectName, reloadType) accepts.
        ''' </summary>
        Public Enum eReloadType
            All = 0
            DefaultList = 1
        End Enum

        ''' <summary>
        ''' ObjectsConfiguration.Reload fills these properties from one row of the [objects] table.
        ''' Text columns pass through ToString, so a DBNull column arrives as an empty string.
        ''' </summary>
        Public Property ObjectName As String Implements IObjectSettings.ObjectName
        Public Property IsCollection As Boolean Implements IObjectSettings.IsCollection
        Public Property ConnStringId As String Implements IObjectSettings.ConnStringId
        ''' <summary>
        ''' Every query built for the object wraps this name in brackets and concatenates it into
        ''' the SQL text.
        ''' </summary>
        Public Property TableName As String
        ''' <summary>
        ''' When this object is a collection's default child, EntityCollection uses this column to
        ''' build each record's where clause and the identifier query in GetIdentifierSQL.
        ''' </summary>
        Public Property UniqueIdentifier As String
        ''' <summary>
        ''' The name of the object whose records a collection holds.
        ''' EntityCollection.ChildConfiguration resolves it through ObjectsConfiguration.Item, which
        ''' throws for a blank or unknown name.
        ''' </summary>
        Public Property DefaultChild As String
        Public Property ParentName As String
        Public Property Description As String
        Public Property IconClass As String
        Public Property ImagePath As String
        Public Property LoadProcessName As String
        Public Property Offline As Boolean
        ''' <summary>
        ''' Both caches start as Nothing, which means "not read yet". Properties and Keys fill them
        ''' on first use, and Forget clears them.
        ''' </summary>
        Private _properties As ObjectPropertyCollection
        Private _keys As Dictionary(Of String, FieldSettings)

        ''' <summary>
        ''' Passes ConnStringId to the DataManager as it stands. EntityBase.Datamanager, by
        ''' contrast, first resolves the id through the user's ConnectionStrings.
        ''' </summary>
        Private Function NewDataManager() As DataManager
            Return New DataManager(ConnStringId)
        End Function

        ''' <summary>The properties: the columns of the table, with their configuration (Sys_ObjectsPropertyConfig)
        ''' and dependencies (Sys_PropertyDependencies); configured properties without a column are detached.</summary>
        Public ReadOnly Property Properties As ObjectPropertyCollection
            Get
                ' On first access this reads three sources in order: the table's columns, the
                ' configured properties, then the dependencies. Later calls return the cached
                ' collection until Forget clears it.
                If _properties Is Nothing Then
                    Dim result As New ObjectPropertyCollection()
                    Using dm = NewDataManager()
                        ' "where 1 = 0" matches no rows but still returns the column schema, so
                        ' the names and .NET types of the columns come back without reading any
                        ' data.
                        Dim columns = dm.DataTable("select * from [" & TableName & "] where 1 = 0")
                        ' A Nothing table means the read failed. The DataManager's LastException
                        ' is wrapped as the inner cause.
                        If columns Is Nothing Then Throw New Exceptions.LocalizedException(dm.LastException, "The table of " & ObjectName & " could not be read.")
                        For Each column As DataColumn In columns.Columns
                            ' Each column starts with its name as label and the full .NET type
                            ' name, e.g. "System.Int32". Keys later turns that name back into a
                            ' Type with Type.GetType.
                            result.Add(New ObjectProperty With {.Name = column.ColumnName, .ObjectName = ObjectName, .Label = column.ColumnName, .DataType = column.DataType.FullName})
                        Next
                    End Using
                    ' Configured properties replace the column-built ones by name. A configured
                    ' property that matches a column takes the column's data type, so the
                    ' database's type wins over the configuration.
                    For Each configured As ObjectProperty In ObjectPropertyCollection.FromConfiguration(Of ObjectProperty)(New ObjectPropertyCollection(), "Sys_ObjectsPropertyConfig", "Name", ObjectName).Values
                        If result.Contains(configured.Name) Then
                            configured.DataType = result(configured.Name).DataType
                        Else
                            ' A detached property has no column in the table. EntityObject gives
                            ' it no default, and Changed() leaves it out, so it is never written.
                            configured.DetachedFromDB = True
                        End If
                        ' Assigning by name replaces the column-built entry, or adds the property
                        ' when it is detached.
                        result(configured.Name) = configured
                    Next
                    ' The alias maps DependingPropertyName onto DependantPropertyName for the
                    ' reader. Only active rows are read, in Ordering order. A dependency whose
                    ' property is not in the result is dropped at the next line.
                    For Each dependency In DependencyReader.Read(Of ObjectDependantProperty)(
                        "select *, [DependingPropertyName] as [DependantPropertyName] from [Sys_PropertyDependencies] where [ObjectName] = @ObjectName and [Active] = 1 order by [Ordering]",
                        New BaseCollection From {{"ObjectName", ObjectName}})
                        If result.Contains(dependency.PropertyName) Then result(dependency.PropertyName).DependingProperties.Add(dependency)
                    Next
                    ' The cache is set only after all three reads succeed. If any of them throws,
                    ' the cache stays empty and the next access tries again.
                    _properties = result
                End If
                Return _properties
            End Get
        End Property

        ''' <summary>The primary key columns of the table.</summary>
        Public ReadOnly Property Keys As Dictionary(Of String, FieldSettings)
            Get
                ' Filled on first access and kept until Forget clears it.
                If _keys Is Nothing Then
                    ' Case-insensitive, so KeyWhere and KeyCollection match key names whatever
                    ' their case in _values or the row.
                    Dim result As New Dictionary(Of String, FieldSettings)(StringComparer.OrdinalIgnoreCase)
                    Using dm = NewDataManager()
                        ' Reads the table's primary-key columns in the current database, in key
                        ' order. The second column is a boolean that is true when the column's
                        ' EXTRA text contains auto_increment, i.e. the database generates the
                        ' value.
                        Dim rows = dm.DataTable("select k.[COLUMN_NAME], c.[EXTRA] like '%auto_increment%' from information_schema.KEY_COLUMN_USAGE k " &
                                                "join information_schema.COLUMNS c on c.[TABLE_SCHEMA] = k.[TABLE_SCHEMA] and c.[TABLE_NAME] = k.[TABLE_NAME] and c.[COLUMN_NAME] = k.[COLUMN_NAME] " &
                                                "where k.[TABLE_SCHEMA] = DATABASE() and k.[TABLE_NAME] = @TableName and k.[CONSTRAINT_NAME] = 'PRIMARY' order by k.[ORDINAL_POSITION]",
                                                New BaseCollection From {{"TableName", TableName}})
                        For Each row As DataRow In rows.Rows
                            Dim name = row(0).ToString()
                            ' Reading Properties here means that loading Keys also loads the
                            ' property metadata. The key's type comes from the property's DataType
                            ' text.
                            Dim prop = Properties(name)
                            ' The auto-increment flag from the query is passed on here. The Type
                            ' is rebuilt from the full name stored by Properties, e.g.
                            ' "System.Int32".
                            result(name) = New FieldSettings(dm, name, True, CBool(row(1)), False, Type.GetType(prop.DataType), False, TableName, -1, False, DbType.Object, 0, 0)
                        Next
                    End Using
                    _keys = result
                End If
                Return _keys
            End Get
        End Property

        ''' <summary>Forgets what was read of the object's metadata, to read it again when asked.</summary>
        Friend Sub Forget()
            ' The next read of Properties or Keys queries the database again. Entities that
            ' already copied the properties into EntityBase._properties keep their copies.
            _properties = Nothing
            _keys = Nothing
        End Sub
    End Class

    <Serializable()>
    Public Class WalkthroughAction
        Public Action As String
        Public IconClass As String
        Public IconName As String
    End Class

    <Serializable()>
    Public Class UserPreferences
        Public userid As Integer
    End Class
End Namespace

Namespace OBRIVIA.Objects

    ''' <summary>
    ''' The set of application objects, read from the [objects] table and looked up by name.
    ''' </summary>
    <Serializable()>
    Public Class ObjectsConfiguration
        ''' <summary>
        ''' Supplies the data manager that reads the [objects] table.
        ''' </summary>
        Private ReadOnly _settings As EnvironmentSettings
        ''' <summary>
        ''' Nothing until AllObjects or Reload runs for the first time.
        ''' </summary>
        Private _objects As Dictionary(Of String, ObjectSettings)

        Public Sub New(settings As EnvironmentSettings)
            _settings = settings
        End Sub

        ''' <summary>
        ''' Loads the objects on first use. Later calls return the same dictionary until Reload
        ''' replaces it.
        ''' </summary>
        Public Function AllObjects() As Dictionary(Of String, ObjectSettings)
            If _objects Is Nothing Then Reload()
            Return _objects
        End Function

        ''' <summary>
        ''' Default property, so configuration("Orders") works. Lookups ignore case, so "orders"
        ''' finds "Orders". A null or unknown name throws instead of returning Nothing.
        ''' </summary>
        Default Public ReadOnly Property Item(objectName As String) As ObjectSettings
            Get
                Dim result As ObjectSettings = Nothing
                If objectName Is Nothing OrElse Not AllObjects().TryGetValue(objectName, result) Then
                    Throw New Exceptions.LocalizedException("Unknown object " & objectName & ".")
                End If
                Return result
            End Get
        End Property

        ''' <summary>
        ''' Same lookup as Item, under another name.
        ''' </summary>
        Public ReadOnly Property Objects(objectName As String) As ObjectSettings
            Get
                Return Item(objectName)
            End Get
        End Property

        ''' <summary>Reads the metadata of one object again (its properties, keys, searches).</summary>
        Public Sub Reload(objectName As String, Optional reloadType As ObjectSettings.eReloadType = ObjectSettings.eReloadType.All)
            ' Clears only this object's cached properties and keys. An unknown name throws through
            ' Item.
            Item(objectName).Forget()
        End Sub

        ''' <summary>Reads all objects again.</summary>
        Public Sub Reload()
            ' The new dictionary is built aside and assigned at the end, so a failed read leaves
            ' the previous objects in place. When two rows share an objectname, the later row
            ' wins. New ObjectSettings instances also start with empty property and key caches.
            Dim loaded As New Dictionary(Of String, ObjectSettings)(StringComparer.OrdinalIgnoreCase)
            Using dm = _settings.NewDataManager()
                For Each row As DataRow In dm.DataTable("select * from [objects]").Rows
                    ' iscollection and offline go through CBool, so they must not be DBNull; CBool
                    ' of DBNull throws InvalidCastException.
                    loaded(row("objectname").ToString()) = New ObjectSettings With {
                        .ObjectName = row("objectname").ToString(), .TableName = row("tablename").ToString(),
                        .UniqueIdentifier = row("uniqueidentifier").ToString(), .ConnStringId = row("connstringid").ToString(),
                        .IsCollection = CBool(row("iscollection")), .DefaultChild = row("defaultchild").ToString(),
                        .ParentName = row("parentname").ToString(), .Description = row("description").ToString(),
                        .IconClass = row("iconclass").ToString(), .ImagePath = row("imagepath").ToString(),
                        .LoadProcessName = row("loadprocessname").ToString(), .Offline = CBool(row("offline"))}
                Next
            End Using
            _objects = loaded
        End Sub
    End Class

    ''' <summary>A record or a collection of an object, as the pages and modules see it.</summary>
    Public Interface IEntity
        ''' <summary>
        ''' True for an EntityCollection and false for an EntityObject.
        ''' </summary>
        ReadOnly Property IsCollection As Boolean
        ReadOnly Property Configuration As IObjectSettings
        ReadOnly Property Description As String
        ReadOnly Property Datamanager As DataManager
        Function ParseString(text As String, forSql As Boolean) As String
    End Interface

    ''' <summary>Parent defaults that a related object's records take from the current record.</summary>
    Public Class ObjectRelation
        ''' <summary>
        ''' The name of the related object. ParentDefaults maps each child field to the value that
        ''' EntityObject.RelatedObjects takes from the parent record.
        ''' </summary>
        Public RelatedObject As String
        Public ParentDefaults As New BaseCollection()
    End Class

    Partial Public MustInherit Class EntityBase
        Implements IEntity
        ''' <summary>
        ''' Exposed publicly, and through Token to derived classes; both return the same value.
        ''' </summary>
        Public ReadOnly ConfToken As ConfToken
        ''' <summary>
        ''' Fixed at construction. A later ObjectsConfiguration.Reload creates new ObjectSettings
        ''' but does not update this reference.
        ''' </summary>
        Protected ReadOnly Settings As ObjectSettings
        Private _dm As DataManager
        Private _properties As ObjectPropertyCollection

        ''' <summary>
        ''' The object is looked up once, through Item, so an entity cannot be built for an unknown
        ''' object name.
        ''' </summary>
        Protected Sub New(objectName As String, token As ConfToken)
            ConfToken = token
            Settings = token.ObjectsConfiguration.Item(objectName)
        End Sub

        Protected ReadOnly Property Token As ConfToken
            Get
                Return ConfToken
            End Get
        End Property

        Public MustOverride ReadOnly Property IsCollection As Boolean Implements IEntity.IsCollection

        Public ReadOnly Property Name As String
            Get
                Return Settings.ObjectName
            End Get
        End Property

        Public ReadOnly Property Configuration As IObjectSettings Implements IEntity.Configuration
            Get
                Return Settings
            End Get
        End Property

        Public ReadOnly Property Description As String Implements IEntity.Description
            Get
                Return Settings.Description
            End Get
        End Property

        Public ReadOnly Property ParentName As String
            Get
                Return Settings.ParentName
            End Get
        End Property

        ''' <summary>
        ''' One DataManager per entity, created on first use and reused for reads and writes. Its
        ''' connection string is resolved through the user's ConnectionStrings by the object's
        ''' ConnStringId.
        ''' </summary>
        Public ReadOnly Property Datamanager As DataManager Implements IEntity.Datamanager
            Get
                If _dm Is Nothing Then _dm = New DataManager(Token.UserSecurity.ConnectionStrings(Settings.ConnStringId))
                Return _dm
            End Get
        End Property

        Public ReadOnly Property LastException As Exception
            Get
                Return Datamanager.LastException
            End Get
        End Property

        ''' <summary>The text with the user's {vars} filled in.</summary>
        Public Overridable Function ParseString(text As String, forSql As Boolean) As String Implements IEntity.ParseString
            ' The base version fills only the user's variables. EntityObject overrides it to fill
            ' the record's fields first.
            Return Token.UserSecurity.ParseDefaultVars(text)
        End Function

        ''' <summary>The object (for a collection, its records' object) whose rights and properties count.</summary>
        Protected Overridable ReadOnly Property RecordSettings As ObjectSettings
            Get
                Return Settings
            End Get
        End Property

        ''' <summary>
        ''' Uses the entity's own object, so CanView and CanViewCollection concern the collection
        ''' itself, while CanInsert, CanUpdate and CanDelete use RecordSettings.
        ''' </summary>
        Protected ReadOnly Property Rights As Security.ObjectRights
            Get
                Return Token.UserSecurity.GetObjectRights(Settings.ObjectName)
            End Get
        End Property

        Public ReadOnly Property CanView As Boolean
            Get
                Return Rights.CanView
            End Get
        End Property

        Public ReadOnly Property CanViewCollection As Boolean
            Get
                Return Rights.CanViewCollection
            End Get
        End Property

        Public ReadOnly Property CanInsert As Boolean
            Get
                Return Token.UserSecurity.GetObjectRights(RecordSettings.ObjectName).CanInsert
            End Get
        End Property

        Public ReadOnly Property CanUpdate As Boolean
            Get
                Return Token.UserSecurity.GetObjectRights(RecordSettings.ObjectName).CanUpdate
            End Get
        End Property

        Public ReadOnly Property CanDelete As Boolean
            Get
                Return Token.UserSecurity.GetObjectRights(RecordSettings.ObjectName).CanDelete
            End Get
        End Property

        ''' <summary>The properties, as copies the caller may change, built once for the entity; those the user may not view are hidden.</summary>
        Public Function Properties() As ObjectPropertyCollection
            ' Built once per entity. Later calls return the same instance, so changes a caller
            ' makes to it last for the entity's lifetime.
            If _properties IsNot Nothing Then Return _properties
            Dim result As New ObjectPropertyCollection()
            For Each configured As ObjectProperty In Settings.Properties.Values
                Dim copy As New ObjectProperty()
                ' Copies the shared metadata, so hiding a property for this user leaves
                ' ObjectSettings.Properties unchanged for other entities.
                copy.CloneFrom(configured)
                ' Properties the user may not view are marked hidden rather than removed, so
                ' callers can still find them by name.
                If Not Token.UserSecurity.CanViewProperty(Settings.ObjectName, copy.Name) Then copy.Hide = True
                result.Add(copy)
            Next
            _properties = result
            Return result
        End Function

        ''' <summary>The templates of a type that the object has, by id.</summary>
        Public Function GetBasicTemplateList(type As TemplateType) As BaseCollection
            ' Maps template id to description. Because ReadTemplates orders by isdefault
            ' descending, the default template is added first.
            Dim result As New BaseCollection()
            For Each row As DataRow In ReadTemplates("[objectname] = @ObjectName and [templatetype] = @TemplateType", type.ToString()).Rows
                result(row("templateid").ToString()) = row("description").ToString()
            Next
            Return result
        End Function

        Protected Function ReadTemplates(where As String, Optional value As String = Nothing) As DataTable
            ' Templates are always read on the configuration connection, not on the object's own
            ' connection.
            Using dm As New DataManager(ConnectionStringCollection.ConfigurationId)
                ' The one value is bound as both TemplateType and TemplateId, so either where
                ' clause finds its parameter. Ordering by isdefault descending puts the default
                ' template first, then the rest by templateid.
                Dim rows = dm.DataTable("select * from [templates] where " & where & " order by [isdefault] desc, [templateid]",
                                        New BaseCollection From {{"ObjectName", Settings.ObjectName}, {"TemplateType", value}, {"TemplateId", value}})
                If rows Is Nothing Then Throw New Exceptions.LocalizedException(dm.LastException, "The templates of " & Settings.ObjectName & " could not be read.")
                Return rows
            End Using
        End Function

        ''' <summary>A template of the object by id; an error when it has none of that id.</summary>
        Protected Function ReadTemplate(templateId As String) As Template
            Dim rows = ReadTemplates("[objectname] = @ObjectName and [templateid] = @TemplateId", templateId)
            ' Only the first matching row is used.
            If rows.Rows.Count = 0 Then Throw New Exceptions.LocalizedException("Unknown template " & templateId & ".")
            Return Template.FromRow(rows.Rows(0))
        End Function

        ''' <summary>The object's default template of a type, else the application's default of that type.</summary>
        Protected Function ReadTemplateOfType(type As TemplateType) As Template
            Dim rows = ReadTemplates("[objectname] = @ObjectName and [templatetype] = @TemplateType", type.ToString())
            ' The first row is the object's default template of that type. When the object has
            ' templates of the type but none marked default, the lowest templateid is taken.
            If rows.Rows.Count > 0 Then Return Template.FromRow(rows.Rows(0))
            ' When the object has no template of that type, the application's default is used.
            Return AutoTemplate(type)
        End Function

        ''' <summary>The application's default template of a type, for this object.</summary>
        Protected Function AutoTemplate(type As TemplateType) As Template
            ' The environment's default is copied into a new Template, so the changes callers make
            ' (ObjectName, Data, paging) do not touch the shared default. The id "default" marks
            ' it for GetTemplateType.
            Dim auto = Token.EnvironmentSettings.DefaultTemplates(type)
            Return New Template With {.Id = "default", .ObjectName = Settings.ObjectName, .TemplateType = auto.TemplateType, .Description = auto.Description,
                                      .Header = auto.Header, .Body = auto.Body, .Footer = auto.Footer}
        End Function

        ''' <summary>The where that the entity's own records keep to in its views (a collection's where).</summary>
        Protected Overridable ReadOnly Property OwnWhere As String
            Get
                ' The base entity adds no condition of its own. EntityCollection overrides this
                ' with its ObjectWhere.
                Return Nothing
            End Get
        End Property

        ''' <summary>The query of a view of the object (objectviews); an error for an unknown view.</summary>
        Protected Function ViewSQL(viewName As String) As String
            ' View definitions are read on the configuration connection. The query text comes from
            ' the sqlsentence column.
            Using dm As New DataManager(ConnectionStringCollection.ConfigurationId)
                Dim sql = Convert.ToString(dm.GetValue("select [sqlsentence] from [objectviews] where [objectname] = @ObjectName and [viewname] = @ViewName",
                                                       New BaseCollection From {{"ObjectName", Settings.ObjectName}, {"ViewName", viewName}}))
                ' A missing view and a view with a blank query both raise the same error.
                If Util.IsBlank(sql) Then Throw New Exceptions.LocalizedException("Unknown view " & viewName & ".")
                Return sql
            End Using
        End Function

        ''' <summary>A page of a view of the object (objectviews), filtered and ordered, on the view's or the given connection.</summary>
        Public Function GetDataView(viewName As String, page As Integer, pageSize As Integer, filter As String, orderBy As String, Optional connectionId As String = Nothing, Optional value As String = Nothing) As DataTable
            ' The steps run in order: view query, then the user's {vars} are filled, then OwnWhere
            ' is added, then the caller's filter. Because the filter is added after parsing, any
            ' {vars} in it stay as they are. Example: view "select * from orders", OwnWhere
            ' "status = 1" and filter "total > 10" leave a query holding both conditions.
            Dim sql = SQLUtilities.AddWhere(SQLUtilities.AddWhere(Token.UserSecurity.ParseDefaultVars(ViewSQL(viewName)), OwnWhere, True), filter, True)
            sql = SQLUtilities.addOrderBy(sql, orderBy)
            ' A non-blank connectionId replaces the object's own id. Either id is resolved through
            ' the user's ConnectionStrings.
            Using dm As New DataManager(Token.UserSecurity.ConnectionStrings(If(Util.IsBlank(connectionId), Settings.ConnStringId, connectionId)))
                ' The DataManager pages the result. On failure its LastException is rethrown as it
                ' is.
                Dim result = dm.DataTable(sql, page, pageSize, Nothing)
                If result Is Nothing Then Throw dm.LastException
                Return result
            End Using
        End Function

        ''' <summary>The toolbar as this user may use it here: buttons that create, edit or delete only with
        ''' that right, and the record's {fields} filled into the buttons' values.</summary>
        Public Function GetToolBar(toolbar As ModuleToolbar, Optional defaults As KeyValuePairs() = Nothing) As ModuleToolbar
            ' No toolbar in gives no toolbar out.
            If toolbar Is Nothing Then Return Nothing
            Dim result As New ModuleToolbar(toolbar.ToolbarId)
            For Each button In toolbar.Values
                ' Only create, edit and delete buttons are checked against rights, and those come
                ' from RecordSettings, so a collection uses its child's rights. All other buttons
                ' are kept.
                If button.TypeId = ToolbarToken.Create AndAlso Not CanInsert Then Continue For
                If button.TypeId = ToolbarToken.Edit AndAlso Not CanUpdate Then Continue For
                If button.TypeId = ToolbarToken.Delete AndAlso Not CanDelete Then Continue For
                ' The button is copied before its Values are changed, so the toolbar passed in
                ' stays unchanged.
                Dim copy = DirectCast(button.MemberwiseCopy(), ToolBarButton)
                ' Values are filled twice: first by this entity's ParseString (record fields, then
                ' user vars), then with the defaults pairs. Example: "id={id}" on a record whose
                ' id is 7 becomes "id=7".
                copy.Values = Util.ParseString(ParseString(copy.Values, False), Util.KeyValuePairsToCollection(defaults), False)
                result.Add(copy.Id, copy)
            Next
            Return result
        End Function
    End Class

    ''' <summary>One record of an object, read by its where; new when the where is blank or finds none.</summary>
    Partial Public Class EntityObject
        Inherits EntityBase

        ''' <summary>
        ''' The SQL condition that found the record. It stays as given and is written to the view
        ''' log.
        ''' </summary>
        Public ReadOnly ObjectWhere As String
        ''' <summary>
        ''' The row read from the database, or Nothing for a new record. IsNew is based on it, and
        ''' KeyWhere takes key values from it.
        ''' </summary>
        Public ReadOnly Data As DataRow
        ''' <summary>
        ''' _values holds the current value of each column by name. _changed holds the names set
        ''' through Item, which Insert, Update and BasicProperties(onlyChanged) use.
        ''' </summary>
        Private ReadOnly _values As New BaseCollection()
        Private ReadOnly _changed As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        Public Sub New(objectName As String, token As ConfToken)
            Me.New(objectName, Nothing, token)
        End Sub

        Public Sub New(objectName As String, objectWhere As String, token As ConfToken)
            MyBase.New(objectName, token)
            Me.ObjectWhere = objectWhere
            ' A blank where skips the read, so the record is new.
            If Not Util.IsBlank(objectWhere) Then
                ' Selects every column of the table under the where. When several rows match, only
                ' the first one is kept.
                Dim rows = Datamanager.DataTable(SQLUtilities.AddWhere("select * from [" & Settings.TableName & "]", objectWhere, True))
                If rows Is Nothing Then Throw New Exceptions.LocalizedException(Datamanager.LastException, "The record could not be read.")
                If rows.Rows.Count > 0 Then
                    Data = rows.Rows(0)
                    For Each column As DataColumn In rows.Columns
                        _values(column.ColumnName) = Data(column)
                    Next
                End If
            End If
            ' For a new record, every non-detached property gets its default, or DBNull when the
            ' default is blank. Defaults go into _values only, not _changed, so Insert writes a
            ' default only after it is set through Item.
            If Data Is Nothing Then
                For Each prop As ObjectProperty In Settings.Properties.Values
                    ' Data is still Nothing here, so ParseDefaultValues fills only the user's
                    ' variables, not record fields.
                    If Not prop.DetachedFromDB Then _values(prop.Name) = If(Util.IsBlank(prop.DefaultValue), DBNull.Value, ParseDefaultValues(prop.DefaultValue))
                Next
            End If
        End Sub

        Public Overrides ReadOnly Property IsCollection As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' True both when the where was blank and when it found no row.
        ''' </summary>
        Public ReadOnly Property IsNew As Boolean
            Get
                Return Data Is Nothing
            End Get
        End Property

        ''' <summary>A value of the record by column name.</summary>
        Default Public Property Item(name As String) As Object
            Get
                ' Reading a name the record does not hold throws, naming the property and the
                ' object.
                Dim value As Object = Nothing
                If Not _values.TryGetValue(name, value) Then Throw New Exceptions.LocalizedException("Unknown property " & name & " of " & Settings.ObjectName & ".")
                Return value
            End Get
            Set(value As Object)
                ' Any name can be set, even one that is not a column. Changed() later keeps only
                ' known, non-detached properties for writing.
                _values(name) = value
                _changed.Add(name)
            End Set
        End Property

        ''' <summary>The key columns with the record's values.</summary>
        Public ReadOnly Property KeyCollection As BaseCollection
            Get
                ' Lists the key columns in primary-key order. A key without a value in _values
                ' maps to Nothing.
                Dim result As New BaseCollection()
                For Each key In Settings.Keys.Keys
                    result(key) = If(_values.ContainsKey(key), _values(key), Nothing)
                Next
                Return result
            End Get
        End Property

        ''' <summary>The text with the record's {fields} (as SQL literals when forSql) and the user's vars filled in.</summary>
        Public Overrides Function ParseString(text As String, forSql As Boolean) As String
            ' A Nothing text is returned as Nothing.
            If text Is Nothing Then Return Nothing
            ' Replaces each {column} with its value. With forSql, the value is formatted by
            ' SQLUtilities.FormatField according to its type, with null and DBNull treated as
            ' String. Otherwise it is written with the invariant culture, so 1.5 stays "1.5" and
            ' null becomes "".
            For Each pair In _values
                Dim value = pair.Value
                Dim shown = If(forSql, SQLUtilities.FormatField(If(value Is Nothing OrElse IsDBNull(value), GetType(String), value.GetType()), value),
                               If(value Is Nothing OrElse IsDBNull(value), String.Empty, Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)))
                text = Util.FormatedReplace(text, "{" & pair.Key & "}", shown, Nothing)
            Next
            ' Record fields are filled before the user's variables, so a {name} that is both a
            ' column and a variable gets the record's value.
            Return MyBase.ParseString(text, forSql)
        End Function

        ''' <summary>The value of a "{field}" text itself; any other text parsed as ParseString does.</summary>
        Public Function ParseValue(text As String) As Object
            Dim name = If(text, "").Trim()
            ' Surrounding spaces are trimmed first. A text of exactly "{column}" returns the raw
            ' value, e.g. a Decimal 12.5, instead of text; Trim removes every leading and trailing
            ' brace.
            If name.StartsWith("{") AndAlso name.EndsWith("}") AndAlso _values.ContainsKey(name.Trim("{"c, "}"c)) Then Return _values(name.Trim("{"c, "}"c))
            Return ParseString(text, False)
        End Function

        ''' <summary>A default value as the record takes it: "now" and "today" are the time, {vars} are filled in.</summary>
        Public Function ParseDefaultValues(defaultValue As String) As Object
            ' The comparison is trimmed and ignores case, so "NOW" and "datetime" give the current
            ' time, and "today" gives today at midnight. Any other text goes on to variable
            ' parsing.
            Select Case If(defaultValue, "").Trim().ToLower()
                Case "now", "datetime"
                    Return Date.Now
                Case "today"
                    Return Date.Today
            End Select
            Dim result = Token.UserSecurity.ParseDefaultVars(defaultValue)
            ' On a new record there are no fields to fill, so only the user's variables are used.
            ' On a loaded record, the record's {fields} are filled as well.
            Return If(Data Is Nothing, result, ParseString(result, False))
        End Function

        ''' <summary>The record's values as a form shows them.</summary>
        Public Function BasicProperties(prefix As String, onlyChanged As Boolean) As Dictionary(Of String, BasicProperty)
            ' The prefix goes in front of each name, e.g. prefix "f_" turns "city" into "f_city".
            ' Text holds the raw value, the same as Value.
            Dim result As New Dictionary(Of String, BasicProperty)(StringComparer.OrdinalIgnoreCase)
            For Each pair In _values
                ' With onlyChanged, only names set through Item are listed, including names that
                ' are not columns.
                If onlyChanged AndAlso Not _changed.Contains(pair.Key) Then Continue For
                result(prefix & pair.Key) = New BasicProperty With {.Name = prefix & pair.Key, .Value = pair.Value, .Text = pair.Value}
            Next
            Return result
        End Function

        ''' <summary>
        ''' Changes the template passed in: it stamps the object name and attaches all of the
        ''' record's values.
        ''' </summary>
        Private Function WithData(template As Template) As Template
            template.ObjectName = Settings.ObjectName
            template.Data = BasicProperties("", False)
            Return template
        End Function

        Public Function GetTemplate(templateId As String) As Template
            Return WithData(ReadTemplate(templateId))
        End Function

        Public Function GetTemplateType(type As TemplateType) As Template
            Return WithData(ReadTemplateOfType(type))
        End Function

        Public Function GetDefaultTemplate(type As TemplateType) As Template
            Return WithData(AutoTemplate(type))
        End Function

        ''' <summary>A value of the record by column name (as Item).</summary>
        Public Property Field(name As String) As Object
            Get
                Return Item(name)
            End Get
            Set(value As Object)
                Item(name) = value
            End Set
        End Property

        Public ReadOnly Property TableName As String
            Get
                Return Settings.TableName
            End Get
        End Property

        ''' <summary>The columns of the table that were set, and the where of the record by its keys (as parameters).</summary>
        Private Function Changed() As List(Of String)
            ' Keeps the names that were set and that are non-detached properties. Insert and
            ' Update build their column list and their parameters from this one list, so the two
            ' always line up.
            Return _changed.Where(Function(c) Settings.Properties.Contains(c) AndAlso Not Settings.Properties(c).DetachedFromDB).ToList()
        End Function

        Private Function KeyWhere(args As BaseCollection) As String
            ' Without a primary key, Update and Delete throw instead of returning False.
            If Settings.Keys.Count = 0 Then Throw New Exceptions.LocalizedException("The table of " & Settings.ObjectName & " has no key.")
            Return String.Join(" and ", Settings.Keys.Keys.Select(Function(k, i)
                                                                       ' A loaded record takes its key values from Data, so
                                                                       ' the stored row is still found after a key column
                                                                       ' has been changed in _values. Example: key id with
                                                                       ' stored value 7 gives "[id] = @k0" with k0 = 7.
                                                                       args("k" & i) = If(Data Is Nothing, _values(k), Data(k))
                                                                       Return "[" & k & "] = @k" & i
                                                                   End Function))
        End Function

        ''' <summary>Runs a write on the record's connection, or on the one given (in its transaction); reloads
        ''' the configuration when asked (after the last of several writes into metadata tables). A key that the
        ''' database generates is read back in the same command, so on the same connection.</summary>
        Private Function Write(sql As String, args As BaseCollection, reloadConfiguration As Boolean, dm As DataManager, Optional generatedKey As FieldSettings = Nothing) As Boolean
            Dim ok As Boolean
            ' Without a generated key, success is whatever Execute returns.
            If generatedKey Is Nothing Then
                ok = If(dm, Datamanager).Execute(sql, args)
            Else
                ' LAST_INSERT_ID() runs in the same command, so it reads the key from the same
                ' connection as the insert. A Nothing result counts as failure. The key is
                ' converted to the key's FieldType and stored in _values, but Data stays Nothing.
                Dim id = If(dm, Datamanager).GetValue(sql & "; select LAST_INSERT_ID()", args)
                ok = id IsNot Nothing
                If ok Then _values(generatedKey.Name) = Convert.ChangeType(id, generatedKey.FieldType)
            End If
            ' The whole configuration is reloaded only after a successful write, and only when
            ' asked.
            If ok AndAlso reloadConfiguration Then Token.ObjectsConfiguration.Reload()
            Return ok
        End Function

        ''' <summary>Inserts the values set on a new record. False with LastException on an error.</summary>
        Public Function Insert(Optional reloadConfiguration As Boolean = False, Optional dm As DataManager = Nothing, Optional processName As String = Nothing) As Boolean
            ' Only set, known, non-detached columns are written. Example: after setting name and
            ' city, this runs "insert into [t] ([name], [city]) values (@p0, @p1)".
            Dim columns = Changed()
            Dim args As New BaseCollection()
            For i = 0 To columns.Count - 1
                args("p" & i) = _values(columns(i))
            Next
            ' The generated key to read back is the first identity key whose value is blank. When
            ' the caller has set the id, no read-back happens.
            Return Write("insert into [" & Settings.TableName & "] (" & String.Join(", ", columns.Select(Function(c) "[" & c & "]")) & ") values (" &
                         String.Join(", ", columns.Select(Function(c, i) "@p" & i)) & ")", args, reloadConfiguration, dm,
                         Settings.Keys.Values.FirstOrDefault(Function(k) k.IsIdentity AndAlso Util.IsBlank(_values(k.Name))))
        End Function

        ''' <summary>Writes the values set on the record, found by its keys. False with LastException on an error.</summary>
        Public Function Update(Optional reloadConfiguration As Boolean = False, Optional dm As DataManager = Nothing, Optional processName As String = Nothing) As Boolean
            Dim columns = Changed()
            ' With nothing set, Update succeeds without touching the database.
            If columns.Count = 0 Then Return True
            Dim args As New BaseCollection()
            ' Values use the parameters p0, p1 and so on, and KeyWhere adds k0, k1 and so on to
            ' the same args, so the names never clash.
            Dim sets = String.Join(", ", columns.Select(Function(c, i)
                                                            args("p" & i) = _values(c)
                                                            Return "[" & c & "] = @p" & i
                                                        End Function))
            Return Write("update [" & Settings.TableName & "] set " & sets & " where " & KeyWhere(args), args, reloadConfiguration, dm)
        End Function

        ''' <summary>Deletes the record, found by its keys. False with LastException on an error.</summary>
        Public Function Delete(Optional reloadConfiguration As Boolean = False, Optional dm As DataManager = Nothing, Optional processName As String = Nothing) As Boolean
            ' Finds the row by Data's key values on a loaded record, or by _values on a new one.
            Dim args As New BaseCollection()
            Return Write("delete from [" & Settings.TableName & "] where " & KeyWhere(args), args, reloadConfiguration, dm)
        End Function

        ''' <summary>Writes to the view log that the user opened this record.</summary>
        Public Sub LogView()
            ' The entry is written on the configuration connection, with the object's name and the
            ' where that found the record.
            Using dm As New DataManager(ConnectionStringCollection.ConfigurationId)
                dm.Execute("insert into [viewlog] ([userid], [objectname], [objectwhere]) values (@UserId, @ObjectName, @ObjectWhere)",
                           New BaseCollection From {{"ObjectName", Settings.ObjectName}, {"ObjectWhere", ObjectWhere}})
            End Using
        End Sub

        ''' <summary>The objects related to this one, each with the defaults its records take from this record.</summary>
        Public Function RelatedObjects() As Dictionary(Of String, ObjectRelation)
            ' Keyed by related object, ignoring case. Several rows for the same object add several
            ' defaults to one relation.
            Dim result As New Dictionary(Of String, ObjectRelation)(StringComparer.OrdinalIgnoreCase)
            Using dm As New DataManager(ConnectionStringCollection.ConfigurationId)
                For Each row As DataRow In dm.DataTable("select [relatedobject], [parentfield], [childfield] from [objectrelations] where [objectname] = @ObjectName",
                                                        New BaseCollection From {{"ObjectName", Settings.ObjectName}}).Rows
                    Dim name = row("relatedobject").ToString()
                    If Not result.ContainsKey(name) Then result(name) = New ObjectRelation With {.RelatedObject = name}
                    ' Defaults are filled only for a loaded record, from the stored row rather
                    ' than from changed values. Example: parentfield id, childfield customerid and
                    ' id 7 give ParentDefaults("customerid") = 7.
                    If Data IsNot Nothing Then result(name).ParentDefaults(row("childfield").ToString()) = Data(row("parentfield").ToString())
                Next
            End Using
            Return result
        End Function
    End Class

    ''' <summary>The records of a collection object; its records are of its default child.</summary>
    Partial Public Class EntityCollection
        Inherits EntityBase
        Implements IEnumerable(Of EntityObject)

        ''' <summary>
        ''' The collection's own condition. RecordsSQL adds it, and OwnWhere returns it for
        ''' GetDataView.
        ''' </summary>
        Public ReadOnly ObjectWhere As String

        ''' <summary>The records, each read as a record of the default child by its unique identifier.</summary>
        Public Function GetEnumerator() As IEnumerator(Of EntityObject) Implements IEnumerable(Of EntityObject).GetEnumerator
            ' Each enumeration runs the collection query again. Every row is then read once more
            ' as its own EntityObject, so n rows cost n+1 queries.
            Dim key = ChildConfiguration.UniqueIdentifier
            Dim rows = Datamanager.DataTable(RecordsSQL(Nothing, Nothing))
            If rows Is Nothing Then Throw New Exceptions.LocalizedException(Datamanager.LastException, "The records of " & Settings.ObjectName & " could not be read.")
            ' Each record's where is "[key] = literal", built by FormatField from the value's
            ' type. Select is lazy, so each record is read only when the enumeration reaches it.
            Return rows.Rows.Cast(Of DataRow)().Select(Function(r) New EntityObject(ChildConfiguration.ObjectName,
                "[" & key & "] = " & SQLUtilities.FormatField(r(key).GetType(), r(key)), Token)).GetEnumerator()
        End Function

        ''' <summary>
        ''' The non-generic enumerator delegates to the generic one.
        ''' </summary>
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

        Public Sub New(objectName As String, objectWhere As String, token As ConfToken)
            MyBase.New(objectName, token)
            Me.ObjectWhere = objectWhere
        End Sub

        Public Overrides ReadOnly Property IsCollection As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Looked up on every call. A blank or unknown DefaultChild throws.
        ''' </summary>
        Public ReadOnly Property ChildConfiguration As ObjectSettings
            Get
                Return Token.ObjectsConfiguration.Item(Settings.DefaultChild)
            End Get
        End Property

        ''' <summary>
        ''' Rights for insert, update and delete, and thus toolbar buttons, follow the child object.
        ''' </summary>
        Protected Overrides ReadOnly Property RecordSettings As ObjectSettings
            Get
                Return ChildConfiguration
            End Get
        End Property

        ''' <summary>
        ''' Restricts GetDataView to the collection's records.
        ''' </summary>
        Protected Overrides ReadOnly Property OwnWhere As String
            Get
                Return ObjectWhere
            End Get
        End Property

        ''' <summary>The views of the object, by name.</summary>
        Public Function GetBasicViewList() As BaseCollection
            ' Maps view name to description, ordered by name.
            Dim result As New BaseCollection()
            Using dm As New DataManager(ConnectionStringCollection.ConfigurationId)
                For Each row As DataRow In dm.DataTable("select [viewname], [description] from [objectviews] where [objectname] = @ObjectName order by [viewname]",
                                                        New BaseCollection From {{"ObjectName", Settings.ObjectName}}).Rows
                    result(row("viewname").ToString()) = row("description").ToString()
                Next
            End Using
            Return result
        End Function

        ''' <summary>The query of the collection's records: its where, the additional where, the user's visibility filter.</summary>
        Private Function RecordsSQL(additionalWhere As String, viewId As String) As String
            ' A view's query replaces the plain table select. Only this base query has its {vars}
            ' filled; ObjectWhere and additionalWhere are added afterwards as they are. The user's
            ' visibility filter for the child object is always added last.
            Dim sql = If(Util.IsBlank(viewId), "select * from [" & Settings.TableName & "]", ViewSQL(viewId))
            sql = SQLUtilities.AddWhere(Token.UserSecurity.ParseDefaultVars(sql), ObjectWhere, True)
            sql = SQLUtilities.AddWhere(sql, additionalWhere, True)
            Return SQLUtilities.AddWhere(sql, Token.UserSecurity.GetCollectionVisibleFilter(ChildConfiguration.ObjectName), True)
        End Function

        ''' <summary>Fills a template with a page of the records, in the order asked (groups first) and their count.</summary>
        Private Function WithData(template As Template, page As Integer, pageSize As Integer, additionalWhere As String, orderInfo As List(Of PropertyOrder),
                                  viewId As String, noData As Boolean, groupsInfo As Dictionary(Of String, TemplateGroup)) As Template
            template.ObjectName = Settings.ObjectName
            ' A page size of zero or less keeps the template's own size.
            If pageSize > 0 Then template.PageSize = pageSize
            template.Page = page
            If groupsInfo IsNot Nothing Then template.GroupList = groupsInfo
            ' A viewId passed in takes precedence over the template's own ViewId.
            Dim sql = RecordsSQL(additionalWhere, If(Util.IsBlank(viewId), template.ViewId, viewId))
            Dim order As New List(Of String)
            ' Group columns come first, in GroupList order, then the requested orders. Orders for
            ' unknown property names are dropped. "]" is removed so that a name cannot close the
            ' bracket. Example: group region ascending and order amount descending give "[region]
            ' ASC, [amount] DESC".
            For Each group In template.GroupList.Values.Where(Function(g) Not Util.IsBlank(g.GroupBy))
                order.Add("[" & group.GroupBy.Replace("]", "") & "]" & If(group.Asc, " ASC", " DESC"))
            Next
            If orderInfo IsNot Nothing Then
                For Each o In orderInfo.Where(Function(x) Settings.Properties.Contains(x.PropertyName))
                    order.Add("[" & o.PropertyName.Replace("]", "") & "]" & If(o.Asc, " ASC", " DESC"))
                Next
            End If
            ' With no groups and no orders, an empty order text is passed.
            sql = SQLUtilities.addOrderBy(sql, String.Join(", ", order))
            ' The final query, with ordering, is kept in the template in encrypted form.
            template.TableSQL = New Encryption().Encrypt(sql)
            ' With noData, the template carries the query but no rows, no columns and no count.
            If Not noData Then
                Dim rows = Datamanager.DataTable(sql, page, template.PageSize, Nothing)
                If rows Is Nothing Then Throw New Exceptions.LocalizedException(Datamanager.LastException, "The records of " & Settings.ObjectName & " could not be read.")
                template.TableData = SQLUtilities.DataTableToList(rows)
                template.TableColumns = Utilities.ColumnUtils.TranslateColumnNames(Settings.ObjectName, rows, Token)
                ' The total count comes from a separate call over the same query.
                template.RecordCount = Datamanager.RecordCount(sql, Nothing)
            End If
            Return template
        End Function

        Public Function GetTemplate(templateId As String, noData As Boolean, page As Integer, pageSize As Integer, additionalWhere As String,
                                    orderInfo As List(Of PropertyOrder), groupsInfo As Dictionary(Of String, TemplateGroup)) As Template
            ' Passes no view id, so the template's own ViewId is used.
            Return WithData(ReadTemplate(templateId), page, pageSize, additionalWhere, orderInfo, Nothing, noData, groupsInfo)
        End Function

        ''' <summary>The collection's template of a type (the application's default one when it has none), with a page of records.</summary>
        Public Function GetTemplateType(type As TemplateType, page As Integer, pageSize As Integer, additionalWhere As String, orderInfo As List(Of PropertyOrder),
                                        viewId As String, noData As Boolean, groupsInfo As Dictionary(Of String, TemplateGroup)) As Template
            Dim template = ReadTemplateOfType(type)
            ' Set only for a grid whose id is "default", which is the fallback from AutoTemplate.
            template.IsDefaultGrid = type = TemplateType.Grid AndAlso template.Id = "default"
            Return WithData(template, page, pageSize, additionalWhere, orderInfo, viewId, noData, groupsInfo)
        End Function

        ''' <summary>The grid in which the records are edited in place: the application's default grid, with a page of records.</summary>
        Public Function GetDefaultEditListTemplate(page As Integer, pageSize As Integer, additionalWhere As String, orderInfo As List(Of PropertyOrder), viewId As String) As Template
            ' Always uses the application's default grid and ignores any grid templates the object
            ' has.
            Dim template = AutoTemplate(TemplateType.Grid)
            template.IsDefaultGrid = True
            Return WithData(template, page, pageSize, additionalWhere, orderInfo, viewId, False, Nothing)
        End Function

        ''' <summary>The query of the records' unique identifiers.</summary>
        Public Function GetIdentifierSQL() As String
            ' Swaps the select list for the child's unique identifier column. Every occurrence of
            ' "select * from" is replaced; RecordsSQL without a view starts with that text.
            Return RecordsSQL(Nothing, Nothing).Replace("select * from", "select [" & ChildConfiguration.UniqueIdentifier.Replace("]", "") & "] from")
        End Function
    End Class
End Namespace
