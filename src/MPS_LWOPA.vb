' Runs a picker form that lists candidate source lines in a grid and copies the chosen lines into
' the "Mat1" matrix of the form that opened it. The opening form is found through
' Module_FormModuleHas, keyed by this form's UID. Its "DocType" combo picks the source: "A" and
' "C" read scheduling lines joined to OWOR, and "B" reads lines of @SJ_MMSFAIH. Clicking
' "DataLoad" fills the grid, optionally narrowed by the PO, ItemCode and OWORNO fields; clicking
' "Select" re-queries the chosen rows by their document and line keys, writes them into the matrix
' and closes the picker, whose close event then clears its entries from the two shared maps.
Imports PublicClass

Namespace MMS
Public Class MPS_LWOPA : Inherits BaseForm
    Private sTable As String = "@SJ_MMS800L"
    ''' <summary>
    ''' Dispatches on the event type inside one Try. Its handler shows the full exception text in
    ''' the status bar, so failures from either button, including those rethrown while filling the
    ''' matrix, end there rather than reaching the caller.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        ' oForm is the picker itself; the form being filled is looked up separately as
        ' oCallingForm in each button branch.
        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.Item(FormUID)

        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    ' Acts only on the after-action pass of the click, so the before-action pass
                    ' goes through untouched.
                    If pVal.ItemUID = "Select" And pVal.BeforeAction = False Then
                        Dim oGrid As SAPbouiCOM.Grid
                        Dim oSelectRows As SAPbouiCOM.SelectedRows
                        '定义rows变量
                        Dim rows As Integer
                        Dim sql As String = ""
                        Dim rows_Line As Integer
                        ' Each key list starts with an open parenthesis and gains one quoted
                        ' 'DocEntry*LineId' entry per selected row. Only the list that matches
                        ' DocType is filled; the other stays "(" and later becomes ('').
                        Dim OWORNOID As String = "("
                        Dim FAIHFDocLine As String = "("
                        oGrid = oForm.Items.Item("Grid").Specific
                        oSelectRows = oGrid.Rows.SelectedRows
                        Dim oCallingForm As SAPbouiCOM.Form
                        ' The value stored under this picker's UID is the UID of the form that
                        ' opened it, whose matrix receives the result.
                        oCallingForm = SboApplication.Forms.Item(Module_FormModuleHas.Item(pVal.FormUID))
                        If oSelectRows.Count > 0 Then
                            ' DocType decides which key columns are read from the grid, which
                            ' query rebuilds the rows and which matrix columns are written.
                            Dim DocType As String = Trim(oCallingForm.Items.Item("DocType").Specific.Selected.Value)
                            '获取行数
                            For rows_Line = 0 To oSelectRows.Count - 1 '获取勾选行数
                                If DocType <> "B" Then
                                    OWORNOID = OWORNOID & "'" & oGrid.DataTable.GetValue("排单单号", oGrid.GetDataTableRowIndex(oSelectRows.Item(rows_Line, SAPbouiCOM.BoOrderType.ot_SelectionOrder))) & "*" & oGrid.DataTable.GetValue("排单行号", oGrid.GetDataTableRowIndex(oSelectRows.Item(rows_Line, SAPbouiCOM.BoOrderType.ot_SelectionOrder))) & "'" & ","    '勾选
                                End If
                                If DocType = "B" Then
                                    FAIHFDocLine = FAIHFDocLine & "'" & oGrid.DataTable.GetValue("不良品处理单号", oGrid.GetDataTableRowIndex(oSelectRows.Item(rows_Line, SAPbouiCOM.BoOrderType.ot_SelectionOrder))) & "*" & oGrid.DataTable.GetValue("不良品处理行号", oGrid.GetDataTableRowIndex(oSelectRows.Item(rows_Line, SAPbouiCOM.BoOrderType.ot_SelectionOrder))) & "'" & ","    '勾选
                                End If
                            Next
                            ' The closing '' absorbs the trailing comma. For example, rows 15*2
                            ' and 15*4 give ('15*2','15*4',''). A list with no keys becomes (''),
                            ' which matches no row because every key the query builds contains
                            ' "*".
                            OWORNOID = OWORNOID & "'')"
                            FAIHFDocLine = FAIHFDocLine & "'')"
                            ' A and C share one query, and its column aliases must match the names
                            ' the fill loop reads, including MMS_INIT.sTitleKeyName. The query
                            ' first reads U_RTCtrl from @SJ_MMSNSET row DocEntry 1 into @LOT: 'Y'
                            ' becomes 'True', 'N' or null becomes 'FaLse', and any other value is
                            ' kept as is. Only 'True' takes the first SELECT, which takes the BOM
                            ' version from OWOR.U_BOM and joins @SJ_MMSROUM on a matching
                            ' non-empty version. The other SELECT takes the version from the
                            ' item's routing row with U_BOMVer 'V1' and U_RTType 'A'.
                            If DocType = "A" Or DocType = "C" Then
                                sql = " DECLARE @LOT AS Nvarchar(10)  " & vbLf &
                                        " SELECT @LOT =  CASE ISNULL(U_RTCtrl,'N') WHEN 'Y' THEN 'True' WHEN 'N' THEN 'FaLse'  ELSE U_RTCtrl END from [@SJ_MMSNSET] Where DocEntry = 1   " & vbLf &
                                        " Begin  " & vbLf &
                                        " IF @LOT = 'True'  " & vbLf &
                                        " 	SELECT ISNULL(t1.DocNum,'') 生产订单编号, t0.U_PrdEntry 流程单号,  " & vbLf &
                                        " 						 ISNULL(t1.CardCode,'') 客户代码,  " & vbLf &
                                        " 						 ISNULL(t1.U_BOM,'') BOM版本号,  " & vbLf &
                                        " 						 ISNULL(T1.ItemCode,'') 产品代码, " & vbLf &
                                        " 						 ISNULL(t2.ItemName,'') 产品描述,   " & vbLf &
                                        " 						 ISNULL(t2.U_ItemGG,'') 规格型号,   " & vbLf &
                                        " 						 isnull(t1.U_DTL010,'') 关键字明细, " & vbLf &
                                        " 						 isnull(t1.U_ORNO,'')  " & MMS_INIT.sTitleKeyName & ", " & vbLf &
                                        " 						 isnull(t0.u_Qty,0) 生产数量,   " & vbLf &
                                        " 						  isnull(t1.U_Rout,'') 工艺,  " & vbLf &
                                        " 						 CONVERT(varchar(12),T1.PostDate,112) 订单日期, " & vbLf &
                                        " 						 CONVERT(varchar(12),T1.DueDate,112) 完成日期,   " & vbLf &
                                        " 						 isnull(t1.U_NumAtCard,'') 销售订单编号, " & vbLf &
                                        " 						 isnull(t1.U_ORLN,'') 销售订单行号    " & vbLf &
                                        " 				   FROM    (select t1.u_WODoc ,t1.u_Qty,t1.u_PrdEntry,t0.DocEntry,t1.LineId    " & vbLf &
                                        "                           from [@SJ_LHWO] t0 " & vbLf &
                                        "                               inner join [@SJ_LHWO2] t1 on t0.docentry = t1.docentry " & vbLf &
                                        "                           where isnull(t0.u_Status,'R') = 'R'" & vbLf &
                                        "                           and isnull(t1.u_PrdEntry,'') <> ''" & vbLf &
                                        "                                and isnull(t1.u_IsPC,'N') = 'N'" & vbLf &
                                        "                           ) t0 " & vbLf &
                                        "                       inner join OWOR t1  on t0.u_WODoc = t1.docentry   " & vbLf &
                                        "                        left join OITM t2 on T1.ItemCode = t2.ItemCode   " & vbLf &
                                        " 				                              left join [@SJ_MMSROUM] t3 on T1.ItemCode = t3.U_ItemCode and isnull(t1.U_BOM,'') = isnull(t3.U_BOMVer,'') And  isnull(t1.U_BOM,'') <> ''  " & vbLf &
                                        " 				   WHERE (CAST(T0.DocEntry AS Nvarchar(30))  + '*' + CAST(T0.LineId AS Nvarchar(30))) IN  " & OWORNOID & " order by t1.DocNum  " & vbLf &
                                        " ELSE  " & vbLf &
                                        " 	SELECT ISNULL(t1.DocNum,'') 生产订单编号,  t0.U_PrdEntry 流程单号, " & vbLf &
                                        " 						 ISNULL(t1.CardCode,'') 客户代码,  " & vbLf &
                                        " 					     ISNULL(t3.U_BOMVer,'') BOM版本号,  " & vbLf &
                                        " 					     ISNULL(T1.ItemCode,'') 产品代码, " & vbLf &
                                        " 					     ISNULL(t2.ItemName,'') 产品描述,   " & vbLf &
                                        " 						 ISNULL(t2.U_ItemGG,'') 规格型号,   " & vbLf &
                                        " 					     isnull(t1.U_DTL010,'') 关键字明细, " & vbLf &
                                        " 					     isnull(t1.U_ORNO,'')  " & MMS_INIT.sTitleKeyName & ", " & vbLf &
                                        " 					     isnull(t0.u_Qty,0) 生产数量,   " & vbLf &
                                        " 					      isnull(t1.U_Rout,'') 工艺,  " & vbLf &
                                        " 					     CONVERT(varchar(12),T1.PostDate,112) 订单日期,  " & vbLf &
                                        " 					     CONVERT(varchar(12),T1.DueDate,112) 完成日期,   " & vbLf &
                                        " 					     isnull(t1.U_NumAtCard,'') 销售订单编号, " & vbLf &
                                        " 					     isnull(t1.U_ORLN,'') 销售订单行号    " & vbLf &
                                        " 			      FROM    (select t1.u_WODoc ,t1.u_Qty,t1.u_PrdEntry,t0.DocEntry,t1.LineId    " & vbLf &
                                        "                           from [@SJ_LHWO] t0 " & vbLf &
                                        "                               inner join [@SJ_LHWO2] t1 on t0.docentry = t1.docentry " & vbLf &
                                        "                           where isnull(t0.u_Status,'R') = 'R'" & vbLf &
                                        "                           and isnull(t1.u_PrdEntry,'') <> ''" & vbLf &
                                        "                                and isnull(t1.u_IsPC,'N') = 'N'" & vbLf &
                                        "                           ) t0 " & vbLf &
                                        "                       inner join OWOR t1  on t0.u_WODoc = t1.docentry   " & vbLf &
                                        "                        left join OITM t2 on T1.ItemCode = t2.ItemCode  " & vbLf &
                                        " 						                      left join (SELECT U_BOMVer,U_ItemCode,Code   " & vbLf &
                                        " 									                     FROM [@SJ_MMSROUM]    " & vbLf &
                                        " 									                     WHERE ISNuLL(U_BOMVer,'V1') = 'V1' AND U_BOMVer IS NOT NULL AND U_RTType = 'A'  ) T3 on T1.ItemCode = t3.U_ItemCode " & vbLf &
                                        " 			      WHERE (CAST(T0.DocEntry AS Nvarchar(30))  + '*' + CAST(T0.LineId AS Nvarchar(30)))  in  " & OWORNOID & " order by t1.DocNum " & vbLf &
                                        " End  "
                            ElseIf DocType = "B" Then
                                ' Returns header and line rows of @SJ_MMSFAIH whose line has
                                ' U_HandType 'Z' and an empty U_Doc and whose DocEntry*LineID key
                                ' is in FAIHFDocLine. Because the WHERE tests T1 columns, headers
                                ' without a matching line are dropped even though the join is
                                ' LEFT. The aliases 生产数量 and 工艺 carry U_HandQty and U_RTCode, so
                                ' the shared fill loop reads them like the A/C rows.
                                sql = " SELECT  ISNULL(T0.U_WODoc,'') 生产订单编号,  " & vbLf &
                                                 " 					  ISNULL(T2.U_BOMCode,'') [BOM版本号],  " & vbLf &
                                                 " 					  ISNULL(T0.U_ItemCode,'') 产品代码,  " & vbLf &
                                                 " 					  ISNULL(T0.U_ItemName,'') 产品描述,  " & vbLf &
                                                 " 					  ISNULL(T3.U_ItemGG,'') 规格型号,  " & vbLf &
                                                 " 					  ISNULL(T0.U_ORNO,'') " & MMS_INIT.sTitleKeyName & ",  " & vbLf &
                                                 " 					  ISNULL(T0.U_DTL010,'') 关键字明细,  " & vbLf &
                                                 " 					  ISNULL(T0.U_OPOrder,'') 返修工序,  " & vbLf &
                                                 " 					  ISNULL(T0.U_OPCode,'') 返修工序代码,  " & vbLf &
                                                 " 					  ISNULL(T0.U_OPName,'') 返修工序名称,  " & vbLf &
                                                 " 					  ISNULL(T1.U_HandQty,0) 生产数量,  " & vbLf &
                                                 " 					  ISNULL(T1.U_RTCode,'') 工艺,  " & vbLf &
                                                 " 					  ISNULL(T1.U_RTName,'') 转入工艺名称,  " & vbLf &
                                                 " 					  CONVERT(varchar(12),T0.U_SDate,112) 订单日期,  " & vbLf &
                                                 " 					  CONVERT(varchar(12),T0.U_EDate,112) 完成日期,  " & vbLf &
                                                 " 					  ISNULL(T0.U_SGDoc,'') 返修施工单,  " & vbLf &
                                                 " 					  ISNULL(T0.DocEntry,'') 不良品处理单号,  " & vbLf &
                                                 " 					  ISNULL(T1.LineID,'') 不良品处理行号,  " & vbLf &
                                                 " 					  ISNULL(T2.U_SalesDoc,'') [销售订单编号],  " & vbLf &
                                                 " 					  ISNULL(T2.U_SalesLine,'') [销售订单行号]  " & vbLf &
                                                 " 				FROM  [@SJ_MMSFAIH] T0 LEFT JOIN [@SJ_MMSFAIH1] T1 ON T0.DocEntry = T1.DocEntry  " & vbLf &
                                                 " 									   LEFT JOIN [@SJ_MMSDSPH] T2 ON T0.U_SGDoc = T2.DocEntry  " & vbLf &
                                                 " 									   LEFT JOIN OITM T3 ON T3.ItemCode = T0.U_ItemCode  " & vbLf &
                                                 " 				WHERE T1.U_HandType = 'Z'  " & vbLf &
                                                 " 					  AND T1.U_HandType IS NOT NULL  " & vbLf &
                                                 " 					  AND ISNULL(U_Doc,'') = ''  " & vbLf &
                                                 " 					  AND (CAST(T0.DocEntry AS Nvarchar(30))  + '*' + CAST(T1.lineID AS Nvarchar(30))) IN  " & FAIHFDocLine & " order by T0.U_WODoc "

                            End If
                            ' Get_DataRow returns the result rows as an array; the fill loop below
                            ' runs once per element, in the query's order.
                            Dim oDR() As DataRow '定义检查数据行
                            oDR = PublicFun.Get_DataRow(sql, Connection, "")
                            Dim OMat As SAPbouiCOM.Matrix
                            OMat = oCallingForm.Items.Item("Mat1").Specific
                            ' The matrix is emptied before anything is written, so it holds only
                            ' the new selection. When the query returns no rows, the matrix is
                            ' left empty and the picker still closes.
                            OMat.Clear()
                            ' Freezing stops the opening form from redrawing during the row adds.
                            ' The Finally below unfreezes it whether or not a cell write throws.
                            oCallingForm.Freeze(True)
                            Try
                                If oDR.Length > 0 Then

                                    ' Each result row becomes one appended matrix row. Matrix rows
                                    ' are 1-based, so DataRow index rows goes to matrix row rows +
                                    ' 1; for example, result row 0 fills matrix row 1.
                                    For rows = 0 To oDR.Length - 1
                                        OMat.AddRow(1)
                                        OMat.SetCellWithoutValidation(rows + 1, "OWORNO", Trim(oDR(rows)("生产订单编号")))
                                        OMat.SetCellWithoutValidation(rows + 1, "BOM", Trim(oDR(rows)("BOM版本号")))
                                        OMat.SetCellWithoutValidation(rows + 1, "ItemCode", Trim(oDR(rows)("产品代码")))
                                        OMat.SetCellWithoutValidation(rows + 1, "ItemName", Trim(oDR(rows)("产品描述")))
                                        OMat.SetCellWithoutValidation(rows + 1, "PO", Trim(oDR(rows)(MMS_INIT.sTitleKeyName)))
                                        OMat.SetCellWithoutValidation(rows + 1, "DTL010", Trim(oDR(rows)("关键字明细")))
                                        ' CDbl turns the quantity into a number and Trim turns it
                                        ' back into text for the cell; a value that is not numeric
                                        ' throws and is rethrown to the outer handler.
                                        OMat.SetCellWithoutValidation(rows + 1, "QTY", Trim(CDbl(oDR(rows)("生产数量"))))
                                        OMat.SetCellWithoutValidation(rows + 1, "Rout", Trim(oDR(rows)("工艺")))
                                        ' Dates arrive as yyyymmdd text from CONVERT style 112. A
                                        ' null date is written as the literal text "NULL" instead.
                                        OMat.SetCellWithoutValidation(rows + 1, "DocDate", IIf(IsDBNull(oDR(rows)("订单日期")), "NULL", oDR(rows)("订单日期")))
                                        OMat.SetCellWithoutValidation(rows + 1, "FinDate", IIf(IsDBNull(oDR(rows)("完成日期")), "NULL", oDR(rows)("完成日期")))
                                        OMat.SetCellWithoutValidation(rows + 1, "SalesDoc", Trim(oDR(rows)("销售订单编号")))
                                        OMat.SetCellWithoutValidation(rows + 1, "SalesLine", Trim(oDR(rows)("销售订单行号")))
                                        ' 客户代码 and 流程单号 exist only in the A/C query, and the three
                                        ' B fields exist only in the B query. Each set is written
                                        ' only for its own type, since reading a column the row
                                        ' lacks would throw.
                                        If DocType <> "B" Then
                                            OMat.SetCellWithoutValidation(rows + 1, "CardCode", Trim(oDR(rows)("客户代码")))
                                            OMat.SetCellWithoutValidation(rows + 1, "PrdEntry", Trim(oDR(rows)("流程单号")))
                                        End If
                                        If DocType = "B" Then
                                            OMat.SetCellWithoutValidation(rows + 1, "DSPHDoc", Trim(oDR(rows)("返修施工单")))
                                            OMat.SetCellWithoutValidation(rows + 1, "FAIHDoc", Trim(oDR(rows)("不良品处理单号")))
                                            OMat.SetCellWithoutValidation(rows + 1, "FAIHLine", Trim(oDR(rows)("不良品处理行号")))
                                        End If

                                    Next

                                End If
                            Catch ex As Exception
                                ' Rethrowing keeps the original exception for the outer handler,
                                ' and the Finally still unfreezes the form first.
                                Throw
                            Finally
                                oCallingForm.Freeze(False)
                            End Try


                            ' Reached only after a fill that did not throw; an exception skips it
                            ' and leaves the picker open. Closing raises the form-close event,
                            ' whose branch below drops this picker's map entries.
                            oForm.Close()

                        ElseIf oSelectRows.Count = 0 Then
                            ' With nothing selected, only a status message is shown; the matrix
                            ' and the picker are left as they are.
                            SboApplication.SetStatusBarMessage("请选择数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        End If
                    ElseIf pVal.ItemUID = "DataLoad" And pVal.BeforeAction = False Then
                        Dim oGrid As SAPbouiCOM.Grid

                        Dim sql As String = ""
                        Dim sqlCode As String = ""
                        Dim sqlDoc As String = ""
                        Dim oCallingForm As SAPbouiCOM.Form
                        oCallingForm = SboApplication.Forms.Item(Module_FormModuleHas.Item(pVal.FormUID))
                        Dim oDR() As DataRow '定义检查数据行
                        ' The three filters come from the picker's own fields and are trimmed; an
                        ' empty field adds no condition.
                        Dim PO As String = Trim(oForm.Items.Item("PO").Specific.string)
                        Dim ItemCode As String = Trim(oForm.Items.Item("ItemCode").Specific.string)
                        Dim OWORNO As String = Trim(oForm.Items.Item("OWORNO").Specific.string)
                        Dim DocType As String = Trim(oCallingForm.Items.Item("DocType").Specific.Selected.Value)
                        Dim sqlWOR As String = ""
                        ' For now, sql holds only a fragment of AND clauses. Single quotes are
                        ' doubled, so O'Brien becomes 'O''Brien' and stays one literal. Each
                        ' branch below overwrites sql with a full query and splices the fragment
                        ' in after t1.Status = 'R'.
                        If ItemCode <> "" Then
                            sql = sql & "  and  t1.ItemCode = '" & Replace(ItemCode, "'", "''") & "'"
                        End If
                        If PO <> "" Then
                            sql = sql & " and T1.U_NumAtCard= '" & Replace(PO, "'", "''") & "'  "
                        End If
                        If OWORNO <> "" Then
                            sql = sql & " and   T1.DocNum= '" & Replace(OWORNO, "'", "''") & "' "
                        End If
                        ' Uses the same @LOT switch as the Select query. The t0 subquery keeps
                        ' lines of @SJ_LHWO documents whose status is 'R' or null, with a
                        ' non-empty U_PrdEntry and U_IsPC 'N' or null. Orders must be released,
                        ' with no u_schdoc and u_WOType 'M' or 'S'. In the 'True' branch,
                        ' T3.U_RTType = 'A' in the WHERE drops orders without a matching routing
                        ' row. The query returns 排单单号 and 排单行号, which Select reads back as keys.
                        If DocType = "A" Then
                            sql = "   DECLARE @LOT AS Nvarchar(10)  " & vbLf &
                                    " SELECT @LOT =  CASE ISNULL(U_RTCtrl,'N') WHEN 'Y' THEN 'True' WHEN 'N' THEN 'FaLse'  ELSE U_RTCtrl END from [@SJ_MMSNSET] Where DocEntry = 1  " & vbLf &
                                    " Begin   " & vbLf &
                                    " IF @LOT = 'True'   " & vbLf &
                                    "                  select t1.DocNum 生产订单编号, " & vbLf &
                                    " 				       t0.U_PrdEntry 流程单号,  " & vbLf &
                                    " 					   t1.U_BOM BOM版本号,   " & vbLf &
                                    " 					   t1.ItemCode 产品代码,  " & vbLf &
                                    " 					   t2.ItemName 产品描述,     " & vbLf &
                                    " 					   t2.U_ItemGG 规格型号,     " & vbLf &
                                    " 					   isnull(t0.u_Qty,0) 生产数量,     " & vbLf &
                                    " 					   isnull(t1.U_Rout,'') 工艺,   " & vbLf &
                                    " 					   CONVERT(varchar(12),t1.PostDate,112) 订单日期, " & vbLf &
                                    " 					   CONVERT(varchar(12),t1.DueDate,112) 完成日期,    " & vbLf &
                                    " 					   isnull(t1.U_NumAtCard,'') 销售订单编号,  " & vbLf &
                                    " 					   isnull(t1.U_ORLN,'') 销售订单行号,       " & vbLf &
                                    " 				   isnull(t0.DocEntry,'') 排单单号,       " & vbLf &
                                    " 				   isnull(t0.LineId,'') 排单行号,       " & vbLf &
                                    " 					   isnull(t1.U_DTL010,'') 关键字明细,  " & vbLf &
                                    " 					   isnull(t1.U_ORNO,'')  " & MMS_INIT.sTitleKeyName & "  " & vbLf &
                                    "                 from   (select t1.u_WODoc ,t1.u_Qty,t1.u_PrdEntry,t0.DocEntry,t1.LineId    " & vbLf &
                                    "                           from [@SJ_LHWO] t0 " & vbLf &
                                    "                               inner join [@SJ_LHWO2] t1 on t0.docentry = t1.docentry " & vbLf &
                                    "                           where isnull(t0.u_Status,'R') = 'R'" & vbLf &
                                    "                           and isnull(t1.u_PrdEntry,'') <> ''" & vbLf &
                                    "                                and isnull(t1.u_IsPC,'N') = 'N'" & vbLf &
                                    "                           ) t0 " & vbLf &
                                    "                       inner join OWOR t1  on t0.u_WODoc = t1.docentry   " & vbLf &
                                    "                       left join OITM t2 on t1.ItemCode = t2.ItemCode   " & vbLf &
                                    " 						left join [@SJ_MMSROUM] t3 on t1.ItemCode = t3.U_ItemCode and isnull(t1.U_BOM,'') = isnull(t3.U_BOMVer,'') And  isnull(t1.U_BOM,'') <> ''   " & vbLf &
                                    "                 where  isnull(t1.u_schdoc,'') = '' AND T3.U_RTType = 'A'  " & vbLf &
                                    " 					   and isnull(t1.u_WOType,'Z') in ('M','S')   " & vbLf &
                                    " 					   and t1.Status = 'R'  " & sql & " order by t1.DocNum  " & vbLf &
                                    " ELSE   " & vbLf &
                                    "                  select t1.DocNum 生产订单编号, " & vbLf &
                                    " 				       t0.U_PrdEntry 流程单号," & vbLf &
                                    " 				       t3.U_BOMVer BOM版本号,   " & vbLf &
                                    " 				       t1.ItemCode 产品代码,  " & vbLf &
                                    " 					   t2.ItemName 产品描述,      " & vbLf &
                                    " 				   t2.U_ItemGG 规格型号,     " & vbLf &
                                    " 					   isnull(t0.u_Qty,0) 生产数量,      " & vbLf &
                                    " 					   isnull(t1.U_Rout,'') 工艺,   " & vbLf &
                                    " 					   CONVERT(varchar(12),t1.PostDate,112) 订单日期,  " & vbLf &
                                    " 					   CONVERT(varchar(12),t1.DueDate,112) 完成日期,   " & vbLf &
                                    " 					   isnull(t1.U_NumAtCard,'') 销售订单编号,  " & vbLf &
                                    " 					   isnull(t1.U_ORLN,'') 销售订单行号,      " & vbLf &
                                    " 				   isnull(t0.DocEntry,'') 排单单号,       " & vbLf &
                                    " 				   isnull(t0.LineId,'') 排单行号,       " & vbLf &
                                    " 					   isnull(t1.U_DTL010,'') 关键字明细,  " & vbLf &
                                    " 					   isnull(t1.U_ORNO,'')  " & MMS_INIT.sTitleKeyName & "  " & vbLf &
                                    "                  from     (select t1.u_WODoc ,t1.u_Qty,t1.u_PrdEntry,t0.DocEntry,t1.LineId    " & vbLf &
                                    "                             from [@SJ_LHWO] t0 " & vbLf &
                                    "                               inner join [@SJ_LHWO2] t1 on t0.docentry = t1.docentry " & vbLf &
                                    "                             where isnull(t0.u_Status,'R') = 'R'" & vbLf &
                                    "                               and isnull(t1.u_PrdEntry,'') <> ''" & vbLf &
                                    "                                and isnull(t1.u_IsPC,'N') = 'N'" & vbLf &
                                    "                           ) t0 " & vbLf &
                                    "                       inner join OWOR t1  on t0.u_WODoc = t1.docentry   " & vbLf &
                                    "                       left join OITM t2 on t1.ItemCode = t2.ItemCode   " & vbLf &
                                    " 						left join ( SELECT U_BOMVer,U_ItemCode,Code       " & vbLf &
                                    " 									FROM [@SJ_MMSROUM]        " & vbLf &
                                    " 									WHERE ISNuLL(U_BOMVer,'V1') = 'V1' AND U_BOMVer IS NOT NULL AND U_RTType = 'A'  ) T3 on t1.ItemCode = t3.U_ItemCode  " & vbLf &
                                    "                  where isnull(t1.u_schdoc,'') = ''   " & vbLf &
                                    " 					   and isnull(t1.u_WOType,'Z') in ('M','S')   " & vbLf &
                                    " 					   and t1.Status = 'R'  " & sql & " order by t1.DocNum  " & vbLf &
                                    " End   "
                        ElseIf DocType = "B" Then
                            ' Lists @SJ_MMSFAIH lines with U_HandType 'Z' and an empty U_Doc under
                            ' headers whose U_Status is 'Y'; a null status counts as 'P' and is
                            ' excluded. The filter fragment is not spliced in, so the three fields
                            ' do not narrow this list. Select reads only 不良品处理单号 and 不良品处理行号 back
                            ' from these rows.
                            sql = "  SELECT ISNULL(T0.U_WODoc,'') 生产订单编号, " & vbLf &
                                         "        ISNULL(T2.U_BOMCode,'') [BOM版本号], " & vbLf &
                                         "        ISNULL(T0.U_ItemCode,'') 产品代码, " & vbLf &
                                         "        ISNULL(T0.U_ItemName,'') 产品描述, " & vbLf &
                                         " 		 ISNULL(T3.U_ItemGG,'') 规格型号,  " & vbLf &
                                         "        ISNULL(T0.U_OPOrder,'') 返修工序, " & vbLf &
                                         "        ISNULL(T0.U_OPCode,'') 返修工序代码, " & vbLf &
                                         "        ISNULL(T0.U_OPName,'') 返修工序名称, " & vbLf &
                                         "        ISNULL(T1.U_HandQty,0) 返修数量, " & vbLf &
                                         "        ISNULL(T1.U_RTCode,'') 转入工艺代码, " & vbLf &
                                         "        ISNULL(T1.U_RTName,'') 转入工艺名称, " & vbLf &
                                         "        CONVERT(varchar(12),T0.U_SDate,112) 订单日期, " & vbLf &
                                         "        CONVERT(varchar(12),T0.U_EDate,112) 完成日期, " & vbLf &
                                         "        ISNULL(T0.U_SGDoc,'') 返修施工单, " & vbLf &
                                         "        ISNULL(T0.DocEntry,'') 不良品处理单号, " & vbLf &
                                         "        ISNULL(T1.LineID,'') 不良品处理行号, " & vbLf &
                                         "        ISNULL(T2.U_SalesDoc,'') [销售订单编号], " & vbLf &
                                         "        ISNULL(T2.U_SalesLine,'') [销售订单行号], " & vbLf &
                                         "        isnull(T0.U_ORNO,'') " & MMS_INIT.sTitleKeyName & " " & vbLf &
                                         " FROM [@SJ_MMSFAIH] T0  " & vbLf &
                                         "       LEFT JOIN [@SJ_MMSFAIH1] T1 ON T0.DocEntry = T1.DocEntry " & vbLf &
                                         "       LEFT JOIN [@SJ_MMSDSPH] T2 ON T0.U_SGDoc = T2.DocEntry " & vbLf &
                                         " 		LEFT JOIN OITM T3 ON T3.ItemCode = T0.U_ItemCode  " & vbLf &
                                         " WHERE T1.U_HandType = 'Z' AND T1.U_HandType IS NOT NULL AND ISNULL(U_Doc,'') = '' AND ISNULL(T0.U_Status,'P')='Y' order by T0.U_WODoc  "
                        ElseIf DocType = "C" Then
                            ' Type C keeps orders whose u_WOType is 'Z' or null and joins routing
                            ' rows on an exact U_BOM = U_BOMVer match. A routing row whose
                            ' U_Active is not 'Y' drops the order. An order with no routing row
                            ' stays, because null U_Active counts as 'Y'.
                            sql = " Select t1.DocNum 生产订单编号,   " & vbLf &
                                    " 		t0.U_PrdEntry 流程单号," & vbLf &
                                    "       T3.U_BOMVer BOM版本号,   " & vbLf &
                                    " 		T1.ItemCode 产品代码,  " & vbLf &
                                    " 		t2.ItemName 产品描述,    " & vbLf &
                                    " 		ISNULL(T2.U_ItemGG,'') 规格型号,  " & vbLf &
                                    " 		isnull(t0.u_Qty,0) 生产数量,    " & vbLf &
                                    " 		isnull(t1.U_Rout,'') 工艺,   " & vbLf &
                                    " 		CONVERT(varchar(12),T1.PostDate,112) 订单日期, " & vbLf &
                                    " 		CONVERT(varchar(12),T1.DueDate,112) 完成日期,   " & vbLf &
                                    " 		isnull(t1.U_NumAtCard,'') 销售订单编号,  " & vbLf &
                                    " 		isnull(t1.U_ORLN,'') 销售订单行号,     " & vbLf &
                                    " 				   isnull(t0.DocEntry,'') 排单单号,       " & vbLf &
                                    " 				   isnull(t0.LineId,'') 排单行号,       " & vbLf &
                                    " 		isnull(t1.U_DTL010,'') 关键字明细,  " & vbLf &
                                    " 		isnull(t1.U_ORNO,'')  " & MMS_INIT.sTitleKeyName & " " & vbLf &
                                    "From  (select t1.u_WODoc ,t1.u_Qty,t1.u_PrdEntry,t0.DocEntry,t1.LineId    " & vbLf &
                                    "       from [@SJ_LHWO] t0 " & vbLf &
                                    "           inner join [@SJ_LHWO2] t1 on t0.docentry = t1.docentry " & vbLf &
                                    "       where isnull(t0.u_Status,'R') = 'R'" & vbLf &
                                    "           and isnull(t1.u_PrdEntry,'') <> ''" & vbLf &
                                    "           and isnull(t1.u_IsPC,'N') = 'N'" & vbLf &
                                    "        ) t0 " & vbLf &
                                    "   inner join OWOR t1  on t0.u_WODoc = t1.docentry   " & vbLf &
                                    "   left join OITM t2 on T1.ItemCode = t2.ItemCode " & vbLf &
                                    "   left join [@SJ_MMSROUM] T3  on T1.ItemCode = t3.U_ItemCode and t1.U_BOM = t3.U_BOMVer " & vbLf &
                                    "Where  isnull(t1.u_schdoc,'') = '' and  isnull(t1.u_WOType,'Z') = 'Z' and T1.Status = 'R'  and isnull(t3.U_Active,'Y') = 'Y' " & sql & " order by t1.DocNum "
                        End If
                        ' The query runs once into a DataRow array only to test whether it returns
                        ' rows. When it does, the same text runs again through the form's data
                        ' table that backs the grid, so the grid columns take the query aliases.
                        oDR = PublicFun.Get_DataRow(sql, Connection, "")
                        If oDR.Length > 0 Then
                            oGrid = oForm.Items.Item("Grid").Specific
                            oForm.DataSources.DataTables.Item("DataTable")
                            oForm.DataSources.DataTables.Item(0).ExecuteQuery(sql)
                            oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            ' Gives the product code and order number columns link arrows of the
                            ' given object types. The link-pressed branch below reads these types
                            ' back to open the record.
                            oGrid.Columns.Item("产品代码").LinkedObjectType = "4"
                            oGrid.Columns.Item("生产订单编号").LinkedObjectType = "202"
                            '设置排序
                            For i = 0 To oGrid.Columns.Count - 1
                                oGrid.Columns.Item(i).TitleObject.Sortable = True
                            Next
                        Else
                            ' On an empty result, the grid is rebound and its table cleared, so
                            ' rows from an earlier load do not stay visible beside the message.
                            SboApplication.SetStatusBarMessage("无排程订单数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            oGrid = oForm.Items.Item("Grid").Specific
                            oForm.DataSources.DataTables.Item("DataTable")
                            oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            oGrid.DataTable.Clear()
                        End If

                    End If

                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    ' Runs before the close goes through. The ContainsKey test keeps the lookups
                    ' from failing when this UID has no entry. The calling form's entry in
                    ' Form_ModuleHas is removed first, because its key is read from
                    ' Module_FormModuleHas, which must still hold this UID.
                    If pVal.BeforeAction = True Then
                        If Module_FormModuleHas.ContainsKey(pVal.FormUID) Then
                            Form_ModuleHas.Remove(Module_FormModuleHas(pVal.FormUID).ToString)
                            Module_FormModuleHas.Remove(pVal.FormUID)
                        End If
                    End If
                ' The grid is fetched before the item is checked, so this branch needs the "Grid"
                ' item on every form that routes this event here.
                Case SAPbouiCOM.BoEventTypes.et_MATRIX_LINK_PRESSED
                    Dim oGrid As SAPbouiCOM.Grid
                    oGrid = oForm.Items.Item("Grid").Specific
                    If pVal.ItemUID = "Grid" And pVal.BeforeAction = False Then

                        Dim sType As String
                        Try
                            ' Passes the clicked column's linked object type and the cell value,
                            ' read through the DataTable row index so a sorted grid still gives
                            ' the right record. BubbleEvent and FormCount go to the helper, which
                            ' returns a type code.
                            sType = PublicFun.Open_ItemLinkedButton(SboApplication, Trim(oGrid.Columns.Item(pVal.ColUID).LinkedObjectType), Trim(oGrid.DataTable.GetValue(pVal.ColUID, oGrid.GetDataTableRowIndex(pVal.Row))), BubbleEvent, FormCount, Connection)
                            ' A "U" result bumps the shared FormCount; other results leave it
                            ' unchanged.
                            If sType = "U" Then
                                FormCount += 1
                            End If
                        Catch ex As Exception
                            ' A failure to open the linked record shows only the short message
                            ' here, instead of the full exception text the outer handler would
                            ' show.
                            SboApplication.SetStatusBarMessage(ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        End Try
                    End If
            End Select
        Catch ex As Exception
            ' Any other failure in the event, including exceptions rethrown from the matrix fill,
            ' shows the full exception text with medium duration and is not passed on.
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' Menu events reaching this form are ignored, and BubbleEvent is left as received.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
    End Sub

End Class
End Namespace
