Imports Xunit

Public Class StoreLevelsTests
    ''' <summary>A shop with Info dates and products P1 (stocked in store S1) and P2 (not yet in S1).</summary>
    Private Shared Function Shop() As TestDatabases
        Dim t As New TestDatabases
        t.Exec("VELVATIX.Mdb", "INSERT INTO Info (Pbsdate, VelvatixDate) VALUES ('2024-03-01 00:00:00', '2024-03-02 00:00:00')")
        t.Exec("VELVATIX.Mdb", "INSERT INTO Product (Part, UID) VALUES ('P1', 1), ('P2', 2)")
        t.Exec("VELVATIX.Mdb", "INSERT INTO ProdCsgn (Part, Area, InStkQty, MinLvlQty, MaxLvlQty) VALUES ('P1', 'S1', 1, 1, 1)")
        Return t
    End Function

    <Fact>
    Public Sub OnlineUpdatesAndReadsStoreLevels()
        Using t = Shop()
            Dim svc As New Online.Online
            ' Record 0 is a header; each record's field 0 is ignored; unknown parts are skipped.
            Assert.Equal("Success", svc.UpdateF11("hdr~|1~_P1~_5~_2~_9~|2~_P2~_3~_1~_4~|3~_NONE~_1~_1~_1", "S1", t.Folder))
            Assert.Equal("2~_Area~_InStkQty~_MinLvlQty~_MaxLvlQty~_~|P1~_S1~_5~_2~_9~_~|P2~_S1~_3~_1~_4~_",
                         svc.GetF11("Select Part, Area, InStkQty, MinLvlQty, MaxLvlQty from ProdCsgn Order By Part", t.Folder, True))
            Assert.Equal(#3/2/2024#, t.Scalar("VELVATIX.Mdb", "SELECT LastModified FROM Product WHERE Part = 'P2'"))
        End Using
    End Sub

    <Fact>
    Public Sub CentralServiceUpdatesAndReadsStoreLevels()
        Using t = Shop()
            Dim svc As New Online.CentralService
            Assert.Equal("Success", svc.UpdateF11("hdr|1_P1_5_2_9|2_P2_3_1_4", "S1", t.Folder))
            Assert.Equal("Part_InStkQty_MaxLvlQty_|P1_5_9_|P2_3_4_",
                         svc.GetF11("Select Part, InStkQty, MaxLvlQty from ProdCsgn Order By Part", t.Folder, False))
        End Using
    End Sub

    <Fact>
    Public Sub BadLevelRollsBackTheWholeUpload()
        Using t = Shop()
            Dim svc As New Online.Online
            Assert.StartsWith("!", svc.UpdateF11("hdr~|1~_P1~_5~_2~_9~|2~_P2~_x~_1~_4", "S1", t.Folder))
            Assert.Equal(1.0, t.Scalar("VELVATIX.Mdb", "SELECT InStkQty FROM ProdCsgn WHERE Part = 'P1'"))
            ' A query that finds no rows answers an empty string, not a header.
            Assert.Equal("", svc.GetF11("Select Part from ProdCsgn where Part = 'P2'", t.Folder, True))
        End Using
    End Sub

    <Fact>
    Public Sub CountOfALongQueryWithoutOrder()
        Using t = Shop()
            ' The count is taken over all of the text after From, however long.
            Dim sql As String = "Select Part from ProdCsgn where Part = 'P1'" & String.Concat(Enumerable.Repeat(" or Part = 'NONE'", 15))
            Assert.Equal("1~_~|P1~_", New Online.Online().GetF11(sql, t.Folder, True))
        End Using
    End Sub
End Class
