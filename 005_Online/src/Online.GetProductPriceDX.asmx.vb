Imports System.Web
Imports System.Web.Services

Partial Public Class [Online]
    Inherits System.Web.Services.WebService


    ''' <summary>
    ''' Returns one page of priced products as a single delimited string. Row 0 is a header whose
    ''' first field is the total match count. Each later row holds one product's fields joined by
    ''' "~_", and the rows are joined by "~|". SrchSQL is appended as-is as the WHERE clause of both
    ''' the count query and the page query. Failures come back as text starting with "!", so callers
    ''' must test the first character before splitting.
    ''' </summary>
    <WebMethod()> Public Function GetProductPriceDX(ByVal SrchSQL As String, ByVal WHArea As String, ByVal DBLocation As String, ByVal SearchRecords As Integer, ByVal CustCode As String) As String
        Dim dbJW As New System.Data.DataSet
        ' This one engine opens the two read-only databases and, at the end, the enquiry log
        ' database.
        Dim eng As DAO.DBEngine = New DAO.DBEngineClass
        Dim WH As String = ""
        Dim ODB As DAO.Database = Nothing, ODBO As DAO.Database = Nothing
        Try
            ' A location starting with "./" is resolved against the application base directory,
            ' and its forward slashes become backslashes. For example, "./data/shop" becomes
            ' BaseDirectory & "data\shop".
            If Left(DBLocation, 2) = "./" Then
                DBLocation = System.AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            ' A location with no backslash is read as a dotted name, and each "." becomes "\":
            ' "shop.branch" becomes "shop\branch". A bare name with no dot gets a leading "\"
            ' instead, so "shop" becomes "\shop", rooted on the current drive.
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
                For i As Integer = 1 To Len(DBLocation)
                    If Mid(DBLocation, i, 1) = "." Then Mid(DBLocation, i, 1) = "\"
                Next
            End If
            If DBLocation = "" Then DBLocation = "c:\pbsvb"
            ' Both files are opened shared and read-only with the dbPwd password. Every query
            ' below runs against VELVATIX.Mdb; PBO.Mdb is only opened and closed.
            ODB = eng.OpenDatabase(DBLocation & "\VELVATIX.Mdb", False, True, ";pwd=" & dbPwd)
            ODBO = eng.OpenDatabase(DBLocation & "\PBO.Mdb", False, True, ";pwd=" & dbPwd)
            Dim sSQL As String
            ' A SrchSQL starting with "part" (any case) queries Product alone; anything else uses
            ' the ProdSrch join. The page query repeats the same test, so the count and the page
            ' always read the same tables.
            If LCase(Mid(SrchSQL, 1, 4)) = "part" Then
                sSQL = "Select Count (*) from Product Where " & SrchSQL
            Else
                sSQL = "Select Count (*) from ProdSrch, Product, Product inner join ProdSrch on Product.Part=Prodsrch.Part Where " & SrchSQL
            End If
            ' A Count(*) query yields one row, so totrecs is the full number of matches, not
            ' limited by the "top" cap on the page.
            Dim orstreccnt As DAO.Recordset = ODB.OpenRecordset(sSQL)
            Dim totrecs As Integer
            If orstreccnt.RecordCount > 0 Then
                totrecs = CInt(orstreccnt.Fields(0).Value)
            Else
                totrecs = 0
            End If
            Dim recs As Integer
            ' A SearchRecords of 0 means 10 rows. Str gives positive numbers a leading space,
            ' which only adds whitespace to the SQL.
            If Val(SearchRecords) = 0 Then recs = 10 Else recs = CInt(Val(SearchRecords))
            sSQL = "Select  top " & Str(recs)
            If LCase(Mid(SrchSQL, 1, 4)) = "part" Then
                ' In this branch OEM is aliased as RefPart, so the row code can read RefPart
                ' whichever query ran.
                sSQL = sSQL & " Part, OEM as RefPart, Descr, Price1,Price2,Price3,Price4,Price5,Price6, "
                sSQL = sSQL & " PriceLvl, GrpCode, SubGroup,Promo1,Promo2,Promo3,Promo4,Promo5,Promo6, Prostdate,ProFinDate,"
                sSQL = sSQL & " OEM, FixPrice,InStkQty, CustOrdQty,BkOrdQty,BarCode, Notes, PrefSupp, CurrCost,LastCost,AveCost,TaxCode,SuppOrdDate, "
                sSQL = sSQL & " markup,pricelvl from  Product  "
                sSQL = sSQL & "Where " & SrchSQL
                sSQL = sSQL & " Order By Part "
            Else
                sSQL = sSQL & " Prodsrch.Part, Prodsrch.Refpart,Product.Descr, Price1,Price2,Price3,Price4,Price5,Price6, "
                sSQL = sSQL & " PriceLvl, GrpCode, SubGroup,Promo1,Promo2,Promo3,Promo4,Promo5,Promo6, Prostdate,ProFinDate,"
                sSQL = sSQL & " OEM, FixPrice,InStkQty, CustOrdQty,BkOrdQty,BarCode, Notes, PrefSupp, CurrCost,LastCost,AveCost,TaxCode,SuppOrdDate, "
                sSQL = sSQL & " markup,pricelvl from ProdSrch, Product, Product inner join ProdSrch on Product.Part=Prodsrch.Part  "
                sSQL = sSQL & "Where " & SrchSQL
                sSQL = sSQL & " Order By Prodsrch.Part "
            End If
            Dim orstProd As DAO.Recordset = ODB.OpenRecordset(sSQL)
            Dim ORSTINFO As DAO.Recordset
            ' These settings recordsets are never moved, so only their first row is consulted.
            ORSTINFO = ODB.OpenRecordset("Select * From Info")
            Dim orstPBSINFO As DAO.Recordset = ODB.OpenRecordset("Select * From VELVATIXInfo")
            Dim orstBUSINFO As DAO.Recordset = ODB.OpenRecordset("Select * From BusInfo")
            Dim OrstCust As DAO.Recordset = ODB.OpenRecordset("Select * from Customer where Custcode = '" & Replace(CustCode, "'", "''") & "'")
            Dim rsProdCsgn As DAO.Recordset
            ' Opening ProdCsgn by table name gives the table-type recordset that Index and Seek
            ' need. The Seek below passes part and warehouse, so the "Part" index must take both
            ' values.
            rsProdCsgn = ODB.OpenRecordset("ProdCsgn")
            rsProdCsgn.Index = "Part"
            WH = Trim(ORSTINFO.Fields("CsgnWH").Value & "")
            ' A WHArea only overrides the Info warehouse when its trimmed length is above 1, so a
            ' single character is ignored.
            If Len(Trim(WHArea)) > 1 Then WH = WHArea
            Dim CsgnYN As Boolean
            ' CStr throws on a null CsgnYN; the Catch then returns "!" plus the message.
            CsgnYN = CBool(Trim(CStr(ORSTINFO.Fields("CsgnYN").Value)))
            ' DAO counts only the rows visited, so moving to the last row and back makes
            ' RecordCount the full row count before data is sized from it.
            If orstProd.RecordCount > 0 Then
                orstProd.MoveLast()
                orstProd.MoveFirst()
            End If
            Dim RecCount As Integer = orstProd.RecordCount
            ' The customer check happens after all recordsets are open, so each one is closed
            ' here; ODBCust does not exist yet.
            If OrstCust.RecordCount = 0 Then
                orstProd.Close()
                ORSTINFO.Close()
                OrstCust.Close()
                orstPBSINFO.Close()
                orstBUSINFO.Close()
                rsProdCsgn.Close()
                ODB.Close()
                ODBO.Close()
                GetProductPriceDX = "!Customer Not Found..."
                Exit Function
            End If
            Dim result As String = ""
            ' data has RecCount+1 slots: slot 0 is the header and slots 1..RecCount are products.
            ' If the query returns more than recs rows, the loop stops at recs. Unfilled slots
            ' stay Nothing and join as empty entries.
            Dim data(RecCount) As String
            ' hdr has slots 0..24. Slot 24 is never set, so every joined line ends with an empty
            ' field. hdr is reused as the row buffer, and hdr(0) is never reassigned, so each
            ' product row also starts with the total count.
            Dim hdr(24) As String
            hdr(0) = Trim(Str(totrecs))
            hdr(1) = "Part"
            hdr(2) = "Descr"
            hdr(3) = "GrpCode"
            hdr(4) = "OEM"
            hdr(5) = "RefPart"
            hdr(6) = "RefPrice"
            hdr(7) = "BarCode"
            hdr(8) = "PriceExGst"
            hdr(9) = "PriceIncGst"
            hdr(10) = "InStkQty"
            hdr(11) = "Available"
            hdr(12) = "Status"
            hdr(13) = "Picture"
            hdr(14) = "Notes"
            hdr(15) = "RecordCount"
            hdr(16) = "AveCost"
            hdr(17) = "Price1"
            hdr(18) = "Price2"
            hdr(19) = "Price3"
            hdr(20) = "Price4"
            hdr(21) = "Price5"
            hdr(22) = "Price6"
            hdr(23) = "Disc"

            data(0) = String.Join("~_", hdr)
            ' The sort direction places the PriceAs customer's rows ahead of the customer's own.
            ' With own code "B10" and PriceAs "C20", "C20" is greater, so DESC puts C20 first.
            ' With PriceAs "A05", ASC puts A05 first.
            Dim PA As String = "ASC"
            If Trim(OrstCust.Fields("PriceAs").Value & "") > "" Then
                If Trim(OrstCust.Fields("PriceAs").Value & "") > Trim(OrstCust.Fields("Custcode").Value & "") Then
                    PA = "DESC"
                Else
                    PA = "ASC"
                End If
                sSQL = "SELECT * FROM CustPrce WHERE (CustCode = '" & Trim(OrstCust.Fields("Custcode").Value & "") & "'"
                sSQL = sSQL & " or CustCode = '" & OrstCust.Fields("PriceAs").Value & "')"
            Else
                sSQL = "SELECT * FROM CustPrce WHERE CustCode = '" & Trim(OrstCust.Fields("Custcode").Value & "") & "'"
            End If
            sSQL = sSQL & " ORDER BY CustCode " & PA & " , [Group] ASC, QtyPrice ASC"
            Dim ODBCust As DAO.Recordset = ODB.OpenRecordset(sSQL)
            ' Moving to the last row makes RecordCount complete. The recordset is then handed to
            ' the pricing calls still positioned on that row.
            If Not ODBCust.EOF Then ODBCust.MoveLast()
            Dim custPriceCount As Integer = ODBCust.RecordCount
            Dim RecsRet As Integer = 0
            If orstProd.RecordCount > 0 Then
                orstProd.MoveFirst()
                Do While Not orstProd.EOF
                    RecsRet = RecsRet + 1
                    ' This caps the output at recs rows even if the query returned more.
                    If RecsRet > recs Then Exit Do
                    hdr(1) = fnPad(orstProd.Fields("Part").Value & "")
                    hdr(2) = fnPad(orstProd.Fields("Descr").Value & "")
                    hdr(3) = fnPad(orstProd.Fields("GrpCode").Value & "")
                    hdr(4) = fnPad(orstProd.Fields("OEM").Value & "")
                    ' When the BusInfo ShowSODate flag is on and the supplier order date is a real
                    ' date, the OEM column shows "(S/O date)" instead.
                    If orstBUSINFO.Fields("ShowSODate").Value = True Then
                        If IsDate(orstProd.Fields("SuppOrdDate").Value) Then
                            hdr(4) = "(S/O " & fnPad(orstProd.Fields("SuppOrdDate").Value & "") & ")"
                        End If
                    End If
                    hdr(5) = fnPad(orstProd.Fields("RefPart").Value & "")
                    hdr(6) = Format(Val(orstProd.Fields("Price1").Value & ""), "#####0.00")
                    hdr(7) = fnPad(orstProd.Fields("BarCode").Value & "")
                    ' Above 20 price rows, the set is reopened for each product, narrowed to rows
                    ' matching this product's pricing key or its Part. custPriceCount is not
                    ' updated, so once this applies it applies to every product. With 20 or fewer
                    ' rows, the whole unfiltered set reaches the pricing calls.
                    If custPriceCount > 20 Then
                        ODBCust.Close()
                        Dim CustSrch As String
                        ' The pricing key is chosen in order: the product's PriceLvl if
                        ' Info.PriceLvl is set, else PrefSupp if PriceBySupplier is set, else
                        ' GrpCode.
                        If ORSTINFO.Fields("PriceLvl").Value = True Then
                            CustSrch = Trim(orstProd.Fields("PriceLvl").Value & "")
                        Else
                            If orstPBSINFO.Fields("PriceBySupplier").Value = True Then
                                CustSrch = Trim(orstProd.Fields("PrefSupp").Value & "")
                            Else
                                CustSrch = Trim(orstProd.Fields("GrpCode").Value & "")
                            End If
                        End If
                        PA = "ASC"
                        If Trim(OrstCust.Fields("PriceAs").Value & "") > "" Then
                            If Trim(OrstCust.Fields("PriceAs").Value & "") > Trim(OrstCust.Fields("Custcode").Value & "") Then
                                PA = "DESC"
                            Else
                                PA = "ASC"
                            End If
                            sSQL = "SELECT * FROM CustPrce WHERE (CustCode = '" & Trim(OrstCust.Fields("Custcode").Value & "") & "'"
                            sSQL = sSQL & " or CustCode = '" & OrstCust.Fields("PriceAs").Value & "')"
                        Else
                            sSQL = "SELECT * FROM CustPrce WHERE CustCode = '" & Trim(OrstCust.Fields("Custcode").Value & "") & "'"
                        End If
                        sSQL = sSQL & " and ([Group]='" & Replace(CustSrch, "'", "''") & "' or Part = '" & Replace(orstProd.Fields("Part").Value & "", "'", "''") & "')"
                        sSQL = sSQL & " ORDER BY CustCode " & PA & " , [Group] ASC, QtyPrice ASC"
                        ODBCust = ODB.OpenRecordset(sSQL)
                    End If
                    ' CRefPrice and CustomerDisc are not declared here, so they are shared
                    ' members. They are reset before the pricing calls and read afterwards for
                    ' RefPrice and Disc.
                    CRefPrice = Val(orstProd.Fields("Price1").Value & "")
                    Dim custPrice As Double = Val(orstProd.Fields("Price1").Value & "")
                    CustomerDisc = ""
                    ' Price1 is passed as text to CalcPrice, and its result goes to SpecPrice,
                    ' here with a quantity of 0.
                    custPrice = CalcPrice(OrstCust.Fields("PriceLvl").Value & "", CStr(custPrice), ORSTINFO, orstProd, OrstCust, orstPBSINFO, ODBCust)
                    custPrice = SpecPrice(OrstCust.Fields("PriceLvl").Value & "", CStr(custPrice), ORSTINFO, orstProd, OrstCust, orstPBSINFO, ODBCust, 0)
                    ' A customer rebate lowers the price by that percentage unless the product's
                    ' PriceLvl is "N". For example, 50.00 with Rebate 10 gives 45.00, which is
                    ' then passed through Rounding with 0.01.
                    If Val(OrstCust.Fields("Rebate").Value & "") <> 0 And Not Trim(orstProd.Fields("PriceLvl").Value & "") = "N" Then
                        custPrice = custPrice * (100 - Val(OrstCust.Fields("Rebate").Value & "")) / 100
                        custPrice = Rounding(custPrice, 0.01)
                    End If
                    ' Markup is applied after the rebate, and only for PriceLvl "N" or "Y". For
                    ' example, 45.00 with Markup 20 gives 54.00.
                    If Val(orstProd.Fields("Markup").Value & "") <> 0 And (Trim(orstProd.Fields("PriceLvl").Value & "") = "N" Or Trim(orstProd.Fields("PriceLvl").Value & "") = "Y") Then
                        custPrice = custPrice * (100 + Val(orstProd.Fields("Markup").Value & "")) / 100
                        custPrice = Rounding(custPrice, 0.01)
                    End If

                    ' RefPrice shows the larger of Price1 and the final price: Price1 40 and price
                    ' 54 give "54.00". If that value is not positive, the Price1 figure set
                    ' earlier stays.
                    If CRefPrice < custPrice Then CRefPrice = custPrice
                    If CRefPrice > 0 Then hdr(6) = Format(CRefPrice, "#####0.00")
                    ' Both the ex-GST and inc-GST columns get the same figure; no tax is computed
                    ' in this method.
                    hdr(8) = Format(custPrice, "#####0.00")
                    hdr(9) = Format(custPrice, "#####0.00")

                    hdr(10) = CStr(Val(orstProd.Fields("InStkQty").Value & ""))
                    ' Available is stock less customer orders less back orders: 10 - 3 - 2 = 5.
                    hdr(11) = CStr(Val(orstProd.Fields("InStkQty").Value & "") - Val(orstProd.Fields("CustOrdQty").Value & "") - Val(orstProd.Fields("BkOrdQty").Value & ""))
                    ' When consignment is on and a specific warehouse is set (not "ALL"), stock
                    ' comes from that warehouse's ProdCsgn row. If no row matches, both quantities
                    ' are 0.
                    If CsgnYN And WH > "" And Not UCase(WH) = "ALL" Then
                        rsProdCsgn.Seek("=", orstProd.Fields("Part").Value & "", WH)
                        If Not rsProdCsgn.NoMatch Then
                            hdr(10) = Format(Val(rsProdCsgn.Fields("Instkqty").Value & ""), "#####0")
                            hdr(11) = Format(Val(rsProdCsgn.Fields("Instkqty").Value & "") - Val(orstProd.Fields("CustOrdQty").Value & "") - Val(orstProd.Fields("BkOrdQty").Value & ""), "#####0")
                        Else
                            hdr(10) = CStr(0)
                            hdr(11) = CStr(0)
                        End If
                    End If
                    ' Status is "Y" only when at least one unit is available.
                    If Val(hdr(11)) < 1 Then hdr(12) = "N" Else hdr(12) = "Y"

                    Dim PicDir As String = System.AppDomain.CurrentDomain.BaseDirectory & "pics\"
                    ' Picture is "Y" when pics\<Part>.jpg exists under the application directory;
                    ' Dir returns "" on no match.
                    If Dir(PicDir & Trim(CStr(orstProd.Fields("Part").Value)) & ".jpg") > "" Then hdr(13) = "Y" Else hdr(13) = "N"
                    hdr(14) = orstProd.Fields("Notes").Value & ""
                    ' Str of the trimmed text gives the count a leading space, for example " 125".
                    hdr(15) = Str(Trim(CStr(totrecs)))
                    hdr(16) = Format(Val(orstProd.Fields("AveCost").Value & ""), "#####0.00")
                    hdr(17) = Format(Val(orstProd.Fields("Price1").Value & ""), "#####0.00")
                    hdr(18) = Format(Val(orstProd.Fields("Price2").Value & ""), "#####0.00")
                    hdr(19) = Format(Val(orstProd.Fields("Price3").Value & ""), "#####0.00")
                    hdr(20) = Format(Val(orstProd.Fields("Price4").Value & ""), "#####0.00")
                    hdr(21) = Format(Val(orstProd.Fields("Price5").Value & ""), "#####0.00")
                    hdr(22) = Format(Val(orstProd.Fields("Price6").Value & ""), "#####0.00")
                    hdr(23) = CustomerDisc
                    data(RecsRet) = String.Join("~_", hdr)
                    orstProd.MoveNext()
                Loop
            End If
            ' All recordsets and databases are closed before the enquiry log is written.
            result = String.Join("~|", data)
            orstProd.Close()
            ORSTINFO.Close()
            orstPBSINFO.Close()
            orstBUSINFO.Close()
            OrstCust.Close()
            rsProdCsgn.Close()
            ODBCust.Close()
            ODB.Close()
            ODBO.Close()
            ' For searches over two characters, the search text is logged to Online.Mdb's
            ' Enquiries table together with the customer code.
            If Len(SrchSQL) > 2 Then
                Dim pos As Integer
                Dim SrchStr As String
                pos = InStr(SrchSQL, "'")
                SrchStr = ""
                If pos > 0 Then
                    ' The text starts after the first apostrophe, takes at most 50 characters, and
                    ' is cut before "*'". For example, "Part like 'ABC*'" yields "ABC". It is then
                    ' limited to 20 characters and logged only if longer than one character.
                    SrchStr = Mid(SrchSQL, pos + 1, 50)
                    pos = InStr(SrchStr, "*'")
                    If pos > 1 Then SrchStr = Mid(SrchStr, 1, pos - 1)
                End If
                SrchStr = Left(SrchStr, 20)
                If Len(SrchStr) > 1 Then
                    ' This database is opened writable, unlike the two above.
                    Dim DBS As DAO.Database = eng.OpenDatabase(DBLocation & "\Online.Mdb", False, False, ";pwd=" & dbPwd)
                    Dim ORST As DAO.Recordset = DBS.OpenRecordset("Select * From Enquiries")
                    AddNewRec(ORST)
                    ORST.Fields("CustCode").Value = CustCode
                    ORST.Fields("PartSearch").Value = SrchStr
                    ' The date is stored as text formatted dd/MMM/yyyy.
                    ORST.Fields("Date").Value = Format(Now.Date, "dd/MMM/yyyy")
                    UpdateRec(ORST)
                    ORST.Close()
                    DBS.Close()
                End If
            End If
            ' The result is returned only after logging succeeds; an exception while logging sends
            ' the caller "!" plus the message instead.
            Return result
        Catch e As Exception
            ' Only the two databases are closed here, and CloseQuietly skips any that are still
            ' Nothing.
            CloseQuietly(ODB) : CloseQuietly(ODBO)
            Return "!" & e.Message
        End Try
    End Function

End Class
