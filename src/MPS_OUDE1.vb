' Fills the detail lines of an open order form from work-order rows in [@SJ_MMSDSPH], acting as a
' picker form in the SAP Business One UI. "DataLoad" builds a filtered query from the picker's
' fields and shows matching rows in the grid. "Select" re-reads the chosen rows, adds them to
' @SJ_MMSOUDE1 on the owner form, prices each through SJ_SetOutPrice, renumbers the lines and
' writes the total into @SJ_MMSOUDE. The owner form is found through Module_FormModuleHas, keyed
' by this picker's UID, and that mapping is removed when the picker closes.
Namespace MMS
Public Class MPS_OUDE1
    Inherits BaseForm
    Public Shared WsType, TransType As String
    ''' <summary>
    ''' Only after-action clicks on the two buttons are handled, so the event is never cancelled.
    ''' Any exception, including a lookup of a missing item or form, ends in the outer Catch and
    ''' appears on the status bar.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)

        Dim oForm As SAPbouiCOM.Form
        ' oForm starts as the picker form; the link-press branch later points it at the form it
        ' opens.
        oForm = SboApplication.Forms.Item(FormUID)
        Try

            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    ' Rows are read through GetDataTableRowIndex because the grid columns are
                    ' sortable, so a grid row index can differ from its DataTable row.
                    If pVal.ItemUID = "Select" And pVal.BeforeAction = False Then
                        Dim oGrid As SAPbouiCOM.Grid
                        Dim oSelRows As SAPbouiCOM.SelectedRows
                        Dim oDr() As DataRow, oDr_Price() As DataRow
                        Dim sSql As String, iNum As Integer
                        ' SqlWhere opens an IN list of quoted DocEntry values. Selecting 12 and
                        ' then 15 gives "('12','15'," after the loop, and the next step closes it
                        ' with "'')".
                        Dim SqlWhere As String = "("
                        ' The owner order form comes from the picker-to-owner map; if this picker
                        ' is not registered, the lookup throws.
                        Dim oForm_Order As SAPbouiCOM.Form = SboApplication.Forms.Item(Module_FormModuleHas.Item(pVal.FormUID))
                        Dim oMatrix As SAPbouiCOM.Matrix = oForm_Order.Items.Item("Mat").Specific
                        Dim sCardCode As String
                        Dim oDBDSDetail As SAPbouiCOM.DBDataSource = oForm_Order.DataSources.DBDataSources.Item("@SJ_MMSOUDE1")
                        Dim oDBDSHead As SAPbouiCOM.DBDataSource = oForm_Order.DataSources.DBDataSources.Item("@SJ_MMSOUDE")
                        ' The header business partner is passed as the first argument of
                        ' SJ_SetOutPrice for every line.
                        sCardCode = Trim(oDBDSHead.GetValue("U_CardCode", 0))
                        oGrid = oForm.Items.Item("Grid").Specific
                        oSelRows = oGrid.Rows.SelectedRows
                        If oSelRows.Count > 0 Then
                            For iNum = 0 To oSelRows.Count - 1
                                ' ot_SelectionOrder walks the rows in the order the user picked
                                ' them. Quotes are doubled before each value goes into the
                                ' literal.
                                SqlWhere = SqlWhere & "'" & Replace(CStr(oGrid.DataTable.GetValue("施工单号", oGrid.GetDataTableRowIndex(oSelRows.Item(iNum, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))), "'", "''") & "',"
                            Next
                            ' The trailing empty literal absorbs the comma left after the last
                            ' value.
                            SqlWhere = SqlWhere & "'')"
                            ' The inner join to OITM adds weight, area and surface treatment, so a
                            ' row whose U_ItemCode has no OITM match is not returned. The alias of
                            ' U_ORNO comes from sTitleKeyName at run time.
                            sSql = " SELECT T0.DocEntry 施工单号, 
        ISNULL(T0.U_DocType,'A') 单据类型, 
        ISNULL(T0.U_OPType2,'M') 工序位置, 
        ISNULL(T0.U_CardCodeC,'') 客户编号, 
        ISNULL(T0.U_CardNameC,'') 客户名称, 
        ISNULL(T0.U_ItemCode,'') 产品编号, 
        ISNULL(T0.U_ItemName,'') 产品名称 , 
        ISNULL(T0.U_ORNO,'') " & sTitleKeyName & ", 
        ISNULL(T0.U_DTL010,'') 关键字明细 , 
        ISNULL(T0.U_RTCode,'') 工艺代码, 
        ISNULL(T0.U_RTName,'') 工艺名称, 
        ISNULL(T0.U_Shift,'') 班组编码, 
        ISNULL(T0.U_TeamName,'') 班组名称, 
        ISNULL(T0.U_WcRes,'') 机群编码, 
        ISNULL(T0.U_WcResName,'') 机群名称, 
        ISNULL(T0.U_DeptCode,'') 车间代码, 
        ISNULL(T0.U_WCenter,'') 工作中心, 
        ISNULL(T0.U_OPOrder,0) 工序序号, 
        ISNULL(T0.U_OPCode,'') 工序代码, 
        ISNULL(T0.U_OPName,'') 工序描述, 
        ISNULL(T0.U_OPDesc,'') 工序内容, 
        ISNULL(T0.U_NOPCode,'') 下道工序代码, 
        ISNULL(T0.U_Subcont,'N') 需委外, 
        ISNULL(T0.U_CardCode,'') 委外商代码, 
        ISNULL(T0.U_CardName,'') 委外商名称, 
        ISNULL(T0.U_IsCheck,'N') 需检验, 
        ISNULL(T0.U_CheckDoc,'') 检验模版单号, 
        ISNULL(T0.U_SalesDoc,'') 销售单号, 
        ISNULL(T0.U_SalesLine,'') 销售行号, 
        ISNULL(T0.U_PerDoc,'') 执行单号, 
        ISNULL(T1.U_OWeight,0) 重量, 
        ISNULL(T1.U_Acreage,0) 表面积, 
        ISNULL(T1.U_color,'') 表面处理方式, 
        ISNULL(T0.U_WODoc,'') 生产单号, 
        ISNULL(T0.U_FAIHDoc,'') 不良品单号, 
        ISNULL(T0.U_FAIHLine,'') 不良品行号, 
        ISNULL(T0.U_RepaDoc,'') 返修工单号, 
        ISNULL(T0.U_SQty,0) 加工数量, 
        ISNULL(T0.U_PurQty,0) 已委外数量, 
        ISNULL(T0.U_WIPQty,0) WIPQty, 
        ISNULL(T0.U_SQty,0) - ISNULL(T0.U_FeeQty,0) 剩余报工数量, 
        ISNULL(T0.U_BaseTime,0) 标准单件工时, 
        ISNULL(T0.U_PTime,0) 准备时间, 
        ISNULL(CONVERT(varchar(12),T0.U_FrDate,112),'') 计划开工日期, 
        ISNULL(T0.U_FrTime,'') 计划开工时间, 
        ISNULL(CONVERT(varchar(12),T0.U_ToDate,112),'') 计划完工日期, 
        ISNULL(T0.U_ToTime,0) 计划完工时间, 
        ISNULL(T0.U_Remark,'') 备注 
 FROM [@SJ_MMSDSPH] T0 JOIN OITM T1 ON T0.U_ItemCode = T1.ItemCode WHERE T0.DocEntry in " & SqlWhere & ""
                            oDr = PublicClass.PublicFun.Get_DataRow(sSql, Connection, "")
                            iNum = 0
                            Try
                                If oDr.Length > 0 Then
                                    For iNum = 0 To oDr.Length - 1
                                        ' A new record is added only when the data source is empty
                                        ' or its last row already has a U_SGDoc. A trailing blank
                                        ' row, such as the single empty line of a new document, is
                                        ' filled instead of leaving an empty line in the middle.
                                        If oDBDSDetail.Size = 0 OrElse (oDBDSDetail.Size > 0 AndAlso oDBDSDetail.GetValue("U_SGDoc", oDBDSDetail.Size - 1) <> "") Then
                                            oDBDSDetail.InsertRecord(oDBDSDetail.Size)
                                        End If
                                        ' Every SetValue targets Size - 1, which is the row just
                                        ' inserted or the reused blank row.
                                        oDBDSDetail.SetValue("U_SGDoc", oDBDSDetail.Size - 1, oDr(iNum).Item("施工单号"))
                                        oDBDSDetail.SetValue("U_DocType", oDBDSDetail.Size - 1, oDr(iNum).Item("单据类型"))
                                        oDBDSDetail.SetValue("U_WODoc", oDBDSDetail.Size - 1, oDr(iNum).Item("生产单号"))
                                        oDBDSDetail.SetValue("U_SalesDoc", oDBDSDetail.Size - 1, oDr(iNum).Item("销售单号"))
                                        oDBDSDetail.SetValue("U_SalesLine", oDBDSDetail.Size - 1, oDr(iNum).Item("销售行号"))
                                        oDBDSDetail.SetValue("U_ItemCode", oDBDSDetail.Size - 1, oDr(iNum).Item("产品编号"))
                                        oDBDSDetail.SetValue("U_ItemName", oDBDSDetail.Size - 1, oDr(iNum).Item("产品名称"))
                                        oDBDSDetail.SetValue("U_RTCode", oDBDSDetail.Size - 1, oDr(iNum).Item("工艺代码"))
                                        oDBDSDetail.SetValue("U_RTName", oDBDSDetail.Size - 1, oDr(iNum).Item("工艺名称"))
                                        oDBDSDetail.SetValue("U_OPCode", oDBDSDetail.Size - 1, oDr(iNum).Item("工序代码"))
                                        oDBDSDetail.SetValue("U_OPName", oDBDSDetail.Size - 1, oDr(iNum).Item("工序描述"))
                                        oDBDSDetail.SetValue("U_SQty", oDBDSDetail.Size - 1, oDr(iNum).Item("加工数量"))
                                        oDBDSDetail.SetValue("U_OutQty", oDBDSDetail.Size - 1, oDr(iNum).Item("已委外数量"))
                                        ' The open quantity is processing quantity minus quantity
                                        ' already sent out. For example, 100 - 30 gives 70.
                                        oDBDSDetail.SetValue("U_NOutQty", oDBDSDetail.Size - 1, oDr(iNum).Item("加工数量") - oDr(iNum).Item("已委外数量"))
                                        oDBDSDetail.SetValue("U_CardCode", oDBDSDetail.Size - 1, oDr(iNum).Item("委外商代码"))
                                        oDBDSDetail.SetValue("U_CardName", oDBDSDetail.Size - 1, oDr(iNum).Item("委外商名称"))
                                        oDBDSDetail.SetValue("U_Weight", oDBDSDetail.Size - 1, oDr(iNum).Item("重量"))
                                        oDBDSDetail.SetValue("U_Acreage", oDBDSDetail.Size - 1, oDr(iNum).Item("表面积"))
                                        oDBDSDetail.SetValue("U_BaseTime", oDBDSDetail.Size - 1, oDr(iNum).Item("标准单件工时"))
                                        oDBDSDetail.SetValue("U_AffiType", oDBDSDetail.Size - 1, oDr(iNum).Item("表面处理方式"))
                                        ' A failure in pricing is swallowed, so the line keeps
                                        ' whatever price fields it had and the due date and remark
                                        ' are still written.
                                        Try
                                            ' Arguments go in this order: card code, production
                                            ' order, item, operation code, surface treatment,
                                            ' area, weight, open quantity, standard time. Blank
                                            ' area or weight is sent as 0. Numbers are joined as
                                            ' text using the current culture's number format.
                                            sSql = "EXEC SJ_SetOutPrice '" & Replace(sCardCode, "'", "''") & "','" & Replace(Trim(oDr(iNum).Item("生产单号")), "'", "''") & "','" & Replace(Trim(oDr(iNum).Item("产品编号")), "'", "''") & "','" & Replace(Trim(oDr(iNum).Item("工序代码")), "'", "''") & "','" & Replace(Trim(oDr(iNum).Item("表面处理方式")), "'", "''") & "'," & CDbl(IIf(Trim(oDr(iNum).Item("表面积")) = "", 0, Trim(oDr(iNum).Item("表面积")))) & "," & CDbl(IIf(Trim(oDr(iNum).Item("重量")) = "", 0, Trim(oDr(iNum).Item("重量")))) & "," &
                                                CDbl(oDr(iNum).Item("加工数量")) - CDbl(oDr(iNum).Item("已委外数量")) & "," & CDbl(oDr(iNum).Item("标准单件工时")) & ""
                                            oDr_Price = PublicClass.PublicFun.Get_DataRow(sSql, Connection, "")
                                            ' The procedure's first row must give a non-blank
                                            ' pricing method in column 0 and a non-zero price in
                                            ' column 1. Otherwise price and line total are set to
                                            ' 0.
                                            If oDr_Price.Length > 0 AndAlso Trim(oDr_Price(0).Item(0)) <> "" AndAlso CDbl(oDr_Price(0).Item(1)) <> 0 Then
                                                oDBDSDetail.SetValue("U_SetWay", oDBDSDetail.Size - 1, oDr_Price(0).Item(0))
                                                oDBDSDetail.SetValue("U_PriceBefDi", oDBDSDetail.Size - 1, CDbl(oDr_Price(0).Item(1)))
                                                ' Line total is open quantity times price. With 70
                                                ' open and a price of 2.5, the total is 175.
                                                oDBDSDetail.SetValue("U_LineTotal", oDBDSDetail.Size - 1, (oDr(iNum).Item("加工数量") - oDr(iNum).Item("已委外数量")) * CDbl(oDr_Price(0).Item(1)))
                                            Else
                                                oDBDSDetail.SetValue("U_PriceBefDi", oDBDSDetail.Size - 1, 0)
                                                oDBDSDetail.SetValue("U_LineTotal", oDBDSDetail.Size - 1, 0)
                                            End If
                                        Catch ex As Exception
                                        End Try
                                        ' The planned finish date arrives as a yyyyMMdd string
                                        ' from CONVERT style 112.
                                        oDBDSDetail.SetValue("U_DocDueDate", oDBDSDetail.Size - 1, oDr(iNum).Item("计划完工日期"))
                                        oDBDSDetail.SetValue("U_Remark", oDBDSDetail.Size - 1, oDr(iNum).Item("备注"))
                                    Next
                                    ' The compaction pass removes blank U_SGDoc rows except the
                                    ' last row. It renumbers VisOrder from 1 and sums U_LineTotal
                                    ' over every kept row, including lines that were there before
                                    ' this selection.
                                    Dim i As Integer = 0
                                    Dim iTotal As Double = 0
                                    If oDBDSDetail.Size > 1 Then
                                        While (i < oDBDSDetail.Size)
                                            ' After RemoveRecord the following rows shift down, so
                                            ' i is not advanced. With rows A, blank, B: A becomes
                                            ' 1, the blank row is removed, and B becomes 2.
                                            If i <> oDBDSDetail.Size - 1 AndAlso Trim(oDBDSDetail.GetValue("U_SGDoc", i)) = "" Then
                                                oDBDSDetail.RemoveRecord(i)
                                            Else
                                                oDBDSDetail.SetValue("VisOrder", i, i + 1)

                                                ' GetValue returns text, which is converted to a
                                                ' number when it is added to iTotal.
                                                iTotal = iTotal + oDBDSDetail.GetValue("U_LineTotal", i)
                                                i = i + 1
                                            End If
                                        End While
                                    ElseIf oDBDSDetail.Size = 1 Then
                                        oDBDSDetail.SetValue("VisOrder", 0, 1)
                                        iTotal = iTotal + oDBDSDetail.GetValue("U_LineTotal", 0)
                                    End If
                                    ' The matrix is reloaded so the screen shows the rows and
                                    ' values written to the data source.
                                    oMatrix.LoadFromDataSource()
                                    ' The header is marked as type "A", gets the summed total, and
                                    ' gets a fixed remark.
                                    oDBDSHead.SetValue("U_OutType", 0, "A")
                                    oDBDSHead.SetValue("U_DocTotal", 0, iTotal)
                                    oDBDSHead.SetValue("U_Remark", 0, "基于 施工单.")
                                End If
                            Catch ex As Exception
                                ' Errors from loading or filling are shown here so that the picker
                                ' can still close.
                                SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                            End Try
                            ' The picker closes even when the load or fill failed, after the
                            ' inner Try has shown the error on the status bar.
                            oForm.Close()
                        ElseIf oSelRows.Count = 0 Then
                            ' Nothing happens beyond the message when no grid row is selected.
                            SboApplication.SetStatusBarMessage("请选择数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        End If
                    ElseIf pVal.ItemUID = "DataLoad" And pVal.BeforeAction = False Then
                        ' All filter values are taken from the picker's edit fields as trimmed
                        ' text.
                        Dim sSql As String = "", sWhere As String = ""
                        Dim oDr() As DataRow
                        Dim sSalesDoc As String = Trim(oForm.Items.Item("SalesDoc").Specific.[string]), sWODoc As String = Trim(oForm.Items.Item("OWORNO").Specific.[string]), sCardCode As String = Trim(oForm.Items.Item("CardCode").Specific.[string]),
                            sSGDoc As String = Trim(oForm.Items.Item("SGDoc").Specific.[string]), sPlFromFDate As String = Trim(oForm.Items.Item("PlFFDate").Specific.String), sPlFromTDate As String = Trim(oForm.Items.Item("PlFTDate").Specific.[string]),
                            sPlToFDate As String = Trim(oForm.Items.Item("PlTFDate").Specific.[string]), sPlToTDate As String = Trim(oForm.Items.Item("PlTTDate").Specific.[string])
                        ' For sales document, production order and work order, both empty and "0"
                        ' mean no filter. Card code is skipped only when empty.
                        If sSalesDoc <> "" AndAlso sSalesDoc <> "0" Then
                            sWhere = sWhere & " and  U_SalesDoc = '" & Replace(sSalesDoc, "'", "''") & "'  "
                        End If
                        If sWODoc <> "" AndAlso sWODoc <> "0" Then
                            sWhere = sWhere & " and  U_WODoc = '" & Replace(sWODoc, "'", "''") & "'  "
                        End If
                        If sCardCode <> "" Then
                            sWhere = sWhere & " and U_CardCode = '" & Replace(sCardCode, "'", "''") & "'  "
                        End If
                        If sSGDoc <> "" AndAlso sSGDoc <> "0" Then
                            ' DocEntry is cast to text so it is compared exactly with the typed
                            ' value.
                            sWhere = sWhere & " and  CAST(DocEntry AS Nvarchar(30)) = '" & Replace(sSGDoc, "'", "''") & "'  "
                        End If
                        ' Each date pair gives a lower bound, an upper bound, or both, depending
                        ' on which fields are filled. CDate parses the field text, which becomes
                        ' an unquoted eight-digit yyyyMMdd value compared with the style-112 form
                        ' of the column.
                        If sPlFromFDate <> "" AndAlso sPlFromTDate = "" Then
                            sWhere = sWhere & " and  CONVERT(varchar(12),U_FrDate,112) >= " & CDate(oForm.Items.Item("PlFFDate").Specific.String).ToString("yyyyMMdd") & " "
                        ElseIf sPlFromFDate = "" AndAlso sPlFromTDate <> "" Then
                            sWhere = sWhere & " and  CONVERT(varchar(12),U_FrDate,112) <= " & CDate(oForm.Items.Item("PlFTDate").Specific.[string]).ToString("yyyyMMdd") & " "
                        ElseIf sPlFromFDate <> "" AndAlso sPlFromTDate <> "" Then
                            sWhere = sWhere & " and  CONVERT(varchar(12),U_FrDate,112) >= " & CDate(oForm.Items.Item("PlFFDate").Specific.[string]).ToString("yyyyMMdd") & " and   CONVERT(varchar(12),U_FrDate,112) <= " & CDate(oForm.Items.Item("PlFTDate").Specific.[string]).ToString("yyyyMMdd")
                        End If
                        If sPlToFDate <> "" AndAlso sPlToTDate = "" Then
                            sWhere = sWhere & " and  CONVERT(varchar(12),U_ToDate,112) >= " & CDate(oForm.Items.Item("PlTFDate").Specific.[string]).ToString("yyyyMMdd") & " "
                        ElseIf sPlToFDate = "" AndAlso sPlToTDate <> "" Then
                            sWhere = sWhere & " and  CONVERT(varchar(12),U_ToDate,112) <= " & CDate(oForm.Items.Item("PlTTDate").Specific.[string]).ToString("yyyyMMdd") & " "
                        ElseIf sPlToFDate <> "" AndAlso sPlToTDate <> "" Then
                            sWhere = sWhere & " and  CONVERT(varchar(12),U_ToDate,112) >= " & CDate(oForm.Items.Item("PlTFDate").Specific.[string]).ToString("yyyyMMdd") & " and  CONVERT(varchar(12),U_ToDate,112) <= " & CDate(oForm.Items.Item("PlTTDate").Specific.[string]).ToString("yyyyMMdd")
                        End If
                        ' The fixed filter keeps rows with U_Subcont 'Y', status 'A', and less
                        ' sent out than processed. U_SQty 100 with U_PurQty 30 is listed; with
                        ' U_PurQty 100 it is not.
                        sSql = " SELECT DocEntry 施工单号, 
        ISNULL(U_WODoc,'') 生产单号, 
        ISNULL(U_ItemCode,'') 产品编号, 
        ISNULL(U_ItemName,'') 产品名称 , 
        ISNULL(U_SQty,0) 加工数量, 
        ISNULL(U_PurQty,0) 已委外数量, 
        ISNULL(U_OPCode,'') 工序代码, 
        ISNULL(U_OPName,'') 工序描述, 
        ISNULL(U_OPDesc,'') 工序内容, 
        ISNULL(U_CardCodeC,'') 客户编号, 
        ISNULL(U_CardNameC,'') 客户名称, 
        ISNULL(U_ORNO,'') " & sTitleKeyName & ", 
        ISNULL(U_DTL010,'') 关键字明细 , 
        ISNULL(U_RTCode,'') 工艺代码, 
        ISNULL(U_Subcont,'N') 需委外, 
        ISNULL(U_CardCode,'') 委外商代码, 
        ISNULL(U_CardName,'') 委外商名称, 
        ISNULL(U_SalesDoc,'') 销售单号, 
        ISNULL(U_PerDoc,'') 执行单号, 
        ISNULL(U_FAIHDoc,'') 不良品单号, 
        ISNULL(U_RepaDoc,'') 返修工单号, 
        U_FrDate 计划开工日期, 
        U_FrTime 计划开工时间, 
        U_ToDate 计划完工日期, 
        U_ToTime 计划完工时间, 
        ISNULL(U_DocType,'A') 单据类型, 
        ISNULL(U_Remark,'') 备注 
 FROM [@SJ_MMSDSPH] WHERE ISNULL(U_Subcont,'N') = 'Y' and ISNULL(U_PurQty,0) - ISNULL(U_SQty,0) <0 AND ISNULL(U_DocStatus,'A') = 'A' " & sWhere & " ORDER BY U_WODoc"
                        ' The query runs once here only to test for rows, then again in
                        ' ExecuteQuery to fill the grid.
                        oDr = PublicClass.PublicFun.Get_DataRow(sSql, Connection, "")
                        If oDr.Length > 0 Then
                            ' The form is frozen while the grid is rebuilt and unfrozen at the end
                            ' of this branch; an exception before that goes to the outer Catch.
                            oForm.Freeze(True)
                            Dim oGrid As SAPbouiCOM.Grid
                            oGrid = oForm.Items.Item("Grid").Specific
                            Dim oDataTable As SAPbouiCOM.DataTable
                            oDataTable = oForm.DataSources.DataTables.Item("DataTable")
                            ' DataTables.Item(0) is executed and then bound by the name
                            ' "DataTable", so both must refer to the same table.
                            oForm.DataSources.DataTables.Item(0).ExecuteQuery(sSql)
                            oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            ' Every column is made sortable; this is why the Select and link-press
                            ' code map grid rows through GetDataTableRowIndex.
                            For i As Integer = 0 To oGrid.Columns.Count - 1
                                oGrid.Columns.Item(i).TitleObject.Sortable = True
                            Next
                            ' Object types 17, 4 and 202 are the standard sales order, item and
                            ' production order objects. The work order column links to the
                            ' user-defined SJ_DSPH object.
                            oGrid.Columns.Item("销售单号").LinkedObjectType = "17"
                            oGrid.Columns.Item("产品编号").LinkedObjectType = "4"
                            oGrid.Columns.Item("生产单号").LinkedObjectType = "202"
                            oGrid.Columns.Item("施工单号").LinkedObjectType = "SJ_DSPH"
                            oForm.Freeze(False)
                        Else
                            ' The grid is cleared so rows from an earlier search do not remain
                            ' after an empty result.
                            SboApplication.SetStatusBarMessage("当前无可委外数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            Dim oGrid As SAPbouiCOM.Grid
                            oGrid = oForm.Items.Item("Grid").Specific
                            oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            oGrid.DataTable.Clear()

                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_MATRIX_LINK_PRESSED
                    If pVal.ItemUID = "Grid" Then
                        Dim oGrid As SAPbouiCOM.Grid
                        oGrid = oForm.Items.Item("Grid").Specific
                        Dim sValue As String = ""
                        ' The cell value is read before the BeforeAction check, so it is fetched
                        ' on both passes of the event.
                        sValue = oGrid.DataTable.GetValue(pVal.ColUID, oGrid.GetDataTableRowIndex(pVal.Row))
                        If pVal.ColUID = "施工单号" And pVal.BeforeAction = False Then
                            If sValue <> "" Then
                                ' A new form is built from the embedded 生产施工单.xml resource and
                                ' opened on the DocEntry held in the clicked cell. oForm now
                                ' refers to that new form.
                                oForm = PublicClass.PublicFun.FormCreate_Mgs(SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.生产施工单.xml"), sValue, FormCount, "", "DocEntry")
                                ' F1 is clicked before the form is made visible.
                                oForm.Items.Item("F1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                oForm.Visible = True
                            End If
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    ' Cleanup runs before the close is carried out. Form_ModuleHas is cleared
                    ' first, keyed by the owner UID taken from Module_FormModuleHas, before that
                    ' entry is itself removed.
                    If pVal.BeforeAction Then
                        If Module_FormModuleHas.ContainsKey(pVal.FormUID) Then
                            Form_ModuleHas.Remove(Module_FormModuleHas(pVal.FormUID).ToString)
                            Module_FormModuleHas.Remove(pVal.FormUID)
                        End If
                    End If
            End Select
        Catch ex As Exception
            ' Any unhandled error in the event is shown on the status bar with its full text, and
            ' BubbleEvent is left unchanged.
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub
    ''' <summary>
    ''' The picker handles no menu events; this override does nothing.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

    End Sub

End Class
End Namespace
