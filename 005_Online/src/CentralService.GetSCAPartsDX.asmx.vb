Imports System.Web.Services
Imports System.Web
Imports System.Data.OleDb
Imports DAO


Partial Public Class CentralService
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Looks up parts whose code starts with Part, first in a SQL Server product/inventory/pricing
    ''' join and then in the local Pricing.mdb for Brand, with both sharing one MaxRecs limit. The
    ''' reply is "|"-joined records of "_"-joined fields. Record 0 is a header whose first field
    ''' holds the number of records found. Any exception returns "!" plus its message.
    ''' </summary>
    <WebMethod()> _
    Public Function GetSCAPartsDX(ByVal Part As String, ByVal FromPart As String, ByVal Brand As String, ByVal DBLocation As String, ByVal ProductIP As String, ByVal MaxRecs As Integer) As String
        Dim sResults As String = ""
        Dim dsInfo As New DataSet
        Try
            Dim myCmd As New OleDbCommand
            Dim myCon, mycon1 As OleDbConnection
            Dim sCon, sCon1, sSQL As String
            Dim myDA, myDA1 As OleDbDataAdapter
            Dim dx() As String
            Dim rec() As String

            Dim bFirstDigitNum As Boolean
            Dim bMatch As Boolean
            Dim i, iCounter As Integer
            Dim lstr, SQlServerInstance, SqlDatabase As String


            ' correct database location
            If Left(DBLocation, 2) = "./" Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                For i = 1 To Len(DBLocation)
                    If Mid(DBLocation, i, 1) = "/" Then Mid(DBLocation, i, 1) = "\"

                Next
            End If
            If DBLocation = "" Then DBLocation = AppDomain.CurrentDomain.BaseDirectory
            ' A location with no backslash is a dotted name: dots become backslashes, and a name
            ' with no dot gets a leading backslash.
            If InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
                For i = 1 To Len(DBLocation)
                    If Mid(DBLocation, i, 1) = "." Then Mid(DBLocation, i, 1) = "\"
                Next
            End If
            ' A trailing backslash is ensured so "Pricing.mdb" can be appended directly.
            If Right(DBLocation, 1) <> "\" Then DBLocation = DBLocation & "\"


            ' rec(10) gives 11 slots but only 0–9 are filled, so every joined record ends with an
            ' empty field after a trailing "_". dx gets MaxRecs + 1 slots: one for the header and
            ' one per result.
            ReDim rec(10)
            ReDim dx(MaxRecs)
            ' iCounter is still 0 here, and the header count is rewritten once both searches are
            ' done.
            rec(0) = Trim(Str(iCounter))
            rec(1) = "Part"
            rec(2) = "Desc"
            rec(3) = "Brand"
            rec(4) = "Supplier"
            rec(5) = "Price"
            rec(6) = "Cost"
            rec(7) = "OEM"
            rec(8) = "BarCode"
            rec(9) = "Status"
            dx(0) = Join(rec, "_")
            iCounter = 0

            ' DEVHOST selects the SQLEXPRESS named instance and the scaSQL catalog. Any other host
            ' uses its default instance and the store catalog. Port 1433 is always appended, e.g.
            ' "DEVHOST\SQLEXPRESS,1433".
            If ProductIP = "DEVHOST" Then
                SQlServerInstance = "\SQLEXPRESS"
                SqlDatabase = "scaSQL"
            Else
                SQlServerInstance = ""
                SqlDatabase = "store"
            End If


            ' The builder sets Data Source and Initial Catalog as separate keys instead of pasting
            ' ProductIP into the string.
            Dim csb As New System.Data.Common.DbConnectionStringBuilder With {.ConnectionString = "Provider=SQLOLEDB;Network Library=DBMSSOCN;user id=store;password=YOUR_PASSWORD;"}
            csb("Data Source") = ProductIP + SQlServerInstance + ",1433"
            csb("Initial Catalog") = SqlDatabase
            sCon = csb.ConnectionString

            myCon = New OleDbConnection(sCon)
            ' OLE DB parameters are positional, so values must be added in the same order as the
            ' "?" marks: the LIKE prefix first, then FromPart. With FromPart set, only codes
            ' sorting strictly after it are returned. MaxRecs is also the TOP count.
            sSQL = "Select top " & MaxRecs & " * from R1POS_PRODUCT_DETAILS inner Join "
            sSQL = sSQL & "(R1POS_INVENTORY_DETAILS INNER JOIN R1POS_PRICING_DETAILS ON R1POS_INVENTORY_DETAILS.PLU=R1POS_PRICING_DETAILS.PLU) "
            sSQL = sSQL & "ON R1POS_PRODUCT_DETAILS.PLU=R1POS_INVENTORY_DETAILS.PLU "
            sSQL = sSQL & " where R1POS_PRODUCT_DETAILS.SEARCHCODE1 like ?"
            If FromPart > "" Then sSQL = sSQL & " and R1POS_PRODUCT_DETAILS.SEARCHCODE1 >?"
            sSQL = sSQL & " Order By R1POS_PRODUCT_DETAILS.SEARCHCODE1"
            myDA = New OleDbDataAdapter(sSQL, myCon)
            myDA.SelectCommand.Parameters.AddWithValue("@Part", Part & "%")
            If FromPart > "" Then myDA.SelectCommand.Parameters.AddWithValue("@FromPart", FromPart)
            dsInfo.Clear()
            ' Fill opens and closes the connection itself, and the rows land in table "tbl", which
            ' is Tables(0).
            myDA.Fill(dsInfo, "tbl")
            If dsInfo.Tables(0).Rows.Count > 0 Then
                ' When Part ends in a digit, a code that continues with another digit straight
                ' after the prefix is skipped. So "AB1" keeps "AB1X" but drops "AB12".
                lstr = Right(Part, 1)
                If lstr >= "0" And lstr <= "9" Then bFirstDigitNum = True

                For i = 0 To dsInfo.Tables(0).Rows.Count - 1
                    bMatch = True
                    If bFirstDigitNum And Len(dsInfo.Tables(0).Rows(i).Item("SEARCHCODE1")) > Len(Part) Then
                        lstr = Mid(dsInfo.Tables(0).Rows(i).Item("SEARCHCODE1"), Len(Part) + 1, 1)
                        If lstr >= "0" And lstr <= "9" Then bMatch = False
                    End If

                    If bMatch Then
                        ' The counter is shared with the Pricing.mdb search, so local rows only
                        ' fill the slots left over here.
                        If iCounter >= MaxRecs Then Exit For
                        iCounter = iCounter + 1
                        rec(0) = Trim(Str(iCounter))
                        rec(1) = dxtrim(dsInfo.Tables(0).Rows(i).Item("SEARCHCODE1") & "")
                        rec(2) = dxtrim(dsInfo.Tables(0).Rows(i).Item("LDESCR") & "")
                        ' Brand is fixed to "SCA" and Cost is blank. Price comes from RETAIL2, and
                        ' the OEM, BarCode and Status slots receive PLU, DCQTYONHAND and QTYONHAND
                        ' respectively.
                        rec(3) = "SCA"
                        rec(4) = dxtrim(dsInfo.Tables(0).Rows(i).Item("SUPPLIER") & "")
                        rec(5) = Format(Val(dsInfo.Tables(0).Rows(i).Item("RETAIL2") & ""), "#########.#0")
                        rec(6) = " "
                        rec(7) = dxtrim(dsInfo.Tables(0).Rows(i).Item("PLU") & "")
                        rec(8) = dxtrim(dsInfo.Tables(0).Rows(i).Item("DCQTYONHAND") & "")
                        rec(9) = Format(Val(dsInfo.Tables(0).Rows(i).Item("QTYONHAND") & ""), "#######0")
                        dx(iCounter) = Join(rec, "_")
                    End If
                Next
            End If

            ' The second source is the Jet Pricing.mdb in DBLocation, matched on the same prefix
            ' and on Brand exactly.
            Dim csb1 As New System.Data.Common.DbConnectionStringBuilder With {.ConnectionString = "Provider=Microsoft.JET.OLEDB.4.0;"}
            csb1("data source") = DBLocation + "Pricing.mdb"
            sCon1 = csb1.ConnectionString
            mycon1 = New OleDbConnection(sCon1)
            sSQL = "Select Part,[Desc],Brand,Supplier,RefPrice,Price,SPCode,BarCode from Pricing "
            sSQL = sSQL & "where Part like ? and Brand = ? Order by Part"
            myDA1 = New OleDbDataAdapter(sSQL, mycon1)
            myDA1.SelectCommand.Parameters.AddWithValue("@Part", Part & "%")
            myDA1.SelectCommand.Parameters.AddWithValue("@Brand", Brand & "")
            ' Clear empties the rows but keeps table "tbl", so Fill adds the Pricing columns to it
            ' and Tables(0) now holds only Pricing rows.
            dsInfo.Clear()
            myDA1.Fill(dsInfo, "tbl")
            If dsInfo.Tables(0).Rows.Count > 0 Then
                ' Applies the same digit rule as above, this time to Pricing.Part.
                lstr = Right(Part, 1)
                If lstr >= "0" And lstr <= "9" Then bFirstDigitNum = True

                For i = 0 To dsInfo.Tables(0).Rows.Count - 1
                    bMatch = True
                    If bFirstDigitNum And Len(dsInfo.Tables(0).Rows(i).Item("Part")) > Len(Part) Then
                        lstr = Mid(dsInfo.Tables(0).Rows(i).Item("Part"), Len(Part) + 1, 1)
                        If lstr >= "0" And lstr <= "9" Then bMatch = False
                    End If

                    If bMatch Then
                        If iCounter >= MaxRecs Then Exit For
                        iCounter = iCounter + 1
                        rec(0) = Trim(Str(iCounter))
                        rec(1) = dxtrim(dsInfo.Tables(0).Rows(i).Item("Part") & "")
                        rec(2) = dxtrim(dsInfo.Tables(0).Rows(i).Item("Desc") & "")
                        rec(3) = dxtrim(dsInfo.Tables(0).Rows(i).Item("Brand") & "")
                        rec(4) = dxtrim(dsInfo.Tables(0).Rows(i).Item("Supplier") & "")
                        ' RefPrice goes to the Price slot and Price to the Cost slot, SPCode fills
                        ' OEM, and Status is blank.
                        rec(5) = Format(Val(dsInfo.Tables(0).Rows(i).Item("RefPrice") & ""), "#########.#0")
                        rec(6) = Format(Val(dsInfo.Tables(0).Rows(i).Item("Price") & ""), "#########.#0")
                        rec(7) = dxtrim(dsInfo.Tables(0).Rows(i).Item("SPCode") & "")
                        rec(8) = dxtrim(dsInfo.Tables(0).Rows(i).Item("BarCode") & "")
                        rec(9) = " "
                        dx(iCounter) = Join(rec, "_")
                    End If
                Next
            End If

            ' The header's first field becomes the final count, and the array is cut to the header
            ' plus the found records. MaxRecs 20 with 7 matches leaves 8 entries, with the header
            ' starting "7_Part".
            rec = dx(0).Split("_"c)
            rec(0) = iCounter
            dx(0) = Join(rec, "_")
            ReDim Preserve dx(iCounter)
            sResults = Join(dx, "|")
            Return sResults

        Catch ex As Exception
            Return "!" & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Trims a value and replaces the separator characters: "_" becomes "-", "|" becomes ":" and
    ''' Chr(0) becomes a space. So "A_B|C" becomes "A-B:C", and a value cannot split a record.
    ''' </summary>
    Private Function dxtrim(ByVal fld As String) As String
        fld = Trim(fld)
        For a = 1 To Len(fld)
            If Mid$(fld, a, 1) = "_" Then Mid$(fld, a, 1) = "-"
            If Mid$(fld, a, 1) = "|" Then Mid$(fld, a, 1) = ":"
            If Mid$(fld, a, 1) = Chr(0) Then Mid$(fld, a, 1) = " "
        Next
        Return fld
    End Function
    ''' <summary>
    ''' Replaces each field after the first in every "|"-separated token with a one-letter status
    ''' for that part number. N means nothing matches, and P means Product (or, failing that,
    ''' ProdAlt) has the part but none is in stock. Q means a matching part has stock, and R means
    ''' only the RefPart table of pbsref.mdb has it for Brand. Any failure returns "!" plus the
    ''' message.
    ''' </summary>
    <WebMethod()> _
    Public Function GetPartQty(ByVal dx As String, ByVal Brand As String, ByVal DBLocation As String) As String
        Dim dbengine As DAO.DBEngine = New DAO.DBEngineClass
        Dim rsRes, rsRef As DAO.Recordset
        Dim i As Integer
        Dim sChar1 As String
        Dim Token(), BaseT(), sCurTest As String
        Dim bFirstDigitNum As Boolean
        Dim bMatch As Boolean
        Dim dbpbs, dbpbsref As DAO.Database
        Dim sSQL, sCurT As String
        Dim j As Integer
        Dim sSource As String
        Try
            ' "." means the application folder, and other bare names follow the dotted-name rule.
            ' A trailing backslash is ensured before file names are appended.
            If DBLocation = "." Then DBLocation = AppDomain.CurrentDomain.BaseDirectory
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
                For j = 1 To Len(DBLocation)
                    If Mid(DBLocation, j, 1) = "." Then Mid(DBLocation, j, 1) = "\"
                Next
            End If
            If DBLocation = "" Then DBLocation = "c:\pbsvb"
            If Right(DBLocation, 1) <> "\" Then DBLocation = DBLocation & "\"

            dbpbsref = dbengine.OpenDatabase(DBLocation & "pbsref.mdb", , True, "")
            dbpbs = dbengine.OpenDatabase(DBLocation & "velvatix.mdb", , True, "")
            Token = dx.Split("|"c)

            For j = 0 To Token.GetUpperBound(0)
                BaseT = Token(j).Split("_"c)

                ' Starting at 1 leaves field 0 of each token as it was.
                For i = 1 To BaseT.GetUpperBound(0)
                    sCurT = BaseT(i)
                    sCurTest = ""
                    ' sCurTest keeps only characters from "0" to "Z" in comparison order, so "AB
                    ' 12" becomes "AB12". Both forms are tried in every query.
                    For a = 1 To Len(sCurT)
                        If Mid(sCurT, a, 1) >= "0" And Mid(sCurT, a, 1) <= "Z" Then sCurTest = sCurTest & Mid(sCurT, a, 1)
                    Next


                    sSource = "N"
                    bFirstDigitNum = False
                    ' Only fields sorting after "." are looked up; the others keep their text
                    ' rather than getting a status.
                    If sCurT > "." Then
                        ' Jet's "*" wildcard makes this a prefix search on either form.
                        sSQL = "Select * from Product where (Part like '" & Replace(sCurT, "'", "''") & "*' or Part like '" & sCurTest & "*')"
                        rsRes = dbpbs.OpenRecordset(sSQL)
                        If rsRes.RecordCount > 0 Then
                            sSource = "P"
                            sChar1 = Mid(sCurT, Len(sCurT), 1)
                            If sChar1 >= "0" And sChar1 <= "9" Then bFirstDigitNum = True

                            rsRes.MoveFirst()
                            Do While Not rsRes.EOF
                                bMatch = True
                                ' Applies the same digit rule as GetSCAPartsDX: a part ending in a
                                ' digit does not match a longer code with another digit right
                                ' after it. Q needs a matching row with stock above 0.
                                If bFirstDigitNum And Len(rsRes.Fields("Part").Value) > Len(sCurT) Then
                                    sChar1 = Mid(rsRes.Fields("Part").Value, Len(sCurT) + 1, 1)
                                    If sChar1 >= "0" And sChar1 <= "9" Then bMatch = False
                                End If
                                If Val(rsRes.Fields("InStkQty").Value & "") > 0 And bMatch Then
                                    sSource = "Q"
                                    Exit Do
                                End If
                                rsRes.MoveNext()
                            Loop
                        End If
                        rsRes.Close()

                        If sSource = "N" Then
                            ' The supplier part table is tried only when Product had no prefix
                            ' hit. It needs an exact SuppPart match, and the digit rule is not
                            ' applied.
                            sSQL = "Select Part,InstkQty from ProdAlt inner Join product on Prodalt.SuppProd=Product.Part where (SuppPart = '" & Replace(sCurT, "'", "''") & "' or SuppPart = '" & sCurTest & "')"
                            rsRes = dbpbs.OpenRecordset(sSQL)
                            If rsRes.RecordCount > 0 Then
                                sSource = "P"
                                rsRes.MoveFirst()
                                Do While Not rsRes.EOF
                                    If Val(rsRes.Fields("InStkQty").Value & "") > 0 Then
                                        sSource = "Q"
                                        Exit Do
                                    End If
                                    rsRes.MoveNext()
                                Loop
                            End If
                            rsRes.Close()
                        End If

                        If sSource = "N" Then
                            ' bFirstDigitNum is only set when the Product query returned rows;
                            ' otherwise the digit rule excludes nothing in this step.
                            sSQL = "Select * from RefPart where (Part like '" & Replace(sCurT, "'", "''") & "*' or Part like '" & sCurTest & "*') and brand='" & Replace(Brand, "'", "''") & "'"
                            rsRef = dbpbsref.OpenRecordset(sSQL)
                            If rsRef.RecordCount > 0 Then
                                rsRef.MoveFirst()
                                Do While Not rsRef.EOF
                                    bMatch = True
                                    If bFirstDigitNum And Len(rsRef.Fields("Part").Value) > Len(sCurT) Then
                                        sChar1 = Mid(rsRef.Fields("Part").Value, Len(sCurT) + 1, 1)
                                        If sChar1 >= "0" And sChar1 <= "9" Then bMatch = False
                                    End If
                                    If bMatch Then
                                        sSource = "R"
                                        Exit Do
                                    End If
                                    rsRef.MoveNext()
                                Loop
                            End If
                            rsRef.Close()
                        End If
                        ' Writes the status back, and the token is re-joined once all its fields
                        ' are done.
                        BaseT(i) = sSource
                    End If

                Next
                Token(j) = Join(BaseT, "_")
            Next
            dx = Join(Token, "|")
            dbpbsref.Close()
            dbpbs.Close()
            Return dx

        Catch ex As Exception
            CloseQuietly(dbpbs)
            CloseQuietly(dbpbsref)
            Return "!" & ex.Message
        End Try
    End Function
End Class
