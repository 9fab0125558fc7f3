' Stand-in for DAO (the Jet database engine's COM library): Recordset and its Fields, on SQLite.
' A table name gives a table-type recordset: a cursor in the order of its current index (Seek),
' reading each row from the file as it moves. SQL gives a dynaset (updatable when it selects
' from one table) or a snapshot, read when opened.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace DAO
    Friend Class ColumnInfo
        Public Name As String
        Public Type As DataTypeEnum
        Public Size As Integer
        Public Counter As Boolean

        ' Declared types as the schema writes them: TEXT(n), LONGTEXT, BYTE, SHORT, LONG, COUNTER,
        ' SINGLE, DOUBLE, CURRENCY, DATETIME, YESNO.
        Public Sub New(ByVal name As String, ByVal declared As String, ByVal sample As Object)
            Me.Name = name
            Dim d As String = If(declared, "").Trim().ToUpperInvariant()
            Dim m As Match = Regex.Match(d, "^(\w+)\s*(?:\(\s*(\d+)\s*\))?")
            Dim baseType As String = If(m.Success, m.Groups(1).Value, "")
            Select Case baseType
                Case "TEXT"
                    Type = DataTypeEnum.dbText : Size = If(m.Groups(2).Success, CInt(m.Groups(2).Value), 255)
                Case "LONGTEXT" : Type = DataTypeEnum.dbMemo
                Case "BYTE" : Type = DataTypeEnum.dbByte : Size = 1
                Case "SHORT" : Type = DataTypeEnum.dbInteger : Size = 2
                Case "LONG" : Type = DataTypeEnum.dbLong : Size = 4
                Case "COUNTER" : Type = DataTypeEnum.dbLong : Size = 4 : Counter = True
                Case "SINGLE" : Type = DataTypeEnum.dbSingle : Size = 4
                Case "DOUBLE" : Type = DataTypeEnum.dbDouble : Size = 8
                Case "CURRENCY" : Type = DataTypeEnum.dbCurrency : Size = 8
                Case "DATETIME" : Type = DataTypeEnum.dbDate : Size = 8
                Case "YESNO" : Type = DataTypeEnum.dbBoolean : Size = 1
                Case Else
                    ' An expression: typed by its value.
                    If TypeOf sample Is Long OrElse TypeOf sample Is Integer Then
                        Type = DataTypeEnum.dbLong : Size = 4
                    ElseIf TypeOf sample Is Double Then
                        Type = DataTypeEnum.dbDouble : Size = 8
                    Else
                        Type = DataTypeEnum.dbText : Size = 255
                    End If
            End Select
        End Sub

        ' A stored value as DAO gives it.
        Public Function FromStorage(ByVal v As Object) As Object
            ' A Yes/No field is never null in Jet.
            If v Is Nothing OrElse TypeOf v Is DBNull Then Return If(Type = DataTypeEnum.dbBoolean, CObj(False), DBNull.Value)
            Try
                Select Case Type
                    Case DataTypeEnum.dbBoolean : Return CBool(v)
                    Case DataTypeEnum.dbByte : Return CByte(v)
                    Case DataTypeEnum.dbInteger : Return CShort(v)
                    Case DataTypeEnum.dbLong
                        If TypeOf v Is Long AndAlso (CLng(v) > Integer.MaxValue OrElse CLng(v) < Integer.MinValue) Then Return v
                        Return CInt(v)
                    Case DataTypeEnum.dbCurrency : Return Math.Round(CDec(v), 4)
                    Case DataTypeEnum.dbSingle : Return CSng(v)
                    Case DataTypeEnum.dbDouble : Return CDbl(v)
                    Case DataTypeEnum.dbDate
                        If TypeOf v Is String Then Return DateTime.Parse(CStr(v), CultureInfo.InvariantCulture)
                        Return CDate(v)
                    Case Else : Return CStr(v)
                End Select
            Catch ex As InvalidCastException
                Return v
            Catch ex As FormatException
                Return v
            Catch ex As OverflowException
                Return v
            End Try
        End Function

        ' A value to store, converted to the field's type as Jet converts it.
        Public Function Convert(ByVal v As Object) As Object
            v = Recordset.Unwrap(v)
            If v Is Nothing OrElse TypeOf v Is DBNull Then Return DBNull.Value
            Select Case Type
                Case DataTypeEnum.dbBoolean : Return CBool(v)
                Case DataTypeEnum.dbByte : Return CByte(v)
                Case DataTypeEnum.dbInteger : Return CShort(v)
                Case DataTypeEnum.dbLong : Return CInt(v)
                ' Currency is a scaled integer: four decimal places.
                Case DataTypeEnum.dbCurrency : Return Math.Round(CDec(v), 4)
                Case DataTypeEnum.dbSingle : Return CSng(v)
                Case DataTypeEnum.dbDouble : Return CDbl(v)
                Case DataTypeEnum.dbDate : Return CDate(v)
                Case DataTypeEnum.dbText
                    If Len(CStr(v)) > Size Then Throw New ArgumentException("The field is too small to accept the amount of data you attempted to add.")
                    Return CStr(v)
                Case Else : Return CStr(v)
            End Select
        End Function
    End Class

    Public Class Recordset
        Private ReadOnly conn As SqliteConnection
        Private cols As List(Of ColumnInfo)
        Private ReadOnly table As String           ' table written to; Nothing when read-only
        Private ReadOnly tableType As Boolean
        Private ReadOnly _name As String           ' the table's name, or the SQL
        Private _fields As Fields
        ' Table type: the current index's key columns and the current position.
        Private indexCols As New List(Of String)
        Private _index As String = ""
        Private posKeys() As Object                ' keys + rowid of the current position
        ' Dynaset and snapshot: the rows read when opened.
        Private rows As New List(Of Object())
        Private rowids As New List(Of Long)
        Private pos As Integer
        ' The current row (values and rowid), and a pending AddNew or Edit.
        Private cur() As Object
        Private curRowid As Long
        Private _eof As Boolean
        Private editMode As Integer                ' 0 none, 1 Edit, 2 AddNew
        Private buffer() As Object
        Private changed() As Boolean
        Private _noMatch As Boolean

        ' Table-type recordset.
        Friend Sub New(ByVal conn As SqliteConnection, ByVal table As String)
            Me.conn = conn
            Me.table = table
            _name = table
            tableType = True
            cols = TableColumns(conn, table)
            MoveFirst()
        End Sub

        ' Dynaset or snapshot of an SQL query (already translated).
        Friend Sub New(ByVal conn As SqliteConnection, ByVal sql As String, ByVal params As Dictionary(Of String, Object), ByVal snapshot As Boolean)
            Me.conn = conn
            _name = sql
            Dim m As Match = Regex.Match(sql, "^\s*SELECT\s+(?!DISTINCT\b)(.*?)\bFROM\s+(\[[^\]]+\]|\w+)\s*(WHERE\b|ORDER\s+BY\b|LIMIT\b|;|$)", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            ' A query with a join is read-only in this stub, unlike DAO, which can update many
            ' queries that join tables.
            If Not snapshot AndAlso m.Success AndAlso Not Regex.IsMatch(sql, "\b(JOIN|GROUP\s+BY|UNION)\b", RegexOptions.IgnoreCase) Then
                table = m.Groups(2).Value.Trim("["c, "]"c)
                sql = sql.Substring(0, m.Groups(1).Index) & "[" & table & "].rowid AS ""__rowid"", " & sql.Substring(m.Groups(1).Index)
            End If
            Using cmd As SqliteCommand = Database.Command(conn, sql, params)
                Using r As SqliteDataReader = cmd.ExecuteReader()
                    Dim first As Integer = If(table Is Nothing, 0, 1)
                    Dim raw As New List(Of Object())
                    While r.Read()
                        Dim vals(r.FieldCount - 1) As Object
                        For i As Integer = 0 To r.FieldCount - 1
                            vals(i) = ReadValue(r, i)
                        Next
                        raw.Add(vals)
                    End While
                    cols = New List(Of ColumnInfo)
                    Dim tableCols As List(Of ColumnInfo) = If(table Is Nothing, Nothing, TableColumns(conn, table))
                    For i As Integer = first To r.FieldCount - 1
                        Dim c As ColumnInfo = Nothing
                        Dim colName As String = r.GetName(i)
                        If tableCols IsNot Nothing Then c = tableCols.Find(Function(x) String.Equals(x.Name, colName, StringComparison.OrdinalIgnoreCase))
                        ' Jet names a computed column without an alias ExprN, N being 1000 + its position.
                        If c Is Nothing AndAlso DeclaredType(r, i) = "" AndAlso Not Regex.IsMatch(sql, "\bAS\s+[\[""'`]?" & Regex.Escape(colName) & "(?!\w)", RegexOptions.IgnoreCase) Then colName = "Expr" & (1000 + i - first)
                        If c Is Nothing Then c = New ColumnInfo(colName, DeclaredType(r, i), If(raw.Count > 0, raw(0)(i), Nothing))
                        cols.Add(c)
                    Next
                    For Each vals In raw
                        Dim row(cols.Count - 1) As Object
                        For i As Integer = 0 To cols.Count - 1
                            row(i) = cols(i).FromStorage(vals(i + first))
                        Next
                        rows.Add(row)
                        If first = 1 Then rowids.Add(If(TypeOf vals(0) Is DBNull, -1L, CLng(vals(0))))
                    Next
                End Using
            End Using
            pos = 0
            SetCurrentFromRows()
        End Sub

        Public ReadOnly Property Fields As Fields
            Get
                If _fields Is Nothing Then _fields = New Fields(Me)
                Return _fields
            End Get
        End Property

        ''' <summary>rs("X") and rs!X: the field, used as its value.</summary>
        Default Public Property Item(ByVal Index As Object) As Object
            Get
                Return Fields(Index)
            End Get
            Set(ByVal value As Object)
                Fields(Index).Value = value
            End Set
        End Property

        Public ReadOnly Property Name As String
            Get
                Return _name
            End Get
        End Property

        Public ReadOnly Property EOF As Boolean
            Get
                Return _eof
            End Get
        End Property

        Public ReadOnly Property NoMatch As Boolean
            Get
                Return _noMatch
            End Get
        End Property

        ''' <summary>
        ''' A dynaset or snapshot counts every row read when it was opened, unlike DAO, where
        ''' RecordCount counts only the rows visited so far until MoveLast.
        ''' </summary>
        Public ReadOnly Property RecordCount As Integer
            Get
                If Not tableType Then Return rows.Count
                Using cmd As SqliteCommand = conn.CreateCommand()
                    cmd.CommandText = "SELECT COUNT(*) FROM [" & table & "]"
                    Return CInt(cmd.ExecuteScalar())
                End Using
            End Get
        End Property

        ''' <summary>The index of a table-type recordset: the SQLite index named Table_Index.</summary>
        Public Property Index As String
            Get
                Return _index
            End Get
            Set(ByVal value As String)
                If Not tableType Then Throw New InvalidOperationException("Operation is not supported for this type of object.")
                indexCols = IndexKeys(conn, table, value)
                _index = value
                MoveFirst()
            End Set
        End Property

        ''' <summary>Finds the first row, in the current index's order, whose keys compare to the
        ''' given ones ("=" or ">="), text without regard to case. NoMatch tells if none does.</summary>
        Public Sub Seek(ByVal Comparison As String, ByVal Key1 As Object, Optional ByVal Key2 As Object = Nothing, Optional ByVal Key3 As Object = Nothing, Optional ByVal Key4 As Object = Nothing)
            If Not tableType OrElse indexCols.Count = 0 Then Throw New InvalidOperationException("Operation is not supported for this type of object.")
            Dim keys As New List(Of Object)
            ' At most four keys are taken here, where DAO's Seek takes up to thirteen.
            For Each k As Object In New Object() {Key1, Key2, Key3, Key4}
                If k Is Nothing OrElse keys.Count = indexCols.Count Then Exit For
                keys.Add(Unwrap(k))
            Next
            Dim ps As New List(Of Object)
            Dim where As String
            ' Only "=" and ">=" are accepted here; DAO's Seek also takes "<", "<=" and ">".
            Select Case Comparison.Trim()
                Case "=" : where = EqualTo(keys, ps)
                Case ">=" : where = After(keys, ps, True)
                Case Else : Throw New ArgumentException("Invalid argument.")
            End Select
            _noMatch = Not Fetch(where, ps, False)
        End Sub

        ''' <summary>
        ''' On an empty recordset this only sets EOF, unlike DAO, which raises "No current record."
        ''' </summary>
        Public Sub MoveFirst()
            If tableType Then
                Fetch(Nothing, Nothing, False)
            Else
                pos = 0 : SetCurrentFromRows()
            End If
        End Sub

        ''' <summary>
        ''' Options is ignored. As with MoveFirst, an empty recordset gives EOF here instead of
        ''' DAO's "No current record."
        ''' </summary>
        Public Sub MoveLast(Optional ByVal Options As Integer = 0)
            If tableType Then
                Fetch(Nothing, Nothing, True)
            Else
                pos = rows.Count - 1 : SetCurrentFromRows()
            End If
        End Sub

        Public Sub MoveNext()
            If _eof Then Throw New InvalidOperationException("No current record.")
            If tableType Then
                Dim ps As New List(Of Object)
                Fetch(After(New List(Of Object)(posKeys), ps, False), ps, False)
            Else
                pos += 1 : SetCurrentFromRows()
            End If
        End Sub

        Public Sub AddNew()
            CheckWritable()
            editMode = 2
            ReDim buffer(cols.Count - 1)
            ReDim changed(cols.Count - 1)
            For i As Integer = 0 To cols.Count - 1
                buffer(i) = cols(i).FromStorage(DBNull.Value)
                If cols(i).Counter Then
                    Using cmd As SqliteCommand = conn.CreateCommand()
                        ' The new counter is one past the largest stored value, so a deleted
                        ' highest number is given out again, unlike Jet, which does not reuse
                        ' AutoNumber values.
                        cmd.CommandText = "SELECT IFNULL(MAX([" & cols(i).Name & "]), 0) + 1 FROM [" & table & "]"
                        buffer(i) = CInt(cmd.ExecuteScalar())
                        changed(i) = True
                    End Using
                End If
            Next
        End Sub

        Public Sub Edit()
            CheckWritable()
            CheckCurrent()
            editMode = 1
            buffer = CType(cur.Clone(), Object())
            ReDim changed(cols.Count - 1)
        End Sub

        ''' <summary>Writes the pending AddNew or Edit. The added row does not become current.</summary>
        Public Sub Update(Optional ByVal UpdateType As Integer = 1, Optional ByVal Force As Boolean = False)
            ' UpdateType and Force are ignored; DAO uses them only for batch updates.
            If editMode = 0 Then Throw New InvalidOperationException("Update or CancelUpdate without AddNew or Edit.")
            Dim names As New List(Of String)
            Dim ps As New List(Of Object)
            For i As Integer = 0 To cols.Count - 1
                If changed(i) Then names.Add("[" & cols(i).Name & "]") : ps.Add(buffer(i))
            Next
            Dim sql As String
            If editMode = 2 Then
                If names.Count = 0 Then
                    sql = "INSERT INTO [" & table & "] DEFAULT VALUES"
                Else
                    sql = "INSERT INTO [" & table & "] (" & String.Join(", ", names) & ") VALUES (" & String.Join(", ", names.ConvertAll(Function(n) "?")) & ")"
                End If
            Else
                If names.Count = 0 Then editMode = 0 : Return
                sql = "UPDATE [" & table & "] SET " & String.Join(", ", names.ConvertAll(Function(n) n & " = ?")) & " WHERE rowid = ?"
                ps.Add(curRowid)
            End If
            Dim newRowid As Long = Run(sql, ps)
            Dim mode As Integer = editMode
            editMode = 0
            If mode = 2 Then
                If Not tableType Then rows.Add(CType(buffer.Clone(), Object())) : rowids.Add(newRowid)
            Else
                cur = buffer
                If tableType Then
                    Fetch("rowid = ?", New List(Of Object) From {curRowid}, False)
                Else
                    rows(pos) = cur
                End If
            End If
        End Sub

        Public Sub Delete()
            CheckWritable()
            CheckCurrent()
            Run("DELETE FROM [" & table & "] WHERE rowid = ?", New List(Of Object) From {curRowid})
            editMode = 0
            ' Reading a field now gives "No current record.", unlike DAO, where the deleted record
            ' stays current and reading it raises "Record is deleted."
            cur = Nothing
            If Not tableType Then
                rows.RemoveAt(pos) : rowids.RemoveAt(pos)
                pos -= 1
            End If
        End Sub

        ''' <summary>
        ''' The recordset stays usable after Close in this stub, and a table-type one still reads
        ''' from the file, unlike DAO, where any use of a closed Recordset is an error.
        ''' </summary>
        Public Sub Close()
            editMode = 0
            cur = Nothing
            rows.Clear()
        End Sub

        ' --- the field values, for Field ---

        Friend ReadOnly Property Columns As List(Of ColumnInfo)
            Get
                Return cols
            End Get
        End Property

        Friend Function GetValue(ByVal i As Integer) As Object
            If editMode <> 0 Then Return buffer(i)
            CheckCurrent()
            Return cur(i)
        End Function

        Friend Sub SetValue(ByVal i As Integer, ByVal value As Object)
            If editMode = 0 Then Throw New InvalidOperationException("Update or CancelUpdate without AddNew or Edit.")
            buffer(i) = cols(i).Convert(value)
            changed(i) = True
        End Sub

        ' --- helpers ---

        Private Sub CheckWritable()
            If table Is Nothing Then Throw New InvalidOperationException("Database or object is read-only.")
        End Sub

        Private Sub CheckCurrent()
            If cur Is Nothing Then Throw New InvalidOperationException("No current record.")
        End Sub

        Private Sub SetCurrentFromRows()
            editMode = 0
            _eof = pos >= rows.Count OrElse rows.Count = 0
            If pos < 0 OrElse _eof Then
                cur = Nothing
            Else
                cur = rows(pos) : curRowid = If(rowids.Count > pos, rowids(pos), -1)
            End If
        End Sub

        ' Order of a table-type recordset: the index keys, text without regard to case, then rowid.
        Private Function OrderBy(ByVal desc As Boolean) As String
            Dim terms As New List(Of String)
            For Each k As String In indexCols
                terms.Add("[" & k & "] COLLATE NOCASE" & If(desc, " DESC", ""))
            Next
            terms.Add("rowid" & If(desc, " DESC", ""))
            Return String.Join(", ", terms)
        End Function

        ' Rows whose first keys equal the given ones.
        Private Function EqualTo(ByVal keys As List(Of Object), ByVal ps As List(Of Object)) As String
            Dim parts As New List(Of String)
            For i As Integer = 0 To keys.Count - 1
                parts.Add(Compare(KeyName(i), "=", keys(i), ps))
            Next
            Return String.Join(" AND ", parts)
        End Function

        ' Rows after the given keys in index order (or at them, orEqual); a key past the index's
        ' key fields is the rowid.
        Private Function After(ByVal keys As List(Of Object), ByVal ps As List(Of Object), ByVal orEqual As Boolean) As String
            Dim ors As New List(Of String)
            Dim n As Integer = keys.Count
            For i As Integer = 0 To n - 1
                Dim ands As New List(Of String)
                For j As Integer = 0 To i - 1
                    ands.Add(Compare(KeyName(j), "=", keys(j), ps))
                Next
                ands.Add(Compare(KeyName(i), ">", keys(i), ps))
                ors.Add("(" & String.Join(" AND ", ands) & ")")
            Next
            If orEqual Then ors.Add("(" & EqualTo(keys, ps) & ")")
            Return String.Join(" OR ", ors)
        End Function

        Private Function KeyName(ByVal i As Integer) As String
            If i >= indexCols.Count Then Return "rowid"
            Return "[" & indexCols(i) & "]"
        End Function

        ' A comparison in index order: null sorts first, text without regard to case.
        Private Shared Function Compare(ByVal col As String, ByVal op As String, ByVal value As Object, ByVal ps As List(Of Object)) As String
            If value Is Nothing OrElse TypeOf value Is DBNull Then
                Return If(op = "=", col & " IS NULL", col & " IS NOT NULL")
            End If
            ps.Add(value)
            Return col & " " & op & " ? COLLATE NOCASE"
        End Function

        ' Table type: makes the first row in index order (last, when desc) that matches where current.
        Private Function Fetch(ByVal where As String, ByVal ps As List(Of Object), ByVal desc As Boolean) As Boolean
            editMode = 0
            Dim sql As String = "SELECT rowid AS ""__rowid"", * FROM [" & table & "]" &
                If(where Is Nothing, "", " WHERE " & where) & " ORDER BY " & OrderBy(desc) & " LIMIT 1"
            Using cmd As SqliteCommand = Command(sql, ps)
                Using r As SqliteDataReader = cmd.ExecuteReader()
                    If Not r.Read() Then
                        cur = Nothing
                        _eof = True
                        Return False
                    End If
                    curRowid = CLng(r.GetValue(0))
                    ReDim cur(cols.Count - 1)
                    For i As Integer = 0 To cols.Count - 1
                        cur(i) = cols(i).FromStorage(ReadValue(r, i + 1))
                    Next
                End Using
            End Using
            _eof = False
            Dim keys As New List(Of Object)
            For Each k As String In indexCols
                keys.Add(ToStorage(cur(cols.FindIndex(Function(c) String.Equals(c.Name, k, StringComparison.OrdinalIgnoreCase)))))
            Next
            keys.Add(curRowid)
            posKeys = keys.ToArray()
            Return True
        End Function

        ' Runs a statement with positional parameters; gives the last inserted rowid.
        Private Function Run(ByVal sql As String, ByVal ps As List(Of Object)) As Long
            Using cmd As SqliteCommand = Command(sql, ps)
                cmd.ExecuteNonQuery()
                cmd.CommandText = "SELECT last_insert_rowid()"
                cmd.Parameters.Clear()
                Return CLng(cmd.ExecuteScalar())
            End Using
        End Function

        ' A command whose ? parameters take the given values, in order, as SQLite stores them.
        Private Function Command(ByVal sql As String, ByVal ps As List(Of Object)) As SqliteCommand
            Dim cmd As SqliteCommand = conn.CreateCommand()
            cmd.CommandText = sql
            If ps IsNot Nothing Then
                For Each p As Object In ps
                    cmd.Parameters.Add(New SqliteParameter With {.Value = ToStorage(p)})
                Next
            End If
            Return cmd
        End Function

        Private Shared Function ReadValue(ByVal r As SqliteDataReader, ByVal i As Integer) As Object
            Try
                Return r.GetValue(i)
            Catch ex As Exception
                Return r.GetString(i)
            End Try
        End Function

        Private Shared Function DeclaredType(ByVal r As SqliteDataReader, ByVal i As Integer) As String
            Try
                Return r.GetDataTypeName(i)
            Catch ex As Exception
                Return ""
            End Try
        End Function

        ''' <summary>A value as SQLite stores it: a field gives its value, Yes/No 1/0, dates as text.</summary>
        Friend Shared Function ToStorage(ByVal v As Object) As Object
            v = Unwrap(v)
            If v Is Nothing Then Return DBNull.Value
            If TypeOf v Is Boolean Then Return If(CBool(v), 1, 0)
            If TypeOf v Is DateTime Then Return CDate(v).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
            If TypeOf v Is Decimal Then Return CDbl(v)
            If TypeOf v Is Single Then Return CDbl(CDec(v))
            Return v
        End Function

        Friend Shared Function Unwrap(ByVal v As Object) As Object
            While TypeOf v Is Field
                v = CType(v, Field).Value
            End While
            Return v
        End Function

        Friend Shared Function TableExists(ByVal conn As SqliteConnection, ByVal table As String) As Boolean
            Using cmd As SqliteCommand = conn.CreateCommand()
                cmd.CommandText = "SELECT COUNT(*) FROM sqlite_master WHERE type IN ('table', 'view') AND name = ? COLLATE NOCASE"
                cmd.Parameters.Add(New SqliteParameter With {.Value = table})
                Return CLng(cmd.ExecuteScalar()) > 0
            End Using
        End Function

        Friend Shared Function TableColumns(ByVal conn As SqliteConnection, ByVal table As String) As List(Of ColumnInfo)
            Dim list As New List(Of ColumnInfo)
            Using cmd As SqliteCommand = conn.CreateCommand()
                cmd.CommandText = "PRAGMA table_info([" & table & "])"
                Using r As SqliteDataReader = cmd.ExecuteReader()
                    While r.Read()
                        list.Add(New ColumnInfo(CStr(r("name")), If(TypeOf r("type") Is DBNull, "", CStr(r("type"))), Nothing))
                    End While
                End Using
            End Using
            Return list
        End Function

        ''' <summary>The key columns, in order, of the index that Jet names indexName on table:
        ''' the SQLite index named table_indexName.</summary>
        Friend Shared Function IndexKeys(ByVal conn As SqliteConnection, ByVal table As String, ByVal indexName As String) As List(Of String)
            Dim keys As New List(Of String)
            Dim sqliteName As String = Nothing
            Using cmd As SqliteCommand = conn.CreateCommand()
                cmd.CommandText = "SELECT name FROM sqlite_master WHERE type = 'index' AND tbl_name = ? COLLATE NOCASE AND name = ? COLLATE NOCASE"
                cmd.Parameters.Add(New SqliteParameter With {.Value = table})
                cmd.Parameters.Add(New SqliteParameter With {.Value = table & "_" & indexName})
                sqliteName = TryCast(cmd.ExecuteScalar(), String)
            End Using
            If sqliteName Is Nothing Then Throw New ArgumentException("'" & indexName & "' isn't an index in this table.")
            Using cmd As SqliteCommand = conn.CreateCommand()
                cmd.CommandText = "PRAGMA index_info(""" & sqliteName.Replace("""", """""") & """)"
                Using r As SqliteDataReader = cmd.ExecuteReader()
                    While r.Read()
                        keys.Add(CStr(r("name")))
                    End While
                End Using
            End Using
            Return keys
        End Function
    End Class

    Public Class Fields
        Implements IEnumerable

        Private ReadOnly rs As Recordset
        Private ReadOnly items As New List(Of Field)

        Friend Sub New(ByVal rs As Recordset)
            Me.rs = rs
            For i As Integer = 0 To rs.Columns.Count - 1
                items.Add(New Field(rs, i))
            Next
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return items.Count
            End Get
        End Property

        ''' <summary>A field by name (without regard to case) or by ordinal position.</summary>
        Default Public ReadOnly Property Item(ByVal Index As Object) As Field
            Get
                Index = Recordset.Unwrap(Index)
                If TypeOf Index Is String Then
                    Dim n As String = CStr(Index)
                    Dim f As Field = items.Find(Function(x) String.Equals(x.Name, n, StringComparison.OrdinalIgnoreCase))
                    If f Is Nothing Then Throw New IndexOutOfRangeException("Item not found in this collection.")
                    Return f
                End If
                ' An ordinal out of range throws the list's ArgumentOutOfRangeException, not the
                ' "Item not found in this collection." that DAO gives for a bad name or ordinal
                ' alike.
                Return items(CInt(Index))
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return items.GetEnumerator()
        End Function
    End Class
End Namespace
