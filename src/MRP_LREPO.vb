' Drives a picker form that lists subcontracted work-order operations and copies the chosen ones
' into a matrix on another form. Clicking DataLoad queries @SJ_MMSDSPH, narrowed by the order
' number typed in OWORNO if one is given, and binds the result to the grid. Clicking Select builds
' a quoted DocEntry list from the selected grid rows, queries the full details, writes them into
' the @SJ_MMSREPO1 data source of the form mapped in Module_FormModuleHas, then closes this form.
' Closing removes this form's entries from Module_FormModuleHas and Form_ModuleHas, which is why
' Select looks up the target form before it closes.
Imports PublicClass

Namespace MMS
Public Class MRP_LREPO
    Inherits BaseForm

    Public Sub S_SBO_Application_ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.IItemEvent, ByRef BubbleEvent As Boolean)
    End Sub
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oFm As SAPbouiCOM.Form = SboApplication.Forms.Item(FormUID)
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    ' Runs only after the click has been processed (BeforeAction False), so the
                    ' grid selection is final.
                    If pVal.ItemUID = "Select" And pVal.BeforeAction = False Then
                        Dim sFilter As String = "("
                        Dim oGrid As SAPbouiCOM.Grid = oFm.Items.Item("Grid").Specific
                        Dim oRows As SAPbouiCOM.SelectedRows = oGrid.Rows.SelectedRows
                        If oRows.Count > 0 Then
                            For i = 0 To oRows.Count - 1
                                ' GetDataTableRowIndex turns the selected grid row, taken in
                                ' selection order, into its data table row so the right 施工单 value
                                ' is read. Each value is trimmed, has single quotes doubled and is
                                ' wrapped in quotes with a trailing comma.
                                sFilter = sFilter & "'" & Replace(Trim(CStr(oGrid.DataTable.GetValue("施工单", oGrid.GetDataTableRowIndex(oRows.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder))))), "'", "''") & "',"
                            Next
                            ' The closing '' entry completes the list after the last comma, e.g.
                            ' two rows 12 and 15 give ('12','15','').
                            sFilter &= "'')"
                            ' DocEntry is cast to nvarchar so it can be compared with the quoted
                            ' strings in the list. The U_ORNO column is aliased with
                            ' MMS_INIT.sTitleKeyName, and the same name is read back when the row
                            ' is copied. 剩余报工数量 is U_SQty minus U_FeeQty, with nulls taken as 0.
                            ' Dates use CONVERT style 112 (yyyymmdd) and times style 108
                            ' (hh:mi:ss).
                            Dim sSql As String = " SELECT DISTINCT ISNULL(t1.U_WODoc,'')  [生产订单],
				 ISNULL(t1.DocEntry,'')  施工单号, 
				 ISNULL(t1.U_ORNO,'')  " & MMS_INIT.sTitleKeyName & ",
				 ISNULL(t1.U_DTL010,'')  关键字明细,
				 ISNULL(t1.U_ItemCode,'') 物料代码, 
				 ISNULL(t1.U_ItemName,'') 物料描述, 
				 ISNULL(t2.BuyUnitMsr,'') 采购单位, 
				 ISNULL(t1.U_DocType,'') 单据类型, 
				 ISNULL(t1.U_SQty,0) - ISNULL(t1.U_FeeQty,0) 剩余报工数量 ,
				 ISNULL(t1.U_RTCode,'') 工艺代码,
				 ISNULL(t1.U_RTName,'') 工艺名称, 
				 ISNULL(t1.U_OPCode,'') 工序代码,
				 ISNULL(t1.U_OPName,'') 工序名称, 
				 ISNULL(t1.U_OPDesc,'') 工序内容,
				 ISNULL(t1.U_OPType2,'') 工序位置, 
				 ISNULL(t1.U_NOPCode,'') 下道转入工序, 
				 ISNULL(t1.U_OPType,'') 检验类型, 
				 ISNULL(t1.U_CardCode,'') 委外商代码,
				 ISNULL(t1.U_CardName,'') 委外商名称,
				 ISNULL(t3.U_AccRate,0) 单价, 
				 ISNULL(t1.U_DeptCode,'') 车间代码,
				 ISNULL(t1.U_Wcenter,'') 工作中心, 
				 ISNULL(t1.U_Shift,'') 班组, 
				 ISNULL(CONVERT(varchar(12),t1.U_FrDate,112),'') 生产开始日期, 
				 ISNULL(CONVERT(varchar(12),t1.U_FrTime,108),'') 生产开始时间, 
				 ISNULL(CONVERT(varchar(12),t1.U_ToDate,112),'') 生产结束日期, 
				 ISNULL(CONVERT(varchar(12),t1.U_ToTime,108),'') 生产结束时间, 
				 ISNULL(t1.U_SQty,0) 加工件数, 
				 ISNULL(t1.U_Remark,'') 备注, 
				 ISNULL(t1.U_WIPQty,0) [WIP数量],
				 ISNULL(t1.U_FeeQty,0) [已报工数量],
				 ISNULL(t1.U_PurQty,0) [已采购数量]   
 FROM [@SJ_MMSDSPH] t1 LEFT Join OITM T2 On ISNULL(t1.U_ItemCode,'') = T2.ItemCode  
 LEFT JOIN [@SJ_MMSPOUT] T3 ON ISNULL(t1.U_ItemCode,'') = ISNULL(t3.U_ItemCode,'') 
          AND  ISNULL(t1.U_BOMCode,'') = ISNULL(t3.U_BOMCode,'') 
          AND ISNULL(t1.U_CardCode,'') = ISNULL(t3.U_CardCode,'') 
          AND ISNULL(t1.U_OPCode,'') = ISNULL(t3.U_OPCode,'') 
 where  cast(t1.DocEntry as nvarchar(30)) 
 IN  " & sFilter & ""
                            Dim dr() As DataRow
                            dr = Get_DataRow(sSql, Connection, "")
                            ' Module_FormModuleHas maps this picker's UID to the UID of the form
                            ' that receives the rows, and that form owns the Mat matrix.
                            Dim sForm As SAPbouiCOM.Form = SboApplication.Forms.Item(Module_FormModuleHas(pVal.FormUID))
                            Dim oMatrix As SAPbouiCOM.Matrix = sForm.Items.Item("Mat").Specific
                            Dim objdbDataSource As SAPbouiCOM.DBDataSource = sForm.DataSources.DBDataSources.Item("@SJ_MMSREPO1")

                            ' Clearing first means the matrix ends up holding only this selection
                            ' and none of its earlier lines.
                            objdbDataSource.Clear()

                            ' Freezing stops the form redrawing on every SetValue. The Finally
                            ' unfreezes it even when a row fails.
                            sForm.Freeze(True)
                            Try
                                If dr.Length > 0 Then
                                    For i = 0 To dr.Length - 1
                                        ' Records are inserted at index i, so the data source
                                        ' keeps the query's row order.
                                        objdbDataSource.InsertRecord(i)
                                        objdbDataSource.SetValue("U_WODoc", i, CStr(dr(i)("生产订单")))
                                        objdbDataSource.SetValue("U_SGDoc", i, CStr(dr(i)("施工单号")))
                                        objdbDataSource.SetValue("U_ORNO", i, CStr(dr(i)(MMS_INIT.sTitleKeyName & "")))
                                        objdbDataSource.SetValue("U_DTL010", i, CStr(dr(i)("关键字明细")))
                                        ' This is the rate from the joined @SJ_MMSPOUT row. It may
                                        ' be overwritten by the lookup further down.
                                        objdbDataSource.SetValue("U_TaxPrice", i, CStr(dr(i)("单价")))
                                        objdbDataSource.SetValue("U_ItemCode", i, CStr(dr(i)("物料代码")))
                                        objdbDataSource.SetValue("U_ItemName", i, CStr(dr(i)("物料描述")))
                                        objdbDataSource.SetValue("U_Unit", i, CStr(dr(i)("采购单位")))
                                        objdbDataSource.SetValue("U_DocType", i, CStr(dr(i)("单据类型")))
                                        objdbDataSource.SetValue("U_RTCode", i, CStr(dr(i)("工艺代码")))
                                        objdbDataSource.SetValue("U_RTName", i, CStr(dr(i)("工艺名称")))
                                        objdbDataSource.SetValue("U_OPCode", i, CStr(dr(i)("工序代码")))
                                        objdbDataSource.SetValue("U_OPName", i, CStr(dr(i)("工序名称")))
                                        objdbDataSource.SetValue("U_OPDesc", i, CStr(dr(i)("工序内容")))
                                        objdbDataSource.SetValue("U_OPType2", i, CStr(dr(i)("工序位置")))
                                        objdbDataSource.SetValue("U_NOPCode", i, CStr(dr(i)("下道转入工序")))
                                        objdbDataSource.SetValue("U_OPType", i, CStr(dr(i)("检验类型")))
                                        objdbDataSource.SetValue("U_CardCode", i, CStr(dr(i)("委外商代码")))
                                        objdbDataSource.SetValue("U_CardName", i, CStr(dr(i)("委外商名称")))
                                        objdbDataSource.SetValue("U_FrDate", i, CStr(dr(i)("生产开始日期")))
                                        objdbDataSource.SetValue("U_StartTime", i, CStr(dr(i)("生产开始时间")))
                                        objdbDataSource.SetValue("U_ToDate", i, CStr(dr(i)("生产结束日期")))
                                        objdbDataSource.SetValue("U_EndTime", i, CStr(dr(i)("生产结束时间")))
                                        objdbDataSource.SetValue("U_ProQty", i, CStr(dr(i)("加工件数")))
                                        objdbDataSource.SetValue("U_PurQty", i, CStr(dr(i)("已采购数量")))
                                        objdbDataSource.SetValue("U_Memo", i, CStr(dr(i)("备注")))
                                        ' Remaining quantity is processing quantity minus
                                        ' purchased quantity, e.g. 10 and 4 give 6.
                                        objdbDataSource.SetValue("U_RMQty", i, CStr((CDbl(dr(i)("加工件数")) - CDbl(dr(i)("已采购数量")))))
                                        ' A second lookup matches @SJ_MMSPOUT on supplier, item,
                                        ' routing and operation codes, where the join matched on
                                        ' BOM code. Quotes are doubled as in the filter.
                                        sSql = "select U_AccRate  from [@SJ_MMSPOUT] where  U_CardCode = '" & Replace(dr(i)("委外商代码") & "", "'", "''") & "' and  " & vbLf & "U_ItemCode = '" & Replace(dr(i)("物料代码") & "", "'", "''") & "' and U_RTCode = '" & Replace(dr(i)("工艺代码") & "", "'", "''") & "' and U_OPCode = '" & Replace(dr(i)("工序代码") & "", "'", "''") & "'"
                                        RecordSet = Get_DataRow(sSql, Connection, "")
                                        ' When the lookup finds a rate, its first column replaces
                                        ' the joined rate. Otherwise the joined rate stays.
                                        If RecordSet.Length > 0 Then
                                            objdbDataSource.SetValue("U_TaxPrice", i, CStr(RecordSet(0)(0)))
                                        End If
                                    Next
                                End If
                            Catch ex As Exception
                                ' Rows written before the failure are still shown in the matrix.
                                ' The exception is then rethrown to the outer handler.
                                oMatrix.LoadFromDataSource()
                                Throw
                            Finally
                                sForm.Freeze(False)
                            End Try
                            ' The picker closes before the matrix loads. sForm and oMatrix were
                            ' already resolved, so they do not depend on the mapping that the
                            ' close removes.
                            oFm.Close()
                            oMatrix.LoadFromDataSource()
                        ElseIf oRows.Count = 0 Then
                            SboApplication.SetStatusBarMessage("请选择数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        End If
                    ElseIf pVal.ItemUID = "DataLoad" And pVal.BeforeAction = False Then
                        Dim oGrid As SAPbouiCOM.Grid
                        Dim sFilter As String = ""
                        ' An empty OWORNO leaves the filter empty, so every qualifying row is
                        ' listed.
                        Dim sWODoc As String = CStr(oFm.Items.Item("OWORNO").Specific.string)
                        oGrid = oFm.Items.Item("Grid").Specific
                        If sWODoc <> "" Then
                            sFilter = sFilter & " And t1.U_WODoc = '" & Replace(sWODoc, "'", "''") & "' "
                        End If

                        ' Lists only rows where U_PurQty is below U_SQty plus U_FaiInQty, the
                        ' item's U_IsMRP is 'A' and the row has U_Subcont 'Y'. 是否检验 shows 是 only
                        ' for U_IsCheck 'Y' and is blank otherwise.
                        Dim sSql As String = "select Distinct t1.U_SalesDoc  销售订单, 
                t1.U_WODoc 生产订单 , 
                t1.DocEntry 施工单,  
				 t1.U_ItemCode 物料代码,  
				 T2.ItemName 物料描述, 
				 t1.U_RTCode 工艺代码, 
				 t1.U_OPCode 工序代码, 
				 t1.U_OPName 工序名称,  
				 t1.U_OPDesc 工序内容,  
				 ISNULL(t1.U_SQty,0) - ISNULL(t1.U_PurQty,0)     待采购数量,  
				 ISNULL(t1.U_PurQty,0) - ISNULL(t1.U_FeeQty,0) 已外发未报工数量,  
				 case ISNULL(T1.U_IsCheck,'N') 
					  WHEN 'N' THEN '' 
					  WHEN 'Y' THEN '是' 
					  ELSE '' 
					  END  是否检验,    
				 t1.U_NOPCode 下道转入工序   
 From [@SJ_MMSDSPH] t1 join OITM T2 on T1.U_ItemCode = T2.ItemCode  
 Where (Isnull(t1.U_PurQty,0)-Isnull(t1.U_SQty,0)-Isnull(t1.U_FaiInQty,0)<0)  
	and T2.U_IsMRP = 'A'   
	and T1.U_Subcont = 'Y' 
" & sFilter & ""
                        Dim dr() As DataRow
                        ' This run only checks whether any rows match. The same SQL is run again
                        ' into the form's data table for display.
                        dr = Get_DataRow(sSql, Connection, "")
                        If dr.Length > 0 Then
                            Try
                                oFm.Freeze(True)
                                oFm.DataSources.DataTables.Item("DataTable")
                                ' ExecuteQuery refills the first data table, and that table is
                                ' then bound to the grid by name.
                                oFm.DataSources.DataTables.Item(0).ExecuteQuery(sSql)
                                oGrid.DataTable = oFm.DataSources.DataTables.Item("DataTable")
                                ' Linked object types turn these columns into link arrows that
                                ' open the referenced records.
                                oGrid.Columns.Item("生产订单").LinkedObjectType = "202"
                                oGrid.Columns.Item("物料代码").LinkedObjectType = "4"
                                oGrid.Columns.Item("销售订单").LinkedObjectType = "17"
                                oGrid.Columns.Item("施工单").LinkedObjectType = "SJ_DSPH"
                            Catch ex As Exception

                                Throw
                            Finally
                                oFm.Freeze(False)
                            End Try
                        Else
                            SboApplication.SetStatusBarMessage("当前无反馈数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            ' Binding and then clearing the table empties the grid, so results
                            ' from an earlier load are not left on screen.
                            oGrid.DataTable = oFm.DataSources.DataTables.Item("DataTable")
                            oGrid.DataTable.Clear()
                        End If


                    End If
                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    If pVal.BeforeAction Then
                        ' The ContainsKey check keeps a close from failing when this form was
                        ' never registered. The Form_ModuleHas entry is keyed by the mapped value,
                        ' so it is removed before the mapping itself.
                        If Module_FormModuleHas.ContainsKey(pVal.FormUID) Then
                            Form_ModuleHas.Remove(Module_FormModuleHas(pVal.FormUID).ToString)
                            Module_FormModuleHas.Remove(pVal.FormUID)
                        End If
                    End If

            End Select
        Catch ex As Exception
            ' Every exception from either click path, including the ones rethrown above, ends up
            ' here as a status-bar error with the full exception text.
            SboApplication.SetStatusBarMessage(ex.ToString(), SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

    End Sub

End Class
End Namespace
