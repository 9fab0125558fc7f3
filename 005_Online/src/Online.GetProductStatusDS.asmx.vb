Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.Mail
Imports System.Math
Partial Public Class Online
    Inherits System.Web.Services.WebService

    <WebMethod()> _
    Public Function GetProductStatusDS(ByVal ds As System.Data.DataSet, ByVal WHArea As String, ByVal CustCode As String, ByVal DBLocation As String) As System.Data.DataSet
        Dim PartCode, BarCode As String
        Dim ARef, Ord As Integer
        Dim bFound As Boolean
        Dim szGrpCode As String

        Dim db, db2 As DAO.Database
        Dim rs, rs2, rs3, rs7, rs8, rsNewQty As DAO.Recordset
        Dim lPrice As Double
        Dim szWHCenter, sqlCriteria As String
        Dim bMixed As Boolean

        Try
            Dim TheApp As New DAO.DBEngine
            szWHCenter = ""

            If Left(DBLocation, 2) = "./" Then
                DBLocation = System.AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If

            If DBLocation > " " And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
                DBLocation = DBLocation.Replace(".", "\")
            End If

            If DBLocation = "" Then DBLocation = "c:\pbsvb"

            db2 = TheApp.OpenDatabase(DBLocation & "\VELVATIX.Mdb", False, True, ";pwd=" & dbPwd)
            db = TheApp.OpenDatabase(DBLocation & "\PBO.Mdb", False, True, ";pwd=" & dbPwd)

            'Get Info Details
            rsNewQty = db2.OpenRecordset("Select * From Info")
            rs8 = db2.OpenRecordset("Select * From VELVATIXInfo")
            rs = db2.OpenRecordset("Select * from Customer where Custcode = '" & Replace(CustCode, "'", "''") & "'")

            rs2 = db2.OpenRecordset("Product")
            rs2.Index = "BarCode"
            rs3 = db2.OpenRecordset("ProdCsgn")
            rs3.Index = "Part"
            '******* Check Csgn Warehouse
            szWHCenter = Trim(rsNewQty.Fields("CsgnWH").Value & "")
            If Len(Trim(WHArea)) > 1 Then szWHCenter = WHArea
            bMixed = Trim(rsNewQty.Fields("CsgnYN").Value)
            '*******

            'Check if cutomer exists
            If rs.RecordCount = 0 Then
                rsNewQty.Close()
                rs.Close()
                rs2.Close()
                db2.Close()
                db.Close()
                ds.DataSetName = "!CustomerNotFound"
                Return ds
            End If

            Dim szOrder As String = "ASC"
            sqlCriteria = "SELECT * FROM CustPrce WHERE CustCode = '" & Replace(Trim(rs.Fields("Custcode").Value & ""), "'", "''") & "'"
            If Trim(rs.Fields("PriceAs").Value & "") > "" Then
                If Trim(rs.Fields("PriceAs").Value & "") > Trim(rs.Fields("Custcode").Value & "") Then
                    szOrder = "DESC"
                Else
                    szOrder = "ASC"
                End If
                sqlCriteria = sqlCriteria & " or CustCode = '" & Replace(rs.Fields("PriceAs").Value & "", "'", "''") & "'"
            End If
            sqlCriteria = sqlCriteria & " ORDER BY CustCode " & szOrder & " , [Group] ASC, QtyPrice ASC"

            rs7 = db2.OpenRecordset(sqlCriteria)

            'Number of records
            ARef = rs7.RecordCount

            For iRow As Integer = 0 To ds.Tables(0).Rows.Count - 1

                'Find record using Barcode OR PartCode
                bFound = False
                BarCode = Trim(ds.Tables(0).Rows(iRow)("Barcode"))
                PartCode = Trim(ds.Tables(0).Rows(iRow)("Part"))
                Ord = Val(ds.Tables(0).Rows(iRow)("Ord"))

                'Barcode
                If BarCode > "" Then
                    rs2.Index = "Barcode"
                    rs2.Seek("=", BarCode)
                    If rs2.NoMatch Then
                        If PartCode > "" Then
                            'PartCode
                            rs2.Index = "Part"
                            rs2.Seek("=", PartCode)
                        End If
                    End If
                    If Not rs2.NoMatch Then bFound = True
                Else
                    'PartCode only
                    If PartCode > "" Then
                        'PartCode
                        rs2.Index = "Part"
                        rs2.Seek("=", PartCode)
                    End If
                    If Not rs2.NoMatch Then bFound = True
                End If

                'Get info
                If Not bFound Then
                    'Not found
                    ds.Tables(0).Rows(iRow)("Description") = "Not Found"
                Else
                    'Found
                    ds.Tables(0).Rows(iRow)("Part") = fnPad(rs2.Fields("Part").Value & "")
                    ds.Tables(0).Rows(iRow)("Description") = fnPad(rs2.Fields("Descr").Value & "")
                    ds.Tables(0).Rows(iRow)("RefPrice") = Format(Val(rs2.Fields("Price1").Value & ""), "#####0.00")
                    ds.Tables(0).Rows(iRow)("Disc") = ""

                    'Find multi-level pricing
                    If ARef > 20 Then
                        rs7.Close()
                        If rsNewQty.Fields("PriceLvl").Value = True Then
                            'Price Level
                            szGrpCode = Trim(rs2.Fields("PriceLvl").Value & "")
                        Else
                            If rs8.Fields("PriceBySupplier").Value = True Then
                                'Price by supplier
                                szGrpCode = Trim(rs2.Fields("PrefSupp").Value & "")
                            Else
                                'Price by group
                                szGrpCode = Trim(rs2.Fields("GrpCode").Value & "")
                            End If
                        End If

                        szOrder = "ASC"
                        sqlCriteria = "SELECT * FROM CustPrce WHERE CustCode = '" & Replace(Trim(rs.Fields("Custcode").Value & ""), "'", "''") & "'"
                        sqlCriteria = sqlCriteria & " and ([Group]='" & Replace(szGrpCode, "'", "''") & "' or Part = '" & Replace(rs2.Fields("Part").Value & "", "'", "''") & "')"

                        If Trim(rs.Fields("PriceAs").Value & "") > "" Then
                            If Trim(rs.Fields("PriceAs").Value & "") > Trim(rs.Fields("Custcode").Value & "") Then
                                szOrder = "DESC"
                            Else
                                szOrder = "ASC"
                            End If
                            sqlCriteria = sqlCriteria & " or CustCode = '" & Replace(rs.Fields("PriceAs").Value & "", "'", "''") & "'"
                        End If

                        sqlCriteria = sqlCriteria & " ORDER BY CustCode " & szOrder & " , [Group] ASC, QtyPrice ASC"

                        rs7 = db2.OpenRecordset(sqlCriteria)
                    End If

                    Ord = Val(ds.Tables(0).Rows(iRow)("Ord"))

                    CRefPrice = Val(rs2.Fields("Price1").Value & "")
                    lPrice = Val(rs2.Fields("Price1").Value & "")
                    CustomerDisc = ""
                    lPrice = CalcPrice(rs.Fields("PriceLvl").Value & "", lPrice, rsNewQty, rs2, rs, rs8, rs7)
                    lPrice = SpecPrice(rs.Fields("PriceLvl").Value & "", lPrice, rsNewQty, rs2, rs, rs8, rs7, Ord)
                    'Rebateable
                    If Val(rs.Fields("Rebate").Value & "") <> 0 And Trim(rs2.Fields("PriceLvl").Value & "") <> "N" Then
                        lPrice = lPrice * (100 - Val(rs.Fields("Rebate").Value & "")) / 100
                        lPrice = Rounding(lPrice, 0.01)
                    End If

                    'Markups
                    If Val(rs2.Fields("Markup").Value & "") <> 0 And (Trim(rs2.Fields("PriceLvl").Value & "") = "N" Or Trim(rs2.Fields("PriceLvl").Value & "") = "Y") Then
                        lPrice = lPrice * (100 + Val(rs2.Fields("Markup").Value & "")) / 100
                        lPrice = Rounding(lPrice, 0.01)
                    End If
                    ds.Tables(0).Rows(iRow)("Price") = Format(lPrice, "#####0.00")
                    ds.Tables(0).Rows(iRow)("InStkQty") = Format(Val(rs2.Fields("InStkQty").Value & ""), "#####0")
                    ds.Tables(0).Rows(iRow)("Available") = Val(rs2.Fields("InStkQty").Value & "") - Val(rs2.Fields("CustOrdQty").Value & "") - Val(rs2.Fields("BkOrdQty").Value & "")
                    ds.Tables(0).Rows(iRow)("Disc") = CustomerDisc
                    'Check for warehouse (bin quantities if applicable)
                    If bMixed And szWHCenter > "" And UCase(szWHCenter) <> "ALL" Then
                        rs3.Seek("=", rs2.Fields("Part").Value & "", szWHCenter)
                        If Not rs3.NoMatch Then
                            ds.Tables(0).Rows(iRow)("InStkQty") = Val(rs3.Fields("Instkqty").Value & "")
                            ds.Tables(0).Rows(iRow)("Available") = Val(rs3.Fields("InStkQty").Value & "") - Val(rs2.Fields("CustOrdQty").Value & "") - Val(rs2.Fields("BkOrdQty").Value & "")
                        Else
                            ds.Tables(0).Rows(iRow)("InStkQty") = 0
                            ds.Tables(0).Rows(iRow)("Available") = 0
                        End If
                    End If

                End If
            Next iRow
            rsNewQty.Close()
            rs8.Close()
            rs.Close()
            rs2.Close()
            rs7.Close()
            db2.Close()
            db.Close()

            Return ds

        Catch ex As Exception
            ds.DataSetName = "!" & Mid(ex.Message, 1, 49)
            Return ds
        End Try

    End Function

End Class
