' Handles only form close: before its form closes, it drops the form's entries from the shared
' Module_FormModuleHas and Form_ModuleHas tables. Clicks and menu events do nothing.
Namespace MMS
Public Class MRP_PSAL
    Inherits MMS.BaseForm
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.Item(FormUID)
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_CLICK '1
                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    If pVal.BeforeAction Then
                        If Module_FormModuleHas.ContainsKey(pVal.FormUID) Then
                            ' Removes this entry first, because its key is read from the mapping
                            ' that is deleted next.
                            Form_ModuleHas.Remove(Module_FormModuleHas(pVal.FormUID).ToString())
                            Module_FormModuleHas.Remove(pVal.FormUID)
                        End If
                    End If
            End Select
        Catch ex As Exception
            SboApplication.SetStatusBarMessage(ex.ToString(), SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
    End Sub
End Class
End Namespace
