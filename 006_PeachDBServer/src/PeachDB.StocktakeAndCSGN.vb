' Applies one incoming stock line, held in the caller's recordset ps, to the DAO Product and
' ProdCsgn tables of a store database. Both functions find or create the Product row for the
' line's part. When the Info table enables consignment, they adjust ProdCsgn rows keyed by part
' and area, then recompute the product's local and total quantities from the warehouse row and
' from addCsgn. UpdateStocktake adds the line's Supp quantity to the store's own area, while
' UpdateCSGN moves that quantity from the store's area to the warehouse area. Both write the
' resulting totals back into ps and return "Success" or an error text starting with "!".
Imports System.Data.OleDb
Imports System.Data.DataRow
Imports DAO

Partial Public Class PeachDB

    ''' <summary>
    ''' Adds the Supp quantity of the current ps row to this store's consignment stock. ps must
    ''' already be in edit or add mode, because results are written into its InStkQty and WHQty
    ''' fields and DAO rejects field writes otherwise. Errors are caught here, so the caller only
    ''' sees "Success" or "!" followed by the message.
    ''' </summary>
    Private Function UpdateStocktake(ByVal StoreCode As String, ByVal pbsdb As Database, ByVal ps As Recordset) As String
        Dim qcsgn As Recordset
        Dim whcsgn As String = ""
        Dim csgn As Boolean
        Dim rsInfo As Recordset
        Dim whqty As Double
        Dim pgrec As Recordset
        Dim pdrec As Recordset
        Dim partcode As String
        Try
            rsInfo = pbsdb.OpenRecordset("Info")
            pdrec = pbsdb.OpenRecordset("Product")
            pdrec.Index = "Part"
            pgrec = pbsdb.OpenRecordset("ProdGrph")
            pgrec.Index = "Part"
            ' Info is read from its current first record, and CsgnWH gives the area code of the
            ' warehouse rows in ProdCsgn.
            If rsInfo.Fields("CsgnYN").Value = True Then
                csgn = True
                whcsgn = Trim(rsInfo.Fields("CsgnWH").Value & "")
            Else
                csgn = False
                whcsgn = ""
            End If
            ' Appending "" turns a Null field into an empty string, so Trim and Val never see
            ' Null. Val of an empty string is 0, so a missing quantity counts as zero throughout.
            partcode = Trim(ps.Fields("Part").Value & "")
            pdrec.Seek("=", partcode)
            If Not pdrec.NoMatch Then
                If EditRec(pdrec) = False Then Throw New Exception("Error-Edit " & pdrec.Name & "-" & errorMessage)
            Else
                ' A part not yet in Product is created here, with its description cut to the Descr
                ' field size so that a long text fits the column.
                If AddNewRec(pdrec) = False Then Throw New Exception("Error-AddNew " & pdrec.Name & "-" & errorMessage)
                pdrec.Fields("Part").Value = Trim(ps.Fields("Part").Value & "")
                If Trim(ps.Fields("Desc").Value & "") > "" Then pdrec.Fields("Descr").Value = Left(Trim(ps.Fields("Desc").Value & ""), pdrec.Fields("Descr").Size)
                pdrec.Fields("CodeField").Value = StoreCode
                pdrec.Fields("GrpCode").Value = "PX"
            End If
            If csgn = True Then
                qcsgn = pbsdb.OpenRecordset("ProdCsgn")
                qcsgn.Index = "Part"
                ' The Part index on ProdCsgn takes two key values, part then area, so this finds
                ' the row for this part in the store's own area.
                qcsgn.Seek("=", partcode, StoreCode)
                If Not qcsgn.NoMatch Then
                    If EditRec(qcsgn) = False Then Throw New Exception("Error-Edit " & qcsgn.Name & "-" & errorMessage)
                Else
                    If AddNewRec(qcsgn) = False Then Throw New Exception("Error-AddNew " & qcsgn.Name & "-" & errorMessage)
                    qcsgn.Fields("Part").Value = partcode
                    qcsgn.Fields("Area").Value = StoreCode
                End If
                ' Example: InStkQty 10, Supp 4, CustOrdQty 3 and AveCost 2.5 give InStkQty 14,
                ' LocalQty 11, LocalVal 27.5 and InStkVal 35. Each line reads the field written by
                ' the line before it, so the order of these lines matters.
                qcsgn.Fields("InStkQty").Value = Val(qcsgn.Fields("InStkQty").Value & "") + Val(ps.Fields("Supp").Value & "")
                qcsgn.Fields("LocalQty").Value = Val(qcsgn.Fields("InStkQty").Value & "") - Val(qcsgn.Fields("CustOrdQty").Value & "")
                qcsgn.Fields("LocalVal").Value = Val(qcsgn.Fields("LocalQty").Value & "") * Val(qcsgn.Fields("AveCost").Value & "")
                qcsgn.Fields("InStkVal").Value = Val(qcsgn.Fields("InStkQty").Value & "") * Val(qcsgn.Fields("AveCost").Value & "")
                ' The row must be saved before the next Seek, because moving off a record in DAO
                ' discards its pending edit.
                If UpdateRec(qcsgn) = False Then Throw New Exception("Error-Update " & qcsgn.Name & "-" & errorMessage)
                qcsgn.Seek("=", partcode, whcsgn)
                ' If the part has no warehouse row, the warehouse stock counts as zero.
                If Not qcsgn.NoMatch Then whqty = Val(qcsgn.Fields("InstkQty").Value & "") Else whqty = 0.0
                ' The product's local quantity comes from the warehouse row only, while its stock
                ' total comes from addCsgn.
                pdrec.Fields("LocalQty").Value = whqty - Val(pdrec.Fields("CustOrdQty").Value & "")
                pdrec.Fields("InStkQty").Value = addCsgn(partcode, pbsdb)
                pdrec.Fields("LocalVal").Value = Val(pdrec.Fields("LocalQty").Value & "") * Val(pdrec.Fields("AveCost").Value & "")
                pdrec.Fields("InStkVal").Value = Val(pdrec.Fields("InStkQty").Value & "") * Val(pdrec.Fields("AveCost").Value & "")
                ps.Fields("InStkQty").Value = Val(pdrec.Fields("InStkQty").Value & "")
                ps.Fields("WHQty").Value = whqty
                qcsgn.Close()
            End If
            ' LastModified takes the date stored in Info, not the clock. The product is saved
            ' whether or not consignment is enabled.
            pdrec.Fields("LastModified").Value = rsInfo.Fields("VelvatixDate").Value
            If UpdateRec(pdrec) = False Then Throw New Exception("Error-Update " & pdrec.Name & "-" & errorMessage)
            rsInfo.Close()
            pdrec.Close()
            pgrec.Close()
            UpdateStocktake = "Success"
        Catch ex As Exception
            ' On failure the pending edits are not saved, and the recordsets are closed through
            ' CloseQuietly, including qcsgn when it was never opened.
            UpdateStocktake = "!" & ex.Message
            CloseQuietly(qcsgn)
            CloseQuietly(pgrec)
            CloseQuietly(pdrec)
            CloseQuietly(rsInfo)
        End Try
    End Function

    ''' <summary>
    ''' Moves the Supp quantity of the current ps row from this store's consignment area to the
    ''' warehouse area, then refreshes the product totals the same way UpdateStocktake does. It has
    ''' the same ps requirement and the same result convention.
    ''' </summary>
    Private Function UpdateCSGN(ByVal StoreCode As String, ByVal pbsdb As Database, ByVal ps As Recordset) As String
        Dim qcsgn As Recordset
        Dim whcsgn As String = ""
        Dim csgn As Boolean
        Dim rsInfo As Recordset
        Dim whqty As Double
        Dim pgrec As Recordset
        Dim pdrec As Recordset
        Dim partcode As String
        Try

            rsInfo = pbsdb.OpenRecordset("Info")
            pdrec = pbsdb.OpenRecordset("Product")
            pdrec.Index = "Part"
            pgrec = pbsdb.OpenRecordset("ProdGrph")
            pgrec.Index = "Part"
            If rsInfo.Fields("CsgnYN").Value = True Then
                csgn = True
                whcsgn = Trim(rsInfo.Fields("CsgnWH").Value & "")
            Else
                csgn = False
                whcsgn = ""
            End If
            partcode = Trim(ps.Fields("Part").Value & "")
            pdrec.Seek("=", partcode)
            If Not pdrec.NoMatch Then
                If EditRec(pdrec) = False Then Throw New Exception("Error-Edit " & pdrec.Name & "-" & errorMessage)
            Else
                If AddNewRec(pdrec) = False Then Throw New Exception("Error-AddNew " & pdrec.Name & "-" & errorMessage)
                pdrec.Fields("Part").Value = Trim(ps.Fields("Part").Value & "")
                If Trim(ps.Fields("Desc").Value & "") > "" Then pdrec.Fields("Descr").Value = Left(Trim(ps.Fields("Desc").Value & ""), pdrec.Fields("Descr").Size)
                pdrec.Fields("CodeField").Value = StoreCode
                pdrec.Fields("GrpCode").Value = "PX"
            End If
            If csgn = True Then
                qcsgn = pbsdb.OpenRecordset("ProdCsgn")
                qcsgn.Index = "Part"
                qcsgn.Seek("=", partcode, StoreCode)
                If Not qcsgn.NoMatch Then
                    If EditRec(qcsgn) = False Then Throw New Exception("Error-Edit " & qcsgn.Name & "-" & errorMessage)
                Else
                    If AddNewRec(qcsgn) = False Then Throw New Exception("Error-AddNew " & qcsgn.Name & "-" & errorMessage)
                    qcsgn.Fields("Part").Value = partcode
                    qcsgn.Fields("Area").Value = StoreCode
                End If
                ' Store side of the transfer. Example: store 10, warehouse 50 and Supp 4 give
                ' store 6 and warehouse 54. A Supp larger than the store's stock leaves a negative
                ' InStkQty.
                qcsgn.Fields("InStkQty").Value = Val(qcsgn.Fields("InStkQty").Value & "") - Val(ps.Fields("Supp").Value & "")
                qcsgn.Fields("LocalQty").Value = Val(qcsgn.Fields("InStkQty").Value & "") - Val(qcsgn.Fields("CustOrdQty").Value & "")
                qcsgn.Fields("LocalVal").Value = Val(qcsgn.Fields("LocalQty").Value & "") * Val(qcsgn.Fields("AveCost").Value & "")
                qcsgn.Fields("InStkVal").Value = Val(qcsgn.Fields("InStkQty").Value & "") * Val(qcsgn.Fields("AveCost").Value & "")
                If UpdateRec(qcsgn) = False Then Throw New Exception("Error-Update " & qcsgn.Name & "-" & errorMessage)
                ' The warehouse row is found or created here. If CsgnWH equals StoreCode, both
                ' seeks reach the same row, so the subtraction and the addition cancel out.
                qcsgn.Seek("=", partcode, whcsgn)
                If Not qcsgn.NoMatch Then
                    If EditRec(qcsgn) = False Then Throw New Exception("Error-Edit " & qcsgn.Name & "-" & errorMessage)
                Else
                    If AddNewRec(qcsgn) = False Then Throw New Exception("Error-AddNew " & qcsgn.Name & "-" & errorMessage)
                    qcsgn.Fields("Part").Value = partcode
                    qcsgn.Fields("Area").Value = whcsgn
                End If
                qcsgn.Fields("InStkQty").Value = Val(qcsgn.Fields("InStkQty").Value & "") + Val(ps.Fields("Supp").Value & "")
                qcsgn.Fields("LocalQty").Value = Val(qcsgn.Fields("InStkQty").Value & "") - Val(qcsgn.Fields("CustOrdQty").Value & "")
                qcsgn.Fields("LocalVal").Value = Val(qcsgn.Fields("LocalQty").Value & "") * Val(qcsgn.Fields("AveCost").Value & "")
                qcsgn.Fields("InStkVal").Value = Val(qcsgn.Fields("InStkQty").Value & "") * Val(qcsgn.Fields("AveCost").Value & "")
                If UpdateRec(qcsgn) = False Then Throw New Exception("Error-Update " & qcsgn.Name & "-" & errorMessage)

                ' Seek again so that whqty is read from the saved warehouse row. After AddNew and
                ' Update, DAO leaves the cursor on the record that was current before the add.
                qcsgn.Seek("=", partcode, whcsgn)
                If Not qcsgn.NoMatch Then whqty = Val(qcsgn.Fields("InstkQty").Value & "") Else whqty = 0.0
                pdrec.Fields("LocalQty").Value = whqty - Val(pdrec.Fields("CustOrdQty").Value & "")
                pdrec.Fields("InStkQty").Value = addCsgn(partcode, pbsdb)
                pdrec.Fields("LocalVal").Value = Val(pdrec.Fields("LocalQty").Value & "") * Val(pdrec.Fields("AveCost").Value & "")
                pdrec.Fields("InStkVal").Value = Val(pdrec.Fields("InStkQty").Value & "") * Val(pdrec.Fields("AveCost").Value & "")
                ps.Fields("InStkQty").Value = Val(pdrec.Fields("InStkQty").Value & "")
                ps.Fields("WHQty").Value = whqty
                qcsgn.Close()
            End If
            pdrec.Fields("LastModified").Value = rsInfo.Fields("VelvatixDate").Value
            If UpdateRec(pdrec) = False Then Throw New Exception("Error-Update " & pdrec.Name & "-" & errorMessage)
            rsInfo.Close()
            pdrec.Close()
            pgrec.Close()
            UpdateCSGN = "Success"
        Catch ex As Exception
            UpdateCSGN = "!" & ex.Message
            CloseQuietly(qcsgn)
            CloseQuietly(pgrec)
            CloseQuietly(pdrec)
            CloseQuietly(rsInfo)
        End Try
    End Function

End Class
