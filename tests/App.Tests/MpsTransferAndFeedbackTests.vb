'生产管理：工单转产、生产反馈及其选择与录入窗体经启动代码的路由与桩客户端操作
Public Class MpsTransferAndFeedbackTests
    '转产明细：两行转出施工单（A 类转入已有工单）与一行空行
    Private Function OpenPRCVWithRows(ByVal oApp As SAPbouiCOM.Application) As SAPbouiCOM.Form
        ' Opens a new transfer screen, then fills its detail data source directly instead of
        ' typing into the grid.
        Dim oForm As SAPbouiCOM.Form = OpenScreen("MPS_PRCV")
        Dim oDS As SAPbouiCOM.DBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_MMSPRCV1")
        ' Clearing first removes any record the screen already made, so the loop leaves exactly
        ' three records at indexes 0, 1 and 2.
        oDS.Clear()
        For i As Integer = 0 To 2
            oDS.InsertRecord(i)
            ' Rows 0 and 1 get source orders 101 and 102, U_HCVQty 10, and U_NCVQty 5 and 15 (5 +
            ' i * 10). Row 1's 15 is above its 10, which triggers the over-quantity message later.
            ' Row 2 stays blank so that save has a row to drop.
            If i < 2 Then oDS.SetValue("U_FrSGDoc", i, CStr(101 + i)) : oDS.SetValue("U_HCVQty", i, "10") : oDS.SetValue("U_NCVQty", i, CStr(5 + i * 10)) : oDS.SetValue("U_CVType", i, "A")
        Next
        ' Row 0 gets a shift and an operation but no base time. Row 1 also gets base time 2.5. The
        ' time-entry tests rely on this to see the parameter fields hidden on the first row and
        ' shown on the second.
        oDS.SetValue("U_ToShift", 0, "ZH01") : oDS.SetValue("U_ToOPCode", 0, "OP10")
        oDS.SetValue("U_ToShift", 1, "ZL01") : oDS.SetValue("U_ToOPCode", 1, "OP20") : oDS.SetValue("U_ToBaseTime", 1, "2.5")
        ' Reloads the matrix so the grid shows the rows just written to the data source.
        oForm.Items.Item("Mat1").Specific.LoadFromDataSource()
        Return oForm
    End Function

    <Fact>
    Public Sub PRCV_SaveDropsEmptyRowsAndChecksEachRow()
        Dim oForm As SAPbouiCOM.Form = OpenScreen("MPS_PRCV"), oApp = App()
        ' Checks that the startup routing attached an MPS_PRCV handler to this form.
        Assert.IsType(Of MPS_PRCV)(ClassOf(oForm.UniqueID))
        ' Menu 1282 is the standard Add command. The new document is stamped with the logged-in
        ' user.
        oApp.ClickMenu("1282")
        Assert.Equal("manager", oForm.Items.Item("DocUser").Specific.String)
        ' A False return means the click was cancelled. The one blank row left after empty rows
        ' are dropped fails the source-order check and is reported as row 1.
        Assert.False(oApp.ClickItem(oForm.UniqueID, "1"))
        Assert.Equal("第 1行， 对应转出施工单单号缺失请检查！", oApp.StatusBarText) '删空行后留下的一行空行
        oForm = OpenPRCVWithRows(oApp)
        Dim oMat As SAPbouiCOM.Matrix = oForm.Items.Item("Mat1").Specific
        ' The failed save has already dropped the blank third row, so two rows remain.
        Assert.False(oApp.ClickItem(oForm.UniqueID, "1"))
        Assert.Equal(2, oMat.RowCount)
        ' Rows are checked in order: row 0's missing target order is reported before row 1's
        ' excess quantity.
        Assert.Equal("请选择施工单 101 转入施工单单号！", oApp.StatusBarText)
        ' Fills matrix row 1 (1-based) in column ToSGDoc with 88. Order 101 now passes, so the
        ' next failure comes from order 102 asking 15 against 10.
        oApp.TypeValue(oForm.UniqueID, "Mat1", "88", 1, "ToSGDoc")
        Assert.False(oApp.ClickItem(oForm.UniqueID, "1"))
        Assert.Equal("施工单 102 对应转产数量超出可转量!", oApp.StatusBarText)
        '未选转产类型的行：检查出错，不保存
        oForm.DataSources.DBDataSources.Item("@SJ_MMSPRCV1").SetValue("U_CVType", 0, "")
        ' Reload so the grid reflects the cleared transfer type.
        oMat.LoadFromDataSource()
        Assert.False(oApp.ClickItem(oForm.UniqueID, "1"))
        Assert.StartsWith("System.NullReferenceException", oApp.StatusBarText)
        ' ToChange is refused on a document that is not in the confirmed state.
        Assert.False(oApp.ClickItem(oForm.UniqueID, "ToChange"))
        Assert.Equal("请在确认状态下操作!", oApp.StatusBarText)
    End Sub

    <Fact>
    Public Sub PRCV1_PickerIsModalAndNeedsASelectedRow()
        Dim oForm As SAPbouiCOM.Form = OpenScreen("MPS_PRCV"), oApp = App()
        ' DataLoad on the main form opens the MPS_PRCV1 picker and makes it the active form.
        oApp.ClickItem(oForm.UniqueID, "DataLoad")
        Dim oPick As SAPbouiCOM.Form = oApp.Forms.ActiveForm
        Assert.IsType(Of MPS_PRCV1)(ClassOf(oPick.UniqueID))
        '选择窗体打开时，点主窗体只把选择窗体提到前面
        Assert.False(oApp.ClickItem(oForm.UniqueID, "DataLoad"))
        Assert.Equal(oPick.UniqueID, oApp.Forms.ActiveForm.UniqueID)
        ' Select with nothing chosen only reports the problem; the picker stays open.
        oApp.ClickItem(oPick.UniqueID, "Select")
        Assert.Equal("请选择数据!", oApp.StatusBarText)
        '查询需要公司数据库：错误显示在状态栏
        oApp.TypeValue(oPick.UniqueID, "SGDoc", "101")
        oApp.ClickItem(oPick.UniqueID, "DataLoad")
        ' The query fails on the database connection, and the full exception text goes to the
        ' status bar.
        Assert.StartsWith("System.NotImplementedException: OleDb is not implemented.", oApp.StatusBarText)
        oApp.CloseForm(oPick.UniqueID)
        ' Closing the picker removes the parent's Form_ModuleHas entry, which frees the main form
        ' to open another child.
        Assert.False(Form_ModuleHas.ContainsKey(oForm.UniqueID))
    End Sub

    <Fact>
    Public Sub PRCV2_StandardTimeEntryWalksTheRows()
        Dim oApp = App(), oForm As SAPbouiCOM.Form = OpenPRCVWithRows(oApp)
        oApp.ClickItem(oForm.UniqueID, "CEntry")
        ' The child form is found through the parent's Form_ModuleHas entry.
        Dim oTime As SAPbouiCOM.Form = oApp.Forms.Item(Form_ModuleHas(oForm.UniqueID))
        Assert.IsType(Of MPS_PRCV2)(ClassOf(oTime.UniqueID))
        Dim oUDS As SAPbouiCOM.UserDataSources = oTime.DataSources.UserDataSources
        '第一行缺工艺参数：参数栏位全部隐藏
        Assert.Equal("N", oUDS.Item("IsOpen").Value)
        Assert.False(oTime.Items.Item("McCode").Visible)
        ' Down moves to row 2, which has shift ZL01 and base time 2.5. That gives IsOpen Y and
        ' shows the parameter fields.
        oApp.ClickItem(oTime.UniqueID, "Down")
        Assert.Equal({"2", "ZL01", "2.5", "Y"}, {oUDS.Item("RowNum").Value, oUDS.Item("TeamCode").Value, oUDS.Item("NormTime").Value, oUDS.Item("IsOpen").Value})
        Assert.True(oTime.Items.Item("McCode").Visible)
        ' For this shift, ComPut needs both a machine code and a theoretical run time.
        Assert.False(oApp.ClickItem(oTime.UniqueID, "ComPut"))
        Assert.Equal("字段 - 机台代码 理论运行时间不能为空!", oApp.StatusBarText)
        '填机台与理论运行时间，其余数值栏位留空即为 0：写回转产行后计算标准工时（需要公司数据库）
        oUDS.Item("McCode").Value = "M01" : oUDS.Item("PITTime").Value = "30"
        oApp.ClickItem(oTime.UniqueID, "ComPut")
        ' The machine code is written back into data-source row index 1 before the standard-time
        ' calculation. So it stays there even though the calculation then fails on the database.
        Assert.Equal("M01", oForm.DataSources.DBDataSources.Item("@SJ_MMSPRCV1").GetValue("U_ToWCRes", 1))
        Assert.Equal("OleDb is not implemented.", oApp.StatusBarText)
        '向上键回到第一行
        oApp.PressKey(oTime.UniqueID, "WL_XL", 38)
        Assert.Equal({"1", "ZH01", "N"}, {oUDS.Item("RowNum").Value, oUDS.Item("TeamCode").Value, oUDS.Item("IsOpen").Value})
        Assert.Equal("当前工序行，缺少必要信息! -请检查工艺参数是否为空。", oApp.StatusBarText)
        oApp.CloseForm(oTime.UniqueID)
        Assert.False(Form_ModuleHas.ContainsKey(oForm.UniqueID))
    End Sub

    <Fact>
    Public Sub PRCV2_ZB01NeedsRunTimeAboveZero()
        Dim oApp = App(), oForm As SAPbouiCOM.Form = OpenPRCVWithRows(oApp)
        ' Switching row 1 to shift ZB01 adds the tool count to the required fields.
        oForm.DataSources.DBDataSources.Item("@SJ_MMSPRCV1").SetValue("U_ToShift", 1, "ZB01")
        oForm.Items.Item("Mat1").Specific.LoadFromDataSource()
        oApp.ClickItem(oForm.UniqueID, "CEntry")
        Dim oTime As SAPbouiCOM.Form = oApp.Forms.Item(Form_ModuleHas(oForm.UniqueID))
        oApp.ClickItem(oTime.UniqueID, "Down")
        Dim oUDS As SAPbouiCOM.UserDataSources = oTime.DataSources.UserDataSources
        Assert.Equal({"ZB01", "Y"}, {oUDS.Item("TeamCode").Value, oUDS.Item("IsOpen").Value})
        Assert.True(oTime.Items.Item("PITTime").Visible)
        '填机台与刀具数，理论运行时间留空即为 0：仍要求填写
        oUDS.Item("McCode").Value = "M01" : oUDS.Item("ToolNum").Value = "4"
        Assert.False(oApp.ClickItem(oTime.UniqueID, "ComPut"))
        Assert.Equal("字段 - 机台代码、理论运行时间、刀具数 不能为空!", oApp.StatusBarText)
        oApp.CloseForm(oTime.UniqueID)
    End Sub

    <Fact>
    Public Sub PRCV2_CloseWhileMachinePickerIsOpenKeepsTheScreen()
        Dim oApp = App(), oForm As SAPbouiCOM.Form = OpenPRCVWithRows(oApp)
        oApp.ClickItem(oForm.UniqueID, "CEntry")
        Dim oTime As SAPbouiCOM.Form = oApp.Forms.Item(Form_ModuleHas(oForm.UniqueID))
        oApp.ClickItem(oTime.UniqueID, "Down")
        '机台代码有焦点时按空格打开机群选择清单（清单的查询需要公司数据库）
        oTime.DataSources.UserDataSources.Item("IsFocus").Value = "Y"
        oApp.PressKey(oTime.UniqueID, "McCode", 32)
        ' The list is linked as a child of the entry form, giving a chain transfer form, then
        ' entry form, then list.
        Dim oPick As SAPbouiCOM.Form = oApp.Forms.Item(Form_ModuleHas(oTime.UniqueID))
        '清单打开时关闭录入窗体：不关闭，清单提到前面
        Assert.False(oApp.CloseForm(oTime.UniqueID))
        Assert.Equal(oPick.UniqueID, oApp.Forms.ActiveForm.UniqueID)
        oApp.CloseForm(oPick.UniqueID)
        '录入窗体仍挂在转产单上：点转产单只把它提到前面
        Assert.False(oApp.ClickItem(oForm.UniqueID, "CEntry"))
        Assert.Equal(oTime.UniqueID, oApp.Forms.ActiveForm.UniqueID)
        oApp.CloseForm(oTime.UniqueID)
        Assert.False(Form_ModuleHas.ContainsKey(oForm.UniqueID))
    End Sub

    <Fact>
    Public Sub PRFB_ReportNeedsLoadedCardShiftAndOperator()
        Dim oForm As SAPbouiCOM.Form = OpenScreen("MPS_PRFB_SELDAREX"), oApp = App()
        Assert.IsType(Of MPS_PRFB_SELDAREX)(ClassOf(oForm.UniqueID))
        ' Without a typed order number and loaded order data, the report is rejected before any
        ' other check.
        Assert.False(oApp.ClickItem(oForm.UniqueID, "1"))
        Assert.Equal("请录入需要报工的施工单号，并加载数据！", oApp.StatusBarText)
        '已加载的施工单与录入的单号不一致
        oApp.TypeValue(oForm.UniqueID, "Barcode", "100")
        Dim oDS As SAPbouiCOM.DBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_MMSPRFB")
        ' The loaded order 101 differs from the typed 100, so the user must reload first.
        oDS.SetValue("U_SGDoc", 0, "101")
        Assert.False(oApp.ClickItem(oForm.UniqueID, "1"))
        Assert.Equal("录入的单号和界面施工单号不一致，请点击【加载数据】重新加载工单信息数据！", oApp.StatusBarText)
        oDS.SetValue("U_SGDoc", 0, "100")
        oApp.TypeValue(oForm.UniqueID, "NFeeQty", "6")
        ' Shift value N fails the check, while D passes it.
        oApp.SelectCombo(oForm.UniqueID, "Flights", "N")
        Assert.False(oApp.ClickItem(oForm.UniqueID, "1"))
        Assert.Equal("请在【班次】字段选择当前报工属于白班还是晚班！", oApp.StatusBarText)
        oApp.SelectCombo(oForm.UniqueID, "Flights", "D")
        Assert.False(oApp.ClickItem(oForm.UniqueID, "1"))
        Assert.Equal("请录入工单操作人！", oApp.StatusBarText)
        '选择操作人：带出姓名；之后的核对与添加需要公司数据库
        Dim oChosen As New SAPbouiCOM.DataTable()
        For Each s As String In {"empID", "lastName", "firstName"}
            oChosen.Columns.Add(s, SAPbouiCOM.BoFieldsType.ft_AlphaNumeric)
        Next
        oChosen.Rows.Add(1)
        oChosen.SetValue("empID", 0, "7") : oChosen.SetValue("lastName", 0, "张") : oChosen.SetValue("firstName", 0, "三")
        oApp.ChooseFromList(oForm.UniqueID, "EplOne", oChosen)
        ' The name is lastName followed by firstName with no separator: 张 + 三 gives 张三.
        Assert.Equal("张三", oForm.Items.Item("EplOneN").Specific.String)
        Assert.False(oApp.ClickItem(oForm.UniqueID, "1"))
        Assert.Equal("OleDb is not implemented.", oApp.StatusBarText) '核对的查询失败：报告不添加
    End Sub

    <Fact>
    Public Sub PRFB1_PickerChecksOrderRoutingAndStep()
        Dim oForm As SAPbouiCOM.Form = OpenScreen("MPS_PRFB_SELDAREX"), oApp = App()
        '“选择工单”先查公司数据库才打开选择窗体：这里按主窗体的做法打开并登记
        Dim oPick As SAPbouiCOM.Form = PublicClass.PublicFun.FormCreate(oApp, GetType(MPS_PRFB1_SELDAREX).Assembly.GetManifestResourceStream("MMS.生产反馈_选择_SELDAREX.xml"), FormCount)
        Form_ModuleHas.Add(oForm.UniqueID, oPick.UniqueID) : Module_FormModuleHas.Add(oPick.UniqueID, oForm.UniqueID)
        Assert.IsType(Of MPS_PRFB1_SELDAREX)(ClassOf(oPick.UniqueID))
        ' Select checks the order, then the routing code, then the step code. Each message names
        ' the first missing field.
        oApp.ClickItem(oPick.UniqueID, "Select")
        Assert.Equal("缺少字段信息！字段 生产订单!", oApp.StatusBarText)
        oApp.TypeValue(oPick.UniqueID, "WODoc", "WO1")
        oApp.ClickItem(oPick.UniqueID, "Select")
        Assert.Equal("缺少字段信息！字段 工艺代码", oApp.StatusBarText)
        oPick.DataSources.UserDataSources.Item("RTCode").Value = "RT1"
        oApp.ClickItem(oPick.UniqueID, "Select")
        Assert.Equal("缺少字段信息！字段 工序代码", oApp.StatusBarText)
        ' Clear empties the entered fields, including WODoc.
        oApp.ClickItem(oPick.UniqueID, "Clear")
        Assert.Equal("", oPick.Items.Item("WODoc").Specific.String)
        oApp.CloseForm(oPick.UniqueID)
        Assert.False(Form_ModuleHas.ContainsKey(oForm.UniqueID))
    End Sub

    <Fact>
    Public Sub SMPI_SampleTimeSumsIntoTheReport()
        Dim oForm As SAPbouiCOM.Form = OpenScreen("MPS_PRFB_SELDAREX"), oApp = App()
        Dim oDS As SAPbouiCOM.DBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_MMSPRFB")
        ' The report starts with 1 hour, 0 minutes and 9 seconds.
        oDS.SetValue("U_Hour", 0, "1") : oDS.SetValue("U_Minute", 0, "0") : oDS.SetValue("U_Second", 0, "9")
        ' SampEntry is hidden until it is made visible here.
        oForm.Items.Item("SampEntry").Visible = True   '加载样品物料的施工单后显示
        oApp.ClickItem(oForm.UniqueID, "SampEntry")
        Dim oTime As SAPbouiCOM.Form = oApp.Forms.Item(Form_ModuleHas(oForm.UniqueID))
        Assert.IsType(Of MPS_SMPI)(ClassOf(oTime.UniqueID))
        ' The sample form opens showing the report's current seconds, 9.
        Assert.Equal("9", oTime.Items.Item("Second").Specific.String)
        oApp.ClickItem(oTime.UniqueID, "Clear")
        Assert.Equal("0", oTime.Items.Item("Second").Specific.String)
        ' A blank minute counts as 0: 1 × 3600 + 0 × 60 + 3 = 3603 seconds.
        oApp.TypeValue(oTime.UniqueID, "Hour", "1") : oApp.TypeValue(oTime.UniqueID, "Minute", "") : oApp.TypeValue(oTime.UniqueID, "Second", "3")
        ' Select writes the total and the split fields back to the report, then closes the sample
        ' form and unlinks it.
        oApp.ClickItem(oTime.UniqueID, "Select")
        Assert.Equal({"3603", "0"}, {oDS.GetValue("U_NSumTime", 0), oDS.GetValue("U_Minute", 0)}) '分钟留空即为 0
        Assert.False(Form_ModuleHas.ContainsKey(oForm.UniqueID))
    End Sub
End Class
