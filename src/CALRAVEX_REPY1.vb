' Runs a selection dialog that lists production receipt lines and copies the chosen ones into the
' line data source of a parent form. The DataLoad button builds a filtered query and shows the
' matching receipt lines in the grid. The Select button reads the picked rows, queries those lines
' again for item details, prices each line from its production order's components, fills the
' parent's lines and header total, and closes the dialog. The parent is looked up through
' Module_FormModuleHas under this dialog's FormUID, so that entry must exist before either button
' is used. It is removed when the dialog closes.
Namespace MMS
Public Class CALRAVEX_REPY1
    Inherits BaseForm
    Public Shared WsType, TransType As String
    ''' <summary>
    ''' Only after-action clicks on Select and DataLoad and the before-action close are handled. Any
    ''' exception not caught inside a branch reaches the outer Catch, which shows its full text on
    ''' the status bar.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        oForm = SboApplication.Forms.Item(FormUID)
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    If pVal.ItemUID = "Select" And pVal.BeforeAction = False Then
                        Dim str As String = "("
                        Dim oGrid As SAPbouiCOM.Grid
                        oGrid = oForm.Items.Item("Grid").Specific
                        ' SelectedRows holds grid row positions. DataLoad makes every column
                        ' sortable, so each position is mapped back to its DataTable row with
                        ' GetDataTableRowIndex before values are read.
                        Dim oSelectedRows As SAPbouiCOM.SelectedRows = oGrid.Rows.SelectedRows
                        If oSelectedRows.Count > 0 Then
                            ' The price lookup below filters components by this item group, so a
                            ' blank group stops Select before any query is built.
                            If Trim(MMS_INIT.OutsItemGrpCod) = "" Then
                                SboApplication.SetStatusBarMessage("委外费用组未设置，请设置并重新登陆系统!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If
                            Dim i As Integer = 0
                            For i = 0 To oSelectedRows.Count - 1
                                str = str & "'" & oGrid.DataTable.GetValue("收货单号", oGrid.GetDataTableRowIndex(oSelectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder))) & "*" & oGrid.DataTable.GetValue("收货单行", oGrid.GetDataTableRowIndex(oSelectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder))) & "',"
                            Next
                            ' The closing empty entry absorbs the trailing comma, giving
                            ' ('15*0','15*2',''), which is valid SQL. The empty key matches no
                            ' row.
                            str = str & "'')"
                            ' This re-reads only the picked receipt lines (BaseType 202 ties them
                            ' to a production order) to get weight, surface area, treatment and
                            ' quantity. The grid does not carry these values.
                            Dim Str_SQL As String = "select	t0.DocEntry as [生产收货],  " & vbLf & _
                                "		t0.LineNum as [生产收货行],  " & vbLf & _
                                "		t2.DocEntry as [生产订单],  " & vbLf & _
                                "		CASE t2.[Status] when 'R' then '已下达' else t2.[Status] end as [状态], " & vbLf & _
                                "		t0.ItemCode as [物料编码],  " & vbLf & _
                                "		isnull(t1.ItemName,'') as [物料描述],  " & vbLf & _
                                "		isnull(t1.U_NWeight,0) as [重量],  " & vbLf & _
                                "		isnull(t1.U_Acreage,0) as [表面积],  " & vbLf & _
                                "		isnull(t1.U_Color,'') as [表面处理方式],  " & vbLf & _
                                "		t2.PlannedQty as [计划数量],  " & vbLf & _
                                "		t2.CmpltQty as [完工数量],  " & vbLf & _
                                "		isnull(t0.Quantity,0) as [本次收货数量],  " & vbLf & _
                                "		t2.PostDate as [订单日期],  " & vbLf & _
                                "		t2.StartDate as [开始日期],  " & vbLf & _
                                "		t2.DueDate as [到期日]  " & vbLf & _
                                "from IGN1 t0   " & vbLf & _
                                "	inner join OITM t1 on t0.ItemCode = t1.ItemCode  " & vbLf & _
                                "	inner join OWOR t2  on t2.DocEntry = t0.BaseRef " & vbLf & _
                                "where t0.BaseType = '202' and convert(nvarchar(30),T0.DocEntry)+'*'+convert(nvarchar(30),T0.LineNum) in " & str & ""
                            Dim Rs = PublicClass.PublicFun.Get_DataRow(Str_SQL, Connection, "")
                            ' The parent form's UID comes from the dialog-to-parent map, and its
                            ' "Mat" matrix and two data sources receive the result.
                            Dim ParentForm As SAPbouiCOM.Form = SboApplication.Forms.Item(Module_FormModuleHas(pVal.FormUID))
                            Dim Mat1 As SAPbouiCOM.Matrix = ParentForm.Items.Item("Mat").Specific
                            i = 0
                            Dim TotalLine As Double = 0
                            Dim oDBDataSource1 As SAPbouiCOM.DBDataSource = ParentForm.DataSources.DBDataSources.Item("@SJ_MMSOUDP1")
                            Dim oDBDataSource As SAPbouiCOM.DBDataSource = ParentForm.DataSources.DBDataSources.Item("@SJ_MMSOUDP")
                            ' Clearing first means Select replaces the parent's existing lines
                            ' instead of adding to them.
                            oDBDataSource1.Clear()
                            Try
                                If Rs.Length > 0 Then
                                    For i = 0 To Rs.Length - 1
                                        ' After Clear, InsertRecord(i) adds the i-th row, so Size
                                        ' - 1 always points at the row just inserted, and every
                                        ' SetValue below writes to it.
                                        oDBDataSource1.InsertRecord(i)
                                        oDBDataSource1.SetValue("U_ProRDoc", oDBDataSource1.Size - 1, Rs(i).Item("生产收货"))
                                        oDBDataSource1.SetValue("U_ProRLine", oDBDataSource1.Size - 1, Rs(i).Item("生产收货行"))
                                        oDBDataSource1.SetValue("U_OWORNO", oDBDataSource1.Size - 1, Rs(i).Item("生产订单"))
                                        oDBDataSource1.SetValue("U_ItemCode", oDBDataSource1.Size - 1, Rs(i).Item("物料编码"))
                                        oDBDataSource1.SetValue("U_ItemName", oDBDataSource1.Size - 1, Rs(i).Item("物料描述"))
                                        oDBDataSource1.SetValue("U_Weight", oDBDataSource1.Size - 1, Rs(i).Item("重量"))
                                        oDBDataSource1.SetValue("U_Acreage", oDBDataSource1.Size - 1, Rs(i).Item("表面积"))
                                        ' The unit price is component planned quantity / order
                                        ' planned quantity * component AvgPrice, for a component
                                        ' in the outsourcing item group. For example, an order
                                        ' planned at 100 with a component planned at 200 and
                                        ' priced at 1.5 gives 2 * 1.5 = 3. With several qualifying
                                        ' components, top 1 has no ORDER BY, so any one of them
                                        ' may be used.
                                        Str_SQL = "select top 1  t1.PlannedQty/t0.PlannedQty * t2.AvgPrice  as  U_Price " & vbLf & _
                                            "from OWOR t0   " & vbLf & _
                                            "	inner join WOR1 t1 on t0.DocEntry = t1.DocEntry  " & vbLf & _
                                            "	inner join OITM t2 on t2.itemcode = t1.itemcode  " & vbLf & _
                                            "where t0.DocEntry = '" & Trim(Rs(i).Item("生产订单")) & "' and t2.ItmsGrpCod = '" & Trim(MMS_INIT.OutsItemGrpCod) & "' "
                                        RecordSet = PublicClass.PublicFun.Get_DataRow(Str_SQL, Connection, "")
                                        ' When a component is found, the line total is that unit
                                        ' price times the received quantity. For example, 3 * 40 =
                                        ' 120.
                                        If RecordSet.Length > 0 Then

                                            oDBDataSource1.SetValue("U_PriceBefDi", oDBDataSource1.Size - 1, RecordSet(0).Item("U_Price"))
                                            oDBDataSource1.SetValue("U_LineTotal", oDBDataSource1.Size - 1, RecordSet(0).Item("U_Price") * Rs(i).Item("本次收货数量"))
                                        Else
                                            ' When no component of the group is found, the price
                                            ' is 0 and U_LineTotal keeps whatever value the
                                            ' inserted row started with.
                                            oDBDataSource1.SetValue("U_PriceBefDi", oDBDataSource1.Size - 1, 0)
                                        End If
                                        oDBDataSource1.SetValue("U_AffiType", oDBDataSource1.Size - 1, Rs(i).Item("表面处理方式"))
                                        ' The outsourced, checked and good quantities all start at
                                        ' the received quantity. The failed quantity is that value
                                        ' minus itself, which is 0.
                                        oDBDataSource1.SetValue("U_OUFBQty", oDBDataSource1.Size - 1, Rs(i).Item("本次收货数量"))
                                        oDBDataSource1.SetValue("U_CheckQty", oDBDataSource1.Size - 1, Rs(i).Item("本次收货数量"))
                                        oDBDataSource1.SetValue("U_GoodQty", oDBDataSource1.Size - 1, Rs(i).Item("本次收货数量"))
                                        oDBDataSource1.SetValue("U_FaiQty", oDBDataSource1.Size - 1, Rs(i).Item("本次收货数量") - Rs(i).Item("本次收货数量"))
                                    Next
                                    ' A second pass numbers the rows 1..n in VisOrder and adds
                                    ' every U_LineTotal into TotalLine for the header.
                                    For i = 0 To oDBDataSource1.Size - 1
                                        oDBDataSource1.SetValue("VisOrder", i, i + 1)
                                        TotalLine = TotalLine + oDBDataSource1.GetValue("U_LineTotal", i)
                                    Next
                                    ' The matrix only shows the new lines after it reloads from
                                    ' the filled data source.
                                    Mat1.LoadFromDataSource()
                                    ' The header total and remark go into row 0 of the header
                                    ' source "@SJ_MMSOUDP".
                                    oDBDataSource.SetValue("U_DocToTal", 0, TotalLine)
                                    oDBDataSource.SetValue("U_Remark", 0, "基于 委外收货单.")
                                End If
                            Catch ex As Exception
                                ' On failure the dialog stays open, and any rows inserted before
                                ' the error remain in the parent's line source.
                                SboApplication.SetStatusBarMessage("数据加载失败! - " + ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End Try
                            ' Closing raises et_FORM_CLOSE, whose before-action branch drops this
                            ' dialog's map entries.
                            oForm.Close()
                        ElseIf oSelectedRows.Count = 0 Then
                            SboApplication.SetStatusBarMessage("请选择数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            BubbleEvent = False
                            Exit Sub
                        End If
                    ElseIf pVal.ItemUID = "DataLoad" And pVal.BeforeAction = False Then
                        Dim oGrid As SAPbouiCOM.Grid
                        Dim Str_SQL As String = ""
                        Dim Where_Str As String = ""
                        Dim DataRow() As DataRow
                        ' The four filter fields are read as display strings. Blank fields add no
                        ' condition.
                        Dim Str_WorkOrder As String = Trim(oForm.Items.Item("OWORNO").Specific.string)
                        Dim Str_Cardcode As String = Trim(oForm.Items.Item("CardCode").Specific.string)
                        Dim Str_FromDate As String = Trim(oForm.Items.Item("PlFFDate").Specific.String)
                        Dim Str_ToDate As String = Trim(oForm.Items.Item("PlFTDate").Specific.string)
                        Dim ParentForm As SAPbouiCOM.Form = SboApplication.Forms.Item(Module_FormModuleHas(pVal.FormUID))
                        Dim oDBDataSource As SAPbouiCOM.DBDataSource = ParentForm.DataSources.DBDataSources.Item("@SJ_MMSOUDP")
                        Dim WsType As String = Trim(oDBDataSource.GetValue("U_OutType", 0))
                        ' A work order entered as 0 counts as no filter. Quotes are doubled so the
                        ' entered text stays inside the SQL string literal.
                        If Str_WorkOrder <> "" Then
                            If Str_WorkOrder <> 0 Then
                                Where_Str = Where_Str & " and  ISNULL(T0.DocEntry,'') = '" & Replace(Str_WorkOrder, "'", "''") & "'  "
                            End If
                        End If
                        If Str_Cardcode <> "" Then
                            Where_Str = Where_Str & " and  ISNULL(t2.U_CardCode,'') = '" & Replace(Str_Cardcode, "'", "''") & "'  "
                        End If
                        ' The dates go through CDate and are formatted as yyyyMMdd, then compared
                        ' with DocDate in style 112, which is the same digit form. Only one bound
                        ' is applied when the other field is blank.
                        If Str_FromDate <> "" And Str_ToDate = "" Then
                            Where_Str = Where_Str & " and  CONVERT(varchar(12),t3.DocDate,112) >= " & CDate(oForm.Items.Item("PlFFDate").Specific.String).ToString("yyyyMMdd") & " "
                        ElseIf Str_FromDate = "" And Str_ToDate <> "" Then
                            Where_Str = Where_Str & " and  CONVERT(varchar(12),t3.DocDate,112) <= " & CDate(oForm.Items.Item("PlFTDate").Specific.String).ToString("yyyyMMdd") & " "
                        ElseIf Str_FromDate <> "" And Str_ToDate <> "" Then
                            Where_Str = Where_Str & " and  CONVERT(varchar(12),t3.DocDate,112) >= " & CDate(oForm.Items.Item("PlFFDate").Specific.string).ToString("yyyyMMdd") & " and   CONVERT(varchar(12),t3.DocDate,112) <= " & CDate(oForm.Items.Item("PlFTDate").Specific.string).ToString("yyyyMMdd") & ""
                        End If
                        ' The query lists receipt lines from production orders whose status is not
                        ' P and whose U_OMType is B, keeping only lines where Quantity is greater
                        ' than U_SetQty. Rows are sorted by receipt date.
                        Str_SQL = "select	t0.U_BaseNum as [送检单],  " & vbLf & _
                            "		t0.DocEntry as [收货单号], " & vbLf & _
                            "		t2.DocEntry as [生产订单],  " & vbLf & _
                            "		case t2.Status when 'P'  then N'已计划' when 'R'  then N'已下达' when 'L'  then N'已结算' when 'C'  then N'已取消' else '' end as [订单状态],  " & vbLf & _
                            "		t0.ItemCode as [物料编码],   " & vbLf & _
                            "		t1.ItemName as [物料描述],   " & vbLf & _
                            "		t2.PlannedQty as [计划数量],   " & vbLf & _
                            "		t0.Quantity as [本次收货数量],   " & vbLf & _
                            "		t3.DocDate as [收货日期],   " & vbLf & _
                            "		t2.PostDate as [工单日期],  " & vbLf & _
                            "		t0.LineNum as [收货单行]  " & vbLf & _
                            "from IGN1 t0    " & vbLf & _
                            "	inner join OITM t1 on t0.ItemCode = t1.ItemCode   " & vbLf & _
                            "	inner join OWOR t2  on t2.DocEntry = t0.BaseRef    " & vbLf & _
                            "	inner join OIGN t3 on t3.DocEntry = t0.DocEntry  " & vbLf & _
                            " WHERE ISNULL(t2.Status,'P') <> 'P'      " & vbLf & _
                            "	and isnull(t2.U_OMType,'N') = 'B'   " & vbLf & _
                            "	and t0.BaseType = '202'  " & vbLf & _
                            "	AND isnull(t0.Quantity,0) > isnull(t0.u_SetQty,0)    " & vbLf & _
                            " " & Where_Str & ""

                        Str_SQL = Str_SQL & vbLf & " order by t3.DocDate"
                        ' Get_DataRow runs the query only to see whether any rows come back. The
                        ' grid itself is filled by ExecuteQuery on the form's DataTable with the
                        ' same SQL.
                        DataRow = PublicClass.PublicFun.Get_DataRow(Str_SQL, Connection, "")
                        If DataRow.Length > 0 Then
                            ' Freezing the form stops repainting while the table is reloaded and
                            ' the columns are set up. It is released at the end of this branch.
                            oForm.Freeze(True)
                            oGrid = oForm.Items.Item("Grid").Specific
                            Dim oSource As SAPbouiCOM.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            oForm.DataSources.DataTables.Item(0).ExecuteQuery(Str_SQL)
                            oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            For i As Integer = 0 To oGrid.Columns.Count - 1
                                oGrid.Columns.Item(i).TitleObject.Sortable = True
                            Next
                            ' Linked object types 202 and 59 add link arrows to the production
                            ' order and the goods receipt.
                            oGrid.Columns.Item("生产订单").LinkedObjectType = "202"
                            oGrid.Columns.Item("收货单号").LinkedObjectType = "59"

                            ' The line number is hidden but stays in the DataTable, because Select
                            ' reads "收货单行" to build its keys.
                            oGrid.Columns.Item("收货单行").Visible = False
                            oForm.Freeze(False)
                        Else
                            SboApplication.SetStatusBarMessage("未找到数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            ' With no results, the grid's table is cleared so rows from an earlier
                            ' load cannot be selected.
                            oGrid = oForm.Items.Item("Grid").Specific
                            oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            oGrid.DataTable.Clear()
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    ' Before closing, the dialog removes two map entries: the Form_ModuleHas entry
                    ' keyed by its parent value, then its own Module_FormModuleHas entry. The
                    ' ContainsKey check skips this when the dialog was never registered.
                    If pVal.BeforeAction = True Then
                        If Module_FormModuleHas.ContainsKey(pVal.FormUID) Then
                            Form_ModuleHas.Remove(Module_FormModuleHas(pVal.FormUID).ToString())
                            Module_FormModuleHas.Remove(pVal.FormUID)
                        End If
                    End If
            End Select
        Catch ex As Exception
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub
    ''' <summary>
    ''' The dialog reacts to no menu events.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
    End Sub
End Class
End Namespace
