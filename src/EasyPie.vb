Imports OBRIVIA.Data
Imports OBRIVIA.Web.GlobalVars
Imports OBRIVIA.Utilities
Imports OBRIVIA.Objects
Imports OBRIVIA.Exceptions
Imports OBRIVIA.Utilities.SQL
Imports OBRIVIA.Utilities.General
Imports OBRIVIA.Environment
Imports App.Strings

''' <summary>
''' Loads the rows, JSON options and toolbar for a configured module and returns them together in
''' one EasyPieHelper, not as markup. All database work goes through the private GetDataTable.
''' </summary>
Public Class EasyPie
    ''' <summary>
    ''' Marked Serializable so the result bundle can be serialized as a whole. Data holds the query
    ''' rows after SQLUtilities.DataTableToList converts them.
    ''' </summary>
    <Serializable()> _
    Public Class EasyPieHelper
        Public Data As List(Of BaseCollection)
        Public Options As String
        Public Buttons As ModuleToolbar
    End Class

    Public Shared Function GetHTML(ObjectName As String, ObjectWhere As String, ModuleName As String, PageName As String) As EasyPieHelper
        Try
            Dim objName As String = ObjectName
            If Not Util.IsBlank(ObjectName) Then
                ' A collection-type object is replaced by its configured DefaultChild, so both the
                ' module lookup and the EntityObject below use the child's name.
                If ConfToken.ObjectsConfiguration(ObjectName).IsCollection Then
                    objName = ConfToken.ObjectsConfiguration(ObjectName).DefaultChild
                End If
            End If
            Dim ModuleInfo As ModuleDefinition

            ModuleInfo = Utils.GetModuleInfo(objName, ObjectWhere, ModuleName, PageName, Nothing)

            Dim obj As EntityObject
            Dim ret As New EasyPieHelper

            ' An entity is built only when both a name and a where clause are present. Without
            ' one, the module SQL runs unparsed and the toolbar is taken unchanged from
            ' ModuleInfo.
            If Not Util.IsBlank(objName) AndAlso Not Util.IsBlank(ObjectWhere) Then

                obj = New EntityObject(objName, ObjectWhere, ConfToken)
                ret.Options = ModuleInfo.JsonOptions
                ret.Data = SQLUtilities.DataTableToList(GetDataTable(obj, ModuleInfo), ConfToken)
                ' The entity builds its toolbar from the module's toolbar, so toolbar entries can
                ' depend on the loaded record.
                ret.Buttons = obj.GetToolBar(ModuleInfo.Toolbar, Nothing)

            Else
                ret.Options = ModuleInfo.JsonOptions
                ret.Data = SQLUtilities.DataTableToList(GetDataTable(Nothing, ModuleInfo), ConfToken)
                ret.Buttons = ModuleInfo.Toolbar
            End If

            Return ret

        Catch ex As Exception
            LocalizedException.ThrowLocalizedException(ex, LocalizedException.SeverityTypes.Exclamation, Nothing)
        End Try

    End Function

    ''' <summary>
    ''' Requires a non-blank SQLSentence and throws a localized error otherwise. The entity, when
    ''' given, fills its values into both the SQL and the ObjectFilter through ParseString. The
    ''' filter is then appended with AddWhere, and the query runs on the module's own connection.
    ''' </summary>
    Private Shared Function GetDataTable(appObject As EntityObject, ModuleInfo As ModuleDefinition) As DataTable
        If Util.IsBlank(ModuleInfo.SQLSentence) Then Throw New LocalizedException(StringTable.LookupString711(), LocalizedException.SeverityTypes.Exclamation, Nothing)

        Dim sql As String = ModuleInfo.SQLSentence
        ' The where text starts as GetText002 and becomes ObjectFilter only when a filter is
        ' configured. It is appended only if it ends up non-blank.
        Dim where As String = StringTable.GetText002()
        Dim dbManager As DataManager = Nothing

        Try
            If Not appObject Is Nothing Then sql = appObject.ParseString(sql, False)
            If Not Util.IsBlank(ModuleInfo.ObjectFilter) Then
                If Not appObject Is Nothing Then
                    where = appObject.ParseString(ModuleInfo.ObjectFilter, False)
                Else
                    where = ModuleInfo.ObjectFilter
                End If
            End If

            If Not Util.IsBlank(where) Then
                sql = SQLUtilities.AddWhere(sql, where, True)
            End If

            ' A new DataManager is opened on every call. The Finally block closes it even after
            ' the Return has produced the table.
            dbManager = New DataManager(ModuleInfo.ConnStringID, False, Nothing)
            Return dbManager.DataTable(sql, Nothing)

        Catch ex As Exception
            LocalizedException.ThrowLocalizedException(ex, LocalizedException.SeverityTypes.Exclamation, Nothing)
        Finally
            If Not dbManager Is Nothing Then
                dbManager.Close()
            End If
        End Try
    End Function


End Class
