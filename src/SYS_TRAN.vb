' Adds four buttons to a stock transfer form once it has loaded, three of them hidden, and opens a
' selection form from an embedded XML resource when one of them is clicked in add mode. Each
' opened form is linked to the form that opened it through two maps, Form_ModuleHas (opener to
' child) and Module_FormModuleHas (child to opener). While such a link exists, events on the
' opener are cancelled and focus moves to the child. Exceptions are caught and shown on the status
' bar instead of being thrown.
Imports PublicClass
Namespace MMS
Public Class SYS_TRAN
    Inherits BaseForm
    ''' <summary>
    ''' Read only in the ITEM_PRESSED case, as one condition alongside add mode and a successful
    ''' press of item 1.
    ''' </summary>
    Public sUpdateStr As String
    Public Overrides Sub ItemEvent(FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.Item(FormUID)
        Dim oitem As SAPbouiCOM.Item
        '2014年3月4日 加入模块窗体互斥功能

        If Form_ModuleHas.ContainsKey(pVal.FormUID) Then
            BubbleEvent = False
            SboApplication.Forms.Item(Form_ModuleHas(pVal.FormUID).ToString).Select()
        End If

        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_FORM_LOAD
                    ' Items are added only on the after-load pass, once the form and its item "2"
                    ' exist.
                    If pVal.BeforeAction = False Then
                        Dim Button0 As SAPbouiCOM.Button
                        ' Each button is placed from the one before it. If item "2" has Left 100
                        ' and Width 65, Select gets Left 170 and Width 85, Select1 gets Left 260
                        ' and Width 105, Select2 gets Left 370 and Width 105, and Select3 gets
                        ' Left 495 and Width 100.
                        oitem = oForm.Items.Add("Select", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
                        oitem.Top = oForm.Items.Item("2").Top
                        oitem.Width = oForm.Items.Item("2").Width + 20
                        oitem.Left = oForm.Items.Item("2").Left + (oForm.Items.Item("2").Width) + 5
                        oitem.Height = oForm.Items.Item("2").Height
                        ' The hidden buttons still keep their click handlers below, so showing one
                        ' makes it work at once.
                        oitem.Visible = False
                        Button0 = oitem.Specific
                        Button0.Caption = "选择库存"

                        oitem = oForm.Items.Add("Select1", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
                        oitem.Top = oForm.Items.Item("Select").Top
                        oitem.Width = oForm.Items.Item("Select").Width + 20
                        oitem.Left = oForm.Items.Item("Select").Left + (oForm.Items.Item("Select").Width) + 5
                        oitem.Height = oForm.Items.Item("Select").Height
                        oitem.Visible = False
                        Button0 = oitem.Specific
                        Button0.Caption = "生产收货\退料"

                        oitem = oForm.Items.Add("Select2", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
                        oitem.Top = oForm.Items.Item("Select1").Top
                        oitem.Width = oForm.Items.Item("Select1").Width
                        oitem.Left = oForm.Items.Item("Select1").Left + (oForm.Items.Item("Select1").Width) + 5
                        oitem.Height = oForm.Items.Item("Select1").Height
                        oitem.Visible = False
                        Button0 = oitem.Specific
                        Button0.Caption = "不可分割料"


                        oitem = oForm.Items.Add("Select3", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
                        oitem.Top = oForm.Items.Item("Select2").Top
                        oitem.Width = 100
                        oitem.Left = oForm.Items.Item("Select2").Left + (oForm.Items.Item("Select2").Width) + 20
                        oitem.Height = oForm.Items.Item("Select2").Height
                        ' Select3 is the only one of the four buttons left visible.
                        Button0 = oitem.Specific
                        Button0.Caption = "待转储入库"


                    End If
                Case SAPbouiCOM.BoEventTypes.et_Drag
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    If pVal.ItemUID = "1" And oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE And pVal.BeforeAction = True Then
                    End If
                    ' Each button opens its child only after the click and only in add mode. The
                    ' oForm variable is then reassigned to the new child, so the lines that follow
                    ' set up the child, not this form.
                    If pVal.ItemUID = "Select" And pVal.BeforeAction = False Then
                        If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                            SboApplication.SetStatusBarMessage("请在添加模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            Exit Sub
                        End If
                        oForm = PublicClass.PublicFun.FormCreate(SboApplication, System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("MMS.库存转储_选择.xml"), FormCount, sTitleKeyName)
                        ' Recording the link in both directions lets the check at the top of this
                        ' method find the child from the opener's UID, and lets the opener be
                        ' found from the child's UID.
                        Form_ModuleHas.Add(pVal.FormUID, oForm.UniqueID)
                        Module_FormModuleHas.Add(oForm.UniqueID, pVal.FormUID)

                        ' Preselects the warehouse type combo by its value "A" in the new
                        ' inventory selection form.
                        oForm.Items.Item("WhsType").Specific.Select("A", SAPbouiCOM.BoSearchKey.psk_ByValue)
                    ElseIf pVal.ItemUID = "Select1" And pVal.BeforeAction = False Then
                        If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                            SboApplication.SetStatusBarMessage("请在添加模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            Exit Sub
                        End If
                        oForm = PublicClass.PublicFun.FormCreate(SboApplication, System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("MMS.生产订单_选择.xml"), FormCount, sTitleKeyName)
                        Form_ModuleHas.Add(pVal.FormUID, oForm.UniqueID)
                        Module_FormModuleHas.Add(oForm.UniqueID, pVal.FormUID)
                        ' The ChkLine checkbox is set through late binding on Specific, so its
                        ' type is resolved only at run time.
                        oForm.Items.Item("ChkLine").Specific.checked = True
                    ElseIf pVal.ItemUID = "Select2" And pVal.BeforeAction = False Then
                        If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                            SboApplication.SetStatusBarMessage("请在添加模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            Exit Sub
                        End If
                        oForm = PublicClass.PublicFun.FormCreate(SboApplication, System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("MMS.不可分割料_选择.xml"), FormCount, sTitleKeyName)
                        Form_ModuleHas.Add(pVal.FormUID, oForm.UniqueID)
                        Module_FormModuleHas.Add(oForm.UniqueID, pVal.FormUID)
                        oForm.Items.Item("ChkLine").Specific.checked = True
                    ElseIf pVal.ItemUID = "Select3" And pVal.BeforeAction = False Then
                        If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                            SboApplication.SetStatusBarMessage("请在添加模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            Exit Sub
                        End If
                        oForm = PublicClass.PublicFun.FormCreate(SboApplication, System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("MMS.采购待检仓入库.xml"), FormCount, sTitleKeyName)
                        Form_ModuleHas.Add(pVal.FormUID, oForm.UniqueID)
                        Module_FormModuleHas.Add(oForm.UniqueID, pVal.FormUID)
                        ' The child's user data source "Type" is set to "B" before the user works
                        ' in it.
                        oForm.DataSources.UserDataSources.Item("Type").Value = "B"
                    End If
                Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                    ' This fires only after a successful press of item 1 in add mode with a
                    ' non-empty sUpdateStr.
                    If pVal.ItemUID = "1" And pVal.BeforeAction = False And pVal.ActionSuccess = True And oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE And sUpdateStr <> "" Then

                    End If
            End Select
        Catch ex As Exception
            ' ex.ToString puts the full exception text, stack included, on the status bar and
            ' flags it as an error.
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' Menu events pass through unchanged, because BubbleEvent is left as it was passed in.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

    End Sub
End Class
End Namespace
