Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.IO
Imports DAO
Imports System.Xml.Xsl
Imports System.Data.SqlTypes

Partial Public Class CentralService
    Inherits System.Web.Services.WebService

#Region " Web Methods "


#Region "Get LocationStockTake"
    ''' <summary>
    ''' Runs the caller's query SrchSQL against VELVATIX.Mdb in the folder given by DBLocation. It
    ''' copies up to SearchRecords rows into a table named SrchTbl, with one string column per query
    ''' field. Values are reformatted by DAO field type, and an InStkqty column is replaced by the
    ''' ProdLcn quantity for that part, the Info consignment warehouse and Location. The result is
    ''' the DataSet's XML, or "!" followed by the error message if any step throws.
    ''' </summary>
    <WebMethod()> _
       Public Function GetLocationStocktake(ByVal SrchSQL As String, _
                                              ByVal SrchTbl As String, _
                                              ByVal DBLocation As String, _
                                              ByVal Location As String, _
                                              ByVal SearchRecords As Integer) As String

        ' ** Build the Structure  **
        Dim xmlDs As New DataSet()
        ' One DAO engine serves the whole call; the database and recordsets it opens are closed in
        ' the Finally block.
        Dim dbeSQL1 As DBEngine = New DBEngineClass()
        Dim xmlTb As DataTable = New DataTable("ServerMessage")

        Dim dbs2 As Database
        Dim XmlDsName As String

        Dim xmlCol1 As DataColumn
        Dim xmlCol2 As DataColumn
        Dim xmlCol3 As DataColumn
        Dim xmlCol4 As DataColumn
        Dim xmlCol As DataColumn

        ' Note
        xmlCol1 = New DataColumn("Success", GetType(System.Boolean))
        xmlCol2 = New DataColumn("Note", GetType(System.String))
        xmlCol3 = New DataColumn("SQL", GetType(System.String))
        xmlCol4 = New DataColumn("Records", GetType(System.Int32))

        ' rst1 holds the caller's query, rst2 the Info settings and rst3 the ProdLcn table that
        ' Seek uses for stock lookups.
        Dim rst1 As DAO.Recordset
        Dim rst2 As DAO.Recordset
        Dim rst3 As DAO.Recordset
        Dim rst4 As DAO.Recordset

        Dim SrchUOM As Boolean
        ' UOM takes the Info CsgnWH warehouse code and is passed as the second Seek key; it stays
        ' empty when consignment is off.
        Dim UOM As String
        Dim dbs1 As Database
        Dim xmlTable1 As DataTable

        Dim fld As DAO.Field
        Dim Fldname As String
        Dim n As Integer
        Dim fldtype As Integer
        Dim xmlRow1 As DataRow
        Dim xmlRow2 As DataRow
        Dim xmlRow3 As DataRow

        Dim CountFld As Long

        Dim Part As String
        Dim Company As String
        Dim Location2 As String
        Dim KeyValue As String


        Try

            '-------------------------------------------------
            ' Open DBLocation  - Wholesale or Retail
            '--------------------------------------------- (Must be an absolute path)
            Dim SL As Integer
            ' A location with no backslash is read as dotted form, and each dot is replaced in
            ' place by a backslash, so "c:.pbsvb.shop1" becomes "c:\pbsvb\shop1"; unlike the price
            ' methods, no leading backslash is added.
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                For SL = 1 To Len(DBLocation)
                    If Mid(DBLocation, SL, 1) = "." Then
                        Mid(DBLocation, SL, 1) = "\"
                    End If
                Next
            End If
            If DBLocation = "" Then
                DBLocation = "c:\pbsvb"
            End If

            ' The third argument True opens the file read-only; only its folder varies, never the
            ' file name.
            dbs1 = dbeSQL1.OpenDatabase(DBLocation + "\VELVATIX.Mdb", , True, "")

            'Build the SQL Table from SQL string sent in
            '----------------------------------------------
            rst1 = dbs1.OpenRecordset(SrchSQL)
            ' Only the current first row of Info is read, for the consignment settings.
            rst2 = dbs1.OpenRecordset("Info")
            rst3 = dbs1.OpenRecordset("ProdLcn")

            ' Opening ProdLcn by table name gives a table-type recordset, which Index and Seek
            ' need; the Seek below passes three key values (part, warehouse, location) against
            ' this index.
            rst3.Index = "Part"

            ' Check to see if Costing for Product Found in Location is Activated
            If rst2.Fields("CsgnYN").Value = True And Trim(rst2.Fields("CsgnWH").Value & "") > "" Then
                ' Consignment applies only when CsgnYN is true and CsgnWH is not blank; for
                ' example, a CsgnWH of " WH1 " gives a UOM of "WH1".
                SrchUOM = True
                UOM = Trim(rst2.Fields("CsgnWH").Value & "")
            Else
                SrchUOM = False
                UOM = ""
            End If

            If rst1.RecordCount > 0 Then
                ' Moving to the last row and back makes DAO count every row, so RecordCount is the
                ' full total rather than only the rows visited so far.
                rst1.MoveLast()
                rst1.MoveFirst()
            End If

            'Build the Dataset
            XmlDsName = "dsVELVATIX" & rst1.RecordCount.ToString
            ' The DataSet name carries the full query count, so 37 rows give "dsVELVATIX37", even
            ' when SearchRecords limits the rows returned.
            xmlDs = New DataSet(XmlDsName)

            ' Then issue datatable using table indexer
            xmlTable1 = New DataTable(SrchTbl)

            ' Each query field becomes a string column of the same name, in query order, so rows
            ' can hold formatted text.
            For Each fld In rst1.Fields
                fldtype = fld.Type
                Fldname = fld.Name

                xmlCol = New DataColumn(Fldname)
                xmlCol.DataType = System.Type.GetType("System.String")
                xmlCol.ColumnName = Fldname

                xmlTable1.Columns.Add(xmlCol)

            Next

            ' ** Assign it to xmlDS
            xmlDs.Tables.Add(xmlTable1)

            ' Then go through recordset one record at a time
            ' And add to table one new row per pass
            n = 0
            If rst1.RecordCount > 0 Then
                rst1.MoveFirst()
                Do While Not rst1.EOF
                    n = n + 1
                    ' SearchRecords caps the rows copied: a value of 25 adds at most 25 rows, and
                    ' 0 or a negative value adds none.
                    If n > SearchRecords Then
                        Exit Do
                    End If

                    xmlRow1 = xmlTable1.NewRow()

                    For Each fld In rst1.Fields
                        Fldname = fld.Name

                        ' A value that is null, blank, or starts with a zero character becomes
                        ' "."; the appended space lets Asc work on an empty value.
                        If rst1.Fields(Fldname).Value Is DBNull.Value Then
                            xmlRow1(Fldname) = "."
                        Else
                            xmlRow1(Fldname) = rst1.Fields(Fldname).Value
                            If Trim(rst1.Fields(Fldname).Value & "") = "" Or Asc(rst1.Fields(Fldname).Value & " ") = 0 Then
                                xmlRow1(Fldname) = "."
                            End If
                        End If

                        ' Type formatting runs after the generic step and overwrites it. Dates
                        ' become dd/MM/yyyy, and Double is rounded to a grouped whole number
                        ' (1234.6 gives "1,235"). Single and Currency keep two decimals with
                        ' grouping, and Long becomes a plain whole number. Null numeric fields
                        ' become "0", "0.00" or "$0.00" rather than ".".
                        If rst1.Fields(Fldname).Type = DAO.DataTypeEnum.dbDate Then
                            If IsDate(rst1.Fields(Fldname).Value) Then
                                xmlRow1(Fldname) = Format(rst1.Fields(Fldname).Value, "dd/MM/yyyy")
                            Else
                                xmlRow1(Fldname) = "."
                            End If
                        ElseIf rst1.Fields(Fldname).Type = DAO.DataTypeEnum.dbDouble Then
                            If rst1.Fields(Fldname).Value Is DBNull.Value Then
                                xmlRow1(Fldname) = "0"
                            Else
                                xmlRow1(Fldname) = Format(Val(rst1.Fields(Fldname).Value), "###,###,##0")
                            End If
                        ElseIf rst1.Fields(Fldname).Type = DAO.DataTypeEnum.dbSingle Then
                            If rst1.Fields(Fldname).Value Is DBNull.Value Then
                                xmlRow1(Fldname) = "0.00"
                            Else
                                xmlRow1(Fldname) = Format(Val(rst1.Fields(Fldname).Value), "###,###,###.#0")
                            End If
                        ElseIf rst1.Fields(Fldname).Type = DAO.DataTypeEnum.dbLong Then
                            If rst1.Fields(Fldname).Value Is DBNull.Value Then
                                xmlRow1(Fldname) = "0"
                            Else
                                xmlRow1(Fldname) = Format(Val(rst1.Fields(Fldname).Value), "########0")
                            End If
                        ElseIf rst1.Fields(Fldname).Type = DAO.DataTypeEnum.dbCurrency Then
                            If rst1.Fields(Fldname).Value Is DBNull.Value Then
                                xmlRow1(Fldname) = "$0.00"
                            Else
                                xmlRow1(Fldname) = Format(Val(rst1.Fields(Fldname).Value), "$###,###,###.#0")
                            End If
                        End If

                        ' Code to change Instock on Warehouse by SearchUOM
                        If LCase(Fldname) = "instkqty" Then
                            ' For a field named instkqty in any letter case, the query must also
                            ' return a Part column; otherwise the lookup throws and the whole call
                            ' returns the "!" message.
                            Dim InStock As Single
                            Part = Trim(rst1.Fields("Part").Value & "")
                            ' Seek looks for the ProdLcn row for this part, the consignment
                            ' warehouse and the requested Location. No match reports 0, and a
                            ' match holding 12 is written as "12".
                            rst3.Seek("=", Part, UOM, Location)
                            If Not rst3.NoMatch Then
                                InStock = Val(rst3.Fields("InStkqty").Value & "")
                            Else
                                InStock = 0
                            End If
                            xmlRow1(Fldname) = Format(InStock, "########0")
                        End If

                    Next

                    xmlTable1.Rows.Add(xmlRow1)
                    rst1.MoveNext()
                Loop

            Else

            End If

            GetLocationStocktake = xmlDs.GetXml()

        Catch e As Exception
            Dim em As String = e.Message
            ' A leading "!" marks the returned text as an error message rather than XML.
            GetLocationStocktake = "!" & em
        Finally
            ' The Finally block runs on success and on failure. Objects never opened are still
            ' Nothing and are skipped, and the database is closed after its recordsets.
            If rst1 IsNot Nothing Then rst1.Close()
            If rst2 IsNot Nothing Then rst2.Close()
            If rst3 IsNot Nothing Then rst3.Close()
            If dbs1 IsNot Nothing Then dbs1.Close()
        End Try
    End Function





#End Region

#End Region

End Class
