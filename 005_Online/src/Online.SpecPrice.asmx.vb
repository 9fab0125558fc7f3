' Works out a customer's special unit price for one stock item from DAO recordsets: the item row,
' the customer row, two settings rows and the customer's special-price rules. SpecPrice first
' applies group and subgroup rules, then part rules, then turns the winning base price, price
' letter and percentage into a price, and finally lets a live promotion undercut it. DiscPrice
' supplies the value a group fixed price must beat to replace a group discount. Besides its return
' value, SpecPrice may set the class member CRefPrice and sets CustomerDisc, so callers read those
' after the call; a non-empty rule recordset is left at EOF.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Data.SqlClient
Imports System.Data.SqlServerCe
Imports Online.SandardFunctions
Imports Online.TS_Module.ZalriroSched
Imports System.Text.RegularExpressions
Imports Online.DepartmentsDB
Imports Online.Logon
Imports Infragistics.WebUI.UltraWebGrid
Imports System.Web
Imports Online.LogonVB
Imports Utility.Strings

Partial Public Class Online
    Inherits System.Web.Services.WebService
    ''' <summary>
    ''' Cprice is the caller's current price and comes back unchanged when no rule or promotion
    ''' beats it; CQty is tested against each rule's QtyPrice, and rules are dated against the
    ''' settings date pbsdate, not the clock.
    ''' </summary>
    Private Function SpecPrice(ByVal PriceLvl As String, ByVal Cprice As String, ByVal Infoset As DAO.Recordset, ByVal ps As DAO.Recordset, _
                               ByVal custset As DAO.Recordset, ByVal pbsinfoset As DAO.Recordset, ByVal custprceset As DAO.Recordset, _
                               ByVal CQty As Integer) As Double 'SpecialPrice

        ' Holds the discount text later copied to CustomerDisc: it becomes empty for cost-based
        ' prices and promotions, and 0 for rule fixed prices.
        Dim customer As String = ""
        Dim discamount As Double
        Dim plevel, subgroup As String
        Dim tdat1 As Date
        Dim newdate As Boolean
        Dim restr As String = ""
        Dim [cdate] As Date
        Dim CFPrice As Double
        Dim level As String
        Dim taxRate As Double
        Dim rdat, sdat As Date

        ' Fixed-price items skip every rule and promotion and leave CustomerDisc and CRefPrice
        ' untouched.
        If ps.Fields("Fixprice").Value = True Then
            Return Cprice
        End If

        ' The customer's own level letter stays in effect for the promotion lookup when no rule
        ' changes it.
        level = Mid(custset.Fields("PriceLVL").Value & "", 1, 1)
        ' plevel is the key a rule's Group must equal: the item's price level, preferred supplier
        ' or group code, depending on two settings flags.
        If Infoset.Fields("PriceLvl").Value = True Then
            plevel = Trim(ps.Fields("PriceLvl").Value & "")
        Else
            If pbsinfoset.Fields("PriceBySupplier").Value = True Then
                plevel = Trim(ps.Fields("PrefSupp").Value & "")
            Else
                plevel = Trim(ps.Fields("GrpCode").Value & "")
            End If
        End If
        subgroup = Trim(ps.Fields("SubGroup").Value & "")

        CFPrice = 0
        newdate = False
        [cdate] = Infoset.Fields("pbsdate").Value

        If custprceset.RecordCount > 0 Then
            ' Each pass leaves the cursor at EOF, so each must start with MoveFirst.
            custprceset.MoveFirst()
            Do While Not custprceset.EOF
                newdate = False
                ' Blank or non-date StartDate or EndDate leaves that side open. A rule ending the
                ' day before pbsdate gives DateDiff -1 and is skipped; one ending on pbsdate gives
                ' 0 and is kept.
                If Microsoft.VisualBasic.IsDate(custprceset.Fields("EndDate").Value) = True Then
                    tdat1 = custprceset.Fields("EndDate").Value
                    If DateDiff("d", [cdate], tdat1) < 0 Then newdate = True
                End If
                If Microsoft.VisualBasic.IsDate(custprceset.Fields("StartDate").Value) = True Then
                    tdat1 = custprceset.Fields("StartDate").Value
                    If DateDiff("d", [cdate], tdat1) > 0 Then newdate = True
                End If
                If newdate = False Then
                    ' A QtyPrice of 1 or less, including blank (Val gives 0), applies at any
                    ' quantity; QtyPrice 10 with CQty 6 is skipped.
                    If CQty >= Val(custprceset.Fields("QtyPrice").Value & "") Or Val(custprceset.Fields("QtyPrice").Value & "") <= 1 Then
                        ' Group discount rule. "B10" gives level B and 10 percent off Price2; a
                        ' leading nonzero digit means a plain percentage, so "15" gives level "1"
                        ' and 15 percent off Price1. A later matching row overrides an earlier
                        ' one.
                        If Trim(custprceset.Fields("Group").Value & "") > "" And Trim(custprceset.Fields("Disc").Value & "") > "" And Trim(custprceset.Fields("Group").Value & "") = Trim(plevel) Then
                            If Trim(custprceset.Fields("SubGroup").Value & "") = "" Or Trim(custprceset.Fields("SubGroup").Value & "") = Trim(subgroup) Then
                                CFPrice = Val(ps.Fields("Price1").Value & "")
                                level = Mid(custprceset.Fields("Disc").Value & "", 1, 1)
                                discamount = Val(Mid(custprceset.Fields("Disc").Value & "", 2, 5))
                                If Val(Mid(custprceset.Fields("Disc").Value & "", 1, 1)) > 0 Then
                                    discamount = Val(Mid(custprceset.Fields("Disc").Value & "", 1, 5))
                                End If
                                customer = discamount
                                restr = Trim(custprceset.Fields("RefPrice").Value & "")
                            End If
                        End If
                        ' A group fixed price wins when nothing is set yet or it is below the
                        ' discounted price: GrpPrice 40 against "B10" on a Price2 of 50 (45) wins.
                        ' Clearing level and discamount makes it apply as is.
                        If Trim(custprceset.Fields("Group").Value & "") > "" And Val(custprceset.Fields("GrpPrice").Value & "") > 0 And Trim(custprceset.Fields("Group").Value & "") = plevel Then
                            If Trim(custprceset.Fields("SubGroup").Value & "") = "" Or Trim(custprceset.Fields("SubGroup").Value & "") = subgroup Then
                                If CFPrice = 0 Or Val(custprceset.Fields("GrpPrice").Value & "") < DiscPrice(level, discamount, CFPrice, ps) Then
                                    CFPrice = Val(custprceset.Fields("GrpPrice").Value & "")
                                    level = ""
                                    discamount = 0
                                    customer = 0
                                    restr = Trim(custprceset.Fields("RefPrice").Value & "")
                                End If
                            End If
                        End If
                    End If
                End If
                custprceset.MoveNext()
            Loop
            ' Part rules run after the group pass, so any matching part row overrides the group
            ' outcome.
            custprceset.MoveFirst()
            Do While Not custprceset.EOF
                newdate = False
                If Microsoft.VisualBasic.IsDate(custprceset.Fields("EndDate").Value) = True Then
                    tdat1 = custprceset.Fields("EndDate").Value
                    If DateDiff("d", [cdate], tdat1) < 0 Then newdate = True
                End If
                If Microsoft.VisualBasic.IsDate(custprceset.Fields("StartDate").Value) = True Then
                    tdat1 = custprceset.Fields("StartDate").Value
                    If DateDiff("d", [cdate], tdat1) > 0 Then newdate = True
                End If
                If newdate = False Then
                    If CQty >= Val(custprceset.Fields("QtyPrice").Value & "") Or Val(custprceset.Fields("QtyPrice").Value & "") <= 1 Then
                        If Trim(custprceset.Fields("Part").Value & "") > "" And Trim(custprceset.Fields("Part").Value & "") = Trim(ps.Fields("Part").Value & "") Then
                            If Trim(custprceset.Fields("Disc").Value & "") > "" Then
                                CFPrice = Val(ps.Fields("Price1").Value & "")
                                level = Mid(custprceset.Fields("Disc").Value & "", 1, 1)
                                discamount = Val(Mid(custprceset.Fields("Disc").Value & "", 2, 5))
                                If Val(Mid(custprceset.Fields("Disc").Value & "", 1, 1)) > 0 Then
                                    discamount = Val(Mid(custprceset.Fields("Disc").Value & "", 1, 5))
                                End If
                                customer = discamount
                            End If
                            ' Within one part row, a positive Price beats its Disc. restr is taken
                            ' even when blank, which drops an earlier group RefPrice.
                            If Val(custprceset.Fields("Price").Value & "") > 0 Then
                                CFPrice = Val(custprceset.Fields("Price").Value & "")
                                level = ""
                                discamount = 0
                                customer = 0
                            End If
                            restr = Trim(custprceset.Fields("RefPrice").Value & "")
                        End If
                    End If
                End If
                custprceset.MoveNext()
            Loop
            ' CFPrice stays 0 when no rule matched, leaving Cprice as passed in.
            If CFPrice > 0 Then
                If level = "A" Then CFPrice = Val(ps.Fields("Price1").Value & "")
                If level = "B" Then CFPrice = Val(ps.Fields("Price2").Value & "")
                If level = "C" Then CFPrice = Val(ps.Fields("Price3").Value & "")
                If level = "D" Then CFPrice = Val(ps.Fields("Price4").Value & "")
                If level = "E" Then CFPrice = Val(ps.Fields("Price5").Value & "")
                If level = "F" Then CFPrice = Val(ps.Fields("Price6").Value & "")
                ' Example: level B, Price2 50, discamount 10 gives 45. Digit levels keep Price1
                ' and an empty level keeps the fixed price at 0 percent.
                Cprice = (CFPrice * (100 - discamount)) / 100
                customer = discamount
                ' For cost levels discamount is a markup: "X20" on a cost of 10 gives 12. Last
                ' cost is used when it is above current cost, unless CurrentCostAsBase is set.
                If level = "X" Then
                    If Val(ps.Fields("CurrCost").Value & "") >= Val(ps.Fields("LastCost").Value & "") Or _
                        pbsinfoset.Fields("CurrentCostAsBase").Value = True Then
                        Cprice = (Val(ps.Fields("CurrCost").Value & "") * (100 + discamount)) / 100
                    Else
                        Cprice = (Val(ps.Fields("LastCost").Value & "") * (100 + discamount)) / 100
                    End If

                    ' BaseCost forces current cost and caps the result at Price4; a zero result
                    ' also falls back to Price4.
                    If Infoset.Fields("BaseCost").Value = True Then
                        Cprice = (Val(ps.Fields("CurrCost").Value & "") * (100 + discamount)) / 100
                        If Val(ps.Fields("Price4").Value & "") < Cprice Or Cprice = 0 Then
                            Cprice = Val(ps.Fields("Price4").Value & "")
                        End If
                    End If
                    customer = ""
                End If
                If level = "V" Then
                    Cprice = (Val(ps.Fields("AveCost").Value & "") * (100 + discamount)) / 100
                    customer = ""
                End If
                If level = "L" Or level = "M" Then
                    Cprice = (Val(ps.Fields("LastCost").Value & "") * (100 + discamount)) / 100
                    customer = ""
                End If
                ' Only cost-based prices get tax added, and only for non-exempt customers when
                ' GSTIncPrice is set: 12 at a 10 percent rate becomes 13.2. Letter prices are left
                ' alone.
                If pbsinfoset.Fields("GSTIncPrice").Value = True Then
                    If Not CBool(Trim(UCase(custset.Fields("GSTExempt").Value))) Then
                        If level = "X" Or level = "V" Or level = "L" Or level = "M" Then
                            taxRate = TaxPC(ps.Fields("TaxCode").Value & "", pbsinfoset)
                            Cprice = Cprice * ((100 + taxRate) / 100)
                        End If
                    End If
                End If
                ' Rounding gets step 0.01 only when PriceDecimal is off.
                If pbsinfoset.Fields("PriceDecimal").Value = False Then Cprice = Rounding(Cprice, 0.01)

                ' With PrntRetail the reference price is Price1, or Price2 when RefpriceB is set
                ' and the customer's level is not A. Otherwise it is the base price before
                ' discount.
                If Infoset.Fields("PrntRetail").Value = True Then
                    CRefPrice = Val(ps.Fields("Price1").Value & "")
                    If (pbsinfoset.Fields("RefpriceB").Value = True) And (Left(custset.Fields("PriceLvl").Value & "", 1) <> "A") Then
                        CRefPrice = Val(ps.Fields("Price2").Value & "")
                    End If
                Else
                    CRefPrice = CFPrice
                End If
            End If
        End If

        ' The last matching rule's RefPrice overrides CRefPrice. A plain number is used as is;
        ' otherwise it is a letter and a percent. "P25" on a Cprice of 40 gives 50 (before any
        ' promotion); "C10" gives Price3 less 10 percent.
        If restr > "" Then
            If Val(restr) > 0 Then
                CRefPrice = Val(restr)
            Else
                Dim level1, num
                level1 = Mid(restr, 1, 1)
                num = Val(Mid(restr, 2, 5))
                If level1 = "P" Then
                    CRefPrice = (Cprice * (100 + num)) / 100
                End If
                If level1 = "X" Then
                    ' And binds tighter than Or: current cost is used when POS is set and current
                    ' cost is at least last cost, or whenever CurrentCostAsBase is set.
                    If (pbsinfoset.Fields("POS").Value = True) And (Val(ps.Fields("CurrCost").Value & "") >= Val(ps.Fields("LastCost").Value & "")) Or _
                        (pbsinfoset.Fields("CurrentCostAsBase").Value = True) Then
                        CRefPrice = (Val(ps.Fields("CurrCost").Value & "") * (100 + num)) / 100
                    Else
                        CRefPrice = (Val(ps.Fields("LastCost").Value & "") * (100 + num)) / 100
                    End If
                End If
                If level1 = "A" Then
                    CRefPrice = (Val(ps.Fields("Price1").Value & "") * (100 - num)) / 100
                End If
                If level1 = "B" Then
                    CRefPrice = (Val(ps.Fields("Price2").Value & "") * (100 - num)) / 100
                End If
                If level1 = "C" Then
                    CRefPrice = (Val(ps.Fields("Price3").Value & "") * (100 - num)) / 100
                End If
                If level1 = "D" Then
                    CRefPrice = (Val(ps.Fields("Price4").Value & "") * (100 - num)) / 100
                End If
                If level1 = "E" Then
                    CRefPrice = (Val(ps.Fields("Price5").Value & "") * (100 - num)) / 100
                End If
                If level1 = "F" Then
                    CRefPrice = (Val(ps.Fields("Price6").Value & "") * (100 - num)) / 100
                End If
            End If
        End If
        Dim Promo As Double = 0

        ' Promotions need a customer not flagged NoPromo and both dates valid; pbsdate on either
        ' end date counts as inside the window.
        If custset.Fields("NoPromo").Value = False And _
            Microsoft.VisualBasic.IsDate(ps.Fields("ProstDate").Value & "") And Microsoft.VisualBasic.IsDate(ps.Fields("ProFinDate").Value & "") Then
            rdat = ps.Fields("ProstDate").Value
            sdat = ps.Fields("ProFinDate").Value
            If Date.Compare([cdate], rdat) >= 0 And Date.Compare([cdate], sdat) <= 0 Then
                ' Letters G to K, by string order, map to A. Digits, empty, X, V, L and M keep the
                ' Promo1 default.
                If level > "F" And level < "L" Then level = "A"
                Promo = Val(ps.Fields("Promo1").Value & "")
                If level = "A" Then Promo = Val(ps.Fields("Promo1").Value & "")
                If level = "B" Then Promo = Val(ps.Fields("Promo2").Value & "")
                If level = "C" Then Promo = Val(ps.Fields("Promo3").Value & "")
                If level = "D" Then Promo = Val(ps.Fields("Promo4").Value & "")
                If level = "E" Then Promo = Val(ps.Fields("Promo5").Value & "")
                If level = "F" Then Promo = Val(ps.Fields("Promo6").Value & "")
            End If
            ' A promotion only replaces a positive, lower price, and clears the discount text.
            If Promo > 0 And Promo < Cprice Then
                Cprice = Promo
                customer = ""
            End If
        End If
        ' Every path past the fixed-price check sets CustomerDisc.
        CustomerDisc = customer
        Return Cprice

    End Function

    Private Function DiscPrice(ByVal level As String, ByVal discamount As Double, ByVal CFPrice As Double, ByVal ps As DAO.Recordset) As Double
        ' Price the level and discount give as worked out after the loops; cost-plus levels keep the base price.
        If level = "X" Or level = "V" Or level = "L" Or level = "M" Then Return CFPrice
        ' The letter's position in "ABCDEF" names the column, so "C" gives Price3. Empty level is
        ' guarded because InStr returns 1 for an empty search string; digit levels give 0 and keep
        ' CFPrice.
        If level <> "" And InStr("ABCDEF", level) > 0 Then CFPrice = Val(ps.Fields("Price" & InStr("ABCDEF", level)).Value & "")
        ' Example: Price3 40 with discamount 10 gives 36.
        Return CFPrice * (100 - discamount) / 100
    End Function

End Class
