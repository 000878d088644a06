' Adds a copy-from button to a system form. A click in add mode, with the user-defined fields form
' open, opens a picker from an embedded XML resource and links the two forms through
' Form_ModuleHas and Module_FormModuleHas. It then clicks the picker's DataLoad item straight
' away. While the link exists, each event here sets BubbleEvent to False and brings the picker
' forward.
Imports System.Xml

Namespace MMS
Public Class SYS_OWTR
    Inherits BaseForm
    Public sUpdateStr As String
    Sub New()
    End Sub

    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        oForm = SboApplication.Forms.Item(FormUID)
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

                        oItem = oForm.Items.Add("CopyFrom", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
                        oItem.Top = oForm.Items.Item("2").Top
                        ' The button is 30 wider than item 2, e.g. 95 when item 2's width is 65,
                        ' and its left edge is 5 past item 2's right edge.
                        oItem.Width = oForm.Items.Item("2").Width + 30
                        oItem.Left = oForm.Items.Item("2").Left + oForm.Items.Item("2").Width + 5
                        oItem.Height = oForm.Items.Item("2").Height
                        oItem.Visible = True

                        oButton = oItem.Specific
                        oButton.Caption = "复制从申请"

                    End If


                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    If pVal.ItemUID = "CopyFrom" And pVal.BeforeAction = False Then
                        If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                            SboApplication.SetStatusBarMessage("请在添加模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            Exit Sub
                        End If
                        ' An empty UDFFormUID means the user-defined fields side form is not open.
                        ' The action stops with a message box before any picker is created.
                        If oForm.UDFFormUID = "" Then
                            SboApplication.MessageBox("请打开用户自定义字段!", 1, "Ok", "", "")
                            Exit Sub
                        End If

                        Dim oNewTemp As SAPbouiCOM.Form
                        oNewTemp = SboApplication.Forms.Item(pVal.FormUID)


                        oForm = PublicClass.PublicFun.FormCreate(SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.生产发料申请_选择.xml"), FormCount, "")
                        Form_ModuleHas.Add(pVal.FormUID, oForm.UniqueID)
                        Module_FormModuleHas.Add(oForm.UniqueID, pVal.FormUID)

                        ' Clicking DataLoad in code runs the picker's load handling as soon as the
                        ' form opens, so the user does not have to press it. The call must come
                        ' after FormCreate, because the item exists only once the form has been
                        ' created.
                        oForm.Items.Item("DataLoad").Click(SAPbouiCOM.BoCellClickType.ct_Regular)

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
