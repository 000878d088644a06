Imports PublicClass

Namespace MMS
Public Class SJ_OIGE : Inherits BaseForm
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim i As Integer
        Dim oForm As SAPbouiCOM.Form
        Dim oMat As SAPbouiCOM.Matrix
        Dim ErrNum As Integer
        Dim strSql As String
        Dim strMessage As String
        Dim DocRows As DataRow()
        Dim FormlineID As String = ""

        ' oForm and oMat are taken before the event type is checked, so every item event assumes
        ' the form has a "Mat1" matrix.
        oForm = SboApplication.Forms.Item(FormUID)
        oMat = oForm.Items.Item("Mat1").Specific
        ' Form_ModuleHas maps this form's UID to an open batch-selection form. While one is open,
        ' the event is cancelled and that child form is brought to the front. The Select Case
        ' below still runs for this event.
        If Form_ModuleHas.ContainsKey(pVal.FormUID) = True Then
            BubbleEvent = False
            SboApplication.Forms.Item(Form_ModuleHas(pVal.FormUID).ToString).Select()
        End If

        Select Case pVal.EventType
            Case SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK
                ' Runs only after a double-click on a Qty cell of the detail matrix. It opens the
                ' batch-allocation form for that row.
                If pVal.ItemUID = "Mat1" And pVal.ColUID = "Qty" And pVal.BeforeAction = False Then
                    ' Allocation works against the saved record, because the query below reads
                    ' DocEntry and LineId from the database. It is refused while the form has
                    ' unsaved changes or is in Add or Find mode.
                    If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                        SboApplication.SetStatusBarMessage("请在确定模式下执行此操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        BubbleEvent = False
                        Exit Sub
                    End If
                    Dim KeyItemCode As String
                    Dim KeyQty As String
                    Dim HWHsCode As String
                    Dim UDbDataS As SAPbouiCOM.DBDataSource
                    Dim Grid As SAPbouiCOM.Grid
                    Dim DocNo As String
                    Dim sSql As String = ""
                    IsSelectRow = pVal.Row
                    ' The data source is captured from the parent form before oForm is reassigned
                    ' to the child form at the FormCreate call. The later U_WddStatus check
                    ' therefore reads the parent document's status.
                    UDbDataS = oForm.DataSources.DBDataSources.Item("@SJ_OIGE")

                    oMat = oForm.Items.Item("Mat1").Specific
                    ' The row's item, quantity, warehouse and line id are read before the new form
                    ' opens, because oForm stops pointing at the parent once FormCreate returns.
                    KeyItemCode = oMat.Columns.Item("ItemCode").Cells.Item(pVal.Row).Specific.string
                    KeyQty = oMat.Columns.Item("Qty").Cells.Item(pVal.Row).Specific.string
                    HWHsCode = oMat.Columns.Item("WhsCode").Cells.Item(pVal.Row).Specific.string
                    DocNo = oForm.Items.Item("DocEntry").Specific.string
                    FormlineID = oMat.Columns.Item("LineId").Cells.Item(pVal.Row).Specific.string
                    IsSelectRow = pVal.Row
                    ' From here on, oForm is the newly created batch-selection form, built from an
                    ' embedded XML resource. All later Items calls in this branch target that
                    ' form, not the goods-issue request.
                    oForm = PublicFun.FormCreate(SboApplication, Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.发货申请_批次_选择.xml"), FormCount, MMS_INIT.sTitleKeyName)
                    ' Both directions are recorded: parent to child here, and child to parent on
                    ' the next line. The guard at the top of ItemEvent depends on the first map.
                    ' Adding a key that is already present would throw, which the guard prevents
                    ' while the child form stays registered.
                    Form_ModuleHas.Add(pVal.FormUID, oForm.UniqueID)
                    Module_FormModuleHas.Add(oForm.UniqueID, pVal.FormUID)
                    Grid = oForm.Items.Item("Grid").Specific
                    ' The child form's header fields carry the parent line's key values. Its own
                    ' handlers can then find the SJ_BatchSelect rows for this DocEntry and LineId.
                    oForm.Items.Item("ItemCode").Specific.string = KeyItemCode
                    oForm.Items.Item("Quantity").Specific.string = KeyQty
                    oForm.Items.Item("DocEntry").Specific.string = DocNo
                    oForm.Items.Item("LineId").Specific.string = FormlineID
                    oForm.Items.Item("WhsCode").Specific.string = HWHsCode
                    oForm.Freeze(True)

                    ' The query lists the item's batches that have positive stock in the chosen
                    ' warehouse. t4 totals the allocations from every document whose DocStatus is
                    ' 'Y'. t5 is this document line's own allocation. Example: stock 100 and
                    ' allocations of 30 in total, 10 of them on this line, give 已分配数量(所有)=30,
                    ' 已分配数量(本单)=10, 可分配数量=70, and the editable 分配数量 starts at 10.
                    sSql = "select t1.MnfDate 制造日期,t1.SysNumber 内部批次,t1.DistNumber 批次号
                                        , t1.ItemCode 物料代码,t3.U_ItemGG 物料规格 --,t1.U_TCardCode 锁定客户代码
                                        --,t1.U_TCardName 锁定客户,t1.U_WhsName 仓库名称,t1.U_SlpName 业务员
                                        ,t2.Quantity 数量
                                        , t4.Quantity  [已分配数量(所有)] , Isnull(t5.Quantity,0) [已分配数量(本单)], Isnull(t2.Quantity,0) - Isnull(t4.Quantity,0) 可分配数量
                                        , Isnull(t5.Quantity,0) 分配数量
                                        from OBTN t1 left join OBTQ t2 on t1.SysNumber = t2.SysNumber and t1.ItemCode = t2.ItemCode
                                        left join OITM t3 on t1.ItemCode = t3.ItemCode  
		                                left join  (
                                                    select ItemCode,SysNumber , Sum(Quantity)  Quantity
											        from SJ_BatchSelect t1 
                                                    where Isnull(DocStatus,'N') = 'Y'
											        group by ItemCode,SysNumber  
                                                ) t4 on t1.ItemCode = t4.ItemCode and t1.SysNumber = t4.SysNumber  
								        left join (
                                                    select ItemCode, SysNumber,Quantity from SJ_BatchSelect 
                                                    where DocEntry = '" & SqlValue(DocNo) & "' 
                                                    and LineId = '" & SqlValue(FormlineID) & "' and Isnull(DocStatus,'N') = 'Y' and DocType = 'SJ_OIGE'
                                                ) t5 on t1.ItemCode = t5.ItemCode and t1.SysNumber = t5.SysNumber       
                                        left join OWHS t6 on t2.WhsCode = t6.WhsCode                                   
                                    where t1.ItemCode = '" & SqlValue(KeyItemCode) & "' and t2.Quantity > 0  and t2.WhsCode = '" & SqlValue(HWHsCode) & "'
                                    order by t1.MnfDate, t1.SysNumber "

                    ' The query runs once through Get_DataRow only to test whether any batch
                    ' exists. The grid is then filled by running the same SQL again through the
                    ' form's DataTable.
                    Dim RecordSet As DataRow() = PublicFun.Get_DataRow(sSql, Connection, "")
                    If RecordSet.Length > 0 Then
                        oForm.Freeze(True)
                        Grid = oForm.Items.Item("Grid").Specific
                        oForm.DataSources.DataTables.Item("DataTable")
                        oForm.DataSources.DataTables.Item(0).ExecuteQuery(sSql)
                        Grid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                        ' Linked object type "4" gives the item column a link arrow to the item
                        ' master record.
                        CType(Grid.Columns.Item("物料代码"), Object).LinkedObjectType = "4"
                        For iCol As Integer = 0 To Grid.Columns.Count - 1
                            Grid.Columns.Item(iCol).TitleObject.Sortable = True
                        Next
                        Grid.Columns.Item("可分配数量").Editable = False
                        Grid.Columns.Item("物料规格").Editable = False
                        Grid.Columns.Item("制造日期").Editable = False
                        ' A width of 0 hides the internal batch number from the user. The column
                        ' stays in the DataTable, so code that reads the grid can still use it.
                        Grid.Columns.Item("内部批次").Width = 0

                        Grid.Columns.Item("物料代码").Editable = False
                        Grid.Columns.Item("数量").Editable = False
                        Grid.Columns.Item("批次号").Editable = False
                        Grid.Columns.Item("内部批次").Editable = False

                        Grid.Columns.Item("已分配数量(所有)").Editable = False
                        Grid.Columns.Item("已分配数量(本单)").Editable = False

                        ' SumType auto shows a running total under the allocation column. The user
                        ' can compare it with the requested line quantity.
                        CType(Grid.Columns.Item("分配数量"), Object).ColumnSetting.SumType = SAPbouiCOM.BoColumnSumType.bst_Auto

                        ' UDbDataS still belongs to the parent form. Allocation is editable, and
                        ' the Select button visible, only while the request is in status 'R'. In
                        ' any other status the grid is view-only.
                        If Trim(UDbDataS.GetValue("U_WddStatus", 0)) <> "R" Then
                            Grid.Columns.Item("分配数量").Editable = False
                            oForm.Items.Item("Select").Visible = False
                        End If
                        oForm.Freeze(False)
                    Else
                        ' When no batch has stock, the grid is bound and cleared, so the child
                        ' form opens empty rather than with stale data.
                        SboApplication.SetStatusBarMessage("无批次数量", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        Grid = oForm.Items.Item("Grid").Specific
                        Grid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                        Grid.DataTable.Clear()
                    End If
                    oForm.Freeze(False)
                End If
            Case SAPbouiCOM.BoEventTypes.et_CLICK
                If pVal.BeforeAction = False Then
                    ' "F1" switches back to the first pane. F3 and F4 below use panes 3 and 4.
                    If pVal.ItemUID = "F1" Then
                        oForm.PaneLevel = 1
                    ElseIf pVal.BeforeAction = False AndAlso pVal.ItemUID = "AppDoc" Then
                        If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                            SboApplication.SetStatusBarMessage("请在确定模式下执行此操作！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        End If
                        Dim UsName As String = SboApplication.Company.UserName
                        ' The user passes only if OUSR has a row for this user code with U_AppIG =
                        ' 'Y'. Zero rows means no permission.
                        Dim AppSql As String = "select USER_CODE  from OUSR where USER_CODE = '" & SqlValue(UsName) & "' and Isnull(U_AppIG,'')  = 'Y'"
                        RecordSet = PublicFun.Get_DataRow(AppSql, Connection, "")
                        If RecordSet.Count = 0 Then
                            SboApplication.MessageBox("当前用户没有执行权限！", 1, "Ok", "", "")
                            Exit Sub
                        End If

                        If oForm.Items.Item("Type").Specific.string = "" Then
                            SboApplication.SetStatusBarMessage("请维护发货类型！", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            BubbleEvent = False
                            oForm.Freeze(False)
                            Exit Sub
                        End If

                        If PublicFun.Set_MsgBox(SboApplication, SBOLanguage, "是否确认当前收货内容，
                                        并批准确认?", "Whether To close selected order?", "是", "否", "Yes", "No") = True Then
                        Else
                            BubbleEvent = False
                            Exit Sub
                        End If

                        ' The clicks on "WL_XL" and on "1" with the form forced into Update mode
                        ' are simulated UI actions. They save the form through the UI before the
                        ' status is changed directly in SQL.
                        oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                        oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                        oForm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)

                        oForm.Items.Item("Type").Enabled = False
                        oForm.Items.Item("Remark").Enabled = False
                        oForm.Items.Item("Mat1").Enabled = False
                        ' The status goes to 'Y' by a direct SQL update, which bypasses the form's
                        ' data source.
                        Dim sSql As String = " update [@SJ_OIGE] set U_WddStatus = 'Y' where DocEntry = '" & SqlValue(oForm.Items.Item("DocEntry").Specific.string) & "'" & vbLf
                        PublicFun.Get_DataRow(sSql, Connection, "")
                        ' Menu 1304 is activated after the SQL update so the form shows the status
                        ' written to the database. FormDataEvent then hides or shows the action
                        ' buttons to match.
                        SboApplication.ActivateMenuItem("1304")
                        oForm.Freeze(False)
                        SboApplication.MessageBox("确认完毕!", 1, "确认", "", "")
                    ElseIf pVal.BeforeAction = False AndAlso pVal.ItemUID = "UnApp" Then
                        If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                            SboApplication.SetStatusBarMessage("请在确定模式下执行此操作！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        End If
                        Dim UsName As String = SboApplication.Company.UserName
                        Dim sSql As String = "select USER_CODE  from OUSR where USER_CODE = '" & SqlValue(UsName) & "' and Isnull(U_AppIG,'')  = 'Y'"
                        RecordSet = PublicFun.Get_DataRow(sSql, Connection, "")
                        If RecordSet.Count = 0 Then
                            SboApplication.MessageBox("当前用户没有执行权限！", 1, "Ok", "", "")
                            Exit Sub
                        End If

                        ' Reading the status from the table rather than the data source stops a
                        ' stale form from un-approving a document that another session has already
                        ' changed.
                        sSql = "select 1  from [@SJ_OIGE] where U_WddStatus = 'Y' and docentry = '" & SqlValue(Trim(oForm.Items.Item("DocEntry").Specific.string)) & "'"
                        RecordSet = PublicFun.Get_DataRow(sSql, Connection, "")
                        If RecordSet.Count = 0 Then
                            SboApplication.MessageBox("仅在批准状态下才可以反审核单据！", 1, "Ok", "", "")
                            Exit Sub
                        End If

                        oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                        sSql = " update [@SJ_OIGE] set U_WddStatus = 'R' where DocEntry = '" & SqlValue(oForm.Items.Item("DocEntry").Specific.string) & "'" & vbLf
                        PublicFun.Get_DataRow(sSql, Connection, "")
                        SboApplication.ActivateMenuItem("1304")
                        oForm.Freeze(False)
                        SboApplication.MessageBox("反审核确认完毕!", 1, "确认", "", "")
                    ElseIf pVal.ItemUID = "F3" Then
                        If Trim(oForm.Items.Item("DocEntry").Specific.string) <> "" Then
                            oForm.Freeze(True)
                            oForm.PaneLevel = 3
                            Dim RecordSet As DataRow()
                            Dim Grid As SAPbouiCOM.Grid
                            Dim REQ_Select As String

                            ' The subquery t1 sums U_Qty per line of this document. t2 sums the
                            ' SJ_BatchSelect quantities for the same DocEntry, LineId and item,
                            ' with no DocStatus filter. Example: a line asking for 50 with batches
                            ' of 25 and 15 allocated shows 已分配数量 40 and 差异 10. A line with no
                            ' allocation shows 0 and its full quantity.
                            REQ_Select = "
                                        select t1.LineId 行号,t1.U_ItemCode 物料代码,t1.U_Qty 发料数量,Isnull(t2.Quantity,0) 已分配数量,t1.U_Qty - Isnull(t2.Quantity,0) 差异
                                        from
	                                        (select t1.DocEntry ,t2.LineId  ,t2.U_ItemCode ,Sum(t2.U_Qty)  U_Qty
	                                        from  [@SJ_OIGE] t1 left join [@SJ_OIGE1] t2 on t1.DocEntry = t2.DocEntry 
	                                        where t1.DocEntry =  '" & SqlValue(oForm.Items.Item("DocEntry").Specific.string) & "' 
	                                        group by t1.DocEntry ,t2.LineId  ,t2.U_ItemCode ) t1 
                                        left join 
	                                        (select t1.DocEntry,t1.LineId,t1.ItemCode,Sum(t1.Quantity)  Quantity
	                                        from SJ_BatchSelect t1
	                                        where DocType='SJ_OIGE' and DocEntry = '" & SqlValue(oForm.Items.Item("DocEntry").Specific.string) & "'  
	                                        group by t1.DocEntry,t1.LineId,t1.ItemCode) t2
                                        on t1.DocEntry = t2.DocEntry and t1.LineId = t2.LineId and t1.U_ItemCode = t2.ItemCode "

                            RecordSet = PublicFun.Get_DataRow(REQ_Select, Connection, "")
                            If RecordSet.Length > 0 Then
                                oForm.Freeze(True)
                                Grid = oForm.Items.Item("Grid3").Specific
                                oForm.DataSources.DataTables.Item("DataTable")
                                oForm.DataSources.DataTables.Item(0).ExecuteQuery(REQ_Select)
                                Grid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                                ' The item column gets a link to the item master, like the batch
                                ' grid on the child form.
                                CType(Grid.Columns.Item("物料代码"), Object).LinkedObjectType = "4"
                                For iCol As Integer = 0 To Grid.Columns.Count - 1
                                    Grid.Columns.Item(iCol).TitleObject.Sortable = True
                                Next
                                oForm.Freeze(False)
                            Else
                                SboApplication.SetStatusBarMessage("无查询数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                Grid = oForm.Items.Item("Grid3").Specific
                                Grid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                                Grid.DataTable.Clear()
                            End If
                            oForm.Freeze(False)
                        Else
                            ' A blank DocEntry means no record is loaded. The pane switch is
                            ' refused.
                            SboApplication.SetStatusBarMessage("请在确定模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                        End If
                    ElseIf pVal.ItemUID = "F4" Then
                        If Trim(oForm.Items.Item("DocEntry").Specific.string) <> "" Then
                            oForm.Freeze(True)
                            oForm.PaneLevel = 4
                            Dim RecordSet As DataRow()
                            Dim Grid As SAPbouiCOM.Grid
                            Dim REQ_Select As String

                            REQ_Select = "
                                         select t1.ItemCode 物料编号,t1.DistNumber 批次 ,t1.Quantity 数量 ,t2.U_WhsCode 仓库代码,t2.U_WhsName 仓库名称
                                            from SJ_BatchSelect t1 left join [@SJ_OIGE1] t2 on t1.DocEntry =t2.DocEntry and t1.LineId = t2.LineId 
	                                        where t1.DocType='SJ_OIGE' and t1.DocEntry =  '" & SqlValue(oForm.Items.Item("DocEntry").Specific.string) & "' "

                            RecordSet = PublicFun.Get_DataRow(REQ_Select, Connection, "")
                            If RecordSet.Length > 0 Then
                                oForm.Freeze(True)
                                Grid = oForm.Items.Item("Grid").Specific
                                oForm.DataSources.DataTables.Item("DataTable")
                                oForm.DataSources.DataTables.Item(0).ExecuteQuery(REQ_Select)
                                Grid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                                CType(Grid.Columns.Item("物料编号"), Object).LinkedObjectType = "4"
                                ' Object type "64" links the warehouse code column to the
                                ' warehouse master record, and "4" links the item column.
                                CType(Grid.Columns.Item("仓库代码"), Object).LinkedObjectType = "64"
                                For iCol As Integer = 0 To Grid.Columns.Count - 1
                                    Grid.Columns.Item(iCol).TitleObject.Sortable = True
                                Next
                                oForm.Freeze(False)
                            Else
                                SboApplication.SetStatusBarMessage("无查询数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                Grid = oForm.Items.Item("Grid").Specific
                                Grid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                                Grid.DataTable.Clear()
                            End If
                            oForm.Freeze(False)
                        Else
                            SboApplication.SetStatusBarMessage("请在确定模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                        End If
                    ElseIf pVal.ItemUID = "DataPostIN" Then    '执行创建发货单
                        ' The guards run in this order: no issue number on screen, status 'Y', the
                        ' U_InCreate right, OK mode, batch quantities fully allocated, and U_ASN
                        ' empty in the database. The last check repeats the first one against the
                        ' table, so a second issue cannot be posted from a form that is out of
                        ' date.
                        If oForm.Items.Item("ASN").Specific.string <> "" Then
                            SboApplication.SetStatusBarMessage("已创建单据，禁止再次创建!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        End If
                        Dim UDbDataS As SAPbouiCOM.DBDataSource
                        UDbDataS = oForm.DataSources.DBDataSources.Item("@SJ_OIGE")
                        If Trim(UDbDataS.GetValue("U_WddStatus", 0)) <> "Y" Then
                            SboApplication.SetStatusBarMessage("单据必须批准，才能执行此操作！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        End If

                        Dim UsName As String = SboApplication.Company.UserName

                        Dim sSql As String = "select USER_CODE  from OUSR where USER_CODE = '" & SqlValue(UsName) & "' and Isnull(U_InCreate,'')  = 'Y'"
                        RecordSet = PublicFun.Get_DataRow(sSql, Connection, "")
                        If RecordSet.Count = 0 Then
                            SboApplication.MessageBox("当前用户没有执行权限！", 1, "Ok", "", "")
                            Exit Sub
                        End If

                        If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                            SboApplication.SetStatusBarMessage("请在确定模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            BubbleEvent = False
                            Exit Sub
                        End If

                        ' Only batch-managed items (ManBtchNum = 'Y') are checked. A row is
                        ' returned when a line's U_Qty differs from U_FPQty. Example: U_Qty 50
                        ' with U_FPQty 40 blocks posting. Items without batch management are never
                        ' blocked here.
                        sSql = "select 1 from [@SJ_OIGE] t0 left join [@SJ_OIGE1] t1 on t0.DocEntry=t1.DocEntry
                                        left join OITM t2 on t1.U_ItemCode=t2.ItemCode 
                                        where t1.U_Qty<>t1.U_FPQty and t2.ManBtchNum = 'Y' and t0.DocEntry='" & SqlValue(Trim(oForm.Items.Item("DocEntry").Specific.String)) & "'"
                        RecordSet = PublicFun.Get_DataRow(sSql, Connection, "")
                        If RecordSet.Count > 0 Then
                            SboApplication.MessageBox("选择分配的批次数量，与发货数量一致才能发货", 1, "Ok", "", "")
                            Exit Sub
                        End If

                        sSql = " select 1 from [@SJ_OIGE] where isnull(U_ASN,'')<>'' and DocEntry='" & SqlValue(oForm.Items.Item("DocEntry").Specific.string) & "'"
                        DocRows = PublicFun.Get_DataRow(sSql, Connection, "")
                        If DocRows.Length > 0 Then
                            SboApplication.MessageBox("不能重复创建发货单！", 1, "Ok", "", "")
                            BubbleEvent = False
                            oForm.Freeze(False)
                            Exit Sub
                        End If

                        Dim BatchSql As String = ""
                        Dim bError As Boolean = True
                        Dim oDoc_IG As SAPbobsCOM.Documents
                        ' PublicFun.SetCompany fills SboCompany, which GetBusinessObject and the
                        ' disconnect below depend on. bError is passed in as True.
                        PublicFun.SetCompany(bError, SboApplication, SboCompany)
                        oDoc_IG = SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oInventoryGenExit)
                        ' One row comes back per detail line. The header columns repeat on each
                        ' row, so the document date and issue type are taken from row 0 only.
                        strSql = "select t1.LineID  发货申请单行号,
                                        t0.DocEntry  发货申请单号,
                                        t0.U_DocDate  发货申请日期, 
                                        isnull(t1.U_WhsName,'')  仓库名称,
                                        isnull(t1.U_WhsCode,'')  仓库编号,
                                        isnull(t1.U_ItemCode,'')  物料编号,
                                        isnull(t0.U_Type,'')  发货类型,
                                        isnull(t1.U_Qty, 0)  出库数量 ,

                                        isnull(t1.U_Depart,'')  部门,
                                        isnull(t1.U_Project,'')  项目,
                                        isnull(t1.U_AcctCode, '')  科目代码 

                                        FROM [@SJ_OIGE] t0 left join [@SJ_OIGE1] t1  On t0.DocEntry=t1.DocEntry 
                                        where  t0.DocEntry= '" & SqlValue(Trim(oForm.Items.Item("DocEntry").Specific.String)) & "'"
                        DocRows = PublicFun.Get_DataRow(strSql, Connection, "")

                        ' If the left join returns no rows, DocRows(0) does not exist. The
                        ' approval and allocation checks above are what normally keep at least one
                        ' line present.
                        oDoc_IG.DocDate = CDate(DocRows(0)("发货申请日期"))
                        oDoc_IG.UserFields.Fields.Item("U_Type").Value = DocRows(0)("发货类型")
                        ' The DI Lines object always edits the current line. Fields are set,
                        ' batches are attached, and then Lines.Add starts the next line. The same
                        ' pattern repeats for BatchNumbers inside the line.
                        For i = 0 To DocRows.Length - 1
                            oDoc_IG.Lines.ItemCode = DocRows(i)("物料编号")
                            oDoc_IG.Lines.Quantity = DocRows(i)("出库数量")
                            oDoc_IG.Lines.WarehouseCode = DocRows(i)("仓库编号")
                            oDoc_IG.Lines.AccountCode = DocRows(i)("科目代码")
                            oDoc_IG.Lines.ProjectCode = DocRows(i)("项目")
                            oDoc_IG.Lines.CostingCode = DocRows(i)("部门")
                            ' The U_Base* user fields point each issue line back to its request
                            ' line. The request's DocEntry is stored as both U_BaseEntry and
                            ' U_BaseNum, with "SJ_OIGE" as the base type.
                            oDoc_IG.Lines.UserFields.Fields.Item("U_BaseEntry").Value = DocRows(i)("发货申请单号").ToString
                            oDoc_IG.Lines.UserFields.Fields.Item("U_BaseLine").Value = DocRows(i)("发货申请单行号").ToString
                            oDoc_IG.Lines.UserFields.Fields.Item("U_BaseNum").Value = DocRows(i)("发货申请单号").ToString
                            oDoc_IG.Lines.UserFields.Fields.Item("U_BaseType").Value = "SJ_OIGE"

                            ' DocEntry and LineId are inserted through CDbl, so they appear as
                            ' unquoted numbers. For example, "12" becomes 12. A non-numeric value
                            ' would throw here. Only rows of type SJ_OIGE are read, and DocStatus
                            ' is not filtered.
                            BatchSql = "select DistNumber as 批次编号,Quantity as 批次数量 from  SJ_BatchSelect where  DocType='SJ_OIGE' and DocEntry=" & CDbl(DocRows(i)("发货申请单号")) & " and LineId=" & CDbl(DocRows(i)("发货申请单行号")) & " and ItemCode='" & SqlValue(DocRows(i)("物料编号")) & "'  "
                            Dim RecordSet_Batch As DataRow() = PublicFun.Get_DataRow(BatchSql, Connection, "")
                            ' A line with no allocation rows gets no batch numbers. For
                            ' batch-managed items, the U_FPQty check above is what prevents that
                            ' case.
                            If RecordSet_Batch.Length > 0 Then
                                For b As Integer = 0 To RecordSet_Batch.Length - 1
                                    ' Every batch row gets the current time as its admission date,
                                    ' and its quantity comes straight from the allocation table.
                                    oDoc_IG.Lines.BatchNumbers.AddmisionDate = Now
                                    oDoc_IG.Lines.BatchNumbers.BatchNumber = RecordSet_Batch(b)("批次编号")
                                    oDoc_IG.Lines.BatchNumbers.Quantity = RecordSet_Batch(b)("批次数量")
                                    oDoc_IG.Lines.BatchNumbers.Add()
                                Next
                            End If
                            oDoc_IG.Lines.Add()
                        Next

                        ' Add returns 0 on success. On any other value, GetLastError supplies the
                        ' DI message, and nothing in the request is updated.
                        If oDoc_IG.Add <> 0 Then
                            strMessage = ""
                            SboCompany.GetLastError(ErrNum, strMessage)
                            SboApplication.MessageBox("创建失败!  " & strMessage, 1, "Ok", "", "")
                        Else
                            Dim SBOMyNewCode As String = ""
                            ' GetNewObjectCode returns the key of the goods issue just added. That
                            ' key is stored in U_ASN to mark the request as issued.
                            SboCompany.GetNewObjectCode(SBOMyNewCode)
                            If SboCompany.Connected = True Then
                                ' The DI connection is closed before the follow-up updates, which
                                ' go through the separate Connection used by PublicFun. Those
                                ' updates run only when the company object was still connected.
                                SboCompany.Disconnect()
                                strSql = "update[@SJ_OIGE] set U_ASN ='" & SqlValue(SBOMyNewCode) & "' where DocEntry= '" & SqlValue(Trim(oForm.Items.Item("DocEntry").Specific.String)) & "'"
                                DocRows = PublicFun.Get_DataRow(strSql, Connection, "")

                                ' Setting DocStatus to 'N' takes these allocations out of the
                                ' 'Y'-filtered totals in the batch query. The batch quantities
                                ' they held become available to other documents.
                                strSql = "  update SJ_BatchSelect set DocStatus = 'N' where DocType = 'SJ_OIGE' and  DocEntry= '" & SqlValue(Trim(oForm.Items.Item("DocEntry").Specific.String)) & "'"
                                PublicFun.Get_DataRow(strSql, Connection, "")

                                SboApplication.MessageBox("一键发货创建成功！", 1, "Ok", "", "")
                                SboApplication.ActivateMenuItem("1304")
                                BubbleEvent = False
                            Else
                                ' When the company object is not connected, it is released. U_ASN
                                ' and the allocation status are left unchanged in that case.
                                SboCompany = Nothing
                                GC.Collect()
                            End If
                        End If
                    End If
                Else
                    If pVal.BeforeAction = True Then
                        ' Runs before the OK/Add button is processed, in Add or Update mode only.
                        ' Cancelling BubbleEvent here stops the save.
                        If pVal.ItemUID = "1" And (oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Or
                             oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE) Then
                            oForm.Freeze(True)
                            ' The matrix is cleaned through PublicFun.Menu_Del_MatErrRow, keyed on
                            ' U_ItemCode, before the row count is tested. The checks below see the
                            ' matrix after that cleanup.
                            PublicFun.Menu_Del_MatErrRow("Mat1", "@SJ_OIGE1", oForm, "U_ItemCode", "", "", "")

                            oMat = oForm.Items.Item("Mat1").Specific
                            ' Only the single-row case is tested for a blank item or a blank
                            ' warehouse. Zero rows are rejected on their own by the third check.
                            If oMat.VisualRowCount = 1 And oMat.Columns.Item("ItemCode").Cells.Item(1).Specific.string = "" Then
                                SboApplication.SetStatusBarMessage("请选择物料编号!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                oForm.Freeze(False)
                                Exit Sub
                            End If
                            If oMat.VisualRowCount = 1 And oMat.Columns.Item("WhsCode").Cells.Item(1).Specific.string = "" Then
                                SboApplication.SetStatusBarMessage("请选择明细行-仓库信息!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                oForm.Freeze(False)
                                Exit Sub
                            End If
                            If oMat.VisualRowCount = 0 Then
                                SboApplication.SetStatusBarMessage("不允许添加空数据!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                oForm.Freeze(False)
                                Exit Sub
                            End If
                            oForm.Freeze(False)
                        End If
                    End If
                End If
            ' Choose-from-list results are copied into the matrix row after the selection, keyed
            ' by column.
            Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                If pVal.ItemUID = "Mat1" Then
                    If pVal.ColUID = "ItemCode" AndAlso pVal.BeforeAction = False Then
                        oMat = oForm.Items.Item(pVal.ItemUID).Specific
                        Dim sSql As String
                        Try
                            ' Each field copy sits in its own Try. A missing column in the chosen
                            ' record then skips only that field, not the rest of the row.
                            oMat.Columns.Item("ItemCode").Cells.Item(pVal.Row).Specific.string = PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "ItemCode", 0)
                        Catch ex As Exception
                        End Try

                        Try
                            ' Name, specification and default warehouse overwrite the cell only
                            ' when the chosen record has a non-empty value. An existing entry is
                            ' kept otherwise.
                            If PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "ItemName", 0) <> "" Then
                                oMat.Columns.Item("ItemName").Cells.Item(pVal.Row).Specific.string = PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "ItemName", 0)
                            End If
                        Catch ex As Exception
                        End Try

                        Try
                            If PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_ItemGG", 0) <> "" Then
                                oMat.Columns.Item("ItemGG").Cells.Item(pVal.Row).Specific.string = PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_ItemGG", 0)
                            End If
                        Catch ex As Exception
                        End Try

                        Try
                            If PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "DfltWH", 0) <> "" Then
                                oMat.Columns.Item("WhsCode").Cells.Item(pVal.Row).Specific.string = PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "DfltWH", 0)
                            End If
                        Catch ex As Exception
                        End Try

                        ' The warehouse name is looked up from whatever warehouse code the cell
                        ' now holds. That is either the item's default warehouse or a code already
                        ' entered. If no warehouse matches, the name cell is left as it was.
                        sSql = "select WhsName from OWHS where WhsCode= '" & SqlValue(oMat.Columns.Item("WhsCode").Cells.Item(pVal.Row).Specific.string) & "' "
                        Dim GetWareHouse As DataRow() = PublicFun.Get_DataRow(sSql, Connection, "")
                        If GetWareHouse.Length > 0 Then
                            oMat.Columns.Item("WhsName").Cells.Item(pVal.Row).Specific.string = (GetWareHouse(0)("WhsName"))
                        End If

                    End If

                    ' Choosing a warehouse directly copies both code and name from the list, with
                    ' no database lookup.
                    If pVal.ColUID = "WhsCode" AndAlso pVal.BeforeAction = False Then
                        oMat = oForm.Items.Item(pVal.ItemUID).Specific
                        Try
                            oMat.Columns.Item("WhsCode").Cells.Item(pVal.Row).Specific.string = PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "WhsCode", 0)
                        Catch ex As Exception
                        End Try

                        Try
                            If PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "WhsName", 0) <> "" Then
                                oMat.Columns.Item("WhsName").Cells.Item(pVal.Row).Specific.string = PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "WhsName", 0)
                            End If
                        Catch ex As Exception
                        End Try

                    End If
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Doubles each single quote so the value can sit inside a single-quoted SQL literal. For
    ''' example, O'Neil becomes O''Neil. Convert.ToString turns Nothing into an empty string. Every
    ''' literal built in this class passes through here except the CDbl numbers.
    ''' </summary>
    Private Function SqlValue(ByVal value As Object) As String
        Return Convert.ToString(value).Replace("'", "''")
    End Function

#Region "登录用户密码加密"
    ''' <summary>
    ''' Hashes the UTF-8 bytes of strSource with MD5 and returns the 16 digest bytes as 32 lowercase
    ''' hex characters, built with "x2" per byte. The declared return type is Object, holding a
    ''' String.
    ''' </summary>
    Friend Function creatMD5(ByRef strSource As String)
        Dim bytSource() As Byte
        bytSource = System.Text.Encoding.UTF8.GetBytes(strSource)
        Dim md5 As System.Security.Cryptography.HashAlgorithm = System.Security.Cryptography.CryptoConfig.CreateFromName("MD5")
        Dim bytResult() As Byte = md5.ComputeHash(bytSource)
        Dim sBuilder As New System.Text.StringBuilder()
        For i As Integer = 0 To bytResult.Length - 1
            sBuilder.Append(bytResult(i).ToString("x2"))
        Next
        Return sBuilder.ToString()
    End Function

    Function encryptBASE64(ByVal username As String, ByVal password As String) As String
        Dim s As String = System.Convert.ToBase64String((System.Convert.FromBase64String("EDI_USER:EDI_PASSWORD_PLACEHOLDER")))
        Return s
    End Function

    ''' <summary>
    ''' Returns the Base64 text of the value's UTF-8 bytes. For example, "ab" becomes "YWI=".
    ''' </summary>
    Function useUTF(ByVal value As String) As String
        Dim b As Byte() = System.Text.Encoding.GetEncoding("UTF-8").GetBytes(value)
        Return System.Convert.ToBase64String(b)
    End Function

    ''' <summary>
    ''' Returns the raw 16-byte MD5 digest of the value, encoded with the given charset name. An
    ''' unknown charset makes GetEncoding throw.
    ''' </summary>
    Function USEPWD(ByVal value As String, ByVal charset As String) As Byte()
        Dim mD5 As System.Security.Cryptography.MD5 = New System.Security.Cryptography.MD5CryptoServiceProvider()
        Dim bts As Byte() = System.Text.Encoding.GetEncoding(charset).GetBytes(value)
        Return mD5.ComputeHash(bts)
    End Function

    ''' <summary>
    ''' Shortcut for Md5Encrypt with the UTF-8 charset.
    ''' </summary>
    Public Function Md5EncryptToUtf8(ByVal value As String) As Byte()
        Return Md5Encrypt(value, "UTF-8")
    End Function

    Public Function Md5Encrypt(ByVal value As String, ByVal charset As String) As Byte()
        Dim mD5 As System.Security.Cryptography.MD5 = New System.Security.Cryptography.MD5CryptoServiceProvider()
        Dim bts As Byte() = System.Text.Encoding.GetEncoding(charset).GetBytes(value)
        Return mD5.ComputeHash(bts)
    End Function
#End Region

    ''' <summary>
    ''' Handles the standard record menus: Add 1282, Find 1281, the navigation ids 1288 to 1291, Add
    ''' Row 1292 and Cancel 1284. The form is always taken from the active form. Any exception is
    ''' reported in the status bar instead of being raised.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        oForm = SboApplication.Forms.ActiveForm()
        Try
            ' After the system switches to Add mode, the dates and user fields are filled again,
            ' because the new blank record clears them.
            If pVal.MenuUID = "1282" And Not pVal.BeforeAction Then
                Menu_Add(pVal)
                Dim NowDate As String
                NowDate = PublicFun.Get_NowDate(Connection)
                Dim UsName As String = SboApplication.Company.UserName
                oForm.Items.Item("DocDate").Specific.string = NowDate
                oForm.Items.Item("TaxDate").Specific.string = NowDate
                oForm.Items.Item("User").Specific.string = UsName
                oForm.Items.Item("OINVDate").Specific.string = NowDate
            ElseIf pVal.MenuUID = "1281" Then
                Menu_Find(pVal)
            ElseIf pVal.MenuUID = "1290" Or pVal.MenuUID = "1288" Or pVal.MenuUID = "1289" Or _
                  pVal.MenuUID = "1291" Then
                Menu_Navigate(pVal)
            ElseIf pVal.MenuUID = "1292" And Not pVal.BeforeAction Then
                oForm = SboApplication.Forms.ActiveForm()
                PublicFun.Menu_Add_MatrixRow("@SJ_OIGE1", "Mat1", oForm, "ItemCode", "")
            ElseIf pVal.MenuUID = "1284" And pVal.BeforeAction Then

                Dim sSql As String = ""
                If Not pVal.InnerEvent Then
                    BubbleEvent = False
                End If

                If pVal.BeforeAction Then
                    If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                        SboApplication.SetStatusBarMessage("请在确定模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        BubbleEvent = False
                        Exit Sub
                    End If
                    Dim UDbDataS As SAPbouiCOM.DBDataSource
                    UDbDataS = oForm.DataSources.DBDataSources.Item("@SJ_OIGE")

                    ' Approved documents ('Y') cannot be cancelled. They must be un-approved back
                    ' to 'R' first.
                    If Trim(UDbDataS.GetValue("U_WddStatus", 0)) = "Y" Then
                        SboApplication.SetStatusBarMessage("单据已批准，不能取消！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        BubbleEvent = False
                        Exit Sub
                    End If

                    ' A document that already has a goods issue in U_ASN cannot be cancelled
                    ' either. This is checked in the table.
                    sSql = "SELECT TOP 1 1 FROM [@SJ_OIGE]  WHERE DocEntry = '" & SqlValue(Trim(oForm.Items.Item("DocEntry").Specific.String)) & "' 
                                        AND ISNULL(U_ASN,'') <> '' "

                    RecordSet = PublicFun.Get_DataRow(sSql, Connection, "")
                    If RecordSet.Length > 0 Then
                        SboApplication.SetStatusBarMessage("已创建单据，不允许取消！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        BubbleEvent = False
                        Exit Sub
                    End If

                    If PublicFun.Set_MsgBox(SboApplication, SBOLanguage, "确认要取消改单据?", "Do you want to delete this record?", "是", "否", "Yes", "No") Then
                        Try
                            oForm.Freeze(True)
                            Dim Docnum As String = Trim(oForm.Items.Item("DocNum").Specific.String)
                            Dim DOCENTRY As String = Trim(oForm.Items.Item("DocEntry").Specific.String)
                            ' One batch sets the status to 'C'. It also marks the matching
                            ' SJ_MMSAPPSLogo rows, matched on the form type and the document
                            ' number (not the DocEntry), as settled.
                            sSql = "UPDATE [@SJ_OIGE]  SET U_WddStatus = 'C' WHERE DocEntry = '" & SqlValue(DOCENTRY) & "' 
                                            update [SJ_MMSAPPSLogo] Set BaseStatus = N'已结算' 
                                            where ObjType = '" & SqlValue(oForm.TypeEx) & "' 
                                            And BaseEntry = '" & SqlValue(oForm.Items.Item("DocNum").Specific.string) & "' "
                            PublicFun.RecordSet(sSql, Connection, "")

                            ' Deleting the allocation rows releases the batch quantities this
                            ' document held. The 'C' status then hides the create-issue button in
                            ' FormDataEvent.
                            sSql = "delete  [SJ_BatchSelect] 
                                            where DocEntry = '" & SqlValue(DOCENTRY) & "' and DocType = 'SJ_OIGE'  "
                            PublicFun.RecordSet(sSql, Connection, "")

                            SboApplication.SetStatusBarMessage("取消单据成功!", SAPbouiCOM.BoMessageTime.bmt_Short, False)

                        Catch ex As Exception
                            SboApplication.SetStatusBarMessage("取消失败，请核对取消结果!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        Finally
                            oForm.Freeze(False)
                            ' The record is reloaded in the Finally block whether the SQL
                            ' succeeded or failed. The user then sees the real stored state.
                            SboApplication.ActivateMenuItem("1304")
                        End Try
                    Else
                        BubbleEvent = False
                        Exit Sub
                    End If
                End If
            End If
        Catch ex As Exception
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' In Add mode, Add is disabled and Find is enabled. The detail matrix is reset through
    ''' PublicFun.Menu_Add_MatrixRest.
    ''' </summary>
    Private Sub Menu_Add(ByRef pVal As SAPbouiCOM.MenuEvent)
        If pVal.BeforeAction = False Then
            Dim oForm As SAPbouiCOM.Form
            oForm = SboApplication.Forms.ActiveForm()
            oForm.Freeze(True)
            oForm.EnableMenu("1282", False)
            oForm.EnableMenu("1281", True)
            PublicFun.Menu_Add_MatrixRest("@SJ_OIGE1", "Mat1", oForm)
            oForm.Freeze(False)
        End If
    End Sub

    ''' <summary>
    ''' The mirror of Menu_Add: Find is disabled and Add is enabled.
    ''' </summary>
    Private Sub Menu_Find(ByRef pVal As SAPbouiCOM.MenuEvent)
        If pVal.BeforeAction = False Then
            Dim oForm As SAPbouiCOM.Form
            oForm = SboApplication.Forms.ActiveForm()
            oForm.EnableMenu("1282", True)
            oForm.EnableMenu("1281", False)
        End If
    End Sub

    ''' <summary>
    ''' Both Add and Find are enabled on every navigation. After the move,
    ''' PublicFun.Menu_Add_MatrixNewRow runs on the matrix.
    ''' </summary>
    Private Sub Menu_Navigate(ByRef pVal As SAPbouiCOM.MenuEvent)
        Dim oForm As SAPbouiCOM.Form
        oForm = SboApplication.Forms.ActiveForm()
        oForm.EnableMenu("1282", True)
        oForm.EnableMenu("1281", True)
        If pVal.BeforeAction = False Then
            PublicFun.Menu_Add_MatrixNewRow("Mat1", oForm)
        End If
    End Sub

    ''' <summary>
    ''' Opens a new goods-issue request form before the menu action, building it from the named
    ''' embedded XML resource. The form opens on pane 1.
    ''' </summary>
    Public Overloads Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean,
                                               ByVal docFormXml As String, ByVal bModule As Boolean)
        If pVal.BeforeAction = True Then
            Dim oForm As SAPbouiCOM.Form
            oForm = PublicFun.FormCreate_AddFields(SboApplication, Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(docFormXml), FormCount, Connection, "", "")
            '-----是否显示取消按钮
            If PublicFun.Check_IsSuperUser(SboApplication.Company.UserName, Connection) = False Then
                If PublicFun.Get_FormRight("SJ_OIGE", SboApplication.Company.UserName, Connection) = "F" Then
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_All
                Else
                    oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_View
                    oForm.SupportedModes += 4
                End If
            Else
            End If

            Set_FormData(oForm)
            oForm.PaneLevel = 1
            oForm.Visible = True
        End If
    End Sub
    ''' <summary>
    ''' Prepares a fresh form: dates and user are filled, the report type is set to "A025", and the
    ''' matrix is reset with one empty row.
    ''' </summary>
    Private Sub Set_FormData(ByVal oForm As SAPbouiCOM.Form)
        Dim NowDate As String
        NowDate = PublicFun.Get_NowDate(Connection)
        Dim UsName$ = SboApplication.Company.UserName
        Dim oMat As SAPbouiCOM.Matrix
        oMat = oForm.Items.Item("Mat1").Specific
        oForm.Freeze(True)
        oForm.ReportType = "A025"
        oForm.Items.Item("DocDate").Specific.string = NowDate
        oForm.Items.Item("TaxDate").Specific.string = NowDate
        oForm.Items.Item("User").Specific.string = UsName
        ' The matrix is reset before the first row is added, so the form starts with exactly one
        ' blank line.
        PublicFun.Menu_Add_MatrixRest("@SJ_OIGE1", "Mat1", oForm)
        PublicFun.Menu_Add_MatrixRow("@SJ_OIGE1", "Mat1", oForm, "ItemCode", "")
        oMat.AutoResizeColumns()
        oForm.Freeze(False)
    End Sub

    ''' <summary>
    ''' Runs after each data event. In OK or Update mode it sets buttons and field access from the
    ''' stored U_WddStatus and U_ASN. Other modes, such as Add or Find, are left unchanged.
    ''' </summary>
    Public Sub FormDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean)
        If BusinessObjectInfo.BeforeAction = False Then
            Dim oForm As SAPbouiCOM.Form
            oForm = SboApplication.Forms.Item(BusinessObjectInfo.FormUID)
            Dim UDbDataS As SAPbouiCOM.DBDataSource
            UDbDataS = oForm.DataSources.DBDataSources.Item("@SJ_OIGE")

            If oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE OrElse oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE Then
                ' Any status other than 'R' locks the header and matrix and hides approval.
                ' Example: status 'Y' with an empty U_ASN gives a hidden AppDoc, a visible
                ' DataPostIN, locked fields and a visible UnApp.
                If Trim(UDbDataS.GetValue("U_WddStatus", 0)) <> "R" Then
                    oForm.Items.Item("AppDoc").Visible = False

                    If Trim(UDbDataS.GetValue("U_WddStatus", 0)) = "C" Then
                        oForm.Items.Item("DataPostIN").Visible = False
                    Else
                        ' The create-issue button is hidden once U_ASN holds a goods issue key, so
                        ' a posted request cannot be issued twice from the UI.
                        If Trim(UDbDataS.GetValue("U_ASN", 0)) <> "" Then
                            oForm.Items.Item("DataPostIN").Visible = False
                        Else
                            oForm.Items.Item("DataPostIN").Visible = True
                        End If
                    End If

                    oForm.Items.Item("DocDate").Enabled = False
                    oForm.Items.Item("TaxDate").Enabled = False
                    oForm.Items.Item("Type").Enabled = False
                    oForm.Items.Item("Remark").Enabled = False
                    oForm.Items.Item("Mat1").Enabled = False
                    oForm.Items.Item("Depart").Enabled = False
                    oForm.Items.Item("Project").Enabled = False
                ElseIf Trim(UDbDataS.GetValue("U_WddStatus", 0)) = "R" Then
                    oForm.Items.Item("DataPostIN").Visible = True
                    oForm.Items.Item("AppDoc").Visible = True
                    oForm.Items.Item("DocDate").Enabled = True
                    oForm.Items.Item("TaxDate").Enabled = True
                    oForm.Items.Item("Type").Enabled = True
                    oForm.Items.Item("Remark").Enabled = True
                    oForm.Items.Item("Mat1").Enabled = True
                    oForm.Items.Item("Depart").Enabled = True
                    oForm.Items.Item("Project").Enabled = True
                End If

                ' Un-approval is offered only for approved documents that have no goods issue yet.
                If Trim(UDbDataS.GetValue("U_WddStatus", 0)) = "Y" And Trim(UDbDataS.GetValue("U_ASN", 0)) = "" Then
                    oForm.Items.Item("UnApp").Visible = True
                Else
                    oForm.Items.Item("UnApp").Visible = False
                End If

            End If
        End If
    End Sub

    ''' <summary>
    ''' The print layout key is the active form's DocEntry, so reports run against the record on
    ''' screen.
    ''' </summary>
    Public Sub LayoutKeyInfo(ByRef BOInfo As SAPbouiCOM.LayoutKeyInfo, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        oForm = SboApplication.Forms.ActiveForm()
        BOInfo.LayoutKey = oForm.Items.Item("DocEntry").Specific.string
    End Sub


End Class
End Namespace
