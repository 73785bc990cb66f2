Imports OBRIVIA.Objects
Imports OBRIVIA.Utilities.General
Imports OBRIVIA.Web
Imports OBRIVIA.Utilities.SQL
Imports OBRIVIA.Exceptions
Imports OBRIVIA.Data
Imports OBRIVIA.Objects.Settings
Imports App.Strings

Public Class Report

    ''' <summary>
    ''' Loads a report's configuration from a stored procedure. The report name is always passed,
    ''' and the object name only when it is not blank. The first row returned becomes the
    ''' configuration. An empty result raises ArgumentException instead of returning Nothing.
    ''' </summary>
    Public Shared Function GetReportConfig(ReportName As String, ObjectName As String, ObjectWhere As String) As BaseCollection
        Dim DataManager As New DataManager(StringTable.GetText022(), False, Nothing)
        Dim sp_params As New BaseCollection
        sp_params.Add(StringTable.GetText127(), ReportName.ToString)

        If Not Util.IsBlank(ObjectName) Then
            sp_params.Add(StringTable.GetText033(), ObjectName)
        End If

        Dim dtTable As New DataTable

        DataManager.ExecuteStoredResult(StringTable.GetText344(), sp_params, dtTable)


        If dtTable.Rows.Count > 0 Then
            Dim reportConfig As BaseCollection
            ' Only the first row is used, and any further rows are ignored.
            reportConfig = SQLUtilities.DataTableToList(dtTable, GlobalVars.ConfToken)(0)

            'Retrieve record count for collection report.
            If reportConfig.Item(StringTable.GetText345()) > 0 And GlobalVars.ConfToken.ObjectsConfiguration(ObjectName).IsCollection Then
                ' The count uses the same ObjectWhere filter that the report will apply, so it
                ' matches the rows the report will show.
                Dim objCollection As New EntityCollection(ObjectName, ObjectWhere, GlobalVars.ConfToken)
                reportConfig.Add(StringTable.GetText346(), objCollection.Count)
            End If


            Return reportConfig
        Else
            Throw New ArgumentException(StringTable.GetText347())
        End If


    End Function
    ''' <summary>
    ''' Exports an object's or a collection's data view to an Excel file and returns a download
    ''' link. If the export returns False, Success stays False and Link stays Nothing. The export
    ''' runs under impersonation, which the Finally block undoes whether the export succeeds or
    ''' fails.
    ''' </summary>
    Public Shared Function GetReportExcel(ObjectName As String, ObjectWhere As String, ReportName As String, Optional AdditionalWhere As String = Nothing) As ReportExcelHelper
        Dim res As New ReportExcelHelper

        Dim oImp As New OBRIVIA.Security.Impersonate

        Try
            ' The report's settings entity is loaded before impersonation starts, so it is read
            ' under the caller's own identity.
            Dim objSettingsReport As New EntityObject(StringTable.GetText348(), StringTable.GetText349() & ReportName & StringTable.GetText081(), GlobalVars.ConfToken)
            oImp.startImpersonation()

            Dim ds As DataSet

            ' Collections and single objects call different GetDataView overloads. Both pass the
            ' same settings column value, range arguments 0 and 1000000, and AdditionalWhere.
            If GlobalVars.ConfToken.ObjectsConfiguration.AllObjects()(ObjectName).IsCollection Then
                Dim objCollection = New EntityCollection(ObjectName, ObjectWhere, GlobalVars.ConfToken)
                ds = objCollection.GetDataView(objSettingsReport.Item(StringTable.GetText350()).ToString, 0, 1000000, AdditionalWhere, StringTable.GetText002()).DataSet
            Else
                Dim obj = New EntityObject(ObjectName, ObjectWhere, GlobalVars.ConfToken)
                ds = obj.GetDataView(objSettingsReport.Item(StringTable.GetText350()).ToString, 0, 1000000, AdditionalWhere, StringTable.GetText002(), StringTable.GetText002(), Nothing).DataSet
            End If

            If Util.DataSetToExcel(GlobalVars.ConfToken.MapPath(StringTable.GetText351() & objSettingsReport.Item(StringTable.GetText352()).ToString & StringTable.GetText353()), ds) Then
                Dim download As New Utilities.Download
                download.Path = GlobalVars.ConfToken.MapPath(StringTable.GetText351() & objSettingsReport.Item(StringTable.GetText352()).ToString & StringTable.GetText353())
                ' The download object is set to remove the generated file once it has been
                ' downloaded.
                download.DeleteAfterDownload = True

                res.Success = True
                res.Link = String.Format(StringTable.GetText315(), GlobalVars.ConfToken.ResolveUrl(download.GetLink(False, Nothing)))
            End If

            Return res

        Catch ex As Exception
            ' Any failure is rethrown as a localized error exception, so this method never returns
            ' a partial helper.
            Exceptions.LocalizedException.ThrowLocalizedException(ex, Exceptions.LocalizedException.SeverityTypes.Error, Nothing)
        Finally
            oImp.undoImpersonation()
        End Try


    End Function
    ''' <summary>
    ''' Serializable result holding the success flag and the download link text.
    ''' </summary>
    <Serializable()>
    Public Class ReportExcelHelper
        Public Success As Boolean = False
        Public Link As String
    End Class


End Class
