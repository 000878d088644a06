'挂接客户端自身窗体的类（SYS_*）及其选择窗体。客户端窗体由测试以最小的批量 XML 扮演，只含挂接读取的项目。
Public Class SysTests
    ''' <summary>
    ''' Shared, so the count runs on across every test in the class and is never reset; each Sys
    ''' call gets a fresh form UID such as "C1", "C2".
    ''' </summary>
    Private Shared iForm As Integer
    ''' <summary>
    ''' Every helper and test drives this one test client, so status bar text, message boxes and the
    ''' GlobalObject maps are all read back from it.
    ''' </summary>
    Private ReadOnly a As SAPbouiCOM.Application = App()

    '客户端自身窗体（类型 sType，模式 iMode），总带取消按钮"2"
    Private Function Sys(ByVal sType As String, ByVal sItems As String, Optional ByVal iMode As Integer = 3, Optional ByVal sMore As String = "") As SAPbouiCOM.Form
        ' The counter is raised before it is used, so the form built in this call and the lookup
        ' on the last line both use the same new UID.
        iForm += 1
        ' sMore is placed before the items so a test can add datasources or a ChooseFromList
        ' collection. Cancel button "2" is always added ahead of sItems. Mode follows the SDK
        ' BoFormMode numbering: the default 3 is add mode and 1 is OK mode, which is why tests
        ' passing 1 must click menu "1282" before add-only buttons work.
        a.LoadBatchActions("<Application><forms><action type=""add""><form uid=""C" & iForm & """ FormType=""" & sType & """ mode=""" & iMode & """ visible=""1"">" & sMore &
            "<items><action type=""add""><item uid=""2"" type=""4"" left=""80"" top=""400"" width=""65"" height=""19""/>" & sItems & "</action></items></form></action></forms></Application>")
        Return a.Forms.Item("C" & iForm)
    End Function

    ''' <summary>
    ''' Builds one item per UID, all of SDK item type iType and at one fixed position. For example,
    ''' Its(16, "4", "54") gives two edit fields, "4" and "54". The tests use 16 for edit fields, 4
    ''' for buttons and 8 for static text.
    ''' </summary>
    Private Function Its(ByVal iType As Integer, ByVal ParamArray sUIDs() As String) As String
        Return String.Concat(sUIDs.Select(Function(s) "<item uid=""" & s & """ type=""" & iType & """ left=""300"" top=""400"" width=""100"" height=""19""/>"))
    End Function

    ''' <summary>
    ''' The matrix (type 127) starts with no rows, and every column is an editable edit-text column,
    ''' so tests can write cells directly after Rows adds lines.
    ''' </summary>
    Private Function Mtx(ByVal sUID As String, ByVal ParamArray sCols() As String) As String
        Return "<item uid=""" & sUID & """ type=""127""><specific><columns><action type=""add"">" & String.Concat(sCols.Select(Function(c) "<column uid=""" & c & """ type=""16"" editable=""1""/>")) & "</action></columns></specific></item>"
    End Function

    ''' <summary>
    ''' Branch combo "2001" offers an empty value and "1"; SalesOrderCopyNeedsAddModeAndBranch
    ''' selects "1" to get past the branch check.
    ''' </summary>
    Private Function Branch() As String
        Return "<item uid=""2001"" type=""113""><specific><ValidValues><action type=""add""><ValidValue value="""" description=""""/><ValidValue value=""1"" description=""总部""/></action></ValidValues></specific></item>"
    End Function

    '矩阵单元格（文本）
    Private Function Cell(ByVal oForm As SAPbouiCOM.Form, ByVal sMtx As String, ByVal sCol As String, ByVal iRow As Integer) As Object
        ' Returns the cell's Specific as Object, so callers read and write .String late-bound
        ' without casting.
        Return CType(oForm.Items.Item(sMtx).Specific, SAPbouiCOM.Matrix).Columns.Item(sCol).Cells.Item(iRow).Specific
    End Function

    Private Function Rows(ByVal oForm As SAPbouiCOM.Form, ByVal sMtx As String, ByVal iCount As Integer) As SAPbouiCOM.Matrix
        ' The matrix is returned so a test can add more rows later;
        ' InstallmentsAreFilledFromTheInvoicePercentages does this with m.AddRow(1).
        Dim oMatrix As SAPbouiCOM.Matrix = oForm.Items.Item(sMtx).Specific
        oMatrix.AddRow(iCount)
        Return oMatrix
    End Function

    '父窗体打开的选择窗体
    Private Function Picker(ByVal oParent As SAPbouiCOM.Form) As SAPbouiCOM.Form
        ' GlobalObject.Form_ModuleHas pairs a document's UID with the UID of the picker it opened;
        ' the tests read it to find the picker and check that it is gone once the picker closes.
        Return a.Forms.Item(CStr(GlobalObject.Form_ModuleHas(oParent.UniqueID)))
    End Function

    '选择窗体的表格，添加 iCount 个空数据行
    Private Function GridRows(ByVal oForm As SAPbouiCOM.Form, ByVal iCount As Integer) As SAPbouiCOM.Grid
        ' Only adds empty rows to the picker's "Grid" DataTable; the column names the tests fill
        ' in come from the picker form itself.
        Dim oGrid As SAPbouiCOM.Grid = oForm.Items.Item("Grid").Specific
        oGrid.DataTable.Rows.Add(iCount)
        Return oGrid
    End Function

    <Fact>
    Public Sub BomRoutingCardButtonOpensTheCardForTheItem()
        ' Form type "672" in OK mode, with edit field "4". The assertions fix the captions and
        ' positions of the two buttons the hook adds.
        Dim f = Sys("672", Its(16, "4"), 1)
        Dim oButton = f.Items.Item("NRout")
        Assert.Equal("标准工艺卡", oButton.Specific.Caption)
        Assert.Equal(155, oButton.Left) : Assert.Equal(85, oButton.Width)
        Assert.Equal("计算损耗率", f.Items.Item("LRCount").Specific.Caption)
        Assert.Equal(245, f.Items.Item("LRCount").Left)
        a.ClickItem(f.UniqueID, "LRCount")
        ' The loss-rate button goes straight to a company-database query; its failure text in the
        ' status bar shows the click reached the handler.
        Assert.Equal("OleDb is not implemented.", a.StatusBarText)
        ' With item "4" empty the card button does nothing and the document stays active; only
        ' after an item code is typed does it open a form with ReportType A005.
        a.ClickItem(f.UniqueID, "NRout")
        Assert.Same(f, a.Forms.ActiveForm)
        a.TypeValue(f.UniqueID, "4", "P-100")
        a.ClickItem(f.UniqueID, "NRout")
        Assert.NotSame(f, a.Forms.ActiveForm)
        Assert.Equal("A005", a.Forms.ActiveForm.ReportType)
    End Sub

    <Fact>
    Public Sub ReceiptFromProductionPickerBlocksTheDocumentUntilClosed()
        ' Receipt from production (65214) in OK mode. Both buttons first refuse because the form
        ' is not in add mode, and "CopyFrom" also needs the user-fields pane, which is never
        ' opened here.
        Dim f = Sys("65214", Its(16, "7") & Mtx("13", "61", "9"), 1)
        Assert.Equal("检验入库", f.Items.Item("Select").Specific.Caption) : Assert.Equal(150, f.Items.Item("Select").Left)
        Assert.Equal("复制从申请", f.Items.Item("CopyFrom").Specific.Caption) : Assert.Equal(240, f.Items.Item("CopyFrom").Left)
        a.ClickItem(f.UniqueID, "Select")
        Assert.Equal("请在添加模式下操作!", a.StatusBarText)
        a.ClickMenu("1282")
        a.ClickItem(f.UniqueID, "CopyFrom")
        Assert.Contains("请打开用户自定义字段!", a.MessageBoxes)
        a.ClickItem(f.UniqueID, "Select")
        Dim p = Picker(f)
        Assert.Equal("SYS_LTRAN", p.TypeEx)
        ' While the picker is open, clicks on the document return False and the picker stays
        ' active, so the document is blocked until the picker closes.
        Assert.False(a.ClickItem(f.UniqueID, "CopyFrom"))
        Assert.Same(p, a.Forms.ActiveForm)
        a.CloseForm(p.UniqueID)
        ' Closing the picker removes the document's entry from Form_ModuleHas, which releases the
        ' block.
        Assert.False(GlobalObject.Form_ModuleHas.ContainsKey(f.UniqueID))
    End Sub

    <Fact>
    Public Sub InspectionPickerCopiesSelectedRowsIntoTheReceipt()
        ' Default add mode, so "Select" opens the picker at once; the matrix has the two user
        ' columns the picker writes into.
        Dim f = Sys("65214", Mtx("13", "61", "9", "U_IssDoc", "U_IssLine"))
        Rows(f, "13", 2)
        Cell(f, "13", "61", 1).String = "WO-OLD"
        a.ClickItem(f.UniqueID, "Select")
        Dim p = Picker(f)
        a.ClickItem(p.UniqueID, "Select")
        ' Select with no grid row chosen only reports the message: the old line "WO-OLD" stays and
        ' the picker is still paired with the document.
        Assert.Equal("请选择数据!", a.StatusBarText)
        Assert.Equal("WO-OLD", Cell(f, "13", "61", 1).String)
        Assert.Same(p, Picker(f))
        ' Row i gets order "WO"+i, open quantity 5+i, inspection document "Q"+i and inspection
        ' line i, so rows 0, 1 and 2 hold quantities 5, 6 and 7.
        Dim g = GridRows(p, 3)
        For i As Integer = 0 To 2
            g.DataTable.SetValue("生产订单号", i, "WO" & i) : g.DataTable.SetValue("待收货数", i, 5 + i)
            g.DataTable.SetValue("送检单号", i, "Q" & i) : g.DataTable.SetValue("送检行号", i, i)
        Next
        ' Clicking row 0 and then adding row 2 selects grid rows 0 and 2 and skips row 1.
        a.ClickItem(p.UniqueID, "Grid", 0)
        g.Rows.SelectedRows.Add(2)
        a.ClickItem(p.UniqueID, "Select")
        ' The two old lines are replaced, one per selected row. Matrix row 2 comes from grid row
        ' 2: quantity 5+2=7 and inspection line "2". The picker closes, so the pairing is gone.
        Assert.Equal(2, CType(f.Items.Item("13").Specific, SAPbouiCOM.Matrix).RowCount)
        Assert.Equal("WO0", Cell(f, "13", "61", 1).String) : Assert.Equal("Q0", Cell(f, "13", "U_IssDoc", 1).String)
        Assert.Equal("7", Cell(f, "13", "9", 2).String) : Assert.Equal("2", Cell(f, "13", "U_IssLine", 2).String)
        Assert.False(GlobalObject.Form_ModuleHas.ContainsKey(f.UniqueID))
    End Sub

    <Fact>
    Public Sub InspectionPickerStaysOpenWhenACellCannotBeWritten()
        ' The receipt matrix lacks U_IssDoc and U_IssLine, so the picker's write into the document
        ' fails on the first missing column.
        Dim f = Sys("65214", Mtx("13", "61", "9"))
        a.ClickItem(f.UniqueID, "Select")
        Dim p = Picker(f)
        Dim g = GridRows(p, 1)
        g.DataTable.SetValue("生产订单号", 0, "WO0") : g.DataTable.SetValue("待收货数", 0, 5)
        a.ClickItem(p.UniqueID, "Grid", 0)
        a.ClickItem(p.UniqueID, "Select")   '收货单没有 U_IssDoc 列：写不进去
        Assert.Contains("Column - Not found: U_IssDoc", a.StatusBarText)
        ' After the failed write the picker stays open and paired; the test closes it itself so
        ' the pairing is removed from GlobalObject.
        Assert.True(GlobalObject.Form_ModuleHas.ContainsKey(f.UniqueID))
        a.CloseForm(p.UniqueID)
    End Sub

    <Fact>
    Public Sub QuotationResultUpdatesPurchaseStrategyOnlyWhenConfirmed()
        ' Quotation result form (540000988) in OK mode. MessageBoxAnswer sets how the client
        ' answers the confirmation: 2 stops before any query, and 1 goes on to the database, which
        ' fails.
        Dim f = Sys("540000988", Its(16, "4", "54", "8"), 1)
        Assert.Equal("提交采购策略", f.Items.Item("Update").Specific.Caption)
        Assert.Equal(125, f.Items.Item("Update").Width)
        a.MessageBoxAnswer = 2
        a.ClickItem(f.UniqueID, "Update")
        Assert.Contains("系统将按照当前询价结果更新采购策略,是否继续此操作?", a.MessageBoxes)
        a.MessageBoxAnswer = 1
        a.ClickItem(f.UniqueID, "Update")
        Assert.StartsWith("System.NotImplementedException: OleDb is not implemented.", a.StatusBarText)
        ' Once a value is typed into item "54" the same click is refused with the confirmed-state
        ' message, and no query runs.
        a.TypeValue(f.UniqueID, "54", "供应商甲")
        a.ClickItem(f.UniqueID, "Update")
        Assert.Equal("单据必须为确定状态才能执行此操作!", a.StatusBarText)
    End Sub

    <Fact>
    Public Sub InstallmentsAreFilledFromTheInvoicePercentages()
        ' The invoice total "600.00 RMB" sits in edit field "29". Menu "6913" opens the
        ' user-fields pane, whose UID is read from inv.UDFFormUID. The percentages set there add
        ' up to 30+10+20+30+10=100.
        Dim inv = Sys("133", Its(16, "29"))
        inv.Items.Item("29").Specific.String = "600.00 RMB"
        a.ClickMenu("6913")
        Dim u = a.Forms.Item(inv.UDFFormUID)
        For Each s As String In {"U_AdvDelPro=30", "U_BefDelPro=10", "U_RecDays=15", "U_RecDayPro=20", "U_InsDays=", "U_InsDayPro=30", "U_WarDays=", "U_WarDayPro=10"}
            u.Items.Add(s.Split("="c)(0), SAPbouiCOM.BoFormItemTypes.it_EDIT).Specific.String = s.Split("="c)(1)
        Next
        ' Activating the invoice records it as GlobalObject.LastinvoiceFormUID, as
        ' InvoiceActivationKeepsOneInvoiceUnderD01 shows, before the installment form (65302) is
        ' opened.
        a.ActivateForm(inv.UniqueID)
        Dim f = Sys("65302", "<item uid=""8"" type=""4"" left=""300"" top=""400"" width=""100"" height=""19""/>" & Its(16, "5") & Mtx("3", "1", "19", "U_InstMent"))
        Assert.Equal(90, f.Items.Item("DataLoad").Width) : Assert.Equal(205, f.Items.Item("DataLoad").Left)
        a.ActivateForm(f.UniqueID)
        Dim m = Rows(f, "3", 2)
        ' With two lines the hook refuses and names the count it needs, 3. After one more row it
        ' fills in the count, the amounts 200, 300 and 100 (summing to the 600 total), the labels
        ' A, B and C, and today's date as the first due date.
        a.ClickItem(f.UniqueID, "DataLoad")
        Assert.Equal("无法设置分期付款的期数，请手工设置期数为 - [3], 并重新进行此操作!", a.StatusBarText)
        m.AddRow(1)
        a.ClickItem(f.UniqueID, "DataLoad")
        Assert.Equal("3", f.Items.Item("5").Specific.String)
        Assert.Equal({"200", "300", "100"}, {1, 2, 3}.Select(Function(r) CStr(Cell(f, "3", "19", r).String)))
        Assert.Equal({"A", "B", "C"}, {1, 2, 3}.Select(Function(r) CStr(Cell(f, "3", "U_InstMent", r).String)))
        Assert.Equal(Now.ToString("yyyyMMdd"), Cell(f, "3", "1", 1).String)
    End Sub

    <Fact>
    Public Sub GoodsReceiptOpensComponentReturnPickerInAddMode()
        ' Goods receipt (721) in OK mode. "Select" refuses until menu "1282" switches to add mode,
        ' then opens MRP_LISRE. Module_FormModuleHas holds the reverse pairing, from the picker's
        ' UID back to the document.
        Dim f = Sys("721", Mtx("13", "1", "9"), 1)
        Assert.Equal("生产组件退料", f.Items.Item("Select").Specific.Caption) : Assert.Equal(240, f.Items.Item("Select").Left)
        a.ClickItem(f.UniqueID, "Select")
        Assert.Equal("请在添加模式下操作!", a.StatusBarText)
        a.ClickMenu("1282")
        a.ClickItem(f.UniqueID, "Select")
        Assert.Equal("MRP_LISRE", Picker(f).TypeEx)
        Assert.Equal(f.UniqueID, GlobalObject.Module_FormModuleHas(Picker(f).UniqueID))
    End Sub

    <Fact>
    Public Sub GoodsIssueOpensProductionIssuePickerInAddMode()
        ' Goods issue (720): the same add-mode rule, but "Select" opens MRP_LISSS.
        Dim f = Sys("720", Mtx("13", "1", "9", "15"), 1)
        Assert.Equal("生产发料", f.Items.Item("Select").Specific.Caption) : Assert.Equal(240, f.Items.Item("Select").Left)
        a.ClickItem(f.UniqueID, "Select")
        Assert.Equal("请在添加模式下操作!", a.StatusBarText)
        a.ClickMenu("1282")
        a.ClickItem(f.UniqueID, "Select")
        Assert.Equal("MRP_LISSS", Picker(f).TypeEx)
    End Sub

    <Fact>
    Public Sub GoodsIssueReportOpensCuttingPlanPickerAndBlocksTheDocument()
        ' On the goods issue, "Report" opens the cutting-plan picker SYS_LOIGE. While it is open,
        ' a second click returns False and the picker stays active.
        Dim f = Sys("720", Mtx("13", "1", "9", "15"), 1)
        Assert.Equal("裁切计划单", f.Items.Item("Report").Specific.Caption) : Assert.Equal(150, f.Items.Item("Report").Left)
        a.ClickItem(f.UniqueID, "Report")
        Assert.Equal("请在添加模式下操作!", a.StatusBarText)
        a.ClickMenu("1282")
        a.ClickItem(f.UniqueID, "Report")
        Assert.Equal("SYS_LOIGE", Picker(f).TypeEx)
        Assert.False(a.ClickItem(f.UniqueID, "Report"))
        Assert.Same(Picker(f), a.Forms.ActiveForm)
    End Sub

    <Fact>
    Public Sub CuttingPlanPickerNeedsASelectionAndReleasesTheDocumentOnClose()
        ' Add mode, so the picker opens at once. Select with no grid row is refused, while
        ' DataLoad with an item code containing a quote reaches the database query. Closing the
        ' picker releases the document.
        Dim f = Sys("720", Mtx("13", "1", "9", "15"))
        a.ClickItem(f.UniqueID, "Report")
        Dim p = Picker(f)
        a.ClickItem(p.UniqueID, "Select")
        Assert.Equal("请选择数据!", a.StatusBarText)
        a.TypeValue(p.UniqueID, "ItemCode", "A'1")
        a.ClickItem(p.UniqueID, "DataLoad")
        Assert.StartsWith("System.NotImplementedException: OleDb is not implemented.", a.StatusBarText)
        a.CloseForm(p.UniqueID)
        Assert.False(GlobalObject.Form_ModuleHas.ContainsKey(f.UniqueID))
    End Sub

    <Fact>
    Public Sub GoodsReceiptReportOpensProductionOrderPicker()
        ' Goods receipt (721) "Report" follows the same add-mode rule and opens SYS_LOIGN.
        Dim f = Sys("721", Mtx("13", "1", "9", "10", "15"), 1)
        Assert.Equal("生产订单", f.Items.Item("Report").Specific.Caption) : Assert.Equal(150, f.Items.Item("Report").Left)
        a.ClickItem(f.UniqueID, "Report")
        Assert.Equal("请在添加模式下操作!", a.StatusBarText)
        a.ClickMenu("1282")
        a.ClickItem(f.UniqueID, "Report")
        Assert.Equal("SYS_LOIGN", Picker(f).TypeEx)
    End Sub

    <Fact>
    Public Sub ProductionOrderPickerLeavesTheLinesWhenTheLinesCannotBeRead()
        ' Two document lines. Only grid row 1 gets an order number and line, and only it is
        ' selected.
        Dim f = Sys("721", Mtx("13", "1", "9", "10", "15"))
        Rows(f, "13", 2)
        a.ClickItem(f.UniqueID, "Report")
        Dim p = Picker(f)
        a.ClickItem(p.UniqueID, "Select")
        Assert.Equal("请选择数据!", a.StatusBarText)
        Dim g = GridRows(p, 2)
        g.DataTable.SetValue("订单编号", 1, "7") : g.DataTable.SetValue("行号", 1, "0")
        a.ClickItem(p.UniqueID, "Grid", 1)
        a.ClickItem(p.UniqueID, "Select")
        ' Reading the order lines fails, so the document keeps both lines and the picker stays
        ' open and paired: nothing is reset before the read succeeds.
        Assert.StartsWith("System.NotImplementedException: OleDb is not implemented.", a.StatusBarText)
        Assert.Equal(2, CType(f.Items.Item("13").Specific, SAPbouiCOM.Matrix).RowCount)
        Assert.Same(p, Picker(f))
    End Sub

    <Fact>
    Public Sub PurchaseOrderLinesPickerClearsTheListWithoutASelection()
        ' The picker is built straight from the embedded form resource, with no document behind it
        ' and no pairing.
        Dim p = PublicClass.PublicFun.FormCreate(a, GetType(SYS_LORDR).Assembly.GetManifestResourceStream("MMS.销售订单_清单.xml"), GlobalObject.FormCount, "")
        Assert.Equal("SYS_LORDR", p.TypeEx)
        Dim g = GridRows(p, 2)
        a.ClickItem(p.UniqueID, "Select")
        Assert.Equal("请选择数据!", a.StatusBarText)
        ' Select with no selection also clears the grid, so the two empty rows are gone.
        Assert.Equal(0, g.DataTable.Rows.Count)
        a.TypeValue(p.UniqueID, "CardCode", "C001")
        a.ClickItem(p.UniqueID, "DataLoad")
        Assert.StartsWith("System.NotImplementedException: OleDb is not implemented.", a.StatusBarText)
    End Sub

    <Fact>
    Public Sub PurchaseInvoicePickerOpensFromCreditMemoForTheVendor()
        ' Credit memo (181) in add mode. Once vendor "V100" is typed, "Report" opens SYS_LORPC,
        ' and its DataLoad with a from-date reaches the database.
        Dim f = Sys("181", Its(16, "4"))
        a.TypeValue(f.UniqueID, "4", "V100")
        a.ClickItem(f.UniqueID, "Report")
        Dim p = Picker(f)
        Assert.Equal("SYS_LORPC", p.TypeEx)
        a.ClickItem(p.UniqueID, "Select")
        Assert.Equal("请选择数据!", a.StatusBarText)
        a.TypeValue(p.UniqueID, "FrDate", "20240101")
        a.ClickItem(p.UniqueID, "DataLoad")
        Assert.StartsWith("System.NotImplementedException: OleDb is not implemented.", a.StatusBarText)
    End Sub

    <Fact>
    Public Sub CreditMemoCopyFromInvoiceNeedsTheVendor()
        ' The copy button is refused while the vendor field is empty. Once it is filled, the
        ' picker opens with the vendor code already in its CardCode field.
        Dim f = Sys("181", Its(16, "4"))
        Assert.Equal("复制从应付发票", f.Items.Item("Report").Specific.Caption)
        Assert.Equal(95, f.Items.Item("Report").Width)
        a.ClickItem(f.UniqueID, "Report")
        Assert.Equal("先选择供应商代码!", a.StatusBarText)
        a.TypeValue(f.UniqueID, "4", "V200")
        a.ClickItem(f.UniqueID, "Report")
        Assert.Equal("V200", Picker(f).Items.Item("CardCode").Specific.String)
    End Sub

    <Fact>
    Public Sub SalesForecastPickerOpensForTheCustomer()
        ' Sales order (139) in add mode. "Select" opens SYS_LSALE with the customer already filled
        ' in; its DataLoad reaches the database even with no other filter set.
        Dim f = Sys("139", Its(16, "4") & Mtx("38", "1", "31"))
        Assert.Equal("销售预测", f.Items.Item("Select").Specific.Caption) : Assert.Equal(325, f.Items.Item("Select").Left)
        a.TypeValue(f.UniqueID, "4", "C001")
        a.ClickItem(f.UniqueID, "Select")
        Dim p = Picker(f)
        Assert.Equal("SYS_LSALE", p.TypeEx)
        Assert.Equal("C001", p.Items.Item("CardCode").Specific.String)
        a.ClickItem(p.UniqueID, "Select")
        Assert.Equal("请选择数据!", a.StatusBarText)
        a.ClickItem(p.UniqueID, "DataLoad")
        Assert.StartsWith("System.NotImplementedException: OleDb is not implemented.", a.StatusBarText)
    End Sub

    <Fact>
    Public Sub SalesOrderSpreadsAProjectToTheOtherLines()
        ' Sales order in OK mode. Rows 1 and 2 have item codes and row 3 has none; only row 1 has
        ' project "P1".
        Dim f = Sys("139", Its(16, "4") & Mtx("38", "1", "31"), 1)
        Rows(f, "38", 3)
        Cell(f, "38", "1", 1).String = "A" : Cell(f, "38", "1", 2).String = "B" : Cell(f, "38", "31", 1).String = "P1"
        ' Double-clicking row 1's project cell asks, then copies "P1" to row 2 only, since row 3
        ' has no item. Appending "" turns an empty cell read into "" for the comparison.
        a.DoubleClickItem(f.UniqueID, "38", 1, "31")
        Assert.Contains("是否自动将当前项目更新到其他行？", a.MessageBoxes)
        Assert.Equal("P1", Cell(f, "38", "31", 2).String) : Assert.Equal("", Cell(f, "38", "31", 3).String & "")
        a.ClickItem(f.UniqueID, "Select")
        Assert.Equal("请在添加模式下操作!", a.StatusBarText)
        a.ClickMenu("1282")
        ' In add mode the forecast picker still needs a customer code in field "4".
        a.ClickItem(f.UniqueID, "Select")
        Assert.Equal("请输入客户代码!", a.StatusBarText)
    End Sub

    <Fact>
    Public Sub ItemMasterSyncOnlyFromConfirmedItem()
        ' Item master (150) in OK mode. After "FG-1" is typed, "Trans" is refused with the
        ' confirmed-state message. Setting fm_OK_MODE explicitly lets the same click reach the
        ' database.
        Dim f = Sys("150", Its(16, "5"), 1)
        Assert.Equal("同步", f.Items.Item("Trans").Specific.Caption)
        a.TypeValue(f.UniqueID, "5", "FG-1")
        a.ClickItem(f.UniqueID, "Trans")
        Assert.Contains("必须在确认状态下进行同步！", a.MessageBoxes)
        f.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
        a.ClickItem(f.UniqueID, "Trans")
        Assert.Equal("OleDb is not implemented.", a.StatusBarText)
    End Sub

    <Fact>
    Public Sub InvoiceActivationKeepsOneInvoiceUnderD01()
        ' Two invoices. Activation records the last invoice and pairs it with module "D_01" in
        ' both SYS maps: module to form and form to module.
        Dim i1 = Sys("133", Its(16, "29")), i2 = Sys("133", Its(16, "29"))
        a.ActivateForm(i1.UniqueID)
        Assert.Equal(i1.UniqueID, GlobalObject.LastinvoiceFormUID)
        Assert.Equal(i1.UniqueID, GlobalObject.SYS_Module_FormModuleHas("D_01"))
        ' Activating the second invoice moves "D_01" to it and drops the first invoice from
        ' SYS_Form_ModuleHas, so only one invoice is paired at a time.
        a.ActivateForm(i2.UniqueID)
        Assert.Equal(i2.UniqueID, GlobalObject.SYS_Module_FormModuleHas("D_01"))
        Assert.False(GlobalObject.SYS_Form_ModuleHas.ContainsKey(i1.UniqueID))
        ' Activating the already-paired invoice again leaves its pairing as it was.
        a.ActivateForm(i2.UniqueID)
        Assert.Equal("D_01", GlobalObject.SYS_Form_ModuleHas(i2.UniqueID))
    End Sub

    <Fact>
    Public Sub GoodsReceiptPoSpreadsTheWarehouseAndCopiesOnlyInAddMode()
        ' Goods receipt PO (143) in OK mode. The hook's "FBPL" button is linked to item
        ' "10000330". Its refusal returns False, and the message ends with a full-width "！",
        ' unlike the "!" the other forms use.
        Dim f = Sys("143", "<item uid=""10000330"" type=""4"" left=""400"" top=""400"" width=""80"" height=""19""/>" & Its(16, "4") & Branch() & Mtx("38", "1", "24"), 1)
        Assert.Equal("复制从 - 内部交易", f.Items.Item("FBPL").Specific.Caption)
        Assert.Equal("10000330", f.Items.Item("FBPL").LinkTo)
        Assert.False(a.ClickItem(f.UniqueID, "FBPL"))
        Assert.Equal("请在添加模式下操作！", a.StatusBarText)
        ' Rows 1 and 2 have item codes and row 3 has none; double-clicking row 1's warehouse asks,
        ' then copies "W01" to row 2 only.
        Rows(f, "38", 3)
        Cell(f, "38", "1", 1).String = "A" : Cell(f, "38", "1", 2).String = "B" : Cell(f, "38", "24", 1).String = "W01"
        a.DoubleClickItem(f.UniqueID, "38", 1, "24")
        Assert.Contains("是否自动将当前仓库更新到其他行？", a.MessageBoxes)
        Assert.Equal("W01", Cell(f, "38", "24", 2).String) : Assert.Equal("", Cell(f, "38", "24", 3).String & "")
    End Sub

    <Fact>
    Public Sub InterBranchDeliveryPickerNeedsASelection()
        Dim f = Sys("143", Its(16, "4") & Mtx("38", "1", "11", "20"))
        ' FormCreate only builds the picker, so the test writes both pairings by hand, as the hook
        ' would when it opens it from the document.
        Dim p = PublicClass.PublicFun.FormCreate(a, GetType(SYS_OPDN_ODLN).Assembly.GetManifestResourceStream("MMS.采购收货_内部交易清单.xml"), GlobalObject.FormCount)
        GlobalObject.Form_ModuleHas.Add(f.UniqueID, p.UniqueID) : GlobalObject.Module_FormModuleHas.Add(p.UniqueID, f.UniqueID)
        a.ClickItem(p.UniqueID, "Select")
        Assert.Equal("请选择数据!", a.StatusBarText)
        a.TypeValue(p.UniqueID, "FDocDate", "2024-01-01")
        a.ClickItem(p.UniqueID, "DataLoad")
        Assert.Equal("OleDb is not implemented.", a.StatusBarText)
        a.CloseForm(p.UniqueID)
        ' Closing the picker removes the document's entry even though the pairing was made by
        ' hand.
        Assert.False(GlobalObject.Form_ModuleHas.ContainsKey(f.UniqueID))
    End Sub

    <Fact>
    Public Sub PurchaseOrderSyncOnlyWhenConfirmed()
        ' Purchase order (142) in add mode, with the "Trans" button supplied by the test. "Trans"
        ' is refused until the form is in OK mode. The sync then reaches the database, and the
        ' failure shows only in the status bar, with no message box.
        Dim f = Sys("142", Its(4, "Trans") & Its(16, "8") & Mtx("38", "1"))
        a.ClickItem(f.UniqueID, "Trans")
        Assert.Equal("请在确认模式下操作!", a.StatusBarText)
        f.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
        a.ClickItem(f.UniqueID, "Trans")
        Assert.StartsWith("System.NotImplementedException: OleDb is not implemented.", a.StatusBarText)
        Assert.Empty(a.MessageBoxes)
    End Sub

    <Fact>
    Public Sub SalesOrderCopyNeedsAddModeAndBranch()
        '"Copy" 由挂接在设置未开启自动同步时加上（设置在公司数据库中）
        Dim f = Sys("139", Its(4, "Copy") & Its(16, "4") & Branch() & Mtx("38", "1"), 1)
        ' The order is checked first for add mode, then for a branch value in combo "2001", and
        ' only then queried. The failed query leaves no picker paired with the order.
        a.ClickItem(f.UniqueID, "Copy")
        Assert.Equal("请在添加模式下操作!", a.StatusBarText)
        a.ClickMenu("1282")
        a.ClickItem(f.UniqueID, "Copy")
        Assert.Equal("请选择分支!", a.StatusBarText)
        a.SelectCombo(f.UniqueID, "2001", "1")
        a.ClickItem(f.UniqueID, "Copy")
        Assert.StartsWith("System.NotImplementedException: OleDb is not implemented.", a.StatusBarText)
        Assert.False(GlobalObject.Form_ModuleHas.ContainsKey(f.UniqueID))
    End Sub

    <Fact>
    Public Sub SalesOrderInterCompanySyncNeedsTheExchangeRateFirst()
        '"CopyPur"/"CopySal" 由挂接在设置开启时加上
        Dim f = Sys("139", Its(4, "CopyPur", "CopySal") & Its(16, "8") & Mtx("38", "1"), 1,
                    "<datasources><dbdatasources><action type=""add""><datasource tablename=""ORDR""/><datasource tablename=""RDR1""/></action></dbdatasources></datasources>")
        ' The datasources ORDR and RDR1 come in through sMore. The failure after the click comes
        ' from SYS_ORDRL's ItemEvent; no message box appears, and the form stays in OK mode.
        a.ClickItem(f.UniqueID, "CopyPur")
        Assert.StartsWith("System.NotImplementedException: OleDb is not implemented.", a.StatusBarText)
        Assert.Contains("at MMS.SYS_ORDRL.ItemEvent", a.StatusBarText) '是点击时 SYS_ORDRL 的汇率查询（打开时最后报告失败的是 SYS_ORDR）
        Assert.Empty(a.MessageBoxes)
        Assert.Equal(SAPbouiCOM.BoFormMode.fm_OK_MODE, f.Mode)
    End Sub

    <Fact>
    Public Sub StockTransferCopyFromRequestNeedsUserFields()
        ' Stock transfer (940). "CopyFrom" needs add mode, then the user-fields pane (menu
        ' "6913"). After that it opens SYS_OWTR1, which loads at once and reaches the database.
        Dim f = Sys("940", Mtx("23", "1", "10"), 1)
        Assert.Equal("复制从申请", f.Items.Item("CopyFrom").Specific.Caption)
        a.ClickItem(f.UniqueID, "CopyFrom")
        Assert.Equal("请在添加模式下操作!", a.StatusBarText)
        a.ClickMenu("1282")
        a.ClickItem(f.UniqueID, "CopyFrom")
        Assert.Contains("请打开用户自定义字段!", a.MessageBoxes)
        a.ClickMenu("6913")
        a.ClickItem(f.UniqueID, "CopyFrom")
        Assert.Equal("SYS_OWTR1", Picker(f).TypeEx)
        Assert.StartsWith("System.NotImplementedException: OleDb is not implemented.", a.StatusBarText)
    End Sub

    <Fact>
    Public Sub IssueRequestPickerResetsTheTransferLinesBeforeLoading()
        ' Add mode with three transfer lines. Select on the picker needs a selected detail row;
        ' with request "15" selected, the lines are cut back to one before the load, and the
        ' status bar then shows a message starting "请确保行字段".
        Dim f = Sys("940", Mtx("23", "1", "10", "1470001039"))
        Rows(f, "23", 3)
        a.ClickMenu("6913")
        a.ClickItem(f.UniqueID, "CopyFrom")
        Dim p = Picker(f)
        a.ClickItem(p.UniqueID, "Select")
        Assert.Equal("请选择明细数据!", a.StatusBarText)
        GridRows(p, 1).DataTable.SetValue("申请单号", 0, "15")
        a.ClickItem(p.UniqueID, "Grid", 0)
        a.ClickItem(p.UniqueID, "Select")
        Assert.StartsWith("请确保行字段", a.StatusBarText)
        Assert.Equal(1, CType(f.Items.Item("23").Specific, SAPbouiCOM.Matrix).RowCount)
    End Sub

    <Fact>
    Public Sub IssueForProductionCopyFromOpensRequestList()
        ' Issue for production (65213) needs add mode and the user-fields pane before "CopyFrom"
        ' opens SYS_PROM1, which then loads from the database.
        Dim f = Sys("65213", Mtx("13", "60", "61", "9"), 1)
        Assert.Equal("复制从申请", f.Items.Item("CopyFrom").Specific.Caption) : Assert.Equal(240, f.Items.Item("CopyFrom").Left)
        a.ClickItem(f.UniqueID, "CopyFrom")
        Assert.Equal("请在添加模式下操作!", a.StatusBarText)
        a.ClickMenu("1282")
        a.ClickMenu("6913")
        a.ClickItem(f.UniqueID, "CopyFrom")
        Assert.Equal("SYS_PROM1", Picker(f).TypeEx)
        Assert.StartsWith("System.NotImplementedException: OleDb is not implemented.", a.StatusBarText)
    End Sub

    <Fact>
    Public Sub IssueRequestListNeedsARowAndResetsTheIssueLines()
        ' The same reset as on the stock transfer: two issue lines become one once a request row
        ' is selected and Select is clicked.
        Dim f = Sys("65213", Mtx("13", "60", "61", "9"))
        Rows(f, "13", 2)
        a.ClickMenu("6913")
        a.ClickItem(f.UniqueID, "CopyFrom")
        Dim p = Picker(f)
        a.ClickItem(p.UniqueID, "Select")
        Assert.Equal("请选择明细数据!", a.StatusBarText)
        GridRows(p, 1).DataTable.SetValue("申请单号", 0, "21")
        a.ClickItem(p.UniqueID, "Grid", 0)
        a.ClickItem(p.UniqueID, "Select")
        Assert.StartsWith("请确保行字段", a.StatusBarText)
        Assert.Equal(1, CType(f.Items.Item("13").Specific, SAPbouiCOM.Matrix).RowCount)
    End Sub

    <Fact>
    Public Sub ReceiptRequestListNeedsARow()
        ' On the receipt from production the same button opens SYS_PROR1, which also refuses
        ' Select without a detail row.
        Dim f = Sys("65214", Mtx("13", "60", "61", "9"))
        a.ClickMenu("6913")
        a.ClickItem(f.UniqueID, "CopyFrom")
        Dim p = Picker(f)
        Assert.Equal("SYS_PROR1", p.TypeEx)
        a.ClickItem(p.UniqueID, "Select")
        Assert.Equal("请选择明细数据!", a.StatusBarText)
    End Sub

    <Fact>
    Public Sub ReceiptRequestListStillResetsTheLinesAfterTheUserFieldsPaneIsClosed()
        ' The pane is closed while the picker is open. The lines are still cut to one, and the
        ' later database failure comes from SYS_PROR1's own ItemEvent.
        Dim f = Sys("65214", Mtx("13", "60", "61", "9"))
        Rows(f, "13", 2)
        a.ClickMenu("6913")
        a.ClickItem(f.UniqueID, "CopyFrom")
        Dim p = Picker(f)
        a.CloseForm(f.UDFFormUID) '用户在选择窗体打开后关掉了自定义字段窗格
        GridRows(p, 1).DataTable.SetValue("申请单号", 0, "7")
        a.ClickItem(p.UniqueID, "Grid", 0)
        a.ClickItem(p.UniqueID, "Select")
        Assert.StartsWith("System.NotImplementedException: OleDb is not implemented.", a.StatusBarText)
        Assert.Contains("at MMS.SYS_PROR1.ItemEvent", a.StatusBarText)
        Assert.Equal(1, CType(f.Items.Item("13").Specific, SAPbouiCOM.Matrix).RowCount)
    End Sub

    <Fact>
    Public Sub PurchaseRequestOpensSuggestionPicker()
        ' Purchase request (1470000200). After menu "1282" switches to add mode, "Select" opens
        ' MRP_LPUAP, which loads from the database at once.
        Dim f = Sys("1470000200", Mtx("38", "1"), 1)
        Assert.Equal("需求建议", f.Items.Item("Select").Specific.Caption)
        a.ClickItem(f.UniqueID, "Select")
        Assert.Equal("请在添加模式下操作!", a.StatusBarText)
        a.ClickMenu("1282")
        a.ClickItem(f.UniqueID, "Select")
        Assert.Equal("MRP_LPUAP", Picker(f).TypeEx)
        Assert.StartsWith("System.NotImplementedException: OleDb is not implemented.", a.StatusBarText)
    End Sub

    <Fact>
    Public Sub PurchaseOrderLineFromRequestCannotBeDeleted()
        ' Purchase order in OK mode. Row 1 has request document "12" in U_PLDoc, and row 2 has
        ' none.
        Dim f = Sys("142", Its(16, "4", "8", "12") & Mtx("38", "1", "25", "U_PLDoc"), 1)
        Assert.Equal("采购申请", f.Items.Item("Select").Specific.Caption) : Assert.Equal(240, f.Items.Item("Select").Left)
        Rows(f, "38", 2)
        Cell(f, "38", "1", 1).String = "A" : Cell(f, "38", "U_PLDoc", 1).String = "12"
        ' After a right-click on row 1, menu "1293" returns False with the close-only message, so
        ' a line tied to a request is kept.
        a.RightClick(f.UniqueID, "38", 1, "1")
        Assert.False(a.ClickMenu("1293"))
        Assert.Equal("基于申请单的采购订单行数据只能关闭，不能删除!", a.StatusBarText)
        a.ClickMenu("1282")
        ' In add mode the request picker first needs a vendor, then opens MRP_LPURE with that
        ' vendor in its CardCode field.
        a.ClickItem(f.UniqueID, "Select")
        Assert.Equal("请输入供应商代码!", a.StatusBarText)
        a.TypeValue(f.UniqueID, "4", "V1")
        a.ClickItem(f.UniqueID, "Select")
        Assert.Equal("MRP_LPURE", Picker(f).TypeEx)
        Assert.Equal("V1", Picker(f).Items.Item("CardCode").Specific.String)
    End Sub

    <Fact>
    Public Sub BatchDefinitionAutoCreateKeepsOneBatchRowPerLine()
        ' Batch definition (41): matrix "35" holds the document lines and "3" the batch rows. The
        ' hook adds "AutoS" at left 195 and hides button "36".
        Dim f = Sys("41", Its(4, "234000002", "36", "1") & Mtx("35", "0", "5", "234000020") & Mtx("3", "2", "234000024", "11", "10"), 1)
        Assert.Equal("全部自动创建", f.Items.Item("AutoS").Specific.Caption)
        Assert.Equal(195, f.Items.Item("AutoS").Left)
        Assert.False(f.Items.Item("36").Visible)
        Rows(f, "35", 2) : Rows(f, "3", 3)
        Cell(f, "35", "5", 1).String = "A"
        a.ClickItem(f.UniqueID, "AutoS")
        Assert.Equal(1, CType(f.Items.Item("3").Specific, SAPbouiCOM.Matrix).VisualRowCount)
        Assert.StartsWith("System.NotImplementedException: OleDb is not implemented.", a.StatusBarText)
    End Sub

    <Fact>
    Public Sub BatchDefinitionAutoCreatePassesLinesWithoutBatchRows()
        ' With no batch rows at all, "AutoS" leaves the batch matrix empty, and the status bar
        ' shows no error (its text is the assertion message).
        Dim f = Sys("41", Its(4, "234000002", "36", "1") & Mtx("35", "0", "5", "234000020") & Mtx("3", "2", "234000024", "11", "10"), 1)
        Rows(f, "35", 2)
        Cell(f, "35", "5", 1).String = "A"
        a.ClickItem(f.UniqueID, "AutoS")
        Assert.Equal(0, CType(f.Items.Item("3").Specific, SAPbouiCOM.Matrix).VisualRowCount)
        Assert.False(a.StatusBarIsError, a.StatusBarText)
    End Sub

    <Fact>
    Public Sub BatchSelectionAutoButtonReplacesSelectButtonUnlessDifferences()
        ' Batch selection (42): "AutoS" takes button "16"'s left of 120, and "16" is moved to
        ' 2000, off the visible form.
        Dim f = Sys("42", Its(8, "7") & "<item uid=""16"" type=""4"" left=""120"" top=""200"" width=""60"" height=""19""/>" & Its(4, "1") & Mtx("3", "0"), 1)
        Assert.Equal("全部自动选择", f.Items.Item("AutoS").Specific.Caption)
        Assert.Equal(120, f.Items.Item("AutoS").Left) : Assert.Equal(2000, f.Items.Item("16").Left)
        Rows(f, "3", 2)
        Assert.True(a.ClickItem(f.UniqueID, "AutoS"))
        ' When static item "7" has the caption "批次差异", the hook adds no "AutoS", so looking it up
        ' throws ArgumentException.
        Dim d = Sys("42", "<item uid=""7"" type=""8""><specific caption=""批次差异""/></item>" & Its(4, "16") & Mtx("3", "0"), 1)
        Assert.Throws(Of ArgumentException)(Function() d.Items.Item("AutoS"))
    End Sub

    <Fact>
    Public Sub SalesQuotationProjectChosenForHeaderIsCopiedToLines()
        ' Sales quotation (149): header field "157" is tied to CFL_PRJ, which is defined through
        ' sMore with ObjectType 63.
        Dim f = Sys("149", "<item uid=""157"" type=""16""><specific ChooseFromListUID=""CFL_PRJ""/></item>" & Mtx("38", "1", "31"), 1,
                    "<ChooseFromListCollection><action type=""add""><ChooseFromList UniqueID=""CFL_PRJ"" ObjectType=""63""/></action></ChooseFromListCollection>")
        Rows(f, "38", 3)
        Cell(f, "38", "1", 1).String = "A" : Cell(f, "38", "1", 2).String = "B"
        Dim oChosen As New SAPbouiCOM.DataTable()
        oChosen.Columns.Add("PrjCode", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric)
        oChosen.Rows.Add(1) : oChosen.SetValue("PrjCode", 0, "PRJ-9")
        ' Choosing with row 0 asks, then writes "PRJ-9" to rows 1 and 2, which have item codes,
        ' and leaves row 3 empty.
        a.ChooseFromList(f.UniqueID, "157", oChosen, 0)
        Assert.Contains("是否将现有行的[项目]字段更新为新值？", a.MessageBoxes)
        Assert.Equal({"PRJ-9", "PRJ-9", ""}, {1, 2, 3}.Select(Function(r) Cell(f, "38", "31", r).String & ""))
        Assert.Equal("行项目更新完成。", a.StatusBarText)
    End Sub

    <Fact>
    Public Sub SalesQuotationHeaderProjectChosenWithoutARowIsCopiedToLines()
        ' Two lines, and only row 1 has an item code.
        Dim f = Sys("149", "<item uid=""157"" type=""16""><specific ChooseFromListUID=""CFL_PRJ""/></item>" & Mtx("38", "1", "31"), 1,
                    "<ChooseFromListCollection><action type=""add""><ChooseFromList UniqueID=""CFL_PRJ"" ObjectType=""63""/></action></ChooseFromListCollection>")
        Rows(f, "38", 2)
        Cell(f, "38", "1", 1).String = "A"
        Dim oChosen As New SAPbouiCOM.DataTable()
        oChosen.Columns.Add("PrjCode", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric)
        oChosen.Rows.Add(1) : oChosen.SetValue("PrjCode", 0, "PRJ-5")
        a.ChooseFromList(f.UniqueID, "157", oChosen) '表头字段：事件不带行号
        ' Without a row number the event still copies the project, and only row 1 gets it.
        Assert.Equal({"PRJ-5", ""}, {1, 2}.Select(Function(r) Cell(f, "38", "31", r).String & ""))
        Assert.Equal("行项目更新完成。", a.StatusBarText)
    End Sub

    <Fact>
    Public Sub GoodsReceiptOpensProductionReturnRequestList()
        ' The return-request button "PROR" sits at left 330; it needs add mode and opens
        ' SYS_TOIGN1.
        Dim f = Sys("721", Mtx("13", "1", "9", "15", "59"), 1)
        Assert.Equal("生产退料申请", f.Items.Item("PROR").Specific.Caption) : Assert.Equal(330, f.Items.Item("PROR").Left)
        a.ClickItem(f.UniqueID, "PROR")
        Assert.Equal("请在添加模式下操作!", a.StatusBarText)
        a.ClickMenu("1282")
        a.ClickItem(f.UniqueID, "PROR")
        Assert.Equal("SYS_TOIGN1", Picker(f).TypeEx)
    End Sub

    <Fact>
    Public Sub ReturnRequestListNeedsASelection()
        ' Add mode: Select without a row is refused. DataLoad with type "B" fails in the database,
        ' and the picker stays paired afterwards.
        Dim f = Sys("721", Mtx("13", "1", "9", "15", "59"))
        a.ClickItem(f.UniqueID, "PROR")
        Dim p = Picker(f)
        a.ClickItem(p.UniqueID, "Select")
        Assert.Equal("请选择数据!", a.StatusBarText)
        a.TypeValue(p.UniqueID, "InType", "B")
        a.ClickItem(p.UniqueID, "DataLoad")
        Assert.StartsWith("System.NotImplementedException: OleDb is not implemented.", a.StatusBarText)
        Assert.Same(p, Picker(f))
    End Sub

    <Fact>
    Public Sub StockTransferOpensPendingTransferReceipt()
        ' Stock transfer in OK mode: "Select" and "Select2" are hidden and only "Select3" is
        ' shown. In add mode it opens MRP_LTRAN3, whose user data source "Type" is preset to "B".
        Dim f = Sys("940", Mtx("23", "1"), 1)
        Assert.False(f.Items.Item("Select").Visible) : Assert.False(f.Items.Item("Select2").Visible)
        Assert.Equal("待转储入库", f.Items.Item("Select3").Specific.Caption)
        a.ClickItem(f.UniqueID, "Select3")
        Assert.Equal("请在添加模式下操作!", a.StatusBarText)
        a.ClickMenu("1282")
        a.ClickItem(f.UniqueID, "Select3")
        Dim p = Picker(f)
        Assert.Equal("MRP_LTRAN3", p.TypeEx)
        Assert.Equal("B", p.DataSources.UserDataSources.Item("Type").Value)
    End Sub
End Class
