' Runs a pick-list popup for outsourced-dispatch lines that already appear on goods receipt POs.
' The DataLoad button queries candidate lines still short of their outsourced quantity, filtered
' by document, vendor and due-date range, and shows them in the grid. Select then re-queries full
' details for the chosen grid rows, appends them as lines to the @SJ_MMSOURE1 data source of the
' form mapped to this popup in GlobalObject.Module_FormModuleHas, and closes the popup. Select
' reads grid columns named by the DataLoad query's aliases, so DataLoad must fill the grid first.
' Link arrows on two grid columns open their documents, and closing the popup removes its entries
' from the two shared form maps.
Imports SAPbouiCOM

Namespace MMS
''' <summary>
''' Popup handler whose work is all in ItemEvent: after-action clicks on Select and DataLoad, link
''' presses on the grid, and the before-action close.
''' </summary>
Public Class MPS_OURE1
    Inherits BaseForm
    Public Shared WsType As String
    Public Shared TransType As String
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        oForm = GlobalObject.SboApplication.Forms.Item(FormUID)
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    If pVal.ItemUID = "Select" And pVal.BeforeAction = False Then
                        Dim strSQL As String
                        Dim dr() As DataRow
                        Dim oGrid As SAPbouiCOM.Grid
                        Dim oRows As SAPbouiCOM.SelectedRows
                        Dim j As Integer
                        ' Collects the selected rows as an SQL IN list of quoted "DocEntry*LineId"
                        ' keys.
                        Dim filter As String = "("
                        oGrid = oForm.Items.Item("Grid").Specific
                        oRows = oGrid.Rows.SelectedRows
                        If oRows.Count > 0 Then
                            For j = 0 To oRows.Count - 1
                                ' GetDataTableRowIndex maps each selected grid row back to its
                                ' data-table row, so the right keys are read even after the user
                                ' sorts the grid.
                                filter &= "'"c & oGrid.DataTable.GetValue("委外发货单", oGrid.GetDataTableRowIndex(oRows.Item(j, BoOrderType.ot_SelectionOrder))) & "*" & oGrid.DataTable.GetValue("委外发货单行号", oGrid.GetDataTableRowIndex(oRows.Item(j, BoOrderType.ot_SelectionOrder))) & "',"
                            Next
                            filter &= "'')"
                            ' The WHERE clause rebuilds the same "DocEntry*LineId" text from T2 so
                            ' it can match the keys built above; price and this-document
                            ' outsourced quantity come from the receipt line T1, the processing
                            ' quantity from the purchase order line T4.
                            strSQL = " SELECT DISTINCT T2.DocEntry 委外单号,
         T2.LineId 委外行号, 
          ISNULL(T3.U_OutType,'A')   委外类型, 
         CONVERT(varchar(12),ISNULL(T3.U_DocDueDate,''),112) 表头交货日期, 
         ISNULL(T2.U_SGDoc,'') 施工单, 
         ISNULL(T2.U_DocType,'')  工单类型, 
         ISNULL(T2.U_SetWay,'') 结算类型, 
         ISNULL(T2.U_Weight ,0) 重量, 
         ISNULL(T2.U_Acreage ,0) 表面积, 
         ISNULL(T2.U_BaseTime ,0) 标准单件工时, 
         ISNULL(T2.U_AffiType ,'') 表面处理方式, 
         ISNULL(T1.Price,0) 单价, 
         ISNULL(T2.U_WODoc,'') 生产订单, 
         ISNULL(T2.U_SalesDoc,'') 销售订单, 
         ISNULL(T2.U_SalesLine,'') 销售订单行, 
         ISNULL(T2.U_ItemCode,'') 物料代码, 
         ISNULL(T2.U_ItemName,'') 物料描述, 
         ISNULL(T2.U_RTCode,'') 工艺代码, 
         ISNULL(T2.U_RTName,'') 工艺描述, 
         ISNULL(T2.U_OPCode,'') 工序代码, 
         ISNULL(T2.U_OPName,'') 工序描述, 
         ISNULL(T4.U_SQty ,0)加工数量, 
         ISNULL(T6.U_FeeQty,0) 工单已收货数量, 
         ISNULL(T2.U_HInQty,0) 本单已收货数量, 
         ISNULL(T0.CardCode,'') 供应商代码 , 
         ISNULL(T0.CardName,'') 供应商描述, 
         ISNULL(T0.CardCode,'') 主表供应商代码 , 
         ISNULL(T0.CardName,'') 主表供应商描述, 
         ISNULL(T1.U_NOutQty,0) 本单委外数量, 
         CONVERT(varchar(12),ISNULL(T2.U_DocDueDate,''),112) 交货日期, 
         ISNULL(T2.U_Remark,'') 备注 
 from OPDN t0 left join PDN1 t1 on t0.DocEntry=t1.DocEntry  
 inner join [@SJ_MMSOUDE1] t2 on t1.U_BaseEntry=t2.DocEntry and t1.U_BaseLine=t2.LineId and t1.U_BaseType=t2.Object  
 left join [@SJ_MMSOUDE] t3 on t2.DocEntry=t3.DocEntry  
 left join POR1 t4 on t4.DocEntry=t1.BaseEntry and t4.LineNum=t1.BaseLine and t4.ObjType=t1.BaseType 
 left join OPOR t5 on t4.DocEntry=t5.DocEntry 
 left join [@SJ_MMSDSPH] t6 on t2.U_SGDoc = t6.DocEntry 
 WHERE  (CAST(T2.DocEntry AS Nvarchar(30))  + '*' + CAST(T2.lineID AS Nvarchar(30))) IN " & filter & ""
                            ' Each returned row becomes one matrix line below; an empty result
                            ' adds nothing, but the popup is still closed.
                            dr = PublicClass.PublicFun.Get_DataRow(strSQL, GlobalObject.Connection, "")
                            ' The target is the form mapped to this popup's UID; a popup with no
                            ' entry in Module_FormModuleHas makes this lookup fail and the outer
                            ' Catch reports it.
                            Dim uForm As SAPbouiCOM.Form = GlobalObject.SboApplication.Forms.Item(GlobalObject.Module_FormModuleHas(pVal.FormUID))
                            Dim oMatrix As SAPbouiCOM.Matrix = uForm.Items.Item("Mat").Specific
                            Dim dt_Import As DBDataSource
                            Dim Head_Import As DBDataSource
                            ' j is reset here and its final loop value is reused after the loop to
                            ' address the single-record case.
                            j = 0
                            dt_Import = uForm.DataSources.DBDataSources.Item("@SJ_MMSOURE1")
                            Head_Import = uForm.DataSources.DBDataSources.Item("@SJ_MMSOURE")
                            Try
                                If dr.Length > 0 Then
                                    For j = 0 To dr.Length - 1
                                        ' Picks the record to fill: an empty source gets its first
                                        ' record, a filled last record gets a new one after it,
                                        ' and a last record with a blank U_OutDoc (the matrix's
                                        ' empty trailing line) is reused.
                                        If dt_Import.Size = 0 Then
                                            dt_Import.InsertRecord(0)


                                        ElseIf dt_Import.Size > 0 Then
                                            If dt_Import.GetValue("U_OutDoc", dt_Import.Size - 1) <> "" Then
                                                dt_Import.InsertRecord(dt_Import.Size)
                                            End If


                                        End If
                                        ' Every SetValue in this pass writes to Size - 1, the
                                        ' record chosen or created just above.
                                        dt_Import.SetValue("U_OutDoc", dt_Import.Size - 1, CStr(dr(j).Item("委外单号")))
                                        dt_Import.SetValue("U_OutLine", dt_Import.Size - 1, CStr(dr(j).Item("委外行号")))

                                        dt_Import.SetValue("U_SGDoc", dt_Import.Size - 1, CStr(dr(j).Item("施工单")))
                                        dt_Import.SetValue("U_DocType", dt_Import.Size - 1, CStr(dr(j).Item("工单类型")))


                                        dt_Import.SetValue("U_WODoc", dt_Import.Size - 1, CStr(dr(j).Item("生产订单")))
                                        dt_Import.SetValue("U_SalesDoc", dt_Import.Size - 1, CStr(dr(j).Item("销售订单")))
                                        dt_Import.SetValue("U_SalesLine", dt_Import.Size - 1, CStr(dr(j).Item("销售订单行")))
                                        dt_Import.SetValue("U_ItemCode", dt_Import.Size - 1, CStr(dr(j).Item("物料代码")))
                                        dt_Import.SetValue("U_ItemName", dt_Import.Size - 1, CStr(dr(j).Item("物料描述")))
                                        dt_Import.SetValue("U_RTCode", dt_Import.Size - 1, CStr(dr(j).Item("工艺代码")))
                                        dt_Import.SetValue("U_RTName", dt_Import.Size - 1, CStr(dr(j).Item("工艺描述")))
                                        dt_Import.SetValue("U_OPCode", dt_Import.Size - 1, CStr(dr(j).Item("工序代码")))
                                        dt_Import.SetValue("U_OPName", dt_Import.Size - 1, CStr(dr(j).Item("工序描述")))
                                        dt_Import.SetValue("U_SQty", dt_Import.Size - 1, CStr(dr(j).Item("加工数量")))


                                        ' U_HInQty takes the work order's received quantity from
                                        ' T6, while U_HNInQty below takes this document's received
                                        ' quantity from T2.
                                        dt_Import.SetValue("U_HInQty", dt_Import.Size - 1, CStr(dr(j).Item("工单已收货数量")))
                                        dt_Import.SetValue("U_NOutQty", dt_Import.Size - 1, CStr(dr(j).Item("本单委外数量")))
                                        dt_Import.SetValue("U_HNInQty", dt_Import.Size - 1, CStr(dr(j).Item("本单已收货数量")))
                                        ' Open quantity is outsourced minus already received; 10
                                        ' outsourced and 4 received gives 6.
                                        dt_Import.SetValue("U_NInQty", dt_Import.Size - 1, CStr(dr(j).Item("本单委外数量") - dr(j).Item("本单已收货数量")))

                                        dt_Import.SetValue("U_Weight", dt_Import.Size - 1, CStr(dr(j).Item("重量")))
                                        dt_Import.SetValue("U_Acreage", dt_Import.Size - 1, CStr(dr(j).Item("表面积")))
                                        dt_Import.SetValue("U_BaseTime", dt_Import.Size - 1, CStr(dr(j).Item("标准单件工时")))
                                        dt_Import.SetValue("U_AffiType", dt_Import.Size - 1, CStr(dr(j).Item("表面处理方式")))
                                        dt_Import.SetValue("U_CardCode", dt_Import.Size - 1, CStr(dr(j).Item("供应商代码")))
                                        dt_Import.SetValue("U_CardName", dt_Import.Size - 1, CStr(dr(j).Item("供应商描述")))
                                        dt_Import.SetValue("U_SetWay", dt_Import.Size - 1, CStr(dr(j).Item("结算类型")))

                                        dt_Import.SetValue("U_PriceBefDi", dt_Import.Size - 1, CStr(dr(j).Item("单价")))
                                        ' Line total is price times the same open quantity; price
                                        ' 2.5 with 6 open gives 15.
                                        dt_Import.SetValue("U_LineTotal", dt_Import.Size - 1, CStr(dr(j).Item("单价") * (dr(j).Item("本单委外数量") - dr(j).Item("本单已收货数量"))))

                                        dt_Import.SetValue("U_DocDueDate", dt_Import.Size - 1, CStr(dr(j).Item("交货日期")))
                                        ' Every new line takes the header's U_ReDate as its
                                        ' current due date.
                                        dt_Import.SetValue("U_NowDueDate", dt_Import.Size - 1, Head_Import.GetValue("U_ReDate", 0))


                                    Next

                                    Dim p As Integer = 0
                                    ' Compacts the lines: records other than the last whose
                                    ' U_OutDoc is blank are removed, and the survivors get
                                    ' VisOrder 1, 2, 3 in order.
                                    If dt_Import.Size > 1 Then
                                        While p < dt_Import.Size

                                            ' p is not advanced after a removal because the next
                                            ' record shifts into position p; records A, blank, B
                                            ' end as A with 1 and B with 2.
                                            If (p <> dt_Import.Size - 1 AndAlso Trim(dt_Import.GetValue("U_OutDoc", p)) = "") Then
                                                dt_Import.RemoveRecord(p)
                                            Else
                                                dt_Import.SetValue("VisOrder", p, p + 1)
                                                p += 1
                                            End If
                                        End While
                                    ElseIf dt_Import.Size = 1 Then
                                        ' After the For loop j equals dr.Length, which is 1 when
                                        ' only one record exists, so this sets VisOrder on record
                                        ' 0.
                                        dt_Import.SetValue("VisOrder", j - 1, 1)

                                    End If

                                    ' The matrix shows data-source changes only after this reload.
                                    oMatrix.LoadFromDataSource()

                                    ' Marks the receipt header as the normal outsourcing type and
                                    ' writes its fixed remark.
                                    Head_Import.SetValue("U_OutType", 0, "A")
                                    Head_Import.SetValue("U_Remark", 0, "基于 委外发货单(正常).")

                                End If
                            Catch ex As Exception
                                ' Errors while filling lines are shown in the status bar and the
                                ' popup still closes below.
                                GlobalObject.SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                            End Try


                            ' Closing fires et_FORM_CLOSE, which removes this popup's map entries.
                            oForm.Close()
                        ElseIf oRows.Count = 0 Then
                            ' Nothing selected keeps the popup open with a prompt.
                            GlobalObject.SboApplication.SetStatusBarMessage("请选择数据!", BoMessageTime.bmt_Short, False)

                        End If
                    ElseIf pVal.ItemUID = "DataLoad" And pVal.BeforeAction = False Then
                        ' Each active criterion appends its own " and ..." clause to the fixed
                        ' WHERE below; with no criteria it stays empty.
                        Dim filter As String = ""
                        Dim dr() As DataRow
                        Dim strSQL As String
                        Dim OutDoc As String = Trim(oForm.Items.Item("OutDoc").Specific.string)
                        Dim CardCode As String = Trim(oForm.Items.Item("CardCode").Specific.string)
                        Dim FFDate As String = Trim(oForm.Items.Item("PlFFDate").Specific.String)
                        Dim FTDate As String = Trim(oForm.Items.Item("PlFTDate").Specific.string)

                        ' A document number of "0" is treated the same as an empty one, meaning no
                        ' document filter.
                        If OutDoc <> "" AndAlso OutDoc <> "0" Then

                            ' Single quotes are doubled so the typed text stays inside the SQL
                            ' string literal.
                            filter &= " and  CAST(T2.DocEntry AS Nvarchar(30)) = '" & OutDoc.Replace("'", "''") & "'  "

                        End If

                        If CardCode <> "" Then

                            filter &= " and  T0.CardCode = '" & CardCode.Replace("'", "''") & "' "

                        End If

                        ' Three cases: lower bound only, upper bound only, or both, each compared
                        ' against the due date formatted as yyyyMMdd.
                        If FFDate <> "" AndAlso FTDate = "" Then

                            ' CDate re-reads the field and parses it with the current culture;
                            ' text it cannot parse throws and is reported by the outer Catch.
                            filter &= " and  CONVERT(varchar(12),T2.U_DocDueDate,112) >= " & CDate(oForm.Items.Item("PlFFDate").Specific.String).ToString("yyyyMMdd") & " "

                        ElseIf FFDate = "" AndAlso FTDate <> "" Then

                            filter &= " and  CONVERT(varchar(12),T2.U_DocDueDate,112) <= " & CDate(oForm.Items.Item("PlFTDate").Specific.String).ToString("yyyyMMdd") & " "

                        ElseIf FFDate <> "" AndAlso FTDate <> "" Then


                            filter &= " and  CONVERT(varchar(12),T2.U_DocDueDate,112) >= " & CDate(oForm.Items.Item("PlFFDate").Specific.string).ToString("yyyyMMdd") & " and   CONVERT(varchar(12),T2.U_DocDueDate,112) <= " & CDate(oForm.Items.Item("PlFTDate").Specific.string).ToString("yyyyMMdd") & ""

                        End If

                        ' Lists dispatch lines whose received quantity is below the outsourced
                        ' quantity, from purchase order lines of type 'A'. Rows with no T3 or T6
                        ' match are dropped as well, because the <> comparisons are not true
                        ' against NULL. The 委外发货单 and 委外发货单行号 aliases are the columns Select
                        ' reads.
                        strSQL = " SELECT DISTINCT T2.DocEntry 委外发货单长编号,  
				 T2.U_SGDoc 施工单 , 
				 T0.CardCode 供应商代码 , 
				 T0.CardName 供应商名称, 
                T2.U_ItemCode 物料代码, 
                T2.U_ItemName 物料描述, 
               T2.U_OPCode 工序代码, 
                T2.U_OPName 工序描述, 
                T2.U_NOutQty 委外数量, 
                T2.U_HInQty 已收货数量, 
				 T5.DocDate 委外日期 , 
				 T2.U_DocDueDate 交货日期 , 
				 T2.U_Remark 备注, T2.DocEntry 委外发货单,
				 T2.LineId 委外发货单行号, 
				 T2.U_WODoc 生产订单, 
			 	 T2.U_SalesDoc 销售订单, 
				 CASE T3.U_OutType WHEN 'A' THEN '正常订单' WHEN 'B' THEN '委外返修' ELSE '' END 委外类型  
 from OPDN t0 left join PDN1 t1 on t0.DocEntry=t1.DocEntry  
 inner join [@SJ_MMSOUDE1] t2 on t1.U_BaseEntry=t2.DocEntry and t1.U_BaseLine=t2.LineId and t1.U_BaseType=t2.Object  
 left join [@SJ_MMSOUDE] t3 on t2.DocEntry=t3.DocEntry  
 left join POR1 t4 on t4.DocEntry=t1.BaseEntry and t4.LineNum=t1.BaseLine and t4.ObjType=t1.BaseType 
 left join OPOR t5 on t4.DocEntry=t5.DocEntry 
 left join [@SJ_MMSDSPH] t6 on t2.U_SGDoc = t6.DocEntry 
 WHERE ISNULL(T2.U_HInQty,0) - ISNULL(T2.U_NOutQty,0) < 0 and T4.U_OutType = 'A' and t6.U_DocStatus <> 'B'  AND T3.U_Status <> 'C'" & filter & ""
                        ' This result is used only to decide between filling and clearing the
                        ' grid; the grid itself is filled by running the same query again below.
                        dr = PublicClass.PublicFun.Get_DataRow(strSQL, GlobalObject.Connection, "")

                        If dr.Length > 0 Then
                            Dim oGrid As SAPbouiCOM.Grid
                            ' Freezing the form while the grid is rebuilt avoids repeated redraws.
                            oForm.Freeze(True)
                            oGrid = oForm.Items.Item("Grid").Specific
                            oForm.DataSources.DataTables.Item("DataTable")
                            ' The grid's column names come from the query's aliases, which the
                            ' link and Select code look up by name.
                            oForm.DataSources.DataTables.Item(0).ExecuteQuery(strSQL)
                            oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")

                            ' Makes every column header sortable; Select and the link handler map
                            ' grid rows back to data-table rows, so sorting does not break them.
                            For j As Integer = 0 To oGrid.Columns.Count - 1
                                oGrid.Columns.Item(j).TitleObject.Sortable = True
                            Next

                            ' Setting linked object types puts link arrows on these two columns,
                            ' which raise et_MATRIX_LINK_PRESSED.
                            CObj(oGrid.Columns.Item("委外发货单长编号")).LinkedObjectType = "SJ_OUDE"
                            CObj(oGrid.Columns.Item("施工单")).LinkedObjectType = "SJ_DSPH"
                            oForm.Freeze(False)
                        Else
                            ' With no matching rows the grid is emptied so results from an earlier
                            ' load do not stay selectable.
                            GlobalObject.SboApplication.SetStatusBarMessage("当前无可收货数据!", BoMessageTime.bmt_Short, False)
                            Dim oGrid As SAPbouiCOM.Grid
                            oGrid = oForm.Items.Item("Grid").Specific
                            oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            oGrid.DataTable.Clear()
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_MATRIX_LINK_PRESSED
                    Dim DocEntry As String = ""
                    If pVal.ItemUID = "Grid" Then
                        Dim oGrid As SAPbouiCOM.Grid
                        oGrid = oForm.Items.Item("Grid").Specific
                        ' The value is read from the clicked column at the data-table row behind
                        ' the displayed row, so sorting does not change which document opens.
                        DocEntry = oGrid.DataTable.GetValue(pVal.ColUID, oGrid.GetDataTableRowIndex(pVal.Row))
                        If pVal.ColUID = "施工单" And pVal.BeforeAction = False Then
                            If DocEntry <> "" Then
                                ' oForm is reassigned to the newly created document form, so the
                                ' rest of this pass no longer refers to the popup.
                                oForm = PublicClass.PublicFun.FormCreate_Mgs(GlobalObject.SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.生产施工单.xml"), DocEntry, GlobalObject.FormCount, "", "DocNum")
                                ' Clicking F1 on the new form before showing it.
                                oForm.Items.Item("F1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                oForm.Visible = True
                            End If
                        ElseIf pVal.ColUID = "委外发货单长编号" And pVal.BeforeAction = False Then
                            If DocEntry <> "" Then
                                ' Opens the outsourced-dispatch form for the clicked document,
                                ' built from its embedded XML resource.
                                oForm = PublicClass.PublicFun.FormCreate_Mgs(GlobalObject.SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.委外发货.xml"), DocEntry, GlobalObject.FormCount, "", "DocNum")
                                oForm.Visible = True
                            End If
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    If pVal.BeforeAction = True Then
                        ' Removes both links between this popup and its parent: first the entry
                        ' keyed by the mapped value, then the popup's own key, which the lookup
                        ' needs before it is removed.
                        If GlobalObject.Module_FormModuleHas.ContainsKey(pVal.FormUID) Then
                            GlobalObject.Form_ModuleHas.Remove(GlobalObject.Module_FormModuleHas.Item(pVal.FormUID).ToString)
                            GlobalObject.Module_FormModuleHas.Remove(pVal.FormUID)
                        End If
                    End If
            End Select
        Catch ex As Exception
            ' Any other error in the handler is shown in the status bar rather than thrown back to
            ' the caller.
            GlobalObject.SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' No menu event is handled for this popup, and BubbleEvent is left unchanged.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

    End Sub

End Class
End Namespace
