' Adds a "CopyFrom" button to the form when it loads. A click in add mode, with the user-defined
' fields form open, creates the list form from an embedded XML resource and links the two forms
' both ways in Form_ModuleHas and Module_FormModuleHas. It then clicks the list form's "DataLoad"
' to fill it. While the link exists, each item event on this form is cancelled and the list form
' is brought to the front; MRP_LOINV removes the link when the list form closes.
Imports System.Reflection
Imports PublicClass

Namespace MMS
Public Class SYS_PROM
    Inherits BaseForm
    Public sUpdateStr As String
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.Item(FormUID)
        ' This check runs before any event type, so the form stays blocked until the list form
        ' closes.
        If Form_ModuleHas.ContainsKey(pVal.FormUID) Then
            BubbleEvent = False
            SboApplication.Forms.Item(Form_ModuleHas(pVal.FormUID).ToString).Select()
        End If
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_FORM_LOAD
                    If pVal.BeforeAction = False Then
                        Dim oItem As SAPbouiCOM.Item
                        Dim oButton As SAPbouiCOM.Button

                        '取消按钮"2"右侧第一个位置留给 MRP_ORIS 的生产发料按钮，本按钮在第二个位置
                        oItem = oForm.Items.Add("CopyFrom", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
                        oItem.Top = oForm.Items.Item("2").Top
                        oItem.Width = oForm.Items.Item("2").Width + 30
                        ' The left edge is one button width plus 20 beyond the first slot next to
                        ' "2", e.g. Left 100 and Width 65 give 100+65+5+65+20+5 = 260.
                        oItem.Left = oForm.Items.Item("2").Left + oForm.Items.Item("2").Width + 5 + oForm.Items.Item("2").Width + 20 + 5
                        oItem.Height = oForm.Items.Item("2").Height
                        oButton = oItem.Specific
                        oButton.Caption = "复制从申请"
                    End If
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    If pVal.ItemUID = "CopyFrom" And pVal.BeforeAction = False Then
                        ' Copying is only allowed on a new document.
                        If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                            SboApplication.SetStatusBarMessage("请在添加模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            Exit Sub
                        End If
                        ' An empty UDFFormUID means the user-defined fields form is not open, and
                        ' the copy is refused.
                        If oForm.UDFFormUID = "" Then
                            SboApplication.MessageBox("请打开用户自定义字段!", 1, "Ok", "", "")
                            Exit Sub
                        End If
                        Dim oForm_Current As SAPbouiCOM.Form = SboApplication.Forms.Item(pVal.FormUID)
                        ' The resource name must match the embedded XML resource exactly, or the
                        ' form cannot be created.
                        oForm = PublicFun.FormCreate(SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.生产发料申请_清单.xml"), FormCount, "")
                        Form_ModuleHas.Add(pVal.FormUID, oForm.UniqueID)
                        Module_FormModuleHas.Add(oForm.UniqueID, pVal.FormUID)
                        ' This click runs MRP_LOINV's DataLoad path with empty filters, so the
                        ' list opens showing all unpaid lines.
                        oForm.Items.Item("DataLoad").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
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
