Option Strict Off
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Web
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports Infragistics.WebUI.UltraWebGrid
Imports M4USMS
Imports System.Web.Mail

Partial Public Class Online
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Checks each line of a delimited order string against the RefPart table of VELVATIXRef.Mdb
    ''' and rewrites that line's columns with the matching part, description, price, cost and
    ''' status. A line whose column 2 holds a 10-to-13 digit code is first looked up by a Seek on
    ''' the BarCode index. If that finds nothing, the part code in column 1 is queried instead,
    ''' excluding status DTS and accepting only a single hit. Matched lines have their quantity
    ''' rounded up to a whole number of packs, and unmatched lines are marked not found. The lines
    ''' are joined back in the same marker format and returned, and any exception yields a string
    ''' starting with "! " instead.
    ''' </summary>
    <WebMethod()> _
    Public Function GetProductRefStatus(ByVal dx As String, ByVal WHArea As String, ByVal CustCode As String, ByVal DBLocation As String) As String

        Dim pCheck As DAO.Recordset, i As Integer, RecCount As Integer, PackSize As Double, Prc1 As Double
        Dim Rec As Integer, RefSearchStr As String, Status As String, op As String, ErrCode As String
        Dim CllCode As Integer, PartCode As Integer, PartDesc As Integer, CllReqQty As Integer, CllPackQty As Integer
        Dim CllPrice As Integer, CllCost As Integer, CllPacked As Integer, CllReqWght As Integer, CllRefCode As Integer
        Dim CllTag As Integer, CllClass As Integer, CllPartCode As Integer, CllQC As Integer, CllCreditQty As Integer
        Dim CllCustPart As Integer
        Dim dbEng As New DAO.DBEngine
        Dim LocStr As String, c As Integer, valid As Boolean, CusAcc As String, MainDBLoc As String
        Dim db, rdb, sdb, pdb As DAO.Database

        RefSearchStr = ""

        Dim rec1 As DAO.Recordset, ads As String
        Dim dTable As New System.Data.DataTable
        Dim DsData As New System.Data.DataSet
        Dim dCol As DataColumn
        Dim RowArray() As String, CLineArray() As String, ColArray() As String
        Dim SearchCode As String, SearchLine As String
        Dim PackQty As Integer, ColValue As String, AORSA As String, AORsA1 As String, AORsA2 As String, ChrDelim3 As String
        Dim MultipleFound As Boolean, TmpStr As String, RValue As Double, Cost As Double
        Dim ChrDelim1 As String, ChrDelim2 As String, ReadQty As Double

        Try
            If System.IO.File.Exists("c:\ab_order.txt") = True Then
                Dim objReader3 As System.IO.StreamReader = System.IO.File.OpenText("c:\ab_order.txt")
                Dim Recstr As String = objReader3.ReadToEnd
                dx = Recstr
                objReader3.Close()
            End If

            ' Carriage returns and line feeds are stripped so they cannot end up inside a column
            ' value after splitting.
            dx = dx.Replace(vbCr, "")
            dx = dx.Replace(vbLf, "")

            ' Contstruct Database Location
            If Left(DBLocation, 2) = "./" Then
                ' Example: "./data/shop" becomes the application base directory followed by
                ' "data\shop", because Mid from position 3 drops the leading "./".
                DBLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If

            ' A bare name with no backslash becomes a rooted path: "pbs" becomes "\pbs" and
            ' "pbs.live" becomes "pbs\live". The > " " test skips empty input.
            If DBLocation > " " And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
                DBLocation = DBLocation.Replace(".", "\")
            End If

            ' An empty location falls back to the fixed default folder.
            If DBLocation = "" Then DBLocation = "c:\pbsvb"

            ' Each database is opened non-exclusive and read-only with the shared password. Only
            ' sdb is queried below, but all three are closed in Finally.
            sdb = dbEng.OpenDatabase(DBLocation & "\VELVATIXRef.Mdb", False, True, ";pwd=" & dbPwd)
            rdb = dbEng.OpenDatabase(DBLocation & "\VELVATIX.Mdb", False, True, ";pwd=" & dbPwd)
            pdb = dbEng.OpenDatabase(DBLocation & "\PBO.Mdb", False, True, ";pwd=" & dbPwd)

            ' Seek only works on a table-type recordset with an index selected, so the table is
            ' opened directly and BarCode is set as its index before the loop.
            pCheck = sdb.OpenRecordset("RefPart", , , )
            pCheck.Index = "BarCode"
            PackSize = 0

            ChrDelim1 = Chr(149)
            ChrDelim2 = Chr(151)
            ChrDelim3 = Chr(155)
            ' The markers are swapped for single characters before splitting. "~~" is replaced
            ' first so text like "~~_" keeps its "~~" instead of being read as "~" plus a column
            ' marker. It is restored after the final join.
            dx = dx.Replace("~~", ChrDelim1)
            dx = dx.Replace("~_", ChrDelim2)
            dx = dx.Replace("~|", ChrDelim3)
            CLineArray = dx.Split(ChrDelim3)
            ' Element 0, the text before the first line marker, is never split or changed and
            ' passes through to the result as it is.
            For i = 1 To CLineArray.GetUpperBound(0)

                ColArray = CLineArray(i).Split(ChrDelim2)

                ' Each line needs at least 13 columns because indexes up to 12 are written. A
                ' shorter line raises an exception, and the whole call then returns the "! " error
                ' string.
                SearchCode = ColArray(1)
                SearchLine = Trim(ColArray(2))

                MultipleFound = False

                ' Only a value of 10 to 13 characters made entirely of digits is tried as a
                ' barcode. "5012345678900" qualifies, while "50123-45678" fails at the dash and
                ' goes to the part-code lookup.
                If Len(SearchLine) >= 10 And Len(SearchLine) <= 13 Then
                    valid = True
                    For c = 1 To Len(SearchLine)
                        If Mid(SearchLine, c, 1) >= "0" And Mid(SearchLine, c, 1) <= "9" Then
                            valid = True
                        Else
                            valid = False
                            Exit For
                        End If
                    Next c
                    If valid = True Then

                        pCheck.Seek("=", SearchLine)

                        ' MultipleFound here just records that a match was made, which stops the
                        ' part-code lookup below from running.
                        If pCheck.NoMatch = False Then
                            MultipleFound = True
                            ColArray(1) = fnPad(pCheck.Fields("Part").Value & "")
                            ColArray(3) = fnPad(pCheck.Fields("Desc").Value & "")
                            ColArray(7) = Format(Val(pCheck.Fields("PriceA").Value & ""), "#####0.00")
                            ColArray(12) = ""
                            PackQty = Val(ColArray(5))
                            PackSize = Val(pCheck.Fields("PackSize").Value & "")
                            ' Quantity is rounded up to whole packs. Ordering 7 with PackSize 6
                            ' gives Int(7/6)=1, which differs from 1.1667, so 12 is written to
                            ' columns 5 and 6. An order of 12 stays 12.
                            If PackSize > 1 Then
                                If Int(PackQty / PackSize) <> (PackQty / PackSize) Then
                                    PackQty = (Int(PackQty / PackSize) + 1) * PackSize
                                    ColArray(5) = PackQty
                                    ColArray(6) = PackQty
                                End If
                            End If

                            ' These class-level price and discount fields are shared with the
                            ' other pricing methods of the class. This method sets them but does
                            ' not read them afterwards.
                            CRefPrice = Val(pCheck.Fields("PriceA").Value & "")
                            Cost = Val(pCheck.Fields("Cost").Value & "")

                            CustomerDisc = ""
                            ColArray(9) = Format(Cost, "#####0.00")
                            ColArray(4) = Trim(pCheck.Fields("Status").Value & "")

                        End If

                    End If

                End If

                If MultipleFound = False Then
                    ' Single quotes in the part code are doubled so they stay inside the SQL
                    ' string literal.
                    rec1 = sdb.OpenRecordset("Select * from RefPart where Part ='" & Replace(SearchCode, "'", "''") & "' and (Status<>'DTS')", , , )
                    If rec1.RecordCount > 0 Then
                        ' DAO RecordCount only counts rows visited so far, so the cursor is moved
                        ' to the last row before the exactly-one test. Two or more hits are
                        ' treated as not found.
                        rec1.MoveLast(0)
                        If rec1.RecordCount = 1 Then
                            ColArray(1) = fnPad(rec1.Fields("Part").Value & "")
                            ColArray(2) = fnPad(rec1.Fields("BarCode").Value & "")
                            ColArray(3) = fnPad(rec1.Fields("Desc").Value & "")
                            ColArray(7) = Format(Val(rec1.Fields("PriceA").Value & ""), "#####0.00")
                            ColArray(12) = ""
                            PackQty = Val(ColArray(5))
                            PackSize = Val(rec1.Fields("PackSize").Value & "")
                            If PackSize > 1 Then
                                If Int(PackQty / PackSize) <> (PackQty / PackSize) Then
                                    PackQty = (Int(PackQty / PackSize) + 1) * PackSize
                                    ColArray(5) = PackQty
                                    ColArray(6) = PackQty
                                End If
                            End If

                            CRefPrice = Val(rec1.Fields("PriceA").Value & "")
                            Cost = Val(rec1.Fields("Cost").Value & "")

                            CustomerDisc = ""
                            ColArray(9) = Format(Cost, "#####0.00")
                            ColArray(4) = Trim(rec1.Fields("Status").Value & "")

                            MultipleFound = True

                        End If
                    End If
                    rec1.Close()

                    ' Column 4 gets "X" as the not-found status alongside the description text.
                    If MultipleFound = False Then
                        ColArray(3) = "***Not Found"
                        ColArray(4) = "X"
                    Else

                    End If

                End If
                ' Columns are rejoined with the original "~_" marker. Any "~~" stays as its single
                ' character until after the final join.
                CLineArray(i) = String.Join("~_", ColArray)

            Next

            dx = String.Join("~|", CLineArray)
            dx = dx.Replace(ChrDelim1, "~~")

            GetProductRefStatus = dx

        Catch ex As Exception
            ' Errors are returned as text starting with "! " rather than raised, so callers must
            ' check for that prefix.
            GetProductRefStatus = "! " & ex.Message

        Finally
            ' Finally closes whatever was opened, even on error. rec1 is closed inside the loop
            ' instead.
            If pCheck IsNot Nothing Then pCheck.Close()
            If sdb IsNot Nothing Then sdb.Close()
            If rdb IsNot Nothing Then rdb.Close()
            If pdb IsNot Nothing Then pdb.Close()
        End Try
    End Function

End Class
