' Folds one sales row, read from ps, into customer statistics in a DAO database. The customer is
' sought by code in "customer" and, if absent, created from the sale's name and address fields;
' the sale's subtotal, profit and one transaction are then added to month- and year-to-date
' totals, with profit percentages and first/last sale dates updated. The same amounts go into the
' customer's year-month row in "CustGrph", and any unpaid amount is posted to the bill-to account.
' All three recordsets are closed on both exit paths, and the outcome is returned as text rather
' than thrown.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.IO
Imports System.Data.SqlClient
Imports System.Data.SqlServerCe
Imports System.Web

Partial Public Class CentralService
    Inherits System.Web.Services.WebService


    ''' <summary>
    ''' The caller must leave ps on the sale row; its Custcode, Billto, name, address1-3, subtotal,
    ''' profit, duedate and UnPaid fields are read.
    ''' </summary>
    Private Function UpdateCustomerStats(ByVal StoreCode As String, ByVal pbsdb As DAO.Database, ByVal ps As DAO.Recordset) As String
        Dim pscust, rs, pg As DAO.Recordset

        ' Info is never sought, so its VelvatixDate comes from whichever record the recordset
        ' opens on.
        pg = pbsdb.OpenRecordset("Info")
        rs = pbsdb.OpenRecordset("customer")
        ' Seek on these recordsets depends on the Index set here.
        rs.Index = "CustCode"
        pscust = pbsdb.OpenRecordset("CustGrph")
        pscust.Index = "CustCode"

        Try
            'Sales File
            Dim custcode As String

            Dim myyear, mymonth As Integer
            Dim temp, cur, tdy As Double
            ' Appending "" turns a Null field into an empty string before Trim.
            custcode = Trim$(ps.Fields.Item("Custcode").Value & "")
            rs.Seek("=", custcode)
            If Not rs.NoMatch Then
                ' EditRec, AddNewRec and UpdateRec report failure as False; each failure is raised
                ' as an exception so the Catch closes the recordsets and reports it.
                If EditRec(rs) = False Then
                    Throw (New Exception("Locking Error-Edit" & rs.Name))
                End If
            Else
                If AddNewRec(rs) = False Then
                    Throw (New Exception("Locking Error-AddNew" & rs.Name))
                End If
                rs.Fields.Item("CustCode").Value = Trim$(ps.Fields.Item("custcode").Value & "")
                ' BillTo is written only when it differs from the customer's own code, so a
                ' self-billed new customer keeps the table's default BillTo.
                If Trim$(ps.Fields.Item("Billto").Value & "") <> Trim$(rs.Fields.Item("custcode").Value & "") Then
                    rs.Fields.Item("BillTo").Value = Trim$(ps.Fields.Item("Billto").Value & "")
                End If
                If Not IsDBNull(ps.Fields.Item("Name").Value) Then
                    rs.Fields.Item("name").Value = Trim$(ps.Fields.Item("name").Value & "")
                End If
                If Not IsDBNull(ps.Fields.Item("address1").Value) Then
                    rs.Fields.Item("address1").Value = Trim$(ps.Fields.Item("address1").Value & "")
                End If
                If Not IsDBNull(ps.Fields.Item("address2").Value) Then
                    rs.Fields.Item("address2").Value = Trim$(ps.Fields.Item("address2").Value & "")
                End If
                If Not IsDBNull(ps.Fields.Item("address3").Value) Then
                    rs.Fields.Item("address3").Value = Trim$(ps.Fields.Item("address3").Value & "")
                End If

                ' New customers are tagged with the calling store's code as area and report code
                ' "PX".
                rs.Fields.Item("area").Value = StoreCode
                rs.Fields.Item("rptcode").Value = "PX"
            End If
            ' Val of an empty field is 0, so a new record starts its totals at zero; for example
            ' SalValMtd 100 plus subtotal 25 gives 125.
            rs.Fields.Item("SalValMtd").Value = Val(rs.Fields.Item("SalValMtd").Value & "") + Val(ps.Fields.Item("subtotal").Value & "")
            rs.Fields.Item("SalValYtd").Value = Val(rs.Fields.Item("SalValYtd").Value & "") + Val(ps.Fields.Item("subtotal").Value & "")
            rs.Fields.Item("PftValMtd").Value = Val(rs.Fields.Item("PftValMtd").Value & "") + Val(ps.Fields.Item("profit").Value & "")
            rs.Fields.Item("PftValYtd").Value = Val(rs.Fields.Item("PftValYtd").Value & "") + Val(ps.Fields.Item("profit").Value & "")
            rs.Fields.Item("TransMtd").Value = Val(rs.Fields.Item("TransMtd").Value & "") + 1
            rs.Fields.Item("TransYtd").Value = Val(rs.Fields.Item("TransYtd").Value & "") + 1
            temp = Val(rs.Fields.Item("SalValMtd").Value & "")
            cur = Val(rs.Fields.Item("PftValMtd").Value & "")

            tdy = 0
            If temp <> 0 Then
                ' Profit as a percentage of sales for the period, e.g. profit 30 on sales 120
                ' gives 25; zero sales leaves 0 instead of dividing by zero.
                tdy = cur * 100 / temp
            End If
            rs.Fields.Item("PftPcMtd").Value = tdy

            temp = Val(rs.Fields.Item("SalValYtd").Value & "")
            cur = Val(rs.Fields.Item("PftValYtd").Value & "")
            tdy = 0
            If temp <> 0 Then
                tdy = cur * 100 / temp
            End If
            rs.Fields.Item("PftPcYtd").Value = tdy


            rs.Fields.Item("LSale").Value = ps.Fields.Item("duedate").Value

            ' FSale is filled only while empty, so it keeps the first sale's due date, while LSale
            ' above is overwritten on every sale.
            If Trim$(rs.Fields.Item("FSale").Value & "") = "" Then
                rs.Fields.Item("Fsale").Value = ps.Fields.Item("duedate").Value
            End If
            ' Uses VelvatixDate from the record Info is positioned on after opening, not the server
            ' clock.
            rs.Fields.Item("LastModified").Value = pg.Fields.Item("VelvatixDate").Value
            If UpdateRec(rs) = False Then
                Throw (New Exception("Locking Error-Update" & rs.Name))
            End If


            ' The due date's year and month select the graph row; CDate throws on a blank or
            ' unparseable date, which ends in the Catch.
            myyear = Year(CDate(ps.Fields.Item("duedate").Value & ""))
            mymonth = Month(CDate(ps.Fields.Item("duedate").Value))
            ' Seek passes three key values, in the order code, year, month.
            pscust.Seek("=", custcode, myyear, mymonth)
            If Not pscust.NoMatch Then
                If EditRec(pscust) = False Then
                    Throw (New Exception("Locking Error-Edit" & pscust.Name))
                End If
            Else
                If AddNewRec(pscust) = False Then
                    Throw (New Exception("Locking Error-Edit" & pscust.Name))
                End If
                pscust.Fields.Item("CustCode").Value = custcode
                pscust.Fields.Item("Year").Value = myyear
                pscust.Fields.Item("Month").Value = mymonth
            End If
            pscust.Fields.Item("SalesVal").Value = Val(pscust.Fields.Item("SalesVal").Value & "") + Val(ps.Fields.Item("subtotal").Value & "")
            pscust.Fields.Item("ProfitVal").Value = Val(pscust.Fields.Item("ProfitVal").Value & "") + Val(ps.Fields.Item("profit").Value & "")
            ' Balance grows by the full subtotal, not by the unpaid amount.
            pscust.Fields.Item("Balance").Value = Val(pscust.Fields.Item("Balance").Value & "") + Val(ps.Fields.Item("subtotal").Value & "")
            pscust.Fields.Item("Trans").Value = Val(pscust.Fields.Item("Trans").Value & "") + 1
            If UpdateRec(pscust) = False Then
                Throw (New Exception("Locking Error-Edit" & pscust.Name))
            End If

            ' Unpaid amounts are posted to the bill-to account when it differs from the customer,
            ' e.g. customer A billed to B posts to B.
            custcode = Trim$(ps.Fields.Item("Custcode").Value & "")
            If Trim$(ps.Fields.Item("billto").Value & "") <> Trim$(ps.Fields.Item("custcode").Value & "") Then
                custcode = Trim$(ps.Fields.Item("BillTo").Value & "")
            End If
            ' A zero or blank UnPaid skips posting; if the bill-to customer is not found, nothing
            ' is posted and no error is raised.
            If Val(ps.Fields.Item("UnPaid").Value & "") <> 0 Then
                rs.Seek("=", custcode)
                If Not rs.NoMatch Then
                    If EditRec(rs) = False Then
                        Throw (New Exception("Locking Error-Edit" & rs.Name))
                    End If
                    rs.Fields.Item("Current").Value = Val(rs.Fields.Item("Current").Value & "") + Val(ps.Fields.Item("UnPaid").Value & "")
                    rs.Fields.Item("Total").Value = Val(rs.Fields.Item("Total").Value & "") + Val(ps.Fields.Item("UnPaid").Value & "")
                    ' Here LastModified uses the server clock instead of VelvatixDate.
                    rs.Fields.Item("LastModified").Value = System.DateTime.Now
                    If UpdateRec(rs) = False Then
                        Throw (New Exception("Locking Error-Edit" & rs.Name))
                    End If
                End If
            End If


            pg.Close()
            rs.Close()
            pscust.Close()

            Return ("Success")


        Catch e As Exception

            pg.Close()
            rs.Close()
            pscust.Close()
            ' A leading "!" marks failure to the caller, followed by the exception message.
            Return ("!" & e.Message)
        End Try

    End Function
End Class
