Imports System
Imports System.IO
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports Infragistics.WebUI.UltraWebGrid


Partial Public Class [Online]
    Inherits System.Web.Services.WebService


    ''' <summary>
    ''' GetLDX runs a query on the database file named by db and returns text lines joined by "~_"
    ''' and "~|". Field 0 holds the total count in the header and a row number in data lines. Values
    ''' are formatted by column type, and any InStkQty column is replaced by stock from the
    ''' consignment warehouse named in Info.
    ''' </summary>
    <WebMethod()> Public Function GetLDX(ByVal SrchSQL As String, ByVal DBLocation As String, ByVal db As String) As String
        '>> SrchSQL
        '>> dBLocation - location of general DATABASE
        '>> db - database to use
        Dim dbs As DAO.DBEngine = New DAO.DBEngine
        Dim tmpds As DAO.Database
        Dim CsgnRs As DAO.Recordset
        Dim CsgnWH As String
        Dim InfoRs As DAO.Recordset
        Dim cnt1 As DAO.Recordset
        Dim rslt As String
        Dim strfld As String()
        Dim rslts As String()
        Dim strSQL As String
        Dim fromidx, orderidx As Integer
        Dim cntVal As String
        Dim cnt As Integer
        Dim rcount As Integer
        Dim prt As DAO.Field
        Dim incnt As Integer
        Dim totrecs As Integer
        Dim instkqty As Single
        Dim part As String

        Try
            ' "." means the web application's own folder. That path already contains "\", so the
            ' dot conversion below leaves it unchanged.
            If DBLocation = "." Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory
            End If
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" + DBLocation
                DBLocation = DBLocation.Replace(".", "\")
            End If
            If DBLocation = "" Then DBLocation = "c:\pbsvb"
            ' db is appended directly to the folder, so a trailing "\" is added when it is
            ' missing.
            If Right(DBLocation, 1) <> "\" Then DBLocation = DBLocation + "\"
            ' Before the SQL is used, each "^" becomes "&" and each "`" becomes "<".
            SrchSQL = SrchSQL.Replace("^", "&")
            SrchSQL = SrchSQL.Replace("`", "<")
            tmpds = dbs.OpenDatabase(DBLocation + db, False, True, ";pwd=" + dbPwd)
            InfoRs = tmpds.OpenRecordset("Info")
            ' ProdCsgn is sought through its Part index with part and warehouse. It is only used
            ' for the InStkQty substitution below.
            csgnrs = tmpds.OpenRecordset("ProdCsgn")
            csgnrs.Index = "Part"
            ' The warehouse comes from the row Info opens on, and a null gives "".
            CsgnWH = Trim(InfoRs.Fields("CsgnWH").Value & "")
            ' The count query is always built here, the same way as in GetF11, so SrchSQL must
            ' contain "from " or Mid throws.
            fromidx = InStr(LCase(SrchSQL), "from ")
            orderidx = InStr(LCase(SrchSQL), "order by")
            If orderidx > 0 Then
                strSQL = "Select Count (*) " + Mid(SrchSQL, fromidx, orderidx - fromidx - 1)
            Else
                strSQL = "Select Count (*) " + Mid(SrchSQL, fromidx)
            End If
            cnt1 = tmpds.OpenRecordset(strSQL)
            cntVal = 0
            If cnt1.RecordCount > 0 Then cntVal = cnt1.Fields(0).Value
            cnt1.Close()
            ' InfoRs is closed and reused for the query result. CsgnWH was read first, so the Info
            ' row is no longer needed.
            InfoRs.Close()
            InfoRs = tmpds.OpenRecordset(SrchSQL)
            ' Moving to the last row makes RecordCount the full row count, which sizes rslts with
            ' slot 0 for the header.
            If InfoRs.RecordCount > 0 Then
                InfoRs.MoveFirst()
                InfoRs.MoveLast()
            End If
            cnt = InfoRs.Fields.Count
            totrecs = InfoRs.RecordCount
            ' strfld has cnt + 1 slots. Slot 0 holds the count or the row number, and slots 1 to
            ' cnt hold the columns in recordset order.
            ReDim strfld(cnt)
            ReDim rslts(totrecs)
            incnt = 0
            strfld(incnt) = Trim(Str(cntVal))
            For Each prt In InfoRs.Fields
                incnt = incnt + 1
                strfld(incnt) = prt.Name
            Next
            ' For example, a count of 2 over columns Part and Desc gives the header
            ' "2~_Part~_Desc".
            rslts(0) = String.Join("~_", strfld)
            rcount = 0
            If InfoRs.RecordCount > 0 Then
                InfoRs.MoveFirst()
                While InfoRs.EOF = False
                    rcount = rcount + 1
                    incnt = 0
                    ' Row numbers start at 1 and match each line's index in rslts.
                    strfld(incnt) = Trim(Str(rcount))
                    For Each prt In InfoRs.Fields
                        incnt = incnt + 1
                        ' Values that are null, blank, or begin with Chr(0) become a single space,
                        ' so no text field is sent empty.
                        If InfoRs.Fields(prt.Name).Value Is System.DBNull.Value Then
                            strfld(incnt) = " "
                        Else
                            strfld(incnt) = Trim(InfoRs.Fields(prt.Name).Value & "")
                            If Trim(InfoRs.Fields(prt.Name).Value & "") = "" Or Asc(InfoRs.Fields(prt.Name).Value & " ") = 0 Then
                                strfld(incnt) = " "
                            End If
                        End If
                        ' The column type then overrides the text. Dates become dd/MM/yyyy, or a
                        ' space if the value is not a valid date. Double and Long are rounded to
                        ' whole numbers, so 12.6 gives "13". Single and Currency show two
                        ' decimals, so 3.5 gives "3.50". Nulls of these numeric types give "0" or
                        ' "0.00".
                        If InfoRs.Fields(prt.Name).Type = DAO.DataTypeEnum.dbDate Then
                            If IsDate(InfoRs.Fields(prt.Name).Value) Then
                                strfld(incnt) = Format(InfoRs.Fields(prt.Name).Value, "dd/MM/yyyy")
                            Else
                                strfld(incnt) = " "
                            End If
                        Else
                            If InfoRs.Fields(prt.Name).Type = DAO.DataTypeEnum.dbDouble Then
                                If InfoRs.Fields(prt.Name).Value Is System.DBNull.Value Then
                                    strfld(incnt) = "0"
                                Else
                                    strfld(incnt) = Format(Val(InfoRs.Fields(prt.Name).Value), "########0")
                                End If
                            Else
                                If InfoRs.Fields(prt.Name).Type = DAO.DataTypeEnum.dbSingle Then
                                    If InfoRs.Fields(prt.Name).Value Is System.DBNull.Value Then
                                        strfld(incnt) = "0.00"
                                    Else
                                        strfld(incnt) = Format(Val(InfoRs.Fields(prt.Name).Value), "#########.#0")
                                    End If
                                Else
                                    If InfoRs.Fields(prt.Name).Type = DAO.DataTypeEnum.dbLong Then
                                        If InfoRs.Fields(prt.Name).Value Is System.DBNull.Value Then
                                            strfld(incnt) = "0"
                                        Else
                                            strfld(incnt) = Format(Val(InfoRs.Fields(prt.Name).Value), "########0")
                                        End If
                                    Else
                                        If InfoRs.Fields(prt.Name).Type = DAO.DataTypeEnum.dbCurrency Then
                                            If InfoRs.Fields(prt.Name).Value Is System.DBNull.Value Then
                                                strfld(incnt) = "0.00"
                                            Else
                                                strfld(incnt) = Format(Val(InfoRs.Fields(prt.Name).Value), "#########.#0")
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                        ' A column named InStkQty, in any letter case, is replaced by
                        ' ProdCsgn.InStkqty for this row's Part at warehouse CsgnWH, or by 0 when
                        ' no such row exists. The query must therefore also return a Part column.
                        If LCase(prt.Name) = "instkqty" Then
                            part = Trim(InfoRs.Fields("Part").Value & "")
                            csgnrs.Seek("=", part, CsgnWH)
                            If csgnrs.NoMatch = False Then
                                instkqty = Val(csgnrs.Fields("InStkqty").Value & "")
                            Else
                                instkqty = 0
                            End If
                            strfld(incnt) = Format(instkqty, "########0")
                        End If
                        ' Chr(0) is replaced last, so even formatted or looked-up values never
                        ' carry it.
                        strfld(incnt) = strfld(incnt).Replace(Chr(0), " ")
                    Next
                    rslts(rcount) = String.Join("~_", strfld)
                    InfoRs.MoveNext()
                End While
                ' When the query returns no rows, rslt is never assigned and the method returns
                ' Nothing instead of a header.
                rslt = String.Join("~|", rslts)
            End If
            InfoRs.Close()
            csgnrs.Close()
            tmpds.Close()
            GetLDX = rslt
        Catch LDX_Error As Exception
            ' Every recordset and the database are passed to CloseQuietly, including objects that
            ' may not have been opened when the error happened.
            CloseQuietly(cnt1) : CloseQuietly(InfoRs) : CloseQuietly(CsgnRs) : CloseQuietly(tmpds)
            GetLDX = "!" & LDX_Error.Message
        End Try
    End Function
    ''' <summary>
    ''' UpdateCustomerOrderAsFile writes one order from the dataset to a pipe-delimited .soi file in
    ''' d:\expdata. The file holds a header line built from the first Pbstrans row, then one line
    ''' for each Stktrans line that is sent. It returns PackSlipNo on success, or "!" plus the
    ''' message.
    ''' </summary>
    Public Function UpdateCustomerOrderAsFile(ByVal customerorderds As DataSet, ByVal DBLocation As String, ByVal PackSlipNo As String) As String
        Dim custCode As String
        Dim sPOrd As String
        Dim sPkLine As String
        Dim refPart As String
        Dim custEmail As Object
        Dim detailLine As String
        Dim dDue As Date
        Dim sNOW As String
        Dim sHour As String
        Dim fieldSep As String
        Dim sFNAME As String
        Dim swFile As FileStream
        Dim sPACK As String
        Dim lCnt2 As Integer
        Dim lCnt As Integer
        Dim sQty As String
        Dim sOrd As String
        Dim sPart As String()
        Dim sPartNo As String
        Dim headerTable As DataTable
        Dim sORDLIN As Long
        Dim lineTable As DataTable
        Dim sr As IO.StreamWriter
        Dim headerLine As String
        Try
            headerTable = customerorderds.Tables("Pbstrans")
            lineTable = customerorderds.Tables("Stktrans")
            headerLine = ""
            detailLine = ""
            fieldSep = "|"
            lCnt2 = lineTable.Rows.Count
            dDue = headerTable.Rows(0)("DueDate")
            sNOW = Now.ToString("ddMMyy")
            sHour = Now.ToString("hhmmss")
            custCode = headerTable.Rows(0)("CustCode")
            sPOrd = headerTable.Rows(0)("OrderNo")
            sPkLine = headerTable.Rows(0)("Courier")
            custEmail = headerTable.Rows(0)("Email")
            ' The file name is 10000000 plus PackSlipNo, with the first digit then set to "0". For
            ' example, "1234" gives 10001234 and the file "00001234.soi". A non-numeric slip gives
            ' Val 0 and "00000000.soi".
            sORDLIN = CLng(10000000 + Val(PackSlipNo))
            sFNAME = Trim(Str(sORDLIN))
            Mid(sFNAME, 1, 1) = "0"
            ReDim sPart(lineTable.Rows.Count)
            lCnt = 0
            ' sPart keeps each line's part code, so later lines can be compared against it.
            For lCnt2 = 0 To lineTable.Rows.Count - 1
                sPart(lCnt2) = lineTable.Rows(lCnt2)("Part")
            Next
            ' Duplicate parts are merged into the first row with that part: it gets the summed
            ' Ord, and later copies get 0. For example, A 2, B 1, A 3 become A 5, B 1, A 0. This
            ' merge changes the caller's DataTable.
            For lCnt = 0 To lineTable.Rows.Count - 1
                sPartNo = lineTable.Rows(lCnt)("Part")
                For lCnt2 = lCnt + 1 To lineTable.Rows.Count - 1
                    If lCnt2 <> lCnt Then
                        If sPart(lCnt2) = sPartNo Then
                            lineTable.Rows(lCnt)("Ord") = Val(lineTable.Rows(lCnt)("Ord")) + Val(lineTable.Rows(lCnt2)("Ord"))
                            lineTable.Rows(lCnt2)("Ord") = 0
                        End If
                    End If
                Next
            Next
            ' Lines with status DTS or X, or with an Ord of 0 after merging, are not sent. This
            ' count goes in the header, and the detail loop must use the same filter so the two
            ' agree.
            lCnt = 0
            For lCnt2 = 0 To lineTable.Rows.Count - 1
                If lineTable.Rows(lCnt2)("Status") <> "DTS" And lineTable.Rows(lCnt2)("Status") <> "X" And Val(lineTable.Rows(lCnt2)("Ord")) > 0 Then
                    lCnt = lCnt + 1
                End If
            Next

            sPACK = sFNAME & ".soi"

            ' FileMode.Create overwrites any existing file of the same name, and FileShare.None
            ' blocks other opens while the file is written.
            swFile = New FileStream("d:\expdata\" + sPACK, FileMode.Create, FileAccess.Write, FileShare.None)
            sr = New IO.StreamWriter(swFile)
            ' The inner Finally closes the writer and the stream even if writing fails. The outer
            ' Catch then turns the error into "!" plus the message.
            Try
            ' Header fields, in order: record type 0, the sent line count, the date as ddMMyy, the
            ' 12-hour time as hhmmss, the customer code, and the file name without extension.
            ' These are followed by six empty fields, the courier, "EDI Order", an empty field,
            ' the email, an empty field and a fixed final value.
            headerLine = headerLine & "0" & fieldSep
            headerLine = headerLine & Trim(Str(lCnt)) & fieldSep
            headerLine = headerLine & sNOW & fieldSep
            headerLine = headerLine & sHour & fieldSep
            headerLine = headerLine & custCode & fieldSep
            headerLine = headerLine & sFNAME & fieldSep
            headerLine = headerLine & "" & fieldSep
            headerLine = headerLine & "" & fieldSep
            headerLine = headerLine & "" & fieldSep
            headerLine = headerLine & "" & fieldSep
            headerLine = headerLine & "" & fieldSep
            headerLine = headerLine & "" & fieldSep
            headerLine = headerLine & sPkLine & fieldSep
            headerLine = headerLine & "EDI Order" & fieldSep
            headerLine = headerLine & "" & fieldSep
            headerLine = headerLine + custEmail + fieldSep
            headerLine = headerLine & "" & fieldSep
            headerLine = headerLine & "101270"
            sr.WriteLine(headerLine)
            lCnt = 0
            For lCnt2 = 0 To lineTable.Rows.Count - 1
                ' Detail fields, in order: record type 1, a sequence number counting only sent
                ' lines from 1, RefPart, Part, an empty field, the quantity, and two empty fields.
                If lineTable.Rows(lCnt2)("Status") <> "DTS" And lineTable.Rows(lCnt2)("Status") <> "X" And Val(lineTable.Rows(lCnt2)("Ord")) > 0 Then
                    detailLine = ""
                    lCnt = lCnt + 1
                    refPart = lineTable.Rows(lCnt2)("RefPart")
                    sPartNo = lineTable.Rows(lCnt2)("Part")
                    sQty = Trim(Str(lineTable.Rows(lCnt2)("Ord")))
                    sOrd = Trim(Str(lineTable.Rows(lCnt2)("Price")))
                    detailLine = detailLine & "1" & fieldSep
                    detailLine = detailLine & Trim(Str(lCnt)) & fieldSep
                    detailLine = detailLine & refPart & fieldSep
                    detailLine = detailLine & sPartNo & fieldSep
                    detailLine = detailLine & "" & fieldSep
                    detailLine = detailLine & sQty & fieldSep
                    detailLine = detailLine & "" & fieldSep
                    detailLine = detailLine & ""
                    sr.WriteLine(detailLine)
                End If
            Next
            sr.Flush()
            Finally
                sr.Close()
                swFile.Close()
            End Try
            UpdateCustomerOrderAsFile = PackSlipNo
        Catch SOPDC_Error As Exception
            UpdateCustomerOrderAsFile = "!" & SOPDC_Error.Message
        End Try
    End Function
    Private Function sortTable(ByVal dt As DataTable) As DataView
        Dim dv As New DataView()
        dv = dt.DefaultView
        dv.Sort = 0

        Dim i As Integer
        For i = 0 To dv.Count - 1

        Next


    End Function
    ''' <summary>
    ''' ImportDTSProducts loads a pipe-delimited product file into the RefPart table of database db,
    ''' adding or editing rows keyed by OEM inside one engine transaction. It returns "Success", or
    ''' "!" plus the message.
    ''' </summary>
    <WebMethod()> Public Function ImportDTSProducts(ByVal db As String, ByVal fle As String, ByVal CreateNew As Boolean)
        Dim dbs As DAO.DBEngine = New DAO.DBEngine
        Dim ldxdb As DAO.Database
        Dim partCode As String
        Dim pbzdb As String
        Dim CAT As DAO.Recordset
        Dim RP As DAO.Recordset
        Dim rslts As Array
        Dim category As String
        Dim pcode As String
        Dim desc As String
        Dim brand As String
        Dim cost As Single
        Dim price As Single
        Dim oem As String
        Dim size As Single
        Dim MfgCode As String
        Dim cntr As Long
        Dim updtcnt As Long
        Dim ln As String
        Dim newfle As IO.StreamReader
        Dim pbz As String

        Try
            newfle = IO.File.OpenText(fle)
            ' pbz is db in lower case, and pbzdb is the same path with "velvatix" replaced by
            ' "pbz", so "c:\data\velvatix.mdb" gives "c:\data\pbz.mdb". That file is copied over
            ' db when CreateNew is set or when db does not exist yet.
            pbz = LCase(db)
            pbzdb = pbz.Replace("velvatix", "pbz")
            If CreateNew Or Not IO.File.Exists(pbz) Then
                FileCopy(pbzdb, pbz)
            End If
            ldxdb = dbs.OpenDatabase(db, False, False, ";pwd=" + dbPwd)
            RP = ldxdb.OpenRecordset("RefPart")
            RP.Index = "OEM"
            CAT = ldxdb.OpenRecordset("Category")
            CAT.Index = "GroupCode"
            ' The first line of the file is read and discarded as a header.
            ln = newfle.ReadLine()
            dbs.BeginTrans()
            While (True)
                ln = newfle.ReadLine()
                If ln Is Nothing Then
                    Exit While
                End If
                ' Each line needs at least ten "|" fields, or the indexing throws and the import
                ' ends in the Catch. Double quotes are removed from every field.
                rslts = ln.Split("|")
                oem = rslts(0).ToString.Replace("""", "")
                partCode = rslts(1).ToString.Replace("""", "")
                desc = rslts(2).ToString.Replace("""", "")
                brand = rslts(3).ToString.Replace("""", "")
                cost = Val(rslts(4).ToString.Replace("""", ""))
                price = Val(rslts(5).ToString.Replace("""", ""))
                pcode = rslts(6).ToString.Replace("""", "")
                category = rslts(7).ToString.Replace("""", "")
                pcode = rslts(8).ToString.Replace("""", "")
                MfgCode = rslts(9).ToString.Replace("""", "")
                ' Only OEM codes longer than nine characters are written. Shorter ones still count
                ' toward the progress counter.
                If Len(oem) > 9 Then
                    RP.Seek("=", oem)
                    If RP.NoMatch Then
                        RP.AddNew()
                    Else
                        RP.Edit()
                    End If
                    RP.Fields("OEM").Value = oem
                    ' A text field is written only when it compares greater than ".", so empty
                    ' values keep what is stored. Each value is cut to the column's Size.
                    If oem > "." Then
                        RP.Fields("BarCode").Value = Mid(oem, 1, RP.Fields("BarCode").Size)
                    End If
                    If partCode > "." Then
                        RP.Fields("Part").Value = Mid(partCode, 1, RP.Fields("Part").Size)
                    End If
                    If desc > "." Then
                        RP.Fields("Desc").Value = Mid(desc, 1, RP.Fields("Desc").Size)
                    End If
                    If brand > "." Then
                        RP.Fields("Brand").Value = Mid(brand, 1, RP.Fields("Brand").Size)
                    End If
                    ' Status, Cost, PriceA and MfgCode are overwritten on every imported row, and
                    ' MfgCode is written even when it is empty.
                    RP.Fields("Status").Value = "DTS"
                    updtcnt = updtcnt + 1
                    RP.Fields("Cost").Value = cost
                    RP.Fields("PriceA").Value = price
                    If size > 1 Then
                        RP.Fields("PackSize").Value = Mid(Trim(size.ToString), 1, RP.Fields("PackSize").Size)
                    End If
                    If category > "." Then
                        RP.Fields("Category").Value = Mid(category, 1, RP.Fields("Category").Size)
                    End If
                    RP.Fields("MfgCode").Value = Mid(MfgCode, 1, RP.Fields("MfgCode").Size)
                    RP.Update(1)
                End If
                cntr = cntr + 1
                ' Every 1000 lines the thread yields and UpdateProgress is called. When it returns
                ' False the loop stops, and the rows processed so far are still committed.
                If cntr Mod 1000 = 0 Then
                    Threading.Thread.Sleep(0)
                    If Not UpdateProgress("FileUpdate", cntr) Then
                        Exit While
                    End If
                End If
            End While
            dbs.CommitTrans(0)
            RP.Close()
            CAT.Close()
            ldxdb.Close()
            ImportDTSProducts = "Success"
        Catch cICDTS As Exception
            ImportDTSProducts = "!" & cICDTS.Message
        End Try
    End Function

End Class
