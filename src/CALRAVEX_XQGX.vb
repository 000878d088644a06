' Handles the expiry-date update document form. A click on DataLoad in add mode opens a separate
' loading form and records the link between the two forms in a pair of lookup tables. A click on
' UpDate in OK mode writes the new expiry date of each checked matrix row onto its batch record,
' then marks those rows and the header as Y, all within one company transaction. Saving is blocked
' once the header status is Y, and the item choose-from-list fills four header fields.
' MenuEvent_FormCreate builds the form from an embedded resource and sets its modes from the
' user's rights, and Set_FormData fills the default date, user and focus.
Imports System.Xml
Imports PublicClass
Imports SAPbobsCOM
Imports SAPbouiCOM

Namespace MMS
Public Class CALRAVEX_XQGX
    Inherits BaseForm
    '自定义类
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        Dim strSQL As String
        Dim oDataRow() As DataRow
        Dim oMat As Matrix
        Dim oDBSource As DBDataSource
        Dim UDTb As DBDataSource
        Dim SQLstr As String
        Dim MatrixUID As String = ""

        oForm = SboApplication.Forms.Item(FormUID)

        Select Case pVal.EventType
            Case SAPbouiCOM.BoEventTypes.et_CLICK '----------------------类型——点击
                Select Case pVal.BeforeAction
                    Case False
                        Select Case pVal.ItemUID
                            Case "DataLoad"
                                ' Loading is only allowed while the document is being added; in
                                ' any other mode the click is cancelled before anything is
                                ' created.
                                If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                                    SboApplication.SetStatusBarMessage("请在添加模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                    BubbleEvent = False '————不传递事件到SAP
                                    Exit Sub
                                End If
                                ' oForm is reassigned here to the newly created loading form, so
                                ' every later line in this branch acts on that form rather than on
                                ' the document.
                                oForm = PublicFun.FormCreate(SboApplication, Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.效期更新_加载.xml"), FormCount, MMS_INIT.sTitleKeyName)

                                ' The two tables map in both directions, from document UID to
                                ' loading form UID and back, so the loading form's UID is enough
                                ' to find and remove both entries.
                                Form_ModuleHas.Add(pVal.FormUID, oForm.UniqueID)
                                Module_FormModuleHas.Add(oForm.UniqueID, pVal.FormUID)
                                SboApplication.SetStatusBarMessage("正在加载数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                ' Clicking the loading form's own DataLoad item starts its load,
                                ' and the status messages around it bracket that call.
                                oForm.Items.Item("DataLoad").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                SboApplication.SetStatusBarMessage("加载完成!", SAPbouiCOM.BoMessageTime.bmt_Short, False)

                            Case "UpDate"
                                ' Updating needs a saved, unchanged document, so any mode other
                                ' than OK mode cancels the click.
                                If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                                    SboApplication.SetStatusBarMessage("请在确定模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                    BubbleEvent = False '————不传递事件到SAP
                                    Exit Sub
                                End If
                                ''---------------判定单据是否已请，已请的单据不能进行后续操作
                                strSQL = "SELECT TOP 1 1 FROM [@SJ_XQGX] WHERE ISNULL(U_Status,'P') = 'Y' AND DocEntry  = '" & Trim(oForm.Items.Item("DocEntry").Specific.String).Replace("'", "''") & "' "
                                oDataRow = PublicFun.Get_DataRow(strSQL, Connection, "")
                                If oDataRow.Length > 0 Then
                                    SboApplication.SetStatusBarMessage("已请的单据不能进行次操作，操作终止!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                    BubbleEvent = False '————不传递事件到SAP
                                    Exit Sub
                                End If
                                PublicFun.SetCompany(True, SboApplication, SboCompany)
                                Dim msgError As String = ""
                                Dim bError As Boolean = False
                                ' One batch-details service and one parameter object are reused
                                ' for every row, and only the parameter's DocEntry changes from
                                ' row to row.
                                Dim oComService As SAPbobsCOM.CompanyService = SboCompany.GetCompanyService()
                                Dim oBatchNumService As BatchNumberDetailsService = oComService.GetBusinessService(SAPbobsCOM.ServiceTypes.BatchNumberDetailsService)
                                Dim oBatchNumParam As BatchNumberDetailParams = oBatchNumService.GetDataInterface(BatchNumberDetailsServiceDataInterfaces.bndsBatchNumberDetailParams)
                                Dim oBatNum As BatchNumberDetail
                                SboApplication.SetStatusBarMessage("开始更新效期，请稍等……!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                oMat = oForm.Items.Item("Mat1").Specific
                                SQLstr = ""
                                Try
                                ' Every batch update and both status statements run inside this
                                ' transaction, so an exception or the early exit below leaves it
                                ' open and the Finally block rolls it back.
                                SboCompany.StartTransaction()
                                For i = 1 To oMat.VisualRowCount Step 1
                                    SboApplication.SetStatusBarMessage("正在更新产品效期间……! 进度[" & i.ToString & "/" & oMat.VisualRowCount.ToString & "]", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                    ' A row is processed only when its Checked box is ticked and a
                                    ' new expiry date has been entered; other rows are skipped and
                                    ' keep their status.
                                    If Trim(oMat.Columns.Item("Checked").Cells.Item(i).Specific.Checked) = True And Trim(oMat.Columns.Item("PExpDate").Cells.Item(i).Specific.String) <> "" Then
                                        '更新批次库存效期
                                        oBatchNumParam.DocEntry = CInt(Trim(oMat.Columns.Item("AbsEntry").Cells.Item(i).Specific.String))
                                        oBatNum = oBatchNumService.Get(oBatchNumParam)
                                        oBatNum.ExpirationDate = oMat.Columns.Item("PExpDate").Cells.Item(i).Specific.String
                                        ' Each batch is saved one row at a time inside a company
                                        ' transaction, committed only after the status flags are
                                        ' set.
                                        oBatchNumService.Update(oBatNum)
                                        ' Collects each updated row's LineId as a quoted item
                                        ' followed by a comma, giving '1','3', after rows 1 and 3
                                        ' are updated.
                                        SQLstr = SQLstr & "'" & Trim(oMat.Columns.Item("LineId").Cells.Item(i).Specific.String).Replace("'", "''") & "',"
                                    End If
                                Next
                                    ' No qualifying row means nothing was collected, and leaving
                                    ' here still passes through Finally, although no batch was
                                    ' changed.
                                    If SQLstr = "" Then
                                        SboApplication.SetStatusBarMessage("请选中一行有效数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                        BubbleEvent = False
                                        Exit Sub
                                    End If
                                    ' The trailing comma is closed by an empty literal, so the
                                    ' example list becomes IN ('1','3',''), and only the updated
                                    ' lines are marked Y.
                                    SQLstr = " update [@SJ_XQGX1] set u_status = 'Y' where docentry = '" & Trim(oForm.Items.Item("DocEntry").Specific.String).Replace("'", "''") & "' and LineId in   (" & SQLstr & "'')"
                                    PublicFun.RecordSet(SQLstr, Connection, "")
                                    ' The header is marked Y as well, which is the value the check
                                    ' above and the save guard below look for.
                                    SQLstr = "update [@SJ_XQGX] set u_status = 'Y' WHERE docentry  = '" & Trim(oForm.Items.Item("DocEntry").Specific.String).Replace("'", "''") & "'"
                                    PublicFun.RecordSet(SQLstr, Connection, "")
                                    ' Commit happens only after both status updates succeed, which
                                    ' ties the batch dates and the flags together.
                                    SboCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit)
                                    SboApplication.SetStatusBarMessage("更新成功!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                Catch ex As Exception
                                    SboApplication.SetStatusBarMessage("Err - " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                Finally
                                    ' After a successful commit the company is no longer in a
                                    ' transaction, so this rollback runs only after an error or
                                    ' the early exit.
                                    If SboCompany.InTransaction Then
                                        SboCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                                    End If
                                End Try
                            Case Else
                        End Select
                    Case True
                        Select Case pVal.ItemUID
                            Case "1"        '——————保存新增
                                ' Runs before the save reaches SAP, so a header whose status combo
                                ' shows Y cannot be saved again.
                                If Trim(oForm.Items.Item("Status").Specific.Selected.Value) = "Y" Then
                                    SboApplication.SetStatusBarMessage("已请单据不允许更新!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                    BubbleEvent = False '————————不传递事件到SAP
                                    Exit Sub
                                End If
                            Case Else
                        End Select
                End Select
            Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST   '----------------类型——选择来自列表
                ' Each field is filled in its own Try so that a failure on one does not stop the
                ' others; the OriginOf field takes the chosen item's U_OriginOf value.
                If pVal.BeforeAction = False And pVal.ItemUID = "ItemCode" Then
                    Try
                        oForm.Items.Item("ItemCode").Specific.String = PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "ItemCode", 0)
                    Catch ex As Exception
                    End Try
                    Try
                        oForm.Items.Item("ItemName").Specific.String = PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "ItemName", 0)
                    Catch ex As Exception
                    End Try
                    Try
                        oForm.Items.Item("Spec").Specific.String = PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Spec", 0)
                    Catch ex As Exception
                    End Try
                    Try
                        oForm.Items.Item("OriginOf").Specific.String = PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_OriginOf", 0)
                    Catch ex As Exception
                    End Try
                End If
        End Select
    End Sub

    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        oForm = SboApplication.Forms.ActiveForm

        Try
            ' Every branch acts only after SAP has handled the menu, and any of these four menus
            ' returns the form to its first pane.
            If (pVal.MenuUID = "1288" Or pVal.MenuUID = "1289" Or pVal.MenuUID = "1290" Or pVal.MenuUID = "1291") And pVal.BeforeAction = False Then
                oForm.EnableMenu("1282", True)
                oForm.EnableMenu("1281", True)
                oForm.PaneLevel = 1
            ElseIf (pVal.MenuUID = "1282") And pVal.BeforeAction = False Then
                oForm.EnableMenu("1282", False)
                oForm.EnableMenu("1281", True)
                Try
                    Set_FormData(oForm)
                Catch ex As Exception
                    SboApplication.SetStatusBarMessage("出错了，请重新打开当前窗体!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                End Try
            ElseIf (pVal.MenuUID = "1281") And pVal.BeforeAction = False Then
                oForm.EnableMenu("1282", True)
                oForm.EnableMenu("1281", False)
            End If
        Catch ex As Exception
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub
    '--------加载xml
    Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, ByVal docFormXml As String, ByVal bModule As Boolean)
        Dim oXml As New XmlDocument
        Dim oForm As SAPbouiCOM.Form

        ' Work is done only in the before-action pass, so the form is built once for each menu
        ' choice.
        If pVal.BeforeAction = True Then
            oForm = PublicFun.FormCreate(SboApplication, Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(docFormXml), FormCount, "")
            '是否为管理员
            If PublicFun.Check_IsSuperUser(SboApplication.Company.UserName, Connection) = False Then
                ' Non-administrators with right F get a fully editable, initialized form; any
                ' other right opens the form in OK mode restricted to view, with 4 added to the
                ' allowed modes.
                If PublicFun.Get_FormRight("CALRAVEX_XQGX", SboApplication.Company.UserName, Connection) = "F" Then
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_All
                    Set_FormData(oForm)
                Else
                    oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_View
                    oForm.SupportedModes += 4
                End If
            Else
                ' Administrators skip the rights lookup and always get the initialized form with
                ' its default modes.
                Set_FormData(oForm)
            End If
            oForm.Visible = True
        End If
    End Sub

    '初始化参数
    Private Sub Set_FormData(oForm As SAPbouiCOM.Form)
        Try
            ' Freezing batches the screen updates; Finally unfreezes and shows the form even if an
            ' item below is missing, and such errors are ignored.
            oForm.Freeze(True)
            ' The current date goes in as yyyyMMdd text.
            oForm.Items.Item("DocDate").Specific.String = DateTime.Now.ToString("yyyyMMdd")
            oForm.Items.Item("DocUser").Specific.String = Trim(SboApplication.Company.UserName)
            ' Clicking ItemCode leaves the cursor on the item field, ready for the
            ' choose-from-list.
            oForm.Items.Item("ItemCode").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
        Catch ex As Exception
        Finally
            oForm.Freeze(False)
            oForm.Visible = True
        End Try
    End Sub

End Class
End Namespace
