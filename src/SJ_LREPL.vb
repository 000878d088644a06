' Handles the events of a selection form that lists purchase-order lines with remaining
' split-arrival quantity and copies the chosen lines into a parent form's matrix. A DataLoad click
' builds optional filters from the header fields, queries OPOR/POR1 joined with the [@SJ_ORDR]
' split tables, and binds the result to the grid. A Select click reads the selected grid rows,
' re-queries those arrival lines by a "DocEntry*LineId" key, fills the parent's @SJ_REPL1 data
' source and totals, then closes this form. The parent is found through
' GlobalObject.Module_FormModuleHas, keyed by this form's UID, and the close handler removes that
' entry and its Form_ModuleHas partner.
Namespace MMS
Public Class SJ_LREPL
    Inherits BaseForm
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        ' The form is resolved before the Try, so a failure here is not reported through the
        ' status-bar handler at the end.
        oForm = GlobalObject.SboApplication.Forms.Item(FormUID)
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    ' Runs only in the after-action phase, so it works on the selection as it
                    ' stands once the click has been processed.
                    If pVal.ItemUID = "Select" And pVal.BeforeAction = False Then
                        ' strXH becomes a quoted SQL IN list such as ('12*3','12*4'), and strDoc
                        ' becomes an unquoted list of purchase order numbers.
                        Dim strXH As String = "("
                        Dim strDoc As String = "("
                        Dim oGrid1 As SAPbouiCOM.Grid
                        Dim oRows As SAPbouiCOM.SelectedRows
                        oGrid1 = oForm.Items.Item("Grid").Specific
                        oRows = oGrid1.Rows.SelectedRows
                        If oRows.Count > 0 Then
                            For intRow As Integer = 0 To oRows.Count - 1
                                strXH = strXH & "'" & oGrid1.DataTable.GetValue("到货单号", oGrid1.GetDataTableRowIndex(oRows.Item(intRow, SAPbouiCOM.BoOrderType.ot_SelectionOrder))) & "*" & oGrid1.DataTable.GetValue("到货行号", oGrid1.GetDataTableRowIndex(oRows.Item(intRow, SAPbouiCOM.BoOrderType.ot_SelectionOrder))) & "',"
                                strDoc = strDoc & oGrid1.DataTable.GetValue("采购单号", oGrid1.GetDataTableRowIndex(oRows.Item(intRow, SAPbouiCOM.BoOrderType.ot_SelectionOrder))) & ","
                            Next
                            ' Drops the trailing comma and closes the list, turning
                            ' "('12*3','12*4'," into "('12*3','12*4')". It is reached only with at
                            ' least one selected row, so the list is never "()".
                            strXH = Left(strXH, Len(strXH) - 1) & ")"
                            strDoc = Left(strDoc, Len(strDoc) - 1) & ")"

                            Dim oParentForm As SAPbouiCOM.Form
                            oParentForm = GlobalObject.SboApplication.Forms.Item(GlobalObject.Module_FormModuleHas(pVal.FormUID))
                            ' Freezing stops redraws while the matrix and data source are rebuilt,
                            ' and the Finally unfreezes the parent even when the query or the fill
                            ' throws.
                            oParentForm.Freeze(True)
                            Try

                            Dim oMatrix As SAPbouiCOM.Matrix
                            oMatrix = oParentForm.Items.Item("Mat1").Specific
                            ' Clearing here and the data source below means the selected lines
                            ' replace the parent's existing lines instead of being appended.
                            oMatrix.Clear()

                            ' T8 gives each arrival split's remaining quantity as U_Qty minus
                            ' U_OKQty. Quantity, LineTotal and DocTotalAT are computed from that
                            ' remaining quantity, not the PO line quantity, so a remaining 10 at
                            ' Price 2.5 gives LineTotal 25. Only PO lines with Quantity above
                            ' U_DelReqQty and a key in strXH are returned.
                            Dim strSQL As String = "SELECT T8.DHDocEntry,T8.DHLineId,T8.剩余数量,T8.分批数量,convert(nvarchar(10),T8.到货日期 ,112) 到货日期, T0.[DocEntry],T0.[DocNum],T0.[ObjType],T1.[LineNum],T1.[ItemCode],[Dscription],T8.剩余数量  as Quantity,[Price] ,(T8.剩余数量 *t1.Price) as LineTotal,convert(nvarchar(10),[ShipDate],112) [ShipDate],ISNULL(T1.U_SlpName,'') U_SlpName,
                                        T1.GPBefDisc as PriceAfVAT, (T8.剩余数量*T1.GPBefDisc) as DocTotalAT,t1.VatGroup as VatGroup,t6.Rate as Rate,
                                        case when T1.U_ItmsGrpCod IS NULL then isnull(t2.U_PP,'') else T1.U_ItmsGrpCod end U_ItmsGrpCod,
										case when T1.U_ItemGG IS NULL then isnull(t2.U_ItemGG,'') else T1.U_ItemGG end U_ItemGG,
										--case when T1.U_ItemXH IS NULL then isnull(t2.U_ItemXH,'') else T1.U_ItemXH end U_ItemXH,
                                        ISNULL(T1.U_CPX,'') U_CPX,ISNULL(T1.U_PCS,'') U_PCS,ISNULL(T1.U_ZD,'') U_ZD,ISNULL(T1.U_TP,'') U_TP
                                        ,t2.BuyUnitMsr,t2.U_PPCode,T3.U_BaseEntry,T3.U_BaseLine,T3.Qty,t1.WhsCode,t4.WhsName
										FROM OPOR T0  INNER JOIN POR1 T1 ON T0.[DocEntry] = T1.[DocEntry] 
										left join OITM t2 on t1.ItemCode=t2.ItemCode 
                                         left join  owhs t4 on t1.WhsCode=t4.WhsCode
                                         left join OVTG t6 on T1.VatGroup=t6.code
										left join (select  A2.U_BaseEntry as U_BaseEntry,A2.U_BaseLine as U_BaseLine,sum(A2.U_Qty) as Qty from  [@SJ_REPL] A1 left join [@SJ_REPL1] A2 on A1.DocEntry=A2.DocEntry where A1.U_Status<>'O' group by  A2.U_BaseEntry,A2.U_BaseLine)  T3 on T3.U_BaseEntry=T0.DocEntry and T3.U_BaseLine=T1.LineNum
									    left join (select  tt0.U_DocEntry 采购单号 ,tt0.U_LineID 采购行号,tt0.DocEntry DHDocEntry,tt1.LineId DHLineId ,isnull(tt0.U_Qty,0) 行数量,isnull(tt1.U_Qty,0) 分批数量,isnull(tt1.U_OKQty,0) 生成数量,isnull(tt1.U_Qty,0)-isnull(tt1.U_OKQty,0) 剩余数量,tt1.U_ShipDate 到货日期
                                        from [@SJ_ORDR] tt0 left join [@SJ_ORDR1] tt1 on tt0.DocEntry=tt1.DocEntry 
                                        where tt1.U_Qty>0) T8 on T8.采购单号=t1.DocEntry and t1.U_LineNum=T8.采购行号
										WHERE  t1.Quantity > isnull(t1.U_DelReqQty,0)   and cast(T8.DHDocEntry as nvarchar(20))+'*'+ cast(T8.DHLineId as nvarchar(20)) IN" & strXH
                            Dim oRow() As DataRow
                            ' The rows come back as a DataRow array, and its Length decides
                            ' whether anything is written to the parent.
                            oRow = PublicClass.PublicFun.Get_DataRow(strSQL, GlobalObject.Connection, "")

                            Dim oDBSource As SAPbouiCOM.DBDataSource
                            oDBSource = oParentForm.DataSources.DBDataSources.Item("@SJ_REPL1")
                            oDBSource.Clear()

                            Dim DocTotal As Double = 0
                            Dim DocTotalAT As Double = 0
                            If oRow.Length > 0 Then
                                For i As Integer = 0 To oRow.Length - 1
                                    ' Because the source was just cleared, inserting at i adds
                                    ' records in query order. Each value goes through Trim, which
                                    ' turns the field into the string SetValue expects.
                                    oDBSource.InsertRecord(i)
                                    oDBSource.SetValue("U_ItemCode", i, Trim(oRow(i).Item("ItemCode")))
                                    oDBSource.SetValue("U_ItemName", i, Trim(oRow(i).Item("Dscription")))
                                    oDBSource.SetValue("U_PlQty", i, Trim(oRow(i).Item("剩余数量")))
                                    oDBSource.SetValue("U_Price", i, Trim(oRow(i).Item("Price")))
                                    oDBSource.SetValue("U_LineTotal", i, Trim(oRow(i).Item("LineTotal")))
                                    oDBSource.SetValue("U_PriceAfVAT", i, Trim(oRow(i).Item("PriceAfVAT")))
                                    oDBSource.SetValue("U_DocTotalAT", i, Trim(oRow(i).Item("DocTotalAT")))
                                    oDBSource.SetValue("U_VatGroup", i, Trim(oRow(i).Item("VatGroup")))
                                    oDBSource.SetValue("U_Rate", i, Trim(oRow(i).Item("Rate")))
                                    oDBSource.SetValue("U_DocDate", i, Trim(oRow(i).Item("ShipDate")))
                                    oDBSource.SetValue("U_CPX", i, Trim(oRow(i).Item("U_CPX")))
                                    oDBSource.SetValue("U_ItemGG", i, Trim(oRow(i).Item("U_ItemGG")))
                                    oDBSource.SetValue("U_PCS", i, Trim(oRow(i).Item("BuyUnitMsr")))
                                    oDBSource.SetValue("U_KHBH", i, Trim(oRow(i).Item("U_ZD")))
                                    oDBSource.SetValue("U_KHMC", i, Trim(oRow(i).Item("U_TP")))
                                    oDBSource.SetValue("U_ItemPP", i, Trim(oRow(i).Item("U_ItmsGrpCod")))
                                    oDBSource.SetValue("U_ItemGG", i, Trim(oRow(i).Item("U_ItemGG")))
                                    oDBSource.SetValue("U_WhsCode", i, Trim(oRow(i).Item("WhsCode")))
                                    oDBSource.SetValue("U_WhsName", i, Trim(oRow(i).Item("WhsName")))
                                    ' The unit column always gets the literal "PCS", while the
                                    ' item's purchasing unit goes to U_PCS above.
                                    oDBSource.SetValue("U_UNIT", i, "PCS")
                                    oDBSource.SetValue("U_BaseEntry", i, Trim(oRow(i).Item("DocEntry")))
                                    oDBSource.SetValue("U_BaseNum", i, Trim(oRow(i).Item("DocNum")))
                                    oDBSource.SetValue("U_BaseLine", i, Trim(oRow(i).Item("LineNum")))
                                    oDBSource.SetValue("U_BaseType", i, Trim(oRow(i).Item("ObjType")))
                                    oDBSource.SetValue("U_DHEntry", i, Trim(oRow(i).Item("DHDocEntry")))
                                    oDBSource.SetValue("U_DHLine", i, Trim(oRow(i).Item("DHLineId")))
                                    oDBSource.SetValue("U_ShipDate", i, Trim(oRow(i).Item("到货日期")))
                                    ' The totals add the numeric columns directly: LineTotal is
                                    ' quantity times Price, and DocTotalAT uses the gross price
                                    ' GPBefDisc. Lines of 25 and 40 give DocTotal 65.
                                    DocTotal = DocTotal + oRow(i).Item("LineTotal")
                                    DocTotalAT = DocTotalAT + oRow(i).Item("DocTotalAT")
                                Next
                                ' The totals are written only when rows were returned. With no
                                ' rows, the header totals keep their earlier values while the
                                ' matrix is emptied.
                                oParentForm.Items.Item("DocTotal").Specific.string = DocTotal
                                oParentForm.Items.Item("TotalAT").Specific.string = DocTotalAT
                            End If
                            ' Loading from the cleared or refilled data source leaves the matrix
                            ' empty when the query found nothing.
                            oMatrix.LoadFromDataSource()
                            Finally
                                oParentForm.Freeze(False)
                            End Try
                            ' Closing raises the form-close event handled below, which drops the
                            ' parent mapping for this form.
                            oForm.Close()
                        End If
                    End If
                    ' Each non-empty header field adds an AND clause to the fixed WHERE. Its
                    ' single quotes are doubled before it is placed inside a string literal.
                    If pVal.ItemUID = "DataLoad" And pVal.BeforeAction = False Then
                        Dim strWhere As String = ""
                        Dim CardCode As String = oForm.Items.Item("CardCode").Specific.string
                        Dim Doc As String = oForm.Items.Item("Doc").Specific.string
                        ' Both the ItenXH and ItenGG fields are matched as substrings of
                        ' t2.U_ItemGG with LIKE '%…%'.
                        Dim ItemXH As String = oForm.Items.Item("ItenXH").Specific.string
                        Dim ItemGG As String = oForm.Items.Item("ItenGG").Specific.string
                        Dim FrDate As String = oForm.Items.Item("FrDate").Specific.string
                        Dim ToDate As String = oForm.Items.Item("ToDate").Specific.string
                        If CardCode <> "" Then
                            strWhere = strWhere & " And [CardCode]= '" & Replace(CardCode, "'", "''") & "'  "
                        End If
                        If Doc <> "" Then
                            strWhere = strWhere & " And  t1.[DocEntry]= '" & Replace(Doc, "'", "''") & "'  "
                        End If
                        If ItemXH <> "" Then
                            strWhere = strWhere & " And  t2.U_ItemGG like'%" & Replace(ItemXH, "'", "''") & "%'  "
                        End If
                        If ItemGG <> "" Then
                            strWhere = strWhere & " And  t2.U_ItemGG like'%" & Replace(ItemGG, "'", "''") & "%'  "
                        End If
                        If FrDate <> "" Then
                            ' The date bounds are compared with t4.到货日期 using the text exactly as
                            ' read from the fields.
                            strWhere = strWhere & " and  t4.到货日期 >= '" & Replace(FrDate, "'", "''") & "'  "
                        End If
                        If ToDate <> "" Then
                            strWhere = strWhere & " and  t4.到货日期 <='" & Replace(ToDate, "'", "''") & "'  "
                        End If
                        ' Lists one row per PO line and arrival split that has remaining quantity
                        ' above zero, leaving out cancelled and closed orders. Select reads the
                        ' aliases 到货单号, 到货行号 and 采购单号, so renaming them breaks Select.
                        Dim strSql = " SELECT   
                                    t4.到货单号,
                                    t4.到货行号,
                                    t4.分批数量,
                                    t4.生成数量,
                                    t4.剩余数量,
                                    t4.到货日期,
                                    采购单号,t2.LineNum 采购行号,
                                    t1.U_ODocEntry 旧订单编号, t1.[DocEntry],t1.[CardCode] 供应商代码,t1.[CardName] 供应商名称,t1.[DocDate] 过账日期,[DocDueDate] 交货日期,t1.[TaxDate] 单据日期 
                                    ,t2.ItemCode 物料编号 ,t2.Quantity - isnull(t2.U_DelReqQty,0) 数量,t2.U_ItemGG 物料规格型号,t2.U_ItmsGrpCod 品牌,t2.WhsCode 仓库 ,t3.WhsName 仓库名称,T2.U_SlpName 业务员
                                    FROM OPOR t1 left join POR1 t2 on t1.DocEntry=t2.DocEntry  
								    left join  owhs t3 on t2.WhsCode=t3.WhsCode 
								    left join (select  tt0.U_DocEntry 采购单号 ,tt0.U_LineID 采购行号,tt0.DocEntry 到货单号,tt1.LineId 到货行号 ,isnull(tt0.U_Qty,0) 行数量,isnull(tt1.U_Qty,0) 分批数量,isnull(tt1.U_OKQty,0) 生成数量,isnull(tt1.U_Qty,0)-isnull(tt1.U_OKQty,0) 剩余数量,tt1.U_ShipDate 到货日期
                                    from [@SJ_ORDR] tt0 left join [@SJ_ORDR1] tt1 on tt0.DocEntry=tt1.DocEntry 
                                    where tt1.U_Qty>0) t4 on t4.采购单号=t2.DocEntry and t2.U_LineNum=t4.采购行号
								 where  t1.CANCELED<>'Y'  and  t1.DocStatus<>'C' 
                                 and t2.Quantity > isnull(t2.U_DelReqQty,0)
								 and isnull(t4.剩余数量,0)>0
