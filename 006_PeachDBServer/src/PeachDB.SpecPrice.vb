' Works out the price one customer pays for one product at a given quantity, reading the product
' (ps), the customer (custset), two settings records (Infoset, pbsinfoset) and the customer's
' special-price rows (custprceset). SpecPrice scans the special rows twice: group and subgroup
' rows first, then part rows, which override them. The chosen code and percent are then turned
' into a price, a reference price is set, and a running promotion can lower the result. Besides
' the return value it sets the members CRefPrice and CustomerDisc. DiscPrice serves only the group
' pass, to compare a fixed group price with a discount found earlier.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports VB = Microsoft.VisualBasic
Imports Microsoft.Win32
Imports System.Security.Cryptography
Imports System.Text.UTF8Encoding
Partial Public Class PeachDB
#Region "Pricing functions"

    ''' <summary>
    ''' Cprice is the fallback price and is returned unchanged when no special row gives a base
    ''' price above zero. Because Option Strict is off, the String parameter also takes the numeric
    ''' results assigned below.
    ''' </summary>
    Private Function SpecPrice(ByVal PriceLvl As String, ByVal Cprice As String, ByVal Infoset As DAO.Recordset, _
                               ByVal ps As DAO.Recordset, ByVal custset As DAO.Recordset, ByVal pbsinfoset As DAO.Recordset, _
                                ByVal custprceset As DAO.Recordset, ByVal CQty As Integer) As Double
        Dim CDisc As String
        Dim Band As String = ""
        Dim tempdisc1 As Double
        Dim Group As String
        Dim CSubG As String
        Dim tempdisc3 As Double
        Dim tempDate, todaysdate As Date
        Dim RefCode, refPercent As Object
        Dim gprice1 As Double
        Dim Enddate, StartDate As Date
        Dim bAccept As Boolean
        Dim tempprice As String = ""

        ' A fixed-price product skips all special and promo pricing. CustomerDisc and CRefPrice
        ' are left untouched on this path.
        If ps.Fields("Fixprice").Value = True Then Return Cprice
        'set price as category 1, Override by cust trans 
        CDisc = Mid(custset.Fields("PriceLVL").Value & "", 1, 1)
        ' The key compared with each row's Group field is the product's price level, its preferred
        ' supplier or its group code, depending on the settings.
        If Infoset.Fields("PriceLvl").Value = True Then
            Group = Trim(ps.Fields("PriceLvl").Value & "")
        Else

            If pbsinfoset.Fields("PriceBySupplier").Value = True Then
                Group = Trim(ps.Fields("PrefSupp").Value & "")
            Else
                Group = Trim(ps.Fields("GrpCode").Value & "")
            End If
        End If
        CSubG = Trim(ps.Fields("SubGroup").Value & "")

        tempdisc3 = 0


        bAccept = False
        ' Date checks use the system date stored in Infoset, not the machine clock.
        todaysdate = CDate(Infoset.Fields("pbsdate").Value)
        ' The recordset is walked with MoveFirst/MoveNext and left at EOF. A caller that reads it
        ' afterwards must reposition it.
        If custprceset.RecordCount > 0 Then
            custprceset.MoveFirst()
            Do While Not custprceset.EOF
                bAccept = False
                ' When bAccept ends True the row is skipped: its end date is before today or its
                ' start date is after today. A field that is not a date puts no limit on that
                ' side.
                If IsDate(custprceset.Fields("EndDate").Value) Then
                    Enddate = CDate(custprceset.Fields("EndDate").Value)
                    If VB.DateDiff("d", todaysdate, Enddate) < 0 Then
                        bAccept = True
                    End If
                End If
                If IsDate(custprceset.Fields("StartDate").Value) = True Then
                    StartDate = CDate(custprceset.Fields("StartDate").Value)
                    If VB.DateDiff("d", todaysdate, StartDate) > 0 Then
                        bAccept = True
                    End If
                End If
                If Not bAccept Then
                    ' A blank or 1 QtyPrice gives Val 0 or 1, so the row applies to any quantity.
                    ' With QtyPrice 10, an order of 6 skips the row.
                    If CQty >= VB.Val(custprceset.Fields("QtyPrice").Value & "") Or VB.Val(custprceset.Fields("QtyPrice").Value & "") <= 1 Then

                        If Trim(custprceset.Fields("Group").Value & "") > "" And Trim(custprceset.Fields("Disc").Value & "") > "" And Trim(custprceset.Fields("Group").Value & "") = Trim(Group) Then

                            If Trim(custprceset.Fields("SubGroup").Value & "") = "" Or Trim(custprceset.Fields("SubGroup").Value & "") = Trim(CSubG) Then
                                tempdisc3 = VB.Val(ps.Fields("Price1").Value & "")
                                ' The Disc field is a code letter followed by a percent. "B10"
                                ' gives CDisc "B" and 10 percent. "15" starts with a digit, so the
                                ' percent is read from the first character and becomes 15, and
                                ' CDisc "1" later keeps Price1 as the base.
                                CDisc = Mid(custprceset.Fields("Disc").Value & "", 1, 1)
                                tempdisc1 = VB.Val(Mid(custprceset.Fields("Disc").Value & "", 2, 5))
                                If VB.Val(Mid(custprceset.Fields("Disc").Value & "", 1, 1)) > 0 Then tempdisc1 = VB.Val(Mid(custprceset.Fields("Disc").Value & "", 1, 5))
                                ' Band holds the discount percent as text for CustomerDisc.
                                Band = tempdisc1
                                tempprice = Trim(custprceset.Fields("RefPrice").Value & "")
                                'band = set markup band
                            End If
                        End If

                        ' A later Disc row overwrites earlier results unconditionally. A fixed
                        ' group price wins only if nothing is set yet or it is below the price
                        ' the code set so far gives.
                        If Trim(custprceset.Fields("Group").Value & "") > "" And VB.Val(custprceset.Fields("GrpPrice").Value & "") > 0 And Trim(custprceset.Fields("Group").Value & "") = Group Then

                            If Trim(custprceset.Fields("SubGroup").Value & "") = "" Or Trim(custprceset.Fields("SubGroup").Value & "") = CSubG Then
                                ' Example: a Disc row "C5" was seen earlier and Price3 is 30, so
                                ' DiscPrice gives 28.5. A GrpPrice of 25 then replaces it, while
                                ' 29 does not.
                                If tempdisc3 = 0 Or VB.Val(custprceset.Fields("GrpPrice").Value & "") < DiscPrice(CDisc, tempdisc1, tempdisc3, ps) Then
                                    tempdisc3 = VB.Val(custprceset.Fields("GrpPrice").Value & "")
                                    CDisc = ""
                                    tempdisc1 = 0
                                    ' Band = 0 stores "0", which shows a fixed price with no
                                    ' percent.
                                    Band = 0
                                    tempprice = Trim(custprceset.Fields("RefPrice").Value & "")
                                End If
                            End If
                        End If
                    End If
                End If
                custprceset.MoveNext()
            Loop

            ' The part pass runs after the group pass, so a matching part row replaces any group
            ' result. Among part rows the last match wins.
            custprceset.MoveFirst()
            Do While Not custprceset.EOF
                bAccept = False
                If IsDate(custprceset.Fields("EndDate").Value) Then
                    Enddate = CDate(custprceset.Fields("EndDate").Value)
                    If VB.DateDiff("d", todaysdate, Enddate) < 0 Then
                        bAccept = True
                    End If
                End If
                If IsDate(custprceset.Fields("StartDate").Value) = True Then
                    StartDate = CDate(custprceset.Fields("StartDate").Value)
                    If VB.DateDiff("d", todaysdate, StartDate) > 0 Then
                        bAccept = True
                    End If
                End If
                If Not bAccept Then
                    If CQty >= VB.Val(custprceset.Fields("QtyPrice").Value & "") Or VB.Val(custprceset.Fields("QtyPrice").Value & "") <= 1 Then

                        If Trim(custprceset.Fields("Part").Value & "") > "" And Trim(custprceset.Fields("Part").Value & "") = Trim(ps.Fields("Part").Value & "") Then
                            If Trim(custprceset.Fields("Disc").Value & "") > "" Then

                                tempdisc3 = VB.Val(ps.Fields("Price1").Value & "")
                                CDisc = Mid(custprceset.Fields("Disc").Value & "", 1, 1)
                                tempdisc1 = VB.Val(Mid(custprceset.Fields("Disc").Value & "", 2, 5))
                                If VB.Val(Mid(custprceset.Fields("Disc").Value & "", 1, 1)) > 0 Then tempdisc1 = VB.Val(Mid(custprceset.Fields("Disc").Value & "", 1, 5))
                                Band = tempdisc1
                            End If
                            ' In the same row a positive Price is applied after Disc, so the fixed
                            ' price wins over the discount code.
                            If VB.Val(custprceset.Fields("Price").Value & "") > 0 Then
                                tempdisc3 = VB.Val(custprceset.Fields("Price").Value & "")
                                CDisc = ""
                                tempdisc1 = 0
                                Band = 0
                            End If
                            'band = set markup band
                            tempprice = Trim(custprceset.Fields("RefPrice").Value & "")
                        End If
                    End If
                End If
                custprceset.MoveNext()
            Loop
            ' A zero tempdisc3 means no row set a base price, or the base Price1 was 0. The
            ' passed-in Cprice then goes on to the reference and promo steps.
            If tempdisc3 > 0 Then
                If CDisc = "A" Then
                    tempdisc3 = VB.Val(ps.Fields("Price1").Value & "")
                End If
                If CDisc = "B" Then
                    tempdisc3 = VB.Val(ps.Fields("Price2").Value & "")
                End If
                If CDisc = "C" Then
                    tempdisc3 = VB.Val(ps.Fields("Price3").Value & "")
                End If
                If CDisc = "D" Then
                    tempdisc3 = VB.Val(ps.Fields("Price4").Value & "")
                End If
                If CDisc = "E" Then
                    tempdisc3 = VB.Val(ps.Fields("Price5").Value & "")
                End If
                If CDisc = "F" Then
                    tempdisc3 = VB.Val(ps.Fields("Price6").Value & "")
                End If

                ' Example: code "B10" with Price2 = 50 gives 50 * 90 / 100 = 45.
                Cprice = tempdisc3 * (100 - tempdisc1) / 100

                Band = CStr(tempdisc1)
                ' For cost-plus codes the percent is a markup. "X20" on a current cost of 10 that
                ' is not below last cost gives 12, replacing the discounted figure above.
                If CDisc = "X" Then
                    If VB.Val(ps.Fields("CurrCost").Value & "") >= VB.Val(ps.Fields("LastCost").Value & "") Or pbsinfoset.Fields("CurrentCostAsBase").Value = True Then
                        Cprice = VB.Val(ps.Fields("CurrCost").Value & "") * (100 + tempdisc1) / 100
                    Else
                        Cprice = VB.Val(ps.Fields("LastCost").Value & "") * (100 + tempdisc1) / 100
                    End If

                    ' With BaseCost on, the markup always uses current cost. It is capped at
                    ' Price4, and Price4 is also used when the result is 0.
                    If Infoset.Fields("BaseCost").Value = True Then
                        Cprice = VB.Val(ps.Fields("CurrCost").Value & "") * (100 + tempdisc1) / 100
                        If VB.Val(ps.Fields("Price4").Value & "") < CDbl(Cprice) Or CDbl(Cprice) = 0 Then
                            Cprice = VB.Val(ps.Fields("Price4").Value & "")
                        End If
                    End If
                    Band = ""
                End If
                If CDisc = "V" Then
                    Cprice = VB.Val(ps.Fields("AveCost").Value & "") * (100 + tempdisc1) / 100
                    Band = ""
                End If
                If CDisc = "L" Or CDisc = "M" Then
                    Cprice = VB.Val(ps.Fields("LastCost").Value & "") * (100 + tempdisc1) / 100
                    Band = ""
                End If

                ' Tax is added only to cost-plus codes. Letter bands and numeric codes get no tax
                ' here. TaxPC's result is applied as a percent, so 15 turns 12 into 13.8.
                If pbsinfoset.Fields("GSTIncPrice").Value = True Then
                    If Not CBool(Trim(UCase(custset.Fields("GSTExempt").Value))) Then
                        If CDisc = "X" Or CDisc = "V" Or CDisc = "L" Or CDisc = "M" Then
                            gprice1 = TaxPC(ps.Fields("TaxCode").Value & "", pbsinfoset)
                            Cprice = CDbl(Cprice) * ((100 + gprice1) / 100)
                        End If

                    End If
                End If
                ' Rounding is called with step 0.01 only when decimal pricing is off.
                If pbsinfoset.Fields("PriceDecimal").Value = False Then
                    Cprice = Rounding(CDbl(Cprice), 0.01)
                End If
                ' With PrntRetail on, the reference price is Price1. Price2 is used instead when
                ' RefpriceB is set and the customer's level does not start with "A".
                If Infoset.Fields("PrntRetail").Value = True Then
                    CRefPrice = VB.Val(ps.Fields("Price1").Value & "")
                    If pbsinfoset.Fields("RefpriceB").Value = True And Not (Left((custset.Fields("PriceLvl").Value & ""), 1) = "A") Then
                        CRefPrice = VB.Val(ps.Fields("Price2").Value & "")
                    End If
                Else
                    CRefPrice = tempdisc3
                End If
            End If
        End If

        ' RefPrice from the last matched row overrides CRefPrice. This runs even when no base
        ' price was set above.
        If tempprice > "" Then
            ' A plain number is used as is. "A10" has Val 0, so it falls through to the code
            ' branch.
            If VB.Val(tempprice) > 0 Then
                CRefPrice = VB.Val(tempprice)
            Else
                RefCode = Mid(tempprice, 1, 1)
                refPercent = VB.Val(Mid(tempprice, 2, 5))
                If RefCode = "P" Then
                    ' Example: "P10" with Cprice 45 gives 49.5, a markup on the final price before
                    ' promo.
                    CRefPrice = (Cprice * (100 + refPercent)) / 100
                End If
                If RefCode = "X" Then
                    ' And binds tighter than Or. Current cost is used when POS is on and current
                    ' cost is not below last cost, or whenever CurrentCostAsBase is on.
                    If pbsinfoset.Fields("POS").Value = True And (VB.Val(ps.Fields("CurrCost").Value & "") >= VB.Val(ps.Fields("LastCost").Value & "")) Or pbsinfoset.Fields("CurrentCostAsBase").Value = True Then
                        CRefPrice = (VB.Val(ps.Fields("CurrCost").Value & "") * (100 + refPercent)) / 100
                    Else
                        CRefPrice = (VB.Val(ps.Fields("LastCost").Value & "") * (100 + refPercent)) / 100
                    End If
                End If
                If RefCode = "A" Then
                    ' Letter codes discount the matching band. "A10" with Price1 = 40 gives 36.
                    CRefPrice = VB.Val(ps.Fields("Price1").Value & "") * (100 - refPercent) / 100
                End If
                If RefCode = "B" Then
                    CRefPrice = VB.Val(ps.Fields("Price2").Value & "") * (100 - refPercent) / 100
                End If
                If RefCode = "C" Then
                    CRefPrice = VB.Val(ps.Fields("Price3").Value & "") * (100 - refPercent) / 100
                End If
                If RefCode = "D" Then
                    CRefPrice = VB.Val(ps.Fields("Price4").Value & "") * (100 - refPercent) / 100
                End If
                If RefCode = "E" Then
                    CRefPrice = VB.Val(ps.Fields("Price5").Value & "") * (100 - refPercent) / 100
                End If
                If RefCode = "F" Then
                    CRefPrice = VB.Val(ps.Fields("Price6").Value & "") * (100 - refPercent) / 100
                End If
            End If
        End If
        'promo pricing 
        gprice1 = 0

        ' Promo applies only when the customer allows it and both promo dates parse. The range
        ' check includes both the start and the finish day.
        If custset.Fields("NoPromo").Value = False And IsDate(ps.Fields("ProstDate").Value & "") And IsDate(ps.Fields("ProFinDate").Value & "") Then

            tempDate = CDate(ps.Fields("ProstDate").Value)
            Enddate = CDate(ps.Fields("ProFinDate").Value)
            If (todaysdate >= tempDate And todaysdate <= Enddate) Then
                ' String comparison maps codes G to K to band A. Codes such as "X" or a digit
                ' match no letter below, so they keep the Promo1 default set next.
                If CDisc > "F" And CDisc < "L" Then CDisc = "A"
                gprice1 = VB.Val(ps.Fields("Promo1").Value & "")
                If CDisc = "A" Then
                    gprice1 = VB.Val(ps.Fields("Promo1").Value & "")
                End If
                If CDisc = "B" Then
                    gprice1 = VB.Val(ps.Fields("Promo2").Value & "")
                End If
                If CDisc = "C" Then
                    gprice1 = VB.Val(ps.Fields("Promo3").Value & "")
                End If
                If CDisc = "D" Then
                    gprice1 = VB.Val(ps.Fields("Promo4").Value & "")
                End If
                If CDisc = "E" Then
                    gprice1 = VB.Val(ps.Fields("Promo5").Value & "")
                End If
                If CDisc = "F" Then
                    gprice1 = VB.Val(ps.Fields("Promo6").Value & "")
                End If
            End If
            ' A promo price replaces the current one only if it is positive and lower. Band is
            ' cleared, so CustomerDisc shows no percent.
            If gprice1 > 0 And gprice1 < Cprice Then
                Cprice = gprice1
                Band = ""
            End If
        End If

        ' CustomerDisc gets the percent text, "0" for a fixed price, or "" for cost-plus and promo
        ' results.
        CustomerDisc = Band
        'Price of Product Customer
        Return Cprice
    End Function

    ''' <summary>
    ''' Gives the price a discount code would yield, using the same band lookup and percent formula
    ''' as the end of SpecPrice. DiscPrice("C", 5, 40, ps) with Price3 = 30 returns 28.5. A code
    ''' outside A–F and the cost-plus set keeps tempdisc3 as the base.
    ''' </summary>
    Private Function DiscPrice(ByVal CDisc As String, ByVal tempdisc1 As Double, ByVal tempdisc3 As Double, ByVal ps As DAO.Recordset) As Double
        ' Price a code gives as worked out after the loops; cost-plus codes keep the base price.
        If CDisc = "X" Or CDisc = "V" Or CDisc = "L" Or CDisc = "M" Then Return tempdisc3
        If CDisc = "A" Then tempdisc3 = VB.Val(ps.Fields("Price1").Value & "")
        If CDisc = "B" Then tempdisc3 = VB.Val(ps.Fields("Price2").Value & "")
        If CDisc = "C" Then tempdisc3 = VB.Val(ps.Fields("Price3").Value & "")
        If CDisc = "D" Then tempdisc3 = VB.Val(ps.Fields("Price4").Value & "")
        If CDisc = "E" Then tempdisc3 = VB.Val(ps.Fields("Price5").Value & "")
        If CDisc = "F" Then tempdisc3 = VB.Val(ps.Fields("Price6").Value & "")
        Return tempdisc3 * (100 - tempdisc1) / 100
    End Function
#End Region

End Class
