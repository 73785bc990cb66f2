Imports OBRIVIA.Environment
Imports OBRIVIA.Utilities.General
Imports OBRIVIA.Utilities.SQL
Imports OBRIVIA.Objects
Imports OBRIVIA.Exceptions
Imports OBRIVIA.Web
Imports OBRIVIA.Localization
Imports OBRIVIA.Data
Imports App.Strings

''' <summary>
''' Turns a module's scheduler definition into calendar data for the client. GetSchedulerConfig
''' reads the module's scheduler settings and runs one query, producing one SchedulerConfigResult
''' per calendar with its object, view, date and colour fields, key columns and permissions.
''' GetSchedulerViewConfig then passes each config, with the requested Start and End range, to
''' GetSchedulerview. GetSchedulerview queries that calendar's view and appends one
''' SchedulerViewResult per event row to a single growing array, so the configs must come from
''' GetSchedulerConfig first. All three send any exception to
''' LocalizedException.ThrowLocalizedException.
''' </summary>
Public Class SchedulerView
    ''' <summary>
    ''' Holds the settings for one calendar, built from one row of the scheduler query, and passed
    ''' field by field to GetSchedulerview.
    ''' </summary>
    <Serializable()>
    Public Class SchedulerConfigResult
        Public Property ObjectName As String
        Public Property ViewName As String
        Public Property StartDateField As String
        Public Property ColorField As String
        Public Property DescripTemplate As String
        Public Property CanView As Boolean
        Public Property CanEdit As Boolean
        Public Property CanInsert As Boolean
        Public Property Icon As String
        Public Property Table As String
        ''' <summary>
        ''' Holds the key column names in the entity's KeyCollection order; GetSchedulerview reads
        ''' each event row's values in this same order.
        ''' </summary>
        Public Property Key As List(Of String)
        Public Property PageType As String
        Public Property Target As String
        Public Property OnClickJS As String
        Public Property OnClickDayJS As String
    End Class
    ''' <summary>
    ''' Describes one event, built from one row of a calendar's view.
    ''' </summary>
    <Serializable()>
    Public Class SchedulerViewResult
        Public calendar As String
        ''' <summary>
        ''' Each entry is the row value of the key column at the same index, so id(i) belongs to
        ''' key(i).
        ''' </summary>
        Public id As List(Of String)
        ''' <summary>
        ''' Refers to the config's key list itself, so every event of one calendar shares the same
        ''' list instance.
        ''' </summary>
        Public key As List(Of String)
        Public table As String
        Public eventName As String
        Public Row As BaseCollection
        Public [Date] As String
        Public color As String
        Public pageType As String
        Public target As String
        Public canView As Boolean
        Public canEdit As Boolean
        Public OnClickJS As String
        Public OnClickDayJS As String
    End Class

    ''' <summary>
    ''' Builds the calendar list for ModuleName. The module's scheduler settings supply the shared
    ''' click behaviour, and each row of the scheduler query adds one calendar whose table, keys and
    ''' rights come from its own EntityObject.
    ''' </summary>
    Public Shared Function GetSchedulerConfig(ModuleName As String) As SchedulerConfigResult()
        Try

            Dim currentModule As ModuleDefinition = GlobalVars.ConfToken.EnvironmentSettings.GetModule(ModuleName)
            ' eo holds the module-wide scheduler settings; pageType, target and both click scripts
            ' are read from it once, so every calendar in the result carries the same values.
            Dim eo As EntityObject = New EntityObject(StringTable.LookupString395(), StringTable.LookupString396() + currentModule.SchedulerName.ToString + StringTable.GetText081(), GlobalVars.ConfToken)

            Dim Table As String = StringTable.GetText002()
            Dim countCal As Integer = 0
            Dim SchedConfig As SchedulerConfigResult() = New SchedulerConfigResult() {}
            Dim sql As String = StringTable.LookupString448() + currentModule.SchedulerName.ToString + StringTable.GetText081()
            Dim pageType As String = eo.Item(StringTable.LookupString415()).ToString
            Dim target As String = eo.Item(StringTable.LookupString416()).ToString
            ' A page type or target equal to the GetText002 string is replaced by a default, so
            ' callers do not get that value for these fields.
            If pageType = StringTable.GetText002() Then
                pageType = StringTable.GetText368()
            End If
            If target = StringTable.GetText002() Then
                target = StringTable.LookupString420()
            End If

            ' Each returned row describes one calendar; if there are no rows, the empty array
            ' created above is returned.
            Dim dt As DataTable = New DataManager(StringTable.GetText022(), False, Nothing).DataTable(sql, Nothing)
            For Each dw As DataRow In dt.Rows
                Dim lstId As New List(Of String)
                Dim ObjName As String = dw(StringTable.GetText033()).ToString()
                Dim ViewName As String = dw(StringTable.GetText350()).ToString()
                Dim StartDate As String = dw(StringTable.LookupString422()).ToString()
                Dim colorField As String = dw(StringTable.LookupString427()).ToString()
                Dim descripTemplate As String = dw(StringTable.LookupString428()).ToString()

                Dim ec As New EntityObject(ObjName, StringTable.GetText002(), GlobalVars.ConfToken)
                Table = ec.TableName
                ' The key names are copied in collection order; an object with no keys gets an
                ' empty list, and its events then get empty id lists.
                If ec.KeyCollection.Count > 0 Then
                    For Each key As KeyValuePair(Of String, Object) In ec.KeyCollection
                        lstId.Add(key.Key.ToString())
                    Next
                End If
                ' Rights are read from the calendar's own object (ec), not from the module-level
                ' settings object eo.
                Dim canIns As Boolean = ec.CanInsert
                Dim canView As Boolean = ec.CanView
                Dim canUpd As Boolean = ec.CanUpdate
                Dim SchedConf As New SchedulerConfigResult() With {
                    .ObjectName = ObjName,
                    .ViewName = ViewName,
                    .StartDateField = StartDate,
                    .ColorField = colorField,
                    .DescripTemplate = descripTemplate,
                    .CanView = canView,
                    .CanEdit = canUpd,
                    .CanInsert = canIns,
                    .Icon = ec.Configuration.IconClass,
                    .Table = Table,
                    .Key = lstId,
                    .PageType = pageType,
                    .Target = target,
                    .OnClickJS = eo.Item(StringTable.LookupString410()).ToString,
                    .OnClickDayJS = eo.Item(StringTable.LookupString411()).ToString
                }
                ' The array grows by one slot per row, and countCal is always the number of filled
                ' slots; for example, a third row resizes it to indices 0 to 2 and fills index 2.
                ReDim Preserve SchedConfig(countCal)
                SchedConfig.SetValue(SchedConf, countCal)
                countCal = countCal + 1
            Next
            Return SchedConfig
        Catch ex As Exception
            LocalizedException.ThrowLocalizedException(ex, LocalizedException.SeverityTypes.Error, Nothing)
        End Try

    End Function
    ''' <summary>
    ''' Collects events from every calendar in SchedulerConfig into one array. Each call receives
    ''' the array built so far and returns it extended, so events appear grouped in the order of the
    ''' configs.
    ''' </summary>
    Public Shared Function GetSchedulerViewConfig(ObjName As String, ObjectWhere As String, ModuleName As String, Start As String, [End] As String, AdditionalWhere As String, SchedulerConfig As SchedulerConfigResult()) As SchedulerViewResult()
        Try
            Dim result As SchedulerViewResult() = New SchedulerViewResult() {}
            Dim currentModule As ModuleDefinition = GlobalVars.ConfToken.EnvironmentSettings.GetModule(ModuleName)
            For Each schedConfig As SchedulerConfigResult In SchedulerConfig
                ' Reassigning result each time is what carries earlier calendars' events into the
                ' next call; GetSchedulerview writes after the existing entries.
                result = GetSchedulerview(schedConfig.ObjectName, schedConfig.ViewName, Start, [End], schedConfig.StartDateField, schedConfig.Key, schedConfig.ColorField, result, schedConfig.DescripTemplate, schedConfig.PageType, schedConfig.Target, schedConfig.CanView, schedConfig.CanEdit, AdditionalWhere, currentModule.ObjectName, currentModule.ObjectFilter, schedConfig.Table, ObjName, ObjectWhere, ModuleName, schedConfig.OnClickJS, schedConfig.OnClickDayJS)
            Next
            Return result
        Catch ex As Exception
            LocalizedException.ThrowLocalizedException(ex, LocalizedException.SeverityTypes.Error, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Appends to result the events of one calendar whose StartDate column falls in the Start to
    ''' End range. The range filter is narrowed by the module's object filter where it applies and
    ''' by AdditionalWhere, and the view is queried through the parent object of ObjectName.
    ''' </summary>
    Private Shared Function GetSchedulerview(ObjectName As String, ViewName As String, Start As String, [End] As String, StartDate As String, key As List(Of String), color As String, result As SchedulerViewResult(), EventTemplateDescrip As String, pageType As String, target As String, canView As Boolean, canEdit As Boolean, AdditionalWhere As String, ModuleObjName As String, ModuleFilter As String, Table As String, CallingObjectName As String, SchedObjectWhere As String, ModuleName As String, OnClickJS As String, OnClickDayJS As String) As SchedulerViewResult()
        Try

            Dim ec As New EntityCollection(GlobalVars.ConfToken.ObjectsConfiguration(ObjectName).ParentName, StringTable.GetText002(), GlobalVars.ConfToken)
            ' New events start at index cnt, after the existing ones; with 3 existing entries and
            ' 2 rows, slots 3 and 4 are filled and the array ends with length 5.
            Dim cnt As Integer = result.Length
            ' Start and End are embedded as literals, so each single quote is doubled; for
            ' example, O'X becomes O''X.
            Dim filter As String = StartDate + StringTable.LookupString435() + Replace(Start, "'", "''") + StringTable.LookupString434() + StartDate + StringTable.LookupString433() + Replace([End], "'", "''") + StringTable.GetText081()
            Dim scObj As String = ModuleObjName

            Dim t As New Translator
            ' If the module object name matches GetText014 in lower case, the calling object takes
            ' its place; a collection object is then replaced by its default child, so the
            ' comparison below is made against a concrete object.
            If scObj.ToLower() = StringTable.GetText014() Then
                scObj = CallingObjectName
            End If
            If Not Util.IsBlank(scObj) AndAlso GlobalVars.ConfToken.ObjectsConfiguration(scObj).IsCollection Then
                scObj = GlobalVars.ConfToken.ObjectsConfiguration(scObj).DefaultChild
            End If
            ' The calling object's where clause is added only for the calendar whose object is the
            ' module's object, and only when the module has a filter.
            If ObjectName = scObj AndAlso ModuleFilter <> StringTable.GetText002() Then
                Utils.GetModuleInfo(CallingObjectName, SchedObjectWhere, ModuleName, StringTable.GetText002(), Nothing)

                filter = filter + StringTable.LookupString449() + SchedObjectWhere
            End If

            'OBRIVIA-34514 Adding Filter For objects
            If AdditionalWhere IsNot Nothing Then
                ' AdditionalWhere is added without any change, so the caller must supply the
                ' joining text and the escaping itself.
                filter += AdditionalWhere
            End If

            Dim dt As DataTable = ec.GetDataView(ViewName, 0, 5000, filter, StringTable.GetText002())

            For Each dw As DataRow In dt.Rows
                Dim lstId As New List(Of String)
                ' The start value is parsed from its text form; an empty or unparseable value
                ' throws and ends the whole call through the catch below.
                Dim st As Date = DateTime.Parse(dw(StartDate).ToString)
                For Each k As String In key
                    lstId.Add(dw(k).ToString())
                Next

                Dim res As New SchedulerViewResult() With {
                    .calendar = ObjectName.ToString,
                    .id = lstId,
                    .key = key,
                    .table = Table,
                    .eventName = t.TranslateMarker(EventTemplateDescrip),
                    .Row = SQLUtilities.DataRowToList(dw, GlobalVars.ConfToken),
                    .Date = Format(st, StringTable.GetText070()),
                    .color = dw(color).ToString(),
                    .pageType = pageType,
                    .target = target,
                    .canView = canView,
                    .canEdit = canEdit,
                    .OnClickJS = OnClickJS,
                    .OnClickDayJS = OnClickDayJS
                }
                ' This grows the array one slot per row, as in GetSchedulerConfig, keeping cnt
                ' equal to the array length after each event.
                ReDim Preserve result(cnt)
                result.SetValue(res, cnt)
                cnt = cnt + 1
            Next
            Return result

        Catch ex As Exception
            LocalizedException.ThrowLocalizedException(ex, LocalizedException.SeverityTypes.Error, Nothing)
        End Try
    End Function
End Class
