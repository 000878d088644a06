'生产管理：工艺路线、用车申请、排程计划各窗体经启动代码的路由与桩客户端操作
Public Class MpsRoutingVehicleAndScheduleTests
    ''' <summary>
    ''' Runs the routing save checks in the order they fire: empty routing code, then operation
    ''' order, then standard time. Each check refuses the click and leaves its message on the status
    ''' bar.
    ''' </summary>
    <Fact>
    Public Sub ROUT_SaveChecksOperationRows()
        Dim oForm As SAPbouiCOM.Form = OpenScreen("MPS_ROUT_SELDAREX"), oApp = App()
        ' Menu 1282 puts the form in add mode. On entering add mode the form fills the Date field
        ' with today's date in yyyyMMdd format.
        oApp.ClickMenu("1282")
        Assert.Equal(Today.ToString("yyyyMMdd"), oForm.Items.Item("Date").Specific.String)
        '录入工序后末尾补一空行；保存时先删去空行，再查表头与各行
        Dim oMat As SAPbouiCOM.Matrix = oForm.Items.Item("Matrix1").Specific
        oApp.TypeValue(oForm.UniqueID, "Matrix1", "OP10", 1, "OPCode")
        Assert.Equal(2, oMat.RowCount)
        ' ClickItem returns False when the form's handler refuses the event. The blank trailing
        ' row is dropped before the header check fails, so RowCount goes from 2 to 1 even though
        ' nothing is saved.
        Assert.False(oApp.ClickItem(oForm.UniqueID, "1"))
        Assert.Equal("工艺代码不能为空!", oApp.StatusBarText)
        Assert.Equal(1, oMat.RowCount)
        oApp.TypeValue(oForm.UniqueID, "RTCode", "A100V1") : oApp.TypeValue(oForm.UniqueID, "ItemCode", "A100")
        ' With the header filled, the checks reach the lines. OPOrder on row 1 is still empty, so
        ' the save stops on the order rule.
        Assert.False(oApp.ClickItem(oForm.UniqueID, "1"))
        Assert.Equal("工序序号不能为空或者0!", oApp.StatusBarText)
        ' An order of 110 passes the order rule. A standard time that is explicitly 0 then trips
        ' the next rule.
        oApp.TypeValue(oForm.UniqueID, "Matrix1", "110", 1, "OPOrder") : oApp.TypeValue(oForm.UniqueID, "Matrix1", "0", 1, "STime")
        Assert.False(oApp.ClickItem(oForm.UniqueID, "1"))
        Assert.Equal("标准工时不能为0!", oApp.StatusBarText)
        '选中首行后加行：新行插在其后，末行也重排序号与行号
        Dim oRout As SAPbouiCOM.DBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_MMSROUT")
        ' The data source is rebuilt directly, so three records OP1, OP2 and OP3 exist without any
        ' typing events running.
        oRout.Clear()
        For i As Integer = 0 To 2
            oRout.InsertRecord(i) : oRout.SetValue("U_OPCode", i, "OP" & i + 1)
        Next
        oMat.LoadFromDataSource()
        ' With row 1 selected, adding a row inserts the new record after it. OP3 moves from index
        ' 2 to index 3, and its LineID and U_OPOrder are rewritten to 4 and 140. They are not kept
        ' from its old position.
        oApp.ClickItem(oForm.UniqueID, "Matrix1", 1)
        oApp.ClickMenu("1292")
        Assert.Equal(4, oRout.Size)
        Assert.Equal("OP3", oRout.GetValue("U_OPCode", 3))
        Assert.Equal("4", oRout.GetValue("LineID", 3))
        Assert.Equal("140", oRout.GetValue("U_OPOrder", 3))
    End Sub

    '工艺路线新单据的首道工序（班组 ZL01）打开标准工时便捷录入，返回该窗体
    Private Function OpenNormTimeEntry(ByRef oRout As SAPbouiCOM.DBDataSource) As SAPbouiCOM.Form
        Dim oForm As SAPbouiCOM.Form = OpenScreen("MPS_ROUT_SELDAREX"), oApp = App()
        oApp.ClickMenu("1282")
        oApp.TypeValue(oForm.UniqueID, "ItemCode", "A100")
        ' The data source is returned ByRef so the caller can later inspect what the entry form
        ' writes back to row 0.
        oRout = oForm.DataSources.DBDataSources.Item("@SJ_MMSROUT")
        ' Each "field:value" pair is split on the colon and written to row 0 under a U_ prefix.
        ' The matrix is then reloaded so the form shows these values before CEntry reads them.
        For Each s As String In {"OPCode:OP10", "Shift:ZL01", "OPTeam:数控", "ItemArea:2", "STime:1"}
            oRout.SetValue("U_" & s.Split(":")(0), 0, s.Split(":")(1))
        Next
        oForm.Items.Item("Matrix1").Specific.LoadFromDataSource()
        ' Form_ModuleHas maps the routing form's UniqueID to the child it opened. This map is how
        ' the entry form is found and returned.
        oApp.ClickItem(oForm.UniqueID, "CEntry")
        Return oApp.Forms.Item(Form_ModuleHas(oForm.UniqueID))
    End Function

    <Fact>
    Public Sub ROUT1_ComputeNeedsMachineThenWritesBack()
        Dim oRout As SAPbouiCOM.DBDataSource = Nothing, oApp = App()
        Dim oDlg As SAPbouiCOM.Form = OpenNormTimeEntry(oRout)
        Assert.IsType(Of MPS_ROUT1_SELDAREX)(ClassOf(oDlg.UniqueID))
        ' The entry form opens with IsOpen "Y" and bend side "A" as its starting values.
        Assert.Equal("Y", oDlg.DataSources.UserDataSources.Item("IsOpen").Value)
        Assert.Equal("A", oDlg.DataSources.UserDataSources.Item("BendSide").Value)
        ' ComPut refuses while the machine code and the theoretical run time are both empty.
        Assert.False(oApp.ClickItem(oDlg.UniqueID, "ComPut"))
        Assert.Equal("字段 - 机台代码 理论运行时间不能为空!", oApp.StatusBarText)
        '填机台后先写回工艺行，再计算标准工时（需要公司数据库）
        oDlg.DataSources.UserDataSources.Item("McCode").Value = "M01"
        oDlg.DataSources.UserDataSources.Item("PITTime").Value = "30"
        oApp.ClickItem(oDlg.UniqueID, "ComPut")
        ' The machine code and run time reach row 0 of the routing lines before the database step
        ' fails. The write-back therefore survives that failure.
        Assert.Equal("M01", oRout.GetValue("U_WCRes", 0))
        Assert.Equal("30", oRout.GetValue("U_PITTime", 0))
        Assert.Equal("OleDb is not implemented.", oApp.StatusBarText)
    End Sub

    <Fact>
    Public Sub ROUT1_RowDownLoadsTheRowsArea()
        Dim oRout As SAPbouiCOM.DBDataSource = Nothing, oApp = App()
        Dim oDlg As SAPbouiCOM.Form = OpenNormTimeEntry(oRout)
        ' A second routing line is inserted at index 1 after the entry form is already open: OP20,
        ' area 5.
        oRout.InsertRecord(1)
        For Each s As String In {"OPCode:OP20", "Shift:ZL01", "OPTeam:数控", "ItemArea:5", "STime:1"}
            oRout.SetValue("U_" & s.Split(":")(0), 1, s.Split(":")(1))
        Next
        ' Down moves the entry form to the next routing line and reloads it from that line. RowNum
        ' goes from 1 to 2, and ItemArea goes from 2 to 5.
        oApp.ClickItem(oDlg.UniqueID, "Down")
        Assert.Equal("2", oDlg.DataSources.UserDataSources.Item("RowNum").Value)
        Assert.Equal(5.0, CDbl(oDlg.DataSources.UserDataSources.Item("ItemArea").Value))
    End Sub

    <Fact>
    Public Sub ROUT2_TreeBlocksRoutingUntilClosed()
        Dim oForm As SAPbouiCOM.Form = OpenScreen("MPS_ROUT_SELDAREX"), oApp = App()
        ' While Form_ModuleHas holds the routing form's key, the form refuses clicks. F2 therefore
        ' returns False and the pane stays at 1.
        oApp.ClickItem(oForm.UniqueID, "ProTree")
        Dim oTree As SAPbouiCOM.Form = oApp.Forms.Item(Form_ModuleHas(oForm.UniqueID))
        Assert.IsType(Of MPS_ROUT2_SELDAREX)(ClassOf(oTree.UniqueID))
        Assert.False(oApp.ClickItem(oForm.UniqueID, "F2"))
        Assert.Equal(1, oForm.PaneLevel)
        ' Closing the tree child removes the parent's mapping. After that, F2 is accepted and
        ' switches to pane 2.
        oApp.CloseForm(oTree.UniqueID)
        Assert.False(Form_ModuleHas.ContainsKey(oForm.UniqueID))
        Assert.True(oApp.ClickItem(oForm.UniqueID, "F2"))
        Assert.Equal(2, oForm.PaneLevel)
    End Sub

    <Fact>
    Public Sub ROUT3_MachineGroupPickerFillsEntry()
        Dim oRout As SAPbouiCOM.DBDataSource = Nothing, oApp = App()
        Dim oDlg As SAPbouiCOM.Form = OpenNormTimeEntry(oRout)
        '机台代码栏有焦点时按空格打开机群选择清单（查询需要公司数据库）
        oDlg.DataSources.UserDataSources.Item("IsFocus").Value = "Y"
        oApp.PressKey(oDlg.UniqueID, "McCode", 32)
        Dim oPick As SAPbouiCOM.Form = oApp.Forms.Item(Form_ModuleHas(oDlg.UniqueID))
        Assert.IsType(Of MPS_ROUT3_SELDAREX)(ClassOf(oPick.UniqueID))
        ' Rows are filled straight into the picker's table. Row 1's code carries a trailing space.
        Dim oDT As SAPbouiCOM.DataTable = oPick.DataSources.DataTables.Item("DataTable")
        oDT.Rows.Add(2)
        oDT.SetValue("机群代码", 0, "M01") : oDT.SetValue("机群名称", 0, "冲床")
        oDT.SetValue("机群代码", 1, "M02 ") : oDT.SetValue("机群名称", 1, "折弯机")
        Assert.False(oApp.CloseForm(oDlg.UniqueID)) '机群选择打开时不能关闭，登记保留
        Assert.True(Module_FormModuleHas.ContainsKey(oDlg.UniqueID))
        ' With no grid row chosen, Select only shows a message and keeps the picker open.
        oApp.ClickItem(oPick.UniqueID, "Select")
        Assert.Equal("请先选择有效数据行!", oApp.StatusBarText)
        ' Choosing row 1 sends back its code trimmed to "M02" and its name unchanged. The picker
        ' closes and the entry form's mapping is removed.
        oApp.ClickItem(oPick.UniqueID, "Grid", 1)
        oApp.ClickItem(oPick.UniqueID, "Select")
        Assert.Equal("M02", oDlg.DataSources.UserDataSources.Item("McCode").Value)
        Assert.Equal("折弯机", oDlg.DataSources.UserDataSources.Item("McName").Value)
        Assert.False(Form_ModuleHas.ContainsKey(oDlg.UniqueID))
    End Sub

    <Fact>
    Public Sub UCAR_RequiredTypeAndCancelMode()
        Dim oForm As SAPbouiCOM.Form = OpenScreen("MPS_UCAR"), oApp = App()
        '箱数合计到表头；选车后车辆明细末尾加空行并重排序号
        Dim oMat1 As SAPbouiCOM.Matrix = oForm.Items.Item("Mat1").Specific, oMat2 As SAPbouiCOM.Matrix = oForm.Items.Item("Mat2").Specific
        oMat1.AddRow(1)
        ' Typing 3 boxes on row 1 makes the header BoxQty show the sum of the rows, here 3.
        oApp.TypeValue(oForm.UniqueID, "Mat1", "3", 1, "BoxQty")
        Assert.Equal("3", oForm.Items.Item("BoxQty").Specific.String)
        oForm.DataSources.DBDataSources.Item("@SJ_MMSUCAR").SetValue("U_MatRow", 0, "1")
        oMat2.AddRow(1)
        Dim oCar As New SAPbouiCOM.DataTable()
        oCar.Columns.Add("Code", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric) : oCar.Rows.Add(1) : oCar.SetValue("Code", 0, "粤A001")
        ' The one-row table is passed as if it were chosen in CarNO on row 1. Mat2 then gets a
        ' blank row appended, and VisOrder is renumbered to 1 and 2.
        oApp.ChooseFromList(oForm.UniqueID, "Mat2", oCar, 1, "CarNO")
        Assert.Equal(2, oMat2.RowCount)
        Assert.Equal("1", oMat2.Columns.Item("VisOrder").Cells.Item(1).Specific.String)
        Assert.Equal("2", oMat2.Columns.Item("VisOrder").Cells.Item(2).Specific.String)
        ' Save stops while the shipment type is empty.
        Assert.False(oApp.ClickItem(oForm.UniqueID, "1"))
        Assert.Equal("请选择派车类型，字段-【装运类型】!", oApp.StatusBarText)
        ' Cancel is handled only in OK mode, and a newly opened form is not in OK mode.
        oApp.ClickItem(oForm.UniqueID, "Cancel")
        Assert.Equal("请在确定模式下操作!", oApp.StatusBarText)
        '选择车辆先查车辆主数据：需要公司数据库
        oApp.ClickItem(oForm.UniqueID, "CarLoad")
        Assert.StartsWith("System.NotImplementedException: OleDb is not implemented.", oApp.StatusBarText)
        ' After the failure, no child form is registered for the vehicle request.
        Assert.False(Form_ModuleHas.ContainsKey(oForm.UniqueID))
    End Sub

    <Fact>
    Public Sub UCAR_ST_RequestLinesNotTakenTwice()
        Dim oForm As SAPbouiCOM.Form = OpenScreen("MPS_UCAR"), oApp = App()
        Dim oLines As SAPbouiCOM.DBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_MMSUCAR1")
        oLines.SetValue("U_BaseEntry", 0, "5") : oLines.SetValue("U_BaseLine", 0, "1")
        oForm.Items.Item("Mat1").Specific.LoadFromDataSource()
        '交货请求：打开即查询（需要公司数据库）
        oApp.ClickItem(oForm.UniqueID, "DataLoad")
        Dim oPick As SAPbouiCOM.Form = oApp.Forms.Item(Form_ModuleHas(oForm.UniqueID))
        Assert.IsType(Of MPS_UCAR_ST)(ClassOf(oPick.UniqueID))
        Assert.Equal("OleDb is not implemented.", oApp.StatusBarText)
        ' With nothing selected, Select only warns.
        oApp.ClickItem(oPick.UniqueID, "Select")
        Assert.Equal("请选择数据!", oApp.StatusBarText)
        Dim oDT As SAPbouiCOM.DataTable = oPick.DataSources.DataTables.Item("DataTable")
        oDT.Rows.Add(2)
        oDT.SetValue("基本代码", 0, "4") : oDT.SetValue("基本行", 0, "1")
        oDT.SetValue("基本代码", 1, "5") : oDT.SetValue("基本行", 1, "1")
        oApp.ClickItem(oPick.UniqueID, "Grid", 0)
        ' The click selects row 0, and SelectedRows.Add adds row 1, so both rows are picked
        ' together.
        oPick.Items.Item("Grid").Specific.Rows.SelectedRows.Add(1)
        oApp.ClickItem(oPick.UniqueID, "Select")
        ' The repeat rejects the whole selection. Even row 0's new request is not added, so the
        ' lines keep their single record.
        Assert.Equal("请求单号 [5] 行 [1]已经选择，不允许重复选择!", oApp.StatusBarText)
        Assert.Equal(1, oLines.Size)
    End Sub

    '车辆与汇总清单的入口都先查公司数据库：按父窗体的方式打开并登记父子关系
    Private Function OpenUcarPicker(ByVal oParent As SAPbouiCOM.Form, ByVal sXml As String) As SAPbouiCOM.Form
        ' The form is built from an XML resource embedded in the MPS_UCAR assembly. Form_ModuleHas
        ' maps parent to child and Module_FormModuleHas maps child to parent, so the child can
        ' find its parent and the parent is blocked.
        Dim oPick As SAPbouiCOM.Form = PublicClass.PublicFun.FormCreate(App(), GetType(MPS_UCAR).Assembly.GetManifestResourceStream(sXml), FormCount)
        Form_ModuleHas.Add(oParent.UniqueID, oPick.UniqueID) : Module_FormModuleHas.Add(oPick.UniqueID, oParent.UniqueID)
        Return oPick
    End Function

    <Fact>
    Public Sub UCAR_SC_ChosenCarsJoinedIntoHeader()
        Dim oParent As SAPbouiCOM.Form = OpenScreen("MPS_UCAR"), oApp = App()
        Dim oPick As SAPbouiCOM.Form = OpenUcarPicker(oParent, "MMS.车辆选择清单.xml")
        Assert.IsType(Of MPS_UCAR_SC)(ClassOf(oPick.UniqueID))
        Dim oDT As SAPbouiCOM.DataTable = oPick.DataSources.DataTables.Item("DataTable")
        oDT.Rows.Add(2)
        ' The first plate carries a trailing space.
        oDT.SetValue("车牌号码", 0, "粤A001 ") : oDT.SetValue("车牌号码", 1, "粤B002")
        oApp.ClickItem(oPick.UniqueID, "Grid", 0)
        oPick.Items.Item("Grid").Specific.Rows.SelectedRows.Add(1)
        ' Both chosen plates are joined with a comma and space, and the trailing space on the
        ' first plate is gone. The header value is expected exactly as " 粤A001, 粤B002", with its
        ' leading space.
        oApp.ClickItem(oPick.UniqueID, "Select")
        Assert.Equal(" 粤A001, 粤B002", oParent.DataSources.DBDataSources.Item("@SJ_MMSUCAR").GetValue("U_CarNOs", 0))
        ' Select closes the picker and clears the parent's mapping.
        Assert.False(Form_ModuleHas.ContainsKey(oParent.UniqueID))
    End Sub

    <Fact>
    Public Sub UCAR_RT_SummarySelectNeedsARow()
        Dim oParent As SAPbouiCOM.Form = OpenScreen("MPS_UCAR"), oApp = App()
        Dim oPick As SAPbouiCOM.Form = OpenUcarPicker(oParent, "MMS.按定单的汇总清单.xml")
        Assert.IsType(Of MPS_UCAR_RT)(ClassOf(oPick.UniqueID))
        oApp.ClickItem(oPick.UniqueID, "Select")
        Assert.Equal("请选择数据!", oApp.StatusBarText)
        ' Closing the picker without selecting also frees the parent.
        oApp.CloseForm(oPick.UniqueID)
        Assert.False(Form_ModuleHas.ContainsKey(oParent.UniqueID))
    End Sub

    <Fact>
    Public Sub WOPA_EmptyPlanAndScheduleDates()
        Dim oForm As SAPbouiCOM.Form = OpenScreen("MPS_WOPA"), oApp = App()
        ' Adding a plan with no rows is refused.
        Assert.False(oApp.ClickItem(oForm.UniqueID, "1"))
        Assert.Equal("不允许添加空数据!", oApp.StatusBarText)
        oApp.ClickItem(oForm.UniqueID, "F2")
        Assert.Equal(2, oForm.PaneLevel)
        ' AppDate checks for a start date before it compares the two dates.
        oApp.ClickItem(oForm.UniqueID, "AppDate")
        Assert.Equal("排程开始日期不能为空！", oApp.StatusBarText)
        ' A from date later than the to date fails the order check.
        oApp.TypeValue(oForm.UniqueID, "FromDate", "2024-03-10") : oApp.TypeValue(oForm.UniqueID, "ToDate", "2024-03-01")
        oApp.ClickItem(oForm.UniqueID, "AppDate")
        Assert.Equal("排程开始日期不能晚于结束日期！", oApp.StatusBarText)
    End Sub

    <Fact>
    Public Sub WOPA_ApproveReportsAFailure()
        Dim oForm As SAPbouiCOM.Form = OpenScreen("MPS_WOPA"), oApp = App()
        ' One schedule line, work order 1001, is loaded into Mat2 on pane 2.
        oForm.DataSources.DBDataSources.Item("@SJ_MMSWOPAT").SetValue("U_OWORNO", 0, "1001")
        oForm.Items.Item("Mat2").Specific.LoadFromDataSource()
        oApp.ClickItem(oForm.UniqueID, "F2")
        oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
        ' The status bar is cleared so that Contains can only match a message raised by this
        ' Approve click.
        oApp.SetStatusBarMessage("")
        oApp.ClickItem(oForm.UniqueID, "Approve") '创建施工单的查询失败显示在状态栏
        Assert.Contains("OleDb is not implemented.", oApp.StatusBarText)
    End Sub
End Class
