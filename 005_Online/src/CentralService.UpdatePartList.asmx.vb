Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Data.Odbc
Imports System.Data.OleDb
Imports DAO.DBEngine
Imports DAO.DATABASE
Imports System.IO.Ports
Imports System.Net.Mail
Imports Microsoft.Win32
Imports System.xml

Partial Public Class CentralService
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Upserts PartList lines. dx rows are split on "|" and values on "_", with row 0 skipped. Each
    ''' row is keyed by list number, Reference and Lne. Returns the last list number used as text,
    ''' or "!" plus the message after rollback.
    ''' </summary>
    <WebMethod()> Public Function UpdatePartList(ByVal dx As String, ByVal DBLocation As String) As String
        Dim errflg As Integer
        Dim DX1 As New DAO.DBEngine
        errflg = 0
        Dim Info As DAO.Recordset
        Dim rsBusInfo As DAO.Recordset
        Dim PartList As DAO.Recordset
        Dim dbPbo As DAO.Database
        Dim dbVelvatix As DAO.Database
        Dim Pos As Integer
        Try
            ' Uses the same dotted-path conversion and default folder as UpdateDX.
            If (DBLocation > "" And InStr(DBLocation, "\") = 0) Then
                If (InStr(DBLocation, ".") = 0) Then DBLocation = "\" + DBLocation
                For Pos = 1 To Len(DBLocation)
                    If (Mid(DBLocation, Pos, 1) = ".") Then
                        Mid(DBLocation, Pos, 1) = "\"
                    End If
                Next
            End If
            If (DBLocation = "") Then DBLocation = "c:\pbsvb"
            dbVelvatix = DX1.OpenDatabase(DBLocation & "\VELVATIX.Mdb", False, False, "")
            dbPbo = DX1.OpenDatabase(DBLocation & "\PBO.Mdb", False, False, "")
            Info = dbVelvatix.OpenRecordset("Info")
            rsBusInfo = dbVelvatix.OpenRecordset("BusInfo")
            PartList = dbVelvatix.OpenRecordset("PartList")
            ' The PRefLine index supports the three-value Seek below.
            PartList.Index = "PRefLine"
            Dim VELVATIXDate As Object
            DX1.BeginTrans()
            ' A value of -1 records that the transaction has started, so the Catch rolls back only
            ' when BeginTrans was reached.
            errflg = -1
            Info.MoveFirst()
            ' Every saved line gets Info's Pbsdate as day/month/year text in its Date field.
            VELVATIXDate = Format(Info.Fields("Pbsdate").Value, "dd/MM/yyyy")
            Dim pData() As String
            Dim PelementData() As String
            pData = dx.Split("|")
            pData = dx.Split("|")
            Dim PartListNo As Single
            Dim Ref As String
            Dim Lne As Integer
            Dim Part As String
            Dim Desc As String
            Dim Brand As String
            Dim BarCode As String
            Dim Supplier As String
            Dim Qty As Single
            Dim Price As Double
            Dim Nett As Double
            Dim Cost As Double
            Dim ComputerName As String
            Dim i As Integer
            PartListNo = 0
            ' Each data row needs at least 13 "_" parts (indices 0 to 12). A shorter row throws,
            ' and the Catch rolls back the whole list.
            For i = 1 To pData.GetUpperBound(0)
                PelementData = pData(i).Split("_")
                ' A new list number is taken from the BusInfo counter at most once: on the first
                ' row whose number is 0 while none has been chosen yet. Example: a counter of 57
                ' gives 58, and later zero rows reuse 58. A row with a positive number switches
                ' PartListNo to that value, and later zero rows keep it.
                If ((Val(PelementData(0)) = 0) And PartListNo = 0) Then
                    If (EditRec(rsBusInfo) = False) Then
                        Throw New System.Exception("Locking Error-Edit" & rsBusInfo.Name)
                    End If
                    PartListNo = Val(rsBusInfo.Fields("PartListNo").Value & "") + 1
                    rsBusInfo.Fields("PartListNo").Value = PartListNo
                    If (UpdateRec(rsBusInfo) = False) Then
                        Throw New System.Exception("Locking Error-Update" & rsBusInfo.Name)
                    End If
                End If
                If Val(PelementData(0)) > 0 Then
                    PartListNo = Val(PelementData(0))
                End If
                Ref = PelementData(1)
                Lne = Val(PelementData(2))
                Part = PelementData(3)
                Desc = PelementData(4)
                Brand = PelementData(5)
                Supplier = PelementData(6)
                Qty = Val(PelementData(7))
                Price = Val(PelementData(8))
                Nett = Val(PelementData(9))
                BarCode = Trim(PelementData(10))
                Cost = Val(PelementData(11))
                ComputerName = PelementData(12)
                Dim ItemLimit As Integer
                ItemLimit = pData.GetUpperBound(0)
                ' An existing line is edited and a missing one is added. Every field is assigned
                ' either way, so the incoming row fully replaces the stored line.
                PartList.Seek("=", PartListNo, Ref, Lne)
                If (Not PartList.NoMatch) Then
                    If (EditRec(PartList) = False) Then
                        Throw New System.Exception("Locking Error-EditRec" & PartList.Name)
                    End If
                Else
                    If (AddNewRec(PartList) = False) Then
                        Throw New System.Exception("Locking Error-EditRec" & PartList.Name)
                    End If
                End If
                PartList.Fields("PartListNo").Value = PartListNo
                PartList.Fields("Reference").Value = Ref
                PartList.Fields("Lne").Value = Lne
                PartList.Fields("Part").Value = Part
                PartList.Fields("Description").Value = Desc
                PartList.Fields("Brand").Value = Brand
                PartList.Fields("Supplier").Value = Supplier
                PartList.Fields("Qty").Value = Qty
                PartList.Fields("Price").Value = Price
                PartList.Fields("Nett").Value = Nett
                PartList.Fields("BarCode").Value = BarCode
                PartList.Fields("Cost").Value = Cost
                PartList.Fields("Date").Value = VELVATIXDate
                PartList.Fields("ComputerName").Value = ComputerName
                If (UpdateRec(PartList) = False) Then
                    Throw New System.Exception("Locking Error-Update" & PartList.Name)
                End If
            Next i
            DX1.CommitTrans()
            rsBusInfo.Close()
            Info.Close()
            PartList.Close()
            dbVelvatix.Close()
            dbPbo.Close()
            ' Example: rows allocated list 58 give "58". A dx with no data rows gives "0".
            UpdatePartList = Trim(Str(PartListNo))
        Catch ex As Exception
            ' Rollback happens only if the transaction began; CloseQuietly is used for each
            ' object.
            If errflg = -1 Then DX1.Rollback()
            CloseQuietly(rsBusInfo)
            CloseQuietly(Info)
            CloseQuietly(PartList)
            CloseQuietly(dbVelvatix)
            CloseQuietly(dbPbo)
            UpdatePartList = "!" & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Tries a regular, non-forced Update up to five times, with attempts at RL 0 to 4 and a Delay
    ''' after each of the first four failures. It returns True on success or False once the fifth
    ''' attempt fails. Callers compare the Object result to False.
    ''' </summary>
    Private Function UpdateRec(ByVal tbl As DAO.Recordset) As Object
        Dim RL As Integer
        RL = 0
