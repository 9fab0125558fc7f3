Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.SqlServerCe
Imports System.Math
Imports System.Web

Imports DAO 'reference Microsoft DAO 3.6 Object Library;  C:\Windows\system32\DAO360.dll'
Imports System.IO

Partial Public Class CentralService
    Inherits System.Web.Services.WebService

#Region "Global Variable and Procedures"

    ''' <summary>
    ''' Reprices a grid sent as text, with rows split on "|" and columns on "_" at the positions
    ''' given by the constants below. Row 0 is passed back untouched. Every later row is looked up
    ''' by its part number and gets its description, list price, customer price and stock written
    ''' into it. The whole grid is then re-joined and returned, or a "!" message is returned on
    ''' failure.
    ''' </summary>
    <WebMethod()> _
                   Public Function GetProductStatus(ByVal dx As String, ByVal SrchTbl As String, ByVal CustCode As String, ByVal DBLocation As String) As String
        'WebGrid
        Const SelCol = 0
        ' Only the part, description, in-stock, order quantity, Price1, Alp and price columns are
        ' read or written here. A found row needs at least ten fields because column 9 is written,
        ' and an index past a row's end raises and turns the whole reply into a "!" message.
        Const FPartCol = 1
        Const FDivCol = 2
        Const FDescrCol = 3
        Const InStkCol = 4
        Const OrderQtyCol = 5
        Const GrpCol = 6
        Const Price1Col = 7
        Const AlpCol = 8
        Const PriceCol = 9
        Const Price2Col = 10
        Const PrefCol = 11
        Const QtyCol = 12
        Const DiscCol = 13
        Const TotalCol = 14

        Dim rs As DAO.Recordset
        Dim infoset As Recordset
        Dim PBSinfoset As Recordset
        Dim CustSet As Recordset
        Dim PriceSet As Recordset
        Dim CustPrceSet As Recordset
        Dim sqlstr As String
        Dim Stkcsgn As String
        Dim CsgnYN As Boolean
        Dim PartNo As String

        Dim ParentDb As Database
        Dim PriceDb As Database

        Try

            Dim Engine As New DAO.DBEngine

            Stkcsgn = ""

            Dim Dt As New DataTable
            Dim Ds As New DataSet

            ' This uses the same dotted-name rule as GetProductPriceJX: dots become backslashes,
            ' and a dot-free name gets a leading backslash.
            If DBLocation > " " And InStr(DBLocation, "\") = 0 Then

                If InStr(DBLocation, ".") = 0 Then
                    DBLocation = "\" & DBLocation
                End If

                Dim i As Integer
                For i = 1 To Len(DBLocation)
                    If Mid(DBLocation, i, 1) = "." Then Mid(DBLocation, i, 1) = "\"
                Next i
            End If

            If DBLocation = "" Then
                DBLocation = "c:\pbsvb"
            End If

            ' Both databases are opened read-only, and all lookups go to VELVATIX.Mdb.
            ParentDb = Engine.OpenDatabase(DBLocation & "\VELVATIX.Mdb", , True, "")
            PriceDb = Engine.OpenDatabase(DBLocation & "\PBO.Mdb", , True, "")

            infoset = ParentDb.OpenRecordset("Select * From Info") 'infoset
            PBSinfoset = ParentDb.OpenRecordset("Select * From VELVATIXInfo") 'PBsinfoset

            CustSet = ParentDb.OpenRecordset("Select * from Customer where Custcode = '" & Replace(CustCode, "'", "''") & "'")

            ' Opening by table name gives table-type recordsets, which DAO needs for Seek with an
            ' Index. The ProdCsgn seek passes both part and warehouse, so its "Part" index is
            ' expected to take both keys.
            PriceSet = ParentDb.OpenRecordset("Product")
            PriceSet.Index = "Part"

            rs = ParentDb.OpenRecordset("ProdCsgn")
            rs.Index = "Part"


            ' Consignment stock replaces Product stock only when CsgnYN is true and a warehouse
            ' code is set.
            Stkcsgn = Trim(infoset.Fields("CsgnWH").Value & "")
            CsgnYN = Trim(infoset.Fields("CsgnYN").Value)


            ' A missing customer ends the call before any row is touched.
            If CustSet.RecordCount = 0 Then
                infoset.Close()
                CustSet.Close()
                PriceSet.Close()
                ParentDb.Close()
                PriceDb.Close()
                Return "! Customer Not Found..."

            End If

            'PRICE THEM ALL
            Dim AscDesc As String
            AscDesc = "ASC"


            ' Selects CustPrce rows for the customer, plus its PriceAs code when one is set. The
            ' direction puts the PriceAs code's rows first either way, then orders by Group and
            ' QtyPrice.
            sqlstr = "SELECT * FROM CustPrce WHERE CustCode = '" & Replace(Trim(CustSet.Fields("Custcode").Value & ""), "'", "''") & "'"
            If Trim(CustSet.Fields("PriceAs").Value & "") > "" Then
                If Trim(CustSet.Fields("PriceAs").Value & "") > Trim(CustSet.Fields("Custcode").Value & "") Then
                    AscDesc = "DESC"
                Else
                    AscDesc = "ASC"
                End If
                sqlstr &= " or CustCode = '" & Replace(CustSet.Fields("PriceAs").Value & "", "'", "''") & "'"
            End If

            sqlstr &= " ORDER BY CustCode " & AscDesc & " , [Group] ASC, QtyPrice ASC"

            CustPrceSet = ParentDb.OpenRecordset(sqlstr)


            'if found Stock Commision for the same warehouse then get Qtyonhand here


            Dim rows() As String = dx.Split("|")
            Dim values() As String

            ' Starting at 1 leaves the first row exactly as it was sent.
            For i As Integer = 1 To rows.GetUpperBound(0)
                values = rows(i).Split("_")

                PartNo = values(FPartCol)
                ' An exact seek on the Part index. A miss marks the row "Not Found" with stock "X"
                ' and skips pricing.
                PriceSet.Seek("=", PartNo)
                If PriceSet.NoMatch Then
                    values(FDescrCol) = "Not Found"
                    values(InStkCol) = "X"
                Else
                    'Update product discription from Product file 
                    values(FPartCol) = fnPad(PriceSet.Fields("Part").Value & "")
                    values(FDescrCol) = fnPad(PriceSet.Fields("Descr").Value & "")
                    values(Price1Col) = Format(Val(PriceSet.Fields("Price1").Value & ""), "#####0.00")
                    values(AlpCol) = ""

                    Dim GroupName As String
                    ' Uses the same group choice as GetProductPriceJX: product price level,
                    ' otherwise preferred supplier, otherwise group code.
                    If infoset.Fields("PriceLvl").Value = True Then
                        GroupName = Trim(PriceSet.Fields("PriceLvl").Value & "")
                    ElseIf PBSinfoset.Fields("PriceBySupplier").Value = True Then
                        GroupName = Trim(PriceSet.Fields("PrefSupp").Value & "")
                    Else
                        GroupName = Trim(PriceSet.Fields("GrpCode").Value & "")
                    End If



                    AscDesc = "ASC"
                    ' AND binds tighter than OR, so the query returns the customer's rows matching
                    ' the group or part. When PriceAs is set, it also returns the PriceAs code's
                    ' rows matching the same group or part.
                    sqlstr = "SELECT * FROM CustPrce WHERE CustCode = '" & Replace(Trim(CustSet.Fields("Custcode").Value & ""), "'", "''") & "'"
                    sqlstr &= " and ([Group]='" & Replace(GroupName, "'", "''") & "' or Part = '" & Replace(PriceSet.Fields("Part").Value & "", "'", "''") & "')"
                    If Trim(CustSet.Fields("PriceAs").Value & "") > "" Then
                        If Trim(CustSet.Fields("PriceAs").Value & "") > Trim(CustSet.Fields("Custcode").Value & "") Then
                            AscDesc = "DESC"
                        Else
                            AscDesc = "ASC"
                        End If
                        sqlstr &= " or (CustCode = '" & Replace(CustSet.Fields("PriceAs").Value & "", "'", "''") & "' and ([Group]='" & Replace(GroupName, "'", "''") & "' or Part = '" & Replace(PriceSet.Fields("Part").Value & "", "'", "''") & "'))"
                    End If

                    sqlstr &= " ORDER BY CustCode " & AscDesc & " , [Group] ASC, QtyPrice ASC"

                    CustPrceSet = ParentDb.OpenRecordset(sqlstr)

                    Dim UsePL As Integer

                    ' Val turns a blank or non-numeric quantity into 0.
                    UsePL = Val(values(OrderQtyCol))

                    Dim daPrice As Double
                    ' This seed is discarded by CalcPrice, which rebuilds the price from the
                    ' customer's PriceLvl code.
                    daPrice = Val(PriceSet.Fields("Price1").Value & "")

                    daPrice = CalcPrice(CustSet.Fields("PriceLvl").Value & "", daPrice, infoset, PriceSet, CustSet, PBSinfoset, CustPrceSet)

                    ' SpecPrice receives the ordered quantity and the CustPrce rows sorted above.
                    daPrice = SpecPrice(CustSet.Fields("PriceLvl").Value & "", daPrice, infoset, PriceSet, CustSet, PBSinfoset, CustPrceSet, UsePL)
                    values(PriceCol) = Format(daPrice, "#####0.00")

                    ' The default stock shown is the product's InStkQty as a whole number.
                    values(InStkCol) = Format(Val(PriceSet.Fields("InStkQty").Value & ""), "#####0") ' Writing available stock
                    ' With consignment on, stock is the consignment warehouse quantity less
                    ' customer-ordered and back-ordered quantities, so 20 − 5 − 3 gives 12. It is
                    ' 0 when the part has no row for that warehouse.
                    If CsgnYN = True And Stkcsgn > "" Then
                        rs.Seek("=", PriceSet.Fields("Part").Value & "", Stkcsgn)
                        If rs.NoMatch = False Then
                            values(InStkCol) = Format(Val(rs.Fields("Instkqty").Value & "") - Val(PriceSet.Fields("CustOrdQty").Value & "") - Val(PriceSet.Fields("BkOrdQty").Value & ""), "#####0")
                        Else
                            values(InStkCol) = 0
                        End If
                    End If

                    ' Closed for each row because a fresh filtered set is opened for the next
                    ' part.
                    CustPrceSet.Close()
                End If
                ' Writes the edited columns back so the output keeps the input's row and column
                ' shape.
                rows(i) = String.Join("_", values)

            Next i
            dx = String.Join("|", rows)


            infoset.Close()
            CustSet.Close()
            PriceSet.Close()
            ParentDb.Close()
            PriceDb.Close()

            Return dx

        Catch lxErrmsg As Exception
            ' Closes both databases through CloseQuietly and returns the exception text after "!
            ' ".
            CloseQuietly(ParentDb)
            CloseQuietly(PriceDb)
            Return "! " & lxErrmsg.Message
        End Try

    End Function


#End Region

#Region "Price Procedure Functions"

    ''' <summary>
    ''' Derives a price from a PriceLvl code, where the first character picks the base and the rest
    ''' is a percentage. A–F take Price1–Price6 less the percentage, and "CD" takes the higher of
    ''' Price3 and Price4 less the percentage after "CD". X, V, L and M add the percentage to a cost
    ''' instead. The incoming Cprice is ignored.
    ''' </summary>
    Private Function CalcPrice(ByVal PriceLvl As String, ByVal Cprice As String, ByVal Infoset As DAO.Recordset, ByVal ps As DAO.Recordset, ByVal custset As DAO.Recordset, _
                               ByVal pbsinfoset As DAO.Recordset, ByVal custprceset As DAO.Recordset) As Double

        Dim PriceType As String
        Dim GPPercent As Double
        Dim orginval As Double
        Dim PriceIn As String

        Cprice = 0
        ' If the code starts with a digit 1–9, the leading number is the percentage and the base
        ' stays Price1, so "15" gives Price1 less 15%.
        PriceType = Mid(PriceLvl, 1, 1)
        GPPercent = Val(Mid(PriceLvl, 2, 5))
        If Mid(PriceLvl, 1, 2) = "CD" Then GPPercent = Val(Mid(PriceLvl, 3, 5))
        If Val(Mid(PriceLvl, 1, 1)) > 0 Then '
            GPPercent = Val(Mid(PriceLvl, 1, 5))
        End If

        orginval = Val(ps.Fields("Price1").Value & "")
        If PriceType = "A" Then orginval = Val(ps.Fields("Price1").Value & "")
        If PriceType = "B" Then orginval = Val(ps.Fields("Price2").Value & "")
        If PriceType = "C" Then orginval = Val(ps.Fields("Price3").Value & "")
        If PriceType = "D" Then orginval = Val(ps.Fields("Price4").Value & "")
        If PriceType = "E" Then orginval = Val(ps.Fields("Price5").Value & "")
        If PriceType = "F" Then orginval = Val(ps.Fields("Price6").Value & "")

        ' For example, Price3 40, Price4 45 and "CD10" give 45 × 90 / 100 = 40.50.
        If Mid(PriceLvl, 1, 2) = "CD" And Val(ps.Fields("Price4").Value & "") > Val(ps.Fields("Price3").Value & "") Then orginval = Val(ps.Fields("Price4").Value & "")

        ' For example, "B10" with Price2 50 gives 50 × 90 / 100 = 45. The cost-based types below
        ' overwrite this value.
        Cprice = orginval * (100 - GPPercent) / 100

        ' X marks up the current cost when it is not below the last cost, or when
        ' CurrentCostAsBase is set, and the last cost otherwise. "X25" with CurrCost 10 and
        ' LastCost 8 gives 12.50.
        If PriceType = "X" Then
            If Val(ps.Fields("CurrCost").Value & "") >= Val(ps.Fields("LastCost").Value & "") Or pbsinfoset.Fields("CurrentCostAsBase").Value = True Then
                Cprice = Val(ps.Fields("CurrCost").Value & "") * (100 + GPPercent) / 100
            Else
                Cprice = Val(ps.Fields("LastCost").Value & "") * (100 + GPPercent) / 100
            End If


            ' With BaseCost set, the current-cost markup is used regardless. Price4 replaces it
            ' when Price4 or Price5 is below it, or when it is zero.
            If Infoset.Fields("BaseCost").Value = True Then
                Cprice = Val(ps.Fields("CurrCost").Value & "") * (100 + GPPercent) / 100
                If Val(ps.Fields("Price4").Value & "") < Cprice Or Val(ps.Fields("Price5").Value & "") < Cprice Or Cprice = 0 Then
                    Cprice = Val(ps.Fields("Price4").Value & "")
                End If
            End If
            PriceIn = ""
        End If

        ' V marks up the average cost, while L and M below mark up the last cost.
        If PriceType = "V" Then
            Cprice = Val(ps.Fields("AveCost").Value & "") * (100 + GPPercent) / 100
            PriceIn = ""
        End If

        If PriceType = "L" Or PriceType = "M" Then
            Cprice = Val(ps.Fields("LastCost").Value & "") * (100 + GPPercent) / 100
            PriceIn = ""
        End If

        ' The final value passes through Rounding with a 0.01 step before being returned as a
        ' Double.
        Cprice = Rounding(Cprice, 0.01)

        CalcPrice = Cprice

    End Function

#End Region
End Class
