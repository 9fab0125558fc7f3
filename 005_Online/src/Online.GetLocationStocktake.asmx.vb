Imports System
Imports System.Web
Imports System.Web.Services
Imports DAO
Imports System.Web.Services.Protocols
Imports System.Data
Imports System.Data.OleDb
Imports System.Security.Cryptography.X509Certificates

Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared

Imports dao2midas
Imports system.math
Imports System.Xml
Imports System.Xml.Schema
Imports System.Xml.Serialization


Partial Public Class Online
    Inherits System.Web.Services.WebService










    ''' <summary>
    ''' Runs the caller's SrchSQL against the main database and copies at most SearchRecords rows
    ''' into a DataSet table named SrchTbl, where every column is a string. Each value is formatted
    ''' by its DAO field type, and any InStkQty value is swapped for the matching ProdLcn quantity.
    ''' The DataSet is returned as XML; any exception returns "!" followed by the message instead,
    ''' so callers check the first character.
    ''' </summary>
    <WebMethod()> _
    Public Function GetLocationStocktake(ByVal SrchSQL As String, ByVal SrchTbl As String, ByVal DBLocation As String, ByVal Location As String, ByVal SearchRecords As Integer) As String

        Dim SQL As String
        Dim j As Integer
        Dim oDS As New DataSet()
        Dim oDBEngine As DBEngine = New DBEngineClass()
        Dim oDb As Database
        Dim oRs As Recordset
        Dim oRsInfo As Recordset
        Dim oRsProdLcn As Recordset
        Dim dsString As String
        Dim dbString As String
        Dim oTable As New DataTable("ServerMessage")
        Dim myDateColumn As New DataColumn("Success", GetType(Boolean))
        Dim myNoteColumn As New DataColumn("Note", GetType(String))
        Dim mySQLColumn As New DataColumn("SQL", GetType(String))
        Dim myRecordsColumn As New DataColumn("Records", GetType(Integer))
        Dim CsgnWh As String
        Dim Consign As Boolean
        Dim GrpFld As Field
        Dim TableSrchcolumn As DataColumn
        Dim tDt As DataTable
        Dim SrchSeq As Integer
        Dim mDataType As Integer
        Dim FldName As String
        Dim oRow As DataRow

        Try


            ' A value with no backslash has every dot turned into one, so "srv.data" becomes
            ' "srv\data"; a value that already holds a backslash is used unchanged.
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                For SrchSeq = 1 To Len(DBLocation)
                    If Mid$(DBLocation, SrchSeq, 1) = "." Then Mid$(DBLocation, SrchSeq, 1) = "\"
                Next
            End If
            ' An empty location falls back to a fixed local folder.
            If DBLocation = "" Then DBLocation = "c:\pbsvb"

            ' The file name is added after its own backslash, so DBLocation is expected without a
            ' trailing one.
            oDb = oDBEngine.OpenDatabase(DBLocation & "\VELVATIX.Mdb", False, False, ";pwd=" & dbPwd)


            ' The fields returned by SrchSQL decide the output columns; if they include InStkQty
            ' they must also include Part, which the stock lookup below reads.
            oRs = oDb.OpenRecordset(SrchSQL)
            oRsInfo = oDb.OpenRecordset("Info")
            oRsProdLcn = oDb.OpenRecordset("ProdLcn")

            ' Seek below passes three keys (part, warehouse, location), so this index has to cover
            ' them in that order.
            oRsProdLcn.Index = "Part"

            ' Only the current Info record is read. The warehouse key is the trimmed CsgnWH when
            ' CsgnYN is on and CsgnWH is not blank; otherwise an empty string is used as the key.
            If oRsInfo.Fields("CsgnYN").Value = True And Trim(oRsInfo.Fields("CsgnWH").Value & "") > "" Then
                Consign = True
                CsgnWh = Trim(oRsInfo.Fields("CsgnWH").Value & "")
            Else
                Consign = False
                CsgnWh = ""
            End If

            ' Visiting the last record makes DAO report the full RecordCount, which goes into the
            ' dataset name.
            If oRs.RecordCount > 0 Then
                oRs.MoveLast()
                oRs.MoveFirst()
            End If

            ' The name carries the total match count, so 250 matching rows give a name ending in
            ' 250 even when SearchRecords lets only 50 through.
            dsString = "dsVELVATIX" & oRs.RecordCount.ToString()
            oDS = New DataSet(dsString)
            tDt = New DataTable(SrchTbl)

            ' add new columns to the table and then add table to dataset

            For Each GrpFld In oRs.Fields
                Dim newrow As DataRow
                Dim newColumn As DataColumn
                Dim mFieldType As Integer
                Dim mFieldName As String
                mFieldType = GrpFld.Type
                mFieldName = GrpFld.Name
                TableSrchcolumn = New DataColumn(mFieldName)
                ' Every column is a string so that formatted text such as "1,234" and the "."
                ' placeholder fit any field.
                TableSrchcolumn.DataType = System.Type.GetType("System.String")
                TableSrchcolumn.ColumnName = mFieldName
                tDt.Columns.Add(TableSrchcolumn)
            Next

            oDS.Tables.Add(tDt)


            j = 0

            If oRs.RecordCount > 0 Then
                oRs.MoveFirst()
                Do While Not oRs.EOF
                    j = j + 1

                    ' j is raised before the test, so SearchRecords = 50 keeps rows 1 to 50 and
                    ' stops on the 51st; zero or less returns the columns with no rows.
                    If j > SearchRecords Then Exit Do ' drop out if we find more than the maximumn records we want to return to the client

                    oRow = tDt.NewRow()

                    For Each GrpFld In oRs.Fields

                        FldName = GrpFld.Name

                        ' Null values, blank values and values starting with Chr(0) become ".";
                        ' appending a space keeps Asc from failing on an empty value.
                        If oRs.Fields(FldName).Value Is DBNull.Value Then
                            oRow(FldName) = "."
                        Else
                            oRow(FldName) = oRs.Fields(FldName).Value
                            If Trim(oRs.Fields(FldName).Value & "") = "" Or Asc(oRs.Fields(FldName).Value & " ") = 0 Then oRow(FldName) = "."
                        End If


                        ' Typed fields then overwrite the generic value. Dates become dd/MM/yyyy,
                        ' or "." if not a date. Double is rounded with thousands groups (1234.6
                        ' gives "1,235"). Single keeps two decimals, Long is a plain integer and
                        ' Currency gets a "$" prefix. A value below 1 shows no leading digit, so
                        ' 0.5 gives ".50" or "$.50". A Null number becomes a zero text rather than
                        ' ".".
                        If (oRs.Fields(FldName).Type = DataTypeEnum.dbDate) Then
                            If IsDate(oRs.Fields(FldName).Value) Then
                                oRow(FldName) = Format(oRs.Fields(FldName).Value, "dd/MM/yyyy")
                            Else
                                oRow(FldName) = "."
                            End If
                        ElseIf oRs.Fields(FldName).Type = DataTypeEnum.dbDouble Then
                            If oRs.Fields(FldName).Value Is DBNull.Value Then
                                oRow(FldName) = "0"
                            Else
                                oRow(FldName) = Format(Val(oRs.Fields(FldName).Value), "###,###,##0")
                            End If
                        ElseIf oRs.Fields(FldName).Type = DataTypeEnum.dbSingle Then
                            If oRs.Fields(FldName).Value Is DBNull.Value Then
                                oRow(FldName) = "0.00"
                            Else
                                oRow(FldName) = Format(Val(oRs.Fields(FldName).Value), "###,###,###.#0")
                            End If
                        ElseIf oRs.Fields(FldName).Type = DataTypeEnum.dbLong Then
                            If oRs.Fields(FldName).Value Is DBNull.Value Then
                                oRow(FldName) = "0"
                            Else
                                oRow(FldName) = Format(Val(oRs.Fields(FldName).Value), "########0")
                            End If
                        ElseIf oRs.Fields(FldName).Type = DataTypeEnum.dbCurrency Then
                            If oRs.Fields(FldName).Value Is DBNull.Value Then
                                oRow(FldName) = "$0.00"
                            Else
                                oRow(FldName) = Format(Val(oRs.Fields(FldName).Value), "$###,###,###.#0")
                            End If

                        End If

                        ' put in the location stocks

                        If LCase$(FldName) = "instkqty" Then

                            Dim InStkQty As Single
                            Dim SrchPart As String

                            ' For the InStkQty column, the query's value is replaced by ProdLcn's
                            ' InStkqty for this trimmed Part, the warehouse chosen above and
                            ' Location as passed; no match gives 0, and the result is written
                            ' without decimals.
                            SrchPart = Trim(oRs.Fields("Part").Value & "")

                            oRsProdLcn.Seek("=", SrchPart, CsgnWh, Location)
                            If Not oRsProdLcn.NoMatch Then
                                InStkQty = Val(oRsProdLcn.Fields("InStkqty").Value & "")
                            Else
                                InStkQty = 0
                            End If

                            oRow(FldName) = Format(InStkQty, "########0")

                        End If

                    Next

                    ' The row is added only after every field has been set, including the stock
                    ' override.
                    tDt.Rows.Add(oRow)
                    oRs.MoveNext()
                Loop
            Else

            End If


            ' get the dataset into XML
            Return oDS.GetXml()

        Catch ex As Exception

            ' The "!" prefix marks an error text so it cannot be mistaken for XML.
            Return "!" & ex.Message

        Finally
            ' The Finally block closes whatever was opened, on success and on error, after the
            ' return value has been built.
            If oRs IsNot Nothing Then oRs.Close()
            If oRsInfo IsNot Nothing Then oRsInfo.Close()
            If oRsProdLcn IsNot Nothing Then oRsProdLcn.Close()
            If oDb IsNot Nothing Then oDb.Close()
        End Try


    End Function




End Class
