' Stand-in for the Jet OLE DB provider (System.Data.OleDb with Microsoft.Jet.OLEDB.4.0): the
' database named by the connection string's Data Source is an SQLite file, reached through
' Mono.Data.Sqlite. Only the members that OLEDatabase calls are here. The classes stand in the
' global namespace, so they are found before the System.Data.OleDb that OLEDatabase imports.
Imports System.Data.Common
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Friend Module JetDataSource

    ' The file named by a Jet connection string.
    Friend Function DataSource(ByVal connectionString As String) As String
        Dim builder As New DbConnectionStringBuilder()
        builder.ConnectionString = connectionString
        Return CStr(builder("Data Source"))
    End Function

    ' An SQLite connection, not yet open, to that file.
    Friend Function Connect(ByVal connectionString As String) As SqliteConnection
        Return New SqliteConnection("Data Source=" & DataSource(connectionString))
    End Function

    ' Access deletes with "DELETE <columns or T.*> FROM <tables> WHERE ...", which SQLite lacks:
    ' the rows of the target table that the FROM and WHERE select are deleted by rowid.
    Private ReadOnly AccessDelete As New Regex("^\s*DELETE\s+(?!FROM\b)(?<target>.+?)\s+FROM\s+(?<from>.+?)\s+WHERE\s+(?<where>.*?)[\s;]*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)

    Friend Function ToSqlite(ByVal sql As String) As String
        Dim found As Match = AccessDelete.Match(sql)
        If Not found.Success Then Return sql
        Dim table As String = found.Groups("target").Value.Trim()
        If table = "*" Then table = found.Groups("from").Value.Trim() Else table = table.Split("."c)(0)
        Return "DELETE FROM " & table & " WHERE rowid IN (SELECT " & table & ".rowid FROM " & found.Groups("from").Value & " WHERE " & found.Groups("where").Value & ")"
    End Function

End Module

Public Class OleDbConnection
    Friend ReadOnly Connection As SqliteConnection

    Public Sub New(ByVal connectionString As String)
        Connection = Connect(connectionString)
    End Sub

    Public Sub Open()
        Connection.Open()
    End Sub

    Public Sub Close()
        Connection.Close()
    End Sub
End Class

Public Class OleDbCommand
    Private ReadOnly Command As SqliteCommand

    Public Sub New(ByVal sql As String, ByVal connection As OleDbConnection)
        Command = New SqliteCommand(ToSqlite(sql), connection.Connection)
    End Sub

    Public Function ExecuteNonQuery() As Integer
        Return Command.ExecuteNonQuery()
    End Function
End Class

Public Class OleDbDataAdapter
    Friend ReadOnly Adapter As SqliteDataAdapter

    Public Sub New()
        Adapter = New SqliteDataAdapter()
    End Sub

    Public Sub New(ByVal sql As String, ByVal connection As OleDbConnection)
        Adapter = New SqliteDataAdapter(sql, connection.Connection)
    End Sub

    Public Property MissingSchemaAction() As MissingSchemaAction
        Get
            Return Adapter.MissingSchemaAction
        End Get
        Set(ByVal Value As MissingSchemaAction)
            Adapter.MissingSchemaAction = Value
        End Set
    End Property

    Public ReadOnly Property SelectCommand() As DbCommand
        Get
            Return Adapter.SelectCommand
        End Get
    End Property

    Public Function Fill(ByVal dataSet As DataSet, ByVal table As String) As Integer
        Return Adapter.Fill(dataSet, table)
    End Function

    Public Function Update(ByVal dataSet As DataSet, ByVal table As String) As Integer
        Return Adapter.Update(dataSet, table)
    End Function
End Class

Public Class OleDbCommandBuilder
    Private ReadOnly Builder As SqliteCommandBuilder

    ' The builder gives the adapter the INSERT, UPDATE and DELETE commands, with parameters.
    Public Sub New(ByVal adapter As OleDbDataAdapter)
        Builder = New SqliteCommandBuilder(adapter.Adapter)
    End Sub
End Class
