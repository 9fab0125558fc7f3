Imports System.IO
Imports Mono.Data.Sqlite

''' <summary>
''' A fresh temp folder holding the shop's databases, each created from the schema shipped in
''' 005_Online/src/App_Data (X.sql gives X.Mdb, X.y.sql gives X.y), and the rows a test writes into them. Folder is
''' what a caller hands PeachDB or the web methods of 005 as their DBLocation (Online.Tests links this file).
''' </summary>
Public Class TestDatabases
    Implements IDisposable

    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "peachdb" & Guid.NewGuid().ToString("N"))
    ''' <summary>Folder as a Windows caller names it (MONO_IOMAP=all maps the backslashes back).</summary>
    Public ReadOnly Location As String = Folder.Replace("/"c, "\"c)
    ''' <summary>The site root 005_Online/src, found above the test's base folder.</summary>
    Public ReadOnly Site As String

    Public Sub New()
        Dim dir As String = AppDomain.CurrentDomain.BaseDirectory
        Do Until Directory.Exists(Path.Combine(dir, "005_Online", "src", "App_Data"))
            dir = Path.GetDirectoryName(dir.TrimEnd("/"c))
        Loop
        Site = Path.Combine(dir, "005_Online", "src")
        Directory.CreateDirectory(Folder)
        Dim schema As String = Path.Combine(Site, "App_Data")
        For Each sql As String In Directory.GetFiles(schema, "*.sql")
            Dim name As String = Path.GetFileNameWithoutExtension(sql)
            Exec(If(name.Contains("."), name, name & ".Mdb"), File.ReadAllText(sql))
        Next
        ' VELVATIX.Mdb also holds PBO.Mdb's tables; PBSREF.Mdb has the schema of VELVATIXRef.Mdb.
        Exec("VELVATIX.Mdb", File.ReadAllText(Path.Combine(schema, "PBO.sql")))
        Exec("PBSREF.Mdb", File.ReadAllText(Path.Combine(schema, "VELVATIXRef.sql")))
    End Sub

    ''' <summary>The full path of database file db (e.g. "VELVATIX.Mdb") in the folder.</summary>
    Public Function PathOf(ByVal db As String) As String
        Return Path.Combine(Folder, db)
    End Function

    ''' <summary>Runs SQL on database file db, with values bound to its ? marks in order.</summary>
    Public Sub Exec(ByVal db As String, ByVal sql As String, ParamArray values() As Object)
        Using c As New SqliteConnection("Data Source=" & PathOf(db)), cmd As New SqliteCommand(sql, c)
            c.Open()
            For Each v As Object In values
                cmd.Parameters.Add(New SqliteParameter With {.Value = v})
            Next
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>The first column of the first row that the query gives, with values bound to its ? marks.</summary>
    Public Function Scalar(ByVal db As String, ByVal sql As String, ParamArray values() As Object) As Object
        Using c As New SqliteConnection("Data Source=" & PathOf(db)), cmd As New SqliteCommand(sql, c)
            c.Open()
            For Each v As Object In values
                cmd.Parameters.Add(New SqliteParameter With {.Value = v})
            Next
            Return cmd.ExecuteScalar()
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Folder, True)
    End Sub
End Class
