Imports Xunit

Public Class PartListTests
    ''' <summary>
    ''' Each record starts with "~|" and splits on "~_". The assertion further down shows the field
    ''' order: list number, reference, line, part, description, brand, supplier, qty, price, nett,
    ''' bar code, cost and computer name. A list number of 0 asks for a new list.
    ''' </summary>
    Private Const Line1 As String = "~|0~_JOB1~_1~_AB1~_Pad~_BRB~_S1~_2~_10~_20~_111~_6~_PC1"

    Private Shared Sub Seed(ByVal t As TestDatabases)
        t.Exec("VELVATIX.Mdb", "INSERT INTO Info (Pbsdate) VALUES ('2026-03-01 00:00:00')")
        ' The stored counter starts at 4, so the first new list uploaded here should be numbered
        ' 5.
        t.Exec("VELVATIX.Mdb", "INSERT INTO BusInfo (PartListNo) VALUES (4)")
    End Sub

    <Fact>
    Public Sub NewListTakesTheNextNumberAndALaterUploadEditsItsLines()
        Using t As New TestDatabases
            Seed(t)
            Dim svc As New Online.Online
            ' Both lines carry list number 0, yet they share one new number: the answer is 5 (4 +
            ' 1), not 5 and then 6.
            Assert.Equal("5", svc.UpdatePartList("Hdr" & Line1 & "~|0~_JOB1~_2~_AB2~_Nut~_~_~_1~_3~_3~_~_1~_PC1", t.Folder))
            Assert.Equal(5L, t.Scalar("VELVATIX.Mdb", "SELECT PartListNo FROM BusInfo"))
            ' Qty comes back as 2.0 although the upload sent 2, so the column keeps it as a real
            ' number.
            Assert.Equal("5|JOB1|1|AB1|Pad|BRB|S1|2.0|10|20|111|6|PC1", t.Scalar("VELVATIX.Mdb",
                "SELECT PartListNo||'|'||Reference||'|'||Lne||'|'||Part||'|'||Description||'|'||Brand||'|'||Supplier||'|'||Qty||'|'||Price||'|'||Nett||'|'||BarCode||'|'||Cost||'|'||ComputerName FROM PartList WHERE Lne = 1"))

            Assert.Equal("5", svc.UpdatePartList("Hdr~|5~_JOB1~_2~_AB2~_Nut~_~_~_4~_3~_12~_~_1~_PC1", t.Folder))
            Assert.Equal("2|4.0", t.Scalar("VELVATIX.Mdb", "SELECT Count(*)||'|'||Max(Qty) FROM PartList"))
            Assert.Equal(5L, t.Scalar("VELVATIX.Mdb", "SELECT PartListNo FROM BusInfo"))
        End Using
    End Sub

    <Fact>
    Public Sub ShortLineAnswersBangAndKeepsNothing()
        Using t As New TestDatabases
            Seed(t)
            ' The third line has only three fields. The whole upload is refused with a "!" answer,
            ' and even the complete Line1 ahead of it is not stored.
            Assert.StartsWith("!", New Online.Online().UpdatePartList("Hdr" & Line1 & "~|0~_JOB1~_2", t.Folder))
            Assert.Equal(4L, t.Scalar("VELVATIX.Mdb", "SELECT PartListNo FROM BusInfo"))
            Assert.Equal(0L, t.Scalar("VELVATIX.Mdb", "SELECT Count(*) FROM PartList"))
        End Using
    End Sub

    <Fact>
    Public Sub CentralServiceTakesTheListWithSingleSeparators()
        Using t As New TestDatabases
            Seed(t)
            ' CentralService reads the same record with single "|" and "_" separators, and its
            ' answer and counter match the Online service.
            Assert.Equal("5", New Online.CentralService().UpdatePartList("Hdr|0_JOB1_1_AB1_Pad_BRB_S1_2_10_20_111_6_PC1", t.Folder))
            Assert.Equal("5|JOB1|1|AB1|2.0|PC1", t.Scalar("VELVATIX.Mdb", "SELECT PartListNo||'|'||Reference||'|'||Lne||'|'||Part||'|'||Qty||'|'||ComputerName FROM PartList"))
            Assert.Equal(5L, t.Scalar("VELVATIX.Mdb", "SELECT PartListNo FROM BusInfo"))
        End Using
    End Sub
End Class
