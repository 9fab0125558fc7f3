' Posts one purchase row from a source recordset into a DAO database. It finds or creates the
' matching Supplier row and adds the purchase subtotal to its month-to-date and year-to-date
' values. It adds the same subtotal into a per-supplier year and month SuppGrph row. When an
' unpaid amount exists, it also adds that amount to the supplier's Current and Total balances. The
' caller gets "Success", or the error text prefixed with "!".
Imports System.Web
Imports System.Web.Services
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports DAO

Partial Public Class Online
    Inherits System.Web.Services.WebService
    ''' <summary>
    ''' ps must already be positioned on the purchase row, because its Suppcode, subtotal, duedate
    ''' and UnPaid fields drive every update here.
    ''' </summary>
    Private Function UpdateSupplierStats(ByVal StoreCode As String, ByVal pbsdb As DAO.Database, ByVal ps As DAO.Recordset) As String
        Dim Pinfo As DAO.Recordset = Nothing
        Dim Psupp As DAO.Recordset = Nothing
        Dim psg As DAO.Recordset = Nothing
        Try
            Pinfo = pbsdb.OpenRecordset("Info")
            Psupp = pbsdb.OpenRecordset("Supplier")
            ' Seek needs the index set first, and SuppCode is the key that is matched against
            ' scode.
            Psupp.Index = "SuppCode"
            psg = pbsdb.OpenRecordset("SuppGrph")
            psg.Index = "SuppCode"
            ' Appending "" turns a Null field into an empty string, so Trim and Val never receive
            ' DBNull, and Val of an empty string yields 0.
            Dim scode As String = Trim(ps.Fields("Suppcode").Value & "")
            Psupp.Seek("=", scode)
            If Psupp.NoMatch = False Then
                If EditRec(Psupp) = False Then Throw New System.Exception("Error-Edit " & Psupp.Name & "-" & errorMessage)
            Else
                ' A new supplier gets only its code, any non-null name and address fields, the
                ' calling store code as status and the report code PX.
                If AddNewRec(Psupp) = False Then Throw New System.Exception("Error-AddNew " & Psupp.Name & "-" & errorMessage)
                Psupp.Fields("SuppCode").Value = Trim(ps.Fields("Suppcode").Value & "")
                If Not IsDBNull(ps.Fields("Name").Value) Then Psupp.Fields("name").Value = Trim(ps.Fields("name").Value & "")
                If Not IsDBNull(ps.Fields("address1").Value) Then Psupp.Fields("address1").Value = Trim(ps.Fields("address1").Value & "")
                If Not IsDBNull(ps.Fields("address2").Value) Then Psupp.Fields("address2").Value = Trim(ps.Fields("address2").Value & "")
                If Not IsDBNull(ps.Fields("address3").Value) Then Psupp.Fields("address3").Value = Trim(ps.Fields("address3").Value & "")
                Psupp.Fields("status").Value = StoreCode
                Psupp.Fields("rptcode").Value = "PX"
            End If

            ' For example, a PurValMtd of 1000 and a subtotal of 150 give 1150, while a Null
            ' existing value counts as 0.
            Psupp.Fields("PurValMtd").Value = Val(Psupp.Fields("PurValMtd").Value & "") + Val(ps.Fields("subtotal").Value & "")
            Psupp.Fields("PurValYtd").Value = Val(Psupp.Fields("PurValYtd").Value & "") + Val(ps.Fields("subtotal").Value & "")
            ' The stamp comes from VelvatixDate on the current Info record, not the clock. The balance
            ' update below uses Date.Now instead.
            Psupp.Fields("LastModified").Value = Pinfo.Fields("VelvatixDate").Value

            If UpdateRec(Psupp) = False Then Throw New System.Exception("Error-Update " & Psupp.Name & "-" & errorMessage)

            'TRANBYSUPP-GRAPH---------------------------------
            Dim y As Integer = Year(ps.Fields("duedate").Value & "")
            Dim m As Integer = Month(ps.Fields("duedate").Value)

            ' The key is the supplier code plus the due date's year and month, so all purchases
            ' due in the same month add into one row.
            psg.Seek("=", scode, y, m)
            If psg.NoMatch = False Then

                If EditRec(psg) = False Then Throw New System.Exception("Error-Edit " & psg.Name & "-" & errorMessage)
            Else

                If AddNewRec(psg) = False Then Throw New System.Exception("Error-AddNew " & psg.Name & "-" & errorMessage)
                psg.Fields("SuppCode").Value = scode
                psg.Fields("Year").Value = y
                psg.Fields("Month").Value = m
            End If
            psg.Fields("PurchVal").Value = Val(psg.Fields("PurchVal").Value & "") + Val(ps.Fields("subtotal").Value & "")

            If UpdateRec(psg) = False Then Throw New System.Exception("Error-Edit " & psg.Name & "-" & errorMessage)

            'CURRENt POINT ITEM==============================

            If Val(ps.Fields("UnPaid").Value & "") <> 0 Then


                ' After an Update that follows AddNew, DAO leaves the current record where it was
                ' before AddNew, so the supplier is found again before its balances are edited.
                Psupp.Seek("=", scode)
                If Psupp.NoMatch = False Then

                    If EditRec(Psupp) = False Then Throw New System.Exception("Error-Edit " & Psupp.Name & "-" & errorMessage)
                    ' For example, a Current of 200 and an UnPaid of 50 give 250, and Total grows
                    ' by the same 50.
                    Psupp.Fields("Current").Value = Val(Psupp.Fields("Current").Value & "") + Val(ps.Fields("UnPaid").Value & "")
                    Psupp.Fields("Total").Value = Val(Psupp.Fields("Total").Value & "") + Val(ps.Fields("UnPaid").Value & "")
                    Psupp.Fields("LastModified").Value = Date.Now

                    If UpdateRec(Psupp) = False Then Throw New System.Exception("Error-Edit " & Psupp.Name & "-" & errorMessage)

                End If

            End If

            Pinfo.Close()
            Psupp.Close()
            psg.Close()

            Return "Success"
        Catch ex As Exception
            ' A recordset is Nothing here only if the failure came before it was opened.
            If Not Pinfo Is Nothing Then Pinfo.Close()
            If Not Psupp Is Nothing Then Psupp.Close()
            If Not psg Is Nothing Then psg.Close()
            Return "!" & ex.Message
        End Try
    End Function

End Class
