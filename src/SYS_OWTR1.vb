' Works as a picker that copies open lines of an @SJ_PROM document into matrix 23 of the form that
' opened it. DataLoad lists released documents (status 'R') that still have lines with remaining
' quantity, optionally filtered by production order, in a read-only grid. Select takes the first
' selected grid row and reads that document's lines with quantity left after U_ZCQty. It writes
' item, warehouse, production order references, quantities and base-document fields into the
' parent matrix, then closes the picker. Parent lookup and close cleanup go through
' Module_FormModuleHas and Form_ModuleHas, keyed by this form's UID and by the parent's UID.
Imports SAPbouiCOM
Imports PublicClass.PublicFun

Namespace MMS
Public Class SYS_OWTR1
    Inherits BaseForm
    Private sTable As String = ""
    Private sCol As String = ""

    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As Form = SboApplication.Forms.Item(FormUID)
        Try
            Select Case pVal.EventType
                Case BoEventTypes.et_FORM_CLOSE
                    ' Cleanup runs before the close. The parent key comes from
                    ' Module_FormModuleHas, so Form_ModuleHas must be cleared first.
                    If pVal.BeforeAction = True Then
                        If Module_FormModuleHas.ContainsKey(pVal.FormUID) Then
                            Form_ModuleHas.Remove(Module_FormModuleHas(pVal.FormUID).ToString)
                            Module_FormModuleHas.Remove(pVal.FormUID)
                        End If
                    End If
                Case BoEventTypes.et_CLICK
                    If pVal.ItemUID = "Select" And pVal.BeforeAction = False Then
                        Dim Grid0 As Grid = oForm.Items.Item("Grid").Specific
                        Dim oRows As SelectedRows = Grid0.Rows.SelectedRows
                        ' The parent form and its matrix are resolved before the selection check,
                        ' so a missing mapping fails here and lands in the outer handler.
                        Dim oParentForm As Form = SboApplication.Forms.Item(Module_FormModuleHas(pVal.FormUID))
                        Dim Matrix0 As Matrix = oParentForm.Items.Item("23").Specific
                        Dim sReqDoc As String = ""
                        ' An empty selection stops here, before the parent is frozen, so there is
                        ' no freeze to release.
                        If oRows.Count = 0 Then
                            SboApplication.SetStatusBarMessage("请选择明细数据!")
                            BubbleEvent = False
                            Exit Sub
                        End If
                        Try
                            oParentForm.Freeze(True)
                            ' Existing parent lines are discarded, and the matrix is rebuilt from
                            ' one empty row.
                            Matrix0.Clear()
                            Matrix0.AddRow(1)
                            If oRows.Count > 0 Then
                                ' Only the first row in selection order is used, even when several
                                ' rows are selected. Its document number is trimmed, and any
                                ' quotes are doubled in the query.
                                sReqDoc = Trim(Grid0.DataTable.GetValue("申请单号", Grid0.GetDataTableRowIndex(oRows.Item(0, BoOrderType.ot_SelectionOrder))))
                                ' Remaining quantity is U_Quantity minus U_ZCQty, with nulls
                                ' counted as zero: for example, 10 ordered minus 4 gives 6. Lines
                                ' at or below zero are excluded. Acctcode is MMS_INIT.OutsAcctCode
                                ' only when the linked production order's U_omtype is A or B.
                                ' Lines come back in the document's visual order.
                                Dim sLinesSql As String = "select	t1.U_ProDocNo, 
		isnull(t1.U_ProLine,'') U_ProLine, 
		isnull(t1.U_ItemCode,'') U_ItemCode, 
		isnull(t1.U_ItemName,'') U_ItemName , 
		isnull(t1.U_Quantity,0)-isnull(t1.U_ZCQty,0) as U_Quantity , 
		isnull(t1.U_WhsCode,'') U_WhsCode, 
		case  when isnull(t2.U_omtype,'') = 'B' or isnull(t2.U_omtype,'') = 'A' then '" & MMS_INIT.OutsAcctCode & "' else '' end Acctcode, 
		t1.DocEntry, 
		t0.DocNum, 
		t1.LineId,t2.U_CardCode,t1.U_PlannedQty 
