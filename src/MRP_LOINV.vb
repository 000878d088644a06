' Lists invoice lines from a linked company database that are not marked paid, and copies the
' lines the user picks into the matrix of the form that opened this one. The "DataLoad" click
' reads the card code and date range from the form, builds a query against the database named in
' the first row of [@SJ_PASST], and binds the result to the grid. The "Select" click queries the
' picked lines again by a DocEntry*LineNum key, writes them to matrix "39" of the front form found
' through Module_FormModuleHas, then closes itself. Closing removes the pair from Form_ModuleHas
' and Module_FormModuleHas, which lets events reach the front form again.
Imports PublicClass

Namespace MMS
Public Class MRP_LOINV
    Inherits BaseForm
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.Item(FormUID)
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    ' Only the after-action click is handled, so the grid selection is already
                    ' final when it is read.
                    If (pVal.ItemUID = "Select" And pVal.BeforeAction = False) Then
                        ' str_where becomes a SQL IN list of DocEntry*LineNum keys, e.g. picked
                        ' rows (15,0) and (15,2) give ('15*0','15*2','').
                        Dim str_where As String = "("
                        Dim oGrid As SAPbouiCOM.Grid = oForm.Items.Item("Grid").Specific
                        Dim RowsSel As SAPbouiCOM.SelectedRows = oGrid.Rows.SelectedRows
                        If RowsSel.Count > 0 Then
                            Dim sql As String
                            ' Only Name is used from this row; it becomes the database prefix in
                            ' Name..INV1 and Name..OITM.
                            sql = " select top 1 Name,U_SJ_SBOU,U_SJ_SBOP,U_SJ_SEVER,U_SJ_PASS,U_SJ_DBType,U_SJ_USER from [@SJ_PASST]  "
                            Dim Sjgl_Table As System.Data.DataRow() = PublicFun.Get_DataRow(sql, Connection, "")
                            ' A blank database name stops here with a status message and cancels
                            ' the event.
                            If Trim(Sjgl_Table(0).Item("Name")) = "" Then
                                '提示
                                SboApplication.SetStatusBarMessage("请维护对应的关联账套!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                BubbleEvent = False
                                Exit Sub
                            End If
                            ' GetDataTableRowIndex maps each selected grid row to its data table
                            ' row, so a grid the user has sorted still yields the right keys.
                            For i As Integer = 0 To RowsSel.Count - 1
                                ' Single quotes are doubled, and the key format must match the
                                ' cast-and-concatenate expression in the where clause below.
                                str_where = str_where & "'" & Replace(CStr(oGrid.DataTable.GetValue("结算单号", oGrid.GetDataTableRowIndex(RowsSel.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))), "'", "''") & "*" & Replace(CStr(oGrid.DataTable.GetValue("结算单行号", oGrid.GetDataTableRowIndex(RowsSel.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))), "'", "''") & "',"
                            Next
                            ' The trailing '' closes the last comma left by the loop.
                            str_where = str_where & "'')"
                            ' The columns match the DataLoad query, but the two work order fields
                            ' are wrapped in Isnull and there is no U_IsPay filter, so the keys
                            ' are fetched whatever their paid flag is now.
                            sql = "select t1.Dscription 物料描述, " & vbLf &
                                     " t1.LineTotal 结算金额,t1.U_RecQty 完工结算数, t1.U_Price 结算单价,Isnull(t1.U_YJTDoc,'') 盈嘉泰工单,Isnull(t1.U_XBDoc,'') 旭宝工单,t1.DocEntry 结算单号,t1.LineNum 结算单行号 " & vbLf &
                                     "from " & Trim(Sjgl_Table(0).Item("Name")) & "..INV1 t1 left join " & Trim(Sjgl_Table(0).Item("Name")) & "..OITM t2 on t1.ItemCode = t2.ItemCode  " & vbLf &
                                     "where cast(t1.DocEntry as nvarchar(20)) + '*' + cast(t1.LineNum as nvarchar(20)) in " & str_where

                            Dim oTable As System.Data.DataRow() = PublicFun.Get_DataRow(sql, Connection, "")
                            ' Module_FormModuleHas maps this list form's UID to the UID of the
                            ' form that opened it (registered by SYS_PROM).
                            Dim oForm_Front As SAPbouiCOM.Form = SboApplication.Forms.Item(Module_FormModuleHas(pVal.FormUID))

                            Dim oMat As SAPbouiCOM.Matrix
                            oMat = oForm_Front.Items.Item("39").Specific
                            ' The matrix is emptied and given one row, so row 1 exists for the
                            ' first write.
                            oMat.Clear()
                            oMat.AddRow(1)
                            Try
                                oForm_Front.Freeze(True)
                                If oTable.Length > 0 Then
                                    SboApplication.SetStatusBarMessage("正在加载已选择数据,界面被冻结,请稍等！", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                    ' Matrix rows are 1-based and oTable is 0-based, so matrix row
                                    ' i takes oTable(i - 1).
                                    For i = 1 To oTable.Length
                                        oMat.Columns.Item("1").Cells.Item(i).Specific.string = oTable(i - 1).Item("物料描述")
                                        oMat.Columns.Item("12").Cells.Item(i).Specific.string = oTable(i - 1).Item("结算金额")
                                        oMat.Columns.Item("U_YJTDoc").Cells.Item(i).Specific.string = oTable(i - 1).Item("盈嘉泰工单")
                                        oMat.Columns.Item("U_XBDoc").Cells.Item(i).Specific.string = oTable(i - 1).Item("旭宝工单")
                                        oMat.Columns.Item("U_IssDoc").Cells.Item(i).Specific.string = oTable(i - 1).Item("结算单号")
                                        oMat.Columns.Item("U_IssLine").Cells.Item(i).Specific.string = oTable(i - 1).Item("结算单行号")
                                        oMat.Columns.Item("U_SQty").Cells.Item(i).Specific.string = oTable(i - 1).Item("完工结算数")
                                        oMat.Columns.Item("U_SPrice").Cells.Item(i).Specific.string = oTable(i - 1).Item("结算单价")
                                    Next
                                End If
                                ' The form is unfrozen on both the normal and the error path, so a
                                ' failed cell write never leaves it frozen.
                                oForm_Front.Freeze(False)
                            Catch ex As Exception
                                '界面解冻
                                oForm_Front.Freeze(False)
                                ' A failed write usually means a target column is hidden or not
                                ' editable, which this message asks the user to check.
                                SboApplication.SetStatusBarMessage("请确保销售订单编号、生产订单编号、关键字(标题)、关键字(明细)、生产需求单号、生产需求行号、申请到期日、出\入库方式等字段处于可显示并且可激活状态！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            End Try
                            ' Closing runs even after a fill error and raises et_FORM_CLOSE, which
                            ' clears the form mappings.
                            oForm.Close()
                        ElseIf RowsSel.Count = 0 Then
                            SboApplication.SetStatusBarMessage("请选择数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            oGrid = oForm.Items.Item("Grid").Specific
                            ' With nothing selected, the grid is rebound and emptied.
                            oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            oGrid.DataTable.Clear()
                        End If
                    ElseIf (pVal.ItemUID = "DataLoad" And pVal.BeforeAction = False) Then
                        Dim oGrid As SAPbouiCOM.Grid
                        ' The three filters are read as raw edit text and are added to the query
                        ' only when they are not blank.
                        Dim CardCode As String = oForm.Items.Item("CardCode").Specific.string
                        Dim DocDateFrom As String = oForm.Items.Item("FrDate").Specific.string
                        Dim DocDateTo As String = oForm.Items.Item("ToDate").Specific.string
                        Dim sql As String

                        sql = " select top 1 Name,U_SJ_SBOU,U_SJ_SBOP,U_SJ_SEVER,U_SJ_PASS,U_SJ_DBType,U_SJ_USER from [@SJ_PASST]  "
                        Dim Sjgl_Table As System.Data.DataRow() = PublicFun.Get_DataRow(sql, Connection, "")
                        If Trim(Sjgl_Table(0).Item("Name")) = "" Then
                            '提示
                            SboApplication.SetStatusBarMessage("请维护对应的关联账套!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            BubbleEvent = False
                            Exit Sub
                        End If
                        ' Lines whose U_IsPay is null count as unpaid because of the Isnull.
                        sql = "select t1.Dscription 物料描述, " & vbLf &
                                 " t1.LineTotal 结算金额,t1.U_RecQty 完工结算数, t1.U_Price 结算单价, t1.U_YJTDoc 盈嘉泰工单,t1.U_XBDoc 旭宝工单,t1.DocEntry 结算单号,t1.LineNum 结算单行号 " & vbLf &
                                 "from " & Trim(Sjgl_Table(0).Item("Name")) & "..INV1 t1 left join " & Trim(Sjgl_Table(0).Item("Name")) & "..OITM t2 on t1.ItemCode = t2.ItemCode  " & vbLf &
                                 "left join " & Trim(Sjgl_Table(0).Item("Name")) & "..OINV t3 on t1.DocEntry = t3.DocEntry  " & vbLf &
                                 "where Isnull(t1.U_IsPay,'') <> 'Y' "
                        If Trim(CardCode) <> "" Then sql = sql & " and t3.CardCode = '" & Replace(Trim(CardCode), "'", "''") & "' "
                        ' The dates go into the SQL as text, so the server compares them with
                        ' t3.DocDate using its own date conversion.
                        If Trim(DocDateFrom) <> "" Then sql = sql & " and t3.DocDate >= '" & Replace(Trim(DocDateFrom), "'", "''") & "' "
                        If Trim(DocDateTo) <> "" Then sql = sql & " and t3.DocDate <= '" & Replace(Trim(DocDateTo), "'", "''") & "' "

                        ' The query runs once here to test for rows and again through
                        ' ExecuteQuery, which fills the grid's data table.
                        Dim oTable As System.Data.DataRow() = PublicFun.Get_DataRow(sql, Connection, "")
                        If oTable.Length > 0 Then
                            oForm.Freeze(True)
                            oGrid = oForm.Items.Item("Grid").Specific
                            oForm.DataSources.DataTables.Item("DataTable")
                            oForm.DataSources.DataTables.Item(0).ExecuteQuery(sql)
                            oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            ' Every column is made sortable and read-only; sorting does not upset
                            ' Select because of the row-index mapping there.
                            For i = 0 To oGrid.Columns.Count - 1
                                oGrid.Columns.Item(i).TitleObject.Sortable = True
                                oGrid.Columns.Item(i).Editable = False
                            Next
                            ' Sets a linked object type on this column so it shows a link arrow.
                            oGrid.Columns.Item("旭宝工单").LinkedObjectType = "202"
                            oForm.Freeze(False)
                        Else
                            SboApplication.SetStatusBarMessage("当前无满足条件数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            oGrid = oForm.Items.Item("Grid").Specific
                            oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            oGrid.DataTable.Clear()
                        End If


                    End If
                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    ' Cleanup runs before the close, while the mapping for this form still exists.
                    If pVal.BeforeAction = True Then
                        If Module_FormModuleHas.ContainsKey(pVal.FormUID) Then
                            ' Form_ModuleHas is keyed by the front form's UID, so that UID is
                            ' first looked up through this form's entry.
                            Form_ModuleHas.Remove(Module_FormModuleHas(pVal.FormUID).ToString)
                            Module_FormModuleHas.Remove(pVal.FormUID)
                        End If
                    End If
            End Select
        Catch ex As Exception
            ' Any error in either click path ends up here as a status bar message.
            SboApplication.SetStatusBarMessage(ex.ToString(), SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)



    End Sub
End Class
End Namespace
