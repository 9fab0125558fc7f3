Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Web
Imports System
Imports System.Data
Imports System.Math
Imports System.Xml.Serialization
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports DAO
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.Shared

Partial Public Class Online
    Inherits System.Web.Services.WebService


    ''' <summary>
    ''' Saves a supplier order sent as one delimited string. A header group and a line group are
    ''' parsed into DataTables, and the raw string is stored in a per-supplier file. Inside one DAO
    ''' transaction the method then writes the order header (VelvatixTrans), its StkTrans lines and
    ''' SOInv rows, and adjusts supplier-ordered quantities and values on Product and, when
    ''' consignment is on, on ProdCsgn. It returns the order number as text. Thrown failures return
    ''' "!" plus the message; missing supplier, order or line UID return "Error - ..." after a
    ''' rollback.
    ''' </summary>
    <WebMethod()> Public Function UpdateSupplierOrderDX(ByVal ds As String, ByVal DBLocation As String) As String

        ' XNo is the batch number written to the header and to every saved line. InvNo is never
        ' assigned here, so it keeps its default of 0.
        Dim XNo As Long, InvNo As Long
        Dim TransCount As Integer
        Dim dbe As New DAO.DBEngine
        Dim Area As String, J As Integer
        Dim CsgnT As Recordset
        Dim CsgnWh As String, SS As String, Trans As String
        Dim qstring() As String
        Dim XDueDate As DateTime, SO As String
        Dim Freight2 As Double, TT As Double
        Dim GstInclude As Short
        Dim SOTrn As String
        Dim InfoT As Recordset
        Dim Items As Integer
        Dim Nett As Double
        Dim toPart As String, toSupp As Single
        Dim tempOrder As Long, XOrdNo As String
        Dim XPart As String
        Dim Nett2 As Double
        Dim StoreDB As Database
        Dim xRunDate As DateTime
        Dim PandDB As Database
        Dim VelvatixInfoT As Recordset, rsVelvatixTrans As Recordset
        Dim ProdgrphT As Recordset
        Dim taxRateG As Single
        Dim ProductT As Recordset
        Dim TPP As Double
        Dim I1 As Integer
        Dim SuppgrphT As Recordset, SOTrnT As Recordset, StktransT As Recordset
        ' These hold single characters that replace the two-character markers in the payload, so
        ' String.Split can cut on one character.
        Dim fieldSep As String, recordSep As String, groupSep As String, XStatus As String
        Dim Stktrans2T As Recordset
        Dim nettTotal As Double
        Dim suppCode As String
        Dim UpdateSupplierOrderDS As DataSet
        Dim SupplierT As Recordset
        ' TaxA to TaxH collect the pre-tax line Nett for each tax code, one total per letter.
        Dim TaxA As Double, TaxB As Double, TaxC As Double, TaxD As Double
        Dim TaxE As Double, TaxF As Double, TaxG As Double, TaxH As Double
        Dim GS As Single
        Dim TNett2 As Double
        Dim Ac As Recordset
        Dim strRealTime As String, taxCode As String
        Dim Table4 As Recordset
        Dim SearchString As String

        ' An empty ds is replaced by a fixed order string and folder, so the method still runs end
        ' to end on that data.
        If ds = "" Then
            ds = "UID~_SuppCode~_BillTo~_Name~_Address1~_Address2~_Address3~_DelName~_DelAd1~_DelAd2~_DelAd3~_PackSlip~_OrderNo~_DueDate~_Reference~_SalesMan~_Courier~_ConNote~_Cartons~_Weight~_Message~_SubTotal~_Freight~_GST~_Total~_Area~_Status~_UserID~_Paid~_PmtMethod~_Tendered~_Change~_InvoicedBy~_PackedBy~_CheckedBy~_CashDiscRate~_CashDiscAmount~_CommRate~_CommAmount~_PayDays~_PayDate~_DeptCode~_GLCode~|0~_517~_517 ~_Test Company~_1 Example Street~_Sampleton~_VIC 3999~_Test Company~_EXAMPLE AVENUE SAMPLETON~_ .~_ .  ~_.~_TEST~_24/Aug/2007~_.~_LB~_.~_.~_.~_.~_.~_6.90~_12.90~_1.98~_21.78~_.~_Final~_SPE~EXT~_0~_.~_0~_0~_.~_.~_.~_.~_.~_.~_.~_.~_.~_.~_~~RecordCount~_Part~_RefPart~_Description~_Status~_Ord~_Supp~_RefPrice~_Disc~_Price~_Total~_UID~|0~_A1001~_ ~_Cut Off Disc For Ar2300 {5}  ~_0~_1~_1~_6.90  ~_. ~_6.90  ~_6.90  ~_ "
            DBLocation = "d:\freetime"
        End If

        Try
            Trans = ds

            ' A "./" prefix makes the path relative to the application's base directory. For
            ' example, "./data/pbs" becomes BaseDirectory & "data\pbs", with forward slashes
            ' turned into backslashes.
            If Left(DBLocation, 2) = "./" Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            ' A location with no backslash is read as dot-separated. Without a dot it gets a
            ' leading "\"; with dots, each dot becomes a backslash, so "x.y" becomes "x\y".
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then
                    DBLocation = "\" & DBLocation
                End If
                For J = 1 To Len(DBLocation)
                    If Mid(DBLocation, J, 1) = "." Then Mid(DBLocation, J, 1) = "\"
                Next
            End If
            ' A blank location falls back to the fixed default folder.
            If DBLocation = "" Then
                DBLocation = "c:\pbsvb"
            End If

            ' A "^" in the payload stands for "&" and is restored before parsing.
            ds = ds.Replace("^", "&")

            groupSep = Chr(149)
            fieldSep = Chr(151) 'for updsupplierorderdx
            recordSep = Chr(155)

            ' The group marker is replaced first, so that "~~" is consumed before the "~_" and
            ' "~|" replacements can split it.
            ds = ds.Replace("~~", groupSep)
            ds = ds.Replace("~_", fieldSep)
            ds = ds.Replace("~|", recordSep)

            Dim delimiter2() As Char = {groupSep}

            ' The payload must hold at least two groups: qstring(0) is the order header and
            ' qstring(1) the order lines. Fewer groups raise an index error, which the Catch turns
            ' into "!" plus the message.
            qstring = ds.Split(delimiter2)
            SS = qstring(0)
            SO = qstring(1)

            Dim DT1 As New DataTable
            ' DT1 holds one row per order line. The later code reads its Part, RefPart,
            ' Description, Ord, Supp, Price, RefPrice, Disc and UID columns.
            DT1 = fnCreateDataTable(SO)
            DT1.TableName = "Stktrans"
            Dim DT As New DataTable
            ' DT must contain a row 0. Every header value below is read from that single row.
            DT = fnCreateDataTable(SS)


            DT.TableName = "Pbstrans"


            ' The store file is named after the supplier code. The folder check below throws when
            ' that name resolves to a directory other than the Store folder, so a code containing
            ' path segments never reaches the file write.
            Dim StoreFolder As String = DBLocation & "\" & "Store\"
            Dim StoreFile As String = StoreFolder & DT.Rows(0).Item("SuppCode") & ".XSO"
            If IsFileInStoreFolder(StoreFile, StoreFolder) = False Then
                Throw New Exception("Error - Invalid Supplier Code - " & CStr(DT.Rows(0).Item("SuppCode")))
            End If

            ' The raw payload, before any marker replacement, is written to the store file before
            ' any database work. A later rollback therefore leaves this file in place.
            StoreOrder(Trans, StoreFile)


            '*** Adding Table to the DataSet ***

            UpdateSupplierOrderDS = New DataSet("SupplierOrder")

            UpdateSupplierOrderDS.Tables.Add(DT)
            UpdateSupplierOrderDS.Tables.Add(DT1)

            ' Both Access databases are opened with the shared dbPwd. The order header and
            ' StkTrans live in PBO, while the product, supplier and consignment tables live in
            ' VELVATIX.
            PandDB = dbe.OpenDatabase(DBLocation & "\" & "VELVATIX.Mdb", False, False, ";pwd=" & dbPwd)
            StoreDB = dbe.OpenDatabase(DBLocation & "\" & "PBO.Mdb", False, False, ";pwd=" & dbPwd)
            VelvatixInfoT = PandDB.OpenRecordset("VELVATIXInfo")
            InfoT = PandDB.OpenRecordset("Info")
            SupplierT = PandDB.OpenRecordset("Supplier")
            ProductT = PandDB.OpenRecordset("Product")
            rsVelvatixTrans = StoreDB.OpenRecordset("VelvatixTrans")
            Stktrans2T = StoreDB.OpenRecordset("StkTrans")
            SuppgrphT = PandDB.OpenRecordset("SuppGrph")
            ProdgrphT = PandDB.OpenRecordset("ProdGrph")
            CsgnT = PandDB.OpenRecordset("ProdCsgn")
            SOTrnT = PandDB.OpenRecordset("SOInv")
            StktransT = StoreDB.OpenRecordset("StkTrans")

            ' The Seek calls below depend on these index names. ProdCsgn is sought on part plus
            ' area, and StkTrans on its numeric UID.
            CsgnT.Index = "Part"

            SupplierT.Index = "SuppCode"
            ProductT.Index = "Part"
            rsVelvatixTrans.Index = "ID"
            Stktrans2T.Index = "UID"
            StktransT.Index = "UID"


            SuppgrphT.Index = "SuppCode"
            ProdgrphT.Index = "Part"

            ' Every edit from here on belongs to one transaction. TransCount = -1 tells the Catch
            ' block that a rollback is needed, so a failure before this line performs no rollback.
            dbe.BeginTrans()
            TransCount = -1

            VelvatixInfoT.MoveFirst()

            ' taxRateG is a percentage, and a Null field gives 0. GstInclude records whether line
            ' prices already include tax.
            taxRateG = Val(VelvatixInfoT.Fields("TaxRateG").Value & "")
            GstInclude = VelvatixInfoT.Fields("GSTIncPrice").Value

            suppCode = DT.Rows(0).Item("SuppCode")
            ' An OrderNo that Val reads as 0 means a new order. Any other value names an existing
            ' order to be replaced.
            tempOrder = Val(DT.Rows(0).Item("OrderNo"))
            XOrdNo = DT.Rows(0).Item("OrderNo")
            XStatus = DT.Rows(0).Item("Status")

            XDueDate = DT.Rows(0).Item("DueDate")

            Area = DT.Rows(0).Item("Area")
            InfoT.MoveFirst()
            xRunDate = InfoT.Fields("Pbsdate").Value
            CsgnWh = Trim(InfoT.Fields("CsgnWH").Value & "")
            ' An empty CsgnWh turns off every consignment update below. It is cleared when the
            ' Info record has consignment disabled.
            If InfoT.Fields("CsgnYN").Value = False Then CsgnWh = ""


            '*** Updating/Adding Order No ***
            If tempOrder = 0 Then
                ' A new order takes the next order and batch numbers from Info. For example,
                ' OrderNo "41" gives 42. Str adds a leading space before positive numbers, so Trim
                ' is needed before storing them as text.
                If EditRec(InfoT) = False Then Throw New Exception("Error-Edit " & InfoT.Name & "-" & errorMessage)
                tempOrder = Val(InfoT.Fields("OrderNo").Value & "") + 1
                InfoT.Fields("OrderNo").Value = Trim(Str(tempOrder))
                XNo = Val(InfoT.Fields("RecBatchNo").Value & "") + 1
                InfoT.Fields("RecBatchNo").Value = Trim(Str(XNo))
                If UpdateRec(InfoT) = False Then Throw New Exception("Error-Update " & InfoT.Name & "-" & errorMessage)
            Else
                tempOrder = Val(XOrdNo)
            End If

            ' An unknown supplier rolls back the transaction, which also undoes the counter
            ' increments above.
            SupplierT.Seek("=", suppCode)
            If SupplierT.NoMatch = True Then
                dbe.Rollback()


                Return "Error - No Matching Supplier - " & suppCode
            End If

            ' An existing order must already have a header with ID "SO" plus the order number. Its
            ' BatchNo is reused for this save, and the header is put into edit mode so the fields
            ' below overwrite it.
            If Val(XOrdNo) > 0 Then
                SOTrn = "SO" & Trim(XOrdNo)
                rsVelvatixTrans.Seek("=", SOTrn)
                If rsVelvatixTrans.NoMatch = True Then
                    dbe.Rollback()


                    Return "Error - No Matching OrderNumber Slip - " & Trim(XOrdNo)
                Else
                    XNo = Val(rsVelvatixTrans.Fields("BatchNo").Value & "")
                    If EditRec(rsVelvatixTrans) = False Then Throw New Exception("Error-Edit " & rsVelvatixTrans.Name & "-" & errorMessage)
                End If
            Else
                ' A new order gets a fresh header row. Its ID and OrderNo are set further down
                ' from tempOrder.
                If AddNewRec(rsVelvatixTrans) = False Then Throw New Exception("Error-AddNew " & rsVelvatixTrans.Name & "-" & errorMessage)
            End If


            If Val(XOrdNo) > 0 Then

                ' Doubling any single quote keeps the order number inside the SQL string literal.
                strRealTime = "Select * from Stktrans where  ID='SO" & Replace(Trim(XOrdNo), "'", "''") & "'"

                Ac = StoreDB.OpenRecordset(strRealTime)


                ' This first pass undoes the effect of the order's previous lines on the
                ' supplier-ordered totals. The lines loop below adds the new figures back.
                ' Example: an old line with Supp 5 at Price 2 takes 5 and 10 off SuppOrdQty and
                ' SuppOrdVal; resubmitted as Supp 3, it adds back 3 and 6.
                If Ac.RecordCount > 0 Then
                    Ac.MoveFirst()
                    While Ac.EOF = False
                        toPart = Trim(Ac.Fields("Part").Value & "")
                        toSupp = Val(Ac.Fields("Supp").Value & "")

                        If toPart > "" Then
                            ProductT.Seek("=", toPart)
                            If ProductT.NoMatch = False Then

                                If EditRec(ProductT) = False Then Throw New Exception("Error-Edit " & ProductT.Name & "-" & errorMessage)
                                ProductT.Fields("SuppOrdQty").Value = Val(ProductT.Fields("SuppOrdQty").Value & "") - toSupp
                                ProductT.Fields("SuppOrdVal").Value = Val(ProductT.Fields("SuppOrdVal").Value & "") - toSupp * Val(Ac.Fields("Price").Value & "")
                                If UpdateRec(ProductT) = False Then Throw New Exception("Error-Update " & ProductT.Name & "-" & errorMessage)

                                If CsgnWh > "" Then
                                    CsgnT.Seek("=", toPart, Area)
                                    If CsgnT.NoMatch = False Then
                                        If EditRec(CsgnT) = False Then Throw New Exception("Error-Edit " & CsgnT.Name & "-" & errorMessage)
                                    Else

                                        If AddNewRec(CsgnT) = False Then Throw New Exception("Error-AddNew " & CsgnT.Name & "-" & errorMessage)
                                        CsgnT.Fields("Part").Value = toPart
                                        CsgnT.Fields("Area").Value = Area

                                    End If

                                    ' A consignment row with no cost of its own takes the
                                    ' product's AveCost and LastCost, but only when the product
                                    ' value is positive.
                                    If Val(CsgnT.Fields("AveCost").Value & "") = 0 And Val(ProductT.Fields("AveCost").Value & "") > 0 Then
                                        CsgnT.Fields("AveCost").Value = Val(ProductT.Fields("AveCost").Value & "")
                                    End If
                                    If Val(CsgnT.Fields("LastCost").Value & "") = 0 And Val(ProductT.Fields("LastCost").Value & "") > 0 Then
                                        CsgnT.Fields("LastCost").Value = Val(ProductT.Fields("LastCost").Value & "")
                                    End If

                                    CsgnT.Fields("SuppOrdQty").Value = Val(CsgnT.Fields("SuppOrdQty").Value & "") - toSupp
                                    CsgnT.Fields("SuppOrdVal").Value = Val(CsgnT.Fields("SuppOrdVal").Value & "") - toSupp * Val(Ac.Fields("Price").Value & "")

                                    If UpdateRec(CsgnT) = False Then Throw New Exception("Error-Update " & CsgnT.Name & "-" & errorMessage)

                                End If

                            End If
                        End If


                        ' Every old line is marked with BatchNo 0. The loop below writes XNo into
                        ' each line it saves, and afterwards the lines still at 0 are deleted.
                        EditRec(Ac)
                        Ac.Fields("BatchNo").Value = 0
                        UpdateRec(Ac)
                        Ac.MoveNext()


                    End While

                End If
                Ac.Close()

            End If

            '**Here is information to be updated in Pbstrans from the supplier order**
            rsVelvatixTrans.Fields("SuppCode").Value = suppCode
            ' A blank BillTo falls back to the supplier code.
            If Trim(CStr(DT.Rows(0).Item("BillTo"))) > "" Then
                rsVelvatixTrans.Fields("Billto").Value = DT.Rows(0).Item("BillTo")
            Else
                rsVelvatixTrans.Fields("Billto").Value = DT.Rows(0).Item("SuppCode")
            End If
            If DT.Rows(0).Item("Name") > "" Then
                rsVelvatixTrans.Fields("Name").Value = DT.Rows(0).Item("Name")
            End If
            If DT.Rows(0).Item("Address1") > "" Then
                rsVelvatixTrans.Fields("Address1").Value = DT.Rows(0).Item("Address1")
            End If
            If DT.Rows(0).Item("Address2") > "" Then
                rsVelvatixTrans.Fields("Address2").Value = DT.Rows(0).Item("Address2")
            End If
            If DT.Rows(0).Item("Address3") > "" Then
                rsVelvatixTrans.Fields("Address3").Value = DT.Rows(0).Item("Address3")
            End If
            ' Without a delivery name, the supplier's own name is used.
            If DT.Rows(0).Item("DelName") > "" Then
                rsVelvatixTrans.Fields("DelNme").Value = DT.Rows(0).Item("DelName")
            Else
                If Trim(SupplierT.Fields("Name").Value & " ") > "" Then rsVelvatixTrans.Fields("DelNme").Value = Trim(SupplierT.Fields("Name").Value & "")
            End If
            ' When the first delivery address line is blank, all three lines come from the
            ' supplier record instead, with the postcode appended to the third line.
            If DT.Rows(0).Item("DelAd1") > "" Then

                If DT.Rows(0).Item("DelAd1") > "" Then rsVelvatixTrans.Fields("DelAd1").Value = DT.Rows(0).Item("DelAd1")
                If DT.Rows(0).Item("DelAd2") > "" Then rsVelvatixTrans.Fields("DelAd2").Value = DT.Rows(0).Item("DelAd2")
                If DT.Rows(0).Item("DelAd3") > "" Then rsVelvatixTrans.Fields("DelAd3").Value = DT.Rows(0).Item("DelAd3")
            Else
                If Trim(SupplierT.Fields("Address1").Value & "") > "" Then rsVelvatixTrans.Fields("DelAd1").Value = Trim(SupplierT.Fields("Address1").Value & "")
                If Trim(SupplierT.Fields("Address2").Value & "") > "" Then rsVelvatixTrans.Fields("DelAd2").Value = Trim(SupplierT.Fields("Address2").Value & "")
                If Trim(SupplierT.Fields("Address3").Value & "") > "" Then rsVelvatixTrans.Fields("DelAd3").Value = Trim(SupplierT.Fields("Address3").Value & "") + " " + Trim(SupplierT.Fields("PCode").Value & " ")
            End If
            If DT.Rows(0).Item("OrderNo") > "" Then
                rsVelvatixTrans.Fields("OrderNo").Value = Left(DT.Rows(0).Item("OrderNo"), rsVelvatixTrans.Fields("OrderNo").Size)
            End If

            ' The ABN is copied from the supplier record, cut to the field size.
            If Trim(SupplierT.Fields("ABN").Value & "") > "" Then rsVelvatixTrans.Fields("ABN").Value = Left(Trim(SupplierT.Fields("ABN").Value), SupplierT.Fields("ABN").Size)
            '*******
            rsVelvatixTrans.Fields("OrderNo").Value = Trim(Str(tempOrder))
            ' ID and OrderNo both come from tempOrder, so a new order receives the counter value.
            ' This replaces the OrderNo copied from the header above.
            rsVelvatixTrans.Fields("ID").Value = "SO" & Trim(Str(tempOrder))
            rsVelvatixTrans.Fields("TrnType").Value = "SO"
            rsVelvatixTrans.Fields("InvNo").Value = Trim(Str(InvNo))
            ' DueDate is set only when it parses as a date. ShipDate, further down, needs only a
            ' non-empty value.
            If IsDate(DT.Rows(0).Item("DueDate")) = True Then
                rsVelvatixTrans.Fields("DueDate").Value = DT.Rows(0).Item("DueDate")
            End If
            rsVelvatixTrans.Fields("Date").Value = xRunDate
            If DT.Rows(0).Item("DueDate") > "" Then
                rsVelvatixTrans.Fields("ShipDate").Value = DT.Rows(0).Item("DueDate")
            End If

            rsVelvatixTrans.Fields("Source").Value = "ONLINE"
            ' The header's BatchNo matches the one written to each line, so the order's records
            ' can be found by batch.
            rsVelvatixTrans.Fields("BatchNo").Value = Trim(Str(XNo))
            rsVelvatixTrans.Fields("VelvatixTime").Value = Now
            rsVelvatixTrans.Fields("UserID").Value = Left(CStr(DT.Rows(0).Item("UserID")), 10)
            rsVelvatixTrans.Fields("Status").Value = Left(CStr(DT.Rows(0).Item("Status")), 1)
            ' A status that begins with "O" marks the order OPEN; any other status marks it FINAL.
            If Left(XStatus, 1) = "O" Then
                rsVelvatixTrans.Fields("Reference").Value = "OPEN"
            Else
                rsVelvatixTrans.Fields("Reference").Value = "FINAL"
            End If
            If DT.Rows(0).Item("Area") > "" Then
                rsVelvatixTrans.Fields("Area").Value = DT.Rows(0).Item("Area")
            End If

            If DT.Rows(0).Item("Courier") > "" Then
                rsVelvatixTrans.Fields("Courier").Value = Left(DT.Rows(0).Item("Courier"), rsVelvatixTrans.Fields("Courier").Size)
            End If
            If DT.Rows(0).Item("ConNote") > "" Then
                rsVelvatixTrans.Fields("ConNote").Value = Left(DT.Rows(0).Item("ConNote"), rsVelvatixTrans.Fields("ConNote").Size)
            End If

            If DT.Rows(0).Item("Cartons") > "" Then
                rsVelvatixTrans.Fields("Cartons").Value = Left(DT.Rows(0).Item("Cartons"), rsVelvatixTrans.Fields("Cartons").Size)
            End If
            If DT.Rows(0).Item("Weight") > "" Then
                rsVelvatixTrans.Fields("Weight").Value = Left(DT.Rows(0).Item("Weight"), rsVelvatixTrans.Fields("Weight").Size)
            End If
            If DT.Rows(0).Item("Message") > "" Then
                rsVelvatixTrans.Fields("Message").Value = Left(CStr(DT.Rows(0).Item("Message")), rsVelvatixTrans.Fields("Message").Size)
            End If

            '***************************************************************************************************************

            Freight2 = Val(DT.Rows(0).Item("Freight"))
            TaxA = 0
            TaxB = 0
            TaxC = 0
            TaxD = 0
            TaxE = 0
            TaxF = 0
            TaxG = 0
            TaxH = 0
            nettTotal = 0
            Nett2 = 0
            TT = 0
            TNett2 = 0
            TPP = 0
            Items = 0
            ' Each line is written to StkTrans, raises the supplier-ordered figures, feeds the tax
            ' buckets and gets its own SOInv row. Items counts the lines processed.
            For I1 = 0 To DT1.Rows.Count - 1
                XPart = Trim(CStr(DT1.Rows(I1).Item("Part")))

                'Adding stktrans
                Items = Items + 1
                ' A UID of 0 adds a new line. A non-zero UID must match an existing StkTrans row,
                ' or the whole order is rolled back.
                If Val(DT1.Rows(I1).Item("UID")) = 0 Then
                    If AddNewRec(Stktrans2T) = False Then Throw New Exception("Error-AddNew " & Stktrans2T.Name & "-" & errorMessage)
                Else
                    Stktrans2T.Seek("=", Val(DT1.Rows(I1).Item("UID")))
                    If Stktrans2T.NoMatch = True Then
                        dbe.Rollback()
                        Return "Error - No Matching Packing Slip UID - " & Trim(Val(DT1.Rows(I1).Item("UID")))
                    Else
                        If EditRec(Stktrans2T) = False Then Throw New Exception("Error-EditRec " & Stktrans2T.Name & "-" & errorMessage)
                    End If
                End If
                If DT.Rows(0).Item("OrderNo") > "" Then Stktrans2T.Fields("OrderNo").Value = DT.Rows(0).Item("OrderNo")
                Stktrans2T.Fields("Reference").Value = suppCode
                Stktrans2T.Fields("Source").Value = "ONLINE"
                Stktrans2T.Fields("Status").Value = Left(XStatus, 1)
                ' StkTrans lines are numbered from 1 in payload order.
                Stktrans2T.Fields("lne").Value = I1 + 1
                Stktrans2T.Fields("Part").Value = XPart
                Stktrans2T.Fields("Ord").Value = Val(DT1.Rows(I1).Item("Ord"))
                Stktrans2T.Fields("Supp").Value = Val(DT1.Rows(I1).Item("Supp"))

                If DT1.Rows(I1).Item("Description") > "0" Then
                    Stktrans2T.Fields("Desc").Value = Left(DT1.Rows(I1).Item("Description"), Stktrans2T.Fields("Desc").Size)
                End If

                If DT1.Rows(I1).Item("RefPart") > "0" Then
                    Stktrans2T.Fields("AltPart").Value = Left(DT1.Rows(I1).Item("RefPart"), Stktrans2T.Fields("AltPart").Size)
                End If
                Stktrans2T.Fields("Price").Value = Val(DT1.Rows(I1).Item("Price"))
                Stktrans2T.Fields("RefPrice").Value = Val(DT1.Rows(I1).Item("RefPrice"))
                ' The stored Nett is Supp times Price, before any tax adjustment.
                Stktrans2T.Fields("Nett").Value = Val(DT1.Rows(I1).Item("Supp")) * Val(DT1.Rows(I1).Item("Price"))
                If Trim$(DT1.Rows(I1).Item("Disc") & "") > "0" Then
                    Stktrans2T.Fields("Disc").Value = Trim$(DT1.Rows(I1).Item("Disc") & "")
                End If
                ' When prices exclude tax, the tax-inclusive price is derived from the entered
                ' price; otherwise the pre-tax price is. With a 10 percent rate and Supp 2: a
                ' tax-exclusive price of 10 gives TaxPrice 11, PreTaxPrice 10 and Nett 20, while
                ' an inclusive price of 11 gives PreTaxPrice 10 and a Nett variable of 22 / 1.1 =
                ' 20.
                If VelvatixInfoT.Fields("GSTIncPrice").Value = False Then
                    Stktrans2T.Fields("TaxPrice").Value = Val(DT1.Rows(I1).Item("Price")) * ((100 + taxRateG) / 100)
                    Stktrans2T.Fields("PreTaxPrice").Value = Val(DT1.Rows(I1).Item("Price"))
                    Nett = CDbl(Stktrans2T.Fields("Nett").Value)
                Else
                    Stktrans2T.Fields("TaxPrice").Value = Val(DT1.Rows(I1).Item("Price"))
                    Stktrans2T.Fields("PreTaxPrice").Value = Val(DT1.Rows(I1).Item("Price")) / ((100 + taxRateG) / 100)
                    Nett = CDbl(Stktrans2T.Fields("Nett").Value / ((100 + taxRateG) / 100))
                End If


                Stktrans2T.Fields("DueDate").Value = DT.Rows(0).Item("DueDate")
                Stktrans2T.Fields("ShipDate").Value = DT.Rows(0).Item("DueDate")
                Stktrans2T.Fields("BatchNo").Value = Trim(Str(XNo))
                Stktrans2T.Fields("TaxCode").Value = "G"
                ' Tax code G at the G rate is the default. A product with its own TaxCode
                ' overrides the code, and code F switches to the F rate.
                GS = taxRateG
                If XPart > "" Then
                    ProductT.Seek("=", XPart)
                    If ProductT.NoMatch = False Then
                        If ProductT.Fields("TaxCode").Value > "" Then
                            Stktrans2T.Fields("TaxCode").Value = Trim$(ProductT.Fields("TaxCode").Value & "")
                        End If
                        If Stktrans2T.Fields("TaxCode").Value = "F" Then GS = Val(VelvatixInfoT.Fields("TaxRateF").Value & "")
                        Stktrans2T.Fields("Cost").Value = Val(ProductT.Fields("AveCost").Value & "")
                        If Trim(ProductT.Fields("Location").Value & "") > "" Then Stktrans2T.Fields("Location").Value = Left$(ProductT.Fields("Location").Value & "", Stktrans2T.Fields("Location").Size)
                        If Trim(ProductT.Fields("GrpCode").Value & "") > "" Then Stktrans2T.Fields("GrpCode").Value = Left$(ProductT.Fields("GrpCode").Value & "", Stktrans2T.Fields("GrpCode").Size)
                        If Trim(ProductT.Fields("SubGroup").Value & "") > "" Then Stktrans2T.Fields("SubGroup").Value = Left$(ProductT.Fields("SubGroup").Value & "", Stktrans2T.Fields("SubGroup").Size)

                        ' SalesTax is set only for lines whose part exists in Product. With tax
                        ' excluded, Nett 20 at 10 percent gives 2. With tax included, Nett 22
                        ' gives 22 / 1.1 * 10 / 100 = 2.
                        If GstInclude = 0 Then
                            Stktrans2T.Fields("SalesTax").Value = Stktrans2T.Fields("Nett").Value * GS / 100

                        Else

                            Stktrans2T.Fields("SalesTax").Value = Stktrans2T.Fields("Nett").Value / ((100 + GS) / 100) * GS / 100
                        End If

                        ' The new line's quantity and Supp times Price are added to the product's
                        ' supplier-ordered totals. This mirrors the subtraction done in the first
                        ' pass.
                        If EditRec(ProductT) = False Then Throw New Exception("Error-Edit " & ProductT.Name & "-" & errorMessage)
                        ProductT.Fields("SuppOrdQty").Value = Val(ProductT.Fields("SuppOrdQty").Value & "") + Val(Stktrans2T.Fields("supp").Value & "")
                        ProductT.Fields("SuppOrdVal").Value = Val(ProductT.Fields("SuppOrdVal").Value & "") + Val(Stktrans2T.Fields("Supp").Value & "") * Val(Stktrans2T.Fields("Price").Value & "")
                        If UpdateRec(ProductT) = False Then Throw New Exception("Error-Update " & ProductT.Name & "-" & errorMessage)

                        ' The per-area consignment row receives the same supplier-ordered
                        ' increase. A missing row is created and seeded with the product's costs.
                        If CsgnWh > "" Then ' ** Update Product Consignment Table **
                            CsgnT.Seek("=", XPart, Area)
                            If CsgnT.NoMatch = False Then
                                If EditRec(CsgnT) = False Then Throw New Exception("Error-Edit " & CsgnT.Name & "-" & errorMessage)
                            Else
                                If AddNewRec(CsgnT) = False Then Throw New Exception("Error-AddNew " & CsgnT.Name & "-" & errorMessage)
                                CsgnT.Fields("Part").Value = XPart
                                CsgnT.Fields("Area").Value = Area
                            End If
                            If Val(CsgnT.Fields("AveCost").Value & "") = 0 And Val(ProductT.Fields("AveCost").Value & "") > 0 Then
                                CsgnT.Fields("AveCost").Value = Val(ProductT.Fields("AveCost").Value & "")
                            End If
                            If Val(CsgnT.Fields("LastCost").Value & "") = 0 And Val(ProductT.Fields("LastCost").Value & "") > 0 Then
                                CsgnT.Fields("LastCost").Value = Val(ProductT.Fields("LastCost").Value & "")
                            End If
                            CsgnT.Fields("SuppOrdQty").Value = Val(CsgnT.Fields("SuppOrdQty").Value & "") + Val(Stktrans2T.Fields("supp").Value & "")
                            CsgnT.Fields("SuppOrdVal").Value = Val(CsgnT.Fields("SuppOrdVal").Value & "") + Val(Stktrans2T.Fields("Supp").Value & "") * Val(Stktrans2T.Fields("Price").Value & "")
                            If UpdateRec(CsgnT) = False Then Throw New Exception("Error-Update " & CsgnT.Name & "-" & errorMessage)

                        End If
                    End If
                End If

                ' Any code outside A to H, including an empty one, is counted under G. String
                ' comparison is used here, so "Z" and "" both fall to G.
                taxCode = Trim(Stktrans2T.Fields("TaxCode").Value)

                If taxCode < "A" Or taxCode > "H" Then taxCode = "G"

                If taxCode = "A" Then TaxA = TaxA + Nett
                If taxCode = "B" Then TaxB = TaxB + Nett
                If taxCode = "C" Then TaxC = TaxC + Nett
                If taxCode = "D" Then TaxD = TaxD + Nett
                If taxCode = "E" Then TaxE = TaxE + Nett
                If taxCode = "F" Then TaxF = TaxF + Nett
                If taxCode = "G" Then TaxG = TaxG + Nett
                If taxCode = "H" Then TaxH = TaxH + Nett

                ' Nett2 adds up the pre-tax Nett, while nettTotal and TNett2 add up the stored
                ' Nett. TPP sums whatever Profit value the row already holds, since this loop does
                ' not set Profit.
                Nett2 = Nett2 + Nett

                Stktrans2T.Fields("PartsLabour").Value = "P"

                nettTotal = nettTotal + Val(Stktrans2T.Fields("nett").Value & "")

                TPP = TPP + Val(Stktrans2T.Fields("Profit").Value & "")

                TNett2 = TNett2 + Val(Stktrans2T.Fields("nett").Value & "")
                TT = TT + Val(Stktrans2T.Fields("SalesTax").Value & "")

                ' Each line's ID is the same "SO" plus order number as the header, which ties the
                ' lines to their order.
                Stktrans2T.Fields("ID").Value = "SO" & Trim(Str(tempOrder))
                Stktrans2T.Fields("OrderNo").Value = Trim(Str(tempOrder))
                Stktrans2T.Fields("TrnType").Value = "SO"
                Stktrans2T.Fields("Hour").Value = Hour(Now)
                If Trim(CStr(DT.Rows(0).Item("UserID"))) > "" Then Stktrans2T.Fields("UserID").Value = Left(CStr(DT.Rows(0).Item("UserID")), Stktrans2T.Fields("UserID").Size)
                Stktrans2T.Fields("EnteredFrom").Value = "SO"
                If DT.Rows(0).Item("Area") > "" Then
                    Stktrans2T.Fields("FromArea").Value = Left(DT.Rows(0).Item("Area"), Stktrans2T.Fields("FromArea").Size)
                End If
                If UpdateRec(Stktrans2T) = False Then Throw New Exception("Error-Update " & Stktrans2T.Name & "-" & errorMessage)


                ' A new SOInv row is added unless the line has a UID found in StkTrans and the
                ' header has an order number. In that case EditRec is applied to SOTrnT's current
                ' record.
                If Val(DT1.Rows(I1).Item("UID")) > 0 And Val(DT.Rows(0).Item("OrderNo")) > 0 Then
                    StktransT.Seek("=", Val(DT1.Rows(I1).Item("UID")))
                    If StktransT.NoMatch = True Then
                        AddNewRec(SOTrnT)
                    Else
                        EditRec(SOTrnT)
                    End If
                Else
                    AddNewRec(SOTrnT)

                End If

                If DT.Rows(0).Item("SuppCode") > "" Then SOTrnT.Fields("SuppCode").Value = DT.Rows(0).Item("SuppCode")
                If DT.Rows(0).Item("PackSlip") > "" Then SOTrnT.Fields("PackSlip").Value = DT.Rows(0).Item("PackSlip")
                If DT.Rows(0).Item("OrderNo") > "" Then SOTrnT.Fields("OrderNumber").Value = Trim(Str(tempOrder))
                If Trim(Str(InvNo)) > "" Then SOTrnT.Fields("InvoiceNumber").Value = Trim(Str(InvNo))
                If DT1.Rows(I1).Item("Part") > "" Then SOTrnT.Fields("Part").Value = Trim(DT1.Rows(I1).Item("Part"))
                ' The description stored in SOInv gets a trailing "*" and is then cut to the field
                ' size.
                If DT1.Rows(I1).Item("Description") > "" Then SOTrnT.Fields("Description").Value = Left(Trim(DT1.Rows(I1).Item("Description")) & "*", SOTrnT.Fields("Description").Size)
                If DT1.Rows(I1).Item("RefPart") > "" Then SOTrnT.Fields("SupplierPart").Value = DT1.Rows(I1).Item("RefPart")
                If IsDate(XDueDate) = True Then SOTrnT.Fields("DateOrdered").Value = XDueDate
                SOTrnT.Fields("QtyOrdered").Value = Val(DT1.Rows(I1).Item("Ord") & "")
                SOTrnT.Fields("QtySupplied").Value = Val(DT1.Rows(I1).Item("Supp") & "")
                SOTrnT.Fields("PriceOrdered").Value = Val(DT1.Rows(I1).Item("Price") & "")
                SOTrnT.Fields("PriceSupplied").Value = Val(DT1.Rows(I1).Item("Price") & "")
                ' SOInv lines are numbered from 0, unlike the StkTrans lines above, which start at
                ' 1.
                SOTrnT.Fields("Lne").Value = I1
                UpdateRec(SOTrnT)
            Next

            '******

            If Val(XOrdNo) > 0 Then

                ' Lines of this order that were reset to BatchNo 0 in the first pass and not
                ' rewritten in the loop are deleted. This drops the lines the client removed.
                SearchString = "Select * from Stktrans where  ID='SO" & Replace(Trim(XOrdNo), "'", "''") & "' and BatchNo=0 "
                Table4 = StoreDB.OpenRecordset(SearchString)
                If Table4.RecordCount > 0 Then
                    Table4.MoveFirst()
                    While Table4.EOF = False

                        'Delete Records
                        Call DeleteRec(Table4)

                        Table4.MoveNext()
                    End While

                End If

                Table4.Close()
            End If

            ' Period and year come from the current Info settings, not from the order's dates.
            rsVelvatixTrans.Fields("Period").Value = Val(InfoT.Fields("PeriodNo").Value & "")
            rsVelvatixTrans.Fields("Year").Value = Val(InfoT.Fields("YearNo").Value & "")
            rsVelvatixTrans.Fields("EnteredFrom").Value = "SO"
            rsVelvatixTrans.Fields("TaxA").Value = TaxA
            rsVelvatixTrans.Fields("TaxB").Value = TaxB
            rsVelvatixTrans.Fields("TaxC").Value = TaxC
            rsVelvatixTrans.Fields("TaxD").Value = TaxD
            rsVelvatixTrans.Fields("TaxE").Value = TaxE
            rsVelvatixTrans.Fields("TaxF").Value = TaxF
            rsVelvatixTrans.Fields("TaxG").Value = TaxG
            rsVelvatixTrans.Fields("TaxH").Value = TaxH
            ' Parts holds the pre-tax line total, and COGS is the stored Nett total minus the
            ' summed Profit.
            rsVelvatixTrans.Fields("Parts").Value = Nett2
            rsVelvatixTrans.Fields("Items").Value = Items
            rsVelvatixTrans.Fields("Profit").Value = TPP
            rsVelvatixTrans.Fields("SubTotal").Value = Val(DT.Rows(0).Item("SubTotal"))
            rsVelvatixTrans.Fields("COGS").Value = nettTotal - TPP

            rsVelvatixTrans.Fields("Freight").Value = Freight2
            ' GST, SalesTax, SubTotal and Total are taken from the client's header figures, not
            ' from the line sums computed above.
            rsVelvatixTrans.Fields("GST").Value = Val(DT.Rows(0).Item("GST"))
            rsVelvatixTrans.Fields("SalesTax").Value = Val(DT.Rows(0).Item("GST"))
            rsVelvatixTrans.Fields("Total").Value = Val(DT.Rows(0).Item("Total"))
            rsVelvatixTrans.Fields("Paid").Value = Val(DT.Rows(0).Item("Paid"))
            rsVelvatixTrans.Fields("Tendered").Value = Val(DT.Rows(0).Item("Tendered"))
            rsVelvatixTrans.Fields("Change").Value = Val(DT.Rows(0).Item("Change"))
            ' Unpaid is Total minus Paid; for example, 50 total with 20 paid leaves 30.
            rsVelvatixTrans.Fields("Unpaid").Value = rsVelvatixTrans.Fields("Total").Value - rsVelvatixTrans.Fields("Paid").Value


            If DT.Rows(0).Item("InvoicedBy") > "" Then rsVelvatixTrans.Fields("InvoicedBy").Value = Left(CStr(DT.Rows(0).Item("InvoicedBy")), rsVelvatixTrans.Fields("InvoicedBy").Size)
            If DT.Rows(0).Item("PackedBy") > "" Then rsVelvatixTrans.Fields("PackedBy").Value = Left(CStr(DT.Rows(0).Item("PackedBy")), rsVelvatixTrans.Fields("PackedBy").Size)
            If DT.Rows(0).Item("CheckedBy") > "" Then rsVelvatixTrans.Fields("CheckedBy").Value = Left(CStr(DT.Rows(0).Item("CheckedBy")), rsVelvatixTrans.Fields("CheckedBy").Size)

            If DT.Rows(0).Item("GLCode") > "" Then rsVelvatixTrans.Fields("GLCode").Value = DT.Rows(0).Item("GLCode")
            If DT.Rows(0).Item("DeptCode") > "" Then rsVelvatixTrans.Fields("DeptCode").Value = DT.Rows(0).Item("DeptCode")

            If DT.Rows(0).Item("PayDays") > "" Then rsVelvatixTrans.Fields("PayDays").Value = DT.Rows(0).Item("PayDays")
            If IsDate(DT.Rows(0).Item("PayDate")) = True Then rsVelvatixTrans.Fields("PayDate").Value = DT.Rows(0).Item("PayDate")

            ' The commission and cash discount values are copied only when positive, so zero or
            ' blank values leave the existing header fields unchanged.
            If Val(DT.Rows(0).Item("CommRate")) > 0 Then rsVelvatixTrans.Fields("CommRate").Value = DT.Rows(0).Item("CommRate")

            If Val(DT.Rows(0).Item("CommAmount")) > 0 Then rsVelvatixTrans.Fields("CommAmount").Value = DT.Rows(0).Item("CommAmount")

            If Val(DT.Rows(0).Item("CashDiscRate")) > 0 Then rsVelvatixTrans.Fields("CashDiscRate").Value = DT.Rows(0).Item("CashDiscRate")
            If Val(DT.Rows(0).Item("CashDiscAmount")) > 0 Then rsVelvatixTrans.Fields("CashDiscAmount").Value = DT.Rows(0).Item("CashDiscAmount")

            '*******************************************************************************
            If UpdateRec(rsVelvatixTrans) = False Then Throw New Exception("Error-Update " & rsVelvatixTrans.Name & "-" & errorMessage)

            ' The header is written last, and the commit follows it. Any throw before this point
            ' undoes every change in both databases.
            dbe.CommitTrans()

            VelvatixInfoT.Close()
            InfoT.Close()
            SupplierT.Close()
            ProductT.Close()
            rsVelvatixTrans.Close()
            Stktrans2T.Close()
            SuppgrphT.Close()
            ProdgrphT.Close()
            CsgnT.Close()
            SOTrnT.Close()
            StktransT.Close()
            PandDB.Close()
            StoreDB.Close()

            ' On success the caller receives the order number, which for a new order is the one
            ' just allocated.
            Return Trim(Str(tempOrder))

        Catch er As Exception
            ' A rollback happens only once the transaction has begun. The error text is prefixed
            ' with "!" so callers can tell it apart from an order number.
            If TransCount = -1 Then dbe.Rollback()
            Return "!" & er.Message
        End Try

    End Function

    ''' <summary>
    ''' Returns True only when the file's full path lies directly inside the folder, compared
    ''' case-insensitively with trailing slashes ignored. For example, folder "d:\x\Store\" with
    ''' file "d:\x\Store\..\a.XSO" resolves to directory "d:\x", which gives False.
    ''' </summary>
    Private Shared Function IsFileInStoreFolder(ByVal filePath As String, ByVal folderPath As String) As Boolean
        Dim fullFolder As String = System.IO.Path.GetFullPath(folderPath).TrimEnd("\"c, "/"c)
        Dim fileDir As String = System.IO.Path.GetDirectoryName(System.IO.Path.GetFullPath(filePath))
        ' GetDirectoryName returns Nothing for a root path, which counts as outside the folder.
        If fileDir Is Nothing Then Return False
        Return String.Equals(fileDir.TrimEnd("\"c, "/"c), fullFolder, StringComparison.OrdinalIgnoreCase)
    End Function

End Class
