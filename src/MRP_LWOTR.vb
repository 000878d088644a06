' Lets the user pick open lines from subcontract or in-house documents and copies them into the
' matrix of another form. DataLoad fills the grid with lines whose remaining quantity is above
' zero for the chosen shift, and optionally for one document number. Select re-queries the open
' lines of the documents chosen in the grid and writes them into Mat1 of the form mapped in
' Module_FormModuleHas. It then closes this picker. The IsWX field chooses the table pair in every
' query, and closing the form drops its entries from Module_FormModuleHas and Form_ModuleHas.
Namespace MMS
Public Class MRP_LWOTR
    Inherits BaseForm

    ''' <summary>
    ''' Acts only on after-action clicks of Select and DataLoad and on the before-action close; any
    ''' exception is shown in full as an error in the status bar.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.Item(FormUID)
        Dim Grid As SAPbouiCOM.Grid
        Dim GridRow As SAPbouiCOM.SelectedRows
        Dim RS As DataRow()
        Dim sql As String
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    If pVal.ItemUID = "Select" And pVal.BeforeAction = False Then
                        Dim ol As Integer
                        Dim BaseDoc As String = "("
                        Dim IsWx As String = oForm.Items.Item("IsWX").Specific.String
                        Grid = oForm.Items.Item("Grid").Specific
                        GridRow = Grid.Rows.SelectedRows
                        If GridRow.Count > 0 Then
                            For ol = 0 To GridRow.Count - 1
                                ' GetDataTableRowIndex maps each selected grid row back to its
                                ' data-table row, so a sorted grid still yields the right
                                ' document. Two selected lines of one document add its number
                                ' twice, which an IN list accepts.
                                BaseDoc = BaseDoc & "'" & Replace(CStr(Grid.DataTable.GetValue("基本单据", Grid.GetDataTableRowIndex(GridRow.Item(ol, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))), "'", "''") & "',"
                            Next
                            ' The trailing '' item absorbs the last comma: with documents 12 and
                            ' 15 selected, the loop leaves ('12','15', and this step completes it
                            ' as ('12','15','').
                            BaseDoc = BaseDoc + "'')"
                            If IsWx = "Y" Then
                                ' Subcontract query: planned quantity is good quantity minus
                                ' U_JQty, with a null U_JQty read as 0, so 10 good and 4 counted
                                ' gives 6, and 10 and 10 drops the line. The vendor comes from the
                                ' header, and shift and team come from the document joined through
                                ' U_SGDoc. The filter is on DocNum, so every open line of a chosen
                                ' document is returned, not only the clicked line.
                                sql = "select t0.DocNum 基本单据,t1.LineId 基本行号 ,t1.U_ItemCode 物料编码,t1.U_ItemName 物料描述,t1.U_GoodQty - isnull(t1.U_JQty,0) 计划数量,t0.U_CardCode 加工商代码,t0.U_CardName 加工商名称," & vbLf &
                                    " t1.U_WODoc 生产订单,t1.U_SalesDoc 销售订单,t1.U_CardCode 客户代码,t1.U_SGDoc 施工单号,'Y' 是否委外,'外协'单据类型,t2.U_Shift 班组代码,t2.U_TeamName 班组名称" & vbLf &
                                    " from [@SJ_MMSOURE] t0 left join [@SJ_MMSOURE1] t1 on t0.DocEntry = t1.DocEntry" & vbLf &
                                    " left join [@SJ_MMSDSPH] t2 on t1.U_SGDoc = t2.DocEntry " & vbLf &
                                    "where t1.U_GoodQty - isnull(t1.U_JQty,0)>0 and t0.DocNum in " & BaseDoc
                            ElseIf IsWx = "N" Then
                                ' In-house query: U_QuaQty replaces U_GoodQty, vendor columns are
                                ' blank, and customer, shift and team come from the line itself.
                                ' The aliases match the subcontract query, so the copy loop below
                                ' serves both.
                                sql = "select t0.DocNum 基本单据,t1.LineId 基本行号,t1.U_ItemCode 物料编码,t1.U_ItemName 物料描述,t1.U_QuaQty - isnull(t1.U_JQty,0) 计划数量,'' 加工商代码,'' 加工商名称," & vbLf &
                                    " t1.U_WODoc 生产订单,t1.U_SalesDoc 销售订单,t1.U_CardCodeC 客户代码,t1.U_SGDoc 施工单号,'N' 是否委外,'自制'单据类型,t1.U_Shift 班组代码,t1.U_TeamName 班组名称" & vbLf &
                                    " from [@SJ_MMSFBAK] t0 " & vbLf &
                                    " left join [@SJ_MMSFBAK1] t1 on t0.DocEntry = t1.DocEntry" & vbLf &
                                    " where t1.U_QuaQty - isnull(t1.U_JQty,0)>0 and t0.DocNum in " & BaseDoc
                            End If
                            RS = PublicClass.PublicFun.Get_DataRow(sql, Connection, "")
                            ' The target form is resolved before oForm.Close, because the close
                            ' handler at the end of this method removes this form's key from
                            ' Module_FormModuleHas.
                            Dim NForm As SAPbouiCOM.Form = SboApplication.Forms.Item(Module_FormModuleHas(pVal.FormUID))
                            Dim oMatrix As SAPbouiCOM.Matrix = NForm.Items.Item("Mat1").Specific
                            ' Existing rows are discarded, so each Select replaces the matrix
                            ' content rather than appending to it.
                            oMatrix.Clear()
                            oForm.Close()
                            NForm.Freeze(True)
                            Try
                                ' Matrix rows are 1-based, so data row ol goes to matrix row ol +
                                ' 1 just after AddRow creates it. Cells skip validation, and Qty
                                ' starts at 0.
                                If RS.Length > 0 Then
                                    For ol = 0 To RS.Length - 1
                                        oMatrix.AddRow(1)
                                        oMatrix.SetCellWithoutValidation(ol + 1, "SalDoc", RS(ol)("销售订单"))
                                        oMatrix.SetCellWithoutValidation(ol + 1, "CardCodeC", RS(ol)("客户代码"))
                                        oMatrix.SetCellWithoutValidation(ol + 1, "INDoc", RS(ol)("基本单据"))
                                        oMatrix.SetCellWithoutValidation(ol + 1, "INLine", RS(ol)("基本行号"))
                                        oMatrix.SetCellWithoutValidation(ol + 1, "SGDoc", RS(ol)("施工单号"))
                                        oMatrix.SetCellWithoutValidation(ol + 1, "Subcont", RS(ol)("是否委外"))
                                        oMatrix.SetCellWithoutValidation(ol + 1, "Type", RS(ol)("单据类型"))
                                        oMatrix.SetCellWithoutValidation(ol + 1, "CardCode", RS(ol)("加工商代码"))
                                        oMatrix.SetCellWithoutValidation(ol + 1, "CardName", RS(ol)("加工商名称"))
                                        oMatrix.SetCellWithoutValidation(ol + 1, "Shift", RS(ol)("班组代码"))
                                        oMatrix.SetCellWithoutValidation(ol + 1, "TeamName", RS(ol)("班组名称"))
                                        oMatrix.SetCellWithoutValidation(ol + 1, "SBODoc", RS(ol)("生产订单"))
                                        oMatrix.SetCellWithoutValidation(ol + 1, "ItemCode", RS(ol)("物料编码"))
                                        oMatrix.SetCellWithoutValidation(ol + 1, "ItemName", RS(ol)("物料描述"))
                                        oMatrix.SetCellWithoutValidation(ol + 1, "PQty", RS(ol)("计划数量"))
                                        oMatrix.SetCellWithoutValidation(ol + 1, "Qty", 0)
                                        oMatrix.SetCellWithoutValidation(ol + 1, "SBODoc", RS(ol)("生产订单"))
                                    Next
                                End If
                            Catch ex As Exception
                            End Try
                            ' Errors while filling are swallowed by the inner Try, so this
                            ' unfreeze still runs, though rows after a failing one are not added.
                            NForm.Freeze(False)
                        ElseIf GridRow.Count = 0 Then
                            ' Reached only when the grid has no selected rows.
                            SboApplication.SetStatusBarMessage("请选择数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        End If
                    ElseIf pVal.ItemUID = "DataLoad" And pVal.BeforeAction = False Then
                        Dim Grids As SAPbouiCOM.Grid
                        Dim sSql As String = " "
                        Dim RSs As DataRow()
                        Dim DocEntry, FrDate, ToDate, IsWX, Shift As String
                        DocEntry = oForm.Items.Item("DocEntry").Specific.string
                        FrDate = oForm.Items.Item("FrDate").Specific.string
                        ToDate = oForm.Items.Item("ToDate").Specific.string
                        IsWX = oForm.Items.Item("IsWX").Specific.String
                        Shift = oForm.Items.Item("Shift").Specific.String
                        ' A blank document number lists the whole shift. The filter is appended
                        ' after the shift condition, and sSql's leading space keeps the two apart.
                        If Not DocEntry = "" Then sSql = sSql & " and t0.DocNum = '" & Replace(DocEntry, "'", "''") & "'  "
                        ' These grid queries always filter on the quote-doubled shift. They return
                        ' the Select columns without the vendor and type columns, and they name
                        ' the remaining quantity 数量.
                        If IsWX = "Y" Then
                            sSql = "select t0.DocNum 基本单据,t1.LineId 基本行号 ,t1.U_ItemCode 物料编码,t1.U_ItemName 物料描述,t1.U_GoodQty - isnull(t1.U_JQty,0) 数量," & vbLf &
                                " t1.U_WODoc 生产订单,t1.U_SalesDoc 销售订单,t1.U_CardCode 客户代码,t1.U_SGDoc 施工单号,'Y' 是否委外,t2.U_Shift 班组代码,t2.U_TeamName 班组名称" & vbLf &
                                " from [@SJ_MMSOURE] t0 left join [@SJ_MMSOURE1] t1 on t0.DocEntry = t1.DocEntry" & vbLf &
                                " left join [@SJ_MMSDSPH] t2 on t1.U_SGDoc = t2.DocEntry" & vbLf &
                                " where t1.U_GoodQty - isnull(t1.U_JQty,0)>0 and t2.U_Shift = '" & Replace(Shift, "'", "''") & "'" & sSql
                        ElseIf IsWX = "N" Then
                            sSql = "select t0.DocNum 基本单据,t1.LineId 基本行号,t1.U_ItemCode 物料编码,t1.U_ItemName 物料描述,t1.U_QuaQty - isnull(t1.U_JQty,0) 数量," & vbLf &
                                " t1.U_WODoc 生产订单,t1.U_SalesDoc 销售订单,t1.U_CardCodeC 客户代码,t1.U_SGDoc 施工单号,'N' 是否委外,t1.U_Shift 班组代码,t1.U_TeamName 班组名称" & vbLf &
                                " from [@SJ_MMSFBAK] t0 " & vbLf &
                                " left join [@SJ_MMSFBAK1] t1 on t0.DocEntry = t1.DocEntry" & vbLf &
                                " where t1.U_QuaQty - isnull(t1.U_JQty,0)>0 and t1.U_Shift = '" & Replace(Shift, "'", "''") & "'" & sSql
                        End If
                        ' The query runs here only to test for rows; if any exist, it runs again
                        ' through the form's data table so the grid binds to the result.
                        RSs = PublicClass.PublicFun.Get_DataRow(sSql, Connection, "")
                        If RSs.Length > 0 Then
                            oForm.Freeze(True)
                            Grids = oForm.Items.Item("Grid").Specific
                            Dim dtes As SAPbouiCOM.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            oForm.DataSources.DataTables.Item(0).ExecuteQuery(sSql)
                            Grids.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            ' Object types 202 and 17 give these columns link arrows to SAP
                            ' Business One production orders and sales orders.
                            CObj(Grids.Columns.Item("生产订单")).LinkedObjectType = "202"
                            CObj(Grids.Columns.Item("销售订单")).LinkedObjectType = "17"
                            oForm.Freeze(False)
                        Else
                            SboApplication.SetStatusBarMessage("当前无满足条件数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            ' With no rows, the grid is rebound and cleared so results of an
                            ' earlier load do not stay visible.
                            Grids = oForm.Items.Item("Grid").Specific
                            Grids.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            Grids.DataTable.Clear()
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    ' Form_ModuleHas is keyed by the mapped form's ID, so it is removed while the
                    ' Module_FormModuleHas entry that supplies that ID still exists.
                    If pVal.BeforeAction = True Then
                        If Module_FormModuleHas.ContainsKey(pVal.FormUID) Then
                            Form_ModuleHas.Remove(Module_FormModuleHas(pVal.FormUID).ToString)
                            Module_FormModuleHas.Remove(pVal.FormUID)
                        End If
                    End If
            End Select
        Catch ex As Exception
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' No menu handling; BubbleEvent is left as received.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

    End Sub
End Class
End Namespace