" & strWhere
                        Dim oRow() As DataRow
                        ' This run only checks for rows. The grid's data table executes the same
                        ' SQL again to fill itself.
                        oRow = PublicClass.PublicFun.Get_DataRow(strSql, GlobalObject.Connection, "")
                        If oRow.Length > 0 Then
                            oForm.Freeze(True)
                            Dim oGrid As SAPbouiCOM.Grid
                            oGrid = oForm.Items.Item("Grid").Specific()
                            Dim dbData As SAPbouiCOM.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            ' Item(0) is taken to be the same "DataTable" that is bound to the
                            ' grid on the next line.
                            oForm.DataSources.DataTables.Item(0).ExecuteQuery(strSql)
                            oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            ' Object type 22 is the purchase order, so 采购单号 shows a link arrow
                            ' that opens the order.
                            CObj(oGrid.Columns.Item("采购单号")).LinkedObjectType = "22"
                            ' Every column is made sortable, which is why Select maps grid rows
                            ' back to data table rows.
                            For intRows As Integer = 0 To oGrid.Columns.Count - 1
                                oGrid.Columns.Item(intRows).TitleObject.Sortable = True
                            Next
                            oForm.Freeze(False)
                        Else
                            ' With no rows, the grid is cleared so that results from an earlier
                            ' load can no longer be selected.
                            GlobalObject.SboApplication.SetStatusBarMessage("无查询数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            Dim oGrid As SAPbouiCOM.Grid
                            oGrid = oForm.Items.Item("Grid").Specific()
                            oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            oGrid.DataTable.Clear()
                        End If
                    End If

                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    ' Before the form closes, both mapping entries are removed: the one keyed by
                    ' this form's UID and the Form_ModuleHas entry keyed by the parent UID it
                    ' pointed to.
                    If pVal.BeforeAction Then
                        If GlobalObject.Module_FormModuleHas.ContainsKey(pVal.FormUID) Then
                            GlobalObject.Form_ModuleHas.Remove(GlobalObject.Module_FormModuleHas(pVal.FormUID).ToString())
                            GlobalObject.Module_FormModuleHas.Remove(pVal.FormUID)
                        End If

                    End If
            End Select
        Catch ex As Exception
            ' Any exception in the handler is shown in full as an error in the status bar.
            ' BubbleEvent is left unchanged, so the event still continues.
            GlobalObject.SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

End Class
End Namespace
