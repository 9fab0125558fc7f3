Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel

Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.Common
Imports System.Web
Imports System.Web.Mail
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.Shared

Imports System.IO
Imports System.Net.Mail
Imports System.Drawing.Printing
Imports DAO

Imports System.Data.SqlClient

Imports System.Security.Cryptography
Imports Infragistics.WebUI.UltraWebGrid
Imports M4USMS
Imports System.Data.SqlServerCe

<WebService(Namespace:="http://tempuri.org/")> _
<WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)> _
<ToolboxItem(False)> _
 Partial Public Class Online
    Inherits System.Web.Services.WebService
 
    Private errorMessage As String = ""
    Private CustomerEmail As String = ""
    ''' <summary>
    ''' Password used for every Access database this class opens. It is passed both in the DAO
    ''' connect string and as the Jet OLE DB database password.
    ''' </summary>
    Private dbPwd As String = "<db-password>"
    Private dbOpen As Boolean = False

    ''' <summary>
    ''' Chooses the back end for GetCDX. Returns the first character of the first line of
    ''' PeachWebServer.ini in the base directory, uppercased, or an empty string when the file is
    ''' absent. Appending "" turns a Nothing from ReadLine on an empty file into an empty string.
    ''' </summary>
    Private Function getServer() As String
        Dim inifile As String
        Dim sr As StreamReader
        Dim rData As String = ""
        inifile = AppDomain.CurrentDomain.BaseDirectory() & "PeachWebServer.ini"
        If File.Exists(inifile) Then
            sr = File.OpenText(inifile)
            rData = UCase(Mid(sr.ReadLine & "", 1, 1))
            sr.Close()
        End If
        Return rData
    End Function

    <WebMethod()> _
  Public Function AVersion() As String
        Return "Online Version is 12.6"
    End Function

    ''' <summary>
    ''' Checks the request, then hands the transaction text to UpdateGoodsin, which processes it
    ''' against the database folder. As in the other methods here, a reply starting with "!" is a
    ''' failure carrying the message, and anything else is success.
    ''' </summary>
    <WebMethod()> _
   Public Function dxUpdateGI(ByVal dx As String, ByVal DBLocation As String) As String
        Dim UpGoodsCls As New UpdateGoodsin
        Try

            If DBLocation = "" Then
                DBLocation = "C:\pbsvb"
            End If
            If dx = "" Then
                dxUpdateGI = "! dxTransaction empty ..."
                Exit Function
            End If

            UpGoodsCls.dbLocation = DBLocation
            UpGoodsCls.dxTransaction = dx
            UpGoodsCls.ProcessTransaction()

            Return "Success" & UpGoodsCls.Status
        Catch ex As Exception
            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Writes a CSV file into the database folder from an encoded payload. The markers "~~", "~_"
    ''' and "~|" are first swapped for single characters so Split can use one-character delimiters;
    ''' "~|" ends a line and "~_" ends a field. Only the file-name part of filename is kept, so the
    ''' file lands directly in DBLocation.
    ''' </summary>
    <WebMethod()> _
      Public Function CreateCSV(ByVal filename As String, ByVal DBLocation As String, ByVal dx As String, ByVal AppendYN As Boolean) As String
        Dim line As String, i, j As Single
        Dim fs As FileStream
        Dim fMode As Object
        Dim dx1(), dx0() As String
        Try

            If DBLocation = "" Then DBLocation = "C:\pbsvb"

            Dim RecDEL As String = Chr(149)
            Dim FldDEL As String = Chr(151)
            Dim fileDEL As String = Chr(155)

            dx = dx.Replace("~~", RecDEL)
            dx = dx.Replace("~_", FldDEL)
            dx = dx.Replace("~|", fileDEL)

            dx1 = dx.Split(fileDEL)
            If AppendYN = False Then
                fMode = FileMode.Create
            Else
                fMode = FileMode.Append
            End If

            fs = New FileStream(DBLocation + "\" + Path.GetFileName(filename), fMode)
            Dim sw As New StreamWriter(fs)

            ' Each loop stops one short of the upper bound, so the text after the last "~|" or
            ' "~_" is not written, and every line and field must end with its marker. For example
            ' "a~_b~_~|c~_~|" gives the lines "a,b" and "c".
            For j = 0 To dx1.GetUpperBound(0) - 1
                ' Fields are written unquoted, so any comma inside a field becomes a space to keep
                ' it from splitting the field.
                dx1(j) = dx1(j).Replace(",", " ")
                dx0 = dx1(j).Split(FldDEL)
                line = ""
                For i = 0 To dx0.GetUpperBound(0) - 1
                    If line > "" Then line = line & ","
                    line = line & dx0(i)
                Next
                sw.WriteLine(line)
            Next
            sw.Close()
            Return "Success"
        Catch ex As Exception
            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Returns DataSet XML holding at most ten Part values from the Product table of VELVATIX.Mdb,
    ''' each tagged with the Name from the Info table. Both databases are opened shared and
    ''' read-only. Since k is 0, the query runs against VELVATIX.Mdb and PBO.Mdb is only opened and
    ''' closed.
    ''' </summary>
    <WebMethod()> _
      Public Function CheckVELVATIXDatav30(ByVal DBLocation As String) As String
        Dim ds As New DataSet
        Dim DBE As New DAO.DBEngine
        Dim WorkTable As New DataTable("ServerMessage")
        Dim RS As DAO.Recordset
        Dim DT As DataTable
        Dim DR As DataRow
        Dim DCIsSuccess As New DataColumn("Success", GetType(Boolean))
        Dim DCFld As DataColumn
        Dim DCMsg As New DataColumn("Note", GetType(String))
        Dim DCSQL As New DataColumn("SQL", GetType(String))
        Dim DCRecs As New DataColumn("Records", GetType(Integer))
        Dim sql, table As String
        Dim dsname As String
        Dim k As Integer
        Dim no As Integer
        Dim stcFld As String
        Dim batchsize As Integer
        Dim xtype As Integer
        Dim fld As DAO.Field
        Dim CompanyName As String
        Dim j As Integer

        Dim DBO, DBS As DAO.Database

        sql = "Select Part from Product"
        table = "Product"
        k = 0
        batchsize = 10

        Try

            ' A "./" prefix is made relative to the application's base directory, so "./data/co1"
            ' becomes the base directory plus "data\co1".
            If Left(DBLocation, 2) = "./" Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If

            ' A value with no backslash is read as a dotted path. Each "." becomes "\", so
            ' "d:.pbsvb.co1" becomes "d:\pbsvb\co1". A bare name gets a leading "\", so "pbsvb"
            ' becomes "\pbsvb" on the current drive.
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" + DBLocation
                For j = 1 To Len(DBLocation)
                    If Mid(DBLocation, j, 1) = "." Then
                        Mid(DBLocation, j, 1) = "\"
                    End If
                Next
            End If

            If DBLocation = "" Then DBLocation = "c:\pbsvb"

            CompanyName = ""

            DBS = DBE.OpenDatabase(DBLocation & "\VELVATIX.Mdb", False, True, ";pwd=" & dbPwd)
            DBO = DBE.OpenDatabase(DBLocation & "\PBO.Mdb", False, True, ";pwd=" & dbPwd)

            RS = DBS.OpenRecordset("Select Name from Info")
            If RS.RecordCount > 0 Then
                RS.MoveFirst()
                CompanyName = RS.Fields("Name").Value & ""
            End If
            RS.Close()

            If k = 0 Then
                RS = DBS.OpenRecordset(sql)
            Else
                RS = DBO.OpenRecordset(sql)
            End If

            ' DAO counts only the records it has visited. Moving to the last row and back makes
            ' RecordCount the true total before it is used below.
            If RS.RecordCount > 0 Then
                RS.MoveLast()
                RS.MoveFirst()
            End If

            ' The DataSet name carries the full row count, e.g. "dsVELVATIX250", even though at
            ' most ten rows are returned.
            dsname = "dsVELVATIX" & RS.RecordCount.ToString
            ds = New DataSet(dsname)

            DT = New DataTable(table)

            ' Maps each DAO field to a column type. Dates become DateTime; long, currency, single
            ' and double become Double; booleans become Boolean; every other type stays String.
            For Each fld In RS.Fields
                xtype = fld.Type
                stcFld = fld.Name
                DCFld = New DataColumn(stcFld)
                DCFld.DataType = System.Type.GetType("System.String")

                If RS.Fields(stcFld).Type = DAO.DataTypeEnum.dbDate Then
                    DCFld.DataType = System.Type.GetType("System.DateTime")
                End If

                If RS.Fields(stcFld).Type = DAO.DataTypeEnum.dbLong Or RS.Fields(stcFld).Type = DAO.DataTypeEnum.dbCurrency Or RS.Fields(stcFld).Type = DAO.DataTypeEnum.dbSingle Or RS.Fields(stcFld).Type = DAO.DataTypeEnum.dbDouble Then
                    DCFld.DataType = System.Type.GetType("System.Double")
                End If

                If RS.Fields(stcFld).Type = DAO.DataTypeEnum.dbBoolean Then
                    DCFld.DataType = System.Type.GetType("System.Boolean")
                End If

                DCFld.ColumnName = stcFld
                DT.Columns.Add(DCFld)

            Next
            DT.Columns.Add("CoName", System.Type.GetType("System.String"))

            ds.Tables.Add(DT)

            no = 0

            If RS.RecordCount > 0 Then

                RS.MoveFirst()

                ' no is incremented before the check, so rows 1 to batchsize are added and the
                ' loop exits when an eleventh would be read.
                While Not RS.EOF
                    no += 1
                    If no > batchsize Then Exit While

                    DR = DT.NewRow()
                    For Each fld In RS.Fields
                        stcFld = fld.Name
                        DR(stcFld) = RS.Fields(stcFld).Value
                    Next
                    DR("CoName") = CompanyName
                    DT.Rows.Add(DR)

                    RS.MoveNext()
                End While
            End If
            RS.Close()
            DBS.Close()
            DBO.Close()
            Return ds.GetXml()

        Catch ex As Exception
            CloseQuietly(RS)
            CloseQuietly(DBS)
            CloseQuietly(DBO)
            Return "!" & ex.Message
        End Try
    End Function


    ''' <summary>
    ''' Runs a query and returns it in the "~_"/"~|" text format. The SQL Server Compact path is
    ''' used when the ini file starts with "C", and the Jet OLE DB path otherwise.
    ''' </summary>
    <WebMethod()> _
   Public Function GetCDX(ByVal SrchSQL As String, ByVal CountSQL As String, ByVal DBLocation As String, ByVal db As String) As String
        If getServer() = "C" Then
            GetCDX = GetSQLDX(SrchSQL, CountSQL, DBLocation, db)
        Else
            GetCDX = GetOLEDX(SrchSQL, CountSQL, DBLocation, db)
        End If
        Exit Function
    End Function

    ''' <summary>
    ''' Jet implementation of GetCDX. The first row holds the count followed by the column names.
    ''' Each later row repeats that count in slot 0, because rowDXtemp(0) is never reset, and then
    ''' holds the row's values. Fields are joined by "~_" and rows by "~|". For 3 rows of Part and
    ''' Desc with no CountSQL, the reply starts "3~_Part~_Desc~|3~_".
    ''' </summary>
    Private Function GetOLEDX(ByVal SrchSQL As String, ByVal CountSQL As String, ByVal DBLocation As String, ByVal db As String) As String
        Dim ds As New DataSet
        Dim dataDXsrv, srchstr As String
        Dim i, j, nocols, norows, noRec As Integer
        Dim CnStr As String
        Dim CN As OleDbConnection
        Dim qAdapter As OleDbDataAdapter
        Dim rowDXtemp(), rowDXsrv() As String

        Dim dsCount As DataSet

        Dim adpCount As OleDbDataAdapter

        Try
            Dim oCmd As New OleDbCommand

            If Left(DBLocation, 2) = "./" Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If

            ' Here an empty location means the base directory. That path contains backslashes, so
            ' the dotted-path conversion below leaves it unchanged.
            If DBLocation = "" Then DBLocation = AppDomain.CurrentDomain.BaseDirectory

            If InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" + DBLocation
                For j = 1 To Len(DBLocation)
                    If Mid(DBLocation, j, 1) = "." Then
                        Mid(DBLocation, j, 1) = "\"
                    End If
                Next
            End If


            ' The caller sends "^" in place of "&" in the file name and query, and "`" in place of
            ' "<" in the query. These loops restore the original characters before use.
            For j = 1 To Len(db)
                If Mid(db, j, 1) = "^" Then Mid(db, j, 1) = "&"
            Next

            For j = 1 To Len(SrchSQL)
                If Mid(SrchSQL, j, 1) = "^" Then Mid(SrchSQL, j, 1) = "&"
                If Mid(SrchSQL, j, 1) = "`" Then Mid(SrchSQL, j, 1) = "<"
            Next

            If Right(DBLocation, 1) <> "\" Then DBLocation = DBLocation + "\"

            Dim csb As New DbConnectionStringBuilder()
            csb("Provider") = "Microsoft.JET.OLEDB.4.0"
            csb("Data Source") = DBLocation + db
            csb("Jet OLEDB:Database Password") = dbPwd
            ' Share Deny Write lets other readers open the file while writers are refused for the
            ' life of the connection.
            csb("Mode") = "Share Deny Write"
            CnStr = csb.ConnectionString

            CN = New OleDbConnection(CnStr)
            noRec = 0
            ' CountSQL must return the total in its first cell. A result with no rows makes
            ' Rows(0) throw, and the method returns the "!" error.
            If CountSQL > "" Then
                dsCount = New DataSet
                adpCount = New OleDbDataAdapter(CountSQL, CN)
                adpCount.Fill(dsCount, "tbl")
                noRec = dsCount.Tables(0).Rows(0)(0)
            End If

            srchstr = SrchSQL
            qAdapter = New OleDbDataAdapter(srchstr, CN)
            qAdapter.Fill(ds, "tbl")

            CN.Close()

            nocols = ds.Tables(0).Columns.Count
            norows = ds.Tables(0).Rows.Count

            ' ReDim x(n) gives n+1 slots. In rowDXtemp, slot 0 holds the count and slots 1 to
            ' nocols hold the columns. In rowDXsrv, slot 0 holds the header and slots 1 to norows
            ' hold the rows.
            ReDim rowDXtemp(nocols)
            ReDim rowDXsrv(norows)

            ' A positive CountSQL result wins over the fetched row count, so a query returning 20
            ' rows can still report a total of 500.
            If noRec > 0 Then
                rowDXtemp(0) = noRec
            Else
                rowDXtemp(0) = norows
            End If

            For i = 0 To nocols - 1
                rowDXtemp(i + 1) = ds.Tables(0).Columns(i).ColumnName
            Next
            rowDXsrv(0) = String.Join("~_", rowDXtemp)

            For j = 0 To norows - 1
                For i = 0 To nocols - 1
                    rowDXtemp(i + 1) = ds.Tables(0).Rows(j)(i) & ""
                    ' Values are rewritten only when they contain a special character. "_" becomes
                    ' "~", "|" becomes ":", a null character becomes a space and "^" becomes "&".
                    ' For example, "A_B|C" is sent as "A~B:C".
                    If InStr(rowDXtemp(i + 1), "_") > 0 Or InStr(rowDXtemp(i + 1), Chr(0)) > 0 Or InStr(rowDXtemp(i + 1), "|") > 0 Or InStr(rowDXtemp(i + 1), "^") > 0 Then
                        For k = 1 To Len(rowDXtemp(i + 1))
                            If Mid(rowDXtemp(i + 1), k, 1) = "_" Then Mid(rowDXtemp(i + 1), k, 1) = "~"
                            If Mid(rowDXtemp(i + 1), k, 1) = "|" Then Mid(rowDXtemp(i + 1), k, 1) = ":"
                            If Mid(rowDXtemp(i + 1), k, 1) = Chr(0) Then Mid(rowDXtemp(i + 1), k, 1) = " "
                            If Mid(rowDXtemp(i + 1), k, 1) = "^" Then Mid(rowDXtemp(i + 1), k, 1) = "&"
                        Next
                    End If
                Next
                rowDXsrv(j + 1) = String.Join("~_", rowDXtemp)
            Next j
            dataDXsrv = String.Join("~|", rowDXsrv)
            Return dataDXsrv

        Catch ex As Exception
            Return "!" & ex.Message
        End Try

    End Function

    ''' <summary>
    ''' SQL Server Compact version of GetOLEDX, building the same reply from a .sdf file. The
    ''' AppDomain flag must be set before the connection opens for SQL Server Compact to run under
    ''' ASP.NET.
    ''' </summary>
    Private Function GetSQLDX(ByVal SrchSQL As String, ByVal CountSQL As String, ByVal DBLocation As String, ByVal db As String) As String
        Dim sname As String
        AppDomain.CurrentDomain.SetData("SQLServerCompactEditionUnderWebHosting", True)

        If db = "" Then db = "velvatix.sdf"
        ' Path resolution works as follows. An empty location uses App_Data under the base
        ' directory, and "." uses the base directory itself. A name without a backslash becomes a
        ' folder at the root of the base directory's drive, i.e. its first three characters such
        ' as "C:\". Anything else is used as given.
        If DBLocation = "" Then
            sname = AppDomain.CurrentDomain.BaseDirectory & "App_Data\" & db
        Else
            If DBLocation = "." Then
                sname = AppDomain.CurrentDomain.BaseDirectory & db
            Else
                If InStr(DBLocation, "\") = 0 Then
                    sname = Mid(AppDomain.CurrentDomain.BaseDirectory, 1, 3) & DBLocation & "\" & db
                Else
                    sname = DBLocation & "\" & db
                End If
            End If
        End If

        ' Lowercasing lets an Access name such as "Velvatix.MDB" map to "velvatix.sdf".
        sname = LCase(sname)
        sname = sname.Replace(".mdb", ".sdf")
        ' The whole query, literals included, is lowercased so the checks below match any case.
        ' Access "*" wildcards next to a quote become "%", so "like '*bolt*'" becomes "like
        ' '%bolt%'".
        SrchSQL = LCase(SrchSQL)
        If InStr(SrchSQL, "like") > 0 Then
            SrchSQL = SrchSQL.Replace("'*", "'%")
            SrchSQL = SrchSQL.Replace("*'", "%'")
        End If

        ' The TOP count is wrapped in parentheses. For "select top 10 part from product", a1 is
        ' "select top ", a3 is "10" and a2 is "part from product", giving "select top (10) part
        ' from product".
        If InStr(SrchSQL, "select top ") > 0 And InStr(SrchSQL, "top (") = 0 Then
            Dim a1, a2, a3 As String
            Dim a4 As Integer
            a4 = InStr(SrchSQL, "select top ") + 7
            a1 = Mid(SrchSQL, 1, a4 + 3)
            a2 = Trim(Mid(SrchSQL, a4 + 3, Len(SrchSQL)))
            a4 = InStr(a2, " ")
            a3 = Trim(Mid(a2, 1, a4))
            a2 = Trim(Mid(a2, a4 + 1, Len(SrchSQL)))
            SrchSQL = a1 & "(" & a3 & ") " & a2
        End If

        Dim CnStr As String = "Data Source='" & sname & "'; LCID=1033; "
        Dim CN As New SqlCeConnection(CnStr)

        Dim ds As New DataSet
        Dim sCount As Integer
        Try

            sCount = 0
            If CN.State = ConnectionState.Closed Then CN.Open()

            If CountSQL > "" Then
                Dim cmd As New SqlCeCommand(CountSQL, CN)
                Dim qa As New SqlCeDataAdapter(cmd)
                qa.Fill(ds, "RefParts")
                sCount = ds.Tables(0).Rows(0)(0)
                ' Clear empties the count rows but keeps the RefParts table, which the main query
                ' then fills.
                ds.Clear()
            End If

            Dim cmd2 As New SqlCeCommand(SrchSQL, CN)
            Dim qa2 As New SqlCeDataAdapter(cmd2)
            qa2.Fill(ds, "RefParts")

            Dim nocols, norows As Integer
            Dim i, j As Integer
            Dim dataDXsrv As String
            Dim rowDXtemp(), rowDXsrv() As String

            nocols = ds.Tables(0).Columns.Count
            norows = ds.Tables(0).Rows.Count

            ReDim rowDXtemp(nocols)
            ReDim rowDXsrv(norows)
            If sCount > 0 Then
                rowDXtemp(0) = sCount
            Else
                rowDXtemp(0) = norows
            End If

            For i = 0 To nocols - 1
                rowDXtemp(i + 1) = ds.Tables(0).Columns(i).ColumnName
            Next
            rowDXsrv(0) = String.Join("~_", rowDXtemp)

            For j = 0 To norows - 1
                For i = 0 To nocols - 1
                    rowDXtemp(i + 1) = ds.Tables(0).Rows(j)(i) & ""
                    If InStr(rowDXtemp(i + 1), "_") > 0 Or InStr(rowDXtemp(i + 1), Chr(0)) > 0 Or InStr(rowDXtemp(i + 1), "|") > 0 Or InStr(rowDXtemp(i + 1), "^") > 0 Then
                        For k = 1 To Len(rowDXtemp(i + 1))
                            If Mid(rowDXtemp(i + 1), k, 1) = "_" Then Mid(rowDXtemp(i + 1), k, 1) = "~"
                            If Mid(rowDXtemp(i + 1), k, 1) = "|" Then Mid(rowDXtemp(i + 1), k, 1) = ":"
                            If Mid(rowDXtemp(i + 1), k, 1) = Chr(0) Then Mid(rowDXtemp(i + 1), k, 1) = " "
                            If Mid(rowDXtemp(i + 1), k, 1) = "^" Then Mid(rowDXtemp(i + 1), k, 1) = "&"
                        Next
                    End If
                Next
                rowDXsrv(j + 1) = String.Join("~_", rowDXtemp)
            Next j
            dataDXsrv = String.Join("~|", rowDXsrv)

            If CN.State = ConnectionState.Open Then CN.Close()
            Return dataDXsrv

        Catch ex As Exception
            If CN.State = ConnectionState.Open Then CN.Close()
            Return "!" & ex.Message
        End Try

    End Function

End Class
