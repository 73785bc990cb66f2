Imports OBRIVIA.Data
Imports OBRIVIA.Utilities.General

Namespace OBRIVIA.Environment
    Partial Public Class ModuleDefinition
        ''' <summary>
        ''' Cached scheduler name; Nothing means not yet read, and once read it is never Nothing
        ''' again, so the query runs once per instance.
        ''' </summary>
        Private _schedulerName As String

        ''' <summary>The scheduler that the module shows (modules.schedulername); blank when it shows none.</summary>
        Public ReadOnly Property SchedulerName As String
            Get
                If _schedulerName Is Nothing Then
                    Using dm As New DataManager(ConnectionStringCollection.ConfigurationId)
                        Dim value = dm.GetValue("select [schedulername] from [modules] where [modulename] = @ModuleName", New BaseCollection From {{"ModuleName", ModuleName}})
                        ' Throwing before the cache is set means a failed read is retried on the
                        ' next access instead of caching a blank.
                        If dm.LastException IsNot Nothing Then Throw New Exceptions.LocalizedException(dm.LastException, "The scheduler of module " & ModuleName & " could not be read.")
                        ' Convert.ToString turns a missing row or a database null into an empty
                        ' string, which is the blank "no scheduler" value.
                        _schedulerName = Convert.ToString(value)
                    End Using
                End If
                Return _schedulerName
            End Get
        End Property
    End Class
End Namespace

Namespace OBRIVIA.Objects.Settings
    Partial Public Interface IObjectSettings
        ReadOnly Property IconClass As String
    End Interface

    Partial Public Class ObjectSettings
        ''' <summary>
        ''' The interface member is implemented privately under another name so it can forward to
        ''' the class's own IconClass without a name clash.
        ''' </summary>
        Private ReadOnly Property SettingsIconClass As String Implements IObjectSettings.IconClass
            Get
                Return IconClass
            End Get
        End Property
    End Class
End Namespace

Namespace OBRIVIA.Utilities.SQL
    Partial Public NotInheritable Class SQLUtilities
        ''' <summary>A row's values by column name (Nothing for null), as DataTableToList gives each row.</summary>
        Public Shared Function DataRowToList(row As DataRow, Optional token As Object = Nothing) As BaseCollection
            Dim item As New BaseCollection()
            For Each column As DataColumn In row.Table.Columns
                ' DBNull becomes Nothing, so callers test values with Is Nothing rather than
                ' IsDBNull.
                item(column.ColumnName) = If(IsDBNull(row(column)), Nothing, row(column))
            Next
            Return item
        End Function
    End Class
End Namespace
