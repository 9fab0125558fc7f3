Imports System.IO
Imports System.Web
Imports Xunit

Public Class PdaStocktakeTests
    ''' <summary>Stock of P1 is held in store NSW (6, bin B2) and the warehouse WH (4).</summary>
    Private Shared Sub Seed(ByVal t As TestDatabases)
        t.Exec("VELVATIX.Mdb", "INSERT INTO Info (Name, CsgnYN, CsgnWH, RecBatchNo, VelvatixDate) VALUES ('Shop', 1, 'WH', 3, '2026-03-01 00:00:00')")
        t.Exec("VELVATIX.Mdb", "INSERT INTO VELVATIXInfo (GLSalesYN) VALUES (0)")
        t.Exec("VELVATIX.Mdb", "INSERT INTO BusInfo (SyncLocationQty) VALUES (1)")
        t.Exec("VELVATIX.Mdb", "INSERT INTO CsgnArea (Area) VALUES ('NSW')")
        t.Exec("VELVATIX.Mdb", "INSERT INTO Product (UID, Part, Descr, Location, InStkQty, CustOrdQty, AveCost, Price1) VALUES (5, 'P1', 'Nut', 'A1', 10, 0, 2, 3)")
        t.Exec("VELVATIX.Mdb", "INSERT INTO ProdCsgn (Part, Area, InStkQty, Location) VALUES ('P1', 'NSW', 6, 'B2'), ('P1', 'WH', 4, '')")
    End Sub

    ''' <summary>The page classes as their markup builds them: AutoEventWireup="false".</summary>
    Private Class RequestPage
        Inherits Online.PDARequest
        Protected Overrides ReadOnly Property SupportAutoEvents As Boolean
            Get
                Return False
            End Get
        End Property
    End Class

    Private Class UpdatePage
        Inherits Online.PDAUpdate
        Protected Overrides ReadOnly Property SupportAutoEvents As Boolean
            Get
                Return False
            End Get
        End Property
    End Class

    ''' <summary>Runs a page class on a request with the query string, and gives what it writes.</summary>
    Private Shared Function Run(ByVal page As System.Web.UI.Page, ByVal query As String) As String
        Dim sw As New StringWriter
        Dim context As New HttpContext(New HttpRequest("pda.aspx", "http://127.0.0.1/pda.aspx", query), New HttpResponse(sw))
        page.ProcessRequest(context)
        Return sw.ToString()
    End Function

    <Fact>
    Public Sub StocktakeFromThePda()
        Using t As New TestDatabases
            Seed(t)
            Dim svc As New Online.Online
            Dim ds As DataSet = svc.GetPDAStocktake("Select UID, Part, Location, InStkQty from Product", t.Folder, 10, "NSW")
            Assert.Equal("dsVELVATIX1", ds.DataSetName)
            Assert.Equal({"P1", "B2", "6"}, {ds.Tables(0).Rows(0)("Part"), ds.Tables(0).Rows(0)("Location"), ds.Tables(0).Rows(0)("InStkQty").ToString()})

            ' Counted 8 in NSW, bin B3: the item's stock is the sum of its stores, the difference a ST line.
            Assert.Equal("Success", svc.UpdatePDAStocktake("{r}{p}{UID}5{/UID}{Part}P1{/Part}{Location}B3{/Location}{InStkQty}8{/InStkQty}{/p}{/r}", t.Folder, "NSW", False))
            Assert.Equal("8|B3", t.Scalar("VELVATIX.Mdb", "SELECT printf('%g|%s', InStkQty, Location) FROM ProdCsgn WHERE Area = 'NSW'"))
            Assert.Equal(12.0, CDbl(t.Scalar("VELVATIX.Mdb", "SELECT InStkQty FROM Product")))
            Assert.Equal("ST|2|8", t.Scalar("VELVATIX.Mdb", "SELECT printf('%s|%g|%g', TrnType, Supp, WHQty) FROM StkTrans"))

            ' A location without a backslash, as the other methods take it: .tmp.peachdbX is \tmp\peachdbX.
            Assert.Equal("Success", svc.UpdatePDAStocktake("{r}{p}{UID}5{/UID}{Part}P1{/Part}{Location}B3{/Location}{InStkQty}9{/InStkQty}{/p}{/r}", ".tmp." & Path.GetFileName(t.Folder), "NSW", False))
            Assert.Equal(9.0, CDbl(t.Scalar("VELVATIX.Mdb", "SELECT InStkQty FROM ProdCsgn WHERE Area = 'NSW'")))
        End Using
    End Sub

    <Fact>
    Public Sub PdaPagesReadAndCountBins()
        Using t As New TestDatabases
            Seed(t)
            Dim answer As String = Run(New RequestPage, "sql=Select Part, Descr from Product&loc=" & t.Folder & "&db=VELVATIX.Mdb&area=")
            Assert.Equal("1~_Part~_Descr~|1~_P1~_Nut", answer)

            ' Bins C1 (3) and C2 (2) of P1 in NSW replace its count there.
            Dim dx As String = "0~_UID~_Part~_Location~_InStkQty~|1~_5~_P1~_C1~_3~|2~_5~_P1~_C2~_2"
            answer = Run(New UpdatePage, "db=" & t.PathOf("VELVATIX.Mdb") & "&dx=" & HttpUtility.UrlEncode(dx) & "&code=P1&descr=&barcode=&lcn=&area=NSW")
            Assert.Equal("Success", answer)
            Assert.Equal("C1 3,C2 2", t.Scalar("VELVATIX.Mdb", "SELECT group_concat(printf('%s %g', Location, InStkQty)) FROM (SELECT * FROM ProdLcn ORDER BY Location)"))
            Assert.Equal(5.0, CDbl(t.Scalar("VELVATIX.Mdb", "SELECT InStkQty FROM ProdCsgn WHERE Area = 'NSW'")))
            Assert.Equal(9.0, CDbl(t.Scalar("VELVATIX.Mdb", "SELECT InStkQty FROM Product")))
        End Using
    End Sub

    <Fact>
    Public Sub BinCountsThroughTheServices()
        Using t As New TestDatabases
            Seed(t)
            Dim svc As New Online.Online
            ' Lines are: line, new bin, new count, old bin, old count. NSW now holds 3 + 2.
            Assert.Equal("Success", svc.UpdateProdLcnDX(t.PathOf("VELVATIX.Mdb"), "h~|1~_C1~_3~_~_0~|2~_C2~_2~_~_0", "P1", "", "", "", "NSW"))
            Assert.Equal(5.0, CDbl(t.Scalar("VELVATIX.Mdb", "SELECT InStkQty FROM ProdCsgn WHERE Area = 'NSW'")))
            Assert.Equal(9.0, CDbl(t.Scalar("VELVATIX.Mdb", "SELECT InStkQty FROM Product")))

            ' A count of bin B9 lands in the warehouse's bins and is read back for that bin; the count is sent with the dotted location.
            Assert.Equal("Success", svc.UpdateLocationStocktake("<r><p><UID>5</UID><Part>P1</Part><InStkQty>7</InStkQty></p></r>", "Product", ".tmp." & Path.GetFileName(t.Folder), "B9"))
            Assert.Equal(7.0, CDbl(t.Scalar("VELVATIX.Mdb", "SELECT InStkQty FROM ProdLcn WHERE CsgnArea = 'WH' AND Location = 'B9'")))
            Dim xml As String = svc.GetLocationStocktake("Select Part, InStkQty from Product", "Product", t.Folder, "B9", 10)
            Assert.Contains("<Part>P1</Part><InStkQty>7</InStkQty>", xml.Replace(vbCr, "").Replace(vbLf, "").Replace(" ", ""))
        End Using
    End Sub
End Class
