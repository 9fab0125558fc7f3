' Works out the price one customer pays for one product from DAO recordsets: the product (ps), the
' customer, two settings records and the customer's special-price rows. SpecPrice starts from the
' caller's price Cprice and scans the special-price rows twice, group rules first and then part
' rules, with later matches overriding earlier ones. It then turns the surviving rule into a price
' and lets a lower in-date promotion price win. DiscPrice lets the group pass compare a pending
' discount with a fixed group price, and Rounding trims results to cents. SpecPrice moves
' custprceset's cursor, leaving it at EOF when there are rows.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Data.SqlClient
Imports System.Net.Mail
Imports System.Math
Imports CrystalDecisions.CrystalReports.Engine
Imports System.Drawing.Printing
Imports System.IO.File
Imports System.Text.RegularExpressions

Imports DAO

Partial Public Class CentralService
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Returns Cprice unchanged when the product has a fixed price, when there are no special-price
    ''' rows, or when no matching row leaves a positive base price; Temp carries the rule code and
    ''' Disc its percentage between the passes.
    ''' </summary>
    Private Function SpecPrice(ByVal PriceLvl As String, ByVal Cprice As String, ByVal Infoset As DAO.Recordset, ByVal ps As DAO.Recordset, ByVal custset As DAO.Recordset, ByVal pbsinfoset As DAO.Recordset, ByVal custprceset As DAO.Recordset, ByVal CQty As Integer) As Double

        Dim Temp, IDisc As String
        Dim Temp2, TempDisc, Disc, RefPrice As Double
        Dim FGroup, SubGr As String

        If ps!Fixprice = True Then
            Return CDbl(Cprice)
        End If
        ' The customer's price-level letter is the default code; it survives only if no
        ' special-price row sets a code, and then it only picks the promotion column.
        Temp = Mid(custset!PriceLvl & "", 1, 1)
        ' this check is performed to enable promotions. Both above and below should be consistent 
        If Infoset!PriceLVL = True Then
            ' Each row's Group is compared with this key, which comes from the product's price
            ' level, preferred supplier or group code depending on which settings flag is checked
            ' first.
            FGroup = Trim(ps!PriceLVL & "")
        Else
            If pbsinfoset!PriceBySupplier = True Then
                FGroup = Trim(ps!PrefSupp & "")
            Else
                FGroup = Trim(ps!GrpCode & "")
            End If
        End If
        SubGr = Trim(ps!Subgroup & "")
        TempDisc = 0
        If custprceset.RecordCount > 0 Then
            custprceset.MoveFirst()
            Do While Not custprceset.EOF
                ' A row applies when the ordered quantity reaches its QtyPrice break or the row
                ' has no break (0 or blank).
                If CQty >= Val(custprceset!QtyPrice & "") Or Val(custprceset!QtyPrice & "") = 0 Then
                    If Trim(custprceset!Group & "") > "" And Trim(custprceset!Disc & "") > "" And Trim(custprceset!Group & "") = Trim(FGroup) Then
                        If Trim(custprceset!SubGroup & "") = "" Or Trim(custprceset!SubGroup & "") = Trim(SubGr) Then
                            ' A group discount row resets the base to Price1 and splits Disc into
                            ' a code and a percentage: "B10" gives Temp "B" and Disc 10, while a
                            ' value starting with a digit 1 to 9, such as "15", keeps the whole
                            ' number, giving Disc 15 and Temp "1".
                            TempDisc = Val(ps!Price1 & "")
                            Temp = Mid(custprceset!Disc & "", 1, 1)
                            Disc = Val(Mid(custprceset!Disc & "", 2, 5))
                            If Val(Mid(custprceset!Disc & "", 1, 1)) > 0 Then
                                Disc = Val(Mid(custprceset!Disc & "", 1, 5))
                            End If
                            IDisc = Disc
                        End If
                    End If
                    ' A fixed group price replaces the pending rule only when nothing is pending
                    ' or it is cheaper than what DiscPrice gives for that rule; clearing Temp and
                    ' Disc makes the final formula return TempDisc unchanged.
                    If Trim(custprceset!Group & "") > "" And Val(custprceset!GrpPrice & "") > 0 And Trim(custprceset!Group & "") = FGroup Then
                        If Trim(custprceset!SubGroup & "") = "" Or Trim(custprceset!SubGroup & "") = SubGr Then
                            If TempDisc = 0 Or Val(custprceset!GrpPrice & "") < DiscPrice(Temp, Disc, TempDisc, ps) Then
                                TempDisc = Val(custprceset!GrpPrice & "")
                                Temp = ""
                                Disc = 0
                                IDisc = 0
                            End If
                        End If
                    End If
                End If
                custprceset.MoveNext()
            Loop
            ' Part rows run after all group rows, so any matching part row overrides the group
            ' result even if dearer; within one row a positive Price overrides that row's Disc.
            custprceset.MoveFirst()
            Do While Not custprceset.EOF
                If CQty >= Val(custprceset!QtyPrice & "") Or Val(custprceset!QtyPrice & "") = 0 Then
                    If Trim(custprceset!Part & "") > "" And Trim(custprceset!Part & "") = Trim(ps!Part & "") Then
                        If Trim(custprceset!Disc & "") > "" Then
                            TempDisc = Val(ps!Price1 & "")
                            Temp = Mid(custprceset!Disc & "", 1, 1)
                            Disc = Val(Mid(custprceset!Disc & "", 2, 5))
                            If Val(Mid(custprceset!Disc & "", 1, 1)) > 0 Then
                                Disc = Val(Mid(custprceset!Disc & "", 1, 5))
                            End If
                            IDisc = Disc
                        End If
                        If Val(custprceset!Price & "") > 0 Then
                            TempDisc = Val(custprceset!Price & "")
                            Temp = ""
                            Disc = 0
                            IDisc = 0
                        End If
                    End If
                End If
                custprceset.MoveNext()
            Loop
            ' Letters A to F choose Price1 to Price6 as the base before the discount, and any
            ' other code keeps TempDisc; for example Price3 20 with "C5" gives 20 * 95 / 100 = 19.
            If TempDisc > 0 Then
                If Temp = "A" Then TempDisc = Val(ps!Price1 & "")
                If Temp = "B" Then TempDisc = Val(ps!Price2 & "")
                If Temp = "C" Then TempDisc = Val(ps!Price3 & "")
                If Temp = "D" Then TempDisc = Val(ps!Price4 & "")
                If Temp = "E" Then TempDisc = Val(ps!Price5 & "")
                If Temp = "F" Then TempDisc = Val(ps!Price6 & "")
                Cprice = CStr(TempDisc * (100 - Disc) / 100)
                IDisc = Disc
                ' Cost-plus codes add Disc percent to a cost: X uses the higher of current and
                ' last cost, or current cost when CurrentCostAsBase is set; V uses average cost,
                ' and L and M use last cost. For example CurrCost 10 with "X25" gives 12.5.
                If Temp = "X" Then
                    If Val(ps!CurrCost & "") >= Val(ps!LastCost & "") Or pbsinfoset!CurrentCostAsBase = True Then
                        Cprice = Val(ps!CurrCost & "") * (100 + Disc) / 100
                    Else
                        Cprice = Val(ps!LastCost & "") * (100 + Disc) / 100
                    End If
                    ' With BaseCost set, current cost is used regardless, and the result is capped
                    ' at Price4, which is also used when the cost-plus price comes out zero.
                    If Infoset!BaseCost = True Then
                        Cprice = Val(ps!CurrCost & "") * (100 + Disc) / 100
                        If Val(ps!Price4 & "") < CDbl(Cprice) Or CDbl(Cprice) = 0 Then
                            Cprice = Val(ps!Price4 & "")
                        End If
                    End If
                    IDisc = ""
                End If
                If Temp = "V" Then
                    Cprice = Val(ps!AveCost & "") * (100 + Disc) / 100
                    IDisc = ""
                End If
                If Temp = "L" Or Temp = "M" Then
                    Cprice = Val(ps!LastCost & "") * (100 + Disc) / 100
                    IDisc = ""
                End If
                ' Prices are rounded to cents unless the PriceDecimal setting is on.
                If pbsinfoset!PriceDecimal = False Then
                    Cprice = Rounding(CDbl(Cprice), 0.01)
                End If
                If Infoset!PrntRetail = True Then
                    RefPrice = Val(ps!Price1 & "")
                    If pbsinfoset!RefpriceB = True And Left(custset!PriceLVL & "", 1) <> "A" Then
                        RefPrice = Val(ps!Price2 & "")
                    End If
                Else
                    RefPrice = TempDisc
                End If
            End If
        End If
        ' Promotion prices apply only to customers not flagged NoPromo, when the product has both
        ' promotion dates and the settings date VelvatixDate falls between them, inclusive.
        Temp2 = 0
        If custset!NoPromo = False And Trim(ps!ProstDate & "") > "" And Trim(ps!ProFinDate & "") > "" Then
            If Infoset!VelvatixDate >= ps!Prostdate And Infoset!VelvatixDate <= ps!ProFindate Then
                ' Codes sorting after "F", such as X, V, L and M, are mapped to A; digit or empty
                ' codes match no letter and keep the Promo1 default, so both end up on Promo1.
                If Temp > "F" Then
                    Temp = "A"
                End If
                Temp2 = Val(ps!Promo1 & "")
                If Temp = "A" Then Temp2 = Val(ps!Promo1 & "")
                If Temp = "B" Then Temp2 = Val(ps!Promo2 & "")
                If Temp = "C" Then Temp2 = Val(ps!Promo3 & "")
                If Temp = "D" Then Temp2 = Val(ps!Promo4 & "")
                If Temp = "E" Then Temp2 = Val(ps!Promo5 & "")
                If Temp = "F" Then Temp2 = Val(ps!Promo6 & "")
            End If
            ' A promotion can only lower the price; a zero or blank promotion column is ignored,
            ' and Temp2 stays 0 when the date is out of range.
            If Temp2 > 0 And Temp2 < CDbl(Cprice) Then
                Cprice = Temp2
                IDisc = ""
            End If
        End If
        Return CDbl(Cprice)
    End Function

    ''' <summary>
    ''' Called only from the group pass; for a code that is neither A to F nor cost-plus, the
    ''' percentage applies to TempDisc as given, so Temp "" with Disc 0 returns TempDisc itself.
    ''' </summary>
    Private Function DiscPrice(ByVal Temp As String, ByVal Disc As Double, ByVal TempDisc As Double, ByVal ps As DAO.Recordset) As Double
        ' Price a code gives as worked out after the loops; cost-plus codes keep the base price.
        If Temp = "X" Or Temp = "V" Or Temp = "L" Or Temp = "M" Then Return TempDisc
        If Temp = "A" Then TempDisc = Val(ps!Price1 & "")
        If Temp = "B" Then TempDisc = Val(ps!Price2 & "")
        If Temp = "C" Then TempDisc = Val(ps!Price3 & "")
        If Temp = "D" Then TempDisc = Val(ps!Price4 & "")
        If Temp = "E" Then TempDisc = Val(ps!Price5 & "")
        If Temp = "F" Then TempDisc = Val(ps!Price6 & "")
        Return TempDisc * (100 - Disc) / 100
    End Function

    ''' <summary>
    ''' Only 0.01 and 0.05 are recognised, compared exactly, and any other RoundTo returns Temp
    ''' unchanged. Int floors, so adding half a step first rounds positive values to the nearest
    ''' step: 12.346 gives Int(1235.1) / 100 = 12.35, and with 0.05, 3.12 gives Int(62.9) / 20 =
    ''' 3.10.
    ''' </summary>
    Private Function Rounding(ByVal Temp As Double, ByVal RoundTo As Double) As Double
        Rounding = Temp
        If RoundTo = 0.01 Then Rounding = Int((Temp + 0.005) * 100) / 100
        If RoundTo = 0.05 Then Rounding = Int((Temp + 0.025) * 20) / 20
    End Function

End Class
