Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Web
Imports System.Xml.Serialization
Imports System.Data
Imports Microsoft.VisualBasic
Imports DAO

Partial Public Class Online
    Inherits System.Web.Services.WebService

#Region " Special web services "
    <WebMethod()> _
    Public Function GetDSX(ByVal SrchSQL As String, ByVal DBLocation As String, ByVal db As String) As Object

        Dim DX As New DBEngineClass
        Dim strData As String = ""

        ' An empty query falls back to a fixed customer listing read from velvatix.mdb in
        ' c:\pbsvb, which overrides whatever location and file name were passed.
        If SrchSQL = "" Then
            SrchSQL = "Select top 500 CustCode,Name,Address1,Address2 from Customer Order By CustCode"
            DBLocation = "c:\pbsvb"
            db = "velvatix.mdb"
        End If
        Dim VELVATIX As Database = Nothing
        Dim rset As Recordset = Nothing
        Try
            ' DBLocation is normalised in steps. "." means the application base directory.
            ' "./sub/dir" is rebuilt under the base directory with forward slashes turned into
            ' backslashes. A bare name with no backslash uses dots as separators, so "pbs.data"
            ' becomes "pbs\data" and "data" becomes "\data". An empty location falls back to
            ' c:\pbsvb. A trailing backslash is then ensured so the file name can be appended
            ' directly.
            If DBLocation = "." Then DBLocation = AppDomain.CurrentDomain.BaseDirectory
            If Left(DBLocation, 2) = "./" Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
                DBLocation = DBLocation.Replace(".", "\")
            End If
            If DBLocation = "" Then DBLocation = "c:\pbsvb"
            If Not Right(DBLocation, 1) = "\" Then DBLocation = DBLocation & "\"
            ' Callers send "^" and "`" in place of "&" and "<", and these are restored before the
            ' query runs.
            SrchSQL = SrchSQL.Replace("^", "&")
            SrchSQL = SrchSQL.Replace("`", "<")
            VELVATIX = DX.OpenDatabase(DBLocation & db, False, True, ";pwd=" & dbPwd)
            Dim RecCount As Long = 0
            Dim xsqlStart As Integer = InStr(LCase(SrchSQL), "from ")
            Dim xOrderByStart As Integer = InStr(LCase(SrchSQL), "order by")
            Dim SCsql As String

            ' The count query takes the text from "from " up to "order by", leaving out the space
            ' before "order by". In the default query "from " starts at 48 and "order by" at 62,
            ' so Mid takes 62-48-1 = 13 characters, "from Customer", which gives "Select Count (*)
            ' from Customer". A TOP clause sits before "from", so it is not carried into the
            ' count.
            If xOrderByStart > 0 Then
                SCsql = "Select Count (*) " & Mid(SrchSQL, xsqlStart, xOrderByStart - xsqlStart - 1)
            Else
                SCsql = "Select Count (*) " & Mid(SrchSQL, xsqlStart)
            End If
            rset = VELVATIX.OpenRecordset(SCsql)
            ' A count query yields one row whose first field is the total. When that total is
            ' zero, RecCount stays 0 and "!Not Found..." is returned.
            If rset.RecordCount > 0 Then
                RecCount = rset.Fields(0).Value
            End If
            If RecCount > 0 Then
                rset.Close()
                rset = VELVATIX.OpenRecordset(SrchSQL)
                ' DAO's RecordCount only reflects the rows visited so far. The cursor is therefore
                ' moved to the last row before RecordCount sizes the arrays, and then rewound.
                rset.MoveFirst()
                rset.MoveLast(0)
                If RecCount = 0 Then RecCount = rset.RecordCount
                rset.MoveFirst()
                Dim nFields As Integer = rset.Fields.Count
                Dim nRecs As Integer = rset.RecordCount
                ' sA has nFields+1 slots: slot 0 holds the leading label, count or row number, and
                ' each field has one slot. pA has nRecs+2 slots: the name line, the type line, and
                ' then one line per row starting at index 2.
                Dim sA(nFields) As String
                Dim pA(nRecs + 1) As String
                Dim i As Integer = 0
                Dim xfld As Field
                sA(i) = "RecordCount"
                For Each xfld In rset.Fields
                    i = i + 1
                    sA(i) = xfld.Name
                Next
                pA(0) = String.Join("~_", sA)
                i = 0
                sA(i) = Trim(Str(RecCount))
                For Each xfld In rset.Fields
                    i = i + 1
                    sA(i) = xfld.Type
                Next
                pA(1) = String.Join("~_", sA)
                Dim recNum As Integer = 0
                rset.MoveFirst()
                While Not rset.EOF
                    recNum = recNum + 1
                    i = 0
                    sA(i) = Trim(Str(recNum))
                    For Each xfld In rset.Fields
                        i = i + 1
                        ' Appending "" makes each value text before it is joined.
                        sA(i) = rset.Fields(xfld.Name).Value & ""
                    Next
                    pA(recNum + 1) = String.Join("~_", sA)
                    rset.MoveNext()
                End While
                strData = String.Join("~|", pA)
                ' Chr(0) characters in the joined text are replaced with spaces.
                strData = strData.Replace(Chr(0), " ")
            Else
                strData = "!Not Found..."
            End If
            rset.Close()
            VELVATIX.Close()
            Return strData
        Catch ex As Exception
            CloseQuietly(rset)
            CloseQuietly(VELVATIX)
            Dim msg As String = "!" & ex.Message
            Return msg
        End Try

    End Function
    <WebMethod()> _
    Public Function GetPDX(ByVal SrchSQL As String, ByVal DBLocation As String, ByVal db As String) As String

        Dim DX As New DBEngineClass
        Dim strData As String = ""
        Dim VELVATIX As Database = Nothing
        Dim rset As Recordset = Nothing

        Try

            If DBLocation = "." Then DBLocation = AppDomain.CurrentDomain.BaseDirectory
            If Left(DBLocation, 2) = "./" Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            ' Follows the same location rules as GetDSX. The loop uses the Mid statement to
            ' replace dots one character at a time, with the same result as a Replace call.
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
                For pos As Integer = 1 To Len(DBLocation)
                    If Mid(DBLocation, pos, 1) = "." Then Mid(DBLocation, pos, 1) = "\"
                Next
            End If
            If DBLocation = "" Then DBLocation = "c:\pbsvb"
            If Not Right(DBLocation, 1) = "\" Then DBLocation = DBLocation & "\"
            ' Restores "&" and "<" from the "^" and "`" substitutes, as GetDSX does.
            For pos As Integer = 1 To Len(SrchSQL)
                If Mid(SrchSQL, pos, 1) = "^" Then Mid(SrchSQL, pos, 1) = "&"
                If Mid(SrchSQL, pos, 1) = "`" Then Mid(SrchSQL, pos, 1) = "<"
            Next
            VELVATIX = DX.OpenDatabase(DBLocation & db, False, True, ";pwd=" & dbPwd)
            Dim xsqlStart As Integer = InStr(LCase(SrchSQL), "from ")
            Dim xOrderByStart As Integer = InStr(LCase(SrchSQL), "order by")
            Dim SCsql As String

            If xOrderByStart > 0 Then
                SCsql = "Select Count (*) " & Mid(SrchSQL, xsqlStart, xOrderByStart - xsqlStart - 1)
            Else
                SCsql = "Select Count (*) " & Mid(SrchSQL, xsqlStart)
            End If
            Dim rSetCnt As Recordset = VELVATIX.OpenRecordset(SCsql)
            Dim RecCount As String = 0
            If rSetCnt.RecordCount > 0 Then
                RecCount = rSetCnt.Fields(0).Value
            End If
            rSetCnt.Close()
            rset = VELVATIX.OpenRecordset(SrchSQL)
            ' MoveLast runs only when rows exist. On an empty recordset RecordCount stays 0 and
            ' the row loop below is skipped.
            If rset.RecordCount > 0 Then
                rset.MoveFirst()
                rset.MoveLast(0)
            End If
            Dim nFields As Integer = rset.Fields.Count
            Dim nRecs As Integer = rset.RecordCount
            ' sA gets nFields+2 slots so the optional PicYN column fits after the fields. When no
            ' PicYN column applies, the last slot stays Nothing, which String.Join writes as an
            ' empty field, so every line ends with a trailing "~_". pA has nRecs+1 slots, with the
            ' header at 0 and rows at 1 to nRecs.
            Dim sA(nFields + 1) As String
            Dim pA(nRecs) As String
            Dim i As Integer = 0
            Dim xfld As Field
            sA(i) = Trim(Str(RecCount))
            For Each xfld In rset.Fields
                i = i + 1
                sA(i) = xfld.Name
            Next
            Dim hasPic As Boolean = False
            Dim hasCustPic As Boolean = False
            ' Only the first field name is checked, ignoring case. It cannot match both "part" and
            ' "custcode", so at most one PicYN column is added.
            If LCase(sA(1)) = "part" Then
                i = i + 1
                sA(i) = "PicYN"
                hasPic = True
            End If
            If LCase(sA(1)) = "custcode" Then
                i = i + 1
                sA(i) = "PicYN"
                hasCustPic = True
            End If
            pA(0) = String.Join("~_", sA)
            Dim recNum As Integer = 0
            Dim xType As Integer
            If rset.RecordCount > 0 Then
                rset.MoveFirst()
                While Not rset.EOF
                    recNum = recNum + 1
                    i = 0
                    sA(i) = Trim(Str(recNum))
                    For Each xfld In rset.Fields
                        i = i + 1
                        xType = rset.Fields(xfld.Name).Type
                        ' Booleans are sent as "-1" or "0", matching the DAO true value.
                        If xType = DAO.DataTypeEnum.dbBoolean Then
                            If rset.Fields(xfld.Name).Value = True Or rset.Fields(xfld.Name).Value = -1 Then
                                sA(i) = "-1"
                            Else
                                sA(i) = "0"
                            End If
                        Else
                            ' Dates are sent as text with a two-digit day, month and year. Values
                            ' that are not valid dates are sent as empty text.
                            If xType = DAO.DataTypeEnum.dbDate Then
                                If IsDate(rset.Fields(xfld.Name).Value) Then
                                    sA(i) = Format(rset.Fields(xfld.Name).Value, "dd/MM/yy")
                                Else
                                    sA(i) = ""
                                End If
                            Else
                                ' In DAO's type enumeration, the codes strictly between dbByte and
                                ' dbDate are Integer, Long, Currency, Single and Double. Their
                                ' text is trimmed, and anything Val reads as zero is sent as "0",
                                ' including an empty or non-numeric value. dbByte itself falls
                                ' through to the text branch.
                                If xType > DAO.DataTypeEnum.dbByte And xType < DAO.DataTypeEnum.dbDate Then
                                    sA(i) = Trim(rset.Fields(xfld.Name).Value & "")
                                    If Val(rset.Fields(xfld.Name).Value & "") = 0 Then
                                        sA(i) = "0"
                                    End If
                                Else
                                    sA(i) = Trim(rset.Fields(xfld.Name).Value & "")
                                    ' Other values are sent as trimmed text with "_" turned into
                                    ' "-", "|" into ":" and Chr(0) into a space. This keeps values
                                    ' from containing the "~_" or "~|" separators, so "A_B|C" is
                                    ' sent as "A-B:C".
                                    If InStr(sA(i), "_") > 0 Or InStr(sA(i), Chr(0)) > 0 Or InStr(sA(i), "|") > 0 Then
                                        For j As Integer = 1 To Len(sA(i))
                                            If Mid(sA(i), j, 1) = "_" Then Mid(sA(i), j, 1) = "-"
                                            If Mid(sA(i), j, 1) = "|" Then Mid(sA(i), j, 1) = ":"
                                            If Mid(sA(i), j, 1) = Chr(0) Then Mid(sA(i), j, 1) = " "
                                        Next
                                    End If
                                End If
                            End If
                        End If
                    Next
                    If hasPic Then
                        i = i + 1
                        ' PicYN is "Y" when a jpg named after the trimmed Part value exists in the
                        ' pics folder under the base directory. Dir returns an empty string when
                        ' no file matches.
                        If Dir(AppDomain.CurrentDomain.BaseDirectory & "\pics\" & Trim(rset.Fields("Part").Value) & ".jpg") > "" Then
                            sA(i) = "Y"
                        Else
                            sA(i) = "N"
                        End If
                    End If
                    If hasCustPic Then
                        i = i + 1
                        ' Applies the same check for customer pictures, keyed on the trimmed
                        ' CustCode value.
                        If Dir(AppDomain.CurrentDomain.BaseDirectory & "\pics\" & Trim(rset.Fields("CustCode").Value) & ".jpg") > "" Then
                            sA(i) = "Y"
                        Else
                            sA(i) = "N"
                        End If
                    End If
                    pA(recNum) = String.Join("~_", sA)
                    rset.MoveNext()
                End While
                strData = String.Join("~|", pA)
            End If
            rset.Close()
            VELVATIX.Close()
            Return strData
        Catch ex As Exception
            CloseQuietly(rset)
            CloseQuietly(VELVATIX)
            Dim msg As String = "!" & ex.Message
            Return msg
        End Try

    End Function


#End Region
    ''' <summary>
    ''' Returns a query result as a DataSet instead of a delimited string. It opens VELVATIX.Mdb and
    ''' PBO.Mdb from the same folder and reads the company name from the Info table. It then runs
    ''' SrchSQL against PBO.Mdb when PBO is non-zero, or against VELVATIX.Mdb when it is zero. Up to
    ''' SearchRecords rows are copied into a table named SrchTbl, with the company name added to
    ''' each row in a CoName column.
    ''' </summary>
    <WebMethod()> _
    Public Function GetVELVATIXData(ByVal SrchSQL As String, ByVal SrchTbl As String, ByVal DBLocation As String, ByVal PBO As Integer, ByVal SearchRecords As Integer) As DataSet
        Dim DX As New DBEngineClass
        Dim DS As New DataSet
        Dim dsName As String
        Dim tbl As New DataTable("ServerMessage")
        Dim ServerMessage As New DataColumn("Success", GetType(System.Boolean))
        Dim ServerNote As New DataColumn("Note", GetType(System.String))
        Dim ServerSQL As New DataColumn("SQL", GetType(System.String))
        Dim ServerRecordCount As New DataColumn("Records", GetType(System.Int32))
        Dim Company As String
        Dim X As Integer
        Dim Rec As Recordset = Nothing
        Dim VELVATIX As Database = Nothing
        Dim PBO_CX As Database = Nothing
        Try
            If Left(DBLocation, 2) = "./" Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
                For i1 As Integer = 1 To Len(DBLocation)
                    If Mid(DBLocation, i1, 1) = "." Then Mid(DBLocation, i1, 1) = "\"
                Next
            End If
            ' No trailing backslash is added here, because the database file names appended below
            ' begin with one.
            If DBLocation = "" Then DBLocation = "c:\pbsvb"
            Company = ""
            VELVATIX = DX.OpenDatabase(DBLocation & "\VELVATIX.Mdb", False, True, ";pwd=" & dbPwd)
            PBO_CX = DX.OpenDatabase(DBLocation & "\PBO.Mdb", False, True, ";pwd=" & dbPwd)

            'get company name
            Rec = VELVATIX.OpenRecordset("Select Name from Info")
            ' Company stays empty if Info has no rows, and only the first row's Name is used.
            If Rec.RecordCount > 0 Then
                Rec.MoveFirst()
                Company = Rec.Fields("Name").Value & ""
            End If
            Rec.Close()
            If PBO = 0 Then
                Rec = VELVATIX.OpenRecordset(SrchSQL)
            Else
                Rec = PBO_CX.OpenRecordset(SrchSQL)
            End If
            ' Moving to the last row fills RecordCount, which is used in the DataSet name, so 42
            ' rows give "dsVELVATIX42".
            If Rec.RecordCount > 0 Then
                Rec.MoveLast(0)
                Rec.MoveFirst()
            End If
            'start a dataset 
            dsName = "dsVELVATIX" + Rec.RecordCount.ToString()
            DS = New DataSet(dsName)
            'create the request DataTable
            Dim T As New DataTable(SrchTbl)
            Dim fld As Field
            Dim FldName As String
            Dim tpe As Integer
            Dim FldDataCol As DataColumn
            ' Column types follow the DAO field type. Date maps to DateTime, and Long, Currency,
            ' Single and Double map to Double. Boolean maps to Boolean, and every other type,
            ' including Integer and Byte, stays String.
            For Each fld In Rec.Fields
                tpe = fld.Type
                FldName = fld.Name
                FldDataCol = New DataColumn(FldName)
                FldDataCol.DataType = Type.GetType("System.String")
                If Rec.Fields.Item(FldName).Type = DAO.DataTypeEnum.dbDate Then
                    FldDataCol.DataType = Type.GetType("System.DateTime")
                Else
                    If Rec.Fields.Item(FldName).Type = DAO.DataTypeEnum.dbLong Or Rec.Fields.Item(FldName).Type = DAO.DataTypeEnum.dbCurrency Or Rec.Fields.Item(FldName).Type = DAO.DataTypeEnum.dbSingle Or Rec.Fields.Item(FldName).Type = DAO.DataTypeEnum.dbDouble Then
                        FldDataCol.DataType = Type.GetType("System.Double")
                    Else
                        If Rec.Fields.Item(FldName).Type = DAO.DataTypeEnum.dbBoolean Then
                            FldDataCol.DataType = Type.GetType("System.Boolean")
                        End If
                    End If
                End If
                FldDataCol.ColumnName = FldName
                T.Columns.Add(FldDataCol)
            Next
            T.Columns.Add("CoName", Type.GetType("System.String"))
            'load the table
            DS.Tables.Add(T)
            Dim TRow As DataRow
            'now we iterate the recordset and add to the table
            X = 0
            If Rec.RecordCount > 0 Then
                Rec.MoveFirst()
                While Not Rec.EOF
                    X = X + 1
                    ' X is counted before the check, so SearchRecords = 10 copies rows 1 to 10 and
                    ' stops on the 11th. A limit of zero or less copies no rows.
                    If X > SearchRecords Then
                        Exit While
                    End If
                    TRow = T.NewRow
                    For Each fld In Rec.Fields
                        FldName = fld.Name
                        TRow(FldName) = Rec.Fields.Item(FldName).Value
                    Next
                    TRow("CoName") = CStr(Company)
                    T.Rows.Add(TRow)
                    Rec.MoveNext()
                End While
            End If
            Rec.Close()
            VELVATIX.Close()
            PBO_CX.Close()
            Return DS
        Catch ex As Exception
            ' Errors are reported inside the result. A ServerMessage table is added to DS with
            ' Success False, the exception text, the query and a record count of 0. If the failure
            ' comes after DS was replaced by the named DataSet, that table sits beside whatever
            ' request table had already been added.
            Dim msg As String = ex.Message
            CloseQuietly(Rec)
            CloseQuietly(VELVATIX)
            CloseQuietly(PBO_CX)
            tbl.Columns.AddRange(New DataColumn() {ServerMessage, ServerNote, ServerSQL, ServerRecordCount})
            tbl.Rows.Add(False, msg, SrchSQL, 0)
            DS.Tables.Add(tbl)
            Return DS
        End Try
    End Function

End Class
