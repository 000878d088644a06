' Runs an inspection-item form in the SAP Business One client. MenuEvent_FormCreate builds the
' form from an embedded XML layout and applies the user's rights. ItemEvent blocks a save until
' the required fields are filled. Set_FormData resets the form for a new record: it switches to
' add mode and refills the InspeGrop combo with item groups from OITB. It runs when the form is
' created for users who may edit it, and again after the Add menu completes.
Imports PublicClass

Namespace MMS
Public Class MPS_INIS
    Inherits BaseForm


#Region "右键菜单"
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.ActiveForm

        Try
            ' Each branch acts only after the menu action has run; Add and Find are toggled so the
            ' menu matching the current mode stays disabled.
            If (pVal.MenuUID = "1288" Or pVal.MenuUID = "1289" Or pVal.MenuUID = "1290" Or pVal.MenuUID = "1291") And pVal.BeforeAction = False Then
                oForm.EnableMenu("1282", True)
                oForm.EnableMenu("1281", True)
            ElseIf pVal.MenuUID = "1282" And pVal.BeforeAction = False Then '添加
                oForm.EnableMenu("1282", False)
                oForm.EnableMenu("1281", True)
                ' Reloads the group combo for the blank record; Set_FormData also disables Add,
                ' repeating the line above.
                Set_FormData(oForm)
            ElseIf pVal.MenuUID = "1281" And pVal.BeforeAction = False Then '查找
                oForm.EnableMenu("1282", True)
                oForm.EnableMenu("1281", False)
            End If
        Catch ex As Exception
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub
#End Region

#Region "项目信息维护"


    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)


        Dim oForm As SAPbouiCOM.Form

        oForm = SboApplication.Forms.Item(FormUID)


        Try

            ''#Region"事件"
            Select Case pVal.EventType

                Case SAPbouiCOM.BoEventTypes.et_CLICK

                    If pVal.BeforeAction Then
                        ' Checks run only for button 1 in add or update mode, before the action.
                        ' The first failure sets BubbleEvent to False, which cancels the save, and
                        ' then exits, so only one message shows.
                        If pVal.ItemUID = "1" And (oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE Or oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE) Then
                            ' Focus moves to WL_XL before any field is read.
                            oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            If Trim(oForm.Items.Item("InspeCode").Specific.string) = "" Then
                                SboApplication.SetStatusBarMessage("缺少检验项代码. 字段：检验项代码", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If
                            If Trim(oForm.Items.Item("InspeName").Specific.string) = "" Then
                                SboApplication.SetStatusBarMessage("缺少检验项描述. 字段：检验项描述", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If

                            If Trim(oForm.Items.Item("InspeType").Specific.string) = "" Then
                                SboApplication.SetStatusBarMessage("检验类别不能为空！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If

                            ' An empty selection and the value 文字/数值 both count as no type chosen;
                            ' OrElse keeps .value from being read on Nothing.
                            If oForm.Items.Item("FieldType").Specific.selected Is Nothing OrElse Trim(oForm.Items.Item("FieldType").Specific.selected.value) = "文字/数值" Then
                                SboApplication.SetStatusBarMessage("请选择对应参数类型！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If


                        End If
                    End If


            End Select

        Catch ex As Exception
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try

    End Sub

#End Region


    Overloads Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, ByVal docFormXml As String, ByVal bModule As Boolean)

        If pVal.BeforeAction = True Then

            ' All setup happens before the form is shown at the end.
            Dim oForm As SAPbouiCOM.Form = PublicClass.PublicFun.FormCreate(SboApplication, System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(docFormXml), FormCount, "")

            ' Superusers skip the rights lookup. Other users need the right value "F" for MPS_INIS
            ' to edit; otherwise the form opens in OK mode with view-only supported modes.
            If PublicClass.PublicFun.Check_IsSuperUser(SboApplication.Company.UserName, Connection) = False Then

                If PublicClass.PublicFun.Get_FormRight("MPS_INIS", SboApplication.Company.UserName, Connection) = "F" Then
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_All
                    Set_FormData(oForm)
                Else
                    oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_View
                    oForm.SupportedModes += 4
                End If
            Else
                Set_FormData(oForm)
            End If

            oForm.Visible = True
        End If

    End Sub



    Private Sub Set_FormData(oForm As SAPbouiCOM.Form)
        oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE

        oForm.EnableMenu("1282", False)
        Dim sql = " SELECT ItmsGrpCod ,ItmsGrpNam FROM OITB "
        RecordSet = PublicFun.RecordSet(sql, Connection, "")

        ' When no groups are returned, the combo keeps whatever values it already had.
        If RecordSet.Length > 0 Then
            Dim oCombo As SAPbouiCOM.ComboBox = oForm.Items.Item("InspeGrop").Specific
            Dim j As Integer
            ' Count is read once, so removing index 0 that many times empties the list: with three
            ' values, each pass drops the current first until none remain.
            For j = 0 To oCombo.ValidValues.Count - 1
                oCombo.ValidValues.Remove(0, SAPbouiCOM.BoSearchKey.psk_Index)
            Next

            For i = 0 To RecordSet.Length - 1
                ' Column 0 of each row becomes the combo value and column 1 its description,
                ' following the SELECT order.
                oCombo.ValidValues.Add(RecordSet(i)(0), RecordSet(i)(1))
            Next
            oCombo.Select(0, SAPbouiCOM.BoSearchKey.psk_Index)
        End If

    End Sub

End Class
End Namespace
