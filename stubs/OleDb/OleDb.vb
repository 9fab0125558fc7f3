' Stand-in for the OLE DB data provider (System.Data.OleDb) with the Jet (.mdb) and SQLOLEDB
' providers: Mono has no OLE DB provider. It works on the same SQLite files through the same SQL
' handling as the DAO stand-in (DAO.JetSql). Only the members that 005_Online calls.
' The types stand in namespace OleDb and again at the global level, since Visual Basic looks both up
' before an imported namespace: `OleDb.OleDbConnection` and `OleDbConnection` under
' `Imports System.Data.OleDb` both find them, and no caller's line changes.
Imports System.Data.Common
Imports System.IO
Imports Mono.Data.Sqlite

Namespace OleDb

    Public Class OleDbConnection
        Private ReadOnly mConnectionString As String
        Protected Friend Sqlite As SqliteConnection

        Public Sub New(ByVal connectionString As String)
            mConnectionString = connectionString
        End Sub

        Public Sub Open()
            If Sqlite IsNot Nothing Then Throw New InvalidOperationException("The connection is already open.")
            Sqlite = DAO.JetSql.OpenConnection(DatabasePath(mConnectionString))
        End Sub

        Public Sub Close()
            If Sqlite IsNot Nothing Then Sqlite.Close()
            Sqlite = Nothing
        End Sub

        ' Jet opens its data source. SQLOLEDB opens the file named after its Initial Catalog (with
        ' ".mdf") in the folder that the environment variable SQLOLEDB_FOLDER names, by default the
        ' code's database folder c:\pbsvb; the server's address is not used.
        Friend Shared Function DatabasePath(ByVal connectionString As String) As String
            Dim b As New DbConnectionStringBuilder() With {.ConnectionString = connectionString}
            Dim provider As String = If(b.ContainsKey("Provider"), CStr(b("Provider")), "")
            If provider.StartsWith("SQLOLEDB", StringComparison.OrdinalIgnoreCase) Then
                Dim folder As String = Environment.GetEnvironmentVariable("SQLOLEDB_FOLDER")
                If String.IsNullOrEmpty(folder) Then folder = "c:\pbsvb"
                Return Path.Combine(folder, CStr(b("Initial Catalog")) & ".mdf")
            End If
            If provider.StartsWith("Microsoft.Jet.OLEDB", StringComparison.OrdinalIgnoreCase) Then Return CStr(b("Data Source"))
            Throw New ArgumentException("The '" & provider & "' provider is not registered on the local machine.")
        End Function
    End Class

    Public Class OleDbParameterCollection
        Protected Friend ReadOnly Values As New List(Of SqliteParameter)

        ' OLE DB binds parameters by position, to the `?` marks of the SQL.
        Public Overridable Sub AddWithValue(ByVal parameterName As String, ByVal value As Object)
            Values.Add(New SqliteParameter() With {.Value = value})
        End Sub
    End Class

    Public Class OleDbCommand
        Public Property CommandText As String
        Public Property Connection As OleDbConnection
        Public ReadOnly Property Parameters As OleDbParameterCollection

        Public Sub New()
            Parameters = New OleDbParameterCollection()
        End Sub

        Public Sub New(ByVal cmdText As String, ByVal connection As OleDbConnection)
            Me.New(cmdText, connection, New OleDbParameterCollection())
        End Sub

        Protected Sub New(ByVal cmdText As String, ByVal connection As OleDbConnection, ByVal parameters As OleDbParameterCollection)
            CommandText = cmdText
            Me.Connection = connection
            Me.Parameters = parameters
        End Sub

        Public Function ExecuteNonQuery() As Integer
            Using cmd As SqliteCommand = Prepare()
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        Friend Function Prepare() As SqliteCommand
            If Connection Is Nothing OrElse Connection.Sqlite Is Nothing Then Throw New InvalidOperationException("The command needs an open connection.")
            Dim cmd As SqliteCommand = Connection.Sqlite.CreateCommand()
            cmd.CommandText = DAO.JetSql.Translate(CommandText)
            For Each p As SqliteParameter In Parameters.Values
                cmd.Parameters.Add(p)
            Next
            Return cmd
        End Function
    End Class

    Public Class OleDbDataAdapter
        Public ReadOnly Property SelectCommand As OleDbCommand

        Public Sub New(ByVal selectCommandText As String, ByVal selectConnection As OleDbConnection)
            Me.New(New OleDbCommand(selectCommandText, selectConnection))
        End Sub

        Protected Sub New(ByVal selectCommand As OleDbCommand)
            Me.SelectCommand = selectCommand
        End Sub

        ' As in ADO.NET: a closed connection is opened for the fill and closed again.
        Public Function Fill(ByVal dataSet As DataSet, ByVal srcTable As String) As Integer
            Dim conn As OleDbConnection = SelectCommand.Connection
            Dim wasClosed As Boolean = conn.Sqlite Is Nothing
            If wasClosed Then conn.Open()
            Try
                Using cmd As SqliteCommand = SelectCommand.Prepare(), adapter As New SqliteDataAdapter(cmd)
                    Return adapter.Fill(dataSet, srcTable)
                End Using
            Finally
                If wasClosed Then conn.Close()
            End Try
        End Function
    End Class

End Namespace

Public Class OleDbConnection
    Inherits OleDb.OleDbConnection

    Public Sub New(ByVal connectionString As String)
        MyBase.New(connectionString)
    End Sub
End Class

Public Class OleDbCommand
    Inherits OleDb.OleDbCommand

    Public Sub New()
    End Sub

    Public Sub New(ByVal cmdText As String, ByVal connection As OleDb.OleDbConnection)
        MyBase.New(cmdText, connection)
    End Sub
End Class

Public Class OleDbDataAdapter
    Inherits OleDb.OleDbDataAdapter

    Public Sub New(ByVal selectCommandText As String, ByVal selectConnection As OleDb.OleDbConnection)
        MyBase.New(selectCommandText, selectConnection)
    End Sub
End Class
