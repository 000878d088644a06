' Drives a SAP Business One user form for the SJ_SCHL document, whose header is kept in @SJ_SCHL,
' its lines in @SJ_SCHL1 and its batch allocations in the SJ_BatchSelect table. ItemEvent handles
' user actions: double-clicking a line quantity opens a batch-selection child form, the F1 to F4
' tabs switch panes and load summary grids, and the DataPostJH button turns the document and its
' confirmed batch allocations into one goods issue through the DI API, then flags the header as
' issued. Child forms are tracked in two shared maps, parent to child and child to parent, and
' while a parent has a child registered its events are redirected to the child. MenuEvent,
' MenuEvent_FormCreate and Set_FormData share the work of opening the form and resetting it for a
' new entry. The approval buttons hand off to shared PublicFun routines and then lock the line
' matrix.
Namespace MMS
Public Class SJ_SCHL : Inherits BaseForm
    Dim matKey As String = ""
    Dim matKeybfQty As Double = 0
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        Dim oMatrix As SAPbouiCOM.Matrix
        Dim oDBSrc_Hand As SAPbouiCOM.DBDataSource
        Dim sSQL As String
        Dim DocNum As String = ""
        Dim sSql1 As String = ""
        Dim DocEntry As String = ""
        Dim sSql2 As String = ""

        ' oForm starts as the form that raised the event; the batch-selection and CopyFrom
        ' branches below reassign it to a newly created child form, so later lines in those
        ' branches act on the child.
        sSQL = "" : oForm = GlobalObject.SboApplication.Forms.Item(FormUID)

        ' When this form already has a child form registered, the event is cancelled and the child
        ' is brought to the front; the Select Case below still runs for this event.
        If GlobalObject.Form_ModuleHas.ContainsKey(pVal.FormUID) = True Then
            BubbleEvent = False
            GlobalObject.SboApplication.Forms.Item(GlobalObject.Form_ModuleHas(pVal.FormUID).ToString).Select()
        End If

        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK
                    ' Runs only after the double-click has been processed, and only on the Qty
                    ' column of the line matrix; pVal.Row is the clicked matrix row.
                    If pVal.ItemUID = "Mat" And pVal.ColUID = "Qty" And pVal.BeforeAction = False Then
                        ' Batch selection is allowed only in OK mode, where the header DocEntry
                        ' and row LineId read below belong to a saved document that the allocation
                        ' query can filter on.
                        If (oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE) Then
                            GlobalObject.SboApplication.SetStatusBarMessage("请在确定模式下执行此操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            BubbleEvent = False
                            Exit Sub
                        Else
                            sSQL = ""
                            oMatrix = oForm.Items.Item("Mat").Specific
                            ' Every value the child needs is read from the parent matrix row here,
                            ' before oForm is replaced by the child form, and the clicked row
                            ' number is also kept in shared global state.
                            Dim ItemCode As String = oMatrix.Columns.Item("ItemCode").Cells.Item(pVal.Row).Specific.string
                            Dim Qty As String = oMatrix.Columns.Item("Qty").Cells.Item(pVal.Row).Specific.string
                            Dim WhsCode As String = oMatrix.Columns.Item("WhsCode").Cells.Item(pVal.Row).Specific.string
                            DocEntry = oForm.Items.Item("DocEntry").Specific.string
                            Dim lineId As String = oMatrix.Columns.Item("LineId").Cells.Item(pVal.Row).Specific.string
                            GlobalObject.IsSelectRow = pVal.Row
                            ' Builds the batch-selection child form from an XML layout embedded in
                            ' the assembly; from this line on oForm refers to the child, not the
                            ' SJ_SCHL form.
                            oForm = PublicClass.PublicFun.FormCreate(GlobalObject.SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.核料单_批次_选择.xml"), GlobalObject.FormCount, MMS_INIT.sTitleKeyName)
                            ' The link is registered both ways, parent UID to child UID and child
                            ' UID to parent UID; the check at the top of this handler uses the
                            ' first map to send the parent's events to the child while it is
                            ' registered.
                            GlobalObject.Form_ModuleHas.Add(pVal.FormUID, oForm.UniqueID) : GlobalObject.Module_FormModuleHas.Add(oForm.UniqueID, pVal.FormUID)

                            Dim Grid As SAPbouiCOM.Grid
                            Grid = oForm.Items.Item("Grid").Specific

                            ' The child's header fields receive the item, the requested line
                            ' quantity, the document and line keys and the warehouse, tying any
                            ' batch choices made there to this one SJ_SCHL line.
                            oForm.Items.Item("ItemCode").Specific.string = ItemCode
                            oForm.Items.Item("Quantity").Specific.string = Qty
                            oForm.Items.Item("DocEntry").Specific.string = DocEntry
                            oForm.Items.Item("LineId").Specific.string = lineId
                            oForm.Items.Item("WhsCode").Specific.string = WhsCode

                            oForm.Freeze(True)
                            '查询条件和显示

                            sSQL = "select t1.InDate 入库日期,t1.SysNumber 内部批次,t1.DistNumber 批次号
                                , t1.ItemCode 物料代码,t3.U_ItemXH 物料型号 ,t1.U_TCardCode 锁定客户代码
                                ,t1.U_TCardName 锁定客户,t1.U_WhsName 仓库名称,t1.U_SlpName 业务员,t2.Quantity 数量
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
                                            where DocEntry = '" & Replace(DocEntry, "'", "''") & "' 
                                            and LineId = '" & Replace(lineId, "'", "''") & "' and Isnull(DocStatus,'N') = 'Y' and DocType = 'SJ_SCHL'
                                        ) t5 on t1.ItemCode = t5.ItemCode and t1.SysNumber = t5.SysNumber       
                                left join OWHS t6 on t2.WhsCode = t6.WhsCode                                   
                            where t1.ItemCode = '" & Replace(ItemCode, "'", "''") & "' and t2.Quantity > 0  and t2.WhsCode = '" & Replace(WhsCode, "'", "''") & "'
                            order by t1.InDate, t1.SysNumber "

                            ' The query lists every batch of the item with positive stock in the
                            ' line's warehouse, oldest receipt first. t4 sums confirmed (DocStatus
                            ' 'Y') allocations over all documents and t5 takes this line's
                            ' confirmed allocation. The available quantity is stock minus all
                            ' allocations, with a missing sum counted as 0. Example: 100 in stock
                            ' and 30 allocated in total, 10 of them by this line, gives 可分配数量 70
                            ' and a 分配数量 prefilled with 10. User values are embedded with single
                            ' quotes doubled.
                            Dim oRecordSet() As DataRow = PublicClass.PublicFun.Get_DataRow(sSQL, GlobalObject.Connection, "")
                            ' The rows are fetched only to test for an empty result; the grid
                            ' itself is filled by running the same SQL again through the child
                            ' form's DataTable.
                            If oRecordSet.Length > 0 Then

                                oForm.Freeze(True)
                                Grid = oForm.Items.Item("Grid").Specific

                                oForm.DataSources.DataTables.Item("DataTable")
                                oForm.DataSources.DataTables.Item(0).ExecuteQuery(sSQL)

                                Grid.DataTable = oForm.DataSources.DataTables.Item("DataTable")

                                ' Link type 4 adds the item-master link arrow to the item code
                                ' column.
                                Grid.Columns.Item("物料代码").LinkedObjectType = "4"

                                For i = 0 To Grid.Columns.Count - 1
                                    Grid.Columns.Item(i).TitleObject.Sortable = True
                                Next

                                ' Every column except 分配数量 is locked, so the allocated quantity is
                                ' the only value the user can type; 内部批次 stays in the table for
                                ' its data but is hidden by a width of 0.
                                Grid.Columns.Item("业务员").Editable = False
                                Grid.Columns.Item("锁定客户代码").Editable = False
                                Grid.Columns.Item("可分配数量").Editable = False
                                Grid.Columns.Item("物料型号").Editable = False
                                Grid.Columns.Item("锁定客户").Editable = False
                                Grid.Columns.Item("仓库名称").Editable = False
                                Grid.Columns.Item("入库日期").Editable = False
                                Grid.Columns.Item("内部批次").Width = 0
                                Grid.Columns.Item("物料代码").Editable = False
                                Grid.Columns.Item("数量").Editable = False
                                Grid.Columns.Item("批次号").Editable = False
                                Grid.Columns.Item("内部批次").Editable = False
                                Grid.Columns.Item("已分配数量(所有)").Editable = False
                                Grid.Columns.Item("已分配数量(本单)").Editable = False
                                ' The allocated column shows an automatic total, which can be
                                ' compared with the requested quantity copied into the child's
                                ' Quantity field.
                                Grid.Columns.Item("分配数量").ColumnSetting.SumType = SAPbouiCOM.BoColumnSumType.bst_Auto
                                oForm.Freeze(False)
                            Else
                                ' With no batch stock the child form still opens, with an emptied
                                ' grid and a status message instead of rows.
                                GlobalObject.SboApplication.SetStatusBarMessage("无批次数量", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                Grid = oForm.Items.Item("Grid").Specific
                                Grid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                                Grid.DataTable.Clear()
                            End If

                            oForm.Freeze(False)
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    If pVal.BeforeAction = False Then
                        If pVal.ItemUID = "F1" Then
                            oForm.PaneLevel = 1
                        ElseIf pVal.ItemUID = "F2" Then
                            ' Pane 3 compares each saved line's requested quantity with its
                            ' allocations; without a DocEntry the click is refused and cancelled.
                            oForm.PaneLevel = 2
                        ElseIf pVal.ItemUID = "F3" Then '出库信息
                            If Trim(oForm.Items.Item("DocEntry").Specific.string) <> "" Then
                                oForm.Freeze(True)
                                oForm.PaneLevel = 3
                                Dim sSQL3 As String =
                                    "
                                select t1.LineId 行号,t1.U_ItemCode 物料代码,t3.ItemName 物料名称,t3.U_ItemGG 规格型号,t1.U_Qty 核料数量,
                                    Isnull(t2.Quantity,0) 已分配数量,t1.U_Qty - Isnull(t2.Quantity,0) 差异
                                from
	                                (select t1.DocEntry ,t2.LineId  ,t2.U_ItemCode ,Sum(t2.U_Qty)  U_Qty
	                                from  [@SJ_SCHL] t1 left join [@SJ_SCHL1] t2 on t1.DocEntry = t2.DocEntry 
	                                where t1.DocEntry =  '" & Replace(CStr(oForm.Items.Item("DocEntry").Specific.string), "'", "''") & "' 
	                                group by t1.DocEntry ,t2.LineId  ,t2.U_ItemCode ) t1 
                                left join 
	                                (select t1.DocEntry,t1.LineId,t1.ItemCode,Sum(t1.Quantity)  Quantity
	                                from SJ_BatchSelect t1
	                                where DocType='SJ_SCHL' and DocEntry = '" & Replace(CStr(oForm.Items.Item("DocEntry").Specific.string), "'", "''") & "'  
	                                group by t1.DocEntry,t1.LineId,t1.ItemCode) t2
                                on t1.DocEntry = t2.DocEntry and t1.LineId = t2.LineId and t1.U_ItemCode = t2.ItemCode
								left join OITM t3 on t1.U_ItemCode=t3.ItemCode "
                                ' For each line of this document, 核料数量 is the summed U_Qty and
                                ' 已分配数量 is the sum of all its SJ_BatchSelect rows of type SJ_SCHL,
                                ' whatever their DocStatus; 差异 is the remainder. Example: U_Qty 50
                                ' with batch rows of 20 and 15 gives 35 allocated and a 差异 of 15,
                                ' while a line with no batch rows shows 0 allocated and 差异 50.
                                Dim oRecordSet3() As DataRow = PublicClass.PublicFun.Get_DataRow(sSQL3, GlobalObject.Connection, "")
                                If oRecordSet3.Length > 0 Then

                                    oForm.Freeze(True)
                                    Dim oGrid3 As SAPbouiCOM.Grid
                                    ' Pane 3 uses the grid item "Grid" and the form's first
                                    ' DataTable, so the query run last decides what that DataTable
                                    ' holds.
                                    oGrid3 = oForm.Items.Item("Grid").Specific

                                    oForm.DataSources.DataTables.Item("DataTable")
                                    oForm.DataSources.DataTables.Item(0).ExecuteQuery(sSQL3)

                                    oGrid3.DataTable = oForm.DataSources.DataTables.Item("DataTable")

                                    oGrid3.Columns.Item("物料代码").LinkedObjectType = "4"

                                    For i = 0 To oGrid3.Columns.Count - 1
                                        oGrid3.Columns.Item(i).TitleObject.Sortable = True
                                    Next
                                    oForm.Freeze(False)
                                Else
                                    GlobalObject.SboApplication.SetStatusBarMessage("无查询数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                    Dim oGrid3 As SAPbouiCOM.Grid
                                    oGrid3 = oForm.Items.Item("Grid").Specific
                                    oGrid3.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                                    oGrid3.DataTable.Clear()
                                End If
                                oForm.Freeze(False)
                            Else
                                GlobalObject.SboApplication.SetStatusBarMessage("请在确定模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If

                        ElseIf pVal.ItemUID = "F4" Then
                            If Trim(oForm.Items.Item("DocEntry").Specific.string) <> "" Then
                                oForm.Freeze(True)
                                oForm.PaneLevel = 4
                                Dim sSQL34 As String
                                sSQL34 = "
                                 select t1.ItemCode 物料编号,t3.ItemName 物料名称,t3.U_ItemGG 规格型号,t1.DistNumber 批次 ,t1.Quantity 数量 ,t2.U_WhsCode 仓库代码,t2.U_WhsName 仓库名称
                                    from SJ_BatchSelect t1 left join [@SJ_SCHL1] t2 on t1.DocEntry =t2.DocEntry and t1.LineId = t2.LineId 
								    left join OITM t3 on t1.ItemCode=t3.ItemCode
	                                where t1.DocType='SJ_SCHL' and t1.DocEntry =  '" & Replace(CStr(oForm.Items.Item("DocEntry").Specific.string), "'", "''") & "' "
                                ' Pane 4 lists every SJ_BatchSelect row of this document with its
                                ' batch, quantity and the warehouse of the matching SJ_SCHL1 line,
                                ' joined on DocEntry and LineId, and shows them in Grid1.
                                Dim oRecordSet34() As DataRow = PublicClass.PublicFun.Get_DataRow(sSQL34, GlobalObject.Connection, "")
                                If oRecordSet34.Length > 0 Then

                                    oForm.Freeze(True)
                                    Dim oGrid34 As SAPbouiCOM.Grid

                                    oGrid34 = oForm.Items.Item("Grid1").Specific
                                    oForm.DataSources.DataTables.Item("DataTable")
                                    oForm.DataSources.DataTables.Item(0).ExecuteQuery(sSQL34)
                                    oGrid34.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                                    oGrid34.Columns.Item("物料编号").LinkedObjectType = "4"
                                    ' Link type 64 gives the warehouse code column a link to the
                                    ' warehouse master, next to the item link on 物料编号.
                                    oGrid34.Columns.Item("仓库代码").LinkedObjectType = "64"
                                    For i = 0 To oGrid34.Columns.Count - 1
                                        oGrid34.Columns.Item(i).TitleObject.Sortable = True
                                    Next
                                    oForm.Freeze(False)
                                Else
                                    GlobalObject.SboApplication.SetStatusBarMessage("无查询数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                    Dim oGrid34 As SAPbouiCOM.Grid
                                    oGrid34 = oForm.Items.Item("Grid").Specific
                                    oGrid34.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                                    oGrid34.DataTable.Clear()
                                End If
                                oForm.Freeze(False)
                            Else
                                GlobalObject.SboApplication.SetStatusBarMessage("请在确定模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If


                        ElseIf pVal.ItemUID = "CopyFrom" Then
                            ' Copying lines in is only allowed while a new document is being
                            ' created, since the loaded rows are meant for an unsaved document.
                            If (oForm.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE) Then
                                GlobalObject.SboApplication.SetStatusBarMessage("请在添加模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                Exit Sub
                            End If


                            ' Opens the loading child form and registers it in both maps like the
                            ' batch selector; oForm now refers to that child.
                            oForm = PublicClass.PublicFun.FormCreate(GlobalObject.SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.核料单_加载.xml"), GlobalObject.FormCount, MMS_INIT.sTitleKeyName)
                            GlobalObject.Form_ModuleHas.Add(pVal.FormUID, oForm.UniqueID) : GlobalObject.Module_FormModuleHas.Add(oForm.UniqueID, pVal.FormUID)

                            GlobalObject.SboApplication.SetStatusBarMessage("正在加载数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            ' Pressing the child's DataLoad button in code raises its click event
                            ' straight after the form opens, so loading starts without a user
                            ' press.
                            oForm.Items.Item("DataLoad").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            GlobalObject.SboApplication.SetStatusBarMessage("物料信息，加载完成!", SAPbouiCOM.BoMessageTime.bmt_Short, False)

                        ElseIf pVal.ItemUID = "DataPostJH" Then '一键出库
                            ' The header data source supplies the two flags that stop a second
                            ' issue: U_DNnum, which receives the created issue's key, and
                            ' U_Status, set to 'Y'; both are written only after a successful add
                            ' below.
                            Dim oDbDataSource As SAPbouiCOM.DBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_SCHL")
                            If (oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE) Then
                                GlobalObject.SboApplication.SetStatusBarMessage("请在确定模式下执行此操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                BubbleEvent = False
                                Exit Sub
                            End If
                            If Trim(oDbDataSource.GetValue("U_DNnum", 0)) <> "" Then
                                GlobalObject.SboApplication.SetStatusBarMessage("该单据已经创建发料单，操作终止！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                Exit Sub
                            End If
                            If Trim(oDbDataSource.GetValue("U_Status", 0)) = "Y" Then
                                GlobalObject.SboApplication.SetStatusBarMessage("该单据已经已核实，操作终止！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                Exit Sub
                            End If
                            ' The DI API company object is prepared through SetCompany before the
                            ' goods-issue business object (oInventoryGenExit) is requested from
                            ' it.
                            PublicClass.PublicFun.SetCompany(True, GlobalObject.SboApplication, GlobalObject.SboCompany)
                            Dim oIPI As SAPbobsCOM.Documents
                            oIPI = GlobalObject.SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oInventoryGenExit)
                            sSql1 = "select t1.LineID as 核料单行号,"
                            sSql1 = sSql1 & "t0.DocEntry as 核料单号,"
                            sSql1 = sSql1 & "t0.U_DocDate as 核料日期,"
                            sSql1 = sSql1 & "t1.U_BaseEntry As 生产订单,"
                            sSql1 = sSql1 & "t1.U_BaseLine As 生产订单行,"
                            sSql1 = sSql1 & "t1.U_WhsName As 仓库名称,"
                            sSql1 = sSql1 & "t1.U_WhsCode As 仓库编号,"
                            sSql1 = sSql1 & "t1.U_BaseType As 来源类型,"
                            sSql1 = sSql1 & "t1.U_ItemCode As 物料编号,"
                            sSql1 = sSql1 & "t1.U_FPQty As 出库数量 "
                            sSql1 = sSql1 & " FROM [@SJ_SCHL] t0 left join [@SJ_SCHL1] t1  On t0.DocEntry=t1.DocEntry where  t0.DocEntry= '" & Replace(Trim(oForm.Items.Item("DocEntry").specific.String), "'", "''") & "'"
                            ' One row per SJ_SCHL1 line of this document, carrying the production
                            ' order reference, warehouse, item and U_FPQty, which becomes the
                            ' issued quantity of that line.
                            Dim oRecordSet1() As DataRow = PublicClass.PublicFun.Get_DataRow(sSql1, GlobalObject.Connection, "")
                            ' The issue date is taken from the first row's header date; with no
                            ' rows, indexing row 0 throws and the outer Catch reports the
                            ' exception, so nothing is created.
                            oIPI.DocDate = oRecordSet1(0).Item("核料日期")

                            Dim ss As Integer
                            ' Each document line becomes one issue line based on a production
                            ' order line (object type 202, matching the 生产订单 columns); the user
                            ' fields store the SJ_SCHL entry and line so the issue can be traced
                            ' back to it.
                            For ss = 0 To oRecordSet1.Length - 1
                                oIPI.Lines.BaseEntry = oRecordSet1(ss).Item("生产订单")
                                oIPI.Lines.BaseLine = oRecordSet1(ss).Item("生产订单行")
                                oIPI.Lines.BaseType = 202
                                oIPI.Lines.Quantity = oRecordSet1(ss).Item("出库数量")
                                oIPI.Lines.WarehouseCode = oRecordSet1(ss).Item("仓库编号")
                                oIPI.Lines.UserFields.Fields.Item("U_BaseEntry").Value = oRecordSet1(ss).Item("核料单号").ToString()
                                oIPI.Lines.UserFields.Fields.Item("U_BaseLine").Value = oRecordSet1(ss).Item("核料单行号").ToString()
                                oIPI.Lines.UserFields.Fields.Item("U_BaseNum").Value = oRecordSet1(ss).Item("核料单号").ToString()
                                oIPI.Lines.UserFields.Fields.Item("U_BaseType").Value = "SJ_SCHL"

                                ' Only confirmed (DocStatus 'Y') allocations of this document,
                                ' line and item are attached; DocEntry and LineId are embedded as
                                ' bare numbers through CDbl, so both must be numeric.
                                Dim selExit As String =
                                    "select DistNumber as 批次编号,Quantity as 批次数量 from  SJ_BatchSelect where DocEntry=" & CDbl(oRecordSet1(ss).Item("核料单号")) &
                                    " and LineId=" & CDbl(oRecordSet1(ss).Item("核料单行号")) & " and ItemCode='" & Replace(CStr(oRecordSet1(ss).Item("物料编号")), "'", "''") & "'  " &
                                    " and DocType='SJ_SCHL' and Isnull(DocStatus,'N') = 'Y' "

                                Dim ExitRecordset() As DataRow = PublicClass.PublicFun.Get_DataRow(selExit, GlobalObject.Connection, "")
                                If ExitRecordset.Length > 0 Then
                                    Dim g As Integer
                                    ' Each allocated batch becomes one batch entry on the current
                                    ' issue line, and BatchNumbers.Add opens the next entry; a
                                    ' line with no allocations is sent without batch data.
                                    For g = 0 To ExitRecordset.Length - 1
                                        oIPI.Lines.BatchNumbers.AddmisionDate = Now
                                        oIPI.Lines.BatchNumbers.BatchNumber = ExitRecordset(g).Item("批次编号")
                                        oIPI.Lines.BatchNumbers.Quantity = ExitRecordset(g).Item("批次数量")
                                        oIPI.Lines.BatchNumbers.Add()
                                    Next
                                End If

                                ' Lines.Add moves on to a fresh line so the next loop pass fills a
                                ' new one rather than overwriting this one.
                                oIPI.Lines.Add()
                            Next

                            ' Add returns non-zero on failure; the DI error text is shown and no
                            ' flag is written to SJ_SCHL, so the guards above still let the user
                            ' retry.
                            If oIPI.Add() <> 0 Then
                                Dim errNum As Integer
                                Dim errMsg As String = ""
                                GlobalObject.SboCompany.GetLastError(errNum, errMsg)
                                GlobalObject.SboApplication.MessageBox("创建失败!  " & errMsg, 1, "Ok", "", "")
                                Exit Sub
                            Else
                                Dim sNewEntry As String = ""
                                ' GetNewObjectCode yields the key of the issue document just
                                ' added, which is stored in U_DNnum.
                                GlobalObject.SboCompany.GetNewObjectCode(sNewEntry)
                                ' The header is flagged only when the company is still connected;
                                ' it is disconnected first and the flags are written through the
                                ' plain SQL connection, not the DI API.
                                If GlobalObject.SboCompany.Connected = True Then
                                    GlobalObject.SboCompany.Disconnect()
                                    sSQL = "update[@SJ_SCHL] set U_Status='Y',U_DNnum='" + sNewEntry + "' where DocEntry= '" & Replace(Trim(oForm.Items.Item("DocEntry").specific.String), "'", "''") & "'"
                                    Dim oRecordSet() As DataRow = PublicClass.PublicFun.Get_DataRow(sSQL, GlobalObject.Connection, "")
                                    GlobalObject.SboApplication.MessageBox("一键发料创建成功！", 1, "Ok", "", "")
                                    GlobalObject.SboApplication.ActivateMenuItem("1304")
                                    BubbleEvent = False
                                    Exit Sub
                                End If
                            End If

                            ' Reached only when Add succeeded while the company was no longer
                            ' connected; the shared company object is then released.
                            GlobalObject.SboCompany = Nothing
                            GC.Collect()

                        ElseIf pVal.ItemUID = "Approve2" Then
                            If (oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE) Then
                                GlobalObject.SboApplication.SetStatusBarMessage("请在确定模式下执行此操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                BubbleEvent = False
                                Exit Sub
                            End If
                            oForm.Freeze(True)
                            ' Final approval is handed on only when LastAPPItem returns True, and
                            ' the line matrix is then disabled through App_ItemStatus.
                            If LastAPPItem(oForm) = True Then
                                PublicClass.PublicFun.App_LastAPPItem(GlobalObject.SboApplication, oForm, "@SJ_SCHL", GlobalObject.Connection)
                                App_ItemStatus(False, oForm)
                            End If
                            oForm.Freeze(False)

                        ElseIf pVal.ItemUID = "Approve" Then
                            If (oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE) Then
                                GlobalObject.SboApplication.SetStatusBarMessage("请在确定模式下执行此操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                BubbleEvent = False
                                Exit Sub
                            End If
                            ' Approve, APSend and REJ each require OK mode and pass the @SJ_SCHL
                            ' table to a PublicFun routine; afterwards the matrix is disabled, for
                            ' APSend only when the send reports success.
                            PublicClass.PublicFun.App_ApproveItem(GlobalObject.SboApplication, oForm, "@SJ_SCHL", GlobalObject.Connection, "")
                            App_ItemStatus(False, oForm)

                        ElseIf pVal.ItemUID = "APSend" Then
                            If (oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE) Then
                                GlobalObject.SboApplication.SetStatusBarMessage("请在确定模式下执行此操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                BubbleEvent = False
                                Exit Sub
                            End If
                            If PublicClass.PublicFun.APP_APSendItem(GlobalObject.SboApplication, oForm, "@SJ_SCHL", GlobalObject.Connection) = True Then
                                App_ItemStatus(False, oForm)
                            End If

                        ElseIf pVal.ItemUID = "REJ" Then
                            If (oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE) Then
                                GlobalObject.SboApplication.SetStatusBarMessage("请在确定模式下执行此操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                BubbleEvent = False
                                Exit Sub
                            End If
                            PublicClass.PublicFun.APP_REJItem(GlobalObject.SboApplication, oForm, "@SJ_SCHL", GlobalObject.Connection)
                            App_ItemStatus(False, oForm)
                        End If

                    ElseIf pVal.BeforeAction Then
                        If pVal.ItemUID = "1" Then
                            Try
                                ' Before button "1" is processed, focus moves to WL_XL; a failure
                                ' here is ignored and does not stop the save.
                                oForm.Items.Item("WL_XL").Specific.Active = True
                            Catch ex As Exception
                            End Try
                        End If

                        ' A new document with no visible matrix rows is refused and the event
                        ' cancelled, so no empty header is added.
                        If pVal.ItemUID = "1" And oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                            oMatrix = oForm.Items.Item("Mat").Specific
                            If oMatrix.VisualRowCount = 0 Then
                                GlobalObject.SboApplication.SetStatusBarMessage("不允许添加空数据!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If
                        End If
                    End If

                Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                    If pVal.ItemUID = "1" Then
                        ' After a successful add the form stays in add mode, and Set_FormData
                        ' clears it and restores the defaults for the next document.
                        If (pVal.BeforeAction = False AndAlso pVal.ActionSuccess = True AndAlso oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE) Then
                            Set_FormData(oForm)
                        End If
                    End If

                Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                    ' The matrix reference is fetched for every choose-from-list event, including
                    ' those raised by header fields.
                    oMatrix = oForm.Items.Item("Mat").Specific
                    If pVal.ItemUID = "CardCode" Then
                        If pVal.BeforeAction = True Then


                        Else
                            'Choose From List
                            Try
                                ' Each field is filled in its own Try, so failing to read one
                                ' value from the choice does not stop the other; index 0 takes the
                                ' first selected row.
                                oForm.Items.Item("CardCode").Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CardCode", 0)
                            Catch ex As Exception

                            End Try
                            Try
                                oForm.Items.Item("CardName").Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CardName", 0)
                            Catch ex As Exception

                            End Try

                        End If

                    ElseIf pVal.ItemUID = "Mat" And (pVal.ColUID = "ItemName" Or pVal.ColUID = "ItemCode") Then
                        If pVal.BeforeAction = False Then
                            'Choose From List
                            Try
                                ' ItemName and ItemCode are both set, whichever of the two columns
                                ' opened the list.
                                oMatrix.Columns.Item("ItemName").Cells.Item(pVal.Row).Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "ItemName", 0)
                            Catch ex As Exception

                            End Try
                            Try
                                oMatrix.Columns.Item("ItemCode").Cells.Item(pVal.Row).Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "ItemCode", 0)
                            Catch ex As Exception

                            End Try

                        End If

                    ElseIf pVal.ItemUID = "Mat" And pVal.ColUID = "WhsCode" Then
                        If pVal.BeforeAction = False Then
                            Try
                                oMatrix.Columns.Item("WhsCode").Cells.Item(pVal.Row).Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "WhsCode", 0)
                            Catch ex As Exception

                            End Try

                            Dim oRecordSet() As DataRow
                            Dim sSQL00 As String
                            sSQL00 = ""
                            ' The warehouse name is looked up separately from the chosen code;
                            ' when no row comes back, indexing row 0 throws inside the Try below
                            ' and the name cell keeps its old value.
                            sSQL00 = "select WhsName from OWHS where WhsCode='" & Replace(CStr(PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "WhsCode", 0)), "'", "''") & "'"
                            oRecordSet = PublicClass.PublicFun.Get_DataRow(sSQL00, GlobalObject.Connection, "")

                            Try
                                oMatrix.Columns.Item("WhsName").Cells.Item(pVal.Row).Specific.string = oRecordSet(0)(0)
                            Catch ex As Exception

                            End Try

                        End If
                    End If

                ' These event types are accepted and left without handling.
                Case SAPbouiCOM.BoEventTypes.et_VALIDATE
                Case SAPbouiCOM.BoEventTypes.et_GOT_FOCUS
                Case SAPbouiCOM.BoEventTypes.et_KEY_DOWN
                Case SAPbouiCOM.BoEventTypes.et_LOST_FOCUS
                Case SAPbouiCOM.BoEventTypes.et_COMBO_SELECT

            End Select
        Catch ex As Exception
            ' Any exception from the branches above is shown in full in the status bar instead of
            ' leaving the event handler.
            GlobalObject.SboApplication.SetStatusBarMessage(ex.ToString(), SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        ' Menu events carry no form UID, so every branch acts on whichever form is active.
        oForm = GlobalObject.SboApplication.Forms.ActiveForm
        Try
            ' After menus 1288 to 1291, both 1281 and 1282 are enabled again and the form returns
            ' to pane 1.
            If (pVal.MenuUID = "1288" OrElse pVal.MenuUID = "1289" OrElse pVal.MenuUID = "1290" OrElse pVal.MenuUID = "1291") And pVal.BeforeAction = False Then
                oForm.EnableMenu("1282", True)
                oForm.EnableMenu("1281", True)
                oForm.PaneLevel = 1
            ElseIf pVal.MenuUID = "1282" And pVal.BeforeAction = False Then
                ' Menus 1282 and 1281 each disable themselves and enable the other; choosing 1282
                ' also resets the form through Set_FormData.
                oForm.EnableMenu("1282", False)
                oForm.EnableMenu("1281", True)
                Set_FormData(oForm)
            ElseIf pVal.MenuUID = "1284" And pVal.BeforeAction = True Then
                Dim Code As String = ""
                ' For menu 1284 only an inner event may go on: one raised directly is cancelled
                ' here, and one arriving outside OK mode is cancelled with a message.
                If pVal.InnerEvent = False Then
                    BubbleEvent = False
                End If
                If pVal.BeforeAction = True Then
                    If (oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE) Then
                        GlobalObject.SboApplication.SetStatusBarMessage("请在确定模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        BubbleEvent = False
                        Exit Sub
                    End If
                End If

            ElseIf pVal.MenuUID = "1281" And pVal.BeforeAction = False Then
                oForm.EnableMenu("1282", True)
                oForm.EnableMenu("1281", False)
            ElseIf pVal.MenuUID = "1292" And pVal.BeforeAction = False Then
                oForm = GlobalObject.SboApplication.Forms.ActiveForm
                PublicClass.PublicFun.Menu_Add_MatrixRow("@SJ_SCHL1", "Mat", oForm, "ItemCode", "")
            ElseIf pVal.MenuUID = "1293" Then
                If pVal.BeforeAction = False Then
                    ' Outside add mode, after a row is deleted, the save button is pressed in code
                    ' so the deletion is written at once.
                    If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then oForm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                ElseIf pVal.BeforeAction = True Then
                    ' Row deletion asks for confirmation in the user's language, and No cancels
                    ' the delete; for a saved document the form is put into update mode first so
                    ' it has pending changes to save.
                    If PublicClass.PublicFun.Set_MsgBox(GlobalObject.SboApplication, GlobalObject.SBOLanguage, "确认要删除该行?", "Do you want to delete this record?", "是", "否", "Yes", "No") = True Then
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
            GlobalObject.SboApplication.SetStatusBarMessage(ex.ToString(), SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub
    Public Sub RightClickEvent(ByRef eventInfo As SAPbouiCOM.ContextMenuInfo, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
    End Sub
    ''' <summary>
    ''' Makes sure the lines data source exists, copies the matrix into it and records the final
    ''' approval step through Last_Approve, keyed by form type, DocNum and the system user.
    ''' </summary>
    Private Function LastAPPItem(ByVal oForm As SAPbouiCOM.Form) As Boolean
        Dim sSql As String = ""
        Dim sSql1 As String = ""
        LastAPPItem = True  '先將執行結果設定為True
        oForm.Freeze(True)
        Dim oMat As SAPbouiCOM.Matrix
        Dim oDBSrc_Line As SAPbouiCOM.DBDataSource

        oMat = oForm.Items.Item("Mat").Specific
        ' Item throws when the form has no @SJ_OISE1 data source, and the Catch then adds it.
        Try
            oDBSrc_Line = oForm.DataSources.DBDataSources.Item("@SJ_OISE1")
        Catch ex As Exception
            oDBSrc_Line = oForm.DataSources.DBDataSources.Add("@SJ_OISE1")
        End Try
        ' Flushing copies edited matrix cells into their data sources before the approval is
        ' recorded.
        oMat.FlushToDataSource()
        PublicClass.PublicFun.Last_Approve(oForm.TypeEx, oForm.Items.Item("DocNum").Specific.string, GlobalObject.sSysUserName, sSql, GlobalObject.Connection)
        oForm.Freeze(False)

        ' The result is never set to False in this function, so callers see True whenever no
        ' exception escapes.
        LastAPPItem = LastAPPItem
    End Function
    ''' <summary>
    ''' Resets the form for a new entry: clears the line matrix, seeds the last row, returns to pane
    ''' 1 and fills the default header values.
    ''' </summary>
    Private Sub Set_FormData(ByVal oForm As SAPbouiCOM.Form)
        Dim sDate As String = PublicClass.PublicFun.Get_NowDate(GlobalObject.Connection)
        Dim sUserName As String = GlobalObject.SboApplication.Company.UserName
        Dim oMat As SAPbouiCOM.Matrix
        oMat = oForm.Items.Item("Mat").Specific
        Try
            oForm.Freeze(True)
            PublicClass.PublicFun.Menu_Add_MatrixRest("@SJ_SCHL1", "Mat", oForm)
            Try
                ' VirSplit on the last visible row is set to "0"; matrix rows count from 1, and
                ' any error here, such as a matrix with no rows, is ignored.
                oMat.Columns.Item("VirSplit").Cells.Item(oMat.VisualRowCount).Specific.String = "0"
            Catch ex As Exception

            End Try
            ' Clicking F1 in code raises the click event, which ItemEvent turns into pane level 1.
            oForm.Items.Item("F1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
            oForm.Items.Item("Status").Specific.ExpandType = SAPbouiCOM.BoExpandType.et_DescriptionOnly
            ' The document date is read through Get_NowDate on the shared connection, and User is
            ' the current company user name.
            oForm.Items.Item("DocDate").Specific.String = sDate
            oForm.Items.Item("User").Specific.String = sUserName
            oForm.Visible = True
        Catch ex As Exception
        Finally
            ' An error in any step above is swallowed, but Finally still unfreezes the form.
            oForm.Freeze(False)
        End Try

    End Sub
    Public Sub LayoutKeyInfo(ByRef BOInfo As SAPbouiCOM.LayoutKeyInfo, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        oForm = GlobalObject.SboApplication.Forms.ActiveForm
        ' The active form's trimmed DocNum becomes the layout key used for printing.
        BOInfo.LayoutKey = Trim(oForm.Items.Item("DocNum").Specific.string)
    End Sub
    Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, ByVal docFormXml As String, ByVal bModule As Boolean)
        Dim oXmlDoc = New System.Xml.XmlDocument
        Dim oForm As SAPbouiCOM.Form

        If pVal.BeforeAction = True Then
            ' Runs only before the menu action: builds the form from the embedded XML resource
            ' named by docFormXml, then sets its modes by the user's rights.
            oForm = PublicClass.PublicFun.FormCreate(GlobalObject.SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(docFormXml), GlobalObject.FormCount, "")
            ' Superusers and users whose SJ_SCHL right is "F" get every mode and a form ready for
            ' a new entry; any other user gets a form in OK mode that supports only view and find.
            If PublicClass.PublicFun.Check_IsSuperUser(GlobalObject.SboApplication.Company.UserName, GlobalObject.Connection) = False Then
                If PublicClass.PublicFun.Get_FormRight("SJ_SCHL", GlobalObject.SboApplication.Company.UserName, GlobalObject.Connection) = "F" Then
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_All
                    Set_FormData(oForm)
                Else
                    oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_View
                    oForm.SupportedModes += SAPbouiCOM.BoAutoFormMode.afm_Find
                End If
            Else
                Set_FormData(oForm)
            End If
            ' The report type is set for every user before the form is shown.
            oForm.ReportType = "A008"
            oForm.Visible = True
        End If

    End Sub


    Private Sub App_ItemStatus(ByVal bBoolean As Boolean, ByVal oForm As SAPbouiCOM.Form)
        oForm.Freeze(True)

        ' Focus is moved to WL_XL by a click before the matrix's Enabled flag changes, so the
        ' matrix is not the focused item at that moment.
        oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
        oForm.Items.Item("Mat").Enabled = bBoolean
        oForm.Freeze(False)
        Dim oCombo As SAPbouiCOM.ComboBox

    End Sub
    Private Sub SetItemStatus(ByVal bBoolean As Boolean, ByVal oForm As SAPbouiCOM.Form)
        Dim bEditable As Boolean
        ' The matrix is enabled only when App_Approve_SetItemStatus reports that the system user
        ' may edit this form, and disabled otherwise.
        bEditable = PublicClass.PublicFun.App_Approve_SetItemStatus(GlobalObject.sSysUserName, oForm, GlobalObject.Connection)
        If bEditable = True Then
            App_ItemStatus(True, oForm)
        Else
            App_ItemStatus(False, oForm)
        End If
    End Sub
    Public Sub FormDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        Dim sSQL As String
        If BusinessObjectInfo.BeforeAction = False Then
            oForm = GlobalObject.SboApplication.Forms.Item(BusinessObjectInfo.FormUID)
            If oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Or oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE Then

            End If
        End If
    End Sub
End Class
End Namespace
