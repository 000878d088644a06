' Lets the user pick demand lines from several planning sources and copy them into the line matrix
' of the form that opened this one. A click on DataLoad fills the grid with open lines of the
' chosen document type. A click on Select groups the selected grid rows by their 数据源 label and
' re-reads those lines from the database. It then writes them into the opener's "@SJ_MMS800L" data
' source and closes this form. The Module_FormModuleHas map links this form's UID to its opener;
' the Select handler reads it and the close handler removes the entry.
Imports SAPbobsCOM
Imports SAPbouiCOM
Namespace MMS
Public Class MRP_LPURA
    Inherits BaseForm
    ''' <summary>
    ''' Holds the same user-table name that the Select handler opens as the receiving form's DB data
    ''' source.
    ''' </summary>
    Dim sTable As String
    Sub New()
        sTable = "@SJ_MMS800L"
    End Sub

    ''' <summary>
    ''' Handles grid link presses, the Select and DataLoad buttons, and cleanup before the form
    ''' closes; any exception is shown on the status bar rather than passed on.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        oForm = SboApplication.Forms.Item(FormUID)
        Try
            Select Case pVal.EventType
                ' Link arrows exist only on the grid columns whose LinkedObjectType is set after
                ' DataLoad (work order, sales order, item).
                Case BoEventTypes.et_MATRIX_LINK_PRESSED
                    Dim oGrid As Grid = oForm.Items.Item("Grid").Specific
                    If Not pVal.BeforeAction Then
                        ' The target object type comes from the clicked column and the key from
                        ' the same cell; the visual row is mapped through GetDataTableRowIndex so
                        ' the link still works after the grid has been re-sorted.
                        SysInit.LinkForm_Create.LinkForm_Create(oGrid.Columns.Item(pVal.ColUID).LinkedObjectType, oGrid.DataTable.GetValue(pVal.ColUID, oGrid.GetDataTableRowIndex(pVal.Row)), FormCount, SboApplication, Connection)
                        ' Advanced after each opened link form so the next call receives a new
                        ' value.
                        FormCount += 1
                    End If
                Case BoEventTypes.et_CLICK
                    ' Runs only after the click has been processed, so the grid selection is final
                    ' when it is read.
                    If pVal.ItemUID = "Select" And pVal.BeforeAction = False Then
                        Dim oGrid As Grid
                        Dim oRow As SelectedRows
                        Dim oDataRow() As System.Data.DataRow
                        Dim sSql As String = ""
                        Dim i As Integer
                        ' Each condition string becomes a SQL IN list, one per source, opened with
                        ' "(" here and closed after the loop.
                        Dim sConditionA As String = "("
                        Dim sConditionB As String = "("
                        Dim sConditionC As String = "("
                        Dim sConditionD As String = "("
                        Dim sConditionE As String = "("
                        oGrid = oForm.Items.Item("Grid").Specific
                        oRow = oGrid.Rows.SelectedRows
                        If oRow.Count > 0 Then
                            For i = 0 To oRow.Count - 1
                                ' The 数据源 label decides which IN list gets the row; a row whose
                                ' label matches none of the five branches is skipped.
                                If oGrid.DataTable.GetValue("数据源", oGrid.GetDataTableRowIndex(oRow.Item(i, BoOrderType.ot_SelectionOrder))) = "生产需求" Then
                                    sConditionA = sConditionA & "'" & Replace(oGrid.DataTable.GetValue("生产需求分析单号", oGrid.GetDataTableRowIndex(oRow.Item(i, BoOrderType.ot_SelectionOrder))), "'", "''") & "*" & Replace(oGrid.DataTable.GetValue("行号", oGrid.GetDataTableRowIndex(oRow.Item(i, BoOrderType.ot_SelectionOrder))), "'", "''") & "',"
                                ElseIf oGrid.DataTable.GetValue("数据源", oGrid.GetDataTableRowIndex(oRow.Item(i, BoOrderType.ot_SelectionOrder))) = "生产需求(转采购)" Then
                                    sConditionE = sConditionE & "'" & Replace(oGrid.DataTable.GetValue("生产需求分析单号", oGrid.GetDataTableRowIndex(oRow.Item(i, BoOrderType.ot_SelectionOrder))), "'", "''") & "*" & Replace(oGrid.DataTable.GetValue("行号", oGrid.GetDataTableRowIndex(oRow.Item(i, BoOrderType.ot_SelectionOrder))), "'", "''") & "',"
                                ElseIf oGrid.DataTable.GetValue("数据源", oGrid.GetDataTableRowIndex(oRow.Item(i, BoOrderType.ot_SelectionOrder))) = "主计划" Then
                                    sConditionB = sConditionB & "'" & Replace(oGrid.DataTable.GetValue("生产需求分析单号", oGrid.GetDataTableRowIndex(oRow.Item(i, BoOrderType.ot_SelectionOrder))), "'", "''") & "*" & Replace(oGrid.DataTable.GetValue("行号", oGrid.GetDataTableRowIndex(oRow.Item(i, BoOrderType.ot_SelectionOrder))), "'", "''") & "',"
                                ElseIf oGrid.DataTable.GetValue("数据源", oGrid.GetDataTableRowIndex(oRow.Item(i, BoOrderType.ot_SelectionOrder))) = "物料申请" Then
                                    sConditionC = sConditionC & "'" & Replace(oGrid.DataTable.GetValue("生产需求分析单号", oGrid.GetDataTableRowIndex(oRow.Item(i, BoOrderType.ot_SelectionOrder))), "'", "''") & "*" & Replace(oGrid.DataTable.GetValue("行号", oGrid.GetDataTableRowIndex(oRow.Item(i, BoOrderType.ot_SelectionOrder))), "'", "''") & "',"
                                ElseIf oGrid.DataTable.GetValue("数据源", oGrid.GetDataTableRowIndex(oRow.Item(i, BoOrderType.ot_SelectionOrder))) = "手工订单" Then
                                    ' Manual work orders have no analysis line, so only the
                                    ' work-order number from the 生产订单编号 column is used; that
                                    ' column exists only in the grid produced by the D query.
                                    sConditionD = sConditionD & "'" & Replace(oGrid.DataTable.GetValue("生产订单编号", oGrid.GetDataTableRowIndex(oRow.Item(i, BoOrderType.ot_SelectionOrder))), "'", "''") & "',"
                                End If
                            Next
                            ' Appending '' closes each list and absorbs the trailing comma, so a
                            ' source with no selected rows still yields valid SQL such as "('')";
                            ' with one row it becomes "('12*3','')".
                            sConditionA = sConditionA & "'')"
                            sConditionB = sConditionB & "'')"
                            sConditionC = sConditionC & "'')"
                            sConditionD = sConditionD & "'')"
                            sConditionE = sConditionE & "'')"
                            If MMS_INIT.EnableCustomMod = False Then
                                ' Each union part returns the same fifteen columns in the same
                                ' order, because the copy loop reads them by position: keys, work
                                ' order, BOM, item, name, DTL010, PO, quantity, order date, finish
                                ' date, source label, doc type, ORNO and ItemGG. Dates use style
                                ' 112 (yyyymmdd), and the order date is the due date minus the
                                ' lead time.
                                sSql = "select t0.DocEntry 生产需求分析单号,t1.LineId 行号,t1.U_OWORNO 生产订单号," & vbLf _
                                    & "t1.U_BOM BOM版本号,t1.U_ItemCode 物料号,t1.U_ItemName 物料名称,t1.U_DTL010 MODEL," & vbLf _
                                    & "t1.U_PO PO,t1.U_QTY 数量,CONVERT(varchar(12),DATEADD(day,-t2.U_LeadTime ,t2.DueDate),112) 订单日期,CONVERT(varchar(12),t2.DueDate,112) 完工日期," & vbLf _
                                    & " CASE when t2.U_WOType = 'M' then N'生产需求' when t2.U_WOType = 'S' then N'物料申请'end,t2.U_DocType,t1.U_ORNO,t3.U_ItemGG 规格型号 " & "  from [@SJ_MMS100H] t0" & vbLf _
                                    & "left join [@SJ_MMS100T] t1 on t0.DocEntry=t1.DocEntry left join OWOR t2 on t1.U_OWORNO=t2.DocNum left join OITM t3 on t1.U_ItemCode  = t3.ItemCode  where " & vbLf _
                                    & "cast(t0.DocEntry as nvarchar(20)) + '*' + cast(t1.LineId as nvarchar(20)) in" & sConditionA & vbLf
                                ' Material-request lines: the order date is PFDate minus the
                                ' item's lead time from OITM, and the work-order column is NULL.
                                sSql = sSql & " union all " & vbLf _
                                    & "select t2.DocEntry,t2.LineId, NULL  ,t2.U_Version,t2.U_ItemCode,t2.U_ItemName,t2.U_DTL010,t2.U_PO,t2.U_QTY, " & vbLf _
                                    & "CONVERT(varchar(12),DATEADD(day,-t3.LeadTime ,t2.U_PFDate),112), CONVERT(varchar(12), t2.U_PFDate,112), N'物料申请', " & vbLf _
                                    & " t2.U_DocType,t2.U_ORNO,t3.U_ItemGG 规格型号 " & " from [@SJ_MMS300H] t1 left join [@SJ_MMS300L] t2 on t1.DocEntry = t2.DocEntry left join OITM t3 on t2.U_ItemCode  = t3.ItemCode   " & vbLf _
                                    & "where cast(t2.DocEntry as nvarchar(20)) + '*' + cast(t2.LineId as nvarchar(20)) in" & sConditionC & vbLf
                                ' Master-plan lines place U_ORNO in the PO position and U_PO in
                                ' the ORNO position, so after copying the two fields swap compared
                                ' with the other sources.
                                sSql = sSql & " union all " & vbLf _
                                    & "select t2.DocEntry,t2.LineId, NULL  ,t2.U_Version,t2.U_ItemCode,t2.U_ItemName,t2.U_DTL010,t2.U_ORNO,t2.U_QTY, " & vbLf _
                                    & "CONVERT(varchar(12),DATEADD(day,-t3.LeadTime ,t2.U_PFDate),112), CONVERT(varchar(12), t2.U_PFDate,112), N'主计划', " & vbLf _
                                    & " t2.U_DocType,t2.U_PO,t3.U_ItemGG 规格型号 " & " from [@SJ_MMS200H] t1 left join [@SJ_MMS200L] t2 on t1.DocEntry = t2.DocEntry left join OITM t3 on t2.U_ItemCode  = t3.ItemCode   " & vbLf _
                                    & "where cast(t2.DocEntry as nvarchar(20)) + '*' + cast(t2.LineId as nvarchar(20)) in" & sConditionB & vbLf
                                ' Manual work orders: the work-order DocEntry fills the third
                                ' column and the analysis keys are NULL; a missing lead time
                                ' counts as 0 days.
                                sSql = sSql & "union all  " & vbLf _
                                & "select distinct NULL 分析单号,NULL 分析单行号  ,t1.DocEntry 生产订单编号  ,t1.U_BOM BOM版本号,t1.ItemCode 物料号,t3.ItemName 物料名称,  " & vbLf _
                                & " t1.U_DTL010 关键字明细,'' 销售订单编号,t1.PlannedQty 数量, CONVERT(varchar(12),DATEADD(DAY,-isnull(t3.LeadTime,0),t1.DueDate),112) 开始生产日期,CONVERT(varchar(12),t1.DueDate,112) 完工日期 , " & vbLf _
                                & "  N'手工订单' 数据源,t1.U_DocType,t1.U_ORNO,t3.U_ItemGG 规格型号 from OWOR t1 left join WOR1 t2 on t1.DocEntry = t2.DocEntry   " & vbLf _
                                & "left join OITM t3 on t1.ItemCode = t3.ItemCode  " & vbLf _
                                & "where t1.DocEntry in " & sConditionD & vbLf
                                ' Demand lines converted to purchase take dates and lead time from
                                ' the analysis line itself, not from a work order, and take the
                                ' doc type from the sales order joined through U_PO.
                                sSql = sSql & " union all  " & vbLf _
                                & "select  t0.DocEntry 生产需求分析单号,t1.LineId 行号,Isnull(t1.U_OWORNO,'') 生产订单号, " & vbLf _
                                & "t1.U_BOM BOM版本号,t1.U_ItemCode 物料号,t1.U_ItemName 物料名称,t1.U_DTL010 MODEL, " & vbLf _
                                & "t1.U_PO PO,t1.U_QTY 数量,CONVERT(varchar(12),DATEADD(day,-t1.U_LeadTime ,t1.U_FinDate),112) 最次下单日期, CONVERT(varchar(12),t1.U_FinDate,112)  完工日期 " & vbLf _
                                & ",'生产需求',t3.U_DocType,t1.U_ORNO,t4.U_ItemGG 规格型号 from [@SJ_MMS100H] t0  " & vbLf _
                                & "left join [@SJ_MMS100T] t1 on t0.DocEntry=t1.DocEntry  left join OITM t4 on t1.U_ItemCode = t4.ItemCode   " & vbLf _
                                & "left join ORDR t3 on t1.U_PO = t3.DocNum  where  " & vbLf _
                                & "cast(t0.DocEntry as nvarchar(20)) + '*' + cast(t1.LineId as nvarchar(20)) in" & sConditionE & vbLf
                            End If
                            ' The whole union runs as one statement, so each selected row comes
                            ' back once under its own source branch.
                            oDataRow = PublicClass.PublicFun.Get_DataRow(sSql, Connection, "")
                            ' Module_FormModuleHas maps this form's UID to the form that opened
                            ' it; the results go into that opener's matrix.
                            Dim oForm1 As SAPbouiCOM.Form = SboApplication.Forms.Item(Module_FormModuleHas(pVal.FormUID))
                            Dim oMat As Matrix = oForm1.Items.Item("Mat1").Specific
                            ' Clearing the matrix and then flushing it leaves the data source
                            ' matching the emptied matrix, so records can be inserted from index 0
                            ' and earlier lines are replaced.
                            oMat.Clear()
                            Dim oDBSource As DBDataSource = oForm1.DataSources.DBDataSources.Item("@SJ_MMS800L")
                            oMat.FlushToDataSource()
                            Try
                                If oDataRow.Length > 0 Then
                                    For i = 0 To oDataRow.Length - 1
                                        ' Records are inserted at index i in ascending order, so
                                        ' the order of the query's rows is kept.
                                        oDBSource.InsertRecord(i)
                                        ' Database NULLs become empty strings because SetValue
                                        ' takes strings; columns are read by position according to
                                        ' the union's column order.
                                        oDBSource.SetValue("U_MPSNO", i, IIf(IsDBNull(oDataRow(i)(0)), "", oDataRow(i)(0)))
                                        oDBSource.SetValue("U_MPSLN", i, IIf(IsDBNull(oDataRow(i)(1)), "", oDataRow(i)(1)))
                                        oDBSource.SetValue("U_ORNO", i, IIf(IsDBNull(oDataRow(i)(2)), "", oDataRow(i)(2)))
                                        oDBSource.SetValue("U_BOM", i, IIf(IsDBNull(oDataRow(i)(3)), "", oDataRow(i)(3)))
                                        oDBSource.SetValue("U_ItemCode", i, IIf(IsDBNull(oDataRow(i)(4)), "", oDataRow(i)(4)))
                                        oDBSource.SetValue("U_ItemName", i, IIf(IsDBNull(oDataRow(i)(5)), "", oDataRow(i)(5)))
                                        oDBSource.SetValue("U_DTL010", i, IIf(IsDBNull(oDataRow(i)(6)), "", oDataRow(i)(6)))
                                        oDBSource.SetValue("U_PO", i, IIf(IsDBNull(oDataRow(i)(7)), "", oDataRow(i)(7)))
                                        oDBSource.SetValue("U_QTY", i, IIf(IsDBNull(oDataRow(i)(8)), "", oDataRow(i)(8)))
                                        oDBSource.SetValue("U_DocDate", i, IIf(IsDBNull(oDataRow(i)(9)), "", oDataRow(i)(9)))
                                        oDBSource.SetValue("U_FinDate", i, IIf(IsDBNull(oDataRow(i)(10)), "", oDataRow(i)(10)))
                                        ' Position 11 is the source label (for example 主计划), not
                                        ' the document's own type; the document's U_DocType is
                                        ' read at position 12 and stored in U_DocType2.
                                        oDBSource.SetValue("U_DocType", i, IIf(IsDBNull(oDataRow(i)(11)), "", oDataRow(i)(11)))
                                        ''Add 20200529
                                        oDBSource.SetValue("U_DocType2", i, IIf(IsDBNull(oDataRow(i)(12)), "", oDataRow(i)(12)))
                                        ' Position 13 is ORNO for most sources, but the
                                        ' master-plan branch puts U_PO there.
                                        oDBSource.SetValue("U_ORNO2", i, IIf(IsDBNull(oDataRow(i)(13)), "", oDataRow(i)(13)))
                                        ' ItemGG is read by its column alias because every union
                                        ' part names it 规格型号.
                                        oDBSource.SetValue("U_ItemGG", i, IIf(IsDBNull(oDataRow(i)("规格型号")), "", oDataRow(i)("规格型号")))
                                    Next
                                    ' Only this call shows the inserted records in the matrix; it
                                    ' is skipped when no rows come back.
                                    oMat.LoadFromDataSource()
                                End If
                            Catch ex As Exception
                            End Try
                            ' This runs even if filling the matrix threw, because that exception
                            ' is caught just above.
                            oForm.Close()
                        ElseIf oRow.Count = 0 Then
                            ' An empty selection leaves the form open and only shows a short,
                            ' non-error status message.
                            SboApplication.SetStatusBarMessage("请选择数据!", BoMessageTime.bmt_Short, False)
                        End If
                    ElseIf pVal.ItemUID = "DataLoad" And pVal.BeforeAction = False Then
                        ' The grid queries below exist only when the custom mode flag is off.
                        If MMS_INIT.EnableCustomMod = False Then
                            Dim oGrid As Grid
                            Dim sSql As String = ""
                            Dim oDataRow() As System.Data.DataRow
                            ' The document type chosen on the form picks the query: A and B share
                            ' one, C and D each have their own.
                            Dim sType As String = oForm.DataSources.UserDataSources.Item("DocType").Value
                            If sType = "A" Or sType = "B" Then
                                If MMS_INIT.ReleaseWO = False Then
                                    ' When ReleaseWO is on, work orders must also have status R or
                                    ' P; in both cases non-inventory items are excluded.
                                    sSql = " where 1=1 and isnull(t2.U_IsCon,'Y') = 'Y' and t4.InvntItem <> 'N'  and  "
                                ElseIf MMS_INIT.ReleaseWO = True Then
                                    sSql = " where t2.Status in ('R','P') and isnull(t2.U_IsCon,'Y') = 'Y'  and t4.InvntItem <> 'N'  and "
                                End If
                                ' Shared work-order filters: not closed, U_lot2 neither A nor B,
                                ' approved, component line lot flag N, same doc type, and the
                                ' component is not listed in [@SJ_MMSBOMC] for that product and
                                ' BOM.
                                sSql = sSql & " 1 = 1 and t2.status <> 'C' and  (isnull(U_lot2,'') <> 'A' AND isnull(U_lot2,'') <> 'B') and isnull(t2.u_approve,'') = 'Y'  and isnull(t3.u_lot,'') = 'N' and  " &
                                    "t2.U_DocType = '" & sType & "' and t3.ItemCode not in " &
                                    "(select U_PrdCode from [@SJ_MMSBOMC] where U_PrdCode = t3.ItemCode and U_BOMCode = t2.U_BOM)" & "  " & "  "
                                ' Three sources are combined: work-order demand (filtered by the
                                ' clause above), demand converted to purchase (open, unchecked,
                                ' positive quantity, approved header; no doc-type filter), and
                                ' master plan (type B, verified, status A). All keep the same
                                ' column order, so columns 5, 6 and 8 hold the sales order, the
                                ' work order and the item.
                                sSql = "select distinct N'生产需求' 数据源,case when isnull(t2.U_DocType ,'') ='A' then N'紧急订单' else N'' end 订单类型,case when isnull(t2.u_retype,'') ='W' then N'自制' else N'委外' end 需求类型, t0.DocEntry 生产需求分析单号,t1.LineId 行号,t1.U_PO 销售订单,t1.U_OWORNO 生产订单号," & vbLf _
                                        & "t1.U_BOM BOM版本号,t1.U_ItemCode 物料号,t1.U_ItemName 物料名称,t4.U_ItemGG 规格型号,t1.U_DTL010 关键字明细,t1.U_ORNO " & MMS_INIT.sTitleKeyName & "," & vbLf _
                                        & " t1.U_QTY 数量,CONVERT(varchar(12),DATEADD(day,-t2.U_LeadTime ,t2.DueDate),112) 最次下单日期,t2.duedate 完工日期 " _
                                        & "from [@SJ_MMS100H] t0" & vbLf _
                                        & "left join [@SJ_MMS100T] t1 on t0.DocEntry=t1.DocEntry left join owor t2 on t1.U_OWORNO = t2.DocNum " & vbLf _
                                        & "left join wor1 t3 on t2.DocEntry = t3.DocEntry  left join OITM t4 on t1.U_ItemCode = t4.ItemCode   " & sSql & vbLf _
                                        & "union all" & vbLf _
                                        & "select distinct N'生产需求(转采购)' 数据源,case when isnull(t3.U_DocType ,'') ='A' then N'紧急订单' else N'' end 订单类型,'生产转采购' 需求类型 " & vbLf _
                                        & ", t0.DocEntry 生产需求分析单号,t1.LineId 行号,t1.U_PO 销售订单,t1.U_OWORNO 生产订单号, " & vbLf _
                                        & "t1.U_BOM BOM版本号,t1.U_ItemCode 物料号,t1.U_ItemName 物料名称,t4.U_ItemGG 规格型号,t1.U_DTL010 关键字明细,t1.U_ORNO 关键字标题, " & vbLf _
                                        & " t1.U_QTY 数量,CONVERT(varchar(12),DATEADD(day,-t1.U_LeadTime ,t1.U_FinDate),112) 最次下单日期,t1.U_FinDate 完工日期 " _
                                        & "from [@SJ_MMS100H] t0 " & vbLf _
                                        & "left join [@SJ_MMS100T] t1 on t0.DocEntry=t1.DocEntry  left join OITM t4 on t1.U_ItemCode = t4.ItemCode  " & vbLf _
                                        & "left join ORDR t3 on t1.U_PO = convert(nvarchar(30),t3.DocNum)   " & vbLf _
                                        & "where 1=1 and isnull(t1.U_IsCheck ,'') <> 'Y' and t4.InvntItem <> 'N' and  Isnull(t1.U_SJ_Lot,'') <> 'Y'  and  t1.U_QTY > 0  and t0.U_Status = 'Y' " & vbLf _
                                        & "union all" & vbLf _
                                        & "select N'主计划',case when isnull(t2.U_DocType ,'') ='A' then N'紧急订单' else N'' end 订单类型,'' 是否委外,t2.DocEntry,t2.LineId,t2.U_ORNO, ''  ,t2.U_Version,t2.U_ItemCode,t2.U_ItemName,t4.U_ItemGG 规格型号,t2.U_DTL010,t2.U_PO,t2.U_QTY, " & vbLf _
                                        & "DATEADD(DAY,-8,t2.U_PFDate),t2.U_PFDate  from [@SJ_MMS200H] t1 left join [@SJ_MMS200L] t2 on t1.DocEntry = t2.DocEntry  " & vbLf _
                                        & " left join OITM t4 on t2.U_ItemCode = t4.ItemCode " & vbLf _
                                        & "where ISNULL(t2.U_PORB,'') = 'B'  and isnull(t1.U_Verifier ,'') <> '' and ISNULL(t2.U_SJ_Lot,'')<>'Y' and t2.U_DocType = '" & sType & "' and t2.U_Status = 'A' "

                            ElseIf sType = "D" Then
                                ' Manual work orders of type Z that are released or planned,
                                ' consumed, not yet lotted and not marked S; the start date is the
                                ' due date minus the lead time, with a missing lead time counted
                                ' as 0.
                                sSql = "select distinct N'手工订单' 数据源,case when isnull(t1.U_DocType ,'') ='A' then N'紧急订单' else N'正常订单' end 订单类型,'' 是否委外, " & vbLf _
                                        & " '' 分析单号,'' 分析单行号 ,'' 销售订单编号, t1.DocEntry 生产订单编号  ,t1.U_BOM BOM版本号,t1.ItemCode 物料号,t3.ItemName 物料名称,t3.U_ItemGG 规格型号,t1.U_DTL010 关键字明细,t1.U_ORNO " & MMS_INIT.sTitleKeyName & ",t1.PlannedQty 数量,  " & vbLf _
                                        & "DATEADD(DAY,-isnull(t3.LeadTime,0),t1.DueDate) 开始生产日期,t1.DueDate 完工日期  from OWOR t1 left join WOR1 t2 on t1.DocEntry = t2.DocEntry  " & vbLf _
                                        & "left join OITM t3 on t1.ItemCode = t3.ItemCode  " & vbLf _
                                        & "where isnull(t1.U_WOType  ,'') = 'Z'  and isnull(t2.u_lot,'') = 'N' and Isnull(t1.U_SJ_Lot,'') <> 'Y' and ISNULL(t1.U_Approve ,'')<>'S' " _
                                        & "and t1.U_IsCon  = 'Y' and  t1.Status in ('R','P') "
                            ElseIf sType = "C" Then
                                If MMS_INIT.ReleaseWO = False Then
                                    sSql = " where 1=1 and isnull(t2.U_IsCon,'Y') = 'Y' and t4.InvntItem <> 'N'  and  "
                                ElseIf MMS_INIT.ReleaseWO = True Then
                                    sSql = " where t2.Status in ('R','P') and isnull(t2.U_IsCon,'Y') = 'Y'  and t4.InvntItem <> 'N'  and "
                                End If
                                sSql = sSql & " 1 = 1 and t2.status <> 'C' and  (isnull(U_lot2,'') <> 'A' AND isnull(U_lot2,'') <> 'B') and isnull(t2.u_approve,'') = 'Y'  and isnull(t3.u_lot,'') = 'N' and  " &
                                    "t2.U_DocType = '" & sType & "' and t3.ItemCode not in " &
                                    "(select U_PrdCode from [@SJ_MMSBOMC] where U_PrdCode = t3.ItemCode and U_BOMCode = t2.U_BOM)" & "  " & "  "
                                ' Material-request lines: the header must have status Y, the line
                                ' must be type B and not yet lotted, and the order date is a fixed
                                ' 8 days before PFDate.
                                sSql = "select N'物料申请' 数据源 ,case when isnull(t2.U_DocType ,'') ='A' then N'紧急订单' else N'' end 订单类型,'' 是否委外,t2.DocEntry 生产需求分析单号,t2.LineId 行号 ,t2.U_PO 销售订单 , '' 生产订单号 ,t2.U_Version BOM版本号 ,t2.U_ItemCode 物料号,t2.U_ItemName 物料名称 ,t4.U_ItemGG 规格型号,t2.U_DTL010 关键字明细 ,t2.U_ORNO 关键字标题 ,t2.U_QTY 数量, " & vbLf _
                                       & "DATEADD(DAY,-8,t2.U_PFDate) 最次下单日期 ,t2.U_PFDate 完工日期 " & "from [@SJ_MMS300H] t1 left join [@SJ_MMS300L] t2 on t1.DocEntry = t2.DocEntry  " & vbLf _
                                       & " left join OITM t4 on t2.U_ItemCode = t4.ItemCode " & vbLf _
                                       & "where ISNULL(t2.U_PORB,'') = 'B'  and isnull(t1.U_Status ,'') = 'Y' and ISNULL(t2.U_SJ_Lot,'')<>'Y' and t2.U_DocType = 'B' " & vbLf
                            End If
                            ' The query runs once only to check for rows; the grid then runs the
                            ' same SQL through its own data table.
                            oDataRow = PublicClass.PublicFun.Get_DataRow(sSql, Connection, "")
                            If oDataRow.Length > 0 Then
                                ' Freezing the form stops repainting while the table is reloaded
                                ' and its columns are set up.
                                oForm.Freeze(True)
                                oGrid = oForm.Items.Item("Grid").Specific
                                Dim oTable As SAPbouiCOM.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                                oForm.DataSources.DataTables.Item(0).ExecuteQuery(sSql)
                                oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                                ' Every column title becomes sortable; sorting is why the link and
                                ' select handlers map rows through GetDataTableRowIndex.
                                For i As Integer = 0 To oGrid.Columns.Count - 1
                                    oGrid.Columns.Item(i).TitleObject.Sortable = True
                                Next
                                ' Standard Business One object types: 202 production order, 17
                                ' sales order, 4 item. These fit columns 6, 5 and 8 in every query
                                ' above.
                                oGrid.Columns.Item(6).LinkedObjectType = "202"
                                oGrid.Columns.Item(5).LinkedObjectType = "17"
                                oGrid.Columns.Item(8).LinkedObjectType = "4"
                                oForm.Freeze(False)
                            Else
                                ' With no rows, the grid is still bound to the data table and
                                ' emptied, so results from an earlier load do not stay visible.
                                SboApplication.SetStatusBarMessage("当前无采购引用数据!", BoMessageTime.bmt_Short, False)
                                oGrid = oForm.Items.Item("Grid").Specific
                                oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                                oGrid.DataTable.Clear()
                            End If
                        End If
                    End If
                Case BoEventTypes.et_FORM_CLOSE
                    If pVal.BeforeAction Then
                        ' Before closing, both maps are cleaned up: Form_ModuleHas is keyed by the
                        ' opener's UID as a string, and Module_FormModuleHas by this form's UID.
                        ' Removing the entries stops a later Select from finding a form that is
                        ' gone.
                        If Module_FormModuleHas.ContainsKey(pVal.FormUID) Then
                            Form_ModuleHas.Remove(Module_FormModuleHas(pVal.FormUID).ToString())
                            Module_FormModuleHas.Remove(pVal.FormUID)
                        End If
                    End If
            End Select
        Catch ex As Exception
            ' The full exception text is shown as an error on the status bar.
            SboApplication.SetStatusBarMessage(ex.ToString, BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' Menu events are accepted without any action.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
    End Sub

End Class
End Namespace
