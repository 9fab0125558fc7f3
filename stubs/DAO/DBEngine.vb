' Stand-in for DAO (the Jet database engine's COM library): DBEngine, Database, QueryDef and the
' table and index definitions, working on SQLite database files through Mono.Data.Sqlite.
Imports Mono.Data.Sqlite

Namespace DAO
    Public Enum DataTypeEnum
        dbBoolean = 1
        dbByte = 2
        dbInteger = 3
        dbLong = 4
        dbCurrency = 5
        dbSingle = 6
        dbDouble = 7
        dbDate = 8
        dbText = 10
        dbMemo = 12
    End Enum

    Public Enum RecordsetTypeEnum
        dbOpenSnapshot = 4
    End Enum

    Public Enum UpdateTypeEnum
        dbUpdateRegular = 1
    End Enum

    ''' <summary>The engine: opens databases and holds one transaction across all of them.</summary>
    Public Class DBEngine
        Private ReadOnly conns As New Dictionary(Of String, SqliteConnection)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly users As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        Private transLevel As Integer

        ''' <summary>
        ''' Options, ReadOnly and Connect are ignored here, so a ";pwd=" password is never checked,
        ''' unlike DAO, which uses Connect to open a protected database.
        ''' </summary>
        Public Function OpenDatabase(ByVal Name As String, Optional ByVal Options As Object = Nothing, Optional ByVal [ReadOnly] As Object = Nothing, Optional ByVal Connect As Object = Nothing) As Database
            Dim key As String = JetSql.MapPath(Name)
            Dim conn As SqliteConnection = Nothing
            If Not conns.TryGetValue(key, conn) Then
                conn = JetSql.OpenConnection(Name)
                conns(key) = conn
                users(key) = 0
                If transLevel > 0 Then Database.Exec(conn, "BEGIN")
            End If
            users(key) += 1
            Return New Database(Me, key, conn)
        End Function

        Public Sub BeginTrans()
            transLevel += 1
            If transLevel = 1 Then
                For Each c As SqliteConnection In conns.Values
                    Database.Exec(c, "BEGIN")
                Next
            End If
        End Sub

        Public Sub CommitTrans(Optional ByVal [Option] As Integer = 0)
            If transLevel = 0 Then Throw New InvalidOperationException("Commit or Rollback without BeginTrans.")
            transLevel -= 1
            If transLevel = 0 Then EndTrans("COMMIT")
        End Sub

        Public Sub Rollback()
            If transLevel = 0 Then Throw New InvalidOperationException("Commit or Rollback without BeginTrans.")
            ' Rollback here ends every nesting level at once, whereas DAO's Rollback undoes only
            ' the innermost open transaction.
            transLevel = 0
            EndTrans("ROLLBACK")
        End Sub

        Private Sub EndTrans(ByVal sql As String)
            For Each c As SqliteConnection In conns.Values
                Database.Exec(c, sql)
            Next
            For Each k As String In New List(Of String)(users.Keys)
                If users(k) = 0 Then Release(k)
            Next
        End Sub

        ' A database closed inside a transaction stays open until the transaction ends.
        Friend Sub CloseDatabase(ByVal key As String)
            users(key) -= 1
            If users(key) = 0 AndAlso transLevel = 0 Then Release(key)
        End Sub

        Private Sub Release(ByVal key As String)
            conns(key).Dispose()
            conns.Remove(key)
            users.Remove(key)
        End Sub
    End Class

    Public Class DBEngineClass
        Inherits DBEngine
    End Class

    ''' <summary>
    ''' Workspace has no members in this stub, unlike DAO's Workspace, which opens databases and
    ''' runs transactions.
    ''' </summary>
    Public Class Workspace
    End Class

    Public Class Database
        Private ReadOnly engine As DBEngine
        Private ReadOnly key As String
        Private closed As Boolean
        Friend ReadOnly Connection As SqliteConnection

        Friend Sub New(ByVal engine As DBEngine, ByVal key As String, ByVal conn As SqliteConnection)
            Me.engine = engine
            Me.key = key
            Connection = conn
        End Sub

        ''' <summary>A table name gives a table-type recordset; SQL a dynaset (or a snapshot).</summary>
        Public Function OpenRecordset(ByVal Name As String, Optional ByVal Type As Object = Nothing, Optional ByVal Options As Object = Nothing, Optional ByVal LockEdit As Object = Nothing) As Recordset
            Dim t As String = Name.Trim().Trim("["c, "]"c)
            ' Type is ignored for a table name, which always gives a table-type recordset here,
            ' while DAO returns a snapshot when dbOpenSnapshot is asked for.
            If t.IndexOf(" "c) < 0 AndAlso Recordset.TableExists(Connection, t) Then
                Return New Recordset(Connection, t)
            End If
            Dim snapshot As Boolean = Type IsNot Nothing AndAlso CInt(Type) = RecordsetTypeEnum.dbOpenSnapshot
            Return New Recordset(Connection, JetSql.Translate(Name), Nothing, snapshot)
        End Function

        Public Sub Execute(ByVal Query As String, Optional ByVal Options As Object = Nothing)
            Exec(Connection, JetSql.Translate(Query))
        End Sub

        Public Function CreateQueryDef(ByVal Name As String, ByVal SQLText As String) As QueryDef
            ' The Name is ignored here, so nothing is saved, unlike DAO, where a non-empty name
            ' stores the query in QueryDefs.
            Return New QueryDef(Me, SQLText)
        End Function

        Public ReadOnly Property TableDefs As TableDefs
            Get
                Return New TableDefs(Me)
            End Get
        End Property

        Public Sub Close()
            If closed Then Return
            closed = True
            engine.CloseDatabase(key)
        End Sub

        Friend Shared Sub Exec(ByVal conn As SqliteConnection, ByVal sql As String, Optional ByVal params As Dictionary(Of String, Object) = Nothing)
            Using cmd As SqliteCommand = Command(conn, sql, params)
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        ' A command whose @name parameters take the given values as SQLite stores them.
        Friend Shared Function Command(ByVal conn As SqliteConnection, ByVal sql As String, ByVal params As Dictionary(Of String, Object)) As SqliteCommand
            Dim cmd As SqliteCommand = conn.CreateCommand()
            cmd.CommandText = sql
            If params IsNot Nothing Then
                For Each p In params
                    cmd.Parameters.AddWithValue("@" & p.Key, Recordset.ToStorage(p.Value))
                Next
            End If
            Return cmd
        End Function
    End Class

    Public Class QueryDef
        Private ReadOnly db As Database
        Private ReadOnly sqlText As String
        Public ReadOnly Property Parameters As New Parameters()

        Friend Sub New(ByVal db As Database, ByVal sql As String)
            Me.db = db
            sqlText = sql
        End Sub

        Private Function Sql() As String
            Return JetSql.Translate(sqlText, Parameters.Names)
        End Function

        Public Function OpenRecordset(Optional ByVal Type As Object = Nothing, Optional ByVal Options As Object = Nothing, Optional ByVal LockEdit As Object = Nothing) As Recordset
            Dim snapshot As Boolean = Type IsNot Nothing AndAlso CInt(Type) = RecordsetTypeEnum.dbOpenSnapshot
            Return New Recordset(db.Connection, Sql(), Parameters.Values, snapshot)
        End Function

        Public Sub Execute(Optional ByVal Options As Object = Nothing)
            Database.Exec(db.Connection, Sql(), Parameters.Values)
        End Sub

        Public Sub Close()
        End Sub
    End Class

    Public Class Parameters
        Private ReadOnly items As New Dictionary(Of String, Parameter)(StringComparer.OrdinalIgnoreCase)

        Default Public ReadOnly Property Item(ByVal Name As String) As Parameter
            Get
                Dim p As Parameter = Nothing
                ' An unknown name adds a new parameter here, while DAO's Parameters holds only the
                ' parameters the SQL declares and fails on any other name.
                If Not items.TryGetValue(Name, p) Then
                    p = New Parameter()
                    items(Name) = p
                End If
                Return p
            End Get
        End Property

        Friend ReadOnly Property Names As ICollection(Of String)
            Get
                Return items.Keys
            End Get
        End Property

        Friend ReadOnly Property Values As Dictionary(Of String, Object)
            Get
                Dim d As New Dictionary(Of String, Object)
                For Each p In items
                    d(p.Key) = p.Value.Value
                Next
                Return d
            End Get
        End Property
    End Class

    Public Class Parameter
        Public Property Value As Object
    End Class

    Public Class TableDefs
        Private ReadOnly db As Database

        Friend Sub New(ByVal db As Database)
            Me.db = db
        End Sub

        Default Public ReadOnly Property Item(ByVal Name As String) As TableDef
            Get
                If Not Recordset.TableExists(db.Connection, Name) Then Throw New KeyNotFoundException("Item not found in this collection.")
                Return New TableDef(db.Connection, Name)
            End Get
        End Property
    End Class

    Public Class TableDef
        Private ReadOnly conn As SqliteConnection
        Private ReadOnly table As String

        Friend Sub New(ByVal conn As SqliteConnection, ByVal table As String)
            Me.conn = conn
            Me.table = table
        End Sub

        Public ReadOnly Property Indexes(ByVal Name As String) As Index
            Get
                Return New Index(Recordset.IndexKeys(conn, table, Name))
            End Get
        End Property
    End Class

    Public Class Index
        Public ReadOnly Property Fields As IndexFields

        Friend Sub New(ByVal keys As List(Of String))
            Fields = New IndexFields(keys)
        End Sub
    End Class

    Public Class IndexFields
        Private ReadOnly keys As List(Of String)

        Friend Sub New(ByVal keys As List(Of String))
            Me.keys = keys
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return keys.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Integer) As IndexField
            Get
                Return New IndexField(keys(Index))
            End Get
        End Property
    End Class

    Public Class IndexField
        Public ReadOnly Property Name As String

        Friend Sub New(ByVal name As String)
            Me.Name = name
        End Sub
    End Class
End Namespace
