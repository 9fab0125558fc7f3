Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.IO
Imports System.Data.OleDb
Imports System.Data.SqlServerCe
Imports System.Web

<System.Web.Services.WebService(Namespace:="http://tempuri.org/")> _
<System.Web.Services.WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)> _
<ToolboxItem(False)> _
Partial Public Class CentralService
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Reads data from VELVATIX.Mdb and returns it as DataSet XML: the company name from Info, then
    ''' at most intMax rows of strSQL, each row tagged with that name. Any exception is turned into
    ''' a string that starts with "!" followed by the message, so callers tell failure from success
    ''' by the first character.
    ''' </summary>
    <WebMethod()> _
    Public Function CheckVELVATIXData(ByVal DBLocation As String) As String
        Dim x As New System.Data.DataSet
        Dim col1 As System.Data.DataColumn
        Dim col2 As System.Data.DataColumn
        Dim col3 As System.Data.DataColumn
        Dim col4 As System.Data.DataColumn
        Dim DB As DAO.DBEngine = New DAO.DBEngineClass
        Dim XML As String
        Dim VELVATIX, PBO As DAO.Database
        Dim PBORst As DAO.Recordset
        Dim a As Integer
        Dim CoName As String
        Dim Lp As Integer
        Dim dtTab As System.Data.DataTable
        Dim dr As System.Data.DataRow
        Dim i As Integer
        Dim intDBNo As Integer
        Dim strSQL As String
        Dim strTable As String
        Dim intMax As Integer
        Dim myDBField As DAO.Field
        Dim dtCol As DataColumn


        Dim dtsrc As New System.Data.DataTable("ServerMessage") ' holds information on what server is talking to palm
        col4 = New DataColumn("Success", GetType(System.Boolean))
        col1 = New DataColumn("Note", GetType(System.String))
        col3 = New DataColumn("SQL", GetType(System.String))
        col2 = New DataColumn("Records", GetType(System.Int32))

        ' The query, target table name and row cap are fixed here. Because intDBNo is 0, the query
        ' is run against VELVATIX rather than PBO.
        strSQL = "Select Part from Product"
        strTable = "Product"
        intDBNo = 0
        intMax = 10
        Try
            ' A non-empty location with no backslash is read as a dotted folder name. Without a
            ' dot it gets a leading "\". Otherwise every dot becomes a backslash, so "data.shop"
            ' becomes "data\shop" and "shop" becomes "\shop".
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then
                    DBLocation = "\" & DBLocation
                End If
                For Lp = 1 To Len(DBLocation)
                    If Mid(DBLocation, Lp, 1) = "." Then
                        Mid(DBLocation, Lp, 1) = "\"
                    End If
                Next
            End If

            ' An empty location falls back to a fixed default folder. A value that already
            ' contains a backslash is used unchanged.
            If DBLocation = "" Then DBLocation = "c:\pbsvb"
            CoName = ""
            ' The third OpenDatabase argument opens both files read-only. Both must exist in the
            ' same folder, or the catch block returns the error.
            VELVATIX = DB.OpenDatabase(DBLocation & "\VELVATIX.Mdb", , True)
            PBO = DB.OpenDatabase(DBLocation & "\PBO.Mdb", , True)
            PBORst = VELVATIX.OpenRecordset("Select Name from Info")
            ' Only the first Info row is used. Appending "" makes CoName a string even when the
            ' field holds no value.
            If PBORst.RecordCount > 0 Then
                PBORst.MoveFirst()
                CoName = PBORst.Fields.Item("Name").Value & ""
            End If
            PBORst.Close()

            If intDBNo = 0 Then

                PBORst = VELVATIX.OpenRecordset(strSQL)
            Else
                PBORst = PBO.OpenRecordset(strSQL)
            End If
            ' DAO only counts records it has visited, so moving to the last record and back makes
            ' RecordCount the full total before it is used below.
            If PBORst.RecordCount > 0 Then
                PBORst.MoveLast()
                PBORst.MoveFirst()
            End If


            ' The DataSet name carries the full record count, so 25 products give "dsVELVATIX25"
            ' even though only 10 rows are copied.
            XML = "dsVELVATIX" & PBORst.RecordCount.ToString
            x = New System.Data.DataSet(XML)
            dtTab = New System.Data.DataTable(strTable)
            'define data table types
            For Each myDBField In PBORst.Fields
                Dim myDBFieldType As Integer
                Dim myDBFieldName As String

                myDBFieldType = myDBField.Type
                myDBFieldName = myDBField.Name
                dtCol = New DataColumn(myDBFieldName)
                dtCol.DataType = System.Type.GetType("System.String")
                If PBORst.Fields(myDBFieldName).Type = DAO.DataTypeEnum.dbDate Then dtCol.DataType = System.Type.GetType("System.DateTime")
                If PBORst.Fields(myDBFieldName).Type = DAO.DataTypeEnum.dbLong Or PBORst.Fields(myDBFieldName).Type = DAO.DataTypeEnum.dbCurrency Or PBORst.Fields(myDBFieldName).Type = DAO.DataTypeEnum.dbSingle Or PBORst.Fields(myDBFieldName).Type = DAO.DataTypeEnum.dbDouble Then dtCol.DataType = System.Type.GetType("System.Double")
                If PBORst.Fields(myDBFieldName).Type = DAO.DataTypeEnum.dbBoolean Then dtCol.DataType = System.Type.GetType("System.Boolean")
                dtCol.ColumnName = myDBFieldName
                dtTab.Columns.Add(dtCol)
            Next


            ' CoName is appended after the source fields, so it is the last column of every row.
            dtTab.Columns.Add("CoName", System.Type.GetType("System.String"))
            x.Tables.Add(dtTab)

            ' a counts rows before copying. When it reaches intMax + 1 the loop stops, so 25
            ' source records yield 10 rows and 3 records yield 3.
            a = 0
            If PBORst.RecordCount > 0 Then
                PBORst.MoveFirst()
                While Not PBORst.EOF
                    a = a + 1
                    If a > intMax Then
                        Exit While
                    Else
                        dr = dtTab.NewRow()
                        For Each myDBField In PBORst.Fields
                            Dim myDBFieldName As String
                            myDBFieldName = myDBField.Name
                            dr(myDBFieldName) = PBORst.Fields(myDBFieldName).Value
                        Next
                        dr("CoName") = CoName
                        dtTab.Rows.Add(dr)
                        PBORst.MoveNext()
                    End If
                End While
            Else

            End If


            ' On success all three DAO objects are closed before the XML is built.
            PBORst.Close()
            VELVATIX.Close()
            PBO.Close()

            CheckVELVATIXData = x.GetXml
        Catch ex As Exception
            ' The failure can happen at any step, so some of these may still be Nothing or already
            ' closed. CloseQuietly swallows that, keeping the original message for the reply.
            CloseQuietly(PBORst)
            CloseQuietly(VELVATIX)
            CloseQuietly(PBO)

            CheckVELVATIXData = "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Runs SrchSQL against the Jet file db through OLE DB and returns plain text. Lines are split
    ''' by "|" and fields by "_". The first line is the count followed by the column names; each
    ''' later line is one data row.
    ''' </summary>
    <WebMethod()> _
    Public Function GetCDX(ByVal SrchSQL As String, ByVal CountSQL As String, ByVal DBLocation As String, ByVal db As String) As String
        Dim x As System.Data.DataSet = New System.Data.DataSet
        Dim Retx, SQL As String
        Dim Lp, Cols, Rows, Rw As Integer
        Dim da As OleDbCommand = New OleDbCommand
        Dim cols2 As Integer
        Dim CnStr, e As String
        Dim dap As OleDbDataAdapter
        Dim FldArr(), ColArr() As String
        Dim RecCt As Integer

        Dim dapx As OleDbDataAdapter
        Dim dx As DataSet

        Try
            ' A "./" prefix is resolved against the application's base directory, and forward
            ' slashes become backslashes. For example, "./data/cat" becomes the base directory
            ' followed by "data\cat".
            If Left(DBLocation, 2) = "./" Then
                DBLocation = System.AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                For Lp = 1 To Len(DBLocation)
                    If Mid(DBLocation, Lp, 1) = "/" Then
                        Mid(DBLocation, Lp, 1) = "\"
                    End If
                Next
            End If

            ' The base directory always contains a backslash, so this default skips the
            ' dotted-name conversion below.
            If DBLocation = "" Then DBLocation = System.AppDomain.CurrentDomain.BaseDirectory

            If InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then
                    DBLocation = "\" & DBLocation
                End If
                For Lp = 1 To Len(DBLocation)
                    If Mid(DBLocation, Lp, 1) = "." Then
                        Mid(DBLocation, Lp, 1) = "\"
                    End If
                Next
            End If
            ' Incoming text is decoded before use. Each "^" becomes "&" in db and SrchSQL, and
            ' each "`" becomes "<" in SrchSQL.
            For Lp = 1 To Len(db)
                If Mid(db, Lp, 1) = "^" Then Mid(db, Lp, 1) = "&"
            Next
            For Lp = 1 To Len(SrchSQL)
                If Mid(SrchSQL, Lp, 1) = "^" Then Mid(SrchSQL, Lp, 1) = "&"
                If Mid(SrchSQL, Lp, 1) = "`" Then Mid(SrchSQL, Lp, 1) = "<"
            Next

            ' A trailing backslash is ensured so the file name can be appended directly.
            If Right(DBLocation, 1) <> "\" Then DBLocation = DBLocation & "\"

            ' The builder quotes the path if needed, so folder names with special characters still
            ' form a valid connection string.
            Dim csb As New System.Data.Common.DbConnectionStringBuilder()
            csb("Provider") = "Microsoft.JET.OLEDB.4.0"
            csb("Data Source") = DBLocation & db
            CnStr = csb.ConnectionString

            Dim cnx As OleDbConnection = New OleDbConnection(CnStr)

            RecCt = 0
            ' CountSQL is optional. When given, the first column of its first row is taken as the
            ' total, and that total replaces the fetched row count in the header.
            If CountSQL > "" Then
                dx = New DataSet
                dapx = New OleDbDataAdapter(CountSQL, cnx)
                dapx.Fill(dx, "tbl")
                RecCt = dx.Tables(0).Rows.Item(0).Item(0)
            End If


            SQL = SrchSQL
            dap = New OleDbDataAdapter(SQL, cnx)
            dap.Fill(x, "tbl")

            ' ReDim takes upper bounds, so FldArr has cols2 + 1 slots with slot 0 for the count.
            ' ColArr has Rows + 1 slots with slot 0 for the header.
            cols2 = x.Tables(0).Columns.Count
            Rows = x.Tables(0).Rows.Count
            ReDim FldArr(cols2)
            ReDim ColArr(Rows)
            If RecCt > 0 Then
                FldArr(0) = RecCt
            Else
                FldArr(0) = Rows
            End If
            ' With columns Part and Desc, 3 rows and no CountSQL, the header is "3_Part_Desc".
            For Lp = 0 To cols2 - 1
                FldArr(Lp + 1) = x.Tables(0).Columns.Item(Lp).ColumnName
            Next
            ColArr(0) = Join(FldArr, "_")

            ' FldArr is reused for every row and slot 0 is never overwritten. Each data line
            ' therefore also begins with the count, such as "3_A1_Widget".
            For Rw = 0 To Rows - 1
                For Lp = 0 To cols2 - 1
                    FldArr(Lp + 1) = x.Tables(0).Rows(Rw).Item(Lp) & ""
                    ' Values are escaped so they cannot break the format: "_" becomes "~", "|"
                    ' becomes ":", Chr(0) becomes a space and "^" becomes "&". The & "" above
                    ' turns empty database values into "".
                    If InStr(FldArr(Lp + 1), "_") > 0 Or InStr(FldArr(Lp + 1), Chr(0)) > 0 Or InStr(FldArr(Lp + 1), "|") > 0 Or InStr(FldArr(Lp + 1), "^") > 0 Then
                        For Cols = 1 To Len(FldArr(Lp + 1))
                            If Mid(FldArr(Lp + 1), Cols, 1) = "_" Then Mid(FldArr(Lp + 1), Cols, 1) = "~"
                            If Mid(FldArr(Lp + 1), Cols, 1) = "|" Then Mid(FldArr(Lp + 1), Cols, 1) = ":"
                            If Mid(FldArr(Lp + 1), Cols, 1) = Chr(0) Then Mid(FldArr(Lp + 1), Cols, 1) = " "
                            If Mid(FldArr(Lp + 1), Cols, 1) = "^" Then Mid(FldArr(Lp + 1), Cols, 1) = "&"
                        Next
                    End If
                Next

                ColArr(Rw + 1) = Join(FldArr, "_")
            Next
            Retx = Join(ColArr, "|")


            GetCDX = Retx
        Catch ex As Exception
            GetCDX = "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Lists the .mdb files in the folder, excluding icat.mdb. The reply starts with the line
    ''' "1_Catalog_Lines", followed by one "number_name_bytes" entry per file, with entries
    ''' separated by "|".
    ''' </summary>
    <WebMethod()> _
    Public Function GetCatalogListDX(ByVal DBLocation As String) As String
        Dim strName As String
        Dim i, c As Integer
        Dim s As String
        Dim fileArr() As FileInfo
        Dim fil As FileInfo
        Dim Lp As Integer
        Dim myDir As DirectoryInfo

        Try
            ' Path handling matches GetCDX: "./" is relative to the base directory, empty means
            ' the base directory, and dotted names become folders.
            If Left(DBLocation, 2) = "./" Then
                DBLocation = System.AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                For Lp = 1 To Len(DBLocation)
                    If Mid(DBLocation, Lp, 1) = "/" Then
                        Mid(DBLocation, Lp, 1) = "\"
                    End If
                Next
            End If

            If DBLocation = "" Then DBLocation = System.AppDomain.CurrentDomain.BaseDirectory
            If InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then
                    DBLocation = "\" & DBLocation
                End If
                For Lp = 1 To Len(DBLocation)
                    If Mid(DBLocation, Lp, 1) = "." Then
                        Mid(DBLocation, Lp, 1) = "\"
                    End If
                Next
            End If

            If Right(DBLocation, 1) <> "\" Then DBLocation = DBLocation & "\"
            strName = ""
            myDir = New DirectoryInfo(DBLocation)
            fileArr = myDir.GetFiles("*.mdb")
            s = ""
            i = 0
            s = "1_Catalog_Lines"
            For Each fil In fileArr
                strName = fil.Name
                ' The comparison is case-insensitive. c marks the first dot, so only the text
                ' before it is kept as the catalog name.
                If LCase(strName) <> "icat.mdb" Then
                    c = InStr(strName, ".")
                    ' s already holds the header line, so every entry is preceded by "|".
                    If s > "" Then s = s & "|"

                    ' The same separator escaping as GetCDX is applied. It never removes or adds
                    ' characters, so c still points at the first dot.
                    For Lp = 1 To Len(strName)
                        If Mid(strName, Lp, 1) = "_" Then Mid(strName, Lp, 1) = "~"
                        If Mid(strName, Lp, 1) = "|" Then Mid(strName, Lp, 1) = ":"
                        If Mid(strName, Lp, 1) = Chr(0) Then Mid(strName, Lp, 1) = " "
                    Next
                    ' i counts only listed files, and Trim strips the leading space that Str adds.
                    ' For example, "my_cat.v2.mdb" with 40960 bytes as the first file gives
                    ' "1_my~cat_40960".
                    i = i + 1
                    s = s & Trim(Str(i)) & "_" & Mid(strName, 1, c - 1) & "_" & fil.Length
                End If
            Next

            GetCatalogListDX = s
        Catch ex As Exception
            GetCatalogListDX = "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Describes the result columns of SrchSQL without returning data. It returns three
    ''' "|"-separated lines of field names, DAO type codes and field sizes, each line prefixed with
    ''' the row count.
    ''' </summary>
    <WebMethod()> _
    Public Function GetFieldsDX(ByVal SrchSQL As String, ByVal DBLocation As String, ByVal db As String) As String
        Dim DBEng As DAO.DBEngine = New DAO.DBEngineClass
        Dim RetStr = ""
        Dim PBOrst As DAO.Recordset
        Dim CntPos, CntStr, FromPos, OrderBypos, Lp, Lp2, FieldCnt, topval, cntord As Integer
        Dim SQL, CntSQL, cntord2 As String
        Dim a(), b(), c(), d() As String
        Dim myDBField As DAO.Field
        Dim nd As Integer
        Dim PBO As DAO.Database
        Dim zero As String
        Dim ex As Exception
        Dim Retx As String

        Try


            ' "." means the application base directory. Other values follow the same dotted-name
            ' and default rules as CheckVELVATIXData.
            If DBLocation = "." Then
                DBLocation = System.AppDomain.CurrentDomain.BaseDirectory
            End If
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then
                    DBLocation = "\" & DBLocation
                End If
                For Lp = 1 To Len(DBLocation)
                    If Mid(DBLocation, Lp, 1) = "." Then
                        Mid(DBLocation, Lp, 1) = "\"
                    End If
                Next
            End If

            If DBLocation = "" Then DBLocation = "c:\pbsvb"
            If Right(DBLocation, 1) <> "\" Then DBLocation = DBLocation & "\"

            For Lp = 1 To Len(SrchSQL)
                If Mid(SrchSQL, Lp, 1) = "^" Then Mid(SrchSQL, Lp, 1) = "&"
                If Mid(SrchSQL, Lp, 1) = "`" Then Mid(SrchSQL, Lp, 1) = "<"
            Next
            PBO = DBEng.OpenDatabase(DBLocation & db, , True)
            ' The count query is built from the text starting at "from " and ending before the
            ' space that precedes "order by". "Select Part from Product order by Part" becomes
            ' "Select Count (*) from Product". If the text has no "from ", FromPos is 0, Mid
            ' raises an error and the catch returns "!" plus the message.
            FromPos = InStr(LCase(SrchSQL), "from ")
            OrderBypos = InStr(LCase(SrchSQL), "order by")
            ' here we modify the sql to get the record count
            If OrderBypos > 0 Then
                CntSQL = "Select Count (*) " & Mid(SrchSQL, FromPos, OrderBypos - FromPos - 1)
            Else
                CntSQL = "Select Count (*) " & Mid(SrchSQL, FromPos)
            End If
            PBOrst = PBO.OpenRecordset(CntSQL)
            ' zero is a string holding the total. It stays "0" when the count query returns no
            ' row.
            zero = 0
            If PBOrst.RecordCount > 0 Then
                zero = PBOrst.Fields.Item(0).Value
            End If
            PBOrst.Close()

            PBOrst = PBO.OpenRecordset(SrchSQL)

            ' Moving to the last record makes the DAO count of the main query complete.
            If PBOrst.RecordCount > 0 Then
                PBOrst.MoveFirst()
                PBOrst.MoveLast()
            End If

            ' Each of a, b and c has one slot per field plus slot 0 for the count. d has four
            ' slots but only three are filled, so the joined result ends with a trailing "|".
            nd = PBOrst.Fields.Count
            topval = PBOrst.RecordCount
            ReDim a(nd)
            ReDim b(nd)
            ReDim c(nd)
            ReDim d(3)

            cntord = 0
            ' With a total of 42 and fields Part and Desc, the first line is "42_Part_Desc". The
            ' type and size lines follow the same form.
            a(cntord) = Trim(Str(zero))
            For Each myDBField In PBOrst.Fields
                cntord = cntord + 1
                a(cntord) = myDBField.Name
            Next
            d(0) = Join(a, "_")

            cntord = 0
            b(cntord) = Trim(Str(zero))
            For Each myDBField In PBOrst.Fields
                cntord = cntord + 1
                ' Trim turns the numeric DAO type code into its digits.
                b(cntord) = Trim(myDBField.Type)
            Next

            cntord = 0
            c(cntord) = Trim(Str(zero))
            d(1) = Join(b, "_")

            For Each myDBField In PBOrst.Fields
                cntord = cntord + 1
                c(cntord) = Trim(CStr(myDBField.Size))
            Next
            d(2) = Join(c, "_")

            RetStr = Join(d, "|")

            PBOrst.Close()
            PBO.Close()
            GetFieldsDX = RetStr
        Catch ex
            ' PBOrst or PBO may be Nothing if the failure came early. CloseQuietly ignores that so
            ' the returned message is the original error.
            CloseQuietly(PBOrst)
            CloseQuietly(PBO)
            Retx = "!" & ex.Message
            GetFieldsDX = Retx
        End Try

    End Function

    ''' <summary>
    ''' Closes a recordset if there is one, ignoring any error from Close so cleanup inside a catch
    ''' block cannot raise a second exception.
    ''' </summary>
    Private Sub CloseQuietly(ByVal rst As DAO.Recordset)
        Try
            If rst IsNot Nothing Then rst.Close()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Closes a database in the same way: Nothing is skipped and any error from Close is discarded.
    ''' </summary>
    Private Sub CloseQuietly(ByVal dbs As DAO.Database)
        Try
            If dbs IsNot Nothing Then dbs.Close()
        Catch
        End Try
    End Sub

End Class
