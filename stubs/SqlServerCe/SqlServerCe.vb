' Stand-in for SQL Server Compact (System.Data.SqlServerCe), which no registry serves: a .sdf file
' here is a SQLite file, opened and queried through the same SQL handling as the DAO stand-in
' (DAO.JetSql). Only the members that 005_Online calls.
Imports System.Data.Common
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace System.Data.SqlServerCe

    Public Class SqlCeConnection
        Private ReadOnly mConnectionString As String
        Friend Sqlite As SqliteConnection

        Public Sub New(ByVal connectionString As String)
            mConnectionString = connectionString
        End Sub

        Public ReadOnly Property State As ConnectionState
            Get
                Return If(Sqlite Is Nothing, ConnectionState.Closed, ConnectionState.Open)
            End Get
        End Property

        Public Sub Open()
            If Sqlite IsNot Nothing Then Throw New InvalidOperationException("The connection is already open.")
            Dim b As New DbConnectionStringBuilder() With {.ConnectionString = mConnectionString}
            Sqlite = DAO.JetSql.OpenConnection(CStr(b("Data Source")))
        End Sub

        Public Sub Close()
            If Sqlite IsNot Nothing Then Sqlite.Close()
            Sqlite = Nothing
        End Sub
    End Class

    Public Class SqlCeParameterCollection
        Friend ReadOnly Values As New Dictionary(Of String, Object)

        ' SQL Server Compact binds parameters by name (@name).
        Public Sub AddWithValue(ByVal parameterName As String, ByVal value As Object)
            Values(parameterName) = value
        End Sub
    End Class

    Public Class SqlCeCommand
        Private ReadOnly mCommandText As String
        Private ReadOnly mConnection As SqlCeConnection
        Public ReadOnly Property Parameters As New SqlCeParameterCollection()

        Public Sub New(ByVal commandText As String, ByVal connection As SqlCeConnection)
            mCommandText = commandText
            mConnection = connection
        End Sub

        Friend ReadOnly Property Connection As SqlCeConnection
            Get
                Return mConnection
            End Get
        End Property

        ' SQL Server Compact writes TOP (n) where Jet writes TOP n.
        Friend Function Prepare() As SqliteCommand
            If mConnection.Sqlite Is Nothing Then Throw New InvalidOperationException("The command needs an open connection.")
            Dim cmd As SqliteCommand = mConnection.Sqlite.CreateCommand()
            cmd.CommandText = DAO.JetSql.Translate(Regex.Replace(mCommandText, "\bTOP\s*\(\s*(\d+)\s*\)", "TOP $1", RegexOptions.IgnoreCase))
            For Each p As KeyValuePair(Of String, Object) In Parameters.Values
                cmd.Parameters.AddWithValue(p.Key, p.Value)
            Next
            Return cmd
        End Function
    End Class

    Public Class SqlCeDataAdapter
        Private ReadOnly mSelectCommand As SqlCeCommand

        Public Sub New(ByVal selectCommand As SqlCeCommand)
            mSelectCommand = selectCommand
        End Sub

        ' As in ADO.NET: a closed connection is opened for the fill and closed again.
        Public Function Fill(ByVal dataSet As DataSet, ByVal srcTable As String) As Integer
            Dim conn As SqlCeConnection = mSelectCommand.Connection
            Dim wasClosed As Boolean = conn.Sqlite Is Nothing
            If wasClosed Then conn.Open()
            Try
                Using cmd As SqliteCommand = mSelectCommand.Prepare(), adapter As New SqliteDataAdapter(cmd)
                    Return adapter.Fill(dataSet, srcTable)
                End Using
            Finally
                If wasClosed Then conn.Close()
            End Try
        End Function
    End Class

End Namespace
