' Runs a selection window that lists open lines from [@SJ_SFXD2] of open [@SJ_SFXD] documents and
' copies the chosen lines, with a cost, into the item matrix of the form that opened it. DataLoad
' fills the grid with lines whose remaining count is above zero. Select builds a DocEntry*LineId
' key for each selected grid row, queries those lines again and writes one matrix row each on the
' parent. The parent is found through Module_FormModuleHas, which is filled when this window is
' opened, and both link tables are emptied when it closes. Select depends on DataLoad having
' filled the grid first.
Imports SAPbobsCOM
Imports SAPbouiCOM
Imports PublicClass

Namespace MMS
Public Class SYS_LOIGN
    Inherits BaseForm
    Public Sub New()

    End Sub
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.Item(FormUID)
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_MATRIX_LINK_PRESSED
                    Dim Grid As SAPbouiCOM.Grid = oForm.Items.Item("Grid").Specific
                    If Not pVal.BeforeAction Then
                        ' Counts up the shared FormCount after a link press; SYS_OIGE hands the
                        ' same counter to PublicFun.FormCreate.
                        FormCount += 1
                    End If
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    If pVal.ItemUID = "Select" And pVal.BeforeAction = False Then
                        Dim Grid As SAPbouiCOM.Grid = oForm.Items.Item("Grid").Specific
                        Dim oSelected As SAPbouiCOM.SelectedRows = Grid.Rows.SelectedRows
                        Dim sqlStr As String, rowCount As Integer
                        Dim codeinnerStr As String = "(", itemStr As String = "", typeStr As String = ""
                        Dim docstr As String = "("
                        If oSelected.Count > 0 Then
                            For i As Integer = 0 To oSelected.Count - 1
                                codeinnerStr += "'" & Replace(CStr(Grid.DataTable.GetValue("订单编号", Grid.GetDataTableRowIndex(oSelected.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))), "'", "''") & "*" & Replace(CStr(Grid.DataTable.GetValue("行号", Grid.GetDataTableRowIndex(oSelected.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))), "'", "''") & "',"
                            Next
                            ' Closes the list after the trailing comma, e.g. ('12*3','15*1','').
                            codeinnerStr += "'')"
                            ' SQL rebuilds the same key from DocEntry and LineId so it can be
                            ' matched with IN. Quantity is U_Count minus U_RecQty with nulls as 0.
                            ' Cost is the summed U_AvgPrice of the document's [@SJ_SFXD1] rows
                            ' when the line's material equals the header's item. Otherwise it is
                            ' the OITW AvgPrice for that item and warehouse, or 0 if neither
                            ' exists. Here 订单编号 is the header DocNum and 内部单号 is the DocEntry.
                            sqlStr = "select t2.DocNum 订单编号,t0.DocEntry 内部单号,t0.LineId 行号,t0.u_MatCode 代码,t0.U_MatName 物料名称,
     isnull(t0.U_Count, 0) - isnull(t0.U_RecQty, 0) 数量,t0.Object 类型,t0.U_Entrepot 仓库,
     isnull((case when t0.u_MatCode=t2.U_ItemCode then t1.发货成本 else t3.AvgPrice end),0) 物料成本
 from [@SJ_SFXD2] t0 
 Left Join( 
     Select sum(isnull(U_AvgPrice, 0)) 发货成本,DocEntry from [@SJ_SFXD1] group by DocEntry 
 )t1 on t0.DocEntry=t1.DocEntry 
 Left Join [@SJ_SFXD] t2 on t0.DocEntry=t2.DocEntry  
 Left Join( 
     Select AvgPrice, ItemCode, WhsCode from OITW 
 )t3 On t0.U_Entrepot=t3.WhsCode And t0.u_MatCode=t3.ItemCode 
 where t2.U_Status ='N' and cast(t0.DocEntry as nvarchar(10))+'*'+ cast(t0.LineId as nvarchar(10)) in " & codeinnerStr

                            Dim dr() As DataRow = PublicFun.Get_DataRow(sqlStr, Connection, "")
                            ' The parent is fetched before this window closes, because the
                            ' FORM_CLOSE branch below removes the child-to-parent entry.
                            Dim oParentForm As SAPbouiCOM.Form = SboApplication.Forms.Item(Module_FormModuleHas(pVal.FormUID))

                            Dim oMatrix_Item As SAPbouiCOM.Matrix = oParentForm.Items.Item("13").Specific
                            ' Existing matrix lines are dropped, so Select replaces the matrix
                            ' content instead of appending to it.
                            oMatrix_Item.Clear()
                            oForm.Close()

                            ' The parent stays frozen while cells are written. The Freeze(False)
                            ' after the inner Try runs on both success and failure.
                            oParentForm.Freeze(True)

                            Try
                                If dr.Length > 0 Then

                                    For i As Integer = 0 To dr.Length - 1
                                        oMatrix_Item.AddRow()
                                        Try
                                            ' A failure while setting the material code is
                                            ' swallowed, so the rest of the row is still filled.
                                            oMatrix_Item.Columns.Item("1").Cells.Item(i + 1).Specific.string = IIf(IsDBNull(dr(i).Item("代码")), "", dr(i).Item("代码"))
                                        Catch ex As Exception

                                        End Try

                                        oMatrix_Item.Columns.Item("9").Cells.Item(i + 1).Specific.string = IIf(IsDBNull(dr(i).Item("数量")), "", dr(i).Item("数量"))
                                        ' The base number gets the header DocNum, while the base
                                        ' entry gets DocEntry and the base line gets the real
                                        ' LineId.
                                        oMatrix_Item.Columns.Item("U_BaseNum").Cells.Item(i + 1).Specific.string = IIf(IsDBNull(dr(i).Item("订单编号")), "", dr(i).Item("订单编号"))
                                        oMatrix_Item.Columns.Item("U_BaseEntry").Cells.Item(i + 1).Specific.string = IIf(IsDBNull(dr(i).Item("内部单号")), "", dr(i).Item("内部单号"))
                                        oMatrix_Item.Columns.Item("U_BaseLine").Cells.Item(i + 1).Specific.string = IIf(IsDBNull(dr(i).Item("行号")), "", dr(i).Item("行号"))
                                        oMatrix_Item.Columns.Item("U_BaseType").Cells.Item(i + 1).Specific.string = IIf(IsDBNull(dr(i).Item("类型")), "", dr(i).Item("类型"))
                                        oMatrix_Item.Columns.Item("15").Cells.Item(i + 1).Specific.string = IIf(IsDBNull(dr(i).Item("仓库")), "", dr(i).Item("仓库"))
                                        ' Column 10 receives the cost worked out in the query.
                                        oMatrix_Item.Columns.Item("10").Cells.Item(i + 1).Specific.string = IIf(IsDBNull(dr(i).Item("物料成本")), "", dr(i).Item("物料成本"))

                                    Next
                                    SboApplication.SetStatusBarMessage("数据加载成功!", BoMessageTime.bmt_Short, False)
                                End If
                            Catch ex As Exception
                                ' An error partway through clears the partly filled matrix.
                                oMatrix_Item.Clear()
                                SboApplication.SetStatusBarMessage("数据加载失败， 请重新加载! 原因 - " & ex.Message & "", BoMessageTime.bmt_Short, True)
                            End Try


                            oParentForm.Freeze(False)
                        Else
                            ' This is reached only with nothing selected: no query runs and the
                            ' window stays open.
                            If oSelected.Count = 0 Then
                                SboApplication.SetStatusBarMessage("请选择数据!", BoMessageTime.bmt_Short, False)
                                Exit Sub
                            End If
                        End If
                    Else
                        If pVal.ItemUID = "DataLoad" And pVal.BeforeAction = False Then
                            Dim Grid As SAPbouiCOM.Grid
                            Dim strWhere As String = "  "
                            Dim dr() As DataRow, rowCount As Integer = -2
                            ' Empty fields add no condition; filled ones become LIKE patterns with
                            ' quotes doubled.
                            Dim ItemCode As String = oForm.Items.Item("ItemCode").Specific.string, ItemName As String = oForm.Items.Item("ItemName").Specific.string

                            If ItemCode <> "" Then
                                ' The filters apply to the line table t1, not to the header.
                                strWhere = strWhere & " and t1.u_MatCode like '%" & Replace(ItemCode, "'", "''") & "%' "
                            End If
                            If ItemName <> "" Then
                                strWhere = strWhere & " and t1.U_MatName like '%" & Replace(ItemName, "'", "''") & "%' "
                            End If
                            strWhere = strWhere & " "

                            ' Lists lines of open documents that still have something to receive.
                            ' For example, count 50 with 20 received shows 30, and count 50 with
                            ' 50 received is excluded. The 订单编号 column holds DocEntry, which
                            ' Select reads back.
                            Dim commandStr = "Select distinct t0.DocEntry 订单编号, t1.u_MatCode 代码, t1.U_MatName 物料名称, isnull(t1.U_Count,0) - isnull(t1.U_RecQty,0) 可收货数量, 
