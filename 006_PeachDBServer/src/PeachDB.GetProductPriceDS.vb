Imports System.Data.OleDb

Partial Public Class PeachDB


    ''' <summary>
    ''' Runs SrchSQL against VELVATIX.Mdb and returns its rows in a table named SrchTbl, plus a
    ''' CustomerPrice column priced for CustCode through CalcPrice, SpecPrice and the customer's
    ''' rebate.
    ''' </summary>
    Public Function GetProductPriceDS(ByVal SrchSQL As String, ByVal SrchTbl As String, ByVal DBLocation As String, ByVal CustCode As String, ByVal SearchRecords As Integer) As DataSet
        Dim dbsDataStruct As New DataSet
        Dim dbeMain As DAO.DBEngine = New DAO.DBEngine
        Dim numRecords As Integer
        Dim rsGetPriceInfo As DAO.Recordset
        Dim rsGetCustInfo As DAO.Recordset
        Dim rsSpecPrice As DAO.Recordset
        Dim rsCustPrice As DAO.Recordset
        Dim dstMessageCol As New DataTable("ServerMessage")
        Dim SuccessCol As DataColumn = New DataColumn("Success", GetType(Boolean))
        Dim NoteCol As DataColumn = New DataColumn("Note", GetType(String))
        Dim SQLCol As DataColumn = New DataColumn("SQL", GetType(String))
        Dim RecordsCol As DataColumn = New DataColumn("Records", GetType(Integer))
        Dim SQLStatement As String
        'Declares a DAO Recordset.
        Dim dbePeach As DAO.Recordset
        Dim dbePeachOpts As DAO.Recordset
        Dim DAOField As DAO.Field
        Dim rsProduct As DAO.Recordset
        Dim DAOGrpField As DAO.Field
        Dim AllGroups As String
        Dim PriceBasis As String
        Dim dbeInventory As DAO.Database
        Dim dbeOptions As DAO.Database
        Dim dtrData As DataRow
        Dim dttPricetable As DataTable
        Dim i As Integer
        Dim drc As DataColumn
        Dim colName As String
        Dim Groups As String
        Dim SortOrder As String
        Dim PriceNoGST As Double
        Dim esEx As Exception
        Dim ltfUnitPrice As Double
        Try
            ' A "./" prefix resolves against the application's base directory, so "./data/shop"
            ' becomes BaseDirectory & "data/shop" with its slashes turned into backslashes.
            If Left(DBLocation, 2) = "./" Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If

            ' A location with no backslash is read in dotted form: every dot becomes a backslash,
            ' so "c:.pbsvb.shop" gives "c:\pbsvb\shop", and a name with no dot gets a leading
            ' backslash, so "shop" gives "\shop".
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then
                    DBLocation = "\" & DBLocation
                End If
                For i = 1 To Len(DBLocation)
                    If Mid$(DBLocation, i, 1) = "." Then
                        Mid$(DBLocation, i, 1) = "\"
                    End If
                Next
            End If
            If DBLocation = "" Then DBLocation = "c:\pbsvb"
            SQLStatement = ""
            ' The third argument True opens both databases read-only.
            dbeInventory = dbeMain.OpenDatabase(DBLocation & "\VELVATIX.Mdb", , True, "")
            dbeOptions = dbeMain.OpenDatabase(DBLocation & "\PBO.Mdb", , True, "")
            dbePeachOpts = dbeInventory.OpenRecordset("Info")
            dbePeach = dbeInventory.OpenRecordset("VelvatixInfo")
            rsGetCustInfo = dbeInventory.OpenRecordset("Customer")
            rsGetCustInfo.Index = "CustCode"
            rsProduct = dbeInventory.OpenRecordset("Product")
            rsProduct.Index = "Part"
            ' SrchSQL is run as given and must return a Part column, because each row's product is
            ' found by it.
            rsGetPriceInfo = dbeInventory.OpenRecordset(SrchSQL)
            ' In DAO, RecordCount only counts the rows visited so far, so MoveLast is needed
            ' before the count is used below.
            If rsGetPriceInfo.RecordCount > 0 Then
                rsGetPriceInfo.MoveLast()
                rsGetPriceInfo.MoveFirst()
            End If
            ' The name carries the full match count, so 37 matches give "dsVELVATIX37" even when
            ' SearchRecords returns fewer rows.
            dbsDataStruct = New DataSet("dsVELVATIX" + rsGetPriceInfo.RecordCount.ToString)
            rsGetCustInfo.Seek("=", CustCode)
            ' For an unknown customer the result is a named dataset with no tables, not a "!"
            ' error.
            If rsGetCustInfo.NoMatch Then
                rsGetPriceInfo.Close()
                dbePeachOpts.Close()
                dbePeach.Close()
                rsGetCustInfo.Close()
                rsProduct.Close()
                dbeInventory.Close()
                dbeOptions.Close()
                Return dbsDataStruct
            End If
            dttPricetable = New DataTable(SrchTbl)
            ' Each query field becomes a column: dates become DateTime; Long, Currency, Single and
            ' Double become Double; Boolean stays Boolean; every other type, Integer included,
            ' becomes String.
            For Each DAOField In rsGetPriceInfo.Fields
                colName = DAOField.Name
                drc = New DataColumn(colName)
                drc.DataType = GetType(String)
                If rsGetPriceInfo.Fields(colName).Type = DAO.DataTypeEnum.dbDate Then
                    drc.DataType = GetType(DateTime)
                Else
                    If rsGetPriceInfo.Fields(colName).Type = DAO.DataTypeEnum.dbLong Or rsGetPriceInfo.Fields(colName).Type = DAO.DataTypeEnum.dbCurrency Or rsGetPriceInfo.Fields(colName).Type = DAO.DataTypeEnum.dbSingle Or rsGetPriceInfo.Fields(colName).Type = DAO.DataTypeEnum.dbDouble Then
                        drc.DataType = GetType(Double)
                    Else
                        If rsGetPriceInfo.Fields(colName).Type = DAO.DataTypeEnum.dbBoolean Then
                            drc.DataType = GetType(Boolean)
                        End If
                    End If
                End If
                drc.ColumnName = colName
                dttPricetable.Columns.Add(drc)
            Next
            ' This holds the computed price for each row, added after all the query's own fields.
            dttPricetable.Columns.Add("CustomerPrice", GetType(Double))
            dbsDataStruct.Tables.Add(dttPricetable)
            numRecords = 0
            If rsGetPriceInfo.RecordCount > 0 Then
                rsGetPriceInfo.MoveFirst()
                Do While Not rsGetPriceInfo.EOF
                    numRecords = numRecords + 1
                    ' The counter rises before the test, so SearchRecords 10 gives at most 10 rows
                    ' and 0 gives none.
                    If numRecords > SearchRecords Then Exit Do
                    dtrData = dttPricetable.NewRow
                    For Each DAOField In rsGetPriceInfo.Fields
                        colName = DAOField.Name
                        dtrData.Item(colName) = rsGetPriceInfo.Fields(colName).Value
                    Next
                    ' This positions rsProduct on the row whose prices and flags CalcPrice and
                    ' SpecPrice read.
                    rsProduct.Seek("=", rsGetPriceInfo.Fields("Part").Value)
                    ' The key matched against CustPrce.[Group] is chosen in order: the product's
                    ' PriceLvl if Info.PriceLvl is set, else PrefSupp when pricing is by supplier,
                    ' else GrpCode.
                    If dbePeachOpts.Fields("PriceLvl").Value = True Then
                        Groups = Trim(rsProduct.Fields("PriceLvl").Value & "")
                    Else
                        If dbePeach.Fields("PriceBySupplier").Value = True Then
                            Groups = Trim(rsProduct.Fields("PrefSupp").Value & "")
                        Else
                            Groups = Trim(rsProduct.Fields("GrpCode").Value & "")
                        End If
                    End If
                    SortOrder = "ASC"
                    ' With a PriceAs code, the rows of both codes are fetched. SortOrder always
                    ' lists the PriceAs code's rows first: customer "M10" priced as "A01" sorts
                    ' ASC, while "B20" priced as "K05" sorts DESC.
                    If Trim(rsGetCustInfo.Fields("PriceAs").Value & "") > "" Then
                        If Trim(rsGetCustInfo.Fields("PriceAs").Value & "") > Trim(rsGetCustInfo.Fields("Custcode").Value & "") Then SortOrder = "DESC" Else SortOrder = "ASC"
                        ' Quotes are doubled so that codes containing an apostrophe stay inside
                        ' the Jet string literal.
                        SQLStatement = "SELECT * FROM CustPrce WHERE (CustCode = '" & Replace(Trim(rsGetCustInfo.Fields("Custcode").Value & ""), "'", "''") & "'"
                        SQLStatement = SQLStatement & " or CustCode = '" & Replace(rsGetCustInfo.Fields("PriceAs").Value & "", "'", "''") & "')"
                    Else
                        SQLStatement = "SELECT * FROM CustPrce WHERE CustCode = '" & Replace(Trim(rsGetCustInfo.Fields("Custcode").Value & ""), "'", "''") & "'"
                    End If

                    ' A CustPrce row applies when it names either the group key or this exact
                    ' part, and then it is ordered by group and quantity break.
                    SQLStatement = SQLStatement & " and ([Group]='" & Replace(Groups, "'", "''") & "' or Part = '" & Replace(rsGetPriceInfo.Fields("Part").Value & "", "'", "''") & "')"
                    SQLStatement = SQLStatement & " ORDER BY CustCode " & SortOrder & " , [Group] ASC, QtyPrice ASC"
                    rsCustPrice = dbeInventory.OpenRecordset(SQLStatement)
                    ' CalcPrice resets its Cprice argument to 0, so this Price1 seed has no effect
                    ' on the result.
                    PriceNoGST = Val(rsProduct.Fields("Price1").Value & "")
                    ' This is cleared for each row because CalcPrice sets it only for a level that
                    ' begins with a digit.
                    CustomerDisc = ""
                    ' CalcPrice gives the level price, rounded to cents. SpecPrice receives that
                    ' price with the CustPrce rows, and its result replaces it.
                    PriceNoGST = CalcPrice(rsGetCustInfo.Fields("PriceLvl").Value & "", PriceNoGST, dbePeachOpts, rsProduct, rsGetCustInfo, dbePeach, rsCustPrice)
                    PriceNoGST = SpecPrice(rsGetCustInfo.Fields("PriceLvl").Value & "", PriceNoGST, dbePeachOpts, rsProduct, rsGetCustInfo, dbePeach, rsCustPrice, 0)
                    ' The rebate is taken last and re-rounded, so 18.00 with a rebate of 5 gives
                    ' 17.10.
                    If Val(rsGetCustInfo.Fields("Rebate").Value & "") <> 0 Then
                        PriceNoGST = PriceNoGST * (100 - Val(rsGetCustInfo.Fields("Rebate").Value & "")) / 100
                        PriceNoGST = Rounding(PriceNoGST, 0.01)
                    End If

                    dtrData.Item("CustomerPrice") = PriceNoGST

                    dttPricetable.Rows.Add(dtrData)
                    ' A CustPrce recordset is opened for each row and closed here before the next
                    ' one.
                    rsCustPrice.Close()
                    rsGetPriceInfo.MoveNext()
                Loop
            Else
            End If


            rsGetPriceInfo.Close()
            dbePeachOpts.Close()
            dbePeach.Close()
            rsGetCustInfo.Close()
            rsProduct.Close()
            dbeInventory.Close()
            dbeOptions.Close()
            Return dbsDataStruct
        Catch esEx
            ' Errors come back in the name as "!" plus the first 49 characters of the message. If
            ' the failure happens inside the loop, the table already added keeps the rows built so
            ' far.
            dbsDataStruct.DataSetName = "!" & Mid(esEx.Message, 1, 49)
            If dbeInventory IsNot Nothing Then dbeInventory.Close()
            If dbeOptions IsNot Nothing Then dbeOptions.Close()
            Return dbsDataStruct
        End Try
    End Function

    ''' <summary>
    ''' Returns the SrchSQL rows in a "Product" table for a stocktake. When WHArea is given, each
    ''' row's InStkQty and Location are replaced by that area's ProdCsgn figures.
    ''' </summary>
    Public Function GetPDAStocktake(ByVal SrchSQL As String, ByVal DBLocation As String, ByVal SearchRecords As Integer, ByVal WHArea As String) As DataSet
        Dim dbsDataStruct As New DataSet
        Dim dbeMain As DAO.DBEngine = New DAO.DBEngine
        Dim numRecords As Integer
        Dim rsGetPriceInfo As DAO.Recordset
        Dim rsGetCustInfo As DAO.Recordset
        Dim rsSpecPrice As DAO.Recordset
        Dim rsCustPrice As DAO.Recordset
        Dim dstMessageCol As New DataTable("ServerMessage")
        Dim SuccessCol As DataColumn = New DataColumn("Success", GetType(Boolean))
        Dim NoteCol As DataColumn = New DataColumn("Note", GetType(String))
        Dim SQLCol As DataColumn = New DataColumn("SQL", GetType(String))
        Dim RecordsCol As DataColumn = New DataColumn("Records", GetType(Integer))
        Dim SQLStatement As String
        'Declares a DAO Recordset.
        Dim dbePeach As DAO.Recordset, rsCsgn As DAO.Recordset
        Dim dbePeachOpts As DAO.Recordset
        Dim DAOField As DAO.Field
        Dim dbePeachGrp As DAO.Recordset
        Dim DAOGrpField As DAO.Field
        Dim AllGroups As String
        Dim PriceBasis As String
        Dim dbeInventory As DAO.Database
        Dim dbeOptions As DAO.Database
        Dim dtrData As DataRow
        Dim dttPricetable As DataTable
        Dim i As Integer
        Dim drc As DataColumn
        Dim colName As String
        Dim Groups As String
        Dim SortOrder As String
        Dim PriceNoGST As Double
        Dim esEx As Exception
        Dim InStkQty As Single
        Dim InStkLoc As String
        Dim CoName As String
        Dim rsArea As DAO.Recordset
        Dim rsDBD As DAO.Recordset
        Try
            If Left(DBLocation, 2) = "./" Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If


            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then
                    DBLocation = "\" & DBLocation
                End If
                For i = 1 To Len(DBLocation)
                    If Mid$(DBLocation, i, 1) = "." Then
                        Mid$(DBLocation, i, 1) = "\"
                    End If
                Next
            End If
            If DBLocation = "" Then DBLocation = "c:\pbsvb"
            CoName = ""
            dbeInventory = dbeMain.OpenDatabase(DBLocation & "\VELVATIX.Mdb", , True, "")
            dbeOptions = dbeMain.OpenDatabase(DBLocation & "\PBO.Mdb", , True, "")
            rsCsgn = dbeInventory.OpenRecordset("ProdCsgn")
            rsCsgn.Index = "Part"
            dbePeachOpts = dbeInventory.OpenRecordset("Info")
            ' A named area must exist in CsgnArea; otherwise the result is an empty dataset named
            ' "InvalidArea".
            If WHArea > "" Then
                rsArea = dbeInventory.OpenRecordset("Select * from CsgnArea where Area = '" & Replace(WHArea, "'", "''") & "'")
                If rsArea.RecordCount = 0 Then
                    dbeInventory.Close() : dbeOptions.Close()
                    dbsDataStruct = New DataSet("InvalidArea")
                    GetPDAStocktake = dbsDataStruct
                    Exit Function
                End If
            End If
            ' With consignment enabled, an area is required, and "SelectArea" tells the caller to
            ' choose one. Neither this name nor "InvalidArea" starts with "!".
            If dbePeachOpts.Fields("CsgnYN").Value = True And WHArea = "" Then
                dbeInventory.Close() : dbeOptions.Close()
                dbsDataStruct = New DataSet("SelectArea")
                GetPDAStocktake = dbsDataStruct
                Exit Function
            End If
            rsDBD = dbeInventory.OpenRecordset("Select Name from Info")
            If rsDBD.RecordCount > 0 Then
                rsDBD.MoveFirst()
                CoName = rsDBD.Fields("Name").Value & ""
            End If
            ' rsDBD is reused here, so the Info row read above no longer backs it.
            rsDBD = dbeInventory.OpenRecordset(SrchSQL)
            If rsDBD.RecordCount > 0 Then
                rsDBD.MoveLast()
                rsDBD.MoveFirst()
            End If
            ' As in the price lookup, the name carries the full match count, not the number of
            ' rows returned.
            dbsDataStruct = New DataSet("dsVELVATIX" + rsDBD.RecordCount.ToString)

            dttPricetable = New DataTable("Product")

            For Each DAOField In rsDBD.Fields
                colName = DAOField.Name
                drc = New DataColumn(colName)

                drc.DataType = GetType(String)
                If rsDBD.Fields(colName).Type = DAO.DataTypeEnum.dbDate Then
                    drc.DataType = GetType(DateTime)
                Else
                    If rsDBD.Fields(colName).Type = DAO.DataTypeEnum.dbLong Or rsDBD.Fields(colName).Type = DAO.DataTypeEnum.dbCurrency Or rsDBD.Fields(colName).Type = DAO.DataTypeEnum.dbSingle Or rsDBD.Fields(colName).Type = DAO.DataTypeEnum.dbDouble Then
                        drc.DataType = GetType(Double)
                    Else
                        If rsDBD.Fields(colName).Type = DAO.DataTypeEnum.dbBoolean Then
                            drc.DataType = GetType(Boolean)
                        End If
                    End If
                End If
                drc.ColumnName = colName
                dttPricetable.Columns.Add(drc)
            Next
            dbsDataStruct.Tables.Add(dttPricetable)
            numRecords = 0
            If rsDBD.RecordCount > 0 Then
                rsDBD.MoveFirst()
                Do While Not rsDBD.EOF
                    numRecords = numRecords + 1

                    ' Same cap as the price lookup: at most SearchRecords rows.
                    If numRecords > SearchRecords Then Exit Do
                    dtrData = dttPricetable.NewRow
                    If WHArea > "" Then
                        ' ProdCsgn is sought on its Part index with two keys, part and area,
                        ' giving one stock record per part per area.
                        rsCsgn.Seek("=", rsDBD.Fields("Part"), WHArea)
                        If Not (rsCsgn.NoMatch) Then
                            InStkQty = Val(rsCsgn.Fields("InStkQty").Value & "")
                            InStkLoc = Trim(rsCsgn.Fields("Location").Value & "")
                        Else
                            ' A part with no record for the area counts as zero stock with no
                            ' location.
                            InStkQty = 0
                            InStkLoc = ""
                        End If
                        If InStkLoc = "" Then
                            ' A blank location falls back to the product's own Location only for
                            ' the main warehouse Info.CsgnWH, compared trimmed and
                            ' case-insensitively.
                            If LCase(Trim(dbePeachOpts.Fields("CsgnWH").Value)) = LCase(Trim(WHArea)) Then
                                InStkLoc = Trim(rsDBD.Fields("Location").Value & "")
                            End If
                        End If
                    Else
                        ' Without an area, the product's own quantity and location are used
                        ' unchanged.
                        InStkQty = Val(rsDBD.Fields("InStkQty").Value & "")
                        InStkLoc = Trim(rsDBD.Fields("Location").Value & "")
                    End If
                    ' Every field is copied, and then the instkqty and location columns, matched
                    ' by name ignoring case, are overwritten. This takes effect only if SrchSQL
                    ' selects those fields.
                    For Each DAOField In rsDBD.Fields
                        colName = DAOField.Name
                        dtrData.Item(colName) = rsDBD.Fields(colName).Value
                        If LCase(colName) = "instkqty" Then dtrData.Item(colName) = InStkQty
                        If LCase(colName) = "location" Then dtrData.Item(colName) = InStkLoc
                    Next


                    dttPricetable.Rows.Add(dtrData)
                    rsDBD.MoveNext()
                Loop
            Else
            End If

            rsDBD.Close()
            dbePeachOpts.Close()
            rsCsgn.Close()
            dbeInventory.Close()
            dbeOptions.Close()
            Return dbsDataStruct
        Catch esEx
            ' Failures are reported the same way as in the price lookup, with "!" and up to 49
            ' characters of the message.
            dbsDataStruct.DataSetName = "!" & Mid(esEx.Message, 1, 49)
            If dbeInventory IsNot Nothing Then dbeInventory.Close()
            If dbeOptions IsNot Nothing Then dbeOptions.Close()
            Return dbsDataStruct
        End Try
    End Function

End Class
