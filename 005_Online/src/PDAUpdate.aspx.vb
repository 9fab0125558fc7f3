Imports System.Xml
Public Class PDAUpdate
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Reads seven positional query values, where names are ignored and only order counts: 0
    ''' database path, 1 the delimited stocktake rows, 2 part code, 3 description, 4 barcode, 5
    ''' location, 6 consignment area. It writes back whatever UpdateProdLcnDX returns.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim dbName, dx, updRes As String
        Response.ContentType = "text/xml"
        ' Seven or more values are required because index 6 is the highest one read; with fewer,
        ' none of the sample values below reach the database and only the error text is returned.
        If Request.QueryString.Count > 6 Then
            dbName = Request.QueryString(0)
            dx = Request.QueryString(1)
            Dim code, descr, barcode, lcn, area As String
            code = Request.QueryString(2)
            descr = Request.QueryString(3)
            barcode = Request.QueryString(4)
            lcn = Request.QueryString(5)
            area = Request.QueryString(6)
            updRes = UpdateProdLcnDX(dbName, dx, code, descr, barcode, lcn, area)
        Else
            dbName = "c:\pbsvb\velvatix.mdb"
            dx = "1~_UID~_Part~_Location~_InStkQty~|1~_8~_1090-061~_B1~_1~|2~_~_~_~_~|3~_~_~_~_~|4~_~_~_~_~|5~_~_~_~_"
            dx = "0~_UID~_Part~_Location~_InStkQty~|1~_~_~_~_~|2~_~_~_~_~|3~_~_~_~_~|4~_~_~_~_~|5~_~_~_~_"
            Dim code, descr, barcode, lcn, area As String
            code = "1090-08"
            descr = "Test"
            barcode = "bc"
            lcn = "11"
            area = "NSW"
            ' The leading "!" matches the failure convention of the update functions, so a caller
            ' can tell an error from "Success" by the first character.
            updRes = "!Invalid parameters"
        End If
        Response.Write(updRes)
    End Sub

    ''' <summary>
    ''' Upserts rows from a delimited string into a table keyed by a "UID" index. The first row
    ''' names the columns; each later row is sought by the UID in column 1, edited when found and
    ''' added when not. All rows commit or roll back together.
    ''' </summary>
    Function UpdateUIDDX(ByVal db As String, ByVal tbl As String, ByVal dx As String) As String
        Dim ws As DAO.DBEngine
        Dim localDb As DAO.Database
        Dim rs As DAO.Recordset
        Dim trnCount As Integer
        ws = New DAO.DBEngine
        trnCount = 0
        ' Any caret in the data becomes an ampersand, since a literal ampersand cannot travel
        ' unescaped inside a query string value.
        dx = dx.Replace("^", "&")
        localDb = ws.OpenDatabase(db)
        rs = localDb.OpenRecordset(tbl)
        rs.Index = "UID"
        Dim i, xCount As Integer
        Dim rows(), col() As String
        Dim colCnt, j As Integer
        Dim hdrs() As String
        Dim endl, l As String
        Dim enquote As String
        Try
            ws.BeginTrans()
            ' Marks that a transaction is open, so the Catch block rolls back only after
            ' BeginTrans has succeeded.
            trnCount = -1
            endl = Chr(155)
            enquote = Chr(149)
            l = Chr(151)
            ' Escape pairs become single-character separators before splitting; "~~" goes first so
            ' a doubled tilde is not read as the start of "~_" or "~|". Example: "UID~_Qty~|7~_3"
            ' splits into a header row [UID, Qty] and a data row [7, 3].
            dx = dx.Replace("~~", enquote)
            dx = dx.Replace("~_", l)
            dx = dx.Replace("~|", endl)
            rows = dx.Split(endl)
            colCnt = 0
            col = rows(0).Split(l)
            colCnt = col.GetUpperBound(0)
            ReDim hdrs(colCnt)
            For j = 0 To colCnt
                hdrs(j) = col(j)
            Next
            ' Data rows start at index 1, because index 0 holds the headers.
            xCount = rows.GetUpperBound(0)
            For i = 1 To xCount
                col = rows(i).Split(l)
                ' A row with fewer than two columns, such as an empty trailing segment, ends the
                ' import; any rows after it are ignored.
                If col.Length < 2 Then
                    Exit For
                End If
                ' The UID must be the second header (index 1); column 0 is never written by the
                ' field loop below.
                If LCase(hdrs(1)) = "uid" Then
                    rs.Seek("=", col(1))
                Else
                    Throw New Exception("Invalid UID")
                End If
                If Not rs.NoMatch Then
                    'edit record
                    If EditRec(rs) = False Then
                        Throw New Exception("Locking Error-Edit" & rs.Name)
                    End If
                Else
                    'Add new record
                    If AddNewRec(rs) = False Then
                        Throw New Exception("Locking Error-AddNew" & rs.Name)
                    End If
                End If
                ' Values are matched to fields by header name. Text is cut to the field's Size,
                ' dates are written only when IsDate accepts them, and an empty value leaves an
                ' existing field unchanged.
                For j = 1 To colCnt
                    If UCase(hdrs(j)) <> "UID" Then
                        If rs.Fields(hdrs(j)).Type = DAO.DataTypeEnum.dbText Then
                            If col(j) > "" Then rs.Fields(hdrs(j)).Value = Left(col(j), rs.Fields(hdrs(j)).Size)
                        ElseIf rs.Fields(hdrs(j)).Type = DAO.DataTypeEnum.dbDate Then
                            If IsDate(col(j)) Then rs.Fields(hdrs(j)).Value = col(j)
                        Else
                            If col(j) > "" Then rs.Fields(hdrs(j)).Value = col(j)
                        End If
                    End If
                Next

                ' If any retry helper gives up, the exception rolls back every row written so far
                ' in this call.
                If UpdateRec(rs) = False Then
                    Throw New Exception("Locking Error-Update" & rs.Name)
                End If
            Next
            ws.CommitTrans(0)
            rs.Close()
            localDb.Close()
            UpdateUIDDX = "Success"
        Catch ex As Exception
            If trnCount = -1 Then
                ws.Rollback()
            End If
            rs.Close()
            localDb.Close()
            UpdateUIDDX = "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Applies a stocktake for one part in one consignment area, all in one transaction. It updates
    ''' the Product header fields, replaces the part's ProdLcn quantities with the counted ones, and
    ''' sets the area's ProdCsgn quantity to the counted total. It then recalculates Product
    ''' quantities and values and logs the adjustment in Stktrans.
    ''' </summary>
    Function UpdateProdLcnDX(ByVal db As String, ByVal dx As String _
        , ByVal prt As String, ByVal descr As String, ByVal barcode As String _
        , ByVal lcn As String, ByVal area As String) As String
        Dim ws As DAO.DBEngine
        Dim localDb As DAO.Database
        Dim rs, xRS, xLoc, prodRS, csgnRS, StkRS As DAO.Recordset
        Dim trnCount As Integer
        ws = New DAO.DBEngine
        trnCount = 0
        Dim xloctn, code As String
        Dim curPart As String = ""
        Dim qd As DAO.QueryDef
        dx = dx.Replace("^", "&")
        localDb = ws.OpenDatabase(db)
        rs = localDb.OpenRecordset("Info")
        xRS = localDb.OpenRecordset("VELVATIXInfo")
        prodRS = localDb.OpenRecordset("Product")
        csgnRS = localDb.OpenRecordset("ProdCsgn")
        StkRS = localDb.OpenRecordset("Stktrans")
        xLoc = localDb.OpenRecordset("ProdLcn")
        ' The ProdLcn "Part" index is sought below with part, area and location, and the ProdCsgn
        ' one with part and area, so those indexes must cover those keys in that order.
        prodRS.Index = "Part"
        csgnRS.Index = "Part"
        xLoc.Index = "Part"
        Dim i, xCount As Integer
        Dim rows(), col() As String
        Dim colCnt, j As Integer
        Dim hdrs() As String
        Dim endl, l As String
        Dim enquote As String
        Dim InStkQty As Single
        Dim OhdMargin As Integer
        Dim soh As Single
        Try
            ws.BeginTrans()
            trnCount = -1
            endl = Chr(155)
            enquote = Chr(149)
            l = Chr(151)
            dx = dx.Replace("~~", enquote)
            dx = dx.Replace("~_", l)
            dx = dx.Replace("~|", endl)
            rows = dx.Split(endl)
            colCnt = 0
            col = rows(0).Split(l)
            colCnt = col.GetUpperBound(0)
            ReDim hdrs(colCnt)
            For j = 0 To colCnt
                hdrs(j) = col(j)
            Next
            xCount = rows.GetUpperBound(0)
            Dim xPart As String
            code = area
            xPart = ""
            soh = 0

            ' Product header fields are written only when the matching argument is non-blank after
            ' trimming, so a blank barcode, location or description keeps the stored value; an
            ' unknown part skips this step.
            prodRS.Seek("=", prt)
            If Not prodRS.NoMatch Then
                If EditRec(prodRS) = False Then
                    Throw New Exception("Locking Error-Edit" & prodRS.Name)
                End If
                If Trim(barcode) > "" Then prodRS.Fields("BarCode").Value = Trim(barcode)
                If Trim(lcn) > "" Then prodRS.Fields("Location").Value = Trim(lcn)
                If Trim(descr) > "" Then prodRS.Fields("Descr").Value = Trim(descr)
                If UpdateRec(prodRS) = False Then
                    Throw New Exception("Locking Error-Update" & prodRS.Name)
                End If
            End If

            For i = 1 To xCount
                col = rows(i).Split(l)
                If col.Length < 2 Then
                    'exit for end of data
                    Exit For
                End If
                ' Every row is applied to the part passed in prt; only column 3 (location) and
                ' column 4 (quantity) are read from each row, whatever the headers say.
                curPart = prt
                xloctn = Trim(col(3))
                ' Val reads the leading number and gives 0 for text without one; for example,
                ' "12.5kg" gives 12.5.
                InStkQty = Val(col(4))
                ' Before the first row is written, every ProdLcn row for this part and area is
                ' marked with quantity -1. Counted rows overwrite the marker and the delete after
                ' the loop removes the rest, so locations absent from this count disappear.
                If i = 1 Then
                    xPart = curPart
                    qd = localDb.CreateQueryDef("", "Update  ProdLcn Set InStkQty=-1 where Part=[pPart] and CsgnArea=[pArea]")
                    qd.Parameters("pPart").Value = curPart
                    qd.Parameters("pArea").Value = area
                    qd.Execute()
                    qd.Close()
                End If
                ' Rows with a blank location are skipped and add nothing to soh.
                If Trim(curPart) > "" And Trim(xloctn) > "" Then
                    xLoc.Seek("=", curPart, area, xloctn)
                    If Not xLoc.NoMatch Then
                        If EditRec(xLoc) = False Then
                            Throw New Exception("Locking Error-Edit" & xLoc.Name)
                        End If
                    Else
                        If AddNewRec(xLoc) = False Then
                            Throw New Exception("Locking Error-AddNew" & xLoc.Name)
                        End If
                        xLoc.Fields("Part").Value = curPart
                        xLoc.Fields("CsgnArea").Value = area
                        xLoc.Fields("Location").Value = xloctn
                    End If
                    ' The date is stored as day, abbreviated month name and four-digit year text
                    ' rather than as a date value.
                    xLoc.Fields("LastUpdated").Value = Format(Now.Date, "dd/MMM/yyyy")
                    xLoc.Fields("InStkQty").Value = InStkQty
                    soh = soh + InStkQty ' count total location instock qty
                    If UpdateRec(xLoc) = False Then
                        Throw New Exception("Locking Error-Update" & xLoc.Name)
                    End If
                End If
            Next

            ' Removes locations still carrying the -1 marker, including any counted as exactly -1,
            ' and any whose location sorts below '0' as text. If the first data row ended the
            ' loop, xPart is still empty, so this step and the ones below run for an empty part.
            qd = localDb.CreateQueryDef("", "delete * from ProdLcn where Part=[pPart] and (InStkQty=-1 or Location<'0') and CsgnArea=[pArea]")
            qd.Parameters("pPart").Value = xPart
            qd.Parameters("pArea").Value = area
            qd.Execute()
            qd.Close()

            csgnRS.Seek("=", xPart, area)
            If Not csgnRS.NoMatch Then
                If EditRec(csgnRS) = False Then
                    Throw New Exception("Locking Error-Edit" & csgnRS.Name)
                End If
            Else
                If AddNewRec(csgnRS) = False Then
                    Throw New Exception("Locking Error-AddNew" & csgnRS.Name)
                End If
                csgnRS.Fields("Part").Value = xPart
                csgnRS.Fields("Area").Value = area
            End If
            ' The area's previous quantity is kept before it is overwritten, to compute the
            ' adjustment; Null reads as 0 and the value is rounded to a whole number. For example,
            ' previous 10 and counted 7 give an adjustment of -3 below.
            OhdMargin = Val(csgnRS.Fields("InStkQty").Value & "")
            csgnRS.Fields("InStkQty").Value = soh
            If UpdateRec(csgnRS) = False Then
                Throw New Exception("Locking Error-UpdateRec" & csgnRS.Name)
            End If

            prodRS.Seek("=", xPart)
            If Not prodRS.NoMatch Then
                If EditRec(prodRS) = False Then
                    Throw New Exception("Locking Error-Edit" & prodRS.Name)
                End If

                ' LocalQty is the counted total less customer orders: soh 7 with CustOrdQty 2
                ' gives 5, and with AveCost 4 LocalVal becomes 20.
                prodRS.Fields("LocalQty").Value = soh - Val(prodRS.Fields("CustOrdQty").Value & "")
                ' addCsgn runs after the ProdCsgn update above, so the new area quantity is
                ' included in the total across all areas.
                prodRS.Fields("InStkQty").Value = addCsgn(xPart, localDb)
                prodRS.Fields("LocalVal").Value = Val(prodRS.Fields("LocalQty").Value & "") * Val(prodRS.Fields("AveCost").Value & "")
                prodRS.Fields("InStkVal").Value = Val(prodRS.Fields("InStkQty").Value & "") * Val(prodRS.Fields("AveCost").Value & "")
                ' Takes the date from whichever Info record the recordset is positioned on after
                ' opening; BatchNo below comes from the same record.
                prodRS.Fields("LastModified").Value = rs.Fields("VelvatixDate").Value
                If AddNewRec(StkRS) = False Then
                    Throw New Exception("Locking Error-AddNew" & StkRS.Name)
                End If
                StkRS.Fields("TrnType").Value = "ST"
                StkRS.Fields("ID").Value = "ST"
                StkRS.Fields("Reference").Value = "STOCKTAKE"
                If xRS.Fields("GLSalesYN").Value = True Then
                    StkRS.Fields("Reference").Value = "STOCKTAKE+"
                    StkRS.Fields("GLStatus").Value = "VELVATIX"
                End If
                StkRS.Fields("Desc").Value = prodRS.Fields("Descr").Value & ""
                StkRS.Fields("DueDate").Value = Format(Now.Date, "dd/MMM/yyyy")
                StkRS.Fields("Part").Value = xPart
                ' Supp holds the change from the previous area quantity and Nett its cost at
                ' AveCost, so a drop in stock gives negative values.
                StkRS.Fields("Supp").Value = soh - OhdMargin
                StkRS.Fields("Price").Value = Val(prodRS.Fields("AveCost").Value & "")
                StkRS.Fields("Nett").Value = Val(prodRS.Fields("AveCost").Value & "") _
                                                    * Val(StkRS.Fields("Supp").Value & "")
                ' Reads the new total set above, since the edit buffer already holds it.
                StkRS.Fields("InStkQty").Value = prodRS.Fields("InStkQty").Value
                StkRS.Fields("WHQty").Value = soh
                StkRS.Fields("FromArea").Value = area
                StkRS.Fields("EnteredFrom").Value = "PDA"
                StkRS.Fields("BatchNo").Value = Val(rs.Fields("RecBatchNo").Value & "")
                If UpdateRec(StkRS) = False Then
                    Throw New Exception("Locking Error-Update" & StkRS.Name)
                End If

                ' The Product update comes after the Stktrans insert; both are in the same
                ' transaction, so a failure here also undoes the log entry.
                If UpdateRec(prodRS) = False Then
                    Throw New Exception("Locking Error-Update" & prodRS.Name)
                End If
            End If

            ws.CommitTrans(0)
            prodRS.Close()
            csgnRS.Close()
            xLoc.Close()
            rs.Close()
            localDb.Close()
            UpdateProdLcnDX = "Success"
        Catch ex As Exception
            If trnCount = -1 Then
                ws.Rollback()
            End If
            localDb.Close()
            UpdateProdLcnDX = "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Sums InStkQty across every ProdCsgn row for the part through a parameterized snapshot; Null
    ''' quantities count as 0 and no rows give 0. The total is returned as Object.
    ''' </summary>
    Function addCsgn(ByVal CGPart As String, ByVal pbsdb As DAO.Database) As Object
        Dim csgnRS As DAO.Recordset
        Dim qd As DAO.QueryDef = pbsdb.CreateQueryDef("", "Select * from ProdCsgn where Part=[pPart]")
        qd.Parameters("pPart").Value = CGPart
        csgnRS = qd.OpenRecordset(DAO.RecordsetTypeEnum.dbOpenSnapshot)
        Dim total As Single = 0
        ' RecordCount is checked first because MoveFirst fails on an empty recordset.
        If csgnRS.RecordCount > 0 Then
            csgnRS.MoveFirst()
            Do While Not csgnRS.EOF
                total = total + Val(csgnRS.Fields("InStkQty").Value & "")
                csgnRS.MoveNext()
            Loop
        End If
        csgnRS.Close()
        qd.Close()
        addCsgn = total
    End Function

    ''' <summary>
    ''' Retries Update after a failure, waiting about a second between tries. Because ntries is
    ''' checked before it is incremented, it makes five attempts and four waits before returning
    ''' False. The result is an untyped Object that callers compare to False.
    ''' </summary>
    Private Function UpdateRec(ByVal tbl As DAO.Recordset)
        Dim ntries As Integer = 0
        Do
            Try
                tbl.Update()
                Return True
            Catch ex As Exception
                If ntries > 3 Then
                    Return False
                Else
                    Call Delay()
                    ntries += 1
                End If
            End Try
        Loop
    End Function
    ''' <summary>
    ''' Same retry pattern as UpdateRec, around AddNew.
    ''' </summary>
    Private Function AddNewRec(ByVal tbl As DAO.Recordset)
        Dim ntries As Integer = 0
        Do
            Try
                tbl.AddNew()
                Return True
            Catch ex As Exception
                If ntries > 3 Then
                    Return False
                Else
                    Call Delay()
                    ntries += 1
                End If
            End Try
        Loop
    End Function

    ''' <summary>
    ''' Same retry pattern as UpdateRec, around Edit.
    ''' </summary>
    Private Function EditRec(ByVal tbl As DAO.Recordset)
        Dim ntries As Integer = 0
        Do
            Try
                tbl.Edit()
                Return True
            Catch ex As Exception
                If ntries > 3 Then
                    Return False
                Else
                    Call Delay()
                    ntries += 1
                End If
            End Try
        Loop
    End Function

    ''' <summary>
    ''' Same retry pattern as UpdateRec, around Delete.
    ''' </summary>
    Private Function DeleteRec(ByVal tbl As DAO.Recordset)
        Dim ntries As Integer = 0
        Do
            Try
                tbl.Delete()
                Return True
            Catch ex As Exception
                If ntries > 3 Then
                    Return False
                Else
                    Call Delay()
                    ntries += 1
                End If
            End Try
        Loop
    End Function

    ''' <summary>
    ''' Busy-waits until the time of day, rounded to whole seconds, changes, so a call lasts up to
    ''' about one second.
    ''' </summary>
    Private Sub Delay()
        Dim timeVal As Integer
        timeVal = Now.TimeOfDay.TotalSeconds
        Do While timeVal = CInt(Now.TimeOfDay.TotalSeconds)
        Loop
    End Sub
End Class
