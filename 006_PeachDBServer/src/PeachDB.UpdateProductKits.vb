Imports System.math
Partial Public Class PeachDB
#Region "Update Product Kits (for Invoice Processing)"

    ''' <summary>
    ''' Updates stock for one invoice line whose Part is a kit code. It returns "Success" or "!"
    ''' followed by the error text, and never throws to the caller.
    ''' </summary>
    Private Function UpdateProductKits(ByVal StoreCode As String, ByVal pbsdb As DAO.Database, ByVal ps As DAO.Recordset) As String

        Dim today As String
        Dim unitcost, unitcost2, whQty As Double
        Dim recQty As Single
        Dim dbs1 As DAO.Recordset
        Dim dbinfo As DAO.Recordset
        Dim dbpbsinfo As DAO.Recordset
        Dim dbprodkits As DAO.Recordset
        Dim dbprod As DAO.Recordset
        Dim dbstktrans As DAO.Recordset
        Dim dbProdGrph As DAO.Recordset
        Dim dbCsgnGrph As DAO.Recordset
        Dim monthnum, yearnum As Integer
        Dim dbprodge As DAO.Recordset
        Dim kpart, ppart As String
        Dim freight As Single
        Dim useqty As Single
        Dim kqty As Single
        Dim sql As String
        Dim qdf As DAO.QueryDef
        Dim kcost As Double
        Dim csgnwh As String = ""
        Dim ckcost As Single
        Dim cusecost As Single
        Dim oldqty, newqty As Single
        Dim csgncost As Double
        Dim csgnqty, newcsgnqty As Single
        Dim iok As Boolean
        Dim cflag As Boolean

        dbinfo = pbsdb.OpenRecordset("Info")
        dbpbsinfo = pbsdb.OpenRecordset("VELVATIXInfo")
        dbprodkits = pbsdb.OpenRecordset("Product")

        dbs1 = pbsdb.OpenRecordset("ProdCsgn")

        dbstktrans = pbsdb.OpenRecordset("Stktrans")
        ' Seek needs an index on a table-type recordset. ProdCsgn's "Part" index also takes the
        ' area, and the graph indexes also take the year and month.
        dbprodkits.Index = "Part"

        dbProdGrph = pbsdb.OpenRecordset("ProdGrph")
        dbProdGrph.Index = "Part"
        dbCsgnGrph = pbsdb.OpenRecordset("CsgnGrph")
        dbCsgnGrph.Index = "Part"

        Try

            dbs1.Index = "Part"

            ' Consignment mode comes from Info.CsgnYN. CsgnWH names the warehouse area whose
            ' quantity feeds LocalQty.
            iok = dbinfo.Fields("CsgnYN").Value = True
            If iok Then
                cflag = True
                csgnwh = (Trim(dbinfo.Fields("CsgnWH").Value & ""))
            Else
                cflag = False
                csgnwh = ""
            End If

            today = Format(dbinfo.Fields("Pbsdate").Value, "dd/MM/yyyy")

            ppart = Trim(ps.Fields("Part").Value & "")
            ' Supp on the invoice line is the number of kits built. Each component's usage is
            ' KitQty times this. For example, KitQty 2 and Supp 5 use 10 units.
            freight = Val(ps.Fields("Supp").Value & "")
            ' useqty is always 1 here, so it only scales the quantities by one.
            useqty = 1

            ' A parameter is used instead of joining the text, so a part code containing a quote
            ' cannot break the SQL.
            sql = "PARAMETERS pKitCode Text ( 255 ); SELECT * FROM Kit Where KitCode = pKitCode"

            qdf = pbsdb.CreateQueryDef("", sql)
            qdf.Parameters("pKitCode").Value = ppart
            dbprodge = qdf.OpenRecordset()


            cusecost = 0
            ckcost = 0
            ' With no Kit rows for this part, nothing is changed and "Success" is still returned.
            If dbprodge.RecordCount > 0 Then
                dbprodge.MoveFirst()

                Do While Not dbprodge.EOF
                    kpart = Trim(dbprodge.Fields("KitPart").Value & "")
                    kqty = Val(dbprodge.Fields("KitQty").Value & "")

                    dbprodkits.Seek("=", kpart)

                    ' A blank component code trims to an empty string, which sorts below 20
                    ' spaces, so it is skipped.
                    If Not dbprodkits.NoMatch And kpart > Space(20) Then
                        If EditRec(dbprodkits) = False Then Throw New Exception("Error-Edit Kit " & dbprodkits.Name & "-" & errorMessage)

                        recQty = Val(dbprodkits.Fields("InStkQty").Value & "")
                        whQty = 0

                        ' ZeroStock parts keep their quantities and values unchanged. Their usage
                        ' history and stock movement below are still recorded.
                        If dbprodkits.Fields("ZeroStock").Value = False Then
                            dbprodkits.Fields("InstkVal").Value = Val(dbprodkits.Fields("InStkqty").Value & "") * Val(dbprodkits.Fields("AveCost").Value & "")

                            dbprodkits.Fields("UseQtyMtd").Value = Val(dbprodkits.Fields("UseQtyMtd").Value & "") + kqty * freight * useqty
                            dbprodkits.Fields("UseQtyYtd").Value = Val(dbprodkits.Fields("UseQtyYtd").Value & "") + kqty * freight * useqty

                            If cflag Then

                                ' ProdCsgn is keyed by part and area. A missing store row is
                                ' created, so usage is never lost for a new store.
                                dbs1.Seek("=", kpart, StoreCode)
                                If Not dbs1.NoMatch Then
                                    If EditRec(dbs1) = False Then Throw New Exception("Error-Edit Kit " & dbs1.Name & "-" & errorMessage)
                                Else
                                    If AddNewRec(dbs1) = False Then Throw New Exception("Error-AddNew Kit " & dbs1.Name & "-" & errorMessage)
                                    dbs1.Fields("Part").Value = kpart
                                    dbs1.Fields("Area").Value = StoreCode

                                End If

                                dbs1.Fields("UseQtyMtd").Value = Val(dbs1.Fields("UseQtyMtd").Value & "") + kqty * freight * useqty
                                dbs1.Fields("UseQtyYtd").Value = Val(dbs1.Fields("UseQtyYtd").Value & "") + kqty * freight * useqty
                                dbs1.Fields("InStkQty").Value = Val(dbs1.Fields("InStkQty").Value & "") - kqty * freight * useqty

                                ' Seeds the store's costs from the product master when the store
                                ' has none, so InStkVal and LocalVal below are not valued at zero.
                                If Val(dbs1.Fields("AveCost").Value & "") = 0 And Val(dbprodkits.Fields("AveCost").Value & "") > 0 Then dbs1.Fields("AveCost").Value = Val(dbprodkits.Fields("AveCost").Value & "")

                                If Val(dbs1.Fields("LastCost").Value & "") = 0 And Val(dbprodkits.Fields("LastCost").Value & "") > 0 Then dbs1.Fields("LastCost").Value = Val(dbprodkits.Fields("LastCost").Value & "")

                                dbs1.Fields("InStkVal").Value = Val(dbs1.Fields("InStkQty").Value & "") * Val(dbs1.Fields("AveCost").Value & "")
                                dbs1.Fields("LocalQty").Value = Val(dbs1.Fields("InStkQty").Value & "") - Val(dbs1.Fields("CustOrdQty").Value & "")
                                dbs1.Fields("LocalVal").Value = Val(dbs1.Fields("LocalQty").Value & "") * Val(dbs1.Fields("AveCost").Value & "")

                                If UpdateRec(dbs1) = False Then Throw New Exception("Error-UpdateRec " & dbs1.Name & "-" & errorMessage)

                                ' whQty is the consignment warehouse's quantity. It, not the
                                ' product total, drives the product's LocalQty below.
                                dbs1.Seek("=", kpart, csgnwh)
                                If Not dbs1.NoMatch Then
                                    whQty = Val(dbs1.Fields("InStkqty").Value & "")
                                Else
                                    whQty = 0
                                End If
                                ' In consignment mode the product row is not decremented here. Its
                                ' InStkQty is set from addCsgn, which is called only after the
                                ' store row has been saved.
                                dbprodkits.Fields("InStkQty").Value = addCsgn(kpart, pbsdb)



                            Else

                                dbprodkits.Fields("Instkqty").Value = Val(dbprodkits.Fields("InStkqty").Value & "") - kqty * freight * useqty

                                whQty = Val(dbprodkits.Fields("InstkQty").Value & "")


                            End If

                            dbprodkits.Fields("LocalQty").Value = whQty - Val(dbprodkits.Fields("CustOrdQty").Value & "")
                            dbprodkits.Fields("LocalVal").Value = Val(dbprodkits.Fields("LocalQty").Value & "") * Val(dbprodkits.Fields("AveCost").Value & "")
                            dbprodkits.Fields("InStkVal").Value = Val(dbprodkits.Fields("InStkQty").Value & "") * Val(dbprodkits.Fields("AveCost").Value & "")

                            ' This is the component cost for one kit, not for the whole build. For
                            ' example, KitQty 2 at 3.50 adds 7.00, so cusecost ends as the cost of
                            ' one finished kit.
                            ckcost = Val(dbprodkits.Fields("AveCost").Value & "") * kqty
                            cusecost = cusecost + ckcost
                            ' recQty is re-read after the change, so the movement shows stock
                            ' after this component is used.
                            recQty = Val(dbprodkits.Fields("InStkQty").Value & "")
                            dbprodkits.Fields("LastModified").Value = dbinfo.Fields("VelvatixDate").Value

                            If UpdateRec(dbprodkits) = False Then Throw New Exception("Error-UpdateRec Kit" & dbprodkits.Name & "-" & errorMessage)

                        End If



                        ' Pbsdate was formatted dd/MM/yyyy, so the month is characters 4-5 and the
                        ' year characters 7-10. Changing that format breaks these offsets.
                        monthnum = CInt(Val(Mid(today, 4, 2)))
                        yearnum = CInt(Val(Mid(today, 7, 4)))

                        dbProdGrph.Seek("=", kpart, yearnum, monthnum)
                        If Not dbProdGrph.NoMatch Then
                            If EditRec(dbProdGrph) = False Then Throw New Exception("Error-UpdateRec Kit " & dbProdGrph.Name & "-" & errorMessage)
                        Else
                            If AddNewRec(dbProdGrph) = False Then Throw New Exception("Error-UpdateRec Kit " & dbProdGrph.Name & "-" & errorMessage)
                            dbProdGrph.Fields("Part").Value = kpart
                            dbProdGrph.Fields("Year").Value = yearnum
                            dbProdGrph.Fields("Month").Value = monthnum
                        End If

                        dbProdGrph.Fields("UsageQty").Value = Val(dbProdGrph.Fields("UsageQty").Value & "") + kqty * freight * useqty
                        If UpdateRec(dbProdGrph) = False Then Throw New Exception("Error-UpdateRec Kit " & dbProdGrph.Name & "-" & errorMessage)

                        monthnum = CInt(Val(Mid(today, 4, 2)))
                        yearnum = CInt(Val(Mid(today, 7, 4)))

                        ' Per-store usage history is written whether or not consignment is on.
                        dbCsgnGrph.Seek("=", kpart, StoreCode, yearnum, monthnum)
                        If Not dbCsgnGrph.NoMatch Then
                            If EditRec(dbCsgnGrph) = False Then Throw New Exception(" Error-UpdateRec Kit " & dbCsgnGrph.Name & "-" & errorMessage)
                        Else
                            If AddNewRec(dbCsgnGrph) = False Then Throw New Exception("Error-UpdateRec Kit " & dbCsgnGrph.Name & "-" & errorMessage)
                            dbCsgnGrph.Fields("Part").Value = kpart
                            dbCsgnGrph.Fields("Area").Value = StoreCode
                            dbCsgnGrph.Fields("Year").Value = yearnum
                            dbCsgnGrph.Fields("Month").Value = monthnum
                        End If

                        dbCsgnGrph.Fields("UsageQty").Value = Val(dbCsgnGrph.Fields("UsageQty").Value & "") + kqty * freight * useqty
                        If UpdateRec(dbCsgnGrph) = False Then Throw New Exception("Error-UpdateRec " & dbCsgnGrph.Name & "-" & errorMessage)

                        ' When SupressKitTrn is set, stock still changes but no movement is
                        ' logged.
                        If dbpbsinfo.Fields("SupressKitTrn").Value = False Then
                            AddNewRec(dbstktrans)
                            ' Component movements share the "KM" plus invoice number ID with the
                            ' kit movement. Supp is negative because stock goes out.
                            dbstktrans.Fields("ID").Value = "KM" & Trim(ps.Fields("InvNo").Value & "")
                            dbstktrans.Fields("Reference").Value = Trim(ps.Fields("Reference").Value & "")
                            dbstktrans.Fields("FromArea").Value = StoreCode
                            dbstktrans.Fields("InvNo").Value = Trim(ps.Fields("InvNo").Value & "")
                            dbstktrans.Fields("DueDate").Value = Trim(ps.Fields("DueDate").Value & "")
                            dbstktrans.Fields("TrnType").Value = "KM"
                            dbstktrans.Fields("Part").Value = kpart
                            dbstktrans.Fields("Supp").Value = -kqty * freight * useqty
                            dbstktrans.Fields("Cost").Value = ckcost
                            dbstktrans.Fields("InStkQty").Value = recQty
                            dbstktrans.Fields("WHQty").Value = whQty
                            dbstktrans.Fields("BatchNo").Value = Trim(ps.Fields("BatchNo").Value & "")
                            dbstktrans.Fields("Source").Value = Trim(ps.Fields("Source").Value & "")
                            UpdateRec(dbstktrans)
                        End If

                    End If
                    dbprodge.MoveNext()

                Loop

                ' The finished kit is added only after every component has been taken out, because
                ' its cost is the cusecost total built in the loop.
                dbprodkits.Seek("=", ppart)
                ' If the kit code has no Product row, the components have already been deducted
                ' but no kit stock or kit movement is recorded.
                If Not dbprodkits.NoMatch Then
                    whQty = 0
                    recQty = Val(dbprodkits.Fields("InStkQty").Value & "")

                    If dbprodkits.Fields("ZeroStock").Value = False Then

                        If EditRec(dbprodkits) = False Then Throw New Exception("Error-EditRec Kit " & dbprodkits.Name & "-" & errorMessage)

                        unitcost2 = Val(dbprodkits.Fields("AveCost").Value & "")
                        ' The kit's stock has not been raised yet at this point, so oldqty is the
                        ' current stock less the kits being built, and newqty is the current
                        ' stock.
                        oldqty = Val(dbprodkits.Fields("InStkQty").Value & "") - freight * useqty
                        newqty = oldqty + freight * useqty
                        kcost = cusecost
                        dbprodkits.Fields("LastCost").Value = cusecost
                        ' With no prior cost, or fewer than one unit either side, the average
                        ' takes the new kit cost outright. This avoids dividing by a quantity
                        ' below one.
                        If unitcost2 = 0 Or oldqty <= 1 Or newqty < 1 Then
                            dbprodkits.Fields("AveCost").Value = cusecost
                        Else
                            ' Weighted average of old stock and newly built kits. For example, 10
                            ' on hand at 5.00 plus 2 built at a kit cost of 8.00 gives (50 + 16) /
                            ' 12 = 5.50.
                            dbprodkits.Fields("AveCost").Value = (oldqty * unitcost2 + freight * useqty * cusecost) / newqty
                        End If
                        dbprodkits.Fields("InstkVal").Value = Val(dbprodkits.Fields("InStkqty").Value & "") * Val(dbprodkits.Fields("AveCost").Value & "")

                        If cflag Then
                            dbs1.Seek("=", ppart, StoreCode)
                            If Not dbs1.NoMatch Then
                                If EditRec(dbs1) = False Then Throw New Exception("Error-Edit Kit " & dbs1.Name & "-" & errorMessage)
                            Else
                                If AddNewRec(dbs1) = False Then Throw New Exception("Error-AddNew Kit " & dbs1.Name & "-" & errorMessage)
                                dbs1.Fields("Part").Value = ppart
                                dbs1.Fields("Area").Value = StoreCode

                            End If

                            csgncost = Val(dbs1.Fields("AveCost").Value & "")
                            csgnqty = Val(dbs1.Fields("InStkQty").Value & "")
                            newcsgnqty = oldqty + freight * useqty
                            dbs1.Fields("InStkQty").Value = Val(dbs1.Fields("InStkQty").Value & "") + freight * useqty
                            dbs1.Fields("LastCost").Value = cusecost
                            ' Same fallback as the product average, applied to the store's
                            ' consignment row.
                            If csgncost = 0 Or csgnqty <= 1 Or newcsgnqty < 1 Then
                                dbs1.Fields("AveCost").Value = cusecost
                            Else
                                dbs1.Fields("AveCost").Value = (csgnqty * csgncost + freight * useqty * cusecost) / newcsgnqty
                            End If
                            dbs1.Fields("InStkVal").Value = Val(dbs1.Fields("InStkQty").Value & "") * Val(dbs1.Fields("AveCost").Value & "")
                            dbs1.Fields("LocalQty").Value = Val(dbs1.Fields("InStkQty").Value & "") - Val(dbs1.Fields("CustOrdQty").Value & "")
                            dbs1.Fields("LocalVal").Value = Val(dbs1.Fields("LocalQty").Value & "") * Val(dbs1.Fields("AveCost").Value & "")

                            If UpdateRec(dbs1) = False Then Throw New Exception("Error-UpdateRec Kit " & dbs1.Name & "-" & errorMessage)

                            dbs1.Seek("=", ppart, csgnwh)
                            If Not dbs1.NoMatch Then
                                whQty = Val(dbs1.Fields("InStkqty").Value & "")
                            Else
                                whQty = 0
                            End If

                            ' Same order as for components: the store row is saved before addCsgn
                            ' sets the product total.
                            dbprodkits.Fields("InStkQty").Value = addCsgn(ppart, pbsdb)


                        Else

                            dbprodkits.Fields("Instkqty").Value = Val(dbprodkits.Fields("Instkqty").Value & "") + freight * useqty

                            whQty = Val(dbprodkits.Fields("InstkQty").Value & "")

                        End If

                        dbprodkits.Fields("LocalQty").Value = whQty - Val(dbprodkits.Fields("CustOrdQty").Value & "")
                        dbprodkits.Fields("LocalVal").Value = Val(dbprodkits.Fields("LocalQty").Value & "") * Val(dbprodkits.Fields("AveCost").Value & "")
                        dbprodkits.Fields("InStkVal").Value = Val(dbprodkits.Fields("InStkQty").Value & "") * Val(dbprodkits.Fields("AveCost").Value & "")

                        unitcost = Val(dbprodkits.Fields("AveCost").Value & "")
                        recQty = Val(dbprodkits.Fields("InStkQty").Value & "")
                        dbprodkits.Fields("LastModified").Value = dbinfo.Fields("VelvatixDate").Value
                        If UpdateRec(dbprodkits) = False Then Throw New Exception("Error-UpdateRec Kit " & dbprodkits.Name & "-" & errorMessage)
                    End If
                    If dbpbsinfo.Fields("SupressKitTrn").Value = False Then
                        AddNewRec(dbstktrans)
                        dbstktrans.Fields("ID").Value = "KM" & Trim(ps.Fields("InvNo").Value & "")
                        dbstktrans.Fields("Reference").Value = Trim(ps.Fields("Reference").Value & "")
                        dbstktrans.Fields("FromArea").Value = StoreCode
                        dbstktrans.Fields("InvNo").Value = Trim(ps.Fields("InvNo").Value & "")
                        dbstktrans.Fields("DueDate").Value = Trim(ps.Fields("DueDate").Value & "")
                        dbstktrans.Fields("TrnType").Value = "KM"
                        dbstktrans.Fields("Part").Value = ppart
                        ' The kit movement has a positive quantity because the built kits go into
                        ' stock. Cost is the kit's average after this update.
                        dbstktrans.Fields("Supp").Value = freight * useqty
                        dbstktrans.Fields("Cost").Value = unitcost
                        dbstktrans.Fields("InStkQty").Value = recQty
                        dbstktrans.Fields("WHQty").Value = whQty
                        dbstktrans.Fields("BatchNo").Value = Trim(ps.Fields("BatchNo").Value & "")
                        dbstktrans.Fields("Source").Value = Trim(ps.Fields("Source").Value & "")
                        UpdateRec(dbstktrans)
                    End If

                End If
            End If

            dbinfo.Close()
            dbpbsinfo.Close()
            dbprodkits.Close()
            dbProdGrph.Close()
            dbCsgnGrph.Close()
            dbs1.Close()
            dbstktrans.Close()

            Return "Success"


        Catch ex As Exception

            dbinfo.Close()
            dbpbsinfo.Close()
            dbprodkits.Close()
            dbProdGrph.Close()
            dbs1.Close()
            dbstktrans.Close()

            ' Errors are returned as text starting with "!", so callers must test the result
            ' instead of catching an exception.
            Return "!" & ex.Message

        End Try

    End Function

#End Region


End Class
