' Runs the batch allocation popup for one line of a parent form. Double-clicking the 分配数量 column
' fills in the largest amount that row allows. Clicking Select checks every grid row and the
' running total, writes the total to the parent's matrix, and replaces this line's SJ_BatchSelect
' rows. It then makes the parent save. The parent form is found through Module_FormModuleHas,
' keyed by this popup's UID, and closing the popup clears that mapping.
Imports PublicClass

Namespace MMS
Public Class SCHL_LBatch : Inherits BaseForm
    Public Overrides Sub ItemEvent(FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        Dim SQL_Str As String = ""
        oForm = SboApplication.Forms.Item(FormUID)
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK
                    If pVal.ItemUID = "Grid" And pVal.BeforeAction = False Then
                        ' Row -1 is the column header, so header double-clicks are ignored.
                        If pVal.ColUID = "分配数量" And pVal.Row <> -1 Then
                            Dim oGrid As SAPbouiCOM.Grid = oForm.Items.Item("Grid").Specific
                            Dim oDT As SAPbouiCOM.DataTable = oGrid.DataTable
                            ' GetDataTableRowIndex maps the visible row to its DataTable row. The
                            ' value becomes available plus already allocated on this document:
                            ' available 5 and already 3 gives 8, the highest value the Select
                            ' check accepts.
                            oDT.SetValue("分配数量", oGrid.GetDataTableRowIndex(pVal.Row), oDT.GetValue("可分配数量", oGrid.GetDataTableRowIndex(pVal.Row)) + oDT.GetValue("已分配数量(本单)", oGrid.GetDataTableRowIndex(pVal.Row)))
                        End If

                    End If
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    If pVal.ItemUID = "Select" And pVal.BeforeAction = False Then
                        Dim SQL As String = ""
                        Dim Qty As Double = 0
                        Dim oGrid As SAPbouiCOM.Grid = oForm.Items.Item("Grid").Specific
                        Dim oDT As SAPbouiCOM.DataTable = oGrid.DataTable
                        ' Collects one INSERT per row with a positive allocation into a single SQL
                        ' batch. Rows with zero or negative allocation are skipped.
                        For index = 0 To oGrid.Rows.Count - 1
                            If oDT.GetValue("分配数量", oGrid.GetDataTableRowIndex(index)) > 0 Then
                                ' This document's earlier allocation is subtracted because the
                                ' delete below releases it. Allocation 8, already 3, available 5
                                ' gives 5 <= 5 and passes, while 9 is rejected.
                                If oDT.GetValue("分配数量", oGrid.GetDataTableRowIndex(index)) - oDT.GetValue("已分配数量(本单)", oGrid.GetDataTableRowIndex(index)) <= oDT.GetValue("可分配数量", oGrid.GetDataTableRowIndex(index)) Then
                                    SQL = SQL + " Insert Into [SJ_BatchSelect]([DocEntry],[LineId],[ItemCode],[SysNumber],[DistNumber],[Quantity],[DocType],[DocStatus],[WhsCode])
                                            values('" & SqlText(oForm.Items.Item("DocEntry").Specific.string) & "'
                                                  ,'" & SqlText(oForm.Items.Item("LineId").Specific.string) & "'
                                                  ,'" & SqlText(oForm.Items.Item("ItemCode").Specific.string) & "'
                                                  ,'" & SqlText(oDT.GetValue("内部批次", oGrid.GetDataTableRowIndex(index))) & "'
                                                  ,'" & SqlText(oDT.GetValue("批次号", oGrid.GetDataTableRowIndex(index))) & "'
                                                  ,'" & SqlText(oDT.GetValue("分配数量", oGrid.GetDataTableRowIndex(index))) & "'
                                                  ,'SJ_SCHL','Y','" & SqlText(oForm.Items.Item("WhsCode").Specific.string) & "') " & vbLf
                                    Qty = Qty + oDT.GetValue("分配数量", oGrid.GetDataTableRowIndex(index))
                                Else
                                    SboApplication.MessageBox("批次号【" & oDT.GetValue("批次号", oGrid.GetDataTableRowIndex(index)) & "】 - 超出可分配数量")
                                    ' Leaving here skips both the delete and the inserts, so the
                                    ' database stays unchanged when any row fails.
                                    Exit Sub
                                End If
                            End If

                        Next
                        Dim SQL_Del As String
                        ' The parent form UID is looked up by this popup's UID. A missing key
                        ' throws, and the outer Catch reports it.
                        Dim oForm02 As SAPbouiCOM.Form = SboApplication.Forms.Item(Module_FormModuleHas(pVal.FormUID))
                        Dim oMat As SAPbouiCOM.Matrix = oForm02.Items.Item("Mat").Specific
                        ' The total across all rows is checked against the Quantity field. For
                        ' example, rows of 5 and 4 against a quantity of 8 are refused.
                        If Qty > oForm.Items.Item("Quantity").Specific.string Then
                            SboApplication.MessageBox("分配累计数量超出核料数量")
                            Exit Sub
                        Else
                            Try
                                ' Puts the total into FPQty of row IsSelectRow of the parent
                                ' matrix. An error here is swallowed, so the database writes still
                                ' run.
                                oMat.Columns.Item("FPQty").Cells.Item(IsSelectRow).Specific.string = Qty
                            Catch ex As Exception
                            End Try
                        End If
                        ' Existing SJ_SCHL rows for this DocEntry and LineId are deleted first, so
                        ' a repeated selection replaces earlier choices instead of adding to them.
                        SQL_Del = " delete [SJ_BatchSelect] where DocType='SJ_SCHL' and DocEntry = '" & SqlText(oForm.Items.Item("DocEntry").Specific.string) & "' 
                                                and LineId =  '" & SqlText(oForm.Items.Item("LineId").Specific.string) & "' "
                        Get_DataRow(SQL_Del, Connection, "")
                        Get_DataRow(SQL, Connection, "")
                        ' Closing raises et_FORM_CLOSE, which removes the mapping. For this reason
                        ' oForm02 had to be fetched before this point.
                        oForm.Close()
                        oForm02.Freeze(True)
                        ' Switching to update mode and clicking item "1" makes the parent form
                        ' save the new FPQty.
                        oForm02.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                        oForm02.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                        oForm02.Freeze(False)
                    End If

                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    If pVal.BeforeAction Then
                        ' Both maps are cleared together: Form_ModuleHas by the parent UID and
                        ' Module_FormModuleHas by this popup's UID.
                        If Module_FormModuleHas.ContainsKey(pVal.FormUID) Then
                            Form_ModuleHas.Remove(Module_FormModuleHas(pVal.FormUID).ToString)
                            Module_FormModuleHas.Remove(pVal.FormUID)
                        End If
                    End If
            End Select
        Catch ex As Exception
            ' Any exception in the handler is shown on the status bar instead of propagating.
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    Private Shared Function SqlText(value As Object) As String
        ' Doubles single quotes so a value can sit inside a quoted SQL literal.
        Return Replace(Convert.ToString(value), "'", "''")
    End Function

    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

    End Sub
    ''' <summary>
    ''' Switches columns 1 and 2 of one row between editable and locked. The value -1 restores the
    ''' default colours, and locked cells get the shades noted beside them.
    ''' </summary>
    Private Sub Set_MatrixCell(ByRef oMat As SAPbouiCOM.Matrix, iRow As Integer, Editable As Boolean)
        If Editable Then
            oMat.CommonSetting.SetCellEditable(iRow, 1, True)
            oMat.CommonSetting.SetCellEditable(iRow, 2, True)
            oMat.CommonSetting.SetCellBackColor(iRow, 1, -1)
            oMat.CommonSetting.SetCellBackColor(iRow, 2, -1)
            oMat.CommonSetting.SetRowFontColor(iRow, -1)
        Else
            oMat.CommonSetting.SetCellEditable(iRow, 1, False)
            oMat.CommonSetting.SetCellEditable(iRow, 2, False)
            oMat.CommonSetting.SetCellBackColor(iRow, 1, &HFAFAFA) ''浅灰黄
            oMat.CommonSetting.SetCellFontColor(iRow, 2, &H808080) ''灰色
            oMat.CommonSetting.SetCellFontColor(iRow, 1, &H808080) ''灰色
            oMat.CommonSetting.SetCellBackColor(iRow, 2, &HFAFAFA) ''浅灰黄

        End If
    End Sub
End Class
End Namespace
