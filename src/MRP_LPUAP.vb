' Handles events of the selection form opened from the parent document. The DataLoad button
' queries open demand lines into the grid, and the Select button copies the chosen grid rows into
' matrix 38 of the parent form and then closes itself. Grid rows are keyed by 采购引用编号 and 行号, and
' the Select query re-reads them as 'DocEntry*LineId' strings. The parent and selection form UIDs
' are linked in both directions through Form_ModuleHas and Module_FormModuleHas. The close handler
' here empties both, so the parent must be looked up before this form closes.
Imports PublicClass
Namespace MMS
Public Class MRP_LPUAP
    Inherits BaseForm
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        oForm = SboApplication.Forms.Item(FormUID)
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_MATRIX_LINK_PRESSED
                    Dim oGrid As SAPbouiCOM.Grid
                    oGrid = oForm.Items.Item("Grid").Specific
                    If pVal.BeforeAction = False Then
                        ' Runs only after the link press. The value comes from the DataTable row
                        ' that the visible grid row maps to, so a sorted grid still opens the
                        ' right record. FormCount is passed in and then advanced by one.
                        SysInit.LinkForm_Create.LinkForm_Create(oGrid.Columns.Item(pVal.ColUID).LinkedObjectType, oGrid.DataTable.GetValue(pVal.ColUID, oGrid.GetDataTableRowIndex(pVal.Row)), FormCount, SboApplication, Connection)
                        FormCount = FormCount + 1
                    End If
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    If pVal.ItemUID = "Select" And pVal.BeforeAction = False Then
                        Dim oGrid As SAPbouiCOM.Grid
                        Dim oRows As SAPbouiCOM.SelectedRows
                        Dim oDRow() As DataRow
                        Dim i As Integer, sSql As String
                        ' Starts with "(" and gets one quoted 'DocEntry*LineId' key per selected
                        ' row, each followed by a comma.
                        Dim sInCy As String = "("
                        oGrid = oForm.Items.Item("Grid").Specific
                        oRows = oGrid.Rows.SelectedRows
                        If oRows.Count > 0 Then
                            For i = 0 To oRows.Count - 1
                                sInCy = sInCy & "'" & Replace(CStr(oGrid.DataTable.GetValue("采购引用编号", oGrid.GetDataTableRowIndex(oRows.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))), "'", "''") & "*" & Replace(CStr(oGrid.DataTable.GetValue("行号", oGrid.GetDataTableRowIndex(oRows.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))), "'", "''") & "',"
                            Next
                            ' The empty literal closes the list after the last comma, giving
                            ' ('12*1','12*3',''). The '' matches no real line.
                            sInCy = sInCy & "'')"
                            '9--获取选择的数据明细
                            sSql = "select t0.DocEntry 采购引用编号, t1.LineId 行号, Isnull(t1.U_Project,'') 项目编号
                                     ,t1.U_ItemCode 物料号,t1.U_ItemName 物料名称, 
	                                 t1.U_PlannedQty  - isnull(u_fqty,0) 数量
                                     ,isnull(t5.ItemCode,'') as 转换物料编号
                                     ,isnull(t5.ItemName,'') as 转换换物料名称 
	                                 ,case when isnull(t5.ItemCode,'') <> '' then (t1.U_PlannedQty  - isnull(u_fqty,0))* isnull(t2.U_ZHXS,0) else null end 转换物料数量
								     ,t1.U_InvntryUom  单位,isnull(CONVERT(varchar(12),t1.U_PostDate,112),'')   最迟下单日期,  
								                       isnull(CONVERT(varchar(12),t1.U_QCDate,112),'')   QC检验日期, 
									                   isnull(CONVERT(varchar(12),t1.U_DueDate,112),'')    最迟上线日期, 
                                     t1.U_CardCode 供应商代码,t1.U_CardName 供应商名称,Isnull(t3.ECVatGroup,'') 税收组,
                                     t1.U_SaleDoc 销售订单,t1.U_PrdDoc 生产订单,Isnull(t2.U_SlpCode,'-1')  业务员 
                                 from [@SJ_MMS800h] t0  
	                                left join [@SJ_MMS800R] t1 on t0.DocEntry=t1.DocEntry  
	                                left join OITM t2 on t1.U_ItemCode = t2.ItemCode  
	                                left join OCRD t3 on t2.CardCode = t3.CardCode    
	                                left join OITM t5 on t5.ItemCode = t2.U_ZHWL     
                                where cast(t1.DocEntry as nvarchar(20)) + '*' + cast(t1.LineId as nvarchar(20)) in  " & sInCy & ""

                            ' Each selected line is read again from the database, matched by
                            ' rebuilding DocEntry*LineId in SQL. 数量 is U_PlannedQty minus u_fqty,
                            ' with null counted as 0. When the item has a U_ZHWL conversion item,
                            ' 转换物料数量 is that amount times U_ZHXS: 100 planned, 30 done and factor
                            ' 2 give 70 and 140. Dates come back as yyyymmdd text or ''. The tax
                            ' group comes from the item's default vendor, and 业务员 falls back to
                            ' '-1'.
                            oDRow = PublicFun.Get_DataRow(sSql, Connection, "")
                            Dim oForm1 As SAPbouiCOM.Form
                            Dim oMatrix As SAPbouiCOM.Matrix
                            ' The parent form is found through this form's UID before this form is
                            ' closed, because the close handler below deletes that mapping.
                            oForm1 = SboApplication.Forms.Item(Module_FormModuleHas(pVal.FormUID))

                            oMatrix = oForm1.Items.Item("38").Specific
                            ' Existing matrix lines are discarded, so each Select replaces the
                            ' parent's lines rather than appending to them.
                            oMatrix.Clear()
                            oForm.Close()

                            ' The parent is frozen while rows are filled, and every exit path
                            ' below unfreezes it.
                            oForm1.Freeze(True)
                            If oDRow.Length > 0 Then
                                Try
                                    For i = 0 To oDRow.Length - 1
                                        ' Matrix rows are 1-based, so DataRow i is written to row
                                        ' i + 1.
                                        oMatrix.AddRow()
                                        Try
                                            ' 转换物料编号 is never null here because the query wraps it
                                            ' in isnull, so the empty string decides the branch.
                                            ' With a conversion item, the converted item and
                                            ' quantity go into columns 1 and 11 and the original
                                            ' item goes into U_YWL. Otherwise the original item
                                            ' and 数量 are used.
                                            If Trim(oDRow(i).Item("转换物料编号")) <> "" Then
                                                oMatrix.Columns.Item("1").Cells.Item(i + 1).Specific.string = IIf(IsDBNull(oDRow(i).Item("转换物料编号")), "", oDRow(i).Item("转换物料编号")) '物料号
                                                oMatrix.Columns.Item("11").Cells.Item(i + 1).Specific.string = IIf(IsDBNull(oDRow(i).Item("转换物料数量")), "", oDRow(i).Item("转换物料数量")) '数量
                                                oMatrix.Columns.Item("U_YWL").Cells.Item(i + 1).Specific.string = IIf(IsDBNull(oDRow(i).Item("物料号")), "", oDRow(i).Item("物料号"))
                                            Else
                                                oMatrix.Columns.Item("1").Cells.Item(i + 1).Specific.string = IIf(IsDBNull(oDRow(i).Item("物料号")), "", oDRow(i).Item("物料号")) '物料号
                                                oMatrix.Columns.Item("11").Cells.Item(i + 1).Specific.string = IIf(IsDBNull(oDRow(i).Item("数量")), "", oDRow(i).Item("数量")) '数量
                                            End If
                                            ' Item, quantity and vendor are required. If any of
                                            ' these cells can't be written, the whole matrix is
                                            ' cleared, the status bar names the fields, and the
                                            ' handler unfreezes the form and leaves.
                                            oMatrix.Columns.Item("1470002179").Cells.Item(i + 1).Specific.string = IIf(IsDBNull(oDRow(i).Item("供应商代码")), "", oDRow(i).Item("供应商代码")) '供应商代码
                                        Catch ex As Exception
                                            oMatrix.Clear()
                                            SboApplication.SetStatusBarMessage("加载失败，行字段：物料编号、数量、供应商、原物料编号 需可见可编辑! 原因 - " & ex.Message & "！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                            oForm1.Freeze(False)
                                            Exit Sub
                                        End Try

                                        ' Tax group and salesperson are chosen by value in combo
                                        ' cells. A failure to select is swallowed, and the line
                                        ' keeps whatever the cell already held.
                                        If Trim(oDRow(i).Item("税收组")) <> "" Then
                                            Try
                                                oMatrix.Columns.Item("18").Cells.Item(i + 1).Specific.Select(IIf(IsDBNull(oDRow(i).Item("税收组")), "", oDRow(i).Item("税收组")), SAPbouiCOM.BoSearchKey.psk_ByValue)
                                            Catch ex As Exception

                                            End Try
                                        End If

                                        If Trim(oDRow(i).Item("业务员")) <> "" Then
                                            Try
                                                oMatrix.Columns.Item("27").Cells.Item(i + 1).Specific.Select(IIf(IsDBNull(oDRow(i).Item("业务员")), "", oDRow(i).Item("业务员")), SAPbouiCOM.BoSearchKey.psk_ByValue)
                                            Catch ex As Exception

                                            End Try
                                        End If

                                        Try
                                            ' U_AppQty always receives the unconverted 数量, even
                                            ' when column 11 holds the converted quantity. These
                                            ' tracing fields are required like the item fields,
                                            ' and a failure again clears the matrix and exits.
                                            oMatrix.Columns.Item("U_AppQty").Cells.Item(i + 1).Specific.string = IIf(IsDBNull(oDRow(i).Item("数量")), "", oDRow(i).Item("数量")) '数量
                                            oMatrix.Columns.Item("U_NumAtCard").Cells.Item(i + 1).Specific.string = IIf(IsDBNull(oDRow(i).Item("销售订单")), "", oDRow(i).Item("销售订单")) '销售订单
                                            oMatrix.Columns.Item("U_OWORNO").Cells.Item(i + 1).Specific.string = IIf(IsDBNull(oDRow(i).Item("生产订单")), "", oDRow(i).Item("生产订单")) '生产单号
                                            '生产需求单号
                                            oMatrix.Columns.Item("U_PLDoc").Cells.Item(i + 1).Specific.string = IIf(IsDBNull(oDRow(i).Item("采购引用编号")), "", oDRow(i).Item("采购引用编号")) '生产需求单号
                                            '生产需求行号
                                            oMatrix.Columns.Item("U_PLLin").Cells.Item(i + 1).Specific.string = IIf(IsDBNull(oDRow(i).Item("行号")), "", oDRow(i).Item("行号")) '生产需求行号

                                        Catch ex As Exception
                                            oMatrix.Clear()
                                            SboApplication.SetStatusBarMessage("加载失败，行字段：需求建议数量、销售订单编号、生产订单号、生产需求单号、生产需求行号、原物料 需可见可编辑! 原因 - " & ex.Message & "！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                            oForm1.Freeze(False)
                                            Exit Sub
                                        End Try

                                        Try
                                            ' Each date is written in its own Try, so a column
                                            ' that can't be set skips only that value.
                                            oMatrix.Columns.Item("540002123").Cells.Item(i + 1).Specific.string = IIf(IsDBNull(oDRow(i).Item("最迟下单日期")), "", oDRow(i).Item("最迟下单日期")) '最迟下单日期
                                        Catch ex As Exception

                                        End Try
                                        Try
                                            oMatrix.Columns.Item("U_QCDate").Cells.Item(i + 1).Specific.string = IIf(IsDBNull(oDRow(i).Item("QC检验日期")), "", oDRow(i).Item("QC检验日期")) 'QC检验日期
                                        Catch ex As Exception

                                        End Try
                                        Try
                                            oMatrix.Columns.Item("U_REDate").Cells.Item(i + 1).Specific.string = IIf(IsDBNull(oDRow(i).Item("最迟上线日期")), "", oDRow(i).Item("最迟上线日期")) '最迟上线日期
                                        Catch ex As Exception

                                        End Try
                                    Next
                                    Try
                                        ' If the last visible row has no U_PLDoc, it did not come
                                        ' from the query, so its item code is blanked.
                                        If oMatrix.Columns.Item("U_PLDoc").Cells.Item(oMatrix.VisualRowCount).Specific.String = "" Then
                                            oMatrix.Columns.Item("1").Cells.Item(oMatrix.VisualRowCount).Specific.string = ""
                                        End If
                                    Catch ex As Exception

                                    End Try

                                    SboApplication.SetStatusBarMessage("数据加载成功!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                Catch ex As Exception
                                    ' Catches errors outside the per-field Try blocks and empties
                                    ' the matrix. The Freeze(False) after this block still runs.
                                    oMatrix.Clear()
                                    SboApplication.SetStatusBarMessage("加载失败，行字段：需求建议数量、销售订单编号、生产订单号、生产需求单号、生产需求行号 需可见可编辑! 原因 - " & ex.Message & "！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                End Try
                            End If
                            oForm1.Freeze(False)
                        ElseIf oRows.Count = 0 Then
                            ' With nothing selected, the selection form stays open and the parent
                            ' is untouched.
                            SboApplication.SetStatusBarMessage("请选择数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        End If
                    End If

                    If pVal.ItemUID = "DataLoad" And pVal.BeforeAction = False Then
                        Dim oGrid As SAPbouiCOM.Grid
                        ' Each optional filter appends its condition followed by "and". The clause
                        ' is therefore always left open, and the fixed tail starting with 1 = 1
                        ' completes it. Lines whose U_SJ_Lot is 'Y' are always excluded.
                        Dim sSql1 As String = " where ISNULL(t1.U_SJ_Lot,'')<>'Y' and  "

                        Dim oDR() As DataRow
                        Dim sDocNum As String = oForm.Items.Item("DocEntry").Specific.string
                        Dim sDateF As String = oForm.Items.Item("FrDate").Specific.string
                        Dim sDateT As String = oForm.Items.Item("ToDate").Specific.string
                        ' -2 means no salesperson filter. It is both the default here and the
                        ' value of the 所有 entry that the parent form's handler puts in the SlpCode
                        ' combo.
                        Dim iSlpCode As Integer = -2 '--选择查询业务员
                        If Not oForm.DataSources.UserDataSources.Item("SlpCode").Value Is Nothing Then
                            iSlpCode = oForm.DataSources.UserDataSources.Item("SlpCode").Value
                        End If

                        If sDocNum <> "" Then
                            ' Quotes in the typed values are doubled before they go into the SQL
                            ' literals.
                            sSql1 = sSql1 + "  t0.DocEntry= '" & Replace(sDocNum, "'", "''") & "' and "
                        End If

                        If sDateF <> "" Then
                            sSql1 = sSql1 + " t1.U_PostDate >= '" & Replace(sDateF, "'", "''") & "' and "
                        End If

                        If sDateT <> "" Then
                            sSql1 = sSql1 + " t1.U_PostDate <='" & Replace(sDateT, "'", "''") & "' and "
                        End If

                        ' -2 adds nothing, -1 matches items whose U_SlpCode is '-1' or empty, and
                        ' any other code must match exactly.
                        If iSlpCode = -2 Then
                            sSql1 = sSql1
                        ElseIf iSlpCode = -1 Then
                            sSql1 = sSql1 + " (t2.U_SlpCode ='" & iSlpCode & "' or isnull(t2.U_SlpCode,'') = '') and "
                        Else
                            sSql1 = sSql1 + " t2.U_SlpCode ='" & iSlpCode & "' and "
                        End If
                        ' Only lines with remaining quantity above zero, on headers whose u_status
                        ' is 'Y', are listed, sorted by document, line and item.
                        sSql1 = sSql1 + " 1 = 1 and t1.U_PlannedQty - isnull(u_fqty,0) > 0  and ISNULL(t0.u_status,'') = 'Y'  order by t0.DocEntry, t1.LineId,t1.U_ItemCode "

                        ' The filter clause is appended after the joins. Unlike the Select query,
                        ' dates stay as dates, the conversion fields may be null, and the
                        ' salesperson name comes from [@SJ_SLPC].
                        sSql1 = "select t0.DocEntry 采购引用编号, t1.LineId 行号,t1.U_Project 项目编号
	                                ,t1.U_ItemCode 物料号
	                                ,t1.U_ItemName 物料名称
	                                ,t1.U_PlannedQty  - isnull(u_fqty,0) 数量
	                                ,t1.U_InvntryUom 单位
	                                ,t3.ItemCode as 转换物料编号
	                                ,t3.ItemName as 转换换物料名称
	                                ,case when t3.ItemCode is not null then (t1.U_PlannedQty  - isnull(u_fqty,0))* isnull(t2.U_ZHXS,0) else null end 转换物料数量
	                                ,t1.U_PostDate  最迟下单日期
	                                ,t1.U_QCDate QC检验日期,t1.U_DueDate  最迟上线日期,
	                                t1.U_CardCode 供应商代码,t1.U_CardName 供应商名称
	                                , t1.U_SaleDoc 销售订单,t1.U_PrdDoc 生产订单
	                                ,Isnull(t2.U_SlpCode,'')  业务员代码,Isnull(t4.Name,'') 业务员名称
                                from [@SJ_MMS800h] t0 
	                                left join [@SJ_MMS800R] t1 on t0.DocEntry=t1.DocEntry 
	                                left join OITM t2 on t1.U_ItemCode=t2.ItemCode 
	                                left join OITM t3 on t3.ItemCode = t2.U_ZHWL 
	                                left join [@SJ_SLPC] t4 on t2.U_SlpCode = t4.Code  
   
" & sSql1

                        ' The same SQL runs once here to test for rows, and again below into the
                        ' form's DataTable for display.
                        oDR = PublicFun.Get_DataRow(sSql1, Connection, "")
                        If oDR.Length > 0 Then
                            oForm.Freeze(True)
                            oGrid = oForm.Items.Item("Grid").Specific
                            oForm.DataSources.DataTables.Item("DataTable")
                            oForm.DataSources.DataTables.Item(0).ExecuteQuery(sSql1)
                            oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            ' The link-pressed branch above reads the linked object type set on
                            ' these columns to open the record.
                            oGrid.Columns.Item("物料号").LinkedObjectType = "4"
                            oGrid.Columns.Item("转换物料编号").LinkedObjectType = "4"
                            PublicFun.Set_GirdLinkedButtom(oGrid, Connection)
                            oForm.Freeze(False)
                        Else
                            SboApplication.SetStatusBarMessage("当前无满足条件数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            ' With no rows, the grid is rebound and cleared so results from an
                            ' earlier load don't remain.
                            oGrid = oForm.Items.Item("Grid").Specific
                            oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            oGrid.DataTable.Clear()
                        End If
                    End If

                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    If pVal.BeforeAction Then
                        ' Runs before the selection form closes and removes both directions of the
                        ' parent/child link. Form_ModuleHas is keyed by the parent UID, which is
                        ' found through Module_FormModuleHas under this form's UID. Once removed,
                        ' the parent no longer redirects its events here.
                        If Module_FormModuleHas.ContainsKey(pVal.FormUID) Then
                            Form_ModuleHas.Remove(Module_FormModuleHas(pVal.FormUID).ToString) '--关闭时，删除掉字段
                            Module_FormModuleHas.Remove(pVal.FormUID)
                        End If
                    End If
            End Select
        Catch ex As Exception
            ' Any unhandled error is shown in full on the status bar instead of propagating.
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

    End Sub
End Class
End Namespace
