Imports System.Configuration
Imports MySqlConnector
Imports OBRIVIA.Configuration.Tokens
Imports OBRIVIA.Utilities.General

Namespace OBRIVIA.Data

    Public Enum eDBType
        SQLServer = 0
        MySQL = 1
    End Enum

    ''' <summary>One connection of the application, by id, as web.config names it.</summary>
    <Serializable()>
    Public Class UserConnection
        Public Id As String
        Public ConnString As String
        Public DBType As eDBType
        Public SQLContext As Object
    End Class

    ''' <summary>The application's settings (appSettings of web.config), read once when first asked:
    ''' the file does not change while the application runs.</summary>
    Public NotInheritable Class ApplicationSettings
        ''' <summary>
        ''' Keys are compared without regard to case, so asking for "obrivia.confconnection" finds a
        ''' key written as "OBRIVIA.ConfConnection".
        ''' </summary>
        Private Shared ReadOnly _values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>
        ''' The shared constructor runs once, before Value is first used, and copies every
        ''' appSettings key with its value.
        ''' </summary>
        Shared Sub New()
            For Each key As String In ConfigurationManager.AppSettings.AllKeys
                _values(key) = ConfigurationManager.AppSettings(key)
            Next
        End Sub

        ''' <summary>A setting's value; the fallback when it is not set.</summary>
        Public Shared Function Value(key As String, fallback As String) As String
            Dim result As String = Nothing
            ' The fallback is used only when the key is absent; a key set to an empty value
            ' returns the empty string.
            Return If(_values.TryGetValue(key, result), result, fallback)
        End Function
    End Class

    ''' <summary>The connections of web.config; an empty or unknown id is the configuration connection.</summary>
    <Serializable()>
    Public Class ConnectionStringCollection
        ' Read once: the configuration file does not change while the application runs.
        Private Shared ReadOnly _items As New Dictionary(Of String, UserConnection)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>
        ''' This initializer runs before the shared constructor's loop, so ConfigurationId is set
        ''' before any connection is read; it is "OBRIVIA" when appSettings has no
        ''' OBRIVIA.ConfConnection.
        ''' </summary>
        Public Shared ReadOnly ConfigurationId As String = ApplicationSettings.Value("OBRIVIA.ConfConnection", "OBRIVIA")

        Shared Sub New()
            For Each cs As ConnectionStringSettings In ConfigurationManager.ConnectionStrings
                ' Only entries whose providerName is MySqlConnector are kept, and each is typed
                ' MySQL; any other entry is left out, so asking for it returns the configuration
                ' connection.
                If cs.ProviderName = "MySqlConnector" Then
                    _items(cs.Name) = New UserConnection With {.Id = cs.Name, .ConnString = cs.ConnectionString, .DBType = eDBType.MySQL}
                End If
            Next
        End Sub

        ''' <summary>
        ''' A Nothing or unknown id falls back to the configuration connection. That connection must
        ''' itself be a MySqlConnector entry, or the lookup below throws KeyNotFoundException.
        ''' </summary>
        Default Public ReadOnly Property Item(id As String) As UserConnection
            Get
                Dim cs As UserConnection = Nothing
                If id IsNot Nothing AndAlso _items.TryGetValue(id, cs) Then Return cs
                Return _items(ConfigurationId)
            End Get
        End Property
    End Class

    ''' <summary>Runs SQL and stored procedures on MariaDB (sql_mode MSSQL) and keeps the last error.</summary>
    Partial Public Class DataManager
        Implements IDisposable

        ''' <summary>
        ''' The connection string is fixed at construction. _connection is opened lazily by
        ''' Connection and set back to Nothing by Close.
        ''' </summary>
        Private ReadOnly _connString As String
        Private _connection As MySqlConnection

        Public Property DBType As eDBType
        Public Property LastException As Exception

        Public Sub New(connString As String, dbType As eDBType)
            _connString = connString
            Me.DBType = dbType
        End Sub

        ''' <summary>A connection of the token that a session holds (the configuration one when connId is empty).</summary>
        Public Sub New(sessionToken As Object, connId As String)
            ' The session token must be a ConfToken, or DirectCast throws InvalidCastException.
            Me.New(DirectCast(sessionToken, ConfToken).UserSecurity.ConnectionStrings(connId))
        End Sub

        Public Sub New(connection As UserConnection)
            Me.New(connection.ConnString, connection.DBType)
        End Sub

        Public Sub New(connId As String)
            ' The items dictionary is shared, so this fresh instance sees the same connections as
            ' every other.
            Me.New((New ConnectionStringCollection()).Item(connId))
        End Sub

        Public Sub New(connId As String, useContext As Boolean, context As Object)
            Me.New(connId)
        End Sub

        Public Sub New(connString As String, dbType As eDBType, useContext As Boolean, context As Object)
            Me.New(connString, dbType)
        End Sub

        Private Function Connection() As MySqlConnection
            If _connection Is Nothing Then
                _connection = New MySqlConnection(_connString)
                _connection.Open()
                Using cmd As New MySqlCommand("SET SESSION sql_mode = CONCAT(@@sql_mode, ',MSSQL'); SET @UserId = @CurrentUserId", _connection)
                    cmd.Parameters.AddWithValue("@CurrentUserId", CurrentUserId())
                    cmd.ExecuteNonQuery()
                End Using
            End If
            Return _connection
        End Function

        ''' <summary>
        ''' Gives DBNull when there is no HTTP context or session, or when the session holds no
        ''' ConfToken under the configured token name.
        ''' </summary>
        Private Shared Function CurrentUserId() As Object
            Dim ctx = HttpContext.Current
            If ctx Is Nothing OrElse ctx.Session Is Nothing Then Return DBNull.Value
            Dim token = TryCast(ctx.Session(Web.GlobalVars.OBRIVIAGlobalConfig.TokenName), ConfToken)
            If token Is Nothing Then Return DBNull.Value
            Return token.UserSecurity.UserId
        End Function

        ''' <summary>A command with its parameters: named values (a BaseCollection) or parameters of any provider.</summary>
        Private Function Command(sql As String, parameters As Object) As MySqlCommand
            ' The command joins the open transaction, if any; otherwise Transaction is Nothing.
            Dim cmd As New MySqlCommand(sql, Connection()) With {.Transaction = _transaction}
            If TypeOf parameters Is IDictionary(Of String, Object) Then
                For Each p In DirectCast(parameters, IDictionary(Of String, Object))
                    ' A key may be given with or without "@": "ModuleName" and "@ModuleName" both
                    ' become "@ModuleName". ParameterValue turns Nothing into DBNull and a
                    ' DataTable into JSON.
                    cmd.Parameters.AddWithValue("@" & p.Key.TrimStart("@"c), ParameterValue(p.Value))
                Next
            ElseIf parameters IsNot Nothing Then
                ' Any other non-Nothing argument must enumerate DbParameter objects, or the cast
                ' throws; inside Run that failure lands in LastException. Only each parameter's
                ' name and value are carried over.
                For Each p As Common.DbParameter In DirectCast(parameters, IEnumerable)
                    cmd.Parameters.AddWithValue("@" & p.ParameterName.TrimStart("@"c), ParameterValue(p.Value))
                Next
            End If
            Return cmd
        End Function

        Private Function StoredCommand(name As String, parameters As IDictionary(Of String, Object)) As MySqlCommand
            Dim cmd = Command(name, parameters)
            cmd.CommandType = CommandType.StoredProcedure
            Return cmd
        End Function

        ''' <summary>Runs work on the connection; out of a transaction the connection goes back to the pool after it.</summary>
        Private Function Run(Of T)(work As Func(Of T), failed As T) As T
            ' Clearing LastException first makes it describe only this call. Errors are caught and
            ' turned into the failed value rather than thrown.
            LastException = Nothing
            Try
                Return work()
            Catch ex As Exception
                LastException = ex
                Return failed
            Finally
                ' Finally runs after work has produced its result, so a filled DataSet is already
                ' complete when the connection is disposed. While a transaction is open, the
                ' connection stays open.
                If _transaction Is Nothing Then Close()
            End Try
        End Function

        Private Shared Function Fill(cmd As MySqlCommand, ds As DataSet) As DataSet
            Using reader = cmd.ExecuteReader()
                ' Each pass loads one result set into a new table. The loop ends when the reader
                ' is closed or reports no further result.
                Do
                    Dim table As New DataTable()
                    table.Load(reader)
                    ds.Tables.Add(table)
                Loop While Not reader.IsClosed AndAlso reader.NextResult()
            End Using
            Return ds
        End Function

        ''' <summary>Runs a command that answers no rows; False with LastException on an error.</summary>
        Private Function NonQuery(make As Func(Of MySqlCommand)) As Boolean
            ' make is called inside Run, so a failure while opening the connection or building the
            ' command is also caught and reported as False.
            Return Run(Function()
                           make().ExecuteNonQuery()
                           Return True
                       End Function, False)
        End Function

        Public Function Execute(sql As String, parameters As IDictionary(Of String, Object)) As Boolean
            Return NonQuery(Function() Command(sql, parameters))
        End Function

        Public Function GetValue(sql As String, Optional parameters As IDictionary(Of String, Object) = Nothing) As Object
            ' Nothing stands for both an error and a query with no rows; only LastException tells
            ' them apart. A NULL first cell comes back as DBNull.
            Return Run(Function() Command(sql, parameters).ExecuteScalar(), Nothing)
        End Function

        ''' <summary>Runs a query into dt; True when it ran.</summary>
        Public Function TestSQL(sql As String, ByRef dt As DataTable) As Boolean
            Dim result As DataTable = DataTable(sql)
            If result Is Nothing Then Return False
            ' On failure dt keeps whatever value the caller passed in.
            dt = result
            Return True
        End Function

        ''' <summary>The rows of a query (parameters as Command takes them); Nothing with LastException on an error.</summary>
        Public Function DataTable(sql As String, Optional parameters As Object = Nothing) As DataTable
            ' Only the first result set is returned; any further tables are dropped.
            Return Run(Function() Fill(Command(sql, parameters), New DataSet()).Tables(0), Nothing)
        End Function

        Public Function ExecuteStored(name As String, parameters As IDictionary(Of String, Object)) As Boolean
            Return NonQuery(Function() StoredCommand(name, parameters))
        End Function

        Public Function ExecuteStoredResult(name As String, parameters As IDictionary(Of String, Object), ByRef dt As DataTable) As Boolean
            Dim ds As DataSet = Nothing
            If Not ExecuteStoredResult(name, parameters, ds) Then Return False
            dt = ds.Tables(0)
            Return True
        End Function

        Public Function ExecuteStoredResult(name As String, parameters As IDictionary(Of String, Object), ByRef ds As DataSet) As Boolean
            Dim result As DataSet = Run(Function() Fill(StoredCommand(name, parameters), New DataSet()), Nothing)
            ' False also when the procedure ran but returned no result set; LastException is then
            ' Nothing and ds is left unchanged.
            If result Is Nothing OrElse result.Tables.Count = 0 Then Return False
            ds = result
            Return True
        End Function

        ''' <summary>As above, the first table named tableName.</summary>
        Public Function ExecuteStoredResult(name As String, parameters As IDictionary(Of String, Object), ByRef ds As DataSet, tableName As String) As Boolean
            If Not ExecuteStoredResult(name, parameters, ds) Then Return False
            ' Only the first table is renamed, and only after a successful run.
            ds.Tables(0).TableName = tableName
            Return True
        End Function

        Public Sub Close()
            ' Closing with a transaction open rolls it back, so uncommitted work is discarded. The
            ' disposed connection is rebuilt by the next call to Connection.
            If _transaction IsNot Nothing Then
                _transaction.Rollback()
                _transaction = Nothing
            End If
            If _connection IsNot Nothing Then
                _connection.Dispose()
                _connection = Nothing
            End If
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Disposing, as at the end of a Using block, therefore also rolls back any transaction
            ' that was not committed.
            Close()
        End Sub
    End Class
End Namespace
