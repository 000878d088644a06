' Backs a selection form opened from another form, whose matrix "13" receives the chosen lines.
' Pressing DataLoad fills the grid with goods-issue lines (IGE1) that carry a U_PLDoc/U_PLLin
' reference and still have quantity left after U_FQty. Pressing Select copies the selected grid
' rows into the parent matrix and closes this form. The parent is found through
' Module_FormModuleHas, which maps this form's UID to the parent's UID and is filled by the
' opener. Closing this form removes that entry and its reverse in Form_ModuleHas.
Imports PublicClass
Namespace MMS
Public Class MRP_LISRE
    Inherits BaseForm

    Dim sTable As String = ""
    Dim sCol As String = "U_ItemCode"
    ''' <summary>
    ''' Only CLICK and FORM_CLOSE are handled, and every other event falls through. Any exception,
    ''' such as an unknown item UID or a missing map key, is shown on the status bar rather than
    ''' passed back to the UI API.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)

        Dim oForm As SAPbouiCOM.Form
        oForm = GlobalObject.SboApplication.Forms.Item(FormUID)
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    ' Runs after the click. Module_FormModuleHas must already hold this form's
                    ' UID, or the lookup fails and the outer Catch reports it.
                    If pVal.ItemUID = "Select" And pVal.BeforeAction = False Then
                        Dim sCon As String = "("
                        Dim oForm_return = GlobalObject.SboApplication.Forms.Item(Module_FormModuleHas(pVal.FormUID))
                        Dim oMatrix_C = CType(oForm_return.Items.Item("13").Specific, SAPbouiCOM.Matrix)

                        Dim oGrid = CType(oForm.Items.Item("Grid").Specific, SAPbouiCOM.Grid)
                        Dim oRows = oGrid.Rows.SelectedRows
                        Dim iRow As Integer

                        ' The parent matrix is wiped and given one empty row only when something
                        ' is selected, so an empty selection leaves its existing lines untouched.
                        If oRows.Count > 0 Then
                            oMatrix_C.Clear()
                            oMatrix_C.AddRow(1)
                        End If

                        ' Freezing stops the parent from redrawing while the cells are written,
                        ' and the Finally unfreezes it even when a write throws.
                        oForm_return.Freeze(True)
                        Try
                            If oRows.Count > 0 Then
                                ' Rows are read in the order the user selected them.
                                ' GetDataTableRowIndex maps each grid row to its data table row,
                                ' and the two differ once a column has been sorted. Selected row
                                ' iRow goes to matrix row iRow + 1 because matrix rows start at 1,
                                ' so the third pick (iRow 2) lands on row 3.
                                For iRow = 0 To oRows.Count - 1
                                    oMatrix_C.Columns.Item("1").Cells.Item(iRow + 1).Specific.string = CStr(oGrid.DataTable.GetValue("物料代码", oGrid.GetDataTableRowIndex(oRows.Item(iRow, SAPbouiCOM.BoOrderType.ot_SelectionOrder))))
                                    ' The remaining quantity (Quantity minus U_FQty) is converted
                                    ' to Double before it is written into the cell.
                                    oMatrix_C.Columns.Item("9").Cells.Item(iRow + 1).Specific.string = CDbl(oGrid.DataTable.GetValue("入库数量", oGrid.GetDataTableRowIndex(oRows.Item(iRow, SAPbouiCOM.BoOrderType.ot_SelectionOrder))))
                                    ' U_OWORNO and U_PLDoc both receive the 生产单号 value, which the
                                    ' query takes from U_PLDoc. U_TLDoc and U_TLLin take the
                                    ' goods-issue DocEntry and LineNum.
                                    oMatrix_C.Columns.Item("U_OWORNO").Cells.Item(iRow + 1).Specific.string = CStr(oGrid.DataTable.GetValue("生产单号", oGrid.GetDataTableRowIndex(oRows.Item(iRow, SAPbouiCOM.BoOrderType.ot_SelectionOrder))))
                                    oMatrix_C.Columns.Item("U_PLDoc").Cells.Item(iRow + 1).Specific.string = CStr(oGrid.DataTable.GetValue("生产单号", oGrid.GetDataTableRowIndex(oRows.Item(iRow, SAPbouiCOM.BoOrderType.ot_SelectionOrder))))
                                    oMatrix_C.Columns.Item("U_PLLin").Cells.Item(iRow + 1).Specific.string = CStr(oGrid.DataTable.GetValue("生产单行号", oGrid.GetDataTableRowIndex(oRows.Item(iRow, SAPbouiCOM.BoOrderType.ot_SelectionOrder))))
                                    oMatrix_C.Columns.Item("U_TLDoc").Cells.Item(iRow + 1).Specific.string = CStr(oGrid.DataTable.GetValue("发货单号", oGrid.GetDataTableRowIndex(oRows.Item(iRow, SAPbouiCOM.BoOrderType.ot_SelectionOrder))))
                                    oMatrix_C.Columns.Item("U_TLLin").Cells.Item(iRow + 1).Specific.string = CStr(oGrid.DataTable.GetValue("发货单行号", oGrid.GetDataTableRowIndex(oRows.Item(iRow, SAPbouiCOM.BoOrderType.ot_SelectionOrder))))
                                    ' This column is addressed by position 15, not by UID.
                                    oMatrix_C.Columns.Item(15).Cells.Item(iRow + 1).Specific.string = CStr(oGrid.DataTable.GetValue("仓库代码", oGrid.GetDataTableRowIndex(oRows.Item(iRow, SAPbouiCOM.BoOrderType.ot_SelectionOrder))))
                                Next
                            ElseIf oRows.Count = 0 Then
                                GlobalObject.SboApplication.SetStatusBarMessage("请选择数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            End If
                        Catch ex As Exception
                            GlobalObject.SboApplication.SetStatusBarMessage(ex.ToString(), SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                        Finally
                            oForm_return.Freeze(False)
                        End Try
                        ' The form closes after either branch, including the no-selection warning.
                        ' Closing raises FORM_CLOSE, which clears the parent/child mapping.
                        oForm.Close()
                    ElseIf pVal.ItemUID = "DataLoad" And pVal.BeforeAction Then
                        Dim strSQL As String = ""
                        ' The Chinese aliases are the column names that the Select branch reads
                        ' back with GetValue, so renaming one breaks the copy. Isnull turns a
                        ' missing U_FQty into 0. A line with Quantity 10 and no U_FQty shows 10,
                        ' while one with U_FQty 10 is dropped by the > 0 filter.
                        strSQL = " select ItemCode 物料代码,Dscription 物料描述,Quantity - Isnull(U_FQty,0) 入库数量,WhsCode 仓库代码,DocEntry 发货单号,LineNum 发货单行号,
 U_PLDoc 生产单号,U_PLLin 生产单行号 from IGE1 where Isnull(U_PLDoc,'') <> '' and Isnull(U_PLLin,'') <> ''  and Quantity - Isnull(U_FQty,0) > 0  "
                        ' This recordset only tests whether any row exists; the grid is filled by
                        ' running the same SQL again below.
                        RecordSet = PublicFun.RecordSet(strSQL, Connection, "")
                        If RecordSet.Length > 0 Then
                            Dim oGrid = CType(oForm.Items.Item("Grid").Specific, SAPbouiCOM.Grid)
                            Dim oDataTable = oForm.DataSources.DataTables.Item("DataTable")
                            ' Item(0) is the table that gets executed, but the grid binds the
                            ' table named "DataTable", so both must be the same data table.
                            oForm.DataSources.DataTables.Item(0).ExecuteQuery(strSQL)
                            oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            For i = 0 To oGrid.Columns.Count - 1
                                oGrid.Columns.Item(i).TitleObject.Sortable = True
                            Next
                            ' Object type 4 turns the item code cells into links to that business
                            ' object.
                            oGrid.Columns.Item("物料代码").LinkedObjectType = "4"

                        Else
                            GlobalObject.SboApplication.SetStatusBarMessage("当前无生产组件退料清单!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            ' Rebinding and clearing removes rows left from an earlier load, so an
                            ' empty result never shows old data.
                            Dim oGrid = CType(oForm.Items.Item("Grid").Specific, SAPbouiCOM.Grid)
                            oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            oGrid.DataTable.Clear()
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    ' Runs before the close while this form's UID is still usable. ContainsKey
                    ' guards against a form that was never mapped or was already unmapped.
                    If pVal.BeforeAction Then
                        If Module_FormModuleHas.ContainsKey(pVal.FormUID) Then
                            ' The reverse entry is keyed by the parent UID. Removing it stops the
                            ' parent from redirecting its events to this form.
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
