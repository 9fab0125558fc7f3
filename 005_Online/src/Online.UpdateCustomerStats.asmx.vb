' Posts one sale, the current record of ps, into the customer statistics held in a DAO database.
' It finds or creates the customer row and adds the sale's subtotal, profit and one transaction to
' the month-to-date and year-to-date totals, then recomputes the profit percentages. It adds the
' same figures to the CustGrph row for that customer, year and month. Any unpaid amount goes to
' the billing customer's balance. The result is "Success" or "!" plus the error message, and the
' three recordsets are closed on both paths.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Data.SqlClient
Imports System.Math
Imports System.IO.File

Partial Public Class Online
    Inherits System.Web.Services.WebService
 
    ''' <summary>
    ''' Seek needs table-type recordsets with Index set, so pbsdb must hold Info, customer and
    ''' CustGrph tables, each with an index named CustCode.
    ''' </summary>
    Private Function UpdateCustomerStats(ByVal StoreCode As String, ByVal pbsdb As DAO.Database, ByVal ps As DAO.Recordset) As String
        Dim rv As String
        Dim yearNo As Integer
        Dim monthNo As Integer
        Dim custcode As String
        Dim subtotal As Double
        Dim profit, PftPc As Double
        ' Only VelvatixDate is read from Info, taken from the record current after opening.
        Dim pspbs As DAO.Recordset = pbsdb.OpenRecordset("Info")
        Dim pcust As DAO.Recordset = pbsdb.OpenRecordset("customer")
        pcust.Index = "CustCode"
        Dim pCustGrph As DAO.Recordset = pbsdb.OpenRecordset("CustGrph")
        pCustGrph.Index = "CustCode"
        Try
            ' Appending "" turns a Null code into an empty string, so Trim and Seek never receive
            ' Null.
            custcode = Trim(ps("Custcode").Value & "")
            pcust.Seek("=", custcode)
            If Not pcust.NoMatch Then
                If EditRec(pcust) = False Then Throw New Exception("Error-Edit " & pcust.Name & "-" & errorMessage)
            Else
                'CUSTOMER NOT FOUND,hence adding new customer
                If AddNewRec(pcust) = False Then Throw New Exception("Error-AddNew" & pcust.Name & "-" & errorMessage)
                ' A new row is filled from the sale, and its totals are then built from zero by
                ' the additions below.
                pcust("CustCode").Value = Trim(ps("custcode").Value & "")
                ' BillTo is written only when it differs from the customer's own code.
                If Trim(ps("Billto").Value & "") <> Trim(pcust("custcode").Value & "") Then
                    pcust("BillTo").Value = Trim(ps("Billto").Value & "")
                End If
                If Not IsDBNull(ps("Name").Value) Then
                    pcust("name").Value = Trim(ps("name").Value & "")
                End If
                If Not IsDBNull(ps("address1").Value) Then
                    pcust("address1").Value = Trim(ps("address1").Value & "")
                End If
                If Not IsDBNull(ps("address2").Value) Then
                    pcust("address2").Value = Trim(ps("address2").Value & "")
                End If
                If Not IsDBNull(ps("address3").Value) Then
                    pcust("address3").Value = Trim(ps("address3").Value & "")
                End If
                ' New customers take their area from StoreCode and get report code PX.
                pcust("area").Value = StoreCode
                pcust("rptcode").Value = "PX"
            End If
            ' Val of the value with "" appended treats Null as 0; for example, SalValMtd 200 plus
            ' subtotal 50 stores 250.
            pcust("SalValMtd").Value = Val(pcust("SalValMtd").Value & "") + Val(ps("subtotal").Value & "")
            pcust("SalValYtd").Value = Val(pcust("SalValYtd").Value & "") + Val(ps("subtotal").Value & "")
            pcust("PftValMtd").Value = Val(pcust("PftValMtd").Value & "") + Val(ps("profit").Value & "")
            pcust("PftValYtd").Value = Val(pcust("PftValYtd").Value & "") + Val(ps("profit").Value & "")
            pcust("TransMtd").Value = Val(pcust("TransMtd").Value & "") + 1
            pcust("TransYtd").Value = Val(pcust("TransYtd").Value & "") + 1

            subtotal = Val(pcust("SalValMtd").Value & "")
            profit = Val(pcust("PftValMtd").Value & "")
            PftPc = 0
            ' For example, 50 profit on 250 sales gives 20; zero sales leaves 0 and avoids
            ' dividing by zero.
            If subtotal <> 0 Then PftPc = (profit * 100) / subtotal
            pcust("PftPcMtd").Value = PftPc

            subtotal = Val(pcust("SalValYtd").Value & "")
            profit = Val(pcust("PftValYtd").Value & "")
            PftPc = 0
            If subtotal <> 0 Then PftPc = (profit * 100) / subtotal
            pcust("PftPcYtd").Value = PftPc

            ' LSale always takes the due date, but FSale is set only while blank, so it keeps the
            ' first sale's date.
            pcust("LSale").Value = ps("duedate").Value
            If Trim(pcust("FSale").Value & "") = "" Then
                pcust("Fsale").Value = ps("duedate").Value
            End If
            pcust("LastModified").Value = pspbs("VelvatixDate").Value
            'end edit

            If UpdateRec(pcust) = False Then Throw New Exception("Error-Update " & pcust.Name & "-" & errorMessage)

            'NOW UPDATE CUSTGRPH
            yearNo = Year(ps("duedate").Value & "") 'this is due date
            monthNo = Month(ps("duedate").Value)
            ' The CustCode index on CustGrph is searched by customer code, year and month, so each
            ' customer has one row per month of due date.
            pCustGrph.Seek("=", custcode, yearNo, monthNo)
            If Not pCustGrph.NoMatch Then
                If EditRec(pCustGrph) = False Then
                    Throw New Exception("Error-Edit " & pCustGrph.Name & "-" & errorMessage)
                End If
            Else
                If AddNewRec(pCustGrph) = False Then Throw New Exception("Error-Edit" & pCustGrph.Name & "-" & errorMessage)
                pCustGrph("CustCode").Value = custcode
                pCustGrph("Year").Value = yearNo
                pCustGrph("Month").Value = monthNo
            End If
            pCustGrph("SalesVal").Value = Val(pCustGrph("SalesVal").Value & "") + Val(ps("subtotal").Value & "")
            pCustGrph("ProfitVal").Value = Val(pCustGrph("ProfitVal").Value & "") + Val(ps("profit").Value & "")
            ' Balance grows by the full subtotal, the same amount added to SalesVal.
            pCustGrph("Balance").Value = Val(pCustGrph("Balance").Value & "") + Val(ps("subtotal").Value & "")
            pCustGrph("Trans").Value = Val(pCustGrph("Trans").Value & "") + 1
            If UpdateRec(pCustGrph) = False Then Throw New Exception("Error-Edit" & pCustGrph.Name & "-" & errorMessage)

            ' The unpaid amount is charged to the bill-to account when BillTo differs from the
            ' customer code; a sale for C1 billed to H1 with 30 unpaid adds 30 to H1.
            custcode = Trim(ps("Custcode").Value & "")
            If Trim(ps("billto").Value & "") <> Trim(ps("custcode").Value & "") Then
                custcode = Trim(ps("BillTo").Value & "")
            End If
            If Val(ps("UnPaid").Value & "") <> 0 Then
                'Get Customer record from CustomerRec
                pcust.Seek("=", custcode)
                ' If the billing customer is not found, the unpaid amount is skipped without an
                ' error.
                If Not pcust.NoMatch Then
                    If EditRec(pcust) = False Then
                        Throw New Exception("Error-Edit " & pcust.Name & "-" & errorMessage)
                    End If
                    pcust("Current").Value = Val(pcust("Current").Value & "") + Val(ps("UnPaid").Value & "")
                    pcust("Total").Value = Val(pcust("Total").Value & "") + Val(ps("UnPaid").Value & "")
                    ' This time stamp uses the clock, unlike the Info date used earlier.
                    pcust("LastModified").Value() = Now()

                    If UpdateRec(pcust) = False Then
                        Throw New Exception("Error-Update " & pcust.Name & "-" & errorMessage)
                    End If
                End If
            End If
            pspbs.Close()
            pcust.Close()
            pCustGrph.Close()
            rv = "Success"
        Catch ex As Exception
            pspbs.Close()
            pcust.Close()
            pCustGrph.Close()
            ' The leading "!" tells the caller the posting failed.
            rv = "!" & ex.Message
        End Try
        Return rv
    End Function
 

End Class
