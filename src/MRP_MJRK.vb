' Runs a document form whose header is bound to @SJ_MMSMJRK and whose lines are bound to
' @SJ_MMSMJRK1, shown in matrix Mat1. Lines come from two places: a choose-from-list on the
' matrix, or a picker form opened by the DataLoad button. The two forms are linked through
' Form_ModuleHas (this form to the picker) and Module_FormModuleHas (the picker to this form).
' Set_FormData resets a document to its blank state. Confirm and FormDataEvent lock or unlock the
' lines and remark according to the header status.
Imports PublicClass

Namespace MMS
Public Class MRP_MJRK
    Inherits BaseForm
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)

        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.Item(FormUID)

        ' While this form has an open picker child, BubbleEvent is set to False and the child is
        ' brought to the front. The entry is removed when the child closes.
        If Form_ModuleHas.ContainsKey(pVal.FormUID) = True Then
            BubbleEvent = False
            SboApplication.Forms.Item(Form_ModuleHas.Item(pVal.FormUID).ToString).Select()
        End If

        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_MATRIX_LINK_PRESSED
                    ' Handles only the after-action of a link arrow in a matrix. It opens the
                    ' linked object's form for the clicked cell's value.
                    If oForm.Items.Item(pVal.ItemUID).Type = SAPbouiCOM.BoFormItemTypes.it_MATRIX And Not pVal.BeforeAction Then
                        Dim oMatrix As SAPbouiCOM.Matrix = oForm.Items.Item(pVal.ItemUID).Specific
                        Try
                            Try
                                SysInit.LinkForm_Create.LinkForm_Create(oMatrix.Columns.Item(pVal.ColUID).ExtendedObject.LinkedObjectType, oMatrix.Columns.Item(pVal.ColUID).Cells.Item(pVal.Row).Specific.string, FormCount, SboApplication, Connection)
                                ' FormCount is advanced after each created form so that the next
                                ' form gets a different counter.
                                FormCount = FormCount + 1
                            Catch ex As Exception
                                SboApplication.SetStatusBarMessage(ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                            End Try
                        Finally
                            ' The Finally block unfreezes the form even when creating the linked
                            ' form fails.
                            oForm.Freeze(False)
                        End Try
                    End If
                Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                    If pVal.BeforeAction = False Then
                        ' The target is always Mat1 and its line data source, whatever item raised
                        ' the choose-from-list.
                        Dim oMatrix As SAPbouiCOM.Matrix = oForm.Items.Item("Mat1").Specific
                        Dim oDBDS_1 As SAPbouiCOM.DBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_MMSMJRK1")
                        ' Matrix edits are flushed into the data source first; otherwise
                        ' LoadFromDataSource below would overwrite typed values that have not been
                        ' saved.
                        oMatrix.FlushToDataSource()

                        Dim orsData As SAPbouiCOM.DataTable
                        orsData = CObj(pVal).SelectedObjects
                        If orsData.Rows.Count > 0 Then
                            For i As Integer = 0 To orsData.Rows.Count - 1

                                Try
                                    ' Selections are inserted one after another, starting at the
                                    ' clicked row. pVal.Row is 1-based, so picking 3 items on row
                                    ' 2 inserts at indexes 1, 2 and 3.
                                    oDBDS_1.InsertRecord(pVal.Row - 1 + i)
                                    oDBDS_1.SetValue("U_ItemCode", pVal.Row - 1 + i, PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Code", i))
                                    oDBDS_1.SetValue("U_ItemName", pVal.Row - 1 + i, PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Name", i))
                                    ' Quantity defaults to 1. A failure on one selection is
                                    ' swallowed so the remaining selections are still inserted.
                                    oDBDS_1.SetValue("U_Qty", pVal.Row - 1 + i, 1)
                                Catch ex As Exception
                                End Try

                            Next
                        End If
                        ' The matrix is reloaded so the inserted records show.
                        oMatrix.LoadFromDataSource()
                    End If
                Case SAPbouiCOM.BoEventTypes.et_FORM_RESIZE
                    oForm = SboApplication.Forms.Item(FormUID)
                    If pVal.BeforeAction = False And oForm.Visible = True Then
                        ' The RECT frame is stretched to Mat1's right edge plus 5 and bottom edge
                        ' plus 10. Example: RECT.Left 5, Mat1.Left 10, Mat1.Width 600 gives a
                        ' width of 10-5+600+5=610.
                        oForm.Items.Item("RECT").Width = oForm.Items.Item("Mat1").Left - oForm.Items.Item("RECT").Left + oForm.Items.Item("Mat1").Width + 5
                        oForm.Items.Item("RECT").Height = oForm.Items.Item("Mat1").Top - oForm.Items.Item("RECT").Top + oForm.Items.Item("Mat1").Height + 10
                    End If
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    If pVal.BeforeAction = True Then
                        ' Before button 1 saves in add or update mode, Mat1 is passed to
                        ' Menu_Del_MatErrRow keyed on U_ItemCode.
                        If pVal.ItemUID = "1" And (oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Or oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE) Then
                            PublicFun.Menu_Del_MatErrRow("Mat1", "@SJ_MMSMJRK1", oForm, "U_ItemCode", "", "", "")
                        End If
                    ElseIf pVal.ItemUID = "Confirm" And pVal.BeforeAction = False Then
                        ' A status combo value of "Y" blocks a second confirmation; a message box
                        ' is shown and the handler exits.
                        If oForm.Items.Item("Status").Specific.selected.value = "Y" Then
                            SboApplication.MessageBox("单据已批准！")
                            Exit Sub
                        End If
                        Dim oDBDataSource As SAPbouiCOM.DBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_MMSMJRK")
                        ' The form is forced into update mode so that clicking button 1 saves the
                        ' new status instead of only closing. Then the lines and remark are
                        ' locked.
                        oDBDataSource.SetValue("U_Status", 0, "Y")
                        oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                        oForm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                        SetItemStatus(False, oForm)
                    ElseIf pVal.ItemUID = "DataLoad" And pVal.BeforeAction = False Then
                        ' Loading from the picker is allowed only in add mode, because the picker
                        ' replaces every line of the document.
                        If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                            SboApplication.SetStatusBarMessage("请在添加模式下操作!")
                            Exit Sub
                        End If
                        ' The picker form is built from an embedded XML resource. It is registered
                        ' in both maps so that this form redirects focus to it and it can find
                        ' this form again.
                        oForm = PublicFun.FormCreate(SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.工具借出清单.xml"), FormCount, "")
                        Form_ModuleHas.Add(pVal.FormUID, oForm.UniqueID)
                        Module_FormModuleHas.Add(oForm.UniqueID, pVal.FormUID)
                        oForm.Visible = True
                    End If
                Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                    ' After a successful add, the form stays in add mode. Set_FormData prepares
                    ' the next blank document, and its errors are ignored.
                    If pVal.ItemUID = "1" And pVal.BeforeAction = False And pVal.ActionSuccess And oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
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
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

        ' Menu events act on the active form, which is assumed to be this form.
        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.ActiveForm

        Try
            ' Menus 1288–1291 are the standard record navigation menus. After moving to another
            ' record, Add (1282) and Find (1281) are re-enabled and the first pane is shown.
            If (pVal.MenuUID = "1288" Or pVal.MenuUID = "1289" Or pVal.MenuUID = "1290" Or pVal.MenuUID = "1291") And pVal.BeforeAction = False Then
                oForm.EnableMenu("1282", True)
                oForm.EnableMenu("1281", True)
                oForm.PaneLevel = 1
            ElseIf pVal.MenuUID = "1282" And pVal.BeforeAction = False Then
                oForm.EnableMenu("1282", False)
                oForm.EnableMenu("1281", True)
                ' On Add, the Add menu is disabled while in add mode, and the form is reset with
                ' the current date and user.
                Set_FormData(oForm)
            ElseIf pVal.MenuUID = "1281" And pVal.BeforeAction = False Then
                oForm.EnableMenu("1282", True)
                oForm.EnableMenu("1281", False)
            ElseIf pVal.MenuUID = "1292" And pVal.BeforeAction = False Then
                oForm = SboApplication.Forms.ActiveForm
                ' Menu 1292 (add row) appends a blank line to @SJ_MMSMJRK1 through Mat1.
                PublicFun.Menu_Add_MatrixRow("@SJ_MMSMJRK1", "Mat1", oForm, "ItemCode", "")
            ElseIf pVal.MenuUID = "1293" Then
                If Not pVal.BeforeAction Then
                    ' Outside add mode, after the row is removed, button 1 is clicked at once,
                    ' which commits the change.
                    If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                        oForm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                    End If
                ElseIf pVal.BeforeAction Then
                    ' Before a row is deleted, the user confirms in their own language. Yes
                    ' switches a saved document to update mode so that the deletion counts as a
                    ' change. No cancels the menu.
                    If PublicFun.Set_MsgBox(SboApplication, SBOLanguage, "确认要删除该行?", "Do you want to delete this record?", "是", "否", "Yes", "No") = True Then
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
    Public Sub RightClickEvent(ByRef eventInfo As SAPbouiCOM.ContextMenuInfo, ByRef BubbleEvent As Boolean)

        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.Item(eventInfo.FormUID)

    End Sub
    ''' <summary>
    ''' Clears the lines and stamps the header U_DocDate with the current date from the database
    ''' connection and U_DocUser with the logged-in user. The form is frozen during this to avoid
    ''' repaints.
    ''' </summary>
    Private Sub Set_FormData(ByVal oForm As SAPbouiCOM.Form)

        Dim sDocDate As String = PublicFun.Get_NowDate(Connection)
        Dim sUsercode As String = SboApplication.Company.UserName
        oForm.Freeze(True)
        PublicFun.Menu_Add_MatrixRest("@SJ_MMSMJRK1", "Mat1", oForm)
        PublicFun.Set_ItemValue_DBS("U_DocDate", oForm, sDocDate, "@SJ_MMSMJRK", "WL_XL")
        PublicFun.Set_ItemValue_DBS("U_DocUser", oForm, sUsercode, "@SJ_MMSMJRK", "WL_XL")
        Dim oMatrix As SAPbouiCOM.Matrix = oForm.Items.Item("Mat1").Specific
        oMatrix.AutoResizeColumns()
        oForm.Freeze(False)

    End Sub
    Public Shared sCardCode As String
    Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, ByVal docFormXml As String, ByVal bModule As Boolean)

        Dim oXml As New System.Xml.XmlDocument
        ' The form is created during the before-action. Superusers, and other users whose right
        ' for MRP_MJRK is "F", get a prepared editable form. Everyone else gets a view-only form
        ' in OK mode.
        If pVal.BeforeAction = True Then
            Dim oForm As SAPbouiCOM.Form = PublicFun.FormCreate_AddFields(SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(docFormXml), FormCount, Connection, "", MMS_INIT.sTitleKeyName)
            If Not PublicFun.Check_IsSuperUser(SboApplication.Company.UserName, Connection) Then
                If PublicFun.Get_FormRight("MRP_MJRK", SboApplication.Company.UserName, Connection) = "F" Then
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_All
                    Set_FormData(oForm)
                Else
                    oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_View
                End If
            Else
                Set_FormData(oForm)
            End If
            oForm.Visible = True
        End If

    End Sub
    Private Sub App_ItemStatus(ByVal bBoolean As Boolean, ByVal oForm As SAPbouiCOM.Form)

        oForm.Freeze(True)
        ' Focus is first moved to WL_XL, because an item that holds focus cannot be disabled.
        oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
        oForm.Items.Item("Mat1").Enabled = bBoolean
        oForm.Items.Item("Remark").Enabled = bBoolean
        oForm.Freeze(False)

    End Sub
    Private Sub SetItemStatus(ByVal bBoolean As Boolean, ByVal oForm As SAPbouiCOM.Form)

        ' Same as App_ItemStatus without freezing: focus goes to WL_XL, then Mat1 and Remark are
        ' enabled or disabled together.
        oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
        oForm.Items.Item("Mat1").Enabled = bBoolean
        oForm.Items.Item("Remark").Enabled = bBoolean

    End Sub
    Public Sub FormDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean)

        ' After a record loads or saves, the lines are locked for status "Y" and unlocked for "N".
        ' Any other value leaves the current state unchanged.
        If BusinessObjectInfo.BeforeAction = False Then
            Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.Item(BusinessObjectInfo.FormUID)
            If Trim(oForm.Items.Item("Status").Specific.selected.value) = "Y" Then
                SetItemStatus(False, oForm)
            ElseIf Trim(oForm.Items.Item("Status").Specific.selected.value) = "N" Then
                SetItemStatus(True, oForm)
            End If
        End If

    End Sub
End Class
End Namespace