from [@SJ_PROM1] t1   
   inner join [@SJ_PROM] t0 on t0.docentry = t1.docentry
  inner join owor t2 on t2.docentry = t1.U_ProDocNo
where t1.DocEntry = '" & Replace(sReqDoc, "'", "''") & "' and isnull(t1.U_Quantity,0) - isnull(t1.U_ZCQty,0) > 0 
 order by t0.docentry,t1.VisOrder "
                                Dim datarow() As DataRow = Get_DataRow(sLinesSql, Connection, "")
                                If datarow.Length > 0 Then
                                    For i As Integer = 1 To datarow.Length
                                        ' The status bar shows progress for each row, such as
                                        ' [3/10].
                                        SboApplication.SetStatusBarMessage("窗体冻结，正在加载数据[" & i.ToString & "/" & datarow.Length.ToString & "]，请稍候... !", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                        ' A row whose remaining quantity is not positive leaves
                                        ' its matrix row untouched.
                                        If CDbl(datarow(i - 1)("U_Quantity")) > 0 Then
                                            Matrix0.Columns.Item("1").Cells.Item(i).Specific.string = Trim(datarow(i - 1)("U_ItemCode"))
                                            Matrix0.Columns.Item("U_OWORLine").Cells.Item(i).Specific.string = Trim(datarow(i - 1)("U_ProLine"))
                                            Matrix0.Columns.Item("U_OWORNO").Cells.Item(i).Specific.string = Trim(datarow(i - 1)("U_ProDocNo"))
                                            Matrix0.Columns.Item("10").Cells.Item(i).Specific.String = CDbl(datarow(i - 1)("U_Quantity"))
                                            Matrix0.Columns.Item("1470001039").Cells.Item(i).Specific.String = Trim(datarow(i - 1)("U_WhsCode"))
                                            Matrix0.Columns.Item("U_PlanQty").Cells.Item(i).Specific.String = Trim(datarow(i - 1)("U_PlannedQty"))

                                            ' Each row records base type "SJ_PROM" with the source
                                            ' DocEntry, DocNum and LineId, tying it to its request
                                            ' line.
                                            Matrix0.Columns.Item("U_BaseType").Cells.Item(i).Specific.String = "SJ_PROM"
                                            Matrix0.Columns.Item("U_BaseEntry").Cells.Item(i).Specific.String = Trim(datarow(i - 1)("DocEntry"))
                                            Matrix0.Columns.Item("U_BaseNum").Cells.Item(i).Specific.String = Trim(datarow(i - 1)("DocNum"))
                                            Matrix0.Columns.Item("U_BaseLine").Cells.Item(i).Specific.String = Trim(datarow(i - 1)("LineId"))
                                        End If
                                    Next
                                    ' If the last visible row carries no base line, its production
                                    ' order field is set to empty.
                                    If Matrix0.Columns.Item("U_BaseLine").Cells.Item(Matrix0.VisualRowCount).Specific.String = "" Then
                                        Matrix0.Columns.Item("U_OWORNO").Cells.Item(Matrix0.VisualRowCount).Specific.string = ""
                                    End If
                                    SboApplication.SetStatusBarMessage("数据加载成功!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                    ' The picker closes only after lines were found. When nothing
                                    ' comes back, it stays open with a message.
                                    oForm.Close()
                                Else
                                    SboApplication.SetStatusBarMessage("当前未查出数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                End If
                            Else
                                SboApplication.SetStatusBarMessage("请选择需要数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                BubbleEvent = False
                            End If
                        Catch ex As Exception
                            ' Any failure while filling is reported as a column visibility or edit
                            ' problem. Rows already written stay in the matrix.
                            SboApplication.SetStatusBarMessage("请确保行字段 订单编号、行号、数量、计划数量、仓库、生产订单、生产订单行号、U_基本类型、U_基本代码、U_基本参考、U_基本行 可见并可编辑状态!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        Finally
                            ' The parent's freeze is released on every path that entered the Try,
                            ' including the successful close of the picker.
                            oParentForm.Freeze(False)
                        End Try
                    ElseIf pVal.ItemUID = "DataLoad" And pVal.BeforeAction = False Then
                        Dim sSql As String = " "
                        Dim DocEntry As String = oForm.Items.Item("DocEntry").Specific.string
                        If DocEntry <> "" Then
                            ' The value in the DocEntry field is compared with each line's
                            ' U_ProDocNo, with quotes doubled.
                            sSql += " and t1.U_ProDocNo = '" & Replace(DocEntry, "'", "''") & "'  "
                        End If
                        ' Returns released documents that have at least one line still open. The
                        ' remark column is U_Remark plus a space, followed by the document's
                        ' distinct U_ProDocNo values joined with dots, with STUFF removing the
                        ' leading dot. For example, remark "abc" with orders 12 and 15 gives "abc
                        ' 12.15", and an empty remark gives "12.15". Product code and name come
                        ' from each line's production order, so a document whose lines point at
                        ' different products appears once per product.
                        sSql = "select distinct	t0.DocEntry as [申请单号], 
		t0.U_DocUser as [制单人],
		t0.U_DocDate as [过账日期],
		t0.U_Ref2 as [参考2],
		isnull(nullif(t0.U_Remark,'') + ' ','') + isnull(t2.生产订单,'') as [备注],
		t3.ItemCode 产品编码,t4.ItemName 产品名称,
		t0.U_JrnlMemo as [日记账备注]
from [@SJ_PROM] t0 inner join [@SJ_PROM1] t1 on t0.DocEntry = t1.DocEntry 
 left join ( SELECT  DocEntry ,
 生产订单= ( STUFF(( SELECT  distinct  '.' + U_ProDocNo
 FROM (select t0.DocEntry,t1.U_ProDocNo from [@SJ_PROM] t0 inner join [@SJ_PROM1] t1 on t0.DocEntry = t1.DocEntry where t0.U_Status = 'R') A
 WHERE DocEntry = Test.DocEntry
 FOR XML PATH('')
  ), 1, 1, '') )
 FROM (select t0.DocEntry,t1.U_ProDocNo from [@SJ_PROM] t0 inner join [@SJ_PROM1] t1 on t0.DocEntry = t1.DocEntry where t0.U_Status = 'R') AS Test
 GROUP BY DocEntry)t2 on t0.DocEntry = t2.DocEntry
 left join OWOR t3 on t3.DocEntry = t1.U_ProDocNo 
 left join OITM t4 on t3.ItemCode = t4.ItemCode 
where t0.U_Status = 'R' and isnull(t1.U_Quantity,0) - isnull(t1.U_ZCQty,0) > 0 " & sSql
                        ' The query runs here to test for rows and, when there are any, again
                        ' through the form's DataTable that the grid is bound to.
                        Dim datarow() As DataRow = Get_DataRow(sSql, Connection, "")
                        If datarow.Length > 0 Then
                            oForm.Freeze(True)
                            Dim Grid0 As Grid = oForm.Items.Item("Grid").Specific
                            oForm.DataSources.DataTables.Item("DataTable")
                            oForm.DataSources.DataTables.Item(0).ExecuteQuery(sSql)
                            Grid0.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            ' Every column is read-only, so the grid serves only for choosing a
                            ' row.
                            For i As Integer = 0 To Grid0.Columns.Count - 1
                                Grid0.Columns.Item(i).Editable = False
                            Next
                            oForm.Freeze(False)
                        Else
                            ' With no match, the grid is emptied instead of keeping an earlier
                            ' result.
                            SboApplication.SetStatusBarMessage("无满足当前条件数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            Dim Grid0 As Grid = oForm.Items.Item("Grid").Specific
                            Grid0.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            Grid0.DataTable.Clear()
                        End If
                        ' The picker is made visible after either outcome of the load.
                        oForm.Visible = True
                    End If
            End Select
        Catch ex As Exception
            SboApplication.SetStatusBarMessage(ex.ToString, BoMessageTime.bmt_Medium, True)
        End Try
    End Sub


    ''' <summary>
    ''' No menu handling; BubbleEvent is left as received.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
    End Sub

End Class
End Namespace
