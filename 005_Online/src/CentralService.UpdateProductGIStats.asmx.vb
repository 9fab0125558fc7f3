' Posts a store's goods-in line and stocktake line into a DAO database. Each function reads a part
' from ps and finds or creates its Product row. When the Info table turns on consignment, each
' also adjusts the store's ProdCsgn row and recomputes Product stock and value from the warehouse
' row and addCsgn. UpdateProductGIStats also accumulates purchase totals, average and last cost,
' and a ProdGrph row per year and month; UpdateStocktake only moves stock. Both hold the Product
' edit open until the consignment work is done, copy stock figures back into ps, and return
' "Success" or "!" followed by the error text.
Imports System
Imports System.Data.SqlClient
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.Shared
Imports System.Web
Imports System.Web.UI
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Math
Imports System.Drawing.Printing
Imports System.Net.Mail
Imports Microsoft.VisualBasic.Interaction
Imports Microsoft.VisualBasic.Strings
Imports ExceptionMgr
Imports DAO
Imports System.Messaging
Imports System.Web.Services.Protocols.SoapHttpClientProtocol
Imports System.Web.Mail
Imports ExcelTools

Partial Public Class CentralService
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Errors are returned rather than thrown, so callers must check for a leading "!". When
    ''' EditRec, AddNewRec or UpdateRec returns False, that lock failure becomes an exception naming
    ''' the recordset and ends up in the returned text.
    ''' </summary>
    Private Function UpdateProductGIStats(ByVal StoreCode As String, ByVal pbsdb As Database, ByVal ps As Recordset) As String
        Dim strCsgnWH As String = ""
        Dim bCsgn As Boolean
        Dim pbsinfo, prod, prodCsgn, ProdGrph As Recordset
        Dim PartQty As Double
        Dim CurrentYear As Integer, CurrentMonth As Integer
        Dim PartCode As String
        Dim PartVal As Double, SaveQty As Single, TempSuppQty As Single, TempAveCost As Double, OrigInstk As Single
        Try
            'get PBSINFO data
            pbsinfo = pbsdb.OpenRecordset("Info")
            prod = pbsdb.OpenRecordset("Product")
            prod.Index = "Part"
            ProdGrph = pbsdb.OpenRecordset("ProdGrph")
            ProdGrph.Index = "Part"
            ' CsgnYN switches on the consignment branch, and CsgnWH names the Area of the
            ' warehouse row whose quantity drives LocalQty.
            If pbsinfo.Fields("CsgnYN").Value = True Then
                bCsgn = True
                strCsgnWH = Trim(pbsinfo.Fields("CsgnWH").Value & "")
            Else
                bCsgn = False
                strCsgnWH = ""
            End If
            PartCode = Trim(ps.Fields("Part").Value & "")
            ' Product is keyed on Part alone. A missing part is created with the store as
            ' CodeField and group PX, and its description is cut to the size of the Descr field.
            prod.Seek("=", PartCode)
            If prod.NoMatch = False Then
                If EditRec(prod) = False Then Throw New Exception("Locking Error-Edit" & prod.Name)
            Else
                If AddNewRec(prod) = False Then Throw New Exception("Locking Error-AddNew" & prod.Name)
                prod.Fields("Part").Value = Trim(ps.Fields("Part").Value & "")
                If Trim(ps.Fields("Desc").Value & "") > "" Then prod.Fields("Descr").Value = Left(Trim(ps.Fields("Desc").Value & ""), prod.Fields("Descr").Size)
                prod.Fields("CodeField").Value = StoreCode
                prod.Fields("GrpCode").Value = "PX"
            End If
            ' Supp and Nett are added to the month-to-date and year-to-date totals. Val turns a
            ' Null or blank field into 0, so a missing value adds nothing.
            prod.Fields("PurQtyMtd").Value = Val(prod.Fields("PurQtyMtd").Value & "") + Val(ps.Fields("Supp").Value & "")
            prod.Fields("PurQtyYtd").Value = Val(prod.Fields("PurQtyYtd").Value & "") + Val(ps.Fields("Supp").Value & "")
            prod.Fields("PurValMtd").Value = Val(prod.Fields("PurValMtd").Value & "") + Val(ps.Fields("Nett").Value & "")
            prod.Fields("PurValYtd").Value = Val(prod.Fields("PurValYtd").Value & "") + Val(ps.Fields("Nett").Value & "")
            prod.Fields("LPurDate").Value = ps.Fields("duedate").Value
            ' FPurDate is written only when it does not already hold a date, while LPurDate always
            ' takes the latest due date.
            If IsDate(prod.Fields("FPurDate").Value & "") = False Then prod.Fields("FPurDate").Value = ps.Fields("duedate").Value
            prod.Fields("LastModified").Value = pbsinfo.Fields("VelvatixDate").Value
            If bCsgn = True Then 'get Prod data
                prodCsgn = pbsdb.OpenRecordset("ProdCsgn")
                prodCsgn.Index = "Part"
                ' ProdCsgn is keyed on Part plus Area, and the store's own row receives the
                ' supplied quantity. That row is saved here, before addCsgn runs below, so any
                ' read of ProdCsgn there already sees this receipt.
                prodCsgn.Seek("=", PartCode, StoreCode)
                If prodCsgn.NoMatch = False Then
                    If EditRec(prodCsgn) = False Then Throw New Exception("Locking Error-Edit" & prodCsgn.Name)
                Else
                    If AddNewRec(prodCsgn) = False Then Throw New Exception("Locking Error-AddNew" & prodCsgn.Name)
                    prodCsgn.Fields("Part").Value = PartCode
                    prodCsgn.Fields("Area").Value = StoreCode
                End If
                prodCsgn.Fields("InStkQty").Value = Val(prodCsgn.Fields("InStkQty").Value & "") + Val(ps.Fields("Supp").Value & "")
                prodCsgn.Fields("PurQtyMtd").Value = Val(prodCsgn.Fields("PurQtyMtd").Value & "") + Val(ps.Fields("Supp").Value & "")
                If UpdateRec(prodCsgn) = False Then Throw New Exception("Locking Error-Update" & prodCsgn.Name)
                ' The same recordset is sought again on the warehouse Area. If the store is itself
                ' the warehouse, PartQty already includes this receipt, and a missing row counts
                ' as zero.
                prodCsgn.Seek("=", PartCode, strCsgnWH)
                If prodCsgn.NoMatch = False Then
                    PartQty = Val(prodCsgn.Fields("InstkQty").Value & "")
                Else
                    PartQty = 0
                End If

                SaveQty = Val(ps.Fields("Supp").Value & "") : PartVal = Val(ps.Fields("Price").Value & "") : TempAveCost = Val(prod.Fields("AveCost").Value & "")
                ' OrigInstk is the stored InStkQty, which addCsgn below raises by this receipt. For
                ' example, InStkQty 10 and Supp 5 give 15, so average cost is (10*5.00 + 5*8.00)/15 = 6.00.
                OrigInstk = Val(prod.Fields("InStkQty").Value & "")

                TempSuppQty = OrigInstk + SaveQty
                If SaveQty <> 0 Then
                    ' With no prior cost, or with less than one unit before or after the receipt,
                    ' the receipt price replaces the average outright. For example, OrigInstk 0.5
                    ' and Price 8.00 give AveCost 8.00, as do OrigInstk 3 and Supp -3, which give
                    ' TempSuppQty 0. A zero quantity leaves AveCost untouched.
                    If (TempAveCost = 0) Or (OrigInstk < 1) Or (TempSuppQty < 1) Then
                        prod.Fields("AveCost").Value = PartVal
                    Else
                        prod.Fields("AveCost").Value = ((OrigInstk * TempAveCost) + (SaveQty * PartVal)) / TempSuppQty
                    End If
                End If
                ' This reads LastCost before the next line overwrites it, so the two lines must
                ' stay in this order. It runs only for a positive quantity.
                If SaveQty > 0 Then prod.Fields("AllocQty").Value = Val(prod.Fields("LastCost").Value & "")
                prod.Fields("LastCost").Value = PartVal

                ' LocalQty is warehouse stock less customer orders, so PartQty 20 and CustOrdQty 3
                ' give 17. LocalVal and InStkVal below multiply by the AveCost just set.
                prod.Fields("LocalQty").Value = PartQty - Val(prod.Fields("CustOrdQty").Value & "")
                prod.Fields("InStkQty").Value = addCsgn(PartCode, pbsdb)
                prod.Fields("LocalVal").Value = Val(prod.Fields("LocalQty").Value & "") * Val(prod.Fields("AveCost").Value & "")
                prod.Fields("InStkVal").Value = Val(prod.Fields("InStkQty").Value & "") * Val(prod.Fields("AveCost").Value & "")

                ' The new figures are copied into the caller's ps row, but that row is not saved
                ' in this function.
                ps.Fields("InStkQty").Value = Val(prod.Fields("InStkQty").Value & "")
                ps.Fields("WHQty").Value = PartQty
                prodCsgn.Close()
            End If
            ' Product is saved only after the consignment rows. If a lock fails earlier, the
            ' handler closes Product with its edit still pending, and that edit is abandoned.
            If UpdateRec(prod) = False Then Throw New Exception("Locking Error-Update" & prod.Name)
            ' ProdGrph holds one row per part, year and month of the due date. PurchVal adds Nett
            ' minus SalesTax, so Nett 115 with SalesTax 15 adds 100, while PurValMtd above added
            ' the full 115.
            CurrentYear = Year(ps.Fields("duedate").Value & "") : CurrentMonth = Month(ps.Fields("duedate").Value)
            ProdGrph.Seek("=", PartCode, CurrentYear, CurrentMonth)
            If ProdGrph.NoMatch = False Then
                If EditRec(ProdGrph) = False Then Throw New Exception("Locking Error-Edit" & ProdGrph.Name)
            Else
                If AddNewRec(ProdGrph) = False Then Throw New Exception("Locking Error-Edit" & ProdGrph.Name)
                ProdGrph.Fields("Part").Value = PartCode : ProdGrph.Fields("Year").Value = CurrentYear
                ProdGrph.Fields("Month").Value = CurrentMonth
            End If
            ProdGrph.Fields("PurchQty").Value = Val(ProdGrph.Fields("PurchQty").Value & "") + Val(ps.Fields("Supp").Value & "")
            ProdGrph.Fields("PurchVal").Value = Val(ProdGrph.Fields("PurchVal").Value & "") + (Val(ps.Fields("Nett").Value & "") - Val(ps.Fields("SalesTax").Value & ""))
            If UpdateRec(ProdGrph) = False Then Throw New Exception("Locking Error-Edit" & ProdGrph.Name)

            pbsinfo.Close() : prod.Close() : ProdGrph.Close()
            UpdateProductGIStats = "Success"
        Catch ex As Exception
            ' All four recordsets go through CloseQuietly, including prodCsgn, which is opened
            ' only in consignment mode.
            CloseQuietly(pbsinfo) : CloseQuietly(prod) : CloseQuietly(prodCsgn) : CloseQuietly(ProdGrph)
            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Applies a stocktake line with the same lookup and creation of Product and ProdCsgn rows, but
    ''' adds no purchase totals, costs or ProdGrph figures. The result string follows the same
    ''' "Success" or "!" rule.
    ''' </summary>
    Private Function UpdateStocktake(ByVal StoreCode As String, ByVal pbsdb As Database, ByVal ps As Recordset) As String
        Dim strCsgnWH As String = ""
        Dim bCsgn As Boolean
        Dim pbsinfo, prod, prodCsgn, ProdGrph As Recordset
        Dim PartQty As Double
        Dim PartCode As String
        Try
            'get PBSINFO data
            pbsinfo = pbsdb.OpenRecordset("Info")
            prod = pbsdb.OpenRecordset("Product")
            prod.Index = "Part"
            ProdGrph = pbsdb.OpenRecordset("ProdGrph")
            ProdGrph.Index = "Part"
            If pbsinfo.Fields("CsgnYN").Value = True Then
                bCsgn = True
                strCsgnWH = Trim(pbsinfo.Fields("CsgnWH").Value & "")
            Else
                bCsgn = False
                strCsgnWH = ""
            End If
            PartCode = Trim(ps.Fields("Part").Value & "")
            prod.Seek("=", PartCode)
            If prod.NoMatch = False Then
                If EditRec(prod) = False Then Throw New Exception("Locking Error-Edit" & prod.Name)
            Else
                If AddNewRec(prod) = False Then Throw New Exception("Locking Error-AddNew" & prod.Name)
                prod.Fields("Part").Value = Trim(ps.Fields("Part").Value & "")
                If Trim(ps.Fields("Desc").Value & "") > "" Then prod.Fields("Descr").Value = Left(Trim(ps.Fields("Desc").Value & ""), prod.Fields("Descr").Size)
                prod.Fields("CodeField").Value = StoreCode
                prod.Fields("GrpCode").Value = "PX"
            End If
            If bCsgn = True Then 'get Prod data
                prodCsgn = pbsdb.OpenRecordset("ProdCsgn")
                prodCsgn.Index = "Part"
                prodCsgn.Seek("=", PartCode, StoreCode)
                If prodCsgn.NoMatch = False Then
                    If EditRec(prodCsgn) = False Then Throw New Exception("Locking Error-Edit" & prodCsgn.Name)
                Else
                    If AddNewRec(prodCsgn) = False Then Throw New Exception("Locking Error-AddNew" & prodCsgn.Name)
                    prodCsgn.Fields("Part").Value = PartCode
                    prodCsgn.Fields("Area").Value = StoreCode
                End If
                ' Unlike goods-in, only InStkQty moves here, and PurQtyMtd on the consignment row
                ' is left alone.
                prodCsgn.Fields("InStkQty").Value = Val(prodCsgn.Fields("InStkQty").Value & "") + Val(ps.Fields("Supp").Value & "")
                If UpdateRec(prodCsgn) = False Then Throw New Exception("Locking Error-Update" & prodCsgn.Name)
                prodCsgn.Seek("=", PartCode, strCsgnWH)
                If prodCsgn.NoMatch = False Then
                    PartQty = Val(prodCsgn.Fields("InstkQty").Value & "")
                Else
                    PartQty = 0
                End If
                ' Values use the existing AveCost, because a stocktake never recalculates cost.
                prod.Fields("LocalQty").Value = PartQty - Val(prod.Fields("CustOrdQty").Value & "")
                prod.Fields("InStkQty").Value = addCsgn(PartCode, pbsdb)
                prod.Fields("LocalVal").Value = Val(prod.Fields("LocalQty").Value & "") * Val(prod.Fields("AveCost").Value & "")
                prod.Fields("InStkVal").Value = Val(prod.Fields("InStkQty").Value & "") * Val(prod.Fields("AveCost").Value & "")

                ps.Fields("InStkQty").Value = Val(prod.Fields("InStkQty").Value & "")
                ps.Fields("WHQty").Value = PartQty
                prodCsgn.Close()

            End If
            ' LastModified is stamped after the consignment block here, but still before Update,
            ' so it is saved with the same Product edit.
            prod.Fields("LastModified").Value = pbsinfo.Fields("VelvatixDate").Value
            If UpdateRec(prod) = False Then Throw New Exception("Locking Error-Update" & prod.Name)

            pbsinfo.Close() : prod.Close() : ProdGrph.Close()
            UpdateStocktake = "Success"
        Catch ex As Exception
            CloseQuietly(pbsinfo) : CloseQuietly(prod) : CloseQuietly(prodCsgn) : CloseQuietly(ProdGrph)
            Return "!" & ex.Message
        End Try
    End Function

End Class
