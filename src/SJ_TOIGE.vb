' Adds an extra button to this form when it loads and, in Add mode only, uses it to open a child
' list form built from an XML resource embedded in the executing assembly. Two shared dictionaries
' link the forms in both directions: Form_ModuleHas maps this form's UID to the child's UID, and
' Module_FormModuleHas maps the child's UID back to this one. The child's close handler removes
' the pair.
Imports System.Xml
Imports SAPbobsCOM
Imports SAPbouiCOM
Imports System.Math
Imports System.Data.SqlClient
Imports System.Reflection

Namespace MMS
Public Class SJ_TOIGE
    Inherits BaseForm
    Public iDeleteRow As Integer
    ''' <summary>
    ''' sbo_itemevent
    ''' </summary>
    Public Overrides Sub ItemEvent(FormUID As String, ByRef pVal As ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As Form
        oForm = SboApplication.Forms.Item(FormUID)
        ' While this form's UID is a key in Form_ModuleHas, its child list is still open, so every
        ' event is cancelled and the child is brought to the front.
        If Not Form_ModuleHas Is Nothing Then
            If Form_ModuleHas.ContainsKey(pVal.FormUID) Then
                BubbleEvent = False
                SboApplication.Forms.Item(Form_ModuleHas(pVal.FormUID).ToString).Select()
                Exit Sub
            End If
        End If

        Try
            Select Case pVal.EventType
                Case BoEventTypes.et_FORM_LOAD
                    If pVal.BeforeAction = False Then
                        Dim oItem As SAPbouiCOM.Item
                        Dim oButton As SAPbouiCOM.Button

                        '取消按钮"2"右侧第三个位置（前两个为 SYS_OIGE、SYS_ISSS 的按钮）
                        oItem = oForm.Items.Add("Out", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
                        oItem.Top = oForm.Items.Item("2").Top
                        oItem.Width = oForm.Items.Item("2").Width + 20
                        ' The button sits one gap past button 2's right edge, plus two slots of
                        ' width+20, each with a 5-pixel gap. If button 2 has Left 100 and Width
                        ' 65, this gives 100+65+5+85+5+85+5 = 350.
                        oItem.Left = oForm.Items.Item("2").Left + oForm.Items.Item("2").Width + 5 + oForm.Items.Item("2").Width + 20 + 5 + oForm.Items.Item("2").Width + 20 + 5
                        oItem.Height = oForm.Items.Item("2").Height
                        oButton = oItem.Specific
                        oButton.Caption = "发货申请"
                    End If

                Case BoEventTypes.et_CLICK
                    If Not pVal.BeforeAction Then
                        If pVal.ItemUID = "Out" Then

                            ' The child fills this form's matrix with new lines, so it only opens
                            ' in Add mode.
                            If oForm.Mode <> BoFormMode.fm_ADD_MODE Then
                                SboApplication.SetStatusBarMessage("请在添加模式下操作!", BoMessageTime.bmt_Short, False)
                                Exit Sub
                            End If
                            oForm = PublicClass.PublicFun.FormCreate(SboApplication, [Assembly].GetExecutingAssembly.GetManifestResourceStream("MMS.发货申请清单.xml"), FormCount, "")
                            ' The guard above reads the first entry. The child uses the second to
                            ' find this form and to remove both entries when it closes.
                            Form_ModuleHas.Add(pVal.FormUID, oForm.UniqueID)
                            Module_FormModuleHas.Add(oForm.UniqueID, pVal.FormUID)

                        End If
                    End If
            End Select
        Catch ex As Exception
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    Public Overrides Sub MenuEvent(ByRef pVal As MenuEvent, ByRef BubbleEvent As Boolean)
        Try

        Catch ex As Exception
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub
    Public Sub RightClickEvent(ByRef eventInfo As SAPbouiCOM.ContextMenuInfo, ByRef BubbleEvent As Boolean)

    End Sub


End Class
End Namespace
