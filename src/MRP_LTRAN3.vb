' Lets a user pick open document lines held in warehouses flagged U_TransWs = 'Y' and copies them
' into matrix "23" of the source form registered for this form. The user-data source "Type"
' chooses one of three line sources (A, B or C). Clicking DataLoad queries that source into the
' grid. Select writes the chosen grid rows into the source form's matrix and closes this form, and
' Rep, for type B only, recomputes the transferred total stored on receipt lines and then reloads.
' The source form is found through GlobalObject.Module_FormModuleHas, keyed by this form's UID,
' and both lookup entries are removed when this form closes. Select and Rep read the grid's data
' table by the column aliases that DataLoad's queries define.
Namespace MMS
Public Class MRP_LTRAN3
    Inherits BaseForm

    Dim sTable As String = "" '表名
    Dim sCol As String = "U_ItemCode"   '欄位信息

    ''' <summary>
    ''' Handles after-action clicks on the Select, Rep and DataLoad items and the before-action form
    ''' close. Any exception from these, including one rethrown by the inner Try, ends up as an
    ''' error message in the status bar. BubbleEvent is never changed, so no event is blocked.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        oForm = GlobalObject.SboApplication.Forms.Item(FormUID)
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_CLICK

                    '查询
                    If pVal.ItemUID = "Select" And pVal.BeforeAction = False Then
                        Dim I As Integer
                        Dim str As String
                        str = "("
                        ' The source form's UID is stored as the value under this form's UID; if
                        ' that key is missing, the lookup throws and the outer handler reports it.
                        Dim SourceForm As SAPbouiCOM.Form = GlobalObject.SboApplication.Forms.Item(GlobalObject.Module_FormModuleHas(pVal.FormUID))
                        Dim SourceFormMatrix As SAPbouiCOM.Matrix = SourceForm.Items.Item("23").Specific
                        Dim Grid1 As SAPbouiCOM.Grid = oForm.Items.Item("Grid").Specific
                        ' Selected rows are read below in selection order, so matrix rows follow
                        ' the order in which the user clicked grid rows, not their display order.
                        ' GetDataTableRowIndex maps each grid row back to its data-table row,
                        ' which differs once a sortable column has been sorted.
                        Dim dr1s As SAPbouiCOM.SelectedRows = Grid1.Rows.SelectedRows

                        ' The matrix is cleared only when rows are selected. Pressing Select
                        ' with nothing selected leaves the matrix as it is and keeps this form open.
                        If dr1s.Count > 0 Then
                            ' The matrix starts with one empty row, and the loop adds one more for
                            ' every row but the last, so it ends with exactly as many rows as were
                            ' selected. Example: 3 selected rows get AddRow here plus at I = 0 and
                            ' I = 1, filling matrix rows 1 to 3 (matrix rows are 1-based, hence I
                            ' + 1).
                            SourceFormMatrix.Clear()
                            SourceFormMatrix.AddRow()
                        End If


                        Try
                            If dr1s.Count > 0 Then
                                ' Type B copies receipt lines. Matrix columns 1 and 10 are
                                ' addressed by position and the rest by field UID, and every grid
                                ' column name read here must match an alias in DataLoad's type B
                                ' query.
                                If oForm.DataSources.UserDataSources.Item("Type").Value = "B" Then '采购入库

                                    For I = 0 To dr1s.Count - 1
                                        If Not I = dr1s.Count - 1 Then SourceFormMatrix.AddRow()
                                        SourceFormMatrix.Columns.Item(1).Cells.Item(I + 1).Specific.string = CStr(Grid1.DataTable.GetValue("物料代码", Grid1.GetDataTableRowIndex(dr1s.Item(I, SAPbouiCOM.BoOrderType.ot_SelectionOrder))))
                                        SourceFormMatrix.Columns.Item(10).Cells.Item(I + 1).Specific.string = CStr(Grid1.DataTable.GetValue("可转储数量", Grid1.GetDataTableRowIndex(dr1s.Item(I, SAPbouiCOM.BoOrderType.ot_SelectionOrder))))
                                        SourceFormMatrix.Columns.Item("U_TLDoc").Cells.Item(I + 1).Specific.string = CStr(Grid1.DataTable.GetValue("单号", Grid1.GetDataTableRowIndex(dr1s.Item(I, SAPbouiCOM.BoOrderType.ot_SelectionOrder))))
                                        SourceFormMatrix.Columns.Item("U_TLLin").Cells.Item(I + 1).Specific.string = CStr(Grid1.DataTable.GetValue("行号", Grid1.GetDataTableRowIndex(dr1s.Item(I, SAPbouiCOM.BoOrderType.ot_SelectionOrder))))
                                        SourceFormMatrix.Columns.Item("U_TransWsType").Cells.Item(I + 1).Specific.string = CStr(Grid1.DataTable.GetValue("类型", Grid1.GetDataTableRowIndex(dr1s.Item(I, SAPbouiCOM.BoOrderType.ot_SelectionOrder))))
                                        SourceFormMatrix.Columns.Item("U_NumAtCard").Cells.Item(I + 1).Specific.string = CStr(Grid1.DataTable.GetValue("销售订单编号", Grid1.GetDataTableRowIndex(dr1s.Item(I, SAPbouiCOM.BoOrderType.ot_SelectionOrder))))
                                        SourceFormMatrix.Columns.Item("U_OWORNO").Cells.Item(I + 1).Specific.string = CStr(Grid1.DataTable.GetValue("生产订单编号", Grid1.GetDataTableRowIndex(dr1s.Item(I, SAPbouiCOM.BoOrderType.ot_SelectionOrder))))
                                        ' For one of two fixed company names, the type B query
                                        ' also returns purchase order and customer columns, and
                                        ' only then are they copied.
                                        If GlobalObject.SboApplication.Company.Name = "示例企业" Or GlobalObject.SboApplication.Company.Name = "测试(示例企业)" Then
                                            SourceFormMatrix.Columns.Item("U_013").Cells.Item(I + 1).Specific.string = CStr(Grid1.DataTable.GetValue("采购订单", Grid1.GetDataTableRowIndex(dr1s.Item(I, SAPbouiCOM.BoOrderType.ot_SelectionOrder))))
                                            SourceFormMatrix.Columns.Item("U_CardCode").Cells.Item(I + 1).Specific.string = CStr(Grid1.DataTable.GetValue("客户代码", Grid1.GetDataTableRowIndex(dr1s.Item(I, SAPbouiCOM.BoOrderType.ot_SelectionOrder))))
                                            SourceFormMatrix.Columns.Item("U_CardName").Cells.Item(I + 1).Specific.string = CStr(Grid1.DataTable.GetValue("客户名称", Grid1.GetDataTableRowIndex(dr1s.Item(I, SAPbouiCOM.BoOrderType.ot_SelectionOrder))))
                                        End If

                                        ' U_FreeWhs is chosen by value: "Y" when the grid row has
                                        ' an empty sales order number, "N" otherwise.
                                        If CStr(Grid1.DataTable.GetValue("销售订单编号", Grid1.GetDataTableRowIndex(dr1s.Item(I, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))) = "" Then
                                            SourceFormMatrix.Columns.Item("U_FreeWhs").Cells.Item(I + 1).Specific.Select("Y", SAPbouiCOM.BoSearchKey.psk_ByValue)
                                        Else
                                            SourceFormMatrix.Columns.Item("U_FreeWhs").Cells.Item(I + 1).Specific.Select("N", SAPbouiCOM.BoSearchKey.psk_ByValue)
                                        End If
                                    Next
                                ElseIf oForm.DataSources.UserDataSources.Item("Type").Value = "C" Then

                                    '查询生成订单上的生产订单编号
                                    '生成订单信息
                                    For I = 0 To dr1s.Count - 1
                                        If Not I = dr1s.Count - 1 Then SourceFormMatrix.AddRow()
                                        SourceFormMatrix.Columns.Item(1).Cells.Item(I + 1).Specific.string = CStr(Grid1.DataTable.GetValue("物料代码", Grid1.GetDataTableRowIndex(dr1s.Item(I, SAPbouiCOM.BoOrderType.ot_SelectionOrder))))
                                        SourceFormMatrix.Columns.Item(10).Cells.Item(I + 1).Specific.string = CStr(Grid1.DataTable.GetValue("可转储数量", Grid1.GetDataTableRowIndex(dr1s.Item(I, SAPbouiCOM.BoOrderType.ot_SelectionOrder))))
                                        SourceFormMatrix.Columns.Item("U_TLDoc").Cells.Item(I + 1).Specific.string = CStr(Grid1.DataTable.GetValue("单号", Grid1.GetDataTableRowIndex(dr1s.Item(I, SAPbouiCOM.BoOrderType.ot_SelectionOrder))))
                                        SourceFormMatrix.Columns.Item("U_TLLin").Cells.Item(I + 1).Specific.string = CStr(Grid1.DataTable.GetValue("行号", Grid1.GetDataTableRowIndex(dr1s.Item(I, SAPbouiCOM.BoOrderType.ot_SelectionOrder))))
                                        SourceFormMatrix.Columns.Item("U_TransWsType").Cells.Item(I + 1).Specific.string = CStr(Grid1.DataTable.GetValue("类型", Grid1.GetDataTableRowIndex(dr1s.Item(I, SAPbouiCOM.BoOrderType.ot_SelectionOrder))))
                                        SourceFormMatrix.Columns.Item("U_NumAtCard").Cells.Item(I + 1).Specific.string = CStr(Grid1.DataTable.GetValue("销售订单编号", Grid1.GetDataTableRowIndex(dr1s.Item(I, SAPbouiCOM.BoOrderType.ot_SelectionOrder))))

                                        ' For type C, the production order number is replaced by a
                                        ' related one. This first query reads the item, U_MPSNO,
                                        ' U_MPSLN and OriginNum of the grid row's order by
                                        ' DocEntry. The second finds orders that have a WOR1 line
                                        ' with that item and the same three header values.
                                        Dim sSql As String = " select ItemCode, U_MPSNO,U_MPSLN,OriginNum from OWOR where DocEntry = '" & SqlText(Grid1.DataTable.GetValue("生产订单编号", Grid1.GetDataTableRowIndex(dr1s.Item(I, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))) & "' "
                                        ' GlobalObject.RecordSet is a shared row-then-column array
                                        ' that every query overwrites. That is why the next
                                        ' statement takes row 0 of this result while building its
                                        ' SQL, before the second query replaces it.
                                        GlobalObject.RecordSet = PublicClass.PublicFun.RecordSet(sSql, GlobalObject.Connection, "")

                                        sSql = " select distinct  t1.DocEntry   from OWOR t1 left join WOR1 t2 on t1.DocEntry = t2.DocEntry " &
                                               "where t2.ItemCode = '" & SqlText(GlobalObject.RecordSet(0)(0)) & "' and t1.U_MPSNO =  '" & SqlText(GlobalObject.RecordSet(0)(1)) & "' and U_MPSLN =  '" & SqlText(GlobalObject.RecordSet(0)(2)) & "' and t1.OriginNum =  '" & SqlText(GlobalObject.RecordSet(0)(3)) & "' "
                                        GlobalObject.RecordSet = PublicClass.PublicFun.RecordSet(sSql, GlobalObject.Connection, "")

                                        If GlobalObject.RecordSet.Length > 0 Then
                                            ' When several orders match, the first row returned is
                                            ' used; with no match, the grid's own production order
                                            ' number is kept.
                                            SourceFormMatrix.Columns.Item("U_OWORNO").Cells.Item(I + 1).Specific.string = GlobalObject.RecordSet(0)(0)
                                        Else
                                            SourceFormMatrix.Columns.Item("U_OWORNO").Cells.Item(I + 1).Specific.string = CStr(Grid1.DataTable.GetValue("生产订单编号", Grid1.GetDataTableRowIndex(dr1s.Item(I, SAPbouiCOM.BoOrderType.ot_SelectionOrder))))
                                        End If

                                        If CStr(Grid1.DataTable.GetValue("销售订单编号", Grid1.GetDataTableRowIndex(dr1s.Item(I, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))) = "" Then
                                            SourceFormMatrix.Columns.Item("U_FreeWhs").Cells.Item(I + 1).Specific.Select("Y", SAPbouiCOM.BoSearchKey.psk_ByValue)
                                        Else
                                            SourceFormMatrix.Columns.Item("U_FreeWhs").Cells.Item(I + 1).Specific.Select("N", SAPbouiCOM.BoSearchKey.psk_ByValue)
                                        End If
                                    Next

                                ElseIf oForm.DataSources.UserDataSources.Item("Type").Value = "A" Then  '采购到货

                                    ' For type A, the grid rows are transfer lines. The receipt
                                    ' document and line they reference go to U_TLDoc and U_TLLin,
                                    ' and the transfer's own document and line go to U_PLDoc and
                                    ' U_PLLin.
                                    For I = 0 To dr1s.Count - 1
                                        If Not I = dr1s.Count - 1 Then SourceFormMatrix.AddRow()
                                        SourceFormMatrix.Columns.Item(1).Cells.Item(I + 1).Specific.string = CStr(Grid1.DataTable.GetValue("物料代码", Grid1.GetDataTableRowIndex(dr1s.Item(I, SAPbouiCOM.BoOrderType.ot_SelectionOrder))))
                                        SourceFormMatrix.Columns.Item(10).Cells.Item(I + 1).Specific.string = CStr(Grid1.DataTable.GetValue("可转储数量", Grid1.GetDataTableRowIndex(dr1s.Item(I, SAPbouiCOM.BoOrderType.ot_SelectionOrder))))
                                        SourceFormMatrix.Columns.Item("U_TLDoc").Cells.Item(I + 1).Specific.string = CStr(Grid1.DataTable.GetValue("采购入库单号", Grid1.GetDataTableRowIndex(dr1s.Item(I, SAPbouiCOM.BoOrderType.ot_SelectionOrder))))
                                        SourceFormMatrix.Columns.Item("U_TLLin").Cells.Item(I + 1).Specific.string = CStr(Grid1.DataTable.GetValue("采购入库行号", Grid1.GetDataTableRowIndex(dr1s.Item(I, SAPbouiCOM.BoOrderType.ot_SelectionOrder))))
                                        SourceFormMatrix.Columns.Item("U_PLDoc").Cells.Item(I + 1).Specific.string = CStr(Grid1.DataTable.GetValue("单号", Grid1.GetDataTableRowIndex(dr1s.Item(I, SAPbouiCOM.BoOrderType.ot_SelectionOrder))))
                                        SourceFormMatrix.Columns.Item("U_PLLin").Cells.Item(I + 1).Specific.string = CStr(Grid1.DataTable.GetValue("行号", Grid1.GetDataTableRowIndex(dr1s.Item(I, SAPbouiCOM.BoOrderType.ot_SelectionOrder))))
                                        SourceFormMatrix.Columns.Item("U_TransWsType").Cells.Item(I + 1).Specific.string = CStr(Grid1.DataTable.GetValue("类型", Grid1.GetDataTableRowIndex(dr1s.Item(I, SAPbouiCOM.BoOrderType.ot_SelectionOrder))))
                                        SourceFormMatrix.Columns.Item("U_NumAtCard").Cells.Item(I + 1).Specific.string = CStr(Grid1.DataTable.GetValue("销售订单编号", Grid1.GetDataTableRowIndex(dr1s.Item(I, SAPbouiCOM.BoOrderType.ot_SelectionOrder))))
                                        SourceFormMatrix.Columns.Item("U_OWORNO").Cells.Item(I + 1).Specific.string = CStr(Grid1.DataTable.GetValue("生产订单编号", Grid1.GetDataTableRowIndex(dr1s.Item(I, SAPbouiCOM.BoOrderType.ot_SelectionOrder))))

                                        If CStr(Grid1.DataTable.GetValue("销售订单编号", Grid1.GetDataTableRowIndex(dr1s.Item(I, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))) = "" Then
                                            SourceFormMatrix.Columns.Item("U_FreeWhs").Cells.Item(I + 1).Specific.Select("Y", SAPbouiCOM.BoSearchKey.psk_ByValue)
                                        Else
                                            SourceFormMatrix.Columns.Item("U_FreeWhs").Cells.Item(I + 1).Specific.Select("N", SAPbouiCOM.BoSearchKey.psk_ByValue)
                                        End If
                                    Next

                                End If
                            ElseIf dr1s.Count = 0 Then
                                GlobalObject.SboApplication.SetStatusBarMessage("请选择数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            End If
                        Catch ex As Exception
                            ' Passes the exception to the outer Catch for the status-bar message;
                            ' the Finally still unfreezes the source form first.
                            Throw
                        Finally
                            SourceForm.Freeze(False)
                        End Try
                        SourceForm.Items.Item("22").Specific.string = str
                        If dr1s.Count > 0 Then oForm.Close()
                    ElseIf pVal.ItemUID = "Rep" And pVal.BeforeAction = False Then
                        ' Rep acts only for type B; for any other type the click does nothing.
                        If oForm.DataSources.UserDataSources.Item("Type").Value = "B" Then '采购入库


                            Dim Sql As String = ""

                            Dim Grid1 As SAPbouiCOM.Grid = oForm.Items.Item("Grid").Specific
                            Dim dr1s As SAPbouiCOM.SelectedRows = Grid1.Rows.SelectedRows
                            For I = 0 To dr1s.Count - 1

                                GlobalObject.SboApplication.SetStatusBarMessage("开始修复" & I + 1 & "/" & dr1s.Count, SAPbouiCOM.BoMessageTime.bmt_Short, False)

                                ' Sums the WTR1 quantities whose U_TLDoc and U_TLLin point at this
                                ' receipt line and whose U_TransWsType is the purchase-receipt
                                ' label, which is the amount already transferred from that line.
                                ' isnull turns "no matching transfers" into 0.
                                Sql = " select isnull(sum(quantity),0) from wtr1 where u_tldoc = '" & SqlText(Grid1.DataTable.GetValue("单号", Grid1.GetDataTableRowIndex(dr1s.Item(I, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))) & "' and u_tllin = '" & SqlText(Grid1.DataTable.GetValue("行号", Grid1.GetDataTableRowIndex(dr1s.Item(I, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))) & "' and U_TransWsType = N'采购入库'"

                                GlobalObject.RecordSet = PublicClass.PublicFun.RecordSet(Sql, GlobalObject.Connection, "")

                                ' Writes that total into u_sj_lot of the PDN1 line, which DataLoad
                                ' subtracts from the line quantity. Example: a line of 10 with
                                ' transfers of 4 and 6 gets u_sj_lot = 10, leaves 0 transferable
                                ' and drops out of the grid on reload. The sum goes into the SQL
                                ' unquoted, as a number.
                                Sql = " update pdn1 set u_sj_lot = " & GlobalObject.RecordSet(0)(0) & " where DocEntry = '" & SqlText(Grid1.DataTable.GetValue("单号", Grid1.GetDataTableRowIndex(dr1s.Item(I, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))) & "' and LineNum = '" & SqlText(Grid1.DataTable.GetValue("行号", Grid1.GetDataTableRowIndex(dr1s.Item(I, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))) & "' "
                                PublicClass.PublicFun.RecordSet(Sql, GlobalObject.Connection, "")

                            Next

                            ' The reload comes only after the loop because the loop reads rows
                            ' through the current data table and selection, which the reload
                            ' replaces. The click runs the DataLoad branch of this same handler.
                            oForm.Items.Item("DataLoad").Click(SAPbouiCOM.BoCellClickType.ct_Regular)

                            ' Rows.Count is read after the reload, so it counts the lines that
                            ' still have a positive transferable quantity.
                            GlobalObject.SboApplication.SetStatusBarMessage("修复完毕! 剩余可转储行数： " & Grid1.Rows.Count, SAPbouiCOM.BoMessageTime.bmt_Short, False)


                        End If
                        '数据加载
                    ElseIf pVal.ItemUID = "DataLoad" And pVal.BeforeAction = False Then

                        Dim grd As SAPbouiCOM.Grid

                        Dim sql As String = ""

                        ' Each type builds a query whose aliases are the names that Select and Rep
                        ' read back, and whose column order fixes the positions used for the link
                        ' columns below.
                        If oForm.DataSources.UserDataSources.Item("Type").Value = "A" Then '采购到货

                            ' Type A lists transfer lines whose source warehouse (Filler) and line
                            ' warehouse are both flagged U_TransWs = 'Y' and whose quantity minus
                            ' u_sj_lot is still above 0.
                            sql = " select t2.DocEntry 单号,t2.LineNum 行号,t2.ItemCode 物料代码,t3.ItemName 物料描述, t2.Quantity - ISNULL(t2.u_sj_lot,0) 可转储数量 , " &
                                  "N'转储入库' 类型 ,t2.U_NumAtCard 销售订单编号,t2.U_OWORNO 生产订单编号,t2.U_TLDoc 采购入库单号,t2.U_TLLin 采购入库行号 " & vbLf &
                                  " from OWTR t1 left join WTR1 t2 on t1.DocEntry = t2.DocEntry left join OITM t3 on t2.ItemCode = t3.ItemCode  " & vbLf &
                                  " where t1.Filler  in (select WhsCode from OWHS where ISNULL(U_TransWs,'') = 'Y') and t2.WhsCode  in (select WhsCode from OWHS where ISNULL(U_TransWs,'') = 'Y') and t2.Quantity - ISNULL(t2.u_sj_lot,0) > 0  " & vbLf
                            ' The query runs here only to test for rows; the grid itself is filled
                            ' by a second run through the form's data table.
                            GlobalObject.RecordSet = PublicClass.PublicFun.RecordSet(sql, GlobalObject.Connection, "")

                            If GlobalObject.RecordSet.Length > 0 Then

                                grd = oForm.Items.Item("Grid").Specific
                                Dim dt1 As SAPbouiCOM.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                                ' Data table 0 is filled, but the grid is bound to the table named
                                ' "DataTable", so on this form both must be the same table.
                                oForm.DataSources.DataTables.Item(0).ExecuteQuery(sql)

                                grd.DataTable = oForm.DataSources.DataTables.Item("DataTable")

                                '设置标题行可排序
                                For i = 0 To grd.Columns.Count - 1
                                    grd.Columns.Item(i).TitleObject.Sortable = True
                                Next

                                ' Position 2 is the item code alias in the type A query, given a
                                ' link arrow to object type "4".
                                grd.Columns.Item(2).LinkedObjectType = "4"

                            Else
                                GlobalObject.SboApplication.SetStatusBarMessage("当前无需委外入库数量!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                grd = oForm.Items.Item("Grid").Specific
                                grd.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                                ' With no rows, the grid is still bound and its table emptied, so
                                ' rows from an earlier load cannot be selected.
                                grd.DataTable.Clear()
                            End If
                        ElseIf oForm.DataSources.UserDataSources.Item("Type").Value = "B" Then  '采购入库

                            ' For the two fixed company names, the remaining quantity starts from
                            ' OpenCreQty instead of Quantity; otherwise the two queries match.
                            If GlobalObject.SboApplication.Company.Name = "示例企业" Or GlobalObject.SboApplication.Company.Name = "测试(示例企业)" Then
                                sql = " select t1.DocEntry 单号,t1.LineNum 行号,t2.CardCode 客户代码 ,t2.CardName 客户名称 ,t1.ItemCode 物料代码,t1.Dscription 物料描述, " &
                              "t1.OpenCreQty - ISNULL(t1.u_sj_lot,0) 可转储数量 , N'采购入库' 类型 ,t1.U_NumAtCard 销售订单编号,t1.U_OWORNO 生产订单编号,t1.WhsCode 待检仓库,t1.BaseEntry 采购订单 " &
                              "from PDN1 t1 left join OPDN t2 on t1.DocEntry = t2.DocEntry  where  t1.OpenCreQty - ISNULL(t1.u_sj_lot,0) > 0 and t1.WhsCode in (select WhsCode from OWHS where isnull(U_TransWs,'') = 'Y') " & vbLf
                            Else
                                sql = " select t1.DocEntry 单号,t1.LineNum 行号,t2.CardCode 客户代码 ,t2.CardName 客户名称 ,t1.ItemCode 物料代码,t1.Dscription 物料描述, " &
                              "t1.Quantity - ISNULL(t1.u_sj_lot,0) 可转储数量 , N'采购入库' 类型 ,t1.U_NumAtCard 销售订单编号,t1.U_OWORNO 生产订单编号,t1.WhsCode 待检仓库,t1.BaseEntry 采购订单 " &
                              "from PDN1  t1 left join OPDN t2 on t1.DocEntry = t2.DocEntry  where  t1.Quantity - ISNULL(t1.u_sj_lot,0) > 0 and t1.WhsCode in (select WhsCode from OWHS where isnull(U_TransWs,'') = 'Y') " & vbLf

                            End If

                            GlobalObject.RecordSet = PublicClass.PublicFun.RecordSet(sql, GlobalObject.Connection, "")

                            If GlobalObject.RecordSet.Length > 0 Then

                                grd = oForm.Items.Item("Grid").Specific
                                Dim dt1 As SAPbouiCOM.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                                oForm.DataSources.DataTables.Item(0).ExecuteQuery(sql)

                                grd.DataTable = oForm.DataSources.DataTables.Item("DataTable")

                                '设置标题行可排序
                                For i = 0 To grd.Columns.Count - 1
                                    grd.Columns.Item(i).TitleObject.Sortable = True
                                Next

                                ' Positions follow the SELECT order: 0 document number, 2 customer
                                ' code, 4 item code, 10 warehouse. Adding a column earlier in the
                                ' query shifts every one of them.
                                grd.Columns.Item(0).LinkedObjectType = "20"
                                grd.Columns.Item(2).LinkedObjectType = "2"
                                grd.Columns.Item(4).LinkedObjectType = "4"
                                grd.Columns.Item(10).LinkedObjectType = "64"

                            Else
                                GlobalObject.SboApplication.SetStatusBarMessage("当前无需委外入库数量!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                grd = oForm.Items.Item("Grid").Specific
                                grd.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                                grd.DataTable.Clear()
                            End If
                        ElseIf oForm.DataSources.UserDataSources.Item("Type").Value = "C" Then  '生产成品入库

                            ' Type C lists IGN1 lines with BaseType 202 in flagged warehouses,
                            ' with the remaining quantity being Quantity minus u_fqty. A line
                            ' whose BaseLine is null or -1 is labelled as finished-goods receipt
                            ' and any other as component return, and rows come ordered by base
                            ' document.
                            sql = " select t2.DocEntry 单号, t2.LineNum 行号 , " & vbLf &
                                 " t3.U_NumAtCard  销售订单编号,t2.BaseEntry  生产订单编号,t2.BaseLine 生产订单行号, t2.ItemCode 物料代码,t2.Dscription 物料名称, " & vbLf &
                                 "  t2.Quantity - isnull(t2.u_fqty,0) 可转储数量, t2.WhsCode 仓库代码, case when isnull(t2.BaseLine,-1) = -1 then '成品收货' else '组件退料' end  类型" & vbLf &
                                 " from oign t1 left join ign1 t2 on t1.DocEntry = t2.DocEntry  left join OWOR t3 on t2.BaseEntry = t3.DocEntry  " & vbLf &
                                 "  where  t2.Quantity - isnull(t2.u_fqty,0) > 0  and t2.BaseType = 202 and t2.WhsCode in (select distinct  WhsCode  from OWHS where ISNULL(U_TransWs,'') = 'Y') order by t2.BaseEntry "
                            GlobalObject.RecordSet = PublicClass.PublicFun.RecordSet(sql, GlobalObject.Connection, "")

                            If GlobalObject.RecordSet.Length > 0 Then

                                grd = oForm.Items.Item("Grid").Specific
                                Dim dt1 As SAPbouiCOM.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                                oForm.DataSources.DataTables.Item(0).ExecuteQuery(sql)

                                grd.DataTable = oForm.DataSources.DataTables.Item("DataTable")

                                '设置标题行可排序
                                For i = 0 To grd.Columns.Count - 1
                                    grd.Columns.Item(i).TitleObject.Sortable = True
                                Next

                                ' Same positional rule for type C: 3 production order, 2 sales
                                ' order number, 8 warehouse, 5 item code.
                                grd.Columns.Item(3).LinkedObjectType = "202"
                                grd.Columns.Item(2).LinkedObjectType = "17"
                                grd.Columns.Item(8).LinkedObjectType = "64"
                                grd.Columns.Item(5).LinkedObjectType = "4"
                            Else
                                GlobalObject.SboApplication.SetStatusBarMessage("当前无满足条件数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                grd = oForm.Items.Item("Grid").Specific
                                grd.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                                grd.DataTable.Clear()
                            End If

                        End If


                    End If

                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    '窗体关闭前
                    If pVal.BeforeAction Then
                        ' The source form's UID is read from Module_FormModuleHas and used as the
                        ' key into Form_ModuleHas, so that entry must be removed before this
                        ' form's own entry.
                        If GlobalObject.Module_FormModuleHas.ContainsKey(pVal.FormUID) Then
                            GlobalObject.Form_ModuleHas.Remove(GlobalObject.Module_FormModuleHas(pVal.FormUID).ToString)
                            GlobalObject.Module_FormModuleHas.Remove(pVal.FormUID)
                        End If

                    End If

            End Select

        Catch ex As Exception
            GlobalObject.SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try

    End Sub

    ''' <summary>
    ''' Menu events are accepted but not handled.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

    End Sub

    ''' <summary>
    ''' Converts the value to text (Nothing gives an empty string) and doubles each single quote so
    ''' it can sit inside a quoted SQL literal; for example, O'Neil becomes O''Neil.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As Object) As String
        Return Convert.ToString(value).Replace("'", "''")
    End Function
End Class
End Namespace
