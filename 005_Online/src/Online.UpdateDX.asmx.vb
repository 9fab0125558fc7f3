Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Web
Imports System.Environment
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports System.Data.DataTableExtensions
Imports System.Data.OleDb
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports CrystalDecisions.CrystalReports
Imports CrystalDecisions.Shared
Imports CrystalDecisions.ReportSource
Imports System.Data.SqlServerCe
Imports System.Data.Odbc
Imports Infragistics.WebUI.UltraWebGrid
Imports System.IO
Imports Infragistics.WebUI.UltraWebNavigator
Imports System.Drawing
Imports System.Web.UI.HtmlControls
Imports System.Math
Imports M4USMS.com.M4U
Imports DAO
Imports M4USMS


Partial Public Class Online
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Applies a batch of rows to one table inside a single DAO transaction. The rows arrive as one
    ''' marked-up string whose first record lists the field names. Each row is sought by its key and
    ''' then added, edited or skipped according to the table. Sales, purchase, payment, stocktake
    ''' and kit postings are made before the row is saved. Any failure rolls back every row in the
    ''' batch and returns "!" plus the message.
    ''' </summary>
    <WebMethod()> _
    Public Function UpdateDX(ByVal dx As String, ByVal dxTable As String, ByVal dxIndexName As String, ByVal dxIndexCount As Integer, ByVal StoreCode As String, ByVal DBLocation As String) As String
        Dim ws As DAO.DBEngine = New DAO.DBEngine
        Dim x As Integer
        Dim rsInfo As DAO.Recordset
        Dim rs As DAO.Recordset
        Dim y As Integer
        Dim x2 As String
        Dim log_dx As Boolean = False
        Dim commit As Integer
        Dim x3 As DAO.Database
        Dim x4 As DAO.Database
        Dim ins, upd As Boolean
        Dim sr As StreamReader
        Dim q() As String
        Dim c As Integer
        Dim no_fields As Integer
        Dim df() As String
        Dim z As Integer
        Dim the_fields(0) As String
        Dim Found As Boolean
        Dim sqlx As String
        Dim sqlxx As String
        Dim rsb As DAO.Recordset
        Dim rsc As DAO.Recordset
        Dim pn, cn As Long
        Dim no_the_fields As Integer
        Dim packSlipNo, batchNo As Long


        ' When a file exists at this fixed path, its text replaces the dx argument.
        If File.Exists("c:\dx.txt") Then
            sr = File.OpenText("c:\dx.txt")
            dx = sr.ReadToEnd()

        End If

        ' A location starting with "./" is resolved against the application folder. For example,
        ' "./data/shop" becomes the base folder followed by "data\shop".
        If Left(DBLocation, 2) = "./" Then
            DBLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
            DBLocation = DBLocation.Replace("/", "\")
        End If

        ' A location without backslashes is read as a dotted path in which each "." becomes "\". A
        ' name with no dots first gets a leading "\". For example, "c:.pbsvb" becomes "c:\pbsvb"
        ' and "shop" becomes "\shop".
        If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
            If InStr(DBLocation, ".") = 0 Then
                DBLocation = "\" & DBLocation
            End If

            For x = 1 To Len(DBLocation)
                If Mid(DBLocation, x, 1) = "." Then
                    Mid(DBLocation, x, 1) = "\"
                End If
            Next
        End If

        If DBLocation = "" Then
            DBLocation = "c:\pbsvb"
        End If


        ' The sender encodes "&" as "^" and "<" as "`", and both are restored character by
        ' character before parsing.
        For y = 1 To Len(dx)
            If Mid(dx, y, 1) = "^" Then
                Mid(dx, y, 1) = "&"
            End If
            If Mid(dx, y, 1) = "`" Then
                Mid(dx, y, 1) = "<"
            End If

        Next

        Try
            ' Both databases are opened shared and writable with the same password. The
            ' engine-level transaction below covers work in both of them.
            x3 = ws.OpenDatabase(DBLocation & "\VELVATIX.Mdb", False, False, ";pwd=" & dbPwd)
            x4 = ws.OpenDatabase(DBLocation & "\PBO.Mdb", False, False, ";pwd=" & dbPwd)

            rsInfo = x3.OpenRecordset("Info")
            ' Seek needs a table-type recordset with an index set. dxIndexName must name an index
            ' of dxTable whose key columns match the leading data fields.
            rs = x3.OpenRecordset(dxTable)
            rs.Index = dxIndexName

            ' commit is set only after BeginTrans, so the Catch rolls back only a transaction that
            ' was actually started.
            ws.BeginTrans()
            commit = -1

            rsInfo.MoveFirst()
            x2 = Format(rsInfo.Fields("Pbsdate").Value, "dd/MM/yyyy")

            Dim chr149, chr151, chr155 As String
            chr149 = Chr(149)
            chr151 = Chr(151)
            chr155 = Chr(155)

            ' "~~" is replaced first so a doubled tilde is never split into a tilde and another
            ' marker.
            dx = dx.Replace("~~", chr149)
            dx = dx.Replace("~_", chr151)
            dx = dx.Replace("~|", chr155)

            ' q(0) is the header record of field names, and q(1) onward are data rows. Field 0 of
            ' every record is never written, and the loop below starts at field 1.
            q = dx.Split(CChar(chr155))
            no_fields = 0

            df = q(0).Split(CChar(chr151))

            ' no_fields is the upper bound, not the count, so the_fields holds names 0 through
            ' no_fields.
            no_fields = df.GetUpperBound(0)

            ReDim the_fields(no_fields)
            no_the_fields = 0

            For no_the_fields = 0 To no_fields
                the_fields(no_the_fields) = df(no_the_fields)
            Next

            c = q.GetUpperBound(0)

            ' Processing stops at the first row with fewer than two fields, such as the empty
            ' piece left after a trailing record marker.
            For z = 1 To c

                df = q(z).Split(CChar(chr151))
                If df.Length < 2 Then
                    Exit For
                End If

                ' Only the first data row is checked. If its key starts with "SO" or "CO", the
                ' whole batch goes to the same table in PBO.Mdb, and every row is treated as not
                ' found and is added.
                If z = 1 Then
                    If Mid(df(1), 1, 2) = "SO" Or Mid(df(1), 1, 2) = "CO" Then
                        rs = x4.OpenRecordset(dxTable)
                        rs.Index = dxIndexName
                        log_dx = True
                    End If
                End If

                ' Find Existing Record
                If df(1) > " " Or UCase(the_fields(1)) = "UID" Then
                    ' dxIndexCount selects how many leading fields form the Seek key. Any value
                    ' other than 2 or 3, including 0, seeks on field 1 alone.
                    If dxIndexCount = 3 Then
                        rs.Seek("=", df(1), df(2), df(3))
                    ElseIf dxIndexCount = 2 Then
                        rs.Seek("=", df(1), df(2))
                    Else
                        rs.Seek("=", df(1))
                    End If

                    If rs.NoMatch = False Then
                        Found = True
                    Else
                        Found = False
                    End If

                    ' For stktrans rows on the idline index with an empty second key, the row is
                    ' sought again on the ID index. The original index is then restored so later
                    ' Seeks use it.
                    If Found = False And LCase(dxIndexName) = "idline" And df(2) = "" And LCase(dxTable) = "stktrans" Then
                        rs.Index = "ID"
                        rs.Seek("=", df(1))

                        If rs.NoMatch = False Then
                            Found = True
                        Else
                            Found = False
                        End If

                        rs.Index = dxIndexName
                    End If

                    If log_dx = True Then
                        Found = False
                    End If

                    ins = False
                    ' Tables other than pbstrans, stktrans and invpmt are always written, whether
                    ' added or edited. Those three tables are only added, and an existing row is
                    ' left alone.
                    If Found = False Or (LCase(dxTable) <> "pbstrans" And LCase(dxTable) <> "stktrans" And LCase(dxTable) <> "invpmt") Then
                        ins = True
                    End If

                    ' An existing product, customer or supplier whose second field is "A" is not
                    ' changed.
                    If (LCase(dxTable) = "product" Or LCase(dxTable) = "customer" Or LCase(dxTable) = "supplier") And Found = True And df(2) = "A" Then
                        ins = False
                    End If

                    If ins = True Then
                        ' upd defaults to True, and the payment checks below can clear it so the
                        ' row is not saved.
                        upd = True
                        If Found = True Then
                            If EditRec(rs) = False Then
                                Throw New Exception("Error-Edit " & rs.Name & "-" & errorMessage)
                            End If
                        Else
                            If AddNewRec(rs) = False Then
                                Throw New Exception("Error-AddNew " & rs.Name & "-" & errorMessage)
                            End If
                        End If


                        ' Empty values never clear existing data. Text is cut to the column size,
                        ' so "SPARK PLUG  " in a 10-character column is stored as "SPARK PLUG". A
                        ' date is written only if it parses, and other types only when they are
                        ' non-empty. The UID column is never written.
                        For no_the_fields = 1 To no_fields
                            If UCase(the_fields(no_the_fields)) <> "UID" Then
                                If rs.Fields(the_fields(no_the_fields)).Type = DAO.DataTypeEnum.dbText Then
                                    If df(no_the_fields) > "" Then
                                        rs.Fields(the_fields(no_the_fields)).Value = Left(df(no_the_fields), rs.Fields(the_fields(no_the_fields)).Size)
                                    End If
                                ElseIf rs.Fields(the_fields(no_the_fields)).Type = DAO.DataTypeEnum.dbDate Then
                                    If IsDate(df(no_the_fields)) = True Then
                                        rs.Fields(the_fields(no_the_fields)).Value = df(no_the_fields)
                                    End If
                                Else
                                    If df(no_the_fields) > "" Then
                                        rs.Fields(the_fields(no_the_fields)).Value = df(no_the_fields)
                                    End If
                                End If
                            End If
                        Next
                        ' The posting routines read the unsaved row from rs, so they run after the
                        ' fields are copied and before UpdateRec. They also run before Source is
                        ' overwritten below, so the "STAT" check sees the incoming value.
                        If LCase(dxTable) = "pbstrans" Or LCase(dxTable) = "stktrans" Then
                            If LCase(dxTable) = "pbstrans" And (Trim(rs.Fields("TrnType").Value & "") = "IE" Or Trim(rs.Fields("TrnType").Value & "") = "TI") Then
                                If Trim(rs.Fields("Source").Value & "") = "STAT" Then
                                    ' Any result other than "Success" raises an exception, which
                                    ' rolls back the whole batch.
                                    If UpdateCustomerStats(StoreCode, x3, rs) <> "Success" Then
                                        Throw New Exception("Error in Customer Stats Update")
                                    End If
                                End If
                            End If
                            If LCase(dxTable) = "stktrans" And (Trim(rs.Fields("TrnType").Value & "") = "IE" Or Trim(rs.Fields("TrnType").Value & "") = "TI") Then
                                If Trim(rs.Fields("Source").Value & "") = "STAT" Then
                                    If Trim(rs.Fields("PartsLabour").Value & "") = "P" And Trim(rs.Fields("Part").Value & "") > "" Then
                                        If UpdateProductStats(StoreCode, x3, rs) <> "Success" Then
                                            Throw New Exception("Error in Product Stats Update")
                                        End If
                                    End If
                                End If
                            End If
                        End If
                        If LCase(dxTable) = "pbstrans" Or LCase(dxTable) = "stktrans" Then
                            If LCase(dxTable) = "stktrans" And (Trim(rs.Fields("TrnType").Value & "") = "CG") Then
                                If Trim(rs.Fields("Source").Value & "") = "STAT" Then
                                    If Trim(rs.Fields("PartsLabour").Value & "") = "P" And Trim(rs.Fields("Part").Value & "") > "" Then
                                        If UpdateCSGN(StoreCode, x3, rs) <> "Success" Then
                                            Throw New Exception("Error in UpdateCSGN")
                                        End If
                                    End If
                                End If
                            End If
                        End If
                        ' For invpmt rows, a helper result starting with ":" leaves the row
                        ' unsaved but continues the batch. A result starting with "!" aborts the
                        ' batch.
                        If LCase(dxTable) = "invpmt" Then
                            If Mid(rs.Fields("Reference").Value & "", 1, 2) = "CR" Then
                                sqlx = UpdateCustomerReceipts(StoreCode, x3, rs)
                                If Mid(sqlx, 1, 1) = ":" Then
                                    upd = False
                                End If
                                If Mid(sqlx, 1, 1) = "!" Then
                                    Throw New Exception("Error in Customer Receipts Update Applying Invoice " & rs.Fields("InvNo").Value)
                                End If
                            End If
                            If Mid(rs.Fields("Reference").Value & "", 1, 2) = "SP" Then
                                sqlx = UpdateSupplierPayments(StoreCode, x3, rs)
                                If Mid(sqlx, 1, 1) = ":" Then
                                    upd = False
                                End If
                                If Mid(sqlx, 1, 1) = "!" Then
                                    Throw New Exception("Error in Supplier Payments Update Applying Invoice " & rs.Fields("InvNo").Value)
                                End If
                            End If
                        End If
                        If LCase(dxTable) = "pbstrans" Then
                            If Mid(rs.Fields("ID").Value & "", 1, 2) = "CR" Then
                                sqlxx = ""
                                ' A CR header is saved only if invpmt already has CR rows for the
                                ' same batch and customer. A quote in the code is doubled for the
                                ' SQL text, so O'Neil becomes O''Neil.
                                sqlxx = "Select * from invpmt where Batch = " & Val(rs.Fields("BatchNo").Value & "") & " and Reference Like 'CR*' and CustSupp='" & Replace(rs.Fields("CustCode").Value & "", "'", "''") & "'"
                                rsb = x3.OpenRecordset(sqlxx)
                                If rsb.RecordCount = 0 Then
                                    upd = False
                                End If
                                rsb.Close()
                            End If
                            If Mid(rs.Fields("ID").Value & "", 1, 2) = "SP" Then
                                sqlxx = ""
                                ' SP headers follow the same rule, matched against SP rows for the
                                ' supplier code.
                                sqlxx = "Select * from invpmt where Batch = " & Val(rs.Fields("BatchNo").Value & "") & " and Reference Like 'SP*' and CustSupp='" & Replace(rs.Fields("SuppCode").Value & "", "'", "''") & "'"
                                rsc = x3.OpenRecordset(sqlxx)
                                If rsc.RecordCount = 0 Then
                                    upd = False
                                End If
                                rsc.Close()
                            End If
                        End If

                        If LCase(dxTable) = "pbstrans" Or LCase(dxTable) = "stktrans" Then
                            If LCase(dxTable) = "pbstrans" And (Trim(rs.Fields("TrnType").Value & "") = "GI") Then
                                If Trim(rs.Fields("Source").Value & "") = "STAT" Then
                                    If UpdateSupplierStats(StoreCode, x3, rs) <> "Success" Then
                                        Throw New Exception("Error in Supplier Stats Update")
                                    End If
                                End If
                            End If
                            If LCase(dxTable) = "stktrans" And (Trim(rs.Fields("TrnType").Value & "") = "GI") Then
                                If Trim(rs.Fields("Source").Value & "") = "STAT" Then
                                    If Trim(rs.Fields("PartsLabour").Value & "") = "P" And Trim(rs.Fields("Part").Value & "") > "" Then
                                        If UpdateProductGIStats(StoreCode, x3, rs) <> "Success" Then
                                            Throw New Exception("Error in ProductGI Stats Update")
                                        End If
                                    End If
                                End If
                            End If
                        End If
                        If LCase(dxTable) = "stktrans" Then
                            If Trim(rs.Fields("TrnType").Value & "") = "ST" Then
                                ' Stocktake rows are posted only when the CsgnYN flag in Info is
                                ' set.
                                If rsInfo.Fields("CsgnYN").Value = True Then
                                    If Trim(rs.Fields("PartsLabour").Value & "") = "P" And Trim(rs.Fields("Part").Value & "") > "" Then
                                        If UpdateStocktake(StoreCode, x3, rs) <> "Success" Then
                                            Throw New Exception("Error in Stocktake Update")
                                        End If
                                    End If
                                End If
                            End If
                        End If

                        If LCase(dxTable) = "pbstrans" Or LCase(dxTable) = "stktrans" Then
                            ' Source and Area are stamped with the store code only after every
                            ' "STAT" check above has run.
                            rs.Fields("Source").Value = StoreCode
                            If LCase(dxTable) = "pbstrans" Then
                                rs.Fields("Area").Value = StoreCode
                            End If
                        End If

                        If LCase(dxTable) = "pbstrans" Or LCase(dxTable) = "stktrans" Then
                            ' A CO header takes the next pack slip and batch numbers from Info and
                            ' stores them back within the same transaction. For example, Info
                            ' values "41" and "7" become "42" and "8", and the row gets PackSlip
                            ' 42, ID "CO42" and BatchNo 8.
                            If LCase(dxTable) = "pbstrans" And (Trim(rs.Fields("TrnType").Value & "") = "CO") Then
                                rs.Fields("Status").Value = "F"
                                If EditRec(rsInfo) = False Then
                                    Throw New Exception("Error-Edit " & rsInfo.Name & "-" & errorMessage)
                                End If
                                pn = Val(rsInfo.Fields("PackSlipNo").Value & "") + 1
                                cn = Val(rsInfo.Fields("RecBatchNo").Value & "") + 1
                                rsInfo.Fields("PackSlipNo").Value = Trim(Str(pn))
                                rsInfo.Fields("RecBatchNo").Value = Trim(Str(cn))
                                If UpdateRec(rsInfo) = False Then
                                    Throw New Exception("Error-Update " & rsInfo.Name & "-" & errorMessage)
                                End If
                                rs.Fields("PackSlip").Value = Trim(pn)
                                rs.Fields("ID").Value = "CO" & Trim(pn)
                                rs.Fields("BatchNo").Value = Trim(cn)
                                rs.Fields("Source").Value = "ONLINE"
                            End If
                            ' CO lines read the current numbers without incrementing them, so they
                            ' share the numbers given to the last CO header. Supp is set to the
                            ' ordered quantity, and Source becomes "ONLINE", replacing the store
                            ' code set above.
                            If LCase(dxTable) = "stktrans" And (Trim(rs.Fields("TrnType").Value & "") = "CO") Then
                                packSlipNo = Val(rsInfo.Fields("PackSlipNo").Value & "")
                                batchNo = Val(rsInfo.Fields("RecBatchNo").Value & "")

                                rs.Fields("PackSlip").Value = Trim(packSlipNo)
                                rs.Fields("ID").Value = "CO" & Trim(packSlipNo)
                                rs.Fields("Supp").Value = Val(rs.Fields("Ord").Value & "")
                                rs.Fields("BatchNo").Value = Trim(batchNo)
                                rs.Fields("Source").Value = "ONLINE"
                            End If
                        End If
                        ' When upd was cleared, the row is never saved with UpdateRec.
                        If upd = True Then
                            If UpdateRec(rs) = False Then
                                Throw New Exception("Error-Update " & rs.Name & "-" & errorMessage)
                            End If
                        End If
                        If LCase(dxTable) = "stktrans" Then
                            If rsInfo.Fields("AutoKit").Value = True And rsInfo.Fields("CsgnYN").Value = True Then
                                ' After saving, the row is sought again on fields 1 to 3 so the
                                ' kit update reads the stored record. This Seek assumes a
                                ' three-field key.
                                rs.Seek("=", df(1), df(2), df(3))

                                If rs.NoMatch = False Then
                                    If Trim(rs.Fields("TrnType").Value & "") = "IE" Then
                                        If UpdateProductKits(StoreCode, x3, rs) <> "Success" Then
                                            Throw New Exception("Error in Product Kits Update")
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Next
            ' The commit covers every row in the batch, including the Info counters and all stats
            ' postings.
            ws.CommitTrans()
            rsInfo.Close()
            rs.Close()
            x4.Close()
            x3.Close()
            UpdateDX = "Success"

        Catch ex As Exception

            ' Recordsets and databases are closed only if they were opened, so a failure in
            ' OpenDatabase still returns the "!" message.
            If commit = -1 Then
                ws.Rollback()
            End If
            If rsInfo IsNot Nothing Then rsInfo.Close()
            If rs IsNot Nothing Then rs.Close()
            If x4 IsNot Nothing Then x4.Close()
            If x3 IsNot Nothing Then x3.Close()

            UpdateDX = "!" & ex.Message

        End Try


    End Function


End Class
