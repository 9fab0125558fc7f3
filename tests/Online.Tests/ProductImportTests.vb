Imports System.IO
Imports Xunit

''' <summary>
''' Tests for loading text files into RefPart, for building a new reference database from its
''' template, and for the progress count that lets an import be cancelled.
''' </summary>
Public Class ProductImportTests
    ''' <summary>A reference database with a category and a part that the import will update.</summary>
    Private Shared Function RefDb() As TestDatabases
        ' The caller owns the returned databases and disposes them with Using.
        Dim t As New TestDatabases
        t.Exec("VELVATIXRef.Mdb", "INSERT INTO Category (GroupCode, SubCategoryName) VALUES ('BRAK', 'Pads')")
        ' An existing row for OEM0000002, which the import should update instead of adding a
        ' second one.
        t.Exec("VELVATIXRef.Mdb", "INSERT INTO RefPart (OEM, Part, Status) VALUES ('OEM0000002', 'OLDP', 'OLD')")
        Return t
    End Function

    Private Shared Function Lines(ByVal t As TestDatabases, ParamArray recs() As String) As String
        Dim f As String = Path.Combine(t.Folder, "import.txt")
        ' Every file gets a first line of "header", then one record per line.
        File.WriteAllLines(f, {"header"}.Concat(recs))
        Return f
    End Function

    Private Shared Function Row(ByVal t As TestDatabases, ByVal db As String, ByVal oem As String) As String
        ' IFNULL keeps a null optional column from turning the whole joined text into NULL. Part,
        ' BarCode and Status are not wrapped, so a null in any of them makes the result Nothing.
        Return CStr(t.Scalar(db, "SELECT Part || '|' || BarCode || '|' || IFNULL([Desc], '') || '|' || IFNULL(Brand, '') || '|' || Status || '|' || IFNULL(Cost, '') || '|' || IFNULL(PriceA, '') || '|' || IFNULL(PackSize, '') || '|' || IFNULL(Category, '') || '|' || IFNULL(SubCategory, '') || '|' || IFNULL(MfgCode, '') FROM RefPart WHERE OEM = '" & oem & "'"))
    End Function

    <Fact>
    Public Sub ImportProductsAddsAndUpdatesReferenceParts()
        Using t = RefDb()
            ' Task|OEM|Part|Desc|SIC|Brand|Status|Cost|PackSize|CatGroup|CatCode|PriceA; OEMs of 9 characters or less are skipped.
            Dim f As String = Lines(t, "1|""OEM0000001""|P1|Brake pad|BRAK01|Bosch|N|10.5|4|BR|BRK|19.75", "",
                                       "1|OEM0000002|.|.|ZZZZ|.|O|1|1|.|.|2",
                                       "1|123456789|P3|Short|BRAK|B|N|1|1|B|B|1")
            Dim db As String = t.PathOf("VELVATIXRef.Mdb")
            ' Both the new and the updated OEM have their OEM in BarCode and AUTBRA in MfgCode.
            ' The quotes around OEM0000001 are dropped, status N is stored as STK, and SIC BRAK01
            ' finds the category BRAK with its subcategory Pads.
            Assert.Equal("Success", New Online.Online().ImportProducts(db, f, False))
            Assert.Equal("P1|OEM0000001|Brake pad|Bosch|STK|10.5|19.75|4|BRK|Pads|AUTBRA", Row(t, "VELVATIXRef.Mdb", "OEM0000001"))
            ' The existing row keeps its part OLDP, and status O becomes ORD.
            Assert.Equal("OLDP|OEM0000002|||ORD|1|2||||AUTBRA", Row(t, "VELVATIXRef.Mdb", "OEM0000002"))
            ' The blank line and the 9-character OEM add nothing, so only the two long OEMs are in
            ' the table.
            Assert.Equal(2L, t.Scalar("VELVATIXRef.Mdb", "SELECT COUNT(*) FROM RefPart"))
            ' A file that does not exist gives a "!" answer instead of "Success".
            Assert.StartsWith("!", New Online.Online().ImportProducts(db, Path.Combine(t.Folder, "none.txt"), False))
        End Using
    End Sub

    <Fact>
    Public Sub ImportDtsProductsFillsANewDatabaseFromTheTemplate()
        Using t = RefDb()
            ' CreateNew copies the template (the name with pbz for velvatix) over the database first.
            File.Copy(t.PathOf("VELVATIXRef.Mdb"), t.PathOf("pbzref.mdb"))
            ' Emptying the template's RefPart proves the database was replaced. Otherwise the OLDP
            ' row from RefDb would still be counted below.
            t.Exec("pbzref.mdb", "DELETE FROM RefPart")
            ' OEM|Part|Desc|Brand|Cost|Price|Code|Category|Code|MfgCode
            Dim f As String = Lines(t, "OEM0000001|P1|Brake pad|Bosch|10.5|19.75|X|BRK|X|MFG")
            Assert.Equal("Success", New Online.Online().ImportDTSProducts(t.PathOf("velvatixref.mdb"), f, True))
            ' DTS records store DTS as their status and the OEM as bar code. The category comes
            ' from the eighth field and MfgCode from the last; the X code fields are not stored.
            Assert.Equal("P1|OEM0000001|Brake pad|Bosch|DTS|10.5|19.75||BRK||MFG", Row(t, "velvatixref.mdb", "OEM0000001"))
            Assert.Equal(1L, t.Scalar("velvatixref.mdb", "SELECT COUNT(*) FROM RefPart"))
        End Using
    End Sub

    <Fact>
    Public Sub ProgressIsShownAndCancelStopsTheImport()
        ' Where the service looks for it (the test host's base directory has no trailing slash).
        Dim progress As String = AppDomain.CurrentDomain.BaseDirectory & "Progress.mdb"
        Using t = RefDb()
            ' The copy overwrites any Progress.mdb left in the base directory by an earlier run.
            File.Copy(t.PathOf("Progress.Mdb"), progress, True)
            ' The Finally block removes the copied file so the count does not carry into other
            ' tests.
            Try
                ' Every 1000th line records its count under task FileUpdate; line 1001 comes after that.
                Dim recs As New List(Of String)
                recs.Add("1|OEM0000001|P1|D|S|B|N|1|1|C|C|1")
                recs.AddRange(Enumerable.Repeat("1|x|x|x|x|x|N|1|1|x|x|1", 999))
                ' That makes 1001 records. The 999 lines with the one-character OEM "x" are
                ' skipped, so only OEM0000001 and OEM0000003 are added.
                recs.Add("1|OEM0000003|P3|D|S|B|N|1|1|C|C|1")
                Dim f As String = Lines(t, recs.ToArray())
                Dim db As String = t.PathOf("VELVATIXRef.Mdb")
                Dim svc As New Online.Online
                Assert.Equal("Success", svc.ImportProducts(db, f, False))
                ' Three rows: the two new OEMs plus OEM0000002 seeded by RefDb.
                Assert.Equal(3L, t.Scalar("VELVATIXRef.Mdb", "SELECT COUNT(*) FROM RefPart"))
                Assert.Equal("1000", svc.DisplayProgress("FileUpdate", False))
                ' A task with no recorded progress answers an empty string.
                Assert.Equal("", svc.DisplayProgress("NoTask", False))
                ' Cancel: the next import stops at its 1000th line and resets the count.
                Assert.Equal("1000", svc.DisplayProgress("FileUpdate", True))
                t.Exec("VELVATIXRef.Mdb", "DELETE FROM RefPart")
                Assert.Equal("Success", svc.ImportProducts(db, f, False))
                ' The cancelled import still answers "Success". Only the record before its 1000th
                ' line, OEM0000001, is stored.
                Assert.Equal("OEM0000001", t.Scalar("VELVATIXRef.Mdb", "SELECT group_concat(OEM) FROM RefPart"))
                Assert.Equal("0", svc.DisplayProgress("FileUpdate", False))
            Finally
                ' This runs even when an assertion fails.
                File.Delete(progress)
            End Try
        End Using
    End Sub
End Class
