Option Strict Off
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Data.SqlClient
Imports System.Web.HttpServerUtility
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data
Imports System.IO.Directory
Imports System.Security
Imports System.Security.Permissions

Partial Public Class CentralService
    Inherits System.Web.Services.WebService


    ''' <summary>
    ''' Runs SrchSQL through DAO and returns the result as text, with records joined by "|" and
    ''' fields by "_". The header holds the total from a derived count query followed by the field
    ''' names. Each data record begins with its 1-based sequence number, and values are formatted by
    ''' DAO type. If no rows are found it returns "" with no header; errors return "!" plus the
    ''' message.
    ''' </summary>
    <WebMethod()> _
    Public Function GetDX(ByVal SrchSQL As String, ByVal DBLocation As String, ByVal db As String) As String
        Dim ws As New DAO.DBEngine
        Dim SList As String = ""
        Dim ss As DAO.Database = Nothing
        Dim rs As DAO.Recordset = Nothing
        Try
            ' A lone "." means the application base folder. Other dotted values are converted as
            ' in the other methods, and an empty value falls back to a fixed folder.
            If DBLocation = "." Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory
            End If
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then
                    DBLocation = "\" & DBLocation
                End If
                For s = 1 To DBLocation.Length
                    If Mid(DBLocation, s, 1) = "." Then
                        Mid(DBLocation, s, 1) = "\"
                    End If
                Next
            End If
            If DBLocation = "" Then DBLocation = "c:\alvara"
            If Right(DBLocation, 1) <> "\" Then DBLocation &= "\"
            ' Undoes the transport substitutions: "^" becomes "&" and "`" becomes "<".
            For x = 1 To Len(SrchSQL)
                If Mid(SrchSQL, x, 1) = "^" Then Mid(SrchSQL, x, 1) = "&"
                If Mid(SrchSQL, x, 1) = "`" Then Mid(SrchSQL, x, 1) = "<"
            Next x
            Dim TotCount As Integer
            Dim Fields() As String
            ' The True argument opens the database read-only.
            ss = ws.OpenDatabase(DBLocation & db, , True, "")
            ' The count query takes the text from "from " up to just before "order by". For
            ' "Select a from T where x=1 order by a" it runs "Select Count (*) from T where x=1".
            ' If "from " is absent, frst is 0 and Mid throws.
            Dim frst As Integer = InStr(LCase(SrchSQL), "from ")
            Dim lst As Integer = InStr(LCase(SrchSQL), "order by")
            Dim Cntr As String
            If lst > 0 Then
                Cntr = "Select Count (*) " & Mid(SrchSQL, frst, lst - frst - 1)
            Else
                Cntr = "Select Count (*) " & Mid(SrchSQL, frst)
            End If
            rs = ss.OpenRecordset(Cntr)
            Dim cnt As String = CStr(0)
            If rs.RecordCount > 0 Then
                cnt = rs.Fields(0).Value
            End If
            rs.Close()
            rs = ss.OpenRecordset(SrchSQL)
            ' MoveLast makes DAO visit every row, so RecordCount below is the full total.
            If rs.RecordCount > 0 Then
                rs.MoveFirst()
                rs.MoveLast()
            End If
            Dim fldcount As Integer = rs.Fields.Count
            TotCount = rs.RecordCount
            ' Fields slot 0 holds the count or sequence number and slots 1 to n hold the fields.
            ' SFields holds the header plus one entry per record.
            ReDim Fields(fldcount)
            Dim SFields(TotCount) As String
            Dim J As Integer = 0
            Fields(J) = Trim(Str(cnt))
            For Each itm As DAO.Field In rs.Fields
                J += 1
                Fields(J) = itm.Name
            Next
            SFields(0) = String.Join("_", Fields)
            Dim cntr1 As Integer = 0
            If rs.RecordCount > 0 Then
                rs.MoveFirst()
                Do Until rs.EOF
                    cntr1 += 1
                    J = 0
                    Fields(J) = Trim(Str(cntr1))

                    For Each itm As DAO.Field In rs.Fields
                        J += 1
                        ' Nulls, blanks and values starting with Chr(0) become a space. The type
                        ' branches below then overwrite this.
                        If rs.Fields(itm.Name).Value Is DBNull.Value Then
                            Fields(J) = " "
                        Else
                            Fields(J) = Trim(rs.Fields(itm.Name).Value & "")
                            If Trim(rs.Fields(itm.Name).Value & "") = "" Or Asc(rs.Fields(itm.Name).Value & " ") = 0 Then Fields(J) = " "
                        End If

                        ' Dates are shown as dd/MM/yyyy, or a space if invalid. Doubles and longs
                        ' are rounded to whole numbers, so 12.6 gives "13", and null gives "0".
                        ' Singles and currency get two decimals with no leading zero: 3.5 gives
                        ' "3.50" and 0.25 gives ".25".
                        If rs.Fields(itm.Name).Type = DAO.DataTypeEnum.dbDate Then ' dateTime datatype
                            If IsDate(rs.Fields(itm.Name).Value) Then
                                Fields(J) = Format(rs.Fields(itm.Name).Value, "dd/MM/yyyy")
                            Else
                                Fields(J) = " "
                            End If
                        ElseIf rs.Fields(itm.Name).Type = DAO.DataTypeEnum.dbDouble Then
                            If rs.Fields(itm.Name).Value Is DBNull.Value Then
                                Fields(J) = "0"
                            Else
                                Fields(J) = Format(Val(rs.Fields(itm.Name).Value), "########0")
                            End If
                        ElseIf rs.Fields(itm.Name).Type = DAO.DataTypeEnum.dbSingle Then
                            If rs.Fields(itm.Name).Value Is DBNull.Value Then
                                Fields(J) = "0.00"
                            Else
                                Fields(J) = Format(Val(rs.Fields(itm.Name).Value), "#########.#0")
                            End If
                        ElseIf rs.Fields(itm.Name).Type = DAO.DataTypeEnum.dbLong Then
                            If rs.Fields(itm.Name).Value Is DBNull.Value Then
                                Fields(J) = "0"
                            Else
                                Fields(J) = Format(Val(rs.Fields(itm.Name).Value), "########0")
                            End If
                        ElseIf rs.Fields(itm.Name).Type = DAO.DataTypeEnum.dbCurrency Then
                            If rs.Fields(itm.Name).Value Is DBNull.Value Then
                                Fields(J) = "0.00"
                            Else
                                Fields(J) = Format(Val(rs.Fields(itm.Name).Value), "#########.#0")
                            End If

                        End If

                        ' Delimiters in the value are replaced so they cannot split the output:
                        ' "_" becomes "-", "|" becomes ":" and Chr(0) becomes a space.
                        If InStr(Fields(J), "_") > 0 Or InStr(Fields(J), Chr(0)) > 0 Or InStr(Fields(J), "|") > 0 Then
                            For s = 1 To Len(Fields(J))
                                If Mid(Fields(J), s, 1) = "_" Then Mid(Fields(J), s, 1) = "-"
                                If Mid(Fields(J), s, 1) = "|" Then Mid(Fields(J), s, 1) = ":"
                                If Mid(Fields(J), s, 1) = Chr(0) Then Mid(Fields(J), s, 1) = " "
                            Next
                        End If
                    Next
                    SFields(cntr1) = String.Join("_", Fields)
                    rs.MoveNext()
                Loop
                ' When no records are found, SList stays "", so the caller also gets no header.
                SList = String.Join("|", SFields)
            Else
            End If
            rs.Close()
            ss.Close()
            Return SList
        Catch ex As Exception
            CloseQuietly(rs) : CloseQuietly(ss)
            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Same path handling, count query and "|" / "_" layout as GetDX, but values are formatted by
    ''' raw DAO type codes. When the first column is Part or CustCode, an extra PicYN field reports
    ''' whether pics\&lt;value&gt;.jpg exists.
    ''' </summary>
    <WebMethod()> _
    Public Function GetPDX(ByVal SrchSQL As String, ByVal DBLocation As String, ByVal db As String) As String
        Dim ws As New DAO.DBEngine
        Dim SList As String = ""
        Dim ss As DAO.Database = Nothing
        Dim rs As DAO.Recordset = Nothing
        Try
            If DBLocation = "." Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory
            End If
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then
                    DBLocation = "\" & DBLocation
                End If
                For s = 1 To DBLocation.Length
                    If Mid(DBLocation, s, 1) = "." Then
                        Mid(DBLocation, s, 1) = "\"
                    End If
                Next
            End If
            If DBLocation = "" Then DBLocation = "c:\alvara"
            If Right(DBLocation, 1) <> "\" Then DBLocation &= "\"
            For x = 1 To Len(SrchSQL)
                If Mid(SrchSQL, x, 1) = "^" Then Mid(SrchSQL, x, 1) = "&"
                If Mid(SrchSQL, x, 1) = "`" Then Mid(SrchSQL, x, 1) = "<"
            Next x
            Dim TotCount As Integer
            Dim Fields() As String
            ss = ws.OpenDatabase(DBLocation & db, , True, "")
            Dim frst As Integer = InStr(LCase(SrchSQL), "from ")
            Dim lst As Integer = InStr(LCase(SrchSQL), "order by")
            Dim Cntr As String
            Dim dattype As Integer
            If lst > 0 Then
                Cntr = "Select Count (*) " & Mid(SrchSQL, frst, lst - frst - 1)
            Else
                Cntr = "Select Count (*) " & Mid(SrchSQL, frst)
            End If
            rs = ss.OpenRecordset(Cntr)
            Dim cnt As String = CStr(0)
            If rs.RecordCount > 0 Then
                cnt = rs.Fields(0).Value
            End If
            rs.Close()
            rs = ss.OpenRecordset(SrchSQL)
            If rs.RecordCount > 0 Then
                rs.MoveFirst()
                rs.MoveLast()
            End If
            Dim fldcount As Integer = rs.Fields.Count
            TotCount = rs.RecordCount
            ' One slot beyond the field count is reserved for PicYN. When no PicYN column is
            ' added, that slot stays Nothing, which String.Join writes as empty, so each record
            ' ends with "_".
            ReDim Fields(fldcount + 1)
            Dim SFields(TotCount) As String
            Dim J As Integer = 0
            Fields(J) = Trim(Str(cnt))
            For Each itm As DAO.Field In rs.Fields
                J += 1
                Fields(J) = itm.Name
            Next
            Dim fPic As Boolean = False
            Dim cPic As Boolean = False
            ' Both tests check the first column's name in lower case, and at most one of them can
            ' match.
            If LCase(Fields(1)) = "part" Then
                J += 1
                Fields(J) = "PicYN"
                cPic = True
            End If
            If LCase(Fields(1)) = "custcode" Then
                J += 1
                Fields(J) = "PicYN"
                fPic = True
            End If
            SFields(0) = String.Join("_", Fields)
            Dim cntr1 As Integer = 0
            If rs.RecordCount > 0 Then
                rs.MoveFirst()
                Do Until rs.EOF
                    cntr1 += 1
                    J = 0
                    Fields(J) = Trim(Str(cntr1))

                    For Each itm As DAO.Field In rs.Fields
                        J += 1
                        dattype = rs.Fields(itm.Name).Type
                        ' Code 1 (boolean) gives "-1" or "0". Code 8 (date) gives dd/MM/yy, or ""
                        ' if invalid. Codes 3 to 7 give the trimmed raw value, with anything Val
                        ' reads as 0 shown as "0". All other types are trimmed and have their
                        ' delimiters replaced.
                        If dattype = 1 Then ' boolean type
                            If rs.Fields(itm.Name).Value = True Or rs.Fields(itm.Name).Value = -1 Then
                                Fields(J) = "-1"
                            Else
                                Fields(J) = "0"
                            End If
                        ElseIf dattype = 8 Then
                            If IsDate(rs.Fields(itm.Name).Value) Then
                                Fields(J) = Format(rs.Fields(itm.Name).Value, "dd/MM/yy")
                            Else
                                Fields(J) = ""
                            End If
                        ElseIf dattype > 2 And dattype < 8 Then ' numeric types 3 to 7
                            Fields(J) = Trim(rs.Fields(itm.Name).Value & "")
                            If Val(rs.Fields(itm.Name).Value & "") = 0 Then Fields(J) = "0"
                        Else
                            Fields(J) = Trim(rs.Fields(itm.Name).Value & "")
                            If InStr(Fields(J), "_") > 0 Or InStr(Fields(J), Chr(0)) > 0 Or InStr(Fields(J), "|") > 0 Then
                                For s = 1 To Len(Fields(J))
                                    If Mid(Fields(J), s, 1) = "_" Then Mid(Fields(J), s, 1) = "-"
                                    If Mid(Fields(J), s, 1) = "|" Then Mid(Fields(J), s, 1) = ":"
                                    If Mid(Fields(J), s, 1) = Chr(0) Then Mid(Fields(J), s, 1) = " "
                                Next
                            End If
                        End If

                    Next
                    ' The picture check reads the trimmed Part value of the current record; a
                    ' matching .jpg under pics gives "Y", otherwise "N".
                    If cPic Then
                        J += 1
                        If Dir(AppDomain.CurrentDomain.BaseDirectory & "\pics\" & Trim(rs.Fields("Part").Value) & ".jpg") > "" Then
                            Fields(J) = "Y"
                        Else
                            Fields(J) = "N"
                        End If
                    End If
                    If fPic Then
                        J += 1
                        If Dir(AppDomain.CurrentDomain.BaseDirectory & "\pics\" & Trim(rs.Fields("CustCode").Value) & ".jpg") > "" Then
                            Fields(J) = "Y"
                        Else
                            Fields(J) = "N"
                        End If
                    End If
                    SFields(cntr1) = String.Join("_", Fields)
                    rs.MoveNext()
                Loop
                SList = String.Join("|", SFields)
            Else
            End If
            rs.Close()
            ss.Close()
            Return SList
        Catch ex As Exception
            CloseQuietly(rs) : CloseQuietly(ss)
            Return "!" & ex.Message
        End Try
    End Function



End Class
