Imports OBRIVIA.Configuration.Tokens
Imports OBRIVIA.Data
Imports OBRIVIA.Exceptions
Imports OBRIVIA.Objects
Imports OBRIVIA.Objects.Settings
Imports OBRIVIA.Utilities.General

Namespace OBRIVIA.Processing

    ''' <summary>How a process runs: a Shared method of an assembly, or a stored procedure.</summary>
    Public Enum eProcessType
        DLL = 0
        SQL = 1
    End Enum

    ''' <summary>A parameter of a process, configured as an object's property is.</summary>
    <Serializable()>
    Public Class ProcessParam
        Inherits ObjectProperty
    End Class

    ''' <summary>The parameters of a process by name; each item is a ProcessParam.</summary>
    <Serializable()>
    Public Class ProcessParamCollection
        Inherits ObjectPropertyCollection
    End Class

    ''' <summary>Reads the configuration of processes and reports.</summary>
    Friend Module ProcessTables
        ''' <summary>The row of a configuration table with that name; an error when there is none.</summary>
        Friend Function ReadRow(dm As DataManager, table As String, keyColumn As String, name As String) As DataRow
            Using dm
                Dim rows = dm.DataTable("select * from [" & table & "] where [" & keyColumn & "] = @Name", New BaseCollection From {{"Name", name}})
                If rows Is Nothing Then Throw New LocalizedException(dm.LastException, "The configuration of " & name & " could not be read.")
                If rows.Rows.Count = 0 Then Throw New LocalizedException(name & " is not in " & table & ".")
                Return rows.Rows(0)
            End Using
        End Function

        ''' <summary>A column's text; Nothing when it is null.</summary>
        Friend Function Text(row As DataRow, column As String) As String
            Return If(IsDBNull(row(column)), Nothing, row(column).ToString())
        End Function

        ''' <summary>Fills target with the params of a process or report (configTable, by Name) and their
        ''' active dependencies (dependencyTable, by keyColumn).</summary>
        Friend Sub ReadParams(Of T As {ObjectProperty, New})(target As ObjectPropertyCollection, configTable As String, dependencyTable As String, keyColumn As String, name As String)
            ObjectPropertyCollection.FromConfiguration(Of T)(target, configTable, "Name", name)
            For Each dependency In DependencyReader.Read(Of ObjectDependantProperty)(
                "select *, [DependingPropertyName] as [DependantPropertyName], [" & keyColumn & "] as [ObjectName] from [" & dependencyTable & "] " &
                "where [" & keyColumn & "] = @Name and [Active] = 1 order by [Ordering]", New BaseCollection From {{"Name", name}})
                If target.Contains(dependency.PropertyName) Then target(dependency.PropertyName).DependingProperties.Add(dependency)
            Next
        End Sub
    End Module

    ''' <summary>A process (Sys_Processes): how it runs, what its form shows, and its params (Sys_ProcessParamsConfig,
    ''' Sys_ProcessDependencies).</summary>
    <Serializable()>
    Public Class ProcessConfig
        Public ReadOnly Property ProcessName As String
        Public ReadOnly Property ProcessDescrip As String
        Public ReadOnly Property TypeId As eProcessType
        Public ReadOnly Property File As String
        Public ReadOnly Property ClassName As String
        Public ReadOnly Property MethodName As String
        Public ReadOnly Property ConnStringId As String
        Public ReadOnly Property StoredName As String
        Public ReadOnly Property RunButtonText As String
        Public ReadOnly Property RunButtonIconName As String
        Public ReadOnly Property JSforParams As String
        Public ReadOnly Property LoadProcessName As String
        Public ReadOnly Property Params As New ProcessParamCollection()

        Public Sub New(processName As String)
            Me.New(processName, New DataManager(ConnectionStringCollection.ConfigurationId))
        End Sub

        ''' <summary>The process read through dm, which is closed after.</summary>
        Friend Sub New(processName As String, dm As DataManager)
            Dim row = ReadRow(dm, "Sys_Processes", "ProcessName", processName)
            Me.ProcessName = Text(row, "ProcessName") : ProcessDescrip = Text(row, "ProcessDescrip")
            TypeId = CType(CInt(row("TypeId")), eProcessType)
            File = Text(row, "File") : ClassName = Text(row, "ClassName") : MethodName = Text(row, "MethodName")
            ConnStringId = Text(row, "ConnStringId") : StoredName = Text(row, "StoredName")
            RunButtonText = Text(row, "RunButtonText") : RunButtonIconName = Text(row, "RunButtonIconName")
            JSforParams = Text(row, "JSforParams") : LoadProcessName = Text(row, "LoadProcessName")
            ReadParams(Of ProcessParam)(Params, "Sys_ProcessParamsConfig", "Sys_ProcessDependencies", "ProcessName", Me.ProcessName)
        End Sub
    End Class

    Partial Public Class ProcessManager
        Public ReadOnly Property Config As ProcessConfig

        ''' <summary>The manager of a process, read through the session's configuration connection.</summary>
        Public Sub New(processName As String, token As ConfToken)
            Config = New ProcessConfig(processName, token.EnvironmentSettings.NewDataManager())
        End Sub

        ''' <summary>What a process or a dependency changes in one property of a form.</summary>
        <Serializable()>
        Public Class FormAction
            Public Property PropertyName As String
            Public Property TriggerPropertyName As String
            Public Property changeValue As Boolean
            Public Property newValue As Object
            Public Property changeClass As Boolean
            Public Property newClass As String
            Public Property changeRequired As Boolean
            Public Property newRequired As Boolean
            Public Property changeEnabled As Boolean
            Public Property newEnabled As Boolean
            Public Property changeVisibility As Boolean
            Public Property newVisibility As Boolean
            Public Property changeSQL As Boolean
            Public Property newSQL As String
            Public Property newSqlItems As List(Of BaseCollection)
            Public Property changeCustomProperty As Boolean
            Public Property newCustomProperty As ObjectProperty
            Public Property JSCode As String
            Public Property cascadeDependencies As Boolean
            Public Property dependencyErrors As New List(Of DependencyError)
        End Class

        ''' <summary>What a filter dependency changes in one filter of a search.</summary>
        <Serializable()>
        Public Class FilterAction
            Public Property ObjectName As String
            Public Property PropertyName As String
            Public Property changeSQL As Boolean
            Public Property newSQL As String
            Public Property newSqlItems As List(Of BaseCollection)
        End Class

        ''' <summary>A dependency's query that failed (shown to administrators).</summary>
        <Serializable()>
        Public Class DependencyError
            Public Property Type As DependencyType
            Public Property SqlSentence As String
            Public Property LastExceptionMessage As String
        End Class

        ''' <summary>The form that a process gets: its values, and the record, object, process or report it belongs to.</summary>
        Public Class FormSender
            Public Property Entity As EntityObject
            Public Property FormValues As BaseCollection
            Public Property ObjectName As String
            Public Property ProcessName As String
            Public Property ReportName As String
            Public Property PropertyName As String
        End Class

        ''' <summary>Handed to a process method with the form: the session, and how the process went (it sets Success
        ''' to False and LastException when it fails).</summary>
        Public Class ProcessHelper
            Public Property ConfToken As ConfToken
            Public Property Success As Boolean = True
            Public Property LastException As Exception
        End Class

        ' Connections, modes and markers.
        ''' <summary>The connection of the configuration tables.</summary>
        Public Const ApplicationConnectionName As String = "OBRIVIA"
        Public Const CONFIG_MODE_PROCESS As String = "process"
        Public Const CONFIG_MODE_REPORT As String = "report"
        ''' <summary>Opens a {placeholder} in a text or a query.</summary>
        Public Const ParentCurrentOwnerVar As String = "{"
        ''' <summary>A {placeholder}: its name, and after a "|" an interval end of a filter.</summary>
        Public Const ParamRegex As String = "\{[^{}]+\}"
        ''' <summary>A module's filter that stands for the where its parent hands over.</summary>
        Public Const ParentWhereVar As String = "{parentwhere}"
        ''' <summary>An empty placeholder; it stands for no value (PARENT) once the others are filled in.</summary>
        Public Const INNER_PARAM_FAKEOWNER As String = "{}"
        ''' <summary>What an empty placeholder or a filter without value gives: a blank, which a filter reads as null.</summary>
        Public Const PARENT As String = ""
        ''' <summary>A dependency query's true answer (and as a boolean's text).</summary>
        Public Const DBTRUE As String = "1"
        Public Const DBTRUE_POSTGRES As String = "true"
        ''' <summary>A default value that is the current time, and the part of a type name that is a date.</summary>
        Public Const DefaultCurrentTime As String = "datetime"
        Public Const DefaultNetFormat As String = "yyyy-MM-dd HH:mm:ss"
        Public Const CultMarkerprefix As String = Localization.Translator.MarkerPrefix
        Public Const ApostDB As String = "'"
        Public Const DBApostImage As String = "''"
        Public Const UNIQUEIDCOLUMN As String = "uniqueid"
        Public Const TEMPLATE_NAME_DETAIL As TemplateType = TemplateType.Detail
        ''' <summary>The template id (and its text in the list) that takes the object's default template.</summary>
        Public Const TEMPLATE_KEY As String = "auto"
        Public Const TEMPLATE_AUTO As String = "Automatic"

        ' ObjectProperty.ControlType (the number of an eControlType) and WebComponent, data types, search filter types.
        Public Const CTRL_DROPDOWN As String = "3"
        Public Const CTRL_MULTIDROPDOWN As String = "7"
        Public Const CTRL_MASTERDETAIL As String = "8"
        Public Const CTL_MULTIDROPDOWN As String = "multidropdown"
        Public Const CTL_BANDERA As String = "system.guid"
        Public Const CTL_TIMESPAN As String = "system.timespan"
        Public Const CTL_TEXT As String = "system.string"
        Public Const CTL_NTVALO As String = "dateinterval"
        Public Const CTL_NTNOREQ As String = "dateintervaloptional"
        Public Const CTL_NBVALO As String = "numberinterval"
        Public Const CTL_TXVALO As String = "textinterval"
        ''' <summary>{name|from} takes the first end of an interval filter, {name|to} the second.</summary>
        Public Const IntervalBefore As String = "from"
        ''' <summary>Joins the values of a filter that has several (for an IN list).</summary>
        Public Const OrValue As String = ", "

        ' A drop-down's search: the text typed goes in place of #value#, or as the parameters named in its filter.
        Public Const DropDownValueFilter As String = "#value#"
        Public Const OptionsDropParamValue As String = "valuestart"
        Public Const DropDownValueStartFilter As String = "@valuestart"
        Public Const DropDownValueEndFilter As String = "@valueend"
        Public Const DropDownValueContainsFilter As String = "@valuecontains"
        Public Const DropDownValueEqualFilter As String = "@valueequal"
        ''' <summary>Follows the value field to find the text of a value.</summary>
        Public Const FullIn As String = " IN (@valueequal)"

        ' Parameters of the stored procedures, and columns of the configuration tables.
        Public Const KEYWORD_NAME As String = "Name"
        Public Const PROPERTY_NAME As String = "PropertyName"
        Public Const ACTION_PARAM_ACTION_ID As String = "ProcessName"
        Public Const RPTPARAM_PARAM_REPORTNAME As String = "ReportName"
        Public Const KEYWORD_SEARCH_ID As String = "SearchId"
        ''' <summary>The property next to which a separator or place holder goes, and whether above it (non-zero) or below.</summary>
        Public Const BEFORE_AFTER_PROPERTY As String = "PropertyName"
        Public Const BEFORE_AFTER_STEP As String = "Above"
        Public Const PROPERTIES_PARAM As String = "Properties"
        Public Const PROPS_DEPENDENCIES_COLUMN As String = "Dependencies"
        Public Const KEYWORD_CONTEXVAR As String = "ContextVars"

        ' Stored procedures (db/30-processing.sql).
        Public Const INSERT_NEW_SEPARATOR_DTL As String = "spInsertObjectSeparator"
        Public Const INSERT_NEW_SEPARATOR_ACT As String = "spInsertProcessSeparator"
        Public Const INSERT_NEW_SEPARATOR_RPT As String = "spInsertReportSeparator"
        Public Const INSERT_NEW_PLACEHOLDER_DTL As String = "spInsertObjectPlaceHolder"
        Public Const INSERT_NEW_PLACEHOLDER_ACT As String = "spInsertProcessPlaceHolder"
        Public Const INSERT_NEW_PLACEHOLDER_RPT As String = "spInsertReportPlaceHolder"
        Public Const SAVE_PROPERTYPOSITION_OBJECT As String = "spSaveObjectPropertyPositions"
        Public Const STORED_INSMODIFIED_PROPERTY_ACT As String = "spSaveProcessParamPositions"
        Public Const STORED_INSMODIFIED_PROPERTY_RPT As String = "spSaveReportParamPositions"
        Public Const INSUPD_CONTROLLER_OBJECT_DEPENDENCIES As String = "spSaveObjectDependencies"
        Public Const INSUPD_CONTROLLER_ACTION_DEPENDENCIES As String = "spSaveProcessDependencies"
        Public Const INSUPD_CONTROLLER_REPORT_DEPENDENCIES As String = "spSaveReportDependencies"
        Public Const EXISTE_CONTROLLER_OBJECT_DEPENDENCIES As String = "spDeleteObjectDependencies"
        Public Const EXISTE_CONTROLLER_ACTION_DEPENDENCIES As String = "spDeleteProcessDependencies"
        Public Const EXISTE_CONTROLLER_REPORT_DEPENDENCIES As String = "spDeleteReportDependencies"
        Public Const STORE_INSUPD_FILTER_DEPENDENCIES As String = "spSaveFilterDependencies"
        Public Const STORE_EXIST_FILTER_DEPENDENCIES As String = "spDeleteFilterDependencies"
        ''' <summary>The settings that a collection's column takes from its child's property.</summary>
        Public Const GET_ADD_FIELD_INFO As String = "CALL spGetAddFieldInfo(@ObjectName, @PropertyName)"

        ' A process run on the database: the table it answers, one row per FormAction with these columns.
        Public Const STORED_RESULT_PROCESS_NAME As String = "FormActions"
        Public Const CHANGE_VALUE As String = "ChangeValue"
        Public Const TEXT_VALUE As String = "Value"
        Public Const CHANGE_SQL As String = "ChangeSQL"
        Public Const SQL_SENTENCE As String = "SQLSentence"
        ''' <summary>The new items of a drop-down, as a JSON array of objects with PK_COLUMN and DISPLAY_COLUMN.</summary>
        Public Const NEW_SQL_ITEMS As String = "SQLItems"
        Public Const PK_COLUMN As String = "Id"
        Public Const DISPLAY_COLUMN As String = "Text"
        Public Const CHANGE_ENABLED As String = "ChangeEnabled"
        Public Const ENABLED_VALUE As String = "Enabled"
        Public Const CHANGE_VISIBLE As String = "ChangeVisible"
        Public Const VISIBLE_VALUE As String = "Visible"
        Public Const CHANGE_CLASS As String = "ChangeClass"
        Public Const CSS_CLASS As String = "CssClass"
        Public Const CHANGE_REQUIRED As String = "ChangeRequired"
        Public Const REQUIRED_VALUE As String = "Required"
        Public Const CHANGE_CUSTOM_PROP As String = "ChangeCustomProperty"
        ''' <summary>The name of a custom property (Sys_CustomProperties) to put in place of the property.</summary>
        Public Const CUSTOM_PROP As String = "CustomProperty"
        Public Const JS_CODE As String = "JSCode"
        ''' <summary>A process's File that names the application's own assembly, and a file's extension.</summary>
        Public Const NET_CURRENT_ASSEMBLY As String = "obriviaui"
        Public Const NET_DLL_EXTENSION As String = ".dll"

        ' What the logs write: environment, object and action names (the tables that an action changes).
        Public Const CONTROLLER_STATUS As String = "Edit"
        Public Const EDIT_MODULE As String = "Edit"
        Public Const ACTION_NAME_EDIT As String = "Design"
        Public Const DEPENDENCIES_CTRL As String = "Dependencies"
        Public Const CONFIG_PROPERTIES_RESIZE As String = "Sys_ObjectsPropertyConfig"
        Public Const CONFIG_PARAMS_RESIZE As String = "Sys_ProcessParamsConfig"
        Public Const CONFIG_REPORTPARAMS_RESIZE As String = "Sys_ReportParamsConfig"
        Public Const CONTROLLER_PROCESS_DEPENDENCIES_YES As String = "Sys_ProcessDependencies"
        Public Const CONTROLLER_REPORT_DEPENDENCIES_YES As String = "Sys_ReportDependencies"
        Public Const CONTROLLER_FILTER_DEPENDENCIES_YES As String = "Sys_FilterDependencies"
        Public Const GET_EDIT_CONTROLLER_ACTION As String = "GetEditConfig"
        Public Const GET_REPORTPARAMS_CONTROLLER_ACTION As String = "GetReportParamsTemplate"
        Public Const GET_PROCESSPARAMS_CONTROLLER_ACTION As String = "GetProcessParamsTemplate"
        Public Const GET_NEW_PROPERTIES As String = "GetNewProperties"
        Public Const GET_DEPENDENCIES_ACTION As String = "ProcessAllDependencies"
        Public Const GET_FILTER_DEPENDENCIES As String = "ProcessFilterDependencies"
        Public Const VALIDATE_PROPERTY As String = "ValidateProperty"
        Public Const INSERT_NEW_SEPARATOR As String = "InsertSeparator"
        Public Const INSERT_NEW_PLACEHOLDER As String = "InsertPlaceHolder"
        Public Const ERR_MODULE As String = "GetEditTemplate"
        Public Const ERR_GET_COMBO_DATA As String = "GetComboData"
        Public Const ERR_GET_COMBO_TEXT As String = "GetComboText"
        Public Const ERR_GET_DATA_VIEW As String = "GetComboDataView"
        Public Const ERR_NEW_COLUMN_TO_TABLE As String = "AddNewFields"
        Public Const ERR_NEW_PROPERTY As String = "AddNewDetachedProperty"
        Public Const ERR_NEW_PROPERTIES As String = "AddNewProperties"

        ' Error messages ({0}, {1}: the names that the caller gives).
        Public Const ERR_GET_EDIT_CONTROLLER_TEMPLATE As String = "The form of module {0} (template {1}) could not be read."
        Public Const ERR_GET_EDIT_CONTROLLER_REPORTPARAMS As String = "The parameters of report {1} (module {0}) could not be read."
        Public Const ERR_GET_EDIT_CONTROLLER_PROCESSPARAMS As String = "The parameters of process {1} (module {0}) could not be read."
        Public Const ERR_PARAMS_ACTION_XTRNAL_PROCESS As String = "The parameters of process {0} could not be read."
        Public Const ERR_PARAMS_ACTION_XTRNAL_REPORT As String = "The parameters of report {0} could not be read."
        Public Const ERR_DEPENDENCY_NOT_FOUND As String = "The class {0} of the process was not found."
        Public Const ERR_DEPENDENCY_METHOD_NOT_FOUND As String = "The method {0} of the process was not found."
        Public Const ERR_DIALOG_BUSINESS As String = "The process did not succeed."
        Public Const ERR_GET_PROPERTY_CONFIG_NO_NAME As String = ": a configuration needs a name."
        Public Const ERR_GET_EDIT_CONTROLLER_VALUE_COMBO As String = "The values of {1} of {0} could not be read."
        Public Const ERR_GET_EDIT_CONTROLLER_TEXT_COMBO As String = "The text of the value of {1} of {0} could not be read."
        Public Const ERR_GET_DATA_VIEW_OBJECT_VIEW As String = "The view {1} of {0} could not be read."
    End Class
End Namespace

Namespace OBRIVIA.Objects.Settings

    ''' <summary>A parameter of a report, configured as an object's property is.</summary>
    <Serializable()>
    Public Class ObjectReportsParam
        Inherits ObjectProperty
    End Class

    ''' <summary>The parameters of a report by name; each item is an ObjectReportsParam.</summary>
    <Serializable()>
    Public Class ObjectReportsParamCollection
        Inherits ObjectPropertyCollection
    End Class

    ''' <summary>A report (Sys_Reports) and its params (Sys_ReportParamsConfig, Sys_ReportDependencies).</summary>
    <Serializable()>
    Public Class ReportSettings
        Public ReadOnly Property ReportName As String
        Public ReadOnly Property ReportDescrip As String
        Public ReadOnly Property LoadProcessName As String
        Public ReadOnly Property Params As New ObjectReportsParamCollection()

        Public Sub New(reportName As String)
            Dim row = Processing.ProcessTables.ReadRow(New DataManager(ConnectionStringCollection.ConfigurationId), "Sys_Reports", "ReportName", reportName)
            Me.ReportName = Processing.ProcessTables.Text(row, "ReportName")
            ReportDescrip = Processing.ProcessTables.Text(row, "ReportDescrip")
            LoadProcessName = Processing.ProcessTables.Text(row, "LoadProcessName")
            Processing.ProcessTables.ReadParams(Of ObjectReportsParam)(Params, "Sys_ReportParamsConfig", "Sys_ReportDependencies", "ReportName", Me.ReportName)
        End Sub
    End Class
End Namespace
