' Implements a pick-list dialog that copies 委外退货单 documents into the form that opened it. The
' DataLoad button fills the grid with headers of type B and status P, narrowed by the dialog's
' document and date fields and by the supplier already on the caller's header. The Select button
' reads every line of the chosen headers and replaces the caller's line data source with them. It
' also writes a total and remark into the caller's header, then closes the dialog. The caller is
' found through GlobalObject.Module_FormModuleHas keyed by this dialog's UID, so that entry must
' exist before either button is used, and it is removed when the dialog closes.
Imports PublicClass
Namespace MMS
''' <summary>
''' Dialog form that works only through its ItemEvent override and the shared form maps in
''' GlobalObject that link it to its calling form.
''' </summary>
Public Class MPS_OEPY1
    Inherits BaseForm
    Public Shared WsType As String
    Public Shared TransType As String
    ''' <summary>
    ''' Handles the Select and DataLoad clicks after the click has been processed, and cleans up the
    ''' form maps before the form closes. Any exception, including one rethrown from the copy, ends
    ''' in the status bar message at the end instead of propagating. BubbleEvent is never changed,
    ''' so no event is cancelled.
    ''' </summary>
    Public Overrides Sub ItemEvent(FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        Dim sSQL As String
        Dim oGrid As SAPbouiCOM.Grid
        Dim oRows As SAPbouiCOM.SelectedRows
        Dim oDataRow As System.Data.DataRow()
        ' Resolved once up front; both buttons and the final Close act on this dialog, while the
        ' calling form is looked up separately from the map.
        oForm = GlobalObject.SboApplication.Forms.Item(FormUID)
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    If (pVal.ItemUID = "Select") And pVal.BeforeAction = False Then
                        ' Builds a SQL IN list from the grid's 委外退货单 column, quoting each value
                        ' with its single quotes doubled. The empty literal appended after the
                        ' loop closes the list and keeps the last comma valid: selecting entries
                        ' 12 and 15 gives ('12','15','').
                        Dim strOutDocs As String = "("
                        Dim i, j As Integer
                        oGrid = oForm.Items.Item("Grid").Specific
                        oRows = oGrid.Rows.SelectedRows
                        If Not oRows.Count <= 0 Then
                            For j = 0 To oRows.Count - 1
                                ' GetDataTableRowIndex maps the visible row to its DataTable row,
                                ' which matters because the grid columns are made sortable when
                                ' the data is loaded.
                                strOutDocs = strOutDocs & "'" & Replace(CStr(oGrid.DataTable.GetValue("委外退货单", oGrid.GetDataTableRowIndex(oRows.Item(j, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))), "'", "''") & "',"
                            Next j

                            strOutDocs = strOutDocs & "'')"
                            ' Reads each line of the chosen documents together with the supplier
                            ' and creation date from the header; style 112 renders the date as
                            ' yyyyMMdd. The column aliases are the keys used by the copy loop
                            ' below, so renaming one here requires the same change there.
                            sSQL = " SELECT T0.DocEntry 委外退货单号, " & vbLf & _
                                   "		T0.LineId 委外退货行号,  " & vbLf & _
                                   "		CONVERT(varchar(12),ISNULL(T2.CreateDate,''),112) 退货日期,  " & vbLf & _
                                   "		ISNULL(T0.U_SGDoc,'') 施工单,  " & vbLf & _
                                   "		ISNULL(T0.U_OutReDoc,'') 委外收货单号,  " & vbLf & _
                                   "		ISNULL(T0.U_OutReLine,'') 委外收货行号, " & vbLf & _
                                   "		ISNULL(T0.U_RInQty,0) 收货数量,  " & vbLf & _
                                   "		ISNULL(T0.U_DocType,'') 工单类型,  " & vbLf & _
                                   "		ISNULL(T0.U_PriceBefDi,0) 单价,  " & vbLf & _
                                   "		ISNULL(T0.U_LineTotal,0) 总计,  " & vbLf & _
                                   "		ISNULL(T0.U_WODoc,'') 生产订单,  " & vbLf & _
                                   "		ISNULL(T0.U_SalesDoc,'') 销售订单,  " & vbLf & _
                                   "		ISNULL(T0.U_SalesLine,'') 销售订单行,  " & vbLf & _
                                   "		ISNULL(T0.U_ItemCode,'') 物料代码,  " & vbLf & _
                                   "		ISNULL(T0.U_ItemName,'') 物料描述,  " & vbLf & _
                                   "		ISNULL(T0.U_Weight,0) 重量,  " & vbLf & _
                                   "		ISNULL(T0.U_Acreage,0) 表面积,  " & vbLf & _
                                   "		ISNULL(T0.U_BaseTime,0) 标准单件工时,  " & vbLf & _
                                   "		ISNULL(T0.U_AffiType,'') 表面处理方式,  " & vbLf & _
                                   "		ISNULL(T0.U_RTCode,'') 工艺代码,  " & vbLf & _
                                   "		ISNULL(T0.U_RTName,'') 工艺描述, " & vbLf & _
                                   "		ISNULL(T0.U_OPCode,'') 工序代码,  " & vbLf & _
                                   "		ISNULL(T0.U_OPName,'') 工序描述,  " & vbLf & _
                                   "		ISNULL(T0.U_SQty ,0) 加工数量,  " & vbLf & _
                                   "		ISNULL(T0.U_OutQty ,0) 工单当前委外总计,  " & vbLf & _
                                   "		ISNULL(T0.U_NOutQty,0) 本次委外数量,  " & vbLf & _
                                   "		ISNULL(T0.U_SetWay,0) 结算方式,  " & vbLf & _
                                   "		ISNULL(T0.U_HInQty,0) 本单已收货数量,  " & vbLf & _
                                   "		ISNULL(T2.U_CardCode,'') 供应商代码 ,  " & vbLf & _
                                   "		ISNULL(T2.U_CardName,'') 供应商描述,  " & vbLf & _
                                   "		ISNULL(T0.U_PurFBDoc,'') 采购收货单,  " & vbLf & _
                                   "		ISNULL(T0.U_NOutQty,0) 委外发出数量,  " & vbLf & _
                                   "		ISNULL(T0.U_Remark,'') 备注  " & vbLf & _
                                   " FROM [@SJ_MMSOUDE1] T0  RIGHT JOIN [@SJ_MMSOUDE] T2 ON T0.DocEntry = T2.DocEntry  " & vbLf & _
                                   " WHERE T0.DocEntry in  " & strOutDocs & ""

                            ' Returns the result rows as an array; the copy runs only when it is
                            ' non-empty, but the dialog is closed either way.
                            oDataRow = PublicFun.Get_DataRow(sSQL, GlobalObject.Connection, "")

                            Dim selectForm As SAPbouiCOM.Form
                            ' The calling form's UID is stored in the map under this dialog's UID.
                            selectForm = GlobalObject.SboApplication.Forms.Item(GlobalObject.Module_FormModuleHas(pVal.FormUID))
                            Dim oMatrix As SAPbouiCOM.Matrix
                            oMatrix = selectForm.Items.Item("Mat").Specific

                            Dim codeSum As Integer
                            Dim valueSum As Double
                            codeSum = 0
                            valueSum = 0

                            Dim oDBSource, oDBSourceH As SAPbouiCOM.DBDataSource
                            Dim iCount As Integer

                            ' @SJ_MMSOEPY1 holds the caller's lines and @SJ_MMSOEPY its header;
                            ' the header is written only at record 0.
                            oDBSource = selectForm.DataSources.DBDataSources.Item("@SJ_MMSOEPY1")
                            oDBSourceH = selectForm.DataSources.DBDataSources.Item("@SJ_MMSOEPY")
                            ' Clearing first makes Select replace the caller's existing lines
                            ' instead of appending to them. Because this runs before the row
                            ' check, an empty result leaves the caller with no lines.
                            oDBSource.Clear()
                            Try
                                If oDataRow.Length > 0 Then
                                    For iCount = 0 To oDataRow.Length - 1
                                        ' After Clear, each insert lands at the end, so Size - 1
                                        ' equals iCount and every SetValue below targets the
                                        ' record just inserted.
                                        oDBSource.InsertRecord(iCount)
                                        oDBSource.SetValue("U_OutDoc", oDBSource.Size - 1, oDataRow(iCount)("委外退货单号"))
                                        oDBSource.SetValue("U_OutLine", oDBSource.Size - 1, oDataRow(iCount)("委外退货行号"))
                                        oDBSource.SetValue("U_OutReDoc", oDBSource.Size - 1, oDataRow(iCount)("委外收货单号"))
                                        oDBSource.SetValue("U_OutReLine", oDBSource.Size - 1, oDataRow(iCount)("委外收货行号"))
                                        oDBSource.SetValue("U_ItemCode", oDBSource.Size - 1, oDataRow(iCount)("物料代码"))
                                        oDBSource.SetValue("U_ItemName", oDBSource.Size - 1, oDataRow(iCount)("物料描述"))
                                        oDBSource.SetValue("U_SGDoc", oDBSource.Size - 1, oDataRow(iCount)("施工单"))
                                        oDBSource.SetValue("U_DocType", oDBSource.Size - 1, oDataRow(iCount)("工单类型"))

                                        oDBSource.SetValue("U_SalesDoc", oDBSource.Size - 1, oDataRow(iCount)("销售订单"))
                                        oDBSource.SetValue("U_SalesLine", oDBSource.Size - 1, oDataRow(iCount)("销售订单行"))
                                        oDBSource.SetValue("U_WODoc", oDBSource.Size - 1, oDataRow(iCount)("生产订单"))
                                        oDBSource.SetValue("U_RTCode", oDBSource.Size - 1, oDataRow(iCount)("工艺代码"))
                                        oDBSource.SetValue("U_RTName", oDBSource.Size - 1, oDataRow(iCount)("工艺描述"))
                                        oDBSource.SetValue("U_OPCode", oDBSource.Size - 1, oDataRow(iCount)("工序代码"))
                                        oDBSource.SetValue("U_OPName", oDBSource.Size - 1, oDataRow(iCount)("工序描述"))

                                        oDBSource.SetValue("U_BaseTime", oDBSource.Size - 1, oDataRow(iCount)("标准单件工时"))
                                        oDBSource.SetValue("U_SQty", oDBSource.Size - 1, oDataRow(iCount)("加工数量"))
                                        oDBSource.SetValue("U_NOutQty", oDBSource.Size - 1, oDataRow(iCount)("本次委外数量"))
                                        '本单已收货数量
                                        oDBSource.SetValue("U_HInQty", oDBSource.Size - 1, oDataRow(iCount)("本单已收货数量"))


                                        oDBSource.SetValue("U_SetWay", oDBSource.Size - 1, oDataRow(iCount)("结算方式"))
                                        oDBSource.SetValue("U_Weight", oDBSource.Size - 1, oDataRow(iCount)("重量"))
                                        oDBSource.SetValue("U_Acreage", oDBSource.Size - 1, oDataRow(iCount)("表面积"))
                                        oDBSource.SetValue("U_BaseTime", oDBSource.Size - 1, oDataRow(iCount)("标准单件工时"))
                                        oDBSource.SetValue("U_AffiType", oDBSource.Size - 1, oDataRow(iCount)("表面处理方式"))


                                        oDBSource.SetValue("U_PriceBefDi", oDBSource.Size - 1, oDataRow(iCount)("单价"))
                                        oDBSource.SetValue("U_LineTotal", oDBSource.Size - 1, oDataRow(iCount)("总计"))

                                        ' The return date taken from the header's CreateDate,
                                        ' already in yyyyMMdd form, goes into the line's due date
                                        ' field.
                                        oDBSource.SetValue("U_DocDueDate", oDBSource.Size - 1, oDataRow(iCount)("退货日期"))

                                        ' Supplier code and name come from the header, so every
                                        ' line of one document carries the same supplier.
                                        oDBSource.SetValue("U_CardCode", oDBSource.Size - 1, oDataRow(iCount)("供应商代码"))
                                        oDBSource.SetValue("U_CardName", oDBSource.Size - 1, oDataRow(iCount)("供应商描述"))

                                        oDBSource.SetValue("U_PurFBDoc", oDBSource.Size - 1, oDataRow(iCount)("采购收货单"))


                                        oDBSource.SetValue("U_Remark", oDBSource.Size - 1, oDataRow(iCount)("备注"))
                                        ' The header total adds 本次委外数量 times 单价 for each line; a
                                        ' line with 10 and 2.5 adds 25. ISNULL in the query turns
                                        ' missing values into 0, so CDbl does not receive a null.
                                        valueSum += (CDbl(oDataRow(iCount)("本次委外数量")) * CDbl(oDataRow(iCount)("单价")))
                                    Next
                                    ' VisOrder is numbered from 1 in insertion order, so three
                                    ' copied rows get 1, 2 and 3 in the matrix.
                                    For i = 0 To oDBSource.Size - 1
                                        oDBSource.SetValue("VisOrder", i, i + 1)
                                    Next
                                    ''矩阵load
                                    oMatrix.LoadFromDataSource()

                                    ' The header fields are set after the matrix load and go to
                                    ' header record 0 of the calling form.
                                    oDBSourceH.SetValue("U_DocToTal", 0, valueSum)
                                    oDBSourceH.SetValue("U_Remark", 0, "基于 委外退货单.")


                                End If
                            Catch ex As Exception
                                ' Throw without an argument keeps the original exception and its
                                ' stack trace.
                                Throw
                            End Try
                            ' The dialog closes only when the copy above finished. Errors inside it
                            ' are passed on to the outer handler, which reports them.
                            oForm.Close()

                        ElseIf oRows.Count = 0 Then

                            ' Reached when nothing is selected; the dialog stays open so the user
                            ' can choose rows.
                            GlobalObject.SboApplication.SetStatusBarMessage("请选择数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        End If

                    ElseIf (pVal.ItemUID = "DataLoad") And pVal.BeforeAction = False Then
                        ' Each filter input is read as display text and trimmed; an empty field
                        ' adds no condition to the query.
                        Dim strSql As String = ""
                        Dim strWhere As String = ""
                        Dim sDoc As String = Trim(oForm.Items.Item("OutDoc").Specific.String)
                        Dim sCard As String = Trim(oForm.Items.Item("CardCode").Specific.String)
                        Dim sDateF As String = Trim(oForm.Items.Item("PlFFDate").Specific.String)
                        Dim sDateT As String = Trim(oForm.Items.Item("PlFTDate").Specific.String)

                        Dim selectForm As SAPbouiCOM.Form
                        selectForm = GlobalObject.SboApplication.Forms.Item(GlobalObject.Module_FormModuleHas(pVal.FormUID))
                        Dim oDBSource, oDBSourceH As SAPbouiCOM.DBDataSource
                        oDBSource = selectForm.DataSources.DBDataSources.Item("@SJ_MMSOEPY1")
                        oDBSourceH = selectForm.DataSources.DBDataSources.Item("@SJ_MMSOEPY")
                        Dim sFCardCode As String
                        ' Header supplier is read from record 0 of the caller's header data
                        ' source, not from the dialog's own fields.
                        sFCardCode = Trim(oDBSourceH.GetValue("U_CardCode", 0))

                        ' A value of "0" means no document filter.
                        If sDoc <> "" AndAlso sDoc <> "0" Then
                            ' Casting DocEntry to text makes the comparison a string match, so
                            ' input that is not a number finds no rows instead of failing a
                            ' numeric conversion.
                            strWhere = strWhere & " and  CAST(T0.DocEntry AS Nvarchar(30)) = '" & Replace(sDoc, "'", "''") & "'  "
                        End If
                        ' This filter is added only when the calling document header already has a
                        ' supplier. The value matched is that header supplier.
                        If sFCardCode <> "" Then
                            strWhere = strWhere & " and  T0.U_CardCode = '" & Replace(sFCardCode, "'", "''") & "' "
                        End If
                        ' The three branches cover a lower bound only, an upper bound only, or
                        ' both. CDate parses the field text with the current culture and ToString
                        ' yields yyyyMMdd, which matches style 112 on the column side, so text
                        ' order equals date order. Unparsable input throws and is reported by the
                        ' outer handler.
                        If sDateF <> "" AndAlso sDateT = "" Then
                            strWhere = strWhere & " and  CONVERT(varchar(12),T0.U_DocDate,112) >= " & CDate(oForm.Items.Item("PlFFDate").Specific.String).ToString("yyyyMMdd") & " "
                        ElseIf sDateF = "" AndAlso sDateT <> "" Then
                            strWhere = strWhere & " and  CONVERT(varchar(12),T0.U_DocDate,112) <= " & CDate(oForm.Items.Item("PlFTDate").Specific.String).ToString("yyyyMMdd") & " "
                        ElseIf sDateF <> "" AndAlso sDateT <> "" Then
                            strWhere = strWhere & " and  CONVERT(varchar(12),T0.U_DocDate,112) >= " & CDate(oForm.Items.Item("PlFFDate").Specific.string).ToString("yyyyMMdd") & " and  " & _
                                " CONVERT(varchar(12),U_DocDate,112) <= " & CDate(oForm.Items.Item("PlFTDate").Specific.string).ToString("yyyyMMdd") & ""
                        End If
                        ' DISTINCT collapses the header rows that the join to the lines repeats
                        ' once per line, so each document appears once in the grid. Only type B
                        ' documents whose status is P, or null treated as P, are listed, so the
                        ' CASE yields the B label for every row here.
                        strSql = " SELECT DISTINCT T0.DocNum 委外退货单长编号,T0.DocEntry 委外退货单, " & vbLf & _
                                    " 				 T0.CreateDate 退货日期 ,  " & vbLf & _
                                    " 				 T0.U_CardCode 供应商代码 ,  " & vbLf & _
                                  "				 T0.U_CardName 供应商名称,  " & vbLf & _
                                  "			 	 CASE T0.U_OutType WHEN 'A' THEN '正常订单' WHEN 'B' THEN '委外返修' ELSE '' END 委外类型 " & vbLf & _
                                  " FROM [@SJ_MMSOUDE] T0 JOIN [@SJ_MMSOUDE1] T1 ON T0.DocEntry = T1.DocEntry   " & vbLf & _
                                  " WHERE  T0.U_OutType = 'B'  AND ISNULL(T0.U_Status,'P') = 'P' " & strWhere & ""

                        ' This first run only tests whether any rows exist; the grid itself is
                        ' filled by running the same query again through the form's DataTable.
                        oDataRow = PublicFun.Get_DataRow(strSql, GlobalObject.Connection, "")
                        If oDataRow.Length > 0 Then
                            ' Freeze suspends redrawing while the grid is rebound and its columns
                            ' are changed, and is released once loading is done.
                            oForm.Freeze(True)
                            oGrid = oForm.Items.Item("Grid").Specific
                            Dim dt As SAPbouiCOM.DataTable
                            ' Call the data source 
                            dt = oForm.DataSources.DataTables.Item("DataTable")
                            oForm.DataSources.DataTables.Item(0).ExecuteQuery(strSql)
                            oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            ' Sortable titles let the user reorder rows, which is why Select maps
                            ' visible rows back to DataTable rows.
                            For j As Integer = 0 To oGrid.Columns.Count - 1
                                oGrid.Columns.Item(j).TitleObject.Sortable = True
                            Next
                            oForm.Freeze(False)


                        Else

                            ' With no matches, the grid is rebound and emptied so rows from an
                            ' earlier load cannot still be selected.
                            GlobalObject.SboApplication.SetStatusBarMessage("当前无可委外数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            oGrid = oForm.Items.Item("Grid").Specific
                            oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            oGrid.DataTable.Clear()

                        End If


                    End If
                ' Before the dialog closes, the entry for this dialog and the entry keyed by its
                ' caller's UID are removed from the two form maps. ContainsKey skips both removals
                ' for a form that was never registered.
                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    If pVal.BeforeAction Then
                        If GlobalObject.Module_FormModuleHas.ContainsKey(pVal.FormUID) Then
                            GlobalObject.Form_ModuleHas.Remove(GlobalObject.Module_FormModuleHas(pVal.FormUID).ToString)
                            GlobalObject.Module_FormModuleHas.Remove(pVal.FormUID)
                        End If
                    End If
            End Select
        Catch ex As Exception

            ' Shows the full exception text, including its stack trace, as an error in the status
            ' bar; nothing is passed back to the caller of ItemEvent.
            GlobalObject.SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)

        End Try
    End Sub

    ''' <summary>
    ''' Menu events reach this form, but the override leaves them untouched.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

    End Sub

End Class
End Namespace
