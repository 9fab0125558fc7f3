Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Web
Imports Microsoft.VisualBasic
Imports System.Linq
Imports System.Math

Imports System.IO.Compression
Partial Public Class Online
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Applies a stocktake for one part. It updates the Product row's barcode, location and
    ''' description and rewrites the ProdLcn rows listed in dx. When SyncLocationQty is set, it also
    ''' pushes the counted total into ProdCsgn or Product and logs an ST stock transaction. All of
    ''' this runs in one transaction, and the call returns "Success" or "!" plus the error message.
    ''' </summary>
    <WebMethod()> _
      Public Function UpdateProdLcnDX(ByVal db As String, ByVal dx As String, ByVal prt As String, ByVal descr As String, ByVal barcode As String, ByVal lcn As String, ByVal area As String) As String
        Dim oDBEngine As DAO.DBEngine = New DAO.DBEngine
        Dim ErrFound As Integer = 0
        Dim oWSpace As DAO.Workspace
        Dim oDB As DAO.Database

        Dim rsProduct As DAO.Recordset, oInfo As DAO.Recordset
        Dim rsVELVATIXInfo As DAO.Recordset
        Dim oBusInfo As DAO.Recordset
        Dim prodcsgn2 As DAO.Recordset
        Dim tAreaCsgn As DAO.Recordset
        Dim rsStkTrans As DAO.Recordset
        Dim prodlcn As DAO.Recordset
        Dim csgnArea As String, dxArray() As String, dxArray2() As String
        Dim dxInternal As String
        Dim dxLcn As Object, dxQTY As Object, dxlcn2 As String, dxstk2 As Single, dxrtn As String
        Dim totstk As Single = 0, uStk As Single
        Dim prodqty As Integer
        Dim ilpt As Integer
        Dim olddxqty As Integer, newdxqty As Single
        Dim i As Integer, rtn As String
        Dim partname As String
        Dim xWHQty As Single = 0
        Dim xDate As Date

        ' "^" is turned into "&" before the separators are decoded, so an ampersand reaches the
        ' tables as "&".
        dx = Replace(dx, "^", "&")

        Try
        oDB = oDBEngine.OpenDatabase(db, False, False, ";pwd=" & dbPwd)
        oInfo = oDB.OpenRecordset("Info")
        rsVELVATIXInfo = oDB.OpenRecordset("VELVATIXInfo")
        oBusInfo = oDB.OpenRecordset("BusInfo")
        rsProduct = oDB.OpenRecordset("Product")
        prodcsgn2 = oDB.OpenRecordset("ProdCsgn")

        rsStkTrans = oDB.OpenRecordset("Stktrans")

        prodlcn = oDB.OpenRecordset("ProdLcn")
        rsProduct.Index = "Part"
        prodcsgn2.Index = "Part"
        prodlcn.Index = "Part"

            ' Setting ErrFound to -1 marks the transaction as begun, so failures before this point
            ' skip Rollback in the Catch block.
            oDBEngine.BeginTrans()
            ErrFound = -1

            Dim groupSep As String = Chr(149), fieldSep As String = Chr(151), recordSep As String = Chr(155)
            dx = Replace(dx, "~~", groupSep)
            dx = Replace(dx, "~_", fieldSep)
            dx = Replace(dx, "~|", recordSep)
            Dim dxlines() As String = dx.Split(recordSep)
            Dim dxRecord() As String

            Dim upper As Integer = 0
            ' Record 0 is split only into dxField; the location loop below starts from record 1.
            dxRecord = dxlines(0).Split(fieldSep)
            upper = dxRecord.GetUpperBound(0)
            Dim dxField(upper) As String
            For ilpt = 0 To upper
                dxField(ilpt) = dxRecord(ilpt)
            Next

            Dim jlpt As Integer = dxlines.GetUpperBound(0)

            csgnArea = area
            partname = ""
            Dim xbal As Single = 0
            rsProduct.Seek("=", prt)
            ' An unknown part aborts the whole call. Blank barcode, location or description
            ' arguments leave the stored values untouched.
            If rsProduct.NoMatch = False Then
                If EditRec(rsProduct) = False Then Throw New Exception("Locking Error-Edit" & rsProduct.Name)
                If Trim(barcode) > "" Then rsProduct.Fields("BarCode").Value = Trim(barcode)
                If Trim(lcn) > "" Then rsProduct.Fields("Location").Value = Trim(lcn)
                If Trim(descr) > "" Then rsProduct.Fields("Descr").Value = Trim(descr)
                If UpdateRec(rsProduct) = False Then Throw New Exception("Locking Error-UpdateRec" & rsProduct.Name)
            Else
                Throw New Exception("Part Not Found :" & prt)
            End If

            Dim xQty As Single = 0, xval As Single = 0, xTlQty As Single = 0
            Dim xLcn As Single = 0

            ' Each record carries the new location (field 1), the counted quantity (2), the
            ' previous location (3) and the previous quantity (4). A record with fewer than two
            ' fields, such as the empty tail after a final separator, ends the loop. A record with
            ' two to four fields raises an index error and rolls everything back.
            For ilpt = 1 To jlpt
                dxRecord = dxlines(ilpt).Split(fieldSep)
                If dxRecord.Length < 2 Then Exit For

                partname = prt
                dxlcn2 = Trim(dxRecord(1))
                dxstk2 = Val(dxRecord(2))
                dxLcn = Trim(dxRecord(3))
                dxQTY = Val(dxRecord(4))
                ' xQty adds up the counted quantities over all records, so rows counting 3 and 4
                ' give 7. That total becomes the stock figure used below.
                xQty = xQty + dxstk2
                xTlQty = xTlQty + dxQTY
                ' When a location has been renamed, the row under the old location for this part
                ' and area is removed, so the count is not held twice.
                If dxlcn2 <> dxLcn And dxLcn > "" Then
                    prodlcn.Seek("=", partname, csgnArea, dxLcn)
                    If prodlcn.NoMatch = False Then DeleteRec(prodlcn)
                End If

                If dxlcn2 > "" Then
                    prodlcn.Seek("=", prt, csgnArea, dxlcn2)
                    ' With no area, a row may store CsgnArea as Null rather than empty text. The
                    ' seek is therefore repeated with a Null key before the location is treated as
                    ' new.
                    If prodlcn.NoMatch And csgnArea = "" Then
                        prodlcn.Seek("=", prt, DBNull.Value, dxlcn2)
                    End If
                    If prodlcn.NoMatch Then
                        AddNewRec(prodlcn)
                        prodlcn.Fields("Part").Value = prt
                        prodlcn.Fields("CsgnArea").Value = csgnArea
                    Else
                        If EditRec(prodlcn) = False Then Throw New Exception("Locking Error-Edit" & prodlcn.Name)
                    End If
                    prodlcn.Fields("Location").Value = dxlcn2
                    prodlcn.Fields("InstkQty").Value = dxstk2
                    ' LastUpdated is stamped only when the location moved or the quantity changed.
                    ' Counting 5 again at an unchanged location A1 leaves it alone.
                    If dxlcn2 <> dxLcn Or Val(dxQTY) <> Val(dxstk2) Then prodlcn.Fields("LastUpdated").Value = oInfo.Fields("VelvatixDate").Value
                    If UpdateRec(prodlcn) = False Then Throw New Exception("Locking Error-UpdateRec" & prodlcn.Name)
                End If
            Next

            Dim msg As String = ""

            Dim compmsg, msgpt1, Msgpt2 As String
            Dim localval As Single, totupd As Single = 0

            Dim price As Single
            Dim partcost As Single

            Dim tUpd As Single = 0
            Dim tStkQty As Integer
            Dim oldqty As Integer
            ' Totals are written back only when BusInfo.SyncLocationQty is true. Otherwise only
            ' the product details and location rows change.
            If oBusInfo.Fields("SyncLocationQty").Value = True Then
                ' With an area, that area's ProdCsgn row takes the counted total and
                ' Product.InStkQty is set from what addCsgn returns. oldqty is then the area's
                ' previous quantity.
                If csgnArea > "" Then
                    prodcsgn2.Seek("=", prt, csgnArea)
                    If prodcsgn2.NoMatch = False Then
                        If EditRec(prodcsgn2) = False Then Throw New Exception("Locking Error-Edit" & prodcsgn2.Name)
                    Else
                        If AddNewRec(prodcsgn2) = False Then Throw New Exception("Locking Error-AddNew" & prodcsgn2.Name)
                        prodcsgn2.Fields("Part").Value = prt
                        prodcsgn2.Fields("Area").Value = csgnArea
                    End If
                    oldqty = Val(prodcsgn2.Fields("InStkQty").Value & "")
                    prodcsgn2.Fields("InStkQty").Value = xQty
                    If UpdateRec(prodcsgn2) = False Then Throw New Exception("Locking Error-UpdateRec" & prodcsgn2.Name)
                    rsProduct.Seek("=", prt)
                    If rsProduct.NoMatch = False Then
                        If EditRec(rsProduct) = False Then Throw New Exception("Locking Error-Edit" & rsProduct.Name)
                        rsProduct.Fields("InStkQty").Value = addCsgn(prt, oDB)
                        ' LocalQty is stock minus customer and job-card order quantities (10 - 2 -
                        ' 1 = 7). Both LocalQty and stock are then valued at AveCost.
                        rsProduct.Fields("LocalQty").Value = Val(rsProduct.Fields("InStkqty").Value & "") - Val(rsProduct.Fields("CustOrdQty").Value & "") - Val(rsProduct.Fields("JCOrdQty").Value & "")
                        rsProduct.Fields("LocalVal").Value = Val(rsProduct.Fields("LocalQty").Value & "") * Val(rsProduct.Fields("AveCost").Value & "")
                        rsProduct.Fields("InStkVal").Value = Val(rsProduct.Fields("Instkqty").Value & "") * Val(rsProduct.Fields("AveCost").Value & "")
                        rsProduct.Fields("STUpdated").Value = oInfo.Fields("VelvatixDate").Value
                        rsProduct.Fields("LastModified").Value = oInfo.Fields("VelvatixDate").Value
                        rsProduct.Fields("BatchNo").Value = oInfo.Fields("RecBatchNo").Value

                        If UpdateRec(rsProduct) = False Then Throw New Exception("Locking Error-UpdateRec" & rsProduct.Name)
                    End If

                Else
                    ' Without an area, the counted total replaces Product.InStkQty directly, and
                    ' oldqty is the product's previous quantity.
                    rsProduct.Seek("=", prt)
                    If rsProduct.NoMatch = False Then
                        If (EditRec(rsProduct) = False) Then Throw New Exception("Locking Error-Edit" & rsProduct.Name)
                        rsProduct.Fields("LocalQty").Value = xQty - Val(rsProduct.Fields("CustOrdQty").Value & "") - Val(rsProduct.Fields("JCOrdQty").Value & "")
                        oldqty = Val(rsProduct.Fields("InStkQty").Value & "")
                        rsProduct.Fields("InStkQty").Value = xQty
                        rsProduct.Fields("LocalVal").Value = Val(rsProduct.Fields("LocalQty").Value & "") * Val(rsProduct.Fields("AveCost").Value & "")
                        rsProduct.Fields("InStkVal").Value = Val(rsProduct.Fields("InStkQty").Value & "") * Val(rsProduct.Fields("AveCost").Value & "")
                        rsProduct.Fields("LastModified").Value = oInfo.Fields("VelvatixDate").Value
                        rsProduct.Fields("BatchNo").Value = oInfo.Fields("RecBatchNo").Value
                        If UpdateRec(rsProduct) = False Then Throw New Exception("Locking Error-UpdateRec" & rsProduct.Name)
                    End If
                End If

                ' A stock transaction is written only when the count differs, and it records the
                ' difference as Supp. An old 5 and a new 7 give Supp 2 and Nett 2 x AveCost.
                If oldqty <> xQty Then
                    If AddNewRec(rsStkTrans) = False Then Throw New Exception("Locking Error-AddNew" & rsStkTrans.Name)
                    rsStkTrans.Fields("TrnType").Value = "ST"
                    rsStkTrans.Fields("ID").Value = "ST"
                    rsStkTrans.Fields("Reference").Value = "STOCKTAKE"
                    ' With GLSalesYN set, the entry carries the "STOCKTAKE+" reference and a
                    ' GLStatus value instead of plain "STOCKTAKE".
                    If rsVELVATIXInfo.Fields("GLSalesYN").Value = True Then
                        rsStkTrans.Fields("Reference").Value = "STOCKTAKE+"
                        rsStkTrans.Fields("GLStatus").Value = "VELVATIX"
                    End If
                    rsStkTrans.Fields("Desc").Value = rsProduct.Fields("Descr").Value & ""
                    ' DueDate is today's server date as dd/MMM/yyyy text, unlike the other
                    ' timestamps, which come from Info.VelvatixDate.
                    rsStkTrans.Fields("DueDate").Value = Format(Now.Date, "dd/MMM/yyyy")
                    rsStkTrans.Fields("Part").Value = prt
                    rsStkTrans.Fields("Supp").Value = xQty - oldqty
                    rsStkTrans.Fields("Price").Value = Val(rsProduct.Fields("AveCost").Value & "")
                    rsStkTrans.Fields("Nett").Value = Val(rsProduct.Fields("AveCost").Value & "") * Val(rsStkTrans.Fields("Supp").Value & "")
                    rsStkTrans.Fields("InStkQty").Value = rsProduct.Fields("InStkQty").Value
                    rsStkTrans.Fields("WHQty").Value = xWHQty
                    rsStkTrans.Fields("FromArea").Value = csgnArea
                    rsStkTrans.Fields("EnteredFrom").Value = "PDA"
                    rsStkTrans.Fields("BatchNo").Value = Val(oInfo.Fields("RecBatchNo").Value & "")

                    If UpdateRec(rsStkTrans) = False Then Throw New Exception("Locking Error-Update" & rsStkTrans.Name)
                End If
            End If

            oDBEngine.CommitTrans(0)
            rsProduct.Close()
            prodcsgn2.Close()
            prodlcn.Close()
            oInfo.Close()
            oBusInfo.Close()
            rsVELVATIXInfo.Close()
            oDB.Close()
            rtn = "Success"

        Catch ex As Exception
            If ErrFound = -1 Then
                oDBEngine.Rollback()
            End If
            CloseQuietly(oDB)
            rtn = "!" & ex.Message

        End Try

        ' Callers tell the outcome by the text: "Success", or a leading "!" when the transaction
        ' was rolled back.
        Return rtn

    End Function

End Class
