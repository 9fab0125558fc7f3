' A caller of the PeachDB library: looks up a customer's price and stock for one part, then posts
' a web order for it. Usage: PeachDBExample <database folder> <customer code> <part> <quantity>
Imports PeachDBServer

Module Program
    ''' <summary>
    ''' Exits with 2 on a usage error, 1 when the lookup or the order fails, and 0 once the order is
    ''' posted.
    ''' </summary>
    Function Main(ByVal args As String()) As Integer
        If args.Length < 4 Then
            Console.WriteLine("usage: PeachDBExample <database folder> <customer code> <part> <quantity>")
            Return 2
        End If
        ' PeachDB takes the folder in Windows form; Mono maps the backslashes back under MONO_IOMAP=all.
        Dim folder As String = args(0).Replace("/", "\")
        Dim peach As New PeachDB()

        Dim lookup As New DataSet()
        ' The columns are added in this order because Rows.Add below fills them by position.
        Dim items As DataTable = lookup.Tables.Add("Items")
        For Each col As String In New String() {"Barcode", "Part", "Ord", "Description", "RefPrice", "Disc", "Price", "InStkQty", "Available"}
            items.Columns.Add(col)
        Next
        ' This fills Barcode with "", Part with the part argument and Ord with the quantity, and
        ' leaves the other six columns for the lookup.
        items.Rows.Add("", args(2), args(3))
        ' The row is later read from this items table, not from the returned dataset, so the
        ' printout relies on the lookup filling this same table.
        lookup = peach.GetProductStatusDS(lookup, "", args(1), folder)
        ' A DataSetName beginning with "!" is treated as the failure signal instead of an
        ' exception.
        If lookup.DataSetName.StartsWith("!") Then
            Console.WriteLine("Lookup failed: " & lookup.DataSetName)
            Return 1
        End If
        Dim row As DataRow = items.Rows(0)
        Console.WriteLine("{0} {1}: price {2} (list {3}, disc {4}), in stock {5}, available {6}",
                          row("Part"), row("Description"), row("Price"), row("RefPrice"), row("Disc"), row("InStkQty"), row("Available"))

        Dim order As New DataSet()
        Dim header As DataTable = order.Tables.Add("Pbstrans")
        For Each col As String In New String() {"CustCode", "BillTo", "OrderNo", "PackSlip", "Status", "DueDate", "Area", "Name",
                "Address1", "Address2", "Address3", "DelName", "DelAd1", "DelAd2", "DelAd3", "SalesMan", "UserID", "Courier",
                "ConNote", "Cartons", "Weight", "Message", "Freight", "Paid", "Tendered", "Change", "InvoicedBy", "PackedBy",
                "CheckedBy", "GLCode", "DeptCode", "PayDays", "PayDate", "CommRate", "CommAmount", "CashDiscRate", "CashDiscAmount"}
            ' DefaultValue "" makes every unset header column a blank string rather than DBNull.
            header.Columns.Add(col).DefaultValue = ""
        Next
        Dim h As DataRow = header.NewRow()
        h("CustCode") = args(1) : h("OrderNo") = "WEB1" : h("Status") = "F" : h("DueDate") = Today.ToString("yyyy-MM-dd") : h("UserID") = "example"
        header.Rows.Add(h)
        Dim lines As DataTable = order.Tables.Add("Stktrans")
        For Each col As String In New String() {"UID", "Part", "Description", "RefPart", "Ord", "Supp", "Price", "RefPrice", "Disc"}
            lines.Columns.Add(col).DefaultValue = ""
        Next
        ' The quantity goes into both Ord and Supp, and the price comes from the lookup row, so
        ' the order is placed at the customer price just shown.
        lines.Rows.Add("0", row("Part"), row("Description"), "", args(3), args(3), row("Price"), row("RefPrice"), "")
        Dim slip As String = peach.UpdateCustomerOrderDS(order, folder)
        ' Either form marks a failure; any other text is taken to be the packing slip number.
        If slip.StartsWith("!") Or slip.StartsWith("Error") Then
            Console.WriteLine("Order failed: " & slip)
            Return 1
        End If
        Console.WriteLine("Order posted: packing slip " & slip)
        Return 0
    End Function
End Module
