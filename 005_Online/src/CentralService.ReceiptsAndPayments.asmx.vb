' Posts one customer receipt or supplier payment, taken from the current row of the caller's DAO
' recordset, into the database in three steps: the matching invoice row in Pbstrans, then the
' customer or supplier balance row, then that party's per-month graph row. Each function opens its
' own recordsets, makes every change through the EditRec, AddNewRec and UpdateRec helpers, and
' closes what it opened on each exit path. The result is a string: "Success", a message starting
' with ":" when no invoice matches, or "!" followed by the text of the exception that was raised.
' The source row supplies InvNo, CustSupp, Amount, TrnDate and ApplyDate, and the Info table
' supplies VelvatixDate for ageing and LastModified.
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Data.OleDb

Imports Infragistics.WebUI.UltraWebGrid
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports MobileSales.ClassManagement
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.Data.SqlServerCe
Imports M4USMS

Partial Public Class CentralService
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Reads only the row ps is positioned on and never moves it. Each Val(field &amp; "") turns a
    ''' Null field into 0, so an empty Amount posts nothing instead of raising an error.
    ''' </summary>
    Private Function UpdateCustomerReceipts(ByVal StoreCode As String, ByVal pbsdb As DAO.Database, ByVal ps As DAO.Recordset) As String

        Dim GrphRec As DAO.Recordset
        ' Only the row this recordset sits on after opening is read, for VelvatixDate.
        Dim infors As DAO.Recordset = pbsdb.OpenRecordset("Info")
        Dim CustRec As DAO.Recordset = pbsdb.OpenRecordset("customer")
        Dim TransRec As DAO.Recordset = pbsdb.OpenRecordset("Pbstrans")

        ' UpdateCustomer Receivables etc ...
        CustRec.Index = "CustCode"
        ' The index must be set before Seek. The Seek on this table passes code, year and month,
        ' so this index takes those three keys.
        GrphRec = pbsdb.OpenRecordset("CustGrph")
        GrphRec.Index = "CustCode"
        ' Single quotes are doubled so a value containing an apostrophe stays inside its SQL
        ' literal. For example, InvNo 1043 and CustSupp O'Neil give id='IE1043' and
        ' Billto='O''Neil'.
        Dim strSQL As String = "Select * from Pbstrans where id= 'IE" & Replace(ps.Fields("InvNo").Value & "", "'", "''") & "' and Billto='" _
                                  & Replace(ps.Fields("CustSupp").Value & "", "'", "''") & "'"


        TransRec.Close()
        TransRec = pbsdb.OpenRecordset(strSQL)


        ' If no row matches with the "IE" prefix, the same invoice is looked up again with the
        ' "JN" prefix.
        If TransRec.RecordCount = 0 Then
            TransRec.Close()
            strSQL = "Select * from Pbstrans where id= 'JN" & Replace(ps.Fields("InvNo").Value & "", "'", "''") & "' and Billto='" _
                                 & Replace(ps.Fields("CustSupp").Value & "", "'", "''") & "'"
            TransRec = pbsdb.OpenRecordset(strSQL)
        End If

        Try
            ' This return happens before any field is edited, so no table changes when the invoice
            ' cannot be found.
            If TransRec.RecordCount = 0 Then

                Dim InvNo As String = ps.Fields("InvNo").Value & ""

                infors.Close()
                CustRec.Close()
                TransRec.Close()
                GrphRec.Close()

                Return ":No Matching Invoice:" & InvNo & " for Receipt"

            End If

            ' If the query matches more than one row, only the first one gets the payment.
            If EditRec(TransRec) = False Then Throw New System.Exception("Locking Error-Edit " & TransRec.Name)
            TransRec.Fields("Paid").Value = Val(TransRec.Fields("Paid").Value & "") + Val(ps.Fields("Amount").Value & "")
            ' UnPaid is recalculated from Total and the new Paid rather than reduced step by step.
            ' For example, Total 500, Paid 200 and Amount 100 give Paid 300 and UnPaid 200.
            TransRec.Fields("UnPaid").Value = Val(TransRec.Fields("Total").Value & "") - Val(TransRec.Fields("Paid").Value & "")

            TransRec.Fields("LastPaid").Value = ps.Fields("TrnDate").Value
            If UpdateRec(TransRec) = False Then Throw New System.Exception("Locking Error-Update " & TransRec.Name)
            Dim custcode As String
            ' The trimmed code is used for the customer Seek and for the graph key, and it is the
            ' value stored on a new customer row.
            custcode = Trim(ps.Fields("CustSupp").Value & "")
            CustRec.Seek("=", custcode)
            If Not CustRec.NoMatch Then

                If EditRec(CustRec) = False Then Throw New System.Exception("Locking Error-Edit " & CustRec.Name)

            Else

                ' A new customer row has empty balance fields, which Val reads as 0, so the bucket
                ' chosen below starts at minus the amount.
                If AddNewRec(CustRec) = False Then Throw New System.Exception("Locking Error-AddNew " & CustRec.Name)
                CustRec.Fields("CustCode").Value = Trim("" & ps.Fields("custsupp").Value)
                CustRec.Fields("area").Value = StoreCode
                CustRec.Fields("rptcode").Value = "PX"

            End If
            Dim ageing As Integer
            CustRec.Fields("LastPdDate").Value = ps.Fields("TrnDate").Value

            ' The month-to-date and year-to-date receipt totals rise by the full amount, whatever
            ' bucket the ageing selects.
            CustRec.Fields("RecMtd").Value = Val(CustRec.Fields("RecMtd").Value & "") + Val(ps.Fields("Amount").Value & "")
            CustRec.Fields("RecYtd").Value = Val(CustRec.Fields("RecYtd").Value & "") + Val(ps.Fields("Amount").Value & "")
            ' DateDiff by month counts calendar-month boundaries crossed, not 30-day spans. For
            ' example, ApplyDate 31 Jan and VelvatixDate 1 Mar gives 2, so the receipt reduces
            ' SixtyDays. An ApplyDate later than VelvatixDate gives a negative value and lands in
            ' Current.
            ageing = DateDiff(DateInterval.Month, ps.Fields("ApplyDate").Value, infors.Fields("VelvatixDate").Value)
            ' Exactly one bucket is reduced. For example, an ageing of 5 falls through to the last
            ' branch and lowers NinetyDays.
            If ageing <= 0 Then
                CustRec.Fields("Current").Value = Val("" & CustRec.Fields("Current").Value) - Val("" & ps.Fields("Amount").Value)
            ElseIf ageing = 1 Then
                CustRec.Fields("ThirtyDays").Value = Val("" & CustRec.Fields("ThirtyDays").Value) - Val("" & ps.Fields("Amount").Value)
            ElseIf ageing = 2 Then
                CustRec.Fields("SixtyDays").Value = Val("" & CustRec.Fields("SixtyDays").Value) - Val("" & ps.Fields("Amount").Value)
            ElseIf ageing >= 3 Then
                CustRec.Fields("NinetyDays").Value = Val("" & CustRec.Fields("NinetyDays").Value) - Val("" & ps.Fields("Amount").Value)
            End If
            ' Total is rebuilt from the four buckets instead of being adjusted, so after each
            ' receipt it equals their sum.
            CustRec.Fields("Total").Value = Val("" & CustRec.Fields("Current").Value) + Val("" & CustRec.Fields("ThirtyDays").Value) _
                                                  + Val("" & CustRec.Fields("SixtyDays").Value) + Val("" & CustRec.Fields("NinetyDays").Value)
            CustRec.Fields("LastModified").Value = infors.Fields("VelvatixDate").Value

            If UpdateRec(CustRec) = False Then Throw New System.Exception("Locking Error-Update " & CustRec.Name)

            ' And the graph files 

            Dim mth As Integer
            Dim yr As Integer

            ' The graph row is keyed by when the money was received (TrnDate), not by ApplyDate,
            ' so a TrnDate in March gives mth 3.
            yr = Year(ps.Fields("TrnDate").Value & "")
            mth = Month(ps.Fields("TrnDate").Value)
            GrphRec.Seek("=", custcode, yr, mth)

            If Not GrphRec.NoMatch Then
                If EditRec(GrphRec) = False Then Throw New System.Exception("Locking Error-Edit" & GrphRec.Name)
            Else
                ' Setting the three key fields on a new row lets the next receipt for the same
                ' customer and month find it with Seek.
                If AddNewRec(GrphRec) = False Then Throw New System.Exception("Locking Error-Edit" & GrphRec.Name)
                GrphRec.Fields("CustCode").Value = custcode
                GrphRec.Fields("Year").Value = yr
                GrphRec.Fields("Month").Value = mth
            End If

            ' RcptVal builds up the total of all receipts for that customer, year and month.
            GrphRec.Fields("RcptVal").Value = Val(GrphRec.Fields("RcptVal").Value & "") + Val(ps.Fields("Amount").Value & "")
            If UpdateRec(GrphRec) = False Then Throw New System.Exception("Locking Error-Edit" & GrphRec.Name)
            TransRec.Close()
            infors.Close()
            CustRec.Close()
            GrphRec.Close()

            Return "Success"
        Catch ex As System.Exception
            ' Every recordset is closed before the exception text is returned with a leading "!".
            TransRec.Close()
            infors.Close()
            CustRec.Close()
            GrphRec.Close()

            Return "!" & ex.Message

        End Try

    End Function
    ''' <summary>
    ''' Follows the same steps as the customer path, using the Supplier and SuppGrph tables and the
    ''' PaidMtd, PaidYtd and PaidVal fields. The invoice lookup differs: one query and no second
    ''' prefix.
    ''' </summary>
    Private Function UpdateSupplierPayments(ByVal StoreCode As String, ByVal pbsdb As DAO.Database, ByVal ps As DAO.Recordset) As String
        Dim infors As DAO.Recordset = pbsdb.OpenRecordset("Info")
        Dim SuppRec As DAO.Recordset = pbsdb.OpenRecordset("Supplier")
        Dim GrphRec As DAO.Recordset
        Dim TransRec As DAO.Recordset


        SuppRec.Index = "SuppCode"
        GrphRec = pbsdb.OpenRecordset("SuppGrph")
        GrphRec.Index = "SuppCode"

        ' In Jet SQL, * is the Like wildcard, so any ID beginning with GI matches, together with
        ' the supplier code and invoice number.
        TransRec = pbsdb.OpenRecordset("Select * from Pbstrans where ID Like 'GI*' and SuppCode='" & Replace(ps.Fields("CustSupp").Value & "", "'", "''") & "' and InvNo='" & Replace(ps.Fields("InvNo").Value & "", "'", "''") & "'")


        Try

            ' Returns the ":" message before any edit, so the supplier tables stay unchanged when
            ' no invoice matches.
            If TransRec.RecordCount = 0 Then

                infors.Close()
                SuppRec.Close()
                GrphRec.Close()
                TransRec.Close()

                Return ":No Matching Invoice: " & ps.Fields("InvNo").Value & " for Supplier Payment "
            End If
            If EditRec(TransRec) = False Then Throw New System.Exception("Locking Error-Edit" & TransRec.Name)
            TransRec.Fields("Paid").Value = Val(TransRec.Fields("Paid").Value & "") + Val(ps.Fields("Amount").Value & "")
            ' The arithmetic is the same as for receipts: UnPaid is Total minus the Paid total
            ' after this payment.
            TransRec.Fields("UnPaid").Value = Val(TransRec.Fields("Total").Value & "") - Val(TransRec.Fields("Paid").Value & "")

            TransRec.Fields("LastPaid").Value = ps.Fields("TrnDate").Value
            If UpdateRec(TransRec) = False Then Throw New System.Exception("Locking Error-Update" & TransRec.Name)
            Dim SuppCode As String
            SuppCode = Trim(ps.Fields("CustSupp").Value & "")
            SuppRec.Seek("=", SuppCode)
            If Not SuppRec.NoMatch Then

                If EditRec(SuppRec) = False Then Throw New System.Exception("Locking Error-Edit" & SuppRec.Name)

            Else

                ' A supplier that has no row yet gets one, tagged with the store's area code,
                ' before its balances are updated.
                If AddNewRec(SuppRec) = False Then Throw New System.Exception("Locking Error-AddNew" & SuppRec.Name)
                SuppRec.Fields("SuppCode").Value = Trim("" & ps.Fields("custsupp").Value)
                SuppRec.Fields("area").Value = StoreCode
                SuppRec.Fields("rptcode").Value = "PX"

            End If

            SuppRec.Fields("LastPdDate").Value = ps.Fields("TrnDate").Value


            Dim ageing As Integer
            SuppRec.Fields("PaidMtd").Value = Val(SuppRec.Fields("PaidMtd").Value & "") + Val(ps.Fields("Amount").Value & "")
            SuppRec.Fields("PaidYtd").Value = Val(SuppRec.Fields("PaidYtd").Value & "") + Val(ps.Fields("Amount").Value & "")
            ' Counts calendar-month boundaries the same way as for customers. An ApplyDate in the
            ' month before VelvatixDate gives 1 and reduces ThirtyDays.
            ageing = DateDiff(DateInterval.Month, ps.Fields("ApplyDate").Value, infors.Fields("VelvatixDate").Value)

            If ageing <= 0 Then
                SuppRec.Fields("Current").Value = Val(SuppRec.Fields("Current").Value & "") - Val(ps.Fields("Amount").Value & "")
            ElseIf ageing = 1 Then
                SuppRec.Fields("ThirtyDays").Value = Val(SuppRec.Fields("ThirtyDays").Value & "") - Val(ps.Fields("Amount").Value & "")
            ElseIf ageing = 2 Then
                SuppRec.Fields("SixtyDays").Value = Val(SuppRec.Fields("SixtyDays").Value & "") - Val(ps.Fields("Amount").Value & "")
            ElseIf ageing >= 3 Then
                SuppRec.Fields("NinetyDays").Value = Val(SuppRec.Fields("NinetyDays").Value & "") - Val(ps.Fields("Amount").Value & "")
            End If
            ' Total is again the sum of the four buckets after one of them has been reduced.
            SuppRec.Fields("Total").Value = Val(SuppRec.Fields("Current").Value & "") + Val(SuppRec.Fields("ThirtyDays").Value & "") _
                                             + Val(SuppRec.Fields("SixtyDays").Value & "") + Val(SuppRec.Fields("NinetyDays").Value & "")
            SuppRec.Fields("LastModified").Value = infors.Fields("VelvatixDate").Value

            If UpdateRec(SuppRec) = False Then Throw New System.Exception("Locking Error-Update" & SuppRec.Name)


            Dim mth As Integer
            Dim yr As Integer

            ' The year and month come from trndate, so the payment is recorded in the graph row
            ' for the month it was made.
            yr = Year(ps.Fields("trndate").Value & "")
            mth = Month(ps.Fields("trndate").Value)
            GrphRec.Seek("=", SuppCode, yr, mth)

            If Not GrphRec.NoMatch Then
                If EditRec(GrphRec) = False Then Throw New System.Exception("Locking Error-Edit" & GrphRec.Name)
            Else
                If AddNewRec(GrphRec) = False Then Throw New System.Exception("Locking Error-Edit" & GrphRec.Name)
                GrphRec.Fields("SuppCode").Value = SuppCode
                GrphRec.Fields("Year").Value = yr
                GrphRec.Fields("Month").Value = mth
            End If

            ' PaidVal builds up the total of all payments for that supplier, year and month.
            GrphRec.Fields("PaidVal").Value = Val(GrphRec.Fields("PaidVal").Value & "") + Val(ps.Fields("Amount").Value & "")
            If UpdateRec(GrphRec) = False Then Throw New System.Exception("Locking Error-Edit" & GrphRec.Name)
            infors.Close()
            SuppRec.Close()
            TransRec.Close()
            GrphRec.Close()
            Return "Success"

        Catch ex As System.Exception

            ' The catch path closes the same four recordsets before returning the "!" message.
            infors.Close()
            SuppRec.Close()
            TransRec.Close()
            GrphRec.Close()

            Return "!" & ex.Message

        End Try

    End Function
End Class
