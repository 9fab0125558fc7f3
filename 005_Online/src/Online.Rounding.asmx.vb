' Rounds a value half-up to the nearest cent or nearest 0.05, leaving it unchanged for any other
' step.
Option Explicit On
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Data.SqlClient
Imports System.Data.SqlServerCe
Imports System.Web
Imports System.IO.File
Imports System.Web.HttpServerUtility

Partial Public Class Online
    Inherits System.Web.Services.WebService

#Region "Private Function"
    Private Function Rounding(ByVal Temp As Double, ByVal RoundTo As Double) As Double
        ' Any RoundTo other than exactly 0.01 or 0.05 returns Temp as given.
        Rounding = Temp
        If RoundTo = 0.01 Then
            ' Adds half a step and floors, for example 1.234 gives 123.9, then 1.23.
            Rounding = Int((Temp + 0.005) * 100) / 100
        End If
        If RoundTo = 0.05 Then
            ' For example 1.06 gives 21.7, floored to 21, then 1.05.
            Rounding = Int((Temp + 0.025) * 20) / 20
        End If
    End Function
#End Region

End Class
