Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Data.SqlClient
Imports System.Xml.XPath
Imports System.IO
Imports System.Data
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports CrystalDecisions.ReportSource

Partial Public Class CentralService
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Adds up InStkQty over every ProdCsgn row whose Part equals CGPart. Single quotes are doubled
    ''' so the value stays inside the SQL literal, and a null CGPart becomes an empty string through
    ''' &amp; "". Non-numeric quantities go through Val, so "12abc" adds 12 and "abc" adds 0. No
    ''' rows gives 0. No return type is declared, so the Single total is returned as Object.
    ''' </summary>
    Function addCsgn(ByVal CGPart As String, ByVal pbsdb As DAO.Database)
        Dim ProdCsgn As DAO.Recordset
        ProdCsgn = pbsdb.OpenRecordset("Select * from ProdCsgn where Part='" & Replace(CGPart & "", "'", "''") & "'", DAO.RecordsetTypeEnum.dbOpenSnapshot)
        Dim xInStkQty As Single = 0
        ' The RecordCount check guards MoveFirst, which raises an error on an empty recordset.
        If ProdCsgn.RecordCount > 0 Then
            ProdCsgn.MoveFirst()
            While Not ProdCsgn.EOF
                xInStkQty = xInStkQty + Val(ProdCsgn.Fields("InStkQty").Value & "")
                ProdCsgn.MoveNext()
            End While
        End If
        ProdCsgn.Close()
        Return xInStkQty
    End Function

    ''' <summary>
    ''' Sets the field FldName on the dxTable row whose UID index matches UID, converting NewValue
    ''' by the field's DAO type. It returns "Success" even when no row matches and nothing changes,
    ''' and "!" plus the message when the seek or the update throws. The database and table are
    ''' opened before the Try, so a failure there reaches the caller as a SOAP fault instead of a
    ''' "!" string.
    ''' </summary>
    <WebMethod()> _
    Public Function UpdateUID(ByVal UID As String, ByVal Db As String, ByVal dxTable As String, ByVal DBLocation As String, ByVal FldName As String, ByVal NewValue As String) As String
        Dim dbentry As New DAO.DBEngine
        Dim MstrTable As DAO.Recordset
        Dim MstrDB As DAO.Database

        ' A location without a backslash is read as a dotted path: "d:.data.shop" becomes
        ' "d:\data\shop". A name with no dot, such as "shop", becomes "\shop", a root folder on
        ' the current drive. Values that already contain a backslash pass through unchanged.
        If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
            If InStr(DBLocation, ".") = 0 Then
                DBLocation = "\" + DBLocation
            End If
            For xx As Integer = 1 To Len(DBLocation)
                If Mid(DBLocation, xx, 1) = "." Then Mid(DBLocation, xx, 1) = "\"
            Next
        End If
        If DBLocation = "" Then DBLocation = "c:\pbsvb"
        MstrDB = dbentry.OpenDatabase(DBLocation + "\" + Db)
        MstrTable = MstrDB.OpenRecordset(dxTable)
        ' Seek works only on a table-type recordset with its Index set, so dxTable must name a
        ' table that has an index called UID.
        MstrTable.Index = "UID"
        Try
            MstrTable.Seek("=", UID)
            If Not MstrTable.NoMatch Then
                Call EditRec(MstrTable)
                If MstrTable.Fields(FldName).Type = DAO.DataTypeEnum.dbBoolean Then
                    ' Only "True", "true" or "-1" store True. Anything else, including "TRUE" or
                    ' "1", stores False.
                    If NewValue = "True" Or NewValue = "true" Or NewValue = "-1" Then
                        MstrTable.Fields(FldName).Value = True
                    Else
                        MstrTable.Fields(FldName).Value = False
                    End If
                Else
                    ' Type codes below dbText go through Val, so "12.5kg" stores 12.5 and plain
                    ' text stores 0. Text and the higher types receive the trimmed string.
                    If MstrTable.Fields(FldName).Type < DAO.DataTypeEnum.dbText Then
                        MstrTable.Fields(FldName).Value = Val(NewValue)
                    Else
                        MstrTable.Fields(FldName).Value = Trim(NewValue)
                    End If
                End If

                ' The return value of UpdateRec is not checked here, unlike in
                ' UpdateLocationStocktake.
                Call UpdateRec(MstrTable)
            End If
            MstrTable.Close()
            MstrDB.Close()
            UpdateUID = "Success"
        Catch ex As Exception
            MstrTable.Close()
            MstrDB.Close()
            UpdateUID = "!" + ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Creates a Customer row keyed by CustCode when none exists. It returns the code actually
    ''' stored, "!Customer already exists..." when the seek matches, or "!" plus the message on
    ''' error. No return type is declared, so the result is an Object holding a string.
    ''' </summary>
    <WebMethod()> _
    Public Function AddCustomer(ByVal CustCode As String, ByVal DBLocation As String, ByVal db As String)
        Dim dbentry As New DAO.DBEngine
        Dim MstrTable As DAO.Recordset
        Dim MstrInfo As DAO.Recordset
        Dim MstrDB As DAO.Database

        If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
            If InStr(DBLocation, ".") = 0 Then
                DBLocation = "\" + DBLocation
            End If
            For xx As Integer = 1 To Len(DBLocation)
                If Mid(DBLocation, xx, 1) = "." Then Mid(DBLocation, xx, 1) = "\"
            Next
        End If
        If DBLocation = "" Then DBLocation = "c:\pbsvb"
        MstrDB = dbentry.OpenDatabase(DBLocation + "\" + db)
        MstrTable = MstrDB.OpenRecordset("Customer")
        MstrTable.Index = "CustCode"
        MstrInfo = MstrDB.OpenRecordset("Info")
        Try
            MstrTable.Seek("=", CustCode)
            If MstrTable.NoMatch Then
                ' This is a text comparison. If NextCust holds 5, then "5" > "0" is true, so the
                ' customer gets code "5" instead of the caller's code and NextCust becomes 6. An
                ' empty value or "0" keeps the CustCode that was passed in.
                If Trim(MstrInfo.Fields("NextCust").Value & "") > "0" Then
                    CustCode = Val(MstrInfo.Fields("NextCust").Value & "")
                    Call EditRec(MstrInfo)
                    ' The counter is advanced and saved before the customer row is added.
                    MstrInfo.Fields("NextCust").Value = Val(MstrInfo.Fields("NextCust").Value & "") + 1
                    Call UpdateRec(MstrInfo)
                End If
                Call AddNewRec(MstrTable)
                ' Only CustCode is set on the new row; the other columns take whatever defaults
                ' the table supplies.
                MstrTable.Fields("CustCode").Value = CustCode

                Call UpdateRec(MstrTable)
                MstrTable.Close()
                MstrInfo.Close()
                MstrDB.Close()
                Return CustCode
            Else
                MstrTable.Close()
                MstrInfo.Close()
                MstrDB.Close()
                Return "!Customer already exists..."
            End If
        Catch ex As Exception
            MstrTable.Close()
            MstrDB.Close()
            Return "!" + ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Applies stocktake rows, sent as escaped XML, to table tbl in VELVATIX.Mdb inside one DAO
    ''' transaction. For each row it also upserts the ProdLcn record for that part, consignment area
    ''' and Location, storing the counted quantity. A missing UID or a locking failure rolls back
    ''' the whole batch. The result is "Success", "Error - No Matching UID - n", or the bare
    ''' exception text, which has no "!" prefix.
    ''' </summary>
    <WebMethod()> _
    Public Function UpdateLocationStocktake(ByVal xmlp As String, ByVal tbl As String, ByVal DBLocation As String, ByVal Location As String) As String
        Dim ds As DataSet = New DataSet
        Dim db As DAO.DBEngine
        Dim xTransActive As Integer = 0
        db = New DAO.DBEngine
        xTransActive = 0

        ' Undoes the transport substitutions: "{" becomes "<", "}" becomes ">" and "^" becomes
        ' "&". For example, "{Row}{UID}7{/UID}{/Row}" becomes "<Row><UID>7</UID></Row>". The
        ' counter is Int16, so a payload longer than 32767 characters overflows and ends in the
        ' Catch.
        For xx As Int16 = 1 To Len(xmlp)
            If Mid(xmlp, xx, 1) = "^" Then
                Mid(xmlp, xx, 1) = "&"
            End If
            If Mid(xmlp, xx, 1) = "{" Then
                Mid(xmlp, xx, 1) = "<"
            End If
            If Mid(xmlp, xx, 1) = "}" Then
                Mid(xmlp, xx, 1) = ">"
            End If
            If Mid(xmlp, xx, 1) = "^" Then
                Mid(xmlp, xx, 1) = "&"
            End If
        Next
        Dim CDB As DAO.Database = Nothing
        Try

            If DBLocation = "" Then DBLocation = "c:\pbsvb"
            CDB = db.OpenDatabase(DBLocation + "\VELVATIX.Mdb", , False, "")
            Dim MstrTable As DAO.Recordset
            MstrTable = CDB.OpenRecordset(tbl)
            MstrTable.Index = "UID"
            Dim StkTrans As DAO.Recordset
            StkTrans = CDB.OpenRecordset("Stktrans")
            Dim MstrInfo As DAO.Recordset
            MstrInfo = CDB.OpenRecordset("Info")
            Dim pbsinfo As DAO.Recordset
            pbsinfo = CDB.OpenRecordset("VelvatixInfo")
            Dim ProdLcn As DAO.Recordset
            ProdLcn = CDB.OpenRecordset("ProdLcn")
            ProdLcn.Index = "Part"
            StkTrans.Index = "UID"
            ' The transaction starts only after every recordset is open. xTransActive records this
            ' so that the Catch calls Rollback only when BeginTrans was reached.
            db.BeginTrans()
            xTransActive = -1
            Dim fld As String
            Dim ds2 As New DataSet
            Dim dataTable As New DataTable()
            Dim stringReader As New StringReader(xmlp)
            ' InferSchema builds columns from the element names. Each row needs UID and InStkQty
            ' columns, and reading a column that is missing throws and rolls back the batch.
            ds2.ReadXml(stringReader, XmlReadMode.InferSchema)
            dataTable = ds2.Tables(0)
            For i As Integer = 0 To dataTable.Rows.Count - 1
                ' A UID of 0, or one that is empty or non-numeric under Val, adds a new row. Any
                ' other UID must already exist, or the batch is rolled back and the error names
                ' that UID.
                If Val(dataTable.Rows(i)("UID")) = 0 Then
                    If AddNewRec(MstrTable) = False Then Throw New Exception("Locking Error-AddNew" + MstrTable.Name)
                Else
                    MstrTable.Seek("=", dataTable.Rows(i)("UID"))
                    If Not MstrTable.NoMatch Then
                        If EditRec(MstrTable) = False Then Throw New Exception("Locking Error-Edit" + MstrTable.Name)
                    Else
                        db.Rollback()
                        CDB.Close()
                        Return ("Error - No Matching UID - " & dataTable.Rows(i)("UID"))
                    End If
                End If

                ' All remaining XML columns are copied to the field of the same name, with names
                ' compared in upper case. STUpdated is set from Info and InStkQty goes to ProdLcn
                ' further down. Null cells leave the field unchanged, and a column with no
                ' matching field throws.
                For X As Integer = 0 To dataTable.Columns.Count - 1
                    If UCase(dataTable.Columns(X).ColumnName) <> "UID" And
                        UCase(dataTable.Columns(X).ColumnName) <> "PART" And UCase(dataTable.Columns(X).ColumnName) <> "STUPDATED" And
                        UCase(dataTable.Columns(X).ColumnName) <> "INSTKQTY" And UCase(dataTable.Columns(X).ColumnName) <> "LOCATION" Then
                        fld = dataTable.Columns(X).ColumnName
                        If Not IsDBNull(dataTable.Rows(i)(X)) Then
                            ' Types below dbDate go through Val. Dates and text get the trimmed
                            ' value, but any value that does not sort above ".", such as "" or
                            ' "-", is stored as a single space.
                            If MstrTable.Fields(fld).Type < DAO.DataTypeEnum.dbDate Then
                                MstrTable.Fields(fld).Value = Val(dataTable.Rows(i)(X))
                            Else
                                If Trim(dataTable.Rows(i)(X)) > "." Then
                                    MstrTable.Fields(fld).Value = Trim(dataTable.Rows(i)(X))
                                Else
                                    MstrTable.Fields(fld).Value = " "
                                End If
                            End If
                        End If
                    End If
                Next
                ' The row is stamped with the date held in Info, not the server clock.
                MstrTable.Fields("STUpdated").Value = MstrInfo.Fields("VelvatixDate").Value

                Dim xNewSgn As String
                ' The consignment warehouse is used only when CsgnYN is True and CsgnWH is not
                ' blank. Otherwise the ProdLcn key uses an empty area.
                If MstrInfo.Fields("CsgnYN").Value = True And Trim(MstrInfo.Fields("CsgnWH").Value & "") > "" Then
                    xNewSgn = Trim(MstrInfo.Fields("CsgnWH").Value & "")
                Else
                    xNewSgn = ""
                End If

                Dim CGPart As String = MstrTable.Fields("Part").Value
                ' The seek passes three values, which are matched in order against the Part
                ' index's key fields: part, consignment area, location.
                ProdLcn.Seek("=", CGPart, xNewSgn, Location)
                If Not ProdLcn.NoMatch Then
                    If EditRec(ProdLcn) = False Then Throw New Exception("Locking Error-Edit" + ProdLcn.Name)
                Else

                    If AddNewRec(ProdLcn) = False Then Throw New Exception("Locking Error-AddNew" + ProdLcn.Name)
                    ProdLcn.Fields("Part").Value = CGPart
                    ProdLcn.Fields("CsgnArea").Value = xNewSgn
                    ProdLcn.Fields("Location").Value = Location
                End If
                ' LastUpdated takes the server's current date as dd/MMM/yyyy text, unlike
                ' STUpdated, which takes the date from Info.
                ProdLcn.Fields("LastUpdated").Value = Format(Now.Date, "dd/MMM/yyyy")
                ' The quantity from the XML replaces the stored count rather than adding to it.
                ProdLcn.Fields("InStkQty").Value = dataTable.Rows(i)("InStkQty")
                If UpdateRec(ProdLcn) = False Then Throw New Exception("Locking Error-Update" + ProdLcn.Name)


                ' ProdLcn is saved before the master row. Both changes stay pending until
                ' CommitTrans.
                If UpdateRec(MstrTable) = False Then Throw New Exception("Locking Error-Update" + MstrTable.Name)
            Next
            db.CommitTrans()
            MstrTable.Close()
            StkTrans.Close()
            MstrInfo.Close()
            pbsinfo.Close()
            CDB.Close()
            Return "Success"
        Catch ex As Exception
            If xTransActive = -1 Then db.Rollback()
            CloseQuietly(CDB)
            Return ex.Message
        End Try
    End Function

End Class
