'MMS_* 屏幕、设置屏幕 (经 CreateDB 建立公司数据库对象) 及其选择窗体
Public Class MmsTests
    '与插件同一公司数据库的 DI 连接 (读取桩公司保存的内容)
    Private Function Company() As SAPbobsCOM.Company
        ' SetCompany is passed a Nothing reference and fills it with a DI connection to the same
        ' company database the add-on uses, so asserts can read back what the screens saved.
        Dim oCompany As SAPbobsCOM.Company = Nothing
        ' The False first argument and the global SboApplication are passed unchanged; the
        ' connection is opened on each call and is not cached by this helper.
        PublicClass.PublicFun.SetCompany(False, GlobalObject.SboApplication, oCompany)
        Return oCompany
    End Function

    Private Function Grid(ByVal oForm As SAPbouiCOM.Form, ByVal iRows As Integer) As SAPbouiCOM.DataTable
        ' The layout must already define the columns that callers later set by name; this helper
        ' only appends iRows empty rows, and grid rows are then indexed from 0.
        Dim oDT As SAPbouiCOM.DataTable = oForm.DataSources.DataTables.Item("DataTable")
        oDT.Rows.Add(iRows)
        Return oDT
    End Function

    <Fact>
    Public Sub NsetUpdatesPermissionsOnlyForManager()
        ' The permission update is checked twice: first as a non-manager user, who must be
        ' refused, then as the manager, who must get the confirm and done boxes.
        Dim oApp = App(), oForm = OpenScreen("MMS_NSET")
        Assert.Equal("MMS_NSET", oForm.TypeEx)
        ' The user name is switched back in Finally so a throwing click cannot leave every later
        ' test running as the refused user.
        oApp.Company.UserName = "clerk"
        Try
            oApp.ClickItem(oForm.UniqueID, "ChkUpAuth")
        Finally
            oApp.Company.UserName = "manager"
        End Try
        Assert.Equal("无操作权限，仅 manager 用户可执行此操作", oApp.StatusBarText)
        oApp.ClickItem(oForm.UniqueID, "ChkUpAuth")
        ' Both boxes in this order show that the confirmation was answered and the update ran to
        ' its final step.
        Assert.Equal({"您当前的操作是【更新操作权限】,是否继续?", "执行完毕!"}, oApp.MessageBoxes)
        ' The update must have written the MMS_NSET node into the permission tree under MMS_MMS,
        ' read back through a fresh DI connection.
        Dim oUP As SAPbobsCOM.UserPermissionTree = Company().GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserPermissionTree)
        Assert.True(oUP.GetByKey("MMS_NSET"))
        Assert.Equal("MMS_MMS", oUP.ParentID)
        ' The global company is expected to be released once the update finishes.
        Assert.Null(GlobalObject.SboCompany)
        oForm.Close()
    End Sub

    <Fact>
    Public Sub NsetFullUpdateCreatesTablesFieldsAndObjects()
        Dim oApp = App(), oForm = OpenScreen("MMS_NSET")
        ' IsPM is global state read by the update, so it is reset in Finally to keep it from
        ' leaking into other tests.
        MMS_INIT.IsPM = True '设置：启用车间管理 (车间用户表随之建立)
        Try
            ' The message box answer is preset to button 2 so the update's own question takes the
            ' full-update branch without a person answering it.
            oApp.MessageBoxAnswer = 2 '全局更新
            oApp.ClickItem(oForm.UniqueID, "ChkUpTable")
            ' The full update runs on its own thread, so this polls every 100 ms for at most 600
            ' tries (about 60 s) until the done box appears and the global company is released.
            For i As Integer = 1 To 600
                If oApp.MessageBoxes.Contains("执行完毕!") AndAlso GlobalObject.SboCompany Is Nothing Then Exit For  '更新线程的最后一步
                Threading.Thread.Sleep(100)
            Next
        Finally
            MMS_INIT.IsPM = False
        End Try
        ' If the loop ran out instead of breaking, this is where the timeout shows up as a
        ' failure.
        Assert.Contains("执行完毕!", oApp.MessageBoxes)
        Dim oCompany = Company()
        Dim oTables As SAPbobsCOM.UserTablesMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
        Dim oFields As SAPbobsCOM.UserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        '随插件发布的每个窗体布局所绑定的用户表与用户字段都已建立
        Dim oMissing As New List(Of String)
        ' The add-on's assembly holds every form layout as an embedded .xml resource; each one is
        ' scanned for user-table bindings.
        Dim oAssembly = GetType(Start).Assembly
        For Each sXml As String In oAssembly.GetManifestResourceNames().Where(Function(n) n.EndsWith(".xml"))
            Dim oDoc As New Xml.XmlDocument
            oDoc.Load(oAssembly.GetManifestResourceStream(sXml))
            ' User tables are written with a leading '@' in layouts, so only datasource and
            ' databind nodes whose table starts with '@' are checked.
            For Each oNode As Xml.XmlElement In oDoc.SelectNodes("//datasource[starts-with(@tablename,'@')] | //databind[starts-with(@table,'@')]")
                ' A datasource keeps its table in tablename while a databind keeps it in table, so
                ' the attribute is picked by node name.
                Dim sTable As String = If(oNode.Name = "datasource", oNode.GetAttribute("tablename"), oNode.GetAttribute("table"))
                ' The table key has no '@': for example "@SJ_COST2" is looked up as "SJ_COST2".
                If Not oTables.GetByKey(sTable.Substring(1)) Then oMissing.Add(sXml & ": " & sTable)
                ' GetAttribute returns an empty string when alias is absent, as on datasource
                ' nodes, so those nodes skip the field check below.
                Dim sAlias As String = oNode.GetAttribute("alias")
                ' Field lookup takes the full table name and the alias without its "U_" prefix,
                ' e.g. "@SJ_COST2" with "U_ItemCode" looks up "ItemCode".
                If sAlias.StartsWith("U_") AndAlso Not oFields.GetByKey(sTable, sAlias.Substring(2)) Then oMissing.Add(sXml & ": " & sTable & "." & sAlias)
            Next
        Next
        ' Distinct collapses repeated entries, since many layout nodes bind the same table or
        ' field; listing the names makes a failure show what is missing.
        Assert.Empty(oMissing.Distinct())
        ' Beyond tables and fields, the update must also register the user objects and the RL_QC0
        ' permission node.
        Assert.True(CType(oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserObjectsMD), SAPbobsCOM.UserObjectsMD).GetByKey("SJ_NSET"))
        Assert.True(CType(oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserObjectsMD), SAPbobsCOM.UserObjectsMD).GetByKey("SJ_CHESPEB"))
        Assert.True(CType(oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserPermissionTree), SAPbobsCOM.UserPermissionTree).GetByKey("RL_QC0"))
        oForm.Close()
    End Sub

    <Fact>
    Public Sub BomCostUpdatesTheSelectedBomsOnly()
        Dim oApp = App(), oForm = OpenScreen("BOM_COST")
        ' Two rows are filled: row 0 is chosen with a fee code and cost, and row 1 is left
        ' unchosen, so only row 0 may be processed.
        Dim oDT = Grid(oForm, 2)
        oDT.SetValue("选择", 0, "Y") : oDT.SetValue("物料清单", 0, "P100") : oDT.SetValue("费用代码", 0, "FEE01") : oDT.SetValue("制造费用", 0, 2.5)
        oDT.SetValue("选择", 1, "N") : oDT.SetValue("物料清单", 1, "P200")
        ' The press walks the chosen rows and reports one failure per failed row before the done
        ' box.
        oApp.ClickItem(oForm.UniqueID, "Lock")
        '桩公司中没有 P100 的物料清单: 更新失败的提示一次 (只有选中的行), 然后完毕; 之后的刷新需要公司数据库
        Assert.Equal(2, oApp.MessageBoxes.Count)
        Assert.Equal("制造费用更新完毕!", oApp.MessageBoxes(1))
        ' The refresh after the update needs OleDb, and the exception text is shown on the status
        ' bar with its type name first.
        Assert.StartsWith("System.NotImplementedException: OleDb is not implemented.", oApp.StatusBarText)
        oForm.Close()
    End Sub

    <Fact>
    Public Sub CheSpebAddRowMenuAddsALine()
        ' A new document is made before rows are touched; typing into the first matrix cell and
        ' then the row menu must leave two rows.
        Dim oApp = App(), oForm = OpenScreen("CHE_SPEB")
        oApp.ClickMenu("1282")
        Dim oMatrix As SAPbouiCOM.Matrix = oForm.Items.Item("Matrix").Specific
        oMatrix.Columns.Item("ChePrj").Cells.Item(1).Specific.Value = "外观"
        oApp.ClickMenu("1292")
        Assert.Equal(2, oMatrix.RowCount)
        oForm.Close()
    End Sub

    <Fact>
    Public Sub CheSpebDropsTheEmptyLastRowBeforeAdding()
        Dim oApp = App(), oForm = OpenScreen("CHE_SPEB")
        oApp.ClickMenu("1282")
        ' Each value typed into the last row makes the screen append a fresh empty row, so two
        ' typed rows give three rows.
        oApp.TypeValue(oForm.UniqueID, "Matrix", "外观", 1, "ChePrj")
        oApp.TypeValue(oForm.UniqueID, "Matrix", "尺寸", 2, "ChePrj")
        Dim oMatrix As SAPbouiCOM.Matrix = oForm.Items.Item("Matrix").Specific
        Assert.Equal(3, oMatrix.RowCount)
        ' False means the add press was not let through; before refusing, the handler has already
        ' dropped the empty trailing row (3 to 2).
        Assert.False(oApp.ClickItem(oForm.UniqueID, "1"))
        Assert.Equal(2, oMatrix.RowCount)
        ' The add itself ends on the status bar naming the SJ_CHESPEB object it could not add.
        Assert.Equal("The company database is not available here: adding SJ_CHESPEB needs it.", oApp.StatusBarText)
        oForm.Close()
    End Sub

    <Fact>
    Public Sub InspSumsTheChosenRows()
        Dim oApp = App(), oForm = OpenScreen("MMS_INSP")
        ' Row 0 is chosen with 100 and row 1 unchosen with 50; typing 120 into row 0 must make
        ' PaySum 120, not 170, so unchosen rows stay out of the total.
        Dim oDT = Grid(oForm, 2)
        oDT.SetValue("选择", 0, "Y") : oDT.SetValue("出货总额", 0, 100)
        oDT.SetValue("选择", 1, "N") : oDT.SetValue("出货总额", 1, 50)
        ' Grid rows here are 0-based, unlike matrix rows, which start at 1.
        oApp.TypeValue(oForm.UniqueID, "Grid", "120", 0, "出货总额")
        Assert.Equal(120.0, CDbl(oForm.Items.Item("PaySum").Specific.String))
        ' Find queries the company database through OleDb, which is reported on the status bar.
        oApp.ClickItem(oForm.UniqueID, "Find")
        Assert.StartsWith("System.NotImplementedException: OleDb is not implemented.", oApp.StatusBarText)
        oForm.Close()
    End Sub

    <Fact>
    Public Sub OpchCopyNeedsTheSupplierAndOpensThePicker()
        Dim oApp = App(), oForm = OpenScreen("MMS_OPCH")
        ' Without a supplier code the copy is refused and no picker opens.
        oApp.ClickItem(oForm.UniqueID, "Copy")
        Assert.Equal("先选择供应商代码!", oApp.StatusBarText)
        oApp.TypeValue(oForm.UniqueID, "CardCode", "V1001")
        oApp.ClickItem(oForm.UniqueID, "Copy")
        ' Once a supplier is set, the picker becomes the active form and is handed the supplier
        ' code from the parent.
        Dim oPick = oApp.Forms.ActiveForm
        Assert.Equal("MMS_LOPCH", oPick.TypeEx)
        Assert.Equal("V1001", oPick.Items.Item("CardCode").Specific.String)
        oPick.Close()
        oForm.Close()
    End Sub

    <Fact>
    Public Sub LopchSelectNeedsARowAndCloseUnlinks()
        Dim oApp = App(), oForm = OpenScreen("MMS_OPCH")
        oApp.TypeValue(oForm.UniqueID, "CardCode", "V1002")
        oApp.ClickItem(oForm.UniqueID, "Copy")
        Dim oPick = oApp.Forms.ActiveForm
        ' Select with no chosen grid row is refused before any copying.
        oApp.ClickItem(oPick.UniqueID, "Select")
        Assert.Equal("请选择数据!", oApp.StatusBarText)
        oApp.ClickItem(oPick.UniqueID, "DataLoad")
        Assert.StartsWith("System.NotImplementedException: OleDb is not implemented.", oApp.StatusBarText)
        ' Closing the picker must remove the parent's entry in Form_ModuleHas, which links a
        ' parent form to the picker it opened.
        oApp.CloseForm(oPick.UniqueID)
        Assert.False(GlobalObject.Form_ModuleHas.ContainsKey(oForm.UniqueID))
        oForm.Close()
    End Sub

    <Fact>
    Public Sub MhsSplitNeedsOkModeAndChecksTheTotal()
        Dim oApp = App(), oForm = OpenScreen("MMS_MHS")
        ' The split picker opens only in OK mode, so the first double-click is refused.
        oApp.DoubleClickItem(oForm.UniqueID, "Mat1", 1, "ManHour")
        Assert.Equal("请在确定模式下执行此操作!", oApp.StatusBarText)
        oApp.ClickMenu("1292")
        ' The row needs an employee, hours and a date before the picker can be opened from it.
        oApp.TypeValue(oForm.UniqueID, "Mat1", "12", 1, "EmpCode")
        oApp.TypeValue(oForm.UniqueID, "Mat1", "7.5", 1, "ManHour")
        oApp.TypeValue(oForm.UniqueID, "UserDate", "2024-01-05")
        oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
        oApp.DoubleClickItem(oForm.UniqueID, "Mat1", 1, "ManHour")
        Dim oPick = oApp.Forms.ActiveForm
        Assert.Equal("MMS_LMHS", oPick.TypeEx)
        ' The picker's Qty is filled from the hours of the row that was double-clicked.
        Assert.Equal(7.5, CDbl(oPick.Items.Item("Qty").Specific.String))
        oPick.Close()
        oForm.Close()
    End Sub
    '批次选择窗体: 父窗体在确定模式下双击明细行的数量打开;
    '双击分配数量带出本行可分配数; 超出可分配数量的行被拒绝
    Private Sub BatchPicker(ByVal sParent As String, ByVal sMat As String, ByVal sCol As String, ByVal sClass As String, ByVal ParamArray sCombos() As String)
        ' BatchPicker runs the shared flow for every batch picker: pick the parent's combos, add a
        ' row, get refused outside OK mode, then open the picker in OK mode.
        Dim oApp = App(), oParent = OpenScreen(sParent)
        For Each s As String In sCombos '父窗体读取的下拉选择
            ' Each combo argument is "item=value", e.g. "DocType=B" selects value B in combo
            ' DocType.
            oApp.SelectCombo(oParent.UniqueID, s.Split("="c)(0), s.Split("="c)(1))
        Next
        ' Matrix rows are 1-based, so after adding one row the double-clicks below target row 1.
        CType(oParent.Items.Item(sMat).Specific, SAPbouiCOM.Matrix).AddRow(1)
        oApp.DoubleClickItem(oParent.UniqueID, sMat, 1, sCol)
        Assert.Equal("请在确定模式下执行此操作!", oApp.StatusBarText)
        oParent.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
        oApp.DoubleClickItem(oParent.UniqueID, sMat, 1, sCol)
        ' The parent's batch-stock query fails, but the picker still opens and becomes the active
        ' form handed to BatchRows.
        Assert.Contains("OleDb is not implemented.", StatusBarText()) '批次库存由父窗体查公司数据库
        BatchRows(oApp, oApp.Forms.ActiveForm, sClass)
        oParent.Close()
    End Sub

    Private Sub BatchRows(ByVal oApp As SAPbouiCOM.Application, ByVal oForm As SAPbouiCOM.Form, ByVal sClass As String)
        Assert.Equal(sClass, oForm.TypeEx)
        Dim oDT = oForm.DataSources.DataTables.Item("DataTable")
        ' The parent's query normally defines these result columns; they are added only when the
        ' layout left the table without columns.
        If oDT.Columns.Count = 0 Then '父窗体查询的结果列
            oDT.Columns.Add("批次号", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric) : oDT.Columns.Add("内部批次", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric)
            For Each sCol As String In {"可分配数量", "已分配数量(本单)", "分配数量"}
                oDT.Columns.Add(sCol, SAPbouiCOM.BoFieldsType.ft_Float)
            Next
        End If
        oDT.Rows.Add(2)
        ' Row 0 has 5 available and 1 already allocated on this document; row 1 has only 2
        ' available but asks for 9.
        oDT.SetValue("批次号", 0, "B1") : oDT.SetValue("可分配数量", 0, 5) : oDT.SetValue("已分配数量(本单)", 0, 1)
        oDT.SetValue("批次号", 1, "B2") : oDT.SetValue("可分配数量", 1, 2) : oDT.SetValue("分配数量", 1, 9)
        ' Double-clicking the allocation cell fills in what the row may take: 5 available plus 1
        ' already allocated here gives 6.
        oApp.DoubleClickItem(oForm.UniqueID, "Grid", 0, "分配数量")
        Assert.Equal(6.0, CDbl(oDT.GetValue("分配数量", 0)))
        oApp.ClickItem(oForm.UniqueID, "Select")
        ' Single box, for B2 only: B1's 6 fits within 5 available plus 1 already allocated, while
        ' B2's 9 is over its 2.
        Assert.Equal("批次号【B2】 - 超出可分配数量", oApp.MessageBoxes.Single())
        oForm.Close()
    End Sub

    <Fact>
    Public Sub CropBatchPicker()
        BatchPicker("SJ_CROP", "Mat1", "Quantity", "CROP_LBatch")
    End Sub

    <Fact>
    Public Sub CropShipBatchPicker()
        BatchPicker("SJ_CROP", "Mat1", "ActQty", "CROP_TBatch")
    End Sub

    <Fact>
    Public Sub IssueRequestBatchPicker()
        BatchPicker("SJ_OIGE", "Mat1", "Qty", "OIGE_LBatch")
    End Sub

    <Fact>
    Public Sub ProductionIssueBatchPicker()
        BatchPicker("CALRAVEX_PROM", "Mat", "Quantity", "PROM_LBatch")
    End Sub

    <Fact>
    Public Sub ProductionReturnBatchPicker()
        ' The production return parent must have both combos set before its matrix reacts, so they
        ' are passed through to BatchPicker.
        BatchPicker("CALRAVEX_PROR", "Mat", "Quantity", "PROR_LBatch", "DocType=B", "IsEntity=Y")
    End Sub

    <Fact>
    Public Sub RelatedDeliveryBatchPicker()
        Dim oApp = App()
        '父窗体 SCM_RPRE 每个事件先读公司数据库的设置 (见 RpreReadsTheSettingsBeforeEveryEvent), 打不开选择窗体: 按资源名打开
        BatchRows(oApp, PublicClass.PublicFun.FormCreate(oApp, GetType(Start).Assembly.GetManifestResourceStream("MMS.关联方交货_批次_选择.xml"), GlobalObject.FormCount), "RPRE_LBatch")
    End Sub

    <Fact>
    Public Sub CheckListBatchPicker()
        BatchPicker("SJ_SCHL", "Mat", "Qty", "SCHL_LBatch")
    End Sub
    '客户端自身的窗体 (按窗体类型挂接): 载入时加按钮
    Private Function ClientForm(ByVal sType As String) As SAPbouiCOM.Form
        ' The client form is made by batch XML with FormType set to sType, so the add-on attaches
        ' to it as it does to the real one; only item 2 carries a position, and the rest are given
        ' just an id and a type.
        App().LoadBatchActions("<Application><forms><action type=""add""><form uid=""F" & sType & """ FormType=""" & sType & """ mode=""3""><items><action type=""add"">" &
            "<item uid=""2"" type=""4"" left=""80"" top=""400"" width=""65"" height=""19""/><item uid=""5"" type=""16""/><item uid=""20"" type=""127""/><item uid=""23"" type=""127""/>" &
            "</action></items></form></action></forms></Application>")
        ' The form's unique id is "F" followed by the type, e.g. "F426".
        Return App().Forms.Item("F" & sType)
    End Function

    <Fact>
    Public Sub OutgoingPaymentNeedsTheSupplier()
        Dim oApp = App(), oForm = ClientForm("426")
        ' The add-on must have added a Select button on load, with its own caption.
        Assert.Equal("选择对账", oForm.Items.Item("Select").Specific.Caption)
        oApp.ClickItem(oForm.UniqueID, "Select")
        Assert.Equal("先选择供应商代码!", oApp.StatusBarText)
        oForm.Close()
    End Sub

    <Fact>
    Public Sub IncomingPaymentLooksUpTheCustomerInvoices()
        Dim oApp = App(), oForm = ClientForm("170")
        ' Item 5 holds the business partner code; with it set, the lookup gets as far as the
        ' database query.
        oApp.TypeValue(oForm.UniqueID, "5", "C2001")
        oApp.ClickItem(oForm.UniqueID, "Select")
        Assert.StartsWith("System.NotImplementedException: OleDb is not implemented.", oApp.StatusBarText) '查对账数据需要公司数据库
        oForm.Close()
    End Sub

    <Fact>
    Public Sub StockTransferOpensTheRepairPickerInAddModeOnly()
        Dim oApp = App(), oForm = ClientForm("940")
        ' The repair picker opens only in add mode, so OK mode is tried first and must be refused.
        oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
        oApp.ClickItem(oForm.UniqueID, "Report")
        Assert.Equal("请在添加模式下操作!", oApp.StatusBarText)
        oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE
        oApp.ClickItem(oForm.UniqueID, "Report")
        Dim oPick = oApp.Forms.ActiveForm
        Assert.Equal("MMS_LOWTR", oPick.TypeEx)
        oApp.ClickItem(oPick.UniqueID, "DataLoad")
        Assert.StartsWith("System.NotImplementedException: OleDb is not implemented.", oApp.StatusBarText)
        oPick.Close()
        ' Closing the picker must also drop the stock transfer form's link in Form_ModuleHas.
        Assert.False(GlobalObject.Form_ModuleHas.ContainsKey(oForm.UniqueID))
        oForm.Close()
    End Sub

    '选择列表选中的一行: 列名, 值, 列名, 值...
    Private Function Chosen(ByVal ParamArray sPairs() As String) As SAPbouiCOM.DataTable
        ' Arguments alternate column name and value, so their count must be even; an odd count
        ' would read past the array end at sPairs(i + 1).
        Dim oDT As New SAPbouiCOM.DataTable()
        ' All columns are created first and the one row added afterwards, then the values are set;
        ' for example Chosen("Code", "L1") gives one column Code with row 0 equal to "L1".
        For i As Integer = 0 To sPairs.Length - 1 Step 2
            oDT.Columns.Add(sPairs(i), SAPbouiCOM.BoFieldsType.ft_AlphaNumeric)
        Next
        oDT.Rows.Add(1)
        For i As Integer = 0 To sPairs.Length - 1 Step 2
            oDT.SetValue(sPairs(i), 0, sPairs(i + 1))
        Next
        Return oDT
    End Function

    Private Function Cell(ByVal oForm As SAPbouiCOM.Form, ByVal sMatrix As String, ByVal sCol As String, ByVal iRow As Integer) As String
        ' The row is 1-based like matrix rows, and the displayed String of the cell is returned.
        Return oForm.Items.Item(sMatrix).Specific.Columns.Item(sCol).Cells.Item(iRow).Specific.String
    End Function

    <Fact>
    Public Sub ProjAddsAnEmployeeRowAndNeedsTheProjectCode()
        Dim oApp = App(), oForm = OpenScreen("MMS_PROJ")
        oApp.ClickMenu("1292")
        ' Typing an employee into rows 1 and 2 leaves an empty third row after them.
        oApp.TypeValue(oForm.UniqueID, "Mat1", "7", 1, "EmpCode")
        oApp.TypeValue(oForm.UniqueID, "Mat1", "8", 2, "EmpCode")
        Assert.Equal(3, oForm.Items.Item("Mat1").Specific.RowCount)
        ' The save is refused for the empty project code, and the empty trailing row is removed
        ' during the check, so 2 rows are left.
        Assert.False(oApp.ClickItem(oForm.UniqueID, "1"))
        Assert.Equal("项目代码不能为空!", oApp.StatusBarText)
        Assert.Equal(2, oForm.Items.Item("Mat1").Specific.RowCount)
        oApp.DoubleClickItem(oForm.UniqueID, "Mat1", 1, "SumManHour")
        Assert.Equal("请在确定模式下执行此操作!", oApp.StatusBarText)
        oForm.Close()
    End Sub

    '工时分配选择窗体: 分配合计须等于父窗体的工时, 相等时写入需要公司数据库
    Private Sub HoursPicker(ByVal oApp As SAPbouiCOM.Application, ByVal oPick As SAPbouiCOM.Form, ByVal sClass As String, ByVal sMessage As String)
        ' HoursPicker checks that the allocations in the picker must add up to the parent's hours
        ' before anything is written.
        Assert.Equal(sClass, oPick.TypeEx)
        Dim oDT = oPick.DataSources.DataTables.Item("DataTable")
        oDT.Rows.Add(2)
        ' The allocations 3 and 2.5 add up to 5.5, which differs from the parent's 7.5, so Select
        ' must raise one box.
        oDT.SetValue("分配数量", 0, 3) : oDT.SetValue("分配数量", 1, 2.5)
        oApp.ClickItem(oPick.UniqueID, "Select")
        ' The expected text is passed in because the two pickers word their line break and figures
        ' differently.
        Assert.Equal(sMessage, oApp.MessageBoxes.Single())
        ' Raising row 1 to 4.5 makes 3 + 4.5 = 7.5, equal to the parent's hours, so Select goes on
        ' to write and fails at the database.
        oDT.SetValue("分配数量", 1, 4.5)
        oApp.ClickItem(oPick.UniqueID, "Select")
        Assert.StartsWith("System.NotImplementedException: OleDb is not implemented.", oApp.StatusBarText)
        ' Still a single box: the matching total raised no second mismatch box.
        Assert.Single(oApp.MessageBoxes)
        oPick.Close()
    End Sub

    <Fact>
    Public Sub LprojChecksTheHoursTotal()
        Dim oApp = App(), oForm = OpenScreen("MMS_PROJ")
        oApp.ClickMenu("1292")
        ' SumManHour 7.5 becomes the hours the picker's allocations are compared against.
        oApp.TypeValue(oForm.UniqueID, "Mat1", "7.5", 1, "SumManHour")
        oApp.TypeValue(oForm.UniqueID, "Mat1", "2024-01-01", 1, "StartDate")
        oApp.TypeValue(oForm.UniqueID, "Mat1", "2024-01-31", 1, "EndDate")
        oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
        oApp.DoubleClickItem(oForm.UniqueID, "Mat1", 1, "SumManHour")
        HoursPicker(oApp, oApp.Forms.ActiveForm, "MMS_LPROJ", "当前分配汇总数量为：5.5  " & vbLf & "                                        不等于研发工时 7.5，请修正！")
        ' Closing the picker with Close also removes the parent's entry in Form_ModuleHas.
        Assert.False(GlobalObject.Form_ModuleHas.ContainsKey(oForm.UniqueID))
        oForm.Close()
    End Sub

    <Fact>
    Public Sub LmhsChecksTheHoursTotal()
        Dim oApp = App(), oForm = OpenScreen("MMS_MHS")
        oApp.ClickMenu("1292")
        ' The 7.5 typed here is the row's hours that the LMHS picker compares against.
        oApp.TypeValue(oForm.UniqueID, "Mat1", "7.5", 1, "ManHour")
        oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
        oApp.DoubleClickItem(oForm.UniqueID, "Mat1", 1, "ManHour")
        HoursPicker(oApp, oApp.Forms.ActiveForm, "MMS_LMHS", "当前分配汇总数量为：7.5  " & vbCrLf & "                                        不等于研发工时 5.5，请修正！")
        oForm.Close()
    End Sub

    '物流合同与报价: 选择的线路填入本行并留一空行; 关闭单据须在确定模式
    Private Sub LogisticsLines(ByVal sClass As String)
        Dim oApp = App(), oForm = OpenScreen(sClass)
        oApp.ClickMenu("1281") : oApp.ClickMenu("1282") '新单据: 一空行
        ' The status bar is cleared so the assertion further down sees only messages raised by the
        ' choose-from-list handling.
        oApp.SetStatusBarMessage("")
        ' Choosing a route fills that row from the chosen data (province, city, country from the
        ' U_ columns) and appends an empty row after it.
        oApp.ChooseFromList(oForm.UniqueID, "Mat", Chosen("Code", "L1", "U_LodsProv", "广东", "U_LodsCity", "深圳", "U_LodsCont", "CN"), 1, "LomkCode")
        oApp.ChooseFromList(oForm.UniqueID, "Mat", Chosen("Code", "L2", "U_LodsProv", "江苏", "U_LodsCity", "苏州", "U_LodsCont", "CN"), 2, "LomkCode")
        ' Two choices on rows 1 and 2 give three rows; City in row 1 comes from U_LodsCity.
        Assert.Equal(3, oForm.Items.Item("Mat").Specific.RowCount)
        Assert.Equal("深圳", Cell(oForm, "Mat", "City", 1))
        Assert.Equal("L2", Cell(oForm, "Mat", "LomkCode", 2))
        Assert.Equal("", oApp.StatusBarText) '整理行不越界
        ' Typing a route code into the empty last row also appends an empty row, giving 4.
        oApp.TypeValue(oForm.UniqueID, "Mat", "L3", 3, "LomkCode") '录入线路代码: 再留一空行
        Assert.Equal(4, oForm.Items.Item("Mat").Specific.RowCount)
        ' This menu is refused while the document is not in OK mode.
        oApp.ClickMenu("1286")
        Assert.Equal("请在确定模式下操作!", oApp.StatusBarText)
        oForm.Close()
    End Sub

    <Fact>
    Public Sub LocoFillsTheChosenRoutes()
        LogisticsLines("HJU_LOCO")
    End Sub

    <Fact>
    Public Sub LokdFillsTheChosenRoutes()
        LogisticsLines("HJU_LOKD")
    End Sub

    <Fact>
    Public Sub Qc0FillsTheChosenItemAndCopiesInOkModeOnly()
        Dim oApp = App(), oForm = OpenScreen("RL_QC0")
        oApp.ClickMenu("1292")
        ' The chosen item fills the code, name, inspection type and key flag of that row and adds
        ' an empty row after it.
        oApp.ChooseFromList(oForm.UniqueID, "Mat1", Chosen("Code", "P1", "Name", "外观", "U_InspeType", "A", "U_IsKeyPro", "Y"), 1, "DetePro")
        oApp.ChooseFromList(oForm.UniqueID, "Mat1", Chosen("Code", "P2", "Name", "尺寸", "U_InspeType", "B", "U_IsKeyPro", "N"), 2, "DetePro")
        Dim oMatrix As SAPbouiCOM.Matrix = oForm.Items.Item("Mat1").Specific
        Assert.Equal(3, oMatrix.RowCount)
        Assert.Equal("尺寸", Cell(oForm, "Mat1", "DeteName", 2))
        ' U_IsKeyPro "Y" checks the box and "N" leaves it clear.
        Assert.True(oMatrix.Columns.Item("IsKeyPro").Cells.Item(1).Specific.Checked)
        Assert.False(oMatrix.Columns.Item("IsKeyPro").Cells.Item(2).Specific.Checked)
        ' Copy is allowed only in OK mode, and the new document is not in it.
        oApp.ClickItem(oForm.UniqueID, "Copy")
        Assert.Equal("请在确定模式下进行此操作!", oApp.StatusBarText)
        oForm.Close()
    End Sub

    <Fact>
    Public Sub TracSwitchesPanesAndSwallowsTheQueryFailure()
        Dim oApp = App(), oForm = OpenScreen("MMS_TRAC")
        ' The link items switch the pane level: hl3 to 3 and hl2 to 2.
        oApp.ClickItem(oForm.UniqueID, "hl3")
        Assert.Equal(3, oForm.PaneLevel)
        oApp.ClickItem(oForm.UniqueID, "hl2")
        Assert.Equal(2, oForm.PaneLevel)
        ' Item2 is clicked before a document number is typed into SJ_WDOC, so the query has a
        ' value to search with.
        oApp.ClickItem(oForm.UniqueID, "Item2")
        oApp.TypeValue(oForm.UniqueID, "SJ_WDOC", "1001")
        oApp.SetStatusBarMessage("")
        oApp.ClickItem(oForm.UniqueID, "BTN_QRY") '查询失败显示在状态栏
        ' Exact equality shows this screen puts only the exception message on the status bar,
        ' without the type-name prefix other screens show.
        Assert.Equal("OleDb is not implemented.", oApp.StatusBarText)
        oForm.Close()
    End Sub

    <Fact>
    Public Sub FiCostLoadNeedsAPlannedDocumentAndAPeriod()
        Dim oApp = App(), oForm = OpenScreen("FI_COST")
        ' DataLoad checks in order: status must be planned (P), then a period is needed, then the
        ' calculation runs; each call below gets past one more check.
        oApp.ClickItem(oForm.UniqueID, "DataLoad")
        Assert.Equal("只有计划状态的单据才可以进行此操作!", oApp.StatusBarText)
        oApp.SelectCombo(oForm.UniqueID, "Status", "P")
        oApp.ClickItem(oForm.UniqueID, "DataLoad")
        Assert.Equal("请选选择要核算的会计期间，字段 -[期间]!", oApp.StatusBarText)
        oApp.TypeValue(oForm.UniqueID, "PostPerd", "2024-01")
        oApp.ClickItem(oForm.UniqueID, "DataLoad")
        ' The calculation failure is reported with its own prefix.
        Assert.StartsWith("计算失败！", oApp.StatusBarText) '费用计算的存储过程需要公司数据库
        ' Operation is allowed only in OK mode.
        oApp.ClickItem(oForm.UniqueID, "Operation")
        Assert.Equal("请在确定模式下操作!", oApp.StatusBarText)
        oForm.Close()
    End Sub

    <Fact>
    Public Sub FiCostAddModeEmptiesBothGrids()
        Dim oApp = App(), oForm = OpenScreen("FI_COST")
        Dim oMat2 As SAPbouiCOM.Matrix = oForm.Items.Item("Mat2").Specific
        ' One value in row 0 of the @SJ_COST2 source, loaded into Mat2, gives one matrix row to be
        ' cleared.
        oForm.DataSources.DBDataSources.Item("@SJ_COST2").SetValue("U_ItemCode", 0, "A100")
        oMat2.LoadFromDataSource()
        Assert.Equal(1, oMat2.RowCount)
        ' Mat2 must go from 1 to 0 rows.
        oApp.ClickMenu("1282") '添加模式清空两张表
        Assert.Equal(0, oMat2.RowCount)
        oForm.Close()
    End Sub

    '检验记录: 合格/不合格数量互相调整; 复制从打开订单列表, 列表关闭时解除父子关系
    Private Function InspectionRecord(ByVal sClass As String, ByVal sListClass As String) As SAPbouiCOM.Form
        Dim oApp = App(), oForm = OpenScreen(sClass)
        ' With 100 sampled, good 80 and concession 30, the later entries push the totals past the
        ' sample, which the screens must adjust.
        oApp.TypeValue(oForm.UniqueID, "SQty", "100")
        oApp.TypeValue(oForm.UniqueID, "ChkQty", "100")
        oApp.TypeValue(oForm.UniqueID, "GoodQty", "80")
        oApp.TypeValue(oForm.UniqueID, "GoodQty2", "30")
        ' Copy opens the order list, and the link to it sits in Form_ModuleHas only while the list
        ' is open.
        oApp.ClickItem(oForm.UniqueID, "CopyFrom")
        Dim oList = oApp.Forms.ActiveForm
        Assert.Equal(sListClass, oList.TypeEx)
        Assert.True(GlobalObject.Form_ModuleHas.ContainsKey(oForm.UniqueID))
        oApp.CloseForm(oList.UniqueID)
        Assert.False(GlobalObject.Form_ModuleHas.ContainsKey(oForm.UniqueID))
        ' The record form is returned still open, so callers can read its quantities and must
        ' close it.
        Return oForm
    End Function

    Private Function Num(ByVal oForm As SAPbouiCOM.Form, ByVal sItem As String) As Double
        ' Parses the item's displayed String, so a blank field would fail the conversion.
        Return CDbl(oForm.Items.Item(sItem).Specific.String)
    End Function

    <Fact>
    Public Sub OulgCutsTheGoodQuantityBackToTheSample()
        Dim oForm = InspectionRecord("MMS_OULG", "MMS_PRIR")
        ' Good 80 left 20 rejects; concession 30 then made 80 + 30 = 110 > 100, so good was cut to
        ' 100 - 30 - 20 = 50, rate = 50 / 100 = 50, total passed = 50 + 30 = 80.
        Assert.Equal({50.0, 30.0, 20.0, 50.0, 80.0}, {Num(oForm, "GoodQty"), Num(oForm, "GoodQty2"), Num(oForm, "LQty"), Num(oForm, "PassRate"), Num(oForm, "ComQty")})
        Assert.Equal("合格总数量超出了送检数量,已自动调整!", StatusBarText())
        Dim oApp = App()
        oApp.TypeValue(oForm.UniqueID, "GoodQty2", "150") '让步数超出抽检数: 不合格数不为负
        ' Concession 150 is over the sample of 100, so good and rejects both become 0 instead of
        ' negative values.
        Assert.Equal({0.0, 0.0}, {Num(oForm, "GoodQty"), Num(oForm, "LQty")})
        ' Rejects of 120 likewise zero both good and concession.
        oApp.TypeValue(oForm.UniqueID, "LQty", "120") '不合格数超出抽检数: 让步数不为负
        Assert.Equal({0.0, 0.0}, {Num(oForm, "GoodQty"), Num(oForm, "GoodQty2")})
        oForm.Close()
    End Sub

    <Fact>
    Public Sub OulgIgnoresItsEventsWhileTheListIsOpen()
        Dim oApp = App(), oForm = OpenScreen("MMS_OULG")
        oApp.TypeValue(oForm.UniqueID, "SQty", "100")
        oApp.ClickItem(oForm.UniqueID, "CopyFrom")
        ' The rejects are read while the list is open, to compare after the parent gets a new good
        ' quantity.
        Dim oList = oApp.Forms.ActiveForm, sLQty As String = oForm.Items.Item("LQty").Specific.String
        oApp.TypeValue(oForm.UniqueID, "GoodQty", "80") '列表打开时父窗体不重算数量
        Assert.Equal(sLQty, oForm.Items.Item("LQty").Specific.String)
        oApp.CloseForm(oList.UniqueID)
        oForm.Close()
    End Sub

    <Fact>
    Public Sub PrirMovesTheRejectsIntoBothGoodQuantities()
        ' PRIR is also the list class here: its copy opens a form of its own type.
        Dim oApp = App(), oForm = InspectionRecord("MMS_PRIR", "MMS_PRIR")
        ' Rejects 60 with concession 30 leave good = 100 - 30 - 60 = 10, rate 10, total passed =
        ' 10 + 30 = 40.
        oApp.TypeValue(oForm.UniqueID, "LQty", "60")
        Assert.Equal({10.0, 30.0, 10.0, 40.0}, {Num(oForm, "GoodQty"), Num(oForm, "GoodQty2"), Num(oForm, "PassRate"), Num(oForm, "ComQty")})
        ' Rejects are reset to 0 first so the clamp checks start from a known state.
        oApp.TypeValue(oForm.UniqueID, "LQty", "0")
        oApp.TypeValue(oForm.UniqueID, "GoodQty2", "150") '让步数超出抽检数: 不合格数不为负
        Assert.Equal({0.0, 0.0}, {Num(oForm, "GoodQty"), Num(oForm, "LQty")})
        oApp.TypeValue(oForm.UniqueID, "LQty", "120") '不合格数超出抽检数: 让步数不为负
        Assert.Equal({0.0, 0.0}, {Num(oForm, "GoodQty"), Num(oForm, "GoodQty2")})
        oForm.Close()
    End Sub

    <Fact>
    Public Sub PcirTakesTheRejectsFromTheSample()
        Dim oForm = InspectionRecord("RL_PCIR", "RL_PCIR")
        ' Here rejects are sample minus good minus concession: 100 - 80 - 30 = -10, and the rate
        ' is 80 / 100 = 80.
        Assert.Equal({-10.0, 80.0}, {Num(oForm, "LQty"), Num(oForm, "PassRate")})
        oForm.Close()
    End Sub

    '两张采购收货单各开一张检验记录 (如 RL_PRORG 双击行): 各自保存后关闭第一张, 它的父窗体重选的是它记下的行, 不是另一张的
    <Fact>
    Public Sub PcirReselectsTheRowSavedByTheClosingRecord()
        ' Two parent and two record forms are set up side by side, and both parents get DocNum
        ' "1", so only the saved row can tell them apart.
        Dim oApp = App(), oParents As New List(Of SAPbouiCOM.Form), oRecords As New List(Of SAPbouiCOM.Form)
        For i As Integer = 1 To 2
            ' Each parent is a minimal form from batch XML: an add button, a DocNum field and a
            ' Mat1 matrix with one column C.
            oApp.LoadBatchActions("<Application><forms><action type=""add""><form uid=""PCIRP" & i & """ FormType=""PCIRP"" visible=""1""><items><action type=""add"">" &
                "<item uid=""1"" type=""4""/><item uid=""DocNum"" type=""16""/><item uid=""Mat1"" type=""127""><specific><columns><action type=""add""><column uid=""C"" type=""16""/></action></columns></specific></item>" &
                "</action></items></form></action></forms></Application>")
            Dim oParent = oApp.Forms.Item("PCIRP" & i)
            ' Two rows per parent let the assertion tell row 1 from row 2.
            oParent.Items.Item("Mat1").Specific.AddRow(2)
            oParent.Items.Item("DocNum").Specific.String = "1"
            Dim oRecord = PublicClass.PublicFun.FormCreate(oApp, GetType(Start).Assembly.GetManifestResourceStream("MMS.采购检验记录.xml"), GlobalObject.FormCount)
            ' The parent-to-record and record-to-parent links are registered by hand, as the
            ' parent screen would do when it opens a record.
            GlobalObject.Form_ModuleHas.Add(oParent.UniqueID, oRecord.UniqueID)
            GlobalObject.Module_FormModuleHas.Add(oRecord.UniqueID, oParent.UniqueID)
            ' Record 1 keeps row 1 and record 2 keeps row 2; this is the row each must reselect in
            ' its own parent.
            oRecord.Items.Item("PvalRow").Specific.String = CStr(i)
            oParents.Add(oParent) : oRecords.Add(oRecord)
        Next
        For Each oRecord In oRecords
            ' Each add is pressed so each record saves its row before the add fails.
            oApp.ClickItem(oRecord.UniqueID, "1") '添加需要公司数据库, 行号在按下前已记下
        Next
        oApp.CloseForm(oRecords(0).UniqueID)
        Dim oMat As SAPbouiCOM.Matrix = oParents(0).Items.Item("Mat1").Specific
        ' Closing record 1 selects row 1 of its own parent, not row 2 from the other record.
        Assert.Equal({True, False}, {oMat.IsRowSelected(1), oMat.IsRowSelected(2)})
        oApp.CloseForm(oRecords(1).UniqueID)
        For Each oParent In oParents
            oParent.Close()
        Next
    End Sub

    '检验项目矩阵的方向键: 首列 (数据) 按左、末列 (备注) 按右在按键前取消
    <Fact>
    Public Sub PcirLeftOnTheFirstColumnAndRightOnTheLastAreCancelled()
        Dim oApp = App(), oForm = OpenScreen("RL_PCIR")
        Dim oMat As SAPbouiCOM.Matrix = oForm.Items.Item("Mat1").Specific
        oMat.AddRow(1)
        oApp.ClickItem(oForm.UniqueID, "Mat1", 1, "Data")
        ' Key 37 (left) in the first column is refused, shown by the False return.
        Assert.False(oApp.PressKey(oForm.UniqueID, "Mat1", 37, 1, "Data"))
        oApp.ClickItem(oForm.UniqueID, "Mat1", 1, "Remark")
        ' Key 39 (right) in the last column is refused the same way.
        Assert.False(oApp.PressKey(oForm.UniqueID, "Mat1", 39, 1, "Remark"))
        oForm.Close()
    End Sub

    <Fact>
    Public Sub PrdcCopyNeedsTheInspectionType()
        Dim oApp = App(), oForm = OpenScreen("MMS_PRDC")
        ' Without an inspection type the copy is refused and the screen stays active with no list
        ' opened.
        oApp.ClickItem(oForm.UniqueID, "CopyFrom")
        Assert.Equal("请选择检验类型！ ", oApp.StatusBarText)
        Assert.Same(oForm, oApp.Forms.ActiveForm)
        oApp.SelectCombo(oForm.UniqueID, "Status", "O")
        ' The double-click on the check quantity is refused outside OK mode.
        oApp.DoubleClickItem(oForm.UniqueID, "Mat1", 1, "ChkQty")
        Assert.Equal("请在确定模式下操作!", oApp.StatusBarText)
        '已存单据：按行号 (LineId) 查检验记录
        oForm.Items.Item("Mat1").Specific.AddRow(1)
        oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
        ' On a saved row the lookup reaches the database query.
        oApp.DoubleClickItem(oForm.UniqueID, "Mat1", 1, "ChkQty")
        Assert.StartsWith("System.NotImplementedException: OleDb is not implemented.", StatusBarText())
        oForm.Close()
    End Sub

    '工单送检的复制从: 类型 A 生产订单清单, C 自制检验清单; 选择须有选中行, 查询需要公司数据库, 关闭解除关联
    Private Sub InspectionListPicker(ByVal sType As String, ByVal sClass As String, ByVal sCopyFailed As String)
        Dim oApp = App(), oForm = OpenScreen("MMS_PRDC")
        ' The Type combo decides which list opens: A and C each lead to their own class.
        oApp.SelectCombo(oForm.UniqueID, "Type", sType)
        oApp.ClickItem(oForm.UniqueID, "CopyFrom")
        Dim oPick = oApp.Forms.ActiveForm
        Assert.Equal(sClass, oPick.TypeEx)
        oApp.ClickItem(oPick.UniqueID, "Select")
        Assert.Equal("请选择数据!", oApp.StatusBarText)
        oApp.ClickItem(oPick.UniqueID, "DataLoad")
        Assert.StartsWith("System.NotImplementedException: OleDb is not implemented.", oApp.StatusBarText)
        Dim oDT = oPick.DataSources.DataTables.Item("DataTable") '复制选中行到父窗体失败时报告
        ' Columns are added only when the layout has none, so the grid can show one selected row
        ' for Select to copy.
        If oDT.Columns.Count = 0 Then oDT.Columns.Add("生产订单", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric)
        oDT.Rows.Add(1)
        oPick.Items.Item("Grid").Specific.DataTable = oDT
        ' Selecting grid row 0 gets past the empty-selection check, so Select moves on to the copy
        ' and fails there.
        oPick.Items.Item("Grid").Specific.Rows.SelectedRows.Add(0)
        oApp.SetStatusBarMessage("")
        oApp.ClickItem(oPick.UniqueID, "Select")
        ' The failure text differs by list: the A list shows the exception text from "System.",
        ' the C list its own prefix.
        Assert.StartsWith(sCopyFailed, oApp.StatusBarText)
        Assert.DoesNotContain("Mat2", oApp.StatusBarText) '父窗体的第二个矩阵在布局中
        oApp.CloseForm(oPick.UniqueID)
        Assert.False(GlobalObject.Form_ModuleHas.ContainsKey(oForm.UniqueID))
        oForm.Close()
    End Sub

    <Fact>
    Public Sub PrdcProductionOrderPicker()
        ' A opens the production order list.
        InspectionListPicker("A", "MMS_PRDC_PU", "System.")
    End Sub

    <Fact>
    Public Sub PrdcOwnInspectionPicker()
        ' C opens the own-made inspection list.
        InspectionListPicker("C", "MMS_PRDC_ZZ", "选择失败 ex - ")
    End Sub

    <Fact>
    Public Sub PrormCopyPassesTheSupplierAndTypeToThePicker()
        Dim oApp = App(), oForm = OpenScreen("RL_PRORG")
        oApp.SelectCombo(oForm.UniqueID, "DocType", "B")
        ' With DocType B and no supplier, the copy is refused.
        oApp.ClickItem(oForm.UniqueID, "CopyFrom")
        Assert.Equal("请选择供应商!", oApp.StatusBarText)
        oApp.TypeValue(oForm.UniqueID, "CardCode", "V2001")
        oApp.ClickItem(oForm.UniqueID, "CopyFrom")
        Dim oPick = oApp.Forms.ActiveForm
        Assert.Equal("RL_PRORG1", oPick.TypeEx)
        ' The picker gets the supplier, the parent's DocType and a Type of "S" set by the parent.
        Assert.Equal({"V2001", "B", "S"}, {oPick.Items.Item("CardCode").Specific.String, oPick.Items.Item("DocType").Specific.Selected.Value, oPick.Items.Item("Type").Specific.Selected.Value})
        oPick.Close()
        '已存单据的行：按行号 (LineId) 查批次设定
        oForm.Items.Item("Mat1").Specific.AddRow(1)
        ' A check quantity on the saved row is needed before the double-click looks up the batch
        ' settings.
        oApp.TypeValue(oForm.UniqueID, "Mat1", "5", 1, "ChkQty")
        oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
        oApp.SetStatusBarMessage("")
        oApp.DoubleClickItem(oForm.UniqueID, "Mat1", 1, "ChkQty")
        Assert.StartsWith("System.NotImplementedException: OleDb is not implemented.", StatusBarText())
        oForm.Close()
    End Sub

    <Fact>
    Public Sub Prorg1NeedsTheSupplier()
        Dim oApp = App(), oForm = OpenScreen("RL_PRORG")
        oApp.TypeValue(oForm.UniqueID, "CardCode", "V2002")
        oApp.SelectCombo(oForm.UniqueID, "DocType", "A")
        oApp.ClickItem(oForm.UniqueID, "CopyFrom")
        Dim oPick = oApp.Forms.ActiveForm
        ' Clearing the picker's code tests its own checks, which run before any query.
        oApp.TypeValue(oPick.UniqueID, "CardCode", "")
        oApp.ClickItem(oPick.UniqueID, "Select")
        Assert.Equal("客户编码不能为空，请重新查询数据！", oApp.StatusBarText)
        oApp.ClickItem(oPick.UniqueID, "DataLoad")
        ' DataLoad needs a customer code or part of a name before it queries.
        Assert.Equal("请录入要查询的客户编码或者包含的客户名称！", oApp.StatusBarText)
        oApp.CloseForm(oPick.UniqueID)
        Assert.False(GlobalObject.Form_ModuleHas.ContainsKey(oForm.UniqueID))
        oForm.Close()
    End Sub

    '关联方收货及其选择窗体: 每个事件先读公司数据库的设置, 没有公司数据库时由路由报告在状态栏
    <Fact>
    Public Sub RpreReadsTheSettingsBeforeEveryEvent()
        Dim oApp = App(), oForm = OpenScreen("SCM_RPRE")
        oApp.SetStatusBarMessage("")
        oApp.ClickItem(oForm.UniqueID, "CopyFrom")
        ' The settings read fails before the copy handler runs, so the exact OleDb message is on
        ' the status bar.
        Assert.Equal("OleDb is not implemented.", oApp.StatusBarText)
        ' No picker opens, so the parent stays active.
        Assert.Same(oForm, oApp.Forms.ActiveForm)
        oForm.Close()
    End Sub

    <Fact>
    Public Sub Rpre1ReadsTheCompanyBeforeEveryEvent()
        Dim oApp = App()
        Dim oPick = PublicClass.PublicFun.FormCreate(oApp, GetType(Start).Assembly.GetManifestResourceStream("MMS.关联方收货_1.xml"), GlobalObject.FormCount)
        ' ClassOf must map the new form's id to a handler of type SCM_RPRE_1, so that layout's
        ' events reach that class.
        Assert.Equal("SCM_RPRE_1", ClassOf(oPick.UniqueID).GetType().Name)
        oApp.SetStatusBarMessage("")
        oApp.ClickItem(oPick.UniqueID, "Select")
        ' Select fails at the company read before its own logic, with the bare OleDb message.
        Assert.Equal("OleDb is not implemented.", oApp.StatusBarText)
        oPick.Close()
    End Sub
End Class
