Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.XPath
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Web.UI
Imports System.Security.Cryptography
Imports System.Net.Mail
Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports.Engine


Partial Public Class Online
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Builds the same "~_"/"~|" page format as GetProductPriceDX, with some differences. It always
    ''' uses the ProdSrch join, sorted by RefPart, and passes Qty to SpecPrice. It has no
    ''' supplier-order-date column and does not log enquiries.
    ''' </summary>
    <WebMethod()> _
    Public Function GetProductQtyPriceDX(ByVal SrchSQL As String, ByVal WHArea As String, ByVal DBLocation As String, ByVal SearchRecords As Integer, ByVal CustCode As String, ByVal Qty As Integer) As String
        Dim dbPBO As DAO.Database, dbVELVATIX As DAO.Database, objProd As DAO.Recordset, ds As New DataSet, DBS As New DAO.DBEngine
        Dim rsProdCsgn As DAO.Recordset, objINFO As DAO.Recordset, objPBSINFO As DAO.Recordset, objCust As DAO.Recordset, objcustprice As DAO.Recordset
        Dim ToCSgnWH As String = "", sQl As String, Csgnyn As Boolean, ProdCntRec As Integer
        Dim ProdRecordCount As Integer, MyRecord As Integer, TotalProdRec As Integer, SortGroup As String
        Dim myrow_all As String(), MySearchRecordset As String, custPriceCount As Integer, custPrice As Double, strpath As String, MyGrpCode As String
        Try
            ' Location handling matches GetProductPriceDX: "./" paths are resolved against the
            ' base directory, dotted names become folders, and an empty location defaults to
            ' c:\pbsvb.
            If Left(DBLocation, 2) = "./" Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory + Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then
                    DBLocation = "\" + DBLocation
                End If
                For i As Integer = 1 To Len(DBLocation)
                    If Mid(DBLocation, i, 1) = "." Then
                        Mid(DBLocation, i, 1) = "\"
                    End If
                Next
            End If
            If DBLocation = "" Then
                DBLocation = "c:\pbsvb"
            End If

            ' Both databases are opened shared and read-only; only dbVELVATIX is queried.
            dbVELVATIX = DBS.OpenDatabase(DBLocation + "\VELVATIX.Mdb", False, True, ";pwd=" + dbPwd)
            dbPBO = DBS.OpenDatabase(DBLocation + "\PBO.Mdb", False, True, ";pwd=" + dbPwd)


            ' The count query returns one row, so TotalProdRec is the full match count, separate
            ' from the "top" limit below.
            sQl = "Select Count (*) from ProdSrch, Product, Product inner join ProdSrch on Product.Part=Prodsrch.Part Where " + SrchSQL
            objProd = dbVELVATIX.OpenRecordset(sQl)
            If objProd.RecordCount > 0 Then
                TotalProdRec = objProd.Fields(0).Value
            Else
                TotalProdRec = 0
            End If
            If Val(SearchRecords) = 0 Then
                ProdRecordCount = 10
            Else
                ' Val returns a Double, which is implicitly converted to the Integer row limit.
                ProdRecordCount = Val(SearchRecords)
            End If

            sQl = "Select top " + Str(ProdRecordCount)
            sQl = sQl + " Prodsrch.Part, Prodsrch.Refpart,Product.Descr, Price1,Price2,Price3,Price4,Price5,Price6, "
            sQl = sQl + " PriceLvl, GrpCode, SubGroup,Promo1,Promo2,Promo3,Promo4,Promo5,Promo6, Prostdate,ProFinDate,"
            sQl = sQl + " OEM, FixPrice,InStkQty, CustOrdQty, BkOrdQty, BarCode, Notes, PrefSupp, CurrCost,LastCost,AveCost,TaxCode,SuppOrdDate, "
            sQl = sQl + "  markup,pricelvl from ProdSrch, Product, Product inner join ProdSrch on Product.Part=Prodsrch.Part  "
            sQl = sQl + "Where " + SrchSQL
            ' Rows are ordered by RefPart here, not by Part.
            sQl = sQl + " Order By RefPart "

            objProd = dbVELVATIX.OpenRecordset(sQl)
            objINFO = dbVELVATIX.OpenRecordset("Select * From Info")
            objPBSINFO = dbVELVATIX.OpenRecordset("Select * From VELVATIXInfo")
            objCust = dbVELVATIX.OpenRecordset("Select * from Customer where Custcode = '" + Replace(CustCode, "'", "''") + "'")
            rsProdCsgn = dbVELVATIX.OpenRecordset("ProdCsgn")
            rsProdCsgn.Index = "Part"
            ' The bang syntax reads a field of the current, first row; a WHArea longer than one
            ' character overrides this warehouse.
            ToCSgnWH = Trim(objINFO!CsgnWH & "")
            If Len(Trim(WHArea)) > 1 Then
                ToCSgnWH = WHArea
            End If
            ' The trimmed text is implicitly converted to Boolean; a null value throws and ends in
            ' the Catch.
            Csgnyn = Trim(objINFO!CsgnYN)
            ' Visiting the last row makes RecordCount complete before the output array is sized
            ' from it.
            If objProd.RecordCount > 0 Then
                objProd.MoveLast()
                objProd.MoveFirst()
            End If
            ProdCntRec = objProd.RecordCount
            ' When the customer code matches no row, everything opened so far is closed and the
            ' "!" error text is returned.
            If objCust.RecordCount = 0 Then
                objProd.Close() : objINFO.Close() : objCust.Close() : objPBSINFO.Close() : rsProdCsgn.Close()
                dbVELVATIX.Close() : dbPBO.Close()
                GetProductQtyPriceDX = "!Customer Not Found..."
                Exit Function
            End If

            MySearchRecordset = ""
            ' Slot 0 holds the header and slots 1..ProdCntRec hold products; unfilled slots join
            ' as empty entries.
            ReDim myrow_all(ProdCntRec)
            ' Slots 0..24 exist and slot 24 is never set, so each line ends with an empty field.
            ' myCols(0) keeps the total count in every row.
            Dim myCols(24) As String
            myCols(0) = Trim(Str(TotalProdRec))
            myCols(1) = "Part"
            myCols(2) = "Descr"
            myCols(3) = "GrpCode"
            myCols(4) = "OEM"
            myCols(5) = "RefPart"
            myCols(6) = "RefPrice"
            myCols(7) = "BarCode"
            myCols(8) = "PriceExGst"
            myCols(9) = "PriceIncGst"
            myCols(10) = "InStkQty"
            myCols(11) = "Available"
            myCols(12) = "Status"
            myCols(13) = "Picture"
            myCols(14) = "Notes"
            myCols(15) = "RecordCount"
            myCols(16) = "AveCost"
            myCols(17) = "Price1"
            myCols(18) = "Price2"
            myCols(19) = "Price3"
            myCols(20) = "Price4"
            myCols(21) = "Price5"
            myCols(22) = "Price6"
            myCols(23) = "Disc"
            myrow_all(0) = String.Join("~_", myCols)

            ' The order puts the PriceAs customer's rows first: "C20" above own code "B10" gives
            ' DESC, and a lower PriceAs gives ASC.
            SortGroup = "ASC"
            If Trim((objCust!PriceAs & "")) > "" Then
                If Trim((objCust!PriceAs & "")) > Trim((objCust!Custcode & "")) Then
                    SortGroup = "DESC"
                Else
                    SortGroup = "ASC"
                End If
                ' Here both codes have their quotes doubled before being placed in the SQL.
                sQl = "SELECT * FROM CustPrce WHERE (CustCode = '" + Replace(Trim((objCust!Custcode & "")), "'", "''") + "'"
                sQl = sQl & " or CustCode = '" & Replace(objCust!PriceAs & "", "'", "''") & "')"
            Else
                sQl = "SELECT * FROM CustPrce WHERE CustCode = '" + Replace(Trim((objCust!Custcode & "")), "'", "''") + "'"
            End If
            sQl = sQl & " ORDER BY CustCode " & SortGroup & " , [Group] ASC, QtyPrice ASC"
            objcustprice = dbVELVATIX.OpenRecordset(sQl)

            ' Moving to the last row makes the price-row count complete; the recordset stays on
            ' that row when passed on.
            If Not objcustprice.EOF Then objcustprice.MoveLast()
            custPriceCount = objcustprice.RecordCount

            MyRecord = 0
            If objProd.RecordCount > 0 Then
                objProd.MoveFirst()
                Do While Not objProd.EOF
                    MyRecord = MyRecord + 1
                    If MyRecord > ProdRecordCount Then
                        Exit Do
                    End If
                    myCols(1) = fnPad(objProd!Part & "")
                    myCols(2) = fnPad(objProd!Descr & "")
                    myCols(3) = fnPad(objProd!GrpCode & "")
                    myCols(4) = fnPad(objProd!OEM & "")
                    myCols(5) = fnPad(objProd!RefPart & "")
                    myCols(6) = Format(Val(objProd!Price1 & ""), "#####0.00")
                    myCols(7) = fnPad(objProd!BarCode & "")
                    ' Above 20 price rows, the set is reopened for each product, limited to this
                    ' product's pricing key or its Part; the count is not refreshed.
                    If custPriceCount > 20 Then
                        objcustprice.Close()
                        If objINFO!PriceLvl = True Then
                            MyGrpCode = Trim(objProd!PriceLvl & "")
                        Else
                            If objPBSINFO!PriceBySupplier = True Then
                                MyGrpCode = Trim(objProd!PrefSupp & "")
                            Else
                                MyGrpCode = Trim(objProd!GrpCode & "")
                            End If
                        End If
                        SortGroup = "ASC"
                        If Trim((objCust!PriceAs & "")) > "" Then
                            If Trim((objCust!PriceAs & "")) > Trim((objCust!Custcode & "")) Then
                                SortGroup = "DESC"
                            Else
                                SortGroup = "ASC"
                            End If
                            sQl = "SELECT * FROM CustPrce WHERE (CustCode = '" + Replace(Trim((objCust!Custcode & "")), "'", "''") + "'"
                            sQl = sQl & " or CustCode = '" & Replace(objCust!PriceAs & "", "'", "''") & "')"
                        Else
                            sQl = "SELECT * FROM CustPrce WHERE CustCode = '" + Replace(Trim((objCust!Custcode & "")), "'", "''") + "'"
                        End If
                        sQl = sQl & " and ([Group]='" & Replace(MyGrpCode, "'", "''") & "' or Part = '" & Replace(objProd!Part & "", "'", "''") & "')"
                        sQl = sQl & " ORDER BY CustCode " & SortGroup & " , [Group] ASC, QtyPrice ASC"
                        objcustprice = dbVELVATIX.OpenRecordset(sQl)
                    End If
                    ' CustomerDisc and CRefPrice are shared members, reset for each product and
                    ' read after the pricing calls.
                    CustomerDisc = ""
                    CRefPrice = Val(objProd!Price1 & "")
                    custPrice = Val(objProd!Price1 & "")
                    ' The price is passed as a Double, and the requested Qty goes to SpecPrice.
                    custPrice = CalcPrice(objCust!pricelvl & "", custPrice, objINFO, objProd, objCust, objPBSINFO, objcustprice)
                    custPrice = SpecPrice(objCust!pricelvl & "", custPrice, objINFO, objProd, objCust, objPBSINFO, objcustprice, Qty)
                    ' The rebate is applied first, then the markup. For example, 50.00 with Rebate
                    ' 10 and Markup 20 gives 45.00, then 54.00.
                    If Val(objCust!Rebate & "") <> 0 And Trim(objProd!pricelvl & "") <> "N" Then
                        custPrice = custPrice * (100 - Val(objCust!Rebate & "")) / 100
                        custPrice = Rounding(custPrice, 0.01)
                    End If
                    If Val(objProd!Markup & "") <> 0 And (Trim(objProd!pricelvl & "") = "N" Or Trim(objProd!pricelvl & "") = "Y") Then
                        custPrice = custPrice * (100 + Val(objProd!Markup & "")) / 100
                        custPrice = Rounding(custPrice, 0.01)
                    End If
                    If CRefPrice < custPrice Then CRefPrice = custPrice
                    If CRefPrice > 0 Then
                        myCols(6) = Format(CRefPrice, "#####0.00")
                    End If

                    myCols(8) = Format(custPrice, "#####0.00")
                    myCols(9) = Format(custPrice, "#####0.00")
                    ' The Double results are implicitly converted to text: stock 10, customer
                    ' orders 3 and back orders 2 give "10" and "5".
                    myCols(10) = Val(objProd!InstkQty & "")
                    myCols(11) = Val(objProd!InstkQty & "") - Val(objProd!CustOrdQty & "") - Val(objProd!BkOrdQty & "")
                    ' A specific consignment warehouse replaces the stock figures with its
                    ' ProdCsgn row, or with 0 when no row matches.
                    If Csgnyn And ToCSgnWH > "" And UCase(ToCSgnWH) <> "ALL" Then
                        rsProdCsgn.Seek("=", objProd!Part & "", ToCSgnWH)
                        If rsProdCsgn.NoMatch = False Then
                            myCols(10) = Format(Val(rsProdCsgn!Instkqty & ""), "#####0")
                            myCols(11) = Format(Val(rsProdCsgn!Instkqty & "") - Val(objProd!CustOrdQty & "") - Val(objProd!BkOrdQty & ""), "#####0")
                        Else
                            myCols(10) = 0
                            myCols(11) = 0
                        End If
                    End If
                    If Val(myCols(11)) < 1 Then
                        myCols(12) = "N"
                    Else
                        myCols(12) = "Y"
                    End If
                    strpath = AppDomain.CurrentDomain.BaseDirectory + "pics\"
                    ' Trim of a null Part would throw; otherwise "Y" means pics\<Part>.jpg exists.
                    If Dir(strpath & Trim(objProd!Part) & ".jpg") > "" Then
                        myCols(13) = "Y"
                    Else
                        myCols(13) = "N"
                    End If
                    myCols(14) = objProd!Notes & ""
                    ' This yields the count text with a leading space, such as " 125".
                    myCols(15) = Str(Trim(TotalProdRec))
                    myCols(16) = Format(Val(objProd!AveCost & ""), "#####0.00")
                    myCols(17) = Format(Val(objProd!Price1 & ""), "#####0.00")
                    myCols(18) = Format(Val(objProd!Price2 & ""), "#####0.00")
                    myCols(19) = Format(Val(objProd!Price3 & ""), "#####0.00")
                    myCols(20) = Format(Val(objProd!Price4 & ""), "#####0.00")
                    myCols(21) = Format(Val(objProd!Price5 & ""), "#####0.00")
                    myCols(22) = Format(Val(objProd!Price6 & ""), "#####0.00")
                    myCols(23) = CustomerDisc
                    myrow_all(MyRecord) = String.Join("~_", myCols)

                    objProd.MoveNext()
                Loop
            End If
            MySearchRecordset = String.Join("~|", myrow_all)

            ' On success, every recordset and database is closed before the result is returned.
            objINFO.Close() : objPBSINFO.Close() : objCust.Close() : rsProdCsgn.Close()
            objcustprice.Close() : objProd.Close() : dbVELVATIX.Close() : dbPBO.Close()

            GetProductQtyPriceDX = MySearchRecordset

        Catch ex As Exception
            ' The error text is set first, then everything is closed quietly. Locals never
            ' assigned are still Nothing and are skipped, and close calls on already-closed
            ' objects have their exceptions swallowed.
            GetProductQtyPriceDX = "!" + ex.Message
            CloseQuietly(objINFO) : CloseQuietly(objPBSINFO) : CloseQuietly(objCust) : CloseQuietly(rsProdCsgn)
            CloseQuietly(objcustprice) : CloseQuietly(objProd) : CloseQuietly(dbVELVATIX) : CloseQuietly(dbPBO)
        End Try
    End Function
    ''' <summary>
    ''' Wraps the text in double quotes and adds a colon: f("Part") gives "Part":.
    ''' </summary>
    Private Function f(ByVal s As String) As String
        Return ControlChars.Quote & s & ControlChars.Quote & ":"
    End Function
    ''' <summary>
    ''' Wraps the text in double quotes: v("A1") gives "A1".
    ''' </summary>
    Private Function v(ByVal s As String) As String
        Return ControlChars.Quote & s & ControlChars.Quote
    End Function
    ''' <summary>
    ''' Trims the value and turns an empty result into a single space, so a blank field is never
    ''' zero-length: "  AB " gives "AB", and "" gives " ".
    ''' </summary>
    Private Function fnPad(ByVal fld As String) As String
        If IsDBNull(fld) Then
            fld = ""
        End If
        fnPad = Trim(fld)
        If fnPad = "" Then
            fnPad = " "
        End If
    End Function
    ''' <summary>
    ''' Closes a recordset, ignoring Nothing and discarding any exception, so clean-up in a Catch
    ''' cannot throw again.
    ''' </summary>
    Private Sub CloseQuietly(ByVal rs As DAO.Recordset)
        If rs Is Nothing Then Exit Sub
        Try
            rs.Close()
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Does the same for a database object.
    ''' </summary>
    Private Sub CloseQuietly(ByVal db As DAO.Database)
        If db Is Nothing Then Exit Sub
        Try
            db.Close()
        Catch
        End Try
    End Sub

End Class
