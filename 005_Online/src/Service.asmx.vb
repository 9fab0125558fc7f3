Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Data
Imports System.Data.SqlClient
Imports System.Math
Imports System.Web.HttpContext
Imports System.Data.Odbc
Imports DAO
Imports System.Data.SqlServerCe

Partial Public Class CentralService
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Runs SrchSQL against VELVATIX.Mdb or PBO.Mdb in the resolved folder and copies up to
    ''' SearchRecords rows into a table named SrchTbl, adding a CoName column filled from the first
    ''' Info row. Any exception is instead reported as a ServerMessage table holding Success False,
    ''' the message, the SQL and zero records.
    ''' </summary>
    <WebMethod()> _
        Public Function GetVELVATIXData(ByVal SrchSQL As String, ByVal SrchTbl As String, ByVal DBLocation As String, ByVal PBO As Integer, ByVal SearchRecords As Integer) As DataSet
        'Search on passed SQL on view or table.  Column count must match data to be seen

        Dim ChkString As String
        Dim MstrDs As New DataSet
        Dim DT As DataTable
        ' The ServerMessage columns are prepared up front but only attached to the table inside
        ' the catch block.
        Dim MT As New DataTable("ServerMessage")
        Dim DC1 As New DataColumn("Success", GetType(System.Boolean))
        Dim DC2 As New DataColumn("Note", GetType(System.String))
        Dim DC3 As New DataColumn("SQL", GetType(System.String))
        Dim DC4 As New DataColumn("Records", GetType(System.Int32))

        Dim DB As DAO.DBEngine
        DB = New DAO.DBEngineClass
        Dim DBE As DAO.Database = Nothing
        Dim DBE2 As DAO.Database = Nothing
        Dim T1 As DAO.Recordset = Nothing
        Dim rs1 As DAO.Recordset = Nothing
        Try

            ' A location with no backslash is taken as a dotted path: each dot becomes a
            ' backslash, and a name with no dot gets a leading backslash. For example, "data.shop"
            ' becomes "data\shop" and "shop" becomes "\shop". The > "" test is true for any
            ' non-empty string.
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
                For inc As Integer = 1 To Len(DBLocation)
                    If Mid(DBLocation, inc, 1) = "." Then Mid(DBLocation, inc, 1) = "\"
                Next
            End If

            ' An empty location falls back to a fixed folder.
            If DBLocation = "" Then DBLocation = "c:\pbsvb"

            Dim CoName As String = ""
            ' The third argument opens both files read-only. Both are opened whichever one PBO
            ' selects, so a missing PBO.Mdb fails even when PBO is 0.
            DBE = DB.OpenDatabase(DBLocation & "\VELVATIX.Mdb", , True, "")
            DBE2 = DB.OpenDatabase(DBLocation & "\PBO.Mdb", , True, "")
            ' Only the first Info row is used. An empty Info table leaves CoName as "", and & ""
            ' turns a Null name into "".
            T1 = DBE.OpenRecordset("Select Name from Info")

            If T1.RecordCount > 0 Then
                T1.MoveFirst()
                CoName = T1.Fields("Name").Value & ""
            End If
            T1.Close()

            ' A PBO of zero queries VELVATIX.Mdb; any other value queries PBO.Mdb.
            If PBO = 0 Then
                rs1 = DBE.OpenRecordset(SrchSQL)
            Else
                rs1 = DBE2.OpenRecordset(SrchSQL)
            End If

            If rs1.RecordCount > 0 Then
                rs1.MoveLast(0)
                rs1.MoveFirst()
            End If

            Dim dsTabName As String = "dsVELVATIX" & rs1.RecordCount.ToString
            MstrDs = New DataSet(dsTabName)

            DT = New DataTable(SrchTbl)

            Dim Fld As DAO.Field
            Dim FieldType As Integer
            Dim FieldName As String
            Dim DC As DataColumn
            For Each Fld In rs1.Fields
                FieldType = Fld.Type
                FieldName = Fld.Name
                DC = New DataColumn(FieldName)
                DC.DataType = System.Type.GetType("System.String")
                ' dbDate maps to DateTime; dbLong, dbCurrency, dbSingle and dbDouble map to
                ' Double; dbBoolean maps to Boolean. Every other DAO type, including dbInteger and
                ' text, stays String.
                If rs1.Fields(FieldName).Type = DAO.DataTypeEnum.dbDate Then DC.DataType = System.Type.GetType("System.DateTime") Else If rs1.Fields(FieldName).Type = DAO.DataTypeEnum.dbLong Or rs1.Fields(FieldName).Type = DAO.DataTypeEnum.dbCurrency Or rs1.Fields(FieldName).Type = DAO.DataTypeEnum.dbSingle Or rs1.Fields(FieldName).Type = DAO.DataTypeEnum.dbDouble Then DC.DataType = System.Type.GetType("System.Double") Else If rs1.Fields(FieldName).Type = DAO.DataTypeEnum.dbBoolean Then DC.DataType = System.Type.GetType("System.Boolean")
                DC.ColumnName = FieldName
                DT.Columns.Add(DC)
            Next
            ' CoName is appended after the query's own columns. A query that already returns a
            ' CoName column makes this Add throw, which sends control to the catch block.
            DT.Columns.Add("CoName", System.Type.GetType("System.String"))

            MstrDs.Tables.Add(DT) ' Add the table to DataSet object

            Dim r As Integer = 0
            If rs1.RecordCount > 0 Then
                rs1.MoveFirst()
                While Not rs1.EOF
                    r = r + 1
                    ' r is incremented before the test, so exactly SearchRecords rows are copied.
                    ' A SearchRecords of zero or less yields a table with columns but no rows.
                    If r > SearchRecords Then Exit While
                    Dim DRow As DataRow
                    DRow = DT.NewRow()
                    For Each Fld In rs1.Fields
                        FieldName = Fld.Name
                        DRow(FieldName) = rs1.Fields(FieldName).Value
                    Next
                    DRow("CoName") = CoName
                    DT.Rows.Add(DRow)

                    rs1.MoveNext()
                End While
            Else
            End If

            rs1.Close()
            DBE.Close()
            DBE2.Close()
            Return MstrDs
        Catch ex As Exception
            Dim Note As String = ex.Message
            CloseQuietly(rs1)
            CloseQuietly(T1)
            CloseQuietly(DBE2)
            CloseQuietly(DBE)
            MT.Columns.AddRange(New DataColumn() {DC1, DC2, DC3, DC4})
            MT.Rows.Add(False, Note, SrchSQL, 0)
            MstrDs.Tables.Add(MT)
            Return MstrDs
        End Try
    End Function

    ''' <summary>
    ''' Parses dx as "|"-separated records of "_"-separated parts and skips the segment before the
    ''' first "|". Within a record, part 0 is skipped, 1 is the part code, 2 the in-stock quantity,
    ''' 3 the minimum and 4 the maximum. For parts found in Product, it updates or inserts the
    ''' ProdCsgn row keyed by part and StoreCode, all inside one transaction. It returns "Success",
    ''' or "!" plus the error message after a rollback.
    ''' </summary>
    <WebMethod()> _
    Public Function UpdateF11(ByVal dx As String, ByVal StoreCode As String, ByVal DBLocation As String) As String

        Dim DB As DAO.DBEngine
        DB = New DAO.DBEngineClass


        Dim Message As String
        Dim Trans As Integer = 0
        Dim DBE As DAO.Database = Nothing
        Dim T1 As DAO.Recordset = Nothing
        Dim T3 As DAO.Recordset = Nothing
        Dim T4 As DAO.Recordset = Nothing

        Try

            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
                For inc As Integer = 1 To Len(DBLocation)
                    If Mid(DBLocation, inc, 1) = "." Then Mid(DBLocation, inc, 1) = "\"
                Next
            End If

            If DBLocation = "" Then DBLocation = "c:\pbsvb"

            Dim R2 As Integer


            ' The third argument False opens the file writable, which the updates below need.
            DBE = DB.OpenDatabase(DBLocation & "\VELVATIX.Mdb", False, False, "")

            T1 = DBE.OpenRecordset("Info")

            T3 = DBE.OpenRecordset("Product")
            ' Seek on a table-type recordset needs an index. ProdCsgn's "Part" index is later
            ' sought with both a part and a store code.
            T3.Index = "Part"
            T4 = DBE.OpenRecordset("ProdCsgn")
            T4.Index = "Part"

            Dim UpdNo As String
            Dim UpdYr As String

            DB.BeginTrans()
            ' Trans is set only after BeginTrans, so the catch block rolls back only a transaction
            ' that actually started.
            Trans = -1

            T1.MoveFirst()

            Dim PDate As Object = Format(T1.Fields("Pbsdate").Value, "dd/MM/yyyy")

            Dim Bit() As String
            Dim Delim As String
            Dim Sdescrip As String
            Dim MinLvlQty As Double
            Dim MaxLvlQty As Double
            Dim InStkQty As Double
            Dim OldInStkQty As Double
            Dim OldMinLvlQty As Double
            Dim OldMaxLvlQty As Double


            Dim xx As Integer
            Dim iBarcode As Integer = 1
            Dim iInStk As Integer = 2
            Dim iLvlMin As Integer = 3
            Dim iLvlMax As Integer = 4
            Dim SubBit() As String
            Dim Ubound As Integer
            ' For example, "H|_P100_5_2_10" sends ["", "P100", "5", "2", "10"] into the loop body.
            ' A segment with fewer than two parts, such as an empty trailing one, ends the whole
            ' loop. A record with two to four parts fails at indexing and rolls back the batch.
            For inc As Integer = 1 To dx.Split("|").GetUpperBound(0)
                SubBit = dx.Split("|")(inc).Split("_")
                If SubBit.Length < 2 Then Exit For
                Sdescrip = SubBit(iBarcode)
                ' These assignments convert text implicitly to Double. Non-numeric text throws, so
                ' one bad quantity rolls back every record in dx.
                InStkQty = SubBit(iInStk)
                MinLvlQty = SubBit(iLvlMin)
                MaxLvlQty = SubBit(iLvlMax)

                xx = dx.Split("|").GetUpperBound(0)

                ' An empty or single-space code is skipped without error.
                If Sdescrip > " " Then
                    T3.Seek("=", Sdescrip)
                    ' A part code missing from Product is skipped silently, so no consignment row
                    ' is created for it.
                    If Not T3.NoMatch Then
                        T4.Seek("=", Sdescrip, StoreCode)
                        If Not T4.NoMatch Then
                            ' EditRec, AddNewRec and UpdateRec report failure by returning False.
                            ' Each False is turned into an exception so the transaction rolls
                            ' back.
                            If EditRec(T4) = False Then Throw New Exception("Locking Error-Edit" & T3.Name)
                            OldInStkQty = Val(T4.Fields("InStkQty").Value & "")
                            OldMinLvlQty = Val(T4.Fields("MinLvlQty").Value & "")
                            OldMaxLvlQty = Val(T4.Fields("MaxLvlQty").Value & "")
                            T4.Fields("InStkQty").Value = InStkQty
                            T4.Fields("MinLvlQty").Value = MinLvlQty
                            T4.Fields("MaxLvlQty").Value = MaxLvlQty

                        Else

                            If AddNewRec(T4) = False Then Throw New Exception("Locking Error-AddNew" & T3.Name)
                            T4.Fields("Part").Value = Sdescrip
                            T4.Fields("Area").Value = StoreCode
                            ' A new row compares against zeros, so inserting 0, 0, 0 does not
                            ' stamp Product while any nonzero quantity does.
                            OldInStkQty = 0
                            OldMinLvlQty = 0
                            OldMaxLvlQty = 0
                            T4.Fields("InStkQty").Value = InStkQty
                            T4.Fields("MinLvlQty").Value = MinLvlQty
                            T4.Fields("MaxLvlQty").Value = MaxLvlQty


                        End If
                        If UpdateRec(T4) = False Then Throw New Exception("Locking Error-Update" & T3.Name)
                        ' For example, old values 5/2/10 and new values 5/2/12 differ in the
                        ' maximum, so Product is stamped.
                        If Not Val(InStkQty) = OldInStkQty Or Not Val(MinLvlQty) = OldMinLvlQty Or Not Val(MaxLvlQty) = OldMaxLvlQty Then
                            If EditRec(T3) = False Then Throw New Exception("Locking Error-Edit" & T3.Name)
                            T3.Fields("LastModified").Value = T1.Fields("VelvatixDate").Value

                            If UpdateRec(T3) = False Then Throw New Exception("Locking Error-Update" & T3.Name)
                        End If
                    End If
                End If

            Next


            ' The commit happens only after every record has been processed, so the batch is
            ' applied all together or not at all.
            DB.CommitTrans(0)
            T1.Close()
            T3.Close()
            T4.Close()
            DBE.Close()

            Message = "Success"
            Return Message

        Catch ex As Exception
            If Trans = -1 Then DB.Rollback()
            CloseQuietly(T1)
            CloseQuietly(T3)
            CloseQuietly(T4)
            CloseQuietly(DBE)
            Message = "!" & ex.Message
            Return Message

        End Try

    End Function

    ''' <summary>
    ''' Returns query results as one string: rows joined by "|" and fields joined by "_". Row 0 is a
    ''' header of column names. When GetRecordCount is set, the header's first name is replaced by a
    ''' total from a derived Count query. Zero rows returns "", and an error returns "!" plus the
    ''' message.
    ''' </summary>
    <WebMethod()> _
    Public Function GetF11(ByVal SrchSQL As String, ByVal DBLocation As String, ByVal GetRecordCount As Boolean) As String


        Dim DB As DAO.DBEngine
        DB = New DAO.DBEngineClass

        Dim Message As String
        Message = ""
        Dim DBE As DAO.Database = Nothing
        Dim rs1 As DAO.Recordset = Nothing

        Try

            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
                For inc As Integer = 1 To Len(DBLocation)
                    If Mid(DBLocation, inc, 1) = "." Then Mid(DBLocation, inc, 1) = "\"
                Next
            End If

            If DBLocation = "" Then DBLocation = "c:\pbsvb"
            DBE = DB.OpenDatabase(DBLocation & "\VELVATIX.Mdb", , True, "")

            Dim RecCount As Long = 0
            If GetRecordCount = True Then

                ' The count query keeps the text from "from " up to just before "order by". For
                ' example, "Select A from T where X=1 order by A" becomes "Select Count (*) from T
                ' where X=1". With no "from ", FromPos is 0 and Mid throws, which is reported as
                ' "!" plus the message.
                Dim FromPos As Integer = InStr(LCase(SrchSQL), "from ")
                Dim WherePos As Integer = InStr(LCase(SrchSQL), "order by")
                Dim NewSrchSQL As String
                If WherePos > 0 Then NewSrchSQL = "Select Count (*) " & Mid(SrchSQL, FromPos, WherePos - FromPos - 1) Else NewSrchSQL = "Select Count (*) " & Mid(SrchSQL, FromPos)

                rs1 = DBE.OpenRecordset(NewSrchSQL)
                If rs1.RecordCount > 0 Then RecCount = Val(rs1.Fields(0).Value) Else 'Error NO RECORDS
                rs1.Close()
            Else
                RecCount = 0
            End If

            rs1 = DBE.OpenRecordset(SrchSQL)
            If rs1.RecordCount > 0 Then
                rs1.MoveFirst()
                rs1.MoveLast(0)
            End If

            Dim FCount As Integer = rs1.Fields.Count
            Dim RCount As Integer = rs1.RecordCount
            Dim A, B As String
            ' An upper bound of FCount gives FCount + 1 slots. The last slot stays Nothing, so
            ' each joined row ends with an extra "_" (fields A and B give "A_B_").
            Dim DataString(FCount) As String

            Dim sCols(FCount) As String

            ' Slot 0 holds the header and slots 1 to RCount hold the data rows.
            Dim AllData(RCount) As String

            'Fields
            Dim Fld As DAO.Field


            Dim ix As Integer = 0
            For Each Fld In rs1.Fields
                DataString(ix) = Fld.Name
                sCols(ix) = Fld.Name
                ix = ix + 1
            Next

            ' The client reads the total from position 0 of the header; the first column's name is
            ' lost in that case.
            If GetRecordCount = True Then DataString(0) = Trim(Str(RecCount))
            AllData(0) = String.Join("_", DataString)


            Dim dx As Integer = 0
            If rs1.RecordCount > 0 Then
                rs1.MoveFirst()
                While Not rs1.EOF
                    dx = dx + 1
                    For xf = 0 To FCount - 1
                        ' A Null value becomes "" and is trimmed. Unlike receivedx, a "_" or "|"
                        ' inside a value is left in place.
                        DataString(xf) = Trim(rs1.Fields(sCols(xf)).Value & "")
                    Next
                    AllData(dx) = String.Join("_", DataString)
                    rs1.MoveNext()
                End While
                ' Message is set only when rows exist, so an empty result returns "" even though
                ' the header and count were built.
                Message = String.Join("|", AllData)

            Else
                'No Rows
            End If
            rs1.Close()
            DBE.Close()

            GetF11 = Message
        Catch ex As Exception

            CloseQuietly(rs1)
            CloseQuietly(DBE)
            Message = "!" & ex.Message
            GetF11 = Message

        End Try

    End Function

    ''' <summary>
    ''' Builds the same "|" and "_" delimited string as GetF11, including the Count-derived total in
    ''' the header. It also rewrites each data value so it cannot contain either separator.
    ''' </summary>
    <WebMethod()> _
    Public Function receivedx(ByVal SrchSQL As String, ByVal DBLocation As String, ByVal GetRecordCount As Boolean) As String

        Dim DB As DAO.DBEngine
        DB = New DAO.DBEngineClass

        Dim Message As String
        Message = ""
        Dim DBE As DAO.Database = Nothing
        Dim rs1 As DAO.Recordset = Nothing

        Try

            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
                For inc As Integer = 1 To Len(DBLocation)
                    If Mid(DBLocation, inc, 1) = "." Then Mid(DBLocation, inc, 1) = "\"
                Next
            End If

            If DBLocation = "" Then DBLocation = "c:\pbsvb"
            DBE = DB.OpenDatabase(DBLocation & "\VELVATIX.Mdb", , True, "")

            Dim RecCount As Long = 0
            If GetRecordCount = True Then

                Dim FromPos As Integer = InStr(LCase(SrchSQL), "from ")
                Dim WherePos As Integer = InStr(LCase(SrchSQL), "order by")
                Dim NewSrchSQL As String
                If WherePos > 0 Then NewSrchSQL = "Select Count (*) " & Mid(SrchSQL, FromPos, WherePos - FromPos - 1) Else NewSrchSQL = "Select Count (*) " & Mid(SrchSQL, FromPos)

                rs1 = DBE.OpenRecordset(NewSrchSQL)
                If rs1.RecordCount > 0 Then RecCount = Val(rs1.Fields(0).Value) Else 'Error NO RECORDS
                rs1.Close()
            Else
                RecCount = 0
            End If

            rs1 = DBE.OpenRecordset(SrchSQL)
            If rs1.RecordCount > 0 Then
                rs1.MoveFirst()
                rs1.MoveLast(0)
            End If

            Dim FCount As Integer = rs1.Fields.Count
            Dim RCount As Integer = rs1.RecordCount
            Dim A, B As String
            Dim DataString(FCount) As String

            Dim sCols(FCount) As String

            Dim AllData(RCount) As String

            'Fields
            Dim Fld As DAO.Field


            Dim ix As Integer = 0
            For Each Fld In rs1.Fields
                DataString(ix) = Fld.Name
                sCols(ix) = Fld.Name
                ix = ix + 1
            Next

            If GetRecordCount = True Then DataString(0) = Trim(Str(RecCount))
            AllData(0) = String.Join("_", DataString)


            Dim dx As Integer = 0
            If rs1.RecordCount > 0 Then
                rs1.MoveFirst()
                While Not rs1.EOF
                    dx = dx + 1

                    For xf = 0 To FCount - 1
                        DataString(xf) = Trim(rs1.Fields(sCols(xf)).Value & "")
                        ' The character loop runs only when a value holds "_", "|" or Chr(0). Each
                        ' "_" becomes "-", each "|" becomes ":" and each Chr(0) becomes a space,
                        ' so "A_B|C" is sent as "A-B:C".
                        If InStr(DataString(xf), "_") > 0 Or InStr(DataString(xf), Chr(0)) > 0 Or InStr(DataString(xf), "|") > 0 Then
                            For Inc As Integer = 1 To Len(DataString(xf))
                                If Mid(DataString(xf), Inc, 1) = "_" Then Mid(DataString(xf), Inc, 1) = "-"
                                If Mid(DataString(xf), Inc, 1) = "|" Then Mid(DataString(xf), Inc, 1) = ":"
                                If Mid(DataString(xf), Inc, 1) = Chr(0) Then Mid(DataString(xf), Inc, 1) = " "
                            Next
                        End If
                    Next
                    AllData(dx) = String.Join("_", DataString)
                    rs1.MoveNext()
                End While
                ' As in GetF11, a query with no rows returns an empty string, not the header.
                Message = String.Join("|", AllData)

            Else
                'No Rows
            End If
            rs1.Close()
            DBE.Close()

            receivedx = Message

        Catch ex As Exception

            CloseQuietly(rs1)
            CloseQuietly(DBE)
            Message = "!" & ex.Message
            receivedx = Message

        End Try

    End Function

End Class
