' Extends a form with a "Copy" button, added after load unless a settings row has U_SpField5 set
' to 'Y'. In add mode, with a main branch and a customer code entered, the button opens a list
' form from an embedded XML resource, pre-filled with that customer. It then records the link both
' ways in Form_ModuleHas and Module_FormModuleHas. While that link exists, every event on this
' form is cancelled and the list form is brought forward instead.
Namespace MMS
Public Class SYS_ORDR
    Inherits BaseForm
    ''' <summary>
    ''' Row under the last right-click, recorded by RightClickEvent.
    ''' </summary>
    Public iDeleteRow As Integer
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        oForm = SboApplication.Forms.Item(FormUID)
        ' A form with an open list form stays blocked: each of its events is cancelled and focus
        ' moves to the list form until that form closes and removes the entry.
        If Form_ModuleHas.ContainsKey(pVal.FormUID) Then
            BubbleEvent = False
            SboApplication.Forms.Item(Form_ModuleHas(pVal.FormUID).ToString).Select()
            Exit Sub
        End If
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_FORM_LOAD
                    Dim m_strSQL As String
                    m_strSQL = ""
                    m_strSQL = "SELECT ISNULL(U_SpField5,'N') FROM [@SJ_MMSNSET] WHERE ISNULL(U_SpField5,'N') = 'Y'"
                    RecordSet = PublicClass.PublicFun.Get_DataRow(m_strSQL, Connection, "")
                    ' The query returns only 'Y' rows, so the button is added exactly when no such
                    ' row exists.
                    If RecordSet.Length = 0 OrElse Trim(RecordSet(0).Item(0)) = "N" Then
                            If Not pVal.BeforeAction Then
                                Dim oItem As SAPbouiCOM.Item
                                oItem = oForm.Items.Add("Copy", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
                                oItem.Top = oForm.Items.Item("2").Top
                                oItem.Width = oForm.Items.Item("2").Width + 5
                                ' Places the button to the right of item "2" at its left plus
                                ' twice its width plus 40; for example, left 10 and width 65 give
                                ' 180.
                                oItem.Left = oForm.Items.Item("2").Left + oForm.Items.Item("2").Width + 30 + 5 + oForm.Items.Item("2").Width + 5
                                oItem.Height = oForm.Items.Item("2").Height
                                Dim oButton As SAPbouiCOM.Button
                                oButton = oItem.Specific
                                oButton.Caption = "同步销售订单"
                            End If
                    End If

                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    If (pVal.ItemUID = "Copy") And (pVal.BeforeAction = False) Then
                        ' The list form writes into this form's matrix, so the button works only
                        ' in add mode.
                        If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                            SboApplication.SetStatusBarMessage("请在添加模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            BubbleEvent = False
                            Exit Sub
                        End If
                        If oForm.Items.Item("2001").Specific.selected.value = "" Then
                            SboApplication.SetStatusBarMessage("请选择分支!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            BubbleEvent = False
                            Exit Sub
                        End If

                        Dim m_strMainBplSql As String
                        ' A branch whose MainBPL is 'N' is rejected.
                        m_strMainBplSql = " select MainBPL from OBPL t0 where t0.BPLId=" & CInt(oForm.Items.Item("2001").Specific.selected.value) & ""
                        RecordSet = PublicClass.PublicFun.Get_DataRow(m_strMainBplSql, Connection, "")
                        Dim m_strMainBpl As String
                        m_strMainBpl = RecordSet(0).Item(0)
                        If m_strMainBpl = "N" Then
                            SboApplication.SetStatusBarMessage("请重新选择分支!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            BubbleEvent = False
                            Exit Sub
                        End If
                        If oForm.Items.Item("4").Specific.string = "" Then
                            SboApplication.SetStatusBarMessage("请输入客户代码!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            BubbleEvent = False
                            Exit Sub
                        End If

                        Dim m_strCardCode As String
                        m_strCardCode = oForm.Items.Item("4").Specific.string
                        ' The new list form replaces oForm here, so the customer code has to be
                        ' captured first.
                        oForm = PublicClass.PublicFun.FormCreate(SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.销售订单_清单.xml"), FormCount, "")
                        oForm.Items.Item("CardCode").Specific.string = m_strCardCode
                        ' The guard at the top of ItemEvent keeps a second Copy click from
                        ' reaching these Add calls while the pair exists.
                        Form_ModuleHas.Add(pVal.FormUID, oForm.UniqueID)
                        Module_FormModuleHas.Add(oForm.UniqueID, pVal.FormUID)
                    End If
            End Select
        Catch ex As Exception
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
    End Sub

    ''' <summary>
    ''' Records the clicked row and enables menus "1293" and "1292", ignoring any error from the
    ''' menu lookup.
    ''' </summary>
    Public Sub RightClickEvent(ByRef eventInfo As SAPbouiCOM.ContextMenuInfo, ByRef BubbleEvent As Boolean)
        iDeleteRow = eventInfo.Row
        Dim oForm As SAPbouiCOM.Form
        oForm = SboApplication.Forms.ActiveForm
        Try
            SboApplication.Menus.Item("1293").Enabled = True
            SboApplication.Menus.Item("1292").Enabled = True
        Catch ex As Exception
        End Try
        If eventInfo.ItemUID = "38" And eventInfo.BeforeAction = True Then
        End If
    End Sub
    
End Class
End Namespace
