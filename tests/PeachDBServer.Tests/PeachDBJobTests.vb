Imports System.IO
Imports PeachDBServer

''' <summary>Each job of PeachDB as a caller uses it, on databases made from the shipped schema.</summary>
Public Class PeachDBJobTests
    ' A shop with consignment stock in warehouse MAIN, today 15 June 2026, prices without GST at 10%.
    ' C1 buys at level B, with a quantity break on P1 (70 from 10 up) and 20% off level A for group G2.
    Private Shared Function Shop() As TestDatabases
        Dim dbs As New TestDatabases()
        Dim v As String = "VELVATIX.Mdb"
        dbs.Exec(v, "INSERT INTO Info (Name, CsgnYN, CsgnWH, PriceLvl, PrntRetail, BaseCost, Pbsdate, PackSlipNo, RecBatchNo, PeriodNo, YearNo) VALUES ('Test Shop', 1, 'MAIN', 0, 0, 0, '2026-06-15 00:00:00', 100, 40, 6, 2026)")
        dbs.Exec(v, "INSERT INTO VELVATIXInfo (PriceBySupplier, GSTIncPrice, RefpriceB, CurrentCostAsBase, POS, PriceDecimal, TaxRateG, TaxRateF) VALUES (0, 0, 0, 0, 0, 0, 10, 0)")
        dbs.Exec(v, "INSERT INTO Customer (CustCode, Name, Address1, PriceLvl, Rebate, NoPromo, GSTExempt) VALUES ('C1', 'First Customer', '1 Main St', 'B', 0, 0, 0), ('C2', 'Second', '', 'A', 10, 0, 0)")
        dbs.Exec(v, "INSERT INTO Product (UID, Part, BarCode, Descr, Price1, Price2, GrpCode, InStkQty, CustOrdQty, BkOrdQty, AveCost, Location, FixPrice, TaxCode) VALUES (1, 'P1', '9300001', 'Brake pad', 100, 90, 'G1', 50, 5, 0, 40, 'A1', 0, 'G')")
        dbs.Exec(v, "INSERT INTO Product (UID, Part, Descr, Price1, Price2, GrpCode, InStkQty, CustOrdQty, BkOrdQty, Location, FixPrice, TaxCode, Promo1, ProStDate, ProFinDate) VALUES (2, 'P2', 'Oil filter', 50, 45, 'G2', 8, 0, 1, 'B2', 0, 'G', 42, '2026-06-01 00:00:00', '2026-06-30 00:00:00')")
        dbs.Exec(v, "INSERT INTO ProdCsgn (Part, Area, InStkQty, Location) VALUES ('P1', 'MAIN', 20, 'M-01'), ('P1', 'WEST', 7, '')")
        dbs.Exec(v, "INSERT INTO CsgnArea (Area) VALUES ('MAIN')")
        dbs.Exec(v, "INSERT INTO CustPrce (CustCode, Part, QtyPrice, Price) VALUES ('C1', 'P1', 10, 70)")
        dbs.Exec(v, "INSERT INTO CustPrce (CustCode, [Group], Disc) VALUES ('C1', 'G2', 'A20')")
        Return dbs
    End Function

    Private Shared Function Lookup(ByVal ParamArray rows()() As String) As DataSet
        Dim ds As New DataSet()
        Dim t As DataTable = ds.Tables.Add("Items")
        For Each c As String In New String() {"Barcode", "Part", "Ord", "Description", "RefPrice", "Disc", "Price", "InStkQty", "Available"}
            t.Columns.Add(c)
        Next
        For Each r As String() In rows
            t.Rows.Add(r(0), r(1), r(2))
        Next
        Return ds
    End Function

    <Fact>
    Public Sub CustomerPricingAndStock()
        Using dbs As TestDatabases = Shop()
            Dim peach As New PeachDB()
            Dim ds As DataSet = peach.GetProductStatusDS(Lookup({"", "P1", "12"}, {"", "P2", "1"}, {"9300001", "", "1"}, {"", "", "1"}, {"", "NOPE", "1"}), "", "C1", dbs.Location)
            Dim t As DataTable = ds.Tables(0)
            ' Quantity break reached: fixed part price, warehouse MAIN's stock less what customers hold.
            Assert.Equal({"Brake pad", "70.00", "100.00", "0", "20", "15"}, {t.Rows(0)("Description"), t.Rows(0)("Price"), t.Rows(0)("RefPrice"), t.Rows(0)("Disc"), t.Rows(0)("InStkQty"), t.Rows(0)("Available")})
            ' Group discount A20 on Price1; no stock row in MAIN.
            Assert.Equal({"40.00", "20", "0", "0"}, {t.Rows(1)("Price"), t.Rows(1)("Disc"), t.Rows(1)("InStkQty"), t.Rows(1)("Available")})
            ' Found by bar code, below the break: level B's Price2.
            Assert.Equal({"P1", "90.00", ""}, {t.Rows(2)("Part"), t.Rows(2)("Price"), t.Rows(2)("Disc")})
            ' A line with neither bar code nor part is not the line found before it.
            Assert.Equal({"Not Found", "Not Found"}, {t.Rows(3)("Description"), t.Rows(4)("Description")})

            Dim prices As DataSet = peach.GetProductPriceDS("Select Part, Descr, Price1 from Product Order By Part", "Prices", dbs.Location, "C1", 10)
            Assert.Equal("dsVELVATIX2", prices.DataSetName)
            Assert.Equal({90.0, 40.0}, {prices.Tables("Prices").Rows(0)("CustomerPrice"), prices.Tables("Prices").Rows(1)("CustomerPrice")})
            ' A search that fails says why.
            Assert.StartsWith("!", peach.GetProductPriceDS("Select Part from Product where NoSuchField = 1", "Prices", dbs.Location, "C1", 10).DataSetName)
        End Using
    End Sub

    <Fact>
    Public Sub PricingPromotionRebateAndUnknownCustomer()
        Using dbs As TestDatabases = Shop()
            Dim peach As New PeachDB()
            ' C2: level A less a 10% rebate; P2's promotion (42, running today) beats its list price 50 (not C1's group price 40).
            Dim t As DataTable = peach.GetProductStatusDS(Lookup({"", "P1", "1"}, {"", "P2", "1"}), "", "C2", dbs.Location).Tables(0)
            Assert.Equal({"90.00", "37.80"}, {t.Rows(0)("Price"), t.Rows(1)("Price")})
            dbs.Exec("VELVATIX.Mdb", "UPDATE Customer SET NoPromo = 1 WHERE CustCode = 'C2'")
            Assert.Equal("45.00", peach.GetProductStatusDS(Lookup({"", "P2", "1"}), "", "C2", dbs.Location).Tables(0).Rows(0)("Price"))

            Assert.Equal("!CustomerNotFound", peach.GetProductStatusDS(Lookup({"", "P1", "1"}), "", "NOBODY", dbs.Location).DataSetName)
            Assert.Equal(0, peach.GetProductPriceDS("Select Part from Product", "Prices", dbs.Location, "NOBODY", 10).Tables.Count)
        End Using
    End Sub

    <Fact>
    Public Sub PdaStocktakeList()
        Using dbs As TestDatabases = Shop()
            Dim peach As New PeachDB()
            Dim sql As String = "Select Part, Descr, InStkQty, Location from Product where Part Like 'P*' Order By Part"
            Dim ds As DataSet = peach.GetPDAStocktake(sql, dbs.Location, 10, "MAIN")
            Assert.Equal("dsVELVATIX2", ds.DataSetName)
            Dim t As DataTable = ds.Tables("Product")
            ' Stock and bin come from the area's row; without one, the main warehouse falls back to the product's bin.
            Assert.Equal({20.0, 0.0}, {t.Rows(0)("InStkQty"), t.Rows(1)("InStkQty")})
            Assert.Equal({"M-01", "B2"}, {t.Rows(0)("Location"), t.Rows(1)("Location")})

            Assert.Equal("InvalidArea", peach.GetPDAStocktake(sql, dbs.Location, 10, "NOWHERE").DataSetName)
            Assert.Equal("SelectArea", peach.GetPDAStocktake(sql, dbs.Location, 10, "").DataSetName)
        End Using
    End Sub

    ' Lines are UID, Part, Ord and Supp (both the same), Price.
    Private Shared Function Order(ByVal custCode As String, ByVal packSlip As String, ByVal ParamArray lines()() As String) As DataSet
        Dim ds As New DataSet()
        Dim h As DataTable = ds.Tables.Add("Pbstrans")
        For Each c As String In New String() {"CustCode", "BillTo", "OrderNo", "PackSlip", "Status", "DueDate", "Area", "Name", "Address1", "Address2", "Address3", "DelName", "DelAd1", "DelAd2", "DelAd3", "SalesMan", "UserID", "Courier", "ConNote", "Cartons", "Weight", "Message", "Freight", "Paid", "Tendered", "Change", "InvoicedBy", "PackedBy", "CheckedBy", "GLCode", "DeptCode", "PayDays", "PayDate", "CommRate", "CommAmount", "CashDiscRate", "CashDiscAmount"}
            h.Columns.Add(c).DefaultValue = ""
        Next
        Dim r As DataRow = h.NewRow()
        r("CustCode") = custCode : r("OrderNo") = "W77" : r("PackSlip") = packSlip : r("Status") = "F" : r("DueDate") = "2026-06-20" : r("UserID") = "web"
        h.Rows.Add(r)
        Dim l As DataTable = ds.Tables.Add("Stktrans")
        For Each c As String In New String() {"UID", "Part", "Description", "RefPart", "Ord", "Supp", "Price", "RefPrice", "Disc"}
            l.Columns.Add(c).DefaultValue = ""
        Next
        For Each x As String() In lines
            l.Rows.Add(x(0), x(1), x(1) & " item", "", x(2), x(2), x(3), "", "")
        Next
        Return ds
    End Function

    <Fact>
    Public Sub WebOrderCapture()
        Using dbs As TestDatabases = Shop()
            Directory.CreateDirectory(Path.Combine(dbs.Folder, "Store"))
            Assert.Equal("101", New PeachDB().UpdateCustomerOrderDS(Order("C1", "", {"0", "P1", "3", "70"}, {"0", "P2", "0", "40"}), dbs.Location))

            Assert.Equal(101L, dbs.Scalar("VELVATIX.Mdb", "SELECT PackSlipNo FROM Info"))
            Assert.Equal("C1 CO First Customer FINAL 210 21 231 1", dbs.Scalar("PBO.Mdb", "SELECT printf('%s %s %s %s %g %g %g %g', CustCode, TrnType, DelNme, Reference, SubTotal, GST, Total, Items) FROM VelvatixTrans WHERE ID = 'CO101'"))
            ' One line (the zero line is dropped), stamped with the batch and the stock left after the order.
            Assert.Equal("P1 3 210 41 12", dbs.Scalar("PBO.Mdb", "SELECT group_concat(printf('%s %g %g %g %g', Part, Supp, Nett, BatchNo, InStkQty)) FROM StkTrans WHERE ID = 'CO101'"))
            ' Committed stock on the product and in warehouse MAIN.
            Assert.Equal("8 210 12", dbs.Scalar("VELVATIX.Mdb", "SELECT printf('%g %g %g', CustOrdQty, CustOrdVal, LocalQty) FROM Product WHERE Part = 'P1'"))
            Assert.Equal("3 210 17", dbs.Scalar("VELVATIX.Mdb", "SELECT printf('%g %g %g', CustOrdQty, CustOrdVal, LocalQty) FROM ProdCsgn WHERE Part = 'P1' AND Area = 'MAIN'"))
            Assert.Equal("C1 101 P1 3 210", dbs.Scalar("Online.Mdb", "SELECT group_concat(printf('%s %s %s %g %g', CustCode, PackSlip, Part, Ord, Nett)) FROM Orders"))
            Assert.Equal("P1 3 70 3 70 P1 item*", dbs.Scalar("VELVATIX.Mdb", "SELECT group_concat(printf('%s %g %g %g %g %s', Part, QtyOrdered, PriceOrdered, QtySupplied, PriceSupplied, Description)) FROM COInv"))
            Assert.True(File.Exists(Path.Combine(dbs.Folder, "Store", "C1.XCO")))

            ' The freight's tax is counted once, however many lines the order has.
            Dim freighted As DataSet = Order("C1", "", {"0", "P1", "1", "70"}, {"0", "P2", "1", "40"})
            freighted.Tables(0).Rows(0)("Freight") = "10"
            Assert.Equal("102", New PeachDB().UpdateCustomerOrderDS(freighted, dbs.Location))
            Assert.Equal("110 12 132", dbs.Scalar("PBO.Mdb", "SELECT printf('%g %g %g', SubTotal, GST, Total) FROM VelvatixTrans WHERE ID = 'CO102'"))
        End Using
    End Sub

    <Fact>
    Public Sub WebOrderRollsBackOnUnknownCustomerOrSlip()
        Using dbs As TestDatabases = Shop()
            Dim peach As New PeachDB()
            Assert.Equal("Error - No Matching Customer - NOBODY", peach.UpdateCustomerOrderDS(Order("NOBODY", "", {"0", "P1", "1", "70"}), dbs.Location))
            ' The packing slip number taken before the customer check is given back.
            Assert.Equal(100L, dbs.Scalar("VELVATIX.Mdb", "SELECT PackSlipNo FROM Info"))
            Assert.Equal("Error - No Matching Packing Slip - 999", peach.UpdateCustomerOrderDS(Order("C1", "999", {"0", "P1", "1", "70"}), dbs.Location))
            Assert.Equal(0L, dbs.Scalar("PBO.Mdb", "SELECT Count(*) FROM VelvatixTrans"))
            Assert.StartsWith("!", peach.UpdateCustomerOrderDS(New DataSet(), dbs.Location))
        End Using
    End Sub

    <Fact>
    Public Sub WebOrderResentSlipReplacesItsLines()
        Using dbs As TestDatabases = Shop()
            Dim peach As New PeachDB()
            Assert.Equal("101", peach.UpdateCustomerOrderDS(Order("C1", "", {"0", "P1", "3", "70"}, {"0", "P2", "1", "40"}), dbs.Location))
            Dim uid As String = CStr(dbs.Scalar("PBO.Mdb", "SELECT UID FROM StkTrans WHERE ID = 'CO101' AND Part = 'P1'"))
            ' Re-sent with P1's line at 5 and without P2's: the old quantities are reversed, P2's line is deleted.
            ' P2 has lost its row in MAIN meanwhile: the reversal adds one.
            dbs.Exec("VELVATIX.Mdb", "DELETE FROM ProdCsgn WHERE Part = 'P2'")
            Assert.Equal("101", peach.UpdateCustomerOrderDS(Order("C1", "101", {uid, "P1", "5", "70"}), dbs.Location))
            Assert.Equal("5 350", dbs.Scalar("VELVATIX.Mdb", "SELECT printf('%g %g', CustOrdQty, CustOrdVal) FROM ProdCsgn WHERE Part = 'P1' AND Area = 'MAIN'"))
            Assert.Equal("P1 5", dbs.Scalar("PBO.Mdb", "SELECT group_concat(printf('%s %g', Part, Supp)) FROM StkTrans WHERE ID = 'CO101'"))
            Assert.Equal("10 0", dbs.Scalar("VELVATIX.Mdb", "SELECT group_concat(printf('%g', CustOrdQty), ' ') FROM Product ORDER BY Part"))
            Assert.Equal("1 350 41", dbs.Scalar("PBO.Mdb", "SELECT printf('%d %g %g', Count(*), SubTotal, BatchNo) FROM VelvatixTrans"))
            ' The first sending's invoice rows stay; slip 101's row for P1 is added, then kept up to date.
            uid = CStr(dbs.Scalar("PBO.Mdb", "SELECT UID FROM StkTrans WHERE ID = 'CO101'"))
            Assert.Equal("101", peach.UpdateCustomerOrderDS(Order("C1", "101", {uid, "P1", "6", "70"}), dbs.Location))
            Assert.Equal("-P1-3,-P2-1,101-P1-6", dbs.Scalar("VELVATIX.Mdb", "SELECT group_concat(printf('%s-%s-%g', PackSlip, Part, QtyOrdered)) FROM COInv"))
            Assert.Equal("Error - No Matching Packing Slip UID - 999", peach.UpdateCustomerOrderDS(Order("C1", "101", {"999", "P1", "1", "70"}), dbs.Location))
        End Using
    End Sub

    <Fact>
    Public Sub GetXDSFillsRowsByEitherIndex()
        Using dbs As TestDatabases = Shop()
            Dim ds As New DataSet()
            Dim t As DataTable = ds.Tables.Add("Product")
            For Each c As String In New String() {"Part", "BarCode", "Descr"}
                t.Columns.Add(c)
            Next
            t.Rows.Add("", "9300001", "") : t.Rows.Add("p2", "", "") : t.Rows.Add("ZZ", "", "keep")
            ds = New PeachDB().GetXDS(ds, dbs.PathOf("VELVATIX.Mdb"), "Product", "BarCode", "Part")
            Assert.Equal({"P1", "Brake pad", "P2", "Oil filter", "keep"}, {t.Rows(0)("Part"), t.Rows(0)("Descr"), t.Rows(1)("Part"), t.Rows(1)("Descr"), t.Rows(2)("Descr")})
            Assert.StartsWith("!", New PeachDB().GetXDS(ds, dbs.PathOf("VELVATIX.Mdb"), "Product", "NoSuchIndex", "").DataSetName)
        End Using
    End Sub

    Private Shared Function Rows(ByVal ParamArray values()() As String) As DataSet
        Dim ds As New DataSet()
        Dim t As DataTable = ds.Tables.Add("Product")
        For Each c As String In New String() {"UID", "Part", "Descr", "Price1"}
            t.Columns.Add(c)
        Next
        For Each r As String() In values
            t.Rows.Add(r)
        Next
        Return ds
    End Function

    <Fact>
    Public Sub UpdatesByUIDAndSQL()
        Using dbs As TestDatabases = Shop()
            Dim peach As New PeachDB()
            Dim v As String = dbs.PathOf("VELVATIX.Mdb")
            ' UpdateDS adds the row it can't find and edits the other; an empty number becomes 0, empty text Null.
            Assert.Equal("Success", peach.UpdateDS(Rows({"", "P3", "New part", "12.5"}, {"1", "P1", "", ""}), v))
            Assert.Equal(12.5, CDbl(dbs.Scalar("VELVATIX.Mdb", "SELECT Price1 FROM Product WHERE Part = 'P3'")))
            Assert.Equal("0 1", dbs.Scalar("VELVATIX.Mdb", "SELECT printf('%g %d', Price1, Descr IS NULL) FROM Product WHERE Part = 'P1'"))
            ' UpdateVELVATIXData leaves an empty number as it was.
            Assert.Equal("Success", peach.UpdateVELVATIXData(Rows({"2", "P2", "Filter", ""}), v))
            Assert.Equal("Filter 50", dbs.Scalar("VELVATIX.Mdb", "SELECT printf('%s %g', Descr, Price1) FROM Product WHERE UID = 2"))
            ' Text that is Null stores Null.
            Assert.Equal("Success", peach.UpdateVELVATIXData(Rows({"2", "P2", Nothing, ""}), v))
            Assert.Equal(1L, dbs.Scalar("VELVATIX.Mdb", "SELECT Descr IS NULL FROM Product WHERE UID = 2"))
            ' A failing row (a price that is no number) rolls back the rows before it.
            Assert.StartsWith("!", peach.UpdateVELVATIXData(Rows({"", "P4", "Four", "1"}, {"2", "P2", "Filter", "abc"}), v))
            Assert.Equal(0L, dbs.Scalar("VELVATIX.Mdb", "SELECT Count(*) FROM Product WHERE Part = 'P4'"))

            Assert.Equal("Success", peach.UpdatePBSSQL("Update Product set Descr = 'Pads' where Part = 'p1'", v))
            Assert.Equal("Pads", dbs.Scalar("VELVATIX.Mdb", "SELECT Descr FROM Product WHERE Part = 'P1'"))
            Assert.StartsWith("!", peach.UpdatePBSSQL("Update NoSuchTable set X = 1", v))
        End Using
    End Sub

    <Fact>
    Public Sub DxParsingAndStockSums()
        Dim peach As New PeachDB()
        Dim dt As DataTable = peach.fnCreateDataTable("~_Part~_Qty~|~_P1~_ 5 ~|~_P2~_3")
        Assert.Equal({"Part", "Qty"}, {dt.Columns(0).ColumnName, dt.Columns(1).ColumnName})
        Assert.Equal({"P1", "5", "P2", "3"}, {dt.Rows(0)("Part"), dt.Rows(0)("Qty"), dt.Rows(1)("Part"), dt.Rows(1)("Qty")})

        Using dbs As TestDatabases = Shop()
            Dim db As DAO.Database = New DAO.DBEngine().OpenDatabase(dbs.PathOf("VELVATIX.Mdb"))
            Assert.Equal(27.0F, CSng(peach.addCsgn("P1", db)))
            Dim prod As DAO.Recordset = db.OpenRecordset("Product")
            prod.Index = "Part"
            Dim csgn As DAO.Recordset = db.OpenRecordset("ProdCsgn")
            csgn.Index = "Part"
            ' Consignment on: the warehouse row's stock, 0 without one; off: the product's own stock.
            Assert.Equal(20.0F, CSng(peach.calcLocalQty("P1", prod, db.OpenRecordset("Info"), csgn)))
            prod.Seek("=", "P2")
            Assert.Equal(0.0F, CSng(peach.calcLocalQty("P2", prod, db.OpenRecordset("Info"), csgn)))
            db.Execute("UPDATE Info SET CsgnYN = False")
            Assert.Equal(8.0F, CSng(peach.calcLocalQty("P2", prod, db.OpenRecordset("Info"), csgn)))
            db.Close()
        End Using
    End Sub

    <Fact>
    Public Sub RetailReferenceOfAPartWithoutPrice2()
        Using dbs As TestDatabases = Shop()
            dbs.Exec("VELVATIX.Mdb", "UPDATE Info SET PrntRetail = 1")
            dbs.Exec("VELVATIX.Mdb", "UPDATE VELVATIXInfo SET RefpriceB = 1")
            dbs.Exec("VELVATIX.Mdb", "UPDATE Product SET Price2 = NULL WHERE Part = 'P2'")
            ' C1's group price for P2 (A20 on Price1 50) while the terms reference price has no Price2.
            Assert.Equal("40.00", New PeachDB().GetProductStatusDS(Lookup({"", "P2", "1"}), "", "C1", dbs.Location).Tables(0).Rows(0)("Price"))
        End Using
    End Sub

    <Fact>
    Public Sub GroupFixedPriceDoesNotBeatACheaperGroupDiscount()
        Using dbs As TestDatabases = Shop()
            ' C1's group G2: A20 on Price1 50 is 40, below the group's fixed price 45 and P2's promotion 42.
            dbs.Exec("VELVATIX.Mdb", "UPDATE CustPrce SET GrpPrice = 45 WHERE [Group] = 'G2'")
            Assert.Equal("40.00", New PeachDB().GetProductStatusDS(Lookup({"", "P2", "1"}), "", "C1", dbs.Location).Tables(0).Rows(0)("Price"))
        End Using
    End Sub

    <Fact>
    Public Sub PartWithAQuoteForACustomerWithManyPriceRows()
        Using dbs As TestDatabases = Shop()
            ' Over 20 price rows: they are read per product; P2 renamed O'RING keeps its group price.
            dbs.Exec("VELVATIX.Mdb", "WITH RECURSIVE n(k) AS (SELECT 1 UNION ALL SELECT k + 1 FROM n WHERE k < 21) INSERT INTO CustPrce (CustCode, Part, Price) SELECT 'C1', 'X' || k, 1 FROM n")
            dbs.Exec("VELVATIX.Mdb", "UPDATE Product SET Part = 'O''RING' WHERE Part = 'P2'")
            Assert.Equal("40.00", New PeachDB().GetProductStatusDS(Lookup({"", "O'RING", "1"}), "", "C1", dbs.Location).Tables(0).Rows(0)("Price"))
        End Using
    End Sub

    <Fact>
    Public Sub CashOnDeliveryLevelTakesItsDiscount()
        Using dbs As TestDatabases = Shop()
            dbs.Exec("VELVATIX.Mdb", "UPDATE Customer SET PriceLvl = 'CD10' WHERE CustCode = 'C1'")
            dbs.Exec("VELVATIX.Mdb", "UPDATE Product SET Price3 = 80 WHERE Part = 'P1'")
            ' Level CD10: Price3 80 less 10%.
            Assert.Equal("72.00", New PeachDB().GetProductStatusDS(Lookup({"", "P1", "1"}), "", "C1", dbs.Location).Tables(0).Rows(0)("Price"))
        End Using
    End Sub
End Class
