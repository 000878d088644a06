' Two SAP Business One form event handlers that manage UI forms and a pair of shared GlobalObject
' maps. The first handler only cleans up on close. The second lets the user pick one grid row and
' copies its code and name into the parent form's user data sources. The parent's form UID is
' looked up through GlobalObject.Module_FormModuleHas, keyed by this form's UID. On close, that
' map entry and the matching Form_ModuleHas entry are removed.
Imports System.Data.SqlClient

Namespace MMS
Public Class MPS_ROUT2_SELDAREX
    Inherits BaseForm

    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

    End Sub

    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form

        oForm = GlobalObject.SboApplication.Forms.Item(FormUID)

        Select Case pVal.EventType
            Case SAPbouiCOM.BoEventTypes.et_CLICK

            Case SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK

            ' Cleanup runs before the close. The mapped value must be read from
            ' Module_FormModuleHas before that key is removed, because it is also the key to drop
            ' from Form_ModuleHas.
            Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                If pVal.BeforeAction Then
                    If GlobalObject.Module_FormModuleHas.ContainsKey(pVal.FormUID) = True Then
                        GlobalObject.Form_ModuleHas.Remove(GlobalObject.Module_FormModuleHas.Item(pVal.FormUID).ToString)
                        GlobalObject.Module_FormModuleHas.Remove(pVal.FormUID)
                    End If
                Else

                End If

        End Select
    End Sub


End Class

Public Class MPS_ROUT3_SELDAREX

    Public Sub MenuEvent(ByRef pVal As SAPbouiCOM.IMenuEvent, ByRef BubbleEvent As Boolean)

    End Sub

    ''' <summary>
    ''' Every event first resolves the item named "Grid", so any event on a form without that item
    ''' fails here.
    ''' </summary>
    Public Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        Dim oGrid As SAPbouiCOM.Grid

        oForm = GlobalObject.SboApplication.Forms.Item(FormUID)
        oGrid = oForm.Items.Item("Grid").Specific

        Select Case pVal.EventType
            Case SAPbouiCOM.BoEventTypes.et_CLICK
                ' The "Select" button acts after the click. With no selected row it shows a status
                ' message and exits without closing the form, so the user can pick again.
                If pVal.ItemUID = "Select" And Not pVal.BeforeAction Then
                    Dim oSelectRows As SAPbouiCOM.SelectedRows
                    Dim strMcCode As String = ""
                    Dim strMcName As String = ""
                    Dim strFrom As String = "From"
                    oSelectRows = oGrid.Rows.SelectedRows
                    Dim oPFForm As SAPbouiCOM.Form
                    oPFForm = GlobalObject.SboApplication.Forms.Item(GlobalObject.Module_FormModuleHas(pVal.FormUID))
                    If oSelectRows.Count > 0 Then
                        ' The selection-order row is mapped through GetDataTableRowIndex, so the
                        ' value comes from the right DataTable row even when the grid display
                        ' order differs. Both values are trimmed before being written to the
                        ' parent's McCode and McName.
                        strMcCode = Trim(oGrid.DataTable.GetValue("机群代码", oGrid.GetDataTableRowIndex(oSelectRows.Item(0, SAPbouiCOM.BoOrderType.ot_SelectionOrder))))
                        strMcName = Trim(oGrid.DataTable.GetValue("机群名称", oGrid.GetDataTableRowIndex(oSelectRows.Item(0, SAPbouiCOM.BoOrderType.ot_SelectionOrder))))
                        oPFForm.DataSources.UserDataSources.Item("McCode").Value = strMcCode
                        oPFForm.DataSources.UserDataSources.Item("McName").Value = strMcName
                    Else
                        GlobalObject.SboApplication.SetStatusBarMessage("请先选择有效数据行!", SAPbouiCOM.BoMessageTime.bmt_Short)
                        BubbleEvent = False
                        Exit Sub
                    End If
                    oForm.Close()
                ElseIf pVal.ItemUID = "Grid" And oGrid.Rows.Count > 0 And Not pVal.BeforeAction Then
                    ' A negative row, such as a header click, is ignored. Otherwise the selection
                    ' is reset to exactly that row, so the "Select" button reads only one row.
                    If pVal.Row < 0 Then Exit Sub
                    oGrid.Rows.SelectedRows.Clear()
                    oGrid.Rows.SelectedRows.Add(pVal.Row)
                End If
            Case SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK
                ' A double-click on a data row confirms the choice directly, like "Select". For
                ' example, double-clicking row 3 first runs the before-action branch below, which
                ' selects row 3. This after-action branch then reads row 3 and closes the form.
                If pVal.ItemUID = "Grid" And Not pVal.BeforeAction And pVal.Row >= 0 Then
                    Dim oSelectRows As SAPbouiCOM.SelectedRows
                    Dim strMcCode As String = ""
                    Dim strMcName As String = ""
                    Dim strFrom As String = "From"
                    oSelectRows = oGrid.Rows.SelectedRows
                    Dim oPFForm As SAPbouiCOM.Form
                    oPFForm = GlobalObject.SboApplication.Forms.Item(GlobalObject.Module_FormModuleHas(pVal.FormUID))
                    If oSelectRows.Count > 0 Then
                        strMcCode = Trim(oGrid.DataTable.GetValue("机群代码", oGrid.GetDataTableRowIndex(oSelectRows.Item(0, SAPbouiCOM.BoOrderType.ot_SelectionOrder))))
                        strMcName = Trim(oGrid.DataTable.GetValue("机群名称", oGrid.GetDataTableRowIndex(oSelectRows.Item(0, SAPbouiCOM.BoOrderType.ot_SelectionOrder))))
                        oPFForm.DataSources.UserDataSources.Item("McCode").Value = strMcCode
                        oPFForm.DataSources.UserDataSources.Item("McName").Value = strMcName
                    Else
                        GlobalObject.SboApplication.SetStatusBarMessage("请先选择有效数据行!", SAPbouiCOM.BoMessageTime.bmt_Short)
                        BubbleEvent = False
                        Exit Sub
                    End If
                    oForm.Close()
                ElseIf pVal.ItemUID = "Grid" And oGrid.Rows.Count > 0 And pVal.BeforeAction Then
                    If pVal.Row < 0 Then Exit Sub
                    oGrid.Rows.SelectedRows.Clear()
                    oGrid.Rows.SelectedRows.Add(pVal.Row)
                End If
            ' This close cleanup is the same as in the first class, and the same
            ' read-before-remove order applies.
            Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                If pVal.BeforeAction Then
                    If GlobalObject.Module_FormModuleHas.ContainsKey(pVal.FormUID) = True Then
                        GlobalObject.Form_ModuleHas.Remove(GlobalObject.Module_FormModuleHas.Item(pVal.FormUID).ToString)
                        GlobalObject.Module_FormModuleHas.Remove(pVal.FormUID)
                    End If
                Else

                End If

        End Select
    End Sub


End Class
End Namespace
