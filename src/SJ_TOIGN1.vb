' Drives a child list form opened from a parent form. DataLoad queries request lines whose
' quantity is above the received quantity, filters them by the header fields and binds them to the
' grid. Select copies the selected grid rows into the parent's matrix "13". The parent is found
' through Module_FormModuleHas, and closing this form removes both lock entries so the parent
' accepts events again. Grid edits to the item code and remaining quantity are carried through two
' hashtables keyed by "DocEntry*LineId"; the other matrix values are read again from the database
' when Select runs.
Imports SAPbobsCOM
Imports SAPbouiCOM
Imports System.Math
Imports System.Collections
Imports System.Data.SqlClient
Namespace MMS
Public Class SJ_TOIGN1
    Inherits BaseForm
    Public Overrides Sub ItemEvent(FormUID As String, ByRef pVal As ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm, oParentForm As Form
        Dim oMatrix As Matrix
        Dim oGrid As Grid
        Dim sqlstr As String = ""
        oForm = SboApplication.Forms.Item(FormUID)
        Try
            Select Case pVal.EventType
                Case BoEventTypes.et_CLICK
                    If pVal.ItemUID = "Select" And pVal.BeforeAction = False Then
                        ' Both hashtables use the key "DocEntry*LineId" and hold the grid's
                        ' possibly edited remaining quantity and item code. The copy loop rebuilds
                        ' the same key from the query result, so grid edits take priority over
                        ' database values.
                        Dim dicQty As New Hashtable
                        Dim dicItemCode As New Hashtable
                        '筛选出勾选的数据
                        Dim sKeyList As String = "("

                        oForm = SboApplication.Forms.Item(FormUID)
                        oGrid = oForm.Items.Item("Grid").Specific
                        If oGrid.Rows.SelectedRows.Count > 0 Then '明细表中数据
                            For i As Integer = 0 To oGrid.Rows.SelectedRows.Count - 1
                                ' Selected rows are mapped through GetDataTableRowIndex, so values
                                ' still come from the right data table row after the user sorts
                                ' the grid.
                                sKeyList = sKeyList & "'" & oGrid.DataTable.GetValue("收货申请单号", oGrid.GetDataTableRowIndex(oGrid.Rows.SelectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder))) & "*" & oGrid.DataTable.GetValue("行", oGrid.GetDataTableRowIndex(oGrid.Rows.SelectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder))) & "',"
                                dicQty.Add(oGrid.DataTable.GetValue("收货申请单号", oGrid.GetDataTableRowIndex(oGrid.Rows.SelectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder))) & "*" & oGrid.DataTable.GetValue("行", oGrid.GetDataTableRowIndex(oGrid.Rows.SelectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder))), oGrid.DataTable.GetValue("剩余收货申请数量", oGrid.GetDataTableRowIndex(oGrid.Rows.SelectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder))))
                                dicItemCode.Add(oGrid.DataTable.GetValue("收货申请单号", oGrid.GetDataTableRowIndex(oGrid.Rows.SelectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder))) & "*" & oGrid.DataTable.GetValue("行", oGrid.GetDataTableRowIndex(oGrid.Rows.SelectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder))), oGrid.DataTable.GetValue("收货物料编号", oGrid.GetDataTableRowIndex(oGrid.Rows.SelectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder))))

                            Next
                            ' Each row adds a quoted key and a comma; rows 5/1 and 5/2 give
                            ' ('5*1','5*2',''). The closing '' makes the trailing comma valid SQL
                            ' and matches no line.
                            sKeyList = sKeyList & "'')"
                            ' The open-quantity filter is applied again, so a line fully received
                            ' since DataLoad ran is left out. The concatenated key mirrors the
                            ' DocEntry*LineId format built above.
                            sqlstr = "select isnull(t0.U_InType,'')收货类型,t0.U_DocDate 单据日期,t0.DocEntry 收货申请单号,t1.LineId 行,isnull(t0.U_CardCode,'') '供应商/客户代码',isnull(t0.U_CardName,'') '供应商/客户名称',
                                        t1.U_ItemCode 物料编号,t1.U_ItemName 物料描述,t1.U_ItemCode 收货物料编号,t2.U_ItemGG 规格,t2.U_ItemXH 型号,t2.U_PP 品牌,
	                                    t1.U_Qty-isnull(t1.U_InQty,0) 收货申请数量,t1.U_Qty-isnull(t1.U_InQty,0) 剩余收货申请数量,t3.WhsCode 仓库,t1.U_Price 未税单价,t1.U_LineTotal 未税总计
                                    from [@SJ_OIGN] t0 left join [@SJ_OIGN1] t1 on t0.DocEntry=t1.DocEntry
                                    left join OITM t2 on t1.U_ItemCode=t2.ItemCode
                                    left join OWHS t3 on t1.U_WhsCode=t3.WhsCode
                                    where t1.U_Qty> isnull(t1.U_InQty,0) 
                                    and  cast(t0.DocEntry as nvarchar(20))+'*'+cast(t1.LineId as nvarchar(20)) in " & sKeyList & "
 order by t0.DocEntry,t1.LineId  "
                            Dim Row As DataRow() = PublicClass.PublicFun.Get_DataRow(sqlstr, Connection, "")
                            ' The parent is looked up before this form closes, because closing
                            ' fires et_FORM_CLOSE, whose branch below deletes the mapping.
                            oParentForm = SboApplication.Forms.Item(Module_FormModuleHas(pVal.FormUID))
                            oMatrix = oParentForm.Items.Item("13").Specific
                            ' Existing matrix rows are discarded, so each Select replaces the
                            ' lines instead of appending to them.
                            oMatrix.Clear()
                            oForm.Close()
                            ' Freeze stops redraws during the row loop. The unfreeze sits after
                            ' the inner Try, so it runs even when loading fails.
                            oParentForm.Freeze(True)
                            Try
                                If Row.Length > 0 Then

                                    For i As Integer = 0 To Row.Length - 1
                                        ' Matrix rows are 1-based and the matrix was just cleared,
                                        ' so row i+1 is the row just added.
                                        oMatrix.AddRow(1)
                                        SboApplication.SetStatusBarMessage("正在加载数据[" & i.ToString & "/" & Row.Length.ToString & "]，请稍后...!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                        ' A failure while setting the item code is swallowed, so
                                        ' the rest of the row still loads.
                                        Try
                                            Dim str As String = Row(i)("收货申请单号") & "*" & Row(i)("行")
                                            oMatrix.Columns.Item("1").Cells.Item(i + 1).Specific.string = dicItemCode(str)
                                        Catch ex As Exception

                                        End Try
                                        Dim Str1 As String = Row(i)("收货申请单号") & "*" & Row(i)("行")
                                        oMatrix.Columns.Item("9").Cells.Item(i + 1).Specific.string = dicQty(Str1)
                                        oMatrix.Columns.Item("10").Cells.Item(i + 1).Specific.string = IIf(IsDBNull(Row(i)("未税单价")), "", Row(i)("未税单价"))
                                        ' The line total uses the grid quantity, not the stored
                                        ' line total: price 2.5 and quantity 4 give 10. A null
                                        ' price leaves the cell blank.
                                        oMatrix.Columns.Item("14").Cells.Item(i + 1).Specific.string = If(IsDBNull(Row(i)("未税单价")), "", Row(i)("未税单价") * dicQty(Str1))
                                        oMatrix.Columns.Item("15").Cells.Item(i + 1).Specific.string = IIf(IsDBNull(Row(i)("仓库")), "", Row(i)("仓库"))
                                        oMatrix.Columns.Item("U_ZD").Cells.Item(i + 1).Specific.string = IIf(IsDBNull(Row(i)("供应商/客户代码")), "", Row(i)("供应商/客户代码"))
                                        oMatrix.Columns.Item("U_TP").Cells.Item(i + 1).Specific.string = IIf(IsDBNull(Row(i)("供应商/客户名称")), "", Row(i)("供应商/客户名称"))
                                        oMatrix.Columns.Item("U_BaseType").Cells.Item(i + 1).Specific.string = IIf(IsDBNull(Row(i)("收货类型")), "", Row(i)("收货类型"))
                                        ' The source type, document number and line go into the
                                        ' U_Base columns, linking each matrix line back to its
                                        ' request line.
                                        oMatrix.Columns.Item("U_BaseEntry").Cells.Item(i + 1).Specific.string = IIf(IsDBNull(Row(i)("收货申请单号")), "", Row(i)("收货申请单号"))
                                        oMatrix.Columns.Item("U_BaseLine").Cells.Item(i + 1).Specific.string = IIf(IsDBNull(Row(i)("行")), "", Row(i)("行"))
                                    Next
                                    SboApplication.SetStatusBarMessage("数据加载成功!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                End If
                            Catch ex As Exception

                                ' On any failure the partly filled matrix is cleared, so no
                                ' half-loaded lines remain.
                                oMatrix.Clear()
                                SboApplication.SetStatusBarMessage("数据加载失败，请重新加载! 原因 - " & ex.Message & "", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            End Try
                            oParentForm.Freeze(False)
                        ElseIf oGrid.Rows.SelectedRows.Count = 0 Then
                            SboApplication.SetStatusBarMessage("请选择数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            Exit Sub
                        End If

                    ElseIf pVal.ItemUID = "DataLoad" And pVal.BeforeAction = False Then
                        Dim str As String = ""
                        ' All four filters are optional. Empty fields add no condition, so an
                        ' empty header loads every open line.
                        Dim Doc As String = Trim(oForm.Items.Item("DocEntry").Specific.string)
                        Dim InType As String = Trim(oForm.Items.Item("InType").Specific.string)
                        Dim FrDate As String = Trim(oForm.Items.Item("FrDate").Specific.string)
                        Dim ToDate As String = Trim(oForm.Items.Item("ToDate").Specific.string)
                        oParentForm = SboApplication.Forms.Item(Module_FormModuleHas(pVal.FormUID))
                        '查询语句
                        If InType <> "" Then str = str & "  and Isnull(t0.U_InType,'') like '%" & Replace(InType, "'", "''") & "%'  "
                        ' Filters on DocEntry, the value the grid's 收货申请单号 column shows.
                        If Doc <> "" Then str = str & "  and t0.DocEntry = N'" & Replace(Doc, "'", "''") & "'  "
                        ' Dates are compared as the text typed in the fields, inclusive on both
                        ' ends.
                        If FrDate <> "" Then str = str & " and t0.U_DocDate >= N'" & Replace(FrDate, "'", "''") & "'  "
                        If ToDate <> "" Then str = str & " and t0.U_DocDate <= N'" & Replace(ToDate, "'", "''") & "'  "
                        sqlstr = "select isnull(t0.U_InType,'')收货类型,t0.U_DocDate 单据日期,t0.DocEntry 收货申请单号,t1.LineId 行,isnull(t0.U_CardCode,'') '供应商/客户代码',isnull(t0.U_CardName,'') '供应商/客户名称',
                                    t1.U_ItemCode 物料编号,t1.U_ItemName 物料描述,t1.U_ItemCode 收货物料编号,t2.U_ItemGG 规格,t2.U_ItemXH 型号,t2.U_PP 品牌,
	                                t1.U_Qty-isnull(t1.U_InQty,0) 收货申请数量,t1.U_Qty-isnull(t1.U_InQty,0) 剩余收货申请数量,t3.WhsName 仓库,t1.U_Price 未税单价,t1.U_LineTotal 未税总计
                                from [@SJ_OIGN] t0 left join [@SJ_OIGN1] t1 on t0.DocEntry=t1.DocEntry
                                left join OITM t2 on t1.U_ItemCode=t2.ItemCode
                                left join OWHS t3 on t1.U_WhsCode=t3.WhsCode
                                where t1.U_Qty> isnull(t1.U_InQty,0)   " & str & "  order by t0.DocEntry,t1.LineId  "

                        ' This query only tests whether any rows match. The grid then runs the
                        ' same SQL through the form's data table.
                        Dim Row As DataRow() = PublicClass.PublicFun.Get_DataRow(sqlstr, Connection, "")
                        If Row.Length > 0 Then
                            oForm.Freeze(True)
                            oGrid = oForm.Items.Item("Grid").Specific
                            Dim dataTable As SAPbouiCOM.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            oForm.DataSources.DataTables.Item(0).ExecuteQuery(sqlstr)
                            oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            ' Gives the item number column a link button to object type 4.
                            CObj(oGrid.Columns.Item("物料编号")).LinkedObjectType = "4"
                            ' Every column becomes sortable and read-only. Then only the item code
                            ' and remaining quantity columns are reopened for editing; these are
                            ' the two values Select carries over from the grid.
                            For j As Integer = 0 To oGrid.Columns.Count - 1
                                oGrid.Columns.Item(j).TitleObject.Sortable = True
                                oGrid.Columns.Item(j).Editable = False
                            Next
                            oGrid.Columns.Item("收货物料编号").Editable = True
                            oGrid.Columns.Item("剩余收货申请数量").Editable = True
                            oForm.Freeze(False)
                        Else
                            SboApplication.SetStatusBarMessage("当前无满足条件数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            ' With no results the grid is still rebound and cleared, so rows from
                            ' an earlier load cannot be selected.
                            oGrid = oForm.Items.Item("Grid").Specific
                            oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            oGrid.DataTable.Clear()
                        End If
                    End If
                Case BoEventTypes.et_FORM_CLOSE
                    ' Removing both entries unlocks the parent, whose event guard cancels events
                    ' while its UID is a key in Form_ModuleHas.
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

    Public Overrides Sub MenuEvent(ByRef pVal As MenuEvent, ByRef BubbleEvent As Boolean)

    End Sub
    ''' <summary>
    ''' Toggles editability of columns 1 and 2 in one matrix row, where the columns are given by
    ''' position, not UID. Editable rows get the default colours through -1; read-only rows get
    ''' fixed background and font colour values.
    ''' </summary>
    Private Sub Set_MatrixCell(ByRef oMat As Matrix, iRow As Integer, Editable As Boolean)
        If Editable = True Then
            oMat.CommonSetting.SetCellEditable(iRow, 1, True)
            oMat.CommonSetting.SetCellEditable(iRow, 2, True)
            oMat.CommonSetting.SetCellBackColor(iRow, 1, -1)
            oMat.CommonSetting.SetCellBackColor(iRow, 2, -1)
            oMat.CommonSetting.SetRowFontColor(iRow, -1)
        Else
            oMat.CommonSetting.SetCellEditable(iRow, 1, False)
            oMat.CommonSetting.SetCellEditable(iRow, 2, False)
            oMat.CommonSetting.SetCellBackColor(iRow, 1, 16448250)
            oMat.CommonSetting.SetCellFontColor(iRow, 2, 8421504)
            oMat.CommonSetting.SetCellFontColor(iRow, 1, 8421504)
            oMat.CommonSetting.SetCellBackColor(iRow, 2, 16448250)
        End If
    End Sub
End Class
End Namespace
