Option Strict Off
Option Explicit On
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization
Imports System.Net.Sockets
Imports System.IO
Imports System.Net
Imports System.Net.Mail
Imports System.Data.OleDb
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Data.SqlServerCe


Partial Public Class Online
    Inherits System.Web.Services.WebService
    ''' <summary>
    ''' Adds up InStkQty over every ProdCsgn row for the part, across all areas, and returns the
    ''' total; a part with no rows returns 0. The sum is held in a Single, and with no declared
    ''' return type the result comes back as an Object. For example, rows of 4, -1 and 2.5 return
    ''' 5.5.
    ''' </summary>
    Function addCsgn(ByVal CGPart As String, ByVal pbsdb As DAO.Database)
        Dim CGSet As DAO.Recordset, InStkQty As Single, rcnt As Boolean

        'consignment
        CGSet = pbsdb.OpenRecordset("Select * from ProdCsgn where Part='" & Replace(CGPart, "'", "''") & "'", DAO.RecordsetTypeEnum.dbOpenSnapshot)
        InStkQty = 0
        ' The count is checked before MoveFirst because DAO raises an error when MoveFirst is
        ' called on an empty recordset.
        rcnt = CGSet.RecordCount > 0
        If rcnt Then
            CGSet.MoveFirst()
            Do Until CGSet.EOF
                ' A Null quantity becomes "" and Val reads that as 0, so it adds nothing to the
                ' total.
                InStkQty = InStkQty + Val(CGSet.Fields("InStkQty").Value & "")
                CGSet.MoveNext()
            Loop
        End If
        CGSet.Close()
        Return (InStkQty)
    End Function
    ''' <summary>
    ''' Returns the stock on hand for one part. When consignment is on and a warehouse code is set,
    ''' the figure comes from that warehouse's consignment row. Otherwise it comes from the product
    ''' row the caller has positioned ProdSet on. The caller must give CsgnSet an index whose keys
    ''' are part and warehouse, and the Seek below moves CsgnSet's current record.
    ''' </summary>
    Public Function calcLocalQty(ByVal Part As String, ByVal ProdSet As DAO.Recordset, ByVal Infoset As DAO.Recordset, ByVal CsgnSet As DAO.Recordset)
        Dim InStkQty As Single, CsgnWH As String
        InStkQty = 0
        CsgnWH = Trim(Infoset.Fields("CsgnWH").Value & "")
        ' Turning consignment off blanks the warehouse code, so the check below falls through to
        ' the product's own stock.
        If Infoset.Fields("CsgnYN").Value = False Then CsgnWH = ""
        If CsgnWH > "" Then
            CsgnSet.Seek("=", Part, CsgnWH)
            If CsgnSet.Nomatch = False Then
                InStkQty = Val(CsgnSet.Fields("InstkQty").Value & "")
            Else
                ' A part with no row in the consignment warehouse counts as 0 stock, not as an
                ' error.
                InStkQty = 0
            End If
        Else
            InStkQty = Val(ProdSet.Fields("InStkQty").Value & "")
        End If
        Return InStkQty
    End Function
    ''' <summary>
    ''' Writes NewValue into one named field of the row whose UID matches, converting the text to
    ''' suit the field's type. It returns "Success" even when no row matches, and leaves the table
    ''' unchanged in that case.
    ''' </summary>
    <WebMethod()> Public Function UpdateUID(ByVal UID As String, ByVal Db As String, ByVal dxTable As String, ByVal DBLocation As String, ByVal FldName As String, ByVal NewValue As String) As String
        Dim DXws As DAO.Database, DXset As DAO.Recordset, DBEngine As DAO.DBEngine
        Dim e As Exception, a As Integer
        DBEngine = New DAO.DBEngine
        ' A location starting with "./" is taken relative to the application's base folder, and
        ' forward slashes become backslashes. For example, "./data/x" becomes the base folder
        ' followed by data\x.
        If Left(DBLocation, 2) = "./" Then
            DBLocation = System.AppDomain.CurrentDomain.BaseDirectory & Mid$(DBLocation, 3, Len(DBLocation) - 2)
            DBLocation = DBLocation.Replace("/", "\")
        End If
        ' A location with no backslash is read as a dotted name: each dot becomes a backslash.
        ' With no dot at all, a leading backslash is added. So "data.store1" gives data\store1 and
        ' "store1" gives \store1.
        If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
            If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
            For a = 1 To Len(DBLocation)
                If Mid$(DBLocation, a, 1) = "." Then Mid$(DBLocation, a, 1) = "\"
            Next
        End If
        ' An empty location falls back to a fixed default folder.
        If DBLocation = "" Then DBLocation = "c:\pbsvb"
        DXws = DBEngine.OpenDatabase(DBLocation & "\" & Db, False, False, ";pwd=" & dbPwd)
        DXset = DXws.OpenRecordset(dxTable)
        DXset.Index = "UID"
        ' The database and table are opened before the Try, so a failure there reaches the caller
        ' as an exception rather than as "!" text.
        Try
            DXset.Seek("=", UID)
            If DXset.NoMatch = False Then
                EditRec(DXset)
                If DXset.Fields(FldName).Type = DAO.DataTypeEnum.dbBoolean Then
                    ' Only "True", "true" and "-1" store True; any other text, including "TRUE" or
                    ' "1", stores False.
                    If NewValue = "True" Or NewValue = "true" Or NewValue = "-1" Then
                        DXset.Fields(FldName).Value = True
                    Else
                        DXset.Fields(FldName).Value = False
                    End If
                Else
                    ' Field types whose DAO code is below dbText get Val of the text, so "12.5abc"
                    ' stores 12.5. Text and later types get the trimmed string.
                    If DXset.Fields(FldName).Type < DAO.DataTypeEnum.dbText Then
                        DXset.Fields(FldName).Value = (Val(NewValue))
                    Else
                        DXset.Fields(FldName).Value = Trim(NewValue)
                    End If
                End If
                UpdateRec(DXset)
            End If
            DXset.Close()
            DXws.Close()
            Return ("Success")
        Catch e
            DXset.Close()
            DXws.Close()
            Return ("!" & e.Message)
        End Try
    End Function
    ''' <summary>
    ''' Creates a Customer row that holds nothing but the code. It returns "!Customer already
    ''' exists..." when the code is already present, and does nothing else in that case. Unlike
    ''' UpdateUID, it does not handle a "./" location.
    ''' </summary>
    <WebMethod()> Public Function AddCustomer(ByVal CustCode As String, ByVal DBLocation As String, ByVal db As String) As String
        Dim DXws As DAO.Database, DXset As DAO.Recordset, DBEngine As DAO.DBEngine
        Dim e As Exception, a As Integer
        DBEngine = New DAO.DBEngine
        If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
            If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
            For a = 1 To Len(DBLocation)
                If Mid$(DBLocation, a, 1) = "." Then Mid$(DBLocation, a, 1) = "\"
            Next
        End If
        If DBLocation = "" Then DBLocation = "c:\pbsvb"
        DXws = DBEngine.OpenDatabase(DBLocation & "\" & db, False, False, ";pwd=" & dbPwd)
        DXset = DXws.OpenRecordset("Customer")
        DXset.Index = "CustCode"
        Try
            DXset.Seek("=", CustCode)
            ' NoMatch after a Seek on the CustCode index is what stops a duplicate customer code
            ' from being added.
            If DXset.NoMatch = True Then
                AddNewRec(DXset)
                DXset.Fields("CustCode").Value = CustCode
                UpdateRec(DXset)
                DXset.Close()
                DXws.Close()
                AddCustomer = "Success"
            Else
                DXset.Close()
                DXws.Close()
                AddCustomer = "!Customer already exists..."
            End If
        Catch e
            DXset.Close()
            DXws.Close()
            AddCustomer = "!" & e.Message
        End Try
    End Function
    ''' <summary>
    ''' Works like AddCustomer, but on the Product table keyed by Part.
    ''' </summary>
    <WebMethod()> Public Function AddProduct(ByVal Part As String, ByVal DBLocation As String, ByVal db As String) As String
        Dim DXws As DAO.Database, DXset As DAO.Recordset, DBEngine As DAO.DBEngine
        Dim e As Exception, a As Integer
        DBEngine = New DAO.DBEngine
        If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
            If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
            For a = 1 To Len(DBLocation)
                If Mid$(DBLocation, a, 1) = "." Then Mid$(DBLocation, a, 1) = "\"
            Next
        End If
        If DBLocation = "" Then DBLocation = "c:\pbsvb"
        DXws = DBEngine.OpenDatabase(DBLocation & "\" & db, False, False, ";pwd=" & dbPwd)
        DXset = DXws.OpenRecordset("Product")
        DXset.Index = "Part"
        Try
            DXset.Seek("=", Part)
            If DXset.NoMatch = True Then
                AddNewRec(DXset)
                DXset.Fields("Part").Value = Part
                UpdateRec(DXset)
                DXset.Close()
                DXws.Close()
                AddProduct = "Success"
            Else
                DXset.Close()
                DXws.Close()
                AddProduct = "!Part Number already exists..."
            End If
        Catch e
            DXset.Close()
            DXws.Close()
            AddProduct = "!" & e.Message
        End Try
    End Function
    ''' <summary>
    ''' Works like AddCustomer, but on the Supplier table keyed by SuppCode.
    ''' </summary>
    <WebMethod()> Public Function AddSupplier(ByVal SuppCode As String, ByVal DBLocation As String, ByVal db As String) As String
        Dim DXws As DAO.Database, DXset As DAO.Recordset, DBEngine As DAO.DBEngine
        Dim e As Exception, a As Integer
        DBEngine = New DAO.DBEngine
        If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
            If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
            For a = 1 To Len(DBLocation)
                If Mid$(DBLocation, a, 1) = "." Then Mid$(DBLocation, a, 1) = "\"
            Next
        End If
        If DBLocation = "" Then DBLocation = "c:\pbsvb"
        DXws = DBEngine.OpenDatabase(DBLocation & "\" & db, False, False, ";pwd=" & dbPwd)
        DXset = DXws.OpenRecordset("Supplier")
        DXset.Index = "SuppCode"
        Try
            DXset.Seek("=", SuppCode)
            If DXset.NoMatch = True Then
                AddNewRec(DXset)
                DXset.Fields("SuppCode").Value = SuppCode
                UpdateRec(DXset)
                DXset.Close()
                DXws.Close()
                AddSupplier = "Success"
            Else
                DXset.Close()
                DXws.Close()
                AddSupplier = "!Supplier Code already exists..."
            End If
        Catch e
            DXset.Close()
            DXws.Close()
            AddSupplier = "!" & e.Message
        End Try
    End Function
    ''' <summary>
    ''' Builds a supplier remittance PDF for a payment batch and emails it. It looks up the batch,
    ''' reads the recipient and amount from the first matching transaction, fills a Crystal report
    ''' from six queries, exports it to PDF and sends it over SMTP. Every step sits inside the Try,
    ''' so any failure comes back as "!" plus the message.
    ''' </summary>
    <WebMethod()> Public Function SendEmailRemittance(ByVal DBLocation As String, ByVal Batch As Double) As String
        Try
            Dim Infoset, TPset As DAO.Recordset, VELVATIXData As DataSet, a As Integer
            Dim DBEngine As DAO.DBEngine, Message As MailMessage, MsgBody As String, MsgSubj As String, TPws As DAO.Database
            Dim EmailTo As String, EmailFrom As String, EmailHost As String, EmailUserID As String, EmailPassword As String, FromName As String, ReportSelect As String
            Dim conStr As String, ReportPath As String, RpName As String, Reportcr As ReportDocument, ID As String, BatchNo As String
            Dim Stream As MemoryStream
            Dim netObj As New Net.NetworkCredential()
            Dim smtp As SmtpClient, SupplierCode As String
            DBEngine = New DAO.DBEngine
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
                For a = 1 To Len(DBLocation)
                    If Mid$(DBLocation, a, 1) = "." Then Mid$(DBLocation, a, 1) = "\"
                Next
            End If
            If DBLocation = "" Then DBLocation = "c:\pbsvb"
            TPws = DBEngine.OpenDatabase(DBLocation & "\VELVATIX.mdb", False, False, ";pwd=" & dbPwd)
            Infoset = TPws.OpenRecordset("Info")
            TPset = TPws.OpenRecordset("BusInfo")
            ' The sender address, SMTP host and login come from the first BusInfo record. The
            ' sender name comes from Info.
            EmailFrom = Trim(TPset.Fields("EmailFrom").Value & "")
            EmailHost = TPset.Fields("EmailHost").Value & ""
            EmailUserID = TPset.Fields("EmailUserID").Value & ""
            EmailPassword = TPset.Fields("EmailPassword").Value & ""
            FromName = Infoset.Fields("Name").Value & ""
            TPset.Close()
            ReportSelect = "Select Pbstrans.ID, DueDate, Received, Supplier.Name, Supplier.SuppCode, Supplier.Email, Pbstrans.Message,Pbstrans.BatchNo "
            ReportSelect = ReportSelect & " from Pbstrans inner join Supplier on Pbstrans.SuppCode=Supplier.SuppCode"
            ReportSelect = ReportSelect & " where Pbstrans.BatchNo =" & Batch
            Infoset = TPws.OpenRecordset(ReportSelect)
            ' An empty result means no transaction carries this batch number, so nothing is built
            ' or sent.
            If Infoset.RecordCount = 0 Then
                Infoset.Close()
                TPws.Close()
                Return ("! Not found - " & Batch)
            End If
            ' Only the first transaction in the batch supplies the recipient, and an address is
            ' accepted as long as it contains "@".
            EmailTo = Trim(Infoset.Fields("Email").Value & "")
            If InStr(EmailTo, "@") = 0 Then
                Infoset.Close()
                TPws.Close()
                Return ("! Invalid Email Address - " & EmailTo)
            End If
            SupplierCode = Infoset.Fields("SuppCode").Value & ""
            ID = Infoset.Fields("ID").Value & ""

            BatchNo = Infoset.Fields("BatchNo").Value & ""
            MsgSubj = "Remittance advice from " & FromName
            ' The body shows the received amount formatted as currency and names the attachment
            ' after the transaction ID.
            MsgBody = "Remittance advice attached  for " & Format(Val(Infoset.Fields("Received").Value) & "", "Currency") & "  ( " & ID & ".pdf )"
            Infoset.Close()
            TPws.Close()
            conStr = System.AppDomain.CurrentDomain.BaseDirectory
            Reportcr = New ReportDocument()
            RpName = "SupplierRemittance"
            ' The report file must sit in the application's base folder as SupplierRemittance.rpt.
            Reportcr.Load(conStr & RpName & ".rpt")
            ' FromName is reused here as the table-name argument passed to each GetVELVATIXData
            ' call below.
            FromName = "Pbstrans"
            a = 500
            VELVATIXData = New DataSet
            ' Later queries use the batch number as read back from the transaction row, not the
            ' Batch argument.
            ReportSelect = "SELECT * from InvPmt where Batch =" & BatchNo
            VELVATIXData = GetVELVATIXData(ReportSelect, FromName, DBLocation, 0, a)
            Reportcr.Database.Tables("InvPmt").SetDataSource(VELVATIXData.Tables(0))
            ReportSelect = "SELECT ID,DueDate,Received,BatchNo  from pbstrans where BatchNo =" & BatchNo
            VELVATIXData = GetVELVATIXData(ReportSelect, FromName, DBLocation, 0, a)
            Reportcr.Database.Tables("Pbstrans").SetDataSource(VELVATIXData.Tables(0))
            ReportSelect = "SELECT Name,Address1,Address2,Address3,Phone,Fax from info "
            VELVATIXData = GetVELVATIXData(ReportSelect, FromName, DBLocation, 0, a)
            Reportcr.Database.Tables("Info").SetDataSource(VELVATIXData.Tables(0))
            ReportSelect = "SELECT Part,Descr,Price1,GrpCode from Product Order By Part"
            VELVATIXData = GetVELVATIXData(ReportSelect, FromName, DBLocation, 0, 5000)
            ' Product rows feed the report table named Customer.
            Reportcr.Database.Tables("Customer").SetDataSource(VELVATIXData.Tables(0))
            ReportSelect = "SELECT ABN from VelvatixInfo "
            VELVATIXData = GetVELVATIXData(ReportSelect, FromName, DBLocation, 0, a)
            Reportcr.Database.Tables("VELVATIXInfo").SetDataSource(VELVATIXData.Tables(0))
            ' The supplier code from the batch row selects the payee's bank and address details;
            ' single quotes are doubled for the SQL literal.
            ReportSelect = "SELECT Name,Address1,Address2,Address3,PCode,ABN,BSBNo,AcctNo,Account,Fax,Email from Supplier where SuppCode='" & Replace(SupplierCode, "'", "''") & "'"
            VELVATIXData = GetVELVATIXData(ReportSelect, FromName, DBLocation, 0, a)
            Reportcr.Database.Tables("Supplier").SetDataSource(VELVATIXData.Tables(0))
            ' The report is rendered to PDF in memory, so no file is written to disk.
            Stream = CType(Reportcr.ExportToStream(ExportFormatType.PortableDocFormat), MemoryStream)
            Message = New MailMessage(EmailFrom, EmailTo)
            Message.Subject = MsgSubj
            Message.Body = MsgBody
            ' With a blank transaction ID the email is still sent, but without the PDF.
            If Trim(ID) > "" Then
                Dim MsgAttach = New System.Net.Mail.Attachment(Stream, ID & ".pdf")
                Message.Attachments.Add(MsgAttach)
            End If
            smtp = New SmtpClient()
            netObj = New NetworkCredential(EmailUserID, EmailPassword)
            smtp.Host = EmailHost
            ' The BusInfo login is used instead of the web process's own Windows credentials.
            smtp.UseDefaultCredentials = False
            smtp.Credentials = netObj
            smtp.Send(Message)
            Return ("Sent - " & EmailTo)
        Catch e As Exception
            Return "!" & e.Message
        End Try
    End Function
    ''' <summary>
    ''' Returns a transaction's header and its detail lines as two GetDX results joined by "~~", so
    ''' callers split on that marker.
    ''' </summary>
    <WebMethod()> Public Function GetIDX(ByVal ID As String, ByVal DBLocation As String, ByVal db As String) As String
        Dim TPsel As String
        Dim e As Exception, a As Integer, Hdr As String, Det As String
        Try
            TPsel = "Select UID,ID,PackSlip,InvNo,OrderNo,DueDate,Reference,Salesman,"
            TPsel = TPsel & "CustCode,BillTo,Name,Address1,Address2,Address3,DelNme,DelAd1,DelAd2,DelAd3,"
            TPsel = TPsel & "Courier,ConNote,Cartons,Weight,Message,Area,Freight,SubTotal,GST,Total,Status "
            ' Single quotes in the ID are doubled so the value stays inside the SQL literal.
            TPsel = TPsel & "from Pbstrans  where ID = '" & Replace(ID, "'", "''") & "'"
            Hdr = GetDX(TPsel, DBLocation, db)
            TPsel = "Select  Part,AltPart, [Desc],InStkQty, Ord,Supp,RefPrice,Disc,Price,Nett,UID,Status,Cost "
            ' Detail lines come back in UID order.
            TPsel = TPsel & "from Stktrans  where ID = '" & Replace(ID, "'", "''") & "' Order By UID"
            Det = GetDX(TPsel, DBLocation, db)
            Return Hdr & "~~" & Det
        Catch e
            Return "!" & e.Message
        End Try

    End Function
End Class
