' Drives a handover document in the SAP Business One UI that moves production quantities from an
' outgoing team to a receiving team. The header is stored in @SJ_MMSWOTR and the lines in
' @SJ_MMSWOTR1. ItemEvent fills choose-from-list fields, opens a production-order picker, and
' checks the add and update saves before they run. On Approve it adds the line quantities into
' @SJ_MMSOURE1 or @SJ_MMSFBAK1 by direct SQL. MenuEvent, MenuEvent_FormCreate and FormDataEvent
' use Set_FormData, App_ItemStatus and SetItemStatus to decide which fields the creator or the
' confirming user may edit. Opening the picker records the form pair in Form_ModuleHas and
' Module_FormModuleHas, and this form stays blocked while its entry remains in Form_ModuleHas.
Imports System.Reflection
Imports System.Xml
Namespace MMS
Public Class MRP_WOTR : Inherits BaseForm
    Public Shared sCardCode As String

#Region "菜单、右键菜单、数据事件处理"

#Region "ItemEvent 事件处理"

    ''' <summary>
    ''' Handles every item event of this form. Any exception raised inside the Select is caught at
    ''' the end and shown in full on the status bar instead of being passed on to SBO.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.Item(FormUID)
        ' While this form has an open production-order picker (registered below), its
        ' events are cancelled and the picker is brought to the front.
        If Form_ModuleHas.ContainsKey(pVal.FormUID) Then
            ' Setting BubbleEvent does not leave the method, so the Select below still runs for
            ' this same event.
            BubbleEvent = False
            ' Form_ModuleHas maps this form's UID to the picker's UniqueID, which is used here to
            ' find and focus the picker.
            SboApplication.Forms.Item(Form_ModuleHas(pVal.FormUID).ToString).Select()
        End If
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                    ' Values are read only after the selection is made. Each target field is
                    ' written in its own empty Try, so if one lookup fails the other field is
                    ' still filled and no error is shown.
                    If pVal.BeforeAction = False Then
                        ' The outgoing team code goes into Shift and its name into TeamName. The
                        ' DataLoad and save checks below depend on Shift.
                        If pVal.ItemUID = "Shift" Then
                            Try
                                oForm.Items.Item("Shift").Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Code", 0)
                            Catch ex As Exception

                            End Try
                            Try
                                oForm.Items.Item("TeamName").Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Name", 0)
                            Catch ex As Exception

                            End Try

                        ElseIf pVal.ItemUID = "AppShift" Then
                            Try
                                ' The receiving team goes into AppShift and AppTeName. The save in
                                ' add mode requires AppShift.
                                oForm.Items.Item("AppShift").Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Code", 0)
                            Catch ex As Exception

                            End Try
                            Try
                                oForm.Items.Item("AppTeName").Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Name", 0)
                            Catch ex As Exception

                            End Try

                        ElseIf pVal.ItemUID = "AppUser" Then
                            Try
                                ' AppUser takes USER_CODE. FormDataEvent later compares it with
                                ' the logged-in user name to decide who may confirm.
                                oForm.Items.Item("AppUser").Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "USER_CODE", 0)
                            Catch ex As Exception

                            End Try
                        ElseIf pVal.ItemUID = "EplCode" Then
                            Try
                                ' The outgoing employee's empID goes into EplCode, which the save
                                ' in add mode requires.
                                oForm.Items.Item("EplCode").Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "empID", 0)
                            Catch ex As Exception

                            End Try
                            Try
                                ' The display name joins lastName and firstName with no separator,
                                ' so lastName "AB" and firstName "CD" give "ABCD".
                                oForm.Items.Item("EplName").Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "lastName", 0) + PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "firstName", 0)
                            Catch ex As Exception

                            End Try
                        ElseIf pVal.ItemUID = "EplCode2" Then
                            Try
                                ' The receiving employee goes into EplCode2 and EplName2. The save
                                ' in update mode requires EplCode2.
                                oForm.Items.Item("EplCode2").Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "empID", 0)
                            Catch ex As Exception

                            End Try
                            Try
                                oForm.Items.Item("EplName2").Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "lastName", 0) + PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "firstName", 0)
                            Catch ex As Exception

                            End Try
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_FORM_RESIZE
                    ' The form is fetched again here, but it is the same form as oForm above.
                    oForm = SboApplication.Forms.Item(FormUID)
                    ' Layout is adjusted only after the resize has happened and only while the
                    ' form is shown.
                    If pVal.BeforeAction = False And oForm.Visible = True Then
                        ' RECT is stretched to frame Mat1 with a 5-pixel margin on the right. For
                        ' example, RECT.Left 10, Mat1.Left 15 and Mat1.Width 600 give a width of
                        ' 15-10+600+5=610, so RECT ends at 620 and Mat1 ends at 615.
                        oForm.Items.Item("RECT").Width = oForm.Items.Item("Mat1").Left - oForm.Items.Item("RECT").Left + oForm.Items.Item("Mat1").Width + 5
                        ' The same approach is used for height with a 10-pixel bottom margin.
                        ' RECT.Top 20, Mat1.Top 30 and Mat1.Height 200 give 220, so RECT ends at
                        ' 240 and Mat1 ends at 230.
                        oForm.Items.Item("RECT").Height = oForm.Items.Item("Mat1").Top - oForm.Items.Item("RECT").Top + oForm.Items.Item("Mat1").Height + 10
                    End If

                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    ' After a click, the code handles DataLoad and Approve. The Else branch
                    ' further down runs before the click and checks saves made with button "1".
                    If pVal.BeforeAction = False Then
                        Dim sSql As String = ""
                        If pVal.ItemUID = "DataLoad" Then
                            ' Rows can be loaded only into a new document, so DataLoad works only
                            ' in add mode.
                            If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                                SboApplication.SetStatusBarMessage("请在添加模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                Exit Sub
                            End If
                            ' IsWX and Shift are captured before oForm is replaced, because the
                            ' next lines copy them into the picker.
                            Dim sIsWX As String = Trim(oForm.Items.Item("IsWX").Specific.Selected.value) '是否委外
                            Dim sShift As String = Trim(oForm.Items.Item("Shift").Specific.string) '班组
                            If sShift = "" Then
                                SboApplication.SetStatusBarMessage("请先选择转出班组!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If
                            ' From here on, oForm refers to the new picker form built from the
                            ' embedded XML resource, not this form.
                            oForm = PublicClass.PublicFun.FormCreate(SboApplication, Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.生产订单_选择.xml"), FormCount, sTitleKeyName)
                            ' Links are stored in both directions, parent to picker and picker to
                            ' parent. The parent-to-picker entry is what blocks this form at the
                            ' top of ItemEvent.
                            Form_ModuleHas.Add(pVal.FormUID, oForm.UniqueID)
                            Module_FormModuleHas.Add(oForm.UniqueID, pVal.FormUID)
                            ' The picker's own IsWX and Shift items are set to the header values
                            ' captured above.
                            oForm.Items.Item("IsWX").Specific.String = sIsWX
                            oForm.Items.Item("Shift").Specific.String = sShift
                        Else
                            If pVal.ItemUID = "Approve" Then
                                ' Approve works only in OK mode, so the SQL below runs against the
                                ' saved document and not against unsaved edits.
                                If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                                    SboApplication.SetStatusBarMessage("请在确定模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                    BubbleEvent = False
                                    Exit Sub
                                End If
                                Dim oDBS_Head As SAPbouiCOM.DBDataSource
                                oDBS_Head = oForm.DataSources.DBDataSources.Item("@SJ_MMSWOTR")
                                ' Based on its messages, status A means already confirmed, C means
                                ' cancelled and R means rejected. Only other statuses, such as P,
                                ' go on to posting.
                                If Trim(oDBS_Head.GetValue("U_Status", 0)) = "A" Then
                                    SboApplication.SetStatusBarMessage("交接单已确认,无法执行此操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                    BubbleEvent = False
                                    Exit Sub
                                ElseIf Trim(oDBS_Head.GetValue("U_Status", 0)) = "C" Then
                                    SboApplication.SetStatusBarMessage("交接单已取消,无法执行此操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                    BubbleEvent = False
                                    Exit Sub
                                ElseIf Trim(oDBS_Head.GetValue("U_Status", 0)) = "R" Then
                                    SboApplication.SetStatusBarMessage("交接单已拒绝,无法执行此操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                    BubbleEvent = False
                                    Exit Sub
                                End If
                                oForm.Freeze(True)
                                ' The header U_ISWX selects the target table. Y posts to
                                ' @SJ_MMSOURE1 and uses only lines with U_Subcont 'Y'. Any other
                                ' value posts to @SJ_MMSFBAK1 and uses lines with U_Subcont 'N'.
                                If Trim(oDBS_Head.GetValue("U_ISWX", 0)) = "Y" Then
                                    ' Each handover line adds its U_Qty to U_JQty on the source
                                    ' line it points to, where U_INDoc matches DocEntry and
                                    ' U_INLine matches LineId. A null U_JQty counts as 0. For
                                    ' example, null plus 5 gives 5, and a later handover of 3
                                    ' gives 8. Lines are used only while the header status is 'P'.
                                    ' The DocNum item's text, with single quotes doubled, selects
                                    ' the header.
                                    sSql = "	update [@SJ_MMSOURE1] set U_JQty = isnull(t0.U_JQty,0)+ t1.U_Qty  " & vbLf &
                                    "	 from [@SJ_MMSOURE1] t0   " & vbLf &
                                    "	left join (select t0.U_Status,t1.U_Subcont,t1.U_Qty,t0.DocEntry,t1.U_INDoc,t1.U_INLine from [@SJ_MMSWOTR] t0 left join [@SJ_MMSWOTR1] t1 on t0.DocEntry = t1.DocEntry)t1 " & vbLf &
                                    "	on t0.DocEntry = t1.U_INDoc and t0.LineId = t1.U_INLine " & vbLf &
                                    "	where t1.DocEntry = '" & Replace(CStr(oForm.Items.Item("DocNum").Specific.string), "'", "''") & "' and t1.U_Status = 'P' and t1.U_Subcont = 'Y'" & vbLf
                                    ' This status update must come after the quantity update in
                                    ' the same batch. Because the quantity update filters on
                                    ' U_Status 'P', setting 'A' first would match no lines. Once
                                    ' the status is 'A', the check above stops the document from
                                    ' being posted twice.
                                    sSql = sSql & " update [@SJ_MMSWOTR] set U_Status = 'A' where DocEntry = '" & Replace(CStr(oForm.Items.Item("DocNum").Specific.string), "'", "''") & "'" & vbLf
                                    PublicClass.PublicFun.Get_DataRow(sSql, Connection, "")
                                Else
                                    sSql = "	update [@SJ_MMSFBAK1] set U_JQty = isnull(t0.U_JQty,0)+ t1.U_Qty  " & vbLf &
                                    "	 from [@SJ_MMSFBAK1] t0   " & vbLf &
                                    "	left join (select t0.U_Status,t1.U_Subcont,t1.U_Qty,t0.DocEntry,t1.U_INDoc,t1.U_INLine from [@SJ_MMSWOTR] t0 left join [@SJ_MMSWOTR1] t1 on t0.DocEntry = t1.DocEntry)t1 " & vbLf &
                                    "	on t0.DocEntry = t1.U_INDoc and t0.LineId = t1.U_INLine " & vbLf &
                                    "	where t1.DocEntry = '" & Replace(CStr(oForm.Items.Item("DocNum").Specific.string), "'", "''") & "' and t1.U_Status = 'P' and t1.U_Subcont = 'N'" & vbLf
                                    ' This has the same order requirement as the subcontract
                                    ' branch: first add the quantities, then mark the header 'A'.
                                    sSql = sSql & " update [@SJ_MMSWOTR] set U_Status = 'A' where DocEntry = '" & Replace(CStr(oForm.Items.Item("DocNum").Specific.string), "'", "''") & "'" & vbLf
                                    PublicClass.PublicFun.Get_DataRow(sSql, Connection, "")
                                End If
                                ' After confirmation the document becomes read-only on screen. The
                                ' matrix is locked and both action buttons are hidden.
                                oForm.Items.Item("Mat1").Enabled = False
                                oForm.Items.Item("Approve").Visible = False
                                oForm.Items.Item("DataLoad").Visible = False
                                oForm.Freeze(False)
                                SboApplication.ActivateMenuItem(1304)
                                SboApplication.MessageBox("确认完毕!", 1, "确认", "", "")
                            End If
                        End If
                    Else
                        ' This runs before button "1" saves a new document. Each failed check sets
                        ' BubbleEvent False, which cancels the save, and reports only the first
                        ' problem found.
                        If pVal.ItemUID = "1" And oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                            ' Rows are pruned with U_ItemCode as the key column before anything is
                            ' counted, so the empty-matrix check sees the rows that remain.
                            PublicClass.PublicFun.Menu_Del_MatErrRow("Mat1", "@SJ_MMSWOTR1", oForm, "U_ItemCode", "", "", "")
                            Dim oMatrix As SAPbouiCOM.Matrix = oForm.Items.Item("Mat1").Specific
                            If oMatrix.VisualRowCount = 0 Then
                                SboApplication.SetStatusBarMessage("不允许添加空数据!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If
                            If Trim(oForm.Items.Item("Shift").Specific.string) = "" Then
                                SboApplication.SetStatusBarMessage("转出班组不能为空!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If
                            If Trim(oForm.Items.Item("TaxDate").Specific.string) = "" Then
                                SboApplication.SetStatusBarMessage("过账日期必填!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If
                            If Trim(oForm.Items.Item("AppUser").Specific.string) = "" Then
                                SboApplication.SetStatusBarMessage("确认人不能为空!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If
                            If Trim(oForm.Items.Item("AppShift").Specific.string) = "" Then
                                SboApplication.SetStatusBarMessage("转入班组不能为空!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If
                            If Trim(oForm.Items.Item("EplCode").Specific.string) = "" Then
                                SboApplication.SetStatusBarMessage("转出员工不能为空!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If
                            ' Each visible row is checked against the header. Any single failing
                            ' row cancels the whole save.
                            If oMatrix.VisualRowCount > 0 Then
                                For i As Integer = 1 To oMatrix.VisualRowCount
                                    ' The header IsWX value is read again on every pass, but it is
                                    ' the same for every row.
                                    Dim sWX As String = Trim(oForm.Items.Item("IsWX").Specific.Selected.value) '是否委外
                                    Dim sWXLine As String
                                    ' The row checkbox is turned into "Y" or "N" so it can be
                                    ' compared with the IsWX combo value. For example, IsWX "Y"
                                    ' with an unchecked row gives "N", which does not match, so
                                    ' the save is cancelled.
                                    If Not CBool(Trim(oMatrix.Columns.Item("Subcont").Cells.Item(i).Specific.checked)) Then
                                        sWXLine = "N"
                                    Else
                                        sWXLine = "Y"
                                    End If

                                    ' A zero outgoing quantity cancels the save, and clicking the
                                    ' cell moves the cursor to the row with the problem.
                                    If CDbl(oMatrix.Columns.Item("OutQty").Cells.Item(i).Specific.string) = 0 Then
                                        SboApplication.SetStatusBarMessage("转出数量不能为空0!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                        oMatrix.Columns.Item("OutQty").Cells.Item(i).Click(SAPbouiCOM.BoCellClickType.ct_Regular, 0)
                                        BubbleEvent = False
                                        Exit Sub
                                    End If

                                    ' Every row must belong to the same outgoing team as the
                                    ' header Shift.
                                    If Trim(oForm.Items.Item("Shift").Specific.string) = Trim(oMatrix.Columns.Item("Shift").Cells.Item(i).Specific.string) Then
                                    Else
                                        SboApplication.SetStatusBarMessage("转出班组与行数据里的班组不一致!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                        BubbleEvent = False
                                        Exit Sub
                                    End If
                                    If sWX = sWXLine Then
                                    Else
                                        SboApplication.SetStatusBarMessage("表头‘是否外协’与行数据里的是否委外不一致!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                        BubbleEvent = False
                                        Exit Sub
                                    End If
                                Next
                            End If

                        ElseIf pVal.ItemUID = "1" And oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE Then
                            ' This runs before an update save, which is the receiving side. Rows
                            ' are pruned the same way as in add mode.
                            PublicClass.PublicFun.Menu_Del_MatErrRow("Mat1", "@SJ_MMSWOTR1", oForm, "U_ItemCode", "", "", "")
                            Dim oDBS_Head As SAPbouiCOM.DBDataSource
                            Dim oMatrix As SAPbouiCOM.Matrix = oForm.Items.Item("Mat1").Specific
                            oDBS_Head = oForm.DataSources.DBDataSources.Add("@SJ_MMSWOTR")
                            If oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE Then
                                ' The receiving side must fill in both DueDate and EplCode2 before
                                ' an update is allowed.
                                If Trim(oForm.Items.Item("DueDate").Specific.string) = "" Then
                                    SboApplication.SetStatusBarMessage("到期日必填!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                    BubbleEvent = False
                                    Exit Sub
                                End If
                                If Trim(oForm.Items.Item("EplCode2").Specific.string) = "" Then
                                    SboApplication.SetStatusBarMessage("接收员工不能为空!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                    BubbleEvent = False
                                    Exit Sub
                                End If
                                If oMatrix.VisualRowCount > 0 Then
                                    For i As Integer = 1 To oMatrix.VisualRowCount
                                        ' Every remaining row needs a receiving quantity that is
                                        ' not zero.
                                        If CDbl(oMatrix.Columns.Item("Qty").Cells.Item(i).Specific.string) = 0 Then
                                            SboApplication.SetStatusBarMessage("接收数量不能为0!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                            oMatrix.Columns.Item("Qty").Cells.Item(i).Click(SAPbouiCOM.BoCellClickType.ct_Regular, 0)
                                            BubbleEvent = False
                                            Exit Sub
                                        End If
                                    Next
                                Else
                                    ' If no rows remain and the status combo shows "A", the
                                    ' receiving fields are locked and the save is allowed to
                                    ' continue.
                                    If oForm.Items.Item("Status").Specific.selected.value = "A" Then
                                        SetItemStatus(False, oForm)
                                    End If
                                End If
                            End If
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                    ' After a new document is added successfully, the form is reset for the next
                    ' entry. Any error during the reset is ignored.
                    If pVal.ItemUID = "1" And pVal.BeforeAction = False And pVal.ActionSuccess = True And oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                        Try
                            Set_FormData(oForm)
                        Catch ex As Exception
                        End Try
                    End If
            End Select
        Catch ex As Exception
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

#End Region


#Region " MenuEvent 事件处理"
    ''' <summary>
    ''' Menu events act on the active form rather than on a form UID, so every branch works on
    ''' whichever form currently has focus.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        oForm = SboApplication.Forms.ActiveForm
        Try
            ' After any of menus 1288 to 1291, menus 1282 and 1281 are enabled again and the form
            ' returns to pane 1.
            If (pVal.MenuUID = "1288" Or pVal.MenuUID = "1289" Or pVal.MenuUID = "1290" Or pVal.MenuUID = "1291") And pVal.BeforeAction = False Then
                oForm.EnableMenu("1282", True)
                oForm.EnableMenu("1281", True)
                oForm.PaneLevel = 1
            ElseIf pVal.MenuUID = "1282" And pVal.BeforeAction = False Then
                oForm.EnableMenu("1282", False)
                oForm.EnableMenu("1281", True)
                oForm.Items.Item("Approve").Visible = False
                Set_FormData(oForm)
                App_ItemStatus(True, oForm)
            ElseIf pVal.MenuUID = "1284" And pVal.BeforeAction = True Then
                ' The prompt is shown in Chinese or English depending on SBOLanguage. If the user
                ' answers yes, the header becomes "C" and the form is saved through button "1",
                ' which runs the update checks above. As a result, cancelling is refused while
                ' DueDate or EplCode2 is empty.
                If PublicClass.PublicFun.Set_MsgBox(SboApplication, SBOLanguage, "确认要取消单据?", "Do you want to delete this record?", "是", "否", "Yes", "No") = True Then
                    Dim oDBS_Head As SAPbouiCOM.DBDataSource
                    '主目录数据绑定
                    oDBS_Head = oForm.DataSources.DBDataSources.Item("@SJ_MMSWOTR")
                    oDBS_Head.SetValue("U_Status", 0, "C")
                    oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                    oForm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                End If
                ' The standard handling of menu 1284 is always suppressed, whatever the answer,
                ' because the cancellation is done by the save above.
                BubbleEvent = False
            ElseIf pVal.MenuUID = "1281" And pVal.BeforeAction = False Then
                ' After menu 1281, the menu state is the reverse of 1282's and Approve is hidden.
                oForm.EnableMenu("1282", True)
                oForm.EnableMenu("1281", False)
                oForm.Items.Item("Approve").Visible = False
            ElseIf pVal.MenuUID = "1292" And pVal.BeforeAction = False Then
                oForm = SboApplication.Forms.ActiveForm
                ' A matrix row is added to Mat1 backed by @SJ_MMSWOTR1, with ItemCode as the key
                ' column.
                PublicClass.PublicFun.Menu_Add_MatrixRow("@SJ_MMSWOTR1", "Mat1", oForm, "ItemCode", "")
            ElseIf pVal.MenuUID = "1293" Then
                If pVal.BeforeAction = False Then
                    If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                        ' Outside add mode, a row deletion is saved at once by clicking "1", so it
                        ' goes through the update checks.
                        oForm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                    End If
                ElseIf pVal.BeforeAction = True Then
                    ' The deletion goes ahead only if the user confirms it. Switching to update
                    ' mode lets the save that follows include the removed row.
                    If PublicClass.PublicFun.Set_MsgBox(SboApplication, SBOLanguage, "确认要删除该行?", "Do you want to delete this record?", "是", "否", "Yes", "No") = True Then
                        If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                            oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                        End If
                    Else
                        BubbleEvent = False
                        Exit Sub
                    End If
                End If
            End If
        Catch ex As Exception
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub
#End Region

