'SJ_* 窗体：经插件菜单或父窗体打开，按客户端的操作驱动
Public Class SjTests
    '批次设定、销售预测窗体：加行(1292)、批次栏离开时自动加行、确定时删去数量为空的行后需公司数据库
    '（SJ_OWBA 按数量、其余按批次删空行）
    <Theory, InlineData("SJ_CRBA", "Batch", 2), InlineData("SJ_OPBA", "Batch", 2), InlineData("SJ_REBA", "Batch", 2), InlineData("SJ_OWBA", "Batch", 1), InlineData("SJ_ORDR", "ShipDate", 1)>
    Public Sub BatchScreen(ByVal sClass As String, ByVal sCol As String, ByVal iRows As Integer)
        ' The expected row count differs by screen: 2 where every row with a value in sCol is
        ' kept, and 1 for SJ_OWBA and SJ_ORDR, where only row 1 (the one given a quantity)
        ' remains.
        Dim oForm = OpenScreen(sClass)
        Dim oMat As SAPbouiCOM.Matrix = oForm.Items.Item("Mat1").Specific
        ' Checks that ClassOf, given the form's UID, returns an object whose type name equals the
        ' screen class, so the right handler drives the form.
        Assert.Equal(sClass, ClassOf(oForm.UniqueID).GetType().Name)
        ' Menu 1292 adds the first row. The two TypeValue calls below then rely on the auto-added
        ' row appearing after each one.
        App().ClickMenu("1292")
        App().TypeValue(oForm.UniqueID, "Mat1", "B001", 1, sCol)
        ' Row 2 exists only because leaving the sCol cell on row 1 appended it. Filling row 2
        ' appends row 3, so three rows are expected.
        App().TypeValue(oForm.UniqueID, "Mat1", "B002", 2, sCol)
        Assert.Equal(3, oMat.RowCount)
        ' Only row 1 gets a quantity, so on SJ_OWBA rows 2 and 3 count as empty. On the batch
        ' screens only the blank row 3 does.
        App().TypeValue(oForm.UniqueID, "Mat1", "5", 1, "Qty")
        ' ClickItem returns False when the save is refused. The empty rows are still removed
        ' before the refusal, as the row count and status text below show.
        Assert.False(App().ClickItem(oForm.UniqueID, "1"))
        Assert.Equal(iRows, oMat.RowCount)
        Assert.Equal("B001", oMat.Columns.Item(sCol).Cells.Item(1).Specific.String)
        Assert.Equal("The company database is not available here: adding " & sClass & " needs it.", StatusBarText())
        oForm.Close()
    End Sub

    '批次设定：生成批号的查询需公司数据库，失败时在状态栏告知
    <Theory, InlineData("SJ_OPBA"), InlineData("SJ_CRBA"), InlineData("SJ_REBA")>
    Public Sub BatchNumbersTellWhenTheyFail(ByVal sClass As String)
        Dim oForm = OpenScreen(sClass)
        ' The batch-number button is pressed on a freshly opened form with nothing filled in. The
        ' test only checks that the query failure reaches the status bar.
        App().ClickItem(oForm.UniqueID, "CreBNum")
        Assert.Contains("OleDb is not implemented.", StatusBarText())
        oForm.Close()
    End Sub

    '生产批次设定：已保存的单据改动后（更新模式）按批量生成批次，查工单批次需公司数据库：失败显示在状态栏，窗体仍为更新模式
    <Fact>
    Public Sub BatchFillFailureKeepsUpdateMode()
        Dim oForm = OpenScreen("SJ_OWBA")
        App().ClickMenu("1292")
        ' A quantity typed in add mode doesn't count as a change to a saved document. The form is
        ' moved to OK mode next so that the following edit does.
        App().TypeValue(oForm.UniqueID, "Mat1", "5", 1, "Qty")
        oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
        ' Editing a cell while in OK mode must switch the form to update mode. The later assertion
        ' confirms the failed batch fill leaves it there.
        App().TypeValue(oForm.UniqueID, "Mat1", "6", 1, "Qty")
        Assert.Equal(SAPbouiCOM.BoFormMode.fm_UPDATE_MODE, oForm.Mode)
        App().ClickItem(oForm.UniqueID, "CreBNum")
        Assert.Equal("OleDb is not implemented.", StatusBarText())
        Assert.Equal(SAPbouiCOM.BoFormMode.fm_UPDATE_MODE, oForm.Mode)
        oForm.Close()
    End Sub

    '采购交期设定：添加后的数据事件在添加模式下重填默认值，取日期需公司数据库：失败显示在状态栏
    <Fact>
    Public Sub DeliveryDateDefaultsAfterAddReportFailure()
        Dim oForm = OpenScreen("SJ_ORDR")
        ' The add data event is raised directly, with no real save. The screen still fills its
        ' defaults in add mode, and that lookup is what fails.
        App().RaiseFormData(oForm.UniqueID, SAPbouiCOM.BoEventTypes.et_FORM_DATA_ADD)
        Assert.Contains("OleDb is not implemented.", StatusBarText())
        oForm.Close()
    End Sub

    '检验记录：由送检数量与合格数量算出不合格数量与合格率（SJ_CRIR 先按条件合格留下不合格 90，再输合格 60 超出送检数量，合格调为 0）
    <Theory, InlineData("SJ_CRIR", 90, 0), InlineData("SJ_DNJL", 30, 60), InlineData("SJ_ONIR", 30, 60)>
    Public Sub InspectionQuantities(ByVal sClass As String, ByVal dLQty As Double, ByVal dRate As Double)
        Dim oForm = OpenScreen(sClass)
        ' Header values are read from the DB data source named "@" plus the class, not from the
        ' edit texts, so the test sees what would be stored.
        Dim oHead = oForm.DataSources.DBDataSources.Item("@" & sClass)
        For Each sItem In {"SQty", "ChkQty"}
            ' Sent quantity and checked quantity are both set to 100. That makes the expected
            ' values easy to read as percentages.
            App().TypeValue(oForm.UniqueID, sItem, "100")
        Next
        App().TypeValue(oForm.UniqueID, "GoodQty2", "10")
        App().TypeValue(oForm.UniqueID, "GoodQty", "60")
        ' For SJ_DNJL and SJ_ONIR the expected 30 is 100 − 60 good − 10 conditional, and the rate
        ' 60 is 60 / 100 expressed as a percentage.
        Assert.Equal(dLQty, CDbl(oHead.GetValue("U_LQty", 0)))
        Assert.Equal(dRate, CDbl(oHead.GetValue("U_PassRate", 0)))
        oForm.Close()
    End Sub

    '检验记录 SJ_CRIR：条件合格 150 或不合格 120 超出送检数量 100 时，调整出的不合格/条件合格数量不为负，收货数量不超出实检数量
    <Fact>
    Public Sub InspectionQuantitiesNotNegative()
        Dim oForm = OpenScreen("SJ_CRIR")
        Dim oHead = oForm.DataSources.DBDataSources.Item("@SJ_CRIR")
        For Each sItem In {"SQty", "ChkQty"}
            App().TypeValue(oForm.UniqueID, sItem, "100")
        Next
        ' A conditional quantity of 150 exceeds the 100 checked. The rejected quantity must then
        ' bottom out at 0 and the conditional quantity be cut back to 100, not leave a negative
        ' remainder.
        App().TypeValue(oForm.UniqueID, "GoodQty2", "150")
        Assert.Equal({0.0, 100.0}, {CDbl(oHead.GetValue("U_LQty", 0)), CDbl(oHead.GetValue("U_ComQty", 0))})
        ' Next the rejected field goes past 100 as well. The code must then give the conditional
        ' quantity 0, not a negative value.
        App().TypeValue(oForm.UniqueID, "LQty", "120")
        Assert.Equal(0.0, CDbl(oHead.GetValue("U_GoodQty2", 0)))
        oForm.Close()
    End Sub

    '检验记录明细的方向键：末行按←、→在同一行左右移动，首行按↑回到末行（列 Data/Result 为第 6/7 列）
    <Theory, InlineData("SJ_ONIR"), InlineData("SJ_DNJL"), InlineData("RL_PCIR")>
    Public Sub InspectionArrowKeysAtEdgeRows(ByVal sClass As String)
        Dim oForm = OpenScreen(sClass)
        Dim oMat As SAPbouiCOM.Matrix = oForm.Items.Item("Mat1").Specific
        ' Some of these screens open with no rows. A row is added first so that row 1 exists for
        ' the process field.
        If oMat.RowCount = 0 Then App().ClickMenu("1292")
        App().TypeValue(oForm.UniqueID, "Mat1", "P1", 1, "DetePro")
        ' Filling DetePro on row 1 plus this add-row gives exactly two rows, so row 2 is both the
        ' last row and the target of the edge-row keys.
        App().ClickMenu("1292")
        Assert.Equal(2, oMat.RowCount)
        App().ClickItem(oForm.UniqueID, "Mat1", 2, "Result")
        ' Key codes 37, 38 and 39 are the Windows left, up and right arrow codes. Left from Result
        ' (column 7) on the last row must stay on row 2 and land on Data (column 6).
        App().PressKey(oForm.UniqueID, "Mat1", 37, 2, "Result")
        Assert.Equal({2, 6}, {oMat.GetCellFocus.rowIndex, oMat.GetCellFocus.ColumnIndex})
        App().PressKey(oForm.UniqueID, "Mat1", 39, 2, "Data")
        Assert.Equal({2, 7}, {oMat.GetCellFocus.rowIndex, oMat.GetCellFocus.ColumnIndex})
        App().ClickItem(oForm.UniqueID, "Mat1", 1, "Data")
        ' Up from row 1 wraps to the last row, row 2, and keeps the Data column (6) instead of
        ' leaving the matrix.
        App().PressKey(oForm.UniqueID, "Mat1", 38, 1, "Data")
        Assert.Equal({2, 6}, {oMat.GetCellFocus.rowIndex, oMat.GetCellFocus.ColumnIndex})
        oForm.Close()
    End Sub

    '客户端的发货/收货单（720/721，带取消按钮"2"）载入时挂接加上的按钮：仅添加模式下打开发货/收货申请清单，并登记父子关系
    <Theory, InlineData("720", "Out", "发货申请", 330, "SJ_TOIGE1"), InlineData("721", "In", "收货申请", 420, "SJ_TOIGN1")>
    Public Sub RequestListFromClientDocument(ByVal sFormType As String, ByVal sButton As String, ByVal sCaption As String, ByVal iLeft As Integer, ByVal sPicker As String)
        App().LoadBatchActions("<Application><forms><action type=""add""><form uid=""D" & sFormType & """ FormType=""" & sFormType & """ visible=""1""><items><action type=""add"">" &
            "<item uid=""2"" type=""4"" left=""80"" top=""400"" width=""65"" height=""19""/></action></items></form></action></forms></Application>")
        Dim oDoc = App().Forms.Item("D" & sFormType)
        Assert.Equal(sCaption, oDoc.Items.Item(sButton).Specific.Caption)
        Assert.Equal(iLeft, oDoc.Items.Item(sButton).Left)
        ' The document isn't in add mode yet, so pressing the button must only show the add-mode
        ' message and open nothing.
        App().ClickItem(oDoc.UniqueID, sButton)
        Assert.Equal("请在添加模式下操作!", StatusBarText())
        ' Menu 1282 puts the document into add mode, after which the same button opens the request
        ' list.
        App().ClickMenu("1282")
        App().ClickItem(oDoc.UniqueID, sButton)
        Dim oList = App().Forms.ActiveForm
        Assert.Equal(sPicker, ClassOf(oList.UniqueID).GetType().Name)
        ' Form_ModuleHas maps the parent document's UID to the UID of the list it opened. Closing
        ' the list must remove that entry.
        Assert.Equal(oList.UniqueID, MMS.Form_ModuleHas(oDoc.UniqueID))
        App().CloseForm(oList.UniqueID)
        Assert.False(MMS.Form_ModuleHas.ContainsKey(oDoc.UniqueID))
        oDoc.Close()
    End Sub

    '保养登记：没有保养内容时不能保存；选择保养内容按钮打开选择窗体并带入设备代码；未选行时选择给出提示
    <Fact>
    Public Sub MaintenancePicksContent()
        Dim oForm = OpenScreen("SJ_MAIN")
        Assert.False(App().ClickItem(oForm.UniqueID, "1"))
        Assert.Equal("不允许添加空数据!", StatusBarText())
        App().TypeValue(oForm.UniqueID, "Code", "EQ-01")
        App().ClickItem(oForm.UniqueID, "Copy")
        Dim oPick = App().Forms.ActiveForm
        Assert.Equal("SJ_LMAIN", ClassOf(oPick.UniqueID).GetType().Name)
        Assert.Equal("EQ-01", oPick.Items.Item("Code").Specific.String)
        App().ClickItem(oPick.UniqueID, "Select")
        Assert.Equal("请选择数据!", StatusBarText())
        App().CloseForm(oPick.UniqueID)
        oForm.Close()
    End Sub
    '父窗体按钮打开选择窗体：先犯一个可检查的错（缺供应商，或不在添加模式），再按父窗体的方式打开并登记父子关系、带入条件；
    '选择窗体中查询：查询条件为空时提示（带入的客户清空后），其余查询需公司数据库；关闭时撤销登记
    <Theory, InlineData("SJ_DNQC", "CopyFrom", "SJ_DNQC1", "请选择供应商!", "CardCode", "请录入要查询的客户编码或者包含的客户名称！"),
        InlineData("SJ_REPL", "DataLoad", "SJ_LREPL", "请选择供应商!", "CardCode", ""),
        InlineData("SJ_OIGN", "DataLoad", "SJ_OIGNL", "请选择供应商!", "CardCode", ""), InlineData("SJ_OINC", "DataLoad", "SJ_OINCL", "请选择供应商!", "CardCode", ""),
        InlineData("SJ_QCPS", "CopyFrom", "SJ_QCPS1", "请在添加模式下操作!", "CardCode", "请录入要查询的客户编码或采购订单编号！"),
        InlineData("SJ_ONQC", "CopyFrom", "SJ_ONQC1", "请在添加模式下操作!", "ChkType", "请录入要查询仓库！"),
        InlineData("SJ_CKCJ", "DataLoad", "SJ_CKCJ_L1", "请在添加模式下操作!", "", ""), InlineData("SJ_LHWO", "Copy", "SJ_LHWO1", "请在添加模式下执行此操作！", "", ""),
        InlineData("SJ_INSA", "DataLoad", "SJ_LINSA", "请在添加模式下操作!", "", ""), InlineData("SJ_SCHL", "CopyFrom", "SJ_SCHL_ADD", "请在添加模式下操作!", "", ""),
        InlineData("SJ_WHSC", "DataLoad", "SJ_WHSC1", "请在添加模式下操作!", "", "")>
    Public Sub ParentOpensPicker(ByVal sClass As String, ByVal sButton As String, ByVal sPicker As String, ByVal sMsg As String, ByVal sKey As String, ByVal sLoadMsg As String)
        Dim oForm = OpenScreen(sClass)
        ' Cases whose expected first error is the missing supplier stay in add mode with an empty
        ' supplier. Every other case is pushed to OK mode so that the mode check fails instead.
        Dim bCard = sMsg = "请选择供应商!"
        If Not bCard Then oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
        App().ClickItem(oForm.UniqueID, sButton)
        Assert.Equal(sMsg, StatusBarText())
        ' A refused click must not leave a parent-to-picker entry behind. Otherwise the second
        ' click could reuse a stale picker UID.
        Assert.False(MMS.Form_ModuleHas.ContainsKey(oForm.UniqueID))
        oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE
        ' ChkType is a combo box, so it is selected with value "B". Any other non-empty key is a
        ' text field given "C001", and an empty key means the screen needs no criterion.
        If sKey = "ChkType" Then App().SelectCombo(oForm.UniqueID, sKey, "B") Else If sKey <> "" Then App().TypeValue(oForm.UniqueID, sKey, "C001")
        App().ClickItem(oForm.UniqueID, sButton)
        Dim oPick = App().Forms.Item(MMS.Form_ModuleHas(oForm.UniqueID))
        Assert.Equal(sPicker, ClassOf(oPick.UniqueID).GetType().Name)
        ' The criterion typed on the parent must arrive in the picker's field of the same name.
        If sKey <> "" Then Assert.Equal(If(sKey = "ChkType", "B", "C001"), oPick.Items.Item(sKey).Specific.Value)
        ' Only CardCode cases clear the carried-over value, to force the empty-criteria message.
        ' SJ_ONQC keeps "B" and instead gets its own warehouse prompt.
        If sLoadMsg <> "" And sKey = "CardCode" Then App().TypeValue(oPick.UniqueID, sKey, "")
        App().ClickItem(oPick.UniqueID, "DataLoad")
        ' Cases without a validation message reach the query itself. The status text then begins
        ' with the full exception type, not just the message.
        If sLoadMsg <> "" Then Assert.Equal(sLoadMsg, StatusBarText()) Else Assert.StartsWith("System.NotImplementedException: OleDb is not implemented.", StatusBarText())
        App().CloseForm(oPick.UniqueID)
        ' Closing the picker must clear both maps: Module_FormModuleHas keyed by the picker's UID
        ' and Form_ModuleHas keyed by the parent's.
        Assert.False(MMS.Module_FormModuleHas.ContainsKey(oPick.UniqueID) Or MMS.Form_ModuleHas.ContainsKey(oForm.UniqueID))
        oForm.Close()
    End Sub

    '两张收货计划各自打开采购订单选择窗体：两个选择窗体同时打开，各自登记在自己的父窗体下
    <Fact>
    Public Sub ReplenishmentPlansOpenTheirPickersSideBySide()
        ' Two forms of the same class are opened so that the registry entries can be told apart
        ' only by form UID, not by class.
        Dim oForms = {OpenScreen("SJ_REPL"), OpenScreen("SJ_REPL")}
        For Each oForm In oForms
            App().TypeValue(oForm.UniqueID, "CardCode", "C001")
            App().ClickItem(oForm.UniqueID, "DataLoad")
            ' The status bar text is passed as the failure message, so a refused open shows its
            ' reason in the test output.
            Assert.True(MMS.Form_ModuleHas.ContainsKey(oForm.UniqueID), StatusBarText())
        Next
        For Each oForm In oForms
            ' Each picker is closed through its own parent's entry. A mix-up between the two forms
            ' would close the wrong picker or find no key.
            App().CloseForm(MMS.Form_ModuleHas(oForm.UniqueID))
            oForm.Close()
        Next
    End Sub

    '收货申请（按父窗体的收货类型）：已收货完成（A）时打开选择窗体后提示
    <Fact>
    Public Sub ReceiptDoneWarnsOnLoad()
        Dim oForm = OpenScreen("SJ_OIGN")
        App().TypeValue(oForm.UniqueID, "CardCode", "V01")
        ' PostType "A" marks receipt as completed. The picker still opens and is registered, and
        ' the warning comes only when data is loaded into it.
        App().SelectCombo(oForm.UniqueID, "PostType", "A")
        App().ClickItem(oForm.UniqueID, "DataLoad")
        Assert.Equal("已经收货完成不能,执行此操作!", StatusBarText())
        App().CloseForm(MMS.Form_ModuleHas(oForm.UniqueID))
        oForm.Close()
    End Sub

    '发货申请、生产收货申请：保存前删去空行，剩一行缺仓库时提示；生产收货申请的类型 A 隐藏按钮并锁定明细
    <Theory, InlineData("SJ_OIGE", "WhsCode", "请选择明细行-仓库信息!"), InlineData("SJ_BCPS", "WareCode", "第[1]行仓不能为空!")>
    Public Sub RequestNeedsWarehouse(ByVal sClass As String, ByVal sWhsCol As String, ByVal sMsg As String)
        Dim oForm = OpenScreen(sClass)
        Dim oMat As SAPbouiCOM.Matrix = oForm.Items.Item("Mat1").Specific
        ' On SJ_BCPS, type A must hide the save button "1" and disable the matrix. Type D is then
        ' chosen so that the rest of the test can edit rows.
        If sClass = "SJ_BCPS" Then
            App().SelectCombo(oForm.UniqueID, "DocType", "A")
            Assert.False(oForm.Items.Item("1").Visible Or oForm.Items.Item("Mat1").Enabled)
            App().SelectCombo(oForm.UniqueID, "DocType", "D")
        Else
            ' For SJ_OIGE the first row is added explicitly. The SJ_BCPS branch types into row 1
            ' straight after choosing type D.
            App().ClickMenu("1292")
        End If
        App().TypeValue(oForm.UniqueID, "Mat1", "A001", 1, "ItemCode")
        App().ClickMenu("1292")
        Assert.Equal(2, oMat.RowCount)
        ' Row 2 has no item code, so it is removed before validation. That leaves one row that is
        ' missing its warehouse, hence the row count of 1 afterwards.
        Assert.False(App().ClickItem(oForm.UniqueID, "1"))
        Assert.Equal(sMsg, StatusBarText())
        Assert.Equal(1, oMat.RowCount)
        App().TypeValue(oForm.UniqueID, "Mat1", "W01", 1, sWhsCol)
        ' With a warehouse filled in, saving still fails in this environment, but the warehouse
        ' message must no longer be the reason.
        Assert.False(App().ClickItem(oForm.UniqueID, "1"))
        Assert.NotEqual(sMsg, StatusBarText())
        oForm.Close()
    End Sub

    '发货申请：提交审批先查当前用户的审批权限（需公司数据库），查不到时不询问、不批准，单据仍在确定模式
    <Fact>
    Public Sub IssueRequestApprovalChecksRights()
        Dim oForm = OpenScreen("SJ_OIGE")
        ' The type is written straight into the header data source, and the mode is set to OK to
        ' imitate a saved document without going through a save.
        oForm.DataSources.DBDataSources.Item("@SJ_OIGE").SetValue("U_Type", 0, "A")
        oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
        Dim a = App()
        a.ClickItem(oForm.UniqueID, "AppDoc")
        Assert.Equal("OleDb is not implemented.", StatusBarText())
        ' MessageBoxes stays empty, so no approval question was shown once the rights lookup
        ' failed.
        Assert.Empty(a.MessageBoxes)
        Assert.Equal(SAPbouiCOM.BoFormMode.fm_OK_MODE, oForm.Mode)
        oForm.Close()
    End Sub

    '裁切计划：分配与批次页签须已保存的单据；计算按钮删去空行，逐行算出 数量=片数×每片数，利用率=数量/母卷数，面积=数量×宽度
    <Fact>
    Public Sub CuttingPlanCount()
        Dim oForm = OpenScreen("SJ_CROP")
        Dim oMat As SAPbouiCOM.Matrix = oForm.Items.Item("Mat2").Specific
        ' Only F2 switches pane freely. F3 to F6 must each refuse with the OK-mode message while
        ' the plan is unsaved.
        App().ClickItem(oForm.UniqueID, "F2")
        Assert.Equal(2, oForm.PaneLevel)
        For Each sTab In {"F3", "F4", "F5", "F6"}
            App().ClickItem(oForm.UniqueID, sTab)
            Assert.Equal("请在确定模式下操作!", StatusBarText())
        Next
        App().ClickMenu("1292")
        App().TypeValue(oForm.UniqueID, "Mat1", "5", 1, "Quantity")
        App().TypeValue(oForm.UniqueID, "Mat1", "P1", 1, "ProtCode")
        For r = 1 To 2
            App().TypeValue(oForm.UniqueID, "Mat2", "M" & r, r, "MatCode")
            ' Row r gets a piece count of r + 1 (2 and 3). MQty, MJQty and CQKD are all 4, so the
            ' results don't depend on which of them is the per-piece count, roll count or width.
            App().TypeValue(oForm.UniqueID, "Mat2", CStr(r + 1), r, "PQty")
            For Each c In {"MQty", "MJQty", "CQKD"}
                App().TypeValue(oForm.UniqueID, "Mat2", "4", r, c)
            Next
        Next
        ' Typing into each Mat2 row auto-appends a row, leaving the blank third row that Count
        ' must drop.
        Assert.Equal(3, oMat.RowCount)
        App().ClickItem(oForm.UniqueID, "Count")
        Dim oDS = oForm.DataSources.DBDataSources.Item("@SJ_CROP2")
        Assert.Equal(2, oMat.RowCount)
        ' Row 1: 2 × 4 = 8 for the count, 8 / 4 = 2 for the rate, 8 × 4 = 32 for the area. Row 2:
        ' 3 × 4 = 12 for the count.
        Assert.Equal({8.0, 2.0, 32.0, 12.0}, {CDbl(oDS.GetValue("U_Count", 0)), CDbl(oDS.GetValue("U_Rate", 0)), CDbl(oDS.GetValue("U_Area", 0)), CDbl(oDS.GetValue("U_Count", 1))})
        oForm.Close()
    End Sub

    '外箱标签、产品标签：新增时带出当天日期；未确认时不能发送打印；加载数据（外箱标签查公司数据库，产品标签须有来源单号）
    <Theory, InlineData("SJ_PLOI", "OleDb is not implemented."), InlineData("SJ_PLOT", "请选择或者扫描录来源单号!")>
    Public Sub LabelDefaults(ByVal sClass As String, ByVal sScanMsg As String)
        Dim oForm = OpenScreen(sClass)
        App().ClickMenu("1282")
        ' The date field shows today's date in yyyyMMdd form once the label is put in add mode.
        Assert.Equal(Today.ToString("yyyyMMdd"), oForm.Items.Item("Date").Specific.String)
        App().ClickItem(oForm.UniqueID, "Create")
        Assert.Equal("请在确认模式下操作!", StatusBarText())
        App().ClickItem(oForm.UniqueID, "ScanLoca")
        Assert.Equal(sScanMsg, StatusBarText())
        oForm.Close()
    End Sub

    '临时信用额度：保存须有客户；审批须在确定模式，且额度、客户不能为空
    <Fact>
    Public Sub CreditApprovalChecks()
        Dim oForm = OpenScreen("SJ_TEMCR")
        ' The save is refused first for the missing customer. Approval then checks, in order, the
        ' mode, the credit amount and the customer, each stopping at the first failure.
        Assert.False(App().ClickItem(oForm.UniqueID, "1"))
        Assert.Equal("请选择授信客户代码!", StatusBarText())
        App().ClickItem(oForm.UniqueID, "Approval")
        Assert.Equal("请在确定模式下操作！", StatusBarText())
        oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
        App().ClickItem(oForm.UniqueID, "Approval")
        Assert.Equal("临时授信额度不能为空，请检查！", StatusBarText())
        ' Only the amount is filled in, so the next press gets past the amount check and stops at
        ' the empty customer.
        oForm.DataSources.DBDataSources.Item("@SJ_TEMCR").SetValue("U_Temcrel", 0, "5000")
        App().ClickItem(oForm.UniqueID, "Approval")
        Assert.Equal("客户编号不能为空，请检查！", StatusBarText())
        oForm.Close()
    End Sub

    '项目核算：项目代码为空不能保存；载入后仅驳回（R）状态可改表头；链接与页签可按
    <Fact>
    Public Sub ProjectLocksUnlessRejected()
        Dim oForm = OpenScreen("SJ_PRAT")
        Assert.False(App().ClickItem(oForm.UniqueID, "1"))
        Assert.Equal("不允许添加空数据!", StatusBarText())
        Dim oDS = oForm.DataSources.DBDataSources.Item("@SJ_MMSPRAT")
        ' Status Y is loaded first and then R. After each load the project code and customer
        ' fields must be enabled only for R.
        For Each s In {"Y", "R"}
            oDS.SetValue("U_WddStatus", 0, s)
            App().RaiseFormData(oForm.UniqueID, SAPbouiCOM.BoEventTypes.et_FORM_DATA_LOAD)
            Assert.Equal(s = "R", oForm.Items.Item("PratCode").Enabled And oForm.Items.Item("CardCode").Enabled)
        Next
        App().ClickItem(oForm.UniqueID, "LPratCode")
        ' LPratCode is pressed only to make sure it doesn't break the form. F8 must then move the
        ' form to pane 8.
        App().ClickItem(oForm.UniqueID, "F8")
        Assert.Equal(8, oForm.PaneLevel)
        oForm.Close()
    End Sub

    '须保存后（确定模式）才可用的按钮与页签：添加模式下按下时提示，逐个按下
    <Theory, InlineData("SJ_CKCJ", "UpDate", "请在确定模式下操作!"), InlineData("SJ_INSA", "TrBatch", "请在确定模式下操作！"),
        InlineData("SJ_OIGN", "CreBNum", "请添加或更新单据,请在【确认】模式下操作!"), InlineData("SJ_OIGN", "F3 F4", "请在确定模式下操作!"),
        InlineData("SJ_OINC", "CreBNum", "请添加或更新单据,请在【确认】模式下操作!"), InlineData("SJ_OINC", "F3 F4", "请在确定模式下操作!"),
        InlineData("SJ_SCHL", "DataPostJH APSend Approve Approve2 REJ", "请在确定模式下执行此操作!"), InlineData("SJ_SCHL", "F3 F4", "请在确定模式下操作!"),
        InlineData("SJ_REPL", "CreScan", "请在确定模式下操作!"), InlineData("SJ_OIGE", "F3 F4", "请在确定模式下操作!")>
    Public Sub SavedDocumentOnly(ByVal sClass As String, ByVal sItems As String, ByVal sMsg As String)
        Dim oForm = OpenScreen(sClass)
        ' sItems may hold several space-separated item UIDs. Each is pressed on the same unsaved
        ' form and must give the same message.
        For Each sItem In sItems.Split(" "c)
            App().ClickItem(oForm.UniqueID, sItem)
            Assert.Equal(sMsg, StatusBarText())
        Next
        oForm.Close()
    End Sub

    '批次调整的转换批次：发货失败（行缺原批次）或其后出错（收货取值查询需公司数据库）时回滚本次开始的事务，发货单不留下，再按仍可转换
    <Fact>
    Public Sub InsaTransferRollsBackOnFailure()
        Dim oApp = App(), oForm = OpenScreen("SJ_INSA")
        Dim oDS = oForm.DataSources.DBDataSources.Item("@SJ_INTSA1")
        ' Each "field=value" pair is split on "=" and written to row 0 of the detail source.
        ' U_BatchNum is deliberately left empty so that adding the goods issue fails.
        For Each s In {"U_ItemCode=A001", "U_NBatchNum=NB01", "U_NBatchQty=5", "U_WhsCodeOut=W01", "U_WhsCodeIn=W02"}
            oDS.SetValue(s.Split("="c)(0), 0, s.Split("="c)(1))
        Next
        oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
        oApp.ClickItem(oForm.UniqueID, "TrBatch")
        Assert.Equal({"创建失败!  Line 0: a batch without BatchNumber"}, oApp.MessageBoxes)
        ' After the failed issue no transaction may remain open on the company object, whichever
        ' of the two failures occurred.
        Assert.False(MMS.SboCompany.InTransaction)
        oDS.SetValue("U_BatchNum", 0, "B01")
        oApp.ClickItem(oForm.UniqueID, "TrBatch")
        ' With the old batch filled in, the issue step passes and the failure moves to a later
        ' query. The transaction must still be rolled back.
        Assert.Contains("Recordset.DoQuery", StatusBarText())
        Assert.False(MMS.SboCompany.InTransaction)
        Dim oIssue As SAPbobsCOM.Documents = MMS.SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oInventoryGenExit)
        ' GetByKey with the number shown in OutWHNO must find no goods issue, proving the
        ' rolled-back issue was not kept.
        Assert.False(oIssue.GetByKey(oForm.Items.Item("OutWHNO").Specific.String))
        oForm.Close()
    End Sub

    '批次调整的转换批次：没有可转换的行（无新批次）时不去添加空的发货单
    <Fact>
    Public Sub InsaTransferWithoutNewBatchAddsNothing()
        Dim oApp = App(), oForm = OpenScreen("SJ_INSA")
        ' Only an item code is set and no new batch. The transfer must then do nothing at all, not
        ' even show a failure box.
        oForm.DataSources.DBDataSources.Item("@SJ_INTSA1").SetValue("U_ItemCode", 0, "A001")
        oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
        oApp.ClickItem(oForm.UniqueID, "TrBatch")
        Assert.Empty(oApp.MessageBoxes)
        oForm.Close()
    End Sub

    '页签：切换到该页后查询需公司数据库，失败显示在状态栏
    <Theory, InlineData("SJ_BCPS", "F2"), InlineData("SJ_DNQC", "F3 F4")>
    Public Sub TabQueryNeedsDatabase(ByVal sClass As String, ByVal sTabs As String)
        Dim oForm = OpenScreen(sClass)
        For Each sTab In sTabs.Split(" "c)
            App().ClickItem(oForm.UniqueID, sTab)
            ' The tab's UID is "F" followed by the pane number, so F3 must show pane 3 and F4 pane
            ' 4.
            Assert.Equal(CInt(sTab.Substring(1)), oForm.PaneLevel)
            Assert.Contains("OleDb is not implemented.", StatusBarText())
        Next
        oForm.Close()
    End Sub

    '核料单：已创建发料单的不再一键出库；收货计划：发送打印须先选打印机
    <Theory, InlineData("SJ_SCHL", "U_DNnum", "12", "DataPostJH", "该单据已经创建发料单，操作终止！"),
        InlineData("SJ_REPL", "U_Wprint", "", "CreScan", "请您先选择打印机在操作！")>
    Public Sub SavedDocumentChecks(ByVal sClass As String, ByVal sField As String, ByVal sValue As String, ByVal sButton As String, ByVal sMsg As String)
        Dim oForm = OpenScreen(sClass)
        ' For SJ_SCHL a non-empty U_DNnum marks an issue as already created. For SJ_REPL an empty
        ' U_Wprint means no printer is chosen.
        oForm.DataSources.DBDataSources.Item("@" & sClass).SetValue(sField, 0, sValue)
        oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
        App().ClickItem(oForm.UniqueID, sButton)
        Assert.Equal(sMsg, StatusBarText())
        oForm.Close()
    End Sub

    '核料单：加行菜单给本窗体的明细表加行
    <Fact>
    Public Sub CheckSheetAddsRow()
        Dim oForm = OpenScreen("SJ_SCHL")
        Dim oMat As SAPbouiCOM.Matrix = oForm.Items.Item("Mat").Specific
        App().ClickMenu("1292")
        Dim iRows = oMat.RowCount
        Assert.True(iRows > 0)
        ' The item code goes into the last existing row, so that the next add-row appends after a
        ' filled row. The status bar must stay empty, meaning no error was raised.
        App().TypeValue(oForm.UniqueID, "Mat", "A001", iRows, "ItemCode")
        App().ClickMenu("1292")
        Assert.Equal(iRows + 1, oMat.RowCount)
        Assert.Equal("", StatusBarText())
        oForm.Close()
    End Sub

    '库存检验：更新按检验类型写选中行的日期（无选中行时也提示完毕）；批次页签查询需公司数据库
    <Fact>
    Public Sub StockCheckUpdate()
        Dim oForm = OpenScreen("SJ_ONQC")
        App().SelectCombo(oForm.UniqueID, "ChkType", "B")
        Dim a = App()
        ' No row is selected, yet the update still reports completion through a message box.
        a.ClickItem(oForm.UniqueID, "Update")
        Assert.Equal({"更新完毕!"}, a.MessageBoxes)
        App().ClickItem(oForm.UniqueID, "F3")
        Assert.Equal(3, oForm.PaneLevel)
        Assert.StartsWith("System.NotImplementedException: OleDb is not implemented.", StatusBarText())
        oForm.Close()
    End Sub

    '生产订单排单：页签切换
    <Fact>
    Public Sub OrderSplitTabs()
        Dim oForm = OpenScreen("SJ_LHWO")
        App().ClickItem(oForm.UniqueID, "F2")
        Assert.Equal(2, oForm.PaneLevel)
        App().ClickItem(oForm.UniqueID, "F1")
        Assert.Equal(1, oForm.PaneLevel)
        oForm.Close()
    End Sub

    '生产订单排单：确定模式下取消单据（确认后），写入失败时状态栏报告失败，不被悄悄吞掉
    <Fact>
    Public Sub OrderSplitCancelReportsFailure()
        Dim oForm = OpenScreen("SJ_LHWO")
        oForm.DataSources.DBDataSources.Item("@SJ_LHWO").SetValue("U_Status", 0, "P")
        oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
        Dim a = App()
        ' Menu 1284 cancels the document. The click returns False, the confirmation box is
        ' answered, and the failed write must show as an error in the status bar.
        Assert.False(a.ClickMenu("1284"))
        Assert.Equal({"确认要取消单据?"}, a.MessageBoxes)
        Assert.Equal("单据取消失败! OleDb is not implemented.", StatusBarText())
        Assert.True(StatusBarIsError())
        oForm.Close()
    End Sub

    '仓库标签：复制 Excel 先查打印状态，需公司数据库
    <Fact>
    Public Sub LabelRowsCheckPrintState()
        Dim oForm = OpenScreen("SJ_WHSC")
        App().ClickItem(oForm.UniqueID, "CopyExcle")
        Assert.Equal("OleDb is not implemented.", StatusBarText())
        oForm.Close()
    End Sub

    '仓库标签：带小数的每张标签数量按实际商数拆分张数（25 按每张 2.5 为 10 张，无尾数）
    <Fact>
    Public Sub LabelSplitWithDecimalQuantity()
        Dim oForm = OpenScreen("SJ_WHSC")
        Dim oMat As SAPbouiCOM.Matrix = oForm.Items.Item("Mat1").Specific
        App().ClickMenu("1282")
        ' 25 split at 2.5 per label gives 10 labels (ZS) with a remainder (QtyS) of 0.
        App().TypeValue(oForm.UniqueID, "Mat1", "25", 1, "WHQty")
        App().TypeValue(oForm.UniqueID, "Mat1", "2.5", 1, "Qty")
        Assert.Equal(10.0, CDbl(oMat.Columns.Item("ZS").Cells.Item(1).Specific.String))
        Assert.Equal(0.0, CDbl(oMat.Columns.Item("QtyS").Cells.Item(1).Specific.String))
        oForm.Close()
    End Sub

    '裁切计划设定：确认须在确定模式；加行后保存前删去空的物料行，添加需公司数据库；载入已确认的单据锁定明细
    <Fact>
    Public Sub CutSettingDropsEmptyRows()
        Dim oForm = OpenScreen("SJ_SFXD")
        Dim oMat As SAPbouiCOM.Matrix = oForm.Items.Item("Mat2").Specific
        App().ClickItem(oForm.UniqueID, "F2")
        Assert.Equal(2, oForm.PaneLevel)
        App().ClickItem(oForm.UniqueID, "App")
        Assert.Equal("请在确定模式下执行此操作！", StatusBarText())
        App().ClickMenu("1292")
        ' Each material code is typed and then a row is added, giving rows M1, M2 and one blank
        ' row. The blank row must be dropped before the add fails.
        For r = 1 To 2
            App().TypeValue(oForm.UniqueID, "Mat2", "M" & r, r, "MatCode")
            App().ClickMenu("1292")
        Next
        Assert.Equal(3, oMat.RowCount)
        Assert.False(App().ClickItem(oForm.UniqueID, "1"))
        Assert.Equal(2, oMat.RowCount)
        Assert.Equal("The company database is not available here: adding SJ_SFXD needs it.", StatusBarText())
        oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
        ' After switching to OK mode, the load event must lock both the matrix "Mat" and the item
        ' code.
        App().RaiseFormData(oForm.UniqueID, SAPbouiCOM.BoEventTypes.et_FORM_DATA_LOAD)
        Assert.False(oForm.Items.Item("Mat").Enabled Or oForm.Items.Item("ItemCode").Enabled)
        oForm.Close()
    End Sub

    '采购订单交期：查询需公司数据库，失败显示在状态栏，表格不变
    <Fact>
    Public Sub DeliveryDateQueryReportsFailure()
        Dim oForm = OpenScreen("SJ_ORDRL")
        App().TypeValue(oForm.UniqueID, "PO", "15")
        App().ClickItem(oForm.UniqueID, "Find")
        Assert.StartsWith("System.NotImplementedException: OleDb is not implemented.", StatusBarText())
        ' The query fails before anything is filled in, so the grid must still have no rows.
        Assert.Equal(0, CType(oForm.Items.Item("Grid").Specific, SAPbouiCOM.Grid).Rows.Count)
        oForm.Close()
    End Sub
End Class
