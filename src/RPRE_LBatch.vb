' Drives a batch-allocation form. The user enters allocation quantities per batch row in "Grid",
' and "Select" checks those rows, replaces the matching SJ_BatchSelect records and writes the
' total back to the parent form's matrix. The parent form is found through
' GlobalObject.Module_FormModuleHas, keyed by this form's UID. The target matrix row comes from
' GlobalObject.IsSelectRow. Closing the form removes this form's entries from both GlobalObject
' dictionaries.
Namespace MMS
Public Class RPRE_LBatch : Inherits BaseForm

    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        Dim oGrid As SAPbouiCOM.Grid
        Dim sSql As String = ""
        oForm = GlobalObject.SboApplication.Forms.Item(FormUID)
        Try

            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK
                    If pVal.ItemUID = "Grid" And pVal.BeforeAction = False Then
                        If pVal.ColUID = "分配数量" And pVal.Row <> -1 Then
                            oGrid = oForm.Items.Item("Grid").Specific
                            ' Double-clicking a "分配数量" cell fills it with "可分配数量" plus
                            ' "已分配数量(本单)". For example, 5 available plus 3 already held by this
                            ' document gives 8. GetDataTableRowIndex maps the grid row to its data
                            ' table row.
                            oGrid.DataTable.SetValue("分配数量", oGrid.GetDataTableRowIndex(pVal.Row), oGrid.DataTable.GetValue("可分配数量", oGrid.GetDataTableRowIndex(pVal.Row)) + CDbl(oGrid.DataTable.GetValue("已分配数量(本单)", oGrid.GetDataTableRowIndex(pVal.Row))))
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    If pVal.ItemUID = "Select" And pVal.BeforeAction = False Then
                        Dim sSqlInsert As String = ""
                        Dim dSumQty As Double = 0
                        oGrid = oForm.Items.Item("Grid").Specific
                        For i = 0 To oGrid.Rows.Count - 1
                            If oGrid.DataTable.GetValue("分配数量", oGrid.GetDataTableRowIndex(i)) > 0 Then
                                ' A row passes when the new quantity, less what this document
                                ' already holds, fits the available quantity. With 8 entered, 3
                                ' held and 5 available, 8-3=5 passes, but 9 shows the message and
                                ' leaves before anything is written.
                                If CDbl(oGrid.DataTable.GetValue("分配数量", oGrid.GetDataTableRowIndex(i))) - CDbl(oGrid.DataTable.GetValue("已分配数量(本单)", oGrid.GetDataTableRowIndex(i))) <= CDbl(oGrid.DataTable.GetValue("可分配数量", oGrid.GetDataTableRowIndex(i))) Then
                                    ' Each row with a positive quantity adds one Insert statement
                                    ' to a single batch. The text values go through SqlText, and
                                    ' the quantity is inserted as the grid value's text.
                                    sSqlInsert = sSqlInsert & " Insert Into [SJ_BatchSelect]([DocEntry],[LineId],[ItemCode],[SysNumber],[DistNumber],[Quantity],[DocType],[DocStatus],[WhsCode])
                                            values('" & SqlText(oForm.Items.Item("DocEntry").Specific.string) & "'
                                                  ,'" & SqlText(oForm.Items.Item("LineId").Specific.string) & "'
                                                  ,'" & SqlText(oForm.Items.Item("ItemCode").Specific.string) & "'
                                                  ,'" & SqlText(oGrid.DataTable.GetValue("内部批次", oGrid.GetDataTableRowIndex(i))) & "'
                                                  ,'" & SqlText(oGrid.DataTable.GetValue("批次号", oGrid.GetDataTableRowIndex(i))) & "'
                                                  ,'" & oGrid.DataTable.GetValue("分配数量", oGrid.GetDataTableRowIndex(i)) & "'
                                                  ,'SJ_RPRE','Y','" & SqlText(oForm.Items.Item("WhsCode").Specific.string) & "') " & vbLf
                                    dSumQty = dSumQty + CDbl(oGrid.DataTable.GetValue("分配数量", oGrid.GetDataTableRowIndex(i)))
                                Else
                                    GlobalObject.SboApplication.MessageBox("批次号【" & oGrid.DataTable.GetValue("批次号", oGrid.GetDataTableRowIndex(i)) & "】 - 超出可分配数量", 1, "Ok", "", "")
                                    Exit Sub
                                End If
                            End If
                        Next

                        ' The parent form is fetched now, because closing this form later removes
                        ' the dictionary entry it depends on.
                        Dim orForm As SAPbouiCOM.Form = GlobalObject.SboApplication.Forms.Item(GlobalObject.Module_FormModuleHas.Item(pVal.FormUID))
                        Dim orMatrix As SAPbouiCOM.Matrix = orForm.Items.Item("Mat").Specific
                        ' The summed allocation is compared with the text of the "Quantity" field,
                        ' so the total may not exceed it.
                        If dSumQty > oForm.Items.Item("Quantity").Specific.string Then
                            GlobalObject.SboApplication.MessageBox("分配累计数量超出交货数量", 1, "Ok", "", "")
                            Exit Sub
                        End If

                        Try
                            ' The empty Catch means a failure to set the parent cell does not stop
                            ' the database update.
                            orMatrix.Columns.Item("FPQty").Cells.Item(GlobalObject.IsSelectRow).Specific.string = dSumQty
                        Catch ex As Exception

                        End Try

                        ' The delete runs before the inserts. Reselecting then replaces this
                        ' DocEntry and LineId's earlier SJ_RPRE rows instead of adding to them.
                        Dim sSqlDelete As String = " delete [SJ_BatchSelect] where DocEntry = '" & SqlText(oForm.Items.Item("DocEntry").Specific.string) & "' " & " and DocType = 'SJ_RPRE'
                                                and LineId =  '" & SqlText(oForm.Items.Item("LineId").Specific.string) & "' "
                        PublicClass.PublicFun.Get_DataRow(sSqlDelete, GlobalObject.Connection, "")
                        PublicClass.PublicFun.Get_DataRow(sSqlInsert, GlobalObject.Connection, "")
                        ' Closing raises et_FORM_CLOSE, which clears this form's dictionary
                        ' entries.
                        oForm.Close()

                        ' The parent is frozen while it is put in update mode and item "1" is
                        ' clicked, so it saves the new FPQty value.
                        orForm.Freeze(True)
                        orForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                        orForm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                        orForm.Freeze(False)
                    End If
                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    If pVal.BeforeAction = True Then
                        If GlobalObject.Module_FormModuleHas.ContainsKey(pVal.FormUID) Then
                            ' The key for Form_ModuleHas is the value stored under this form's
                            ' UID, so it is removed before that mapping.
                            GlobalObject.Form_ModuleHas.Remove(GlobalObject.Module_FormModuleHas.Item(pVal.FormUID).ToString)
                            GlobalObject.Module_FormModuleHas.Remove(pVal.FormUID)
                        End If
                    End If

            End Select
        Catch ex As Exception
            ' Any exception in the handler is shown as an error status bar message instead of
            ' propagating.
            GlobalObject.SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    Private Function SqlText(ByVal value As Object) As String
        ' Doubles single quotes so a value can sit inside a quoted SQL literal. A Nothing value
        ' becomes an empty string.
        Return Replace(Convert.ToString(value), "'", "''")
    End Function

    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
    End Sub

    ''' <summary>
    ''' Sets columns 1 and 2 of a matrix row editable or read-only, and sets their back and font
    ''' colors to match.
    ''' </summary>
    Private Sub Set_MatrixCell(ByRef oMat As SAPbouiCOM.Matrix, ByVal iRow As Integer, ByVal Editable As Boolean)
        If Editable Then
            oMat.CommonSetting.SetCellEditable(iRow, 1, True)
            oMat.CommonSetting.SetCellEditable(iRow, 2, True)
            oMat.CommonSetting.SetCellBackColor(iRow, 1, &HFFFFFFFF)
            oMat.CommonSetting.SetCellBackColor(iRow, 2, &HFFFFFFFF)
            oMat.CommonSetting.SetRowFontColor(iRow, &HFFFFFFFF)
        Else
            oMat.CommonSetting.SetCellEditable(iRow, 1, False)
            oMat.CommonSetting.SetCellEditable(iRow, 2, False)
            oMat.CommonSetting.SetCellBackColor(iRow, 1, &HFAFAFA)
            oMat.CommonSetting.SetCellFontColor(iRow, 2, &H808080)
            oMat.CommonSetting.SetCellFontColor(iRow, 1, &H808080)
            oMat.CommonSetting.SetCellBackColor(iRow, 2, &HFAFAFA)
        End If
    End Sub

End Class
End Namespace
