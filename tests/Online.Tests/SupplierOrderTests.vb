Imports Xunit

Public Class SupplierOrderTests
    ''' <summary>The order as the store sends it: header table ~~ lines table, each a header row and data rows.</summary>
    Private Shared Function Order(ByVal supp As String, ByVal orderNo As String, ByVal uid As String, ByVal qty As Integer) As String
        ' The text is the header table with one data row, then "~~", then the lines table with one
        ' row; fields are split by "~_" and rows by "~|". For quantity q, the header carries
        ' SubTotal 8q, GST 0.8q and Total 8.8q in area NSW, and the line orders and supplies q of
        ' P1 (supplier part SP1) at Price 8. OrderNo "0" asks for a new order, and uid is the
        ' line's UID.
        Return "UID~_SuppCode~_BillTo~_Name~_Address1~_Address2~_Address3~_DelName~_DelAd1~_DelAd2~_DelAd3~_PackSlip~_OrderNo~_DueDate~_Reference~_SalesMan~_Courier~_ConNote~_Cartons~_Weight~_Message~_SubTotal~_Freight~_GST~_Total~_Area~_Status~_UserID~_Paid~_PmtMethod~_Tendered~_Change~_InvoicedBy~_PackedBy~_CheckedBy~_CashDiscRate~_CashDiscAmount~_CommRate~_CommAmount~_PayDays~_PayDate~_DeptCode~_GLCode" &
            "~|0~_" & supp & "~_~_~_~_~_~_~_~_~_~_~_" & orderNo & "~_2026-03-15~_~_~_~_~_~_~_~_" & qty * 8 & "~_0~_" & qty * 0.8 & "~_" & qty * 8.8 & "~_NSW~_Open~_WEB~_0~_0~_0~_0~_~_~_~_0~_0~_0~_0~_~_~_~_" &
            "~~RecordCount~_Part~_RefPart~_Description~_Status~_Ord~_Supp~_RefPrice~_Disc~_Price~_Total~_UID~|0~_P1~_SP1~_Nut~_0~_" & qty & "~_" & qty & "~_9~_~_8~_" & qty * 8 & "~_" & uid
    End Function

    ''' <summary>
    ''' Tax rate G is 10 with prices excluding tax, and consignment is off. The last order number is
    ''' 41 and the receipt batch 7. P1 uses tax code G at cost 5, with nothing on order.
    ''' </summary>
    Private Shared Sub Seed(ByVal t As TestDatabases)
        t.Exec("VELVATIX.Mdb", "INSERT INTO VELVATIXInfo (TaxRateG, GSTIncPrice) VALUES (10, 0)")
        t.Exec("VELVATIX.Mdb", "INSERT INTO Info (Pbsdate, CsgnYN, OrderNo, RecBatchNo, PeriodNo, YearNo) VALUES ('2026-03-01 00:00:00', 0, 41, 7, 3, 2026)")
        t.Exec("VELVATIX.Mdb", "INSERT INTO Supplier (SuppCode, Name, Address1) VALUES ('S1', 'Bolts Ltd', '1 Main St')")
        t.Exec("VELVATIX.Mdb", "INSERT INTO Product (Part, TaxCode, AveCost, SuppOrdQty, SuppOrdVal) VALUES ('P1', 'G', 5, 0, 0)")
    End Sub

    <Fact>
    Public Sub NewOrderIsNumberedAndPostedThenAResendReplacesIt()
        Using t As New TestDatabases
            Seed(t)
            Dim svc As New Online.Online
            ' The new order takes 41 + 1 = 42, which is answered as text and saved back to Info.
            Assert.Equal("42", svc.UpdateSupplierOrderDX(Order("S1", "0", "0", 4), t.Folder))
            Assert.Equal(42L, t.Scalar("VELVATIX.Mdb", "SELECT OrderNo FROM Info"))
            ' The header is stored in PBO.Mdb as SO42. Its delivery name and first address line
            ' are filled from the supplier record, with batch 8, Total 35.2 and Parts 32.
            Assert.Equal("SO|S1|Bolts Ltd|1 Main St|8|35.2|32|O|OPEN", t.Scalar("PBO.Mdb", "SELECT TrnType||'|'||SuppCode||'|'||DelNme||'|'||DelAd1||'|'||BatchNo||'|'||Total||'|'||Parts||'|'||Status||'|'||Reference FROM VelvatixTrans WHERE ID = 'SO42'"))
            ' The line takes the product's tax code and cost: tax is 10% of 32 = 3.2, and cost is
            ' 5.
            Assert.Equal("P1|SP1|4.0|32|G|3.2|5", t.Scalar("PBO.Mdb", "SELECT Part||'|'||AltPart||'|'||Supp||'|'||Nett||'|'||TaxCode||'|'||SalesTax||'|'||Cost FROM StkTrans WHERE ID = 'SO42'"))
            Assert.Equal("4.0|32", t.Scalar("VELVATIX.Mdb", "SELECT SuppOrdQty||'|'||SuppOrdVal FROM Product"))
            ' The SOInv row marks the description with "*".
            Assert.Equal("S1|42|P1|Nut*|4.0|8|4.0|8", t.Scalar("VELVATIX.Mdb", "SELECT SuppCode||'|'||OrderNumber||'|'||Part||'|'||Description||'|'||QtyOrdered||'|'||PriceOrdered||'|'||QtySupplied||'|'||PriceSupplied FROM SOInv"))

            ' Sent again under its number with the line's UID: the old quantity comes off the product first.
            Dim uid As String = t.Scalar("PBO.Mdb", "SELECT UID FROM StkTrans WHERE ID = 'SO42'").ToString()
            ' The product's on-order figures become 0 + 4 - 4 + 6 = 6 and 32 - 32 + 48 = 48. The
            ' line is replaced, not added.
            Assert.Equal("42", svc.UpdateSupplierOrderDX(Order("S1", "42", uid, 6), t.Folder))
            Assert.Equal("6.0|48", t.Scalar("VELVATIX.Mdb", "SELECT SuppOrdQty||'|'||SuppOrdVal FROM Product"))
            Assert.Equal("1|6.0", t.Scalar("PBO.Mdb", "SELECT Count(*)||'|'||Max(Supp) FROM StkTrans WHERE ID = 'SO42'"))
            Assert.Equal(1L, t.Scalar("PBO.Mdb", "SELECT Count(*) FROM VelvatixTrans"))
        End Using
    End Sub

    <Fact>
    Public Sub UnknownSupplierOrOrderIsRefusedAndNothingKept()
        Using t As New TestDatabases
            Seed(t)
            Dim svc As New Online.Online
            ' An unknown supplier is answered without "!" and leaves the order counter at 41.
            Assert.Equal("Error - No Matching Supplier - S9", svc.UpdateSupplierOrderDX(Order("S9", "0", "0", 4), t.Folder))
            Assert.Equal(41L, t.Scalar("VELVATIX.Mdb", "SELECT OrderNo FROM Info"))
            Assert.Equal("Error - No Matching OrderNumber Slip - 77", svc.UpdateSupplierOrderDX(Order("S1", "77", "0", 4), t.Folder))
            ' A code containing "../" is refused with the "!" form.
            Assert.Equal("!Error - Invalid Supplier Code - ../S1", svc.UpdateSupplierOrderDX(Order("../S1", "0", "0", 4), t.Folder))
            Assert.Equal(0L, t.Scalar("PBO.Mdb", "SELECT Count(*) FROM StkTrans"))
        End Using
    End Sub

    <Fact>
    Public Sub ConsignmentAreaGetsTheOrderedQuantity()
        Using t As New TestDatabases
            Seed(t)
            t.Exec("VELVATIX.Mdb", "UPDATE Info SET CsgnYN = 1, CsgnWH = 'WH'")
            Dim svc As New Online.Online
            Assert.Equal("42", svc.UpdateSupplierOrderDX(Order("S1", "0", "0", 4), t.Folder))
            ' With consignment on, the header's area NSW gets a ProdCsgn row holding the ordered 4
            ' and 32 and the product's cost of 5.
            Assert.Equal("4.0|32|5", t.Scalar("VELVATIX.Mdb", "SELECT SuppOrdQty||'|'||SuppOrdVal||'|'||AveCost FROM ProdCsgn WHERE Part = 'P1' AND Area = 'NSW'"))
            Dim uid As String = t.Scalar("PBO.Mdb", "SELECT UID FROM StkTrans WHERE ID = 'SO42'").ToString()
            Assert.Equal("42", svc.UpdateSupplierOrderDX(Order("S1", "42", uid, 6), t.Folder))
            Assert.Equal("6.0|48", t.Scalar("VELVATIX.Mdb", "SELECT SuppOrdQty||'|'||SuppOrdVal FROM ProdCsgn WHERE Part = 'P1' AND Area = 'NSW'"))
        End Using
    End Sub
End Class
