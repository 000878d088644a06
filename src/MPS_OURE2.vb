' Lets the user pick open lines from return-type outsourcing shipment documents and copies them
' into the line data source of a parent form. The "DataLoad" click builds filters from this form's
' fields and from the parent header's card code and out type. It then fills the grid with lines
' whose shipped quantity exceeds the received quantity. The "Select" click turns the selected grid
' rows into DocEntry*LineId keys, re-reads their full details, writes them into the parent's
' @SJ_MMSOURE1 rows, reloads its matrix, marks the header, and closes this form. The parent is
' found through GlobalObject.Module_FormModuleHas keyed by this form's UID, and the close handler
' removes that link, so DataLoad must fill the grid before Select has anything to copy.
Namespace MMS
Public Class MPS_OURE2
    Inherits BaseForm
    Public Shared WsType As String
    Public Shared TransType As String

    ''' <summary>
    ''' Reacts only to after-action clicks on the "Select" and "DataLoad" items and to the
    ''' before-action form close; BubbleEvent is never changed, so no event is cancelled.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim objForm As SAPbouiCOM.Form = GlobalObject.SboApplication.Forms.Item(FormUID)
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    If pVal.ItemUID = "Select" And pVal.BeforeAction = False Then
                        Dim objGrid As SAPbouiCOM.Grid = objForm.Items.Item("Grid").Specific
                        Dim objSelectRows As SAPbouiCOM.SelectedRows = objGrid.Rows.SelectedRows
                        Dim LineKeys As String = "("
                        Dim sSql As String
                        If objSelectRows.Count > 0 Then
                            For i As Integer = 0 To objSelectRows.Count - 1
                                ' The grid is sortable, so GetDataTableRowIndex maps each selected
                                ' visual row back to its DataTable row before the key columns are
                                ' read.
                                LineKeys = LineKeys & "'" & objGrid.DataTable.GetValue("委外发货单", objGrid.GetDataTableRowIndex(objSelectRows.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder))) & "*" & objGrid.DataTable.GetValue("委外发货单行号", objGrid.GetDataTableRowIndex(objSelectRows.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder))) & "',"
                            Next
                            ' The closing '' entry absorbs the trailing comma left by the loop.
                            LineKeys &= "'')"
                            ' Rebuilds each selected line's key as DocEntry + '*' + LineId so it
                            ' matches the IN list; the header join is inner, while the join on
                            ' U_SGDoc is a LEFT JOIN so lines without a matching work document are
                            ' still returned.
                            sSql = " SELECT T2.DocEntry 委外单号,
         T0.LineId 委外行号, 
         ISNULL(T2.U_OutType,'A')   委外类型, 
         CONVERT(varchar(12),ISNULL(T2.U_DocDueDate,''),112) 表头交货日期, 
         ISNULL(T0.U_SGDoc,'') 施工单, 
         ISNULL(T0.U_DocType,'')  工单类型, 
         ISNULL(T0.U_SetWay,'') 结算类型, 
         ISNULL(T0.U_Weight ,0) 重量, 
         ISNULL(T0.U_Acreage ,0) 表面积, 
         ISNULL(T0.U_BaseTime ,0) 标准单件工时, 
         ISNULL(T0.U_AffiType ,'') 表面处理方式, 
         ISNULL(T0.U_PriceBefDi,0) 单价, 
         ISNULL(T0.U_LineTotal,0) 总计, 
         ISNULL(T0.U_WODoc,'') 生产订单, 
         ISNULL(T0.U_SalesDoc,'') 销售订单, 
         ISNULL(T0.U_SalesLine,'') 销售订单行, 
         ISNULL(T0.U_ItemCode,'') 物料代码, 
         ISNULL(T0.U_ItemName,'') 物料描述, 
         ISNULL(T0.U_RTCode,'') 工艺代码, 
         ISNULL(T0.U_RTName,'') 工艺描述, 
         ISNULL(T0.U_OPCode,'') 工序代码, 
         ISNULL(T0.U_OPName,'') 工序描述, 
         ISNULL(T0.U_SQty ,0)加工数量, 
         ISNULL(T1.U_FeeQty,0) 工单已收货数量, 
         ISNULL(T0.U_HInQty,0) 本单已收货数量, 
         ISNULL(T0.U_CardCode,'') 供应商代码 , 
         ISNULL(T0.U_CardName,'') 供应商描述, 
         ISNULL(T2.U_CardCode,'') 主表供应商代码 , 
         ISNULL(T2.U_CardName,'') 主表供应商描述, 
         ISNULL(T0.U_NOutQty,0) 本单委外数量, 
         CONVERT(varchar(12),ISNULL(T0.U_DocDueDate,''),112) 交货日期, 
         ISNULL(T0.U_Remark,'') 备注 
 FROM [@SJ_MMSOUDE1] T0 LEFT JOIN [@SJ_MMSDSPH] T1 ON T0.U_SGDoc = T1.DocEntry 
                      JOIN [@SJ_MMSOUDE] T2 ON T0.DocEntry = T2.DocEntry 
 WHERE  (CAST(T0.DocEntry AS Nvarchar(30))  + '*' + CAST(T0.lineID AS Nvarchar(30))) IN " & LineKeys & ""
                            Dim itemRows() As System.Data.DataRow = PublicClass.PublicFun.Get_DataRow(sSql, GlobalObject.Connection, "")
                            Dim j As Integer = 0
                            ' The parent form UID was registered under this form's UID when it was
                            ' opened; a missing entry throws and is reported by the outer Catch.
                            Dim oform As SAPbouiCOM.Form = GlobalObject.SboApplication.Forms.Item(GlobalObject.Module_FormModuleHas(pVal.FormUID))
                            Dim objMatrix As SAPbouiCOM.Matrix = oform.Items.Item("Mat").Specific
                            Dim dbSource, dbSource1 As SAPbouiCOM.DBDataSource
                            dbSource = oform.DataSources.DBDataSources.Item("@SJ_MMSOURE1")
                            dbSource1 = oform.DataSources.DBDataSources.Item("@SJ_MMSOURE")
                            Try
                                If itemRows.Length > 0 Then
                                    For j = 0 To itemRows.Length - 1
                                        ' A trailing row with an empty U_OutDoc is reused instead
                                        ' of appending a new one, so a blank matrix line is filled
                                        ' first; otherwise a new record is added at the end.
                                        If dbSource.Size = 0 OrElse (dbSource.Size > 0 AndAlso dbSource.GetValue("U_OutDoc", dbSource.Size - 1) <> "") Then
                                            dbSource.InsertRecord(dbSource.Size)
                                        End If
                                        ' Every SetValue below targets Size - 1, which is the row
                                        ' just ensured by the check above.
                                        dbSource.SetValue("U_OutDoc", dbSource.Size - 1, itemRows(j)("委外单号"))
                                        dbSource.SetValue("U_OutLine", dbSource.Size - 1, itemRows(j)("委外行号"))
                                        dbSource.SetValue("U_SGDoc", dbSource.Size - 1, itemRows(j)("施工单"))
                                        dbSource.SetValue("U_DocType", dbSource.Size - 1, itemRows(j)("工单类型"))
                                        dbSource.SetValue("U_WODoc", dbSource.Size - 1, itemRows(j)("生产订单"))
                                        dbSource.SetValue("U_SalesDoc", dbSource.Size - 1, itemRows(j)("销售订单"))
                                        dbSource.SetValue("U_SalesLine", dbSource.Size - 1, itemRows(j)("销售订单行"))
                                        dbSource.SetValue("U_ItemCode", dbSource.Size - 1, itemRows(j)("物料代码"))
                                        dbSource.SetValue("U_ItemName", dbSource.Size - 1, itemRows(j)("物料描述"))
                                        dbSource.SetValue("U_RTCode", dbSource.Size - 1, itemRows(j)("工艺代码"))
                                        dbSource.SetValue("U_RTName", dbSource.Size - 1, itemRows(j)("工艺描述"))
                                        dbSource.SetValue("U_OPCode", dbSource.Size - 1, itemRows(j)("工序代码"))
                                        dbSource.SetValue("U_OPName", dbSource.Size - 1, itemRows(j)("工序描述"))
                                        dbSource.SetValue("U_SQty", dbSource.Size - 1, itemRows(j)("加工数量"))
                                        ' U_HInQty receives the work-document received quantity
                                        ' from the LEFT JOIN, while U_HNInQty below receives this
                                        ' shipment line's own received quantity.
                                        dbSource.SetValue("U_HInQty", dbSource.Size - 1, itemRows(j)("工单已收货数量"))
                                        dbSource.SetValue("U_NOutQty", dbSource.Size - 1, itemRows(j)("本单委外数量"))
                                        dbSource.SetValue("U_HNInQty", dbSource.Size - 1, itemRows(j)("本单已收货数量"))
                                        ' Remaining quantity is shipped minus already received on
                                        ' this line; for example, 10 shipped and 4 received gives
                                        ' 6.
                                        dbSource.SetValue("U_NInQty", dbSource.Size - 1, itemRows(j)("本单委外数量") - itemRows(j)("本单已收货数量"))
                                        dbSource.SetValue("U_Weight", dbSource.Size - 1, itemRows(j)("重量"))
                                        dbSource.SetValue("U_Acreage", dbSource.Size - 1, itemRows(j)("表面积"))
                                        dbSource.SetValue("U_BaseTime", dbSource.Size - 1, itemRows(j)("标准单件工时"))
                                        dbSource.SetValue("U_AffiType", dbSource.Size - 1, itemRows(j)("表面处理方式"))

                                        dbSource.SetValue("U_CardCode", dbSource.Size - 1, itemRows(j)("供应商代码"))
                                        dbSource.SetValue("U_CardName", dbSource.Size - 1, itemRows(j)("供应商描述"))

                                        dbSource.SetValue("U_SetWay", dbSource.Size - 1, itemRows(j)("结算类型"))
                                        dbSource.SetValue("U_PriceBefDi", dbSource.Size - 1, itemRows(j)("单价"))
                                        ' The line total is recomputed from unit price times
                                        ' remaining quantity, not taken from the stored total;
                                        ' price 2.5 with 6 remaining gives 15.
                                        dbSource.SetValue("U_LineTotal", dbSource.Size - 1, itemRows(j)("单价") * (itemRows(j)("本单委外数量") - itemRows(j)("本单已收货数量")))
                                        dbSource.SetValue("U_DocDueDate", dbSource.Size - 1, itemRows(j)("交货日期"))
                                        ' Each copied line takes the header's U_ReDate from row 0
                                        ' as its current due date.
                                        dbSource.SetValue("U_NowDueDate", dbSource.Size - 1, dbSource1.GetValue("U_ReDate", 0))
                                    Next
                                    ' The matrix shows data-source changes only after this reload.
                                    objMatrix.LoadFromDataSource()
                                    ' The header type and remark are set only when at least one
                                    ' line was copied.
                                    dbSource1.SetValue("U_OutType", 0, "B")
                                    dbSource1.SetValue("U_Remark", 0, "基于 委外发货单(返修).")
                                End If
                            Catch ex As Exception
                                ' A failure while copying is shown on the status bar, and the form
                                ' is still closed below.
                                GlobalObject.SboApplication.SetStatusBarMessage(ex.ToString(), SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                            End Try
                            ' Once any rows were selected, the chooser closes whether or not the
                            ' copy succeeded.
                            objForm.Close()
                        ElseIf objSelectRows.Count = 0 Then
                            GlobalObject.SboApplication.SetStatusBarMessage("请选择数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        End If

                    ElseIf pVal.ItemUID = "DataLoad" And pVal.BeforeAction = False Then
                        Dim CondStr As String = ""
                        Dim sSql As String = ""
                        Dim objGrid As SAPbouiCOM.Grid
                        ' Filter inputs are trimmed; an empty value means no condition for that
                        ' field.
                        Dim OutDocNo = Trim(objForm.Items.Item("OutDoc").Specific.string)
                        Dim CardCode = Trim(objForm.Items.Item("CardCode").Specific.string)
                        Dim BeginDate = Trim(objForm.Items.Item("PlFFDate").Specific.String)
                        Dim EndDate = Trim(objForm.Items.Item("PlFTDate").Specific.string)
                        Dim oform As SAPbouiCOM.Form = GlobalObject.SboApplication.Forms.Item(GlobalObject.Module_FormModuleHas(pVal.FormUID))
                        Dim dbSource1, dbSource2 As SAPbouiCOM.DBDataSource
                        Dim ReCardCode As String
                        Dim OutType As String
                        dbSource1 = oform.DataSources.DBDataSources.Item("@SJ_MMSOURE1")
                        dbSource2 = oform.DataSources.DBDataSources.Item("@SJ_MMSOURE")
                        ' The search is limited to the parent header's current supplier and out
                        ' type when these are filled.
                        ReCardCode = Trim(dbSource2.GetValue("U_CardCode", 0))
                        OutType = Trim(dbSource2.GetValue("U_OutType", 0))
                        ' A document number of "0" is treated the same as an empty one.
                        If OutDocNo <> "" AndAlso OutDocNo <> "0" Then
                            CondStr = CondStr & " and  CAST(T0.DocEntry AS Nvarchar(30)) = '" & Replace(OutDocNo, "'", "''") & "'  "
                        End If
                        If ReCardCode <> "" Then
                            CondStr = CondStr & " and  T0.U_CardCode = '" & Replace(ReCardCode, "'", "''") & "' "
                        End If
                        If OutType <> "" Then
                            CondStr = CondStr & " and  T0.U_OutType = '" & Replace(OutType, "'", "''") & "'  "
                        End If

                        ' Dates are parsed with CDate and compared as yyyyMMdd text against the
                        ' header date converted with style 112. The three branches cover start
                        ' only, end only, or both.
                        If BeginDate <> "" AndAlso EndDate = "" Then
                            CondStr = CondStr & " and  CONVERT(varchar(12),T0.U_DocDate,112) >= " & CDate(objForm.Items.Item("PlFFDate").Specific.String).ToString("yyyyMMdd") & " "
                        ElseIf BeginDate = "" AndAlso EndDate <> "" Then
                            CondStr = CondStr & " and  CONVERT(varchar(12),T0.U_DocDate,112) <= " & CDate(objForm.Items.Item("PlFTDate").Specific.string).ToString("yyyyMMdd") & " "
                        ElseIf BeginDate <> "" AndAlso EndDate <> "" Then
                            CondStr = CondStr & " and  CONVERT(varchar(12),T0.U_DocDate,112) >= " & CDate(objForm.Items.Item("PlFFDate").Specific.string).ToString("yyyyMMdd") & " and   CONVERT(varchar(12),U_DocDate,112) <= " & CDate(objForm.Items.Item("PlFTDate").Specific.string).ToString("yyyyMMdd") & ""
                        End If
                        ' DISTINCT with the WHERE clause keeps lines whose received quantity is
                        ' still below the shipped quantity, on documents of type 'B' whose status
                        ' is not 'C'. The CASE maps the type code to a display label.
                        sSql = " SELECT DISTINCT T0.DocNum 委外发货编号, 
				 T1.U_SGDoc 施工单 , 
                 T1.U_ItemCode 物料代码, 
                 T1.U_ItemName 物料描述, 
                 T1.U_OPCode 工序代码, 
                 T1.U_OPName 工序描述, 
                 T1.U_NOutQty 委外数量, 
                 T1.U_HInQty 已收货数量, 
				 T0.U_DocDate 委外日期 , 
				 T1.U_Remark 备注, T0.DocEntry 委外发货单,
				 T1.LineId 委外发货单行号, 
				 T1.U_WODoc 生产订单, 
			 	 T1.U_SalesDoc 销售订单, 
				 CASE T0.U_OutType WHEN 'A' THEN '正常订单' WHEN 'B' THEN '委外返修' ELSE '' END 委外类型  
 FROM [@SJ_MMSOUDE] T0 JOIN [@SJ_MMSOUDE1] T1 ON T0.DocEntry = T1.DocEntry  
 WHERE ISNULL(T1.U_HInQty,0) - ISNULL(T1.U_NOutQty,0) < 0 and T0.U_OutType = 'B'  AND T0.U_Status <> 'C' " & CondStr & ""
                        ' The query is first run into DataRows only to test whether it returns
                        ' anything; the grid is filled by a second run below.
                        Dim ItemRows As DataRow() = PublicClass.PublicFun.Get_DataRow(sSql, GlobalObject.Connection, "")
                        If ItemRows.Length > 0 Then
                            ' Freezing suppresses redraws while the grid is rebound and
                            ' reconfigured.
                            objForm.Freeze(True)
                            objGrid = objForm.Items.Item("Grid").Specific
                            Dim o = objForm.DataSources.DataTables.Item("DataTable")
                            ' The query runs on the DataTable at index 0, but the grid is then
                            ' bound by the name "DataTable". Both must refer to the same table for
                            ' the results to appear.
                            objForm.DataSources.DataTables.Item(0).ExecuteQuery(sSql)
                            objGrid.DataTable = objForm.DataSources.DataTables.Item("DataTable")
                            ' The DocEntry column is hidden only in the grid; Select still reads
                            ' it from the DataTable.
                            objGrid.Columns.Item("委外发货单").Visible = False
                            ' All columns are made sortable, which is why Select maps visual rows
                            ' through GetDataTableRowIndex.
                            For i As Integer = 0 To objGrid.Columns.Count - 1 Step +1
                                objGrid.Columns.Item(i).TitleObject.Sortable = True
                            Next
                            objForm.Freeze(False)
                        Else
                            ' With no matching lines, the grid is rebound and cleared so stale
                            ' results from an earlier load are not selectable.
                            GlobalObject.SboApplication.SetStatusBarMessage("当前无可委外数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            objGrid = objForm.Items.Item("Grid").Specific
                            objGrid.DataTable = objForm.DataSources.DataTables.Item("DataTable")
                            objGrid.DataTable.Clear()
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    ' The cleanup runs before the close so that both registry entries still
                    ' resolve.
                    If pVal.BeforeAction = True Then
                        If GlobalObject.Module_FormModuleHas.ContainsKey(pVal.FormUID) Then
                            ' The parent UID is read from Module_FormModuleHas before that entry
                            ' is removed on the next line; reversing the two removals would lose
                            ' the key needed here.
                            GlobalObject.Form_ModuleHas.Remove(GlobalObject.Module_FormModuleHas(pVal.FormUID).ToString)
                            GlobalObject.Module_FormModuleHas.Remove(pVal.FormUID)
                        End If
                    End If

                Case Else
            End Select
        Catch ex As Exception
            GlobalObject.SboApplication.SetStatusBarMessage(ex.ToString(), SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' This form handles no menu events.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

    End Sub
End Class
End Namespace
