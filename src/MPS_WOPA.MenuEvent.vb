' Handles menu and right-click events for the MPS_WOPA form, which has a header data source and
' two matrices on separate panes, and sets up new or opened forms. MenuEvent branches on the menu
' UID. Navigation menus check the header status. Pane-2 row commands delete, close or insert
' detail rows: each flushes the matrix into "@SJ_MMSWOPAT", edits records by index, renumbers
' LineId, reloads the matrix and moves the form to update mode. RightClickEvent enables the custom
' row menus only on pane 2, and every MenuEvent call disables them again on exit.
' MenuEvent_FormCreate builds the form from an embedded resource and applies the user's rights
' before calling Set_FormData.
Namespace MMS
Partial Public Class MPS_WOPA
    Inherits BaseForm


#Region "菜单事件"
    ''' <summary>
    ''' Runs both before and after each menu action. BubbleEvent is cleared to stop the standard
    ''' handling, but only where the code sets it.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        ' Acts on whichever form is active when the menu fires, not on a form found by UID.
        Dim oForm As SAPbouiCOM.Form = GlobalObject.SboApplication.Forms.ActiveForm
        Dim oMatrix As SAPbouiCOM.Matrix
        Dim oDBSource As SAPbouiCOM.DBDataSource

        Try
            ' After moving to another record, both menus "1282" and "1281" are enabled. If the
            ' loaded header has U_Status "Y", SetItemStatus is called with False.
            If (pVal.MenuUID = "1288" OrElse pVal.MenuUID = "1289" OrElse pVal.MenuUID = "1290" OrElse pVal.MenuUID = "1291") Then
                If pVal.BeforeAction = False Then
                    oForm.EnableMenu("1282", True)
                    oForm.EnableMenu("1281", True)
                    oDBSource = oForm.DataSources.DBDataSources.Item("@SJ_MMSWOPAH")
                    Try
                        ' Freezes the form while it is changed. The Finally block always unfreezes
                        ' it, even when reading the status throws.
                        oForm.Freeze(True)
                        If Trim(oDBSource.GetValue("U_Status", 0)) = "Y" Then
                            SetItemStatus(False, oForm)
                        End If
                    Catch ex As Exception
                        GlobalObject.SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                    Finally
                        oForm.Freeze(False)
                    End Try
                End If
            ElseIf pVal.MenuUID = "1282" Then
                ' Menus "1282" and "1281" toggle each other: choosing one disables it and enables
                ' the other. "1282" also resets the form through Set_FormData.
                If pVal.BeforeAction = False Then
                    oForm.EnableMenu("1282", False)
                    oForm.EnableMenu("1281", True)
                    Set_FormData(oForm)
                End If
            ElseIf pVal.MenuUID = "1281" Then
                If pVal.BeforeAction = False Then
                    oForm.EnableMenu("1282", True)
                    oForm.EnableMenu("1281", False)
                End If
            ElseIf pVal.MenuUID = "1293" Then '删除行
                ' A user-triggered delete-row event has its standard handling cancelled up front.
                ' The code below removes pane-2 rows itself, so BubbleEvent stays False even after
                ' a manual delete succeeds.
                If pVal.InnerEvent = False Then BubbleEvent = False
                If pVal.BeforeAction = True Then
                    ' A checked menu "4870" is treated as filter mode being active, as the message
                    ' says. Row changes are refused then, because matrix positions could differ
                    ' from record positions.
                    If GlobalObject.SboApplication.Menus.Item("4870").Checked = True Then
                        GlobalObject.SboApplication.SetStatusBarMessage("筛选按钮处于激活状态，请退出筛选模式!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        BubbleEvent = False
                        Exit Sub
                    End If
                    ' On pane 1, deletion is always cancelled. A selected row gets a message, and
                    ' no selection is cancelled silently.
                    If oForm.PaneLevel = 1 Then
                        oMatrix = oForm.Items.Item("Mat1").Specific
                        Dim tmpSel As Integer
                        tmpSel = oMatrix.GetNextSelectedRow(0, SAPbouiCOM.BoOrderType.ot_SelectionOrder)
                        If tmpSel > 0 Then
                            GlobalObject.SboApplication.SetStatusBarMessage("当前明细不允许删除!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        Else
                            BubbleEvent = False
                            Exit Sub
                        End If
                    ElseIf oForm.PaneLevel = 2 Then
                        oMatrix = oForm.Items.Item("Mat2").Specific
                        Dim tmpSel As Integer
                        tmpSel = oMatrix.GetNextSelectedRow(0, SAPbouiCOM.BoOrderType.ot_SelectionOrder)
                        oDBSource = oForm.DataSources.DBDataSources.Item("@SJ_MMSWOPAT")
                        ' The flush comes before reading U_IsApp so that edits typed into the
                        ' matrix are visible in the data source.
                        oMatrix.FlushToDataSource()
                        If tmpSel > 0 Then
                            ' Matrix rows are 1-based and data source records are 0-based, so
                            ' selected row 3 is read from record 2. Rows flagged U_IsApp "Y" may
                            ' only be closed.
                            If Trim(oDBSource.GetValue("U_IsApp", tmpSel - 1)) = "Y" Then
                                GlobalObject.SboApplication.SetStatusBarMessage("当前选中数据已经创建施工单，只能关闭不能删除！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                SetMatrixStatus(oForm)
                                BubbleEvent = False
                                Exit Sub
                            End If
                            oMatrix.DeleteRow(tmpSel)
                            oMatrix.FlushToDataSource()
                            ' Renumbers LineId from 1 to Size so the numbers stay contiguous:
                            ' deleting row 2 of 4 turns LineIds 1,3,4 into 1,2,3.
                            For i As Integer = 0 To oDBSource.Size - 1
                                oDBSource.SetValue("LineId", i, CStr(i + 1))
                            Next
                            oMatrix.LoadFromDataSource()
                            SetMatrixStatus(oForm)
                            ' Switching from OK to update mode marks the form as changed so the
                            ' deletion can be saved.
                            If oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                                oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                            End If
                        Else
                            GlobalObject.SboApplication.SetStatusBarMessage("请选中需要删除的数据！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            SetMatrixStatus(oForm)
                            BubbleEvent = False
                            Exit Sub
                        End If
                    End If
                End If
                '行关闭
            ElseIf pVal.MenuUID = "CancelRow" Then
                ' Row close runs only after the menu action and only on pane 2. It requires OK
                ' mode, so no unsaved edits are mixed into the close.
                If pVal.BeforeAction = False AndAlso oForm.PaneLevel = 2 Then
                    If GlobalObject.SboApplication.Menus.Item("4870").Checked = True Then
                        GlobalObject.SboApplication.SetStatusBarMessage("筛选按钮处于激活状态，请退出筛选模式!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        BubbleEvent = False
                        Exit Sub
                    End If
                    If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                        GlobalObject.SboApplication.SetStatusBarMessage("请在确定模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        SetMatrixStatus(oForm)
                        BubbleEvent = False
                        Exit Sub
                    Else
                        oMatrix = oForm.Items.Item("Mat2").Specific
                        Dim tmpSel As Integer
                        tmpSel = oMatrix.GetNextSelectedRow(0, SAPbouiCOM.BoOrderType.ot_SelectionOrder)
                        oDBSource = oForm.DataSources.DBDataSources.Item("@SJ_MMSWOPAT")
                        oMatrix.FlushToDataSource()
                        ' Closing needs a selected row that has U_IsApp "Y" and a non-empty
                        ' U_DEPTNO. Rows that fail these checks get a message and a
                        ' SetMatrixStatus refresh.
                        If tmpSel > 0 Then
                            If Trim(oDBSource.GetValue("U_IsApp", tmpSel - 1)) = "Y" Then
                                If IIf(IsDBNull(oDBSource.GetValue("U_DEPTNO", tmpSel - 1)), "", Trim(oDBSource.GetValue("U_DEPTNO", tmpSel - 1))) <> "" Then
                                    ' The close flag is written straight into the flushed data
                                    ' source record. The matrix reload below then shows it.
                                    oDBSource.SetValue("U_IsCancel", tmpSel - 1, "Y")
                                    If Trim(oDBSource.GetValue("U_IsCancel", tmpSel - 1)) = "Y" Then
                                        GlobalObject.SboApplication.SetStatusBarMessage("行关闭成功!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                        '关闭施工单
                                        Dim msql As String
                                        ' Sets U_DocStatus to 'B' on the "@SJ_MMSDSPH" document
                                        ' whose DocEntry equals the row's U_DEPTNO. Single quotes
                                        ' in that value are doubled before they are put into the
                                        ' SQL text.
                                        msql = "UPDATE [@SJ_MMSDSPH] SET U_DocStatus = 'B' WHERE DocEntry = '" & Replace(Trim(oDBSource.GetValue("U_DEPTNO", tmpSel - 1)), "'", "''") & "'"
                                        PublicClass.PublicFun.RecordSet(msql, GlobalObject.Connection, "")
                                        GlobalObject.SboApplication.SetStatusBarMessage("施工单【" & Trim(oDBSource.GetValue("U_DEPTNO", tmpSel - 1)) & "】关闭成功!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                    End If
                                    ' After the reload, the form is put in update mode and item
                                    ' "1" is clicked. That click runs item 1's handling while the
                                    ' changed row flag sits in the form.
                                    oMatrix.LoadFromDataSource()
                                    oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                                    oForm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                Else
                                    GlobalObject.SboApplication.SetStatusBarMessage("当前选中行施工单号缺失，请检查!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                    SetMatrixStatus(oForm)
                                    BubbleEvent = False
                                    Exit Sub
                                End If
                            Else
                                GlobalObject.SboApplication.SetStatusBarMessage("当前选中行未创建施工单，可直接删除!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                SetMatrixStatus(oForm)
                                BubbleEvent = False
                                Exit Sub
                            End If
                        Else
                            GlobalObject.SboApplication.SetStatusBarMessage("请选中需要关闭的行!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            SetMatrixStatus(oForm)
                            BubbleEvent = False
                            Exit Sub
                        End If
                    End If
                End If
            ElseIf pVal.MenuUID = "InsertRow" AndAlso pVal.BeforeAction AndAlso oForm.PaneLevel = 2 Then '插入基准行
                oMatrix = oForm.Items.Item("Mat2").Specific
                Dim Sel As Integer = oMatrix.GetNextSelectedRow(0, SAPbouiCOM.BoOrderType.ot_SelectionOrder)
                Dim MDataSource As SAPbouiCOM.DBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_MMSWOPAH")
                oDBSource = oForm.DataSources.DBDataSources.Item("@SJ_MMSWOPAT")
                If GlobalObject.SboApplication.Menus.Item("4870").Checked = True Then
                    GlobalObject.SboApplication.SetStatusBarMessage("筛选按钮处于激活状态，请退出筛选模式!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                    BubbleEvent = False
                    Exit Sub
                End If
                If Sel > 0 Then
                    Try
                        oForm.Freeze(True)
                        oMatrix.FlushToDataSource()
                        ' InsertRecord(Sel) puts the new record at 0-based index Sel, right after
                        ' the selected row at index Sel-1. For example, selecting matrix row 3
                        ' copies from record 2 into a new record 3.
                        oDBSource.InsertRecord(Sel)
                        ' Reference fields are copied from the template row, with DBNull read as
                        ' "". Scheduling, operation, vendor and time fields are cleared or set to
                        ' fixed defaults.
                        oDBSource.SetValue("U_Choose", Sel, "N")
                        oDBSource.SetValue("U_CardCodeC", Sel, Trim(IIf(IsDBNull(oDBSource.GetValue("U_CardCodeC", Sel - 1)), "", Trim(oDBSource.GetValue("U_CardCodeC", Sel - 1)))))
                        oDBSource.SetValue("U_SalesDoc", Sel, Trim(IIf(IsDBNull(oDBSource.GetValue("U_SalesDoc", Sel - 1)), "", Trim(oDBSource.GetValue("U_SalesDoc", Sel - 1)))))
                        oDBSource.SetValue("U_SalesLine", Sel, Trim(IIf(IsDBNull(oDBSource.GetValue("U_SalesLine", Sel - 1)), "", Trim(oDBSource.GetValue("U_SalesLine", Sel - 1)))))
                        oDBSource.SetValue("U_OWORNO", Sel, Trim(IIf(IsDBNull(oDBSource.GetValue("U_OWORNO", Sel - 1)), "", Trim(oDBSource.GetValue("U_OWORNO", Sel - 1)))))
                        oDBSource.SetValue("U_DEPTNO", Sel, "")
                        oDBSource.SetValue("U_PerDoc", Sel, Trim(IIf(IsDBNull(oDBSource.GetValue("U_PerDoc", Sel - 1)), "", Trim(oDBSource.GetValue("U_PerDoc", Sel - 1)))))
                        oDBSource.SetValue("U_ItemCode", Sel, Trim(IIf(IsDBNull(oDBSource.GetValue("U_ItemCode", Sel - 1)), "", Trim(oDBSource.GetValue("U_ItemCode", Sel - 1)))))
                        oDBSource.SetValue("U_ItemName", Sel, Trim(IIf(IsDBNull(oDBSource.GetValue("U_ItemName", Sel - 1)), "", Trim(oDBSource.GetValue("U_ItemName", Sel - 1)))))
                        oDBSource.SetValue("U_BOM", Sel, Trim(IIf(IsDBNull(oDBSource.GetValue("U_BOM", Sel - 1)), "", Trim(oDBSource.GetValue("U_BOM", Sel - 1)))))
                        oDBSource.SetValue("U_Rout", Sel, Trim(IIf(IsDBNull(oDBSource.GetValue("U_Rout", Sel - 1)), "", Trim(oDBSource.GetValue("U_Rout", Sel - 1)))))
                        oDBSource.SetValue("U_RTName", Sel, Trim(IIf(IsDBNull(oDBSource.GetValue("U_RTName", Sel - 1)), "", Trim(oDBSource.GetValue("U_RTName", Sel - 1)))))
                        ' U_OPOrder is the template's value plus one, with DBNull or "" counted as
                        ' 0. A template of "10" gives "11", and an empty template gives "1". IIf
                        ' evaluates every branch, so each GetValue call runs.
                        oDBSource.SetValue("U_OPOrder", Sel, CStr(CDbl(IIf(IIf(IsDBNull(oDBSource.GetValue("U_OPOrder", Sel - 1)), 0, oDBSource.GetValue("U_OPOrder", Sel - 1)) = "", 0, IIf(IsDBNull(oDBSource.GetValue("U_OPOrder", Sel - 1)), 0, oDBSource.GetValue("U_OPOrder", Sel - 1)))) + 1))
                        oDBSource.SetValue("U_OPCode", Sel, "")
                        oDBSource.SetValue("U_OPDesc", Sel, "")
                        oDBSource.SetValue("U_OPName", Sel, "")
                        oDBSource.SetValue("U_TestCont", Sel, "")
                        oDBSource.SetValue("U_OPType", Sel, "E")
                        oDBSource.SetValue("U_OPType2", Sel, "M")
                        oDBSource.SetValue("U_NOPCode", Sel, "")
                        oDBSource.SetValue("U_CardCode", Sel, "")
                        oDBSource.SetValue("U_CardName", Sel, "")
                        oDBSource.SetValue("U_CheckDoc", Sel, "")
                        oDBSource.SetValue("U_DEPT", Sel, "")
                        oDBSource.SetValue("U_WCRes", Sel, "")
                        oDBSource.SetValue("U_Shift", Sel, "")
                        oDBSource.SetValue("U_TeamName", Sel, "")
                        oDBSource.SetValue("U_WOCE", Sel, "")
                        oDBSource.SetValue("U_UnitTime", Sel, CStr(0))
                        oDBSource.SetValue("U_BaseQty", Sel, CStr(1))
                        oDBSource.SetValue("U_AccMode", Sel, "B")
                        oDBSource.SetValue("U_AccRate", Sel, CStr(0))
                        oDBSource.SetValue("U_PTime", Sel, CStr(0))
                        oDBSource.SetValue("U_HowMany", Sel, "")
                        oDBSource.SetValue("U_ItemArea", Sel, CStr(0))
                        oDBSource.SetValue("U_DODCode", Sel, "")
                        oDBSource.SetValue("U_TType", Sel, "D")
                        ' U_QTY is copied from the template as a number, so an empty template
                        ' quantity becomes "0".
                        oDBSource.SetValue("U_QTY", Sel, CStr(CDbl(IIf(IIf(IsDBNull(oDBSource.GetValue("U_QTY", Sel - 1)), 0, oDBSource.GetValue("U_QTY", Sel - 1)) = "", 0, IIf(IsDBNull(oDBSource.GetValue("U_QTY", Sel - 1)), 0, oDBSource.GetValue("U_QTY", Sel - 1))))))
                        oDBSource.SetValue("U_UnitTime", Sel, CStr(0))
                        oDBSource.SetValue("U_EffWTime", Sel, CStr(0))
                        oDBSource.SetValue("U_PO", Sel, Trim(IIf(IsDBNull(oDBSource.GetValue("U_PO", Sel - 1)), "", Trim(oDBSource.GetValue("U_PO", Sel - 1)))))
                        oDBSource.SetValue("U_DTL010", Sel, Trim(IIf(IsDBNull(oDBSource.GetValue("U_DTL010", Sel - 1)), "", Trim(oDBSource.GetValue("U_DTL010", Sel - 1)))))
                        oDBSource.SetValue("U_SDate", Sel, "")
                        oDBSource.SetValue("U_STime", Sel, "")
                        oDBSource.SetValue("U_EDate", Sel, "")
                        oDBSource.SetValue("U_ETime", Sel, "")
                        oDBSource.SetValue("U_SubRemark", Sel, "")
                        ' The three DSPH/FAIH link fields are copied from the template only when
                        ' the header U_DocType is "B". For other document types they are cleared.
                        If Trim(MDataSource.GetValue("U_DocType", 0)) = "B" Then
                            oDBSource.SetValue("U_DSPHDoc", Sel, Trim(IIf(IsDBNull(oDBSource.GetValue("U_DSPHDoc", Sel - 1)), "", Trim(oDBSource.GetValue("U_DSPHDoc", Sel - 1)))))
                            oDBSource.SetValue("U_FAIHDoc", Sel, Trim(IIf(IsDBNull(oDBSource.GetValue("U_FAIHDoc", Sel - 1)), "", Trim(oDBSource.GetValue("U_FAIHDoc", Sel - 1)))))
                            oDBSource.SetValue("U_FAIHLine", Sel, Trim(IIf(IsDBNull(oDBSource.GetValue("U_FAIHLine", Sel - 1)), "", Trim(oDBSource.GetValue("U_FAIHLine", Sel - 1)))))
                        Else
                            oDBSource.SetValue("U_DSPHDoc", Sel, "")
                            oDBSource.SetValue("U_FAIHDoc", Sel, "")
                            oDBSource.SetValue("U_FAIHLine", Sel, "")
                        End If
                        ' The new row starts with U_IsApp and U_IsCancel both "N", so it can later
                        ' be deleted or closed through the branches above.
                        oDBSource.SetValue("U_IsApp", Sel, "N")
                        oDBSource.SetValue("U_IsCancel", Sel, "N")

                        Dim Line As Integer = 0
                        Dim orderNumber As Integer = 0
                        ' In one pass, finds the largest positive VisOrder among all records and
                        ' renumbers LineId from 1 to Size. Blank or DBNull VisOrder values count
                        ' as 0 and are skipped.
                        For i As Integer = 0 To oDBSource.Size - 1
                            If CDbl(IIf(IIf(IsDBNull(oDBSource.GetValue("VisOrder", i)), "", Trim(oDBSource.GetValue("VisOrder", i))) = "", 0, IIf(IsDBNull(oDBSource.GetValue("VisOrder", i)), "", Trim(oDBSource.GetValue("VisOrder", i))))) > 0 Then
                                If orderNumber < CDbl(IIf(IIf(IsDBNull(oDBSource.GetValue("VisOrder", i)), "", Trim(oDBSource.GetValue("VisOrder", i))) = "", 0, CDbl(IIf(IsDBNull(oDBSource.GetValue("VisOrder", i)), "", Trim(oDBSource.GetValue("VisOrder", i)))))) Then
                                    orderNumber = CInt(IIf(IIf(IsDBNull(oDBSource.GetValue("VisOrder", i)), "", Trim(oDBSource.GetValue("VisOrder", i))) = "", 0, CDbl(IIf(IsDBNull(oDBSource.GetValue("VisOrder", i)), "", Trim(oDBSource.GetValue("VisOrder", i))))))
                                End If
                            End If
                            oDBSource.SetValue("LineId", i, CStr(i + 1))
                        Next
                        ' The new row gets the next VisOrder after the current maximum. If
                        ' existing values are 0, 1 and 2, the maximum is 2 and the new row gets 3.
                        oDBSource.SetValue("VisOrder", Sel, CStr(orderNumber + 1))

                        oMatrix.LoadFromDataSource()
                        SetMatrixStatus(oForm)
                        ' Adding a row resets a header U_Status of "Y" to "N".
                        If Trim(MDataSource.GetValue("U_Status", 0)) = "Y" Then
                            MDataSource.SetValue("U_Status", 0, "N")
                        End If
                        If oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                            oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                        End If
                    Catch ex As Exception
                        ' Rethrows to the outer handler, which shows the exception text in the
                        ' status bar. The inner Finally unfreezes the form first.
                        Throw
                    Finally
                        oForm.Freeze(False)
                    End Try
                Else
                    GlobalObject.SboApplication.SetStatusBarMessage("请选中作为基准插入的行!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                    SetMatrixStatus(oForm)
                    BubbleEvent = False
                    Exit Sub
                End If
            End If
        Catch ex As Exception
            GlobalObject.SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        Finally
            ' Runs on every exit, including the Exit Sub paths, so the custom row menus are
            ' disabled again after each menu event. RightClickEvent re-enables them.
            SetMenuStatus(False)
        End Try
    End Sub
#End Region

#Region "右键事件"
    ''' <summary>
    ''' Called when the context menu opens. It calls SetMenuStatus with True only on pane 2, so the
    ''' row commands are offered only for Mat2.
    ''' </summary>
    Public Sub RightClickEvent(ByRef eventInfo As SAPbouiCOM.ContextMenuInfo, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = GlobalObject.SboApplication.Forms.ActiveForm
        If oForm.PaneLevel = 1 Then
            SetMenuStatus(False)
        ElseIf oForm.PaneLevel = 2 Then
            SetMenuStatus(True)
        End If
    End Sub
#End Region

#Region "FormCreate"
    ''' <summary>
    ''' Puts a form into its starting state: report type "A001", pane 1, the current system user in
    ''' "User", value 0 passed for "Date", and DocType enabled and set to "C".
    ''' </summary>
    Private Sub Set_FormData(ByVal oForm As SAPbouiCOM.Form)
        oForm.Freeze(True)
        oForm.ReportType = "A001"
        Dim oMatrix As SAPbouiCOM.Matrix = oForm.Items.Item("Mat1").Specific
        ' Only Mat1 has its columns resized here.
        oMatrix.AutoResizeColumns()
        oMatrix = oForm.Items.Item("Mat2").Specific
        oForm.PaneLevel = 1
        Call PublicClass.PublicFun.Set_ItemValue("User", oForm, GlobalObject.sSysUserName, "WL_XL")
        Call PublicClass.PublicFun.Set_ItemValue("Date", oForm, 0, "WL_XL")
        oForm.Items.Item("DocType").Enabled = True
        oForm.Items.Item("DocType").Specific.Select("C", SAPbouiCOM.BoSearchKey.psk_ByValue)
        oForm.Freeze(False)
    End Sub
    ''' <summary>
    ''' Does its work only in the before-action phase. It loads the form definition from the
    ''' embedded resource named by docFormXml, then shows the form.
    ''' </summary>
    Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, ByVal docFormXml As String, ByVal bModule As Boolean)
        Dim docXml As Xml.XmlDocument = New Xml.XmlDocument
        Dim oForm As SAPbouiCOM.Form
        If pVal.BeforeAction = True Then
            oForm = PublicClass.PublicFun.FormCreate(GlobalObject.SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(docFormXml), GlobalObject.FormCount, MMS_INIT.sTitleKeyName)
            ' Superusers, and other users whose right for "MPS_WOPA" is "F", get all form modes
            ' and the starting data. Everyone else gets the form in OK mode, limited to view, with
            ' 4 added to SupportedModes and no starting data.
            If PublicClass.PublicFun.Check_IsSuperUser(GlobalObject.SboApplication.Company.UserName, GlobalObject.Connection) = False Then
                If PublicClass.PublicFun.Get_FormRight("MPS_WOPA", GlobalObject.SboApplication.Company.UserName, GlobalObject.Connection) = "F" Then
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_All
                    Set_FormData(oForm)
                Else
                    oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE '全部只读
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
End Class
End Namespace
