' Books one kit transaction. The part on row ps is looked up as a kit code, each component's stock
' is drawn down by its quantity per kit times the row's quantity, and the kit's own part is then
' booked into stock at a cost built from the components' average costs. Every recordset is opened
' once at the start and shared by both stages. The components must be handled first because their
' summed cost feeds the kit part's last cost and average cost. The Info row decides whether
' per-store ProdCsgn rows are kept alongside Product, and the VELVATIXInfo row decides whether KM
' stock-movement rows are written.
Imports System
Imports System.Data.SqlClient
Imports System.Math
Imports System.Net.Mail
Imports System.Web
Imports System.Web.Mail
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Web.UI
Imports Microsoft.VisualBasic
Imports System.Web.UI.WebControls
Imports Infragistics.WebUI.UltraWebGrid
Imports CrystalDecisions.CrystalReports
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.Shared

Partial Public Class Online
    Inherits System.Web.Services.WebService


    ''' <summary>
    ''' StoreCode is the Area used for ProdCsgn and CsgnGrph rows and the FromArea of stock moves,
    ''' and ps must be positioned on the transaction row to book. Failures inside the Try come back
    ''' as "!" plus the exception message instead of as an exception.
    ''' </summary>
    Private Function UpdateProductKits(ByVal StoreCode As String, ByVal pbsdb As DAO.Database, ByVal ps As DAO.Recordset) As String
        Dim rs As DAO.Recordset, kits As DAO.Recordset
        Dim velvatix As DAO.Recordset, prodgrh As DAO.Recordset
        Dim csgngrh As DAO.Recordset, prod As DAO.Recordset, prodcsgn As DAO.Recordset
        Dim stkMove As DAO.Recordset, csgnavail As Boolean, WarehouseID As String = ""
        Dim montho As Integer, yearo As Integer, Transpart As String, TransQty As Single
        Dim KitPart As String, KitQty As Single, CsgQty As Single
        Dim csgncode As String, dateout As String, Success As String
        Dim ItemCost As Single, Cost As Single, InStkQty As Single, InWH As Double
        Dim Avcost As Double, PrevAveCost As Double, prevCost As Double
        Dim Adjust As Single, PrevStk As Single
        Dim PrevAveCostCsgn As Double, PrevStkCsgn As Single, PrevStkCsgnTotal As Single

        ' These tables are opened before the Try, so a failure to open them is not caught here and
        ' reaches the caller as an exception. Info and VELVATIXInfo are only read from the record
        ' they are positioned on after opening.
        rs = pbsdb.OpenRecordset("Info")
        velvatix = pbsdb.OpenRecordset("VELVATIXInfo")
        prod = pbsdb.OpenRecordset("Product")
        prodcsgn = pbsdb.OpenRecordset("ProdCsgn")
        stkMove = pbsdb.OpenRecordset("Stktrans")
        ' Each Seek below passes its key values in index order: part first, then area for
        ' ProdCsgn, and area, year and month for the graph tables.
        prod.Index = "Part"
        prodgrh = pbsdb.OpenRecordset("ProdGrph")
        prodgrh.Index = "Part"
        csgngrh = pbsdb.OpenRecordset("CsgnGrph")
        csgngrh.Index = "Part"

        Try
            prodcsgn.Index = "Part"

            ' With consignment on, stock is kept per area in ProdCsgn, and the row for the CsgnWH
            ' area supplies the warehouse quantity. With it off, Product alone carries the stock
            ' and WarehouseID stays empty.
            If rs.Fields("CsgnYN").Value = True Then
                csgnavail = True
                WarehouseID = Trim(rs.Fields("CsgnWH").Value & "")
            Else
                csgnavail = False
                WarehouseID = ""
            End If

            ' The Info processing date is formatted as dd/MM/yyyy so that the month and year can
            ' be cut out by position further down.
            dateout = Format(rs.Fields("Pbsdate").Value, "dd/MM/yyyy")
            Transpart = Trim(ps.Fields("Part").Value & "")
            ' Val gives 0 for a blank or non-numeric quantity. In that case every quantity change
            ' below adds or subtracts zero, while values and averages are still recalculated.
            TransQty = Val(ps.Fields("Supp").Value & "")
            ' CsgQty stays 1 throughout, so each quantity product below reduces to KitQty times
            ' TransQty, or to TransQty alone.
            CsgQty = 1

            ' ********* Kits **************
            csgncode = "SELECT * FROM Kit Where KitCode = '" & Replace(Transpart, "'", "''") & "'"
            ' Each Kit row with this KitCode is one component, and single quotes in the part code
            ' are doubled so it can sit inside the SQL literal. A part with no Kit rows skips both
            ' stages and only closes the recordsets.
            kits = pbsdb.OpenRecordset(csgncode)
            ' Cost accumulates the cost of one kit across its components.
            Cost = 0
            ItemCost = 0

            ' A DAO recordset reports a RecordCount above zero as soon as it holds any row, which
            ' is all this test needs.
            If kits.RecordCount > 0 Then
                kits.MoveFirst()

                Do While Not kits.EOF
                    KitPart = Trim(kits.Fields("KitPart").Value & "")
                    KitQty = Val(kits.Fields("KitQty").Value & "")

                    prod.Seek("=", KitPart)
                    ' A component missing from Product, or whose trimmed code is empty (an empty
                    ' string compares below Space(20)), is skipped entirely: no stock change, no
                    ' usage graph and no stock move.
                    If Not prod.NoMatch And KitPart > Space(20) Then
                        ' errorMessage holds the text left by the helper that failed.
                        If (EditRec(prod)) = False Then
                            Throw New Exception("Error-Edit Kit " & prod.Name & "-" & errorMessage)
                        End If

                        ' This is the stock before the movement. For a ZeroStock component it is
                        ' the value the stock move records.
                        InStkQty = Val(prod.Fields("InStkQty").Value & "")
                        InWH = 0
                        ItemCost = 0

                        ' A ZeroStock part keeps its stock and cost untouched, so its ItemCost
                        ' stays 0 and adds nothing to the kit cost.
                        If prod.Fields("ZeroStock").Value = False Then
                            ' This value is based on the stock before the movement, and it is
                            ' recomputed after the stock changes further down.
                            prod.Fields("InstkVal").Value = Val(prod.Fields("InStkqty").Value & "") * Val(prod.Fields("AveCost").Value & "")
                            ' Usage grows by the quantity consumed. For example, KitQty 2 and
                            ' TransQty 3 add 6 to both month-to-date and year-to-date usage.
                            prod.Fields("UseQtyMtd").Value = Val(prod.Fields("UseQtyMtd").Value & "") + (KitQty * TransQty * CsgQty)
                            prod.Fields("UseQtyYtd").Value = Val(prod.Fields("UseQtyYtd").Value & "") + (KitQty * TransQty * CsgQty)
                            If csgnavail = True Then
                                ' Consignment rows are keyed by part and area. A missing store row
                                ' is created with only Part and Area set, and Val turns its empty
                                ' fields into 0, so it starts from zero usage and stock.
                                prodcsgn.Seek("=", KitPart, StoreCode)
                                If Not prodcsgn.NoMatch Then
                                    If (EditRec(prodcsgn)) = False Then
                                        Throw New Exception("Error-Edit Kit " & prodcsgn.Name & "-" & errorMessage)
                                    End If
                                Else
                                    If (AddNewRec(prodcsgn)) = False Then
                                        Throw New Exception("Error-AddNew Kit " & prodcsgn.Name & "-" & errorMessage)
                                    End If
                                    prodcsgn.Fields("Part").Value = KitPart
                                    prodcsgn.Fields("Area").Value = StoreCode
                                End If
                                prodcsgn.Fields("UseQtyMtd").Value = Val(prodcsgn.Fields("UseQtyMtd").Value & "") + (KitQty * TransQty * CsgQty)
                                prodcsgn.Fields("UseQtyYtd").Value = Val(prodcsgn.Fields("UseQtyYtd").Value & "") + (KitQty * TransQty * CsgQty)
                                ' The store stock is reduced without checking what is available,
                                ' so it may fall below zero.
                                prodcsgn.Fields("InStkQty").Value = Val(prodcsgn.Fields("InStkQty").Value & "") - (KitQty * TransQty * CsgQty)
                                ' A store row with no cost of its own inherits the product's
                                ' average and last cost, so that its stock value is not left at
                                ' zero.
                                If Val(prodcsgn.Fields("AveCost").Value & "") = 0 And Val(prod.Fields("AveCost").Value & "") > 0 Then
                                    prodcsgn.Fields("AveCost").Value = Val(prod.Fields("AveCost").Value & "")
                                End If
                                If Val(prodcsgn.Fields("LastCost").Value & "") = 0 And Val(prod.Fields("LastCost").Value & "") > 0 Then
                                    prodcsgn.Fields("LastCost").Value = Val(prod.Fields("LastCost").Value & "")
                                End If
                                prodcsgn.Fields("InStkVal").Value = Val(prodcsgn.Fields("InStkQty").Value & "") * Val(prodcsgn.Fields("AveCost").Value & "")
                                ' LocalQty is stock less the quantity on customer orders, valued
                                ' at average cost. For example, 20 in stock with 5 on order gives
                                ' 15.
                                prodcsgn.Fields("LocalQty").Value = Val(prodcsgn.Fields("InStkQty").Value & "") - Val(prodcsgn.Fields("CustOrdQty").Value & "")
                                prodcsgn.Fields("LocalVal").Value = Val(prodcsgn.Fields("LocalQty").Value & "") * Val(prodcsgn.Fields("AveCost").Value & "")

                                ' The store row must be saved before the warehouse Seek moves the
                                ' recordset to another row. When the store is also the warehouse,
                                ' that Seek reads the row just saved.
                                If (UpdateRec(prodcsgn)) = False Then
                                    Throw New Exception("Error-UpdateRec " & prodcsgn.Name & "-" & errorMessage)
                                End If
                                prodcsgn.Seek("=", KitPart, WarehouseID)
                                If Not prodcsgn.NoMatch Then
                                    InWH = Val(prodcsgn.Fields("InStkqty").Value & "")
                                Else
                                    InWH = 0
                                End If
                                ' Product stock is replaced by addCsgn's result for this part,
                                ' taken after the store row was saved, instead of being
                                ' decremented directly.
                                prod.Fields("InStkQty").Value = addCsgn(KitPart, pbsdb)
                            Else
                                ' Without consignment, the product row itself is drawn down, and
                                ' its whole stock counts as warehouse stock.
                                prod.Fields("Instkqty").Value = Val(prod.Fields("InStkqty").Value & "") - (KitQty * TransQty * CsgQty)
                                InWH = Val(prod.Fields("InstkQty").Value & "")
                            End If
                            ' With consignment, only the warehouse area's stock, not the product
                            ' total, is set against customer orders.
                            prod.Fields("LocalQty").Value = InWH - Val(prod.Fields("CustOrdQty").Value & "")
                            prod.Fields("LocalVal").Value = Val(prod.Fields("LocalQty").Value & "") * Val(prod.Fields("AveCost").Value & "")
                            prod.Fields("InStkVal").Value = Val(prod.Fields("InStkQty").Value & "") * Val(prod.Fields("AveCost").Value & "")
                            ' ItemCost is this component's cost for one kit, average cost times
                            ' quantity per kit. For example, components averaging 3 and 4 at kit
                            ' quantities 2 and 1 give ItemCost 6 and 4, and a kit Cost of 10.
                            ItemCost = Val(prod.Fields("AveCost").Value & "") * KitQty
                            Cost += ItemCost
                            InStkQty = Val(prod.Fields("InStkQty").Value & "")
                            ' LastModified takes Info.VelvatixDate, not the processing date.
                            prod.Fields("LastModified").Value = rs.Fields("VelvatixDate").Value
                            If (UpdateRec(prod)) = False Then
                                Throw New Exception("Error-UpdateRec Kit" & prod.Name & "-" & errorMessage)
                            End If
                        End If

                        ' In dd/MM/yyyy text, characters 4-5 are the month and 7-10 the four-digit
                        ' year. These become the Year and Month keys for both graph tables.
                        montho = CInt(Val(Mid(dateout, 4, 2)))
                        yearo = CInt(Val(Mid(dateout, 7, 4)))
                        ' Usage graphs are written for every found component, ZeroStock ones
                        ' included. They are dated by Info.VelvatixDate, not by the sale.
                        prodgrh.Seek("=", KitPart, yearo, montho)
                        ' A month with no graph row yet gets one with its key fields set, and the
                        ' usage is then added in either case.
                        If Not prodgrh.NoMatch Then
                            If EditRec(prodgrh) = False Then
                                Throw New Exception("Error-UpdateRec Kit " & prodgrh.Name & "-" & errorMessage)
                            End If
                        Else
                            If (AddNewRec(prodgrh)) = False Then
                                Throw New Exception("Error-UpdateRec Kit " & prodgrh.Name & "-" & errorMessage)
                            End If
                            prodgrh.Fields("Part").Value = KitPart
                            prodgrh.Fields("Year").Value = yearo
                            prodgrh.Fields("Month").Value = montho
                        End If
                        prodgrh.Fields("UsageQty").Value = Val(prodgrh.Fields("UsageQty").Value & "") + (KitQty * TransQty * CsgQty)
                        If (UpdateRec(prodgrh)) = False Then
                            Throw New Exception("Error-UpdateRec Kit " & prodgrh.Name & "-" & errorMessage)
                        End If

                        montho = CInt(Val(Mid(dateout, 4, 2)))
                        yearo = CInt(Val(Mid(dateout, 7, 4)))
                        ' The per-area graph is written for StoreCode whether or not consignment
                        ' is on.
                        csgngrh.Seek("=", KitPart, StoreCode, yearo, montho)
                        If Not csgngrh.NoMatch Then
                            If (EditRec(csgngrh)) = False Then
                                Throw New Exception(" Error-UpdateRec Kit " & csgngrh.Name & "-" & errorMessage)
                            End If
                        Else
                            If (AddNewRec(csgngrh)) = False Then
                                Throw New Exception("Error-UpdateRec Kit " & csgngrh.Name & "-" & errorMessage)
                            End If
                            csgngrh.Fields("Part").Value = KitPart
                            csgngrh.Fields("Area").Value = StoreCode
                            csgngrh.Fields("Year").Value = yearo
                            csgngrh.Fields("Month").Value = montho
                        End If
                        csgngrh.Fields("UsageQty").Value = Val(csgngrh.Fields("UsageQty").Value & "") + (KitQty * TransQty * CsgQty)
                        If (UpdateRec(csgngrh)) = False Then
                            Throw New Exception("Error-UpdateRec " & csgngrh.Name & "-" & errorMessage)
                        End If


                        ' Each component gets its own KM row with the same invoice-based ID as the
                        ' kit row, and a negative Supp for stock going out.
                        If velvatix.Fields("SupressKitTrn").Value = False Then ' add stock moves kit items
                            AddNewRec(stkMove)
                            stkMove.Fields("ID").Value = "KM" & Trim(ps.Fields("InvNo").Value & "")
                            stkMove.Fields("Reference").Value = Trim(ps.Fields("Reference").Value & "")
                            stkMove.Fields("FromArea").Value = StoreCode
                            stkMove.Fields("InvNo").Value = Trim(ps.Fields("InvNo").Value & "")
                            stkMove.Fields("DueDate").Value = Trim(ps.Fields("DueDate").Value & "")
                            stkMove.Fields("TrnType").Value = "KM"
                            stkMove.Fields("Part").Value = KitPart
                            stkMove.Fields("Supp").Value = -KitQty * TransQty * CsgQty
                            ' Cost is the per-kit ItemCost, which is 0 for a ZeroStock component.
                            ' WHQty is 0 when no warehouse row was found.
                            stkMove.Fields("Cost").Value = ItemCost
                            stkMove.Fields("InStkQty").Value = InStkQty
                            stkMove.Fields("WHQty").Value = InWH
                            stkMove.Fields("BatchNo").Value = Trim(ps.Fields("BatchNo").Value & "")
                            stkMove.Fields("Source").Value = Trim(ps.Fields("Source").Value & "")
                            UpdateRec(stkMove)
                        End If

                    End If
                    ' Advancing outside the found-part test keeps a skipped component from
                    ' stalling the loop.
                    kits.MoveNext()
                Loop

                ' *******************  package ************************

                prod.Seek("=", Transpart)
                ' The kit part is booked in only if it exists in Product. Otherwise the component
                ' changes above stand and no kit stock move is written.
                If Not prod.NoMatch Then
                    InWH = 0
                    InStkQty = Val(prod.Fields("InStkQty").Value & "")
                    ' A ZeroStock kit part keeps its stock and cost, but its stock move is still
                    ' written, with the stock read above and a cost of 0.
                    If prod.Fields("ZeroStock").Value = False Then

                        If (EditRec(prod)) = False Then
                            Throw New Exception("Error-EditRec Kit " & prod.Name & "-" & errorMessage)
                        End If

                        PrevAveCost = Val(prod.Fields("AveCost").Value & "")
                        ' Adjust is the stock held before this quantity is booked in and PrevStk
                        ' adds it, so PrevStk is the stock after booking in.
                        Adjust = Val(prod.Fields("InStkQty").Value & "")
                        PrevStk = Adjust + TransQty * CsgQty
                        prevCost = Cost

                        ' LastCost is the summed component cost of one kit.
                        prod.Fields("LastCost").Value = Cost
                        ' The average restarts at Cost when there is no previous average, when at
                        ' most one unit was held, or when the new total is under one unit. For
                        ' example, Adjust 1 and TransQty 4 give AveCost equal to Cost even when a
                        ' previous average exists.
                        If PrevAveCost = 0 Or Adjust <= 1 Or PrevStk < 1 Then
                            prod.Fields("AveCost").Value = Cost
                        Else
                            ' This is a weighted average of the stock already held and the
                            ' quantity booked in at the summed component cost. For example,
                            ' InStkQty 10, TransQty 4, PrevAveCost 5 and Cost 8 give Adjust 10,
                            ' PrevStk 14 and AveCost (10*5 + 4*8)/14 = about 5.86.
                            prod.Fields("AveCost").Value = ((Adjust * PrevAveCost) + (TransQty * CsgQty * Cost)) / PrevStk
                        End If
                        ' This value is based on the stock before booking in, and it is recomputed
                        ' once the stock has been raised below.
                        prod.Fields("InstkVal").Value = Val(prod.Fields("InStkqty").Value & "") * Val(prod.Fields("AveCost").Value & "")

                        ' This mirrors the component branch, but it adds the kit quantity to the
                        ' store row instead of subtracting it.
                        If csgnavail = True Then
                            prodcsgn.Seek("=", Transpart, StoreCode)
                            If Not prodcsgn.NoMatch Then
                                If (EditRec(prodcsgn)) = False Then
                                    Throw New Exception("Error-Edit Kit " & prodcsgn.Name & "-" & errorMessage)
                                End If
                            Else
                                If (AddNewRec(prodcsgn)) = False Then
                                    Throw New Exception("Error-AddNew Kit " & prodcsgn.Name & "-" & errorMessage)
                                End If
                                prodcsgn.Fields("Part").Value = Transpart
                                prodcsgn.Fields("Area").Value = StoreCode
                            End If
                            ' These are read before the store row changes, so the average below
                            ' weighs the store's own previous stock and cost, not the product
                            ' totals.
                            PrevAveCostCsgn = Val(prodcsgn.Fields("AveCost").Value & "")
                            PrevStkCsgn = Val(prodcsgn.Fields("InStkQty").Value & "")
                            PrevStkCsgnTotal = PrevStkCsgn + TransQty * CsgQty
                            prodcsgn.Fields("InStkQty").Value = Val(prodcsgn.Fields("InStkQty").Value & "") + (TransQty * CsgQty)
                            prodcsgn.Fields("LastCost").Value = Cost
                            ' PrevStkCsgnTotal is this store's own stock PrevStkCsgn plus the
                            ' quantity booked in. The first tests keep the
                            ' divisor at 1 or more before dividing.
                            If PrevAveCostCsgn = 0 Or PrevStkCsgn <= 1 Or PrevStkCsgnTotal < 1 Then
                                ' For example, a store holding 0 that receives 3 simply takes
                                ' Cost.
                                prodcsgn.Fields("AveCost").Value = Cost
                            Else
                                prodcsgn.Fields("AveCost").Value = ((PrevStkCsgn * PrevAveCostCsgn) + (TransQty * CsgQty * Cost)) / PrevStkCsgnTotal
                            End If

                            prodcsgn.Fields("InStkVal").Value = Val(prodcsgn.Fields("InStkQty").Value & "") * Val(prodcsgn.Fields("AveCost").Value & "")
                            prodcsgn.Fields("LocalQty").Value = Val(prodcsgn.Fields("InStkQty").Value & "") - Val(prodcsgn.Fields("CustOrdQty").Value & "")
                            prodcsgn.Fields("LocalVal").Value = Val(prodcsgn.Fields("LocalQty").Value & "") * Val(prodcsgn.Fields("AveCost").Value & "")

                            If (UpdateRec(prodcsgn)) = False Then
                                Throw New Exception("Error-UpdateRec Kit " & prodcsgn.Name & "-" & errorMessage)
                            End If
                            ' As with the components, the save above must come before this Seek,
                            ' and product stock is then taken from addCsgn.
                            prodcsgn.Seek("=", Transpart, WarehouseID)
                            If Not prodcsgn.NoMatch Then
                                InWH = Val(prodcsgn.Fields("InStkqty").Value & "")
                            Else
                                InWH = 0
                            End If
                            prod.Fields("InStkQty").Value = addCsgn(Transpart, pbsdb)
                        Else
                            ' Without consignment, the kit quantity is added straight to the
                            ' product row.
                            prod.Fields("Instkqty").Value = Val(prod.Fields("Instkqty").Value & "") + (TransQty * CsgQty)
                            InWH = Val(prod.Fields("InstkQty").Value & "")
                        End If
                        prod.Fields("LocalQty").Value = InWH - Val(prod.Fields("CustOrdQty").Value & "")
                        prod.Fields("LocalVal").Value = Val(prod.Fields("LocalQty").Value & "") * Val(prod.Fields("AveCost").Value & "")
                        prod.Fields("InStkVal").Value = Val(prod.Fields("InStkQty").Value & "") * Val(prod.Fields("AveCost").Value & "")
                        ' This is kept for the kit stock move, and it stays 0 when the kit part is
                        ' ZeroStock.
                        Avcost = Val(prod.Fields("AveCost").Value & "")
                        InStkQty = Val(prod.Fields("InStkQty").Value & "")
                        prod.Fields("LastModified").Value = rs.Fields("VelvatixDate").Value
                        If (UpdateRec(prod)) = False Then
                            Throw New Exception("Error-UpdateRec Kit " & prod.Name & "-" & errorMessage)
                        End If
                    End If

                    If velvatix.Fields("SupressKitTrn").Value = False Then ' add stock moves main item

                        AddNewRec(stkMove)
                        stkMove.Fields("ID").Value = "KM" & Trim(ps.Fields("InvNo").Value & "")
                        stkMove.Fields("Reference").Value = Trim(ps.Fields("Reference").Value & "")
                        stkMove.Fields("FromArea").Value = StoreCode
                        stkMove.Fields("InvNo").Value = Trim(ps.Fields("InvNo").Value & "")
                        stkMove.Fields("DueDate").Value = Trim(ps.Fields("DueDate").Value & "")
                        stkMove.Fields("TrnType").Value = "KM"
                        stkMove.Fields("Part").Value = Transpart
                        ' A positive Supp means the kit part comes into stock, matching the
                        ' negative component rows under the same ID.
                        stkMove.Fields("Supp").Value = TransQty * CsgQty
                        stkMove.Fields("Cost").Value = Avcost
                        stkMove.Fields("InStkQty").Value = InStkQty
                        stkMove.Fields("WHQty").Value = InWH
                        stkMove.Fields("BatchNo").Value = Trim(ps.Fields("BatchNo").Value & "")
                        stkMove.Fields("Source").Value = Trim(ps.Fields("Source").Value & "")
                        UpdateRec(stkMove)
                    End If
                End If

            End If

            ' *********************************************************************
            rs.Close()
            velvatix.Close()
            prod.Close()
            prodgrh.Close()
            csgngrh.Close()
            prodcsgn.Close()
            stkMove.Close()
            kits.Close()

            ' This is reached only when nothing threw, after every recordset, including kits, has
            ' been closed.
            Success = "Success"

        Catch ex As Exception
            ' The catch closes the same recordsets. Rows already saved by UpdateRec before the
            ' failure stay saved, because nothing in this function undoes them.
            rs.Close()
            velvatix.Close()
            prod.Close()
            prodgrh.Close()
            csgngrh.Close()
            prodcsgn.Close()
            stkMove.Close()
            ' kits is still Nothing if the failure came before the Kit query was opened.
            If kits IsNot Nothing Then kits.Close()
            ' The leading "!" marks the returned text as a failure.
            Success = "!" & ex.Message
        End Try

        Return Success
    End Function
End Class
