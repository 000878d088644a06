' Adds a button to a Business One form when the form loads. When that button is clicked in add
' mode, it opens a child form built from the embedded resource "MMS.收货申请清单.xml". The parent and
' child form UIDs are stored in Form_ModuleHas and Module_FormModuleHas, each map keyed from one
' side. While the parent's UID is a key in GlobalObject.Form_ModuleHas, every item event on the
' parent sets BubbleEvent to False and brings the mapped child form to the front.
Imports SAPbobsCOM

Namespace MMS
Public Class SJ_TOIGN
    Inherits BaseForm
    Public iDeleteRow As Integer '删除行
    Public Sub New()
        MyBase.New()
    End Sub

    Public Overrides Sub ItemEvent(FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.Item(FormUID)
        ' This check runs before the event switch, so it covers every event type on the parent,
        ' but the Select Case below still runs afterwards.
        If GlobalObject.Form_ModuleHas.ContainsKey(pVal.FormUID) Then
            BubbleEvent = False
            SboApplication.Forms.Item(GlobalObject.Form_ModuleHas(pVal.FormUID).ToString()).Select()
        End If
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_FORM_LOAD
                    If pVal.BeforeAction = False Then
                        Dim oItem As SAPbouiCOM.Item
                        Dim oButton As SAPbouiCOM.Button

                        '取消按钮"2"右侧第四个位置（前三个为 SYS_OIGN、SYS_ISRE、SYS_TOIGN 的按钮）
                        oItem = oForm.Items.Add("In", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
                        oItem.Top = oForm.Items.Item("2").Top
                        oItem.Width = oForm.Items.Item("2").Width + 20
                        ' The new left edge is the left of button "2" plus (w + 5) plus three
                        ' times (w + 25), where w is the width of button "2". With w = 65 this is
                        ' 70 + 270 = 340 units to its right.
                        oItem.Left = oForm.Items.Item("2").Left + oForm.Items.Item("2").Width + 5 + oForm.Items.Item("2").Width + 20 + 5 + oForm.Items.Item("2").Width + 20 + 5 + oForm.Items.Item("2").Width + 20 + 5
                        oItem.Height = oForm.Items.Item("2").Height
                        oButton = oItem.Specific
                        oButton.Caption = "收货申请"
                    End If
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    If pVal.BeforeAction = False Then
                        If pVal.ItemUID = "In" Then
                            ' The child form can only be opened while the parent is in add mode.
                            ' In any other mode the user gets a short status bar message instead.
                            If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                                SboApplication.SetStatusBarMessage("请在添加模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                Exit Sub
                            End If
                            ' The child form's UniqueID is then stored in both maps, so each form
                            ' can be looked up from the other.
                            oForm = PublicClass.PublicFun.FormCreate(SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.收货申请清单.xml"), FormCount, "")
                            Form_ModuleHas.Add(pVal.FormUID, oForm.UniqueID)
                            Module_FormModuleHas.Add(oForm.UniqueID, pVal.FormUID)
                        End If
                    End If
            End Select
        Catch ex As Exception
            SboApplication.SetStatusBarMessage(ex.ToString)
        End Try
    End Sub

    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Try
        Catch ex As Exception
            SboApplication.SetStatusBarMessage(ex.ToString)
        End Try
    End Sub

    Public Sub RightClickEvent(ByRef eventInfo As SAPbouiCOM.ContextMenuInfo, ByRef BubbleEvent As Boolean)

    End Sub


End Class
End Namespace
