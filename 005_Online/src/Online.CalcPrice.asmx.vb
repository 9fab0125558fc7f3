' Works out a customer's selling price for one product row from a price-level code. It picks a
' list price column or a cost base, applies a percentage discount or markup, adds GST where needed
' and rounds to cents. CalcPrice reads the product, customer and settings recordsets and sets the
' shared CRefPrice and CustomerDisc members as side results. TaxPC supplies the GST percentage.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports DAO
Imports System.Runtime.Serialization.Formatters.Binary
Imports M4WS = Online.M4WebService.M4WebService

Partial Public Class Online
    Inherits System.Web.Services.WebService



    Private Function CalcPrice(ByVal PriceLvl As String, ByVal Cprice As String, ByVal Infoset As Recordset, ByVal ps As Recordset, ByVal custset As Recordset, ByVal pbsinfoset As Recordset, ByVal custprceset As Recordset) As Double

        Dim custdisc As String = ""
        Cprice = 0
        ' The first character picks the price column or cost base, and the digits after it give
        ' the percentage, so "B10" takes Price2 less 10%.
        Dim p As String = Mid(PriceLvl, 1, 1)
        Dim pricep As Double = Val(Mid(PriceLvl, 2, 5))
        ' For "CD" codes the percentage starts after two letters, so "CD5" gives 5 while p stays
        ' "C".
        If Mid(PriceLvl, 1, 2) = "CD" Then pricep = Val(Mid(PriceLvl, 3, 5))

        '--ps!price1 & "" is the field Value conver to "" if NULL
        Dim Price As Double, GSTPrice As Double
        ' A code that starts with a digit is a plain discount on Price1, so "15" gives pricep 15
        ' and custdisc "15".
        If Val(Mid(PriceLvl, 1, 1)) > 0 Then
            pricep = Val(Mid(PriceLvl, 1, 5))
            custdisc = Trim(Mid(PriceLvl, 1, 5))


        End If

        Price = Val(ps!Price1 & "")
        If p = "A" Then Price = Val(ps!Price1 & "")
        If p = "B" Then Price = Val(ps!Price2 & "")
        If p = "C" Then Price = Val(ps!Price3 & "")
        If p = "D" Then Price = Val(ps!Price4 & "")
        If p = "E" Then Price = Val(ps!Price5 & "")
        If p = "F" Then Price = Val(ps!Price6 & "")

        '---this is needed to make sure the POS is using RETAIL if CD > Retail
        If Mid(PriceLvl, 1, 2) = "CD" And Val(ps!Price4 & "") > Val(ps!Price3 & "") Then Price = Val(ps!Price4 & "")


        If Infoset!PrntRetail = True Then  'Price Shows by Cash or Terms Priority
            CRefPrice = Val(ps!Price1 & "")                                             'Cash Price
            If pbsinfoset!RefpriceB = True And Left(custset!PriceLvl & "", 1) <> "A" Then    'Change to showing Terms Price if selected
                CRefPrice = Val(ps!Price2 & "")

            End If
        Else
            CRefPrice = Price
        End If

        ' Price 200 with pricep 10 gives 200*90/100 = 180.
        Cprice = (Price * (100 - pricep) / 100)

        ' Cost-based codes replace the discounted price with a markup on cost, so pricep adds
        ' instead of subtracts: cost 50 at 20 gives 60.
        If p = "X" Then
            '---Last cost or Average cost
            If Val(ps!CurrCost & "") >= Val(ps!LastCost & "") Or pbsinfoset!CurrentCostAsBase = True Then
                Cprice = Val(ps!CurrCost & "") * (100 + pricep) / 100
            Else
                Cprice = Val(ps!LastCost & "") * (100 + pricep) / 100
            End If
            If Infoset!BaseCost = True Then
                Cprice = Val(ps!CurrCost & "") * (100 + pricep) / 100
                ' The markup price falls back to Price4 when it is zero or is above Price4 or
                ' Price5.
                If Val(ps!Price4 & "") < Cprice Or Val(ps!Price5 & "") < Cprice Or Cprice = 0 Then Cprice = Val(ps!Price4 & "")
            End If
            custdisc = ""

        End If
        If p = "V" Then
            Cprice = Val(ps!AveCost & "") * (100 + pricep) / 100
            custdisc = ""
        End If
        If p = "L" Or p = "M" Then
            Cprice = Val(ps!LastCost & "") * (100 + pricep) / 100
            custdisc = ""
        End If

        If pbsinfoset!GSTIncPrice = True Then   'Calculate GST
            If Trim(UCase(custset!GSTExempt)) = False Then
                ' GST is added only to cost-based prices; list prices are used as stored.
                If p = "X" Or p = "V" Or p = "L" Or p = "M" Then
                    GSTPrice = TaxPC(ps!TaxCode & "", pbsinfoset)
                    Cprice = Cprice * ((100 + GSTPrice) / 100)
                End If
            End If
        End If

        CustomerDisc = custdisc

        Cprice = Rounding(Cprice, 0.01)
        Return Cprice

    End Function

    Private Function TaxPC(ByVal TaxCode As String, ByVal pbsinfoset As Recordset) As Double

        Dim TaxRate As Double = Val(pbsinfoset!TaxRateG & "")
        ' Code "F" is zero-rated; any other code, blank included, uses TaxRateG.
        If TaxCode = "F" Then TaxRate = 0
        If TaxCode = "G" Then TaxRate = Val(pbsinfoset!TaxRateG & "")
        TaxPC = TaxRate

    End Function


End Class
