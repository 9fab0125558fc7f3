Imports PeachDBServer

''' <summary>PeachDB reads and posts through the DAO stand-in on databases made from the shipped schema.</summary>
Public Class DaoReadAndPostingTests
    <Fact>
    Public Sub GetDSReadsRowsAndUpdateUIDPostsAField()
        Using dbs As New TestDatabases()
            dbs.Exec("VELVATIX.Mdb", "INSERT INTO Product (UID, Part, Descr, Price1) VALUES (?, ?, ?, ?)", 7, "ABC1", "Old name", 12.5)
            dbs.Exec("VELVATIX.Mdb", "INSERT INTO Product (UID, Part, Descr, Price1) VALUES (?, ?, ?, ?)", 8, "XYZ9", "Other", 3)
            Dim peach As New PeachDB()

            Assert.Equal("Success", peach.UpdateUID("7", "velvatix.mdb", "Product", dbs.Location, "Descr", " New name "))
            Assert.Equal("New name", dbs.Scalar("VELVATIX.Mdb", "SELECT Descr FROM Product WHERE UID = ?", 7))

            ' Jet compares text without regard to case; Currency reads back as a number column.
            Dim ds As DataSet = peach.GetDS("Select Part, Descr, Price1 from Product where Part = 'abc1'", dbs.Location & "\VELVATIX.Mdb", "Product")
            Assert.Equal("dsVELVATIX1", ds.DataSetName)
            Dim row As DataRow = ds.Tables("Product").Rows(0)
            Assert.Equal("New name", row("Descr"))
            Assert.Equal(12.5, CDbl(row("Price1")))
            Assert.Equal(GetType(Double), ds.Tables("Product").Columns("Price1").DataType)
        End Using
    End Sub
End Class
