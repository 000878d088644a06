Imports System.Xml
Imports PublicClass
Imports PublicClass.PublicFun

Namespace MMS
''' <summary>
''' Form handler for production return requests. Status runs R (editable) to Y (approved) to created
''' documents, or to C (cancelled). Batch allocations live in SJ_BatchSelect under DocType
''' 'SJ_PROR'.
''' </summary>
Public Class CALRAVEX_PROR
    Inherits BaseForm

    ''' <summary>
    ''' Dispatches UI events for this form. The created-document buttons write the new document
    ''' numbers back to the request header.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        ' oForm starts as the form that raised the event. The double-click, ProReceipt and Return
        ' branches reassign it to the child form they create, so every item lookup after that
        ' point in those branches reads the child rather than the request.
        Dim oForm As SAPbouiCOM.Form
        oForm = SboApplication.Forms.Item(FormUID)

        ' While a child selection form registered for this form is open, the event is cancelled
        ' and the child is brought to the front. Handling below still runs for the same event.
        If Form_ModuleHas.ContainsKey(pVal.FormUID) Then
            BubbleEvent = False
            ' The child UID comes from the Form_ModuleHas entry stored when a selection form is
            ' opened further down. Module_FormModuleHas holds the reverse pair, keyed by the
            ' child's UniqueID, so the child can find this request form.
            SboApplication.Forms.Item(Form_ModuleHas(pVal.FormUID).ToString).Select()
        End If

        Select Case pVal.EventType
            Case SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK
                ' Allocation works only on a saved record in OK mode, because the batch rows in
                ' SJ_BatchSelect are keyed by the saved DocEntry and LineId.
                If (pVal.ItemUID = "Mat" And pVal.ColUID = "Quantity" And pVal.BeforeAction = False) Then
                    ' Every value the selection form needs is copied out of the clicked row and
                    ' the header before FormCreate runs. After that call, oForm no longer reaches
                    ' the request form's matrix or combo boxes.
                    Dim ssql, sItemCode, sQualtity, sDocEntry, sLineId, sProDocNo, sProLine, sIsEntity, sDocType, sWhsCode, sTWhsCode As String
                    Dim oDT As System.Data.DataRow()
                    If Not (oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE) Then
                        SboApplication.SetStatusBarMessage("请在确定模式下执行此操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        BubbleEvent = False
                        Exit Sub
                    End If
                    GlobalObject.IsSelectRow = pVal.Row
                    Dim oDBDHead As SAPbouiCOM.DBDataSource
                    oDBDHead = oForm.DataSources.DBDataSources.Item("@SJ_PROR")
                    Dim oMatrix As SAPbouiCOM.Matrix
                    oMatrix = oForm.Items.Item("Mat").Specific
                    ' Specific.string returns the displayed cell text, so the quantity is carried
                    ' as formatted text. It is handed to the selection form without numeric
                    ' conversion.
                    sItemCode = oMatrix.Columns.Item("ItemCode").Cells.Item(pVal.Row).Specific.string
                    sQualtity = oMatrix.Columns.Item("Quantity").Cells.Item(pVal.Row).Specific.string
                    sWhsCode = oMatrix.Columns.Item("WhsCode").Cells.Item(pVal.Row).Specific.string
                    sTWhsCode = oMatrix.Columns.Item("TWhsCode").Cells.Item(pVal.Row).Specific.string
                    sDocEntry = oForm.Items.Item("DocEntry").Specific.string
                    sLineId = oMatrix.Columns.Item("LineId").Cells.Item(pVal.Row).Specific.string
                    sProDocNo = oMatrix.Columns.Item("ProDocNo").Cells.Item(pVal.Row).Specific.string
                    sProLine = oMatrix.Columns.Item("ProLine").Cells.Item(pVal.Row).Specific.string
                    ' IsEntity and DocType are combo boxes. selected.value gives the stored code
                    ' of the chosen entry, which is compared below against the letters A to D.
                    sIsEntity = oForm.Items.Item("IsEntity").Specific.selected.value
                    sDocType = oForm.Items.Item("DocType").Specific.selected.value

                    ' The clicked row and the request type are published through GlobalObject
                    ' before the selection form is created.
                    GlobalObject.IsSelectRow = pVal.Row
                    GlobalObject.sDocType = oForm.Items.Item("DocType").Specific.selected.value
                    ' From here on, oForm is the batch selection form, not the request form.
                    oForm = FormCreate(SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.生产退料_申请_批次_选择.xml"), FormCount, MMS_INIT.sTitleKeyName)
                    ' Both directions are recorded, parent to child and child to parent, so each
                    ' form can find the other.
                    Form_ModuleHas.Add(pVal.FormUID, oForm.UniqueID)
                    Module_FormModuleHas.Add(oForm.UniqueID, pVal.FormUID)
                    Dim oGrid As SAPbouiCOM.Grid
                    oGrid = oForm.Items.Item("Grid").Specific

                    ' The selection form receives the item, the line quantity, DocEntry and LineId
                    ' of the clicked request line. DocEntry and LineId are the same keys the
                    ' queries below use to find this line's own allocations in SJ_BatchSelect.
                    oForm.Items.Item("ItemCode").Specific.string = sItemCode
                    oForm.Items.Item("Quantity").Specific.string = sQualtity
                    oForm.Items.Item("DocEntry").Specific.string = sDocEntry
                    oForm.Items.Item("LineId").Specific.string = sLineId
                    ' From here on every path that leaves the branch thaws the form. The type-A
                    ' refusal calls Freeze(False) before Exit Sub, and the common path ends with a
                    ' final Freeze(False) after the grid is set up.
                    oForm.Freeze(True)

                    ' Types B and C move stock out of the line's source warehouse, so the
                    ' selection form shows sWhsCode and the query reads on-hand batches there.
                    If sDocType = "B" Or sDocType = "C" Then
                        oForm.Items.Item("WhsCode").Specific.string = sWhsCode
                        ' Available quantity is the batch's on-hand quantity in the source
                        ' warehouse minus every open allocation (DocStatus 'Y') in that warehouse,
                        ' this request's own rows included. For example, 100 on hand and 30
                        ' allocated across all requests, 10 of them on this row, shows 已分配(所有) 30,
                        ' 已分配(本单) 10 and 可分配 70.
                        ssql = "select t1.MnfDate 制造日期,t1.SysNumber 内部批次,t1.DistNumber 批次号
                                    , t1.ItemCode 物料代码,t3.U_ItemGG 物料规格 --,t1.U_TCardCode 锁定客户代码
                                    --,t1.U_TCardName 锁定客户,t6.WhsName 仓库名称,t1.U_SlpName 业务员   
                                    ,t2.Quantity 数量
                                    , t4.Quantity  [已分配数量(所有)] , Isnull(t5.Quantity,0) [已分配数量(本单)], Isnull(t2.Quantity,0) - Isnull(t4.Quantity,0) 可分配数量
                                      , '" & SqlStr(sProDocNo) & "'   生产订单, '" & SqlStr(sProLine) & "'    生产订单行 , " &
                               "Isnull(t5.Quantity,0) 分配数量
                                    from OBTN t1 left join OBTQ t2 on t1.SysNumber = t2.SysNumber and t1.ItemCode = t2.ItemCode
                                    left join OITM t3 on t1.ItemCode = t3.ItemCode  
		                            left join  (
                                                select ItemCode,SysNumber , Sum(Quantity)  Quantity
											    from SJ_BatchSelect t1 
                                                where Isnull(DocStatus,'N') = 'Y' and t1.WhsCode = '" & SqlStr(sWhsCode) & "'
											    group by ItemCode,SysNumber  
                                                ) t4 on t1.ItemCode = t4.ItemCode and t1.SysNumber = t4.SysNumber  
								    left join (
                                               select ItemCode, SysNumber,Quantity from SJ_BatchSelect 
                                               where DocEntry = '" & SqlStr(sDocEntry) & "' and LineId = '" & SqlStr(sLineId) & "' 
                                               and Isnull(DocStatus,'N') = 'Y' and DocType = 'SJ_PROR'
                                               ) t5 on t1.ItemCode = t5.ItemCode and t1.SysNumber = t5.SysNumber            
                                    left join OWHS t6 on t2.WhsCode = t6.WhsCode                                    
                                    where t1.ItemCode = '" & SqlStr(sItemCode) & "' and t2.Quantity > 0  and t2.WhsCode = '" & SqlStr(sWhsCode) & "'                                
                                    order by t1.MnfDate "
                    ElseIf sDocType = "A" Then
                        ' The issued-batch query filters on the production order number. A line
                        ' with no production order would list no batches, so it is refused here.
                        If sProDocNo = "" Then
                            SboApplication.MessageBox("已投料退货必须基于生产订单退料！", 1, "Ok", "", "")
                            BubbleEvent = False
                            oForm.Freeze(False)
                            Exit Sub
                        End If
                        ' For type A the batches return into the line's target warehouse. The
                        ' selection form shows sTWhsCode, and the allocation sum t40 is taken in
                        ' that warehouse.
                        oForm.Items.Item("WhsCode").Specific.string = sTWhsCode

                        ' Batches here come from the inventory log rather than stock. Only log
                        ' rows of goods issues (DocType 60, joined to IGE1) whose issue line is
                        ' based on this production order (BaseType 202, BaseEntry = sProDocNo) are
                        ' read. Issued quantities are stored negative, so they are negated, and
                        ' only rows that go out of stock are kept.
                        ssql = "select t3.MnfDate 制造日期,t3.SysNumber 内部批次,t3.DistNumber 批次号
		                                    , t1.ItemCode 物料代码,t4.U_ItemGG 物料规格 --,t3.U_TCardCode 锁定客户代码
		                                    --,t3.U_TCardName 锁定客户,t7.WhsName 仓库名称,t3.U_SlpName 业务员
                                            ,-t2.Quantity 数量
		                                    ,t40.Quantity  [已分配数量(所有)] , Isnull(t50.Quantity,0) [已分配数量(本单)],  -t2.Quantity 可分配数量
		                                    , '" & SqlStr(sProDocNo) & "'   生产订单, '" & SqlStr(sProLine) & "'    生产订单行 , 0 分配数量
                                    from OITL t1 left join ITL1 t2 on t1.LogEntry = t2.LogEntry  
	                                    left join OBTN t3 on t2.SysNumber = t3.SysNumber   and t1.ItemCode = t3.ItemCode 
                                        left join OITM t4 on t1.ItemCode = t4.ItemCode 
	                                    left join OWHS t7 on t1.LocCode = t7.WhsCode 
	                                    left join IGE1 t8 on t1.DocEntry  = t8.DocEntry and t1.DocLine = t8.LineNum 
		                                left join  (
                                                    select ItemCode,SysNumber , Sum(Quantity)  Quantity
											        from SJ_BatchSelect t1 
                                                    where Isnull(DocStatus,'N') = 'Y' and t1.WhsCode = '" & SqlStr(sTWhsCode) & "'
											        group by ItemCode,SysNumber  
                                                    ) t40 on t3.ItemCode = t40.ItemCode and t3.SysNumber = t40.SysNumber  
								        left join (
                                                    select ItemCode, SysNumber,Quantity from SJ_BatchSelect 
                                                    where DocEntry = '" & SqlStr(sDocEntry) & "' and LineId = '" & SqlStr(sLineId) & "' 
                                                    and Isnull(DocStatus,'N') = 'Y' and DocType = 'SJ_PROR'
                                                    ) t50 on t3.ItemCode = t50.ItemCode and t3.SysNumber = t50.SysNumber  
                                    where  t1.DocType = '60' and t8.BaseType = '202' and t1.BaseEntry = '" & SqlStr(sProDocNo) & "' 
                                          and  t1.ItemCode = '" & SqlStr(sItemCode) & "' and -t2.Quantity > 0 order by t3.MnfDate desc "

                    ElseIf sDocType = "D" Then
                        ' A type-D request also shows the target warehouse on the selection form,
                        ' although its query ignores warehouses.
                        oForm.Items.Item("WhsCode").Specific.string = sTWhsCode
                        ' For type D the grid lists every batch number of the whole request, with
                        ' no filter on line or warehouse.
                        ssql = "select DistNumber 批次号  from [SJ_BatchSelect] where DocType = 'SJ_PROR' and DocEntry = '" & SqlStr(sDocEntry) & "' "

                    End If
                    If Not sDocType = "D" Then
                        ' The query runs once through ADO only to test for rows. The grid's own
                        ' ExecuteQuery below runs it again.
                        oDT = Get_DataRow(ssql, Connection, "")
                        ' When rows exist, the grid is bound and configured column by column. When
                        ' none exist, the selection form stays open with an emptied grid and a
                        ' status-bar note.
                        If oDT.Length > 0 Then
                            oForm.Freeze(True)
                            oGrid = oForm.Items.Item("Grid").Specific
                            oForm.DataSources.DataTables.Item("DataTable")
                            ' ExecuteQuery fills DataTables.Item(0), but the grid is bound to
                            ' Item("DataTable"). The form XML must keep "DataTable" as its first
                            ' data table, or the grid shows stale data.
                            oForm.DataSources.DataTables.Item(0).ExecuteQuery(ssql)
                            oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            ' Column lookups here and below use the Chinese aliases from the SQL
                            ' text. Renaming an alias in the query breaks these Item calls.
                            oGrid.Columns.Item("物料代码").LinkedObjectType = "4"

                            ' Grid columns only exist once a data table is bound, so the sorting
                            ' loop runs after the assignment above.
                            For i As Int32 = 0 To oGrid.Columns.Count - 1
                                oGrid.Columns.Item(i).TitleObject.Sortable = True
                            Next
                            ' All columns except 分配数量 are locked, so the only entry a user can
                            ' make is a per-batch allocation quantity. That last column is locked
                            ' as well further down when the request is not in status 'R'.
                            oGrid.Columns.Item("可分配数量").Editable = False
                            oGrid.Columns.Item("物料规格").Editable = False
                            oGrid.Columns.Item("生产订单").Editable = False
                            oGrid.Columns.Item("生产订单行").Editable = False
                            oGrid.Columns.Item("制造日期").Editable = False
                            ' Width 0 hides the internal batch number while it stays in the grid's
                            ' data table.
                            oGrid.Columns.Item("内部批次").Width = 0
                            oGrid.Columns.Item("物料代码").Editable = False
                            oGrid.Columns.Item("数量").Editable = False
                            oGrid.Columns.Item("批次号").Editable = False
                            oGrid.Columns.Item("内部批次").Editable = False
                            oGrid.Columns.Item("已分配数量(所有)").Editable = False
                            oGrid.Columns.Item("已分配数量(本单)").Editable = False

                            ' The automatic sum shows the total allocated across batches, so it
                            ' can be compared with the line quantity.
                            oGrid.Columns.Item("分配数量").ColumnSetting.SumType = SAPbouiCOM.BoColumnSumType.bst_Auto

                            ' oDBDHead was taken from the request form before oForm was reassigned
                            ' to the selection form. Allocation stays editable only while the
                            ' request is in status 'R'.
                            If Trim(oDBDHead.GetValue("U_WddStatus", 0)) <> "R" Then
                                oGrid.Columns.Item("分配数量").Editable = False
                                oForm.Items.Item("Select").Visible = False
                            End If
                            oForm.Freeze(False)
                        Else
                            SboApplication.SetStatusBarMessage("无批次数量", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            oGrid = oForm.Items.Item("Grid").Specific
                            oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            ' Clearing the bound data table empties the grid, so no batches from a
                            ' previous query remain visible when nothing was found.
                            oGrid.DataTable.Clear()
                        End If
                    Else
                        ' Type D has only the batch-number column. There is no allocation column
                        ' to sum or unlock, and the approval-status check used for the other types
                        ' is not applied.
                        oDT = Get_DataRow(ssql, Connection, "")
                        If oDT.Length > 0 Then
                            oForm.Freeze(True)
                            oGrid = oForm.Items.Item("Grid").Specific
                            oForm.DataSources.DataTables.Item("DataTable")
                            oForm.DataSources.DataTables.Item(0).ExecuteQuery(ssql)
                            oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")

                            For i As Int32 = 0 To oGrid.Columns.Count - 1
                                oGrid.Columns.Item(i).TitleObject.Sortable = True
                            Next
                            oGrid.Columns.Item("批次号").Editable = False

                            oForm.Freeze(False)
                        Else
                            SboApplication.SetStatusBarMessage("无批次数量", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            oGrid = oForm.Items.Item("Grid").Specific
                            oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            oGrid.DataTable.Clear()
                        End If
                    End If
                    ' This final unfreeze closes the Freeze(True) taken on the selection form
                    ' after its header fields were filled.
                    oForm.Freeze(False)
                End If
            ' Click handling always waits for the after-action pass. F1 and F2 switch tabs, and
            ' the remaining branches run the request's action buttons.
            Case SAPbouiCOM.BoEventTypes.et_CLICK

                If pVal.BeforeAction = False AndAlso pVal.ItemUID = "F1" Then
                    ' Unlike the double-click branch, oForm stays the request form here. The F2
                    ' tab fills the request form's own "Grid" item.
                    oForm.PaneLevel = 1
                ElseIf pVal.BeforeAction = False AndAlso pVal.ItemUID = "F2" Then
                    oForm.PaneLevel = 2
                    oForm.Freeze(True)
                    Dim ssql As String
                    Dim oDT() As System.Data.DataRow
                    ' The allocation tab lists every batch allocation of this request. When the
                    ' request line has no production order reference, it falls back to the base
                    ' document recorded on the batch row.
                    ssql = "select  case when isnull(t2.U_ProDocNo,'')<>'' then t2.U_ProDocNo else t1.BaseEntry end  生产订单,
                            case when isnull(t2.U_ProLine,'')<>'' then t2.U_ProLine else t1.BaseLine end  生产订单行,
                            t1.ItemCode 物料编号,t4.ItemName 物料名称,t4.U_ItemGG 规格型号,t1.DistNumber 批次 ,t1.Quantity 数量 ,t2.U_WhsCode 仓库代码,t3.WhsName 仓库名称
                            from SJ_BatchSelect t1 left join [@SJ_PROR1] t2 on t1.DocEntry =t2.DocEntry and t1.LineId = t2.LineId 
                            left join OWHS t3 on t3.WhsCode =t2.U_WhsCode 
							left join OITM t4 on t1.ItemCode=t4.ItemCode 
                            where t1.DocType='SJ_PROR' and t1.DocEntry =  '" & SqlStr(oForm.Items.Item("DocEntry").Specific.string) & "' "
                    oDT = Get_DataRow(ssql, Connection, "")

                    ' An empty result clears the grid instead of leaving the listing of a
                    ' previously viewed request.
                    If oDT.Length > 0 Then
                        oForm.Freeze(True)
                        Dim oGrid As SAPbouiCOM.Grid
                        oGrid = oForm.Items.Item("Grid").Specific
                        oForm.DataSources.DataTables.Item("DataTable")
                        oForm.DataSources.DataTables.Item(0).ExecuteQuery(ssql)
                        oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                        ' Linked object types let users drill into the production order, item and
                        ' warehouse records.
                        oGrid.Columns.Item("生产订单").LinkedObjectType = "202"
                        oGrid.Columns.Item("物料编号").LinkedObjectType = "4"
                        oGrid.Columns.Item("仓库代码").LinkedObjectType = "64"
                        For i As Int32 = 0 To oGrid.Columns.Count - 1
                            oGrid.Columns.Item(i).TitleObject.Sortable = True
                        Next
                        oForm.Freeze(False)
                    Else
                        SboApplication.SetStatusBarMessage("无查询数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        Dim oGrid As SAPbouiCOM.Grid
                        oGrid = oForm.Items.Item("Grid").Specific
                        oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                        oGrid.DataTable.Clear()
                    End If
                    oForm.Freeze(False)
                ElseIf pVal.BeforeAction = False AndAlso pVal.ItemUID = "ZCCreate" Then
                    '查看退料单据是否已批准并且创建待完工入库,退料单定义字段WddStatus;投料定义字段；待完工入库定义一个字段，生产订单行创建
                    '把批次表中的数据添加到待完工入库中，
                    '把批次表中的数据添加到库存转储单中，每张待完工入库单　生成多行
                    '把完成的数据回写到批次表中，状态为N，
                    '只有投料的需要生成库存转储单，
                    Dim iErrCode As Integer
                    ' iErrCode and sErrMsg receive GetLastError output on the two stock-transfer
                    ' paths. The goods-receipt paths declare their own locals.
                    Dim sErrMsg As String
                    ' The approval status is checked both on the combo box and on the header data
                    ' source. Both must read 'Y'.
                    If Trim(oForm.Items.Item("WddStatus").Specific.selected.value) <> "Y" Then
                        SboApplication.SetStatusBarMessage("单据未批准，请先批准再执行此操作！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        BubbleEvent = False
                        Exit Sub
                    End If
                    Dim oDBDHead As SAPbouiCOM.DBDataSource
                    oDBDHead = oForm.DataSources.DBDataSources.Item("@SJ_PROR")
                    If Trim(oDBDHead.GetValue("U_WddStatus", 0)) <> "Y" Then
                        SboApplication.SetStatusBarMessage("单据必须批准，才能执行此操作！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        BubbleEvent = False
                        Exit Sub
                    End If
                    ' A non-empty STDoc or ReWODoc means documents were already created from this
                    ' request. This blocks a second set of documents for the same batches.
                    If oForm.Items.Item("STDoc").Specific.string <> "" Or oForm.Items.Item("ReWODoc").Specific.string <> "" Then
                        SboApplication.SetStatusBarMessage("已创建【退\收单】，禁止再次创建!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        BubbleEvent = False
                        Exit Sub
                    End If
                    Dim sDocEntry As String
                    ' sDocEntry is the header key read once from the form. The B and C branches
                    ' use it for every line and allocation lookup and for the U_BaseEntry user
                    ' field.
                    sDocEntry = oForm.Items.Item("DocEntry").Specific.string
                    '2、如果是投料，需要创建库存转储单，从线上转入默认成品仓库，  创建转储单，仓库为车间仓库，工序为生产订单下所有工序-通过  在制品转入下工序生成，分配批次
                    '3、如果是投料，需要创建待完工入库单，仓库为生产订单主仓库，工序为生产订单下所有工序-通过生产订单退料创立，一揽子操作，不分配批次，
                    SetCompany(True, SboApplication, SboCompany)

                    ' A type-B request creates a stock transfer only when IsEntity is 'Y'. With
                    ' any other value nothing is created.
                    If oForm.Items.Item("IsEntity").Specific.selected.value = "Y" And oForm.Items.Item("DocType").Specific.selected.value = "B" Then

                        Dim oStockTransfer As SAPbobsCOM.StockTransfer

                        oStockTransfer = SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oStockTransfer)
                        ' The transfer is dated with the client machine's clock through Now(), not
                        ' with the request's DocDate.
                        oStockTransfer.DocDate = Now()
                        Dim strSQL As String
                        Dim oGLineDT() As System.Data.DataRow
                        strSQL = " select U_ItemCode, LineId, U_Quantity,U_WhsCode,U_TWhsCode,U_ProDocNo, U_ProLine 
                                        from [@SJ_PROR1]  where DocEntry = '" & SqlStr(sDocEntry) & "' order by LineId "

                        oGLineDT = Get_DataRow(strSQL, Connection, "")
                        ' A request without lines creates no transfer and writes nothing back.
                        ' U_STDoc stays empty, so ZCCreate remains available.
                        If oGLineDT.Length > 0 Then
                            ' One transfer line is written per request line, from U_WhsCode to
                            ' U_TWhsCode. Each line carries the batches allocated to that request
                            ' line.
                            For i As Integer = 0 To oGLineDT.Length - 1
                                ' Lines starts on its first line. Each pass fills the current
                                ' line, and the Lines.Add call at its end moves on to a new one;
                                ' batch rows follow the same pattern with BatchNumbers.Add.
                                oStockTransfer.Lines.ItemCode = oGLineDT(i).Item("U_ItemCode")
                                oStockTransfer.Lines.FromWarehouseCode = oGLineDT(i).Item("U_WhsCode")
                                oStockTransfer.Lines.WarehouseCode = oGLineDT(i).Item("U_TWhsCode")
                                ' The line quantity is the request line's U_Quantity. It is not
                                ' recomputed from the batch quantities added from SJ_BatchSelect
                                ' below.
                                oStockTransfer.Lines.Quantity = oGLineDT(i).Item("U_Quantity")
                                ' The U_Base fields point the transfer line back to this request
                                ' and its line. U_ROWDoc and U_ROWLine carry the production order
                                ' number and line copied from the request line.
                                oStockTransfer.Lines.UserFields.Fields.Item("U_BaseEntry").Value = sDocEntry
                                oStockTransfer.Lines.UserFields.Fields.Item("U_BaseNum").Value = oForm.Items.Item("DocNum").Specific.string
                                oStockTransfer.Lines.UserFields.Fields.Item("U_BaseLine").Value = CStr(oGLineDT(i).Item("LineId"))
                                oStockTransfer.Lines.UserFields.Fields.Item("U_BaseType").Value = "SJ_PROR"
                                oStockTransfer.Lines.UserFields.Fields.Item("U_ROWDoc").Value = CStr(oGLineDT(i).Item("U_ProDocNo"))
                                oStockTransfer.Lines.UserFields.Fields.Item("U_ROWLine").Value = CStr(oGLineDT(i).Item("U_ProLine"))

                                ' Batches are matched by request DocEntry and LineId, so only the
                                ' allocations made in the selection grid for this line go onto the
                                ' transfer.
                                strSQL = " select DistNumber,Quantity   from SJ_BatchSelect where DocEntry = '" & SqlStr(sDocEntry) & "'  and LineId = '" & SqlStr(oGLineDT(i).Item("LineId")) & "' and DocType='SJ_PROR' "
                                Dim oSubGLineDT() As System.Data.DataRow
                                oSubGLineDT = Get_DataRow(strSQL, Connection, "")
                                ' A line with no allocation rows is still added to the transfer,
                                ' with its quantity but without batch numbers.
                                If oSubGLineDT.Length > 0 Then
                                    For j As Integer = 0 To oSubGLineDT.Length - 1
                                        oStockTransfer.Lines.BatchNumbers.AddmisionDate = Now()
                                        oStockTransfer.Lines.BatchNumbers.BatchNumber = oSubGLineDT(j).Item("DistNumber")
                                        oStockTransfer.Lines.BatchNumbers.Quantity = oSubGLineDT(j).Item("Quantity")
                                        oStockTransfer.Lines.BatchNumbers.Add()
                                    Next
                                End If
                                oStockTransfer.Lines.Add()
                            Next

                            ' Add returns 0 on success, and any other value is an error code whose
                            ' text GetLastError supplies. On failure nothing is written back, so
                            ' the request keeps no STDoc and the allocations stay open.
                            If oStockTransfer.Add() <> 0 Then
                                SboCompany.GetLastError(iErrCode, sErrMsg)
                                SboApplication.MessageBox("创建失败!  " & sErrMsg, 1, "Ok", "", "")
                                Exit Sub
                            Else
                                Dim sDocNum As String
                                sDocNum = ""
                                ' GetNewObjectCode returns the key of the document just added. It
                                ' is stored as text in U_STDoc, where it later hides ZCCreate and
                                ' blocks cancelling.
                                SboCompany.GetNewObjectCode(sDocNum)

                                ' Along with the transfer number, this branch writes U_WddStatus
                                ' 'Y' again. Branch C writes only U_STDoc.
                                strSQL = "update [@SJ_PROR] set U_WddStatus='Y',U_STDoc='" & SqlStr(sDocNum) & "' where DocEntry= '" & SqlStr(Trim(oForm.Items.Item("DocEntry").Specific.String)) & "'"
                                ' Get_DataRow is used here only to run the update. Its returned
                                ' rows are ignored.
                                Get_DataRow(strSQL, Connection, "")

                                ' Setting DocStatus to 'N' takes these rows out of the 'Y'-only
                                ' sums in the batch selection queries, so the batches stop
                                ' counting as allocated for every other request.
                                strSQL = "  update SJ_BatchSelect set DocStatus = 'N' where DocType = 'SJ_PROR' and  DocEntry= '" & SqlStr(Trim(oForm.Items.Item("DocEntry").Specific.String)) & "'"
                                Get_DataRow(strSQL, Connection, "")

                                SboApplication.MessageBox("一键退料转储创建成功！", 1, "Ok", "", "")
                                ' Menu 1304 re-reads the record, so the form shows the document
                                ' number and status written by the updates above.
                                SboApplication.ActivateMenuItem("1304")
                            End If
                        End If
                        ' The shared SboCompany is cleared after use. Each later click sets it
                        ' again at the SetCompany call above.
                        SboCompany = Nothing
                        ' GC.Collect after SboCompany is released lets the runtime finalize the
                        ' COM wrappers of the DI objects made above sooner.
                        GC.Collect()
                        '1、如果是生产收货，创建待完工入库单进行退料，不需要创建转储单，并回写状态N，
                    ElseIf oForm.Items.Item("DocType").Specific.selected.value = "A" Then
                        Dim sSQL1 As String
                        Dim sSQL2 As String
                        Dim sSQL3 As String
                        ' blnIsCreateDoc turns True for any request line with a positive quantity,
                        ' whether or not that line has allocation rows. The receipt is then added
                        ' with whatever lines were built.
                        Dim blnIsCreateDoc As Boolean
                        blnIsCreateDoc = False
                        sSQL1 = ""
                        sSQL2 = ""
                        sSQL3 = ""
                        If Trim(oForm.Items.Item("WddStatus").Specific.selected.value) <> "Y" Then
                            SboApplication.SetStatusBarMessage("单据未批准状态，请先批准！", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            BubbleEvent = False
                            Exit Sub
                        End If
                        Dim oDBDHead1 As SAPbouiCOM.DBDataSource
                        Dim oDBDLine1 As SAPbouiCOM.DBDataSource
                        oDBDHead1 = oForm.DataSources.DBDataSources.Item("@SJ_PROR")
                        ' oDBDLine1 is the form's line data source, so the loop walks the lines as
                        ' currently loaded in the form and takes each LineId from there.
                        oDBDLine1 = oForm.DataSources.DBDataSources.Item("@SJ_PROR1")
                        Dim oDIDoc As SAPbobsCOM.Documents

                        SetCompany(True, SboApplication, SboCompany)

                        ' Type A builds one goods-receipt document. Its lines refer to production
                        ' order lines through BaseEntry and BaseLine read from the allocation
                        ' rows.
                        oDIDoc = SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oInventoryGenEntry)
                        Dim oMatrix As SAPbouiCOM.Matrix
                        oMatrix = oForm.Items.Item("Mat").Specific
                        For index As Integer = 0 To oDBDLine1.Size - 1
                            SboApplication.SetStatusBarMessage("正在收货 " & index + 1 & " 行", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            ' Allocations of one request line are summed per production order
                            ' line. For example, batches of 5 and 3 on the same order line give a
                            ' receipt quantity of 8.
                            sSQL1 = " select t0.BaseEntry,t0.BaseLine,sum(t0.Quantity)Quantity  
                                        from SJ_BatchSelect t0 --inner join [@SJ_PROR1] t1 on t0.DocEntry=t1.DocEntry and t0.LineId=t1.LineId and t0.DocType=t1.Object 
                                        where t0.DocEntry = '" & SqlStr(Trim(oForm.Items.Item("DocEntry").Specific.String)) & "'  and t0.LineId = '" & SqlStr(Trim(oDBDLine1.GetValue("LineId", index))) & " ' and DocType='SJ_PROR' 
                                        group by t0.BaseEntry,t0.BaseLine "
                            Dim oGLine As System.Data.DataRow()
                            oGLine = Get_DataRow(sSQL1, Connection, "")
                            ' Request lines with zero quantity add nothing to the receipt.
                            If oDBDLine1.GetValue("U_Quantity", index) > 0 Then
                                If oGLine.Length > 0 Then
                                    For i As Integer = 0 To oGLine.Length - 1
                                        oDIDoc.Lines.BaseEntry = oGLine(i).Item("BaseEntry")
                                        oDIDoc.Lines.BaseLine = oGLine(i).Item("BaseLine")
                                        oDIDoc.Lines.Quantity = oGLine(i).Item("Quantity")
                                        '实际收货仓库为生产订单主仓库
                                        oDIDoc.Lines.WarehouseCode = Trim(oDBDLine1.GetValue("U_TWhsCode", index))
                                        ' These user fields link the receipt line back to the
                                        ' request header and line. They match the U_Base fields
                                        ' written on the stock transfers.
                                        oDIDoc.Lines.UserFields.Fields.Item("U_BaseEntry").Value = Trim(oDBDHead1.GetValue("DocEntry", 0))
                                        oDIDoc.Lines.UserFields.Fields.Item("U_BaseLine").Value = Trim(oDBDLine1.GetValue("LineId", index))
                                        oDIDoc.Lines.UserFields.Fields.Item("U_BaseNum").Value = Trim(oDBDHead1.GetValue("DocNum", 0))
                                        oDIDoc.Lines.UserFields.Fields.Item("U_BaseType").Value = "SJ_PROR"
                                        '需要批次管理，转储单中添加批次
                                        If PublicClass.PublicFun.Item_IsManBtchNum(Trim(IIf(IsDBNull(oDBDLine1.GetValue("U_ItemCode", index)), 0, oDBDLine1.GetValue("U_ItemCode", index)))) = True Then
                                            ' Here batches are matched by production order line
                                            ' across the whole request, not by request line
                                            ' LineId.
                                            sSQL1 = " select t0.DistNumber,t0.Quantity from SJ_BatchSelect t0 
                                                                --inner join [@SJ_PROR1] t1 on t0.DocEntry=t1.DocEntry and t0.LineId=t1.LineId and t0.DocType=t1.Object 
                                                                where t0.BaseEntry = '" & SqlStr(oGLine(i).Item("BaseEntry")) & "'  and t0.BaseLine = '" & SqlStr(oGLine(i).Item("BaseLine")) & "' 
                                                                and t0.DocEntry = '" & SqlStr(Trim(oForm.Items.Item("DocEntry").Specific.String)) & "' and DocType='SJ_PROR' "
                                            Dim oLStockSelect1 As System.Data.DataRow()
                                            oLStockSelect1 = Get_DataRow(sSQL1, Connection, "")
                                            If oLStockSelect1.Length > 0 Then
                                                For j As Integer = 0 To oLStockSelect1.Length - 1

                                                    oDIDoc.Lines.BatchNumbers.BatchNumber = oLStockSelect1(j).Item("DistNumber")
                                                    oDIDoc.Lines.BatchNumbers.Quantity = oLStockSelect1(j).Item("Quantity")
                                                    oDIDoc.Lines.BatchNumbers.Add()
                                                Next
                                            End If
                                        End If
                                    Next
                                    ' Lines.Add runs once per request line, after every grouped
                                    ' row of that line has been written to the current DI line.
                                    oDIDoc.Lines.Add()
                                End If
                                blnIsCreateDoc = True

                            End If
                        Next
                        ' If no request line has a positive quantity, no receipt is added and the
                        ' request is left unchanged.
                        If blnIsCreateDoc = True Then
                            ' On failure only a message is shown. U_ReWODoc and the allocation
                            ' status stay unchanged, so ZCCreate can be pressed again.
                            If oDIDoc.Add() <> 0 Then
                                Dim iErr As Integer
                                Dim sMsg As String
                                sMsg = ""
                                SboCompany.GetLastError(iErr, sMsg)
                                SboApplication.MessageBox("生产退料创建失败！ -  " + sMsg, 1, "Ok", "", "")
                            Else
                                '获取新增的单据号，并更新在制品转储编号
                                Dim iNewDoc As Integer = Nothing
                                ' GetNewObjectCode is given an Integer here. The string
                                ' concatenation below writes the number into U_ReWODoc as text.
                                SboCompany.GetNewObjectCode(iNewDoc)
                                ' U_ReWODoc holds the key of the new goods receipt. Together with
                                ' U_STDoc it hides ZCCreate and blocks cancelling.
                                sSQL2 = "update [@SJ_PROR] set U_ReWODoc='" & iNewDoc & "' where DocEntry= '" & SqlStr(Trim(oForm.Items.Item("DocEntry").Specific.String)) & "'"
                                PublicFun.RecordSet(sSQL2, Connection, "")
                                sSQL2 = "  update SJ_BatchSelect set DocStatus = 'N' where DocType = 'SJ_PROR' and  DocEntry= '" & SqlStr(Trim(oForm.Items.Item("DocEntry").Specific.String)) & "'"
                                Get_DataRow(sSQL2, Connection, "")
                                ' The refresh runs before the success message, so the header
                                ' already shows U_ReWODoc when the message appears.
                                SboApplication.ActivateMenuItem("1304")
                                SboApplication.MessageBox("生产退料创建成功！", 1, "Ok", "", "")
                            End If
                        End If
                        SboCompany = Nothing
                        GC.Collect()
                    ElseIf oForm.Items.Item("DocType").Specific.selected.value = "C" Then
                        Dim sSQL1 As String
                        Dim sSQL2 As String
                        Dim blnIsCreateDoc As Boolean
                        sSQL1 = ""
                        sSQL2 = ""
                        blnIsCreateDoc = False
                        If Trim(oForm.Items.Item("WddStatus").Specific.selected.value) <> "Y" Then
                            SboApplication.SetStatusBarMessage("单据未批准状态，请先批准！", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            BubbleEvent = False
                            Exit Sub
                        End If
                        Dim oDIDoc As SAPbobsCOM.StockTransfer
                        ' SboCompany here is the instance prepared by the SetCompany call made
                        ' before the branch on the request type.
                        oDIDoc = SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oStockTransfer)
                        oDIDoc.DocDate = Now()
                        Dim oGLineDT() As System.Data.DataRow
                        sSQL1 = " select U_ItemCode, LineId, U_Quantity,U_WhsCode,U_TWhsCode,U_ProDocNo, U_ProLine 
                                        from [@SJ_PROR1]  where DocEntry = '" & SqlStr(sDocEntry) & "' order by LineId "

                        oGLineDT = Get_DataRow(sSQL1, Connection, "")
                        If oGLineDT.Length > 0 Then
                            For i As Integer = 0 To oGLineDT.Length - 1
                                oDIDoc.Lines.ItemCode = oGLineDT(i).Item("U_ItemCode")
                                oDIDoc.Lines.FromWarehouseCode = oGLineDT(i).Item("U_WhsCode")
                                oDIDoc.Lines.WarehouseCode = oGLineDT(i).Item("U_TWhsCode")
                                oDIDoc.Lines.Quantity = oGLineDT(i).Item("U_Quantity")
                                oDIDoc.Lines.UserFields.Fields.Item("U_BaseEntry").Value = sDocEntry
                                oDIDoc.Lines.UserFields.Fields.Item("U_BaseNum").Value = oForm.Items.Item("DocNum").Specific.string
                                oDIDoc.Lines.UserFields.Fields.Item("U_BaseLine").Value = CStr(oGLineDT(i).Item("LineId"))
                                oDIDoc.Lines.UserFields.Fields.Item("U_BaseType").Value = "SJ_PROR"
                                oDIDoc.Lines.UserFields.Fields.Item("U_ROWDoc").Value = CStr(oGLineDT(i).Item("U_ProDocNo"))
                                oDIDoc.Lines.UserFields.Fields.Item("U_ROWLine").Value = CStr(oGLineDT(i).Item("U_ProLine"))

                                sSQL1 = " select DistNumber,Quantity   from SJ_BatchSelect where DocEntry = '" & SqlStr(sDocEntry) & "'  and LineId = '" & SqlStr(oGLineDT(i).Item("LineId")) & "' and DocType='SJ_PROR' "
                                Dim oSubGLineDT() As System.Data.DataRow
                                oSubGLineDT = Get_DataRow(sSQL1, Connection, "")
                                If oSubGLineDT.Length > 0 Then
                                    For j As Integer = 0 To oSubGLineDT.Length - 1
                                        oDIDoc.Lines.BatchNumbers.AddmisionDate = Now()
                                        oDIDoc.Lines.BatchNumbers.BatchNumber = oSubGLineDT(j).Item("DistNumber")
                                        oDIDoc.Lines.BatchNumbers.Quantity = oSubGLineDT(j).Item("Quantity")
                                        oDIDoc.Lines.BatchNumbers.Add()
                                    Next
                                End If
                                ' As in type B, one transfer line is opened per request line,
                                ' whether or not it had allocations.
                                oDIDoc.Lines.Add()
                            Next

                            If oDIDoc.Add() <> 0 Then
                                SboCompany.GetLastError(iErrCode, sErrMsg)
                                SboApplication.MessageBox("创建失败!  " & sErrMsg, 1, "Ok", "", "")
                                Exit Sub
                            Else

                                Dim sDocNum As String
                                sDocNum = ""
                                SboCompany.GetNewObjectCode(sDocNum)

                                ' Only U_STDoc is written. Its non-empty value is what later hides
                                ' ZCCreate and blocks cancelling.
                                sSQL1 = "update [@SJ_PROR] set U_STDoc='" & SqlStr(sDocNum) & "' where DocEntry= '" & SqlStr(Trim(oForm.Items.Item("DocEntry").Specific.String)) & "'"
                                Get_DataRow(sSQL1, Connection, "")

                                sSQL1 = "  update SJ_BatchSelect set DocStatus = 'N' where DocType = 'SJ_PROR' and  DocEntry= '" & SqlStr(Trim(oForm.Items.Item("DocEntry").Specific.String)) & "'"
                                Get_DataRow(sSQL1, Connection, "")

                                SboApplication.MessageBox("一键退料转储创建成功！", 1, "Ok", "", "")
                                SboApplication.ActivateMenuItem("1304")
                            End If
                        End If
                        SboCompany = Nothing
                        GC.Collect()

                        '1、如果是生产收货，创建待完工入库单进行收货，不需要创建转储单，并回写状态N，
                    ElseIf oForm.Items.Item("DocType").Specific.selected.value = "D" Then
                        Dim sSQL1 As String
                        Dim sSQL2 As String
                        Dim sSQL3 As String
                        Dim blnIsCreateDoc As Boolean
                        sSQL1 = ""
                        sSQL2 = ""
                        sSQL3 = ""
                        blnIsCreateDoc = False
                        If Trim(oForm.Items.Item("WddStatus").Specific.selected.value) <> "Y" Then
                            SboApplication.SetStatusBarMessage("单据未批准状态，请先批准！", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            BubbleEvent = False
                            Exit Sub
                        End If
                        Dim oDBDHead1 As SAPbouiCOM.DBDataSource
                        Dim oDBDLine1 As SAPbouiCOM.DBDataSource
                        oDBDHead1 = oForm.DataSources.DBDataSources.Item("@SJ_PROR")
                        oDBDLine1 = oForm.DataSources.DBDataSources.Item("@SJ_PROR1")
                        Dim oDIDoc As SAPbobsCOM.Documents

                        ' Type D builds a goods receipt from the form's line data source like type
                        ' A, using the SboCompany prepared before the branch choice.
                        oDIDoc = SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oInventoryGenEntry)
                        Dim oMatrix As SAPbouiCOM.Matrix
                        oMatrix = oForm.Items.Item("Mat").Specific
                        For index As Integer = 0 To oDBDLine1.Size - 1
                            SboApplication.SetStatusBarMessage("正在收货 " & index + 1 & " 行", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            ' Type D reads each allocated batch row with its own warehouse and
                            ' batch number, not the sums per order line that type A uses.
                            sSQL1 = " select t0.BaseEntry, t0.Quantity   ,WhsCode  ,DistNumber
                                        from SJ_BatchSelect t0 --inner join [@SJ_PROR1] t1 on t0.DocEntry=t1.DocEntry and t0.LineId=t1.LineId and t0.DocType=t1.Object 
                                        where t0.DocEntry = '" & SqlStr(Trim(oForm.Items.Item("DocEntry").Specific.String)) & "' 
                                        and t0.LineId = '" & SqlStr(Trim(oDBDLine1.GetValue("LineId", index))) & " ' and DocType='SJ_PROR'  "
                            Dim oGLine As System.Data.DataRow()
                            oGLine = Get_DataRow(sSQL1, Connection, "")
                            ' As in type A, a line whose U_Quantity text converts to 0 or less
                            ' contributes nothing and does not set blnIsCreateDoc.
                            If oDBDLine1.GetValue("U_Quantity", index) > 0 Then
                                If oGLine.Length > 0 Then
                                    For i As Integer = 0 To oGLine.Length - 1
                                        oDIDoc.Lines.BaseEntry = oGLine(i).Item("BaseEntry")
                                        oDIDoc.Lines.Quantity = oGLine(i).Item("Quantity")
                                        ' Type D sets the base type to production order (202)
                                        ' explicitly, with BaseEntry from the batch row.
                                        oDIDoc.Lines.BaseType = 202
                                        ' The receiving warehouse is taken from the batch row, not
                                        ' from the request line.
                                        oDIDoc.Lines.WarehouseCode = oGLine(i).Item("WhsCode")

                                        oDIDoc.Lines.UserFields.Fields.Item("U_BaseEntry").Value = Trim(oDBDHead1.GetValue("DocEntry", 0))
                                        oDIDoc.Lines.UserFields.Fields.Item("U_BaseLine").Value = Trim(oDBDLine1.GetValue("LineId", index))
                                        oDIDoc.Lines.UserFields.Fields.Item("U_BaseNum").Value = Trim(oDBDHead1.GetValue("DocNum", 0))
                                        oDIDoc.Lines.UserFields.Fields.Item("U_BaseType").Value = "SJ_PROR"

                                        ' The batch number and quantity come from the same
                                        ' allocation row that supplied the line's quantity and
                                        ' warehouse.
                                        If PublicClass.PublicFun.Item_IsManBtchNum(Trim(IIf(IsDBNull(oDBDLine1.GetValue("U_ItemCode", index)), 0, oDBDLine1.GetValue("U_ItemCode", index)))) = True Then
                                            oDIDoc.Lines.BatchNumbers.BatchNumber = oGLine(i).Item("DistNumber")
                                            oDIDoc.Lines.BatchNumbers.Quantity = oGLine(i).Item("Quantity")
                                            oDIDoc.Lines.BatchNumbers.Add()
                                        End If

                                    Next
                                    ' Lines.Add runs once per request line, after all of that
                                    ' line's allocation rows have been applied.
                                    oDIDoc.Lines.Add()
                                End If
                                blnIsCreateDoc = True
                            End If
                        Next
                        If blnIsCreateDoc = True Then
                            If oDIDoc.Add() <> 0 Then
                                Dim iErr As Integer
                                Dim sMsg As String
                                sMsg = ""
                                SboCompany.GetLastError(iErr, sMsg)
                                SboApplication.MessageBox("生产收货创建失败！ -  " + sMsg, 1, "Ok", "", "")
                            Else
                                '获取新增的单据号，并更新在制品转储编号
                                Dim iNewDoc As Integer = 0
                                SboCompany.GetNewObjectCode(iNewDoc)
                                ' The new receipt key goes into U_ReWODoc, the same field type A
                                ' uses. FormDataEvent and Menu_Cancel test that field.
                                sSQL2 = "update [@SJ_PROR] set U_ReWODoc='" & iNewDoc & "' where DocEntry= '" & SqlStr(Trim(oForm.Items.Item("DocEntry").Specific.String)) & "'"
                                PublicFun.RecordSet(sSQL2, Connection, "")
                                sSQL2 = "  update SJ_BatchSelect set DocStatus = 'N' where DocType = 'SJ_PROR' and  DocEntry= '" & SqlStr(Trim(oForm.Items.Item("DocEntry").Specific.String)) & "'"
                                Get_DataRow(sSQL2, Connection, "")
                                SboApplication.ActivateMenuItem("1304")
                                SboApplication.MessageBox("生产收货创建成功！", 1, "Ok", "", "")
                            End If
                        End If
                        SboCompany = Nothing
                        GC.Collect()
                    End If
                ElseIf pVal.BeforeAction = False AndAlso pVal.ItemUID = "AppDoc" Then
                    ' Approval works only on a saved record in OK mode, so the DocEntry read below
                    ' belongs to a stored request.
                    If Not (oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE) Then
                        SboApplication.SetStatusBarMessage("请在确定模式下执行此操作！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        BubbleEvent = False
                        Exit Sub
                    Else
                        ' Approval writes status 'Y' straight to the table, outside the form's own
                        ' update, so the record is refreshed afterwards.
                        If PublicClass.PublicFun.Set_MsgBox(GlobalObject.SboApplication, SBOLanguage, "是否确认当前领料申请内容，并批准确认?", "Whether To close selected order?", "是", "否", "Yes", "No") = False Then
                            BubbleEvent = False
                            Exit Sub
                        End If
                    End If
                    oForm.Freeze(True)
                    ' The status is written straight to the table by DocEntry. The form's own data
                    ' is not saved, so any unsaved edits are not part of this step.
                    PublicClass.PublicFun.RecordSet("update [@SJ_PROR] Set U_WddStatus = 'Y' WHERE docentry = '" & SqlStr(Trim(oForm.Items.Item("DocEntry").Specific.String)) & "'", GlobalObject.Connection, "")
                    ' VB converts the number 1304 to text for ActivateMenuItem. The refresh
                    ' reloads the header so the form shows status 'Y'.
                    SboApplication.ActivateMenuItem(1304)
                    SboApplication.SetStatusBarMessage("确认成功！", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                    oForm.Freeze(False)
                ElseIf pVal.BeforeAction = False AndAlso pVal.ItemUID = "UnApp" AndAlso oForm.Items.Item(pVal.ItemUID).Enabled = True Then
                    If Not (oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE) Then
                        SboApplication.SetStatusBarMessage("请在确定模式下执行此操作！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        BubbleEvent = False
                        Exit Sub
                    Else
                        If PublicClass.PublicFun.Set_MsgBox(GlobalObject.SboApplication, SBOLanguage, "是否确认反审核当前单据到计划状态?", "is go on", "是", "否", "Yes", "No") = False Then
                            BubbleEvent = False
                            Exit Sub
                        End If
                    End If
                    ' Revoking sets status 'R', which reopens the lines and allocations for
                    ' editing.
                    Dim sUpdateSql As String = " update [@SJ_PROR] set U_WddStatus = 'R' where DocEntry = '" & SqlStr(oForm.Items.Item("DocEntry").Specific.string) & "'" & vbLf
                    ' The update runs through Get_DataRow and its result is ignored. The
                    ' allocations in SJ_BatchSelect are not touched, so they keep counting as
                    ' allocated while the request is edited again.
                    PublicFun.Get_DataRow(sUpdateSql, GlobalObject.Connection, "")
                    oForm.Items.Item("DocType").Enabled = False
                    oForm.Items.Item("Mat").Enabled = False
                    oForm.Items.Item("AppDoc").Visible = True
                    SboApplication.ActivateMenuItem("1304")
                    oForm.Freeze(False)
                    SboApplication.MessageBox("反审核确认完毕!", 1, "确认", "", "")
                ElseIf pVal.BeforeAction = False AndAlso pVal.ItemUID = "ProReceipt" Then
                    ' Picking production orders or returns adds lines to a new request, so both
                    ' buttons require add mode.
                    If Not (oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE) Then
                        SboApplication.SetStatusBarMessage("请在添加模式下执行此操作！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        BubbleEvent = False
                        Exit Sub
                    End If
                    ' GlobalObject.sDocType is set before the list form is created, the same
                    ' hand-off the batch selection uses.
                    GlobalObject.sDocType = oForm.Items.Item("DocType").Specific.selected.value
                    oForm = FormCreate(SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.生产退料_申请_选择清单.xml"), FormCount, "")
                    Form_ModuleHas.Add(pVal.FormUID, oForm.UniqueID)
                    Module_FormModuleHas.Add(oForm.UniqueID, pVal.FormUID)
                    SboApplication.SetStatusBarMessage("正在加载数据，请稍后...！", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                    ' The selection list is filled through its DataLoad button and made visible
                    ' only after loading finishes.
                    oForm.Items.Item("DataLoad").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                    oForm.Visible = True
                    SboApplication.SetStatusBarMessage("数据加载完成！", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                ElseIf pVal.BeforeAction = False AndAlso pVal.ItemUID = "Return" Then
                    ' Return repeats the ProReceipt steps with the same form resource. The two
                    ' buttons differ only in their ItemUID.
                    If Not (oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE) Then
                        SboApplication.SetStatusBarMessage("请在添加模式下执行此操作！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        BubbleEvent = False
                        Exit Sub
                    End If
                    GlobalObject.sDocType = oForm.Items.Item("DocType").Specific.selected.value
                    oForm = FormCreate(SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.生产退料_申请_选择清单.xml"), FormCount, "")
                    Form_ModuleHas.Add(pVal.FormUID, oForm.UniqueID)
                    Module_FormModuleHas.Add(oForm.UniqueID, pVal.FormUID)
                    SboApplication.SetStatusBarMessage("正在加载数据，请稍后...！", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                    oForm.Items.Item("DataLoad").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                    oForm.Visible = True
                    SboApplication.SetStatusBarMessage("数据加载完成！", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                End If
            Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                ' After a successful add the form stays in add mode, so the defaults are rebuilt
                ' for the next request.
                If pVal.ItemUID = "1" And pVal.BeforeAction = False And pVal.ActionSuccess = True And oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                    ' Set_FormData resets user, date and lines, so each request added in a row
                    ' starts from clean defaults.
                    Set_FormData(oForm)
                End If
            Case SAPbouiCOM.BoEventTypes.et_COMBO_SELECT
                Dim oDBDHead As SAPbouiCOM.DBDataSource
                Dim oDBDLine As SAPbouiCOM.DBDataSource
                Dim oMatrix As SAPbouiCOM.Matrix
                oDBDHead = oForm.DataSources.DBDataSources.Item("@SJ_PROR")
                oDBDLine = oForm.DataSources.DBDataSources.Item("@SJ_PROR1")
                oMatrix = oForm.Items.Item("Mat").Specific
                ' Changing the type clears all entered lines and leaves one empty row. Column
                ' editability follows the type: A edits neither item nor source warehouse, B only
                ' the source warehouse, C both, D only the item.
                If pVal.ItemUID = "DocType" AndAlso pVal.BeforeAction = False AndAlso oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                    ' The new type is read from the header data source, which the bound DocType
                    ' combo has already updated when this after-action event runs.
                    If Trim(oDBDHead.GetValue("U_DocType", 0)) = "A" Then
                        ' The Try blocks ignore errors from the matrix calls, and the Finally
                        ' always thaws the form. A failure can therefore leave the columns with
                        ' their previous editability.
                        Try
                            oForm.Freeze(True)
                            oDBDLine.Clear()
                            oMatrix.LoadFromDataSource()
                            ' After the lines are cleared and reloaded, AddRow(1) leaves exactly
                            ' one empty row for entry.
                            oMatrix.AddRow(1)
                            oMatrix.Columns.Item("ItemCode").Editable = False
                            oMatrix.Columns.Item("WhsCode").Editable = False
                        Catch ex As Exception
                        Finally
                            oForm.Freeze(False)
                        End Try
                    ElseIf Trim(oDBDHead.GetValue("U_DocType", 0)) = "B" Then
                        Try
                            oForm.Freeze(True)
                            oDBDLine.Clear()
                            oMatrix.LoadFromDataSource()
                            oMatrix.AddRow(1)
                            oMatrix.Columns.Item("ItemCode").Editable = False
                            oMatrix.Columns.Item("WhsCode").Editable = True
                        Catch ex As Exception
                        Finally
                            oForm.Freeze(False)
                        End Try
                    ElseIf Trim(oDBDHead.GetValue("U_DocType", 0)) = "C" Then
                        Try
                            oForm.Freeze(True)
                            oDBDLine.Clear()
                            oMatrix.LoadFromDataSource()
                            oMatrix.Columns.Item("ItemCode").Editable = True
                            oMatrix.Columns.Item("WhsCode").Editable = True
                            oMatrix.AddRow(1)

                        Catch ex As Exception
                        Finally
                            oForm.Freeze(False)
                        End Try
                    ElseIf Trim(oDBDHead.GetValue("U_DocType", 0)) = "D" Then
                        Try
                            oForm.Freeze(True)
                            oDBDLine.Clear()
                            oMatrix.LoadFromDataSource()
                            oMatrix.Columns.Item("ItemCode").Editable = True
                            oMatrix.Columns.Item("WhsCode").Editable = False
                            oMatrix.AddRow(1)

                        Catch ex As Exception
                        Finally
                            oForm.Freeze(False)
                        End Try
                    End If

                End If

            Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                Dim oMatrix As SAPbouiCOM.Matrix
                oMatrix = oForm.Items.Item("Mat").Specific
                If pVal.BeforeAction = False Then
                    Dim oDT() As System.Data.DataRow
                    Dim sSQL As String = ""
                    If pVal.ItemUID = "Mat" Then
                        If pVal.ColUID = "WhsCode" Then
                            Try
                                ' The warehouse list returns its code in field "WhsCode" for both
                                ' the source and target columns. Errors from an empty choice or a
                                ' locked cell are ignored.
                                oMatrix.Columns.Item("WhsCode").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "WhsCode", 0)
                            Catch ex As Exception
                            End Try
                            sSQL = "select WhsName  from OWHS t0 where t0.WhsCode='" & SqlStr(Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "WhsCode", 0)) & "'"
                            oDT = Get_DataRow(sSQL, Connection, "")
                            Try
                                ' oDT(0) throws when the code has no OWHS row. The exception is
                                ' caught and the name cell is left as it was.
                                oMatrix.Columns.Item("WhsName").Cells.Item(pVal.Row).Specific.string = oDT(0).Item(0)
                            Catch ex As Exception
                            End Try
                        End If
                        ' The target-warehouse column repeats the source-column steps, writing
                        ' into TWhsCode and TWhsName.
                        If pVal.ColUID = "TWhsCode" Then
                            Try
                                oMatrix.Columns.Item("TWhsCode").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "WhsCode", 0)
                            Catch ex As Exception
                            End Try
                            sSQL = "select WhsName  from OWHS t0 where t0.WhsCode='" & SqlStr(Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "WhsCode", 0)) & "'"
                            oDT = Get_DataRow(sSQL, Connection, "")
                            Try
                                oMatrix.Columns.Item("TWhsName").Cells.Item(pVal.Row).Specific.string = oDT(0).Item(0)
                            Catch ex As Exception
                            End Try
                        End If
                        If pVal.ColUID = "ItemCode" Then
                            Try
                                oMatrix.Columns.Item("ItemCode").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "ItemCode", 0)
                            Catch ex As Exception

                            End Try
                            ' isnull turns missing names and warehouses into empty text. An item
                            ' without a default or workshop warehouse therefore clears those cells
                            ' instead of raising an error.
                            sSQL = "select ItemName,isnull(t0.U_ItemGG,'') 规格,isnull(t0.DfltWH,'') 默认仓库,isnull(t1.WhsName,'') 默认仓库名称,
                                                isnull(t0.U_PrdWhsCode,'') 车间仓库 ,isnull(t2.WhsName,'') 车间仓库名称 
                                            from OITM t0 left join OWHS t1 on t0.DfltWH=t1.WhsCode
                                            left join OWHS t2 on t0.U_PrdWhsCode=t2.WhsCode 
                                            where t0.ItemCode='" & SqlStr(Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "ItemCode", 0)) & "'"
                            oDT = Get_DataRow(sSQL, Connection, "")
                            Try
                                oMatrix.Columns.Item("ItemName").Cells.Item(pVal.Row).Specific.string = oDT(0).Item(0)
                            Catch ex As Exception
                            End Try
                            Try
                                oMatrix.Columns.Item("ItemGG").Cells.Item(pVal.Row).Specific.string = oDT(0).Item("规格")
                            Catch ex As Exception
                            End Try
                            ' Types A and C fill only the target warehouse, with the item's
                            ' default warehouse. Type B also fills the source with the item's
                            ' U_PrdWhsCode workshop warehouse.
                            If oForm.Items.Item("DocType").Specific.selected.value = "A" Or oForm.Items.Item("DocType").Specific.selected.value = "C" Then
                                Try
                                    oMatrix.Columns.Item("TWhsCode").Cells.Item(pVal.Row).Specific.string = oDT(0).Item("默认仓库")
                                Catch ex As Exception
                                End Try
                                Try
                                    oMatrix.Columns.Item("TWhsName").Cells.Item(pVal.Row).Specific.string = oDT(0).Item("默认仓库名称")
                                Catch ex As Exception
                                End Try
                            ElseIf oForm.Items.Item("DocType").Specific.selected.value = "B" Then
                                Try
                                    oMatrix.Columns.Item("WhsCode").Cells.Item(pVal.Row).Specific.string = oDT(0).Item("车间仓库")
                                Catch ex As Exception
                                End Try
                                Try
                                    oMatrix.Columns.Item("WhsName").Cells.Item(pVal.Row).Specific.string = oDT(0).Item("车间仓库名称")
                                Catch ex As Exception
                                End Try
                                Try
                                    oMatrix.Columns.Item("TWhsCode").Cells.Item(pVal.Row).Specific.string = oDT(0).Item("默认仓库")
                                Catch ex As Exception
                                End Try
                                Try
                                    oMatrix.Columns.Item("TWhsName").Cells.Item(pVal.Row).Specific.string = oDT(0).Item("默认仓库名称")
                                Catch ex As Exception
                                End Try
                            End If
                            ' A hand-picked item is not tied to a production order, so any order
                            ' reference left from an earlier choice on this row is cleared.
                            oMatrix.Columns.Item("ProDocNo").Cells.Item(pVal.Row).Specific.string = ""
                            oMatrix.Columns.Item("ProLine").Cells.Item(pVal.Row).Specific.string = ""
                        End If
                        If pVal.ColUID = "AcctCode" Then
                            Try
                                ' The account cell and its name are filled like the warehouse
                                ' columns. A failed write or an unknown code leaves the cells
                                ' unchanged.
                                oMatrix.Columns.Item("AcctCode").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "AcctCode", 0)
                            Catch ex As Exception
                            End Try
                            sSQL = "select AcctName from OACT t0 where t0.AcctCode='" & SqlStr(Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "AcctCode", 0)) & "'"
                            oDT = Get_DataRow(sSQL, Connection, "")
                            Try
                                oMatrix.Columns.Item("AcctName").Cells.Item(pVal.Row).Specific.string = oDT(0).Item(0)
                            Catch ex As Exception
                            End Try
                        End If
                    End If
                End If
            Case SAPbouiCOM.BoEventTypes.et_KEY_DOWN
            Case SAPbouiCOM.BoEventTypes.et_GOT_FOCUS
            Case SAPbouiCOM.BoEventTypes.et_LOST_FOCUS


        End Select
    End Sub

    ''' <summary>
    ''' Handles menus for the active form, keyed by menu UID and BeforeAction. The 1282 and 1281
    ''' branches each disable their own menu and enable the other, while the 1288 to 1291 branches
    ''' enable both.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.ActiveForm
        If (pVal.MenuUID = "1288" Or pVal.MenuUID = "1289" Or pVal.MenuUID = "1290" Or pVal.MenuUID = "1291") And pVal.BeforeAction = False Then
            oForm.EnableMenu("1282", True)
            oForm.EnableMenu("1281", True)
        ElseIf pVal.MenuUID = "6913" And pVal.BeforeAction = True Then
            ' Cancelling 6913 in the before-action pass stops that menu from running on this form.
            BubbleEvent = False
        ElseIf pVal.MenuUID = "1282" And pVal.BeforeAction = False Then
            oForm.EnableMenu("1282", False)
            oForm.EnableMenu("1281", True)
            ' Set_FormData loads user, date and a fresh line set once the form has switched after
            ' 1282.
            Set_FormData(oForm)
        ElseIf pVal.MenuUID = "1281" And pVal.BeforeAction = False Then
            oForm.EnableMenu("1282", True)
            oForm.EnableMenu("1281", False)
        ElseIf pVal.MenuUID = "1292" And pVal.BeforeAction = False Then
            oForm = SboApplication.Forms.ActiveForm
            ' The row is added through the shared helper, given this form's line table, matrix and
            ' the ItemCode column.
            Menu_Add_MatrixRow("@SJ_PROR1", "Mat", oForm, "ItemCode", "")
        ElseIf pVal.MenuUID = "1293" And pVal.BeforeAction = False Then
            Try
                Dim oMatrix As SAPbouiCOM.Matrix
                oMatrix = oForm.Items.Item("Mat").Specific
                ' FlushToDataSource runs first so edits still in the matrix reach the data source
                ' before records are inspected. LoadFromDataSource at the end shows the result.
                oMatrix.FlushToDataSource()
                Dim oDBLDetail As SAPbouiCOM.DBDataSource
                oDBLDetail = oForm.DataSources.DBDataSources.Item("@SJ_PROR1")
                Dim i As Integer = 0
                ' For example, records with item codes X, '', Y, '' (Size 4): index 1 is removed,
                ' leaving X, Y, ''. X and Y get VisOrder 1 and 2, and the kept blank last record
                ' gets 3.
                If oDBLDetail.Size > 1 Then
                    ' RemoveRecord shifts later records down, so i advances only when a record is
                    ' kept. The last record is never removed.
                    While i < oDBLDetail.Size
                        ' Every record except the last that has an empty U_ItemCode is removed. The
                        ' kept records are renumbered with VisOrder starting at 1.
                        If Not i = oDBLDetail.Size - 1 AndAlso Trim(oDBLDetail.GetValue("U_ItemCode", i)) = "" Then
                            oDBLDetail.RemoveRecord(i)
                        Else
                            oDBLDetail.SetValue("VisOrder", i, i + 1)
                            i += 1
                        End If
                    End While
                ElseIf oDBLDetail.Size = 1 Then
                    ' A single record is never removed and simply gets VisOrder 1.
                    oDBLDetail.SetValue("VisOrder", i, i + 1)
                End If
                oMatrix.LoadFromDataSource()

            Catch ex As Exception
            End Try
        ElseIf pVal.MenuUID = "1284" And pVal.BeforeAction = True Then
            ' Cancel runs only after the user confirms. Menu_Cancel can still cancel the menu
            ' through BubbleEvent.
            If PublicClass.PublicFun.Set_MsgBox(GlobalObject.SboApplication, SBOLanguage, "确认要取消单据?", "Do you want to delete this record?", "是", "否", "Yes", "No") = True Then
                Menu_Cancel(pVal, BubbleEvent)
            Else
                BubbleEvent = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' The layout key comes from whichever form is active, so it is the DocEntry shown on the
    ''' request form in front.
    ''' </summary>
    Public Sub LayoutKeyInfo(ByRef BOInfo As SAPbouiCOM.LayoutKeyInfo, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        oForm = SboApplication.Forms.ActiveForm
        ' Print layouts are keyed by the request's DocEntry.
        BOInfo.LayoutKey = Trim(oForm.Items.Item("DocEntry").Specific.string)
    End Sub

    ''' <summary>
    ''' All work happens in the before-action pass: the form is built from the docFormXml resource,
    ''' its modes are set by user rights, and it is shown. The after-action pass does nothing.
    ''' </summary>
    Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, ByVal docFormXml As String, ByVal bModule As Boolean)
        Dim oForm As SAPbouiCOM.Form
        If pVal.BeforeAction = True Then
            oForm = FormCreate_AddFields(SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(docFormXml), FormCount, Connection, "", "")
            ' Superusers get the form's default modes. Other users with right "F" get all modes
            ' (-1). Everyone else gets view and find only, starting in OK mode.
            If Check_IsSuperUser(SboApplication.Company.UserName, Connection) = False Then
                If Get_FormRight("CALRAVEX_PROR", SboApplication.Company.UserName, Connection) = "F" Then
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_All
                Else
                    oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_View
                    ' SupportedModes is a flag set, so adding afm_Find keeps afm_View.
                    oForm.SupportedModes += SAPbouiCOM.BoAutoFormMode.afm_Find
                End If
            Else

            End If
            ' Set_FormData runs for every user, including view-only users whose form has just been
            ' switched to OK mode.
            Set_FormData(oForm)
            oForm.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' Menu_Cancel is reached only from the confirmed 1284 branch of MenuEvent. Any check that sets
    ''' BubbleEvent = False stops the cancel menu through the shared ByRef flag.
    ''' </summary>
    Private Sub Menu_Cancel(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.ActiveForm
        Dim oDBDHead As SAPbouiCOM.DBDataSource
        oDBDHead = oForm.DataSources.DBDataSources.Item("@SJ_PROR")
        Dim strSQL As String = ""
        If pVal.BeforeAction = True Then
            ' OK mode ensures the DocEntry used in the delete and update is the saved record shown
            ' in the form.
            If Not oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                SboApplication.SetStatusBarMessage("请在确定模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                BubbleEvent = False
                Exit Sub
            End If
            ' Cancelling requires OK mode and a request that is not already cancelled, not
            ' approved and has no created documents. An approved request must be revoked first.
            If Trim(oDBDHead.GetValue("U_WddStatus", 0)) = "C" Then
                SboApplication.SetStatusBarMessage("当前单据已经取消,操作终止!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                BubbleEvent = False
                Exit Sub
            End If
            If Trim(oDBDHead.GetValue("U_WddStatus", 0)) = "Y" Then
                SboApplication.SetStatusBarMessage("单据已批准不允许取消，需要取消请先反审!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                BubbleEvent = False
                Exit Sub
            End If

            If Trim(oDBDHead.GetValue("U_STDoc", 0)) <> "" Or Trim(oDBDHead.GetValue("U_ReWODoc", 0)) <> "" Then
                SboApplication.SetStatusBarMessage("单据创建单据，不允许取消!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                BubbleEvent = False
                Exit Sub
            End If

            ' Both statements run in one call. The allocations are deleted first, so the request's
            ' batches stop counting as allocated, and then the status becomes 'C'.
            strSQL = " 
                  delete [SJ_BatchSelect] where DocType='SJ_PROR' and DocEntry = '" & SqlStr(oForm.Items.Item("DocEntry").Specific.string) & "'
                  update [@SJ_PROR] set U_WddStatus ='C' where DocEntry = '" & SqlStr(oForm.Items.Item("DocEntry").Specific.string) & "'"
            PublicClass.PublicFun.RecordSet(strSQL, Connection, "")
            ' The refresh reloads the header, so FormDataEvent sees status 'C' and hides ZCCreate
            ' and the editing buttons.
            SboApplication.ActivateMenuItem(1304)
            SboApplication.SetStatusBarMessage("单据取消成功!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
        End If
    End Sub

    Private Sub Set_FormData(ByVal oForm As SAPbouiCOM.Form)
        Dim sDate, sUser As String
        sDate = Get_NowDate(Connection)
        sUser = SboApplication.Company.UserName
        Dim oDBDHead As SAPbouiCOM.DBDataSource
        Dim oMatrix As SAPbouiCOM.Matrix
        oMatrix = oForm.Items.Item("Mat").Specific
        ' This outer freeze spans the whole reset. The type-specific blocks below freeze and thaw
        ' again inside it, and the final Freeze(False) closes it.
        oForm.Freeze(True)
        ' Set_FormData resets a new request: it sets the user and the server date, shows the first
        ' pane and rebuilds the lines. Only types A, B and C are handled here.
        oForm.ReportType = "A006"
        Menu_Add_MatrixRest("@SJ_PROR1", "Mat", oForm)

        Dim oDBDLine As SAPbouiCOM.DBDataSource
        Set_ItemValue_DBS("U_DocUser", oForm, sUser, "@SJ_PROR", "WL_XL")

        oForm.Items.Item("DocDate").Specific.string = sDate
        ' Clicking F1 sets PaneLevel 1 through the click handler above.
        oForm.Items.Item("F1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)

        oDBDHead = oForm.DataSources.DBDataSources.Item("@SJ_PROR")
        oDBDLine = oForm.DataSources.DBDataSources.Item("@SJ_PROR1")
        ' Only ItemCode editability is set here. WhsCode keeps the state left by the form
        ' definition or by an earlier DocType selection.
        If Trim(oDBDHead.GetValue("U_DocType", 0)) = "A" Then
            Try
                oForm.Freeze(True)
                oDBDLine.Clear()
                oMatrix.LoadFromDataSource()
                oMatrix.AddRow(1)
                oMatrix.Columns.Item("ItemCode").Editable = False

            Catch ex As Exception
            Finally
                oForm.Freeze(False)
            End Try
        ElseIf Trim(oDBDHead.GetValue("U_DocType", 0)) = "B" Then
            Try
                oForm.Freeze(True)
                oDBDLine.Clear()
                oMatrix.LoadFromDataSource()
                oMatrix.AddRow(1)
                oMatrix.Columns.Item("ItemCode").Editable = False

            Catch ex As Exception
            Finally
                oForm.Freeze(False)
            End Try
        ElseIf Trim(oDBDHead.GetValue("U_DocType", 0)) = "C" Then
            Try
                oForm.Freeze(True)
                oDBDLine.Clear()
                oMatrix.LoadFromDataSource()
                oMatrix.AddRow(1)
                oMatrix.Columns.Item("ItemCode").Editable = True
            Catch ex As Exception
            Finally
                oForm.Freeze(False)
            End Try
        End If

        oForm.Freeze(False)
    End Sub

    Public Sub FormDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        Dim oMatrix As SAPbouiCOM.Matrix
        Dim oDBDHead As SAPbouiCOM.DBDataSource
        ' Only the after-action pass is handled, once the record has been loaded or added and the
        ' header data source holds the stored values.
        If BusinessObjectInfo.BeforeAction = False Then
            oForm = SboApplication.Forms.Item(BusinessObjectInfo.FormUID)
            oMatrix = oForm.Items.Item("Mat").Specific
            oDBDHead = oForm.DataSources.DBDataSources.Item("@SJ_PROR")
            Try
                oForm.Freeze(True)
                oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                ' After a load or an add, the form state follows U_WddStatus. 'R' allows editing
                ' and approval. Any other status locks the header and lines.
                If oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                    ' In add mode the form is reset to defaults instead of applying the status
                    ' rules below.
                    Set_FormData(oForm)
                ElseIf oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                    ' Both 1282 and 1281 are enabled again whenever a saved record is shown.
                    oForm.EnableMenu("1282", True)
                    oForm.EnableMenu("1281", True)
                    If Trim(oDBDHead.GetValue("U_WddStatus", 0)) = "R" Then
                        oForm.Items.Item("AppDoc").Visible = True
                        oForm.Items.Item("ZCCreate").Visible = False
                        ' ProReceipt stays visible on a loaded 'R' request, but its click handler
                        ' acts only in add mode.
                        oForm.Items.Item("ProReceipt").Visible = True
                        oForm.Items.Item("Mat").Enabled = True
                        oForm.Items.Item("DocType").Enabled = True
                        oForm.Items.Item("DocDate").Enabled = True
                        oForm.Items.Item("Ref2").Enabled = True
                        oForm.Items.Item("Remark").Enabled = True
                        oForm.Items.Item("JrnlMemo").Enabled = True
                    ElseIf Trim(oDBDHead.GetValue("U_WddStatus", 0)) <> "R" Then
                        oForm.Items.Item("AppDoc").Visible = False
                        oForm.Items.Item("ProReceipt").Visible = False
                        ' ZCCreate shows only for a request that is not cancelled and has no stock
                        ' transfer or goods receipt yet.
                        If Trim(oDBDHead.GetValue("U_WddStatus", 0)) = "C" Then
                            oForm.Items.Item("ZCCreate").Visible = False
                        ElseIf Trim(oDBDHead.GetValue("U_STDoc", 0)) <> "" Or Trim(oDBDHead.GetValue("U_ReWODoc", 0)) <> "" Then
                            oForm.Items.Item("ZCCreate").Visible = False
                        Else
                            oForm.Items.Item("ZCCreate").Visible = True
                        End If

                        ' Disabling Mat also stops double-click allocation edits from being made
                        ' on the lines. The selection grid's own lock comes from the status check
                        ' in the double-click branch.
                        oForm.Items.Item("Mat").Enabled = False
                        oForm.Items.Item("DocType").Enabled = False
                        oForm.Items.Item("DocDate").Enabled = False
                        oForm.Items.Item("Ref2").Enabled = False
                        oForm.Items.Item("Remark").Enabled = False
                        oForm.Items.Item("JrnlMemo").Enabled = False
                    End If
                    ' Revoking is offered only for an approved request from which no document has
                    ' been created.
                    If Trim(oDBDHead.GetValue("U_WddStatus", 0)) = "Y" And Trim(oDBDHead.GetValue("U_STDoc", 0)) = "" And Trim(oDBDHead.GetValue("U_ReWODoc", 0)) = "" Then
                        oForm.Items.Item("UnApp").Visible = True
                    Else
                        oForm.Items.Item("UnApp").Visible = False
                    End If

                End If
            Catch ex As Exception
            Finally
                ' The Finally thaws the form even when a missing item makes a lookup above throw.
                ' The empty Catch leaves the remaining steps undone.
                oForm.Freeze(False)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Returns "" for Nothing or DBNull. Otherwise it doubles single quotes so the value stays
    ''' inside a SQL string literal; for example, a'b becomes a''b.
    ''' </summary>
    Private Shared Function SqlStr(ByVal value As Object) As String
        If value Is Nothing OrElse IsDBNull(value) Then
            Return ""
        End If
        ' Doubling single quotes keeps the value inside the quoted SQL literal. For example,
        ' O'Neil becomes O''Neil, which SQL Server reads back as O'Neil.
        Return CStr(value).Replace("'", "''")
    End Function
End Class
End Namespace
