Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Math
Imports system.Text
Imports System.IO

Partial Public Class PeachDB
    ''' <summary>
    ''' Writes the text to FleName, replacing any file already there. Any exception, such as a
    ''' missing folder, is caught and dropped, so the caller gets no sign of whether the file was
    ''' written.
    ''' </summary>
    Private Sub StoreOrder(ds As String, FleName As String)
        Try
            Using newStream As New StreamWriter(FleName)
                newStream.WriteLine(ds)
            End Using
        Catch
        End Try
    End Sub
#Region " Helper Functions "
    ''' <summary>
    ''' Retries Update until it succeeds or fails five times: rtry goes 0 to 4, with a Delay between
    ''' attempts. It returns True or False boxed as Object. errorMessage is shared by all four
    ''' helpers, so callers must read it straight after a False, before another helper clears it.
    ''' </summary>
    Private Function UpdateRec(ByVal tbl As DAO.Recordset) As Object
        ' this subroutine will retry self 
        ' updates a row to the TABLE  
        Dim rtry As Integer = 0
        errorMessage = ""
l10:
        Try
            tbl.Update(DAO.UpdateTypeEnum.dbUpdateRegular, False)
            Return True
        Catch ex As Exception   ' keep retrying for a few seconds on the event of a deadly embrace
            If rtry > 3 Then errorMessage = ex.Message : Return False
            Delay()
            rtry = rtry + 1
            GoTo l10
        End Try
    End Function
    ''' <summary>
    ''' Uses the same five-attempt retry and errorMessage handling as UpdateRec. A True result
    ''' leaves the recordset in add mode until UpdateRec is called.
    ''' </summary>
    Private Function AddNewRec(ByVal tbl As DAO.Recordset) As Object
        ' this subroutine will retry self 
        ' Add a new row to the TABLE      
        Dim rtry As Integer = 0
        errorMessage = ""
l10:
        Try
            tbl.AddNew()
            Return True
        Catch ex As Exception   ' keep retrying for a few seconds on the event of a deadly embrace
            If rtry > 3 Then errorMessage = ex.Message : Return False
            Delay()
            rtry = rtry + 1
            GoTo l10
        End Try
    End Function
    ''' <summary>
    ''' Uses the same retry pattern as UpdateRec. A True result leaves the current row in edit mode
    ''' until UpdateRec is called.
    ''' </summary>
    Private Function EditRec(ByVal tbl As DAO.Recordset) As Object
        ' this subroutine will retry self 
        ' change a row in a TABLE      
        Dim rtry As Integer = 0
        errorMessage = ""
l10:
        Try
            tbl.Edit()
            Return True
        Catch ex As Exception   ' keep retrying for a few seconds on the event of a deadly embrace
            If rtry > 3 Then errorMessage = ex.Message : Return False
            Delay()
            rtry = rtry + 1
            GoTo l10
        End Try
    End Function
    ''' <summary>
    ''' Uses the same retry pattern as UpdateRec. After a delete there is no current row, so callers
    ''' must move before reading fields.
    ''' </summary>
    Private Function DeleteRec(ByVal tbl As DAO.Recordset) As Object
        ' this subroutine will retry self 
        ' delete a row in a TABLE      
        Dim rtry As Integer = 0
        errorMessage = ""
l10:
        Try
            tbl.Delete()
            Return True
        Catch ex As Exception   ' keep retrying for a few seconds on the event of a deadly embrace
            If rtry > 3 Then errorMessage = ex.Message : Return False
            Delay()
            rtry = rtry + 1
            GoTo l10
        End Try
    End Function
    ''' <summary>
    ''' Spins without sleeping until the rounded count of seconds since midnight changes. Each wait
    ''' lasts up to about one second, and it also ends when the count wraps at midnight.
    ''' </summary>
    Private Sub Delay()
        Dim t As Integer
        t = Now.TimeOfDay.TotalSeconds
        While t = CInt(Now.TimeOfDay.TotalSeconds)
        End While
    End Sub