#Region " RightClickEvent 事件处理"
    ''' <summary>
    ''' This only looks up the form and leaves BubbleEvent as it is, so context menus behave
    ''' normally.
    ''' </summary>
    Public Sub RightClickEvent(ByRef eventInfo As SAPbouiCOM.ContextMenuInfo, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        oForm = SboApplication.Forms.Item(eventInfo.FormUID)
    End Sub
#End Region

#End Region

    ''' <summary>
    ''' Sets a new document's defaults: a reset matrix, U_DocDate from Get_NowDate on the shared
    ''' Connection, and U_User as the logged-in user. It shows DataLoad, hides Approve and makes
    ''' OutQty editable. It is called on form creation, after menu 1282 and after a successful add.
    ''' </summary>
    Private Sub Set_FormData(ByVal oForm As SAPbouiCOM.Form)
        Dim sNowDate As String = PublicClass.PublicFun.Get_NowDate(Connection)
        Dim sUser As String = SboApplication.Company.UserName
        Dim oMatrix As SAPbouiCOM.Matrix = oForm.Items.Item("Mat1").Specific
        ' Freezing the form batches these changes into a single redraw, and the form is unfrozen
        ' at the end.
        oForm.Freeze(True)
        PublicClass.PublicFun.Menu_Add_MatrixRest("@SJ_MMSWOTR1", "Mat1", oForm)
        PublicClass.PublicFun.Set_ItemValue_DBS("U_DocDate", oForm, sNowDate, "@SJ_MMSWOTR", "WL_XL")
        PublicClass.PublicFun.Set_ItemValue_DBS("U_User", oForm, sUser, "@SJ_MMSWOTR", "WL_XL")
        oForm.Items.Item("Approve").Visible = False
        oForm.Items.Item("DataLoad").Visible = True
        oMatrix.Columns.Item("OutQty").Editable = True
        oMatrix.AutoResizeColumns()
        oForm.Freeze(False)
    End Sub

#Region "MenuEvent 创建窗体"

    ''' <summary>
    ''' Builds the form only before the menu action. Super users and users whose form right for
    ''' "MRP_WOTR" is "F" get every mode and add-mode defaults. Everyone else opens in OK mode with
    ''' view mode plus flag value 4. The form is made visible only at the end, after this setup.
    ''' </summary>
    Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, ByVal docFormXml As String, ByVal bModule As Boolean)
        Dim oForm As SAPbouiCOM.Form
        Dim oXmlDoc As New XmlDocument
        If pVal.BeforeAction = True Then
            '创建窗体
            oForm = PublicClass.PublicFun.FormCreate_AddFields(SboApplication, Assembly.GetExecutingAssembly.GetManifestResourceStream(docFormXml), FormCount, Connection, "", sTitleKeyName)

            If PublicClass.PublicFun.Check_IsSuperUser(SboApplication.Company.UserName, Connection) = False Then
                If PublicClass.PublicFun.Get_FormRight("MRP_WOTR", SboApplication.Company.UserName, Connection) = "F" Then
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


