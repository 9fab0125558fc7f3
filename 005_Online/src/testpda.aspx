<%@ Page Inherits="Online.testpda" AutoEventWireup="false" %>
<html>
<head>
  <title>PDA parts</title>
  <script type="text/javascript">
    var selectedRow = null;
    function setMouseOverColor(row) { if (row != selectedRow) row.style.backgroundColor = '#ffffcc'; }
    function setMouseOutColor(row) { if (row != selectedRow) row.style.backgroundColor = ''; }
    function gridClick(row) {
      if (selectedRow) selectedRow.style.backgroundColor = '';
      selectedRow = row;
      row.style.backgroundColor = '#c0d8f0';
    }
    function gridKeyPress(row) {
      var e = window.event;
      var next = row.nextElementSibling;
      if (e && e.keyCode == 13 && next) gridClick(next);
    }
  </script>
</head>
<body>
  <form id="form1" runat="server">
    <asp:Label ID="Label1" runat="server" Text="Stock check" />
    <asp:Label ID="Label2" runat="server" Text="Store" />
    <asp:Label ID="Label4" runat="server" Text="Part" />
    <asp:Label ID="Label5" runat="server" Text="Description" />
    <asp:Label ID="Label6" runat="server" Text="In stock" />
    <asp:Label ID="Label7" runat="server" />
    <asp:Label ID="Label8" runat="server" />
    <asp:GridView ID="gvParts" runat="server" />
    <asp:GridView ID="GridView1" runat="server" />
  </form>
</body>
</html>
