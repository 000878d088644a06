' Adds a "Select" button to a form when it loads. Clicking that button in add mode opens a
' selection form built from the embedded resource MMS.生产组件退料_选择.xml. Opening links the two forms
' both ways: Form_ModuleHas maps this form to the child, and Module_FormModuleHas maps the child
' back. While that link exists, every event on this form is refused and focus moves to the child,
' so the child acts as modal until its close removes the link.
Imports System.IO
Imports System.Reflection
Imports PublicClass
Namespace MMS
Public Class SYS_ISRE
    Inherits BaseForm
    Public sUpdateStr As String

    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)

        Dim oForm As SAPbouiCOM.Form
        oForm = GlobalObject.SboApplication.Forms.Item(FormUID)

        ' BubbleEvent = False only cancels before-action events, so after-action events still
        ' reach the Select Case below.
        If Form_ModuleHas.ContainsKey(pVal.FormUID) Then
            BubbleEvent = False
            GlobalObject.SboApplication.Forms.Item(Form_ModuleHas(pVal.FormUID).ToString).Select()
        End If

        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_FORM_LOAD
                    If pVal.BeforeAction = False Then
                        Dim oItem As SAPbouiCOM.Item
                        Dim oButton As SAPbouiCOM.Button

                        '取消按钮"2"右侧第二个位置（第一个为 SYS_OIGN 的按钮）
                        oItem = oForm.Items.Add("Select", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
                        oItem.Top = oForm.Items.Item("2").Top
                        oItem.Width = oForm.Items.Item("2").Width + 20
                        ' The button sits in the second slot right of button "2", past a slot as
                        ' wide as button 2 plus 20. With "2" at Left 10 and Width 65, Left = 10 +
                        ' 65 + 5 + 85 + 5 = 170 and Width = 85.
                        oItem.Left = oForm.Items.Item("2").Left + oForm.Items.Item("2").Width + 5 + oForm.Items.Item("2").Width + 20 + 5
                        oItem.Height = oForm.Items.Item("2").Height
                        oButton = oItem.Specific
                        oButton.Caption = "生产组件退料"
                    End If
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    If pVal.ItemUID = "Select" And pVal.BeforeAction = False Then
                        ' Exit Sub returns before anything is created, so no mapping is added
                        ' outside add mode.
                        If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                            GlobalObject.SboApplication.SetStatusBarMessage("请在添加模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            Exit Sub
                        End If
                        Dim oStream As Stream = Assembly.GetExecutingAssembly().GetManifestResourceStream("MMS.生产组件退料_选择.xml")
                        oForm = PublicFun.FormCreate(GlobalObject.SboApplication, oStream, FormCount, MMS_INIT.sTitleKeyName)
                        ' Both entries are keyed with the child's UniqueID, which exists only once
                        ' FormCreate has returned.
                        Form_ModuleHas.Add(pVal.FormUID, oForm.UniqueID)
                        Module_FormModuleHas.Add(oForm.UniqueID, pVal.FormUID)
                    End If
                Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                    If pVal.ItemUID = "1" And pVal.BeforeAction = False And pVal.ActionSuccess = True And oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE And sUpdateStr <> "" Then
                    End If

            End Select
        Catch ex As Exception
            GlobalObject.SboApplication.SetStatusBarMessage(ex.ToString(), SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

    End Sub
End Class
End Namespace
