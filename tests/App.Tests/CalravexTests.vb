'CALRAVEX_* 与 XS_* 窗体及其选择窗，经启动代码的路由，由桩客户端扮演用户操作
Public Class CalravexTests
    ''' <summary>
    ''' Every helper and test drives the screens and reads the status bar and message boxes through
    ''' this one application object, so what a test asserts is what its own clicks and typing
    ''' produced.
    ''' </summary>
    Private ReadOnly a As SAPbouiCOM.Application = App()

    '选择来自列表选中的一行：列名、值成对给出
    Private Function Chosen(ParamArray kv() As String) As SAPbouiCOM.DataTable
        ' kv alternates column name and value, so an odd count makes kv(i + 1) run past the end in
        ' the second loop. All columns are added before the row so that every SetValue hits an
        ' existing column. For example, Chosen("ItemCode", "A001", "ItemName", "螺丝") gives the
        ' columns ItemCode and ItemName, and row 0 holds A001 and 螺丝.
        Dim dt As New SAPbouiCOM.DataTable()
        For i As Integer = 0 To kv.Length - 1 Step 2
            dt.Columns.Add(kv(i), SAPbouiCOM.BoFieldsType.ft_AlphaNumeric)
        Next
        ' Exactly one row is added, at index 0, and the value loop writes only to that row.
        dt.Rows.Add(1)
        For i As Integer = 0 To kv.Length - 1 Step 2
            dt.SetValue(kv(i), 0, kv(i + 1))
        Next
        Return dt
    End Function

    Private Function Mat(ByVal f As SAPbouiCOM.Form, ByVal sMat As String) As SAPbouiCOM.Matrix
        ' Specific is late-bound and converted to Matrix on return, so naming an item that is not
        ' a matrix fails here rather than in the caller.
        Return f.Items.Item(sMat).Specific
    End Function

    Private Function Cell(ByVal f As SAPbouiCOM.Form, ByVal sMat As String, ByVal sCol As String, ByVal iRow As Integer) As String
        ' Matrix rows are counted from 1 in these tests, while the grid's DataTable rows count
        ' from 0. Cell(f, "Mat1", "ItemName", 2) is the second line, but dt.GetValue("质检员", 1) is
        ' the second grid row.
        Return Mat(f, sMat).Columns.Item(sCol).Cells.Item(iRow).Specific.Value
    End Function

    Private Function Text(ByVal f As SAPbouiCOM.Form, ByVal sItem As String) As String
        ' Returns the item's raw string value, so dates compare in their stored yyyyMMdd form, as
        ' the assertion against Date.Now.ToString("yyyyMMdd") relies on.
        Return f.Items.Item(sItem).Specific.Value
    End Function

    Private Function Grid(ByVal f As SAPbouiCOM.Form) As SAPbouiCOM.DataTable
        ' Grid screens are seeded and checked through their data table named "DataTable", so rows
        ' and cell values set directly on it raise no item events; only the later clicks and
        ' typing do.
        Return f.DataSources.DataTables.Item("DataTable")
    End Function

    '按父窗体的按钮打开选择窗，返回选择窗
    Private Function Picker(ByVal f As SAPbouiCOM.Form, ByVal sButton As String) As SAPbouiCOM.Form
        ' The picker is whatever form is active after the click. If the button opens nothing, the
        ' parent comes back, and the IsType assertions that follow fail.
        a.ClickItem(f.UniqueID, sButton)
        Return a.Forms.ActiveForm
    End Function

    <Fact>
    Public Sub BPPR_ChosenItemsBecomeLinesAndTakeHeaderDate()
        Dim f = OpenScreen("CALRAVEX_BPPR")
        Assert.Equal("OleDb is not implemented.", a.StatusBarText) '公司数据库不在：权限检查的失败经路由报告
        a.ClickMenu("1282")
        Assert.Equal(Date.Now.ToString("yyyyMMdd"), Text(f, "DocDate"))
        a.ChooseFromList(f.UniqueID, "Mat1", Chosen("ItemCode", "A001", "ItemName", "螺丝"), 1, "ItemCode")
        a.ChooseFromList(f.UniqueID, "Mat1", Chosen("ItemCode", "B002", "ItemName", "垫片"), 2, "ItemCode")
        Assert.Equal(3, Mat(f, "Mat1").RowCount)
        ' Typing the header date raises the prompt. Both chosen lines then carry 20240601, which
        ' shows the answer given to the prompt leads to the copy.
        a.TypeValue(f.UniqueID, "SDate", "20240601")
        Assert.Contains("是否将表头日期更新到行日期?", a.MessageBoxes)
        Assert.Equal("垫片", Cell(f, "Mat1", "ItemName", 2))
        Assert.Equal("20240601", Cell(f, "Mat1", "SDate", 1))
        Assert.Equal("20240601", Cell(f, "Mat1", "SDate", 2))
    End Sub

    <Fact>
    Public Sub BPPR_NextNewDocumentTakesLinesAndFindTakesAnyStatus()
        Dim f = OpenScreen("CALRAVEX_BPPR")
        a.ClickMenu("1282")
        ' After a data-add event the matrix is still enabled, so the next document can take chosen
        ' lines at once.
        a.RaiseFormData(f.UniqueID, SAPbouiCOM.BoEventTypes.et_FORM_DATA_ADD) '添加成功后窗体仍在添加模式
        Assert.True(f.Items.Item("Mat1").Enabled)
        a.ChooseFromList(f.UniqueID, "Mat1", Chosen("ItemCode", "A001", "ItemName", "螺丝"), 1, "ItemCode")
        Assert.Equal("A001", Cell(f, "Mat1", "ItemCode", 1))
        ' In find mode with status Y, pressing 1 needs the company database. The failure escapes
        ' ClickItem as an InvalidOperationException instead of reaching the status bar.
        a.ClickMenu("1281")
        a.SelectCombo(f.UniqueID, "Status", "Y") '按已批准查找: 查找要公司数据库
        Assert.Contains("finding a record", Assert.Throws(Of InvalidOperationException)(Function() a.ClickItem(f.UniqueID, "1")).Message)
    End Sub

    <Fact>
    Public Sub BPSR_ApprovedDocumentIsNotUpdated()
        Dim f = OpenScreen("CALRAVEX_BPSR")
        a.SelectCombo(f.UniqueID, "Status", "Y")
        ' ClickItem returns False when the handler refuses the event, and the form stays in add
        ' mode.
        Assert.False(a.ClickItem(f.UniqueID, "1"))
        Assert.Equal("已请单据不允许更新!", a.StatusBarText)
        Assert.Equal(SAPbouiCOM.BoFormMode.fm_ADD_MODE, f.Mode)
        ' AppOK is refused outside OK mode, and the form is still in add mode here.
        a.ClickItem(f.UniqueID, "AppOK")
        Assert.Equal("请在确定模式下操作!", a.StatusBarText)
    End Sub

    <Fact>
    Public Sub OUBC_InspectorCopiedToCheckedRows()
        Dim f = OpenScreen("CALRAVEX_OUBC")
        Dim dt = Grid(f)
        dt.Rows.Add(3) '查询载入的送检行
        ' Rows 0 and 2 are checked, and only row 1 has an inspector.
        dt.SetValue("选择", 0, "Y") : dt.SetValue("选择", 2, "Y") : dt.SetValue("质检员", 1, "张三")
        ' Double-clicking row 1's inspector cell copies 张三 into the other checked rows, 0 and 2.
        ' The source row itself need not be checked.
        a.DoubleClickItem(f.UniqueID, "Grid", 1, "质检员")
        Assert.Contains("是否讲其他选中行设置为当前质检员 - 【张三】?", a.MessageBoxes)
        Assert.Equal("张三", dt.GetValue("质检员", 0))
        Assert.Equal("张三", dt.GetValue("质检员", 2))
        ' With every row unchecked, Confirm is refused with a status message.
        dt.SetValue("选择", 0, "") : dt.SetValue("选择", 2, "")
        a.ClickItem(f.UniqueID, "Confirm")
        Assert.Equal("请至少勾选一行需要反馈检验结果的数据行！", a.StatusBarText)
    End Sub

    <Fact>
    Public Sub PIBC_ConfirmReportsEachFailedRowAndReloads()
        Dim f = OpenScreen("CALRAVEX_PIBC")
        Dim dt = Grid(f)
        dt.Rows.Add(2)
        For r As Integer = 0 To 1
            dt.SetValue("选择", r, "Y") : dt.SetValue("是否检验", r, "N") : dt.SetValue("送检单", r, "P" & r) : dt.SetValue("物料描述", r, "螺丝" & r)
        Next
        a.ClickItem(f.UniqueID, "Confirm")
        ' There is one confirmation, then one continue prompt for each failed row: 1 + 2 = 3.
        ' Index 2 is row P1's prompt, so the prompts come in row order and the second row was
        ' still reached after the first failed.
        Assert.Equal(3, a.MessageBoxes.Count) '确认一次，每行写库失败各问一次是否继续
        Assert.StartsWith("送检单 - [P1]对应 物料 - [螺丝1]，检验结果确认失败！", a.MessageBoxes(2))
        Assert.Equal("查询数据失败，请联系管理员！", a.StatusBarText)
        ' After the confirm loop the grid is reloaded; the query fails, and the table is left with
        ' zero rows.
        Assert.Equal(0, dt.Rows.Count)
    End Sub

    <Fact>
    Public Sub PIBC_UnreadableDateIsReported()
        Dim f = OpenScreen("CALRAVEX_PIBC")
        a.TypeValue(f.UniqueID, "SDate", "abc")
        ' The status bar is cleared first, so the assertion sees only what DataLoad reports, which
        ' includes the unreadable text "abc".
        a.SetStatusBarMessage("")
        a.ClickItem(f.UniqueID, "DataLoad")
        Assert.Contains("abc", a.StatusBarText)
    End Sub

    <Fact>
    Public Sub PRBC_BlankInspectorClearsCheckedRows()
        Dim f = OpenScreen("CALRAVEX_PRBC")
        Dim dt = Grid(f)
        dt.Rows.Add(2)
        dt.SetValue("选择", 0, "Y") : dt.SetValue("选择", 1, "Y") : dt.SetValue("质检员", 1, "李四")
        ' Row 0's inspector is blank, so the double-click clears the inspector of the checked rows
        ' instead of copying; row 1 loses 李四.
        a.DoubleClickItem(f.UniqueID, "Grid", 0, "质检员")
        Assert.Contains("是否清空当前选中行数据的质检员?", a.MessageBoxes)
        Assert.Equal("", dt.GetValue("质检员", 1))
        ' With a warehouse filled in, DataLoad gets as far as the query, and its failure is
        ' reported.
        a.TypeValue(f.UniqueID, "WhsCode", "W01")
        a.ClickItem(f.UniqueID, "DataLoad")
        Assert.Equal("查询数据失败，请联系管理员！", a.StatusBarText)
    End Sub

    <Theory>
    <InlineData("CALRAVEX_PRBC")>
    <InlineData("CALRAVEX_OUBC")>
    Public Sub PRBC_OUBC_ConfirmReportsAFailedRow(screen As String)
        Dim f = OpenScreen(screen)
        Dim dt = Grid(f)
        dt.Rows.Add(1)
        dt.SetValue("选择", 0, "Y") : dt.SetValue("是否检验", 0, "N") : dt.SetValue("送检单号", 0, "P0") : dt.SetValue("物料描述", 0, "螺丝")
        a.ClickItem(f.UniqueID, "Confirm")
        ' One confirmation plus one continue prompt for the single failed row gives 2.
        Assert.Equal(2, a.MessageBoxes.Count) '确认一次，写库失败问一次是否继续
        Assert.StartsWith("送检单 - [P0]对应 物料 - [螺丝]，检验结果确认失败！", a.MessageBoxes(1))
    End Sub

    <Fact>
    Public Sub PDDW_InspectionItemFillsLineAndEmptyLinesAreRefused()
        Dim f = OpenScreen("CALRAVEX_PDDW")
        a.ClickMenu("1292")
        a.ChooseFromList(f.UniqueID, "Mat1", Chosen("Code", "D01", "Name", "外观", "U_DeteTool", "目视", "U_PassCaps", "1", "U_PassLow", "0"), 1, "DetePro")
        Assert.Equal("外观", Cell(f, "Mat1", "DeteDesc", 1))
        Assert.Equal("目视", Cell(f, "Mat1", "DeteTool", 1))
        ' Pressing 1 is refused because of empty data, and the line count stays at 1.
        Assert.False(a.ClickItem(f.UniqueID, "1"))
        Assert.Equal("不允许添加空数据!", a.StatusBarText)
        Assert.Equal(1, Mat(f, "Mat1").RowCount)
        ' Clearing the status first lets the final assertion show that deleting a line in add mode
        ' sets no status message.
        a.SetStatusBarMessage("")
        a.ClickMenu("1293") '添加模式下删行: 不按 1 添加单据
        Assert.Contains("确认要删除该行?", a.MessageBoxes)
        Assert.Equal("", a.StatusBarText)
    End Sub

    <Fact>
    Public Sub PDDW_SJ_OpensFromCopyFromWithTypeAndLocksParent()
        Dim f = OpenScreen("CALRAVEX_PDDW")
        ' The header Type chosen on the parent is passed to the picker, which shows it as C.
        a.SelectCombo(f.UniqueID, "Type", "C")
        Dim p = Picker(f, "CopyFrom")
        Assert.IsType(Of CALRAVEX_PDDW_SJ)(ClassOf(p.UniqueID))
        Assert.Equal("C", Text(p, "Type"))
        ' While the picker is open, the parent refuses pressing 1.
        Assert.False(a.ClickItem(f.UniqueID, "1"))
        a.ClickItem(p.UniqueID, "Select")
        Assert.Equal("请选择数据!", a.StatusBarText)
        a.ClickItem(p.UniqueID, "DataLoad")
        Assert.StartsWith("System.NotImplementedException: OleDb is not implemented.", a.StatusBarText)
        a.CloseForm(p.UniqueID)
        ' Once the picker is closed, GlobalObject.Form_ModuleHas has no entry for the parent's
        ' UniqueID.
        Assert.False(GlobalObject.Form_ModuleHas.ContainsKey(f.UniqueID))
    End Sub

    <Fact>
    Public Sub PPDW_RequiredDateAndTimeCopiedToLines()
        Dim f = OpenScreen("CALRAVEX_PPDW")
        a.ClickMenu("1292")
        a.TypeValue(f.UniqueID, "Mat1", "D01", 1, "DetePro")
        a.ClickMenu("1292")
        a.TypeValue(f.UniqueID, "DocTime", "0930")
        a.TypeValue(f.UniqueID, "DocDate", "20240701")
        Assert.Equal("20240701", Cell(f, "Mat1", "ClaimDate", 2))
        Assert.Equal("0930", Cell(f, "Mat1", "ClaimTime", 1))
        Assert.False(a.ClickItem(f.UniqueID, "1"))
        ' Adding is refused first for the missing supplier, before anything else is checked.
        Assert.Equal("供应商代码缺失，字段供应商!", a.StatusBarText)
        a.SetStatusBarMessage("")
        a.ClickMenu("1293") '添加模式下删行: 不按 1 添加单据
        Assert.Contains("确认要删除该行?", a.MessageBoxes)
        Assert.Equal("", a.StatusBarText)
    End Sub

    <Fact>
    Public Sub PPDW1_OpensWithSupplierAndNeedsAFilter()
        Dim f = OpenScreen("CALRAVEX_PPDW")
        a.TypeValue(f.UniqueID, "CardCode", "V001")
        Dim p = Picker(f, "CopyFrom")
        Assert.IsType(Of CALRAVEX_PPDW1)(ClassOf(p.UniqueID))
        ' The picker opens with Type S and the supplier code taken from the parent.
        Assert.Equal("S", Text(p, "Type"))
        Assert.Equal("V001", Text(p, "CardCode"))
        ' With the supplier cleared and no order number, DataLoad asks for at least one of them.
        a.TypeValue(p.UniqueID, "CardCode", "")
        a.ClickItem(p.UniqueID, "DataLoad")
        Assert.Equal("请录入要查询的客户编码或采购订单编号！", a.StatusBarText)
    End Sub

    <Fact>
    Public Sub PROM_NonOrderTypeOpensItemLine()
        Dim f = OpenScreen("CALRAVEX_PROM")
        ' Order type C gives one line with an editable ItemCode.
        a.SelectCombo(f.UniqueID, "DocType", "C")
        Assert.Equal(1, Mat(f, "Mat").RowCount)
        Assert.True(Mat(f, "Mat").Columns.Item("ItemCode").Editable)
        ' The chosen item fills ItemGG from U_ItemGG, WhsCode from DfltWH and TWhsCode from
        ' U_PrdWhsCode.
        a.ChooseFromList(f.UniqueID, "Mat", Chosen("ItemCode", "A001", "ItemName", "螺丝", "U_ItemGG", "M6", "DfltWH", "01", "U_PrdWhsCode", "X01"), 1, "ItemCode")
        Assert.Equal("M6", Cell(f, "Mat", "ItemGG", 1))
        Assert.Equal("01", Cell(f, "Mat", "WhsCode", 1))
        Assert.Equal("X01", Cell(f, "Mat", "TWhsCode", 1))
        a.ClickItem(f.UniqueID, "Copy")
        Assert.Equal("请先填写流程单号！", a.StatusBarText)
    End Sub

    <Fact>
    Public Sub PROM_PROR_DeleteRowKeepsItemLines()
        ' The same sequence runs on both screens, each opened fresh.
        For Each sScreen As String In {"CALRAVEX_PROM", "CALRAVEX_PROR"}
            Dim f = OpenScreen(sScreen)
            a.SelectCombo(f.UniqueID, "DocType", "C")
            a.ChooseFromList(f.UniqueID, "Mat", Chosen("ItemCode", "A001", "ItemName", "螺丝"), 1, "ItemCode")
            a.ClickMenu("1292")
            a.ChooseFromList(f.UniqueID, "Mat", Chosen("ItemCode", "B002", "ItemName", "垫片"), 2, "ItemCode")
            a.ClickMenu("1292")
            a.ClickMenu("1293") '删行后只清掉没有物料的空行
            Assert.Equal("A001", Cell(f, "Mat", "ItemCode", 1))
            Assert.Equal("B002", Cell(f, "Mat", "ItemCode", 2))
        Next
    End Sub

    <Fact>
    Public Sub PROM1_OpensFromOrderSelection()
        Dim f = OpenScreen("CALRAVEX_PROM")
        a.SelectCombo(f.UniqueID, "DocType", "A")
        Dim p = Picker(f, "ProReceipt")
        Assert.IsType(Of CALRAVEX_PROM1)(ClassOf(p.UniqueID))
        ' The picker opens even though loading its list of document makers fails.
        Assert.Equal("OleDb is not implemented.", a.StatusBarText) '制单人清单要查公司数据库
        a.ClickItem(p.UniqueID, "Select")
        Assert.Equal("请选择数据!", a.StatusBarText)
        a.CloseForm(p.UniqueID)
        Assert.False(GlobalObject.Form_ModuleHas.ContainsKey(f.UniqueID))
    End Sub

    <Fact>
    Public Sub PROR_ReceiptTypeLinesAndCancelOnlyWhenSaved()
        Dim f = OpenScreen("CALRAVEX_PROR")
        ' Type D gives one line where ItemCode is editable and WhsCode is not.
        a.SelectCombo(f.UniqueID, "DocType", "D")
        Assert.Equal(1, Mat(f, "Mat").RowCount)
        Assert.True(Mat(f, "Mat").Columns.Item("ItemCode").Editable)
        Assert.False(Mat(f, "Mat").Columns.Item("WhsCode").Editable)
        ' Cancelling asks for confirmation, then is refused outside OK mode, and ClickMenu returns
        ' False.
        Assert.False(a.ClickMenu("1284"))
        Assert.Contains("确认要取消单据?", a.MessageBoxes)
        Assert.Equal("请在确定模式下操作!", a.StatusBarText)
    End Sub

    <Fact>
    Public Sub PROR1_OpensWithReturnTypeAndLoads()
        Dim f = OpenScreen("CALRAVEX_PROR")
        a.SelectCombo(f.UniqueID, "DocType", "B")
        Dim p = Picker(f, "ProReceipt")
        Assert.IsType(Of CALRAVEX_PROR1)(ClassOf(p.UniqueID))
        ' Opening the picker records the parent's DocType in the shared GlobalObject.sDocType.
        Assert.Equal("B", GlobalObject.sDocType)
        a.ClickItem(p.UniqueID, "Select")
        Assert.Equal("请选择数据!", a.StatusBarText)
    End Sub

    <Fact>
    Public Sub REPY_PriceGivesLineTotalsAndDocTotal()
        Dim f = OpenScreen("CALRAVEX_REPY")
        Dim ds = f.DataSources.DBDataSources.Item("@SJ_MMSOUDP1") '收货单选择载入的两行
        ' The data source is given a second record, so the loop writes rows 0 and 1: quantities 10
        ' and 3, with totals starting at 0.
        ds.InsertRecord(1)
        For r As Integer = 0 To 1
            ds.SetValue("U_OWORNO", r, "10" & r) : ds.SetValue("U_OUFBQty", r, {"10", "3"}(r)) : ds.SetValue("U_LineTotal", r, "0")
        Next
        ' The records are loaded into the matrix, so the price edits that follow act on these
        ' quantities.
        Mat(f, "Mat").LoadFromDataSource()
        a.TypeValue(f.UniqueID, "Mat", "2.5", 1, "PriceBefDi")
        a.TypeValue(f.UniqueID, "Mat", "4", 2, "PriceBefDi")
        Assert.Equal("25", Cell(f, "Mat", "LineTotal", 1))
        Assert.Equal("37", Text(f, "DocTotal"))
        Assert.False(a.ClickItem(f.UniqueID, "1"))
        Assert.Equal("请选择供应商代码!", a.StatusBarText)
    End Sub

    <Fact>
    Public Sub REPY1_OpensForSupplierAndNeedsExpenseGroup()
        Dim f = OpenScreen("CALRAVEX_REPY")
        ' Without a supplier code, CopyFrom is refused and no picker opens.
        a.ClickItem(f.UniqueID, "CopyFrom")
        Assert.Equal("请选择客户编码！", a.StatusBarText)
        a.TypeValue(f.UniqueID, "CardCode", "V100")
        Dim p = Picker(f, "CopyFrom")
        Assert.IsType(Of CALRAVEX_REPY1)(ClassOf(p.UniqueID))
        Assert.Equal("V100", Text(p, "CardCode"))
        ' One grid row is added and clicked so that Select has a chosen row and goes on to check
        ' the expense group setting.
        Grid(p).Rows.Add(1)
        a.ClickItem(p.UniqueID, "Grid", 0)
        a.ClickItem(p.UniqueID, "Select")
        Assert.Equal("委外费用组未设置，请设置并重新登陆系统!", a.StatusBarText)
    End Sub

    <Fact>
    Public Sub XQGX_ChosenItemAndUpdatedDocumentRefused()
        Dim f = OpenScreen("CALRAVEX_XQGX")
        ' Choosing on the ItemCode field fills ItemName, and fills OriginOf from U_OriginOf.
        a.ChooseFromList(f.UniqueID, "ItemCode", Chosen("ItemCode", "A001", "ItemName", "胶水", "Spec", "500ml", "U_OriginOf", "上海"))
        Assert.Equal("胶水", Text(f, "ItemName"))
        Assert.Equal("上海", Text(f, "OriginOf"))
        a.SelectCombo(f.UniqueID, "Status", "Y")
        Assert.False(a.ClickItem(f.UniqueID, "1"))
        Assert.Equal("已请单据不允许更新!", a.StatusBarText)
    End Sub

    <Fact>
    Public Sub XQGX_L1_OpensFromLoadAndNeedsSelection()
        Dim f = OpenScreen("CALRAVEX_XQGX")
        ' DataLoad opens the L1 picker, and loading it reports completion.
        Dim p = Picker(f, "DataLoad")
        Assert.IsType(Of RENVATEC.CALRAVEX_XQGX_L1)(ClassOf(p.UniqueID))
        Assert.Equal("加载完成!", a.StatusBarText)
        a.ClickItem(p.UniqueID, "Select")
        Assert.Equal("请选择数据!", a.StatusBarText)
    End Sub

    <Fact>
    Public Sub XS_INCO_ReceivedAmountSummedOverCheckedRows()
        Dim f = OpenScreen("XS_INCO")
        a.SelectCombo(f.UniqueID, "Total", "A")
        Dim dt = Grid(f)
        dt.Rows.Add(3)
        dt.SetValue("选择", 0, "Y") : dt.SetValue("选择", 2, "Y")
        ' Rows 0 and 2 are checked, so ActPaySum counts only 60 + 20 = 80 and ignores row 1's 45.
        a.TypeValue(f.UniqueID, "Grid", "60", 0, "到账金额")
        a.TypeValue(f.UniqueID, "Grid", "45", 1, "到账金额")
        a.TypeValue(f.UniqueID, "Grid", "20", 2, "到账金额")
        Assert.Equal("80", Text(f, "ActPaySum"))
        a.ClickItem(f.UniqueID, "Find")
        Assert.StartsWith("System.NotImplementedException: OleDb is not implemented.", a.StatusBarText)
    End Sub

    '到账确认：未勾选行的到账金额清空后确认，该行不写也不出错，确认完毕后重新查询
    <Fact>
    Public Sub XS_INCO_ConfirmSkipsAnUncheckedRowWithAClearedAmount()
        Dim f = OpenScreen("XS_INCO")
        a.SelectCombo(f.UniqueID, "Total", "A")
        Dim dt = Grid(f)
        dt.Rows.Add(1)
        a.TypeValue(f.UniqueID, "Grid", "", 0, "到账金额")
        a.ClickItem(f.UniqueID, "Lock")
        ' Exactly one message box appears, so the cleared unchecked row raised no prompt of its
        ' own before the requery failed.
        Assert.Equal({"到账确认完毕!"}, a.MessageBoxes)
        Assert.StartsWith("System.NotImplementedException: OleDb is not implemented.", a.StatusBarText)
    End Sub

    <Fact>
    Public Sub XS_OINV_SumsOfCheckedLines()
        Dim f = OpenScreen("XS_OINV")
        a.ClickMenu("1292")
        a.TypeValue(f.UniqueID, "Mat1", "A001", 1, "ItemCode")
        a.ClickMenu("1292")
        a.TypeValue(f.UniqueID, "Mat1", "B002", 2, "ItemCode")
        a.TypeValue(f.UniqueID, "Mat1", "100", 1, "Total") : a.TypeValue(f.UniqueID, "Mat1", "60", 2, "Total")
        a.TypeValue(f.UniqueID, "Mat1", "80", 1, "PayTotal")
        a.ClickItem(f.UniqueID, "Mat1", 1, "Select")
        a.TypeValue(f.UniqueID, "Mat1", "40", 2, "PayTotal")
        Assert.Equal("80", Text(f, "PaySum"))
        Assert.Equal("100", Text(f, "TotalSum"))
        a.ClickItem(f.UniqueID, "Copy")
        Assert.Equal("先选择客户代码!", a.StatusBarText)
    End Sub

    <Fact>
    Public Sub XS_OINV_RefusedClickWhileSelectionOpenRunsNoHandler()
        Dim f = OpenScreen("XS_OINV")
        a.TypeValue(f.UniqueID, "CardCode", "C001")
        Dim p = Picker(f, "Copy")
        a.SetStatusBarMessage("")
        Assert.False(a.ClickItem(f.UniqueID, "1"))
        Assert.Equal("", a.StatusBarText) '保存前的行清理与空数据检查不再对被拒的事件运行
        ' The refused click leaves the picker as the active form; it is closed so that it does not
        ' remain open.
        Assert.Same(p, a.Forms.ActiveForm)
        a.CloseForm(p.UniqueID)
    End Sub

    <Fact>
    Public Sub XS_LOINV_OpensForCustomer()
        Dim f = OpenScreen("XS_OINV")
        a.TypeValue(f.UniqueID, "CardCode", "C001")
        Dim p = Picker(f, "Copy")
        ' The customer code typed on the invoice screen is carried into the picker.
        Assert.IsType(Of RENVATEC.XS_LOINV)(ClassOf(p.UniqueID))
        Assert.Equal("C001", Text(p, "CardCode"))
        a.ClickItem(p.UniqueID, "Select")
        Assert.Equal("请选择数据!", a.StatusBarText)
        a.CloseForm(p.UniqueID)
        Assert.False(GlobalObject.Form_ModuleHas.ContainsKey(f.UniqueID))
    End Sub

    <Fact>
    Public Sub XS_VATI_LineTotalIsQuantityTimesPrice()
        Dim f = OpenScreen("XS_VATI")
        a.ClickMenu("1292")
        a.TypeValue(f.UniqueID, "Mat1", "A001", 1, "ItemCode")
        a.TypeValue(f.UniqueID, "Mat1", "3.5", 1, "Price")
        a.TypeValue(f.UniqueID, "Mat1", "2", 1, "Quantity")
        ' The line total is worked out as quantity times price once the quantity is entered: 2 ×
        ' 3.5 = 7.
        Assert.Equal("7", Cell(f, "Mat1", "Total", 1))
        ' App is refused outside OK mode.
        a.ClickItem(f.UniqueID, "App")
        Assert.Equal("请在确定模式下操作!", a.StatusBarText)
    End Sub

    <Fact>
    Public Sub XS_LVATI_OpensForCustomerAndLoadNeedsDatabase()
        Dim f = OpenScreen("XS_VATI")
        ' Without a customer code, Copy is refused before any picker opens.
        a.ClickItem(f.UniqueID, "Copy")
        Assert.Equal("先选择客户代码!", a.StatusBarText)
        a.TypeValue(f.UniqueID, "CardCode", "C002")
        Dim p = Picker(f, "Copy")
        Assert.IsType(Of RENVATEC.XS_LVATI)(ClassOf(p.UniqueID))
        Assert.Equal("C002", Text(p, "CardCode"))
        a.ClickItem(p.UniqueID, "DataLoad")
        Assert.StartsWith("System.NotImplementedException: OleDb is not implemented.", a.StatusBarText)
    End Sub
End Class
