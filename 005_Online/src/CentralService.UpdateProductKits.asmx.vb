' Posts the building of kits against a DAO stock database. For the transaction row ps, it reads
' the kit's component lines, takes each component's usage out of stock and adds it to the usage,
' sales and monthly graph totals. It then adds the built quantity to the kit product and
' re-averages that product's cost from the summed component costs. When Info turns consignment on,
' stock moves go through per-area ProdCsgn rows, and the product total comes from addCsgn. The
' recordsets opened at the top are shared by the component loop and the kit step, and are closed
' on both return paths; any error comes back as text starting with "!" instead of being thrown.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Web
Imports M4USMS.M4USMSService
Imports CrystalDecisions
Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports
Imports System.Math
Imports System.Data.SqlServerCe
Imports System.IO
Imports Microsoft.VisualBasic
Imports System.Web.HttpContext
Partial Public Class CentralService
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Returns "Success" or the error text. ps must be on the row to post: Part is the kit code and
    ''' Supp is the number of kits built. Only the recordsets and query created here are closed;
    ''' pbsdb stays open.
    ''' </summary>
    Private Function UpdateProductKits(ByVal StoreCode As String, ByVal pbsdb As DAO.Database, ByVal ps As DAO.Recordset) As String
        Dim KitCost As Double
        Dim prdcs As DAO.Recordset
        Dim filecsgn As String = ""
        Dim updateCsgnFlag As Boolean
        'open file to be updated 
        Dim psi As DAO.Recordset = pbsdb.OpenRecordset("Info")
        Dim rskit As DAO.Recordset
        Dim WHQTy As Double
        Dim pbsdate As String
        Dim pbsi As DAO.Recordset = pbsdb.OpenRecordset("VELVATIXInfo")
        Dim pbsprdgr As DAO.Recordset
        Dim prd As DAO.Recordset = pbsdb.OpenRecordset("Product")
        prdcs = pbsdb.OpenRecordset("ProdCsgn")
        Dim stkst As DAO.Recordset = pbsdb.OpenRecordset("Stktrans")
        ' Product, ProdGrph and ProdCsgn are searched with Seek on their "Part" index, so each
        ' Seek passes its keys in that index's column order.
        prd.Index = "Part"
        pbsprdgr = pbsdb.OpenRecordset("ProdGrph")
        pbsprdgr.Index = "Part"
        Dim cost, amt, PBVal, KU As Single
        Dim kc As String
        Dim KQ As Single
        Dim PartCode1 As String
        Dim kq1 As Single
        Dim SQL As String
        Dim qdKit As DAO.QueryDef
        Dim Month1, Year1 As Integer
        Dim NewCost As Double
        Dim NewQty As Single
        Dim OldCost As Double
        Dim OldQty As Single
        Try
            prdcs.Index = "Part"

            ' CsgnYN chooses the stock path for both components and kit: per-area consignment rows
            ' plus addCsgn, or direct changes to Product.InStkQty.
            If psi.Fields("CsgnYN").Value = True Then
                updateCsgnFlag = True
                filecsgn = Trim("" & psi.Fields("CsgnWH").Value)
            Else
                updateCsgnFlag = False
                filecsgn = ""
            End If


            ' The fixed dd/MM/yyyy layout lets the graph step cut the month and year out by
            ' character position.
            pbsdate = Format(psi.Fields("Pbsdate").Value, "dd/MM/yyyy")
            PartCode1 = Trim("" & ps.Fields("Part").Value)
            KU = Val("" & ps.Fields("Supp").Value)
            ' Because kq1 stays 1, every KQ * KU * kq1 is units per kit times kits built; KitQty 3
            ' with Supp 4 moves 12 units.
            kq1 = 1 'gets the number of kits used
            ' Uses an unnamed, unsaved QueryDef so the kit code is bound as a parameter rather
            ' than joined into the SQL text.
            SQL = "PARAMETERS pKitCode Text ( 255 ); SELECT * FROM Kit Where KitCode = pKitCode"
            qdKit = pbsdb.CreateQueryDef("", SQL)
            qdKit.Parameters("pKitCode").Value = PartCode1
            rskit = qdKit.OpenRecordset()

            PBVal = 0
            cost = 0
            ' With no Kit rows nothing is changed, and the method still returns "Success".
            If rskit.RecordCount > 0 Then
                rskit.MoveFirst()
                Do While Not rskit.EOF
                    kc = Trim("" & rskit.Fields("KitPart").Value)
                    KQ = Val("" & rskit.Fields("KitQty").Value)
                    'Need get the part cost as at now OK
                    prd.Seek("=", kc)
                    ' The trimmed code is compared as a string against 20 spaces, so a blank
                    ' KitPart sorts below it and is skipped along with unmatched parts.
                    If Not prd.NoMatch And kc > Space(20) Then
                        ' Edit starts before the ZeroStock test, but only parts that are not
                        ' zero-stock reach UpdateRec in this block.
                        If EditRec(prd) = False Then Throw New Exception("Locking Error-Edit" & prd.Name)
                        amt = Val("" & prd.Fields("InStkQty").Value)
                        WHQTy = 0
                        ' These are reset for each component, so a zero-stock part logs cost 0 and
                        ' WHQty 0 and adds nothing to PBVal.
                        cost = 0
                        If prd.Fields("ZeroStock").Value = False Then
                            ' This value is overwritten below once the quantities have changed.
                            prd.Fields("InstkVal").Value = Val("" & prd.Fields("InStkqty").Value) * Val("" & prd.Fields("AveCost").Value)
                            prd.Fields("UseQtyMtd").Value = Val("" & prd.Fields("UseQtyMtd").Value) + (KQ * KU * kq1)
                            prd.Fields("UseQtyYtd").Value = Val("" & prd.Fields("UseQtyYtd").Value) + (KQ * KU * kq1)
                            ' see if all the above sales qty and value to be updated to store trans file
                            prd.Fields("SalQtyMtd").Value = Val("" & prd.Fields("SalQtyMtd").Value) + (KQ * KU * kq1)
                            prd.Fields("SalQtyYtd").Value = Val("" & prd.Fields("SalQtyYtd").Value) + (KQ * KU * kq1)
                            If updateCsgnFlag = True Then
                                'add consignment if necessary
                                prdcs.Seek("=", kc, StoreCode)
                                ' The consignment row is keyed by part and store area; a missing
                                ' row is created with both key fields filled.
                                If Not prdcs.NoMatch Then
                                    If EditRec(prdcs) = False Then Throw New Exception("Locking Error-Edit" & prdcs.Name) ' it should always be a match and so should add a new record
                                Else
                                    If AddNewRec(prdcs) = False Then Throw New Exception("Locking Error-AddNew" & prdcs.Name)
                                    prdcs.Fields("Part").Value = kc
                                    prdcs.Fields("Area").Value = StoreCode
                                End If
                                prdcs.Fields("UseQtyMtd").Value = Val("" & prdcs.Fields("UseQtyMtd").Value) + (KQ * KU * kq1)
                                prdcs.Fields("InStkQty").Value = Val("" & prdcs.Fields("InStkQty").Value) - (KQ * KU * kq1)
                                ' The row is saved before the next Seek moves the current record.
                                ' If StoreCode equals CsgnWH, WHQty then reads the quantity just
                                ' saved.
                                If UpdateRec(prdcs) = False Then Throw New Exception("Locking Error-UpdateRec" & prdcs.Name)
                                prdcs.Seek("=", kc, filecsgn)
                                If Not prdcs.NoMatch Then WHQTy = Val("" & prdcs.Fields("InStkqty").Value) Else WHQTy = 0
                                ' In consignment mode the product total is not reduced directly;
                                ' it is set to whatever addCsgn returns for the part.
                                prd.Fields("InStkQty").Value = addCsgn(kc, pbsdb)
                            Else
                                prd.Fields("Instkqty").Value = Val("" & prd.Fields("InStkqty").Value) - (KQ * KU * kq1)
                                WHQTy = Val("" & prd.Fields("InstkQty").Value)
                            End If
                            ' Local stock is warehouse stock less customer orders: WHQty 40 and
                            ' CustOrdQty 15 give LocalQty 25, valued at AveCost.
                            prd.Fields("LocalQty").Value = WHQTy - Val("" & prd.Fields("CustOrdQty").Value)
                            prd.Fields("LocalVal").Value = Val("" & prd.Fields("LocalQty").Value) * Val("" & prd.Fields("AveCost").Value)
                            prd.Fields("InStkVal").Value = Val("" & prd.Fields("InStkQty").Value) * Val("" & prd.Fields("AveCost").Value)
                            ' cost is for one kit, not for KU kits, so PBVal ends as one kit's
                            ' cost: parts at AveCost 2 × 3 and 5 × 1 give 11.
                            cost = Val("" & prd.Fields("AveCost").Value) * KQ
                            PBVal = PBVal + cost
                            amt = Val("" & prd.Fields("InStkQty").Value)
                            prd.Fields("LastModified").Value = psi.Fields("VelvatixDate").Value
                            If UpdateRec(prd) = False Then Throw New Exception("Locking Error-UpdateRec" & prd.Name)
                        End If
                        ' Update graph info
                        Month1 = Val(Mid(pbsdate, 4, 2))
                        Year1 = Val(Mid(pbsdate, 7, 4))

                        ' Usage is added to the graph row for part, year and month, creating the
                        ' row if needed; zero-stock components are counted here too.
                        pbsprdgr.Seek("=", kc, Year1, Month1)
                        If Not pbsprdgr.NoMatch Then
                            If EditRec(pbsprdgr) = False Then Throw New Exception("Locking Error-UpdateRec" & pbsprdgr.Name)
                        Else
                            If AddNewRec(pbsprdgr) = False Then Throw New Exception("Locking Error-UpdateRec" & pbsprdgr.Name)
                            pbsprdgr.Fields("Part").Value = kc
                            pbsprdgr.Fields("Year").Value = Year1
                            pbsprdgr.Fields("Month").Value = Month1
                        End If
                        pbsprdgr.Fields("UsageQty").Value = Val("" & pbsprdgr.Fields("UsageQty").Value) + (KQ * KU * kq1)
                        If UpdateRec(pbsprdgr) = False Then Throw New Exception("Locking Error-UpdateRec" & pbsprdgr.Name)
                        ' Each component row records negative Supp for what was consumed, the
                        ' per-kit cost, and the stock left after the move.
                        If pbsi.Fields("SupressKitTrn").Value = False Then
                            ' write to stock trans file
                            AddNewRec(stkst)
                            stkst.Fields("ID").Value = "KM" & Trim("" & ps.Fields("InvNo").Value)
                            stkst.Fields("Reference").Value = Trim("" & ps.Fields("Reference").Value)
                            stkst.Fields("InvNo").Value = Trim("" & ps.Fields("InvNo").Value)
                            stkst.Fields("DueDate").Value = Trim("" & ps.Fields("DueDate").Value)
                            stkst.Fields("TrnType").Value = "KM"
                            stkst.Fields("Part").Value = kc
                            stkst.Fields("Supp").Value = -KQ * KU * kq1
                            stkst.Fields("Cost").Value = cost
                            stkst.Fields("InStkQty").Value = amt
                            stkst.Fields("WHQty").Value = WHQTy
                            stkst.Fields("BatchNo").Value = Trim("" & ps.Fields("BatchNo").Value)
                            stkst.Fields("Source").Value = Trim("" & ps.Fields("Source").Value)
                            UpdateRec(stkst)
                        End If
                    End If
                    rskit.MoveNext()
                Loop
                ' Do the kit part
                prd.Seek("=", PartCode1)
                If Not prd.NoMatch Then
                    WHQTy = 0
                    amt = Val("" & prd.Fields("InStkQty").Value)
                    If prd.Fields("ZeroStock").Value = False Then
                        If EditRec(prd) = False Then Throw New Exception("Locking Error-EditRec" & prd.Name)
                        OldCost = Val("" & prd.Fields("AveCost").Value)
                        ' OldQty is the stock as read before the increase below, so NewQty
                        ' includes the built kits.
                        OldQty = Val("" & prd.Fields("InStkQty").Value)
                        NewQty = OldQty + (KU * kq1)
                        NewCost = PBVal
                        prd.Fields("LastCost").Value = PBVal
                        ' With no prior cost, at most one unit in stock, or a result below one
                        ' unit, the kit cost is simply the current component cost.
                        If OldCost = 0 Or OldQty <= 1 Or NewQty < 1 Then
                            prd.Fields("AveCost").Value = PBVal
                        Else
                            ' Weighted average of old stock and new kits: OldQty 10 at 5 plus 2
                            ' kits at 8 gives (50 + 16) / 12 = 5.5.
                            prd.Fields("AveCost").Value = (OldQty * OldCost + KU * kq1 * PBVal) / NewQty
                        End If
                        ' This uses the stock from before the increase and is recomputed below.
                        prd.Fields("InstkVal").Value = Val("" & prd.Fields("InStkqty").Value) * Val("" & prd.Fields("AveCost").Value)
                        If updateCsgnFlag = True Then
                            'add consignment if necessary
                            prdcs.Seek("=", PartCode1, StoreCode)

                            If Not prdcs.NoMatch Then
                                If EditRec(prdcs) = False Then Throw New Exception("Locking Error-Edit" & prdcs.Name) ' it should always be a match and so should add a new record
                            Else
                                If AddNewRec(prdcs) = False Then Throw New Exception("Locking Error-AddNew" & prdcs.Name)
                                prdcs.Fields("Part").Value = PartCode1
                                prdcs.Fields("Area").Value = StoreCode
                            End If
                            ' Built kits are added to the store's consignment row; unlike
                            ' components, no UseQtyMtd is changed.
                            prdcs.Fields("InStkQty").Value = Val("" & prdcs.Fields("InStkQty").Value) + (KU * kq1)
                            If UpdateRec(prdcs) = False Then Throw New Exception("Locking Error-UpdateRec" & prdcs.Name)
                            prdcs.Seek("=", PartCode1, filecsgn)
                            If Not prdcs.NoMatch Then WHQTy = Val("" & prdcs.Fields("InStkqty").Value) Else WHQTy = 0
                            prd.Fields("InStkQty").Value = addCsgn(PartCode1, pbsdb)
                        Else
                            prd.Fields("Instkqty").Value = Val("" & prd.Fields("Instkqty").Value) + (KU * kq1)
                            WHQTy = Val("" & prd.Fields("InstkQty").Value)
                        End If

                        prd.Fields("LocalQty").Value = WHQTy - Val("" & prd.Fields("CustOrdQty").Value)
                        prd.Fields("LocalVal").Value = Val("" & prd.Fields("LocalQty").Value) * Val("" & prd.Fields("AveCost").Value)
                        prd.Fields("InStkVal").Value = Val("" & prd.Fields("InStkQty").Value) * Val("" & prd.Fields("AveCost").Value)
                        ' KitCost keeps its default 0 when the kit product is zero-stock, and the
                        ' transaction below logs that value.
                        KitCost = Val("" & prd.Fields("AveCost").Value)
                        amt = Val("" & prd.Fields("InStkQty").Value)

                        prd.Fields("LastModified").Value = psi.Fields("VelvatixDate").Value
                        If UpdateRec(prd) = False Then Throw New Exception("Locking Error-UpdateRec" & prd.Name)
                    End If
                    ' The kit row is written whenever the kit product exists, even if it is
                    ' zero-stock, with positive Supp for the kits built.
                    If pbsi.Fields("SupressKitTrn").Value = False Then
                        AddNewRec(stkst)
                        stkst.Fields("ID").Value = "KM" & Trim("" & ps.Fields("InvNo").Value)
                        stkst.Fields("Reference").Value = Trim("" & ps.Fields("Reference").Value)
                        stkst.Fields("InvNo").Value = Trim("" & ps.Fields("InvNo").Value)
                        stkst.Fields("DueDate").Value = Trim("" & ps.Fields("DueDate").Value)
                        stkst.Fields("TrnType").Value = "KM"
                        stkst.Fields("Part").Value = PartCode1
                        stkst.Fields("Supp").Value = KU * kq1
                        stkst.Fields("Cost").Value = KitCost
                        stkst.Fields("InStkQty").Value = amt
                        stkst.Fields("WHQty").Value = WHQTy
                        stkst.Fields("BatchNo").Value = Trim("" & ps.Fields("BatchNo").Value)
                        stkst.Fields("Source").Value = Trim("" & ps.Fields("Source").Value)
                        UpdateRec(stkst)
                    End If
                End If
            End If
            ' Recordsets are closed before the success return; the caller only gets the status
            ' string.
            psi.Close()
            pbsi.Close()
            prd.Close()
            pbsprdgr.Close()
            prdcs.Close()
            stkst.Close()
            rskit.Close()
            qdKit.Close()
            Return "Success"
        Catch ex As Exception
            psi.Close()
            pbsi.Close()
            prd.Close()
            pbsprdgr.Close()
            prdcs.Close()
            stkst.Close()
            ' rskit and qdKit are still Nothing if the failure happened before the kit query ran,
            ' so they are checked before closing.
            If rskit IsNot Nothing Then rskit.Close()
            If qdKit IsNot Nothing Then qdKit.Close()
            ' The leading "!" lets callers tell failure text apart from "Success".
            Return "!" & ex.Message
        End Try
    End Function
End Class
