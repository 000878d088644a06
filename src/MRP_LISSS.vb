' Backs a selection form that loads [@SJ_MMSWOR1] rows with U_IssueType 'M' whose issued quantity
' is still below the planned quantity. It copies the rows the user selects into matrix "13" of the
' form that opened it, then closes itself. DataLoad fills the grid and Select writes the parent
' matrix. The parent's UID comes from Module_FormModuleHas, which the opener fills. The FORM_CLOSE
' branch removes that entry and its reverse in Form_ModuleHas so the parent is released.
Imports PublicClass
Namespace MMS
Public Class MRP_LISSS
    Inherits BaseForm

    Dim sTable As String = ""
    Dim sCol As String = "U_ItemCode"
    ''' <summary>
    ''' Only CLICK and FORM_CLOSE are handled. Any exception, such as an unknown item UID or a
    ''' missing map key, is shown on the status bar instead of reaching the UI API.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)

        Dim oForm As SAPbouiCOM.Form
        oForm = GlobalObject.SboApplication.Forms.Item(FormUID)
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    ' Runs after the click. Module_FormModuleHas must already hold this form's
                    ' UID, otherwise the lookup throws and the outer Catch reports it.
                    If pVal.ItemUID = "Select" And pVal.BeforeAction = False Then
                        Dim sCon As String = "("
                        Dim oForm_return = GlobalObject.SboApplication.Forms.Item(Module_FormModuleHas(pVal.FormUID))
                        Dim oMatrix_C = CType(oForm_return.Items.Item("13").Specific, SAPbouiCOM.Matrix)

                        Dim oGrid = CType(oForm.Items.Item("Grid").Specific, SAPbouiCOM.Grid)
                        Dim oRows = oGrid.Rows.SelectedRows
                        Dim iRow As Integer

                        ' The matrix is cleared and seeded with one row only when rows are
                        ' selected, so pressing Select with nothing chosen keeps the parent's
                        ' lines.
                        If oRows.Count > 0 Then
                            oMatrix_C.Clear()
                            oMatrix_C.AddRow(1)
                        End If

                        ' Freezing suspends the parent's redraw during the writes, and the Finally
                        ' always releases it, even after an error.
                        oForm_return.Freeze(True)
                        Try
                            If oRows.Count > 0 Then
                                ' Selection order decides the target row: the n-th picked grid row
                                ' (iRow n-1) is written to matrix row n. GetDataTableRowIndex
                                ' keeps the mapping correct after the grid has been sorted.
                                For iRow = 0 To oRows.Count - 1
                                    oMatrix_C.Columns.Item("1").Cells.Item(iRow + 1).Specific.string = CStr(oGrid.DataTable.GetValue("物料代码", oGrid.GetDataTableRowIndex(oRows.Item(iRow, SAPbouiCOM.BoOrderType.ot_SelectionOrder))))
                                    ' 可发货数量 is planned minus issued quantity, converted to Double
                                    ' before it is written.
                                    oMatrix_C.Columns.Item("9").Cells.Item(iRow + 1).Specific.string = CDbl(oGrid.DataTable.GetValue("可发货数量", oGrid.GetDataTableRowIndex(oRows.Item(iRow, SAPbouiCOM.BoOrderType.ot_SelectionOrder))))
                                    ' U_OWORNO and U_PLDoc both get the row's DocEntry (生产单号), and
                                    ' U_PLLin gets its LineID.
                                    oMatrix_C.Columns.Item("U_OWORNO").Cells.Item(iRow + 1).Specific.string = CStr(oGrid.DataTable.GetValue("生产单号", oGrid.GetDataTableRowIndex(oRows.Item(iRow, SAPbouiCOM.BoOrderType.ot_SelectionOrder))))
                                    oMatrix_C.Columns.Item("U_PLDoc").Cells.Item(iRow + 1).Specific.string = CStr(oGrid.DataTable.GetValue("生产单号", oGrid.GetDataTableRowIndex(oRows.Item(iRow, SAPbouiCOM.BoOrderType.ot_SelectionOrder))))
                                    oMatrix_C.Columns.Item("U_PLLin").Cells.Item(iRow + 1).Specific.string = CStr(oGrid.DataTable.GetValue("生产单行号", oGrid.GetDataTableRowIndex(oRows.Item(iRow, SAPbouiCOM.BoOrderType.ot_SelectionOrder))))
                                    ' Here column 15 is addressed by its UID string.
                                    oMatrix_C.Columns.Item("15").Cells.Item(iRow + 1).Specific.string = CStr(oGrid.DataTable.GetValue("仓库代码", oGrid.GetDataTableRowIndex(oRows.Item(iRow, SAPbouiCOM.BoOrderType.ot_SelectionOrder))))
                                    ' Every copied line gets the same fixed value in column 59.
                                    oMatrix_C.Columns.Item("59").Cells.Item(iRow + 1).Specific.string = "141001"
                                Next
                            ElseIf oRows.Count = 0 Then
                                GlobalObject.SboApplication.SetStatusBarMessage("请选择数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            End If
                        Catch ex As Exception
                            GlobalObject.SboApplication.SetStatusBarMessage(ex.ToString(), SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                        Finally
                            oForm_return.Freeze(False)
                        End Try
                        ' The form closes whether or not anything was copied. The resulting
                        ' FORM_CLOSE removes the mapping and frees the parent form.
                        oForm.Close()
                    ElseIf pVal.ItemUID = "DataLoad" And pVal.BeforeAction Then
                        Dim strSQL As String = ""
                        ' The aliases are the names that Select reads back through GetValue, so
                        ' they must stay in step with it. A row with planned 10 and issued 4 shows
                        ' 6. With no issued value, isnull gives 0 and all 10 show. Fully issued
                        ' rows (6 - 6 = 0) are excluded.
                        strSQL = "select U_ItemCode 物料代码,U_ItemName 物料名称, U_PlannedQty - isnull(U_IssuedQty,0) 可发货数量  
 ,DocEntry 生产单号,LineID 生产单行号, U_WareHouse 仓库代码  
 from [@SJ_MMSWOR1]  
 where U_PlannedQty - isnull(U_IssuedQty,0) > 0 and U_IssueType = 'M'  "
                        ' Only used to check for at least one row; the grid runs the query a
                        ' second time.
                        RecordSet = PublicFun.RecordSet(strSQL, Connection, "")
                        If RecordSet.Length > 0 Then
                            Dim oGrid = CType(oForm.Items.Item("Grid").Specific, SAPbouiCOM.Grid)
                            Dim oDataTable = oForm.DataSources.DataTables.Item("DataTable")
                            ' Item(0) is the table that gets executed, while the grid binds
                            ' "DataTable" by name, so these must be one table.
                            oForm.DataSources.DataTables.Item(0).ExecuteQuery(strSQL)
                            oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            For i = 0 To oGrid.Columns.Count - 1
                                oGrid.Columns.Item(i).TitleObject.Sortable = True
                            Next
                            oGrid.Columns.Item("物料代码").LinkedObjectType = "4"

                        Else
                            GlobalObject.SboApplication.SetStatusBarMessage("当前无生产发货清单!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            ' Clearing the rebound table removes rows from a previous load when
                            ' nothing is pending.
                            Dim oGrid = CType(oForm.Items.Item("Grid").Specific, SAPbouiCOM.Grid)
                            oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            oGrid.DataTable.Clear()
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    ' Runs before the close. ContainsKey skips forms that have no mapping, such as
                    ' one closed a second time.
                    If pVal.BeforeAction Then
                        If Module_FormModuleHas.ContainsKey(pVal.FormUID) Then
                            ' Drops the parent's entry first, so the parent stops forwarding its
                            ' events here.
                            Form_ModuleHas.Remove(Module_FormModuleHas(pVal.FormUID).ToString)
                            Module_FormModuleHas.Remove(pVal.FormUID)
                        End If
                    End If
            End Select
        Catch ex As Exception
            GlobalObject.SboApplication.SetStatusBarMessage(ex.ToString(), SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

    End Sub
End Class
End Namespace
