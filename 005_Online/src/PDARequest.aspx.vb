Imports DAO

''' <summary>
''' Page that runs a query passed in the query string against an Access database through DAO and
''' writes the result back as delimited text.
''' </summary>
Public Class PDARequest
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Query-string values are read by position, not by name: item 0 is the SQL, item 1 the folder,
    ''' item 2 the database file and an optional item 3 the area. With fewer than three values, a
    ''' fixed sample query and location are used instead.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The body is not XML markup but the delimited text or the "!" error string returned by
        ' GetDX or GetLDX.
        Response.ContentType = "text/xml"
        Dim sql, DBLoc, db, area As String
        If Request.QueryString.Count > 2 Then
            sql = Request.QueryString.Item(0)
            DBLoc = Request.QueryString.Item(1)
            db = Request.QueryString.Item(2)
            If Request.QueryString.Count > 3 Then area = Request.QueryString.Item(3) Else area = ""
        Else
            sql = "Select top 20 UID,Part,BarCode,Descr,Location,InStkQty,STUpdated from Product where (Part Like '1090*' or BarCode = 'spp') Order By Part"
            DBLoc = "c:\pbsvb"
            db = "Velvatix.mdb"
            area = "NSW"
        End If
        Dim str As String
        ' An empty area takes the plain path. Any other area goes to GetLDX, which replaces stock
        ' quantities with per-area figures.
        If area = "" Then str = GetDX(sql, DBLoc, db, area) Else str = GetLDX(sql, DBLoc, db, area)
        Response.Write(str)
    End Sub

    '*******************************************HO Version*********************************************
    Public Function GetDX(ByVal SrchSQL As String, ByVal DBLocation As String, ByVal db As String, ByVal area As String) As String
        ' Returns one string. Row 0 is a header holding the total match count and then the field
        ' names, and each later row holds a 1-based row number and then the field values. Cells
        ' are joined with "~_" and rows with "~|". Any exception yields "!" plus the message
        ' instead. A query that returns no rows yields an empty string, with no header.
        Dim DBE As New DAO.DBEngine
        Dim ResultString As String = ""
        Dim RetStr As String
        Dim fld As DAO.Field
        Dim db1 As Database = Nothing, rs As Recordset = Nothing
        Try
            ' "." means the application's base directory.
            If DBLocation = "." Then DBLocation = AppDomain.CurrentDomain.BaseDirectory()
            ' A non-empty location with no backslash is read as a dotted path. For example,
            ' "pbsvb" becomes "\pbsvb", and "c:.data" becomes "c:\data".
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
                DBLocation = DBLocation.Replace(".", "\")
            End If
            If DBLocation = "" Then DBLocation = "c:\pbsvb"
            ' A trailing backslash is ensured so the file name can be appended directly.
            If Right(DBLocation, 1) <> "\" Then DBLocation = DBLocation & "\"
            ' "&" and "<" are restored from "^" and "`", so any literal ^ or ` in the query text
            ' is changed as well.
            SrchSQL = SrchSQL.Replace("^", "&")
            SrchSQL = SrchSQL.Replace("`", "<")

            '*******************Replace filter with line count**********************
            db1 = DBE.OpenDatabase(DBLocation & db, , True, "")

            Dim pos1, pos2 As Integer
            ' The count query takes the text from "from " up to just before "order by". The -1
            ' drops the space before it. For the sample query this gives "Select Count (*) from
            ' Product where (...)". TOP 20 is lost, so the total counts all matches, not just the
            ' rows returned. SQL without "from " makes Mid fail, and the error string is returned.
            pos1 = InStr(LCase(SrchSQL), "from ")
            pos2 = InStr(LCase(SrchSQL), "order by")
            Dim sql2 As String
            If pos2 > 0 Then
                sql2 = "Select Count (*) " & Mid(SrchSQL, pos1, pos2 - pos1 - 1)
            Else
                sql2 = "Select Count (*) " & Mid(SrchSQL, pos1)
            End If
            rs = db1.OpenRecordset(sql2)

            Dim TotLines As String = 0
            If rs.RecordCount > 0 Then TotLines = rs(0).Value
            rs.Close()
            rs = db1.OpenRecordset(SrchSQL)
            ' Moving to the last record makes DAO report the full RecordCount, which sizes ar2
            ' below.
            If rs.RecordCount > 0 Then
                rs.MoveFirst()
                rs.MoveLast()
            End If

            Dim cols As Integer = rs.Fields.Count
            Dim rows As Integer = rs.RecordCount
            ' Both arrays have one extra slot. Index 0 of ar holds the total or the row number,
            ' and index 0 of ar2 holds the header.
            Dim ar(cols), ar2(rows) As String
            Dim index As Integer = 0
            ar(index) = Trim(Str(TotLines))
            For Each fld In rs.Fields
                index += 1
                ar(index) = fld.Name
            Next
            ' For example, with 57 matches the header begins "57~_UID~_Part~_...".
            ar2(0) = String.Join("~_", ar)


            Dim i As Integer = 0 ' Source row counter
            If rs.RecordCount > 0 Then
                rs.MoveFirst()
                Do While Not rs.EOF ' Loop until end of file
                    i = i + 1
                    index = 0
                    ar(index) = Trim(Str(i))
                    ' ar is refilled completely for every row, so reusing it is fine. String.Join
                    ' takes a snapshot of each row.
                    For Each fld In rs.Fields
                        index += 1
                        ' Null, blank, or NUL-leading values become a single space, so no cell is
                        ' empty. Appending " " before Asc keeps Asc from failing on an empty
                        ' value.
                        If rs.Fields(fld.Name).Value Is DBNull.Value Then
                            ar(index) = " "
                        Else
                            ar(index) = Trim(rs.Fields(fld.Name).Value & "")
                            If Trim(rs.Fields(fld.Name).Value & "") = "" Or Asc(rs.Fields(fld.Name).Value & " ") = 0 Then ar(index) = " "
                        End If
                        ' Type-specific formatting overrides the text above. Dates become
                        ' dd/MM/yyyy. Double and Long are rounded to whole numbers, for example
                        ' 3.7 becomes "4". Single and Currency get two decimals, for example 12.5
                        ' becomes "12.50". Null numbers become "0" or "0.00" rather than a space.
                        If rs.Fields(fld.Name).Type = DAO.DataTypeEnum.dbDate Then
                            If IsDate(rs.Fields(fld.Name).Value) Then
                                ar(index) = Format(rs.Fields(fld.Name).Value, "dd/MM/yyyy")
                            Else
                                ar(index) = " "
                            End If
                        ElseIf rs.Fields(fld.Name).Type = DAO.DataTypeEnum.dbDouble Then
                            If rs.Fields(fld.Name).Value Is DBNull.Value Then
                                ar(index) = "0"
                            Else
                                ar(index) = Format(Val(rs.Fields(fld.Name).Value), "########0")
                            End If
                        ElseIf rs.Fields(fld.Name).Type = DAO.DataTypeEnum.dbSingle Then
                            If rs.Fields(fld.Name).Value Is DBNull.Value Then
                                ar(index) = "0.00"
                            Else
                                ar(index) = Format(Val(rs.Fields(fld.Name).Value), "#########.#0")
                            End If
                        ElseIf rs.Fields(fld.Name).Type = DAO.DataTypeEnum.dbLong Then
                            If rs.Fields(fld.Name).Value Is DBNull.Value Then
                                ar(index) = "0"
                            Else
                                ar(index) = Format(Val(rs.Fields(fld.Name).Value), "########0")
                            End If
                        ElseIf rs.Fields(fld.Name).Type = DAO.DataTypeEnum.dbCurrency Then
                            If rs.Fields(fld.Name).Value Is DBNull.Value Then
                                ar(index) = "0.00"
                            Else
                                ar(index) = Format(Val(rs.Fields(fld.Name).Value), "#########.#0")
                            End If
                        End If
                        ' Embedded NUL characters are replaced by spaces.
                        ar(index) = ar(index).Replace(Chr(0), " ")
                    Next
                    ar2(i) = String.Join("~_", ar)
                    rs.MoveNext()
                Loop

                ' The header row is included only here, so it exists only when at least one row
                ' came back.
                ResultString = String.Join("~|", ar2)
            End If
            rs.Close()
            db1.Close()
            '************************************************************

            RetStr = ResultString
        Catch ex As Exception
            ' The leading "!" lets the caller tell an error from data. Each Close sits in its own
            ' Try so that a cleanup failure cannot replace the error string.
            Dim ErrorDetails As String = "!" & ex.Message
            RetStr = ErrorDetails
            Try
                If rs IsNot Nothing Then rs.Close()
            Catch
            End Try
            Try
                If db1 IsNot Nothing Then db1.Close()
            Catch
            End Try
        End Try
        Return RetStr
    End Function
    '*************************************************************************************************
    '*************************************************************************************************
    Public Function GetLDX(ByVal SrchSQL As String, ByVal DBLocation As String, ByVal db As String, ByVal area As String) As String
        ' Produces the same format as GetDX. When the query text mentions "product" and selects
        ' InStkQty, that column is replaced by the quantity from ProdCsgn for the row's part and
        ' the given area.
        Dim DBE As New DAO.DBEngine
        Dim ResultString As String = ""
        Dim RetStr As String
        Dim PB As DAO.Database
        Dim fld As DAO.Field
        Try
            If DBLocation = "." Then DBLocation = AppDomain.CurrentDomain.BaseDirectory()
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
                DBLocation = DBLocation.Replace(".", "\")
            End If
            If DBLocation = "" Then DBLocation = "c:\pbsvb"
            If Right(DBLocation, 1) <> "\" Then DBLocation = DBLocation & "\"
            SrchSQL = SrchSQL.Replace("^", "&")
            SrchSQL = SrchSQL.Replace("`", "<")
            PB = DBE.OpenDatabase(DBLocation & db, , True, "")
            Dim rsinfo As DAO.Recordset = PB.OpenRecordset("Info")
            Dim rsstk As DAO.Recordset = PB.OpenRecordset("ProdCsgn")
            ' Seek needs a current index. The lookup below passes the part and then the area as
            ' key values.
            rsstk.Index = "Part"
            Dim csgn As String = area

            '*******************Replace filter with line count**********************
            Dim rs As Recordset

            Dim pos1, pos2 As Integer
            pos1 = InStr(LCase(SrchSQL), "from ")
            pos2 = InStr(LCase(SrchSQL), "order by")
            Dim sql2 As String
            If pos2 > 0 Then
                sql2 = "Select Count (*) " & Mid(SrchSQL, pos1, pos2 - pos1 - 1)
            Else
                sql2 = "Select Count (*) " & Mid(SrchSQL, pos1)
            End If
            rs = PB.OpenRecordset(sql2)

            Dim TotLines As String = 0
            If rs.RecordCount > 0 Then TotLines = rs(0).Value
            rs.Close()
            rs = PB.OpenRecordset(SrchSQL)
            If rs.RecordCount > 0 Then
                rs.MoveFirst()
                rs.MoveLast()
            End If

            Dim cols As Integer = rs.Fields.Count
            Dim rows As Integer = rs.RecordCount
            Dim ar(cols), ar2(rows) As String
            Dim InStkQ As Single, i As Integer, index As Integer = 0, StkQuantCol As Integer = 0
            ar(index) = Trim(Str(TotLines))
            For Each fld In rs.Fields
                index += 1
                ar(index) = fld.Name
                ' StkQuantCol stays 0 when no column matches. Because field indexes start at 1, 0
                ' never matches, so no lookup is done.
                If LCase(ar(index)) = "instkqty" And InStr(LCase(SrchSQL), "product") > 0 Then StkQuantCol = index
            Next
            ar2(0) = String.Join("~_", ar)

            i = 0 ' Source row counter
            If rs.RecordCount > 0 Then
                rs.MoveFirst()
                Do While Not rs.EOF ' Loop until end of file
                    i = i + 1
                    index = 0
                    ar(index) = Trim(Str(i))
                    For Each fld In rs.Fields
                        index += 1
                        If rs.Fields(fld.Name).Value Is DBNull.Value Then
                            ar(index) = " "
                        Else
                            ar(index) = Trim(rs.Fields(fld.Name).Value & "")
                            If Trim(rs.Fields(fld.Name).Value & "") = "" Or Asc(rs.Fields(fld.Name).Value & " ") = 0 Then ar(index) = " "
                        End If
                        If rs.Fields(fld.Name).Type = DAO.DataTypeEnum.dbDate Then
                            If IsDate(rs.Fields(fld.Name).Value) Then
                                ar(index) = Format(rs.Fields(fld.Name).Value, "dd/MM/yyyy")
                            Else
                                ar(index) = " "
                            End If
                        ElseIf rs.Fields(fld.Name).Type = DAO.DataTypeEnum.dbDouble Then
                            If rs.Fields(fld.Name).Value Is DBNull.Value Then
                                ar(index) = "0"
                            Else
                                ar(index) = Format(Val(rs.Fields(fld.Name).Value), "########0")
                            End If
                        ElseIf rs.Fields(fld.Name).Type = DAO.DataTypeEnum.dbSingle Then
                            If rs.Fields(fld.Name).Value Is DBNull.Value Then
                                ar(index) = "0.00"
                            Else
                                ar(index) = Format(Val(rs.Fields(fld.Name).Value), "#########.#0")
                            End If
                        ElseIf rs.Fields(fld.Name).Type = DAO.DataTypeEnum.dbLong Then
                            If rs.Fields(fld.Name).Value Is DBNull.Value Then
                                ar(index) = "0"
                            Else
                                ar(index) = Format(Val(rs.Fields(fld.Name).Value), "########0")
                            End If
                        ElseIf rs.Fields(fld.Name).Type = DAO.DataTypeEnum.dbCurrency Then
                            If rs.Fields(fld.Name).Value Is DBNull.Value Then
                                ar(index) = "0.00"
                            Else
                                ar(index) = Format(Val(rs.Fields(fld.Name).Value), "#########.#0")
                            End If
                        End If
                        ' The query must also return a Part column for this to work. For example,
                        ' part "10901" with area "X" reads that ProdCsgn row's InStkqty, formatted
                        ' as a whole number. When nothing is found, "0" is written.
                        If index = StkQuantCol Then
                            Dim s As String = Trim(rs.Fields("Part").Value & "")
                            rsstk.Seek("=", s, csgn)
                            If Not rsstk.NoMatch Then InStkQ = Val(rsstk.Fields("InStkqty").Value & "") Else InStkQ = 0
                            ar(index) = Format(InStkQ, "########0")
                        End If
                        ar(index) = ar(index).Replace(Chr(0), " ")
                    Next
                    ar2(i) = String.Join("~_", ar)
                    rs.MoveNext()
                Loop

                ResultString = String.Join("~|", ar2)
            End If

            rs.Close()
            PB.Close()

            '************************************************************

            RetStr = ResultString
        Catch ex As Exception
            ' Only the database is closed here.
            Dim ErrorDetails As String = "!" & ex.Message
            RetStr = ErrorDetails
            Try
                If PB IsNot Nothing Then PB.Close()
            Catch
            End Try
        End Try
        Return RetStr
    End Function

    '************************Transaction subs*****************************
    Private Function UpdateRec(ByVal tbl As DAO.Recordset)
        ' Makes up to five Update attempts, with a pause after each of the first four failures.
        ' tries runs 0 to 3 with a Delay each time, and at 4 the method returns False. There is no
        ' declared return type, so True or False comes back as Object.
        Dim tries As Integer = 0
tryagain:
        Try
            tbl.Update(1)
            UpdateRec = True
        Catch ex As Exception
            If tries <= 3 Then Delay() Else Return False
            tries += 1
            GoTo tryagain
        End Try
    End Function

    Private Function AddNewRec(ByVal tbl As DAO.Recordset)
        ' Same five-attempt retry pattern as UpdateRec, applied to AddNew.
        Dim tries As Integer = 0
tryagain:
        Try
            tbl.AddNew()
            AddNewRec = True
        Catch ex As Exception
            If tries <= 3 Then Delay() Else Return False
            tries += 1
            GoTo tryagain
        End Try
    End Function

    Private Function EditRec(ByVal tbl As DAO.Recordset)
        ' Same retry pattern, applied to Edit.
        Dim tries As Integer = 0
tryagain:
        Try
            tbl.Edit()
            EditRec = True
        Catch ex As Exception
            If tries <= 3 Then Delay() Else Return False
            tries += 1
            GoTo tryagain
        End Try
    End Function

    Private Function DeleteRec(ByVal tbl As DAO.Recordset)
        ' Same retry pattern, applied to Delete.
        Dim tries As Integer = 0
tryagain:
        Try
            tbl.Delete()
            DeleteRec = True
        Catch ex As Exception
            If tries <= 3 Then Delay() Else Return False
            tries += 1
            GoTo tryagain
        End Try
    End Function

    ''' <summary>
    ''' Busy-waits until the rounded seconds-of-day value changes, which takes up to about one
    ''' second. At midnight the value resets, which also ends the wait.
    ''' </summary>
    Private Sub Delay()
        Dim begin As Integer = Now.TimeOfDay.TotalSeconds
        Do
        Loop While begin = CInt(Now.TimeOfDay.TotalSeconds)
    End Sub
    '**********************************************************************
End Class
