' Stand-in for SQL Server Compact (System.Data.SqlServerCe), which no registry serves: a .sdf file
' here is a SQLite file, opened and queried as the OLE DB stand-in's Jet provider opens its data
' source (through the same SQL handling as the DAO stand-in). Only the members that 005_Online calls.
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace System.Data.SqlServerCe

    Public Class SqlCeConnection
        Inherits Global.OleDb.OleDbConnection

        Public Sub New(ByVal connectionString As String)
            MyBase.New("Provider=Microsoft.Jet.OLEDB.4.0;" & connectionString)
        End Sub

        Public ReadOnly Property State As ConnectionState
            Get
                Return If(Sqlite Is Nothing, ConnectionState.Closed, ConnectionState.Open)
            End Get
        End Property
    End Class

    Public Class SqlCeParameterCollection
        Inherits Global.OleDb.OleDbParameterCollection

        ' SQL Server Compact binds parameters by name (@name).
        Public Overrides Sub AddWithValue(ByVal parameterName As String, ByVal value As Object)
            Values.Add(New SqliteParameter(parameterName, value))
        End Sub
    End Class

    Public Class SqlCeCommand
        Inherits Global.OleDb.OleDbCommand

        ' SQL Server Compact writes TOP (n) where Jet writes TOP n.
        Public Sub New(ByVal commandText As String, ByVal connection As SqlCeConnection)
            MyBase.New(Regex.Replace(commandText, "\bTOP\s*\(\s*(\d+)\s*\)", "TOP $1", RegexOptions.IgnoreCase), connection, New SqlCeParameterCollection())
        End Sub
    End Class

    Public Class SqlCeDataAdapter
        Inherits Global.OleDb.OleDbDataAdapter

        Public Sub New(ByVal selectCommand As SqlCeCommand)
            MyBase.New(selectCommand)
        End Sub
    End Class

End Namespace
