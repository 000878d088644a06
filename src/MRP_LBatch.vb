' Lets the user split a document line's quantity across batches shown in a grid, then stores that
' split in SJ_BatchSelect. A double click fills one row's allocation. Clicking Select checks each
' row and the running total, then replaces this line's SJ_BatchSelect rows. It then writes the
' total into the parent form's matrix, closes this form and saves the parent. Module_FormModuleHas
' links this form's UID to its parent, and closing the form removes that link and the parent's
' Form_ModuleHas entry.
Imports System.Data.SqlClient
Imports PublicClass.PublicFun
Namespace MMS
Public Class MRP_LBatch
    Inherits BaseForm
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        Dim oMat As SAPbouiCOM.Matrix
        Dim oGrid As SAPbouiCOM.Grid
        Dim SqlStr, SqlStr1 As String
        SqlStr = ""
        oForm = SboApplication.Forms.Item(FormUID)
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK
                    If pVal.ItemUID = "Grid" And pVal.BeforeAction = False Then
                        If pVal.ColUID = "分配数量" And pVal.Row <> -1 Then
                            oGrid = oForm.Items.Item("Grid").Specific
                            ' Sets the allocation to the row's whole remaining amount plus what
                            ' this document already holds, e.g. 可分配数量 30 and 已分配数量(本单) 20 give 50.
                            ' GetDataTableRowIndex turns the visible grid row into its DataTable
                            ' row, so this still works when the grid is sorted.
                            oGrid.DataTable.SetValue("分配数量", oGrid.GetDataTableRowIndex(pVal.Row), oGrid.DataTable.GetValue("可分配数量", oGrid.GetDataTableRowIndex(pVal.Row)) + CDbl(oGrid.DataTable.GetValue("已分配数量(本单)", oGrid.GetDataTableRowIndex(pVal.Row))))
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    If pVal.ItemUID = "Select" And pVal.BeforeAction = False Then
                        Dim oSTForm As SAPbouiCOM.Form
                        Dim oSTMat As SAPbouiCOM.Matrix
                        Dim strsql As String
                        Dim iQuantity As Double
                        strsql = ""
                        iQuantity = 0
                        oGrid = oForm.Items.Item("Grid").Specific
                        For iRow As Integer = 0 To oGrid.Rows.Count - 1
                            ' Rows with no positive allocation are skipped, so they add nothing to
                            ' the total.
                            If oGrid.DataTable.GetValue("分配数量", oGrid.GetDataTableRowIndex(iRow)) > 0 Then
                                ' Only the increase over this document's existing share has to fit
                                ' in what is still free, e.g. 50 − 20 = 30 ≤ 30 passes but 51
                                ' fails.
                                If CDbl(oGrid.DataTable.GetValue("分配数量", oGrid.GetDataTableRowIndex(iRow))) - CDbl(oGrid.DataTable.GetValue("已分配数量(本单)", oGrid.GetDataTableRowIndex(iRow))) <= CDbl(oGrid.DataTable.GetValue("可分配数量", oGrid.GetDataTableRowIndex(iRow))) Then
                                    ' Statements are gathered into one batch and run only after
                                    ' every row and the total pass.
                                    strsql = strsql + " Insert Into [SJ_BatchSelect]([DocEntry],[LineId],[ItemCode],[SysNumber],[DistNumber],[Quantity],[DocType],[DocStatus],[WhsCode])
                                            values('" & SqlText(oForm.Items.Item("DocEntry").Specific.string) & "'
                                                  ,'" & SqlText(oForm.Items.Item("LineId").Specific.string) & "'
                                                  ,'" & SqlText(oForm.Items.Item("ItemCode").Specific.string) & "'
                                                  ,'" & SqlText(oGrid.DataTable.GetValue("内部批次", oGrid.GetDataTableRowIndex(iRow))) & "'
                                                  ,'" & SqlText(oGrid.DataTable.GetValue("批次号", oGrid.GetDataTableRowIndex(iRow))) & "'
                                                  ,'" & SqlText(oGrid.DataTable.GetValue("分配数量", oGrid.GetDataTableRowIndex(iRow))) & "'
                                                  ,'SJ_SDLR','Y','" & SqlText(oForm.Items.Item("WhsCode").Specific.string) & "') " & Chr(10)
                                    iQuantity = iQuantity + CDbl(oGrid.DataTable.GetValue("分配数量", oGrid.GetDataTableRowIndex(iRow)))
                                Else
                                    ' Leaving here returns before any database write, so a single
                                    ' bad row leaves the stored split unchanged.
                                    SboApplication.MessageBox("批次号【" & oGrid.DataTable.GetValue("批次号", oGrid.GetDataTableRowIndex(iRow)) & "】 - 超出可分配数量", 1, "Ok")
                                    Exit Sub
                                End If
                            End If
                        Next

                        ' The parent is looked up before this form closes, because the close
                        ' handler removes the Module_FormModuleHas entry.
                        oSTForm = SboApplication.Forms.Item(Module_FormModuleHas(pVal.FormUID))
                        oSTMat = oSTForm.Items.Item("Mat").Specific
                        ' The summed allocation may not exceed this form's Quantity field.
                        If iQuantity > oForm.Items.Item("Quantity").Specific.string Then
                            SboApplication.MessageBox("分配累计数量超出交货数量", 1, "Ok")
                            Exit Sub
                        End If
                        ' A failure writing the total into the parent's AllQty cell at row
                        ' IsSelectRow is ignored, and the database update still goes ahead.
                        Try
                            oSTMat.Columns.Item("AllQty").Cells.Item(IsSelectRow).Specific.string = iQuantity
                        Catch ex As Exception

                        End Try
                        ' This line's earlier SJ_SDLR rows are deleted before the new inserts. A
                        ' reselection therefore replaces the old split, and one with no positive
                        ' rows clears it.
                        SqlStr1 = " delete [SJ_BatchSelect] where DocEntry = '" & SqlText(oForm.Items.Item("DocEntry").Specific.string) & "' and DocType ='SJ_SDLR'
                                                and LineId =  '" & SqlText(oForm.Items.Item("LineId").Specific.string) & "' "
                        RecordSet = Get_DataRow(SqlStr1, Connection, "")
                        If strsql <> "" Then
                            RecordSet = Get_DataRow(strsql, Connection, "")
                        End If
                        ' After the close, the parent is put into update mode and its item "1" is
                        ' pressed. This lets the parent's own save handling run with the new
                        ' AllQty value.
                        oForm.Close()
                        oSTForm.Freeze(True)
                        oSTForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                        oSTForm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                        oSTForm.Freeze(False)

                    End If

                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    If pVal.BeforeAction = True Then
                        ' Runs before the close completes and drops both dictionary entries, so
                        ' the parent stops redirecting its events to this form.
                        If Module_FormModuleHas.ContainsKey(pVal.FormUID) Then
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

    ''' <summary>
    ''' Editable rows get columns 1 and 2 editable, with -1 passed as their back color and as the
    ''' row font color. Otherwise both cells are locked and given fixed back and font colors.
    ''' </summary>
    Private Sub Set_MatrixCell(ByRef oMat As SAPbouiCOM.Matrix, ByVal iRow As Integer, ByVal Editable As Boolean)
        '设置单元格是否可编辑，背景色，前景色
        If Editable Then
            oMat.CommonSetting.SetCellEditable(iRow, 1, True)
            oMat.CommonSetting.SetCellEditable(iRow, 2, True)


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

    ''' <summary>
    ''' Nothing or DBNull becomes an empty string, and single quotes are doubled for use inside a
    ''' quoted T-SQL literal, e.g. O'Neil becomes O''Neil.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As Object) As String
        If value Is Nothing OrElse IsDBNull(value) Then Return ""
        Return Replace(CStr(value), "'", "''")
    End Function

End Class
End Namespace
