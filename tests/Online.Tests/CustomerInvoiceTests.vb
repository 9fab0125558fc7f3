Imports Xunit

''' <summary>
''' Each test seeds a fresh TestDatabases folder, posts an invoice through UpdateCustomerInvoiceDX
''' and reads the rows back joined with SQLite's ||, so one string checks several columns.
''' </summary>
Public Class CustomerInvoiceTests
    ''' <summary>The invoice as the store sends it: header table ~~ lines table, each a header row and data rows.</summary>
    Private Shared Function Invoice(ByVal cust As String, ByVal packSlip As String, ByVal uid As String) As String
        ' The header row carries SubTotal 20, GST 2, Total 22, Paid 5, Area NSW and status F; the
        ' one line supplies 2 of 3 ordered P1 at price 10 for 20, with its UID last.
        Return "UID~_CustCode~_BillTo~_Name~_Address1~_Address2~_Address3~_DelName~_DelAd1~_DelAd2~_DelAd3~_PackSlip~_OrderNo~_DueDate~_Reference~_SalesMan~_Courier~_ConNote~_Cartons~_Weight~_Message~_SubTotal~_Freight~_GST~_Total~_Area~_Status~_UserID~_Paid~_PmtMethod~_Tendered~_Change~_InvoicedBy~_PackedBy~_CheckedBy~_CashDiscRate~_CashDiscAmount~_CommRate~_CommAmount~_PayDays~_PayDate~_DeptCode~_GLCode" &
            "~|0~_" & cust & "~_~_~_~_~_~_~_~_~_~_" & packSlip & "~_PO5~_2026-03-15~_~_~_~_~_~_~_~_20~_0~_2~_22~_NSW~_F~_WEB~_5~_1~_5~_0~_~_~_~_0~_0~_0~_0~_0~_2026-04-15~_~_" &
            "~~RecordCount~_Part~_RefPart~_Description~_Status~_Ord~_Supp~_RefPrice~_Disc~_Price~_Total~_UID~|0~_P1~_CP1~_Nut~_0~_3~_2~_11~_~_10~_20~_" & uid
    End Function

    Private Shared Sub Seed(ByVal t As TestDatabases)
        ' TaxRateG 10 gives the expected SalesTax of 2 on the nett 20.
        t.Exec("VELVATIX.Mdb", "INSERT INTO VELVATIXInfo (TaxRateG, GSTIncPrice, GLSalesYN) VALUES (10, 0, 0)")
        t.Exec("VELVATIX.Mdb", "INSERT INTO Info (Pbsdate, InvoiceNo, RecBatchNo, CsgnYN, BOSystem, PeriodNo, YearNo) VALUES ('2026-03-01 00:00:00', 100, 7, 0, 0, 3, 2026)")
        t.Exec("VELVATIX.Mdb", "INSERT INTO Customer (CustCode, Name, Address1, BkOrd, Terms) VALUES ('C1', 'Jo Smith', '2 High St', 0, '30D')")
        ' P1 starts with 10 in stock and 3 on customer order at average cost 5, so supplying 2
        ' leaves 8 in stock, 8 - 3 = 5 local and a cost of goods of 10.
        t.Exec("VELVATIX.Mdb", "INSERT INTO Product (Part, TaxCode, AveCost, InStkQty, CustOrdQty) VALUES ('P1', 'G', 5, 10, 3)")
    End Sub

    <Fact>
    Public Sub InvoiceIsNumberedAndPostsStockSalesAndBalance()
        Using t As New TestDatabases
            Seed(t)
            Assert.Equal("101", New Online.Online().UpdateCustomerInvoiceDX(Invoice("C1", "", "0"), t.Folder))
            ' Both counters advance by one: InvoiceNo from 100 to the returned 101, and RecBatchNo
            ' from 7 to 8, the transaction's BatchNo.
            Assert.Equal("101|8", t.Scalar("VELVATIX.Mdb", "SELECT InvoiceNo||'|'||RecBatchNo FROM Info"))
            ' The empty BillTo, delivery name and address are expected to come from customer C1;
            ' Profit 10 is Parts 20 less COGS 10, and UnPaid 17 is Total 22 less Paid 5.
            Assert.Equal("IE|C1|C1|Jo Smith|2 High St|PO5|8|20|10|10|22|5|17|30D|1", t.Scalar("VELVATIX.Mdb",
                "SELECT TrnType||'|'||CustCode||'|'||BillTo||'|'||DelNme||'|'||DelAd1||'|'||OrderNo||'|'||BatchNo||'|'||Parts||'|'||Profit||'|'||COGS||'|'||Total||'|'||Paid||'|'||UnPaid||'|'||Terms||'|'||PmtMethod FROM VelvatixTrans WHERE ID = 'IE101'"))
            Assert.Equal("P1|CP1|3.0|2.0|20|2|10|5|G|8.0|F", t.Scalar("VELVATIX.Mdb",
                "SELECT Part||'|'||AltPart||'|'||Ord||'|'||Supp||'|'||Nett||'|'||SalesTax||'|'||Profit||'|'||Cost||'|'||TaxCode||'|'||InStkQty||'|'||Status FROM StkTrans WHERE ID = 'IE101'"))
            Assert.Equal("8.0|5.0|2.0|20", t.Scalar("VELVATIX.Mdb", "SELECT InStkQty||'|'||LocalQty||'|'||SalQtyMtd||'|'||SalValMtd FROM Product"))
            Assert.Equal("2.0|20|10", t.Scalar("VELVATIX.Mdb", "SELECT SalesQty||'|'||SalesVal||'|'||ProfitVal FROM ProdGrph WHERE Part = 'P1' AND Year = 2026 AND Month = 3"))
            ' Current and Total grow by the 17 left unpaid, not by the 22 invoiced.
            Assert.Equal("20|10|1|17|17", t.Scalar("VELVATIX.Mdb", "SELECT SalValMtd||'|'||PftValMtd||'|'||TransMtd||'|'||[Current]||'|'||Total FROM Customer"))
            Assert.Equal("20|1", t.Scalar("VELVATIX.Mdb", "SELECT SalesVal||'|'||Trans FROM CustGrph WHERE CustCode = 'C1' AND Year = 2026 AND Month = 3"))
        End Using
    End Sub

    <Fact>
    Public Sub UnknownCustomerIsRefusedAndNothingKept()
        Using t As New TestDatabases
            Seed(t)
            Dim svc As New Online.Online
            Assert.Equal("Error - No Matching Customer - C9", svc.UpdateCustomerInvoiceDX(Invoice("C9", "", "0"), t.Folder))
            ' A code with path characters gets its own error with a leading !, while the
            ' well-formed but unknown C9 gets the no-match message without it.
            Assert.Equal("!Error - Invalid Customer Code - ../C1", svc.UpdateCustomerInvoiceDX(Invoice("../C1", "", "0"), t.Folder))
            ' Neither refusal used an invoice number or wrote a transaction.
            Assert.Equal(100L, t.Scalar("VELVATIX.Mdb", "SELECT InvoiceNo FROM Info"))
            Assert.Equal(0L, t.Scalar("VELVATIX.Mdb", "SELECT Count(*) FROM VelvatixTrans"))
        End Using
    End Sub

    <Fact>
    Public Sub InvoiceOfAPackingSlipClosesItsOrderLines()
        Using t As New TestDatabases
            Seed(t)
            ' The order that the packing slip was printed from, in PBO.Mdb and the customer invoice file.
            t.Exec("PBO.Mdb", "INSERT INTO StkTrans (UID, ID, Part, Ord, Supp, Price) VALUES (5, 'CO9', 'P1', 3, 3, 10)")
            ' The row for another customer and slip shows that only C1's slip 9 is matched.
            t.Exec("VELVATIX.Mdb", "INSERT INTO COInv (CustCode, PackSlip, Part, QtyOrdered) VALUES ('C2', '7', 'P1', 1), ('C1', '9', 'P1', 3)")
            Assert.Equal("101", New Online.Online().UpdateCustomerInvoiceDX(Invoice("C1", "9", "5"), t.Folder))
            ' The PBO order line whose UID 5 equals the invoice line's UID is deleted.
            Assert.Equal(0L, t.Scalar("PBO.Mdb", "SELECT Count(*) FROM StkTrans"))
            ' Its 3 ordered are released, so CustOrdQty falls from 3 to 0 and LocalQty equals the
            ' 8 left in stock.
            Assert.Equal("0.0|8.0", t.Scalar("VELVATIX.Mdb", "SELECT CustOrdQty||'|'||LocalQty FROM Product"))
            ' Slip 9's row is completed; slip 7's is left as it was.
            Assert.Equal("C2|1.0|,C1|3.0|101", t.Scalar("VELVATIX.Mdb", "SELECT group_concat(CustCode||'|'||QtyOrdered||'|'||IFNULL(InvoiceNumber, '')) FROM COInv"))
            ' The matched row keeps QtyOrdered 3 and takes the supplied 2, the line price 10 and
            ' invoice 101.
            Assert.Equal("101|3.0|2.0|10", t.Scalar("VELVATIX.Mdb", "SELECT InvoiceNumber||'|'||QtyOrdered||'|'||QtySupplied||'|'||PriceOrdered FROM COInv WHERE PackSlip = '9'"))
            ' A line that is no longer on the order gets a row of its own and releases no order quantity.
            Assert.Equal("102", New Online.Online().UpdateCustomerInvoiceDX(Invoice("C1", "9", "77"), t.Folder))
            Assert.Equal("102|3.0|2.0|10", t.Scalar("VELVATIX.Mdb", "SELECT InvoiceNumber||'|'||QtyOrdered||'|'||QtySupplied||'|'||PriceOrdered FROM COInv WHERE InvoiceNumber = '102'"))
            ' Stock still drops by the 2 supplied, from 8 to 6, while CustOrdQty stays at 0.
            Assert.Equal("0.0|6.0", t.Scalar("VELVATIX.Mdb", "SELECT CustOrdQty||'|'||InStkQty FROM Product"))
        End Using
    End Sub

    <Fact>
    Public Sub ConsignmentStoreSellsFromItsArea()
        Using t As New TestDatabases
            Seed(t)
            ' CsgnYN 1 turns on consignment with WH as the warehouse area; the invoice's Area NSW
            ' picks the ProdCsgn row that is sold from.
            t.Exec("VELVATIX.Mdb", "UPDATE Info SET CsgnYN = 1, CsgnWH = 'WH'")
            t.Exec("VELVATIX.Mdb", "INSERT INTO ProdCsgn (Part, Area, InStkQty, AveCost) VALUES ('P1', 'NSW', 6, 5), ('P1', 'WH', 4, 5)")
            Assert.Equal("101", New Online.Online().UpdateCustomerInvoiceDX(Invoice("C1", "", "0"), t.Folder))
            ' NSW's 6 less the 2 supplied leaves 4, and the sale's quantity and value go on that
            ' area's row.
            Assert.Equal("4.0|2.0|20", t.Scalar("VELVATIX.Mdb", "SELECT InStkQty||'|'||SalQtyMtd||'|'||SalValMtd FROM ProdCsgn WHERE Area = 'NSW'"))
            ' The warehouse's 4 less the 3 on customer order are free here; stock is the sum of the areas.
            Assert.Equal("8.0|1.0", t.Scalar("VELVATIX.Mdb", "SELECT InStkQty||'|'||LocalQty FROM Product"))
            ' The consignment monthly graph is keyed by area as well as part.
            Assert.Equal(2L, t.Scalar("VELVATIX.Mdb", "SELECT SalesQty FROM CsgnGrph WHERE Part = 'P1' AND Area = 'NSW' AND Year = 2026 AND Month = 3"))
        End Using
    End Sub
End Class
