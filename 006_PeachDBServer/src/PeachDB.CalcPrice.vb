Option Strict Off
Option Explicit On

Partial Public Class PeachDB

#Region "private methods"
	' Calculate Customer Price
	' function CalcPrice caclulate the invoice price for detail item based on the
	' Customer PriceCode or Invoice PriceCode
	'
	'*************************************************************************************
    Private Function CalcPrice( _
          ByVal PriceLvl As String, ByVal Cprice As String, ByVal Infoset As DAO.Recordset, _
          ByVal ps As DAO.Recordset, ByVal custset As DAO.Recordset, ByVal pbsinfoset As DAO.Recordset, ByVal custprceset As DAO.Recordset) As Double
		' parameters are:
		'   PriceLvl - the price level of the CustomerCode (or the Invoice Code)
		' In this case, the recordset will be pointing to the pricing table for current stock item
		' Since all items have retail prices, the retail price is used to calc invoice price
		'
		'   ( Retail Price * (100 - disc) / 100)
		'
		' The calculated price is reduced by the customer discount and rounded to 0.01.
        Dim PriceLvlStr As String
        Dim Disc As Double
        Dim CPriceLvl As String
        PriceLvlStr = ""
        Cprice = CStr(0)
        CPriceLvl = Mid(PriceLvl, 1, 1)
        ' The first character is the level letter and characters 2 to 6 are the discount, so "B10"
        ' means Price2 less 10%.
        Disc = Val(Mid(PriceLvl, 2, 5))
        If Mid(PriceLvl, 1, 2) = "CD" Then Disc = Val(Mid(PriceLvl, 3, 5))
        ' Price Level String & Numeric
        If Val(Mid(PriceLvl, 1, 1)) > 0 Then
            ' A level starting with a digit is a plain discount off Price1, so "15" gives 15%. It
            ' is the only case that sets PriceLvlStr.
            Disc = Val(Mid(PriceLvl, 1, 5))
            PriceLvlStr = Trim(Mid(PriceLvl, 1, 5))
        End If
        Dim Retail As Double
        Retail = Val(ps.Fields("Price1").Value & "")
        If (CPriceLvl = "A") Then
            Retail = Val(ps.Fields("Price1").Value & "")
        End If
        If (CPriceLvl = "B") Then
            Retail = Val(ps.Fields("Price2").Value & "")
        End If
        If (CPriceLvl = "C") Then
            Retail = Val(ps.Fields("Price3").Value & "")
        End If
        If (CPriceLvl = "D") Then
            Retail = Val(ps.Fields("Price4").Value & "")
        End If
        If (CPriceLvl = "E") Then
            Retail = Val(ps.Fields("Price5").Value & "")
        End If
        If (CPriceLvl = "F") Then
            Retail = Val(ps.Fields("Price6").Value & "")
        End If
        'For price level CD, C.O.D - use Retail Price less Discount
        If (Mid(PriceLvl, 1, 2) = "CD" And Val(ps.Fields("Price4").Value & "") > Val(ps.Fields("Price3").Value & "")) Then
            ' "CD" first selects Price3 as a "C" level. It switches to Price4 only when Price4 is
            ' higher.
            Retail = Val(ps.Fields("Price4").Value & "")
        End If
        ' Non-stock Items
        If Infoset.Fields("PrntRetail").Value = True Then
            ' Common Retail Price for Stock Item
            CRefPrice = Val(ps.Fields("Price1").Value & "")
            ' Parent Use Retail Price
            If pbsinfoset.Fields("RefpriceB").Value = True And (Not Left(custset.Fields("PriceLvl").Value & "", 1) = "A") Then
                ' Override
                CRefPrice = Val(ps.Fields("Price2").Value & "")
            End If
        Else
            CRefPrice = Retail
        End If
        ' List levels subtract the discount, so 20.00 at 10 gives 18.00. The cost levels below
        ' overwrite this and add Disc as a markup, so a cost of 10.00 at 25 gives 12.50.
        Cprice = (Retail * (100.0# - Disc)) / 100.0#
        If CPriceLvl = "X" Then
            ' Use cost price
            ' Parent Cost Price Use Latest price
            If Val(ps.Fields("CurrCost").Value & "") >= Val(ps.Fields("LastCost").Value & "") Or pbsinfoset.Fields("CurrentCostAsBase").Value = True Then
                ' Uses the higher of current and last cost unless CurrentCostAsBase forces current
                ' cost.
                Cprice = (Val(ps.Fields("CurrCost").Value & "") * (100.0# + Disc)) / 100.0#
            Else
                Cprice = (Val(ps.Fields("LastCost").Value & "") * (100.0# + Disc)) / 100.0#
            End If
            ' Parent Cost Price Use Avg Price
            If Infoset.Fields("BaseCost").Value = True Then
                Cprice = (Val(ps.Fields("CurrCost").Value & "") * (100.0# + Disc)) / 100.0#
                ' Falls back to Price4 when the marked-up cost is above Price4 or Price5, or is
                ' zero.
                If Val(ps.Fields("Price4").Value & "") < CDbl(Cprice) Or Val(ps.Fields("Price5").Value & "") < CDbl(Cprice) Or CDbl(Cprice) = 0 Then
                    Cprice = Val(ps.Fields("Price4").Value & "")
                End If
            End If
            PriceLvlStr = ""
        End If
        If CPriceLvl = "V" Then
            ' Use Average Cost
            Cprice = (Val(ps.Fields("AveCost").Value & "") * (100.0# + Disc)) / 100.0#
            PriceLvlStr = ""
        End If
        ' UP & LP. Price Levels
        If CPriceLvl = "L" Or CPriceLvl = "M" Then
            ' UP & LP. Price Levels
            Cprice = (Val(ps.Fields("LastCost").Value & "") * (100.0# + Disc)) / 100.0#
            PriceLvlStr = ""
        End If
        ' Apply tax to costs if prices include tax
        ' To apply the tax, must have in saledefinq customer,stockinfo, pbsinfoset
        If pbsinfoset.Fields("GSTIncPrice").Value = True Then
            With custset
                ' tatal exempt from gst
                If Not CBool(Trim(UCase(.Fields("GSTExempt").Value))) Then
                    ' calculate for price level x , i, l , v, m
                    If CPriceLvl = "X" Or CPriceLvl = "V" Or CPriceLvl = "L" Or CPriceLvl = "M" Then
                        Dim TaxRate As Double
                        ' To Add Tax pick off rate from tax codes
                        TaxRate = TaxPC(CStr(ps.Fields("TaxCode").Value & ""), pbsinfoset)
                        ' Only cost-based levels get tax added, because list prices already
                        ' include it. 12.50 at 10% gives 13.75.
                        Cprice = CDbl(Cprice) * ((100.0# + TaxRate) / 100.0#)
                    End If
                End If
            End With
        End If
        CustomerDisc = PriceLvlStr
        ' Rounding happens after tax, so the taxed price is what lands on cents.
        Cprice = CStr(Rounding(CDbl(Cprice), 0.01))
        CalcPrice = CDbl(Cprice)
	End Function


	'**********************************************************************************
	' Function that returns the Tax PC.
	' Use Tax pc from stock if present. Stock item tax pc is flagged as G as a default
	' when stock item created.
	' If tax code F then no tax applied.
	' If tax code G and tax rate 0 then get pc from Tax table.
	Private Function TaxPC(ByVal TaxCode As String, ByVal VELVATIXInfoset As DAO.Recordset) As Double
		' Any code other than "F" gets TaxRateG.
		TaxPC = Val(VELVATIXInfoset.Fields("TaxRateG").Value & "")
		If (TaxCode = "F") Then
            TaxPC = 0
        End If
        If TaxCode = "G" Then
            TaxPC = Val(VELVATIXInfoset.Fields("TaxRateG").Value & "")
        End If
    End Function

#End Region

End Class
