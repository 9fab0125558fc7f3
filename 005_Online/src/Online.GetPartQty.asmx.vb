Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Web.Mail
Imports System.Data.SqlServerCe
Imports System.Data.SqlClient
Imports M4USMS
Imports System.ComponentModel
Imports System.Web
Imports System.Web.Caching


Partial Public Class Online
    Inherits System.Web.Services.WebService

#Region " Web Services Designer Generated Code "

#End Region

#Region "GetPartQty"
    ''' <summary>
    ''' Takes an encoded demand string in which "~|" ends a record, "~_" ends a field and "~~" is a
    ''' group marker. Every field after the first in each record is replaced with a status code: N
    ''' when nothing is found, P when Product or ProdAlt matches but nothing is in stock, and Q when
    ''' a match has stock above zero. Failing those, RefPart in the reference database gives STK,
    ''' ORD, DTS or R. The string is returned in the same encoding, or "!" plus the message on
    ''' error.
    ''' </summary>
    <WebMethod()> _
    Public Function GetPartQty(ByVal dx As String, ByVal Brand As String, ByVal DBLocation As String) As String


        Dim eng As New DAO.DBEngine
        Dim rst, rsp As DAO.Recordset
        Dim srchSQL, Ch, CATNo, Part, PartSql, Result, groupSep, fieldSep, recordSep As String
        Dim s(), s1() As String
        Dim i, itm, rows, dbi As Integer
        Dim Wild, OK As Boolean
        Dim db1, db2 As DAO.Database

        Try
            'OPEN DB

            If Left(DBLocation, 2) = "./" Then DBLocation = System.AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2) : DBLocation = DBLocation.Replace("/", "\")
            If DBLocation = "." Then DBLocation = System.AppDomain.CurrentDomain.BaseDirectory
            ' A bare name gains a leading backslash ("srv" becomes "\srv"), and dots become
            ' backslashes ("srv.data" becomes "srv\data").
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
                For dbi = 1 To Len(DBLocation)
                    If Mid(DBLocation, dbi, 1) = "." Then Mid(DBLocation, dbi, 1) = "\"
                Next
            End If
            If DBLocation = "" Then DBLocation = "c:\pbsvb"
            ' The database file names are appended directly, so the folder must end in a
            ' backslash.
            If Right(DBLocation, 1) <> "\" Then DBLocation += "\"
            ' Both files are opened read-only.
            db2 = eng.OpenDatabase(DBLocation & "pbsref.mdb", False, True, ";pwd=" & dbPwd)
            db1 = eng.OpenDatabase(DBLocation & "velvatix.mdb", False, True, ";pwd=" & dbPwd)

            groupSep = Chr(149)
            fieldSep = Chr(151)  'is a _
            recordSep = Chr(155)
            ' "~~" is swapped first, so in "~~|" the pair is read as the group marker and the "|"
            ' stays as text. Each two-character escape becomes one separator character so Split
            ' can cut on it.
            dx = dx.Replace("~~", groupSep)
            dx = dx.Replace("~_", fieldSep)
            dx = dx.Replace("~|", recordSep)
            s1 = dx.Split(recordSep)   ' recordSep=|
            For rows = 0 To s1.GetUpperBound(0)
                s = s1(rows).Split(fieldSep)   ' fieldSep=_
                ' Field 0 of each record is skipped and goes back unchanged.
                For i = 1 To s.GetUpperBound(0) ' only look at the 2nd field
                    Part = s(i)
                    ' PartSql doubles apostrophes for the string literals in the queries below.
                    PartSql = Part.Replace("'", "''")

                    CATNo = ""
                    ' CATNo keeps only characters that compare from "0" to "Z", dropping spaces,
                    ' dashes and slashes, so "AB-12/3" gives "AB123". The apostrophe sorts below
                    ' "0", so CATNo never needs quote doubling.
                    For itm = 1 To Len(Part)
                        If Mid(Part, itm, 1) >= "0" And Mid(Part, itm, 1) <= "Z" Then CATNo += Mid(Part, itm, 1)
                    Next

                    Result = "N"

                    ' Empty fields, "." and anything else sorting at or below "." are left exactly
                    ' as sent.
                    If Part > "." Then
                        Wild = False
                        ' A part ending in a digit is taken as complete: a match whose next
                        ' character past the sent length is also a digit is skipped. So "AB12"
                        ' accepts "AB12" and "AB12-X" but not "AB123".
                        Ch = Mid(Part, Len(Part), 1)
                        If Ch >= "0" And Ch <= "9" Then Wild = True
                        ' DAO's "*" wildcard makes both tests prefix matches, one on the raw part
                        ' and one on the cleaned CATNo.
                        srchSQL = "Select * from Product where (Part like '" + PartSql + "*' or Part like '" + CATNo + "*')"
                        rst = db1.OpenRecordset(srchSQL)
                        ' Any match gives P; the first accepted match with stock above zero
                        ' upgrades it to Q and ends the scan, while rows rejected by the digit
                        ' rule never count.
                        If rst.RecordCount > 0 Then
                            Result = "P"
                            rst.MoveFirst()
                            Do While Not rst.EOF
                                OK = True
                                If Wild And Len(rst.Fields("Part").Value) > Len(Part) Then
                                    Ch = Mid(rst.Fields("Part").Value, Len(Part) + 1, 1)
                                    If Ch >= "0" And Ch <= "9" Then OK = False
                                End If

                                If Val(rst.Fields("InStkQty").Value & "") > 0 And OK Then Result = "Q" : Exit Do
                                rst.MoveNext()
                            Loop
                        End If
                        rst.Close()

                        ' Only when Product found nothing are ProdAlt supplier part numbers tried,
                        ' by exact match and joined to Product for stock; the digit rule does not
                        ' apply here.
                        If Result = "N" Then ' ProdAlt
                            srchSQL = "Select Part,InstkQty from ProdAlt inner Join product on Prodalt.SuppProd=Product.Part where (SuppPart = '" + PartSql + "' or SuppPart = '" + CATNo + "')"
                            rst = db1.OpenRecordset(srchSQL)
                            If rst.RecordCount > 0 Then
                                Result = "P"
                                rst.MoveFirst()
                                Do While Not rst.EOF
                                    If Val(rst.Fields("InStkQty").Value & "") > 0 Then Result = "Q" : Exit Do
                                    rst.MoveNext()
                                Loop
                            End If
                            rst.Close()
                        End If

                        ' The reference database is consulted only when both local searches found
                        ' nothing; a non-empty Brand narrows it to that brand.
                        If Result = "N" Then
                            If Brand > "" Then
                                srchSQL = "Select * from RefPart where (Part like '" + PartSql + "*' or Part like '" + CATNo + "*') and brand='" + Brand.Replace("'", "''") + "'"
                            Else
                                srchSQL = "Select * from RefPart where (Part like '" + PartSql + "*' or Part like '" + CATNo + "*') "

                            End If

                            rsp = db2.OpenRecordset(srchSQL)
                            If rsp.RecordCount > 0 Then
                                rsp.MoveFirst()
                                Do While Not rsp.EOF
                                    OK = True
                                    If Wild And Len(rsp.Fields("Part").Value) > Len(Part) Then
                                        Ch = Mid(rsp.Fields("Part").Value, Len(Part) + 1, 1)
                                        If Ch >= "0" And Ch <= "9" Then OK = False
                                    End If
                                    If OK Then
                                        ' For the two listed MfgCode values the Status decides:
                                        ' STK ends the scan at once, ORD replaces DTS, and DTS is
                                        ' set only while ORD has not been seen. Any other accepted
                                        ' maker gives R and stops. For example, DTS then ORD gives
                                        ' ORD, and rows with other statuses leave N.
                                        If rsp.Fields("MfgCode").Value = "AUTBRA" Or rsp.Fields("MfgCode").Value = "ABLOG" Then
                                            If Trim(rsp.Fields("Status").Value & "") = "STK" Then Result = "STK" : Exit Do
                                            If Trim(rsp.Fields("Status").Value & "") = "ORD" Then Result = "ORD"
                                            If Trim(rsp.Fields("Status").Value & "") = "DTS" And Result <> "ORD" Then Result = "DTS"
                                        Else
                                            Result = "R" : Exit Do ' result here can come directly fron referencebrand
                                        End If
                                    End If
                                    rsp.MoveNext()
                                Loop
                            End If
                            rsp.Close()
                        End If
                        ' The code overwrites the part text in its field.
                        s(i) = Result   'instk ord dts

                    End If
                Next     ' next splitped part in the demand

                ' Joining with the escape text restores the field encoding directly.
                s1(rows) = String.Join("~_", s)  'rejoin same record with _

            Next  ' next demand

            dx = String.Join("~|", s1)
            ' Record and field separators were restored by the joins; only the group marker is
            ' still a single character and needs converting back.
            dx = dx.Replace(groupSep, "~~")

            db2.Close()
            db1.Close()

            Return dx

        Catch ex As Exception
            ' On error both databases are closed through CloseQuietly before the "!" text is
            ' returned.
            CloseQuietly(db2) : CloseQuietly(db1)
            Return "!" + ex.Message
        End Try

    End Function
#End Region
#Region "GetDX"
    ''' <summary>
    ''' Runs SrchSQL against the database file named db in DBLocation and returns a text grid, with
    ''' fields joined by "~_" and rows by "~|". The header row holds the total match count and then
    ''' the field names; each following row holds its 1-based number and then its formatted values.
    ''' A query with no rows returns an empty string, and errors return "!" plus the message.
    ''' </summary>
    <WebMethod()> _
    Public Function GetDX(ByVal SrchSQL As String, ByVal DBLocation As String, ByVal db As String) As String
        Dim Eng As New DAO.DBEngine
        Dim rs As DAO.Recordset
        Dim RtnSTR As String = ""
        Dim i, i1, itm As Integer
        Dim F As DAO.Field
        Dim s, s1 As String
        Dim Dbase As DAO.Database

        Try

            ' The path handling matches GetPartQty; Replace performs the same dot-to-backslash
            ' swap as the loop there.
            If DBLocation = "." Then DBLocation = System.AppDomain.CurrentDomain.BaseDirectory
            If Left(DBLocation, 2) = "./" Then DBLocation = System.AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2) : DBLocation = DBLocation.Replace("/", "\")
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
                DBLocation = DBLocation.Replace(".", "\")
            End If
            If DBLocation = "" Then DBLocation = "c:\pbsvb"
            If Right(DBLocation, 1) <> "\" Then DBLocation += "\"
            ' Callers send "&" as "^" and "<" as "`"; both are restored before the query runs.
            SrchSQL = SrchSQL.Replace("^", "&")
            SrchSQL = SrchSQL.Replace("`", "<")

            Dbase = Eng.OpenDatabase(DBLocation & db, False, True, ";pwd=" & dbPwd)

            ' The count query reuses the text from "from " up to the character before the space
            ' ahead of "order by", both found case-insensitively. So "Select a from T where x=1
            ' order by a" becomes "Select Count (*) from T where x=1".
            i = InStr(LCase(SrchSQL), "from ")
            itm = InStr(LCase(SrchSQL), "order by")

            If itm > 0 Then
                s = "Select Count (*) " & Mid(SrchSQL, i, itm - i - 1)
            Else
                s = "Select Count (*) " & Mid(SrchSQL, i)
            End If
            rs = Dbase.OpenRecordset(s)
            ' The count stays zero unless the count query returns a row; it fills the first header
            ' cell.
            s1 = 0
            If rs.RecordCount > 0 Then s1 = rs.Fields(0).Value
            rs.Close()
            rs = Dbase.OpenRecordset(SrchSQL)

            ' Reaching the last record makes RecordCount complete, and that count sizes grid.
            If rs.RecordCount > 0 Then
                rs.MoveFirst()
                rs.MoveLast()
            End If
            Dim colCount As Integer = rs.Fields.Count
            Dim rowCount As Integer = rs.RecordCount

            ' The size given is the upper bound, so arr holds the leading cell plus one per field,
            ' and grid holds the header plus one per record.
            Dim arr(colCount) As String
            Dim grid(rowCount) As String
            Dim c As Integer = 0
            arr(c) = Trim(Str(s1))

            For Each F In rs.Fields
                c = c + 1
                arr(c) = F.Name
            Next
            grid(0) = String.Join("~_", arr)
            i1 = 0

            If rs.RecordCount > 0 Then
                rs.MoveFirst()
                Do While Not rs.EOF
                    i1 += 1
                    c = 0
                    arr(c) = Trim(Str(i1))
                    For Each F In rs.Fields
                        c = c + 1
                        ' Null or blank values become a single space.
                        If rs.Fields(F.Name).Value Is DBNull.Value Then
                            arr(c) = " "
                        Else
                            arr(c) = Trim(rs.Fields(F.Name).Value & "")
                            If Trim(rs.Fields(F.Name).Value & "") = "" Or Asc(rs.Fields(F.Name).Value & " ") = 0 Then arr(c) = " "
                        End If

                        ' Numbers get no thousands groups here. Double and Long are whole numbers
                        ' (1234.6 gives "1235"). Single and Currency keep two decimals with no
                        ' leading digit below 1 (0.5 gives ".50"). Non-date values in date fields
                        ' give a space.
                        If rs.Fields(F.Name).Type = DAO.DataTypeEnum.dbDate Then
                            If IsDate(rs.Fields(F.Name).Value) Then
                                arr(c) = Format(rs.Fields(F.Name).Value, "dd/MM/yyyy")
                            Else
                                arr(c) = " "
                            End If
                        ElseIf rs.Fields(F.Name).Type = DAO.DataTypeEnum.dbDouble Then
                            If rs.Fields(F.Name).Value Is DBNull.Value Then
                                arr(c) = "0"
                            Else
                                arr(c) = Format(Val(rs.Fields(F.Name).Value), "########0")
                            End If
                        ElseIf rs.Fields(F.Name).Type = DAO.DataTypeEnum.dbSingle Then
                            If rs.Fields(F.Name).Value Is DBNull.Value Then
                                arr(c) = "0.00"
                            Else
                                arr(c) = Format(Val(rs.Fields(F.Name).Value), "#########.#0")
                            End If
                        ElseIf rs.Fields(F.Name).Type = DAO.DataTypeEnum.dbLong Then
                            If rs.Fields(F.Name).Value Is DBNull.Value Then
                                arr(c) = "0"
                            Else
                                arr(c) = Format(Val(rs.Fields(F.Name).Value), "########0")
                            End If
                        ElseIf rs.Fields(F.Name).Type = DAO.DataTypeEnum.dbCurrency Then
                            If rs.Fields(F.Name).Value Is DBNull.Value Then
                                arr(c) = "0.00"
                            Else
                                arr(c) = Format(Val(rs.Fields(F.Name).Value), "#########.#0")
                            End If
                        End If
                        ' Embedded Chr(0) characters become spaces before the row is joined.
                        arr(c) = arr(c).Replace(Chr(0), " ")
                    Next
                    grid(i1) = String.Join("~_", arr)
                    rs.MoveNext()
                Loop
                ' The join runs only when rows exist, so the header alone is never returned.
                RtnSTR = String.Join("~|", grid)
            End If
            rs.Close()
            Dbase.Close()

            Return RtnSTR
        Catch ex As Exception
            ' Both the recordset and the database go through CloseQuietly before the "!" text is
            ' returned.
            CloseQuietly(rs) : CloseQuietly(Dbase)
            Return "!" + ex.Message
        End Try
    End Function
#End Region


End Class
