' Copies a material chosen in this form's "Grid" into row MRP_BOMS.iSRow of "Grid2" on a linked
' form, or clears that row, and then closes this form. The linked form is found through
' Module_FormModuleHas, keyed by this form's UID. The Select click, the Delete click and a
' double-click on "物料代码" all write the same three columns there. Before this form closes, both map
' entries that link the pair are removed.
Imports PublicClass
Imports SAPbouiCOM

Namespace MMS
Public Class MRP_UPTM
    Inherits BaseForm

    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oform As SAPbouiCOM.Form
        oform = SboApplication.Forms.Item(FormUID)
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    ' Only the first row whose "选择" is "Y" is used; if no row is marked, nothing
                    ' is written and the form stays open.
                    If pVal.ItemUID = "Select" And pVal.BeforeAction = False Then
                        Dim oGrid As SAPbouiCOM.Grid = oform.Items.Item("Grid").Specific
                        For i = 0 To oGrid.Rows.Count - 1
                            If oGrid.DataTable.GetValue("选择", i) = "Y" Then
                                Dim sMaterialCode As String = oGrid.DataTable.GetValue("物料代码", i)
                                Dim sMaterialDesc As String = oGrid.DataTable.GetValue("物料描述", i)
                                ' If this form has no entry in Module_FormModuleHas, Item throws
                                ' and the Catch ends the event with a status bar message.
                                Dim oForm2 As SAPbouiCOM.Form = SboApplication.Forms.Item(Module_FormModuleHas(pVal.FormUID))
                                ' oGrid now points at Grid2 on the other form, so the Exit For
                                ' below is required; another pass would read "选择" from Grid2
                                ' instead of this form's grid.
                                oGrid = oForm2.Items.Item("Grid2").Specific
                                ' The target row is the shared MRP_BOMS.iSRow, not a value taken
                                ' from this event.
                                oGrid.DataTable.SetValue("更新物料", MRP_BOMS.iSRow, sMaterialCode)
                                oGrid.DataTable.SetValue("描述", MRP_BOMS.iSRow, sMaterialDesc)
                                oGrid.DataTable.SetValue("选择", MRP_BOMS.iSRow, "Y")
                                oform.Close()
                                Exit For
                            End If
                        Next
                    ElseIf pVal.ItemUID = "Delete" And pVal.BeforeAction = False Then
                        Dim oForm2 As SAPbouiCOM.Form = SboApplication.Forms.Item(Module_FormModuleHas(pVal.FormUID))
                        Dim oGrid As SAPbouiCOM.Grid = oForm2.Items.Item("Grid2").Specific
                        ' Delete undoes Select: it empties material and description and sets "选择"
                        ' to "N".
                        oGrid.DataTable.SetValue("更新物料", MRP_BOMS.iSRow, "")
                        oGrid.DataTable.SetValue("描述", MRP_BOMS.iSRow, "")
                        oGrid.DataTable.SetValue("选择", MRP_BOMS.iSRow, "N")
                        oform.Close()
                    End If
                Case SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK
                    If pVal.ItemUID = "Grid" And pVal.ColUID = "物料代码" Then
                        Dim oGrid As SAPbouiCOM.Grid = oform.Items.Item("Grid").Specific
                        Dim rows As SAPbouiCOM.SelectedRows = oGrid.Rows.SelectedRows
                        ' GetDataTableRowIndex maps the clicked grid row to its DataTable row,
                        ' which can differ from the grid row when the grid is sorted.
                        Dim sMaterialCode As String = oGrid.DataTable.GetValue("物料代码", oGrid.GetDataTableRowIndex(pVal.Row))
                        Dim sMaterialDesc As String = oGrid.DataTable.GetValue("物料描述", oGrid.GetDataTableRowIndex(pVal.Row))
                        Dim oForm2 As SAPbouiCOM.Form = SboApplication.Forms.Item(Module_FormModuleHas(pVal.FormUID))
                        oGrid = oForm2.Items.Item("Grid2").Specific
                        oGrid.DataTable.SetValue("更新物料", MRP_BOMS.iSRow, sMaterialCode)
                        oGrid.DataTable.SetValue("描述", MRP_BOMS.iSRow, sMaterialDesc)
                        oGrid.DataTable.SetValue("选择", MRP_BOMS.iSRow, "Y")
                        oform.Close()
                    End If
                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    ' Form_ModuleHas is keyed by the other form's UID, which is read from
                    ' Module_FormModuleHas, so that entry must still exist when the first Remove
                    ' runs and is dropped second.
                    If pVal.BeforeAction Then
                        If Module_FormModuleHas.ContainsKey(pVal.FormUID) Then
                            Form_ModuleHas.Remove(Module_FormModuleHas.Item(pVal.FormUID).ToString)
                            Module_FormModuleHas.Remove(pVal.FormUID)
                        End If
                    End If
            End Select
        Catch ex As Exception
            ' Any error in these handlers is shown as an error in the status bar, and BubbleEvent
            ' keeps its incoming value.
            SboApplication.SetStatusBarMessage(ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
        End Try
    End Sub

    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

    End Sub

End Class
End Namespace
