' Lets the user pick split-delivery lines from a grid and copies the matching open purchase order
' lines into a matrix on another form. A click on DataLoad runs a search, filtered by the form's
' search fields, for open purchase order lines that still have a remaining split quantity, and
' shows the results in the Grid. A click on Select turns the selected grid rows into "entry*line"
' keys and queries those lines again. It then writes them into the @SJ_REPL1 data source of the
' paired target form and closes this form. The pairing lives in GlobalObject.Module_FormModuleHas
' and Form_ModuleHas, which the close handler removes, so the target must be looked up before
' closing.
Namespace MMS
''' <summary>
''' Chooser form driven entirely through ItemEvent; it keeps no fields of its own and reaches its
''' target form only through GlobalObject.
''' </summary>
Public Class SJ_OINCL
    Inherits BaseForm

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Clicks are handled after the action and the close before it. Any exception is shown in the
    ''' status bar as an error and is not rethrown, and BubbleEvent is never changed.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = GlobalObject.SboApplication.Forms.Item(FormUID)
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    ' When no grid row is selected nothing happens: the target form is untouched
                    ' and this form stays open.
                    If pVal.ItemUID = "Select" And pVal.BeforeAction = False Then
                        Dim strSQL As String
                        Dim strValue As String = "("
                        Dim strBaseEntry As String = "("
                        Dim oMat As SAPbouiCOM.Matrix
                        Dim i As Integer
                        Dim odtSource As DataRow()

                        Dim oGrid As SAPbouiCOM.Grid = oForm.Items.Item("Grid").Specific
                        Dim oRows As SAPbouiCOM.SelectedRows = oGrid.Rows.SelectedRows

                        If oRows.Count > 0 Then

                            For i = 0 To oRows.Count - 1

                                ' Each selected row adds a quoted key of arrival document and line
                                ' joined by '*', e.g. rows (12,1) and (12,3) give ('12*1','12*3',.
                                ' The text must match the cast-and-concatenate expression in the
                                ' query's WHERE exactly. GetDataTableRowIndex maps each grid row
                                ' back to its DataTable row, so a sorted grid still reads the
                                ' right values.
                                strValue = strValue & "'" & oGrid.DataTable.GetValue("到货单号", oGrid.GetDataTableRowIndex(oRows.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder))) & "*" & oGrid.DataTable.GetValue("到货行号", oGrid.GetDataTableRowIndex(oRows.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder))) & "',"
                                strBaseEntry = strBaseEntry & oGrid.DataTable.GetValue("采购单号", oGrid.GetDataTableRowIndex(oRows.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder))) & ","
                            Next

                            ' Drops the trailing comma and closes the list, e.g. ('12*1','12*3').
                            ' The loop above ran at least once, so there is always a comma to
                            ' drop.
                            strValue = Left(strValue, Len(strValue) - 1) & ")"
                            strBaseEntry = Left(strBaseEntry, Len(strBaseEntry) - 1) & ")"


                            ' Looks up the target form UID stored for this chooser. This must run
                            ' before oForm.Close, because the close handler removes this entry.
                            Dim oTarget As SAPbouiCOM.Form = GlobalObject.SboApplication.Forms.Item(GlobalObject.Module_FormModuleHas(pVal.FormUID))
                            ' Freezing avoids redraws while the matrix is rebuilt. The Finally
                            ' unfreezes even if the query or a SetValue throws; in that case this
                            ' form is not closed and the error reaches the outer Catch.
                            oTarget.Freeze(True)
                            Try
                            oMat = oTarget.Items.Item("Mat1").Specific
                            ' Clearing the matrix here and the data source below makes the
                            ' selection replace any lines already on the target instead of adding
                            ' to them.
                            oMat.Clear()

                            ' Quantities come from the T8 split subquery, where 剩余数量 is U_Qty
                            ' minus U_OKQty of the arrival line. POR1 is matched on LineNum =
                            ' U_LineID - 1, so U_LineID 1 pairs with LineNum 0. Amounts use the
                            ' remaining quantity: U_Qty 10 with U_OKQty 4 leaves 6, and at Price
                            ' 2.5 LineTotal is 15. A key whose order line is no longer above
                            ' U_DelReqQty returns no row.
                            strSQL = "SELECT T8.DHDocEntry,T8.DHLineId,T8.剩余数量,T8.分批数量,convert(nvarchar(10),T8.到货日期 ,112) 到货日期, T0.[DocEntry],T0.[DocNum],T0.[ObjType],T1.[LineNum],T1.[ItemCode],[Dscription],T8.剩余数量  as Quantity,[Price] ,(T8.剩余数量 *t1.Price) as LineTotal,convert(nvarchar(10),[ShipDate],112) [ShipDate],ISNULL(T1.U_SlpName,'') U_SlpName,
                                        T1.GPBefDisc as PriceAfVAT, (T8.剩余数量*T1.GPBefDisc) as DocTotalAT,t1.VatGroup as VatGroup,t6.Rate as Rate,
                                        case when T1.U_ItmsGrpCod IS NULL then isnull(t2.U_PP,'') else T1.U_ItmsGrpCod end U_ItmsGrpCod,
										case when T1.U_ItemGG IS NULL then isnull(t2.U_ItemGG,'') else T1.U_ItemGG end U_ItemGG,
										case when T1.U_ItemXH IS NULL then isnull(t2.U_ItemXH,'') else T1.U_ItemXH end U_ItemXH,
                                        ISNULL(T1.U_CPX,'') U_CPX,ISNULL(T1.U_PCS,'') U_PCS,ISNULL(T1.U_ZD,'') U_ZD,ISNULL(T1.U_TP,'') U_TP
                                        ,t2.BuyUnitMsr,t2.U_PPCode,T3.U_BaseEntry,T3.U_BaseLine,T3.Qty,t1.WhsCode,t4.WhsName
										FROM OPOR T0  INNER JOIN POR1 T1 ON T0.[DocEntry] = T1.[DocEntry] 
										left join OITM t2 on t1.ItemCode=t2.ItemCode 
                                         left join  owhs t4 on t1.WhsCode=t4.WhsCode
                                         left join OVTG t6 on T1.VatGroup=t6.code
										left join (select  A2.U_BaseEntry as U_BaseEntry,A2.U_BaseLine as U_BaseLine,sum(A2.U_Qty) as Qty from  [@SJ_REPL] A1 left join [@SJ_REPL1] A2 on A1.DocEntry=A2.DocEntry where A1.U_Status<>'O' group by  A2.U_BaseEntry,A2.U_BaseLine)  T3 on T3.U_BaseEntry=T0.DocEntry and T3.U_BaseLine=T1.LineNum
									    left join (select  tt0.U_DocEntry 采购单号 ,tt0.U_LineID-1 采购行号,tt0.DocEntry DHDocEntry,tt1.LineId DHLineId ,isnull(tt0.U_Qty,0) 行数量,isnull(tt1.U_Qty,0) 分批数量,isnull(tt1.U_OKQty,0) 生成数量,isnull(tt1.U_Qty,0)-isnull(tt1.U_OKQty,0) 剩余数量,tt1.U_ShipDate 到货日期
                                        from [@SJ_ORDR] tt0 left join [@SJ_ORDR1] tt1 on tt0.DocEntry=tt1.DocEntry 
                                        where tt1.U_Qty>0) T8 on T8.采购单号=t1.DocEntry and t1.LineNum=T8.采购行号
										WHERE  t1.Quantity > isnull(t1.U_DelReqQty,0)   and cast(T8.DHDocEntry as nvarchar(20))+'*'+ cast(T8.DHLineId as nvarchar(20)) IN" & strValue

                            odtSource = PublicClass.PublicFun.Get_DataRow(strSQL, GlobalObject.Connection, "")

                            Dim oDBDataSource As SAPbouiCOM.DBDataSource = oTarget.DataSources.DBDataSources.Item("@SJ_REPL1")
                            ' Starts from an empty data source so the index i passed to
                            ' InsertRecord and SetValue counts from 0 in step with odtSource.
                            oDBDataSource.Clear()

                            Dim TotalVal As Double = 0
                            Dim TotalValDS As Double = 0

                            If odtSource.Length > 0 Then

                                For i = 0 To odtSource.Length - 1

                                    ' Each result row becomes one matrix line, and U_Qty takes the
                                    ' remaining split quantity rather than the order quantity.
                                    oDBDataSource.InsertRecord(i)
                                    oDBDataSource.SetValue("U_ItemCode", i, Trim(odtSource(i)("ItemCode")))
                                    oDBDataSource.SetValue("U_ItemName", i, Trim(odtSource(i)("Dscription")))

                                    oDBDataSource.SetValue("U_Qty", i, Trim(odtSource(i)("剩余数量")))
                                    oDBDataSource.SetValue("U_Price", i, Trim(odtSource(i)("Price")))
                                    oDBDataSource.SetValue("U_LineTotal", i, Trim(odtSource(i)("LineTotal")))
                                    oDBDataSource.SetValue("U_PriceAfVAT", i, Trim(odtSource(i)("PriceAfVAT")))
                                    oDBDataSource.SetValue("U_DocTotalAT", i, Trim(odtSource(i)("DocTotalAT")))
                                    oDBDataSource.SetValue("U_VatGroup", i, Trim(odtSource(i)("VatGroup")))

                                    oDBDataSource.SetValue("U_Rate", i, Trim(odtSource(i)("Rate")))
                                    oDBDataSource.SetValue("U_DocDate", i, Trim(odtSource(i)("ShipDate")))
                                    oDBDataSource.SetValue("U_CPX", i, Trim(odtSource(i)("U_CPX")))
                                    oDBDataSource.SetValue("U_ItemGG", i, Trim(odtSource(i)("U_ItemGG")))
                                    oDBDataSource.SetValue("U_ItemXH", i, Trim(odtSource(i)("U_ItemXH")))
                                    oDBDataSource.SetValue("U_PCS", i, Trim(odtSource(i)("U_PCS")))
                                    ' Source and target names differ here: U_ZD goes to U_KHBH and
                                    ' U_TP goes to U_KHMC.
                                    oDBDataSource.SetValue("U_KHBH", i, Trim(odtSource(i)("U_ZD")))
                                    oDBDataSource.SetValue("U_KHMC", i, Trim(odtSource(i)("U_TP")))
                                    oDBDataSource.SetValue("U_ItemPP", i, Trim(odtSource(i)("U_ItmsGrpCod")))
                                    oDBDataSource.SetValue("U_ItemXH", i, Trim(odtSource(i)("U_ItemXH")))
                                    oDBDataSource.SetValue("U_ItemGG", i, Trim(odtSource(i)("U_ItemGG")))

                                    oDBDataSource.SetValue("U_WhsCode", i, Trim(odtSource(i)("WhsCode")))
                                    oDBDataSource.SetValue("U_WhsName", i, Trim(odtSource(i)("WhsName")))

                                    ' The unit is always the literal PCS; the BuyUnitMsr returned
                                    ' by the query is not used.
                                    oDBDataSource.SetValue("U_UNIT", i, "PCS")

                                    ' The U_Base fields record the purchase order entry, number,
                                    ' line and object type the line was copied from. U_DHEntry and
                                    ' U_DHLine hold the arrival document and line.
                                    oDBDataSource.SetValue("U_BaseEntry", i, Trim(odtSource(i)("DocEntry")))
                                    oDBDataSource.SetValue("U_BaseNum", i, Trim(odtSource(i)("DocNum")))
                                    oDBDataSource.SetValue("U_BaseLine", i, Trim(odtSource(i)("LineNum")))
                                    oDBDataSource.SetValue("U_BaseType", i, Trim(odtSource(i)("ObjType")))
                                    oDBDataSource.SetValue("U_DHEntry", i, Trim(odtSource(i)("DHDocEntry")))
                                    oDBDataSource.SetValue("U_DHLine", i, Trim(odtSource(i)("DHLineId")))
                                    ' The query formatted 到货日期 as yyyymmdd text (style 112), and
                                    ' ToString turns a missing date (DBNull) into an empty string.
                                    oDBDataSource.SetValue("U_ShipDate", i, Trim(odtSource(i)("到货日期").ToString()))
                                    ' Running totals of the amounts before and after tax; for
                                    ' example, lines of 15 and 30 give DocTotal 45.
                                    TotalVal += odtSource(i)("LineTotal")
                                    TotalValDS += odtSource(i)("DocTotalAT")
                                Next

                                ' Totals are written only when rows were found. With no rows the
                                ' matrix is emptied, but DocTotal and TotalAT keep their earlier
                                ' values.
                                oTarget.Items.Item("DocTotal").Specific.string = TotalVal
                                oTarget.Items.Item("TotalAT").Specific.string = TotalValDS

                            End If
                            ' Pushes the data source rows into Mat1. It must follow the SetValue
                            ' loop, otherwise the matrix shows the cleared state.
                            oMat.LoadFromDataSource()
                            Finally
                            oTarget.Freeze(False)
                            End Try
                            ' Closing raises et_FORM_CLOSE, and its handler below removes the form
                            ' pairing used at the lookup above.
                            oForm.Close()
                        End If
                    End If
                    ' Builds optional filters from the search fields, doubling any single quote in
                    ' each value; an empty field adds no condition. Each filter starts with And so
                    ' it can follow the base WHERE clause.
                    If pVal.ItemUID = "DataLoad" And pVal.BeforeAction = False Then

                        Dim sString As String = ""
                        Dim strCardCode As String = oForm.Items.Item("CardCode").Specific.string
                        Dim SDoc As String = oForm.Items.Item("Doc").Specific.string

                        Dim strXh As String = oForm.Items.Item("ItenXH").Specific.string
                        Dim strGG As String = oForm.Items.Item("ItenGG").Specific.string

                        Dim SFrDate As String = oForm.Items.Item("FrDate").Specific.string
                        Dim SToDate As String = oForm.Items.Item("ToDate").Specific.string

                        If strCardCode <> "" Then sString = sString & " And [CardCode]= '" & Replace(strCardCode, "'", "''") & "'  "
                        If SDoc <> "" Then sString = sString & " And  t1.[DocEntry]= '" & Replace(SDoc, "'", "''") & "'  "
                        ' Model and spec filters match any substring, e.g. entering 100 matches
                        ' A100B.
                        If strXh <> "" Then sString = sString & " And  t2.U_ItemXH like'%" & Replace(strXh, "'", "''") & "%'  "
                        If strGG <> "" Then sString = sString & " And  t2.U_ItemGG like'%" & Replace(strGG, "'", "''") & "%'  "

                        ' Date bounds apply to the split line's arrival date, inclusive at both
                        ' ends, and compare against the text exactly as the user entered it.
                        If SFrDate <> "" Then sString = sString & " and  t4.到货日期 >= '" & Replace(SFrDate, "'", "''") & "'  "
                        If SToDate <> "" Then sString = sString & " and  t4.到货日期 <='" & Replace(SToDate, "'", "''") & "'  "

                        ' The base query lists purchase order lines that are not canceled or
                        ' closed, are still above U_DelReqQty and have a remaining split quantity
                        ' above 0. It returns one grid row per split line, and 到货单号 and 到货行号 form
                        ' the key that Select reads. vbLf separates the base query from the
                        ' appended filters.
                        sString = " SELECT   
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
								 and isnull(t4.剩余数量,0)>0" & vbLf & sString

                        ' The query runs here only to test for rows, then runs again through the
                        ' DataTable that the grid displays.
                        Dim odtSource As DataRow() = PublicClass.PublicFun.Get_DataRow(sString, GlobalObject.Connection, "")
                        If odtSource.Length > 0 Then
                            oForm.Freeze(True)
                            Dim oGrid As SAPbouiCOM.Grid
                            oGrid = oForm.Items.Item("Grid").Specific
                            oForm.DataSources.DataTables.Item("DataTable")
                            oForm.DataSources.DataTables.Item(0).ExecuteQuery(sString)
                            oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            ' Links the 采购单号 column to object type 22 so each value opens the
                            ' referenced document. Every column is then made sortable, which
                            ' Select tolerates through GetDataTableRowIndex.
                            oGrid.Columns.Item("采购单号").LinkedObjectType = "22"

                            For i As Integer = 0 To oGrid.Columns.Count - 1
                                oGrid.Columns.Item(i).TitleObject.Sortable = True
                            Next

                            oForm.Freeze(False)
                        Else
                            ' With no rows, the message is shown and the grid's table is cleared,
                            ' so results from an earlier search cannot be picked by Select.
                            GlobalObject.SboApplication.SetStatusBarMessage("无查询数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            Dim oGrid As SAPbouiCOM.Grid = oForm.Items.Item("Grid").Specific
                            oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            oGrid.DataTable.Clear()
                        End If
                    End If

                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    ' Before the form closes, removes the target's entry from Form_ModuleHas and
                    ' this form's entry from Module_FormModuleHas. The ContainsKey check skips
                    ' this when no pairing was stored.
                    If pVal.BeforeAction Then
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
End Class
End Namespace
