Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Web
Imports System.Data.OleDb
Imports System.Data.SqlServerCe
Imports DAO

Partial Public Class CentralService
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Applies a batch of rows to the table named by dxTable. dx is split on "|" into rows and each
    ''' row on "_" into values; row 0 holds the field names and every later row holds one record.
    ''' All writes run inside one DAO transaction. Returns "Success" after commit, or "!" plus the
    ''' exception message after rollback.
    ''' </summary>
    <WebMethod()> Public Function UpdateDX(ByVal dx As String, ByVal dxTable As String, ByVal dxIndexName As String, ByVal dxIndexCount As Integer, ByVal StoreCode As String, ByVal DBLocation As String) As String

        Dim i As Integer
        Dim transcount As Integer

        Dim DaoVELVATIXEngine As New DBEngine

        transcount = 0

        Dim rsGlobal As Recordset
        Dim iDXCount As Integer
        Dim blnUpdDateLastExport As Boolean
        Dim blnByPassLocked As Boolean = False

        Dim velvatixDB As Database
        Dim lastExportDate As Object
        Dim pboDB As Database

        Dim velvatixData As Recordset
        Dim velvatixTransData As Recordset
        Dim pboData As Recordset

        Dim blnAddNew As Boolean
        Dim inCount As Integer
        Dim retstring As String
        Dim dxArr() As String
        Dim dxSubArr() As String
        Dim totdx As Integer
        Dim i2 As Integer
        Dim dxFieldArr() As String
        Dim totFieldNames As Integer
        Dim doUpdate As Boolean
        Dim strReturn As String
        Dim rsPartsRcpts As Recordset
        Dim strSQL As String
        Dim rsInvPmt As Recordset
        Dim strSqlInvPmt As String
        Dim lnewPackSlip As Long
        Dim lnewBatch As Long
        Dim lPackSlip As Long
        Dim lBatch As Long
        Dim ex As System.Exception
        Dim k As Integer

        ' A location without a backslash is treated as a dotted path: every dot becomes a
        ' backslash, and a name with no dot gets a leading backslash. Example: "pbs.store1"
        ' becomes "pbs\store1", and "store1" becomes "\store1".
        If DBLocation > "" And InStr(DBLocation, "\") = 0 Then

            If InStr(DBLocation, ".") = 0 Then

                DBLocation = "\" & DBLocation

            End If

            For k = 1 To Len(DBLocation)
                If Mid$(DBLocation, k, 1) = "." Then
                    Mid$(DBLocation, k, 1) = "\"
                End If
            Next k
        End If
        ' An empty location falls back to a fixed folder, so both databases below always get a
        ' full path.
        If DBLocation = "" Then
            DBLocation = "c:\pbsvb"
        End If

        'find ^ and put & in place and find ` and put < in place 
        For k = 1 To Len(dx)
            ' The replacement is done in place with Mid$, so the string length stays the same. It
            ' runs before the split, so the restored characters end up inside the field values.
            If Mid$(dx, k, 1) = "^" Then
                Mid$(dx, k, 1) = "&"
            End If

            If Mid$(dx, k, 1) = "`" Then
                Mid$(dx, k, 1) = "<"
            End If
        Next


        Try
            ' Both databases are opened through the same engine, so the engine-level BeginTrans
            ' below covers writes to either file.
            velvatixDB = DaoVELVATIXEngine.OpenDatabase(DBLocation & "\VELVATIX.Mdb", False, False, "")
            pboDB = DaoVELVATIXEngine.OpenDatabase(DBLocation & "\PBO.Mdb", False, False, "")

            'open recordsets
            velvatixData = velvatixDB.OpenRecordset("Info")
            ' The target is opened as a table-type recordset with a named index because Seek only
            ' works on an indexed table recordset.
            velvatixTransData = velvatixDB.OpenRecordset(dxTable)
            velvatixTransData.Index = dxIndexName

            DaoVELVATIXEngine.BeginTrans()
            ' A value of -1 records that the transaction has begun, so the Catch rolls back only
            ' when BeginTrans was actually reached.
            transcount = -1


            'get last export date
            velvatixData.MoveFirst()

            lastExportDate = Format(velvatixData.Fields("Pbsdate").Value, "dd/MM/yyyy")

            dxArr = dx.Split("|")
            totdx = 0
            ' Header names are copied into dxSubArr. Position 0 is never written to a field;
            ' positions 1 to totdx pair with data values by index. Example: header "n_ID_Line_Qty"
            ' gives totdx 3.
            dxFieldArr = dxArr(0).Split("_")
            totdx = dxFieldArr.GetUpperBound(0)
            ReDim dxSubArr(totdx)
            i2 = 0
            For i2 = 0 To totdx
                dxSubArr(i2) = dxFieldArr(i2)
            Next i2
            ' iDXCount is the upper bound, so a trailing "|" produces an empty last row, which the
            ' length check below stops on.
            iDXCount = dxArr.GetUpperBound(0)
            For i = 1 To iDXCount 'skip first entry = field names
                dxFieldArr = dxArr(i).Split("_")
                ' A row with fewer than two parts ends the whole batch, not just that row; rows
                ' already applied are still committed.
                If dxFieldArr.Length < 2 Then
                    Exit For
                End If

                ' Only the first data row decides this. If its first key starts with SO or CO, the
                ' target is reopened from PBO.Mdb, and blnByPassLocked stays set for every
                ' remaining row.
                If i = 1 Then
                    If Mid(dxFieldArr(1), 1, 2) = "SO" Or Mid(dxFieldArr(1), 1, 2) = "CO" Then
                        velvatixTransData = pboDB.OpenRecordset(dxTable)
                        velvatixTransData.Index = dxIndexName
                        blnByPassLocked = True
                    End If
                End If
                ' A row with an empty first key is skipped unless the header's first field name is
                ' UID.
                If dxFieldArr(1) > " " Or UCase(dxSubArr(1)) = "UID" Then
                    ' dxIndexCount sets how many leading row values are passed to Seek, and it
                    ' must match the key fields of dxIndexName. Any value other than 2 or 3 seeks
                    ' on one value.
                    If dxIndexCount = 3 Then
                        velvatixTransData.Seek("=", dxFieldArr(1), dxFieldArr(2), dxFieldArr(3))
                    Else
                        If dxIndexCount = 2 Then
                            velvatixTransData.Seek("=", dxFieldArr(1), dxFieldArr(2))
                        Else
                            velvatixTransData.Seek("=", dxFieldArr(1))
                        End If
                    End If

                    If Not velvatixTransData.NoMatch Then
                        blnAddNew = False
                    Else
                        blnAddNew = True
                    End If

                    ' For stktrans on the idline index, a row with an empty second key is looked
                    ' up again by ID alone, so an existing record with that ID is edited rather
                    ' than duplicated. The index is restored afterwards for the next row's Seek.
                    If blnAddNew And LCase(dxIndexName) = "idline" And dxFieldArr(2) = "" And LCase(dxTable) = "stktrans" Then
                        velvatixTransData.Index = "ID"
                        velvatixTransData.Seek("=", dxFieldArr(1))
                        If Not velvatixTransData.NoMatch Then
                            blnAddNew = False
                        Else
                            blnAddNew = True
                        End If
                        velvatixTransData.Index = dxIndexName
                    End If
                    ' In bypass mode every row becomes a new record, even when Seek found a match.
                    If blnByPassLocked Then
                        blnAddNew = True
                    End If

                    doUpdate = False
                    ' Existing rows in pbstrans, stktrans and invpmt are never overwritten; rows
                    ' in other tables are updated in place.
                    If blnAddNew Or Not (LCase(dxTable) = "pbstrans" Or LCase(dxTable) = "stktrans" Or LCase(dxTable) = "invpmt") Then
                        doUpdate = True
                    End If
                    ' Example: a customer row "x_C001_A" where C001 already exists leaves that
                    ' record untouched.
                    If (LCase(dxTable) = "product" Or LCase(dxTable) = "customer" Or LCase(dxTable) = "supplier") And Not blnAddNew And dxFieldArr(2) = "A" Then
                        doUpdate = False
                    End If
                    If doUpdate Then
                        ' Each updated row starts out marked to be saved. The receipt and payment
                        ' checks below can clear the flag, and then the UpdateRec further down
                        ' does not write this row.
                        blnUpdDateLastExport = True
                        'edit record
                        If Not blnAddNew Then
                            ' EditRec and AddNewRec retry briefly before giving up. A False result
                            ' throws, which rolls back every row in the batch.
                            If EditRec(velvatixTransData) = False Then Throw New Exception("Locking Error-Edit" & velvatixTransData.Name)
                        Else
                            If AddNewRec(velvatixTransData) = False Then Throw New Exception("Locking Error-AddNew" & velvatixTransData.Name)
                        End If

                        'fields
                        For i2 = 1 To totdx
                            ' UID columns are never written. Text is cut to the field's Size.
                            ' Empty values leave the field's current value, and a date column is
                            ' set only when IsDate accepts the value.
                            If UCase(dxSubArr(i2)) <> "UID" Then
                                If velvatixTransData.Fields(dxSubArr(i2)).Type = DAO.DataTypeEnum.dbText Then
                                    If dxFieldArr(i2) > "" Then
                                        velvatixTransData.Fields(dxSubArr(i2)).Value = Left(dxFieldArr(i2), velvatixTransData.Fields(dxSubArr(i2)).Size)
                                    End If
                                Else
                                    If velvatixTransData.Fields(dxSubArr(i2)).Type = DAO.DataTypeEnum.dbDate Then
                                        If IsDate(dxFieldArr(i2)) Then
                                            velvatixTransData.Fields(dxSubArr(i2)).Value = (dxFieldArr(i2))
                                        End If
                                    Else
                                        If dxFieldArr(i2) > "" Then
                                            velvatixTransData.Fields(dxSubArr(i2)).Value = dxFieldArr(i2)
                                        End If
                                    End If
                                End If
                            End If
                        Next

                        'pbstrans VELVATIX
                        If LCase(dxTable) = "pbstrans" Or LCase(dxTable) = "stktrans" Then
                            ' The stats helpers run after the fields are filled but before
                            ' UpdateRec, so they read the incoming values from the recordset's
                            ' edit buffer. Each helper must return exactly "Success", or the whole
                            ' batch rolls back.
                            If LCase(dxTable) = "pbstrans" And Trim(velvatixTransData.Fields("TrnType").Value & "") = "IE" Then 'Invoice.Edit
                                If Trim(velvatixTransData.Fields("Source").Value & "") = "STAT" Then 'Statistician/PBK-Job
                                    If UpdateCustomerStats(StoreCode, velvatixDB, velvatixTransData) <> "Success" Then
                                        Throw New Exception("Error in Customer Stats Update")
                                    End If
                                End If
                            End If

                            If LCase(dxTable) = "stktrans" And Trim(velvatixTransData.Fields("TrnType").Value & "") = "IE" Then 'Invoice.Edit
                                If Trim(velvatixTransData.Fields("Source").Value & "") = "STAT" Then 'Statistician/PBK-Job
                                    If Trim(velvatixTransData.Fields("PartsLabour").Value & "") = "P" And Trim(velvatixTransData.Fields("Part").Value & "") > "" Then
                                        If UpdateProductStats(StoreCode, velvatixDB, velvatixTransData) <> "Success" Then
                                            Throw New Exception("Error in Product Stats Update")
                                        End If
                                    End If
                                End If
                            End If
                        End If

                        If LCase(dxTable) = "pbstrans" Or LCase(dxTable) = "stktrans" Then
                            If LCase(dxTable) = "pbstrans" And Trim(velvatixTransData.Fields("TrnType").Value & "") = "CG" Then 'Credit.Goods
                                If Trim(velvatixTransData.Fields("Source").Value & "") = "STAT" Then 'Statistician/PBK-Job
                                End If
                            End If
                            ' Only parts lines ("P" with a non-blank Part) of stktrans CG rows
                            ' whose Source is STAT reach UpdateCSGN.
                            If LCase(dxTable) = "stktrans" And Trim(velvatixTransData.Fields("TrnType").Value & "") = "CG" Then 'Credit.Goods
                                If Trim(velvatixTransData.Fields("Source").Value & "") = "STAT" Then 'Statistician/PBK-Job
                                    If Trim(velvatixTransData.Fields("PartsLabour").Value & "") = "P" And Trim(velvatixTransData.Fields("Part").Value & "") > "" Then
                                        If UpdateCSGN(StoreCode, velvatixDB, velvatixTransData) <> "Success" Then 'Stock.Sale
                                            Throw New Exception("Error in UpdateCSGN")
                                        End If
                                    End If
                                End If
                            End If
                        End If

                        ' The first two characters of Reference choose the helper. The helper's
                        ' reply is judged by its first character: ":" leaves the row unsaved, "!"
                        ' aborts the batch, and anything else lets the row be saved.
                        If LCase(dxTable) = "invpmt" Then
                            If Mid(velvatixTransData.Fields("Reference").Value & "", 1, 2) = "CR" Then

                                strReturn = UpdateCustomerReceipts(StoreCode, velvatixDB, velvatixTransData)
                                If Mid(strReturn, 1, 1) = ":" Then
                                    blnUpdDateLastExport = False
                                End If

                                If Mid(strReturn, 1, 1) = "!" Then
                                    Throw New Exception("Error in Customer Receipts Update Applying Invoice " & velvatixTransData.Fields("InvNo").Value)
                                End If
                            End If

                            If Mid(velvatixTransData.Fields("Reference").Value & "", 1, 2) = "SP" Then

                                strReturn = UpdateSupplierPayments(StoreCode, velvatixDB, velvatixTransData)

                                If Mid(strReturn, 1, 1) = ":" Then
                                    blnUpdDateLastExport = False
                                End If

                                If Mid(strReturn, 1, 1) = "!" Then
                                    Throw New Exception("Error in Supplier Payments Update Applying Invoice " & velvatixTransData.Fields("InvNo").Value)
                                End If
                            End If
                        End If

                        ' A pbstrans row with a CR or SP ID is saved only if invpmt already holds
                        ' a matching row for the same batch and party. Quotes in the code are
                        ' doubled and Val turns an empty batch into 0. Example: BatchNo "12" with
                        ' CustCode "O'Neil" gives "Batch = 12 ... CustSupp='O''Neil'".
                        If LCase(dxTable) = "pbstrans" Then
                            If Mid(velvatixTransData.Fields("ID").Value & "", 1, 2) = "CR" Then
                                strSQL = ""
                                strSQL = "Select * from invpmt where Batch = " & Val(velvatixTransData.Fields("BatchNo").Value & "") & " and Reference Like 'CR*' and CustSupp='" & Replace(velvatixTransData.Fields("CustCode").Value & "", "'", "''") & "'"
                                rsPartsRcpts = velvatixDB.OpenRecordset(strSQL)
                                If rsPartsRcpts.RecordCount = 0 Then
                                    blnUpdDateLastExport = False
                                End If
                                rsPartsRcpts.Close()
                            End If

                            If Mid(velvatixTransData.Fields("ID").Value & "", 1, 2) = "SP" Then
                                strSqlInvPmt = ""
                                strSqlInvPmt = "Select * from invpmt where Batch = " & Val(velvatixTransData.Fields("BatchNo").Value & "") & " and Reference Like 'SP*' and CustSupp='" & Replace(velvatixTransData.Fields("SuppCode").Value & "", "'", "''") & "'"
                                rsInvPmt = velvatixDB.OpenRecordset(strSqlInvPmt)
                                If rsInvPmt.RecordCount = 0 Then
                                    blnUpdDateLastExport = False
                                End If
                                rsInvPmt.Close()
                            End If
                        End If

                        If LCase(dxTable) = "pbstrans" Or LCase(dxTable) = "stktrans" Then
                            'PBO
                            If LCase(dxTable) = "pbstrans" And Trim(velvatixTransData.Fields("TrnType").Value & "") = "GI" Then 'GRV
                                ' GI rows with Source STAT update supplier stats on pbstrans and
                                ' product stats on stktrans parts lines, following the same
                                ' "Success" rule as above.
                                If Trim(velvatixTransData.Fields("Source").Value & "") = "STAT" Then 'Statistician/PBK-Job
                                    If UpdateSupplierStats(StoreCode, velvatixDB, velvatixTransData) <> "Success" Then
                                        Throw New Exception("Error in Supplier Stats Update")
                                    End If
                                End If
                            End If

                            'PBO
                            If LCase(dxTable) = "stktrans" And Trim(velvatixTransData.Fields("TrnType").Value & "") = "GI" Then 'GRV
                                If Trim(velvatixTransData.Fields("Source").Value & "") = "STAT" Then 'Statistician/PBK-Job
                                    If Trim(velvatixTransData.Fields("PartsLabour").Value & "") = "P" And Trim(velvatixTransData.Fields("Part").Value & "") > "" Then
                                        If UpdateProductGIStats(StoreCode, velvatixDB, velvatixTransData) <> "Success" Then
                                            Throw New Exception("Error in ProductGI Stats Update")
                                        End If
                                    End If
                                End If
                            End If
                        End If

                        If LCase(dxTable) = "stktrans" Then
                            If Trim(velvatixTransData.Fields("TrnType").Value & "") = "ST" Then
                                ' The stocktake update runs only when Info's CsgnYN flag is set
                                ' and the line is a part.
                                If velvatixData.Fields("CsgnYN").Value = True Then
                                    If Trim(velvatixTransData.Fields("PartsLabour").Value & "") = "P" And Trim(velvatixTransData.Fields("Part").Value & "") > "" Then
                                        If UpdateStocktake(StoreCode, velvatixDB, velvatixTransData) <> "Success" Then
                                            Throw New Exception("Error in Stocktake Update")
                                        End If
                                    End If
                                End If
                            End If
                        End If

                        ' Source is overwritten with StoreCode only after the STAT tests above
                        ' have run, so those tests see the incoming Source. For CO rows, ONLINE
                        ' then replaces it again below.
                        If LCase(dxTable) = "pbstrans" Or LCase(dxTable) = "stktrans" Then
                            velvatixTransData.Fields("Source").Value = StoreCode
                            If LCase(dxTable) = "pbstrans" Then
                                velvatixTransData.Fields("Area").Value = StoreCode
                            End If
                        End If

                        If LCase(dxTable) = "pbstrans" Or LCase(dxTable) = "stktrans" Then
                            ' Both Info counters are incremented in a single Edit/Update and
                            ' stamped on the transaction row. Because the Info update sits inside
                            ' the same transaction, a rollback reverts it too. Example: PackSlipNo
                            ' "40" and RecBatchNo "7" give Info 41 and 8, and the transaction gets
                            ' PackSlip 41, ID "CO41" and BatchNo 8.
                            If LCase(dxTable) = "pbstrans" And Trim(velvatixTransData.Fields("TrnType").Value & "") = "CO" Then 'Credit.Order
                                velvatixTransData.Fields("Status").Value = "F"
                                If EditRec(velvatixData) = False Then Throw New Exception("Locking Error-Edit" & velvatixData.Name)
                                lnewBatch = Val(velvatixData.Fields("PackSlipNo").Value & "") + 1
                                lnewPackSlip = Val(velvatixData.Fields("RecBatchNo").Value & "") + 1
                                velvatixData.Fields("PackSlipNo").Value = Trim(Str(lnewBatch))
                                velvatixData.Fields("RecBatchNo").Value = Trim(Str(lnewPackSlip))
                                If UpdateRec(velvatixData) = False Then Throw New Exception("Locking Error-Update" & velvatixData.Name)
                                velvatixTransData.Fields("PackSlip").Value = Trim(lnewBatch)
                                velvatixTransData.Fields("ID").Value = "CO" & Trim(lnewBatch)
                                velvatixTransData.Fields("BatchNo").Value = Trim(lnewPackSlip)
                                velvatixTransData.Fields("Source").Value = "ONLINE"

                            End If

                            ' stktrans CO lines take the counters as they currently stand, without
                            ' incrementing them, so they carry the numbers last assigned by a
                            ' pbstrans CO row. Supp receives the numeric value of Ord.
                            If LCase(dxTable) = "stktrans" And Trim(velvatixTransData.Fields("TrnType").Value & "") = "CO" Then 'Credit.Order
                                lPackSlip = Val(velvatixData.Fields("PackSlipNo").Value & "")
                                lBatch = Val(velvatixData.Fields("RecBatchNo").Value & "")
                                velvatixTransData.Fields("PackSlip").Value = Trim(lPackSlip)
                                velvatixTransData.Fields("ID").Value = "CO" & Trim(lPackSlip)
                                velvatixTransData.Fields("Supp").Value = Val(velvatixTransData.Fields("Ord").Value & "")
                                velvatixTransData.Fields("BatchNo").Value = Trim(lBatch)
                                velvatixTransData.Fields("Source").Value = "ONLINE"

                            End If
                        End If

                        ' This is the only point where the target row is written; an unsaved row's
                        ' changes are not kept by this method.
                        If blnUpdDateLastExport = True Then
                            If UpdateRec(velvatixTransData) = False Then Throw New Exception("Locking Error-Update" & velvatixTransData.Name)
                        End If

                        If LCase(dxTable) = "stktrans" Then
                            If velvatixData.Fields("AutoKit").Value = True And velvatixData.Fields("CsgnYN").Value = True Then
                                ' After an Update, DAO leaves the cursor where it was before the
                                ' edit, so the record is sought again by three key values. The row
                                ' therefore needs at least four "_" parts here.
                                velvatixTransData.Seek("=", dxFieldArr(1), dxFieldArr(2), dxFieldArr(3))
                                If Not velvatixTransData.NoMatch Then
                                    If Trim(velvatixTransData.Fields("TrnType").Value & "") = "IE" Then
                                        If UpdateProductKits(StoreCode, velvatixDB, velvatixTransData) <> "Success" Then
                                            Throw New Exception("Error in Product Kits Update")
                                        End If
                                    End If
                                End If
                            End If
                        End If

                    End If
                End If
            Next i

            ' The commit happens only after every row has been handled, and the recordsets and
            ' databases are closed after it.
            DaoVELVATIXEngine.CommitTrans()
            velvatixData.Close()
            velvatixTransData.Close()
            pboDB.Close()
            velvatixDB.Close()

            retstring = "Success"

        Catch ex
            ' Each object is closed only if it was created, so a failure while opening the
            ' databases still reaches the error return.
            If transcount = -1 Then
                DaoVELVATIXEngine.Rollback()
            End If

            If velvatixData IsNot Nothing Then velvatixData.Close()
            If velvatixTransData IsNot Nothing Then velvatixTransData.Close()
            If pboDB IsNot Nothing Then pboDB.Close()
            If velvatixDB IsNot Nothing Then velvatixDB.Close()

            ' The "!" prefix is how callers tell a failure apart from "Success".
            retstring = "!" & ex.Message
        End Try
        Return retstring
    End Function
End Class
