' Posts one sale line, read from the current record of ps, into the DAO stock tables: the Product
' master totals, the monthly ProdGrph history and, when the Info record has its consignment flag
' set, the store's ProdCsgn row and the monthly CsgnGrph history for the area. Each running total
' grows by the line's Supp quantity, its Nett minus SalesTax and its profit. Edit, add and update
' failures from EditRec, AddNewRec and UpdateRec are thrown with errorMessage attached and then
' caught. The caller gets "Success" or the message prefixed with "!".
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic
Imports System.Math
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System.Security.Cryptography
Imports System.Net.Mail
Imports System.Xml.Serialization
Imports DAO
Partial Public Class Online
    Inherits System.Web.Services.WebService

#Region "StockMaster Maintenance"

#Region "Inventory"
    ''' <summary>
    ''' Writes the resulting InStkQty and WHQty onto ps without saving ps here, so the caller must
    ''' have ps in edit mode and must save it afterwards.
    ''' </summary>
    Private Function UpdateProductStats(ByVal StoreCode As String, ByVal pbsdb As DAO.Database, ByVal ps As DAO.Recordset) As String
        Dim shopVATapplicable As Boolean
        Dim shopVAT As String = ""
        Dim ms As DAO.Recordset
        Dim info As DAO.Recordset
        Dim mw As DAO.Recordset
        Dim pc As DAO.Recordset
        Dim pg As DAO.Recordset
        Dim area As String

        area = StoreCode

        ' The current Info record supplies the consignment flag, the warehouse area code and the
        ' LastModified stamp.
        info = pbsdb.OpenRecordset("Info")

        ms = pbsdb.OpenRecordset("Product")
        ' Seek needs an index set first. The seeks below show Product keyed by Part, ProdGrph by
        ' Part, Year and Month, and CsgnGrph by Part, Area, Year and Month.
        ms.Index = "Part"
        pg = pbsdb.OpenRecordset("ProdGrph")
        mw = pbsdb.OpenRecordset("CsgnGrph")
        pg.Index = "Part"
        mw.Index = "Part"

        Try
            ' shopVAT holds the warehouse area code from CsgnWH. It is blank whenever the flag is
            ' off, which also stops the area history update further down.
            If info.Fields("CsgnYN").Value = True Then
                shopVATapplicable = True
                shopVAT = Trim(info.Fields("CsgnWH").Value & "")
            Else
                shopVATapplicable = False
                shopVAT = ""
            End If

            Dim Part As String
            Dim saleMonth As Integer
            Dim saleYear As Integer
            Dim qty, profit, percent As Double

            Dim whQty As Double

            Part = Trim(ps.Fields("Part").Value & "")

            ms.Seek("=", Part)

            If Not ms.NoMatch Then
                If EditRec(ms) = False Then
                    Throw New Exception("Error-Edit " & ms.Name & "-" & errorMessage)
                End If
                If Trim(ms.Fields("GrpCode").Value & "") <> Trim(ps.Fields("GrpCode").Value & "") Then
                    If Trim(ms.Fields("GrpCode").Value & "") > "" Then
                    End If
                End If
            Else
                ' A new product takes its description cut to the Descr field size, the store code
                ' in CodeField and group "PX".
                If AddNewRec(ms) = False Then
                    Throw New Exception("Error-AddNew " & ms.Name & "-" & errorMessage)
                End If
                ms.Fields("Part").Value = Trim(ps.Fields("Part").Value & "")
                If Trim(ps.Fields("Desc").Value & "") > "" Then
                    ms.Fields("Descr").Value = Left(Trim(ps.Fields("Desc").Value & ""), ms.Fields("Descr").Size)
                End If
                ms.Fields("CodeField").Value = StoreCode
                ms.Fields("GrpCode").Value = "PX"
            End If

            ' Val of an empty or null field gives 0, so fields never filled in simply start from
            ' zero.
            ms.Fields("SalQtyMtd").Value = Val(ms.Fields("SalQtyMtd").Value & "") + Val(ps.Fields("Supp").Value & "")
            ms.Fields("SalQtyYtd").Value = Val(ms.Fields("SalQtyYtd").Value & "") + Val(ps.Fields("Supp").Value & "")

            ' Sales value is always taken net of tax. For example, Nett 120 with SalesTax 20 adds
            ' 100.
            ms.Fields("SalValMtd").Value = Val(ms.Fields("SalValMtd").Value & "") + (Val(ps.Fields("Nett").Value & "") - Val(ps.Fields("SalesTax").Value & ""))
            ms.Fields("SalValYtd").Value = Val(ms.Fields("SalValYtd").Value & "") + (Val(ps.Fields("Nett").Value & "") - Val(ps.Fields("SalesTax").Value & ""))
            ms.Fields("PftValMtd").Value = Val(ms.Fields("PftValMtd").Value & "") + Val(ps.Fields("profit").Value & "")
            ms.Fields("PftValYtd").Value = Val(ms.Fields("PftValYtd").Value & "") + Val(ps.Fields("profit").Value & "")

            ' qty actually holds the sales value here, so percent is a profit margin. For example,
            ' SalValMtd 200 and PftValMtd 50 give PftPcMtd 25. A zero value leaves 0 and avoids
            ' division by zero.
            qty = Val(ms.Fields("SalValMtd").Value & "")
            profit = Val(ms.Fields("PftValMtd").Value & "")
            percent = 0

            If qty <> 0 Then
                percent = profit * 100 / qty
            End If

            ms.Fields("PftPcMtd").Value = percent

            qty = Val(ms.Fields("SalValYtd").Value & "")
            profit = Val(ms.Fields("PftValYtd").Value & "")
            percent = 0

            If qty <> 0 Then
                percent = profit * 100 / qty
            End If

            ms.Fields("PftPcYtd").Value = percent

            ' The last-sale date always moves to this line's due date. The first-sale date is set
            ' only while it does not yet hold a date.
            ms.Fields("LSaleDate").Value = ps.Fields("duedate").Value
            If Not IsDate(ms.Fields("FSaleDate").Value & "") Then
                ms.Fields("FSaleDate").Value = ps.Fields("duedate").Value
            End If
            ms.Fields("LastModified").Value = info.Fields("VelvatixDate").Value

            If shopVATapplicable Then
                ' pc is opened only in this branch, so the Catch block closes it with CloseQuietly
                ' rather than Close.
                pc = pbsdb.OpenRecordset("ProdCsgn")
                pc.Index = "Part"
                ' The store's own consignment row is keyed by part and StoreCode. A missing row is
                ' created with zero totals.
                pc.Seek("=", Part, StoreCode)

                If Not pc.NoMatch Then
                    If EditRec(pc) = False Then
                        Throw New Exception("Error-Edit " & pc.Name & "-" & errorMessage)
                    End If

                Else
                    If AddNewRec(pc) = False Then
                        Throw New Exception("Error-AddNew " & pc.Name & "-" & errorMessage)
                    End If

                    pc.Fields("Part").Value = Part
                    pc.Fields("Area").Value = StoreCode
                End If

                ' Stock on hand drops by the quantity sold and is not clamped, so it can go
                ' negative.
                pc.Fields("InStkQty").Value = Val(pc.Fields("InStkQty").Value & "") - Val(ps.Fields("Supp").Value & "")
                pc.Fields("SalQtyMtd").Value = Val(pc.Fields("SalQtyMtd").Value & "") + Val(ps.Fields("Supp").Value & "")
                ' Store sales value, as the product and history totals, subtracts SalesTax first.
                pc.Fields("SalValMtd").Value = Val(pc.Fields("SalValMtd").Value & "") + (Val(ps.Fields("Nett").Value & "") - Val(ps.Fields("SalesTax").Value & ""))

                pc.Fields("PftValMtd").Value = Val(pc.Fields("PftValMtd").Value & "") + Val(ps.Fields("Profit").Value & "")
                pc.Fields("SalQtyYtd").Value = Val(pc.Fields("SalQtyYtd").Value & "") + Val(ps.Fields("Supp").Value & "")
                pc.Fields("SalValYtd").Value = Val(pc.Fields("SalValYtd").Value & "") + (Val(ps.Fields("Nett").Value & "") - Val(ps.Fields("SalesTax").Value & ""))
                pc.Fields("PftValYtd").Value = Val(pc.Fields("PftValYtd").Value & "") + Val(ps.Fields("Profit").Value & "")

                ' The store inherits average and last cost from the master only when its own cost
                ' is zero and the master's is positive.
                If Val(pc.Fields("AveCost").Value & "") = 0 And Val(ms.Fields("AveCost").Value & "") > 0 Then
                    pc.Fields("AveCost").Value = Val(ms.Fields("AveCost").Value & "")
                End If

                If Val(pc.Fields("LastCost").Value & "") = 0 And Val(ms.Fields("LastCost").Value & "") > 0 Then
                    pc.Fields("LastCost").Value = Val(ms.Fields("LastCost").Value & "")
                End If

                ' Derived values are recomputed from the new quantity. For example, InStkQty 10,
                ' CustOrdQty 3 and AveCost 2 give InStkVal 20, LocalQty 7 and LocalVal 14.
                pc.Fields("InStkVal").Value = Val(pc.Fields("InStkQty").Value & "") * Val(pc.Fields("AveCost").Value & "")
                pc.Fields("LocalQty").Value = Val(pc.Fields("InStkQty").Value & "") - Val(pc.Fields("CustOrdQty").Value & "")
                pc.Fields("LocalVal").Value = Val(pc.Fields("LocalQty").Value & "") * Val(pc.Fields("AveCost").Value & "")

                pc.Fields("LSaleDate").Value = ps.Fields("duedate").Value
                If Not IsDate(pc.Fields("FSaleDate").Value) Then
                    pc.Fields("FSaleDate").Value = ps.Fields("duedate").Value
                End If

                ' The store row must be saved before the next Seek, because moving off a record in
                ' DAO drops any pending edit.
                If UpdateRec(pc) = False Then
                    Throw New Exception("Error-Update " & pc.Name & "-" & errorMessage)
                End If

                ' Re-seeks the same part at the warehouse area. If StoreCode equals the warehouse
                ' code, whQty reads the figure just saved.
                pc.Seek("=", Part, shopVAT)

                If Not pc.NoMatch Then
                    whQty = Val(pc.Fields("InstkQty").Value & "")
                Else
                    whQty = 0
                End If

                ' The master's local quantity is based on warehouse stock, not on this store's
                ' stock. For example, warehouse 50 with CustOrdQty 5 gives 45.
                ms.Fields("LocalQty").Value = whQty - Val(ms.Fields("CustOrdQty").Value & "")
                ' Total stock comes from addCsgn for this part, and stock value uses the master's
                ' own AveCost.
                ms.Fields("InStkQty").Value = addCsgn(Part, pbsdb)
                ms.Fields("LocalVal").Value = Val(ms.Fields("LocalQty").Value & "") * Val(ms.Fields("AveCost").Value & "")
                ms.Fields("InStkVal").Value = Val(ms.Fields("InStkQty").Value & "") * Val(ms.Fields("AveCost").Value & "")

                ps.Fields("InStkQty").Value = Val(ms.Fields("InStkQty").Value & "")
                ps.Fields("WHQty").Value = whQty
                pc.Close()
            End If

            ' ms has stayed in edit mode since the seek, so the sales totals and any
            ' consignment-derived quantities are saved together.
            If UpdateRec(ms) = False Then
                Throw New Exception("Error-Update " & ms.Name & "-" & errorMessage)

            End If

            ' The monthly history bucket is the year and month of the line's due date, not the
            ' posting date.
            saleYear = Year(ps.Fields("duedate").Value & "")
            saleMonth = Month(ps.Fields("duedate").Value)

            ' Each part, year and month has one row. The first sale in a month creates it, and
            ' later sales add to it.
            pg.Seek("=", Part, saleYear, saleMonth)

            If Not pg.NoMatch Then
                If EditRec(pg) = False Then
                    Throw New Exception("Error-Edit " & pg.Name & "-" & errorMessage)
                End If
            Else
                If AddNewRec(pg) = False Then
                    Throw New Exception("Error-AddNew " & pg.Name & "-" & errorMessage)
                End If

                pg.Fields("Part").Value = Part
                pg.Fields("Year").Value = saleYear
                pg.Fields("Month").Value = saleMonth

            End If

            pg.Fields("SalesQty").Value = Val(pg.Fields("SalesQty").Value & "") + (Val(ps.Fields("Supp").Value & ""))
            pg.Fields("SalesVal").Value = Val(pg.Fields("SalesVal").Value & "") + (Val(ps.Fields("Nett").Value & "") - Val(ps.Fields("SalesTax").Value & ""))
            pg.Fields("ProfitVal").Value = Val(pg.Fields("ProfitVal").Value & "") + Val(ps.Fields("profit").Value & "")

            If UpdateRec(pg) = False Then
                Throw New Exception("Error-Update " & pg.Name & "-" & errorMessage)
            End If

            ' The area history is keyed by the selling store's code in area, not by the warehouse
            ' code in shopVAT.
            If shopVAT > "" Then
                saleYear = Year(ps.Fields("duedate").Value & "")
                saleMonth = Month(ps.Fields("duedate").Value & "")

                mw.Seek("=", Part, area, saleYear, saleMonth)

                If Not mw.NoMatch Then
                    If EditRec(mw) = False Then
                        Throw New Exception("Error-Edit " & mw.Name & "-" & errorMessage)
                    End If
                Else
                    If AddNewRec(mw) = False Then
                        Throw New Exception("Error-AddNew " & mw.Name & "-" & errorMessage)
                    End If

                    mw.Fields("Part").Value = Part
                    mw.Fields("Area").Value = area
                    mw.Fields("Year").Value = saleYear
                    mw.Fields("Month").Value = saleMonth

                End If

                mw.Fields("SalesQty").Value = Val(mw.Fields("SalesQty").Value & "") + Val(ps.Fields("Supp").Value & "")
                mw.Fields("SalesVal").Value = Val(mw.Fields("SalesVal").Value & "") + (Val(ps.Fields("Nett").Value & "") - Val(ps.Fields("SalesTax").Value & ""))
                mw.Fields("ProfitVal").Value = Val(mw.Fields("ProfitVal").Value & "") + Val(ps.Fields("profit").Value & "")

                If UpdateRec(mw) = False Then
                    Throw New Exception("Error-Update " & mw.Name & "-" & errorMessage)
                End If
            End If

            ' Each recordset opened here is closed before returning. ps belongs to the caller and
            ' stays open.
            info.Close()
            ms.Close()
            pg.Close()
            mw.Close()
            UpdateProductStats = "Success"
        Catch ex As Exception
            info.Close()
            ms.Close()
            pg.Close()
            mw.Close()
            CloseQuietly(pc)
            ' The leading "!" lets callers tell a failure from the "Success" result.
            UpdateProductStats = "!" & ex.Message
        End Try
    End Function

#End Region


#End Region

End Class