#End Region
    ''' <summary>
    ''' Trims the text, then swaps characters in place without changing its length: "_" becomes "-",
    ''' "|" becomes ":" and Chr(0) becomes a space. For example, " a_b|c " becomes "a-b:c". A Chr(0)
    ''' at either end becomes a space that stays, because trimming runs first.
    ''' </summary>
    Private Function dxtrim(ByVal fld As String) As String

        Dim J As Integer
        Dim k As Integer
        fld = Trim(fld)
        For j = 1 To Len(fld)
            If Mid(fld, j, 1) = "_" Then
                Mid(fld, j, 1) = "-"
            End If
            If Mid(fld, j, 1) = "|" Then
                Mid(fld, j, 1) = ":"
            End If
            If Mid(fld, j, 1) = Chr(0) Then
                Mid(fld, j, 1) = " "
            End If
        Next
        Return Fld
    End Function
    ''' <summary>
    ''' Opens the database read-only and runs SrchSQL. It copies every row into one table named
    ''' SrchTbl, inside a DataSet whose name carries the row count. On any error it returns ds as it
    ''' stands: either the empty set from the declaration or a named set holding only the rows
    ''' copied so far.
    ''' </summary>
    Public Function GetDS(SrchSQL As String, db As String, SrchTbl As String) As DataSet
        ' db is filled in with the name of the pdb
        ' SrchTbl is filled in with the name of the table 
        Dim ds As New DataSet
        Dim undao As New DAO.DBEngine
        Dim SrchDs As String
        Dim msgtbl As New DataTable("ServerMessage")
        Dim SuccessCol As New DataColumn("Success", GetType(Boolean))
        Dim NoteCol As New DataColumn("Note", GetType(String))
        Dim SQLCol As New DataColumn("SQL", GetType(String))
        Dim RecordsCol As New DataColumn("Records", GetType(Integer))
        Dim fleds As DAO.Field

        Dim ftyp As Integer
        Dim colname As String
        Dim j As Integer
        Dim kdb As DAO.Recordset
        dim  pdb as DAO.Database
        Dim adr As DataRow
        Dim dxtbl As DataTable
        Dim clm As DataColumn
        Dim setcolname As Boolean
        Dim ex As Exception
        Dim m As String
        Try
            pdb = UnDao.OpenDatabase(db, , True, "")

            KDB = pdb.OpenRecordset(SrchSQL)

            ' A DAO RecordCount only counts rows already visited, so moving to the last row first
            ' makes the count, and the DataSet name, cover every row.
            If KDB.RecordCount > 0 Then
                KDB.MoveLast()
                KDB.MoveFirst()
            End If


            ' For example, 37 rows give the name "dsVELVATIX37".
            SrchDs = "dsVELVATIX" & Kdb.RecordCount.ToString
            ds = New DataSet(SrchDs)
            dxtbl = New DataTable(SrchTbl)

            For Each Fleds In KDB.Fields
                ftyp = Fleds.Type
                colname = Fleds.name
                clm = New DataColumn(colname)
                ' Date fields become DateTime; Long, Currency, Single and Double become Double;
                ' Boolean stays Boolean. Every other DAO type, Integer included, becomes String.
                clm.DataType = System.Type.GetType("System.String") ' default type
                Select Case kdb.Fields(colname).Type
                Case DAO.DataTypeEnum.dbDate
                    clm.DataType = System.Type.GetType("System.DateTime")
                Case DAO.DataTypeEnum.dbLong, DAO.DataTypeEnum.dbCurrency, DAO.DataTypeEnum.dbSingle, DAO.DataTypeEnum.dbDouble ' long, currency, single, double
                    clm.DataType = System.Type.GetType("System.Double")
                Case DAO.DataTypeEnum.dbBoolean
                    clm.DataType = System.Type.GetType("System.Boolean")
                End Select


                clm.ColumnName = colname
                dxtbl.Columns.Add(clm)
            Next
            ds.Tables.Add(dxtbl)
            j = 0
            If KDB.RecordCount > 0 Then
                KDB.MoveFirst()
                While Not KDB.EOF
                    j = j + 1
                    adr = dxtbl.NewRow
                    For Each Fleds In kDB.Fields
                        colname = Fleds.name
                        Adr(colname) = kdb.Fields(colname).Value
                    Next
                    dxtbl.Rows.Add(adr)
                    KDB.MoveNext()
                End While
            Else
            End If
            KDB.Close()
            Pdb.Close()

            Return ds
        Catch ex
            Return ds
        End Try

    End Function
    ''' <summary>
    ''' Fills rows of ds.Tables(TableName) from the database table. Each row is sought on Index1,
    ''' and on Index2 if Index1 misses, using the row's own values for the index fields. Rows with
    ''' no match are left as they are. Errors put "!" and the message into DataSetName, and ds is
    ''' still returned.
    ''' </summary>
    Public Function GetXDS(ds As DataSet, db As String, TableName As String, Index1 As String, Index2 As String) As DataSet

        ' ds has in it the datatable being passed. Index name 1 and index name two  is provided so rows can be sought
        ' indexes are segmented for complex requests 
        ' two index possiblties - usually the first is the primary index used in the global seek
        Dim Undao As New DAO.DBEngine
        Dim itm As String
        Dim j As Integer
        Dim i1 As Integer
        Dim dt As DataTable
        Dim rowfound As Integer

        Dim ex As Exception
        Dim qdb As DAO.Database
        Dim msgtbl As New DataTable("ServerMessage")
        Dim SuccessCol As New DataColumn("Success", GetType(Boolean))
        Dim NoteCol As New DataColumn("Note", GetType(String))
        Dim SQLCol As New DataColumn("SQL", GetType(String))
        Dim RecordsCol As New DataColumn("Records", GetType(Integer))
        dt = ds.Tables(TableName)
        Dim seekIndex1 As DAO.Index
        Dim seekIndex2 As DAO.Index
        Dim SeekTyp1 As Integer
        Dim SeekTyp2 As Integer
        Dim Kds As DAO.Recordset

        Dim rs As Integer
        Dim i2 As Integer
        Try
            qdb = UnDao.OpenDatabase(db, , True, "")
            Kds = qdb.OpenRecordset(TableName)
            seekIndex1 = Nothing
            seekIndex2 = Nothing
            ' Index1 must name an existing index, or the lookup throws and the call ends in the
            ' Catch. An empty Index2 means no fallback.
            seekIndex1 = qdb.TableDefs(TableName).Indexes(Index1)
            seektyp1 = seekIndex1.Fields.count
            If Index2 > "" Then
                seekIndex2 = qdb.TableDefs(TableName).Indexes(Index2)
                seekTyp2 = seekIndex2.Fields.count

            End If


            rowfound = 0
            For I1 = 0 To ds.Tables(TableName).Rows.Count - 1
                ' rowfound is reset for each row; -1 means a match was found.
                rowfound = 0
                KDs.Index = Index1
                If Trim(Index1) > "" Then
                    ' A blank value in the row's first index field skips the seek, so that row
                    ' cannot match on this index.
                    Select Case Trim(dt.Rows(i1).Item(seekIndex1.fields(0).name) & "")  > ""
                    Case True
                        Select Case SeekTyp1
                        Case 1
                            kds.Seek("=", dt.Rows(i1).Item(seekIndex1.Fields(0).name))
                        Case 2
                            ' For example, an index on Part and Area seeks with the row's Part and
                            ' Area values, in the index's field order.
                            kds.Seek("=", dt.Rows(i1).Item(seekIndex1.Fields(0).name), Dt.Rows(i1).Item(seekIndex1.fields(1).name))
                        case 3
                            kds.Seek("=", dt.Rows(i1).Item(seekIndex1.Fields(0).name), Dt.Rows(i1).Item(seekIndex1.fields(1).name),Dt.Rows(i1).Item(seekIndex1.fields(2).name))
                        End Select
                        IF Not kds.Nomatch= True then   ' on FOUND , UPDATE
                            rowfound=-1
                        End if

                    End Select
                End If
                If rowfound = 0 Then
                    If Trim(Index2) > "" Then
                        Select Case Trim(DT.Rows(I1).Item(seekIndex2.Fields(0).name) & "") > ""
                                Case True
                                    Select Case Trim(INDEX2) > ""
                                    Case True
                                        kds.index=index2
                                        Select Case SeekTyp2
                                        Case 1
                                            kds.Seek("=", dt.Rows(i1).Item(seekIndex2.Fields(0).name))
                                        Case 2
                                            kds.Seek("=", dt.Rows(i1).Item(seekIndex2.Fields(0).name), Dt.Rows(i1).Item(seekIndex2.fields(1).name))
                                        case 3
                                            kds.Seek("=", dt.Rows(i1).Item(seekIndex2.Fields(0).name), Dt.Rows(i1).Item(seekIndex2.fields(1).name),Dt.Rows(i1).Item(seekIndex2.fields(2).name))
                                        End Select
                                        IF Not kds.Nomatch= True then   ' on FOUND , UPDATE
                                            rowfound=-1
                                        end if

                                    end select
                                End Select
                    End If
                End If
                If rowfound = -1 Then
                    ' Every column in the DataTable must exist as a field of the same name in the
                    ' database table, or Fields(Itm) throws and the whole call ends in the Catch.
                    For Rs = 0 To dt.Columns.Count - 1
                        Itm = Dt.Columns(RS).ColumnName

                        Dt.Rows(i1).Item(itm) = Kds.Fields(Itm).Value
                    Next
                End If

            Next
            kds.Close()
            Qdb.Close()
            Return ds
        Catch ex
            ' Mid keeps at most 99 characters of the message, so the name is at most 100
            ' characters. Rows already filled before the error keep their new values.
            ds.DataSetName = "!" & Mid(ex.Message, 1, 99)
            return ds
        End Try
    End Function
End Class
