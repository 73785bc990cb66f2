Imports System.Data.Common
Imports MySqlConnector
Imports Newtonsoft.Json
Imports OBRIVIA.Objects.Settings
Imports OBRIVIA.Utilities.General

Namespace OBRIVIA.Data

    ''' <summary>Makes the provider's parameters.</summary>
    Public Class DbConnector
        Public Function GetDbParameter(name As String, type As DbType, size As Integer) As DbParameter
            Return New MySqlParameter With {.ParameterName = name, .DbType = type, .Size = size}
        End Function
    End Class

    Partial Public Class DataManager
        Public ReadOnly _connector As New DbConnector()
        Private _transaction As MySqlTransaction

        ''' <summary>Whether a transaction is open: what runs until its commit or rollback runs in it.</summary>
        Public ReadOnly Property InTrans As Boolean
            Get
                Return _transaction IsNot Nothing
            End Get
        End Property

        Public Sub BeginTrans()
            _transaction = Connection().BeginTransaction()
        End Sub

        Public Sub CommitTrans()
            _transaction.Commit()
            _transaction = Nothing
            Close()
        End Sub

        Public Sub RollbackTrans()
            _transaction.Rollback()
            _transaction = Nothing
            Close()
        End Sub

        ''' <summary>Runs a sentence; False with LastException on an error.</summary>
        Public Function ExecuteSql(sql As String) As Boolean
            Return Execute(sql, Nothing)
        End Function
        Public ReadOnly OpenQuote As String = "["
        Public ReadOnly CloseQuote As String = "]"

        ''' <summary>A value as MariaDB takes it: a table goes as a JSON array of its rows.</summary>
        Private Shared Function ParameterValue(value As Object) As Object
            If value Is Nothing Then Return DBNull.Value
            If TypeOf value Is DataTable Then Return JsonConvert.SerializeObject(value)
            Return value
        End Function

        Private Function Paged(sql As String, page As Integer, pageSize As Integer, parameters As Object) As MySqlCommand
            Dim cmd = Command(If(pageSize > 0, sql & " LIMIT @PageOffset, @PageRows", sql), parameters)
            If pageSize > 0 Then
                cmd.Parameters.AddWithValue("@PageOffset", Math.Max(page, 0) * pageSize)
                cmd.Parameters.AddWithValue("@PageRows", pageSize)
            End If
            Return cmd
        End Function

        ''' <summary>Page (from 0) of pageSize rows of a query (all rows when pageSize is 0); Nothing with LastException on an error.</summary>
        Public Function DataSet(sql As String, page As Integer, pageSize As Integer, parameters As Object) As DataSet
            Return Run(Function() Fill(Paged(sql, page, pageSize, parameters), New DataSet()), Nothing)
        End Function

        Public Function DataTable(sql As String, page As Integer, pageSize As Integer, parameters As Object) As DataTable
            Dim ds = DataSet(sql, page, pageSize, parameters)
            Return If(ds Is Nothing, Nothing, ds.Tables(0))
        End Function

        ''' <summary>How many rows a query gives; -1 with LastException on an error.</summary>
        Public Function RecordCount(sql As String, parameters As Object) As Integer
            Return Run(Function() Convert.ToInt32(Command("select count(*) from (" & sql & ") as counted", parameters).ExecuteScalar()), -1)
        End Function

        Public Function TestSql(sql As String, ByRef dt As DataTable, parameters As Object) As Boolean
            Dim result = DataTable(sql, parameters)
            If result Is Nothing Then Return False
            dt = result
            Return True
        End Function

        ''' <summary>Adds a column to a table; LastException tells of an error.</summary>
        Public Sub AddColumnToTable(field As FieldSettings)
            Dim name = field.Name.Replace("]", "").Replace("[", "")
            Execute("alter table [" & field.TableName.Replace("]", "") & "] add [" & name & "] " & field.SqlType & If(field.AllowNull, " NULL", " NOT NULL"), Nothing)
        End Sub
    End Class
End Namespace
