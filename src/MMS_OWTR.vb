' Extends a system form with two buttons placed to the right of its item "2". Clicking the first
' button opens a picker form from an embedded XML resource. The picker and this form are linked
' both ways through Form_ModuleHas and Module_FormModuleHas. While that link exists, each event on
' this form sets BubbleEvent to False and moves focus back to the picker.
Imports System.Xml

Namespace MMS
Public Class MMS_OWTR
    Inherits BaseForm
    Public iDeleteRow As Integer
    Sub New()
    End Sub

    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        oForm = SboApplication.Forms.Item(FormUID)
        ' The key is this form's UID. It is stored when the picker opens, and events still
        ' continue into the Select Case below.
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

                        ' Report's left edge is 5 past item 2's right edge, it is 20 wider, and it
                        ' takes item 2's top and height. E.g. item 2 at Left 80, Width 65 gives
                        ' Report Left 150, Width 85, and DisIssue then sits at Left 240 with the
                        ' same width.
                        oItem = oForm.Items.Add("Report", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
                        oItem.Top = oForm.Items.Item("2").Top
                        oItem.Width = oForm.Items.Item("2").Width + 20
                        oItem.Left = oForm.Items.Item("2").Left + oForm.Items.Item("2").Width + 5
                        oItem.Height = oForm.Items.Item("2").Height

                        oButton = oItem.Specific
                        oButton.Caption = "返修转储"

                        oItem = oForm.Items.Add("DisIssue", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
                        oItem.Top = oForm.Items.Item("Report").Top
                        oItem.Width = oForm.Items.Item("Report").Width
                        oItem.Left = oForm.Items.Item("Report").Left + oForm.Items.Item("Report").Width + 5
                        oItem.Height = oForm.Items.Item("Report").Height

                        oButton = oItem.Specific
                        oButton.Caption = "分拆转储"
                    End If
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    If pVal.BeforeAction = False Then
                        If pVal.ItemUID = "Report" Then '报表
                            ' The picker opens only in add mode; otherwise a message is shown and
                            ' the click ends here.
                            If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                                SboApplication.SetStatusBarMessage("请在添加模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                Exit Sub
                            End If

                            oForm = PublicClass.PublicFun.FormCreate(SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.库存转储-返修.xml"), FormCount, "")
                            ' Both directions are recorded: parent to picker for the blocking and
                            ' refocus at the top of this method, and picker to parent for lookups
                            ' from the picker's side.
                            Form_ModuleHas.Add(pVal.FormUID, oForm.UniqueID)
                            Module_FormModuleHas.Add(oForm.UniqueID, pVal.FormUID)

                        End If
                    End If
            End Select
        Catch ex As Exception
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub


    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Try

        Catch ex As Exception
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    Public Sub RightClickEvent(ByRef eventInfo As SAPbouiCOM.ContextMenuInfo, ByRef BubbleEvent As Boolean)

    End Sub

End Class
End Namespace
