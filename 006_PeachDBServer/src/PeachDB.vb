Imports DAO

Partial Public Class PeachDB
    Private CustomerDisc As String
    Private CRefPrice As Double
    Private errorMessage As String = ""
    Private CustomerEmail As String = ""
    Private dbOpen As Boolean = False

    Public Sub New()

    End Sub
    ''' <summary>
    ''' Fills in each row of ds.Tables(0) in place and returns the same DataSet, adding product
    ''' description, reference price, customer price, discount text and stock figures. Rows are
    ''' matched to products by Barcode first and then by Part. Failures are reported through
    ''' DataSetName, which is set to a value beginning with "!", rather than by throwing. The table
    ''' must already have the Barcode, Part, Ord, Description, RefPrice, Disc, Price, InStkQty and
    ''' Available columns.
    ''' </summary>
    Public Function GetProductStatusDS(ByVal ds As DataSet, ByVal WHArea As String, ByVal CustCode As String, ByVal DBLocation As String) As DataSet
        ' Declared outside the Try so that the Catch can close whichever database was opened
        ' before the failure.
        Dim velvatix As Database = Nothing, pbo As Database = Nothing
        Try
            Dim dbo As DBEngine = New DBEngineClass()
            Dim velvatixRs As Recordset
            Dim velvatixInfoRs As Recordset
            Dim custRs As Recordset
            Dim prodRs As Recordset
            Dim stockRs As Recordset
            Dim priceRs As Recordset
            Dim WareHousing As String
            Dim CustWS As Boolean
            Dim orderBy As String
            Dim CustPriceSQL As String
            Dim priceGroup As String
            Dim retailPrice As Double
            Dim barcode As String
            Dim part As String
            Dim i As Integer
            Dim x As Integer
            Dim wsFind As Boolean
            Dim custOrd As Integer
            Dim notFound As String

            WareHousing = ""

            ' A path starting with "./" is resolved against the application base directory, so
            ' "./data/shop" becomes BaseDirectory & "data\shop".
            If Strings.Left(DBLocation, 2) = "./" Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory & Strings.Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            ' A non-blank value without backslashes is read as a dotted path. "shop" becomes
            ' "\shop" and "c.shop" becomes "c\shop". An empty value falls through to the default
            ' folder below.
            If DBLocation > " " And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then
                    DBLocation = "\" & DBLocation
                End If
                DBLocation = DBLocation.Replace(".", "\")
            End If
            If DBLocation = "" Then
                DBLocation = "c:\pbsvb"
            End If


            ' The third argument opens both databases read-only. Both are always closed together
            ' on every exit path.
            velvatix = dbo.OpenDatabase(DBLocation & "\VELVATIX.Mdb", , True, "")
            pbo = dbo.OpenDatabase(DBLocation & "\PBO.Mdb", , True, "")

            velvatixInfoRs = velvatix.OpenRecordset("Select * From Info")
            velvatixRs = velvatix.OpenRecordset("Select * From VELVATIXInfo")
            custRs = velvatix.OpenRecordset("Select * from Customer where Custcode = '" & Replace(CustCode, "'", "''") & "'")
            ' Product and ProdCsgn are opened by table name so that Index and Seek can be used on
            ' them. Each Seek needs an index to be set first.
            prodRs = velvatix.OpenRecordset("Product")
            prodRs.Index = "BarCode"
            stockRs = velvatix.OpenRecordset("ProdCsgn")
            stockRs.Index = "Part"

            ' Appending "" turns a Null field into an empty string before Trim. The default
            ' warehouse from Info is replaced only when WHArea has more than one non-blank
            ' character.
            WareHousing = Trim(velvatixInfoRs.Fields("CsgnWH").Value & "")

            If Len(Trim(WHArea)) > 1 Then
                WareHousing = WHArea
            End If
            CustWS = Trim(velvatixInfoRs.Fields("CsgnYN").Value)

            ' When no customer matches, the rows are left untouched and only DataSetName signals
            ' the failure.
            If custRs.RecordCount = 0 Then
                velvatixInfoRs.Close()
                custRs.Close()
                prodRs.Close()
                velvatix.Close()
                pbo.Close()
                ds.DataSetName = "!CustomerNotFound"
                Return ds
            End If


            ' The sort direction places the PriceAs customer's price rows before the customer's
            ' own. For example, with customer "B1" and PriceAs "A1", ASC puts A1 first, and with
            ' PriceAs "C1", DESC puts C1 first. Within each customer, rows are ordered by Group
            ' and then QtyPrice.
            orderBy = "ASC"
            CustPriceSQL = "SELECT * FROM CustPrce " & _
                "WHERE CustCode = '" & Trim(custRs.Fields("Custcode").Value & "") & "'"
            If Trim(custRs.Fields("PriceAs").Value & "") > "" Then
                If Trim(custRs.Fields("PriceAs").Value & "") > Trim(custRs.Fields("Custcode").Value & "") Then
                    orderBy = "DESC"
                Else
                    orderBy = "ASC"
                End If
                CustPriceSQL &= " or CustCode = '" & custRs.Fields("PriceAs").Value & "'"
            End If
            CustPriceSQL &= " " & _
                "ORDER BY CustCode " & orderBy & " , " & _
                    "[Group] ASC, " & _
                    "QtyPrice ASC"


            priceRs = velvatix.OpenRecordset(CustPriceSQL)
            ' The recordset is moved to its last record before RecordCount is read, so that x
            ' holds the full number of price rows. It is then moved back to the first record for
            ' the pricing calls.
            If Not priceRs.EOF Then priceRs.MoveLast()
            x = priceRs.RecordCount
            If Not priceRs.EOF Then priceRs.MoveFirst()
            For i = 0 To ds.Tables(0).Rows.Count - 1
                wsFind = False
                barcode = Trim(ds.Tables(0).Rows(i).Item("Barcode"))
                part = Trim(ds.Tables(0).Rows(i).Item("Part"))
                custOrd = Val(ds.Tables(0).Rows(i).Item("Ord"))
                ' The index is switched before every Seek. wsFind depends only on the last Seek,
                ' so when the barcode misses and Part is empty, the row stays unmatched.
                If barcode > "" Then
                    prodRs.Index = "Barcode"
                    prodRs.Seek("=", barcode)
                    If prodRs.NoMatch = True Then
                        If part > "" Then
                            prodRs.Index = "Part"
                            prodRs.Seek("=", part)
                        End If
                    End If
                    If prodRs.NoMatch = False Then wsFind = True
                Else
                    If part > "" Then
                        prodRs.Index = "Part"
                        prodRs.Seek("=", part)
                        If prodRs.NoMatch = False Then wsFind = True
                    End If
                End If

                If wsFind = False Then
                    ds.Tables(0).Rows(i).Item("Description") = "Not Found"
                Else
                    ' Part is overwritten from the product record, so a row matched by barcode
                    ' also gets its part code filled in.
                    ds.Tables(0).Rows(i).Item("Part") = fnPad(prodRs.Fields("Part").Value & "")
                    ds.Tables(0).Rows(i).Item("Description") = fnPad(prodRs.Fields("Descr").Value & "")
                    ds.Tables(0).Rows(i).Item("RefPrice") = Format(Val(prodRs.Fields("Price1").Value & ""), "#####0.00")
                    ds.Tables(0).Rows(i).Item("Disc") = ""
                    ' When the customer has more than 20 price rows, the recordset is reopened for
                    ' each matched row. The new query is narrowed to rows for this product's part
                    ' or group, with the same ordering rule as before. The group comes from
                    ' PriceLvl, PrefSupp or GrpCode depending on the Info and VELVATIXInfo flags.
                    ' x is never recounted, so every later row takes this path as well.
                    If x > 20 Then
                        priceRs.Close()
                        If velvatixInfoRs.Fields("PriceLvl").Value = True Then
                            priceGroup = Trim(prodRs.Fields("PriceLvl").Value & "")
                        Else
                            If velvatixRs.Fields("PriceBySupplier").Value = True Then
                                priceGroup = Trim(prodRs.Fields("PrefSupp").Value & "")
                            Else
                                priceGroup = Trim(prodRs.Fields("GrpCode").Value & "")
                            End If
                        End If
                        orderBy = "ASC"
                        CustPriceSQL = "SELECT * FROM CustPrce " & _
                            "WHERE CustCode = '" & Trim(custRs.Fields("Custcode").Value & "") & "'"
                        CustPriceSQL &= " and ([Group]='" & Replace(priceGroup, "'", "''") & "' or " & _
                             "Part = '" & Replace(prodRs.Fields("Part").Value & "", "'", "''") & "')"
                        If Trim(custRs.Fields("PriceAs").Value & "") > "" Then
                            If Trim(custRs.Fields("PriceAs").Value & "") > Trim(custRs.Fields("Custcode").Value & "") Then
                                orderBy = "DESC"
                            Else
                                orderBy = "ASC"
                            End If
                            CustPriceSQL &= " or (CustCode = '" & custRs.Fields("PriceAs").Value & "'" & _
                                " and ([Group]='" & Replace(priceGroup, "'", "''") & "' or Part = '" & Replace(prodRs.Fields("Part").Value & "", "'", "''") & "'))"
                        End If
                        CustPriceSQL &= " " & _
                            "ORDER BY CustCode " & orderBy & " , " & _
                                "[Group] ASC, " & _
                                "QtyPrice ASC"
                        priceRs = velvatix.OpenRecordset(CustPriceSQL)
                    End If

                    custOrd = Val(ds.Tables(0).Rows(i).Item("Ord"))
                    ' Price1 is the starting price. CalcPrice and then SpecPrice each receive the
                    ' previous result along with the same open recordsets. Whatever CustomerDisc
                    ' holds after these calls is what gets written to Disc.
                    CRefPrice = Val(prodRs.Fields("Price1").Value & "") : retailPrice = Val(prodRs.Fields("Price1").Value & "")
                    CustomerDisc = ""
                    retailPrice = CalcPrice(custRs.Fields("PriceLvl").Value & "", retailPrice, velvatixInfoRs, prodRs, custRs, velvatixRs, priceRs)
                    retailPrice = SpecPrice(custRs.Fields("PriceLvl").Value & "", retailPrice, velvatixInfoRs, prodRs, custRs, velvatixRs, priceRs, custOrd)
                    ' Rebate is a percentage taken off the price. For example, 50.00 with a Rebate
                    ' of 10 gives 50 * 90 / 100 = 45, which Rounding then adjusts to a step of
                    ' 0.01.
                    If Val(custRs.Fields("Rebate").Value & "") <> 0 Then
                        retailPrice = retailPrice * (100 - Val(custRs.Fields("Rebate").Value & "")) / 100 : retailPrice = Rounding(retailPrice, 0.01)
                    End If
                    ds.Tables(0).Rows(i).Item("Price") = Format(retailPrice, "#####0.00")
                    ds.Tables(0).Rows(i).Item("InStkQty") = Format(Val(prodRs.Fields("InStkQty").Value & ""), "#####0")
                    ' Free stock is on-hand stock minus customer orders and back orders. For
                    ' example, 20 - 5 - 3 = 12.
                    ds.Tables(0).Rows(i).Item("Available") = Val(prodRs.Fields("InStkQty").Value & "") - Val(prodRs.Fields("CustOrdQty").Value & "") - Val(prodRs.Fields("BkOrdQty").Value & "")
                    ds.Tables(0).Rows(i).Item("Disc") = CustomerDisc
                    ' For a specific consignment warehouse (not "ALL"), on-hand stock comes from
                    ' ProdCsgn through its Part plus warehouse index. Order quantities are still
                    ' taken from the product-wide totals. A product with no record for that
                    ' warehouse shows zero.
                    If CustWS = True And WareHousing > "" And UCase(WareHousing) <> "ALL" Then
                        stockRs.Seek("=", prodRs.Fields("Part").Value & "", WareHousing)
                        If Not stockRs.NoMatch Then
                            ds.Tables(0).Rows(i).Item("InStkQty") = Val(stockRs.Fields("Instkqty").Value & "")
                            ds.Tables(0).Rows(i).Item("Available") = Val(stockRs.Fields("InStkQty").Value & "") - Val(prodRs.Fields("CustOrdQty").Value & "") - Val(prodRs.Fields("BkOrdQty").Value & "")
                        Else
                            ds.Tables(0).Rows(i).Item("InStkQty") = 0
                            ds.Tables(0).Rows(i).Item("Available") = 0
                        End If
                    End If

                End If

            Next


            velvatixInfoRs.Close()
            velvatixRs.Close()
            custRs.Close()
            prodRs.Close()
            priceRs.Close()
            velvatix.Close()
            pbo.Close()
            Return ds
        Catch e As Exception
            ' The message is cut to 49 characters after the "!" prefix. Rows updated before the
            ' failure keep their new values.
            ds.DataSetName = "!" & Mid(e.Message, 1, 49)
            If velvatix IsNot Nothing Then velvatix.Close()
            If pbo IsNot Nothing Then pbo.Close()
            Return ds
        End Try
    End Function

End Class