Try11: While 1 > 0
        Try
            tbl.Update(1, 0)
            UpdateRec = True
            GoTo endloop11
        Catch ex As Exception
            If RL > 3 Then
                UpdateRec = False
                GoTo endloop11
            Else
                Call Delay()
            End If
        End Try
        RL = RL + 1
    End While
endloop11:
    End Function
    ''' <summary>
    ''' Uses the same five-attempt retry with Delay as UpdateRec, applied to AddNew.
    ''' </summary>
    Private Function AddNewRec(ByVal tbl As DAO.Recordset) As Object
        Dim RL As Integer
        RL = 0
Try21: While 1 > 0
        Try
            tbl.AddNew()
            AddNewRec = True
            GoTo endloop21
        Catch ex As Exception
            If RL > 3 Then
                AddNewRec = False
                GoTo endloop21
            Else
                Call Delay()
            End If
        End Try
        RL = RL + 1
    End While
endloop21:
    End Function
    ''' <summary>
    ''' Uses the same five-attempt retry, applied to Edit, so a record locked by another user gets a
    ''' few seconds to free up.
    ''' </summary>
    Private Function EditRec(ByVal tbl As DAO.Recordset) As Object
        Dim RL As Integer
        RL = 0
Try31: While 1 > 0
        Try
            tbl.Edit()
            EditRec = True
            GoTo endloop31
        Catch ex As Exception
            If RL > 3 Then
                EditRec = False
                GoTo endloop31
            Else
                Call Delay()
            End If
        End Try
        RL = RL + 1
    End While
endloop31:
    End Function
    ''' <summary>
    ''' Uses the same five-attempt retry, applied to Delete.
    ''' </summary>
    Private Function DeleteRec(ByVal tbl As DAO.Recordset) As Object
        Dim RL As Integer
        RL = 0
