' Writes a string as one line to the named file, replacing earlier contents; any error is caught
' and discarded.
Option Strict Off
Option Explicit On

Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols


Partial Public Class Online
  Inherits System.Web.Services.WebService

  Private Sub StoreOrder(ByVal ds As String, ByVal FleName As String)
    Try
      ' The Using block closes and flushes the writer even when WriteLine throws.
      Using sw As New System.IO.StreamWriter(FleName)
        sw.WriteLine(ds)
      End Using
    Catch
    End Try
  End Sub

End Class
