' Handles events for a batch allocation form whose grid lists batches of an item, and writes the
' chosen allocation back to the form that opened it. Double-clicking an allocation cell fills it
' with the most the row allows. The Select button checks each row, totals the allocation, puts
' that total in the opener's matrix row, and replaces this line's rows in SJ_BatchSelect. Closing
' the form drops its entries from the two GlobalObject dictionaries that link it to its opener.
Namespace MMS
Public Class CROP_LBatch
    Inherits BaseForm
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

    End Sub
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = GlobalObject.SboApplication.Forms.Item(FormUID)
        Dim GridNo As SAPbouiCOM.Grid

        Dim strSQL As String = ""
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK
                    ' Runs only after the click is handled, so the grid already holds its data.
                    If pVal.ItemUID = "Grid" And pVal.BeforeAction = False Then
                        If pVal.ColUID = "分配数量" And pVal.Row <> -1 Then
                            GridNo = oForm.Items.Item("Grid").Specific
                            ' Row indexes are mapped through GetDataTableRowIndex because grid
                            ' rows can differ from data table rows. For example, 可分配数量 5 plus
                            ' 已分配数量(本单) 3 makes the cell 8.
                            GridNo.DataTable.SetValue("分配数量", GridNo.GetDataTableRowIndex(pVal.Row), GridNo.DataTable.GetValue("可分配数量", GridNo.GetDataTableRowIndex(pVal.Row)) + CDbl(GridNo.DataTable.GetValue("已分配数量(本单)", GridNo.GetDataTableRowIndex(pVal.Row))))
                        End If
                    End If

                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    If pVal.ItemUID = "Select" And pVal.BeforeAction = False Then
                        Dim oBaseForm As SAPbouiCOM.Form
                        Dim oMatrix As SAPbouiCOM.Matrix
                        Dim strInsert As String = ""
                        Dim dblFPQty As Double = 0
                        GridNo = oForm.Items.Item("Grid").Specific

                        ' Rows whose 分配数量 is zero or less are skipped. The first row that fails
                        ' the check ends the whole action, and nothing is written, because all
                        ' database work comes after this loop.
                        For i = 0 To GridNo.Rows.Count - 1
                            If GridNo.DataTable.GetValue("分配数量", GridNo.GetDataTableRowIndex(i)) > 0 Then
                                ' Only the amount beyond this document's existing allocation is
                                ' tested against what is still available. With 分配数量 8, already 3
                                ' and available 5, 5 <= 5 passes, but 9 would fail.
                                If CDbl(GridNo.DataTable.GetValue("分配数量", GridNo.GetDataTableRowIndex(i))) - CDbl(GridNo.DataTable.GetValue("已分配数量(本单)", GridNo.GetDataTableRowIndex(i))) <= CDbl(GridNo.DataTable.GetValue("可分配数量", GridNo.GetDataTableRowIndex(i))) Then

                                    strInsert = strInsert + " Insert Into [SJ_BatchSelect]([DocEntry],[LineId],[ItemCode],[SysNumber],[DistNumber],[Quantity],[DocType],[DocStatus],[WhsCode],BaseType)
                                            values('" & SqlText(oForm.Items.Item("DocEntry").Specific.string) & "'
                                                  ,'" & SqlText(oForm.Items.Item("LineId").Specific.string) & "'
                                                  ,'" & SqlText(oForm.Items.Item("ItemCode").Specific.string) & "'
                                                  ,'" & SqlText(GridNo.DataTable.GetValue("内部批次", GridNo.GetDataTableRowIndex(i))) & "'
                                                  ,'" & SqlText(GridNo.DataTable.GetValue("批次号", GridNo.GetDataTableRowIndex(i))) & "'
                                                  ,'" & SqlText(GridNo.DataTable.GetValue("分配数量", GridNo.GetDataTableRowIndex(i))) & "'
                                                  ,'SJ_CROP','Y','" & SqlText(oForm.Items.Item("WhsCode").Specific.string) & "','母件转储') " & vbLf
                                    ' The running total is checked against the form's Quantity
                                    ' after the loop.
                                    dblFPQty = dblFPQty + CDbl(GridNo.DataTable.GetValue("分配数量", GridNo.GetDataTableRowIndex(i)))
                                Else
                                    GlobalObject.SboApplication.MessageBox("批次号【" & GridNo.DataTable.GetValue("批次号", GridNo.GetDataTableRowIndex(i)) & "】 - 超出可分配数量")
                                    Exit Sub
                                End If
                            End If
                        Next

                        ' The opening form is found through the map from this form's UID to its
                        ' opener's UID.
                        oBaseForm = GlobalObject.SboApplication.Forms.Item(GlobalObject.Module_FormModuleHas(pVal.FormUID))
                        oMatrix = oBaseForm.Items.Item("Mat1").Specific

                        ' The total is compared with the text of the Quantity field, so it exceeds
                        ' it only when strictly greater.
                        If dblFPQty > oForm.Items.Item("Quantity").Specific.string Then
                            GlobalObject.SboApplication.MessageBox("分配累计数量超出裁切转储数量")
                            Exit Sub
                        End If

                        Try
                            ' Writes the total into FPQty on the opener's row at
                            ' GlobalObject.IsSelectRow. Any error here is ignored, so the save
                            ' still goes ahead.
                            oMatrix.Columns.Item("FPQty").Cells.Item(GlobalObject.IsSelectRow).Specific.string = dblFPQty
                        Catch ex As Exception

                        End Try

                        ' Deleting this line's SJ_CROP rows before the insert means a repeated
                        ' Select replaces the earlier allocation. If no row had an allocation, the
                        ' insert text is empty and this line's allocation is only cleared.
                        Dim strDelete As String = " delete [SJ_BatchSelect] where DocType='SJ_CROP' and DocEntry = '" & SqlText(oForm.Items.Item("DocEntry").Specific.string) & "' 
                                                and LineId =  '" & SqlText(oForm.Items.Item("LineId").Specific.string) & "'  and BaseType='母件转储' "
                        PublicClass.PublicFun.Get_DataRow(strDelete, GlobalObject.Connection, "")
                        PublicClass.PublicFun.Get_DataRow(strInsert, GlobalObject.Connection, "")

                        oForm.Close()
                        ' Freezing keeps the opener from redrawing while it switches to update
                        ' mode and its item "1" is clicked.
                        oBaseForm.Freeze(True)
                        oBaseForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                        oBaseForm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                        oBaseForm.Freeze(False)
                    End If

                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    If pVal.BeforeAction Then
                        If GlobalObject.Module_FormModuleHas.ContainsKey(pVal.FormUID) Then
                            ' The opener's UID must be read from the map before this form's own
                            ' entry is removed from it.
                            GlobalObject.Form_ModuleHas.Remove(GlobalObject.Module_FormModuleHas(pVal.FormUID).ToString())
                            GlobalObject.Module_FormModuleHas.Remove(pVal.FormUID)
                        End If
                    End If
            End Select
        Catch ex As Exception
            ' Any error in the handler is shown on the status bar instead of being raised.
            GlobalObject.SboApplication.SetStatusBarMessage(ex.ToString)
        End Try
    End Sub
    Private Function SqlText(ByVal value As Object) As String
        ' Doubles each single quote so the value stays inside a SQL literal, so O'Neil becomes
        ' O''Neil. Convert.ToString turns Nothing into an empty string.
        Return Convert.ToString(value).Replace("'", "''")
    End Function
    ''' <summary>
    ''' Toggles whether columns 1 and 2 of one matrix row can be edited, and sets their colours to
    ''' match.
    ''' </summary>
    Private Sub Set_MatrixCell(ByRef oMat As SAPbouiCOM.Matrix, ByVal iRow As Integer, ByVal Editable As Boolean)
        If Editable Then
            oMat.CommonSetting.SetCellEditable(iRow, 1, True)
            oMat.CommonSetting.SetCellEditable(iRow, 2, True)

            ' A colour of -1 returns these cells to their default colour.
            oMat.CommonSetting.SetCellBackColor(iRow, 1, -1)
            oMat.CommonSetting.SetCellBackColor(iRow, 2, -1)
            oMat.CommonSetting.SetRowFontColor(iRow, -1)
        Else
            oMat.CommonSetting.SetCellEditable(iRow, 1, False)
            oMat.CommonSetting.SetCellEditable(iRow, 2, False)

            oMat.CommonSetting.SetCellBackColor(iRow, 1, 16448250)
            oMat.CommonSetting.SetCellFontColor(iRow, 2, 8421504)
            oMat.CommonSetting.SetCellFontColor(iRow, 1, 8421504)
            oMat.CommonSetting.SetCellBackColor(iRow, 2, 16448250)
        End If
    End Sub
End Class
End Namespace