Try41: While 1 > 0
        Try
            tbl.Delete()
            DeleteRec = True
            GoTo endloop41
        Catch ex As Exception
            If RL > 3 Then
                DeleteRec = False
                GoTo endloop41
            Else
                Call Delay()
            End If
        End Try
        RL = RL + 1
    End While
endloop41:
    End Function
    ''' <summary>
    ''' Spins until the whole-second part of the time of day changes, so each wait lasts between
    ''' almost nothing and one second. The thread stays busy while it waits.
    ''' </summary>
    Private Sub Delay()
        Dim start As Integer
        start = Int(Now.TimeOfDay.TotalSeconds)
timeloop:
        If start = Int(Now.TimeOfDay.TotalSeconds) Then
            GoTo timeloop
        End If
    End Sub
    ''' <summary>
    ''' Builds a "|"-joined list of up to MaxRecs matches for Part. Row 0 is a header whose first
    ''' field becomes the final count. Rows come from three sources in order: Product prefix
    ''' matches, Prodalt alternate codes, then RefPart entries for Brand. Returns "!" plus the
    ''' message on error.
    ''' </summary>
    <WebMethod()> Public Function GetRefPartsDX(ByVal Part As String, ByVal FromPart As String, ByVal Brand As String, ByVal DBLocation As String, ByVal MaxRecs As Integer) As String
        Dim lastIsDigit As Boolean
        Dim recn As Integer
        Dim DX1 As New DAO.DBEngine
        Dim DXData As String = ""
        Dim rt As String
        Dim rset As DAO.Recordset
        Dim refrset As DAO.Recordset
        Dim i As Integer
        Dim ch As String
        Dim pElementData() As String
        Dim pData() As String
        Dim doitflg As Boolean
        Dim RefDB As DAO.Database
        Dim dbVelvatix As DAO.Database
        Dim RecCnt As Integer
        Dim pStr As String
        Dim tmppart As String
        Try
            ' "." is checked before the dotted-path conversion, so it maps to the application
            ' folder instead of becoming "\".
            If (DBLocation = ".") Then DBLocation = AppDomain.CurrentDomain.BaseDirectory
            If (DBLocation > "" And InStr(DBLocation, "\") = 0) Then
                If (InStr(DBLocation, ".") = 0) Then DBLocation = "\" + DBLocation
                For i = 1 To Len(DBLocation)
                    If (Mid(DBLocation, i, 1) = ".") Then
                        Mid(DBLocation, i, 1) = "\"
                    End If
                Next
            End If
            If (DBLocation = "") Then DBLocation = "c:\pbsvb"
            ' A trailing backslash is added because the file names below are appended with no
            ' separator.
            If Right(DBLocation, 1) <> "\" Then DBLocation = DBLocation + "\"
            ' The third argument opens both databases read-only.
            RefDB = DX1.OpenDatabase(DBLocation & "pbsref.mdb", , True, "")
            dbVelvatix = DX1.OpenDatabase(DBLocation & "velvatix.mdb", , True, "")
            pElementData = New String(10) {}
            ' The array holds index 0 for the header plus up to MaxRecs result rows; it is trimmed
            ' at the end.
            pData = New String(MaxRecs) {}
            ' recn is never assigned, so the header count starts as "0" and is patched after all
            ' queries.
            pElementData(0) = Trim(Str(recn))
            pElementData(1) = "Part"
            pElementData(2) = "Desc"
            pElementData(3) = "Brand"
            pElementData(4) = "Supplier"
            pElementData(5) = "Price"
            pElementData(6) = "Cost"
            pElementData(7) = "OEM"
            pElementData(8) = "BarCode"
            pElementData(9) = "Status"
            pData(0) = String.Join("_", pElementData)
            RecCnt = 0
            tmppart = ""
            For i = 1 To Len(Part)
                ' Keeps only characters between "0" and "Z" after upper-casing, so "AB-12/3"
                ' becomes "AB123". Apostrophes fall outside that range, which is why tmppart is
                ' not quote-doubled in the queries.
                If (UCase(Mid(Part, i, 1)) >= "0" And UCase(Mid(Part, i, 1)) <= "Z") Then
                    tmppart = tmppart & Mid(Part, i, 1)
                End If
            Next
            ' If nothing is kept, the query falls back to the quote-escaped original.
            If tmppart = "" Then tmppart = Replace(Part, "'", "''")
            pStr = "Select Part,Descr,PrefSupp,Price1,LastCost,BarCode,OEM,InStkQty from Product "
            ' "*" is the Jet wildcard. A product matches when its code starts with either the raw
            ' input or the stripped input.
            pStr = pStr & "where (Part like '" & Replace(Part, "'", "''") & "*' or Part like '" & tmppart & "*')"
            If (FromPart > "") Then pStr = pStr & " and Part>'" & Replace(FromPart, "'", "''") & "'"
            pStr = pStr & " Order by Part"
            rset = dbVelvatix.OpenRecordset(pStr)
            If (rset.RecordCount > 0) Then
                ch = Right(Part, 1)
                ' When Part ends in a digit, any candidate whose next character after the typed
                ' length is also a digit is skipped. Example: Part "AB1" skips "AB12" but keeps
                ' "AB1X". lastIsDigit is never reset, so it stays set for the later queries.
                If (ch >= "0" And ch <= "9") Then lastIsDigit = True
                rset.MoveFirst()
                Do While rset.EOF = False
                    doitflg = True
                    If lastIsDigit = True And Len(rset.Fields("Part").Value) > Len(Part) Then
                        ch = Mid(rset.Fields("Part").Value, Len(Part) + 1, 1)
                        If (ch >= "0" And ch <= "9") Then doitflg = False
                    End If
                    If doitflg = True Then
                        ' Reaching MaxRecs jumps to the next query. Since RecCnt stays at MaxRecs,
                        ' the later loops exit on their first record.
                        If RecCnt >= MaxRecs Then GoTo endloop
                        RecCnt = RecCnt + 1
                        pElementData(0) = Trim(Str(RecCnt))
                        pElementData(1) = dxtrim(rset.Fields("Part").Value & "")
                        pElementData(2) = dxtrim(rset.Fields("Descr").Value & "")
                        ' Column 3 carries a source label instead of a brand for stock rows, and
                        ' column 9 carries the stock quantity.
                        pElementData(3) = " STOCK "
                        pElementData(4) = dxtrim(rset.Fields("PrefSupp").Value & "")
                        pElementData(5) = Format(Val(rset.Fields("Price1").Value & ""), "#########.#0")
                        pElementData(6) = Format(Val(rset.Fields("LastCost").Value & ""), "#########.#0")
                        pElementData(7) = dxtrim(rset.Fields("OEM").Value & "")
                        pElementData(8) = dxtrim(rset.Fields("BarCode").Value & "")
                        pElementData(9) = Format(Val(rset.Fields("InStkQty").Value & ""), "########0")
                        pData(RecCnt) = String.Join("_", pElementData)
                    End If
                    rset.MoveNext()
                Loop
            End If
endloop:
            ' Alternate codes must match exactly, on either the raw or the stripped input. This
            ' query applies no digit filter, and its OEM column carries SuppPart.
            pStr = "Select Part,SuppPart,Descr,PrefSupp,Price1,LastCost,BarCode,OEM,InStkQty from Prodalt inner Join Product on Prodalt.SuppProd=Product.Part " _
            & "where (SuppPart = '" & Replace(Part, "'", "''") & "' or SuppPart = '" & tmppart & "')"
            If (FromPart > "") Then pStr = pStr & " and Part>'" & Replace(FromPart, "'", "''") & "'"
            pStr = pStr & " Order by Part"
            rset = dbVelvatix.OpenRecordset(pStr)
            If (rset.RecordCount > 0) Then
                ch = Right(Part, 1)
                If (ch >= "0" And ch <= "9") Then lastIsDigit = True
                rset.MoveFirst()
                Do While rset.EOF = False
                    doitflg = True
                    If doitflg = True Then
                        If RecCnt >= MaxRecs Then GoTo endloop1
                        RecCnt = RecCnt + 1
                        pElementData(0) = Trim(Str(RecCnt))
                        pElementData(1) = dxtrim(rset.Fields("Part").Value & "")
                        pElementData(2) = dxtrim(rset.Fields("Descr").Value & "")
                        pElementData(3) = " STOCK-ALT "
                        pElementData(4) = dxtrim(rset.Fields("PrefSupp").Value & "")
                        pElementData(5) = Format(Val(rset.Fields("Price1").Value & ""), "#########.#0")
                        pElementData(6) = Format(Val(rset.Fields("LastCost").Value & ""), "#########.#0")
                        pElementData(7) = dxtrim(rset.Fields("SuppPart").Value & "")
                        pElementData(8) = dxtrim(rset.Fields("BarCode").Value & "")
                        pElementData(9) = Format(Val(rset.Fields("InStkQty").Value & ""), "########0")
                        pData(RecCnt) = String.Join("_", pElementData)
                    End If
                    rset.MoveNext()
                Loop
            End If
endloop1:
            ' Reference parts match by prefix on the raw Part only and must have exactly the
            ' requested Brand; their status column is the literal REF.
            pStr = "Select Part,[Desc],Brand,MfgCode,PriceA,Cost,BarCode,OEM from RefPart "
            pStr = pStr & "where Part like '" & Replace(Part, "'", "''") & "*' and Brand = '" & Replace(Brand, "'", "''") & "' Order by Part"
            refrset = RefDB.OpenRecordset(pStr)
            If (refrset.RecordCount > 0) Then
                ch = Right(Part, 1)
                If (ch >= "0" And ch <= "9") Then lastIsDigit = True
                refrset.MoveFirst()
                Do While refrset.EOF = False
                    doitflg = True
                    If lastIsDigit = True And Len(refrset.Fields("Part").Value) > Len(Part) Then
                        ch = Mid(refrset.Fields("Part").Value, Len(Part) + 1, 1)
                        If (ch >= "0" And ch <= "9") Then doitflg = False
                    End If
                    If doitflg = True Then
                        If RecCnt >= MaxRecs Then GoTo endloop2
                        RecCnt = RecCnt + 1
                        pElementData(0) = Trim(Str(RecCnt))
                        pElementData(1) = dxtrim(refrset.Fields("Part").Value & "")
                        pElementData(2) = dxtrim(refrset.Fields("Desc").Value & "")
                        pElementData(3) = dxtrim(refrset.Fields("Brand").Value & "")
                        pElementData(4) = dxtrim(refrset.Fields("MfgCode").Value & "")
                        pElementData(5) = Format(Val(refrset.Fields("PriceA").Value & ""), "#########.#0")
                        pElementData(6) = Format(Val(refrset.Fields("Cost").Value & ""), "#########.#0")
                        pElementData(7) = dxtrim(refrset.Fields("OEM").Value & "")
                        pElementData(8) = dxtrim(refrset.Fields("BarCode").Value & "")
                        pElementData(9) = "REF"
                        pData(RecCnt) = String.Join("_", pElementData)
                    End If
                    refrset.MoveNext()
                Loop
            End If
endloop2:
            ' The header's first field is replaced with the real count. The array is then cut to
            ' RecCnt + 1 entries so unused slots add no empty segments. Example: MaxRecs 50 with 3
            ' hits gives 4 segments and a header starting "3".
            pElementData = pData(0).Split("_")
            pElementData(0) = RecCnt
            pData(0) = String.Join("_", pElementData)
            ReDim Preserve pData(RecCnt)
            DXData = String.Join("|", pData)
            rset.Close()
            refrset.Close()
            RefDB.Close()
            dbVelvatix.Close()
            GetRefPartsDX = DXData
        Catch ex As System.Exception
            rt = "!" & ex.Message
            GetRefPartsDX = rt
        End Try
    End Function
End Class
