' Drives a selection popup that lists open purchase order lines that still have a remaining
' quantity in @SJ_ORDR/@SJ_ORDR1 rows, and copies the chosen ones into a parent form. The DataLoad
' button builds an optional filter from the popup's fields, appends it to a fixed query and binds
' the result to the grid. The Select button turns the grid's selected rows into keys, queries the
' matching purchase lines again and writes them into the parent's @SJ_REPL1 data source and Mat1
' matrix. The parent form is found through Module_FormModuleHas, whose entry for this popup is
' removed when the popup closes, so Select must use it before closing.
Imports SAPbobsCOM
Imports SAPbouiCOM
Namespace MMS
Public Class SJ_OIGEL
    Inherits BaseForm
    ''' <summary>
    ''' Clicks are handled only after the action (BeforeAction False), and the close event only
    ''' before it; other event types pass through untouched.
    ''' </summary>
    Public Overrides Sub ItemEvent(FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        ' Looked up outside the Try, so a failure here is not reported by the status-bar handler
        ' below.
        oForm = SboApplication.Forms.Item(FormUID)


        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    If pVal.ItemUID = "Select" And pVal.BeforeAction = False Then
                        ' Both lists start with "(" so each can be closed into a SQL IN list once
                        ' the trailing comma is cut off.
                        Dim strDocList As String = "("
                        Dim strCGList As String = "("
                        Dim myGrid As SAPbouiCOM.Grid = oForm.Items.Item("Grid").Specific
                        Dim sRows As SelectedRows = myGrid.Rows.SelectedRows
                        ' With nothing selected, nothing happens: the matrix is untouched and the
                        ' popup stays open.
                        If sRows.Count > 0 Then
                            For i = 0 To sRows.Count - 1
                                strDocList += "'" & CStr(myGrid.DataTable.GetValue("到货单号", myGrid.GetDataTableRowIndex(sRows.Item(i, BoOrderType.ot_SelectionOrder)))) & "*" & CStr(myGrid.DataTable.GetValue("到货行号", myGrid.GetDataTableRowIndex(sRows.Item(i, BoOrderType.ot_SelectionOrder)))) & "',"
                                strCGList = strCGList & CStr(myGrid.DataTable.GetValue("采购单号", myGrid.GetDataTableRowIndex(sRows.Item(i, BoOrderType.ot_SelectionOrder)))) & ","
                            Next
                            ' Cuts the last comma and closes the list, for example
                            ' "('12*3','15*1'," becomes "('12*3','15*1')".
                            strDocList = Left(strDocList, Len(strDocList) - 1) & ")"
                            strCGList = Left(strCGList, Len(strCGList) - 1) & ")"
                            ' The popup's UID maps to its parent form's UID. This must run before
                            ' oForm.Close, because the close handler removes the mapping.
                            Dim oParentForm As SAPbouiCOM.Form = SboApplication.Forms.Item(Module_FormModuleHas(pVal.FormUID))
                            ' Freezing stops the parent from redrawing while the matrix is
                            ' rebuilt. The Finally below always unfreezes it, even if the query or
                            ' a SetValue throws.
                            oParentForm.Freeze(True)
                            Try
                            Dim oMat As SAPbouiCOM.Matrix = oParentForm.Items.Item("Mat1").Specific
                            ' Clearing both the matrix and the data source makes the selection
                            ' replace the parent's existing lines rather than add to them.
                            oMat.Clear()
                            Dim sSql As String

                            sSql = "SELECT T8.DHDocEntry,T8.DHLineId,T8.剩余数量,T8.分批数量,convert(nvarchar(10),T8.到货日期 ,112) 到货日期, T0.[DocEntry],T0.[DocNum],T0.[ObjType],T1.[LineNum],T1.[ItemCode],[Dscription],T8.剩余数量  as Quantity,[Price] ,(T8.剩余数量 *t1.Price) as LineTotal,convert(nvarchar(10),[ShipDate],112) [ShipDate],ISNULL(T1.U_SlpName,'') U_SlpName,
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
										WHERE  t1.Quantity > isnull(t1.U_DelReqQty,0)   and cast(T8.DHDocEntry as nvarchar(20))+'*'+ cast(T8.DHLineId as nvarchar(20)) IN" & strDocList & ""

                            Dim drLines() As DataRow = PublicClass.PublicFun.Get_DataRow(sSql, GlobalObject.Connection, "")
                            Dim dbRepl1 As SAPbouiCOM.DBDataSource = oParentForm.DataSources.DBDataSources.Item("@SJ_REPL1")
                            dbRepl1.Clear()
                            Dim itotalLine As Double
                            Dim itotalATLine As Double
                            itotalLine = 0
                            itotalATLine = 0

                            ' When the query returns nothing, the totals keep their old values,
                            ' but the matrix is still reloaded empty below.
                            If drLines.Length > 0 Then

                                For i = 0 To drLines.Length - 1
                                    ' Records are inserted at positions 0, 1, 2 in query order, so
                                    ' row i of the data source always matches drLines(i).
                                    dbRepl1.InsertRecord(i)
                                    dbRepl1.SetValue("U_ItemCode", i, Trim(drLines(i)("ItemCode")))
                                    dbRepl1.SetValue("U_ItemName", i, Trim(drLines(i)("Dscription")))
                                    dbRepl1.SetValue("U_Qty", i, Trim(drLines(i)("剩余数量")))
                                    dbRepl1.SetValue("U_Price", i, Trim(drLines(i)("Price")))
                                    dbRepl1.SetValue("U_LineTotal", i, Trim(drLines(i)("LineTotal")))
                                    dbRepl1.SetValue("U_PriceAfVAT", i, Trim(drLines(i)("PriceAfVAT")))
                                    dbRepl1.SetValue("U_DocTotalAT", i, Trim(drLines(i)("DocTotalAT")))
                                    dbRepl1.SetValue("U_VatGroup", i, Trim(drLines(i)("VatGroup")))
                                    dbRepl1.SetValue("U_Rate", i, Trim(drLines(i)("Rate")))
                                    dbRepl1.SetValue("U_DocDate", i, Trim(drLines(i)("ShipDate")))
                                    dbRepl1.SetValue("U_CPX", i, Trim(drLines(i)("U_CPX")))
                                    dbRepl1.SetValue("U_ItemGG", i, Trim(drLines(i)("U_ItemGG")))
                                    dbRepl1.SetValue("U_ItemXH", i, Trim(drLines(i)("U_ItemXH")))
                                    dbRepl1.SetValue("U_PCS", i, Trim(drLines(i)("U_PCS")))
                                    ' The query's U_ZD and U_TP values are stored under U_KHBH and
                                    ' U_KHMC.
                                    dbRepl1.SetValue("U_KHBH", i, Trim(drLines(i)("U_ZD")))
                                    dbRepl1.SetValue("U_KHMC", i, Trim(drLines(i)("U_TP")))
                                    dbRepl1.SetValue("U_ItemPP", i, Trim(drLines(i)("U_ItmsGrpCod")))
                                    dbRepl1.SetValue("U_ItemXH", i, Trim(drLines(i)("U_ItemXH")))
                                    dbRepl1.SetValue("U_ItemGG", i, Trim(drLines(i)("U_ItemGG")))
                                    dbRepl1.SetValue("U_WhsCode", i, Trim(drLines(i)("WhsCode")))
                                    dbRepl1.SetValue("U_WhsName", i, Trim(drLines(i)("WhsName")))
                                    ' The unit is written as the fixed text "PCS", whatever the
                                    ' item's own unit is.
                                    dbRepl1.SetValue("U_UNIT", i, "PCS")
                                    dbRepl1.SetValue("U_BaseEntry", i, Trim(drLines(i)("DocEntry")))
                                    dbRepl1.SetValue("U_BaseNum", i, Trim(drLines(i)("DocNum")))
                                    dbRepl1.SetValue("U_BaseLine", i, Trim(drLines(i)("LineNum")))
                                    dbRepl1.SetValue("U_BaseType", i, Trim(drLines(i)("ObjType")))

                                    ' U_DHEntry and U_DHLine keep the key of the split row each
                                    ' line came from.
                                    dbRepl1.SetValue("U_DHEntry", i, Trim(drLines(i)("DHDocEntry")))
                                    dbRepl1.SetValue("U_DHLine", i, Trim(drLines(i)("DHLineId")))
                                    dbRepl1.SetValue("U_ShipDate", i, Trim(drLines(i)("到货日期")))

                                    ' Running sums of the computed line amounts, both before and
                                    ' after tax, across all returned lines.
                                    itotalLine = itotalLine + drLines(i)("LineTotal")
                                    itotalATLine = itotalATLine + drLines(i)("DocTotalAT")
                                Next

                                ' The totals cover only the lines just loaded, because the data
                                ' source was cleared first.
                                oParentForm.Items.Item("DocTotal").Specific.string = itotalLine
                                oParentForm.Items.Item("TotalAT").Specific.string = itotalATLine
                            End If

                            ' Pushes the rebuilt @SJ_REPL1 records into Mat1. Without this the
                            ' matrix would stay empty after the Clear above.
                            oMat.LoadFromDataSource()

                            Finally
                                oParentForm.Freeze(False)
                            End Try
                            ' Closing raises the close event below, which removes this popup's
                            ' entries from both lookup dictionaries.
                            oForm.Close()
                        End If
                    End If

                    ' Filter clauses are collected first and then appended after the fixed query.
                    ' Each one begins with "And" so they chain onto its WHERE clause.
                    If pVal.ItemUID = "DataLoad" And pVal.BeforeAction = False Then
                        Dim sSql As String = ""
                        Dim strCardCode As String = oForm.Items.Item("CardCode").Specific.string
                        Dim strDocEntry As String = oForm.Items.Item("Doc").Specific.string
                        Dim strXH As String = oForm.Items.Item("ItenXH").Specific.string
                        Dim strGG As String = oForm.Items.Item("ItenGG").Specific.string
                        Dim strDateFr As String = oForm.Items.Item("FrDate").Specific.string
                        Dim strDateTo As String = oForm.Items.Item("ToDate").Specific.string
                        If strCardCode <> "" Then
                            ' Single quotes are doubled so typed text stays inside the literal,
                            ' for example V'01 becomes 'V''01'.
                            sSql &= " And [CardCode]= '" & Replace(strCardCode, "'", "''") & "'  "
                        End If
                        If strDocEntry <> "" Then
                            sSql &= " And  t1.[DocEntry]= '" & Replace(strDocEntry, "'", "''") & "'  "
                        End If
                        If strXH <> "" Then
                            ' Model and spec filters match anywhere in the field, through %text%
                            ' patterns.
                            sSql &= " And  t2.U_ItemXH like'%" & Replace(strXH, "'", "''") & "%'  "
                        End If
                        If strGG <> "" Then
                            sSql &= " And  t2.U_ItemGG like'%" & Replace(strGG, "'", "''") & "%'  "
                        End If
                        If strDateFr <> "" Then
                            ' The date bounds are compared with t4.到货日期 as literal text, just as
                            ' typed in the fields.
                            sSql &= " and  t4.到货日期 >= '" & Replace(strDateFr, "'", "''") & "'  "
                        End If

                        If strDateTo <> "" Then
                            sSql &= " and  t4.到货日期 <='" & Replace(strDateTo, "'", "''") & "'  "
                        End If

                        ' The fixed part keeps only purchase orders that are neither cancelled nor
                        ' closed, with lines still above U_DelReqQty and a positive 剩余数量. The
                        ' isnull makes lines with no split rows fail that last test.
                        sSql = " SELECT   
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
								 and isnull(t4.剩余数量,0)>0" & vbLf & sSql & ""
                        ' This first run only decides between loading the grid and showing the
                        ' no-data message. The grid then runs the same SQL again below.
                        Dim oPurchaseRows() As DataRow = PublicClass.PublicFun.Get_DataRow(sSql, GlobalObject.Connection, "")


                        ' An empty result skips the bind and clears the grid instead, so results
                        ' from an earlier search don't linger.
                        If oPurchaseRows.Length > 0 Then
                            oForm.Freeze(True)
                            Dim myGrid As SAPbouiCOM.Grid = oForm.Items.Item("Grid").Specific
                            Dim oDT As SAPbouiCOM.DataTable
                            oDT = oForm.DataSources.DataTables.Item("DataTable")
                            ' The query runs again here inside the form's DataTable, and that is
                            ' what the grid displays.
                            oForm.DataSources.DataTables.Item(0).ExecuteQuery(sSql)
                            myGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            ' Gives the 采购单号 column a link to object type "22", so each cell can
                            ' open that document.
                            CType(myGrid.Columns.Item("采购单号"), Object).LinkedObjectType = "22"
                            ' Every column is made sortable. This is why Select maps grid rows
                            ' back to data table rows.
                            For c = 0 To myGrid.Columns.Count - 1
                                myGrid.Columns.Item(c).TitleObject.Sortable = True
                            Next
                            oForm.Freeze(False)
                        Else
                            SboApplication.SetStatusBarMessage("无查询数据!", BoMessageTime.bmt_Short, False)
                            Dim myGrid As SAPbouiCOM.Grid = oForm.Items.Item("Grid").Specific
                            myGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            myGrid.DataTable.Clear()

                        End If
                    End If

                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    ' Cleanup runs before the form goes away. ContainsKey guards the removal for
                    ' popups that were never registered.
                    If pVal.BeforeAction = True Then
                        If Module_FormModuleHas.ContainsKey(pVal.FormUID) Then
                            ' Form_ModuleHas is keyed by the parent's UID, so both dictionaries
                            ' are cleared together and stay in step.
                            Form_ModuleHas.Remove(Module_FormModuleHas(pVal.FormUID).ToString)
                            Module_FormModuleHas.Remove(pVal.FormUID)
                        End If
                    End If

            End Select
        Catch ex As Exception
            ' Any error is shown as a status-bar error and swallowed. BubbleEvent is left
            ' unchanged, so the event still proceeds.
            SboApplication.SetStatusBarMessage(ex.ToString(), SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try

    End Sub

    ''' <summary>
    ''' Menu events have no effect on this form.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
    End Sub

End Class
End Namespace
