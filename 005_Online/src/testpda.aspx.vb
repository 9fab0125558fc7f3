' On the first request the page fills the gvParts grid with blank placeholder rows, and each data
' row it creates gets client-side script handlers for hover, key press and click.
Imports System.Data.SqlClient
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class testpda
    Inherits System.Web.UI.Page
    Dim m_iRowIdx As Integer = 0

#Region "Form Events"
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Renders the page as for the "ie5" client target, whatever the requesting browser
        ' reports.
        Page.ClientTarget = "ie5"
        ' Binding only on the first request avoids rebinding the grid to blank rows on each
        ' postback.
        If Not Page.IsPostBack Then
            Me.gvParts.DataSource = GetData()
            Me.gvParts.DataBind()
        End If
    End Sub
#End Region

    Private Function GetData() As DataTable
        Dim dDataTable As New DataTable
        dDataTable.Columns.Add("Part")
        dDataTable.Columns.Add("Description")
        dDataTable.Columns.Add("InStkQty")
        Dim Increment As Integer = 0

        ' The bound is inclusive, so Increment runs 0 through 20 and the table gets 21 empty rows.
        While Increment <= 20
            Dim datarow As DataRow = dDataTable.NewRow()
            datarow("Part") = ""
            datarow("Description") = ""
            datarow("InStkQty") = ""
            dDataTable.Rows.Add(datarow)
            Increment += 1
        End While
        Return dDataTable
    End Function

    Private Sub gvParts_RowCreated(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles gvParts.RowCreated
        ' Header, footer and pager rows are skipped, and each data row passes itself as this to
        ' the named script functions.
        If e.Row.RowType = DataControlRowType.DataRow Then
            e.Row.Attributes("onmouseover") = "setMouseOverColor(this);"
            e.Row.Attributes("onmouseout") = "setMouseOutColor(this);"
            e.Row.Attributes("onkeypress") = "gridKeyPress(this);"
            e.Row.Attributes("onclick") = "gridClick(this);"
        End If
    End Sub


End Class
