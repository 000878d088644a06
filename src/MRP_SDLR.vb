Imports System.Data.SqlClient
Imports System.Xml
Imports PublicClass.PublicFun
Imports SAPbobsCOM
Imports System.Reflection

Namespace MMS
Public Class MRP_SDLR : Inherits BaseForm

#Region "<<<<<<<<<<<<<<<< Variable >>>>>>>>>>>>>>>>"

    Private matKey As String = ""
    Private matKeybfQty As Double = 0

#End Region

#Region "<<<<<<<<<<<<<<<< Event >>>>>>>>>>>>>>>>"

    ''' <summary>
    ''' Dispatches UI events for this form by type. A double-click opens the batch picker. Clicks
    ''' switch folder panes and run the action buttons. Item-press resets the form after an add.
    ''' Choose-from-list fills codes and names. Validate keeps line quantities within their limits.
    ''' Any exception inside the Try ends up as text in the status bar, so a failing query or a
    ''' missing item is reported there and does not reach the caller.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)

        Dim oForm As SAPbouiCOM.Form
        Dim oMat As SAPbouiCOM.Matrix
        Dim oDBDSDet As SAPbouiCOM.DBDataSource
        Dim strSqlTmp As String = "", strSql As String = "", strSqlJH As String = ""
        Dim oRecordSet As SAPbobsCOM.Recordset

        ' oForm starts as the form that raised the event. The picker and copy-from branches later
        ' point it at the child form they create, and every later line in those branches works on
        ' the child.
        oForm = GlobalObject.SboApplication.Forms.Item(FormUID)
        ' Form_ModuleHas maps a parent form to its open child (the batch picker or copy-from
        ' form). While a child is open, events are not bubbled and the child is brought to the
        ' front.
        If Form_ModuleHas.ContainsKey(pVal.FormUID) Then
            BubbleEvent = False
            ' Processing does not stop here; the Select Case below still runs for the same event.
            SboApplication.Forms.Item(Form_ModuleHas.Item(pVal.FormUID).ToString()).Select()
        End If

        Try
            ' Each case checks BeforeAction itself. Most of the work is done after the action,
            ' when the platform has already applied the user's click or change.
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK
                    ' The batch picker opens only in OK mode, because allocations are stored under
                    ' the saved DocEntry and LineId.
                    If pVal.ItemUID = "Mat" And pVal.ColUID = "Qty" And Not pVal.BeforeAction Then
                        If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                            SboApplication.SetStatusBarMessage("请在确定模式下执行此操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            BubbleEvent = False
                            Exit Sub
                        End If
                        Dim sCard As String = ""
                        Dim oDBDH As SAPbouiCOM.DBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_MMSSDLR")
                        oMat = oForm.Items.Item("Mat").Specific
                        ' Row values are read as the displayed text of the double-clicked row's
                        ' cells, not from the data source. pVal.Row is the 1-based matrix row.
                        Dim sItemCode As String = oMat.Columns.Item("ItemCode").Cells.Item(pVal.Row).Specific.string
                        Dim sQty As String = oMat.Columns.Item("Qty").Cells.Item(pVal.Row).Specific.string
                        Dim sWhsCode As String = oMat.Columns.Item("WhsCode").Cells.Item(pVal.Row).Specific.string
                        Dim sCardCode As String = oForm.Items.Item("CardCode").Specific.string
                        ' DocEntry comes from the header item. In OK mode this holds the saved key
                        ' that the allocation queries filter on.
                        Dim sDocEntry As String = oForm.Items.Item("DocEntry").Specific.string
                        Dim sLineId As String = oMat.Columns.Item("LineId").Cells.Item(pVal.Row).Specific.string


                        ' The clicked row number is stored in IsSelectRow before oForm is switched
                        ' to the child form.
                        IsSelectRow = pVal.Row

                        ' From here on oForm refers to the child picker form, not this form.
                        oForm = FormCreate(SboApplication, System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("MMS.批次_选择.xml"), FormCount, MMS_INIT.sTitleKeyName)
                        ' Parent and child are registered in both directions; the check at the top
                        ' of this handler relies on Form_ModuleHas.
                        Form_ModuleHas.Add(pVal.FormUID, oForm.UniqueID)
                        Module_FormModuleHas.Add(oForm.UniqueID, pVal.FormUID)

                        Dim oGrid As SAPbouiCOM.Grid
                        oGrid = oForm.Items.Item("Grid").Specific
                        ' The picker gets the line's keys and warehouse so it can write
                        ' allocations against the same DocEntry, LineId and WhsCode.
                        oForm.Items.Item("ItemCode").Specific.string = sItemCode
                        oForm.Items.Item("Quantity").Specific.string = sQty
                        oForm.Items.Item("DocEntry").Specific.string = sDocEntry
                        oForm.Items.Item("LineId").Specific.string = sLineId
                        oForm.Items.Item("CardCode").Specific.string = sCardCode
                        oForm.Items.Item("WhsCode").Specific.string = sWhsCode

                        oForm.Freeze(True)
                        ' The query returns one row per batch of the item that has stock above
                        ' zero in the row's warehouse, oldest manufacturing date first. t4 sums
                        ' the active ('Y') allocations of every document in that warehouse, and
                        ' that sum includes this line. t5 is this line's own active allocation.
                        ' Example: 100 in stock, 40 allocated in total of which 10 is this line,
                        ' gives 可分配数量 60, with 分配数量 prefilled as 10.
                        strSql = "select t1.MnfDate 制造日期,t1.SysNumber 内部批次,t1.DistNumber 批次号
                                , t1.ItemCode 物料代码,t3.U_ItemGG 物料规格 --,t1.U_TCardCode 锁定客户代码
                                --,t1.U_TCardName 锁定客户,t6.WhsName 仓库名称,t1.U_SlpName 业务员
                                ,t2.Quantity 数量
                                , t4.Quantity  [已分配数量(所有)] , Isnull(t5.Quantity,0) [已分配数量(本单)], Isnull(t2.Quantity,0) - Isnull(t4.Quantity,0) 可分配数量
                                , Isnull(t5.Quantity,0) 分配数量
                                from OBTN t1 left join OBTQ t2 on t1.SysNumber = t2.SysNumber and t1.ItemCode = t2.ItemCode
                                left join OITM t3 on t1.ItemCode = t3.ItemCode  
		                        left join  (
                                            select ItemCode,SysNumber , Sum(Quantity)  Quantity
											from SJ_BatchSelect t1 
                                            where Isnull(DocStatus,'N') = 'Y' and t1.WhsCode = '" & SqlText(sWhsCode) & "'
											group by ItemCode,SysNumber  
                                            ) t4 on t1.ItemCode = t4.ItemCode and t1.SysNumber = t4.SysNumber  
								left join (
                                           select ItemCode, SysNumber,Quantity from SJ_BatchSelect 
                                           where DocEntry = '" & SqlText(sDocEntry) & "' and LineId = '" & SqlText(sLineId) & "' 
                                           and Isnull(DocStatus,'N') = 'Y' and DocType = 'SJ_SDLR'
                                           ) t5 on t1.ItemCode = t5.ItemCode and t1.SysNumber = t5.SysNumber            
                                left join OWHS t6 on t2.WhsCode = t6.WhsCode                                    
                                where t1.ItemCode = '" & SqlText(sItemCode) & "' and t2.Quantity > 0  and t2.WhsCode = '" & SqlText(sWhsCode) & "'
                                  --and (t1.U_TCardCode = '" & SqlText(sCardCode) & "' or Isnull(t1.U_TCardCode,'') = '')
                                order by t1.MnfDate"
                        ' The query runs twice: once here to test for rows, and again through
                        ' ExecuteQuery to fill the grid.
                        Dim oData() As DataRow = Get_DataRow(strSql, GlobalObject.Connection, "")
                        ' Get_DataRow returns the result rows as an array. An empty array means
                        ' the item has no batch with stock above zero in that warehouse, and the
                        ' else branch is taken.
                        If oData.Length > 0 Then
                            oForm.Freeze(True)
                            oGrid = oForm.Items.Item("Grid").Specific
                            oForm.DataSources.DataTables.Item("DataTable")
                            ' Item(0) must be the data table named "DataTable", which the grid is
                            ' bound to on the next line.
                            oForm.DataSources.DataTables.Item(0).ExecuteQuery(strSql)
                            oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            ' LinkedObjectType "4" is the item master object type, so the item
                            ' code cell shows a link arrow that opens the item.
                            oGrid.Columns.Item("物料代码").LinkedObjectType = "4"
                            ' Columns are looked up by their SQL aliases, so renaming an alias in
                            ' the query breaks these lines.
                            For i As Integer = 0 To oGrid.Columns.Count - 1
                                ' Every column header is made sortable so the user can reorder the
                                ' batches. The rows still load oldest manufacturing date first.
                                oGrid.Columns.Item(i).TitleObject.Sortable = True
                            Next i
                            ' The stock and total columns are read-only. They show OBTQ and
                            ' SJ_BatchSelect as they stood when this query ran.
                            oGrid.Columns.Item("可分配数量").Editable = False
                            oGrid.Columns.Item("物料规格").Editable = False
                            oGrid.Columns.Item("制造日期").Editable = False
                            ' Width 0 hides the internal batch number while keeping it in the data
                            ' table.
                            oGrid.Columns.Item("内部批次").Width = 0
                            oGrid.Columns.Item("物料代码").Editable = False
                            oGrid.Columns.Item("数量").Editable = False
                            oGrid.Columns.Item("批次号").Editable = False
                            ' 内部批次 is also locked, so its hidden value stays the one the query
                            ' returned for that batch row.
                            oGrid.Columns.Item("内部批次").Editable = False
                            oGrid.Columns.Item("已分配数量(所有)").Editable = False
                            oGrid.Columns.Item("已分配数量(本单)").Editable = False


                            ' 分配数量 is the only column left editable; the auto sum shows the total
                            ' to compare with the Quantity field.
                            oGrid.Columns.Item("分配数量").ColumnSetting.SumType = SAPbouiCOM.BoColumnSumType.bst_Auto

                            oForm.Freeze(False)
                        Else
                            ' With no batches the picker form stays open and shows an empty grid.
                            ' The parent keeps the child registered in Form_ModuleHas until the
                            ' child is closed.
                            SboApplication.SetStatusBarMessage("无批次数量", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            oGrid = oForm.Items.Item("Grid").Specific
                            oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            ' With no batches, the grid is cleared so no earlier rows remain.
                            oGrid.DataTable.Clear()
                        End If
                        oForm.Freeze(False)
                    End If
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    ' Button clicks are handled after the action, so the form mode tested below is
                    ' the one the user sees.
                    If Not pVal.BeforeAction Then
                        If pVal.ItemUID = "F1" Then
                            ' F1 to F4 are folder tabs, and PaneLevel shows the items assigned to
                            ' that pane. F1 and F2 only switch panes. F3 and F4 also reload their
                            ' grids.
                            oForm.PaneLevel = 1
                        ElseIf pVal.ItemUID = "F2" Then
                            oForm.PaneLevel = 2
                        ElseIf pVal.ItemUID = "F3" Then
                            oForm.Freeze(True)
                            ' Pane 3 shows, for each line, the difference between the requested
                            ' and the allocated quantity. These are the same figures DataPostJH
                            ' checks before it posts a delivery.
                            oForm.PaneLevel = 3
                            ' One row per request line: delivery quantity, allocated total, and
                            ' their difference. All allocations count, including ones already
                            ' released after delivery.
                            strSql = "
                                select t1.LineId 行号,t1.U_ItemCode 物料代码,t3.ItemName 物料名称,t3.U_ItemGG 规格型号,t1.U_Qty 交货数量,
                                    Isnull(t2.Quantity,0) 已分配数量,t1.U_Qty - Isnull(t2.Quantity,0) 差异
                                from
	                                (select t1.DocEntry ,t2.LineId  ,t2.U_ItemCode ,Sum(t2.U_Qty)  U_Qty
	                                from  [@SJ_MMSSDLR] t1 left join [@SJ_MMSSDLR1] t2 on t1.DocEntry = t2.DocEntry 
	                                where t1.DocEntry =  '" & SqlText(oForm.Items.Item("DocNum").Specific.string) & "' 
	                                group by t1.DocEntry ,t2.LineId  ,t2.U_ItemCode ) t1 
                                left join 
	                                (select t1.DocEntry,t1.LineId,t1.ItemCode,Sum(t1.Quantity)  Quantity
	                                from SJ_BatchSelect t1
	                                where DocType='SJ_SDLR' and DocEntry = '" & SqlText(oForm.Items.Item("DocNum").Specific.string) & "'  
	                                group by t1.DocEntry,t1.LineId,t1.ItemCode) t2
                                on t1.DocEntry = t2.DocEntry and t1.LineId = t2.LineId and t1.U_ItemCode = t2.ItemCode
								left join OITM t3 on t1.U_ItemCode=t3.ItemCode "
                            Dim oData() As DataRow = Get_DataRow(strSql, GlobalObject.Connection, "")
                            If oData.Length > 0 Then
                                oForm.Freeze(True)
                                Dim oGrid As SAPbouiCOM.Grid
                                oGrid = oForm.Items.Item("Grid").Specific
                                oForm.DataSources.DataTables.Item("DataTable")
                                oForm.DataSources.DataTables.Item(0).ExecuteQuery(strSql)
                                oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                                ' The item code column links to the item master, as in the picker.
                                oGrid.Columns.Item("物料代码").LinkedObjectType = "4"
                                For i As Integer = 0 To oGrid.Columns.Count - 1
                                    oGrid.Columns.Item(i).TitleObject.Sortable = True
                                Next i
                                oForm.Freeze(False)
                            Else
                                ' An empty result clears the grid, so figures from an earlier
                                ' document do not stay on screen.
                                SboApplication.SetStatusBarMessage("无查询数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                Dim oGrid As SAPbouiCOM.Grid
                                oGrid = oForm.Items.Item("Grid").Specific
                                oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                                oGrid.DataTable.Clear()
                            End If
                            oForm.Freeze(False)
                        ElseIf pVal.ItemUID = "F4" Then
                            oForm.Freeze(True)
                            oForm.PaneLevel = 4
                            ' Lists every allocated batch of this document, whatever its
                            ' DocStatus, in Grid1.
                            strSql = "
                                 select t1.ItemCode 物料编号,t4.ItemName 物料名称,t4.U_ItemGG 规格型号,t1.DistNumber 批次 ,t1.Quantity 数量 ,
                                        t2.U_WhsCode 仓库代码,t3.WhsName 仓库名称
                                    from SJ_BatchSelect t1 left join [@SJ_MMSSDLR1] t2 on t1.DocEntry =t2.DocEntry and t1.LineId = t2.LineId 
                                    left join OWHS t3 on t3.WhsCode =t2.U_WhsCode 
								    left join OITM t4 on t1.ItemCode=t4.ItemCode 
	                                where t1.DocType='SJ_SDLR' and t1.DocEntry =  '" & SqlText(oForm.Items.Item("DocNum").Specific.string) & "' "
                            Dim oData() As DataRow = Get_DataRow(strSql, GlobalObject.Connection, "")
                            If oData.Length > 0 Then
                                oForm.Freeze(True)
                                Dim oGrid As SAPbouiCOM.Grid
                                ' Pane 4 has its own grid, Grid1, but it binds to the same
                                ' DataTable as Grid. The pane loaded last decides what that table
                                ' holds.
                                oGrid = oForm.Items.Item("Grid1").Specific
                                oForm.DataSources.DataTables.Item("DataTable")
                                oForm.DataSources.DataTables.Item(0).ExecuteQuery(strSql)
                                oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                                oGrid.Columns.Item("物料编号").LinkedObjectType = "4"
                                ' LinkedObjectType "64" is the warehouse object, so the warehouse
                                ' code links to its master record.
                                oGrid.Columns.Item("仓库代码").LinkedObjectType = "64"
                                For i As Integer = 0 To oGrid.Columns.Count - 1
                                    oGrid.Columns.Item(i).TitleObject.Sortable = True
                                Next i
                                oForm.Freeze(False)
                            Else
                                SboApplication.SetStatusBarMessage("无查询数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                Dim oGrid As SAPbouiCOM.Grid
                                oGrid = oForm.Items.Item("Grid").Specific
                                oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                                oGrid.DataTable.Clear()
                            End If
                            oForm.Freeze(False)

                        ElseIf pVal.ItemUID = "CopyFrom" Then

                            ' Copy-from needs Add mode and a customer; the child form loads open
                            ' sales orders when its DataLoad button is clicked.
                            If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                                ' Copy-from is refused outside Add mode. No child form is created,
                                ' and BubbleEvent is left as it was.
                                SboApplication.SetStatusBarMessage("请在添加模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                Exit Sub
                            Else
                                Dim strCardCode As String = oForm.Items.Item("CardCode").Specific.String
                                ' Trim makes a card code of only blanks count as missing. Focus
                                ' moves to CardCode so the user can enter one.
                                If Trim(strCardCode) = "" Then
                                    SboApplication.SetStatusBarMessage("缺少业务伙伴编号!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                    oForm.Items.Item("CardCode").Specific.Active = True
                                    BubbleEvent = False
                                    Exit Sub
                                End If
                            End If
                            ' The copy-from child is opened from the embedded 交货通知_L1 resource;
                            ' after this line oForm is the child.
                            oForm = FormCreate(SboApplication, System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("MMS.交货通知_L1.xml"), FormCount, MMS_INIT.sTitleKeyName)
                            Form_ModuleHas.Add(pVal.FormUID, oForm.UniqueID)
                            ' Both maps are filled as for the batch picker, which keeps the parent
                            ' blocked while this child is open.
                            Module_FormModuleHas.Add(oForm.UniqueID, pVal.FormUID)
                            SboApplication.SetStatusBarMessage("正在加载数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            ' Pressing DataLoad from code makes the child load its list as if the
                            ' user had clicked it. The status messages before and after frame that
                            ' load.
                            oForm.Items.Item("DataLoad").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            SboApplication.SetStatusBarMessage("未清的销售订单清单，加载完成!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        ElseIf pVal.ItemUID = "DataPostJH" Then

                            ' sBK_Sql holds the delivery-line query built further down.
                            Dim sBK_Sql As String = ""

                            '判断客户是否已经开启内部交易公司
                            If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                                SboApplication.SetStatusBarMessage("请在确定模式下执行此操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                BubbleEvent = False
                                Exit Sub
                            End If

                            ' Header values are read from the form's header data source at offset
                            ' 0, which holds the record as last loaded.
                            Dim oDBH As SAPbouiCOM.DBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_MMSSDLR")

                            ' Only approved requests can post. 'R', 'C' or any other status stops
                            ' here with a message.
                            If Trim(oDBH.GetValue("U_WddStatus", 0)) <> "Y" Then
                                SboApplication.SetStatusBarMessage("单据必须批准，才能执行此操作！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If

                            ' OCRD.U_IsNB selects the output: 'N' or null creates a delivery note,
                            ' and 'Y' creates a stock transfer. Any other value, or a card code
                            ' that is not found, does nothing.
                            strSqlJH = "select isnull(t0.U_IsNB,'N')是否内部交易公司,isnull(t0.U_NBWhsCode,'')内部交易公司所属仓库  from OCRD t0 where t0.CardCode='" & SqlText(oForm.Items.Item("CardCode").Specific.string) & "'"
                            Dim oDataJH() As DataRow = Get_DataRow(strSqlJH, GlobalObject.Connection, "")
                            ' No row means the card code is not in OCRD. Nothing is posted and no
                            ' message is shown.
                            If oDataJH.Length > 0 Then

                                ' The comparison uses U_IsNB with 'N' as its default, so a
                                ' customer with the field unset gets a delivery note.
                                If oDataJH(0).Item("是否内部交易公司") = "N" Then
                                    '生成交货单
                                    Dim oDLN As SAPbobsCOM.Documents

                                    '判断分配查 明细 与 单身 数量是否一致
                                    If oForm.Items.Item("DocNum").Specific.String <> "" Then
                                        ' Delivery is blocked while any line's U_Qty differs from
                                        ' its allocated batch total. Example: 50 requested and 45
                                        ' allocated gives 5. This sum reads every SJ_BatchSelect
                                        ' SJ_SDLR row of the DocEntry, whatever its DocStatus.
                                        strSqlJH = "
                                                select t1.LineId 行号,t1.U_ItemCode 物料代码,t1.U_Qty 交货数量,Isnull(t2.Quantity,0) 已分配数量,t1.U_Qty - Isnull(t2.Quantity,0) 分配差异数量
                                                from
	                                                (select t1.DocEntry ,t2.LineId  ,t2.U_ItemCode ,Sum(t2.U_Qty)  U_Qty
	                                                from  [@SJ_MMSSDLR] t1 left join [@SJ_MMSSDLR1] t2 on t1.DocEntry = t2.DocEntry 
	                                                where t1.DocEntry =  '" & SqlText(oForm.Items.Item("DocNum").Specific.string) & "' 
	                                                group by t1.DocEntry ,t2.LineId  ,t2.U_ItemCode ) t1 
                                                left join 
	                                                (select t1.DocEntry,t1.LineId,t1.ItemCode,Sum(t1.Quantity)  Quantity
	                                                from SJ_BatchSelect t1
	                                                where DocType='SJ_SDLR' and DocEntry = '" & SqlText(oForm.Items.Item("DocNum").Specific.string) & "'  
	                                                group by t1.DocEntry,t1.LineId,t1.ItemCode) t2
                                                on t1.DocEntry = t2.DocEntry and t1.LineId = t2.LineId and t1.U_ItemCode = t2.ItemCode
                                                where t1.U_Qty - Isnull(t2.Quantity,0) <> 0"
                                        ' Each returned row is a line whose requested and
                                        ' allocated totals differ.
                                        Dim oData_CY() As DataRow = Get_DataRow(strSqlJH, GlobalObject.Connection, "")
                                        If oData_CY.Length > 0 Then
                                            ' The check stops before the DI company is connected,
                                            ' so a mismatch leaves the database unchanged.
                                            SboApplication.MessageBox("分配存在差异，请查看【批次汇总】,并重新分配", 1, "Ok", "", "")
                                            BubbleEvent = False
                                            oForm.Freeze(False)
                                            Exit Sub
                                        End If

                                        '如果部分释放，而且分配数量大于单身数量时，不允许
                                        strSqlJH = "select LineId,t1.U_ItemCode , t1.U_AllQty,t1.U_Qty from [@SJ_MMSSDLR] t0 left join [@SJ_MMSSDLR1] t1 on t0.DocEntry=t1.DocEntry where t1.DocEntry= '" & SqlText(oForm.Items.Item("DocNum").Specific.string) & "' and t1.U_AllQty<>t1.U_Qty"
                                        ' This second check requires each line's U_AllQty to equal
                                        ' its U_Qty. Example: a line with U_Qty 50 and U_AllQty 48
                                        ' stops the post.
                                        Dim oData_0() As DataRow = Get_DataRow(strSqlJH, GlobalObject.Connection, "")
                                        If oData_0.Length > 0 Then
                                            ' Only the first mismatched line is shown, because
                                            ' Exit Sub runs on the loop's first pass.
                                            For i As Integer = 0 To oData_0.Length - 1
                                                SboApplication.MessageBox("当前行：【" & oData_0(i)("LineId") & "】，物料编号：【" & oData_0(i)("U_ItemCode") & "】批次分配查存在差异！", 1, "Ok", "", "")
                                                BubbleEvent = False
                                                oForm.Freeze(False)
                                                Exit Sub
                                            Next i
                                        End If

                                    End If

                                    ' The DI company is connected before the document is created;
                                    ' it is disconnected after a successful add.
                                    Call SetCompany(True, GlobalObject.SboApplication, GlobalObject.SboCompany) '设置连接
                                    ' oDeliveryNotes returns an empty delivery document. Its Lines
                                    ' collection starts positioned on one line, which is filled
                                    ' before each Lines.Add.
                                    oDLN = GlobalObject.SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oDeliveryNotes)
                                    sBK_Sql = "select t1.LineID as 交货通知单行号,"
                                    sBK_Sql += "t0.DocEntry as 系统通知单号,"
                                    sBK_Sql += "t0.U_CardCode as 客户编号,"
                                    sBK_Sql += "t0.U_DueDate as 交货日期,"
                                    sBK_Sql += "isnull(t0.U_NumAtCard,'') as 交货通知单号,"
                                    sBK_Sql += "isnull(t1.U_BaseEntry,'') As 销售订单号,"
                                    sBK_Sql += "t1.U_BaseLine As 销售订单行号,"
                                    sBK_Sql += "isnull(t1.U_WhsName,'') As 仓库名称,"
                                    sBK_Sql += "isnull(t1.U_WhsCode,'') As 仓库编号,"
                                    sBK_Sql += "t1.U_BaseType As 来源类型,"
                                    sBK_Sql += "Isnull(t1.U_PriceBefDi,0) As 订单单价,"
                                    sBK_Sql += "Isnull(t1.U_Price,0)  As 混合单价,"
                                    sBK_Sql += "t1.U_ItemCode As 物料编号,"
                                    sBK_Sql += "Isnull(t1.U_ODLNQty,0) As 已交订单数量,"
                                    sBK_Sql += "Isnull(t1.U_ODLNYPQty,0) As 已交备品数量,"
                                    sBK_Sql += "Isnull(t1.U_LineTotal,0) As 行总计,"
                                    sBK_Sql += "Isnull(t1.U_QTY,0) As 出库数量"
                                    ' One row per request line; the header fields are taken from
                                    ' row 0.
                                    sBK_Sql += " FROM [@SJ_MMSSDLR] t0 left join [@SJ_MMSSDLR1] t1  On t0.DocEntry=t1.DocEntry where  t0.DocEntry= '" & SqlText(Trim(oForm.Items.Item("DocEntry").Specific.String)) & "'"
                                    ' The request is read again from the database, not from the
                                    ' form, so the posted values are the saved ones. If no row
                                    ' comes back, oData(0) throws and the outer Catch reports the
                                    ' error.
                                    Dim oData() As DataRow = Get_DataRow(sBK_Sql, GlobalObject.Connection, "")

                                    oDLN.CardCode = oData(0)("客户编号")
                                    ' The delivery's posting date is the request's due date,
                                    ' U_DueDate.
                                    oDLN.DocDate = oData(0)("交货日期")
                                    oDLN.NumAtCard = oData(0)("交货通知单号")

                                    ' One delivery line is built per request line, in the order
                                    ' the query returns them.
                                    For j As Integer = 0 To oData.Length - 1
                                        '绑定单身
                                        oDLN.Lines.BaseEntry = oData(j)("销售订单号") '根据销售订单添加

                                        oDLN.Lines.BaseLine = oData(j)("销售订单行号")
                                        ' BaseType 17 is the sales order object. Together with
                                        ' BaseEntry and BaseLine, this copies the line from that
                                        ' order line and counts it against the order's open
                                        ' quantity.
                                        oDLN.Lines.BaseType = "17"

                                        ' The delivered quantity is the line total U_QTY, that is,
                                        ' order plus spare quantity.
                                        oDLN.Lines.Quantity = oData(j)("出库数量")
                                        ' Stock leaves from the warehouse on the request line, the
                                        ' same WhsCode the picker used to filter batches.
                                        oDLN.Lines.WarehouseCode = oData(j)("仓库编号")

                                        ' U_Price takes the order unit price (订单单价), not 混合单价.
                                        oDLN.Lines.UserFields.Fields.Item("U_Price").Value = CDbl(oData(j)("订单单价"))
                                        ' The order and spare quantities are carried separately in
                                        ' user fields, so the delivery keeps the split that U_QTY
                                        ' adds together.
                                        oDLN.Lines.UserFields.Fields.Item("U_ODLNQty").Value = CDbl(oData(j)("已交订单数量"))
                                        oDLN.Lines.UserFields.Fields.Item("U_ODLNYPQty").Value = CDbl(oData(j)("已交备品数量"))
                                        ' U_ROWDoc and U_ROWLine keep the sales order key.
                                        ' U_BaseEntry, U_BaseNum and U_DNDoc all take this
                                        ' request's DocEntry, and U_BaseLine and U_DNLine take its
                                        ' LineId.
                                        oDLN.Lines.UserFields.Fields.Item("U_ROWDoc").Value = oData(j)("销售订单号")
                                        oDLN.Lines.UserFields.Fields.Item("U_ROWLine").Value = oData(j)("销售订单行号")
                                        oDLN.Lines.UserFields.Fields.Item("U_BaseEntry").Value = oData(j)("系统通知单号").ToString
                                        oDLN.Lines.UserFields.Fields.Item("U_BaseLine").Value = oData(j)("交货通知单行号").ToString
                                        oDLN.Lines.UserFields.Fields.Item("U_BaseNum").Value = oData(j)("系统通知单号").ToString
                                        ' U_BaseType 'SJ_SDLR' is the same DocType under which
                                        ' this form's allocations are stored in SJ_BatchSelect.
                                        oDLN.Lines.UserFields.Fields.Item("U_BaseType").Value = "SJ_SDLR"

                                        oDLN.Lines.UserFields.Fields.Item("U_DNDoc").Value = oData(j)("系统通知单号").ToString
                                        oDLN.Lines.UserFields.Fields.Item("U_DNLine").Value = oData(j)("交货通知单行号").ToString

                                        ' The delivery line's batches are this line's
                                        ' SJ_BatchSelect rows, whatever their DocStatus. CDbl
                                        ' turns the keys into numbers so they can go into the SQL
                                        ' unquoted. The check above makes the batch quantities add
                                        ' up to the line quantity.
                                        strSqlJH = "select DistNumber as 批次编号,Quantity as 批次数量 from  SJ_BatchSelect 
                                                where DocType='SJ_SDLR' and DocEntry=" & CDbl(oData(j)("系统通知单号")) & " and LineId=" & CDbl(oData(j)("交货通知单行号")) & " and ItemCode='" & SqlText(oData(j)("物料编号")) & "'  "
                                        Dim oDataJH_pc() As DataRow = Get_DataRow(strSqlJH, GlobalObject.Connection, "")
                                        ' A line with no allocation rows gets no batch data, and
                                        ' the DI add decides whether that is accepted.
                                        If oDataJH_pc.Length > 0 Then
                                            For j_pc As Integer = 0 To oDataJH_pc.Length - 1
                                                ' Each batch entry gets the current client time as
                                                ' its admission date.
                                                oDLN.Lines.BatchNumbers.AddmisionDate = Now()
                                                ' BatchNumber takes the DistNumber text, the batch
                                                ' number users see, not the internal SysNumber.
                                                oDLN.Lines.BatchNumbers.BatchNumber = oDataJH_pc(j_pc)("批次编号")
                                                oDLN.Lines.BatchNumbers.Quantity = oDataJH_pc(j_pc)("批次数量")
                                                ' BatchNumbers.Add opens the next batch slot on the
                                                ' same delivery line. The values set above went into
                                                ' the current slot.
                                                oDLN.Lines.BatchNumbers.Add()
                                            Next j_pc
                                        End If

                                        '添加每行
                                        oDLN.Lines.Add()

                                    Next j

                                    Dim iRetcode As Integer
                                    Dim iErrCode As Integer
                                    Dim sErrMsg As String
                                    ' If the add fails, only the error is shown. The request
                                    ' header and its 'Y' allocations stay as they were, so the
                                    ' action can be retried.
                                    iRetcode = oDLN.Add()
                                    ' A non-zero return code means the DI add failed. GetLastError
                                    ' fills in the code and message that are shown.
                                    If iRetcode <> 0 Then
                                        sErrMsg = ""
                                        GlobalObject.SboCompany.GetLastError(iErrCode, sErrMsg)
                                        SboApplication.MessageBox("创建失败!  " & sErrMsg, 1, "Ok", "", "")
                                        Exit Sub
                                    Else
                                        Dim strResult As String = ""
                                        ' GetNewObjectCode returns the key of the delivery just
                                        ' added. It is stored below as U_DNnum.
                                        GlobalObject.SboCompany.GetNewObjectCode(strResult)
                                        ' The request header is written back only after a
                                        ' successful add. A non-empty U_DNnum later hides
                                        ' DataPostJH and Cancel, and makes the cancel menu ask for
                                        ' confirmation.
                                        If GlobalObject.SboCompany.Connected = True Then
                                            ' The updates after Disconnect run through
                                            ' GlobalObject.Connection, the separate SQL
                                            ' connection, not through the DI company.
                                            GlobalObject.SboCompany.Disconnect()
                                            strSql = "update[@SJ_MMSSDLR] set U_DocType='Y',U_DNnum='" & SqlText(strResult) & "' where DocEntry= '" & SqlText(Trim(oForm.Items.Item("DocEntry").Specific.String)) & "'"
                                            ' Get_DataRow is used here only to run the UPDATE; the
                                            ' rows it returns are not read.
                                            Dim oData_Result() As DataRow = Get_DataRow(strSql, GlobalObject.Connection, "")

                                            '置为未分配
                                            strSqlJH = "  update SJ_BatchSelect set DocStatus = 'N' where DocType = 'SJ_SDLR' and  DocEntry= '" & SqlText(Trim(oForm.Items.Item("DocEntry").Specific.String)) & "'"
                                            ' After delivery the allocations stay as 'N' rows.
                                            ' They drop out of the picker's active sums but still
                                            ' appear in panes 3 and 4 and in the batch lists built
                                            ' from this document.
                                            Call Get_DataRow(strSqlJH, GlobalObject.Connection, "")
                                            SboApplication.MessageBox("一键交货创建成功！", 1, "Ok", "", "")


                                            ' Menu 1304 refreshes the record. FormDataEvent then
                                            ' runs again and hides DataPostJH, since U_DNnum is
                                            ' now set.
                                            SboApplication.ActivateMenuItem("1304")
                                            BubbleEvent = False
                                            Exit Sub
                                        End If
                                    End If

                                    ' This is reached only when the add succeeded but the company
                                    ' was not connected. The header is not updated, the
                                    ' allocations are not released, and the company reference is
                                    ' dropped.
                                    GlobalObject.SboCompany = Nothing
                                    System.GC.Collect()
                                ElseIf oDataJH(0).Item("是否内部交易公司") = "Y" Then

                                    '生成转储单
                                    Dim sDocNum As String = oForm.Items.Item("DocNum").Specific.string
                                    ' The transfer branch connects the DI company the same way
                                    ' before it builds the document.
                                    Call SetCompany(True, GlobalObject.SboApplication, GlobalObject.SboCompany) '设置连接
                                    '初始化  转储单=>仓库调拨单
                                    Dim oST As SAPbobsCOM.StockTransfer

                                    oST = GlobalObject.SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oStockTransfer)
                                    ' The transfer is dated at the moment of posting, not at the
                                    ' request's due date.
                                    oST.DocDate = Now()

                                    ' The matching checks of the delivery branch are not applied
                                    ' here; each line sends U_AllQty as its quantity, moved from
                                    ' U_WhsCode to U_TWhsCode.
                                    strSqlJH = " select U_ItemCode, LineId, U_AllQty,U_WhsCode,U_TWhsCode,
                                             Isnull(U_ODLNQty,0)  U_ODLNQty,Isnull(U_ODLNYPQty,0)  U_ODLNYPQty,
                                             isnull(U_BaseEntry,'') U_BaseEntry,U_BaseLine 
                                              from [@SJ_MMSSDLR1]  where DocEntry = '" & SqlText(sDocNum) & "' order by LineId "
                                    ' Lines come straight from @SJ_MMSSDLR1 in LineId order; this
                                    ' branch does not read the header again.
                                    Dim oData() As DataRow = Get_DataRow(strSqlJH, GlobalObject.Connection, "")

                                    ' With no lines, nothing is built or posted and no message is
                                    ' shown.
                                    If oData.Length > 0 Then
                                        For j As Integer = 0 To oData.Length - 1

                                            oST.Lines.ItemCode = oData(j)("U_ItemCode")           '根据销售订单添加
                                            oST.Lines.FromWarehouseCode = oData(j)("U_WhsCode")
                                            ' The source warehouse is the line's U_WhsCode. The
                                            ' target is the TWhsCode chosen for each row in the
                                            ' matrix.
                                            oST.Lines.WarehouseCode = oData(j)("U_TWhsCode")

                                            oST.Lines.Quantity = oData(j)("U_AllQty")

                                            ' The base fields point back to this request: the
                                            ' DocNum text goes into both the entry and number
                                            ' fields, and LineId into the line field.
                                            oST.Lines.UserFields.Fields.Item("U_BaseEntry").Value = sDocNum
                                            oST.Lines.UserFields.Fields.Item("U_BaseNum").Value = sDocNum
                                            oST.Lines.UserFields.Fields.Item("U_BaseLine").Value = CStr(oData(j)("LineId"))
                                            oST.Lines.UserFields.Fields.Item("U_BaseType").Value = "SJ_SDLR"
                                            ' The order and spare quantities are copied just as on
                                            ' delivery lines, even though this line's quantity is
                                            ' U_AllQty.
                                            oST.Lines.UserFields.Fields.Item("U_ODLNQty").Value = CDbl(oData(j)("U_ODLNQty"))
                                            oST.Lines.UserFields.Fields.Item("U_ODLNYPQty").Value = CDbl(oData(j)("U_ODLNYPQty"))
                                            ' U_ROWDoc and U_ROWLine carry the sales order key, as
                                            ' on the delivery lines.
                                            oST.Lines.UserFields.Fields.Item("U_ROWDoc").Value = oData(j)("U_BaseEntry")
                                            oST.Lines.UserFields.Fields.Item("U_ROWLine").Value = oData(j)("U_BaseLine")

                                            '批次物料
                                            strSqlJH = " select DistNumber,Quantity   from SJ_BatchSelect 
                                                    where DocEntry = '" & SqlText(sDocNum) & "'  and LineId = '" & SqlText(oData(j)("LineId")) & "' and DocType='SJ_SDLR' "
                                            ' Batches are matched on DocEntry, LineId and DocType
                                            ' only. Unlike the delivery branch there is no item
                                            ' filter, and DocStatus is not checked.
                                            Dim oData_pc() As DataRow = Get_DataRow(strSqlJH, GlobalObject.Connection, "")
                                            If oData_pc.Length > 0 Then
                                                For j_pc As Integer = 0 To oData_pc.Length - 1
                                                    oST.Lines.BatchNumbers.AddmisionDate = Now()
                                                    oST.Lines.BatchNumbers.BatchNumber = oData_pc(j_pc)("DistNumber")
                                                    oST.Lines.BatchNumbers.Quantity = oData_pc(j_pc)("Quantity")
                                                    ' Adds the batch slot, as in the delivery branch.
                                                    oST.Lines.BatchNumbers.Add()
                                                Next j_pc
                                            End If

                                            '添加每行数据
                                            oST.Lines.Add()

                                        Next j


                                        If oST.Add() <> 0 Then
                                            Dim iErrCode As Integer
                                            Dim sErrMsg As String = ""
                                            GlobalObject.SboCompany.GetLastError(iErrCode, sErrMsg)
                                            SboApplication.MessageBox("创建失败!  " & sErrMsg, 1, "Ok", "", "")
                                            Exit Sub
                                        Else
                                            Dim strResult As String = ""
                                            ' The key of the new transfer is written to U_STDoc,
                                            ' which FormDataEvent and the cancel menu also test.
                                            GlobalObject.SboCompany.GetNewObjectCode(strResult)
                                            If GlobalObject.SboCompany.Connected = True Then
                                                GlobalObject.SboCompany.Disconnect()
                                                ' Only U_STDoc is set here; U_DocType is written
                                                ' only by the delivery branch.
                                                strSql = "update [@SJ_MMSSDLR] set U_STDoc='" & SqlText(strResult) & "' where DocEntry= '" & SqlText(Trim(oForm.Items.Item("DocEntry").Specific.String)) & "'"
                                                Call Get_DataRow(strSql, GlobalObject.Connection, "")

                                                '置为未分配
                                                strSqlJH = "  update SJ_BatchSelect set DocStatus = 'N' where DocType = 'SJ_SDLR' and  DocEntry= '" & SqlText(Trim(oForm.Items.Item("DocEntry").Specific.String)) & "'"
                                                ' Allocations are released the same way as after a
                                                ' delivery.
                                                Call Get_DataRow(strSqlJH, GlobalObject.Connection, "")
                                                SboApplication.MessageBox("一键转储创建成功！", 1, "Ok", "", "")


                                                ' The refresh reloads the record, so DataPostJH and
                                                ' Cancel are hidden now that U_STDoc is set.
                                                SboApplication.ActivateMenuItem("1304")
                                                BubbleEvent = False
                                                Exit Sub
                                            End If

                                            ' These lines run only when the transfer was added but
                                            ' the company was not connected. They report success
                                            ' without writing U_STDoc.
                                            GlobalObject.SboCompany = Nothing
                                            System.GC.Collect()
                                            SboApplication.MessageBox("创建成功!", 1, "Ok", "", "")
                                            GlobalObject.SboCompany = Nothing
                                            System.GC.Collect()
                                        End If
                                    End If


                                End If
                            End If
                        ElseIf Not pVal.BeforeAction AndAlso pVal.ItemUID = "Cancel" Then
                            ' Like Approve, Cancel is handled after the click and needs a saved
                            ' record in OK mode.
                            If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                                SboApplication.SetStatusBarMessage("请在确定模式下执行此操作！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If
                            ' Set_MsgBox returns True for the first button. The empty Then branch
                            ' lets the code fall through to the status change.
                            If Set_MsgBox(GlobalObject.SboApplication, GlobalObject.SBOLanguage, "是否反审核当前单据到申请状态?", "Whether To close selected order?", "是", "否", "Yes", "No") Then
                            Else
                                BubbleEvent = False
                                Exit Sub
                            End If
                            ' Clicking WL_XL moves focus off the matrix before the status change
                            ' and the refresh.
                            oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)

                            ' This action returns an approved request to 'R', which makes it
                            ' editable again in FormDataEvent. It keys on DocEntry, while Approve
                            ' keys on DocNum.
                            strSql = " update [@SJ_MMSSDLR] set U_WddStatus = 'R' where DocEntry = '" & SqlText(oForm.Items.Item("DocEntry").Specific.string) & "'" & Chr(10)
                            Get_DataRow(strSql, GlobalObject.Connection, "")
                            ' The refresh makes FormDataEvent see 'R', which unlocks the fields
                            ' and shows Approve again.
                            GlobalObject.SboApplication.ActivateMenuItem("1304")

                            oForm.Freeze(False)
                            SboApplication.MessageBox("反审核确认完毕!", 1, "确认", "", "")
                        ElseIf pVal.ItemUID = "Approve" Then
                            If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                                SboApplication.SetStatusBarMessage("请在确定模式下执行此操作！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If
                            ' Approval needs confirmation. Answering 否 clears BubbleEvent and
                            ' leaves the status unchanged.
                            If Set_MsgBox(GlobalObject.SboApplication, GlobalObject.SBOLanguage, "是否确认当前交货通知单内容，
                                        并批准确认?", "Whether To close selected order?", "是", "否", "Yes", "No") Then
                            Else
                                BubbleEvent = False
                                Exit Sub
                            End If
                            ' Approval sets U_WddStatus to 'Y', which DataPostJH requires.
                            strSql = " update [@SJ_MMSSDLR] set U_WddStatus = 'Y' where DocNum = '" & SqlText(oForm.Items.Item("DocNum").Specific.string) & "'" & Chr(10)
                            Get_DataRow(strSql, GlobalObject.Connection, "")
                            ' After the refresh FormDataEvent sees 'Y'. The fields lock, Approve
                            ' is hidden, and Cancel and DataPostJH are shown while no delivery or
                            ' transfer exists.
                            GlobalObject.SboApplication.ActivateMenuItem("1304")

                            oForm.Freeze(False)
                            SboApplication.MessageBox("批准完毕!", 1, "确认", "", "")
                        End If
                    ElseIf pVal.BeforeAction Then
                        ' Focus moves off the matrix before a save. The Try ignores the case where
                        ' WL_XL cannot take focus.
                        If pVal.ItemUID = "1" Then
                            Try
                                oForm.Items.Item("WL_XL").Specific.Active = True
                            Catch ex As Exception

                            End Try
                        End If
                        ' This Add-mode check runs before the platform saves, so setting
                        ' BubbleEvent to False below stops the record from being written.
                        If pVal.ItemUID = "1" And oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                            ' Rows are cleaned with U_ItemCode as the key column. An Add with no
                            ' rows left is refused.
                            Menu_Del_MatErrRow("Mat", "@SJ_MMSSDLR1", oForm, "U_ItemCode", "", "", "")
                            oMat = oForm.Items.Item("Mat").Specific
                            ' VisualRowCount is read after the cleanup, so only the rows left
                            ' after it are counted.
                            If oMat.VisualRowCount = 0 Then
                                SboApplication.SetStatusBarMessage("不允许添加空数据!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If
                        ElseIf pVal.ItemUID = "1" And oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE Then
                            ' Update mode gets the same row cleanup but not the empty-row check.
                            Menu_Del_MatErrRow("Mat", "@SJ_MMSSDLR1", oForm, "U_ItemCode", "", "", "")
                        End If
                    End If
                    '保存时
                Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                    ' After a successful Add, the form is reset for the next entry.
                    If pVal.ItemUID = "1" AndAlso Not pVal.BeforeAction AndAlso pVal.ActionSuccess AndAlso oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                        ' Set_FormData fills the defaults again (dates, user, sales employee list)
                        ' and hides Approve and Cancel for the next entry.
                        Set_FormData(oForm)
                    End If
                Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST '选择发生改变时
                    Dim strSql_CFL As String = ""
                    Dim oData() As DataRow
                    oMat = oForm.Items.Item("Mat").Specific
                    ' Choose-from-list results are applied only after the action. The
                    ' before-action branches are empty, so nothing is set before the list opens.
                    If (pVal.ItemUID = "CardCode") Then
                        If (pVal.BeforeAction = True) Then
                        Else
                            ' Choose-from-list values are read after the action; errors are
                            ' ignored, so a cancelled choice leaves the fields unchanged.
                            Try
                                oForm.Items.Item("CardCode").Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CardCode", 0)
                            Catch ex As Exception
                            End Try
                            Try
                                ' CardName is looked up from whatever code CardCode holds after
                                ' the previous step.
                                oForm.Items.Item("CardName").Specific.string = Get_CardName(oForm.Items.Item("CardCode").Specific.string, GlobalObject.Connection)
                            Catch ex As Exception
                            End Try
                        End If
                    ElseIf (pVal.ItemUID = "Mat" And (pVal.ColUID = "ItemName" Or pVal.ColUID = "ItemCode")) Then
                        If (pVal.BeforeAction = True) Then
                        Else
                            Try
                                oMat.Columns.Item("ItemName").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "ItemName", 0)
                            Catch ex As Exception
                            End Try
                            Try
                                oMat.Columns.Item("ItemCode").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "ItemCode", 0)
                            Catch ex As Exception
                            End Try
                        End If
                    ElseIf pVal.ItemUID = "Mat" And pVal.ColUID = "WhsCode" Then
                        If pVal.BeforeAction = True Then
                        Else
                            Try
                                oMat.Columns.Item("WhsCode").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "WhsCode", 0)
                            Catch ex As Exception
                            End Try
                            ' The warehouse name is looked up again from the chosen code. An empty
                            ' result throws at oData(0), which the Try below ignores.
                            strSql_CFL = "select WhsName from OWHS where WhsCode='" & SqlText(Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "WhsCode", 0)) & "'"
                            ' The name lookup reads the chosen code from the selection again, not
                            ' from the cell text.
                            oData = Get_DataRow(strSql_CFL, GlobalObject.Connection, "")
                            Try
                                oMat.Columns.Item("WhsName").Cells.Item(pVal.Row).Specific.string = oData(0)(0)
                            Catch ex As Exception
                            End Try
                        End If
                    ElseIf pVal.ItemUID = "Mat" And pVal.ColUID = "TWhsCode" Then
                        If pVal.BeforeAction = True Then
                        Else
                            Try
                                ' The target warehouse for stock transfers is chosen per row here.
                                oMat.Columns.Item("TWhsCode").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "WhsCode", 0)
                            Catch ex As Exception
                            End Try
                            ' The target warehouse name is looked up the same way and written to
                            ' TWhsName.
                            strSql_CFL = "select WhsName from OWHS where WhsCode='" & SqlText(Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "WhsCode", 0)) & "'"
                            oData = Get_DataRow(strSql_CFL, GlobalObject.Connection, "")
                            Try
                                oMat.Columns.Item("TWhsName").Cells.Item(pVal.Row).Specific.string = oData(0)(0)
                            Catch ex As Exception
                            End Try
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_VALIDATE
                    ' Only after-action validations of a changed cell are checked, so the typed
                    ' value is already in the matrix.
                    If Not pVal.BeforeAction And pVal.ItemChanged Then
                        If pVal.ItemUID = "Mat" And (pVal.ColUID = "ODLNQty" Or pVal.ColUID = "ODLNYPQty") Then
                            oMat = oForm.Items.Item("Mat").Specific

                            oForm.Freeze(True)
                            oDBDSDet = oForm.DataSources.DBDataSources.Item("@SJ_MMSSDLR1")
                            oMat.FlushToDataSource()
                            ' Matrix rows are 1-based and data source offsets are 0-based, hence
                            ' pVal.Row - 1. The typed value is flushed to the data source before
                            ' it is read, and loaded back after it is changed.
                            If CDbl(oDBDSDet.GetValue("U_ODLNQty", pVal.Row - 1)) > CDbl(oDBDSDet.GetValue("U_DocQty", pVal.Row - 1)) Then
                                SboApplication.SetStatusBarMessage("交货订单数量不能超过可交订单数量", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                ' An excess order quantity is reset to the text of the row's
                                ' DocQty cell, and U_Qty is rebuilt from that value. Example:
                                ' DocQty 100, typed 120 and spare 5 give U_ODLNQty 100 and U_Qty
                                ' 105.
                                oDBDSDet.SetValue("U_ODLNQty", pVal.Row - 1, oMat.Columns.Item("DocQty").Cells.Item(pVal.Row).Specific.string)
                                oDBDSDet.SetValue("U_Qty", pVal.Row - 1, CDbl(oDBDSDet.GetValue("U_ODLNQty", pVal.Row - 1)) + CDbl(oDBDSDet.GetValue("U_ODLNYPQty", pVal.Row - 1)))
                                ' LoadFromDataSource redraws the matrix from the data source, so
                                ' it shows the reset quantity and the new U_Qty.
                                oMat.LoadFromDataSource()
                                ' Clicking the cell again puts focus back on the corrected column
                                ' so the user sees the change.
                                oMat.Columns.Item(pVal.ColUID).Cells.Item(pVal.Row).Click(SAPbouiCOM.BoCellClickType.ct_Regular, 0)
                                oForm.Freeze(False)
                                Exit Sub
                            ElseIf CDbl(oDBDSDet.GetValue("U_ODLNYPQty", pVal.Row - 1)) > CDbl(oDBDSDet.GetValue("U_DocYPQty", pVal.Row - 1)) Then
                                SboApplication.SetStatusBarMessage("交货备品数量不能超过可交备品数量!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                ' The spare quantity is capped at DocYPQty the same way. Example:
                                ' DocYPQty 10, typed 12 and order 80 give U_ODLNYPQty 10 and U_Qty
                                ' 90.
                                oDBDSDet.SetValue("U_ODLNYPQty", pVal.Row - 1, oMat.Columns.Item("DocYPQty").Cells.Item(pVal.Row).Specific.string)
                                oDBDSDet.SetValue("U_Qty", pVal.Row - 1, CDbl(oDBDSDet.GetValue("U_ODLNQty", pVal.Row - 1)) + CDbl(oDBDSDet.GetValue("U_ODLNYPQty", pVal.Row - 1)))
                                oMat.LoadFromDataSource()
                                oMat.Columns.Item(pVal.ColUID).Cells.Item(pVal.Row).Click(SAPbouiCOM.BoCellClickType.ct_Regular, 0)
                                oForm.Freeze(False)
                                Exit Sub
                            Else
                                ' Within the limits, U_Qty is simply order plus spare, for example
                                ' 80 + 5 = 85. This is the quantity the delivery later posts.
                                oDBDSDet.SetValue("U_Qty", pVal.Row - 1, CDbl(oDBDSDet.GetValue("U_ODLNQty", pVal.Row - 1)) + CDbl(oDBDSDet.GetValue("U_ODLNYPQty", pVal.Row - 1)))
                                oMat.LoadFromDataSource()
                                oMat.Columns.Item(pVal.ColUID).Cells.Item(pVal.Row).Click(SAPbouiCOM.BoCellClickType.ct_Regular, 0)
                                oForm.Freeze(False)
                            End If
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_MATRIX_LINK_PRESSED
                Case SAPbouiCOM.BoEventTypes.et_MATRIX_COLLAPSE_PRESSED

            End Select
        Catch ex As Exception
            ' The full exception text, including the stack trace, goes to the status bar.
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try

    End Sub

    ''' <summary>
    ''' 菜单事件传输方法
    ''' </summary>
    ''' <param name="pVal">菜单对象</param>
    ''' <param name="BubbleEvent"></param>
    ''' <remarks></remarks>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

        ' MenuEvent acts on whichever form is active when the menu fires.
        Dim oForm As SAPbouiCOM.Form = GlobalObject.SboApplication.Forms.ActiveForm

        Try
            ' Navigating to another record always returns to pane 1.
            If (pVal.MenuUID = "1288" OrElse pVal.MenuUID = "1289" OrElse pVal.MenuUID = "1290" OrElse pVal.MenuUID = "1291") And Not pVal.BeforeAction Then '向前、前、后、向后导航
                ' After navigation, both Add and Find are enabled again.
                oForm.EnableMenu("1282", True)
                oForm.EnableMenu("1281", True)

                oForm.PaneLevel = 1
            ElseIf pVal.MenuUID = "1282" And Not pVal.BeforeAction Then ' 添加单据
                ' In Add mode the Add menu is disabled and Find is enabled. Set_FormData loads the
                ' defaults for the new document.
                oForm.EnableMenu("1282", False)
                oForm.EnableMenu("1281", True)

                Set_FormData(oForm)
            ElseIf pVal.MenuUID = "1284" And pVal.BeforeAction Then '取消单据
                Dim strSql As String = ""
                ' A user-triggered cancel never runs the standard action; the document is
                ' cancelled only by the SQL below.
                If pVal.InnerEvent = False Then
                    BubbleEvent = False
                End If

                If pVal.BeforeAction Then
                    ' Cancelling needs a loaded record in OK mode; any other mode stops here.
                    If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                        SboApplication.SetStatusBarMessage("请在确定模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        BubbleEvent = False
                        Exit Sub
                    End If
                    Dim oDBH As SAPbouiCOM.DBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_MMSSDLR")
                    ' This is only a warning; answering 是 continues the cancel.
                    If Trim(oDBH.GetValue("U_STDoc", 0)) <> "" Or Trim(oDBH.GetValue("U_DNnum", 0)) <> "" Then
                        ' MessageBox returns the 1-based index of the pressed button, so 2 means
                        ' 否.
                        If SboApplication.MessageBox("已创建交货或转储单,请确保创建的单据已撤回?", 1, "是", "否", "") = 2 Then
                            BubbleEvent = False
                            Exit Sub
                        End If
                    End If

                    '查询单据状态是否已取消，避免重复操作
                    strSql = "SELECT TOP 1 DocEntry FROM [@SJ_MMSSDLR] WHERE DocNum = '" & SqlText(Trim(oForm.Items.Item("DocNum").Specific.string)) & "' AND U_WddStatus = 'C'"
                    ' GlobalObject.RecordSet holds the returned rows. Any row means this DocNum is
                    ' already cancelled with status 'C'.
                    GlobalObject.RecordSet = Get_DataRow(strSql, GlobalObject.Connection, "")
                    If GlobalObject.RecordSet.Length > 0 Then
                        SboApplication.SetStatusBarMessage("当单据已经取消，不允许重复操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        BubbleEvent = False
                        Exit Sub
                    End If

                    ' This is the final confirmation. Answering 否 clears BubbleEvent and changes
                    ' nothing.
                    If Set_MsgBox(GlobalObject.SboApplication, GlobalObject.SBOLanguage, "确认要继续取消单据?", "Do you want to delete this record?", "是", "否", "Yes", "No") Then
                        Try
                            oForm.Freeze(True)
                            Dim strBaseDoc As String = Trim(oForm.Items.Item("DocNum").Specific.String)
                            ' The cancel statements key on DocEntry, while the already-cancelled
                            ' check above keys on DocNum.
                            Dim strDocID As String = Trim(oForm.Items.Item("DocEntry").Specific.String)
                            ' All three statements run as one batch, and their order matters. The
                            ' status becomes 'C' first, so the recompute that follows leaves this
                            ' request out of the totals. Each referenced sales order line then
                            ' gets U_DelReqQty set to the summed U_Qty of all requests that are
                            ' not cancelled. Lines are matched on the text key BaseEntry*BaseLine.
                            ' For example, if this request took 20 from an order line and another
                            ' open request took 30, the order line goes to 30. If no other request
                            ' uses the line, it goes to 0. Last, every batch allocation of this
                            ' request is deleted, which releases the stock.
                            strSql = " UPDATE [@SJ_MMSSDLR]  SET U_WddStatus = 'C' WHERE DocEntry = '" & SqlText(strDocID) & "' 
                                    update t1 set t1.U_DelReqQty = isnull(t2.U_Qty,0) 			 
				                    from RDR1 t1  
					                    Right join 
						                    (select t2.Doc,Isnull(t3.U_Qty,0) U_Qty from
								                        (select cast(t1.U_BaseEntry as nvarchar(30)) + '*' + cast(t1.U_BaseLine as nvarchar(30))  Doc
								                        from [@SJ_MMSSDLR1] t1 left  join [@SJ_MMSSDLR] t2  on t1.DocEntry = t2.DocEntry   
								                        where t1.DocEntry = '" & SqlText(strDocID) & "'   
								                        and t1.U_BaseEntry is not null   
								                        and t1.U_BaseLine is not null) t2
							                    left join 
								                    (select cast(t1.U_BaseEntry as nvarchar(30)) + '*' + cast(t1.U_BaseLine as nvarchar(30))  Doc
								                        ,sum(isnull(t1.U_Qty,0)) U_Qty 
								                        from [@SJ_MMSSDLR1] t1 left  join [@SJ_MMSSDLR] t2  on t1.DocEntry = t2.DocEntry   
								                        where   t2.U_WddStatus <> 'C'
								                        and t1.U_BaseEntry is not null   
								                        and t1.U_BaseLine is not null
								                        group by cast(t1.U_BaseEntry as nvarchar(30)) + '*' + cast(t1.U_BaseLine as nvarchar(30)))  t3
							                    on  t2.Doc = t3.Doc) t2
				                    on cast(t1.DocEntry  as nvarchar(30)) + '*' + cast(t1.LineNum  as nvarchar(30)) = t2.Doc 

			                        delete [SJ_BatchSelect] where DocType = 'SJ_SDLR'  and  DocEntry = '" & SqlText(strDocID) & "'  "
                            ' The three statements go to the database in a single call.
                            PublicClass.PublicFun.RecordSet(strSql, GlobalObject.Connection, "")
                            SboApplication.SetStatusBarMessage("取消单据成功!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        Catch ex As Exception
                            ' The message asks the user to check the result rather than claiming
                            ' nothing changed.
                            SboApplication.SetStatusBarMessage("取消失败，请核对取消结果!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        Finally
                            ' Finally runs on both success and failure, so the form is always
                            ' unfrozen and refreshed.
                            oForm.Freeze(False)
                            GlobalObject.SboApplication.ActivateMenuItem("1304")
                        End Try
                    Else
                        BubbleEvent = False
                        Exit Sub
                    End If
                End If
            ElseIf pVal.MenuUID = "1281" And Not pVal.BeforeAction Then '查找单据
                ' Find mode disables the Find menu and enables Add again.
                oForm.EnableMenu("1282", True)
                oForm.EnableMenu("1281", False)
            ElseIf pVal.MenuUID = "1292" And Not pVal.BeforeAction Then
                oForm = GlobalObject.SboApplication.Forms.ActiveForm

                ' Adds a row to Mat, which is bound to @SJ_MMSSDLR1, and passes ItemCode as the
                ' key column.
                Menu_Add_MatrixRow("@SJ_MMSSDLR1", "Mat", oForm, "ItemCode", "")
            ElseIf pVal.MenuUID = "1293" Then
                If Not pVal.BeforeAction Then
                    ' After a row is deleted, a saved document is saved at once by pressing item
                    ' "1". In Add mode the deletion waits for the user's own Add.
                    If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then oForm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                ElseIf pVal.BeforeAction Then
                    ' Deleting a row needs confirmation. A saved document is switched to update
                    ' mode, and outside add mode item "1" is pressed after the delete so the
                    ' change is saved at once.
                    If Set_MsgBox(GlobalObject.SboApplication, GlobalObject.SBOLanguage, "确认要删除该行?", "Do you want To delete this record?", "是", "否", "Yes", "No") Then
                        ' The switch to Update mode comes before the delete, so the later press of
                        ' item "1" stores the change instead of only confirming OK mode.
                        If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                            oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                        End If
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
    ''' 右键事件
    ''' </summary>
    ''' <param name="eventInfo">事件信息</param>
    ''' <param name="BubbleEvent">气泡事件参数</param>
    ''' <remarks></remarks>
    Public Sub RightClickEvent(ByRef eventInfo As SAPbouiCOM.ContextMenuInfo, ByRef BubbleEvent As Boolean)

        ' Sets the row add and delete menus when this form is right-clicked, before its context
        ' menu shows.
        Dim oForm As SAPbouiCOM.Form = GlobalObject.SboApplication.Forms.Item(eventInfo.FormUID)

        ' Row add and delete menus are enabled only while the Status combo is "N".
        If oForm.Items.Item("Status").Specific.selected.value = "N" Then

            ' These menus belong to the application, not to this form, so they keep the state set
            ' here until the next right-click changes it.
            If Not GlobalObject.SboApplication.Menus.Item("1292").Enabled Then
                GlobalObject.SboApplication.Menus.Item("1292").Enabled = True
            End If
            If Not GlobalObject.SboApplication.Menus.Item("1293").Enabled Then
                GlobalObject.SboApplication.Menus.Item("1293").Enabled = True
            End If
        Else
            If GlobalObject.SboApplication.Menus.Item("1292").Enabled Then
                GlobalObject.SboApplication.Menus.Item("1292").Enabled = False
            End If
            If GlobalObject.SboApplication.Menus.Item("1293").Enabled Then
                GlobalObject.SboApplication.Menus.Item("1293").Enabled = False
            End If
        End If


    End Sub

#End Region

#Region "<<<<<<<<<<<<<<<< Private Method >>>>>>>>>>>>>>>>"
    ''' <summary>
    ''' 维成功添加的单据增加审批流
    ''' </summary>
    ''' <param name="oForm">Form表单</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function LastAPPItem(ByVal oForm As SAPbouiCOM.Form) As Boolean
        ' Returns True in every path, whatever Last_Approve does.
        Dim oDBSMatrix As SAPbouiCOM.DBDataSource
        Dim oMatrix As SAPbouiCOM.Matrix
        Dim strDocNum As String = ""
        Dim strRemark As String = ""
        LastAPPItem = True
        oForm.Freeze(True)
        oMatrix = oForm.Items.Item("Mat").Specific
        oDBSMatrix = oForm.DataSources.DBDataSources.Add("@SJ_MMSSDLR1")
        oMatrix.FlushToDataSource()

        Call Last_Approve(oForm.TypeEx, oForm.Items.Item("DocNum").Specific.string, GlobalObject.sSysUserName, strRemark, GlobalObject.Connection)

        LastAPPItem = True
    End Function

    ''' <summary>
    ''' 设置窗体内容
    ''' </summary>
    ''' <param name="oForm">窗体对象</param>
    ''' <remarks></remarks>
    Private Sub Set_FormData(ByVal oForm As SAPbouiCOM.Form)
        ' The default dates come from the database connection, not the client clock.
        Dim sNowDate As String = Get_NowDate(GlobalObject.Connection)
        ' The User field shows the company user name of the current session.
        Dim sNowUserID As String = SboApplication.Company.UserName
        Dim strSql As String = ""

        Dim oMat As SAPbouiCOM.Matrix = oForm.Items.Item("Mat").Specific

        Try
            oForm.Freeze(True)
            Menu_Add_MatrixRest("@SJ_MMSSDLR1", "Mat", oForm)

            strSql = "select SlpCode,SlpName from OSLp order by SlpCode "
            ' Sales employees are loaded from OSLP by code. With description only shown, the combo
            ' displays names while its value stays SlpCode.
            Set_ComboxValue(strSql, oForm, "SlpCode", GlobalObject.Connection, "")
            oForm.Items.Item("SlpCode").Specific.ExpandType = SAPbouiCOM.BoExpandType.et_DescriptionOnly

            Try
                ' The last row's VirSplit is set to "0"; this is skipped if the column or row is
                ' missing.
                oMat.Columns.Item("VirSplit").Cells.Item(oMat.VisualRowCount).Specific.String = "0"
            Catch ex As Exception
            End Try

            ' Clicking the F1 tab puts the form back on pane 1.
            oForm.Items.Item("F1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
            oForm.Items.Item("Status").Specific.ExpandType = SAPbouiCOM.BoExpandType.et_DescriptionOnly
            ' DocDate, DueDate and TaxDate all start at the same database date.
            oForm.Items.Item("DocDate").Specific.string = sNowDate
            oForm.Items.Item("DueDate").Specific.string = sNowDate
            oForm.Items.Item("TaxDate").Specific.string = sNowDate
            oForm.Items.Item("User").Specific.string = sNowUserID
            ' Approve and Cancel stay hidden on a new document, since both act on a saved record.
            oForm.Items.Item("Approve").Visible = False
            oForm.Items.Item("Cancel").Visible = False
            ' Focus starts on CardCode, the field that copy-from requires.
            oForm.Items.Item("CardCode").Specific.Active = True
            oForm.Visible = True
        Catch ex As Exception
        Finally
            ' With the empty Catch, an error stops the setup part way with no message; Finally
            ' always unfreezes the form.
            oForm.Freeze(False)
        End Try
    End Sub

    ''' <summary>
    ''' 转义SQL字符串中的单引号
    ''' </summary>
    ''' <param name="value">要嵌入SQL的值</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function SqlText(ByVal value As Object) As String
        ' Doubles single quotes for use inside quoted SQL text, for example A'B becomes A''B.
        ' Nothing or DBNull gives an empty string.
        If value Is Nothing OrElse IsDBNull(value) Then
            Return ""
        End If
        Return CStr(value).Replace("'", "''")
    End Function

#End Region

#Region "<<<<<<<<<<<<<<<< Public Method >>>>>>>>>>>>>>>>"

    Public Sub LayoutKeyInfo(ByRef BOInfo As SAPbouiCOM.LayoutKeyInfo, ByRef BubbleEvent As Boolean)
        ' The layout key is read from the active form, not from any form named in BOInfo.
        Dim oForm As SAPbouiCOM.Form = GlobalObject.SboApplication.Forms.ActiveForm
        ' The print layout is keyed by DocEntry.
        BOInfo.LayoutKey = Trim(oForm.Items.Item("DocEntry").Specific.string)
    End Sub

    Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, ByVal docFormXml As String, ByVal bModule As Boolean)

        Dim xmlDoc As New XmlDocument
        Dim oForm As SAPbouiCOM.Form

        ' The form is created only in the before-action phase of the menu that opens it.
        If pVal.BeforeAction Then

            ' Superusers and users with right "F" get every mode. Everyone else gets View and Find
            ' only, opened in OK mode.
            oForm = FormCreate(SboApplication, System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(docFormXml), FormCount, "")
            ' Superusers skip the right check and get the defaults directly.
            If Not Check_IsSuperUser(GlobalObject.SboApplication.Company.UserName, GlobalObject.Connection) Then
                If (Get_FormRight("MRP_SDLR", GlobalObject.SboApplication.Company.UserName, GlobalObject.Connection) = "F") Then
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_All
                    Set_FormData(oForm)
                Else
                    ' OK mode is set before the modes are restricted, so the form opens in a mode
                    ' these users are allowed to use.
                    oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
                    ' The mode values are flags, so adding afm_Find to afm_View allows both modes.
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_View
                    oForm.SupportedModes += SAPbouiCOM.BoAutoFormMode.afm_Find
                End If
            Else
                Set_FormData(oForm)
            End If
            ' ReportType A008 ties the form to its print layouts, whose key comes from
            ' LayoutKeyInfo.
            oForm.ReportType = "A008"
            oForm.Visible = True

        End If


    End Sub

    ''' <summary>
    ''' After a record loads: 'R' unlocks the fields and shows Approve. Any other status locks them.
    ''' DataPostJH is hidden once cancelled or once a delivery or transfer exists. Cancel shows only
    ''' for 'Y' with no target document yet.
    ''' </summary>
    Public Sub FormDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean)

        ' Runs after the data action, when the header data source holds the record's values.
        If Not BusinessObjectInfo.BeforeAction Then

            Dim oForm As SAPbouiCOM.Form = GlobalObject.SboApplication.Forms.Item(BusinessObjectInfo.FormUID)
            Dim oDBH As SAPbouiCOM.DBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_MMSSDLR")

            ' Add and Find modes are left untouched; only a loaded record is adjusted.
            If oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Or oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE Then
                ' Any status other than 'R', including empty or 'N', takes the locking branch.
                ' Approve is then hidden, so approval is offered only in status 'R'.
                If Trim(oDBH.GetValue("U_WddStatus", 0)) <> "R" Then
                    oForm.Items.Item("Approve").Visible = False
                    If Trim(oDBH.GetValue("U_WddStatus", 0)) = "C" Then
                        oForm.Items.Item("DataPostJH").Visible = False
                    ElseIf Trim(oDBH.GetValue("U_DNnum", 0)) <> "" Or Trim(oDBH.GetValue("U_STDoc", 0)) <> "" Then
                        oForm.Items.Item("DataPostJH").Visible = False
                    Else
                        oForm.Items.Item("DataPostJH").Visible = True
                    End If

                    ' The lock branch and the 'R' branch below switch the same list of items. An
                    ' item added to one list needs adding to the other, or it stays locked or
                    ' unlocked after a status change.
                    oForm.Items.Item("DocDate").Enabled = False
                    oForm.Items.Item("TaxDate").Enabled = False
                    oForm.Items.Item("DueDate").Enabled = False
                    oForm.Items.Item("Remark").Enabled = False
                    oForm.Items.Item("Mat").Enabled = False
                    oForm.Items.Item("SlpCode").Enabled = False
                    oForm.Items.Item("OwnerCode").Enabled = False
                    oForm.Items.Item("CardCode").Enabled = False
                    oForm.Items.Item("CardName").Enabled = False
                    oForm.Items.Item("CntctCode").Enabled = False
                    oForm.Items.Item("NumAtCard").Enabled = False
                    oForm.Items.Item("QtyCY").Enabled = False
                    oForm.Items.Item("BatchCY").Enabled = False
                    oForm.Items.Item("IsBatch").Enabled = False
                ElseIf Trim(oDBH.GetValue("U_WddStatus", 0)) = "R" Then
                    ' In 'R', DataPostJH is shown without checking U_DNnum or U_STDoc, although
                    ' the click itself still requires status 'Y'.
                    oForm.Items.Item("DataPostJH").Visible = True
                    oForm.Items.Item("Approve").Visible = True
                    oForm.Items.Item("DocDate").Enabled = True
                    oForm.Items.Item("TaxDate").Enabled = True
                    oForm.Items.Item("DueDate").Enabled = True
                    oForm.Items.Item("Remark").Enabled = True
                    oForm.Items.Item("Mat").Enabled = True
                    oForm.Items.Item("SlpCode").Enabled = True
                    oForm.Items.Item("OwnerCode").Enabled = True
                    oForm.Items.Item("CardCode").Enabled = True
                    oForm.Items.Item("CardName").Enabled = True
                    oForm.Items.Item("CntctCode").Enabled = True
                    oForm.Items.Item("NumAtCard").Enabled = True
                    oForm.Items.Item("QtyCY").Enabled = True
                    oForm.Items.Item("BatchCY").Enabled = True
                    oForm.Items.Item("IsBatch").Enabled = True
                End If

                ' Cancel is offered only for approved requests with no delivery or transfer yet.
                ' After posting, only the cancel menu can change the status.
                If Trim(oDBH.GetValue("U_WddStatus", 0)) = "Y" And (Trim(oDBH.GetValue("U_DNnum", 0)) = "" And Trim(oDBH.GetValue("U_STDoc", 0)) = "") Then
                    oForm.Items.Item("Cancel").Visible = True
                Else
                    oForm.Items.Item("Cancel").Visible = False
                End If
            End If
        End If

    End Sub

#End Region

End Class
End Namespace
