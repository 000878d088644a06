' Handles a form whose only real work comes when it closes, where it removes the two entries that
' link it to another form; clicks and menu events have no effect.
Imports SAPbobsCOM
Imports SAPbouiCOM

Namespace MMS
Public Class MRP_BOMT
    Inherits BaseForm
    '自定义类
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form

        oForm = SboApplication.Forms.Item(FormUID)

        Select Case pVal.EventType
            Case SAPbouiCOM.BoEventTypes.et_CLICK '----------------------类型——点击
                Select Case pVal.BeforeAction
                    Case False
                    Case True
                End Select

            Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                If pVal.BeforeAction = True Then
                    ' The entry keyed by this form's UID holds the other form's UID, which is the
                    ' key of the opposite entry, so both directions are removed before the form
                    ' closes.
                    If Module_FormModuleHas.ContainsKey(pVal.FormUID) = True Then
                        Form_ModuleHas.Remove(Module_FormModuleHas(pVal.FormUID).ToString)
                        Module_FormModuleHas.Remove(pVal.FormUID)
                    End If
                End If
        End Select
    End Sub

    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
    End Sub
End Class
End Namespace
