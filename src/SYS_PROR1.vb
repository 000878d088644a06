' Handles a selection form whose grid lists 申请单号 entries, and copies the chosen document's open
' lines into matrix "13" of the parent form it was opened from. The parent is found through
' GlobalObject.Module_FormModuleHas using this form's UID. On close, the pair is removed from both
' Module_FormModuleHas and Form_ModuleHas, so events on the parent are handled again. Clicking
' "Select" reads the first selected grid row, queries [@SJ_PROR1] for lines with quantity still
' open, and writes them into the frozen parent matrix. It then closes this form, which runs the
' close cleanup.
Imports MMS.Make_IN_OUT
Imports MMS.MaterialCost
Imports MMS.CF_Trans
Imports System.Collections.Generic

Namespace MMS
Public Class SYS_PROR1
    Inherits BaseForm
    Dim sTable As String = ""
    Dim sCol As String = ""
    Public Sub New()

    End Sub

    Public Overrides Sub ItemEvent(FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = GlobalObject.SboApplication.Forms.Item(FormUID)
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    ' Cleanup runs before the close; the child-to-parent entry supplies the parent
                    ' UID to remove from Form_ModuleHas, and then the entry itself is removed.
                    If pVal.BeforeAction Then
                        If GlobalObject.Module_FormModuleHas.ContainsKey(pVal.FormUID) Then
                            GlobalObject.Form_ModuleHas.Remove(GlobalObject.Module_FormModuleHas.Item(pVal.FormUID).ToString)
                            GlobalObject.Module_FormModuleHas.Remove(pVal.FormUID)
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    ' And evaluates both sides; the block runs only for the after-action click on
                    ' item "Select".
                    If pVal.ItemUID = "Select" And Not pVal.BeforeAction Then
                        Dim oGrid As SAPbouiCOM.Grid = oForm.Items.Item("Grid").Specific
                        Dim oSelectRows As SAPbouiCOM.SelectedRows = oGrid.Rows.SelectedRows
                        ' Throws if this form is not registered as a child; the outer Catch then
                        ' shows the exception text.
                        Dim oInfoForm As SAPbouiCOM.Form = GlobalObject.SboApplication.Forms.Item(GlobalObject.Module_FormModuleHas.Item(pVal.FormUID))
                        Dim oMatrix As SAPbouiCOM.Matrix = oInfoForm.Items.Item("13").Specific
                        Dim sDocEntry As String = ""
                        Dim oCommForm As SAPbouiCOM.Form = Nothing
                        Try
                            ' Looks up the parent's user-defined-fields form; a failure is
                            ' swallowed, and oCommForm stays Nothing.
                            oCommForm = GlobalObject.SboApplication.Forms.Item(oInfoForm.UDFFormUID)
                        Catch
                        End Try
                        Dim sSql As String

                        ' With no selected row, nothing changes, because this check runs before
                        ' the parent matrix is cleared.
                        If oSelectRows.Count = 0 Then
                            Call GlobalObject.SboApplication.SetStatusBarMessage("请选择明细数据!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        End If

                        Try
                            ' Freezing suspends redraw during the row-by-row writes; the Finally
                            ' block always unfreezes the form.
                            oInfoForm.Freeze(True)
                            ' Existing lines are discarded and one empty row is added, so row 1
                            ' exists for the first write.
                            oMatrix.Clear()
                            oMatrix.AddRow(1)
                            If oSelectRows.Count > 0 Then
                                ' Only the first row in selection order is used;
                                ' GetDataTableRowIndex maps the grid row to its DataTable row,
                                ' which can differ when the grid is sorted or grouped.
                                sDocEntry = Trim(oGrid.DataTable.GetValue("申请单号", oGrid.GetDataTableRowIndex(oSelectRows.Item(0, SAPbouiCOM.BoOrderType.ot_SelectionOrder))))
                                ' Open quantity is U_Quantity minus U_NCmpltQty, each read as 0
                                ' when null, and only lines above zero are returned: 10 and 3
                                ' gives 7, while 10 and 10 is excluded. Only headers with
                                ' U_DocType 'A' qualify. The account is MMS_INIT.OutsAcctCode when
                                ' the linked OWOR order's U_omtype is 'A' or 'B'; otherwise it is
                                ' the line's own U_AcctCode, or empty.
                                sSql = "select	t1.U_ProDocNo, 
		t1.U_ProLine, 
		t1.U_ItemCode, 
		t1.U_ItemName , 
		isnull(t1.U_Quantity,0) - isnull(t1.U_NCmpltQty,0) as U_Quantity , 
		isnull(t1.U_WhsCode,'') as U_WhsCode , 
		case when isnull(t2.U_omtype,'') = 'B' or isnull(t2.U_omtype,'') = 'A' then '" & Replace(MMS_INIT.OutsAcctCode, "'", "''") & "' else isnull(t1.U_AcctCode,'') end Acctcode, 
		t1.DocEntry, 
		t0.DocNum, 
		t1.LineId 
from [@SJ_PROR1] t1   
   inner join [@SJ_PROR] t0 on t0.docentry = t1.docentry
  inner join owor t2 on t2.docentry = t1.U_ProDocNo
where t0.U_DocType='A' AND t1.DocEntry = '" & Replace(sDocEntry, "'", "''") & "' and isnull(t1.U_Quantity,0) - isnull(t1.U_NCmpltQty,0) > 0"

                                Dim oRow() As DataRow
                                oRow = PublicClass.PublicFun.Get_DataRow(sSql, GlobalObject.Connection)
                                If oRow.Length > 0 Then
                                    Dim iLen As Integer = oRow.Length
                                    ' Result row i-1 is written into matrix row i, so the matrix
                                    ' lines follow the query order.
                                    For i As Integer = 1 To iLen
                                        If CDbl(oRow(i - 1).Item("U_Quantity")) > 0 Then
                                            GlobalObject.SboApplication.SetStatusBarMessage("窗体冻结，正在加载数据[" & i.ToString & "/" & oRow.Length.ToString & "]，请稍候... !", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                            oMatrix.Columns.Item("60").Cells.Item(i).Specific.string = Trim(oRow(i - 1).Item("U_ProLine"))
                                            oMatrix.Columns.Item("61").Cells.Item(i).Specific.string = Trim(oRow(i - 1).Item("U_ProDocNo"))
                                            ' The Double is converted to text when assigned to the
                                            ' cell string.
                                            oMatrix.Columns.Item("9").Cells.Item(i).Specific.String = CDbl(oRow(i - 1).Item("U_Quantity"))
                                            oMatrix.Columns.Item("15").Cells.Item(i).Specific.string = Trim(oRow(i - 1).Item("U_WhsCode"))
                                            ' An empty account leaves column "59" with whatever
                                            ' the row already holds.
                                            If Trim(oRow(i - 1).Item("Acctcode")) <> "" Then
                                                oMatrix.Columns.Item("59").Cells.Item(i).Specific.string = Trim(oRow(i - 1).Item("Acctcode"))
                                            End If
                                            ' The source type, entry, number and line go into
                                            ' user-defined columns, so each line points back to
                                            ' its [@SJ_PROR1] row.
                                            oMatrix.Columns.Item("U_BaseType").Cells.Item(i).Specific.String = "SJ_PROR"
                                            oMatrix.Columns.Item("U_BaseEntry").Cells.Item(i).Specific.String = Trim(oRow(i - 1).Item("DocEntry"))
                                            oMatrix.Columns.Item("U_BaseNum").Cells.Item(i).Specific.String = Trim(oRow(i - 1).Item("DocNum"))
                                            oMatrix.Columns.Item("U_BaseLine").Cells.Item(i).Specific.String = Trim(oRow(i - 1).Item("LineId"))
                                        End If
                                    Next
                                    ' If the last visible row has an order number, a blank row is
                                    ' appended and its "61" cell clicked, which leaves focus on
                                    ' the new row.
                                    If oMatrix.Columns.Item("61").Cells.Item(oMatrix.VisualRowCount).Specific.String <> "" Then
                                        oMatrix.AddRow(1)
                                        oMatrix.Columns.Item("61").Cells.Item(oMatrix.VisualRowCount).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                    End If
                                    GlobalObject.SboApplication.SetStatusBarMessage("数据加载成功!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                    ' Closing this form fires its FORM_CLOSE handling above, which
                                    ' releases the parent.
                                    oForm.Close()
                                Else
                                    ' With no open lines, the matrix stays cleared down to its one
                                    ' empty row, and this form stays open.
                                    GlobalObject.SboApplication.SetStatusBarMessage("当前未查出数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                End If
                            Else
                                GlobalObject.SboApplication.SetStatusBarMessage("请选择需要数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                BubbleEvent = False
                            End If
                        Catch ex As Exception
                            ' Writing into hidden or read-only columns raises this message, so the
                            ' user is told which fields must be visible and editable.
                            If ex.Message.Contains("Form item is not editable") Then
                                GlobalObject.SboApplication.SetStatusBarMessage("请确保字段[订单编号、行号、数量、仓库、U_基本类型、U_基本代码、U_基本参考、U_基本行]可见并保持可编辑状态！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            Else
                                GlobalObject.SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            End If
                        Finally
                            oInfoForm.Freeze(False)
                        End Try
                    End If
            End Select
        Catch ex As Exception
            GlobalObject.SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Short, True)

        End Try
    End Sub
    ''' <summary>
    ''' No menu handling.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

    End Sub

End Class
End Namespace
