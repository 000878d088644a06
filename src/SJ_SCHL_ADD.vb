' Drives a search-and-pick form for production order component lines that still have quantity left
' to issue, taken from WOR1 joined to [@SJ_MMSDSPH] records on both order and operation code.
' "DataLoad" builds a filtered query from the form's fields and binds the result to the grid
' "Grid". "Select" takes the grid rows the user selected, re-queries their full details and
' rebuilds the parent form's matrix "Mat" from them. The parent is looked up through
' Module_FormModuleHas by this form's UID, so it must be resolved before this form closes, and the
' close handler removes the mapping entries.
Imports System.Data.SqlClient

Namespace MMS
''' <summary>
''' The form's own grid holds the search results, while the parent form's matrix receives the picked
''' lines.
''' </summary>
Public Class SJ_SCHL_ADD : Inherits BaseForm
    '控件说明
    'Grid[0]生产订单信息

    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        Dim sqlStr As String = "", oFormD As SAPbouiCOM.Form
        Dim oMat As SAPbouiCOM.Matrix
        oForm = SboApplication.Forms.Item(FormUID)
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    If pVal.ItemUID = "Select" And pVal.BeforeAction = False Then
                        Dim oRows As SAPbouiCOM.SelectedRows, Sql As String
                        Dim oRow As DataRow()
                        ' Builds an IN list of keys, each DocEntry and component LineNum joined by
                        ' '*' to match the expression in the query's where clause. Two selected
                        ' rows 15/2 and 15/3 give ('15*2','15*3',''); the trailing '' closes the
                        ' final comma.
                        Dim str1 As String = "("
                        Dim oGrid As SAPbouiCOM.Grid
                        oGrid = oForm.Items.Item("Grid").Specific
                        oRows = oGrid.Rows.SelectedRows
                        If oRows.Count > 0 Then
                            For i = 0 To oRows.Count - 1
                                ' Rows are read in selection order and mapped to data table rows,
                                ' so grid sorting does not change which records are picked.
                                str1 += "'" + CStr(oGrid.DataTable.GetValue("施工单号", oGrid.GetDataTableRowIndex(oRows.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))) + "*" + CStr(oGrid.DataTable.GetValue("生产订单行", oGrid.GetDataTableRowIndex(oRows.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))) + "',"
                            Next
                            str1 = str1 & "'')"
                            ' Joining on both U_WODoc and U_OPCode limits each record to
                            ' components of its own operation, and only lines with planned minus
                            ' issued above zero come back. The order by DocEntry and ItemCode, not
                            ' the selection order, decides the matrix row order.
                            Sql = "select t0.DocEntry 施工单号,t0.U_WODoc 生产订单,t0.U_ItemCode 产品编号,t0.U_ItemName 产品描述,t0.U_RTCode 工艺代码,
	                                    t0.U_OPOrder 工序序号,t0.U_OPCode 工序代码,t0.U_OPName 工序名称,t0.U_OPDesc 工序内容,t1.ItemCode 物料编号,isnull(t1.U_PrdWhsCode,'') 仓库代码,isnull(t4.WhsName,'') 仓库名称,
	                                    t1.ItemName 物料描述,t2.InvntryUom 单位,t1.PlannedQty 计划数量,isnull(t1.IssuedQty,0) 已核料数量,t1.PlannedQty-isnull(t1.IssuedQty,0) 剩余核料数量,
	                                    t0.U_FrDate 计划开始日期,t0.U_ToDate 计划结束日期,t0.U_SalesDoc 销售订单,t0.U_SalesLine 销售订单行号,t1.LineNum 生产订单行,t3.DocNum 生产订单号
                                    from [@SJ_MMSDSPH] t0 inner join WOR1 t1 on t0.U_WODoc=t1.DocEntry and t0.U_OPCode=t1.U_OP
                                    left join OITM t2 on t1.ItemCode=t2.ItemCode 
                                    left join OWOR t3 on t1.DocEntry=t3.DocEntry
                                    left join OWHS t4 on t1.U_PrdWhsCode=t4.WhsCode
                                    where t1.PlannedQty-isnull(t1.IssuedQty,0)>0 and cast(t0.DocEntry as nvarchar(20)) + '*' + cast(t1.LineNum as nvarchar(20)) in " + str1 + "
 order by t0.DocEntry,t1.ItemCode  "
                            ' Get_DataRow returns the rows as an array, and its Length drives the
                            ' fill loop below.
                            oRow = PublicClass.PublicFun.Get_DataRow(Sql, Connection, "")
                            oFormD = SboApplication.Forms.Item(Module_FormModuleHas(pVal.FormUID))
                            oMat = oFormD.Items.Item("Mat").Specific
                            ' The matrix is cleared before filling, so a Select replaces every
                            ' existing line; if the query returns no rows the matrix stays empty.
                            oMat.Clear()
                            ' The picker closes only after the parent is resolved, because closing
                            ' removes its Module_FormModuleHas entry.
                            oForm.Close()
                            oFormD.Freeze(True)
                            ' The inner handler unfreezes the parent before rethrowing so an error
                            ' does not leave it frozen; the outer handler then reports it.
                            Try
                                If oRow.Length > 0 Then
                                    For i As Integer = 0 To oRow.Length - 1
                                        ' The counter starts at zero, so three rows show [0/3],
                                        ' [1/3] and [2/3].
                                        SboApplication.SetStatusBarMessage("正在加载数据[" + i.ToString + "/" + oRow.Length.ToString + "]，请稍后...!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                        ' Matrix rows are 1-based, so result i goes into the row
                                        ' AddRow just appended at i + 1, and VisOrder numbers the
                                        ' lines from 1. SetCellWithoutValidation writes the values
                                        ' without raising validation events for each cell.
                                        oMat.AddRow(1)
                                        oMat.Columns.Item("VisOrder").Cells.Item(i + 1).Specific.string = i + 1
                                        oMat.SetCellWithoutValidation(i + 1, "SalesDoc", oRow(i)("销售订单"))
                                        oMat.SetCellWithoutValidation(i + 1, "SalesLine", oRow(i)("销售订单行号"))
                                        oMat.SetCellWithoutValidation(i + 1, "SGDoc", oRow(i)("施工单号"))
                                        oMat.SetCellWithoutValidation(i + 1, "WODOC", oRow(i)("生产订单"))
                                        oMat.SetCellWithoutValidation(i + 1, "OPOrder", oRow(i)("工序序号"))
                                        oMat.SetCellWithoutValidation(i + 1, "OPCode", oRow(i)("工序代码"))
                                        oMat.SetCellWithoutValidation(i + 1, "OPName", oRow(i)("工序名称"))
                                        oMat.SetCellWithoutValidation(i + 1, "OPDesc", oRow(i)("工序内容"))
                                        oMat.SetCellWithoutValidation(i + 1, "ItemCode", oRow(i)("物料编号"))
                                        oMat.SetCellWithoutValidation(i + 1, "ItemName", oRow(i)("物料描述"))
                                        oMat.SetCellWithoutValidation(i + 1, "Unit", oRow(i)("单位"))
                                        oMat.SetCellWithoutValidation(i + 1, "WhsCode", oRow(i)("仓库代码"))
                                        oMat.SetCellWithoutValidation(i + 1, "WhsName", oRow(i)("仓库名称"))
                                        ' Qty takes the remaining quantity; a line planned at 10
                                        ' with 4 issued loads 6.
                                        oMat.SetCellWithoutValidation(i + 1, "Qty", oRow(i)("剩余核料数量"))
                                        ' BaseEntry holds U_WODoc, BaseNum holds the production
                                        ' order's DocNum, and BaseLine holds the component LineNum.
                                        oMat.SetCellWithoutValidation(i + 1, "BaseEntry", oRow(i)("生产订单"))
                                        oMat.SetCellWithoutValidation(i + 1, "BaseLine", oRow(i)("生产订单行"))
                                        oMat.SetCellWithoutValidation(i + 1, "BaseNum", oRow(i)("生产订单号"))
                                        ' BaseType is the same object type code that the grid
                                        ' gives its 生产订单 link column.
                                        oMat.SetCellWithoutValidation(i + 1, "BaseType", "202")
                                    Next
                                End If
                            Catch ex As Exception
                                oFormD.Freeze(False)
                                Throw
                            End Try
                            oFormD.Freeze(False)
                            SboApplication.SetStatusBarMessage("数据加载成功!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        ElseIf oRows.Count = 0 Then
                            SboApplication.SetStatusBarMessage("请选择数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            Exit Sub
                        End If
                    ElseIf pVal.ItemUID = "DataLoad" And pVal.BeforeAction = False Then
                        Dim oGrid As SAPbouiCOM.Grid
                        Dim str As String = ""
                        Dim rowlist As DataRow(), sql As String
                        ' Filter fields are trimmed, so an entry of only spaces counts as empty
                        ' and adds no condition.
                        Dim DocEntry As String = Trim(oForm.Items.Item("DocEntry").Specific.string)
                        Dim FrDate As String = Trim(oForm.Items.Item("FrDate").Specific.string)
                        Dim ToDate As String = Trim(oForm.Items.Item("ToDate").Specific.string)
                        Dim ItemGG As String = Trim(oForm.Items.Item("ItemGG").Specific.String)
                        Dim ItemCode As String = Trim(oForm.Items.Item("ItemCode").Specific.String)
                        Dim OPName As String = Trim(oForm.Items.Item("OPName").Specific.String)
                        Dim ItemName As String = Trim(oForm.Items.Item("ItemName").Specific.String)
                        Dim OPCode As String = Trim(oForm.Items.Item("OPCode").Specific.String)
                        oFormD = SboApplication.Forms.Item(Module_FormModuleHas(pVal.FormUID))
                        ' Each filter is added only when its field is non-empty, with quotes
                        ' doubled. The DocEntry field is matched against t0.DocEntry.
                        If DocEntry <> "" Then
                            str = str + "  and t0.DocEntry = N'" + DocEntry.Replace("'", "''") + "'  "
                        End If
                        ' ItemGG, ItemName and OPName filter by substring with LIKE, while
                        ' DocEntry, ItemCode and OPCode must match exactly.
                        If ItemGG <> "" Then
                            str = str + " and t2.U_ItemGG like '%" + ItemGG.Replace("'", "''") + "%'"
                        End If
                        If ItemCode <> "" Then
                            str = str + " and t1.ItemCode = '" + ItemCode.Replace("'", "''") + "'"
                        End If
                        If ItemName <> "" Then
                            str = str + " and t2.ItemName like '%" + ItemName.Replace("'", "''") + "%'"
                        End If
                        If OPCode <> "" Then
                            str = str + " and t0.U_OPCode = '" + OPCode.Replace("'", "''") + "'"
                        End If
                        If OPName <> "" Then
                            str = str + " and t0.U_OPName like '%" + OPName.Replace("'", "''") + "%'"
                        End If
                        ' Dates are compared as the text typed in: FrDate keeps records planned to
                        ' start on or after it, and ToDate keeps those planned to end on or before
                        ' it. Together they keep records whose planned period lies inside the
                        ' range.
                        If FrDate <> "" Then
                            str = str + " and t0.U_FrDate >= N'" + FrDate.Replace("'", "''") + "'  "
                        End If
                        If ToDate <> "" Then
                            str = str + " and t0.U_ToDate <= N'" + ToDate.Replace("'", "''") + "'  "
                        End If
                        ' Uses the same joins and remaining-quantity rule as the Select query; the
                        ' 施工单号 and 生产订单行 columns must stay in it because Select builds its keys
                        ' from them.
                        sql = "select t0.DocEntry 施工单号,t0.U_OPOrder 工序序号,t0.U_OPCode 工序代码,t0.U_OPName 工序名称,t1.ItemCode 物料编号,
	                                t1.ItemName 物料描述,t2.U_ItemGG 规格型号, t2.InvntryUom 单位,t1.PlannedQty 计划数量,isnull(t1.IssuedQty,0) 已核料数量,
                                    t1.PlannedQty-isnull(t1.IssuedQty,0) 剩余核料数量,t0.U_WODoc 生产订单,t0.U_ItemCode 产品编号,t0.U_ItemName 产品描述,t0.U_RTCode 工艺代码,
	                                t0.U_OPDesc 工序内容,t0.U_FrDate 计划开始日期,t0.U_ToDate 计划结束日期,t0.U_SalesDoc 销售订单,t0.U_SalesLine 销售订单行号,t1.LineNum 生产订单行
                                from [@SJ_MMSDSPH] t0 inner join WOR1 t1 on t0.U_WODoc=t1.DocEntry and t0.U_OPCode=t1.U_OP
                                left join OITM t2 on t1.ItemCode=t2.ItemCode 
                                left join OWOR t3 on t1.DocEntry=t3.DocEntry
                                where t1.PlannedQty-isnull(t1.IssuedQty,0)>0 " & str & "  
 order by t0.DocEntry   "
                        ' The query runs here only to test for rows, then runs again through
                        ' ExecuteQuery to fill the grid's data table.
                        rowlist = PublicClass.PublicFun.Get_DataRow(sql, Connection, "")
                        If rowlist.Length > 0 Then
                            oForm.Freeze(True)
                            oGrid = oForm.Items.Item("Grid").Specific
                            oForm.DataSources.DataTables.Item("DataTable")
                            oForm.DataSources.DataTables.Item(0).ExecuteQuery(sql)
                            oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            ' The link property is set late-bound through Object because it is not
                            ' on the generic column type. The link is set on 销售订单 even though that
                            ' column is hidden below.
                            CType(oGrid.Columns.Item("销售订单"), Object).LinkedObjectType = "17"
                            CType(oGrid.Columns.Item("生产订单"), Object).LinkedObjectType = "202"

                            ' Sorting on every column is why Select maps grid rows back with
                            ' GetDataTableRowIndex.
                            For iNum As Integer = 0 To oGrid.Columns.Count - 1
                                oGrid.Columns.Item(iNum).TitleObject.Sortable = True
                            Next
                            oGrid.Columns.Item("销售订单").Visible = False
                            oForm.Freeze(False)
                        Else
                            ' With no results the grid's data table is cleared, so rows from an
                            ' earlier search cannot be selected.
                            SboApplication.SetStatusBarMessage("当前无满足条件数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            oGrid = oForm.Items.Item("Grid").Specific
                            oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            oGrid.DataTable.Clear()
                        End If
                    End If
                ' Before closing, removes this form's parent mapping and the parent's entry in
                ' Form_ModuleHas.
                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    If pVal.BeforeAction Then
                        If Module_FormModuleHas.ContainsKey(pVal.FormUID) Then
                            Form_ModuleHas.Remove(Module_FormModuleHas(pVal.FormUID).ToString)
                            Module_FormModuleHas.Remove(pVal.FormUID)
                        End If
                    End If
            End Select
        Catch ex As Exception
            ' Any exception, including one rethrown while filling the matrix, is shown as an error
            ' in the status bar.
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)

        End Try
    End Sub

    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

    End Sub

    ''' <summary>
    ''' Toggles editing of columns 1 and 2 of one matrix row, using grey colours when locked.
    ''' </summary>
    Private Sub Set_MatrixCell(ByRef oMat As SAPbouiCOM.Matrix, iRow As Integer, Editable As Boolean)
        If Editable Then
            oMat.CommonSetting.SetCellEditable(iRow, 1, True)
            oMat.CommonSetting.SetCellEditable(iRow, 2, True)
            oMat.CommonSetting.SetCellBackColor(iRow, 1, -1)
            oMat.CommonSetting.SetCellBackColor(iRow, 2, -1)
            oMat.CommonSetting.SetRowFontColor(iRow, -1)
        Else
            oMat.CommonSetting.SetCellEditable(iRow, 1, False)
            oMat.CommonSetting.SetCellEditable(iRow, 2, False)
            oMat.CommonSetting.SetCellBackColor(iRow, 1, 16448250) '灰白色
            oMat.CommonSetting.SetCellFontColor(iRow, 2, 8421504) ' 灰色
            oMat.CommonSetting.SetCellFontColor(iRow, 1, 8421504) ' 灰色
            oMat.CommonSetting.SetCellBackColor(iRow, 2, 16448250) '灰白色
        End If
    End Sub
End Class
End Namespace
