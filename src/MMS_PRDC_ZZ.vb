' Runs a picker window for production orders: the DataLoad button fills the grid from a query, and
' the Select button copies the chosen grid rows into the detail data source of a parent form, then
' closes the picker. Two modes are chosen by IsPM. In one mode rows come from two feedback tables
' joined to released production orders. In the other mode rows come straight from released
' production orders. The query column aliases double as the keys that Select reads, so DataLoad
' must run before Select and IsPM must not change in between. The parent form is found through
' Module_FormModuleHas. Closing the picker removes its entries from that table and from
' Form_ModuleHas.
Imports PublicClass

Namespace MMS
''' <summary>
''' Only ItemEvent does work. MenuEvent is overridden with an empty body, so menu events reaching
''' this form are ignored here.
''' </summary>
Public Class MMS_PRDC_ZZ : Inherits BaseForm

    ''' <summary>
    ''' Reacts only to et_CLICK on the "Select" and "DataLoad" items after the action, and to
    ''' et_FORM_CLOSE before the action. Any other event falls through the Select Case untouched.
    ''' Exceptions not caught by the inner handlers end in the outer Catch.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.Item(FormUID)
        Dim sSql As String
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    ' Handles Select only after the action. The selection built by the grid is
                    ' therefore already final when SelectedRows is read.
                    If pVal.ItemUID = "Select" And pVal.BeforeAction = False Then
                        Dim GridSS As SAPbouiCOM.Grid
                        Dim SelectedRowsSS As SAPbouiCOM.SelectedRows
                        Dim iRowSS As Integer
                        Dim objForm As SAPbouiCOM.Form
                        Dim objMatrix As SAPbouiCOM.Matrix
                        Dim objMatrix1 As SAPbouiCOM.Matrix
                        Dim arrSS As String = "("
                        Dim oDBDSHeader, oDBDSDetail, oDBDSDetail1 As SAPbouiCOM.DBDataSource
                        Dim hastb As New Hashtable
                        GridSS = oForm.Items.Item("Grid").Specific
                        SelectedRowsSS = GridSS.Rows.SelectedRows
                        ' Module_FormModuleHas maps this picker's UID to its parent form's UID. If
                        ' the key is missing, the lookup throws before any Try below, and the
                        ' outer Catch reports it.
                        objForm = SboApplication.Forms.Item(Module_FormModuleHas(pVal.FormUID))
                        ' Only a count of zero shows the "please select" message. With rows
                        ' selected, all work runs inside a Try so the parent form is always
                        ' unfrozen in Finally.
                        If SelectedRowsSS.Count > 0 Then
                            Try
                                ' Freezing the parent avoids a redraw after every SetValue.
                                ' Without the Finally the parent would stay frozen after an error.
                                objForm.Freeze(True)
                                objMatrix = objForm.Items.Item("Mat1").Specific
                                objMatrix.Clear()
                                objMatrix1 = objForm.Items.Item("Mat2").Specific
                                objMatrix1.Clear()
                                oDBDSHeader = objForm.DataSources.DBDataSources.Item("@SJ_INVC")
                                oDBDSDetail = objForm.DataSources.DBDataSources.Item("@SJ_INVC1")
                                oDBDSDetail1 = objForm.DataSources.DBDataSources.Item("@SJ_INVC2")
                                oDBDSDetail.Clear()
                                ' iLine is one running insert index shared by selected-row lines
                                ' and their by-product lines, so records stay contiguous and
                                ' VisOrder runs 1, 2, 3… For example, row A with two by-products
                                ' and row B with none give A at 0, its by-products at 1 and 2, and
                                ' B at 3, so VisOrder is 1 to 4.
                                Dim iLine As Integer = 0
                                ' ot_SelectionOrder walks the rows in the order the user picked
                                ' them, so detail lines follow click order rather than grid order.
                                For iRowSS = 0 To SelectedRowsSS.Count - 1
                                    oDBDSDetail.InsertRecord(iLine)
                                    If IsPM Then
                                        oDBDSDetail.SetValue("VisOrder", iLine, CStr(iLine + 1))
                                        ' GetDataTableRowIndex turns the visible grid row into its
                                        ' DataTable row. This matters because DataLoad makes every
                                        ' column sortable, so both can differ after sorting.
                                        oDBDSDetail.SetValue("U_SGDoc", iLine, Trim(GridSS.DataTable.GetValue("施工单号", GridSS.GetDataTableRowIndex(SelectedRowsSS.Item(iRowSS, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))))
                                        oDBDSDetail.SetValue("U_Subcont", iLine, Trim(GridSS.DataTable.GetValue("是否外协", GridSS.GetDataTableRowIndex(SelectedRowsSS.Item(iRowSS, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))))
                                        oDBDSDetail.SetValue("U_DocType", iLine, Trim(GridSS.DataTable.GetValue("来源单类型", GridSS.GetDataTableRowIndex(SelectedRowsSS.Item(iRowSS, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))))
                                        oDBDSDetail.SetValue("U_BaseType", iLine, Trim(GridSS.DataTable.GetValue("基本类型", GridSS.GetDataTableRowIndex(SelectedRowsSS.Item(iRowSS, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))))
                                        oDBDSDetail.SetValue("U_BaseEntry", iLine, Trim(GridSS.DataTable.GetValue("基本代码", GridSS.GetDataTableRowIndex(SelectedRowsSS.Item(iRowSS, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))))
                                        oDBDSDetail.SetValue("U_BaseNum", iLine, Trim(GridSS.DataTable.GetValue("基本单据", GridSS.GetDataTableRowIndex(SelectedRowsSS.Item(iRowSS, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))))
                                        oDBDSDetail.SetValue("U_BaseLine", iLine, Trim(GridSS.DataTable.GetValue("基本行号", GridSS.GetDataTableRowIndex(SelectedRowsSS.Item(iRowSS, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))))
                                        oDBDSDetail.SetValue("U_OWORNO", iLine, Trim(GridSS.DataTable.GetValue("生产订单", GridSS.GetDataTableRowIndex(SelectedRowsSS.Item(iRowSS, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))))
                                        oDBDSDetail.SetValue("U_ProLine", iLine, Trim(GridSS.DataTable.GetValue("线别", GridSS.GetDataTableRowIndex(SelectedRowsSS.Item(iRowSS, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))))
                                        oDBDSDetail.SetValue("U_ItemCode", iLine, Trim(GridSS.DataTable.GetValue("物料编码", GridSS.GetDataTableRowIndex(SelectedRowsSS.Item(iRowSS, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))))
                                        oDBDSDetail.SetValue("U_ItemName", iLine, Trim(GridSS.DataTable.GetValue("物料描述", GridSS.GetDataTableRowIndex(SelectedRowsSS.Item(iRowSS, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))))
                                        oDBDSDetail.SetValue("U_Check", iLine, Trim(GridSS.DataTable.GetValue("需检验", GridSS.GetDataTableRowIndex(SelectedRowsSS.Item(iRowSS, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))))
                                        ' Quantities go through CDbl and back to text. An empty or
                                        ' non-numeric cell throws here and aborts the whole
                                        ' selection.
                                        oDBDSDetail.SetValue("U_PlanQty", iLine, CStr(CDbl(GridSS.DataTable.GetValue("计划数量", GridSS.GetDataTableRowIndex(SelectedRowsSS.Item(iRowSS, SAPbouiCOM.BoOrderType.ot_SelectionOrder))))))
                                        oDBDSDetail.SetValue("U_ChkQty", iLine, CStr(CDbl(GridSS.DataTable.GetValue("待送检数量", GridSS.GetDataTableRowIndex(SelectedRowsSS.Item(iRowSS, SAPbouiCOM.BoOrderType.ot_SelectionOrder))))))
                                        oDBDSDetail.SetValue("U_BatchNo", iLine, PublicClass.PublicFun.Get_BathByItemCode(Trim(GridSS.DataTable.GetValue("物料编码", GridSS.GetDataTableRowIndex(SelectedRowsSS.Item(iRowSS, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))), "", ""))
                                        oDBDSDetail.SetValue("U_Warehouse", iLine, Trim(GridSS.DataTable.GetValue("仓库编号", GridSS.GetDataTableRowIndex(SelectedRowsSS.Item(iRowSS, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))))
                                        oDBDSDetail.SetValue("U_MWhsCode", iLine, Trim(GridSS.DataTable.GetValue("MRB仓", GridSS.GetDataTableRowIndex(SelectedRowsSS.Item(iRowSS, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))))
                                        oDBDSDetail.SetValue("U_Location", iLine, PublicClass.PublicFun.Get_LastBinLocation(Trim(GridSS.DataTable.GetValue("仓库编号", GridSS.GetDataTableRowIndex(SelectedRowsSS.Item(iRowSS, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))), Trim(GridSS.DataTable.GetValue("物料编码", GridSS.GetDataTableRowIndex(SelectedRowsSS.Item(iRowSS, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))), ""))
                                    Else
                                        oDBDSDetail.SetValue("VisOrder", iLine, CStr(iLine + 1))
                                        ' The non-PM grid has no source document, so the four base
                                        ' fields get "-1". The PM-only fields (U_SGDoc, U_Subcont,
                                        ' U_DocType) are left as the inserted record has them.
                                        oDBDSDetail.SetValue("U_BaseType", iLine, "-1")
                                        oDBDSDetail.SetValue("U_BaseEntry", iLine, "-1")
                                        oDBDSDetail.SetValue("U_BaseNum", iLine, "-1")
                                        oDBDSDetail.SetValue("U_BaseLine", iLine, "-1")

                                        oDBDSDetail.SetValue("U_OWORNO", iLine, Trim(GridSS.DataTable.GetValue("生产订单", GridSS.GetDataTableRowIndex(SelectedRowsSS.Item(iRowSS, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))))
                                        oDBDSDetail.SetValue("U_ProLine", iLine, Trim(GridSS.DataTable.GetValue("线别", GridSS.GetDataTableRowIndex(SelectedRowsSS.Item(iRowSS, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))))
                                        oDBDSDetail.SetValue("U_ItemCode", iLine, Trim(GridSS.DataTable.GetValue("物料编码", GridSS.GetDataTableRowIndex(SelectedRowsSS.Item(iRowSS, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))))
                                        oDBDSDetail.SetValue("U_ItemName", iLine, Trim(GridSS.DataTable.GetValue("物料描述", GridSS.GetDataTableRowIndex(SelectedRowsSS.Item(iRowSS, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))))
                                        oDBDSDetail.SetValue("U_Check", iLine, Trim(GridSS.DataTable.GetValue("需检验", GridSS.GetDataTableRowIndex(SelectedRowsSS.Item(iRowSS, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))))
                                        oDBDSDetail.SetValue("U_PlanQty", iLine, CStr(CDbl(GridSS.DataTable.GetValue("计划数量", GridSS.GetDataTableRowIndex(SelectedRowsSS.Item(iRowSS, SAPbouiCOM.BoOrderType.ot_SelectionOrder))))))
                                        oDBDSDetail.SetValue("U_ChkQty", iLine, CStr(CDbl(GridSS.DataTable.GetValue("待送检数量", GridSS.GetDataTableRowIndex(SelectedRowsSS.Item(iRowSS, SAPbouiCOM.BoOrderType.ot_SelectionOrder))))))

                                        oDBDSDetail.SetValue("U_BatchNo", iLine, PublicClass.PublicFun.Get_BathByItemCode(Trim(GridSS.DataTable.GetValue("物料编码", GridSS.GetDataTableRowIndex(SelectedRowsSS.Item(iRowSS, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))), "", ""))

                                        oDBDSDetail.SetValue("U_Warehouse", iLine, Trim(GridSS.DataTable.GetValue("仓库编号", GridSS.GetDataTableRowIndex(SelectedRowsSS.Item(iRowSS, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))))
                                        oDBDSDetail.SetValue("U_MWhsCode", iLine, Trim(GridSS.DataTable.GetValue("MRB仓", GridSS.GetDataTableRowIndex(SelectedRowsSS.Item(iRowSS, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))))
                                        oDBDSDetail.SetValue("U_Location", iLine, PublicClass.PublicFun.Get_LastBinLocation(Trim(GridSS.DataTable.GetValue("仓库编号", GridSS.GetDataTableRowIndex(SelectedRowsSS.Item(iRowSS, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))), Trim(GridSS.DataTable.GetValue("物料编码", GridSS.GetDataTableRowIndex(SelectedRowsSS.Item(iRowSS, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))), ""))
                                    End If

                                    Dim DrSS() As DataRow
                                    ' The index is advanced before the by-product query, so
                                    ' by-product lines are inserted directly after the line for
                                    ' their production order.
                                    iLine = iLine + 1
                                    ' Selects the lines of the same production order whose BaseQty
                                    ' is negative and whose IssueType is 'M'. The pending quantity
                                    ' is scaled by the line's share of the order: order planned
                                    ' 100, line planned -20, selected pending 50 gives
                                    ' -(-20)/100*50 = 10. LineNum is turned 1-based, and the order
                                    ' number and whsCodeForMRB are embedded as quoted literals.
                                    sSql = "select t0.docentry as [生产订单], " &
                                            vbLf & vbTab & vbTab & "isnull(t1.LineNum,0)+1 as [生产订单行], " &
                                            vbLf & vbTab & vbTab & "isnull(t0.U_ProLine,'') as [线别], " &
                                            vbLf & vbTab & vbTab & "t1.ItemCode as [物料编码], " &
                                            vbLf & vbTab & vbTab & "isnull(t2.ItemName,'') as [物料描述], " &
                                            vbLf & vbTab & vbTab & "isnull(t0.U_Check,'Y') as [是否检验], " &
                                            vbLf & vbTab & vbTab & "-t1.PlannedQty as [计划数量], " &
                                            vbLf & vbTab & vbTab & "-t1.PlannedQty/t0.PlannedQty*" & CStr(CDbl(GridSS.DataTable.GetValue("待送检数量", GridSS.GetDataTableRowIndex(SelectedRowsSS.Item(iRowSS, SAPbouiCOM.BoOrderType.ot_SelectionOrder))))) & " as [待送检数量], " &
                                            vbLf & vbTab & vbTab & "t1.wareHouse as [仓库编号], " &
                                            vbLf & vbTab & vbTab & "N'" & whsCodeForMRB & "' as [MRB仓] " &
                                            vbLf & "from owor t0  " &
                                            vbLf & vbTab & "inner join wor1 t1 on t0.DocEntry = t1.DocEntry " &
                                            vbLf & vbTab & "inner join OITM t2 on t2.ItemCode = t1.ItemCode " &
                                            vbLf & "where t0.docentry = '" & Trim(GridSS.DataTable.GetValue("生产订单", GridSS.GetDataTableRowIndex(SelectedRowsSS.Item(iRowSS, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))) & "' " &
                                            vbLf & vbTab & "and t1.BaseQty < 0 " &
                                            vbLf & vbTab & "and t1.IssueType = N'M' "

                                    ' Get_DataRow returns the result rows as an array keyed by the
                                    ' aliases above. With no matching lines the loop is skipped
                                    ' and only the main line remains.
                                    DrSS = PublicFun.Get_DataRow(sSql, Connection, "")
                                    If DrSS.Length > 0 Then
                                        For i As Integer = 0 To DrSS.Length - 1
                                            oDBDSDetail.InsertRecord(iLine)
                                            ' Each by-product line gets its own VisOrder from the
                                            ' shared index. It also gets U_OWORLine and U_IsByPro
                                            ' = "Y", which the main lines never set.
                                            oDBDSDetail.SetValue("VisOrder", iLine, CStr(iLine + 1))
                                            oDBDSDetail.SetValue("U_OWORNO", iLine, Trim(DrSS(i)("生产订单")))
                                            oDBDSDetail.SetValue("U_OWORLine", iLine, Trim(DrSS(i)("生产订单行")))
                                            oDBDSDetail.SetValue("U_ProLine", iLine, Trim(DrSS(i)("线别")))
                                            oDBDSDetail.SetValue("U_ItemCode", iLine, Trim(DrSS(i)("物料编码")))
                                            oDBDSDetail.SetValue("U_ItemName", iLine, Trim(DrSS(i)("物料描述")))
                                            oDBDSDetail.SetValue("U_Check", iLine, Trim(DrSS(i)("是否检验")))
                                            oDBDSDetail.SetValue("U_PlanQty", iLine, CStr(CDbl(DrSS(i)("计划数量"))))
                                            oDBDSDetail.SetValue("U_ChkQty", iLine, CStr(CDbl(DrSS(i)("待送检数量"))))
                                            oDBDSDetail.SetValue("U_BatchNo", iLine, PublicClass.PublicFun.Get_BathByItemCode(Trim(DrSS(i)("物料编码")), "", ""))
                                            oDBDSDetail.SetValue("U_Warehouse", iLine, Trim(DrSS(i)("仓库编号")))
                                            ' Written from whsCodeForMRB directly rather than from
                                            ' the [MRB仓] column, which the query fills with the
                                            ' same value.
                                            oDBDSDetail.SetValue("U_MWhsCode", iLine, whsCodeForMRB)

                                            oDBDSDetail.SetValue("U_Location", iLine, PublicClass.PublicFun.Get_LastBinLocation(Trim(DrSS(i)("仓库编号")), Trim(DrSS(i)("物料编码")), ""))
                                            oDBDSDetail.SetValue("U_IsByPro", iLine, "Y")
                                            iLine = iLine + 1
                                        Next
                                    End If
                                Next
                                ' Only Mat1 is reloaded from the data source, once after all
                                ' inserts. Until this point the parent shows the cleared matrix.
                                objMatrix.LoadFromDataSource()
                                ' Switches the parent form to pane level 1 before the picker
                                ' closes.
                                objForm.PaneLevel = 1
                                oForm.Close()
                            Catch ex As Exception
                                If objMatrix IsNot Nothing Then objMatrix.LoadFromDataSource()
                                SboApplication.SetStatusBarMessage("选择失败 ex - " & ex.Message, , True)
                            Finally
                                objForm.Freeze(False)
                            End Try
                        ElseIf SelectedRowsSS.Count = 0 Then
                            SboApplication.SetStatusBarMessage("请选择数据!")
                        End If
                    End If
                    ' DataLoad builds the query for the current mode, checks whether it returns
                    ' rows, and binds the grid to it.
                    If pVal.ItemUID = "DataLoad" And pVal.BeforeAction = False Then
                        Dim DocEntry As String = Trim(oForm.Items.Item("DocEntry").Specific.string)
                        Dim oDr() As DataRow
                        Dim ConStr As String = ""
                        Dim dateFrom As String = oForm.DataSources.UserDataSources.Item("DateFrom").Value
                        Dim INDoc As String = oForm.Items.Item("INDoc").Specific.string
                        ' sSql first collects optional filter fragments and is then wrapped by the
                        ' full query. The right-hand side is evaluated before assignment, so the
                        ' fragment ends up at the tail. For example, DocEntry "12" adds " and
                        ' t1.U_WODoc = '12'".
                        sSql = ""
                        SboApplication.SetStatusBarMessage("正在加载数据，请稍后...")
                        If IsPM Then
                            ' Replace doubles single quotes so typed text stays inside the SQL
                            ' literal: O'K becomes 'O''K'.
                            If DocEntry <> "" Then sSql += " and t1.U_WODoc = '" & Replace(DocEntry, "'", "''") & "'  "
                            If INDoc <> "" Then sSql += " and t0.DocNum = '" & Replace(INDoc, "'", "''") & "'  "
                            ' The PM query is a union of two sources. Lines from @SJ_MMSFBAK1 have
                            ' U_OPType2 'E' and pending = U_QuaQty - U_SCQty, marked
                            ' 'N'/'SJ_FBAK'. Lines from @SJ_MMSOURE1 have their U_OPType2 taken
                            ' from @SJ_MMSDSPH and pending = U_GoodQty - U_SCQty, marked
                            ' 'Y'/'SJ_OURE'. Both need a released order (Status 'R') with
                            ' remaining quantity. The filter fragment is appended to both halves,
                            ' which works because both use the t0/t1 aliases.
                            sSql = "select t1.U_WODoc 生产订单,t0.DocNum 基本单据,t1.LineId 基本行号,'N' 是否外协,'自制'来源单类型,t1.U_ItemCode 物料编码,t1.U_ItemName 物料描述," &
                                   vbLf & " t2.PlannedQty 计划数量,t1.U_QuaQty-isnull(t1.U_SCQty,0) 待送检数量,t1.U_SGDoc 施工单号,t2.Warehouse 仓库编号,'" & whsCodeForMRB & "' [MRB仓]," &
                                   vbLf & " isnull(t2.U_ProLine,'') [线别],isnull(t2.U_WorkShop,'') [车间],isnull(t2.U_Check,'Y') [需检验],t0.DocEntry 基本代码,'SJ_FBAK' 基本类型" &
                                   vbLf & " from [@SJ_MMSFBAK] t0 " &
                                   vbLf & " left join [@SJ_MMSFBAK1] t1 on t0.DocEntry = t1.DocEntry" &
                                   vbLf & " left join OWOR t2 on t1.U_WODoc = t2.DocEntry" &
                                   vbLf & " where t1.U_QuaQty - isnull(t1.U_SCQty,0)>0 and t1.U_OPType2='E' and t2.PlannedQty - Isnull(t2.U_FQty,0) > 0 and t2.Status = 'R' " & sSql &
                                   " union all" &
                                   vbLf & " select t1.U_WODoc 生产订单,t0.DocNum 基本单据,t1.LineId 基本行号,'Y' 是否外协,'外协' 来源单类型,t1.U_ItemCode 物料编码,t1.U_ItemName 物料描述," &
                                   vbLf & " t2.PlannedQty 计划数量,t1.U_GoodQty-isnull(t1.U_SCQty,0) 待送检数量,t1.U_SGDoc 施工单号,t2.Warehouse 仓库编号,'" & whsCodeForMRB & "' [MRB仓]," &
                                   vbLf & " isnull(t2.U_ProLine,'') [线别],isnull(t2.U_WorkShop,'') [车间],isnull(t2.U_Check,'Y') [需检验],t0.DocEntry 基本代码,'SJ_OURE'基本类型" &
                                   vbLf & " from [@SJ_MMSOURE] t0 left join [@SJ_MMSOURE1] t1 on t0.DocEntry = t1.DocEntry" &
                                   vbLf & " left join OWOR t2 on t1.U_WODoc = t2.DocEntry" &
                                   vbLf & " left join [@SJ_MMSDSPH] t3 on t1.U_SGDoc = t3.DocEntry" &
                                   vbLf & " where t3.U_OPType2='E' and t1.U_GoodQty - isnull(t1.U_SCQty,0)>0 and t2.PlannedQty - Isnull(t2.U_FQty,0) > 0  and t2.Status = 'R'" & sSql
                        Else
                            ' In this mode the DocEntry text box is compared against the
                            ' production order's DocNum, not its DocEntry.
                            If DocEntry <> "" Then sSql += " and t2.DocNum = '" & Replace(DocEntry, "'", "''") & "'  "
                            ' Lists released orders whose PlannedQty - U_FQty is above zero,
                            ' treating a null U_OMType as 'C'. That remainder is the pending
                            ' quantity: planned 100 with U_FQty 30 gives 70. The aliases match the
                            ' keys the non-PM branch of Select reads.
                            sSql = " select t2.DocEntry  生产订单," &
                                   vbLf & "       t2.ItemCode 物料编码, " &
                                   vbLf & "       t1.ItemName 物料描述, " &
                                   vbLf & "       t2.PlannedQty 计划数量, t2.PlannedQty - Isnull(t2.U_FQty,0) 待送检数量, " &
                                   vbLf & "       t2.Warehouse [仓库编号]," &
                                   vbLf & vbTab & vbTab & "'" & whsCodeForMRB & "' [MRB仓],  " &
                                   vbLf & vbTab & vbTab & "isnull(t2.U_ProLine,'') [线别],  " &
                                   vbLf & vbTab & vbTab & "isnull(t2.U_WorkShop,'') [车间],  " &
                                   vbLf & vbTab & vbTab & "isnull(t2.U_Check,'Y') [需检验]  " &
                                   vbLf & " from OWOR t2 " &
                                   vbLf & "   left join OITM t1 on t2.ItemCode = t1.ItemCode  " &
                                   vbLf & vbTab & "left join  " &
                                   vbLf & vbTab & vbTab & "(select U_OWORNO,SUM(U_ChkQty) U_ChkQty from [@SJ_INVC1] " &
                                   vbLf & vbTab & vbTab & "where Isnull(U_IsCreate,'') <> 'Y' and Isnull(U_OWORNO,'') <> '' " &
                                   vbLf & vbTab & vbTab & "group by U_OWORNO " &
                                   vbLf & vbTab & vbTab & "having SUM(U_ChkQty) > 0)  t3 on t2.DocEntry = t3.U_OWORNO  " &
                                   vbLf & " where t2.PlannedQty - Isnull(t2.U_FQty,0) > 0 and t2.Status = 'R' and Isnull(t2.U_OMType,'C') = 'C' " & sSql
                        End If
                        oDr = PublicFun.Get_DataRow(sSql, Connection, "")
                        If oDr.Length > 0 Then
                            Try
                                oForm.Freeze(True)
                                Dim oGrid As SAPbouiCOM.Grid
                                oGrid = oForm.Items.Item("Grid").Specific
                                oForm.DataSources.DataTables.Item("DataTable")
                                ' DataTables.Item(0) is assumed to be the table named "DataTable"
                                ' that the grid is bound to on the next line.
                                oForm.DataSources.DataTables.Item(0).ExecuteQuery(sSql)
                                oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                                ' Every column is read-only and sortable. Sorting is why Select
                                ' maps visible rows back to DataTable rows.
                                For i As Integer = 0 To oGrid.Columns.Count - 1
                                    oGrid.Columns.Item(i).Editable = False
                                    oGrid.Columns.Item(i).TitleObject.Sortable = True
                                Next
                                ' Object types 202 and 4 are Business One's production order and
                                ' item master, so these columns show link arrows to those records.
                                oGrid.Columns.Item("生产订单").LinkedObjectType = "202"
                                oGrid.Columns.Item("物料编码").LinkedObjectType = "4"
                                oGrid.AutoResizeColumns()
                                SboApplication.SetStatusBarMessage("数据加载完成！")
                            Catch ex As Exception
                                SboApplication.SetStatusBarMessage("加载失败 ex - " & ex.Message, , True)
                            Finally
                                oForm.Freeze(False)
                            End Try
                        Else
                            ' With no result the grid is rebound and cleared, so rows from an
                            ' earlier load cannot be selected.
                            SboApplication.SetStatusBarMessage("当前无满足条件数据!")
                            Dim oGrid As SAPbouiCOM.Grid
                            oGrid = oForm.Items.Item("Grid").Specific
                            oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            oGrid.DataTable.Clear()
                        End If
                    End If

                ' Before the picker closes, both registrations are removed. The parent UID is the
                ' key in Form_ModuleHas, and the picker UID is the key in Module_FormModuleHas.
                ' ContainsKey keeps a second close from failing on a missing key.
                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    If pVal.BeforeAction = True Then
                        If Module_FormModuleHas.ContainsKey(pVal.FormUID) = True Then
                            Form_ModuleHas.Remove(Module_FormModuleHas(pVal.FormUID).ToString)
                            Module_FormModuleHas.Remove(pVal.FormUID)
                        End If

                    End If

            End Select
        Catch ex As Exception
            ' Shows ex.ToString, so the message includes the exception type and stack trace.
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' Required override of BaseForm; the empty body means this form handles no menu commands.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

    End Sub


End Class
End Namespace
