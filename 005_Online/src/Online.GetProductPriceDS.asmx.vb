Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Web
Imports System.IO
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.Shared
Imports System
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.Odbc

Partial Public Class Online
    Inherits System.Web.Services.WebService

#Region "Working Routines"
#Region "PBO"

    ''' <summary>
    ''' Runs SrchSQL against the main database and returns its first SearchRecords rows in a typed
    ''' DataSet table named SrchTbl. An extra CustomerPrice column is worked out per row for
    ''' CustCode. An unknown customer gives a DataSet with no tables, and an error gives one named
    ''' "!" plus the first 49 characters of the message.
    ''' </summary>
    <WebMethod()> _
    Public Function GetProductPriceDS(ByVal SrchSQL As String, ByVal SrchTbl As String, ByVal DBLocation As String, ByVal CustCode As String, ByVal SearchRecords As Integer) As DataSet

        'Get Product price for this customer
        Dim ObjDataset As New DataSet
        Dim wspace As DAO.DBEngine
        wspace = New DAO.DBEngine
        Dim db As DAO.Database, PboDB As DAO.Database, ObjRstInfo As DAO.Recordset, ObjRstCustPrce As DAO.Recordset, SqlStr As String, ObjRstCust As DAO.Recordset, ObjRstProd As DAO.Recordset, ObjRstPriceLvl As DAO.Recordset
        Dim ObjRstVelvatix As DAO.Recordset
        Dim CustPrice As Double, CustPrceGroup As String, CustSort As String

        Dim TblMsg As DataTable = New DataTable("ServerMessage")
        Dim ColSuccess As DataColumn = New DataColumn("Success", System.Type.GetType("System.Boolean"))
        Dim ColNote As DataColumn = New DataColumn("Note", System.Type.GetType("System.String"))
        Dim ColSQL As DataColumn = New DataColumn("SQL", System.Type.GetType("System.String"))
        Dim ColRecords As DataColumn = New DataColumn("Records", System.Type.GetType("System.Int32"))

        Try

            ' A "./" prefix is resolved against the application folder, with slashes turned into
            ' backslashes.
            If Left(DBLocation, 2) = "./" Then
                DBLocation = System.AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            ' A bare name gets a leading backslash and dots become backslashes, so "srv.data"
            ' gives "srv\data".
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then 'I put a mapped drive. Change to full path.
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
                For i As Integer = 1 To Len(DBLocation)
                    If Mid(DBLocation, i, 1) = "." Then Mid(DBLocation, i, 1) = "\"
                Next
            End If
            If DBLocation = "" Then DBLocation = "c:\pbsvb"

            'Add the table name to the dataset name for easy identification
            Dim TableName As String

            TableName = ""
            ' Both files are opened read-only, each name added after its own backslash.
            db = wspace.OpenDatabase(DBLocation & "\VELVATIX.Mdb", False, True, ";pwd=" & dbPwd)
            PboDB = wspace.OpenDatabase(DBLocation & "\PBO.Mdb", False, True, ";pwd=" & dbPwd)
            ObjRstInfo = db.OpenRecordset("Info")
            ObjRstVelvatix = db.OpenRecordset("VelvatixInfo")
            ObjRstCust = db.OpenRecordset("Customer")
            ' Customer and Product are positioned with Seek, which needs these indexes set first.
            ObjRstCust.Index = "CustCode"
            ObjRstProd = db.OpenRecordset("Product")
            ObjRstProd.Index = "Part"

            ObjRstCustPrce = db.OpenRecordset(SrchSQL)
            ' Reaching the last record makes RecordCount complete for the dataset name.
            If ObjRstCustPrce.RecordCount > 0 Then
                ObjRstCustPrce.MoveLast()
                ObjRstCustPrce.MoveFirst()
            End If

            TableName = "dsVELVATIX" & ObjRstCustPrce.RecordCount.ToString

            ObjDataset = New DataSet(TableName)
            ' The customer record found here stays current for the whole loop; its PriceAs,
            ' PriceLvl and Rebate drive every row's price.
            ObjRstCust.Seek("=", CustCode)
            ' All recordsets and both databases are closed, and the dataset goes back with no
            ' tables, so the caller sees only its name.
            If ObjRstCust.NoMatch Then 'Customer does not exist
                ObjRstCustPrce.Close()
                ObjRstInfo.Close()
                ObjRstVelvatix.Close()
                ObjRstCust.Close()
                ObjRstProd.Close()
                db.Close()
                PboDB.Close()

                Return ObjDataset

            End If

            Dim ObjTable As DataTable = New DataTable(SrchTbl)
            Dim Fld As DAO.Field, Typ As Integer, fldStr As String
            For Each Fld In ObjRstCustPrce.Fields
                With Fld
                    Typ = Fld.Type
                    fldStr = ((Fld.Name))
                End With
                Dim column As System.Data.DataColumn
                ' Create new DataColumn, set DataType,   
                ' ColumnName and add to DataTable.    
                column = New System.Data.DataColumn(fldStr)
                column.DataType = System.Type.GetType("System.String")
                ' Date fields become DateTime; Long, Currency, Single and Double become Double;
                ' Boolean stays Boolean; every other DAO type is a string column.
                If ObjRstCustPrce.Fields(fldStr).Type = DAO.DataTypeEnum.dbDate Then
                    column.DataType = System.Type.GetType("System.DateTime")
                ElseIf ObjRstCustPrce.Fields(fldStr).Type = DAO.DataTypeEnum.dbLong Or ObjRstCustPrce.Fields(fldStr).Type = DAO.DataTypeEnum.dbCurrency Or ObjRstCustPrce.Fields(fldStr).Type = DAO.DataTypeEnum.dbSingle Or ObjRstCustPrce.Fields(fldStr).Type = DAO.DataTypeEnum.dbDouble Then
                    column.DataType = System.Type.GetType("System.Double")
                ElseIf ObjRstCustPrce.Fields(fldStr).Type = DAO.DataTypeEnum.dbBoolean Then
                    column.DataType = System.Type.GetType("System.Boolean")
                End If
                column.ColumnName = fldStr
                ObjTable.Columns.Add(column)
            Next

            ' CustomerPrice is added after the query's own columns, so the query must not return a
            ' field of that name.
            ObjTable.Columns.Add("CustomerPrice", System.Type.GetType("System.Double"))

            ObjDataset.Tables.Add(ObjTable)
            ' After  the structure is complete, query the database to update the data in the structure as below ...
            Dim ObjRow As DataRow
            Dim Count As Integer = 0

            If ObjRstCustPrce.RecordCount > 0 Then
                ObjRstCustPrce.MoveFirst()

                While Not ObjRstCustPrce.EOF

                    Count += 1
                    ' Count is raised before the test, so SearchRecords = 20 keeps 20 rows, while
                    ' the dataset name still carries the full count.
                    If Count > SearchRecords Then Exit While

                    ObjRow = ObjTable.NewRow()
                    For Each Fld In ObjRstCustPrce.Fields
                        fldStr = ((Fld.Name))
                        ' Values are copied unformatted; a Null reaches the row as DBNull.
                        ObjRow(fldStr) = ObjRstCustPrce.Fields(fldStr).Value
                    Next

                    ' Every price lookup reads the product found here by Part, so SrchSQL must
                    ' return a Part field.
                    ObjRstProd.Seek("=", ObjRstCustPrce.Fields("Part").Value)
                    'Get PriceGroup
                    If ObjRstInfo.Fields("PriceLvl").Value = True Then 'Price level is by product - NOV 2007
                        CustPrceGroup = Trim(ObjRstProd.Fields("PriceLvl").Value & "")
                    ElseIf ObjRstVelvatix.Fields("PriceBySupplier").Value = True Then
                        CustPrceGroup = Trim(ObjRstProd.Fields("PrefSupp").Value & "")
                    Else
                        CustPrceGroup = Trim(ObjRstProd.Fields("GrpCode").Value & "")
                    End If

                    'Get Customerprice
                    CustSort = "ASC"
                    ' With a PriceAs code, price rows for both codes are fetched, and the sort
                    ' direction puts the PriceAs rows first whichever code is larger. Customer
                    ' "B100" with PriceAs "A200" sorts ascending; customer "A100" with PriceAs
                    ' "B200" sorts descending.
                    If Trim(ObjRstCust.Fields("PriceAs").Value & "") > "" Then
                        If Trim(ObjRstCust.Fields("PriceAs").Value & "") > Trim(ObjRstCust.Fields("Custcode").Value & "") Then
                            CustSort = "DESC"
                        Else
                            CustSort = "ASC"
                        End If
                        SqlStr = "SELECT * FROM CustPrce WHERE (CustCode = '" & Replace(Trim(ObjRstCust.Fields("Custcode").Value & ""), "'", "''") & "'"
                        SqlStr = SqlStr & " or CustCode = '" & Replace(ObjRstCust.Fields("PriceAs").Value & "", "'", "''") & "')"
                    Else
                        SqlStr = "SELECT * FROM CustPrce WHERE CustCode = '" & Replace(Trim(ObjRstCust.Fields("Custcode").Value & ""), "'", "''") & "'"
                    End If

                    ' A price row applies when it names this price group or this exact part;
                    ' within a customer code, rows come by Group and then by QtyPrice ascending.
                    SqlStr = SqlStr & " and (" & "[Group]='" & Replace(CustPrceGroup, "'", "''") & "'" & " or Part = '" & Replace(ObjRstCustPrce.Fields("Part").Value & "", "'", "''") & "')"
                    SqlStr = SqlStr & " ORDER BY CustCode " & CustSort & " , [Group] ASC, QtyPrice ASC"
                    ObjRstPriceLvl = db.OpenRecordset(SqlStr)
                    ' The product's Price1 is the starting price.
                    CustPrice = Val(ObjRstProd.Fields("Price1").Value & "")
                    ' CustomerDisc is cleared before each row's pricing calls.
                    CustomerDisc = ""
                    ' CalcPrice and then SpecPrice work on the running price, each given the
                    ' customer's PriceLvl and the same open recordsets, including the ordered
                    ' price rows.
                    CustPrice = CalcPrice(ObjRstCust.Fields("PriceLvl").Value & "", CustPrice, ObjRstInfo, ObjRstProd, ObjRstCust, ObjRstVelvatix, ObjRstPriceLvl)
                    CustPrice = SpecPrice(ObjRstCust.Fields("PriceLvl").Value & "", CustPrice, ObjRstInfo, ObjRstProd, ObjRstCust, ObjRstVelvatix, ObjRstPriceLvl, 0)

                    ' A rebate percentage lowers the price unless the product's PriceLvl is "N":
                    ' 20.00 with rebate 5 becomes 19.00, which is then passed to Rounding with a
                    ' step of 0.01.
                    If Val(ObjRstCust.Fields("Rebate").Value & "") <> 0 And Trim(ObjRstProd.Fields("PriceLvl").Value & "") <> "N" Then
                        'Apply Rebate
                        CustPrice = CustPrice * (100 - Val(ObjRstCust.Fields("Rebate").Value & "")) / 100
                        CustPrice = Rounding(CustPrice, 0.01)
                    End If

                    ' Markup applies only for product PriceLvl "N" or "Y", so a "Y" product gets
                    ' both: 20.00 becomes 19.00 after a 5 rebate, then 20.90 after a 10 markup.
                    If Val(ObjRstProd.Fields("Markup").Value & "") <> 0 And (Trim(ObjRstProd.Fields("PriceLvl").Value & "") = "N" Or Trim(ObjRstProd.Fields("PriceLvl").Value & "") = "Y") Then
                        CustPrice = CustPrice * (100 + Val(ObjRstProd.Fields("Markup").Value & "")) / 100
                        CustPrice = Rounding(CustPrice, 0.01)
                    End If

                    ObjRow("CustomerPrice") = CustPrice
                    ObjTable.Rows.Add(ObjRow)
                    ' Each row's price recordset is closed before the next row opens a new one.
                    ObjRstPriceLvl.Close()

                    ObjRstCustPrce.MoveNext()
                End While

            Else 'Customer Price does not exist
            End If
            ObjRstCustPrce.Close()
            ObjRstInfo.Close()
            ObjRstVelvatix.Close()
            ObjRstCust.Close()
            ObjRstProd.Close()
            db.Close()
            PboDB.Close()
            Return ObjDataset
        Catch ex As Exception
            ' The error text is cut to 49 characters after the "!" and carried in the DataSet
            ' name.
            ObjDataset.DataSetName = "!" & Mid(ex.Message, 1, 49)
            CloseQuietly(db) : CloseQuietly(PboDB)
            Return ObjDataset
        End Try

    End Function

