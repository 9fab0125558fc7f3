Imports Xunit

Public Class GoodsInTests
    ''' <summary>
    ''' Consignment is on with warehouse WH, the item's 10 in stock are split as 6 in NSW and 4 in
    ''' WH, and batch 7 makes the next receipt GI8.
    ''' </summary>
    Private Shared Sub Seed(ByVal t As TestDatabases)
        t.Exec("VELVATIX.Mdb", "INSERT INTO Info (CsgnYN, CsgnWH, RecBatchNo, VelvatixDate) VALUES (1, 'WH', 7, '2026-03-01 00:00:00')")
        t.Exec("VELVATIX.Mdb", "INSERT INTO Product (Part, Descr, InStkQty, AveCost, LastCost) VALUES ('P1', 'Nut', 10, 5, 5)")
        t.Exec("VELVATIX.Mdb", "INSERT INTO ProdCsgn (Part, Area, InStkQty, AveCost) VALUES ('P1', 'NSW', 6, 5), ('P1', 'WH', 4, 5)")
        t.Exec("VELVATIX.Mdb", "INSERT INTO Supplier (SuppCode, Name) VALUES ('S1', 'Bolts Ltd')")
    End Sub

    <Fact>
    Public Sub DxUpdateGIPostsStockCostAndGraphs()
        Using t As New TestDatabases
            Seed(t)
            ' The header and lines blocks are separated by ~~, and the header's Area NSW picks the
            ' consignment row that receives the goods.
            Dim dx As String = "RecordCount~_SuppCode~_Area~_InvNo~_DueDate~|0~_S1~_NSW~_INV9~_2026-03-15" &
                "~~RecordCount~_Part~_Description~_Supp~_Price~|0~_P1~_Nut~_4~_8"
            ' The receipt is numbered from RecBatchNo 7 plus 1, which is stored back in Info.
            Assert.Equal("Success GI8", New Online.Online().dxUpdateGI(dx, t.Folder))

            ' The item total goes from 10 to 14 with the 4 received.
            Assert.Equal(14L, t.Scalar("VELVATIX.Mdb", "SELECT InStkQty FROM Product WHERE Part = 'P1'"))
            ' (10 before * 5 + 4 received * 8) / 14
            Assert.Equal(82 / 14, CDbl(t.Scalar("VELVATIX.Mdb", "SELECT AveCost FROM Product")), 4)
            ' The last cost becomes the price paid (8), and the month's purchase value is 4 times
            ' 8, which is 32.
            Assert.Equal("8|5|4|32", t.Scalar("VELVATIX.Mdb", "SELECT printf('%g|%g|%g|%g', LastCost, AllocQty, PurQtyMtd, PurValMtd) FROM Product"))
            ' NSW goes from 6 to 10, and WH is untouched.
            Assert.Equal(10L, t.Scalar("VELVATIX.Mdb", "SELECT InStkQty FROM ProdCsgn WHERE Area = 'NSW'"))
            Assert.Equal("4|32", t.Scalar("VELVATIX.Mdb", "SELECT printf('%g|%g', PurchQty, PurchVal) FROM ProdGrph WHERE Part = 'P1' AND Year = 2026 AND Month = 3"))
            Assert.Equal(4L, t.Scalar("VELVATIX.Mdb", "SELECT PurchQty FROM CsgnGrph WHERE Area = 'NSW' AND Year = 2026 AND Month = 3"))
            Assert.Equal("GI|4|14|4", t.Scalar("VELVATIX.Mdb", "SELECT printf('%s|%g|%g|%g', TrnType, Supp, InStkQty, WHQty) FROM StkTrans WHERE ID = 'GI8'"))
            ' The supplier transaction's total and unpaid amount are both the 32 received.
            Assert.Equal("S1|INV9|32|32", t.Scalar("VELVATIX.Mdb", "SELECT printf('%s|%s|%g|%g', SuppCode, InvNo, Total, UnPaid) FROM Pbstrans WHERE ID = 'GI8'"))
            Assert.Equal("32|32", t.Scalar("VELVATIX.Mdb", "SELECT printf('%g|%g', PurValMtd, [Current]) FROM Supplier"))
            Assert.Equal(32.0, CDbl(t.Scalar("VELVATIX.Mdb", "SELECT PurchVal FROM SuppGrph WHERE SuppCode = 'S1' AND Year = 2026 AND Month = 3")))
            Assert.Equal(8L, t.Scalar("VELVATIX.Mdb", "SELECT RecBatchNo FROM Info"))
        End Using
    End Sub

    <Fact>
    Public Sub WithoutConsignmentTheItemHoldsTheStock()
        Using t As New TestDatabases
            Seed(t)
            ' With consignment off, only the item rows change.
            t.Exec("VELVATIX.Mdb", "UPDATE Info SET CsgnYN = 0")
            ' P2 is new: the posting creates it.
            Dim dx As String = "RecordCount~_SuppCode~|0~_S1~~RecordCount~_Part~_Supp~_Price~|0~_P1~_4~_8~|1~_P2~_3~_2"
            Assert.Equal("Success GI8", New Online.Online().dxUpdateGI(dx, t.Folder))
            ' P1 goes from 10 to 14, and P2 is created holding its 3.
            Assert.Equal("P1 14,P2 3", t.Scalar("VELVATIX.Mdb", "SELECT group_concat(printf('%s %g', Part, InStkQty)) FROM (SELECT * FROM Product ORDER BY Part)"))
            ' The NSW row keeps its 6, as no area is posted.
            Assert.Equal(6.0, CDbl(t.Scalar("VELVATIX.Mdb", "SELECT InStkQty FROM ProdCsgn WHERE Area = 'NSW'")))
            ' The total is 4 times 8 plus 3 times 2, which is 38.
            Assert.Equal(38.0, CDbl(t.Scalar("VELVATIX.Mdb", "SELECT Total FROM Pbstrans")))
        End Using
    End Sub

    <Fact>
    Public Sub DxUpdateGIAnswersBang()
        Using t As New TestDatabases
            ' An empty transaction is refused before any database is opened.
            Assert.Equal("! dxTransaction empty ...", New Online.Online().dxUpdateGI("", t.Folder))
            Dim dx As String = "RecordCount~_SuppCode~|0~_S1~~RecordCount~_Part~_Supp~_Price~|0~_P1~_4~_8"
            ' A folder that is not there answers ! with the error text.
            Assert.StartsWith("!", New Online.Online().dxUpdateGI(dx, t.Folder & "/missing"))
        End Using
    End Sub
End Class
