' Applies one posted receipt or supplier payment, the current row of ps, to a DAO database. It
' first finds the matching invoice in Pbstrans and adds the amount to its Paid. Then it updates
' the customer or supplier balance and its ageing buckets, and finally adds the amount to a per
' year-and-month graph row. Each function opens its own recordsets from pbsdb and closes them on
' both the success and error paths. It reports its outcome as a string: "Success", a leading ":"
' when no invoice matches, or a leading "!" with the exception message.
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Data.OleDb
Imports System.Data.SqlServerCe
Imports System.Data.SqlClient


Partial Public Class Online
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' ps must already be positioned on the receipt row; its InvNo, CustSupp, Amount, TrnDate and
    ''' ApplyDate fields drive every update below.
    ''' </summary>
    Private Function UpdateCustomerReceipts(ByVal StoreCode As String, ByVal pbsdb As DAO.Database, ByVal ps As DAO.Recordset) As String

        Dim rs As DAO.Recordset
        Dim rs2 As DAO.Recordset
        ' Only the current Info row is read, and its VelvatixDate serves as the as-of date for
        ' ageing and for LastModified.
        Dim rsInfo As DAO.Recordset = pbsdb.OpenRecordset("Info")
        rs2 = pbsdb.OpenRecordset("customer")
        Dim ps2 As DAO.Recordset = pbsdb.OpenRecordset("Pbstrans")
        ' Seek works only on a table-type recordset with an Index set, so the index is chosen
        ' before any Seek on these tables.
        rs2.Index = "CustCode"
        rs = pbsdb.OpenRecordset("CustGrph")
        rs.Index = "CustCode"
        Dim SqlStr As String
        Dim Custcode As String
        Dim Month As Integer
        Dim Year As Integer

        ' Single quotes are doubled so a code such as O'Neil stays inside the literal; for
        ' example, InvNo 1234 looks for id 'IE1234' billed to that customer.
        SqlStr = "Select * from Pbstrans where id= " & "'" & "IE" & Replace(ps.Fields("InvNo").Value & "", "'", "''") & "' and Billto='" & Replace(ps.Fields("CustSupp").Value & "", "'", "''") & "'"
        ps2.Close()
        ps2 = pbsdb.OpenRecordset(SqlStr)
        ' When no IE invoice exists, the same number is tried with the JN prefix before giving up.
        If ps2.RecordCount = 0 Then
            SqlStr = "Select * from Pbstrans where id= " & "'" & "JN" & Replace(ps.Fields("InvNo").Value & "", "'", "''") & "' and Billto='" & Replace(ps.Fields("CustSupp").Value & "", "'", "''") & "'"
            ps2.Close()
            ps2 = pbsdb.OpenRecordset(SqlStr)
        End If
        Try
            'find corrosponding invoice - first look in pbstrans then info
            If ps2.RecordCount = 0 Then
                Dim nocustinv As String = ps.Fields("InvNo").Value & ""
                rsInfo.Close()
                rs2.Close()
                ps2.Close()
                rs.Close()
                Return ":No Matching Invoice:" & nocustinv & " for Receipt"
            End If
            'update pbstrans

            If EditRec(ps2) = False Then Throw New System.Exception("Error-Edit " & ps2.Name & "-" & errorMessage)
            ' Only the first matching Pbstrans row is changed, and Paid accumulates; for example,
            ' Total 500, Paid 200 and Amount 100 give Paid 300.
            ps2.Fields("Paid").Value = Val(ps2.Fields("Paid").Value & "") + Val(ps.Fields("Amount").Value & "")
            ' This line must come after Paid is updated because it reads the new value; in the
            ' example, UnPaid becomes 500 - 300 = 200.
            ps2.Fields("UnPaid").Value = Val(ps2.Fields("Total").Value & "") - Val(ps2.Fields("Paid").Value & "")
            ps2.Fields("LastPaid").Value = ps.Fields("TrnDate").Value
            If UpdateRec(ps2) = False Then Throw New System.Exception("Error-Update " & ps2.Name & "-" & errorMessage)
            Custcode = Trim(ps.Fields("CustSupp").Value & "")
            'update customer
            rs2.Seek("=", Custcode)
            ' A receipt for an unknown customer creates the customer row, tagged with the store's
            ' area and report code PX, instead of failing.
            If Not rs2.NoMatch Then
                If EditRec(rs2) = False Then
                    Throw New System.Exception("Error-Edit " & rs2.Name & "-" & errorMessage)
                End If
            Else
                If AddNewRec(rs2) = False Then Throw New System.Exception("Error-AddNew " & rs2.Name & "-" & errorMessage)
                rs2.Fields("CustCode").Value = Trim(ps.Fields("custsupp").Value & "")
                rs2.Fields("area").Value = StoreCode ' sub area
                rs2.Fields("rptcode").Value = "PX"
            End If
            rs2.Fields("LastPdDate").Value = ps.Fields("TrnDate").Value
            ' Month-to-date and year-to-date receipts both grow by the same amount.
            rs2.Fields("RecMtd").Value = Val(rs2.Fields("RecMtd").Value & "") + Val(ps.Fields("Amount").Value & "")
            rs2.Fields("RecYtd").Value = Val(rs2.Fields("RecYtd").Value & "") + Val(ps.Fields("Amount").Value & "")
            ' DateDiff counts calendar-month boundaries crossed, not 30-day spans; for example,
            ' ApplyDate 31 Jan and VelvatixDate 1 Feb give 1, which selects ThirtyDays. An
            ' ApplyDate later than VelvatixDate gives a negative count and falls into Current.
            Dim months As Integer = CInt(DateDiff(DateInterval.Month, CDate(ps.Fields("ApplyDate").Value), CDate(rsInfo.Fields("VelvatixDate").Value)))
            If months <= 0 Then
                rs2.Fields("Current").Value = Val(rs2.Fields("Current").Value & "") - Val(ps.Fields("Amount").Value & "")
            ElseIf months = 1 Then
                rs2.Fields("ThirtyDays").Value = Val(rs2.Fields("ThirtyDays").Value & "") - Val(ps.Fields("Amount").Value & "")
            ElseIf months = 2 Then
                rs2.Fields("SixtyDays").Value = Val(rs2.Fields("SixtyDays").Value & "") - Val(ps.Fields("Amount").Value & "")
            ElseIf months >= 3 Then
                rs2.Fields("NinetyDays").Value = Val(rs2.Fields("NinetyDays").Value & "") - Val(ps.Fields("Amount").Value & "")
            End If
            ' Total is rebuilt from the four buckets rather than adjusted, so it always equals
            ' their sum after this update.
            rs2.Fields("Total").Value = Val(rs2.Fields("Current").Value & "") + Val(rs2.Fields("ThirtyDays").Value & "") + Val(rs2.Fields("SixtyDays").Value & "") + Val(rs2.Fields("NinetyDays").Value & "")
            rs2.Fields("LastModified").Value = rsInfo.Fields("VelvatixDate").Value
            If UpdateRec(rs2) = False Then Throw New System.Exception("Error-Update " & rs2.Name & "-" & errorMessage)

            'update cust graph
            Year = DateAndTime.Year(CDate(ps.Fields("TrnDate").Value & ""))
            ' A null TrnDate makes CDate throw, which ends in the "!" return even though the
            ' Pbstrans and customer rows are already written, because no transaction wraps these
            ' steps.
            Month = DateAndTime.Month(CDate(ps.Fields("TrnDate").Value))
            ' Graph rows are keyed by code, year and month, so each calendar month of TrnDate gets
            ' one row per customer.
            rs.Seek("=", Custcode, Year, Month)
            If Not rs.NoMatch Then
                If EditRec(rs) = False Then
                    Throw New System.Exception("Error-Edit " & rs.Name & "-" & errorMessage)
                End If
            Else
                If AddNewRec(rs) = False Then Throw New System.Exception("Error-Edit " & rs.Name & "-" & errorMessage)
                rs.Fields("CustCode").Value = Custcode
                rs.Fields("Year").Value = Year
                rs.Fields("Month").Value = Month
            End If

            ' RcptVal accumulates all receipts for that customer and month.
            rs.Fields("RcptVal").Value = Val(rs.Fields("RcptVal").Value & "") + Val(ps.Fields("Amount").Value & "")
            If UpdateRec(rs) = False Then Throw New System.Exception("Error-Edit " & rs.Name & "-" & errorMessage)

            ps2.Close()
            rsInfo.Close()
            rs2.Close()
            rs.Close()
            Return "Success"
        Catch ex As Exception
            ' Every recordset opened here is closed before the error text is returned, because the
            ' caller receives only the string.
            ps2.Close()
            rsInfo.Close()
            rs2.Close()
            rs.Close()
            Return "!" & ex.Message
        End Try

    End Function
    ''' <summary>
    ''' Mirrors UpdateCustomerReceipts for supplier payments. It differs in the invoice match, which
    ''' has no fallback prefix, and in the Paid field names.
    ''' </summary>
    Private Function UpdateSupplierPayments(ByVal StoreCode As String, ByVal pbsdb As DAO.Database, ByVal ps As DAO.Recordset) As String

        Dim rs As DAO.Recordset
        Dim rsInfo As DAO.Recordset = pbsdb.OpenRecordset("Info")
        Dim rs2 As DAO.Recordset
        Dim ps2 As DAO.Recordset
        rs2 = pbsdb.OpenRecordset("Supplier")
        rs2.Index = "SuppCode"
        rs = pbsdb.OpenRecordset("SuppGrph")
        rs.Index = "SuppCode"

        ' In DAO SQL, * is the Like wildcard, so any ID starting with GI qualifies; the match also
        ' needs both the supplier code and the invoice number.
        ps2 = pbsdb.OpenRecordset("Select * from Pbstrans where ID Like " & "'GI" & "*' and SuppCode='" & Replace(ps.Fields("CustSupp").Value & "", "'", "''") & "' and InvNo='" & Replace(ps.Fields("InvNo").Value & "", "'", "''") & "'")
        Dim SqlStr As String
        Dim Suppcode As String
        Dim Month As Integer
        Dim Year As Integer

        Try
            If ps2.RecordCount = 0 Then
                rsInfo.Close()
                rs2.Close()
                rs.Close()
                ps2.Close()
                Return ":No Matching Invoice: " & ps.Fields("InvNo").Value & " for Supplier Payment "
            End If

            ' Only the first matching GI row receives the payment, even when several rows share
            ' the supplier and invoice number.
            If EditRec(ps2) = False Then Throw New System.Exception("Error-Edit " & ps2.Name & "-" & errorMessage)
            ps2.Fields("Paid").Value = Val(ps2.Fields("Paid").Value & "") + Val(ps.Fields("Amount").Value & "")
            ps2.Fields("UnPaid").Value = Val(ps2.Fields("Total").Value & "") - Val(ps2.Fields("Paid").Value & "")
            ps2.Fields("LastPaid").Value = ps.Fields("TrnDate").Value
            If UpdateRec(ps2) = False Then Throw New System.Exception("Error-Update " & ps2.Name & "-" & errorMessage)

            'update supplier
            Suppcode = Trim(ps.Fields("CustSupp").Value & "")
            rs2.Seek("=", Suppcode)
            If Not rs2.NoMatch Then
                If EditRec(rs2) = False Then
                    Throw New System.Exception("Error-Edit " & rs2.Name & "-" & errorMessage)
                End If
            Else
                ' An unknown supplier is created with the store's area and report code PX, just as
                ' in the customer path.
                If AddNewRec(rs2) = False Then Throw New System.Exception("Error-AddNew " & rs2.Name & "-" & errorMessage)
                rs2.Fields("SuppCode").Value = Trim(ps.Fields("custsupp").Value & "")
                rs2.Fields("area").Value = StoreCode ' sub area
                rs2.Fields("rptcode").Value = "PX"
            End If

            rs2.Fields("LastPdDate").Value = ps.Fields("TrnDate").Value
            rs2.Fields("PaidMtd").Value = Val(rs2.Fields("PaidMtd").Value & "") + Val(ps.Fields("Amount").Value & "")
            rs2.Fields("PaidYtd").Value = Val(rs2.Fields("PaidYtd").Value & "") + Val(ps.Fields("Amount").Value & "")
            ' Uses the same month-boundary ageing as receipts: 0 or fewer months selects Current,
            ' 1 selects ThirtyDays, 2 selects SixtyDays and 3 or more selects NinetyDays.
            Dim months As Integer = CInt(DateDiff(DateInterval.Month, CDate(ps.Fields("ApplyDate").Value), CDate(rsInfo.Fields("VelvatixDate").Value)))
            If months <= 0 Then
                rs2.Fields("Current").Value = Val(rs2.Fields("Current").Value & "") - Val(ps.Fields("Amount").Value & "")
            ElseIf months = 1 Then
                rs2.Fields("ThirtyDays").Value = Val(rs2.Fields("ThirtyDays").Value & "") - Val(ps.Fields("Amount").Value & "")
            ElseIf months = 2 Then
                rs2.Fields("SixtyDays").Value = Val(rs2.Fields("SixtyDays").Value & "") - Val(ps.Fields("Amount").Value & "")
            ElseIf months >= 3 Then
                rs2.Fields("NinetyDays").Value = Val(rs2.Fields("NinetyDays").Value & "") - Val(ps.Fields("Amount").Value & "")
            End If

            ' Total is rebuilt from the four buckets after the selected bucket has been reduced.
            rs2.Fields("Total").Value = Val(rs2.Fields("Current").Value & "") + Val(rs2.Fields("ThirtyDays").Value & "") + Val(rs2.Fields("SixtyDays").Value & "") + Val(rs2.Fields("NinetyDays").Value & "")
            rs2.Fields("LastModified").Value = rsInfo.Fields("VelvatixDate").Value
            If UpdateRec(rs2) = False Then Throw New System.Exception("Error-Update " & rs2.Name & "-" & errorMessage)

            'update supp graph
            Year = DateAndTime.Year(CDate(ps.Fields("trndate").Value & ""))
            Month = DateAndTime.Month(CDate(ps.Fields("trndate").Value))
            ' A null trndate throws here, after the supplier and Pbstrans rows are already saved.
            rs.Seek("=", Suppcode, Year, Month)
            If Not rs.NoMatch Then
                If EditRec(rs) = False Then
                    Throw New System.Exception("Error-Edit " & rs.Name & "-" & errorMessage)
                End If
            Else
                If AddNewRec(rs) = False Then Throw New System.Exception("Error-AddNew " & rs.Name & "-" & errorMessage)
                rs.Fields("SuppCode").Value = Suppcode
                rs.Fields("Year").Value = Year
                rs.Fields("Month").Value = Month
            End If
            ' PaidVal accumulates all payments for that supplier and month.
            rs.Fields("PaidVal").Value = Val(rs.Fields("PaidVal").Value & "") + Val(ps.Fields("Amount").Value & "")
            If UpdateRec(rs) = False Then Throw New System.Exception("Error-Update" & rs.Name & "-" & errorMessage)
            rsInfo.Close()
            rs2.Close()
            ps2.Close()
            rs.Close()
            Return "Success"
        Catch ex As Exception
            ' The recordsets are closed in the same order as on the success path before the "!"
            ' message is returned.
            rsInfo.Close()
            rs2.Close()
            ps2.Close()
            rs.Close()
            Return "!" & ex.Message
        End Try

    End Function

End Class
