Partial Public Class PeachDB
    ''' <summary>
    ''' Totals InStkQty over every ProdCsgn row for CGPart; for example, rows of 3 and 2.5 give 5.5,
    ''' and no rows give 0. The return type is undeclared, so callers receive the Single as an
    ''' Object.
    ''' </summary>
    Public Function addCsgn(ByVal CGPart As String, ByVal pbsdb As DAO.Database)
        Dim prodSet As DAO.Recordset
        Dim partQuery As DAO.QueryDef
        Dim qty As Single
        partQuery = pbsdb.CreateQueryDef("", "PARAMETERS pPart Text; Select * from ProdCsgn where Part=[pPart]")
        partQuery.Parameters("pPart").Value = CGPart
        prodSet = partQuery.OpenRecordset(DAO.RecordsetTypeEnum.dbOpenSnapshot)
        qty = 0
        If prodSet.RecordCount > 0 Then
            prodSet.MoveFirst()
            Do Until prodSet.EOF
                ' Appending "" turns a Null quantity into "", which Val reads as 0.
                qty = qty + Val(prodSet.Fields("InStkQty").Value & "")
                prodSet.MoveNext()
            Loop
        End If
        prodSet.Close()
        Return qty
    End Function
    ''' <summary>
    ''' Takes the part's stock from the CsgnSet row keyed by part and warehouse when Infoset enables
    ''' consignment and names a warehouse. Otherwise it takes it from ProdSet's current record,
    ''' which the caller must have positioned. CsgnSet needs a current index keyed on part then
    ''' warehouse, because Seek passes both values.
    ''' </summary>
    Public Function calcLocalQty(ByVal Part As String, ByVal ProdSet As DAO.Recordset, ByVal Infoset As DAO.Recordset, ByVal CsgnSet As DAO.Recordset)
        Dim Qty As Single
        Dim csgnWH As String
        Qty = 0
        csgnWH = Trim(Infoset.Fields("CsgnWH").Value & "")
        If Infoset.Fields("CsgnYN").Value = False Then
            csgnWH = ""
        End If
        ' Any non-empty string sorts above "", so a blank CsgnWH, or one blanked by a false
        ' CsgnYN, sends the lookup to ProdSet.
        If csgnWH > "" Then
            CsgnSet.Seek("=", Part, csgnWH)
            If Not CsgnSet.NoMatch Then
                Qty = Val(CsgnSet.Fields("InstkQty").Value & "")
            Else
                ' A part with no row in that warehouse counts as zero stock, not as ProdSet's
                ' stock.
                Qty = 0
            End If
        Else
            Qty = Val(ProdSet.Fields("InStkQty").Value & "")
        End If
        Return Qty
    End Function
    ''' <summary>
    ''' Sets one field of the UID-matched record in dxTable of file Db, converting NewValue by the
    ''' field's type, and returns "Success" or "!" plus the error message. An unmatched UID changes
    ''' nothing and still returns "Success". Failures while opening the database or table happen
    ''' before the Try and throw to the caller.
    ''' </summary>
    Public Function UpdateUID(ByVal UID As String, ByVal Db As String, ByVal dxTable As String, ByVal DBLocation As String, ByVal FldName As String, ByVal NewValue As String) As String
        Dim imp As New DAO.DBEngine
        Dim pbsdb As DAO.Database
        Dim impSet As DAO.Recordset
        Dim i As Integer
        Dim result As String
        ' With base directory C:\app\, "./data/co1" becomes C:\app\data\co1, which then contains a
        ' backslash and skips the dotted-name step.
        If Left(DBLocation, 2) = "./" Then
            DBLocation = System.AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
            DBLocation = DBLocation.Replace("/", "\")
        End If
        ' A name without backslashes uses dots as folder separators: "pbs.co1" becomes pbs\co1,
        ' and a dotless "pbs" becomes \pbs.
        If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
            If InStr(DBLocation, ".") = 0 Then
                DBLocation = "\" & DBLocation
            End If
            For i = 1 To Len(DBLocation)
                If Mid(DBLocation, i, 1) = "." Then
                    Mid(DBLocation, i, 1) = "\"
                End If
            Next
        End If
        If DBLocation = "" Then
            DBLocation = "c:\pbsvb"
        End If
        pbsdb = imp.OpenDatabase(DBLocation & "\" & Db)
        impSet = pbsdb.OpenRecordset(dxTable)
        impSet.Index = "UID"
        Try
            impSet.Seek("=", UID)
            If Not impSet.NoMatch Then
                EditRec(impSet)
                If impSet.Fields(FldName).Type = DAO.DataTypeEnum.dbBoolean Then
                    ' Only "True", "true" or "-1" store True; "TRUE" or "1" store False.
                    If NewValue = "True" Or NewValue = "true" Or NewValue = "-1" Then
                        impSet.Fields(FldName).Value = True
                    Else
                        impSet.Fields(FldName).Value = False
                    End If
                Else
                    ' Type codes below dbText go through Val, so "12abc" stores 12 and "" stores
                    ' 0.
                    If impSet.Fields(FldName).Type < DAO.DataTypeEnum.dbText Then
                        impSet.Fields(FldName).Value = Val(NewValue)
                    Else
                        impSet.Fields(FldName).Value = Trim(NewValue)
                    End If
                End If
                UpdateRec(impSet)
            End If
            impSet.Close()
            pbsdb.Close()
            result = "Success"
        Catch ex As Exception
            impSet.Close()
            pbsdb.Close()
            result = "!" & ex.Message
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Upserts each row of ds's first table into the same-named database table by UID, editing a
    ''' match or adding a record, and copies every other column into the field with its upper-cased
    ''' name. One transaction covers all rows. Any failure, including a column with no matching
    ''' field, rolls back everything and returns "!" plus the message.
    ''' </summary>
    Public Function UpdateVELVATIXData(ByVal ds As DataSet, ByVal db As String) As String
        Dim imp As New DAO.DBEngine
        Dim i As Integer
        Dim retcode As Integer
        Dim isClosed As Boolean
        Dim lastRec As Integer
        Dim j As Integer
        Dim fld As String
        Dim dt As DataTable
        Dim tbl As String
        Dim pbsdb As DAO.Database
        Dim impSet As DAO.Recordset
        Dim cols As Integer
        retcode = 0
        isClosed = False
        dt = ds.Tables(0)
        pbsdb = imp.OpenDatabase(db)
        tbl = dt.TableName
        impSet = pbsdb.OpenRecordset(tbl)
        impSet.Index = "UID"
        Try
            ' retcode becomes -1 only after BeginTrans, so the Catch rolls back only a transaction
            ' that was started.
            imp.BeginTrans()
            retcode = -1
            lastRec = dt.Rows.Count - 1
            For i = 0 To lastRec
                impSet.Seek("=", dt.Rows.Item(i).Item("UID"))
                If Not impSet.NoMatch Then
                    If EditRec(impSet) = False Then
                        ' EditRec, AddNewRec and UpdateRec signal failure by returning False, with
                        ' details in errorMessage; throwing turns that into a rollback of the
                        ' whole batch.
                        Throw New System.Exception("Error-Edit " & impSet.Name & "-" & errorMessage)
                    End If
                Else
                    If AddNewRec(impSet) = False Then
                        Throw New System.Exception("Error-AddNew " & impSet.Name & "-" & errorMessage)
                    End If
                End If
                cols = dt.Columns.Count - 1
                For j = 0 To cols
                    fld = UCase$(dt.Columns.Item(j).ColumnName)
                    If fld <> "UID" Then
                        If impSet.Fields(fld).Type = DAO.DataTypeEnum.dbText Then
                            If IsDBNull(dt.Rows.Item(i).Item(fld)) OrElse Trim(dt.Rows.Item(i).Item(fld)) = "" Then
                                impSet.Fields(fld).Value = DBNull.Value
                            Else
                                ' Truncation comes before trimming: with Size 5, "  abcdefg"
                                ' becomes "  abc", then "abc".
                                impSet.Fields(fld).Value = Trim(Left$(dt.Rows.Item(i).Item(fld), impSet.Fields(fld).Size) & "")
                            End If
                        Else
                            If impSet.Fields(fld).Type = DAO.DataTypeEnum.dbDate Then
                                ' A value that is not a date leaves the field as it was.
                                If IsDate(dt.Rows.Item(i).Item(fld)) Then
                                    impSet.Fields(fld).Value = dt.Rows.Item(i).Item(fld)
                                End If
                            Else
                                ' Other types are set only when the value is non-blank, so blank
                                ' numbers are not zeroed.
                                If dt.Rows.Item(i).Item(fld) > "" Then
                                    impSet.Fields(fld).Value = dt.Rows.Item(i).Item(fld)
                                End If
                            End If
                        End If
                    End If
                Next
                If UpdateRec(impSet) = False Then
                    Throw New System.Exception("Error-Update " & impSet.Name & "-" & errorMessage)
                End If
            Next
            imp.CommitTrans()
            impSet.Close()
            pbsdb.Close()
            UpdateVELVATIXData = "Success"
        Catch ex As Exception
            If retcode = -1 Then
                imp.Rollback()
            End If
            pbsdb.Close()
            UpdateVELVATIXData = "!" & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Does the same transactional upsert as UpdateVELVATIXData, but Long, Currency, Single and
    ''' Double fields take Val of the cell, so "" stores 0 and "12.5kg" stores 12.5. On failure it
    ''' also closes the recordset.
    ''' </summary>
    Public Function UpdateDS(ByVal ds As DataSet, ByVal db As String) As String
        Dim imp As New DAO.DBEngine
        Dim i As Integer
        Dim retcode As Integer
        ' dbOpen is a class member rather than a local, so calls sharing one PeachDB instance
        ' share this flag.
        dbOpen = False
        Dim isClosed As Boolean
        Dim lastRec As Integer
        Dim j As Integer
        Dim fld As String
        Dim dt As DataTable
        Dim tbl As String
        Dim pbsdb As DAO.Database
        Dim impSet As DAO.Recordset
        Dim cols As Integer
        retcode = 0
        isClosed = False
        dt = ds.Tables(0)
        pbsdb = imp.OpenDatabase(db)
        tbl = dt.TableName
        impSet = pbsdb.OpenRecordset(tbl)
        impSet.Index = "UID"
        dbOpen = True
        Try
            imp.BeginTrans()
            retcode = -1
            lastRec = dt.Rows.Count - 1
            For i = 0 To lastRec
                impSet.Seek("=", dt.Rows.Item(i).Item("UID"))
                If Not impSet.NoMatch Then
                    If EditRec(impSet) = False Then
                        Throw New System.Exception("Error-Edit " & impSet.Name & "-" & errorMessage)
                    End If
                Else
                    If AddNewRec(impSet) = False Then
                        Throw New System.Exception("Error-AddNew " & impSet.Name & "-" & errorMessage)
                    End If
                End If
                cols = dt.Columns.Count - 1
                For j = 0 To cols
                    fld = UCase$(dt.Columns.Item(j).ColumnName)
                    If fld <> "UID" Then
                        If impSet.Fields(fld).Type = DAO.DataTypeEnum.dbText Then
                            If Trim(dt.Rows.Item(i).Item(fld) & "") = "" Then
                                impSet.Fields(fld).Value = DBNull.Value
                            Else
                                impSet.Fields(fld).Value = Trim(Left$(dt.Rows.Item(i).Item(fld), impSet.Fields(fld).Size) & "")
                            End If
                        Else
                            If impSet.Fields(fld).Type = DAO.DataTypeEnum.dbLong Or _
                                impSet.Fields(fld).Type = DAO.DataTypeEnum.dbCurrency Or _
                                impSet.Fields(fld).Type = DAO.DataTypeEnum.dbSingle Or _
                                impSet.Fields(fld).Type = DAO.DataTypeEnum.dbDouble Then
                                impSet.Fields(fld).Value = Val(dt.Rows.Item(i).Item(fld) & "")
                            Else
                                If impSet.Fields(fld).Type = DAO.DataTypeEnum.dbDate Then
                                    If IsDate(dt.Rows.Item(i).Item(fld)) Then
                                        impSet.Fields(fld).Value = dt.Rows.Item(i).Item(fld)
                                    End If
                                Else
                                    If dt.Rows.Item(i).Item(fld) > "" Then
                                        impSet.Fields(fld).Value = dt.Rows.Item(i).Item(fld)
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
                If UpdateRec(impSet) = False Then
                    Throw New System.Exception("Error-Update " & impSet.Name & "-" & errorMessage)
                End If
            Next
            imp.CommitTrans()
            impSet.Close()
            pbsdb.Close()
            UpdateDS = "Success"
        Catch ex As Exception
            If retcode = -1 Then
                imp.Rollback()
            End If
            If dbOpen Then
                impSet.Close()
                pbsdb.Close()
            End If
            UpdateDS = "!" & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Runs the SQL unchanged and returns "Success" or "!" plus the message. The Finally closes the
    ''' database on both paths, but a failure to open it is thrown to the caller.
    ''' </summary>
    Public Function UpdatePBSSQL(ByVal SQL As String, ByVal db As String) As String
        Dim imp As New DAO.DBEngine
        Dim pbsdb As DAO.Database
        pbsdb = imp.OpenDatabase(db)
        Try
            pbsdb.Execute(SQL)
            UpdatePBSSQL = "Success"
        Catch ex As Exception
            UpdatePBSSQL = "!" & ex.Message
        Finally
            pbsdb.Close()
        End Try
    End Function
    ''' <summary>
    ''' Parses dx into a table of string columns: "~|" splits records, "~_" splits fields, and the
    ''' first record names the columns. Each record's leading piece is skipped, so "~_A~_B~|~_1~_2"
    ''' gives columns A and B with one row, A="1" and B="2". Extra fields beyond the header throw,
    ''' and missing ones stay DBNull.
    ''' </summary>
    Public Function fnCreateDataTable(ByVal dx As String) As DataTable
        Dim i As Integer
        Dim j As Integer
        Dim dr As DataRow
        Dim dt As DataTable
        Dim recordSep As String
        Dim fieldSep As String
        Dim stampline As String
        Dim recs() As String
        Dim flds() As String
        Dim aux() As String
        stampline = Chr(149)
        fieldSep = Chr(151)
        recordSep = Chr(155)
        ' "~~" is replaced first so that its second "~" cannot pair with a following "_" or "|"
        ' and become a separator.
        dx = dx.Replace("~~", stampline)
        dx = dx.Replace("~_", fieldSep)
        dx = dx.Replace("~|", recordSep)
        recs = dx.Split(recordSep)
        flds = recs(0).Split(fieldSep)
        dt = New DataTable("dt")
        For i = 1 To flds.Length - 1
            dt.Columns.Add(flds(i), System.Type.GetType("System.String"))
        Next
        For i = 1 To recs.Length - 1
            aux = recs(i).Split(fieldSep)
            dr = dt.NewRow()
            For j = 1 To aux.Length - 1
                dr(flds(j)) = Trim(aux(j) & "")
            Next
            dt.Rows.Add(dr)
        Next
        Return dt
    End Function
    ''' <summary>
    ''' Replaces single characters only, overwriting each match with the first character of
    ''' strReplace. For example, ("a.b.c", ".", "\") gives "a\b\c". A strFind longer than one
    ''' character never matches.
    ''' </summary>
    Public Function strReplaceAll(ByVal str As String, ByVal strFind As String, ByVal strReplace As String) As String
        Dim i As Integer
        For i = 1 To Len(str)
            If Mid(str, i, 1) = strFind Then
                Mid(str, i, 1) = strReplace
            End If
        Next
        Return str
    End Function
    ''' <summary>
    ''' Writes ProgressCount for TaskID to the Status table of Progress.mdb, adding a row for a new
    ''' task, and returns True. If the stored value is -1, the cancel mark written by
    ''' DisplayProgress, it is reset to 0 and the function returns False instead.
    ''' </summary>
    Private Function UpdateProgress(ByVal TaskID As String, ByVal ProgressCount As Single) As Boolean
        Dim prog As New DAO.DBEngine
        Dim db As DAO.Database
        Dim set1 As DAO.Recordset
        db = prog.OpenDatabase(System.AppDomain.CurrentDomain.BaseDirectory & "Progress.mdb", False, False, ";pwd=DB_PASSWORD_PLACEHOLDER;")
        set1 = db.OpenRecordset("Status")
        set1.Index = "TaskID"
        set1.Seek("=", TaskID)
        Try
            If Not set1.NoMatch Then
                ' The text "-1" converts to the number -1. A Null count reads as "", fails that
                ' conversion and reaches the Catch, which returns True without writing.
                If LCase(set1.Fields("ProgressCount").Value & "") = -1 Then
                    EditRec(set1)
                    set1.Fields("ProgressCount").Value = 0
                    UpdateRec(set1)
                    Return False
                End If
                EditRec(set1)
            Else
                AddNewRec(set1)
                set1.Fields("TaskID").Value = TaskID
            End If
            set1.Fields("ProgressCount").Value = ProgressCount
            UpdateRec(set1)
            Return True
        Catch ex As Exception
            Return True
        Finally
            set1.Close()
            db.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns the stored ProgressCount as trimmed text, "" for an unknown task, or "!" plus an
    ''' error. With CancelTask set it then writes -1, which the next UpdateProgress call reports as
    ''' a cancel; the value returned is the one read before that write.
    ''' </summary>
    Private Function DisplayProgress(ByVal TaskID As String, ByVal CancelTask As Boolean) As Object
        Dim prog As New DAO.DBEngine
        Dim progressCount As String
        Dim db As DAO.Database
        Dim set1 As DAO.Recordset
        db = prog.OpenDatabase(System.AppDomain.CurrentDomain.BaseDirectory & "Progress.mdb", False, False, ";pwd=DB_PASSWORD_PLACEHOLDER;")
        set1 = db.OpenRecordset("Status")
        set1.Index = "TaskID"
        set1.Seek("=", TaskID)
        Try
            If Not set1.NoMatch Then
                progressCount = Trim(set1.Fields("ProgressCount").Value & "")
                If CancelTask Then
                    EditRec(set1)
                    set1.Fields("ProgressCount").Value = -1
                    UpdateRec(set1)
                End If
            Else
                progressCount = ""
            End If
        Catch ex As Exception
            set1.Close()
            db.Close()
            Return "!" & ex.Message
        End Try
        set1.Close()
        db.Close()
        Return progressCount
    End Function
End Class
