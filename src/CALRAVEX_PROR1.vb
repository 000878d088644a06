' Lets the user pick production-order data in a chooser form and copy it into the lines of the
' form that opened it, whose line source is @SJ_PROR1 and header source is @SJ_PROR. The shared
' sDocType selects the mode. Modes A and B list component lines of released production orders, and
' mode D lists released orders that still have quantity left to complete. Clicking DataLoad runs a
' filtered query into the grid. Clicking Select re-queries the chosen grid rows, writes them into
' the parent's line data source, reloads its matrix and closes the chooser. The parent is found
' through Module_FormModuleHas, and closing the chooser removes its entries from that table and
' from Form_ModuleHas.
Imports System.Data
Namespace MMS
Public Class CALRAVEX_PROR1
    Inherits MMS.BaseForm
    ''' <summary>
    ''' Shared fields, so each holds one value for all instances of this class.
    ''' </summary>
    Public Shared WsType As String
    Public Shared TransType As String
    ''' <summary>
    ''' Clicks are handled only after the action and form close only before it; every other event
    ''' type falls through. Any exception that escapes a branch is shown in full on the status bar
    ''' and is not rethrown.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.Item(FormUID)
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_CLICK '1
                    If pVal.ItemUID = "Select" And Not pVal.BeforeAction Then
                        Dim oGrid As SAPbouiCOM.Grid
                        Dim sSelectSql As String
                        Dim rows As SAPbouiCOM.SelectedRows
                        Dim selectpoItem As DataRow()
                        Dim i, k As Integer
                        Dim DocEntryStr As String = "("
                        Dim smForm As SAPbouiCOM.Form
                        Dim Matrix1 As SAPbouiCOM.Matrix
                        Dim ht As New Hashtable
                        Dim oDBDLine, oDBDHead As SAPbouiCOM.DBDataSource
                        Dim ExistRow As Boolean = False
                        ' The chooser's UID maps to the UID of the form that opened it. That
                        ' parent holds the matrix Mat and both data sources that are filled below.
                        smForm = SboApplication.Forms.Item(Module_FormModuleHas(pVal.FormUID))
                        Matrix1 = DirectCast(smForm.Items.Item("Mat").Specific, SAPbouiCOM.Matrix)
                        oDBDLine = smForm.DataSources.DBDataSources.Item("@SJ_PROR1")
                        oDBDHead = smForm.DataSources.DBDataSources.Item("@SJ_PROR")
                        ' When RowAdd is checked, the selection is appended to the existing lines.
                        ' Otherwise the line source is cleared before writing.
                        ExistRow = oForm.Items.Item("RowAdd").Specific.Checked
                        oGrid = oForm.Items.Item("Grid").Specific
                        ' SelectedRows gives grid row positions. GetDataTableRowIndex below
                        ' converts each one to a data-table row, so a sorted grid still reads the
                        ' right record.
                        rows = oGrid.Rows.SelectedRows
                        If sDocType = "A" Or sDocType = "B" Then
                            If rows.Count > 0 Then               '判断行数是否大于零
                                If ExistRow = True Then
                                    For k = 0 To oDBDLine.Size - 1
                                        If Not Trim(oDBDLine.GetValue("U_ProDocNo", k)) = "" AndAlso Not Trim(oDBDLine.GetValue("U_ProLine", k)) = "" Then
                                            If ht.ContainsKey(Trim(oDBDLine.GetValue("U_ProDocNo", k)) & "*" & Trim(oDBDLine.GetValue("U_ProLine", k))) Then
                                                Continue For
                                            Else
                                                ht.Add(Trim(oDBDLine.GetValue("U_ProDocNo", k)) & "*" & Trim(oDBDLine.GetValue("U_ProLine", k)), 1)
                                            End If
                                        End If
                                    Next
                                    For i = 0 To rows.Count - 1
                                        ' If any selected row is already on the parent, the whole
                                        ' selection stops before anything is written and the
                                        ' chooser stays open.
                                        If ht.ContainsKey(Trim(oGrid.DataTable.GetValue("订单编号", oGrid.GetDataTableRowIndex(rows.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))) & "*" & Trim(oGrid.DataTable.GetValue("行号", oGrid.GetDataTableRowIndex(rows.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder))))) Then
                                            SboApplication.SetStatusBarMessage("生产订单 [" & Trim(oGrid.DataTable.GetValue("订单编号", oGrid.GetDataTableRowIndex(rows.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))) & "] 行 [" & Trim(oGrid.DataTable.GetValue("行号", oGrid.GetDataTableRowIndex(rows.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))) & "]已经选择，不允许重复选择!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                            BubbleEvent = False
                                            Exit Sub
                                        Else
                                            ' Appends the key in quotes with a trailing comma, so
                                            ' rows 15*2 and 15*3 build ('15*2','15*3',.
                                            DocEntryStr &= "'" & oGrid.DataTable.GetValue("订单编号", oGrid.GetDataTableRowIndex(rows.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder))) & "*" & oGrid.DataTable.GetValue("行号", oGrid.GetDataTableRowIndex(rows.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder))) & "',"

                                        End If
                                    Next
                                Else
                                    For i = 0 To rows.Count - 1
                                        DocEntryStr &= "'" & oGrid.DataTable.GetValue("订单编号", oGrid.GetDataTableRowIndex(rows.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder))) & "*" & oGrid.DataTable.GetValue("行号", oGrid.GetDataTableRowIndex(rows.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder))) & "',"
                                    Next
                                End If
                                ' Closing with an empty literal makes the trailing comma valid,
                                ' giving ('15*2','15*3',''). The key list has at least one entry
                                ' because rows.Count is above zero.
                                DocEntryStr &= "'')"
                                ' Re-reads only released (Status R) orders of type P or S, stock
                                ' items and manually issued lines. Each line is matched by
                                ' DocEntry and LineNum cast to text and joined with *, the same
                                ' form as the keys built above. The from and to warehouses come
                                ' from the item master, not from the order line.
                                sSelectSql = "select t0.DocEntry as [订单编号], 
		t1.LineNum  as [行号], 
		t1.ItemCode as [物料编码], 
		t2.ItemName as [物料描述], 
		isnull(t2.U_ItemGG,'') 规格型号, 
		t2.U_OldCode as [参考编号], 
		t1.PlannedQty as [计划数量], 
		t1.U_AppQty  [已领\申请数量], 
		isnull(t1.IssuedQty,0)  [已发数量], 
		t2.U_PrdWhsCode  as [从仓库],t10.WhsName as [从仓库名称],  
		t2.DfltWH  as [到仓库],t11.WhsName as [到仓库名称]   
from OWOR t0 
	inner join WOR1 t1 on t0.DocEntry = t1.DocEntry  
	inner join OITM t2 on t2.ItemCode = t1.ItemCode 
	left join OWHS t10 on t2.U_PrdWhsCode=t10.WhsCode  
	left join OWHS t11 on t2.DfltWH  = t11.WhsCode   
where (t0.Type = 'P' OR t0.Type = 'S' )  and t2.InvntItem = 'Y'  and t0.Status  ='R' and T1.IssueType = 'M' 
                                    and (CAST(T0.DocEntry AS Nvarchar(30))  + '*' + CAST(t1.LineNum  AS Nvarchar(30))) IN" & DocEntryStr & ""

                                ' Get_DataRow returns the result as a DataRow array, and its
                                ' length decides whether anything is written.
                                selectpoItem = PublicClass.PublicFun.Get_DataRow(sSelectSql, Connection, "")

                                smForm = SboApplication.Forms.Item(Module_FormModuleHas(pVal.FormUID))
                                Matrix1 = DirectCast(smForm.Items.Item("Mat").Specific, SAPbouiCOM.Matrix)
                                i = 0

                                Dim quantity As Double = 0
                                oDBDLine = smForm.DataSources.DBDataSources.Item("@SJ_PROR1")
                                oDBDHead = smForm.DataSources.DBDataSources.Item("@SJ_PROR")
                                Try
                                    If (selectpoItem.Length > 0) Then
                                        If Not ExistRow Then
                                            oDBDLine.Clear()
                                        End If

                                        For i = 0 To selectpoItem.Length - 1
                                            ' A new record is added only when the source is empty
                                            ' or its last record already has an order number. A
                                            ' trailing blank record is filled instead, so every
                                            ' write goes to the last index.
                                            If oDBDLine.Size = 0 OrElse (oDBDLine.Size > 0 AndAlso oDBDLine.GetValue("U_ProDocNo", oDBDLine.Size - 1) <> "") Then
                                                oDBDLine.InsertRecord(oDBDLine.Size)
                                            End If
                                            oDBDLine.SetValue("U_ProDocNo", oDBDLine.Size - 1, selectpoItem(i)("订单编号"))
                                            oDBDLine.SetValue("U_ProLine", oDBDLine.Size - 1, selectpoItem(i)("行号"))
                                            oDBDLine.SetValue("U_WhsCode", oDBDLine.Size - 1, selectpoItem(i)("从仓库").ToString())
                                            oDBDLine.SetValue("U_WhsName", oDBDLine.Size - 1, selectpoItem(i)("从仓库名称").ToString())
                                            ' Mode A copies the issued quantity and mode B copies
                                            ' the applied quantity into the line.
                                            If sDocType = "A" Then
                                                oDBDLine.SetValue("U_Quantity", oDBDLine.Size - 1, selectpoItem(i)("已发数量"))
                                            ElseIf sDocType = "B" Then
                                                oDBDLine.SetValue("U_Quantity", oDBDLine.Size - 1, selectpoItem(i)("已领\申请数量"))
                                            End If
                                            oDBDLine.SetValue("U_ItemCode", oDBDLine.Size - 1, selectpoItem(i)("物料编码"))
                                            oDBDLine.SetValue("U_ItemName", oDBDLine.Size - 1, selectpoItem(i)("物料描述"))
                                            oDBDLine.SetValue("U_ItemGG", oDBDLine.Size - 1, selectpoItem(i)("规格型号"))
                                            oDBDLine.SetValue("U_TWhsCode", oDBDLine.Size - 1, selectpoItem(i)("到仓库").ToString())
                                            oDBDLine.SetValue("U_TWhsName", oDBDLine.Size - 1, selectpoItem(i)("到仓库名称").ToString())
                                        Next

                                        ' Renumbers VisOrder from 1 over every record, old and
                                        ' new; for example, three records get 1, 2 and 3. The
                                        ' matrix is reloaded from the source only after this step.
                                        For m As Integer = 0 To oDBDLine.Size - 1
                                            oDBDLine.SetValue("VisOrder", m, m + 1)
                                        Next
                                        Matrix1.LoadFromDataSource()
                                        ' The header source has a single row, index 0, and it
                                        ' receives the remark.
                                        oDBDHead.SetValue("U_Remark", 0, "基于 生产订单.")

                                    End If
                                Catch ex As Exception
                                    ' A failed load cancels the event and returns before the
                                    ' chooser is closed, so the user can try again.
                                    SboApplication.SetStatusBarMessage("数据加载失败! - " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                    BubbleEvent = False
                                    Exit Sub
                                End Try
                                ' This runs after a successful write and also when the query
                                ' matched no rows, so an empty result closes the chooser with no
                                ' message.
                                oForm.Close()
                            ElseIf rows.Count = 0 Then
                                ' Nothing was selected, so the chooser stays open.
                                SboApplication.SetStatusBarMessage("请选择数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            End If
                        End If
                        ' Mode D keys on the order DocEntry alone and does no duplicate check,
                        ' even when appending.
                        If sDocType = "D" Then
                            If rows.Count > 0 Then '判断行数是否大于零
                                For i = 0 To rows.Count - 1
                                    DocEntryStr &= "'" & oGrid.DataTable.GetValue("生产订单", oGrid.GetDataTableRowIndex(rows.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder))) & "',"
                                Next
                                DocEntryStr &= "'')"

                                ' Takes only released orders of type P or S for stock items that
                                ' still have open quantity, PlannedQty minus CmpltQty; for
                                ' example, planned 100 and completed 40 gives 60. The batch is the
                                ' U_CardSO of the linked sales order line, falling back to the
                                ' order's U_Batch and then to empty.
                                sSelectSql = "select t1.DocEntry 生产订单,t1.PostDate 订单日期,t1.DueDate 到期日期,t1.SupplCode 流程单号,t1.ItemCode 产品代码 
                                    ,t2.ItemName 物料描述 ,t2.U_ItemGG 规格,Isnull(t4.U_CardSO, Isnull(t1.U_Batch,''))  [批次号], t1.PlannedQty 计划数量,t1.CmpltQty 已完工数量, t1.PlannedQty-t1.CmpltQty 可入库数量,t1.U_Batch 入库批次
                                    ,t1.Warehouse 入库仓库,t3.WhsName 仓库名称
                                    from OWOR t1 left join OITM t2 on t1.ItemCode = t2.ItemCode 
	                                    left join OWHS t3 on t1.Warehouse = t3.WhsCode 
                                        left join RDR1 t4 on t1.U_NumAtCard =cast(t4.DocEntry as nvarchar(30)) and t1.U_ORLN = t4.LineNum 
                                     where (t1.Type = 'P' OR t1.Type = 'S' )  and t2.InvntItem = 'Y' and t1.Status = 'R'  
                                        and t1.PlannedQty-t1.CmpltQty  > 0  and  t1.DocEntry IN" & DocEntryStr & ""

                                selectpoItem = PublicClass.PublicFun.Get_DataRow(sSelectSql, Connection, "")

                                smForm = SboApplication.Forms.Item(Module_FormModuleHas(pVal.FormUID))
                                Matrix1 = DirectCast(smForm.Items.Item("Mat").Specific, SAPbouiCOM.Matrix)
                                i = 0

                                Dim quantity As Double = 0
                                oDBDLine = smForm.DataSources.DBDataSources.Item("@SJ_PROR1")
                                oDBDHead = smForm.DataSources.DBDataSources.Item("@SJ_PROR")
                                Try
                                    If (selectpoItem.Length > 0) Then
                                        If Not ExistRow Then
                                            oDBDLine.Clear()
                                        End If

                                        For i = 0 To selectpoItem.Length - 1
                                            ' Same rule as the A/B branch: a trailing blank record
                                            ' is reused and the others are appended.
                                            If oDBDLine.Size = 0 OrElse (oDBDLine.Size > 0 AndAlso oDBDLine.GetValue("U_ProDocNo", oDBDLine.Size - 1) <> "") Then
                                                oDBDLine.InsertRecord(oDBDLine.Size)
                                            End If
                                            oDBDLine.SetValue("U_ProDocNo", oDBDLine.Size - 1, selectpoItem(i)("生产订单"))
                                            oDBDLine.SetValue("U_BatchNum", oDBDLine.Size - 1, selectpoItem(i)("批次号"))
                                            ' The open quantity becomes the line quantity. The
                                            ' from-warehouse fields are not written in this mode,
                                            ' only the order's receiving warehouse.
                                            oDBDLine.SetValue("U_Quantity", oDBDLine.Size - 1, selectpoItem(i)("可入库数量"))
                                            oDBDLine.SetValue("U_ItemCode", oDBDLine.Size - 1, selectpoItem(i)("产品代码"))
                                            oDBDLine.SetValue("U_ItemName", oDBDLine.Size - 1, selectpoItem(i)("物料描述"))
                                            oDBDLine.SetValue("U_ItemGG", oDBDLine.Size - 1, selectpoItem(i)("规格"))
                                            oDBDLine.SetValue("U_TWhsCode", oDBDLine.Size - 1, selectpoItem(i)("入库仓库"))
                                            oDBDLine.SetValue("U_TWhsName", oDBDLine.Size - 1, selectpoItem(i)("仓库名称"))

                                        Next

                                        For m As Integer = 0 To oDBDLine.Size - 1
                                            oDBDLine.SetValue("VisOrder", m, m + 1)
                                        Next
                                        Matrix1.LoadFromDataSource()
                                        oDBDHead.SetValue("U_Remark", 0, "基于 生产订单.")

                                    End If
                                Catch ex As Exception
                                    SboApplication.SetStatusBarMessage("数据加载失败! - " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                    BubbleEvent = False
                                    Exit Sub
                                End Try
                                ' Closes after a write or an empty result, as in the A/B branch.
                                oForm.Close()
                            ElseIf rows.Count = 0 Then
                                SboApplication.SetStatusBarMessage("请选择数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            End If
                        End If
                    ElseIf pVal.ItemUID = "DataLoad" And Not pVal.BeforeAction Then
                        Dim sSelectSql As String
                        Dim oGrid As SAPbouiCOM.Grid
                        Dim oRecordSet As SAPbouiCOM.DataTable
                        Dim Addstr As String = ""
                        Dim Wherestr As String = ""
                        Dim selectpoItem As DataRow()
                        ' The DocKey, ItemCode and CardSo fields become filters, and an empty
                        ' field adds no condition.
                        Dim DocEntry As String = Trim(oForm.Items.Item("DocKey").Specific.String)
                        Dim ItemCode As String = Trim(oForm.Items.Item("ItemCode").Specific.String)
                        Dim CardSo As String = Trim(oForm.Items.Item("CardSo").Specific.String)
                        If sDocType = "A" Or sDocType = "B" Then
                            If ItemCode <> "" Then
                                ' The ItemCode text is matched as a substring of the item's
                                ' U_ItemGG. Single quotes are doubled to stay inside the SQL
                                ' literal, so ab'c becomes 'ab''c'.
                                Wherestr = " and  t2.U_ItemGG like '%" & Replace(ItemCode, "'", "''") & "%'"
                            End If

                            ' Mode A lists only lines with issued quantity above zero, and mode B
                            ' only lines with applied quantity above zero.
                            If sDocType = "A" Then
                                Wherestr &= "  and isnull(IssuedQty,0) > 0  "
                            ElseIf sDocType = "B" Then
                                Wherestr &= "  and isnull(t1.U_AppQty,0) > 0  "
                            End If

                            If DocEntry <> "" Then
                                ' The order number is compared as an exact value, not as a
                                ' substring.
                                Wherestr &= " and  T0.DocEntry = '" & Replace(DocEntry, "'", "''") & "'"
                            End If

                            If CardSo <> "" Then
                                ' Matches a substring of the linked sales order line's U_CardSO.
                                ' An order with no linked line counts as empty, so it fails any
                                ' non-empty filter.
                                Wherestr &= " and  Isnull(t11.U_CardSO,'') like '%" & Replace(CardSo, "'", "''") & "%'"
                            End If

                            ' The inner join to OITW keeps only lines whose item has a stock
                            ' record in the line's warehouse, and that record supplies the OnHand
                            ' column. Results list the newest orders first, then go by line.
                            sSelectSql = "select t0.DocEntry as [订单编号], Isnull(t11.U_CardSO,'') 客户订单号,
		t1.LineNum  as [行号], 
		t1.ItemCode as [物料编码], 
		t2.ItemName as [物料描述], 
		isnull(t2.U_ItemGG,'') 规格型号, 
		t2.U_OldCode as [参考编号], 
		t3.Name as [负责人], 
		t1.PlannedQty as [计划数量], 
		t1.U_AppQty  [已领\申请数量], 
		isnull(t1.IssuedQty,0)  [已发数量], 
		t1.wareHouse as [仓库], 
		t10.WhsName as [仓库名称], 
		t5.OnHand as [存货量], 
		t6.Name as [一级分类],  
		t7.Name as [二级分类],  
		t8.Name as [三级分类],  
		t9.Name as [参考分类]  
from OWOR t0 
	inner join WOR1 t1 on t0.DocEntry = t1.DocEntry  
	inner join OITM t2 on t2.ItemCode = t1.ItemCode 
	left join [@SJ_ITPC] t3 on t3.Code = t2.U_ItpcCode 
	left join OUSR t4 on t4.USERID = t0.UserSign  
	inner join OITW t5 on t5.itemcode = t1.ItemCode and t5.WhsCode = t1.wareHouse
	left join [@SJ_ICCA] t6 on t6.Code = t2.U_CateA 
	left join [@SJ_ICCA] t7 on t7.Code = t2.U_CateB  
	left join [@SJ_ICCA] t8 on t8.Code = t2.U_CateC   
	left join [@SJ_BACT] t9 on t9.Code = t2.U_CardClas  
	left join OWHS t10 on t1.wareHouse=t10.WhsCode  
	left join RDR1 t11 on t0.U_NumAtCard =cast(t11.DocEntry as nvarchar(30)) and t0.U_ORLN = t11.LineNum  
where (t0.Type = 'P' OR t0.Type = 'S' )  and t2.InvntItem = 'Y' and t0.Status = 'R'  
                                        and T1.IssueType = 'M'  --and isnull(t1.IssuedQty,0) > 0 
                                            " & Wherestr & "
order by t0.DocEntry desc,t1.LineNum"

                            ' The query runs here only to test for rows. It runs again through the
                            ' form's data table to fill the grid.
                            selectpoItem = PublicClass.PublicFun.Get_DataRow(sSelectSql, Connection, "")
                            If selectpoItem.Length > 0 Then
                                ' Freezing stops the form from redrawing while the grid is rebound
                                ' and its columns are changed.
                                oForm.Freeze(True)
                                oGrid = oForm.Items.Item("Grid").Specific
                                oRecordSet = oForm.DataSources.DataTables.Item("DataTable")
                                oForm.DataSources.DataTables.Item(0).ExecuteQuery(sSelectSql)
                                oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")

                                ' Every column becomes sortable. The Select handler maps grid rows
                                ' back to data-table rows, so a sorted view still selects
                                ' correctly.
                                For i As Integer = 0 To oGrid.Columns.Count - 1
                                    oGrid.Columns.Item(i).TitleObject.Sortable = True
                                Next
                                ' Link arrows open the production order, item and warehouse
                                ' records, which are SAP Business One object types 202, 4 and 64.
                                CObj(oGrid.Columns.Item("订单编号")).LinkedObjectType = "202"
                                CObj(oGrid.Columns.Item("物料编码")).LinkedObjectType = "4"
                                CObj(oGrid.Columns.Item("仓库")).LinkedObjectType = "64"
                                oForm.Freeze(False)
                            Else
                                SboApplication.SetStatusBarMessage("未找到数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                oGrid = oForm.Items.Item("Grid").Specific
                                oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                                ' Clearing the bound table removes rows left over from an earlier
                                ' search.
                                oGrid.DataTable.Clear()
                            End If
                        ElseIf sDocType = "D" Then
                            If DocEntry <> "" Then
                                ' Mode D filters on the order itself, t1, and applies no customer
                                ' order or quantity-type filter.
                                Wherestr = " and  T1.DocEntry = '" & Replace(DocEntry, "'", "''") & "'"
                            End If
                            If ItemCode <> "" Then
                                Wherestr &= " and  t2.U_ItemGG like '%" & Replace(ItemCode, "'", "''") & "%'"
                            End If

                            ' Unlike the A/B query there is no stock join, so orders are listed
                            ' whatever their on-hand quantity. Only orders with open quantity
                            ' above zero appear, newest first.
                            sSelectSql = "select t1.DocEntry 生产订单,t1.PostDate 订单日期,t1.DueDate 到期日期,t1.SupplCode 流程单号,t1.ItemCode 产品代码 
                                    ,t2.U_ItemGG 规格,t1.PlannedQty 计划数量,t1.CmpltQty 已完工数量, t1.PlannedQty-t1.CmpltQty 可入库数量,Isnull(t4.U_CardSO, Isnull(t1.U_Batch,''))  入库批次
                                    ,t1.Warehouse 入库仓库,t3.WhsName 仓库名称
                                    from OWOR t1 left join OITM t2 on t1.ItemCode = t2.ItemCode 
	                                    left join OWHS t3 on t1.Warehouse = t3.WhsCode 
                                        left join RDR1 t4 on t1.U_NumAtCard =cast(t4.DocEntry as nvarchar(30)) and t1.U_ORLN = t4.LineNum 
                              where (t1.Type = 'P' OR t1.Type = 'S' )  and t2.InvntItem = 'Y' and t1.Status = 'R'  
                                        and t1.PlannedQty-t1.CmpltQty  > 0  " & Wherestr & "
                                 order by t1.DocEntry desc "

                            selectpoItem = PublicClass.PublicFun.Get_DataRow(sSelectSql, Connection, "")
                            If selectpoItem.Length > 0 Then
                                oForm.Freeze(True)
                                oGrid = oForm.Items.Item("Grid").Specific
                                oRecordSet = oForm.DataSources.DataTables.Item("DataTable")
                                oForm.DataSources.DataTables.Item(0).ExecuteQuery(sSelectSql)
                                oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")

                                For i As Integer = 0 To oGrid.Columns.Count - 1
                                    oGrid.Columns.Item(i).TitleObject.Sortable = True
                                Next
                                CObj(oGrid.Columns.Item("生产订单")).LinkedObjectType = "202"
                                CObj(oGrid.Columns.Item("产品代码")).LinkedObjectType = "4"
                                CObj(oGrid.Columns.Item("入库仓库")).LinkedObjectType = "64"
                                oForm.Freeze(False)
                            Else
                                ' No match clears the grid in the same way as the A/B branch.
                                SboApplication.SetStatusBarMessage("未找到数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                oGrid = oForm.Items.Item("Grid").Specific
                                oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                                oGrid.DataTable.Clear()
                            End If
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    If pVal.BeforeAction Then
                        If Module_FormModuleHas.ContainsKey(pVal.FormUID) Then
                            ' The Form_ModuleHas entry is keyed by the parent's UID, so it is
                            ' removed while the mapping still exists to supply that key.
                            Form_ModuleHas.Remove(Module_FormModuleHas(pVal.FormUID).ToString())
                            Module_FormModuleHas.Remove(pVal.FormUID)
                        End If
                    End If
            End Select
        Catch ex As Exception
            SboApplication.SetStatusBarMessage(ex.ToString(), SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' The form does no menu handling.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
    End Sub
End Class
End Namespace
