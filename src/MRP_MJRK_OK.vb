' Runs the picker form that lists lines of approved borrow documents that still have an unreturned
' quantity, and copies the rows the user picks into the parent document's line data source. The
' parent is found through Module_FormModuleHas, keyed by this form's UID. Closing the picker
' removes both map entries, which stops the parent from redirecting focus to it.
Imports PublicClass

Namespace MMS
Public Class MRP_MJRK_OK
    Inherits BaseForm
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)

        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.Item(FormUID)
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    If pVal.ItemUID = "Select" And pVal.BeforeAction = False Then
                        Dim oGrid As SAPbouiCOM.Grid = oForm.Items.Item("Grid").Specific
                        Dim oSelectedRows As SAPbouiCOM.SelectedRows = oGrid.Rows.SelectedRows
                        Dim iRow As Integer
                        Dim DocKey As String = "("
                        Dim oForm1 As SAPbouiCOM.Form
                        Dim oHashtable As New Hashtable
                        ' The parent is looked up by this form's UID, so the picker only works
                        ' when it was opened through the parent's DataLoad button.
                        oForm1 = SboApplication.Forms.Item(Module_FormModuleHas.Item(pVal.FormUID))
                        If oSelectedRows.Count > 0 Then

                            Try
                                oForm1.Freeze(True)
                                Dim oMatrix As SAPbouiCOM.Matrix = oForm1.Items.Item("Mat1").Specific
                                ' The matrix and @SJ_MMSMJRK1 are cleared first, so the selection
                                ' replaces all existing lines instead of being appended.
                                oMatrix.Clear()
                                Dim oDBDS_H As SAPbouiCOM.DBDataSource = oForm1.DataSources.DBDataSources.Item("@SJ_MMSMJRK")
                                Dim oDBDS_1 As SAPbouiCOM.DBDataSource = oForm1.DataSources.DBDataSources.Item("@SJ_MMSMJRK1")
                                oDBDS_1.Clear()
                                Try

                                    ' Rows are taken in the order the user selected them.
                                    ' GetDataTableRowIndex maps each grid row back to its
                                    ' DataTable row, which matters after the user sorts a column.
                                    For iRow = 0 To oSelectedRows.Count - 1 Step 1
                                        oDBDS_1.InsertRecord(iRow)
                                        oDBDS_1.SetValue("U_ItemCode", iRow, Trim(oGrid.DataTable.GetValue("工具代码", oGrid.GetDataTableRowIndex(oSelectedRows.Item(iRow, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))))
                                        oDBDS_1.SetValue("U_ItemName", iRow, Trim(oGrid.DataTable.GetValue("工具名称", oGrid.GetDataTableRowIndex(oSelectedRows.Item(iRow, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))))
                                        ' The outstanding quantity is converted to Double and then
                                        ' written back as a trimmed string.
                                        oDBDS_1.SetValue("U_Qty", iRow, Trim(CDbl(oGrid.DataTable.GetValue("未还数量", oGrid.GetDataTableRowIndex(oSelectedRows.Item(iRow, SAPbouiCOM.BoOrderType.ot_SelectionOrder))))))
                                        ' U_MJLYDoc and U_MJLYLine keep the source borrow document
                                        ' entry and line id for each copied line.
                                        oDBDS_1.SetValue("U_MJLYDoc", iRow, Trim(oGrid.DataTable.GetValue("借用单号", oGrid.GetDataTableRowIndex(oSelectedRows.Item(iRow, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))))
                                        oDBDS_1.SetValue("U_MJLYLine", iRow, oGrid.DataTable.GetValue("借用行号", oGrid.GetDataTableRowIndex(oSelectedRows.Item(iRow, SAPbouiCOM.BoOrderType.ot_SelectionOrder))))
                                        oDBDS_1.SetValue("U_WhsNo", iRow, oGrid.DataTable.GetValue("存货库位", oGrid.GetDataTableRowIndex(oSelectedRows.Item(iRow, SAPbouiCOM.BoOrderType.ot_SelectionOrder))))
                                    Next
                                    oMatrix.LoadFromDataSource()
                                    Try
                                    Catch ex As Exception
                                        oForm1.Freeze(False)
                                        Exit Sub
                                    End Try

                                Catch ex As Exception
                                    oForm1.Freeze(False)
                                End Try
                                ' After loading, the parent is shown on pane 1 and unfrozen, and
                                ' the picker closes. The close triggers et_FORM_CLOSE, which
                                ' clears both map entries.
                                oForm1.PaneLevel = 1
                                oForm1.Freeze(False)
                                oForm.Close()
                            Catch ex As Exception
                                oForm1.Freeze(False)
                            End Try
                        ElseIf oSelectedRows.Count = 0 Then
                            ' With nothing selected, only a status message is shown and the picker
                            ' stays open.
                            SboApplication.SetStatusBarMessage("请选择数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        End If
                    End If
                    If pVal.ItemUID = "DataLoad" And pVal.BeforeAction = False Then
                        Dim sSql As String = ""
                        ' The query selects lines of borrow documents with status "Y" whose
                        ' returned quantity is below the quantity, treating nulls as 0. Example:
                        ' Qty 5 and RQty 2 lists 3 outstanding; Qty 5 and RQty 5 is excluded.
                        sSql = "select ISNULL(t0.DocEntry,'') as '借用单号',ISNULL(t1.LineId,'')  as '借用行号',ISNULL(t1.U_ItemCode,'')  as '工具代码',ISNULL(t1.U_ItemName,'')  as '工具名称',ISNULL(t1.U_WhsNo,'')  as '存货库位', " & vbLf &
                            "ISNULL(U_Qty,0) - isnull(t1.U_RQty,0) as '未还数量'   " & vbLf &
                            "from [@SJ_MMSMJLY] t0 inner join [@SJ_MMSMJLY1] t1 on t0.DocEntry = t1.DocEntry " & vbLf &
                            "where isnull(t1.U_RQty,0)< ISNULL(U_Qty,0) and Isnull(U_Status,'') = 'Y' "
                        ' The query is run once through Get_DataRow only to test whether any rows
                        ' exist. The grid is then filled by running the same SQL through the
                        ' form's DataTable.
                        Dim dtDataRow() As System.Data.DataRow = PublicFun.Get_DataRow(sSql, Connection, "")
                        If dtDataRow.Length > 0 Then
                            oForm.Freeze(True)
                            Dim oGrid As SAPbouiCOM.Grid = oForm.Items.Item("Grid").Specific
                            Dim odatatable As SAPbouiCOM.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            ' DataTables.Item(0) is expected to be the "DataTable" table that the
                            ' grid is bound to on the next line.
                            oForm.DataSources.DataTables.Item(0).ExecuteQuery(sSql)
                            oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            ' Every grid column is made read-only and sortable, so the grid serves
                            ' only for selection.
                            For i As Integer = 0 To oGrid.Columns.Count - 1 Step 1
                                oGrid.Columns.Item(i).Editable = False
                                oGrid.Columns.Item(i).TitleObject.Sortable = True
                            Next
                            oForm.Freeze(False)
                        Else
                            SboApplication.SetStatusBarMessage("当前无满足条件数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            Dim oGrid As SAPbouiCOM.Grid = oForm.Items.Item("Grid").Specific
                            oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            ' An empty result clears the grid so that stale rows from an earlier
                            ' load cannot be selected.
                            oGrid.DataTable.Clear()
                        End If

                    End If
                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    If pVal.BeforeAction = True Then
                        ' Only a picker registered in Module_FormModuleHas has map entries. The
                        ' parent's UID is its value, which keys the Form_ModuleHas entry.
                        If Module_FormModuleHas.ContainsKey(pVal.FormUID) = True Then
                            Form_ModuleHas.Remove(Module_FormModuleHas.Item(pVal.FormUID).ToString)
                            Module_FormModuleHas.Remove(pVal.FormUID)
                        End If
                    End If
            End Select
        Catch ex As Exception
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try

    End Sub
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)


    End Sub

End Class
End Namespace
