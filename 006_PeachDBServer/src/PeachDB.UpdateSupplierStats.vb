' Posts one purchase record's amounts into supplier statistics kept in a DAO database.
' UpdateSupplierStats reads the supplier code, subtotal, due date and unpaid amount from the
' passed recordset. It finds or creates the supplier row, and the supplier's year and month graph
' row, by seeking on their SuppCode indexes, and adds the subtotal to running totals. A nonzero
' unpaid amount is then added to the supplier's Current and Total balances. The result is
' "Success" or "!" followed by the error message, and the opened recordsets are closed in both
' cases.
Imports DAO

Partial Public Class PeachDB

#Region "Private Functions"

    ''' <summary>
    ''' ps must already be positioned on the purchase row. StoreCode is only written as the status
    ''' of a newly created supplier.
    ''' </summary>
    Private Function UpdateSupplierStats(ByVal StoreCode As String, ByVal pbsdb As Database, ByVal ps As Recordset) As String
        Dim ss As Recordset = Nothing, sgs As Recordset = Nothing, pbsi As Recordset = Nothing
        Dim suppMonth As Integer, SuppYear As Integer, suppcode As String
        Try
            pbsi = pbsdb.OpenRecordset("Info")

            ss = pbsdb.OpenRecordset("Supplier")
            ss.Index = "SuppCode"

            sgs = pbsdb.OpenRecordset("SuppGrph")
            sgs.Index = "SuppCode"

            ' Appending "" turns a null field into a string before trimming, so Seek gets a value.
            ' With Val, the same idiom gives 0 for null amounts.
            suppcode = Trim(ps.Fields("Suppcode").Value & "")
            ss.Seek("=", suppcode)
            If ss.NoMatch = False Then
                If EditRec(ss) = False Then Throw New Exception("Error-Edit " & ss.Name & "-" & errorMessage)
            Else
                If AddNewRec(ss) = False Then Throw New Exception("Error-AddNew " & ss.Name & "-" & errorMessage)
                ss.Fields("SuppCode").Value = Trim(ps.Fields("Suppcode").Value & "")
                If Not IsDBNull(ps.Fields("Name").Value) Then ss.Fields("name").Value = Trim(ps.Fields("name").Value & "")
                If Not IsDBNull(ps.Fields("address1").Value) Then ss.Fields("address1").Value = Trim(ps.Fields("address1").Value & "")
                If Not IsDBNull(ps.Fields("address2").Value) Then ss.Fields("address2").Value = Trim(ps.Fields("address2").Value & "")
                If Not IsDBNull(ps.Fields("address3").Value) Then ss.Fields("address3").Value = Trim(ps.Fields("address3").Value & "")
                ss.Fields("status").Value = StoreCode
                ss.Fields("rptcode").Value = "PX"
            End If

            ' Month-to-date and year-to-date both grow by the subtotal. For example, a PurValMtd
            ' of 100 plus a subtotal of 25.5 becomes 125.5.
            ss.Fields("PurValMtd").Value = Val(ss.Fields("PurValMtd").Value & "") + Val(ps.Fields("subtotal").Value & "")
            ss.Fields("PurValYtd").Value = Val(ss.Fields("PurValYtd").Value & "") + Val(ps.Fields("subtotal").Value & "")
            ' LastModified takes the date held in the Info table's current row, not the clock.
            ss.Fields("LastModified").Value = pbsi.Fields("VelvatixDate").Value
            If UpdateRec(ss) = False Then Throw New Exception("Error-Update " & ss.Name & "-" & errorMessage)

            SuppYear = Year(ps.Fields("duedate").Value & "")
            suppMonth = Month(ps.Fields("duedate").Value)
            ' Graph rows are keyed by supplier, year and month of the due date, so each purchase
            ' adds to the bucket of its due month.
            sgs.Seek("=", suppcode, SuppYear, suppMonth)
            If sgs.NoMatch = False Then
                If EditRec(sgs) = False Then Throw New Exception("Error-Edit " & sgs.Name & "-" & errorMessage)
            Else
                If AddNewRec(sgs) = False Then Throw New Exception("Error-AddNew " & sgs.Name & "-" & errorMessage)
                sgs.Fields("SuppCode").Value = suppcode
                sgs.Fields("Year").Value = SuppYear
                sgs.Fields("Month").Value = suppMonth
            End If
            sgs.Fields("PurchVal").Value = Val(sgs.Fields("PurchVal").Value & "") + Val(ps.Fields("subtotal").Value & "")
            If UpdateRec(sgs) = False Then Throw New Exception("Error-Edit " & sgs.Name & "-" & errorMessage)
            If Val(ps.Fields("UnPaid").Value & "") <> 0.0# Then
                ' The supplier is sought again because the earlier Update ended that edit.
                ss.Seek("=", suppcode)
                If ss.NoMatch = False Then
                    If EditRec(ss) = False Then Throw New Exception("Error-Edit " & ss.Name & "-" & errorMessage)
                    ss.Fields("Current").Value = Val(ss.Fields("Current").Value & "") + Val(ps.Fields("UnPaid").Value & "")
                    ss.Fields("Total").Value = Val(ss.Fields("Total").Value & "") + Val(ps.Fields("UnPaid").Value & "")
                    ' Here LastModified takes the system clock instead of the Info date.
                    ss.Fields("LastModified").Value = Date.Now
                    If UpdateRec(ss) = False Then Throw New Exception("Error-Edit " & ss.Name & "-" & errorMessage)
                End If
            End If
            pbsi.Close()
            ss.Close()
            sgs.Close()
            Return "Success"
        Catch ex As Exception
            ' Each recordset variable is passed to CloseQuietly on failure, whether or not it was
            ' opened.
            CloseQuietly(pbsi)
            CloseQuietly(ss)
            CloseQuietly(sgs)
            Return "!" & ex.Message
        End Try
    End Function

#End Region


End Class
