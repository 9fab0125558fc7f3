Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Web
Imports Microsoft.VisualBasic
Imports System.Linq
Imports System.Math

Imports System.IO.Compression
Partial Public Class Online
    Inherits System.Web.Services.WebService

    <WebMethod()> _
      Public Function UpdateProdLcnDX(ByVal db As String, ByVal dx As String, ByVal prt As String, ByVal descr As String, ByVal barcode As String, ByVal lcn As String, ByVal area As String) As String
        Dim oDBEngine As DAO.DBEngine = New DAO.DBEngine
        Dim ErrFound As Integer = 0
        Dim oWSpace As DAO.Workspace
        Dim oDB As DAO.Database

        Dim tInfo As DAO.Recordset, oInfo As DAO.Recordset
        Dim iBusInfo As DAO.Recordset
        Dim oBusInfo As DAO.Recordset
        Dim prodcsgn2 As DAO.Recordset
        Dim tAreaCsgn As DAO.Recordset
        Dim iStkIntrans As DAO.Recordset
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

        dx = Replace(dx, "^", "&")

        oDB = oDBEngine.OpenDatabase(db, False, False, ";pwd=" & dbPwd)
        oInfo = oDB.OpenRecordset("Info")
        iBusInfo = oDB.OpenRecordset("VELVATIXInfo")
        oBusInfo = oDB.OpenRecordset("BusInfo")
        tInfo = oDB.OpenRecordset("Product")
        prodcsgn2 = oDB.OpenRecordset("ProdCsgn")

        iStkIntrans = oDB.OpenRecordset("Stktrans")

        prodlcn = oDB.OpenRecordset("ProdLcn")
        tInfo.Index = "Part"
        prodcsgn2.Index = "Part"
        prodlcn.Index = "Part"

        Try

            ErrFound = -1

            Dim VT As String = Chr(149), GS As String = Chr(151), RS As String = Chr(155)
            dx = Replace(dx, "~~", VT)
            dx = Replace(dx, "~_", GS)
            dx = Replace(dx, "~|", RS)
            Dim dxlines() As String = dx.Split(RS)
            Dim dxRecord() As String

            Dim upper As Integer = 0
            dxRecord = dxlines(0).Split(GS)
            upper = dxRecord.GetUpperBound(0)
            Dim dxField(upper) As String
            For ilpt = 0 To upper
                dxField(ilpt) = dxRecord(ilpt)
            Next

            Dim jlpt As Integer = dxlines.GetUpperBound(0)

            csgnArea = area
            partname = ""
            Dim xbal As Single = 0
            tInfo.Seek("=", prt)
            If tInfo.NoMatch = False Then
                EditRec(tInfo)
                If Trim(barcode) > "" Then tInfo.Fields("BarCode").Value = Trim(barcode)
                If Trim(lcn) > "" Then tInfo.Fields("Location").Value = Trim(lcn)
                If Trim(descr) > "" Then tInfo.Fields("Descr").Value = Trim(descr)
                UpdateRec(tInfo)
            Else
                Throw New Exception("Part Not Found :" & prt)
            End If

            Dim xQty As Single = 0, xval As Single = 0, xTlQty As Single = 0
            Dim xLcn As Single = 0

            For ilpt = 1 To jlpt
                dxRecord = dxlines(ilpt).Split(GS)
                If dxRecord.Length < 2 Then Exit For

                partname = prt
                dxlcn2 = Trim(dxRecord(1))
                dxstk2 = Val(dxRecord(2))
                dxLcn = Trim(dxRecord(3))
                dxQTY = Val(dxRecord(4))
                xQty = xQty + dxstk2
                xTlQty = xTlQty + dxQTY
                If dxlcn2 <> dxLcn And dxLcn > "" Then
                    prodlcn.Seek("=", partname, csgnArea, dxLcn)
                    If prodlcn.NoMatch = False Then DeleteRec(prodlcn)
                End If

                If dxlcn2 > "" Then
                    prodlcn.Seek("=", prt, csgnArea, dxlcn2)
                    If prodlcn.NoMatch And csgnArea = "" Then
                        prodlcn.Seek("=", prt, DBNull.Value, dxlcn2)
                    End If
                    If prodlcn.NoMatch Then
                        AddNewRec(prodlcn)
                        prodlcn.Fields("Part").Value = prt
                        prodlcn.Fields("CsgnArea").Value = csgnArea
                    Else
                        EditRec(prodlcn)
                    End If
                    prodlcn.Fields("Location").Value = dxlcn2
                    prodlcn.Fields("InstkQty").Value = dxstk2
                    If dxlcn2 <> dxLcn Or Val(dxQTY) <> Val(dxstk2) Then prodlcn.Fields("LastUpdated").Value = oInfo.Fields("VelvatixDate").Value
                    UpdateRec(prodlcn)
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
            If oBusInfo.Fields("SyncLocationQty").Value = True Then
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
                    tInfo.Seek("=", prt)
                    If tInfo.NoMatch = False Then
                        EditRec(tInfo)
                        tInfo.Fields("InStkQty").Value = addCsgn(prt, oDB)
                        tInfo.Fields("LocalQty").Value = Val(tInfo.Fields("InStkqty").Value & "") - Val(tInfo.Fields("CustOrdQty").Value & "") - Val(tInfo.Fields("JCOrdQty").Value & "")
                        tInfo.Fields("LocalVal").Value = Val(tInfo.Fields("LocalQty").Value & "") * Val(tInfo.Fields("AveCost").Value & "")
                        tInfo.Fields("InStkVal").Value = Val(tInfo.Fields("Instkqty").Value & "") * Val(tInfo.Fields("AveCost").Value & "")
                        tInfo.Fields("STUpdated").Value = oInfo.Fields("VelvatixDate").Value
                        tInfo.Fields("LastModified").Value = oInfo.Fields("VelvatixDate").Value
                        tInfo.Fields("BatchNo").Value = oInfo.Fields("RecBatchNo").Value

                        If UpdateRec(tInfo) = False Then Throw New Exception("Locking Error-UpdateRec" & tInfo.Name)
                    End If

                Else
                    tInfo.Seek("=", prt)
                    If tInfo.NoMatch = False Then
                        If (EditRec(tInfo) = False) Then Throw New Exception("Locking Error-Edit" & tInfo.Name)
                        tInfo.Fields("LocalQty").Value = xQty - Val(tInfo.Fields("CustOrdQty").Value & "") - Val(tInfo.Fields("JCOrdQty").Value & "")
                        oldqty = Val(tInfo.Fields("InStkQty").Value & "")
                        tInfo.Fields("InStkQty").Value = xQty
                        tInfo.Fields("LocalVal").Value = Val(tInfo.Fields("LocalQty").Value & "") * Val(tInfo.Fields("AveCost").Value & "")
                        tInfo.Fields("InStkVal").Value = Val(tInfo.Fields("InStkQty").Value & "") * Val(tInfo.Fields("AveCost").Value & "")
                        tInfo.Fields("LastModified").Value = oInfo.Fields("VelvatixDate").Value
                        tInfo.Fields("BatchNo").Value = oInfo.Fields("RecBatchNo").Value
                        If UpdateRec(tInfo) = False Then Throw New Exception("Locking Error-UpdateRec" & tInfo.Name)
                    End If
                End If

                If oldqty <> xQty Then
                    If AddNewRec(iStkIntrans) = False Then Throw New Exception("Locking Error-AddNew" & iStkIntrans.Name)
                    iStkIntrans.Fields("TrnType").Value = "ST"
                    iStkIntrans.Fields("ID").Value = "ST"
                    iStkIntrans.Fields("Reference").Value = "STOCKTAKE"
                    If iBusInfo.Fields("GLSalesYN").Value = True Then
                        iStkIntrans.Fields("Reference").Value = "STOCKTAKE+"
                        iStkIntrans.Fields("GLStatus").Value = "VELVATIX"
                    End If
                    iStkIntrans.Fields("Desc").Value = tInfo.Fields("Descr").Value & ""
                    iStkIntrans.Fields("DueDate").Value = Format(Now.Date, "dd/MMM/yyyy")
                    iStkIntrans.Fields("Part").Value = prt
                    iStkIntrans.Fields("Supp").Value = xQty - oldqty
                    iStkIntrans.Fields("Price").Value = Val(tInfo.Fields("AveCost").Value & "")
                    iStkIntrans.Fields("Nett").Value = Val(tInfo.Fields("AveCost").Value & "") * Val(iStkIntrans.Fields("Supp").Value & "")
                    iStkIntrans.Fields("InStkQty").Value = tInfo.Fields("InStkQty").Value
                    iStkIntrans.Fields("WHQty").Value = xWHQty
                    iStkIntrans.Fields("FromArea").Value = csgnArea
                    iStkIntrans.Fields("EnteredFrom").Value = "PDA"
                    iStkIntrans.Fields("BatchNo").Value = Val(oInfo.Fields("RecBatchNo").Value & "")

                    If UpdateRec(iStkIntrans) = False Then Throw New Exception("Locking Error-Update" & iStkIntrans.Name)
                End If
            End If

            tInfo.Close()
            prodcsgn2.Close()
            prodlcn.Close()
            oInfo.Close()
            oBusInfo.Close()
            iBusInfo.Close()
            oDB.Close()
            rtn = Trim("Success")

        Catch ex As Exception
            If ErrFound = -1 Then
            End If
            oDB.Close()
            rtn = "!" & ex.Message

        End Try

        Return rtn

    End Function

End Class
