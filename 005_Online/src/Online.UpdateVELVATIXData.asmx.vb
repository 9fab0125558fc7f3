Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System
Imports System.Web
Imports System.Data.SqlServerCe
Imports System.IO
Imports System.Math
Imports System.Drawing
Imports System.Data.SqlClient
Imports Infragistics.WebUI.UltraWebGrid
Imports System.Web.UI.WebControls
Imports System.Web.Mail
Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports.Engine
Imports System.Drawing.Printing
Partial Public Class Online
  Inherits System.Web.Services.WebService
  ''' <summary>
  ''' Upserts every row of the DataSet's first table into the same-named table of the Access file at
  ''' path db, matching rows on the UID index. All rows share one transaction, so a failure on any
  ''' row undoes the rows written before it. The result is "Success" or "!" followed by the error
  ''' text.
  ''' </summary>
  <WebMethod()> _
  Public Function UpdateVELVATIXData(ByVal ds As DataSet, ByVal db As String) As String
    Dim ws As New DAO.DBEngine
    ' level stays 0 until BeginTrans has run and is then set to -1, so the Catch rolls back only a
    ' transaction that was actually started.
    Dim level As Integer
    level = 0
    Dim dt1 As DataTable, TableName As String, i As Integer, w_fieldname As String, j As Integer, k As Integer
    Dim initTrans As Boolean = False
    ' Only Tables(0) is read, and its TableName is passed straight to OpenRecordset, so it must
    ' match a table name in the database.
    dt1 = ds.Tables(0)
    Dim db1 As DAO.Database = ws.OpenDatabase(db, False, False, ";pwd=" & dbPwd)
    TableName = dt1.TableName
    Dim rs As DAO.Recordset = db1.OpenRecordset(TableName)
    With rs
      ' Seek works only on a table-type recordset with an index set, so the target table needs an
      ' index named UID.
      .Index = "UID"
      Try
        ws.BeginTrans()
        level = -1
        For j = 0 To dt1.Rows.Count - 1
          ' A match means the existing record is edited; NoMatch means the UID is new and a record
          ' is added. The UID column is used only for this lookup and is skipped when fields are
          ' copied below.
          .Seek("=", dt1.Rows(j).Item("UID"))
          If Not .NoMatch Then
            If EditRec(rs) = False Then Throw New Exception("Error-Edit " & .Name & "-" & errorMessage)
          Else
            If AddNewRec(rs) = False Then Throw New Exception("Error-AddNew " & .Name & "-" & errorMessage)
          End If
          For i = 0 To dt1.Columns.Count - 1
            w_fieldname = UCase(dt1.Columns(i).ColumnName)
            If w_fieldname <> "UID" Then
              If .Fields(w_fieldname).Type = DAO.DataTypeEnum.dbText Then  'string!
                ' Text fields: a Null or blank value stores Null. Otherwise the value is cut to
                ' the field's Size and then trimmed, so a 60-character value in a field of Size 50
                ' keeps its first 50 characters.
                If IsDBNull(dt1.Rows(j).Item(w_fieldname)) OrElse Trim(dt1.Rows(j).Item(w_fieldname)) = "" Then
                  .Fields(w_fieldname).Value = DBNull.Value
                Else
                  .Fields(w_fieldname).Value = Trim(Left(dt1.Rows(j).Item(w_fieldname), .Fields(w_fieldname).Size) & "")
                End If
              ElseIf .Fields(w_fieldname).Type = DAO.DataTypeEnum.dbDate Then
                ' Date fields are written only when the value parses as a date. Otherwise the
                ' stored value stays as it was.
                If IsDate(dt1.Rows(j).Item(w_fieldname)) Then .Fields(w_fieldname).Value = dt1.Rows(j).Item(w_fieldname)
              Else
                ' Other field types are written only when the value compares greater than an empty
                ' string, so an empty value leaves the stored value unchanged.
                If dt1.Rows(j).Item(w_fieldname) > "" Then .Fields(w_fieldname).Value = dt1.Rows(j).Item(w_fieldname)
              End If
            End If
          Next
          ' Each EditRec or AddNewRec must be closed by UpdateRec before the next Seek moves the
          ' record pointer.
          If UpdateRec(rs) = False Then Throw New Exception("Error-Update " & .Name & "-" & errorMessage)
        Next
        ' The commit is reached only after every row has been updated without an exception.
        ws.CommitTrans()
        .Close()
        db1.Close()
        UpdateVELVATIXData = "Success"
      Catch Exp As Exception
        If level = -1 Then ws.Rollback()
        db1.Close()
        UpdateVELVATIXData = "!" & Exp.Message
      End Try
    End With
  End Function
  ''' <summary>
  ''' Runs SQL as an action query against the database at path db. The result is "Success" or "!"
  ''' with the message, and Finally closes the database whether Execute succeeds or fails.
  ''' </summary>
  <WebMethod()> _
  Public Function UpdatePBSSQL(ByVal SQL As String, ByVal db As String) As String
    Dim ws As New DAO.DBEngine
    ' The open happens outside the Try, so a failure to open reaches the caller as an exception
    ' rather than as a "!" string.
    Dim db1 As DAO.Database = ws.OpenDatabase(db, False, False, ";pwd=" & dbPwd)
    Try
      db1.Execute(SQL)
      UpdatePBSSQL = "Success"
    Catch exp As Exception
      UpdatePBSSQL = "!" & exp.Message
    Finally
      db1.Close()
    End Try
  End Function
  ''' <summary>
  ''' Runs a query and returns its rows as a DataSet holding one DataTable. Failures are reported
  ''' through a DataSetName beginning with "!" instead of an exception.
  ''' </summary>
  <WebMethod()> _
  Public Function GetPBSSQL(ByVal SQL As String, ByVal db As String) As System.Data.DataSet
    Dim ds As New DataSet
    Dim ws As New DAO.DBEngine
    Dim dsname As String
    Dim count As Integer
    Try
      ' The third argument opens the database read-only.
      Dim db1 As DAO.Database = ws.OpenDatabase(db, False, True, ";pwd=" & dbPwd)
      Dim rs As DAO.Recordset
      rs = db1.OpenRecordset(SQL)
      ' A dynaset's RecordCount counts only the records visited so far. MoveLast makes it exact
      ' for the dataset name, and MoveFirst goes back to the start.
      If rs.RecordCount > 0 Then
        rs.MoveLast()
        rs.MoveFirst()
      End If
      ' The name carries the row count, so 42 rows give "dsVELVATIX42".
      dsname = "dsVELVATIX" & rs.RecordCount.ToString
      ds = New DataSet(dsname)
      Dim dt As New DataTable()
      Dim fld As DAO.Field
      Dim fldtype As Integer
      Dim fieldname As String
      For Each fld In rs.Fields
        Dim col As DataColumn
        fldtype = fld.Type
        fieldname = fld.Name
        col = New DataColumn(fieldname)
        ' Columns default to String. Date maps to DateTime; Long, Currency, Single and Double map
        ' to Double; Boolean maps to Boolean. Every other DAO type stays String.
        col.DataType = System.Type.GetType("System.String")
        If rs.Fields(fieldname).Type = DAO.DataTypeEnum.dbDate Then
          col.DataType = System.Type.GetType("System.DateTime")
        ElseIf rs.Fields(fieldname).Type = DAO.DataTypeEnum.dbLong Or rs.Fields(fieldname).Type = DAO.DataTypeEnum.dbCurrency Or rs.Fields(fieldname).Type = DAO.DataTypeEnum.dbSingle Or rs.Fields(fieldname).Type = DAO.DataTypeEnum.dbDouble Then
          col.DataType = System.Type.GetType("System.Double")
        ElseIf rs.Fields(fieldname).Type = DAO.DataTypeEnum.dbBoolean Then
          col.DataType = System.Type.GetType("System.Boolean")
        End If
        col.ColumnName = fieldname
        dt.Columns.Add(col)
      Next
      ds.Tables.Add(dt)
      Dim row As DataRow
      count = 0
      If rs.RecordCount > 0 Then
        rs.MoveFirst()
        While Not rs.EOF
          row = dt.NewRow()
          For Each fld In rs.Fields
            fieldname = fld.Name
            row(fieldname) = rs.Fields(fieldname).Value
          Next
          dt.Rows.Add(row)
          rs.MoveNext()
        End While
      Else
      End If
      rs.Close()
      db1.Close()
      Return ds
    Catch exp As Exception
      ' The message is cut to its first 100 characters. ds may be the empty set or a partly filled
      ' one, depending on where the failure happened.
      ds.DataSetName = "!" & Mid(exp.Message, 1, 100)
      Return ds
    End Try
  End Function
  ''' <summary>
  ''' Parses a delimited string into a DataTable whose columns are all strings. "~|" separates rows
  ''' and "~_" separates fields. Segment 0 is the header, and the piece before the first field
  ''' separator is dropped in the header and in every row. For example, "~_A~_B~|~_1~_2" gives
  ''' columns A and B and one row holding 1 and 2.
  ''' </summary>
  Function fnCreateDataTable(ByVal dx As String) As DataTable
    Dim i As Integer, j As Integer
    Dim COL() As String, row() As String
    Dim w_Separator As String = Chr(149)
    Dim w_Separator1 As String = Chr(151)
    Dim w_Separator2 As String = Chr(155)
    ' "~~" is replaced first so that "~~_" becomes a separator character followed by "_" rather
    ' than a field break. That separator is never split on, so it stays inside the value.
    dx = dx.Replace("~~", w_Separator)
    dx = dx.Replace("~_", w_Separator1)
    dx = dx.Replace("~|", w_Separator2)
    Dim tmp() As String = dx.Split(w_Separator2)
    COL = tmp(0).Split(w_Separator1)
    Dim dt As New DataTable("dt")
    For i = 1 To COL.Length - 1
        dt.Columns.Add(COL(i), Type.GetType("System.String"))
    Next
    For j = 1 To tmp.Length - 1
        row = tmp(j).Split(w_Separator1)
        Dim dr As DataRow = dt.NewRow
        For i = 1 To row.Length - 1
            dr(COL(i)) = Trim(row(i) & "")
        Next
        dt.Rows.Add(dr)
    Next
    Return dt
  End Function
  ''' <summary>
  ''' Replaces each single character equal to strFind with the first character of strReplace, in
  ''' place, using the Mid statement. A multi-character strFind never matches, because only one
  ''' character is compared at a time.
  ''' </summary>
  Function strReplaceAll(ByVal str As String, ByVal strFind As String, ByVal strReplace As String) As String
    Dim i As Integer
    For i = 1 To Len(str)
      If Mid(str, i, 1) = strFind Then
        Mid(str, i, 1) = strReplace
      End If
    Next
    Return str
  End Function
  ''' <summary>
  ''' Applies stocktake rows to table tbl. A row whose UID is 0 adds a record; any other UID must
  ''' already exist. Each row also upserts a ProdLcn record for the part, the consignment area and
  ''' Location, with both writes inside one transaction.
  ''' </summary>
  <WebMethod()> _
  Public Function UpdateLocationStocktake(ByVal xmlp As String, ByVal tbl As String, ByVal DBLocation As String, ByVal Location As String) As String
    Dim xx As String, x As Integer, l1 As Integer
    Dim i As Integer
    Dim DS As New DataSet
    Dim ws As New DAO.DBEngine
    Dim level As Integer = 0
    Dim fld As String
    ' The XML arrives with "{", "}" and "^" in place of "<", ">" and "&". These are restored
    ' before parsing.
    For x = 1 To Len(xmlp)
      If Mid(xmlp, x, 1) = "^" Then Mid(xmlp, x, 1) = "&" 'just in case I get caught again doing this ^^^^^^^^
      If Mid(xmlp, x, 1) = "{" Then Mid(xmlp, x, 1) = "<" 'just in case I get caught again doing this
      If Mid(xmlp, x, 1) = "}" Then Mid(xmlp, x, 1) = ">" 'just in case I get caught again doing this
      If Mid(xmlp, x, 1) = "^" Then Mid(xmlp, x, 1) = "&" 'just in case I get caught again doing this
    Next
    Dim stkDb As DAO.Database = Nothing
    Try
      ' "./sub/dir" becomes the application base directory plus "sub\dir". A path with no
      ' backslash has its dots turned into backslashes, and gets a leading backslash first if it
      ' has no dot, so "c.data" gives "c\data". An empty path becomes "c:\pbsvb".
      If Left(DBLocation, 2) = "./" Then
        DBLocation = System.AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
        DBLocation = DBLocation.Replace("/", "\")
      End If
      If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
        If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
        DBLocation = strReplaceAll(DBLocation, ".", "\")
      End If
      If DBLocation = "" Then DBLocation = "c:\pbsvb"
      stkDb = ws.OpenDatabase(DBLocation & "\VELVATIX.Mdb", False, False, ";pwd=" & dbPwd)
      With stkDb
        Dim Stk_rs As DAO.Recordset
        Dim Stktrans_RS As DAO.Recordset
        Dim Info_rs As DAO.Recordset
        Dim VELVATIXInfo_rs As DAO.Recordset
        Dim VELVATIXLcn_rs As DAO.Recordset
        Stk_rs = .OpenRecordset(tbl)
        Stk_rs.Index = "UID"
        Stktrans_RS = .OpenRecordset("Stktrans")
        Info_rs = .OpenRecordset("Info")
        VELVATIXInfo_rs = .OpenRecordset("VelvatixInfo")
        VELVATIXLcn_rs = .OpenRecordset("ProdLcn")
        VELVATIXLcn_rs.Index = "Part"
        Stktrans_RS.Index = "UID"
        ws.BeginTrans()
        level = -1
        Dim dsXml As New DataSet
        Dim dt As New DataTable
        Dim sreader As New StringReader(xmlp)
        Dim X1 As Integer
        ' The schema is inferred from the XML, and only the first resulting table is processed.
        dsXml.ReadXml(sreader, XmlReadMode.InferSchema)
        dt = dsXml.Tables(0)
        For X1 = 0 To dt.Rows.Count - 1
          ' Val turns a UID of "0", or any text that is not numeric, into 0, so such rows become
          ' new records.
          If Val(dt.Rows(X1)("UID")) = 0 Then
            If AddNewRec(Stk_rs) = False Then Throw New Exception("Error-AddNew " & Stk_rs.Name & "-" & errorMessage)
          Else
            ' get the existing by UID
            Stk_rs.Seek("=", dt.Rows(X1)("UID"))
            If Not Stk_rs.NoMatch Then
              If EditRec(Stk_rs) = False Then Throw New Exception("Error-Edit " & Stk_rs.Name & "-" & errorMessage)
            Else
              ' An unknown UID rolls back every row written so far and returns text that does not
              ' begin with "!".
              ws.Rollback()
              .Close()
              UpdateLocationStocktake = "Error - No Matching UID - " & dt.Rows(X1)("UID")
              Exit Function
            End If
          End If
          For i = 0 To dt.Columns.Count - 1
            ' These five columns are not copied. STUpdated is set from Info, InStkQty goes to
            ' ProdLcn, and Location is taken from the parameter.
            If UCase(dt.Columns(i).ColumnName) <> "UID" And UCase(dt.Columns(i).ColumnName) <> "PART" And UCase(dt.Columns(i).ColumnName) <> "STUPDATED" And UCase(dt.Columns(i).ColumnName) <> "INSTKQTY" And UCase(dt.Columns(i).ColumnName) <> "LOCATION" Then
              fld = dt.Columns(i).ColumnName
              If Not IsDBNull(dt.Rows(X1)(i)) Then
                ' DAO type codes below dbDate are the boolean and numeric kinds, which get Val.
                ' All other types get trimmed text, and an empty value is stored as a single
                ' space.
                If Stk_rs.Fields(fld).Type < DAO.DataTypeEnum.dbDate Then
                  Stk_rs.Fields(fld).Value = Val(dt.Rows(X1)(i))
                Else
                  If Trim(dt.Rows(X1)(i)) > "." Then
                    Stk_rs.Fields(fld).Value = Trim(dt.Rows(X1)(i))
                  Else
                    Stk_rs.Fields(fld).Value = " "
                  End If
                End If
              End If
            End If
          Next
          ' The stamp comes from VelvatixDate on the current Info record, not from the clock.
          Stk_rs.Fields("STUpdated").Value = Info_rs.Fields("VelvatixDate").Value
          Dim CsgnArea As String
          ' A consignment area applies only when CsgnYN is True and CsgnWH is not blank; otherwise
          ' the area key is an empty string.
          If Info_rs.Fields("CsgnYN").Value = True And Trim(Info_rs.Fields("CsgnWH").Value & "") > "" Then
            CsgnArea = Trim(Info_rs.Fields("CsgnWH").Value & "")
          Else
            CsgnArea = ""
          End If
          Dim Part As String
          Part = Stk_rs.Fields("Part").Value
          ' The Part index on ProdLcn is keyed by part, consignment area and location, in that
          ' order, matching the three Seek values.
          VELVATIXLcn_rs.Seek("=", Part, CsgnArea, Location)
          If Not VELVATIXLcn_rs.NoMatch Then 'EDIT THE RECORD!
            If EditRec(VELVATIXLcn_rs) = False Then Throw New Exception("Error-Edit " & VELVATIXLcn_rs.Name & "-" & errorMessage)
          Else
            If AddNewRec(VELVATIXLcn_rs) = False Then Throw New Exception("Error-AddNew " & VELVATIXLcn_rs.Name & "-" & errorMessage)
            VELVATIXLcn_rs.Fields("Part").Value = Part
            VELVATIXLcn_rs.Fields("CsgnArea").Value = CsgnArea
            VELVATIXLcn_rs.Fields("Location").Value = Location
          End If
          ' LastUpdated stores today's date as text in the dd/MMM/yyyy pattern.
          VELVATIXLcn_rs.Fields("LastUpdated").Value = Format(Now().Date, "dd/MMM/yyyy")
          VELVATIXLcn_rs.Fields("InStkQty").Value = dt.Rows(X1)("InStkQty")
          If UpdateRec(VELVATIXLcn_rs) = False Then Throw New Exception("Error-Update " & VELVATIXLcn_rs.Name & "-" & errorMessage)
          ' The stock record is saved after its location record. Both sit in the same transaction,
          ' so a failure in either undoes both.
          If UpdateRec(Stk_rs) = False Then Throw New Exception("Error-Update " & Stk_rs.Name & "-" & errorMessage)
        Next
        ws.CommitTrans()

        Stk_rs.Close()
        Stktrans_RS.Close()
        Info_rs.Close()
        VELVATIXInfo_rs.Close()
        .Close()
      End With
      Return "Success"
    Catch exp As Exception
      ' This path returns the bare exception message without a leading "!".
      If level = -1 Then ws.Rollback()
      If stkDb IsNot Nothing Then stkDb.Close()
      Return exp.Message
    End Try
  End Function
End Class
