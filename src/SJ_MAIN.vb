' Drives the maintenance document form bound to @SJ_MMSMAIN, with its lines in @SJ_MMSMAIN1.
' MenuEvent_FormCreate opens the form, applying user rights and the defaults from Set_FormData.
' The Copy button opens the selection dialog and links the two forms through Form_ModuleHas and
' Module_FormModuleHas; while that link exists, item events on this form are redirected to the
' dialog. App and Cancel set U_WddStatus to P or C and save, and App also writes each line's
' BYDate back to its source line as U_EndDate. FormDataEvent and App_ItemStatus then lock the form
' for those statuses.
Imports PublicClass

Namespace MMS
Public Class SJ_MAIN
    Inherits BaseForm

    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.Item(FormUID)
        ' While a dialog opened by Copy is registered for this form, the event is refused and
        ' focus moves to the dialog; the Select Case below still runs for the same event.
        If Form_ModuleHas.ContainsKey(pVal.FormUID) Then
            BubbleEvent = False
            SboApplication.Forms.Item(Form_ModuleHas(pVal.FormUID).ToString).Select()
        End If
        Try
            Select Case pVal.EventType
                ' Clicking the link arrow on a Code cell opens that equipment's master-data UDO
                ' form, but only if the code exists in @SJ_MMSWCGP.
                Case SAPbouiCOM.BoEventTypes.et_MATRIX_LINK_PRESSED
                    If pVal.BeforeAction = False Then
                        Dim oMatrix As SAPbouiCOM.Matrix = oForm.Items.Item("Mat1").Specific
                        Dim sSql As String
                        If pVal.ColUID = "Code" And pVal.ItemUID = "Mat1" Then
                            If oMatrix.Columns.Item("Code").Cells.Item(pVal.Row).Specific.string <> "" Then
                                sSql = " select t1.Code  " & vbNewLine &
                                " from [@SJ_MMSWCGP] t1 " & vbNewLine &
                                " where t1.Code = '" & Replace(oMatrix.Columns.Item("Code").Cells.Item(pVal.Row).Specific.string, "'", "''") & "'"
                                RecordSet = PublicFun.RecordSet(sSql, Connection)
                                If RecordSet.Length > 0 Then
                                    oForm = PublicFun.FormCreate_MasterUDO(SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.资源.xml"), RecordSet(0)(0), FormCount, "Code")
                                    oForm.Visible = True
                                End If
                            End If
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    If pVal.BeforeAction Then
                        ' Before the standard add/update button acts, the lines go through
                        ' Menu_Del_MatErrRow with U_BYContent as the column to check; if a single
                        ' visible line remains with empty content, the save is cancelled.
                        If pVal.ItemUID = "1" And (oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Or oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE) Then
                            oForm.Freeze(True)
                            Call Menu_Del_MatErrRow("Mat1", "@SJ_MMSMAIN1", oForm, "U_BYContent")
                            Dim oMatrix As SAPbouiCOM.Matrix = oForm.Items.Item("Mat1").Specific
                            If oMatrix.VisualRowCount = 1 And oMatrix.Columns.Item("BYContent").Cells.Item(1).Specific.string = "" Then
                                SboApplication.SetStatusBarMessage("不允许添加空数据!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                oForm.Freeze(False)
                                Return
                            End If
                            oForm.Freeze(False)
                        End If
                    Else
                        If pVal.ItemUID = "Copy" Then
                            ' Code is read before oForm is reassigned to the new dialog, then
                            ' copied into the dialog's Code field as its first filter.
                            Dim sOldEntry As String = Trim(oForm.Items.Item("Code").Specific.string)
                            oForm = PublicFun.FormCreate(SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.保养内容_选择.xml"), FormCount)
                            ' Both maps are needed: this form uses Form_ModuleHas to redirect to
                            ' the dialog, and the dialog uses Module_FormModuleHas to find this
                            ' form on Select and to clean up on close.
                            Form_ModuleHas.Add(pVal.FormUID, oForm.UniqueID)
                            Module_FormModuleHas.Add(oForm.UniqueID, pVal.FormUID)
                            oForm.Items.Item("Code").Specific.String = sOldEntry
                        ElseIf pVal.ItemUID = "App" Then
                            ' Approval requires the record to be saved and unchanged (OK mode) and
                            ' its status to be neither P nor C.
                            If Not oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                                SboApplication.SetStatusBarMessage("请在确定模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                BubbleEvent = False
                                Return
                            End If
                            Dim oDBS_Head As SAPbouiCOM.DBDataSource
                            oDBS_Head = oForm.DataSources.DBDataSources.Item("@SJ_MMSMAIN")
                            If Trim(oDBS_Head.GetValue("U_WddStatus", 0)) = "P" Then
                                SboApplication.SetStatusBarMessage("保养登记单已生成,无法执行此操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                BubbleEvent = False
                                Return
                            ElseIf Trim(oDBS_Head.GetValue("U_WddStatus", 0)) = "C" Then
                                SboApplication.SetStatusBarMessage("保养登记单已取消,无法执行此操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                BubbleEvent = False
                                Return
                            End If
                            oForm.Freeze(True)
                            ' The status is written into the header data source first; the save
                            ' triggered further down persists it.
                            Call Set_ItemValue_DBS("U_WddStatus", oForm, "P", "@SJ_MMSMAIN", "WL_XL")
                            ' Sets U_EndDate on each source line that matches a document line by
                            ' Code and by LineId = U_VisOrder, which the selection dialog filled
                            ' from LineId; the value read from the DocNum item is compared with
                            ' t0.DocEntry.
                            Dim sSql As String = "	update [@SJ_MMSWCGP2] set U_EndDate =t1.U_BYDate  " & vbNewLine &
                            "	from [@SJ_MMSMAIN] t0 left join [@SJ_MMSMAIN1] t1 on t0.DocEntry=t1.DocEntry  " & vbNewLine &
                            "	left join [@SJ_MMSWCGP2] t2 on t1.U_Code=t2.Code and t1.U_VisOrder=t2.LineId " & vbNewLine &
                            "	where t0.DocEntry = '" & Replace(oForm.Items.Item("DocNum").Specific.string, "'", "''") & "' "
                            Call Get_DataRow(sSql, Connection)
                            ' Clicking WL_XL, switching to update mode and pressing item 1 saves
                            ' the new status; the items are then locked and the action buttons
                            ' hidden, matching what FormDataEvent does for P.
                            oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                            oForm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            oForm.Items.Item("Code").Enabled = False
                            oForm.Items.Item("Name").Enabled = False
                            oForm.Items.Item("Mat1").Enabled = False
                            oForm.Items.Item("App").Visible = False
                            oForm.Items.Item("Cancel").Visible = False
                            oForm.Items.Item("Copy").Visible = False
                            oForm.Freeze(False)
                            SboApplication.MessageBox("保养登记完毕!", 1, "确认")
                        ElseIf pVal.ItemUID = "Cancel" Then
                            ' Cancel performs the same save and lock with status C, but it does
                            ' not require OK mode and leaves U_EndDate unchanged.
                            oForm.Freeze(True)
                            Call Set_ItemValue_DBS("U_WddStatus", oForm, "C", "@SJ_MMSMAIN", "WL_XL")
                            oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                            oForm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            oForm.Items.Item("Code").Enabled = False
                            oForm.Items.Item("Name").Enabled = False
                            oForm.Items.Item("Mat1").Enabled = False
                            oForm.Items.Item("App").Visible = False
                            oForm.Items.Item("Cancel").Visible = False
                            oForm.Items.Item("Copy").Visible = False
                            oForm.Freeze(False)
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                    If Not pVal.BeforeAction Then
                        '设备代码&名称选择器
                        If pVal.ItemUID = "Code" Then
                            ' Code and Name are set in separate Try blocks, so a failure reading
                            ' one column still lets the other be filled.
                            Try
                                oForm.Items.Item("Code").Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Code", 0)
                            Catch ex As Exception

                            End Try
                            Try
                                oForm.Items.Item("Name").Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Name", 0)
                            Catch ex As Exception

                            End Try
                        End If
                    End If
            End Select
        Catch ex As Exception
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.ActiveForm
        Try
            ' After menu 1282 the form is reset to the current date and user, its items are
            ' unlocked, and Copy is shown in place of App.
            If pVal.MenuUID = "1282" And pVal.BeforeAction = False Then
                oForm.Freeze(True)
                Call Set_FormData(oForm)
                Call App_ItemStatus(True, oForm)
                oForm.Items.Item("Copy").Visible = True
                oForm.Items.Item("App").Visible = False
                oForm.Freeze(False)
            End If
        Catch ex As Exception
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, ByVal docFormXml As String, ByVal bModule As Boolean)
        Dim oForm As SAPbouiCOM.Form
        Dim fileXML As New Xml.XmlDocument

        ' The form is built only in the before-action phase; users who are not superusers and lack
        ' right F get OK mode and a fixed set of supported modes instead of afm_All.
        If pVal.BeforeAction Then
            oForm = PublicFun.FormCreate(SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(docFormXml), FormCount)
            If Not Check_IsSuperUser(SboApplication.Company.UserName, Connection) Then
                Dim FormAuth As String = PublicFun.Get_FormRight(CurrentSBOFormID, SboApplication.Company.UserName, Connection)
                If FormAuth = "F" Then
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_All
                Else
                    oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
                    oForm.SupportedModes = (4 + 2 + 1)
                End If
            End If

            Call Set_FormData(oForm)

            oForm.Visible = True
        End If


    End Sub

    Private Sub Set_FormData(oForm As SAPbouiCOM.Form)
        ' The date comes from PublicFun.Get_NowDate over the database connection; the matrix is
        ' reset through Menu_Add_MatrixRest, and App stays hidden until FormDataEvent shows it.
        Dim sNowDate As String = PublicFun.Get_NowDate(Connection)
        Dim sUser As String = SboApplication.Company.UserName
        Dim oMatrix As SAPbouiCOM.Matrix = oForm.Items.Item("Mat1").Specific
        oForm.Freeze(True)
        Call Set_ItemValue_DBS("U_DocDate", oForm, sNowDate, "@SJ_MMSMAIN", "WL_XL")
        Call Set_ItemValue_DBS("U_User", oForm, sUser, "@SJ_MMSMAIN", "WL_XL")
        '初始矩阵
        Call Menu_Add_MatrixRest("@SJ_MMSMAIN1", "Mat1", oForm)
        oForm.Items.Item("App").Visible = False
        oMatrix.AutoResizeColumns()
        oForm.Freeze(False)
    End Sub

    Public Sub FormDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean)
        ' After a form data action, status P or C locks the form and hides every action button;
        ' any other status unlocks it and offers App and Cancel, but not Copy.
        If Not BusinessObjectInfo.BeforeAction Then  '添加更新删除后
            Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.Item(BusinessObjectInfo.FormUID)
            If oForm.Items.Item("WddStatus").Specific.selected.value = "P" Or oForm.Items.Item("WddStatus").Specific.selected.value = "C" Then
                Call App_ItemStatus(False, oForm)
                oForm.Items.Item("App").Visible = False
                oForm.Items.Item("Cancel").Visible = False
                oForm.Items.Item("Copy").Visible = False
            Else
                Call App_ItemStatus(True, oForm)
                oForm.Items.Item("App").Visible = True
                oForm.Items.Item("Cancel").Visible = True
                oForm.Items.Item("Copy").Visible = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Enables or disables the header code, name and line matrix together, freezing the form so
    ''' they repaint once.
    ''' </summary>
    Private Sub App_ItemStatus(ByVal bBoolean As Boolean, ByVal oForm As SAPbouiCOM.Form)
        oForm.Freeze(True)
        oForm.Items.Item("Code").Enabled = bBoolean
        oForm.Items.Item("Name").Enabled = bBoolean
        oForm.Items.Item("Mat1").Enabled = bBoolean
        oForm.Freeze(False)
    End Sub
End Class
End Namespace
