Option Strict Off

Partial Public Class Online
    ''' <summary>
    ''' Posts a goods-in transaction for Online.dxUpdateGI. dxTransaction holds a header table and a
    ''' lines table joined by "~~", each in the dx form that fnCreateDataTable reads. The header names
    ''' SuppCode and may name Area, InvNo, DueDate, SubTotal, GST and Total; each line names Part,
    ''' Supp and Price and may name Description and SalesTax. Every line becomes a GI Stktrans row and
    ''' the header a GI Pbstrans row in VELVATIX.Mdb at dbLocation; Online's UpdateProductGIStats and
    ''' UpdateSupplierStats post the product, store and supplier figures, all in one transaction.
    ''' Status holds the goods-in ID after a posting. It is a part of Online, whose posting helpers are
    ''' private.
    ''' </summary>
    Public Class UpdateGoodsin
        Public dbLocation As String
        Public dxTransaction As String
        Public Status As String = ""

        Public Sub ProcessTransaction()
            Dim svc As New Online
            Dim q() As String = dxTransaction.Replace("~~", Chr(149)).Split(Chr(149))
            Dim hd As DataRow = svc.fnCreateDataTable(q(0)).Rows(0)
            Dim lines As DataTable = svc.fnCreateDataTable(q(1))
            Dim dbe As New DAO.DBEngine
            Dim db As DAO.Database = dbe.OpenDatabase(dbLocation & "\VELVATIX.Mdb", False, False, "")
            Dim info As DAO.Recordset = db.OpenRecordset("Info")
            Dim prod As DAO.Recordset = db.OpenRecordset("Product")
            Dim stk As DAO.Recordset = db.OpenRecordset("Stktrans")
            Dim pbs As DAO.Recordset = db.OpenRecordset("Pbstrans")
            prod.Index = "Part"
            dbe.BeginTrans()
            Try
                info.MoveFirst()
                Dim csgn As Boolean = info.Fields("CsgnYN").Value = True
                Dim area As String = Column(hd, "Area")
                If area = "" Then area = Trim(info.Fields("CsgnWH").Value & "")
                Dim dueDate As Object = info.Fields("VelvatixDate").Value
                If IsDate(Column(hd, "DueDate")) Then dueDate = CDate(Column(hd, "DueDate"))
                Dim batch As Long = Val(info.Fields("RecBatchNo").Value & "") + 1
                info.Edit()
                info.Fields("RecBatchNo").Value = Trim(Str(batch))
                info.Update()
                Dim id As String = "GI" & batch, subTotal As Double = 0, ret As String

                For Each ln As DataRow In lines.Rows
                    Dim part As String = Column(ln, "Part"), qty As Double = Val(Column(ln, "Supp"))
                    stk.AddNew()
                    stk.Fields("ID").Value = id
                    stk.Fields("TrnType").Value = "GI"
                    stk.Fields("PartsLabour").Value = "P"
                    stk.Fields("Source").Value = area
                    stk.Fields("BatchNo").Value = batch
                    stk.Fields("Part").Value = part
                    stk.Fields("Desc").Value = Left(Column(ln, "Description"), stk.Fields("Desc").Size)
                    stk.Fields("Supp").Value = qty
                    stk.Fields("Price").Value = Val(Column(ln, "Price"))
                    stk.Fields("Nett").Value = qty * Val(Column(ln, "Price"))
                    stk.Fields("SalesTax").Value = Val(Column(ln, "SalesTax"))
                    stk.Fields("DueDate").Value = dueDate
                    subTotal = subTotal + stk.Fields("Nett").Value
                    ret = svc.UpdateProductGIStats(area, db, stk)
                    If ret <> "Success" Then Throw New Exception(Mid(ret, 2))
                    stk.Update()
                    ' Without consignment stock UpdateProductGIStats leaves the item's stock alone.
                    If Not csgn Then prod.Seek("=", part) : AddStock(prod, qty)
                Next

                pbs.AddNew()
                pbs.Fields("ID").Value = id
                pbs.Fields("TrnType").Value = "GI"
                pbs.Fields("Source").Value = area
                pbs.Fields("Area").Value = area
                pbs.Fields("BatchNo").Value = batch
                pbs.Fields("SuppCode").Value = Column(hd, "SuppCode")
                pbs.Fields("InvNo").Value = Column(hd, "InvNo")
                pbs.Fields("DueDate").Value = dueDate
                If Column(hd, "SubTotal") > "" Then subTotal = Val(Column(hd, "SubTotal"))
                pbs.Fields("SubTotal").Value = subTotal
                pbs.Fields("GST").Value = Val(Column(hd, "GST"))
                pbs.Fields("Total").Value = subTotal + Val(Column(hd, "GST"))
                If Column(hd, "Total") > "" Then pbs.Fields("Total").Value = Val(Column(hd, "Total"))
                pbs.Fields("Paid").Value = 0
                pbs.Fields("UnPaid").Value = pbs.Fields("Total").Value
                ret = svc.UpdateSupplierStats(area, db, pbs)
                If ret <> "Success" Then Throw New Exception(Mid(ret, 2))
                pbs.Update()
                dbe.CommitTrans()
                Status = " " & id
            Catch
                dbe.Rollback()
                Throw
            Finally
                db.Close()
            End Try
        End Sub

        Private Shared Function Column(ByVal row As DataRow, ByVal name As String) As String
            If Not row.Table.Columns.Contains(name) Then Return ""
            Return Trim(row(name) & "")
        End Function

        Private Shared Sub AddStock(ByVal prod As DAO.Recordset, ByVal qty As Double)
            prod.Edit()
            prod.Fields("InStkQty").Value = Val(prod.Fields("InStkQty").Value & "") + qty
            prod.Update()
        End Sub
    End Class
End Class
