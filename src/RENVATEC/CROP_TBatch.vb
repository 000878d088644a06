' Lets the user split a quantity across batches in a grid and writes the chosen split back to a
' parent form. A double-click fills a row's "分配数量" with all it may take. Clicking "Select" checks
' each positive row and then the total against "Quantity". It then writes the total and the
' remainder into row IsSelectRow of the parent's Mat1, replaces this line's rows in
' SJ_BatchSelect, and closes this form and saves the parent. The parent's UID comes from
' Module_FormModuleHas, and its entries are released when the form closes.
Imports SAPbouiCOM
Imports PublicClass.PublicFun
Namespace RENVATEC
Public Class CROP_TBatch
    Inherits BaseForm

    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim mk As String
        mk = ""
        Dim oForm As Form
        oForm = SboApplication.Forms.Item(FormUID)

        Try
            Select Case pVal.EventType
                Case BoEventTypes.et_DOUBLE_CLICK
                    If pVal.ItemUID = "Grid" And pVal.BeforeAction = False Then
                        If pVal.ColUID = "分配数量" And pVal.Row <> -1 Then
                            Dim oGrid As Grid
                            oGrid = oForm.Items.Item("Grid").Specific
                            ' Sets the allocation to the free quantity plus what this document
                            ' already holds: with 可分配数量 5 and 已分配数量(本单) 3 the cell becomes 8, the
                            ' largest value the Select check accepts.
                            oGrid.DataTable.SetValue("分配数量", oGrid.GetDataTableRowIndex(pVal.Row), oGrid.DataTable.GetValue("可分配数量", oGrid.GetDataTableRowIndex(pVal.Row)) + CDbl(oGrid.DataTable.GetValue("已分配数量(本单)", oGrid.GetDataTableRowIndex(pVal.Row))))
                        End If
                    End If
                Case BoEventTypes.et_CLICK
                    If pVal.ItemUID = "Select" And pVal.BeforeAction = False Then
                        Dim sInsertSql As String
                        sInsertSql = ""
                        Dim allsl As Double
                        allsl = 0
                        Dim sDeleteSql As String
                        Dim oGrid As Grid
                        oGrid = oForm.Items.Item("Grid").Specific
                        Dim i As Integer

                        For i = 0 To oGrid.Rows.Count - 1
                            If oGrid.DataTable.GetValue("分配数量", oGrid.GetDataTableRowIndex(i)) > 0 Then '大于0的行
                                ' Only the increase over what this document already holds must fit
                                ' the free quantity: with 3 held and 5 free, 8 passes (8 - 3 = 5)
                                ' and 9 fails, showing a message and leaving before any SQL is
                                ' sent or the parent is touched.
                                If CDbl(oGrid.DataTable.GetValue("分配数量", oGrid.GetDataTableRowIndex(i))) - CDbl(oGrid.DataTable.GetValue("已分配数量(本单)", oGrid.GetDataTableRowIndex(i))) <= Math.Round(CDbl(oGrid.DataTable.GetValue("可分配数量", oGrid.GetDataTableRowIndex(i))), 2) Then '位于可分配数量内
                                    ' Each accepted row appends one INSERT with its quantity
                                    ' rounded to two decimals, so the whole selection is sent as
                                    ' one batch.
                                    sInsertSql = sInsertSql & " Insert Into [SJ_BatchSelect]([DocEntry],[LineId],[ItemCode],[SysNumber],[DistNumber],[Quantity],[DocType],[DocStatus],[WhsCode],BaseType)
                                            values('" & SqlText(oForm.Items.Item("DocEntry").Specific.string) & "'
                                                  ,'" & SqlText(oForm.Items.Item("LineId").Specific.string) & "'
                                                  ,'" & SqlText(oForm.Items.Item("ItemCode").Specific.string) & "'
                                                  ,'" & SqlText(oGrid.DataTable.GetValue("内部批次", oGrid.GetDataTableRowIndex(i))) & "'
                                                  ,'" & SqlText(oGrid.DataTable.GetValue("批次号", oGrid.GetDataTableRowIndex(i))) & "'
                                                  ,'" & Math.Round(CDbl(oGrid.DataTable.GetValue("分配数量", oGrid.GetDataTableRowIndex(i))), 2) & "'
                                                  ,'SJ_CROP','Y','" & SqlText(oForm.Items.Item("WhsCode").Specific.string) & "','母件出库') " & Chr(10)
                                    ' The total sums unrounded quantities; rounding is applied
                                    ' only when it is compared below.
                                    allsl += CDbl(oGrid.DataTable.GetValue("分配数量", oGrid.GetDataTableRowIndex(i)))
                                Else
                                    SboApplication.MessageBox("批次号【" & oGrid.DataTable.GetValue("批次号", oGrid.GetDataTableRowIndex(i)) & "】 - 超出可分配数量")
                                    Exit Sub
                                End If
                            End If
                        Next

                        Dim oParentForm As SAPbouiCOM.Form
                        oParentForm = SboApplication.Forms.Item(Module_FormModuleHas.Item(pVal.FormUID))
                        Dim FPmat As SAPbouiCOM.Matrix

                        FPmat = oParentForm.Items.Item("Mat1").Specific

                        '获得裁切出库的数量
                        Dim CutNum As Double
                        CutNum = 0
                        CutNum = Math.Round(CDbl(oForm.Items.Item("Quantity").Specific.string), 2)
                        ' Rows of 2.004 and 3.003 total 5.007, which rounds to 5.01 and exceeds a
                        ' Quantity of 5, so nothing is written.
                        If Math.Round(allsl, 2) > CutNum Then
                            SboApplication.MessageBox("分配累计数量超出裁切出库数量")
                            Exit Sub
                        Else
                            Try
                                ' The parent row gets the total and FPQty minus the total: FPQty
                                ' 10 with 5.007 leaves 4.99. A failure here is ignored and the
                                ' database write still follows.
                                FPmat.Columns.Item("ActFPQty").Cells.Item(IsSelectRow).Specific.string = Math.Round(allsl, 2)
                                FPmat.Columns.Item("TLQty").Cells.Item(IsSelectRow).Specific.string = Math.Round(FPmat.Columns.Item("FPQty").Cells.Item(IsSelectRow).Specific.string - allsl, 2)
                            Catch ex As Exception
                            End Try
                        End If

                        '删除不同单据重复的数据
                        sDeleteSql = " delete [SJ_BatchSelect] where DocType='SJ_CROP' and DocEntry = '" & SqlText(oForm.Items.Item("DocEntry").Specific.string) & "' 
                                                and LineId =  '" & SqlText(oForm.Items.Item("LineId").Specific.string) & "'  and BaseType='母件出库' "
                        ' Deleting this document line's earlier rows before inserting makes a
                        ' repeated selection replace the old one; with no qualifying row the
                        ' insert text is empty and only the delete takes effect.
                        Get_DataRow(sDeleteSql, Connection, "")
                        Get_DataRow(sInsertSql, Connection, "")

                        oForm.Close()
                        ' The parent is put in update mode and its item "1" clicked so the new
                        ' matrix values are submitted.
                        oParentForm.Freeze(True)
                        oParentForm.Mode = BoFormMode.fm_UPDATE_MODE

                        oParentForm.Items.Item("1").Click(BoCellClickType.ct_Regular)
                        oParentForm.Freeze(False)
                    End If
                Case BoEventTypes.et_FORM_CLOSE
                    '释放窗体ID数组
                    If pVal.BeforeAction = True Then
                        ' Form_ModuleHas is keyed by the parent's UID, which is read from
                        ' Module_FormModuleHas, so that entry is removed first.
                        If Module_FormModuleHas.ContainsKey(pVal.FormUID) Then
                            Form_ModuleHas.Remove(Module_FormModuleHas(pVal.FormUID).ToString)
                            Module_FormModuleHas.Remove(pVal.FormUID)
                        End If

                    End If

            End Select
        Catch ex As Exception
            SboApplication.SetStatusBarMessage(ex.ToString, BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
    End Sub

    ''' <summary>
    ''' Locks or unlocks cells 1 and 2 of a row: unlocking passes -1 for back and row font color,
    ''' locking sets fixed back and font colors on both cells.
    ''' </summary>
    Private Sub Set_MatrixCell(ByRef oMat As SAPbouiCOM.Matrix, ByVal iRow As Integer, ByVal Editable As Boolean)
        If Editable = True Then
            oMat.CommonSetting.SetCellEditable(iRow, 1, True)
            oMat.CommonSetting.SetCellEditable(iRow, 2, True)
            oMat.CommonSetting.SetCellBackColor(iRow, 1, -1)
            oMat.CommonSetting.SetCellBackColor(iRow, 2, -1)
            oMat.CommonSetting.SetRowFontColor(iRow, -1)
        Else
            oMat.CommonSetting.SetCellEditable(iRow, 1, False)
            oMat.CommonSetting.SetCellEditable(iRow, 2, False)
            oMat.CommonSetting.SetCellBackColor(iRow, 1, 16448250)
            oMat.CommonSetting.SetCellFontColor(iRow, 2, &H808080)
            oMat.CommonSetting.SetCellFontColor(iRow, 1, &H808080)
            oMat.CommonSetting.SetCellBackColor(iRow, 2, 16448250)
        End If
    End Sub

    ''' <summary>
    ''' Doubles each single quote so the value fits inside a quoted SQL literal: a'b becomes a''b.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As Object) As String
        Return Convert.ToString(value).Replace("'", "''")
    End Function
End Class
End Namespace
