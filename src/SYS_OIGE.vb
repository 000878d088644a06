' Adds a button to the form that opens a selection window, and keeps the form locked while that
' window is registered. When the window is created, its UID and the form's UID are stored in
' Form_ModuleHas (form to window) and Module_FormModuleHas (window to form). While the form has an
' entry, each of its item events is cancelled and focus moves to the window. The FORM_CLOSE
' branches of SYS_LOIGE and SYS_LOIGN remove such entries, which releases the form.
Imports SAPbobsCOM
Imports SAPbouiCOM
Imports PublicClass

Namespace MMS
Public Class SYS_OIGE
    Inherits BaseForm

    Public Sub New()

    End Sub

    Public iDeleteRow As Integer

    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.Item(FormUID)
        ' This check runs before the Select Case. With a window registered, BubbleEvent is set
        ' False and the window is brought to the front, and the Select Case below still runs for
        ' the same event.
        If Form_ModuleHas.ContainsKey(pVal.FormUID) Then
            BubbleEvent = False
            SboApplication.Forms.Item(Form_ModuleHas(pVal.FormUID).ToString).[Select]()
        End If
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_FORM_LOAD
                    If pVal.BeforeAction = False Then
                        Dim oItem As SAPbouiCOM.Item
                        Dim oButton As SAPbouiCOM.Button

                        '发货单上的挂接按钮依次排在取消按钮"2"右侧：本按钮第一，SYS_ISSS 第二，SJ_TOIGE 第三
                        oItem = oForm.Items.Add("Report", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
                        ' Takes the top and height of button 2, is 20 wider than it, and starts 5
                        ' to its right.
                        oItem.Top = oForm.Items.Item("2").Top
                        oItem.Width = oForm.Items.Item("2").Width + 20
                        oItem.Left = oForm.Items.Item("2").Left + oForm.Items.Item("2").Width + 5
                        oItem.Height = oForm.Items.Item("2").Height
                        oButton = oItem.Specific
                        oButton.Caption = "裁切计划单"
                    End If

                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    If Not pVal.BeforeAction Then
                        If pVal.ItemUID = "Report" Then
                            ' A window is created only in add mode. Otherwise a status message is
                            ' shown and nothing is registered.
                            If oForm.Mode = BoFormMode.fm_ADD_MODE Then
                                ' The window layout is read from a resource embedded in this
                                ' assembly and numbered with the shared FormCount.
                                oForm = PublicFun.FormCreate(SboApplication, Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.返修_选择.xml"), FormCount, "")
                                ' Registering both directions lets this form redirect focus to the
                                ' window, and lets the window find this form and its matrix.
                                Form_ModuleHas.Add(pVal.FormUID, oForm.UniqueID)
                                Module_FormModuleHas.Add(oForm.UniqueID, pVal.FormUID)

                            Else
                                SboApplication.SetStatusBarMessage("请在添加模式下操作!", BoMessageTime.bmt_Short, False)
                                Exit Sub
                            End If

                        End If
                    End If



            End Select
        Catch ex As Exception
            SboApplication.SetStatusBarMessage(ex.ToString, BoMessageTime.bmt_Medium, True)
        End Try
    End Sub
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Try


        Catch ex As Exception
            SboApplication.SetStatusBarMessage(ex.ToString, BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    Sub RightClickEvent(ByRef eventInfo As SAPbouiCOM.ContextMenuInfo, ByRef BubbleEvent As Boolean)

    End Sub

End Class
End Namespace
