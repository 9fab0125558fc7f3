' Records a kit build from an invoice line: for the kit part in ps it reads the Kit rows for that
' code, consumes each component's quantity from stock, and then raises the kit's own stock and
' re-averages its cost. The component loop adds up each component's average cost times its
' quantity in cusecost, and the kit step after the loop uses that total as the cost of one kit.
' Each component also gets monthly usage buckets in ProdGrph and CsgnGrph and, unless suppressed,
' a KM stock transaction; the kit line gets one too. When consignment is on, the store's ProdCsgn
' row is adjusted as well and the product's InStkQty is taken from addCsgn. The result is
' "Success", or "!" followed by the error message.
Imports System.math
Partial Public Class PeachDB
#Region "Update Product Kits (for Invoice Processing)"

    ''' <summary>
    ''' StoreCode is the area whose consignment and graph rows are touched; ps must be positioned on
    ''' the invoice line, whose Part is the kit code and whose Supp is the number of kits built.
    ''' </summary>
    Private Function UpdateProductKits(ByVal StoreCode As String, ByVal pbsdb As DAO.Database, ByVal ps As DAO.Recordset) As String

        Dim today As String
        Dim unitcost, unitcost2, whQty As Double
        Dim recQty As Single
        Dim rsProdCsgn As DAO.Recordset
        Dim dbinfo As DAO.Recordset
        Dim dbpbsinfo As DAO.Recordset
        Dim rsProduct As DAO.Recordset
        Dim dbprod As DAO.Recordset
        Dim dbstktrans As DAO.Recordset
        Dim dbProdGrph As DAO.Recordset
        Dim dbCsgnGrph As DAO.Recordset
        Dim monthnum, yearnum As Integer
        Dim rsKit As DAO.Recordset
        Dim kpart, ppart As String
        ' Number of kits built, read from the invoice line's Supp; Val turns a blank or
        ' non-numeric value into 0, which moves no stock but still writes usage and transactions
        ' of zero.
        Dim kitsBuilt As Single
        Dim useqty As Single
        Dim kqty As Single
        Dim sql As String
        Dim qdf As DAO.QueryDef
        Dim csgnwh As String = ""
        Dim ckcost As Single
        ' Running cost of one kit, summed over components inside the loop and read after it as the
        ' kit's LastCost and incoming cost.
        Dim cusecost As Single
        Dim oldqty, newqty As Single
        Dim csgncost As Double
        Dim csgnqty, newcsgnqty As Single
        ' True when consignment (per-area) stock is kept, which switches stock updates from the
        ' Product row alone to the ProdCsgn rows.
        Dim cflag As Boolean

        ' These recordsets are opened before the Try, so a failure here propagates as an exception
        ' to the caller instead of becoming a "!" result.
        dbinfo = pbsdb.OpenRecordset("Info")
        dbpbsinfo = pbsdb.OpenRecordset("VELVATIXInfo")
        rsProduct = pbsdb.OpenRecordset("Product")

        rsProdCsgn = pbsdb.OpenRecordset("ProdCsgn")

        dbstktrans = pbsdb.OpenRecordset("Stktrans")
        ' Seek on a table-type recordset needs an Index set first; each Seek below passes values
        ' in this index's key order.
        rsProduct.Index = "Part"

        dbProdGrph = pbsdb.OpenRecordset("ProdGrph")
        dbProdGrph.Index = "Part"
        dbCsgnGrph = pbsdb.OpenRecordset("CsgnGrph")
        dbCsgnGrph.Index = "Part"

        Try

            ' The Seek calls on ProdCsgn pass a part and an area, so this index has to cover both
            ' columns in that order.
            rsProdCsgn.Index = "Part"

            If dbinfo.Fields("CsgnYN").Value = True Then
                cflag = True
                csgnwh = (Trim(dbinfo.Fields("CsgnWH").Value & ""))
            Else
                cflag = False
                csgnwh = ""
            End If

            ' The fixed dd/MM/yyyy layout lets the month be taken from characters 4-5 and the year
            ' from characters 7-10 further down.
            today = Format(dbinfo.Fields("Pbsdate").Value, "dd/MM/yyyy")

            ppart = Trim(ps.Fields("Part").Value & "")
            kitsBuilt = Val(ps.Fields("Supp").Value & "")
            ' useqty is fixed at 1, so each movement is kqty * kitsBuilt; for example a KitQty of
            ' 3 and 2 kits built consume 6 units.
            useqty = 1

            ' A parameter carries the kit code, so the part text is never spliced into the SQL.
            sql = "PARAMETERS pKitCode Text ( 255 ); SELECT * FROM Kit Where KitCode = pKitCode"

            qdf = pbsdb.CreateQueryDef("", sql)
            qdf.Parameters("pKitCode").Value = ppart
            rsKit = qdf.OpenRecordset()


            cusecost = 0
            ckcost = 0
            ' With no Kit rows for this code nothing is changed at all, not even the kit's own
            ' stock, and the function still returns "Success".
            If rsKit.RecordCount > 0 Then
                rsKit.MoveFirst()

                Do While Not rsKit.EOF
                    kpart = Trim(rsKit.Fields("KitPart").Value & "")
                    kqty = Val(rsKit.Fields("KitQty").Value & "")

                    rsProduct.Seek("=", kpart)

                    ' A component is skipped when it is missing from Product or when its trimmed
                    ' code does not sort above twenty spaces, which rules out an empty code.
                    If Not rsProduct.NoMatch And kpart > Space(20) Then
                        If EditRec(rsProduct) = False Then Throw New Exception("Error-Edit Kit " & rsProduct.Name & "-" & errorMessage)

                        ' Starting quantity, kept as the transaction's InStkQty when the product
                        ' is flagged ZeroStock and its stock is left alone.
                        recQty = Val(rsProduct.Fields("InStkQty").Value & "")
                        whQty = 0
                        ' Reset for each component, so a ZeroStock component adds nothing to
                        ' cusecost and its transaction shows a Cost of 0.
                        ckcost = 0

                        ' For ZeroStock products no stock or cost figures change, but the usage
                        ' graphs and transaction below are still written.
                        If rsProduct.Fields("ZeroStock").Value = False Then
                            rsProduct.Fields("InstkVal").Value = Val(rsProduct.Fields("InStkqty").Value & "") * Val(rsProduct.Fields("AveCost").Value & "")

                            rsProduct.Fields("UseQtyMtd").Value = Val(rsProduct.Fields("UseQtyMtd").Value & "") + kqty * kitsBuilt * useqty
                            rsProduct.Fields("UseQtyYtd").Value = Val(rsProduct.Fields("UseQtyYtd").Value & "") + kqty * kitsBuilt * useqty

                            If cflag Then

                                ' The store's consignment row for this component is created if
                                ' missing, with Part and Area as its key.
                                rsProdCsgn.Seek("=", kpart, StoreCode)
                                If Not rsProdCsgn.NoMatch Then
                                    If EditRec(rsProdCsgn) = False Then Throw New Exception("Error-Edit Kit " & rsProdCsgn.Name & "-" & errorMessage)
                                Else
                                    If AddNewRec(rsProdCsgn) = False Then Throw New Exception("Error-AddNew Kit " & rsProdCsgn.Name & "-" & errorMessage)
                                    rsProdCsgn.Fields("Part").Value = kpart
                                    rsProdCsgn.Fields("Area").Value = StoreCode

                                End If

                                rsProdCsgn.Fields("UseQtyMtd").Value = Val(rsProdCsgn.Fields("UseQtyMtd").Value & "") + kqty * kitsBuilt * useqty
                                rsProdCsgn.Fields("UseQtyYtd").Value = Val(rsProdCsgn.Fields("UseQtyYtd").Value & "") + kqty * kitsBuilt * useqty
                                ' The consumed quantity is subtracted with no floor, so the
                                ' store's stock can go negative.
                                rsProdCsgn.Fields("InStkQty").Value = Val(rsProdCsgn.Fields("InStkQty").Value & "") - kqty * kitsBuilt * useqty

                                ' A new or uncosted store row takes the product's costs, so that
                                ' the value figures below are not computed from 0.
                                If Val(rsProdCsgn.Fields("AveCost").Value & "") = 0 And Val(rsProduct.Fields("AveCost").Value & "") > 0 Then rsProdCsgn.Fields("AveCost").Value = Val(rsProduct.Fields("AveCost").Value & "")

                                If Val(rsProdCsgn.Fields("LastCost").Value & "") = 0 And Val(rsProduct.Fields("LastCost").Value & "") > 0 Then rsProdCsgn.Fields("LastCost").Value = Val(rsProduct.Fields("LastCost").Value & "")

                                rsProdCsgn.Fields("InStkVal").Value = Val(rsProdCsgn.Fields("InStkQty").Value & "") * Val(rsProdCsgn.Fields("AveCost").Value & "")
                                ' Local quantity is the stock left after customer orders; for
                                ' example 10 in stock with 4 on order gives 6.
                                rsProdCsgn.Fields("LocalQty").Value = Val(rsProdCsgn.Fields("InStkQty").Value & "") - Val(rsProdCsgn.Fields("CustOrdQty").Value & "")
                                rsProdCsgn.Fields("LocalVal").Value = Val(rsProdCsgn.Fields("LocalQty").Value & "") * Val(rsProdCsgn.Fields("AveCost").Value & "")

                                If UpdateRec(rsProdCsgn) = False Then Throw New Exception("Error-UpdateRec " & rsProdCsgn.Name & "-" & errorMessage)

                                ' The row is saved before this Seek moves the recordset to the
                                ' consignment warehouse row, whose quantity is only read for the
                                ' transaction and LocalQty.
                                rsProdCsgn.Seek("=", kpart, csgnwh)
                                If Not rsProdCsgn.NoMatch Then
                                    whQty = Val(rsProdCsgn.Fields("InStkqty").Value & "")
                                Else
                                    whQty = 0
                                End If
                                ' In consignment mode the product's stock is set to what addCsgn
                                ' returns for the part instead of being decremented here.
                                rsProduct.Fields("InStkQty").Value = addCsgn(kpart, pbsdb)



                            Else

                                rsProduct.Fields("Instkqty").Value = Val(rsProduct.Fields("InStkqty").Value & "") - kqty * kitsBuilt * useqty

                                whQty = Val(rsProduct.Fields("InstkQty").Value & "")


                            End If

                            ' whQty is the consignment warehouse quantity in consignment mode and
                            ' the product's own stock otherwise.
                            rsProduct.Fields("LocalQty").Value = whQty - Val(rsProduct.Fields("CustOrdQty").Value & "")
                            rsProduct.Fields("LocalVal").Value = Val(rsProduct.Fields("LocalQty").Value & "") * Val(rsProduct.Fields("AveCost").Value & "")
                            rsProduct.Fields("InStkVal").Value = Val(rsProduct.Fields("InStkQty").Value & "") * Val(rsProduct.Fields("AveCost").Value & "")

                            ' Per-kit cost of this component; for example components at 2.00 x 3
                            ' and 4.00 x 1 make cusecost 10.00 per kit.
                            ckcost = Val(rsProduct.Fields("AveCost").Value & "") * kqty
                            cusecost = cusecost + ckcost
                            recQty = Val(rsProduct.Fields("InStkQty").Value & "")
                            rsProduct.Fields("LastModified").Value = dbinfo.Fields("VelvatixDate").Value

                            ' A failed save throws, so the Catch returns "!" plus errorMessage and
                            ' all later components are left unprocessed.
                            If UpdateRec(rsProduct) = False Then Throw New Exception("Error-UpdateRec Kit" & rsProduct.Name & "-" & errorMessage)

                        End If



                        ' Month and year of the system date choose the usage bucket that the graph
                        ' rows are keyed on.
                        monthnum = CInt(Val(Mid(today, 4, 2)))
                        yearnum = CInt(Val(Mid(today, 7, 4)))

                        ' ProdGrph keeps one row per part, year and month; a missing bucket is
                        ' created before usage is added.
                        dbProdGrph.Seek("=", kpart, yearnum, monthnum)
                        If Not dbProdGrph.NoMatch Then
                            If EditRec(dbProdGrph) = False Then Throw New Exception("Error-UpdateRec Kit " & dbProdGrph.Name & "-" & errorMessage)
                        Else
                            If AddNewRec(dbProdGrph) = False Then Throw New Exception("Error-UpdateRec Kit " & dbProdGrph.Name & "-" & errorMessage)
                            dbProdGrph.Fields("Part").Value = kpart
                            dbProdGrph.Fields("Year").Value = yearnum
                            dbProdGrph.Fields("Month").Value = monthnum
                        End If

                        dbProdGrph.Fields("UsageQty").Value = Val(dbProdGrph.Fields("UsageQty").Value & "") + kqty * kitsBuilt * useqty
                        If UpdateRec(dbProdGrph) = False Then Throw New Exception("Error-UpdateRec Kit " & dbProdGrph.Name & "-" & errorMessage)

                        monthnum = CInt(Val(Mid(today, 4, 2)))
                        yearnum = CInt(Val(Mid(today, 7, 4)))

                        ' CsgnGrph adds the area to the key and is written whether or not
                        ' consignment is on.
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

                        dbCsgnGrph.Fields("UsageQty").Value = Val(dbCsgnGrph.Fields("UsageQty").Value & "") + kqty * kitsBuilt * useqty
                        If UpdateRec(dbCsgnGrph) = False Then Throw New Exception("Error-UpdateRec " & dbCsgnGrph.Name & "-" & errorMessage)

                        If dbpbsinfo.Fields("SupressKitTrn").Value = False Then
                            AddNewRec(dbstktrans)
                            ' Every component line and the kit line of one build share the ID "KM"
                            ' plus the invoice number.
                            dbstktrans.Fields("ID").Value = "KM" & Trim(ps.Fields("InvNo").Value & "")
                            dbstktrans.Fields("Reference").Value = Trim(ps.Fields("Reference").Value & "")
                            dbstktrans.Fields("FromArea").Value = StoreCode
                            dbstktrans.Fields("InvNo").Value = Trim(ps.Fields("InvNo").Value & "")
                            dbstktrans.Fields("DueDate").Value = Trim(ps.Fields("DueDate").Value & "")
                            dbstktrans.Fields("TrnType").Value = "KM"
                            dbstktrans.Fields("Part").Value = kpart
                            ' Components are logged as negative movements, while the kit line
                            ' below logs a positive one.
                            dbstktrans.Fields("Supp").Value = -kqty * kitsBuilt * useqty
                            dbstktrans.Fields("Cost").Value = ckcost
                            dbstktrans.Fields("InStkQty").Value = recQty
                            dbstktrans.Fields("WHQty").Value = whQty
                            dbstktrans.Fields("BatchNo").Value = Trim(ps.Fields("BatchNo").Value & "")
                            dbstktrans.Fields("Source").Value = Trim(ps.Fields("Source").Value & "")
                            UpdateRec(dbstktrans)
                        End If

                    End If
                    rsKit.MoveNext()

                Loop

                ' After all components, the kit product itself is stocked up; if it is missing
                ' from Product nothing more is written.
                rsProduct.Seek("=", ppart)
                If Not rsProduct.NoMatch Then
                    whQty = 0
                    recQty = Val(rsProduct.Fields("InStkQty").Value & "")

                    If rsProduct.Fields("ZeroStock").Value = False Then

                        If EditRec(rsProduct) = False Then Throw New Exception("Error-EditRec Kit " & rsProduct.Name & "-" & errorMessage)

                        ' The stock held so far is valued at unitcost2; newqty adds the kits being
                        ' built.
                        unitcost2 = Val(rsProduct.Fields("AveCost").Value & "")
                        ' The kit's stock has not been raised yet at this point, so oldqty is the
                        ' stock held, and newqty adds the kits being built.
                        oldqty = Val(rsProduct.Fields("InStkQty").Value & "")
                        newqty = oldqty + kitsBuilt * useqty
                        rsProduct.Fields("LastCost").Value = cusecost
                        ' An uncosted kit, or a stock of one or less, takes the build cost
                        ' outright; otherwise costs are blended by weight, so 10 held at 5.00 plus
                        ' 2 built at 8.00 gives (50 + 16) / 12 = 5.50.
                        If unitcost2 = 0 Or oldqty <= 1 Or newqty < 1 Then
                            rsProduct.Fields("AveCost").Value = cusecost
                        Else
                            rsProduct.Fields("AveCost").Value = (oldqty * unitcost2 + kitsBuilt * useqty * cusecost) / newqty
                        End If
                        ' This value uses the quantity before the build and is recomputed further
                        ' down once the quantity has risen.
                        rsProduct.Fields("InstkVal").Value = Val(rsProduct.Fields("InStkqty").Value & "") * Val(rsProduct.Fields("AveCost").Value & "")

                        If cflag Then
                            rsProdCsgn.Seek("=", ppart, StoreCode)
                            If Not rsProdCsgn.NoMatch Then
                                If EditRec(rsProdCsgn) = False Then Throw New Exception("Error-Edit Kit " & rsProdCsgn.Name & "-" & errorMessage)
                            Else
                                If AddNewRec(rsProdCsgn) = False Then Throw New Exception("Error-AddNew Kit " & rsProdCsgn.Name & "-" & errorMessage)
                                rsProdCsgn.Fields("Part").Value = ppart
                                rsProdCsgn.Fields("Area").Value = StoreCode

                            End If

                            ' The store's quantity and cost are read before the increase, so the
                            ' blend mirrors the product-level one above.
                            csgncost = Val(rsProdCsgn.Fields("AveCost").Value & "")
                            csgnqty = Val(rsProdCsgn.Fields("InStkQty").Value & "")
                            newcsgnqty = csgnqty + kitsBuilt * useqty
                            rsProdCsgn.Fields("InStkQty").Value = Val(rsProdCsgn.Fields("InStkQty").Value & "") + kitsBuilt * useqty
                            rsProdCsgn.Fields("LastCost").Value = cusecost
                            If csgncost = 0 Or csgnqty <= 1 Or newcsgnqty < 1 Then
                                rsProdCsgn.Fields("AveCost").Value = cusecost
                            Else
                                rsProdCsgn.Fields("AveCost").Value = (csgnqty * csgncost + kitsBuilt * useqty * cusecost) / newcsgnqty
                            End If
                            rsProdCsgn.Fields("InStkVal").Value = Val(rsProdCsgn.Fields("InStkQty").Value & "") * Val(rsProdCsgn.Fields("AveCost").Value & "")
                            rsProdCsgn.Fields("LocalQty").Value = Val(rsProdCsgn.Fields("InStkQty").Value & "") - Val(rsProdCsgn.Fields("CustOrdQty").Value & "")
                            rsProdCsgn.Fields("LocalVal").Value = Val(rsProdCsgn.Fields("LocalQty").Value & "") * Val(rsProdCsgn.Fields("AveCost").Value & "")

                            If UpdateRec(rsProdCsgn) = False Then Throw New Exception("Error-UpdateRec Kit " & rsProdCsgn.Name & "-" & errorMessage)

                            rsProdCsgn.Seek("=", ppart, csgnwh)
                            If Not rsProdCsgn.NoMatch Then
                                whQty = Val(rsProdCsgn.Fields("InStkqty").Value & "")
                            Else
                                whQty = 0
                            End If

                            ' As for the components, the kit's total stock comes from addCsgn
                            ' rather than from adding kitsBuilt directly.
                            rsProduct.Fields("InStkQty").Value = addCsgn(ppart, pbsdb)


                        Else

                            rsProduct.Fields("Instkqty").Value = Val(rsProduct.Fields("Instkqty").Value & "") + kitsBuilt * useqty

                            whQty = Val(rsProduct.Fields("InstkQty").Value & "")

                        End If

                        rsProduct.Fields("LocalQty").Value = whQty - Val(rsProduct.Fields("CustOrdQty").Value & "")
                        rsProduct.Fields("LocalVal").Value = Val(rsProduct.Fields("LocalQty").Value & "") * Val(rsProduct.Fields("AveCost").Value & "")
                        rsProduct.Fields("InStkVal").Value = Val(rsProduct.Fields("InStkQty").Value & "") * Val(rsProduct.Fields("AveCost").Value & "")

                        ' The cost and stock after the build go into the kit transaction; for a
                        ' ZeroStock kit unitcost keeps its default of 0.
                        unitcost = Val(rsProduct.Fields("AveCost").Value & "")
                        recQty = Val(rsProduct.Fields("InStkQty").Value & "")
                        rsProduct.Fields("LastModified").Value = dbinfo.Fields("VelvatixDate").Value
                        If UpdateRec(rsProduct) = False Then Throw New Exception("Error-UpdateRec Kit " & rsProduct.Name & "-" & errorMessage)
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
                        dbstktrans.Fields("Supp").Value = kitsBuilt * useqty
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
            rsProduct.Close()
            dbProdGrph.Close()
            dbCsgnGrph.Close()
            rsProdCsgn.Close()
            dbstktrans.Close()
            rsKit.Close()
            qdf.Close()

            Return "Success"


        Catch ex As Exception

            ' rsKit or qdf may not exist if the error came before they were opened, so only those
            ' two are closed with a guard.
            dbinfo.Close()
            dbpbsinfo.Close()
            rsProduct.Close()
            dbProdGrph.Close()
            dbCsgnGrph.Close()
            rsProdCsgn.Close()
            dbstktrans.Close()
            CloseQuietly(rsKit)
            If qdf IsNot Nothing Then qdf.Close()

            ' The leading "!" lets the caller tell a failure from the "Success" result.
            Return "!" & ex.Message

        End Try

    End Function

#End Region


End Class
