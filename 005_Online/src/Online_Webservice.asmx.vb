Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.IO
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Data.SqlClient
Imports Infragistics.WebUI.UltraWebGrid
Imports System.Web.UI.WebControls
Imports DAO
Imports System.Data.SqlTypes
Partial Public Class Online
    Inherits System.Web.Services.WebService

#Region "DataX Code"

    ''' <summary>
    ''' Normalises the folder, lists the .mdb catalogs in it and returns them as one delimited
    ''' string. A folder starting with "./" is taken relative to the application base directory, so
    ''' "./data/cat" becomes the base directory plus "data\cat".
    ''' </summary>
    <WebMethod()> _
    Public Function GetCatalogListDX(ByVal DBLocation As String) As String
        Try

            If Left(DBLocation, 2) = "./" Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory + Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If

            ' An empty folder means the application base directory itself.
            If DBLocation = "" Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory
            End If

            ' A bare name with no backslash is read as a dotted path. "sales" becomes "\sales" and
            ' "a.b" becomes "a\b".
            If InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then
                    DBLocation = "\" & DBLocation
                End If
                DBLocation = DBLocation.Replace(".", "\")
            End If

            ' Later code relies on a trailing backslash so that file names can be appended
            ' directly.
            If Right(DBLocation, 1) <> "\" Then
                DBLocation = DBLocation & "\"
            End If


            Dim sRetVal As String = ""
            Dim di As IO.DirectoryInfo
            Dim aryFi As IO.FileInfo()
            Dim dbLoc As Integer

            di = New IO.DirectoryInfo(DBLocation)
            aryFi = di.GetFiles("*.mdb")
            Dim counter As Integer
            counter = 0
            Dim bits As String = ""
            Dim fi As IO.FileInfo
            Dim dbpos As Integer
            Dim dbName As String
            ' The header record is always present, so the "~|" separator check below is always
            ' true. Example: Parts.mdb of 2048 bytes gives "1~_Catalog~_Lines~|1~_Parts~_2048".
            sRetVal = "1~_Catalog~_Lines"
            For Each fi In aryFi
                dbName = fi.Name
                ' icat.mdb is skipped whatever its case, and it does not advance the counter, so
                ' numbering stays consecutive.
                If LCase(dbName) <> "icat.mdb" Then
                    dbpos = InStr(dbName, ".")
                    If sRetVal > "" Then sRetVal = sRetVal & "~|"
                    dbName = dbName.Replace(Chr(0), " ")
                    counter = counter + 1
                    ' Only the part before the first dot is kept as the catalog name. The size is
                    ' the file length in bytes.
                    sRetVal = sRetVal & Trim(Str(counter)) & "~_" & Mid(dbName, 1, dbpos - 1) & "~_" & fi.Length
                End If
            Next

            Return sRetVal
        Catch ex As Exception
            ' Callers tell failure from data by the leading "!".
            Return "!" & ex.Message
        End Try
    End Function

    <WebMethod()> _
    Public Function GetFieldsDX(ByVal SrchSQL As String, ByVal DBLocation As String, ByVal db As String) As String
        Try
            Dim engine As New DAO.DBEngine
            Dim sRetVal As String = ""

            ' Unlike the other methods, "." means the base directory and an empty folder falls
            ' back to a fixed default folder.
            If DBLocation = "." Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory
            End If

            If Left(DBLocation, 2) = "./" Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory + Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If

            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then
                    DBLocation = "\" & DBLocation
                End If
                For i = 1 To Len(DBLocation)
                    If Mid(DBLocation, i, 1) = "." Then
                        Mid(DBLocation, i, 1) = "\"
                    End If
                Next i
            End If
            If DBLocation = "" Then
                DBLocation = "c:\alvara"
            End If
            If Right(DBLocation, 1) <> "\" Then
                DBLocation = DBLocation & "\"
            End If


            ' "^" and "`" stand in for "&" and "<" in the incoming SQL. They are turned back
            ' before use.
            For i = 1 To Len(SrchSQL)
                If Mid(SrchSQL, i, 1) = "^" Then
                    Mid(SrchSQL, i, 1) = "&"
                End If
                If Mid(SrchSQL, i, 1) = "`" Then
                    Mid(SrchSQL, i, 1) = "<"
                End If
            Next i
            ' Opened through DAO as non-exclusive and read-only, with the shared dbPwd password.
            ' The inner Finally closes it on every path, including the Return.
            Dim oDb As DAO.Database = engine.OpenDatabase(DBLocation & db, False, True, ";pwd=" & dbPwd)
            Try
            Dim iStart As Integer
            Dim iOrdBy As Integer
            ' The count query reuses the FROM clause up to, but not including, the character
            ' before "order by". In "select a from t order by a", iStart is 10 and iOrdBy is 17,
            ' which gives "Select Count (*) from t". Without "from ", iStart is 0, Mid raises, and
            ' the caller gets "!" plus the message.
            iStart = InStr(LCase(SrchSQL), "from ")
            iOrdBy = InStr(LCase(SrchSQL), "order by")
            Dim rec, cnt As Integer
            Dim sSelStmt As String
            If iOrdBy > 0 Then
                sSelStmt = "Select Count (*) " & Mid(SrchSQL, iStart, iOrdBy - iStart - 1)
            Else
                sSelStmt = "Select Count (*) " & Mid(SrchSQL, iStart)
            End If
            Dim oRec As Recordset = oDb.OpenRecordset(sSelStmt)
            ' Held as a String that starts at "0"; Str converts it back to a number and Trim drops
            ' the leading space Str adds.
            Dim sRecCount As String = 0
            If oRec.RecordCount > 0 Then
                sRecCount = oRec.Fields(0).Value
            End If
            oRec.Close()
            oRec = oDb.OpenRecordset(SrchSQL)
            ' DAO only knows the full RecordCount after moving to the last record. The move is
            ' guarded because an empty recordset cannot move.
            If oRec.RecordCount > 0 Then
                oRec.MoveFirst()
                oRec.MoveLast()
            End If

            Dim iCols, iRecCnt As Integer

            iCols = oRec.Fields.Count
            iRecCnt = oRec.RecordCount

            ' Each array has iCols + 1 slots. Slot 0 holds the row count and slots 1..iCols hold
            ' one value per field in field order.
            Dim svColVals(iCols) As String
            Dim svSizeVals(iCols) As String
            Dim svTypeVals(iCols) As String
            ' Four slots, but only three are filled. The empty fourth makes the result end with
            ' "~|". Example for two fields and five rows:
            ' "5~_Name~_Qty~|5~_type~_type~|5~_size~_size~|".
            Dim keyVals(3) As String

            cnt = 0
            svColVals(cnt) = Trim(Str(sRecCount))

            For Each fld As Field In oRec.Fields
                cnt = cnt + 1
                svColVals(cnt) = fld.Name
            Next
            keyVals(0) = String.Join("~_", svColVals)

            cnt = 0
            svTypeVals(cnt) = Trim(Str(sRecCount))
            For Each fld As Field In oRec.Fields
                cnt = cnt + 1
                svTypeVals(cnt) = Trim(fld.Type)
            Next
            cnt = 0
            svSizeVals(cnt) = Trim(Str(sRecCount))
            keyVals(1) = String.Join("~_", svTypeVals)
            For Each fld As Field In oRec.Fields
                cnt = cnt + 1
                svSizeVals(cnt) = Trim(fld.Size)
            Next
            keyVals(2) = String.Join("~_", svSizeVals)
            sRetVal = String.Join("~|", keyVals)
            oRec.Close()

            Return sRetVal
            Finally
                oDb.Close()
            End Try
        Catch ex As Exception
            Return "!" & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Runs SrchSQL through the Jet 4.0 OLE DB provider and returns the rows as a table named
    ''' SrchTbl. Unlike GetFieldsDX, the SQL is used without undoing "^" or "`".
    ''' </summary>
    <WebMethod()> _
    Public Function GetCDS(ByVal SrchSQL As String, ByVal SrchTbl As String, ByVal DBLocation As String, ByVal db As String) As DataSet
        Dim ds As New DataSet
        Try

            Dim OleDbComm As New OleDb.OleDbCommand



            If DBLocation = "" Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory
            End If

            If Left(DBLocation, 2) = "./" Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory + Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If

            If InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then
                    DBLocation = "\" & DBLocation
                End If
                For i = 1 To Len(DBLocation)
                    If Mid(DBLocation, i, 1) = "." Then
                        Mid(DBLocation, i, 1) = "\"
                    End If
                Next i
            End If

            If Right(DBLocation, 1) <> "\" Then
                DBLocation = DBLocation & "\"
            End If

            Dim csb As New System.Data.Common.DbConnectionStringBuilder()
            csb("Provider") = "Microsoft.JET.OLEDB.4.0"
            csb("Data Source") = DBLocation & db
            csb("Jet OLEDB:Database Password") = dbPwd
            ' Share Deny Write keeps other writers out of the file while this read has it open.
            csb("Mode") = "Share Deny Write"
            Dim constr As String = csb.ConnectionString


            Dim cmd As String = SrchSQL
            Dim conn As New OleDb.OleDbConnection(constr)

            Dim myDataAdapter As New OleDb.OleDbDataAdapter(cmd, conn)
            ' Fill opens and closes the connection itself when it is passed closed.
            myDataAdapter.Fill(ds, SrchTbl)
            conn.Close()
        Catch ex As Exception
            ' Errors are reported in-band: the returned DataSet is empty and its name carries the
            ' first 50 characters of the message.
            ds.DataSetName = Mid(ex.Message, 1, 50)
        End Try
        Return ds
    End Function

    ''' <summary>
    ''' Executes one non-query statement and returns "Success" or "!" plus the error message. A "./"
    ''' prefix is resolved before the empty check, the reverse of GetCDS.
    ''' </summary>
    <WebMethod()> _
    Public Function UpdateCDX(ByVal UpdateSQL As String, ByVal DBLocation As String, ByVal db As String) As String
        Try
            Dim OleDbComm As New OleDb.OleDbCommand
            If Left(DBLocation, 2) = "./" Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory + Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If

            If DBLocation = "" Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory
            End If
            If InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then
                    DBLocation = "\" & DBLocation
                End If
                For i = 1 To Len(DBLocation)
                    If Mid(DBLocation, i, 1) = "." Then
                        Mid(DBLocation, i, 1) = "\"
                    End If
                Next i
            End If
            ' The database file name gets the same "^" to "&" decoding as the SQL, so file names
            ' containing "&" can be passed.
            For i = 1 To Len(db)
                If Mid(db, i, 1) = "^" Then
                    Mid(db, i, 1) = "&"
                End If
            Next i
            For i = 1 To Len(UpdateSQL)
                If Mid(UpdateSQL, i, 1) = "^" Then
                    Mid(UpdateSQL, i, 1) = "&"
                End If
                If Mid(UpdateSQL, i, 1) = "`" Then
                    Mid(UpdateSQL, i, 1) = "<"
                End If
            Next i
            If Right(DBLocation, 1) <> "\" Then
                DBLocation = DBLocation & "\"
            End If

            Dim csb As New System.Data.Common.DbConnectionStringBuilder()
            csb("Provider") = "Microsoft.JET.OLEDB.4.0"
            csb("Data Source") = DBLocation & db
            csb("Jet OLEDB:Database Password") = dbPwd
            Dim constr As String = csb.ConnectionString
            Dim conn As New OleDb.OleDbConnection(constr)
            Dim sqlcmd As New OleDb.OleDbCommand(UpdateSQL, conn)
            conn.Open()

            ' The connection was opened explicitly, so it is closed in Finally even when the
            ' statement fails.
            Try
            sqlcmd.ExecuteNonQuery()
            Finally
                conn.Close()
            End Try
            Return "Success"
        Catch ex As Exception
            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Like GetCDS, but it can also run CountSQL first and write the total into the first data row.
    ''' </summary>
    <WebMethod()> _
    Public Function GetCData(ByVal SrchSQL As String, ByVal CountSQL As String, ByVal SrchTbl As String, ByVal db As String, ByVal DBLocation As String) As DataSet
        Dim RecCount As Integer
        Dim ds As New DataSet
        Try

            Dim OleDbComm As New OleDb.OleDbCommand

            If DBLocation = "" Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory
            End If

            If Left(DBLocation, 2) = "./" Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory + Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If

            If InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then
                    DBLocation = "\" & DBLocation
                End If
                For i = 1 To Len(DBLocation)
                    If Mid(DBLocation, i, 1) = "." Then
                        Mid(DBLocation, i, 1) = "\"
                    End If
                Next i
            End If
            If Right(DBLocation, 1) <> "\" Then
                DBLocation = DBLocation & "\"
            End If

            Dim csb As New System.Data.Common.DbConnectionStringBuilder()
            csb("Provider") = "Microsoft.JET.OLEDB.4.0"
            csb("Data Source") = DBLocation & db
            csb("Jet OLEDB:Database Password") = dbPwd
            csb("Mode") = "Share Deny Write"
            Dim constr As String = csb.ConnectionString

            Dim conn As New OleDb.OleDbConnection(constr)

            ' Only the first cell of the first row of the count query is used. An empty count
            ' result raises and ends in the error path.
            If CountSQL > "" Then
                Dim ds2 As New DataSet
                Dim myDataAdapter2 As New OleDb.OleDbDataAdapter(CountSQL, conn)
                myDataAdapter2.Fill(ds2, SrchTbl)
                RecCount = ds2.Tables(0).Rows(0).Item(0)
                conn.Close()
            End If

            Dim cmd As String = SrchSQL
            Dim myDataAdapter As New OleDb.OleDbDataAdapter(cmd, conn)
            myDataAdapter.Fill(ds, SrchTbl)
            conn.Close()
            ' Null values in string-typed columns become a single space, so later code can read
            ' them as text. Nulls in other column types are left as they are.
            For c = 0 To ds.Tables(0).Columns.Count - 1
                For i = 0 To ds.Tables(0).Rows.Count - 1
                    If IsDBNull(ds.Tables(0).Rows(i).Item(c)) AndAlso ds.Tables(0).Columns(c).DataType Is GetType(String) Then ds.Tables(0).Rows(i).Item(c) = " "
                Next i
            Next c
            ' The total is written as Str(RecCount), so 12 becomes " 12". SrchSQL must return a
            ' "Make" column and at least one row; otherwise this raises and the DataSet comes back
            ' with the error text as its name.
            If RecCount > 0 Then
                ds.Tables(0).Rows(0).Item("Make") = Str(RecCount)
            End If
            conn.Close()
        Catch ex As Exception
            ds.DataSetName = Mid(ex.Message, 1, 50)
            Return ds
        End Try

        Return ds
    End Function

#End Region


End Class
