Imports System
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports System.Drawing
Imports System.IO
Imports System.Web
Imports System.Web.Services
Imports System.Web.Caching
Imports System.Web.Services.Protocols
Imports System.Web.UI
Imports System.Web.UI.Page

Imports DAO
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared

Imports Infragistics.WebUI
Imports Infragistics.WebUI.UltraWebGrid
Imports System.Web.HttpContext


Partial Public Class Online
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Reads a pipe-delimited file and adds or edits one RefPart row per line, keyed by OEM. It
    ''' returns "Success" when the loop ends, including after a cancel, or "!" plus the message
    ''' after any exception.
    ''' </summary>
    <WebMethod()> _
    Public Function ImportProducts(ByVal db As String, ByVal fle As String, ByVal CreateNew As Boolean) As Object

        Dim sdb As Database = Nothing, Product As Recordset = Nothing, Cat As Recordset = Nothing
        Dim fln As StreamReader = Nothing

        Try

            Dim dao As New DBEngine
            Dim Rows, UpdatedFromWeb, OrderedFromWeb, CancelledFromWeb As Long
            Dim oem, Part, Brand, Descrip, SIC, CatGroup, CatCode As String, PriceA, Cost As Single
            Dim DBDir, DefaultPath As String
            Dim Flds(11) As String
            fln = System.IO.File.OpenText(fle)
            Dim Rec As String, Status As String
            Dim PackSz As Single
            Dim Tsk As String

            DBDir = UCase(db) : DBDir = DBDir.Replace("VELVATIX", "PBZ")                          ' 06/24/14 Temporary change to VELVATIX7 w 0 margin items


            ' The recordsets are opened as tables so that setting Index makes Seek available on
            ' OEM and GroupCode.
            sdb = dao.OpenDatabase(db, False, False, ";pwd=" & dbPwd)
            Product = sdb.OpenRecordset("RefPart")
            Product.Index = "OEM"
            Cat = sdb.OpenRecordset("Category")
            Cat.Index = "GroupCode"

            ' The first line is read and discarded as a header, so a file with only one line
            ' imports nothing.
            Rec = fln.ReadLine()
            Do
                Rec = fln.ReadLine()
                If Rec Is Nothing Then Exit Do
                Flds = Rec.Split("|"c)
                ' Lines with fewer than 12 fields are skipped and are not counted toward progress.
                If Flds.Length < 12 Then Continue Do
                Tsk = Flds(0).ToString.Replace("""", "")
                oem = Flds(1).ToString.Replace("""", "") : Part = Flds(2).ToString.Replace("""", "")
                Descrip = Flds(3).ToString.Replace("""", "") : SIC = Flds(4).ToString.Replace("""", "")
                Brand = Flds(5).ToString.Replace("""", "") : Status = Flds(6).ToString.Replace("""", "")
                ' Val reads only the leading number, so "12.50" gives 12.5, "7kg" gives 7, and a
                ' blank gives 0.
                Cost = Val(Flds(7).ToString.Replace("""", "")) : PackSz = Val(Flds(8).ToString.Replace("""", ""))
                CatGroup = Flds(9).ToString.Replace("""", "") : CatCode = Flds(10).ToString.Replace("""", "")
                PriceA = Val(Flds(11).ToString.Replace("""", ""))

                ' Only OEM codes longer than 9 characters are written. Shorter rows are still
                ' counted in Rows.
                If Len(oem) > 9 Then
                    Product.Seek("=", oem)

                    If Product.NoMatch = True Then
                        Product.AddNew()
                    Else
                        Product.Edit()
                    End If

                    Product("OEM").Value = oem

                    ' A value must sort after "." to be copied, so a blank field keeps the stored
                    ' value. Mid cuts text to the column's Size, so a 40-character description in
                    ' a 30-wide column keeps its first 30 characters.
                    If oem > "." Then Product("BarCode").Value = Mid(oem, 1, Product("BarCode").Size)
                    If Part > "." Then Product("Part").Value = Mid(Part, 1, Product("Part").Size)
                    If Descrip > "." Then Product("Desc").Value = Mid(Descrip, 1, Product("Desc").Size)
                    If Brand > "." Then Product("Brand").Value = Mid(Brand, 1, Product("Brand").Size)

                    ' Any status other than N or O leaves the stored Status unchanged.
                    If Status = "N" Then                                            ' Update inventory and Order Units
                        UpdatedFromWeb += 1
                        Product("Status").Value = "STK"                          ' 11/21/13 Update inventory
                    ElseIf Status = "O" Then
                        Product("Status").Value = "ORD"                         ' 11/21/13 Order from vendor
                        OrderedFromWeb += 1
                    Else
                        CancelledFromWeb += 1
                    End If

                    ' Cost and PriceA are written on every matched row, so a blank field sets them
                    ' to 0.
                    Product("Cost").Value = Cost
                    Product("PriceA").Value = PriceA
                    ' A pack size of 1 or less leaves the stored PackSize unchanged.
                    If PackSz > 1 Then Product("PackSize").Value = Mid(Trim(PackSz.ToString), 1, Product("PackSize").Size)
                    If CatCode > "." Then Product("Category").Value = Mid(CatCode, 1, Product("Category").Size)
                    Product("MfgCode").Value = ("AUTBRA")
                    ' ">=" finds the first GroupCode at or after the first four SIC characters.
                    ' For example, SIC "12345" seeks "1234" and takes the next code when there is
                    ' no exact match.
                    Cat.Seek(">=", Mid(SIC, 1, 4))

                    If Cat.NoMatch = False Then
                        If Cat("SubCategoryName").Value > "." Then Product("SubCategory").Value = Cat("SubCategoryName")
                    Else
                        Tsk = "1"
                    End If

                    Product.Update()
                End If


                Rows += 1
                ' Every 1000th counted row reports progress. A False result stops reading, and the
                ' method still returns "Success".
                If (Rows Mod 1000) = 0 Then                        ' Update Progress Bar
                    If UpdateProgress("FileUpdate", Rows) = False Then Exit Do               ' Bump up progress bar, exit if server has cancelled task
                End If

            Loop

            Product.Close() : Cat.Close()
            sdb.Close()

            Return "Success"

        Catch Ex As Exception
            ' Recordsets are closed here only on failure. The success path closes them before
            ' returning.
            If Product IsNot Nothing Then Product.Close()
            If Cat IsNot Nothing Then Cat.Close()
            If sdb IsNot Nothing Then sdb.Close()
            Return ("!" + Ex.Message)
        Finally
            ' The reader is closed on both paths.
            If fln IsNot Nothing Then fln.Close()
        End Try

    End Function

    ''' <summary>
    ''' Stores ProgressCount for TaskID in Progress.mdb, which DisplayProgress also reads. It
    ''' returns False only when that method has set the count to -1 to cancel.
    ''' </summary>
    Private Function UpdateProgress(ByVal TaskID As String, ByVal ProgressCount As Single) As Boolean

        Dim Sdb As Database = Nothing, dao As New DBEngine, St As Recordset

        Sdb = dao.OpenDatabase(AppDomain.CurrentDomain.BaseDirectory & "Progress.mdb", False, False, ";pwd=" & dbPwd)
        St = Sdb.OpenRecordset("Status") : St.Index = "TaskID"
        St.Seek("=", TaskID)

        Try
            If St.NoMatch = False Then                                  ' If task already in progress file
                ' The stored text is compared with the number -1, which is the value
                ' DisplayProgress writes when CancelTask is True.
                If LCase(St("ProgressCount").Value & "") = -1 Then               ' If web page has cancelled task
                    EditRec(St)
                    ' The count is reset to 0 so that a cancel is acted on only once.
                    St("ProgressCount").Value = 0
                    UpdateRec(St)
                    Return False
                Else
                    EditRec(St)
                End If
            Else
                AddNewRec(St)
                St("TaskID").Value = TaskID

            End If


            St("ProgressCount").Value = ProgressCount
            UpdateRec(St)

            Return True

        Catch Ex As Exception
            ' Errors return True, so a progress failure does not stop the import.
            Return True
        Finally
            St.Close() : Sdb.Close()
        End Try

    End Function


    ''' <summary>
    ''' Returns the stored count as text, "" when TaskID has no row, or "!" plus the message after
    ''' an exception. Ret is read before a cancel is written, so the caller gets the count from
    ''' before the cancel.
    ''' </summary>
    <WebMethod()> _
    Public Function DisplayProgress(ByVal TaskID As String, ByVal CancelTask As Boolean) As Object

        Dim dao As New DBEngine, Sdb As Database = Nothing, Ret As String, St As Recordset
        Sdb = dao.OpenDatabase(AppDomain.CurrentDomain.BaseDirectory & "Progress.mdb", False, False, ";pwd=" & dbPwd)
        St = Sdb.OpenRecordset("Status") : St.Index = "TaskID"
        St.Seek("=", TaskID)

        Try
            If St.NoMatch = False Then
                Ret = Trim(St("ProgressCount").Value & "")
                If CancelTask = True Then
                    EditRec(St)
                    St("ProgressCount").Value = -1
                    UpdateRec(St)
                End If
            Else
                Ret = ""
            End If
        Catch Ex As Exception
            St.Close() : Sdb.Close()
            Return "!" & Ex.Message
        End Try

        ' Both objects are closed here on success. The Catch block closes them before its own
        ' return.
        St.Close() : Sdb.Close()

        Return Ret

    End Function

End Class
