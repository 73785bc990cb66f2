Imports OBRIVIA.Utilities
Imports OBRIVIA.Utilities.General
Imports OBRIVIA.Web
Imports OBRIVIA.Objects
Imports OBRIVIA.Exceptions
Imports OBRIVIA.Data
Imports OBRIVIA.Utilities.SQL
Imports OBRIVIA.Environment
Imports App.Strings

''' <summary>
''' Produces year-view scheduler data: holiday dates, per-category event markers and combo settings,
''' all driven by the scheduler record that matches the module's SchedulerName.
''' </summary>
Public Class SchedulerYear

    ''' <summary>
    ''' Returns one SchedulerItemHelper per row dated between Start and End, taken from the holiday
    ''' source named on the scheduler record; when the needed fields are not configured, an empty
    ''' array is returned.
    ''' </summary>
    Public Shared Function GetSchedulerHolidays(ByVal ModuleName As String, ByVal Start As String, ByVal [End] As String) As SchedulerItemHelper()
        Try
            Dim ModuleInfo As ModuleDefinition = GlobalVars.ConfToken.EnvironmentSettings.GetModule(ModuleName)
            Dim ListMarker(-1) As SchedulerItemHelper
            Dim vDate As DateTime
            Dim k As Integer = 0

            ' The scheduler configuration record is loaded by matching SchedulerName with the
            ' module's value placed inside a quoted literal.
            Dim oSMS As New EntityObject(StringTable.LookupString395(), "[SchedulerName]='" & ModuleInfo.SchedulerName.ToString & "'", GlobalVars.ConfToken)

            ' All three fields must be set: one names the date column, one names the object whose
            ' ParentName collection is queried, and one names the view to read.
            If Not Util.IsBlank(oSMS(StringTable.LookupString464())) AndAlso Not Util.IsBlank(oSMS(StringTable.LookupString466())) AndAlso Not Util.IsBlank(oSMS(StringTable.LookupString467())) Then
                ' Start and End have their single quotes doubled before being placed inside quoted
                ' literals, so an input such as O'x becomes O''x; the date column name is used on
                ' both sides of the range.
                Dim WhereClause As String = oSMS(StringTable.LookupString464()).ToString & StringTable.LookupString435() & Replace(Start, "'", "''") & StringTable.LookupString434() & oSMS(StringTable.LookupString464()).ToString & StringTable.LookupString433() & Replace([End], "'", "''") & "'"

                ' Reads at most 5000 rows starting from the first one, so later rows in the range
                ' are not returned.
                Dim oDW As DataTable = New EntityCollection(GlobalVars.ConfToken.ObjectsConfiguration(oSMS(StringTable.LookupString466()).ToString).ParentName, StringTable.GetText002(), GlobalVars.ConfToken).GetDataView(oSMS(StringTable.LookupString467()).ToString, 0, 5000, WhereClause, StringTable.GetText002())


                For Each row As DataRow In oDW.Rows
                    Dim sch As New SchedulerItemHelper

                    ' The date column is parsed with DateTime.Parse; a value it cannot read throws
                    ' and ends the whole call in the Catch block.
                    vDate = DateTime.Parse(row(oSMS(StringTable.LookupString464()).ToString).ToString)

                    ' Dates are normalised to yyyy-MM-dd text regardless of how the column stores
                    ' them.
                    sch.Date = Format(vDate, "yyyy-MM-dd")

                    ' The array grows by one slot per row, so k always equals the number of items
                    ' stored so far.
                    ReDim Preserve ListMarker(k)
                    ListMarker.SetValue(sch, k)
                    k = k + 1
                Next

            End If

            Return ListMarker

        Catch ex As Exception
            LocalizedException.ThrowLocalizedException(ex, LocalizedException.SeverityTypes.Error, Nothing)
        End Try
    End Function
    ''' <summary>
    ''' For every category row of the module's scheduler, collects the category's object, view, date
    ''' column and display settings and lets buildMarker append that category's markers to one
    ''' shared result array.
    ''' </summary>
    Public Shared Function GetSchedulerYearConfig(ByVal ObjName As String, ByVal ObjectWhere As String, ByVal ModuleName As String,
                                              ByVal Start As String, ByVal [End] As String,
                                              ByVal AdditionalWhere As String, ByVal Filter As String) As SchedulerYearResult()

        Try
            Dim ModuleInfo As ModuleDefinition = GlobalVars.ConfToken.EnvironmentSettings.GetModule(ModuleName)
            Dim oSMS As New EntityObject(StringTable.LookupString395(), "[SchedulerName]='" & ModuleInfo.SchedulerName.ToString & "'", GlobalVars.ConfToken)
            Dim SchedulerValues(-1) As SchedulerYearResult

            Dim TableName As String = StringTable.GetText002()
            Dim SQLMarkers As String

            ' Categories are read from SYS_SCHEDULER_CAT by matching the module's SchedulerName
            ' inside a quoted literal.
            SQLMarkers = "SELECT * FROM [SYS_SCHEDULER_CAT]  WHERE [SchedulerName]='" & ModuleInfo.SchedulerName.ToString & "'"

            Dim pageType As String
            Dim target As String
            Dim TokenDefault As String
            Dim OnClickJSMarker As String

            ' These four settings come from the scheduler record, not the category, so they are
            ' identical on every marker of every category.
            pageType = oSMS(StringTable.LookupString415()).ToString
            target = oSMS(StringTable.LookupString416()).ToString
            TokenDefault = oSMS(StringTable.LookupString412()).ToString
            OnClickJSMarker = oSMS(StringTable.LookupString410()).ToString

            ' pageType and target fall back to configured defaults only when they equal the shared
            ' default string.
            If pageType = StringTable.GetText002() Then
                pageType = StringTable.GetText368()
            End If
            If target = StringTable.GetText002() Then
                target = StringTable.LookupString420()
            End If

            Dim dm As DataManager = New DataManager(StringTable.GetText022(), False, Nothing)
            Dim dtCat As DataTable = dm.DataTable(SQLMarkers, Nothing)

            For Each row As DataRow In dtCat.Rows

                Dim arrKey As New ArrayList
                Dim ObjectName As String = row(StringTable.GetText033()).ToString
                Dim ViewName As String = row(StringTable.GetText350()).ToString
                Dim PrefixKey As String = row(StringTable.LookupString422()).ToString
                Dim ColorField As String = row(StringTable.LookupString427()).ToString
                Dim DescripTemplate As String = row(StringTable.LookupString428()).ToString
                Dim WhereFilterMarker As String = row(StringTable.LookupString429()).ToString


                ' A category entity is created only to read its table name, its key column names
                ' and the current user's view and update rights.
                Dim ObjCat As EntityObject = New EntityObject(ObjectName, StringTable.GetText002(), GlobalVars.ConfToken)
                TableName = ObjCat.TableName


                ' Key names are collected in KeyCollection order; buildMarker later reads those
                ' same names as columns from each data row.
                If ObjCat.KeyCollection.Count > 0 Then

                    For Each pair As KeyValuePair(Of String, Object) In ObjCat.KeyCollection
                        arrKey.Add(pair.Key.ToString)
                    Next

                End If
                Dim canView As Boolean = ObjCat.CanView
                Dim canEdit As Boolean = ObjCat.CanUpdate

                ' The growing array is passed in and returned each time, so markers accumulate
                ' across categories; for example, categories with 3 and 2 matching rows yield 5
                ' entries in that order.
                SchedulerValues = buildMarker(ObjectName, ViewName, Start, [End], PrefixKey, arrKey, ColorField, SchedulerValues, DescripTemplate, pageType, target, canView, canEdit, AdditionalWhere, ModuleInfo.ObjectName, ModuleInfo.ObjectFilter, TableName, ObjName, ObjectWhere, ModuleName, Filter, WhereFilterMarker, TokenDefault, OnClickJSMarker)
            Next


            Return SchedulerValues

        Catch ex As Exception
            LocalizedException.ThrowLocalizedException(ex, LocalizedException.SeverityTypes.Error, Nothing)
        End Try

    End Function


    ''' <summary>
    ''' Builds the where clause for one category, reads its view and appends one SchedulerYearResult
    ''' per row to Markers, returning the enlarged array.
    ''' </summary>
    Private Shared Function buildMarker(ByVal ObjectName As String, ByVal ViewName As String,
                                  ByVal Start As String, ByVal [End] As String,
                                  ByVal prefijo As String, ByVal arrKey As ArrayList,
                                  ByVal ColorField As String, ByVal Markers() As SchedulerYearResult, ByVal DescripTemplate As String, ByVal pageType As String, ByVal target As String,
                                  ByVal view As Boolean, ByVal edit As Boolean,
                                  ByVal AdditionalWhere As String, ByVal ObjectNameMod As String, ByVal ObjectFilterMod As String, ByVal TableName As String,
                                  ByVal ObjectNameProd As String, ByVal ObjectWhereProd As String, ByVal ModuleNameProd As String, ByVal CurrentFilter As String, ByVal WhereFilterMarker As String,
                                  ByVal TokenDefault As String, ByVal OnClickJSMarker As String) As SchedulerYearResult()

        Try


            Dim DataViewCal As DataTable
            Dim WhereClause As String
            Dim objCollection As New OBRIVIA.Objects.EntityCollection(GlobalVars.ConfToken.ObjectsConfiguration(ObjectName).ParentName, StringTable.GetText002(), GlobalVars.ConfToken)
            Dim FilterToken As String = StringTable.GetText002()
            ' x starts at the current length so new markers are placed after those added by
            ' earlier categories.
            Dim x As Integer = Markers.Length

            ' prefijo is the category's date column; it is used here for the range condition and
            ' later to read each marker's date.
            WhereClause = prefijo & StringTable.LookupString435() & Replace(Start, "'", "''") & StringTable.LookupString434() & prefijo & StringTable.LookupString433() & Replace([End], "'", "''") & "'"

            Dim currentObject As String = ObjectNameMod

            Dim translator As New Localization.Translator

            ' A configured TokenDefault is wrapped and resolved through the user security's
            ' default variables; the result is only used when no explicit filter value is passed.
            If TokenDefault <> StringTable.GetText002() Then
                FilterToken = GlobalVars.ConfToken.UserSecurity.ParseDefaultVars(StringTable.GetText016() & TokenDefault & StringTable.LookupString432())
            End If

            ' When the module's object name, lowercased, equals a fixed string-table value, the
            ' object name passed by the caller is used instead.
            If currentObject.ToLower = StringTable.GetText014() Then
                currentObject = ObjectNameProd
            End If

            If Not Util.IsBlank(currentObject) Then
                ' A collection object is replaced by its DefaultChild, matching how Map.GetHTML
                ' resolves object names.
                If GlobalVars.ConfToken.ObjectsConfiguration(currentObject).IsCollection Then
                    currentObject = GlobalVars.ConfToken.ObjectsConfiguration(currentObject).DefaultChild
                End If
            End If


            ' ObjectWhereProd is appended only for the category whose object matches the resolved
            ' module object; other categories keep just their range condition.
            If ObjectName = currentObject Then
                If Not Util.IsBlank(ObjectFilterMod) OrElse Not Util.IsBlank(ObjectWhereProd) Then
                    Utils.GetModuleInfo(ObjectNameProd, ObjectWhereProd, ModuleNameProd, StringTable.GetText002(), Nothing)
                    WhereClause = WhereClause & StringTable.LookupString449() & ObjectWhereProd
                End If
            End If

            ' The marker filter applies only to categories that define WhereFilterMarker; a
            ' caller-supplied CurrentFilter, with quotes doubled, takes priority over the resolved
            ' FilterToken.
            If WhereFilterMarker <> StringTable.GetText002() Then
                If CurrentFilter <> StringTable.GetText002() Then
                    WhereClause = WhereClause & StringTable.LookupString449() & WhereFilterMarker & StringTable.LookupString436() & Replace(CurrentFilter, "'", "''") & StringTable.LookupString437()

                Else
                    If FilterToken <> StringTable.GetText002() Then
                        WhereClause = WhereClause & StringTable.LookupString449() & WhereFilterMarker & StringTable.LookupString436() & FilterToken & StringTable.LookupString437()
                    End If
                End If
            End If
            ' AdditionalWhere is joined with the same connector used above whenever a clause
            ' already exists, so the caller's condition narrows rather than replaces the range.
            If Not Util.IsBlank(AdditionalWhere) Then
                If Not Util.IsBlank(WhereClause) Then
                    WhereClause = WhereClause & StringTable.LookupString449() & AdditionalWhere
                Else
                    WhereClause = WhereClause & AdditionalWhere
                End If

            End If


            ' At most 5000 rows are read per category.
            DataViewCal = objCollection.GetDataView(ViewName, 0, 5000, WhereClause, StringTable.GetText002())

            For Each rowCal As DataRow In DataViewCal.Rows

                Dim ID As New ArrayList
                Dim DateMarker As DateTime
                ' The marker date is parsed from the date column; an unreadable value ends the
                ' call through the Catch block.
                DateMarker = DateTime.Parse(rowCal(prefijo).ToString)

                ' ID holds the key values in the same order as arrKey, so id(i) is the value of
                ' key(i).
                For Each key As String In arrKey
                    ID.Add(rowCal(key).ToString)
                Next


                Dim objMarker As New SchedulerYearResult
                objMarker.calendar = ObjectName.ToString
                objMarker.id = ID
                objMarker.key = arrKey
                objMarker.table = TableName
                ' The same template is translated for every row of the category.
                objMarker.eventName = translator.TranslateMarker(DescripTemplate)
                ' The full row is also returned as a collection so the client can read any column.
                objMarker.Row = SQLUtilities.DataRowToList(rowCal, GlobalVars.ConfToken)
                objMarker.Date = Format(DateMarker, "yyyy-MM-dd")
                ' The colour is read per row from the column named by the category's ColorField.
                objMarker.color = rowCal(ColorField).ToString
                objMarker.pageType = pageType
                objMarker.target = target
                objMarker.canView = view
                objMarker.canEdit = edit
                objMarker.OnClickJS = OnClickJSMarker
                ' The array grows one slot per row, keeping x equal to the number of markers
                ' stored.
                ReDim Preserve Markers(x)
                Markers.SetValue(objMarker, x)
                x = x + 1
            Next


            Return Markers


        Catch ex As Exception
            LocalizedException.ThrowLocalizedException(ex, LocalizedException.SeverityTypes.Error, Nothing)
        End Try

    End Function

    ''' <summary>
    ''' Reads the combo settings straight from the scheduler record matched by the module's
    ''' SchedulerName; no data query is run.
    ''' </summary>
    Public Shared Function GetSchedulerCombo(ByVal ModuleName As String) As SchedulerComboItemHelper
        Try
            Dim ComboScheduler As SchedulerComboItemHelper
            Dim objScheduler As New EntityObject(StringTable.LookupString395(), "[SchedulerName]='" & GlobalVars.ConfToken.EnvironmentSettings.GetModule(ModuleName).SchedulerName & "'", GlobalVars.ConfToken)

            ComboScheduler = New SchedulerComboItemHelper With {
                .SQLValueField = objScheduler(StringTable.LookupString403()).ToString,
                .SQLDisplayField = objScheduler(StringTable.LookupString404()).ToString,
                .SQLFilterField = objScheduler(StringTable.LookupString405()).ToString,
                .DirectTemplate = objScheduler(StringTable.LookupString406()).ToString,
                .ObjectName = objScheduler(StringTable.GetText033()).ToString,
                .ViewName = objScheduler(StringTable.GetText350()).ToString
            }


            Return ComboScheduler

        Catch ex As Exception
            LocalizedException.ThrowLocalizedException(ex, LocalizedException.SeverityTypes.Error, Nothing)
        End Try
    End Function

    <Serializable()> Public Class SchedulerItemHelper
        Public [Date] As String
    End Class

    ''' <summary>
    ''' One year-view event: its category object, key names with matching values, table, display
    ''' text, full row, normalised date, colour, navigation settings and the category's permissions.
    ''' </summary>
    <Serializable()> Public Class SchedulerYearResult
        Public calendar As String
        Public id As ArrayList
        Public key As ArrayList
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
    End Class
    ''' <summary>
    ''' Field, template, object and view names the client needs to build the scheduler's selection
    ''' combo.
    ''' </summary>
    <Serializable()> Public Class SchedulerComboItemHelper
        Public SQLValueField As String
        Public SQLDisplayField As String
        Public SQLFilterField As String
        Public DirectTemplate As String
        Public ObjectName As String
        Public ViewName As String
    End Class
End Class
