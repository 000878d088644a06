'生产模块窗体（MPS_DSPH 至 MPS_OURT_SJ）：经启动的菜单与事件分派，以桩客户端操作
Public Class MpsScreensDToOTests
    <Fact>
    Public Sub INIS_SaveChecksRequiredFields()
        Dim f As SAPbouiCOM.Form = OpenScreen("MPS_INIS")
        Assert.Equal("MPS_INIS", f.TypeEx)
        ' The save checks run one field at a time. The inspection code is checked first.
        Assert.Equal("OleDb is not implemented.", StatusBarText()) '权限检查需要公司数据库，失败经路由报告
        Assert.False(App().ClickItem(f.UniqueID, "1"))
        Assert.Equal("缺少检验项代码. 字段：检验项代码", StatusBarText())
        App().TypeValue(f.UniqueID, "InspeCode", "JY01")
        App().TypeValue(f.UniqueID, "InspeName", "外观")
        App().TypeValue(f.UniqueID, "InspeType", "A")
        Assert.False(App().ClickItem(f.UniqueID, "1")) '未选参数类型
        Assert.Equal("请选择对应参数类型！", StatusBarText())
        ' Choosing "文字/数值" as the field type does not satisfy the check. The same message returns,
        ' and the form stays in add mode.
        App().SelectCombo(f.UniqueID, "FieldType", "文字/数值")
        Assert.False(App().ClickItem(f.UniqueID, "1"))
        Assert.Equal("请选择对应参数类型！", StatusBarText())
        Assert.Equal(SAPbouiCOM.BoFormMode.fm_ADD_MODE, f.Mode)
    End Sub

    <Fact>
    Public Sub OPRE_AddRowsAndDropEmptyOnSave()
        Dim f As SAPbouiCOM.Form = OpenScreen("MPS_OPRE")
        Dim m As SAPbouiCOM.Matrix = f.Items.Item("Matrix1").Specific
        ' Add mode leaves the matrix with a single empty row.
        App().ClickMenu("1282")
        Assert.Equal(1, m.RowCount)
        App().TypeValue(f.UniqueID, "Matrix1", "温度", 1, "PName")
        ' The first add-row appends a row because the last row has a parameter name. The second
        ' add-row meets an empty last row.
        App().ClickMenu("1292")
        App().ClickMenu("1292") '末行参数为空时不再加行
        Assert.Equal(2, m.RowCount)
        ' Save drops the empty last row before it fails at the database add, which leaves one row.
        Assert.False(App().ClickItem(f.UniqueID, "1")) '保存需要公司数据库
        Assert.Equal(1, m.RowCount)
        Assert.Equal("The company database is not available here: adding SJ_OPRE needs it.", StatusBarText())
        ' Clearing the matrix sets up the case where add-row runs with zero rows.
        m.Clear()
        App().ClickMenu("1292") '矩阵无行时添加行：重置为一行空行
        Assert.Equal(1, m.RowCount)
    End Sub

    <Fact>
    Public Sub ISSE_IssuedIsUseMinusReturnAndChecked()
        Dim f As SAPbouiCOM.Form = OpenScreen("MPS_ISSE")
        Dim m As SAPbouiCOM.Matrix = f.Items.Item("Mat1").Specific
        ' Query needs the production date first.
        App().ClickItem(f.UniqueID, "Query")
        Assert.Equal("请录入需要原料领料的生产日期!", StatusBarText())
        m.AddRow(2)
        App().TypeValue(f.UniqueID, "PostDate", "2024-01-05")
        ' Issued equals used minus returned on each row. Row 1 gives 11 − 2.5 = 8.5 and row 2
        ' gives 12 − 2.5 = 9.5.
        For i As Integer = 1 To 2
            App().TypeValue(f.UniqueID, "Mat1", "M0" & i, i, "ItemCode")
            App().TypeValue(f.UniqueID, "Mat1", (10 + i).ToString(), i, "ActUseQty")
            App().TypeValue(f.UniqueID, "Mat1", "2.5", i, "ReturnQty")
        Next
        Assert.Equal("8.5", m.Columns.Item("IssuedQty").Cells.Item(1).Specific.String)
        Assert.Equal("9.5", m.Columns.Item("IssuedQty").Cells.Item(2).Specific.String)
        ' Overwriting row 2's issued quantity with 9 breaks the rule 12 − 2.5 = 9.5. Save then
        ' names item M02.
        App().TypeValue(f.UniqueID, "Mat1", "9", 2, "IssuedQty")
        Assert.False(App().ClickItem(f.UniqueID, "1"))
        Assert.Equal("物料- [M02]，实际发料 <> 实际领用 - 实际退料，请检查!", StatusBarText())
        ' Focus starts on ReturnQty of row 2. The left arrow (37) moves it to column 4 and keeps
        ' it on row 2.
        App().ClickItem(f.UniqueID, "Mat1", 2, "ReturnQty")
        App().PressKey(f.UniqueID, "Mat1", 37, 2, "ReturnQty") '末行左移
        Assert.Equal(2, m.GetCellFocus.rowIndex)
        Assert.Equal(4, m.GetCellFocus.ColumnIndex)
        ' Focus starts on ActUseQty of row 1. The up arrow (38) from the first row lands on row 2,
        ' the last row.
        App().ClickItem(f.UniqueID, "Mat1", 1, "ActUseQty")
        App().PressKey(f.UniqueID, "Mat1", 38, 1, "ActUseQty") '首行上移到末行
        Assert.Equal(2, m.GetCellFocus.rowIndex)
        ' Two blank rows are appended, so the matrix holds four rows before the delete and three
        ' after it.
        m.AddRow(2)
        App().ClickMenu("1293") '删除行后去掉中间的空行
        Assert.Equal(3, m.RowCount)
    End Sub

    <Fact>
    Public Sub MMTS_CheckPointsGrowRowsAndEmptyOnesDrop()
        Dim f As SAPbouiCOM.Form = OpenScreen("MPS_MMTS")
        Dim m As SAPbouiCOM.Matrix = f.Items.Item("Mat").Specific
        App().ClickMenu("1282")
        Assert.Equal(Today.ToString("yyyyMMdd"), f.Items.Item("DocDate").Specific.String)
        App().TypeValue(f.UniqueID, "Mat", "外观", 1, "CheckPoint")
        App().TypeValue(f.UniqueID, "Mat", "尺寸", 2, "CheckPoint")
        ' Each time the last row's check point is filled, a blank row is appended. Two entries
        ' therefore give three rows.
        Assert.Equal(3, m.RowCount) '末行填写后自动加一空行
        ' Save is refused, but it first drops the trailing blank row. That leaves two rows, with
        ' "尺寸" still on row 2.
        Assert.False(App().ClickItem(f.UniqueID, "1"))
        Assert.Equal(2, m.RowCount)
        Assert.Equal("尺寸", m.Columns.Item("CheckPoint").Cells.Item(2).Specific.String)
    End Sub

    '经父窗体的按钮打开选择窗体
    Private Function OpenPickerFrom(ByVal fParent As SAPbouiCOM.Form, ByVal sButton As String) As SAPbouiCOM.Form
        App().ClickItem(fParent.UniqueID, sButton)
        ' The picker is taken as the active form. If the button click is refused, the parent
        ' itself is returned.
        Return App().Forms.ActiveForm
    End Function

    <Fact>
    Public Sub OICK_CopyFromNeedsCustomerThenOpensPicker()
        Dim f As SAPbouiCOM.Form = OpenScreen("MPS_OICK")
        ' Without a customer code, CopyFrom shows a message and opens nothing.
        App().ClickItem(f.UniqueID, "CopyFrom")
        Assert.Equal("请选择客户编码！", StatusBarText())
        App().TypeValue(f.UniqueID, "CardCode", "V001")
        App().ClickItem(f.UniqueID, "CopyFrom")
        ' The picker becomes the active form, and the customer code is copied into its own
        ' CardCode field.
        Dim p As SAPbouiCOM.Form = App().Forms.ActiveForm
        Assert.Equal("MPS_OICK1", p.TypeEx)
        Assert.Equal("V001", p.Items.Item("CardCode").Specific.String)
        Assert.False(App().ClickItem(f.UniqueID, "CardName")) '选择窗体打开时父窗体不可操作
    End Sub

    <Fact>
    Public Sub OICK_AddWithEmptyQuantityIsRefused()
        Dim f As SAPbouiCOM.Form = OpenScreen("MPS_OICK")
        Dim m As SAPbouiCOM.Matrix = f.Items.Item("Mat").Specific
        ' The row has a return document and line but no quantity, so converting the quantity fails
        ' during the check.
        m.AddRow(1)
        App().TypeValue(f.UniqueID, "Mat", "R1", 1, "OutReDoc")
        App().TypeValue(f.UniqueID, "Mat", "1", 1, "OutReLine")
        Assert.False(App().ClickItem(f.UniqueID, "1")) '数量为空无法核对：报错且不交给添加
        Assert.StartsWith("System.InvalidCastException", StatusBarText())
    End Sub

    <Fact>
    Public Sub OICK1_PickerNeedsRowsAndFreesParentOnClose()
        Dim f As SAPbouiCOM.Form = OpenScreen("MPS_OICK")
        App().TypeValue(f.UniqueID, "CardCode", "V002")
        Dim p As SAPbouiCOM.Form = OpenPickerFrom(f, "CopyFrom")
        App().ClickItem(p.UniqueID, "Select")
        Assert.Equal("请选择数据!", StatusBarText())
        App().ClickItem(p.UniqueID, "DataLoad")
        Assert.StartsWith("System.NotImplementedException: OleDb is not implemented.", StatusBarText()) '查询需要公司数据库
        ' Closing the picker removes the parent's mapping, so CardName is clickable again.
        App().CloseForm(p.UniqueID)
        Assert.False(GlobalObject.Form_ModuleHas.ContainsKey(f.UniqueID))
        Assert.True(App().ClickItem(f.UniqueID, "CardName"))
    End Sub

    <Fact>
    Public Sub OURT_SaveChecksEachRow()
        Dim f As SAPbouiCOM.Form = OpenScreen("MPS_OURT")
        Dim m As SAPbouiCOM.Matrix = f.Items.Item("Mat1").Specific
        ' An empty matrix is refused before any row is checked.
        Assert.False(App().ClickItem(f.UniqueID, "1"))
        Assert.Equal("不允许添加空数据!", StatusBarText())
        m.AddRow(2)
        For i As Integer = 1 To 2
            App().TypeValue(f.UniqueID, "Mat1", "M0" & i, i, "ItemCode")
        Next
        ' Both rows get item codes, but only row 1 gets a purchase document and line. The check
        ' stops on row 2, named by its 1-based number.
        App().TypeValue(f.UniqueID, "Mat1", "PD01", 1, "PchkDoc")
        App().TypeValue(f.UniqueID, "Mat1", "1", 1, "PchkLine")
        Assert.False(App().ClickItem(f.UniqueID, "1"))
        Assert.Equal("第[2]行采购订单不能为空!", StatusBarText())
    End Sub

    <Fact>
    Public Sub OURT_SJ_PickerTakesSupplierAndChecksFilters()
        Dim f As SAPbouiCOM.Form = OpenScreen("MPS_OURT")
        App().TypeValue(f.UniqueID, "CardCode", "V001")
        Dim p As SAPbouiCOM.Form = OpenPickerFrom(f, "CopyFrom")
        Assert.Equal("MPS_OURT_SJ", p.TypeEx)
        ' The picker opens with Type "S" and with the supplier code copied from the parent.
        Assert.Equal("S", p.DataSources.UserDataSources.Item("Type").Value)
        Assert.Equal("V001", p.Items.Item("CardCode").Specific.String)
        ' With the code cleared, DataLoad refuses. Select also refuses, because no query has run
        ' with a code.
        App().TypeValue(p.UniqueID, "CardCode", "")
        App().ClickItem(p.UniqueID, "DataLoad")
        Assert.Equal("请录入要查询的客户编码或采购订单编号！", StatusBarText())
        App().ClickItem(p.UniqueID, "Select")
        Assert.Equal("客户编码不能为空，请重新查询数据！", StatusBarText())
        App().CloseForm(p.UniqueID)
        Assert.False(GlobalObject.Form_ModuleHas.ContainsKey(f.UniqueID))
    End Sub

    <Fact>
    Public Sub FBAK_SaveNeedsReportTypeAndShift()
        Dim f As SAPbouiCOM.Form = OpenScreen("MPS_FBAK")
        Dim m As SAPbouiCOM.Matrix = f.Items.Item("Mat").Specific
        Assert.False(App().ClickItem(f.UniqueID, "1"))
        Assert.Equal("报工类型缺失，请检查数据或者重新添加引用数据报工!", StatusBarText())
        ' Report type A is chosen, then two rows are added. Only row 1 gets a shift and a standard
        ' time of 0.
        App().SelectCombo(f.UniqueID, "RepotType", "A")
        m.AddRow(2)
        App().TypeValue(f.UniqueID, "Mat", "101", 1, "SGDoc")
        App().TypeValue(f.UniqueID, "Mat", "102", 2, "SGDoc")
        App().TypeValue(f.UniqueID, "Mat", "D1", 1, "Shift")
        App().TypeValue(f.UniqueID, "Mat", "0", 1, "STime")
        ' The message names 101, row 1's work order, whose standard time is 0.
        Assert.False(App().ClickItem(f.UniqueID, "1"))
        Assert.Equal("施工单【101】  标准单件工时缺失!", StatusBarText())
    End Sub

    <Fact>
    Public Sub LFBAK_PickerFromDataLoadNeedsRows()
        Dim f As SAPbouiCOM.Form = OpenScreen("MPS_FBAK")
        App().SelectCombo(f.UniqueID, "RepotType", "B")
        Dim p As SAPbouiCOM.Form = OpenPickerFrom(f, "DataLoad")
        Assert.Equal("MPS_LFBAK", p.TypeEx)
        App().ClickItem(p.UniqueID, "Select")
        Assert.Equal("请选择数据!", StatusBarText())
        App().TypeValue(p.UniqueID, "SGDoc", "101")
        ' The grid's own DataTable is used, so the row added next stands for an earlier result
        ' shown in the grid.
        Dim oDT As SAPbouiCOM.DataTable = CType(p.Items.Item("Grid").Specific, SAPbouiCOM.Grid).DataTable
        oDT.Rows.Add(1) '上次查询的结果
        App().ClickItem(p.UniqueID, "DataLoad") '先清空网格再查询；查询需要公司数据库，失败显示在状态栏
        ' The grid is empty after DataLoad even though the query fails.
        Assert.Equal(0, oDT.Rows.Count)
        Assert.StartsWith("System.NotImplementedException: OleDb is not implemented.", StatusBarText())
        App().CloseForm(p.UniqueID)
        Assert.False(GlobalObject.Form_ModuleHas.ContainsKey(f.UniqueID))
    End Sub

    <Fact>
    Public Sub DSPH_ReportPaneNeedsLoadedOrder()
        Dim f As SAPbouiCOM.Form = OpenScreen("MPS_DSPH")
        ' The form opens in find mode with no document loaded.
        Assert.Equal(SAPbouiCOM.BoFormMode.fm_FIND_MODE, f.Mode)
        ' F2 still switches to pane 2, hides G2 and sets G1 to height 175. It then warns that no
        ' valid document is loaded.
        App().ClickItem(f.UniqueID, "F2")
        Assert.Equal(2, f.PaneLevel)
        Assert.False(f.Items.Item("G2").Visible)
        Assert.Equal(175, f.Items.Item("G1").Height)
        Assert.Equal("请导航或查找至有效单据进行此项操作!", StatusBarText())
        App().ClickItem(f.UniqueID, "F1")
        Assert.Equal(1, f.PaneLevel)
    End Sub

    <Fact>
    Public Sub OUDE_SaveNeedsDueDateAndRows()
        Dim f As SAPbouiCOM.Form = OpenScreen("MPS_OUDE")
        Assert.False(App().ClickItem(f.UniqueID, "1"))
        Assert.Equal("缺少交货日期： 字段 【交货日期】！", StatusBarText())
        ' Out type B disables the work-order source button and enables the receipt source button.
        App().SelectCombo(f.UniqueID, "OutType", "B")
        Assert.False(f.Items.Item("FromSGDoc").Enabled)
        Assert.True(f.Items.Item("FromOutRe").Enabled)
        ' The due date is typed in yyyyMMdd format.
        App().TypeValue(f.UniqueID, "DocDueDate", "20240131")
        Assert.False(App().ClickItem(f.UniqueID, "1"))
        '删空行后留一行空行，VisualRowCount = 0 的检查拦不住空单据，添加交给公司数据库
        Assert.Equal("The company database is not available here: adding SJ_OUDE needs it.", StatusBarText())
        '留下的空行设结算方式后改重量：重取委外价格（需要公司数据库，取不到则留原价）并重算合计
        Dim oLines As SAPbouiCOM.DBDataSource = f.DataSources.DBDataSources.Item("@SJ_MMSOUDE1")
        ' The row has settlement A, quantity 2 and price 5. Typing weight 3 triggers the price
        ' lookup, and the price stays 5 after the lookup fails. DocTotal is expected as 2 × 5 =
        ' 10.
        oLines.SetValue("U_SetWay", 0, "A") : oLines.SetValue("U_NOutQty", 0, "2") : oLines.SetValue("U_PriceBefDi", 0, "5")
        CType(f.Items.Item("Mat").Specific, SAPbouiCOM.Matrix).LoadFromDataSource()
        App().TypeValue(f.UniqueID, "Mat", "3", 1, "Weight")
        Assert.Equal("10", f.Items.Item("DocTotal").Specific.String)
    End Sub

    <Fact>
    Public Sub OUDE_WorkOrderLinkOpensTheOrderByItsKey()
        Dim f As SAPbouiCOM.Form = OpenScreen("MPS_OUDE")
        '施工单列存的是施工单的 DocEntry（选择窗体取 T0.DocEntry），按它查找施工单（查找需要公司数据库）
        f.DataSources.DBDataSources.Item("@SJ_MMSOUDE1").SetValue("U_SGDoc", 0, "15")
        CType(f.Items.Item("Mat").Specific, SAPbouiCOM.Matrix).LoadFromDataSource()
        ' LinkPressed opens a new active form, and that form shows DocEntry 15.
        App().LinkPressed(f.UniqueID, "Mat", 1, "SGDoc")
        Dim w As SAPbouiCOM.Form = App().Forms.ActiveForm
        Assert.NotEqual(f.UniqueID, w.UniqueID)
        Assert.Equal("15", w.Items.Item("DocEntry").Specific.String)
    End Sub

    <Fact>
    Public Sub OUDE_PurchaseRequestLinesPointToTheOrdersKey()
        Dim f As SAPbouiCOM.Form = OpenScreen("MPS_OUDE")
        '委外收货按 U_BaseEntry = [@SJ_MMSOUDE1].DocEntry 找回委外单行，单号与内部编号不同时也须指向本单
        f.Items.Item("DocEntry").Specific.String = "7"
        f.Items.Item("DocNum").Specific.String = "3"
        Dim oLines As SAPbouiCOM.DBDataSource = f.DataSources.DBDataSources.Item("@SJ_MMSOUDE1")
        oLines.SetValue("U_ItemCode", 0, "A001") : oLines.SetValue("U_PriceBefDi", 0, "5") : oLines.SetValue("U_LineTotal", 0, "10") : oLines.SetValue("LineId", 0, "1")
        CType(f.Items.Item("Mat").Specific, SAPbouiCOM.Matrix).LoadFromDataSource()
        App().ClickItem(f.UniqueID, "FCreate")
        Dim sKey As String = ""
        MMS.SboCompany.GetNewObjectCode(sKey)
        Dim oRequest As SAPbobsCOM.Documents = MMS.SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oPurchaseRequest)
        Assert.True(oRequest.GetByKey(sKey))
        oRequest.Lines.SetCurrentLine(0)
        ' The expected value is 7, the order's DocEntry, not its DocNum 3.
        Assert.Equal("7", oRequest.Lines.UserFields.Fields.Item("U_BaseEntry").Value)
    End Sub

    <Fact>
    Public Sub OUDE_AddStopsWhenARowCannotBeChecked()
        Dim f As SAPbouiCOM.Form = OpenScreen("MPS_OUDE")
        App().SelectCombo(f.UniqueID, "OutType", "A")
        App().TypeValue(f.UniqueID, "DocDueDate", "20240131")
        '委外数量留空即为 0；剩余委外数量的检查需要公司数据库，查不到时不添加
        Dim oLines As SAPbouiCOM.DBDataSource = f.DataSources.DBDataSources.Item("@SJ_MMSOUDE1")
        ' The row has work order 15 and no quantity.
        oLines.InsertRecord(0) : oLines.SetValue("U_SGDoc", 0, "15")
        CType(f.Items.Item("Mat").Specific, SAPbouiCOM.Matrix).LoadFromDataSource()
        ' Add is refused, and the status bar shows the exception type and message.
        Assert.False(App().ClickItem(f.UniqueID, "1"))
        Assert.StartsWith("System.NotImplementedException: OleDb is not implemented.", StatusBarText())
    End Sub

    <Fact>
    Public Sub OUDE1_OrderPickerGetsSupplier()
        Dim f As SAPbouiCOM.Form = OpenScreen("MPS_OUDE")
        App().TypeValue(f.UniqueID, "CardCode", "V003")
        App().SelectCombo(f.UniqueID, "OutType", "A")
        Dim p As SAPbouiCOM.Form = OpenPickerFrom(f, "FromSGDoc")
        Assert.Equal("MPS_OUDE1", p.TypeEx)
        ' The supplier is handed to the picker through its CardCode user data source.
        Assert.Equal("V003", p.DataSources.UserDataSources.Item("CardCode").Value)
        App().ClickItem(p.UniqueID, "Select")
        Assert.Equal("请选择数据!", StatusBarText())
        '施工单号列是施工单的 DocEntry（查询取 T0.DocEntry）：链接按它打开施工单
        Dim oTable As SAPbouiCOM.DataTable = p.DataSources.DataTables.Item("DataTable")
        ' A "施工单号" column is added to the picker's table, and its one row gets 15, the value the
        ' link opens.
        oTable.Columns.Add("施工单号", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric) : oTable.Rows.Add(1) : oTable.SetValue("施工单号", 0, "15")
        App().LinkPressed(p.UniqueID, "Grid", 0, "施工单号")
        Assert.Equal("15", App().Forms.ActiveForm.Items.Item("DocEntry").Specific.String)
        ' The work-order form is closed before the picker, and only then is the parent's mapping
        ' checked as gone.
        App().CloseForm(App().Forms.ActiveForm.UniqueID)
        App().CloseForm(p.UniqueID)
        Assert.False(GlobalObject.Form_ModuleHas.ContainsKey(f.UniqueID))
    End Sub

    <Fact>
    Public Sub OUDE2_ReceiptPickerForRework()
        Dim f As SAPbouiCOM.Form = OpenScreen("MPS_OUDE")
        ' Out type B selects rework, which enables FromOutRe.
        App().SelectCombo(f.UniqueID, "OutType", "B")
        Dim p As SAPbouiCOM.Form = OpenPickerFrom(f, "FromOutRe")
        Assert.Equal("MPS_OUDE2", p.TypeEx)
        App().ClickItem(p.UniqueID, "Select")
        Assert.Equal("请选择数据!", StatusBarText())
        Assert.False(App().ClickItem(f.UniqueID, "CardName")) '选择窗体打开时父窗体不可操作
    End Sub

    <Fact>
    Public Sub OURE_CopyFromNeedsSupplier()
        Dim f As SAPbouiCOM.Form = OpenScreen("MPS_OURE")
        App().ClickItem(f.UniqueID, "FromZCOut")
        Assert.Equal("请选择供应商编码！", StatusBarText())
        ' The refused click leaves the parent as the active form, and no picker opens.
        Assert.Equal(f.UniqueID, App().Forms.ActiveForm.UniqueID)
    End Sub

    <Fact>
    Public Sub OURE_DeleteRowRenumbersTheOnlyRecord()
        Dim f As SAPbouiCOM.Form = OpenScreen("MPS_OURE")
        Dim oDS As SAPbouiCOM.DBDataSource = f.DataSources.DBDataSources.Item("@SJ_MMSOURE1")
        ' A single line is loaded with VisOrder 7.
        oDS.Clear() : oDS.InsertRecord(0) : oDS.SetValue("U_OutDoc", 0, "5") : oDS.SetValue("VisOrder", 0, "7")
        f.Items.Item("Mat").Specific.LoadFromDataSource()
        App().ClickMenu("1293")
        ' After menu 1293 the first row shows VisOrder 1, not the 7 it was loaded with.
        Assert.Equal("1", f.Items.Item("Mat").Specific.Columns.Item("VisOrder").Cells.Item(1).Specific.String)
    End Sub

    <Fact>
    Public Sub OURE1_NormalShipmentPicker()
        Dim f As SAPbouiCOM.Form = OpenScreen("MPS_OURE")
        App().TypeValue(f.UniqueID, "CardCode", "V004")
        Dim p As SAPbouiCOM.Form = OpenPickerFrom(f, "FromZCOut")
        Assert.Equal("MPS_OURE1", p.TypeEx)
        ' The supplier code is copied into the picker's CardCode field.
        Assert.Equal("V004", p.Items.Item("CardCode").Specific.String)
        App().ClickItem(p.UniqueID, "Select")
        Assert.Equal("请选择数据!", StatusBarText())
        App().TypeValue(p.UniqueID, "OutDoc", "A12") '单号不是数字时照样按单号查询（需要公司数据库）
        App().ClickItem(p.UniqueID, "DataLoad")
        Assert.StartsWith("System.NotImplementedException: OleDb is not implemented.", StatusBarText())
    End Sub

    <Fact>
    Public Sub OURE2_ReworkShipmentPicker()
        Dim f As SAPbouiCOM.Form = OpenScreen("MPS_OURE")
        App().TypeValue(f.UniqueID, "CardCode", "V005")
        Dim p As SAPbouiCOM.Form = OpenPickerFrom(f, "FromFXOut")
        ' Each shipment button opens its own picker type: FromFXOut gives MPS_OURE2 and FromZCOut
        ' gives MPS_OURE1.
        Assert.Equal("MPS_OURE2", p.TypeEx)
        App().ClickItem(p.UniqueID, "Select")
        Assert.Equal("请选择数据!", StatusBarText())
    End Sub

    <Fact>
    Public Sub FAIH_OnlyReworkLinesTakeRouteAndApproveNeedsOkMode()
        Dim f As SAPbouiCOM.Form = OpenScreen("MPS_FAIH")
        Dim m As SAPbouiCOM.Matrix = f.Items.Item("Mat1").Specific
        ' Approve is handled only in OK mode, and a new form is refused.
        App().ClickItem(f.UniqueID, "Approve")
        Assert.Equal("请在确定模式下操作!", StatusBarText())
        m.AddRow(1)
        App().TypeValue(f.UniqueID, "Mat1", "RT01", 1, "RTCode")
        App().SelectCombo(f.UniqueID, "Mat1", "Z", 1, "HandType")
        Assert.Equal("", m.Columns.Item("RTCode").Cells.Item(1).Specific.String) '换处理方式清空工艺
        App().TypeValue(f.UniqueID, "Mat1", "3", 1, "HandQty")
        ' The new row 2 gets no handling type. Its RTCode cell refuses the click, while row 1,
        ' with handling type Z, accepts it.
        App().ClickMenu("1292")
        Assert.Equal(2, m.RowCount)
        Assert.False(App().ClickItem(f.UniqueID, "Mat1", 2, "RTCode")) '非返修行不能录工艺
        Assert.True(App().ClickItem(f.UniqueID, "Mat1", 1, "RTCode"))
    End Sub

    <Fact>
    Public Sub LFAIH_DefectPickerFromDataLoad()
        Dim f As SAPbouiCOM.Form = OpenScreen("MPS_FAIH")
        Dim p As SAPbouiCOM.Form = OpenPickerFrom(f, "DataLoad")
        Assert.Equal("MPS_LFAIH", p.TypeEx)
        App().ClickItem(p.UniqueID, "Select")
        Assert.Equal("请选择数据!", StatusBarText())
        ' ShowAll is toggled before querying, and the query still needs the database.
        App().ClickItem(p.UniqueID, "ShowAll")
        App().ClickItem(p.UniqueID, "DataLoad")
        Assert.StartsWith("System.NotImplementedException: OleDb is not implemented.", StatusBarText()) '查询需要公司数据库
        App().CloseForm(p.UniqueID)
        Assert.False(GlobalObject.Form_ModuleHas.ContainsKey(f.UniqueID))
    End Sub

    <Fact>
    Public Sub MEIS_QueryNeedsDateAndIssueIsUseMinusReturn()
        Dim f As SAPbouiCOM.Form = OpenScreen("MPS_MEIS")
        Dim m As SAPbouiCOM.Matrix = f.Items.Item("Mat2").Specific
        App().ClickItem(f.UniqueID, "Query")
        Assert.Equal("请录入需要合并发料的收发日期!", StatusBarText())
        m.AddRow(2)
        ' Issue equals used minus return on each row. Row 1 gives 10 − 2.5 = 7.5. Row 2 has no
        ' return, so it stays 6.
        App().TypeValue(f.UniqueID, "Mat2", "10", 1, "ActUseQty")
        App().TypeValue(f.UniqueID, "Mat2", "2.5", 1, "ReturnQty")
        App().TypeValue(f.UniqueID, "Mat2", "6", 2, "ActUseQty")
        Assert.Equal("7.5", m.Columns.Item("IssueQty").Cells.Item(1).Specific.String)
        Assert.Equal("6", m.Columns.Item("IssueQty").Cells.Item(2).Specific.String)
        ' Delete2 leaves Mat2 with no rows, although no row was selected first.
        App().ClickItem(f.UniqueID, "Delete2")
        Assert.Equal(0, m.RowCount)
    End Sub

    <Fact>
    Public Sub MEIS1_OrderPickerNeedsRows()
        Dim f As SAPbouiCOM.Form = OpenScreen("MPS_MEIS")
        Dim p As SAPbouiCOM.Form = OpenPickerFrom(f, "DataLoad")
        Assert.Equal("MPS_MEIS1", p.TypeEx)
        App().ClickItem(p.UniqueID, "Select")
        Assert.Equal("请选择数据!", StatusBarText())
        App().ClickItem(p.UniqueID, "DataLoad")
        Assert.StartsWith("System.NotImplementedException: OleDb is not implemented.", StatusBarText()) '查询失败要报告
        App().CloseForm(p.UniqueID)
        Assert.False(GlobalObject.Form_ModuleHas.ContainsKey(f.UniqueID))
    End Sub

    <Fact>
    Public Sub MEIS2_MaterialPickerOnlyInAddMode()
        Dim f As SAPbouiCOM.Form = OpenScreen("MPS_MEIS")
        ' Find mode (menu 1281) refuses Refresh. Add mode (menu 1282) opens the material picker.
        App().ClickMenu("1281")
        App().ClickItem(f.UniqueID, "Refresh")
        Assert.Equal("请在添加模式下操作!", StatusBarText())
        App().ClickMenu("1282")
        Dim p As SAPbouiCOM.Form = OpenPickerFrom(f, "Refresh")
        Assert.Equal("MPS_MEIS2", p.TypeEx)
        App().ClickItem(p.UniqueID, "Select")
        Assert.Equal("请选择数据!", StatusBarText())
    End Sub

    <Fact>
    Public Sub OEPY_LineTotalsAndSaveChecks()
        Dim f As SAPbouiCOM.Form = OpenScreen("MPS_OEPY")
        Dim m As SAPbouiCOM.Matrix = f.Items.Item("Mat").Specific
        Assert.False(App().ClickItem(f.UniqueID, "1"))
        Assert.Equal("请选择供应商代码!", StatusBarText())
        App().TypeValue(f.UniqueID, "CardCode", "V001")
        App().TypeValue(f.UniqueID, "TaxCode", "J0")
        ' The loop gives row i quantity 2i at price 2.5, so row 1 totals 5 and row 2 totals 10.
        ' DocTotal is the sum, 15.
        m.AddRow(2)
        For i As Integer = 1 To 2
            App().TypeValue(f.UniqueID, "Mat", "R1", i, "OutDoc")
            App().TypeValue(f.UniqueID, "Mat", i.ToString(), i, "OutLine")
            App().TypeValue(f.UniqueID, "Mat", (2 * i).ToString(), i, "NOutQty")
            App().TypeValue(f.UniqueID, "Mat", "2.5", i, "PriceBefDi")
        Next
        Assert.Equal("10", m.Columns.Item("LineTotal").Cells.Item(2).Specific.String)
        Assert.Equal("15", f.Items.Item("DocTotal").Specific.String)
        ' Row 1's quantity becomes 6, so its total is 6 × 2.5 = 15. DocTotal becomes 15 + 10 = 25.
        App().TypeValue(f.UniqueID, "Mat", "6", 1, "NOutQty") '价格之后改数量：行金额与总额随之改变
        Assert.Equal("15", m.Columns.Item("LineTotal").Cells.Item(1).Specific.String)
        Assert.Equal("25", f.Items.Item("DocTotal").Specific.String)
        ' Save stops on the missing expense type.
        Assert.False(App().ClickItem(f.UniqueID, "1"))
        Assert.Equal("请选择对应的费用类型，系统会自动获取对应科目!", StatusBarText())
        ' Focus is put on row 1 so that the delete-row menu has a row to act on.
        App().ClickItem(f.UniqueID, "Mat", 1, "OutDoc")
        Assert.False(App().ClickMenu("1293")) '用户删行被拦下
    End Sub

    <Fact>
    Public Sub OEPY1_CopyFromNeedsSupplierThenPicker()
        Dim f As SAPbouiCOM.Form = OpenScreen("MPS_OEPY")
        ' CopyFrom refuses while CardCode is empty.
        App().ClickItem(f.UniqueID, "CopyFrom")
        Assert.Equal("请选择客户编码！", StatusBarText())
        App().TypeValue(f.UniqueID, "CardCode", "V002")
        Dim p As SAPbouiCOM.Form = OpenPickerFrom(f, "CopyFrom")
        Assert.Equal("MPS_OEPY1", p.TypeEx)
        Assert.Equal("V002", p.Items.Item("CardCode").Specific.String)
        App().ClickItem(p.UniqueID, "Select")
        Assert.Equal("请选择数据!", StatusBarText())
        ' Closing the picker clears the parent's mapping.
        App().CloseForm(p.UniqueID)
        Assert.False(GlobalObject.Form_ModuleHas.ContainsKey(f.UniqueID))
    End Sub

    <Fact>
    Public Sub OUCK_FailedIsCheckedMinusGoodAndSplitNeedsRow()
        Dim f As SAPbouiCOM.Form = OpenScreen("MPS_OUCK")
        Dim m As SAPbouiCOM.Matrix = f.Items.Item("Mat1").Specific
        m.AddRow(2)
        ' Failed equals checked minus good on each row. Row 1 gives 10 − 7 = 3 and row 2 gives 10
        ' − 8 = 2.
        For i As Integer = 1 To 2
            App().TypeValue(f.UniqueID, "Mat1", "10", i, "CheckQty")
            App().TypeValue(f.UniqueID, "Mat1", (6 + i).ToString(), i, "GoodQty")
        Next
        Assert.Equal("3", m.Columns.Item("FaiQty").Cells.Item(1).Specific.String)
        Assert.Equal("2", m.Columns.Item("FaiQty").Cells.Item(2).Specific.String)
        ' SplitLine needs a selected row, and none is selected yet.
        App().ClickItem(f.UniqueID, "SplitLine")
        Assert.Equal("请选中需要拆分的行！", StatusBarText())
        App().SelectCombo(f.UniqueID, "OutType", "B") '换委外类型清空明细
        Assert.Equal(0, m.RowCount)
        '双击已存单据的行：按单据与行号查检验记录（需要公司数据库）
        Dim oLines As SAPbouiCOM.DBDataSource = f.DataSources.DBDataSources.Item("@SJ_MMSOUCK1")
        ' The record stands for a line of a saved document, LineId 1. Status "O" and OK mode are
        ' set before the double-click.
        oLines.InsertRecord(0) : oLines.SetValue("U_ItemCode", 0, "A001") : oLines.SetValue("U_CheckQty", 0, "5") : oLines.SetValue("LineId", 0, "1")
        m.LoadFromDataSource()
        App().SelectCombo(f.UniqueID, "Status", "O")
        f.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
        App().DoubleClickItem(f.UniqueID, "Mat1", 1, "ItemCode")
        Assert.StartsWith("System.NotImplementedException: OleDb is not implemented.", StatusBarText())
    End Sub

    <Fact>
    Public Sub OUCK1_ReceiptPickerGetsSupplier()
        Dim f As SAPbouiCOM.Form = OpenScreen("MPS_OUCK")
        App().TypeValue(f.UniqueID, "CardCode", "V006")
        Dim p As SAPbouiCOM.Form = OpenPickerFrom(f, "CopyFrom")
        Assert.Equal("MPS_OUCK1", p.TypeEx)
        Assert.Equal("V006", p.Items.Item("CardCode").Specific.String)
        App().ClickItem(p.UniqueID, "Select")
        Assert.Equal("请选择数据!", StatusBarText())
        ' DataLoad with the copied supplier still needs the database.
        App().ClickItem(p.UniqueID, "DataLoad")
        Assert.StartsWith("System.NotImplementedException: OleDb is not implemented.", StatusBarText()) '查询需要公司数据库
    End Sub

    <Fact>
    Public Sub OUCK2_SplitMovesRestToNewRow()
        Dim f As SAPbouiCOM.Form = OpenScreen("MPS_OUCK")
        Dim m As SAPbouiCOM.Matrix = f.Items.Item("Mat1").Specific
        m.AddRow(1)
        ' All quantities are set to 0 except CheckQty, which is 10. U_GoodQty2 is then set to 0
        ' directly on the data source.
        For Each c As String In {"OUFBQty", "SQty", "GoodQty", "FaiQty", "CheckQty"}
            App().TypeValue(f.UniqueID, "Mat1", If(c = "CheckQty", "10", "0"), 1, c)
        Next
        f.DataSources.DBDataSources.Item("@SJ_MMSOUCK1").SetValue("U_GoodQty2", 0, "0")
        App().SelectCombo(f.UniqueID, "Mat1", "N", 1, "IsCheck")
        ' The split form reads the selected row, so row 1 is selected after IsCheck is set to "N".
        App().ClickItem(f.UniqueID, "Mat1", 1)
        Dim p As SAPbouiCOM.Form = OpenPickerFrom(f, "SplitLine")
        ' The split form opens with Qty 10, taken from row 1's checked quantity.
        Assert.Equal("10", p.Items.Item("Qty").Specific.String)
        ' A pack quantity of 0 is refused.
        App().TypeValue(p.UniqueID, "PackQty", "0")
        App().ClickItem(p.UniqueID, "Split")
        Assert.Equal("拆分基准数量不能小于或等于0!", StatusBarText())
        ' With pack 4, row 1 keeps 4 and a new row 2 gets the rest, 10 − 4 = 6. The split form
        ' closes and the parent's mapping is cleared.
        App().TypeValue(p.UniqueID, "PackQty", "4")
        App().ClickItem(p.UniqueID, "Split")
        Assert.Equal(2, m.RowCount)
        Assert.Equal("4", m.Columns.Item("CheckQty").Cells.Item(1).Specific.String)
        Assert.Equal("6", m.Columns.Item("CheckQty").Cells.Item(2).Specific.String)
        Assert.False(GlobalObject.Form_ModuleHas.ContainsKey(f.UniqueID))
    End Sub

    <Fact>
    Public Sub OUCK2_FailedSplitIsShownAndKeepsTheForm()
        Dim f As SAPbouiCOM.Form = OpenScreen("MPS_OUCK")
        Dim m As SAPbouiCOM.Matrix = f.Items.Item("Mat1").Specific
        m.AddRow(1)
        App().TypeValue(f.UniqueID, "Mat1", "10", 1, "CheckQty")
        App().SelectCombo(f.UniqueID, "Mat1", "N", 1, "IsCheck")
        App().ClickItem(f.UniqueID, "Mat1", 1)
        Dim p As SAPbouiCOM.Form = OpenPickerFrom(f, "SplitLine")
        App().TypeValue(p.UniqueID, "PvalRow", "2") '改成不存在的行：拆分失败
        App().TypeValue(p.UniqueID, "PackQty", "4")
        ' The failure is reported with its exception type. Row 1 still shows 10, no row is added,
        ' and the form stays in add mode.
        App().ClickItem(p.UniqueID, "Split")
        Assert.StartsWith("System.ArgumentOutOfRangeException", StatusBarText())
        Assert.Equal(1, m.RowCount)
        Assert.Equal("10", m.Columns.Item("CheckQty").Cells.Item(1).Specific.String)
        Assert.Equal(SAPbouiCOM.BoFormMode.fm_ADD_MODE, f.Mode)
    End Sub

    <Fact>
    Public Sub DSPH1_NormTimeChecksTeamAndProcess()
        Dim f As SAPbouiCOM.Form = OpenScreen("MPS_DSPH")
        Dim p As SAPbouiCOM.Form = OpenPickerFrom(f, "NormTime")
        Assert.Equal("MPS_DSPH1", p.TypeEx)
        ' The form opens with bend side "A".
        Assert.Equal("A", p.DataSources.UserDataSources.Item("BendSide").Value)
        ' Team and process codes are checked first.
        App().ClickItem(p.UniqueID, "ComPut")
        Assert.Equal("字段 - 班组代码/工序代码不能为空!", StatusBarText())
        ' With team ZA01 the next check asks for process parameters. Switching to ZL01 and adding
        ' a machine leads to the machine and run-time check instead.
        App().TypeValue(p.UniqueID, "TeamCode", "ZA01")
        App().TypeValue(p.UniqueID, "ProCode", "P01")
        App().ClickItem(p.UniqueID, "ComPut")
        Assert.Equal("字段 - 工艺参数不能为空!", StatusBarText())
        App().TypeValue(p.UniqueID, "TeamCode", "ZL01")
        App().TypeValue(p.UniqueID, "McCode", "M01")
        App().TypeValue(p.UniqueID, "PITTime", "") '数值字段留空即为 0
        App().ClickItem(p.UniqueID, "ComPut")
        Assert.Equal("字段 - 机台代码 理论运行时间不能为空!", StatusBarText())
    End Sub

    <Fact>
    Public Sub DSPH1_ManualTimeIsWrittenWithoutTheProcedure()
        Dim f As SAPbouiCOM.Form = OpenScreen("MPS_DSPH")
        Dim p As SAPbouiCOM.Form = OpenPickerFrom(f, "NormTime")
        ' Team ZL01 is used with assist time 5 and plan time 6 typed by hand, and no machine or
        ' run time.
        For Each s As String In {"TeamCode=ZL01", "ProCode=P01", "AssTime=5", "APlanTime=6"}
            App().TypeValue(p.UniqueID, s.Split("="c)(0), s.Split("="c)(1))
        Next
        ' ComPut accepts these entries and copies them to NormTime 5 and PlanTime 6. It writes 5
        ' to the parent's U_BaseTime without running the procedure.
        App().ClickItem(p.UniqueID, "ComPut")
        Assert.Equal("5", p.DataSources.UserDataSources.Item("NormTime").Value)
        Assert.Equal("6", p.DataSources.UserDataSources.Item("PlanTime").Value)
        Assert.Equal(5.0, CDbl(f.DataSources.DBDataSources.Item("@SJ_MMSDSPH").GetValue("U_BaseTime", 0)))
    End Sub

    <Fact>
    Public Sub LWOPA_SchedulePickerNeedsRows()
        Dim f As SAPbouiCOM.Form = OpenScreen("MPS_WOPA")
        ' Doc type A opens the schedule picker from DataLoad.
        App().SelectCombo(f.UniqueID, "DocType", "A")
        Dim p As SAPbouiCOM.Form = OpenPickerFrom(f, "DataLoad")
        App().ClickItem(p.UniqueID, "Select")
        Assert.Equal("请选择数据!", StatusBarText())
        App().ClickItem(p.UniqueID, "DataLoad")
        Assert.StartsWith("System.NotImplementedException: OleDb is not implemented.", StatusBarText()) '查询需要公司数据库
        App().CloseForm(p.UniqueID)
        Assert.False(GlobalObject.Form_ModuleHas.ContainsKey(f.UniqueID))
    End Sub

    <Fact>
    Public Sub LWOPA_ReworkPickReadsReworkKeys()
        Dim f As SAPbouiCOM.Form = OpenScreen("MPS_WOPA")
        App().SelectCombo(f.UniqueID, "DocType", "B")
        Dim p As SAPbouiCOM.Form = OpenPickerFrom(f, "DataLoad")
        Dim oDT As SAPbouiCOM.DataTable = p.DataSources.DataTables.Item("DataTable")
        ' With doc type B, Select reads the defect-handling document and line columns of the
        ' selected row before it queries again.
        oDT.Columns.Add("不良品处理单号", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric)
        oDT.Columns.Add("不良品处理行号", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric)
        oDT.Rows.Add(1)
        oDT.SetValue("不良品处理单号", 0, "7") : oDT.SetValue("不良品处理行号", 0, "1")
        p.Items.Item("Grid").Specific.Rows.SelectedRows.Add(0)
        App().ClickItem(p.UniqueID, "Select")
        Assert.StartsWith("System.NotImplementedException: OleDb is not implemented.", StatusBarText()) '返工行的键取齐后重读需要公司数据库
    End Sub

    <Fact>
    Public Sub MWOPA_NormTimeFromScheduleLineChecksMachine()
        Dim f As SAPbouiCOM.Form = OpenScreen("MPS_WOPA")
        App().ClickItem(f.UniqueID, "F2")
        CType(f.Items.Item("Mat2").Specific, SAPbouiCOM.Matrix).AddRow(1)
        ' The flag is on only around the double-click and is reset right after, so later code sees
        ' the default again.
        MMS_INIT.NormTimeEditable = True '设置：允许便捷录入标准工时
        App().DoubleClickItem(f.UniqueID, "Mat2", 1, "OPName")
        MMS_INIT.NormTimeEditable = False
        Dim p As SAPbouiCOM.Form = App().Forms.ActiveForm
        Assert.Equal("MPS_MWOPA", p.TypeEx)
        ' The entry form opens for the clicked line, so RowNum is 1.
        Assert.Equal("1", p.DataSources.UserDataSources.Item("RowNum").Value)
        For Each s As String In {"TeamCode=ZL01", "ProCode=P01"}
            App().TypeValue(p.UniqueID, s.Split("="c)(0), s.Split("="c)(1))
        Next
        ' Team ZL01 with no machine or run time hits the machine check.
        App().ClickItem(p.UniqueID, "ComPut")
        Assert.Equal("字段 - 机台代码 理论运行时间不能为空!", StatusBarText())
    End Sub
End Class
