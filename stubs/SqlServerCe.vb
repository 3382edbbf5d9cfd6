' Stand-in for SQL Server Compact (System.Data.SqlServerCe), which no registry serves and which runs
' only on Windows: the members that OlapClientController calls, handing the work on to SQLite
' through Mono.Data.Sqlite. A database of this engine is an SQLite file.
Imports System.Data.Common
Imports System.IO
Imports Mono.Data.Sqlite

Namespace System.Data.SqlServerCe

    Public Class SqlCeConnection
        Friend ReadOnly Connection As New SqliteConnection()
        Public Property ConnectionString As String

        ''' <summary>Opens the file that DataSource names, reading '\' as a separator as Windows does.</summary>
        Public Sub Open()
            Dim source As String = New DbConnectionStringBuilder() With {.ConnectionString = ConnectionString}("DataSource")
            Connection.ConnectionString = "Data Source=" & source.Replace("\"c, Path.DirectorySeparatorChar)
            Connection.Open()
        End Sub

        Public Sub Close()
            Connection.Close()
        End Sub
    End Class

    Public Class SqlCeCommand
        Private ReadOnly Command As SqliteCommand
        Public ReadOnly Property Parameters As SqlCeParameterCollection

        Public Sub New(sql As String, connection As SqlCeConnection)
            Command = New SqliteCommand(sql, connection.Connection)
            Parameters = New SqlCeParameterCollection With {.Inner = Command.Parameters}
        End Sub

        Public Function ExecuteNonQuery() As Integer
            Return Command.ExecuteNonQuery()
        End Function
    End Class

    Public Class SqlCeParameterCollection
        Friend Inner As SqliteParameterCollection

        Public Sub Add(name As String, value As Object)
            Inner.AddWithValue(name, value)
        End Sub
    End Class

    Public Class SqlCeDataAdapter
        Private ReadOnly Adapter As SqliteDataAdapter

        Public Sub New(sql As String, connection As SqlCeConnection)
            Adapter = New SqliteDataAdapter(sql, connection.Connection)
        End Sub

        Public Function Fill(dataSet As DataSet) As Integer
            Return Adapter.Fill(dataSet)
        End Function
    End Class

End Namespace
