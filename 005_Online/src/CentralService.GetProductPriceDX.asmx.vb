Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System
Imports System.Web
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Web.Mail
Imports System.Math
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Misc
Imports WebIntegrationMarket


Partial Public Class CentralService
    Inherits System.Web.Services.WebService
   
    ''' <summary>
    ''' Prices up to SearchRecords products matching SrchSQL for customer CustCode and returns
    ''' delimited text. The output is a header line of 23 fields, then one line per product, with
    ''' fields joined by "_" and lines by "|". When consignment is enabled in Info, stock comes from
    ''' the consignment warehouse. Each line also carries the six raw price levels, and the search
    ''' word is logged to Online.Mdb. Failures return "!" plus the message, and an unknown customer
    ''' returns "!Customer Not Found...".
    ''' </summary>
    <WebMethod()> Public Function GetProductPriceDX(ByVal SrchSQL As String, ByVal SrchTbl As String, ByVal DBLocation As String, ByVal SearchRecords As Integer, ByVal CustCode As String) As String
        Dim dsProduct As DataSet = New DataSet
        Dim objWorkSpace As DAO.DBEngine = New DAO.DBEngineClass
        ' These hold the consignment settings from the first Info row. When CsgnYN is true and
        ' CsgnWH is not blank, stock comes from ProdCsgn for that warehouse.
        Dim CsgnWH As String = ""
        Dim CsgnYN As Boolean
        ' Each database stays Nothing until opened, so the Catch block closes only what was
        ' actually opened.
        Dim dbVELVATIX As DAO.Database = Nothing
        Dim dbPBO As DAO.Database = Nothing
        Try
            ' Dotted locations become paths: "shop1" gives "\shop1", "c:.pbsvb.shop1" gives
            ' "c:\pbsvb\shop1", and an empty location falls back to c:\pbsvb.
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then
                    DBLocation = "\" & DBLocation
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
            dbVELVATIX = objWorkSpace.OpenDatabase(DBLocation & "\VELVATIX.Mdb", , True)
            dbPBO = objWorkSpace.OpenDatabase(DBLocation & "\PBO.Mdb", , True)
            Dim QRY As String
            QRY = "Select Count (*) from ProdSrch, Product, Product inner join ProdSrch on Product.Part=Prodsrch.Part Where " & SrchSQL
            ' The count query returns one row whose first field is the total number of matches.
            ' That total goes into the first field of every line; it does not limit the rows.
            Dim tblRS As DAO.Recordset = dbVELVATIX.OpenRecordset(QRY)
            Dim RecCount As Integer
            If tblRS.RecordCount > 0 Then
                RecCount = tblRS.Fields(0).Value
            Else
                RecCount = 0
            End If
            Dim Max As Integer
            ' A SearchRecords of 0 sets the limit to 10 rows; Str below adds a leading space to
            ' the number in the TOP clause.
            If Val(SearchRecords) = 0 Then
                Max = 10
            Else
                Max = Val(SearchRecords)
            End If
            QRY = "Select top " & Str(Max)
            QRY = QRY & " Prodsrch.Part, Prodsrch.Refpart,Product.Descr, Price1,Price2,Price3,Price4,Price5,Price6, "
            QRY = QRY & " PriceLvl, GrpCode, SubGroup,Promo1,Promo2,Promo3,Promo4,Promo5,Promo6, Prostdate,ProFinDate,"
            QRY = QRY & " OEM, FixPrice,InStkQty, CustOrdQty,BkOrdQty,BarCode, Notes, PrefSupp, CurrCost,LastCost,AveCost "
            QRY = QRY & " from ProdSrch, Product, Product inner join ProdSrch on Product.Part=Prodsrch.Part  "
            QRY = QRY + "Where " & SrchSQL
            QRY = QRY & " Order By RefPart "
            tblRS = dbVELVATIX.OpenRecordset(QRY)
            Dim rsVELVATIX As DAO.Recordset = dbVELVATIX.OpenRecordset("Select * From Info")
            Dim rsVELVATIXInfo As DAO.Recordset = dbVELVATIX.OpenRecordset("Select * From VELVATIXInfo")
            Dim rsCust As DAO.Recordset = dbVELVATIX.OpenRecordset("Select * from Customer where Custcode = '" & Replace(CustCode, "'", "''") & "'")
            ' Opening ProdCsgn by table name makes it a table-type recordset, so Seek can use its
            ' Part index with the part and the warehouse.
            Dim rsCsgn As DAO.Recordset = dbVELVATIX.OpenRecordset("ProdCsgn")
            rsCsgn.Index = "Part"
            CsgnWH = Trim(rsVELVATIX!CsgnWH & "")
            ' The CsgnYN value passes through Trim and is converted back to Boolean on assignment.
            CsgnYN = Trim(rsVELVATIX!CsgnYN)
            If tblRS.RecordCount > 0 Then
                ' Moving last and then first makes RecordCount the full number of rows fetched,
                ' and that number sizes RetVal.
                tblRS.MoveLast()
                tblRS.MoveFirst()
            End If
            Dim Y As Integer
            Y = tblRS.RecordCount
            If rsCust.RecordCount = 0 Then
                tblRS.Close()
                rsVELVATIX.Close()
                rsCust.Close()
                rsVELVATIXInfo.Close()
                rsCsgn.Close()
                dbVELVATIX.Close()
                dbPBO.Close()
                GetProductPriceDX = "!Customer Not Found..."
                Exit Function
            End If
            Dim Testline As String = ""
            Dim RetVal() As String
            ' RetVal holds Y+1 lines: slot 0 for the header and slots 1 to Y for products. TOP
            ' keeps Y no larger than Max, so Cnt never passes Y, and with no rows only the header
            ' remains.
            ReDim RetVal(Y)
            ' Line is one reusable 23-field buffer. Line(0) is set only once, so every product
            ' line also starts with the total match count.
            Dim Line(22) As String
            Line(0) = Trim(Str(RecCount))
            Line(1) = "Part"
            Line(2) = "Descr"
            Line(3) = "GrpCode"
            Line(4) = "OEM"
            Line(5) = "RefPart"
            Line(6) = "RefPrice"
            Line(7) = "BarCode"
            Line(8) = "PriceExGst"
            Line(9) = "PriceIncGst"
            Line(10) = "InStkQty"
            Line(11) = "Available"
            Line(12) = "Status"
            Line(13) = "Picture"
            Line(14) = "Notes"
            Line(15) = "RecordCount"
            Line(16) = "AveCost"
            Line(17) = "Price1"
            Line(18) = "Price2"
            Line(19) = "Price3"
            Line(20) = "Price4"
            Line(21) = "Price5"
            Line(22) = "Price6"
            ' This builds the header line, for example "37_Part_Descr_..._Price6" for 37 matches.
            RetVal(0) = Join(Line, "_")
            Dim Cnt As Integer = 0
            If tblRS.RecordCount > 0 Then
                tblRS.MoveFirst()
                While Not tblRS.EOF
                    Cnt = Cnt + 1
                    If Cnt > Max Then
                        Exit While
                    End If
                    Line(1) = fnPad(tblRS!Part & "")
                    Line(2) = fnPad(tblRS!Descr & "")
                    Line(3) = fnPad(tblRS!GrpCode & "")
                    Line(4) = fnPad(tblRS!OEM & "")
                    Line(5) = fnPad(tblRS!RefPart & "")
                    Line(6) = Format(Val(tblRS!Price1 & ""), "#####0.00")
                    Line(7) = fnPad(tblRS!BarCode & "")
                    Dim CustCat As String

                    ' The CustPrce group key comes from PriceLvl when Info.PriceLvl is on,
                    ' otherwise from PrefSupp when pricing by supplier, and otherwise from
                    ' GrpCode.
                    If rsVELVATIX.Fields("PriceLvl").Value = True Then
                        CustCat = Trim(tblRS!PriceLvl & "")
                    ElseIf rsVELVATIXInfo!PriceBySupplier = True Then
                        CustCat = Trim(tblRS!PrefSupp & "")
                    Else
                        CustCat = Trim(tblRS!GrpCode & "")
                    End If
                    Dim BuildCusFind_AscDesc As String = "ASC"
                    ' The sort puts the PriceAs customer's rows ahead of the customer's own: C100
                    ' pricing as C200 sorts DESC, and C200 pricing as C100 sorts ASC.
                    If Trim(rsCust!PriceAs & "") > "" Then
                        If Trim(rsCust!PriceAs & "") > Trim(rsCust!Custcode & "") Then
                            BuildCusFind_AscDesc = "DESC"
                        Else
                            BuildCusFind_AscDesc = "ASC"
                        End If
                        QRY = "SELECT * FROM CustPrce WHERE (CustCode = '" & Replace(Trim(rsCust!Custcode & ""), "'", "''") & "'"
                        QRY = QRY & " or CustCode = '" & Replace(rsCust!PriceAs & "", "'", "''") & "')"
                    Else
                        QRY = "SELECT * FROM CustPrce WHERE CustCode = '" & Replace(Trim(rsCust!Custcode & ""), "'", "''") & "'"
                    End If
                    ' Price rows match either the price key or this exact part, sorted by
                    ' customer, then group, then ascending quantity break.
                    QRY = QRY & " and ([Group]='" & Replace(CustCat, "'", "''") & "' or Part = '" & Replace(tblRS!Part & "", "'", "''") & "')"
                    QRY = QRY & " ORDER BY CustCode " & BuildCusFind_AscDesc & " , [Group] ASC, QtyPrice ASC"

                    Dim rsPriceBreaks As DAO.Recordset = dbVELVATIX.OpenRecordset(QRY)

                    ' The price starts at Price1; CalcPrice and then SpecPrice each refine the
                    ' previous result using the price rows just opened.
                    Dim aPrice As Double = Val(tblRS.Fields("Price1").Value & "")
                    aPrice = CalcPrice(rsCust!PriceLvl & "", aPrice, rsVELVATIX, tblRS, rsCust, rsVELVATIXInfo, rsPriceBreaks)
                    aPrice = SpecPrice(rsCust!PriceLvl & "", aPrice, rsVELVATIX, tblRS, rsCust, rsVELVATIXInfo, rsPriceBreaks, 0)
                    Line(8) = Format(aPrice, "#####0.00")
                    Line(9) = Format(aPrice, "#####0.00")
                    Line(10) = Val(tblRS!InStkQty & "")
                    ' Without consignment, available stock is stock less customer orders.
                    Line(11) = Val(tblRS!InStkQty & "") - Val(tblRS!CustOrdQty & "")

                    ' With consignment on, stock comes from the ProdCsgn row for this part and
                    ' warehouse, and available stock also subtracts back orders. For example, 20
                    ' held, 6 on customer order and 4 back ordered give 10. When no row is found,
                    ' both values are 0, so Status becomes "N".
                    If CsgnYN And CsgnWH > "" Then   ' Only look for available qty if it is turned on in the Info table
                        rsCsgn.Seek("=", tblRS!Part & "", CsgnWH)
                        If Not rsCsgn.NoMatch Then
                            Line(10) = Format(Val(rsCsgn!Instkqty & ""), "#####0")
                            Line(11) = Format(Val(rsCsgn!Instkqty & "") - Val(tblRS!CustOrdQty & "") - Val(tblRS!BkOrdQty & ""), "#####0")
                        Else
                            Line(10) = 0
                            Line(11) = 0
                        End If
                    End If
                    ' Status is "N" when fewer than one unit is available.
                    If Val(Line(11)) < 1 Then
                        Line(12) = "N"
                    Else
                        Line(12) = "Y"
                    End If

                    Dim picfile As String = System.AppDomain.CurrentDomain.BaseDirectory & "pics\"
                    ' Picture is "Y" when pics\<Part>.jpg exists under the application folder.
                    If Dir(picfile & Trim(tblRS!Part) & ".jpg") > "" Then
                        Line(13) = "Y"
                    Else
                        Line(13) = "N"
                    End If
                    Line(14) = tblRS!Notes & ""
                    Line(15) = Str(Trim(RecCount))
                    Line(16) = Format(Val(tblRS!AveCost & ""), "#####0.00")

                    ' All six price levels are appended as two-decimal figures, which the DataSet
                    ' method does not return.
                    Line(17) = Format(Val(tblRS!Price1 & ""), "#####0.00")
                    Line(18) = Format(Val(tblRS!Price2 & ""), "#####0.00")
                    Line(19) = Format(Val(tblRS!Price3 & ""), "#####0.00")
                    Line(20) = Format(Val(tblRS!Price4 & ""), "#####0.00")
                    Line(21) = Format(Val(tblRS!Price5 & ""), "#####0.00")
                    Line(22) = Format(Val(tblRS!Price6 & ""), "#####0.00")


                    ' This stores line Cnt of the output; the buffer is overwritten on the next
                    ' pass after being joined here.
                    RetVal(Cnt) = Join(Line, "_")
                    tblRS.MoveNext()
                End While
            Else
            End If
            ' The lines are joined with "|", giving header|product1|product2 and so on.
            Testline = Join(RetVal, "|")
            tblRS.Close()
            dbVELVATIX.Close()
            dbPBO.Close()
            ' The enquiry is logged only when SrchSQL is longer than two characters.
            If Len(SrchSQL) > 2 Then
                Dim dbOnline As DAO.Database = objWorkSpace.OpenDatabase(DBLocation & "\Online.Mdb", , False)
                Dim rsEnquiry As DAO.Recordset = dbOnline.OpenRecordset("Select * From Enquiries")
                AddNewRec(rsEnquiry)
                Dim iCount As Integer
                ' The search word is the text after the first quote, cut before "*'" and limited
                ' to 20 characters, so 'BOLT*' gives "BOLT".
                iCount = InStr(SrchSQL, "'")
                Dim SrchWrd As String = ""
                If iCount > 0 Then
                    SrchWrd = Mid(SrchSQL, iCount + 1, 50)
                    iCount = InStr(SrchWrd, "*'")
                    If iCount > 1 Then
                        SrchWrd = Mid(SrchWrd, 1, iCount - 1)
                    End If
                End If
                SrchWrd = Left(SrchWrd, 20)
                ' The fields are set between AddNewRec and UpdateRec, and the date is stored as
                ' dd/MMM/yyyy text.
                rsEnquiry!CustCode = CustCode
                rsEnquiry!PartSearch = SrchWrd
                rsEnquiry!Date = Format(Now.Date, "dd/MMM/yyyy")
                UpdateRec(rsEnquiry)
                rsEnquiry.Close()
                dbOnline.Close()
            End If
            GetProductPriceDX = Testline
        Catch ex As Exception
            CloseQuietly(dbVELVATIX)
            CloseQuietly(dbPBO)
            ' Errors return "!" followed by the full exception message.
            GetProductPriceDX = "!" & ex.Message
        End Try
    End Function

End Class
