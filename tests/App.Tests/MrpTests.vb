'物料需求计划 (MRP_*) 各窗体：经启动代码的路由与桩客户端操作
Public Class MrpTests
    Private Function Pick(ByVal sXml As String) As SAPbouiCOM.Form
        App()
        Return PublicClass.PublicFun.FormCreate(MMS.SboApplication, Reflection.Assembly.GetAssembly(GetType(MMS.Start)).GetManifestResourceStream(sXml), MMS.FormCount)
    End Function

    Private Function Rows(ByVal oForm As SAPbouiCOM.Form, ByVal sGrid As String, ByVal ParamArray sCells() As String) As SAPbouiCOM.DataTable
        '按列顺序填网格：每列一组值，值之间用 | 分隔
        Dim oDT As SAPbouiCOM.DataTable = oForm.Items.Item(sGrid).Specific.DataTable
        Dim n As Integer = sCells(0).Split("|"c).Length
        oDT.Rows.Add(n)
        For c As Integer = 0 To sCells.Length - 1
            For r As Integer = 0 To n - 1
                oDT.SetValue(c, r, sCells(c).Split("|"c)(r))
            Next
        Next
        Return oDT
    End Function

    <Fact>
    Public Sub APPL_FindReportsMissingDatabase()
        Dim f = OpenScreen("MRP_APPL")
        Assert.IsType(Of MMS.MRP_APPL)(ClassOf(f.UniqueID))
        App().ClickItem(f.UniqueID, "Find")
        Assert.True(App().StatusBarIsError)
        Assert.Equal(0, f.DataSources.DataTables.Item("DataTable").Rows.Count)
    End Sub

    <Fact>
    Public Sub BOMC_PaneFollowsChoiceAndUpdateNeedsData()
        Dim f = OpenScreen("MRP_BOMC"), a = App()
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
        App().ClickMenu("1282")
        Assert.Equal("manager", f.Items.Item("DocUser").Specific.String)
        Assert.Equal(Today.ToString("yyyyMMdd"), f.Items.Item("DocDate").Specific.String)
        App().TypeValue(f.UniqueID, "Mat2", "A001", 1, "ItemCode")
        App().TypeValue(f.UniqueID, "Mat2", "A002", 2, "ItemCode")
        Assert.Equal(3, f.Items.Item("Mat2").Specific.RowCount)
        Assert.Equal(1, f.Items.Item("Mat3").Specific.RowCount)
    End Sub

    <Fact>
    Public Sub BOMS_ClickedProductShowsItsOptionsHeader()
        Dim f = Pick("MMS.销售订单_BOM选配.xml")
        Rows(f, "Grid1", "P1|P2", "产品一|产品二", "单选|多选", "|")
        App().ClickItem(f.UniqueID, "Grid1", 1, "物料代码")
        Assert.Equal("P2", f.Items.Item("LPrd").Specific.Caption)
        Assert.Equal("多选", f.Items.Item("LSType").Specific.Caption)
        Assert.Equal("1", f.Items.Item("LLine").Specific.Caption)
        Assert.True(App().StatusBarIsError)
    End Sub

    <Fact>
    Public Sub UPTM_ChosenMaterialGoesToParentRow()
        Dim oParent = Pick("MMS.销售订单_BOM选配.xml")
        Rows(oParent, "Grid2", "N|N", "C1|C2", "子件一|子件二", "1|1", "个|个", "|", "|", "|")
        Dim f = Pick("MMS.更新物料选择.xml")
        MMS.Module_FormModuleHas(f.UniqueID) = oParent.UniqueID
        MMS.Form_ModuleHas(oParent.UniqueID) = f.UniqueID
        MMS.MRP_BOMS.iSRow = 1
        Rows(f, "Grid", "N|Y", "U1|U2", "新料一|新料二")
        App().ClickItem(f.UniqueID, "Select")
        Dim oDT = oParent.DataSources.DataTables.Item("DataTable2")
        Assert.Equal("U2", oDT.GetValue("更新物料", 1))
        Assert.Equal("Y", oDT.GetValue("选择", 1))
        Assert.Equal("", oDT.GetValue("更新物料", 0))
        Assert.False(MMS.Form_ModuleHas.ContainsKey(oParent.UniqueID))
    End Sub
End Class
