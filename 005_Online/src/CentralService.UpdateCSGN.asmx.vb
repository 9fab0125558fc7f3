Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports Microsoft.VisualBasic
Partial Public Class CentralService
    Inherits System.Web.Services.WebService
#Region " Update Other Store "
    ''' <summary>
    ''' Adds or edits the part's Product row and, when consignment is on, moves Supp from the
    ''' store's row to the consignment warehouse row. Returns "Success", or "!" followed by the
    ''' error message instead of throwing.
    ''' </summary>
    Private Function UpdateCSGN(ByVal StoreCode As String, ByVal pbsdb As DAO.Database, ByVal ps As DAO.Recordset) As String
        Dim TmpCsgn As String = ""
        Dim LocalCsgn As Boolean

        Try
            Dim pbp As DAO.Recordset = pbsdb.OpenRecordset("Info")
            Dim velvatix As DAO.Recordset = pbsdb.OpenRecordset("Product")
            velvatix.Index = "Part"
            Dim gp As DAO.Recordset = pbsdb.OpenRecordset("ProdGrph")
            gp.Index = "Part"
            ' Consignment settings come from the current, first, Info record.
            If pbp.Fields("CsgnYN").Value = True Then   'Csgn Process 
                LocalCsgn = True
                TmpCsgn = Trim(pbp.Fields("CsgnWH").Value & "")
            Else
                LocalCsgn = False
                TmpCsgn = ""
            End If

            '*********Insert new part to file*******************
            Dim MyPartThisRec As String = Trim(ps.Fields("Part").Value & "")
            velvatix.Seek("=", MyPartThisRec)
            If Not velvatix.NoMatch Then
                If EditRec(velvatix) = False Then
                    Throw New Exception("Locking Error-Edit" + velvatix.Name)
                End If
            Else
                If AddNewRec(velvatix) = False Then
                    Throw New Exception("Locking Error-AddNew" + velvatix.Name)
                Else
                    velvatix.Fields("Part").Value = Trim(ps.Fields("Part").Value & "")
                    ' A description is set only on newly added parts. Existing parts keep theirs.
                    If Trim(ps.Fields("Desc").Value & "") > "" Then
                        ' The text is cut to the field size so the assignment cannot exceed it.
                        velvatix.Fields("Descr").Value = Left(Trim(ps.Fields("Desc").Value & ""), velvatix.Fields("Descr").Size)
                    End If
                    velvatix.Fields("CodeField").Value = StoreCode
                    velvatix.Fields("GrpCode").Value = "PX" 'VELVATIX Central Product
                End If
            End If
            '*********Insert new part to file*******************

            If LocalCsgn = True Then
                Dim csg As DAO.Recordset = pbsdb.OpenRecordset("ProdCsgn")
                csg.Index = "Part"
                'Update InStkQty/lessthe Customer SO Qty from Central:--->
                csg.Seek("=", MyPartThisRec, StoreCode)
                If Not csg.NoMatch Then
                    If EditRec(csg) = False Then
                        Throw New Exception("Locking Error-Edit" + csg.Name)
                    End If
                Else
                    If AddNewRec(csg) = False Then
                        Throw New Exception("Locking Error-AddNew" + csg.Name)
                    Else
                        csg.Fields("Part").Value = MyPartThisRec
                        csg.Fields("Area").Value = StoreCode
                    End If
                End If
                ' Val treats an empty field as 0, so the stored quantity can go below zero. For
                ' example, InStkQty 3 with Supp 5 becomes -2.
                csg.Fields("InStkQty").Value = Val(csg.Fields("InStkQty").Value & "") - Val(ps.Fields("Supp").Value & "")
                If UpdateRec(csg) = False Then
                    Throw New Exception("Locking Error-Update" + csg.Name)
                End If

                csg.Seek("=", MyPartThisRec, TmpCsgn)
                If Not csg.NoMatch Then
                    If EditRec(csg) = False Then
                        Throw New Exception("Locking Error-Edit" + csg.Name)
                    End If
                Else
                    If AddNewRec(csg) = False Then
                        Throw New Exception("Locking Error-AddNew" + csg.Name)
                    Else
                        csg.Fields("Part").Value = MyPartThisRec
                        csg.Fields("Area").Value = TmpCsgn
                    End If
                End If
                ' The quantity taken from the store row is added here. With Supp 4, a store row of
                ' 10 and a warehouse row of 2 become 6 and 6.
                csg.Fields("InStkQty").Value = Val(csg.Fields("InStkQty").Value & "") + Val(ps.Fields("Supp").Value & "")
                If UpdateRec(csg) = False Then
                    Throw New Exception("Locking Error-Update" + csg.Name)
                End If

                'get initial stkQty
                csg.Seek("=", MyPartThisRec, TmpCsgn)
                Dim tmpinstkqty As Double
                If Not csg.NoMatch Then
                    tmpinstkqty = Val(csg.Fields("InstkQty").Value & "")
                Else
                    tmpinstkqty = 0
                End If
                ' LocalQty is the warehouse quantity less customer orders. For example, 6 - 1 = 5.
                velvatix.Fields("LocalQty").Value = tmpinstkqty - Val(velvatix.Fields("CustOrdQty").Value & "")
                ' velvatix is still in edit or add mode from above, so these values are saved by the
                ' UpdateRec call further down.
                velvatix.Fields("InStkQty").Value = addCsgn(MyPartThisRec, pbsdb)
                velvatix.Fields("LocalVal").Value = Val(velvatix.Fields("LocalQty").Value & "") * Val(velvatix.Fields("AveCost").Value & "")
                velvatix.Fields("InStkVal").Value = Val(velvatix.Fields("InStkQty").Value & "") * Val(velvatix.Fields("AveCost").Value & "")

                'update local central product table by PU
                ps.Fields("InStkQty").Value = Val(velvatix.Fields("InStkQty").Value & "")
                ps.Fields("WHQty").Value = tmpinstkqty

                csg.Close()
            End If
            '*****************************************

            'update product table
            velvatix.Fields("LastModified").Value = pbp.Fields("VelvatixDate").Value
            If UpdateRec(velvatix) = False Then
                Throw New Exception("Locking Error-Update" + velvatix.Name)
            End If

            pbp.Close()
            velvatix.Close()
            gp.Close()
            Return "Success"
        Catch ex As Exception
            Return "!" + ex.Message
        End Try
    End Function
#End Region
End Class
