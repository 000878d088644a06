' Handles a picker form that lists quantities still to be received and copies the chosen rows into
' matrix "13" of the form that opened it. "DataLoad" fills the grid from [@SJ_INVC1]. "Select"
' finds the parent through Module_FormModuleHas, rewrites the matrix from the selected rows and
' then closes the picker. Closing the picker removes the entries that tie it to its parent in both
' maps, so the parent is no longer redirected to it.
Imports SAPbouiCOM
Imports PublicClass.PublicFun
Imports MMS.MMS_INIT

Namespace MMS
Public Class SYS_LTRAN
    Inherits BaseForm

#Region "变量"


    Private sTable As String = ""
    Private sCol As String = "U_ItemCode"

#End Region

    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim moForm As SAPbouiCOM.Form = SboApplication.Forms.Item(FormUID)

        Try
            Select Case pVal.EventType


                Case SAPbouiCOM.BoEventTypes.et_CLICK

                    If pVal.ItemUID = "Select" And pVal.BeforeAction = False Then
                        Dim sDoc As String = "("
                        ' The picker's UID maps to its parent's UID, so the opener must have
                        ' registered this picker before "Select" is used.
                        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.Item(Module_FormModuleHas(pVal.FormUID))
                        Dim oMat As SAPbouiCOM.Matrix = oForm.Items.Item("13").Specific
                        Dim moGrid As SAPbouiCOM.Grid = moForm.Items.Item("Grid").Specific
                        Dim smRow As SAPbouiCOM.SelectedRows = moGrid.Rows.SelectedRows
                        Dim i As Integer
                        If smRow.Count = 0 Then
                            SboApplication.SetStatusBarMessage("请选择数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            Exit Sub
                        End If
                        ' The matrix is cleared and given one row, and each selection except the
                        ' last adds one more. This leaves exactly one row per selection: three
                        ' selected rows give rows 1 to 3, filled in the order the user selected
                        ' them.
                        oMat.Clear()
                        oMat.AddRow(1)
                        Try
                            If smRow.Count > 0 Then
                                For i = 0 To smRow.Count - 1
                                    If i <> smRow.Count - 1 Then
                                        oMat.AddRow(1)
                                    End If
                                    ' GetDataTableRowIndex turns the selected grid row into its
                                    ' DataTable row. The two differ once the user sorts a column,
                                    ' which "DataLoad" allows.
                                    oMat.Columns.Item("61").Cells.Item(i + 1).Specific.string = CStr(moGrid.DataTable.GetValue("生产订单号", moGrid.GetDataTableRowIndex(smRow.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder))))
                                    oMat.Columns.Item("9").Cells.Item(i + 1).Specific.string = CDbl(moGrid.DataTable.GetValue("待收货数", moGrid.GetDataTableRowIndex(smRow.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder))))
                                    oMat.Columns.Item("U_IssDoc").Cells.Item(i + 1).Specific.string = CStr(moGrid.DataTable.GetValue("送检单号", moGrid.GetDataTableRowIndex(smRow.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder))))
                                    oMat.Columns.Item("U_IssLine").Cells.Item(i + 1).Specific.string = CStr(moGrid.DataTable.GetValue("送检行号", moGrid.GetDataTableRowIndex(smRow.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder))))
                                Next
                            End If
                        Catch ex As Exception
                            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                            Exit Sub
                        Finally
                            oForm.Freeze(False)
                        End Try
                        ' The picker closes once the chosen rows are copied; a failed copy leaves it
                        ' open. Its close handler drops the form mapping.
                        moForm.Close()

                    ElseIf pVal.ItemUID = "DataLoad" And pVal.BeforeAction = False Then
                        Dim sSQL As String
                        sSQL = "  "
                        ' Lists [@SJ_INVC1] lines marked U_IsCreate = 'Y' that still have a
                        ' quantity to receive. That quantity is U_GoodQty + U_GoodQty2 - U_LQty3,
                        ' with the last two counted as 0 when null. For example, 10 + null - 4
                        ' gives 6 and is listed, while 10 + 2 - 12 gives 0 and is not. A null
                        ' U_GoodQty makes the whole sum null and drops the row. Items whose code
                        ' appears as Code in ITT1 are excluded.
                        sSQL = "select U_OWORNO 生产订单号,U_ItemCode 物料代码,U_ItemName 物料名称,U_GoodQty + Isnull(U_GoodQty2,0) - Isnull(U_LQty3,0) 待收货数 , 
	DocEntry 送检单号,LineId 送检行号 
from [@SJ_INVC1] 
where Isnull(U_IsCreate,'') = 'Y' and U_GoodQty + Isnull(U_GoodQty2,0) - Isnull(U_LQty3,0) > 0 and U_ItemCode not in (select distinct Code from ITT1)  "

                        ' This is used only to test for rows; the grid reruns the same query
                        ' through its DataTable.
                        RecordSet = PublicClass.PublicFun.RecordSet(sSQL, Connection, "")
                        If RecordSet.Length > 0 Then
                            Dim moGrid As SAPbouiCOM.Grid

                            moGrid = moForm.Items.Item("Grid").Specific
                            Dim oDataTable1 As SAPbouiCOM.DataTable = moForm.DataSources.DataTables.Item("DataTable")
                            ' ExecuteQuery fills table index 0 while the grid binds "DataTable",
                            ' so both must name the same table in the picker layout.
                            moForm.DataSources.DataTables.Item(0).ExecuteQuery(sSQL)
                            moGrid.DataTable = moForm.DataSources.DataTables.Item("DataTable")

                            ' Columns are read-only but sortable. Sorting is why "Select" must map
                            ' grid rows back to DataTable rows.
                            For i As Integer = 0 To moGrid.Columns.Count - 1
                                moGrid.Columns.Item(i).Editable = False
                                moGrid.Columns.Item(i).TitleObject.Sortable = True
                            Next
                            ' Setting linked object types gives the order and item columns link
                            ' arrows to their records.
                            moGrid.Columns.Item("生产订单号").LinkedObjectType = "202"
                            moGrid.Columns.Item("物料代码").LinkedObjectType = "4"

                        Else
                            ' When there is nothing to receive, the grid is bound and emptied so
                            ' that rows from an earlier load do not remain.
                            SboApplication.SetStatusBarMessage("当前无需转储数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            Dim moGrid As SAPbouiCOM.Grid
                            moGrid = moForm.Items.Item("Grid").Specific
                            moGrid.DataTable = moForm.DataSources.DataTables.Item("DataTable")
                            moGrid.DataTable.Clear()
                        End If
                    End If

                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    ' This runs before the close, while the picker's own entry still exists. The
                    ' parent's key in Form_ModuleHas is found through that entry, so it must be
                    ' removed first and the picker's entry second.
                    If pVal.BeforeAction = True Then
                        If Module_FormModuleHas.ContainsKey(pVal.FormUID) Then
                            Form_ModuleHas.Remove(Module_FormModuleHas(pVal.FormUID).ToString)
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

End Class
End Namespace
