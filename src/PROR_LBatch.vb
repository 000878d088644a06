' Lets the user allot quantities from the batches listed in the grid to one line of a production
' return document, then stores the allotment in SJ_BatchSelect and hands the total back to the
' form that opened this one. ItemEvent does all the work: a double-click on the allot column fills
' in a suggested amount, and the Select button checks every row and the total, replaces the stored
' rows for this DocEntry and LineId, closes this form and saves the base form.
' Module_FormModuleHas maps this form's UID to the base form's UID and is cleared on close.
' IsSelectRow is the row of the base matrix being edited.
Imports SAPbobsCOM
Imports System.Data.SqlClient
Imports PublicClass.PublicFun
Namespace MMS
Public Class PROR_LBatch : Inherits BaseForm
    Public Sub New()
    End Sub

    Public Overrides Sub ItemEvent(FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        Dim oGrid As SAPbouiCOM.Grid
        Dim sgridSql As String = ""
        oForm = SboApplication.Forms.Item(FormUID)
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK
                    If pVal.ItemUID = "Grid" And pVal.BeforeAction = False Then
                        ' Row -1 is the column header, so only data cells get the fill-in.
                        If pVal.ColUID = "分配数量" And pVal.Row <> -1 Then
                            ' The suggestion is the available amount plus what this document
                            ' already holds, because this document's own share is counted back in:
                            ' available 5 plus already 3 gives 8.
                            oGrid = oForm.Items.Item("Grid").Specific
                            '赋值一样的数量
                            oGrid.DataTable.SetValue("分配数量", oGrid.GetDataTableRowIndex(pVal.Row), oGrid.DataTable.GetValue("可分配数量", oGrid.GetDataTableRowIndex(pVal.Row)) + CDbl(oGrid.DataTable.GetValue("已分配数量(本单)", oGrid.GetDataTableRowIndex(pVal.Row))))
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    If pVal.ItemUID = "Select" And pVal.BeforeAction = False Then
                        Dim oBaseForm As SAPbouiCOM.Form
                        Dim sSql As String = ""
                        Dim Qty As Double = 0
                        oGrid = oForm.Items.Item("Grid").Specific
                        ' GetDataTableRowIndex maps the visible row to its DataTable row, so
                        ' sorting the grid does not mix rows up.
                        For i As Integer = 0 To oGrid.Rows.Count - 1
                            '写入
                            If oGrid.DataTable.GetValue("分配数量", oGrid.GetDataTableRowIndex(i)) > 0 Then
                                '累计
                                '判断分配数量大于可分配数量
                                If CDbl(oGrid.DataTable.GetValue("分配数量", oGrid.GetDataTableRowIndex(i))) - CDbl(oGrid.DataTable.GetValue("已分配数量(本单)", oGrid.GetDataTableRowIndex(i))) <= CDbl(oGrid.DataTable.GetValue("可分配数量", oGrid.GetDataTableRowIndex(i))) Then
                                    ' Reached only when the new amount minus this document's share
                                    ' fits within the available amount: 8 - 3 <= 5 passes, but 9
                                    ' fails. Each passing row adds one insert, and all of them run
                                    ' as a single batch later.
                                    sSql = sSql & " Insert Into [SJ_BatchSelect]([DocEntry],[LineId],[ItemCode],[SysNumber],[DistNumber],[Quantity],[DocType],[DocStatus],[WhsCode],BaseEntry,BaseLine,BaseType)
                                    values('" & SqlText(oForm.Items.Item("DocEntry").Specific.string) & "'
                                            ,'" & SqlText(oForm.Items.Item("LineId").Specific.string) & "'
                                            ,'" & SqlText(oForm.Items.Item("ItemCode").Specific.string) & "'
                                            ,'" & SqlText(oGrid.DataTable.GetValue("内部批次", oGrid.GetDataTableRowIndex(i))) & "'
                                            ,'" & SqlText(oGrid.DataTable.GetValue("批次号", oGrid.GetDataTableRowIndex(i))) & "'
                                            ,'" & oGrid.DataTable.GetValue("分配数量", oGrid.GetDataTableRowIndex(i)) & "'
                                            ,'SJ_PROR','Y' ,'" & SqlText(oForm.Items.Item("WhsCode").Specific.string) & "'
                                            ,'" & SqlText(oGrid.DataTable.GetValue("生产订单", oGrid.GetDataTableRowIndex(i))) & "'
                                            ,'" & SqlText(oGrid.DataTable.GetValue("生产订单行", oGrid.GetDataTableRowIndex(i))) & "','202') " & vbLf
                                    ' Running total of the allotted amounts, checked against the
                                    ' line quantity after the loop.
                                    Qty += CDbl(oGrid.DataTable.GetValue("分配数量", oGrid.GetDataTableRowIndex(i)))
                                Else
                                    SboApplication.MessageBox("批次号【" & oGrid.DataTable.GetValue("批次号", oGrid.GetDataTableRowIndex(i)) & "】 - 超出可分配数量")
                                    ' Leaves before the delete, so a rejected row keeps the stored
                                    ' allotment unchanged.
                                    Exit Sub
                                End If
                            End If
                        Next
                        ' The base form is found through the UID map filled when this form was
                        ' opened.
                        oBaseForm = SboApplication.Forms.Item(Module_FormModuleHas(pVal.FormUID))
                        Dim oBaseMatrix As SAPbouiCOM.Matrix = oBaseForm.Items.Item("Mat").Specific
                        '判断分配的数量不能大于给数量
                        If Qty > oForm.Items.Item("Quantity").Specific.string Then
                            SboApplication.MessageBox("分配累计数量超出生产退料数量")
                            Exit Sub
                        Else
                            Try
                                ' A failure here is ignored and does not stop the save.
                                oBaseMatrix.Columns.Item("FPQty").Cells.Item(IsSelectRow).Specific.string = Qty
                            Catch ex As Exception
                            End Try
                        End If

                        '先删除 再写入
                        Dim deletesSql As String = " delete [SJ_BatchSelect] where DocType='SJ_PROR' and DocEntry = '" & SqlText(oForm.Items.Item("DocEntry").Specific.string) & "' 
                                                and LineId =  '" & SqlText(oForm.Items.Item("LineId").Specific.string) & "' "
                        ' Delete first, then insert, so selecting again replaces rows instead of
                        ' duplicating them. The delete runs even when no row has an amount, which
                        ' clears the allotment.
                        Get_DataRow(deletesSql, Connection, "")
                        If sSql <> "" Then
                            Get_DataRow(sSql, Connection, "")
                        End If
                        ' The base form is set to update mode and its "1" button is clicked to
                        ' save, with redraw frozen in between.
                        oForm.Close()
                        oBaseForm.Freeze(True)
                        oBaseForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                        oBaseForm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                        ' Puts the selection back on the edited row after the save.
                        oBaseMatrix.SelectRow(IsSelectRow, True, True)
                        oBaseForm.Freeze(False)
                    End If
                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    If pVal.BeforeAction = True Then
                        ' Both map entries are removed before the close, so the base form can open
                        ' this form again.
                        If Module_FormModuleHas.ContainsKey(pVal.FormUID) = True Then
                            Form_ModuleHas.Remove(Module_FormModuleHas(pVal.FormUID).ToString)
                            Module_FormModuleHas.Remove(pVal.FormUID)
                        End If
                    End If
            End Select
        Catch ex As Exception
            ' Any error in the handler is shown on the status bar instead of being raised.
            SboApplication.SetStatusBarMessage(ex.ToString, , True)
        End Try
    End Sub

    ''' <summary>
    ''' Doubles single quotes so the value can sit inside a quoted SQL literal. Nothing becomes an
    ''' empty string.
    ''' </summary>
    Private Function SqlText(ByVal Value As Object) As String
        Return Replace(Convert.ToString(Value), "'", "''")
    End Function

    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
    End Sub

    ''' <summary>
    ''' Switches cells 1 and 2 of a row between editable with default colors (-1) and locked with
    ''' fixed gray colors.
    ''' </summary>
    Private Sub Set_MatrixCell(ByRef oMat As SAPbouiCOM.Matrix, ByVal iRow As Integer, Editable As Boolean)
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
            oMat.CommonSetting.SetCellFontColor(iRow, 2, 8421504)
            oMat.CommonSetting.SetCellFontColor(iRow, 1, 8421504)
            oMat.CommonSetting.SetCellBackColor(iRow, 2, 16448250)
        End If
    End Sub

End Class
End Namespace
