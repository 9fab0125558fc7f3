' Provides rounding and quoting helpers, plus an entry point that first merges order XML from a
' fixed local file into the supplied DataSet, when that file exists, and then passes the DataSet
' on to UpdateCustomerOrder.
Imports System.Data.SqlClient
Imports System.Data
Imports System.Math
Imports System.String
Imports System.IO

Partial Public Class PeachDB
    Private Function Rounding(ByVal Temp As Double, ByVal RoundTo As Double) As Double
        Rounding = Temp

        ' Adds half a cent, then truncates, e.g. 2.346 becomes Int(235.1)/100 = 2.35; any other
        ' RoundTo returns Temp unchanged.
        If RoundTo = 0.01 Then Rounding = Int((Temp + 0.005) * 100) / 100
        ' Rounds to the nearest 0.05, e.g. 1.07 becomes Int(21.9)/20 = 1.05.
        If RoundTo = 0.05 Then Rounding = Int((Temp + 0.025) * 20) / 20
    End Function
    Private Function f(ByVal s As String) As String
        ' Produces a quoted key with a colon, e.g. f("id") gives "id":.
        Return """" + s + """" + ":"
    End Function
    Private Function v(ByVal s As String) As String
        Return """" + s + """"
    End Function
    Private Function fnPad(ByVal fld As String) As String
        Dim temp As String
        If IsDBNull(fld) Then fld = ""
        temp = Strings.Trim(fld)
        ' Tests the trimmed text, so whitespace-only text comes back as one
        ' space.
        If temp = "" Then temp = " "
        Return temp
    End Function

    Public Function UpdateCustomerOrderDS(ByVal ds As DataSet, ByVal DBLocation As String) As String

        If File.Exists("c:\pbsvb\peachordertest4.xml") Then
            Using fs As StreamReader = File.OpenText("c:\pbsvb\peachordertest4.xml")
            Dim s As String
            s = fs.ReadToEnd()
            Dim dt As New DataTable()
            Dim myreader As New StringReader(s)

            ds.ReadXml(myreader, XmlReadMode.InferSchema)
            End Using
        End If


        UpdateCustomerOrderDS = UpdateCustomerOrder(ds, DBLocation)

    End Function


End Class
