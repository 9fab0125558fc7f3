Imports Xunit

''' <summary>A store's transactions and master data sent to head office (UpdateDX and the other posting methods).</summary>
Public Class StoreToHeadOfficeTests
    ''' <summary>
    ''' Every test here starts from this head-office data. Consignment is on, with warehouse area
    ''' WH, and kit building is off. The packing slip and receipt batch counters stand at 30 and 7.
    ''' There is one customer, one supplier, and product P1 holding 10 at cost 5, of which 6 sit in
    ''' store area ST1 and 4 in WH.
    ''' </summary>
    Private Shared Sub Seed(ByVal t As TestDatabases)
        t.Exec("VELVATIX.Mdb", "INSERT INTO Info (Pbsdate, VelvatixDate, CsgnYN, CsgnWH, AutoKit, PackSlipNo, RecBatchNo) VALUES ('2026-03-01 00:00:00', '2026-03-20 00:00:00', 1, 'WH', 0, 30, 7)")
        t.Exec("VELVATIX.Mdb", "INSERT INTO Customer (CustCode, Name) VALUES ('C1', 'Jo Smith')")
        t.Exec("VELVATIX.Mdb", "INSERT INTO Supplier (SuppCode, Name) VALUES ('S1', 'Bolts Ltd')")
        t.Exec("VELVATIX.Mdb", "INSERT INTO Product (Part, Descr, InStkQty, AveCost, LastCost) VALUES ('P1', 'Nut', 10, 5, 5)")
        ' Head office keeps each store's stock as a consignment area of the product.
        t.Exec("VELVATIX.Mdb", "INSERT INTO ProdCsgn (Part, Area, InStkQty, AveCost) VALUES ('P1', 'ST1', 6, 5), ('P1', 'WH', 4, 5)")
    End Sub

    ''' <summary>
    ''' Sends one table to Online.UpdateDX, always as store ST1 in the test folder. The rows text is
    ''' a header row of field names led by RecordCount, then records split by "~|" with fields split
    ''' by "~_"; the first field of each record carries its number. Table, index and key count are
    ''' passed as given: the tests pair ID with 1, and IDLine or Reference with 2.
    ''' </summary>
    Private Shared Function Dx(ByVal t As TestDatabases, ByVal rows As String, ByVal table As String, ByVal index As String, ByVal keys As Integer) As String
        Return New Online.Online().UpdateDX(rows, table, index, keys, "ST1", t.Folder)
    End Function

    <Fact>
    Public Sub StoreSaleAndReceiptPostCustomerAndProductStats()
        Using t As New TestDatabases
            Seed(t)
            ' The sale header arrives with Source STAT, but the asserts below expect ST1 as both
            ' its Source and Area. The customer's month figures come from it: SubTotal 20 to
            ' sales, Profit 8 to profit, and Total 22 to the Current and Total balances.
            Assert.Equal("Success", Dx(t, "RecordCount~_ID~_TrnType~_Source~_CustCode~_BillTo~_Name~_DueDate~_SubTotal~_Profit~_Total~_UnPaid" &
                "~|1~_IE55~_IE~_STAT~_C1~_C1~_Jo~_2026-03-15~_20~_8~_22~_22", "Pbstrans", "ID", 1))
            Assert.Equal("IE|ST1|ST1|22", t.Scalar("VELVATIX.Mdb", "SELECT TrnType||'|'||Source||'|'||Area||'|'||UnPaid FROM Pbstrans WHERE ID = 'IE55'"))
            Assert.Equal("20|8|1|22|22", t.Scalar("VELVATIX.Mdb", "SELECT SalValMtd||'|'||PftValMtd||'|'||TransMtd||'|'||[Current]||'|'||Total FROM Customer"))
            ' The customer graph row is the one for the due date's year and month. Its Balance
            ' takes the SubTotal 20, not the Total 22, and Trans counts the one sale.
            Assert.Equal("20|8|20|1", t.Scalar("VELVATIX.Mdb", "SELECT SalesVal||'|'||ProfitVal||'|'||Balance||'|'||Trans FROM CustGrph WHERE CustCode = 'C1' AND Year = 2026 AND Month = 3"))

            ' The line's Supp is the quantity sold, 2 of P1, and its Nett 22 includes the SalesTax
            ' 2.
            Assert.Equal("Success", Dx(t, "RecordCount~_ID~_Lne~_TrnType~_Source~_PartsLabour~_Part~_Supp~_Nett~_SalesTax~_Profit~_DueDate" &
                "~|1~_IE55~_1~_IE~_STAT~_P~_P1~_2~_22~_2~_8~_2026-03-15", "StkTrans", "IDLine", 2))
            ' Stock falls from 10 to 8 and area ST1 from 6 to 4, while LocalQty reads 4, matching
            ' the WH area. The sales value is Nett less tax, 22 - 2 = 20, with profit 8.
            Assert.Equal("8.0|4.0|2.0|20|8", t.Scalar("VELVATIX.Mdb", "SELECT InStkQty||'|'||LocalQty||'|'||SalQtyMtd||'|'||SalValMtd||'|'||PftValMtd FROM Product"))
            ' The store's sales value, as the product's, is without the sales tax.
            Assert.Equal("4.0|20", t.Scalar("VELVATIX.Mdb", "SELECT InStkQty||'|'||SalValMtd FROM ProdCsgn WHERE Area = 'ST1'"))
            ' The sale line itself is stamped with the product's stock after the sale, 8, and the
            ' WH quantity, 4.
            Assert.Equal("8.0|4.0", t.Scalar("VELVATIX.Mdb", "SELECT InStkQty||'|'||WHQty FROM StkTrans WHERE ID = 'IE55'"))
            ' The product's month graph and the store's consignment graph both count the 2 sold.
            Assert.Equal("2.0|20|8", t.Scalar("VELVATIX.Mdb", "SELECT SalesQty||'|'||SalesVal||'|'||ProfitVal FROM ProdGrph WHERE Part = 'P1' AND Year = 2026 AND Month = 3"))
            Assert.Equal(2L, t.Scalar("VELVATIX.Mdb", "SELECT SalesQty FROM CsgnGrph WHERE Area = 'ST1' AND Year = 2026 AND Month = 3"))

            ' A receipt pays the invoice and comes off the customer's balance.
            Assert.Equal("Success", Dx(t, "RecordCount~_Reference~_InvNo~_CustSupp~_Amount~_TrnDate~_ApplyDate~_Batch" &
                "~|1~_CR9~_55~_C1~_12~_2026-03-20~_2026-03-15~_3", "InvPmt", "Reference", 2))
            ' The receipt's InvNo 55 is matched to the sale IE55: of its 22 unpaid, 12 is paid and
            ' 10 remains.
            Assert.Equal("12|10", t.Scalar("VELVATIX.Mdb", "SELECT Paid||'|'||UnPaid FROM Pbstrans WHERE ID = 'IE55'"))
            ' RecMtd takes the 12, and both Current and Total drop from 22 to 10, so here the
            ' receipt comes off the Current bucket.
            Assert.Equal("12|10|10", t.Scalar("VELVATIX.Mdb", "SELECT RecMtd||'|'||[Current]||'|'||Total FROM Customer"))
            Assert.Equal(12L, t.Scalar("VELVATIX.Mdb", "SELECT RcptVal FROM CustGrph"))
            ' The receipt row itself is kept once.
            Assert.Equal(1L, t.Scalar("VELVATIX.Mdb", "SELECT Count(*) FROM InvPmt"))
        End Using
    End Sub

    <Fact>
    Public Sub StoreGoodsInAndPaymentPostSupplierAndProductStats()
        Using t As New TestDatabases
            Seed(t)
            ' A goods-in header GI from the supplier: its SubTotal 32 goes to month purchases and
            ' the graph's PurchVal, and its Total 35 to the Current and Total balances.
            Assert.Equal("Success", Dx(t, "RecordCount~_ID~_TrnType~_Source~_SuppCode~_InvNo~_DueDate~_SubTotal~_Total~_UnPaid" &
                "~|1~_GI7~_GI~_STAT~_S1~_INV3~_2026-03-15~_32~_35~_35", "Pbstrans", "ID", 1))
            Assert.Equal("32|35|35", t.Scalar("VELVATIX.Mdb", "SELECT PurValMtd||'|'||[Current]||'|'||Total FROM Supplier"))
            Assert.Equal(32L, t.Scalar("VELVATIX.Mdb", "SELECT PurchVal FROM SuppGrph WHERE SuppCode = 'S1' AND Year = 2026 AND Month = 3"))

            ' Four of P1 are received at Price 8, Nett 32.
            Assert.Equal("Success", Dx(t, "RecordCount~_ID~_Lne~_TrnType~_Source~_PartsLabour~_Part~_Supp~_Price~_Nett~_DueDate" &
                "~|1~_GI7~_1~_GI~_STAT~_P~_P1~_4~_8~_32~_2026-03-15", "StkTrans", "IDLine", 2))
            ' (10 before * 5 + 4 received * 8) / 14
            Assert.Equal("14.0|4.0|5.8571|8|5.0|4.0|32", t.Scalar("VELVATIX.Mdb", "SELECT InStkQty||'|'||LocalQty||'|'||AveCost||'|'||LastCost||'|'||AllocQty||'|'||PurQtyMtd||'|'||PurValMtd FROM Product"))
            ' The 4 received go into store area ST1: 6 + 4 = 10.
            Assert.Equal(10L, t.Scalar("VELVATIX.Mdb", "SELECT InStkQty FROM ProdCsgn WHERE Area = 'ST1'"))

            ' A payment two months after the invoice's date comes off the sixty days balance.
            Assert.Equal("Success", Dx(t, "RecordCount~_Reference~_InvNo~_CustSupp~_Amount~_TrnDate~_ApplyDate~_Batch" &
                "~|1~_SP4~_INV3~_S1~_20~_2026-03-20~_2026-01-15~_4", "InvPmt", "Reference", 2))
            ' The 35 unpaid less the payment of 20 leaves 15.
            Assert.Equal("20|15", t.Scalar("VELVATIX.Mdb", "SELECT Paid||'|'||UnPaid FROM Pbstrans WHERE ID = 'GI7'"))
            ' Current keeps its 35 while SixtyDays goes to -20, so Total is 35 - 20 = 15.
            Assert.Equal("20|35|-20|15", t.Scalar("VELVATIX.Mdb", "SELECT PaidMtd||'|'||[Current]||'|'||SixtyDays||'|'||Total FROM Supplier"))
            Assert.Equal(20L, t.Scalar("VELVATIX.Mdb", "SELECT PaidVal FROM SuppGrph"))
        End Using
    End Sub

    <Fact>
    Public Sub ReceiptWithoutItsInvoiceOrLinesIsNotKept()
        Using t As New TestDatabases
            Seed(t)
            ' InvNo 56 matches no invoice. The call still answers Success, but it keeps no row and
            ' posts nothing to the customer.
            Assert.Equal("Success", Dx(t, "RecordCount~_Reference~_InvNo~_CustSupp~_Amount~_TrnDate~_ApplyDate~_Batch" &
                "~|1~_CR9~_56~_C1~_12~_2026-03-20~_2026-03-15~_3", "InvPmt", "Reference", 2))
            Assert.Equal(0L, t.Scalar("VELVATIX.Mdb", "SELECT Count(*) FROM InvPmt"))
            Assert.Equal(DBNull.Value, t.Scalar("VELVATIX.Mdb", "SELECT RecMtd FROM Customer"))
            ' Nor is a receipt's header whose batch brought no receipt lines.
            Assert.Equal("Success", Dx(t, "RecordCount~_ID~_TrnType~_CustCode~_BatchNo~|1~_CR9~_CR~_C1~_3", "Pbstrans", "ID", 1))
            ' The receipt header CR9 for batch 3 is dropped too, since the only receipt in that
            ' batch was refused.
            Assert.Equal(0L, t.Scalar("VELVATIX.Mdb", "SELECT Count(*) FROM Pbstrans"))
        End Using
    End Sub

    <Fact>
    Public Sub FailedPostingAnswersBangAndRollsBack()
        Using t As New TestDatabases
            Seed(t)
            ' Without a due date the customer graph has no month: the customer totals already posted are undone.
            Assert.Equal("!Error in Customer Stats Update", Dx(t, "RecordCount~_ID~_TrnType~_Source~_CustCode~_SubTotal" &
                "~|1~_IE55~_IE~_STAT~_C1~_20", "Pbstrans", "ID", 1))
            ' The failure comes back as text starting with "!". Both the customer totals and the
            ' header insert are gone, so the whole call is undone together.
            Assert.Equal(DBNull.Value, t.Scalar("VELVATIX.Mdb", "SELECT SalValMtd FROM Customer"))
            Assert.Equal(0L, t.Scalar("VELVATIX.Mdb", "SELECT Count(*) FROM Pbstrans"))
        End Using
    End Sub

    <Fact>
    Public Sub StoreStockMovesPostToItsConsignmentAreaAndKits()
        Using t As New TestDatabases
            Seed(t)
            ' Kit tests switch AutoKit on, add a VELVATIXInfo row with SupressKitTrn 0, and mark
            ' P1 and kit K1 ZeroStock 0. Under this setup a kit sale is expected to build the kits
            ' sold.
            t.Exec("VELVATIX.Mdb", "UPDATE Info SET AutoKit = 1")
            t.Exec("VELVATIX.Mdb", "INSERT INTO VELVATIXInfo (SupressKitTrn) VALUES (0)")
            t.Exec("VELVATIX.Mdb", "UPDATE Product SET ZeroStock = 0")
            t.Exec("VELVATIX.Mdb", "INSERT INTO Product (Part, ZeroStock) VALUES ('K1', 0)")
            ' One K1 is made of 2 of P1.
            t.Exec("VELVATIX.Mdb", "INSERT INTO Kit (KitCode, KitPart, KitQty) VALUES ('K1', 'P1', 2)")
            ' 2 returned to the warehouse, a stocktake finds 1 less, 3 kits of 2 each are sold.
            Assert.Equal("Success", Dx(t, "RecordCount~_ID~_Lne~_TrnType~_Source~_PartsLabour~_Part~_Supp~_DueDate~_BatchNo" &
                "~|1~_CG3~_1~_CG~_STAT~_P~_P1~_2~_2026-03-15~_4~|2~_ST4~_1~_ST~_X~_P~_P1~_-1~_2026-03-15~_4~|3~_IE5~_1~_IE~_STAT~_P~_K1~_3~_2026-03-15~_4", "StkTrans", "IDLine", 2))
            ' Tracing ST1: 6 - 2 returned - 1 stocktake - 6 parts for three kits = -3. Tracing WH:
            ' 4 + 2 returned = 6. The stocktake line has Source X yet still lands in ST1.
            Assert.Equal("-3.0|6.0", t.Scalar("VELVATIX.Mdb", "SELECT group_concat(InStkQty, '|') FROM (SELECT InStkQty FROM ProdCsgn WHERE Part = 'P1' ORDER BY Area)"))
            ' The product's total moves only by the stocktake and the kit parts, 10 - 1 - 6 = 3,
            ' since the return shifts stock between areas. The 6 parts used count as usage.
            Assert.Equal("3.0|6.0|6.0", t.Scalar("VELVATIX.Mdb", "SELECT InStkQty||'|'||LocalQty||'|'||UseQtyMtd FROM Product WHERE Part = 'P1'"))
            Assert.Equal(6L, t.Scalar("VELVATIX.Mdb", "SELECT UsageQty FROM ProdGrph WHERE Part = 'P1' AND Year = 2026 AND Month = 3"))
            ' The kit's parts go out of stock and the kit comes in, each with its stock move.
            Assert.Equal(0L, t.Scalar("VELVATIX.Mdb", "SELECT InStkQty FROM ProdCsgn WHERE Part = 'K1'"))
            ' The three lines sent come first in UID order, followed by the two KM moves the kit
            ' build adds.
            Assert.Equal("CG|ST|IE|KM|KM", t.Scalar("VELVATIX.Mdb", "SELECT group_concat(TrnType, '|') FROM (SELECT TrnType FROM StkTrans ORDER BY UID)"))
        End Using
    End Sub

    <Fact>
    Public Sub KitMadeAgainAfterItsSaleIsCostedOnTheStockHeld()
        Using t As New TestDatabases
            Seed(t)
            t.Exec("VELVATIX.Mdb", "UPDATE Info SET AutoKit = 1")
            t.Exec("VELVATIX.Mdb", "INSERT INTO VELVATIXInfo (SupressKitTrn) VALUES (0)")
            t.Exec("VELVATIX.Mdb", "UPDATE Product SET ZeroStock = 0")
            t.Exec("VELVATIX.Mdb", "INSERT INTO Product (Part, ZeroStock, InStkQty, AveCost) VALUES ('K1', 0, 10, 5)")
            t.Exec("VELVATIX.Mdb", "INSERT INTO ProdCsgn (Part, Area, InStkQty, AveCost) VALUES ('K1', 'ST1', 10, 5)")
            t.Exec("VELVATIX.Mdb", "INSERT INTO Kit (KitCode, KitPart, KitQty) VALUES ('K1', 'P1', 2)")
            ' 4 of 10 kits at 5 are sold and 4 made again of 2 parts at 5: (6 * 5 + 4 * 10) / 10 in the item and the store.
            Assert.Equal("Success", Dx(t, "RecordCount~_ID~_Lne~_TrnType~_Source~_PartsLabour~_Part~_Supp~_DueDate~_BatchNo" &
                "~|1~_IE5~_1~_IE~_STAT~_P~_K1~_4~_2026-03-15~_4", "StkTrans", "IDLine", 2))
            ' printf with %g prints 10 and 7 without trailing zeros. Each rebuilt kit costs 2
            ' parts at P1's AveCost of 5, that is 10.
            Assert.Equal("10|7|7", t.Scalar("VELVATIX.Mdb", "SELECT printf('%g|%g|%g', p.InStkQty, p.AveCost, c.AveCost) FROM Product p, ProdCsgn c WHERE p.Part = 'K1' AND c.Part = 'K1' AND c.Area = 'ST1'"))
        End Using
    End Sub

    <Fact>
    Public Sub StoreOrderGoesToTheOrdersDatabaseOnANewPackingSlip()
        Using t As New TestDatabases
            Seed(t)
            ' The order header and its line arrive in separate calls, and each answers Success.
            Assert.Equal("Success", Dx(t, "RecordCount~_ID~_TrnType~_CustCode~_Total~|1~_CO5~_CO~_C1~_22", "Pbstrans", "ID", 1))
            Assert.Equal("Success", Dx(t, "RecordCount~_ID~_Lne~_TrnType~_Part~_Ord~|1~_CO5~_1~_CO~_P1~_2", "StkTrans", "IDLine", 2))
            ' Both counters step by one: the order takes packing slip 31 and receipt batch 8.
            Assert.Equal("31|8", t.Scalar("VELVATIX.Mdb", "SELECT PackSlipNo||'|'||RecBatchNo FROM Info"))
            ' In the orders database PBO.Mdb, the header is renumbered CO31 after its packing
            ' slip, with Status F and Source ONLINE, and the store goes into Area.
            Assert.Equal("CO31|31|8|F|ONLINE|ST1|22", t.Scalar("PBO.Mdb", "SELECT ID||'|'||PackSlip||'|'||BatchNo||'|'||Status||'|'||Source||'|'||Area||'|'||Total FROM Pbstrans"))
            ' The line joins the renumbered header, and its Supp is set to the ordered quantity 2.
            Assert.Equal("CO31|31|8|ONLINE|2.0|2.0", t.Scalar("PBO.Mdb", "SELECT ID||'|'||PackSlip||'|'||BatchNo||'|'||Source||'|'||Ord||'|'||Supp FROM StkTrans"))
            ' Nothing of the order stays in the head-office Pbstrans.
            Assert.Equal(0L, t.Scalar("VELVATIX.Mdb", "SELECT Count(*) FROM Pbstrans"))
        End Using
    End Sub

    <Fact>
    Public Sub MasterDataUpdatesAndAdds()
        Using t As New TestDatabases
            Seed(t)
            ' UpdateVELVATIXData and UpdateUID find products by UID, so P1 is given UID 1.
            t.Exec("VELVATIX.Mdb", "UPDATE Product SET UID = 1")
            Dim svc As New Online.Online
            Dim db As String = t.PathOf("VELVATIX.Mdb")
            ' A row marked A only adds a product: an existing one keeps its own.
            Assert.Equal("Success", Dx(t, "RecordCount~_Part~_PriceLvl~_Descr~|1~_P1~_A~_Changed~|2~_P2~_A~_Washer", "Product", "Part", 1))
            Assert.Equal("Nut|Washer", t.Scalar("VELVATIX.Mdb", "SELECT group_concat(Descr, '|') FROM (SELECT Descr FROM Product ORDER BY Part)"))

            ' The DataTable's name picks the table and its columns pick the fields. All values go
            ' in as text.
            Dim table As New Data.DataTable("Product")
            table.Columns.Add("UID") : table.Columns.Add("Descr") : table.Columns.Add("Price1")
            table.Rows.Add("1", "Hex nut", "2.5")
            ' UID 99 matches no product, so the row is added as a new product with a UID of its
            ' own, as the second assert below checks.
            table.Rows.Add("99", "Pin", "")
            Dim ds As New Data.DataSet
            ds.Tables.Add(table)
            Assert.Equal("Success", svc.UpdateVELVATIXData(ds, db))
            Assert.Equal("Hex nut|2.5", t.Scalar("VELVATIX.Mdb", "SELECT Descr||'|'||Price1 FROM Product WHERE UID = 1"))
            Assert.Equal(1L, t.Scalar("VELVATIX.Mdb", "SELECT Count(*) FROM Product WHERE Descr = 'Pin' AND UID <> 99"))
            ' A Null text clears the field.
            table.Rows.Clear() : table.Rows.Add("1", DBNull.Value, "")
            Assert.Equal("Success", svc.UpdateVELVATIXData(ds, db))
            Assert.Equal(1L, t.Scalar("VELVATIX.Mdb", "SELECT Descr IS NULL FROM Product WHERE UID = 1"))

            ' UpdateUID sets one field of the row with that UID. The text "true" is stored in
            ' ZeroStock as 1.
            Assert.Equal("Success", svc.UpdateUID("1", "VELVATIX.Mdb", "Product", t.Folder, "Price1", "12.5"))
            Assert.Equal("Success", svc.UpdateUID("1", "VELVATIX.Mdb", "Product", t.Folder, "ZeroStock", "true"))
            Assert.Equal("12.5|1", t.Scalar("VELVATIX.Mdb", "SELECT Price1||'|'||ZeroStock FROM Product WHERE UID = 1"))

            ' Each Add method answers Success for a new code and a "!" message for one already
            ' held. The counts come to C1 and C2; P1, P2, the added pin and P3; and S1 and S2.
            Assert.Equal("Success", svc.AddCustomer("C2", t.Folder, "VELVATIX.Mdb"))
            Assert.Equal("!Customer already exists...", svc.AddCustomer("C2", t.Folder, "VELVATIX.Mdb"))
            Assert.Equal("Success", svc.AddProduct("P3", t.Folder, "VELVATIX.Mdb"))
            Assert.Equal("!Part Number already exists...", svc.AddProduct("P1", t.Folder, "VELVATIX.Mdb"))
            Assert.Equal("Success", svc.AddSupplier("S2", t.Folder, "VELVATIX.Mdb"))
            Assert.Equal("!Supplier Code already exists...", svc.AddSupplier("S1", t.Folder, "VELVATIX.Mdb"))
            Assert.Equal("2|4|2", t.Scalar("VELVATIX.Mdb", "SELECT (SELECT Count(*) FROM Customer)||'|'||(SELECT Count(*) FROM Product)||'|'||(SELECT Count(*) FROM Supplier)"))

            ' UpdatePBSSQL runs the statement as given against the database path. An unknown table
            ' answers text starting with "!".
            Assert.Equal("Success", svc.UpdatePBSSQL("Update Product set Descr = 'Bolt' where Part = 'P3'", db))
            Assert.Equal("Bolt", t.Scalar("VELVATIX.Mdb", "SELECT Descr FROM Product WHERE Part = 'P3'"))
            Assert.StartsWith("!", svc.UpdatePBSSQL("Update Nothing set X = 1", db))
        End Using
    End Sub

    <Fact>
    Public Sub CentralServicePostsAStoreSaleAndMasterData()
        Using t As New TestDatabases
            Seed(t)
            t.Exec("VELVATIX.Mdb", "UPDATE Product SET UID = 1")
            Dim svc As New Online.CentralService
            ' CentralService takes the same tables as Online, but with fields split by "_" and
            ' records by "|".
            Assert.Equal("Success", svc.UpdateDX("RecordCount_ID_TrnType_Source_CustCode_BillTo_DueDate_SubTotal_Profit_Total_UnPaid" &
                "|1_IE55_IE_STAT_C1_C1_2026-03-15_20_8_22_22", "Pbstrans", "ID", 1, "ST1", t.Folder))
            Assert.Equal("Success", svc.UpdateDX("RecordCount_ID_Lne_TrnType_Source_PartsLabour_Part_Supp_Nett_SalesTax_Profit_DueDate" &
                "|1_IE55_1_IE_STAT_P_P1_2_22_2_8_2026-03-15", "StkTrans", "IDLine", 2, "ST1", t.Folder))
            Assert.Equal("Success", svc.UpdateDX("RecordCount_Reference_InvNo_CustSupp_Amount_TrnDate_ApplyDate_Batch" &
                "|1_CR9_55_C1_12_2026-03-20_2026-03-15_3", "InvPmt", "Reference", 2, "ST1", t.Folder))
            ' The same sale and receipt give the same figures as the Online test: sales 20,
            ' receipt 12, and Current 22 - 12 = 10.
            Assert.Equal("20|12|10", t.Scalar("VELVATIX.Mdb", "SELECT SalValMtd||'|'||RecMtd||'|'||[Current] FROM Customer"))
            Assert.Equal("8.0|2.0", t.Scalar("VELVATIX.Mdb", "SELECT InStkQty||'|'||SalQtyMtd FROM Product"))
            Assert.Equal("20", t.Scalar("VELVATIX.Mdb", "SELECT SalValMtd||'' FROM ProdCsgn WHERE Area = 'ST1'"))
            Assert.Equal("12|10", t.Scalar("VELVATIX.Mdb", "SELECT Paid||'|'||UnPaid FROM Pbstrans WHERE ID = 'IE55'"))

            Assert.Equal("Success", svc.UpdateUID("1", "VELVATIX.Mdb", "Product", t.Folder, "Price1", "12.5"))
            Assert.Equal(12.5, t.Scalar("VELVATIX.Mdb", "SELECT Price1 FROM Product"))
            ' Unlike Online, CentralService.AddCustomer answers the new code rather than Success.
            Assert.Equal("C2", svc.AddCustomer("C2", t.Folder, "VELVATIX.Mdb"))
            Assert.Equal("!Customer already exists...", svc.AddCustomer("C2", t.Folder, "VELVATIX.Mdb"))
        End Using
    End Sub

    <Fact>
    Public Sub CentralServicePostsGoodsInPaymentAndStockMoves()
        Using t As New TestDatabases
            Seed(t)
            Dim svc As New Online.CentralService
            Assert.Equal("Success", svc.UpdateDX("RecordCount_ID_TrnType_Source_SuppCode_InvNo_DueDate_SubTotal_Total_UnPaid" &
                "|1_GI7_GI_STAT_S1_INV3_2026-03-15_32_35_35", "Pbstrans", "ID", 1, "ST1", t.Folder))
            ' 4 received, 2 returned to the warehouse, a stocktake finds 1 less.
            Assert.Equal("Success", svc.UpdateDX("RecordCount_ID_Lne_TrnType_Source_PartsLabour_Part_Supp_Price_Nett_DueDate" &
                "|1_GI7_1_GI_STAT_P_P1_4_8_32_2026-03-15|2_CG3_1_CG_STAT_P_P1_2_0_0_2026-03-15|3_ST4_1_ST_X_P_P1_-1_0_0_2026-03-15", "StkTrans", "IDLine", 2, "ST1", t.Folder))
            Assert.Equal("Success", svc.UpdateDX("RecordCount_Reference_InvNo_CustSupp_Amount_TrnDate_ApplyDate_Batch" &
                "|1_SP4_INV3_S1_20_2026-03-20_2026-03-15_4", "InvPmt", "Reference", 2, "ST1", t.Folder))
            ' Purchases are 32 and the payment 20. Here the payment's apply date falls in the
            ' invoice's month, so it comes off Current: 35 - 20 = 15.
            Assert.Equal("32|20|15|15", t.Scalar("VELVATIX.Mdb", "SELECT PurValMtd||'|'||PaidMtd||'|'||[Current]||'|'||Total FROM Supplier"))
            ' Stock is 10 + 4 - 1 = 13. The CG and ST lines carry Price 0 and leave AveCost at the
            ' goods-in average of 5.8571.
            Assert.Equal("13.0|6.0|5.8571|4.0", t.Scalar("VELVATIX.Mdb", "SELECT InStkQty||'|'||LocalQty||'|'||AveCost||'|'||PurQtyMtd FROM Product"))
            ' ST1 is 6 + 4 - 2 - 1 = 7, and WH is 4 + 2 = 6.
            Assert.Equal("7.0|6.0", t.Scalar("VELVATIX.Mdb", "SELECT group_concat(InStkQty, '|') FROM (SELECT InStkQty FROM ProdCsgn ORDER BY Area)"))
            Assert.Equal("20|15", t.Scalar("VELVATIX.Mdb", "SELECT Paid||'|'||UnPaid FROM Pbstrans"))
        End Using
    End Sub

    <Fact>
    Public Sub CentralServiceNewCustomerTakesTheSaleNameAndAddress()
        Using t As New TestDatabases
            Seed(t)
            ' A sale for the unknown customer C7 creates that customer from the header's Name and
            ' Address1, in the store's area.
            Assert.Equal("Success", New Online.CentralService().UpdateDX("RecordCount_ID_TrnType_Source_CustCode_BillTo_Name_Address1_DueDate_SubTotal_Profit_Total_UnPaid" &
                "|1_IE56_IE_STAT_C7_C7_Ann Lee_2 High St_2026-03-15_20_8_22_22", "Pbstrans", "ID", 1, "ST1", t.Folder))
            Assert.Equal("Ann Lee|2 High St|ST1", t.Scalar("VELVATIX.Mdb", "SELECT Name||'|'||Address1||'|'||Area FROM Customer WHERE CustCode = 'C7'"))
        End Using
    End Sub

    <Fact>
    Public Sub CentralServiceKitsBuiltAfterASaleAverageTheKitCost()
        Using t As New TestDatabases
            Seed(t)
            t.Exec("VELVATIX.Mdb", "UPDATE Info SET AutoKit = 1")
            t.Exec("VELVATIX.Mdb", "INSERT INTO VELVATIXInfo (SupressKitTrn) VALUES (0)")
            t.Exec("VELVATIX.Mdb", "UPDATE Product SET ZeroStock = 0")
            ' K1 has a product cost of 20, while its ST1 row carries no AveCost.
            t.Exec("VELVATIX.Mdb", "INSERT INTO Product (Part, ZeroStock, InStkQty, AveCost) VALUES ('K1', 0, 10, 20)")
            t.Exec("VELVATIX.Mdb", "INSERT INTO ProdCsgn (Part, Area, InStkQty) VALUES ('K1', 'ST1', 10)")
            t.Exec("VELVATIX.Mdb", "INSERT INTO Kit (KitCode, KitPart, KitQty) VALUES ('K1', 'P1', 2)")
            ' 2 kits sold are built again from 2 x P1 at 5: 8 left at 20 and 2 new at 10 average 18.
            Assert.Equal("Success", New Online.CentralService().UpdateDX("RecordCount_ID_Lne_TrnType_Source_PartsLabour_Part_Supp_DueDate_BatchNo" &
                "|1_IE5_1_IE_STAT_P_K1_2_2026-03-15_4", "StkTrans", "IDLine", 2, "ST1", t.Folder))
            Assert.Equal("10.0|18", t.Scalar("VELVATIX.Mdb", "SELECT InStkQty||'|'||AveCost FROM Product WHERE Part = 'K1'"))
        End Using
    End Sub

    <Fact>
    Public Sub CentralServiceKitZeroStockPartMovesAtNoCost()
        Using t As New TestDatabases
            Seed(t)
            t.Exec("VELVATIX.Mdb", "UPDATE Info SET AutoKit = 1")
            t.Exec("VELVATIX.Mdb", "INSERT INTO VELVATIXInfo (SupressKitTrn) VALUES (0)")
            t.Exec("VELVATIX.Mdb", "UPDATE Product SET ZeroStock = 0")
            ' P2 is ZeroStock 1 with AveCost 3.
            t.Exec("VELVATIX.Mdb", "INSERT INTO Product (Part, ZeroStock, AveCost) VALUES ('K1', 0, 20), ('P2', 1, 3)")
            t.Exec("VELVATIX.Mdb", "INSERT INTO Kit (KitCode, KitPart, KitQty) VALUES ('K1', 'P1', 2), ('K1', 'P2', 1)")
            ' P1 moves at 2 x 5; P2 is not held in stock, so its move carries no cost.
            Assert.Equal("Success", New Online.CentralService().UpdateDX("RecordCount_ID_Lne_TrnType_Source_PartsLabour_Part_Supp_DueDate_BatchNo" &
                "|1_IE5_1_IE_STAT_P_K1_1_2026-03-15_4", "StkTrans", "IDLine", 2, "ST1", t.Folder))
            ' Each part's KM row carries quantity times average cost when the part is held: P1
            ' gives 2 x 5 = 10, and P2 gives 0 rather than 1 x 3.
            Assert.Equal("10|0", t.Scalar("VELVATIX.Mdb", "SELECT printf('%g|%g', (SELECT Cost FROM StkTrans WHERE TrnType = 'KM' AND Part = 'P1'), (SELECT Cost FROM StkTrans WHERE TrnType = 'KM' AND Part = 'P2'))"))
        End Using
    End Sub
End Class
