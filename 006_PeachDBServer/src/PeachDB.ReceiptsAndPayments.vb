' Posts one receipt or supplier payment row from ps against its invoice in Pbstrans, then rolls
' the amount into the customer or supplier ledger and into a per-month graph table. Both functions
' follow the same order: find the invoice, add the amount to Paid and recompute UnPaid, seek or
' create the account by trimmed code and reduce one aged bucket, then seek or create the
' year/month row and add the amount there. Each function opens its own recordsets and closes them
' before each of its returns. The result string is "Success", a leading ":" when no invoice
' matches, or "!" followed by the error text when an edit, add or update fails.
#Region "Imports Statements"
Imports Microsoft.VisualBasic
Imports DA = DAO

#End Region

Partial Public Class PeachDB

#Region "Member Variables"

#End Region


#Region "Private Functions"
    ''' <summary>
    ''' Handles a customer receipt. The invoice is looked up by building the Pbstrans ID from a
    ''' prefix plus InvNo, so InvNo 1234 is tried first as IE1234 and then as JN1234, both
    ''' restricted to Billto equal to CustSupp.
    ''' </summary>
    Private Function UpdateCustomerReceipts(ByVal StoreCode As String, ByVal pbsdb As DA.Database, ByVal ps As DA.Recordset) As String
        Dim rsCustomer As DA.Recordset
        Dim rsInfo As DA.Recordset
        Dim rsPbstrans As DA.Recordset
        Dim rsCustGrph As DA.Recordset

        Dim custCode As String
        Dim m, y As Integer
        Dim cs As String

        ' Info, customer and CustGrph are opened by table name so Index and Seek can be used on
        ' them; Info is read only from its current row for VelvatixDate.
        rsInfo = pbsdb.OpenRecordset("Info")
        rsCustomer = pbsdb.OpenRecordset("customer")
        rsPbstrans = pbsdb.OpenRecordset("Pbstrans")
        rsCustomer.Index = "CustCode"
        rsCustGrph = pbsdb.OpenRecordset("CustGrph")
        rsCustGrph.Index = "CustCode"
        ' Single quotes in InvNo and CustSupp are doubled so they stay literal inside the SQL
        ' string.
        cs = "Select * from Pbstrans where id= '" & "IE" & Replace(ps.Fields("InvNo").Value & "", "'", "''") & "' and Billto='" & Replace(ps.Fields("CustSupp").Value & "", "'", "''") & "'"
        ' The table recordset opened for Pbstrans is replaced here by the IE query result.
        rsPbstrans.Close()
        rsPbstrans = pbsdb.OpenRecordset(cs)
        If rsPbstrans.RecordCount = 0 Then
            rsPbstrans.Close()
            cs = "Select * from Pbstrans where id= '" & "JN" & Replace(ps.Fields("InvNo").Value & "", "'", "''") & "' and Billto='" & Replace(ps.Fields("CustSupp").Value & "", "'", "''") & "'"
            rsPbstrans = pbsdb.OpenRecordset(cs)
        End If
        Try
            ' Zero here means neither the IE nor the JN lookup matched; this path returns ":"
            ' instead of "!", so a caller can tell a missing invoice from a failed write.
            If rsPbstrans.RecordCount = 0 Then
                rsInfo.Close()
                rsCustomer.Close()
                rsPbstrans.Close()
                rsCustGrph.Close()
                Return ":No Matching Invoice:" & ps.Fields("InvNo").Value & " for Receipt"
            End If
            ' Only the current row of rsPbstrans is paid, even if several rows match.
            If EditRec(rsPbstrans) = False Then Throw New System.Exception("Error-Edit " & rsPbstrans.Name & "-" & errorMessage)
            ' Appending "" before Val turns a Null field into 0. With Total 500, Paid 200 and
            ' Amount 150, Paid becomes 350 and UnPaid 150.
            rsPbstrans.Fields("Paid").Value = Val(rsPbstrans.Fields("Paid").Value & "") + Val(ps.Fields("Amount").Value & "")
            rsPbstrans.Fields("UnPaid").Value = Val(rsPbstrans.Fields("Total").Value & "") - Val(rsPbstrans.Fields("Paid").Value & "")
            rsPbstrans.Fields("LastPaid").Value = ps.Fields("TrnDate").Value
            If UpdateRec(rsPbstrans) = False Then Throw New System.Exception("Error-Update " & rsPbstrans.Name & "-" & errorMessage)
            ' The trimmed code is used for both seeks and is what a newly added customer or graph
            ' row stores.
            custCode = Trim((ps.Fields("CustSupp").Value & ""))
            rsCustomer.Seek("=", custCode)
            If Not rsCustomer.NoMatch Then
                If EditRec(rsCustomer) = False Then
                    Throw New System.Exception("Error-Edit " & rsCustomer.Name & "-" & errorMessage)
                End If
            Else
                ' An unknown customer is created on the fly, with the store code as its area and
                ' PX as its report code.
                If AddNewRec(rsCustomer) = False Then
                    Throw New System.Exception("Error-AddNew " & rsCustomer.Name & "-" & errorMessage)
                End If
                rsCustomer.Fields("CustCode").Value = Trim(ps.Fields("custsupp").Value & "")
                rsCustomer.Fields("area").Value = StoreCode
                rsCustomer.Fields("rptcode").Value = "PX"
            End If
            rsCustomer.Fields("LastPdDate").Value = ps.Fields("TrnDate").Value
            ' Month-to-date and year-to-date receipts both grow by the receipt amount.
            rsCustomer.Fields("RecMtd").Value = Val(rsCustomer.Fields("RecMtd").Value & "") + Val(ps.Fields("Amount").Value & "")
            rsCustomer.Fields("RecYtd").Value = Val(rsCustomer.Fields("RecYtd").Value & "") + Val(ps.Fields("Amount").Value & "")
            ' Counts calendar-month boundaries between ApplyDate and the system date in Info, not
            ' elapsed days. For example, ApplyDate 31 Jan and VelvatixDate 1 Feb give 1, so the amount
            ' comes off ThirtyDays. An ApplyDate after VelvatixDate gives a negative value and is
            ' treated as Current.
            m = DateDiff(Microsoft.VisualBasic.DateInterval.Month, CDate(ps.Fields("ApplyDate").Value), CDate(rsInfo.Fields("VelvatixDate").Value))
            ' A receipt lowers the balance, so the chosen bucket is reduced rather than increased.
            If m <= 0 Then
                rsCustomer.Fields("Current").Value = Val(rsCustomer.Fields("Current").Value & "") - Val(ps.Fields("Amount").Value & "")
            ElseIf m = 1 Then
                rsCustomer.Fields("ThirtyDays").Value = Val(rsCustomer.Fields("ThirtyDays").Value & "") - Val(ps.Fields("Amount").Value & "")
            ElseIf m = 2 Then
                rsCustomer.Fields("SixtyDays").Value = Val(rsCustomer.Fields("SixtyDays").Value & "") - Val(ps.Fields("Amount").Value & "")
            ElseIf m >= 3 Then
                rsCustomer.Fields("NinetyDays").Value = Val(rsCustomer.Fields("NinetyDays").Value & "") - Val(ps.Fields("Amount").Value & "")
            End If
            ' Total is rebuilt from the four buckets instead of being reduced by the amount. With
            ' Current 100, ThirtyDays 50, SixtyDays 0, NinetyDays 20 and a receipt of 30 when m is
            ' 1, ThirtyDays becomes 20 and Total 140.
            rsCustomer.Fields("Total").Value = Val(rsCustomer.Fields("Current").Value & "") + Val(rsCustomer.Fields("ThirtyDays").Value & "") + Val(rsCustomer.Fields("SixtyDays").Value & "") + Val(rsCustomer.Fields("NinetyDays").Value & "")
            ' LastModified takes the system date from Info, not the receipt's TrnDate.
            rsCustomer.Fields("LastModified").Value = rsInfo.Fields("VelvatixDate").Value

            If UpdateRec(rsCustomer) = False Then Throw New System.Exception("Error-Update " & rsCustomer.Name & "-" & errorMessage)
            ' m is reused: it held the aging difference and now holds the month of TrnDate. The
            ' graph row is keyed by code, year and month of the transaction date, not of
            ' ApplyDate.
            y = Year(ps.Fields("TrnDate").Value & "")
            m = Month(ps.Fields("TrnDate").Value)
            ' The three Seek values must match the fields of the CustCode index in this order.
            rsCustGrph.Seek("=", custCode, y, m)
            If Not rsCustGrph.NoMatch Then
                If EditRec(rsCustGrph) = False Then
                    Throw New System.Exception("Error-Edit " & rsCustGrph.Name & "-" & errorMessage)
                End If
            Else
                If AddNewRec(rsCustGrph) = False Then
                    Throw New System.Exception("Error-Edit " & rsCustGrph.Name & "-" & errorMessage)
                End If
                rsCustGrph.Fields("CustCode").Value = custCode
                rsCustGrph.Fields("Year").Value = y
                rsCustGrph.Fields("Month").Value = m
            End If
            ' RcptVal accumulates every receipt for that customer in that calendar month.
            rsCustGrph.Fields("RcptVal").Value = Val(rsCustGrph.Fields("RcptVal").Value & "") + Val(ps.Fields("Amount").Value & "")
            If UpdateRec(rsCustGrph) = False Then
                Throw New System.Exception("Error-Edit " & rsCustGrph.Name & "-" & errorMessage)
            End If

            ' All four recordsets are closed before returning so none stay open after the call.
            rsPbstrans.Close()
            rsInfo.Close()
            rsCustomer.Close()
            rsCustGrph.Close()
            Return "Success"
        Catch ex As Exception
            ' Any failure thrown from the edit, add or update checks lands here. Writes made by
            ' earlier UpdateRec calls in this method are not reversed here.
            rsPbstrans.Close()
            rsInfo.Close()
            rsCustomer.Close()
            rsCustGrph.Close()
            Return "!" & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Handles a supplier payment. Unlike receipts, the invoice is matched on separate SuppCode and
    ''' InvNo fields, with the ID only required to start with GI; the Like pattern uses the *
    ''' wildcard of the DAO query syntax.
    ''' </summary>
    Private Function UpdateSupplierPayments(ByVal StoreCode As String, ByVal pbsdb As DA.Database, ByVal ps As DA.Recordset) As String

        Dim cs As String
        Dim rsSupplier As DA.Recordset
        Dim rsPbstrans As DA.Recordset
        Dim rsInfo As DA.Recordset
        Dim rsSuppGrph As DA.Recordset

        Dim suppCode As String
        Dim m, y As Integer

        rsInfo = pbsdb.OpenRecordset("Info")
        rsSupplier = pbsdb.OpenRecordset("Supplier")
        rsSupplier.Index = "SuppCode"

        rsSuppGrph = pbsdb.OpenRecordset("SuppGrph")
        rsSuppGrph.Index = "SuppCode"

        cs = "Select * from Pbstrans where ID Like 'GI*' and SuppCode='" & Replace(ps.Fields("CustSupp").Value & "", "'", "''") & "' and InvNo='" & Replace(ps.Fields("InvNo").Value & "", "'", "''") & "'"
        ' As with receipts, only the current row of the result is paid, even if several GI rows
        ' match.
        rsPbstrans = pbsdb.OpenRecordset(cs)

        Try
            If rsPbstrans.RecordCount = 0 Then
                rsInfo.Close()
                rsSupplier.Close()
                rsSuppGrph.Close()
                rsPbstrans.Close()
                ' A missing invoice returns a ":" message without touching Supplier or SuppGrph.
                Return ":No Matching Invoice: " & ps.Fields("InvNo").Value & " for Supplier Payment "
            End If
            If EditRec(rsPbstrans) = False Then Throw New System.Exception("Error-Edit " & rsPbstrans.Name & "-" & errorMessage)
            rsPbstrans.Fields("Paid").Value = Val(rsPbstrans.Fields("Paid").Value & "") + Val(ps.Fields("Amount").Value & "")
            ' UnPaid is recomputed from Total and the new Paid, not decremented, so it follows
            ' Total if Total was edited.
            rsPbstrans.Fields("UnPaid").Value = Val(rsPbstrans.Fields("Total").Value & "") - Val(rsPbstrans.Fields("Paid").Value & "")
            rsPbstrans.Fields("LastPaid").Value = ps.Fields("TrnDate").Value
            If UpdateRec(rsPbstrans) = False Then Throw New System.Exception("Error-Update " & rsPbstrans.Name & "-" & errorMessage)

            suppCode = Trim((ps.Fields("CustSupp").Value & ""))
            rsSupplier.Seek("=", suppCode)
            If Not rsSupplier.NoMatch Then
                If EditRec(rsSupplier) = False Then
                    Throw New System.Exception("Error-Edit " & rsSupplier.Name & "-" & errorMessage)
                End If
            Else
                ' An unknown supplier is created with the store code as area and PX as report
                ' code, matching the customer path.
                If AddNewRec(rsSupplier) = False Then
                    Throw New System.Exception("Error-AddNew " & rsSupplier.Name & "-" & errorMessage)
                End If
                rsSupplier.Fields("SuppCode").Value = Trim(ps.Fields("custsupp").Value & "")
                rsSupplier.Fields("area").Value = StoreCode
                rsSupplier.Fields("rptcode").Value = "PX"
            End If
            rsSupplier.Fields("LastPdDate").Value = ps.Fields("TrnDate").Value
            ' PaidMtd and PaidYtd both grow by the payment amount.
            rsSupplier.Fields("PaidMtd").Value = Val(rsSupplier.Fields("PaidMtd").Value & "") + Val(ps.Fields("Amount").Value & "")
            rsSupplier.Fields("PaidYtd").Value = Val(rsSupplier.Fields("PaidYtd").Value & "") + Val(ps.Fields("Amount").Value & "")
            ' Uses the same calendar-month count between ApplyDate and VelvatixDate as receipts: 0
            ' or less reduces Current, 1 ThirtyDays, 2 SixtyDays, 3 or more NinetyDays.
            m = DateDiff(Microsoft.VisualBasic.DateInterval.Month, CDate(ps.Fields("ApplyDate").Value), CDate(rsInfo.Fields("VelvatixDate").Value))
            If m <= 0 Then
                rsSupplier.Fields("Current").Value = Val(rsSupplier.Fields("Current").Value & "") - Val(ps.Fields("Amount").Value & "")
            ElseIf m = 1 Then
                rsSupplier.Fields("ThirtyDays").Value = Val(rsSupplier.Fields("ThirtyDays").Value & "") - Val(ps.Fields("Amount").Value & "")
            ElseIf m = 2 Then
                rsSupplier.Fields("SixtyDays").Value = Val(rsSupplier.Fields("SixtyDays").Value & "") - Val(ps.Fields("Amount").Value & "")
            ElseIf m >= 3 Then
                rsSupplier.Fields("NinetyDays").Value = Val(rsSupplier.Fields("NinetyDays").Value & "") - Val(ps.Fields("Amount").Value & "")
            End If
            ' Total is the sum of the four buckets after the reduction.
            rsSupplier.Fields("Total").Value = Val(rsSupplier.Fields("Current").Value & "") + Val(rsSupplier.Fields("ThirtyDays").Value & "") + Val(rsSupplier.Fields("SixtyDays").Value & "") + Val(rsSupplier.Fields("NinetyDays").Value & "")
            rsSupplier.Fields("LastModified").Value = rsInfo.Fields("VelvatixDate").Value
            If UpdateRec(rsSupplier) = False Then Throw New System.Exception("Error-Update " & rsSupplier.Name & "-" & errorMessage)

            ' The graph month comes from trndate; m no longer holds the aging difference after
            ' this.
            y = Year(ps.Fields("trndate").Value & "")
            m = Month(ps.Fields("trndate").Value)

            ' The SuppCode index must cover supplier code, year and month in this order for the
            ' three-value Seek.
            rsSuppGrph.Seek("=", suppCode, y, m)
            If Not rsSuppGrph.NoMatch Then
                If EditRec(rsSuppGrph) = False Then
                    Throw New System.Exception("Error-Edit " & rsSuppGrph.Name & "-" & errorMessage)
                End If
            Else
                If AddNewRec(rsSuppGrph) = False Then
                    Throw New System.Exception("Error-AddNew " & rsSuppGrph.Name & "-" & errorMessage)
                End If
                rsSuppGrph.Fields("SuppCode").Value = suppCode
                rsSuppGrph.Fields("Year").Value = y
                rsSuppGrph.Fields("Month").Value = m
            End If
            ' PaidVal accumulates every payment for that supplier in that calendar month.
            rsSuppGrph.Fields("PaidVal").Value = Val(rsSuppGrph.Fields("PaidVal").Value & "") + Val(ps.Fields("Amount").Value & "")
            If UpdateRec(rsSuppGrph) = False Then
                Throw New System.Exception("Error-Update" & rsSuppGrph.Name & "-" & errorMessage)
            End If
            rsInfo.Close()
            rsSupplier.Close()
            rsPbstrans.Close()
            rsSuppGrph.Close()
            Return "Success"
        Catch ex As Exception
            ' Failures thrown from the edit, add or update checks end here; earlier successful
            ' updates in this method are not reversed.
            rsInfo.Close()
            rsSupplier.Close()
            rsPbstrans.Close()
            rsSuppGrph.Close()
            Return "!" & ex.Message
        End Try
    End Function


#End Region

End Class
