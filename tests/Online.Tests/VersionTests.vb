Imports System.IO
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Xunit

Public Class VersionTests
    <Fact>
    Public Sub AVersionAndCreateCsv()
        ' TestDatabases makes a fresh temp folder holding the shop's databases and deletes it on
        ' Dispose, so out.csv never outlives the test.
        Using t As New TestDatabases
            Dim svc As New Online.Online
            Assert.Equal("Online Version is 12.6", svc.AVersion())
            ' Each record ends with ~|, each field with ~_; commas inside a field become spaces.
            Assert.Equal("Success", svc.CreateCSV("out.csv", t.Folder, "A1~_Nut, steel~_2~_~|B2~_Bolt~_5~_~|", False))
            ' Passing True makes this call add to out.csv instead of replacing it, so the file
            ' read back holds the first call's two records and then C3's.
            Assert.Equal("Success", svc.CreateCSV("out.csv", t.Folder, "C3~_Pin~_1~_~|", True))
            Assert.Equal({"A1,Nut  steel,2", "B2,Bolt,5", "C3,Pin,1"}, File.ReadAllLines(Path.Combine(t.Folder, "out.csv")))
        End Using
    End Sub

    ''' <summary>The page class with its grid created, as the markup in testpda.aspx does.</summary>
    Private Class Page
        Inherits Online.testpda
        Public Function RenderGrid() As String
            ' Outside ASP.NET no markup creates the grid, so it is assigned here before Page_Load
            ' fills it.
            gvParts = New GridView
            Page_Load(Me, EventArgs.Empty)
            Dim sw As New StringWriter
            gvParts.RenderControl(New HtmlTextWriter(sw))
            Return sw.ToString()
        End Function
    End Class

    <Fact>
    Public Sub TestPdaRendersItsGrid()
        Dim html As String = New Page().RenderGrid()
        Assert.Contains("<th scope=""col"">Part</th><th scope=""col"">Description</th><th scope=""col"">InStkQty</th>", html)
        ' Splitting on the attribute gives one more piece than there are matches, so Length - 1
        ' counts the clickable rows: 21 here.
        Assert.Equal(21, html.Split({"onclick=""gridClick(this);"""}, StringSplitOptions.None).Length - 1)
        Assert.Contains("onmouseover=""setMouseOverColor(this);"" onmouseout=""setMouseOutColor(this);"" onkeypress=""gridKeyPress(this);""", html)
    End Sub
End Class
