' Batch-allocation popup for a goods-issue line in an SAP Business One add-in, opened from a
' parent form. Its grid lists batches: a double-click fills a row's allocation, and the Select
' button checks every row, writes the rows to SJ_BatchSelect and puts the total on the parent
' matrix. The parent form UID is looked up in GlobalObject.Module_FormModuleHas under this form's
' UID, and the parent row in GlobalObject.IsSelectRow. Both entries in the shared registries are
' removed before this form closes.
Option Explicit On
Imports System
Imports System.Data

Namespace MMS
Public Class OIGE_LBatch : Inherits BaseForm
    ''' <summary>
    ''' Double-click and click are handled after the action; form close is handled before it, while
    ''' the registry entry still exists.
    ''' </summary>
    Public Overrides Sub ItemEvent(FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        Dim ogrid As SAPbouiCOM.Grid
        Dim strSQL As String = ""
        oForm = GlobalObject.SboApplication.Forms.Item(FormUID)
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK
                    If pVal.ItemUID = "Grid" And pVal.BeforeAction = False Then
                        If pVal.ColUID = "分配数量" And pVal.Row <> -1 Then
                            ogrid = oForm.Items.Item("Grid").Specific
                            ' Proposes the most this row can take: 可分配数量 plus 已分配数量(本单). With 5
                            ' available and 3 already on this document the cell becomes 8.
                            ' GetDataTableRowIndex maps the grid row to its data table row.
                            ogrid.DataTable.SetValue("分配数量", ogrid.GetDataTableRowIndex(pVal.Row), ogrid.DataTable.GetValue("可分配数量", ogrid.GetDataTableRowIndex(pVal.Row)) + CDbl(ogrid.DataTable.GetValue("已分配数量(本单)", ogrid.GetDataTableRowIndex(pVal.Row))))
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    If pVal.ItemUID = "Select" And pVal.BeforeAction = False Then
                        Dim oBaseForm As SAPbouiCOM.Form
                        Dim Mat As SAPbouiCOM.Matrix
                        Dim strsql1 As String = ""
                        Dim Sumqty As Double = 0
                        ogrid = oForm.Items.Item("Grid").Specific
                        ' Only rows whose 分配数量 is above zero are checked and written.
                        For i = 0 To ogrid.Rows.Count - 1
                            If ogrid.DataTable.GetValue("分配数量", ogrid.GetDataTableRowIndex(i)) > 0 Then
                                ' Only the amount added beyond this document's own earlier
                                ' allocation counts against availability. Allocating 8 with 3
                                ' existing and 5 available gives 5 ≤ 5 and passes, while 9 shows
                                ' the message and exits before anything is written.
                                If CDbl(ogrid.DataTable.GetValue("分配数量", ogrid.GetDataTableRowIndex(i))) - CDbl(ogrid.DataTable.GetValue("已分配数量(本单)", ogrid.GetDataTableRowIndex(i))) <= CDbl(ogrid.DataTable.GetValue("可分配数量", ogrid.GetDataTableRowIndex(i))) Then
                                    ' Each accepted row adds one INSERT, joined by line feeds, so
                                    ' all rows go to the database in a single call after
                                    ' validation.
                                    strsql1 = strsql1 & " Insert Into [SJ_BatchSelect]([DocEntry],[LineId],[ItemCode],[SysNumber],[DistNumber],[Quantity],[DocType],[DocStatus],[WhsCode])
                                            values('" & SqlText(oForm.Items.Item("DocEntry").Specific.string) & "'
                                                  ,'" & SqlText(oForm.Items.Item("LineId").Specific.string) & "'
                                                  ,'" & SqlText(oForm.Items.Item("ItemCode").Specific.string) & "'
                                                  ,'" & SqlText(ogrid.DataTable.GetValue("内部批次", ogrid.GetDataTableRowIndex(i))) & "'
                                                  ,'" & SqlText(ogrid.DataTable.GetValue("批次号", ogrid.GetDataTableRowIndex(i))) & "'
                                                  ,'" & SqlText(ogrid.DataTable.GetValue("分配数量", ogrid.GetDataTableRowIndex(i))) & "'
                                                  ,'SJ_OIGE','Y','" & SqlText(oForm.Items.Item("WhsCode").Specific.string) & "') " & vbLf
                                    Sumqty = Sumqty + CDbl(ogrid.DataTable.GetValue("分配数量", ogrid.GetDataTableRowIndex(i)))
                                Else
                                    GlobalObject.SboApplication.MessageBox("批次号【" & ogrid.DataTable.GetValue("批次号", ogrid.GetDataTableRowIndex(i)) & "】 - 超出可分配数量", 1, "Ok", "", "")
                                    Exit Sub
                                End If
                            End If
                        Next
                        ' The parent form is found through the registry mapping this popup's UID
                        ' to its parent's UID.
                        oBaseForm = GlobalObject.SboApplication.Forms.Item(GlobalObject.Module_FormModuleHas(pVal.FormUID))
                        Mat = oBaseForm.Items.Item("Mat1").Specific
                        ' The summed allocation may not exceed the popup's Quantity field; if it
                        ' does, nothing is deleted or inserted.
                        If Sumqty > oForm.Items.Item("Quantity").Specific.string Then
                            GlobalObject.SboApplication.MessageBox("分配累计数量超出发货数量", 1, "Ok", "", "")
                            Exit Sub
                        Else
                            Try
                                ' Puts the total into FPQty on the parent row; an error here is
                                ' caught and the save goes on.
                                Mat.Columns.Item("FPQty").Cells.Item(GlobalObject.IsSelectRow).Specific.string = Sumqty
                            Catch ex As Exception

                            End Try

                        End If
                        ' Clearing this line's earlier SJ_OIGE rows first makes a new selection
                        ' replace the old one. It runs even with no inserts, so leaving every row
                        ' at zero clears the line.
                        Dim strDelete As String = " delete [SJ_BatchSelect] where DocType='SJ_OIGE' and DocEntry = '" & SqlText(oForm.Items.Item("DocEntry").Specific.string) & "' 
                                                and LineId =  '" & SqlText(oForm.Items.Item("LineId").Specific.string) & "' "
                        PublicClass.PublicFun.Get_DataRow(strDelete, GlobalObject.Connection, "")
                        If strsql1 <> "" Then
                            PublicClass.PublicFun.Get_DataRow(strsql1, GlobalObject.Connection, "")
                        End If
                        ' The popup closes first, then the frozen parent is set to update mode and
                        ' its item "1" is clicked, which submits the new FPQty; the edited row is
                        ' then reselected.
                        oForm.Close()
                        oBaseForm.Freeze(True)
                        oBaseForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                        oBaseForm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                        Mat.SelectRow(GlobalObject.IsSelectRow, True, True)
                        oBaseForm.Freeze(False)
                    End If
                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE

                    If pVal.BeforeAction = True Then
                        If GlobalObject.Module_FormModuleHas.ContainsKey(pVal.FormUID) = True Then
                            ' Form_ModuleHas is keyed by the parent UID and Module_FormModuleHas
                            ' by this popup's UID, so both must go for the parent to be free for a
                            ' later popup.
                            GlobalObject.Form_ModuleHas.Remove(GlobalObject.Module_FormModuleHas(pVal.FormUID).ToString)
                            GlobalObject.Module_FormModuleHas.Remove(pVal.FormUID)
                        End If
                    End If
            End Select
        Catch ex As Exception
            ' Any failure in the handlers is shown in full on the status bar, not raised.
            GlobalObject.SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

    End Sub

    ''' <summary>
    ''' Doubles single quotes so values can sit inside SQL string literals; Nothing and DBNull
    ''' become an empty string.
    ''' </summary>
    Private Shared Function SqlText(value As Object) As String
        If value Is Nothing OrElse IsDBNull(value) Then Return ""
        Return CStr(value).Replace("'", "''")
    End Function

    ''' <summary>
    ''' Unlocks or locks matrix columns 1 and 2 on one row: unlocked passes -1 for colours, locked
    ''' uses a light grey background and grey text.
    ''' </summary>
    Private Sub Set_MatrixCell(ByRef oMat As SAPbouiCOM.Matrix, iRow As Integer, Editable As Boolean)
        If Editable = True Then
            oMat.CommonSetting.SetCellEditable(iRow, 1, True)
            oMat.CommonSetting.SetCellEditable(iRow, 2, True)
            oMat.CommonSetting.SetCellBackColor(iRow, 1, -1)
            oMat.CommonSetting.SetCellBackColor(iRow, 2, -1)
            oMat.CommonSetting.SetRowFontColor(iRow, -1)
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
