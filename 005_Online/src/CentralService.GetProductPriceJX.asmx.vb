Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Data.OleDb
Imports System.XML
Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports.Engine
Imports Infragistics.WebUI.UltraWebGrid
Imports System.Text.RegularExpressions
Imports System.Data
Imports System.Data.SqlServerCe
Imports System.Math
Imports System.Web.Mail
Imports System.Web.UI
Imports System.Drawing.Printing
Imports M4USMS.CentralClass
Imports DAO
Imports DAO.DBEngine
Partial Public Class CentralService
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Returns a JSON-style array text with one object per product matching SrchSQL, priced for
    ''' CustCode. It returns a message starting with "!" instead when the customer is missing or
    ''' anything throws. SrchSQL is spliced in as the WHERE condition of both the count query and
    ''' the row query, so it must be a Jet condition over ProdSrch and Product columns.
    ''' </summary>
    <WebMethod()> Public Function GetProductPriceJX(ByVal SrchSQL As String, ByVal SrchTbl As String, ByVal DBLocation As String, ByVal SearchRecords As Integer, ByVal CustCode As String) As String
        Dim ds As New DataSet
        Dim eng As DBEngine = New DAO.DBEngine
        Dim db As DAO.Database
        Dim dbVELVATIX As DAO.Database
        Dim pbsinfo As DAO.Recordset
        Dim custrs, infors, rs, rstEx As DAO.Recordset
        Dim strsql, sortOrder As String
        Dim i, n As Integer
        Dim rtrn As String
        Dim price As Double
        Dim grp As String
        Dim k As Integer
        Dim tot As Integer
        Dim recCount As Integer
        Dim picFolder As String
        Try

            ' A location without a backslash is treated as a dotted name: dots become backslashes,
            ' and a name with no dot gets a leading backslash. For example "data.shop" becomes
            ' "data\shop" and "shop" becomes "\shop".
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
            ' Both databases are opened read-only through the third argument of OpenDatabase, and
            ' every query below runs against VELVATIX.Mdb.
            dbVELVATIX = eng.OpenDatabase(DBLocation & "\VELVATIX.Mdb", , True, "")
            db = eng.OpenDatabase(DBLocation & "\PBO.Mdb", , True, "")
            ' tot is the full match count before the TOP limit is applied, and it is written into
            ' every returned object.
            strsql = "Select Count (*) from ProdSrch, Product, Product inner join ProdSrch on Product.Part=Prodsrch.Part Where " & SrchSQL
            rs = dbVELVATIX.OpenRecordset(strsql)
            If rs.RecordCount > 0 Then
                tot = rs.Fields(0).Value
            Else
                tot = 0
            End If
            ' A SearchRecords of 0 falls back to 10 rows.
            If Val(SearchRecords) = 0 Then
                n = 10
            Else
                n = Val(SearchRecords)
            End If
            strsql = "Select top " & Str(n)
            strsql = strsql & " Prodsrch.Part, Prodsrch.Refpart,Product.Descr, Price1,Price2,Price3,Price4,Price5,Price6, "
            strsql = strsql & " PriceLvl, GrpCode, SubGroup,Promo1,Promo2,Promo3,Promo4,Promo5,Promo6, Prostdate,ProFinDate,"
            strsql = strsql & " OEM, FixPrice,InStkQty, CustOrdQty,BkOrdQty,BarCode, Notes, PrefSupp, CurrCost,LastCost,AveCost "
            strsql = strsql & " from ProdSrch, Product, Product inner join ProdSrch on Product.Part=Prodsrch.Part  "
            strsql = strsql & "Where " & SrchSQL
            strsql = strsql & " Order By RefPart "

            rs = dbVELVATIX.OpenRecordset(strsql)
            infors = dbVELVATIX.OpenRecordset("Select * From Info")
            pbsinfo = dbVELVATIX.OpenRecordset("Select * From VELVATIXInfo")
            custrs = dbVELVATIX.OpenRecordset("Select * from Customer where Custcode = '" & Replace(CustCode, "'", "''") & "'")
            ' Moving to the last row makes DAO report the full row count in RecordCount, and
            ' MoveFirst then returns to the start for the loop.
            If rs.RecordCount > 0 Then
                rs.MoveLast()
                rs.MoveFirst()

            End If

            recCount = rs.RecordCount
            ' Without a customer row no price can be worked out, so everything opened is closed
            ' and an error text is returned.
            If custrs.RecordCount = 0 Then
                rs.Close()
                infors.Close()
                custrs.Close()
                pbsinfo.Close()
                dbVELVATIX.Close()
                db.Close()
                Return "!Customer Not Found..."
            End If
            rtrn = ""
            k = 0
            rtrn = "["
            If rs.RecordCount > 0 Then
                rs.MoveFirst()
                Do While Not rs.EOF
                    k = k + 1
                    ' Stops after n objects even if more rows come back.
                    If k > n Then
                        Exit Do
                    End If
                    rtrn = rtrn & IIf(k > 1, ",{", "{")
                    rtrn = rtrn & dq("part") & vq(Trim(rs.Fields("Part").Value & "")) & ","
                    rtrn = rtrn & dq("descr") & vq(Trim(rs.Fields("descr").Value & "")) & ","
                    rtrn = rtrn & dq("grpcode") & vq(Trim(rs.Fields("grpcode").Value & "")) & ","
                    rtrn = rtrn & dq("oem") & vq(Trim(rs.Fields("oem").Value & "")) & ","
                    rtrn = rtrn & dq("refpart") & vq(Trim(rs.Fields("refpart").Value & "")) & ","
                    rtrn = rtrn & dq("barcode") & vq(Trim(rs.Fields("barcode").Value & "")) & ","
                    ' The pricing group is chosen in order. It is the product's PriceLvl when the
                    ' Info flag is set, otherwise its preferred supplier when VELVATIXInfo prices
                    ' by supplier, otherwise its group code. CustPrce rows are then matched on
                    ' this group or on the exact part.
                    If infors.Fields("PriceLvl").Value = True Then
                        grp = Trim(rs.Fields("PriceLvl").Value & "")
                    Else
                        If pbsinfo.Fields("PriceBySupplier").Value = True Then
                            grp = Trim(rs.Fields("PrefSupp").Value & "")
                        Else
                            grp = Trim(rs.Fields("GrpCode").Value & "")
                        End If
                    End If
                    sortOrder = "ASC"
                    ' With PriceAs set, rows for both codes are fetched, and the sort direction is
                    ' chosen so the PriceAs code's rows come first. For example, PriceAs "B"
                    ' against customer "A" gives DESC, and PriceAs "A" against customer "B" gives
                    ' ASC.
                    If Trim(custrs.Fields("PriceAs").Value & "") > "" Then
                        If Trim(custrs.Fields("PriceAs").Value & "") > Trim(custrs.Fields("Custcode").Value & "") Then
                            sortOrder = "DESC"
                        Else
                            sortOrder = "ASC"
                        End If
                        strsql = "SELECT * FROM CustPrce WHERE (CustCode = '" & Trim(custrs.Fields("Custcode").Value & "") & "'"
                        strsql = strsql & " or CustCode = '" & custrs.Fields("PriceAs").Value & "')"
                    Else
                        strsql = "SELECT * FROM CustPrce WHERE CustCode = '" & Trim(custrs.Fields("Custcode").Value & "") & "'"
                    End If
                    strsql = strsql & " and ([Group]='" & Replace(grp, "'", "''") & "' or Part = '" & Replace(rs.Fields("Part").Value & "", "'", "''") & "')"
                    strsql = strsql & " ORDER BY CustCode " & sortOrder & " , [Group] ASC, QtyPrice ASC"
                    rstEx = dbVELVATIX.OpenRecordset(strsql)
                    ' Price1 is only the seed, because CalcPrice recomputes the price from the
                    ' customer's PriceLvl code. SpecPrice then gets that result with a last
                    ' argument of 0, where GetProductStatus passes the ordered quantity.
                    price = Val(rs.Fields("Price1").Value & "")
                    price = CalcPrice(custrs.Fields("PriceLvl").Value & "", price, infors, rs, custrs, pbsinfo, rstEx)
                    price = SpecPrice(custrs.Fields("PriceLvl").Value & "", price, infors, rs, custrs, pbsinfo, rstEx, 0)
                    rstEx.Close()
                    ' refprice is the raw Price1, while priceexgst and price both carry the
                    ' computed customer price.
                    rtrn = rtrn & dq("refprice") & vq(Format(Val(rs.Fields("Price1").Value & ""), "#####0.00")) & ","
                    rtrn = rtrn & dq("priceexgst") & vq(Format(price, "#####0.00")) & ","
                    rtrn = rtrn & dq("price") & vq(Format(price, "#####0.00")) & ","
                    rtrn = rtrn & dq("instkqty") & vq(Val(rs.Fields("instkqty").Value & "")) & ","
                    ' available is stock on hand less customer-ordered quantity, so 10 in stock
                    ' and 3 ordered gives 7.
                    rtrn = rtrn & dq("available") & vq(Val(rs.Fields("instkqty").Value & "") - Val(rs.Fields("CustOrdQty").Value & "")) & ","
                    picFolder = System.AppDomain.CurrentDomain.BaseDirectory & "pics\"
                    ' Dir returns the file name when pics\<part>.jpg exists under the application
                    ' folder and an empty string otherwise, which gives Y or N.
                    If Dir(picFolder & Trim(rs.Fields("Part").Value) & ".jpg") > "" Then
                        rtrn = rtrn & dq("picture") & vq("Y") & ","
                    Else
                        rtrn = rtrn & dq("picture") & vq("N") & ","
                    End If
                    rtrn = rtrn & dq("notes") & vq(Trim(rs.Fields("notes").Value & "")) & ","

                    ' The last member holds tot under an empty key. Str adds a leading space, so
                    ' 12 is sent as " 12".
                    rtrn = rtrn & dq("") & vq(Str(Trim(tot)))
                    rtrn = rtrn & "}"
                    rs.MoveNext()
                Loop
            Else

            End If
            ' With no matching rows the result is just "[]".
            rtrn = rtrn & "]"
            rs.Close()
            dbVELVATIX.Close()
            db.Close()
            Return rtrn
        Catch ex As Exception
            CloseQuietly(dbVELVATIX)
            CloseQuietly(db)
            Return "!" & ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Wraps a name in double quotes and appends a colon to form a JSON key.
    ''' </summary>
    Private Function dq(ByVal s As String) As String
        Return """" & s & """" & ":"
    End Function
    ''' <summary>
    ''' Backslashes are escaped before quotes so that the backslashes added for quotes are not
    ''' doubled. For example a"b\c becomes "a\"b\\c", and CR and LF become \r and \n.
    ''' </summary>
    Private Function vq(ByVal s As String) As String
        s = Replace(Replace(s & "", "\", "\\"), """", "\""")
        s = Replace(Replace(s, vbCr, "\r"), vbLf, "\n")
        Return """" & s & """"
    End Function

    ''' <summary>
    ''' Trims a field and turns an empty result into a single space, so records joined with "_" keep
    ''' a visible value in every field.
    ''' </summary>
    Private Function fnPad(ByVal fld As String) As String
        Dim s As String
        If IsDBNull(fld) Then
            fld = ""
        End If
        s = Trim(fld)
        If s = "" Then s = " "
        Return s
    End Function


End Class
