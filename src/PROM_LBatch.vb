' Handles a batch-allocation picker opened from a parent form. The user enters per-batch
' quantities in the grid "Grid", and the "Select" button writes them to the [SJ_BatchSelect] table
' and returns the total to the parent. The parent form is found through Module_FormModuleHas,
' keyed by this form's UID, and both that map and Form_ModuleHas lose their entries when this form
' closes. On "Select" the checks run first, then existing rows for the same DocEntry and LineId
' are deleted and the new ones inserted, and finally the parent is switched to update mode and
' saved.
Imports System.Data.SqlClient
Namespace MMS
Public Class PROM_LBatch : Inherits BaseForm

    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        Dim sqlStr As String = ""
        oForm = SboApplication.Forms.Item(FormUID)
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK
                    If pVal.ItemUID = "Grid" And pVal.BeforeAction = False Then
                        ' Row -1 is the column header, so only data rows are filled. Grid rows are
                        ' mapped with GetDataTableRowIndex because a sorted grid's visible row
                        ' order can differ from the data table's.
                        If pVal.ColUID = "分配数量" And pVal.Row <> -1 Then
                            Dim oGrid As SAPbouiCOM.Grid
                            oGrid = oForm.Items.Item("Grid").Specific
                            ' Fills the row with the most it may hold: 可分配数量 plus what this
                            ' document already has. For example, 5 available and 3 already
                            ' allocated here gives 8.
                            oGrid.DataTable.SetValue("分配数量", oGrid.GetDataTableRowIndex(pVal.Row), oGrid.DataTable.GetValue("可分配数量", oGrid.GetDataTableRowIndex(pVal.Row)) + CDbl(oGrid.DataTable.GetValue("已分配数量(本单)", oGrid.GetDataTableRowIndex(pVal.Row))))
                        End If
                    End If

                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    If pVal.ItemUID = "Select" And pVal.BeforeAction = False Then
                        Dim BatchSql As String = "", sumQty As Double = 0
                        Dim oGrid As SAPbouiCOM.Grid
                        oGrid = oForm.Items.Item("Grid").Specific
                        For i As Integer = 0 To oGrid.Rows.Count - 1
                            If oGrid.DataTable.GetValue("分配数量", oGrid.GetDataTableRowIndex(i)) > 0 Then
                                ' The quantity beyond this document's existing allocation must fit
                                ' within the available amount. With 分配数量 9, 已分配数量(本单) 3 and 可分配数量
                                ' 5, the excess of 6 is more than 5, so the message shows and the
                                ' handler exits before any SQL runs; 8 would pass.
                                If CDbl(oGrid.DataTable.GetValue("分配数量", oGrid.GetDataTableRowIndex(i))) - CDbl(oGrid.DataTable.GetValue("已分配数量(本单)", oGrid.GetDataTableRowIndex(i))) <= CDbl(oGrid.DataTable.GetValue("可分配数量", oGrid.GetDataTableRowIndex(i))) Then
                                    ' One insert per row with a positive quantity, joined with
                                    ' line feeds into a single batch; values pass through SqlText
                                    ' so embedded quotes are doubled.
                                    BatchSql = BatchSql & " Insert Into [SJ_BatchSelect]([DocEntry],[LineId],[ItemCode],[SysNumber],[DistNumber],[Quantity],[DocType],[DocStatus],[WhsCode])
                                            values('" & SqlText(oForm.Items.Item("DocEntry").Specific.string) & "'
                                                  ,'" & SqlText(oForm.Items.Item("LineId").Specific.string) & "'
                                                  ,'" & SqlText(oForm.Items.Item("ItemCode").Specific.string) & "'
                                                  ,'" & SqlText(oGrid.DataTable.GetValue("内部批次", oGrid.GetDataTableRowIndex(i))) & "'
                                                  ,'" & SqlText(oGrid.DataTable.GetValue("批次号", oGrid.GetDataTableRowIndex(i))) & "'
                                                  ,'" & SqlText(oGrid.DataTable.GetValue("分配数量", oGrid.GetDataTableRowIndex(i))) & "'
                                                  ,'SJ_PROM','Y' ,'" & SqlText(oForm.Items.Item("WhsCode").Specific.string) & "') " & Chr(10)
                                    sumQty += CDbl(oGrid.DataTable.GetValue("分配数量", oGrid.GetDataTableRowIndex(i)))
                                Else
                                    SboApplication.MessageBox("批次号【" & oGrid.DataTable.GetValue("批次号", oGrid.GetDataTableRowIndex(i)) & "】 - 超出可分配数量", 1, "Ok", "", "")
                                    Exit Sub
                                End If
                            End If
                        Next
                        Dim oForm1 As SAPbouiCOM.Form, oMat As SAPbouiCOM.Matrix
                        ' Resolved before this form is closed, since the close branch removes this
                        ' form's entry from Module_FormModuleHas.
                        oForm1 = SboApplication.Forms.Item(Module_FormModuleHas(pVal.FormUID))
                        oMat = oForm1.Items.Item("Mat").Specific
                        ' The summed allocation is checked against this form's Quantity field
                        ' before anything is written.
                        If sumQty > oForm.Items.Item("Quantity").Specific.string Then
                            SboApplication.MessageBox("分配累计数量超出生产发料数量", 1, "Ok", "", "")
                            Exit Sub
                        End If
                        Try
                            ' Any failure writing the total into the parent matrix is ignored, so
                            ' the database update and save still go ahead.
                            oMat.Columns.Item("FPQty").Cells.Item(IsSelectRow).Specific.string = sumQty
                        Catch ex As Exception
                        End Try
                        ' Deleting this line's earlier SJ_PROM selections before inserting makes
                        ' each Select replace the previous allocation instead of adding to it.
                        Dim deleteSql As String = " delete [SJ_BatchSelect] where DocType='SJ_PROM' and DocEntry = '" & SqlText(oForm.Items.Item("DocEntry").Specific.string) & "' 
                                                and LineId =  '" & SqlText(oForm.Items.Item("LineId").Specific.string) & "' "
                        PublicClass.PublicFun.Get_DataRow(deleteSql, Connection, "")
                        PublicClass.PublicFun.Get_DataRow(BatchSql, Connection, "")
                        oForm.Close()
                        oForm1.Freeze(True)
                        ' Switching to update mode and clicking item "1" saves the parent document
                        ' with the new total; freezing avoids redraws, and the edited row is
                        ' selected again afterwards.
                        oForm1.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                        oForm1.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                        oMat.SelectRow(IsSelectRow, True, False)
                        oForm1.Freeze(False)
                    End If
                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    If pVal.BeforeAction Then
                        If Module_FormModuleHas.ContainsKey(pVal.FormUID) Then
                            Form_ModuleHas.Remove(Module_FormModuleHas(pVal.FormUID).ToString)
                            Module_FormModuleHas.Remove(pVal.FormUID)
                        End If
                    End If
            End Select
        Catch ex As Exception
            ' Any exception in the handlers ends up here and is shown as an error in the status
            ' bar.
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)

        End Try
    End Sub

    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

    End Sub

    ''' <summary>
    ''' Toggles editing of columns 1 and 2 of one matrix row, greying them out when locked.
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
            oMat.CommonSetting.SetCellBackColor(iRow, 1, 16448250) '灰白色
            oMat.CommonSetting.SetCellFontColor(iRow, 2, 8421504) ' 灰色
            oMat.CommonSetting.SetCellFontColor(iRow, 1, 8421504) ' 灰色
            oMat.CommonSetting.SetCellBackColor(iRow, 2, 16448250) '灰白色
        End If
    End Sub

    ''' <summary>
    ''' Returns an empty string for Nothing or DBNull, otherwise the text with each single quote
    ''' doubled so it can sit inside a quoted SQL literal.
    ''' </summary>
    Private Function SqlText(ByVal value As Object) As String
        If value Is Nothing OrElse IsDBNull(value) Then Return ""
        Return CStr(value).Replace("'", "''")
    End Function

End Class
End Namespace
