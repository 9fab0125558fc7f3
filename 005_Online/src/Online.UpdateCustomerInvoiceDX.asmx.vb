Option Strict Off
Imports System.Web.Services

Partial Public Class Online
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Turns one encoded online order into an invoice. It parses a header table and a lines table,
    ''' saves the raw text to a file, then opens two Access databases and writes every change inside
    ''' one DAO transaction. That covers the invoice header, one stock transaction per line, product
    ''' and customer statistics, and the linked pack-slip or back-order rows. It returns the new
    ''' invoice number as text on success. It returns a message starting with "!" when an exception
    ''' is caught. It returns a plain "Error - No Matching Customer" text when the customer code is
    ''' not found.
    ''' </summary>
    <WebMethod()> _
    Public Function UpdateCustomerInvoiceDX(ByVal ds As String, ByVal DBLocation As String) As String
        ' This one engine opens both databases, and its BeginTrans, CommitTrans and Rollback calls
        ' cover the work done in both of them.
        Dim dbe As New DAO.DBEngine
        ' Stays 0 until the transaction has started and is then set to -1. The Catch block uses it
        ' to decide whether a Rollback is needed.
        Dim i As Integer = 0
        Dim wsOut As String
        Dim db, dbORDERS As DAO.Database
        Dim TranRec, orderTranRec, rsVelvatixTrans, rstCustGrph, rsCOInv, rsCustomer, rstProdGrph, rstProdCsgn, rstCsgnGrph As DAO.Recordset
        Dim Product As DAO.Recordset
        Dim InfoRecordSet As DAO.Recordset
        Dim VelvatixInfo As DAO.Recordset
        Dim headerText As String
        ' Taken from the Info table's counter plus one. It becomes the invoice's ID suffix ("IE"
        ' or "BO" followed by this number) and is the value returned on success.
        Dim InvoiceNo As Long
        Dim BatchNo As Long
        Dim DueDate As Date
        Dim PayDate As Date
        Dim LQty As Single
        Dim BkOrdQty As Single
        Dim TaxRate As Single
        Dim TaxRateL As Single
        Dim PboDate As Date
        Dim CustCode As String
        Dim PackSlip As Long
        Dim Status As String
        Dim GSTIncYN As Short
        Dim Area As String
        Dim CsgnLoc As String
        Dim Stock As Single
        Dim Freight As Double
        ' These three single characters replace the two-character markers in the payload, so that
        ' String.Split, which takes one Char, can cut on them.
        Dim groupSep As String
        Dim fieldSep As String
        Dim recordSep As String
        Dim lne As Integer
        Dim RowIdx As Integer
        Dim WExists As Boolean
        Dim fldArray() As String
        Dim strFields As String
        Dim Part As String
        Dim TransID As String
        Dim OneDT As DataTable
        Dim TwoDT As DataTable
        Dim SQLString As String
        ' Per-tax-code totals for codes A to H, built from each line's pre-tax value and written
        ' to the header's TaxA..TaxH fields after the loop.
        Dim FTaxA As Double
        Dim FTaxB As Double
        Dim FTaxC As Double
        Dim FTaxD As Double
        Dim FTaxE As Double
        Dim FTaxF As Double
        Dim FTaxG As Double
        Dim FTaxH As Double
        ' FStkTotal, CGross and GrossProfit are summed across lines to fill the header's Parts,
        ' COGS and Profit fields.
        Dim FStkTotal As Double
        Dim FLbrTotal As Double
        Dim CGross As Double
        Dim FinChargeTotal As Double
        Dim GrossProfit As Double
        ' Pre-tax value of the current line. It is set in the product branch and then added to
        ' product, consignment, graph and tax totals.
        Dim GetNettL As Double
        Dim profitPc As Double
        Dim salesVal As Double
        Dim profitVal As Double
        ' Year and month number taken from DueDate. Together with the part, customer or area, they
        ' are the keys of the monthly graph tables.
        Dim yr As Integer
        Dim pd As Integer
        Dim mTaxCode As String
        Dim billTo As String
        ' The sample has the same shape callers must send: groups split by "~~", and within a
        ' group a row of column names, then value rows split by "~|", with fields split by "~_".
        If ds = "" Then
            '   Initialise a test string to test processing
            ds = "UID~_CustCode~_BillTo~_Name~_Address1~_Address2~_Address3~_DelName~_DelAd1~_DelAd2~_DelAd3~_PackSlip~_OrderNo~_DueDate~_Reference~_SalesMan~_Courier~_ConNote~_Cartons~_Weight~_Message~_SubTotal~_Freight~_GST~_Total~_Area~_Status~_UserID~_Paid~_PmtMethod~_Tendered~_Change~_InvoicedBy~_PackedBy~_CheckedBy~_CashDiscRate~_CashDiscAmount~_CommRate~_CommAmount~_PayDays~_PayDate~_DeptCode~_GLCode~|0~_SAMPLE1~_SAMPLE1~_SAMPLETEST~_ ~_ ~_   ~_SAMPLETEST~_ ~_ ~_   ~_~_~_10/Oct/2008~_~_~_~_~_~_~_~_2.00~_0~_0.20~_2.20~_VIC~_F~_WEBUSER~_0~_9~_0~_0~_~_~_~_0.0~_0.00~_0.0~_0.00~_0~_31/Oct/2008~_~_4.2000~~RecordCount~_Part~_RefPart~_Description~_Status~_Ord~_Supp~_RefPrice~_Disc~_Price~_Total~_UID~|0~_TEST~_   ~_   ~_0~_1~_1~_2.00  ~_  ~_2.00  ~_2.00  ~_ "
        End If
        ' Any exception inside this block is turned into a "!" message. Its changes are rolled
        ' back only if the transaction had already begun.
        Try
            ' Keeps the text exactly as received, with its "^" and "~" markers, for the order file
            ' written by StoreOrder.
            SQLString = ds
            '   Special characters have been replaced in the string with the following
            '   & with ^
            '   so change them back
            ds = ds.Replace("^", "&")
            ' Only the first two groups are read below. For example, the sample yields a header
            ' group and a lines group, and any further group is ignored.
            groupSep = Chr(149)
            fieldSep = Chr(151)
            recordSep = Chr(155)
            ds = ds.Replace("~~", groupSep)
            ds = ds.Replace("~_", fieldSep)
            ds = ds.Replace("~|", recordSep)
            ' ds holds all the records collected into one string
            '   Break the marked fields into an array
            fldArray = ds.Split(CChar(groupSep))

            '   The first field in the array is the invoice header table
            headerText = fldArray(0)
            '   The second field is the invoice lines table
            strFields = fldArray(1)
            ' The lines table built from the second group. Its columns are read by name later
            ' (Part, Ord, Supp, Price, Status, UID and others), so the group must name them in its
            ' first row.
            TwoDT = New DataTable
            TwoDT = fnCreateDataTable(strFields)

            ' The header table from the first group. Only row 0 is ever read, so a header group
            ' with no value row makes the first Rows(0) access throw before the transaction
            ' starts.
            OneDT = New DataTable
            OneDT = fnCreateDataTable(headerText)
            ' A location beginning with "./" is made relative to the application folder. For
            ' example, "./data/shop" becomes the base directory plus "data\shop".
            If Left$(DBLocation, 2) = "./" Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            ' A non-empty location with no backslash is rewritten with dots as folder breaks.
            ' "shop" becomes "\shop", and "c:.pbsvb" becomes "c:\pbsvb".
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then
                    DBLocation = "\" & DBLocation
                End If
                DBLocation = DBLocation.Replace(".", "\")
            End If
            ' An empty location falls back to this fixed folder. The two database files and the
            ' Store folder are all looked for under it.
            If DBLocation = "" Then
                DBLocation = "c:\pbsvb"
            End If

            '   Stores the contents of the received order
            Dim storeFolder As String = System.IO.Path.GetFullPath(DBLocation & "\Store")
            ' GetFullPath resolves any ".." or separators inside the customer code. A code that
            ' would leave the Store folder then ends up with a different parent directory, and the
            ' check below rejects it.
            Dim storeFile As String = System.IO.Path.GetFullPath(DBLocation & "\Store\" & OneDT.Rows(0)("CustCode") & ".XIE")
            If Not String.Equals(System.IO.Path.GetDirectoryName(storeFile), storeFolder, StringComparison.OrdinalIgnoreCase) Then
                Throw New System.Exception("Error - Invalid Customer Code - " & OneDT.Rows(0)("CustCode"))
            End If
            ' Runs before the transaction starts, so the saved order text is kept even if the
            ' invoice is later rolled back. It is written over any earlier order from the same
            ' customer code.
            StoreOrder(SQLString, storeFile)

            ' Both files must be in the resolved folder and open with the same password.
            ' VELVATIX.Mdb holds the invoice, stock and customer tables, and PBO.Mdb holds the
            ' open order lines.
            db = dbe.OpenDatabase(DBLocation & "\VELVATIX.Mdb", False, False, ";pwd=" & dbPwd)
            dbORDERS = dbe.OpenDatabase(DBLocation & "\PBO.Mdb", False, False, ";pwd=" & dbPwd)
            VelvatixInfo = db.OpenRecordset("VELVATIXInfo")
            InfoRecordSet = db.OpenRecordset("Info")
            rsCustomer = db.OpenRecordset("customer")
            Product = db.OpenRecordset("Product")
            rsVelvatixTrans = db.OpenRecordset("VelvatixTrans")
            TranRec = db.OpenRecordset("StkTrans")
            orderTranRec = dbORDERS.OpenRecordset("StkTrans")
            rstCustGrph = db.OpenRecordset("CustGrph")
            rstProdGrph = db.OpenRecordset("ProdGrph")
            rstCsgnGrph = db.OpenRecordset("CsgnGrph")
            rsCOInv = db.OpenRecordset("COInv")
            rstProdCsgn = db.OpenRecordset("ProdCsgn")
            ' Seek works only after an index is chosen, and its arguments must follow that index's
            ' fields in order. ProdCsgn is sought by part and area, and the graph tables by key,
            ' year and month.
            rsCustomer.Index = "CustCode"
            Product.Index = "Part"
            rsVelvatixTrans.Index = "ID"
            TranRec.Index = "UID"
            rstCustGrph.Index = "CustCode"
            rstProdGrph.Index = "Part"
            rstCsgnGrph.Index = "Part"
            orderTranRec.Index = "UID"
            rstProdCsgn.Index = "Part"
            '   Begin recording the transaction
            dbe.BeginTrans()
            ' Marks the transaction as open, so the Catch block rolls it back.
            i = -1
            VelvatixInfo.MoveFirst()
            ' Appending "" turns a Null field into text, so Val yields 0 instead of failing. This
            ' general tax rate is the default for every line.
            TaxRateL = Val(VelvatixInfo.Fields("TaxRateG").Value & "")
            ' A nonzero value means line prices already include tax. It switches the SalesTax,
            ' Profit and GetNettL formulas in the product branch.
            GSTIncYN = VelvatixInfo.Fields("GSTIncPrice").Value
            InfoRecordSet.MoveFirst()
            '   Get the various values from the info file
            PboDate = InfoRecordSet.Fields("Pbsdate").Value
            ' CDate throws on text it cannot read as a date. The Catch block then rolls back and
            ' returns the "!" message.
            DueDate = CDate(OneDT.Rows(0)("DueDate"))
            PayDate = CDate(OneDT.Rows(0)("PayDate"))
            ' The counters are raised inside the transaction, so a rollback also undoes the number
            ' taken. Str puts a leading space before a positive number, which Trim removes, so
            ' 1041 becomes "1042".
            If EditRec(InfoRecordSet) = False Then
                Throw New System.Exception("Error-Edit " & InfoRecordSet.Name)
            End If
            ' increment the Invoice Number
            InvoiceNo = Val(InfoRecordSet.Fields("InvoiceNo").Value & "") + 1
            InfoRecordSet.Fields("InvoiceNo").Value = Trim(Str(InvoiceNo))
            ' increment the Batch number
            BatchNo = Val(InfoRecordSet.Fields("RecBatchNo").Value & "") + 1
            InfoRecordSet.Fields("RecBatchNo").Value = Trim(Str(BatchNo))
            If UpdateRec(InfoRecordSet) = False Then
                Throw New System.Exception("Error-Update  " & InfoRecordSet.Name)
            End If
            '   Customer code is copied in full
            '   Required to properly identify order to be completed
            CustCode = OneDT.Rows(0)("CustCode")
            ' Val returns 0 for blank text. A zero pack slip means the lines are not matched to
            ' existing order rows (see the WExists test).
            PackSlip = Val(OneDT.Rows(0)("PackSlip"))
            Status = OneDT.Rows(0)("Status")
            Area = OneDT.Rows(0)("Area")
            '   Add new record to the transaction file
            If AddNewRec(rsVelvatixTrans) = False Then
                Throw New System.Exception("Error-AddNew " & rsVelvatixTrans.Name & "-" & errorMessage)
            End If
            ' Look up the credit records to get the latest billto information
            rsCustomer.Seek("=", CustCode)
            If rsCustomer.NoMatch = True Then
                dbe.Rollback()
                wsOut = "Error - No Matching Customer - " & CustCode
                Return wsOut
            End If
            '   Update the tran record
            rsVelvatixTrans.Fields("CustCode").Value = CustCode
            ' A blank BillTo makes the customer bill itself. The value stored here later chooses
            ' the account whose balance takes the unpaid amount.
            If Trim(OneDT.Rows(0)("BillTo")) > " " Then
                rsVelvatixTrans.Fields("Billto").Value = OneDT.Rows(0)("BillTo")
            Else
                rsVelvatixTrans.Fields("Billto").Value = OneDT.Rows(0)("CustCode")
            End If
            ' Get the Name & address from the invoice to update the tran record
            If OneDT.Rows(0)("Name") > "" Then
                rsVelvatixTrans.Fields("Name").Value = OneDT.Rows(0)("Name")
            End If
            If OneDT.Rows(0)("Address1") > "" Then
                rsVelvatixTrans.Fields("Address1").Value = OneDT.Rows(0)("Address1")
            End If
            If OneDT.Rows(0)("Address2") > "" Then
                rsVelvatixTrans.Fields("Address2").Value = OneDT.Rows(0)("Address2")
            End If
            If OneDT.Rows(0)("Address3") > "" Then
                rsVelvatixTrans.Fields("Address3").Value = OneDT.Rows(0)("Address3")
            End If

            '   Get the delivery name and address in the same way
            If OneDT.Rows(0)("DelName") > "" Then
                rsVelvatixTrans.Fields("DelNme").Value = OneDT.Rows(0)("DelName")
            ElseIf Trim(rsCustomer.Fields("Name").Value & " ") > "" Then
                rsVelvatixTrans.Fields("DelNme").Value = Trim$(rsCustomer.Fields("Name").Value & "")
            End If
            ' The delivery address is taken as a whole from one source. If DelAd1 is blank, any
            ' DelAd2 or DelAd3 sent are ignored and all three lines come from the customer row.
            If OneDT.Rows(0)("DelAd1") > "" Then
                If OneDT.Rows(0)("DelAd1") > "" Then
                    rsVelvatixTrans.Fields("DelAd1").Value = OneDT.Rows(0)("DelAd1")
                End If
                If OneDT.Rows(0)("DelAd2") > "" Then
                    rsVelvatixTrans.Fields("DelAd2").Value = OneDT.Rows(0)("DelAd2")
                End If
                If OneDT.Rows(0)("DelAd3") > "" Then
                    rsVelvatixTrans.Fields("DelAd3").Value = OneDT.Rows(0)("DelAd3")
                End If
            Else
                If Trim$(rsCustomer.Fields("Address1").Value & "") > "" Then
                    rsVelvatixTrans.Fields("DelAd1").Value = Trim$(rsCustomer.Fields("Address1").Value & "")
                End If
                If Trim$(rsCustomer.Fields("Address2").Value & "") > "" Then
                    rsVelvatixTrans.Fields("DelAd2").Value = Trim$(rsCustomer.Fields("Address2").Value & "")
                End If
                If Trim$(rsCustomer.Fields("Address3").Value & "") > "" Then
                    ' The postcode is appended to the third line. For example, Address3
                    ' "MELBOURNE" and PCode "3000" give "MELBOURNE 3000".
                    rsVelvatixTrans.Fields("DelAd3").Value = Trim$(rsCustomer.Fields("Address3").Value & "") & " " & Trim$(rsCustomer.Fields("PCode").Value & " ")
                End If
            End If
            If OneDT.Rows(0)("OrderNo") > "" Then
                ' Left cuts the text to the column's defined Size, so longer input is truncated
                ' instead of rejected. The same pattern is used for the other text fields below.
                rsVelvatixTrans.Fields("OrderNo").Value = Left(OneDT.Rows(0)("OrderNo"), rsVelvatixTrans.Fields("OrderNo").Size)
            End If
            rsVelvatixTrans.Fields("PackSlip").Value = Trim(Str(PackSlip))
            If Trim$(rsCustomer.Fields("ABN").Value & "") > "" Then rsVelvatixTrans.Fields("ABN").Value = Left(Trim(rsCustomer.Fields("ABN").Value), rsCustomer.Fields("ABN").Size)
            ' The same "IE" plus invoice number ID is written on every line record, which ties the
            ' lines to this header.
            rsVelvatixTrans.Fields("ID").Value = "IE" & Trim(Str(InvoiceNo))
            rsVelvatixTrans.Fields("InvNo").Value = Trim(Str(InvoiceNo))
            ' Get the Marketing acty code from the credit file to update the tran rec
            If Trim(rsCustomer.Fields("MktCode").Value & "") > "0" Then
                rsVelvatixTrans.Fields("EnterBy").Value = Left(Trim$(rsCustomer.Fields("MktCode").Value), rsVelvatixTrans.Fields("EnterBy").Size)
            End If
            If Trim(OneDT.Rows(0)("SalesMan")) > "" Then rsVelvatixTrans.Fields("SalesMan").Value = Left(OneDT.Rows(0)("SalesMan"), rsVelvatixTrans.Fields("SalesMan").Size)
            rsVelvatixTrans.Fields("TrnType").Value = "IE"
            '   Use values from the invoice record to update the tran record
            If IsDate(OneDT.Rows(0)("DueDate")) Then rsVelvatixTrans.Fields("DueDate").Value = DueDate
            ' The date is stored as formatted text with day, abbreviated month name and four-digit
            ' year, not as a Date value.
            rsVelvatixTrans.Fields("Date").Value = Format(Now.Date, "dd/MMM/yyyy")
            If IsDate(OneDT.Rows(0)("DueDate")) Then rsVelvatixTrans.Fields("ShipDate").Value = DueDate
            rsVelvatixTrans.Fields("Source").Value = "ONLINE"
            rsVelvatixTrans.Fields("BatchNo").Value = Trim(Str(BatchNo))
            rsVelvatixTrans.Fields("VelvatixTime").Value = Now()
            rsVelvatixTrans.Fields("EntryDate").Value = PboDate
            ' UserID is cut to 10 characters and Status to its first character, whatever the field
            ' sizes.
            rsVelvatixTrans.Fields("UserID").Value = Left(OneDT.Rows(0)("UserID"), 10)
            rsVelvatixTrans.Fields("Status").Value = Left(OneDT.Rows(0)("Status"), 1)
            If OneDT.Rows(0)("Reference") > "" Then rsVelvatixTrans.Fields("Reference").Value = Left(OneDT.Rows(0)("Reference"), rsVelvatixTrans.Fields("Reference").Size)
            If OneDT.Rows(0)("Area") > "" Then rsVelvatixTrans.Fields("Area").Value = OneDT.Rows(0)("Area")
            If OneDT.Rows(0)("Courier") > "" Then rsVelvatixTrans.Fields("Courier").Value = Left(OneDT.Rows(0)("Courier"), rsVelvatixTrans.Fields("Courier").Size)
            If OneDT.Rows(0)("ConNote") > "" Then rsVelvatixTrans.Fields("ConNote").Value = Left(OneDT.Rows(0)("ConNote"), rsVelvatixTrans.Fields("ConNote").Size)
            If OneDT.Rows(0)("Cartons") > "" Then rsVelvatixTrans.Fields("Cartons").Value = Left(OneDT.Rows(0)("Cartons"), rsVelvatixTrans.Fields("Cartons").Size)
            If OneDT.Rows(0)("Weight") > "" Then rsVelvatixTrans.Fields("Weight").Value = Left(OneDT.Rows(0)("Weight"), rsVelvatixTrans.Fields("Weight").Size)
            If OneDT.Rows(0)("Message") > "" Then rsVelvatixTrans.Fields("Message").Value = Left(OneDT.Rows(0)("Message"), rsVelvatixTrans.Fields("Message").Size)
            Freight = Val(OneDT.Rows(0)("Freight"))
            ' Per-invoice accumulators start from zero on each call.
            FTaxA = 0
            FTaxB = 0
            FTaxC = 0
            FTaxD = 0
            FTaxE = 0
            FTaxF = 0
            FTaxG = 0
            FTaxH = 0
            CGross = 0
            FStkTotal = 0
            FinChargeTotal = 0
            FLbrTotal = 0
            GrossProfit = 0
            lne = 0

            ' A non-empty CsgnLoc switches on the per-area consignment updates. The area key used
            ' there is the header's Area, not CsgnLoc itself.
            CsgnLoc = Trim$(InfoRecordSet.Fields("CsgnWH").Value & "")
            If InfoRecordSet.Fields("CsgnYN").Value = False Then CsgnLoc = ""
            ' Lines whose Status is "X" are skipped entirely. lne counts only the processed lines,
            ' while each record's lne field is RowIdx + 1, so skipped lines leave gaps in the
            ' numbering.
            For RowIdx = 0 To TwoDT.Rows.Count - 1
                If Trim(TwoDT.Rows(RowIdx)("Status")) <> "X" Then
                    Part = Trim(TwoDT.Rows(RowIdx)("Part"))
                    lne = lne + 1
                    '   Add new record to the tran file
                    If AddNewRec(TranRec) = False Then
                        Throw New System.Exception("Error-AddNew " & TranRec.Name & "-" & errorMessage)
                    End If

                    If OneDT.Rows(0)("OrderNo") > "" Then TranRec.Fields("OrderNo").Value = OneDT.Rows(0)("OrderNo")
                    TranRec.Fields("Reference").Value = CustCode
                    TranRec.Fields("Source").Value = "ONLINE"
                    TranRec.Fields("Status").Value = Left(Status, 1)
                    TranRec.Fields("lne").Value = RowIdx + 1
                    TranRec.Fields("Part").Value = Part
                    TranRec.Fields("Ord").Value = Val(TwoDT.Rows(RowIdx)("Ord"))
                    TranRec.Fields("Supp").Value = Val(TwoDT.Rows(RowIdx)("Supp"))
                    TranRec.Fields("BkOrd").Value = 0
                    ' The back order is recorded only when both the system switch and the
                    ' customer's flag are on. For example, Ord 5 and Supp 3 give BkOrd 2.
                    If InfoRecordSet.Fields("BOSystem").Value = True And rsCustomer.Fields("BkOrd").Value = True Then
                        TranRec.Fields("BkOrd").Value = Val(TwoDT.Rows(RowIdx)("Ord")) - Val(TwoDT.Rows(RowIdx)("Supp"))
                    End If
                    ' Comparing with "0" as text skips blank descriptions and reference parts.
                    If TwoDT.Rows(RowIdx)("Description") > "0" Then
                        TranRec.Fields("Desc").Value = Left$(TwoDT.Rows(RowIdx)("Description"), TranRec.Fields("Desc").Size)
                    End If
                    If TwoDT.Rows(RowIdx)("RefPart") > "0" Then
                        TranRec.Fields("AltPart").Value = Left$(TwoDT.Rows(RowIdx)("RefPart"), TranRec.Fields("AltPart").Size)
                    End If
                    TranRec.Fields("Price").Value = Val(TwoDT.Rows(RowIdx)("Price"))
                    TranRec.Fields("RefPrice").Value = Val(TwoDT.Rows(RowIdx)("RefPrice"))
                    If Trim(TwoDT.Rows(RowIdx)("Disc") & "") > "0" Then TranRec.Fields("Disc").Value = Trim(TwoDT.Rows(RowIdx)("Disc") & "")
                    ' Both prices are stored either way. With a tax rate of 10, an exclusive price
                    ' of 2.00 gives TaxPrice 2.20, and an inclusive price of 2.20 gives
                    ' PreTaxPrice 2.00.
                    If VelvatixInfo.Fields("GSTIncPrice").Value = False Then
                        TranRec.Fields("TaxPrice").Value = Val(TwoDT.Rows(RowIdx)("Price")) * ((100 + TaxRateL) / 100)
                        TranRec.Fields("PreTaxPrice").Value = Val(TwoDT.Rows(RowIdx)("Price"))
                    Else
                        TranRec.Fields("TaxPrice").Value = Val(TwoDT.Rows(RowIdx)("Price"))
                        TranRec.Fields("PreTaxPrice").Value = Val(TwoDT.Rows(RowIdx)("Price")) / ((100 + TaxRateL) / 100)
                    End If
                    TranRec.Fields("DueDate").Value = DueDate
                    TranRec.Fields("ShipDate").Value = DueDate
                    TranRec.Fields("BatchNo").Value = Trim(Str(BatchNo))
                    ' Nett is the supplied quantity times the sent price. For example, Supp 1 at
                    ' 2.00 gives 2.00.
                    TranRec.Fields("Nett").Value = Val(TwoDT.Rows(RowIdx)("Supp")) * Val(TwoDT.Rows(RowIdx)("Price"))
                    ' Every line starts as code "G" at the general rate. A matched product's own
                    ' code may replace it below.
                    TranRec.Fields("TaxCode").Value = "G"
                    TaxRate = TaxRateL
                    TranRec.Fields("TaxRate").Value = TaxRate
                    ' Stays 0 for lines with no product record, so their InStkQty and Hour fields
                    ' get 0.
                    Stock = 0
                    ' A blank part skips all product, consignment, graph and kit updates for this
                    ' line.
                    If Trim(Part) > "0" Then
                        ' Look up the part in the Product file
                        Product.Seek("=", Part)
                        If Product.NoMatch = False Then
                            ' The product row is opened for edit here and saved after its stock
                            ' figures are set. Code "F" switches to TaxRateF, and every other code
                            ' keeps the general rate.
                            If EditRec(Product) = False Then
                                Throw New System.Exception("Error-Edit " & Product.Name & "-" & errorMessage)
                            End If
                            If Product.Fields("TaxCode").Value > "" Then
                                TranRec.Fields("TaxCode").Value = Trim$(Product.Fields("TaxCode").Value & "")
                            End If
                            If TranRec.Fields("TaxCode").Value = "F" Then
                                TaxRate = Val(VelvatixInfo.Fields("TaxRateF").Value & "")
                            End If
                            TranRec.Fields("Cost").Value = Val(Product.Fields("AveCost").Value & "")
                            ' Get the Location from the Product file
                            If Trim$(Product.Fields("Location").Value & "") > "" Then
                                TranRec.Fields("Location").Value = Left$(Product.Fields("Location").Value & "", TranRec.Fields("Location").Size)
                            End If
                            ' Get the Group code from the Product file
                            If Trim$(Product.Fields("GrpCode").Value & "") > "" Then
                                TranRec.Fields("GrpCode").Value = Left$(Product.Fields("GrpCode").Value & "", TranRec.Fields("GrpCode").Size)
                            End If
                            ' Get the Sub-Group code from the Product file
                            If Trim$(Product.Fields("SubGroup").Value & "") > "" Then
                                TranRec.Fields("SubGroup").Value = Left$(Product.Fields("SubGroup").Value & "", TranRec.Fields("SubGroup").Size)
                            End If
                            ' Exclusive prices: Nett 2.00 at 10 gives SalesTax 0.20, and GetNettL
                            ' is 2.00. Inclusive prices: Nett 2.20 gives SalesTax (2.20 / 1.1) ×
                            ' 10 / 100 = 0.20, and GetNettL is 2.20 / 1.1 = 2.00, using the
                            ' general rate.
                            If GSTIncYN = 0 Then
                                TranRec.Fields("SalesTax").Value = TranRec.Fields("Nett").Value * TaxRate / 100
                                TranRec.Fields("Profit").Value = TranRec.Fields("Supp").Value * (TranRec.Fields("Price").Value - TranRec.Fields("Cost").Value)
                                GetNettL = TranRec.Fields("Nett").Value
                            Else
                                TranRec.Fields("SalesTax").Value = ((TranRec.Fields("Nett").Value / ((100 + TaxRate) / 100)) * TaxRate) / 100
                                TranRec.Fields("Profit").Value = TranRec.Fields("Supp").Value * (TranRec.Fields("Price").Value - TranRec.Fields("Cost").Value) - TranRec.Fields("SalesTax").Value
                                GetNettL = TranRec.Fields("Nett").Value / ((100 + TaxRateL) / 100)
                            End If
                            TranRec.Fields("GST").Value = TranRec.Fields("SalesTax").Value
                            ' Profit is added as the pre-tax value minus average cost times
                            ' quantity. For example, GetNettL 2.00, AveCost 1.20 and Supp 1 add
                            ' 0.80.
                            Product.Fields("SalQtyMtd").Value = Val(Product.Fields("SalQtyMtd").Value & "") + Val(TwoDT.Rows(RowIdx)("Supp"))
                            Product.Fields("SalQtyYtd").Value = Val(Product.Fields("SalQtyYtd").Value & "") + Val(TwoDT.Rows(RowIdx)("Supp"))
                            Product.Fields("SalValMtd").Value = Val(Product.Fields("SalValMtd").Value & "") + GetNettL
                            Product.Fields("SalValYtd").Value = Val(Product.Fields("SalValYtd").Value & "") + GetNettL
                            Product.Fields("PftValMtd").Value = Val(Product.Fields("PftValMtd").Value & "") + GetNettL - Val(Product.Fields("AveCost").Value & "") * Val(TwoDT.Rows(RowIdx)("Supp"))
                            Product.Fields("PftValYtd").Value = Val(Product.Fields("PftValYtd").Value & "") + GetNettL - Val(Product.Fields("AveCost").Value & "") * Val(TwoDT.Rows(RowIdx)("Supp"))
                            ' The percentage is recomputed from the running totals. Sales of 200
                            ' with profit 50 give 25. Zero sales leave it at 0, which avoids
                            ' dividing by zero.
                            salesVal = Val(Product.Fields("SalValMtd").Value & "")
                            profitVal = Val(Product.Fields("PftValMtd").Value & "")
                            profitPc = 0
                            If salesVal <> 0 Then profitPc = profitVal * 100 / salesVal
                            Product.Fields("PftPcMtd").Value = profitPc
                            salesVal = Val(Product.Fields("SalValYtd").Value & "")
                            profitVal = Val(Product.Fields("PftValYtd").Value & "")
                            profitPc = 0
                            If salesVal <> 0 Then profitPc = profitVal * 100 / salesVal
                            Product.Fields("PftPcYtd").Value = profitPc
                            If IsDate(OneDT.Rows(0)("duedate")) Then Product.Fields("LSaleDate").Value = DueDate
                            ' The first-sale date is set only while the field does not yet hold a
                            ' date.
                            If Not IsDate(Product.Fields("FSaleDate").Value & "") And IsDate(OneDT.Rows(0)("duedate")) Then Product.Fields("FSaleDate").Value = DueDate
                            Product.Fields("LastModified").Value = PboDate
                            ' The part's row for the header's area is updated, or created with
                            ' that part and area when the Seek finds none.
                            If CsgnLoc > "" Then
                                rstProdCsgn.Seek("=", Part, Area)
                                If rstProdCsgn.NoMatch = False Then
                                    If EditRec(rstProdCsgn) = False Then Throw New System.Exception("Error-Edit " & rstProdCsgn.Name & "-" & errorMessage)
                                Else
                                    If AddNewRec(rstProdCsgn) = False Then Throw New System.Exception("Error-AddNew " & rstProdCsgn.Name & "-" & errorMessage)
                                    rstProdCsgn.Fields("Part").Value = Part
                                    rstProdCsgn.Fields("Area").Value = Area
                                End If

                                ' A new or zero-cost area row takes its costs from the product, so
                                ' the value lines below have a cost to multiply by.
                                If Val(rstProdCsgn.Fields("AveCost").Value & "") = 0 And Val(Product.Fields("AveCost").Value & "") > 0 Then
                                    rstProdCsgn.Fields("AveCost").Value = Val(Product.Fields("AveCost").Value & "")
                                End If
                                If Val(rstProdCsgn.Fields("LastCost").Value & "") = 0 And Val(Product.Fields("LastCost").Value & "") > 0 Then
                                    rstProdCsgn.Fields("LastCost").Value = Val(Product.Fields("LastCost").Value & "")
                                End If
                                rstProdCsgn.Fields("SalQtyMtd").Value = Val(rstProdCsgn.Fields("SalQtyMtd").Value & "") + Val(TwoDT.Rows(RowIdx)("Supp"))
                                rstProdCsgn.Fields("SalQtyYtd").Value = Val(rstProdCsgn.Fields("SalQtyYtd").Value & "") + Val(TwoDT.Rows(RowIdx)("Supp"))
                                rstProdCsgn.Fields("SalValMtd").Value = Val(rstProdCsgn.Fields("SalValMtd").Value & "") + GetNettL
                                rstProdCsgn.Fields("SalValYtd").Value = Val(rstProdCsgn.Fields("SalValYtd").Value & "") + GetNettL
                                rstProdCsgn.Fields("PftValMtd").Value = Val(rstProdCsgn.Fields("PftValMtd").Value & "") + GetNettL - Val(Product.Fields("AveCost").Value & "") * Val(TwoDT.Rows(RowIdx)("Supp"))
                                rstProdCsgn.Fields("PftValYtd").Value = Val(rstProdCsgn.Fields("PftValYtd").Value & "") + GetNettL - Val(Product.Fields("AveCost").Value & "") * Val(TwoDT.Rows(RowIdx)("Supp"))
                                ' For example, InStkQty 10, Supp 3 and CustOrdQty 4 give InStkQty
                                ' 7 and LocalQty 3. The values are those quantities times the
                                ' row's AveCost.
                                rstProdCsgn.Fields("InStkQty").Value = Val(rstProdCsgn.Fields("InStkQty").Value & "") - Val(TwoDT.Rows(RowIdx)("Supp"))
                                rstProdCsgn.Fields("InStkVal").Value = Val(rstProdCsgn.Fields("InStkQty").Value & "") * Val(rstProdCsgn.Fields("AveCost").Value & "")
                                rstProdCsgn.Fields("LocalQty").Value = Val(rstProdCsgn.Fields("InStkQty").Value & "") - Val(rstProdCsgn.Fields("CustOrdQty").Value & "")
                                rstProdCsgn.Fields("LocalVal").Value = Val(rstProdCsgn.Fields("LocalQty").Value & "") * Val(rstProdCsgn.Fields("AveCost").Value & "")
                                rstProdCsgn.Fields("LSaleDate").Value = PboDate
                                If Not IsDate(rstProdCsgn.Fields("FSaleDate").Value) Then
                                    rstProdCsgn.Fields("FSaleDate").Value = PboDate
                                End If
                                If UpdateRec(rstProdCsgn) = False Then
                                    Throw New System.Exception("Error-Update " & rstProdCsgn.Name & "-" & errorMessage)
                                End If
                                ' The area row is saved first. The product's quantities are then
                                ' taken from the two helper calls, not reduced by Supp as in the
                                ' branch without consignment.
                                Product.Fields("LocalQty").Value = calcLocalQty(Part, Product, InfoRecordSet, rstProdCsgn) - Val(Product.Fields("CustOrdQty").Value & "")
                                Product.Fields("InStkQty").Value = addCsgn(Part, db)
                            Else
                                ' Without consignment, stock drops by the supplied quantity, and
                                ' the free quantity is stock minus quantities still on customer
                                ' orders.
                                Product.Fields("InStkQty").Value = Val(Product.Fields("InStkQty").Value & "") - Val(TwoDT.Rows(RowIdx)("Supp"))
                                Product.Fields("LocalQty").Value = Val(Product.Fields("InStkQty").Value & "") - Val(Product.Fields("CustOrdQty").Value & "")
                            End If
                            ' The line records the product's free quantity left after this sale.
                            TranRec.Fields("WHQty").Value = Val(Product.Fields("LocalQty").Value & "")
                            Product.Fields("LocalVal").Value = Val(Product.Fields("LocalQty").Value & "") * Val(Product.Fields("AveCost").Value & "")
                            Product.Fields("InStkVal").Value = Val(Product.Fields("InStkQty").Value & "") * Val(Product.Fields("AveCost").Value & "")
                            Stock = Val(Product.Fields("InStkQty").Value & "")
                            If UpdateRec(Product) = False Then
                                Throw New System.Exception("Error-Update " & Product.Name & "-" & errorMessage)
                            End If
                            ' The product's monthly row is keyed by part, year and month of
                            ' DueDate (month 1 to 12). A missing row is created with zero totals
                            ' before the sale is added.
                            yr = Year(DueDate)
                            pd = Month(DueDate)
                            rstProdGrph.Seek("=", Part, yr, pd)
                            If rstProdGrph.NoMatch = False Then
                                If EditRec(rstProdGrph) = False Then
                                    Throw New System.Exception("Error-Edit " & rstProdGrph.Name & "-" & errorMessage)
                                End If
                            Else
                                If AddNewRec(rstProdGrph) = False Then
                                    Throw New System.Exception("Error-Edit " & rstProdGrph.Name & "-" & errorMessage)
                                End If
                                rstProdGrph.Fields("Part").Value = Part
                                rstProdGrph.Fields("Year").Value = yr
                                rstProdGrph.Fields("Month").Value = pd
                            End If
                            rstProdGrph.Fields("SalesQty").Value = Val(rstProdGrph.Fields("SalesQty").Value & "") + Val(TwoDT.Rows(RowIdx)("Supp"))
                            rstProdGrph.Fields("SalesVal").Value = Val(rstProdGrph.Fields("SalesVal").Value & "") + GetNettL
                            rstProdGrph.Fields("ProfitVal").Value = Val(rstProdGrph.Fields("ProfitVal").Value & "") + GetNettL - Val(Product.Fields("AveCost").Value & "") * Val(TwoDT.Rows(RowIdx)("Supp"))
                            If UpdateRec(rstProdGrph) = False Then
                                Throw New System.Exception("Error-Edit " & rstProdGrph.Name & "-" & errorMessage)
                            End If
                            ' The same monthly totals are also kept per area when consignment is
                            ' on.
                            If CsgnLoc > "" Then
                                yr = Year(DueDate)
                                pd = Month(DueDate)
                                rstCsgnGrph.Seek("=", Part, Area, yr, pd)
                                If rstCsgnGrph.NoMatch = False Then
                                    If EditRec(rstCsgnGrph) = False Then
                                        Throw New System.Exception("Error-Edit " & rstCsgnGrph.Name & "-" & errorMessage)
                                    End If
                                Else
                                    If AddNewRec(rstCsgnGrph) = False Then
                                        Throw New System.Exception("Error-Edit " & rstCsgnGrph.Name & "-" & errorMessage)
                                    End If
                                    rstCsgnGrph.Fields("Part").Value = Part
                                    rstCsgnGrph.Fields("Area").Value = Area
                                    rstCsgnGrph.Fields("Year").Value = yr
                                    rstCsgnGrph.Fields("Month").Value = pd
                                End If
                                rstCsgnGrph.Fields("SalesQty").Value = Val(rstCsgnGrph.Fields("SalesQty").Value & "") + Val(TwoDT.Rows(RowIdx)("Supp"))
                                rstCsgnGrph.Fields("SalesVal").Value = Val(rstCsgnGrph.Fields("SalesVal").Value & "") + GetNettL
                                rstCsgnGrph.Fields("ProfitVal").Value = Val(rstCsgnGrph.Fields("ProfitVal").Value & "") + GetNettL - Val(Product.Fields("AveCost").Value & "") * Val(TwoDT.Rows(RowIdx)("Supp"))
                                If UpdateRec(rstCsgnGrph) = False Then
                                    Throw New System.Exception("Error-Edit " & rstCsgnGrph.Name & "-" & errorMessage)
                                End If
                            End If
                            ' Update the product kits
                            If UpdateProductKits(Area, db, TranRec) <> "Success" Then
                                Throw New System.Exception("Error in Product Kits Update")
                            End If
                        End If
                    End If
                    ' Blank or out-of-range codes count as "G". For example, an empty code sorts
                    ' before "A" and lands in FTaxG.
                    mTaxCode = Trim(TranRec.Fields("TaxCode").Value)
                    If mTaxCode < "A" Or mTaxCode > "H" Then mTaxCode = "G"
                    If mTaxCode = "A" Then FTaxA = FTaxA + GetNettL
                    If mTaxCode = "B" Then FTaxB = FTaxB + GetNettL
                    If mTaxCode = "C" Then FTaxC = FTaxC + GetNettL
                    If mTaxCode = "D" Then FTaxD = FTaxD + GetNettL
                    If mTaxCode = "E" Then FTaxE = FTaxE + GetNettL
                    If mTaxCode = "F" Then FTaxF = FTaxF + GetNettL
                    If mTaxCode = "G" Then FTaxG = FTaxG + GetNettL
                    If mTaxCode = "H" Then FTaxH = FTaxH + GetNettL
                    ' Parts total, gross value and gross profit are summed from every processed
                    ' line for the header. Lines skipped by the product branch still add the
                    ' current GetNettL.
                    FStkTotal = FStkTotal + GetNettL
                    TranRec.Fields("PartsLabour").Value = "P"
                    TranRec.Fields("InStkQty").Value = Stock
                    TranRec.Fields("Hour").Value = Stock
                    CGross = CGross + GetNettL
                    GrossProfit = GrossProfit + Val(TranRec.Fields("Profit").Value & "")
                    FLbrTotal = FLbrTotal + Val(TranRec.Fields("nett").Value & "")
                    FinChargeTotal = FinChargeTotal + Val(TranRec.Fields("SalesTax").Value & "")
                    ' ID, InvNo and TrnType match the header, so the line can be found by invoice.
                    TranRec.Fields("ID").Value = "IE" & Trim(Str(InvoiceNo))
                    TranRec.Fields("InvNo").Value = Trim(Str(InvoiceNo))
                    TranRec.Fields("TrnType").Value = "IE"
                    TranRec.Fields("Hour").Value = Hour(Now())
                    '   update tranfile with other fields
                    If OneDT.Rows(0)("UserID") > "" Then
                        TranRec.Fields("UserID").Value = Left(OneDT.Rows(0)("UserID"), TranRec.Fields("UserID").Size)
                    End If
                    If Trim(OneDT.Rows(0)("SalesMan")) > "" Then
                        TranRec.Fields("Salesman").Value = Left(OneDT.Rows(0)("Salesman"), 10)
                    End If
                    If PackSlip > 0 Then TranRec.Fields("PackSlip").Value = Trim(Str(PackSlip))
                    TranRec.Fields("EnteredFrom").Value = "IE"
                    If OneDT.Rows(0)("Area") > "" Then TranRec.Fields("FromArea").Value = Left(OneDT.Rows(0)("Area"), TranRec.Fields("FromArea").Size)
                    ' The line is saved before any pack-slip or back-order handling.
                    If UpdateRec(TranRec) = False Then
                        Throw New System.Exception("Error-Update " & TranRec.Name & "-" & errorMessage)
                    End If
                    WExists = False
                    ' Matching to an order row needs both a line UID and a header pack slip.
                    ' WExists then asks for the pack-slip cleanup after the header is saved.
                    If Val(TwoDT.Rows(RowIdx)("UID")) > 0 And Val(OneDT.Rows(0)("PackSlip")) > 0 Then
                        WExists = True
                        ' The line's UID is looked up in the orders database's StkTrans, which
                        ' holds the original order line.
                        orderTranRec.Seek("=", Val(TwoDT.Rows(RowIdx)("UID")))
                        If orderTranRec.NoMatch = True Then
                            AddNewRec(rsCOInv)
                        Else
                            ' The slip's customer invoice row for this part; without one a row is added.
                            Dim coinvQd As DAO.QueryDef = db.CreateQueryDef("", "PARAMETERS pPackSlip Text ( 255 ), pPart Text ( 255 ); SELECT * FROM COInv WHERE PackSlip = pPackSlip AND Part = pPart")
                            coinvQd.Parameters("pPackSlip").Value = OneDT.Rows(0)("PackSlip")
                            coinvQd.Parameters("pPart").Value = Trim(TwoDT.Rows(RowIdx)("Part"))
                            rsCOInv.Close()
                            rsCOInv = coinvQd.OpenRecordset()
                            If rsCOInv.EOF Then AddNewRec(rsCOInv) Else EditRec(rsCOInv)
                        End If
                        ' Update the customer invoice file with the latest info
                        If OneDT.Rows(0)("CustCode") > "" Then rsCOInv.Fields("CustCode").Value = OneDT.Rows(0)("CustCode")
                        If OneDT.Rows(0)("PackSlip") > "" Then rsCOInv.Fields("PackSlip").Value = OneDT.Rows(0)("PackSlip")

                        If OneDT.Rows(0)("OrderNo") > "" Then rsCOInv.Fields("OrderNumber").Value = OneDT.Rows(0)("OrderNo")
                        If Trim(Str(InvoiceNo)) > "" Then rsCOInv.Fields("InvoiceNumber").Value = Trim(Str(InvoiceNo))
                        If TwoDT.Rows(RowIdx)("Part") > "" Then rsCOInv.Fields("Part").Value = Trim(TwoDT.Rows(RowIdx)("Part"))
                        ' The description is marked with a trailing "*" before truncation. For
                        ' example, "WIDGET" becomes "WIDGET*".
                        If TwoDT.Rows(RowIdx)("Description") > "" Then rsCOInv.Fields("Description").Value = Left(Trim(TwoDT.Rows(RowIdx)("Description")) & "*", rsCOInv.Fields("Description").Size)
                        If TwoDT.Rows(RowIdx)("RefPart") > "" Then rsCOInv.Fields("CustomerPart").Value = TwoDT.Rows(RowIdx)("RefPart")
                        If IsDate(DueDate) Then rsCOInv.Fields("DateOrdered").Value = DueDate
                        ' Ordered quantity and price come from the original order row when one was
                        ' found, and otherwise from the sent line. Supplied quantity and price
                        ' always come from the sent line.
                        rsCOInv.Fields("QtyOrdered").Value = Val(If(orderTranRec.NoMatch, TwoDT.Rows(RowIdx)("Ord"), orderTranRec.Fields("Ord").Value) & "")
                        rsCOInv.Fields("QtySupplied").Value = Val(TwoDT.Rows(RowIdx)("Supp") & "")
                        rsCOInv.Fields("PriceOrdered").Value = Val(If(orderTranRec.NoMatch, TwoDT.Rows(RowIdx)("Price"), orderTranRec.Fields("Price").Value) & "")
                        rsCOInv.Fields("PriceSupplied").Value = Val(TwoDT.Rows(RowIdx)("Price") & "")
                        ' This is zero-based, unlike the stock line's lne, which is RowIdx + 1.
                        rsCOInv.Fields("Lne").Value = RowIdx
                        UpdateRec(rsCOInv)
                        ' The product is sought again because later Seeks may have moved the
                        ' cursor. Both the product and the original order row must exist for the
                        ' commitment updates.
                        Product.Seek("=", Part)
                        If Product.NoMatch = False And orderTranRec.NoMatch = False Then
                            ' LQty is the quantity taken off outstanding customer orders. It is
                            ' Supp by default, but the whole original Ord when the customer has no
                            ' back orders or the back-order system is on. Negative values become
                            ' 0.
                            LQty = Val(TwoDT.Rows(RowIdx)("Supp"))
                            If rsCustomer.Fields("BkOrd").Value = False Or InfoRecordSet.Fields("BOSystem").Value = True Then LQty = Val(orderTranRec.Fields("Ord").Value & "")
                            If LQty < 0 Then LQty = 0
                            EditRec(Product)
                            ' For example, CustOrdQty 8 and LQty 5 leave 3, and the order value
                            ' drops by 5 × price. The free quantity is then recomputed from the
                            ' helper.
                            Product.Fields("CustOrdQty").Value = Val(Product.Fields("CustOrdQty").Value & "") - LQty
                            Product.Fields("CustOrdVal").Value = Val(Product.Fields("CustOrdVal").Value & "") - LQty * Val(TwoDT.Rows(RowIdx)("Price"))
                            Product.Fields("LocalQty").Value = calcLocalQty(Part, Product, InfoRecordSet, rstProdCsgn) - Val(Product.Fields("CustOrdQty").Value & "")
                            Product.Fields("LocalVal").Value = Product.Fields("LocalQty").Value * Val(Product.Fields("AveCost").Value & "")
                            UpdateRec(Product)
                            ' The part's area row gets the same commitment reduction, and is
                            ' created if missing.
                            If CsgnLoc > "" Then
                                rstProdCsgn.Seek("=", Part, Area)
                                If rstProdCsgn.NoMatch = False Then
                                    If EditRec(rstProdCsgn) = False Then
                                        Throw New System.Exception("Error-Edit " & rstProdCsgn.Name & "-" & errorMessage)
                                    End If
                                Else
                                    If AddNewRec(rstProdCsgn) = False Then
                                        Throw New System.Exception("Error-AddNew " & rstProdCsgn.Name & "-" & errorMessage)
                                    End If
                                    rstProdCsgn.Fields("Part").Value = Part
                                    rstProdCsgn.Fields("Area").Value = Area
                                End If
                                rstProdCsgn.Fields("CustOrdQty").Value = Val(rstProdCsgn.Fields("CustOrdQty").Value & "") - LQty
                                rstProdCsgn.Fields("CustOrdVal").Value = Val(rstProdCsgn.Fields("CustOrdVal").Value & "") - LQty * Val(TwoDT.Rows(RowIdx)("Price"))
                                rstProdCsgn.Fields("LocalQty").Value = Val(rstProdCsgn.Fields("InStkQty").Value & "") - Val(rstProdCsgn.Fields("CustOrdQty").Value & "")
                                rstProdCsgn.Fields("LocalVal").Value = Val(rstProdCsgn.Fields("LocalQty").Value & "") * Val(rstProdCsgn.Fields("AveCost").Value & "")
                                UpdateRec(rstProdCsgn)
                            End If
                            ' Without the back-order system, the original order row is cut back by
                            ' LQty and kept as an open order. Supp is set equal to the remaining
                            ' Ord, and Nett is recomputed at the row's price.
                            If InfoRecordSet.Fields("BOSystem").Value = False Then
                                EditRec(orderTranRec)
                                orderTranRec.Fields("Ord").Value = Val(orderTranRec.Fields("Ord").Value & "") - LQty
                                If orderTranRec.Fields("Ord").Value - LQty < 0 Then orderTranRec.Fields("Ord").Value = 0
                                orderTranRec.Fields("Supp").Value = orderTranRec.Fields("Ord").Value
                                orderTranRec.Fields("Nett").Value = orderTranRec.Fields("Supp").Value * orderTranRec.Fields("Price").Value
                                UpdateRec(orderTranRec)
                            Else
                                ' With the back-order system, the shortfall Ord − Supp of the sent
                                ' line decides the fate of the original order row. For example,
                                ' Ord 5 and Supp 3 leave a back order of 2.
                                BkOrdQty = Val(TwoDT.Rows(RowIdx)("Ord")) - Val(TwoDT.Rows(RowIdx)("Supp"))
                                If BkOrdQty < 0 Then BkOrdQty = 0
                                If BkOrdQty > 0 Then
                                    EditRec(orderTranRec)
                                    ' The order row becomes a back order under this invoice
                                    ' number. Nett is the back-ordered quantity times the row's
                                    ' price, and the product's and area's back-order totals rise
                                    ' by the same amount.
                                    orderTranRec.Fields("TrnType").Value = "BO"
                                    orderTranRec.Fields("ID").Value = "BO" & Trim(Str(InvoiceNo))
                                    orderTranRec.Fields("Ord").Value = 0
                                    orderTranRec.Fields("Supp").Value = 0
                                    orderTranRec.Fields("BkOrd").Value = BkOrdQty
                                    orderTranRec.Fields("Nett").Value = orderTranRec.Fields("BkOrd").Value * orderTranRec.Fields("Price").Value
                                    EditRec(Product)
                                    Product.Fields("BkOrdQty").Value = Val(Product.Fields("BkOrdQty").Value & "") + BkOrdQty
                                    Product.Fields("BkOrdVal").Value = Val(Product.Fields("BkOrdVal").Value & "") + BkOrdQty * Val(TwoDT.Rows(RowIdx)("Price"))
                                    UpdateRec(Product)
                                    If CsgnLoc > "" Then
                                        rstProdCsgn.Seek("=", Part, Area)
                                        If rstProdCsgn.NoMatch = False Then
                                            If EditRec(rstProdCsgn) = False Then
                                                Throw New System.Exception("Error-Edit " & rstProdCsgn.Name & "-" & errorMessage)
                                            End If
                                        Else
                                            If AddNewRec(rstProdCsgn) = False Then
                                                Throw New System.Exception("Error-AddNew " & rstProdCsgn.Name & "-" & errorMessage)
                                            End If
                                            rstProdCsgn.Fields("Part").Value = Part
                                            rstProdCsgn.Fields("Area").Value = Area
                                        End If
                                        rstProdCsgn.Fields("BkOrdQty").Value = Val(rstProdCsgn.Fields("BkOrdQty").Value & "") + BkOrdQty
                                        rstProdCsgn.Fields("BkOrdVal").Value = Val(rstProdCsgn.Fields("BkOrdVal").Value & "") + BkOrdQty * Val(TwoDT.Rows(RowIdx)("Price"))
                                        If UpdateRec(rstProdCsgn) = False Then
                                            Throw New System.Exception("Error-Update " & rstProdCsgn.Name & "-" & errorMessage)
                                        End If
                                    End If
                                    UpdateRec(orderTranRec)
                                Else
                                    ' Fully supplied lines zero the original order row instead of
                                    ' deleting it. The pack-slip cleanup at the end deletes rows
                                    ' whose Ord is 0.
                                    EditRec(orderTranRec)
                                    orderTranRec.Fields("Ord").Value = 0
                                    orderTranRec.Fields("Supp").Value = 0
                                    orderTranRec.Fields("BkOrd").Value = 0
                                    orderTranRec.Fields("Nett").Value = 0
                                    UpdateRec(orderTranRec)
                                End If
                            End If
                        End If
                    Else ' ---  Start of BO Order
                        ' Lines not tied to an order row create a new back-order row in the orders
                        ' database. This happens only when both back-order flags are on and
                        ' something is short. For example, Ord 5 and Supp 3 give BkOrd 2 and Nett
                        ' 2 × Price.
                        If InfoRecordSet.Fields("BOSystem").Value = True And rsCustomer.Fields("BkOrd").Value = True Then
                            BkOrdQty = Val(TwoDT.Rows(RowIdx)("Ord")) - Val(TwoDT.Rows(RowIdx)("Supp"))
                            If BkOrdQty < 0 Then BkOrdQty = 0
                            If BkOrdQty > 0 Then
                                AddNewRec(orderTranRec)
                                orderTranRec.Fields("TrnType").Value = "BO"
                                orderTranRec.Fields("ID").Value = "BO" & Trim(Str(InvoiceNo))
                                orderTranRec.Fields("Reference").Value = CustCode
                                If TwoDT.Rows(RowIdx)("Part") > "0" Then
                                    orderTranRec.Fields("Part").Value = Trim(Left(TwoDT.Rows(RowIdx)("Part"), orderTranRec.Fields("Part").Size))
                                End If
                                If OneDT.Rows(0)("OrderNo") > "" Then orderTranRec.Fields("OrderNo").Value = OneDT.Rows(0)("OrderNo")
                                orderTranRec.Fields("InvNo").Value = Trim(Str(InvoiceNo))
                                orderTranRec.Fields("Hour").Value = Hour(Now())
                                orderTranRec.Fields("Source").Value = "ONLINE"
                                orderTranRec.Fields("Status").Value = Left(Status, 1)
                                orderTranRec.Fields("Supp").Value = Val(TwoDT.Rows(RowIdx)("Supp"))
                                If TwoDT.Rows(RowIdx)("Description") > "0" Then
                                    orderTranRec.Fields("Desc").Value = Left$(TwoDT.Rows(RowIdx)("Description"), orderTranRec.Fields("Desc").Size)
                                End If
                                If TwoDT.Rows(RowIdx)("RefPart") > "0" Then
                                    orderTranRec.Fields("AltPart").Value = Left$(TwoDT.Rows(RowIdx)("RefPart"), orderTranRec.Fields("AltPart").Size)
                                End If
                                orderTranRec.Fields("DueDate").Value = DueDate
                                orderTranRec.Fields("ShipDate").Value = DueDate
                                orderTranRec.Fields("BatchNo").Value = Trim(Str(BatchNo))
                                ' The new back-order row is written with KitUpdated already True.
                                orderTranRec.Fields("KitUpdated").Value = True
                                orderTranRec.Fields("lne").Value = RowIdx + 1
                                If OneDT.Rows(0)("UserID") > "" Then
                                    orderTranRec.Fields("UserID").Value = Left(OneDT.Rows(0)("UserID"), orderTranRec.Fields("UserID").Size)
                                End If
                                If Trim(OneDT.Rows(0)("SalesMan")) > "" Then
                                    orderTranRec.Fields("Salesman").Value = Left(OneDT.Rows(0)("Salesman"), 10)
                                End If
                                If PackSlip > 0 Then orderTranRec.Fields("PackSlip").Value = Trim(Str(PackSlip))
                                orderTranRec.Fields("EnteredFrom").Value = "IE"
                                If OneDT.Rows(0)("Area") > "" Then orderTranRec.Fields("FromArea").Value = Left(OneDT.Rows(0)("Area"), orderTranRec.Fields("FromArea").Size)
                                orderTranRec.Fields("Ord").Value = 0
                                orderTranRec.Fields("Supp").Value = 0
                                orderTranRec.Fields("BkOrd").Value = BkOrdQty
                                orderTranRec.Fields("Price").Value = Val(TwoDT.Rows(RowIdx)("Price"))
                                orderTranRec.Fields("RefPrice").Value = Val(TwoDT.Rows(RowIdx)("RefPrice"))
                                orderTranRec.Fields("Nett").Value = BkOrdQty * orderTranRec.Fields("Price").Value
                                EditRec(Product)
                                Product.Fields("BkOrdQty").Value = Val(Product.Fields("BkOrdQty").Value & "") + BkOrdQty
                                Product.Fields("BkOrdVal").Value = Val(Product.Fields("BkOrdVal").Value & "") + BkOrdQty * Val(TwoDT.Rows(RowIdx)("Price"))
                                UpdateRec(Product)
                                If CsgnLoc > "" Then
                                    rstProdCsgn.Seek("=", Part, Area)
                                    If rstProdCsgn.NoMatch = False Then
                                        If EditRec(rstProdCsgn) = False Then
                                            Throw New System.Exception("Error-Edit " & rstProdCsgn.Name & "-" & errorMessage)
                                        End If
                                    Else
                                        If AddNewRec(rstProdCsgn) = False Then
                                            Throw New System.Exception("Error-AddNew " & rstProdCsgn.Name & "-" & errorMessage)
                                        End If
                                        rstProdCsgn.Fields("Part").Value = Part
                                        rstProdCsgn.Fields("Area").Value = Area
                                    End If
                                    rstProdCsgn.Fields("BkOrdQty").Value = Val(rstProdCsgn.Fields("BkOrdQty").Value & "") + BkOrdQty
                                    rstProdCsgn.Fields("BkOrdVal").Value = Val(rstProdCsgn.Fields("BkOrdVal").Value & "") + BkOrdQty * Val(TwoDT.Rows(RowIdx)("Price"))
                                    If UpdateRec(rstProdCsgn) = False Then
                                        Throw New System.Exception("Error-Update " & rstProdCsgn.Name & "-" & errorMessage)
                                    End If
                                End If
                                UpdateRec(orderTranRec)
                            End If
                        End If
                    End If   ' End of BO Order
                End If
            Next RowIdx
            ' Period and year come from the Info table's current period, not from the due date.
            rsVelvatixTrans.Fields("Period").Value = Val(InfoRecordSet.Fields("PeriodNo").Value & "")
            rsVelvatixTrans.Fields("Year").Value = Val(InfoRecordSet.Fields("YearNo").Value & "")
            rsVelvatixTrans.Fields("EnteredFrom").Value = "IE"
            rsVelvatixTrans.Fields("TaxA").Value = FTaxA
            rsVelvatixTrans.Fields("TaxB").Value = FTaxB
            rsVelvatixTrans.Fields("TaxC").Value = FTaxC
            rsVelvatixTrans.Fields("TaxD").Value = FTaxD
            rsVelvatixTrans.Fields("TaxE").Value = FTaxE
            rsVelvatixTrans.Fields("TaxF").Value = FTaxF
            rsVelvatixTrans.Fields("TaxG").Value = FTaxG
            rsVelvatixTrans.Fields("TaxH").Value = FTaxH
            rsVelvatixTrans.Fields("Parts").Value = FStkTotal
            rsVelvatixTrans.Fields("Labour").Value = 0
            rsVelvatixTrans.Fields("Items").Value = lne
            ' COGS is gross value minus gross profit. For example, 100 of sales with 30 profit
            ' gives 70.
            rsVelvatixTrans.Fields("Profit").Value = GrossProfit       ' Gross profit on entire order
            rsVelvatixTrans.Fields("Received").Value = Val(OneDT.Rows(0)("Paid"))  ' Cash up front
            ' Subtotal, GST and Total are taken as sent by the caller, not rebuilt from the line
            ' totals.
            rsVelvatixTrans.Fields("SubTotal").Value = Val(OneDT.Rows(0)("SubTotal"))
            rsVelvatixTrans.Fields("COGS").Value = CGross - GrossProfit  ' Cost of goods sold
            rsVelvatixTrans.Fields("NSCOGS").Value = 0
            rsVelvatixTrans.Fields("Freight").Value = Freight
            rsVelvatixTrans.Fields("GST").Value = Val(OneDT.Rows(0)("GST"))  ' Gst Charged at time of invoicing
            rsVelvatixTrans.Fields("SalesTax").Value = Val(OneDT.Rows(0)("GST")) ' Total GST
            rsVelvatixTrans.Fields("Total").Value = Val(OneDT.Rows(0)("Total"))
            rsVelvatixTrans.Fields("Paid").Value = Val(OneDT.Rows(0)("Paid"))
            rsVelvatixTrans.Fields("Tendered").Value = Val(OneDT.Rows(0)("Tendered"))
            rsVelvatixTrans.Fields("Change").Value = Val(OneDT.Rows(0)("Change"))  ' Cash up front cash back
            ' For example, Total 2.20 with Paid 0 leaves 2.20 unpaid. That amount is posted to the
            ' bill-to account below.
            rsVelvatixTrans.Fields("Unpaid").Value = rsVelvatixTrans.Fields("Total").Value - rsVelvatixTrans.Fields("Paid").Value
            If Trim(OneDT.Rows(0)("InvoicedBy")) > "" Then rsVelvatixTrans.Fields("InvoicedBy").Value = Left(OneDT.Rows(0)("InvoicedBy"), rsVelvatixTrans.Fields("InvoicedBy").Size)
            If Trim(OneDT.Rows(0)("PackedBy")) > "" Then rsVelvatixTrans.Fields("PackedBy").Value = Left(OneDT.Rows(0)("PackedBy"), rsVelvatixTrans.Fields("PackedBy").Size)
            If Trim(OneDT.Rows(0)("CheckedBy")) > "" Then rsVelvatixTrans.Fields("CheckedBy").Value = Left(OneDT.Rows(0)("CheckedBy"), rsVelvatixTrans.Fields("CheckedBy").Size)
            If Trim(OneDT.Rows(0)("GLCode")) > "" Then rsVelvatixTrans.Fields("GLCode").Value = OneDT.Rows(0)("GLCode")
            If Trim(OneDT.Rows(0)("DeptCode")) > "" Then rsVelvatixTrans.Fields("DeptCode").Value = OneDT.Rows(0)("DeptCode")
            If Val(OneDT.Rows(0)("PayDays")) > 0 Then rsVelvatixTrans.Fields("PayDays").Value = OneDT.Rows(0)("PayDays")
            If IsDate(OneDT.Rows(0)("PayDate")) Then rsVelvatixTrans.Fields("PayDate").Value = OneDT.Rows(0)("PayDate")
            If Val(OneDT.Rows(0)("CommRate")) > 0 Then rsVelvatixTrans.Fields("CommRate").Value = OneDT.Rows(0)("CommRate")
            If Val(OneDT.Rows(0)("CommAmount")) > 0 Then rsVelvatixTrans.Fields("CommAmount").Value = OneDT.Rows(0)("CommAmount")
            If Val(OneDT.Rows(0)("CashDiscRate")) > 0 Then rsVelvatixTrans.Fields("CashDiscRate").Value = OneDT.Rows(0)("CashDiscRate")
            If Val(OneDT.Rows(0)("CashDiscAmount")) > 0 Then rsVelvatixTrans.Fields("CashDiscAmount").Value = OneDT.Rows(0)("CashDiscAmount")
            ' Builds the cash discount notes using the current culture's currency format. Rate 5,
            ' amount 11.00, 7 days and a tax rate of 10 give a GST share of 11.00 / 1.1 × 10 / 100
            ' = 1.00. Str supplies the space before "7".
            If Val(OneDT.Rows(0)("CashDiscRate")) > 0 And Val(OneDT.Rows(0)("PayDays")) > 0 Then
                Dim CashRem As String
                CashRem = "A " & Trim(Val(OneDT.Rows(0)("CashDiscRate"))) & "% discount of " & String.Format("{0:c}", Val(OneDT.Rows(0)("CashDiscAmount"))) & " "
                CashRem = CashRem & "applies if paid in" & Str(Val(OneDT.Rows(0)("PayDays"))) & " days."
                CashRem = CashRem & "Includes GST of " & String.Format("{0:c}", (Val(OneDT.Rows(0)("CashDiscAmount")) / ((100 + TaxRateL) / 100)) * TaxRateL / 100) & "."
                rsVelvatixTrans.Fields("Note4").Value = Left(CashRem, rsVelvatixTrans.Fields("Note4").Size)
                rsVelvatixTrans.Fields("Note3").Value = Trim(Val(OneDT.Rows(0)("CashDiscRate"))) & "% disc-" & String.Format("{0:c}", Val(OneDT.Rows(0)("CashDiscAmount"))) & "-" & Trim(OneDT.Rows(0)("PayDays")) & " days."
            End If
            ' When the GL sales option is on, the invoice is flagged for GL posting.
            If VelvatixInfo.Fields("GLSalesYN").Value = True Then rsVelvatixTrans.Fields("GLStatus").Value = "VELVATIX"

            If Trim(rsCustomer.Fields("Terms").Value & "") > "" Then rsVelvatixTrans.Fields("Terms").Value = Trim(rsCustomer.Fields("Terms").Value & "")
            ' The customer's sales, profit and transaction counts take this invoice's subtotal and
            ' profit, and the percentages are recomputed as for products.
            If EditRec(rsCustomer) = False Then
                Throw New System.Exception("Error-Edit " & rsCustomer.Name & "-" & errorMessage)
            End If
            rsCustomer.Fields("SalValMtd").Value = Val(rsCustomer.Fields("SalValMtd").Value & "") + Val(rsVelvatixTrans.Fields("subtotal").Value & "")
            rsCustomer.Fields("SalValYtd").Value = Val(rsCustomer.Fields("SalValYtd").Value & "") + Val(rsVelvatixTrans.Fields("subtotal").Value & "")
            rsCustomer.Fields("PftValMtd").Value = Val(rsCustomer.Fields("PftValMtd").Value & "") + Val(rsVelvatixTrans.Fields("profit").Value & "")
            rsCustomer.Fields("PftValYtd").Value = Val(rsCustomer.Fields("PftValYtd").Value & "") + Val(rsVelvatixTrans.Fields("profit").Value & "")
            rsCustomer.Fields("TransMtd").Value = Val(rsCustomer.Fields("TransMtd").Value & "") + 1
            rsCustomer.Fields("TransYtd").Value = Val(rsCustomer.Fields("TransYtd").Value & "") + 1
            salesVal = Val(rsCustomer.Fields("SalValMtd").Value & "")
            profitVal = Val(rsCustomer.Fields("PftValMtd").Value & "")
            profitPc = 0
            If salesVal <> 0 Then profitPc = profitVal * 100 / salesVal
            rsCustomer.Fields("PftPcMtd").Value = profitPc
            salesVal = Val(rsCustomer.Fields("SalValYtd").Value & "")
            profitVal = Val(rsCustomer.Fields("PftValYtd").Value & "")
            profitPc = 0
            If salesVal <> 0 Then profitPc = profitVal * 100 / salesVal
            rsCustomer.Fields("PftPcYtd").Value = profitPc
            rsCustomer.Fields("LSale").Value = PboDate
            ' The first-sale date is set only when the field is empty.
            If Trim(rsCustomer.Fields("FSale").Value & "") = "" Then rsCustomer.Fields("Fsale").Value = PboDate
            rsCustomer.Fields("LastModified").Value = PboDate
            If UpdateRec(rsCustomer) = False Then
                Throw New System.Exception("Error-Update " & rsCustomer.Name & "-" & errorMessage)
            End If
            ' The customer's monthly row is keyed by customer code, year and month of the due
            ' date. Balance rises by the subtotal each time.
            yr = Year(DueDate)
            pd = Month(DueDate)
            rstCustGrph.Seek("=", CustCode, yr, pd)
            If rstCustGrph.NoMatch = False Then
                If EditRec(rstCustGrph) = False Then
                    Throw New System.Exception("Error-Edit" & rstCustGrph.Name & "-" & errorMessage)
                End If
            Else
                If AddNewRec(rstCustGrph) = False Then
                    Throw New System.Exception("Error-Edit " & rstCustGrph.Name & "-" & errorMessage)
                End If
                rstCustGrph.Fields("CustCode").Value = CustCode
                rstCustGrph.Fields("Year").Value = yr
                rstCustGrph.Fields("Month").Value = pd
            End If
            rstCustGrph.Fields("SalesVal").Value = Val(rstCustGrph.Fields("SalesVal").Value & "") + Val(rsVelvatixTrans.Fields("subtotal").Value & "")
            rstCustGrph.Fields("ProfitVal").Value = Val(rstCustGrph.Fields("ProfitVal").Value & "") + Val(rsVelvatixTrans.Fields("profit").Value & "")
            rstCustGrph.Fields("Balance").Value = Val(rstCustGrph.Fields("Balance").Value & "") + Val(rsVelvatixTrans.Fields("subtotal").Value & "")
            rstCustGrph.Fields("Trans").Value = Val(rstCustGrph.Fields("Trans").Value & "") + 1
            If UpdateRec(rstCustGrph) = False Then
                Throw New System.Exception("Error-Edit " & rstCustGrph.Name & "-" & errorMessage)
            End If
            ' The customer edit was saved above, so the Seek can move to the bill-to account. If
            ' no row matches, the unpaid amount is not posted and no error is raised.
            billTo = Trim(rsVelvatixTrans.Fields("Billto").Value & "")
            rsVelvatixTrans.Fields("PmtMethod").Value = Val(OneDT.Rows(0)("PmtMethod"))
            If Val(rsVelvatixTrans.Fields("UnPaid").Value & "") <> 0 Then
                rsCustomer.Seek("=", billTo)
                If rsCustomer.NoMatch = False Then
                    If EditRec(rsCustomer) = False Then
                        Throw New System.Exception("Error-Edit " & rsCustomer.Name & "-" & errorMessage)
                    End If
                    rsCustomer.Fields("Current").Value = Val(rsCustomer.Fields("Current").Value & "") + Val(rsVelvatixTrans.Fields("UnPaid").Value & "")
                    rsCustomer.Fields("Total").Value = Val(rsCustomer.Fields("Total").Value & "") + Val(rsVelvatixTrans.Fields("UnPaid").Value & "")
                    rsCustomer.Fields("LastModified").Value = Date.Now
                    If UpdateRec(rsCustomer) = False Then
                        Throw New System.Exception("Error-Edit " & rsCustomer.Name & "-" & errorMessage)
                    End If
                End If
            End If
            ' The header is saved last, so it carries every total built during the line loop.
            If UpdateRec(rsVelvatixTrans) = False Then
                Throw New System.Exception("Error-Update " & rsVelvatixTrans.Name & "-" & errorMessage)
            End If

            ' Cleans up the pack slip's order in the orders database. Its ID is "CO" followed by
            ' the pack slip number.
            If WExists = True Then
                TransID = "CO" & OneDT.Rows(0)("PackSlip")
                Dim stkQry As String
                Dim stkQd As DAO.QueryDef

                stkQry = "PARAMETERS pTransID Text ( 255 ); SELECT * FROM stktrans WHERE ID = pTransID and Ord > 0 "
                stkQd = dbORDERS.CreateQueryDef("", stkQry)
                stkQd.Parameters("pTransID").Value = TransID
                Dim stkRs As DAO.Recordset
                stkRs = stkQd.OpenRecordset()

                ' Already Confirmed, so no longer pending
                ' Hence delete any pending pbstrans but keep stktrans lines completed
                ' Should only have one of these transactions

                If stkRs.RecordCount = 0 Then
                    '   There are no open lines still attached to this pickslip, so must delete
                    '   the pbstrans record as well

                    stkQry = "PARAMETERS pTransID Text ( 255 ); Delete * FROM Pbstrans WHERE ID = pTransID"
                    stkQd = dbORDERS.CreateQueryDef("", stkQry)
                    stkQd.Parameters("pTransID").Value = TransID
                    stkQd.Execute()
                End If
                ' Order lines left with Ord 0 are deleted, while lines still holding an open
                ' quantity remain.
                stkQry = "PARAMETERS pTransID Text ( 255 ); Delete * FROM stktrans WHERE ID = pTransID and Ord = 0 "
                stkQd = dbORDERS.CreateQueryDef("", stkQry)
                stkQd.Parameters("pTransID").Value = TransID
                stkQd.Execute()

            End If
            ' One commit covers both databases, since both were opened through the same engine.
            dbe.CommitTrans(0)
            VelvatixInfo.Close()
            InfoRecordSet.Close()
            rsCustomer.Close()
            Product.Close()
            rsVelvatixTrans.Close()
            TranRec.Close()
            rstCustGrph.Close()
            rstCsgnGrph.Close()
            rstProdCsgn.Close()
            rstProdGrph.Close()
            db.Close()
            dbORDERS.Close()
            ' Success returns only the invoice number as text, for example "1042".
            wsOut = Trim(Str(InvoiceNo))

        Catch ex As Exception
            ' Failures before BeginTrans leave i at 0, so nothing is rolled back. Any later
            ' failure undoes all of the transaction's database changes, but the stored order file
            ' stays.
            If i = -1 Then
                dbe.Rollback()
            End If
            ' The "!" prefix lets callers tell an exception from an invoice number.
            wsOut = "!" & ex.Message
        End Try
        Return wsOut
    End Function
End Class
