Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports Microsoft.VisualBasic
Imports System
Imports System.Data.SqlClient
Imports System.Data.SqlServerCe
Imports System.Xml.Serialization
Imports System.Web
Imports System.Web.Mail
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports CrystalDecisions.ReportSource


Partial Public Class Online
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Searches for parts matching Part in three sources in turn: the Product table in
    ''' velvatix.mdb, then Prodalt alternates joined to Product, then the RefPart reference table in
    ''' pbsref.mdb. All matches go into one list capped at MaxRecs. The reply is a header row
    ''' followed by one row per match, with rows joined by "~|" and fields joined by "~_". Any
    ''' exception returns "!" followed by the message, so callers can tell an error from data.
    ''' </summary>
    <WebMethod()> _
    Public Function GetRefPartsDX(ByVal Part As String, ByVal FromPart As String, Brand As String, ByVal DBLocation As String, ByVal MaxRecs As Integer) As String
        Dim dbe As DAO.DBEngine = New DAO.DBEngine
        Dim db As DAO.Database, db1 As DAO.Database
        Dim rs As DAO.Recordset, rs1 As DAO.Recordset, S As String

        GetRefPartsDX = ""
        Try


            ' "." means the application's base directory. Later steps only append a trailing
            ' backslash to it.
            If DBLocation = "." Then DBLocation = System.AppDomain.CurrentDomain.BaseDirectory
            ' A relative "./" path is rooted at the base directory. For example, "./data/ref"
            ' becomes base directory & "data\ref", with forward slashes turned into backslashes.
            If Left(DBLocation, 2) = "./" Then
                DBLocation = System.AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If

            ' A location with no backslash is treated as a dotted path, so "c.pbsvb" becomes
            ' "c\pbsvb". A name with no dot at all, such as "pbsvb", first gets a leading "\" and
            ' becomes "\pbsvb".
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
                For i = 1 To Len(DBLocation)
                    If Mid(DBLocation, i, 1) = "." Then
                        Mid(DBLocation, i, 1) = "\"
                    End If

                Next i

            End If

            ' This check runs after the conversions above, so only an empty DBLocation falls back
            ' to this folder.
            If DBLocation = "" Then DBLocation = "c:\pbsvb"
            ' A trailing backslash lets the database file names be appended directly.
            If Right(DBLocation, 1) <> "\" Then DBLocation = DBLocation & "\"


            ' Both files are opened non-exclusive and read-only with the class's dbPwd password.
            ' pbsref.mdb serves the RefPart query and velvatix.mdb serves Product and Prodalt.
            db1 = dbe.OpenDatabase(DBLocation & "pbsref.mdb", False, True, ";pwd=" & dbPwd)
            db = dbe.OpenDatabase(DBLocation & "velvatix.mdb", False, True, ";pwd=" & dbPwd)


            ' S1 has slots 0 to 15 but only 0 to 14 are filled, so every joined row ends with an
            ' extra empty field after a final "~_". R holds the header at index 0 and up to
            ' MaxRecs data rows at 1..MaxRecs.
            Dim S1(15), R(MaxRecs) As String
            Dim PartAlpha As String
            Dim Wild As Boolean, Ch As String


            S1(0) = "RecordCount"
            S1(1) = "Part"
            S1(2) = "Desc"
            S1(3) = "Brand"
            S1(4) = "Supplier"
            S1(5) = "Price"
            S1(6) = "Cost"
            S1(7) = "OEM"
            S1(8) = "BarCode"
            S1(9) = "Status"
            S1(10) = "PackSize"
            S1(11) = "Price1"
            S1(12) = "Price2"
            S1(13) = "Price3"
            S1(14) = "Price4"
            ' The header row uses the same separator as the data rows, so clients can split every
            ' row the same way.
            R(0) = String.Join("~_", S1)
            ' RecCount is shared by all three sections, so MaxRecs caps the combined total, not
            ' each source.
            Dim RecCount As Integer


            RecCount = 0
            PartAlpha = ""
            ' Part is upper-cased before compression and matching, so the character-range test and
            ' the digit checks see only capital letters.
            Part = UCase(Part)
            For i = 1 To Len(Part)
                ' Only characters that sort from "0" to "Z" are kept, so for example "AB-12 3"
                ' compresses to "AB123" to match the CompressedPart column.
                If Mid(Part, i, 1) >= "0" And Mid(Part, i, 1) <= "Z" Then
                    PartAlpha = PartAlpha & Mid(Part, i, 1)
                End If
            Next i
            ' If nothing survives compression, the quoted raw part is used instead, so the
            ' CompressedPart test still has a pattern.
            If PartAlpha = "" Then PartAlpha = Replace(Part, "'", "''")


            S = "Select Part,Descr,PrefSupp,Price1,Price2,Price3,Price4,Codefield,LastCost,BarCode,OEM,InStkQty,PackSize from Product "
            ' Jet's "*" wildcard makes both tests prefix matches: either the stored Part starts
            ' with the typed text, or CompressedPart starts with the compressed text.
            S = S & "where (Part like '" & Replace(Part, "'", "''") & "*' or CompressedPart like '" & PartAlpha & "*')"
            ' FromPart supports paging: only Product rows sorting after the last part already
            ' returned are read.
            If FromPart > "" Then S = S & " and Part>'" & Replace(FromPart, "'", "''") & "'"
            S = S & " Order by Part"
            rs = db.OpenRecordset(S)

            If rs.RecordCount > 0 Then
                Ch = Right(Part, 1)
                ' When the search text ends in a digit, rows that continue with another digit are
                ' skipped. So "AB12" accepts "AB12X" but rejects "AB123". Wild is never reset, but
                ' every section derives it from the same Part.
                If Ch >= "0" And Ch <= "9" Then Wild = True
                rs.MoveFirst()
                Do Until rs.EOF
                    Dim OK As Boolean
                    OK = True
                    If Wild And Len(rs.Fields.Item("Part").Value) > Len(Part) Then
                        Ch = Mid(rs.Fields.Item("Part").Value, Len(Part) + 1, 1)
                        If Ch >= "0" And Ch <= "9" Then OK = False
                    End If

                    If OK = True Then

                        ' The cap is checked before incrementing, so exactly MaxRecs rows are kept
                        ' and the loop stops at the first extra valid row.
                        If RecCount >= MaxRecs Then Exit Do
                        RecCount += 1
                        S1(0) = Trim(Str(RecCount))
                        S1(1) = (dxtrim(rs.Fields.Item("Part").Value & ""))
                        S1(2) = (dxtrim(rs.Fields.Item("Descr").Value & ""))
                        S1(3) = (dxtrim(rs.Fields.Item("CodeField").Value & ""))
                        S1(4) = (dxtrim(rs.Fields.Item("PrefSupp").Value & ""))
                        ' Val turns empty or non-numeric field text into 0 before formatting, so a
                        ' missing price shows as a formatted zero.
                        S1(5) = Format(Val(rs.Fields.Item("Price1").Value & ""), "#########.#0")
                        S1(6) = Format(Val(rs.Fields.Item("LastCost").Value & ""), "#########.#0")
                        S1(7) = (dxtrim(rs.Fields.Item("OEM").Value & ""))
                        S1(8) = dxtrim(rs.Fields.Item("BarCode").Value & "")
                        ' For stock rows the Status column carries the in-stock quantity as a
                        ' whole number.
                        S1(9) = Format(Val(rs.Fields.Item("InStkQty").Value & ""), "########0")
                        S1(10) = dxtrim(rs.Fields.Item("PackSize").Value & "")
                        S1(11) = Format(Val(rs.Fields.Item("Price1").Value & ""), "#########.#0")
                        S1(12) = Format(Val(rs.Fields.Item("Price2").Value & ""), "#########.#0")
                        S1(13) = Format(Val(rs.Fields.Item("Price3").Value & ""), "#########.#0")
                        S1(14) = Format(Val(rs.Fields.Item("Price4").Value & ""), "#########.#0")

                        R(RecCount) = String.Join("~_", S1)
                    End If

                    rs.MoveNext()
                Loop
            End If

            'check for Product Alts
            S = "Select Part,SuppPart,Descr,PrefSupp,Price1,Price2,Price3,Price4,LastCost,BarCode,OEM,InStkQty,PackSize,Codefield from Prodalt "
            ' Alternates must equal the raw or compressed part exactly, with no wildcard. Each one
            ' is joined to its Product row through SuppProd, and the last condition drops
            ' alternates that are identical to the product's own part number.
            S = S & "  inner Join Product on Prodalt.SuppProd=Product.Part where (SuppPart = '" & Replace(Part, "'", "''") & "' or SuppPart = '" & PartAlpha & "')"
            S = S & " and  Prodalt.SuppPart<>Product.Part"

            If FromPart > "" Then S = S & " and Part>'" & Replace(FromPart, "'", "''") & "'"
            S = S & " Order by Part"
            ' rs is reused for the alternates query, so the first recordset is closed before
            ' reopening.
            rs.Close()
            rs = db.OpenRecordset(S)

            If rs.RecordCount > 0 Then
                Ch = Right(Part, 1)
                If Ch >= "0" And Ch <= "9" Then Wild = True
                rs.MoveFirst()
                Do Until rs.EOF
                    Dim OK As Boolean
                    OK = True
                    ' OK is always True here, so alternates skip the trailing-digit filter and are
                    ' limited only by the shared cap.
                    If OK = True Then

                        If RecCount >= MaxRecs Then Exit Do
                        RecCount += 1
                        S1(0) = Trim(Str(RecCount))
                        S1(1) = (dxtrim(rs.Fields.Item("Part").Value & ""))
                        S1(2) = (dxtrim(rs.Fields.Item("Descr").Value & ""))
                        S1(3) = (dxtrim(rs.Fields.Item("CodeField").Value & ""))
                        S1(4) = (dxtrim(rs.Fields.Item("PrefSupp").Value & ""))
                        S1(5) = Format(Val(rs.Fields.Item("Price1").Value & ""), "#########.#0")
                        S1(6) = Format(Val(rs.Fields.Item("LastCost").Value & ""), "#########.#0")
                        ' The OEM column carries the alternate number that matched, not the
                        ' product's OEM field.
                        S1(7) = (dxtrim(rs.Fields.Item("SuppPart").Value & ""))
                        S1(8) = dxtrim(rs.Fields.Item("BarCode").Value & "")
                        S1(9) = Format(Val(rs.Fields.Item("InStkQty").Value & ""), "########0")
                        S1(10) = dxtrim(rs.Fields.Item("PackSize").Value & "")
                        S1(11) = Format(Val(rs.Fields.Item("Price1").Value & ""), "#########.#0")
                        S1(12) = Format(Val(rs.Fields.Item("Price2").Value & ""), "#########.#0")
                        S1(13) = Format(Val(rs.Fields.Item("Price3").Value & ""), "#########.#0")
                        S1(14) = Format(Val(rs.Fields.Item("Price4").Value & ""), "#########.#0")

                        R(RecCount) = String.Join("~_", S1)
                    End If

                    rs.MoveNext()
                Loop
            End If

            'refparts
            S = "Select Part,[Desc],Brand,MfgCode,PriceA,PriceB,PriceC,PriceD,Cost,BarCode,OEM,Status,PackSize from RefPart "
            ' With a Brand, only that brand's reference parts are returned in part order. Without
            ' one, all brands are returned, grouped by brand and then by part.
            If Brand > "" Then
                S = S & "where (Part like '" & Replace(Part, "'", "''") & "*' or CompressedPart like '" & PartAlpha & "*') and Brand = '" & Replace(Brand, "'", "''") & "' Order by Part"
            Else
                S = S & "where (Part like '" & Replace(Part, "'", "''") & "*' or CompressedPart like '" & PartAlpha & "*') Order by Brand,Part"
            End If
            rs1 = db1.OpenRecordset(S)

            If rs1.RecordCount > 0 Then
                Ch = Right(Part, 1)
                If Ch >= "0" And Ch <= "9" Then Wild = True
                rs1.MoveFirst()
                Do Until rs1.EOF
                    Dim OK As Boolean
                    OK = True
                    If Wild And Len(rs1.Fields.Item("Part").Value) > Len(Part) Then
                        Ch = Mid(rs1.Fields.Item("Part").Value, Len(Part) + 1, 1)
                        If Ch >= "0" And Ch <= "9" Then OK = False
                    End If

                    If OK = True Then

                        If RecCount >= MaxRecs Then Exit Do
                        RecCount += 1
                        S1(0) = Trim(Str(RecCount))
                        S1(1) = (dxtrim(rs1.Fields.Item("Part").Value & ""))
                        S1(2) = (dxtrim(rs1.Fields.Item("Desc").Value & ""))
                        S1(3) = (dxtrim(rs1.Fields.Item("Brand").Value & ""))
                        S1(4) = (dxtrim(rs1.Fields.Item("MfgCode").Value & ""))
                        S1(5) = Format(Val(rs1.Fields.Item("PriceA").Value & ""), "#########.#0")
                        S1(6) = Format(Val(rs1.Fields.Item("Cost").Value & ""), "#########.#0")
                        S1(7) = dxtrim(rs1.Fields.Item("OEM").Value & "")
                        S1(8) = dxtrim(rs1.Fields.Item("BarCode").Value & "")
                        ' Reference rows are marked "REF" unless their own Status field holds
                        ' text.
                        S1(9) = "REF"
                        If dxtrim(rs1.Fields.Item("Status").Value & "") > "" Then S1(9) = dxtrim(rs1.Fields.Item("Status").Value & "")
                        S1(10) = dxtrim(rs1.Fields.Item("PackSize").Value & "")
                        S1(11) = Format(Val(rs1.Fields.Item("PriceA").Value & ""), "#########.#0")
                        S1(12) = Format(Val(rs1.Fields.Item("PriceB").Value & ""), "#########.#0")
                        S1(13) = Format(Val(rs1.Fields.Item("PriceC").Value & ""), "#########.#0")
                        S1(14) = Format(Val(rs1.Fields.Item("PriceD").Value & ""), "#########.#0")

                        R(RecCount) = String.Join("~_", S1)
                    End If

                    rs1.MoveNext()
                Loop
            End If

            ' R is trimmed to the header plus RecCount rows so that unused slots add no empty "~|"
            ' segments. For example, MaxRecs 50 with 3 matches leaves 4 elements.
            ReDim Preserve R(RecCount)

            GetRefPartsDX = String.Join("~|", R)
            rs.Close()
            rs1.Close()
            db1.Close()
            db.Close()

        Catch ex As Exception
            ' Both databases are passed to CloseQuietly before the error text is returned.
            CloseQuietly(db1) : CloseQuietly(db)
            Return "!" & ex.Message
        End Try


    End Function


End Class
