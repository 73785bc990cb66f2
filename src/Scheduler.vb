Imports System.Data.Common
Imports System.Web
Imports System.Web.Script.Serialization
Imports OBRIVIA.Config.Configuration
Imports OBRIVIA.Config.Configuration.IconConfigurationList
Imports OBRIVIA.Data
Imports OBRIVIA.Enums
Imports OBRIVIA.Exceptions
Imports OBRIVIA.Localization
Imports OBRIVIA.Objects
Imports OBRIVIA.Enums.Types

Imports OBRIVIA.Objects.FieldColumn

Imports OBRIVIA.UI.Controls
Imports OBRIVIA.Utilities
Imports OBRIVIA.Utilities.General
Imports OBRIVIA.Utilities.SQL
Imports OBRIVIA.Web
Imports OBRIVIA.Web.Security
Imports OBRIVIA.Web.Util
Imports OBRIVIA.Config
Imports OBRIVIA.Utilities.Debugging
Imports App.Strings

''' <summary>
''' Builds calendar data from configuration and entity views in three steps. GetSchedulerTemplate
''' reads one configuration record into a SchedulerItemHelper of display settings.
''' GetSchedulerConfig queries a configuration table for the sources of a named scheduler and
''' returns one SchedulerHelper per source, holding column names, key column names and permissions.
''' GetSchedulerResult takes column names of that kind plus a date range, reads matching rows from
''' an entity view and turns each into a SchedulerResult with formatted start and end dates and
''' times. All three read shared configuration through GlobalVars.ConfToken and pass any exception
''' to LocalizedException.ThrowLocalizedException.
''' </summary>
Public Class Scheduler

    ''' <summary>
    ''' Loads the display settings for a module's scheduler into one SchedulerItemHelper, reading
    ''' each setting by key from a single EntityObject record.
    ''' </summary>
    Public Shared Function GetSchedulerTemplate(ModuleName As String) As SchedulerItemHelper

        Try

            ' Used only to resolve markers in the DirectTemplate text.
            Dim _translator As New Translator

            ' Obtener Modulo de configuracion
            Dim moduleconf As Environment.ModuleDefinition = GlobalVars.ConfToken.EnvironmentSettings.GetModule(ModuleName)
            Dim config As Objects.EntityObject = Nothing
            ' Chooses where the settings come from: when the module's SchedulerName equals the
            ' GetText002 text, the module's own object and filter are used; otherwise a fixed
            ' configuration object is filtered by the scheduler name.
            If moduleconf.SchedulerName.ToString() = StringTable.GetText002() Then
                config = New Objects.EntityObject(moduleconf.ObjectName, moduleconf.ObjectFilter, GlobalVars.ConfToken)
            Else
                config = New Objects.EntityObject(StringTable.LookupString395(), StringTable.LookupString396() + moduleconf.SchedulerName.ToString + StringTable.GetText081(), GlobalVars.ConfToken)
            End If

            ' Most settings are copied as text. EventLimit, DisableResize and DisableDrag go
            ' through Convert.ToBoolean(String), which accepts only "True" or "False" in any
            ' letter case, so any other stored text raises a FormatException that the Catch below
            ' handles.
            Dim Scheduler As New SchedulerItemHelper With {
                .SchedulerName = config(StringTable.LookupString397()).ToString,
                .ActiveMode = config(StringTable.LookupString398()).ToString,
                .MonthView = config(StringTable.LookupString399()).ToString,
                .AgendaWeekView = config(StringTable.LookupString400()).ToString,
                .AgendaDayView = config(StringTable.LookupString401()).ToString,
                .ListWeekView = config(StringTable.LookupString402()).ToString,
                .SQLValueField = config(StringTable.LookupString403()).ToString,
                .SQLDisplayField = config(StringTable.LookupString404()).ToString,
                .SQLFilterField = config(StringTable.LookupString405()).ToString,
                .DirectTemplate = _translator.TranslateMarker(config(StringTable.LookupString406()).ToString),
                .ObjectName = config(StringTable.GetText033()).ToString,
                .ViewName = config(StringTable.GetText350()).ToString,
                .MaxTime = config(StringTable.LookupString407()).ToString,
                .MinTime = config(StringTable.LookupString408()).ToString,
                .OnClickEvent = config(StringTable.LookupString409()).ToString,
                .OnClickJS = config(StringTable.LookupString410()).ToString,
                .OnClickDayJS = config(StringTable.LookupString411()).ToString,
                .TokenDefault = config(StringTable.LookupString412()).ToString,
                .AllDaySlot = config(StringTable.LookupString413()).ToString,
                .SlotDuration = config(StringTable.LookupString414()).ToString,
                .PageType = config(StringTable.LookupString415()).ToString,
                .Target = config(StringTable.LookupString416()).ToString,
                .EventLimit = Convert.ToBoolean(config(StringTable.LookupString417()).ToString),
                .DisableResize = Convert.ToBoolean(config(StringTable.LookupString418()).ToString),
                .DisableDrag = Convert.ToBoolean(config(StringTable.LookupString419()).ToString)
            }

            ' A PageType or Target equal to the GetText002 text is replaced with a fixed default,
            ' so callers get a usable value when the record leaves it unset.
            If Scheduler.PageType = StringTable.GetText002() Then Scheduler.PageType = StringTable.GetText368()
            If Scheduler.Target = StringTable.GetText002() Then Scheduler.Target = StringTable.LookupString420()

            Return Scheduler
        Catch ex As Exception
            ' Any lookup or conversion failure in the block above is handed to the localized
            ' exception handler.
            LocalizedException.ThrowLocalizedException(ex, LocalizedException.SeverityTypes.Exception, Nothing)
        End Try

    End Function

    ''' <summary>
    ''' Returns one SchedulerHelper per configuration row belonging to the named scheduler,
    ''' combining that row's column names with the permissions, table, icon and key names of the
    ''' entity it names.
    ''' </summary>
    Public Shared Function GetSchedulerConfig(Scheduler As String) As List(Of SchedulerHelper)

        Try

            ' Scheduler
            Dim SchedulerList As New List(Of SchedulerHelper)

            ' Obtener array con las configuraciones
            Dim TableName As String = StringTable.GetText002()

            ' Single quotes are doubled so the name fits inside a quoted SQL literal, e.g. day's
            ' becomes day''s.
            Dim sql As String = StringTable.LookupString421() + Replace(Scheduler, "'", "''") + StringTable.GetText081()
            Dim Table As DataTable = New Data.DataManager(StringTable.GetText022(), False, Nothing).DataTable(sql, Nothing)

            ' An empty result gives an empty list, not Nothing.
            For Each arrayrow As DataRow In Table.Rows

                ' Crear Lista
                Dim keys As New ArrayList

                ' Rellenar array
                Dim ObjectName As String = arrayrow(StringTable.GetText033()).ToString
                ' Each value is a column name or template text from the configuration row, not
                ' event data.
                Dim ObjectDescrip As String = arrayrow(StringTable.GetText358()).ToString
                Dim ViewName As String = arrayrow(StringTable.GetText350()).ToString
                Dim StartDateField As String = arrayrow(StringTable.LookupString422()).ToString
                Dim EndDateField As String = arrayrow(StringTable.LookupString423()).ToString
                Dim StartTimeField As String = arrayrow(StringTable.LookupString424()).ToString
                Dim EndTimeField As String = arrayrow(StringTable.LookupString425()).ToString
                Dim DurationField As String = arrayrow(StringTable.LookupString426()).ToString
                Dim ColorField As String = arrayrow(StringTable.LookupString427()).ToString
                Dim DescripTemplate As String = arrayrow(StringTable.LookupString428()).ToString
                Dim UserIdField As String = arrayrow(StringTable.LookupString429()).ToString
                Dim TextColorField As String = arrayrow(StringTable.LookupString430()).ToString
                Dim AllDayField As String = arrayrow(StringTable.LookupString431()).ToString

                ' A fresh EntityObject is loaded for each row, so TableName, permissions and keys
                ' always describe that row's own object.
                Dim objectconf As New EntityObject(ObjectName, StringTable.GetText002(), GlobalVars.ConfToken)
                TableName = objectconf.TableName

                ' Obtener valores de las pk
                If objectconf.KeyCollection.Count > 0 Then
                    For Each pair As KeyValuePair(Of String, Object) In objectconf.KeyCollection
                        keys.Add(pair.Key.ToString)
                    Next
                End If

                ' Rellenar array
                Dim SchedulerHelp As New SchedulerHelper With {
                    .SchedulerName = Scheduler,
                    .key = keys,
                    .table = TableName,
                    .ObjectName = ObjectName,
                    .ObjectDescrip = ObjectDescrip,
                    .ViewName = ViewName,
                    .StartDateField = StartDateField,
                    .EndDateField = EndDateField,
                    .StartTimeField = StartTimeField,
                    .EndTimeField = EndTimeField,
                    .DurationField = DurationField,
                    .ColorField = ColorField,
                    .DescripTemplate = DescripTemplate,
                    .Icon = objectconf.Configuration.IconClass,
                    .UserIdField = UserIdField,
                    .TextColorField = TextColorField,
                    .CanInsert = objectconf.CanInsert,
                    .CanView = objectconf.CanView,
                    .CanEdit = objectconf.CanUpdate,
                    .AllDayField = AllDayField
                }
                ' The list keeps the order of the configuration query's rows.
                SchedulerList.Add(SchedulerHelp)
            Next

            Return SchedulerList

        Catch ex As Exception
            LocalizedException.ThrowLocalizedException(ex, LocalizedException.SeverityTypes.Exception, Nothing)
        End Try

    End Function

    ''' <summary>
    ''' Reads rows of one entity view that match a date range and turns each into a SchedulerResult.
    ''' Start and End are the range bounds. StartDate, EndDate, StartTime, EndTime, Duration, Color,
    ''' TextColor, UserIdField and AllDayField are column names, and Keys lists the key columns.
    ''' Filter and TokenDefault supply the user restriction.
    ''' </summary>
    Public Shared Function GetSchedulerResult(ObjectName As String, ViewName As String, Start As String, [End] As String, StartDate As String, EndDate As String, StartTime As String, EndTime As String, Duration As String, DescripTemplate As String, Keys() As String, Color As String, UserIdField As String, Filter As String, TextColor As String, AdditionalWhere As String, TokenDefault As String, AllDayField As String) As SchedulerResult()

        Try

            ' Objeto de configuración
            Dim objconf As New EntityCollection(GlobalVars.ConfToken.ObjectsConfiguration(ObjectName).ParentName, StringTable.GetText002(), GlobalVars.ConfToken)

            ' SchedulerResult
            Dim schedulerresultarray As SchedulerResult() = New SchedulerResult() {}
            ' Next free index in the result array, which grows by one per row.
            Dim counter As Integer = 0

            Dim filtertoken As String = StringTable.GetText002()
            Dim where As String = StringTable.GetText002()

            Dim _translator As New Translator

            ' Values placed inside quoted SQL literals get their single quotes doubled; column
            ' names are concatenated as given.
            Dim safeStart As String = Replace(Start, "'", "''")
            Dim safeEnd As String = Replace([End], "'", "''")
            Dim safeFilter As String = Replace(Filter, "'", "''")

            ' Rellenar valores default desde sesion/user tokens
            If TokenDefault <> StringTable.GetText002() Then
                ' TokenDefault is wrapped in the GetText016 and LookupString432 texts before
                ' ParseDefaultVars resolves it from the user's session values.
                filtertoken = GlobalVars.ConfToken.UserSecurity.ParseDefaultVars(StringTable.GetText016() + TokenDefault + StringTable.LookupString432())
            End If

            ' Generar condicion con los filtros en la búsqueda
            If UserIdField = StringTable.GetText002() Then
                ' Without a UserIdField only the date condition is used, which combines the
                ' StartDate column with End and the EndDate column with Start.
                where = StartDate + StringTable.LookupString433() + safeEnd + StringTable.LookupString434() + EndDate + StringTable.LookupString435() + safeStart + StringTable.GetText081()
            Else
                If Filter = StringTable.GetText002() Then
                    ' With a UserIdField but no explicit Filter, the user condition is added only
                    ' when the token resolved to something other than the GetText002 text.
                    If filtertoken = StringTable.GetText002() Then
                        where = StartDate + StringTable.LookupString433() + safeEnd + StringTable.LookupString434() + EndDate + StringTable.LookupString435() + safeStart + StringTable.GetText081()
                    Else
                        where = StartDate + StringTable.LookupString433() + safeEnd + StringTable.LookupString434() + EndDate + StringTable.LookupString435() + safeStart + StringTable.LookupString434() + UserIdField + StringTable.LookupString436() + filtertoken + StringTable.LookupString437()
                    End If
                Else
                    ' An explicit Filter takes precedence over any resolved token default.
                    where = StartDate + StringTable.LookupString433() + safeEnd + StringTable.LookupString434() + EndDate + StringTable.LookupString435() + safeStart + StringTable.LookupString434() + UserIdField + StringTable.LookupString436() + safeFilter + StringTable.LookupString437()
                End If
            End If

            ' Añadir condicion adicional
            If AdditionalWhere IsNot Nothing Then
                where += AdditionalWhere
            End If

            ' Obtener filas de valores procedentes del objeto origen
            Dim ResultTable As DataTable = objconf.GetDataView(ViewName, 0, 5000, where, StringTable.GetText002())

            ' Every view row becomes one result; the blocks below wrap each step so a failure
            ' reports which field could not be read.
            For Each row As DataRow In ResultTable.Rows

                ' Crear objeto Scheduler
                Dim schedulerresult = New SchedulerResult()

                ' Obtener valores (ids) de los pk
                Dim idarray As New ArrayList
                ' Id holds the key column values as strings in Keys order; a name missing from the
                ' view throws and ends the whole call.
                For Each key As String In Keys
                    idarray.Add(row(key).ToString)
                Next

                ' Rellenar objeto
                schedulerresult = New SchedulerResult With {
                    .Id = idarray,
                    .Descrip = _translator.TranslateMarker(DescripTemplate),
                    .Row = SQLUtilities.DataRowToList(row, GlobalVars.ConfToken),
                    .Color = row(Color).ToString,
                    .TextColor = row(TextColor).ToString
                    }

                ' Asignar valor de todo el dia (convertir a bool)
                Try
                    If AllDayField <> StringTable.GetText002() Then
                        ' Convert.ToBoolean(String) rejects values such as "1", so an all-day
                        ' column must hold text that reads as True or False.
                        schedulerresult.AllDayField = Convert.ToBoolean(row(AllDayField).ToString)
                    Else
                        ' Without an all-day column every event is not all-day.
                        schedulerresult.AllDayField = Convert.ToBoolean(0)
                    End If
                Catch ex As Exception
                    Throw New LocalizedException(ex, StringTable.LookupString438(), LocalizedException.SeverityTypes.Exception, Nothing)
                End Try

                ' Asignar valores Date time y Time
                Try
                    ' Only a column typed as DateTime also yields a start time here; other types
                    ' give just the date. The value is written and read back through the current
                    ' culture's date format.
                    If TypeOf row(StartDate) Is DateTime Then
                        Dim valuedt = DateTime.Parse(row(StartDate).ToString)
                        schedulerresult.StartDate = Format(valuedt, StringTable.GetText070())
                        schedulerresult.StartTime = Format(valuedt, StringTable.LookupString439())
                    Else
                        Dim valuedt = DateTime.Parse(row(StartDate).ToString)
                        schedulerresult.StartDate = Format(valuedt, StringTable.GetText070())
                    End If
                Catch ex As Exception
                    Throw New LocalizedException(ex, StringTable.LookupString440(), LocalizedException.SeverityTypes.Exception, Nothing)
                End Try

                ' Asignar hora de inicio
                Try
                    ' A start time column overrides the time taken from the date. If no time is
                    ' found, a fixed default time is used, so ConvertTime below always gets a
                    ' value.
                    If StartTime <> StringTable.GetText002() Then
                        schedulerresult.StartTime = row(StartTime).ToString
                    End If
                    If Util.IsBlank(schedulerresult.StartTime) Then
                        schedulerresult.StartTime = StringTable.LookupString441()
                    End If
                Catch ex As Exception
                    Throw New LocalizedException(ex, StringTable.LookupString442(), LocalizedException.SeverityTypes.Exception, Nothing)
                End Try

                ' Asignar valor de fecha fin
                Try
                    If EndDate <> StringTable.GetText002() Then
                        ' A null or unconfigured end date falls back to the start date, which is
                        ' why the start date is filled first.
                        If Not IsDBNull(row(EndDate)) Then
                            If TypeOf row(EndDate) Is DateTime Then
                                Dim valuedt = DateTime.Parse(row(EndDate).ToString)
                                schedulerresult.EndDate = Format(valuedt, StringTable.GetText070())
                                schedulerresult.EndTime = Format(valuedt, StringTable.LookupString439())
                            Else
                                Dim valuedt = DateTime.Parse(row(EndDate).ToString)
                                schedulerresult.EndDate = Format(valuedt, StringTable.GetText070())
                            End If
                        Else
                            schedulerresult.EndDate = schedulerresult.StartDate
                        End If
                    Else
                        schedulerresult.EndDate = schedulerresult.StartDate
                    End If
                Catch ex As Exception
                    Throw New LocalizedException(ex, StringTable.LookupString443(), LocalizedException.SeverityTypes.Exception, Nothing)
                End Try

                ' Asignar valor de horario de fin
                Try
                    ' An end time column overrides any time taken from the end date. If it is
                    ' blank, the same default as the start time applies.
                    If EndTime <> StringTable.GetText002() Then
                        schedulerresult.EndTime = row(EndTime).ToString
                    End If
                    If Util.IsBlank(schedulerresult.EndTime) Then
                        schedulerresult.EndTime = StringTable.LookupString441()
                    End If
                Catch ex As Exception
                    Throw New LocalizedException(ex, StringTable.LookupString444(), LocalizedException.SeverityTypes.Exception, Nothing)
                End Try

                ' Asignar valor de dutacion o calcularlo
                Try
                    ' The three clauses reduce to this: a Duration column is set and either
                    ' EndTime or EndDate is not. The end is then computed as start time plus
                    ' duration in minutes, replacing any end set above.
                    If ((Duration <> StringTable.GetText002() AndAlso EndTime = StringTable.GetText002() AndAlso EndDate = StringTable.GetText002()) OrElse (Duration <> StringTable.GetText002() AndAlso EndTime = StringTable.GetText002()) OrElse (Duration <> StringTable.GetText002() AndAlso EndDate = StringTable.GetText002())) Then

                        ' Only the date part matters here, because the end date is formatted with
                        ' the date-only format.
                        Dim datevalue As Date = CDate(row(StartDate).ToString)
                        Dim startvalue As Integer = ConvertTime(schedulerresult.StartTime)
                        Dim durationnum As Integer

                        ' A blank duration counts as zero minutes; non-integer text makes
                        ' Integer.Parse throw.
                        If row(Duration).ToString = StringTable.GetText002() Then
                            durationnum = 0
                        Else
                            durationnum = Integer.Parse(row(Duration).ToString)
                        End If

                        Dim endvalue As Integer = startvalue + durationnum
                        ' Whole days are carried into the date. Example: start 22:30 is 1350
                        ' minutes; with a duration of 120 the end is 1470 minutes, which becomes
                        ' 30 minutes on the next day, so EndTime is hour 0 followed by 30. A total
                        ' of exactly 1440 is not wrapped and gives hour 24 on the same date.
                        While endvalue > XLS_MINUTES_PER_DAY
                            endvalue = endvalue - XLS_MINUTES_PER_DAY
                            datevalue = datevalue.AddDays(1)
                        End While

                        schedulerresult.EndDate = Format(datevalue, StringTable.GetText070())
                        ' Hours come from integer division and minutes from Mod, with the
                        ' LookupString446 format applied to the minutes.
                        schedulerresult.EndTime = CStr(endvalue \ XLS_MINUTES_PER_HOUR) + StringTable.LookupString445() + (endvalue Mod XLS_MINUTES_PER_HOUR).ToString(StringTable.LookupString446())
                    End If
                Catch ex As Exception
                    Throw New LocalizedException(ex, StringTable.LookupString447(), LocalizedException.SeverityTypes.Exception, Nothing)
                End Try

                ' Añadir objeto al array
                ReDim Preserve schedulerresultarray(counter)
                ' The array is resized before each store, so its length always equals the number
                ' of rows processed; with no rows a zero-length array is returned.
                schedulerresultarray.SetValue(schedulerresult, counter)
                counter += 1

            Next

            Return schedulerresultarray

        Catch ex As Exception
            LocalizedException.ThrowLocalizedException(ex, LocalizedException.SeverityTypes.Exception, Nothing)
        End Try

    End Function

#Region "Auxiliary Functions"
    '**********************************************************************************'
    ' Funciones auxiliares
    Private Const XLS_MINUTES_PER_HOUR As Integer = 60
    Private Const XLS_HOURS_PER_DAY As Integer = 24
    ''' <summary>
    ''' 1440 minutes per day, used to carry computed end times into the next day.
    ''' </summary>
    Private Const XLS_MINUTES_PER_DAY As Integer = XLS_HOURS_PER_DAY * XLS_MINUTES_PER_HOUR
    ''' <summary>
    ''' Converts "h:m" text to minutes after midnight, e.g. "09:15" gives 555. Parts beyond the
    ''' second, such as seconds, are ignored; text without a colon or with non-numeric parts throws.
    ''' </summary>
    Private Shared Function ConvertTime(ByVal value As String) As Integer
        Dim parts() As String = value.Split(New Char() {":"c})

        Return CInt(parts(0)) * XLS_MINUTES_PER_HOUR + CInt(parts(1))
    End Function
