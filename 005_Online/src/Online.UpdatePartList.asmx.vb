Imports System.Data.SqlServerCe
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports M4USMS
Imports System.Web
Imports System.Data.SqlClient
Imports Infragistics.WebUI.UltraWebGrid
Imports System.Drawing
Imports Infragistics.WebUI.Shared
Imports System.Xml.XPath
Partial Public Class Online
  Inherits System.Web.Services.WebService

#Region " Declares "
#End Region

#Region " Part List Download "
#Region "PartList Stock Update"

  ''' <summary>
  ''' Takes a batch of part-list lines in dx and inserts or updates them in the PartList table of
  ''' VELVATIX.Mdb under DBLocation, all inside one DAO transaction. It returns the part list number
  ''' as text, such as "42", because Trim drops the leading space that Str adds. On any failure it
  ''' returns "!" followed by the error message, and every change made in the call is rolled back.
  ''' </summary>
  <WebMethod()> Public Function UpdatePartList(ByVal dx As String, ByVal DBLocation As String) As String
      Dim ws As DAO.DBEngine = New DAO.DBEngine
      Dim txx As Integer = 0
      Dim partListNo As Single
      Dim cost As Double
      Dim part, description As String
      Dim lineNo, loc As Integer
      Dim rx() As String
      Dim rx1() As String
      Dim rsInfo As DAO.Recordset
      Dim ln, fmx As Integer
      Dim cName As String
      Dim nett As Double
      Dim dte As Object
      Dim dbPbo As DAO.Database
      Dim dbVelvatix As DAO.Database
      Dim rsPartList As DAO.Recordset
      Dim brand As String
      Dim ref As String
      Dim qty As Single
      Dim price As Double
      Dim rsBusInfo As DAO.Recordset
      Dim groupSep As String
      Dim fieldSep As String
      Dim barCode As String
      Dim recordSep As String
      Dim sup As String

      Try

          ' A location with no backslash is read as a dotted name, so "data.shop" becomes
          ' "data\shop" and a bare name such as "shop" becomes "\shop". A value that already holds
          ' a backslash is used unchanged.
          If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
              If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation      'put a slash at the start
              For loc = 1 To Len(DBLocation)
                  If Mid(DBLocation, loc, 1) = "." Then Mid(DBLocation, loc, 1) = "\" 'replace dots with slash
              Next
          End If

          If DBLocation = "" Then DBLocation = "c:\pbsvb"

          dbVelvatix = ws.OpenDatabase(DBLocation & "\VELVATIX.Mdb", False, False, ";pwd=" & dbPwd)
          dbPbo = ws.OpenDatabase(DBLocation & "\PBO.Mdb", False, False, ";pwd=" & dbPwd)

          rsInfo = dbVelvatix.OpenRecordset("Info")
          rsBusInfo = dbVelvatix.OpenRecordset("BusInfo")
          rsPartList = dbVelvatix.OpenRecordset("PartList")
          rsPartList.Index = "PRefLine"

          ' Setting txx to -1 right after BeginTrans tells the Catch block that a transaction is
          ' open. A failure while the databases are being opened therefore never calls Rollback.
          ws.BeginTrans()
          txx = -1

          rsInfo.MoveFirst()

          ' Every row written in this call gets the same date, taken from the first Info record
          ' and stored as dd/MM/yyyy text.
          dte = Format(rsInfo.Fields("Pbsdate").Value, "dd/MM/yyyy")
          groupSep = Chr(149)
          fieldSep = Chr(151)
          recordSep = Chr(155)

          ' The tilde pairs are translated in this order, so "~~|" yields a group separator
          ' followed by a literal "|", not a record separator.
          dx = dx.Replace("~~", groupSep)
          dx = dx.Replace("~_", fieldSep)
          dx = dx.Replace("~|", recordSep)

          rx = dx.Split(recordSep)

          partListNo = 0

          ' Starting at index 1 skips whatever comes before the first record separator. Each
          ' record needs at least 13 fields (0 to 12); a shorter one raises an index error that
          ' aborts and rolls back the whole batch.
          For ln = 1 To rx.GetUpperBound(0)
              rx1 = rx(ln).Split(fieldSep)
              ' A zero list number in the first field asks for a new list. BusInfo.PartListNo is
              ' then incremented once per call (a stored 41 gives 42), and later zero records
              ' reuse that number. A non-zero first field replaces the number for that record and
              ' the ones after it.
              If Val(rx1(0)) = 0 And partListNo = 0 Then
                  If EditRec(rsBusInfo) = False Then
                      Throw New Exception("Error-Edit " & rsBusInfo.Name & "-" & errorMessage)
                  End If
                  partListNo = Val(rsBusInfo.Fields("PartListNo").Value & "") + 1
                  rsBusInfo.Fields("PartListNo").Value = partListNo
                  If UpdateRec(rsBusInfo) = False Then
                      Throw New Exception("Error-Update " & rsBusInfo.Name & "-" & errorMessage)
                  End If
              End If
              If Val(rx1(0)) > 0 Then partListNo = Val(rx1(0))
              ref = rx1(1)
              lineNo = Val(rx1(2))
              part = rx1(3)
              description = rx1(4)
              brand = rx1(5)
              sup = rx1(6)
              qty = Val(rx1(7))
              price = Val(rx1(8))
              nett = Val(rx1(9))
              barCode = Trim(rx1(10))
              cost = Val(rx1(11))
              cName = rx1(12)
              fmx = rx.GetUpperBound(0)

              ' The PRefLine seek matches on list number, reference and line number. A matching
              ' row is edited in place and otherwise a new row is added, so sending the same lines
              ' again overwrites them instead of duplicating them.
              rsPartList.Seek("=", CSng(partListNo), ref, lineNo)

              If rsPartList.NoMatch = False Then
                  If EditRec(rsPartList) = False Then Throw New Exception("Error-EditRec " & rsPartList.Name & "-" & errorMessage)
              Else
                  If AddNewRec(rsPartList) = False Then Throw New Exception("Error-EditRec" & rsPartList.Name & "-" & errorMessage)
              End If

              rsPartList.Fields("PartListNo").Value = partListNo
              rsPartList.Fields("Reference").Value = ref
              rsPartList.Fields("Lne").Value = lineNo
              rsPartList.Fields("Part").Value = part
              rsPartList.Fields("Description").Value = description
              rsPartList.Fields("Brand").Value = brand
              rsPartList.Fields("Supplier").Value = sup
              rsPartList.Fields("Qty").Value = qty
              rsPartList.Fields("Price").Value = price
              rsPartList.Fields("Nett").Value = nett
              rsPartList.Fields("BarCode").Value = barCode
              rsPartList.Fields("Cost").Value = cost
              rsPartList.Fields("Date").Value = dte
              rsPartList.Fields("ComputerName").Value = cName

              If UpdateRec(rsPartList) = False Then Throw New Exception("Error-Update " & rsPartList.Name & "-" & errorMessage)
          Next

          ws.CommitTrans()
          rsBusInfo.Close()
          rsInfo.Close()
          rsPartList.Close()
          dbVelvatix.Close()
          dbPbo.Close()
          Return Trim(Str(partListNo))
      Catch ex As Exception
          If txx = -1 Then ws.Rollback()
          CloseQuietly(rsBusInfo)
          CloseQuietly(rsInfo)
          CloseQuietly(rsPartList)
          CloseQuietly(dbVelvatix)
          CloseQuietly(dbPbo)
          Return "!" & ex.Message
      End Try
  End Function

  ''' <summary>
  ''' UpdateRec, AddNewRec, EditRec and DeleteRec share one retry pattern. A failing call is retried
  ''' after Delay until cnt passes 3, which gives up to five attempts. The last exception text is
  ''' then left in errorMessage and False is returned, which callers turn into an exception.
  ''' </summary>
  Private Function UpdateRec(ByVal tbl As DAO.Recordset) As Object
      Dim cnt As Integer = 0
      errorMessage = ""
TryAgain:
    Try
      tbl.Update()
      Return True
    Catch ex As Exception
      If cnt > 3 Then
        errorMessage = ex.Message
        Return False
      End If
      Delay()
    End Try
    cnt = cnt + 1
    GoTo TryAgain
  End Function

  Private Function AddNewRec(ByVal tbl As DAO.Recordset) As Object
      Dim cnt As Integer = 0
      errorMessage = ""
TryAgain:
    Try
      tbl.AddNew()
      Return True
    Catch ex As Exception
      If cnt > 3 Then
        errorMessage = ex.Message
        Return False
      End If
      Delay()
    End Try
    cnt = cnt + 1
    GoTo TryAgain
  End Function

  Private Function EditRec(ByVal tbl As DAO.Recordset) As Object
      Dim cnt As Integer = 0
      errorMessage = ""
TryAgain:
    Try
      tbl.Edit()
      Return True
    Catch ex As Exception
      If cnt > 3 Then
        errorMessage = ex.Message
        Return False
      End If
      Delay()
    End Try
    cnt = cnt + 1
    GoTo TryAgain
  End Function

  Private Function DeleteRec(ByVal tbl As DAO.Recordset) As Object
      Dim cnt As Integer = 0
      errorMessage = ""
TryAgain:
    Try
      tbl.Delete()
      Return True
    Catch ex As Exception
      If cnt > 3 Then
        errorMessage = ex.Message
        Return False
      End If
      Delay()
    End Try
    cnt = cnt + 1
    GoTo TryAgain
  End Function

  ''' <summary>
  ''' Busy-waits until the rounded seconds-of-day value changes, so each pause lasts up to about one
  ''' second and keeps the thread spinning meanwhile.
  ''' </summary>
  Private Sub Delay()
      Dim intNow1 As Integer = Now.TimeOfDay.TotalSeconds
TryAgain:
    If intNow1 <> CInt(Now.TimeOfDay.TotalSeconds) Then GoTo StartProc
    GoTo TryAgain
StartProc:
  End Sub
#End Region


#End Region

End Class
