' Drives a picker form that lists open sales order lines for the business partner on its parent
' form, and copies the chosen lines into the parent's matrix. Clicking DataLoad reads this form's
' filter fields, requires a CardCode on the parent, and fills the grid with matching open lines.
' Clicking Select turns the selected grid rows into DocEntry*LineNum keys and re-reads those lines
' with price, warehouse and prepayment data; it then closes the picker and writes one row per line
' into the parent's Mat. The parent is found through GlobalObject.Module_FormModuleHas, keyed by
' this form's UID, and the close branch removes that entry together with its partner entry in
' Form_ModuleHas. Set_MatrixCell locks or unlocks the first two matrix columns of a row according
' to the line's tree type.
Imports SAPbouiCOM
Namespace MMS
Public Class MRP_SDLR_L1
    Inherits BaseForm
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Handles one form event. The two click branches act only after the action, while the close
    ''' branch runs before it. Any exception that escapes, including one rethrown from the matrix
    ''' fill, ends up as an error message in the status bar and is not passed on to the caller.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oform As SAPbouiCOM.Form
        Dim oMat As SAPbouiCOM.Matrix
        Dim sqlstr As String
        Dim oform_Choose As SAPbouiCOM.Form
        Dim CardCode As String = ""
        Dim oGrid As SAPbouiCOM.Grid = Nothing
        ' oform is always this picker form; each click branch resolves the parent form separately
        ' through Module_FormModuleHas.
        oform = GlobalObject.SboApplication.Forms.Item(FormUID)


        Try
            Select Case pVal.EventType
                Case BoEventTypes.et_CLICK
                    If pVal.ItemUID = "Select" And pVal.BeforeAction = False Then
                        Dim intI As Integer
                        Dim oRows As SAPbouiCOM.SelectedRows
                        Dim sKeyList As String
                        Dim sLineSql As String
                        sKeyList = "("
                        oGrid = CType(oform.Items.Item("Grid").Specific, SAPbouiCOM.Grid)
                        oRows = oGrid.Rows.SelectedRows
                        If oRows.Count > 0 Then
                            For intI = 0 To oRows.Count - 1
                                ' Selection indexes are mapped back to DataTable rows with
                                ' GetDataTableRowIndex, so the right lines are picked even after
                                ' the user sorts the grid by a column header. 内部编号 is the hidden
                                ' DocEntry column that DataLoad keeps in the table.
                                sKeyList = sKeyList & "'" & oGrid.DataTable.GetValue("内部编号", oGrid.GetDataTableRowIndex(oRows.Item(intI, SAPbouiCOM.BoOrderType.ot_SelectionOrder))) & "*" & oGrid.DataTable.GetValue("行", oGrid.GetDataTableRowIndex(oRows.Item(intI, SAPbouiCOM.BoOrderType.ot_SelectionOrder))) & "',"
                            Next
                            sKeyList = sKeyList & "'')"
                            ' Re-reads the chosen lines instead of trusting the grid, again
                            ' keeping only open, uncancelled lines with quantity left, so a line
                            ' closed since DataLoad drops out silently. 数量 adds U_YPQTY before
                            ' subtracting U_DelReqQty. The prepayment percentage is
                            ' SumApplied/DocTotal*100: 500 received on a 2000 order gives 25, and
                            ' a zero DocTotal reports 100. 到仓库 comes from the customer's
                            ' U_NBWhsCode.
                            sLineSql = "select	t0.DocNum as '销售订单', 
		t1.DocEntry '内部编号', 
		t1.LineNum '行',  
		t1.ItemCode '物料代码', 
		isnull(t1.Dscription,'') '物料描述',  
		isnull(t1.U_CardSO,'') '客户销售订单',   
		isnull(t1.SubCatNum,'') '对应代码',   
	    isnull(t1.U_ItemGG,'') '规格型号', 
		isnull(t1.U_TP,'') as '终端客户名称', 
		isnull(t1.U_ZD,'') as '终端客户编号', 
	    isnull(convert(nvarchar(10),t1.U_xqjhrq,112),'') '确认交期',   
		t1.Quantity + Isnull(t1.U_YPQTY,0) - isnull(t1.U_DelReqQty,0) '数量', 
		t1.Quantity - Isnull(t1.U_ODLNQty,0)  '订单数量', 
		Isnull(t1.U_YPQTY,0)  - Isnull(t1.U_ODLNYPQty,0) '备品数量', 
		t1.PriceBefDi '折扣前单价',t1.Price '单价',t1.U_Price '混合单价',  
		t1.VatGroup '税码',isnull(t1.DiscPrcnt,0) '折扣',  
       t1.WhsCode '仓库',t4.WhsName 仓库名称,isnull(t6.WhsCode,'') '到仓库',isnull(t6.WhsName,'') 到仓库名称,isnull(t1.TreeType,'') '树类型',  
		convert(nvarchar(10),t1.ShipDate,112) '交货日期', 
		isnull(t1.Project,'') 项目, 
		isnull(t3.AvgPrice,0) as '物料成本',   
		isnull(t0.DocTotal,0) as '订单金额',   
		isnull(t2.SumApplied,0) as '预收款金额',   
		isnull(case t0.doctotal when 0 then 100 else t2.SumApplied/t0.doctotal*100 end,0) as '预收百分比 %' 
