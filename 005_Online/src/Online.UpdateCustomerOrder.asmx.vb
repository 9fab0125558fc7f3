Partial Public Class Online
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Saves one online customer order taken from ds, where row 0 of table "Pbstrans" is the order
    ''' header and the rows of table "Stktrans" are its lines. Inside one DAO transaction it writes
    ''' the "CO" ledger header, the stock transaction lines, the product and consignment order
    ''' totals, and rows in Orders and COInv. An existing packing slip is edited by reversing its
    ''' old lines first. It returns the packing slip number as text on success, or a message
    ''' starting with "!" on any failure.
    ''' </summary>
    Public Function UpdateCustomerOrder(ByVal ds As DataSet, ByVal DBLocation As String) As String
        Dim BatchNo, InvNo As Long
        Dim ws As New DAO.DBEngine
        ' Set to -1 right after BeginTrans, so the Catch block rolls back only when a transaction
        ' was really started; a failure while opening databases skips the rollback.
        Dim TransactionStarted As Integer = 0
        Dim area As String
        Dim StartPos As Integer
        Dim tb1, dbi, tbd, rsProdCsgn As DAO.Recordset
        Dim RefNo, CustCode As String
        Dim tbcust As DAO.Recordset
        Dim OrderXml As String
        Dim DueDate As Date
        Dim Freight As Double
        Dim GSTIncP As Short
        Dim SlipID As String
        Dim tbi As DAO.Recordset
        Dim Taxable As Double
        Dim OldPart As String
        Dim OldQty As Single
        Dim dbOnline As DAO.Database
        Dim rsOrders As DAO.Recordset
        Dim SlipNo, SlipCode As String
        Dim NewSlipNo As Long
        Dim ItemsRef As String
        Dim dbDat2 As DAO.Database
        Dim InvDate As Date
        Dim dbDat As DAO.Database
        Dim tb3, tbt_Ledger As DAO.Recordset
        Dim TC As DAO.Recordset
        Dim TaxRateF As Single
        Dim tbpr As DAO.Recordset
        Dim X As Integer
        Dim Status As String
        Dim tbs As DAO.Recordset
        Dim TaxIncPrice As Single
        Dim Taxcode, Ref As String

        Try
            ' A path beginning "./" is resolved against the application base directory:
            ' "./data/co" becomes BaseDirectory & "data/co", and its slashes are then turned into
            ' backslashes.
            If Left(DBLocation, 2) = "./" Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            ' A non-empty value with no backslash is treated as a dotted path, and each dot
            ' becomes a backslash. "d.pbs" becomes "d\pbs", while "pbs" has no dot and first gets
            ' a leading backslash, giving "\pbs".
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
                For StartPos = 1 To Len(DBLocation)
                    If Mid(DBLocation, StartPos, 1) = "." Then
                        ' The Mid statement overwrites one character in place, so the string
                        ' length and the loop bound stay valid.
                        Mid(DBLocation, StartPos, 1) = "\"
                    End If
                Next
            End If
            ' An empty location falls back to the fixed default folder, so the file names below
            ' always get a folder prefix.
            If DBLocation = "" Then DBLocation = "c:\pbsvb"

            ' Only the DataTable taken from ds is used, so the instance created by New is replaced
            ' at once. If ds has no table of this name, ds.Tables returns Nothing, and the first
            ' row access throws into the Catch block.
            Dim TranDs As New DataTable
            TranDs = ds.Tables("Stktrans")
            ' Only row 0 of this header table is ever read; any further rows are ignored.
            Dim VelvatixDs As New DataTable
            VelvatixDs = ds.Tables("Pbstrans")

            dbDat = ws.OpenDatabase(DBLocation & "\VELVATIX.Mdb", False, False, ";pwd=" & dbPwd)
            dbDat2 = ws.OpenDatabase(DBLocation & "\PBO.Mdb", False, False, ";pwd=" & dbPwd)
            tb3 = dbDat.OpenRecordset("VELVATIXInfo")
            tbi = dbDat.OpenRecordset("Info")
            tbcust = dbDat.OpenRecordset("customer")
            tbpr = dbDat.OpenRecordset("Product")
            tbt_Ledger = dbDat2.OpenRecordset("VelvatixTrans")
            tbs = dbDat2.OpenRecordset("StkTrans")
            tb1 = dbDat.OpenRecordset("CustGrph")
            TC = dbDat.OpenRecordset("ProdGrph")
            rsProdCsgn = dbDat.OpenRecordset("ProdCsgn")
            dbi = dbDat.OpenRecordset("COInv")
            ' This second StkTrans recordset is used only to Seek whether a UID exists, so the
            ' cursor and edit buffer of tbs are left undisturbed.
            tbd = dbDat2.OpenRecordset("StkTrans") 'For Reading only
            ' Seek on a table-type recordset needs an Index set first. For rsProdCsgn, the Seek
            ' calls pass both a part and an area.
            rsProdCsgn.Index = "Part"
            tbcust.Index = "CustCode"
            tbpr.Index = "Part"
            tbt_Ledger.Index = "ID"
            tbs.Index = "UID"
            tbd.Index = "UID"
            tb1.Index = "CustCode"
            TC.Index = "Part"
            dbOnline = ws.OpenDatabase(DBLocation & "\Online.Mdb", False, False, ";pwd=" & dbPwd)
            rsOrders = dbOnline.OpenRecordset("Orders")

            ws.BeginTrans() : TransactionStarted = -1
            tb3.MoveFirst()
            ' The first settings row supplies the general tax rate as a percentage. GSTIncPrice
            ' says whether the submitted prices already include tax.
            TaxRateF = Val(tb3.Fields("TaxRateG").Value & "")
            GSTIncP = tb3.Fields("GSTIncPrice").Value
            CustCode = VelvatixDs.Rows(0).Item("CustCode")
            ' Val keeps only the leading number before the result is stored as text: "123A"
            ' becomes "123" and "PO-5" becomes "0".
            SlipNo = Val(VelvatixDs.Rows(0).Item("OrderNo"))
            SlipCode = VelvatixDs.Rows(0).Item("PackSlip")
            Status = VelvatixDs.Rows(0).Item("Status")
            DueDate = VelvatixDs.Rows(0).Item("DueDate")
            area = VelvatixDs.Rows(0).Item("Area")
            tbi.MoveFirst()
            InvDate = tbi.Fields("Pbsdate").Value
            RefNo = (Trim(tbi.Fields("CsgnWH").Value & ""))
            ' RefNo stays non-empty only when CsgnYN is set, and a non-empty RefNo is what turns
            ' on the rsProdCsgn updates below.
            If tbi.Fields("CsgnYN").Value = False Then RefNo = ""
            ' A PackSlip value of zero or a non-numeric one means a new order. The slip and batch
            ' counters in Info are each raised by one, for example PackSlipNo "1041" gives slip
            ' 1042. Because this happens inside the transaction, a later rollback restores the
            ' counters.
            If Val(SlipCode) = 0 Then
                If EditRec(tbi) = False Then
                    Throw New Exception("Error-Edit " & tbi.Name & "-" & errorMessage)
                End If
                NewSlipNo = Val(tbi.Fields("PackSlipNo").Value & "") + 1
                tbi.Fields("PackSlipNo").Value = Trim(Str(NewSlipNo))
                BatchNo = Val(tbi.Fields("RecBatchNo").Value & "") + 1
                tbi.Fields("RecBatchNo").Value = Trim(Str(BatchNo))
                If UpdateRec(tbi) = False Then
                    Throw New Exception("Error-Update" & tbi.Name & "-" & errorMessage)
                End If
            Else
                NewSlipNo = Val(SlipCode)
            End If

            ' The whole incoming dataset is saved as <slip>.XCO under Store before the customer or
            ' slip checks, so rejected submissions also leave a file.
            OrderXml = ds.GetXml()
            StoreOrder(OrderXml, DBLocation & "\Store\" & Trim(Str(NewSlipNo)) & ".XCO")

            'Check for Customer
            tbcust.Seek("=", CustCode)
            ' An unknown customer rejects the whole order. The caller sees the leading "!" and the
            ' customer code.
            If tbcust.NoMatch = True Then
                ws.Rollback()
                UpdateCustomerOrder = "!" & "Error - No Matching Customer - " & CustCode : Exit Function
            End If
            If Val(SlipCode) > 0 Then
                SlipID = "CO" & Trim(SlipCode)
                tbt_Ledger.Seek("=", SlipID)
                If tbt_Ledger.NoMatch = True Then
                    ws.Rollback()
                    UpdateCustomerOrder = "!" & "Error - No Matching Packing Slip - " & Trim(SlipCode) : Exit Function
                End If
                BatchNo = Val((tbt_Ledger.Fields("BatchNo").Value & ""))
                If EditRec(tbt_Ledger) = False Then Throw New Exception("Error-Edit " & tbt_Ledger.Name & "-" & errorMessage)
            Else
                If AddNewRec(tbt_Ledger) = False Then Throw New Exception("Error-AddNew " & tbt_Ledger.Name & "-" & errorMessage)
            End If
            'Update stktrans transactions - if deleting lines
            If Val(SlipCode) > 0 Then
                Dim SqlStr As String
                ' Single quotes in the slip code are doubled, so the code sits inside the SQL
                ' string literal as one value.
                SqlStr = "Select * from Stktrans where  ID='CO" & Replace(Trim(SlipCode), "'", "''") & "'"
                Dim rsX As DAO.Recordset
                rsX = dbDat2.OpenRecordset(SqlStr)
                ' RecordCount is checked before MoveFirst, because MoveFirst on an empty recordset
                ' raises an error.
                If rsX.RecordCount > 0 Then
                    rsX.MoveFirst()
                    Do While rsX.EOF = False
                        OldPart = Trim(rsX.Fields("Part").Value & "")
                        OldQty = Val(rsX.Fields("Supp").Value & "")
                        If OldPart > "" Then
                            tbpr.Seek("=", OldPart)
                            If tbpr.NoMatch = False Then
                                'Update product sales
                                If EditRec(tbpr) = False Then
                                    Throw New Exception("Error-Edit " & tbpr.Name & "-" & errorMessage)
                                End If
                                ' This takes back the old line's quantity and value. With
                                ' CustOrdQty 10, old Supp 3 and Price 5, the quantity becomes 7
                                ' and CustOrdVal falls by 15.
                                tbpr.Fields("CustOrdQty").Value = Val((tbpr.Fields("CustOrdQty").Value & "")) - OldQty
                                tbpr.Fields("CustOrdVal").Value = Val((tbpr.Fields("CustOrdVal").Value & "")) - (OldQty * Val((rsX.Fields("Price").Value & "")))
                                ' LocalQty is calcLocalQty's figure minus the updated CustOrdQty.
                                ' calcLocalQty is also given Info and rsProdCsgn. LocalVal is
                                ' recomputed from InStkQty times AveCost.
                                tbpr.Fields("LocalQty").Value = ((calcLocalQty(OldPart, tbpr, tbi, rsProdCsgn)) - Val((tbpr.Fields("CustOrdQty").Value & "")))
                                tbpr.Fields("LocalVal").Value = Val((tbpr.Fields("InStkQty").Value & "")) * Val((tbpr.Fields("AveCost").Value & ""))
                                If UpdateRec(tbpr) = False Then
                                    Throw New Exception("Error-Update " & tbpr.Name & "-" & errorMessage)
                                End If
                                ' Consignment stock is keyed by part and area. The order's Area is
                                ' used, falling back to RefNo when it is blank, and a missing
                                ' part/area row is created with those keys.
                                If RefNo > "" Then
                                    If Trim(area) = "" Then area = RefNo
                                    rsProdCsgn.Seek("=", OldPart, area)
                                    If rsProdCsgn.NoMatch = False Then
                                        If EditRec(rsProdCsgn) = False Then
                                            Throw New Exception("Error-Edit " & rsProdCsgn.Name & "-" & errorMessage)
                                        End If
                                    Else
                                        If AddNewRec(rsProdCsgn) = False Then
                                            Throw New Exception("Error-AddNew " & rsProdCsgn.Name & "-" & errorMessage)
                                        End If
                                        rsProdCsgn.Fields("Part").Value = OldPart
                                        rsProdCsgn.Fields("Area").Value = area
                                    End If
                                    If Val((rsProdCsgn.Fields("AveCost").Value & "")) = 0 And Val((tbpr.Fields("AveCost").Value & "")) > 0 Then rsProdCsgn.Fields("AveCost").Value = Val((tbpr.Fields("AveCost").Value & ""))
                                    If Val((rsProdCsgn.Fields("LastCost").Value & "")) = 0 And Val((tbpr.Fields("LastCost").Value & "")) > 0 Then rsProdCsgn.Fields("LastCost").Value = Val((tbpr.Fields("LastCost").Value & ""))
                                    rsProdCsgn.Fields("CustOrdQty").Value = Val((rsProdCsgn.Fields("CustOrdQty").Value & "")) - OldQty
                                    rsProdCsgn.Fields("CustOrdVal").Value = Val((rsProdCsgn.Fields("CustOrdVal").Value & "")) - (OldQty * Val((rsX.Fields("Price").Value & "")))
                                    ' Unlike the product row, consignment LocalQty is simply its
                                    ' own InStkQty minus its own CustOrdQty.
                                    rsProdCsgn.Fields("LocalQty").Value = Val((rsProdCsgn.Fields("InStkQty").Value & "")) - Val((rsProdCsgn.Fields("CustOrdQty").Value & ""))
                                    rsProdCsgn.Fields("LocalVal").Value = Val((rsProdCsgn.Fields("InStkQty").Value & "")) * Val((rsProdCsgn.Fields("AveCost").Value & ""))
                                    If UpdateRec(rsProdCsgn) = False Then
                                        Throw New Exception("Error-Update " & rsProdCsgn.Name & "-" & errorMessage)
                                    End If
                                End If
                            End If
                        End If
                        ' BatchNo 0 marks the old line as pending deletion unless the main loop
                        ' rewrites it.
                        EditRec(rsX)
                        rsX.Fields("BatchNo").Value = 0
                        UpdateRec(rsX)
                        rsX.MoveNext()
                    Loop
                End If
                rsX.Close()
            End If

            tbt_Ledger.Fields("CustCode").Value = CustCode
            ' Bill-to falls back to the customer code when the order leaves it blank.
            If Trim(VelvatixDs.Rows(0).Item("BillTo")) > "" Then tbt_Ledger.Fields("Billto").Value = VelvatixDs.Rows(0).Item("BillTo") Else tbt_Ledger.Fields("Billto").Value = VelvatixDs.Rows(0).Item("CustCode")
            ' Only non-empty incoming values overwrite fields, so an edited slip keeps its stored
            ' name and address when those are sent blank.
            If VelvatixDs.Rows(0).Item("Name") > "" Then tbt_Ledger.Fields("Name").Value = VelvatixDs.Rows(0).Item("Name")
            If VelvatixDs.Rows(0).Item("Address1") > "" Then tbt_Ledger.Fields("Address1").Value = VelvatixDs.Rows(0).Item("Address1")
            If VelvatixDs.Rows(0).Item("Address2") > "" Then tbt_Ledger.Fields("Address2").Value = VelvatixDs.Rows(0).Item("Address2")
            If VelvatixDs.Rows(0).Item("Address3") > "" Then tbt_Ledger.Fields("Address3").Value = VelvatixDs.Rows(0).Item("Address3")

            ' The delivery name falls back to the customer master's Name. The field name "DelNme"
            ' is spelled as the table column.
            If VelvatixDs.Rows(0).Item("DelName") > "" Then
                tbt_Ledger.Fields("DelNme").Value = VelvatixDs.Rows(0).Item("DelName")
            Else
                If Trim((tbcust.Fields("Name").Value & " ")) > "" Then tbt_Ledger.Fields("DelNme").Value = Trim((tbcust.Fields("Name").Value & ""))
            End If

            ' The three delivery lines are taken from the order only when DelAd1 is given.
            ' Otherwise all three come from the customer master, with PCode appended to the third
            ' line.
            If VelvatixDs.Rows(0).Item("DelAd1") > "" Then
                If VelvatixDs.Rows(0).Item("DelAd1") > "" Then tbt_Ledger.Fields("DelAd1").Value = VelvatixDs.Rows(0).Item("DelAd1")
                If VelvatixDs.Rows(0).Item("DelAd2") > "" Then tbt_Ledger.Fields("DelAd2").Value = VelvatixDs.Rows(0).Item("DelAd2")
                If VelvatixDs.Rows(0).Item("DelAd3") > "" Then tbt_Ledger.Fields("DelAd3").Value = VelvatixDs.Rows(0).Item("DelAd3")
            Else
                If Trim((tbcust.Fields("Address1").Value & "")) > "" Then tbt_Ledger.Fields("DelAd1").Value = Trim((tbcust.Fields("Address1").Value & ""))
                If Trim((tbcust.Fields("Address2").Value & "")) > "" Then tbt_Ledger.Fields("DelAd2").Value = Trim((tbcust.Fields("Address2").Value & ""))
                If Trim((tbcust.Fields("Address3").Value & "")) > "" Then tbt_Ledger.Fields("DelAd3").Value = Trim((tbcust.Fields("Address3").Value & "")) & " " & Trim((tbcust.Fields("PCode").Value & " "))
            End If
            If VelvatixDs.Rows(0).Item("OrderNo") > "" Then
                ' Left to the column Size keeps long order numbers within the field width. The
                ' same guard is used for the other text fields below.
                tbt_Ledger.Fields("OrderNo").Value = Left(VelvatixDs.Rows(0).Item("OrderNo"), tbt_Ledger.Fields("OrderNo").Size)
            End If
            ' The length limit here comes from the customer table's ABN column, not the ledger's.
            If Trim((tbcust.Fields("ABN").Value & "")) > "" Then tbt_Ledger.Fields("ABN").Value = Left(Trim(tbcust.Fields("ABN").Value), tbcust.Fields("ABN").Size)

            tbt_Ledger.Fields("PackSlip").Value = Trim(Str(NewSlipNo))  'Order No
            tbt_Ledger.Fields("ID").Value = "CO" & Trim(Str(NewSlipNo))
            tbt_Ledger.Fields("TrnType").Value = "CO"
            ' InvNo is never assigned in this method, so it holds 0 and the field receives "0".
            tbt_Ledger.Fields("InvNo").Value = Trim(Str(InvNo))

            ' The string comparison skips a MktCode of "" or "0", while a value such as "A1"
            ' passes.
            If Trim((tbcust.Fields("MktCode").Value & "")) > "0" Then tbt_Ledger.Fields("EnterBy").Value = Left(Trim(tbcust.Fields("MktCode").Value), tbt_Ledger.Fields("EnterBy").Size)
            If Trim(VelvatixDs.Rows(0).Item("SalesMan")) > "" Then tbt_Ledger.Fields("SalesMan").Value = Left(VelvatixDs.Rows(0).Item("SalesMan"), tbt_Ledger.Fields("SalesMan").Size)
            If IsDate(VelvatixDs.Rows(0).Item("DueDate")) Then tbt_Ledger.Fields("DueDate").Value = VelvatixDs.Rows(0).Item("DueDate")
            tbt_Ledger.Fields("Date").Value = InvDate
            If VelvatixDs.Rows(0).Item("DueDate") > "" Then tbt_Ledger.Fields("ShipDate").Value = VelvatixDs.Rows(0).Item("DueDate")
            tbt_Ledger.Fields("Source").Value = "ONLINE"
            tbt_Ledger.Fields("BatchNo").Value = Trim(Str(BatchNo))
            tbt_Ledger.Fields("VelvatixTime").Value = Now()
            tbt_Ledger.Fields("UserID").Value = Left(VelvatixDs.Rows(0).Item("UserID"), 10)
            ' Only the first letter of Status is stored. A status starting with "O" marks the
            ' ledger reference OPEN; anything else marks it FINAL.
            tbt_Ledger.Fields("Status").Value = Left(VelvatixDs.Rows(0).Item("Status"), 1)
            If Left(Status, 1) = "O" Then
                tbt_Ledger.Fields("Reference").Value = "OPEN"
            Else
                tbt_Ledger.Fields("Reference").Value = "FINAL"
            End If

            If VelvatixDs.Rows(0).Item("Area") > "" Then tbt_Ledger.Fields("Area").Value = VelvatixDs.Rows(0).Item("Area")

            If VelvatixDs.Rows(0).Item("Courier") > "" Then tbt_Ledger.Fields("Courier").Value = Left(VelvatixDs.Rows(0).Item("Courier"), tbt_Ledger.Fields("Courier").Size)
            If VelvatixDs.Rows(0).Item("ConNote") > "" Then tbt_Ledger.Fields("ConNote").Value = Left(VelvatixDs.Rows(0).Item("ConNote"), tbt_Ledger.Fields("ConNote").Size)
            If VelvatixDs.Rows(0).Item("Cartons") > "" Then tbt_Ledger.Fields("Cartons").Value = Left(VelvatixDs.Rows(0).Item("Cartons"), tbt_Ledger.Fields("Cartons").Size)
            If VelvatixDs.Rows(0).Item("Weight") > "" Then tbt_Ledger.Fields("Weight").Value = Left(VelvatixDs.Rows(0).Item("Weight"), tbt_Ledger.Fields("Weight").Size)
            If VelvatixDs.Rows(0).Item("Message") > "" Then tbt_Ledger.Fields("Message").Value = Left(VelvatixDs.Rows(0).Item("Message"), tbt_Ledger.Fields("Message").Size)

            Freight = Val(VelvatixDs.Rows(0).Item("Freight"))

            ' These hold per-order sums. TaxA through TaxH collect taxable amounts by tax code,
            ' subtot and Parts collect the ex-tax line totals, T collects tax, Prft collects
            ' profit and Items counts the lines that are kept.
            Dim TaxA As Double = 0
            Dim TaxB As Double = 0
            Dim TaxC As Double = 0
            Dim TaxD As Double = 0
            Dim TaxE As Double = 0
            Dim TaxF As Double = 0
            Dim TaxG As Double = 0
            Dim TaxH As Double = 0
            Dim subtot As Double = 0
            Dim Parts As Double = 0
            Dim T As Double = 0
            Dim Total As Double = 0
            Dim Prft As Double = 0
            Dim Items As Integer = 0
            For X = 0 To TranDs.Rows.Count - 1
                ItemsRef = Trim(TranDs.Rows(X).Item("Part"))
                If (Val(TranDs.Rows(X).Item("Ord")) <> 0 Or Val(TranDs.Rows(X).Item("Supp")) <> 0) And (TranDs.Rows(X).Item("Status") <> "DTS" And TranDs.Rows(X).Item("Status") <> "X") Then
                    Items += 1
                    ' A UID of 0 means a new stock line. Any other UID must already exist, or the
                    ' whole order is rolled back and rejected.
                    If Val(TranDs.Rows(X).Item("UID")) = 0 Then
                        If AddNewRec(tbs) = False Then
                            Throw New Exception("Error-AddNew " & tbs.Name & "-" & errorMessage)
                        End If
                    Else
                        tbs.Seek("=", Val(TranDs.Rows(X).Item("UID")))
                        If tbs.NoMatch = True Then
                            ws.Rollback()
                            UpdateCustomerOrder = "!" & "Error - No Matching Packing Slip UID - " & Trim(Val(TranDs.Rows(X).Item("UID"))) : Exit Function
                        End If
                        If EditRec(tbs) = False Then
                            Throw New Exception("Error-EditRec " & tbs.Name & "-" & errorMessage)
                        End If
                    End If

                    If VelvatixDs.Rows(0).Item("OrderNo") > "" Then tbs.Fields("OrderNo").Value = VelvatixDs.Rows(0).Item("OrderNo")
                    tbs.Fields("Reference").Value = CustCode
                    tbs.Fields("Source").Value = "ONLINE"
                    tbs.Fields("Status").Value = Left(Status, 1)
                    ' lne is the one-based position in the submitted table, counting skipped rows
                    ' too. The third row gets 3 even if the first row was skipped.
                    tbs.Fields("lne").Value = X + 1
                    tbs.Fields("Part").Value = ItemsRef
                    tbs.Fields("Ord").Value = Val(TranDs.Rows(X).Item("Ord"))
                    tbs.Fields("Supp").Value = Val(TranDs.Rows(X).Item("Supp"))
                    ' The comparison with "0" skips empty descriptions and any that sort at or
                    ' below "0".
                    If TranDs.Rows(X).Item("Description") > "0" Then tbs.Fields("Desc").Value = Left(TranDs.Rows(X).Item("Description"), tbs.Fields("Desc").Size)
                    If TranDs.Rows(X).Item("RefPart") > "0" Then tbs.Fields("AltPart").Value = Left(TranDs.Rows(X).Item("RefPart"), tbs.Fields("AltPart").Size)
                    tbs.Fields("Price").Value = Val(TranDs.Rows(X).Item("Price"))
                    tbs.Fields("RefPrice").Value = Val(TranDs.Rows(X).Item("RefPrice"))
                    ' Nett uses the supplied quantity, not the ordered one: Supp 4 at Price 2.5
                    ' gives 10.
                    tbs.Fields("Nett").Value = Val(TranDs.Rows(X).Item("Supp")) * Val(TranDs.Rows(X).Item("Price"))
                    If Trim(TranDs.Rows(X).Item("Disc") & "") > "0" Then tbs.Fields("Disc").Value = Trim(TranDs.Rows(X).Item("Disc") & "")

                    TaxIncPrice = TaxRateF
                    ' With tax-exclusive prices at 10%, Price 20 gives TaxPrice 22. Nett 50 adds
                    ' 50 to subtot and 5 to T.
                    If tb3.Fields("GSTIncPrice").Value = False Then
                        tbs.Fields("TaxPrice").Value = Val(TranDs.Rows(X).Item("Price")) * ((100 + TaxRateF) / 100)
                        tbs.Fields("PreTaxPrice").Value = Val(TranDs.Rows(X).Item("Price"))
                        Taxable = tbs.Fields("Nett").Value
                        subtot += Val(tbs.Fields("Nett").Value & "")
                        T += (tbs.Fields("Nett").Value * TaxIncPrice) / 100
                    Else
                        tbs.Fields("TaxPrice").Value = Val(TranDs.Rows(X).Item("Price"))
                        tbs.Fields("PreTaxPrice").Value = Val(TranDs.Rows(X).Item("Price")) / ((100 + TaxRateF) / 100)
                        Taxable = tbs.Fields("Nett").Value / ((100 + TaxRateF) / 100)
                        subtot += tbs.Fields("Nett").Value / ((100 + TaxRateF) / 100)
                        T += ((tbs.Fields("Nett").Value / ((100 + TaxIncPrice) / 100)) * TaxIncPrice) / 100
                    End If
                    tbs.Fields("DueDate").Value = VelvatixDs.Rows(0).Item("DueDate")
                    tbs.Fields("ShipDate").Value = VelvatixDs.Rows(0).Item("DueDate")
                    tbs.Fields("BatchNo").Value = Trim(Str(BatchNo))
                    ' "G" is the default tax code and is kept when the part is blank, not found,
                    ' or its product has no TaxCode.
                    tbs.Fields("TaxCode").Value = "G"
                    If ItemsRef > "" Then
                        tbpr.Seek("=", ItemsRef)
                        If tbpr.NoMatch = False Then
                            If tbpr.Fields("TaxCode").Value > "" Then tbs.Fields("TaxCode").Value = Trim((tbpr.Fields("TaxCode").Value & ""))

                            ' Tax code "F" switches this line's SalesTax to the TaxRateF field of
                            ' the settings row. That field is separate from the TaxRateF variable,
                            ' which holds TaxRateG.
                            If tbs.Fields("TaxCode").Value = "F" Then TaxIncPrice = Val((tb3.Fields("TaxRateF").Value & ""))
                            tbs.Fields("Cost").Value = Val((tbpr.Fields("AveCost").Value & ""))
                            If Trim((tbpr.Fields("Location").Value & "")) > "" Then tbs.Fields("Location").Value = Left(tbpr.Fields("Location").Value & "", tbs.Fields("Location").Size)
                            If Trim((tbpr.Fields("GrpCode").Value & "")) > "" Then tbs.Fields("GrpCode").Value = Left(tbpr.Fields("GrpCode").Value & "", tbs.Fields("GrpCode").Size)
                            If Trim((tbpr.Fields("SubGroup").Value & "")) > "" Then tbs.Fields("SubGroup").Value = Left(tbpr.Fields("SubGroup").Value & "", tbs.Fields("SubGroup").Size)
                            If GSTIncP = 0 Then
                                tbs.Fields("SalesTax").Value = ((tbs.Fields("Nett").Value) * TaxIncPrice) / 100
                                tbs.Fields("Profit").Value = (tbs.Fields("Supp").Value) * (tbs.Fields("Price").Value - tbs.Fields("Cost").Value)
                            Else
                                tbs.Fields("SalesTax").Value = ((tbs.Fields("Nett").Value / ((100 + TaxIncPrice) / 100)) * TaxIncPrice) / 100
                                tbs.Fields("Profit").Value = (tbs.Fields("Supp").Value) * (tbs.Fields("Price").Value - tbs.Fields("Cost").Value) - tbs.Fields("SalesTax").Value
                            End If
                            If EditRec(tbpr) = False Then
                                Throw New Exception("Error-Edi " & tbpr.Name & "-" & errorMessage)
                            End If
                            tbpr.Fields("CustOrdQty").Value = Val((tbpr.Fields("CustOrdQty").Value & "")) + Val((tbs.Fields("supp").Value & ""))

                            tbpr.Fields("CustOrdVal").Value = Val((tbpr.Fields("CustOrdVal").Value & "")) + (Val((tbs.Fields("Supp").Value & "")) * Val((tbs.Fields("Price").Value & "")))

                            tbpr.Fields("LocalQty").Value = ((calcLocalQty(ItemsRef, tbpr, tbi, rsProdCsgn)) - Val((tbpr.Fields("CustOrdQty").Value & "")))
                            tbpr.Fields("LocalVal").Value = Val((tbpr.Fields("InStkQty").Value & "")) * Val((tbpr.Fields("AveCost").Value & ""))
                            ' The stock line records the product's LocalQty as it stands after
                            ' this line's quantity is counted.
                            tbs.Fields("InStkQty").Value = Val((tbpr.Fields("LocalQty").Value & ""))
                            If UpdateRec(tbpr) = False Then
                                Throw New Exception("Error-Update " & tbpr.Name & "-" & errorMessage)
                            End If

                            ' The consignment row is updated the same way as the reversal, but
                            ' adding this line's quantity and value.
                            If RefNo > "" Then
                                If Trim(area) = "" Then area = RefNo
                                rsProdCsgn.Seek("=", ItemsRef, area)
                                If rsProdCsgn.NoMatch = False Then
                                    If EditRec(rsProdCsgn) = False Then
                                        Throw New Exception("Error-Edit " & rsProdCsgn.Name & "-" & errorMessage)
                                    End If
                                Else
                                    If AddNewRec(rsProdCsgn) = False Then
                                        Throw New Exception("Error-AddNew " & rsProdCsgn.Name & "-" & errorMessage)
                                    End If
                                    rsProdCsgn.Fields("Part").Value = ItemsRef
                                    rsProdCsgn.Fields("Area").Value = area
                                End If
                                If Val((rsProdCsgn.Fields("AveCost").Value & "")) = 0 And Val((tbpr.Fields("AveCost").Value & "")) > 0 Then rsProdCsgn.Fields("AveCost").Value = Val((tbpr.Fields("AveCost").Value & ""))
                                If Val((rsProdCsgn.Fields("LastCost").Value & "")) = 0 And Val((tbpr.Fields("LastCost").Value & "")) > 0 Then rsProdCsgn.Fields("LastCost").Value = Val((tbpr.Fields("LastCost").Value & ""))
                                rsProdCsgn.Fields("CustOrdQty").Value = Val((rsProdCsgn.Fields("CustOrdQty").Value & "")) + Val((tbs.Fields("supp").Value & ""))
                                rsProdCsgn.Fields("CustOrdVal").Value = Val((rsProdCsgn.Fields("CustOrdVal").Value & "")) + Val((tbs.Fields("Supp").Value & "")) * Val((tbs.Fields("Price").Value & ""))
                                rsProdCsgn.Fields("LocalQty").Value = Val((rsProdCsgn.Fields("InStkQty").Value & "")) - Val((rsProdCsgn.Fields("CustOrdQty").Value & ""))
                                rsProdCsgn.Fields("LocalVal").Value = Val((rsProdCsgn.Fields("InStkQty").Value & "")) * Val((rsProdCsgn.Fields("AveCost").Value & ""))
                                If UpdateRec(rsProdCsgn) = False Then
                                    Throw New Exception("Error-Update" & rsProdCsgn.Name & "-" & errorMessage)
                                End If
                            End If
                        End If
                    End If
                    Taxcode = Trim(tbs.Fields("TaxCode").Value)
                    ' Codes that sort outside "A" to "H" are counted as "G". A longer code such as
                    ' "AB" passes this check but matches no bucket, so it is added only to Parts.
                    If Taxcode < "A" Or Taxcode > "H" Then Taxcode = "G"
                    If Taxcode = "A" Then TaxA += Taxable
                    If Taxcode = "B" Then TaxB += Taxable
                    If Taxcode = "C" Then TaxC += Taxable
                    If Taxcode = "D" Then TaxD += Taxable
                    If Taxcode = "E" Then TaxE += Taxable
                    If Taxcode = "F" Then TaxF += Taxable
                    If Taxcode = "G" Then TaxG += Taxable
                    If Taxcode = "H" Then TaxH += Taxable
                    Parts += Taxable

                    tbs.Fields("PartsLabour").Value = "P"
                    Prft += Val((tbs.Fields("Profit").Value & ""))
                    tbs.Fields("ID").Value = "CO" & Trim(Str(NewSlipNo))
                    tbs.Fields("PackSlip").Value = Trim(Str(NewSlipNo))
                    tbs.Fields("TrnType").Value = "CO"
                    tbs.Fields("Hour").Value = Hour(Now)
                    If Trim(VelvatixDs.Rows(0).Item("UserID")) > "" Then tbs.Fields("UserID").Value = Left(VelvatixDs.Rows(0).Item("UserID"), tbs.Fields("UserID").Size)
                    If Trim(VelvatixDs.Rows(0).Item("SalesMan")) > "" Then tbs.Fields("Salesman").Value = Left(VelvatixDs.Rows(0).Item("Salesman"), 10)
                    tbs.Fields("EnteredFrom").Value = "CO"
                    If VelvatixDs.Rows(0).Item("Area") > "" Then tbs.Fields("FromArea").Value = Left(VelvatixDs.Rows(0).Item("Area"), tbs.Fields("FromArea").Size)
                    'UPDATE ACQ HERE note this is movementfor customer
                    If LCase(Status) <> "open" Then
                        If AddNewRec(rsOrders) = False Then
                            Throw New Exception("Error-Update " & rsOrders.Name & "-" & errorMessage)
                        End If
                        rsOrders.Fields("CustCode").Value = CustCode
                        If SlipNo > "" Then rsOrders.Fields("OrderNo").Value = Trim(SlipNo)
                        Ref = Trim(Str(NewSlipNo))
                        rsOrders.Fields("PackSlip").Value = Ref
                        rsOrders.Fields("Date").Value = Now().Date
                        If ItemsRef > "" Then rsOrders.Fields("Part").Value = ItemsRef
                        ' Comparing with "!" tests for any non-blank text, since a trimmed empty
                        ' description sorts below it.
                        If Trim(tbs.Fields("Desc").Value & " ") >= "!" Then rsOrders.Fields("Description").Value = Left(Trim(tbs.Fields("Desc").Value & " "), 120)
                        rsOrders.Fields("Ord").Value = Val((tbs.Fields("Ord").Value & ""))
                        rsOrders.Fields("Price").Value = Val((tbs.Fields("Price").Value & ""))
                        rsOrders.Fields("Nett").Value = Val((tbs.Fields("Nett").Value & ""))
                        If UpdateRec(rsOrders) = False Then
                            Throw New Exception("Error-Update " & rsOrders.Name & "-" & errorMessage)
                        End If
                    End If
                    ' The stock line is saved only after its fields have been copied into Orders.
                    If UpdateRec(tbs) = False Then
                        Throw New Exception("Error-Update " & tbs.Name & "-" & errorMessage)
                    End If
                    ' When both the line UID and the header PackSlip are set, and the UID exists
                    ' in StkTrans, the COInv row for this slip and part is looked up by a
                    ' parameterised query, then edited or added. In every other case a new COInv
                    ' row is appended.
                    If Val(TranDs.Rows(X).Item("UID")) > 0 And Val(VelvatixDs.Rows(0).Item("PackSlip")) > 0 Then
                        tbd.Seek("=", Val(TranDs.Rows(X).Item("UID")))
                        If tbd.NoMatch = True Then
                            AddNewRec(dbi)
                        Else
                            ' The slip's customer invoice row for this part; without one a row is added.
                            Dim coinvQd As DAO.QueryDef = dbDat.CreateQueryDef("", "PARAMETERS pPackSlip Text ( 255 ), pPart Text ( 255 ); SELECT * FROM COInv WHERE PackSlip = pPackSlip AND Part = pPart")
                            coinvQd.Parameters("pPackSlip").Value = VelvatixDs.Rows(0).Item("PackSlip")
                            coinvQd.Parameters("pPart").Value = Trim(TranDs.Rows(X).Item("Part"))
                            dbi.Close()
                            dbi = coinvQd.OpenRecordset()
                            If dbi.EOF Then AddNewRec(dbi) Else EditRec(dbi)
                        End If
                    Else
                        AddNewRec(dbi)
                    End If
                    If VelvatixDs.Rows(0).Item("CustCode") > "" Then dbi.Fields("CustCode").Value = VelvatixDs.Rows(0).Item("CustCode")
                    If VelvatixDs.Rows(0).Item("PackSlip") > "" Then dbi.Fields("PackSlip").Value = VelvatixDs.Rows(0).Item("PackSlip")
                    If VelvatixDs.Rows(0).Item("OrderNo") > "" Then dbi.Fields("OrderNumber").Value = VelvatixDs.Rows(0).Item("OrderNo")
                    If TranDs.Rows(X).Item("Part") > "" Then dbi.Fields("Part").Value = Trim(TranDs.Rows(X).Item("Part"))
                    If TranDs.Rows(X).Item("Description") > "" Then dbi.Fields("Description").Value = Left(Trim(TranDs.Rows(X).Item("Description")) & "*", dbi.Fields("Description").Size)
                    If TranDs.Rows(X).Item("RefPart") > "" Then dbi.Fields("CustomerPart").Value = TranDs.Rows(X).Item("RefPart")
                    If IsDate(DueDate) Then dbi.Fields("DateOrdered").Value = DueDate
                    dbi.Fields("QtyOrdered").Value = Val(TranDs.Rows(X).Item("Supp") & "")
                    dbi.Fields("PriceOrdered").Value = Val(TranDs.Rows(X).Item("Price") & "")
                    dbi.Fields("Lne").Value = X
                    UpdateRec(dbi)
                End If
            Next
            ' Freight tax uses the last line's rate. Tax-inclusive freight of 11 at 10% adds 1 to
            ' T; tax-exclusive freight of 10 at 10% adds 1.
            If tb3.Fields("GSTIncPrice").Value = False Then
                T += ((Freight * TaxIncPrice) / 100)
            Else
                T += ((Freight / ((100 + TaxIncPrice) / 100)) * TaxIncPrice) / 100
            End If
            ' The total is ex-tax lines plus tax plus freight as entered. With subtot 100, T 11
            ' and Freight 10, the total is 121.
            Total = (subtot) + (T) + (Freight)
            ' The delete runs after every resubmitted line has been rewritten with the current
            ' batch, so only lines dropped from the edited order are still at BatchNo 0.
            If Val(SlipCode) > 0 Then
                Dim DelSql As String
                DelSql = "Select * from Stktrans where  ID='CO" & Replace(Trim(SlipCode), "'", "''") & "' and BatchNo=0 "
                Dim x9 As DAO.Recordset
                x9 = dbDat2.OpenRecordset(DelSql)
                If x9.RecordCount > 0 Then
                    x9.MoveFirst()
                    Do While x9.EOF = False
                        DeleteRec(x9)
                        x9.MoveNext()
                    Loop
                End If
                x9.Close()
            End If
            ' Period and Year come from the Info row's current period counters at the time of
            ' saving.
            tbt_Ledger.Fields("Period").Value = Val((tbi.Fields("PeriodNo").Value & ""))
            tbt_Ledger.Fields("Year").Value = Val((tbi.Fields("YearNo").Value & ""))
            tbt_Ledger.Fields("EnteredFrom").Value = "CO"
            tbt_Ledger.Fields("TaxA").Value = TaxA
            tbt_Ledger.Fields("TaxB").Value = TaxB
            tbt_Ledger.Fields("TaxC").Value = TaxC
            tbt_Ledger.Fields("TaxD").Value = TaxD
            tbt_Ledger.Fields("TaxE").Value = TaxE
            tbt_Ledger.Fields("TaxF").Value = TaxF
            tbt_Ledger.Fields("TaxG").Value = TaxG
            tbt_Ledger.Fields("TaxH").Value = TaxH
            tbt_Ledger.Fields("Parts").Value = Parts
            tbt_Ledger.Fields("Items").Value = Items
            tbt_Ledger.Fields("Profit").Value = Prft
            tbt_Ledger.Fields("SubTotal").Value = subtot
            ' Cost of goods is derived from the ex-tax subtotal minus the summed line profits.
            tbt_Ledger.Fields("COGS").Value = subtot - Prft
            tbt_Ledger.Fields("Freight").Value = Freight
            ' GST and SalesTax both receive the same tax total T.
            tbt_Ledger.Fields("GST").Value = T
            tbt_Ledger.Fields("SalesTax").Value = T

            tbt_Ledger.Fields("Total").Value = Total
            tbt_Ledger.Fields("Paid").Value = Val(VelvatixDs.Rows(0).Item("Paid"))
            tbt_Ledger.Fields("Tendered").Value = Val(VelvatixDs.Rows(0).Item("Tendered"))
            tbt_Ledger.Fields("Change").Value = Val(VelvatixDs.Rows(0).Item("Change"))
            ' Unpaid is computed from the stored Total and Paid. With Total 121 and Paid 100,
            ' Unpaid is 21.
            tbt_Ledger.Fields("Unpaid").Value = tbt_Ledger.Fields("Total").Value - tbt_Ledger.Fields("Paid").Value
            If VelvatixDs.Rows(0).Item("InvoicedBy") > "" Then tbt_Ledger.Fields("InvoicedBy").Value = Left(VelvatixDs.Rows(0).Item("InvoicedBy"), tbt_Ledger.Fields("InvoicedBy").Size)
            If VelvatixDs.Rows(0).Item("PackedBy") > "" Then tbt_Ledger.Fields("PackedBy").Value = Left(VelvatixDs.Rows(0).Item("PackedBy"), tbt_Ledger.Fields("PackedBy").Size)
            If VelvatixDs.Rows(0).Item("CheckedBy") > "" Then tbt_Ledger.Fields("CheckedBy").Value = Left(VelvatixDs.Rows(0).Item("CheckedBy"), tbt_Ledger.Fields("CheckedBy").Size)
            If VelvatixDs.Rows(0).Item("GLCode") > "" Then tbt_Ledger.Fields("GLCode").Value = VelvatixDs.Rows(0).Item("GLCode")
            If VelvatixDs.Rows(0).Item("DeptCode") > "" Then tbt_Ledger.Fields("DeptCode").Value = VelvatixDs.Rows(0).Item("DeptCode")
            If VelvatixDs.Rows(0).Item("PayDays") > "" Then tbt_Ledger.Fields("PayDays").Value = VelvatixDs.Rows(0).Item("PayDays")
            If IsDate(VelvatixDs.Rows(0).Item("PayDate")) Then tbt_Ledger.Fields("PayDate").Value = VelvatixDs.Rows(0).Item("PayDate")
            If Val(VelvatixDs.Rows(0).Item("CommRate")) > 0 Then tbt_Ledger.Fields("CommRate").Value = VelvatixDs.Rows(0).Item("CommRate")
            If Val(VelvatixDs.Rows(0).Item("CommAmount")) > 0 Then tbt_Ledger.Fields("CommAmount").Value = VelvatixDs.Rows(0).Item("CommAmount")
            If Val(VelvatixDs.Rows(0).Item("CashDiscRate")) > 0 Then tbt_Ledger.Fields("CashDiscRate").Value = VelvatixDs.Rows(0).Item("CashDiscRate")
            If Val(VelvatixDs.Rows(0).Item("CashDiscAmount")) > 0 Then tbt_Ledger.Fields("CashDiscAmount").Value = VelvatixDs.Rows(0).Item("CashDiscAmount")
            ' The ledger header is the last row written, after all lines and deletions, and it is
            ' followed directly by the commit.
            If UpdateRec(tbt_Ledger) = False Then
                Throw New Exception("Error-Update " & tbt_Ledger.Name & "-" & errorMessage)
            End If
            ' Only after the commit do the counter, line, product, consignment, Orders and COInv
            ' changes become permanent together.
            ws.CommitTrans()
            tb3.Close() : tbi.Close() : tbcust.Close() : tbpr.Close()
            tbt_Ledger.Close() : tbs.Close() : tb1.Close() : TC.Close()
            rsProdCsgn.Close() : dbi.Close() : tbd.Close() : dbDat.Close()
            dbDat2.Close() : rsOrders.Close() : dbOnline.Close()

            ' Callers tell success from failure by the leading "!": a success returns only the
            ' slip number, such as "1042".
            UpdateCustomerOrder = Trim(Str(NewSlipNo))
        Catch ex As Exception
            ' Any exception after BeginTrans undoes every DAO write, and its message is returned
            ' after the "!" marker.
            If TransactionStarted = -1 Then ws.Rollback()
            UpdateCustomerOrder = "!" & ex.Message
        End Try
    End Function

End Class
