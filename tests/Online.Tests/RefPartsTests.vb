Imports Xunit

Public Class RefPartsTests
    Private Shared Sub Seed(ByVal t As TestDatabases)
        t.Exec("VELVATIX.Mdb", "INSERT INTO Product (Part, CompressedPart, Descr, CodeField, PrefSupp, Price1, Price2, LastCost, CurrCost, BarCode, OEM, InStkQty, CustOrdQty, PackSize, GrpCode) VALUES " &
               "('AB1', 'AB1', 'Brake pad', 'BRB', 'S1', 20, 18, 10, 11, '111', 'O1', 3, 1, '1', 'BRK'), ('AB10', 'AB10', 'Disc', 'PERMATEX', 'S1', 5, 5, 2, 2, '', '', 0, 0, '1', '')")
        t.Exec("VELVATIX.Mdb", "INSERT INTO ProdAlt (SuppPart, SuppProd) VALUES ('ALT7', 'AB1')")
        t.Exec("PBSREF.Mdb", "INSERT INTO RefPart (Part, CompressedPart, [Desc], Brand, MfgCode, PriceA, Cost, Status, PackSize, [Group]) VALUES " &
               "('AB1-R', 'AB1R', 'Ref pad', 'BRB', 'M1', 30, 15, '', '2', 'G1'), ('AB12', 'AB12', 'Ref disc', 'BRB', 'M1', 1, 1, '', '', ''), ('CD5', 'CD5', 'Clip', 'AUT', 'AUTBRA', 2, 1, 'ORD', '', '')")
        t.Exec("VELVATIXRef.Mdb", "INSERT INTO RefPart (Part, BarCode, [Desc], PriceA, Cost, PackSize, Status) VALUES " &
               "('RP1', '9300000000017', 'Filter', 12.5, 7, '4', 'STK'), ('RP2', '', 'Belt', 3, 2, '', 'STK')")
    End Sub

    <Fact>
    Public Sub ReferencePartsAndAvailability()
        Using t As New TestDatabases
            Seed(t)
            Dim svc As New Online.Online
            Dim blank As String = "~_~_~_~_~_~_~_~_~_~_"
            ' A bar code finds the line's part and rounds the quantity up to the pack size; a part
            ' code is looked up next; a line found by neither is marked X.
            Dim dx As String = "Hdr~|0~_~_9300000000017~_~_~_5~_5~_~_~_~_~_~_x~|0~_RP2~_" & blank & "~|0~_NONE~_" & blank
            Assert.Equal("Hdr~|0~_RP1~_9300000000017~_Filter~_STK~_8~_8~_12.50~_~_7.00~_~_~_~|0~_RP2~_ ~_Belt~_STK~_~_~_3.00~_~_2.00~_~_~_" &
                         "~|0~_NONE~_~_***Not Found~_X~_~_~_~_~_~_~_~_", svc.GetProductRefStatus(dx, "", "", t.Folder))

            ' Products, then alternates, then reference parts; AB10 and AB12 are left out, since a
            ' search ending in a digit does not match a longer number.
            Dim refs As String() = svc.GetRefPartsDX("AB1", "", "", t.Folder, 10).Split({"~|"}, StringSplitOptions.None)
            Assert.Equal(3, refs.Length)
            Assert.Equal("1~_AB1~_Brake pad~_BRB~_S1~_20.00~_10.00~_O1~_111~_3~_1~_20.00~_18.00~_.00~_.00~_", refs(1))
            Assert.Equal("2~_AB1-R~_Ref pad~_BRB~_M1~_30.00~_15.00~_~_~_REF~_2~_30.00~_.00~_.00~_.00~_", refs(2))
            Assert.Equal("1~_AB1~_Brake pad~_BRB~_S1~_20.00~_10.00~_ALT7~_111~_3~_1~_20.00~_18.00~_.00~_.00~_",
                         svc.GetRefPartsDX("ALT7", "", "", t.Folder, 10).Split({"~|"}, StringSplitOptions.None)(1))

            ' Q in stock, P stocked at 0, ORD/STK/DTS from a reference brand's status, R another
            ' brand's reference part, N not found. AB, not ending in a digit, finds AB1 in stock
            ' whatever part came before it.
            Assert.Equal("Part~|1~_Q~_P~_ORD~_R~_N~_Q~_Q", svc.GetPartQty("Part~|1~_AB1~_AB10~_CD5~_AB1-R~_ZZ~_ALT7~_AB", "", t.Folder))

            Dim both As String() = svc.GetPartAndRefDX("Select * from Product where Part = 'AB1'", "Select * from RefPart where Brand = 'BRB' Order By Part", t.Folder, 10).Split({"~|"}, StringSplitOptions.None)
            ' The first row's count is the count of all rows found.
            Assert.Equal({"3~_AB1~_Brake pad~_BRB~_S1~_20.00~_11.00~_O1~_111~_2~_1~_20.00~_18.00~_.00~_.00~_BRK~_~_",
                          "2~_AB1-R~_Ref pad~_BRB~_M1~_30.00~_15.00~_~_~_REF~_2~_30.00~_.00~_.00~_.00~_G1~_~_",
                          "3~_AB12~_Ref disc~_BRB~_M1~_1.00~_1.00~_~_~_REF~_~_1.00~_.00~_.00~_.00~_~_~_"}, both.Skip(1).ToArray())
            ' Without queries it lists the PERMATEX brand.
            Assert.Equal("1~_AB10~_Disc~_PERMATEX~_S1~_5.00~_2.00~_~_~_0~_1~_5.00~_5.00~_.00~_.00~_~_~_",
                         svc.GetPartAndRefDX("", "", t.Folder, 10).Split({"~|"}, StringSplitOptions.None)(1))
        End Using
    End Sub

    <Fact>
    Public Sub MissingDatabaseAnswersBang()
        Using t As New TestDatabases
            Dim svc As New Online.Online
            Assert.StartsWith("!", svc.GetRefPartsDX("AB1", "", "", t.Folder & "/none", 10))
            Assert.StartsWith("! ", svc.GetProductRefStatus("Hdr", "", "", t.Folder & "/none"))
        End Using
    End Sub

    <Fact>
    Public Sub CentralServiceReferencePartsAndAvailability()
        Using t As New TestDatabases
            Seed(t)
            Dim svc As New Online.CentralService
            ' Fields joined with _, rows with |; reference parts of the one brand asked for.
            Assert.Equal("2_Part_Desc_Brand_Supplier_Price_Cost_OEM_BarCode_Status_|1_AB1_Brake pad_ STOCK _S1_20.00_10.00_O1_111_3_|2_AB1-R_Ref pad_BRB_M1_30.00_15.00___REF_",
                         svc.GetRefPartsDX("AB1", "", "BRB", t.Folder, 10))
            Assert.Equal("Part|1_Q_N_R_Q", svc.GetPartQty("Part|1_AB1_CD5_AB1-R_ALT7", "BRB", t.Folder))
            ' AB, not ending in a digit, finds AB1 in stock after a part that ends in one.
            Assert.Equal("Part|1_Q_Q", svc.GetPartQty("Part|1_AB1_AB", "BRB", t.Folder))
            ' An empty part lists every product and the brand's reference parts.
            Assert.Equal(5, svc.GetRefPartsDX("", "", "BRB", t.Folder, 10).Split("|"c).Length)
            ' A part in lower case finds its own matches; punctuation alone finds none.
            Assert.Equal("1_Part_Desc_Brand_Supplier_Price_Cost_OEM_BarCode_Status_|1_CD5_Clip_AUT_AUTBRA_2.00_1.00___REF_", svc.GetRefPartsDX("cd", "", "AUT", t.Folder, 10))
            Assert.Equal(1, svc.GetRefPartsDX("-", "", "BRB", t.Folder, 10).Split("|"c).Length)
        End Using
    End Sub

    <Fact>
    Public Sub EmptyPartListsEveryPart()
        Using t As New TestDatabases
            Seed(t)
            ' AB1 and AB10, then the reference parts AB1-R, AB12 and CD5.
            Assert.Equal(6, New Online.Online().GetRefPartsDX("", "", "", t.Folder, 10).Split({"~|"}, StringSplitOptions.None).Length)
            ' Punctuation alone is not an empty part: it finds none.
            Assert.Equal(1, New Online.Online().GetRefPartsDX("-", "", "", t.Folder, 10).Split({"~|"}, StringSplitOptions.None).Length)
        End Using
    End Sub
End Class
