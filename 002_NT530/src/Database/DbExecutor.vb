Imports System.Data.Common
Imports System.Data.SQLite
Imports MySql.Data.MySqlClient

Namespace Database
''' <summary>
''' Runs SQL on one SQLite or MySQL connection, which Open opens and Close or Dispose closes.
''' </summary>
Public Class DbExecutor
    Implements IDisposable

    Public Enum DbTypeEnum
        Sqlite
        Mysql
    End Enum

    Private ReadOnly _connection As DbConnection

    Public ReadOnly Property CmdHelper As CommandHelper

    Public Sub New(dbType As DbTypeEnum, connectionString As String)
        If dbType = DbTypeEnum.Sqlite Then
            _connection = New SQLiteConnection(connectionString)
            CmdHelper = New CommandHelper(_connection, "[{0}]")
        Else
            _connection = New MySqlConnection(connectionString)
            CmdHelper = New CommandHelper(_connection, "`{0}`")
        End If
    End Sub

    Public Sub Open()
        _connection.Open()
    End Sub

    Public Sub Close()
        _connection.Close()
    End Sub

    ''' <summary>
    ''' Returns the rows the statement reads; a statement that reads none gives an empty table.
    ''' With inTransaction the statement runs in a transaction that is committed after it.
    ''' </summary>
    Public Function ExecuteDataTable(sql As String, inTransaction As Boolean) As DataTable
        Using cmd = _connection.CreateCommand()
            cmd.CommandText = sql
            If inTransaction Then cmd.Transaction = _connection.BeginTransaction()
            Dim table As New DataTable()
            Using reader = cmd.ExecuteReader()
                table.Load(reader)
            End Using
            If inTransaction Then cmd.Transaction.Commit()
            Return table
        End Using
    End Function

    ''' <summary>
    ''' Runs a command made by CmdHelper and returns the number of rows it affected.
    ''' </summary>
    Public Function ExecuteNonQuery(cmd As DbCommand) As Integer
        Using cmd
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _connection.Dispose()
    End Sub

    ''' <summary>
    ''' Builds commands whose values travel as parameters; quoteFormat quotes table and column
    ''' names in the connection's own dialect.
    ''' </summary>
    Public Class CommandHelper
        Private ReadOnly _connection As DbConnection
        Private ReadOnly _quoteFormat As String

        Public Sub New(connection As DbConnection, quoteFormat As String)
            _connection = connection
            _quoteFormat = quoteFormat
        End Sub

        Public Function Insert(table As String, values As Dictionary(Of String, String)) As DbCommand
            Dim cmd = _connection.CreateCommand()
            Dim columns As New List(Of String)
            Dim names As New List(Of String)
            For Each pair In values
                Dim parameter = cmd.CreateParameter()
                parameter.ParameterName = "@p" & names.Count
                parameter.Value = If(CObj(pair.Value), DBNull.Value)
                cmd.Parameters.Add(parameter)
                columns.Add(String.Format(_quoteFormat, pair.Key))
                names.Add(parameter.ParameterName)
            Next
            cmd.CommandText = $"INSERT INTO {String.Format(_quoteFormat, table)} ({String.Join(", ", columns)}) VALUES ({String.Join(", ", names)})"
            Return cmd
        End Function
    End Class
End Class
End Namespace
