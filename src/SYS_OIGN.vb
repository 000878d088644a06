' Adds one button to a system form. When it is clicked in add mode, it opens a picker form from an
' embedded XML resource and links the two forms through Form_ModuleHas and Module_FormModuleHas.
' While that link exists, each event on this form sets BubbleEvent to False and selects the
' picker, so the picker keeps focus until the link is removed.
Imports System.Xml

Namespace MMS
Public Class SYS_OIGN
    Inherits BaseForm
    Public iDeleteRow As Integer

    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.Item(FormUID)
        ' This check runs before the Try, for every event type and for both before and after
        ' actions.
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

                        '收货单上的挂接按钮依次排在取消按钮"2"右侧：本按钮第一，SYS_ISRE 第二，SYS_TOIGN 第三，SJ_TOIGN 第四
                        oItem = oForm.Items.Add("Report", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
                        ' The left edge is item 2's right edge plus 5, so with item 2 at Left 80
                        ' and Width 65 the button lands at 150 with width 85.
                        oItem.Top = oForm.Items.Item("2").Top
                        oItem.Width = oForm.Items.Item("2").Width + 20
                        oItem.Left = oForm.Items.Item("2").Left + oForm.Items.Item("2").Width + 5
                        oItem.Height = oForm.Items.Item("2").Height
                        oButton = oItem.Specific
                        oButton.Caption = "生产订单"
                    End If

                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    If pVal.BeforeAction = False Then
                        If pVal.ItemUID = "Report" Then '报表
                            ' Only add mode is accepted; in any other mode the click shows a
                            ' message and returns.
                            If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                                SboApplication.SetStatusBarMessage("请在添加模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                Exit Sub
                            End If

                            oForm = PublicClass.PublicFun.FormCreate(SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.返修单_选择.xml"), FormCount, "")
                            ' This mapping pair is what the top of this method checks in order to
                            ' block this form while the picker is open.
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