#End Region


    ''' <summary>
    ''' Display settings returned by GetSchedulerTemplate. Everything is text as stored except the
    ''' three flags converted to Boolean.
    ''' </summary>
    <Serializable()>
    Public Class SchedulerItemHelper

        Public SchedulerName As String
        Public ActiveMode As String
        Public MonthView As String
        Public AgendaWeekView As String
        Public AgendaDayView As String
        Public ListWeekView As String
        Public SQLValueField As String
        Public SQLDisplayField As String
        Public SQLFilterField As String
        Public DirectTemplate As String
        Public ObjectName As String
        Public ViewName As String
        Public MaxTime As String
        Public MinTime As String
        Public OnClickEvent As String
        Public OnClickJS As String
        Public OnClickDayJS As String
        Public TokenDefault As String
        Public AllDaySlot As String
        Public SlotDuration As String
        Public PageType As String
        Public Target As String
        Public EventLimit As Boolean
        Public DisableResize As Boolean
        Public DisableDrag As Boolean

    End Class

    ''' <summary>
    ''' One scheduler source as returned by GetSchedulerConfig. key holds key column names, and the
    ''' other field entries name columns in the source's view.
    ''' </summary>
    <Serializable()>
    Public Class SchedulerHelper

        Public key As ArrayList
        Public table As String
        Public SQLSentence As String
        Public SchedulerName As String
        Public ObjectName As String
        Public ObjectDescrip As String
        Public ViewName As String
        Public StartDateField As String
        Public EndDateField As String
        Public StartTimeField As String
        Public EndTimeField As String
        Public DurationField As String
        Public ColorField As String
        Public DescripTemplate As String
        Public Icon As String
        Public UserIdField As String
        Public TextColorField As String
        Public CanInsert As Boolean
        Public CanView As Boolean
        Public CanEdit As Boolean
        Public AllDayField As String

    End Class

    ''' <summary>
    ''' One event produced by GetSchedulerResult. Id holds key values, Row holds the full row
    ''' converted by DataRowToList, dates and times are preformatted strings, and AllDayField is the
    ''' converted flag rather than a column name.
    ''' </summary>
    <Serializable()>
    Public Class SchedulerResult

        Public Id As ArrayList
        Public Descrip As String
        Public Row As BaseCollection
        Public StartDate As String
        Public EndDate As String
        Public StartTime As String
        Public EndTime As String
        Public Duration As String
        Public Color As String
        Public TextColor As String
        Public AllDayField As Boolean

    End Class

End Class