t1.U_RecQty 已收货数量, t0.DocNum 外部号码, t1.LineId 行号, t0.U_TaxDate 订单日期
from [@SJ_SFXD]  t0 left join [@SJ_SFXD2] t1 On t0.DocEntry=t1.DocEntry
where t0.U_Status='N'  and isnull(t1.U_Count,0) - isnull(t1.U_RecQty,0)>0
" & strWhere


                            ' This run only checks for matches. The grid is filled by executing
                            ' the same text on the form's data table.
                            dr = PublicFun.Get_DataRow(commandStr, Connection, "")

                            If dr.Length > 0 Then
                                oForm.Freeze(True)
                                Grid = oForm.Items.Item("Grid").Specific
                                oForm.DataSources.DataTables.Item("DataTable")
                                oForm.DataSources.DataTables.Item(0).ExecuteQuery(commandStr)
                                Grid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                                Grid.Columns.Item("代码").LinkedObjectType = "4"
                                Call PublicFun.Set_GirdLinkedButtom(Grid, Connection)
                                oForm.Freeze(False)
                            Else
                                ' With no match, the grid is rebound and cleared, so stale rows
                                ' cannot be selected.
                                SboApplication.SetStatusBarMessage("当前无满足条件数据!", BoMessageTime.bmt_Short, False)
                                Grid = oForm.Items.Item("Grid").Specific
                                Grid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                                Grid.DataTable.Clear()

                            End If

                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    '移除窗体
                    If pVal.BeforeAction Then
                        ' Drops both link entries: the parent-to-child one keyed by the parent's
                        ' UID and the child-to-parent one keyed by this window's UID.
                        If Module_FormModuleHas.ContainsKey(pVal.FormUID) Then
                            Form_ModuleHas.Remove(Module_FormModuleHas(pVal.FormUID).ToString)
                            Module_FormModuleHas.Remove(pVal.FormUID)
                        End If
                    End If
            End Select
        Catch ex As Exception
            ' Errors outside the matrix fill are shown in full on the status bar.
            SboApplication.SetStatusBarMessage(ex.ToString, BoMessageTime.bmt_Medium, True)
        End Try
    End Sub
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

    End Sub
End Class
End Namespace
