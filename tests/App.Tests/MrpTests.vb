'物料需求计划 (MRP_*) 各窗体：经启动代码的路由与桩客户端操作
Public Class MrpTests
    ''' <summary>
    ''' Creates a form straight from an XML resource embedded in the assembly of MMS.Start, through
    ''' PublicFun.FormCreate with the shared MMS.FormCount. Unlike OpenScreen it skips the menu
    ''' route, so no parent link exists, and tests that need one register it in the maps themselves.
    ''' </summary>
    Private Function Pick(ByVal sXml As String) As SAPbouiCOM.Form
        App()
        Return PublicClass.PublicFun.FormCreate(MMS.SboApplication, Reflection.Assembly.GetAssembly(GetType(MMS.Start)).GetManifestResourceStream(sXml), MMS.FormCount)
    End Function

    ''' <summary>
    ''' Fills the grid's own DataTable and returns it. The row count comes from the first argument:
    ''' "P1|P2" gives two rows, and "|" gives two empty cells. Every argument must split into at
    ''' least that many parts. The table should start empty, because values go to rows 0 to n - 1
    ''' whatever rows were there before.
    ''' </summary>
    Private Function Rows(ByVal oForm As SAPbouiCOM.Form, ByVal sGrid As String, ByVal ParamArray sCells() As String) As SAPbouiCOM.DataTable
        '按列顺序填网格：每列一组值，值之间用 | 分隔
        Dim oDT As SAPbouiCOM.DataTable = oForm.Items.Item(sGrid).Specific.DataTable
        Dim n As Integer = sCells(0).Split("|"c).Length
        oDT.Rows.Add(n)
        For c As Integer = 0 To sCells.Length - 1
            For r As Integer = 0 To n - 1
                ' Values are set by column position, not name, so argument order must match the
                ' grid's column order; every value goes in as a string.
                oDT.SetValue(c, r, sCells(c).Split("|"c)(r))
            Next
        Next
        Return oDT
    End Function

    <Fact>
    Public Sub APPL_FindReportsMissingDatabase()
        Dim f = OpenScreen("MRP_APPL")
        Assert.IsType(Of MMS.MRP_APPL)(ClassOf(f.UniqueID))
        ' Find queries the database; the failure shows in the status bar and the result table
        ' keeps no rows.
        App().ClickItem(f.UniqueID, "Find")
        Assert.StartsWith("System.NotImplementedException: OleDb is not implemented.", StatusBarText())
        Assert.Equal(0, f.DataSources.DataTables.Item("DataTable").Rows.Count)
    End Sub

    <Fact>
    Public Sub BOMC_PaneFollowsChoiceAndUpdateNeedsData()
        Dim f = OpenScreen("MRP_BOMC"), a = App()
        ' Choosing B in the Select combo switches to pane 2 and A switches back to pane 1; Update
        ' with no data shows a message box.
        a.SelectCombo(f.UniqueID, "Select", "B")
        Assert.Equal(2, f.PaneLevel)
        a.ClickItem(f.UniqueID, "Update")
        Assert.Equal("缺失数据！", a.MessageBoxes.Last())
        App().SelectCombo(f.UniqueID, "Select", "A")
        Assert.Equal(1, f.PaneLevel)
    End Sub

    <Fact>
    Public Sub BOMR_AddModeFillsHeaderAndTypedItemAddsRow()
        Dim f = OpenScreen("MRP_BOMR")
        ' Add mode fills DocUser with "manager" and DocDate with today's date as yyyyMMdd.
        App().ClickMenu("1282")
        Assert.Equal("manager", f.Items.Item("DocUser").Specific.String)
        Assert.Equal(Today.ToString("yyyyMMdd"), f.Items.Item("DocDate").Specific.String)
        ' Typing item codes in rows 1 and 2 of Mat2 leaves three rows, one blank after the typed
        ' ones, while Mat3 keeps its single row.
        App().TypeValue(f.UniqueID, "Mat2", "A001", 1, "ItemCode")
        App().TypeValue(f.UniqueID, "Mat2", "A002", 2, "ItemCode")
        Assert.Equal(3, f.Items.Item("Mat2").Specific.RowCount)
        Assert.Equal(1, f.Items.Item("Mat3").Specific.RowCount)
    End Sub

    <Fact>
    Public Sub BOMS_ClickedProductShowsItsOptionsHeader()
        Dim f = Pick("MMS.销售订单_BOM选配.xml")
        ' Two products; the third column holds single or multi choice and the fourth is blank.
        Rows(f, "Grid1", "P1|P2", "产品一|产品二", "单选|多选", "|")
        ' Clicking row 1 shows that product in the header labels: code P2, choice type 多选, and
        ' LLine set to the zero-based row number 1.
        App().ClickItem(f.UniqueID, "Grid1", 1, "物料代码")
        Assert.Equal("P2", f.Items.Item("LPrd").Specific.Caption)
        Assert.Equal("多选", f.Items.Item("LSType").Specific.Caption)
        Assert.Equal("1", f.Items.Item("LLine").Specific.Caption)
        Assert.StartsWith("System.NotImplementedException: OleDb is not implemented.", StatusBarText()) '该产品的选配明细需公司数据库
        '换料窗体未关时关闭本窗体：关闭被拦下，与调用方的登记不动
        Dim c = Pick("MMS.MRP_SAMA.xml"), s = Pick("MMS.销售订单_BOM选配.xml")
        ' s is registered as f's open child in the first map, while only the second pair of maps
        ' links f and c, both ways.
        MMS.Form_ModuleHas.Add(f.UniqueID, s.UniqueID)
        MMS.Module_FormModuleHas2.Add(f.UniqueID, c.UniqueID) : MMS.Form_ModuleHas2.Add(c.UniqueID, f.UniqueID)
        Assert.False(App().CloseForm(f.UniqueID))
        Assert.True(MMS.Module_FormModuleHas2.ContainsKey(f.UniqueID))
    End Sub

    <Fact>
    Public Sub UPTM_ChosenMaterialGoesToParentRow()
        Dim oParent = Pick("MMS.销售订单_BOM选配.xml")
        ' Parent Grid2 gets two component rows with blank replacement columns.
        Rows(oParent, "Grid2", "N|N", "C1|C2", "子件一|子件二", "1|1", "个|个", "|", "|", "|")
        Dim f = Pick("MMS.更新物料选择.xml")
        ' Indexer assignment adds or replaces the entries, linking picker and parent both ways.
        MMS.Module_FormModuleHas(f.UniqueID) = oParent.UniqueID
        MMS.Form_ModuleHas(oParent.UniqueID) = f.UniqueID
        ' MRP_BOMS.iSRow is shared state naming the parent row the pick goes to; 1 is the second
        ' row.
        MMS.MRP_BOMS.iSRow = 1
        ' Only the second picker row is flagged Y, so U2 is the material written.
        Rows(f, "Grid", "N|Y", "U1|U2", "新料一|新料二")
        App().ClickItem(f.UniqueID, "Select")
        Dim oDT = oParent.DataSources.DataTables.Item("DataTable2")
        Assert.Equal("U2", oDT.GetValue("更新物料", 1))
        Assert.Equal("Y", oDT.GetValue("选择", 1))
        ' The other parent row stays unchanged, and after Select the picker is unlinked from the
        ' parent.
        Assert.Equal("", oDT.GetValue("更新物料", 0))
        Assert.False(MMS.Form_ModuleHas.ContainsKey(oParent.UniqueID))
    End Sub

    <Fact>
    Public Sub BOMV_AddModeSetsUserAndSaveNeedsVersion()
        Dim a = App()
        OpenScreen("MRP_BOMV")  '菜单打开时按公司数据库的自定义字段补列：此处报错
        Assert.Equal("OleDb is not implemented.", a.StatusBarText)
        ' The form is then created from its resource, so add mode can be tested without the column
        ' step.
        Dim f = Pick("MMS.BOM版本管理.xml")
        a.ClickMenu("1282")
        Assert.Equal("manager", f.Items.Item("User").Specific.String)
        Assert.False(f.Items.Item("Approve").Visible)
        ' Saving in add mode without a BOM version is refused, and the form stays in add mode.
        Assert.False(a.ClickItem(f.UniqueID, "1"))
        Assert.Equal("请维护BOM版本号!", a.StatusBarText)
        Assert.Equal(SAPbouiCOM.BoFormMode.fm_ADD_MODE, f.Mode)
        '替代料选择 (多选) 写入已有替代料的行：先问是否保留
        Dim m As SAPbouiCOM.Matrix = f.Items.Item("Matrix").Specific
        ' The matrix may open empty, so one row is added before the main item A1 is typed.
        If m.RowCount = 0 Then m.AddRow(1)
        a.TypeValue(f.UniqueID, "Matrix", "A1", 1, "BItemCode")
        Dim dt As New SAPbouiCOM.DataTable()
        dt.Columns.Add("ItemCode", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric)
        dt.Rows.Add(1) : dt.SetValue(0, 0, "B1")
        a.ChooseFromList(f.UniqueID, "Matrix", dt, 1, "BSItemCode")
        ' Single also fails if any other message box was shown earlier in the test.
        Assert.Equal("当前替代料已存在物料数据,是否保留原有数据?", a.MessageBoxes.Single())
    End Sub

    <Fact>
    Public Sub BOMT_TreeFormUnlinksFromParentOnClose()
        Dim a = App()
        Dim f = Pick("MMS.BOM版本管理.xml")
        a.TypeValue(f.UniqueID, "PrdCode", "P100")
        ' BomTree opens MRP_BOMT and registers it as f's child; its DataTable query then reports
        ' the missing database.
        a.ClickItem(f.UniqueID, "BomTree")
        Dim t = a.Forms.Item(MMS.Form_ModuleHas(f.UniqueID).ToString)
        Assert.Equal("MRP_BOMT", t.TypeEx)
        Assert.Equal("The company database is not available here: the query of data table DataTable needs it.", a.StatusBarText)  'SJ_BOMlist 需公司数据库
        ' Closing the tree form removes both map entries.
        a.CloseForm(t.UniqueID)
        Assert.False(MMS.Form_ModuleHas.ContainsKey(f.UniqueID))
        Assert.False(MMS.Module_FormModuleHas.ContainsKey(t.UniqueID))
    End Sub

    <Fact>
    Public Sub COST_StepsRunToTheEndAndReturn()
        Dim f = OpenScreen("MRP_COST"), a = App()
        ' Next runs the cost steps to the end: pane 2, item 110 shown, and StepDes reporting the
        ' run finished. Return goes back to pane 1.
        a.ClickItem(f.UniqueID, "Next")
        Assert.Equal(2, f.PaneLevel)
        Assert.True(f.Items.Item("110").Visible)
        Assert.Equal("成本核算结束！", f.Items.Item("StepDes").Specific.Caption)
        a.ClickItem(f.UniqueID, "Return")
        Assert.Equal(1, f.PaneLevel)
    End Sub

    <Fact>
    Public Sub ECNC_LoadOpensPickerAndLECNC_ChosenBomFillsHeader()
        Dim a = App()
        Dim f = Pick("MMS.ECN变更申请.xml")
        Dim oH = f.DataSources.DBDataSources.Item("@SJ_MMS010H")
        '最终审批的步骤失败（需要公司数据库）：单据不标为已审批，字段不锁
        f.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
        a.ClickItem(f.UniqueID, "Approve2")
        Assert.NotEqual("Y", oH.GetValue("U_Status", 0))
        Assert.True(f.Items.Item("Mat1").Enabled)
        ' DataLoad2 opens the MRP_LECNC picker on pane 2 with SelectCr W, and links it as f's
        ' child.
        a.ClickItem(f.UniqueID, "DataLoad2")
        Dim p = a.Forms.ActiveForm
        Assert.Equal("MRP_LECNC", p.TypeEx)
        Assert.Equal("W", p.Items.Item("SelectCr").Specific.String)
        Assert.Equal(2, p.PaneLevel)
        Assert.Equal(p.UniqueID, MMS.Form_ModuleHas(f.UniqueID))
        ' Clicked row 1 supplies P2, V2 and its sixth-column Q to U_PrdCode, U_BOMCode and
        ' U_CType, while U_FMemo takes the picker's SelectCr value W.
        Rows(p, "Grid", "N|N", "P1|P2", "产品一|产品二", "V1|V2", "P|S", "A|Q", "20240101|20240201")
        a.ClickItem(p.UniqueID, "Grid", 1)
        a.ClickItem(p.UniqueID, "Select")
        Assert.Equal("P2", oH.GetValue("U_PrdCode", 0))
        Assert.Equal("V2", oH.GetValue("U_BOMCode", 0))
        Assert.Equal("Q", oH.GetValue("U_CType", 0))
        Assert.Equal("W", oH.GetValue("U_FMemo", 0))
    End Sub

    <Fact>
    Public Sub ECNU_TypeSwitchesOrderFilters()
        Dim f = OpenScreen("MRP_ECNU"), a = App()
        ' Type S enables the order filter OWORNO. Type W disables it and ECNDr, and resets ECNDr
        ' to N.
        a.SelectCombo(f.UniqueID, "ECNType", "S")
        Assert.True(f.Items.Item("OWORNO").Enabled)
        a.SelectCombo(f.UniqueID, "ECNType", "W")
        Assert.False(f.Items.Item("OWORNO").Enabled)
        Assert.False(f.Items.Item("ECNDr").Enabled)
        Assert.Equal("N", f.DataSources.UserDataSources.Item("ECNDr").Value)
    End Sub

    <Fact>
    Public Sub LHWO_UpdateWithoutChoiceOnlyRefreshes()
        Dim f = OpenScreen("MRP_LHWO"), a = App()
        ' Both rows are unflagged, so Lock has nothing to update; it still reports completion and
        ' then re-queries.
        Rows(f, "Grid", "N|N", "11|12", "A1|A2", "甲|乙", "|", "2401|2402")
        a.ClickItem(f.UniqueID, "Lock")
        Assert.Equal("更新完毕!", a.MessageBoxes.Single())
        Assert.StartsWith("System.NotImplementedException: OleDb is not implemented.", a.StatusBarText)  '重新查询需公司数据库
        ' The stack text names Find_data_, which shows the failure is the refresh and not the
        ' update.
        Assert.Contains("MRP_LHWO.Find_data_", a.StatusBarText)
    End Sub

    <Fact>
    Public Sub PRCE_CloseWithoutChoiceOnlyRefreshes()
        Dim f = OpenScreen("MRP_PRCE"), a = App()
        ' As with the other lock screens, no row is flagged, so closing reports completion and
        ' only the refresh fails.
        Rows(f, "Grid", "N|N", "5|6", "1|1", "PJ|PJ", "B1|B2", "乙|丙")
        a.ClickItem(f.UniqueID, "Lock")
        Assert.Equal("关闭完毕!", a.MessageBoxes.Single())
        Assert.StartsWith("System.NotImplementedException: OleDb is not implemented.", a.StatusBarText)  '重新查询需公司数据库
        Assert.Contains("MRP_PRCE.Find_data_", a.StatusBarText)
        ' DataLoad queries the database directly and reports the same failure.
        App().ClickItem(f.UniqueID, "DataLoad")
        Assert.StartsWith("System.NotImplementedException: OleDb is not implemented.", StatusBarText())
    End Sub

    <Fact>
    Public Sub REWP_ConfirmWithoutChoiceOnlyRefreshes()
        Dim f = OpenScreen("MRP_REWP"), a = App()
        ' Again no row is flagged, so the confirmation only reports completion.
        Rows(f, "Grid", "N|N", "7|8", "0|1", "C1|C2", "丁|戊", "3|4", "20240301|20240302")
        a.ClickItem(f.UniqueID, "Lock")
        Assert.Equal("交期确认完毕!", a.MessageBoxes.Single())
    End Sub

    <Fact>
    Public Sub WORE_SalesDateNeedsNewDateToUpdate()
        Dim f = OpenScreen("MRP_WORE"), a = App()
        '已确认交期 (B) 查询公司数据库
        a.SelectCombo(f.UniqueID, "FindType", "B")
        a.ClickItem(f.UniqueID, "Find")
        Assert.StartsWith("System.NotImplementedException: OleDb is not implemented.", StatusBarText())
        ' In type C the first row is flagged but its seventh column is empty, and the second has a
        ' value there but is unflagged, so neither row qualifies for an update.
        a.SelectCombo(f.UniqueID, "FindType", "C")
        Rows(f, "Grid", "Y|N", "7|8", "0|1", "C1|C2", "丁|戊", "3|4", "|20240405", "|", "|")
        a.ClickItem(f.UniqueID, "Lock")
        Assert.Equal("交期确认完毕!", a.MessageBoxes.Single())
        Assert.StartsWith("System.NotImplementedException: OleDb is not implemented.", a.StatusBarText)  '重新查询需公司数据库
        Assert.Contains("MRP_WORE.Find_data_", a.StatusBarText)
    End Sub

    <Fact>
    Public Sub PURA_AddModeSetsUserDateAndRows()
        Dim f = OpenScreen("MRP_PURA"), a = App()
        ' Add mode fills User and Date, gives Mat2 one row and enables ChkApp.
        a.ClickMenu("1282")
        Assert.Equal("manager", f.Items.Item("User").Specific.String)
        Assert.Equal(Today.ToString("yyyyMMdd"), f.Items.Item("Date").Specific.String)
        Assert.Equal(1, f.Items.Item("Mat2").Specific.RowCount)
        Assert.True(f.Items.Item("ChkApp").Enabled)
    End Sub

    <Fact>
    Public Sub PSAL_ClosingUnlinksParent()
        Dim oParent = OpenScreen("MRP_PRDA")
        '父窗体 MRP_PRDA 先查公司数据库的 BOM 再打开本窗体：按资源名打开，登记父子关系
        Dim f = Pick("MMS.委外供应商指定.xml")
        ' Registered both ways by hand; closing the child must clear both entries.
        MMS.Form_ModuleHas.Add(oParent.UniqueID, f.UniqueID)
        MMS.Module_FormModuleHas.Add(f.UniqueID, oParent.UniqueID)
        App().CloseForm(f.UniqueID)
        Assert.False(MMS.Form_ModuleHas.ContainsKey(oParent.UniqueID))
        Assert.False(MMS.Module_FormModuleHas.ContainsKey(f.UniqueID))
    End Sub

    <Fact>
    Public Sub MJLY_ConfirmApprovesAndSaves()
        Dim f = OpenScreen("MRP_MJLY"), a = App()
        ' Confirm sets U_Status to Y and puts the form in update mode before the database write
        ' fails.
        a.ClickItem(f.UniqueID, "Confirm")
        Assert.Equal("Y", f.DataSources.DBDataSources.Item("@SJ_MMSMJLY").GetValue("U_Status", 0))
        Assert.Equal(SAPbouiCOM.BoFormMode.fm_UPDATE_MODE, f.Mode)
        Assert.Equal("The company database is not available here: updating SJ_MJLY needs it.", a.StatusBarText)
    End Sub

    <Fact>
    Public Sub MJLY_PickOnSecondRowKeepsFirstLine()
        Dim f = OpenScreen("MRP_MJLY"), a = App()
        a.ClickMenu("1282")
        f.Items.Item("Mat1").Specific.AddRow(1)  '新单据的空行（日期取自公司数据库，此处未能由插件加上）
        For Each sCode In {"T1", "T2"}
            Dim oDT As New SAPbouiCOM.DataTable()
            oDT.Columns.Add("ItemCode", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric) : oDT.Columns.Add("ItemName", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric)
            oDT.Rows.Add(1) : oDT.SetValue("ItemCode", 0, sCode) : oDT.SetValue("ItemName", 0, "刀具" & sCode)
            ' Each pick targets the matrix's last row. T2 lands at index 1 while T1 stays at index
            ' 0, so picking on the last row adds a new line rather than overwriting it.
            a.ChooseFromList(f.UniqueID, "Mat1", oDT, f.Items.Item("Mat1").Specific.RowCount, "ItemCode")
        Next
        Dim oL = f.DataSources.DBDataSources.Item("@SJ_MMSMJLY1")
        Assert.Equal({"T1", "T2"}, {oL.GetValue("U_ItemCode", 0), oL.GetValue("U_ItemCode", 1)})
        '添加模式下删行不提交未完成的单据
        a.SetStatusBarMessage("")
        a.ClickMenu("1293")
        Assert.Equal(SAPbouiCOM.BoFormMode.fm_ADD_MODE, f.Mode)
        Assert.Equal("", a.StatusBarText)
    End Sub

    <Fact>
    Public Sub MJRK_LoadOpensLoanListAndMJRK_OK_FillsLines()
        Dim f = OpenScreen("MRP_MJRK"), a = App()
        a.ClickItem(f.UniqueID, "DataLoad")
        Dim p = a.Forms.ActiveForm
        Assert.Equal("MRP_MJRK_OK", p.TypeEx)
        Rows(p, "Grid", "L1|L1|L2", "1|2|1", "T1|T2|T3", "刀具|夹具|量具", "2|1|5", "K1|K2|K3")
        ' Row 0 is clicked, then row 2 is added to the selection, so two loan lines are chosen.
        a.ClickItem(p.UniqueID, "Grid", 0)
        p.Items.Item("Grid").Specific.Rows.SelectedRows.Add(2)
        a.ClickItem(p.UniqueID, "Select")
        Dim oL = f.DataSources.DBDataSources.Item("@SJ_MMSMJRK1")
        ' Two lines arrive; the second holds grid row 2: item T3 from loan document L2.
        Assert.Equal(2, f.Items.Item("Mat1").Specific.RowCount)
        Assert.Equal("T3", oL.GetValue("U_ItemCode", 1))
        Assert.Equal("L2", oL.GetValue("U_MJLYDoc", 1))
        '添加模式下删行不提交未完成的单据
        a.SetStatusBarMessage("")
        a.ClickMenu("1293")
        Assert.Equal("", a.StatusBarText)
    End Sub

    <Fact>
    Public Sub WOTR_LoadNeedsTeamThenLWOTR_NeedsChoice()
        Dim f = OpenScreen("MRP_WOTR"), a = App()
        ' Without a source team in Shift, DataLoad is refused.
        a.SelectCombo(f.UniqueID, "IsWX", "N")
        a.ClickItem(f.UniqueID, "DataLoad")
        Assert.Equal("请先选择转出班组!", a.StatusBarText)
        a.TypeValue(f.UniqueID, "Shift", "T01")
        a.ClickItem(f.UniqueID, "DataLoad")
        Dim p = a.Forms.ActiveForm
        Assert.Equal("MRP_LWOTR", p.TypeEx)
        ' The picker opens with the parent's Shift and IsWX copied in.
        Assert.Equal("T01", p.Items.Item("Shift").Specific.String)
        Assert.Equal("N", p.Items.Item("IsWX").Specific.String)
        a.ClickItem(p.UniqueID, "Select")
        Assert.Equal("请选择数据!", a.StatusBarText)
        a.CloseForm(p.UniqueID)
        '添加模式下删行不提交未完成的单据
        a.SetStatusBarMessage("")
        a.ClickMenu("1293")
        Assert.Equal("", a.StatusBarText)
        '取消单据时选“否”：标准的取消也不再进行
        f.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
        ' MessageBoxAnswer 2 makes the client answer the confirmation with its second button.
        a.MessageBoxAnswer = 2
        Assert.False(a.ClickMenu("1284"))
    End Sub

    <Fact>
    Public Sub TWOR_ReleaseNeedsCompanyConnection()
        Dim f = OpenScreen("MRP_TWOR"), a = App()
        ' Only the first row is flagged, so the release reaches the database for that row.
        Rows(f, "Grid", "Y|N", "S1|S2", "0|1", "C1|C1", "I1|I2", "G1|G2", "V1|V1", "5|6", "20240501|20240502")
        a.ClickItem(f.UniqueID, "Select")
        Assert.StartsWith("System.NotImplementedException: OleDb is not implemented.", a.StatusBarText)  'DI 连接后，第 1 行（勾选且 BOM 版本 V1）查工艺路线需公司数据库
        ' No message box: the failure goes only to the status bar.
        Assert.Empty(a.MessageBoxes)
    End Sub

    <Fact>
    Public Sub ORIS_AddsIssueButtonToClientForm()
        Dim s = OpenScreen("MRP_ORIS")
        ' OpenScreen yields client form type 65213 with an added Select button placed 5 pixels
        ' right of Cancel (item 2).
        Assert.Equal("65213", s.TypeEx)
        Assert.Equal("生产发料", s.Title)
        Dim oSelect = s.Items.Item("Select"), oCancel = s.Items.Item("2")
        Assert.Equal("生产发料", oSelect.Specific.Caption)
        Assert.Equal(oCancel.Left + oCancel.Width + 5, oSelect.Left)
    End Sub

    <Fact>
    Public Sub SAMA_AddModeAndEmptyLinesRejected()
        Dim f = OpenScreen("MRP_SAMA"), a = App()
        a.ClickMenu("1282")
        Assert.Equal("manager", f.Items.Item("User").Specific.String)
        Assert.Equal(1, f.Items.Item("Mat1").Specific.RowCount)
        Assert.False(a.ClickItem(f.UniqueID, "1"))
        '删空行后留一行空行，RowCount = 0 的检查拦不住空单据，行检查拦下空数量
        Assert.Equal("第1行 领用数量不能为0!", a.StatusBarText)
        Assert.Equal(1, f.Items.Item("Mat1").Specific.RowCount)
    End Sub

    <Fact>
    Public Sub PRDP_AddModeFillsUserAndDate()
        '菜单打开前要读公司数据库 (FormCreate_AddFields)，故直接建窗体
        Dim a = App()
        Dim f = Pick("MMS.主生产计划.xml")
        ' Add mode fills User and Date.
        a.ClickMenu("1282")
        Assert.Equal("manager", f.Items.Item("User").Specific.String)
        Assert.Equal(Today.ToString("yyyyMMdd"), f.Items.Item("Date").Specific.String)
        '取消与审批只在确定模式下
        a.ClickItem(f.UniqueID, "Cancel")
        Assert.Equal("请在确定模式下执行此操作!", StatusBarText())
        a.ClickItem(f.UniqueID, "BOM")
        Assert.Equal("请在确定模式下操作!", StatusBarText())
    End Sub

    <Fact>
    Public Sub PREC_AddModeGivesOneLine()
        Dim f = OpenScreen("MRP_PREC"), a = App()
        ' Add mode gives Mat one line; Approve is refused outside OK mode.
        a.ClickMenu("1282")
        Assert.Equal("manager", f.Items.Item("User").Specific.String)
        Assert.Equal(1, f.Items.Item("Mat").Specific.RowCount)
        a.ClickItem(f.UniqueID, "Approve")
        Assert.Equal("请在确定模式下操作!", StatusBarText())
    End Sub

    <Fact>
    Public Sub REPO_AddModeFillsUser()
        Dim f = OpenScreen("MRP_REPO"), a = App()
        a.ClickMenu("1282")
        Assert.Equal("manager", f.Items.Item("DocUser").Specific.String)
        Assert.True(f.Items.Item("Mat").Enabled)
        ' A line is added so Create has content; it is still refused because the form is in add
        ' mode, not OK mode.
        f.Items.Item("Mat").Specific.AddRow(1)
        a.ClickItem(f.UniqueID, "Create")
        Assert.Equal("请在确定模式下操作!", StatusBarText())
    End Sub

    <Fact>
    Public Sub SDLR_OpensAndAddModeNeedsDatabase()
        Dim f = OpenScreen("MRP_SDLR"), a = App()
        Assert.IsType(Of MMS.MRP_SDLR)(ClassOf(f.UniqueID))
        a.ClickMenu("1282")
        Assert.StartsWith("System.NotImplementedException: OleDb is not implemented.", a.StatusBarText)  '新单据的默认值需公司数据库
        ' CopyFrom needs a business partner code first. F3 still switches to pane 3 although its
        ' query fails, and F4 switches to pane 4.
        a.ClickItem(f.UniqueID, "CopyFrom")
        Assert.Equal("缺少业务伙伴编号!", StatusBarText())
        a.ClickItem(f.UniqueID, "F3")
        Assert.StartsWith("System.NotImplementedException: OleDb is not implemented.", StatusBarText())
        Assert.Equal(3, f.PaneLevel)
        a.ClickItem(f.UniqueID, "F4")
        Assert.Equal(4, f.PaneLevel)
    End Sub

    <Fact>
    Public Sub PRDA_AddModeAddsLine()
        Dim f = OpenScreen("MRP_PRDA"), a = App()
        a.ClickMenu("1282")
        ' Add mode leaves at least one Mat1 line and enables ChkWs.
        Assert.True(f.Items.Item("Mat1").Specific.RowCount >= 1)
        Assert.True(f.Items.Item("ChkWs").Enabled)
        ' List queries the database. Cancel in add mode answers with a message box, and F2 asks
        ' for OK mode.
        a.ClickItem(f.UniqueID, "List")
        Assert.Equal("OleDb is not implemented.", StatusBarText())
        a.ClickItem(f.UniqueID, "Cancel")
        Assert.Equal("添加状态不可执行此操作!", a.MessageBoxes.Single())
        a.ClickItem(f.UniqueID, "F2")
        Assert.Equal("请在确定模式下操作!", StatusBarText())
        a.ClickItem(f.UniqueID, "F4")
        Assert.Equal(4, f.PaneLevel)
        '需求行的委外类型 (O)：双击查外加工费用物料
        a.ClickItem(f.UniqueID, "F3")
        f.Items.Item("Mat2").Specific.AddRow(1)
        ' The status bar is cleared before each double-click, so the blank check shows the first
        ' double-click did nothing.
        a.SetStatusBarMessage("")
        a.DoubleClickItem(f.UniqueID, "Mat2", 1, "ReType")  '未选委外类型：不响应
        Assert.Equal("", StatusBarText())
        a.SelectCombo(f.UniqueID, "Mat2", "O", 1, "ReType")
        a.SetStatusBarMessage("")
        a.DoubleClickItem(f.UniqueID, "Mat2", 1, "ReType")
        Assert.Equal("OleDb is not implemented.", StatusBarText())
        a.ClickItem(f.UniqueID, "Create")
        Assert.Equal("请在确定模式下操作!", StatusBarText())
        '确定模式下创建：库存核对需公司数据库，报出的是它的失败（尚无事务可回滚）
        f.Items.Item("Mat2").Specific.Columns.Item("ItemCode").Cells.Item(1).Specific.String = "P1"
        f.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
        a.ClickItem(f.UniqueID, "Create")
        Assert.StartsWith("System.NotImplementedException: OleDb is not implemented.", StatusBarText())
        f.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE
        '更新工单状态需公司数据库：报出失败，不报成功
        a.ClickItem(f.UniqueID, "TStatus")
        Assert.StartsWith("System.NotImplementedException: OleDb is not implemented.", StatusBarText())
    End Sub

    '选择清单：未选行就按“选择”，提示选数据
    <Theory>
    <InlineData("MMS.主生产计划_选择.xml", "MRP_LPRDP")>
    <InlineData("MMS.施工单入库工序_选择.xml", "MRP_LPREC")>
    <InlineData("MMS.生产组件退料_选择.xml", "MRP_LISRE")>
    <InlineData("MMS.生产发料_选择.xml", "MRP_LISSS")>
    <InlineData("MMS.采购建议_选择.xml", "MRP_LPUAP")>
    <InlineData("MMS.采购订单_选择.xml", "MRP_LPURE")>
    Public Sub Pickers_SelectWithoutRowAsksForChoice(ByVal sXml As String, ByVal sClass As String)
        Dim a = App()
        ' Client form type 139 is opened and given matrix items 13 and 23; the picker is then
        ' linked to it by hand in both maps.
        Dim oParent = a.OpenSystemForm("139")
        oParent.Items.Add("13", SAPbouiCOM.BoFormItemTypes.it_MATRIX) : oParent.Items.Add("23", SAPbouiCOM.BoFormItemTypes.it_MATRIX)
        Dim f = Pick(sXml)
        Assert.Equal(sClass, f.TypeEx)
        MMS.Form_ModuleHas(oParent.UniqueID) = f.UniqueID
        MMS.Module_FormModuleHas(f.UniqueID) = oParent.UniqueID
        ' Two unflagged rows and no selection make Select ask for a choice.
        Rows(f, "Grid", "N|N")
        oParent.Items.Item("13").Specific.AddRow(2)
        a.ClickItem(f.UniqueID, "Select")
        Assert.Equal("请选择数据!", a.StatusBarText)
        Assert.Equal(2, oParent.Items.Item("13").Specific.RowCount)  '单据已有的行不被清掉
    End Sub

    '由父窗体的“选择订单”打开的选择清单：未选行就按“选择”，提示选数据
    <Theory>
    <InlineData("MRP_REPO", "", "MRP_LREPO")>
    <InlineData("MRP_SDLR", "C1", "MRP_SDLR_L1")>
    Public Sub Pickers_OpenedByCopyFromAskForChoice(ByVal sParent As String, ByVal sCard As String, ByVal sClass As String)
        Dim p = OpenScreen(sParent), a = App()
        a.ClickMenu("1282")
        ' Per the SDLR test, CopyFrom there needs a card code first; REPO needs none.
        If sCard <> "" Then a.TypeValue(p.UniqueID, "CardCode", sCard)
        a.ClickItem(p.UniqueID, "CopyFrom")
        Dim f = a.Forms.ActiveForm
        Assert.Equal(sClass, f.TypeEx)
        Rows(f, "Grid", "N|N")
        a.ClickItem(f.UniqueID, "Select")
        Assert.Equal("请选择数据!", StatusBarText())
    End Sub

    '客户端自身窗体：以最小的批量 XML 扮演，只含挂接读取的项目
    Private Shared iSys As Integer
    ''' <summary>
    ''' Shared counter iSys gives each built form a fresh uid (MRP1, MRP2, and so on) across all
    ''' tests in the run. The batch XML adds one visible form of the given client type and mode
    ''' (BoFormMode 1 for OK, 3 for add) holding only the items passed in. The form is then fetched
    ''' back by that uid.
    ''' </summary>
    Private Function Sys(ByVal sType As String, ByVal iMode As Integer, ByVal sItems As String) As SAPbouiCOM.Form
        iSys += 1
        App().LoadBatchActions("<Application><forms><action type=""add""><form uid=""MRP" & iSys & """ FormType=""" & sType & """ mode=""" & iMode & """ visible=""1""><items><action type=""add"">" & sItems & "</action></items></form></action></forms></Application>")
        Return App().Forms.Item("MRP" & iSys)
    End Function

    ''' <summary>
    ''' Builds matrix item XML. Type 127 is a matrix, each comma-separated uid becomes an editable
    ''' type 16 (edit text) column, and sMore appends further column XML in the same add action,
    ''' such as a combo column.
    ''' </summary>
    Private Function Mtx(ByVal sUID As String, ByVal sCols As String, Optional ByVal sMore As String = "") As String
        Return "<item uid=""" & sUID & """ type=""127""><specific><columns><action type=""add"">" & String.Concat(sCols.Split(","c).Select(Function(c) "<column uid=""" & c & """ type=""16"" editable=""1""/>")) & sMore & "</action></columns></specific></item>"
    End Function

    <Fact>
    Public Sub LBatch_OpenedFromDeliveryLineChecksEachBatchAndTheTotal()
        Dim f = OpenScreen("MRP_SDLR"), a = App()
        Dim m As SAPbouiCOM.Matrix = f.Items.Item("Mat").Specific
        m.AddRow(1)
        For Each c In {"ItemCode=A1", "Qty=10", "WhsCode=W1", "LineId=1"}
            m.Columns.Item(c.Split("="c)(0)).Cells.Item(1).Specific.String = c.Split("="c)(1)
        Next
        ' OK mode, so the double-click on Qty opens the batch picker.
        f.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
        a.DoubleClickItem(f.UniqueID, "Mat", 1, "Qty")
        Dim p = a.Forms.ActiveForm
        Assert.Equal("MRP_LBatch", p.TypeEx)
        Assert.Equal("W1", p.Items.Item("WhsCode").Specific.String)
        Assert.StartsWith("System.NotImplementedException: OleDb is not implemented.", a.StatusBarText)  '批次库存需公司数据库
        ' Two batches, B1 and B2, of item A1.
        Dim oDT = Rows(p, "Grid", "20240101|20240201", "1|2", "B1|B2", "A1|A1", "|", "9|9", "3|4", "3|0", "5|2", "0|3")
        ' Double-clicking row 0's 分配数量 fills it with 8.
        a.DoubleClickItem(p.UniqueID, "Grid", 0, "分配数量")
        Assert.Equal(8.0, oDT.GetValue("分配数量", 0))
        a.ClickItem(p.UniqueID, "Select")
        ' With that, B2's allocation exceeds what it may take, so Select stops with one message
        ' box.
        Assert.Equal("批次号【B2】 - 超出可分配数量", a.MessageBoxes.Single())
        ' Setting B2 to 2 makes the total 8 + 2 = 10, equal to the line's quantity 10, and Select
        ' writes 10 to AllQty.
        oDT.SetValue("分配数量", 1, 2)
        a.ClickItem(p.UniqueID, "Select")
        Assert.Equal("10", m.Columns.Item("AllQty").Cells.Item(1).Specific.String)
        Assert.StartsWith("System.NotImplementedException: OleDb is not implemented.", a.StatusBarText)  '写入批次分配需公司数据库
        Assert.Contains("at MMS.MRP_LBatch.ItemEvent", a.StatusBarText)  '是选择窗体的写入失败，不是打开时留下的
    End Sub

    <Fact>
    Public Sub LPRDA_OpenedInAddModeNeedsChoiceAndKeepsParentLines()
        Dim f = OpenScreen("MRP_PRDA"), a = App()
        ' DataLoad works only in add mode.
        f.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
        a.ClickItem(f.UniqueID, "DataLoad")
        Assert.Equal("请在添加模式下操作!", a.StatusBarText)
        a.ClickMenu("1282")
        a.ClickItem(f.UniqueID, "DataLoad")
        Dim p = a.Forms.ActiveForm
        Assert.Equal("MRP_LPRDA", p.TypeEx)
        a.ClickItem(p.UniqueID, "Select")
        Assert.Equal("请选择数据!", a.StatusBarText)
        ' Two rows with empty flags; clicking row 1 selects it.
        Rows(p, "Grid", "|", "M|S", "3|1", "12|7")
        a.ClickItem(p.UniqueID, "Grid", 1)
        Dim n As Integer = f.Items.Item("Mat1").Specific.RowCount
        a.ClickItem(p.UniqueID, "Select")  '取计划行需公司数据库：报出错误，选择窗体仍开着
        Assert.Equal("OleDb is not implemented.", a.StatusBarText)
        ' After the failure the picker stays linked and the parent keeps its line count.
        Assert.Equal(p.UniqueID, MMS.Form_ModuleHas(f.UniqueID))
        Assert.Equal(n, f.Items.Item("Mat1").Specific.RowCount)
    End Sub

    <Fact>
    Public Sub OPOR_PurchaseLineDoubleClickNeedsOkModeThenDatabase()
        Dim a = App()
        ' Client purchase form 142 is opened in add mode (3), with edit items 4, 8 and 54 and
        ' matrix 38.
        Dim f = Sys("142", 3, "<item uid=""4"" type=""16""/><item uid=""8"" type=""16""/><item uid=""54"" type=""16""/>" & Mtx("38", "0,1,3,11,U_LineNum"))
        Dim m As SAPbouiCOM.Matrix = f.Items.Item("38").Specific
        m.AddRow(2)
        m.Columns.Item("1").Cells.Item(1).Specific.String = "A1"
        ' In add mode the double-click is refused.
        a.DoubleClickItem(f.UniqueID, "38", 1, "1")
        Assert.Equal("请在确定模式下操作!", a.StatusBarText)
        f.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
        ' Row 2 is empty, so nothing happens and the status bar still holds the earlier text.
        a.DoubleClickItem(f.UniqueID, "38", 2, "3")
        Assert.Equal("请在确定模式下操作!", a.StatusBarText)  '空行不响应
        a.DoubleClickItem(f.UniqueID, "38", 1, "3")
        Assert.StartsWith("System.NotImplementedException: OleDb is not implemented.", a.StatusBarText)  '交期记录在公司数据库中
        ' No child form is left linked after the failed lookup.
        Assert.False(MMS.Form_ModuleHas.ContainsKey(f.UniqueID))
    End Sub

    <Fact>
    Public Sub POIF_ProductionOrderGetsProgressTabUsableInOkMode()
        Dim a = App()
        ' Production order form 65211 has folder 36 at left 10 with width 80 (ending at 90), plus
        ' edit 18 and matrix 37.
        Dim f = Sys("65211", 3, "<item uid=""36"" type=""99"" left=""10"" width=""80""/><item uid=""18"" type=""16""/>" & Mtx("37", "1"))
        Dim t = f.Items.Item("PrjDetail")
        Assert.Equal("订单进度查询", t.Specific.Caption)
        ' The new tab PrjDetail sits at 110, right of folder 36, and its grid lives on pane 15.
        Assert.Equal(110, t.Left)
        Assert.Equal(15, f.Items.Item("Grid").FromPane)
        ' In add mode the tab is refused and the pane does not change.
        a.ClickItem(f.UniqueID, "PrjDetail")
        Assert.Equal("请在确定模式下操作!", a.StatusBarText)
        Assert.NotEqual(15, f.PaneLevel)
        f.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
        a.ClickItem(f.UniqueID, "PrjDetail")
        ' In OK mode the tab switches to pane 15 before its query fails.
        Assert.Equal(15, f.PaneLevel)
        Assert.StartsWith("System.NotImplementedException: OleDb is not implemented.", a.StatusBarText)  '进度查询需公司数据库
        Assert.Equal("模具发料详情", f.Items.Item("MJDetail").Specific.Caption)
        f.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE
        a.ClickItem(f.UniqueID, "MJDetail")
        Assert.Equal("请在确定模式下操作!", a.StatusBarText)  '模具发料详情同样只在确定模式下可用：之后的失败才是它自己的查询
        f.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
        a.ClickItem(f.UniqueID, "MJDetail")
        ' MJDetail uses pane 16.
        Assert.Equal(16, f.PaneLevel)
        Assert.StartsWith("System.NotImplementedException: OleDb is not implemented.", StatusBarText())  '模具发料详情需公司数据库
    End Sub

    <Fact>
    Public Sub LTRAN3_ChosenReceiptLinesFillTheTransfer()
        Dim a = App()
        ' Client transfer form 940 is opened in OK mode (1), with button 2, edit 22 and matrix 23,
        ' whose U_FreeWhs combo accepts Y or N.
        Dim f = Sys("940", 1, "<item uid=""2"" type=""4""/><item uid=""22"" type=""16""/>" & Mtx("23", "0,1,2,3,4,5,6,7,8,9,10,U_TLDoc,U_TLLin,U_TransWsType,U_NumAtCard,U_OWORNO",
                    "<column uid=""U_FreeWhs"" type=""113""><ValidValues><action type=""add""><ValidValue value=""Y""/><ValidValue value=""N""/></action></ValidValues></column>"))
        ' Menu 1282 moves the form to add mode, where Select3 opens the receipt-line picker.
        a.ClickMenu("1282")
        a.ClickItem(f.UniqueID, "Select3")
        Dim p = a.Forms.ActiveForm
        ' Three receipt lines: documents 5, 5, 6; items A1, A2, A3; quantities 4, 2, 7.
        Rows(p, "Grid", "采购入库|采购入库|采购入库", "5|5|6", "0|1|0", "A1|A2|A3", "4|2|7", "||", "||", "||", "|W9|", "S1||")
        Dim m As SAPbouiCOM.Matrix = f.Items.Item("23").Specific
        ' Three blank matrix rows exist before the first Select.
        m.AddRow(3)
        a.ClickItem(p.UniqueID, "Select")
        Assert.Equal(3, m.RowCount)  '未选行：转储单的行不动，选择窗体仍开着
        Assert.Equal(p.UniqueID, MMS.Form_ModuleHas(f.UniqueID))
        ' Rep reports 3 transferable rows left, one for each grid row.
        a.ClickItem(p.UniqueID, "Rep")
        Assert.Equal("修复完毕! 剩余可转储行数： 3", a.StatusBarText)
        ' Grid row 2 is clicked first, then row 0 is added to the selection.
        a.ClickItem(p.UniqueID, "Grid", 2)
        p.Items.Item("Grid").Specific.Rows.SelectedRows.Add(0)
        a.ClickItem(p.UniqueID, "Select")
        ' The picked lines replace the blank rows, leaving two rows. Grid row 2 (A3, quantity 7 in
        ' column 10, document 6 in U_TLDoc) comes before grid row 0 (A1, with S1 in U_NumAtCard).
        Assert.Equal(2, m.RowCount)
        Assert.Equal({"A3", "7", "6", "Y"}, {"1", "10", "U_TLDoc", "U_FreeWhs"}.Select(Function(c) CStr(m.Columns.Item(c).Cells.Item(1).Specific.Value)))
        Assert.Equal({"A1", "S1", "N"}, {"1", "U_NumAtCard", "U_FreeWhs"}.Select(Function(c) CStr(m.Columns.Item(c).Cells.Item(2).Specific.Value)))
        ' A successful Select unlinks the picker.
        Assert.False(MMS.Form_ModuleHas.ContainsKey(f.UniqueID))
    End Sub
End Class
