Imports System.Web.Services
Imports System.IO

Partial Public Class Online
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Applies a batch of stocktake counts, sent as escaped XML, to the Product, ProdCsgn and
    ''' Stktrans tables of an Access database within one DAO transaction. Each row with a positive
    ''' UID finds its product and copies the row's other columns onto it. It then puts the counted
    ''' quantity either on the ProdCsgn row for WHArea or on the product itself, recomputes
    ''' quantities and values, and adds a Stktrans record holding the change. AddCount chooses
    ''' whether the count replaces the stored quantity or is added to it. The result is "Success", a
    ''' no-match message, or the message of the first exception after rollback.
    ''' </summary>
    <WebMethod()> Function UpdatePDAStocktake(xmlp As String, DBLocation As String, WHArea As String, AddCount As Boolean) As String
        Dim sysdb As DAO.Database
        Dim dsRef As DataSet = New DataSet
        Dim ws As DAO.DBEngine = New DAO.DBEngine()
        Dim Ind As Int32 = 0
        Dim ProdRS As DAO.Recordset,
            ProdcsgnBin As DAO.Recordset,
            StktransRS As DAO.Recordset,
            WHQty As Single
        Dim VELVATIXInfoRS As DAO.Recordset
        Dim ProdcsgnRS As DAO.Recordset
        Dim InfoRS As DAO.Recordset
        Dim OrigPrice, WHInstkQty As Single
        Dim Row As System.Data.DataRow
        Dim fLen As Integer

        Dim SQL As String

        Dim Field As String
        Dim i As Integer

        Dim outStr As String

        ' The caller sends ^, { and } in place of &, < and >, and these are swapped back before
        ' parsing, so any literal ^, { or } in the data also turns into markup.
        xmlp = xmlp.Replace("^", "&")
        xmlp = xmlp.Replace("{", "<")
        xmlp = xmlp.Replace("}", ">")

        Try
            Dim k As Integer

            ' A location with no backslash is treated as dotted: strReplaceAll is applied with "."
            ' and "\", and a name with no dot first gets a leading backslash.
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
                DBLocation = strReplaceAll(DBLocation, ".", "\")
            End If

            If DBLocation = "" Then DBLocation = "c:\pbsvb"
            sysdb = ws.OpenDatabase(DBLocation & "\" & "VELVATIX.Mdb", False, False, ";pwd=" & dbPwd)
            ProdRS = sysdb.OpenRecordset("Product")
            ' Seek needs an index to be set first: Product is sought by UID, and ProdCsgn by Part
            ' plus area.
            ProdRS.Index = "UID"
            ProdcsgnBin = sysdb.OpenRecordset("ProdCsgn")
            ProdcsgnBin.Index = "Part"
            StktransRS = sysdb.OpenRecordset("Stktrans")
            ' InfoRS and VELVATIXInfoRS are never positioned, so their settings come from the
            ' record each opens on.
            InfoRS = sysdb.OpenRecordset("Info")
            VELVATIXInfoRS = sysdb.OpenRecordset("VelvatixInfo")
            ' This second cursor on ProdCsgn is only handed to calcLocalQty, and ProdcsgnBin is
            ' the one edited below.
            ProdcsgnRS = sysdb.OpenRecordset("ProdCsgn")
            ProdcsgnRS.Index = "Part"
            StktransRS.Index = "UID"

            ws.BeginTrans()
            ' Ind is set only after BeginTrans, so the Catch rolls back only when a transaction is
            ' open.
            Ind = -1

            Dim ds As New DataSet
            Dim tb As New DataTable
            Dim we As New StringReader(xmlp)
            ds.ReadXml(we, XmlReadMode.InferSchema)
            ' Columns are inferred from the XML as text, hence the Val calls below, and Item
            ' throws if a row lacks a referenced column such as UID or Location.
            tb = ds.Tables(0)

            For k = 0 To tb.Rows.Count - 1
                ' A UID that is missing, non-numeric or not positive makes Val return 0 or less,
                ' and that row is skipped silently.
                If Val(tb.Rows(k).Item("UID")) > 0 Then
                    ProdRS.Seek("=", tb.Rows(k).Item("UID"))
                    If Not ProdRS.NoMatch Then
                        If EditRec(ProdRS) = False Then Throw New Exception("Error-Edit " & ProdRS.Name & "-" & errorMessage)
                    Else
                        ' An unknown UID undoes every row already applied in this batch and jumps
                        ' past the Try with a message.
                        ws.Rollback()
                        sysdb.Close()
                        outStr = "Error - No Matching UID - " & tb.Rows(k).Item("UID")
                        GoTo procesend
                    End If
                    ' Price1 is kept before the columns overwrite it, for the price-change test
                    ' further down.
                    OrigPrice = Val(ProdRS.Fields("Price1").Value & "")
                    For i = 0 To tb.Columns.Count - 1
                        ' Every other column is written to the product field of the same name, so
                        ' an unknown column name throws and rolls back the batch.
                        If UCase(tb.Columns(i).ColumnName) <> "UID" And UCase(tb.Columns(i).ColumnName) <> "PART" And UCase(tb.Columns(i).ColumnName) <> "INSTKQTY" Then
                            Field = tb.Columns(i).ColumnName
                            ' Location is left alone when CsgnYN is set and WHArea differs from
                            ' CsgnWH, ignoring case and surrounding spaces.
                            If LCase(Field) = "location" And Trim(WHArea) > "" And InfoRS.Fields("CsgnYN").Value = True And Not (LCase(Trim(WHArea)) = LCase(Trim(InfoRS.Fields("CsgnWH").Value & ""))) Then
                                'Do nothing
                            ElseIf Not IsDBNull(tb.Rows(k)(i)) Then
                                ' Field types below dbDate take Val, so "12abc" stores 12, and
                                ' other types take trimmed text, where values not above "." are
                                ' stored as a single space.
                                If ProdRS.Fields(Field).Type < DAO.DataTypeEnum.dbDate Then
                                    ProdRS.fields(Field).Value = Val(tb.Rows(k)(i))
                                Else
                                    If Trim(tb.Rows(k)(i)) > "." Then
                                        ProdRS.fields(Field).Value = Trim(tb.Rows(k)(i))
                                    Else
                                        ProdRS.fields(Field).Value = " "
                                    End If
                                End If
                            End If
                        End If
                    Next
                    WHInstkQty = 0
                    ' With an area, the count goes to the ProdCsgn row for this part and area,
                    ' which is created if missing, and WHInstkQty keeps that row's prior quantity
                    ' (0 when new).
                    If WHArea > "" Then
                        ProdcsgnBin.Seek("=", ProdRS.fields("Part"), WHArea)
                        If Not ProdcsgnBin.NoMatch Then
                            EditRec(ProdcsgnBin)
                            WHInstkQty = Val(ProdcsgnBin.Fields("InStkQty").Value & "")
                        Else
                            AddNewRec(ProdcsgnBin)
                            ProdcsgnBin.Fields("Part").Value = ProdRS.Fields("Part").Value
                            ProdcsgnBin.Fields("Area").Value = WHArea
                        End If
                        If AddCount = False Then
                            ProdcsgnBin.Fields("InStkQty").Value = Val(tb.Rows(k).Item("InStkQty"))
                        Else
                            ' With a stored 5 and a counted 3, AddCount gives 8; otherwise the
                            ' stored value becomes 3.
                            ProdcsgnBin.Fields("InStkQty").Value = Val(ProdcsgnBin.Fields("InStkQty").Value & "") + Val(tb.Rows(k).Item("InStkQty"))
                        End If
                        WHQty = Val(ProdcsgnBin.Fields("InStkQty").Value & "")
                        ProdcsgnBin.Fields("InStkVal").Value = Val(ProdcsgnBin.Fields("InStkQty").Value & "") * Val(ProdcsgnBin.Fields("AveCost").Value & "")
                        ' LocalQty subtracts the product's CustOrdQty; LocalVal uses the product's
                        ' AveCost, while InStkVal uses the ProdCsgn row's AveCost.
                        ProdcsgnBin.Fields("LocalQty").Value = Val(ProdcsgnBin.Fields("InStkQty").Value & "") - Val(ProdRS.Fields("CustOrdQty").Value & "")
                        ProdcsgnBin.Fields("LocalVal").Value = Val(ProdcsgnBin.Fields("LocalQty").Value & "") * Val(ProdRS.Fields("AveCost").Value & "")
                        If tb.Rows(k).Item("Location") > "." Then
                            ProdcsgnBin.Fields("Location").Value = tb.Rows(k).Item("Location")
                        Else
                            ProdcsgnBin.Fields("Location").Value = " "
                        End If
                        If UpdateRec(ProdcsgnBin) = False Then Throw New Exception("Error-Update " & ProdcsgnBin.Name & "-" & errorMessage)
                        ' The product's InStkQty is recomputed by addCsgn after the ProdCsgn row
                        ' is saved, rather than taken from the count.
                        ProdRS.fields("InStkQty").Value = addCsgn(ProdRS.fields("Part").Value, sysdb)
                    Else
                        ' Without an area, the product record holds the count directly.
                        WHInstkQty = Val(ProdRS.Fields("InStkQty").Value & "")
                        If AddCount = False Then
                            ProdRS.fields("InStkQty").Value = Val(tb.Rows(k).Item("InStkQty"))
                        Else
                            ProdRS.fields("InStkQty").Value = Val(ProdRS.fields("InStkQty").Value & "") + Val(tb.Rows(k).Item("InStkQty"))
                        End If
                        WHQty = Val(ProdRS.Fields("InStkQty").Value & "")
                    End If

                    ProdRS.Fields("LocalQty").Value = calcLocalQty(ProdRS.fields("Part").Value, ProdRS, InfoRS, ProdcsgnRS) - Val(ProdRS.Fields("CustOrdQty").Value & "")
                    ProdRS.Fields("InStkVal").Value = Val(ProdRS.Fields("InStkQty").Value & "") * Val(ProdRS.Fields("AveCost").Value & "")
                    ProdRS.Fields("LocalVal").Value = Val(ProdRS.Fields("LocalQty").Value & "") * Val(ProdRS.Fields("AveCost").Value & "")
                    ProdRS.Fields("STUpdated").Value = InfoRS.Fields("VelvatixDate").Value
                    ProdRS.Fields("LastModified").Value = InfoRS.Fields("VelvatixDate").Value
                    ' PriceUpdated is stamped only when Price1 moved by more than 0.03, so 10.00
                    ' to 10.05 stamps it and 10.00 to 10.02 does not.
                    If Math.Abs(OrigPrice - Val(ProdRS.Fields("Price1").Value & "")) > 0.03 Then ProdRS.Fields("PriceUpdated").Value = InfoRS.Fields("VelvatixDate").Value
                    AddNewRec(StktransRS)
                    ' ID takes the last 8 characters of the UID the newly added record already
                    ' holds.
                    StktransRS.fields("ID").Value = "ST" & Right(Trim(StktransRS.fields("UID").Value & ""), 8)
                    StktransRS.Fields("Part").Value = ProdRS.Fields("Part").Value & ""
                    If Trim(ProdRS.Fields("Descr").Value & "") > "" Then StktransRS.fields("Desc").Value = Left(ProdRS.Fields("Descr").Value & "", StktransRS.fields("Desc").Size)
                    StktransRS.Fields("Reference").Value = "STOCKTAKE"
                    If VELVATIXInfoRS.Fields("GLSalesYN").Value = True Then
                        StktransRS.fields("Reference").Value = "STOCKTAKE+"
                        StktransRS.fields("GLStatus").Value = "VELVATIX"
                    End If
                    ' Supp is the quantity change: a prior 5 counted to 8 gives 3, and Nett is
                    ' then 3 times the product's AveCost.
                    StktransRS.Fields("Supp").Value = WHQty - WHInstkQty
                    StktransRS.Fields("Price").Value = Val(ProdRS.Fields("AveCost").Value & "")
                    StktransRS.Fields("Nett").Value = (WHQty - WHInstkQty) * Val(ProdRS.Fields("AveCost").Value & "")
                    StktransRS.Fields("TrnType").Value = "ST"
                    If Trim(WHArea) > "" Then StktransRS.Fields("FromArea").Value = Left(WHArea, 10)
                    StktransRS.Fields("DueDate").Value = InfoRS.Fields("VelvatixDate").Value
                    StktransRS.Fields("RefNote").Value = "PDA"
                    StktransRS.Fields("BatchNo").Value = InfoRS.Fields("RecBatchNo").Value
                    StktransRS.Fields("Instkqty").Value = Val(ProdRS.Fields("Instkqty").Value & "")
                    StktransRS.Fields("WHQty").Value = WHQty
                    StktransRS.Fields("EnteredFrom").Value = "PDA"

                    'Add to database
                    If UpdateRec(StktransRS) = False Then Throw New Exception("Error-Update " & StktransRS.Name & "-" & errorMessage)
                    If UpdateRec(ProdRS) = False Then Throw New Exception("Error-Update " & ProdRS.Name & "-" & errorMessage)
                End If
            Next

            ' The commit comes only after every row, so a failure on any row discards the whole
            ' batch.
            ws.CommitTrans()
            ProdRS.Close()
            ProdcsgnBin.Close()
            ProdcsgnRS.Close()
            StktransRS.Close()
            InfoRS.Close()
            VELVATIXInfoRS.Close()
            sysdb.Close()
            outStr = "Success"
        Catch ex As Exception
            ' A failure while opening the database or recordsets happens before BeginTrans, so no
            ' rollback is attempted then.
            If Ind = -1 Then ws.Rollback()
            If sysdb IsNot Nothing Then sysdb.Close()
            outStr = ex.Message
        End Try

' The no-match path jumps here with outStr already set.
procesend:
        Return (outStr)

    End Function

End Class
