' Posts one goods-received line, the current record of ps, into a DAO stock database. The part's
' Product row gains purchase totals and dates. When the Info table turns consignment on, the
' store's ProdCsgn row and the part's average cost, stock and value fields are also recalculated.
' Monthly purchase totals for the part, and for the part in this store, are then added to ProdGrph
' and CsgnGrph under the year and month of the line's due date. Each row is found by an indexed
' Seek and then edited or added through EditRec, AddNewRec and UpdateRec; any failure becomes an
' exception, and the method returns "Success" or "!" followed by the message.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports System.Security.Cryptography
Imports System.Math
Imports Microsoft.VisualBasic
Imports CrystalDecisions.CrystalReports
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Partial Public Class Online
    Inherits System.Web.Services.WebService


    ''' <summary>
    ''' ps must already sit on the receipt line. Part, Desc, Supp, Nett, Price, SalesTax and duedate
    ''' are read from it, and InStkQty and WHQty are written back to it when consignment is on.
    ''' Errors are not thrown to the caller but returned as a string.
    ''' </summary>
    Private Function UpdateProductGIStats(ByVal StoreCode As String, ByVal pbsdb As DAO.Database, ByVal ps As DAO.Recordset) As String
        Dim Csgn As DAO.Recordset
        Dim strCsgn As String = ""
        Dim hasCsgn As Boolean
        Dim rsInfo As DAO.Recordset
        Dim Product As DAO.Recordset
        Dim ProdGrph As DAO.Recordset
        Dim CsgnGrph As DAO.Recordset
        Dim LocalQty As Double
        Dim thisYear As Integer
        Dim thisMonth As Integer
        Dim PartCode As String
        Dim purQty As Single
        Dim SuppQty As Single
        Dim NettVal As Double

        Dim stockQty As Single
        Dim unitcost As Double

        Dim hRet As String

        Try
            rsInfo = pbsdb.OpenRecordset("Info")
            Product = pbsdb.OpenRecordset("Product")
            Product.Index = "Part"
            ProdGrph = pbsdb.OpenRecordset("ProdGrph")
            ProdGrph.Index = "Part"
            CsgnGrph = pbsdb.OpenRecordset("CsgnGrph")
            CsgnGrph.Index = "Part"

            ' Info's current record decides consignment mode, and CsgnWH names the warehouse area
            ' whose ProdCsgn row later supplies LocalQty.
            If rsInfo.Fields("CsgnYN").Value = True Then
                hasCsgn = True
                strCsgn = Trim(rsInfo.Fields("CsgnWH").Value & "")
            Else
                hasCsgn = False
                strCsgn = ""
            End If

            PartCode = Trim(ps.Fields("Part").Value & "")
            Product.Seek("=", PartCode)
            If Product.NoMatch = False Then
                If EditRec(Product) = False Then
                    Throw New Exception("Error-Edit " & Product.Name & "-" & errorMessage)
                End If
            Else
                ' An unknown part gets a new row with its description cut to the Descr field size,
                ' the store code and group "PX". Either way Product stays in a pending edit until
                ' UpdateRec further down, so all later field writes go into that same edit.
                If AddNewRec(Product) = False Then
                    Throw New Exception("Error-AddNew " & Product.Name & "-" & errorMessage)
                End If
                Product.Fields("Part").Value = Trim(ps.Fields("Part").Value & "")
                If Trim(ps.Fields("Desc").Value & "") > "" Then
                    Product.Fields("Descr").Value = Microsoft.VisualBasic.Left$(Trim(ps.Fields("Desc").Value & ""), Product.Fields("Descr").Size)
                End If
                Product.Fields("CodeField").Value = StoreCode
                Product.Fields("GrpCode").Value = "PX"
            End If
            ' Appending "" turns a Null field into an empty string and Val of that is 0, so empty
            ' totals start from zero: PurQtyMtd Null with Supp 12 gives 12. These totals add the
            ' full Nett, while the graph tables subtract SalesTax.
            Product.Fields("PurQtyMtd").Value = Val(Product.Fields("PurQtyMtd").Value & "") + Val(ps.Fields("Supp").Value & "")
            Product.Fields("PurQtyYtd").Value = Val(Product.Fields("PurQtyYtd").Value & "") + Val(ps.Fields("Supp").Value & "")
            Product.Fields("PurValMtd").Value = Val(Product.Fields("PurValMtd").Value & "") + Val(ps.Fields("Nett").Value & "")
            Product.Fields("PurValYtd").Value = Val(Product.Fields("PurValYtd").Value & "") + Val(ps.Fields("Nett").Value & "")
            Product.Fields("LPurDate").Value = ps.Fields("duedate").Value

            ' The first purchase date is set once and then kept, while the last purchase date
            ' moves with every receipt.
            If IsDate(Product.Fields("FPurDate").Value & "") = False Then Product.Fields("FPurDate").Value = ps.Fields("duedate").Value

            Product.Fields("LastModified").Value = rsInfo.Fields("VelvatixDate").Value

            If hasCsgn Then
                Csgn = pbsdb.OpenRecordset("ProdCsgn")
                Csgn.Index = "Part"
                ' ProdCsgn is keyed by part and area, and here the area is the receiving store.
                Csgn.Seek("=", PartCode, StoreCode)
                If Csgn.NoMatch = False Then
                    If EditRec(Csgn) = False Then
                        Throw New Exception("Error-Edit " & Csgn.Name & "-" & errorMessage)
                    End If
                Else
                    If AddNewRec(Csgn) = False Then
                        Throw New Exception("Error-AddNew " & Csgn.Name & "-" & errorMessage)
                    End If
                    Csgn.Fields("Part").Value = PartCode
                    Csgn.Fields("Area").Value = StoreCode
                End If
                Csgn.Fields("InStkQty").Value = Val(Csgn.Fields("InStkQty").Value & "") + Val(ps.Fields("Supp").Value & "")
                Csgn.Fields("PurQtyMtd").Value = Val(Csgn.Fields("PurQtyMtd").Value & "") + Val(ps.Fields("Supp").Value & "")
                Csgn.Fields("PurQtyYtd").Value = Val(Csgn.Fields("PurQtyYtd").Value & "") + Val(ps.Fields("Supp").Value & "")
                ' These values are taken after InStkQty was increased, so they use the new stock
                ' at this row's own AveCost, which this method never changes.
                Csgn.Fields("InStkVal").Value = Val(Csgn.Fields("InStkQty").Value & "") * Val(Csgn.Fields("AveCost").Value & "")
                Csgn.Fields("LocalQty").Value = Val(Csgn.Fields("InStkQty").Value & "") - Val(Csgn.Fields("CustOrdQty").Value & "")
                Csgn.Fields("LocalVal").Value = Val(Csgn.Fields("LocalQty").Value & "") * Val(Csgn.Fields("AveCost").Value & "")

                Csgn.Fields("LPurDate").Value = ps.Fields("duedate").Value
                If IsDate(Csgn.Fields("FPurDate").Value & "") = False Then Csgn.Fields("FPurDate").Value = ps.Fields("duedate").Value
                If UpdateRec(Csgn) = False Then
                    Throw New Exception("Error-Update " & Csgn.Name & "-" & errorMessage)
                End If
                ' The same recordset is sought again, now for the warehouse area from Info. Its
                ' stock becomes LocalQty, or 0 when that row is absent. If CsgnWH equals
                ' StoreCode, this reads the row just saved.
                Csgn.Seek("=", PartCode, strCsgn)
                If Csgn.NoMatch = False Then
                    LocalQty = Val(Csgn.Fields("InstkQty").Value & "")
                Else
                    LocalQty = 0
                End If

                SuppQty = Val(ps.Fields("Supp").Value & "")
                NettVal = Val(ps.Fields("Price").Value & "")
                unitcost = Val(Product.Fields("AveCost").Value & "")

                ' The item's InStkQty is refreshed only later by addCsgn, so here it is still
                ' the stock held before this receipt.
                stockQty = Val(Product.Fields("InStkQty").Value & "")
                purQty = stockQty + SuppQty

                ' A zero Supp leaves AveCost as it was. NettVal holds the line's Price, not Nett.
                If SuppQty <> 0 Then
                    ' With no earlier cost, or with stock or the new total below one unit, the
                    ' average restarts at the receipt price. Example: stock 0.5, Supp 4, AveCost 5
                    ' and Price 8 give AveCost 8.
                    If unitcost = 0 Or stockQty < 1 Or purQty < 1 Then
                        Product.Fields("AveCost").Value = NettVal
                    Else
                        ' The average cost is weighted by quantity. Example: InStkQty 6, Supp
                        ' 4, AveCost 5, Price 8 gives purQty 10 and (6*5 + 4*8) / 10 = 6.2.
                        Product.Fields("AveCost").Value = ((stockQty * unitcost) + (SuppQty * NettVal)) / purQty
                    End If
                End If
                ' This must run before LastCost is overwritten on the next line, because it copies
                ' the previous LastCost into AllocQty.
                If SuppQty > 0 Then Product.Fields("AllocQty").Value = Val(Product.Fields("LastCost").Value & "")
                Product.Fields("LastCost").Value = NettVal
                ' Warehouse stock less customer-ordered quantity: a warehouse InStkQty of 20 with
                ' CustOrdQty 5 gives 15.
                Product.Fields("LocalQty").Value = LocalQty - Val(Product.Fields("CustOrdQty").Value & "")
                Product.Fields("InStkQty").Value = addCsgn(PartCode, pbsdb)
                ' Both values are computed after AveCost and InStkQty were refreshed, so they use
                ' the new cost and stock.
                Product.Fields("LocalVal").Value = Val(Product.Fields("LocalQty").Value & "") * Val(Product.Fields("AveCost").Value & "")
                Product.Fields("InStkVal").Value = Val(Product.Fields("InStkQty").Value & "") * Val(Product.Fields("AveCost").Value & "")
                ' The caller's line receives the resulting total stock and the warehouse quantity.
                ps.Fields("InStkQty").Value = Val(Product.Fields("InStkQty").Value & "")
                ps.Fields("WHQty").Value = LocalQty
                Csgn.Close()
            End If

            ' The Product edit is saved only here, after the consignment block has set its
            ' remaining fields.
            If UpdateRec(Product) = False Then
                Throw New Exception("Error-Update " & Product.Name & "-" & errorMessage)
            End If

            ' Totals land in the due date's month. A due date that is not a valid date makes Year
            ' or Month throw, and the call then returns an error.
            thisYear = Year(ps.Fields("duedate").Value & "")
            thisMonth = DateAndTime.Month(ps.Fields("duedate").Value)

            ' ProdGrph holds one row per part, year and month, created on the first receipt of
            ' that month.
            ProdGrph.Seek("=", PartCode, thisYear, thisMonth)
            If ProdGrph.NoMatch = False Then
                If EditRec(ProdGrph) = False Then
                    Throw New Exception("Error-Edit " & ProdGrph.Name & "-" & errorMessage)
                End If
            Else
                If AddNewRec(ProdGrph) = False Then
                    Throw New Exception("Error-Edit " & ProdGrph.Name & "-" & errorMessage)
                End If
                ProdGrph.Fields("Part").Value = PartCode
                ProdGrph.Fields("Year").Value = thisYear
                ProdGrph.Fields("Month").Value = thisMonth
            End If
            ProdGrph.Fields("PurchQty").Value = Val(ProdGrph.Fields("PurchQty").Value & "") + Val(ps.Fields("Supp").Value & "")
            ' Graph values are net of sales tax: Nett 115 with SalesTax 15 adds 100.
            ProdGrph.Fields("PurchVal").Value = Val(ProdGrph.Fields("PurchVal").Value & "") + (Val(ps.Fields("Nett").Value & "") - Val(ps.Fields("SalesTax").Value & ""))
            If UpdateRec(ProdGrph) = False Then
                Throw New Exception("Error-Edit " & ProdGrph.Name & "-" & errorMessage)
            End If

            thisYear = Year(ps.Fields("duedate").Value & "")
            thisMonth = DateAndTime.Month(ps.Fields("duedate").Value)

            ' Unlike ProdCsgn, this per-store monthly row is written whether or not consignment is
            ' on.
            CsgnGrph.Seek("=", PartCode, StoreCode, thisYear, thisMonth)
            If CsgnGrph.NoMatch = False Then
                If EditRec(CsgnGrph) = False Then
                    Throw New Exception("Error-Edit " & CsgnGrph.Name & "-" & errorMessage)
                End If
            Else
                If AddNewRec(CsgnGrph) = False Then
                    Throw New Exception("Error-AddNew" & CsgnGrph.Name & "-" & errorMessage)
                End If
                CsgnGrph.Fields("Part").Value = PartCode
                CsgnGrph.Fields("Area").Value = StoreCode
                CsgnGrph.Fields("Year").Value = thisYear
                CsgnGrph.Fields("Month").Value = thisMonth
            End If
            CsgnGrph.Fields("PurchQty").Value = Val(CsgnGrph.Fields("PurchQty").Value & "") + Val(ps.Fields("Supp").Value & "")
            CsgnGrph.Fields("PurchVal").Value = Val(CsgnGrph.Fields("PurchVal").Value & "") + (Val(ps.Fields("Nett").Value & "") - Val(ps.Fields("SalesTax").Value & ""))
            If UpdateRec(CsgnGrph) = False Then
                Throw New Exception("Error-Edit " & CsgnGrph.Name & "-" & errorMessage)
            End If

            rsInfo.Close()
            Product.Close()
            ProdGrph.Close()
            CsgnGrph.Close()
            ' hRet is set only after every update has succeeded and every handle has been closed.
            hRet = "Success"
        Catch ex As Exception
            ' The leading "!" lets the caller tell a failure from "Success". Each recordset that
            ' was opened is then closed before returning.
            hRet = "!" & ex.Message
            If Not rsInfo Is Nothing Then rsInfo.Close()
            If Not Product Is Nothing Then Product.Close()
            If Not ProdGrph Is Nothing Then ProdGrph.Close()
            If Not CsgnGrph Is Nothing Then CsgnGrph.Close()
            CloseQuietly(Csgn)
        End Try
        Return hRet
    End Function

End Class
