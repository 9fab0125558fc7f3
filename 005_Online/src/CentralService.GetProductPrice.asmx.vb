Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Data
Imports System.Data.SqlClient
Imports System.IO.File
Imports System.Convert
Imports System.Security.Cryptography
Imports System.Web
Imports DAO
Partial Public Class CentralService
    Inherits System.Web.Services.WebService

    ''' Converted to DataSet June 2010 must be returned and available for deserializing as Dataset
    <WebMethod()> _
    Public Function GetProductPrice(ByVal SrchSQL As String, ByVal SrchTbl As String, ByVal DBLocation As String, ByVal SearchRecords As Integer, ByVal CustCode As String) As System.Data.DataSet


        ' RtnDs is returned on every path. On success it holds one table named SrchTbl with a row
        ' per priced product. For an unknown customer it holds the same table with no rows, and on
        ' error its name carries a "!" message.
        Dim RtnDs As New System.Data.DataSet        ' used to return data and messages to client
        Dim spDb As New DAO.DBEngine
        Dim ServerDt As DataTable = New DataTable("ServerMessage")
        Dim clmBoolean As DataColumn = New DataColumn("Success", GetType(Boolean))
        Dim clmString As DataColumn = New DataColumn("Note", GetType(String))
        Dim clmSQL As DataColumn = New DataColumn("SQL", GetType(String))
        Dim clmInteger As DataColumn = New DataColumn("Records", GetType(Integer))
        ' Both databases start as Nothing, so the Catch block can close whichever one was opened
        ' before a failure.
        Dim PDatabase As DAO.Database = Nothing
        Dim PODatabase As DAO.Database = Nothing

        Try
            ' A location without backslashes is read as dotted form. If it also has no dot, it
            ' gets a leading backslash, so "shop1" becomes "\shop1", while "c:.pbsvb.shop1"
            ' becomes "c:\pbsvb\shop1".
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
                For Zi As Integer = 1 To Len(DBLocation)
                    If Mid(DBLocation, Zi, 1) = "." Then Mid(DBLocation, Zi, 1) = "\"
                Next
            End If
            If DBLocation = "" Then DBLocation = "c:\pbsvb"
            ' Both files are opened read-only from the same folder.
            PDatabase = spDb.OpenDatabase(DBLocation & "\VELVATIX.Mdb", , True, "")
            PODatabase = spDb.OpenDatabase(DBLocation & "\PBO.Mdb", , True, "")
            ' recieve product search
            Dim cSql = "Select Count (*) from ProdSrch, Product, Product inner join ProdSrch on Product.Part=Prodsrch.Part Where " & SrchSQL
            ' The count query returns one row whose first field is the number of parts matching
            ' SrchSQL. That count names the DataSet and fills each row's RecordCount, while only
            ' PSize limits the rows returned.
            Dim crs = PDatabase.OpenRecordset(cSql)
            Dim RecordCount As Integer
            If crs.RecordCount > 0 Then
                RecordCount = crs.Fields(0).Value
            Else
                RecordCount = 0
            End If
            Dim PSize As Integer
            ' For an Integer, Nothing equals 0, so a SearchRecords of 0 sets the page size to 10;
            ' any other value is used as given.
            If Val(SearchRecords) = Nothing Then
                PSize = 10
            Else
                PSize = Val(SearchRecords)
            End If

            ' Str adds a leading space for positive numbers, so a PSize of 10 gives "Select top
            ' 10".
            cSql = "Select top " & Str(PSize)
            cSql = (cSql) & " Prodsrch.Part, Prodsrch.Refpart,Product.Descr, Price1,Price2,Price3,Price4,Price5,Price6, "
            cSql = (cSql) & " PriceLvl, GrpCode, SubGroup,Promo1,Promo2,Promo3,Promo4,Promo5,Promo6, Prostdate,ProFinDate,"
            cSql = (cSql) & " OEM, FixPrice,InStkQty, CustOrdQty,BkOrdQty,BarCode, Notes, PrefSupp, CurrCost,LastCost,AveCost "
            cSql = (cSql) & " from ProdSrch, Product, Product inner join ProdSrch on Product.Part=Prodsrch.Part  "
            ' SrchSQL becomes the whole WHERE condition, so it must be a valid condition over the
            ' ProdSrch and Product fields; results are sorted by RefPart.
            cSql = cSql & "Where " & SrchSQL
            cSql = (cSql) & " Order By RefPart "
            crs = PDatabase.OpenRecordset(cSql)

            ' Only the first row of Info and of VELVATIXInfo is read, for the price-level and
            ' supplier-pricing switches.
            Dim MasterRs = PDatabase.OpenRecordset("Select * From Info")
            Dim VelvatixInfoRs = PDatabase.OpenRecordset("Select * From VELVATIXInfo")
            ' Single quotes in CustCode are doubled, so a code like O'B becomes O''B inside the
            ' literal.
            Dim CustRs = PDatabase.OpenRecordset("Select * from Customer where Custcode = '" & Strings.Replace(CustCode, "'", "''") & "'")
            Dim dttableName = "dsVELVATIX" + RecordCount.ToString
            RtnDs = New DataSet(dttableName)
            ' Every column is string-typed, and this column set is what clients receive even when
            ' no rows follow.
            Dim RtnDt As DataTable = New DataTable(SrchTbl)
            RtnDt.Columns.Add("Part", System.Type.GetType("System.String"))
            RtnDt.Columns.Add("RefPart", System.Type.GetType("System.String"))
            RtnDt.Columns.Add("Descr", System.Type.GetType("System.String"))
            RtnDt.Columns.Add("RefPrice", System.Type.GetType("System.String"))
            RtnDt.Columns.Add("PriceExGST", System.Type.GetType("System.String"))
            RtnDt.Columns.Add("InStkQty", System.Type.GetType("System.String"))
            RtnDt.Columns.Add("GrpCode", System.Type.GetType("System.String"))
            RtnDt.Columns.Add("BarCode", System.Type.GetType("System.String"))
            RtnDt.Columns.Add("PriceIncGST", System.Type.GetType("System.String"))
            RtnDt.Columns.Add("Available", System.Type.GetType("System.String"))
            RtnDt.Columns.Add("Picture", System.Type.GetType("System.String"))
            RtnDt.Columns.Add("Status", System.Type.GetType("System.String"))
            RtnDt.Columns.Add("Notes", System.Type.GetType("System.String"))
            RtnDt.Columns.Add("OEM", System.Type.GetType("System.String"))
            RtnDt.Columns.Add("RecordCount", System.Type.GetType("System.String"))
            RtnDt.Columns.Add("AveCost", System.Type.GetType("System.String"))
            RtnDs.Tables.Add(RtnDt)
            ' An unknown customer gets the empty table back without an error marker, and no
            ' enquiry is recorded.
            If CustRs.RecordCount = 0 Then
                crs.Close()
                MasterRs.Close()
                CustRs.Close()
                VelvatixInfoRs.Close()
                PDatabase.Close()
                PODatabase.Close()
                Return RtnDs
            End If

            Dim ScCount As Integer = 0

            ' create Buyer price list then add rows
            If crs.RecordCount > 0 Then
                crs.MoveFirst()
                Do While Not crs.EOF
                    ScCount = ScCount + 1
                    ' TOP already limits the query to PSize rows; this counter stops the loop at
                    ' the same limit.
                    If ScCount > PSize Then Exit Do
                    Dim row As DataRow
                    row = RtnDt.NewRow
                    row("Part") = fnPad(crs.Fields("Part").Value & "")
                    row("Descr") = fnPad(crs.Fields("Descr").Value & "")
                    row("GrpCode") = fnPad(crs.Fields("GrpCode").Value & "")
                    row("OEM") = fnPad(crs.Fields("OEM").Value & "")
                    row("RefPart") = fnPad(crs.Fields("RefPart").Value & "")
                    row("RefPrice") = Format(Val(crs.Fields("Price1").Value & ""), "#####0.00")
                    row("BarCode") = fnPad(crs.Fields("BarCode").Value & "")
                    Dim GprCode As String
                    ' The key matched against CustPrce.Group comes from the product's PriceLvl
                    ' when Info.PriceLvl is on. Otherwise it comes from PrefSupp when pricing by
                    ' supplier, and otherwise from GrpCode.
                    If MasterRs.Fields("PriceLvl").Value = True Then
                        GprCode = Trim(crs.Fields("PriceLvl").Value & "")
                    ElseIf VelvatixInfoRs.Fields("PriceBySupplier").Value = True Then
                        GprCode = Trim(crs.Fields("PrefSupp").Value & "")
                    Else
                        GprCode = Trim(crs.Fields("GrpCode").Value & "")
                    End If
                    ' When a customer prices as another customer, the sort puts that other
                    ' customer's rows first. For C100 pricing as C200, C200 sorts higher, so DESC
                    ' is used; for C200 pricing as C100, ASC already puts C100 first.
                    Dim zOrder As String = "ASC"        ' Check Customer Preference
                    If Trim(CustRs.Fields("PriceAs").Value & "") > "" Then
                        If Trim(CustRs.Fields("PriceAs").Value & "") > Trim(CustRs.Fields("Custcode").Value & "") Then
                            zOrder = "DESC"
                        Else
                            zOrder = "ASC"
                        End If
                        cSql = "SELECT * FROM CustPrce WHERE (CustCode = '" & Trim(CustRs.Fields("Custcode").Value & "") & "'"
                        cSql = cSql & " or CustCode = '" & CustRs.Fields("PriceAs").Value & "')"

                    Else    ' Default starts with current customer overrides
                        cSql = "SELECT * FROM CustPrce WHERE CustCode = '" & Trim(CustRs.Fields("Custcode").Value & "") & "'"
                    End If
                    ' A price row applies if its Group equals the price key or its Part equals
                    ' this product. Rows are sorted by customer, then group, then ascending
                    ' quantity break.
                    cSql = cSql & " and ([Group]='" & Strings.Replace(GprCode, "'", "''") & "'" & " or Part = '" & Strings.Replace(crs.Fields("Part").Value & "", "'", "''") & "')"
                    cSql = cSql & " ORDER BY CustCode " & zOrder & " , [Group] ASC, QtyPrice ASC"
                    ' A new CustPrce recordset is opened for each product and closed once both
                    ' pricing calls have read it.
                    Dim PriceRs = PDatabase.OpenRecordset(cSql)
                    ' Pricing starts from Price1; CalcPrice adjusts it and SpecPrice takes that
                    ' result in turn, so the call order matters.
                    Dim PriceEx As Double = Val(crs.Fields("Price1").Value & "")        ' Sub Returns PriceEx and PriceInc
                    PriceEx = CalcPrice(CustRs.Fields("PriceLvl").Value & "", PriceEx, MasterRs, crs, CustRs, VelvatixInfoRs, PriceRs)
                    PriceEx = SpecPrice(CustRs.Fields("PriceLvl").Value & "", PriceEx, MasterRs, crs, CustRs, VelvatixInfoRs, PriceRs, 0)
                    PriceRs.Close()
                    row("PriceExGst") = Format(PriceEx, "#####0.00")
                    row("PriceIncGst") = Format(PriceEx, "#####0.00")
                    row("AveCost") = Format(Val(crs.Fields("AveCost").Value & ""), "#####0.00")
                    ' Available is stock less customer orders. For example, 12 in stock with 5
                    ' ordered gives 7 and Status "Y", while 5 and 5 give 0 and Status "N".
                    row("InStkQty") = Val(crs.Fields("InStkQty").Value & "")
                    row("Available") = Val(crs.Fields("InStkQty").Value & "") - Val(crs.Fields("CustOrdQty").Value & "")
                    If Val(row.Item("Available") & "") < 1 Then     ' Set OnlineStatus
                        row("Status") = "N"
                    Else
                        row("Status") = "Y"
                    End If
                    ' Check if PicFile exists
                    Dim picStr As String = AppDomain.CurrentDomain.BaseDirectory + "pics\"
                    ' Dir returns the file name when pics\<Part>.jpg exists under the application
                    ' folder and an empty string otherwise, which sets the Picture flag.
                    If Dir(picStr & Trim(crs.Fields("Part").Value) & ".jpg") > "" Then
                        row("Picture") = "Y"
                    Else
                        row("Picture") = "N"
                    End If

                    row("Notes") = (crs.Fields("Notes").Value & "")
                    row("RecordCount") = Str(Trim(RecordCount))
                    RtnDt.Rows.Add(row)
                    crs.MoveNext()
                Loop
            End If
            ' The product databases are closed before Online.Mdb is opened to write the enquiry.
            crs.Close()
            PDatabase.Close()
            PODatabase.Close()
            ' The third argument False opens this file writable, unlike the product files.
            Dim Onlinedb = spDb.OpenDatabase(DBLocation & "\Online.Mdb", , False, "")
            ' Save Enquiry
            Dim EnqRs = Onlinedb.OpenRecordset("Select * From Enquiries")
            ' A new Enquiries record is started here; its fields are set below and saved by
            ' UpdateRec.
            AddNewRec(EnqRs)
            ' The logged search word is the text after the first single quote, cut before "*'" and
            ' limited to 20 characters. For Part Like 'BOLT*' it is "BOLT"; with no quote in
            ' SrchSQL it is empty.
            Dim DelimPos = InStr(SrchSQL, "'")
            Dim SearchStr = ""
            If DelimPos > 0 Then
                SearchStr = Mid(SrchSQL, DelimPos + 1, 50)
                DelimPos = InStr(SearchStr, "*'")
                If DelimPos > 1 Then
                    SearchStr = Mid(SearchStr, 1, DelimPos - 1)
                End If
            End If
            SearchStr = Left(SearchStr, 20)

            EnqRs.Fields("CustCode").Value = CustCode
            EnqRs.Fields("PartSearch").Value = SearchStr
            ' The date is stored as text in dd/MMM/yyyy form.
            EnqRs.Fields("Date").Value = Format(Now().Date, "dd/MMM/yyyy")
            UpdateRec(EnqRs)
            EnqRs.Close()
            Onlinedb.Close()
            Return RtnDs
        Catch ex As Exception
            CloseQuietly(PDatabase)
            CloseQuietly(PODatabase)
            ' Errors are reported through the DataSet name as "!" plus at most the first 49
            ' characters of the message; any table already added stays in the DataSet.
            RtnDs.DataSetName = "!" & Mid(ex.Message, 1, 49)
            Return RtnDs
        End Try
    End Function

End Class
