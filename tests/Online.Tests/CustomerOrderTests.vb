Imports System.IO
Imports Xunit

Public Class CustomerOrderTests
    Private Const Head As String = "UID~_CustCode~_BillTo~_Name~_Address1~_Address2~_Address3~_DelName~_DelAd1~_DelAd2~_DelAd3~_PackSlip~_OrderNo~_DueDate~_Reference~_SalesMan~_Courier~_ConNote~_Cartons~_Weight~_Message~_SubTotal~_Freight~_GST~_Total~_Area~_Status~_UserID~_Paid~_PmtMethod~_Tendered~_Change~_InvoicedBy~_PackedBy~_CheckedBy~_CashDiscRate~_CashDiscAmount~_CommRate~_CommAmount~_PayDays~_PayDate~_DeptCode~_GLCode~|"
    Private Const Lines As String = "~~RecordCount~_Part~_RefPart~_Description~_Status~_Ord~_Supp~_RefPrice~_Disc~_Price~_Total~_UID~|0~_P1~_ ~_Nut~_ORD~_3~_3~_ ~_ ~_4.00~_12.00~_ "

    ''' <summary>The order header for customer cust, a new packing slip, final.</summary>
    Private Shared Function Order(ByVal cust As String) As String
        Return Head & "0~_" & cust & "~_~_~_~_~_~_~_~_~_~_~_PO7~_2026-03-15~_~_~_~_~_~_~_~_12.00~_0~_1.20~_13.20~_~_Final~_WEB~_0~_~_0~_0~_~_~_~_~_~_~_~_~_~_~_" & Lines
    End Function

    Private Shared Sub Seed(ByVal t As TestDatabases)
        t.Exec("VELVATIX.Mdb", "INSERT INTO Info (Pbsdate, CsgnYN, PackSlipNo, RecBatchNo) VALUES ('2026-03-01 00:00:00', 0, 40, 7)")
        t.Exec("VELVATIX.Mdb", "INSERT INTO VELVATIXInfo (GSTIncPrice, TaxRateG) VALUES (0, 10)")
        t.Exec("VELVATIX.Mdb", "INSERT INTO Customer (CustCode, Name) VALUES ('C1', 'Main St Garage')")
        t.Exec("VELVATIX.Mdb", "INSERT INTO Product (Part, TaxCode, InStkQty, CustOrdQty, AveCost) VALUES ('P1', 'G', 9, 1, 2)")
        Directory.CreateDirectory(Path.Combine(t.Folder, "POLData"))
    End Sub

    <Fact>
    Public Sub OrderIsBookedOnAPackingSlip()
        Using t As New TestDatabases
            Seed(t)
            Assert.Equal("41", New Online.Online().UpdateCustomerOrderDX(Order("C1"), t.Folder))
            Assert.Equal("C1|CO|Main St Garage|PO7", t.Scalar("PBO.Mdb", "SELECT CustCode || '|' || TrnType || '|' || DelNme || '|' || OrderNo FROM VelvatixTrans WHERE ID = 'CO41'"))
            Assert.Equal("P1|3|12", t.Scalar("PBO.Mdb", "SELECT printf('%s|%g|%g', Part, Supp, Nett) FROM StkTrans WHERE ID = 'CO41'"))
            ' The order is held against stock: 1 + 3 on order, 9 - 4 left.
            Assert.Equal("4|5", t.Scalar("VELVATIX.Mdb", "SELECT printf('%g|%g', CustOrdQty, LocalQty) FROM Product"))
            Assert.Equal("C1 P1", t.Scalar("Online.Mdb", "SELECT CustCode || ' ' || Part FROM Orders"))
            Assert.Contains("C1^", File.ReadAllText(Path.Combine(t.Folder, "POLData", "CO_41.txt")))

            ' The same order as a DataSet, on a second slip.
            Dim ds As New DataSet
            ds.Tables.Add(New Online.Online().fnCreateDataTable(Order("C1").Split({"~~"}, StringSplitOptions.None)(0)))
            ds.Tables(0).TableName = "Pbstrans"
            ds.Tables.Add(New Online.Online().fnCreateDataTable(Lines.Substring(2)))
            ds.Tables(1).TableName = "Stktrans"
            ' With two lines and freight 10, the freight's GST is added once.
            ds.Tables(0).Rows(0)("Freight") = "10"
            ds.Tables(1).ImportRow(ds.Tables(1).Rows(0))
            Assert.Equal("42", New Online.Online().UpdateCustomerOrderDS(ds, t.Folder))
            Assert.Equal("24|3.4|37.4", t.Scalar("PBO.Mdb", "SELECT printf('%g|%g|%g', SubTotal, GST, Total) FROM VelvatixTrans WHERE ID = 'CO42'"))
            Assert.Equal(10.0, CDbl(t.Scalar("VELVATIX.Mdb", "SELECT CustOrdQty FROM Product")))

            ' CentralService writes dates as dd/MM/yyyy text, read in the host's culture (Web.config).
            Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-AU")
            ' It takes the lines as date_part_alt_desc_com_ord_supp_refprice_nett_price_priceex_uid_..., one per |.
            Dim answer As String = New Online.CentralService().UpdateCustomerOrder("h|0_P1__Nut__2_2_0_0_5_5_0_G__1", "", "C1", "PO8", "WEB", "", "ROAD|9", "Final", t.Folder)
            Threading.Thread.CurrentThread.CurrentCulture = culture
            Assert.Equal("43", answer)
            Assert.Equal("C1|10|1|9|20", t.Scalar("PBO.Mdb", "SELECT printf('%s|%g|%g|%g|%g', CustCode, SubTotal, GST, Freight, Total) FROM VelvatixTrans WHERE ID = 'CO43'"))
            Assert.Equal(12.0, CDbl(t.Scalar("VELVATIX.Mdb", "SELECT CustOrdQty FROM Product")))

            ' Consignment turns on (warehouse MAIN, no area row yet) and slip 42 is re-sent: its old line
            ' is taken off a new MAIN row and the new line put back on it.
            t.Exec("VELVATIX.Mdb", "UPDATE Info SET CsgnYN = 1, CsgnWH = 'MAIN'")
            ds.Tables(0).Rows(0)("PackSlip") = "42"
            Assert.Equal("42", New Online.Online().UpdateCustomerOrderDS(ds, t.Folder))
            Assert.Equal("MAIN|0|0", t.Scalar("VELVATIX.Mdb", "SELECT printf('%s|%g|%g', Area, CustOrdQty, CustOrdVal) FROM ProdCsgn"))
        End Using
    End Sub

    <Fact>
    Public Sub ResentOrderRewritesItsFile()
        Using t As New TestDatabases
            Seed(t)
            Assert.Equal("41", New Online.Online().UpdateCustomerOrderDX(Order("C1") & "~|1~_P1~_ ~_Nut~_ORD~_1~_1~_ ~_ ~_4.00~_4.00~_ ", t.Folder))
            ' Slip 41 sent again with one line of two: its file holds the heading and that line.
            Dim uid As String = CStr(t.Scalar("PBO.Mdb", "SELECT UID FROM StkTrans WHERE ID = 'CO41' AND Supp = 3"))
            Assert.Equal("41", New Online.Online().UpdateCustomerOrderDX(Order("C1").Replace("~_~_PO7", "~_41~_PO7").Replace("12.00~_ ", "12.00~_" & uid), t.Folder))
            Assert.Equal(2, File.ReadAllLines(Path.Combine(t.Folder, "POLData", "CO_41.txt")).Length)
            ' The first sending's invoice rows stay and slip 41 gets its own row for the line.
            Assert.Equal("-3,-1,41-3", t.Scalar("VELVATIX.Mdb", "SELECT group_concat(printf('%s-%g', PackSlip, QtyOrdered)) FROM COInv"))
        End Using
    End Sub

    <Fact>
    Public Sub MissingCustomerRollsBack()
        Using t As New TestDatabases
            Seed(t)
            Assert.Equal("!Error - No Matching Customer - C9", New Online.Online().UpdateCustomerOrderDX(Order("C9"), t.Folder))
            Assert.Equal(40L, t.Scalar("VELVATIX.Mdb", "SELECT PackSlipNo FROM Info"))
            Assert.Equal(0L, t.Scalar("PBO.Mdb", "SELECT Count(*) FROM VelvatixTrans"))
        End Using
    End Sub

    <Fact>
    Public Sub ResentOrderRewritesItsExportFile()
        ' The export folder d:\expdata is d:/expdata under the working folder here.
        Dim soi As String = Path.Combine(Environment.CurrentDirectory, "d:", "expdata", "00000041.soi")
        Directory.CreateDirectory(Path.GetDirectoryName(soi))
        Dim ds As New DataSet
        Dim h As DataTable = ds.Tables.Add("Pbstrans"), l As DataTable = ds.Tables.Add("Stktrans")
        h.Columns.AddRange({New DataColumn("DueDate"), New DataColumn("CustCode"), New DataColumn("OrderNo"), New DataColumn("Courier"), New DataColumn("Email")})
        h.Rows.Add("2026-03-15", "C1", "PO7", "", "")
        l.Columns.AddRange({New DataColumn("Part"), New DataColumn("RefPart"), New DataColumn("Status"), New DataColumn("Ord", GetType(Double)), New DataColumn("Price", GetType(Double))})
        l.Rows.Add("P1", "", "ORD", 3, 4) : l.Rows.Add("P2", "", "ORD", 1, 5)
        Try
            Assert.Equal("41", New Online.Online().UpdateCustomerOrderAsFile(ds, "", "41"))
            ' Slip 41 sent again with one line of two: its file holds the heading and that line.
            l.Rows.RemoveAt(1)
            Assert.Equal("41", New Online.Online().UpdateCustomerOrderAsFile(ds, "", "41"))
            Assert.Equal(2, File.ReadAllLines(soi).Length)
        Finally
            File.Delete(soi)
        End Try
    End Sub
End Class
