Imports System.Web.Services
Imports DAO


Partial Public Class Online
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' UpdateF11 writes stock quantity and min/max levels for one store into ProdCsgn of
    ''' VELVATIX.Mdb, taking the rows from the encoded dx string. It returns "Success", or "!"
    ''' followed by the error message. Every write happens inside one engine transaction, so a
    ''' failure on any record rolls back all the records written before it.
    ''' </summary>
    <WebMethod()> _
    Public Function UpdateF11(ByVal dx As String, ByVal StoreCode As String, ByVal DBLocation As String) As String
        Dim tr As Integer
        Dim DBEng1 As New DAO.DBEngine
        ' tr stays 0 until BeginTrans has run. The catch block rolls back only when tr is -1, so
        ' an error while opening the database or the recordsets never calls Rollback without an
        ' open transaction.
        tr = 0
        Dim i, x1, upb2 As Integer
        Dim idxPart, idxQty, idxMin, idxMax As Integer
        Dim strArray() As String
        Dim solditems() As String
        Dim rsInfo, rsProduct, rStk As DAO.Recordset
        Dim DB1 As DAO.Database
        Dim part1, fieldSep, recordSep As String
        Dim RecDate As Object
        Dim minlvl, maxlvl As Double
        Dim stkqty, stkinqty, stkminlvl, stkmaxlvl As Double
        Try
            ' A location with no backslash is treated as a dotted path, and each "." becomes "\".
            ' For example, "srv.data" gives "srv\data", and a name with no dot gets a leading "\",
            ' so "data" gives "\data". A location that already holds "\" is used unchanged.
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then
                    DBLocation = "\" + DBLocation
                End If
                For x1 = 1 To Len(DBLocation)
                    If Mid(DBLocation, x1, 1) = "." Then
                        Mid(DBLocation, x1, 1) = "\"
                    End If
                Next
            End If
            ' An empty location falls back to the default folder. "\VELVATIX.Mdb" is then
            ' appended, so the location must not already end with "\".
            If DBLocation = "" Then DBLocation = "c:\pbsvb"
            ' The database is opened shared and writable, with the module's dbPwd as the password.
            DB1 = DBEng1.OpenDatabase(DBLocation + "\VELVATIX.Mdb", False, False, ";pwd=" + dbPwd)
            rsInfo = DB1.OpenRecordset("Info")
            rsProduct = DB1.OpenRecordset("Product")
            ' Both Seek calls below depend on these "Part" indexes. ProdCsgn's index is sought
            ' with part and store together.
            rsProduct.Index = "Part"
            rStk = DB1.OpenRecordset("ProdCsgn")
            rStk.Index = "Part"
            DBEng1.BeginTrans()
            tr = -1

            rsInfo.MoveFirst()
            RecDate = Format(rsInfo.Fields("Pbsdate").Value, "dd/MM/yyyy")
            idxPart = 1 : idxQty = 2 : idxMin = 3 : idxMax = 4
            ' Each two-character escape in dx is mapped to a single character, so String.Split on
            ' one character can cut records and fields. "~~" is replaced first, so in "~~_" the
            ' doubled tilde is used up and is not read as the "~_" field separator.
            part1 = Chr(149) : fieldSep = Chr(151) : recordSep = Chr(155)
            dx = dx.Replace("~~", part1)
            dx = dx.Replace("~_", fieldSep)
            dx = dx.Replace("~|", recordSep)

            ' Element 0, the text before the first record separator, is never processed because
            ' the loop starts at 1.
            strArray = dx.Split(recordSep)

            For i = 1 To strArray.GetUpperBound(0)
                ' Field 0 of each record is skipped, and fields 1 to 4 hold part, quantity, min
                ' and max. A record with fewer than two fields ends the whole loop, so any records
                ' after it are ignored.
                solditems = strArray(i).Split(fieldSep)
                If solditems.Length < 2 Then Exit For

                part1 = solditems(idxPart)
                ' The text is converted implicitly to Double here. A non-numeric quantity or level
                ' throws, and the whole batch is rolled back.
                stkinqty = solditems(idxQty)
                minlvl = solditems(idxMin)
                maxlvl = solditems(idxMax)
                upb2 = strArray.GetUpperBound(0)
                ' Blank parts are skipped. The part must exist in Product before any ProdCsgn row
                ' is edited or added, so unknown parts are passed over without error.
                If part1 > " " Then
                    rsProduct.Seek("=", part1)
                    If rsProduct.NoMatch = False Then ' if part found
                        rStk.Seek("=", part1, StoreCode)
                        If rStk.NoMatch = False Then 'update qty
                            If EditRec(rStk) = False Then Throw New Exception("Error-Edit " + rsProduct.Name + "-" + errorMessage)
                            ' The stored quantity, min and max are kept before they are
                            ' overwritten, so the change test below can compare against them.
                            stkqty = Val(rStk.Fields("InStkQty").Value & "") : stkminlvl = (Val(rStk.Fields("MinLvlQty").Value & "")) : stkmaxlvl = (Val(rStk.Fields("MaxLvlQty").Value & ""))
                            rStk.Fields("InStkQty").Value = stkinqty
                            rStk.Fields("MinLvlQty").Value = minlvl
                            rStk.Fields("MaxLvlQty").Value = maxlvl
                        Else ' Add new part 
                            ' A missing ProdCsgn row for this part and store is created, and its
                            ' previous values count as zero.
                            If AddNewRec(rStk) = False Then Throw New Exception("Error-AddNew " + rsProduct.Name + "-" + errorMessage)
                            rStk.Fields("Part").Value = part1
                            rStk.Fields("Area").Value = StoreCode
                            stkqty = 0 : stkminlvl = 0 : stkmaxlvl = 0
                            rStk.Fields("InStkQty").Value = stkinqty
                            rStk.Fields("MinLvlQty").Value = minlvl
                            rStk.Fields("MaxLvlQty").Value = maxlvl
                        End If
                        ' A False from EditRec, AddNewRec or UpdateRec is turned into an exception
                        ' carrying errorMessage, and that exception sends control to the rollback.
                        If UpdateRec(rStk) = False Then Throw New Exception("Error-Update " + rsProduct.Name + "-" + errorMessage)

                        ' update last modified

                        If Val(stkinqty) <> stkqty Or Val(minlvl) <> stkminlvl Or Val(maxlvl) <> stkmaxlvl Then
                            'update lstmdfd
                            If EditRec(rsProduct) = False Then Throw New Exception("Error-Edit " + rsProduct.Name + "-" + errorMessage)
                            ' LastModified is set from Info's VelvatixDate only when the quantity,
                            ' min or max differs from the stored value. For example, stored 5/2/10
                            ' with incoming 5/2/10 leaves Product alone, while incoming 6/2/10
                            ' updates it. A new row whose three incoming values are all zero also
                            ' leaves it alone.
                            rsProduct.Fields("LastModified").Value = rsInfo.Fields("VelvatixDate").Value
                            If UpdateRec(rsProduct) = False Then Throw New Exception("Error-Update " + rsProduct.Name + "-" + errorMessage)
                        End If

                    End If
                End If
            Next i

            ' The commit happens only after every record has been processed, and the recordsets
            ' are closed after it.
            DBEng1.CommitTrans()

            rsInfo.Close() : rsProduct.Close() : rStk.Close() : DB1.Close()
            UpdateF11 = "Success"

        Catch ex As Exception
            ' The rollback runs before the objects are closed, so the uncommitted edits are
            ' discarded first. Callers tell failure from success by the leading "!".
            If tr = -1 Then DBEng1.Rollback()
            CloseQuietly(rsInfo)
            CloseQuietly(rsProduct)
            CloseQuietly(rStk)
            CloseQuietly(DB1)
            UpdateF11 = "!" + ex.Message
        End Try

    End Function

    ''' <summary>
    ''' GetF11 runs caller-supplied SQL against VELVATIX.Mdb and returns the rows as text. The first
    ''' line holds field names, then there is one line per row, with fields joined by "~_" and lines
    ''' by "~|". An empty result gives an empty string with no header line, and any error returns
    ''' "!" plus the message.
    ''' </summary>
    <WebMethod()> _
    Public Function GetF11(ByVal SrchSQL As String, ByVal DBLocation As String, ByVal GetRecordCount As Boolean) As String
        Dim RetStr As String = ""
        Dim DBEng1 As New DAO.DBEngine
        Dim i, j As Integer
        Dim fldarr, dataarr1, dataarr2 As String()
        Dim rst1 As DAO.Recordset
        Dim tmpfield1 As DAO.Field
        Dim fldcnt As Integer
        Dim DB1 As DAO.Database
        Dim RowCount As Long
        Dim BgnIndex, EndIndex As Integer
        Dim CntSQL As String
        Try
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then
                    DBLocation = "\" + DBLocation
                End If
                For i = 1 To Len(DBLocation)
                    If Mid(DBLocation, i, 1) = "." Then
                        Mid(DBLocation, i, 1) = "\"
                    End If
                Next
            End If
            If DBLocation = "" Then DBLocation = "c:\pbsvb"
            ' The third argument, True, opens the database read-only.
            DB1 = DBEng1.OpenDatabase(DBLocation + "\VELVATIX.Mdb", False, True, ";pwd=" + dbPwd)

            RowCount = 0
            ' A count query is built from the text between "from " and the character before "order
            ' by". For "Select Part from Product order by Part", BgnIndex is 13 and EndIndex is
            ' 26, so Mid takes 12 characters and gives "Select Count (*) from Product". The SQL
            ' must contain "from ", because Mid with a start of 0 throws.
            If GetRecordCount = True Then
                BgnIndex = InStr(LCase(SrchSQL), "from ")
                EndIndex = InStr(LCase(SrchSQL), "order by")
                If EndIndex > 0 Then CntSQL = "Select Count (*) " + Mid(SrchSQL, BgnIndex, EndIndex - BgnIndex - 1) Else CntSQL = "Select Count (*) " + Mid(SrchSQL, BgnIndex)
                rst1 = DB1.OpenRecordset(CntSQL)
                If rst1.RecordCount > 0 Then
                    RowCount = Val(rst1.Fields(0).Value)
                End If
                rst1.Close()
            Else : RowCount = 0
            End If

            rst1 = DB1.OpenRecordset(SrchSQL)
            ' DAO's RecordCount covers only the rows already visited. Moving to the last row makes
            ' it the full count used to size dataarr1, and the read loop later rewinds with
            ' MoveFirst.
            If rst1.RecordCount > 0 Then
                rst1.MoveFirst()
                rst1.MoveLast()
            End If
            fldcnt = rst1.Fields.Count
            Dim nRecs As Integer = rst1.RecordCount
            ' fldarr and dataarr2 get fldcnt + 1 slots, so every joined line ends with an empty
            ' field after a trailing "~_". dataarr1 gets nRecs + 1 slots, and slot 0 is the
            ' header.
            fldarr = New String(fldcnt) {}
            ReDim dataarr1(nRecs)
            dataarr2 = New String(fldcnt) {}
            i = 0
            For Each tmpfield1 In rst1.Fields
                fldarr(i) = tmpfield1.Name
                dataarr2(i) = tmpfield1.Name
                i += 1
            Next
            ' When a count is requested, the total replaces the first field name in the header, so
            ' the client reads the count from header field 0. dataarr2 still holds the real name
            ' for reading the values.
            If GetRecordCount = True Then
                fldarr(0) = Trim(Str(RowCount))
            End If
            dataarr1(0) = String.Join("~_", fldarr)

            j = 0
            If rst1.RecordCount > 0 Then
                rst1.MoveFirst()
                Do Until rst1.EOF
                    j += 1
                    For i = 0 To fldcnt - 1
                        ' Values are read by name through dataarr2 because fldarr is overwritten
                        ' for each row. Nulls become "" through the concatenation, and every value
                        ' is trimmed.
                        fldarr(i) = Trim(rst1.Fields(dataarr2(i)).Value & "")
                    Next i
                    dataarr1(j) = String.Join("~_", fldarr)
                    rst1.MoveNext()
                Loop
                RetStr = String.Join("~|", dataarr1)
            End If

            rst1.Close() : DB1.Close()
            GetF11 = RetStr

        Catch ex As Exception
            CloseQuietly(rst1)
            CloseQuietly(DB1)
            GetF11 = "!" + ex.Message
        End Try
    End Function

    ''' <summary>
    ''' receivedx does the same as GetF11 on VELVATIX.Mdb, with the same count header, but rewrites
    ''' characters in each value so that no value can contain "~_" or "~|".
    ''' </summary>
    <WebMethod()> _
    Public Function receivedx(ByVal SrchSQL As String, ByVal DBLocation As String, ByVal GetRecordCount As Boolean) As String
        Dim RetStr As String = ""
        Dim DBEng1 As New DAO.DBEngine
        Dim i As Integer
        Dim fldarr, dataarr1, dataarr2 As String()
        Dim rst1 As DAO.Recordset
        Dim tmpfield1 As DAO.Field
        Dim fldcnt As Integer
        Dim DB1 As DAO.Database
        Dim RowCount As Long
        Dim BgnIndex, EndIndex As Integer
        Dim CntSQL As String
        Try
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then
                    DBLocation = "\" + DBLocation
                End If
                For i = 1 To Len(DBLocation)
                    If Mid(DBLocation, i, 1) = "." Then
                        Mid(DBLocation, i, 1) = "\"
                    End If
                Next
            End If
            If DBLocation = "" Then DBLocation = "c:\pbsvb"
            DB1 = DBEng1.OpenDatabase(DBLocation + "\VELVATIX.Mdb", False, True, ";pwd=" + dbPwd)

            RowCount = 0
            If GetRecordCount = True Then
                BgnIndex = InStr(LCase(SrchSQL), "from ")
                EndIndex = InStr(LCase(SrchSQL), "order by")
                If EndIndex > 0 Then CntSQL = "Select Count (*) " + Mid(SrchSQL, BgnIndex, EndIndex - BgnIndex - 1) Else CntSQL = "Select Count (*) " + Mid(SrchSQL, BgnIndex)
                rst1 = DB1.OpenRecordset(CntSQL)
                If rst1.RecordCount > 0 Then
                    RowCount = Val(rst1.Fields(0).Value)
                End If
                rst1.Close()
            Else : RowCount = 0
            End If
            rst1 = DB1.OpenRecordset(SrchSQL)
            If rst1.RecordCount > 0 Then
                rst1.MoveFirst()
                rst1.MoveLast()
            End If
            fldcnt = rst1.Fields.Count
            Dim nRecs As Integer = rst1.RecordCount
            fldarr = New String(fldcnt) {}
            ReDim dataarr1(nRecs)
            dataarr2 = New String(fldcnt) {}
            i = 0
            For Each tmpfield1 In rst1.Fields
                fldarr(i) = tmpfield1.Name
                dataarr2(i) = tmpfield1.Name
                i += 1
            Next
            If GetRecordCount = True Then
                fldarr(0) = Trim(Str(RowCount))
            End If
            dataarr1(0) = String.Join("~_", fldarr)

            Dim j, k As Integer
            j = 0
            If rst1.RecordCount > 0 Then
                rst1.MoveFirst()
                Do Until rst1.EOF
                    j += 1
                    For i = 0 To fldcnt - 1
                        fldarr(i) = Trim(rst1.Fields(dataarr2(i)).Value & "")
                        ' Inside values, "_" becomes "-", "|" becomes ":" and Chr(0) becomes a
                        ' space, so "A_B|C" is sent as "A-B:C". Each swap keeps the string length,
                        ' which lets the Mid assignment work in place.
                        If InStr(fldarr(i), "_") > 0 Or InStr(fldarr(i), Chr(0)) > 0 Or InStr(fldarr(i), "|") > 0 Then
                            For k = 1 To Len(fldarr(i))
                                If Mid(fldarr(i), k, 1) = "_" Then Mid(fldarr(i), k, 1) = "-"
                                If Mid(fldarr(i), k, 1) = "|" Then Mid(fldarr(i), k, 1) = ":"
                                If Mid(fldarr(i), k, 1) = Chr(0) Then Mid(fldarr(i), k, 1) = " "
                            Next
                        End If
                    Next i
                    dataarr1(j) = String.Join("~_", fldarr)
                    rst1.MoveNext()
                Loop
                RetStr = String.Join("~|", dataarr1)
            End If
            rst1.Close() : DB1.Close()
            receivedx = RetStr
        Catch ex As Exception
            CloseQuietly(rst1)
            CloseQuietly(DB1)
            receivedx = "!" + ex.Message
        End Try
    End Function

    ''' <summary>
    ''' receiverefdx works like receivedx, including the count header, the value rewriting and the
    ''' "!" error prefix, but reads PBSREF.Mdb in the same folder.
    ''' </summary>
    <WebMethod()> _
    Public Function receiverefdx(ByVal SrchSQL As String, ByVal DBLocation As String, ByVal GetRecordCount As Boolean) As String
        Dim RetStr As String = ""
        Dim DBEng1 As New DAO.DBEngine
        Dim i As Integer
        Dim fldarr, dataarr1, dataarr2 As String()
        Dim rst1 As DAO.Recordset
        Dim tmpfield1 As DAO.Field
        Dim fldcnt As Integer
        Dim DB1 As DAO.Database
        Dim RowCount As Long
        Dim BgnIndex, EndIndex As Integer
        Dim CntSQL As String
        Try
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then
                    DBLocation = "\" + DBLocation
                End If
                For i = 1 To Len(DBLocation)
                    If Mid(DBLocation, i, 1) = "." Then
                        Mid(DBLocation, i, 1) = "\"
                    End If
                Next
            End If
            If DBLocation = "" Then DBLocation = "c:\pbsvb"
            DB1 = DBEng1.OpenDatabase(DBLocation + "\PBSREF.Mdb", False, True, ";pwd=" + dbPwd)
            RowCount = 0
            If GetRecordCount = True Then
                BgnIndex = InStr(LCase(SrchSQL), "from ")
                EndIndex = InStr(LCase(SrchSQL), "order by")
                If EndIndex > 0 Then CntSQL = "Select Count (*) " + Mid(SrchSQL, BgnIndex, EndIndex - BgnIndex - 1) Else CntSQL = "Select Count (*) " + Mid(SrchSQL, BgnIndex)
                rst1 = DB1.OpenRecordset(CntSQL)
                If rst1.RecordCount > 0 Then
                    RowCount = Val(rst1.Fields(0).Value)
                End If
                rst1.Close()
            Else : RowCount = 0
            End If

            rst1 = DB1.OpenRecordset(SrchSQL)
            If rst1.RecordCount > 0 Then
                rst1.MoveFirst()
                rst1.MoveLast()
            End If
            fldcnt = rst1.Fields.Count
            Dim nRecs As Integer = rst1.RecordCount
            fldarr = New String(fldcnt) {}
            ReDim dataarr1(nRecs)
            dataarr2 = New String(fldcnt) {}
            i = 0
            For Each tmpfield1 In rst1.Fields
                fldarr(i) = tmpfield1.Name
                dataarr2(i) = tmpfield1.Name
                i += 1
            Next
            If GetRecordCount = True Then
                fldarr(0) = Trim(Str(RowCount))
            End If
            dataarr1(0) = String.Join("~_", fldarr)

            Dim j, k As Integer
            j = 0
            If rst1.RecordCount > 0 Then
                rst1.MoveFirst()
                Do Until rst1.EOF
                    j += 1
                    For i = 0 To fldcnt - 1
                        fldarr(i) = Trim(rst1.Fields(dataarr2(i)).Value & "")
                        If InStr(fldarr(i), "_") > 0 Or InStr(fldarr(i), Chr(0)) > 0 Or InStr(fldarr(i), "|") > 0 Then
                            For k = 1 To Len(fldarr(i))
                                If Mid(fldarr(i), k, 1) = "_" Then Mid(fldarr(i), k, 1) = "-"
                                If Mid(fldarr(i), k, 1) = "|" Then Mid(fldarr(i), k, 1) = ":"
                                If Mid(fldarr(i), k, 1) = Chr(0) Then Mid(fldarr(i), k, 1) = " "
                            Next
                        End If
                    Next i
                    dataarr1(j) = String.Join("~_", fldarr)
                    rst1.MoveNext()
                Loop
                RetStr = String.Join("~|", dataarr1)
            End If
            rst1.Close() : DB1.Close()
            receiverefdx = RetStr
        Catch ex As Exception
            CloseQuietly(rst1)
            CloseQuietly(DB1)
            receiverefdx = "!" + ex.Message
        End Try
    End Function

End Class
