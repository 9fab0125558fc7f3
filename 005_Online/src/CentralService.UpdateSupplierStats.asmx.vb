' Posts one purchase record from ps into supplier statistics. It finds or creates the supplier row
' by its code and adds the record's subtotal to the month-to-date and year-to-date values. It then
' adds the same subtotal to a per-supplier row keyed by the year and month of the due date. If the
' record has a nonzero unpaid amount, that amount is also added to the supplier's current and
' total balances. Failures, including lock failures from the edit helpers, come back as a string
' starting with "!" instead of an exception; otherwise the result is "Success".
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Data.OleDb


Partial Public Class CentralService
    Inherits System.Web.Services.WebService


    ''' <summary>
    ''' ps must be positioned on the record to post and provide Suppcode, subtotal, duedate and
    ''' UnPaid; pbsdb must contain Info, Supplier and SuppGrph tables with SuppCode indexes.
    ''' </summary>
    Private Function UpdateSupplierStats(ByVal StoreCode As String, ByVal pbsdb As DAO.Database, ByVal ps As DAO.Recordset) As String
        'Called From CheckForwards()
        'Called From UpdateInvForwards()
        Dim rsInfo As DAO.Recordset = Nothing
        Dim rsSuppGrph As DAO.Recordset = Nothing
        Dim rsSupplier As DAO.Recordset = Nothing
        Try
            Dim Mth As Integer
            Dim Yr As Integer
            Dim LSupp As String

            ' Only the current Info record is read, to get the date stamped into the supplier's
            ' LastModified.
            rsInfo = pbsdb.OpenRecordset("Info")
            rsSupplier = pbsdb.OpenRecordset("Supplier")
            rsSupplier.Index = "SuppCode"
            rsSuppGrph = pbsdb.OpenRecordset("SuppGrph")
            rsSuppGrph.Index = "SuppCode"

            ' Concatenating with "" turns a Null field into text before Trim. The Val calls below
            ' use the same pattern, so a Null or non-numeric value counts as 0.
            LSupp = Trim(ps.Fields("Suppcode").Value & "")
            rsSupplier.Seek("=", LSupp)
            If Not rsSupplier.NoMatch Then
                If EditRec(rsSupplier) = False Then Throw New Exception("Locking Error-Edit" & rsSupplier.Name)
            Else
                ' A new supplier gets only its non-Null name and address fields copied, the
                ' calling store code as status, and a fixed rptcode.
                If AddNewRec(rsSupplier) = False Then Throw New Exception("Locking Error-AddNew" & rsSupplier.Name)

                rsSupplier.Fields("SuppCode").Value = Trim(ps.Fields("Suppcode").Value & "")
                If Not IsDBNull(ps.Fields("Name").Value) Then rsSupplier.Fields("name").Value = Trim(ps.Fields("name").Value & "")
                If Not IsDBNull(ps.Fields("address1").Value) Then rsSupplier.Fields("address1").Value = Trim(ps.Fields("address1").Value & "")
                If Not IsDBNull(ps.Fields("address2").Value) Then rsSupplier.Fields("address2").Value = Trim(ps.Fields("address2").Value & "")
                If Not IsDBNull(ps.Fields("address3").Value) Then rsSupplier.Fields("address3").Value = Trim(ps.Fields("address3").Value & "")
                rsSupplier.Fields("status").Value = StoreCode
                rsSupplier.Fields("rptcode").Value = "PX"
            End If
            ' For example, a stored PurValMtd of 100 and a subtotal of 25.5 give 125.5. The same
            ' subtotal goes into PurValYtd.
            rsSupplier.Fields("PurValMtd").Value = Val(rsSupplier.Fields("PurValMtd").Value & "") + Val(ps.Fields("subtotal").Value & "")
            rsSupplier.Fields("PurValYtd").Value = Val(rsSupplier.Fields("PurValYtd").Value & "") + Val(ps.Fields("subtotal").Value & "")
            rsSupplier.Fields("LastModified").Value = rsInfo.Fields("VelvatixDate").Value
            If UpdateRec(rsSupplier) = False Then Throw New Exception("Locking Error-Update" & rsSupplier.Name)

            ' CDate throws on a Null or unparsable duedate, which leads to the Catch after the
            ' supplier row has already been saved.
            Yr = Year(CDate(ps.Fields("duedate").Value & ""))
            Mth = Month(CDate(ps.Fields("duedate").Value))

            ' The seek uses the composite key of supplier, year and month, so a due date in March
            ' of year Y matches the row for (LSupp, Y, 3).
            rsSuppGrph.Seek("=", LSupp, Yr, Mth)
            If Not rsSuppGrph.NoMatch Then
                If EditRec(rsSuppGrph) = False Then Throw New Exception("Locking Error-Edit" & rsSuppGrph.Name)
            Else
                If AddNewRec(rsSuppGrph) = False Then Throw New Exception("Locking Error-Edit" & rsSuppGrph.Name)
                rsSuppGrph.Fields("SuppCode").Value = LSupp
                rsSuppGrph.Fields("Year").Value = Yr
                rsSuppGrph.Fields("Month").Value = Mth
            End If

            rsSuppGrph.Fields("PurchVal").Value = Val(rsSuppGrph.Fields("PurchVal").Value & "") + Val(ps.Fields("subtotal").Value & "")
            If UpdateRec(rsSuppGrph) = False Then Throw New Exception("Locking Error-Edit" & rsSuppGrph.Name)

            ' The supplier is sought again before this second edit rather than relying on the
            ' current record. Here LastModified takes the server clock instead of the Info date.
            If Val(ps.Fields("UnPaid").Value & "") <> 0.0# Then
                rsSupplier.Seek("=", LSupp)
                If Not rsSupplier.NoMatch Then
                    If EditRec(rsSupplier) = False Then Throw New Exception("Locking Error-Edit" & rsSupplier.Name)

                    rsSupplier.Fields("Current").Value = Val(rsSupplier.Fields("Current").Value & "") + Val(ps.Fields("UnPaid").Value & "")
                    rsSupplier.Fields("Total").Value = Val(rsSupplier.Fields("Total").Value & "") + Val(ps.Fields("UnPaid").Value & "")
                    rsSupplier.Fields("LastModified").Value = Now()
                    If UpdateRec(rsSupplier) = False Then Throw New Exception("Locking Error-Edit" & rsSupplier.Name)
                End If
            End If

            rsInfo.Close()
            rsSupplier.Close()
            rsSuppGrph.Close()

            UpdateSupplierStats = "Success"
        Catch ex As Exception
            ' Recordsets opened before the failure are released here too.
            CloseQuietly(rsInfo)
            CloseQuietly(rsSupplier)
            CloseQuietly(rsSuppGrph)
            UpdateSupplierStats = "!" & ex.Message
        End Try

    End Function


End Class
