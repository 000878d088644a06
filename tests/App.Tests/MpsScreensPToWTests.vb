'生产管理：MPS_PLJS 至 MPS_WQCF_ST 各窗体经启动代码的路由与桩客户端操作
Public Class MpsScreensPToWTests
    ''' <summary>
    ''' Clicking DataLoad with no criteria only sets a status message. The two Close clicks then
    ''' differ only in the message box answer: 2 leaves the grid untouched, and 1 goes on to close
    ''' the ticked work order and reports the failure.
    ''' </summary>
    <Fact>
    Public Sub PLJS_LoadNeedsACondition()
        ' oApp is inferred from App() and kept, so the MessageBoxAnswer set on it below governs
        ' the message boxes raised by the later clicks.
        Dim oForm As SAPbouiCOM.Form = OpenScreen("MPS_PLJS"), oApp = App()
        Assert.IsType(Of MPS_PLJS)(ClassOf(oForm.UniqueID))
        oApp.ClickItem(oForm.UniqueID, "DataLoad")
        Assert.Equal("请至少录入一个查询条件！", oApp.StatusBarText)
        '关闭前询问，选“否”则不动网格
        oApp.MessageBoxAnswer = 2
        oApp.ClickItem(oForm.UniqueID, "Close")
        Assert.Contains("确认要关闭选择施工单?", oApp.MessageBoxes)
        ' The grid table has no columns or rows yet, so a count of zero shows that answering 2
        ' added nothing.
        Assert.Equal(0, oForm.Items.Item("Grid").Specific.DataTable.Rows.Count)
        '选“是”关闭勾选的施工单：更新失败时报告
        Dim oDT As SAPbouiCOM.DataTable = oForm.Items.Item("Grid").Specific.DataTable
        ' The columns are created under these captions so that exactly one row, work order 101, is
        ' ticked when Close is clicked again.
        oDT.Columns.Add("选择", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric) : oDT.Columns.Add("施工单", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric)
        oDT.Rows.Add(1) : oDT.SetValue("选择", 0, "Y") : oDT.SetValue("施工单", 0, "101")
        oApp.MessageBoxAnswer = 1
        oApp.ClickItem(oForm.UniqueID, "Close")
        ' Only a substring is checked, so the failure wording may change as long as it still names
        ' the company database.
        Assert.Contains("company database", oApp.StatusBarText)
    End Sub

    ''' <summary>
    ''' Saving with only the code filled is refused. After the name is typed, the header table holds
    ''' it and the refusal message no longer shows.
    ''' </summary>
    <Fact>
    Public Sub PROM_WorkshopNameRequired()
        Dim oForm As SAPbouiCOM.Form = OpenScreen("MPS_PROM")
        oForm.Items.Item("WorkCode").Specific.Value = "W01"
        Assert.False(App().ClickItem(oForm.UniqueID, "1"))
        Assert.Equal("车间名称不能为空!", StatusBarText())
        App().TypeValue(oForm.UniqueID, "WorkName", "一车间")
        App().ClickItem(oForm.UniqueID, "1")
        ' The name is read back from field Name at offset 0 of the header table, which proves the
        ' typed value reached the data source and not only the edit box.
        Assert.Equal("一车间", oForm.DataSources.DBDataSources.Item("@SJ_MMSPROM").GetValue("Name", 0))
        Assert.NotEqual("车间名称不能为空!", StatusBarText())
    End Sub

    ''' <summary>
    ''' The first save returns False for the missing name. With the shift name typed it returns
    ''' True, and the form stays in add mode afterwards.
    ''' </summary>
    <Fact>
    Public Sub TEAM_TeamNameRequired()
        Dim oForm As SAPbouiCOM.Form = OpenScreen("MPS_TEAM")
        Assert.False(App().ClickItem(oForm.UniqueID, "1"))
        Assert.Equal("班组名称不能为空!", StatusBarText())
        App().TypeValue(oForm.UniqueID, "Shift", "甲班")
        Assert.True(App().ClickItem(oForm.UniqueID, "1"))
        Assert.Equal(SAPbouiCOM.BoFormMode.fm_ADD_MODE, oForm.Mode)
    End Sub

    ''' <summary>
    ''' The first save is refused for the empty team code before any choice is made.
    ''' </summary>
    <Fact>
    Public Sub SVTM_NewDocumentAndTeamChoice()
        Dim oForm As SAPbouiCOM.Form = OpenScreen("MPS_SVTM"), oApp = App()
        Assert.False(oApp.ClickItem(oForm.UniqueID, "1"))
        Assert.Equal("生产班组代码不能为空!", oApp.StatusBarText)
        '选择班组：代码与名称取自所选行
        Dim oChosen As New SAPbouiCOM.DataTable()
        oChosen.Columns.Add("Code", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric)
        oChosen.Columns.Add("Name", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric)
        oChosen.Rows.Add(1)
        ' The code carries a trailing space, and the T01 expected below shows it is trimmed when
        ' copied into TeamCode.
        oChosen.SetValue("Code", 0, "T01 ") : oChosen.SetValue("Name", 0, "甲班")
        oApp.ChooseFromList(oForm.UniqueID, "TeamCode", oChosen)
        Assert.Equal("T01", oForm.Items.Item("TeamCode").Specific.String)
        Assert.Equal("甲班", oForm.Items.Item("TeamName").Specific.String)
        '新单据：截止日为本月末，双击开始日期填今天；删行后仍留一行
        oApp.ClickMenu("1282")
        ' Day 0 of the next month is the last day of this month. In February of a non-leap year,
        ' DateSerial(y, 3, 0) gives 28 February. In December, month 13 rolls into January of the
        ' next year, so day 0 gives 31 December.
        Assert.Equal(DateSerial(Now.Year, Now.Month + 1, 0).ToString("yyyyMMdd"), oForm.Items.Item("DueDate").Specific.String)
        ' Matrix row 1 corresponds to offset 0 of the line table, because matrix rows count from 1
        ' and data source offsets count from 0.
        oApp.DoubleClickItem(oForm.UniqueID, "Mat1", 1, "FromDate")
        Assert.Equal(Today.ToString("yyyyMMdd"), oForm.DataSources.DBDataSources.Item("@SJ_MMSTIMI1").GetValue("U_FromDate", 0))
        ' Clicking the # cell selects row 1 before the next menu click acts on it. Even so, the
        ' row count afterwards is still 1.
        oApp.ClickItem(oForm.UniqueID, "Mat1", 1, "#")
        oApp.ClickMenu("1293")
        Assert.Equal(1, oForm.Items.Item("Mat1").Specific.RowCount)
    End Sub

    <Fact>
    Public Sub UPTM_UpdateChecksTickedRows()
        Dim oForm As SAPbouiCOM.Form = OpenScreen("MPS_UPTM"), oApp = App()
        Dim oDT As SAPbouiCOM.DataTable = oForm.DataSources.DataTables.Item("DataTable")
        oDT.Rows.Add(2)
        For i As Integer = 0 To 1
            ' Rows get # values 1 and 2, a standard time of 0, and no tick.
            oDT.SetValue("#", i, i + 1) : oDT.SetValue("新标准工时", i, "0") : oDT.SetValue("选择", i, "N")
        Next
        oApp.ClickItem(oForm.UniqueID, "UpDate")
        Assert.Equal("请勾选需要更新的行！", oApp.StatusBarText)
        oDT.SetValue("选择", 1, "Y")
        oApp.ClickItem(oForm.UniqueID, "UpDate")
        ' The ticked row is at table index 1, whose # is 2, and it is reported as row 2.
        Assert.Equal("第 2 行单件工时为0，请检查!", oApp.StatusBarText)
        '写回工艺需要公司数据库：提示更新失败
        oDT.SetValue("新标准工时", 1, "1.5") : oDT.SetValue("新准备工时", 1, "0") : oDT.SetValue("新操作时间", 1, "0") : oDT.SetValue("新上下料时间", 1, "0")
        oApp.ClickItem(oForm.UniqueID, "UpDate")
        ' Comparing against a one-element array means the collected message boxes hold exactly
        ' this one text.
        Assert.Equal({"更新失败！"}, oApp.MessageBoxes.ToArray())
    End Sub

    <Fact>
    Public Sub WCGP_MaintenanceRowsGrowAndEmptyOnesDrop()
        Dim oForm As SAPbouiCOM.Form = OpenScreen("MPS_WCGP"), oApp = App()
        oApp.ClickMenu("1282")
        Assert.Equal(1, oForm.PaneLevel)
        oApp.ClickItem(oForm.UniqueID, "hl3")
        Dim oMat2 As SAPbouiCOM.Matrix = oForm.Items.Item("Mat2").Specific
        ' Typing into the content cell of the only row adds a fresh row, which takes the count
        ' from 1 to 2.
        oApp.TypeValue(oForm.UniqueID, "Mat2", "换油", 1, "BYContent")
        Assert.Equal(2, oMat2.RowCount)
        oForm.Items.Item("Code").Specific.Value = "WC01"
        Assert.False(oApp.ClickItem(oForm.UniqueID, "1"))
        ' The refused save first drops the trailing empty row, so the count is back to 1 while the
        ' add fails for the company database.
        Assert.Equal(1, oMat2.RowCount)
        Assert.Equal("The company database is not available here: adding SJ_WCGP needs it.", oApp.StatusBarText)
    End Sub

    <Fact>
    Public Sub TFAI_LoadNeedsWorkOrderAndRowsUseInspectionLines()
        Dim oForm As SAPbouiCOM.Form = OpenScreen("MPS_TFAI"), oApp = App()
        Assert.False(oApp.ClickItem(oForm.UniqueID, "DownLoad"))
        Assert.Equal("请选择需要首检的施工单号！", oApp.StatusBarText)
        oApp.ClickMenu("1282")
        Assert.Equal(Today.ToString("yyyyMMdd"), oForm.Items.Item("DocDate").Specific.String)
        Dim oMat As SAPbouiCOM.Matrix = oForm.Items.Item("Mat1").Specific
        ' On a row with no content this menu click adds nothing. After IQ01 is typed, the same
        ' click adds a second row.
        oApp.ClickMenu("1292")
        Assert.Equal(1, oMat.RowCount)
        oApp.TypeValue(oForm.UniqueID, "Mat1", "IQ01", 1, "InspeCode")
        oApp.ClickMenu("1292")
        Assert.Equal(2, oMat.RowCount)
        ' The code typed in matrix row 1 is stored at offset 0 of the line table.
        Assert.Equal("IQ01", oForm.DataSources.DBDataSources.Item("@SJ_MMSTFAI1").GetValue("U_InspeCode", 0))
    End Sub

    <Fact>
    Public Sub REPY_RequiredHeaderAndCopyFromPicker()
        Dim oForm As SAPbouiCOM.Form = OpenScreen("MPS_REPY"), oApp = App()
        '明细行号：生成采购收货时作为基本行
        oForm.DataSources.DBDataSources.Item("@SJ_MMSOUPY1").SetValue("LineId", 0, "3")
        Dim oMat As SAPbouiCOM.Matrix = oForm.Items.Item("Mat").Specific
        oMat.LoadFromDataSource()
        Assert.Equal("3", oMat.Columns.Item("LineId").Cells.Item(1).Specific.String)
        '改结算方式：行金额按合格数量（8 × 2），不按委外数量
        For Each v As String In {"NOutQty:10", "GoodQty:8", "PriceBefDi:2"}
            ' Each pair is split on the colon into a field and a value: U_NOutQty = 10, U_GoodQty
            ' = 8, U_PriceBefDi = 2.
            oForm.DataSources.DBDataSources.Item("@SJ_MMSOUPY1").SetValue("U_" & v.Split(":")(0), 0, v.Split(":")(1))
        Next
        oMat.LoadFromDataSource()
        oMat.Columns.Item("SetWay").ValidValues.Add("A", "按件") '结算方式清单来自公司数据库
        oApp.SelectCombo(oForm.UniqueID, "Mat", "A", 1, "SetWay")
        ' 16 = GoodQty 8 × price 2. Using NOutQty would have given 10 × 2 = 20.
        Assert.Equal(16.0, CDbl(oMat.Columns.Item("LineTotal").Cells.Item(1).Specific.String))
        Assert.False(oApp.ClickItem(oForm.UniqueID, "1"))
        Assert.Equal("请选择供应商代码!", oApp.StatusBarText)
        oApp.ClickItem(oForm.UniqueID, "CopyFrom")
        ' CopyFrom checks the card code on its own, with a different message from the save check.
        Assert.Equal("请选择客户编码！", oApp.StatusBarText)
        oApp.TypeValue(oForm.UniqueID, "CardCode", "V001")
        Assert.False(oApp.ClickItem(oForm.UniqueID, "1"))
        ' Once V001 is typed, the save is refused for the tax code instead, so the supplier check
        ' runs before the tax check.
        Assert.Equal("税码不能为空!", oApp.StatusBarText)
        '复制从：打开委外收货单选择，带入供应商
        oApp.ClickItem(oForm.UniqueID, "CopyFrom")
        ' The picker is taken as the active form right after the CopyFrom click.
        Dim oPick As SAPbouiCOM.Form = oApp.Forms.ActiveForm
        Assert.IsType(Of MPS_REPY1)(ClassOf(oPick.UniqueID))
        Assert.Equal("V001", oPick.Items.Item("CardCode").Specific.String)
        oApp.ClickItem(oPick.UniqueID, "Select")
        Assert.Equal("请选择数据!", oApp.StatusBarText)
        oApp.CloseForm(oPick.UniqueID)
        ' Form_ModuleHas maps a parent form's UniqueID to its picker, as the WQCF test reads it.
        ' Closing the picker removes that entry.
        Assert.False(Form_ModuleHas.ContainsKey(oForm.UniqueID))
    End Sub

    <Fact>
    Public Sub REFB_ReversalChecksItsQuantities()
        Dim oForm As SAPbouiCOM.Form = OpenScreen("MPS_REFB"), oApp = App()
        Assert.False(oApp.ClickItem(oForm.UniqueID, "1"))
        Assert.Equal("请录入需要冲销的报工单号，并加载数据！", oApp.StatusBarText)
        '已加载的报工数据：变更后与之前一致时拒绝
        Dim oDBDS As SAPbouiCOM.DBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_MMSREFB")
        oDBDS.SetValue("U_RWDoc", 0, "88")
        For Each s As String In {"NFeeQty", "CheckQty", "QuaQty", "FaiQty", "ScrQty"}
            ' Each quantity and its C-prefixed counterpart both get 5, so nothing differs and the
            ' save is refused as unchanged.
            oDBDS.SetValue("U_" & s, 0, "5") : oDBDS.SetValue("U_C" & s, 0, "5")
        Next
        Assert.False(oApp.ClickItem(oForm.UniqueID, "1"))
        Assert.Equal("变更后内容与之前内容一致，请检查数据！", oApp.StatusBarText)
        '合格数量超过检验数量：清零并拒绝
        oApp.TypeValue(oForm.UniqueID, "CQuaQty", "7")
        Assert.Equal("合格数量必须≥0 且 ≤检验数量!", oApp.StatusBarText)
        Assert.Equal("0", oDBDS.GetValue("U_CQuaQty", 0))
        '不合格数量等于检验数量：合格为 0，已算的工时与费用清零
        oDBDS.SetValue("U_CNSumTime", 0, "3") : oDBDS.SetValue("U_CAccCost", 0, "9")
        ' With CheckQty at 5 and CFaiQty at 5 no good units remain, and the preset values 3 and 9
        ' are zeroed along with it.
        oApp.TypeValue(oForm.UniqueID, "CFaiQty", "5")
        Assert.Equal("0", oDBDS.GetValue("U_CQuaQty", 0))
        Assert.Equal("0", oDBDS.GetValue("U_CNSumTime", 0))
        Assert.Equal("0", oDBDS.GetValue("U_CAccCost", 0))
    End Sub

    <Fact>
    Public Sub QCLS_SaveNeedsLoadedReport()
        Dim oForm As SAPbouiCOM.Form = OpenScreen("MPS_QCLS"), oApp = App()
        Assert.False(oApp.ClickItem(oForm.UniqueID, "1"))
        ' With nothing loaded, the first missing field named is the report number.
        Assert.Equal("字段信息缺失！字段： [报工单编号]", oApp.StatusBarText)
        '报工单号与行号已填，但不是加载时的那一张
        Dim oDBDS As SAPbouiCOM.DBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_MMSQCLS")
        oDBDS.SetValue("U_RWDoc", 0, "12") : oDBDS.SetValue("U_RWLineId", 0, "1")
        ' U_RWDoc is 12 but SRWDoc holds 11, and that mismatch alone triggers the reload request.
        oForm.DataSources.UserDataSources.Item("SRWDoc").Value = "11"
        Assert.False(oApp.ClickItem(oForm.UniqueID, "1"))
        Assert.Equal("请重新加载数据进行检验！", oApp.StatusBarText)
    End Sub

    <Fact>
    Public Sub WQCF_CopyFromOpensDocumentPicker()
        Dim oForm As SAPbouiCOM.Form = OpenScreen("MPS_WQCF"), oApp = App()
        oApp.ClickItem(oForm.UniqueID, "CopyFrom")
        Assert.Equal("客户编码不能为空!", oApp.StatusBarText)
        oApp.TypeValue(oForm.UniqueID, "CardCode", "C001")
        ' Transport code 2 is chosen before CopyFrom so the picker can receive it along with the
        ' customer.
        oApp.SelectCombo(oForm.UniqueID, "TrnspCode", "2")
        oApp.ClickItem(oForm.UniqueID, "CopyFrom")
        '单据选择窗体：带入客户与运输方式
        Dim oPick As SAPbouiCOM.Form = oApp.Forms.Item(Form_ModuleHas(oForm.UniqueID))
        Assert.IsType(Of MPS_WQCF_ST)(ClassOf(oPick.UniqueID))
        Assert.Equal("C001", oPick.Items.Item("CardCode").Specific.String)
        Assert.Equal("2", oPick.Items.Item("TrnspCode").Specific.String)
        ' Clicking Select with no row chosen is refused with the same message as the REPY picker.
        oApp.ClickItem(oPick.UniqueID, "Select")
        Assert.Equal("请选择数据!", oApp.StatusBarText)
        '新单据：过账日期为今天，再重取承运商清单（需要公司数据库）
        oApp.CloseForm(oPick.UniqueID)
        oApp.ClickMenu("1282")
        Assert.Equal(Today.ToString("yyyyMMdd"), oForm.Items.Item("TaxDate").Specific.String)
        ' After this menu click the carrier list has no values.
        Assert.Equal(0, oForm.Items.Item("TrnspCode").Specific.ValidValues.Count)
    End Sub
End Class