#End Region


    ''' <summary>
    ''' Turns the creator-side fields on or off as a group. Focus is moved to WL_XL first so that
    ''' none of the fields being toggled keeps it.
    ''' </summary>
    Private Sub App_ItemStatus(ByVal bBoolean As Boolean, ByVal oForm As SAPbouiCOM.Form)
        oForm.Freeze(True)
        oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
        oForm.Items.Item("Mat1").Enabled = bBoolean
        oForm.Items.Item("Shift").Enabled = bBoolean
        oForm.Items.Item("AppUser").Enabled = bBoolean
        oForm.Items.Item("AppShift").Enabled = bBoolean
        oForm.Items.Item("EplCode").Enabled = bBoolean
        oForm.Items.Item("EplCode2").Enabled = bBoolean
        oForm.Items.Item("IsWX").Enabled = bBoolean
        oForm.Items.Item("FShift").Enabled = bBoolean
        oForm.Items.Item("Remark").Enabled = bBoolean
        oForm.Items.Item("TaxDate").Enabled = bBoolean
        oForm.Freeze(False)
    End Sub

    ''' <summary>
    ''' Turns the receiving-side fields on or off: Mat1, DueDate and EplCode2. Unlike
    ''' App_ItemStatus, it does not freeze the form.
    ''' </summary>
    Private Sub SetItemStatus(ByVal bBoolean As Boolean, ByVal oForm As SAPbouiCOM.Form)
        oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
        oForm.Items.Item("Mat1").Enabled = bBoolean
        oForm.Items.Item("DueDate").Enabled = bBoolean
        oForm.Items.Item("EplCode2").Enabled = bBoolean
    End Sub


