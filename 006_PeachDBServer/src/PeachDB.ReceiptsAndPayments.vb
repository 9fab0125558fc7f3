#Region "Imports Statements"
Imports Microsoft.VisualBasic
Imports DA = DAO

#End Region

Partial Public Class PeachDB

#Region "Member Variables"

#End Region


#Region "Private Functions"
    ''' <summary>
    ''' Applies a receipt row in ps to its invoice, the customer's balances and the monthly history.
    ''' Returns "Success", a ":" message when no invoice matches, or "!" plus the error text. Each
    ''' record is saved as soon as it is changed, so an error later on leaves the earlier saves in
    ''' place.
    ''' </summary>
    Private Function UpdateCustomerReceipts(ByVal StoreCode As String, ByVal pbsdb As DA.Database, ByVal ps As DA.Recordset) As String
        Dim s As DA.Recordset
        Dim si As DA.Recordset
        Dim ss As DA.Recordset
        Dim stmp As DA.Recordset

        Dim ssum As String
        Dim [cstr] As String
        Dim m, y As Integer
        Dim cs As String

        si = pbsdb.OpenRecordset("Info")
        s = pbsdb.OpenRecordset("customer")
        ss = pbsdb.OpenRecordset("Pbstrans")
        s.Index = "CustCode"
        stmp = pbsdb.OpenRecordset("CustGrph")
        stmp.Index = "CustCode"
        ' Receipts are matched on an ID of "IE" plus the invoice number for the bill-to customer,
        ' then on "JN" plus the number. Single quotes are doubled so they stay inside the SQL
        ' literal.
        cs = "Select * from Pbstrans where id= '" & "IE" & Replace(ps.Fields("InvNo").Value & "", "'", "''") & "' and Billto='" & Replace(ps.Fields("CustSupp").Value & "", "'", "''") & "'"
        ss = pbsdb.OpenRecordset(cs)
        If ss.RecordCount = 0 Then
            cs = "Select * from Pbstrans where id= '" & "JN" & Replace(ps.Fields("InvNo").Value & "", "'", "''") & "' and Billto='" & Replace(ps.Fields("CustSupp").Value & "", "'", "''") & "'"
            ss = pbsdb.OpenRecordset(cs)
        End If
        Try
            If ss.RecordCount = 0 Then
                ssum = ps.Fields("InvNo").Value & ""
                si.Close()
                s.Close()
                ss.Close()
                stmp.Close()
                Return ":No Matching Invoice:" & ssum & " for Receipt"
            End If
            ' Only the current row of ss is paid, even if several rows match.
            EditRec(ss)
            ' Appending "" turns a Null field into an empty string, which Val reads as 0.
            ss.Fields("Paid").Value = Val(ss.Fields("Paid").Value & "") + Val(ps.Fields("Amount").Value & "")
            ' UnPaid is derived from the running Paid total. For example, Total 100 with Paid 40
            ' and a receipt of 25 gives Paid 65 and UnPaid 35. An overpayment makes UnPaid
            ' negative.
            ss.Fields("UnPaid").Value = Val(ss.Fields("Total").Value & "") - Val(ss.Fields("Paid").Value & "")
            ss.Fields("LastPaid").Value = ps.Fields("TrnDate").Value
            UpdateRec(ss)
            [cstr] = Trim((ps.Fields("CustSupp").Value & ""))
            ' When the customer is not found, a new row is created with this store's code and
            ' report code "PX", and the posting continues.
            s.Seek("=", [cstr])
            If Not s.NoMatch Then
                If EditRec(s) = False Then
                    Throw New System.Exception("Error-Edit " & s.Name & "-" & errorMessage)
                End If
            Else
                If AddNewRec(s) = False Then
                    Throw New System.Exception("Error-AddNew " & s.Name & "-" & errorMessage)
                End If
                s.Fields("CustCode").Value = Trim(ps.Fields("custsupp").Value & "")
                s.Fields("area").Value = StoreCode
                s.Fields("rptcode").Value = "PX"
            End If
            s.Fields("LastPdDate").Value = ps.Fields("TrnDate").Value
            s.Fields("RecMtd").Value = Val(s.Fields("RecMtd").Value & "") + Val(ps.Fields("Amount").Value & "")
            s.Fields("RecYtd").Value = Val(s.Fields("RecYtd").Value & "") + Val(ps.Fields("Amount").Value & "")
            ' Counts calendar-month boundaries between ApplyDate and the system date in Info, not
            ' elapsed days. For example, ApplyDate 31 Jan and VelvatixDate 1 Feb give 1, so the amount
            ' comes off ThirtyDays. An ApplyDate after VelvatixDate gives a negative value and is
            ' treated as Current.
            m = DateDiff(Microsoft.VisualBasic.DateInterval.Month, CDate(ps.Fields("ApplyDate").Value), CDate(si.Fields("VelvatixDate").Value))
            If m <= 0 Then
                s.Fields("Current").Value = Val(s.Fields("Current").Value & "") - Val(ps.Fields("Amount").Value & "")
            ElseIf m = 1 Then
                s.Fields("ThirtyDays").Value = Val(s.Fields("ThirtyDays").Value & "") - Val(ps.Fields("Amount").Value & "")
            ElseIf m = 2 Then
                s.Fields("SixtyDays").Value = Val(s.Fields("SixtyDays").Value & "") - Val(ps.Fields("Amount").Value & "")
            ElseIf m >= 3 Then
                s.Fields("NinetyDays").Value = Val(s.Fields("NinetyDays").Value & "") - Val(ps.Fields("Amount").Value & "")
            End If
            ' Total is rebuilt from the four buckets rather than reduced directly, so it always
            ' equals their sum even when a bucket goes negative.
            s.Fields("Total").Value = Val(s.Fields("Current").Value & "") + Val(s.Fields("ThirtyDays").Value & "") + Val(s.Fields("SixtyDays").Value & "") + Val(s.Fields("NinetyDays").Value & "")
            s.Fields("LastModified").Value = si.Fields("VelvatixDate").Value

            UpdateRec(s)
            y = Year(ps.Fields("TrnDate").Value & "")
            m = Month(ps.Fields("TrnDate").Value)
            ' Seeking with three values needs the CustCode index on CustGrph to cover code, year
            ' and month in that order. There is one history row per customer per month of TrnDate.
            stmp.Seek("=", [cstr], y, m)
            If Not stmp.NoMatch Then
                If EditRec(stmp) = False Then
                    Throw New System.Exception("Error-Edit " & stmp.Name & "-" & errorMessage)
                End If
            Else
                If AddNewRec(stmp) = False Then
                    Throw New System.Exception("Error-Edit " & stmp.Name & "-" & errorMessage)
                End If
                stmp.Fields("CustCode").Value = [cstr]
                stmp.Fields("Year").Value = y
                stmp.Fields("Month").Value = m
            End If
            stmp.Fields("RcptVal").Value = Val(stmp.Fields("RcptVal").Value & "") + Val(ps.Fields("Amount").Value & "")
            If UpdateRec(stmp) = False Then
                Throw New System.Exception("Error-Edit " & stmp.Name & "-" & errorMessage)
            End If

            ss.Close()
            si.Close()
            s.Close()
            stmp.Close()
            Return "Success"
        Catch ex As Exception
            ss.Close()
            si.Close()
            s.Close()
            stmp.Close()
            Return "!" & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Applies a payment row in ps to a supplier invoice and the supplier's balances. It returns
    ''' the same "Success", ":" and "!" results as UpdateCustomerReceipts.
    ''' </summary>
    Private Function UpdateSupplierPayments(ByVal StoreCode As String, ByVal pbsdb As DA.Database, ByVal ps As DA.Recordset) As String

        Dim cs As String
        Dim s As DA.Recordset
        Dim ss As DA.Recordset
        Dim si As DA.Recordset
        Dim stmp As DA.Recordset

        Dim [cstr] As String
        Dim m, y As Integer

        si = pbsdb.OpenRecordset("Info")
        s = pbsdb.OpenRecordset("Supplier")
        s.Index = "SuppCode"

        stmp = pbsdb.OpenRecordset("SuppGrph")
        stmp.Index = "SuppCode"

        ' Supplier invoices are found by SuppCode and InvNo on rows whose ID starts with "GI". In
        ' Jet SQL, * is the Like wildcard.
        cs = "Select * from Pbstrans where ID Like 'GI*' and SuppCode='" & Replace(ps.Fields("CustSupp").Value & "", "'", "''") & "' and InvNo='" & Replace(ps.Fields("InvNo").Value & "", "'", "''") & "'"
        ss = pbsdb.OpenRecordset(cs)

        Try
            If ss.RecordCount = 0 Then
                si.Close()
                s.Close()
                stmp.Close()
                ss.Close()
                Return ":No Matching Invoice: " & ps.Fields("InvNo").Value & " for Supplier Payment "
            End If
            EditRec(ss)
            ss.Fields("Paid").Value = Val(ss.Fields("Paid").Value & "") + Val(ps.Fields("Amount").Value & "")
            ss.Fields("UnPaid").Value = Val(ss.Fields("Total").Value & "") - Val(ss.Fields("Paid").Value & "")
            ss.Fields("LastPaid").Value = ps.Fields("TrnDate").Value
            UpdateRec(ss)

            [cstr] = Trim((ps.Fields("CustSupp").Value & ""))
            s.Seek("=", [cstr])
            If Not s.NoMatch Then
                If EditRec(s) = False Then
                    Throw New System.Exception("Error-Edit " & s.Name & "-" & errorMessage)
                End If
            Else
                If AddNewRec(s) = False Then
                    Throw New System.Exception("Error-AddNew " & s.Name & "-" & errorMessage)
                End If
                s.Fields("SuppCode").Value = Trim(ps.Fields("custsupp").Value & "")
                s.Fields("area").Value = StoreCode
                s.Fields("rptcode").Value = "PX"
            End If
            s.Fields("LastPdDate").Value = ps.Fields("TrnDate").Value
            s.Fields("PaidMtd").Value = Val(s.Fields("PaidMtd").Value & "") + Val(ps.Fields("Amount").Value & "")
            s.Fields("PaidYtd").Value = Val(s.Fields("PaidYtd").Value & "") + Val(ps.Fields("Amount").Value & "")
            ' Uses the same month-boundary aging as receipts: 0 or less goes to Current, 1 to
            ' ThirtyDays, 2 to SixtyDays, and 3 or more to NinetyDays.
            m = DateDiff(Microsoft.VisualBasic.DateInterval.Month, CDate(ps.Fields("ApplyDate").Value), CDate(si.Fields("VelvatixDate").Value))
            If m <= 0 Then
                s.Fields("Current").Value = Val(s.Fields("Current").Value & "") - Val(ps.Fields("Amount").Value & "")
            ElseIf m = 1 Then
                s.Fields("ThirtyDays").Value = Val(s.Fields("ThirtyDays").Value & "") - Val(ps.Fields("Amount").Value & "")
            ElseIf m = 2 Then
                s.Fields("SixtyDays").Value = Val(s.Fields("SixtyDays").Value & "") - Val(ps.Fields("Amount").Value & "")
            ElseIf m >= 3 Then
                s.Fields("NinetyDays").Value = Val(s.Fields("NinetyDays").Value & "") - Val(ps.Fields("Amount").Value & "")
            End If
            s.Fields("Total").Value = Val(s.Fields("Current").Value & "") + Val(s.Fields("ThirtyDays").Value & "") + Val(s.Fields("SixtyDays").Value & "") + Val(s.Fields("NinetyDays").Value & "")
            s.Fields("LastModified").Value = si.Fields("VelvatixDate").Value
            UpdateRec(s)

            y = Year(ps.Fields("trndate").Value & "")
            m = Month(ps.Fields("trndate").Value)

            stmp.Seek("=", [cstr], y, m)
            If Not stmp.NoMatch Then
                If EditRec(stmp) = False Then
                    Throw New System.Exception("Error-Edit " & stmp.Name & "-" & errorMessage)
                End If
            Else
                If AddNewRec(stmp) = False Then
                    Throw New System.Exception("Error-AddNew " & stmp.Name & "-" & errorMessage)
                End If
                stmp.Fields("SuppCode").Value = [cstr]
                stmp.Fields("Year").Value = y
                stmp.Fields("Month").Value = m
            End If
            stmp.Fields("PaidVal").Value = Val(stmp.Fields("PaidVal").Value & "") + Val(ps.Fields("Amount").Value & "")
            If UpdateRec(stmp) = False Then
                Throw New System.Exception("Error-Update" & stmp.Name & "-" & errorMessage)
            End If
            si.Close()
            s.Close()
            ss.Close()
            stmp.Close()
            Return "Success"
        Catch ex As Exception
            si.Close()
            s.Close()
            ss.Close()
            stmp.Close()
            Return "!" & ex.Message
        End Try
    End Function


#End Region

End Class
