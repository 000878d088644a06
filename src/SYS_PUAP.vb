' Adds a 需求建议 button to the parent document form. The button opens the selection form, and the
' parent stays locked while that form is open. The click fills two dictionaries that link the
' parent and child UIDs in both directions, and the selection form's close handler removes them
' again.
Imports PublicClass
Namespace MMS
Public Class SYS_PUAP
    Inherits BaseForm
    Public iDeleteRow As Integer

    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        oForm = SboApplication.Forms.Item(FormUID)
        ' While this form has an open selection form, each of its events is cancelled and focus
        ' moves to the selection form, so the parent's matrix can't change before Select fills it.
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

                        '需求建议按钮
                        oItem = oForm.Items.Add("Select", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
                        ' The button takes the top and height of item 2, sits 5 pixels to its
                        ' right, and is 20 wider.
                        oItem.Top = oForm.Items.Item("2").Top
                        oItem.Width = oForm.Items.Item("2").Width + 20
                        oItem.Left = oForm.Items.Item("2").Left + oForm.Items.Item("2").Width + 5
                        oItem.Height = oForm.Items.Item("2").Height
                        oButton = oItem.Specific
                        oButton.Caption = "需求建议"

                    End If

                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    If pVal.BeforeAction = False Then
                        If pVal.ItemUID = "Select" Then '需求建议查询
                            ' Outside add mode the click only shows a message and stops.
                            If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                                SboApplication.SetStatusBarMessage("请在添加模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                Exit Sub
                            End If
                            oForm = PublicFun.FormCreate(SboApplication, System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("MMS.采购建议_选择.xml"), FormCount, sTitleKeyName)

                            ' The mappings are registered right after creation and are removed by
                            ' the selection form's close handler.
                            Form_ModuleHas.Add(pVal.FormUID, oForm.UniqueID)
                            Module_FormModuleHas.Add(oForm.UniqueID, pVal.FormUID)

                            ' The combo lists buyers plus a '-2' entry, preselected, which the
                            ' load query reads as no salesperson filter.
                            Dim sSql_Combobox As String = "select t0.SlpCode,t0.SlpName from OSLP t0 where t0.U_IsBuyer = 'Y' union all select '-2','所有'"
                            PublicFun.Set_ComboxValue(sSql_Combobox, oForm, "SlpCode", Connection, "-2")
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

    '右键
    Public Sub RightClickEvent(ByRef eventInfo As SAPbouiCOM.ContextMenuInfo, ByRef BubbleEvent As Boolean)

    End Sub

End Class
End Namespace
