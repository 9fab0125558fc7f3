Imports System.Web.Services
Imports System.Xml.Serialization
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Data.SqlServerCe
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Web.HttpServerUtility
Imports CrystalDecisions
Imports CrystalDecisions.CrystalReports
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.Shared
Imports System.Data.Odbc

Partial Public Class Online
    Inherits System.Web.Services.WebService

    <WebMethod()> _
    Public Function GetPartAndRefDX(ByVal PartSQL As String, ByVal RefSQL As String, ByVal DBLocation As String, ByVal MaxRecs As Integer) As String

        'need this table to work
        '([Part] , oem, [Descr] , price1, price2, price3, price4, currcost, [BarCode] ,[PackSize] ,[PrefSupp] ,[GrpCode] ,[SubGroup],[Codefield],[InStkQty],[CustOrdQty],[BkOrdQty]
        ' )
        Dim dbEng As New DAO.DBEngineClass
        Dim retVal As String = ""
        ' When PartSQL is empty both queries are replaced with fixed queries of at most 100 rows
        ' each; a non-empty PartSQL leaves RefSQL exactly as the caller passed it, even if RefSQL
        ' is empty.
        If PartSQL = "" Then
            PartSQL = "Select top 100 " _
                    & "Part,OEM,[Descr],Price1,Price2,Price3,Price4,CurrCost,BarCode,PackSize,PrefSupp,GrpCode,SubGroup,Codefield,InStkQty,CustOrdQty,BkOrdQty" _
                    & " from Product where Part >'.' " _
                    & " and Codefield = 'PERMATEX' " _
                    & " Order By Part"
            RefSQL = "Select top 100 " _
                    & "Part,OEM,[Desc],PriceA,PriceB,PriceC,PriceD,Cost,BarCode,PackSize,[Group],SubGroup,MfgCode,Brand" _
                    & " from RefPart where Part >'.' " _
                    & " and Brand = 'PERMATEX' " _
                    & " Order By Part"


        End If

        Dim refDB As DAO.Database = Nothing
        Dim velvatixDB As DAO.Database = Nothing
        Dim sRs As DAO.Recordset = Nothing
        Dim rRs As DAO.Recordset = Nothing

        Try

            ' Normalises DBLocation to a folder path ending in a backslash. "." means the
            ' application base directory, and "./data/x" becomes the base directory plus "data\x".
            If DBLocation = "." Then
                DBLocation = System.AppDomain.CurrentDomain.BaseDirectory
            End If
            If Left(DBLocation, 2) = "./" Then
                DBLocation = System.AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            ' A name with no backslash is treated as a dotted path. "c.pbsvb" becomes "c\pbsvb",
            ' and "pbsvb" with no dot becomes "\pbsvb", a folder at the root of the current drive.
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
                For i = 1 To Len(DBLocation)
                    If Mid(DBLocation, i, 1) = "." Then Mid(DBLocation, i, 1) = "\"
                Next i
            End If

            ' An empty location falls back to c:\pbsvb. The trailing backslash added next is
            ' needed because the file names are appended directly.
            If DBLocation = "" Then DBLocation = "c:\pbsvb"
            If Right(DBLocation, 1) <> "\" Then DBLocation = DBLocation & "\"

            ' Both databases are opened non-exclusive and read-only. Products come from
            ' velvatix.mdb and reference parts from pbsref.mdb.
            refDB = dbEng.OpenDatabase(DBLocation & "pbsref.mdb", False, True, ";pwd=" & dbPwd)
            velvatixDB = dbEng.OpenDatabase(DBLocation & "velvatix.mdb", False, True, ";pwd=" & dbPwd)

            'create return array
            '([Part] , oem, [Descr] , price1, price2, price3, price4, currcost, [BarCode] ,[PackSize] ,[PrefSupp] ,[GrpCode] ,[SubGroup],[Codefield],[InStkQty],[CustOrdQty],[BkOrdQty]
            Dim retTag(17) As String
            ' Slot 0 holds the header row and slots 1..MaxRecs hold records, so both loops stop
            ' once y reaches MaxRecs. retTag has 18 slots but only 0 to 16 are filled, so every
            ' joined row ends with an empty last field.
            Dim retRecs(MaxRecs) As String

            retTag(0) = "RecordCount"
            retTag(1) = "Part"
            retTag(2) = "Description"
            retTag(3) = "Brand"
            retTag(4) = "Supplier"
            retTag(5) = "Price"
            retTag(6) = "Cost"
            retTag(7) = "OEM"
            retTag(8) = "BarCode"
            retTag(9) = "Status"
            retTag(10) = "PackSize"
            retTag(11) = "Price1"
            retTag(12) = "Price2"
            retTag(13) = "Price3"
            retTag(14) = "Price4"
            retTag(15) = "GrpCode"
            retTag(16) = "SubGroup"

            retRecs(0) = String.Join("~_", retTag)

            'first get the product details
            Dim y As Integer = 0
            Dim rcdCount As Integer = 0
            sRs = velvatixDB.OpenRecordset(PartSQL)

            ' DAO's RecordCount counts only the rows accessed so far, so here it serves just as a
            ' non-empty test. The exact total is worked out further down.
            If sRs.RecordCount > 0 Then
                sRs.MoveFirst()
                Do While Not sRs.EOF
                    ' y is shared by both loops and numbers the rows across both sources. Products
                    ' fill the slots first, and reference parts get only the slots that are left.
                    If y >= MaxRecs Then
                        Exit Do
                    End If
                    y += 1

                    retTag(0) = Trim(Str(y))
                    retTag(1) = dxtrim(sRs.Fields("Part").Value & "")
                    retTag(2) = dxtrim(sRs.Fields("Descr").Value & "")
                    retTag(3) = dxtrim(sRs.Fields("CodeField").Value & "")
                    retTag(4) = dxtrim(sRs.Fields("PrefSupp").Value & "")
                    ' Prices become two-decimal text, e.g. a Price1 of 12.5 gives "12.50". Null
                    ' fields become "" through the & "" concatenation, which Val reads as 0.
                    retTag(5) = Format$(Val(sRs.Fields("Price1").Value & ""), "#########.#0")
                    retTag(6) = Format$(Val(sRs.Fields("CurrCost").Value & ""), "#########.#0")
                    retTag(7) = dxtrim(sRs.Fields("OEM").Value & "")
                    retTag(8) = dxtrim(sRs.Fields("BarCode").Value & "")
                    ' Status is the free stock: InStkQty minus CustOrdQty minus BkOrdQty. For
                    ' example 10 - 3 - 2 gives "5", and the result can be negative.
                    retTag(9) = Format$((Val(sRs.Fields("InStkQty").Value & "") - Val(sRs.Fields("CustOrdQty").Value & "") - Val(sRs.Fields("BkOrdQty").Value & "")), "########0")
                    retTag(10) = dxtrim(sRs.Fields("PackSize").Value & "")
                    retTag(11) = Format$(Val(sRs.Fields("Price1").Value & ""), "#########.#0")
                    retTag(12) = Format$(Val(sRs.Fields("Price2").Value & ""), "#########.#0")
                    retTag(13) = Format$(Val(sRs.Fields("Price3").Value & ""), "#########.#0")
                    retTag(14) = Format$(Val(sRs.Fields("Price4").Value & ""), "#########.#0")
                    retTag(15) = dxtrim(sRs.Fields("GrpCode").Value & "")
                    retTag(16) = dxtrim(sRs.Fields("SubGroup").Value & "")

                    retRecs(y) = String.Join("~_", retTag)

                    sRs.MoveNext()
                Loop

                ' If the loop stopped early, this count may hold only the rows visited. The
                ' recount below replaces it when y reached MaxRecs.
                rcdCount = sRs.RecordCount


            End If


            'then get the ref part details
            rRs = refDB.OpenRecordset(RefSQL)

            If rRs.RecordCount > 0 Then
                rRs.MoveFirst()
                Do While Not rRs.EOF
                    If y >= MaxRecs Then
                        Exit Do
                    End If
                    y += 1

                    retTag(0) = Trim(Str(y))
                    retTag(1) = dxtrim(rRs.Fields("Part").Value & "")
                    retTag(2) = dxtrim(rRs.Fields("Desc").Value & "")
                    retTag(3) = dxtrim(rRs.Fields("Brand").Value & "")
                    retTag(4) = dxtrim(rRs.Fields("MfgCode").Value & "")
                    retTag(5) = Format$(Val(rRs.Fields("PriceA").Value & ""), "#########.#0")
                    retTag(6) = Format$(Val(rRs.Fields("Cost").Value & ""), "#########.#0")
                    retTag(7) = dxtrim(rRs.Fields("OEM").Value & "")
                    retTag(8) = dxtrim(rRs.Fields("BarCode").Value & "")
                    ' Reference rows carry "REF" in the Status column instead of a stock figure.
                    ' This lets the caller tell them apart from product rows.
                    retTag(9) = "REF"
                    retTag(10) = dxtrim(rRs.Fields("PackSize").Value & "")
                    retTag(11) = Format$(Val(rRs.Fields("PriceA").Value & ""), "#########.#0")
                    retTag(12) = Format$(Val(rRs.Fields("PriceB").Value & ""), "#########.#0")
                    retTag(13) = Format$(Val(rRs.Fields("PriceC").Value & ""), "#########.#0")
                    retTag(14) = Format$(Val(rRs.Fields("PriceD").Value & ""), "#########.#0")
                    retTag(15) = dxtrim(rRs.Fields("Group").Value & "")
                    retTag(16) = dxtrim(rRs.Fields("SubGroup").Value & "")

                    retRecs(y) = String.Join("~_", retTag)

                    rRs.MoveNext()
                Loop

                rcdCount += rRs.RecordCount


            End If

            ' A truncated or large result gets a true total. Each query is rewritten as a Count(*)
            ' over its own FROM/WHERE text, which also drops any "top 100" limit.
            If rcdCount > 100 Or y >= MaxRecs Then

                Dim cRs As DAO.Recordset
                Dim frm1 As Integer = InStr(LCase(PartSQL), "from ")
                Dim ordby1 As Integer = InStr(LCase(PartSQL), "order by")
                Dim sqlCount As String
                If ordby1 > 0 Then
                    ' The slice runs from "from " up to the character before the space that
                    ' precedes "order by". So "... from Product where X Order By Part" counts over
                    ' "from Product where X".
                    sqlCount = "Select Count (*) " & Mid(PartSQL, frm1, ordby1 - frm1 - 1)
                Else
                    sqlCount = "Select Count (*) " & Mid(PartSQL, frm1)
                End If

                cRs = velvatixDB.OpenRecordset(sqlCount)

                ' The product total replaces the running count, and the reference total is then
                ' added to it.
                rcdCount = 0
                If cRs.RecordCount > 0 Then
                    rcdCount = cRs.Fields(0).Value
                End If
                cRs.Close()

                'then count the ref part details
                frm1 = InStr(LCase(RefSQL), "from ")
                ordby1 = InStr(LCase(RefSQL), "order by")
                If ordby1 > 0 Then
                    sqlCount = "Select Count (*) " & Mid(RefSQL, frm1, ordby1 - frm1 - 1)
                Else
                    sqlCount = "Select Count (*) " & Mid(RefSQL, frm1)
                End If

                cRs = refDB.OpenRecordset(sqlCount)

                If cRs.RecordCount > 0 Then
                    rcdCount += cRs.Fields(0).Value
                End If
                cRs.Close()


            End If
            'tidy return string
            If y > 0 Then
                ' The first data row is split back into fields so that its sequence number can be
                ' overwritten. The two-character field separator is first swapped for the single
                ' character Chr(151), because Split cuts on characters.
                Dim del As String = Chr(151)
                retRecs(1) = retRecs(1).Replace("~_", del)
                retTag = retRecs(1).Split(del)
                ' The first record's sequence number "1" is replaced by the total record count, so
                ' the caller reads the total from that position.
                retTag(0) = rcdCount
                retRecs(1) = String.Join("~_", retTag)

            End If
            ' This drops the unused slots, leaving the header plus y rows. Rows are joined with
            ' "~|" and fields within a row with "~_".
            ReDim Preserve retRecs(y)

            retVal = String.Join("~|", retRecs)

            sRs.Close()
            rRs.Close()
            refDB.Close()
            velvatixDB.Close()

            GetPartAndRefDX = retVal

        Catch ex As Exception
            ' An error is returned as a string starting with "!" rather than thrown. Callers
            ' detect failure by that leading character.
            Dim retVal1 As String = "!" & ex.Message
            CloseQuietly(sRs)
            CloseQuietly(rRs)
            CloseQuietly(refDB)
            CloseQuietly(velvatixDB)
            GetPartAndRefDX = retVal1
        End Try


    End Function

    ''' <summary>
    ''' dxtrim trims the text and replaces "_" with "-" and "|" with ":", so field text cannot form
    ''' the "~_" or "~|" separators. Chr(0) becomes a space.
    ''' </summary>
    Private Function dxtrim(ByVal fld As String) As String
        fld = Trim(fld)
        For i = 1 To Len(fld)

            If Mid(fld, i, 1) = "_" Then Mid(fld, i, 1) = "-"
            If Mid(fld, i, 1) = "|" Then Mid(fld, i, 1) = ":"
            If Mid(fld, i, 1) = Chr(0) Then Mid(fld, i, 1) = " "
        Next
        dxtrim = fld
    End Function

End Class
