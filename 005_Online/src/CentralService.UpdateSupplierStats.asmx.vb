Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Data.OleDb


Partial Public Class CentralService
    Inherits System.Web.Services.WebService


    ''' <summary>
    ''' Returns "Success", or "!" followed by the error message; exceptions never reach the caller.
    ''' </summary>
    Private Function UpdateSupplierStats(ByVal StoreCode As String, ByVal pbsdb As DAO.Database, ByVal ps As DAO.Recordset) As String
        'Called From CheckForwards()
        'Called From UpdateInvForwards()
        Try
            Dim pbsinf As DAO.Recordset
            Dim velvatix As DAO.Recordset
            Dim psv As DAO.Recordset
            Dim Mth As Integer
            Dim Yr As Integer
            Dim LSupp As String

            pbsinf = pbsdb.OpenRecordset("Info")
            psv = pbsdb.OpenRecordset("Supplier")
            psv.Index = "SuppCode"
            velvatix = pbsdb.OpenRecordset("SuppGrph")
            velvatix.Index = "SuppCode"

            LSupp = Trim(ps.Fields("Suppcode").Value & "")
            psv.Seek("=", LSupp)
            If Not psv.NoMatch Then
                If EditRec(psv) = False Then Throw New Exception("Locking Error-Edit" & psv.Name)
            Else
                If AddNewRec(psv) = False Then Throw New Exception("Locking Error-AddNew" & psv.Name)

                psv.Fields("SuppCode").Value = Trim(ps.Fields("Suppcode").Value & "")
                If Not IsDBNull(ps.Fields("Name").Value) Then psv.Fields("name").Value = Trim(ps.Fields("name").Value & "")
                If Not IsDBNull(ps.Fields("address1").Value) Then psv.Fields("address1").Value = Trim(ps.Fields("address1").Value & "")
                If Not IsDBNull(ps.Fields("address2").Value) Then psv.Fields("address2").Value = Trim(ps.Fields("address2").Value & "")
                If Not IsDBNull(ps.Fields("address3").Value) Then psv.Fields("address3").Value = Trim(ps.Fields("address3").Value & "")
                psv.Fields("status").Value = StoreCode
                psv.Fields("rptcode").Value = "PX"
            End If
            ' Appending "" turns a null into an empty string, which Val reads as 0. For example,
            ' null plus "12.50" stores 12.5.
            psv.Fields("PurValMtd").Value = Val(psv.Fields("PurValMtd").Value & "") + Val(ps.Fields("subtotal").Value & "")
            psv.Fields("PurValYtd").Value = Val(psv.Fields("PurValYtd").Value & "") + Val(ps.Fields("subtotal").Value & "")
            ' The date comes from the current Info record, whereas the unpaid update below stamps
            ' Now().
            psv.Fields("LastModified").Value = pbsinf.Fields("VelvatixDate").Value
            If UpdateRec(psv) = False Then Throw New Exception("Locking Error-Update" & psv.Name)

            ' Totals are bucketed by the due date's year and month. A null or unparseable due date
            ' fails here, after the supplier row is already saved.
            Yr = Year(CDate(ps.Fields("duedate").Value & ""))
            Mth = Month(CDate(ps.Fields("duedate").Value))

            ' The SuppCode index seeks on supplier, year and month, so there is one row per
            ' supplier per month.
            velvatix.Seek("=", LSupp, Yr, Mth)
            If Not velvatix.NoMatch Then
                If EditRec(velvatix) = False Then Throw New Exception("Locking Error-Edit" & velvatix.Name)
            Else
                If AddNewRec(velvatix) = False Then Throw New Exception("Locking Error-Edit" & velvatix.Name)
                velvatix.Fields("SuppCode").Value = LSupp
                velvatix.Fields("Year").Value = Yr
                velvatix.Fields("Month").Value = Mth
            End If

            velvatix.Fields("PurchVal").Value = Val(velvatix.Fields("PurchVal").Value & "") + Val(ps.Fields("subtotal").Value & "")
            If UpdateRec(velvatix) = False Then Throw New Exception("Locking Error-Edit" & velvatix.Name)

            ' A negative unpaid amount lowers both balances.
            If Val(ps.Fields("UnPaid").Value & "") <> 0.0# Then
                ' A DAO Update after AddNew moves back to the record that was current before
                ' AddNew, so the supplier must be sought again.
                psv.Seek("=", LSupp)
                If Not psv.NoMatch Then
                    If EditRec(psv) = False Then Throw New Exception("Locking Error-Edit" & psv.Name)

                    psv.Fields("Current").Value = Val(psv.Fields("Current").Value & "") + Val(ps.Fields("UnPaid").Value & "")
                    psv.Fields("Total").Value = Val(psv.Fields("Total").Value & "") + Val(ps.Fields("UnPaid").Value & "")
                    psv.Fields("LastModified").Value = Now()
                    If UpdateRec(psv) = False Then Throw New Exception("Locking Error-Edit" & psv.Name)
                End If
            End If

            pbsinf.Close()
            psv.Close()
            velvatix.Close()

            UpdateSupplierStats = "Success"
        Catch ex As Exception
            UpdateSupplierStats = "!" & ex.Message
        End Try

    End Function


End Class
