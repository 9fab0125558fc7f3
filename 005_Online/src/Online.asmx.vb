Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Runtime.InteropServices
Imports System.Web.HttpContext
Imports System.Web
Imports System.Web.Mail
Imports Infragistics.WebUI.UltraWebGrid
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.Shared
Imports System.Data
Imports System.Data.SqlClient
Imports System.Math
Imports System.Web.UI.WebControls
Imports System.Security.Principal
Imports Microsoft.VisualBasic
Imports System.Guid
Imports System.Data.OleDb
Partial Public Class Online
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Web method that returns a delimited text table. It runs the caller's query against a Jet
    ''' catalog database, then counts the Items rows matching Make and Model in each listed
    ''' catalog's own .mdb file and stores that count in the Lines column. Any error is returned as
    ''' the exception message prefixed with "!".
    ''' </summary>
    <WebMethod()> _
    Public Function GetCatalogs(ByVal SrchSQL As String, ByVal CountSQL As String, ByVal DBLocation As String, ByVal db As String, ByVal Make As String, ByVal Model As String) As String
        Dim ds As New DataSet()
        Dim i As Integer
        Dim cmdSelect As OleDb.OleDbCommand
        Dim connADO As OleDb.OleDbConnection
        Dim strADOConn As String
        Dim daADO As OleDb.OleDbDataAdapter
        Dim SQL As String
        Dim dsRecords1 As DataSet
        Dim iRows As Integer
        Dim iCols As Integer
        Dim iCol As Integer
        Try
            cmdSelect = New OleDb.OleDbCommand
            Dim CountLength As Integer = 0
            ' A location starting with "./" is taken relative to the application's base directory,
            ' so "./data/cat" becomes the base directory followed by "data\cat".
            If Left(DBLocation, 2) = "./" Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            If DBLocation = "" Then DBLocation = AppDomain.CurrentDomain.BaseDirectory
            ' A location with no backslash is read as dotted notation, and each "." becomes "\",
            ' so "data.cat" becomes "data\cat". A location with no dot at all gets a leading "\"
            ' first.
            If InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
                For i = 1 To Len(DBLocation)
                    If Mid(DBLocation, i, 1) = "." Then Mid(DBLocation, i, 1) = "\"
                Next i
            End If
            ' Each "^" becomes "&" in the file name and the query, and each "`" becomes "<" in the
            ' query, before either is used.
            For i = 1 To Len(db)
                If Mid(db, i, 1) = "^" Then Mid(db, i, 1) = "&"
            Next i
            For i = 1 To Len(SrchSQL)
                If Mid(SrchSQL, i, 1) = "^" Then Mid(SrchSQL, i, 1) = "&"
                If Mid(SrchSQL, i, 1) = "`" Then Mid(SrchSQL, i, 1) = "<"
            Next i
            ' The trailing separator lets a catalog file name be appended directly to the
            ' location.
            If Not Right(DBLocation, 1) = "\" Then DBLocation = DBLocation & "\"
            ' The same builder is reused for every catalog below, with only the data source
            ' changed.
            Dim csb As New System.Data.Common.DbConnectionStringBuilder()
            csb("Provider") = "Microsoft.JET.OLEDB.4.0"
            csb("data source") = DBLocation & db
            csb("Jet OLEDB:Database Password") = dbPwd
            csb("Mode") = "Share Deny Write"
            strADOConn = csb.ConnectionString
            connADO = New OleDb.OleDbConnection(strADOConn)
            daADO = New OleDb.OleDbDataAdapter(SrchSQL, connADO)
            ' Fill opens and closes the connection itself. The query's result must include Catalog
            ' and Lines columns, because the loop below reads and writes them.
            daADO.Fill(ds, "Catalogs")
            connADO.Close()
            ' Lines starts at 0. Catalog names containing "+", or whose file Dir cannot find, keep
            ' that 0.
            For i = 0 To ds.Tables(0).Rows.Count - 1
                db = ds.Tables(0).Rows(i)("Catalog") & ".mdb"
                ds.Tables(0).Rows(i)("Lines") = 0
                If InStr(db, "+") = 0 Then
                    If Dir(DBLocation & db) > "" Then
                        csb("data source") = DBLocation & db
                        strADOConn = csb.ConnectionString
                        connADO = New OleDb.OleDbConnection(strADOConn)
                        SQL = "Select Make,Model from Items where Make=? and Model=?"
                        daADO = New OleDb.OleDbDataAdapter(SQL, connADO)
                        ' OleDb binds "?" markers by position, so the parameters must be added
                        ' Make first, then Model. A Nothing value is sent as an empty string.
                        daADO.SelectCommand.Parameters.AddWithValue("@Make", If(Make, ""))
                        daADO.SelectCommand.Parameters.AddWithValue("@Model", If(Model, ""))
                        dsRecords1 = New DataSet()
                        daADO.Fill(dsRecords1, "Catalogs1")
                        connADO.Close()
                        ds.Tables(0).Rows(i)("Lines") = dsRecords1.Tables(0).Rows.Count
                    End If
                End If
            Next i

            connADO.Close()

            iCols = ds.Tables(0).Columns.Count
            iRows = ds.Tables(0).Rows.Count
            ' Both arrays have one extra slot for a header. sCols(0) holds the row count and is
            ' never overwritten, so every data row also starts with it.
            Dim sCols(iCols) As String
            Dim sRows(iRows) As String
            If CountLength > 0 Then
                sCols(0) = CStr(CountLength)
            Else
                sCols(0) = CStr(iRows)
            End If

            For i = 0 To iCols - 1
                sCols(i + 1) = ds.Tables(0).Columns(i).ColumnName
            Next i
            ' Fields are joined with "~_" and rows with "~|". For example, columns Catalog and
            ' Lines with one row ("A", 3) give "1~_Catalog~_Lines~|1~_A~_3".
            sRows(0) = String.Join("~_", sCols)
            For iRows = 0 To ds.Tables(0).Rows.Count - 1
                For iCol = 0 To iCols - 1
                    ' Appending "" turns DBNull into an empty string.
                    sCols(iCol + 1) = ds.Tables(0).Rows(iRows)(iCol) & ""
                    ' A value is scanned only if it contains a null character or "^". Null
                    ' characters then become spaces and "^" becomes "&"; "`" is converted only
                    ' during such a scan.
                    If InStr(sCols(iCol + 1), Chr(0)) > 0 Or InStr(sCols(iCol + 1), "^") > 0 Then
                        For i = 1 To Len(sCols(iCol + 1))
                            If Mid(sCols(iCol + 1), i, 1) = Chr(0) Then Mid(sCols(iCol + 1), i, 1) = " "
                            If Mid(sCols(iCol + 1), i, 1) = "^" Then Mid(sCols(iCol + 1), i, 1) = "&"
                            If Mid(sCols(iCol + 1), i, 1) = "`" Then Mid(sCols(iCol + 1), i, 1) = "<"
                        Next i
                    End If
                Next iCol
                sRows(iRows + 1) = String.Join("~_", sCols)
            Next iRows
            ' The function name serves as the result variable, so the Catch branch's text is what
            ' Return hands back.
            GetCatalogs = String.Join("~|", sRows)
        Catch e As Exception
            GetCatalogs = "!" & e.Message
        End Try
        Return GetCatalogs
    End Function

    ''' <summary>
    ''' Runs the command with the customer code against the stats database and always returns -1.
    ''' Finally closes the connection even when the command throws, and the exception still reaches
    ''' the caller.
    ''' </summary>
    Private Function UpdateStats(ByVal SrchSQL As String, ByVal CustCode As String, ByVal RemoteAddress As String) As Integer
        Dim cmdSQL As New OleDb.OleDbCommand
        Dim dir As String = AppDomain.CurrentDomain.BaseDirectory

        Dim strADOConn As String = "Provider=Microsoft.JET.OLEDB.4.0;data source=pbsstats.mdb;Jet OLEDB:Database Password=" & dbPwd & ";"
        Dim conn As New OleDb.OleDbConnection(strADOConn)
        conn.Open()
        Dim sSQL As String = "Insert Custcode=?"
        cmdSQL.CommandText = sSQL
        cmdSQL.Parameters.AddWithValue("@CustCode", If(CustCode, ""))
        cmdSQL.Connection = conn
        Try
            cmdSQL.ExecuteNonQuery()
        Finally
            conn.Close()
        End Try
        Return (-1)
    End Function

End Class
