Imports Newtonsoft.Json
Imports OBRIVIA.Configuration.Tokens
Imports OBRIVIA.Data
Imports OBRIVIA.Exceptions
Imports OBRIVIA.Objects
Imports OBRIVIA.Objects.Settings
Imports OBRIVIA.Security
Imports OBRIVIA.Utilities.Cryptography
Imports OBRIVIA.Utilities.General
Imports OBRIVIA.Utilities.SQL

Namespace OBRIVIA.Environment
    Partial Public Class ModuleDefinition
        Private _boardOptions As BaseCollection

        ''' <summary>A column of the module's row of moduleboards; blank when it has none. Read once when first asked.</summary>
        Private Function BoardOption(name As String) As String
            If _boardOptions Is Nothing Then
                Using dm As New DataManager(ConnectionStringCollection.ConfigurationId)
                    Dim rows = dm.DataTable("select * from [moduleboards] where [modulename] = @ModuleName", New BaseCollection From {{"ModuleName", ModuleName}})
                    If rows Is Nothing Then Throw New LocalizedException(dm.LastException, "The boards of module " & ModuleName & " could not be read.")
                    _boardOptions = New BaseCollection()
                    For Each column As DataColumn In rows.Columns
                        If rows.Rows.Count > 0 Then _boardOptions(column.ColumnName) = rows.Rows(0)(column).ToString()
                    Next
                End Using
            End If
            Return If(_boardOptions.ContainsKey(name), CStr(_boardOptions(name)), String.Empty)
        End Function

        ''' <summary>The kanban setting (kanbansettings) of a board module.</summary>
        Public ReadOnly Property KanbanSettingsName As String
            Get
                Return BoardOption("kanbansettingsname")
            End Get
        End Property

        ''' <summary>The timeline setting (timelinesettings) of a timeline module.</summary>
        Public ReadOnly Property TimelineSettingName As String
            Get
                Return BoardOption("timelinesettingname")
            End Get
        End Property

        Public ReadOnly Property IconClass As String
            Get
                Return BoardOption("iconclass")
            End Get
        End Property
    End Class

    ''' <summary>Names of the kanban boards: the object and filter of a board module that stand for the caller's
    ''' (as lower case), the mark of a {field}, the separator of the cards' order and the procedures of the settings.</summary>
    Public NotInheritable Class Constants
        Public Const BaseObjectPlaceHolder As String = "@object"
        Public Const BaseWherePlaceHolder As String = "@where"
        Public Const ParseStartPattern As String = "{"
        Public Const FieldsSeparator As String = ", "
        Public Shared ReadOnly SysDB As String = ConnectionStringCollection.ConfigurationId
        Public Const GETKANBANSETTING As String = "spGetKanbanSetting"
        Public Const GETKANBANSETTINGSORDER As String = "spGetKanbanSettingOrders"
    End Class

    ''' <summary>A master table (mastertables) as one user keeps it: its columns (mastertablecolumns), its rows, and
    ''' their insert, update and delete as far as the table allows.</summary>
    Public Class MasterTable
        <Serializable()>
        Public Class MasterTableColumn
            Public Name, Label As String
            Public IsKey, IsIdentity, IsReadOnly, Required As Boolean
        End Class

        <Serializable()>
        Public Class MasterTableSettings
            Public TableName, Title As String
            Public CanInsert, CanUpdate, CanDelete As Boolean
            Public Columns As New List(Of MasterTableColumn)
        End Class

        <Serializable()>
        Public Class MasterTableProperty
            Public name As String
            Public value As Object
        End Class

        ''' <summary>Values by column name (without regard to case).</summary>
        <Serializable()>
        Public Class MasterTableProperties
            Inherits NamedCollection(Of MasterTableProperty)
        End Class

        Private ReadOnly _settings As New MasterTableSettings()
        Private ReadOnly _connId, _orderBy As String

        ''' <summary>The master table of that name; an error when there is none or the user's profile lacks its security element.</summary>
        Public Sub New(tableName As String, userSecurity As UserSecurity)
            Using dm As New DataManager(ConnectionStringCollection.ConfigurationId)
                Dim args As New BaseCollection From {{"TableName", tableName}}
                Dim rows = dm.DataTable("select * from [mastertables] where [tablename] = @TableName", args)
                If rows Is Nothing Then Throw New LocalizedException(dm.LastException, "The master table " & tableName & " could not be read.")
                If rows.Rows.Count = 0 Then Throw New LocalizedException("Unknown master table " & tableName & ".")
                Dim row = rows.Rows(0), seId = row("seid").ToString()
                If seId <> String.Empty AndAlso Not userSecurity.IsAdministrator AndAlso Not userSecurity.Profile.SeIds.Contains(seId) Then
                    Throw New LocalizedException("The master table " & tableName & " is not for this user.", LocalizedException.SeverityTypes.Warning)
                End If
                With _settings
                    .TableName = row("tablename").ToString() : .Title = row("title").ToString()
                    .CanInsert = CBool(row("caninsert")) : .CanUpdate = CBool(row("canupdate")) : .CanDelete = CBool(row("candelete"))
                End With
                _connId = row("connstringid").ToString() : _orderBy = row("orderby").ToString()
                For Each c As DataRow In dm.DataTable("select * from [mastertablecolumns] where [tablename] = @TableName order by [ordering], [columnname]", args).Rows
                    _settings.Columns.Add(New MasterTableColumn With {.Name = c("columnname").ToString(), .Label = c("label").ToString(), .IsKey = CBool(c("iskey")),
                                                                      .IsIdentity = CBool(c("isidentity")), .IsReadOnly = CBool(c("isreadonly")), .Required = CBool(c("required"))})
                Next
            End Using
        End Sub

        Public Function GetSettings() As MasterTableSettings
            Return _settings
        End Function

        Private Shared Function Quote(name As String) As String
            Return "[" & name.Replace("]", "") & "]"
        End Function

        Private Function SelectSQL() As String
            Return "select " & String.Join(", ", _settings.Columns.Select(Function(c) Quote(c.Name))) & " from " & Quote(_settings.TableName)
        End Function

        ''' <summary>The rows: the configured columns, in the table's order.</summary>
        Public Function GetData() As List(Of BaseCollection)
            Using dm As New DataManager(_connId)
                Dim rows = dm.DataTable(SelectSQL() & If(_orderBy = String.Empty, "", " order by " & Quote(_orderBy)))
                If rows Is Nothing Then Throw New LocalizedException(dm.LastException, "The rows of " & _settings.Title & " could not be read.")
                Return SQLUtilities.DataTableToList(rows)
            End Using
        End Function

        Private Sub Require(allowed As Boolean, action As String)
            If Not allowed Then Throw New LocalizedException("The rows of " & _settings.Title & " cannot be " & action & ".", LocalizedException.SeverityTypes.Warning)
        End Sub

        ''' <summary>The where of one row: every key column must have a value.</summary>
        Private Function KeyWhere(keys As MasterTableProperties, args As BaseCollection) As String
            Dim parts As New List(Of String)
            For Each c In _settings.Columns.Where(Function(x) x.IsKey)
                If Not keys.ContainsKey(c.Name) OrElse Util.IsBlank(keys(c.Name).value) Then Throw New LocalizedException("The key " & c.Label & " is missing.")
                args("k" & parts.Count) = keys(c.Name).value
                parts.Add(Quote(c.Name) & " = @k" & parts.Count)
            Next
            Return String.Join(" and ", parts)
        End Function

        ''' <summary>The columns that the values write (as @p0...): unknown columns are an error; read-only and identity
        ''' columns, and on an update the keys, are not written; a required column written must have a value.</summary>
        Private Function Writable(values As MasterTableProperties, args As BaseCollection, forInsert As Boolean) As List(Of String)
            Dim names As New List(Of String)
            For Each pair In values
                Dim c = _settings.Columns.FirstOrDefault(Function(x) String.Equals(x.Name, pair.Key, StringComparison.OrdinalIgnoreCase))
                If c Is Nothing Then Throw New LocalizedException("Unknown column " & pair.Key & " of " & _settings.Title & ".")
                If c.IsReadOnly OrElse c.IsIdentity OrElse (c.IsKey AndAlso Not forInsert) Then Continue For
                If c.Required AndAlso Util.IsBlank(pair.Value.value) Then Throw New LocalizedException("The column " & c.Label & " is required.")
                args("p" & names.Count) = pair.Value.value
                names.Add(c.Name)
            Next
            For Each c In _settings.Columns.Where(Function(x) forInsert AndAlso x.Required AndAlso Not x.IsIdentity AndAlso Not names.Contains(x.Name))
                Throw New LocalizedException("The column " & c.Label & " is required.")
            Next
            If names.Count = 0 Then Throw New LocalizedException("There is nothing to write.")
            Return names
        End Function

        ''' <summary>Fills response with the row that the keys find; an error when there is none.</summary>
        Private Sub ReadRow(dm As DataManager, keys As MasterTableProperties, response As BaseCollection)
            Dim args As New BaseCollection()
            Dim rows = dm.DataTable(SelectSQL() & " where " & KeyWhere(keys, args), args)
            If rows Is Nothing Then Throw New LocalizedException(dm.LastException, "The row could not be read.")
            If rows.Rows.Count = 0 Then Throw New LocalizedException("The row was not found.")
            For Each pair In SQLUtilities.DataTableToList(rows)(0)
                response(pair.Key) = pair.Value
            Next
        End Sub

        ''' <summary>Inserts a row and fills response with it as stored (an identity key as the database gave it).</summary>
        Public Function Insert(values As MasterTableProperties, response As BaseCollection) As Boolean
            Require(_settings.CanInsert, "inserted")
            Dim args As New BaseCollection()
            Dim names = Writable(values, args, True)
            Using dm As New DataManager(_connId)
                dm.BeginTrans() ' one connection, for the identity that the insert gave
                If Not dm.Execute("insert into " & Quote(_settings.TableName) & " (" & String.Join(", ", names.Select(AddressOf Quote)) & ") values (" &
                                  String.Join(", ", names.Select(Function(n, i) "@p" & i)) & ")", args) Then
                    Throw New LocalizedException(dm.LastException, "The row could not be inserted.")
                End If
                Dim keys As New MasterTableProperties()
                For Each c In _settings.Columns.Where(Function(x) x.IsKey)
                    keys(c.Name) = New MasterTableProperty With {.name = c.Name, .value = If(c.IsIdentity, dm.GetValue("select LAST_INSERT_ID()"), values(c.Name).value)}
                Next
                ReadRow(dm, keys, response)
                dm.CommitTrans()
            End Using
            Return True
        End Function

        ''' <summary>Writes the values to the row that the keys find and fills response with it as stored.</summary>
        Public Function Update(keys As MasterTableProperties, values As MasterTableProperties, response As BaseCollection) As Boolean
            Require(_settings.CanUpdate, "updated")
            Dim args As New BaseCollection()
            Dim names = Writable(values, args, False)
            Using dm As New DataManager(_connId)
                If Not dm.Execute("update " & Quote(_settings.TableName) & " set " & String.Join(", ", names.Select(Function(n, i) Quote(n) & " = @p" & i)) &
                                  " where " & KeyWhere(keys, args), args) Then
                    Throw New LocalizedException(dm.LastException, "The row could not be updated.")
                End If
                ReadRow(dm, keys, response)
            End Using
            Return True
        End Function

        ''' <summary>Deletes the row that the keys find; False when there is none.</summary>
        Public Function Delete(keys As MasterTableProperties) As Boolean
            Require(_settings.CanDelete, "deleted")
            Dim args As New BaseCollection()
            Dim where = KeyWhere(keys, args)
            Using dm As New DataManager(_connId)
                If CInt(dm.GetValue("select count(*) from " & Quote(_settings.TableName) & " where " & where, args)) = 0 Then Return False
                If Not dm.Execute("delete from " & Quote(_settings.TableName) & " where " & where, args) Then Throw New LocalizedException(dm.LastException, "The row could not be deleted.")
            End Using
            Return True
        End Function
    End Class
End Namespace

Namespace OBRIVIA.Environment.UIObjects
    ''' <summary>Names of the timelines' settings: the procedure that reads one and its columns.</summary>
    Public NotInheritable Class TIMELINES
        Public Const C_SP_GET_TIMELINESETTING As String = "spGetTimelineSetting"
        Public Const C_FLD_TIMELINE_SETTINGNAME As String = "TimelineSettingName"
        Public Const C_FLD_TIMELINE_SETTINGDESCRIP As String = "TimelineSettingDescrip"
        Public Const C_FLD_TIMELINE_ADVANCED As String = "Advanced"
        Public Const C_FLD_TIMELINE_EDITABLE As String = "Editable"
        Public Const C_FLD_TIMELINE_EVENTPAGETYPEID As String = "EventPageTypeId"
        Public Const C_FLD_TIMELINE_WITHGROUPS As String = "WithGroups"
        Public Const C_FLD_TIMELINE_SHOWITEMSWITHOUTGROUP As String = "ShowItemsWithoutGroup"
        Public Const C_FLD_TIMELINE_TITLEITEMSWITHOUTGROUP As String = "TitleItemsWithoutGroup"
        Public Const C_FLD_TIMELINE_LAYOUTNAME As String = "LayoutName"
        Public Const C_FLD_TIMELINE_DEFAULTRANGENAME As String = "DefaultRangeName"
        Public Const C_FLD_TIMELINE_SHOWCONTROLS As String = "ShowControls"
        Public Const C_FLD_TIMELINE_ONINSERTOPENNEWWITHDEFAULTS As String = "OnInsertOpenNewWithDefaults"
        Public Const C_FLD_TIMELINE_PROPERTYDESCRIP As String = "PropertyDescrip"
        Public Const C_FLD_TIMELINE_PROPERTYSTARTDATE As String = "PropertyStartDate"
        Public Const C_FLD_TIMELINE_PROPERTYENDDATE As String = "PropertyEndDate"
        Public Const C_FLD_TIMELINE_PROPERTYGROUP As String = "PropertyGroup"
        Public Const C_FLD_TIMELINE_GROUPVIEWNAME As String = "GroupViewName"
        Public Const C_FLD_TIMELINE_GROUPIDFIELD As String = "GroupIdField"
        Public Const C_FLD_TIMELINE_GROUPDESCRIPFIELD As String = "GroupDescripField"
        Public Const C_FLD_TIMELINE_GROUPCLASSNAMEFIELD As String = "GroupClassNameField"
        Public Const C_FLD_TIMELINE_GROUPSTYLEFIELD As String = "GroupStyleField"
        Public Const C_FLD_TIMELINE_GROUPCONTENTTEMPLATE As String = "GroupContentTemplate"
        Public Const C_FLD_TIMELINE_ITEMVIEWNAME As String = "ItemViewName"
        Public Const C_FLD_TIMELINE_ITEMDESCRIPFIELD As String = "ItemDescripField"
        Public Const C_FLD_TIMELINE_ITEMSTARTDATEFIELD As String = "ItemStartDateField"
        Public Const C_FLD_TIMELINE_ITEMENDDATEFIELD As String = "ItemEndDateField"
        Public Const C_FLD_TIMELINE_ITEMGROUPFIELD As String = "ItemGroupField"
        Public Const C_FLD_TIMELINE_ITEMEDITABLEFIELD As String = "ItemEditableField"
        Public Const C_FLD_TIMELINE_ITEMCLASSNAMEFIELD As String = "ItemClassNameField"
        Public Const C_FLD_TIMELINE_ITEMSTYLEFIELD As String = "ItemStyleField"
        Public Const C_FLD_TIMELINE_ITEMTYPEFIELD As String = "ItemTypeField"
        Public Const C_FLD_TIMELINE_ITEMCONTENTTEMPLATE As String = "ItemContentTemplate"
        Public Const C_FLD_TIMELINE_ITEMVISIBLEFRAMETEMPLATE As String = "ItemVisibleFrameTemplate"
        Public Const C_FLD_TIMELINE_ONMOVINGFUNCTION As String = "OnMovingFunction"
        Public Const C_FLD_TIMELINE_ONMOVEFUNCTION As String = "OnMoveFunction"
        Public Const C_FLD_TIMELINE_ONDROPOBJECTONITEMFUNCTION As String = "OnDropObjectOnItemFunction"
        Public Const C_FLD_TIMELINE_ONDELETEFUNCTION As String = "OnDeleteFunction"
        Public Const C_FLD_TIMELINE_ONADDFUNCTION As String = "OnAddFunction"
        Public Const C_FLD_TIMELINE_CUSTOMOPTIONS As String = "CustomOptions"
        Public Const C_FLD_SETTING_DEFAULTTIME As String = "DefaultTime"
        Public Const C_FLD_SETTING_MAXITEMS As String = "MaxItems"
    End Class

    ''' <summary>The searches as the timelines read them: the object Search, the where piece that finds one by id,
    ''' and the column of its own where.</summary>
    Public NotInheritable Class TRAB_VIEWS
        Public Const C_VIEW_SCHEMA As String = "Search"
        Public Const f_SEARCH_ID As String = Filtering.SearchToken.SearchIdFilter
        Public Const C_VIEW_STABLE As String = Filtering.SearchToken.SearchWhere
    End Class

    ''' <summary>Control types of properties (ObjectProperty.ControlType) that are lists of values.</summary>
    Public NotInheritable Class WEB_CONTROLS
        Public Shared ReadOnly P_CONTROLTYPE_LISTBOX As String = CStr(CInt(eControlType.DropDown))
        Public Shared ReadOnly P_CONTROLTYPE_CLASSICLISTBOX As String = CStr(CInt(eControlType.listCheck))
    End Class

    ''' <summary>Pieces of SQL and names that the timelines use: the setting's object column, the view's
    ''' placeholder of the object's filter ({ObjectWhere}) and the connection of the settings.</summary>
    Public Module TimelineNames
        Public Const C_EMPTY_STRING As String = ""
        Public Const C_OPEN_PARENTHESIS As String = "("
        Public Const C_CLOSE_PARENTHESIS As String = ")"
        Public Const C_AND As String = " AND "
        Public Const C_FLD_NAME As String = "ObjectName"
        Public Const f_OBJECT_WHERE As String = "ObjectWhere"
        Public ReadOnly C_MODULE_LIST As String = ConnectionStringCollection.ConfigurationId
    End Module
End Namespace

Namespace OBRIVIA.Localization.LES.Entities
    ''' <summary>Messages of the timelines.</summary>
    Public NotInheritable Class TRANSLATIONS
        Public Const C_SELECTOR_INVALID_CONFIGURATION As String = "The configuration asked for does not fit here."
        Public Const C_PLEASE_SPECIFY_SETTINGNAME As String = "The module names no setting."
        Public Const C_ERROR_LOADING_GROUPS As String = "The groups could not be loaded."
        Public Const C_ERROR_LOADING_TIMELINESETTING As String = "The timeline setting could not be loaded."
        Public Const C_ERROR_LOADING_ENTITY_CONF As String = "The object's configuration could not be loaded."
    End Class
