Imports Xunit

''' <summary>
''' Seed prices P1 for C1 at 13.50 (Price2 15 less 10%) and makes 7 available (9 in stock less 2 on
''' order). From quantity 10, the customer price of 11 applies.
''' </summary>
Public Class PricingTests
    ''' <summary>Customer C1 buys at level B10 (Price2 less 10%); P1 has 9 in stock, 2 on order.</summary>
    Private Shared Sub Seed(ByVal t As TestDatabases)
        t.Exec("VELVATIX.Mdb", "INSERT INTO Info (Pbsdate, CsgnYN, PriceLvl, PrntRetail, BaseCost) VALUES ('2026-03-01 00:00:00', 0, 0, 0, 0)")
        t.Exec("VELVATIX.Mdb", "INSERT INTO VELVATIXInfo (GSTIncPrice, PriceBySupplier, RefpriceB, CurrentCostAsBase, TaxRateG) VALUES (0, 0, 0, 0, 10)")
        t.Exec("VELVATIX.Mdb", "INSERT INTO BusInfo (ShowSODate) VALUES (0)")
        t.Exec("VELVATIX.Mdb", "INSERT INTO Customer (CustCode, PriceLvl, Rebate, GSTExempt) VALUES ('C1', 'B10', 0, 0)")
        t.Exec("VELVATIX.Mdb", "INSERT INTO Product (Part, BarCode, Descr, GrpCode, Price1, Price2, InStkQty, CustOrdQty, BkOrdQty, FixPrice) VALUES ('P1', '9300', 'Nut', 'G', 20, 15, 9, 2, 0, 0)")
        t.Exec("VELVATIX.Mdb", "INSERT INTO ProdSrch (Part, RefPart) VALUES ('P1', 'R1')")
        ' From 10 on, C1 pays 11.
        t.Exec("VELVATIX.Mdb", "INSERT INTO CustPrce (CustCode, Part, QtyPrice, Price) VALUES ('C1', 'P1', 10, 11)")
    End Sub

    <Fact>
    Public Sub CustomerPriceAndStock()
        Using t As New TestDatabases
            Seed(t)
            ' The record limit is 10 and the filter uses a Like pattern with '*'. The answer is a
            ' header row plus one row per product, hence two rows for P1.
            Dim rows() As String = New Online.Online().GetProductPriceDX("Part Like 'P1*'", "", t.Folder, 10, "C1").Split({"~|"}, StringSplitOptions.None)
            Assert.Equal(2, rows.Length)
            Dim f() As String = rows(1).Split({"~_"}, StringSplitOptions.None)
            ' Field 6 is Price2 (15.00) and field 8 is C1's price (13.50). Field 10 is stock (9)
            ' and field 11 is availability (9 - 2 = 7).
            Assert.Equal({"P1", "Nut", "15.00", "13.50", "9", "7", "Y"}, {f(1), f(2), f(6), f(8), f(10), f(11), f(12)})
            ' The search text is logged as the customer's enquiry.
            Assert.Equal("C1 P1", t.Scalar("Online.Mdb", "SELECT CustCode || ' ' || PartSearch FROM Enquiries"))

            ' GetProductStatus fills the fields of each ~| line in place: description, stock, price.
            f = New Online.Online().GetProductStatus("h~|0~_P1~_~_~_~_1~_~_~_~_~_~_~_", "", "C1", t.Folder).Split({"~|"}, StringSplitOptions.None)(1).Split({"~_"}, StringSplitOptions.None)
            ' The request line asks for a quantity of 1 in field 5. That is below the break of 10,
            ' so field 9 holds the level price 13.50, not 11.00.
            Assert.Equal({"P1", "Nut", "9", "13.50", "7"}, {f(1), f(3), f(4), f(9), f(11)})

            ' The quantity break applies from its quantity on.
            Dim qty As String = New Online.Online().GetProductQtyPriceDX("Product.Part = 'P1'", "", t.Folder, 10, "C1", 10)
            ' The last argument is the quantity, 10. It reaches the customer's break, so field 8
            ' becomes 11.00 instead of 13.50.
            Assert.Equal("11.00", qty.Split({"~|"}, StringSplitOptions.None)(1).Split({"~_"}, StringSplitOptions.None)(8))
            ' GetProductStatusDS finds a line by its barcode and prices it at the line's quantity.
            Dim lines As New DataTable("Lines")
            ' Columns.Add with only a name makes string columns. Row values are therefore compared
            ' and returned as text.
            For Each c As String In {"Barcode", "Part", "Ord", "Description", "RefPrice", "Disc", "Price", "InStkQty", "Available"}
                lines.Columns.Add(c)
            Next
            ' Rows.Add with three values fills Barcode, Part and Ord only; the other columns start
            ' empty. This line has bar code 9300 and quantity 10, so it should resolve to P1 at
            ' the break price.
            lines.Rows.Add("9300", "", "10")
            ' A line with neither bar code nor part must come back "Not Found" rather than inherit
            ' P1 from the row before it.
            lines.Rows.Add("", "", "1")
            ' P9 exists nowhere in Product, so this row is also marked "Not Found".
            lines.Rows.Add("", "P9", "1")
            Dim status As New DataSet
            status.Tables.Add(lines)
            lines = New Online.Online().GetProductStatusDS(status, "", "C1", t.Folder).Tables(0)
            ' A line with neither bar code nor part is not the line found before it.
            Assert.Equal({"P1", "11.00", "7", "Not Found", "Not Found"}, {lines.Rows(0)("Part"), lines.Rows(0)("Price"), lines.Rows(0)("Available"), lines.Rows(1)("Description"), lines.Rows(2)("Description")})
            ' CentralService answers with a DataSet. RefPart comes from the ProdSrch row seeded
            ' for P1, and PriceExGST is the level price 13.50.
            Dim row As DataRow = New Online.CentralService().GetProductPrice("Product.Part = 'P1'", "", t.Folder, 10, "C1").Tables(0).Rows(0)
            Assert.Equal({"P1", "R1", "13.50", "7"}, {row("Part"), row("RefPart"), row("PriceExGST"), row("Available")})

            Dim json As String = New Online.CentralService().GetProductPriceJX("Product.Part = 'P1'", "", t.Folder, 10, "C1")
            Assert.Contains("""part"":""P1"",""descr"":""Nut""", json)
            ' With GST-exclusive pricing seeded, both price fields read 13.50. refprice here is
            ' Price1 (20.00), unlike field 6 of the DX answer, which held Price2. Every value is a
            ' quoted string.
            Assert.Contains("""refprice"":""20.00"",""priceexgst"":""13.50"",""price"":""13.50"",""instkqty"":""9"",""available"":""7""", json)
            ' Two parts are two objects of one JSON array.
            t.Exec("VELVATIX.Mdb", "INSERT INTO Product (Part, Descr, Price1, Price2, InStkQty, CustOrdQty, FixPrice) VALUES ('P2', 'Bolt', 4, 3, 1, 0, 0)")
            t.Exec("VELVATIX.Mdb", "INSERT INTO ProdSrch (Part, RefPart) VALUES ('P2', 'R2')")
            json = New Online.CentralService().GetProductPriceJX("Product.Part Like 'P*'", "", t.Folder, 10, "C1")
            ' JsonReaderWriterFactory turns a JSON array into a root element with one child per
            ' array entry. Reading the parts in order shows P1 and P2 as two objects of a single
            ' array.
            Dim items As XElement = XElement.Load(Runtime.Serialization.Json.JsonReaderWriterFactory.CreateJsonReader(Text.Encoding.UTF8.GetBytes(json), Xml.XmlDictionaryReaderQuotas.Max))
            Assert.Equal({"P1", "P2"}, items.Elements().Select(Function(r) r.Element("part").Value).ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub NoRecordCountMeansTen()
        Using t As New TestDatabases
            Seed(t)
            ' A record count of 0 still returns rows; P1 is found as the first data row.
            Dim rows() As String = New Online.Online().GetProductPriceDX("Part Like 'P1*'", "", t.Folder, 0, "C1").Split({"~|"}, StringSplitOptions.None)
            Assert.Equal("P1", rows(1).Split({"~_"}, StringSplitOptions.None)(1))
        End Using
    End Sub

    <Fact>
    Public Sub TaxInclusiveShopPricesAQuantityBreak()
        Using t As New TestDatabases
            Seed(t)
            ' Even with GST-inclusive shop prices, the quantity break answers 11.00 in field 8, as
            ' in the exclusive case above.
            t.Exec("VELVATIX.Mdb", "UPDATE VELVATIXInfo SET GSTIncPrice = 1")
            Dim qty As String = New Online.Online().GetProductQtyPriceDX("Product.Part = 'P1'", "", t.Folder, 10, "C1", 10)
            Assert.Equal("11.00", qty.Split({"~|"}, StringSplitOptions.None)(1).Split({"~_"}, StringSplitOptions.None)(8))
        End Using
    End Sub

    <Fact>
    Public Sub MissingCustomerAnswersBang()
        Using t As New TestDatabases
            Seed(t)
            ' An unknown customer gives a "!" answer instead of rows. The two services word it
            ' differently: no space here, a space after "!" from GetProductStatus. Callers
            ' matching the text must allow for both.
            Assert.Equal("!Customer Not Found...", New Online.Online().GetProductPriceDX("Part Like 'P1*'", "", t.Folder, 10, "C9"))
            Assert.Equal("! Customer Not Found...", New Online.Online().GetProductStatus("h~|0~_P1", "", "C9", t.Folder))
        End Using
    End Sub

    <Fact>
    Public Sub CentralServiceZeroRecordsGivesTheDefaultPage()
        Using t As New TestDatabases
            Seed(t)
            Dim svc As New Online.CentralService
            ' Row 1 of CentralService's answer starts with its counter 1, then the part and
            ' description, fields joined with "_" and rows with "|". A record count of 0 still
            ' gives that row in all four methods.
            Assert.StartsWith("1_P1_Nut_", svc.GetProductPriceDX("Product.Part = 'P1'", "", t.Folder, 0, "C1").Split("|"c)(1))
            Assert.Equal(1, svc.GetProductPrice("Product.Part = 'P1'", "", t.Folder, 0, "C1").Tables(0).Rows.Count)
            Assert.StartsWith("1_P1_Nut_", svc.GetProductQtyPriceDX("Product.Part = 'P1'", "", t.Folder, 0, "C1", 1).Split("|"c)(1))
            Assert.Contains("""part"":""P1""", svc.GetProductPriceJX("Product.Part = 'P1'", "", t.Folder, 0, "C1"))
        End Using
    End Sub

    <Fact>
    Public Sub GroupFixedPriceDoesNotBeatACheaperGroupDiscount()
        Using t As New TestDatabases
            Seed(t)
            ' Price2 less 20% is 12, below the group's fixed price of 14.
            t.Exec("VELVATIX.Mdb", "INSERT INTO CustPrce (CustCode, [Group], Disc, QtyPrice) VALUES ('C1', 'G', 'B20', NULL)")
            ' The customer has two rules for group G: a B20 discount with a null QtyPrice and a
            ' fixed price of 14 with QtyPrice 0. B20 takes Price2 15 down to 12.00, so the cheaper
            ' discount wins over the fixed 14.
            t.Exec("VELVATIX.Mdb", "INSERT INTO CustPrce (CustCode, [Group], GrpPrice, QtyPrice) VALUES ('C1', 'G', 14, 0)")
            Assert.Equal("12.00", New Online.CentralService().GetProductPrice("Product.Part = 'P1'", "", t.Folder, 10, "C1").Tables(0).Rows(0)("PriceExGST"))
        End Using
    End Sub

    <Fact>
    Public Sub OnlineGroupFixedPriceDoesNotBeatACheaperGroupDiscount()
        Using t As New TestDatabases
            Seed(t)
            ' Price2 less 20% is 12, below the group's fixed price of 14.
            t.Exec("VELVATIX.Mdb", "INSERT INTO CustPrce (CustCode, [Group], Disc, QtyPrice) VALUES ('C1', 'G', 'B20', NULL)")
            ' The Online service must reach the same 12.00 in field 8 as CentralService does from
            ' these two group rules.
            t.Exec("VELVATIX.Mdb", "INSERT INTO CustPrce (CustCode, [Group], GrpPrice, QtyPrice) VALUES ('C1', 'G', 14, 0)")
            Dim rows() As String = New Online.Online().GetProductPriceDX("Part Like 'P1*'", "", t.Folder, 10, "C1").Split({"~|"}, StringSplitOptions.None)
            Assert.Equal("12.00", rows(1).Split({"~_"}, StringSplitOptions.None)(8))
        End Using
    End Sub

    <Fact>
    Public Sub CentralServiceCashLevelTakesItsDiscountOffPrice3()
        Using t As New TestDatabases
            Seed(t)
            ' Level CD10 takes 10% off Price3 rather than Price2.
            t.Exec("VELVATIX.Mdb", "UPDATE Customer SET PriceLvl = 'CD10'")
            ' Price3 of 10 less 10% gives 9.00.
            t.Exec("VELVATIX.Mdb", "UPDATE Product SET Price3 = 10")
            Assert.Equal("9.00", New Online.CentralService().GetProductPrice("Product.Part = 'P1'", "", t.Folder, 10, "C1").Tables(0).Rows(0)("PriceExGST"))
        End Using
    End Sub

    <Fact>
    Public Sub OnlineCashOnDeliveryLevelTakesItsDiscount()
        Using t As New TestDatabases
            Seed(t)
            ' Level CD10: Price3 80 less 10%.
            t.Exec("VELVATIX.Mdb", "UPDATE Customer SET PriceLvl = 'CD10'")
            t.Exec("VELVATIX.Mdb", "UPDATE Product SET Price3 = 80")
            Dim rows() As String = New Online.Online().GetProductPriceDX("Part Like 'P1*'", "", t.Folder, 10, "C1").Split({"~|"}, StringSplitOptions.None)
            ' Price3 of 80 less 10% gives 72.00 in field 8.
            Assert.Equal("72.00", rows(1).Split({"~_"}, StringSplitOptions.None)(8))
        End Using
    End Sub

    <Fact>
    Public Sub CentralServicePricesAPartWithAnApostrophe()
        Using t As New TestDatabases
            Seed(t)
            ' In SQL the apostrophe is doubled, so the stored part reads O'RING. ProdSrch is
            ' changed too so its row still names the part.
            t.Exec("VELVATIX.Mdb", "UPDATE Product SET Part = 'O''RING'")
            t.Exec("VELVATIX.Mdb", "UPDATE ProdSrch SET Part = 'O''RING'")
            Dim svc As New Online.CentralService
            ' The filter carries the doubled quote, while the answer carries the part with a
            ' single apostrophe. The price stays the level price 13.50 in each of the three
            ' methods.
            Assert.StartsWith("1_O'RING_Nut_", svc.GetProductQtyPriceDX("Product.Part = 'O''RING'", "", t.Folder, 10, "C1", 1).Split("|"c)(1))
            Assert.Contains("""price"":""13.50""", svc.GetProductPriceJX("Product.Part = 'O''RING'", "", t.Folder, 10, "C1"))
            Assert.Equal("13.50", svc.GetProductPrice("Product.Part = 'O''RING'", "", t.Folder, 10, "C1").Tables(0).Rows(0)("PriceExGST"))
        End Using
    End Sub

    <Fact>
    Public Sub OnlineRetailReferenceOfAPartWithoutPrice2()
        Using t As New TestDatabases
            Seed(t)
            ' Level 10 is Price1 20 less 10%, while the terms reference price has no Price2.
            t.Exec("VELVATIX.Mdb", "UPDATE Info SET PrntRetail = 1")
            t.Exec("VELVATIX.Mdb", "UPDATE VELVATIXInfo SET RefpriceB = 1")
            t.Exec("VELVATIX.Mdb", "UPDATE Customer SET PriceLvl = '10'")
            t.Exec("VELVATIX.Mdb", "UPDATE Product SET Price2 = NULL")
            Dim rows() As String = New Online.Online().GetProductPriceDX("Part Like 'P1*'", "", t.Folder, 10, "C1").Split({"~|"}, StringSplitOptions.None)
            Assert.Equal("18.00", rows(1).Split({"~_"}, StringSplitOptions.None)(8))
        End Using
    End Sub
End Class
