' Lists dispatch-sheet rows from [@SJ_MMSDSPH] that still have quantity left to receive, and
' copies the rows the user picks into the "Mat" matrix of another open form. A "DataLoad" click
' filters and fills the "Grid"; a "Select" click reads the selected rows' 施工单编号, queries their
' full detail, and writes it into the other form's @SJ_MMSPREC1 data source, then closes this
' form. That other form is found through Module_FormModuleHas, keyed by this form's UID. Closing
' the form removes this form's entries from Module_FormModuleHas and Form_ModuleHas. "Select"
' works only on rows that a prior "DataLoad" put into the grid.
Namespace MMS
''' <summary>
''' Handles events through the ItemEvent override; the MenuEvent override and the extra IItemEvent
''' handler do nothing.
''' </summary>
Public Class MRP_LPREC : Inherits BaseForm

    ''' <summary>
    ''' Has an empty body, so it has no effect on any event.
    ''' </summary>
    Public Sub S_SBO_Application_ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.IItemEvent, ByRef BubbleEvent As Boolean)

    End Sub

    ''' <summary>
    ''' Click and combo branches act only after SAP has processed the event, while the close branch
    ''' acts before the form closes. Any exception not caught inside a branch ends up in the outer
    ''' Catch and is shown as a status-bar error.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.Item(FormUID)
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    If pVal.ItemUID = "Select" And pVal.BeforeAction = False Then
                        Dim Grid1 As SAPbouiCOM.Grid
                        Dim oSelRows As SAPbouiCOM.SelectedRows

                        Grid1 = oForm.Items.Item("Grid").Specific
                        ' Selected-row indices refer to grid rows, so each one is mapped through
                        ' GetDataTableRowIndex before the data table is read.
                        oSelRows = Grid1.Rows.SelectedRows
                        Dim i As Integer
                        Dim sSql As String = ""
                        Dim sWhere As String = ""
                        If oSelRows.Count > 0 Then
                            Dim strWOCodes As String
                            Dim strItem = "From"
                            strWOCodes = "("
                            For i = 0 To oSelRows.Count - 1
                                ' Each 施工单编号 is trimmed, has its single quotes doubled, and is
                                ' quoted for a SQL IN list. Selecting sheets 12 and 15 builds
                                ' ('12','15', at this point.
                                strWOCodes += "'" + Replace(Trim(Grid1.DataTable.GetValue("施工单编号", Grid1.GetDataTableRowIndex(oSelRows.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))), "'", "''") + "',"
                            Next
                            ' The trailing empty literal closes the list after the last comma,
                            ' turning ('12','15', into ('12','15','').
                            strWOCodes += "'')"

                            Dim rsDR As DataRow()
                            ' DocEntry is cast to nvarchar so it can match the quoted string list.
                            ' The column aliases are the keys read back by rsDR(iArray).Item
                            ' below, so renaming one breaks the copy. 可入库数量 is U_QuaQty minus
                            ' U_HstQty when U_IsCheck is 'Y', and U_FeeQty minus U_HstQty
                            ' otherwise. For example, with U_IsCheck 'N', U_FeeQty 10 and U_HstQty
                            ' 4, it is 6.
                            sSql = " select t1.U_SalesDoc  销售订单,ISNULL(t1.U_WODoc,'')  [生产订单],ISNULL(t1.DocEntry,'')  施工单号, " & vbLf & _
                                         " ISNULL(t1.U_ORNO,'')  " & MMS_INIT.sTitleKeyName & ",t1.U_DTL010  关键字明细,ISNULL(t1.U_ItemCode,'') 物料代码, " & vbLf & _
                                         " ISNULL(t1.U_ItemName,'') 物料描述, ISNULL(t1.U_DocType,'') 单据类型,  " & vbLf & _
                                         " ISNULL(t1.U_SQty,0) - ISNULL(t1.U_FeeQty,0) 剩余报工数量 , " & vbLf & _
                                         " ISNULL(t1.U_RTCode,'') 工艺代码,ISNULL(t1.U_RTName,'') 工艺名称, " & vbLf & _
                                         " ISNULL(U_OPCode,'') 报工工序,ISNULL(U_OPName,'') 工序代码, " & vbLf & _
                                         " ISNULL(U_OPDesc,'') 工序描述,ISNULL(U_OPType2,'') 工序位置, " & vbLf & _
                                         " ISNULL(t1.U_NOPCode,'') 下道转入工序, ISNULL(t1.U_OPType,'') 工序类型, " & vbLf & _
                                         " ISNULL(t1.U_CardCode,'') 委外商代码,ISNULL(t1.U_CardName,'') 委外商名称, " & vbLf & _
                                         " ISNULL(t1.U_DeptCode,'') 车间代码,ISNULL(t1.U_Wcenter,'') 工作中心, " & vbLf & _
                                         " ISNULL(t1.U_Shift,'') 班组, " & vbLf & _
                                         " isnull(CONVERT(varchar(12),t1.U_FrDate,112),'') 生产开始日期, " & vbLf & _
                                         " isnull(CONVERT(varchar(12),t1.U_FrTime,108),'') 生产开始时间, " & vbLf & _
                                         " isnull(CONVERT(varchar(12),t1.U_ToDate,112),'') 生产结束日期, " & vbLf & _
                                         " isnull(CONVERT(varchar(12),t1.U_ToTime,108),'') 生产结束时间, " & vbLf & _
                                         " ISNULL(t1.U_SQty,0) 加工件数, ISNULL(t1.U_Remark,'') 备注, " & vbLf & _
                                         " ISNULL(t1.U_HstQty,0) [已入库数量],ISNULL(t1.U_FeeQty,0) [已报工数量],  " & vbLf & _
                                         " CASE ISNULL(U_IsCheck,'N') WHEN 'Y' THEN ISNULL(t1.U_QuaQty,0) - ISNULL(t1.U_HstQty,0) WHEN 'N' THEN ISNULL(t1.U_FeeQty,0) - ISNULL(t1.U_HstQty,0) END 可入库数量, " & vbLf & _
                                         " ISNULL(t1.U_FaiInQty,0) [转入不良品],ISNULL(t1.U_HFaiQty,0) [处理不良品],ISNULL(t1.U_QuaQty,0) [合格数量]  " & vbLf & _
                                         " from [@SJ_MMSDSPH] t1    " & vbLf & _
                                         " where  cast(t1.DocEntry as nvarchar(30)) " & vbLf & _
                                         " in  " & vbLf & _
                                         "" & strWOCodes & ""


                            rsDR = PublicClass.PublicFun.Get_DataRow(sSql, Connection, "")
                            Dim oForm1 As SAPbouiCOM.Form
                            ' The target form is the one registered for this form's UID; it is
                            ' looked up before this form is closed below.
                            oForm1 = SboApplication.Forms.Item(Module_FormModuleHas(pVal.FormUID))
                            Dim Mat As SAPbouiCOM.Matrix
                            Dim dt As SAPbouiCOM.DBDataSource
                            Mat = oForm1.Items.Item("Mat").Specific
                            dt = oForm1.DataSources.DBDataSources.Item("@SJ_MMSPREC1")
                            ' Clearing first means each selection replaces the matrix lines rather
                            ' than adding to them.
                            dt.Clear()
                            oForm1.Freeze(True)
                            Try
                                If rsDR.Length > 0 Then
                                    Dim iArray As Integer
                                    For iArray = 0 To rsDR.Length - 1
                                        ' After Clear, inserting at iArray appends in query order,
                                        ' so data source row iArray matches result row iArray.
                                        dt.InsertRecord(iArray)
                                        dt.SetValue("U_SODoc", iArray, rsDR(iArray).Item("销售订单"))
                                        dt.SetValue("U_WODoc", iArray, rsDR(iArray).Item("生产订单"))
                                        dt.SetValue("U_SGDoc", iArray, rsDR(iArray).Item("施工单号"))
                                        dt.SetValue("U_ORNO", iArray, rsDR(iArray).Item("" & MMS_INIT.sTitleKeyName & ""))
                                        dt.SetValue("U_DTL010", iArray, rsDR(iArray).Item("关键字明细"))
                                        dt.SetValue("U_ItemCode", iArray, rsDR(iArray).Item("物料代码"))
                                        dt.SetValue("U_ItemName", iArray, rsDR(iArray).Item("物料描述"))
                                        dt.SetValue("U_DocType", iArray, rsDR(iArray).Item("单据类型"))
                                        dt.SetValue("U_RTCode", iArray, rsDR(iArray).Item("工艺代码"))
                                        dt.SetValue("U_RTName", iArray, rsDR(iArray).Item("工艺名称"))
                                        dt.SetValue("U_OPCode", iArray, rsDR(iArray).Item("报工工序"))
                                        dt.SetValue("U_OPName", iArray, rsDR(iArray).Item("工序代码"))
                                        dt.SetValue("U_OPDesc", iArray, rsDR(iArray).Item("工序描述"))
                                        dt.SetValue("U_OPType2", iArray, rsDR(iArray).Item("工序位置"))
                                        dt.SetValue("U_NOPCode", iArray, rsDR(iArray).Item("下道转入工序"))
                                        dt.SetValue("U_OPType", iArray, rsDR(iArray).Item("工序类型"))
                                        dt.SetValue("U_DeptCode", iArray, rsDR(iArray).Item("车间代码"))
                                        dt.SetValue("U_WCenter", iArray, rsDR(iArray).Item("工作中心"))
                                        dt.SetValue("U_Shift", iArray, rsDR(iArray).Item("班组"))
                                        dt.SetValue("U_ProQty", iArray, rsDR(iArray).Item("加工件数"))
                                        dt.SetValue("U_FeeQty", iArray, rsDR(iArray).Item("已报工数量"))
                                        dt.SetValue("U_QuaQty", iArray, rsDR(iArray).Item("合格数量"))
                                        dt.SetValue("U_HstQty", iArray, rsDR(iArray).Item("已入库数量"))
                                        dt.SetValue("U_NstQty", iArray, rsDR(iArray).Item("可入库数量"))
                                        dt.SetValue("U_Memo", iArray, rsDR(iArray).Item("备注"))

                                        '获取仓库 --Begin---------------------
                                        Dim sWhsSql As String
                                        Dim rsWhsDR As DataRow()

                                        ' Each line runs its own warehouse lookup for its 生产订单.
                                        ' When EnableCustomMod is set, the lookup reads
                                        ' U_Warehouse from [@SJ_MMSOWOR]; otherwise it reads the
                                        ' standard Warehouse column of OWOR. WhsName comes from
                                        ' OWHS through a left join.
                                        If MMS_INIT.EnableCustomMod = True Then
                                            sWhsSql = " select Isnull(t1.U_Warehouse,'') WhsCode,t2.WhsName from [@SJ_MMSOWOR] t1 " & _
                                                         "left join OWHS t2 on t1.U_Warehouse = t2.WhsCode " & _
                                                         "where t1.DocEntry = '" & Replace(rsDR(iArray).Item("生产订单").ToString(), "'", "''") & "' "
                                        Else
                                            sWhsSql = " select Isnull(t1.Warehouse,'') WhsCode,t2.WhsName from OWOR t1 " & _
                                                         "left join OWHS t2 on t1.Warehouse = t2.WhsCode " & _
                                                         "where t1.DocEntry = '" & Replace(rsDR(iArray).Item("生产订单").ToString(), "'", "''") & "' "
                                        End If
                                        rsWhsDR = PublicClass.PublicFun.Get_DataRow(sWhsSql, Connection, "")
                                        ' When no production order matches, the warehouse fields
                                        ' of that line are left as InsertRecord created them.
                                        If rsWhsDR.Length > 0 Then
                                            dt.SetValue("U_WhsCode", iArray, rsWhsDR(0).Item("WhsCode"))
                                            dt.SetValue("U_WhsName", iArray, rsWhsDR(0).Item("WhsName"))
                                        End If
                                        ' Every line gets this same fixed account code, whatever
                                        ' its warehouse is.
                                        dt.SetValue("U_AcctCode", iArray, "141001")
                                    Next
                                End If

                            Catch ex As Exception
                                ' If an error occurs mid-loop, the lines inserted so far stay in
                                ' the data source, and the Finally block still shows them.
                                SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                            Finally
                                ' This form closes even after an error. LoadFromDataSource then
                                ' shows the filled data source in the matrix, FlushToDataSource
                                ' writes the matrix back to it, and unfreezing last lets the
                                ' target form redraw once.
                                oForm.Close()
                                Mat.LoadFromDataSource()
                                Mat.FlushToDataSource()
                                oForm1.Freeze(False)
                            End Try
                        ElseIf oSelRows.Count = 0 Then
                            ' With no rows selected the form stays open, so the user can pick rows
                            ' and click again.
                            SboApplication.SetStatusBarMessage("请选择数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        End If

                    ElseIf pVal.ItemUID = "DataLoad" And pVal.BeforeAction = False Then
                        Dim sSql As String = ""
                        Dim sWhere As String = ""

                        ' The OWORNO text takes priority. If both OWORNO and CHType hold text,
                        ' only the production-order filter on U_WODoc is applied; if both are
                        ' empty, no extra filter is added.
                        Dim sOWONo As String = oForm.Items.Item("OWORNO").Specific.string
                        Dim sCHType As String = oForm.Items.Item("CHType").Specific.string
                        Dim cGrid As SAPbouiCOM.Grid
                        Dim rsDR As DataRow()

                        Try
                            oForm.Freeze(True)
                            cGrid = oForm.Items.Item("Grid").Specific
                            ' The grid is rebound and cleared before querying, so old results
                            ' disappear even when the new query finds nothing.
                            cGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            cGrid.DataTable.Clear()

                            If sOWONo <> "" Then
                                sWhere = " and t1.U_WODoc = '" & Replace(sOWONo, "'", "''") & "' "
                            ElseIf sCHType <> "" Then
                                sWhere = " and t1.DocEntry = '" & Replace(sCHType, "'", "''") & "' "
                            End If
                            ' Only rows with U_OPType2 = 'E' and a positive receivable quantity
                            ' are listed, using the same CASE as the "Select" query. If U_IsCheck
                            ' is neither 'Y' nor 'N', the CASE yields NULL, the > 0 test is not
                            ' true, and the row is left out. The 施工单编号 alias is the column that
                            ' "Select" reads.
                            sSql = " select t1.U_SalesDoc  销售订单,t1.U_WODoc 生产订单, t1.DocEntry 施工单编号, " & vbLf & _
                                         " t1.U_ItemCode 物料代码, t1.U_ItemName 物料名称, " & vbLf & _
                                         " CASE ISNULL(U_IsCheck,'N') WHEN 'Y' THEN ISNULL(t1.U_QuaQty,0) - ISNULL(t1.U_HstQty,0) WHEN 'N' THEN ISNULL(t1.U_FeeQty,0) - ISNULL(t1.U_HstQty,0) END 可入库数量, " & vbLf & _
                                         " t1.U_ORNO  [" & MMS_INIT.sTitleKeyName & "] ,t1.U_DTL010  [关键字(明细)] " & vbLf & _
                                         " from [@SJ_MMSDSPH] t1 where U_OPType2 = 'E' " & vbLf & _
                                         " and  CASE ISNULL(U_IsCheck,'N') WHEN 'Y' THEN ISNULL(t1.U_QuaQty,0) - ISNULL(t1.U_HstQty,0) WHEN 'N' THEN ISNULL(t1.U_FeeQty,0) - ISNULL(t1.U_HstQty,0) END > 0 " & sWhere


                            ' The query runs twice: first through Get_DataRow to test whether it
                            ' returns any rows, then through ExecuteQuery to fill the grid's data
                            ' table.
                            rsDR = PublicClass.PublicFun.Get_DataRow(sSql, Connection, "")
                            If rsDR.Length > 0 Then
                                Dim oDataTable As SAPbouiCOM.DataTable
                                oDataTable = oForm.DataSources.DataTables.Item("DataTable")
                                oForm.DataSources.DataTables.Item(0).ExecuteQuery(sSql)

                                ' Object types 202 (production order) and 4 (item) add link arrows
                                ' to these columns, so the user can open the linked record from
                                ' the grid.
                                cGrid.Columns.Item("生产订单").LinkedObjectType = "202"
                                cGrid.Columns.Item("物料代码").LinkedObjectType = "4"
                            Else
                                SboApplication.SetStatusBarMessage("当前条件未找到数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            End If
                        Catch ex As Exception
                            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                        Finally
                            oForm.Freeze(False)
                        End Try
                    End If
                Case SAPbouiCOM.BoEventTypes.et_COMBO_SELECT
                    ' Changing CHType clears the grid so the listed rows never belong to an older
                    ' filter.
                    If pVal.ItemUID = "CHType" Then
                        If pVal.BeforeAction = False Then
                            Dim cGrid As SAPbouiCOM.Grid = oForm.Items.Item("Grid").Specific
                            cGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            cGrid.DataTable.Clear()
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    ' The cleanup runs before the form closes, including the close that "Select"
                    ' triggers. ContainsKey stops a second removal from failing, and
                    ' Form_ModuleHas is keyed by the value stored for this form, so that entry
                    ' must be read before the mapping is removed.
                    If pVal.BeforeAction = True Then
                        If Module_FormModuleHas.ContainsKey(pVal.FormUID) = True Then
                            Form_ModuleHas.Remove(Module_FormModuleHas.Item(pVal.FormUID).ToString)
                            Module_FormModuleHas.Remove(pVal.FormUID)
                        End If
                    End If
            End Select
        Catch ex As Exception
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' Has an empty body, so menu events have no effect on this form.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

    End Sub

End Class
End Namespace
