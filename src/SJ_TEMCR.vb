' Drives a temporary credit limit form stored in @SJ_TEMCR. When Approval is clicked, the limit
' and date range are copied onto the customer's OCRD record, the document is marked status '2' and
' the form is locked. Menu handling switches the add and find menus and refills defaults on Add.
' Creating the form applies the same defaults, then limits modes by the user's form right.
' ItemEvent first yields to any child form registered for this form in Form_ModuleHas.
Imports System.Data.SqlClient
Imports PublicClass.PublicFun
Namespace MMS
Public Class SJ_TEMCR
    Inherits BaseForm
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        Dim oMat As SAPbouiCOM.Matrix
        Dim SqlStr, sqlstr1, sqlstr2, SqlStr3 As String

        SqlStr = ""
        sqlstr1 = ""
        sqlstr2 = ""
        SqlStr3 = ""

        oForm = SboApplication.Forms.Item(FormUID)

        ' While a child form is registered against this form, every event is cancelled and the
        ' child is brought forward. Nothing on this form responds until that child closes.
        If Form_ModuleHas.ContainsKey(pVal.FormUID) Then
            BubbleEvent = False
            SboApplication.Forms.Item(Form_ModuleHas.Item(pVal.FormUID).ToString).Select()
            Exit Sub
        End If

        Select Case pVal.EventType
            Case SAPbouiCOM.BoEventTypes.et_CLICK
                If pVal.BeforeAction = False Then
                    ' Approval works only on a saved record in OK mode, with both a limit and a
                    ' customer entered. Each failed check shows a status message and exits.
                    If pVal.ItemUID = "Approval" Then
                        If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                            SboApplication.SetStatusBarMessage("请在确定模式下操作！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            oForm.Freeze(False)
                            Exit Sub
                        End If
                        If Trim(CStr(oForm.Items.Item("Temcrel").Specific.String)) = "" Then
                            SboApplication.SetStatusBarMessage("临时授信额度不能为空，请检查！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            oForm.Freeze(False)
                            Exit Sub
                        End If
                        If Trim(CStr(oForm.Items.Item("CardCode").Specific.String)) = "" Then
                            SboApplication.SetStatusBarMessage("客户编号不能为空，请检查！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            oForm.Freeze(False)
                            Exit Sub
                        End If
                        ' With an empty DocEntry the click does nothing. With a DocEntry already
                        ' at status '2', a message blocks a second approval.
                        If Trim(CStr(oForm.Items.Item("DocEntry").Specific.string)) <> "" Then
                            SqlStr = "SELECT TOP 1 DocEntry FROM [@SJ_TEMCR] WHERE  U_Status='2' and DocEntry ='" & SqlText(Trim(CStr(oForm.Items.Item("DocEntry").Specific.string))) & "' "
                            RecordSet = Get_DataRow(SqlStr, Connection, "")
                            If RecordSet.Length > 0 Then
                                SboApplication.MessageBox("状态已批准，不能重复操作!", 5, True)
                                BubbleEvent = False
                                oForm.Freeze(False)
                                Exit Sub
                            Else
                                SqlStr = "update [@SJ_TEMCR]  set U_Status = '2' where DocEntry = '" & SqlText(Trim(CStr(oForm.Items.Item("DocEntry").Specific.string))) & "' "

                                ' CDbl throws on a limit that isn't numeric. This method has no
                                ' handler, so the exception leaves the method before anything is
                                ' written; the status is set only after the customer update.
                                sqlstr1 = "update ocrd set CreditLine=" & CDbl(oForm.Items.Item("Temcrel").Specific.String) & ",U_BDate='" & _
                                          SqlText(Trim(CStr(oForm.Items.Item("BDate").Specific.String))) & "',U_EDate='" & SqlText(Trim(CStr(oForm.Items.Item("EDate").Specific.String))) & "' where CardCode='" & SqlText(Trim(CStr(oForm.Items.Item("CardCode").Specific.string))) & "'"
                                ' The customer's credit line and validity dates are written first.
                                ' The status update runs afterwards, on the next statement.
                                RecordSet = PublicClass.PublicFun.RecordSet(sqlstr1, Connection, "")
                                RecordSet = Get_DataRow(SqlStr, Connection, "")
                                ' Locking the fields and the save button keeps an approved record
                                ' from being edited on this form.
                                oForm.Items.Item("Approval").Enabled = False
                                oForm.Items.Item("Temcrel").Enabled = False
                                oForm.Items.Item("1").Enabled = False
                                oForm.Items.Item("CardCode").Enabled = False
                                oForm.Items.Item("CardName").Enabled = False
                                oForm.Items.Item("BDate").Enabled = False
                                oForm.Items.Item("EDate").Enabled = False
                                oForm.Items.Item("ApyRe").Enabled = False
                                oForm.Items.Item("Reason").Enabled = False
                                oForm.Items.Item("Comment").Enabled = False
                            End If
                        End If
                    End If
                Else
                    ' Covers the save button before the action runs. Clearing BubbleEvent stops
                    ' the add or update from happening.
                    If pVal.BeforeAction = True Then
                        ' A customer code is required before the record is saved in add or update
                        ' mode.
                        If pVal.ItemUID = "1" And (oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Or oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE) Then
                            ' Freeze is undone on both the failing and the passing path, so the
                            ' form never stays frozen.
                            oForm.Freeze(True)
                            If Trim(CStr(oForm.Items.Item("CardCode").Specific.String)) = "" Then
                                SboApplication.SetStatusBarMessage("请选择授信客户代码!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                oForm.Freeze(False)
                                Exit Sub
                            End If

                            oForm.Freeze(False)
                        End If
                    End If
                End If
            Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                ' The chosen value comes from column 0 of the selection. The customer name is then
                ' looked up again from the code now in the field.
                If pVal.BeforeAction = False Then
                    If pVal.ItemUID = "CardCode" Then
                        Try
                            oForm.Items.Item("CardCode").Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CardCode", 0)
                        Catch ex As Exception
                        End Try
                        ' Each step has its own handler, so a failed name lookup still keeps the
                        ' selected code.
                        Try
                            oForm.Items.Item("CardName").Specific.string = Get_CardName(oForm.Items.Item("CardCode").Specific.string, Connection)

                        Catch ex As Exception

                        End Try

                        oForm.Refresh()
                    End If
                End If
        End Select
    End Sub

    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        oForm = SboApplication.Forms.ActiveForm
        Try
            ' Acts on the active form after each menu action. Menus 1288 to 1291 re-enable both
            ' add and find, and add and find each disable themselves while enabling the other.
            If (pVal.MenuUID = "1288" Or pVal.MenuUID = "1289" Or pVal.MenuUID = "1290" Or pVal.MenuUID = "1291") And pVal.BeforeAction = False Then
                oForm.EnableMenu("1282", True) '添加
                oForm.EnableMenu("1281", True) '查找
            ElseIf pVal.MenuUID = "1282" And pVal.BeforeAction = False Then
                oForm.EnableMenu("1282", False) '添加
                oForm.EnableMenu("1281", True) '查找
                ' Entering Add mode refills the creation date and user, so a new record starts
                ' with current defaults.
                Me.Set_FormData(oForm)
            ElseIf pVal.MenuUID = "1281" And pVal.BeforeAction = False Then
                oForm.EnableMenu("1282", True) '添加
                oForm.EnableMenu("1281", False) '查找
            End If

        Catch ex As Exception
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, ByVal docFormXml As String, ByVal bModule As Boolean)
        Dim oForm As SAPbouiCOM.Form
        ' Everything happens before the menu action, and the form stays hidden until its mode and
        ' supported modes are set.
        If pVal.BeforeAction = True Then
            oForm = Get_FormCreate(SboApplication, docFormXml, FormCount, Connection)
            ' Set_FormData switches the form to Add mode, so it runs before the rights check.
            Set_FormData(oForm)

            ' Superusers keep the form's default modes. For other users, only a right of "F"
            ' allows all modes. Any other right forces OK mode with view support plus flag 4.
            If Check_IsSuperUser(SboApplication.Company.UserName, Connection) = False Then
                If Get_FormRight(DocFormTypeID, SboApplication.Company.UserName, Connection) = "F" Then
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_All
                Else
                    oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_View
                    oForm.SupportedModes += 4
                End If
            Else

            End If

            oForm.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' Puts the form in Add mode and disables the add menu, since the form is already adding. It
    ''' then writes the current date and user into U_DocDate and U_DocUser.
    ''' </summary>
    Private Sub Set_FormData(ByVal oForm As SAPbouiCOM.Form)
        Dim dateStr, SboUser As String '1.创建时间2.当前登录用户SBo_Users
        oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE
        oForm.EnableMenu("1282", False) '添加

        ' The date comes from Get_NowDate through the shared connection rather than from the local
        ' clock.
        dateStr = Get_NowDate(Connection)
        SboUser = SboApplication.Company.UserName
        Call Set_ItemValue_DBS("U_DocDate", oForm, dateStr, "@SJ_TEMCR", "WL_XL")
        Call Set_ItemValue_DBS("U_DocUser", oForm, SboUser, "@SJ_TEMCR", "WL_XL")
    End Sub

    Public Sub LayoutKeyInfo(ByRef BOInfo As SAPbouiCOM.LayoutKeyInfo, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        oForm = SboApplication.Forms.ActiveForm

        ' The active form's DocEntry becomes the layout key, so a print or preview is bound to the
        ' record on screen.
        BOInfo.LayoutKey = oForm.Items.Item("DocEntry").Specific.string
    End Sub

    ''' <summary>
    ''' Nothing or DBNull becomes an empty string, and single quotes are doubled so the text fits
    ''' inside a quoted SQL literal.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As Object) As String
        If value Is Nothing OrElse IsDBNull(value) Then Return ""
        Return Replace(CStr(value), "'", "''")
    End Function
End Class
End Namespace
