' Posts one delivered sales row, passed in as ps, into a store's DAO database: the Product running
' totals, the monthly ProdGrph totals and, when the Info record turns on consignment, the ProdCsgn
' stock rows. Each target row is found with an index Seek and then either opened for edit or
' created with its key fields, accumulated, and saved through EditRec, AddNewRec and UpdateRec.
' Any of these that returns False throws, so the catch returns "!" plus the message in place of
' "Success". In consignment mode the Product stock figures, and the InStkQty and WHQty fields of
' ps, are derived from the ProdCsgn rows.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Math
Imports System.Data.OleDb
Imports System.Data.SqlServerCe
Imports Infragistics.WebUI.UltraWebGrid
Imports System.Threading.Thread
Imports M4PL.SMS

Partial Public Class CentralService
    Inherits System.Web.Services.WebService

#Region " Web Service Methods "

#Region " Delivery updates from WIS "

    ''' <summary>
    ''' Callers can detect failure by the leading "!" on the result. In consignment mode ps is
    ''' assigned new stock values, but the ps row is never saved here.
    ''' </summary>
    Private Function UpdateProductStats(ByVal StoreCode As String, ByVal pbsdb As DAO.Database, ByVal ps As DAO.Recordset) As String
        ' to post new delivery from WIS to sales (prodsale), inventory (prodcsgn), and stats (product) tables

        Dim info As DAO.Recordset
        Dim rsProduct As DAO.Recordset
        Dim rsProdGrph As DAO.Recordset
        Dim prodCsg As DAO.Recordset

        Dim part As String
        Dim csgn As Boolean
        Dim csgnInHand As String = ""
        Dim inStk As Double
        Dim saleYear, saleMonth As Integer

        info = pbsdb.OpenRecordset("Info")
        rsProduct = pbsdb.OpenRecordset("Product")
        rsProduct.Index = "Part"
        rsProdGrph = pbsdb.OpenRecordset("ProdGrph")
        rsProdGrph.Index = "Part"
        Dim profitPc As Double
        Try
            With info
                ' CsgnYN is read from the current Info row. CsgnWH names the area whose ProdCsgn
                ' row later supplies the in-hand warehouse quantity.
                If info("CsgnYN") = True Then
                    csgn = True
                    csgnInHand = Trim(info("CsgnWH") & "")
                Else
                    csgn = False
                    csgnInHand = ""
                End If
                part = Trim(ps("Part") & "")
                ' The Product index "Part" is keyed on part alone, so every store shares one
                ' Product row per part.
                rsProduct.Seek("=", part)
                If rsProduct.NoMatch = False Then
                    'part already setup - edit
                    If EditRec(rsProduct) = False Then
                        Throw New System.Exception("Locking Error-Edit" + rsProduct.Name)
                    End If
                Else
                    'will create a new part for this store in the system
                    If AddNewRec(rsProduct) = False Then
                        Throw New System.Exception("Locking Error-AddNew" + rsProduct.Name)
                    End If

                    rsProduct("Part") = Trim(ps("Part") & "")
                    ' A blank description leaves Descr unset. A longer one is cut to the field's
                    ' defined size: a 40-character description into a 30-character field keeps the
                    ' first 30.
                    If Trim(ps("Desc") & "") > "" Then
                        rsProduct("Descr") = Left(Trim(ps("Desc") & ""), rsProduct("Descr").Size)
                    End If
                    rsProduct("CodeField") = StoreCode
                    rsProduct("GrpCode") = "PX"
                End If
                ' Val on a field joined with "" turns Null into 0. Sale values exclude tax: Nett
                ' 110 with SalesTax 10 adds 100.
                rsProduct("SalQtyMtd") = Val(rsProduct("SalQtyMtd") & "") + Val(ps("Supp") & "")
                rsProduct("SalQtyYtd") = Val(rsProduct("SalQtyYtd") & "") + Val(ps("Supp") & "")
                rsProduct("SalValMtd") = Val(rsProduct("SalValMtd") & "") + (Val(ps("Nett") & "") - Val(ps("SalesTax") & ""))
                rsProduct("SalValYtd") = Val(rsProduct("SalValYtd") & "") + (Val(ps("Nett") & "") - Val(ps("SalesTax") & ""))
                rsProduct("PftValMtd") = Val(rsProduct("PftValMtd") & "") + Val(ps("profit") & "")
                rsProduct("PftValYtd") = Val(rsProduct("PftValYtd") & "") + Val(ps("profit") & "")
                Dim sale As Double
                Dim profit As Double

                ' The margin is recomputed from the running totals, not from this delivery alone:
                ' MTD sales 200 and profit 50 give 25. Zero sales store 0 and skip the division.
                sale = Val(rsProduct("SalValMtd") & "")
                profit = Val(rsProduct("PftValMtd") & "")
                profitPc = 0
                If sale <> 0 Then
                    profitPc = profit * 100 / sale
                End If
                rsProduct("PftPcMtd") = profitPc
                sale = Val(rsProduct("SalValYtd") & "")
                profit = Val(rsProduct("PftValYtd") & "")
                profitPc = 0
                If sale <> 0 Then
                    profitPc = profit * 100 / sale
                End If
                rsProduct("PftPcYtd") = profitPc
                rsProduct("LSaleDate") = ps("duedate").Value
                ' FSaleDate is written only while it holds no valid date, whereas LSaleDate always
                ' takes the latest due date.
                If IsDate(rsProduct("FSaleDate") & "") = False Then
                    rsProduct("FSaleDate") = ps("duedate").Value
                End If
                ' .Fields here refers to the With target, info.
                rsProduct("LastModified") = .Fields("VelvatixDate").Value
                If csgn = True Then
                    ' update to ProdCsgn
                    prodCsg = pbsdb.OpenRecordset("ProdCsgn")
                    prodCsg.Index = "Part"
                    ' ProdCsgn is keyed on part plus area. The store's own row loses the delivered
                    ' quantity from stock and gains it in its sales totals.
                    prodCsg.Seek("=", part, StoreCode)
                    If prodCsg.NoMatch = False Then
                        'editing the product record
                        If EditRec(prodCsg) = False Then
                            Throw New System.Exception("Locking Error-Edit" + prodCsg.Name)
                        End If
                    Else
                        If AddNewRec(prodCsg) = False Then
                            Throw New System.Exception("Locking Error-AddNew" + prodCsg.Name)
                        End If
                        '               adding new product record
                        prodCsg("Part") = part
                        prodCsg("Area") = StoreCode
                    End If
                    prodCsg("InStkQty") = Val(prodCsg("InStkQty") & "") - Val(ps("Supp") & "")
                    prodCsg("SalQtyMtd") = Val(prodCsg("SalQtyMtd") & "") + Val(ps("Supp") & "")
                    prodCsg("SalValMtd") = Val(prodCsg("SalValMtd") & "") + (Val(ps("Nett") & "") - Val(ps("SalesTax") & ""))
                    prodCsg("PftValMtd") = Val(prodCsg("PftValMtd") & "") + Val(ps("Profit") & "")

                    ' The store row must be saved before the next Seek, because moving to another
                    ' record abandons a pending DAO edit.
                    If UpdateRec(prodCsg) = False Then
                        Throw New System.Exception("Locking Error-Update" + prodCsg.Name)
                    End If
                    ' A missing warehouse row counts as 0 in hand. If CsgnWH equals StoreCode,
                    ' this reads back the row just saved.
                    prodCsg.Seek("=", part, csgnInHand)
                    If prodCsg.NoMatch = False Then
                        inStk = Val(prodCsg("InstkQty") & "")
                    Else
                        inStk = 0
                    End If
                    ' LocalQty is warehouse stock less customer orders, so 40 in hand and 15 on
                    ' order give 25. Both quantities are then valued at AveCost, and the total
                    ' stock comes from addCsgn.
                    rsProduct("LocalQty") = inStk - Val(rsProduct("CustOrdQty") & "")
                    rsProduct("InStkQty") = addCsgn(part, pbsdb)
                    rsProduct("LocalVal") = Val(rsProduct("LocalQty") & "") * Val(rsProduct("AveCost") & "")
                    rsProduct("InStkVal") = Val(rsProduct("InStkQty") & "") * Val(rsProduct("AveCost") & "")
                    ' The new totals are passed back to the caller through ps.
                    ps("InStkQty") = Val(rsProduct("InStkQty") & "")
                    ps("WHQty") = inStk
                    prodCsg.Close()
                End If
                If UpdateRec(rsProduct) = False Then
                    Throw New System.Exception("Locking Error-Update" + rsProduct.Name)
                End If
                ' update to ProdGrph for all stores
                saleYear = Year(ps("duedate").Value & "")
                saleMonth = Month(ps("duedate").Value)
                ' ProdGrph is keyed on part, year and month with no store, so deliveries from
                ' every store add into one row per part per month.
                rsProdGrph.Seek("=", part, saleYear, saleMonth)
                If rsProdGrph.NoMatch = False Then
                    If EditRec(rsProdGrph) = False Then
                        Throw New System.Exception("Locking Error-Edit" + rsProdGrph.Name)
                    End If
                Else
                    If AddNewRec(rsProdGrph) = False Then
                        Throw New System.Exception("Locking Error-Edit" + rsProdGrph.Name)
                    End If
                    'adding new product record
                    rsProdGrph("Part") = part
                    rsProdGrph("Year") = saleYear
                    rsProdGrph("Month") = saleMonth
                End If
                rsProdGrph("SalesQty") = Val(rsProdGrph("SalesQty") & "") + Val(ps("Supp") & "")
                rsProdGrph("SalesVal") = Val(rsProdGrph("SalesVal") & "") + (Val(ps("Nett") & "") - Val(ps("SalesTax") & ""))
                rsProdGrph("ProfitVal") = Val(rsProdGrph("ProfitVal") & "") + Val(ps("profit") & "")
                If UpdateRec(rsProdGrph) = False Then
                    Throw New System.Exception("Locking Error-Edit" + rsProdGrph.Name)
                End If
            End With
            ' prodCsg was already closed inside the consignment branch, and it is only opened
            ' there.
            info.Close()   ' close all recordsets opened
            rsProduct.Close()
            rsProdGrph.Close()

            Return ("Success")
        Catch ex As Exception
            ' These three recordsets were opened before the Try, so they are assigned here.
            ' prodCsg may never have been opened, or may already be closed, which is why it goes
            ' through CloseQuietly.
            info.Close()
            rsProduct.Close()
            rsProdGrph.Close()
            CloseQuietly(prodCsg)
            Return ("!" + ex.Message)
        End Try
    End Function

#End Region
#End Region

End Class
