' Stand-in for the report engine's ReportDocument (CrystalDecisions.CrystalReports.Engine), which no
' registry serves. It is not a renderer: Load needs the named .rpt file to exist, and ExportToStream
' writes a minimal PDF that lists the rows of the tables set on the report. Only what 005_Online calls.
Imports System.IO
Imports System.Text
Imports CrystalDecisions.Shared

Namespace CrystalDecisions.CrystalReports.Engine

    Public Class ReportDocument
        Private mPath As String
        Public ReadOnly Property Database As New ReportDatabase()

        Public Sub Load(ByVal filename As String)
            If Not File.Exists(filename) Then Throw New FileNotFoundException("Load report failed: " & filename, filename)
            mPath = filename
        End Sub

        ''' <summary>
        ''' formatType is ignored and the output is always this PDF, whereas the real ReportDocument
        ''' exports in the format requested.
        ''' </summary>
        Public Function ExportToStream(ByVal formatType As ExportFormatType) As Stream
            If mPath Is Nothing Then Throw New InvalidOperationException("No report is loaded.")
            Dim lines As New List(Of String) From {Path.GetFileNameWithoutExtension(mPath), ""}
            For Each t As ReportTable In Database.Tables.List
                lines.Add(t.Name)
                If t.Data IsNot Nothing Then
                    lines.Add(String.Join("  ", t.Data.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName)))
                    For Each r As DataRow In t.Data.Rows
                        lines.Add(String.Join("  ", r.ItemArray.Select(Function(v) Convert.ToString(v))))
                    Next
                End If
                lines.Add("")
            Next
            Return New MemoryStream(Pdf(lines))
        End Function

        ' One Helvetica text page per 64 lines.
        Private Shared Function Pdf(ByVal lines As List(Of String)) As Byte()
            Dim pages As New List(Of List(Of String))
            For i = 0 To lines.Count - 1 Step 64
                pages.Add(lines.GetRange(i, Math.Min(64, lines.Count - i)))
            Next
            Dim objs As New List(Of String) From {"<< /Type /Catalog /Pages 2 0 R >>", "", "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica >>"}
            Dim kids As New List(Of String)
            For Each pg In pages
                Dim text As New StringBuilder("BT /F1 9 Tf 11 TL 36 806 Td")
                For Each l In pg
                    text.Append(" (").Append(l.Replace("\", "\\").Replace("(", "\(").Replace(")", "\)")).Append(") Tj T*")
                Next
                text.Append(" ET")
                kids.Add((objs.Count + 1) & " 0 R")
                objs.Add("<< /Type /Page /Parent 2 0 R /MediaBox [0 0 595 842] /Resources << /Font << /F1 3 0 R >> >> /Contents " & (objs.Count + 2) & " 0 R >>")
                objs.Add("<< /Length " & text.Length & " >>" & vbLf & "stream" & vbLf & text.ToString() & vbLf & "endstream")
            Next
            objs(1) = "<< /Type /Pages /Kids [" & String.Join(" ", kids) & "] /Count " & pages.Count & " >>"
            Dim sb As New StringBuilder("%PDF-1.4" & vbLf)
            Dim offsets As New List(Of Integer)
            For i = 0 To objs.Count - 1
                offsets.Add(sb.Length)
                sb.Append(i + 1).Append(" 0 obj" & vbLf).Append(objs(i)).Append(vbLf & "endobj" & vbLf)
            Next
            Dim xref = sb.Length
            sb.Append("xref" & vbLf & "0 ").Append(objs.Count + 1).Append(vbLf & "0000000000 65535 f " & vbLf)
            For Each o In offsets
                sb.Append(o.ToString("0000000000")).Append(" 00000 n " & vbLf)
            Next
            sb.Append("trailer" & vbLf & "<< /Size ").Append(objs.Count + 1).Append(" /Root 1 0 R >>" & vbLf & "startxref" & vbLf).Append(xref).Append(vbLf & "%%EOF" & vbLf)
            Return Encoding.ASCII.GetBytes(sb.ToString())
        End Function
    End Class

    ' Named apart from DAO's Database and the web controls' Table, which the same files import.
    Public Class ReportDatabase
        Public ReadOnly Property Tables As New ReportTables()
    End Class

    ' The report's tables, by name, in the order they are first named.
    Public Class ReportTables
        Friend ReadOnly List As New List(Of ReportTable)

        Default Public ReadOnly Property Item(ByVal name As String) As ReportTable
            Get
                Dim t = List.Find(Function(x) String.Equals(x.Name, name, StringComparison.OrdinalIgnoreCase))
                If t Is Nothing Then
                    t = New ReportTable(name)
                    List.Add(t)
                End If
                Return t
            End Get
        End Property
    End Class

    Public Class ReportTable
        Friend ReadOnly Name As String
        Friend Data As DataTable

        Friend Sub New(ByVal name As String)
            Me.Name = name
        End Sub

        Public Sub SetDataSource(ByVal dataTable As DataTable)
            Data = dataTable
        End Sub
    End Class

End Namespace
