' Saves an incoming customer order, given as a DataSet with a one-row Pbstrans header table and a
' Stktrans line table, into the Access databases under DBLocation through DAO, and returns the
' packing-slip number or an error text. It resolves the database folder, passes the order's XML to
' StoreOrder under a per-customer .XCO name, then opens VELVATIX.Mdb, PBO.Mdb and Online.Mdb and
' makes every record change inside one DBEngine transaction. A new slip takes the next slip and
' batch numbers from Info and adds a header. An existing slip first reverses its old lines'
' customer-order totals on Product and ProdCsgn and zeroes their BatchNo, then rewrites the sent
' lines, then deletes the lines still at zero. Per line it updates product order totals, optional
' Online Orders rows and a COInv invoice row, while accumulating tax buckets, sales, tax and
' profit that go onto the header just before commit.
Imports DAO
Partial Public Class PeachDB
    ''' <summary>
    ''' The result has three forms. Success returns the slip number as text. A rollback branch
    ''' returns plain "Error - ..." text. Any exception returns its message prefixed with "!".
    ''' DBLocation may be relative ("./..."), dot-separated, bare or empty, and is normalised below
    ''' before any file is touched.
    ''' </summary>
    Private Function UpdateCustomerOrder(ByVal ds As DataSet, ByVal DBLocation As String) As String
        Dim Pdb As New DAO.DBEngine
        ' This stays 0 until BeginTrans has run, and the Catch block only rolls back when it is
        ' -1. Failures in the path check, StoreOrder or database opening therefore return "!" text
        ' with no rollback.
        Dim errorTag As Integer = 0
        Dim rec As String

        Try

            ' A leading "./" makes the path relative to the application's base directory. For
            ' example, "./data/shop" becomes BaseDirectory & "data\shop", with forward slashes
            ' turned into backslashes.
            If Left(DBLocation, 2) = "./" Then
                DBLocation = System.AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If

            ' A non-empty location with no backslash is treated as dot-separated, and each "."
            ' becomes "\", so "data.shop" turns into "data\shop". A name with no dot, such as
            ' "pbsvb", only gains a leading "\" and so points at that folder in the current
            ' drive's root.
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
                For pos As Integer = 1 To Len(DBLocation)
                    If Mid(DBLocation, pos, 1) = "." Then Mid(DBLocation, pos, 1) = "\"
                Next
            End If
            ' An empty location falls back to the fixed folder c:\pbsvb.
            If DBLocation = "" Then DBLocation = "c:\pbsvb"
            Dim dt As New DataTable
            ' Stktrans holds one row per order line and Pbstrans the order header. Only row 0 of
            ' Pbstrans is ever read, so an empty header table fails at the first Rows(0) access
            ' and lands in the Catch.
            dt = ds.Tables("Stktrans")
            Dim pbstransDT As New DataTable
            pbstransDT = ds.Tables("Pbstrans")
            Dim xml As String
            ' The whole DataSet, header and lines together, is serialised once here for
            ' StoreOrder.
            xml = ds.GetXml

            ' GetFullPath resolves any "..\" or rooted part inside the customer code. A code that
            ' would land outside the Store folder then no longer starts with storeDir, and the
            ' order is refused before anything is written. The comparison ignores case, as Windows
            ' paths do.
            Dim storeDir As String = System.IO.Path.GetFullPath(DBLocation & "\Store\")
            Dim storeFile As String = System.IO.Path.GetFullPath(DBLocation & "\Store\" & pbstransDT.Rows(0).Item("CustCode") & ".XCO")
            If Not storeFile.StartsWith(storeDir, StringComparison.OrdinalIgnoreCase) Then
                Throw New System.Exception("Error - Invalid Customer Code - " & pbstransDT.Rows(0).Item("CustCode"))
            End If

            ' This runs before BeginTrans, so whatever StoreOrder does is not undone by the
            ' Rollback calls further down.
            StoreOrder(xml, DBLocation & "\Store\" & pbstransDT.Rows(0).Item("CustCode") & ".XCO")

            ' Opening a table by name gives a table-type recordset, which Seek needs together with
            ' the Index set below. VELVATIX.Mdb supplies Info, customer, Product, ProdCsgn and
            ' COInv, while PBO.Mdb supplies the transaction header and line tables.
            Dim pbsdb As Database = Pdb.OpenDatabase(DBLocation & "\VELVATIX.Mdb")
            Dim pbodb As Database = Pdb.OpenDatabase(DBLocation & "\PBO.Mdb")
            Dim pbsinfo As Recordset = pbsdb.OpenRecordset("VELVATIXInfo")
            Dim info As Recordset = pbsdb.OpenRecordset("Info")
            Dim customer As Recordset = pbsdb.OpenRecordset("customer")
            Dim product As Recordset = pbsdb.OpenRecordset("Product")
            Dim trans As Recordset = pbodb.OpenRecordset("VelvatixTrans")
            Dim stktrans As Recordset = pbodb.OpenRecordset("StkTrans")
            Dim CustGraph As Recordset = pbsdb.OpenRecordset("CustGrph")
            Dim ProdGraph As Recordset = pbsdb.OpenRecordset("ProdGrph")
            Dim PrdCsgn As Recordset = pbsdb.OpenRecordset("ProdCsgn")
            Dim Invoice As Recordset = pbsdb.OpenRecordset("COInv")
            ' This is a second cursor on StkTrans with the same UID index. It is used only for the
            ' invoice lookup inside the line loop, so its Seek leaves the stktrans cursor where it
            ' is.
            Dim pbostktrans As Recordset
            pbostktrans = pbodb.OpenRecordset("StkTrans")
            ' Each Index must be set before Seek is used on that recordset. ProdCsgn is later
            ' sought with both a part and an area, so its Part index covers both.
            PrdCsgn.Index = "Part"
            customer.Index = "CustCode"
            product.Index = "Part"
            trans.Index = "ID"
            stktrans.Index = "UID"
            pbostktrans.Index = "UID"
            CustGraph.Index = "CustCode"
            ProdGraph.Index = "Part"

            ' Online.Mdb's Orders table only receives rows for orders whose Status is not "open".
            Dim onlDB As Database = Pdb.OpenDatabase(DBLocation & "\Online.Mdb")
            Dim onlTrans As Recordset = onlDB.OpenRecordset("Orders")

            'start transaction
            Pdb.BeginTrans()
            ' From here on every failure must roll back, and the Catch block tests this flag to
            ' decide.
            errorTag = -1
            '--------------------------------------------------------------------------------------------------

            Dim Gstrate As Single
            Dim GSTINC As Short
            Dim Custcode, curArea, OrderNo, Packslip, Status As String
            Dim DueDate As DateTime
            Dim batch, Packslipno, InvNo As Long
            Dim commMkt As String
            Dim freight, taxF As Double

            pbsinfo.MoveFirst()
            ' Appending "" turns a Null field into an empty string, so Val yields 0 instead of
            ' failing. The same pattern recurs for every optional numeric field.
            Gstrate = Val(pbsinfo("TaxRateG").Value & "")
            GSTINC = pbsinfo("GSTIncPrice").Value
            Custcode = pbstransDT.Rows(0).Item("CustCode")
            ' OrderNo is a String filled from Val, so it holds only the leading number: "00123"
            ' becomes "123" and "A12" becomes "0". Only the Online Orders row uses this reduced
            ' value, while the header and line OrderNo fields read the raw item.
            OrderNo = Val(pbstransDT.Rows(0).Item("OrderNo"))
            Packslip = pbstransDT.Rows(0).Item("PackSlip")
            Status = pbstransDT.Rows(0).Item("Status")
            ' A due date that cannot convert to DateTime raises here, after BeginTrans, so the
            ' Catch block rolls the order back.
            DueDate = pbstransDT.Rows(0).Item("DueDate")
            curArea = pbstransDT.Rows(0).Item("Area")

            '---------------------------------------------------------------------------------------------------
            info.MoveFirst()
            Dim pbsdate As Date = info("Pbsdate").Value

            ' commMkt names the consignment warehouse only when CsgnYN is set. Left empty, it
            ' switches off every ProdCsgn update below.
            commMkt = Trim(info("CsgnWH").Value & "")
            If info("CsgnYN").Value = False Then commMkt = ""
            '//--------------get next packslip no from Info-------------------------------//

            If Val(Packslip) = 0 Then
                If EditRec(info) = False Then Throw New System.Exception("Error-Edit " & info.Name & "-" & errorMessage)
                Packslipno = Val(info("PackSlipNo").Value & "") + 1
                info("PackSlipNo").Value = Trim(Str(Packslipno))
                batch = Val(info("RecBatchNo").Value & "") + 1
                info("RecBatchNo").Value = Trim(Str(batch))
                If UpdateRec(info) = False Then Throw New System.Exception("Error-Update" & info.Name & "-" & errorMessage)

            Else
                ' An existing slip keeps its own number, and its batch is read from the header
                ' once the header is found.
                Packslipno = Val(Packslip)
            End If

            '------------------------- CUSTOMER File ----------------------------------'
            customer.Seek("=", Custcode)
            ' A missing customer rolls back everything, including the Info number bump. It then
            ' jumps straight to the return, bypassing the Catch, so the result is plain "Error -
            ' ..." text without the "!" prefix.
            If customer.NoMatch Then
                Pdb.Rollback()
                rec = "Error - No Matching Customer - " & Custcode
                GoTo endcustomerorder
            End If
            '--------------------------------------------------------------------------

            If Val(Packslip) > 0 Then
                ' Headers are keyed "CO" plus the slip number, the same ID that is written to the
                ' header and to its lines below.
                trans.Seek("=", "CO" & Trim(Packslip))
                If trans.NoMatch Then
                    Pdb.Rollback()
                    rec = "Error - No Matching Packing Slip - " & Trim(Packslip)
                    GoTo endcustomerorder
                End If
                ' A re-sent order keeps the header's BatchNo, which is then stamped again on every
                ' line rewritten in the loop.
                batch = Val(trans("BatchNo").Value & "")
                If EditRec(trans) = False Then Throw New System.Exception("Error-Edit " & trans.Name & "-" & errorMessage)
            Else
                ' A new slip gets a fresh header row, whose fields are filled from the header
                ' section onward.
                If AddNewRec(trans) = False Then Throw New System.Exception("Error-AddNew " & trans.Name & "-" & errorMessage)
            End If

            'REVERSE THE STOCK ON ORDER OF THE EXISTING LINES AND SET THEIR "BATCHNO" TO 0

            If Val(Packslip) > 0 Then
                Dim rst As Recordset
                Dim strsql As String
                Dim delPart As String
                Dim delSupp As Single
                ' Quotes in the slip number are doubled so it stays inside the SQL string literal.
                ' Every existing line of the slip is undone here: its Supp and Supp*Price come off
                ' the product's customer-order totals, and its BatchNo is set to 0. Lines
                ' rewritten below get the batch number back, so any still at 0 afterwards are
                ' deleted. Example: Supp 5 at Price 2 takes CustOrdQty from 12 to 7 and CustOrdVal
                ' from 30 to 20.
                strsql = "Select * from Stktrans where  ID='CO" & Replace(Trim(Packslip), "'", "''") & "'"
                rst = pbodb.OpenRecordset(strsql)
                ' RecordCount is checked first because MoveFirst on an empty recordset raises an
                ' error.
                If rst.RecordCount > 0 Then
                    rst.MoveFirst()
                    Do Until rst.EOF
                        delPart = Trim(rst("Part").Value & "")
                        delSupp = Val(rst("Supp").Value & "")
                        If delPart > "" Then
                            product.Seek("=", delPart)
                            If Not product.NoMatch Then
                                If EditRec(product) = False Then Throw New System.Exception("Error-Edit " & product.Name & "-" & errorMessage)

                                product("CustOrdQty").Value = Val(product("CustOrdQty").Value & "") - delSupp
                                product("CustOrdVal").Value = Val(product("CustOrdVal").Value & "") - delSupp * Val(rst("Price").Value & "")

                                ' LocalQty is recomputed as calcLocalQty less the reduced
                                ' customer-order quantity. LocalVal, by contrast, values InStkQty
                                ' at average cost, not LocalQty.
                                product("LocalQty").Value = calcLocalQty(delPart, product, info, PrdCsgn) - Val(product("CustOrdQty").Value & "")
                                product("LocalVal").Value = Val(product("InStkQty").Value & "") * Val(product("AveCost").Value & "")

                                If UpdateRec(product) = False Then Throw New System.Exception("Error-Update " & product.Name & "-" & errorMessage)

                                If commMkt > "" Then
                                    ' With no area on the order, the consignment warehouse stands
                                    ' in. curArea keeps that value for the rest of the call,
                                    ' including the line loop.
                                    If Trim(curArea) = "" Then curArea = commMkt
                                    PrdCsgn.Seek("=", delPart, curArea)
                                    If Not PrdCsgn.NoMatch Then
                                        ' There is one ProdCsgn row per part and area. A missing
                                        ' row is created with its key fields set before its
                                        ' quantities are adjusted.
                                        If EditRec(PrdCsgn) = False Then Throw New System.Exception("Error-Edit " & PrdCsgn.Name & "-" & errorMessage)
                                    Else
                                        If AddNewRec(PrdCsgn) = False Then Throw New System.Exception("Error-AddNew " & PrdCsgn.Name & "-" & errorMessage)
                                        PrdCsgn.Fields("Part").Value = delPart
                                        PrdCsgn.Fields("Area").Value = curArea
                                    End If

                                    ' Costs are seeded from the product only when the area row has
                                    ' none and the product's cost is positive, so existing area
                                    ' costs are not overwritten here.
                                    If Val(PrdCsgn.Fields("AveCost").Value & "") = 0 And Val(product.Fields("AveCost").Value & "") > 0 Then
                                        PrdCsgn.Fields("AveCost").Value = Val(product.Fields("AveCost").Value & "")
                                    End If
                                    If Val(PrdCsgn.Fields("LastCost").Value & "") = 0 And Val(product.Fields("LastCost").Value & "") > 0 Then
                                        PrdCsgn.Fields("LastCost").Value = Val(product.Fields("LastCost").Value & "")
                                    End If
                                    PrdCsgn.Fields("CustOrdQty").Value = Val(PrdCsgn.Fields("CustOrdQty").Value & "") - delSupp
                                    PrdCsgn.Fields("CustOrdVal").Value = Val(PrdCsgn.Fields("CustOrdVal").Value & "") - delSupp * Val(rst("Price").Value & "")
                                    ' Unlike the product row, the area's LocalQty is simply
                                    ' InStkQty less CustOrdQty.
                                    PrdCsgn.Fields("LocalQty").Value = Val(PrdCsgn.Fields("InStkQty").Value & "") - Val(PrdCsgn.Fields("CustOrdQty").Value & "")
                                    PrdCsgn.Fields("LocalVal").Value = Val(PrdCsgn.Fields("InStkQty").Value & "") * Val(PrdCsgn.Fields("AveCost").Value & "")
                                    If UpdateRec(PrdCsgn) = False Then Throw New System.Exception("Error-Update " & PrdCsgn.Name & "-" & errorMessage)
                                End If
                            End If
                        End If
                        ' Zeroing BatchNo marks the line as not yet re-sent, which the deletion
                        ' step after the line loop relies on.
                        EditRec(rst)
                        rst("BatchNo").Value = 0
                        UpdateRec(rst)
                        rst.MoveNext()
                    Loop
                End If
                rst.Close()
            End If

            '------------------------------------------------------------------------------------------------------'
            '-                                  TRANSACTION HEADER                                                -'
            '------------------------------------------------------------------------------------------------------'

            trans("CustCode").Value = Custcode
            ' A blank BillTo bills the ordering customer itself.
            If Trim(pbstransDT.Rows(0).Item("BillTo")) > "" Then trans("Billto").Value = pbstransDT.Rows(0).Item("BillTo") Else trans("Billto").Value = pbstransDT.Rows(0).Item("CustCode")
            If pbstransDT.Rows(0).Item("Name") > "" Then trans("Name").Value = pbstransDT.Rows(0).Item("Name")
            If pbstransDT.Rows(0).Item("Address1") > "" Then trans("Address1").Value = pbstransDT.Rows(0).Item("Address1")
            If pbstransDT.Rows(0).Item("Address2") > "" Then trans("Address2").Value = pbstransDT.Rows(0).Item("Address2")
            If pbstransDT.Rows(0).Item("Address3") > "" Then trans("Address3").Value = pbstransDT.Rows(0).Item("Address3")

            ' Delivery name and address fall back to the customer record when the order gives
            ' none. In that case Address3 also carries the postcode after a space.
            If pbstransDT.Rows(0).Item("DelName") > "" Then
                trans("DelNme").Value = pbstransDT.Rows(0).Item("DelName")
            Else
                If Trim(customer("Name").Value & " ") > "" Then trans("DelNme").Value = Trim(customer("Name").Value & "")
            End If

            ' Only DelAd1 decides the source. If it is blank, all three delivery lines come from
            ' the customer, even when DelAd2 or DelAd3 were sent.
            If pbstransDT.Rows(0).Item("DelAd1") > "" Then
                If pbstransDT.Rows(0).Item("DelAd1") > "" Then trans("DelAd1").Value = pbstransDT.Rows(0).Item("DelAd1")
                If pbstransDT.Rows(0).Item("DelAd2") > "" Then trans("DelAd2").Value = pbstransDT.Rows(0).Item("DelAd2")
                If pbstransDT.Rows(0).Item("DelAd3") > "" Then trans("DelAd3").Value = pbstransDT.Rows(0).Item("DelAd3")
            Else
                If Trim(customer("Address1").Value & "") > "" Then trans("DelAd1").Value = Trim(customer("Address1").Value & "")
                If Trim(customer("Address2").Value & "") > "" Then trans("DelAd2").Value = Trim(customer("Address2").Value & "")
                If Trim(customer("Address3").Value & "") > "" Then trans("DelAd3").Value = Trim(customer("Address3").Value & "") & " " & Trim(customer("PCode").Value & " ")
            End If

            ' Left(..., Size) cuts text to the field's defined length so an over-long value does
            ' not fail the update. Most text fields below are cut the same way.
            If pbstransDT.Rows(0).Item("OrderNo") > "" Then trans("OrderNo").Value = Left(pbstransDT.Rows(0).Item("OrderNo"), trans("OrderNo").Size)
            If Trim(customer("ABN").Value & "") > "" Then trans("ABN").Value = Left(Trim(customer("ABN").Value), customer("ABN").Size)
            ' Str puts a leading space before positive numbers, hence the Trim. An ID such as
            ' "CO1042" is the key that Seek and the StkTrans queries use.
            trans("PackSlip").Value = Trim(Str(Packslipno))
            trans("ID").Value = "CO" & Trim(Str(Packslipno))
            trans("TrnType").Value = "CO"
            trans("InvNo").Value = Trim(Str(InvNo))
            ' This is a string comparison, so an empty or "0" market code is skipped and anything
            ' sorting after "0" is copied.
            If Trim(customer("MktCode").Value & "") > "0" Then trans("EnterBy").Value = Left(Trim(customer("MktCode").Value), trans("EnterBy").Size)
            If Trim(pbstransDT.Rows(0).Item("SalesMan")) > "" Then trans("SalesMan").Value = Left(pbstransDT.Rows(0).Item("SalesMan"), trans("SalesMan").Size)
            If IsDate(pbstransDT.Rows(0).Item("DueDate")) Then trans("DueDate").Value = pbstransDT.Rows(0).Item("DueDate")
            trans("Date").Value = pbsdate
            If pbstransDT.Rows(0).Item("DueDate") > "" Then trans("ShipDate").Value = pbstransDT.Rows(0).Item("DueDate")
            trans("Source").Value = "ONLINE"
            ' New slips carry the fresh RecBatchNo, while re-sent ones keep the header's existing
            ' BatchNo.
            trans("BatchNo").Value = Trim(Str(batch))
            trans("VelvatixTime").Value = Now
            trans("UserID").Value = Left(pbstransDT.Rows(0).Item("UserID"), 10)
            trans("Status").Value = Left(pbstransDT.Rows(0).Item("Status"), 1)
            ' Only the first letter of Status matters here: "O..." marks the header OPEN and
            ' anything else FINAL. The online-order step below instead compares the whole Status
            ' with "open", ignoring case.
            If Left(Status, 1) = "O" Then trans("Reference").Value = "OPEN" Else trans("Reference").Value = "FINAL"
            If pbstransDT.Rows(0).Item("Area") > "" Then trans("Area").Value = pbstransDT.Rows(0).Item("Area")
            If pbstransDT.Rows(0).Item("Courier") > "" Then trans("Courier").Value = Left(pbstransDT.Rows(0).Item("Courier"), trans("Courier").Size)
            If pbstransDT.Rows(0).Item("ConNote") > "" Then trans("ConNote").Value = Left(pbstransDT.Rows(0).Item("ConNote"), trans("ConNote").Size)
            If pbstransDT.Rows(0).Item("Cartons") > "" Then trans("Cartons").Value = Left(pbstransDT.Rows(0).Item("Cartons"), trans("Cartons").Size)
            If pbstransDT.Rows(0).Item("Weight") > "" Then trans("Weight").Value = Left(pbstransDT.Rows(0).Item("Weight"), trans("Weight").Size)
            If pbstransDT.Rows(0).Item("Message") > "" Then trans("Message").Value = Left(pbstransDT.Rows(0).Item("Message"), trans("Message").Size)

            ' Freight is read from the header once, and its tax is added inside the loop with the
            ' first counted line.
            freight = Val(pbstransDT.Rows(0).Item("Freight"))

            Dim i As Integer
            Dim unitsSold As Integer
            Dim curstockcode As String
            Dim totcost As Double
            Dim sales, saletax As Double
            Dim taxH As Double
            Dim taxC, taxB, taxA As Double
            Dim linetotals As Double
            Dim profit As Double
            Dim Total, taxE, taxG As Double
            Dim taxD As Double

            ' All totals start at zero, are accumulated per counted line, and are written to the
            ' header after the loop.
            taxA = 0
            taxB = 0
            taxC = 0
            taxD = 0
            taxE = 0
            taxF = 0
            taxG = 0
            taxH = 0
            sales = 0
            totcost = 0
            saletax = 0
            Total = 0
            profit = 0
            unitsSold = 0


            '------------------------------------------------------------------------------------------------------'
            '-                          UPDATE INVOICE TRANSACTION FILE AND ORDER FILE                            -'
            '------------------------------------------------------------------------------------------------------'

            Dim totRec As Integer

            ' An empty line table gives -1, so the loop does not run. For an existing slip, all
            ' its old lines then stay at BatchNo 0 and are deleted below.
            totRec = dt.Rows.Count - 1

            For i = 0 To totRec

                curstockcode = Trim(dt.Rows(i).Item("Part"))

                ' A line with both Ord and Supp zero is skipped entirely: it is not written,
                ' counted or invoiced, so an existing line sent this way is later deleted.
                ' unitsSold counts lines, not units.
                If Val(dt.Rows(i).Item("Ord")) <> 0 Or Val(dt.Rows(i).Item("Supp")) <> 0 Then
                    unitsSold = unitsSold + 1

                    ' UID 0 means a new line. Otherwise the line must already exist in StkTrans,
                    ' and a missing UID rolls back the whole order and returns plain "Error - ..."
                    ' text.
                    If Val(dt.Rows(i).Item("UID")) = 0 Then
                        If AddNewRec(stktrans) = False Then Throw New System.Exception("Error-AddNew " & stktrans.Name & "-" & errorMessage)
                    Else
                        stktrans.Seek("=", Val(dt.Rows(i).Item("UID")))
                        If stktrans.NoMatch Then
                            Pdb.Rollback()
                            rec = "Error - No Matching Packing Slip UID - " & Trim(Val(dt.Rows(i).Item("UID")))
                            GoTo endcustomerorder
                        End If

                        If EditRec(stktrans) = False Then Throw New System.Exception("Error-EditRec " & stktrans.Name & "-" & errorMessage)

                    End If

                    If pbstransDT.Rows(0).Item("OrderNo") > "" Then stktrans("OrderNo").Value = pbstransDT.Rows(0).Item("OrderNo")
                    stktrans("Reference").Value = Custcode
                    stktrans("Source").Value = "ONLINE"
                    stktrans("Status").Value = Left(Status, 1)
                    ' lne is 1-based and counts every row of the table, skipped ones included, so
                    ' the numbers can have gaps. The invoice Lne below uses the 0-based i instead.
                    stktrans("lne").Value = i + 1
                    stktrans("Part").Value = curstockcode
                    stktrans("Ord").Value = Val(dt.Rows(i).Item("Ord"))
                    stktrans("Supp").Value = Val(dt.Rows(i).Item("Supp"))

                    If dt.Rows(i).Item("Description") > "0" Then stktrans("Desc").Value = Left(dt.Rows(i).Item("Description"), stktrans("Desc").Size)
                    If dt.Rows(i).Item("RefPart") > "0" Then stktrans("AltPart").Value = Left(dt.Rows(i).Item("RefPart"), stktrans("AltPart").Size)
                    stktrans("Price").Value = Val(dt.Rows(i).Item("Price"))
                    stktrans("RefPrice").Value = Val(dt.Rows(i).Item("RefPrice"))
                    ' Nett is valued on the supplied quantity, not the ordered one: Supp 3 at
                    ' Price 10 gives 30.
                    stktrans("Nett").Value = Val(dt.Rows(i).Item("Supp")) * Val(dt.Rows(i).Item("Price"))

                    ' Disc is only written when its text sorts after "0", so a blank or "0" leaves
                    ' the field as it was.
                    If Trim(dt.Rows(i).Item("Disc") & "") > "0" Then stktrans("Disc").Value = Trim(dt.Rows(i).Item("Disc") & "")

                    ' Tax is still Gstrate when saletax is added above. The F rate set further
                    ' down only reaches this line's SalesTax and, on the first counted line, the
                    ' freight tax.
                    Dim Tax As Single = Gstrate


                    ' Prices either exclude or include GST. At Gstrate 10 with an exclusive Price
                    ' 10, TaxPrice is 11, PreTaxPrice 10, and Nett 30 adds 30 to sales and 3 to
                    ' saletax. With an inclusive Price 11, PreTaxPrice is 10 and Nett 33 gives
                    ' linetotals 30, sales +30 and saletax +3. In both branches linetotals is the
                    ' line's pre-tax value.
                    If pbsinfo.Fields("GSTIncPrice").Value = False Then


                        stktrans("TaxPrice").Value = Val(dt.Rows(i).Item("Price")) * ((100 + Gstrate) / 100)
                        stktrans("PreTaxPrice").Value = Val(dt.Rows(i).Item("Price"))

                        linetotals = stktrans.Fields("Nett").Value
                        sales = sales + Val(stktrans("Nett").Value & "")
                        saletax = saletax + (stktrans.Fields("Nett").Value * Tax) / 100

                    Else
                        stktrans("TaxPrice").Value = Val(dt.Rows(i).Item("Price"))
                        stktrans("PreTaxPrice").Value = Val(dt.Rows(i).Item("Price")) / ((100 + Gstrate) / 100)


                        linetotals = stktrans.Fields("Nett").Value / ((100 + Gstrate) / 100)
                        sales = sales + (stktrans.Fields("Nett").Value / ((100 + Gstrate) / 100))
                        saletax = saletax + (stktrans.Fields("Nett").Value / ((100 + Tax) / 100)) * Tax / 100

                    End If

                    stktrans.Fields.Item("DueDate").Value = pbstransDT.Rows(0).Item("DueDate")
                    stktrans.Fields.Item("ShipDate").Value = pbstransDT.Rows(0).Item("DueDate")
                    stktrans.Fields.Item("BatchNo").Value = Trim(Str(batch))
                    ' Lines default to tax code G until the product supplies its own code.
                    stktrans.Fields.Item("TaxCode").Value = "G"

                    If curstockcode > "" Then
                        product.Seek("=", curstockcode)
                        If Not product.NoMatch Then
                            If product.Fields.Item("TaxCode").Value > "" Then stktrans.Fields.Item("TaxCode").Value = Trim(product.Fields.Item("TaxCode").Value & "")
                            If stktrans.Fields.Item("TaxCode").Value = "F" Then Tax = Val(pbsinfo("TaxRateF").Value & "")

                            ' Cost is the product's average cost at the time of the order. When
                            ' the part is not found, Cost, SalesTax and Profit are left as they
                            ' were on the line.
                            stktrans.Fields.Item("Cost").Value = Val(product.Fields.Item("AveCost").Value & "")

                            If Trim(product("Location").Value & "") > "" Then stktrans("Location").Value = Left(product("Location").Value & "", stktrans("Location").Size)

                            If Trim(product("GrpCode").Value & "") > "" Then stktrans("GrpCode").Value = Left(product("GrpCode").Value & "", stktrans("GrpCode").Size)

                            If Trim(product("SubGroup").Value & "") > "" Then stktrans("SubGroup").Value = Left(product("SubGroup").Value & "", stktrans("SubGroup").Size)

                            ' GSTINC holds the same GSTIncPrice flag that was tested above.
                            ' Example with Tax 10, Supp 3 and Cost 6: exclusive Price 10 gives
                            ' Nett 30, SalesTax 3 and Profit 3*(10-6) = 12. Inclusive Price 11
                            ' gives Nett 33, SalesTax 33/1.1*0.1 = 3 and Profit 3*(11-6) - 3 = 12.
                            If GSTINC = 0 Then
                                stktrans("SalesTax").Value = stktrans("Nett").Value * Tax / 100
                                stktrans("Profit").Value = stktrans("Supp").Value * (stktrans("Price").Value - stktrans("Cost").Value)
                            Else
                                stktrans("SalesTax").Value = (stktrans("Nett").Value / ((100 + Tax) / 100)) * Tax / 100
                                stktrans("Profit").Value = stktrans("Supp").Value * (stktrans("Price").Value - stktrans("Cost").Value) - stktrans("SalesTax").Value

                            End If

                            ' The new quantity is added back onto the totals that the reversal
                            ' step reduced. An existing line changed from Supp 5 to 8 therefore
                            ' nets +3 on CustOrdQty. The resulting LocalQty is copied onto the
                            ' line as InStkQty.
                            If EditRec(product) = False Then Throw New System.Exception("Error-Edi " & product.Name & "-" & errorMessage)

                            product("CustOrdQty").Value = Val(product("CustOrdQty").Value & "") + Val(stktrans("supp").Value & "")
                            product("CustOrdVal").Value = Val(product("CustOrdVal").Value & "") + (Val(stktrans("Supp").Value & "") * Val(stktrans("Price").Value & ""))


                            product("LocalQty").Value = calcLocalQty(curstockcode, product, info, PrdCsgn) - Val(product("CustOrdQty").Value & "")
                            product("LocalVal").Value = Val(product("InStkQty").Value & "") * Val(product("AveCost").Value & "")
                            stktrans("InStkQty").Value = Val(product("LocalQty").Value & "")

                            If UpdateRec(product) = False Then Throw New System.Exception("Error-Update " & product.Name & "-" & errorMessage)

                            'ADDED 1/5/2014 - for SOH locations per supplier.

                            If commMkt > "" Then
                                ' This repeats the area fallback and consignment update of the
                                ' reversal step, but adds this line's Supp and value instead of
                                ' subtracting them.
                                If Trim(curArea) = "" Then curArea = commMkt
                                PrdCsgn.Seek("=", curstockcode, curArea)
                                If Not PrdCsgn.NoMatch Then
                                    If EditRec(PrdCsgn) = False Then Throw New System.Exception("Error-Edit " & PrdCsgn.Name & "-" & errorMessage)
                                Else
                                    If AddNewRec(PrdCsgn) = False Then Throw New System.Exception("Error-AddNew " & PrdCsgn.Name & "-" & errorMessage)
                                    PrdCsgn.Fields("Part").Value = curstockcode
                                    PrdCsgn.Fields("Area").Value = curArea
                                End If

                                If Val(PrdCsgn.Fields("AveCost").Value & "") = 0 And Val(product.Fields("AveCost").Value & "") > 0 Then
                                    PrdCsgn.Fields("AveCost").Value = Val(product.Fields("AveCost").Value & "")
                                End If
                                If Val(PrdCsgn.Fields("LastCost").Value & "") = 0 And Val(product.Fields("LastCost").Value & "") > 0 Then
                                    PrdCsgn.Fields("LastCost").Value = Val(product.Fields("LastCost").Value & "")
                                End If
                                PrdCsgn.Fields("CustOrdQty").Value = Val(PrdCsgn.Fields("CustOrdQty").Value & "") + Val(stktrans("supp").Value & "")
                                PrdCsgn.Fields("CustOrdVal").Value = Val(PrdCsgn.Fields("CustOrdVal").Value & "") + (Val(stktrans("Supp").Value & "") * Val(stktrans("Price").Value & ""))
                                PrdCsgn.Fields("LocalQty").Value = Val(PrdCsgn.Fields("InStkQty").Value & "") - Val(PrdCsgn.Fields("CustOrdQty").Value & "")
                                PrdCsgn.Fields("LocalVal").Value = Val(PrdCsgn.Fields("InStkQty").Value & "") * Val(PrdCsgn.Fields("AveCost").Value & "")
                                If UpdateRec(PrdCsgn) = False Then Throw New System.Exception("Error-Update" & PrdCsgn.Name & "-" & errorMessage)
                            End If
                        End If

                    End If

                    ' Each counted line's pre-tax value goes into one of eight buckets by tax
                    ' code, and a code sorting outside "A" to "H" is counted under G. Every
                    ' counted line also adds to totcost.
                    Dim stocktax As String
                    stocktax = Trim(stktrans.Fields("TaxCode").Value)
                    If stocktax < "A" Or stocktax > "H" Then stocktax = "G"
                    If stocktax = "A" Then taxA = taxA + linetotals
                    If stocktax = "B" Then taxB = taxB + linetotals
                    If stocktax = "C" Then taxC = taxC + linetotals
                    If stocktax = "D" Then taxD = taxD + linetotals
                    If stocktax = "E" Then taxE = taxE + linetotals
                    If stocktax = "F" Then taxF = taxF + linetotals
                    If stocktax = "G" Then taxG = taxG + linetotals
                    If stocktax = "H" Then taxH = taxH + linetotals
                    totcost = totcost + linetotals
                    stktrans.Fields.Item("PartsLabour").Value = "P"
                    ' Val with "" appended reads an unset Profit as 0, so a line whose part was
                    ' not found adds nothing new unless it already held a profit.
                    profit = profit + Val(stktrans.Fields("Profit").Value & "")
                    ' The freight's tax is added once, with the first counted line.
                    If unitsSold = 1 Then
                        If pbsinfo.Fields("GSTIncPrice").Value = False Then saletax = saletax + (freight * Tax / 100) Else saletax = saletax + (freight / ((100 + Tax) / 100)) * Tax / 100
                    End If
                    ' Total is reassigned on every counted line, so after the loop it holds sales
                    ' plus all tax plus freight. With no counted line it stays 0.
                    Total = sales + saletax + freight

                    ' These fields tie the line to its header through the CO slip ID.
                    stktrans.Fields.Item("ID").Value = "CO" & Trim(Str(Packslipno))
                    stktrans.Fields.Item("PackSlip").Value = Trim(Str(Packslipno))
                    stktrans.Fields.Item("TrnType").Value = "CO"
                    stktrans.Fields.Item("Hour").Value = Hour(Now)

                    If Trim(pbstransDT.Rows(0).Item("UserID")) > "" Then stktrans.Fields.Item("UserID").Value = Left(pbstransDT.Rows(0).Item("UserID"), stktrans.Fields.Item("UserID").Size)
                    If Trim(pbstransDT.Rows(0).Item("SalesMan")) > "" Then stktrans.Fields.Item("Salesman").Value = Left(pbstransDT.Rows(0).Item("Salesman"), 10)
                    stktrans.Fields.Item("EnteredFrom").Value = "CO"
                    If pbstransDT.Rows(0).Item("Area") > "" Then stktrans.Fields.Item("FromArea").Value = Left(pbstransDT.Rows(0).Item("Area"), stktrans.Fields.Item("FromArea").Size)


                    'start update onlinestores
                    '--------------------------------------------------------------------------------------------------

                    If LCase(Status) <> "open" Then
                        If AddNewRec(onlTrans) = False Then Throw New System.Exception("Error-Update " & onlTrans.Name & "-" & errorMessage)
                        onlTrans.Fields("CustCode").Value = Custcode
                        If OrderNo > "" Then onlTrans.Fields("OrderNo").Value = Trim(OrderNo)
                        onlTrans.Fields("PackSlip").Value = Trim(Str(Packslipno))
                        onlTrans.Fields("Date").Value = Now.Date
                        If curstockcode > "" Then onlTrans.Fields("Part").Value = curstockcode
                        ' Appending a space keeps Trim working on a Null. The ">= "!"" test only
                        ' passes when the trimmed text starts with a printable character, and the
                        ' text is cut to 120 characters.
                        If Trim(stktrans.Fields("Desc").Value & " ") >= "!" Then onlTrans.Fields("Description").Value = Left(Trim(stktrans.Fields("Desc").Value & " "), 120)
                        onlTrans.Fields("Ord").Value = Val(stktrans.Fields("Ord").Value & "")
                        onlTrans.Fields("Price").Value = Val(stktrans.Fields("Price").Value & "")
                        onlTrans.Fields("Nett").Value = Val(stktrans.Fields("Nett").Value & "")
                        If UpdateRec(onlTrans) = False Then Throw New System.Exception("Error-Update " & onlTrans.Name & "-" & errorMessage)
                    End If

                    'end of update onlinestores

                    If UpdateRec(stktrans) = False Then Throw New System.Exception("Error-Update " & stktrans.Name & "-" & errorMessage)

                    ' An invoice row is only edited when the slip is being re-sent and the line's
                    ' UID is found in StkTrans.
                    If Val(dt.Rows(i).Item("UID")) > 0 And Val(pbstransDT.Rows(0).Item("PackSlip")) > 0 Then
                        pbostktrans.Seek("=", Val(dt.Rows(i).Item("UID")))
                        If pbostktrans.NoMatch Then
                            AddNewRec(Invoice)
                        Else
                            ' The slip's customer invoice row for this part; without one a row is added.
                            Dim invoiceQd As QueryDef = pbsdb.CreateQueryDef("", "PARAMETERS pPackSlip Text ( 255 ), pPart Text ( 255 ); SELECT * FROM COInv WHERE PackSlip = pPackSlip AND Part = pPart")
                            ' Parameters keep the slip and part values out of the SQL text, so
                            ' quotes in them need no escaping.
                            invoiceQd.Parameters("pPackSlip").Value = pbstransDT.Rows(0).Item("PackSlip")
                            invoiceQd.Parameters("pPart").Value = Trim(dt.Rows(i).Item("Part"))
                            ' The table recordset is closed and replaced by the query result. From
                            ' then on Invoice is that query recordset, both for later lines and
                            ' for the final Close.
                            Invoice.Close()
                            Invoice = invoiceQd.OpenRecordset()
                            If Invoice.EOF Then AddNewRec(Invoice) Else EditRec(Invoice)
                        End If
                    Else
                        AddNewRec(Invoice)
                    End If
                    'Invoice fields
                    If pbstransDT.Rows(0).Item("CustCode") > "" Then Invoice.Fields("CustCode").Value = pbstransDT.Rows(0).Item("CustCode")
                    If pbstransDT.Rows(0).Item("PackSlip") > "" Then Invoice.Fields("PackSlip").Value = pbstransDT.Rows(0).Item("PackSlip")
                    If pbstransDT.Rows(0).Item("OrderNo") > "" Then Invoice.Fields("OrderNumber").Value = pbstransDT.Rows(0).Item("OrderNo")
                    If Trim(Str(InvNo)) > "" Then Invoice.Fields("InvoiceNumber").Value = Trim(Str(InvNo))

                    If dt.Rows(i).Item("Part") > "" Then Invoice.Fields("Part").Value = Trim(dt.Rows(i).Item("Part"))
                    ' The description gets a trailing "*" before being cut to the field size.
                    If dt.Rows(i).Item("Description") > "" Then Invoice.Fields("Description").Value = Left(Trim(dt.Rows(i).Item("Description")) & "*", Invoice.Fields("Description").Size)
                    If dt.Rows(i).Item("RefPart") > "" Then Invoice.Fields("CustomerPart").Value = dt.Rows(i).Item("RefPart")
                    If IsDate(DueDate) Then Invoice.Fields("DateOrdered").Value = DueDate
                    Invoice.Fields("QtyOrdered").Value = Val(dt.Rows(i).Item("Ord") & "")
                    Invoice.Fields("QtySupplied").Value = Val(dt.Rows(i).Item("Supp") & "")
                    Invoice.Fields("PriceOrdered").Value = Val(dt.Rows(i).Item("Price") & "")
                    Invoice.Fields("PriceSupplied").Value = Val(dt.Rows(i).Item("Price") & "")
                    ' Lne here is the 0-based row index, one less than the line's lne in StkTrans.
                    Invoice.Fields("Lne").Value = i
                    UpdateRec(Invoice)

                End If
            Next


            'CHECK AND DELETES ANY ITEMS FROM STKTRANS WHERE "BATCHNO"="0"

            If Val(Packslip) > 0 Then
                Dim rst As Recordset
                Dim strsql As String
                ' Lines of the old slip that the loop did not rewrite still have BatchNo 0 and are
                ' deleted. Example: old lines with UIDs 7, 8 and 9 and an order that sends 7 and 9
                ' leaves 8 at 0, so 8 is removed.
                strsql = "Select * from Stktrans where  ID='CO" & Replace(Trim(Packslip), "'", "''") & "' and BatchNo=0 "
                rst = pbodb.OpenRecordset(strsql)
                If rst.RecordCount > 0 Then
                    rst.MoveFirst()
                    Do Until rst.EOF
                        DeleteRec(rst)
                        rst.MoveNext()
                    Loop
                End If
                rst.Close()
            End If
            'End of Deletion of items from Stktrans where "batchno"=0
            '------------------------------------------------------------------------------------------------------'
            '-                                  UPDATE TRANSACTION FILE                                           -'
            '------------------------------------------------------------------------------------------------------'

            trans("Period").Value = Val(info("PeriodNo").Value & "")
            trans("Year").Value = Val(info("YearNo").Value & "")
            trans("EnteredFrom").Value = "CO"

            'Add totals
            trans("TaxA").Value = taxA
            trans("TaxB").Value = taxB
            trans("TaxC").Value = taxC
            trans("TaxD").Value = taxD
            trans("TaxE").Value = taxE
            trans("TaxF").Value = taxF
            trans("TaxG").Value = taxG
            trans("TaxH").Value = taxH

            ' Parts is the sum of the pre-tax line values. COGS is derived as sales less profit,
            ' so sales 30 and profit 12 give 18.
            trans("Parts").Value = totcost
            trans("Items").Value = unitsSold
            trans("Profit").Value = profit
            trans("SubTotal").Value = sales
            trans("COGS").Value = sales - profit

            'Add tax
            trans("Freight").Value = freight 'freight
            ' Both tax fields receive the same accumulated figure.
            trans("GST").Value = saletax 'gst
            trans("SalesTax").Value = saletax 'gst

            trans("Total").Value = Total

            'Add paid
            trans("Paid").Value = Val(pbstransDT.Rows(0).Item("Paid"))
            ' Paid, Tendered and Change come straight from the order. Unpaid is then Total less
            ' Paid, for example 34 - 20 = 14.
            trans("Tendered").Value = Val(pbstransDT.Rows(0).Item("Tendered"))
            trans("Change").Value = Val(pbstransDT.Rows(0).Item("Change"))

            'Add remaining to pay
            trans("Unpaid").Value = trans("Total").Value - trans("Paid").Value

            If pbstransDT.Rows(0).Item("InvoicedBy") > "" Then trans("InvoicedBy").Value = Left(pbstransDT.Rows(0).Item("InvoicedBy"), trans("InvoicedBy").Size)
            If pbstransDT.Rows(0).Item("PackedBy") > "" Then trans("PackedBy").Value = Left(pbstransDT.Rows(0).Item("PackedBy"), trans("PackedBy").Size)
            If pbstransDT.Rows(0).Item("CheckedBy") > "" Then trans("CheckedBy").Value = Left(pbstransDT.Rows(0).Item("CheckedBy"), trans("CheckedBy").Size)

            If pbstransDT.Rows(0).Item("GLCode") > "" Then trans("GLCode").Value = pbstransDT.Rows(0).Item("GLCode")
            If pbstransDT.Rows(0).Item("DeptCode") > "" Then trans("DeptCode").Value = pbstransDT.Rows(0).Item("DeptCode")
            If pbstransDT.Rows(0).Item("PayDays") > "" Then trans("PayDays").Value = pbstransDT.Rows(0).Item("PayDays")
            If IsDate(pbstransDT.Rows(0).Item("PayDate")) Then trans("PayDate").Value = pbstransDT.Rows(0).Item("PayDate")

            'set Comm rate and amount only if have some values
            If Val(pbstransDT.Rows(0).Item("CommRate")) > 0 Then trans("CommRate").Value = pbstransDT.Rows(0).Item("CommRate")
            If Val(pbstransDT.Rows(0).Item("CommAmount")) > 0 Then trans("CommAmount").Value = pbstransDT.Rows(0).Item("CommAmount")

            'set cash disc rate and amont only if some values exist
            If Val(pbstransDT.Rows(0).Item("CashDiscRate")) > 0 Then trans("CashDiscRate").Value = pbstransDT.Rows(0).Item("CashDiscRate")
            If Val(pbstransDT.Rows(0).Item("CashDiscAmount")) > 0 Then trans("CashDiscAmount").Value = pbstransDT.Rows(0).Item("CashDiscAmount")

            ' The header is saved last, once all totals are known. The commit then makes every
            ' change since BeginTrans permanent together.
            If UpdateRec(trans) = False Then Throw New System.Exception("Error-Update " & trans.Name & "-" & errorMessage)
            'commit transaction
            '------------------
            Pdb.CommitTrans(0)
            ' Recordsets are closed before the databases they belong to.
            pbsinfo.Close()
            info.Close()
            customer.Close()
            product.Close()
            trans.Close()
            stktrans.Close()
            CustGraph.Close()
            ProdGraph.Close()
            PrdCsgn.Close()
            Invoice.Close()
            pbostktrans.Close()
            pbsdb.Close()
            pbodb.Close()
            onlTrans.Close()
            onlDB.Close()
            ' Success returns just the slip number, for example "1042".
            rec = Trim(Str(Packslipno))

            '-----------------------------------------------------------------'
        Catch ex As System.Exception
            ' The rollback only runs when the transaction was started, and the exception message
            ' is returned with "!" in front.
            If errorTag = -1 Then Pdb.Rollback()
            rec = "!" & ex.Message
        End Try
' This is the target of the rollback branches, which have already set rec.
endcustomerorder:

        '--------------------------------------------------
        Return rec
        '-------------------------------------------------
    End Function

End Class