from ORDR t0    
	inner join RDR1 t1 on t0.DocEntry = t1.DocEntry     
	left join (select t3.BaseEntry, sum(t2.SumApplied) as SumApplied    
				from ORCT t0     
					inner join RCT2 t2 on t0.DocEntry = t2.DocNum     
					inner join ( select t0.CardCode,t1.BaseEntry,t0.DocEntry    
								 from ODPI t0     
									inner join DPI1 t1 on t0.DocEntry = t1.DocEntry    
									left join ORDR t2 on t2.DocEntry = t1.BaseEntry   
								 where t1.BaseType = N'17'     
								 group by t0.CardCode,t1.BaseEntry,t0.DocEntry  
								 ) t3 on t3.DocEntry = t2.baseAbs    
				where  t2.InvType = N'203' and t0.Canceled <> N'Y'    
				group by t3.BaseEntry    
				) t2 on t2.baseentry = t0.docentry    
	left join OITW t3 on t3.WhsCode = t1.WhsCode and t3.ItemCode = t1.ItemCode   
	left join OWHS t4 on t1.WhsCode = t4.WhsCode   
	left join OCRD t5 on t0.CardCode = t5.CardCode   
	left join OWHS t6 on t5.U_NBWhsCode = t6.WhsCode   
where 1=1 and t0.DocStatus = N'O'     
	and t0.CANCELED <> N'Y'     
	and t1.LineStatus = N'O'    
	and t1.Quantity + Isnull(t1.U_YPQty,0) > isnull(t1.U_DelReqQty,0)  and  cast(t0.DocEntry as nvarchar(20))+'*'+cast(t1.LineNum as nvarchar(20)) in " & sKeyList & "
 order by t0.DocEntry  "
                            ' Rows come back ordered by DocEntry, which fixes the matrix row order
                            ' whatever order the user selected them in.
                            Dim sqlds() As DataRow = PublicClass.PublicFun.Get_DataRow(sLineSql, GlobalObject.Connection, "")
                            ' The parent must be resolved before oform.Close below, while this
                            ' form's entry still exists in Module_FormModuleHas; the et_FORM_CLOSE
                            ' branch removes that entry.
                            oform_Choose = GlobalObject.SboApplication.Forms.Item(GlobalObject.Module_FormModuleHas(pVal.FormUID))
                            oMat = oform_Choose.Items.Item("Mat").Specific

                            ' Existing matrix rows are discarded, so each Select replaces the
                            ' parent's lines rather than appending to them, and matrix row i + 1
                            ' lines up with sqlds(i).
                            oMat.Clear()

                            oform.Close()
                            ' Freezing keeps the parent from redrawing after every cell while rows
                            ' are filled, so each way out of the fill has to unfreeze it again.
                            oform_Choose.Freeze(True)
                            ' Any error while filling a row ends the loop. Rows already added
                            ' stay, the form is unfrozen and the error is shown as an error.
                            Try
                                If sqlds.Length > 0 Then
                                    For i = 0 To sqlds.Length - 1
                                        ' The progress counter is zero-based, so three rows show
                                        ' [0/3], [1/3] and [2/3].
                                        GlobalObject.SboApplication.SetStatusBarMessage("正在加载数据[" & i.ToString() & "/" & sqlds.Length.ToString & "]，请稍后...!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                        oMat.AddRow(1)
                                        ' Matrix rows are 1-based while sqlds is 0-based, hence i
                                        ' + 1 throughout.
                                        oMat.Columns.Item("VisOrder").Cells.Item(i + 1).Specific.string = i + 1
                                        oMat.SetCellWithoutValidation(i + 1, "ItemCode", sqlds(i).Item("物料代码"))
                                        oMat.SetCellWithoutValidation(i + 1, "ItemName", sqlds(i).Item("物料描述"))
                                        ' Qty takes the whole remaining quantity, order plus extra
                                        ' less delivery-requested. DocQty/DocYPQty and
                                        ' ODLNQty/ODLNYPQty both start from the open order part
                                        ' and the open extra part kept separately.
                                        oMat.SetCellWithoutValidation(i + 1, "Qty", sqlds(i).Item("数量"))
                                        oMat.SetCellWithoutValidation(i + 1, "DocQty", sqlds(i).Item("订单数量"))
                                        oMat.SetCellWithoutValidation(i + 1, "DocYPQty", sqlds(i).Item("备品数量"))
                                        oMat.SetCellWithoutValidation(i + 1, "ODLNQty", sqlds(i).Item("订单数量"))
                                        oMat.SetCellWithoutValidation(i + 1, "ODLNYPQty", sqlds(i).Item("备品数量"))
                                        oMat.SetCellWithoutValidation(i + 1, "PriceBefDi", sqlds(i).Item("折扣前单价"))
                                        oMat.SetCellWithoutValidation(i + 1, "Price", sqlds(i).Item("单价"))
                                        oMat.SetCellWithoutValidation(i + 1, "VatGroup", sqlds(i).Item("税码"))
                                        oMat.SetCellWithoutValidation(i + 1, "DiscPrcnt", sqlds(i).Item("折扣"))
                                        oMat.SetCellWithoutValidation(i + 1, "StockPrice", sqlds(i).Item("物料成本"))
                                        oMat.SetCellWithoutValidation(i + 1, "DocTotal", sqlds(i).Item("订单金额"))
                                        oMat.SetCellWithoutValidation(i + 1, "SumApplied", sqlds(i).Item("预收款金额"))
                                        oMat.SetCellWithoutValidation(i + 1, "AppRate", sqlds(i).Item("预收百分比 %"))
                                        oMat.SetCellWithoutValidation(i + 1, "WhsCode", sqlds(i).Item("仓库"))
                                        oMat.SetCellWithoutValidation(i + 1, "WhsName", sqlds(i).Item("仓库名称"))
                                        oMat.SetCellWithoutValidation(i + 1, "TWhsCode", sqlds(i).Item("到仓库"))
                                        oMat.SetCellWithoutValidation(i + 1, "TWhsName", sqlds(i).Item("到仓库名称"))
                                        ' The line total uses only the open order quantity, not
                                        ' the extra quantity, at the price before discount.
                                        ' Example: 10 units at 5.00 with a discount of 20 gives 10
                                        ' * 5 * (1 - 0.2) = 40.
                                        oMat.SetCellWithoutValidation(i + 1, "LineTotal", sqlds(i).Item("订单数量") * sqlds(i).Item("折扣前单价") * (1 - (sqlds(i).Item("折扣") / 100.0)))
                                        ' This second write to Price replaces the 单价 value written
                                        ' earlier, so the cell ends up holding 混合单价.
                                        oMat.SetCellWithoutValidation(i + 1, "Price", sqlds(i).Item("混合单价"))
                                        oMat.SetCellWithoutValidation(i + 1, "TreeType", sqlds(i).Item("树类型"))
                                        ' 交货日期 is the only text column the query leaves without
                                        ' isnull, so a null ShipDate skips the cell instead of
                                        ' writing DBNull into it.
                                        If Not IsDBNull(sqlds(i).Item("交货日期")) Then oMat.SetCellWithoutValidation(i + 1, "ShipDate", sqlds(i).Item("交货日期"))
                                        oMat.SetCellWithoutValidation(i + 1, "Project", sqlds(i).Item("项目"))
                                        oMat.SetCellWithoutValidation(i + 1, "BaseEntry", sqlds(i).Item("内部编号"))
                                        oMat.SetCellWithoutValidation(i + 1, "BaseLine", sqlds(i).Item("行"))
                                        oMat.SetCellWithoutValidation(i + 1, "BaseNum", sqlds(i).Item("销售订单"))
                                        ' BaseType 17 ties each copied line back to a sales order,
                                        ' the same object type the grid's 销售订单 column links to.
                                        oMat.SetCellWithoutValidation(i + 1, "BaseType", "17")
                                        oMat.SetCellWithoutValidation(i + 1, "CardSO", sqlds(i).Item("客户销售订单"))
                                        oMat.SetCellWithoutValidation(i + 1, "SItemCode", sqlds(i).Item("对应代码"))
                                        oMat.SetCellWithoutValidation(i + 1, "ItemGG", sqlds(i).Item("规格型号"))

                                        oMat.SetCellWithoutValidation(i + 1, "xqjhrq", sqlds(i).Item("确认交期"))
                                        oMat.SetCellWithoutValidation(i + 1, "SCardName", sqlds(i).Item("终端客户名称"))
                                        oMat.SetCellWithoutValidation(i + 1, "SCardCode", sqlds(i).Item("终端客户编号"))
                                        If Trim(oMat.Columns.Item("TreeType").Cells.Item(i + 1).Specific.String) = "S" Then
                                            Call Set_MatrixCell(oMat, i + 1, True)
                                            oMat.CommonSetting.SetRowFontColor(i + 1, 128)
                                        ElseIf Trim(oMat.Columns.Item("TreeType").Cells.Item(i + 1).Specific.String) = "I" Then
                                            Call Set_MatrixCell(oMat, i + 1, False)

                                        Else
                                            Call Set_MatrixCell(oMat, i + 1, True)
                                        End If
                                    Next
                                End If
                            Catch ex As Exception
                                oform_Choose.Freeze(False)
                                Throw
                            End Try

                            oform_Choose.Freeze(False)
                            GlobalObject.SboApplication.SetStatusBarMessage("数据加载成功!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        ElseIf oRows.Count = 0 Then
                            ' An empty selection only shows a message: the picker stays open and
                            ' the parent matrix is left untouched.
                            GlobalObject.SboApplication.SetStatusBarMessage("请选择数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            Exit Sub
                        End If
                    ElseIf pVal.ItemUID = "DataLoad" And pVal.BeforeAction = False Then


                        Dim sqlStr1 As String = ""
                        Dim sqlRow() As DataRow
                        ' Each filter field is trimmed, and an empty field adds no condition.
                        Dim sOrderNo As String = Trim(oform.Items.Item("DocEntry").Specific.string)
                        Dim sCardSO As String = Trim(oform.Items.Item("U_CardSO").Specific.string)
                        Dim sSubCatNum As String = Trim(oform.Items.Item("SubCatNum").Specific.string)
                        Dim sItemGG As String = Trim(oform.Items.Item("U_ItemGG").Specific.string)
                        Dim sTP As String = Trim(oform.Items.Item("U_TP").Specific.string)
                        Dim sFrDate As String = Trim(oform.Items.Item("FrDate").Specific.string)
                        Dim sToDate As String = Trim(oform.Items.Item("ToDate").Specific.string)
                        oform_Choose = GlobalObject.SboApplication.Forms.Item(GlobalObject.Module_FormModuleHas(pVal.FormUID))
                        ' The partner code comes from the parent form, not from this one. Without
                        ' it nothing is queried: the message is shown as an error and BubbleEvent
                        ' is cleared.
                        If Trim(oform_Choose.Items.Item("CardCode").Specific.String) <> "" Then
                            CardCode = oform_Choose.Items.Item("CardCode").Specific.String
                        Else
                            GlobalObject.SboApplication.SetStatusBarMessage("主窗体缺少业务伙伴编号，请维护后重新执行此操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        End If


                        ' Conditions are appended as text with single quotes doubled. The order
                        ' number matches DocNum exactly, the four text fields use a contains match
                        ' with % on both sides, and the two dates bound DocDueDate inclusively;
                        ' the partner condition is always added last.
                        If sOrderNo <> "" Then
                            sqlStr1 = sqlStr1 & "  and t0.DocNum = N'" & Replace(sOrderNo, "'", "''") & "' "
                        End If
                        If sCardSO <> "" Then
                            sqlStr1 = sqlStr1 & "  and t1.U_CardSO like '%" & Replace(sCardSO, "'", "''") & "%' "
                        End If
                        If sSubCatNum <> "" Then
                            sqlStr1 = sqlStr1 & "  and t1.SubCatNum like '%" & Replace(sSubCatNum, "'", "''") & "%' "
                        End If
                        If sItemGG <> "" Then
                            sqlStr1 = sqlStr1 & "  and t1.U_ItemGG like '%" & Replace(sItemGG, "'", "''") & "%' "
                        End If
                        If sTP <> "" Then
                            sqlStr1 = sqlStr1 & "  and t1.U_TP like  '%" & Replace(sTP, "'", "''") & "%' "
                        End If
                        If sFrDate <> "" Then
                            sqlStr1 = sqlStr1 & " and t0.DocDueDate >= N'" & Replace(sFrDate, "'", "''") & "' "
                        End If
                        If sToDate <> "" Then
                            sqlStr1 = sqlStr1 & " and t0.DocDueDate <= N'" & Replace(sToDate, "'", "''") & "'  "
                        End If
                        sqlStr1 = sqlStr1 & " and t0.CardCode = N'" & Replace(CardCode, "'", "''") & "'  "
                        ' Lists one row per open line with remaining quantity; here 数量 is Quantity
                        ' less U_DelReqQty, without the extra quantity. 内部编号 and 行 must keep these
                        ' names, because Select reads them from the grid's DataTable to build its
                        ' keys.
                        sqlstr = "select	distinct  
		t0.DocNum as '销售订单',   
		t1.LineNum '行',  
		t1.U_CardSO As '客户销售订单',   
		t1.SubCatNum As '对应代码', 
		t1.U_ItemGG as '规格型号', 
		t1.U_TP as '终端客户名称', 
		t1.U_ZD as '终端客户编号', 
		t1.Quantity  - isnull(t1.U_DelReqQty,0) '数量', 
		t3.Name As '订单类型',   
		isnull(t0.DocTotal,0) as '订单金额',  
		isnull(t2.SumApplied,0) as '预收款金额',  
		isnull(case t0.doctotal when 0 then 100 else t2.SumApplied/t0.doctotal*100 end,0) as '预收百分比 %',  
		t0.Project as '业务伙伴项目',    
		t0.DocDate as '过账日期',t1.shipdate 需求确认交期,t1.U_PMCDate PMC确认交期一,    
		t0.TaxDate as '单据日期',t0.Comments as '备注'  ,  
		t0.DocEntry as '内部编号'  
from ORDR t0   
	inner join RDR1 t1 on t0.DocEntry = t1.DocEntry    
	left join (select t3.BaseEntry, sum(t2.SumApplied) as SumApplied   
				from ORCT t0    
					inner join RCT2 t2 on t0.DocEntry = t2.DocNum    
					inner join ( select t0.CardCode,t1.BaseEntry,t0.DocEntry   
								 from ODPI t0    
									inner join DPI1 t1 on t0.DocEntry = t1.DocEntry   
									left join ORDR t2 on t2.DocEntry = t1.BaseEntry   
								 where t1.BaseType = N'17'    
								 group by t0.CardCode,t1.BaseEntry,t0.DocEntry   
								 ) t3 on t3.DocEntry = t2.baseAbs   
				where  t2.InvType = N'203' and t0.Canceled <> N'Y'   
				group by t3.BaseEntry   
				) t2 on t2.baseentry = t0.docentry   
	left join [@SJ_DOCT] t3 on t3.Code = t0.U_RefType    
where 1=1 and t0.DocStatus = N'O'    
	and t0.CANCELED <> N'Y'    
	and t1.LineStatus = N'O'   
	and t1.Quantity + Isnull(t1.U_YPQty,0) > isnull(t1.U_DelReqQty,0)   
	" & sqlStr1 & "  
order by t0.DocEntry desc "
                        ' The query runs once through Get_DataRow only to see whether anything
                        ' matches; the grid is then filled by running the same text again through
                        ' the form's DataTable.
                        sqlRow = PublicClass.PublicFun.Get_DataRow(sqlstr, GlobalObject.Connection, "")
                        If sqlRow.Length > 0 Then
                            oform.Freeze(True)
                            oGrid = CType(oform.Items.Item("Grid").Specific, SAPbouiCOM.Grid)
                            oform.DataSources.DataTables.Item("DataTable")
                            oform.DataSources.DataTables.Item(0).ExecuteQuery(sqlstr)
                            oGrid.DataTable = oform.DataSources.DataTables.Item("DataTable")
                            ' Link type 17 gives the order number column a link arrow to the sales
                            ' order.
                            oGrid.Columns.Item("销售订单").LinkedObjectType = "17"
                            For aa = 0 To oGrid.Columns.Count - 1
                                oGrid.Columns.Item(aa).TitleObject.Sortable = True
                            Next

                            ' 内部编号 is hidden rather than removed, because Select still reads it
                            ' from the DataTable.
                            oGrid.Columns.Item("内部编号").Visible = False
                            oform.Freeze(False)
                        Else
                            ' With no matches, the grid is bound to the same DataTable and
                            ' cleared, so rows from an earlier search neither stay on screen nor
                            ' remain selectable.
                            GlobalObject.SboApplication.SetStatusBarMessage("当前无满足条件数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            oGrid = CType(oform.Items.Item("Grid").Specific, SAPbouiCOM.Grid)
                            oGrid.DataTable = oform.DataSources.DataTables.Item("DataTable")
                            oGrid.DataTable.Clear()
                        End If
                    End If
                Case BoEventTypes.et_FORM_CLOSE
                    ' Runs before the form closes, while pVal.FormUID is still a key. Removing
                    ' both entries keeps Module_FormModuleHas and Form_ModuleHas in step with each
                    ' other.
                    If pVal.BeforeAction = True Then
                        If GlobalObject.Module_FormModuleHas.ContainsKey(pVal.FormUID) = True Then              '传过来的参数包含FormUID，则移除它
                            GlobalObject.Form_ModuleHas.Remove(GlobalObject.Module_FormModuleHas(pVal.FormUID).ToString)             'Form_ModuleHas移除值为Module_FormModuleHas（FormUID）的键
                            GlobalObject.Module_FormModuleHas.Remove(pVal.FormUID)
                        End If
                    End If
            End Select

        Catch ex As Exception
            ' Shows the full exception text as an error; the exception is not rethrown.
            GlobalObject.SboApplication.SetStatusBarMessage(ex.ToString, BoMessageTime.bmt_Medium, True)

        End Try

    End Sub
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
    End Sub
    ''' <summary>
    ''' Toggles editing of the matrix columns at positions 1 and 2 for one row. The locked state
    ''' also gives those two cells fixed back and font colours. The editable state sets both back
    ''' colours and the row font colour to -1, which is why callers apply their own row colour only
    ''' after this call.
    ''' </summary>
    Private Sub Set_MatrixCell(ByRef oMat As SAPbouiCOM.Matrix, ByVal iRow As Integer, ByVal Editable As Boolean)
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
