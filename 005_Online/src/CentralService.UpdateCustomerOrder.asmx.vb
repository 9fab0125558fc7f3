Option Strict Off
Option Explicit On
Imports System.Web.Services
Imports DAO

Partial Public Class CentralService
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Saves one online customer order of type "CO": a header row keyed "CO" plus the slip number,
    ''' one stock-transaction row per line of dx, and, unless Status is "open", a copy of each line
    ''' in the Orders table. Writes from the first edit onward sit between BeginTrans and
    ''' CommitTrans on the same engine. It returns the slip number on success, "Error - ..." text
    ''' when a lookup fails, or "!" plus the message when an exception is caught.
    ''' </summary>
    <WebMethod()> _
    Public Function UpdateCustomerOrder(ByVal dx As String, ByVal PackSlip As String, ByVal CustCode As String, ByVal OrderNumber As String, ByVal User As String, ByVal Message As String, ByVal Courier As String, ByVal Status As String, ByVal DBLocation As String) As String
        ' Err turns -1 only after BeginTrans, so the Catch rolls back only when a transaction is
        ' open.
        Dim Err As Integer
        Dim DB As New DAO.DBEngine
        Err = 0
        Try

            Dim int1, barPos, Count As Integer
            Dim Freight As Double
            Dim taxRateG As Single
            Dim CPartNum As String
            Dim TotalAmount, TotalSalesTax, TotalNett, TotalProfit As Double
            Dim TaxrateN As Single
            Dim DataRows, DataRow As String()

            ' Positions of fields inside each underscore-separated line of dx. For example,
            ' DataRow(5) is the ordered quantity and DataRow(11) is the stock-transaction UID,
            ' which is 0 for a new line.
            Const date_Renamed As Integer = 0
            Const Part1 As Integer = 1
            Const AltPart1 As Integer = 2
            Const Desc1 As Integer = 3
            Const Com As Integer = 4
            Const Ord As Integer = 5
            Const Supp1 As Integer = 6
            Const RefPrice1 As Integer = 7
            Const Nett As Integer = 8
            Const Price1 As Integer = 9
            Const PriceEx As Integer = 10
            Const PackSlipID As Integer = 11
            Const tax As Integer = 12
            Const Source1 As Integer = 13
            Const PriceUnit1 As Integer = 14

            ' PS holds the packing slip number used for the header ID, every written line, the
            ' Orders copies and the return value.
            Dim PS As Long
            Dim dbVelvatix As Database
            Dim DueDate As Object
            Dim dbOnline As Database
            Dim rsInfo, rsProduct, rsVELVATIXInfo, rsCust, rsOrders As Recordset
            Dim Cte As String

            Dim gstIncPrice As Int16
            Dim rsCustGrph As Recordset
            Dim rsProdGrph As Recordset
            Dim dbPbo As Database
            Dim rsVelvatixTrans, rsStkTrans As Recordset
            Dim istrm As Integer
            Dim Syes As Boolean


            ' A location with no backslash is treated as a dotted path. "data.shop" becomes
            ' "data\shop", and "shop" with no dot becomes "\shop"; an empty location falls back to
            ' the default folder below.
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
                For int1 = 1 To Len(DBLocation)
                    If Mid(DBLocation, int1, 1) = "." Then Mid(DBLocation, int1, 1) = "\"
                Next
            End If
            If DBLocation = "" Then DBLocation = "c:\pbsvb"


            Freight = 0
            'Accept FREIGHT,Type of Freight Carrier,FREIGHT CODE
            If InStr(Courier, "|") > 0 Then
                barPos = InStr(Courier, "|")
                Freight = Val(Mid(Courier, barPos + 1, 10))

                Courier = Mid(Courier, 1, barPos - 1)
            End If


            dbVelvatix = DB.OpenDatabase((DBLocation & "\VELVATIX.Mdb"), False, False)
            dbPbo = DB.OpenDatabase((DBLocation & "\PBO.Mdb"), False, False)

            rsVELVATIXInfo = dbVelvatix.OpenRecordset("VELVATIXInfo")
            rsInfo = dbVelvatix.OpenRecordset("Info")
            rsCust = dbVelvatix.OpenRecordset("customer")
            rsProduct = dbVelvatix.OpenRecordset("Product")
            rsVelvatixTrans = dbPbo.OpenRecordset("VelvatixTrans")
            rsStkTrans = dbPbo.OpenRecordset("StkTrans")
            rsCustGrph = dbVelvatix.OpenRecordset("CustGrph")
            rsProdGrph = dbVelvatix.OpenRecordset("ProdGrph")
            ' Seek on these table-type recordsets needs an index, so each one is set before any
            ' lookup.
            rsCust.Index = "CustCode"
            rsProduct.Index = "Part"
            rsVelvatixTrans.Index = "ID"
            rsStkTrans.Index = "UID"
            rsCustGrph.Index = "CustCode"
            rsProdGrph.Index = "Part"


            ' The slip counter, the header and every line change happen after this point, so a
            ' rollback undoes all of them together.
            DB.BeginTrans()
            Err = -1


            ' The general tax rate and the flag for tax-inclusive prices come from the first
            ' settings row. A flag of 0 means prices exclude tax.
            rsVELVATIXInfo.MoveFirst()
            taxRateG = Val(rsVELVATIXInfo.Fields("TaxRateG").Value & "")
            gstIncPrice = rsVELVATIXInfo.Fields("GSTIncPrice").Value

            rsInfo.MoveFirst()
            ' The system date from Info, stored as text, becomes the due and ship date of the
            ' header and every line.
            DueDate = Format(rsInfo.Fields("Pbsdate").Value, "dd/MM/yyyy")

            ' A PackSlip of 0 or non-numeric text starts a new slip by raising the stored counter,
            ' for example from 1041 to 1042. Any other value reuses that slip number.
            If Val(PackSlip) = 0 Then
                If EditRec(rsInfo) = False Then Throw New Exception("Locking Error-Edit" & rsInfo.Name)
                PS = Val(rsInfo.Fields("PackSlipNo").Value & "") + 1
                rsInfo.Fields("PackSlipNo").Value = Trim(Str(PS))
                If UpdateRec(rsInfo) = False Then Throw New Exception("Locking Error-Update" & rsInfo.Name)

            Else
                PS = Val(PackSlip)
            End If

            DataRows = dx.Split("|"c)

            ' Editing an existing slip needs its header "CO"+slip. If it is missing, the method
            ' rolls back and returns an error text instead of throwing.
            If Val(PackSlip) > 0 Then
                Cte = "CO" & Trim(PackSlip)
                rsVelvatixTrans.Seek("=", Cte)
                If rsVelvatixTrans.NoMatch = True Then
                    DB.Rollback()
                    UpdateCustomerOrder = "Error - No Matching Packing Slip - " & Trim(PackSlip)
                    Exit Function
                End If
                If EditRec(rsVelvatixTrans) = False Then Throw New Exception("Locking Error-Edit" & rsVelvatixTrans.Name)
            Else
                If AddNewRec(rsVelvatixTrans) = False Then Throw New Exception("Locking Error-AddNew" & rsVelvatixTrans.Name)

            End If
            ' If the customer is unknown, the pending header edit or AddNew is discarded by the
            ' rollback.
            rsCust.Seek("=", CustCode)
            If rsCust.NoMatch = True Then
                DB.Rollback()
                UpdateCustomerOrder = "Error - No Matching Customer - " & CustCode
                Exit Function

            End If
            rsVelvatixTrans.Fields("CustCode").Value = CustCode
            ' When the customer has no bill-to code, the customer's own code is used.
            If Trim(rsCust.Fields("Billto").Value & "") > "" Then rsVelvatixTrans.Fields("Billto").Value = Trim(rsCust.Fields("Billto").Value & "") Else rsVelvatixTrans.Fields("Billto").Value = Trim(rsCust.Fields("CustCode").Value & "")
            If Trim(rsCust.Fields("Name").Value & " ") > "" Then rsVelvatixTrans.Fields("Name").Value = Trim(rsCust.Fields("Name").Value)
            If Trim(rsCust.Fields("Address1").Value & " ") > "" Then rsVelvatixTrans.Fields("Address1").Value = Trim(rsCust.Fields("Address1").Value & "")
            If Trim(rsCust.Fields("Address2").Value & " ") > "" Then rsVelvatixTrans.Fields("Address2").Value = Trim(rsCust.Fields("Address2").Value & "")
            ' The postcode is appended to the third address line, separated by a space.
            If Trim(rsCust.Fields("Address3").Value & " ") > "" Then rsVelvatixTrans.Fields("Address3").Value = Trim(rsCust.Fields("Address3").Value & " ") & " " & Trim(rsCust.Fields("PCode").Value & " ")

            If rsCust.Fields("Name").Value > "" Then rsVelvatixTrans.Fields("DelNme").Value = Trim(rsCust.Fields("Name").Value & "")
            ' The delivery address comes from the DelAd fields when DelAd1 has text. Otherwise the
            ' postal address is copied.
            If Trim(rsCust.Fields("DelAd1").Value & "") > "" Then
                If Trim(rsCust.Fields("DelAd1").Value & " ") > "" Then rsVelvatixTrans.Fields("DelAd1").Value = Trim(rsCust.Fields("DelAd1").Value & "")
                If Trim(rsCust.Fields("DelAd2").Value & " ") > "" Then rsVelvatixTrans.Fields("DelAd2").Value = Trim(rsCust.Fields("DelAd2").Value & "")
                If Trim(rsCust.Fields("DelAd3").Value & " ") > "" Then rsVelvatixTrans.Fields("DelAd3").Value = Trim(rsCust.Fields("DelAd3").Value & " ") & " " & Trim(rsCust.Fields("DelPCode").Value & " ")

            Else
                If Trim(rsCust.Fields("Address1").Value & "") > "" Then rsVelvatixTrans.Fields("DelAd1").Value = Trim(rsCust.Fields("Address1").Value & "")
                If Trim(rsCust.Fields("Address2").Value & "") > "" Then rsVelvatixTrans.Fields("DelAd2").Value = Trim(rsCust.Fields("Address2").Value & "")
                If Trim(rsCust.Fields("Address3").Value & "") > "" Then rsVelvatixTrans.Fields("DelAd3").Value = Trim(rsCust.Fields("Address3").Value & "") & " " & Trim(rsCust.Fields("PCode").Value & " ")

            End If
            ' Order number, message and courier are written only when non-empty, so editing an
            ' existing slip with blanks keeps the stored values.
            If OrderNumber > "" Then rsVelvatixTrans.Fields("OrderNo").Value = OrderNumber
            If Message > "" Then rsVelvatixTrans.Fields("Message").Value = Message


            If Courier > "" Then rsVelvatixTrans.Fields("Courier").Value = Courier
            ' PackSlip and ID are written for both new and edited headers, and "CO"+PS matches the
            ' key sought above.
            rsVelvatixTrans.Fields("PackSlip").Value = Trim(PS)
            rsVelvatixTrans.Fields("ID").Value = "CO" & Trim(PS)

            If Trim(rsCust.Fields("SalesMan").Value & "") > "" Then rsVelvatixTrans.Fields("SalesMan").Value = Trim(rsCust.Fields("SalesMan").Value & "")
            ' Left with the field's Size cuts the market code to the column width.
            If Trim(rsCust.Fields("MktCode").Value & "") > "" Then rsVelvatixTrans.Fields("EnteredFrom").Value = Left(Trim(rsCust.Fields("MktCode").Value & ""), rsVelvatixTrans.Fields("EnteredFrom").Size)


            rsVelvatixTrans.Fields("TrnType").Value = "CO"

            rsVelvatixTrans.Fields("DueDate").Value = DueDate
            rsVelvatixTrans.Fields("Date").Value = Format(Now.Date, "dd/MM/yyyy")
            rsVelvatixTrans.Fields("ShipDate").Value = DueDate
            rsVelvatixTrans.Fields("Source").Value = "ONLINE"
            rsVelvatixTrans.Fields("UserID").Value = Left(User, 10)
            ' Only the first letter of Status is stored. "Open" gives "O" and Reference "OPEN",
            ' while "Final" gives "F" and "FINAL".
            rsVelvatixTrans.Fields("Status").Value = Left(Status, 1)
            If Left(Status, 1) = "O" Then rsVelvatixTrans.Fields("Reference").Value = "OPEN" Else rsVelvatixTrans.Fields("Reference").Value = "FINAL"

            ' For courier "warehouse" in any letter case, with the consignment flag set in Info,
            ' Area takes the consignment warehouse code. Otherwise Area takes the courier name
            ' when one is given.
            If LCase(Courier) = "warehouse" And rsInfo.Fields("CsgnYN").Value = True Then
                rsVelvatixTrans.Fields("Area").Value = Trim(rsInfo.Fields("CsgnWH").Value & "")
            Else
                If Courier > "" Then rsVelvatixTrans.Fields("Area").Value = Courier

            End If

            dbOnline = DB.OpenDatabase((DBLocation & "\Online.Mdb"), False, False)
            rsOrders = dbOnline.OpenRecordset("Orders")

            TotalNett = 0
            TotalSalesTax = 0
            TotalProfit = 0
            TotalAmount = 0



            DataRows = dx.Split("|"c)
            ' The loop starts at index 1, so text before the first bar is never processed as a
            ' line. With "h|A_..|B_.." two lines are handled, and lne records 1 and 2.
            For istrm = 1 To DataRows.GetUpperBound(0)

                ' Each line needs at least 12 fields because index 11 is read. A shorter line
                ' throws, and the Catch then rolls everything back and returns "!" with the
                ' message.
                DataRow = DataRows(istrm).Split("_"c)
                CPartNum = DataRow(Part1)

                Count = DataRows.GetUpperBound(0)

                Syes = False

                'deleting the record
                If CPartNum > " " And Val(DataRow(PackSlipID)) > 0 And Val(DataRow(Ord)) = 0 And Val(DataRow(Supp1)) = 0 Then
                    rsStkTrans.Seek("=", Val(DataRow(PackSlipID)))
                    If rsStkTrans.NoMatch = False Then
                        If DeleteRec(rsStkTrans) = False Then Throw New Exception("Locking Error-DeleteRec" & rsStkTrans.Name)
                        Syes = True
                    End If
                End If

                If CPartNum > " " And Syes = False And (Val(DataRow(Ord)) > 0 Or Val(DataRow(Supp1)) > 0) Then

                    ' UID 0 adds a new stock row, and any other UID must already exist or the
                    ' whole call rolls back with an error text.
                    If Val(DataRow(PackSlipID)) = 0 Then
                        If AddNewRec(rsStkTrans) = False Then Throw New Exception("Locking Error-AddNew" & rsStkTrans.Name)
                    Else
                        rsStkTrans.Seek("=", Val(DataRow(PackSlipID)))
                        If rsStkTrans.NoMatch = True Then
                            DB.Rollback()
                            UpdateCustomerOrder = "Error - No Matching Packing Slip UID - " & Trim(Val(DataRow(PackSlipID)))
                            Exit Function
                        End If
                        If EditRec(rsStkTrans) = False Then Throw New Exception("Locking Error-EditRec" & rsStkTrans.Name)
                    End If
                    If OrderNumber > "" Then rsStkTrans.Fields("OrderNo").Value = OrderNumber


                    rsStkTrans.Fields("Reference").Value = CustCode
                    rsStkTrans.Fields("Source").Value = "ONLINE"
                    rsStkTrans.Fields("Status").Value = Left(Status, 1)
                    rsStkTrans.Fields("lne").Value = istrm
                    rsStkTrans.Fields("Part").Value = CPartNum
                    rsStkTrans.Fields("Ord").Value = Val(DataRow(Ord))
                    rsStkTrans.Fields("Supp").Value = Val(DataRow(Supp1))
                    If DataRow(Desc1) >= "!" Then rsStkTrans.Fields("Desc").Value = Left(Trim(DataRow(Desc1)), rsStkTrans.Fields("Desc").Size)
                    If DataRow(AltPart1) > "0" Then rsStkTrans.Fields("AltPart").Value = Left(Trim(DataRow(AltPart1)), rsStkTrans.Fields("AltPart").Size)
                    rsStkTrans.Fields("Price").Value = Val(DataRow(Price1))
                    rsStkTrans.Fields("RefPrice").Value = Val(DataRow(RefPrice1))
                    rsStkTrans.Fields("DueDate").Value = DueDate
                    rsStkTrans.Fields("ShipDate").Value = DueDate
                    ' Nett uses the ordered quantity, not the supplied one. For example, 3 × 4.50
                    ' gives 13.5.
                    rsStkTrans.Fields("Nett").Value = (Val(DataRow(Ord)) * Val(DataRow(Price1)))


                    ' The line starts with tax code "G" at the general rate. A product's own code
                    ' overrides it, and code "F" switches to TaxRateF.
                    rsStkTrans.Fields("TaxCode").Value = "G"

                    TaxrateN = taxRateG

                    'now OK the products file
                    rsProduct.Seek("=", CPartNum)
                    ' Cost, location and group fields are filled only when the part exists in
                    ' Product. Each text is cut to the stock column width.
                    If rsProduct.NoMatch = False Then
                        If EditRec(rsProduct) = False Then Throw New Exception("Locking Error-Edit" & rsProduct.Name)


                        If rsProduct.Fields("TaxCode").Value > "" Then rsStkTrans.Fields("TaxCode").Value = Trim(rsProduct.Fields("TaxCode").Value & "")
                        If rsStkTrans.Fields("TaxCode").Value = "F" Then TaxrateN = Val(rsVELVATIXInfo.Fields("TaxRateF").Value & "")

                        rsStkTrans.Fields("Cost").Value = Val(rsProduct.Fields("AveCost").Value & "")
                        If Trim(rsProduct.Fields("Location").Value & "") > "" Then rsStkTrans.Fields("Location").Value = Left(rsProduct.Fields("Location").Value & "", rsStkTrans.Fields("Location").Size)
                        If Trim(rsProduct.Fields("GrpCode").Value & "") > "" Then rsStkTrans.Fields("GrpCode").Value = Left(rsProduct.Fields("GrpCode").Value & "", rsStkTrans.Fields("GrpCode").Size)
                        If Trim(rsProduct.Fields("SubGroup").Value & "") > "" Then rsStkTrans.Fields("SubGroup").Value = Left(rsProduct.Fields("SubGroup").Value & "", rsStkTrans.Fields("SubGroup").Size)
                        ' With prices excluding tax, tax on Nett 100 at 10% is 10. With
                        ' tax-inclusive prices it is extracted: 110 / 1.1 × 10 / 100 = 10. Profit
                        ' is Supp × (Price − Cost), and the tax is subtracted in the inclusive
                        ' case.
                        If gstIncPrice = 0 Then
                            'rounding issues fix
                            rsStkTrans.Fields("SalesTax").Value = (rsStkTrans.Fields("Nett").Value * TaxrateN) / 100
                            rsStkTrans.Fields("Profit").Value = (rsStkTrans.Fields("Supp").Value * (rsStkTrans.Fields("Price").Value - rsStkTrans.Fields("Cost").Value))

                        Else
                            rsStkTrans.Fields("SalesTax").Value = ((rsStkTrans.Fields("Nett").Value / ((100 + TaxrateN) / 100)) * TaxrateN) / 100
                            rsStkTrans.Fields("Profit").Value = (rsStkTrans.Fields("Supp").Value * (rsStkTrans.Fields("Price").Value - rsStkTrans.Fields("Cost").Value)) - rsStkTrans.Fields("SalesTax").Value

                        End If
                        ' Product stock figures are saved only when Status is exactly "Final". The
                        ' comparison is case-sensitive, unlike the "open" check below.
                        If Status = "Final" Then
                            rsProduct.Fields("CustOrdQty").Value = Val(rsProduct.Fields("CustOrdQty").Value & "") + Val(rsStkTrans.Fields("supp").Value & "")
                            rsProduct.Fields("CustOrdVal").Value = Val(rsProduct.Fields("CustOrdVal").Value & "") + Val(rsStkTrans.Fields("nett").Value & "")
                            ' LocalQty is stock on hand less customer-ordered quantity, for
                            ' example 50 − 8 = 42. LocalVal values all stock at average cost.
                            rsProduct.Fields("LocalQty").Value = Val(rsProduct.Fields("InStkQty").Value & "") - Val(rsProduct.Fields("CustOrdQty").Value & "")
                            rsProduct.Fields("LocalVal").Value = Val(rsProduct.Fields("InStkQty").Value & "") * Val(rsProduct.Fields("AveCost").Value & "")
                            rsStkTrans.Fields("InStkQty").Value = Val(rsProduct.Fields("LocalQty").Value & "") - Val(rsProduct.Fields("CustOrdQty").Value & "")
                            If UpdateRec(rsProduct) = False Then Throw New Exception("Locking Error-Update" & rsProduct.Name)
                        End If
                    Else
                        ' For an unknown part, only tax is computed. Cost and Profit are not
                        ' written, so Profit adds whatever the row already held, or 0 when it is
                        ' Null.
                        If gstIncPrice = 0 Then
                            rsStkTrans.Fields("SalesTax").Value = (rsStkTrans.Fields("Nett").Value * TaxrateN) / 100


                        Else

                            rsStkTrans.Fields("SalesTax").Value = ((rsStkTrans.Fields("Nett").Value / ((100 + TaxrateN) / 100)) * TaxrateN) / 100


                        End If
                    End If
                    rsStkTrans.Fields("PartsLabour").Value = "P"

                    'amounts to Total
                    TotalAmount += Val(rsStkTrans.Fields("nett").Value & "")
                    TotalProfit += Val(rsStkTrans.Fields("Profit").Value & "")
                    TotalNett += Val(rsStkTrans.Fields("nett").Value & "")
                    TotalSalesTax = TotalSalesTax + Val(rsStkTrans.Fields("SalesTax").Value & "")
                    rsStkTrans.Fields("ID").Value = "CO" & Trim(PS)

                    rsStkTrans.Fields("TrnType").Value = "CO"

                    ' The hour comes from the server clock, while the dates come from Info.
                    rsStkTrans.Fields("Hour").Value = Hour(Now)
                    rsStkTrans.Fields("UserID").Value = Left(User, 10)
                    rsStkTrans.Fields("PackSlip").Value = Trim(PS)
                    rsStkTrans.Fields("ID").Value = "CO" & Trim(PS)
                    ' Unless Status is "open" in any letter case, every written line appends a new
                    ' Orders row, even when an existing stock row was edited. The description is
                    ' capped at 120 characters.
                    If Not LCase(Status) = "open" Then
                        If AddNewRec(rsOrders) = False Then Throw New Exception("Locking Error-Update" & rsOrders.Name)
                        rsOrders.Fields("CustCode").Value = CustCode
                        If OrderNumber > "" Then rsOrders.Fields("OrderNo").Value = Trim(OrderNumber)

                        rsOrders.Fields("PackSlip").Value = Trim(PS)
                        rsOrders.Fields("Date").Value = Now.Date
                        If CPartNum > "" Then rsOrders.Fields("Part").Value = CPartNum
                        If Trim(rsStkTrans.Fields("Desc").Value & " ") >= "!" Then rsOrders.Fields("Description").Value = Left(Trim(rsStkTrans.Fields("Desc").Value & " "), 120)
                        rsOrders.Fields("Ord").Value = Val(rsStkTrans.Fields("Ord").Value & "")
                        rsOrders.Fields("Price").Value = Val(rsStkTrans.Fields("Price").Value & "")
                        rsOrders.Fields("Nett").Value = Val(rsStkTrans.Fields("Nett").Value & "")
                        If UpdateRec(rsOrders) = False Then Throw New Exception("Locking Error-Update" & rsOrders.Name)
                    End If
                    ' The stock row is saved after its Orders copy. A lock failure here still
                    ' rolls back the Orders row.
                    If UpdateRec(rsStkTrans) = False Then Throw New Exception("Locking Error-Update" & rsStkTrans.Name)

                End If
            Next
            ' COGS is SubTotal less Profit. Total adds freight and tax, for example 100 + 12.5 +
            ' 10 = 122.5. GST and SalesTax hold the same sum.
            rsVelvatixTrans.Fields("Profit").Value = TotalProfit
            rsVelvatixTrans.Fields("SubTotal").Value = TotalAmount
            rsVelvatixTrans.Fields("COGS").Value = TotalAmount - TotalProfit
            rsVelvatixTrans.Fields("Freight").Value = Freight
            rsVelvatixTrans.Fields("GST").Value = TotalSalesTax
            rsVelvatixTrans.Fields("SalesTax").Value = TotalSalesTax
            rsVelvatixTrans.Fields("Total").Value = TotalAmount + Freight + TotalSalesTax
            ' The header is saved last, after all lines, so its totals cover every line handled
            ' above.
            If UpdateRec(rsVelvatixTrans) = False Then Throw New Exception("Locking Error-Update" & rsVelvatixTrans.Name)

            ' The commit comes before the recordsets and databases are closed.
            DB.CommitTrans()
            rsVELVATIXInfo.Close()
            rsInfo.Close()
            rsCust.Close()
            rsProduct.Close()
            rsVelvatixTrans.Close()
            rsStkTrans.Close()
            rsCustGrph.Close()
            rsProdGrph.Close()
            dbVelvatix.Close()
            dbPbo.Close()
            rsOrders.Close()
            dbOnline.Close()

            ' The caller gets the slip number as text, for example "1042", which sets it apart
            ' from "Error - " and "!" results.
            UpdateCustomerOrder = Trim(PS)

        Catch ex As Exception
            ' Rollback runs only once a transaction has begun. Earlier failures, such as a
            ' database that fails to open, return only the "!" message.
            If Err = -1 Then DB.Rollback()
            UpdateCustomerOrder = "!" & ex.Message
        End Try
    End Function

End Class
