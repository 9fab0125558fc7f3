' Stand-in for DAO (the Jet database engine): the part that maps Jet file paths to SQLite
' database files and turns Jet's SQL dialect into SQLite's. Public, so that the other
' stand-ins on the same files (OLE DB, SQL Server Compact) use the same engine.
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace DAO
    Public NotInheritable Class JetSql
        Private Sub New()
        End Sub

        ''' <summary>Maps a Windows path the way Mono does under MONO_IOMAP=all (backslashes as '/',
        ''' a drive letter stays a folder under the working directory), each part matched without
        ''' regard to case. Returns the full path, or the mapped path as given when nothing matches.</summary>
        Friend Shared Function MapPath(ByVal jetPath As String) As String
            Dim p As String = Path.GetFullPath(jetPath.Trim().Replace("\"c, "/"c))
            If File.Exists(p) OrElse Directory.Exists(p) Then Return p
            Dim parts() As String = p.Split("/"c)
            Dim cur As String = "/"
            For i As Integer = 1 To parts.Length - 1
                If parts(i) = "" Then Continue For
                Dim nextPath As String = Path.Combine(cur, parts(i))
                If Not File.Exists(nextPath) AndAlso Not Directory.Exists(nextPath) AndAlso Directory.Exists(cur) Then
                    For Each entry As String In Directory.GetFileSystemEntries(cur)
                        If String.Equals(Path.GetFileName(entry), parts(i), StringComparison.OrdinalIgnoreCase) Then nextPath = entry : Exit For
                    Next
                End If
                cur = nextPath
            Next
            Return cur
        End Function

        ''' <summary>Opens the database file that a Jet path names as an open SQLite connection.
        ''' A file that doesn't exist is an error, as in Jet.</summary>
        Public Shared Function OpenConnection(ByVal jetPath As String) As SqliteConnection
            Dim p As String = MapPath(jetPath)
            If Not File.Exists(p) Then Throw New FileNotFoundException("Could not find file '" & jetPath & "'.", jetPath)
            Dim conn As New SqliteConnection("Data Source=" & p & ";Version=3")
            conn.Open()
            Using cmd As SqliteCommand = conn.CreateCommand()
                cmd.CommandText = "PRAGMA busy_timeout = 5000"
                cmd.ExecuteNonQuery()
            End Using
            Return conn
        End Function

        ''' <summary>Turns Jet SQL into SQLite SQL: drops a PARAMETERS clause and `Delete *`'s star,
        ''' turns TOP n into LIMIT n, `*` wildcards of Like literals into `%`, "strings" and #dates#
        ''' into 'literals', `&amp;` into `||`, DISTINCTROW into DISTINCT, and compares text and sorts
        ''' without regard to case. `?`, `@name` parameters and `%` wildcards pass through. Names in
        ''' parameterNames (bare or [bracketed]) become `@name` parameters.</summary>
        Public Shared Function Translate(ByVal sql As String, Optional ByVal parameterNames As ICollection(Of String) = Nothing) As String
            Dim toks As List(Of String) = Tokenize(sql)
            Dim sb As New StringBuilder()
            Dim limit As String = Nothing
            Dim depth As Integer = 0
            Dim prev As String = ""          ' previous significant token (as emitted)
            Dim prevWord As String = ""      ' previous significant token, upper case
            Dim inOrderBy As Boolean = False
            Dim i As Integer = 0
            If toks.Count > 0 AndAlso String.Equals(FirstWord(toks), "PARAMETERS", StringComparison.OrdinalIgnoreCase) Then
                While i < toks.Count AndAlso toks(i) <> ";"
                    i += 1
                End While
                i += 1
            End If
            While i < toks.Count
                Dim t As String = toks(i)
                Dim u As String = t.ToUpperInvariant()
                If t.Trim() = "" Then sb.Append(t) : i += 1 : Continue While
                Dim outTok As String = t
                If t.StartsWith("""") Then
                    outTok = "'" & t.Substring(1, t.Length - 2).Replace("""""", """").Replace("'", "''") & "'"
                ElseIf t.StartsWith("#") AndAlso t.Length > 2 AndAlso JetDate(t.Substring(1, t.Length - 2)) IsNot Nothing Then
                    outTok = "'" & JetDate(t.Substring(1, t.Length - 2)) & "'"
                ElseIf parameterNames IsNot Nothing AndAlso IsParameter(t, parameterNames) AndAlso prev <> "." Then
                    outTok = "@" & t.Trim("["c, "]"c)
                ElseIf u = "DISTINCTROW" Then
                    outTok = "DISTINCT"
                ElseIf t = "&" Then
                    outTok = "||"
                ElseIf t = "*" AndAlso prevWord = "DELETE" Then
                    i += 1 : Continue While
                ElseIf u = "TOP" AndAlso depth = 0 AndAlso limit Is Nothing AndAlso (prevWord = "SELECT" OrElse prevWord = "DISTINCT" OrElse prevWord = "DISTINCTROW") Then
                    Dim j As Integer = i + 1
                    While j < toks.Count AndAlso toks(j).Trim() = ""
                        j += 1
                    End While
                    If j < toks.Count AndAlso IsNumeric(toks(j)) Then
                        limit = toks(j)
                        i = j + 1
                        Continue While
                    End If
                End If
                If outTok.StartsWith("'") AndAlso prevWord = "LIKE" Then outTok = outTok.Replace("*", "%")
                If t = "(" Then depth += 1
                If t = ")" Then depth -= 1
                ' Jet sorts text without regard to case: each ORDER BY term that ends in a name.
                If inOrderBy AndAlso depth = 0 AndAlso (t = "," OrElse t = ";" OrElse u = "ASC" OrElse u = "DESC" OrElse u = "LIMIT") AndAlso IsName(prev) Then
                    sb.Append(" COLLATE NOCASE ")
                End If
                If depth = 0 AndAlso u = "BY" AndAlso prevWord = "ORDER" Then inOrderBy = True
                If t = ";" Then
                    If limit IsNot Nothing Then sb.Append(" LIMIT " & limit) : limit = Nothing
                    inOrderBy = False
                End If
                sb.Append(outTok)
                ' Jet compares text without regard to case.
                If (outTok.StartsWith("'") OrElse outTok.StartsWith("@") OrElse outTok = "?") AndAlso IsComparison(prev) Then
                    sb.Append(" COLLATE NOCASE")
                End If
                prev = outTok
                prevWord = u
                i += 1
            End While
            If inOrderBy AndAlso IsName(prev) Then sb.Append(" COLLATE NOCASE")
            If limit IsNot Nothing Then sb.Append(" LIMIT " & limit)
            Return DropRepeatedTables(sb.ToString())
        End Function

        ' The code's `FROM A, B, A INNER JOIN B ON …` means the join of A and B: a table of the
        ' comma list that the join names again is taken as that same table.
        Private Shared Function DropRepeatedTables(ByVal sql As String) As String
            Dim m As Match = Regex.Match(sql, "\bFROM\s+((?:[\w\[\]]+\s*,\s*)+)(.*?\bJOIN\b.*?)(?=\bWHERE\b|\bORDER\s+BY\b|\bGROUP\s+BY\b|\bLIMIT\b|;|$)", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If Not m.Success Then Return sql
            Dim rest As String = m.Groups(2).Value
            Dim kept As New List(Of String)
            For Each t As String In m.Groups(1).Value.Split(","c)
                Dim name As String = t.Trim()
                If name <> "" AndAlso Not Regex.IsMatch(rest, "(?<![\w.\[])\[?" & Regex.Escape(name.Trim("["c, "]"c)) & "\]?(?![\w.\]])", RegexOptions.IgnoreCase) Then kept.Add(name)
            Next
            If kept.Count > 0 Then kept.Add("")
            Return sql.Substring(0, m.Groups(1).Index) & String.Join(", ", kept) & sql.Substring(m.Groups(2).Index)
        End Function

        ' A #date# literal's text (always month/day/year) as stored: 'yyyy-MM-dd HH:mm:ss'; or Nothing.
        Private Shared Function JetDate(ByVal text As String) As String
            Dim d As DateTime
            If Not DateTime.TryParse(text, New Globalization.CultureInfo("en-US"), Globalization.DateTimeStyles.None, d) Then Return Nothing
            Return d.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
        End Function

        Private Shared Function FirstWord(ByVal toks As List(Of String)) As String
            For Each t As String In toks
                If t.Trim() <> "" Then Return t
            Next
            Return ""
        End Function

        Private Shared Function IsParameter(ByVal t As String, ByVal names As ICollection(Of String)) As Boolean
            Dim n As String = t
            If t.StartsWith("[") Then n = t.Trim("["c, "]"c) Else If Not IsName(t) Then Return False
            For Each p As String In names
                If String.Equals(p, n, StringComparison.OrdinalIgnoreCase) Then Return True
            Next
            Return False
        End Function

        Private Shared Function IsComparison(ByVal t As String) As Boolean
            Return t = "=" OrElse t = "<>" OrElse t = "<" OrElse t = ">" OrElse t = "<=" OrElse t = ">="
        End Function

        Private Shared Function IsName(ByVal t As String) As Boolean
            If t = "" Then Return False
            If t.StartsWith("[") Then Return True
            If Not (Char.IsLetter(t(0)) OrElse t(0) = "_"c) Then Return False
            Select Case t.ToUpperInvariant()
                Case "NULL", "TRUE", "FALSE", "AND", "OR", "NOT", "ASC", "DESC"
                    Return False
            End Select
            Return True
        End Function

        Private Shared Function Tokenize(ByVal sql As String) As List(Of String)
            Dim toks As New List(Of String)
            Dim i As Integer = 0
            While i < sql.Length
                Dim c As Char = sql(i)
                Dim j As Integer = i + 1
                If Char.IsWhiteSpace(c) Then
                    While j < sql.Length AndAlso Char.IsWhiteSpace(sql(j))
                        j += 1
                    End While
                ElseIf c = "'"c OrElse c = """"c Then
                    While j < sql.Length
                        If sql(j) = c Then
                            If j + 1 < sql.Length AndAlso sql(j + 1) = c Then j += 2 : Continue While
                            j += 1 : Exit While
                        End If
                        j += 1
                    End While
                ElseIf c = "["c Then
                    Dim k As Integer = sql.IndexOf("]"c, i)
                    j = If(k < 0, sql.Length, k + 1)
                ElseIf c = "#"c Then
                    Dim k As Integer = sql.IndexOf("#"c, i + 1)
                    If k > 0 AndAlso JetDate(sql.Substring(i + 1, k - i - 1)) IsNot Nothing Then j = k + 1
                ElseIf Char.IsLetterOrDigit(c) OrElse c = "_"c OrElse c = "@"c Then
                    While j < sql.Length AndAlso (Char.IsLetterOrDigit(sql(j)) OrElse sql(j) = "_"c OrElse (Char.IsDigit(c) AndAlso sql(j) = "."c))
                        j += 1
                    End While
                ElseIf (c = "<"c OrElse c = ">"c) AndAlso j < sql.Length AndAlso (sql(j) = "="c OrElse (c = "<"c AndAlso sql(j) = ">"c)) Then
                    j += 1
                End If
                toks.Add(sql.Substring(i, j - i))
                i = j
            End While
            Return toks
        End Function
    End Class
End Namespace
