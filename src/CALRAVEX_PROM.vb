' Runs a request form for issuing stock to production, with the header in @SJ_PROM, lines in
' @SJ_PROM1 and batch allocations in SJ_BatchSelect. Lines are filled from production orders
' (Copy, ProReceipt) or typed in by hand. BSelect allocates them to batches, AppOK approves, and
' ZCCreate turns them into a stock transfer. U_WddStatus carries the state: R while editable, Y
' after approval or transfer, C after cancellation. FormDataEvent re-reads that status and U_STDoc
' after each load to decide which buttons show and which fields unlock. While a child selection
' form is open, events on this form are turned back to that child.
Imports System.Reflection
Imports SAPbouiCOM
Imports SAPbobsCOM
Imports PublicClass.PublicFun

Namespace MMS
''' <summary>
''' Handles the item and menu events of the request form on top of BaseForm. SboApplication,
''' Connection, FormCount and the helper functions come from BaseForm or PublicFun. Every state
''' change goes straight to the database by SQL, and then the form is refreshed so its data sources
''' pick the change up.
''' </summary>
Public Class CALRAVEX_PROM
    Inherits BaseForm


    ''' <summary>
    ''' Runs after every form data event; no event type is checked, and before-action calls are
    ''' ignored. In Add mode it restores the defaults. In OK mode it sets the visibility of the
    ''' action buttons and the editability of the header from the record just loaded, so the layout
    ''' always follows the stored U_WddStatus and U_STDoc and not whatever the previous record left
    ''' behind.
    ''' </summary>
    Public Sub FormDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean) 'FormDataEvent
        If BusinessObjectInfo.BeforeAction = False Then


            Dim oForm As SAPbouiCOM.Form
            Dim oMatrix As Matrix
            Dim oDBDataSource As DBDataSource

            oForm = SboApplication.Forms.Item(BusinessObjectInfo.FormUID)
            oMatrix = oForm.Items.Item("Mat").Specific
            oDBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_PROM")

            Try
                ' The form stays frozen across all the item changes below. The Finally block
                ' unfreezes it even when one of the Items.Item lookups throws, and the Catch
                ' discards that exception.
                oForm.Freeze(True)

                oForm.Items.Item("WL_XL").Click(BoCellClickType.ct_Regular)

                If oForm.Mode = BoFormMode.fm_ADD_MODE Then
                    Set_FormData(oForm)
                ElseIf oForm.Mode = BoFormMode.fm_OK_MODE Then
                    ' MenuEvent switches each of these two menus off when it is activated, so both
                    ' are switched back on once a saved record is shown.
                    oForm.EnableMenu("1282", True)
                    oForm.EnableMenu("1281", True)

                    ' Status R is the editable state that UnApp returns a request to. Approve,
                    ' Copy, ProReceipt and BSelect show, and every header field plus the line
                    ' matrix unlock. ZCCreate stays hidden, because a transfer can only be made
                    ' from status Y.
                    If Trim(oDBDataSource.GetValue("U_WddStatus", 0)) = "R" Then
                        oForm.Items.Item("AppOK").Visible = True
                        oForm.Items.Item("Copy").Visible = True
                        oForm.Items.Item("ZCCreate").Visible = False
                        oForm.Items.Item("ProReceipt").Visible = True
                        oForm.Items.Item("BSelect").Visible = True
                        oForm.Items.Item("DocType").Enabled = True
                        oForm.Items.Item("DocDate").Enabled = True
                        oForm.Items.Item("WODOC").Enabled = True
                        oForm.Items.Item("OPCode").Enabled = True
                        oForm.Items.Item("OPName").Enabled = True
                        oForm.Items.Item("QtyCY").Enabled = True
                        oForm.Items.Item("BatchCY").Enabled = True
                        oForm.Items.Item("Remark").Enabled = True
                        oForm.Items.Item("JrnlMemo").Enabled = True
                        oForm.Items.Item("BatchCY").Enabled = True
                        oForm.Items.Item("Wprint").Enabled = True
                        oForm.Items.Item("Mat").Enabled = True
                    ElseIf Trim(oDBDataSource.GetValue("U_WddStatus", 0)) <> "R" Then
                        oForm.Items.Item("AppOK").Visible = False
                        oForm.Items.Item("Copy").Visible = False
                        oForm.Items.Item("ProReceipt").Visible = False
                        ' ZCCreate shows only when the request is neither cancelled nor already
                        ' transferred. For example, status Y with an empty U_STDoc shows it, while
                        ' status Y with a transfer key in U_STDoc, or status C, hides it.
                        If Trim(oDBDataSource.GetValue("U_WddStatus", 0)) = "C" Then
                            oForm.Items.Item("ZCCreate").Visible = False
                        ElseIf Trim(oDBDataSource.GetValue("U_STDoc", 0)) <> "" Then
                            oForm.Items.Item("ZCCreate").Visible = False
                        Else
                            oForm.Items.Item("ZCCreate").Visible = True
                        End If
                        oForm.Items.Item("BSelect").Visible = False
                        oForm.Items.Item("DocType").Enabled = False
                        oForm.Items.Item("DocDate").Enabled = False
                        oForm.Items.Item("WODOC").Enabled = False
                        oForm.Items.Item("OPCode").Enabled = False
                        oForm.Items.Item("OPName").Enabled = False
                        oForm.Items.Item("QtyCY").Enabled = False
                        oForm.Items.Item("BatchCY").Enabled = False
                        oForm.Items.Item("Remark").Enabled = False
                        oForm.Items.Item("JrnlMemo").Enabled = False
                        oForm.Items.Item("BatchCY").Enabled = False
                        oForm.Items.Item("Wprint").Enabled = False
                        oForm.Items.Item("Mat").Enabled = False
                    End If

                    ' UnApp needs an approved request that has no transfer yet. Once ZCCreate has
                    ' written U_STDoc, the approval can no longer be undone from here.
                    If Trim(oDBDataSource.GetValue("U_WddStatus", 0)) = "Y" And Trim(oDBDataSource.GetValue("U_STDoc", 0)) = "" Then
                        oForm.Items.Item("UnApp").Visible = True
                    Else
                        oForm.Items.Item("UnApp").Visible = False
                    End If
                End If


            Catch ex As Exception

            Finally
                oForm.Freeze(False)
            End Try
        End If


    End Sub

    ''' <summary>
    ''' Dispatches the form's item events by type. Validation fills production line numbers, a
    ''' double-click opens batch selection, and clicks run the buttons and pane switches. Combo and
    ''' choose-from-list events fill and lock matrix columns. Most actions work on the saved record,
    ''' so they refuse to run unless the form is in OK mode.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oform As SAPbouiCOM.Form
        Dim sql As String
        oform = SboApplication.Forms.Item(FormUID)

        ' Form_ModuleHas maps this form's UID to an open child form. While an entry exists, the
        ' event is cancelled and the child is brought to the front, so the user finishes the
        ' selection first. The method does not return here, so the Select Case below still runs.
        If Form_ModuleHas.ContainsKey(pVal.FormUID) Then
            BubbleEvent = False
            SboApplication.Forms.Item(Form_ModuleHas(pVal.FormUID).ToString).Select()
        End If
        Select Case pVal.EventType

            Case SAPbouiCOM.BoEventTypes.et_VALIDATE
                Dim mat1 As Matrix = oform.Items.Item("Mat").Specific

                If pVal.BeforeAction = False Then
                    ' Fires after a ProDocNo or ItemCode cell changes. It looks up which
                    ' production order line carries that item, so ProLine stays in step with the
                    ' pair; ZCCreate and the close and cancel updates key on this pair later.
                    If pVal.ItemUID = "Mat" And (pVal.ColUID = "ProDocNo" Or pVal.ColUID = "ItemCode") And pVal.ItemChanged Then
                        Dim lineSql As String
                        Dim LineObject As DataRow()

                        ' Both cell values are quote-escaped by SqlText. The query has no ORDER
                        ' BY, so if the item appears on several lines of the order, the first row
                        ' the server returns is used.
                        lineSql = "select  LineNum from wor1 where DocEntry = '" & SqlText(mat1.Columns.Item("ProDocNo").Cells.Item(pVal.Row).Specific.string) & "' 
                                        and ItemCode = '" & SqlText(mat1.Columns.Item("ItemCode").Cells.Item(pVal.Row).Specific.string) & "'"
                        LineObject = Get_DataRow(lineSql, Connection, "")

                        ' When no order line matches, ProLine keeps whatever it held before; it is
                        ' not cleared.
                        If LineObject.Length > 0 Then
                            mat1.Columns.Item("ProLine").Cells.Item(pVal.Row).Specific.string = LineObject(0)("LineNum")
                        End If
                    End If
                End If

            Case SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK
                ' Double-clicking a line's Quantity opens the batch selection child form for that
                ' line. It is limited to OK mode because the allocation rows are keyed by the
                ' saved DocEntry and LineId, which an unsaved request does not yet have.
                If pVal.ItemUID = "Mat" And pVal.ColUID = "Quantity" And pVal.BeforeAction = False Then
                    If oform.Mode <> BoFormMode.fm_OK_MODE Then
                        SboApplication.SetStatusBarMessage("请在确定模式下执行此操作!", BoMessageTime.bmt_Short, False)
                        BubbleEvent = False
                        Exit Sub
                    End If

                    Dim grid_form As Grid
                    grid_form = oform.Items.Item("Grid").Specific

                    IsSelectRow = pVal.Row

                    Dim oDBDataSource As DBDataSource
                    Dim oMatrix As Matrix
                    Dim v_ItemCode, v_Quantity, v_DocEntry, v_LineId, v_WhsCode As String


                    oDBDataSource = oform.DataSources.DBDataSources.Item("@SJ_PROM")
                    oMatrix = oform.Items.Item("Mat").Specific


                    ' All values are read from this form now, because oform is reassigned to the
                    ' child form a few lines below and from then on no longer refers to the
                    ' request.
                    v_ItemCode = oMatrix.Columns.Item("ItemCode").Cells.Item(pVal.Row).Specific.string
                    v_Quantity = oMatrix.Columns.Item("Quantity").Cells.Item(pVal.Row).Specific.string
                    v_WhsCode = oMatrix.Columns.Item("WhsCode").Cells.Item(pVal.Row).Specific.string
                    v_DocEntry = oform.Items.Item("DocEntry").Specific.string
                    v_LineId = oMatrix.Columns.Item("LineId").Cells.Item(pVal.Row).Specific.string

                    IsSelectRow = pVal.Row

                    ' From this point oform is the child batch form, not the request. Every Items,
                    ' DataSources and Freeze call further down in this case acts on the child.
                    oform = FormCreate(SboApplication, Assembly.GetExecutingAssembly().GetManifestResourceStream("MMS.生产发料_申请_批次_选择.xml"), FormCount, sTitleKeyName)


                    ' Parent-to-child and child-to-parent entries are registered together. The
                    ' first is what the redirect at the top of ItemEvent checks.
                    Form_ModuleHas.Add(pVal.FormUID, oform.UniqueID)
                    Module_FormModuleHas.Add(oform.UniqueID, pVal.FormUID)
                    oform.Items.Item("ItemCode").Specific.string = v_ItemCode
                    oform.Items.Item("Quantity").Specific.string = v_Quantity
                    oform.Items.Item("DocEntry").Specific.string = v_DocEntry
                    oform.Items.Item("LineId").Specific.string = v_LineId
                    oform.Items.Item("WhsCode").Specific.string = v_WhsCode
                    oform.Freeze(True)

                    ' Lists the item's batches with on-hand quantity above zero in the line's
                    ' warehouse, oldest manufacture date first. The all-documents column sums
                    ' every 'Y' allocation of the batch in that warehouse, whatever the document
                    ' type, including this line's own rows. The per-line column is this line only.
                    ' Example: on hand 100 and 30 allocated, of which 10 are on this line, gives
                    ' 70 available, 30 all, 10 this line, and the editable allocation column
                    ' starts at 10.
                    sql = "select t1.MnfDate 制造日期,t1.SysNumber 内部批次,t1.DistNumber 批次号
                                    , t1.ItemCode 物料代码,t3.U_ItemGG 物料规格 
                                    --,t1.U_TCardCode 锁定客户代码,t1.U_TCardName 锁定客户
                                    --,t6.WhsName 仓库名称
                                    --,t1.U_SlpName 业务员
                                    ,t2.Quantity 数量
                                    , t4.Quantity  [已分配数量(所有)] , Isnull(t5.Quantity,0) [已分配数量(本单)], Isnull(t2.Quantity,0) - Isnull(t4.Quantity,0) 可分配数量
                                    , Isnull(t5.Quantity,0) 分配数量
                                    from OBTN t1 left join OBTQ t2 on t1.SysNumber = t2.SysNumber and t1.ItemCode = t2.ItemCode
                                    left join OITM t3 on t1.ItemCode = t3.ItemCode  
		                            left join  (select ItemCode,SysNumber , Sum(Quantity)  Quantity
											    from SJ_BatchSelect t1 
                                                where  Isnull(DocStatus,'N') = 'Y' and t1.WhsCode = '" & SqlText(v_WhsCode) & "'
											    group by ItemCode,SysNumber  ) t4 
									    on t1.ItemCode = t4.ItemCode and t1.SysNumber = t4.SysNumber  
								    left join (select ItemCode, SysNumber,Quantity from SJ_BatchSelect 
                                    where DocType='SJ_PROM' and  DocEntry = '" & SqlText(v_DocEntry) & "' 
                                                and LineId = '" & SqlText(v_LineId) & "' and Isnull(DocStatus,'N') = 'Y') t5 
									    on t1.ItemCode = t5.ItemCode and t1.SysNumber = t5.SysNumber           
                                    left join OWHS t6 on t2.WhsCode = t6.WhsCode                       
                                where t1.ItemCode = '" & SqlText(v_ItemCode) & "' and t2.Quantity > 0  and t2.WhsCode = '" & SqlText(v_WhsCode) & "'
                                order by t1.MnfDate , t1.SysNumber"


                    Dim DataObject As DataRow()
                    ' This first run only tests whether any batch exists. When it does,
                    ' ExecuteQuery runs the same SQL a second time to fill the grid.
                    DataObject = Get_DataRow(sql, Connection, "")


                    If DataObject.Length > 0 Then
                        oform.Freeze(True)
                        grid_form = oform.Items.Item("Grid").Specific
                        Dim oDataTable As SAPbouiCOM.DataTable
                        oDataTable = oform.DataSources.DataTables.Item("DataTable")
                        ' The second lookup takes the first data table by index and replaces the
                        ' one fetched by name, so the form is expected to hold a single data
                        ' table.
                        oDataTable = oform.DataSources.DataTables.Item(0)
                        oDataTable.ExecuteQuery(sql)
                        grid_form.DataTable = oform.DataSources.DataTables.Item("DataTable")
                        CType(grid_form.Columns.Item("物料代码"), Object).LinkedObjectType = "4"

                        For ig As Integer = 0 To grid_form.Columns.Count - 1
                            grid_form.Columns.Item(ig).TitleObject.Sortable = True
                        Next

                        ' Every column except the allocation quantity is read-only, so the
                        ' allocation column is the only value the user edits in this grid.
                        grid_form.Columns.Item("可分配数量").Editable = False
                        grid_form.Columns.Item("物料规格").Editable = False
                        grid_form.Columns.Item("制造日期").Editable = False
                        ' Width 0 keeps the internal batch number in the grid, hidden, so that it
                        ' can still be read per row.
                        grid_form.Columns.Item("内部批次").Width = 0
                        grid_form.Columns.Item("物料代码").Editable = False
                        grid_form.Columns.Item("数量").Editable = False

                        grid_form.Columns.Item("批次号").Editable = False
                        grid_form.Columns.Item("内部批次").Editable = False
                        grid_form.Columns.Item("已分配数量(所有)").Editable = False
                        grid_form.Columns.Item("已分配数量(本单)").Editable = False
                        ' The automatic sum under the allocation column totals what has been
                        ' allocated across batches, for comparison with the line quantity.
                        CType(grid_form.Columns.Item("分配数量"), Object).ColumnSetting.SumType = BoColumnSumType.bst_Auto

                        ' oDBDataSource was taken from the request form before oform was switched,
                        ' so this reads the request's status. Outside status R the allocation
                        ' column becomes read-only and the child's Select button hides, making the
                        ' grid view-only.
                        If Trim(oDBDataSource.GetValue("U_WddStatus", 0)) <> "R" Then
                            grid_form.Columns.Item("分配数量").Editable = False
                            oform.Items.Item("Select").Visible = False
                        End If

                        oform.Freeze(False)

                    Else
                        ' With no stock in the warehouse, the grid is rebound and emptied instead
                        ' of keeping rows left from an earlier query.
                        SboApplication.SetStatusBarMessage("无批次数量", BoMessageTime.bmt_Short, False)
                        Dim ogrid As Grid
                        ogrid = oform.Items.Item("Grid").Specific
                        ogrid.DataTable = oform.DataSources.DataTables.Item("DataTable")
                        ogrid.DataTable.Clear()


                    End If

                    oform.Freeze(False)
                End If

            Case SAPbouiCOM.BoEventTypes.et_CLICK
                ' Before the form's button 1 (item "1") is processed, lines with an empty item
                ' code are cleared away through Menu_Del_MatErrRow with U_ItemCode as the key
                ' column. This stops blank trailing rows from being saved.
                If pVal.BeforeAction = True Then
                    If pVal.ItemUID = "1" And oform.Mode = BoFormMode.fm_ADD_MODE Then

                        Call Menu_Del_MatErrRow("Mat", "@SJ_PROM1", oform, "U_ItemCode", "", "", "")
                        Dim mat1 As Matrix
                        mat1 = oform.Items.Item("Mat").Specific
                        ' A new request must keep at least one line after the cleanup. Setting
                        ' BubbleEvent to False stops the add.
                        If mat1.VisualRowCount = 0 Then
                            SboApplication.SetStatusBarMessage("不允许添加空数据!", BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        End If
                    ElseIf pVal.ItemUID = "1" And oform.Mode = BoFormMode.fm_UPDATE_MODE Then
                        Call Menu_Del_MatErrRow("Mat", "@SJ_PROM1", oform, "U_ItemCode", "", "", "")
                    End If
                End If

                ' The folder items F1 to F4 switch pane levels. F3 and F4 also load a summary into
                ' the pane they open.
                If pVal.BeforeAction = False And pVal.ItemUID = "F1" Then
                    oform.PaneLevel = 1


                ElseIf pVal.BeforeAction = False And pVal.ItemUID = "F2" Then
                    oform.PaneLevel = 2

                ElseIf pVal.BeforeAction = False And pVal.ItemUID = "F3" Then
                    ' DocEntry is empty until the request is saved. Both summary queries are keyed
                    ' on it, so without it the folder click is refused.
                    If Trim(oform.Items.Item("DocEntry").Specific.string) <> "" Then
                        oform.Freeze(True)
                        oform.PaneLevel = 3

                        Dim grid_form As Grid
                        ' Shows one row per request line: its quantity, the sum of all its
                        ' allocation rows, and the difference. Allocations of both DocStatus
                        ' values count, so rows already turned to 'N' by a transfer are still
                        ' included. The request quantity is rounded to the company's QtyDec before
                        ' the subtraction. Example: with QtyDec 2, a request of 12.346 and 10
                        ' allocated gives 12.35 and a difference of 2.35.
                        sql = "
                                    select t1.LineId 行号,t1.U_ItemCode 物料代码,t3.ItemName 物料名称,t3.U_ItemGG 规格型号,t1.U_Qty 生产发料申请数量,
                                        Isnull(t2.Quantity,0) 已分配数量,round(t1.U_Qty,(select QtyDec from OADM)) - Isnull(t2.Quantity,0) 差异
                                    from
	                                    (select t1.DocEntry ,t2.LineId  ,t2.U_ItemCode ,Sum(t2.U_Quantity)  U_Qty
	                                    from  [@SJ_PROM] t1 left join [@SJ_PROM1] t2 on t1.DocEntry = t2.DocEntry 
	                                    where t1.DocEntry =  '" & SqlText(oform.Items.Item("DocEntry").Specific.string) & "' 
	                                    group by t1.DocEntry ,t2.LineId  ,t2.U_ItemCode ) t1 
                                    left join 
	                                    (select t1.DocEntry,t1.LineId,t1.ItemCode,Sum(t1.Quantity)  Quantity
	                                    from SJ_BatchSelect t1
	                                    where DocType='SJ_PROM' and DocEntry = '" & SqlText(oform.Items.Item("DocEntry").Specific.string) & "'  
	                                    group by t1.DocEntry,t1.LineId,t1.ItemCode) t2
                                    on t1.DocEntry = t2.DocEntry and t1.LineId = t2.LineId and t1.U_ItemCode = t2.ItemCode
								    left join OITM t3 on t1.U_ItemCode=t3.ItemCode "

                        Dim DataObject As DataRow()
                        DataObject = Get_DataRow(sql, Connection, "")


                        If DataObject.Length > 0 Then
                            oform.Freeze(True)
                            grid_form = oform.Items.Item("Grid").Specific
                            Dim oDataTable As SAPbouiCOM.DataTable
                            oDataTable = oform.DataSources.DataTables.Item("DataTable")
                            oDataTable = oform.DataSources.DataTables.Item(0)
                            oDataTable.ExecuteQuery(sql)
                            ' F3 and F4 bind their grids to the same DataTable, so each summary
                            ' query replaces the rows behind both grids.
                            grid_form.DataTable = oform.DataSources.DataTables.Item("DataTable")
                            CType(grid_form.Columns.Item("物料代码"), Object).LinkedObjectType = "4"
                            For ig As Integer = 0 To grid_form.Columns.Count - 1
                                grid_form.Columns.Item(ig).TitleObject.Sortable = True
                            Next
                            oform.Freeze(False)
                        Else
                            SboApplication.SetStatusBarMessage("无查询数据!", BoMessageTime.bmt_Short, False)
                            Dim ogrid As Grid
                            ogrid = oform.Items.Item("Grid").Specific
                            ogrid.DataTable = oform.DataSources.DataTables.Item("DataTable")
                            ogrid.DataTable.Clear()
                        End If
                        oform.Freeze(False)
                    Else
                        ' BubbleEvent is set after the action here, and the status bar message is
                        ' the visible result of the refused click.
                        SboApplication.SetStatusBarMessage("请在确定模式下操作!", BoMessageTime.bmt_Short, True)
                        BubbleEvent = False
                    End If

                ElseIf pVal.BeforeAction = False And pVal.ItemUID = "F4" Then
                    ' Shows the raw allocation rows for this request on pane 4, the same set that
                    ' ZCCreate later turns into transfer batch lines.
                    If Trim(oform.Items.Item("DocEntry").Specific.string) <> "" Then
                        oform.Freeze(True)
                        oform.PaneLevel = 4

                        Dim grid_form As Grid
                        ' Allocation rows are joined to request lines on DocEntry and LineId only.
                        ' The warehouse shown comes from the request line, and the rows are listed
                        ' whatever their DocStatus.
                        sql = "
                                     select  t2.U_ProDocNo 生产订单, t1.ItemCode 物料编号,t4.ItemName 物料名称,t4.U_ItemGG 规格型号,
                                            t1.DistNumber 批次 ,t1.Quantity 数量 ,t2.U_WhsCode 仓库代码,t3.WhsName 仓库名称
                                        from SJ_BatchSelect t1 left join [@SJ_PROM1] t2 on t1.DocEntry =t2.DocEntry and t1.LineId = t2.LineId 
                                        left join OWHS t3 on t3.WhsCode =t2.U_WhsCode
								        left join OITM t4 on t1.ItemCode=t4.ItemCode 
	                                    where t1.DocType='SJ_PROM' and t1.DocEntry =  '" & SqlText(oform.Items.Item("DocEntry").Specific.string) & "' "

                        Dim DataObject As DataRow()
                        DataObject = Get_DataRow(sql, Connection, "")


                        If DataObject.Length > 0 Then
                            oform.Freeze(True)
                            grid_form = oform.Items.Item("Grid4").Specific
                            Dim oDataTable As SAPbouiCOM.DataTable
                            oDataTable = oform.DataSources.DataTables.Item("DataTable")
                            oDataTable = oform.DataSources.DataTables.Item(0)
                            oDataTable.ExecuteQuery(sql)
                            grid_form.DataTable = oform.DataSources.DataTables.Item("DataTable")
                            CType(grid_form.Columns.Item("生产订单"), Object).LinkedObjectType = "202"
                            CType(grid_form.Columns.Item("物料编号"), Object).LinkedObjectType = "4"
                            CType(grid_form.Columns.Item("仓库代码"), Object).LinkedObjectType = "64"
                            For ig As Integer = 0 To grid_form.Columns.Count - 1
                                grid_form.Columns.Item(ig).TitleObject.Sortable = True
                            Next
                            oform.Freeze(False)
                        Else
                            SboApplication.SetStatusBarMessage("无查询数据!", BoMessageTime.bmt_Short, False)
                            Dim ogrid As Grid
                            ogrid = oform.Items.Item("Grid4").Specific
                            ogrid.DataTable = oform.DataSources.DataTables.Item("DataTable")
                            ogrid.DataTable.Clear()
                        End If
                        oform.Freeze(False)
                    Else
                        SboApplication.SetStatusBarMessage("请在确定模式下操作!", BoMessageTime.bmt_Short, True)
                        BubbleEvent = False
                    End If
                ElseIf pVal.BeforeAction = False And pVal.ItemUID = "BSelect" Then
                    Dim oDBDataSource As DBDataSource
                    oDBDataSource = oform.DataSources.DBDataSources.Item("@SJ_PROM")
                    ' The batch is keyed on the saved DocEntry, so unsaved changes in the matrix
                    ' would not be seen. OK mode ensures the database matches the screen.
                    If oform.Mode <> BoFormMode.fm_OK_MODE Then
                        SboApplication.SetStatusBarMessage("请在确定模式下操作!", BoMessageTime.bmt_Short, False)
                        BubbleEvent = False
                        Exit Sub
                    End If

                    ' Once a transfer exists, its batch lines were built from the current
                    ' allocation rows, so they are not deleted and rebuilt any more.
                    If Trim(oDBDataSource.GetValue("U_STDoc", 0)) <> "" Then
                        SboApplication.SetStatusBarMessage("该单据已经创建转储单，操作终止！", BoMessageTime.bmt_Short, True)
                        Exit Sub
                    End If

                    ' DocNum holds the DocEntry, escaped once here and then pasted into every
                    ' statement of the batch.
                    Dim DocNum As String = SqlText(oform.Items.Item("DocEntry").Specific.string)

                    ' The whole string runs as one server batch that rebuilds every allocation row
                    ' for this request. A batch's available quantity in a warehouse is its on-hand
                    ' quantity there minus rows still 'Y' there on other SJ_PROM requests. This
                    ' request's own rows are left out because they are deleted and rewritten below,
                    ' so running it twice replaces rather than adds. cursor2 is declared inside the
                    ' outer loop, so it must be closed and deallocated on every pass or the next
                    ' DECLARE fails.
                    sql = "Declare @BatchRecord table 
                                (ItemCode nvarchar(30), SysNumber nvarchar(30), DistNumber nvarchar(30), WhsCode nvarchar(30),Quantity numeric(19,6),DocDate datetime)

                                Insert into @BatchRecord(DocDate, ItemCode,SysNumber,DistNumber,Quantity,WhsCode)
                                select t1.U_DocDate, t1.ItemCode, t1.SysNumber 内部批次,t1.DistNumber 批次号 ,Isnull(t2.Quantity,0) - Isnull(t4.Quantity,0) 可分配数量,t2.WhsCode 仓库代码
                                    from OBTN t1 left join OBTQ t2 on t1.SysNumber = t2.SysNumber and t1.ItemCode = t2.ItemCode
                                    left join OITM t3 on t1.ItemCode = t3.ItemCode  
	                                left join  (select ItemCode,SysNumber,WhsCode , Sum(Quantity)  Quantity
				                                from SJ_BatchSelect t1 
                                                where   Isnull(DocStatus,'N') = 'Y' and DocEntry <> '" & DocNum & "' and DocType = 'SJ_PROM'
				                                group by ItemCode,SysNumber,WhsCode  ) t4 
		                                on t1.ItemCode = t4.ItemCode and t1.SysNumber = t4.SysNumber and t2.WhsCode = t4.WhsCode                                
                                where cast(t1.ItemCode as nvarchar(30)) +'*'+ cast(t2.WhsCode as nvarchar(30)) in (select cast(U_ItemCode as nvarchar(30)) +'*'+ cast(U_WhsCode as nvarchar(30))   from [@SJ_PROM1] where DocEntry = '" & DocNum & "'  ) and t2.Quantity > 0  
                                        --and (t1.U_TCardCode = '' or Isnull(t1.U_TCardCode,'') = '')
                                order by t1.U_DocDate,ItemCode,t1.SysNumber 

                                delete [SJ_BatchSelect] where DocEntry = '" & DocNum & "' and DocType = 'SJ_PROM'

                            --    select SysNumber,DistNumber,Quantity from @BatchRecord where  Quantity > 0 order by SysNumber


                                declare @DocEntry as nvarchar(30)
                                declare @LineId as nvarchar(30)
                                declare @ProDocNo as nvarchar(30)
                                declare @ItemCode as nvarchar(100)
                                declare @WhsCode as nvarchar(100)
                                declare @Quantity as numeric(19,6)
                                declare cursor1 cursor for      
                                select U_ProDocNo, U_ItemCode ,U_Quantity,DocEntry,LineId,U_WhsCode   from [@SJ_PROM1] where DocEntry = '" & DocNum & "' order by LineId 
                                open cursor1                       
                                fetch next from cursor1 into @ProDocNo,@ItemCode,@Quantity,@DocEntry,@LineId,@WhsCode
                                while @@fetch_status=0           
	                                begin
			                                declare @SysNumber as nvarchar(30)
			                                declare @DistNumber as nvarchar(100)
			                                declare @BatchQty as numeric(19,6)
			                                declare @SelectQty as numeric(19,6)
			                                declare cursor2 cursor for      
			                                select SysNumber,DistNumber,Quantity from @BatchRecord where ItemCode =  @ItemCode and WhsCode = @WhsCode and Quantity > 0 order by DocDate
			                                open cursor2                       
			                                fetch next from cursor2 into @SysNumber,@DistNumber,@BatchQty
			                                while @@fetch_status=0           
				                                begin
				
					                                if @Quantity > @BatchQty 
						                                begin
							                                update @BatchRecord set Quantity = 0 where ItemCode = @ItemCode and SysNumber = @SysNumber and WhsCode = @WhsCode
							                                Insert Into [SJ_BatchSelect]([DocEntry],[LineId],[ItemCode],[SysNumber],[DistNumber],[Quantity],[DocType],[DocStatus],[WhsCode])
								                                values(@DocEntry,@LineId,@ItemCode ,@SysNumber ,@DistNumber ,@BatchQty,'SJ_PROM','Y',@WhsCode) 
							                                set @Quantity = @Quantity - @BatchQty
						                                end
					                                else if @Quantity <= @BatchQty 
						                                begin
							
							                                update @BatchRecord set Quantity = Quantity - @Quantity where ItemCode = @ItemCode and SysNumber = @SysNumber and WhsCode = @WhsCode
							                                Insert Into [SJ_BatchSelect]([DocEntry],[LineId],[ItemCode],[SysNumber],[DistNumber],[Quantity],[DocType],[DocStatus],[WhsCode])
								                                values(@DocEntry,@LineId,@ItemCode ,@SysNumber ,@DistNumber ,@Quantity,'SJ_PROM','Y',@WhsCode) 

							                                break						
						                                end
					                                fetch next from cursor2 into @SysNumber,@DistNumber,@BatchQty
				                                end
			                                close cursor2                   
			                                deallocate cursor2	
		                                fetch next from cursor1 into @ProDocNo,@ItemCode,@Quantity,@DocEntry,@LineId,@WhsCode
	                                end
                                close cursor1                   
                                deallocate cursor1	"

                    ' This is the allocation pass, and it is first-in first-out per line. Batches
                    ' of the line's warehouse are taken in DocDate order from the shared
                    ' @BatchRecord table, and each take is subtracted there. Two lines for the same
                    ' item and warehouse therefore draw down the same remaining stock instead of
                    ' each seeing it in full. Example: a line of 50 against batches of 30 and 40
                    ' writes rows of 30 and 20, and leaves 20 in the second batch for the next
                    ' line. When stock runs out the line gets less than it asked for, and nothing
                    ' here reports the shortfall. A line quantity of 0 still writes one row of 0
                    ' against its first batch.
                    Get_DataRow(sql, Connection, "")

                    ' Loops over the request's lines and stores each line's allocated total in
                    ' U_FPQty, so the matrix's FPQty column, which has its own sum, shows how much
                    ' of each line found stock.
                    sql = "select DocEntry,LineId from [@SJ_PROM1]  where DocEntry ='" & DocNum & "'"
                    Dim LineKeys As DataRow()
                    LineKeys = Get_DataRow(sql, Connection, "")

                    If LineKeys.Length > 0 Then
                        Dim sql_select As String
                        Dim sDocEntry As String
                        Dim sLineId As String
                        Dim Selects As DataRow()
                        Dim Qty As Double
                        For i As Integer = 0 To LineKeys.Length - 1
                            sDocEntry = LineKeys(i)("DocEntry")
                            sLineId = LineKeys(i)("LineId")
                            ' ISNULL turns a line with no allocation rows into 0. Example: a line
                            ' of 70 against 60 units in stock gets rows totalling 60, so U_FPQty
                            ' is 60 and the shortfall shows as the gap to Quantity.
                            sql_select = "select ISNULL(sum(Quantity),0) as Quantity from SJ_BatchSelect where DocEntry =" & sDocEntry & " and LineId =" & sLineId & " and DocType = 'SJ_PROM' and DocStatus='Y'"
                            Selects = Get_DataRow(sql_select, Connection, "")
                            If Selects.Length > 0 Then
                                Qty = Selects(0)("Quantity")
                                ' The update goes straight to the table and not through the form's
                                ' data source, so the form must be reloaded before the new FPQty
                                ' values appear.
                                sql_select = "update  [@SJ_PROM1] set U_FPQty=" & Qty & " where DocEntry ='" & sDocEntry & "' and LineId ='" & sLineId & "'"
                                Get_DataRow(sql_select, Connection, "")
                            End If
                        Next
                    End If
                    SboApplication.MessageBox("批次选择完毕！")
                    ' After the confirmation, activating this menu item and then clicking F4
                    ' reloads the record and opens the allocation pane, where the new rows are
                    ' listed.
                    SboApplication.ActivateMenuItem("1304")
                    oform.Items.Item("F4").Click(BoCellClickType.ct_Regular)
                ElseIf pVal.BeforeAction = False And pVal.ItemUID = "ZCCreate" Then
                    Dim oDBDataSource As DBDataSource
                    oDBDataSource = oform.DataSources.DBDataSources.Item("@SJ_PROM")
                    ' The transfer is built from stored lines and allocation rows, so the form
                    ' must show a saved, unchanged record.
                    If oform.Mode <> BoFormMode.fm_OK_MODE Then
                        SboApplication.SetStatusBarMessage("请在确定模式下操作!", BoMessageTime.bmt_Short, False)
                        BubbleEvent = False
                        Exit Sub
                    End If

                    oDBDataSource = oform.DataSources.DBDataSources.Item("@SJ_PROM")

                    ' Only approved requests (status Y) can be transferred. Status R must first go
                    ' through AppOK.
                    If Trim(oDBDataSource.GetValue("U_WddStatus", 0)) <> "Y" Then
                        SboApplication.SetStatusBarMessage("单据必须批准，才能执行此操作！", BoMessageTime.bmt_Short, True)
                        BubbleEvent = False
                        Exit Sub
                    End If

                    ' A non-empty U_STDoc means a transfer was already made, so a second one is
                    ' refused. The same field hides the button in FormDataEvent.
                    If Trim(oDBDataSource.GetValue("U_STDoc", 0)) <> "" Then
                        SboApplication.SetStatusBarMessage("该单据已经创建发料申请单，操作终止！", BoMessageTime.bmt_Short, True)
                        Exit Sub
                    End If


                    ' The raw DocEntry is kept here. It is escaped by SqlText where it goes into
                    ' SQL and written unescaped into U_BaseEntry.
                    Dim DocNum As String = oform.Items.Item("DocEntry").Specific.string
                    Dim oStockTransfer As SAPbobsCOM.StockTransfer
                    Dim LineRows As DataRow()
                    Dim BatchRows As DataRow()

                    ' SetCompany is called with True before the DI object is requested from
                    ' SboCompany. The connection it leaves is closed again below, on the success
                    ' path.
                    SetCompany(True, SboApplication, SboCompany)
                    oStockTransfer = SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oStockTransfer)
                    ' The transfer is dated with the client machine's clock, not with the
                    ' request's DocDate.
                    oStockTransfer.DocDate = Now

                    ' Isnull turns the production order fields of hand-entered lines, which have
                    ' none, into empty strings, so CStr below receives text and not DBNull.
                    sql = " select U_ItemCode, LineId, U_Quantity, U_WhsCode, U_TWhsCode, Isnull(U_ProDocNo,'') U_ProDocNo 
                                , Isnull(U_ProLine,'') U_ProLine from [@SJ_PROM1]  where DocEntry = '" & SqlText(DocNum) & "' order by LineId "
                    LineRows = Get_DataRow(sql, Connection, "")

                    If LineRows.Length > 0 Then
                        For i As Integer = 0 To LineRows.Length - 1
                            ' Each request line becomes one transfer line from its U_WhsCode to
                            ' its U_TWhsCode. The quantity is the requested U_Quantity, not the
                            ' allocated U_FPQty, so the two can differ when stock fell short.
                            oStockTransfer.Lines.ItemCode = LineRows(i)("U_ItemCode")
                            oStockTransfer.Lines.FromWarehouseCode = LineRows(i)("U_WhsCode")
                            oStockTransfer.Lines.WarehouseCode = LineRows(i)("U_TWhsCode")
                            oStockTransfer.Lines.Quantity = LineRows(i)("U_Quantity")
                            ' The request's key is written to U_BaseEntry and its number to U_BaseNum.
                            ' These user fields must exist on the transfer lines or Item() throws.
                            oStockTransfer.Lines.UserFields.Fields.Item("U_BaseEntry").Value = DocNum
                            oStockTransfer.Lines.UserFields.Fields.Item("U_BaseNum").Value = oform.Items.Item("DocNum").Specific.string
                            ' The base-line and base-type fields, together with the two above, tie
                            ' each transfer line back to its request line.
                            oStockTransfer.Lines.UserFields.Fields.Item("U_BaseLine").Value = CStr(LineRows(i)("LineId"))
                            oStockTransfer.Lines.UserFields.Fields.Item("U_BaseType").Value = "SJ_PROM"
                            ' The production order and line copied from the request are empty for
                            ' hand-entered lines, because of the Isnull in the line query.
                            oStockTransfer.Lines.UserFields.Fields.Item("U_ROWDoc").Value = CStr(LineRows(i)("U_ProDocNo"))
                            oStockTransfer.Lines.UserFields.Fields.Item("U_ROWLine").Value = CStr(LineRows(i)("U_ProLine"))

                            ' All allocation rows of the line are read, whatever their DocStatus,
                            ' and each becomes one batch entry on the transfer line, keyed by its
                            ' DistNumber.
                            sql = " select DistNumber,Quantity   from SJ_BatchSelect where DocEntry = '" & SqlText(DocNum) & "'  and LineId = '" & LineRows(i)("LineId") & "' and DocType='SJ_PROM'  "
                            BatchRows = Get_DataRow(sql, Connection, "")
                            If BatchRows.Length > 0 Then
                                For j As Integer = 0 To BatchRows.Length - 1
                                    ' Every batch entry takes the current time as its admission
                                    ' date.
                                    oStockTransfer.Lines.BatchNumbers.AddmisionDate = Now
                                    oStockTransfer.Lines.BatchNumbers.BatchNumber = BatchRows(j)("DistNumber")
                                    oStockTransfer.Lines.BatchNumbers.Quantity = BatchRows(j)("Quantity")
                                    oStockTransfer.Lines.BatchNumbers.Add()
                                Next
                            End If
                            ' Closes the line being filled so that the next pass writes a fresh
                            ' one.
                            oStockTransfer.Lines.Add()
                        Next

                        Dim lErrCode As Integer
                        Dim sErrMsg As String
                        ' A non-zero result from Add means the transfer was not created. The error
                        ' text from GetLastError is shown, and nothing on the request changes, so
                        ' the button can be used again.
                        If oStockTransfer.Add() <> 0 Then
                            sErrMsg = ""
                            SboCompany.GetLastError(lErrCode, sErrMsg)
                            SboApplication.MessageBox("创建失败!  " & sErrMsg)
                            Exit Sub
                        End If

                        Dim NewDocCode As String = ""
                        ' Reads the key of the transfer just created, which is written to U_STDoc
                        ' below.
                        SboCompany.GetNewObjectCode(NewDocCode)
                        ' This block runs while the DI connection is still open. It disconnects
                        ' first and then does the follow-up updates over the OleDb Connection.
                        If SboCompany.Connected Then
                            SboCompany.Disconnect()
                            ' Status is set to Y and U_STDoc to the new key. FormDataEvent reads
                            ' U_STDoc to hide ZCCreate and UnApp, and BSelect and Menu_Cancel
                            ' reject a request that has it.
                            sql = "update [@SJ_PROM] set U_WddStatus='Y',U_STDoc='" & SqlText(NewDocCode) & "' where DocEntry= '" & SqlText(Trim(oform.Items.Item("DocEntry").Specific.String)) & "'"
                            ' DocStatus 'N' takes these batches out of the 'Y' sums that both the
                            ' double-click query and BSelect subtract from on-hand stock, so stock
                            ' that has just moved is no longer reserved.
                            sql = sql & "  update [SJ_BatchSelect] set DocStatus = 'N' where DocType = 'SJ_PROM' and DocEntry = '" & SqlText(Trim(oform.Items.Item("DocEntry").Specific.String)) & "' "
                            Get_DataRow(sql, Connection, "")
                            sql = "  update SJ_BatchSelect set DocStatus = 'N' where DocType = 'SJ_PROM' and  DocEntry= '" & SqlText(Trim(oform.Items.Item("DocEntry").Specific.String)) & "'"
                            Get_DataRow(sql, Connection, "")
                            sql = "update WOR1 set U_AppQty = U_TransQty 
                                            from WOR1 
                                            where cast(DocEntry as nvarchar(30)) +'*'+ cast(LineNum as nvarchar(30)) in 
                                            (select cast(U_ProDocNo as nvarchar(30)) +'*'+ cast(U_ProLine as nvarchar(30))
                                            from [@SJ_PROM1] t1
                                            where t1.DocEntry = '" & SqlText(Trim(oform.Items.Item("DocEntry").Specific.String)) & "' and left(U_ItemCode,2) = '02')"
                            Get_DataRow(sql, Connection, "")
                            SboApplication.MessageBox("一键转储创建成功！")
                            SboApplication.ActivateMenuItem("1304")
                            ' The success message and refresh are done, and the click is cancelled
                            ' so that nothing further runs on this event.
                            BubbleEvent = False
                            Exit Sub
                        End If

                        ' This path is reached only when the company is no longer connected after
                        ' a successful Add. The transfer exists, but U_WddStatus, U_STDoc and the
                        ' allocation rows are left as they were.
                        SboCompany = Nothing
                        GC.Collect()
                        SboApplication.MessageBox("创建成功!")
                        SboCompany = Nothing
                        GC.Collect()
                    End If
                ElseIf pVal.BeforeAction = False And pVal.ItemUID = "Copy" Then
                    Dim oDBDataSource As DBDataSource
                    Dim oMatrix As Matrix
                    Dim Chk_state As DataRow()
                    Dim CheckType As String
                    ' woDoc is escaped here and pasted into the live SupplCode filter of every
                    ' query below.
                    Dim woDoc As String = SqlText(oform.Items.Item("WODOC").Specific.string)
                    ' woDocNote is placed only after -- inside the SQL text. Turning line breaks
                    ' into spaces keeps a multi-line value from ending that SQL comment and
                    ' becoming live SQL.
                    Dim woDocNote As String = woDoc.Replace(vbCr, " ").Replace(vbLf, " ")
                    Dim opCode As String = SqlText(oform.Items.Item("OPCode").Specific.string)

                    oDBDataSource = oform.DataSources.DBDataSources.Item("@SJ_PROM")

                    ' The header data source is checked rather than the edit text, so the value
                    ' must have reached the data source.
                    If Trim(oDBDataSource.GetValue("U_WODOC", 0)) = "" Then
                        SboApplication.SetStatusBarMessage("请先填写流程单号！", BoMessageTime.bmt_Short, True)
                        Exit Sub
                    ElseIf Trim(oDBDataSource.GetValue("U_WODOC", 0)) <> "" Then

                        ' Refuses the copy while any request in status R has a line whose
                        ' U_PrdEntry shares its first 15 characters with WODOC. For example, two
                        ' values that differ only after character 15 count as the same.
                        sql = "select t0.DocEntry
                                    from [@SJ_PROM] t0 left join [@SJ_PROM1] t1 on t0.DocEntry=t1.DocEntry
                                    where t0.U_WddStatus='R' and left(t1.U_PrdEntry,15)=left('" & SqlText(Trim(oDBDataSource.GetValue("U_WODOC", 0))) & "',15)  "
                        Chk_state = Get_DataRow(sql, Connection, "")
                        If Chk_state.Length > 0 Then
                            SboApplication.SetStatusBarMessage("该单据选择的流程单号有未批准的领料单，请先批准或取消单据再申请！", BoMessageTime.bmt_Short, True)
                            Exit Sub
                        End If
                    End If
                    ' A copies only lines with an unapplied quantity, B copies every matching
                    ' line, and C is for hand entry with no copy at all.
                    CheckType = Trim(oform.Items.Item("DocType").Specific.Selected.Value)
                    ' The A queries keep only lines where PlannedQty minus U_AppQty is above zero.
                    ' With an operation code, they also require U_OP to equal it.
                    If CheckType = "A" Then
                        If oform.Items.Item("OPCode").Specific.string <> "" Then
                            ' The suggested quantity is PlannedQty less U_AppQty, rounded up with
                            ' CEILING when the item's U_IsINT is 'A'. Example: planned 10 and
                            ' applied 7.5 gives 2.5, or 3 for such an item. The inner join to OITW
                            ' drops lines whose item has no record for the line's warehouse.
                            sql = " select t0.SupplCode 流程单号,t0.DocEntry as [订单编号], 
                                      t1.LineNum  as [行号], 
                                      isnull(t1.U_OP,'') as [工序], 
                                      isnull(t1.U_OPName,'') as [工序描述], 
                                      t1.ItemCode as [物料编码], 
                                      t2.ItemName as [物料描述], 
                                      isnull(t2.U_ItemGG,'') 规格型号,
                                      t1.PlannedQty as [数量], 
                                      isnull(t5.OnHand,0) as [存货量], 
                                      case isnull(t2.U_IsINT,'B') when 'A' then ceiling(t1.PlannedQty - isnull(t1.U_AppQty,0)) else t1.PlannedQty - isnull(t1.U_AppQty,0) end as [建议数量], 
                                      isnull(t1.PlannedQty,0) as [计划数量], 
                                      isnull(t1.IssuedQty,0) as [已发料], 
                                      t1.wareHouse as [仓库] ,
                                            isnull(t2.U_PrdWhsCode,'') as [转入仓库] 
                                    from OWOR t0 
                                     inner join WOR1 t1 on t0.DocEntry = t1.DocEntry  
                                     inner join OITM t2 on t2.ItemCode = t1.ItemCode 
                                     inner join OITW t5 on t5.itemcode = t1.ItemCode and t5.WhsCode = t1.wareHouse
                                	    left join [@SJ_MMSOPRE] t12 On t12.Code = t1.U_OP
                                    where (t0.Type = 'P' OR t0.Type = 'S' ) and t2.InvntItem = 'Y'  and isnull(t0.U_PRType,'A')='A' -- and isnull(t12.U_IsPR,'N')='Y' 
                                    and t1.PlannedQty - isnull(t1.U_AppQty,0)>0
                                    --and left(t0.U_PrdEntry,15)=left('" & woDocNote & "',15)
                                    And t0.SupplCode ='" & woDoc & "'
                                    --And t0.DocEntry ='" & woDocNote & "'
                                    And t1.U_OP ='" & opCode & "' " & vbLf & " order by t0.DocEntry,t1.LineNum "
                        ElseIf oform.Items.Item("OPCode").Specific.string = "" Then
                            sql = " select t0.SupplCode 流程单号,t0.DocEntry as [订单编号], 
                                      t1.LineNum as [行号], 
                                      isnull(t1.U_OP,'') as [工序], 
                                      isnull(t1.U_OPName,'') as [工序描述], 
                                      t1.ItemCode as [物料编码], 
                                      t2.ItemName as [物料描述], 
                                      isnull(t2.U_ItemGG,'') 规格型号,
                                      t1.PlannedQty as [数量], 
                                      isnull(t5.OnHand,0) as [存货量], 
                                      case isnull(t2.U_IsINT,'B') when 'A' then ceiling(t1.PlannedQty - isnull(t1.U_AppQty,0)) else t1.PlannedQty - isnull(t1.U_AppQty,0) end as [建议数量], 
                                      isnull(t1.PlannedQty,0) as [计划数量], 
                                      isnull(t1.IssuedQty,0) as [已发料], 
                                      t1.wareHouse as [仓库]  ,
                                            isnull(t2.U_PrdWhsCode,'') as [转入仓库] 
                                    from OWOR t0 
                                     inner join WOR1 t1 on t0.DocEntry = t1.DocEntry  
                                     inner join OITM t2 on t2.ItemCode = t1.ItemCode 
                                     inner join OITW t5 on t5.itemcode = t1.ItemCode and t5.WhsCode = t1.wareHouse
                                	    left join [@SJ_MMSOPRE] t12 On t12.Code = t1.U_OP
                                    where (t0.Type = 'P' OR t0.Type = 'S' ) and t2.InvntItem = 'Y'  and isnull(t0.U_PRType,'A')='A' -- and isnull(t12.U_IsPR,'N')='Y'
                                    and t1.PlannedQty - isnull(t1.U_AppQty,0)>0
                                    --and left(t0.U_PrdEntry,15)=left('" & woDocNote & "',15)
                                    And t0.SupplCode ='" & woDoc & "'
                                    --And t0.DocEntry ='" & woDocNote & "'
                                    order by t0.DocEntry,t1.LineNum "
                        End If


                        Dim DataObject As DataRow()
                        DataObject = Get_DataRow(sql, Connection, "")

                        Try

                            If DataObject.Length > 0 Then
                                oform.Freeze(True)
                                oMatrix = oform.Items.Item("Mat").Specific
                                ' The matrix and the line data source are both cleared, so the
                                ' copy replaces existing lines instead of adding to them.
                                oMatrix.Clear()
                                oDBDataSource = oform.DataSources.DBDataSources.Item("@SJ_PROM1")
                                oDBDataSource.Clear()

                                For i As Integer = 0 To DataObject.Length - 1
                                    ' Each result row becomes one new record at index i, with
                                    ' columns mapped by their aliases. The suggested quantity goes
                                    ' into U_Quantity, and the item's production warehouse into
                                    ' U_TWhsCode.
                                    oDBDataSource.InsertRecord(i)
                                    oDBDataSource.SetValue("U_ProDocNo", i, Trim(DataObject(i)("订单编号")))
                                    oDBDataSource.SetValue("U_ProLine", i, Trim(DataObject(i)("行号")))
                                    oDBDataSource.SetValue("U_PrdEntry", i, Trim(DataObject(i)("流程单号")))
                                    oDBDataSource.SetValue("U_OP", i, Trim(DataObject(i)("工序")))
                                    oDBDataSource.SetValue("U_OPName", i, Trim(DataObject(i)("工序描述")))
                                    oDBDataSource.SetValue("U_ItemCode", i, Trim(DataObject(i)("物料编码")))
                                    oDBDataSource.SetValue("U_ItemName", i, Trim(DataObject(i)("物料描述")))
                                    oDBDataSource.SetValue("U_ItemGG", i, Trim(DataObject(i)("规格型号")))
                                    oDBDataSource.SetValue("U_Quantity", i, Trim(DataObject(i)("建议数量")))
                                    oDBDataSource.SetValue("U_OnHand", i, Trim(DataObject(i)("存货量")))
                                    oDBDataSource.SetValue("U_PlannedQty", i, Trim(DataObject(i)("计划数量")))
                                    oDBDataSource.SetValue("U_CmpltQty", i, Trim(DataObject(i)("已发料")))
                                    oDBDataSource.SetValue("U_WhsCode", i, Trim(DataObject(i)("仓库")))
                                    oDBDataSource.SetValue("U_TWhsCode", i, Trim(DataObject(i)("转入仓库")))
                                    ' The matrix is reloaded on every pass, so it shows all the
                                    ' records inserted so far.
                                    oMatrix.LoadFromDataSource()
                                Next

                            Else
                                ' When nothing matches, the matrix is emptied, the data source
                                ' keeps its old records, and only a status message explains why.
                                oform.Freeze(True)
                                oMatrix = oform.Items.Item("Mat").Specific
                                oMatrix.Clear()
                                SboApplication.SetStatusBarMessage("当前选择的订单工序没有物料!", BoMessageTime.bmt_Short, False)


                            End If


                        Catch ex As Exception
                            ' An exception during the fill only unfreezes the form; the
                            ' Freeze(False) after the Try runs as well.
                            oform.Freeze(False)

                        End Try
                        ' Copying into a saved request changes its lines, so OK mode switches to
                        ' Update mode, letting the user save through button 1.
                        If oform.Mode = BoFormMode.fm_OK_MODE Then
                            oform.Mode = BoFormMode.fm_UPDATE_MODE
                        End If
                        oform.Freeze(False)
                    ElseIf CheckType = "B" Then
                        If oform.Items.Item("OPCode").Specific.string <> "" Then
                            sql = " select t0.SupplCode 流程单号,t0.DocEntry as [订单编号], 
                                      t1.LineNum  as [行号], 
                                      isnull(t1.U_OP,'') as [工序], 
                                      isnull(t1.U_OPName,'') as [工序描述], 
                                      t1.ItemCode as [物料编码], 
                                      t2.ItemName as [物料描述], 
                                      isnull(t2.U_ItemGG,'') 规格型号,
                                      t1.PlannedQty as [数量], 
                                      isnull(t5.OnHand,0) as [存货量], 
                                      case isnull(t2.U_IsINT,'B') when 'A' then ceiling(t1.PlannedQty - isnull(t1.U_AppQty,0)) else t1.PlannedQty - isnull(t1.U_AppQty,0) end as [建议数量], 
                                      isnull(t1.PlannedQty,0) as [计划数量], 
                                      isnull(t1.IssuedQty,0) as [已发料], 
                                      t1.wareHouse as [仓库] ,
                                            isnull(t2.U_PrdWhsCode,'') as [转入仓库] 
                                    from OWOR t0 
                                     inner join WOR1 t1 on t0.DocEntry = t1.DocEntry  
                                     inner join OITM t2 on t2.ItemCode = t1.ItemCode 
                                     inner join OITW t5 on t5.itemcode = t1.ItemCode and t5.WhsCode = t1.wareHouse
                                	    left join [@SJ_MMSOPRE] t12 On t12.Code = t1.U_OP
                                    where (t0.Type = 'P' OR t0.Type = 'S' ) and t2.InvntItem = 'Y'  and isnull(t0.U_PRType,'A')='A' -- and isnull(t12.U_IsPR,'N')='Y' 
                                    --and t1.PlannedQty - isnull(t1.U_AppQty,0)>0
                                    --and left(t0.U_PrdEntry,15)=left('" & woDocNote & "',15)
                                    And t0.SupplCode ='" & woDoc & "'
                                    --And t0.DocEntry ='" & woDocNote & "'
                                    And t1.U_OP ='" & opCode & "' " & vbLf & " order by t0.DocEntry,t1.LineNum "
                        ElseIf oform.Items.Item("OPCode").Specific.string = "" Then
                            sql = " select t0.SupplCode 流程单号,t0.DocEntry as [订单编号], 
                                      t1.LineNum  as [行号], 
                                      isnull(t1.U_OP,'') as [工序], 
                                      isnull(t1.U_OPName,'') as [工序描述], 
                                      t1.ItemCode as [物料编码], 
                                      t2.ItemName as [物料描述], 
                                      isnull(t2.U_ItemGG,'') 规格型号,
                                      t1.PlannedQty as [数量], 
                                      isnull(t5.OnHand,0) as [存货量], 
                                      case isnull(t2.U_IsINT,'B') when 'A' then ceiling(t1.PlannedQty - isnull(t1.U_AppQty,0)) else t1.PlannedQty - isnull(t1.U_AppQty,0) end as [建议数量], 
                                      isnull(t1.PlannedQty,0) as [计划数量], 
                                      isnull(t1.IssuedQty,0) as [已发料], 
                                      t1.wareHouse as [仓库]  ,
                                            isnull(t2.U_PrdWhsCode,'') as [转入仓库] 
                                    from OWOR t0 
                                     inner join WOR1 t1 on t0.DocEntry = t1.DocEntry  
                                     inner join OITM t2 on t2.ItemCode = t1.ItemCode 
                                     inner join OITW t5 on t5.itemcode = t1.ItemCode and t5.WhsCode = t1.wareHouse
                                	    left join [@SJ_MMSOPRE] t12 On t12.Code = t1.U_OP
                                    where (t0.Type = 'P' OR t0.Type = 'S' ) and t2.InvntItem = 'Y'  and isnull(t0.U_PRType,'A')='A' -- and isnull(t12.U_IsPR,'N')='Y'
                                    --and t1.PlannedQty - isnull(t1.U_AppQty,0)>0 
                                    --and left(t0.U_PrdEntry,15)=left('" & woDocNote & "',15)
                                    And t0.SupplCode ='" & woDoc & "'
                                    --And t0.DocEntry ='" & woDocNote & "'
                                    order by t0.DocEntry,t1.LineNum "
                        End If


                        Dim DataObject As DataRow()
                        DataObject = Get_DataRow(sql, Connection, "")

                        Try

                            If DataObject.Length > 0 Then
                                oform.Freeze(True)
                                oMatrix = oform.Items.Item("Mat").Specific
                                oMatrix.Clear()
                                oDBDataSource = oform.DataSources.DBDataSources.Item("@SJ_PROM1")
                                oDBDataSource.Clear()

                                For i As Integer = 0 To DataObject.Length - 1
                                    oDBDataSource.InsertRecord(i)
                                    oDBDataSource.SetValue("U_ProDocNo", i, Trim(DataObject(i)("订单编号")))
                                    oDBDataSource.SetValue("U_ProLine", i, Trim(DataObject(i)("行号")))
                                    oDBDataSource.SetValue("U_PrdEntry", i, Trim(DataObject(i)("流程单号")))
                                    oDBDataSource.SetValue("U_OP", i, Trim(DataObject(i)("工序")))
                                    oDBDataSource.SetValue("U_OPName", i, Trim(DataObject(i)("工序描述")))
                                    oDBDataSource.SetValue("U_ItemCode", i, Trim(DataObject(i)("物料编码")))
                                    oDBDataSource.SetValue("U_ItemName", i, Trim(DataObject(i)("物料描述")))
                                    oDBDataSource.SetValue("U_ItemGG", i, Trim(DataObject(i)("规格型号")))
                                    oDBDataSource.SetValue("U_Quantity", i, Trim(DataObject(i)("建议数量")))
                                    oDBDataSource.SetValue("U_OnHand", i, Trim(DataObject(i)("存货量")))
                                    oDBDataSource.SetValue("U_PlannedQty", i, Trim(DataObject(i)("计划数量")))
                                    oDBDataSource.SetValue("U_CmpltQty", i, Trim(DataObject(i)("已发料")))
                                    oDBDataSource.SetValue("U_WhsCode", i, Trim(DataObject(i)("仓库")))
                                    oDBDataSource.SetValue("U_TWhsCode", i, Trim(DataObject(i)("转入仓库")))
                                    oMatrix.LoadFromDataSource()
                                Next

                            Else
                                oform.Freeze(True)
                                oMatrix = oform.Items.Item("Mat").Specific
                                oMatrix.Clear()
                                SboApplication.SetStatusBarMessage("当前选择的订单工序没有物料!", BoMessageTime.bmt_Short, False)


                            End If


                        Catch ex As Exception
                            oform.Freeze(False)

                        End Try
                        If oform.Mode = BoFormMode.fm_OK_MODE Then
                            oform.Mode = BoFormMode.fm_UPDATE_MODE
                        End If
                        oform.Freeze(False)
                    ElseIf CheckType = "C" Then
                        ' Hand entry (C) has nothing to copy; the status message tells the user to
                        ' key the lines in.
                        SboApplication.SetStatusBarMessage("非订单生产发料，直接输入发料物料信息!", BoMessageTime.bmt_Short, False)
                    End If
                ElseIf pVal.BeforeAction = False And pVal.ItemUID = "ProReceipt" Then

                    If oform.Mode <> BoFormMode.fm_ADD_MODE Then
                        SboApplication.SetStatusBarMessage("请在添加模式下执行此操作！", BoMessageTime.bmt_Short, True)
                        BubbleEvent = False
                        Exit Sub
                    End If
                    If Trim(oform.Items.Item("DocType").Specific.Selected.Value) <> "C" Then
                        Dim oForm_QtySelect As SAPbouiCOM.Form
                        ' Both maps record the pairing, so this form redirects its events to the
                        ' list until the list's own code ends the pairing.
                        oForm_QtySelect = FormCreate(SboApplication, Assembly.GetExecutingAssembly().GetManifestResourceStream("MMS.生产发料_申请_选择清单.xml"), FormCount, "")
                        Form_ModuleHas.Add(pVal.FormUID, oForm_QtySelect.UniqueID)
                        Module_FormModuleHas.Add(oForm_QtySelect.UniqueID, pVal.FormUID)

                        SboApplication.SetStatusBarMessage("正在加载数据，请稍后...！", BoMessageTime.bmt_Short, False)


                        ' Fills the creator combo with each user who has created production
                        ' orders, plus one fixed extra entry. DISTINCT applies only to the first
                        ' SELECT, because UNION ALL keeps duplicates.
                        sql = "select distinct T1.UserSign,T2.U_name  
                                            from OWOR t1 left join OUSR t2 on t1.UserSign = t2.USERID
                                            union all   select '999','所有人'"
                        Set_ComboxValue_2(sql, oForm_QtySelect, "DocUser", Connection, "")

                        ' A fixed value is preselected and the list's DataLoad button is clicked,
                        ' so the list opens already loaded.
                        oForm_QtySelect.Items.Item("DocUser").Specific.Select("7", BoSearchKey.psk_ByValue)
                        oForm_QtySelect.Items.Item("DataLoad").Click(BoCellClickType.ct_Regular)

                        oForm_QtySelect.Visible = True

                        SboApplication.SetStatusBarMessage("数据加载完成！", BoMessageTime.bmt_Short, False)
                    Else
                        SboApplication.SetStatusBarMessage("非订单生产发料，直接输入发料物料信息!", BoMessageTime.bmt_Short, False)
                    End If
                ElseIf pVal.BeforeAction = False And pVal.ItemUID = "ISDY" Then
                    ' Requires a saved request, because the update below is keyed on DocEntry.
                    If Trim(oform.Items.Item("DocEntry").Specific.String) = "" Then
                        SboApplication.SetStatusBarMessage("请您先选择打印机在操作！", BoMessageTime.bmt_Short, True)
                        BubbleEvent = False
                        Exit Sub
                    End If

                    ' Sets U_ISDY to 'N' and U_Wprint to the printer typed in Wprint on the stored
                    ' request. The header is written in the database, so the refresh that follows
                    ' shows the new values.
                    sql = "update [@SJ_PROM] Set U_ISDY = 'N',U_Wprint= '" & SqlText(Trim(oform.Items.Item("Wprint").Specific.String)) & "' WHERE DocEntry = '" & SqlText(Trim(oform.Items.Item("DocEntry").Specific.String)) & "'"
                    Dim oDataObject As DataRow()
                    oDataObject = Get_DataRow(sql, Connection, "")
                    SboApplication.ActivateMenuItem(1304)
                    SboApplication.MessageBox("发送成功，正在打印发料申请标签...请稍等!")

                ElseIf pVal.BeforeAction = False And pVal.ItemUID = "Cancel" Then
                    If oform.Mode <> BoFormMode.fm_OK_MODE Then
                        SboApplication.SetStatusBarMessage("请在确定模式下执行此操作！", BoMessageTime.bmt_Short, True)
                        BubbleEvent = False
                        Exit Sub
                    End If
                    If oform.Items.Item("Ref2").Specific.string = "关闭" Then
                        SboApplication.SetStatusBarMessage("申请单已关闭！", BoMessageTime.bmt_Short, True)
                        BubbleEvent = False
                        Exit Sub

                    Else
                        ' MessageBox returns the 1-based index of the clicked button, so 1 is the
                        ' first, confirming, button.
                        If SboApplication.MessageBox("关闭申请单将作废此单据，不在进行再次领料，是否执行？", 1, "确定", "取消") = 1 Then
                            ' Two statements run in one batch. The first resets U_AppQty to
                            ' U_TransQty on the source production lines whose item code does not
                            ' start with '02', the complement of the lines ZCCreate resets. The
                            ' second writes the closed marker to U_Ref2.
                            sql = " update WOR1 set U_AppQty = U_TransQty 
                                    where cast(DocEntry as nvarchar(30)) +'*'+ cast(LineNum as nvarchar(30))  in
                                    (select cast(U_ProDocNo as nvarchar(30)) +'*'+ cast(U_ProLine as nvarchar(30)) 
                                    from [@SJ_PROM1]
                                    where DocEntry = '" & SqlText(Trim(oform.Items.Item("DocEntry").Specific.String)) & "'
                                    and left(U_ItemCode,2) <> '02')
                                   update  [@SJ_PROM] set U_Ref2 = '关闭'  
                                    where   DocEntry = '" & SqlText(Trim(oform.Items.Item("DocEntry").Specific.String)) & "'"

                            Call PublicClass.PublicFun.RecordSet(sql, Connection, "")

                            SboApplication.ActivateMenuItem(1304)
                            SboApplication.SetStatusBarMessage("成功关闭！", BoMessageTime.bmt_Short, False)
                        End If


                    End If
                ElseIf pVal.BeforeAction = False And pVal.ItemUID = "AppOK" Then
                    If oform.Mode <> BoFormMode.fm_OK_MODE Then
                        SboApplication.SetStatusBarMessage("请在确定模式下执行此操作！", BoMessageTime.bmt_Short, True)
                        BubbleEvent = False
                        Exit Sub
                    End If

                    ' Set_MsgBox returns True for the confirming button. Any other answer cancels
                    ' the click and leaves the status unchanged.
                    If Set_MsgBox(SboApplication, SBOLanguage, "是否确认当前领料申请内容，并批准确认?", "Whether To close selected order?", "是", "否", "Yes", "No") = True Then

                    Else
                        BubbleEvent = False
                        Exit Sub
                    End If

                    oform.Freeze(True)

                    ' Only the header status changes. The refresh reloads the record, and
                    ' FormDataEvent then hides the editing buttons and shows ZCCreate.
                    sql = "update [@SJ_PROM] Set U_WddStatus = 'Y' WHERE docentry = '" & SqlText(Trim(oform.Items.Item("DocEntry").Specific.String)) & "'"
                    PublicClass.PublicFun.RecordSet(sql, Connection, "")
                    SboApplication.ActivateMenuItem(1304)
                    SboApplication.SetStatusBarMessage("确认成功！", BoMessageTime.bmt_Short, False)


                    oform.Freeze(False)
                ElseIf pVal.BeforeAction = False And pVal.ItemUID = "UnApp" Then
                    If oform.Mode <> BoFormMode.fm_OK_MODE Then
                        SboApplication.SetStatusBarMessage("请在确定模式下执行此操作！", BoMessageTime.bmt_Short, True)
                        BubbleEvent = False
                        Exit Sub
                    End If

                    If Set_MsgBox(SboApplication, SBOLanguage, "是否确认反审核当前单据到计划状态?", "is go on", "是", "否", "Yes", "No") = True Then

                    Else
                        BubbleEvent = False
                        Exit Sub
                    End If
                    ' Status R is written directly. The refresh below reloads the record, and
                    ' FormDataEvent then resets the buttons and field states for R.
                    sql = " update [@SJ_PROM] set U_WddStatus = 'R' where DocEntry = '" & SqlText(oform.Items.Item("DocEntry").Specific.string) & "'" & vbLf
                    Get_DataRow(sql, Connection, "")
                    oform.Items.Item("DocType").Enabled = False
                    oform.Items.Item("Mat").Enabled = False
                    oform.Items.Item("AppOK").Visible = True

                    SboApplication.ActivateMenuItem("1304")
                    oform.Freeze(False)
                    SboApplication.MessageBox("反审核确认完毕!", , "确认")

                End If

            ' Changing DocType on a new request resets the lines and locks or unlocks the item and
            ' order columns to suit the type.
            Case SAPbouiCOM.BoEventTypes.et_COMBO_SELECT
                Dim oDBDataSource As DBDataSource
                Dim oDBDataSource1 As DBDataSource
                Dim oMatrix As Matrix
                oDBDataSource = oform.DataSources.DBDataSources.Item("@SJ_PROM")
                oDBDataSource1 = oform.DataSources.DBDataSources.Item("@SJ_PROM1")
                oMatrix = oform.Items.Item("Mat").Specific

                If pVal.ItemUID = "DocType" And pVal.BeforeAction = False Then
                    If oform.Mode = BoFormMode.fm_ADD_MODE Then
                        ' A and B expect lines from Copy or ProReceipt, so the line data source is
                        ' cleared, one empty row is left, and ItemCode and ProDocNo are locked
                        ' against typing.
                        If Trim(oDBDataSource.GetValue("U_DocType", 0)) = "A" Then
                            Try
                                oform.Freeze(True)
                                oDBDataSource1.Clear()
                                oMatrix.LoadFromDataSource()
                                oMatrix.AddRow(1)
                                oMatrix.Columns.Item("ItemCode").Editable = False
                                oMatrix.Columns.Item("ProDocNo").Editable = False

                            Catch ex As Exception

                            Finally
                                oform.Freeze(False)
                            End Try
                        ElseIf Trim(oDBDataSource.GetValue("U_DocType", 0)) = "B" Then
                            Try
                                oform.Freeze(True)
                                oDBDataSource1.Clear()
                                oMatrix.LoadFromDataSource()
                                oMatrix.AddRow(1)
                                oMatrix.Columns.Item("ItemCode").Editable = False
                                oMatrix.Columns.Item("ProDocNo").Editable = False

                            Catch ex As Exception

                            Finally
                                oform.Freeze(False)
                            End Try
                        ElseIf Trim(oDBDataSource.GetValue("U_DocType", 0)) = "C" Then
                            Try
                                oform.Freeze(True)
                                oDBDataSource1.Clear()
                                oMatrix.LoadFromDataSource()
                                ' C is hand entry, so ItemCode and ProDocNo stay editable on the
                                ' single empty row.
                                oMatrix.Columns.Item("ItemCode").Editable = True
                                oMatrix.Columns.Item("ProDocNo").Editable = True
                                oMatrix.AddRow(1)
                            Catch ex As Exception

                            Finally
                                oform.Freeze(False)
                            End Try
                        End If
                    End If
                End If


            ' Copies fields of the chosen record into the matrix row or header field that opened
            ' the choose-from-list.
            Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                Dim oMatrix As Matrix
                oMatrix = oform.Items.Item("Mat").Specific

                If pVal.ItemUID = "Mat" And pVal.BeforeAction = False Then
                    If pVal.ColUID = "ItemCode" Then
                        Try
                            ' Each field is set in its own Try, so a field that is missing or
                            ' read-only does not stop the ones after it.
                            oMatrix.Columns.Item("ItemCode").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(oform, pVal, "ItemCode", 0)
                        Catch ex As Exception

                        End Try
                        Try
                            ' Empty values from the chosen item do not overwrite what the row
                            ' already holds. The item's default warehouse fills WhsCode, and its
                            ' production warehouse fills TWhsCode.
                            If Get_CHOOSE_FROM_LIST_Value(oform, pVal, "ItemName", 0) <> "" Then
                                oMatrix.Columns.Item("ItemName").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(oform, pVal, "ItemName", 0)
                            End If
                        Catch ex As Exception

                        End Try
                        Try
                            If Get_CHOOSE_FROM_LIST_Value(oform, pVal, "U_ItemGG", 0) <> "" Then
                                oMatrix.Columns.Item("ItemGG").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(oform, pVal, "U_ItemGG", 0)
                            End If
                        Catch ex As Exception

                        End Try
                        Try
                            If Get_CHOOSE_FROM_LIST_Value(oform, pVal, "DfltWH", 0) <> "" Then
                                oMatrix.Columns.Item("WhsCode").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(oform, pVal, "DfltWH", 0)
                            End If
                        Catch ex As Exception

                        End Try
                        Try
                            If Get_CHOOSE_FROM_LIST_Value(oform, pVal, "U_PrdWhsCode", 0) <> "" Then
                                oMatrix.Columns.Item("TWhsCode").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(oform, pVal, "U_PrdWhsCode", 0)
                            End If

                        Catch ex As Exception

                        End Try

                    ElseIf pVal.ColUID = "ProDocNo" Then
                        Try
                            ' The chosen order's DocEntry is stored, not its document number.
                            oMatrix.Columns.Item("ProDocNo").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(oform, pVal, "DocEntry", 0)
                        Catch ex As Exception

                        End Try
                        ' When the last visible row now has an order, a blank row is added, so
                        ' there is always an empty row at the bottom for the next pick.
                        If oMatrix.Columns.Item("ProDocNo").Cells.Item(oMatrix.VisualRowCount).Specific.String <> "" Then
                            oMatrix.AddRow(1)
                        End If
                    ElseIf pVal.ColUID = "WhsCode" Then
                        Dim strWhsCode As String
                        Dim strItemCode As String
                        Dim sqls As String

                        Try
                            oMatrix.Columns.Item("WhsCode").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(oform, pVal, "WhsCode", 0)
                        Catch ex As Exception

                        End Try

                        strWhsCode = Trim(oMatrix.Columns.Item("WhsCode").Cells.Item(pVal.Row).Specific.string)
                        strItemCode = Trim(oMatrix.Columns.Item("ItemCode").Cells.Item(pVal.Row).Specific.string)


                        sqls = ""
                        ' Shows on-hand stock for the row's item in the chosen warehouse, so the
                        ' item must be picked before the warehouse. Example: with no item chosen,
                        ' no OITW row matches and OnHand keeps its old value.
                        sqls = "select isnull(OnHand,0) as OnHand from oitw where WhsCode = '" & SqlText(strWhsCode) & "' and ItemCode = '" & SqlText(strItemCode) & "'"
                        Dim DataObject As DataRow() = Get_DataRow(sqls, Connection, "")
                        If DataObject.Length > 0 Then
                            Try
                                oMatrix.Columns.Item("OnHand").Cells.Item(pVal.Row).Specific.string = CDbl(DataObject(0)(0))
                            Catch ex As Exception

                            End Try
                        End If

                    ElseIf pVal.ColUID = "TWhsCode" Then
                        Try
                            oMatrix.Columns.Item("TWhsCode").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(oform, pVal, "WhsCode", 0)
                        Catch ex As Exception

                        End Try
                    End If
                ElseIf pVal.ItemUID = "WODOC" And pVal.BeforeAction = False Then
                    Try
                        ' The header WODOC gets the chosen record's DocNum. Copy later compares it
                        ' with SupplCode and with the first 15 characters of U_PrdEntry.
                        oform.Items.Item("WODOC").Specific.string = Get_CHOOSE_FROM_LIST_Value(oform, pVal, "DocNum", 0)
                    Catch ex As Exception

                    End Try
                ElseIf pVal.ItemUID = "OPCode" And pVal.BeforeAction = False Then
                    Try
                        oform.Items.Item("OPCode").Specific.string = Get_CHOOSE_FROM_LIST_Value(oform, pVal, "Code", 0)

                    Catch ex As Exception

                    End Try

                    Try
                        Dim sqls As String
                        sqls = ""
                        ' The operation name is looked up separately in @SJ_MMSOPRE by the chosen
                        ' Code and shown in OPName.
                        sqls = "select Name from [@SJ_MMSOPRE] where Code = '" & SqlText(Get_CHOOSE_FROM_LIST_Value(oform, pVal, "Code", 0)) & "'"
                        Dim DataObject As DataRow()
                        DataObject = Get_DataRow(sqls, Connection, "")
                        If DataObject.Length > 0 Then
                            oform.Items.Item("OPName").Specific.string = DataObject(0)(0)
                        End If
                    Catch ex As Exception

                    End Try

                End If

            Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED


                ' After a successful add, the form stays in Add mode for the next entry, so the
                ' defaults are set again.
                If pVal.ItemUID = "1" And pVal.BeforeAction = False And pVal.ActionSuccess = True And oform.Mode = BoFormMode.fm_ADD_MODE Then
                    Set_FormData(oform)
                End If

            Case SAPbouiCOM.BoEventTypes.et_KEY_DOWN

            Case SAPbouiCOM.BoEventTypes.et_GOT_FOCUS

            Case SAPbouiCOM.BoEventTypes.et_LOST_FOCUS
        End Select
    End Sub

    ''' <summary>
    ''' Adds each row's first column as a value and its second as the description to the combo
    ''' sItemUID. Existing values are not cleared, so calling it twice on the same combo appends the
    ''' rows again.
    ''' </summary>
    Public Sub Set_ComboxValue_2(ByRef sStr As String, ByVal oForm As SAPbouiCOM.Form, ByVal sItemUID As String, ByVal Connection As OleDb.OleDbConnection, Optional ByVal defaultValue As String = "")
        Dim ValueRows As DataRow()
        ValueRows = PublicClass.PublicFun.RecordSet(sStr, Connection, "")
        If ValueRows.Length > 0 Then
            For ik As Integer = 0 To ValueRows.Length - 1
                oForm.Items.Item(sItemUID).Specific.ValidValues.Add(ValueRows(ik)(0), ValueRows(ik)(1))
            Next
        End If
    End Sub


    ''' <summary>
    ''' Doubles every single quote so the value can be placed inside a quoted SQL literal, and turns
    ''' Nothing into an empty string. Example: ab'c becomes ab''c.
    ''' </summary>
    Private Function SqlText(ByVal value As String) As String
        Return If(value, "").Replace("'", "''")
    End Function

    ''' <summary>
    ''' Handles menu events for whichever form is active at that moment. Several branches toggle the
    ''' two menus that FormDataEvent also re-enables, and the line delete branch tidies the matrix.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Dim oform As SAPbouiCOM.Form
        oform = SboApplication.Forms.ActiveForm

        ' After any of these four menus, both menus are enabled, as FormDataEvent does on a load.
        If (pVal.MenuUID = "1288" Or pVal.MenuUID = "1289" Or pVal.MenuUID = "1290" Or pVal.MenuUID = "1291") And pVal.BeforeAction = False Then
            oform.EnableMenu("1282", True)
            oform.EnableMenu("1281", True)
        ElseIf pVal.MenuUID = "6913" And pVal.BeforeAction = True Then
            BubbleEvent = False
            Exit Sub
        ElseIf pVal.MenuUID = "1282" And pVal.BeforeAction = False Then
            oform.EnableMenu("1282", False)
            oform.EnableMenu("1281", True)
            Set_FormData(oform)
        ElseIf pVal.MenuUID = "1281" And pVal.BeforeAction = False Then
            oform.EnableMenu("1282", True)
            oform.EnableMenu("1281", False)

        ElseIf pVal.MenuUID = "1292" And pVal.BeforeAction = False Then
            oform = SboApplication.Forms.ActiveForm
            ' Menu_Add_MatrixRow adds a line to Mat and @SJ_PROM1, with ItemCode passed as the
            ' column it works on.
            Menu_Add_MatrixRow("@SJ_PROM1", "Mat", oform, "ItemCode", "")

        ElseIf pVal.MenuUID = "1293" And pVal.BeforeAction = False Then
            Try
                Dim oMatrix As Matrix
                oMatrix = oform.Items.Item("Mat").Specific
                ' Matrix edits are copied to the data source first, so the cleanup loop sees
                ' current values and the reload at the end does not discard them.
                oMatrix.FlushToDataSource()

                Dim oDBDataSource As DBDataSource

                oDBDataSource = oform.DataSources.DBDataSources.Item("@SJ_PROM1")
                Dim i As Integer = 0

                ' After deleting a row, every record except the last whose U_ItemCode is empty is
                ' removed. The survivors are renumbered from 1, because i only advances on a kept
                ' record. Example: 4 records with U_ItemCode set on the second only give VisOrder 1
                ' and 2 for that record and the last one.
                If oDBDataSource.Size > 1 Then
                    While (i < oDBDataSource.Size)
                        If i <> (oDBDataSource.Size - 1) AndAlso Trim(oDBDataSource.GetValue("U_ItemCode", i)) = "" Then
                            oDBDataSource.RemoveRecord(i)
                        Else
                            oDBDataSource.SetValue("VisOrder", i, CStr(i + 1))
                            i = i + 1
                        End If
                    End While
                ElseIf oDBDataSource.Size = 1 Then
                    ' A single record is kept as it is and numbered 1.
                    oDBDataSource.SetValue("VisOrder", i, CStr(i + 1))
                End If
                ' The matrix is reloaded from the cleaned data source. Errors in the whole block
                ' are caught and dropped.
                oMatrix.LoadFromDataSource()
            Catch ex As Exception
            End Try
        ElseIf pVal.MenuUID = "1284" And pVal.BeforeAction = True Then
            ' Asks for confirmation first. Menu_Cancel does the checks and the database work, and
            ' declining cancels the menu.
            If Set_MsgBox(SboApplication, SBOLanguage, "确认要取消单据?", "Do you want to delete this record?", "是", "否", "Yes", "No") = True Then
                Menu_Cancel(pVal, BubbleEvent)
            Else
                BubbleEvent = False
            End If

        End If
    End Sub

    ''' <summary>
    ''' Cancels a saved request in status R only, or in any status other than C and Y, with no
    ''' transfer. It releases the production order quantities and deletes the batch allocations
    ''' before marking the request C.
    ''' </summary>
    Private Sub Menu_Cancel(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Dim sqls As String = ""
        Dim oform As SAPbouiCOM.Form
        Dim oDBSource As SAPbouiCOM.DBDataSource
        oform = SboApplication.Forms.ActiveForm
        oDBSource = oform.DataSources.DBDataSources.Item("@SJ_PROM")
        If pVal.BeforeAction = True Then

            ' Each guard sets BubbleEvent to False, so a refused cancellation never reaches the
            ' platform's own handling.
            If oform.Mode <> BoFormMode.fm_OK_MODE Then
                SboApplication.SetStatusBarMessage("请在确定模式下操作!", BoMessageTime.bmt_Short, True)
                BubbleEvent = False
                Exit Sub
            End If

            If Trim(oDBSource.GetValue("U_WddStatus", 0)) = "C" Then
                SboApplication.SetStatusBarMessage("当前单据已经取消,操作终止!", BoMessageTime.bmt_Short, True)
                BubbleEvent = False
                Exit Sub
            End If

            If Trim(oDBSource.GetValue("U_WddStatus", 0)) = "Y" Then
                SboApplication.SetStatusBarMessage("单据已批准不允许取消，需要取消请先反审!", BoMessageTime.bmt_Short, True)
                BubbleEvent = False
                Exit Sub
            End If

            If Trim(oDBSource.GetValue("U_STDoc", 0)) <> "" Then
                SboApplication.SetStatusBarMessage("单据创建单据，不允许取消!", BoMessageTime.bmt_Short, True)
                BubbleEvent = False
                Exit Sub
            End If


            ' Three statements run in one batch. The first resets U_AppQty on every source
            ' production line, with no item-code filter unlike Close and ZCCreate. The second
            ' deletes the request's allocation rows, freeing their batches for other requests. The
            ' third sets status C.
            sqls = " update wor1 set U_AppQty = U_TransQty 
                        from wor1 t1 
                        where cast(t1.DocEntry as nvarchar(30)) +'*'+cast(t1.LineNum  as nvarchar(30))
	                         in (select cast(t1.U_ProDocNo as nvarchar(30)) +'*'+cast(t1.U_ProLine  as nvarchar(30)) 
	                         from [@SJ_PROM1] t1 where DocEntry = '" & SqlText(oform.Items.Item("DocEntry").Specific.string) & "') 
                      delete [SJ_BatchSelect] where DocType='SJ_PROM' and DocEntry = '" & SqlText(oform.Items.Item("DocEntry").Specific.string) & "'
                      update [@SJ_PROM] set U_WddStatus ='C' where DocEntry = '" & SqlText(oform.Items.Item("DocEntry").Specific.string) & "'"

            ' RecordSet runs the batch on the shared Connection. The refresh that follows reloads
            ' the record so FormDataEvent applies the C layout.
            Call PublicClass.PublicFun.RecordSet(sqls, Connection, "")

            SboApplication.ActivateMenuItem(1304)
            SboApplication.SetStatusBarMessage("单据取消成功!", BoMessageTime.bmt_Short, False)
        End If
    End Sub

    ''' <summary>
    ''' Gives printing the active form's DocEntry as the layout key, so a report prints the request
    ''' currently shown.
    ''' </summary>
    Public Sub LayoutKeyInfo(ByRef BOInfo As SAPbouiCOM.LayoutKeyInfo, ByRef BubbleEvent As Boolean)
        Dim oform As SAPbouiCOM.Form
        oform = SboApplication.Forms.ActiveForm

        BOInfo.LayoutKey = Trim(oform.Items.Item("DocEntry").Specific.string)
    End Sub

    ''' <summary>
    ''' Creates a new request form before the menu action and applies the user's rights to it. The
    ''' form resource name comes from the caller.
    ''' </summary>
    Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, ByVal docFormXml As String, ByVal bModule As Boolean)

        If pVal.BeforeAction = True Then

            Dim oform As SAPbouiCOM.Form
            oform = FormCreate_AddFields(SboApplication, Assembly.GetExecutingAssembly().GetManifestResourceStream(docFormXml), FormCount, Connection, "", "")


            ' Super users keep the form's default modes. Other users get every mode only when
            ' Get_FormRight returns F; otherwise the form opens in OK mode, limited to view plus
            ' one extra mode flag.
            If Check_IsSuperUser(SboApplication.Company.UserName, Connection) = False Then
                If Get_FormRight("CALRAVEX_PROM", SboApplication.Company.UserName, Connection) = "F" Then
                    oform.SupportedModes = BoAutoFormMode.afm_All
                Else
                    oform.Mode = BoFormMode.fm_OK_MODE
                    oform.SupportedModes = BoAutoFormMode.afm_View
                    oform.SupportedModes += 4
                End If
            End If

            ' Defaults are set before the form is shown, so the user never sees an uninitialised
            ' form.
            Set_FormData(oform)
            oform.Visible = True
        End If

    End Sub

    ''' <summary>
    ''' Puts a new request into its starting state: user, date, one empty line, pane 1, the matrix
    ''' column rules for the current DocType, and the same unlocked layout that FormDataEvent gives
    ''' status R.
    ''' </summary>
    Private Sub Set_FormData(oForm As SAPbouiCOM.Form)
        ' The date comes from Get_NowDate on the database connection and not from DocDate's
        ' previous value.
        Dim strNowDate As String = Get_NowDate(Connection)
        Dim strUserName As String = SboApplication.Company.UserName

        oForm.Freeze(True)

        oForm.ReportType = "A005"
        ' Writes the current user into U_DocUser of @SJ_PROM through Set_ItemValue_DBS, which also
        ' takes the WL_XL item.
        Call Set_ItemValue_DBS("U_DocUser", oForm, strUserName, "@SJ_PROM", "WL_XL")
        oForm.Items.Item("DocDate").Specific.string = strNowDate
        Dim oDBDataSource As DBDataSource
        Dim oDBDataSource1 As DBDataSource
        Dim oMatrix As Matrix
        oDBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_PROM")
        oDBDataSource1 = oForm.DataSources.DBDataSources.Item("@SJ_PROM1")
        oMatrix = oForm.Items.Item("Mat").Specific

        ' Menu_Add_MatrixRest is called on Mat and @SJ_PROM1 before the DocType branches below,
        ' which may clear the lines again.
        Menu_Add_MatrixRest("@SJ_PROM1", "Mat", oForm)


        ' Clicking F1 returns the form to pane 1, whichever pane was showing before.
        oForm.Items.Item("F1").Click(BoCellClickType.ct_Regular)
        oMatrix.AutoResizeColumns()
        ' Column sums under Quantity and FPQty let requested and allocated totals be compared at a
        ' glance.
        oMatrix.Columns.Item("Quantity").ColumnSetting.SumType = BoColumnSumType.bst_Auto
        oMatrix.Columns.Item("FPQty").ColumnSetting.SumType = BoColumnSumType.bst_Auto


        oForm.Items.Item("DocType").Enabled = True
        oForm.Items.Item("DocDate").Enabled = True


        ' Uses the same per-type rules as the DocType combo handler, so a type carried in the data
        ' source also locks or unlocks the item and order columns.
        If Trim(oDBDataSource.GetValue("U_DocType", 0)) = "A" Then
            Try
                oForm.Freeze(True)
                oDBDataSource1.Clear()
                oMatrix.LoadFromDataSource()
                oMatrix.AddRow(1)
                oMatrix.Columns.Item("ItemCode").Editable = False
                oMatrix.Columns.Item("ProDocNo").Editable = False

            Catch ex As Exception

            Finally
                oForm.Freeze(False)
            End Try
        ElseIf Trim(oDBDataSource.GetValue("U_DocType", 0)) = "B" Then
            Try
                oForm.Freeze(True)
                oDBDataSource1.Clear()
                oMatrix.LoadFromDataSource()
                oMatrix.AddRow(1)
                oMatrix.Columns.Item("ItemCode").Editable = False
                oMatrix.Columns.Item("ProDocNo").Editable = False

            Catch ex As Exception

            Finally
                oForm.Freeze(False)
            End Try
        ElseIf Trim(oDBDataSource.GetValue("U_DocType", 0)) = "C" Then
            Try
                oForm.Freeze(True)
                oDBDataSource1.Clear()
                oMatrix.LoadFromDataSource()
                oMatrix.AddRow(1)
                oMatrix.Columns.Item("ItemCode").Editable = True
                oMatrix.Columns.Item("ProDocNo").Editable = True
            Catch ex As Exception

            Finally
                oForm.Freeze(False)
            End Try
        End If

        ' Shows the editing buttons, hides ZCCreate and unlocks every header field, matching the R
        ' layout of FormDataEvent except that AppOK is left as it was.
        oForm.Items.Item("Copy").Visible = True
        oForm.Items.Item("ZCCreate").Visible = False
        oForm.Items.Item("ProReceipt").Visible = True
        oForm.Items.Item("BSelect").Visible = True
        oForm.Items.Item("DocType").Enabled = True
        oForm.Items.Item("DocDate").Enabled = True
        oForm.Items.Item("WODOC").Enabled = True
        oForm.Items.Item("OPCode").Enabled = True
        oForm.Items.Item("OPName").Enabled = True
        oForm.Items.Item("QtyCY").Enabled = True
        oForm.Items.Item("BatchCY").Enabled = True
        oForm.Items.Item("Remark").Enabled = True
        oForm.Items.Item("JrnlMemo").Enabled = True
        oForm.Items.Item("BatchCY").Enabled = True
        oForm.Items.Item("Wprint").Enabled = True
        oForm.Items.Item("Mat").Enabled = True


        oForm.Visible = True
        oForm.Freeze(False)
    End Sub

End Class
End Namespace
