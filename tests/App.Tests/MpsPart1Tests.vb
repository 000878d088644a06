'生产模块窗体（第一部分）：经启动的菜单与事件分派，以桩客户端操作
Public Class MpsPart1Tests
    <Fact>
    Public Sub INIS_SaveChecksRequiredFields()
        Dim f As SAPbouiCOM.Form = OpenScreen("MPS_INIS")
        Assert.Equal("MPS_INIS", f.TypeEx)
        Assert.True(App().StatusBarIsError) '权限检查需要公司数据库
        Assert.False(App().ClickItem(f.UniqueID, "1"))
        Assert.Equal("缺少检验项代码. 字段：检验项代码", App().StatusBarText)
        App().TypeValue(f.UniqueID, "InspeCode", "JY01")
        App().TypeValue(f.UniqueID, "InspeName", "外观")
        App().TypeValue(f.UniqueID, "InspeType", "A")
        App().SelectCombo(f.UniqueID, "FieldType", "文字/数值")
        Assert.False(App().ClickItem(f.UniqueID, "1"))
        Assert.Equal("请选择对应参数类型！", App().StatusBarText)
        Assert.Equal(SAPbouiCOM.BoFormMode.fm_ADD_MODE, f.Mode)
    End Sub

    <Fact>
    Public Sub OPRE_AddRowsAndDropEmptyOnSave()
        Dim f As SAPbouiCOM.Form = OpenScreen("MPS_OPRE")
        Dim m As SAPbouiCOM.Matrix = f.Items.Item("Matrix1").Specific
        App().ClickMenu("1282")
        Assert.Equal(1, m.RowCount)
        App().TypeValue(f.UniqueID, "Matrix1", "温度", 1, "PName")
        App().ClickMenu("1292")
        App().ClickMenu("1292") '末行参数为空时不再加行
        Assert.Equal(2, m.RowCount)
        Assert.False(App().ClickItem(f.UniqueID, "1")) '保存需要公司数据库
        Assert.Equal(1, m.RowCount)
        Assert.True(App().StatusBarIsError)
    End Sub

    <Fact>
    Public Sub ISSE_IssuedIsUseMinusReturnAndChecked()
        Dim f As SAPbouiCOM.Form = OpenScreen("MPS_ISSE")
        Dim m As SAPbouiCOM.Matrix = f.Items.Item("Mat1").Specific
        App().ClickItem(f.UniqueID, "Query")
        Assert.Equal("请录入需要原料领料的生产日期!", App().StatusBarText)
        m.AddRow(2)
        App().TypeValue(f.UniqueID, "PostDate", "2024-01-05")
        For i As Integer = 1 To 2
            App().TypeValue(f.UniqueID, "Mat1", "M0" & i, i, "ItemCode")
            App().TypeValue(f.UniqueID, "Mat1", (10 + i).ToString(), i, "ActUseQty")
            App().TypeValue(f.UniqueID, "Mat1", "2.5", i, "ReturnQty")
        Next
        Assert.Equal("8.5", m.Columns.Item("IssuedQty").Cells.Item(1).Specific.String)
        Assert.Equal("9.5", m.Columns.Item("IssuedQty").Cells.Item(2).Specific.String)
        App().TypeValue(f.UniqueID, "Mat1", "9", 2, "IssuedQty")
        Assert.False(App().ClickItem(f.UniqueID, "1"))
        Assert.Equal("物料- [M02]，实际发料 <> 实际领用 - 实际退料，请检查!", App().StatusBarText)
    End Sub

    <Fact>
    Public Sub MMTS_CheckPointsGrowRowsAndEmptyOnesDrop()
        Dim f As SAPbouiCOM.Form = OpenScreen("MPS_MMTS")
        Dim m As SAPbouiCOM.Matrix = f.Items.Item("Mat").Specific
        App().ClickMenu("1282")
        Assert.Equal(Today.ToString("yyyyMMdd"), f.Items.Item("DocDate").Specific.String)
        App().TypeValue(f.UniqueID, "Mat", "外观", 1, "CheckPoint")
        App().TypeValue(f.UniqueID, "Mat", "尺寸", 2, "CheckPoint")
        Assert.Equal(3, m.RowCount) '末行填写后自动加一空行
        Assert.False(App().ClickItem(f.UniqueID, "1"))
        Assert.Equal(2, m.RowCount)
        Assert.Equal("尺寸", m.Columns.Item("CheckPoint").Cells.Item(2).Specific.String)
    End Sub

    '经父窗体的按钮打开选择窗体
    Private Function OpenPickerFrom(ByVal fParent As SAPbouiCOM.Form, ByVal sButton As String) As SAPbouiCOM.Form
        App().ClickItem(fParent.UniqueID, sButton)
        Return App().Forms.ActiveForm
    End Function

    <Fact>
    Public Sub OICK_CopyFromNeedsCustomerThenOpensPicker()
        Dim f As SAPbouiCOM.Form = OpenScreen("MPS_OICK")
        App().ClickItem(f.UniqueID, "CopyFrom")
        Assert.Equal("请选择客户编码！", App().StatusBarText)
        App().TypeValue(f.UniqueID, "CardCode", "V001")
        App().ClickItem(f.UniqueID, "CopyFrom")
        Dim p As SAPbouiCOM.Form = App().Forms.ActiveForm
        Assert.Equal("MPS_OICK1", p.TypeEx)
        Assert.Equal("V001", p.Items.Item("CardCode").Specific.String)
        Assert.False(App().ClickItem(f.UniqueID, "CardName")) '选择窗体打开时父窗体不可操作
    End Sub

    <Fact>
    Public Sub OICK1_PickerNeedsRowsAndFreesParentOnClose()
        Dim f As SAPbouiCOM.Form = OpenScreen("MPS_OICK")
        App().TypeValue(f.UniqueID, "CardCode", "V002")
        Dim p As SAPbouiCOM.Form = OpenPickerFrom(f, "CopyFrom")
        App().ClickItem(p.UniqueID, "Select")
        Assert.Equal("请选择数据!", App().StatusBarText)
        App().ClickItem(p.UniqueID, "DataLoad")
        Assert.True(App().StatusBarIsError) '查询需要公司数据库
        App().CloseForm(p.UniqueID)
        Assert.False(GlobalObject.Form_ModuleHas.ContainsKey(f.UniqueID))
        Assert.True(App().ClickItem(f.UniqueID, "CardName"))
    End Sub

    <Fact>
    Public Sub OURT_SaveChecksEachRow()
        Dim f As SAPbouiCOM.Form = OpenScreen("MPS_OURT")
        Dim m As SAPbouiCOM.Matrix = f.Items.Item("Mat1").Specific
        Assert.False(App().ClickItem(f.UniqueID, "1"))
        Assert.Equal("不允许添加空数据!", App().StatusBarText)
        m.AddRow(2)
        For i As Integer = 1 To 2
            App().TypeValue(f.UniqueID, "Mat1", "M0" & i, i, "ItemCode")
        Next
        App().TypeValue(f.UniqueID, "Mat1", "PD01", 1, "PchkDoc")
        App().TypeValue(f.UniqueID, "Mat1", "1", 1, "PchkLine")
        Assert.False(App().ClickItem(f.UniqueID, "1"))
        Assert.Equal("第[2]行采购订单不能为空!", App().StatusBarText)
    End Sub

    <Fact>
    Public Sub OURT_SJ_PickerTakesSupplierAndChecksFilters()
        Dim f As SAPbouiCOM.Form = OpenScreen("MPS_OURT")
        App().TypeValue(f.UniqueID, "CardCode", "V001")
        Dim p As SAPbouiCOM.Form = OpenPickerFrom(f, "CopyFrom")
        Assert.Equal("MPS_OURT_SJ", p.TypeEx)
        Assert.Equal("S", p.DataSources.UserDataSources.Item("Type").Value)
        Assert.Equal("V001", p.Items.Item("CardCode").Specific.String)
        App().TypeValue(p.UniqueID, "CardCode", "")
        App().ClickItem(p.UniqueID, "DataLoad")
        Assert.Equal("请录入要查询的客户编码或采购订单编号！", App().StatusBarText)
        App().ClickItem(p.UniqueID, "Select")
        Assert.Equal("客户编码不能为空，请重新查询数据！", App().StatusBarText)
        App().CloseForm(p.UniqueID)
        Assert.False(GlobalObject.Form_ModuleHas.ContainsKey(f.UniqueID))
    End Sub

    <Fact>
    Public Sub FBAK_SaveNeedsReportTypeAndShift()
        Dim f As SAPbouiCOM.Form = OpenScreen("MPS_FBAK")
        Dim m As SAPbouiCOM.Matrix = f.Items.Item("Mat").Specific
        Assert.False(App().ClickItem(f.UniqueID, "1"))
        Assert.Equal("报工类型缺失，请检查数据或者重新添加引用数据报工!", App().StatusBarText)
        App().SelectCombo(f.UniqueID, "RepotType", "A")
        m.AddRow(2)
        App().TypeValue(f.UniqueID, "Mat", "101", 1, "SGDoc")
        App().TypeValue(f.UniqueID, "Mat", "102", 2, "SGDoc")
        App().TypeValue(f.UniqueID, "Mat", "D1", 1, "Shift")
        App().TypeValue(f.UniqueID, "Mat", "0", 1, "STime")
        Assert.False(App().ClickItem(f.UniqueID, "1"))
        Assert.Equal("施工单【101】  标准单件工时缺失!", App().StatusBarText)
    End Sub

    <Fact>
    Public Sub LFBAK_PickerFromDataLoadNeedsRows()
        Dim f As SAPbouiCOM.Form = OpenScreen("MPS_FBAK")
        App().SelectCombo(f.UniqueID, "RepotType", "B")
        Dim p As SAPbouiCOM.Form = OpenPickerFrom(f, "DataLoad")
        Assert.Equal("MPS_LFBAK", p.TypeEx)
        App().ClickItem(p.UniqueID, "Select")
        Assert.Equal("请选择数据!", App().StatusBarText)
        App().TypeValue(p.UniqueID, "SGDoc", "101")
        App().ClickItem(p.UniqueID, "DataLoad") '查询需要公司数据库，失败时网格为空
        Assert.Equal(0, CType(p.Items.Item("Grid").Specific, SAPbouiCOM.Grid).DataTable.Rows.Count)
        App().CloseForm(p.UniqueID)
        Assert.False(GlobalObject.Form_ModuleHas.ContainsKey(f.UniqueID))
    End Sub

    <Fact>
    Public Sub DSPH_ReportPaneNeedsLoadedOrder()
        Dim f As SAPbouiCOM.Form = OpenScreen("MPS_DSPH")
        Assert.Equal(SAPbouiCOM.BoFormMode.fm_FIND_MODE, f.Mode)
        App().ClickItem(f.UniqueID, "F2")
        Assert.Equal(2, f.PaneLevel)
        Assert.False(f.Items.Item("G2").Visible)
        Assert.Equal(175, f.Items.Item("G1").Height)
        Assert.Equal("请导航或查找至有效单据进行此项操作!", App().StatusBarText)
        App().ClickItem(f.UniqueID, "F1")
        Assert.Equal(1, f.PaneLevel)
    End Sub

    <Fact>
    Public Sub OUDE_SaveNeedsDueDateAndRows()
        Dim f As SAPbouiCOM.Form = OpenScreen("MPS_OUDE")
        Assert.False(App().ClickItem(f.UniqueID, "1"))
        Assert.Equal("缺少交货日期： 字段 【交货日期】！", App().StatusBarText)
        App().SelectCombo(f.UniqueID, "OutType", "B")
        Assert.False(f.Items.Item("FromSGDoc").Enabled)
        Assert.True(f.Items.Item("FromOutRe").Enabled)
        App().TypeValue(f.UniqueID, "DocDueDate", "20240131")
        Assert.False(App().ClickItem(f.UniqueID, "1"))
        Assert.Equal("不允许添加空数据！", App().StatusBarText)
    End Sub

    <Fact>
    Public Sub OUDE1_OrderPickerGetsSupplier()
        Dim f As SAPbouiCOM.Form = OpenScreen("MPS_OUDE")
        App().TypeValue(f.UniqueID, "CardCode", "V003")
        App().SelectCombo(f.UniqueID, "OutType", "A")
        Dim p As SAPbouiCOM.Form = OpenPickerFrom(f, "FromSGDoc")
        Assert.Equal("MPS_OUDE1", p.TypeEx)
        Assert.Equal("V003", p.DataSources.UserDataSources.Item("CardCode").Value)
        App().ClickItem(p.UniqueID, "Select")
        Assert.Equal("请选择数据!", App().StatusBarText)
        App().CloseForm(p.UniqueID)
        Assert.False(GlobalObject.Form_ModuleHas.ContainsKey(f.UniqueID))
    End Sub

    <Fact>
    Public Sub OUDE2_ReceiptPickerForRework()
        Dim f As SAPbouiCOM.Form = OpenScreen("MPS_OUDE")
        App().SelectCombo(f.UniqueID, "OutType", "B")
        Dim p As SAPbouiCOM.Form = OpenPickerFrom(f, "FromOutRe")
        Assert.Equal("MPS_OUDE2", p.TypeEx)
        App().ClickItem(p.UniqueID, "Select")
        Assert.Equal("请选择数据!", App().StatusBarText)
        Assert.False(App().ClickItem(f.UniqueID, "CardName")) '选择窗体打开时父窗体不可操作
    End Sub

    <Fact>
    Public Sub OURE_CopyFromNeedsSupplier()
        Dim f As SAPbouiCOM.Form = OpenScreen("MPS_OURE")
        App().ClickItem(f.UniqueID, "FromZCOut")
        Assert.Equal("请选择供应商编码！", App().StatusBarText)
        Assert.Equal(f.UniqueID, App().Forms.ActiveForm.UniqueID)
    End Sub

    <Fact>
    Public Sub OURE1_NormalShipmentPicker()
        Dim f As SAPbouiCOM.Form = OpenScreen("MPS_OURE")
        App().TypeValue(f.UniqueID, "CardCode", "V004")
        Dim p As SAPbouiCOM.Form = OpenPickerFrom(f, "FromZCOut")
        Assert.Equal("MPS_OURE1", p.TypeEx)
        Assert.Equal("V004", p.Items.Item("CardCode").Specific.String)
        App().ClickItem(p.UniqueID, "Select")
        Assert.Equal("请选择数据!", App().StatusBarText)
    End Sub

    <Fact>
    Public Sub OURE2_ReworkShipmentPicker()
        Dim f As SAPbouiCOM.Form = OpenScreen("MPS_OURE")
        App().TypeValue(f.UniqueID, "CardCode", "V005")
        Dim p As SAPbouiCOM.Form = OpenPickerFrom(f, "FromFXOut")
        Assert.Equal("MPS_OURE2", p.TypeEx)
        App().ClickItem(p.UniqueID, "Select")
        Assert.Equal("请选择数据!", App().StatusBarText)
    End Sub
End Class
