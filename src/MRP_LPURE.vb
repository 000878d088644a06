' Turns a pick list of open requisition lines into rows of the matrix ("38") on the form that
' opened this dialog. The "DataLoad" click builds a filtered query over the
' [@SJ_MMS900H]/[@SJ_MMS900L] header and line tables and shows the result in "Grid". The "Select"
' click collects the DocEntry*LineId keys of the selected grid rows, queries those lines again,
' writes them into the parent form's matrix and closes the dialog. The parent form is found
' through Module_FormModuleHas, which SYS_PURE fills when it opens this dialog, and the FORM_CLOSE
' handler removes that pairing from both dictionaries.
Imports PublicClass.PublicFun

Namespace MMS
Public Class MRP_LPURE
    Inherits BaseForm
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim objform As SAPbouiCOM.Form = SboApplication.Forms.Item(FormUID)
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    If pVal.ItemUID = "Select" And pVal.BeforeAction = False Then
                        ' Where opens a SQL IN list and grows one quoted key per selected row.
                        Dim Where As String = "(", SQL As String, item As SAPbouiCOM.Column, drDetail As DataRow()
                        Dim SboGrid As SAPbouiCOM.Grid, row As SAPbouiCOM.SelectedRows, rec As Integer
                        Dim objmat As SAPbouiCOM.Matrix, refNewForm As SAPbouiCOM.Form

                        SboGrid = objform.Items.Item("Grid").Specific
                        row = SboGrid.Rows.SelectedRows
                        If row.Count > 0 Then
                            For rec = 0 To row.Count - 1
                                Where = Where & "'" & SboGrid.DataTable.GetValue("申请单号", SboGrid.GetDataTableRowIndex(row.Item(rec, SAPbouiCOM.BoOrderType.ot_SelectionOrder))) & "*" & SboGrid.DataTable.GetValue("申请单行号", SboGrid.GetDataTableRowIndex(row.Item(rec, SAPbouiCOM.BoOrderType.ot_SelectionOrder))) & "',"
                            Next
                            ' The trailing empty literal takes up the last comma, so the example
                            ' becomes ('12*1','12*3','').
                            Where = Where & "'')"
                            ' The same DocEntry*LineId key is built in SQL to match the IN list.
                            ' The copy loop reads columns by position, so this column order
                            ' matters: 0 item, 2 open quantity, 3 production order, 4 DocEntry, 5
                            ' LineId, 6 sales order, 7 date, 8 U_DTL010, 9 U_ORNO. Style 112 turns
                            ' the date into yyyymmdd, and a null date becomes 19000101.
                            SQL = " select U_ItemCode 物料代码 ,U_ItemName 物料名称,U_QTY - isnull(u_pqty,0) 申请数量, " &
                                    "isnull(U_OWORNO,'') 生产订单编号,t1.DocEntry 申请单号  ,LineId  申请单行号, " &
                                    "isnull(t2.U_PO,'') 销售订单编号,  CONVERT(varchar(12),isnull(t2.U_PosDate,'1900.01.01'),112)  采购交期, t2.U_DTL010,t2.U_ORNO,U_FNO ,U_FLN  " &
                                    "from  [@SJ_MMS900H] t1 left join [@SJ_MMS900L] t2 on t1.DocEntry = t2.DocEntry   where" & vbLf &
                                    " cast(t1.DocEntry as nvarchar(20)) + '*' + cast(LineId as nvarchar(20)) in " & Where
                            drDetail = Get_DataRow(SQL, Connection, "")
                            ' The target is the form that opened this dialog, looked up by this
                            ' dialog's UID.
                            refNewForm = SboApplication.Forms.Item(Module_FormModuleHas(pVal.FormUID))
                            objmat = refNewForm.Items.Item("38").Specific
                            objmat.Clear()
                            ' Only row 1 is created here. The loop still writes rows 1 to n by
                            ' index, so it relies on later rows existing by the time it reaches
                            ' them.
                            objmat.AddRow(1)

                            Try
                                ' Freezing stops repainting during many cell writes. Both the
                                ' normal path and the Catch unfreeze, so the parent form is never
                                ' left frozen.
                                refNewForm.Freeze(True)
                                If drDetail.Length > 0 Then
                                    SboApplication.SetStatusBarMessage("正在加载已选择数据,界面被冻结,请稍等！", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                    For rec = 1 To drDetail.Length
                                        ' Matrix rows start at 1 and drDetail starts at 0, hence
                                        ' rec - 1. DBNull values are written as empty strings.
                                        objmat.Columns.Item("1").Cells.Item(rec).Specific.string = IIf(IsDBNull(drDetail(rec - 1).Item(0)), "", drDetail(rec - 1).Item(0))
                                        objmat.Columns.Item("11").Cells.Item(rec).Specific.string = IIf(IsDBNull(drDetail(rec - 1).Item(2)), "", drDetail(rec - 1).Item(2))
                                        objmat.Columns.Item("U_NumAtCard").Cells.Item(rec).Specific.string = IIf(IsDBNull(drDetail(rec - 1).Item(6)), "", drDetail(rec - 1).Item(6))
                                        objmat.Columns.Item("U_OWORNO").Cells.Item(rec).Specific.string = IIf(IsDBNull(drDetail(rec - 1).Item(3)), "", drDetail(rec - 1).Item(3))
                                        objmat.Columns.Item("U_PLDoc").Cells.Item(rec).Specific.string = IIf(IsDBNull(drDetail(rec - 1).Item(4)), "", drDetail(rec - 1).Item(4))
                                        objmat.Columns.Item("U_PLLin").Cells.Item(rec).Specific.string = IIf(IsDBNull(drDetail(rec - 1).Item(5)), "", drDetail(rec - 1).Item(5))
                                        objmat.Columns.Item("U_DTL010").Cells.Item(rec).Specific.string = IIf(IsDBNull(drDetail(rec - 1).Item(8)), "", drDetail(rec - 1).Item(8))
                                        objmat.Columns.Item("U_ORNO").Cells.Item(rec).Specific.string = IIf(IsDBNull(drDetail(rec - 1).Item(9)), "", drDetail(rec - 1).Item(9))

                                        '' 保存生产需求单号、行号
                                        objmat.Columns.Item("U_RewDoc").Cells.Item(rec).Specific.string = IIf(IsDBNull(drDetail(rec - 1)("U_FNO")), "", drDetail(rec - 1)("U_FNO"))
                                        objmat.Columns.Item("U_RewLin").Cells.Item(rec).Specific.string = IIf(IsDBNull(drDetail(rec - 1)("U_FLN")), "", drDetail(rec - 1)("U_FLN"))

                                        '' 一阶生产订单采购订单可以直接发仓库 2019年7月10日09:55:17
                                        If drDetail(rec - 1).Item(3) = "" And drDetail(rec - 1).Item(6) = "" Then
                                            objmat.Columns.Item("U_FreeWhs").Cells.Item(rec).Specific.Select("Y", SAPbouiCOM.BoSearchKey.psk_ByValue)
                                        End If

                                        ' 19000101 is what a null date becomes through isnull and
                                        ' style 112. The ship date and column "25" are therefore
                                        ' written only when the line has a real date.
                                        If drDetail(rec - 1).Item(7) <> "19000101" Then
                                            objmat.Columns.Item("U_ShipDate").Cells.Item(rec).Specific.string = IIf(IsDBNull(drDetail(rec - 1).Item(7)), "", drDetail(rec - 1).Item(7))
                                            objmat.Columns.Item("25").Cells.Item(rec).Specific.string = IIf(IsDBNull(drDetail(rec - 1).Item(7)), "", drDetail(rec - 1).Item(7))
                                        End If
                                    Next
                                End If
                                refNewForm.Freeze(False)
                            Catch ex As Exception
                                refNewForm.Freeze(False)
                                ' If any cell write throws, the rows already written stay in the
                                ' matrix. The status message lists the fields that must be visible
                                ' and active.
                                SboApplication.SetStatusBarMessage("请确保销售订单编号、生产订单编号、" & sTitleKeyName & "、关键字(明细)、生产需求单号、生产需求行号、交货期日、申请到期日、出\入库方式等字段处于可显示并且可激活状态！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            End Try
                            ' The dialog closes after success or failure alike. Closing raises
                            ' FORM_CLOSE, which drops the dictionary pairing.
                            objform.Close()
                        ElseIf row.Count = 0 Then
                            ' With nothing selected, the grid is rebound and emptied, so the user
                            ' has to run DataLoad again before selecting.
                            SboApplication.SetStatusBarMessage("请选择数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            SboGrid = objform.Items.Item("Grid").Specific
                            SboGrid.DataTable = objform.DataSources.DataTables.Item("DataTable")
                            SboGrid.DataTable.Clear()
                        End If
                    ElseIf pVal.ItemUID = "DataLoad" And pVal.BeforeAction = False Then
                        Dim SboGrid As SAPbouiCOM.Grid
                        Dim oDataTable As SAPbouiCOM.DataTable
                        Dim drDetail As DataRow()
                        Dim str As String
                        ' The base conditions keep only lines with an open quantity and a header
                        ' status of Y. Each optional filter ends in "and", and the final clause
                        ' always closes the expression.
                        Dim strWhere As String = " where ISNULL(U_PQTY,0) < U_QTY  and  t1.u_status = 'Y' and "
                        Dim sCardCode As String = objform.Items.Item("CardCode").Specific.string
                        Dim sFrDate As String = objform.Items.Item("FrDate").Specific.string
                        Dim sToDate As String = objform.Items.Item("ToDate").Specific.string
                        If sCardCode <> "" Then
                            ' Single quotes in the input are doubled before the value goes into
                            ' the SQL text. The dates are compared in the form the user typed
                            ' them.
                            strWhere = strWhere + " t2.U_CardCode = '" & Replace(sCardCode, "'", "''") & "' and "
                        End If
                        If sFrDate <> "" Then
                            strWhere = strWhere + " t1.U_DocDate >= '" & Replace(sFrDate, "'", "''") & "' and "
                        End If
                        If sToDate <> "" Then
                            strWhere = strWhere + " t1.U_DocDate <='" & Replace(sToDate, "'", "''") & "' and "
                        End If

                        strWhere = strWhere & "  t2.U_PurType <> 'B' "
                        ' This column order fixes the grid indexes used below for linked objects
                        ' (2, 3, 4, 9). It also supplies the DocEntry and LineId aliases that the
                        ' Select handler reads back.
                        str = " select t1.DocEntry 申请单号 ,LineId  申请单行号,U_PO 销售订单编号,U_OWORNO 生产订单编号,  " & vbLf & " U_ItemCode 物料代码 ,U_ItemName 物料名称,U_QTY - isnull(u_pqty,0) 申请数量 , t1.U_OrderDate 申请单日期,  " & vbLf & " isnull(t2.U_PosDate,'1900.01.01')  采购交期,t2.U_CardCode 客户代码,t2.U_CardName 客户名称,U_FNO 采购需求单号,U_FLN 采购需求行号 " & vbLf & " from  [@SJ_MMS900H] t1 left join [@SJ_MMS900L] t2 on t1.DocEntry = t2.DocEntry   " & strWhere  '20200311 增加客户信息
                        ' This result only tests whether any rows exist. The grid gets its data
                        ' from ExecuteQuery with the same SQL.
                        drDetail = Get_DataRow(str, Connection, "")
                        If drDetail.Length > 0 Then
                            objform.Freeze(True)
                            SboGrid = objform.Items.Item("Grid").Specific
                            oDataTable = objform.DataSources.DataTables.Item("DataTable")
                            objform.DataSources.DataTables.Item(0).ExecuteQuery(str)
                            SboGrid.DataTable = objform.DataSources.DataTables.Item("DataTable")
                            ' Every column is sortable and read-only. Because sorting reorders
                            ' rows, Select maps them through GetDataTableRowIndex.
                            For i = 0 To SboGrid.Columns.Count - 1
                                SboGrid.Columns.Item(i).TitleObject.Sortable = True
                                SboGrid.Columns.Item(i).Editable = False
                            Next
                            CObj(SboGrid.Columns.Item(2)).LinkedObjectType = "17" '销售订单编号
                            CObj(SboGrid.Columns.Item(4)).LinkedObjectType = "4" '物料代码
                            CObj(SboGrid.Columns.Item(3)).LinkedObjectType = "202" ' 生产订单编号
                            CObj(SboGrid.Columns.Item(9)).LinkedObjectType = "2" '客户代码

                            objform.Freeze(False)
                        Else
                            ' With no matches, the grid is rebound and cleared so stale rows from
                            ' an earlier load are not left selectable.
                            SboApplication.SetStatusBarMessage("当前无满足条件数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            SboGrid = objform.Items.Item("Grid").Specific
                            SboGrid.DataTable = objform.DataSources.DataTables.Item("DataTable")
                            SboGrid.DataTable.Clear()
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    If pVal.BeforeAction = True Then
                        ' Form_ModuleHas is keyed by the parent UID and Module_FormModuleHas by
                        ' this dialog's UID. Removing both before the close ends SYS_PURE's
                        ' redirection of parent events to this dialog.
                        If Module_FormModuleHas.ContainsKey(pVal.FormUID) = True Then
                            Form_ModuleHas.Remove(Module_FormModuleHas(pVal.FormUID).ToString)
                            Module_FormModuleHas.Remove(pVal.FormUID)
                        End If
                    End If
            End Select
        Catch ex As Exception
            ' Any exception, including one from the Select query or the form lookups, is shown as
            ' full text. BubbleEvent is left unchanged.
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

    End Sub

End Class
End Namespace
