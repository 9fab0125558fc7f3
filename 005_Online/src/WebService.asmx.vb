' Applies one incoming stock row (ps) to the DAO product tables, and reports failure as a string
' instead of raising it. Both functions find or create the Product row for the row's Part. When
' Info's CsgnYN flag is set, they also adjust per-area ProdCsgn rows and write the resulting
' totals back into ps. UpdateStocktake adds the row's Supp quantity to the store's own area.
' UpdateCSGN moves that quantity from the store's area to the warehouse area named by Info's
' CsgnWH. Product is held in edit or add mode across the consignment work and saved last.
Imports System.Web.Services
Imports System.Web.Services.Protocols

Partial Public Class Online
    Inherits System.Web.Services.WebService

#Region "Functions"
    ''' <summary>
    ''' Returns "Success", or "!" plus the error text, so callers must test the first character.
    ''' Null or non-numeric fields pass through Val(x &amp; ""), which turns them into 0.
    ''' </summary>
    Private Function UpdateStocktake(ByVal StoreCode As String, ByVal pbsdb As DAO.Database, ByVal ps As DAO.Recordset) As String

        Dim rsProdCsgn As DAO.Recordset
        Dim storeLocation As String = ""
        Dim csgnYN As Boolean
        Dim rsInfo As DAO.Recordset = Nothing
        Dim rsProduct As DAO.Recordset = Nothing
        Dim prodGrph As DAO.Recordset = Nothing

        Try
            ' Info is read from its first record only. It supplies the consignment flag, the
            ' warehouse area and the LastModified stamp.
            rsInfo = pbsdb.OpenRecordset("Info")

            rsProduct = pbsdb.OpenRecordset("Product")
            rsProduct.Index = "Part" 'Product
            prodGrph = pbsdb.OpenRecordset("ProdGrph")
            prodGrph.Index = "Part"

            Dim whQty As Double
            If rsInfo.Fields("CsgnYN").Value = True Then ' csgn yes
                csgnYN = True
                storeLocation = Trim(rsInfo.Fields("CsgnWH").Value & "")

            Else
                csgnYN = False
                storeLocation = ""
            End If

            ' The trimmed part is the search key for both Product and ProdCsgn. A part with
            ' surrounding spaces still matches its stored row.
            Dim part As String = Trim(ps.Fields("Part").Value & "")

            rsProduct.Seek("=", part)
            If rsProduct.NoMatch = False Then
                If EditRec(rsProduct) = False Then Throw New Exception("Error-Edit " & rsProduct.Name & "-" & errorMessage)
            Else
                ' A new Product row gets the part, the store code and group "PX". The description
                ' is set only when the incoming Desc is non-blank, and it is cut to the Descr
                ' field's size so the assignment fits.
                If AddNewRec(rsProduct) = False Then Throw New Exception("Error-AddNew " & rsProduct.Name & "-" & errorMessage)
                rsProduct.Fields("Part").Value = Trim(ps.Fields("Part").Value & "")
                If Trim(ps.Fields("Desc").Value & "") > "" Then rsProduct.Fields("Descr").Value = Left(Trim(ps.Fields("Desc").Value & ""), rsProduct.Fields("Descr").Size)
                rsProduct.Fields("CodeField").Value = StoreCode
                rsProduct.Fields("GrpCode").Value = "PX"
            End If

            ' Without consignment, only the Product record is touched. Its quantities and the ps
            ' row stay unchanged, and only LastModified is stamped.
            If csgnYN = True Then
                rsProdCsgn = pbsdb.OpenRecordset("ProdCsgn")
                rsProdCsgn.Index = "Part"
                ' The ProdCsgn "Part" index is keyed on part plus area. The store code picks this
                ' store's row, which is created when missing.
                rsProdCsgn.Seek("=", part, StoreCode)
                If rsProdCsgn.NoMatch = False Then
                    If EditRec(rsProdCsgn) = False Then Throw New Exception("Error-Edit " & rsProdCsgn.Name & "-" & errorMessage)
                Else
                    If AddNewRec(rsProdCsgn) = False Then Throw New Exception("Error-AddNew " & rsProdCsgn.Name & "-" & errorMessage)
                    rsProdCsgn.Fields("Part").Value = part
                    rsProdCsgn.Fields("Area").Value = StoreCode
                End If
                ' Quantities are derived in order, with each line reading the value just written.
                ' For example, InStkQty 10 with Supp 5, CustOrdQty 3 and AveCost 2 gives InStkQty
                ' 15, LocalQty 12, LocalVal 24 and InStkVal 30.
                rsProdCsgn.Fields("InStkQty").Value = Val(rsProdCsgn.Fields("InStkQty").Value & "") + Val(ps.Fields("Supp").Value & "")
                rsProdCsgn.Fields("LocalQty").Value = Val(rsProdCsgn.Fields("InStkQty").Value & "") - Val(rsProdCsgn.Fields("CustOrdQty").Value & "")
                rsProdCsgn.Fields("LocalVal").Value = Val(rsProdCsgn.Fields("LocalQty").Value & "") * Val(rsProdCsgn.Fields("AveCost").Value & "")
                rsProdCsgn.Fields("InStkVal").Value = Val(rsProdCsgn.Fields("InStkQty").Value & "") * Val(rsProdCsgn.Fields("AveCost").Value & "")
                If UpdateRec(rsProdCsgn) = False Then Throw New Exception("Error-Update " & rsProdCsgn.Name & "-" & errorMessage)
                ' After the store row is saved, the warehouse area's row is looked up to read its
                ' stock. If storeLocation equals the store code, this is the row just updated. If
                ' no row exists, the warehouse quantity counts as 0.
                rsProdCsgn.Seek("=", part, storeLocation)
                If rsProdCsgn.NoMatch = False Then ' if exist
                    whQty = Val(rsProdCsgn.Fields("InstkQty").Value & "")
                Else
                    whQty = 0
                End If
                ' Product's LocalQty comes from the warehouse quantity, not from the total.
                ' Warehouse 20 with CustOrdQty 4 gives 16.
                rsProduct.Fields("LocalQty").Value = whQty - Val(rsProduct.Fields("CustOrdQty").Value & "")
                ' InStkQty comes from addCsgn for this part, and both values below are derived
                ' from it and AveCost.
                rsProduct.Fields("InStkQty").Value = addCsgn(part, pbsdb)
                rsProduct.Fields("LocalVal").Value = Val(rsProduct.Fields("LocalQty").Value & "") * Val(rsProduct.Fields("AveCost").Value & "")
                rsProduct.Fields("InStkVal").Value = Val(rsProduct.Fields("InStkQty").Value & "") * Val(rsProduct.Fields("AveCost").Value & "")
                ' These values are written into the caller's row, but ps is never updated here.
                ' Saving it stays with the caller.
                ps.Fields("InStkQty").Value = Val(rsProduct.Fields("InStkQty").Value & "")
                ps.Fields("WHQty").Value = whQty
                rsProdCsgn.Close()
            End If

            ' The stamp is Info's VelvatixDate, not the current clock time.
            rsProduct.Fields("LastModified").Value = rsInfo.Fields("VelvatixDate").Value
            If UpdateRec(rsProduct) = False Then Throw New Exception("Error-Update " & rsProduct.Name & "-" & errorMessage)

            rsInfo.Close()
            rsProduct.Close()
            prodGrph.Close()

            Return "Success"

        Catch ex As Exception
            ' Any recordset opened before the failure is closed here. A Product edit that was
            ' begun but not updated is dropped along with its recordset.
            CloseQuietly(rsProdCsgn)
            CloseQuietly(rsInfo)
            CloseQuietly(rsProduct)
            CloseQuietly(prodGrph)
            Return "!" & ex.Message
        End Try


    End Function

    ''' <summary>
    ''' Returns "Success" or "!" plus the error text, like UpdateStocktake. The difference is that
    ''' Supp is transferred from the store's area to the warehouse area instead of being added.
    ''' </summary>
    Private Function UpdateCSGN(ByVal StoreCode As String, ByVal pbsdb As DAO.Database, ByVal ps As DAO.Recordset) As String

        Dim rsProdCsgn As DAO.Recordset
        Dim storeLocation As String = ""
        Dim csgnYN As Boolean
        Dim rsInfo As DAO.Recordset = Nothing
        Dim rsProduct As DAO.Recordset = Nothing
        Dim prodGrph As DAO.Recordset = Nothing

        Try
            rsInfo = pbsdb.OpenRecordset("Info")

            rsProduct = pbsdb.OpenRecordset("Product")
            rsProduct.Index = "Part" 'Product
            prodGrph = pbsdb.OpenRecordset("ProdGrph")
            prodGrph.Index = "Part"

            Dim whQty As Double
            If rsInfo.Fields("CsgnYN").Value = True Then ' csgn yes
                csgnYN = True
                storeLocation = Trim(rsInfo.Fields("CsgnWH").Value & "")

            Else
                csgnYN = False
                storeLocation = ""
            End If

            Dim part As String = Trim(ps.Fields("Part").Value & "")

            rsProduct.Seek("=", part)
            If rsProduct.NoMatch = False Then
                If EditRec(rsProduct) = False Then Throw New Exception("Error-Edit " & rsProduct.Name & "-" & errorMessage)
            Else
                If AddNewRec(rsProduct) = False Then Throw New Exception("Error-AddNew " & rsProduct.Name & "-" & errorMessage)
                rsProduct.Fields("Part").Value = Trim(ps.Fields("Part").Value & "")
                If Trim(ps.Fields("Desc").Value & "") > "" Then rsProduct.Fields("Descr").Value = Left(Trim(ps.Fields("Desc").Value & ""), rsProduct.Fields("Descr").Size)
                rsProduct.Fields("CodeField").Value = StoreCode
                rsProduct.Fields("GrpCode").Value = "PX"
            End If

            If csgnYN = True Then
                rsProdCsgn = pbsdb.OpenRecordset("ProdCsgn")
                rsProdCsgn.Index = "Part"
                ' The store's own area row is found or created, and Supp is taken out of it.
                rsProdCsgn.Seek("=", part, StoreCode)
                If rsProdCsgn.NoMatch = False Then
                    If EditRec(rsProdCsgn) = False Then Throw New Exception("Error-Edit " & rsProdCsgn.Name & "-" & errorMessage)
                Else
                    If AddNewRec(rsProdCsgn) = False Then Throw New Exception("Error-AddNew " & rsProdCsgn.Name & "-" & errorMessage)
                    rsProdCsgn.Fields("Part").Value = part
                    rsProdCsgn.Fields("Area").Value = StoreCode
                End If
                ' This is a subtraction, so the store area can go negative. For example, InStkQty
                ' 3 minus Supp 5 gives -2, and the LocalQty and values follow from that.
                rsProdCsgn.Fields("InStkQty").Value = Val(rsProdCsgn.Fields("InStkQty").Value & "") - Val(ps.Fields("Supp").Value & "")
                rsProdCsgn.Fields("LocalQty").Value = Val(rsProdCsgn.Fields("InStkQty").Value & "") - Val(rsProdCsgn.Fields("CustOrdQty").Value & "")
                rsProdCsgn.Fields("LocalVal").Value = Val(rsProdCsgn.Fields("LocalQty").Value & "") * Val(rsProdCsgn.Fields("AveCost").Value & "")
                rsProdCsgn.Fields("InStkVal").Value = Val(rsProdCsgn.Fields("InStkQty").Value & "") * Val(rsProdCsgn.Fields("AveCost").Value & "")
                If UpdateRec(rsProdCsgn) = False Then Throw New Exception("Error-Update " & rsProdCsgn.Name & "-" & errorMessage)
                ' The warehouse row is found or created under the area from CsgnWH, and the same
                ' Supp is added to it. If CsgnWH equals the store code, the subtraction and
                ' addition cancel out.
                rsProdCsgn.Seek("=", part, storeLocation)
                If rsProdCsgn.NoMatch = False Then ' if wh exist
                    If EditRec(rsProdCsgn) = False Then Throw New Exception("Error-Edit " & rsProdCsgn.Name & "-" & errorMessage)
                Else
                    If AddNewRec(rsProdCsgn) = False Then Throw New Exception("Error-AddNew " & rsProdCsgn.Name & "-" & errorMessage)
                    rsProdCsgn.Fields("Part").Value = part
                    rsProdCsgn.Fields("Area").Value = storeLocation
                End If
                ' For example, warehouse InStkQty 20 plus Supp 4 gives 24. LocalQty, LocalVal and
                ' InStkVal are then derived from that in the same order as for the store row.
                rsProdCsgn.Fields("InStkQty").Value = Val(rsProdCsgn.Fields("InStkQty").Value & "") + Val(ps.Fields("Supp").Value & "")
                rsProdCsgn.Fields("LocalQty").Value = Val(rsProdCsgn.Fields("InStkQty").Value & "") - Val(rsProdCsgn.Fields("CustOrdQty").Value & "")
                rsProdCsgn.Fields("LocalVal").Value = Val(rsProdCsgn.Fields("LocalQty").Value & "") * Val(rsProdCsgn.Fields("AveCost").Value & "")
                rsProdCsgn.Fields("InStkVal").Value = Val(rsProdCsgn.Fields("InStkQty").Value & "") * Val(rsProdCsgn.Fields("AveCost").Value & "")
                If UpdateRec(rsProdCsgn) = False Then Throw New Exception("Error-Update " & rsProdCsgn.Name & "-" & errorMessage)
                ' The warehouse row is sought again after its update to read the saved InStkQty as
                ' whQty. That value feeds Product.LocalQty and ps.WHQty.
                rsProdCsgn.Seek("=", part, storeLocation)
                If rsProdCsgn.NoMatch = False Then ' if exist
                    whQty = Val(rsProdCsgn.Fields("InstkQty").Value & "")
                Else
                    whQty = 0
                End If
                rsProduct.Fields("LocalQty").Value = whQty - Val(rsProduct.Fields("CustOrdQty").Value & "")
                rsProduct.Fields("InStkQty").Value = addCsgn(part, pbsdb)
                rsProduct.Fields("LocalVal").Value = Val(rsProduct.Fields("LocalQty").Value & "") * Val(rsProduct.Fields("AveCost").Value & "")
                rsProduct.Fields("InStkVal").Value = Val(rsProduct.Fields("InStkQty").Value & "") * Val(rsProduct.Fields("AveCost").Value & "")
                ps.Fields("InStkQty").Value = Val(rsProduct.Fields("InStkQty").Value & "")
                ps.Fields("WHQty").Value = whQty
                rsProdCsgn.Close()
            End If

            ' This stamp is taken from Info, as in UpdateStocktake. The Product update here also
            ' commits the edit or add begun before the consignment changes.
            rsProduct.Fields("LastModified").Value = rsInfo.Fields("VelvatixDate").Value
            If UpdateRec(rsProduct) = False Then Throw New Exception("Error-Update " & rsProduct.Name & "-" & errorMessage)

            rsInfo.Close()
            rsProduct.Close()
            prodGrph.Close()

            Return "Success"

        Catch ex As Exception
            ' Cleanup matches UpdateStocktake. An exception from any earlier step, including a
            ' failed EditRec, AddNewRec or UpdateRec, comes back as "!" plus its message.
            CloseQuietly(rsProdCsgn)
            CloseQuietly(rsInfo)
            CloseQuietly(rsProduct)
            CloseQuietly(prodGrph)
            Return "!" & ex.Message
        End Try


    End Function
#End Region
End Class