#Region "FormDataEvent"
    ''' <summary>
    ''' Runs after a document is loaded or saved. In OK or update mode it first locks the
    ''' creator-side header fields and the OutQty column. It then opens fields according to the
    ''' status and the logged-in user.
    ''' </summary>
    Public Sub FormDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean)
        If BusinessObjectInfo.BeforeAction = False Then
            Dim oForm As SAPbouiCOM.Form
            oForm = SboApplication.Forms.Item(BusinessObjectInfo.FormUID)
            Dim oMatrix As SAPbouiCOM.Matrix = oForm.Items.Item("Mat1").Specific
            If oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Or oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE Then
                oForm.Items.Item("Shift").Enabled = False
                oForm.Items.Item("AppUser").Enabled = False
                oForm.Items.Item("AppShift").Enabled = False
                oForm.Items.Item("EplCode").Enabled = False
                oForm.Items.Item("IsWX").Enabled = False
                oForm.Items.Item("FShift").Enabled = False
                oForm.Items.Item("TaxDate").Enabled = False
                oMatrix.Columns.Item("OutQty").Editable = False
                ' When the status is P, the AppUser gets Approve and the receiving fields. If the
                ' same person is both AppUser and User, only this first branch applies. Any other
                ' user keeps only the locks above.
                If Trim(oForm.Items.Item("Status").Specific.selected.value) = "P" Then
                    If Trim(SboApplication.Company.UserName) = Trim(oForm.Items.Item("AppUser").Specific.string) Then
                        oForm.Items.Item("Approve").Visible = True
                        oForm.Items.Item("DataLoad").Visible = False
                        ' The order matters because both calls set Mat1. App_ItemStatus(False)
                        ' followed by SetItemStatus(True) leaves the matrix enabled for the
                        ' confirming user.
                        App_ItemStatus(False, oForm)
                        SetItemStatus(True, oForm)
                    ElseIf Trim(SboApplication.Company.UserName) = Trim(oForm.Items.Item("User").Specific.string) Then
                        oForm.Items.Item("Approve").Visible = False
                        ' For the creator the order is reversed, so App_ItemStatus(True) runs
                        ' last. It re-enables the matrix and the header fields that were locked at
                        ' the start of this method.
                        SetItemStatus(False, oForm)
                        App_ItemStatus(True, oForm)
                    End If
                Else
                    ' For any status other than P, every field group is locked and both action
                    ' buttons are hidden.
                    SetItemStatus(False, oForm)
                    App_ItemStatus(False, oForm)
                    oForm.Items.Item("DataLoad").Visible = False
                    oForm.Items.Item("Approve").Visible = False
                End If
            End If
        End If
    End Sub
#End Region

End Class
End Namespace
