Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports Xunit

''' <summary>
''' The jobs that go through OLE DB (Jet and SQLOLEDB), SQL Server Compact and the report engine:
''' catalogs, outside stock, reference parts on the .sdf and the remittance e-mail.
''' </summary>
Public Class OutsideDataJobs

    <Fact>
    Public Sub CatalogListAndItemCount()
        Using t As New TestDatabases
            ' Each catalog starts with 0 lines; the answer's Lines column is counted fresh.
            t.Exec("icat.Mdb", "INSERT INTO Catalogs VALUES ('Ford', 0), ('Holden', 0), ('Ute+Van', 0)")
            File.Copy(t.PathOf("Catalog.Mdb"), t.PathOf("Ford.mdb"))
            ' Two of the three items match the make and model asked for.
            t.Exec("Ford.mdb", "INSERT INTO Items VALUES ('FORD', 'FALCON'), ('FORD', 'FALCON'), ('FORD', 'FOCUS')")
            Dim sql As String = "Select Catalog, Lines from Catalogs Order By Catalog"
            ' Holden has no catalog file and Ute+Van names several: both count 0 lines.
            Assert.Equal("3~_Catalog~_Lines~|3~_Ford~_2~|3~_Holden~_0~|3~_Ute+Van~_0", New Online.Online().GetCatalogs(sql, "", t.Location, "icat.mdb", "Ford", "Falcon"))
            Assert.Equal("3_Catalog_Lines|3_Ford_2|3_Holden_0|3_Ute+Van_0", New Online.CentralService().GetCatalogs(sql, "", t.Location, "icat.mdb", "Ford", "Falcon"))
        End Using
    End Sub

    <Fact>
    Public Sub CatalogQueryAndUpdate()
        Using t As New TestDatabases
            File.Copy(t.PathOf("Catalog.Mdb"), t.PathOf("Ford.mdb"))
            t.Exec("Ford.mdb", "INSERT INTO Items VALUES ('FORD', 'FALCON'), ('FORD', 'FOCUS'), ('MAZDA', '626')")
            Dim online As New Online.Online(), central As New Online.CentralService()
            ' Lowercase make and model still match the stored uppercase row, and the double-quoted
            ' text is taken as a Jet string.
            Assert.Equal("Success", online.UpdateCDX("Update Items Set Model = ""FALCON XR"" where Make = 'ford' and Model = 'falcon'", t.Location, "Ford.mdb"))
            ' Delete * is Jet syntax, and it removes the third item.
            Assert.Equal("Success", central.UpdateCDX("Delete * from Items where Make = 'Mazda'", t.Location, "Ford.mdb"))

            ' The count of a CountSQL goes in the first row's Make.
            Dim ds As DataSet = central.GetCData("Select Make, Model from Items where Model Like 'F*' Order By Model", "Select Count (*) from Items", "Items", "Ford", t.Location)
            ' After the delete two items remain, so the count is 2, written with a leading space
            ' over the first row's Make.
            Assert.Equal({" 2", "FALCON XR"}, ds.Tables("Items").Rows(0).ItemArray)
            Assert.Equal({"FORD", "FOCUS"}, ds.Tables("Items").Rows(1).ItemArray)
            Assert.Equal("2_Make_Model|2_FORD_FALCON XR|2_FORD_FOCUS", central.GetCDX("Select Make, Model from Items Order By Model", "", t.Location, "Ford.mdb"))
            ' Unlike GetDX, the count here is 1, the number of rows TOP 1 returned.
            Assert.Equal("1~_Make~_Model~|1~_FORD~_FOCUS", online.GetCDX("Select Top 1 Make, Model from Items Order By Model Desc", "", t.Location, "Ford.mdb"))
            ' Updating a catalog with no file answers ! rather than Success.
            Assert.StartsWith("!", online.UpdateCDX("Update Items Set Model = 'X'", t.Location, "Holden.mdb"))
            ' A catalog that cannot be read names the error in the DataSet.
            Assert.NotEqual("NewDataSet", central.GetCData("Select Make from Items", "", "Items", "Holden", t.Location).DataSetName)
        End Using
    End Sub

    <Fact>
    Public Sub OutsideStockLookupWithPrices()
        Using t As New TestDatabases
            ' The three store tables hold the part details, the stock and the prices, joined by
            ' the P codes.
            t.Exec("store.mdf", "INSERT INTO R1POS_PRODUCT_DETAILS VALUES ('P1', 'ABC12', 'BRAKE PAD', 'ACME'), ('P2', 'ABC123', 'DISC', 'ACME'), ('P3', 'ABD1', 'DRUM', 'ACME')")
            t.Exec("store.mdf", "INSERT INTO R1POS_INVENTORY_DETAILS VALUES ('P1', 4, 10), ('P2', 1, 0), ('P3', 2, 2)")
            t.Exec("store.mdf", "INSERT INTO R1POS_PRICING_DETAILS VALUES ('P1', 12.5), ('P2', 3), ('P3', 7)")
            ' The third pricing row is ABC12 under brand OTHER, so the brand filter has a match it
            ' must leave out.
            t.Exec("Pricing.Mdb", "INSERT INTO Pricing VALUES ('ABC12-X', 'Pad set', 'BENDIX', 'BENDIXCO', 20, 30.5, 'BR', '9300'), ('ABC129', 'Pad', 'BENDIX', 'BENDIXCO', 1, 1, 'BR', '9301'), ('ABC12', 'Pad', 'OTHER', 'X', 1, 1, 'BR', '9302')")
            ' The variable points the provider at the test folder; it is process-wide, so it is
            ' cleared in Finally.
            Environment.SetEnvironmentVariable("SQLOLEDB_FOLDER", t.Folder)
            Try
                ' ABC123 and ABC129 go on with a digit after the part asked for, so they are not it.
                Assert.Equal("2~_Part~_Desc~_Brand~_Supplier~_Price~_Cost~_OEM~_BarCode~_Status~_" &
                             "~|1~_ABC12~_BRAKE PAD~_JALVOLIA~_ACME~_12.50~_ ~_P1~_10~_4~_" &
                             "~|2~_ABC12-X~_Pad set~_BENDIX~_BENDIXCO~_20.00~_30.50~_BR~_9300~_ ~_",
                             New Online.Online().GetJALVOLIAPartsDX("abc12", "", "bendix", t.Location, "192.0.2.1", 10))
                ' With brand OTHER and a limit of 1, only the store's row comes back.
                Assert.Equal("1_Part_Desc_Brand_Supplier_Price_Cost_OEM_BarCode_Status_" &
                             "|1_ABC12_BRAKE PAD_SCA_ACME_12.50_ _P1_10_4_",
                             New Online.CentralService().GetSCAPartsDX("abc12", "", "OTHER", t.Location, "192.0.2.1", 1))
            Finally
                Environment.SetEnvironmentVariable("SQLOLEDB_FOLDER", Nothing)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub ReferencePartSearchOnTheSdf()
        Using t As New TestDatabases
            ' WA-12 appears under two brands, and WA-123 and WA12B test how far a part may run on
            ' past the part asked for.
            t.Exec("velvatix.sdf", "INSERT INTO RefPart (Part, CompressedPart, [Desc], Brand, MfgCode, PriceA, PriceB, PriceC, PriceD, Cost, BarCode, OEM, Status, PackSize) VALUES " &
                   "('WA-12', 'WA12', 'Wiper', 'BOSCH', 'B1', 10, 9, 8, 7.5, 5, '111', 'O1', '', '1'), " &
                   "('WA-123', 'WA123', 'Wiper long', 'BOSCH', 'B2', 1, 1, 1, 1, 1, '112', 'O2', '', '1'), " &
                   "('WA12B', 'WA12B', 'Wiper blade', 'BOSCH', 'B3', 2, 2, 2, 2, 1, '113', 'O3', 'NEW', '2'), " &
                   "('WA-12', 'WA12', 'Wiper', 'NGK', 'N1', 3, 3, 3, 3, 1, '114', 'O4', '', '1')")
            ' Found by part or by the part without its signs, of the brand asked for, in part order.
            Assert.Equal("RecordCount~_Part~_Desc~_Brand~_Supplier~_Price~_Cost~_OEM~_BarCode~_Status~_PackSize~_Price1~_Price2~_Price3~_Price4~_" &
                         "~|1~_WA-12~_Wiper~_BOSCH~_B1~_10.00~_5.00~_O1~_111~_REF~_1~_10.00~_9.00~_8.00~_7.50~_" &
                         "~|2~_WA12B~_Wiper blade~_BOSCH~_B3~_2.00~_1.00~_O3~_113~_NEW~_2~_2.00~_2.00~_2.00~_2.00~_",
                         New Online.Online().GetRefPartsSQLDX("wa-12", "", "bosch", t.Location, 10, "velvatix.sdf"))
            ' An empty part finds every part of the brand.
            Assert.Equal(4, New Online.Online().GetRefPartsSQLDX("", "", "bosch", t.Location, 10, "velvatix.sdf").Split({"~|"}, StringSplitOptions.None).Length)
        End Using
    End Sub

    <Fact>
    Public Sub RemittanceEmailWithItsPdf()
        Using t As New TestDatabases
            t.Exec("VELVATIX.Mdb", "INSERT INTO Info (Name) VALUES ('Velvatix Store')")
            ' Mail goes to the loopback host with empty credentials, where the fake server below
            ' listens.
            t.Exec("VELVATIX.Mdb", "INSERT INTO BusInfo (EmailFrom, EmailHost, EmailUserID, EmailPassword) VALUES ('office@store.example', '127.0.0.1', '', '')")
            t.Exec("VELVATIX.Mdb", "INSERT INTO Supplier (SuppCode, Name, Email) VALUES ('ACME', 'Acme Parts', 'accounts@acme.example')")
            ' Batch 7 has one payment, R100, whose ID also names the PDF.
            t.Exec("VELVATIX.Mdb", "INSERT INTO Pbstrans (ID, SuppCode, BatchNo, DueDate, Received) VALUES ('R100', 'ACME', 7, '2026-12-01 00:00:00', 150)")
            t.Exec("VELVATIX.Mdb", "INSERT INTO InvPmt (Batch, InvNo, Amount) VALUES (7, 'INV-55', 150)")
            ' The report goes where the code looks: the base folder and its name, joined as they are
            ' (the host's base folder ends in a separator, the test runner's does not).
            File.Copy(Path.Combine(t.Site, "SupplierRemittance.rpt"), AppDomain.CurrentDomain.BaseDirectory & "SupplierRemittance.rpt", True)

            ' Batch 8 has no payment, so nothing is sent.
            Assert.Equal("! Not found - 8", New Online.Online().SendEmailRemittance(t.Location, 8))
            ' The listener must be started before sending, or the connection is refused.
            Dim listener As New TcpListener(IPAddress.Loopback, 25)
            listener.Start()
            Try
                ' The fake server runs on another task because AcceptTcpClient blocks until the
                ' send connects.
                Dim mail = Task.Run(Function() ReceiveMail(listener))
                Dim sent As String = New Online.Online().SendEmailRemittance(t.Location, 7)
                ' The answer is passed as the failure message, so an error text shows up in the
                ' output.
                Assert.True(sent = "Sent - accounts@acme.example", sent)
                ' Result waits until the client sends QUIT or closes the connection.
                Dim message As String = mail.Result
                Assert.Contains("RCPT TO:<accounts@acme.example>", message)
                Assert.Contains("Subject: Remittance advice from Velvatix Store", message)
                ' The attachment R100.pdf lists the rows of the report's tables.
                Dim part As Integer = message.IndexOf("content-disposition: attachment", StringComparison.OrdinalIgnoreCase)
                ' The attachment's body starts after the blank line that ends its headers.
                Dim start As Integer = message.IndexOf(vbCrLf & vbCrLf, part) + 4
                ' The base64 body runs to the next -- boundary, and it is decoded as ASCII so the
                ' PDF text can be searched.
                Dim pdf As String = Encoding.ASCII.GetString(Convert.FromBase64String(message.Substring(start, message.IndexOf("--", start) - start)))
                Assert.Contains("filename=R100.pdf", message.Substring(part, start - part))
                Assert.StartsWith("%PDF-", pdf)
                Assert.Contains("INV-55", pdf)
                Assert.Contains("(Acme Parts", pdf)
            Finally
                ' Stopping in Finally frees the port even when an assert fails.
                listener.Stop()
            End Try
        End Using
    End Sub

    ''' <summary>Plays an SMTP server for one client and gives back what it sent.</summary>
    Private Shared Function ReceiveMail(ByVal listener As TcpListener) As String
        Dim got As New StringBuilder
        ' AutoFlush sends each reply at once, and NewLine is CRLF, which SMTP requires.
        Using client As TcpClient = listener.AcceptTcpClient(), s As NetworkStream = client.GetStream(),
              r As New StreamReader(s, Encoding.ASCII), w As New StreamWriter(s, Encoding.ASCII) With {.AutoFlush = True, .NewLine = vbCrLf}
            ' The client waits for this greeting before its first command.
            w.WriteLine("220 localhost")
            Do
                Dim line As String = r.ReadLine()
                ' A null line means the client closed the connection, which ends the session.
                If line Is Nothing Then Exit Do
                got.Append(line).Append(vbCrLf)
                If line.ToUpperInvariant() = "DATA" Then
                    ' After 354 the lines are the message itself, up to a line holding only a dot.
                    w.WriteLine("354 go on")
                    Do
                        line = r.ReadLine()
                        If line Is Nothing OrElse line = "." Then Exit Do
                        got.Append(line).Append(vbCrLf)
                    Loop
                ElseIf line.ToUpperInvariant() = "QUIT" Then
                    ' QUIT gets 221 and leaves without the 250 below.
                    w.WriteLine("221 bye")
                    Exit Do
                End If
                ' Every other command, and the end of DATA, is acknowledged with 250.
                w.WriteLine("250 ok")
            Loop
        End Using
        Return got.ToString()
    End Function
End Class
