' Posts one sales line from the recordset ps into the running product statistics of a DAO
' database. It finds or creates the Product row for the line's part. It adds the line's quantity,
' net-of-tax value and profit to the month-to-date and year-to-date totals, then recomputes the
' profit percentages. When Info enables consignment, it also adjusts the ProdCsgn row for the
' store, re-derives stock figures and writes them back onto ps. It then adds the line to the
' monthly ProdGrph bucket and, when a consignment warehouse is set, to the store's CsgnGrph
' bucket.
Imports DAO

Partial Public Class PeachDB

    ''' <summary>
    ''' Returns "Success" or "!" plus a message rather than throwing, so callers test the first
    ''' character. Failures from EditRec, AddNewRec and UpdateRec are raised internally with
    ''' errorMessage and turned into that string. ps is never updated here, so its InStkQty and
    ''' WHQty changes persist only if the caller commits ps.
    ''' </summary>
    Private Function UpdateProductStats(ByVal StoreCode As String, ByVal pbsdb As DAO.Database, ByVal ps As DAO.Recordset) As String
        Dim cs As DAO.Recordset
        Dim rsInfo As DAO.Recordset, prodrec As DAO.Recordset
        Dim ProdGrph, CsgnStats As DAO.Recordset
        Dim cwh, part As String
        Dim isCsgnWh As Boolean
        Dim yr, mn As Integer
        Dim cstqty, saleval, profit, pftpc As Double
        Dim ss As String

        ' cwh stays empty unless Info enables consignment, and an empty cwh skips the CsgnGrph
        ' posting below.
        cwh = ""
        rsInfo = pbsdb.OpenRecordset("Info")
        prodrec = pbsdb.OpenRecordset("Product")
        prodrec.Index = "Part"
        ProdGrph = pbsdb.OpenRecordset("ProdGrph")
        CsgnStats = pbsdb.OpenRecordset("CsgnGrph")
        ProdGrph.Index = "Part"
        CsgnStats.Index = "Part"
        Try
            ' Settings come from whichever Info row the freshly opened recordset is positioned on.
            If rsInfo.Fields("CsgnYN").Value = True Then
                isCsgnWh = True
                ' Appending "" turns a Null field into an empty string before Trim, a pattern used
                ' for every field read below.
                cwh = Trim(rsInfo.Fields("CsgnWH").Value & "")
            Else
                isCsgnWh = False
                cwh = ""
            End If
            part = Trim(ps.Fields("Part").Value & "")
            ' Seek on the Part index, where NoMatch decides between editing the existing product
            ' and creating a new one.
            prodrec.Seek("=", part)
            If prodrec.NoMatch = False Then
                If EditRec(prodrec) = False Then Throw New Exception("Error-Edit " & prodrec.Name & "-" & errorMessage)
                If Trim(prodrec.Fields("GrpCode").Value & "") <> Trim(ps.Fields("GrpCode").Value & "") Then    'group has changed
                    If Trim(prodrec.Fields("GrpCode").Value & "") > "" Then

                    End If
                End If
            Else
                ' A new product gets the sale's description cut to the Descr field size, the
                ' calling StoreCode and the default group PX.
                If AddNewRec(prodrec) = False Then Throw New Exception("Error-AddNew " & prodrec.Name & "-" & errorMessage)
                prodrec.Fields("Part").Value = Trim(ps.Fields("Part").Value & "")
                If Trim(ps.Fields("Desc").Value & "") > "" Then
                    prodrec.Fields("Descr").Value = Left(Trim(ps.Fields("Desc").Value & ""), prodrec.Fields("Descr").Size)
                End If
                prodrec.Fields("CodeField").Value = StoreCode
                prodrec.Fields("GrpCode").Value = "PX"
            End If

            ' Val gives 0 for empty or non-numeric text, so missing totals start at zero. Sales
            ' value is Nett minus SalesTax, so Nett 115 with SalesTax 15 adds 100.
            prodrec.Fields("SalQtyMtd").Value = Val(prodrec.Fields("SalQtyMtd").Value & "") + Val(ps.Fields("Supp").Value & "")
            prodrec.Fields("SalQtyYtd").Value = Val(prodrec.Fields("SalQtyYtd").Value & "") + Val(ps.Fields("Supp").Value & "")
            prodrec.Fields("SalValMtd").Value = Val(prodrec.Fields("SalValMtd").Value & "") + (Val(ps.Fields("Nett").Value & "") - Val(ps.Fields("SalesTax").Value & ""))
            prodrec.Fields("SalValYtd").Value = Val(prodrec.Fields("SalValYtd").Value & "") + (Val(ps.Fields("Nett").Value & "") - Val(ps.Fields("SalesTax").Value & ""))
            prodrec.Fields("PftValMtd").Value = Val(prodrec.Fields("PftValMtd").Value & "") + Val(ps.Fields("profit").Value & "")
            prodrec.Fields("PftValYtd").Value = Val(prodrec.Fields("PftValYtd").Value & "") + Val(ps.Fields("profit").Value & "")
            ' The percentage comes from the updated totals, not from this line: an MTD value of
            ' 200 with a profit of 50 gives 25. A zero value leaves 0 and avoids dividing by zero.
            saleval = Val(prodrec.Fields("SalValMtd").Value & "")
            profit = Val(prodrec.Fields("PftValMtd").Value & "")
            pftpc = 0
            If saleval <> 0 Then pftpc = (profit * 100) / saleval
            prodrec.Fields("PftPcMtd").Value = pftpc
            saleval = Val(prodrec.Fields("SalValYtd").Value & "")
            profit = Val(prodrec.Fields("PftValYtd").Value & "")
            pftpc = 0
            If saleval <> 0 Then pftpc = (profit * 100) / saleval
            prodrec.Fields("PftPcYtd").Value = pftpc
            ' The last sale date always takes the line's due date, while the first sale date is
            ' set only while it is not yet a valid date.
            prodrec.Fields("LSaleDate").Value = ps.Fields("duedate").Value
            If IsDate(prodrec.Fields("FSaleDate").Value & "") = False Then
                prodrec.Fields("FSaleDate").Value = ps.Fields("duedate").Value
            End If
            prodrec.Fields("LastModified").Value = rsInfo.Fields("VelvatixDate").Value

            If isCsgnWh = True Then

                cs = pbsdb.OpenRecordset("ProdCsgn")
                cs.Index = "Part"
                ' The ProdCsgn index is keyed on part and area together, so the Seek takes both.
                cs.Seek("=", part, StoreCode)
                If cs.NoMatch = False Then
                    If EditRec(cs) = False Then Throw New Exception("Error-Edit " & cs.Name & "-" & errorMessage)
                Else
                    If AddNewRec(cs) = False Then Throw New Exception("Error-AddNew " & cs.Name & "-" & errorMessage)
                    cs.Fields("Part").Value = part
                    cs.Fields("Area").Value = StoreCode
                End If
                ' A sale lowers the area's stock by the supplied quantity, and nothing stops it
                ' going below zero.
                cs.Fields("InStkQty").Value = Val(cs.Fields("InStkQty").Value & "") - Val(ps.Fields("Supp").Value & "")
                cs.Fields("SalQtyMtd").Value = Val(cs.Fields("SalQtyMtd").Value & "") + Val(ps.Fields("Supp").Value & "")
                cs.Fields("SalValMtd").Value = Val(cs.Fields("SalValMtd").Value & "") + (Val(ps.Fields("Nett").Value & "") - Val(ps.Fields("SalesTax").Value & ""))
                cs.Fields("PftValMtd").Value = Val(cs.Fields("PftValMtd").Value & "") + Val(ps.Fields("Profit").Value & "")
                cs.Fields("SalQtyYtd").Value = Val(cs.Fields("SalQtyYtd").Value & "") + Val(ps.Fields("Supp").Value & "")
                cs.Fields("SalValYtd").Value = Val(cs.Fields("SalValYtd").Value & "") + (Val(ps.Fields("Nett").Value & "") - Val(ps.Fields("SalesTax").Value & ""))
                cs.Fields("PftValYtd").Value = Val(cs.Fields("PftValYtd").Value & "") + Val(ps.Fields("Profit").Value & "")
                ' Costs are copied from the product only when the area has none and the product's
                ' cost is positive, so existing area costs are kept.
                If (Val(cs.Fields("AveCost").Value & "") = 0 And Val(prodrec.Fields("AveCost").Value & "") > 0) Then cs.Fields("AveCost").Value = Val(prodrec.Fields("AveCost").Value & "")
                If (Val(cs.Fields("LastCost").Value & "") = 0 And Val(prodrec.Fields("LastCost").Value & "") > 0) Then cs.Fields("LastCost").Value = Val(prodrec.Fields("LastCost").Value & "")
                ' With InStkQty 10, CustOrdQty 3 and AveCost 2, this gives InStkVal 20, LocalQty 7
                ' and LocalVal 14.
                cs.Fields("InStkVal").Value = Val(cs.Fields("InStkQty").Value & "") * Val(cs.Fields("AveCost").Value & "")
                cs.Fields("LocalQty").Value = Val(cs.Fields("InStkQty").Value & "") - Val(cs.Fields("CustOrdQty").Value & "")
                cs.Fields("LocalVal").Value = Val(cs.Fields("LocalQty").Value & "") * Val(cs.Fields("AveCost").Value & "")
                cs.Fields("LSaleDate").Value = ps.Fields("duedate").Value
                If IsDate(cs.Fields("FSaleDate").Value) = False Then
                    cs.Fields("FSaleDate").Value = ps.Fields("duedate").Value
                End If
                ' The area row is saved here because the next Seek moves the recordset off it.
                If UpdateRec(cs) = False Then Throw New Exception("Error-Update " & cs.Name & "-" & errorMessage)
                ' Looks up the consignment warehouse's own row. Its stock becomes the product's
                ' local base and ps's WHQty, or 0 when the warehouse has no row.
                cs.Seek("=", part, cwh)
                If cs.NoMatch = False Then
                    cstqty = Val(cs.Fields("InstkQty").Value & "")
                Else
                    cstqty = 0
                End If
                prodrec.Fields("LocalQty").Value = cstqty - Val(prodrec.Fields("CustOrdQty").Value & "")
                ' addCsgn(part, pbsdb) supplies total stock, and both product values are priced at
                ' the product's AveCost.
                prodrec.Fields("InStkQty").Value = addCsgn(part, pbsdb)
                prodrec.Fields("LocalVal").Value = Val(prodrec.Fields("LocalQty").Value & "") * Val(prodrec.Fields("AveCost").Value & "")
                prodrec.Fields("InStkVal").Value = Val(prodrec.Fields("InStkQty").Value & "") * Val(prodrec.Fields("AveCost").Value & "")
                ps.Fields("InStkQty").Value = Val(prodrec.Fields("InStkQty").Value & "")
                ps.Fields("WHQty").Value = cstqty
                cs.Close()
            End If
            ' The product row is saved on both paths, after any consignment figures, so those
            ' figures are included.
            If UpdateRec(prodrec) = False Then Throw New Exception("Error-Update " & prodrec.Name & "-" & errorMessage)

            ' The due date's year and month select the ProdGrph bucket, and a missing bucket is
            ' created before the line is added.
            yr = Year(ps.Fields("duedate").Value & "")
            mn = Month(ps.Fields("duedate").Value)
            ProdGrph.Seek("=", part, yr, mn)
            If ProdGrph.NoMatch = False Then
                If EditRec(ProdGrph) = False Then Throw New Exception("Error-Edit " & ProdGrph.Name & "-" & errorMessage)
            Else
                If AddNewRec(ProdGrph) = False Then Throw New Exception("Error-AddNew " & ProdGrph.Name & "-" & errorMessage)
                ProdGrph.Fields("Part").Value = part
                ProdGrph.Fields("Year").Value = yr
                ProdGrph.Fields("Month").Value = mn
            End If
            ProdGrph.Fields("SalesQty").Value = Val(ProdGrph.Fields("SalesQty").Value & "") + Val(ps.Fields("Supp").Value & "")
            ProdGrph.Fields("SalesVal").Value = Val(ProdGrph.Fields("SalesVal").Value & "") + (Val(ps.Fields("Nett").Value & "") - Val(ps.Fields("SalesTax").Value & ""))
            ProdGrph.Fields("ProfitVal").Value = Val(ProdGrph.Fields("ProfitVal").Value & "") + Val(ps.Fields("profit").Value & "")
            If UpdateRec(ProdGrph) = False Then Throw New Exception("Error-Update " & ProdGrph.Name & "-" & errorMessage)
            ' The CsgnGrph bucket is keyed by part, store, year and month, mirroring ProdGrph per
            ' store.
            If cwh > "" Then
                yr = Year(ps.Fields("duedate").Value & "")
                mn = Month(ps.Fields("duedate").Value & "")
                CsgnStats.Seek("=", part, StoreCode, yr, mn)
                If CsgnStats.NoMatch = False Then
                    If EditRec(CsgnStats) = False Then Throw New Exception("Error-Edit " & CsgnStats.Name & "-" & errorMessage)
                Else
                    If AddNewRec(CsgnStats) = False Then Throw New Exception("Error-AddNew " & CsgnStats.Name & "-" & errorMessage)
                    CsgnStats.Fields("Part").Value = part
                    CsgnStats.Fields("Area").Value = StoreCode
                    CsgnStats.Fields("Year").Value = yr
                    CsgnStats.Fields("Month").Value = mn
                End If
                CsgnStats.Fields("SalesQty").Value = Val(CsgnStats.Fields("SalesQty").Value & "") + Val(ps.Fields("Supp").Value & "")
                CsgnStats.Fields("SalesVal").Value = Val(CsgnStats.Fields("SalesVal").Value & "") + (Val(ps.Fields("Nett").Value & "") - Val(ps.Fields("SalesTax").Value & ""))
                CsgnStats.Fields("ProfitVal").Value = Val(CsgnStats.Fields("ProfitVal").Value & "") + Val(ps.Fields("profit").Value & "")
                If UpdateRec(CsgnStats) = False Then Throw New Exception("Error-Update " & CsgnStats.Name & "-" & errorMessage)
            End If



            ' On success cs was already closed inside its block, so only the four shared
            ' recordsets are closed here.
            rsInfo.Close()
            prodrec.Close()
            ProdGrph.Close()
            CsgnStats.Close()
            ss = "Success"
        Catch ex As Exception
            rsInfo.Close()
            prodrec.Close()
            ProdGrph.Close()
            CsgnStats.Close()
            CloseQuietly(cs)
            ' ex.Message already names the failed step and table, so the "!" prefix is all the
            ' caller needs to detect failure.
            ss = "!" & ex.Message
        End Try

        Return ss

    End Function


End Class
