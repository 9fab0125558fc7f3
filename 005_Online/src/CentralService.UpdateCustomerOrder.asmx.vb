Option Strict Off
Option Explicit On
Imports System.Web.Services
Imports DAO

Partial Public Class CentralService
    Inherits System.Web.Services.WebService

    <WebMethod()> _
    Public Function UpdateCustomerOrder(ByVal dx As String, ByVal PackSlip As String, ByVal CustCode As String, ByVal OrderNumber As String, ByVal User As String, ByVal Message As String, ByVal Courier As String, ByVal Status As String, ByVal DBLocation As String) As String
        Dim Err As Integer
        Dim DB As New DAO.DBEngine
        Err = 0
        Try

            Dim int1, tkspbs, Count As Integer
            Dim Freight As Double
            Dim TstF As Single
            Dim CPartNum As String
            Dim TotalAmount, TotalSalesTax, TotalNett, TotalProfit As Double
            Dim TaxrateN As Single
            Dim DataRows, DataRow As String()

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

            Dim PS As Long
            Dim PDB As Database
            Dim DueDate As Object
            Dim Db2 As Database
            Dim rsc, rst, rsh, rsCust, rsOrd As Recordset
            Dim Cte As String

            Dim STIIND As Int16
            Dim fsc As Recordset
            Dim fsl As Recordset
            Dim VELVATIXDb As Database
            Dim PBSds, PBSDS1 As Recordset
            Dim istrm As Integer
            Dim Syes As Boolean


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
                tkspbs = InStr(Courier, "|")
                Freight = Val(Mid(Courier, tkspbs + 1, 10))

                Courier = Mid(Courier, 1, tkspbs - 1)
            End If


            PDB = DB.OpenDatabase((DBLocation & "\VELVATIX.Mdb"), False, False)
            VELVATIXDb = DB.OpenDatabase((DBLocation & "\PBO.Mdb"), False, False)

            rsh = PDB.OpenRecordset("VELVATIXInfo")
            rsc = PDB.OpenRecordset("Info")
            rsCust = PDB.OpenRecordset("customer")
            rst = PDB.OpenRecordset("Product")
            PBSds = VELVATIXDb.OpenRecordset("VelvatixTrans")
            PBSDS1 = VELVATIXDb.OpenRecordset("StkTrans")
            fsc = PDB.OpenRecordset("CustGrph")
            fsl = PDB.OpenRecordset("ProdGrph")
            rsCust.Index = "CustCode"
            rst.Index = "Part"
            PBSds.Index = "ID"
            PBSDS1.Index = "UID"
            fsc.Index = "CustCode"
            fsl.Index = "Part"


            DB.BeginTrans()
            Err = -1


            rsh.MoveFirst()
            TstF = Val(rsh.Fields("TaxRateG").Value & "")
            STIIND = rsh.Fields("GSTIncPrice").Value

            rsc.MoveFirst()
            DueDate = Format(rsc.Fields("Pbsdate").Value, "dd/MM/yyyy")

            If Val(PackSlip) = 0 Then
                If EditRec(rsc) = False Then Throw New Exception("Locking Error-Edit" & rsc.Name)
                PS = Val(rsc.Fields("PackSlipNo").Value & "") + 1
                rsc.Fields("PackSlipNo").Value = Trim(Str(PS))
                If UpdateRec(rsc) = False Then Throw New Exception("Locking Error-Update" & rsc.Name)

            Else
                PS = Val(PackSlip)
            End If

            DataRows = dx.Split("|"c)

            If Val(PackSlip) > 0 Then
                Cte = "CO" & Trim(PackSlip)
                PBSds.Seek("=", Cte)
                If PBSds.NoMatch = True Then
                    DB.Rollback()
                    UpdateCustomerOrder = "Error - No Matching Packing Slip - " & Trim(PackSlip)
                    Exit Function
                End If
                If EditRec(PBSds) = False Then Throw New Exception("Locking Error-Edit" & PBSds.Name)
            Else
                If AddNewRec(PBSds) = False Then Throw New Exception("Locking Error-AddNew" & PBSds.Name)

            End If
            rsCust.Seek("=", CustCode)
            If rsCust.NoMatch = True Then
                DB.Rollback()
                UpdateCustomerOrder = "Error - No Matching Customer - " & CustCode
                Exit Function

            End If
            PBSds.Fields("CustCode").Value = CustCode
            If Trim(rsCust.Fields("Billto").Value & "") > "" Then PBSds.Fields("Billto").Value = Trim(rsCust.Fields("Billto").Value & "") Else PBSds.Fields("Billto").Value = Trim(rsCust.Fields("CustCode").Value & "")
            If Trim(rsCust.Fields("Name").Value & " ") > "" Then PBSds.Fields("Name").Value = Trim(rsCust.Fields("Name").Value)
            If Trim(rsCust.Fields("Address1").Value & " ") > "" Then PBSds.Fields("Address1").Value = Trim(rsCust.Fields("Address1").Value & "")
            If Trim(rsCust.Fields("Address2").Value & " ") > "" Then PBSds.Fields("Address2").Value = Trim(rsCust.Fields("Address2").Value & "")
            If Trim(rsCust.Fields("Address3").Value & " ") > "" Then PBSds.Fields("Address3").Value = Trim(rsCust.Fields("Address3").Value & " ") & " " & Trim(rsCust.Fields("PCode").Value & " ")

            If rsCust.Fields("Name").Value > "" Then PBSds.Fields("DelNme").Value = Trim(rsCust.Fields("Name").Value & "")
            If Trim(rsCust.Fields("DelAd1").Value & "") > "" Then
                If Trim(rsCust.Fields("DelAd1").Value & " ") > "" Then PBSds.Fields("DelAd1").Value = Trim(rsCust.Fields("DelAd1").Value & "")
                If Trim(rsCust.Fields("DelAd2").Value & " ") > "" Then PBSds.Fields("DelAd2").Value = Trim(rsCust.Fields("DelAd2").Value & "")
                If Trim(rsCust.Fields("DelAd3").Value & " ") > "" Then PBSds.Fields("DelAd3").Value = Trim(rsCust.Fields("DelAd3").Value & " ") & " " & Trim(rsCust.Fields("DelPCode").Value & " ")

            Else
                If Trim(rsCust.Fields("Address1").Value & "") > "" Then PBSds.Fields("DelAd1").Value = Trim(rsCust.Fields("Address1").Value & "")
                If Trim(rsCust.Fields("Address2").Value & "") > "" Then PBSds.Fields("DelAd2").Value = Trim(rsCust.Fields("Address2").Value & "")
                If Trim(rsCust.Fields("Address3").Value & "") > "" Then PBSds.Fields("DelAd3").Value = Trim(rsCust.Fields("Address3").Value & "") & " " & Trim(rsCust.Fields("PCode").Value & " ")

            End If
            If OrderNumber > "" Then PBSds.Fields("OrderNo").Value = OrderNumber
            If Message > "" Then PBSds.Fields("Message").Value = Message


            If Courier > "" Then PBSds.Fields("Courier").Value = Courier
            PBSds.Fields("PackSlip").Value = Trim(PS)
            PBSds.Fields("ID").Value = "CO" & Trim(PS)

            If Trim(rsCust.Fields("SalesMan").Value & "") > "" Then PBSds.Fields("SalesMan").Value = Trim(rsCust.Fields("SalesMan").Value & "")
            If Trim(rsCust.Fields("MktCode").Value & "") > "" Then PBSds.Fields("EnteredFrom").Value = Left(Trim(rsCust.Fields("MktCode").Value & ""), PBSds.Fields("EnteredFrom").Size)


            PBSds.Fields("TrnType").Value = "CO"

            PBSds.Fields("DueDate").Value = DueDate
            PBSds.Fields("Date").Value = Format(Now.Date, "dd/MM/yyyy")
            PBSds.Fields("ShipDate").Value = DueDate
            PBSds.Fields("Source").Value = "ONLINE"
            PBSds.Fields("UserID").Value = Left(User, 10)
            PBSds.Fields("Status").Value = Left(Status, 1)
            If Left(Status, 1) = "O" Then PBSds.Fields("Reference").Value = "OPEN" Else PBSds.Fields("Reference").Value = "FINAL"

            If LCase(Courier) = "warehouse" And rsc.Fields("CsgnYN").Value = True Then
                PBSds.Fields("Area").Value = Trim(rsc.Fields("CsgnWH").Value & "")
            Else
                If Courier > "" Then PBSds.Fields("Area").Value = Courier

            End If

            Db2 = DB.OpenDatabase((DBLocation & "\Online.Mdb"), False, False)
            rsOrd = Db2.OpenRecordset("Orders")

            TotalNett = 0
            TotalSalesTax = 0
            TotalProfit = 0
            TotalAmount = 0



            DataRows = dx.Split("|"c)
            For istrm = 1 To DataRows.GetUpperBound(0)

                DataRow = DataRows(istrm).Split("_"c)
                CPartNum = DataRow(Part1)

                Count = DataRows.GetUpperBound(0)

                Syes = False

                'deleting the record
                If CPartNum > " " And Val(DataRow(PackSlipID)) > 0 And Val(DataRow(Ord)) = 0 And Val(DataRow(Supp1)) = 0 Then
                    PBSDS1.Seek("=", Val(DataRow(PackSlipID)))
                    If PBSDS1.NoMatch = False Then
                        If DeleteRec(PBSDS1) = False Then Throw New Exception("Locking Error-DeleteRec" & PBSDS1.Name)
                        Syes = True
                    End If
                End If

                If CPartNum > " " And Syes = False And (Val(DataRow(Ord)) > 0 Or Val(DataRow(Supp1)) > 0) Then

                    If Val(DataRow(PackSlipID)) = 0 Then
                        If AddNewRec(PBSDS1) = False Then Throw New Exception("Locking Error-AddNew" & PBSDS1.Name)
                    Else
                        PBSDS1.Seek("=", Val(DataRow(PackSlipID)))
                        If PBSDS1.NoMatch = True Then
                            DB.Rollback()
                            UpdateCustomerOrder = "Error - No Matching Packing Slip UID - " & Trim(Val(DataRow(PackSlipID)))
                            Exit Function
                        End If
                        If EditRec(PBSDS1) = False Then Throw New Exception("Locking Error-EditRec" & PBSDS1.Name)
                    End If
                    If OrderNumber > "" Then PBSDS1.Fields("OrderNo").Value = OrderNumber


                    PBSDS1.Fields("Reference").Value = CustCode
                    PBSDS1.Fields("Source").Value = "ONLINE"
                    PBSDS1.Fields("Status").Value = Left(Status, 1)
                    PBSDS1.Fields("lne").Value = istrm
                    PBSDS1.Fields("Part").Value = CPartNum
                    PBSDS1.Fields("Ord").Value = Val(DataRow(Ord))
                    PBSDS1.Fields("Supp").Value = Val(DataRow(Supp1))
                    If DataRow(Desc1) >= "!" Then PBSDS1.Fields("Desc").Value = Left(Trim(DataRow(Desc1)), PBSDS1.Fields("Desc").Size)
                    If DataRow(AltPart1) > "0" Then PBSDS1.Fields("AltPart").Value = Left(Trim(DataRow(AltPart1)), PBSDS1.Fields("AltPart").Size)
                    PBSDS1.Fields("Price").Value = Val(DataRow(Price1))
                    PBSDS1.Fields("RefPrice").Value = Val(DataRow(RefPrice1))
                    PBSDS1.Fields("DueDate").Value = DueDate
                    PBSDS1.Fields("ShipDate").Value = DueDate
                    PBSDS1.Fields("Nett").Value = (Val(DataRow(Ord)) * Val(DataRow(Price1)))


                    PBSDS1.Fields("TaxCode").Value = "G"

                    TaxrateN = TstF

                    'now OK the products file
                    rst.Seek("=", CPartNum)
                    If rst.NoMatch = False Then
                        If EditRec(rst) = False Then Throw New Exception("Locking Error-Edit" & rst.Name)


                        If rst.Fields("TaxCode").Value > "" Then PBSDS1.Fields("TaxCode").Value = Trim(rst.Fields("TaxCode").Value & "")
                        If PBSDS1.Fields("TaxCode").Value = "F" Then TaxrateN = Val(rsh.Fields("TaxRateF").Value & "")

                        PBSDS1.Fields("Cost").Value = Val(rst.Fields("AveCost").Value & "")
                        If Trim(rst.Fields("Location").Value & "") > "" Then PBSDS1.Fields("Location").Value = Left(rst.Fields("Location").Value & "", PBSDS1.Fields("Location").Size)
                        If Trim(rst.Fields("GrpCode").Value & "") > "" Then PBSDS1.Fields("GrpCode").Value = Left(rst.Fields("GrpCode").Value & "", PBSDS1.Fields("GrpCode").Size)
                        If Trim(rst.Fields("SubGroup").Value & "") > "" Then PBSDS1.Fields("SubGroup").Value = Left(rst.Fields("SubGroup").Value & "", PBSDS1.Fields("SubGroup").Size)
                        If STIIND = 0 Then
                            'rounding issues fix
                            PBSDS1.Fields("SalesTax").Value = (PBSDS1.Fields("Nett").Value * TaxrateN) / 100
                            PBSDS1.Fields("Profit").Value = (PBSDS1.Fields("Supp").Value * (PBSDS1.Fields("Price").Value - PBSDS1.Fields("Cost").Value))

                        Else
                            PBSDS1.Fields("SalesTax").Value = ((PBSDS1.Fields("Nett").Value / ((100 + TaxrateN) / 100)) * TaxrateN) / 100
                            PBSDS1.Fields("Profit").Value = (PBSDS1.Fields("Supp").Value * (PBSDS1.Fields("Price").Value - PBSDS1.Fields("Cost").Value)) - PBSDS1.Fields("SalesTax").Value

                        End If
                        If Status = "Final" Then
                            rst.Fields("CustOrdQty").Value = Val(rst.Fields("CustOrdQty").Value & "") + Val(PBSDS1.Fields("supp").Value & "")
                            rst.Fields("CustOrdVal").Value = Val(rst.Fields("CustOrdVal").Value & "") + Val(PBSDS1.Fields("nett").Value & "")
                            rst.Fields("LocalQty").Value = Val(rst.Fields("InStkQty").Value & "") - Val(rst.Fields("CustOrdQty").Value & "")
                            rst.Fields("LocalVal").Value = Val(rst.Fields("InStkQty").Value & "") * Val(rst.Fields("AveCost").Value & "")
                            PBSDS1.Fields("InStkQty").Value = Val(rst.Fields("LocalQty").Value & "") - Val(rst.Fields("CustOrdQty").Value & "")
                            If UpdateRec(rst) = False Then Throw New Exception("Locking Error-Update" & rst.Name)
                        End If
                    Else
                        If STIIND = 0 Then
                            PBSDS1.Fields("SalesTax").Value = (PBSDS1.Fields("Nett").Value * TaxrateN) / 100


                        Else

                            PBSDS1.Fields("SalesTax").Value = ((PBSDS1.Fields("Nett").Value / ((100 + TaxrateN) / 100)) * TaxrateN) / 100


                        End If
                    End If
                    PBSDS1.Fields("PartsLabour").Value = "P"

                    'amounts to Total
                    TotalAmount += Val(PBSDS1.Fields("nett").Value & "")
                    TotalProfit += Val(PBSDS1.Fields("Profit").Value & "")
                    TotalNett += Val(PBSDS1.Fields("nett").Value & "")
                    TotalSalesTax = TotalSalesTax + Val(PBSDS1.Fields("SalesTax").Value & "")
                    PBSDS1.Fields("ID").Value = "CO" & Trim(PS)

                    PBSDS1.Fields("TrnType").Value = "CO"

                    PBSDS1.Fields("Hour").Value = Hour(Now)
                    PBSDS1.Fields("UserID").Value = Left(User, 10)
                    PBSDS1.Fields("PackSlip").Value = Trim(PS)
                    PBSDS1.Fields("ID").Value = "CO" & Trim(PS)
                    If Not LCase(Status) = "open" Then
                        If AddNewRec(rsOrd) = False Then Throw New Exception("Locking Error-Update" & rsOrd.Name)
                        rsOrd.Fields("CustCode").Value = CustCode
                        If OrderNumber > "" Then rsOrd.Fields("OrderNo").Value = Trim(OrderNumber)

                        rsOrd.Fields("PackSlip").Value = Trim(PS)
                        rsOrd.Fields("Date").Value = Now.Date
                        If CPartNum > "" Then rsOrd.Fields("Part").Value = CPartNum
                        If Trim(PBSDS1.Fields("Desc").Value & " ") >= "!" Then rsOrd.Fields("Description").Value = Left(Trim(PBSDS1.Fields("Desc").Value & " "), 120)
                        rsOrd.Fields("Ord").Value = Val(PBSDS1.Fields("Ord").Value & "")
                        rsOrd.Fields("Price").Value = Val(PBSDS1.Fields("Price").Value & "")
                        rsOrd.Fields("Nett").Value = Val(PBSDS1.Fields("Nett").Value & "")
                        If UpdateRec(rsOrd) = False Then Throw New Exception("Locking Error-Update" & rsOrd.Name)
                    End If
                    If UpdateRec(PBSDS1) = False Then Throw New Exception("Locking Error-Update" & PBSDS1.Name)

                End If
            Next
            PBSds.Fields("Profit").Value = TotalProfit
            PBSds.Fields("SubTotal").Value = TotalAmount
            PBSds.Fields("COGS").Value = TotalAmount - TotalProfit
            PBSds.Fields("Freight").Value = Freight
            PBSds.Fields("GST").Value = TotalSalesTax
            PBSds.Fields("SalesTax").Value = TotalSalesTax
            PBSds.Fields("Total").Value = TotalAmount + Freight + TotalSalesTax
            If UpdateRec(PBSds) = False Then Throw New Exception("Locking Error-Update" & PBSds.Name)

            DB.CommitTrans()
            rsh.Close()
            rsc.Close()
            rsCust.Close()
            rst.Close()
            PBSds.Close()
            PBSDS1.Close()
            fsc.Close()
            fsl.Close()
            PDB.Close()
            VELVATIXDb.Close()
            rsOrd.Close()
            Db2.Close()

            UpdateCustomerOrder = Trim(PS)

        Catch ex As Exception
            If Err = -1 Then DB.Rollback()
            UpdateCustomerOrder = "!" & ex.Message
        End Try
    End Function

End Class
