Imports System.Data.Common
Imports System.Globalization
Imports System.Text
Imports System.Xml
Imports App.Strings
Imports OBRIVIA.Data
Imports OBRIVIA.Environment
Imports OBRIVIA.Exceptions
Imports OBRIVIA.Localization
Imports OBRIVIA.Objects
Imports OBRIVIA.Objects.Settings
Imports OBRIVIA.Processing
Imports OBRIVIA.Processing.ProcessManager
Imports OBRIVIA.Utilities
Imports OBRIVIA.Utilities.Cryptography
Imports OBRIVIA.Utilities.General
Imports OBRIVIA.Utilities.SQL
Imports OBRIVIA.Web

''' <summary>
''' Serves the server side of data-entry forms: it assembles edit, report-parameter and
''' process-parameter forms, fills dropdown lists, evaluates field dependencies and validators, and
''' lets designers change form layout, columns and dependency rules. The form builders resolve an
''' entity, pick a template, apply defaults, optionally run a load process through the Friend
''' ProcessDependencies, and then load list values for each property that process did not clear.
''' Field changes go through the public ProcessDependencies overload or ProcessAllDependencies into
''' ExecuteDependencies, which runs each configured dependency's SQL after ProcessParams fills
''' placeholders from the shared, SQL-converted form values. The layout, column and
''' dependency-saving methods run only for designers, and most public methods log failures through
''' Sentinel before rethrowing them as localized exceptions.
''' </summary>
Public Class Edit

    'Recupera los datos de un objeto y un template para rellenar el editor correspondiente. Obtine la configuración de campos del objeto y los datos para rellenar los formularios del template
    Public Shared Function GetEditTemplate(ObjectName As String, ObjectWhere As String, ModuleName As String, Defaults() As KeyValuePairs, TemplateId As String, Clone As Boolean) As EditHelper
        ' Builds everything an edit form needs for one record. It resolves which object and filter
        ' to load, creates the entity, applies caller defaults to a new record, and chooses a
        ' template. It then blanks keys when cloning, runs the object's load process, applies the
        ' returned FormActions, and finally loads the dropdown lists. objName and objWhere start
        ' empty and are filled by whichever branch of the module check runs.
        Dim objName As String = ""
        Dim objWhere As String = ""

        Try
            Dim Module_Config As ModuleDefinition = Nothing

            ' Without a module, the caller's object name and filter are used directly; a blank
            ' ObjectWhere leaves objWhere empty, and the EntityObject below receives it as is.
            If Util.IsBlank(ModuleName) Then
                objName = ObjectName
                If Not Util.IsBlank(ObjectWhere) Then objWhere = ObjectWhere
            Else

                ' With a module, the module's configured object and filter take precedence; the
                ' caller's ObjectName and ObjectWhere are used only to fill the special values and
                ' placeholders checked below.
                Module_Config = GlobalVars.ConfToken.EnvironmentSettings.GetModule(ModuleName)

                ' detailTableName is the object the caller is showing; when ObjectName is
                ' configured as a collection, its DefaultChild is used instead, so a collection is
                ' edited through its single-record child object.
                Dim detailTableName As String = ObjectName
                If Not Util.IsBlank(ObjectName) AndAlso GlobalVars.ConfToken.ObjectsConfiguration(ObjectName).IsCollection Then detailTableName = GlobalVars.ConfToken.ObjectsConfiguration(ObjectName).DefaultChild
                ' ObjectWhere is normalised to an empty string so it can replace objWhere and be
                ' passed to EntityObject without a null.
                If ObjectWhere Is Nothing Then ObjectWhere = ""

                objName = Module_Config.ObjectName
                objWhere = Module_Config.ObjectFilter

                ' Only the module's object name is required here; an empty module filter is
                ' accepted and becomes an empty string on the next line.
                If Util.IsBlank(objName) Then Throw New LocalizedException("Main object in module configuration is empty", LocalizedException.SeverityTypes.Error)
                If objWhere Is Nothing Then objWhere = ""

                ' When the module's object name matches the value from StringTable.GetText014 (the
                ' name is lower-cased before comparing), the form edits the caller's detail object
                ' instead of a fixed one; likewise a filter equal to ParentWhereVar is replaced by
                ' the caller's filter.
                If objName.ToLower = StringTable.GetText014() Then objName = detailTableName
                If objWhere.ToLower = ParentWhereVar Then objWhere = ObjectWhere

                ' If either string still contains ParentCurrentOwnerVar, a temporary entity is
                ' loaded from the caller's detail object and filter, and its ParseString fills
                ' those placeholders. The resolved name and filter can therefore depend on field
                ' values of the caller's record.
                If objName.Contains(ParentCurrentOwnerVar) OrElse objWhere.Contains(ParentCurrentOwnerVar) Then
                    Dim ent As EntityObject = New EntityObject(detailTableName, ObjectWhere, GlobalVars.ConfToken)
                    If objName.Contains(ParentCurrentOwnerVar) Then objName = ent.ParseString(objName, False)
                    If objWhere.Contains(ParentCurrentOwnerVar) Then objWhere = ent.ParseString(objWhere, False)
                End If

            End If

            ' The entity is loaded with the resolved name and filter; its IsNew flag decides below
            ' whether defaults are applied.
            Dim obj As New EntityObject(objName, objWhere, GlobalVars.ConfToken)

            ' Caller defaults apply only to new records and only to keys that are properties of
            ' the object; keys not in Properties are skipped. A Nothing value is stored as
            ' DBNull.Value, so the entity holds a database null.
            If Util.IsBlank(Defaults) = False AndAlso obj.IsNew Then
                For Each d As KeyValuePairs In Defaults
                    If obj.Properties().Contains(d.Key) Then
                        If d.Value Is Nothing Then
                            obj.Item(d.Key) = DBNull.Value
                        Else
                            obj.Item(d.Key) = d.Value
                        End If
                    End If
                Next
            End If

            Dim helper As New EditHelper()


            ' TemplateList starts from the object's detail templates and always gets an extra
            ' TEMPLATE_KEY entry mapped to TEMPLATE_AUTO; TEMPLATE_KEY is also the id checked
            ' below to select the default template.
            helper.TemplateList = obj.GetBasicTemplateList(TEMPLATE_NAME_DETAIL)
            helper.TemplateList.Add(TEMPLATE_KEY, TEMPLATE_AUTO)

            ' Template choice has three cases. A blank TemplateId asks the entity for its detail
            ' template type. The TEMPLATE_KEY id asks for the default detail template; only
            ' TemplateId is lower-cased before that comparison. Any other id is looked up
            ' directly.
            If Util.IsBlank(TemplateId) Then
                helper.Template = obj.GetTemplateType(TEMPLATE_NAME_DETAIL)
            Else
                If TemplateId.ToLower = TEMPLATE_KEY Then
                    helper.Template = obj.GetDefaultTemplate(TEMPLATE_NAME_DETAIL)
                Else
                    helper.Template = obj.GetTemplate(TemplateId)
                End If
            End If

            ' Defaults are written a second time into the chosen template's Data, which was
            ' fetched after the entity was filled, so the entries handed back with the helper
            ' carry the same values. A non-null default also sets Text to DBNull.Value alongside
            ' the new Value; a null default only sets Value.
            If Util.IsBlank(Defaults) = False AndAlso obj.IsNew Then
                For Each d As KeyValuePairs In Defaults
                    If helper.Template.Data.ContainsKey(d.Key) Then
                        If d.Value Is Nothing Then
                            helper.Template.Data(d.Key).Value = DBNull.Value
                        Else
                            helper.Template.Data(d.Key).Value = d.Value
                            helper.Template.Data(d.Key).Text = DBNull.Value
                        End If
                    End If
                Next
            End If

            ' The helper reports the resolved object and filter rather than ObjectName and
            ' ObjectWhere, so it identifies the record actually loaded even when a module
            ' redirected it.
            helper.Properties = obj.Properties()
            helper.ObjectName = objName
            helper.ObjectWhere = objWhere
            helper.Title = obj.Description

            ' A clone keeps the loaded field values but detaches the form from the source record.
            ' ObjectWhere becomes empty, and each key field present in the template is reset to
            ' its configured default or to Nothing. Such a default is parsed by the entity and
            ' then by the user's default variables. The display text of each reset key is cleared.
            If Clone Then

                helper.ObjectWhere = ""
                For Each Key As String In obj.KeyCollection.Keys
                    If helper.Template.Data.ContainsKey(Key) Then
                        If Not Util.IsBlank(obj.Properties(Key).DefaultValue) Then
                            helper.Template.Data(Key).Value = obj.ParseDefaultValues(obj.Properties(Key).DefaultValue)
                            helper.Template.Data(Key).Value = GlobalVars.ConfToken.UserSecurity.ParseDefaultVars(CStr(helper.Template.Data(Key).Value))
                        Else
                            helper.Template.Data(Key).Value = Nothing
                        End If
                        helper.Template.Data(Key).Text = Nothing
                    End If
                Next
                ' When the template has a UNIQUEIDCOLUMN entry, it is cleared as well, whether or
                ' not that column is among the key fields.
                If helper.Template.Data.Keys.Contains(UNIQUEIDCOLUMN) Then
                    helper.Template.Data(UNIQUEIDCOLUMN).Value = Nothing
                    helper.Template.Data(UNIQUEIDCOLUMN).Text = Nothing
                End If

                ' For a clone, the toolbar comes from a fresh EntityObject built from the name
                ' alone instead of the loaded source record. Without a module there is no toolbar
                ' configuration, and Buttons stays unset in both branches.
                If Not Module_Config Is Nothing Then
                    helper.Buttons = New EntityObject(obj.Name, obj.ConfToken).GetToolBar(Module_Config.Toolbar)
                End If

            Else
                If Not Module_Config Is Nothing Then
                    helper.Buttons = obj.GetToolBar(Module_Config.Toolbar)
                End If
            End If


            ' lstAct stays Nothing unless the object has a load process; the list-loading loop
            ' after this block treats Nothing as no actions.
            Dim lstAct As List(Of FormAction) = Nothing
            If Not Util.IsBlank(GlobalVars.ConfToken.ObjectsConfiguration(helper.ObjectName).LoadProcessName) Then

                ' The load process sees the current template values (after defaults and clone
                ' resets) as name/value pairs. For a clone it receives an entity constructed from
                ' the name only, instead of the loaded one.
                Dim valuesCollection As New BaseCollection()
                For Each p As BasicProperty In helper.Template.Data.Values
                    valuesCollection.Add(p.Name, p.Value)
                Next
                Dim theEnt As EntityObject = obj
                If Clone Then
                    theEnt = New EntityObject(obj.Name, obj.ConfToken)
                End If

                lstAct = ProcessDependencies(GlobalVars.ConfToken.ObjectsConfiguration(helper.ObjectName).LoadProcessName, New FormSender() With {
                      .Entity = theEnt,
                      .FormValues = valuesCollection,
                      .ObjectName = objName
                })

                ' Each action with a property name patches the form. A value goes into template
                ' Data, while class, required, enabled, visibility and SQL go to the property
                ' configuration. Enabled and visible are stored inverted, as Locked and Hide. A
                ' new SQL sentence triggers LoadListValues only when it is non-blank; the
                ' process-supplied items are then assigned as DropDownValues. Actions without a
                ' PropertyName are ignored.
                For Each act As FormAction In lstAct
                    If Not Util.IsBlank(act.PropertyName) Then

                        If act.changeValue Then helper.Template.Data(act.PropertyName).Value = act.newValue
                        If act.changeClass Then helper.Properties(act.PropertyName).CssClass = act.newClass
                        If act.changeRequired Then helper.Properties(act.PropertyName).IsRequired = act.newRequired
                        If act.changeEnabled Then helper.Properties(act.PropertyName).Locked = Not act.newEnabled
                        If act.changeVisibility Then helper.Properties(act.PropertyName).Hide = Not act.newVisibility
                        If act.changeSQL Then
                            helper.Properties(act.PropertyName).SQLSentence = act.newSQL
                            If Not Util.IsBlank(act.newSQL) Then
                                helper.Properties(act.PropertyName).LoadListValues(GlobalVars.ConfToken)
                            End If
                            helper.Properties(act.PropertyName).DropDownValues = act.newSqlItems
                        End If
                        ' A custom property change replaces the property's settings through
                        ' SetNewValues and then takes the process-supplied dropdown items.
                        If act.changeCustomProperty Then
                            helper.Properties(act.PropertyName).SetNewValues(act.newCustomProperty)
                            helper.Properties(act.PropertyName).DropDownValues = act.newSqlItems
                        End If

                    End If
                Next
            End If

            ' List values are loaded for each property unless the first action for it both changes
            ' the SQL and supplies a blank one. Example: an action with changeSQL True and an
            ' empty newSQL keeps the list assigned in the loop above. An action with changeSQL
            ' False, or no action at all, lets LoadListValues run. That includes a property
            ' already reloaded inside the loop because its new SQL was non-blank.
            For Each prop As ObjectProperty In helper.Properties.Values
                If (lstAct Is Nothing OrElse lstAct.Find(Function(a) a.PropertyName = prop.Name) Is Nothing OrElse Not (lstAct.Find(Function(a) a.PropertyName = prop.Name).changeSQL AndAlso Util.IsBlank(lstAct.Find(Function(a) a.PropertyName = prop.Name).newSQL))) Then
                    prop.LoadListValues(GlobalVars.ConfToken)
                End If

            Next

            ' When the module tracks viewers, the helper returns the collection
            ' Page.GetSetModuleViewers gives for the user, module and the caller's original object
            ' and filter.
            If Not Util.IsBlank(Module_Config) AndAlso Module_Config.ModuleViewers = True Then
                Dim CurrentViewers As BaseCollection = Page.GetSetModuleViewers(GlobalVars.ConfToken.UserSecurity.UserId, ModuleName, ObjectName, ObjectWhere)

                helper.CurrentViewers = New BaseCollection()
                helper.CurrentViewers = CurrentViewers
            End If

            Return helper
        Catch ex As Exception
            ' Errors are logged with the caller's original object, filter, module and template id,
            ' then passed to LocalizedException.ThrowLocalizedException.
            Sentinel.logControllerErrors(ex, Sentinel.eErrorSeverity.Error, CONTROLLER_STATUS, ObjectName, ObjectWhere, ApplicationConnectionName, ERR_MODULE, GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId, String.Format(ERR_GET_EDIT_CONTROLLER_TEMPLATE, ModuleName, TemplateId))
            LocalizedException.ThrowLocalizedException(ex)
        End Try

    End Function

    ''' <summary>
    ''' Runs the dependency process named ProcessName for the form described by Action and returns
    ''' the FormActions it produces. The process configuration's TypeId selects the mechanism. A DLL
    ''' process is a shared method found by reflection; an SQL process is a stored procedure fed an
    ''' XML copy of the form values. Params, the property configuration of whatever Action
    ''' describes, is used only to copy CascadeDependencies onto SQL-produced actions.
    ''' </summary>
    Friend Shared Function ProcessDependencies(ByVal ProcessName As String, ByVal Action As FormSender) As List(Of FormAction)
        Dim Helper As New ProcessHelper With {.ConfToken = GlobalVars.ConfToken}
        Dim Manager As New ProcessManager(ProcessName, GlobalVars.ConfToken)
        Dim Params As ObjectPropertyCollection = Nothing

        ' Params follows a fixed priority: Action.ProcessName, then Action.ReportName, then
        ' Action.ObjectName, then the entity's name. Example: a FormSender carrying both
        ' ReportName and ObjectName uses the report's parameters. If none is set, Params stays
        ' Nothing and cascade flags are not copied.
        If Not Util.IsBlank(Action.ProcessName) Then
            Try
                Params = New ProcessConfig(Action.ProcessName).Params
            Catch ex As Exception
                Throw New LocalizedException(ex, ERR_PARAMS_ACTION_XTRNAL_PROCESS, New String() {ProcessName})
            End Try
        ElseIf Not Util.IsBlank(Action.ReportName) Then
            Try
                Params = New ReportSettings(Action.ReportName).Params
            Catch ex As Exception
                Throw New LocalizedException(ex, ERR_PARAMS_ACTION_XTRNAL_REPORT, New String() {Action.ReportName})
            End Try
        ElseIf Not Util.IsBlank(Action.ObjectName) Then
            Params = GlobalVars.ConfToken.ObjectsConfiguration(Action.ObjectName).Properties
        ElseIf Not Action.Entity Is Nothing Then
            Params = GlobalVars.ConfToken.ObjectsConfiguration(Action.Entity.Name).Properties
        End If


        Select Case Manager.Config.TypeId

            Case eProcessType.DLL
                Dim ProcConfig = Manager.Config

                ' The configured file is mapped to a server path, and NET_DLL_EXTENSION is
                ' appended unless the name already ends with it (case-sensitive check). When the
                ' lower-cased file name equals NET_CURRENT_ASSEMBLY, the executing assembly is
                ' used and the mapped path is ignored.
                Dim AssemblyPath As String = GlobalVars.ConfToken.MapPath(ProcConfig.File)
                If Not ProcConfig.File.EndsWith(NET_DLL_EXTENSION) AndAlso ProcConfig.File.ToLower <> NET_CURRENT_ASSEMBLY Then
                    AssemblyPath &= NET_DLL_EXTENSION
                End If

                Dim Assembly As Reflection.Assembly
                If ProcConfig.File.ToLower = NET_CURRENT_ASSEMBLY Then
                    Assembly = System.Reflection.Assembly.GetExecutingAssembly()
                Else
                    Assembly = System.Reflection.Assembly.LoadFrom(AssemblyPath)
                End If
                ' Both the class and the method must exist; otherwise a localized error naming the
                ' missing one is thrown before anything is invoked.
                Dim MyType As Type = Assembly.GetType(ProcConfig.ClassName)
                If MyType Is Nothing Then
                    Throw New LocalizedException(ERR_DEPENDENCY_NOT_FOUND, New String() {ProcConfig.ClassName})
                End If


                Dim MyMethod As Reflection.MethodInfo = MyType.GetMethod(ProcConfig.MethodName)
                If MyMethod Is Nothing Then
                    Throw New LocalizedException(ERR_DEPENDENCY_METHOD_NOT_FOUND, New String() {ProcConfig.MethodName})
                End If

                ' The target must be a shared method accepting a FormSender and a ProcessHelper.
                ' It is invoked with Nothing as the instance, and its result is cast directly to
                ' List(Of FormAction), so any other return type fails the cast.
                Dim invokeParams(1) As Object
                invokeParams(0) = Action
                invokeParams(1) = Helper

                'Al llamar al método, asignamos la lista de acciones que retorna a una lista
                Dim lst As List(Of FormAction) = CType(MyMethod.Invoke(Nothing, invokeParams), List(Of FormAction))

                ' The invoked method reports failure through the shared Helper rather than by
                ' throwing. When Success is False, the error raised is chosen in order: the
                ' message of LastException's inner exception, then LastException itself, then a
                ' generic ERR_DIALOG_BUSINESS error when no exception was recorded.
                If Not Helper.Success Then
                    If Not Helper.LastException Is Nothing AndAlso Not Helper.LastException.InnerException Is Nothing Then
                        Throw New LocalizedException(Helper.LastException.InnerException.Message, LocalizedException.SeverityTypes.Error)
                    Else
                        If Not Helper.LastException Is Nothing Then
                            Throw (Helper.LastException)
                        Else
                            Throw New LocalizedException(ERR_DIALOG_BUSINESS, LocalizedException.SeverityTypes.Error)
                        End If
                    End If
                End If

                'Si todo ha ido bien, retorna la lista de actions
                Return lst

            ' SQL processes take the object name from the entity when one is present, otherwise
            ' from Action.ObjectName.
            Case eProcessType.SQL
                Dim objName As String
                If Not IsNothing(Action.Entity) Then
                    objName = Action.Entity.Name
                Else
                    objName = Action.ObjectName
                End If


                ' The form is serialised as one XML element named form, with the object name as an
                ' attribute and one value child per form value. Each child holds the property name
                ' and the value converted with Convert.ToString, so null and DBNull become empty
                ' text. The writer is flushed and closed before sb is read, so the StringBuilder
                ' holds the complete XML.
                Dim sb As New StringBuilder
                Dim w As XmlWriter = XmlWriter.Create(sb)

                w.WriteStartElement("form")
                w.WriteAttributeString(KEYWORD_NAME, objName)


                For Each item As KeyValuePair(Of String, Object) In Action.FormValues
                    w.WriteStartElement("value")
                    w.WriteAttributeString("property", item.Key)
                    w.WriteAttributeString(StringTable.GetText036(), Convert.ToString(item.Value))
                    w.WriteEndElement()
                Next
                w.WriteEndElement()
                w.Flush()
                w.Close()

                ' The stored procedure and its connection come from the process configuration. It
                ' receives the XML and the user's context variables as XML, and its result set is
                ' requested under STORED_RESULT_PROCESS_NAME. A False return raises the
                ' DataManager's LastException.
                Dim actConfig As New ProcessConfig(ProcessName)

                Dim actDM As DataManager
                Dim ds As New DataSet

                actDM = New DataManager(actConfig.ConnStringId)
                ds = New DataSet

                If Not actDM.ExecuteStoredResult(actConfig.StoredName, New BaseCollection From {
                   {StringTable.GetText037(), sb.ToString()},
                   {KEYWORD_CONTEXVAR, GlobalVars.ConfToken.UserSecurity.ContextVarsToXML()}
                }, ds, STORED_RESULT_PROCESS_NAME) Then
                    Throw actDM.LastException
                Else
                    ' Only the first table of the result is read, and each row becomes one
                    ' FormAction. Every column is optional and is read only when present. Example:
                    ' a row with just PROPERTY_NAME, CHANGE_VISIBLE and VISIBLE_VALUE changes only
                    ' that field's visibility. Flags go through CBool and text through CStr, so a
                    ' value that cannot convert raises an exception.
                    Dim newdata As List(Of BaseCollection) = SQLUtilities.DataTableToList(ds.Tables(0))
                    Dim lstActions As New List(Of FormAction)
                    For Each row As BaseCollection In newdata
                        Dim actionSQL As New FormAction
                        If row.ContainsKey(PROPERTY_NAME) Then actionSQL.PropertyName = CStr(row.Item(PROPERTY_NAME))

                        If row.ContainsKey(CHANGE_SQL) Then actionSQL.changeSQL = CBool(row.Item(CHANGE_SQL))
                        If row.ContainsKey(SQL_SENTENCE) Then actionSQL.newSQL = CStr(row.Item(SQL_SENTENCE))

                        If row.ContainsKey(CHANGE_VALUE) Then actionSQL.changeValue = CBool(row.Item(CHANGE_VALUE))
                        If row.ContainsKey(TEXT_VALUE) Then actionSQL.newValue = row.Item(TEXT_VALUE)

                        If row.ContainsKey(CHANGE_ENABLED) Then actionSQL.changeEnabled = CBool(row.Item(CHANGE_ENABLED))
                        If row.ContainsKey(ENABLED_VALUE) Then actionSQL.newEnabled = CBool(row.Item(ENABLED_VALUE))

                        If row.ContainsKey(CHANGE_VISIBLE) Then actionSQL.changeVisibility = CBool(row.Item(CHANGE_VISIBLE))
                        If row.ContainsKey(VISIBLE_VALUE) Then actionSQL.newVisibility = CBool(row.Item(VISIBLE_VALUE))

                        If row.ContainsKey(CHANGE_CLASS) Then actionSQL.changeClass = CBool(row.Item(CHANGE_CLASS))
                        If row.ContainsKey(CSS_CLASS) Then actionSQL.newClass = CStr(row.Item(CSS_CLASS))

                        If row.ContainsKey(CHANGE_REQUIRED) Then actionSQL.changeRequired = CBool(row.Item(CHANGE_REQUIRED))
                        If row.ContainsKey(REQUIRED_VALUE) Then actionSQL.newRequired = CBool(row.Item(REQUIRED_VALUE))

                        If row.ContainsKey(CHANGE_CUSTOM_PROP) Then actionSQL.changeCustomProperty = CBool(row.Item(CHANGE_CUSTOM_PROP))
                        ' The custom property column's text is passed to the ObjectProperty
                        ' constructor to build the replacement property configuration.
                        If row.ContainsKey(CUSTOM_PROP) Then actionSQL.newCustomProperty = New ObjectProperty(CStr(row.Item(CUSTOM_PROP)))

                        If row.ContainsKey(JS_CODE) Then actionSQL.JSCode = CStr(row.Item(JS_CODE))


                        'El campo CascadeDependencies viene en la ActionList?
                        If Not Params Is Nothing AndAlso Params.ContainsKey(actionSQL.PropertyName) Then actionSQL.cascadeDependencies = Params(actionSQL.PropertyName).CascadeDependencies
                        ' NEW_SQL_ITEMS holds a JSON array of objects with string values. Each
                        ' object becomes a single-entry BaseCollection whose key is its PK_COLUMN
                        ' value and whose value is its DISPLAY_COLUMN value. Every object must
                        ' therefore contain both names, or the dictionary lookup throws.
                        If row.ContainsKey(NEW_SQL_ITEMS) Then
                            Dim Actionlist As List(Of Dictionary(Of String, String)) = Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of Dictionary(Of String, String)))(CStr(row.Item(NEW_SQL_ITEMS)))
                            Dim ActionItems As New List(Of BaseCollection)
                            For Each i As Dictionary(Of String, String) In Actionlist
                                Dim l As New BaseCollection
                                l.Add(i.Item(PK_COLUMN), i.Item(DISPLAY_COLUMN))
                                ActionItems.Add(l)
                            Next
                            actionSQL.newSqlItems = ActionItems
                        End If

                        lstActions.Add(actionSQL)

                    Next

                    Return lstActions

                End If


            ' Any process type other than DLL or SQL is rejected with an error.
            Case Else 'Exception
                Throw New LocalizedException("No valid dependency config type", LocalizedException.SeverityTypes.Error)

        End Select

    End Function

    'Recupera los datos de un objeto y un template para rellenar el editor correspondiente. Obtine la configuración de campos del objeto y los datos para rellenar los formularios del template

    Public Shared Function GetReportParamsTemplate(ObjectName As String, ObjectWhere As String, ModuleName As String, ReportName As String, Defaults() As KeyValuePairs) As ReportParamsHelper

        ' Builds the parameter form for a report. The report settings supply the parameters, an
        ' optional record supplies values for parameter defaults, and a load process may then
        ' adjust the parameters, as GetEditTemplate does for an edit form. obj stays Nothing
        ' unless a non-collection object is given; GetReportTemplate, ReportParamsDefaults and the
        ' toolbar choice all handle that case.
        Dim obj As EntityObject = Nothing
        Dim Dic As New Translator

        Try

            ' A blank report name fails immediately. Settings that cannot be loaded produce a
            ' localized error naming the report, with the original exception kept as its inner
            ' exception.
            If Util.IsBlank(ReportName) Then
                Throw New LocalizedException("Report name is empty", LocalizedException.SeverityTypes.Error)
            End If

            Dim rpt As ReportSettings
            Try
                rpt = New ReportSettings(ReportName)
            Catch ex As Exception
                Throw New LocalizedException(ex, ERR_PARAMS_ACTION_XTRNAL_REPORT, New String() {ReportName})
            End Try

            ' Unlike in GetEditTemplate, the module configuration is read whether or not
            ' ObjectName is set, because its toolbar is used below in every case.
            Dim Module_Config As ModuleDefinition = GlobalVars.ConfToken.EnvironmentSettings.GetModule(ModuleName)

            ' With an object, both the module's object name and its filter must be non-blank, a
            ' stricter check than GetEditTemplate makes. The special-name, ParentWhereVar and
            ' ParentCurrentOwnerVar replacements follow the same pattern. For collection objects,
            ' however, owner placeholders in the name are filled from the user's default variables
            ' instead of from a record.
            If Not Util.IsBlank(ObjectName) Then

                If ObjectWhere Is Nothing Then ObjectWhere = ""

                Dim objName As String = Module_Config.ObjectName
                Dim objWhere As String = Module_Config.ObjectFilter

                If Util.IsBlank(objName) OrElse Util.IsBlank(objWhere) Then Throw New LocalizedException("Main object in module configuration is empty", LocalizedException.SeverityTypes.Error)


                If objName.ToLower = StringTable.GetText014() Then
                    objName = ObjectName
                End If

                If objWhere.ToLower = ParentWhereVar Then objWhere = ObjectWhere

                If objName.Contains(ParentCurrentOwnerVar) OrElse objWhere.Contains(ParentCurrentOwnerVar) Then
                    If GlobalVars.ConfToken.ObjectsConfiguration(ObjectName).IsCollection Then
                        If objName.Contains(ParentCurrentOwnerVar) Then objName = GlobalVars.ConfToken.UserSecurity.ParseDefaultVars(objName)
                    Else
                        Dim ent As New EntityObject(ObjectName, ObjectWhere, GlobalVars.ConfToken)
                        If objName.Contains(ParentCurrentOwnerVar) Then objName = ent.ParseString(objName, False)
                    End If


                End If

                ' Only a non-collection object yields an entity. For a collection, obj stays
                ' Nothing, so parameter defaults are resolved without record values and the
                ' toolbar falls back to the module's raw configuration.
                If Not GlobalVars.ConfToken.ObjectsConfiguration(ObjectName).IsCollection Then
                    obj = New EntityObject(ObjectName, ObjectWhere, GlobalVars.ConfToken)
                End If

            End If


            Dim helper As New ReportParamsHelper()

            helper.ReportName = ReportName
            ' The template is the generic one from GetReportTemplate, filled with the record's
            ' basic properties when a record exists.
            helper.Template = GetReportTemplate(obj)


            ' ReportParamsDefaults resolves placeholders, current-time markers, translations and
            ' dropdown security in the report's parameters before they are shown or sent to the
            ' load process.
            helper.Properties = ReportParamsDefaults(rpt.Params, obj, Defaults)

            helper.ObjectName = ObjectName
            helper.ObjectWhere = ObjectWhere
            ' Buttons use the entity's toolbar when a record exists and the module's toolbar
            ' configuration otherwise; Util.IsBlank(obj) decides between the two.
            helper.Buttons = If(Not Util.IsBlank(obj), obj.GetToolBar(Module_Config.Toolbar), Module_Config.Toolbar)
            helper.Title = Dic.Translate(rpt.ReportDescrip, eTranslation_Areas.Reports)

            Dim lstAct As List(Of FormAction) = Nothing
            ' The report's own load process, if configured, receives each parameter's resolved
            ' DefaultValue plus the report and object names. Its actions are applied only to
            ' parameters that exist in the report, and a value change is stored as the parameter's
            ' DefaultValue string.
            If Not Util.IsBlank(rpt.LoadProcessName) Then

                Dim valuesCollection As New BaseCollection()
                For Each p As ObjectReportsParam In helper.Properties.Values
                    valuesCollection.Add(p.Name, p.DefaultValue)
                Next

                lstAct = ProcessDependencies(rpt.LoadProcessName, New FormSender() With {
                      .Entity = obj,
                      .FormValues = valuesCollection,
                      .ReportName = rpt.ReportName,
                      .ObjectName = ObjectName
                })

                For Each act As FormAction In lstAct
                    If Not Util.IsBlank(act.PropertyName) AndAlso helper.Properties.Contains(act.PropertyName) Then

                        If act.changeValue Then helper.Properties(act.PropertyName).DefaultValue = act.newValue.ToString()
                        If act.changeClass Then helper.Properties(act.PropertyName).CssClass = act.newClass
                        If act.changeRequired Then helper.Properties(act.PropertyName).IsRequired = act.newRequired
                        If act.changeEnabled Then helper.Properties(act.PropertyName).Locked = Not act.newEnabled
                        If act.changeVisibility Then helper.Properties(act.PropertyName).Hide = Not act.newVisibility
                        If act.changeSQL Then
                            helper.Properties(act.PropertyName).SQLSentence = act.newSQL
                            If Not Util.IsBlank(act.newSQL) Then
                                helper.Properties(act.PropertyName).LoadListValues(GlobalVars.ConfToken)
                            End If
                            helper.Properties(act.PropertyName).DropDownValues = act.newSqlItems
                        End If
                        If act.changeCustomProperty Then
                            helper.Properties(act.PropertyName).SetNewValues(act.newCustomProperty)
                            helper.Properties(act.PropertyName).DropDownValues = act.newSqlItems
                        End If
                    End If
                Next


            End If

            ' This uses the same rule as GetEditTemplate: a parameter's list is loaded unless its
            ' first action changes the SQL to a blank sentence.
            For Each prop As ObjectProperty In helper.Properties.Values
                If (lstAct Is Nothing OrElse lstAct.Find(Function(a) a.PropertyName = prop.Name) Is Nothing OrElse Not (lstAct.Find(Function(a) a.PropertyName = prop.Name).changeSQL AndAlso Util.IsBlank(lstAct.Find(Function(a) a.PropertyName = prop.Name).newSQL))) Then
                    prop.LoadListValues(GlobalVars.ConfToken)
                End If

            Next

            Return helper
        Catch ex As Exception
            Sentinel.logControllerErrors(ex, Sentinel.eErrorSeverity.Error, CONTROLLER_STATUS, ObjectName, ObjectWhere, ApplicationConnectionName, GET_REPORTPARAMS_CONTROLLER_ACTION, GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId, String.Format(ERR_GET_EDIT_CONTROLLER_REPORTPARAMS, ModuleName, ReportName))
            LocalizedException.ThrowLocalizedException(ex)
        End Try

    End Function

    ''' <summary>
    ''' Creates an in-memory template from the BasicGeneric default template. It copies the type,
    ''' body, header, footer and description and fixes the id to basic_generic_template. Data holds
    ''' the entity's basic properties when an entity is given; otherwise Data is left as Template
    ''' creates it. Any failure is wrapped in a localized error naming the object, which is empty
    ''' without an entity.
    ''' </summary>
    Private Shared Function GetReportTemplate(obj As EntityObject) As Template
        Dim objName As String = ""

        Try
            If Not Util.IsBlank(obj) Then objName = obj.Name

            Dim basicGeneric As DefaultTemplate = GlobalVars.ConfToken.EnvironmentSettings.DefaultTemplates("BasicGeneric")

            Dim newTemplate As New Template With {.Id = "basic_generic_template",
                                                   .ObjectName = objName,
                                                   .TemplateType = basicGeneric.TemplateType,
                                                   .Body = basicGeneric.Body,
                                                   .Footer = basicGeneric.Footer,
                                                   .Header = basicGeneric.Header,
                                                   .Description = basicGeneric.Description
                                                   }
            If Not Util.IsBlank(obj) Then newTemplate.Data = obj.BasicProperties("", False)

            Return newTemplate
        Catch ex As Exception
            Throw New LocalizedException(ex, StringTable.GetText065(), New String() {objName})
        End Try
    End Function

    ''' <summary>
    ''' Process counterpart of GetReportParamsTemplate, with the same object resolution and
    ''' load-process handling. The process configuration supplies the parameters, the run-button
    ''' text (translated in the Reports area), the run-button icon, and JavaScript for the parameter
    ''' form.
    ''' </summary>
    Public Shared Function GetProcessParamsTemplate(ObjectName As String, ObjectWhere As String, ModuleName As String, ProcessName As String, Defaults() As KeyValuePairs) As ProcessParamsHelper

        Dim obj As EntityObject = Nothing
        Dim Dic As New Translator
        Try

            ' A blank process name, or a process configuration that cannot be loaded, fails before
            ' any object or module work.
            If Util.IsBlank(ProcessName) Then
                Throw New LocalizedException("Process name is empty", LocalizedException.SeverityTypes.Error)
            End If

            Dim prc As ProcessConfig
            Try
                prc = New ProcessConfig(ProcessName)
            Catch ex As Exception
                Throw New LocalizedException(ex, ERR_PARAMS_ACTION_XTRNAL_PROCESS, New String() {ProcessName})
            End Try

            Dim Module_Config As ModuleDefinition = GlobalVars.ConfToken.EnvironmentSettings.GetModule(ModuleName)

            If Not Util.IsBlank(ObjectName) Then

                If ObjectWhere Is Nothing Then ObjectWhere = ""

                Dim objName As String = Module_Config.ObjectName
                Dim objWhere As String = Module_Config.ObjectFilter

                If Util.IsBlank(objName) OrElse Util.IsBlank(objWhere) Then Throw New LocalizedException("Main object in module configuration is empty", LocalizedException.SeverityTypes.Error)


                If objName.ToLower = StringTable.GetText014() Then
                    objName = ObjectName
                End If

                If objWhere.ToLower = ParentWhereVar Then objWhere = ObjectWhere

                If objName.Contains(ParentCurrentOwnerVar) OrElse objWhere.Contains(ParentCurrentOwnerVar) Then
                    If GlobalVars.ConfToken.ObjectsConfiguration(ObjectName).IsCollection Then
                        If objName.Contains(ParentCurrentOwnerVar) Then objName = GlobalVars.ConfToken.UserSecurity.ParseDefaultVars(objName)
                    Else
                        Dim ent As New EntityObject(ObjectName, ObjectWhere, GlobalVars.ConfToken)
                        If objName.Contains(ParentCurrentOwnerVar) Then objName = ent.ParseString(objName, False)
                    End If

                End If

                ' As for reports, a collection object leaves obj as Nothing, so the template has
                ' no record data and the module toolbar is used as configured.
                If Not GlobalVars.ConfToken.ObjectsConfiguration(ObjectName).IsCollection Then
                    obj = New EntityObject(ObjectName, ObjectWhere, GlobalVars.ConfToken)
                End If

            End If


            Dim helper As New ProcessParamsHelper()

            helper.ProcessName = ProcessName
            helper.RunButtonText = Dic.Translate(prc.RunButtonText, eTranslation_Areas.Reports)
            helper.RunButtonIconName = prc.RunButtonIconName

            helper.Template = GetProcessTemplate(obj)


            ' ProcessParamsDefaults mutates prc.Params in place and returns the same collection,
            ' cast back to ProcessParamCollection.
            helper.Properties = ProcessParamsDefaults(prc.Params, obj, Defaults)

            helper.ObjectName = ObjectName
            helper.ObjectWhere = ObjectWhere
            helper.Buttons = If(Not Util.IsBlank(obj), obj.GetToolBar(Module_Config.Toolbar), Module_Config.Toolbar)
            helper.Title = Dic.Translate(prc.ProcessDescrip, eTranslation_Areas.Reports)
            helper.JSforParams = prc.JSforParams

            Dim lstAct As List(Of FormAction) = Nothing
            ' The process's load process works on DefaultValue strings, as for reports. The
            ' FormSender carries ProcessName, so the SQL branch of the Friend ProcessDependencies
            ' takes the process parameters for cascade flags.
            If Not Util.IsBlank(prc.LoadProcessName) Then

                Dim valuesCollection As New BaseCollection()
                For Each p As ProcessParam In helper.Properties.Values
                    valuesCollection.Add(p.Name, p.DefaultValue)
                Next

                lstAct = ProcessDependencies(prc.LoadProcessName, New FormSender() With {
                      .Entity = obj,
                      .FormValues = valuesCollection,
                      .ProcessName = prc.ProcessName,
                      .ObjectName = ObjectName
                })

                For Each act As FormAction In lstAct
                    If Not Util.IsBlank(act.PropertyName) AndAlso helper.Properties.Contains(act.PropertyName) Then

                        If act.changeValue Then helper.Properties(act.PropertyName).DefaultValue = act.newValue.ToString()
                        If act.changeClass Then helper.Properties(act.PropertyName).CssClass = act.newClass
                        If act.changeRequired Then helper.Properties(act.PropertyName).IsRequired = act.newRequired
                        If act.changeEnabled Then helper.Properties(act.PropertyName).Locked = Not act.newEnabled
                        If act.changeVisibility Then helper.Properties(act.PropertyName).Hide = Not act.newVisibility
                        If act.changeSQL Then
                            helper.Properties(act.PropertyName).SQLSentence = act.newSQL
                            If Not Util.IsBlank(act.newSQL) Then
                                helper.Properties(act.PropertyName).LoadListValues(GlobalVars.ConfToken)
                            End If
                            helper.Properties(act.PropertyName).DropDownValues = act.newSqlItems
                        End If
                        If act.changeCustomProperty Then
                            helper.Properties(act.PropertyName).SetNewValues(act.newCustomProperty)
                            helper.Properties(act.PropertyName).DropDownValues = act.newSqlItems
                        End If
                    End If
                Next


            End If

            ' Lists are loaded under the same first-action rule as in the edit and report forms.
            For Each prop As ObjectProperty In helper.Properties.Values
                If (lstAct Is Nothing OrElse lstAct.Find(Function(a) a.PropertyName = prop.Name) Is Nothing OrElse Not (lstAct.Find(Function(a) a.PropertyName = prop.Name).changeSQL AndAlso Util.IsBlank(lstAct.Find(Function(a) a.PropertyName = prop.Name).newSQL))) Then
                    prop.LoadListValues(GlobalVars.ConfToken)
                End If

            Next

            Return helper
        Catch ex As Exception
            Sentinel.logControllerErrors(ex, Sentinel.eErrorSeverity.Error, CONTROLLER_STATUS, ObjectName, ObjectWhere, ApplicationConnectionName, GET_PROCESSPARAMS_CONTROLLER_ACTION, GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId, String.Format(ERR_GET_EDIT_CONTROLLER_PROCESSPARAMS, ModuleName, ProcessName))
            LocalizedException.ThrowLocalizedException(ex)
        End Try

    End Function


    'Funciones estáticas exclusivas del controlador
    'Obtiene mediante dao la configuración de campoa de una gestión

    Public Shared Function ReportParamsDefaults(Params As ObjectReportsParamCollection, Entity As EntityObject, Defaults() As KeyValuePairs) As ObjectReportsParamCollection
        ' Report wrapper over ProcessParams: the report parameter collection is treated as an
        ' ObjectPropertyCollection, and the same instance comes back, so the cast to
        ' ObjectReportsParamCollection holds.
        Return CType(ProcessParams(CType(Params, ObjectPropertyCollection), Entity, Defaults), ObjectReportsParamCollection)
    End Function

    ''' <summary>
    ''' Process wrapper over ProcessParams, relying in the same way on the returned collection being
    ''' the one passed in.
    ''' </summary>
    Private Shared Function ProcessParamsDefaults(Params As ProcessParamCollection, Entity As EntityObject, Defaults() As KeyValuePairs) As ProcessParamCollection
        Return CType(ProcessParams(CType(Params, ObjectPropertyCollection), Entity, Defaults), ProcessParamCollection)
    End Function
    ''' <summary>
    ''' Resolves parameter defaults and dropdown security in place on Params and returns it. Caller
    ''' Defaults become a lookup for placeholder substitution. Each non-blank DefaultValue is
    ''' resolved from the record, the user's variables or the current time, and translated if it
    ''' carries a culture marker. Dropdown parameters tied to a security object get the user's
    ''' visibility filter.
    ''' </summary>
    Private Shared Function ProcessParams(Params As ObjectPropertyCollection, Entity As EntityObject, Defaults() As KeyValuePairs) As ObjectPropertyCollection

        Dim ValuesCollection As New BaseCollection
        Dim dicTranslate As New Translator
        If Not Defaults Is Nothing Then
            For Each d As KeyValuePairs In Defaults
                ValuesCollection.Add(d.Key, d.Value)
            Next
        End If

        For Each prop As ObjectProperty In Params.Values
            If Not Util.IsBlank(prop.DefaultValue) Then
                ' Defaults containing ParentCurrentOwnerVar depend on whether an entity exists.
                ' With an entity, the record is tried first. If that parse is blank or still
                ' contains placeholders, the caller's Defaults are substituted and the entity
                ' parses again; otherwise the entity's ParseValue result is used. Without an
                ' entity, the user's default variables are applied, then the caller's Defaults.
                If prop.DefaultValue.Contains(ParentCurrentOwnerVar) Then
                    If Not Entity Is Nothing Then
                        If Util.IsBlank(Entity.ParseString(prop.DefaultValue, False)) OrElse Entity.ParseString(prop.DefaultValue, False).Contains(ParentCurrentOwnerVar) Then
                            prop.DefaultValue = Entity.ParseString(Util.ParseString(prop.DefaultValue, ValuesCollection, False), False)
                        Else
                            prop.DefaultValue = Entity.ParseValue(prop.DefaultValue)
                        End If
                    Else
                        prop.DefaultValue = Util.ParseString(GlobalVars.ConfToken.UserSecurity.ParseDefaultVars(prop.DefaultValue), ValuesCollection, False)
                    End If
                ElseIf prop.DefaultValue.ToLower = DefaultCurrentTime Then
                    prop.DefaultValue = Format(Now, "yyyy-MM-dd HH:mm")
                End If

                ' Culture markers are translated after placeholder resolution, so a marker
                ' produced by substitution is translated too.
                If prop.DefaultValue.Contains(CultMarkerprefix) Then
                    prop.DefaultValue = dicTranslate.TranslateMarker(prop.DefaultValue)
                End If
            End If

            ' Dropdowns (CTRL_DROPDOWN or the control type from StringTable.GetText073) with a
            ' SecurityObject get the user's visible-rows filter added to their list SQL. A
            ' collection security object is first replaced by its DefaultChild. The edit sentence
            ' is emptied, so code that prefers _SQLEditSentence when present, as
            ' ExecuteDependencies does, falls back to the filtered sentence.
            If prop.ControlType = CTRL_DROPDOWN OrElse prop.ControlType = StringTable.GetText073() Then
                If Not (Util.IsBlank(prop.SecurityObject)) Then
                    Dim secObjName As String = prop.SecurityObject
                    If GlobalVars.ConfToken.ObjectsConfiguration.Objects(secObjName).IsCollection Then
                        secObjName = GlobalVars.ConfToken.ObjectsConfiguration.Objects(secObjName).DefaultChild
                    End If

                    If Not Util.IsBlank(prop._SQlSentence) Then prop._SQlSentence = SQLUtilities.AddWhere(prop._SQlSentence, GlobalVars.ConfToken.UserSecurity.GetCollectionVisibleFilter(secObjName), True)

                    prop._SQLEditSentence = ""
                End If
            End If
        Next
        Return Params
    End Function

    ''' <summary>
    ''' Built the same way as GetReportTemplate, but the default template is looked up under the key
    ''' from StringTable.GetText074 and failures use StringTable.GetText075. The default template is
    ''' read before objName is set, so a missing default template reports an empty object name.
    ''' </summary>
    Private Shared Function GetProcessTemplate(obj As EntityObject) As Template
        Dim objName As String = ""

        Try
            Dim basicGeneric As DefaultTemplate = GlobalVars.ConfToken.EnvironmentSettings.DefaultTemplates(StringTable.GetText074())
            If Not Util.IsBlank(obj) Then objName = obj.Name
            Dim newTemplate As New Template With {.Id = "basic_generic_template",
                                                   .ObjectName = objName,
                                                   .TemplateType = basicGeneric.TemplateType,
                                                   .Body = basicGeneric.Body,
                                                   .Footer = basicGeneric.Footer,
                                                   .Header = basicGeneric.Header,
                                                   .Description = basicGeneric.Description
                                                   }
            If Not Util.IsBlank(obj) Then newTemplate.Data = obj.BasicProperties("", False)

            Return newTemplate
        Catch ex As Exception
            Throw New LocalizedException(ex, StringTable.GetText075(), New String() {objName})
        End Try
    End Function

    ''' <summary>
    ''' Returns one property's configuration from the collection chosen by Mode, which is
    ''' lower-cased before comparing. CONFIG_MODE_PROCESS reads process parameters,
    ''' CONFIG_MODE_REPORT reads report parameters, and any other mode, including an empty one,
    ''' reads the object's properties. A Nothing Name is rejected, an empty Name is not, and load
    ''' failures are rewrapped naming Name.
    ''' </summary>
    Public Shared Function GetPropConfig(Mode As String, Name As String, PropertyName As String) As ObjectProperty
        Dim Cfgprop As ObjectPropertyCollection
        If Name Is Nothing Then
            Throw New LocalizedException(Mode & ERR_GET_PROPERTY_CONFIG_NO_NAME, LocalizedException.SeverityTypes.Error)
        End If
        Select Case Mode.ToLower


            Case CONFIG_MODE_PROCESS
                Try
                    Cfgprop = New ProcessConfig(Name).Params
                Catch ex As Exception
                    Throw New LocalizedException(ex, ERR_PARAMS_ACTION_XTRNAL_PROCESS, New String() {Name})
                End Try
            Case CONFIG_MODE_REPORT
                Try
                    Cfgprop = New ReportSettings(Name).Params
                Catch ex As Exception
                    Throw New LocalizedException(ex, ERR_PARAMS_ACTION_XTRNAL_REPORT, New String() {Name})
                End Try
            Case Else
                Cfgprop = GlobalVars.ConfToken.ObjectsConfiguration(Name).Properties
        End Select
        Return Cfgprop(PropertyName)
    End Function

    'Obtiene mediante dao la configuración de campoa de una gestión
    Public Shared Function GetComboData(Mode As String, ObjectName As String, PropertyName As String, CryptedSql As String, CryptedFilter As String, Value As String, _
                                     Page As Integer, AdditionalWhere As String) As List(Of BaseCollection)
        ' Returns one page of dropdown rows for a property. The list SQL, filter and additional
        ' condition arrive encrypted and are decrypted here, and the user's default variables are
        ' applied to the SQL. A typed search value becomes a filter plus DbParameters before
        ' DataManager pages the result. The property's ConnStringId selects the user's connection.
        Dim dao As DataManager = Nothing
        Dim sql As String = ""
        Try
            Dim prop As ObjectProperty = GetPropConfig(Mode, ObjectName, PropertyName)

            Dim Connection As UserConnection = GlobalVars.ConfToken.UserSecurity.ConnectionStrings(prop.ConnStringId)

            Dim cifrador As New Encryption
            ' The page size is the user's interface default, replaced by the property's
            ' DropDownRows only when that is above 1. Example: DropDownRows 1 keeps the default,
            ' while 25 uses 25.
            Dim pageSize As Integer = GlobalVars.ConfToken.UserSecurity.Profile.ActiveInterface.DefaultDropDownRows
            Dim prms As New List(Of DbParameter)
            If Not Util.IsBlank(prop.DropDownRows) AndAlso prop.DropDownRows > 1 Then pageSize = prop.DropDownRows

            dao = New DataManager(Connection)
            sql = GlobalVars.ConfToken.UserSecurity.ParseDefaultVars(cifrador.DeCrypt(CryptedSql))
            ' With a search value, the decrypted filter is added to the SQL. If the filter
            ' contains the marker from StringTable.GetText079 (case-insensitive),
            ' DropDownValueFilter is first replaced by the value with ApostDB replaced by
            ' DBApostImage, embedding it as text.
            If Not Util.IsBlank(Value) Then
                Dim myclause As String = cifrador.DeCrypt(CryptedFilter)
                If myclause.ToLower.Contains(StringTable.GetText079()) Then myclause = Util.ReplaceStr(myclause, DropDownValueFilter, Value.Replace(ApostDB, DBApostImage))
                sql = SQLUtilities.AddWhere(sql, myclause, True)

                'Comienzo
                If myclause.ToLower.Contains(DropDownValueStartFilter) Then
                    ' Each marker found in the filter adds its own parameter, so one filter can
                    ' use several. The start parameter places StringTable.GetText085 on both sides
                    ' of the value and is sized at the value's length plus 2.
                    Dim pStart As DbParameter = dao._connector.GetDbParameter(OptionsDropParamValue, DbType.String, Value.Length + 2)
                    pStart.Value = StringTable.GetText085() & Value & StringTable.GetText085()
                    prms.Add(pStart)
                End If

                'Final
                If myclause.ToLower.Contains(DropDownValueEndFilter) Then
                    ' The end parameter, named by StringTable.GetText087, appends GetText085 after
                    ' the value and is sized at the value's length plus 1.
                    Dim pEnd As DbParameter = dao._connector.GetDbParameter(StringTable.GetText087(), DbType.String, Value.Length + 1)
                    pEnd.Value = Value & StringTable.GetText085()
                    prms.Add(pEnd)
                End If

                'Cualquier posición
                If myclause.ToLower.Contains(DropDownValueContainsFilter) Then
                    ' The contains parameter, named by StringTable.GetText089, puts GetText085
                    ' before the value and is sized at the value's length plus 1.
                    Dim pInner As DbParameter = dao._connector.GetDbParameter(StringTable.GetText089(), DbType.String, Value.Length + 1)
                    pInner.Value = StringTable.GetText085() & Value
                    prms.Add(pInner)

                End If
                If myclause.ToLower.Contains(DropDownValueEqualFilter) Then
                    ' The equality parameter carries the value unchanged and is sized at the
                    ' value's own length.
                    Dim pequal As DbParameter = dao._connector.GetDbParameter(StringTable.GetText091(), DbType.String, Value.Length)
                    pequal.Value = Value
                    prms.Add(pequal)
                End If
            End If
            ' An encrypted AdditionalWhere is decrypted and added with SQLUtilities.AddWhere after
            ' the value filter. The rows are returned as a list of BaseCollection, and the
            ' DataManager is closed in Finally whether or not this succeeds.
            If Not Util.IsBlank(AdditionalWhere) Then sql = SQLUtilities.AddWhere(sql, cifrador.DeCrypt(AdditionalWhere), True)
            Return SQLUtilities.DataTableToList(dao.DataTable(sql, Page, pageSize, prms), GlobalVars.ConfToken)
        Catch ex As Exception
            ' The log includes the SQL built so far, which is still empty if the failure happened
            ' before decryption.
            Sentinel.logControllerErrors(ex, Sentinel.eErrorSeverity.Error, CONTROLLER_STATUS, ObjectName, "", "", ERR_GET_COMBO_DATA, GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId, PROPERTY_NAME & PropertyName & " SQL: " & sql)
            Throw New LocalizedException(ex, String.Format(ERR_GET_EDIT_CONTROLLER_VALUE_COMBO, ObjectName, PropertyName), LocalizedException.SeverityTypes.Error)
        Finally
            If Not dao Is Nothing Then
                dao.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Looks up the row or rows for a stored dropdown value. A query runs only for a non-blank
    ''' Value, using the value column followed by FullIn as the filter, with one equality parameter.
    ''' The result is a list of rows, or DBNull.Value when the value is blank or nothing matches,
    ''' which is why the return type is Object.
    ''' </summary>
    Public Shared Function GetComboText(Mode As String, ObjectName As String, PropertyName As String, CryptedSql As String, CryptedFilter As String, Value As String, _
                                    Page As Integer, AdditionalWhere As String, SQLValueField As String) As Object
        Dim ConnString As String = ""
        Dim dao As DataManager = Nothing
        Dim sql As String = ""
        Try
            Dim prop As ObjectProperty = GetPropConfig(Mode, ObjectName, PropertyName)
            Dim Connection As UserConnection = GlobalVars.ConfToken.UserSecurity.ConnectionStrings(prop.ConnStringId)
            Dim cifrador As New Encryption
            Dim pageSize As Integer = GlobalVars.ConfToken.UserSecurity.Profile.ActiveInterface.DefaultDropDownRows
            Dim prms As New List(Of DbParameter)

            If Not Util.IsBlank(prop.DropDownRows) AndAlso prop.DropDownRows > 1 Then
                pageSize = prop.DropDownRows
            End If

            dao = New DataManager(Connection)
            ConnString = prop.ConnStringId
            If Not Util.IsBlank(Value) Then
                sql = GlobalVars.ConfToken.UserSecurity.ParseDefaultVars(cifrador.DeCrypt(CryptedSql))

                ' The value column comes from the property's SQLValueField; the caller's
                ' SQLValueField is used only when the configuration leaves it blank.
                Dim myValueField As String = prop.SQLValueField
                If Util.IsBlank(prop.SQLValueField) Then myValueField = SQLValueField
                Dim In_filter As String = myValueField & FullIn

                ' The parameter name comes from StringTable.GetText096, and its size is the
                ' value's length.
                Dim pEqual As DbParameter = dao._connector.GetDbParameter(StringTable.GetText096(), DbType.String, Value.Length)
                pEqual.Value = Value
                prms.Add(pEqual)

                sql = SQLUtilities.AddWhere(sql, In_filter, True)
                If Not Util.IsBlank(AdditionalWhere) Then sql = SQLUtilities.AddWhere(sql, cifrador.DeCrypt(AdditionalWhere), True)

                Dim dt As DataTable = dao.DataTable(sql, Page, pageSize, prms)
                If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                    Return SQLUtilities.DataTableToList(dt, GlobalVars.ConfToken)
                End If
            End If
            Return DBNull.Value

        Catch ex As Exception
            Sentinel.logControllerErrors(ex, Sentinel.eErrorSeverity.Error, CONTROLLER_STATUS, ObjectName, "", ConnString, ERR_GET_COMBO_TEXT, GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId, PROPERTY_NAME & PropertyName & " SQL: " & sql)
            Throw New LocalizedException(ex, ERR_GET_EDIT_CONTROLLER_TEXT_COMBO, New String() {ObjectName, PropertyName})
        Finally
            If Not dao Is Nothing Then
                dao.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Fetches the rows of an object's data view whose ValueField equals Value, building a literal
    ''' filter in which the value is enclosed in ApostDB and its own ApostDB characters are replaced
    ''' by DBApostImage. Up to 5000 rows of page 0 are read, and no rows gives DBNull.Value. Value
    ''' must not be Nothing, because Replace is called on it.
    ''' </summary>
    Public Shared Function GetComboTextByView(ObjectName As String, ViewName As String, ValueField As String, Value As String) As Object
        Dim dao As DataManager = Nothing

        Try

            Dim obj As EntityObject = New EntityObject(ObjectName, GlobalVars.ConfToken)
            Dim Filter As String = ValueField & " = " & ApostDB & Value.Replace(ApostDB, DBApostImage) & ApostDB

            Dim dt As DataTable = obj.GetDataView(ViewName, 0, 5000, Filter, "", "", Nothing)
            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                Return SQLUtilities.DataTableToList(dt, GlobalVars.ConfToken)
            End If
            Return DBNull.Value

        Catch ex As Exception
            Throw New LocalizedException(ex, LocalizedException.SeverityTypes.Error)
        Finally
            If Not dao Is Nothing Then
                dao.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Returns a page of rows from an object's data view for a dropdown. The WHERE text comes
    ''' either from SQLFilter, with DropDownValueFilter replaced by the escaped value, or, when
    ''' SQLFilter is blank, from a match on DisplayField's configured name built from StringTable
    ''' pieces. An encrypted AdditionalWhere is then decrypted and combined in parentheses. PageSize
    ''' arrives as text and falls back to the user's default dropdown rows.
    ''' </summary>
    Public Shared Function GetComboDataView(ObjectName As String, ViewName As String, DisplayField As String, Value As String, Page As Integer, _
                                        PageSize As String, AdditionalWhere As String, SQLFilter As String, CnnString As String) As List(Of BaseCollection)
        Dim dao As DataManager = Nothing
        Dim Connecion As String = ""
        Dim CurrentWhere As String = ""
        Try

            If Util.IsBlank(PageSize) Then PageSize = GlobalVars.ConfToken.UserSecurity.Profile.ActiveInterface.DefaultDropDownRows.ToString
            Dim obj As EntityObject = New EntityObject(ObjectName, GlobalVars.ConfToken)
            Connecion = obj.Configuration.ConnStringId

            ' When SQLFilter is set but Value is blank, no value filter is added at all; SQLFilter
            ' is never applied on its own.
            If Not Util.IsBlank(SQLFilter) Then
                If Not (Util.IsBlank(Value)) Then
                    Dim FilterParsed As String = SQLFilter
                    If FilterParsed.Contains(DropDownValueFilter) Then FilterParsed = Util.ReplaceStr(FilterParsed, DropDownValueFilter, Value.Replace(ApostDB, DBApostImage))
                    CurrentWhere = SQLUtilities.AddWhere(CurrentWhere, FilterParsed, True)
                End If
            Else
                ' The display-field filter needs both Value and DisplayField, and
                ' obj.Properties(DisplayField).Name supplies the column name as configured.
                If Not (Util.IsBlank(Value)) AndAlso Not (Util.IsBlank(DisplayField)) Then
                    CurrentWhere = StringTable.GetText100() & obj.Properties(DisplayField).Name & StringTable.GetText101() & Value.Replace(ApostDB, DBApostImage) & StringTable.GetText102()
                End If
            End If

            ' With an existing filter, the result is that filter, then StringTable.GetText103,
            ' then the decrypted AdditionalWhere, then a closing parenthesis. On its own, the
            ' AdditionalWhere is simply wrapped in parentheses, e.g. x = 1 becomes (x = 1).
            If Not Util.IsBlank(AdditionalWhere) Then
                AdditionalWhere = New Encryption().DeCrypt(AdditionalWhere)
                If Not Util.IsBlank(CurrentWhere) Then
                    CurrentWhere = CurrentWhere & StringTable.GetText103() & AdditionalWhere & ")"
                Else
                    CurrentWhere = "(" & AdditionalWhere & ")"
                End If
            End If

            ' CInt converts the PageSize text, so a non-numeric value raises an error. CnnString
            ' and the unescaped Value are passed through to GetDataView.
            Return SQLUtilities.DataTableToList(obj.GetDataView(ViewName, Page, CInt(PageSize), CurrentWhere, "", CnnString, Value), GlobalVars.ConfToken)

        Catch ex As Exception
            Sentinel.logControllerErrors(ex, Sentinel.eErrorSeverity.Error, CONTROLLER_STATUS, ObjectName, "", Connecion, ERR_GET_DATA_VIEW, GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId, String.Format(StringTable.GetText107(), ViewName, CurrentWhere))
            Throw New LocalizedException(ex, ERR_GET_DATA_VIEW_OBJECT_VIEW, New String() {ObjectName, ViewName})
        Finally
            If Not dao Is Nothing Then
                dao.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Saves new positions and sizes for form fields, for designers only. The whole PropertyResize
    ''' array is sent as one table parameter to a stored procedure chosen by Mode, and the save is
    ''' timed for LogExternalAction. Mode is compared exactly as given, without lower-casing, unlike
    ''' in GetPropConfig.
    ''' </summary>
    Public Shared Function ResizeProperties(Mode As String, Properties As PropertyResize()) As Boolean
        Try
            If GlobalVars.ConfToken.UserSecurity.IsDesigner Then
                Dim d1 As DateTime = Now
                Dim SaveDao As New DataManager(GlobalVars.ConfToken.UserSecurity.ConnectionStrings(ApplicationConnectionName))
                Dim obj = New BaseCollection
                obj.Add(PROPERTIES_PARAM, SQLUtilities.ArrayToDatatable(Properties))

                ' Only the first element's Name is read, for logging and reload, so the elements
                ' are treated as belonging to one owner; an empty array fails here with an index
                ' error.
                Dim AName As String = Properties(0).Name

                Dim TargetStore As String = ""
                Select Case Mode
                    Case CONFIG_MODE_PROCESS

                        TargetStore = STORED_INSMODIFIED_PROPERTY_ACT

                    Case CONFIG_MODE_REPORT

                        TargetStore = STORED_INSMODIFIED_PROPERTY_RPT

                    Case Else

                        TargetStore = SAVE_PROPERTYPOSITION_OBJECT

                End Select
                ' Only object mode reloads the object's cached configuration after saving; process
                ' and report layouts are only logged.
                If SaveDao.ExecuteStored(TargetStore, obj) Then
                    Dim d2 As DateTime = Now
                    Select Case Mode
                        Case CONFIG_MODE_PROCESS
                            LogExternalAction(GlobalVars.ConfToken, d1, d2, ACTION_NAME_EDIT, EDIT_MODULE, CONFIG_PARAMS_RESIZE, String.Format(StringTable.GetText116(), AName))
                        Case CONFIG_MODE_REPORT
                            LogExternalAction(GlobalVars.ConfToken, d1, d2, ACTION_NAME_EDIT, EDIT_MODULE, CONFIG_REPORTPARAMS_RESIZE, String.Format(StringTable.GetText118(), AName))
                        Case Else
                            GlobalVars.ConfToken.ObjectsConfiguration.Reload(AName, ObjectSettings.eReloadType.All)
                            LogExternalAction(GlobalVars.ConfToken, d1, d2, ACTION_NAME_EDIT, EDIT_MODULE, CONFIG_PROPERTIES_RESIZE, String.Format(StringTable.GetText120(), AName))
                    End Select
                    Return True
                Else
                    Throw SaveDao.LastException
                End If
            Else
                ' Non-designers get an Info-level localized error keyed ErrOnlyForDevs, which the
                ' Catch below logs and rethrows.
                Throw New LocalizedException(StringTable.GetText121(), LocalizedException.SeverityTypes.Info, "ErrOnlyForDevs")
            End If
        Catch ex As Exception
            Sentinel.logControllerErrors(ex, Sentinel.eErrorSeverity.Info, CONTROLLER_STATUS, "", "", ApplicationConnectionName, EDIT_MODULE, GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId, Mode)
            LocalizedException.ThrowLocalizedException(ex)
        End Try
    End Function

    ''' <summary>
    ''' Inserts a separator into a form layout next to PropertyName, for designers only. Mode picks
    ''' the stored procedure and the owner parameter: the process id, the report name or the object
    ''' name. Above is sent as BEFORE_AFTER_STEP. Object layouts reload their configuration after a
    ''' successful insert, a False result raises the DataManager's LastException, and the connection
    ''' is closed in Finally.
    ''' </summary>
    Public Shared Function InsertSeparator(Mode As String, Name As String, PropertyName As String, Above As Integer) As Boolean
        Dim info As New BaseCollection
        Dim SaveDao As DataManager = Nothing
        Try
            If GlobalVars.ConfToken.UserSecurity.IsDesigner Then
                SaveDao = New DataManager(GlobalVars.ConfToken.UserSecurity.ConnectionStrings(ApplicationConnectionName))

                Select Case Mode

                    Case CONFIG_MODE_PROCESS

                        info.Add(ACTION_PARAM_ACTION_ID, Name)
                        info.Add(BEFORE_AFTER_PROPERTY, PropertyName)
                        info.Add(BEFORE_AFTER_STEP, Above)

                        If SaveDao.ExecuteStored(INSERT_NEW_SEPARATOR_ACT, info) Then
                            Return True
                        Else
                            Throw SaveDao.LastException
                        End If

                    Case CONFIG_MODE_REPORT

                        info.Add(RPTPARAM_PARAM_REPORTNAME, Name)
                        info.Add(BEFORE_AFTER_PROPERTY, PropertyName)
                        info.Add(BEFORE_AFTER_STEP, Above)

                        If SaveDao.ExecuteStored(INSERT_NEW_SEPARATOR_RPT, info) Then
                            Return True
                        Else
                            Throw SaveDao.LastException
                        End If

                    Case Else

                        info.Add(KEYWORD_NAME, Name)
                        info.Add(PROPERTY_NAME, PropertyName)
                        info.Add(BEFORE_AFTER_STEP, Above)

                        If SaveDao.ExecuteStored(INSERT_NEW_SEPARATOR_DTL, info) Then
                            GlobalVars.ConfToken.ObjectsConfiguration.Reload(Name, ObjectSettings.eReloadType.All)
                            Return True
                        Else
                            Throw SaveDao.LastException
                        End If
                End Select

            Else
                Throw New LocalizedException("Command Only Available For Designers", LocalizedException.SeverityTypes.Info, "ErrOnlyForDevs")
            End If
        Catch ex As Exception
            Sentinel.logControllerErrors(ex, Sentinel.eErrorSeverity.Fatal, CONTROLLER_STATUS, "", "", ApplicationConnectionName, INSERT_NEW_SEPARATOR, GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId, Mode)
            LocalizedException.ThrowLocalizedException(ex)
        Finally
            If Not SaveDao Is Nothing Then
                SaveDao.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Same flow as InsertSeparator, using the placeholder stored procedures and logging failures
    ''' under INSERT_NEW_PLACEHOLDER with Fatal severity.
    ''' </summary>
    Public Shared Function InsertPlaceHolder(Mode As String, Name As String, PropertyName As String, Above As Integer) As Boolean
        Dim info As New BaseCollection
        Dim SaveDao As DataManager = Nothing
        Try
            If GlobalVars.ConfToken.UserSecurity.IsDesigner Then
                SaveDao = New DataManager(GlobalVars.ConfToken.UserSecurity.ConnectionStrings(ApplicationConnectionName))

                Select Case Mode

                    Case CONFIG_MODE_PROCESS

                        info.Add(ACTION_PARAM_ACTION_ID, Name)
                        info.Add(BEFORE_AFTER_PROPERTY, PropertyName)
                        info.Add(BEFORE_AFTER_STEP, Above)

                        If SaveDao.ExecuteStored(INSERT_NEW_PLACEHOLDER_ACT, info) Then
                            Return True
                        Else
                            Throw SaveDao.LastException
                        End If

                    Case CONFIG_MODE_REPORT

                        info.Add(RPTPARAM_PARAM_REPORTNAME, Name)
                        info.Add(BEFORE_AFTER_PROPERTY, PropertyName)
                        info.Add(BEFORE_AFTER_STEP, Above)

                        If SaveDao.ExecuteStored(INSERT_NEW_PLACEHOLDER_RPT, info) Then
                            Return True
                        Else
                            Throw SaveDao.LastException
                        End If

                    Case Else

                        info.Add(KEYWORD_NAME, Name)
                        info.Add(PROPERTY_NAME, PropertyName)
                        info.Add(BEFORE_AFTER_STEP, Above)

                        If SaveDao.ExecuteStored(INSERT_NEW_PLACEHOLDER_DTL, info) Then
                            GlobalVars.ConfToken.ObjectsConfiguration.Reload(Name, ObjectSettings.eReloadType.All)
                            Return True
                        Else
                            Throw SaveDao.LastException
                        End If
                End Select


            Else
                Throw New LocalizedException("Command Only Available For Designers", LocalizedException.SeverityTypes.Info, "ErrOnlyForDevs")
            End If
        Catch ex As Exception
            Sentinel.logControllerErrors(ex, Sentinel.eErrorSeverity.Fatal, CONTROLLER_STATUS, "", "", ApplicationConnectionName, INSERT_NEW_PLACEHOLDER, GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId, Mode)
            LocalizedException.ThrowLocalizedException(ex)
        Finally
            If Not SaveDao Is Nothing Then
                SaveDao.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Lists, for designers, the names of the object's properties whose HasDefinition is False; if
    ''' every property is defined, the list is empty.
    ''' </summary>
    Public Shared Function GetNewProperties(ObjectName As String) As List(Of String)
        Try
            If GlobalVars.ConfToken.UserSecurity.IsDesigner Then
                Dim newprops As New List(Of String)
                For Each prop As ObjectProperty In GlobalVars.ConfToken.ObjectsConfiguration(ObjectName).Properties.Values
                    If Not prop.HasDefinition Then newprops.Add(prop.Name)
                Next
                Return newprops
            Else
                Throw New LocalizedException("Command Only Available For Designers", LocalizedException.SeverityTypes.Info, "ErrOnlyForDevs")

            End If
        Catch ex As Exception
            Sentinel.logControllerErrors(ex, Sentinel.eErrorSeverity.Info, CONTROLLER_STATUS, ObjectName, "", "", GET_NEW_PROPERTIES, GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId, "")
            LocalizedException.ThrowLocalizedException(ex)
        End Try
    End Function

    ''' <summary>
    ''' Adds a database column to an object's table and registers it as a form property, for
    ''' designers only. FieldType is the numeric EFieldTypeTemplate value, and the object's
    ''' connection is used, along with its TableName unless TableName is given. After the column is
    ''' added, the configuration is reloaded so the new column appears in Properties, which
    ''' AddNewProperties then reads.
    ''' </summary>
    Public Shared Function AddNewFields(ObjectName As String, FieldName As String, FieldType As Integer, Optional TableName As String = "") As Boolean
        Dim ConnString As String = ""
        Try

            If GlobalVars.ConfToken.UserSecurity.IsDesigner Then

                Dim FieldTypeTemplate As EFieldTypeTemplate
                ' Enum.TryParse accepts any integer text, including numbers with no named member,
                ' so a FieldType of 12 or -1 passes this check and is then rejected by Case Else
                ' below.
                If Not [Enum].TryParse(Of EFieldTypeTemplate)(FieldType.ToString, FieldTypeTemplate) Then
                    Throw New LocalizedException("Invalid field type", LocalizedException.SeverityTypes.Error)
                End If

                Dim ObjConfig As ObjectSettings = GlobalVars.ConfToken.ObjectsConfiguration(ObjectName)
                Dim dao As New DataManager(ObjConfig.ConnStringId)
                ConnString = ObjConfig.ConnStringId
                If Util.IsBlank(TableName) Then TableName = ObjConfig.TableName
                Dim field As FieldSettings = Nothing
                ' Each template maps to a FieldSettings with a fixed type and size. Text lengths
                ' are 50, 100, 250 and 1000; -1 is used for unlimited text and for types without a
                ' length. The two decimals use precision and scale 18/2 or 18/4. All other
                ' constructor arguments are identical in every case.
                Select Case FieldTypeTemplate

                    Case EFieldTypeTemplate.Varchar50
                        field = New FieldSettings(dao, FieldName, False, False, True, GetType(String), False, TableName, 50, False, DbType.String, 0, 0)
                    Case EFieldTypeTemplate.Varchar100
                        field = New FieldSettings(dao, FieldName, False, False, True, GetType(String), False, TableName, 100, False, DbType.String, 0, 0)
                    Case EFieldTypeTemplate.Varchar250
                        field = New FieldSettings(dao, FieldName, False, False, True, GetType(String), False, TableName, 250, False, DbType.String, 0, 0)
                    Case EFieldTypeTemplate.Varchar1000
                        field = New FieldSettings(dao, FieldName, False, False, True, GetType(String), False, TableName, 1000, False, DbType.String, 0, 0)
                    Case EFieldTypeTemplate.VarcharMAX
                        field = New FieldSettings(dao, FieldName, False, False, True, GetType(String), False, TableName, -1, False, DbType.String, 0, 0)
                    Case EFieldTypeTemplate.Integer32
                        field = New FieldSettings(dao, FieldName, False, False, True, GetType(Int32), False, TableName, -1, False, DbType.Int32, 0, 0)

                    Case EFieldTypeTemplate.Decimal182
                        field = New FieldSettings(dao, FieldName, False, False, True, GetType(Decimal), False, TableName, -1, False, DbType.Decimal, 18, 2)
                    Case EFieldTypeTemplate.Decimal184
                        field = New FieldSettings(dao, FieldName, False, False, True, GetType(Decimal), False, TableName, -1, False, DbType.Decimal, 18, 4)

                    Case EFieldTypeTemplate.Bit
                        field = New FieldSettings(dao, FieldName, False, False, True, GetType(Boolean), False, TableName, -1, False, DbType.Boolean, 0, 0)

                    Case EFieldTypeTemplate.DateOnly
                        field = New FieldSettings(dao, FieldName, False, False, True, GetType(DateTime), False, TableName, -1, False, DbType.Date, 0, 0)
                    Case EFieldTypeTemplate.DateWithTime
                        field = New FieldSettings(dao, FieldName, False, False, True, GetType(DateTime), False, TableName, -1, False, DbType.DateTime, 0, 0)
                    Case Else
                        Throw New LocalizedException(StringTable.GetText138(), LocalizedException.SeverityTypes.Error)
                End Select

                ' AddColumnToTable reports failure through LastException rather than a return
                ' value, so LastException is checked before the configuration is reloaded.
                dao.AddColumnToTable(field)
                If Not dao.LastException Is Nothing Then
                    Throw dao.LastException
                End If

                GlobalVars.ConfToken.ObjectsConfiguration.Reload(ObjectName)
                ' The result of AddNewProperties for the single new field becomes this method's
                ' result.
                Return AddNewProperties(ObjectName, New String() {FieldName})
            Else
                Throw New LocalizedException("Command Only Available For Designers", LocalizedException.SeverityTypes.Info, "ErrOnlyForDevs")
            End If
        Catch ex As Exception
            Sentinel.logControllerErrors(ex, Sentinel.eErrorSeverity.Info, CONTROLLER_STATUS, ObjectName, "", ConnString, ERR_NEW_COLUMN_TO_TABLE, GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId, "Field: " & FieldName)
            LocalizedException.ThrowLocalizedException(ex)
        End Try
    End Function

    ''' <summary>
    ''' Creates a form property with no underlying column, for designers only, by inserting a
    ''' configuration row through an EntityObject. It is placed after the existing defined
    ''' properties: in the next column for collection objects, below the lowest field otherwise.
    ''' </summary>
    Public Shared Function AddNewDetachedProperty(ObjectName As String, PropertyName As String, PropertyLabel As String) As Boolean
        Dim ConnString As String = ""
        Try
            If GlobalVars.ConfToken.UserSecurity.IsDesigner Then
                Dim PosiXactual As Integer = 0
                Dim PosiIncremental As Integer = 0
                ' For collections, PosiXactual becomes one past a defined property's PositionX
                ' whenever that PositionX exceeds the current value. Example: defined properties
                ' at X 0, 2 and 1 give 0, then 3, then 3. For single-record layouts,
                ' PosiIncremental is the greatest PositionY plus Height, e.g. fields at Y 0 with
                ' height 1 and Y 1 with height 3 give 4.
                If GlobalVars.ConfToken.ObjectsConfiguration(ObjectName).IsCollection Then
                    For Each item1 As ObjectProperty In GlobalVars.ConfToken.ObjectsConfiguration(ObjectName).Properties.Values
                        If item1.HasDefinition AndAlso item1.PositionX > PosiXactual Then
                            PosiXactual = item1.PositionX + 1
                        End If
                    Next
                Else
                    For Each item1 As ObjectProperty In GlobalVars.ConfToken.ObjectsConfiguration(ObjectName).Properties.Values
                        If item1.HasDefinition AndAlso PosiIncremental < item1.PositionY + item1.Height Then
                            PosiIncremental = item1.PositionY + item1.Height
                        End If
                    Next
                End If
                ConnString = GlobalVars.ConfToken.ObjectsConfiguration(ObjectName).ConnStringId

                ' The new row gets the object, property name, label, type 4, height 1, the
                ' object's Offline flag and two values taken from StringTable entries; its X/Y
                ' placement follows the layout kind computed above.
                Dim dao As New EntityObject(StringTable.GetText141(), GlobalVars.ConfToken)
                dao.Item(KEYWORD_NAME) = ObjectName
                dao.Item(PROPERTY_NAME) = PropertyName
                dao.Item("Label") = PropertyLabel
                dao.Item(StringTable.GetText143()) = True
                dao.Item(StringTable.GetText144()) = StringTable.GetText145()
                dao.Item("Type") = 4
                dao.Item("Height") = 1
                dao.Item("Offline") = GlobalVars.ConfToken.ObjectsConfiguration(ObjectName).Offline

                If GlobalVars.ConfToken.ObjectsConfiguration(ObjectName).IsCollection Then
                    dao.Item("PositionX") = PosiXactual
                    dao.Item("PositionY") = 0
                    PosiXactual += 1
                Else
                    dao.Item("PositionX") = 0
                    dao.Item("PositionY") = PosiIncremental
                    PosiIncremental += CInt(dao.Item("Height"))
                End If

                ' Insert is called with True, and a failure is wrapped in an error carrying the
                ' property name in upper case.
                If dao.Insert(True) = False Then
                    Throw New LocalizedException(dao.LastException, "Error adding property [{0}]", New String() {PropertyName.ToUpper})
                Else

                    Return True


                End If
            Else
                Throw New LocalizedException("Command Only Available For Designers", LocalizedException.SeverityTypes.Info, "ErrOnlyForDevs")
            End If
        Catch ex As Exception
            Sentinel.logControllerErrors(ex, Sentinel.eErrorSeverity.Info, CONTROLLER_STATUS, ObjectName, "", ConnString, ERR_NEW_PROPERTY, GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId, StringTable.GetText153() & PropertyName)
            LocalizedException.ThrowLocalizedException(ex)
        End Try
    End Function

    ''' <summary>
    ''' Creates configuration rows for existing properties of an object, for designers only, placing
    ''' them after the already defined properties by the same position rules as
    ''' AddNewDetachedProperty. Each row copies the property's control type and its Locked and
    ''' Required flags. Collection objects also copy column details from their child object through
    ''' GetAddFieldInfo.
    ''' </summary>
    Public Shared Function AddNewProperties(ObjectName As String, Properties() As String) As Boolean
        Try
            If GlobalVars.ConfToken.UserSecurity.IsDesigner Then
                Dim PosiXactual As Integer = 0
                Dim PosiIncremental As Integer = 0
                If GlobalVars.ConfToken.ObjectsConfiguration(ObjectName).IsCollection Then
                    For Each item1 As ObjectProperty In GlobalVars.ConfToken.ObjectsConfiguration(ObjectName).Properties.Values
                        If item1.HasDefinition AndAlso item1.PositionX > PosiXactual Then
                            PosiXactual = item1.PositionX + 1
                        End If
                    Next
                Else
                    For Each item1 As ObjectProperty In GlobalVars.ConfToken.ObjectsConfiguration(ObjectName).Properties.Values
                        If item1.HasDefinition AndAlso PosiIncremental < item1.PositionY + item1.Height Then
                            PosiIncremental = item1.PositionY + item1.Height
                        End If
                    Next
                End If

                Dim SetupDao As New DataManager(GlobalVars.ConfToken.UserSecurity.ConnectionStrings(ApplicationConnectionName))

                ' IsLast is True when p equals the array's last element, and Insert receives that
                ' flag. Example: for A, B, C, Insert receives False, False, True.
                For Each p As String In Properties

                    Dim IsLast As Boolean = False
                    If p = Properties(Properties.Length - 1) Then IsLast = True

                    ' Each name gets its own EntityObject on the property configuration table,
                    ' filled from the property's entry in the reloaded configuration.
                    Dim dao As New EntityObject("Sys_ObjectsPropertyConfig", GlobalVars.ConfToken)

                    Dim Prop As ObjectProperty = GlobalVars.ConfToken.ObjectsConfiguration(ObjectName).Properties(p)
                    dao.Item(KEYWORD_NAME) = ObjectName
                    dao.Item(PROPERTY_NAME) = p
                    dao.Item("Type") = 4
                    dao.Item("Height") = 1
                    dao.Item("Label") = p
                    dao.Item(StringTable.GetText144()) = Prop.ControlType
                    dao.Item("Locked") = Prop.Locked
                    dao.Item("Required") = Prop.IsRequired
                    dao.Item("Offline") = GlobalVars.ConfToken.ObjectsConfiguration(ObjectName).Offline
                    ' Collection objects lay properties out side by side, with PositionX growing
                    ' by one per property. GetAddFieldInfo runs first, so the placement values set
                    ' afterwards replace any it copied.
                    If GlobalVars.ConfToken.ObjectsConfiguration(ObjectName).IsCollection Then

                        GetAddFieldInfo(SetupDao, dao, ObjectName, p)

                        dao.Item("PositionX") = PosiXactual
                        dao.Item("PositionY") = 0
                        PosiXactual += 1
                    Else
                        ' Single-record layouts stack properties downwards. PosiIncremental grows
                        ' by the height 1 set above before the control-type check. A property of
                        ' the StringTable.GetText157 control type then gets type 12 and height 3,
                        ' but the increment already applied for it is 1.
                        dao.Item("PositionX") = 0
                        dao.Item("PositionY") = PosiIncremental
                        PosiIncremental += CInt(dao.Item("Height"))

                        If Prop.ControlType = StringTable.GetText157() Then
                            dao.Item("Type") = 12
                            dao.Item("Height") = 3
                        End If
                    End If

                    If dao.Insert(IsLast) = False Then
                        Throw New LocalizedException(dao.LastException, StringTable.GetText158(), New String() {p.ToUpper})
                    End If
                Next
            Else
                Throw New LocalizedException("Command Only Available For Designers", LocalizedException.SeverityTypes.Info, "ErrOnlyForDevs")
            End If
            ' Return True is reached only after every insert has succeeded, because the
            ' non-designer branch throws.
            Return True
        Catch ex As Exception
            Sentinel.logControllerErrors(ex, Sentinel.eErrorSeverity.Info, CONTROLLER_STATUS, ObjectName, "", ApplicationConnectionName, ERR_NEW_PROPERTIES, GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId, "")
            LocalizedException.ThrowLocalizedException(ex)
        End Try
    End Function

    ''' <summary>
    ''' Copies column settings for a property from the collection's DefaultChild into the new
    ''' configuration row, when the child defines that property. GET_ADD_FIELD_INFO runs with the
    ''' child name and property name as NVarChar(100) SqlClient parameters. Every column of the
    ''' first row is copied by name except the seven names from the StringTable entries in the Case;
    ''' no row means nothing is copied.
    ''' </summary>
    Private Shared Sub GetAddFieldInfo(SetupDao As DataManager, dao As EntityObject, ObjectName As String, propertyname As String)
        Dim fldDaoName As String = GlobalVars.ConfToken.ObjectsConfiguration(ObjectName).DefaultChild
        If GlobalVars.ConfToken.ObjectsConfiguration(fldDaoName).Properties(propertyname).HasDefinition Then
            Dim Params As New List(Of DbParameter)
            Params.Add(New SqlClient.SqlParameter(StringTable.GetText160(), SqlDbType.NVarChar, 100) With {.Value = fldDaoName})
            Params.Add(New SqlClient.SqlParameter(StringTable.GetText161(), SqlDbType.NVarChar, 100) With {.Value = propertyname})
            Dim dt As DataTable = SetupDao.DataTable(GET_ADD_FIELD_INFO, Params)
            If dt.Rows.Count > 0 Then
                Dim row As DataRow = dt.Rows(0)
                For Each col As DataColumn In dt.Columns
                    Select Case col.ColumnName.ToLower
                        Case StringTable.GetText163(), StringTable.GetText164(), StringTable.GetText165(), StringTable.GetText166(), StringTable.GetText167(), StringTable.GetText168(), StringTable.GetText169()
                            Continue For
                        Case Else
                            dao.Item(col.ColumnName) = row.Item(col.ColumnName)
                    End Select
                Next
            End If

        End If
    End Sub

    ''' <summary>
    ''' Evaluates all configured dependencies of a form at once, for the whole set of submitted
    ''' values. The configuration comes from the process, the report or the object, in that
    ''' priority, and an empty list is returned when none is named. Each dependency of each property
    ''' flagged CauseRefresh yields one FormAction, but only when the submitted values include the
    ''' triggering property.
    ''' </summary>
    Private Shared Function ProcessParams(ByVal ObjectName As String, ByVal ProcessName As String, ByVal ReportName As String, ByVal IsNew As Boolean, IsView As Boolean, ByVal Properties() As KeyValuePairs) As List(Of FormAction)

        Dim lst As New List(Of FormAction)
        Dim ParamsCfg As ObjectPropertyCollection = Nothing

        If Not Util.IsBlank(ProcessName) Then
            Try
                ParamsCfg = New ProcessConfig(ProcessName).Params
            Catch ex As Exception
                Throw New LocalizedException(ex, ERR_PARAMS_ACTION_XTRNAL_PROCESS, New String() {ProcessName})
            End Try
        ElseIf Not Util.IsBlank(ReportName) Then
            Try
                ParamsCfg = New ReportSettings(ReportName).Params
            Catch ex As Exception
                Throw New LocalizedException(ex, ERR_PARAMS_ACTION_XTRNAL_REPORT, New String() {ReportName})
            End Try
        ElseIf Not Util.IsBlank(ObjectName) Then
            ParamsCfg = GlobalVars.ConfToken.ObjectsConfiguration(ObjectName).Properties
        End If

        If ParamsCfg Is Nothing Then
            Return lst
        End If


        ' The submitted pairs become a BaseCollection converted in place to SQL form, and that
        ' same collection is shared by all the ExecuteDependencies calls below.
        Dim ValuesCollection As BaseCollection = Util.KeyValuePairsToCollection(Properties)
        Dim ComparedProperites = ProcessParamValuesToSQL(ParamsCfg, ValuesCollection)

        For Each prop As ObjectProperty In ParamsCfg.Values
            If prop.CauseRefresh Then
                For Each dp As Object In prop.DependingProperties
                    Dim dependantProp As ObjectDependantProperty = CType(dp, ObjectDependantProperty)
                    If ComparedProperites.ContainsKey(prop.Name) Then
                        ' IsView is passed as ExecuteDependencies' onlyData, so view mode computes
                        ' only custom property, visibility, value and class changes. The trigger's
                        ' converted value is passed as text for the value-list comparisons.
                        Dim fa As FormAction = ExecuteDependencies(dependantProp, ParamsCfg(dependantProp.DependantPropertyName), ComparedProperites, ComparedProperites(prop.Name).ToString, IsView, IsNew)
                        lst.Add(fa)
                    End If


                Next
            End If

        Next

        Return lst

    End Function

    ''' <summary>
    ''' Public entry for the whole-form ProcessParams that logs failures and rethrows them as
    ''' localized exceptions.
    ''' </summary>
    Public Shared Function ProcessAllDependencies(ObjectName As String, ProcessName As String, ReportName As String, IsNew As Boolean, IsView As Boolean, Properties() As KeyValuePairs) As List(Of FormAction)
        Try

            Return ProcessParams(ObjectName, ProcessName, ReportName, IsNew, IsView, Properties)

        Catch ex As Exception
            Sentinel.logControllerErrors(ex, Sentinel.eErrorSeverity.Info, CONTROLLER_STATUS, ObjectName, "", ApplicationConnectionName, GET_DEPENDENCIES_ACTION, GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId, "")
            LocalizedException.ThrowLocalizedException(ex)
        End Try
    End Function

    ''' <summary>
    ''' Runs the whole-form dependency evaluation for several rows and stores each row's FormAction
    ''' list under its RowId. Rows without Properties are skipped, view mode is never used, and
    ''' errors are not caught here.
    ''' </summary>
    Public Shared Function ProcessAllListDependencies(ObjectRowDependency As List(Of ObjectRowDependencyHelper)) As BaseCollection
        Dim lst As New BaseCollection
        For Each ObjectDependency As ObjectRowDependencyHelper In ObjectRowDependency
            If Not IsNothing(ObjectDependency.Properties) Then
                lst.Add(ObjectDependency.RowId, ProcessParams(ObjectDependency.ObjectName, "", "", ObjectDependency.IsNew, False, ObjectDependency.Properties))
            End If
        Next
        Return lst
    End Function

    ''' <summary>
    ''' Handles a change of one field. First the property's OnChangeProcessName, if any, runs with
    ''' the editable form values. Then each configured dependency of the property is evaluated and
    ''' merged into the process's actions, so both sources come back in one list.
    ''' </summary>
    Public Shared Function ProcessDependencies(ByVal ObjectName As String, ByVal ProcessName As String, ByVal ReportName As String, ByVal PropertyName As String, Properties() As KeyValuePairs) As List(Of FormAction)
        Try

            Dim mylist As New List(Of FormAction)

            ' Params comes from the process, the report or the object, in that priority; if none
            ' of them is named, Params stays Nothing and the indexing below ends in the Catch.
            Dim Params As ObjectPropertyCollection = Nothing

            If Not (Util.IsBlank(ProcessName)) Then
                Try
                    Params = New ProcessConfig(ProcessName).Params
                Catch ex As Exception
                    Throw New LocalizedException(ex, ERR_PARAMS_ACTION_XTRNAL_PROCESS, New String() {ProcessName})
                End Try
            ElseIf Not (Util.IsBlank(ReportName)) Then
                Try
                    Params = New ReportSettings(ReportName).Params
                Catch ex As Exception
                    Throw New LocalizedException(ex, ERR_PARAMS_ACTION_XTRNAL_REPORT, New String() {ReportName})
                End Try
            ElseIf Not (Util.IsBlank(ObjectName)) Then
                Params = GlobalVars.ConfToken.ObjectsConfiguration(ObjectName).Properties
            End If



            If Not Util.IsBlank(Params(PropertyName).OnChangeProcessName) Then
                Dim ValuesCollection As New BaseCollection

                ' Only properties the client can edit and view, and that are not client-read-only,
                ' are forwarded. Blank values become DBNull.Value; the rest are converted by the
                ' configured DataType. CTL_BANDERA becomes a Guid, and CTL_TIMESPAN a TimeSpan,
                ' checked with TryParse first so bad input gives a readable error. Types
                ' containing DefaultCurrentTime are read as dates; anything else goes through
                ' Convert.ChangeType with invariant culture.
                For Each p As KeyValuePairs In Properties
                    If Params(p.Key).ClientReadOnly = False AndAlso Params(p.Key).CanEdit AndAlso Params(p.Key).CanView Then

                        If Util.IsBlank(p.Value) Then
                            ValuesCollection.Add(p.Key, DBNull.Value)
                        Else

                            If Params.Item(p.Key).DataType.ToString.ToLower = CTL_BANDERA Then
                                ValuesCollection.Add(p.Key, System.Guid.Parse(p.Value.ToString()))

                            ElseIf Params.Item(p.Key).DataType.ToString.ToLower = CTL_TIMESPAN Then
                                Dim val As TimeSpan
                                If Not TimeSpan.TryParse(p.Value.ToString(), val) Then
                                    Throw New LocalizedException("Timepicker con valor incorrecto", LocalizedException.SeverityTypes.Error)
                                End If
                                ValuesCollection.Add(p.Key, TimeSpan.Parse(p.Value.ToString(), CultureInfo.InvariantCulture))

                            ElseIf Params.Item(p.Key).DataType.ToString.ToLower.Contains(DefaultCurrentTime) Then
                                Dim val As Date

                                ' CDate parses the text with the current culture after every Z is
                                ' removed, and the date is then changed to the configured type.
                                val = CDate(p.Value.ToString().Replace("Z", ""))

                                ValuesCollection.Add(p.Key, Convert.ChangeType(val, System.Type.GetType(Params.Item(p.Key).DataType), CultureInfo.InvariantCulture))
                            Else
                                ValuesCollection.Add(p.Key, Convert.ChangeType(p.Value, System.Type.GetType(Params.Item(p.Key).DataType), CultureInfo.InvariantCulture))
                            End If

                        End If
                    End If

                Next

                ' The change process gets the object, process, report and changed property names
                ' plus the converted values. No entity is passed, so its Params come from those
                ' names.
                mylist = ProcessDependencies(Params.Item(PropertyName).OnChangeProcessName, New FormSender() With {.ObjectName = ObjectName,
                                                                                                             .ProcessName = ProcessName,
                                                                                                             .ReportName = ReportName,
                                                                                                             .PropertyName = PropertyName,
                                                                                                             .FormValues = ValuesCollection
                                                 })


                ' Non-blank SQL from the change process is encrypted in place, matching the
                ' encrypted SQL that ExecuteDependencies returns, so both sources deliver list SQL
                ' in the same form.
                Dim Enc As New Encryption
                For Each act As FormAction In mylist
                    If act.changeSQL AndAlso Not Util.IsBlank(act.newSQL) Then
                        act.newSQL = Enc.Encrypt(act.newSQL)
                    End If
                Next

            End If

            ' Configured dependencies use all submitted values converted to SQL form, including
            ' fields filtered out above, with the changed property's converted value as the
            ' comparison text. ExecuteDependencies runs with its defaults, onlyData False and
            ' IsNew True.
            Dim DependingProperties As ArrayList = Params(PropertyName).DependingProperties
            Dim KeyValues As BaseCollection = Util.KeyValuePairsToCollection(Properties)
            Dim ComparedProperites = ProcessParamValuesToSQL(Params, KeyValues)

            For Each depProp As ObjectDependantProperty In DependingProperties

                Dim fa As FormAction = ExecuteDependencies(depProp, Params(depProp.DependantPropertyName), ComparedProperites, ComparedProperites(PropertyName).ToString)

                'si ya existe la propiedad dependiente del proceso inicial, actualizamos los datos
                Dim existFa = mylist.Find(Function(a) a.PropertyName = fa.PropertyName)
                ' When the list already holds an action for the same property, only the parts this
                ' dependency changes are copied onto it, each with its change flag set. Those
                ' parts are class, enabled, value, visibility, SQL with its items, and custom
                ' property with its items. Otherwise the dependency's action is added. Example: a
                ' process hides field B and a dependency sets B's value, giving one action that
                ' does both.
                If existFa Is Nothing Then
                    mylist.Add(fa)
                Else
                    If fa.changeClass Then
                        existFa.changeClass = True
                        existFa.newClass = fa.newClass
                    End If
                    If fa.changeEnabled Then
                        existFa.changeEnabled = True
                        existFa.newEnabled = fa.newEnabled
                    End If
                    If fa.changeValue Then
                        existFa.changeValue = True
                        existFa.newValue = fa.newValue
                    End If
                    If fa.changeVisibility Then
                        existFa.changeVisibility = True
                        existFa.newVisibility = fa.newVisibility
                    End If
                    If fa.changeSQL Then
                        existFa.changeSQL = True
                        existFa.newSQL = fa.newSQL
                        existFa.newSqlItems = fa.newSqlItems
                    End If
                    If fa.changeCustomProperty Then
                        existFa.changeCustomProperty = True
                        existFa.newCustomProperty = fa.newCustomProperty
                        existFa.newSqlItems = fa.newSqlItems
                    End If
                End If


            Next

            Return mylist
        Catch ex As Exception
            Sentinel.logControllerErrors(ex, Sentinel.eErrorSeverity.Info, CONTROLLER_STATUS, ObjectName, "", ApplicationConnectionName, StringTable.GetText175(), GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId, String.Format(StringTable.GetText176(), PropertyName))
            LocalizedException.ThrowLocalizedException(ex)
        End Try
    End Function

    ''' <summary>
    ''' Evaluates dependencies between the filters of a saved search when one filter changes,
    ''' returning FilterActions with new list SQL for dependent filters. The search is found by
    ''' SearchId among the filters loaded for the object, or for its DefaultChild when the object is
    ''' a collection. An unknown SearchId leaves the parameter set empty, so no actions are
    ''' produced.
    ''' </summary>
    Public Shared Function ProcessFilterDependencies(ByVal SearchId As String, ByVal ObjectName As String, ByVal PropertyObjectName As String, ByVal PropertyName As String, Properties() As KeyValuePairs) As List(Of FilterAction)

        Try

            Dim mylist As New List(Of FilterAction)

            Dim cleanName As String = ObjectName
            If GlobalVars.ConfToken.ObjectsConfiguration(ObjectName).IsCollection Then cleanName = GlobalVars.ConfToken.ObjectsConfiguration(ObjectName).DefaultChild

            Dim EditParams As New ObjectPropertyCollection
            ' List.LoadFilters supplies the object's saved searches, and a blank name yields an
            ' empty collection.
            Dim SrchConfig As SearchSettingsCollection = If(Not Util.IsBlank(cleanName), List.LoadFilters(cleanName), New SearchSettingsCollection())
            Dim SrchParams As New SearchPropertyCollection
            For Each item1 As SearchSettings In SrchConfig.Values
                If item1.SearchId = SearchId Then
                    SrchParams = item1.Properties
                    Exit For
                End If
            Next

            Dim dpCol As New ArrayList
            ' Every search property contributes its Config to EditParams. The changed filter is
            ' identified by both object and property name, since each search property carries its
            ' own ObjectName.
            For Each srchparam As SearchProperty In SrchParams.Values
                EditParams.Add(srchparam.Config)
                If srchparam.ObjectName = PropertyObjectName AndAlso srchparam.PropertyName = PropertyName Then
                    dpCol = srchparam.DependingFilterProperties
                End If
            Next


            For Each dp As Object In dpCol
                Dim dependantProp As ObjectDependantFilterProperty = CType(dp, ObjectDependantFilterProperty)
                ' Values are keyed through Util.KeyValuePairsToUniqueKeyCollection rather than the
                ' plain conversion used for forms. Merging matches on both property and object
                ' name and takes over only SQL changes.
                Dim FA As FilterAction = ExecuteDependencies(dependantProp, SrchParams, EditParams, Util.KeyValuePairsToUniqueKeyCollection(Properties))

                ' si ya existe la propiedad dependiente del proceso inicial, actualizamos los datos
                Dim existFa = mylist.Find(Function(a) a.PropertyName = FA.PropertyName And a.ObjectName = FA.ObjectName)
                If existFa Is Nothing Then
                    mylist.Add(FA)
                Else
                    If FA.changeSQL Then
                        existFa.changeSQL = True
                        existFa.newSQL = FA.newSQL
                        existFa.newSqlItems = FA.newSqlItems
                    End If

                End If
            Next

            Return mylist
        Catch ex As Exception
            Sentinel.logControllerErrors(ex, Sentinel.eErrorSeverity.Info, CONTROLLER_STATUS, ObjectName, "", ApplicationConnectionName, GET_FILTER_DEPENDENCIES, GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId, String.Format(StringTable.GetText176(), PropertyName))
            LocalizedException.ThrowLocalizedException(ex)
        End Try

    End Function

    ''' <summary>
    ''' Runs the property's encrypted SQLValidator against the submitted values. It returns False
    ''' only when the validator's result is non-blank and equals 0 or False; a blank or null result,
    ''' or any other value, counts as valid. Multi-dropdown values are checked item by item through
    ''' the four-argument ProcessParams.
    ''' </summary>
    Public Shared Function ValidateProperty(ByVal ObjectName As String, ByVal ProcessName As String, ByVal ReportName As String, ByVal PropertyName As String, Properties() As KeyValuePairs) As Boolean
        Try

            Dim ConfigProp As ObjectProperty = Nothing
            Dim encr As New Encryption

            Dim ValidatorSQL As String

            Dim Params As ObjectPropertyCollection = Nothing

            If Not (Util.IsBlank(ProcessName)) Then

                Try
                    Params = New ProcessConfig(ProcessName).Params
                Catch ex As Exception
                    Throw New LocalizedException(ex, ERR_PARAMS_ACTION_XTRNAL_PROCESS, New String() {ProcessName})
                End Try
            ElseIf Not (Util.IsBlank(ReportName)) Then
                Try
                    Params = New ReportSettings(ReportName).Params
                Catch ex As Exception
                    Throw New LocalizedException(ex, ERR_PARAMS_ACTION_XTRNAL_REPORT, New String() {ReportName})
                End Try
            ElseIf Not (Util.IsBlank(ObjectName)) Then
                Params = GlobalVars.ConfToken.ObjectsConfiguration(ObjectName).Properties

            End If


            ConfigProp = Params(PropertyName)

            ' The validator runs on the property's own connection, not the object's.
            Dim dao = New DataManager(ConfigProp.ConnStringId)

            ValidatorSQL = encr.DeCrypt(ConfigProp.SQLValidator)

            ' Submitted values are converted to SQL form before being substituted into the
            ' validator.
            Dim ValuesProcessCollection As BaseCollection = ProcessParamValuesToSQL(Params, Util.KeyValuePairsToCollection(Properties))

            Dim vresult = ProcessParams(ValidatorSQL, ValuesProcessCollection, dao, Params)

            If Not Util.IsBlank(vresult) AndAlso (vresult = 0 OrElse vresult = False) Then
                Return False
            End If

            Return True

        Catch ex As Exception
            Sentinel.logControllerErrors(ex, Sentinel.eErrorSeverity.Info, CONTROLLER_STATUS, ObjectName, "", ApplicationConnectionName, VALIDATE_PROPERTY, GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId, String.Format(StringTable.GetText176(), PropertyName))
            LocalizedException.ThrowLocalizedException(ex)
        End Try
    End Function

    ''' <summary>
    ''' Converts each submitted value whose key is a configured parameter into its SQL form, using
    ''' SQLUtilities.ParseSQLValue with the parameter's lower-cased DataType. The entry is
    ''' overwritten in the same collection, which is also returned. Keys without configuration keep
    ''' their raw values. Any conversion error becomes a localized 'Wrong value for param' naming
    ''' the key.
    ''' </summary>
    Private Shared Function ProcessParamValuesToSQL(Params As ObjectPropertyCollection, ByRef ValuesCollection As BaseCollection) As BaseCollection
        For n As Integer = 0 To ValuesCollection.Count - 1
            Try
                If Params.Contains(ValuesCollection.Keys(n)) Then
                    ValuesCollection(ValuesCollection.Keys(n)) = SQLUtilities.ParseSQLValue(ValuesCollection(ValuesCollection.Keys(n)), Params(ValuesCollection.Keys(n)).DataType.ToString.ToLower, False)
                End If
            Catch ex As Exception
                Throw New LocalizedException("Wrong value for param '{0}'", {ValuesCollection.Keys(n)})
            End Try
        Next

        Return ValuesCollection
    End Function

    ''' <summary>
    ''' Builds the FormAction one dependency produces for its dependent property. The sections run
    ''' in a fixed order on one DataManager: custom property, enabled, visibility, required, list
    ''' SQL, value, CSS class. onlyData skips enabled, required and list SQL, and the value section
    ''' runs only for new records or properties detached from the database. After each dependency
    ''' query, a LastException is recorded through SetError instead of stopping the evaluation.
    ''' </summary>
    Private Shared Function ExecuteDependencies(depProp As ObjectDependantProperty, prop As ObjectProperty, ValuesCollection As BaseCollection, PropValue As String, Optional onlyData As Boolean = False, Optional IsNew As Boolean = True) As FormAction

        'Inicialización del formAction donde se recogen los datos
        Dim returnAction As New FormAction With {
            .PropertyName = depProp.DependantPropertyName,
            .TriggerPropertyName = depProp.PropertyName
        }

        Dim DpDM As DataManager
        'Establer si la dependencia pasa por otra conexión

        Dim Cnx As String = depProp.ConnStringId
        ' The dependency may name its connection through placeholders; the two-argument
        ' ProcessParams fills them from the form values before the user's connection is looked up.
        If Cnx.Contains(ParentCurrentOwnerVar) Then
            Cnx = ProcessParams(Cnx, ValuesCollection)
        End If
        DpDM = New DataManager(GlobalVars.ConfToken.UserSecurity.ConnectionStrings(Cnx))

        'Valor personalizado de metadatos
        If Not Util.IsBlank(depProp.SQLCustomProperty) OrElse (Not Util.IsBlank(depProp.PropertyValue) AndAlso Not Util.IsBlank(depProp.CusPropName)) Then
            ' A custom property swaps the dependent field's configuration. An SQLCustomProperty
            ' query returns the name of the property to use, and an empty result falls back to the
            ' configured property. Otherwise PropertyValue is a '|' separated list compared
            ' case-insensitively with the trigger value. Example: PropertyValue 'A|B' with value
            ' 'b' selects CusPropName, while value 'C' keeps the configured property.
            returnAction.changeCustomProperty = True
            Dim FilterCustomProp_SQL As String = ""
            If Not Util.IsBlank(depProp.SQLCustomProperty) Then
                Dim myCusPropSQL As String = ProcessParams(depProp.SQLCustomProperty, ValuesCollection)
                Dim myCusPropName As String = DpDM.GetValue(myCusPropSQL).ToString()

                If Not Util.IsBlank(DpDM.LastException) Then
                    SetError(myCusPropSQL, DpDM.LastException.Message, DependencyType.CustomProperty, returnAction)

                End If

                If Not String.IsNullOrEmpty(myCusPropName) Then
                    returnAction.newCustomProperty = New ObjectProperty(myCusPropName)
                Else
                    returnAction.newCustomProperty = GlobalVars.ConfToken.ObjectsConfiguration(depProp.ObjectName).Properties(depProp.DependantPropertyName)
                End If

            ElseIf Not Util.IsBlank(depProp.PropertyValue) AndAlso Not Util.IsBlank(depProp.CusPropName) Then

                Dim dtValues = depProp.PropertyValue.Split("|"c)
                Dim isCommon As Boolean = False
                For Each subItem As String In dtValues
                    If subItem.ToLower = PropValue.ToLower Then
                        isCommon = True
                        returnAction.newCustomProperty = New ObjectProperty(depProp.CusPropName)
                        Exit For
                    End If
                Next
                If Not isCommon Then
                    returnAction.newCustomProperty = GlobalVars.ConfToken.ObjectsConfiguration(depProp.ObjectName).Properties(depProp.DependantPropertyName)
                End If

            End If

            ' When the chosen property is a dropdown or multi-dropdown, its list is loaded at once
            ' on its own connection, preferring _SQLEditSentence over _SQlSentence; an empty
            ' result leaves newSqlItems unset.
            If returnAction.newCustomProperty.ControlType = CTRL_DROPDOWN OrElse returnAction.newCustomProperty.ControlType = CTRL_MULTIDROPDOWN Then

                Dim dpsql_filter As New DataManager(returnAction.newCustomProperty.ConnStringId)
                FilterCustomProp_SQL = returnAction.newCustomProperty._SQlSentence

                If Not Util.IsBlank(returnAction.newCustomProperty._SQLEditSentence) Then
                    FilterCustomProp_SQL = returnAction.newCustomProperty._SQLEditSentence
                End If

                Dim Dtb As DataTable = dpsql_filter.DataTable(FilterCustomProp_SQL)

                If Dtb IsNot Nothing AndAlso Dtb.Rows.Count > 0 Then
                    returnAction.newSqlItems = SQLUtilities.DataTableToList(Dtb, GlobalVars.ConfToken)
                End If
            End If

        End If

        ' Enabled: an SQLEnabled query takes precedence, and its result counts as true only when
        ' its text equals DBTRUE or, ignoring case, DBTRUE_POSTGRES; any other result, including
        ' null, disables. Without SQL, EnabledValues lists the trigger values that enable (default
        ' disabled) and DisabledValues those that disable (default enabled). Example:
        ' EnabledValues '1|2' enables for value '2' and disables for '3'.
        If Not onlyData Then
            'Enabled
            If Not Util.IsBlank(depProp.SQLEnabled) OrElse Not Util.IsBlank(depProp.EnabledValues) OrElse Not Util.IsBlank(depProp.DisabledValues) Then
                returnAction.changeEnabled = True
                If Not Util.IsBlank(depProp.SQLEnabled) Then
                    Dim mySQLEnabled = ProcessParams(depProp.SQLEnabled, ValuesCollection)
                    Dim EnabledFlag = DpDM.GetValue(mySQLEnabled)

                    If Not Util.IsBlank(DpDM.LastException) Then
                        SetError(mySQLEnabled, DpDM.LastException.Message, DependencyType.Enabled, returnAction)
                    End If

                    If Not Util.IsBlank(EnabledFlag) AndAlso (EnabledFlag.ToString = DBTRUE OrElse EnabledFlag.ToString.ToLower = DBTRUE_POSTGRES) Then
                        returnAction.newEnabled = True
                    Else
                        returnAction.newEnabled = False
                    End If
                ElseIf Not Util.IsBlank(depProp.EnabledValues) Then
                    Dim strArray = depProp.EnabledValues.Split("|"c)
                    returnAction.newEnabled = False ' deshabilitado por defecto
                    For Each its As String In strArray
                        If its.ToLower = PropValue.ToLower Then
                            returnAction.newEnabled = True
                            Exit For
                        End If
                    Next
                Else ' DisabledValues
                    Dim strArray = depProp.DisabledValues.Split("|"c)
                    returnAction.newEnabled = True ' Habilitado por defecto
                    For Each its As String In strArray
                        If its.ToLower = PropValue.ToLower Then
                            returnAction.newEnabled = False ' Actualizamos estado final a Deshabilitado
                            Exit For
                        End If
                    Next
                End If
            End If
        End If


        'Visible
        If Not Util.IsBlank(depProp.SQLVisible) OrElse Not Util.IsBlank(depProp.VisibleValues) OrElse Not Util.IsBlank(depProp.HiddenValues) Then
            ' Visibility follows the enabled pattern, with VisibleValues defaulting to hidden and
            ' HiddenValues to visible, and it is evaluated even when onlyData is set.
            returnAction.changeVisibility = True
            If Not Util.IsBlank(depProp.SQLVisible) Then
                Dim mySQLVisible = ProcessParams(depProp.SQLVisible, ValuesCollection)
                Dim VisibleFlag = DpDM.GetValue(mySQLVisible)

                If Not Util.IsBlank(DpDM.LastException) Then
                    SetError(mySQLVisible, DpDM.LastException.Message, DependencyType.Visible, returnAction)

                End If

                If Not Util.IsBlank(VisibleFlag) AndAlso (VisibleFlag.ToString = DBTRUE OrElse VisibleFlag.ToString.ToLower = DBTRUE_POSTGRES) Then
                    returnAction.newVisibility = True
                Else
                    returnAction.newVisibility = False
                End If
            Else
                If Not Util.IsBlank(depProp.VisibleValues) Then
                    Dim strArray = depProp.VisibleValues.Split("|"c)
                    returnAction.newVisibility = False ' Invisible por defecto
                    For Each its As String In strArray
                        If its.ToLower = PropValue.ToLower Then
                            returnAction.newVisibility = True
                            Exit For
                        End If
                    Next
                Else ' HiddenValue
                    Dim strArray = depProp.HiddenValues.Split("|"c)
                    returnAction.newVisibility = True ' Visible por defecto
                    For Each its As String In strArray
                        If its.ToLower = PropValue.ToLower Then
                            returnAction.newVisibility = False
                            Exit For
                        End If
                    Next
                End If
            End If
        End If

        'Required
        If Not onlyData Then
            ' Required follows the same rules with RequiredValues and NotRequiredValues, and it is
            ' skipped when onlyData is set.
            If Not Util.IsBlank(depProp.SQLRequired) OrElse Not Util.IsBlank(depProp.RequiredValues) OrElse Not Util.IsBlank(depProp.NotRequiredValues) Then
                returnAction.changeRequired = True
                If Not Util.IsBlank(depProp.SQLRequired) Then
                    Dim mySQLReq = ProcessParams(depProp.SQLRequired, ValuesCollection)
                    Dim ReqFlag = DpDM.GetValue(mySQLReq)

                    If Not Util.IsBlank(DpDM.LastException) Then
                        SetError(mySQLReq, DpDM.LastException.Message, DependencyType.Required, returnAction)

                    End If

                    If Not Util.IsBlank(ReqFlag) AndAlso (ReqFlag.ToString = DBTRUE OrElse ReqFlag.ToString.ToLower = DBTRUE_POSTGRES) Then
                        returnAction.newRequired = True
                    Else
                        returnAction.newRequired = False
                    End If
                ElseIf Not Util.IsBlank(depProp.RequiredValues) Then
                    Dim strArray = depProp.RequiredValues.Split("|"c)
                    returnAction.newRequired = False ' No requerido por defecto
                    For Each its As String In strArray
                        If its.ToLower = PropValue.ToLower Then
                            returnAction.newRequired = True
                            Exit For
                        End If
                    Next
                Else 'NotRequiredValues
                    Dim strArray = depProp.NotRequiredValues.Split("|"c)
                    returnAction.newRequired = True ' Requerido por defecto
                    For Each its As String In strArray
                        If its.ToLower = PropValue.ToLower Then
                            returnAction.newRequired = False
                            Exit For
                        End If
                    Next
                End If
            End If
        End If


        'SQL del combo
        If Not onlyData Then
            ' When a custom property was chosen, it replaces prop for the rest of the method.
            ' SQLComboSentence is used as is; otherwise the property's edit sentence, or its plain
            ' sentence, gets SQLComboFilter added. The security object's visibility filter for its
            ' DefaultChild is added next, and then placeholders are filled. The action receives
            ' the SQL encrypted, while items for dropdown, multi-dropdown and master-detail
            ' controls load from the plain SQL.
            If Not Util.IsBlank(depProp.SQLComboSentence) OrElse Not Util.IsBlank(depProp.SQLComboFilter) Then
                returnAction.changeSQL = True
                Dim enc As New Encryption
                If returnAction.changeCustomProperty Then
                    prop = returnAction.newCustomProperty
                End If

                'Si la propiedad depediente ha devuelto una SQL , le hacemos una copia básica y rescatamos la SQL
                Dim myFinalSQL As String
                If Not Util.IsBlank(depProp.SQLComboSentence) Then
                    myFinalSQL = depProp.SQLComboSentence
                Else

                    myFinalSQL = prop._SQlSentence

                    If Not Util.IsBlank(prop._SQLEditSentence) Then
                        myFinalSQL = prop._SQLEditSentence
                    End If
                    myFinalSQL = SQLUtilities.AddWhere(myFinalSQL, depProp.SQLComboFilter, True)
                End If

                If Not Util.IsBlank(prop.SecurityObject) Then
                    myFinalSQL = SQLUtilities.AddWhere(myFinalSQL, GlobalVars.ConfToken.UserSecurity.GetCollectionVisibleFilter(GlobalVars.ConfToken.ObjectsConfiguration(prop.SecurityObject).DefaultChild), True)
                End If

                myFinalSQL = ProcessParams(myFinalSQL, ValuesCollection)
                returnAction.newSQL = enc.Encrypt(myFinalSQL)

                If prop.ControlType = CTRL_DROPDOWN OrElse prop.ControlType = CTRL_MULTIDROPDOWN OrElse prop.ControlType = CTRL_MASTERDETAIL Then
                    Dim Dtb As DataTable = DpDM.DataTable(myFinalSQL)
                    If Not Util.IsBlank(DpDM.LastException) Then
                        SetError(myFinalSQL, DpDM.LastException.Message, DependencyType.SQlCombo, returnAction)

                    End If

                    If Dtb IsNot Nothing AndAlso Dtb.Rows.Count > 0 Then
                        returnAction.newSqlItems = SQLUtilities.DataTableToList(Dtb, GlobalVars.ConfToken)
                    End If
                End If
            End If
        End If

        'Valores de la propiedad. Es la única intervención que se produce de resultas de la ejecución de un proceso


        If IsNew OrElse prop.DetachedFromDB Then

            ' The value query's result is written back into ValuesCollection under the dependent
            ' property, converted to SQL form. Callers share that collection across dependencies,
            ' so later dependency queries and this method's class query see the new value.
            ' Date-time results are passed through DefaultNetFormat before being returned. Any
            ' exception in this block is discarded, leaving the action with whatever fields were
            ' already set.
            Try
                If Not (Util.IsBlank(depProp.SQLValue)) Then
                    returnAction.changeValue = True
                    Dim myValueSql As String = ProcessParams(depProp.SQLValue, ValuesCollection)

                    Dim NewPropValue = DpDM.GetValue(myValueSql)
                    If Not Util.IsBlank(DpDM.LastException) Then

                        SetError(myValueSql, DpDM.LastException.Message, DependencyType.SQLValue, returnAction)

                    End If
                    ValuesCollection(returnAction.PropertyName) = SQLUtilities.ParseSQLValue(NewPropValue, prop.DataType.ToString.ToLower, False)
                    If Not NewPropValue Is Nothing AndAlso NewPropValue.GetType().ToString.ToLower.Contains(DefaultCurrentTime) Then
                        NewPropValue = DateTime.Parse(Format(NewPropValue, DefaultNetFormat))
                    End If

                    returnAction.newValue = NewPropValue

                End If


            Catch
            End Try
        End If

        'Clase de estilo (Color/Fondo)
        If Not (Util.IsBlank(depProp.SQLClass)) Then
            ' The class query's result becomes the CSS class. On an SQL error only the error is
            ' recorded, and newClass stays unset while changeClass is already True.
            returnAction.changeClass = True
            Dim myClassSql As String = ProcessParams(depProp.SQLClass, ValuesCollection)
            Dim newClass = DpDM.GetValue(myClassSql)

            If Not Util.IsBlank(DpDM.LastException) Then
                SetError(myClassSql, DpDM.LastException.Message, DependencyType.CssClass, returnAction)

            Else
                returnAction.newClass = newClass.ToString()
            End If

        End If


        ' cascadeDependencies comes from prop, which is the custom property whenever the list-SQL
        ' section replaced it.
        returnAction.cascadeDependencies = prop.CascadeDependencies


        Return returnAction
    End Function

    ''' <summary>
    ''' Attaches the failing SQL, its error message and the dependency section to the action, but
    ''' only for administrators; other users get no error details. It returns True in every case,
    ''' and the callers here ignore the result.
    ''' </summary>
    Private Shared Function SetError(SQL As String, LE As String, ErrorType As DependencyType, ByRef Action As FormAction) As Boolean
        If GlobalVars.ConfToken.UserSecurity.IsAdministrator Then Action.dependencyErrors.Add(New DependencyError() With {.Type = ErrorType, .LastExceptionMessage = LE, .SqlSentence = SQL})
        Return True
    End Function

    ''' <summary>
    ''' Builds the FilterAction for one dependent filter. Only list SQL is recomputed, using the
    ''' same sentence, filter and security steps as form dependencies, with placeholders filled by
    ''' ProcessFilterParams. The connection is the property's own or, when that is blank, its
    ''' object's. Query errors are not inspected, and a Nothing or empty result leaves newSqlItems
    ''' unset.
    ''' </summary>
    Private Shared Function ExecuteDependencies(depProp As ObjectDependantFilterProperty, SrchParams As SearchPropertyCollection, prmsConfig As ObjectPropertyCollection, ValuesCollection As BaseCollection) As FilterAction

        'Inicialización del FilterAction donde se recogen los datos

        Dim prop As ObjectProperty = prmsConfig(depProp.DependantPropertyName)

        Dim returnAction As New FilterAction With {
            .PropertyName = depProp.DependantPropertyName,
            .ObjectName = depProp.DependantObjectName
        }
        Dim DpDM As DataManager
        'Establer si la dependencia pasa por otra conexión
        Dim Connection As String
        If Not Util.IsBlank(prop.ConnStringId) Then
            Connection = prop.ConnStringId
        Else
            Connection = GlobalVars.ConfToken.ObjectsConfiguration.Item(prop.ObjectName).ConnStringId
        End If

        DpDM = New DataManager(GlobalVars.ConfToken.UserSecurity.ConnectionStrings(Connection))

        'SQLs de los combos
        If Not Util.IsBlank(depProp.SQLComboSentence) OrElse Not Util.IsBlank(depProp.SQLComboFilter) Then
            returnAction.changeSQL = True
            Dim enc As New Encryption


            Dim myFinalSQL As String

            If Not Util.IsBlank(depProp.SQLComboSentence) Then
                myFinalSQL = depProp.SQLComboSentence
            Else
                myFinalSQL = prop._SQlSentence
                If Not Util.IsBlank(prop._SQLEditSentence) Then myFinalSQL = prop._SQLEditSentence

                myFinalSQL = SQLUtilities.AddWhere(myFinalSQL, depProp.SQLComboFilter, True)


            End If
            If Not Util.IsBlank(prop.SecurityObject) Then
                myFinalSQL = SQLUtilities.AddWhere(myFinalSQL, GlobalVars.ConfToken.UserSecurity.GetCollectionVisibleFilter(GlobalVars.ConfToken.ObjectsConfiguration.Item(prop.SecurityObject).DefaultChild), True)
            End If

            myFinalSQL = ProcessFilterParams(myFinalSQL, ValuesCollection, prmsConfig, SrchParams)


            returnAction.newSQL = enc.Encrypt(myFinalSQL)

            If prop.ControlType = CTRL_DROPDOWN OrElse prop.ControlType = CTRL_MULTIDROPDOWN OrElse prop.ControlType = CTRL_MASTERDETAIL Then
                Dim Dtb As DataTable = DpDM.DataTable(myFinalSQL)

                If Dtb IsNot Nothing AndAlso Dtb.Rows.Count > 0 Then
                    returnAction.newSqlItems = SQLUtilities.DataTableToList(Dtb, GlobalVars.ConfToken)
                End If
            End If

        End If

        Return returnAction
    End Function

    ''' <summary>
    ''' Fills placeholders in dependency SQL. Nothing changes unless the text contains
    ''' ParentCurrentOwnerVar. In that case the user's default variables are applied, and each
    ''' remaining ParamRegex match has its braces trimmed and is replaced by that value's text, e.g.
    ''' {Code} with Code 5 becomes 5. Names missing from the values stay as they are. Finally,
    ''' INNER_PARAM_FAKEOWNER is replaced by PARENT in every case.
    ''' </summary>
    Private Shared Function ProcessParams(inSql As String, ValuesCollection As BaseCollection, Optional ObjectConfig As ObjectPropertyCollection = Nothing) As String
        Dim matcher As New System.Text.RegularExpressions.Regex(ParamRegex)
        If inSql.Contains(ParentCurrentOwnerVar) Then

            inSql = GlobalVars.ConfToken.UserSecurity.ParseDefaultVars(inSql)
            If inSql.Contains(ParentCurrentOwnerVar) Then

                For Each m As System.Text.RegularExpressions.Match In matcher.Matches(inSql)
                    If (ValuesCollection.ContainsKey(m.Value.TrimStart("{"c).TrimEnd("}"c))) Then
                        inSql = inSql.Replace(m.Value, ValuesCollection.Item(m.Value.TrimStart("{"c).TrimEnd("}"c)).ToString())
                    End If
                Next
            End If
        End If

        Return inSql.Replace(INNER_PARAM_FAKEOWNER, PARENT)
    End Function

    ''' <summary>
    ''' Validator variant that executes the SQL and returns its scalar result. Placeholders are
    ''' handled as in the two-argument version, except for multi-dropdown values, which are split on
    ''' the property's Separator with the query run once per item. The first item giving a non-blank
    ''' 0 or False returns False, otherwise True, and placeholders after that one stay unfilled.
    ''' Example: '1,2' with separator ',' runs the query for 1 and then for 2.
    ''' </summary>
    Private Shared Function ProcessParams(inSql As String, ValuesCollection As BaseCollection, DPDM As DataManager, Optional ObjectConfig As ObjectPropertyCollection = Nothing) As Object
        Dim matcher As New System.Text.RegularExpressions.Regex(ParamRegex)
        If inSql.Contains(ParentCurrentOwnerVar) Then

            inSql = GlobalVars.ConfToken.UserSecurity.ParseDefaultVars(inSql)
            If inSql.Contains(ParentCurrentOwnerVar) Then


                For Each m As System.Text.RegularExpressions.Match In matcher.Matches(inSql)
                    If (ValuesCollection.ContainsKey(m.Value.TrimStart("{"c).TrimEnd("}"c))) Then
                        Dim propName As String = m.Value.TrimStart("{"c).TrimEnd("}"c)
                        If Not Util.IsBlank(ObjectConfig) And ObjectConfig.Item(propName).WebComponent = CTL_MULTIDROPDOWN Then
                            Dim dValues As String() = ValuesCollection.Item(propName).ToString().Split(CChar(ObjectConfig.Item(propName).Separator))

                            For Each value As String In dValues
                                Dim newsql As String = inSql.Replace(m.Value, value)
                                newsql = newsql.Replace(INNER_PARAM_FAKEOWNER, PARENT)

                                Dim val As Object = DPDM.GetValue(newsql)
                                If Not Util.IsBlank(val) AndAlso (val = 0 OrElse val = False) Then
                                    Return False
                                End If
                            Next
                            Return True
                        Else

                            inSql = inSql.Replace(m.Value, ValuesCollection.Item(propName).ToString())
                        End If
                    End If

                Next
            End If
        End If

        Return DPDM.GetValue(inSql.Replace(INNER_PARAM_FAKEOWNER, PARENT))
    End Function

    ''' <summary>
    ''' Fills placeholders in filter-dependency SQL from search values. A match may carry a suffix
    ''' after '|': the part before it names the property, and the part after it picks one side of an
    ''' interval. Values are split on '|', each converted by ParseSQLValue with the property's data
    ''' type, and joined with OrValue; a blank value becomes PARENT. Only the first search property
    ''' with a matching PropertyName is used.
    ''' </summary>
    Private Shared Function ProcessFilterParams(inSql As String, ValuesCollection As BaseCollection, ObjectConfig As ObjectPropertyCollection, SearchConfig As SearchPropertyCollection) As String
        Dim matcher As New System.Text.RegularExpressions.Regex(ParamRegex)
        If inSql.Contains(ParentCurrentOwnerVar) Then

            inSql = GlobalVars.ConfToken.UserSecurity.ParseDefaultVars(inSql)
            If inSql.Contains(ParentCurrentOwnerVar) Then

                For Each m As System.Text.RegularExpressions.Match In matcher.Matches(inSql)
                    Dim aName = m.Value.TrimStart("{"c).TrimEnd("}"c).Split("|"c)
                    Dim mypropName As String = aName(0)
                    Dim mydataType As String
                    Dim values() As String = New String() {}
                    Dim ListValues As New List(Of String)

                    'Sólo se procesan los que contengan el valor reemplazable en el collection de valores
                    If (ValuesCollection.ContainsKey(mypropName)) Then

                        'Extraemos el datatype de la propiedad de filtrado del objeto RAÍZ 
                        mydataType = ObjectConfig.Item(mypropName).DataType.ToString.ToLower

                        For Each s As SearchProperty In SearchConfig.Values
                            If s.PropertyName = mypropName Then
                                values = If(Not Util.IsBlank(ValuesCollection.Item(mypropName)), ValuesCollection.Item(mypropName).Split("|"c), New String() {PARENT})

                                'si nos encontramos ante un filtro de intervalos (desde-hasta) cogemos el valor desde-hastra que corresponda
                                Dim myValue As String
                                Dim myType As String = s.Type.ToString.ToLower
                                ' For interval filter types, a suffix equal to IntervalBefore (any
                                ' case) takes the first value and any other suffix takes the
                                ' second. Without a suffix, all values are kept and treated as
                                ' CTL_TEXT. Example: value '10|20' yields 10 with the
                                ' IntervalBefore suffix and 20 with another suffix.
                                If myType = CTL_NTVALO OrElse myType = CTL_NTNOREQ OrElse myType = CTL_NBVALO OrElse myType = CTL_TXVALO Then
                                    Dim iPosi As Integer = -1
                                    If aName.Length > 1 Then
                                        iPosi = If(aName(1).ToLower = IntervalBefore, 0, 1)
                                    End If
                                    mydataType = If(iPosi = -1, CTL_TEXT, mydataType)
                                    If Not Util.IsBlank(ValuesCollection.Item(mypropName)) Then
                                        values = If(iPosi <> -1, New String() {values(iPosi)}, values)
                                    End If
                                End If

                                For Each v As String In values
                                    ListValues.Add(CStr(SQLUtilities.ParseSQLValue(v, mydataType, True)))
                                Next
                                myValue = String.Join(OrValue, ListValues)
                                inSql = inSql.Replace(m.Value, myValue)
                                Exit For
                            End If
                        Next

                    End If
                Next

            End If
        End If
        Return inSql.Replace(INNER_PARAM_FAKEOWNER, PARENT)
    End Function

#Region "Dependencias"

    ''' <summary>
    ''' Inserta o actualiza las dependencias para una propiedad
    ''' </summary>
    Public Shared Function SaveDependenciesConfig(ByVal ObjectName As String, ByVal ProcessName As String, ByVal ReportName As String, ByVal PropertyName As String, Dependencies() As DependencyHelper) As Boolean
        ' Dependencies are sent as a table parameter. Passing Nothing instead selects the owner's
        ' EXISTE_ procedure, called with only the property and owner name. The owner is the
        ' process, else the report, else the object, and only object dependencies reload the
        ' object's configuration after saving. The save is timed for LogExternalAction.
        Try
            If GlobalVars.ConfToken.UserSecurity.IsDesigner Then
                Dim d1 As DateTime = Now
                Dim SaveDao As New DataManager(GlobalVars.ConfToken.UserSecurity.ConnectionStrings(ApplicationConnectionName))

                Dim obj As BaseCollection
                Dim TargetStore As String = ""

                If Not Dependencies Is Nothing Then
                    obj = New BaseCollection
                    obj.Add(PROPERTY_NAME, PropertyName)
                    obj.Add(PROPS_DEPENDENCIES_COLUMN, SQLUtilities.ArrayToDatatable(Dependencies))
                Else
                    obj = New BaseCollection
                    obj.Add(PROPERTY_NAME, PropertyName)
                End If

                If Not Util.IsBlank(ProcessName) Then
                    obj.Add(ACTION_PARAM_ACTION_ID, ProcessName)
                    If Not Dependencies Is Nothing Then
                        TargetStore = INSUPD_CONTROLLER_ACTION_DEPENDENCIES
                    Else
                        TargetStore = EXISTE_CONTROLLER_ACTION_DEPENDENCIES
                    End If
                ElseIf Not Util.IsBlank(ReportName) Then
                    obj.Add(RPTPARAM_PARAM_REPORTNAME, ReportName)
                    If Not Dependencies Is Nothing Then
                        TargetStore = INSUPD_CONTROLLER_REPORT_DEPENDENCIES
                    Else
                        TargetStore = EXISTE_CONTROLLER_REPORT_DEPENDENCIES
                    End If
                Else
                    obj.Add(KEYWORD_NAME, ObjectName)
                    If Not Dependencies Is Nothing Then
                        TargetStore = INSUPD_CONTROLLER_OBJECT_DEPENDENCIES
                    Else
                        TargetStore = EXISTE_CONTROLLER_OBJECT_DEPENDENCIES
                    End If
                End If

                If SaveDao.ExecuteStored(TargetStore, obj) Then
                    Dim d2 As DateTime = Now
                    If Not Util.IsBlank(ProcessName) Then
                        LogExternalAction(GlobalVars.ConfToken, d1, d2, StringTable.GetText204(), DEPENDENCIES_CTRL, CONTROLLER_PROCESS_DEPENDENCIES_YES, "CONTROLLER DEPENDENCY ACTION - dependencies for object " & ObjectName & " and property " & PropertyName & ApostDB)
                    ElseIf Not Util.IsBlank(ReportName) Then
                        LogExternalAction(GlobalVars.ConfToken, d1, d2, StringTable.GetText209(), DEPENDENCIES_CTRL, CONTROLLER_REPORT_DEPENDENCIES_YES, "CONTROLLER DEPENDENCY REPORT - dependencies for object " & ObjectName & StringTable.GetText212() & PropertyName & ApostDB)
                    Else
                        GlobalVars.ConfToken.ObjectsConfiguration.Reload(ObjectName, ObjectSettings.eReloadType.All)
                        LogExternalAction(GlobalVars.ConfToken, d1, d2, StringTable.GetText213(), DEPENDENCIES_CTRL, "Sys_ObjectsPropertyConfig", "CONTROLLER DEPENDENCY OBJECT - dependencies for object " & ObjectName & StringTable.GetText215() & PropertyName & ApostDB)
                    End If
                    Return True
                Else
                    Throw SaveDao.LastException
                End If
            Else
                Throw New LocalizedException(StringTable.GetText216(), LocalizedException.SeverityTypes.Info, "ErrOnlyForDevs")
            End If
        Catch ex As Exception
            Sentinel.logControllerErrors(ex, Sentinel.eErrorSeverity.Info, CONTROLLER_STATUS, ObjectName, "", ApplicationConnectionName, DEPENDENCIES_CTRL, GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId, String.Format(StringTable.GetText176(), PropertyName))
            LocalizedException.ThrowLocalizedException(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Saves or checks the filter dependencies of a saved search, for designers only. SearchId must
    ''' parse as a Guid, which is sent together with the object name. With a blank SearchId no
    ''' stored procedure is chosen, and the empty TargetStore is passed to ExecuteStored. Success
    ''' reloads the object's default-list configuration and logs the timed action.
    ''' </summary>
    Public Shared Function SaveFilterDependenciesConfig(ByVal SearchId As String, ByVal ObjectName As String, ByVal PropertyName As String, Dependencies() As DependencyFilterHelper) As Boolean
        Try
            If GlobalVars.ConfToken.UserSecurity.IsDesigner Then
                Dim d1 As DateTime = Now
                Dim SaveDao As New DataManager(GlobalVars.ConfToken.UserSecurity.ConnectionStrings(ApplicationConnectionName))
                Dim obj As BaseCollection
                Dim TargetStore As String = ""

                If Not Dependencies Is Nothing Then
                    obj = New BaseCollection
                    obj.Add(PROPERTY_NAME, PropertyName)
                    obj.Add(PROPS_DEPENDENCIES_COLUMN, SQLUtilities.ArrayToDatatable(Dependencies))
                Else
                    obj = New BaseCollection
                    obj.Add(PROPERTY_NAME, PropertyName)
                End If

                If Not Util.IsBlank(SearchId) Then
                    Dim myGuid As Guid = New Guid(SearchId)
                    obj.Add(KEYWORD_NAME, ObjectName)
                    obj.Add(KEYWORD_SEARCH_ID, myGuid)
                    If Not Dependencies Is Nothing Then
                        TargetStore = STORE_INSUPD_FILTER_DEPENDENCIES
                    Else
                        TargetStore = STORE_EXIST_FILTER_DEPENDENCIES
                    End If
                End If

                If SaveDao.ExecuteStored(TargetStore, obj) Then
                    Dim d2 As DateTime = Now
                    GlobalVars.ConfToken.ObjectsConfiguration.Reload(ObjectName, ObjectSettings.eReloadType.DefaultList)
                    LogExternalAction(GlobalVars.ConfToken, d1, d2, StringTable.GetText220(), StringTable.GetText221(), CONTROLLER_FILTER_DEPENDENCIES_YES, StringTable.GetText223() & ObjectName & StringTable.GetText224() & PropertyName & StringTable.GetText225() & SearchId & ApostDB)
                    Return True
                Else
                    Throw SaveDao.LastException
                End If
            Else
                Throw New LocalizedException(StringTable.GetText226(), LocalizedException.SeverityTypes.Info, "ErrOnlyForDevs")
            End If
        Catch ex As Exception
            Sentinel.logControllerErrors(ex, Sentinel.eErrorSeverity.Info, CONTROLLER_STATUS, ObjectName, "", ApplicationConnectionName, DEPENDENCIES_CTRL, GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId, String.Format(StringTable.GetText176(), PropertyName))
            LocalizedException.ThrowLocalizedException(ex)
            Return False
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Returns a configuration-only edit helper for an object. It holds a generic template built
    ''' from the BasicCollection default template for collections, or from the detail default
    ''' otherwise, plus the object's property configuration. It has no record, values, toolbar or
    ''' list loading.
    ''' </summary>
    Public Shared Function GetEditConfig(ObjectName As String) As EditHelper
        Try

            Dim defaultTemplate As DefaultTemplate
            If GlobalVars.ConfToken.ObjectsConfiguration(ObjectName).IsCollection Then
                defaultTemplate = GlobalVars.ConfToken.EnvironmentSettings.DefaultTemplates("BasicCollection")
            Else
                defaultTemplate = GlobalVars.ConfToken.EnvironmentSettings.DefaultTemplates(TEMPLATE_NAME_DETAIL)
            End If

            Dim helper As New EditHelper()

            helper.Template = New Template With {.Id = "basic_generic_template",
                                               .ObjectName = ObjectName,
                                               .TemplateType = defaultTemplate.TemplateType,
                                               .Body = defaultTemplate.Body,
                                               .Footer = defaultTemplate.Footer,
                                               .Header = defaultTemplate.Header,
                                               .Description = defaultTemplate.Description
                                               }
            helper.Properties = GlobalVars.ConfToken.ObjectsConfiguration(ObjectName).Properties

            Return helper
        Catch ex As Exception
            Sentinel.logControllerErrors(ex, Sentinel.eErrorSeverity.Info, CONTROLLER_STATUS, ObjectName, "", ApplicationConnectionName, GET_EDIT_CONTROLLER_ACTION, GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId, "")
            LocalizedException.ThrowLocalizedException(ex)
        End Try

    End Function

#Region "Helper Classes"

    ''' <summary>
    ''' Input row for ProcessAllListDependencies: a RowId under which results are stored, plus the
    ''' object, the new-record flag and the submitted values.
    ''' </summary>
    Public Class ObjectRowDependencyHelper
        Public Property RowId As String
        Public Property ObjectName As String
        Public Property IsNew As Boolean
        Public Property Properties() As KeyValuePairs()
    End Class

    ''' <summary>
    ''' One dependency rule as a designer edits it, sent to the database by SaveDependenciesConfig
    ''' through SQLUtilities.ArrayToDatatable. Its SQL and value-list fields carry the same names as
    ''' the ObjectDependantProperty fields that ExecuteDependencies reads, where value lists are
    ''' split on '|'.
    ''' </summary>
    <Serializable>
    Public Class DependencyHelper
        Public Property ObjectName As String
        Public Property PropertyName As String
        Public Property DependingPropertyName As String
        Public Property Order As Integer
        Public Property Active As Boolean
        Public Property Descrip As String

        Public Property SQLValue As String
        Public Property SQLComboSentence As String
        Public Property SQLComboFilter As String

        Public Property SQLEnabled As String
        Public Property EnabledValues As String
        Public Property DisabledValues As String

        Public Property SQLVisible As String
        Public Property VisibleValues As String
        Public Property HiddenValues As String

        Public Property SQLClass As String

        Public Property SQLRequired As String
        Public Property RequiredValues As String
        Public Property NotRequiredValues As String
        ''' <summary>
        ''' PropertyValue and CusPropName together pick a custom property by trigger value, while
        ''' SQLCustomProperty picks one by query; ExecuteDependencies tries the query first.
        ''' </summary>
        Public Property PropertyValue As String
        Public Property CusPropName As String
        Public Property SQLCustomProperty As String
        Public Property ConnStringId As String
    End Class

    ''' <summary>
    ''' Filter-dependency rule saved by SaveFilterDependenciesConfig; besides identification and
    ''' ordering it holds only the list SQL fields, the only part FilterActions change.
    ''' </summary>
    Public Class DependencyFilterHelper
        Public Property ObjectName As String
        Public Property PropertyName As String
        Public Property DependingObjectName As String
        Public Property DependingPropertyName As String

        Public Property SQLComboSentence As String
        Public Property SQLComboFilter As String
        Public Property Active As Boolean
        Public Property Descrip As String
        Public Property Order As Integer
        Public Property ConnStringId As String
    End Class

    ''' <summary>
    ''' One field's new layout, sent as a table row by ResizeProperties, where the first row's Name
    ''' selects the object, report or process for logging and reload.
    ''' </summary>
    <Serializable> _
    Public Class PropertyResize
        Public Property Name As String
        Public Property PropertyName As String
        Public Property PositionX As Integer
        Public Property PositionY As Integer
        Public Property Width As Integer
        Public Property Height As Integer
    End Class

    ''' <summary>
    ''' Result of GetEditTemplate and GetEditConfig; TemplateList starts as an empty collection, and
    ''' GetEditTemplate replaces it with the object's template list.
    ''' </summary>
    <Serializable>
    Public Class EditHelper
        Public Template As Template
        Public TemplateList As New BaseCollection
        Public Properties As ObjectPropertyCollection
        Public Buttons As ModuleToolbar
        Public ObjectName As String
        Public ObjectWhere As String
        Public Title As String
        Public CurrentViewers As BaseCollection
    End Class

    ''' <summary>
    ''' Result of GetReportParamsTemplate, whose Properties are the report parameters after default
    ''' resolution and load-process changes.
    ''' </summary>
    <Serializable>
    Public Class ReportParamsHelper
        Public ReportName As String
        Public Template As Template
        Public Properties As ObjectReportsParamCollection
        Public Buttons As ModuleToolbar
        Public ObjectName As String
        Public ObjectWhere As String
        Public Title As String

    End Class

    ''' <summary>
    ''' Result of GetProcessParamsTemplate, carrying the translated run-button text, the icon name
    ''' and the process's JavaScript for the parameter form alongside the parameters.
    ''' </summary>
    <Serializable>
    Public Class ProcessParamsHelper
        Public ProcessName As String
        Public Template As Template
        Public Properties As ProcessParamCollection
        Public Buttons As ModuleToolbar
        Public ObjectName As String
        Public ObjectWhere As String
        Public Title As String
        Public RunButtonText As String
        Public RunButtonIconName As String
        Public JSforParams As String
    End Class

#End Region

    ''' <summary>
    ''' Column templates for AddNewFields, which receives them as the integers 1 to 11; its Select
    ''' Case maps each to a SQL type with a length or precision.
    ''' </summary>
    Public Enum EFieldTypeTemplate
        Varchar50 = 1
        Varchar100 = 2
        Varchar250 = 3
        Varchar1000 = 4
        VarcharMAX = 5
        Integer32 = 6
        Decimal182 = 7
        Decimal184 = 8
        Bit = 9
        DateOnly = 10
        DateWithTime = 11
    End Enum

End Class
