' Handles events for a selector form that lists purchase-order lines with quantities still due on
' their arrival schedule, and copies the chosen lines into a matrix on another form. DataLoad
' builds a filtered query over OPOR/POR1 joined to the @SJ_ORDR/@SJ_ORDR1 schedule and shows the
' result in the Grid. Select turns the selected grid rows into arrival keys, queries those lines
' again with price, VAT and item details, and writes them into the @SJ_REPL1 data source of the
' linked form. The linked form's UID comes from GlobalObject.Module_FormModuleHas, keyed by this
' form's UID, so that entry must exist before Select is clicked; the form-close branch removes it.
' Errors from any branch are shown in the status bar.
Imports   SAPbouiCOM
Namespace MMS
Public Class SJ_OIGNL
    Inherits BaseForm
    ''' <summary>
    ''' Only reacts after the action for clicks, and before the action for form close, so the grid
    ''' and controls already hold the user's input when it runs.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        oForm = GlobalObject.SboApplication.Forms.Item(FormUID)
        Try
            Select Case pVal.EventType
                Case BoEventTypes.et_CLICK
                    If pVal.ItemUID = "Select" And pVal.BeforeAction = False Then
                        ' Each list starts with "(" and gets one comma-terminated entry per
                        ' selected row; the trailing comma is later swapped for ")".
                        Dim StrContOT As String = "("  '查询条件  
                        Dim StrContOD As String = "("  '查询条件  
                        Dim Grid1 As Grid = oForm.Items.Item("Grid").Specific
                        Dim oShipMatrix As Matrix
                        Dim RowsSel As SelectedRows = Grid1.Rows.SelectedRows
                        ' With no rows selected nothing is queried, and the selector stays open.
                        If RowsSel.Count > 0 Then
                            For i As Integer = 0 To RowsSel.Count - 1 Step 1
                                StrContOT &= "'" & Grid1.DataTable.GetValue("到货单号", Grid1.GetDataTableRowIndex(RowsSel.Item(i, BoOrderType.ot_SelectionOrder))) & "*" & Grid1.DataTable.GetValue("到货行号", Grid1.GetDataTableRowIndex(RowsSel.Item(i, BoOrderType.ot_SelectionOrder))) & "',"
                                StrContOD &= Grid1.DataTable.GetValue("采购单号", Grid1.GetDataTableRowIndex(RowsSel.Item(i, BoOrderType.ot_SelectionOrder))) & ","
                            Next
                            ' Drops the last comma and closes the list, e.g. "('15*2','15*3',"
                            ' becomes "('15*2','15*3')", ready for the IN clause.
                            StrContOT = Left(StrContOT, Len(StrContOT) - 1) + ")"
                            StrContOD = Left(StrContOD, Len(StrContOD) - 1) + ")"
                            Dim oFormShip As SAPbouiCOM.Form
                            ' Looks up the target form through the map keyed by this selector's
                            ' UID; if the key is absent, the lookup throws and the catch reports
                            ' it.
                            oFormShip = GlobalObject.SboApplication.Forms.Item(GlobalObject.Module_FormModuleHas.Item(pVal.FormUID))
                            ' Freezing stops the target form from redrawing for every inserted
                            ' row; the Finally below always unfreezes it, even when the query or a
                            ' SetValue throws.
                            oFormShip.Freeze(True)
                            Try
                            oShipMatrix = oFormShip.Items.Item("Mat1").Specific
                            ' The matrix and its data source are both emptied, so the result
                            ' replaces earlier lines instead of adding to them, and an empty
                            ' result leaves the matrix blank.
                            oShipMatrix.Clear()
                            Dim sql As String
                            ' Quantity and totals come from the arrival remainder (split quantity
                            ' minus generated quantity), not from the PO line, e.g. remainder 40
                            ' at price 2.5 gives LineTotal 100. Line-level UDFs for brand, spec
                            ' and model win over the item master, which wins over ''. The
                            ' schedule's U_LineID is reduced by one to meet POR1.LineNum, so
                            ' stored 3 matches LineNum 2. Rows are matched by rebuilding the same
                            ' "entry*line" string used in StrContOT.
                            sql = "SELECT T8.DHDocEntry,T8.DHLineId,T8.剩余数量,T8.分批数量," &
                                        "convert(nvarchar(10),T8.到货日期 ,112) 到货日期, T0.[DocEntry],T0.[DocNum],T0.[ObjType],T1.[LineNum],T1.[ItemCode]," &
                                        "[Dscription],T8.剩余数量  as Quantity,[Price] ,(T8.剩余数量 *t1.Price) as LineTotal,convert(nvarchar(10),[ShipDate],112) [ShipDate]," &
                                        "ISNULL(T1.U_SlpName,'') U_SlpName,T1.GPBefDisc as PriceAfVAT, (T8.剩余数量*T1.GPBefDisc) as DocTotalAT," &
                                        "t1.VatGroup as VatGroup,t6.Rate as Rate," & _
                                        "case when T1.U_ItmsGrpCod IS NULL then isnull(t2.U_PP,'') else T1.U_ItmsGrpCod end U_ItmsGrpCod," & _
                                        "case when T1.U_ItemGG IS NULL then isnull(t2.U_ItemGG,'') else T1.U_ItemGG end U_ItemGG," & _
                                        "case when T1.U_ItemXH IS NULL then isnull(t2.U_ItemXH,'') else T1.U_ItemXH end U_ItemXH," & _
                                        "ISNULL(T1.U_CPX,'') U_CPX,ISNULL(T1.U_PCS,'') U_PCS,ISNULL(T1.U_ZD,'') U_ZD,ISNULL(T1.U_TP,'') U_TP," _
                             & "t2.BuyUnitMsr,t2.U_PPCode,T3.U_BaseEntry,T3.U_BaseLine,T3.Qty,t1.WhsCode,t4.WhsName" & _
                     " FROM OPOR T0  INNER JOIN POR1 T1 ON T0.[DocEntry] = T1.[DocEntry] " & _
                                        "left join OITM t2 on t1.ItemCode=t2.ItemCode " & _
                                        " left join  owhs t4 on t1.WhsCode=t4.WhsCode" & _
                                        " left join OVTG t6 on T1.VatGroup=t6.code" & _
                                        " left join (select  A2.U_BaseEntry as U_BaseEntry,A2.U_BaseLine as U_BaseLine,sum(A2.U_Qty) as Qty from  [@SJ_REPL] A1 left join [@SJ_REPL1] A2 on A1.DocEntry=A2.DocEntry where A1.U_Status<>'O' group by  A2.U_BaseEntry,A2.U_BaseLine) " & _
                                        " T3 on T3.U_BaseEntry=T0.DocEntry and T3.U_BaseLine=T1.LineNum" & _
    "       left join (select  tt0.U_DocEntry 采购单号 ,tt0.U_LineID-1 采购行号,tt0.DocEntry DHDocEntry,tt1.LineId DHLineId ,isnull(tt0.U_Qty,0) 行数量,isnull(tt1.U_Qty,0) 分批数量,isnull(tt1.U_OKQty,0) 生成数量,isnull(tt1.U_Qty,0)-isnull(tt1.U_OKQty,0) 剩余数量,tt1.U_ShipDate 到货日期
                                        from [@SJ_ORDR] tt0 left join [@SJ_ORDR1] tt1 on tt0.DocEntry=tt1.DocEntry 
                                        where tt1.U_Qty>0) T8 on T8.采购单号=t1.DocEntry and t1.LineNum=T8.采购行号" & _
                                        " WHERE  t1.Quantity > isnull(t1.U_DelReqQty,0)   and cast(T8.DHDocEntry as nvarchar(20))+'*'+ cast(T8.DHLineId as nvarchar(20)) IN" & StrContOT
                            Dim oDatarows() As DataRow
                            oDatarows = PublicClass.PublicFun.Get_DataRow(sql, GlobalObject.Connection, "")
                            Dim oDBDataSource As DBDataSource
                            oDBDataSource = oFormShip.DataSources.DBDataSources.Item("@SJ_REPL1")
                            oDBDataSource.Clear()
                            Dim DocTotalAll As Double = 0.0
                            Dim DocTotalAllAT As Double = 0.0
                            If oDatarows.Length > 0 Then
                                For i As Integer = 0 To oDatarows.Length - 1 Step 1
                                    ' Records are inserted at index i in result order, so data
                                    ' source row i always corresponds to oDatarows(i).
                                    oDBDataSource.InsertRecord(i)
                                    oDBDataSource.SetValue("U_ItemCode", i, Trim(oDatarows(i).Item("ItemCode")))
                                    oDBDataSource.SetValue("U_ItemName", i, Trim(oDatarows(i).Item("Dscription")))
                                    oDBDataSource.SetValue("U_Qty", i, Trim(oDatarows(i).Item("剩余数量")))
                                    oDBDataSource.SetValue("U_Price", i, Trim(oDatarows(i).Item("Price")))
                                    oDBDataSource.SetValue("U_LineTotal", i, Trim(oDatarows(i).Item("LineTotal")))
                                    oDBDataSource.SetValue("U_PriceAfVAT", i, Trim(oDatarows(i).Item("PriceAfVAT")))
                                    oDBDataSource.SetValue("U_DocTotalAT", i, Trim(oDatarows(i).Item("DocTotalAT")))
                                    oDBDataSource.SetValue("U_VatGroup", i, Trim(oDatarows(i).Item("VatGroup")))
                                    oDBDataSource.SetValue("U_Rate", i, Trim(oDatarows(i).Item("Rate")))
                                    oDBDataSource.SetValue("U_DocDate", i, Trim(oDatarows(i).Item("ShipDate")))
                                    oDBDataSource.SetValue("U_CPX", i, Trim(oDatarows(i).Item("U_CPX")))
                                    oDBDataSource.SetValue("U_ItemGG", i, Trim(oDatarows(i).Item("U_ItemGG")))
                                    oDBDataSource.SetValue("U_ItemXH", i, Trim(oDatarows(i).Item("U_ItemXH")))
                                    oDBDataSource.SetValue("U_PCS", i, Trim(oDatarows(i).Item("U_PCS")))
                                    oDBDataSource.SetValue("U_KHBH", i, Trim(oDatarows(i).Item("U_ZD")))
                                    oDBDataSource.SetValue("U_KHMC", i, Trim(oDatarows(i).Item("U_TP")))
                                    oDBDataSource.SetValue("U_ItemPP", i, Trim(oDatarows(i).Item("U_ItmsGrpCod")))
                                    oDBDataSource.SetValue("U_ItemXH", i, Trim(oDatarows(i).Item("U_ItemXH")))
                                    oDBDataSource.SetValue("U_ItemGG", i, Trim(oDatarows(i).Item("U_ItemGG")))
                                    oDBDataSource.SetValue("U_WhsCode", i, Trim(oDatarows(i).Item("WhsCode")))
                                    oDBDataSource.SetValue("U_WhsName", i, Trim(oDatarows(i).Item("WhsName")))
                                    ' The unit is written as the fixed text "PCS", regardless of
                                    ' the item master's purchasing unit.
                                    oDBDataSource.SetValue("U_UNIT", i, "PCS")
                                    ' Base entry, number, line and object type point each new line
                                    ' back to its purchase order line, and the DH fields below
                                    ' point it to its arrival line.
                                    oDBDataSource.SetValue("U_BaseEntry", i, Trim(oDatarows(i).Item("DocEntry")))
                                    oDBDataSource.SetValue("U_BaseNum", i, Trim(oDatarows(i).Item("DocNum")))
                                    oDBDataSource.SetValue("U_BaseLine", i, Trim(oDatarows(i).Item("LineNum")))
                                    oDBDataSource.SetValue("U_BaseType", i, Trim(oDatarows(i).Item("ObjType")))
                                    '到货单信息
                                    oDBDataSource.SetValue("U_DHEntry", i, Trim(oDatarows(i).Item("DHDocEntry")))
                                    oDBDataSource.SetValue("U_DHLine", i, Trim(oDatarows(i).Item("DHLineId")))
                                    oDBDataSource.SetValue("U_ShipDate", i, Trim(oDatarows(i).Item("到货日期").ToString()))

                                    ' The running sums use the untrimmed numeric values from the
                                    ' query, so the totals equal the sum of the per-line LineTotal
                                    ' and DocTotalAT values written above.
                                    DocTotalAll += oDatarows(i).Item("LineTotal")
                                    DocTotalAllAT += oDatarows(i).Item("DocTotalAT")
                                Next
                                ' Totals are written only when rows came back; with an empty
                                ' result both fields keep their previous text.
                                oFormShip.Items.Item("DocTotal").Specific.string = DocTotalAll '合计
                                oFormShip.Items.Item("TotalAT").Specific.string = DocTotalAllAT '合计
                            End If
                            ' Copies the filled data source into the matrix; without it the
                            ' inserted records stay invisible.
                            oShipMatrix.LoadFromDataSource()
                            Finally
                            oFormShip.Freeze(False)
                            End Try
                            ' Closes the selector once the target matrix is filled; if any earlier
                            ' step throws, the catch reports it and the selector stays open.
                            oForm.Close()
                        End If
                    End If
                    ' Each non-empty filter field adds one AND condition; empty fields add
                    ' nothing, so with all fields blank every qualifying line is listed.
                    If pVal.ItemUID = "DataLoad" And pVal.BeforeAction = False Then
                        Dim strWhere As String = ""
                        Dim Cardcode As String = oForm.Items.Item("CardCode").Specific.string   '供应商编码
                        Dim U_DocEntry As String = oForm.Items.Item("Doc").Specific.string   '单号
                        Dim ItemXH As String = oForm.Items.Item("ItenXH").Specific.string   '物料型号
                        Dim ItemGG As String = oForm.Items.Item("ItenGG").Specific.string   '物料规格
                        Dim FrDate As String = oForm.Items.Item("FrDate").Specific.string   '开始日期
                        Dim TODate As String = oForm.Items.Item("ToDate").Specific.string   '结束日期
                        ' Single quotes in user input are doubled, so a value such as O'Neil stays
                        ' one literal inside the quoted SQL string.
                        If Cardcode <> "" Then strWhere &= " And [CardCode]= '" & Replace(Cardcode, "'", "''") & "'  "
                        If U_DocEntry <> "" Then strWhere &= " And  t1.[DocEntry]= '" & Replace(U_DocEntry, "'", "''") & "'  "
                        If ItemXH <> "" Then strWhere &= " And  t2.U_ItemXH like'%" & Replace(ItemXH, "'", "''") & "%'  " '物料型号
                        If ItemGG <> "" Then strWhere &= " And  t2.U_ItemGG like'%" & Replace(ItemGG, "'", "''") & "%'  " '物料规格
                        ' Dates are compared as text against the arrival date column, so the
                        ' entered values must use the same format as that column for the range to
                        ' work.
                        If FrDate <> "" Then strWhere &= " and  t4.到货日期 >= '" & Replace(FrDate, "'", "''") & "'  "
                        If TODate <> "" Then strWhere &= " and  t4.到货日期 <='" & Replace(TODate, "'", "''") & "'  "
                        ' Lists lines of open, not cancelled purchase orders that still have
                        ' undelivered quantity and an arrival line with remaining quantity above
                        ' zero. The column aliases here are the names the Select branch reads back
                        ' from the grid, so renaming them breaks Select.
                        Dim sql As String = " SELECT   
                                    t4.到货单号,
                                    t4.到货行号,
                                    t4.分批数量,
                                    t4.生成数量,
                                    t4.剩余数量,
                                    t4.到货日期,
                                    采购单号,t2.LineNum 采购行号,
                                    t1.U_ODocEntry 旧订单编号, t1.[DocEntry],t1.[CardCode] 供应商代码,t1.[CardName] 供应商名称,t1.[DocDate] 过账日期,[DocDueDate] 交货日期,t1.[TaxDate] 单据日期 
                                                                     ,t2.ItemCode 物料编号 ,t2.Quantity - isnull(t2.U_DelReqQty,0) 数量,t2.U_ItemGG 物料规格,t2.U_ItemXH 物料型号,t2.U_ItmsGrpCod 品牌,t2.WhsCode 仓库 ,t3.WhsName 仓库名称,T2.U_SlpName 业务员
                                                                     FROM OPOR t1 left join POR1 t2 on t1.DocEntry=t2.DocEntry  
																	 left join  owhs t3 on t2.WhsCode=t3.WhsCode 
																	 left join (select  tt0.U_DocEntry 采购单号 ,tt0.U_LineID-1 采购行号,tt0.DocEntry 到货单号,tt1.LineId 到货行号 ,isnull(tt0.U_Qty,0) 行数量,isnull(tt1.U_Qty,0) 分批数量,isnull(tt1.U_OKQty,0) 生成数量,isnull(tt1.U_Qty,0)-isnull(tt1.U_OKQty,0) 剩余数量,tt1.U_ShipDate 到货日期
                                    from [@SJ_ORDR] tt0 left join [@SJ_ORDR1] tt1 on tt0.DocEntry=tt1.DocEntry 
                                    where tt1.U_Qty>0) t4 on t4.采购单号=t2.DocEntry and t2.LineNum=t4.采购行号
								 where  t1.CANCELED<>'Y'  and  t1.DocStatus<>'C' 
                                 and t2.Quantity > isnull(t2.U_DelReqQty,0)
								 and isnull(t4.剩余数量,0)>0
" & strWhere
                        Dim oDatarows() As DataRow
                        oDatarows = PublicClass.PublicFun.Get_DataRow(sql, GlobalObject.Connection, "")
                        ' The query runs once here only to test for rows; the grid's data table
                        ' then runs the same SQL itself.
                        If oDatarows.Length > 0 Then
                            oForm.Freeze(True)
                            Dim oGrid As Grid
                            Dim oDTSource As DataTable
                            oGrid = oForm.Items.Item("Grid").Specific
                            oDTSource = oForm.DataSources.DataTables.Item("DataTable")
                            oForm.DataSources.DataTables.Item(0).ExecuteQuery(sql)
                            oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            ' Makes the purchase-order number column a link to business object
                            ' type 22, so the user can open the document from the grid.
                            oGrid.Columns.Item("采购单号").LinkedObjectType = "22"
                            For iCol As Integer = 0 To oGrid.Columns.Count - 1 Step 1
                                oGrid.Columns.Item(iCol).TitleObject.Sortable = True
                            Next
                            oForm.Freeze(False)
                        Else
                            ' On an empty result the user gets a short status message, and the
                            ' grid's table is cleared so old rows do not stay visible.
                            GlobalObject.SboApplication.SetStatusBarMessage("无查询数据!", BoMessageTime.bmt_Short, False)
                            Dim oGrid As Grid
                            oGrid = oForm.Items.Item("Grid").Specific
                            oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            oGrid.DataTable.Clear()
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    ' Runs before the form closes while pVal.FormUID is still valid; the target
                    ' UID is read from Module_FormModuleHas before that entry is removed, because
                    ' removing it first would lose the key for Form_ModuleHas.
                    If pVal.BeforeAction Then
                        If GlobalObject.Module_FormModuleHas.ContainsKey(pVal.FormUID) Then
                            GlobalObject.Form_ModuleHas.Remove(GlobalObject.Module_FormModuleHas.Item(pVal.FormUID).ToString)
                            GlobalObject.Module_FormModuleHas.Remove(pVal.FormUID)
                        End If
                    End If
            End Select
        Catch ex As Exception
            ' Shows the full exception text as an error in the status bar; the event still
            ' bubbles, since BubbleEvent is never changed.
            GlobalObject.SboApplication.SetStatusBarMessage(ex.ToString, BoMessageTime.bmt_Medium, True)
        End Try
    End Sub
End Class
End Namespace