#End Region
#End Region

    ''' <summary>
    ''' Returns the first SearchRecords rows of SrchSQL in a typed table named Product, with
    ''' InStkQty and Location replaced by the values for WHArea when an area is given. Two early
    ''' exits return an empty DataSet whose name states the outcome: "InvalidArea" when WHArea is
    ''' not in CsgnArea, and "SelectArea" when Info has consignment on but no area was given. Errors
    ''' name the DataSet "!" plus 49 characters of the message.
    ''' </summary>
    <WebMethod()> _
    Public Function GetPDAStocktake(ByVal SrchSQL As String, ByVal DBLocation As String, ByVal SearchRecords As Integer, ByVal WHArea As String) As DataSet

        Dim ObjDataset As New DataSet
        Dim wspace As DAO.DBEngine
        wspace = New DAO.DBEngine
        Dim CompName As String, ObjRstInfo As DAO.Recordset, db As DAO.Database, PboDB As DAO.Database, Qty As Single, Location As String, ObjRstCsgn As DAO.Recordset, ObjRstProd As DAO.Recordset, ObjRstProdCsgn As DAO.Recordset

        Dim TblMsg As DataTable = New DataTable("ServerMessage")
        Dim ColSuccess As DataColumn = New DataColumn("Success", System.Type.GetType("System.Boolean"))
        Dim ColNote As DataColumn = New DataColumn("Note", System.Type.GetType("System.String"))
        Dim ColSQL As DataColumn = New DataColumn("SQL", System.Type.GetType("System.String"))
        Dim ColRecords As DataColumn = New DataColumn("Records", System.Type.GetType("System.Int32"))

        Try

            If Left(DBLocation, 2) = "./" Then
                DBLocation = System.AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then 'I put a mapped drive. Change to full path.
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
                For i As Integer = 1 To Len(DBLocation)
                    If Mid(DBLocation, i, 1) = "." Then Mid(DBLocation, i, 1) = "\"
                Next
            End If
            If DBLocation = "" Then DBLocation = "c:\pbsvb"

            'Add the table name to the dataset name for easy identification
            Dim TableName As String

            CompName = ""
            db = wspace.OpenDatabase(DBLocation & "\VELVATIX.Mdb", False, True, ";pwd=" & dbPwd)
            PboDB = wspace.OpenDatabase(DBLocation & "\PBO.Mdb", False, True, ";pwd=" & dbPwd)
            ObjRstProdCsgn = db.OpenRecordset("ProdCsgn")
            ' Seek below passes part and area, so this index has to lead with those two keys.
            ObjRstProdCsgn.Index = "Part"
            ObjRstInfo = db.OpenRecordset("Info")

            ' The area is quote-doubled for the literal; no matching CsgnArea row ends the call
            ' before any products are read.
            If WHArea > "" Then
                ObjRstCsgn = db.OpenRecordset("Select * from CsgnArea where Area = '" & Replace(WHArea, "'", "''") & "'")
                If ObjRstCsgn.RecordCount = 0 Then
                    db.Close() : PboDB.Close()
                    TableName = "InvalidArea"
                    ObjDataset = New DataSet(TableName)
                    Return ObjDataset

                End If
            End If

            ' With consignment on, a stocktake must name an area.
            If ObjRstInfo.Fields("CsgnYN").Value = True And WHArea = "" Then
                db.Close() : PboDB.Close()
                TableName = "SelectArea"
                ObjDataset = New DataSet(TableName)
                Return ObjDataset

            End If
            ObjRstProd = db.OpenRecordset("Select Name from Info")
            If ObjRstProd.RecordCount > 0 Then
                ObjRstProd.MoveFirst()
                CompName = ObjRstProd.Fields("Name").Value & ""
            End If
            ' ObjRstProd is reused for the query; SrchSQL must return Part, and any InStkQty or
            ' Location column is overwritten on every row.
            ObjRstProd = db.OpenRecordset(SrchSQL)
            If ObjRstProd.RecordCount > 0 Then
                ObjRstProd.MoveLast()
                ObjRstProd.MoveFirst()
            End If

            ' The dataset name carries the full match count, not the capped number of rows
            ' returned.
            TableName = "dsVELVATIX" & ObjRstProd.RecordCount.ToString

            ObjDataset = New DataSet(TableName)

            Dim SrchTbl As String = "Product"
            Dim ObjTable As DataTable = New DataTable(SrchTbl)
            Dim Fld As DAO.Field, Typ As Integer, fldStr As String
            For Each Fld In ObjRstProd.Fields
                With Fld
                    Typ = Fld.Type
                    fldStr = ((Fld.Name))
                End With
                Dim column As System.Data.DataColumn
                ' Create new DataColumn, set DataType,   
                ' ColumnName and add to DataTable.    
                column = New System.Data.DataColumn(fldStr)
                column.DataType = System.Type.GetType("System.String")
                ' The column types follow the same mapping as GetProductPriceDS.
                If ObjRstProd.Fields(fldStr).Type = DAO.DataTypeEnum.dbDate Then
                    column.DataType = System.Type.GetType("System.DateTime")
                ElseIf ObjRstProd.Fields(fldStr).Type = DAO.DataTypeEnum.dbLong Or ObjRstProd.Fields(fldStr).Type = DAO.DataTypeEnum.dbCurrency Or ObjRstProd.Fields(fldStr).Type = DAO.DataTypeEnum.dbSingle Or ObjRstProd.Fields(fldStr).Type = DAO.DataTypeEnum.dbDouble Then
                    column.DataType = System.Type.GetType("System.Double")
                ElseIf ObjRstProd.Fields(fldStr).Type = DAO.DataTypeEnum.dbBoolean Then
                    column.DataType = System.Type.GetType("System.Boolean")
                End If
                column.ColumnName = fldStr
                ObjTable.Columns.Add(column)
            Next


            ObjDataset.Tables.Add(ObjTable)
            ' After  the structure is complete, query the database to update the data in the structure as below ...
            Dim ObjRow As DataRow
            Dim Count As Integer = 0

            If ObjRstProd.RecordCount > 0 Then
                ObjRstProd.MoveFirst()

                While Not ObjRstProd.EOF

                    Count += 1
                    ' Count is raised before the test, so exactly SearchRecords rows are kept at
                    ' most.
                    If Count > SearchRecords Then Exit While
                    ObjRow = ObjTable.NewRow()
                    ' With an area, quantity and location come from ProdCsgn for this part and
                    ' area, or 0 and blank when there is no entry.
                    If WHArea > "" Then
                        ObjRstProdCsgn.Seek("=", ObjRstProd.Fields("Part"), WHArea)
                        If Not ObjRstProdCsgn.NoMatch Then
                            Qty = Val(ObjRstProdCsgn.Fields("InStkQty").Value & "")
                            Location = Trim(ObjRstProdCsgn.Fields("Location").Value & "")
                        Else
                            Qty = 0
                            Location = ""
                        End If

                        ' A blank area location falls back to the product's own Location only when
                        ' the area is Info's CsgnWH, compared trimmed and case-insensitively, so
                        ' "main" matches "MAIN ".
                        If Location = "" Then
                            If LCase(Trim(ObjRstInfo.Fields("CsgnWH").Value)) = LCase(Trim(WHArea)) Then
                                Location = Trim(ObjRstProd.Fields("Location").Value & "")
                            End If
                        End If

                    Else
                        ' Without an area, the product's own InStkQty and Location are used.
                        Qty = Val(ObjRstProd.Fields("InStkQty").Value & "")
                        Location = Trim(ObjRstProd.Fields("Location").Value & "")
                    End If
                    For Each Fld In ObjRstProd.Fields
                        fldStr = ((Fld.Name))
                        ObjRow(fldStr) = ObjRstProd.Fields(fldStr).Value
                        ' Column names are matched case-insensitively, so "INSTKQTY" or "Location"
                        ' are also overwritten.
                        If LCase(fldStr) = "instkqty" Then ObjRow(fldStr) = Qty
                        If LCase(fldStr) = "location" Then ObjRow(fldStr) = Location

                    Next

                    ObjTable.Rows.Add(ObjRow)

                    ObjRstProd.MoveNext()
                End While

            Else
            End If

            ' Every recordset that is still open and both databases are closed before the dataset
            ' is returned.
            ObjRstProd.Close()
            ObjRstInfo.Close()
            ObjRstProdCsgn.Close()
            db.Close()
            PboDB.Close()
            Return ObjDataset
        Catch ex As Exception
            ' The error text is cut to 49 characters after the "!" and carried in the DataSet
            ' name.
            ObjDataset.DataSetName = "!" & Mid(ex.Message, 1, 49)
            CloseQuietly(db) : CloseQuietly(PboDB)
            Return ObjDataset
        End Try

    End Function

End Class
