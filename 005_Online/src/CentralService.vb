Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Data
Imports System.Data.SqlClient
Imports DAO
Partial Public Class CentralService
    Inherits System.Web.Services.WebService

#Region "Pricing"
    ''' <summary>
    ''' Searches products with a caller-supplied WHERE clause and returns each match with a price
    ''' for one customer and quantity, packed into one delimited string. It opens VELVATIX.Mdb and
    ''' PBO.Mdb in a folder taken from DBLocation, counts all matches, and fetches up to
    ''' SearchRecords of them ordered by RefPart. It then loads the Info, VELVATIXInfo, customer and
    ''' ProdCsgn records used for pricing and stock. For each product it sends a CustPrce query
    ''' through CalcPrice and then SpecPrice, works out stock and availability, and checks for a
    ''' picture. Fields are joined with "_" and rows with "|", with a header row first; a missing
    ''' customer or any error returns text starting with "!".
    ''' </summary>
    <WebMethod()> _
    Public Function GetProductQtyPriceDX(ByVal SrchSQL As String, ByVal SrchTbl As String, _
                                         ByVal DBLocation As String, ByVal SearchRecords As Integer, _
                                         ByVal CustCode As String, ByVal Qty As Integer) As String
        Dim CS As New DataSet
        Dim Dbs As DBEngine, Db As Database, DbO As Database
        Dbs = New DBEngineClass()
        Dim RetMsg As String
        Dim StrSQL, SQL As String
        Dim SrchCnt As Integer = 0
        Dim Rst As Recordset, RecCnt As Integer
        Dim rsInfo As Recordset, rsCustomer As Recordset, rsVELVATIXInfo As Recordset
        Dim Str0, Str2, SortOrder As String, Data() As String
        Dim DtRow() As String, ImgDir As String
        Dim Pnt As Integer, PriceLvl, CsgnWH As String
        Dim rsCustPrce As Recordset, Price As Double
        Dim CsgnYN As Boolean, rsProdCsgn As Recordset
        Dim CustQd As QueryDef

        RetMsg = ""
        Try
            Dim X As Integer
            ' A location with no backslash is read as dotted form: each "." becomes "\", so
            ' "data.shop" becomes "data\shop", and a value with no dot gets a leading backslash,
            ' so "pbsvb" becomes "\pbsvb".
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then
                    DBLocation = "\" & DBLocation
                End If
                For X = 1 To Len(DBLocation)
                    If Mid(DBLocation, X, 1) = "." Then Mid(DBLocation, X, 1) = "\"
                Next X
            End If
            If DBLocation = "" Then DBLocation = "c:\pbsvb"
            ' Both databases are opened read-only (third argument True), with no connect string.
            Db = Dbs.OpenDatabase(DBLocation & "\VELVATIX.Mdb", , True, "")
            DbO = Dbs.OpenDatabase(DBLocation & "\PBO.Mdb", , True, "")
            ' The count uses the same join and WHERE as the main query, so SrchCnt is the total
            ' number of matches, not just the TOP rows returned.
            Str0 = "Select Count (*) " & _
                    "from ProdSrch, Product, Product inner join ProdSrch on Product.Part=Prodsrch.Part " & _
                    "Where " & SrchSQL
            Rst = Db.OpenRecordset(Str0)
            If Rst.RecordCount > 0 Then
                SrchCnt = Rst.Fields(0).Value
            Else
                SrchCnt = 0
            End If
            ' A SearchRecords of 0 falls back to 10 rows.
            If Val(SearchRecords) = 0 Then
                RecCnt = 10
            Else
                RecCnt = Val(SearchRecords)
            End If
            ' Str gives a positive number a leading space, so Str(10) is " 10", which still reads
            ' as valid SQL after "top".
            StrSQL = "Select top " & Str(RecCnt)
            StrSQL = StrSQL & " Prodsrch.Part, Prodsrch.Refpart,Product.Descr, Price1,Price2,Price3,Price4,Price5,Price6, "
            StrSQL = StrSQL & " PriceLvl, GrpCode, SubGroup,Promo1,Promo2,Promo3,Promo4,Promo5,Promo6, Prostdate,ProFinDate,"
            StrSQL = StrSQL & " OEM, FixPrice,InStkQty, CustOrdQty, BkOrdQty, BarCode, Notes, PrefSupp, CurrCost,LastCost,AveCost "
            StrSQL = StrSQL & " from ProdSrch, Product, Product inner join ProdSrch on Product.Part=Prodsrch.Part  "
            StrSQL = StrSQL & "Where " & SrchSQL
            StrSQL = StrSQL & " Order By RefPart "
            Rst = Db.OpenRecordset(StrSQL)

            rsInfo = Db.OpenRecordset("Select * From Info")
            rsVELVATIXInfo = Db.OpenRecordset("Select * From VELVATIXInfo")
            ' The customer code is bound as a query parameter rather than joined into the SQL
            ' text.
            CustQd = Db.CreateQueryDef("", "PARAMETERS prmCustCode Text (255); Select * from Customer where Custcode = prmCustCode")
            CustQd.Parameters("prmCustCode").Value = CustCode
            rsCustomer = CustQd.OpenRecordset()
            rsProdCsgn = Db.OpenRecordset("ProdCsgn")
            ' The Part index must be set before the Seek below, which matches on part and
            ' warehouse.
            rsProdCsgn.Index = "Part"
            CsgnWH = Trim(rsInfo.Fields("CsgnWH").Value & "")
            CsgnYN = Trim(rsInfo.Fields("CsgnYN").Value)
            ' DAO counts only the rows visited so far, so MoveLast fills in the full RecordCount
            ' before RecCnt is reset from it; MoveFirst then rewinds.
            If Rst.RecordCount > 0 Then
                Rst.MoveLast()
                Rst.MoveFirst()
            End If
            RecCnt = Rst.RecordCount
            ' Every recordset and both databases are closed before the not-found message is
            ' returned.
            If rsCustomer.RecordCount = 0 Then
                Rst.Close()
                rsInfo.Close()
                rsCustomer.Close()
                rsVELVATIXInfo.Close()
                rsProdCsgn.Close()
                Db.Close()
                DbO.Close()
                RetMsg = "!Customer Not Found..."
                Return RetMsg
            End If
            Str2 = ""
            ' Slot 0 holds the header and slots 1 to RecCnt hold one product each.
            ReDim DtRow(RecCnt)
            ReDim Data(22)
            ' Data(0) is never reassigned in the loop, so every product row also starts with the
            ' total match count.
            Data(0) = Trim(Str(SrchCnt))
            Data(1) = "Part"
            Data(2) = "Descr"
            Data(3) = "GrpCode"
            Data(4) = "OEM"
            Data(5) = "RefPart"
            Data(6) = "RefPrice"
            Data(7) = "BarCode"
            Data(8) = "PriceExGst"
            Data(9) = "PriceIncGst"
            Data(10) = "InStkQty"
            Data(11) = "Available"
            Data(12) = "Status"
            Data(13) = "Picture"
            Data(14) = "Notes"
            Data(15) = "RecordCount"
            Data(16) = "AveCost"
            Data(17) = "Price1"
            Data(18) = "Price2"
            Data(19) = "Price3"
            Data(20) = "Price4"
            Data(21) = "Price5"
            Data(22) = "Price6"
            DtRow(0) = String.Join("_", Data)
            Pnt = 0
            If Rst.RecordCount > 0 Then
                Rst.MoveFirst()
                Do While Rst.EOF = False
                    Pnt += 1
                    ' This keeps Pnt inside the bounds of DtRow.
                    If Pnt > RecCnt Then Exit Do
                    Data(1) = fnPad(Rst.Fields("Part").Value & "")
                    Data(2) = fnPad(Rst.Fields("Descr").Value & "")
                    Data(3) = fnPad(Rst.Fields("GrpCode").Value & "")
                    Data(4) = fnPad(Rst.Fields("OEM").Value & "")
                    Data(5) = fnPad(Rst.Fields("RefPart").Value & "")
                    Data(6) = Format(Val(Rst.Fields("Price1").Value & ""), "#####0.00")
                    Data(7) = fnPad(Rst.Fields("BarCode").Value & "")
                    ' The pricing key goes to CustPrce.[Group]: it is the product's PriceLvl when
                    ' Info.PriceLvl is on, otherwise PrefSupp when PriceBySupplier is on,
                    ' otherwise GrpCode.
                    If rsInfo.Fields("PriceLvl").Value = True Then
                        PriceLvl = Trim(Rst.Fields("PriceLvl").Value & "")
                    Else
                        If rsVELVATIXInfo.Fields("PriceBySupplier").Value = True Then
                            PriceLvl = Trim(Rst.Fields("PrefSupp").Value & "")
                        Else
                            PriceLvl = Trim(Rst.Fields("GrpCode").Value & "")
                        End If
                    End If

                    SortOrder = "ASC"
                    ' With a PriceAs code set, rows for both codes are fetched, and the sort
                    ' direction always puts the PriceAs rows first. Customer B100 with PriceAs
                    ' A200 sorts ASC, so A200 comes first; customer A100 with PriceAs B200 sorts
                    ' DESC, so B200 comes first.
                    If Trim(rsCustomer.Fields("PriceAs").Value & "") > "" Then
                        If Trim(rsCustomer.Fields("PriceAs").Value & "") > Trim(rsCustomer.Fields("Custcode").Value & "") Then
                            SortOrder = "DESC"
                        Else
                            SortOrder = "ASC"
                        End If
                        SQL = "SELECT * FROM CustPrce WHERE (CustCode = '" & Trim(rsCustomer.Fields("Custcode").Value & "") & "'"
                        SQL = SQL & " or CustCode = '" & rsCustomer.Fields("PriceAs").Value & "')"
                    Else
                        SQL = "SELECT * FROM CustPrce WHERE CustCode = '" & Trim(rsCustomer.Fields("Custcode").Value & "") & "'"
                    End If
                    ' Single quotes are doubled, and a row matches on either the pricing key or
                    ' the exact part, ordered by group and then quantity break.
                    SQL = SQL & " and ([Group]='" & Replace(PriceLvl, "'", "''") & "' or Part = '" & Replace(Rst.Fields("Part").Value & "", "'", "''") & "')"
                    SQL = SQL & " ORDER BY CustCode " & SortOrder & " , [Group] ASC, QtyPrice ASC"
                    rsCustPrce = Db.OpenRecordset(SQL)

                    ' The price starts from Price1. CalcPrice applies the customer's level first,
                    ' and SpecPrice then works from that result with Qty, so the order of the two
                    ' calls matters.
                    Price = Val(Rst.Fields("Price1").Value & "")
                    Price = CalcPrice(rsCustomer.Fields("PriceLvl").Value & "", Price, rsInfo, Rst, rsCustomer, rsVELVATIXInfo, rsCustPrce)
                    Price = SpecPrice(rsCustomer.Fields("PriceLvl").Value & "", Price, rsInfo, Rst, rsCustomer, rsVELVATIXInfo, rsCustPrce, Qty)
                    rsCustPrce.Close()
                    Data(8) = Format(Price, "#####0.00")
                    Data(9) = Format(Price, "#####0.00")

                    ' Available is stock less customer orders. With consignment on, stock comes
                    ' from the CsgnWH row in ProdCsgn and back orders are also subtracted: 10 in
                    ' stock, 3 ordered and 2 back-ordered gives 5. If no consignment row exists,
                    ' both figures are 0.
                    Data(10) = Val(Rst.Fields("InStkQty").Value & "")
                    Data(11) = Val(Rst.Fields("InStkQty").Value & "") - Val(Rst.Fields("CustOrdQty").Value & "")
                    If CsgnYN And CsgnWH > "" Then
                        rsProdCsgn.Seek("=", Rst.Fields("Part").Value & "", CsgnWH)
                        If rsProdCsgn.NoMatch = False Then
                            Data(10) = Format(Val(rsProdCsgn.Fields("Instkqty").Value & ""), "#####0")
                            Data(11) = Format(Val(rsProdCsgn.Fields("Instkqty").Value & "") - _
                                    Val(Rst.Fields("CustOrdQty").Value & "") - _
                                    Val(Rst.Fields("BkOrdQty").Value & ""), "#####0")
                        Else
                            Data(10) = 0
                            Data(11) = 0
                        End If
                    End If

                    ' The status is "Y" only when at least one unit is available.
                    If Val(Data(11)) < 1 Then
                        Data(12) = "N"
                    Else
                        Data(12) = "Y"
                    End If
                    ' The picture flag is "Y" when pics\<Part>.jpg exists under the application
                    ' folder; Dir returns an empty string when it does not.
                    ImgDir = System.AppDomain.CurrentDomain.BaseDirectory & "pics\"
                    If Dir(ImgDir & Trim(Rst.Fields("Part").Value) & ".jpg") > "" Then
                        Data(13) = "Y"
                    Else
                        Data(13) = "N"
                    End If
                    Data(14) = Rst.Fields("Notes").Value & ""
                    ' Unlike the trimmed Data(0), Str puts a leading space before this count.
                    Data(15) = Str(Trim(SrchCnt))
                    Data(16) = Format(Val(Rst.Fields("AveCost").Value & ""), "#####0.00")

                    Data(17) = Format(Val(Rst.Fields("Price1").Value & ""), "#####0.00")
                    Data(18) = Format(Val(Rst.Fields("Price2").Value & ""), "#####0.00")
                    Data(19) = Format(Val(Rst.Fields("Price3").Value & ""), "#####0.00")
                    Data(20) = Format(Val(Rst.Fields("Price4").Value & ""), "#####0.00")
                    Data(21) = Format(Val(Rst.Fields("Price5").Value & ""), "#####0.00")
                    Data(22) = Format(Val(Rst.Fields("Price6").Value & ""), "#####0.00")

                    DtRow(Pnt) = String.Join("_", Data)
                    Rst.MoveNext()
                Loop
            End If
            ' RecCnt equals the real row count, so every slot is filled; when nothing matches, the
            ' result is the header row alone.
            Str2 = String.Join("|", DtRow)
            Rst.Close()
            Db.Close()
            DbO.Close()
            RetMsg = Str2
            Return RetMsg
        Catch ex As Exception
            ' Errors get the same "!" prefix as the customer-not-found message, so callers can
            ' tell them from data.
            CloseQuietly(Db)
            CloseQuietly(DbO)
            RetMsg = "!" & ex.Message
            Return RetMsg
        End Try
    End Function

#End Region
End Class
