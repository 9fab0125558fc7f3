Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Data.OleDb
Imports System.Data.SqlServerCe
Imports System.IO
Imports System.Net.Dns
Imports System.Xml
Imports System.Web.HttpContext
Imports System.Math
Imports System.Security.Cryptography
Imports WebService1


Partial Public Class Online
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Accepts an order as one marked-up string holding a header group and a line group. "~~"
    ''' separates the groups, "~|" separates records and "~_" separates fields. An empty dx is
    ''' replaced by a built-in sample order and a fixed database location. The parsed order goes to
    ''' UpdateCustomerOrder, and it is exported only when that succeeds and the status does not
    ''' start with "O".
    ''' </summary>
    <WebMethod()> Public Function UpdateCustomerOrderDX(ByVal dx As String, ByVal DBLocation As String) As String
        Dim ResultString As String
        If dx = "" Then
            dx = "UID~_CustCode~_BillTo~_Name~_Address1~_Address2~_Address3~_DelName~_DelAd1~_DelAd2~_DelAd3~_PackSlip~_OrderNo~_DueDate~_Reference~_SalesMan~_Courier~_ConNote~_Cartons~_Weight~_Message~_SubTotal~_Freight~_GST~_Total~_Area~_Status~_UserID~_Paid~_PmtMethod~_Tendered~_Change~_InvoicedBy~_PackedBy~_CheckedBy~_CashDiscRate~_CashDiscAmount~_CommRate~_CommAmount~_PayDays~_PayDate~_DeptCode~_GLCode~_Email~|0~_301101~_301101~_Sample Motors Northside~_ ~_ ~_   ~_Sample Motors Northside~_ ~_ ~_   ~_~_TEST***~_21/Aug/2009~_~_~_ROAD~_~_~_~_***TEST ONLY ***~_112.12~_0~_11.21~_123.33~_~_Final~_AB301101~_0~_~_0~_0~_~_~_~_~_~_~_~_~_~_~_~_sales@northside.example~~RecordCount~_Part~_RefPart~_Description~_Status~_Ord~_Supp~_RefPrice~_Disc~_Price~_Total~_UID~|0~_Z9Y~_93827621  ~_SPARK PLUG  ~_ORD~_1~_1~_7.99  ~_ ~_4.36  ~_4.36  ~_ ~|1~_AS9V~_9314409032939  ~_ECHLIN CONTACT SET  ~_ORD~_1~_1~_ ~_ ~_3.69  ~_3.69  ~_ ~|2~_Z9Y~_9315466104690  ~_ACL VRS KIT  ~_ORD~_1~_1~_ ~_ ~_115.28  ~_115.28  ~_"
            DBLocation = "d:\freetime"
        End If
        ' The sender writes "&" as "^", so it is turned back before parsing.
        dx = dx.Replace("^", "&")

        Dim groupSep, fieldSep, recordSep As String

        groupSep = Chr(149)
        fieldSep = Chr(151)
        recordSep = Chr(155)

        ' Each marker becomes one character so that Split can cut on it. "~~" is replaced first so
        ' that a doubled tilde is never taken as a lone tilde followed by another marker, as "~~|"
        ' would be if "~|" went first.
        dx = dx.Replace("~~", groupSep)
        dx = dx.Replace("~_", fieldSep)
        dx = dx.Replace("~|", recordSep)

        Dim VelvatixTransDX, StkTransDX As String

        Dim dxar() As String
        ' The text must contain a group break. The first part is the order header and the second
        ' part is the order lines. Without a break, dxar(1) raises an exception that is not caught
        ' here.
        dxar = dx.Split(groupSep)

        VelvatixTransDX = dxar(0)
        StkTransDX = dxar(1)

        ' The export routines below look these tables up by the names "Stktrans" and "Pbstrans".
        Dim StkTransDT As New DataTable
        StkTransDT = fnCreateDataTable(StkTransDX)
        StkTransDT.TableName = "Stktrans"

        Dim VelvatixTransDT As New DataTable
        VelvatixTransDT = fnCreateDataTable(VelvatixTransDX)
        VelvatixTransDT.TableName = "Pbstrans"

        Dim customerorderds As New DataSet("CustomerOrder")
        customerorderds.Tables.Add(VelvatixTransDT)
        customerorderds.Tables.Add(StkTransDT)

        Dim PackSlipNo As Double
        PackSlipNo = Val(customerorderds.Tables("Pbstrans").Rows(0).Item("PackSlip"))
        Dim sttr As String
        ' The status of the first header row decides whether the order is exported.
        sttr = Trim(customerorderds.Tables("Pbstrans").Rows(0).Item("Status"))

        ' A result starting with "!" marks a failure and stops all export. Any other result is
        ' passed to the CSV export as the pack slip number used in the file name.
        ResultString = UpdateCustomerOrder(customerorderds, DBLocation)
        If Mid(ResultString, 1, 1) <> "!" Then
            ' Any status not starting with "O" or "o", including an empty one, is exported. Each
            ' export runs only if its target folder already exists.
            If UCase(Mid(sttr, 1, 1)) <> "O" Then
                Dim c9, c8 As String
                Dim myDirInfo9, myDirInfo8 As DirectoryInfo
                c9 = DBLocation & "\POLData"
                myDirInfo9 = New DirectoryInfo(c9)
                If myDirInfo9.Exists Then
                    UpdateCustomerOrderAsCSV(customerorderds, c9, ResultString)
                End If

                c8 = "D:\ExpData"
                myDirInfo8 = New DirectoryInfo(c8)
                If myDirInfo8.Exists Then
                    UpdateCustomerOrderAsFile(customerorderds, DBLocation, ResultString)
                End If

            End If
        End If
        Return ResultString

    End Function
    ''' <summary>
    ''' Writes a "^"-delimited file named CO_ plus PackSlipNo plus .txt in OrderPath, replacing any
    ''' earlier file of that name. The file has one heading line, then one line per stock row. Each
    ''' line combines the header's customer, due date, order number and pack slip with that row's
    ''' part, quantity and price. On success it returns PackSlipNo; on any error, such as a missing
    ''' column or a DueDate that is not a date, it returns "!" and the message.
    ''' </summary>
    Public Function UpdateCustomerOrderAsCSV(ByVal customerorderds As DataSet, ByVal OrderPath As String, ByVal PackSlipNo As String) As String
        Try
            Dim VelvatixTransDT As DataTable = customerorderds.Tables("Pbstrans")
            Dim StkTransDT As DataTable = customerorderds.Tables("Stktrans")
            Dim oDelim As String
            Dim ocust, opart, oord, orderno As String
            Dim odate As DateTime
            Dim cno As String
            Dim iLineCount, iLoop As Integer
            Dim wrk As String

            oDelim = "^"

            iLineCount = StkTransDT.Rows.Count
            Dim fstream As FileStream
            ' DueDate is converted to DateTime here and written out later through the default
            ' date-to-string conversion.
            odate = VelvatixTransDT.Rows(0).Item("DueDate")
            Dim wd, wt As String
            wd = Now.ToString("ddMMyy")
            wt = Now.ToString("hhmmss")

            ocust = VelvatixTransDT.Rows(0).Item("CustCode")
            orderno = VelvatixTransDT.Rows(0).Item("OrderNo")
            cno = VelvatixTransDT.Rows(0).Item("Courier")

            ' FileShare.None keeps other processes out of the file until the Finally block closes
            ' the stream.
            fstream = New FileStream(OrderPath & "\CO_" & PackSlipNo & ".txt", FileMode.Create, FileAccess.Write, FileShare.None)
            Dim oswriter As New StreamWriter(fstream)
            Try

            Dim oLine As String
            oLine = ""
            oLine = oLine & "CustCode" & oDelim

            oLine = oLine & "Date" & oDelim
            oLine = oLine & "OrderNo" & oDelim
            oLine = oLine & "PackSlipNo" & oDelim
            oLine = oLine & "Part" & oDelim
            oLine = oLine & "Qty" & oDelim
            oLine = oLine & "Price"
            oswriter.WriteLine(oLine)

            For iLoop = 0 To StkTransDT.Rows.Count - 1
                oLine = ""
                wrk = StkTransDT.Rows(iLoop).Item("RefPart")
                opart = StkTransDT.Rows(iLoop).Item("Part")
                ' Str puts a leading space before a non-negative number and Trim removes it, so 1
                ' becomes "1".
                oord = Trim(Str(StkTransDT.Rows(iLoop).Item("Ord")))
                wrk = Trim(Str(StkTransDT.Rows(iLoop).Item("Price")))
                oLine = ""
                oLine = oLine & ocust & oDelim
                oLine = oLine & odate & oDelim
                oLine = oLine & orderno & oDelim
                oLine = oLine & PackSlipNo & oDelim
                oLine = oLine & opart & oDelim
                oLine = oLine & oord & oDelim
                oLine = oLine & wrk & ""

                oswriter.WriteLine(oLine)


            Next
            oswriter.Flush()
            Finally
                ' Closing the writer and the stream in Finally releases the file even when a row
                ' fails. The exception then reaches the outer Catch, which returns "!".
                oswriter.Close()
                fstream.Close()
            End Try
            Return PackSlipNo

        Catch ex As Exception
            Return "!" & ex.Message
        End Try
    End Function


    ''' <summary>
    ''' If an XML file exists at the fixed path, its contents are read into ds with an inferred
    ''' schema before posting. The file's tables and rows are therefore added to what the caller
    ''' sent.
    ''' </summary>
    <WebMethod()> Public Function UpdateCustomerOrderDS(ByVal ds As DataSet, ByVal DBLocation As String) As String
        If File.Exists("c:\pbsvb\peachordertest4.xml") Then
            Using fs1 As StreamReader = File.OpenText("c:\pbsvb\peachordertest4.xml")
            Dim x1 As String
            Dim dt1 As New DataTable
            x1 = fs1.ReadToEnd
            Dim reader As New StringReader(x1)

            ds.ReadXml(reader, XmlReadMode.InferSchema)

            End Using
        End If
        Return UpdateCustomerOrder(ds, DBLocation)
    End Function

End Class
