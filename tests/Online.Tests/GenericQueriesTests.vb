Imports System.IO
Imports Xunit

Public Class GenericQueriesTests
    Private Const Q As String = "Select Part, Descr, InStkQty, Price1, LastModified, FixPrice from Product Order By Part"

    ''' <summary>Shop Acme with P1 (a text holding the dx delimiters, 7 in the consignment store WH) and P2 (all nulls).</summary>
    Private Shared Function Shop() As TestDatabases
        Dim t As New TestDatabases
        ' Info supplies the company name that the DataSet answers add to each row, and the
        ' consignment warehouse WH that GetLDX reads stock from.
        t.Exec("VELVATIX.Mdb", "INSERT INTO Info (Name, CsgnWH) VALUES ('Acme', 'WH')")
        ' P1's Descr holds both _ and |, the characters some answers clean out, and P2 leaves
        ' every nullable column null so that each answer shows its empty forms.
        t.Exec("VELVATIX.Mdb", "INSERT INTO Product (Part, UID, Descr, InStkQty, Price1, LastModified, FixPrice) VALUES ('P1', 1, 'Nut_M6|x', 5, 2.5, '2024-03-02 00:00:00', 1), ('P2', 2, NULL, NULL, NULL, NULL, 0)")
        ' The warehouse holds 7 where the item holds 5, so GetLDX's answer can be told apart from
        ' GetDX's.
        t.Exec("VELVATIX.Mdb", "INSERT INTO ProdCsgn (Part, Area, InStkQty) VALUES ('P1', 'WH', 7)")
        Return t
    End Function

    <Fact>
    Public Sub OnlineDxQueries()
        Using t = Shop()
            Dim svc As New Online.Online
            ' The answer starts with the count 2 and the field names, then gives each row after
            ' its position number; P1's underscore survives because the separators are ~_ and ~|;
            ' the date comes day first, the price with two decimals, and P2's nulls become a space
            ' for text and date and 0 or 0.00 for numbers.
            Assert.Equal("2~_Part~_Descr~_InStkQty~_Price1~_LastModified~_FixPrice~|1~_P1~_Nut_M6|x~_5~_2.50~_02/03/2024~_True~|2~_P2~_ ~_0~_0.00~_ ~_False",
                         svc.GetDX(Q, t.Folder, "VELVATIX.Mdb"))
            ' GetLDX takes InStkQty from the consignment warehouse that Info names.
            Assert.Equal("2~_Part~_Descr~_InStkQty~_Price1~_LastModified~_FixPrice~|1~_P1~_Nut_M6|x~_7~_2.50~_02/03/2024~_True~|2~_P2~_ ~_0~_0.00~_ ~_False",
                         svc.GetLDX(Q, t.Folder, "VELVATIX.Mdb"))
            ' GetPDX adds PicYN (whether pics\<Part>.jpg is in the site root) and cleans the delimiters out of text.
            Dim pics As String = AppDomain.CurrentDomain.BaseDirectory & "/pics"
            ' GetPDX looks for pictures in a pics folder under the application's base directory.
            Directory.CreateDirectory(pics)
            ' An empty file is enough, since the answer only says whether the picture is there: P1
            ' gets Y and P2 gets N.
            File.WriteAllText(pics & "/P1.jpg", "")
            Try
                ' Unlike GetDX, the price is unpadded (2.5), the year has two digits, booleans are
                ' -1 and 0, nulls are empty rather than a space, and in text _ becomes - and |
                ' becomes :.
                Assert.Equal("2~_Part~_Descr~_InStkQty~_Price1~_LastModified~_FixPrice~_PicYN~|1~_P1~_Nut-M6:x~_5~_2.5~_02/03/24~_-1~_Y~|2~_P2~_~_0~_0~_~_0~_N",
                             svc.GetPDX(Q, t.Folder, "VELVATIX.Mdb"))
            Finally
                ' It is deleted in Finally so a failed assert does not leave the picture behind
                ' for later facts that expect none.
                Directory.Delete(pics, True)
            End Try
            ' GetDSX: names, then the DAO types, then the rows.
            Assert.Equal("RecordCount~_Part~_InStkQty~_FixPrice~|2~_10~_7~_1~|1~_P1~_5~_True~|2~_P2~_~_False",
                         svc.GetDSX("Select Part, InStkQty, FixPrice from Product Order By Part", t.Folder, "VELVATIX.Mdb"))
            ' With an empty SrchSQL it lists the customers of c:\pbsvb\velvatix.mdb (under the working folder here).
            t.Exec("VELVATIX.Mdb", "INSERT INTO Customer (CustCode, Name, Address1) VALUES ('C1', 'Acme', '1 Main St')")
            ' The database is copied to a folder named c:/pbsvb inside the test folder, so the
            ' relative path GetDSX opens resolves to it once the working folder is moved.
            Directory.CreateDirectory(t.Folder & "/c:/pbsvb")
            File.Copy(t.PathOf("VELVATIX.Mdb"), t.Folder & "/c:/pbsvb/velvatix.mdb")
            Dim cwd As String = Environment.CurrentDirectory
            ' The working folder is shared by the whole process, so it is put back in Finally.
            Environment.CurrentDirectory = t.Folder
            Try
                ' The header row is RecordCount and four customer columns, the second row gives a
                ' type code for each column, and the one customer follows with an empty Address2.
                Assert.Equal("RecordCount~_CustCode~_Name~_Address1~_Address2~|1~_10~_10~_10~_10~|1~_C1~_Acme~_1 Main St~_", svc.GetDSX("", "", ""))
            Finally
                Environment.CurrentDirectory = cwd
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub CentralServiceDxQueries()
        Using t = Shop()
            ' CentralService separates with a single _ and |, so even its GetDX cleans text the
            ' same way GetPDX does, giving Nut-M6:x.
            Dim svc As New Online.CentralService
            Assert.Equal("2_Part_Descr_InStkQty_Price1_LastModified_FixPrice|1_P1_Nut-M6:x_5_2.50_02/03/2024_True|2_P2_ _0_0.00_ _False",
                         svc.GetDX(Q, t.Folder, "VELVATIX.Mdb"))
            ' Nothing in this fact creates pics/P1.jpg, so P1's PicYN is N here.
            Assert.Equal("2_Part_Descr_InStkQty_Price1_LastModified_FixPrice_PicYN|1_P1_Nut-M6:x_5_2.5_02/03/24_-1_N|2_P2__0_0__0_N",
                         svc.GetPDX(Q, t.Folder, "VELVATIX.Mdb"))
        End Using
    End Sub

    <Fact>
    Public Sub ReceiveDx()
        Using t = Shop()
            ' The underscore in Ref_1 shows receiverefdx's cleaning, which comes back as Ref-1.
            t.Exec("PBSREF.Mdb", "INSERT INTO RefPart (OEM, [Desc]) VALUES ('OEM1', 'Ref_1')")
            ' A location without a backslash is a dotted path: .tmp.onlineX is \tmp\onlineX.
            Dim dotted As String = ".tmp." & Path.GetFileName(t.Folder)
            Dim sql As String = "Select Part, Descr, InStkQty from Product Order By Part"
            ' With the record count asked for, the count stands in place of the first field name.
            Assert.Equal("2~_Descr~_InStkQty~_~|P1~_Nut-M6:x~_5~_~|P2~_~_~_", New Online.Online().receivedx(sql, dotted, True))
            Assert.Equal("2_Descr_InStkQty_|P1_Nut-M6:x_5_|P2___", New Online.CentralService().receivedx(sql, dotted, True))
            ' With False there is no count, so the header names both columns.
            Assert.Equal("OEM~_Desc~_~|OEM1~_Ref-1~_", New Online.Online().receiverefdx("Select OEM, [Desc] from RefPart", t.Folder, False))
        End Using
    End Sub

    <Fact>
    Public Sub FieldsDxGivesNamesTypesAndSizes()
        Using t = Shop()
            ' After the names come two rows, each led by the count 2: one type code per column,
            ' then one size per column, and every row ends in ~|.
            Assert.Equal("2~_Part~_Descr~_InStkQty~_Price1~_LastModified~_FixPrice~|2~_10~_10~_7~_5~_8~_1~|2~_25~_50~_8~_8~_8~_1~|",
                         New Online.Online().GetFieldsDX(Q, t.Folder, "VELVATIX.Mdb"))
            Assert.Equal("2_Part_Descr_InStkQty_Price1_LastModified_FixPrice|2_10_10_7_5_8_1|2_25_50_8_8_8_1|",
                         New Online.CentralService().GetFieldsDX(Q, t.Folder, "VELVATIX.Mdb"))
        End Using
    End Sub

    <Fact>
    Public Sub DataSetQueries()
        Using t = Shop()
            Dim o As New Online.Online, c As New Online.CentralService
            ' At most SearchRecords rows, each with the company name; the set is named after the count.
            For Each ds In {o.GetVELVATIXData(Q, "Product", t.Folder, 0, 1), c.GetVELVATIXData(Q, "Product", t.Folder, 0, 1)}
                ' The name carries the full match count 2, not the single row returned.
                Assert.Equal("dsVELVATIX2", ds.DataSetName)
                ' Single throws if more than one row came back, so this also checks the limit of
                ' 1.
                Dim r = ds.Tables("Product").Rows.Cast(Of DataRow).Single()
                ' Values come back typed rather than formatted (a Date, a Boolean), and the last
                ' item is the company name from Info.
                Assert.Equal({"P1", "Nut_M6|x", 5.0, 2.5, #3/2/2024#, True, "Acme"}, r.ItemArray)
            Next
            ' GetPBSSQL takes the whole database path instead of a folder and a file name.
            Dim all = o.GetPBSSQL(Q, t.PathOf("VELVATIX.Mdb"))
            Assert.Equal("dsVELVATIX2", all.DataSetName)
            ' Here there are six items with no company column, and nulls stay DBNull.
            Assert.Equal({"P2", DBNull.Value, DBNull.Value, DBNull.Value, DBNull.Value, False}, all.Tables(0).Rows(1).ItemArray)
            ' The health check lists the first parts with the company name.
            Dim xml As String = "<dsVELVATIX2>" & vbLf & "  <Product>" & vbLf & "    <Part>P1</Part>" & vbLf & "    <CoName>Acme</CoName>"
            ' Both health checks return XML for the set named after its count, starting with the
            ' first part and the company name.
            Assert.StartsWith(xml, c.CheckVELVATIXData(t.Folder))
            Assert.StartsWith(xml, o.CheckVELVATIXDatav30(t.Folder))
        End Using
    End Sub

    <Fact>
    Public Sub IdxGivesTransactionHeaderAndLines()
        Using t = Shop()
            ' In SQL 'O''1' is the ID O'1, so GetIDX, given the raw O'1, must handle the quote
            ' itself.
            t.Exec("VELVATIX.Mdb", "INSERT INTO Pbstrans (UID, ID, CustCode, Total) VALUES (1, 'O''1', 'C1', 12.5)")
            ' The lines are stored out of order, and one line belongs to another ID.
            t.Exec("VELVATIX.Mdb", "INSERT INTO StkTrans (UID, ID, Part, Ord) VALUES (2, 'O''1', 'P2', 1), (1, 'O''1', 'P1', 3), (3, 'X', 'P1', 9)")
            ' Splitting on ~~ separates the header block from the lines block.
            Dim parts() As String = New Online.Online().GetIDX("O'1", t.Folder, "VELVATIX.Mdb").Split({"~~"}, StringSplitOptions.None)
            Assert.StartsWith("1~_UID~_ID~_PackSlip~_", parts(0))
            Assert.Contains("~|1~_1~_O'1~_ ~_", parts(0))
            Assert.Contains("~_C1~_", parts(0))
            ' The count 2 shows the line of ID X is left out.
            Assert.StartsWith("2~_Part~_AltPart~_Desc~_InStkQty~_Ord~_", parts(1))
            Assert.Contains("~|1~_P1~_ ~_ ~_0~_3~_", parts(1))
            ' P1 is numbered 1 though it was inserted after P2.
            Assert.Contains("~|2~_P2~_ ~_ ~_0~_1~_", parts(1))
        End Using
    End Sub

    <Fact>
    Public Sub CatalogListNamesEachCatalogButTheList()
        Using t As New TestDatabases
            ' The copy gives one catalog, named Brakes.mdb.
            File.Copy(t.PathOf("Catalog.Mdb"), t.PathOf("Brakes.mdb"))
            Dim size As Long = New FileInfo(t.PathOf("Brakes.mdb")).Length
            ' The Lines column carries the catalog file's length in bytes, read after the copy.
            Assert.Equal("1~_Catalog~_Lines~|1~_Brakes~_" & size, New Online.Online().GetCatalogListDX(t.Folder))
            Assert.Equal("1_Catalog_Lines|1_Brakes_" & size, New Online.CentralService().GetCatalogListDX(t.Folder))
        End Using
    End Sub

    <Fact>
    Public Sub JetSqlFromAClient()
        Using t = Shop()
            Dim svc As New Online.Online
            ' The count ignores TOP; Like takes Jet's * and ignores case.
            Assert.Equal("2~_Part~|1~_P2", svc.GetDX("Select TOP 1 Part from Product where Part Like 'p*' Order By Part Desc", t.Folder, "VELVATIX.Mdb"))
            ' ^ stands for &, ` for < (they can't travel in a query string).
            Assert.Equal("1~_X~|1~_P1-", svc.GetDX("Select Part ^ '-' As X from Product where InStkQty ` 9", t.Folder, "VELVATIX.Mdb"))
        End Using
    End Sub

    <Fact>
    Public Sub CentralServiceCountsALongQueryWithoutOrderBy()
        Using t = Shop()
            ' Twelve extra or clauses make the query long, and it has no Order By; the count must
            ' still come out 2.
            Dim sql As String = "Select Part, Descr from Product where Part = 'P1' or Part = 'P2'" & String.Concat(Enumerable.Repeat(" or Part = 'NONE'", 12))
            Assert.StartsWith("2_Part_Descr|", New Online.CentralService().GetFieldsDX(sql, t.Folder, "VELVATIX.Mdb"))
            ' Only P2 matches, through its null Descr, so the count is 1.
            Assert.Equal("1_Part|1_P2", New Online.CentralService().GetDX("Select Part from Product where Part = '" & New String("x"c, 200) & "' or Descr Is Null", t.Folder, "VELVATIX.Mdb"))
        End Using
    End Sub

    <Fact>
    Public Sub BangAnswers()
        Using t = Shop()
            Dim svc As New Online.Online
            ' A database that is not there answers ! followed by the error text.
            Assert.StartsWith("!Could not find file", svc.GetDX(Q, t.Folder, "None.Mdb"))
            ' A column the table lacks also gives a ! answer instead of an exception.
            Assert.StartsWith("!", New Online.CentralService().GetFieldsDX("Select Nothing from Product", t.Folder, "VELVATIX.Mdb"))
            ' GetPBSSQL reports its error in the DataSet's name.
            Assert.StartsWith("!", svc.GetPBSSQL("Select Part from NoTable", t.PathOf("VELVATIX.Mdb")).DataSetName)
            ' No rows: GetDSX says so, the other dx methods answer an empty string.
            Assert.Equal("!Not Found...", svc.GetDSX("Select Part from Product where Part = 'Q'", t.Folder, "VELVATIX.Mdb"))
            Assert.Equal("", svc.GetPDX("Select Part from Product where Part = 'Q'", t.Folder, "VELVATIX.Mdb"))
        End Using
    End Sub

    <Fact>
    Public Sub OnlineCountsALongQueryWithoutOrderBy()
        Using t = Shop()
            Dim sql As String = "Select Part from Product where Part = '" & New String("x"c, 200) & "' or Descr Is Null"
            ' As a long query without Order By, each method still counts the one match: GetDSX
            ' adds its type row 10, and GetPDX adds PicYN N.
            Assert.Equal("RecordCount~_Part~|1~_10~|1~_P2", New Online.Online().GetDSX(sql, t.Folder, "VELVATIX.Mdb"))
            Assert.Equal("1~_Part~_PicYN~|1~_P2~_N", New Online.Online().GetPDX(sql, t.Folder, "VELVATIX.Mdb"))
            Assert.Equal("1~_Part~|1~_P2", New Online.Online().GetDX(sql, t.Folder, "VELVATIX.Mdb"))
            Assert.Equal("1~_Part~|1~_P2", New Online.Online().GetLDX(sql, t.Folder, "VELVATIX.Mdb"))
        End Using
    End Sub

    <Fact>
    Public Sub OnlineDataSetQueryReportsItsError()
        Using t = Shop()
            ' Online's DataSet query reports a failure in a ServerMessage table, with Success
            ' False and the SQL it ran.
            Dim r = New Online.Online().GetVELVATIXData("Select Part from NoTable", "Product", t.Folder, 0, 1).Tables("ServerMessage").Rows(0)
            Assert.Equal(False, r("Success"))
            Assert.Equal("Select Part from NoTable", r("SQL"))
        End Using
    End Sub
End Class
