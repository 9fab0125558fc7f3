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
    ''' Posts one delivered line from ps to Product, ProdCsgn and ProdGrph. It returns "Success", or
    ''' the error text prefixed with "!", and does not throw from inside the Try.
    ''' </summary>
    Private Function UpdateProductStats(ByVal StoreCode As String, ByVal pbsdb As DAO.Database, ByVal ps As DAO.Recordset) As String
        ' to post new delivery from WIS to sales (prodsale), inventory (prodcsgn), and stats (product) tables

        Dim info As DAO.Recordset
        Dim rs As DAO.Recordset
        Dim cxcsg As DAO.Recordset
        Dim prodCsg As DAO.Recordset

        Dim part As String
        Dim csgn As Boolean
        Dim csgnInHand As String = ""
        Dim inStk As Double
        Dim saleYear, saleMonth As Integer

        info = pbsdb.OpenRecordset("Info")
        rs = pbsdb.OpenRecordset("Product")
        rs.Index = "Part"
        cxcsg = pbsdb.OpenRecordset("ProdGrph")
        cxcsg.Index = "Part"
        Dim dimension As Double
        Try
            With info
                If info("CsgnYN") = True Then
                    csgn = True
                    csgnInHand = Trim(info("CsgnWH") & "")
                Else
                    csgn = False
                    csgnInHand = ""
                End If
                ' Appending "" turns a Null field into an empty string so Trim and Val work; Val
                ' of an empty string is 0.
                part = Trim(ps("Part") & "")
                rs.Seek("=", part)
                If rs.NoMatch = False Then
                    'part already setup - edit
                    If EditRec(rs) = False Then
                        Throw New System.Exception("Locking Error-Edit" + rs.Name)
                    End If
                Else
                    'will create a new part for this store in the system
                    If AddNewRec(rs) = False Then
                        Throw New System.Exception("Locking Error-AddNew" + rs.Name)
                    End If

                    rs("Part") = Trim(ps("Part") & "")
                    If Trim(ps("Desc") & "") > "" Then
                        rs("Descr") = Left(Trim(ps("Desc") & ""), rs("Descr").Size)
                    End If
                    rs("CodeField") = StoreCode
                    rs("GrpCode") = "PX"
                End If
                rs("SalQtyMtd") = Val(rs("SalQtyMtd") & "") + Val(ps("Supp") & "")
                rs("SalQtyYtd") = Val(rs("SalQtyYtd") & "") + Val(ps("Supp") & "")
                ' Sales value is stored net of sales tax: Nett 115 and SalesTax 15 add 100.
                rs("SalValMtd") = Val(rs("SalValMtd") & "") + (Val(ps("Nett") & "") - Val(ps("SalesTax") & ""))
                rs("SalValYtd") = Val(rs("SalValYtd") & "") + (Val(ps("Nett") & "") - Val(ps("SalesTax") & ""))
                rs("PftValMtd") = Val(rs("PftValMtd") & "") + Val(ps("profit") & "")
                rs("PftValYtd") = Val(rs("PftValYtd") & "") + Val(ps("profit") & "")
                Dim sale As Double
                Dim profit As Double

                ' The margin is worked from the running totals after this sale is added, not from
                ' this sale alone.
                sale = Val(rs("SalValMtd") & "")
                profit = Val(rs("PftValMtd") & "")
                dimension = 0
                If sale <> 0 Then
                    ' Margin percent, e.g. profit 25 on sales 200 gives 12.5; zero sales leave it
                    ' at 0 instead of dividing by zero.
                    dimension = profit * 100 / sale
                End If
                rs("PftPcMtd") = dimension
                sale = Val(rs("SalValYtd") & "")
                profit = Val(rs("PftValYtd") & "")
                dimension = 0
                If sale <> 0 Then
                    dimension = profit * 100 / sale
                End If
                rs("PftPcYtd") = dimension
                rs("LSaleDate") = ps("duedate").Value
                ' The first sale date is set only while it holds no valid date, so later
                ' deliveries keep the earliest one.
                If IsDate(rs("FSaleDate") & "") = False Then
                    rs("FSaleDate") = ps("duedate")
                End If
                rs("LastModified") = .Fields("VelvatixDate").Value
                If csgn = True Then
                    ' update to ProdCsgn
                    prodCsg = pbsdb.OpenRecordset("ProdCsgn")
                    prodCsg.Index = "Part"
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
                    ' Stock for this store drops by the supplied quantity; a new row starts from
                    ' 0, so it can go negative.
                    prodCsg("InStkQty") = Val(prodCsg("InStkQty") & "") - Val(ps("Supp") & "")
                    prodCsg("SalQtyMtd") = Val(prodCsg("SalQtyMtd") & "") + Val(ps("Supp") & "")
                    prodCsg("SalValMtd") = Val(prodCsg("SalValMtd") & "") + Val(ps("Nett") & "")
                    prodCsg("PftValMtd") = Val(prodCsg("PftValMtd") & "") + Val(ps("Profit") & "")

                    ' Saved before the next Seek moves the recordset, which in DAO would drop the
                    ' pending edit.
                    If UpdateRec(prodCsg) = False Then
                        Throw New System.Exception("Locking Error-Update" + prodCsg.Name)
                    End If
                    ' Reads the consignment warehouse row; a missing row counts as 0 stock.
                    prodCsg.Seek("=", part, csgnInHand)
                    If prodCsg.NoMatch = False Then
                        inStk = Val(prodCsg("InstkQty") & "")
                    Else
                        inStk = 0
                    End If
                    ' Local quantity is warehouse stock less customer orders, e.g. 10 in stock and
                    ' 3 ordered gives 7.
                    rs("LocalQty") = inStk - Val(rs("CustOrdQty") & "")
                    rs("InStkQty") = addCsgn(part, pbsdb)
                    rs("LocalVal") = Val(rs("LocalQty") & "") * Val(rs("AveCost") & "")
                    rs("InStkVal") = Val(rs("InStkQty") & "") * Val(rs("AveCost") & "")
                    ps("InStkQty") = Val(rs("InStkQty") & "")
                    ps("WHQty") = inStk
                    prodCsg.Close()
                End If
                ' One Update saves both the sales figures and the consignment stock set above.
                If UpdateRec(rs) = False Then
                    Throw New System.Exception("Locking Error-Update" + rs.Name)
                End If
                ' update to ProdGrph for all stores
                saleYear = Year(ps("duedate").Value & "")
                saleMonth = Month(ps("duedate").Value)
                cxcsg.Seek("=", part, saleYear, saleMonth)
                If cxcsg.NoMatch = False Then
                    If EditRec(cxcsg) = False Then
                        Throw New System.Exception("Locking Error-Edit" + cxcsg.Name)
                    End If
                Else
                    If AddNewRec(cxcsg) = False Then
                        Throw New System.Exception("Locking Error-Edit" + cxcsg.Name)
                    End If
                    'adding new product record
                    cxcsg("Part") = part
                    cxcsg("Year") = saleYear
                    cxcsg("Month") = saleMonth
                End If
                cxcsg("SalesQty") = Val(cxcsg("SalesQty") & "") + Val(ps("Supp") & "")
                cxcsg("SalesVal") = Val(cxcsg("SalesVal") & "") + (Val(ps("Nett") & "") - Val(ps("SalesTax") & ""))
                cxcsg("ProfitVal") = Val(cxcsg("ProfitVal") & "") + Val(ps("profit") & "")
                If UpdateRec(cxcsg) = False Then
                    Throw New System.Exception("Locking Error-Edit" + cxcsg.Name)
                End If
            End With
            info.Close()   ' close all recordsets opened
            rs.Close()
            cxcsg.Close()

            Return ("Success")
        Catch ex As Exception
            ' The three recordsets opened before the Try are closed on the failure path as well.
            info.Close()
            rs.Close()
            cxcsg.Close()
            Return ("!" + ex.Message)
        End Try
    End Function

#End Region
#End Region

End Class
