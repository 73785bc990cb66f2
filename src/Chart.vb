Imports OBRIVIA.Environment
Imports OBRIVIA.Utilities
Imports OBRIVIA.Utilities.General
Imports OBRIVIA.Objects
Imports App.Strings
Imports System.Web

''' <summary>
''' Builds the data a client-side chart needs from a module definition. GetHTML resolves the
''' definition, has ChartLoadValues run its SQL (one statement or several) and turn each result row
''' into a ChartData, copies display options from the definition onto a ChartHelper, and attaches a
''' settings collection read from the first row of a settings record named by the module.
''' GetSettings reads that same settings record on its own, given only a setting name. Failures are
''' reported as localized exceptions with error severity.
''' </summary>
Public Class Chart

#Region "Classes"
    ''' <summary>
    ''' One chart point. Every field is text, including value, so numeric formatting is left to the
    ''' consumer; chartType and chartLabel identify which query, and so which dataset, produced the
    ''' point.
    ''' </summary>
    <Serializable()> Public Class ChartData
        Public label As String
        Public value As String
        Public serie As String
        Public backgroundColor As String
        Public borderColor As String
        Public chartType As String
        Public chartLabel As String
    End Class
    ''' <summary>
    ''' Result object handed back to the caller: the loaded points in Values, plus the chart options
    ''' and settings copied from the module definition.
    ''' </summary>
    <Serializable()> Public Class ChartHelper
        Public Values As ArrayList
        Public Options As String
        Public Buttons As ModuleToolbar
        Public columNames As ArrayList
        Public Params As String
        Public Settings As BaseCollection
        Public Labels As String
        Public Series As String
        Public Value As String
        Public ChartBackground As String
        Public ChartBorder As String
        Public Title As String
        Public ChartType As String
        Public Cache As Integer
        Public MixedChartTypes As String
        Public MixedChartLabels As String
        Public ChartLineBorderDash As Boolean
        Public ChartLineFill As Boolean
    End Class
#End Region
    Public Shared Function GetHTML(ByVal ObjectName As String,
                             ByVal ObjectWhere As String,
                             ByVal AdditionalWhere As String,
                             ByVal ModuleName As String,
                             ByVal PageName As String) As ChartHelper

        Try


            Dim moduleInfo As ModuleDefinition = Utils.GetModuleInfo(ObjectName, ObjectWhere, ModuleName, PageName, Nothing)

            ' Loads the settings record whose filter is built from a fixed prefix followed by the
            ' module's ChartSettingName, formatted as a string field.
            Dim obj As DataSet = New EntityObject(StringTable.GetText000(), StringTable.GetText001() & SQL.SQLUtilities.FormatField(GetType(String), moduleInfo.ChartSettingName, 0, True, True, StringTable.GetText002()), OBRIVIA.Web.GlobalVars.ConfToken).GetData
            Dim chartHelperObj As New Chart.ChartHelper

            Dim _translator As New Localization.Translator

            ' Both an object name and a where clause are needed to build the entity and filter its
            ' toolbar; otherwise no entity is passed on and the definition's toolbar is used
            ' unchanged.
            If Not Util.IsBlank(ObjectName) AndAlso Not Util.IsBlank(ObjectWhere) Then
                Dim ob As New EntityObject(ObjectName, ObjectWhere, OBRIVIA.Web.GlobalVars.ConfToken)
                chartHelperObj.Values = ChartLoadValues(ob, moduleInfo, AdditionalWhere)
                chartHelperObj.Buttons = ob.GetToolBar(moduleInfo.Toolbar, Nothing)
            Else
                chartHelperObj.Values = ChartLoadValues(Nothing, moduleInfo, AdditionalWhere)
                chartHelperObj.Buttons = moduleInfo.Toolbar
            End If

            chartHelperObj.Options = moduleInfo.JsonOptions
            chartHelperObj.Labels = moduleInfo.Labels
            chartHelperObj.Series = moduleInfo.Series
            chartHelperObj.Value = moduleInfo.ChartValues
            chartHelperObj.Params = moduleInfo.Params
            ' The title is translated in the user-interface area, so the caller receives display
            ' text rather than the stored key.
            chartHelperObj.Title = _translator.Translate(moduleInfo.Title.ToString, Localization.eTranslation_Areas.t_userinterface)
            chartHelperObj.ChartType = moduleInfo.ChartTypeId
            chartHelperObj.ChartBackground = moduleInfo.ChartBackground
            chartHelperObj.ChartBorder = moduleInfo.ChartBorder
            chartHelperObj.Cache = moduleInfo.Cache
            chartHelperObj.MixedChartLabels = moduleInfo.MixedChartLabels
            chartHelperObj.MixedChartTypes = moduleInfo.MixedChartTypes
            chartHelperObj.ChartLineBorderDash = moduleInfo.ChartLineBorderDash
            chartHelperObj.ChartLineFill = moduleInfo.ChartLineFill
            Dim chartSettings As New BaseCollection

            ' Each column of the first settings row becomes one entry keyed by its column name; if
            ' the settings query returns no rows, Rows(0) throws and the Catch below handles it.
            For Each col As DataColumn In obj.Tables(0).Columns
                chartSettings.Add(col.ColumnName, obj.Tables(0).Rows(0)(col))
            Next
            chartHelperObj.Settings = chartSettings


            Return chartHelperObj
        Catch ex As Exception
            Exceptions.LocalizedException.ThrowLocalizedException(ex, Exceptions.LocalizedException.SeverityTypes.Error, Nothing)
        End Try

    End Function

    ''' <summary>
    ''' Runs the module's SQL and flattens every row of every query into one list of ChartData, in
    ''' query order and then row order.
    ''' </summary>
    Private Shared Function ChartLoadValues(ByVal obj As EntityObject, ByVal moduleInfo As ModuleDefinition, ByVal additionalWhere As String) As ArrayList


        ' Precondition: a module without SQL cannot produce points, so this is rejected before any
        ' query is built.
        If Util.IsBlank(moduleInfo.SQLSentence) Then Throw New Exceptions.LocalizedException(StringTable.GetText003(), Exceptions.LocalizedException.SeverityTypes.Error, Nothing)


        Dim querys As New List(Of Dictionary(Of String, String))()
        Dim resultTable As DataTable = Nothing
        Dim DB As Data.DataManager = Nothing
        Dim chartValues As New ArrayList
        Try


            ' Mixed mode: statements are split on semicolons, and chart types and labels are split
            ' on pipes and matched by position. For example, three statements with types
            ' "bar|line" give the third statement the default type from GetText007.
            If moduleInfo.SQLSentence.Contains(StringTable.GetText004()) Then
                Dim sqls As String() = moduleInfo.SQLSentence.Split(";"c)
                Dim types As String() = moduleInfo.MixedChartTypes.Split("|"c)
                Dim labels As String() = moduleInfo.MixedChartLabels.Split("|"c)
                For index As Integer = 0 To sqls.Length - 1
                    Dim charttype As Dictionary(Of String, String) = New Dictionary(Of String, String)
                    charttype.Add(StringTable.GetText005(), sqls(index))
                    charttype.Add(StringTable.GetText006(), If(index <= types.Length - 1, types(index), StringTable.GetText007()))
                    ' For a missing label, the concatenated text is never Nothing, so the binary
                    ' If always yields it: with one label, index 2 gets the GetText009 prefix
                    ' followed by "2".
                    charttype.Add(StringTable.GetText008(), If(index > labels.Length - 1, If(StringTable.GetText009() & index.ToString, StringTable.GetText002()), labels(index)))
                    querys.Add(charttype)
                Next
            Else
                ' Single mode: one query, using the module's own chart type and its Labels column
                ' name as the dataset label.
                Dim charttype As Dictionary(Of String, String) = New Dictionary(Of String, String)
                charttype.Add(StringTable.GetText005(), moduleInfo.SQLSentence)
                charttype.Add(StringTable.GetText006(), moduleInfo.ChartTypeId)
                charttype.Add(StringTable.GetText008(), moduleInfo.Labels)
                querys.Add(charttype)
            End If

            If querys.Count > 0 Then
                For Each query As Dictionary(Of String, String) In querys
                    Dim sqlText As String = query(StringTable.GetText005())
                    ' The extra filter is merged into each query's SQL, so every dataset is
                    ' restricted in the same way.
                    If Not Util.IsBlank(additionalWhere) Then
                        sqlText = SQL.SQLUtilities.AddWhere(query(StringTable.GetText005()), additionalWhere, True)
                    End If
                    ' A DataManager is created for each query on the module's connection string.
                    DB = New Data.DataManager(moduleInfo.ConnStringID, False, Nothing)
                    resultTable = DB.DataTable(sqlText, Nothing)
                    If resultTable.Rows.Count > 0 Then

                        For Each row As DataRow In resultTable.Rows
                            Dim chart As New ChartData
                            For Each col As DataColumn In resultTable.Columns
                                ' Columns are matched case-insensitively and the first matching
                                ' Case wins, so if two configured names are equal, only the
                                ' earlier field is set; unmatched columns leave the field as
                                ' Nothing.
                                Select Case col.ToString.ToLower
                                    Case moduleInfo.ChartValues.ToString.ToLower
                                        chart.value = row(col).ToString
                                    Case moduleInfo.Series.ToString.ToLower
                                        chart.serie = row(col).ToString
                                    Case moduleInfo.Labels.ToString.ToLower
                                        chart.label = row(col).ToString
                                    Case StringTable.GetText010().ToString.ToLower
                                        chart.backgroundColor = row(col).ToString
                                    Case StringTable.GetText011().ToString.ToLower
                                        chart.borderColor = row(col).ToString
                                End Select
                                ' Every point from the same query gets the same type and label,
                                ' taken from its query dictionary.
                                chart.chartType = query(StringTable.GetText006())
                                chart.chartLabel = query(StringTable.GetText008())
                            Next
                            chartValues.Add(chart)
                        Next
                    End If
                Next

            End If

            Return chartValues

        Catch ex As Exception
            ' Any failure while building or running the queries is rethrown as a localized
            ' exception that keeps the original exception.
            Throw New Exceptions.LocalizedException(ex, StringTable.GetText012(), Exceptions.LocalizedException.SeverityTypes.Error, Nothing)
        Finally
            ' Runs on both success and failure, so the result table is disposed and the data
            ' manager closed even when a query throws.
            If resultTable IsNot Nothing Then
                resultTable.Dispose()
            End If
            If DB IsNot Nothing Then
                DB.Close()
            End If
        End Try

    End Function
    ''' <summary>
    ''' Get the chart settings
    ''' </summary>
    Public Shared Function GetSettings(ChartSettingName As String) As ChartHelper

        ' Same settings lookup as in GetHTML, but only Settings is filled; every other ChartHelper
        ' field stays at its default.
        Try


            Dim obj As DataSet = New EntityObject(StringTable.GetText000(), StringTable.GetText001() & SQL.SQLUtilities.FormatField(GetType(String), ChartSettingName, 0, True, True, StringTable.GetText002()), OBRIVIA.Web.GlobalVars.ConfToken).GetData

            Dim chartHelperObj As New Chart.ChartHelper
            Dim chartSettings As New BaseCollection

            For Each col As DataColumn In obj.Tables(0).Columns
                chartSettings.Add(col.ColumnName, obj.Tables(0).Rows(0)(col))
            Next
            chartHelperObj.Settings = chartSettings

            Return chartHelperObj
        Catch ex As Exception
            Exceptions.LocalizedException.ThrowLocalizedException(ex, Exceptions.LocalizedException.SeverityTypes.Error, Nothing)
        End Try

    End Function

End Class
