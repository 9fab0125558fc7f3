' Records one incoming part on the local store database and, when Info has consignment switched
' on, moves the supplied quantity from the store's consignment row to the warehouse row. The
' Product row is found or added first and stays in edit or add mode while the consignment rows are
' changed, so its derived quantities and values are saved together by a single UpdateRec at the
' end. Any lock failure from EditRec, AddNewRec or UpdateRec is raised as an exception and
' returned as text rather than thrown to the caller.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports Microsoft.VisualBasic
Partial Public Class CentralService
    Inherits System.Web.Services.WebService
#Region " Update Other Store "
    ''' <summary>
    ''' ps supplies Part, Desc and Supp and gets InStkQty and WHQty written back. The result is
    ''' "Success" or "!" followed by the error message.
    ''' </summary>
    Private Function UpdateCSGN(ByVal StoreCode As String, ByVal pbsdb As DAO.Database, ByVal ps As DAO.Recordset) As String
        Dim TmpCsgn As String = ""
        Dim LocalCsgn As Boolean

        ' rsProdCsgn is opened only in the consignment branch, so it can still be Nothing when the
        ' Catch block runs.
        Dim rsInfo, rsProduct, rsProdGrph, rsProdCsgn As DAO.Recordset
        Try
            rsInfo = pbsdb.OpenRecordset("Info")
            rsProduct = pbsdb.OpenRecordset("Product")
            rsProduct.Index = "Part"
            rsProdGrph = pbsdb.OpenRecordset("ProdGrph")
            rsProdGrph.Index = "Part"
            ' The flag and warehouse code are read from whichever Info record is current just
            ' after opening.
            If rsInfo.Fields("CsgnYN").Value = True Then   'Csgn Process 
                LocalCsgn = True
                TmpCsgn = Trim(rsInfo.Fields("CsgnWH").Value & "")
            Else
                LocalCsgn = False
                TmpCsgn = ""
            End If

            '*********Insert new part to file*******************
            Dim MyPartThisRec As String = Trim(ps.Fields("Part").Value & "")
            ' Seek uses the Part index. On a match the row is edited. Otherwise a new row is
            ' added, and only new rows get Part, Descr, CodeField and GrpCode.
            rsProduct.Seek("=", MyPartThisRec)
            If Not rsProduct.NoMatch Then
                If EditRec(rsProduct) = False Then
                    Throw New Exception("Locking Error-Edit" + rsProduct.Name)
                End If
            Else
                If AddNewRec(rsProduct) = False Then
                    Throw New Exception("Locking Error-AddNew" + rsProduct.Name)
                Else
                    rsProduct.Fields("Part").Value = Trim(ps.Fields("Part").Value & "")
                    If Trim(ps.Fields("Desc").Value & "") > "" Then
                        ' Left cuts the description to the column width, so a 50-character
                        ' description in a 40-size field keeps its first 40 characters.
                        rsProduct.Fields("Descr").Value = Left(Trim(ps.Fields("Desc").Value & ""), rsProduct.Fields("Descr").Size)
                    End If
                    rsProduct.Fields("CodeField").Value = StoreCode
                    rsProduct.Fields("GrpCode").Value = "PX" 'VELVATIX Central Product
                End If
            End If
            '*********Insert new part to file*******************

            If LocalCsgn = True Then
                rsProdCsgn = pbsdb.OpenRecordset("ProdCsgn")
                rsProdCsgn.Index = "Part"
                'Update InStkQty/lessthe Customer SO Qty from Central:--->
                rsProdCsgn.Seek("=", MyPartThisRec, StoreCode)
                If Not rsProdCsgn.NoMatch Then
                    If EditRec(rsProdCsgn) = False Then
                        Throw New Exception("Locking Error-Edit" + rsProdCsgn.Name)
                    End If
                Else
                    If AddNewRec(rsProdCsgn) = False Then
                        Throw New Exception("Locking Error-AddNew" + rsProdCsgn.Name)
                    Else
                        rsProdCsgn.Fields("Part").Value = MyPartThisRec
                        rsProdCsgn.Fields("Area").Value = StoreCode
                    End If
                End If
                ' Val of an empty value gives 0, so a newly added store row with Supp 3 ends at
                ' -3.
                rsProdCsgn.Fields("InStkQty").Value = Val(rsProdCsgn.Fields("InStkQty").Value & "") - Val(ps.Fields("Supp").Value & "")
                If UpdateRec(rsProdCsgn) = False Then
                    Throw New Exception("Locking Error-Update" + rsProdCsgn.Name)
                End If

                rsProdCsgn.Seek("=", MyPartThisRec, TmpCsgn)
                If Not rsProdCsgn.NoMatch Then
                    If EditRec(rsProdCsgn) = False Then
                        Throw New Exception("Locking Error-Edit" + rsProdCsgn.Name)
                    End If
                Else
                    If AddNewRec(rsProdCsgn) = False Then
                        Throw New Exception("Locking Error-AddNew" + rsProdCsgn.Name)
                    Else
                        rsProdCsgn.Fields("Part").Value = MyPartThisRec
                        rsProdCsgn.Fields("Area").Value = TmpCsgn
                    End If
                End If
                rsProdCsgn.Fields("InStkQty").Value = Val(rsProdCsgn.Fields("InStkQty").Value & "") + Val(ps.Fields("Supp").Value & "")
                If UpdateRec(rsProdCsgn) = False Then
                    Throw New Exception("Locking Error-Update" + rsProdCsgn.Name)
                End If

                'get initial stkQty
                rsProdCsgn.Seek("=", MyPartThisRec, TmpCsgn)
                Dim whQty As Double
                If Not rsProdCsgn.NoMatch Then
                    whQty = Val(rsProdCsgn.Fields("InstkQty").Value & "")
                Else
                    whQty = 0
                End If
                ' LocalQty is the warehouse quantity less customer orders, for example 8 - 2 = 6.
                rsProduct.Fields("LocalQty").Value = whQty - Val(rsProduct.Fields("CustOrdQty").Value & "")
                ' rsProduct is still in edit or add mode from above, so these values are saved by the
                ' UpdateRec call further down.
                rsProduct.Fields("InStkQty").Value = addCsgn(MyPartThisRec, pbsdb)
                ' Both values are quantity times AveCost, for example 6 × 2.50 = 15.
                rsProduct.Fields("LocalVal").Value = Val(rsProduct.Fields("LocalQty").Value & "") * Val(rsProduct.Fields("AveCost").Value & "")
                rsProduct.Fields("InStkVal").Value = Val(rsProduct.Fields("InStkQty").Value & "") * Val(rsProduct.Fields("AveCost").Value & "")

                'update local central product table by PU
                ps.Fields("InStkQty").Value = Val(rsProduct.Fields("InStkQty").Value & "")
                ' ps gets new values here, but this function never calls Update on it.
                ps.Fields("WHQty").Value = whQty

                rsProdCsgn.Close()
            End If
            '*****************************************

            'update product table
            rsProduct.Fields("LastModified").Value = rsInfo.Fields("VelvatixDate").Value
            ' LastModified takes the Info date, and this single save commits the Product changes
            ' from both branches.
            If UpdateRec(rsProduct) = False Then
                Throw New Exception("Locking Error-Update" + rsProduct.Name)
            End If

            rsInfo.Close()
            rsProduct.Close()
            rsProdGrph.Close()
            Return "Success"
        Catch ex As Exception
            ' Every recordset is closed on failure, including any opened before the error
            ' happened.
            CloseQuietly(rsInfo)
            CloseQuietly(rsProduct)
            CloseQuietly(rsProdGrph)
            CloseQuietly(rsProdCsgn)
            ' The leading "!" lets the caller tell a failure apart from "Success".
            Return "!" + ex.Message
        End Try
    End Function
#End Region
End Class
