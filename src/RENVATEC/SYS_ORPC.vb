' Adds a button to the vendor document form that opens a selection form built from an embedded XML
' resource and passes it the vendor code from item 4. The button works only in add mode and only
' after a vendor code has been entered. The two forms are linked both ways through Form_ModuleHas
' and Module_FormModuleHas. While this form has an entry in Form_ModuleHas, every item event on it
' is cancelled and the selection form is brought forward instead.
Namespace RENVATEC
Public Class SYS_ORPC
    Inherits BaseForm

    Public iDeleteRow As Integer

    Public Overrides Sub ItemEvent(FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        oForm = SboApplication.Forms.Item(FormUID)

        ' Checked before any event is handled, so the button cannot open a second selection form
        ' while the link exists.
        If Form_ModuleHas.ContainsKey(pVal.FormUID) Then
            BubbleEvent = False
            SboApplication.Forms.Item(Form_ModuleHas.Item(pVal.FormUID).ToString).Select()
            Exit Sub
        End If

        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_FORM_LOAD   '加载事件
                    If pVal.BeforeAction = False Then
                        Dim oItem As SAPbouiCOM.Item
                        Dim oButton As SAPbouiCOM.Button

                        ' Places the button to the right of item 2 with a 5-pixel gap, at the same
                        ' top and height and 30 pixels wider.
                        oItem = oForm.Items.Add("Report", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
                        oItem.Top = oForm.Items.Item("2").Top
                        oItem.Width = oForm.Items.Item("2").Width + 30
                        oItem.Left = oForm.Items.Item("2").Left + oForm.Items.Item("2").Width + 5
                        oItem.Height = oForm.Items.Item("2").Height
                        oButton = oItem.Specific
                        oButton.Caption = "复制从应付发票"
                    End If
                Case SAPbouiCOM.BoEventTypes.et_CLICK    '点击事件
                    If pVal.BeforeAction = False Then
                        If pVal.ItemUID = "Report" Then
                            '仅在添加模式下操作
                            If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                                SboApplication.SetStatusBarMessage("请在添加模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                Exit Sub
                            End If

                            If oForm.Items.Item("4").Specific.string = "" Then
                                SboApplication.SetStatusBarMessage("先选择供应商代码!", SAPbouiCOM.BoMessageTime.bmt_Short)
                                BubbleEvent = False
                                Exit Sub
                            Else
                                ' The vendor code is kept in sCardCode and is also copied into the
                                ' selection form's CardCode field after the form is created.
                                sCardCode = oForm.Items.Item("4").Specific.string
                            End If

                            Dim oFormChoose As SAPbouiCOM.Form
                            oFormChoose = PublicClass.PublicFun.FormCreate(SboApplication, System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("RENVATEC.应付发票_选择.xml"), FormCount, "")

                            oForm = oFormChoose
                            ' The link is recorded only after the selection form exists, and from
                            ' then on the redirect check in ItemEvent applies to this form.
                            Form_ModuleHas.Add(pVal.FormUID, oForm.UniqueID)
                            Module_FormModuleHas.Add(oForm.UniqueID, pVal.FormUID)

                            oForm.Items.Item("CardCode").Specific.String = sCardCode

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
