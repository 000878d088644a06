' A picking dialog that searches planned production orders (OWOR status 'P' with U_IsCF not set)
' and copies the chosen ones into matrix Mat1 of a parent form that owns the @SJ_LHWO and
' @SJ_LHWO1 data sources. The parent is found through Module_FormModuleHas, keyed by this dialog's
' UID, and that entry is removed when the dialog closes. DataLoad fills the grid using the filter
' fields. Select re-queries the selected orders and writes them into @SJ_LHWO1, either replacing
' the lines or appending to them depending on the RowAdd checkbox. When appending, rows already
' present for the same order and item are refused, and on success the dialog closes.
Namespace MMS
Public Class SJ_LHWO1
    Inherits BaseForm
    ''' <summary>
    ''' Shared fields hold one value across every instance of this dialog.
    ''' </summary>
    Public Shared WsType As String
    Public Shared TransType As String

    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.Item(FormUID)
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    If pVal.ItemUID = "Select" And pVal.BeforeAction = False Then
                        Dim oParentForm As SAPbouiCOM.Form
                        Dim grid As SAPbouiCOM.Grid
                        Dim oRow As SAPbouiCOM.SelectedRows
                        Dim oDataRows() As DataRow
                        Dim SQLStr As String = ""
                        Dim i As Integer = 0
                        Dim WhereSql As String = "("
                        Dim oMat As SAPbouiCOM.Matrix
                        Dim IsAdd As Boolean = False
                        Dim NodeHas As New Hashtable
                        Dim DBDs_New As SAPbouiCOM.DBDataSource
                        Dim DBDs_Main As SAPbouiCOM.DBDataSource
                        ' The lookup requires this dialog's UID to have been registered against
                        ' its parent's UID; if it is missing, the outer catch reports the error.
                        oParentForm = SboApplication.Forms.Item(Module_FormModuleHas(pVal.FormUID))
                        oMat = oParentForm.Items.Item("Mat1").Specific
                        DBDs_New = oParentForm.DataSources.DBDataSources.Item("@SJ_LHWO1")
                        DBDs_Main = oParentForm.DataSources.DBDataSources.Item("@SJ_LHWO")
                        ' When RowAdd is checked the selection is appended to the existing lines;
                        ' otherwise the existing lines are replaced.
                        IsAdd = oForm.Items.Item("RowAdd").Specific.Checked
                        grid = oForm.Items.Item("Grid").Specific
                        oRow = grid.Rows.SelectedRows
                        If oRow.Count > 0 Then
                            If IsAdd Then
                                ' This collects the keys of lines already in the parent, formed as
                                ' order number, "*", item code (for example "123*A100"). Rows with
                                ' an empty U_WODoc are skipped.
                                For j As Integer = 0 To DBDs_New.Size - 1
                                    If Trim(DBDs_New.GetValue("U_WODoc", j)) <> "" Then
                                        ' The ContainsKey check is needed because Hashtable.Add
                                        ' throws on a key that already exists.
                                        If Not NodeHas.ContainsKey(Trim(DBDs_New.GetValue("U_WODoc", j)) & "*" & Trim(DBDs_New.GetValue("U_Itemcode", j))) Then
                                            NodeHas.Add(Trim(DBDs_New.GetValue("U_WODoc", j)) & "*" & Trim(DBDs_New.GetValue("U_Itemcode", j)), 1)
                                        End If
                                    End If
                                Next
                                For i = 0 To oRow.Count - 1
                                    ' GetDataTableRowIndex maps each selected visual row, taken in
                                    ' selection order, to its DataTable row, so the right values
                                    ' are read even after the grid has been sorted.
                                    If NodeHas.ContainsKey(Trim(grid.DataTable.GetValue("生产订单", grid.GetDataTableRowIndex(oRow.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))) & "*" & Trim(grid.DataTable.GetValue("物料代码", grid.GetDataTableRowIndex(oRow.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder))))) Then
                                        SboApplication.SetStatusBarMessage("生产订单 [" & Trim(grid.DataTable.GetValue("生产订单", grid.GetDataTableRowIndex(oRow.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))) & "] 物料编码 [" & Trim(grid.DataTable.GetValue("物料代码", grid.GetDataTableRowIndex(oRow.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))) & "]已经选择，不允许重复选择!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                        ' A single duplicate rejects the whole selection, so
                                        ' nothing is written and the dialog stays open.
                                        BubbleEvent = False
                                        Exit Sub
                                    Else
                                        ' Each order number is quoted with embedded quotes doubled
                                        ' and followed by a comma, building an IN list.
                                        WhereSql = WhereSql & "'" & Replace(grid.DataTable.GetValue("生产订单", grid.GetDataTableRowIndex(oRow.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder))), "'", "''") & "',"
                                    End If
                                Next i
                            Else
                                For i = 0 To oRow.Count - 1
                                    WhereSql = WhereSql & "'" & Replace(grid.DataTable.GetValue("生产订单", grid.GetDataTableRowIndex(oRow.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder))), "'", "''") & "',"
                                Next i
                            End If
                            ' Appending '' closes the list after the trailing comma. For example,
                            ' selecting orders 12 and 15 produces ('12','15','').
                            WhereSql = WhereSql & "'')"
                            ' The selected orders are re-queried instead of copying grid values.
                            ' Dates come back as yyyymmdd text using SQL Server style 112. The
                            ' schedulable quantity subtracts the sample quantity of the linked
                            ' sales order line, matched on U_NumAtCard and U_ORLN. For example,
                            ' planned 500 and U_YPQty 20 gives 480, which fills both the
                            ' schedulable quantity and the quantity for this run.
                            SQLStr = " select t1.DocEntry 生产订单,t1.SupplCode 补充代码, t1.ItemCode 物料代码,t2.ItemName 物料描述,t2.U_ItemGG 规格型号,convert(nvarchar(10),t1.PostDate,112) 订单日期,    " & vbCrLf &
                                     "                                         convert(nvarchar(10),t1.StartDate,112) 开始日期, convert(nvarchar(10),t1.DueDate,112) 结束日期,t1.PlannedQty  - Isnull(t3.U_YPQty,0) 可排数,Isnull(t1.U_PrdDays,0) [排单周期(天)]," & vbCrLf &
                                     "                                         t1.PlannedQty  - Isnull(t3.U_YPQty,0) 本次排产数, Isnull(t1.U_MaxPrdQty,0) 产能,Isnull(t3.U_YPQty,0) 样品数量" & vbCrLf &
                                     "                                     from OWOR t1 left join OITM t2 On t1.ItemCode = t2.ItemCode " & vbCrLf &
                                     "                                        left join RDR1 t3 on t1.U_NumAtCard = Cast(t3.DocEntry as nvarchar(30)) and t1.U_ORLN = t3.LineNum  " & vbCrLf &
                                     "                                     where Status  = 'P' and  Isnull(t1.U_IsCF,'N') = 'N' and T1.DocEntry in  " & WhereSql & vbCrLf &
                                     "                                     order by t1.DocEntry"
                            oDataRows = PublicClass.PublicFun.Get_DataRow(SQLStr, Connection, "")
                            i = 0
                            Dim LineNum As Double = 0.0
                            Try
                                ' If the query returns nothing, the parent lines are left
                                ' unchanged, and the dialog still closes below.
                                If oDataRows.Length > 0 Then
                                    If Not IsAdd Then
                                        DBDs_New.Clear()
                                    End If
                                    For i = 0 To oDataRows.Length - 1
                                        ' A trailing blank row is reused rather than followed by a
                                        ' new one; a record is inserted only when the source is
                                        ' empty or its last row already holds an order.
                                        If DBDs_New.Size = 0 OrElse (DBDs_New.Size > 0 AndAlso DBDs_New.GetValue("U_WODoc", DBDs_New.Size - 1) <> "") Then
                                            DBDs_New.InsertRecord(DBDs_New.Size)
                                        End If
                                        ' Every SetValue targets Size - 1, which is the row just
                                        ' inserted or reused.
                                        DBDs_New.SetValue("U_WODoc", DBDs_New.Size - 1, oDataRows(i).Item("生产订单"))
                                        DBDs_New.SetValue("U_SupplCode", DBDs_New.Size - 1, oDataRows(i).Item("补充代码"))
                                        DBDs_New.SetValue("U_ItemCode", DBDs_New.Size - 1, oDataRows(i).Item("物料代码"))
                                        DBDs_New.SetValue("U_ItemName", DBDs_New.Size - 1, oDataRows(i).Item("物料描述"))
                                        DBDs_New.SetValue("U_ItemGG", DBDs_New.Size - 1, oDataRows(i).Item("规格型号"))
                                        DBDs_New.SetValue("U_PostDate", DBDs_New.Size - 1, oDataRows(i).Item("订单日期"))
                                        DBDs_New.SetValue("U_StartDate", DBDs_New.Size - 1, oDataRows(i).Item("开始日期"))
                                        DBDs_New.SetValue("U_DueDate", DBDs_New.Size - 1, oDataRows(i).Item("结束日期"))
                                        DBDs_New.SetValue("U_PlannedQty", DBDs_New.Size - 1, oDataRows(i).Item("可排数"))
                                        DBDs_New.SetValue("U_PrdDays", DBDs_New.Size - 1, oDataRows(i).Item("排单周期(天)"))
                                        DBDs_New.SetValue("U_PDay", DBDs_New.Size - 1, oDataRows(i).Item("本次排产数"))
                                        DBDs_New.SetValue("U_MaxPrdQty", DBDs_New.Size - 1, oDataRows(i).Item("产能"))
                                        DBDs_New.SetValue("U_YPQty", DBDs_New.Size - 1, oDataRows(i).Item("样品数量"))
                                    Next
                                    ' VisOrder is renumbered 1..Size across all rows, so appended
                                    ' lines continue the sequence of the existing ones.
                                    For k As Integer = 0 To DBDs_New.Size - 1
                                        DBDs_New.SetValue("VisOrder", k, k + 1)
                                    Next
                                    ' The matrix shows the new data-source contents only after
                                    ' this reload.
                                    oMat.LoadFromDataSource()
                                End If
                            Catch ex As Exception
                                ' On failure the dialog stays open, and any rows written before
                                ' the error remain in the data source.
                                SboApplication.SetStatusBarMessage("数据加载失败! - " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End Try
                            oForm.Close()
                        Else
                            If oRow.Count = 0 Then
                                SboApplication.SetStatusBarMessage("请选择数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            End If
                        End If
                    ElseIf pVal.ItemUID = "DataLoad" And pVal.BeforeAction = False Then
                        Dim SQLStr As String = ""
                        Dim WhereSql As String = ""
                        Dim OrderBysql As String = ""
                        Dim GroupBysql As String = ""

                        Dim PrdDoc As String
                        Dim ItemGG As String
                        Dim ItemCode As String
                        Dim ItemName As String
                        Dim PlFFDate As String
                        Dim PlFTDate As String
                        ' Each filter is trimmed, and an empty field adds no condition.
                        PrdDoc = Trim(oForm.Items.Item("ProdEntry").Specific.String)
                        ItemGG = Trim(oForm.Items.Item("ItemGG").Specific.String)
                        ItemCode = Trim(oForm.Items.Item("ItemCode").Specific.String)
                        ItemName = Trim(oForm.Items.Item("ItemName").Specific.String)
                        PlFFDate = Trim(oForm.Items.Item("PlFFDate").Specific.String)
                        PlFTDate = Trim(oForm.Items.Item("PlFTDate").Specific.string)

                        Dim oParentForm As SAPbouiCOM.Form
                        oParentForm = SboApplication.Forms.Item(Module_FormModuleHas(pVal.FormUID))

                        ' Each condition starts with " and " because it is appended after the
                        ' fixed status condition in the query.
                        If PrdDoc <> "" Then
                            WhereSql = WhereSql & " and t1.DocEntry = '" & Replace(PrdDoc, "'", "''") & "'"
                        End If
                        If ItemGG <> "" Then
                            ' The spec and the item name match as substrings, while the order
                            ' number, item code and dates match exactly or by range.
                            WhereSql = WhereSql & " and t2.U_ItemGG like '%" & Replace(ItemGG, "'", "''") & "%'"
                        End If
                        If ItemCode <> "" Then
                            WhereSql = WhereSql & " and t1.ItemCode = '" & Replace(ItemCode, "'", "''") & "'"
                        End If
                        If ItemName <> "" Then
                            WhereSql = WhereSql & " and t2.ItemName like '%" & Replace(ItemName, "'", "''") & "%'"
                        End If
                        ' Both DueDate bounds are inclusive.
                        If PlFFDate <> "" Then
                            WhereSql = WhereSql & " and t1.DueDate >= '" & Replace(PlFFDate, "'", "''") & "'"
                        End If
                        If PlFTDate <> "" Then
                            WhereSql = WhereSql & " and t1.DueDate <= '" & Replace(PlFTDate, "'", "''") & "'"
                        End If
                        ' Select reads only the order-number and item-code columns from this grid
                        ' and takes everything else from its own query. That is why this query can
                        ' return raw dates and name its last column differently.
                        SQLStr = "  select t1.DocEntry 生产订单, t1.ItemCode 物料代码,t2.ItemName 物料描述,t2.U_ItemGG 规格型号,t1.PostDate 订单日期,  " & vbCrLf &
                            "                                    t1.StartDate 开始日期, t1.DueDate 结束日期, t1.PlannedQty - Isnull(t3.U_YPQty,0) 可排数,Isnull(t1.U_PrdDays,0) [排单周期(天)]," & vbCrLf &
                            "                                    t1.PlannedQty - Isnull(t3.U_YPQty,0) 本次排产数, Isnull(t1.U_MaxPrdQty,0) 产能,Isnull(t3.U_YPQty,0) 备品数量 " & vbCrLf &
                            "                                from OWOR t1 left join OITM t2 On t1.ItemCode = t2.ItemCode " & vbCrLf &
                            "                                left join RDR1 t3 on t1.U_NumAtCard = Cast(t3.DocEntry as nvarchar(30)) and t1.U_ORLN = t3.LineNum  " & vbCrLf &
                            "                                 where Status  = 'P' and  Isnull(t1.U_IsCF,'N') = 'N' " & WhereSql
                        Dim oDataRows As DataRow()
                        ' Get_DataRow only checks whether rows exist; the grid re-executes the
                        ' same SQL itself.
                        oDataRows = PublicClass.PublicFun.Get_DataRow(SQLStr, Connection, "")
                        If oDataRows.Length > 0 Then
                            Dim oGrid As SAPbouiCOM.Grid
                            Dim oDt As SAPbouiCOM.DataTable
                            oForm.Freeze(True)
                            oGrid = oForm.Items.Item("Grid").Specific
                            oDt = oForm.DataSources.DataTables.Item("DataTable")
                            oForm.DataSources.DataTables.Item(0).ExecuteQuery(SQLStr)
                            oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")

                            For i As Integer = 0 To oGrid.Columns.Count - 1
                                oGrid.Columns.Item(i).TitleObject.Sortable = True
                            Next
                            ' Setting linked object types gives the order-number and item-code
                            ' columns link arrows to their records.
                            CType(oGrid.Columns.Item("生产订单"), Object).LinkedObjectType = "202"
                            CType(oGrid.Columns.Item("物料代码"), Object).LinkedObjectType = "4"
                            oForm.Freeze(False)
                        Else
                            ' With no matching rows, the grid is cleared so earlier results do not
                            ' remain.
                            SboApplication.SetStatusBarMessage("未找到数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            Dim oGrid As SAPbouiCOM.Grid
                            oGrid = oForm.Items.Item("Grid").Specific
                            oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            oGrid.DataTable.Clear()
                        End If
                    End If

                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    If pVal.BeforeAction = True Then
                        ' The parent key is read from Module_FormModuleHas before that entry is
                        ' removed, so these two removals must stay in this order. Together they
                        ' drop both references to the closing dialog.
                        If Module_FormModuleHas.ContainsKey(pVal.FormUID) Then
                            Form_ModuleHas.Remove(Module_FormModuleHas(pVal.FormUID).ToString)
                            Module_FormModuleHas.Remove(pVal.FormUID)
                        End If
                    End If
            End Select
        Catch ex As Exception
            ' Any exception in the handler is shown in full in the status bar.
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

    End Sub
End Class
End Namespace