End Namespace

Namespace OBRIVIA.Utilities.SQL
    ''' <summary>How a where goes to the browser.</summary>
    Public Enum eWhereType
        Plain = 0
        Encrypted = 1
    End Enum
End Namespace

Namespace OBRIVIA.Utilities.General
    Partial Public Class BaseCollection
        Public Function ToJSon() As String
            Return JsonConvert.SerializeObject(Me)
        End Function
    End Class
End Namespace

Namespace OBRIVIA.Objects.Settings
    Partial Public Interface IObjectSettings
        ReadOnly Property KeyFields As ArrayList
    End Interface

    ''' <summary>A view of an object (objectviews) and the connection it runs on.</summary>
    <Serializable()>
    Public Class ObjectDataView
        Public Property ViewName As String
        Public Property Description As String
        Public Property SQLSentence As String
        Public Property ConnStringId As String
    End Class

    Partial Public Class ObjectSettings
        ''' <summary>The names of the key columns, in their order.</summary>
        Public ReadOnly Property KeyFields As ArrayList Implements IObjectSettings.KeyFields
            Get
                Return New ArrayList(Keys.Keys.ToList())
            End Get
        End Property

        ''' <summary>Records can be written only in a table with a primary key (a view has none).</summary>
        Public ReadOnly Property CanInsert As Boolean
            Get
                Return Keys.Count > 0
            End Get
        End Property

        Public ReadOnly Property CanUpdate As Boolean
            Get
                Return Keys.Count > 0
            End Get
        End Property

        Public ReadOnly Property CanDelete As Boolean
            Get
                Return Keys.Count > 0
            End Get
        End Property

        ''' <summary>The views of the object and those of its collection (its own first), by name; they run on the object's connection.</summary>
        <JsonIgnore>
        Public ReadOnly Property DataViews As Dictionary(Of String, ObjectDataView)
            Get
                Dim result As New Dictionary(Of String, ObjectDataView)(StringComparer.OrdinalIgnoreCase)
                Using dm As New DataManager(ConnectionStringCollection.ConfigurationId)
                    Dim rows = dm.DataTable("select * from [objectviews] where [objectname] in (@ObjectName, @ParentName) order by [objectname] = @ObjectName desc",
                                            New BaseCollection From {{"ObjectName", ObjectName}, {"ParentName", ParentName}})
                    If rows Is Nothing Then Throw New LocalizedException(dm.LastException, "The views of " & ObjectName & " could not be read.")
                    For Each row As DataRow In rows.Rows
                        If Not result.ContainsKey(row("viewname").ToString()) Then
                            result(row("viewname").ToString()) = New ObjectDataView With {.ViewName = row("viewname").ToString(), .Description = row("description").ToString(),
                                                                                           .SQLSentence = row("sqlsentence").ToString(), .ConnStringId = ConnStringId}
                        End If
                    Next
                End Using
                Return result
            End Get
        End Property
    End Class

    Partial Public Class ObjectProperty
        ''' <summary>The column of the list query that gives the text: its second column (the first when it has one); Nothing without a query.</summary>
        <JsonIgnore>
        Public ReadOnly Property SQLDisplayField As String
            Get
                Dim sql = If(Util.IsBlank(_SQLEditSentence), _SQlSentence, _SQLEditSentence)
                If Util.IsBlank(sql) Then Return Nothing
                Using dm As New DataManager(ConnStringId)
                    Dim rows = dm.DataTable(Web.GlobalVars.ConfToken.UserSecurity.ParseDefaultVars(sql), 0, 1, Nothing)
                    If rows Is Nothing Then Throw New LocalizedException(dm.LastException, "The values of " & Name & " could not be read.")
                    Return rows.Columns(Math.Min(1, rows.Columns.Count - 1)).ColumnName
                End Using
            End Get
        End Property

        ''' <summary>How a value of the list shows: its text column.</summary>
        <JsonIgnore>
        Public ReadOnly Property Template As String
            Get
                Dim field = SQLDisplayField
                Return If(field Is Nothing, Nothing, "{" & field & "}")
            End Get
        End Property
    End Class

    ''' <summary>A process that a record of an object offers (objectprocesses).</summary>
    <Serializable()>
    Public Class ObjectProcess
        Public Property ProcessName As String
        Public Property MenuText As String
        Public Property IconClass As String
        Public Property TargetId As String
        Public Property Defaults As String
    End Class

    ''' <summary>A report that a record of an object offers (objectreports, with its description from Sys_Reports).</summary>
    <Serializable()>
    Public Class ObjectReport
        Public Property ReportName As String
        Public Property ReportDescrip As String
        Public Property IconClass As String
        Public Property ParamsTargetId As String
    End Class
End Namespace

Namespace OBRIVIA.Objects
    Partial Public Class EntityBase
        ''' <summary>The connection of the object's records.</summary>
        Public ReadOnly Property UserConnectionString As UserConnection
            Get
                Return Token.UserSecurity.ConnectionStrings(Settings.ConnStringId)
            End Get
        End Property

        ''' <summary>The query of a view of the object (or of its collection) with the user's vars, the where and the order.</summary>
        Public Function buildSQLViewSentence(viewName As String, where As String, orderBy As String) As String
            Dim view As ObjectDataView = Nothing
            If Not Settings.DataViews.TryGetValue(If(viewName, ""), view) Then Throw New LocalizedException("Unknown view " & viewName & ".")
            Return SQLUtilities.addOrderBy(SQLUtilities.AddWhere(Token.UserSecurity.ParseDefaultVars(view.SQLSentence), where, True), orderBy)
        End Function
    End Class

    Partial Public Class EntityObject
        ''' <summary>The where that finds the record.</summary>
        Public ReadOnly Property Where As String
            Get
                Return ObjectWhere
            End Get
        End Property

        ''' <summary>The related collections whose list the user may view, each limited to this record's children.</summary>
        Public Function RelatedMenuVisibleObjects() As Dictionary(Of String, EntityCollection)
            Dim result As New Dictionary(Of String, EntityCollection)(StringComparer.OrdinalIgnoreCase)
            For Each pair In RelatedObjects()
                If Token.UserSecurity.GetObjectRights(pair.Key).CanViewCollection Then result(pair.Key) = EntityCollection.FromRelation(pair.Value, Token)
            Next
            Return result
        End Function

        ''' <summary>The rows of a list of the object (objectprocesses, objectreports) for a user (the record's when Nothing): those
        ''' without a security element, or with one of the user's profile, all for an administrator.</summary>
        Private Function OfferedRows(sql As String, userSecurity As UserSecurity) As DataTable
            Dim user = If(userSecurity, Token.UserSecurity)
            Using dm As New DataManager(ConnectionStringCollection.ConfigurationId)
                Dim rows = dm.DataTable(sql & " where x.[objectname] = @ObjectName and (x.[seid] = '' or @Admin = 1 or FIND_IN_SET(x.[seid], @SeIds) > 0) order by x.[ordering]",
                                        New BaseCollection From {{"ObjectName", Settings.ObjectName}, {"Admin", user.IsAdministrator}, {"SeIds", user.Profile.GetSeIdString()}})
                If rows Is Nothing Then Throw New LocalizedException(dm.LastException, "The actions of " & Settings.ObjectName & " could not be read.")
                Return rows
            End Using
        End Function

        ''' <summary>The processes that the record offers to the user, by name.</summary>
        Public Function ProcessCollection(userSecurity As UserSecurity) As Dictionary(Of String, ObjectProcess)
            Dim result As New Dictionary(Of String, ObjectProcess)
            For Each row As DataRow In OfferedRows("select x.* from [objectprocesses] x", userSecurity).Rows
                result(row("processname").ToString()) = New ObjectProcess With {.ProcessName = row("processname").ToString(), .MenuText = row("menutext").ToString(),
                    .IconClass = row("iconclass").ToString(), .TargetId = row("targetid").ToString(), .Defaults = row("defaults").ToString()}
            Next
            Return result
        End Function

        ''' <summary>The reports that the record offers to the user, by name.</summary>
        Public Function Reports(userSecurity As UserSecurity) As Dictionary(Of String, ObjectReport)
            Dim result As New Dictionary(Of String, ObjectReport)
            For Each row As DataRow In OfferedRows("select x.*, r.[ReportDescrip] from [objectreports] x join [Sys_Reports] r on r.[ReportName] = x.[reportname]", userSecurity).Rows
                result(row("reportname").ToString()) = New ObjectReport With {.ReportName = row("reportname").ToString(), .ReportDescrip = row("ReportDescrip").ToString(),
                    .IconClass = row("iconclass").ToString(), .ParamsTargetId = row("paramstargetid").ToString()}
            Next
            Return result
        End Function
    End Class

    Partial Public Class EntityCollection
        ''' <summary>The defaults that new records take from the record whose children the collection holds.</summary>
        Public ParentDefaults As New BaseCollection()

        ''' <summary>All records of the collection.</summary>
        Public Sub New(objectName As String, token As ConfToken)
            Me.New(objectName, Nothing, token)
        End Sub

        ''' <summary>The where of the collection's records.</summary>
        Public ReadOnly Property Where As String
            Get
                Return ObjectWhere
            End Get
        End Property

        Public Function GetWhere(type As eWhereType) As String
            Return If(type = eWhereType.Encrypted, New Encryption().Encrypt(ObjectWhere), ObjectWhere)
        End Function

        ''' <summary>The children of a record that a relation names: their where and defaults are the relation's values.</summary>
        Friend Shared Function FromRelation(relation As ObjectRelation, token As ConfToken) As EntityCollection
            Dim where = If(relation.ParentDefaults.Count = 0, "1 = 0", String.Join(" and ", relation.ParentDefaults.Select(
                Function(d) "[" & d.Key.Replace("]", "") & "] = " & SQLUtilities.FormatField(If(d.Value Is Nothing, GetType(String), d.Value.GetType()), d.Value))))
            Dim result As New EntityCollection(relation.RelatedObject, where, token)
            For Each pair In relation.ParentDefaults
                result.ParentDefaults(pair.Key) = pair.Value
            Next
            Return result
        End Function

        ''' <summary>A relation of the session's record as the collection of its children.</summary>
        Public Shared Widening Operator CType(relation As ObjectRelation) As EntityCollection
            Return FromRelation(relation, Web.GlobalVars.ConfToken)
        End Operator

        ''' <summary>A page of the records (the collection's where, the additional where, the user's visibility filter) in an order:
        ''' only their unique identifiers when keysOnly, each row once when distinct, with the token of each record when withTokens.</summary>
        Public Function GetPageData(page As Integer, pageSize As Integer, additionalWhere As String, withTokens As Boolean, orderBy As String,
                                    keysOnly As Boolean, distinct As Boolean) As DataTable
            Dim key = ChildConfiguration.UniqueIdentifier
            Dim sql = "select " & If(distinct, "distinct ", "") & If(keysOnly, "[" & key.Replace("]", "") & "]", "*") & RecordsSQL(additionalWhere, Nothing).Substring("select *".Length)
            Dim rows = Datamanager.DataTable(SQLUtilities.addOrderBy(sql, orderBy), page, pageSize, Nothing)
            If rows Is Nothing Then Throw New LocalizedException(Datamanager.LastException, "The records of " & Settings.ObjectName & " could not be read.")
            If withTokens Then
                rows.Columns.Add(ConstantData.ObjectToken, GetType(String))
                For Each row As DataRow In rows.Rows
                    row(ConstantData.ObjectToken) = ObjectToken.Generate(ChildConfiguration.ObjectName, "[" & key & "] = " & SQLUtilities.FormatField(row(key).GetType(), row(key)))
                Next
            End If
            Return rows
        End Function

        ''' <summary>A page of a view of the collection (which keeps to its where) with the user's visibility filter as well as the filter.</summary>
        Public Shadows Function GetDataView(viewName As String, page As Integer, pageSize As Integer, filter As String, orderBy As String,
                                            Optional connectionId As String = Nothing, Optional value As String = Nothing) As DataTable
            Dim visible = Token.UserSecurity.GetCollectionVisibleFilter(ChildConfiguration.ObjectName)
            If Not Util.IsBlank(visible) Then filter = If(Util.IsBlank(filter), visible, "(" & filter & ") and (" & visible & ")")
            Return MyBase.GetDataView(viewName, page, pageSize, filter, orderBy, connectionId, value)
        End Function
    End Class
End Namespace

Namespace OBRIVIA.Security
    Partial Public Class UserSecurity
        ''' <summary>The reference by which notices reach a group of users: the user's profile.</summary>
        Public ReadOnly Property Reference As Integer
            Get
                Return Profile.ProfileId
            End Get
        End Property

        ''' <summary>A user changes a property who may update its object and view the property.</summary>
        Public Function CanEditProperty(objectName As String, propertyName As String) As Boolean
            Return GetObjectRights(objectName).CanUpdate AndAlso CanViewProperty(objectName, propertyName)
        End Function

        ''' <summary>Whether the profile sees the record of an object that a where finds (blank: any); administrators see all.</summary>
        Private Function SeesRecord(objectName As String, objectWhere As String) As Boolean
            If IsAdministrator OrElse Util.IsBlank(objectWhere) Then Return True
            Dim filter = GetCollectionVisibleFilter(objectName)
            Dim settings As DataTable
            Using dm As New DataManager(ConnectionStringCollection.ConfigurationId)
                settings = dm.DataTable("select [tablename], [connstringid] from [objects] where [objectname] = @ObjectName", New BaseCollection From {{"ObjectName", objectName}})
            End Using
            If settings Is Nothing OrElse settings.Rows.Count = 0 Then Return False
            Using dm As New DataManager(settings.Rows(0)("connstringid").ToString())
                Dim count = dm.GetValue("select count(*) from [" & settings.Rows(0)("tablename").ToString().Replace("]", "") & "] where (" & objectWhere & ")" &
                                        If(Util.IsBlank(filter), "", " and (" & filter & ")"))
                If count Is Nothing Then Throw New LocalizedException(dm.LastException, "The record of " & objectName & " could not be read.")
                Return CInt(count) > 0
            End Using
        End Function

        ''' <summary>The right to insert into the object, below a parent (by name and where, or as a record) that the user sees.</summary>
        Public Function CanInsertObject(settings As IObjectSettings, parentName As String, parentWhere As String, parentRecord As Objects.EntityObject) As Boolean
            If Not GetObjectRights(settings.ObjectName).CanInsert Then Return False
            If Not Util.IsBlank(parentName) AndAlso Not (GetObjectRights(parentName).CanView AndAlso SeesRecord(parentName, parentWhere)) Then Return False
            Return parentRecord Is Nothing OrElse (GetObjectRights(parentRecord.Name).CanView AndAlso SeesRecord(parentRecord.Name, parentRecord.ObjectWhere))
        End Function

        ''' <summary>The right to update the object's records, and (given a where or a record) one the user sees.</summary>
        Public Function CanUpdateObject(settings As IObjectSettings, objectWhere As String, record As Objects.EntityObject) As Boolean
            Return GetObjectRights(settings.ObjectName).CanUpdate AndAlso SeesRecord(settings.ObjectName, objectWhere) AndAlso
                   (record Is Nothing OrElse SeesRecord(record.Name, record.ObjectWhere))
        End Function

        ''' <summary>The right to delete the object's records, and (given a where or a record) one the user sees.</summary>
        Public Function CanDeleteObject(settings As IObjectSettings, objectWhere As String, record As Objects.EntityObject) As Boolean
            Return GetObjectRights(settings.ObjectName).CanDelete AndAlso SeesRecord(settings.ObjectName, objectWhere) AndAlso
                   (record Is Nothing OrElse SeesRecord(record.Name, record.ObjectWhere))
        End Function
    End Class
End Namespace

Namespace OBRIVIA.User.Interface.UserNavigateNodes
    Partial Public Class NavigationNode
        ''' <summary>Whether the user has read the notice that the node shows.</summary>
        Public IsRead As Boolean

        ''' <summary>Makes the node of a notice (notices) to the user, to the user's reference or to everyone; an error for another.</summary>
        Public Sub BuildNodeFromNotice(noticeId As String, userSecurity As UserSecurity)
            Using dm As New DataManager(ConnectionStringCollection.ConfigurationId)
                Dim rows = dm.DataTable("select n.*, exists (select 1 from [noticereads] r where r.[noticeid] = n.[noticeid] and r.[userid] = @UserId) as [isread] " &
                                        "from [notices] n where n.[noticeid] = @NoticeId and (n.[userid] = @UserId or n.[referenceid] = @ReferenceId or " &
                                        "(n.[userid] is null and n.[referenceid] is null))",
                                        New BaseCollection From {{"NoticeId", noticeId}, {"UserId", userSecurity.UserId}, {"ReferenceId", userSecurity.Reference}})
                If rows Is Nothing Then Throw New LocalizedException(dm.LastException, "The notice could not be read.")
                If rows.Rows.Count = 0 Then Throw New LocalizedException("Unknown notice " & noticeId & ".")
                Dim row = rows.Rows(0)
                Id = row("noticeid").ToString() : Caption = row("caption").ToString() : PageName = row("pagename").ToString()
                Icon = row("icon").ToString() : NodeType = "notice" : IsRead = CInt(row("isread")) <> 0
            End Using
        End Sub
    End Class
End Namespace

Namespace OBRIVIA.Localization
    Partial Public Class Translator
        ''' <summary>A text translated as the texts shown at run time are.</summary>
        Public Function Translate(text As String) As String
            Return Translate(text, eTranslation_Areas.Runtime)
        End Function
    End Class
End Namespace
