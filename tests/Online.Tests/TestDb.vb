Imports System.IO
Imports Mono.Data.Sqlite

''' <summary>
''' A fresh folder with the databases of 005_Online created from its App_Data/*.sql through
''' Mono.Data.Sqlite (X.sql gives X.Mdb, X.y.sql gives X.y), and the rows a test writes into them.
''' Folder is handed to the web methods as their DBLocation.
''' </summary>
Public Class TestDb
    Implements IDisposable

    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "online" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Dim dir As String = AppDomain.CurrentDomain.BaseDirectory
        Do Until Directory.Exists(Path.Combine(dir, "005_Online", "src", "App_Data"))
            dir = Path.GetDirectoryName(dir.TrimEnd("/"c))
        Loop
        Directory.CreateDirectory(Folder)
        For Each sql As String In Directory.GetFiles(Path.Combine(dir, "005_Online", "src", "App_Data"), "*.sql")
            Dim name As String = Path.GetFileNameWithoutExtension(sql)
            Exec(If(name.Contains("."), name, name & ".Mdb"), File.ReadAllText(sql))
        Next
    End Sub

    ''' <summary>Runs SQL on database file db of the folder, with values bound to its ? marks.</summary>
    Public Sub Exec(ByVal db As String, ByVal sql As String, ParamArray values() As Object)
        Using c As New SqliteConnection("Data Source=" & Path.Combine(Folder, db)), cmd As New SqliteCommand(sql, c)
            c.Open()
            For Each v As Object In values
                cmd.Parameters.Add(New SqliteParameter With {.Value = v})
            Next
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>The first column of the first row that the query gives.</summary>
    Public Function Scalar(ByVal db As String, ByVal sql As String) As Object
        Using c As New SqliteConnection("Data Source=" & Path.Combine(Folder, db)), cmd As New SqliteCommand(sql, c)
            c.Open()
            Return cmd.ExecuteScalar()
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Folder, True)
    End Sub
End Class
