Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Security.Principal
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices
Imports System.Data.OleDb
Imports System.Data.Odbc
Imports System.Data.SqlServerCe
Imports System.Drawing.Imaging

Partial Public Class Online
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Runs the reference-part search against RefPart in a SQL Server Compact file, using
    ''' parameterised queries. It returns the same "~|" / "~_" row format as GetRefPartsDX, with "!"
    ''' plus the message on error. The db argument names the .sdf file inside the resolved folder.
    ''' </summary>
    <WebMethod()> Public Function GetRefPartsSQLDX(ByVal Part As String, ByVal FromPart As String, ByVal Brand As String _
        , ByVal DBLocation As String, ByVal MaxRecs As Integer, ByVal db As String) As String

        ' SQL Server Compact requires this AppDomain flag before it will open a database inside an
        ' ASP.NET host.
        System.AppDomain.CurrentDomain.SetData("SQLServerCompactEditionUnderWebHosting", True)

        Dim i As Integer
        Dim Ch As String
        Dim dbCmd As SqlCeCommand
        Dim dbConnSQL As SqlCeConnection

        Dim VELVATIXConnString As String
        Dim SQLCeDB As String
        Dim DS As DataSet
        Dim Xml As String

        Dim TmpRow(), Rows() As String
        Dim Result As String

        Dim adp As SqlCeDataAdapter

        Dim ValidRec As Boolean ' flag to determine if record is a valid fit
        Dim Matching As Boolean ' flag indicating if matching stringcode with not additional digits
        Dim RecCnt, PriceQty As Integer
        Dim j As Integer

        Dim Code As String
        Dim DtTbl As DataTable
        Dim sqlselect As String
        Dim ex As Exception
        Dim n As Integer, Seps() As String
        Dim k As Integer

        If db = "" Then db = "velvatix.sdf"
        ' Path rules: empty means App_Data under the base directory, and "." means the base
        ' directory itself. A name with no backslash is placed at the root of the base directory's
        ' drive, so "data" becomes, for example, "C:\data\velvatix.sdf". Anything else is used as
        ' a folder.
        If DBLocation = "" Then
            SQLCeDB = System.AppDomain.CurrentDomain.BaseDirectory & "App_Data\" & db
        ElseIf DBLocation = "." Then
            SQLCeDB = System.AppDomain.CurrentDomain.BaseDirectory & db
        ElseIf InStr(DBLocation, "\") = 0 Then 'get drive
            SQLCeDB = Mid(System.AppDomain.CurrentDomain.BaseDirectory, 1, 3) & DBLocation & "\" & db
        Else
            SQLCeDB = DBLocation & "\" & db
        End If

        ' The builder composes the connection string from the resolved file path and a fixed LCID
        ' of 1033.
        Dim CeBuilder As New System.Data.Common.DbConnectionStringBuilder()
        CeBuilder("Data Source") = SQLCeDB
        CeBuilder("LCID") = "1033"
        VELVATIXConnString = CeBuilder.ConnectionString
        dbConnSQL = New SqlCeConnection(VELVATIXConnString)

        ' TmpRow has 16 slots with 15 filled, giving the same trailing empty field as the Access
        ' version.
        TmpRow = New String(15) {}
        ' Index 0 holds the header, and 1..MaxRecs hold data rows.
        Rows = New String(MaxRecs) {}

        DS = New DataSet
        DS.DataSetName = "velvatix"

        Try
            TmpRow(0) = "RecordCount"
            TmpRow(1) = "Part"
            TmpRow(2) = "Desc"
            TmpRow(3) = "Brand"
            TmpRow(4) = "Supplier"
            TmpRow(5) = "Price"
            TmpRow(6) = "Cost"
            TmpRow(7) = "OEM"
            TmpRow(8) = "BarCode"
            TmpRow(9) = "Status"
            TmpRow(10) = "PackSize"

            TmpRow(11) = "Price1"
            TmpRow(12) = "Price2"
            TmpRow(13) = "Price3"
            TmpRow(14) = "Price4"

            Rows(0) = String.Join("~_", TmpRow)

            RecCnt = 0
            Code = ""

            Part = UCase(Part)

            ' Code is the compressed part, keeping characters from "0" to "Z". Unlike
            ' GetRefPartsDX, there is no fallback here: if Part has no such characters, @Code
            ' becomes "%" and matches every non-null CompressedPart.
            For i = 1 To Len(Part)
                If Mid(Part, i, 1) >= "0" And Mid(Part, i, 1) <= "Z" Then Code = Code & Mid(Part, i, 1)
            Next

            sqlselect = "Select Part,[Desc],Brand,MfgCode,PriceA,PriceB,PriceC,PriceD,Cost,BarCode,OEM,Status,PackSize from RefPart "
            If Brand > "" Then
                ' SQL Server Compact uses "%" as its wildcard, so both parameters below get "%"
                ' appended to make them prefix matches.
                sqlselect = sqlselect & "where (Part like @Part or CompressedPart like @Code) and Brand = @Brand Order by Part"
            Else
                sqlselect = sqlselect & "where (Part like @Part or CompressedPart like @Code) Order by Brand,Part"
            End If

            dbCmd = New SqlCeCommand(sqlselect, dbConnSQL)
            dbCmd.Parameters.AddWithValue("@Part", Part & "%")
            dbCmd.Parameters.AddWithValue("@Code", Code & "%")
            ' @Brand is added only when the brand clause is in the SQL, so the parameter list
            ' always matches the query text.
            If Brand > "" Then dbCmd.Parameters.AddWithValue("@Brand", Brand)

            ' The connection is opened once and shared by the first query and the fallback query.
            If dbConnSQL.State = ConnectionState.Closed Then dbConnSQL.Open()

            adp = New SqlCeDataAdapter(dbCmd)
            ' Fill creates the "RefParts" table, which is the only table in DS, so it is always
            ' Tables(0).
            adp.Fill(DS, "RefParts")
            ' When a brand filter finds nothing, the search is repeated on Part alone, ignoring
            ' both Brand and CompressedPart. The results fill the same empty "RefParts" table, so
            ' Tables(0) still holds them.
            If DS.Tables(0).Rows.Count = 0 And Brand > "" Then ' Could not locate by brand so just search by part
                sqlselect = "Select Part,[Desc],Brand,MfgCode,PriceA,PriceB,PriceC,PriceD,Cost,BarCode,OEM,Status,PackSize from RefPart "
                sqlselect = sqlselect & "where Part like @Part Order by Brand,Part"
                dbCmd = New SqlCeCommand(sqlselect, dbConnSQL)
                dbCmd.Parameters.AddWithValue("@Part", Part & "%")
                adp = New SqlCeDataAdapter(dbCmd)
                adp.Fill(DS, "RefParts")
            End If

            With DS.Tables(0)

                If .Rows.Count > 0 Then

                    Ch = Right(Part, 1)
                    ' Matching applies the trailing-digit rule. For example, the search "AB12"
                    ' keeps "AB12X" but drops "AB123".
                    If Ch >= "0" And Ch <= "9" Then Matching = True

                    For i = 0 To .Rows.Count - 1

                        ValidRec = True

                        'If last character of stringcode is digit, skip any additional digits
                        If Matching And Len(.Rows(i).Item("Part")) > Len(Part) Then
                            Ch = Mid(.Rows(i).Item("Part"), Len(Part) + 1, 1)
                            If Ch >= "0" And Ch <= "9" Then ValidRec = False
                        End If

                        If ValidRec Then ' record is a valid match - get the part information
                            ' The cap is checked before RecCnt grows, so at most MaxRecs rows are
                            ' kept even when more match.
                            If RecCnt >= MaxRecs Then Exit For ' enough records found - exit the loop
                            RecCnt += 1

                            TmpRow(0) = Trim(Str(RecCnt))

                            'Supplier part number
                            TmpRow(1) = dxtrim(.Rows(i).Item("Part") & "")
                            'Part Description
                            TmpRow(2) = dxtrim(.Rows(i).Item("Desc") & "")
                            'Brand (name of supplier)
                            TmpRow(3) = dxtrim(.Rows(i).Item("Brand") & "")
                            'Supplier part number
                            TmpRow(4) = dxtrim(.Rows(i).Item("MfgCode") & "")
                            'Invoice Price
                            TmpRow(5) = Format(Val(.Rows(i).Item("PriceA") & ""), "#########.#0")
                            'Cost price
                            TmpRow(6) = Format(Val(.Rows(i).Item("Cost") & ""), "#########.#0")
                            'OEM
                            TmpRow(7) = dxtrim(.Rows(i).Item("OEM") & "")
                            'Bar code
                            TmpRow(8) = dxtrim(.Rows(i).Item("BarCode") & "")
                            'Status
                            TmpRow(9) = "REF"
                            ' Reference rows default to "REF" unless the Status column has text.
                            If dxtrim(.Rows(i).Item("Status") & "") > "" Then TmpRow(9) = dxtrim(.Rows(i).Item("Status") & "")
                            'Packsize
                            TmpRow(10) = dxtrim(.Rows(i).Item("PackSize") & "")
                            'Invoice Prices
                            TmpRow(11) = Format(Val(.Rows(i).Item("PriceA") & ""), "#########.#0")
                            TmpRow(12) = Format(Val(.Rows(i).Item("PriceB") & ""), "#########.#0")
                            TmpRow(13) = Format(Val(.Rows(i).Item("PriceC") & ""), "#########.#0")
                            TmpRow(14) = Format(Val(.Rows(i).Item("PriceD") & ""), "#########.#0")

                            Rows(RecCnt) = String.Join("~_", TmpRow)

                        End If
                    Next

                End If

            End With

            ' The trim removes unused slots, so the joined result has exactly RecCnt data rows
            ' after the header.
            ReDim Preserve Rows(RecCnt)

            Result = String.Join("~|", Rows)

            ' The connection is closed before returning the result.
            If dbConnSQL.State = ConnectionState.Open Then dbConnSQL.Close()


            Return Result

        Catch ex
            DS.DataSetName = ex.Message
            ' The connection is closed only if it was opened. The "!" prefix marks the reply as an
            ' error message.
            If dbConnSQL.State = ConnectionState.Open Then dbConnSQL.Close()
            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Looks up parts first in the point-of-sale SQL Server at ProductIP (product, inventory and
    ''' pricing details joined by PLU), then in Pricing.mdb for the given Brand. Both sources feed
    ''' one list capped at MaxRecs, using the same "~|" / "~_" format but with ten columns whose
    ''' meanings differ by source. Any exception returns "!" and the message.
    ''' </summary>
    <WebMethod()> Public Function GetJALVOLIAPartsDX(ByVal Part As String, ByVal FromPart As String, ByVal Brand As String _
        , ByVal DBLocation As String, ByVal ProductIP As String, ByVal MaxRecs As Integer) As String

        Dim i, j As Integer
        Dim Ch As String
        Dim Xml As String
        Dim result As String = ""

        Dim ds As DataSet = New DataSet
        Dim RecCnt, PriceQty As Integer
        Dim TempRec As Integer

        Dim ValidRec As Boolean ' flag to determine if record is a valid fit
        Dim Matching As Boolean ' flag indicating if matching stringcode with not additional digits

        Dim dbPcmd As OleDbCommand
        Dim dbCmd As OleDbCommand

        Dim dbConnJALVOLIA As OleDbConnection
        Dim ConnStringJALVOLIA As String
        Dim sqlselect As String

        Dim dbConnP As OleDbConnection
        Dim ConnStringP As String

        Dim daP As OleDbDataAdapter
        Dim daJALVOLIA As OleDbDataAdapter

        Dim te As String
        Dim tempPart As String
        Dim tempBrand As String

        Dim tempPrice As String
        Dim Code As String
        Dim Code1 As String
        Dim n, m As Integer
        Dim Seps() As Char
        Dim ex As Exception
        Dim sResult As String
        Dim SQLInstance As String
        Dim dbDB As String

        Try

            dbPcmd = New OleDbCommand

            ' Path handling matches GetRefPartsDX, except that empty falls back to the base
            ' directory. That check runs after the "./" step, and the base directory already
            ' contains a backslash, so the dot conversion below does not touch it.
            If Left(DBLocation, 2) = "./" Then
                DBLocation = System.AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            If DBLocation = "" Then DBLocation = System.AppDomain.CurrentDomain.BaseDirectory
            If InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then
                    DBLocation = "\" & DBLocation
                End If
                For i = 1 To Len(DBLocation)
                    If Mid(DBLocation, i, 1) = "." Then Mid(DBLocation, i, 1) = "\"
                Next

            End If
            If Right(DBLocation, 1) <> "\" Then
                DBLocation = DBLocation & "\"
            End If

            Dim Rows(), newRow() As String


            ' newRow has 11 slots with 0 to 9 filled, so each row ends with one empty field.
            newRow = New String(10) {}
            Rows = New String(MaxRecs) {}

            ' The header's first field starts as a placeholder and is replaced at the end with the
            ' total row count.
            newRow(0) = Trim(Str(TempRec))
            newRow(1) = "Part"
            newRow(2) = "Desc"
            newRow(3) = "Brand"
            newRow(4) = "Supplier"
            newRow(5) = "Price"
            newRow(6) = "Cost"
            newRow(7) = "OEM"
            newRow(8) = "BarCode"

            newRow(9) = "Status"

            Rows(0) = String.Join("~_", newRow)

            RecCnt = 0


            'Setup for JALVOLIA Inventory Levels


            If ProductIP = "POSSERVER.example" Then
                ' For the single host name tested here, the query goes to the SQLEXPRESS named
                ' instance and the jalvoliaSQL catalog. Every other host uses the default instance
                ' and the store catalog.
                SQLInstance = "\SQLEXPRESS"
                dbDB = "jalvoliaSQL"
            Else
                SQLInstance = ""
                dbDB = "store"
            End If
            ' The builder composes an SQLOLEDB connection string over TCP/IP (DBMSSOCN) to port
            ' 1433 on ProductIP.
            Dim GalBuilder As New System.Data.Common.DbConnectionStringBuilder()
            GalBuilder("Provider") = "SQLOLEDB"
            GalBuilder("Data Source") = ProductIP & SQLInstance & ",1433"
            GalBuilder("Network Library") = "DBMSSOCN"
            GalBuilder("Initial Catalog") = dbDB
            GalBuilder("user id") = "store"
            GalBuilder("password") = "YOUR_PASSWORD"
            ConnStringJALVOLIA = GalBuilder.ConnectionString
            dbConnJALVOLIA = New OleDbConnection(ConnStringJALVOLIA)


            ' TOP MaxRecs limits the rows before the trailing-digit filter runs, so fewer than
            ' MaxRecs rows may survive this section.
            sqlselect = "Select top " & MaxRecs & " * from R1POS_PRODUCT_DETAILS inner Join "
            sqlselect &= "(R1POS_INVENTORY_DETAILS INNER JOIN R1POS_PRICING_DETAILS ON R1POS_INVENTORY_DETAILS.PLU=R1POS_PRICING_DETAILS.PLU) "
            sqlselect &= "ON R1POS_PRODUCT_DETAILS.PLU=R1POS_INVENTORY_DETAILS.PLU "

            ' OLE DB parameters are positional "?" markers, so the values must be added in this
            ' order (part pattern first, then FromPart); their names are ignored.
            sqlselect = sqlselect & " where R1POS_PRODUCT_DETAILS.SEARCHCODE1 like ?"
            If FromPart > "" Then sqlselect = sqlselect & " and R1POS_PRODUCT_DETAILS.SEARCHCODE1 > ?"
            sqlselect = sqlselect & " Order By R1POS_PRODUCT_DETAILS.SEARCHCODE1"


            daJALVOLIA = New OleDbDataAdapter(sqlselect, dbConnJALVOLIA)
            ' Only SEARCHCODE1 is prefix-matched here; there is no compressed-part search for this
            ' source.
            daJALVOLIA.SelectCommand.Parameters.AddWithValue("@Part", Part & "%")
            If FromPart > "" Then daJALVOLIA.SelectCommand.Parameters.AddWithValue("@FromPart", FromPart)
            ds.Clear()
            ' Fill creates table "tbl" as Tables(0), and it is reused for the Pricing query below.
            daJALVOLIA.Fill(ds, "tbl")
            If ds.Tables(0).Rows.Count > 0 Then
                'table contains at least 1 rec which may not match
                'now go thru the table and find first exact match if any

                Ch = Right(Part, 1)
                ' Matching drops codes that continue with another digit when Part ends in a digit.
                If Ch >= "0" And Ch <= "9" Then Matching = True


                For i = 0 To ds.Tables(0).Rows.Count - 1

                    'Make an exact match on the part number
                    ValidRec = True

                    'If last character of stringcode is digit, skip any additional digits
                    If Matching And Len(ds.Tables(0).Rows(i).Item("SEARCHCODE1")) > Len(Part) Then
                        Ch = Mid(ds.Tables(0).Rows(i).Item("SEARCHCODE1"), Len(Part) + 1, 1)
                        If Ch >= "0" And Ch <= "9" Then ValidRec = False
                    End If


                    If ValidRec Then ' record is a valid match - get the part information


                        ' RecCnt is shared with the Pricing section, so the cap covers both
                        ' sources together.
                        If RecCnt >= MaxRecs Then Exit For ' enough records found - exit the loop
                        RecCnt = RecCnt + 1


                        ' For these rows, column 7 carries the PLU, column 8 the
                        ' distribution-centre quantity and column 9 the local quantity on hand,
                        ' and Cost is left blank.
                        newRow(0) = Trim(Str(RecCnt))
                        'Suppliers part number
                        newRow(1) = dxtrim(ds.Tables(0).Rows(i).Item("SEARCHCODE1") & "")

                        'Description
                        newRow(2) = dxtrim(ds.Tables(0).Rows(i).Item("LDESCR") & "")
                        'JALVOLIA brand
                        newRow(3) = "JALVOLIA"
                        'Supplier's name
                        newRow(4) = dxtrim(ds.Tables(0).Rows(i).Item("SUPPLIER") & "")
                        'Price
                        newRow(5) = Format(Val(ds.Tables(0).Rows(i).Item("RETAIL2") & ""), "#########.#0")
                        'Cost
                        newRow(6) = " "
                        'OEM
                        newRow(7) = dxtrim(ds.Tables(0).Rows(i).Item("PLU") & "")
                        'Quantity on hand for distribution center
                        newRow(8) = dxtrim(ds.Tables(0).Rows(i).Item("DCQTYONHAND") & "")
                        'Quantity on hand
                        newRow(9) = Format(Val(ds.Tables(0).Rows(i).Item("QTYONHAND") & ""), "#######0")
                        ' Row numbers start at 1, and index 0 stays the header.
                        Rows(RecCnt) = String.Join("~_", newRow)

                    End If
                Next

            End If


            'Setup for Pricing DB


            Dim PBuilder As New System.Data.Common.DbConnectionStringBuilder()
            ' Pricing.mdb is opened through the Jet OLE DB provider with the class's dbPwd
            ' password.
            PBuilder("Provider") = "Microsoft.JET.OLEDB.4.0"
            PBuilder("data source") = DBLocation & "Pricing.mdb"
            PBuilder("Jet OLEDB:Database Password") = dbPwd & ""
            ConnStringP = PBuilder.ConnectionString
            dbConnP = New OleDbConnection(ConnStringP)

            Dim DbTbl As DataTable
            sqlselect = "Select Part,[Desc],Brand,Supplier,RefPrice,Price,SPCode,BarCode from Pricing "
            ' Brand equality is required, so an empty Brand matches only Pricing rows whose Brand
            ' is empty.
            sqlselect &= "where Part like ? and Brand = ? Order by Part"
            daP = New OleDbDataAdapter(sqlselect, dbConnP)
            daP.SelectCommand.Parameters.AddWithValue("@Part", Part & "%")
            daP.SelectCommand.Parameters.AddWithValue("@Brand", Brand & "")
            ' Clear removes the POS rows but keeps the "tbl" columns. Filling the same table name
            ' adds the Pricing columns to it, so Tables(0) now holds only Pricing rows.
            ds.Clear()
            daP.Fill(ds, "tbl")
            If ds.Tables(0).Rows.Count > 0 Then
                'table contains at least 1 rec which may not match
                'now go thru the table and find first exact match if any


                Ch = Right(Part, 1)
                ' Matching may already be True from the first section. It is derived from the same
                ' Part, so the result is the same.
                If Ch >= "0" And Ch <= "9" Then Matching = True


                For i = 0 To ds.Tables(0).Rows.Count - 1

                    'Make an exact match on the part number
                    ValidRec = True

                    'If last character of stringcode is digit, skip any additional digits
                    If Matching And Len(ds.Tables(0).Rows(i).Item("Part")) > Len(Part) Then
                        Ch = Mid(ds.Tables(0).Rows(i).Item("Part"), Len(Part) + 1, 1)
                        If Ch >= "0" And Ch <= "9" Then ValidRec = False
                    End If


                    If ValidRec Then ' record is a valid match - get the part information


                        ' This section adds rows only until the combined total reaches MaxRecs.
                        If RecCnt >= MaxRecs Then Exit For ' enough records found - exit the loop
                        RecCnt = RecCnt + 1

                        ' For Pricing rows, column 5 holds RefPrice and column 6 the retail Price.
                        ' Column 7 holds the department code and column 9 is blank.
                        newRow(0) = Trim(Str(RecCnt))
                        'PA supplier part number
                        newRow(1) = dxtrim(ds.Tables(0).Rows(i).Item("Part") & "")
                        'Part Name
                        newRow(2) = dxtrim(ds.Tables(0).Rows(i).Item("Desc") & "")
                        'PA brand 
                        newRow(3) = dxtrim(ds.Tables(0).Rows(i).Item("Brand") & "")
                        'Suppliers name
                        newRow(4) = dxtrim(ds.Tables(0).Rows(i).Item("Supplier") & "")
                        'Invoice Price
                        newRow(5) = Format(Val(ds.Tables(0).Rows(i).Item("RefPrice") & ""), "#########.#0")
                        'Retail Price
                        newRow(6) = Format(Val(ds.Tables(0).Rows(i).Item("Price") & ""), "#########.#0")
                        'Department code
                        newRow(7) = dxtrim(ds.Tables(0).Rows(i).Item("SPCode") & "")
                        'Bar Code
                        newRow(8) = dxtrim(ds.Tables(0).Rows(i).Item("BarCode") & "")
                        'Quantity on Hand
                        newRow(9) = " "
                        Rows(RecCnt) = String.Join("~_", newRow)

                    End If
                Next

            End If


            Dim Seps4() As String = {"~_"}
            ' The header is split, its first field set to the final RecCnt, and then rejoined.
            ' With 3 matches, for example, it becomes "3~_Part~_Desc...".
            newRow = Rows(0).Split(Seps4, StringSplitOptions.None)
            newRow(0) = RecCnt

            Rows(0) = String.Join("~_", newRow)

            ' The trim leaves only the header and the rows actually filled.
            ReDim Preserve Rows(RecCnt)
            result = String.Join("~|", Rows)

            GetJALVOLIAPartsDX = result

        Catch ex
            ' The "!" prefix lets callers tell an error reply from a data reply.
            sResult = "!" & ex.Message
            GetJALVOLIAPartsDX = sResult
        End Try

    End Function

End Class
