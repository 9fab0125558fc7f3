Imports System.Web.Services
Imports System.Web.Services.Protocols

Partial Public Class Online
    Inherits System.Web.Services.WebService

#Region "Functions"
    ''' <summary>
    ''' Posts a stocktake line from ps. It adds the Supp quantity to this store's consignment row,
    ''' then recomputes the product's local and in-stock figures. Returns "Success" or the error
    ''' text prefixed with "!".
    ''' </summary>
    Private Function UpdateStocktake(ByVal StoreCode As String, ByVal pbsdb As DAO.Database, ByVal ps As DAO.Recordset) As String

        Dim ci As DAO.Recordset
        Dim storeLocation As String = ""
        Dim csgnYN As Boolean

        Try
            Dim PDF As DAO.Recordset
            PDF = pbsdb.OpenRecordset("Info")

            Dim PdRF As DAO.Recordset
            PdRF = pbsdb.OpenRecordset("Product")
            PdRF.Index = "Part" 'Product
            Dim prodGrph As DAO.Recordset
            prodGrph = pbsdb.OpenRecordset("ProdGrph")
            prodGrph.Index = "Part"

            Dim rsSTRec As Double
            ' Settings are read from the record Info opens on. No seek is made.
            If PDF.Fields("CsgnYN").Value = True Then ' csgn yes
                csgnYN = True
                storeLocation = Trim(PDF.Fields("CsgnWH").Value & "")

            Else
                csgnYN = False
                storeLocation = ""
            End If

            Dim part As String = Trim(ps.Fields("Part").Value & "")

            ' A part not yet in Product is created under this store's code in group PX.
            PdRF.Seek("=", part)
            If PdRF.NoMatch = False Then
                If EditRec(PdRF) = False Then Throw New Exception("Error-Edit " & PdRF.Name & "-" & errorMessage)
            Else
                If AddNewRec(PdRF) = False Then Throw New Exception("Error-AddNew " & PdRF.Name & "-" & errorMessage)
                PdRF.Fields("Part").Value = Trim(ps.Fields("Part").Value & "")
                ' Descr is set only when Desc is non-blank. It is cut to the column size so the
                ' assignment fits.
                If Trim(ps.Fields("Desc").Value & "") > "" Then PdRF.Fields("Descr").Value = Left(Trim(ps.Fields("Desc").Value & ""), PdRF.Fields("Descr").Size)
                PdRF.Fields("CodeField").Value = StoreCode
                PdRF.Fields("GrpCode").Value = "PX"
            End If

            ' With consignment off, only the product record is written, and ps is left unchanged.
            If csgnYN = True Then
                ci = pbsdb.OpenRecordset("ProdCsgn")
                ci.Index = "Part"
                ' ProdCsgn's Part index is keyed on part and area together.
                ci.Seek("=", part, StoreCode)
                If ci.NoMatch = False Then
                    If EditRec(ci) = False Then Throw New Exception("Error-Edit " & ci.Name & "-" & errorMessage)
                Else
                    If AddNewRec(ci) = False Then Throw New Exception("Error-AddNew " & ci.Name & "-" & errorMessage)
                    ci.Fields("Part").Value = part
                    ci.Fields("Area").Value = StoreCode
                End If
                ' Val on a value joined with "" turns a Null field into 0, so missing quantities
                ' and costs count as zero. Example: InStkQty 10 and Supp 5 give 15; CustOrdQty 3
                ' gives LocalQty 12; at AveCost 2.5, LocalVal is 30 and InStkVal 37.5.
                ci.Fields("InStkQty").Value = Val(ci.Fields("InStkQty").Value & "") + Val(ps.Fields("Supp").Value & "")
                ci.Fields("LocalQty").Value = Val(ci.Fields("InStkQty").Value & "") - Val(ci.Fields("CustOrdQty").Value & "")
                ' Values are worked out from the quantities just written, so these lines must stay
                ' after the quantity lines.
                ci.Fields("LocalVal").Value = Val(ci.Fields("LocalQty").Value & "") * Val(ci.Fields("AveCost").Value & "")
                ci.Fields("InStkVal").Value = Val(ci.Fields("InStkQty").Value & "") * Val(ci.Fields("AveCost").Value & "")
                If UpdateRec(ci) = False Then Throw New Exception("Error-Update " & ci.Name & "-" & errorMessage)
                ' The product's local quantity comes from the warehouse row, not the store row.
                ' With no warehouse row it counts as 0.
                ci.Seek("=", part, storeLocation)
                If ci.NoMatch = False Then ' if exist
                    rsSTRec = Val(ci.Fields("InstkQty").Value & "")
                Else
                    rsSTRec = 0
                End If
                PdRF.Fields("LocalQty").Value = rsSTRec - Val(PdRF.Fields("CustOrdQty").Value & "")
                ' Called only after the store's consignment row has been saved.
                PdRF.Fields("InStkQty").Value = addCsgn(part, pbsdb)
                PdRF.Fields("LocalVal").Value = Val(PdRF.Fields("LocalQty").Value & "") * Val(PdRF.Fields("AveCost").Value & "")
                PdRF.Fields("InStkVal").Value = Val(PdRF.Fields("InStkQty").Value & "") * Val(PdRF.Fields("AveCost").Value & "")
                ps.Fields("InStkQty").Value = Val(PdRF.Fields("InStkQty").Value & "")
                ps.Fields("WHQty").Value = rsSTRec
                ci.Close()
            End If

            ' The stamp is Info's VelvatixDate, not the current clock time.
            PdRF.Fields("LastModified").Value = PDF.Fields("VelvatixDate").Value
            If UpdateRec(PdRF) = False Then Throw New Exception("Error-Update " & PdRF.Name & "-" & errorMessage)

            PDF.Close()
            PdRF.Close()
            prodGrph.Close()

            Return "Success"

        Catch ex As Exception
            ' Failures are returned, not thrown. Callers must test the result for a leading "!".
            Return "!" & ex.Message
        End Try


    End Function

    ''' <summary>
    ''' Moves the Supp quantity of ps from this store's consignment row to the warehouse row,
    ''' creating either row if missing. The total over both rows stays the same: store 8 and
    ''' warehouse 20 with Supp 3 become 5 and 23.
    ''' </summary>
    Private Function UpdateCSGN(ByVal StoreCode As String, ByVal pbsdb As DAO.Database, ByVal ps As DAO.Recordset) As String

        Dim ci As DAO.Recordset
        Dim storeLocation As String = ""
        Dim csgnYN As Boolean

        Try
            Dim PDF As DAO.Recordset
            PDF = pbsdb.OpenRecordset("Info")

            Dim PdRF As DAO.Recordset
            PdRF = pbsdb.OpenRecordset("Product")
            PdRF.Index = "Part" 'Product
            Dim prodGrph As DAO.Recordset
            prodGrph = pbsdb.OpenRecordset("ProdGrph")
            prodGrph.Index = "Part"

            Dim rsSTRec As Double
            If PDF.Fields("CsgnYN").Value = True Then ' csgn yes
                csgnYN = True
                storeLocation = Trim(PDF.Fields("CsgnWH").Value & "")

            Else
                csgnYN = False
                storeLocation = ""
            End If

            Dim part As String = Trim(ps.Fields("Part").Value & "")

            PdRF.Seek("=", part)
            If PdRF.NoMatch = False Then
                If EditRec(PdRF) = False Then Throw New Exception("Error-Edit " & PdRF.Name & "-" & errorMessage)
            Else
                If AddNewRec(PdRF) = False Then Throw New Exception("Error-AddNew " & PdRF.Name & "-" & errorMessage)
                PdRF.Fields("Part").Value = Trim(ps.Fields("Part").Value & "")
                If Trim(ps.Fields("Desc").Value & "") > "" Then PdRF.Fields("Descr").Value = Left(Trim(ps.Fields("Desc").Value & ""), PdRF.Fields("Descr").Size)
                PdRF.Fields("CodeField").Value = StoreCode
                PdRF.Fields("GrpCode").Value = "PX"
            End If

            If csgnYN = True Then
                ci = pbsdb.OpenRecordset("ProdCsgn")
                ci.Index = "Part"
                ci.Seek("=", part, StoreCode)
                If ci.NoMatch = False Then
                    If EditRec(ci) = False Then Throw New Exception("Error-Edit " & ci.Name & "-" & errorMessage)
                Else
                    If AddNewRec(ci) = False Then Throw New Exception("Error-AddNew " & ci.Name & "-" & errorMessage)
                    ci.Fields("Part").Value = part
                    ci.Fields("Area").Value = StoreCode
                End If
                ci.Fields("InStkQty").Value = Val(ci.Fields("InStkQty").Value & "") - Val(ps.Fields("Supp").Value & "")
                ci.Fields("LocalQty").Value = Val(ci.Fields("InStkQty").Value & "") - Val(ci.Fields("CustOrdQty").Value & "")
                ci.Fields("LocalVal").Value = Val(ci.Fields("LocalQty").Value & "") * Val(ci.Fields("AveCost").Value & "")
                ci.Fields("InStkVal").Value = Val(ci.Fields("InStkQty").Value & "") * Val(ci.Fields("AveCost").Value & "")
                If UpdateRec(ci) = False Then Throw New Exception("Error-Update " & ci.Name & "-" & errorMessage)
                ci.Seek("=", part, storeLocation)
                If ci.NoMatch = False Then ' if wh exist
                    If EditRec(ci) = False Then Throw New Exception("Error-Edit " & ci.Name & "-" & errorMessage)
                Else
                    If AddNewRec(ci) = False Then Throw New Exception("Error-AddNew " & ci.Name & "-" & errorMessage)
                    ci.Fields("Part").Value = part
                    ci.Fields("Area").Value = storeLocation
                End If
                ci.Fields("InStkQty").Value = Val(ci.Fields("InStkQty").Value & "") + Val(ps.Fields("Supp").Value & "")
                ci.Fields("LocalQty").Value = Val(ci.Fields("InStkQty").Value & "") - Val(ci.Fields("CustOrdQty").Value & "")
                ci.Fields("LocalVal").Value = Val(ci.Fields("LocalQty").Value & "") * Val(ci.Fields("AveCost").Value & "")
                ci.Fields("InStkVal").Value = Val(ci.Fields("InStkQty").Value & "") * Val(ci.Fields("AveCost").Value & "")
                If UpdateRec(ci) = False Then Throw New Exception("Error-Update " & ci.Name & "-" & errorMessage)
                ' After a DAO Update the current record is not the row just added, so the
                ' warehouse row is sought again before its quantity is read.
                ci.Seek("=", part, storeLocation)
                If ci.NoMatch = False Then ' if exist
                    rsSTRec = Val(ci.Fields("InstkQty").Value & "")
                Else
                    rsSTRec = 0
                End If
                PdRF.Fields("LocalQty").Value = rsSTRec - Val(PdRF.Fields("CustOrdQty").Value & "")
                PdRF.Fields("InStkQty").Value = addCsgn(part, pbsdb)
                PdRF.Fields("LocalVal").Value = Val(PdRF.Fields("LocalQty").Value & "") * Val(PdRF.Fields("AveCost").Value & "")
                PdRF.Fields("InStkVal").Value = Val(PdRF.Fields("InStkQty").Value & "") * Val(PdRF.Fields("AveCost").Value & "")
                ps.Fields("InStkQty").Value = Val(PdRF.Fields("InStkQty").Value & "")
                ps.Fields("WHQty").Value = rsSTRec
                ci.Close()
            End If

            PdRF.Fields("LastModified").Value = PDF.Fields("VelvatixDate").Value
            If UpdateRec(PdRF) = False Then Throw New Exception("Error-Update " & PdRF.Name & "-" & errorMessage)

            PDF.Close()
            PdRF.Close()
            prodGrph.Close()

            Return "Success"

        Catch ex As Exception
            Return "!" & ex.Message
        End Try


    End Function
#End Region
End Class
