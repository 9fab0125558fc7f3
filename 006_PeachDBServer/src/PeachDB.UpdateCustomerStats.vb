' Posts one sale record from ps into a customer's running statistics, returning "Success" or an
' error text that starts with "!". The customer row is found by code, or added when missing, and
' its month and year totals, margin percentages and sale dates are updated. Next, the CustGrph row
' for the due date's year and month gets the same sales, profit and transaction totals. Last, any
' unpaid amount is added to the bill-to account's Current and Total balances. All three recordsets
' are closed on both the success and the error path.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System.Data.SqlClient

Partial Public Class PeachDB



#Region "Line Wrapping Piror to Version 2.4"
    Private Function UpdateCustomerStats(ByVal StoreCode As String, ByVal pbsdb As DAO.Database, ByVal ps As DAO.Recordset) As String
        Dim rsInfo, rsCustomer, rsCustGrph As DAO.Recordset
        Dim CustCode, BillTo As String
        Dim nMonth, nYear As Integer


        ' Info is read only for VelvatixDate, taken from its current record, which stamps
        ' LastModified on the customer row.
        rsInfo = pbsdb.OpenRecordset("Info")
        rsCustomer = pbsdb.OpenRecordset("customer")
        ' DAO Seek works only on a table-type recordset whose Index is set, so the Index must be
        ' assigned before any Seek below.
        rsCustomer.Index = "CustCode"
        rsCustGrph = pbsdb.OpenRecordset("CustGrph")
        rsCustGrph.Index = "CustCode"

        Try
            CustCode = Trim(ps.Fields("Custcode").Value & "")

            rsCustomer.Seek("=", CustCode)
            If Not rsCustomer.NoMatch Then
                ' EditRec, AddNewRec and UpdateRec report failure by returning False; the text in
                ' errorMessage is carried into the thrown message, and the Catch block turns it
                ' into the "!" result.
                If EditRec(rsCustomer) = False Then
                    Throw New Exception("Error-Edit " & rsCustomer.Name & "-" & errorMessage)
                End If
            Else
                If AddNewRec(rsCustomer) = False Then
                    Throw New Exception("Error-AddNew" & rsCustomer.Name & "-" & errorMessage)
                End If
                ' New rows get their identity and descriptive fields only here, so existing
                ' customers keep their stored name, address, area and rptcode.
                rsCustomer.Fields("CustCode").Value = Trim(ps.Fields("custcode").Value & "")

                'fields for add only (depends on new or existing)
                If Trim(ps.Fields("Billto").Value & "") <> Trim(rsCustomer.Fields("custcode").Value & "") Then
                    ' BillTo is stored only when it differs from the customer's own code, which
                    ' was just written above.
                    rsCustomer.Fields("BillTo").Value = Trim(ps.Fields("Billto").Value & "")
                End If
                If Not IsDBNull(ps.Fields("Name").Value) Then rsCustomer.Fields("name").Value = Trim(ps.Fields("name").Value & "")
                If Not IsDBNull(ps.Fields("address1").Value) Then rsCustomer.Fields("address1").Value = Trim(ps.Fields("address1").Value & "")
                If Not IsDBNull(ps.Fields("address2").Value) Then rsCustomer.Fields("address2").Value = Trim(ps.Fields("address2").Value & "")
                If Not IsDBNull(ps.Fields("address3").Value) Then rsCustomer.Fields("address3").Value = Trim(ps.Fields("address3").Value & "")
                rsCustomer.Fields("area").Value = StoreCode
                rsCustomer.Fields("rptcode").Value = "PX"
            End If

            'fields updated both with add and update
            rsCustomer.Fields("SalValMtd").Value = Val(rsCustomer.Fields("SalValMtd").Value & "") + Val(ps.Fields("subtotal").Value & "")
            ' Month and year totals both grow by the same subtotal, profit and one transaction, so
            ' the sale is counted once in each period.
            rsCustomer.Fields("SalValYtd").Value = Val(rsCustomer.Fields("SalValYtd").Value & "") + Val(ps.Fields("subtotal").Value & "")

            rsCustomer.Fields("PftValMtd").Value = Val(rsCustomer.Fields("PftValMtd").Value & "") + Val(ps.Fields("profit").Value & "")
            rsCustomer.Fields("PftValYtd").Value = Val(rsCustomer.Fields("PftValYtd").Value & "") + Val(ps.Fields("profit").Value & "")

            rsCustomer.Fields("TransMtd").Value = Val(rsCustomer.Fields("TransMtd").Value & "") + 1
            rsCustomer.Fields("TransYtd").Value = Val(rsCustomer.Fields("TransYtd").Value & "") + 1

            'recalculate percentage margin
            Dim v1 As Double = Val(rsCustomer.Fields("SalValMtd").Value & "")
            Dim v2 As Double = Val(rsCustomer.Fields("PftValMtd").Value & "")
            ' A margin of 0 is written when sales are zero, which avoids a division by zero; for
            ' example, sales 200 and profit 50 give 50 * 100 / 200 = 25.
            Dim pc As Double = 0
            If (v1 <> 0) Then
                pc = v2 * 100 / v1
            End If
            rsCustomer.Fields("PftPcMtd").Value = pc
            v1 = Val(rsCustomer.Fields("SalValYtd").Value & "")
            v2 = Val(rsCustomer.Fields("PftValYtd").Value & "")
            pc = 0
            If (v1 <> 0) Then
                pc = v2 * 100 / v1
            End If
            rsCustomer.Fields("PftPcYtd").Value = pc

            rsCustomer.Fields("LSale").Value = ps.Fields("duedate").Value

            ' FSale is set only while it is blank, so it keeps the due date of the first sale
            ' posted, while LSale is overwritten every time.
            If Trim(rsCustomer.Fields("FSale").Value & "") = "" Then
                rsCustomer.Fields("Fsale").Value = ps.Fields("duedate").Value
            End If

            rsCustomer.Fields("LastModified").Value = rsInfo.Fields("VelvatixDate").Value
            If UpdateRec(rsCustomer) = False Then
                Throw New Exception("Error-Update " & rsCustomer.Name & "-" & errorMessage)
            End If

            'update customer graph
            nYear = DateAndTime.Year(ps.Fields("duedate").Value & "")
            nMonth = DateAndTime.Month(ps.Fields("duedate").Value)
            ' The three-part Seek needs the CustGrph CustCode index to cover customer, year and
            ' month in that order. For example, a due date in the third month gives nMonth 3 and
            ' selects that customer's row for that year and month.
            rsCustGrph.Seek("=", CustCode, nYear, nMonth)
            If Not rsCustGrph.NoMatch Then
                If EditRec(rsCustGrph) = False Then
                    Throw New Exception("Error-Edit " & rsCustGrph.Name & "-" & errorMessage)
                End If
            Else
                If AddNewRec(rsCustGrph) = False Then
                    Throw New Exception("Error-Edit" & rsCustGrph.Name & "-" & errorMessage)
                End If
                rsCustGrph.Fields("CustCode").Value = CustCode
                rsCustGrph.Fields("Year").Value = nYear
                rsCustGrph.Fields("Month").Value = nMonth
            End If
            rsCustGrph.Fields("SalesVal").Value = Val(rsCustGrph.Fields("SalesVal").Value & "") + Val(ps.Fields("subtotal").Value & "")
            rsCustGrph.Fields("ProfitVal").Value = Val(rsCustGrph.Fields("ProfitVal").Value & "") + Val(ps.Fields("profit").Value & "")
            ' Balance grows by the full subtotal, the same as SalesVal, not by the unpaid amount.
            rsCustGrph.Fields("Balance").Value = Val(rsCustGrph.Fields("Balance").Value & "") + Val(ps.Fields("subtotal").Value & "")
            rsCustGrph.Fields("Trans").Value = Val(rsCustGrph.Fields("Trans").Value & "") + 1
            If UpdateRec(rsCustGrph) = False Then
                Throw New Exception("Error-Edit" & rsCustGrph.Name & "-" & errorMessage)
            End If

            BillTo = Trim(ps.Fields("Custcode").Value & "")
            ' Unpaid amounts go to the bill-to account when ps names a different one, and
            ' otherwise to the customer itself.
            If Trim(ps.Fields("billto").Value & "") <> Trim(ps.Fields("custcode").Value & "") Then
                BillTo = Trim(ps.Fields("BillTo").Value & "")
            End If

            ' If no row matches BillTo, the unpaid amount is not posted anywhere and the function
            ' still returns "Success".
            If Val(ps.Fields("UnPaid").Value & "") <> 0 Then
                rsCustomer.Seek("=", BillTo)
                If Not rsCustomer.NoMatch Then
                    If EditRec(rsCustomer) = False Then
                        Throw New Exception("Error-Edit " & rsCustomer.Name & "-" & errorMessage)
                    End If
                    rsCustomer.Fields("Current").Value = Val(rsCustomer.Fields("Current").Value & "") + Val(ps.Fields("UnPaid").Value & "")
                    rsCustomer.Fields("Total").Value = Val(rsCustomer.Fields("Total").Value & "") + Val(ps.Fields("UnPaid").Value & "")
                    ' This stamp uses the system clock, unlike the VelvatixDate used for the first
                    ' customer update.
                    rsCustomer.Fields("LastModified").Value = Date.Now()
                    If UpdateRec(rsCustomer) = False Then
                        Throw New Exception("Error-Update " & rsCustomer.Name & "-" & errorMessage)
                    End If
                End If
            End If

            rsInfo.Close()
            rsCustomer.Close()
            rsCustGrph.Close()
            UpdateCustomerStats = "Success"

        Catch ex As Exception
            rsInfo.Close()
            rsCustomer.Close()
            rsCustGrph.Close()
            UpdateCustomerStats = "!" & ex.Message
        End Try

    End Function


#End Region

End Class
