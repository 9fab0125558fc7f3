Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Math
Imports System.Web
Imports System.Web.HttpServerUtility
Imports System.Data.OleDb
Imports System.Drawing.Printing.PrintDocument
Imports System.IO.Directory
Imports System.Data.SqlTypes
Imports Infragistics.WebUI
Imports Infragistics.WebUI.UltraWebGrid
Imports System.Net.Mail
Imports System.Security.Cryptography
Imports System.Data.SqlClient
Imports DAO

Partial Public Class Online
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Prices each line of a delimited order string for one customer from VELVATIX.Mdb. Each line's
    ''' part is found in Product, or through its alternate code, and columns are filled with
    ''' description, list price, customer price, discount, stock and available quantity. The
    ''' customer price is built in a fixed order: CalcPrice, then SpecPrice, then the customer
    ''' rebate, then the product markup. Both helpers receive the customer price rows from CustPrce.
    ''' CustomerDisc and CRefPrice are class-level fields shared with those helpers. CustomerDisc is
    ''' cleared before they run and copied into the discount column afterwards, so the clear, call
    ''' and read must stay in that order for every line.
    ''' </summary>
    Dim CustomerDisc As String
    ''' <summary>
    ''' Holds the current product's unadjusted Price1. It is assigned just before CalcPrice and
    ''' SpecPrice run for each line.
    ''' </summary>
    Dim CRefPrice As Double

    <WebMethod()> Public Function GetProductStatus(ByVal dx As String, ByVal WHArea As String, _
    ByVal CustCode As String, ByVal DBLocation As String) As String
        ' These are column indexes into each "~_"-split line. Column 0 is never read or written,
        ' so it passes through unchanged.
        Const CsgnWH = 0
        Const PartCol = 1
        Const AltPartCol = 2
        Const DescCol = 3
        Const InStk = 4
        Const QtyCol = 5
        Const Ordered = 6
        Const ListPriceCol = 7
        Const CustCdQty = 8
        Const PriceCol = 9
        Const CustDisc = 10
        Const AvailCol = 11
        Const DiscCol = 12

        Dim dbConn, ConnDB As Database
        Dim LocalWhse As String
        Dim I As Integer
        Dim WHsCsgn As Boolean
        Dim rssCsgn, rsProduct As Recordset
        Dim db As DBEngine
        Dim I2 As Integer
        Dim dataTable As New DataTable()
        Dim dataSet As New DataSet()

        Try
            db = New DBEngine
            LocalWhse = ""

            ' The location is normalised as in the other lookup methods: "./x/y" is made relative
            ' to the application base directory, a bare "a.b" becomes "a\b", a bare "a" becomes
            ' "\a", and empty input falls back to the default folder.
            If Left(DBLocation, 2) = "./" Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            If DBLocation > " " And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then
                    DBLocation = "\" & DBLocation
                End If
                DBLocation = DBLocation.Replace(".", "\")
            End If
            If DBLocation = "" Then DBLocation = "c:\pbsvb"

            ' Both files are opened non-exclusive and read-only. Every query below runs against
            ' ConnDB.
            ConnDB = db.OpenDatabase(DBLocation & "\" & "VELVATIX.Mdb", False, True, ";pwd=" & dbPwd)
            dbConn = db.OpenDatabase(DBLocation & "\" & "PBO.Mdb", False, True, ";pwd=" & dbPwd)
            Dim rsIDE As Recordset = ConnDB.OpenRecordset("Select * From Info")
            Dim rsSys As Recordset = ConnDB.OpenRecordset("Select * From VELVATIXInfo")
            ' Single quotes in the customer code are doubled so they stay inside the SQL literal.
            Dim rsCust As Recordset = ConnDB.OpenRecordset("Select * from Customer where Custcode = '" & Replace(CustCode, "'", "''") & "'")
            ' Seek needs table-type recordsets with an index set. ProdCsgn's Part index is sought
            ' later with two keys, part and warehouse.
            rsProduct = ConnDB.OpenRecordset("Product")
            rsProduct.Index = "Part"
            rssCsgn = ConnDB.OpenRecordset("ProdCsgn")
            rssCsgn.Index = "Part"
            LocalWhse = Trim(rsIDE.Fields("CsgnWH").Value & "")
            ' WHArea only overrides the configured consignment warehouse when it is longer than
            ' one character after trimming: "W2" is used, "A" is ignored.
            If Len(Trim(WHArea)) > 1 Then LocalWhse = WHArea
            WHsCsgn = Trim(rsIDE.Fields("CsgnYN").Value)

            ' An unknown customer ends the call with an error string before any line is processed.
            If rsCust.RecordCount = 0 Then
                rsIDE.Close()
                rsCust.Close()
                rsProduct.Close()
                ConnDB.Close()
                dbConn.Close()
                Return "! Customer Not Found..."
            End If

            Dim sel As String
            Dim order As String = "ASC"
            ' The price rows cover the customer and, if set, its PriceAs customer. The sort
            ' direction always puts the PriceAs rows first. With customer "C100" and PriceAs
            ' "C200", DESC lists C200 first; with PriceAs "A050", ASC lists A050 first. Within
            ' each customer, rows are ordered by Group, then QtyPrice.
            sel = "SELECT * FROM CustPrce WHERE CustCode = '" & Replace(Trim(rsCust.Fields("Custcode").Value & ""), "'", "''") & "'"
            If Trim(rsCust.Fields("PriceAs").Value & "") > "" Then
                If Trim(rsCust.Fields("PriceAs").Value & "") > Trim(rsCust.Fields("Custcode").Value & "") Then
                    order = "DESC"
                Else
                    order = "ASC"
                End If

                sel += " or CustCode = '" & Replace(rsCust.Fields("PriceAs").Value & "", "'", "''") & "'"
            End If

            sel += " ORDER BY CustCode " + order + " , [Group] ASC, QtyPrice ASC"

            Dim rsCPric As Recordset = ConnDB.OpenRecordset(sel)
            ' MoveLast makes RecordCount cover every row, and MoveFirst rewinds before pricing.
            ' Both are skipped when the set is empty.
            If Not rsCPric.EOF Then rsCPric.MoveLast()
            Dim rsCPriceCount As Integer = rsCPric.RecordCount
            If Not rsCPric.EOF Then rsCPric.MoveFirst()
            ' These single characters stand in for the "~~", "~_" and "~|" markers while
            ' splitting. "~~" is replaced first so it is not misread as part of a column marker.
            Dim delimiter As String = Chr(149)
            Dim delimiter1 As String = Chr(151)
            Dim delimiter2 As String = Chr(155)
            dx = dx.Replace("~~", delimiter)
            dx = dx.Replace("~_", delimiter1)
            dx = dx.Replace("~|", delimiter2)
            Dim Part As String
            Dim WHSSplit As String() = dx.Split(delimiter2)
            Dim PartSplit As String()
            Dim pr As String

            ' The loop starts at 1, so element 0, the text before the first line marker, passes
            ' through untouched.
            For I = 1 To WHSSplit.GetUpperBound(0)
                PartSplit = WHSSplit(I).Split(delimiter1)
                Part = PartSplit(PartCol)
                pr = PartSplit(AltPartCol)
                rsProduct.Seek("=", Part)

                ' check if user entered original part number instead of priced part number
                If rsProduct.NoMatch And Not (Trim(LCase(pr)) = Trim(LCase(Part))) And (Trim(pr) > "") Then
                    ' On a match the two codes swap columns. With Part "ABC" not found and
                    ' alternate "XYZ" found, column 1 becomes "XYZ" and column 2 becomes "ABC".
                    rsProduct.Seek("=", pr)
                    If Not rsProduct.NoMatch Then
                        PartSplit(PartCol) = pr
                        PartSplit(AltPartCol) = Part
                        Part = PartSplit(PartCol)
                    End If
                End If


                ' NoMatch here reflects the last Seek made, so a failed alternate lookup also
                ' lands in the not-found branch.
                If rsProduct.NoMatch Then
                    PartSplit(DescCol) = "Not Found"
                    PartSplit(InStk) = "X"
                Else
                    PartSplit(PartCol) = fnPad(rsProduct.Fields("Part").Value & "")
                    PartSplit(DescCol) = fnPad(rsProduct.Fields("Descr").Value & "")
                    PartSplit(ListPriceCol) = Format(Val(rsProduct.Fields("Price1").Value & ""), "#####0.00")
                    PartSplit(DiscCol) = ""

                    ' When the customer has more than 20 price rows, the broad set is replaced per
                    ' line by rows for this product's part or group key only. rsCPriceCount is not
                    ' updated, so every later found line reopens its own narrowed set.
                    If rsCPriceCount > 20 Then
                        rsCPric.Close()
                        Dim customerType As String

                        ' The group key follows the system settings. The Info PriceLvl flag
                        ' selects the product's PriceLvl; otherwise PriceBySupplier selects
                        ' PrefSupp; otherwise GrpCode is used.
                        If rsIDE.Fields("PriceLvl").Value = True Then
                            customerType = Trim(rsProduct.Fields("PriceLvl").Value & "")
                        ElseIf rsSys.Fields("PriceBySupplier").Value = True Then
                            customerType = Trim(rsProduct.Fields("PrefSupp").Value & "")
                        Else
                            customerType = Trim(rsProduct.Fields("GrpCode").Value & "")
                        End If

                        order = "ASC"
                        sel = "SELECT * FROM CustPrce WHERE CustCode = '" & Replace(Trim(rsCust.Fields("Custcode").Value & ""), "'", "''") & "'"
                        sel += " and ([Group]='" & Replace(customerType, "'", "''") & "' or Part = '" & Replace(rsProduct.Fields("Part").Value & "", "'", "''") & "')"

                        If Trim(rsCust.Fields("PriceAs").Value & "") > "" Then
                            If Trim(rsCust.Fields("PriceAs").Value & "") > Trim(rsCust.Fields("Custcode").Value & "") Then
                                order = "DESC"
                            Else
                                order = "ASC"
                            End If

                            ' The parentheses keep the PriceAs rows limited to the same group or
                            ' part as the customer's own rows.
                            sel += " or (CustCode = '" & Replace(rsCust.Fields("PriceAs").Value & "", "'", "''") & "'"
                            sel += " and ([Group]='" & Replace(customerType, "'", "''") & "' or Part = '" & Replace(rsProduct.Fields("Part").Value & "", "'", "''") & "'))"
                        End If

                        sel += " ORDER BY CustCode " + order + " , [Group] ASC, QtyPrice ASC"
                        rsCPric = ConnDB.OpenRecordset(sel)
                    End If

                    ' The ordered quantity is passed to SpecPrice. Val reads the leading number,
                    ' and CInt rounds it to the nearest whole number.
                    Dim x As Integer = CInt(Val(PartSplit(QtyCol)))


                    CRefPrice = Val(rsProduct.Fields("Price1").Value & "") ' loading original price into memory
                    Dim lastPrice As Double = Val(rsProduct.Fields("Price1").Value & "") ' loading original price into memory

                    CustomerDisc = ""
                    ' Each step receives the previous step's result, so the order CalcPrice,
                    ' SpecPrice, rebate, markup determines the final price.
                    lastPrice = CalcPrice(rsCust.Fields("PriceLvl").Value & "", lastPrice, rsIDE, rsProduct, rsCust, rsSys, rsCPric)
                    lastPrice = SpecPrice(rsCust.Fields("PriceLvl").Value & "", lastPrice, rsIDE, rsProduct, rsCust, rsSys, rsCPric, x)

                    ' Example: Rebate 5 on a price of 20.00 gives 20.00 × 95 / 100 = 19.00, which
                    ' is then passed through Rounding with 0.01. Products with PriceLvl "N" get no
                    ' rebate.
                    If Not (Val(rsCust.Fields("Rebate").Value & "") = 0) And Not (Trim(rsProduct.Fields("PriceLvl").Value & "") = "N") Then
                        lastPrice = lastPrice * (100 - Val(rsCust.Fields("Rebate").Value & "")) / 100
                        lastPrice = Rounding(lastPrice, 0.01)
                    End If

                    ' Markup applies only to PriceLvl "N" or "Y". Example: Markup 10 on 19.00
                    ' gives 20.90.
                    If Not (Val(rsProduct.Fields("Markup").Value & "") = 0) And ((Trim(rsProduct.Fields("PriceLvl").Value & "") = "N") Or (Trim(rsProduct.Fields("PriceLvl").Value & "") = "Y")) Then
                        lastPrice = lastPrice * (100 + Val(rsProduct.Fields("Markup").Value & "")) / 100
                        lastPrice = Rounding(lastPrice, 0.01)
                    End If

                    PartSplit(PriceCol) = Format(lastPrice, "#####0.00")

                    PartSplit(InStk) = Format(Val(rsProduct.Fields("InStkQty").Value & ""), "#####0")
                    ' Available is stock minus customer orders minus back orders, for example 50 -
                    ' 12 - 3 = 35.
                    PartSplit(AvailCol) = Val(rsProduct.Fields("InStkQty").Value & "") - Val(rsProduct.Fields("CustOrdQty").Value & "") - Val(rsProduct.Fields("BkOrdQty").Value & "")

                    PartSplit(DiscCol) = CustomerDisc

                    ' With consignment on and a specific warehouse (not blank, not "ALL"), stock
                    ' comes from ProdCsgn for that part and warehouse. A missing row shows 0 for
                    ' both stock and available, while order commitments still come from Product.
                    If WHsCsgn And (LocalWhse > "") And Not (UCase(LocalWhse) = "ALL") Then
                        rssCsgn.Seek("=", rsProduct.Fields("Part").Value & "", LocalWhse)
                        If Not rssCsgn.NoMatch Then
                            PartSplit(InStk) = Val(rssCsgn.Fields("Instkqty").Value & "")
                            PartSplit(AvailCol) = Val(rssCsgn.Fields("InStkQty").Value & "") - Val(rsProduct.Fields("CustOrdQty").Value & "") - Val(rsProduct.Fields("BkOrdQty").Value & "")
                        Else
                            PartSplit(InStk) = 0
                            PartSplit(AvailCol) = 0
                        End If
                    End If
                End If

                WHSSplit(I) = String.Join("~_", PartSplit)
            Next

            ' join the individual parts together 
            dx = String.Join("~|", WHSSplit)
            ' The markers are restored so the reply uses the same "~~", "~_" and "~|" format as
            ' the request.
            dx = dx.Replace(delimiter, "~~")

            rsIDE.Close()
            rsSys.Close()
            rsCust.Close()
            rsProduct.Close()
            rsCPric.Close()
            ConnDB.Close()
            dbConn.Close()
            Return dx
        Catch ex As Exception
            ' On error only the two databases are closed, and the message goes back prefixed with
            ' "! " rather than raised.
            CloseQuietly(ConnDB)
            CloseQuietly(dbConn)
            Return "! " + ex.Message
        End Try

    End Function

End Class
