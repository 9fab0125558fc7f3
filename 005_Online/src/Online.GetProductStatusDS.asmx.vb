Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.Mail
Imports System.Math
Partial Public Class Online
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Prices and checks stock for each row of the first table in a caller-supplied DataSet for one
    ''' customer, using VELVATIX.Mdb. Each row is matched in Product by its Barcode column, falling
    ''' back to its Part column, and its Part, Description, RefPrice, Price, Disc, InStkQty and
    ''' Available columns are overwritten in place. The price follows the same chain as the
    ''' string-based method: CalcPrice and SpecPrice with the customer's CustPrce rows, then rebate,
    ''' then markup. The shared CustomerDisc field carries the discount text out of those helpers.
    ''' The same DataSet object is returned, and failures are reported by setting DataSetName to a
    ''' value starting with "!".
    ''' </summary>
    <WebMethod()> _
    Public Function GetProductStatusDS(ByVal ds As System.Data.DataSet, ByVal WHArea As String, ByVal CustCode As String, ByVal DBLocation As String) As System.Data.DataSet
        Dim PartCode, BarCode As String
        Dim custPriceCount, Ord As Integer
        Dim bFound As Boolean
        Dim szGrpCode As String

        Dim dbPbo, dbVelvatix As DAO.Database
        Dim rsCustomer, rsProduct, rsProdCsgn, rsCustPrce, rsVELVATIXInfo, rsInfo As DAO.Recordset
        Dim lPrice As Double
        Dim szWHCenter, sqlCriteria As String
        Dim bMixed As Boolean

        Try
            ' A new DAO engine is created for each call, and both databases are opened from it
            ' read-only and non-exclusive.
            Dim TheApp As New DAO.DBEngine
            szWHCenter = ""

            ' "./x/y" is resolved against the application base directory, a bare "a.b" becomes
            ' "a\b", a bare "a" becomes "\a", and an empty location falls back to the default
            ' folder.
            If Left(DBLocation, 2) = "./" Then
                DBLocation = System.AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If

            If DBLocation > " " And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
                DBLocation = DBLocation.Replace(".", "\")
            End If

            If DBLocation = "" Then DBLocation = "c:\pbsvb"

            dbVelvatix = TheApp.OpenDatabase(DBLocation & "\VELVATIX.Mdb", False, True, ";pwd=" & dbPwd)
            dbPbo = TheApp.OpenDatabase(DBLocation & "\PBO.Mdb", False, True, ";pwd=" & dbPwd)

            'Get Info Details
            rsInfo = dbVelvatix.OpenRecordset("Select * From Info")
            rsVELVATIXInfo = dbVelvatix.OpenRecordset("Select * From VELVATIXInfo")
            ' Single quotes in the customer code are doubled so they stay inside the SQL literal.
            rsCustomer = dbVelvatix.OpenRecordset("Select * from Customer where Custcode = '" & Replace(CustCode, "'", "''") & "'")

            ' Product is opened as a table so Seek can be used. Its index is switched between
            ' Barcode and Part per row, so each lookup sets the index it needs first.
            rsProduct = dbVelvatix.OpenRecordset("Product")
            rsProduct.Index = "BarCode"
            rsProdCsgn = dbVelvatix.OpenRecordset("ProdCsgn")
            rsProdCsgn.Index = "Part"
            '******* Check Csgn Warehouse
            szWHCenter = Trim(rsInfo.Fields("CsgnWH").Value & "")
            ' WHArea only replaces the configured consignment warehouse when it is longer than one
            ' character after trimming.
            If Len(Trim(WHArea)) > 1 Then szWHCenter = WHArea
            ' CsgnYN is converted to a Boolean here and decides whether per-warehouse stock from
            ' ProdCsgn is used.
            bMixed = Trim(rsInfo.Fields("CsgnYN").Value)
            '*******

            'Check if cutomer exists
            If rsCustomer.RecordCount = 0 Then
                rsInfo.Close()
                rsCustomer.Close()
                rsProduct.Close()
                dbVelvatix.Close()
                dbPbo.Close()
                ' A missing customer is signalled by the fixed DataSetName "!CustomerNotFound",
                ' and the rows are returned unchanged.
                ds.DataSetName = "!CustomerNotFound"
                Return ds
            End If

            ' The sort direction puts the PriceAs customer's rows before the customer's own. A
            ' PriceAs code sorting after the customer code needs DESC; one sorting before needs
            ' ASC.
            Dim szOrder As String = "ASC"
            sqlCriteria = "SELECT * FROM CustPrce WHERE CustCode = '" & Replace(Trim(rsCustomer.Fields("Custcode").Value & ""), "'", "''") & "'"
            If Trim(rsCustomer.Fields("PriceAs").Value & "") > "" Then
                If Trim(rsCustomer.Fields("PriceAs").Value & "") > Trim(rsCustomer.Fields("Custcode").Value & "") Then
                    szOrder = "DESC"
                Else
                    szOrder = "ASC"
                End If
                sqlCriteria = sqlCriteria & " or CustCode = '" & Replace(rsCustomer.Fields("PriceAs").Value & "", "'", "''") & "'"
            End If
            sqlCriteria = sqlCriteria & " ORDER BY CustCode " & szOrder & " , [Group] ASC, QtyPrice ASC"

            rsCustPrce = dbVelvatix.OpenRecordset(sqlCriteria)

            'Number of records
            If Not rsCustPrce.EOF Then rsCustPrce.MoveLast()
            ' MoveLast makes RecordCount include every row. The count decides below whether each
            ' row gets its own narrowed price query.
            custPriceCount = rsCustPrce.RecordCount

            ' An empty first table skips the loop and returns the DataSet with only the recordsets
            ' closed.
            For iRow As Integer = 0 To ds.Tables(0).Rows.Count - 1

                'Find record using Barcode OR PartCode
                bFound = False
                ' The first table must have Barcode, Part and Ord columns. A missing column raises
                ' an exception that ends in the "!" DataSetName.
                BarCode = Trim(ds.Tables(0).Rows(iRow)("Barcode"))
                PartCode = Trim(ds.Tables(0).Rows(iRow)("Part"))
                Ord = Val(ds.Tables(0).Rows(iRow)("Ord"))

                'Barcode
                If BarCode > "" Then
                    rsProduct.Index = "Barcode"
                    ' If the barcode is not found, the part code is tried when it is not blank.
                    ' Example: barcode "5012345678900" missing but Part "ABC" present still
                    ' matches. With a blank part, the failed barcode Seek leaves the row not
                    ' found.
                    rsProduct.Seek("=", BarCode)
                    If rsProduct.NoMatch Then
                        If PartCode > "" Then
                            'PartCode
                            rsProduct.Index = "Part"
                            rsProduct.Seek("=", PartCode)
                        End If
                    End If
                    If Not rsProduct.NoMatch Then bFound = True
                Else
                    'PartCode only
                    If PartCode > "" Then
                        'PartCode
                        rsProduct.Index = "Part"
                        rsProduct.Seek("=", PartCode)
                        If Not rsProduct.NoMatch Then bFound = True
                    End If
                End If

                'Get info
                If Not bFound Then
                    'Not found
                    ds.Tables(0).Rows(iRow)("Description") = "Not Found"
                Else
                    'Found
                    ds.Tables(0).Rows(iRow)("Part") = fnPad(rsProduct.Fields("Part").Value & "")
                    ' fnPad is applied to the part and description before they are written back.
                    ' Values are stored as formatted strings.
                    ds.Tables(0).Rows(iRow)("Description") = fnPad(rsProduct.Fields("Descr").Value & "")
                    ds.Tables(0).Rows(iRow)("RefPrice") = Format(Val(rsProduct.Fields("Price1").Value & ""), "#####0.00")
                    ds.Tables(0).Rows(iRow)("Disc") = ""

                    'Find multi-level pricing
                    If custPriceCount > 20 Then
                        ' With more than 20 price rows, the broad recordset is closed and replaced
                        ' by rows for this product's part or group key only. The count is not
                        ' refreshed, so each later found row reopens its own narrowed set.
                        rsCustPrce.Close()
                        ' The key comes from the product's PriceLvl when Info enables price
                        ' levels, else from PrefSupp when pricing by supplier, else from GrpCode.
                        If rsInfo.Fields("PriceLvl").Value = True Then
                            'Price Level
                            szGrpCode = Trim(rsProduct.Fields("PriceLvl").Value & "")
                        Else
                            If rsVELVATIXInfo.Fields("PriceBySupplier").Value = True Then
                                'Price by supplier
                                szGrpCode = Trim(rsProduct.Fields("PrefSupp").Value & "")
                            Else
                                'Price by group
                                szGrpCode = Trim(rsProduct.Fields("GrpCode").Value & "")
                            End If
                        End If

                        szOrder = "ASC"
                        sqlCriteria = "SELECT * FROM CustPrce WHERE CustCode = '" & Replace(Trim(rsCustomer.Fields("Custcode").Value & ""), "'", "''") & "'"
                        sqlCriteria = sqlCriteria & " and ([Group]='" & Replace(szGrpCode, "'", "''") & "' or Part = '" & Replace(rsProduct.Fields("Part").Value & "", "'", "''") & "')"

                        If Trim(rsCustomer.Fields("PriceAs").Value & "") > "" Then
                            If Trim(rsCustomer.Fields("PriceAs").Value & "") > Trim(rsCustomer.Fields("Custcode").Value & "") Then
                                szOrder = "DESC"
                            Else
                                szOrder = "ASC"
                            End If
                            ' The added parentheses limit the PriceAs customer's rows to the same
                            ' group or part as the customer's own rows.
                            sqlCriteria = sqlCriteria & " or (CustCode = '" & Replace(rsCustomer.Fields("PriceAs").Value & "", "'", "''") & "'"
                            sqlCriteria = sqlCriteria & " and ([Group]='" & Replace(szGrpCode, "'", "''") & "' or Part = '" & Replace(rsProduct.Fields("Part").Value & "", "'", "''") & "'))"
                        End If

                        sqlCriteria = sqlCriteria & " ORDER BY CustCode " & szOrder & " , [Group] ASC, QtyPrice ASC"

                        rsCustPrce = dbVelvatix.OpenRecordset(sqlCriteria)
                    End If

                    ' Ord, the ordered quantity, is passed to SpecPrice.
                    Ord = Val(ds.Tables(0).Rows(iRow)("Ord"))

                    CRefPrice = Val(rsProduct.Fields("Price1").Value & "")
                    lPrice = Val(rsProduct.Fields("Price1").Value & "")
                    ' CRefPrice and CustomerDisc are class fields the helpers work with.
                    ' CustomerDisc is cleared so a discount from the previous row cannot carry
                    ' over into the Disc column.
                    CustomerDisc = ""
                    lPrice = CalcPrice(rsCustomer.Fields("PriceLvl").Value & "", lPrice, rsInfo, rsProduct, rsCustomer, rsVELVATIXInfo, rsCustPrce)
                    lPrice = SpecPrice(rsCustomer.Fields("PriceLvl").Value & "", lPrice, rsInfo, rsProduct, rsCustomer, rsVELVATIXInfo, rsCustPrce, Ord)
                    'Rebateable
                    If Val(rsCustomer.Fields("Rebate").Value & "") <> 0 And Trim(rsProduct.Fields("PriceLvl").Value & "") <> "N" Then
                        ' Example: Rebate 5 turns 20.00 into 19.00 before it is passed through
                        ' Rounding with 0.01. Products with PriceLvl "N" are excluded.
                        lPrice = lPrice * (100 - Val(rsCustomer.Fields("Rebate").Value & "")) / 100
                        lPrice = Rounding(lPrice, 0.01)
                    End If

                    'Markups
                    If Val(rsProduct.Fields("Markup").Value & "") <> 0 And (Trim(rsProduct.Fields("PriceLvl").Value & "") = "N" Or Trim(rsProduct.Fields("PriceLvl").Value & "") = "Y") Then
                        ' Markup applies only to PriceLvl "N" or "Y". Example: Markup 10 turns
                        ' 19.00 into 20.90.
                        lPrice = lPrice * (100 + Val(rsProduct.Fields("Markup").Value & "")) / 100
                        lPrice = Rounding(lPrice, 0.01)
                    End If
                    ds.Tables(0).Rows(iRow)("Price") = Format(lPrice, "#####0.00")
                    ds.Tables(0).Rows(iRow)("InStkQty") = Format(Val(rsProduct.Fields("InStkQty").Value & ""), "#####0")
                    ' Available is stock minus customer orders minus back orders, for example 50 -
                    ' 12 - 3 = 35.
                    ds.Tables(0).Rows(iRow)("Available") = Val(rsProduct.Fields("InStkQty").Value & "") - Val(rsProduct.Fields("CustOrdQty").Value & "") - Val(rsProduct.Fields("BkOrdQty").Value & "")
                    ds.Tables(0).Rows(iRow)("Disc") = CustomerDisc
                    'Check for warehouse (bin quantities if applicable)
                    If bMixed And szWHCenter > "" And UCase(szWHCenter) <> "ALL" Then
                        ' The Seek uses the part and warehouse as the two keys of ProdCsgn's Part
                        ' index. A missing row sets both stock and available to 0.
                        rsProdCsgn.Seek("=", rsProduct.Fields("Part").Value & "", szWHCenter)
                        If Not rsProdCsgn.NoMatch Then
                            ds.Tables(0).Rows(iRow)("InStkQty") = Val(rsProdCsgn.Fields("Instkqty").Value & "")
                            ds.Tables(0).Rows(iRow)("Available") = Val(rsProdCsgn.Fields("InStkQty").Value & "") - Val(rsProduct.Fields("CustOrdQty").Value & "") - Val(rsProduct.Fields("BkOrdQty").Value & "")
                        Else
                            ds.Tables(0).Rows(iRow)("InStkQty") = 0
                            ds.Tables(0).Rows(iRow)("Available") = 0
                        End If
                    End If

                End If
            Next iRow
            ' All recordsets and both databases are closed on success before the modified DataSet
            ' is returned.
            rsInfo.Close()
            rsVELVATIXInfo.Close()
            rsCustomer.Close()
            rsProduct.Close()
            rsCustPrce.Close()
            dbVelvatix.Close()
            dbPbo.Close()

            Return ds

        Catch ex As Exception
            ' The error message is cut to its first 49 characters after the "!" prefix, and the
            ' DataSet is still returned, possibly with some rows already rewritten.
            ds.DataSetName = "!" & Mid(ex.Message, 1, 49)
            Return ds
        End Try

    End Function

End Class
