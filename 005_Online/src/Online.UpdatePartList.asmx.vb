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

  <WebMethod()> Public Function UpdatePartList(ByVal dx As String, ByVal DBLocation As String) As String
      Dim ws As DAO.DBEngine = New DAO.DBEngine
      Dim txx As Integer = 0
      Dim pl As Single
      Dim cost As Double
      Dim pl1, pl2 As String
      Dim li, loc As Integer
      Dim rx() As String
      Dim rx1() As String
      Dim cn As DAO.Recordset
      Dim ln, fmx As Integer
      Dim cName As String
      Dim nett As Double
      Dim dte As Object
      Dim db As DAO.Database
      Dim db1 As DAO.Database
      Dim rec As DAO.Recordset
      Dim brand As String
      Dim ref As String
      Dim qty As Single
      Dim px As Double
      Dim cx As DAO.Recordset
      Dim p2 As String
      Dim bar As String
      Dim barCode As String
      Dim pl5 As String
      Dim sup As String

      Try

          If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
              If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation      'put a slash at the start
              For loc = 1 To Len(DBLocation)
                  If Mid(DBLocation, loc, 1) = "." Then Mid(DBLocation, loc, 1) = "\" 'replace dots with slash
              Next
          End If

          If DBLocation = "" Then DBLocation = "c:\pbsvb"

          db1 = ws.OpenDatabase(DBLocation & "\VELVATIX.Mdb", False, False, ";pwd=" & dbPwd)
          db = ws.OpenDatabase(DBLocation & "\PBO.Mdb", False, False, ";pwd=" & dbPwd)

          cn = db1.OpenRecordset("Info")
          cx = db1.OpenRecordset("BusInfo")
          rec = db1.OpenRecordset("PartList")
          rec.Index = "PRefLine"

          ws.BeginTrans()
          txx = -1

          cn.MoveFirst()

          dte = Format(cn.Fields("Pbsdate").Value, "dd/MM/yyyy")
          p2 = Chr(149)
          bar = Chr(151)
          pl5 = Chr(155)

          dx = dx.Replace("~~", p2)
          dx = dx.Replace("~_", bar)
          dx = dx.Replace("~|", pl5)

          rx = dx.Split(pl5)

          pl = 0

          For ln = 1 To rx.GetUpperBound(0)
              rx1 = rx(ln).Split(bar)
              If Val(rx1(0)) = 0 And pl = 0 Then
                  If EditRec(cx) = False Then
                      Throw New Exception("Error-Edit " & cx.Name & "-" & errorMessage)
                  End If
                  pl = Val(cx.Fields("PartListNo").Value & "") + 1
                  cx.Fields("PartListNo").Value = pl
                  If UpdateRec(cx) = False Then
                      Throw New Exception("Error-Update " & cx.Name & "-" & errorMessage)
                  End If
              End If
              If Val(rx1(0)) > 0 Then pl = Val(rx1(0))
              ref = rx1(1)
              li = Val(rx1(2))
              pl1 = rx1(3)
              pl2 = rx1(4)
              brand = rx1(5)
              sup = rx1(6)
              qty = Val(rx1(7))
              px = Val(rx1(8))
              nett = Val(rx1(9))
              barCode = Trim(rx1(10))
              cost = Val(rx1(11))
              cName = rx1(12)
              fmx = rx.GetUpperBound(0)

              rec.Seek("=", CSng(pl), ref, li)

              If rec.NoMatch = False Then
                  If EditRec(rec) = False Then Throw New Exception("Error-EditRec " & rec.Name & "-" & errorMessage)
              Else
                  If AddNewRec(rec) = False Then Throw New Exception("Error-EditRec" & rec.Name & "-" & errorMessage)
              End If

              rec.Fields("PartListNo").Value = pl
              rec.Fields("Reference").Value = ref
              rec.Fields("Lne").Value = li
              rec.Fields("Part").Value = pl1
              rec.Fields("Description").Value = pl2
              rec.Fields("Brand").Value = brand
              rec.Fields("Supplier").Value = sup
              rec.Fields("Qty").Value = qty
              rec.Fields("Price").Value = px
              rec.Fields("Nett").Value = nett
              rec.Fields("BarCode").Value = barCode
              rec.Fields("Cost").Value = cost
              rec.Fields("Date").Value = dte
              rec.Fields("ComputerName").Value = cName

              If UpdateRec(rec) = False Then Throw New Exception("Error-Update " & rec.Name & "-" & errorMessage)
          Next

          ws.CommitTrans()
          cx.Close()
          cn.Close()
          rec.Close()
          db1.Close()
          db.Close()
          Return Trim(Str(pl))
      Catch ex As Exception
          If txx = -1 Then ws.Rollback()
          Return "!" & ex.Message
      End Try
  End Function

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
