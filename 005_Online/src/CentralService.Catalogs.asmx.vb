Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Data
Imports System.Data.OleDb

Imports VB = Microsoft.VisualBasic
Imports Microsoft.Win32
Imports System.Math
Partial Public Class CentralService
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Runs the caller's SQL against a Jet database and returns the result as a table named
    ''' SrchTbl. On any error it returns an empty DataSet whose DataSetName holds the first 50
    ''' characters of the message, so callers must inspect that name. db must include the file
    ''' extension.
    ''' </summary>
    <WebMethod()>
    Public Function GetCDS(ByVal SrchSQL As String, ByVal SrchTbl As String, ByVal DBLocation As String, ByVal db As String) As System.Data.DataSet
        Dim ds As New DataSet
        Try
            Dim MyCommand As New OleDbCommand
            Dim i As Integer
            Dim MyConnection As OleDbConnection
            Dim MyConnectString As String
            ' An empty location means the application's base folder. That path already contains
            ' backslashes, so the dotted conversion below skips it.
            If DBLocation = "" Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory
            End If
            If InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then
                    DBLocation = "\" + DBLocation
                End If
                For i = 1 To Len(DBLocation)
                    If Mid(DBLocation, i, 1) = "." Then
                        Mid(DBLocation, i, 1) = "\"
                    End If
                Next
            End If
            ' A trailing backslash is needed so that DBLocation + db forms a full file path.
            If Right(DBLocation, 1) <> "\" Then
                DBLocation = DBLocation + "\"
            End If
            ' The builder quotes values that contain characters such as ";" or "=", so a folder
            ' name cannot split the connection string.
            Dim csb As New System.Data.Common.DbConnectionStringBuilder()
            csb("Provider") = "Microsoft.JET.OLEDB.4.0"
            csb("Data Source") = DBLocation + db
            MyConnectString = csb.ConnectionString
            MyConnection = New OleDbConnection(MyConnectString)
            Dim Selcmd As String
            Selcmd = SrchSQL
            Dim SelAdapter As New OleDbDataAdapter(Selcmd, MyConnection)
            ' Fill opens and closes the connection itself, which is why there is no explicit Open
            ' here.
            SelAdapter.Fill(ds, SrchTbl)
            Return ds
        Catch ex As Exception
            ds.DataSetName = Mid(ex.Message, 1, 50)
            Return ds
        End Try
    End Function

    ''' <summary>
    ''' Executes one non-query statement against the Jet file and returns "Success" or "!" plus the
    ''' message. The affected-row count is discarded, so a statement that changes nothing still
    ''' reports "Success".
    ''' </summary>
    <WebMethod()>
    Public Function UpdateCDX(ByVal UpdateSQL As String, ByVal DBLocation As String, ByVal db As String) As String
        Dim a, b As Integer
        Try
            Dim MyCommand As New OleDbCommand
            Dim MyConnection As OleDbConnection
            Dim MyConnectString As String
            ' A "./" prefix is relative to the application base folder, with forward slashes
            ' converted: "./data/cat" becomes the base folder plus "data\cat". The result contains
            ' backslashes, so the dotted conversion is skipped.
            If Left(DBLocation, 2) = "./" Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory + Mid(DBLocation, 3, Len(DBLocation) - 2)
                For a = 1 To Len(DBLocation)
                    If Mid(DBLocation, a, 1) = "/" Then
                        Mid(DBLocation, a, 1) = "\"
                    End If
                Next
            End If
            If DBLocation = "" Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory
            End If
            If InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then
                    DBLocation = "\" + DBLocation
                End If
                For a = 1 To Len(DBLocation)
                    If Mid(DBLocation, a, 1) = "." Then
                        Mid(DBLocation, a, 1) = "\"
                    End If
                Next
            End If
            ' Undoes the transport substitutions: "^" becomes "&" in the file name, and "^"
            ' becomes "&" and "`" becomes "<" in the SQL. For example, "Price `10" becomes "Price
            ' <10".
            For b = 1 To Len(db)
                If Mid(db, b, 1) = "^" Then
                    Mid(db, b, 1) = "&"
                End If
            Next
            For b = 1 To Len(UpdateSQL)
                If Mid(UpdateSQL, b, 1) = "^" Then
                    Mid(UpdateSQL, b, 1) = "&"
                End If
                If Mid(UpdateSQL, b, 1) = "`" Then
                    Mid(UpdateSQL, b, 1) = "<"
                End If
            Next
            If Right(DBLocation, 1) <> "\" Then
                DBLocation = DBLocation + "\"
            End If
            Dim csb As New System.Data.Common.DbConnectionStringBuilder()
            csb("Provider") = "Microsoft.JET.OLEDB.4.0"
            csb("Data Source") = DBLocation + db
            MyConnectString = csb.ConnectionString
            MyConnection = New OleDbConnection(MyConnectString)
            ' Finally closes the connection even when the statement fails, and the exception still
            ' reaches the outer Catch.
            MyConnection.Open()
            Try
                Dim cmd2 As OleDbCommand
                cmd2 = New OleDbCommand(UpdateSQL, MyConnection)
                cmd2.ExecuteNonQuery()
            Finally
                MyConnection.Close()
            End Try
            Return "Success"
        Catch ex As Exception
            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Like GetCDS, except that db is given without an extension (".mdb" is appended) and db comes
    ''' before DBLocation. String nulls are replaced with a space, and an optional total count is
    ''' written into the result.
    ''' </summary>
    <WebMethod()>
    Public Function GetCData(ByVal SrchSQL As String, ByVal CountSQL As String, ByVal SrchTbl As String, ByVal db As String, ByVal DBLocation As String) As System.Data.DataSet
        Dim RecCount As Integer
        Dim ds As New DataSet
        Try
            Dim MyCommand As New OleDbCommand
            Dim i, rows, cols As Integer
            Dim MyConnection As OleDbConnection
            Dim MyConnectString As String
            If DBLocation = "" Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory
            End If
            If InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then
                    DBLocation = "\" + DBLocation
                End If
                For i = 1 To Len(DBLocation)
                    If Mid(DBLocation, i, 1) = "." Then
                        Mid(DBLocation, i, 1) = "\"
                    End If
                Next
            End If
            If Right(DBLocation, 1) <> "\" Then
                DBLocation = DBLocation + "\"
            End If
            Dim csb As New System.Data.Common.DbConnectionStringBuilder()
            csb("Provider") = "Microsoft.JET.OLEDB.4.0"
            csb("Data Source") = DBLocation + db + ".mdb"
            MyConnectString = csb.ConnectionString
            MyConnection = New OleDbConnection(MyConnectString)
            ' CountSQL must return a number in the first column of its first row. An empty count
            ' result throws and produces the error DataSet.
            If CountSQL > "" Then
                Dim CountDS As New DataSet
                Dim CountAdapter As New OleDbDataAdapter(CountSQL, MyConnection)
                CountAdapter.Fill(CountDS, SrchTbl)
                RecCount = CInt(CountDS.Tables(0).Rows(0).Item(0))
            End If
            Dim Selcmd As String
            Selcmd = SrchSQL
            Dim SelAdapter As New OleDbDataAdapter(Selcmd, MyConnection)
            SelAdapter.Fill(ds, SrchTbl)
            ' Only string columns are changed, so every string cell holds text. Nulls in numeric
            ' or date columns are kept.
            For cols = 0 To ds.Tables(0).Columns.Count - 1
                For rows = 0 To ds.Tables(0).Rows.Count - 1
                    If IsDBNull(ds.Tables(0).Rows(rows)(cols)) = True AndAlso ds.Tables(0).Columns(cols).DataType Is GetType(String) Then
                        ds.Tables(0).Rows(rows)(cols) = " "
                    End If
                Next
            Next
            ' This needs a Make column and at least one row. Str puts a leading space before
            ' positive numbers, so 42 is stored as " 42". A count of 0, or no CountSQL, leaves
            ' Make untouched.
            If RecCount > 0 Then
                ds.Tables(0).Rows(0)("Make") = Str(RecCount)
            End If
            Return ds
        Catch ex As Exception
            ds.DataSetName = Mid(ex.Message, 1, 50)
            Return ds
        End Try
    End Function

    <WebMethod()>
    Public Function GetCatalogs(ByVal SrchSQL As String, ByVal CountSQL As String, ByVal DBLocation As String, ByVal db As String, ByVal Make As String, ByVal Model As String) As String
        Dim ds As New DataSet
        Dim RecCount As Integer
        Dim a, b As Integer
        Dim i, rows, cols As Integer
        Try
            Dim MyCommand As New OleDbCommand
            Dim MyConnection As OleDbConnection
            Dim MyConnectString As String
            RecCount = 0
            If Left(DBLocation, 2) = "./" Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory + Mid(DBLocation, 3, Len(DBLocation) - 2)
                For a = 1 To Len(DBLocation)
                    If Mid(DBLocation, a, 1) = "/" Then
                        Mid(DBLocation, a, 1) = "\"
                    End If
                Next
            End If
            If DBLocation = "" Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory
            End If
            If InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then
                    DBLocation = "\" + DBLocation
                End If
                For a = 1 To Len(DBLocation)
                    If Mid(DBLocation, a, 1) = "." Then
                        Mid(DBLocation, a, 1) = "\"
                    End If
                Next
            End If
            For a = 1 To Len(db)
                If Mid(db, a, 1) = "^" Then
                    Mid(db, a, 1) = "&"
                End If
            Next
            ' Undoes "^" to "&" and "`" to "<" in the query, the same way as UpdateCDX.
            For a = 1 To Len(SrchSQL)
                If Mid(SrchSQL, a, 1) = "^" Then
                    Mid(SrchSQL, a, 1) = "&"
                End If
                If Mid(SrchSQL, a, 1) = "`" Then
                    Mid(SrchSQL, a, 1) = "<"
                End If
            Next
            If Right(DBLocation, 1) <> "\" Then
                DBLocation = DBLocation + "\"
            End If
            Dim csb As New System.Data.Common.DbConnectionStringBuilder()
            csb("Provider") = "Microsoft.JET.OLEDB.4.0"
            csb("Data Source") = DBLocation + db
            MyConnectString = csb.ConnectionString
            MyConnection = New OleDbConnection(MyConnectString)
            Dim Selcmd As String
            Selcmd = SrchSQL
            Dim SelAdapter As New OleDbDataAdapter(Selcmd, MyConnection)
            SelAdapter.Fill(ds, "Catalogs")
            Dim RecsetMDB As String
            Dim adCatMDB As OleDbDataAdapter
            Dim dsCatMDB As DataSet
            ' db is reused as each catalog's file name. The query must return Catalog and Lines
            ' columns.
            For i = 0 To ds.Tables(0).Rows.Count - 1
                db = ds.Tables(0).Rows(i).Item("Catalog") & ".mdb"
                ds.Tables(0).Rows(i).Item("Lines") = 0
                If InStr(db, "+") = 0 Then
                    If Dir(DBLocation & db) > "" Then
                        Dim mdblite As OleDbConnection
                        Dim mdbstring As String
                        csb("Data Source") = DBLocation + db
                        mdbstring = csb.ConnectionString
                        mdblite = New OleDbConnection(mdbstring)
                        ' OleDb binds ? placeholders by position, so only the order of
                        ' AddWithValue calls matters. A null Make or Model is sent as "".
                        RecsetMDB = "Select Make,Model from Items where Make=? and Model=?"
                        adCatMDB = New OleDbDataAdapter(RecsetMDB, mdblite)
                        adCatMDB.SelectCommand.Parameters.AddWithValue("Make", If(Make, ""))
                        adCatMDB.SelectCommand.Parameters.AddWithValue("Model", If(Model, ""))
                        dsCatMDB = New DataSet
                        adCatMDB.Fill(dsCatMDB, "Catalogs1")
                        ds.Tables(0).Rows(i).Item("Lines") = dsCatMDB.Tables(0).Rows.Count
                    End If
                End If
            Next
            MyConnection.Close()
            cols = ds.Tables(0).Columns.Count
            rows = ds.Tables(0).Rows.Count
            ' Both arrays get one slot more than the count. coldata(0) is set once for the header
            ' and never reset, so every data record also starts with that number. For example, one
            ' row ("A", 3) under columns Catalog and Lines gives "1_Catalog_Lines|1_A_3".
            Dim coldata(cols) As String
            Dim rowdata(rows) As String
            Dim rowtotal As String
            'build header here
            If RecCount > 0 Then
                coldata(0) = CStr(RecCount)
            Else
                coldata(0) = CStr(rows)
            End If
            For cols = 0 To ds.Tables(0).Columns.Count - 1
                coldata(cols + 1) = ds.Tables(0).Columns(cols).ColumnName
            Next
            rowdata(0) = Join(coldata, "_")
            'build rows
            For rows = 0 To ds.Tables(0).Rows.Count - 1
                For cols = 0 To ds.Tables(0).Columns.Count - 1
                    coldata(cols + 1) = ds.Tables(0).Rows(rows)(cols) & ""
                    ' Delimiters inside values are replaced: "_" becomes "~", "|" becomes ":",
                    ' Chr(0) becomes a space and "^" becomes "&". For example, "A_B|C" becomes
                    ' "A~B:C". The "`" replacement runs only when one of those four characters
                    ' triggered the scan.
                    If InStr(coldata(cols + 1), "_") > 0 Or InStr(coldata(cols + 1), Chr(0)) > 0 Or InStr(coldata(cols + 1), "|") > 0 Or InStr(coldata(cols + 1), "^") > 0 Then
                        For b = 1 To Len(coldata(cols + 1))
                            If Mid(coldata(cols + 1), b, 1) = "_" Then
                                Mid(coldata(cols + 1), b, 1) = "~"
                            End If
                            If Mid(coldata(cols + 1), b, 1) = "|" Then
                                Mid(coldata(cols + 1), b, 1) = ":"
                            End If
                            If Mid(coldata(cols + 1), b, 1) = Chr(0) Then
                                Mid(coldata(cols + 1), b, 1) = " "
                            End If
                            If Mid(coldata(cols + 1), b, 1) = "^" Then
                                Mid(coldata(cols + 1), b, 1) = "&"
                            End If
                            If Mid(coldata(cols + 1), b, 1) = "`" Then
                                Mid(coldata(cols + 1), b, 1) = "<"
                            End If
                        Next
                    End If
                Next
                rowdata(rows + 1) = Join(coldata, "_")
            Next
            rowtotal = Join(rowdata, "|")
            Return rowtotal
        Catch ex As Exception
            Return "!" & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Opens pbsstats.mdb in the application base folder and runs the command with CustCode bound
    ''' as its only parameter, a null CustCode becoming "". It returns -1 whenever the command
    ''' completes. Open is called before the Try, so a failure to open propagates without reaching
    ''' Finally.
    ''' </summary>
    Private Function UpdateStats(ByVal SrchSQL As String, ByVal CustCode As String, ByVal RemoteAddress As String) As Integer
        Dim MyCommand As New OleDbCommand
        Dim MyConnection As OleDbConnection
        Dim MyConnectString As String
        Dim DBLocation As String
        DBLocation = AppDomain.CurrentDomain.BaseDirectory
        MyConnectString = "Provider=Microsoft.JET.OLEDB.4.0;data source=" + DBLocation + "pbsstats.mdb"
        MyConnection = New OleDbConnection(MyConnectString)
        MyConnection.Open()
        Try
            Dim qry As String
            qry = "Insert Custcode=?"
            MyCommand.CommandText = qry
            MyCommand.Parameters.AddWithValue("Custcode", If(CustCode, ""))
            MyCommand.Connection = MyConnection
            MyCommand.ExecuteNonQuery()
        Finally
            MyConnection.Close()
        End Try
        Return -1
    End Function
End Class
