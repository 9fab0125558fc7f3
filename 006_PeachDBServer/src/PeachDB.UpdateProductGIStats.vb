' Posts one goods-in line, read from the current row of ps, into a part's purchase statistics. The
' Product row is found by part number or created, and its month and year purchase quantity and
' value totals and its purchase dates are updated. When the Info settings enable consignments, the
' per-store ProdCsgn row is updated, Product gets a weighted average cost and fresh stock figures,
' and these are copied back into ps. Monthly ProdGrph and per-store CsgnGrph rows keyed by the due
' date then accumulate the quantity and tax-free value. The function returns "Success", or "!"
' followed by the error text, after closing every recordset it opened.
Imports System.Data.OleDb
Imports System.Diagnostics
Imports Microsoft.VisualBasic

Imports System.Runtime.InteropServices


Partial Public Class PeachDB

#Region "Updating Performance Statistics Stock Movements"

    ''' <summary>
    ''' Any failure from EditRec, AddNewRec or UpdateRec is thrown with errorMessage appended and
    ''' ends in the Catch, so callers must check for a leading "!" instead of catching exceptions.
    ''' </summary>
    Private Function UpdateProductGIStats(ByVal StoreCode As String, _
                                ByVal pbsdb As DAO.Database, _
                                ByVal ps As DAO.Recordset) As String

        ' Process Stock Header
        Dim CsgnYN As Boolean = False           ' True if this transaction has Consignments
        Dim WHH As String = ""
        ' Info is read as a settings row: its current record supplies the consignment switch, the
        ' consignment warehouse code and the LastModified stamp.
        Dim Info As DAO.Recordset
        Dim GraphMonth As Integer
        Dim GraphYear As Integer
        Dim Product As DAO.Recordset
        Dim ProdGraph As DAO.Recordset
        Dim CsgnGrph As DAO.Recordset
        Dim ProdCsgn As DAO.Recordset

        Try

            ' Open the tables and fields needed
            Info = pbsdb.OpenRecordset("Info")

            Product = pbsdb.OpenRecordset("Product")
            ' Seek needs a table-type recordset with Index set first; every Seek below depends on
            ' these Index assignments.
            Product.Index = "Part"

            ProdGraph = pbsdb.OpenRecordset("ProdGrph")
            ProdGraph.Index = "Part"

            CsgnGrph = pbsdb.OpenRecordset("CsgnGrph")
            CsgnGrph.Index = "Part"

            If Info.Fields("CsgnYN").Value = True Then
                CsgnYN = True
                ' Appending "" turns a Null field into an empty string before Trim, so WHH is
                ' never Nothing.
                WHH = Trim(Info.Fields("CsgnWH").Value & "")
            Else
                CsgnYN = False
                WHH = ""
            End If

            Dim InstkQty As Double
            Dim dblAvgCost As Double
            Dim ProdRecKeyStr As String

            ProdRecKeyStr = Trim(ps.Fields("Part").Value & "")
            ' An existing part is edited in place, and an unknown part is added with its key,
            ' description, store code and group "PX" before the shared totals below run.
            Product.Seek("=", ProdRecKeyStr)
            If Not Product.NoMatch Then
                If EditRec(Product) = False Then
                    Throw New System.Exception("Error-Edit " & Product.Name & "-" & errorMessage)
                End If
            Else
                If AddNewRec(Product) = False Then
                    Throw New System.Exception("Error-AddNew " & Product.Name & "-" & errorMessage)
                End If
                Product.Fields("Part").Value = Trim(ps.Fields("Part").Value & "")
                ' The string comparison with "" only writes a description that is not blank, and
                ' Left truncates it to the column's defined size so the write cannot overflow.
                If Trim(ps.Fields("Desc").Value & "") > "" Then
                    Product.Fields("Descr").Value = Left(Trim(ps.Fields("Desc").Value & ""), Product.Fields("Descr").Size)
                End If
                Product.Fields("CodeField").Value = StoreCode
                Product.Fields("GrpCode").Value = "PX"
            End If
            ' Val on a Null field plus "" gives 0, so new rows start their running totals from
            ' zero.
            Product.Fields("PurQtyMtd").Value = Val(Product.Fields("PurQtyMtd").Value & "") + Val(ps.Fields("Supp").Value & "")
            Product.Fields("PurQtyYtd").Value = Val(Product.Fields("PurQtyYtd").Value & "") + Val(ps.Fields("Supp").Value & "")
            Product.Fields("PurValMtd").Value = Val(Product.Fields("PurValMtd").Value & "") + Val(ps.Fields("Nett").Value & "")
            Product.Fields("PurValYtd").Value = Val(Product.Fields("PurValYtd").Value & "") + Val(ps.Fields("Nett").Value & "")
            Product.Fields("LPurDate").Value = ps.Fields("duedate").Value
            ' FPurDate is only set while it holds no valid date, so it keeps the first purchase,
            ' while LPurDate always moves to this line's due date.
            If Not IsDate(Product.Fields("FPurDate").Value & "") Then
                Product.Fields("FPurDate").Value = ps.Fields("duedate").Value
            End If
            Product.Fields("LastModified").Value = Info.Fields("VelvatixDate").Value
            If CsgnYN = True Then
                ProdCsgn = pbsdb.OpenRecordset("ProdCsgn")
                ProdCsgn.Index = "Part"
                ' The consignment index takes part and store together, so each store keeps its own
                ' stock row per part.
                ProdCsgn.Seek("=", ProdRecKeyStr, StoreCode)
                If Not ProdCsgn.NoMatch Then
                    If EditRec(ProdCsgn) = False Then
                        Throw New System.Exception("Error-Edit " & ProdCsgn.Name & "-" & errorMessage)
                    End If
                Else
                    If AddNewRec(ProdCsgn) = False Then
                        Throw New System.Exception("Error-AddNew " & ProdCsgn.Name & "-" & errorMessage)
                    End If
                    ProdCsgn.Fields("Part").Value = ProdRecKeyStr
                    ProdCsgn.Fields("Area").Value = StoreCode
                End If
                ProdCsgn.Fields("InStkQty").Value = Val(ProdCsgn.Fields("InStkQty").Value & "") + Val(ps.Fields("Supp").Value & "")
                ProdCsgn.Fields("PurQtyMtd").Value = Val(ProdCsgn.Fields("PurQtyMtd").Value & "") + Val(ps.Fields("Supp").Value & "")
                ProdCsgn.Fields("PurQtyYtd").Value = Val(ProdCsgn.Fields("PurQtyYtd").Value & "") + Val(ps.Fields("Supp").Value & "")
                ' The stock and local values are recomputed from the quantity just increased,
                ' using the row's existing AveCost.
                ProdCsgn.Fields("InStkVal").Value = Val(ProdCsgn.Fields("InStkQty").Value & "") * Val(ProdCsgn.Fields("AveCost").Value & "")
                ProdCsgn.Fields("LocalQty").Value = Val(ProdCsgn.Fields("InStkQty").Value & "") - Val(ProdCsgn.Fields("CustOrdQty").Value & "")
                ProdCsgn.Fields("LocalVal").Value = Val(ProdCsgn.Fields("LocalQty").Value & "") * Val(ProdCsgn.Fields("AveCost").Value & "")
                ProdCsgn.Fields("LPurDate").Value = ps.Fields("duedate").Value
                If Not IsDate((ProdCsgn.Fields("FPurDate").Value & "")) Then
                    ProdCsgn.Fields("FPurDate").Value = ps.Fields("duedate").Value
                End If
                If UpdateRec(ProdCsgn) = False Then
                    Throw New System.Exception("Error-Update " & ProdCsgn.Name & "-" & errorMessage)
                End If
                ' The same index is searched again for the consignment warehouse WHH; its stock
                ' becomes the warehouse quantity, or 0 when the part has no row there.
                ProdCsgn.Seek("=", ProdRecKeyStr, WHH)
                If Not ProdCsgn.NoMatch Then
                    InstkQty = Val(ProdCsgn.Fields("InstkQty").Value & "")
                Else
                    InstkQty = 0
                End If
                Dim dblCons As Single
                Dim vdblCost As Double
                Dim LastCsgnQty As Single
                Dim PrevQty As Single
                dblCons = Val(ps.Fields("Supp").Value & "")
                vdblCost = Val(ps.Fields("Price").Value & "")
                dblAvgCost = Val(Product.Fields("AveCost").Value & "")
                ' LastCsgnQty is the Product stock before this receipt, because InStkQty is only
                ' replaced further down.
                LastCsgnQty = Val(Product.Fields("InStkQty").Value & "")
                PrevQty = LastCsgnQty + dblCons
                If dblCons <> 0 Then
                    ' When there is no average yet, or stock before or after the receipt is below
                    ' 1, the line price replaces the average outright. Example: 10 units at 5 plus
                    ' 4 units at 7 gives (50 + 28) / 14 ≈ 5.57.
                    If dblAvgCost = 0 Or LastCsgnQty < 1 Or PrevQty < 1 Then
                        Product.Fields("AveCost").Value = vdblCost
                    Else
                        Product.Fields("AveCost").Value = ((LastCsgnQty * dblAvgCost) + (dblCons * vdblCost)) / PrevQty
                    End If
                End If
                If dblCons > 0 Then
                    ' Only a positive receipt copies the previous LastCost into AllocQty, and that
                    ' happens before LastCost is overwritten with this line's price.
                    Product.Fields("AllocQty").Value = Val(Product.Fields("LastCost").Value & "")
                End If
                Product.Fields("LastCost").Value = vdblCost
                ' The local quantity is the warehouse stock minus customer orders. The values on
                ' the next lines use the new AveCost and the InStkQty from addCsgn, so their order
                ' matters.
                Product.Fields("LocalQty").Value = InstkQty - Val(Product.Fields("CustOrdQty").Value & "")
                Product.Fields("InStkQty").Value = addCsgn(ProdRecKeyStr, pbsdb)
                Product.Fields("LocalVal").Value = Val(Product.Fields("LocalQty").Value & "") * Val(Product.Fields("AveCost").Value & "")
                Product.Fields("InStkVal").Value = Val(Product.Fields("InStkQty").Value & "") * Val(Product.Fields("AveCost").Value & "")
                ' The refreshed total and warehouse stock are written back to the source row so
                ' the caller can see them.
                ps.Fields("InStkQty").Value = Val(Product.Fields("InStkQty").Value & "")
                ps.Fields("WHQty").Value = InstkQty
                ProdCsgn.Close()
            End If
            ' A single update commits both the common purchase totals and the consignment changes
            ' made above.
            If UpdateRec(Product) = False Then
                Throw New System.Exception("Error-Update " & Product.Name & "-" & errorMessage)
            End If
            ' A missing due date makes the Year or Month conversion throw, which returns "!" text
            ' after part of the work has already been committed.
            GraphYear = Year(ps.Fields("duedate").Value & "")
            GraphMonth = Month(ps.Fields("duedate").Value)
            ProdGraph.Seek("=", ProdRecKeyStr, GraphYear, GraphMonth)
            If Not ProdGraph.NoMatch Then
                If EditRec(ProdGraph) = False Then
                    Throw New System.Exception("Error-Edit " & ProdGraph.Name & "-" & errorMessage)
                End If
            Else
                If AddNewRec(ProdGraph) = False Then
                    Throw New System.Exception("Error-Edit " & ProdGraph.Name & "-" & errorMessage)
                End If
                ProdGraph.Fields("Part").Value = ProdRecKeyStr
                ProdGraph.Fields("Year").Value = GraphYear
                ProdGraph.Fields("Month").Value = GraphMonth
            End If
            ProdGraph.Fields("PurchQty").Value = Val(ProdGraph.Fields("PurchQty").Value & "") + Val(ps.Fields("Supp").Value & "")
            ' Graph values exclude SalesTax, unlike the Product purchase values, which add the
            ' full Nett.
            ProdGraph.Fields("PurchVal").Value = Val(ProdGraph.Fields("PurchVal").Value & "") + _
                    (Val(ps.Fields("Nett").Value & "") - Val(ps.Fields("SalesTax").Value & ""))
            If UpdateRec(ProdGraph) = False Then
                Throw New System.Exception("Error-Edit " & ProdGraph.Name & "-" & errorMessage)
            End If
            GraphYear = Year(ps.Fields("duedate").Value & "")
            GraphMonth = Month(ps.Fields("duedate").Value)
            ' This per-store monthly row is written whether or not consignments are enabled.
            CsgnGrph.Seek("=", ProdRecKeyStr, StoreCode, GraphYear, GraphMonth)
            If Not CsgnGrph.NoMatch Then
                If EditRec(CsgnGrph) = False Then
                    Throw New System.Exception("Error-Edit " & CsgnGrph.Name & "-" & errorMessage)
                End If
            Else
                If AddNewRec(CsgnGrph) = False Then
                    Throw New System.Exception("Error-AddNew" & CsgnGrph.Name & "-" & errorMessage)
                End If
                CsgnGrph.Fields("Part").Value = ProdRecKeyStr
                CsgnGrph.Fields("Area").Value = StoreCode
                CsgnGrph.Fields("Year").Value = GraphYear
                CsgnGrph.Fields("Month").Value = GraphMonth
            End If
            CsgnGrph.Fields("PurchQty").Value = Val(CsgnGrph.Fields("PurchQty").Value & "") + Val(ps.Fields("Supp").Value & "")
            CsgnGrph.Fields("PurchVal").Value = Val(CsgnGrph.Fields("PurchVal").Value & "") + _
                    (Val(ps.Fields("Nett").Value & "") - Val(ps.Fields("SalesTax").Value & ""))
            If UpdateRec(CsgnGrph) = False Then
                Throw New System.Exception("Error-Edit " & CsgnGrph.Name & "-" & errorMessage)
            End If
            Info.Close()
            Product.Close()
            ProdGraph.Close()
            CsgnGrph.Close()
            ' Assigning to the function name sets the return value; Exit Function leaves before
            ' the Catch cleanup.
            UpdateProductGIStats = "Success"
            Exit Function
        Catch ex As Exception
            UpdateProductGIStats = "!" & ex.Message
            ' ProdCsgn is Nothing when consignments are off or the failure came before it opened,
            ' and it may already be closed, so each close goes through CloseQuietly.
            CloseQuietly(ProdCsgn)
            CloseQuietly(Info)
            CloseQuietly(Product)
            CloseQuietly(ProdGraph)
            CloseQuietly(CsgnGrph)
            Exit Function
        End Try

    End Function

    ''' <summary>
    ''' Closes a recordset that may be Nothing or already closed, discarding any error so cleanup in
    ''' a Catch block cannot throw a second exception.
    ''' </summary>
    Private Sub CloseQuietly(ByVal rs As DAO.Recordset)
        If rs Is Nothing Then Exit Sub
        Try
            rs.Close()
        Catch
            ' Already closed.
        End Try
    End Sub

#End Region

End Class
