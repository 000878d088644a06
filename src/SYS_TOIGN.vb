' Adds a custom button to an SAP Business One form which, when clicked in Add mode, opens a second
' form built from an XML resource embedded in the assembly. ItemEvent places the button once the
' form has loaded and, on click, records the new pairing in two shared dictionaries, one for each
' direction. While a pairing exists for this form, its item events are cancelled and the paired
' form is brought to the front. MenuEvent and RightClickEvent take no action.
Imports PublicClass.PublicFun
Imports SAPbouiCOM
Imports SAPbobsCOM
Imports System.Reflection
Imports System.Xml
Namespace MMS
Public Class SYS_TOIGN
    Inherits BaseForm
    Public iDeleteRow As Integer


    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oform As SAPbouiCOM.Form = SboApplication.Forms.Item(FormUID)
        ' This check runs before the event type is examined, so it applies to every item event on
        ' a form that already has a linked form open.
        If GlobalObject.Form_ModuleHas.ContainsKey(pVal.FormUID) Then
            BubbleEvent = False
            SboApplication.Forms.Item(GlobalObject.Form_ModuleHas.Item(pVal.FormUID).ToString).Select()
        End If
        Try

            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_FORM_LOAD
                    If pVal.BeforeAction = False Then
                        Dim oItem As SAPbouiCOM.Item
                        Dim oButton As SAPbouiCOM.Button

                        '取消按钮"2"右侧第三个位置（前两个为 SYS_OIGN、SYS_ISRE 的按钮）
                        oItem = oform.Items.Add("PROR", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
                        oItem.Top = oform.Items.Item("2").Top
                        oItem.Width = oform.Items.Item("2").Width + 20
                        ' Leaves two slots of the Cancel button's width plus 20 for the earlier
                        ' buttons; e.g. Cancel at Left 100, Width 65 gives 100+65+5+85+5+85+5 =
                        ' 350.
                        oItem.Left = oform.Items.Item("2").Left + oform.Items.Item("2").Width + 5 + oform.Items.Item("2").Width + 20 + 5 + oform.Items.Item("2").Width + 20 + 5
                        oItem.Height = oform.Items.Item("2").Height
                        oButton = oItem.Specific
                        oButton.Caption = "生产退料申请"
                    End If

                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    If pVal.BeforeAction = False Then
                        If pVal.ItemUID = "PROR" Then
                            ' Outside Add mode, only a status message is shown and no form is
                            ' created.
                            If oform.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                                SboApplication.SetStatusBarMessage("请在添加模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                Return
                            End If

                            oform = PublicClass.PublicFun.FormCreate(SboApplication, Assembly.GetExecutingAssembly().GetManifestResourceStream("MMS.生产退料申请清单.xml"), GlobalObject.FormCount, "")
                            ' Dictionary.Add throws on a duplicate key; the catch below reports it
                            ' in the status bar.
                            GlobalObject.Form_ModuleHas.Add(pVal.FormUID, oform.UniqueID)
                            GlobalObject.Module_FormModuleHas.Add(oform.UniqueID, pVal.FormUID)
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
