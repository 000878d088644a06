' Drives a selection popup where the user searches open source lines for one business partner and
' copies the chosen lines into a parent form. The DocType user data source picks the source. A
' reads [@SJ_REPL]/[@SJ_REPL1] plan rows. B reads goods receipt lines from OPDN/PDN1, expanded per
' batch. C reads open purchase order lines from OPOR/POR1. Choose-from-list events fill the
' partner and document fields, DataLoad runs a search into the grid, and Select turns the chosen
' grid rows into DocEntry*line keys, re-queries their full details and writes them into the
' parent's @SJ_PURC1 data source and Mat1 matrix. The parent is found through Module_FormModuleHas
' keyed by this form's UID, and closing the form removes that mapping.
Imports Microsoft.SqlServer.Server
Imports RENVATEC
Namespace RENVATEC
''' <summary>
''' Popup form handler; it keeps no fields of its own and works entirely through the form's data
''' sources and the shared form-mapping dictionaries.
''' </summary>
Public Class RL_PRORG1
    Inherits BaseForm

    ''' <summary>
    ''' One handler serves every item event of the popup; only choose-from-list, click and
    ''' form-close are acted on, and each branch checks BeforeAction itself so it runs once per user
    ''' action.
    ''' </summary>
    Public Overrides Sub ItemEvent(FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)

        Dim oForm As SAPbouiCOM.Form
        ' The form is resolved before the Try, so a bad FormUID is not caught by the status-bar
        ' handler below.
        oForm = SboApplication.Forms.Item(FormUID)

        Try

            Select Case pVal.EventType

#Region "SAP事件CHOOSE_FROM_List"
                ' After a choice is made, the picked record's values are copied into the user data
                ' sources bound to the search fields; the grid is not refreshed until DataLoad is
                ' clicked.
                Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST

                    If pVal.BeforeAction = False Then
                        ' Whichever partner field opened the list, both code and name are filled,
                        ' so the two search fields stay consistent with one partner.
                        If pVal.ItemUID = "CardCode" Then


                            ' Each value is fetched in its own Try so that a failure on one field
                            ' still lets the other fields be assigned.
                            Try
                                oForm.DataSources.UserDataSources.Item("CardCode").Value = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CardCode", 0)
                            Catch ex As Exception
                            End Try
                            Try
                                oForm.DataSources.UserDataSources.Item("CardName").Value = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CardName", 0)
                            Catch ex As Exception
                            End Try

                        ElseIf pVal.ItemUID = "CardName" Then
                            Try
                                oForm.DataSources.UserDataSources.Item("CardCode").Value = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CardCode", 0)
                            Catch ex As Exception
                            End Try
                            Try
                                oForm.DataSources.UserDataSources.Item("CardName").Value = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CardName", 0)
                            Catch ex As Exception
                            End Try
                        ElseIf pVal.ItemUID = "PDDoc" Then
                            ' Choosing a document in PDDoc also sets the partner from that
                            ' document, so a later DataLoad filters on both the partner and the
                            ' document entry.
                            Try
                                oForm.DataSources.UserDataSources.Item("CardCode").Value = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CardCode", 0)
                            Catch ex As Exception
                            End Try
                            Try
                                oForm.DataSources.UserDataSources.Item("CardName").Value = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CardName", 0)
                            Catch ex As Exception
                            End Try
                            Try
                                ' PDDoc holds the chosen record's DocEntry, which DataLoad later
                                ' compares against T0.DocEntry.
                                oForm.DataSources.UserDataSources.Item("PDDoc").Value = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "DocEntry", 0)
                            Catch ex As Exception
                            End Try
                        End If
                    End If
#End Region

                ' Two buttons share this event: Select copies grid rows to the parent, and
                ' DataLoad fills the grid; both run only after the click has been processed.
                Case SAPbouiCOM.BoEventTypes.et_CLICK
#Region "SAP事件ITEM_EVENT中ET_CLICK"


                    ' Select needs a partner code, a grid that DataLoad has filled, and at least
                    ' one selected row.
                    If pVal.ItemUID = "Select" And pVal.BeforeAction = False Then

                        Dim i As Integer
                        ' Two key lists are built: strFilterPD for source A, and strFilterPDN,
                        ' which sources B and C share. Each starts with an opening parenthesis and
                        ' becomes a SQL IN list of 'DocEntry*Line' strings that the detail queries
                        ' match by concatenating the same two columns.
                        Dim strFilterPD As String = "("
                        Dim strFilterPDN As String = "("

                        ' The check reads the on-screen text of the CardCode item, not the user
                        ' data source, so it sees what the user typed even without a
                        ' choose-from-list pick.
                        If Trim(oForm.Items.Item("CardCode").Specific.String) = "" Then
                            SboApplication.SetStatusBarMessage("客户编码不能为空，请重新查询数据！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        End If


                        Dim oGrid As SAPbouiCOM.Grid = oForm.Items.Item("Grid").Specific
                        ' The selected rows are walked in selection order. GetDataTableRowIndex
                        ' maps each grid row to its DataTable row, so keys stay correct after the
                        ' user sorts a column.
                        Dim oSelect As SAPbouiCOM.SelectedRows = oGrid.Rows.SelectedRows
                        If oSelect.Count > 0 Then

                            If Trim(oForm.DataSources.UserDataSources.Item("DocType").Value) = "A" Then
                                For i = 0 To oSelect.Count - 1 Step 1

                                    ' For source A the key is the plan DocEntry plus the line's
                                    ' LineId, which the grid shows as 行号; the detail query at the
                                    ' A branch rebuilds the same string from t1.DocEntry and
                                    ' t1.LineId.
                                    strFilterPD += "'" & oGrid.DataTable.GetValue("收货计划内部单号", oGrid.GetDataTableRowIndex(oSelect.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder))) & "*" & oGrid.DataTable.GetValue("行号", (oGrid.GetDataTableRowIndex(oSelect.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))) & "',"

                                Next
                                strFilterPD = strFilterPD & "'')"

                            ElseIf Trim(oForm.DataSources.UserDataSources.Item("DocType").Value) = "B" Then
                                For i = 0 To oSelect.Count - 1 Step 1

                                    ' For source B the grid may show several batch rows for one
                                    ' receipt line, but the key holds only DocEntry and LineNum.
                                    ' Selecting any one of them therefore brings back every batch
                                    ' row of that line in the detail query.
                                    strFilterPDN += "'" & oGrid.DataTable.GetValue("采购收货内部编号", oGrid.GetDataTableRowIndex(oSelect.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder))) & "*" & oGrid.DataTable.GetValue("行号", (oGrid.GetDataTableRowIndex(oSelect.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))) & "',"

                                Next
                                strFilterPDN = strFilterPDN & "'')"
                            ElseIf Trim(oForm.DataSources.UserDataSources.Item("DocType").Value) = "C" Then
                                For i = 0 To oSelect.Count - 1 Step 1

                                    ' Source C keys on 内部行编号 (LineNum), not on the grid's 行号
                                    ' column, because in that grid 行号 is VisOrder + 1 and only
                                    ' serves for display.
                                    strFilterPDN += "'" & oGrid.DataTable.GetValue("内部编号", oGrid.GetDataTableRowIndex(oSelect.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder))) & "*" & oGrid.DataTable.GetValue("内部行编号", (oGrid.GetDataTableRowIndex(oSelect.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))) & "',"

                                Next
                                strFilterPDN = strFilterPDN & "'')"
                            End If


                            Dim strSql As String = ""

                            Dim RecordSet1 As DataRow()
                            If oForm.DataSources.UserDataSources.Item("DocType").Value = "B" Then
                                strSql = " select isnull(t1.docentry,'') 采购收货单号," &
                                                   "isnull(t1.LineNum,'') 行号," &
                                                   "isnull(t1.ItemCode,'') 产品代码," &
                                                   "isnull(t2.ItemName,'') 名称型号," &
                                                   "isnull(t1.Quantity,0) - isnull(t1.u_sqty,0) 待送检数量, " &
                                                   "isnull(t2.BuyUnitMsr,'') 采购计量单位, " &
                                                   "isnull(t3.CardCode,'') 供应商代码, " &
                                                   "isnull(t3.CardName,'') 供应商名称," &
                                                   "'  ' 单号," &
                                                   "'   ' 送货通知单 " & vbCrLf &
                                        "from PDN1 t1 left join OITM t2 on t1.ItemCode = t2.ItemCode " &
                                        "left join OPDN t3 on t1.DocEntry = t3.DocEntry " &
                                        "where " & vbCrLf & "cast(t1.DocEntry as nvarchar(20)) + '*' + cast(t1.LineNum as nvarchar(20)) in " & strFilterPDN

                                ' Detail query for receipts. Inner part A takes the keyed receipt
                                ' lines that are not canceled and are inventory items, and joins
                                ' the base purchase order line for its warehouse and OITM again
                                ' for the item's default warehouse. Part B sums batch transactions
                                ' per transaction and location from OITL/ITL1/OBTN for ApplyType
                                ' '20'. The left join keeps lines without batches as one row,
                                ' using the line's warehouse and quantity. Lines with batches give
                                ' one row per batch group, using the batch location and quantity.
                                strSql = "SELECT	'采购收货' 数据源,A.DocEntry '采购收货内部编号',	 " & vbCrLf &
                                     "		A.DocNum '采购收货单',	 " & vbCrLf &
                                     "		A.LineNum '行号',	 " & vbCrLf &
                                     "       A.采购订单内部单号,	 " & vbCrLf &
                                     "       A.采购订单行号,	 " & vbCrLf &
                                     "		ISNULL(A.ItemCode,'') '物料代码',	 " & vbCrLf &
                                     "		ISNULL(A.ItemName,'') '物料名称',	 " & vbCrLf &
                                     "		ISNULL(A.U_ItemGG,'') '规格型号',	 " & vbCrLf &
                                     "		ISNULL(A.CardCode,'') '供应商代码',	 " & vbCrLf &
                                     "		ISNULL(A.CardName,'') '供应商名称',	 " & vbCrLf &
                                     "		ISNULL(A.BuyUnitMsr,'') '采购计量单位',	 " & vbCrLf &
                                     "		ISNULL(B.DistNumber,'') '批次编号',	 " & vbCrLf &
                                     "		ISNULL(A.DfltWH,'') '默认仓库',		 " & vbCrLf &
                                     "		ISNULL(A.POR1WhsCode,'') '订单仓库',		 " & vbCrLf &
                                     "		'" & whsCodeForMRB & "' 'MRB仓库',		 " & vbCrLf &
                                     "		CASE  WHEN ISNULL(B.DistNumber,'') = ''   THEN ISNULL(A.WhsCode,'') ELSE ISNULL(B.LocCode,'') END '收货仓库',	 " & vbCrLf &
                                     "		CASE  WHEN ISNULL(B.DistNumber,'') = ''   THEN ISNULL(A.Quantity,0) ELSE  ISNULL(B.Quantity,0) END  '数量',	 " & vbCrLf &
                                     "		ISNULL(A.U_ChkQty,0)   '待送检数量',	 " & vbCrLf &
                                     "		ISNULL(B.AllocQty,0) '已分配'	 " & vbCrLf &
                                     "FROM (	 " & vbCrLf &
                                     "		SELECT	T0.DocEntry ,	 " & vbCrLf &
                                     "				T0.DocNum,	 " & vbCrLf &
                                     "				T1.LineNum,	 " & vbCrLf &
                                     "				t1.BaseEntry 采购订单内部单号,	 " & vbCrLf &
                                     "				t1.BaseLine 采购订单行号,	 " & vbCrLf &
                                     "				T0.CardCode,	 " & vbCrLf &
                                     "				T0.CardName,	 " & vbCrLf &
                                     "				T2.U_ItemGG,	 " & vbCrLf &
                                     "				T1.ItemCode,	 " & vbCrLf &
                                     "				T2.ItemName,	 " & vbCrLf &
                                     "			    T2.BuyUnitMsr,	 " & vbCrLf &
                                     "				T1.WhsCode,	 " & vbCrLf &
                                     "				T1.Quantity, 	 " & vbCrLf &
                                     "				T3.DfltWH, 	 " & vbCrLf &
                                     "				t4.WhsCode as POR1WhsCode, 	 " & vbCrLf &
                                     "				ISNULL(T1.Quantity,0)- ISNULL(T1.U_ChkQty,0) AS  	U_ChkQty  	 " & vbCrLf &
                                     "		FROM OPDN T0	INNER JOIN PDN1 T1 ON T0.DocEntry  = T1.DocEntry	 " & vbCrLf &
                                     "						INNER JOIN OITM T2 ON T1.ItemCode  = T2.ItemCode	 " & vbCrLf &
                                     "						INNER JOIN OITM T3 ON T1.ItemCode = T3.ItemCode		 " & vbCrLf &
                                     "						left join POR1 t4  ON t4.docentry = t1.BaseEntry and t4.LineNum = t1.BaseLine 	 " & vbCrLf &
                                     "		WHERE   T0.CANCELED <> 'Y' and t2.InvntItem = 'Y' AND cast(t1.DocEntry as nvarchar(20)) + '*' + cast(t1.LineNum as nvarchar(20)) in	 " & strFilterPDN & vbCrLf &
                                     "	   ) A 	 " & vbCrLf &
                                     "			LEFT JOIN (	 " & vbCrLf &
                                     "						SELECT	T3.[ApplyEntry],	 " & vbCrLf &
                                     "								T3.[AppDocNum]		,	 " & vbCrLf &
                                     "								T3.[ApplyLine],	 " & vbCrLf &
                                     "								MIN(T0.[ItemCode]) AS ItemCode,	 " & vbCrLf &
                                     "								MIN(T0.[DistNumber]) AS [DistNumber] ,	 " & vbCrLf &
                                     "								T3.[LocCode]	,	 " & vbCrLf &
                                     "								SUM(T2.[Quantity]) AS [Quantity],	 " & vbCrLf &
                                     "								SUM(T2.[AllocQty])	AS [AllocQty] 	 " & vbCrLf &
                                     "						FROM OBTN T0	INNER  JOIN [dbo].[ITL1] T2  ON  T2.[ItemCode] = T0.[ItemCode]  AND  T2.[SysNumber] = T0.[SysNumber]   	 " & vbCrLf &
                                     "										INNER  JOIN [dbo].[OITL] T3  ON  T3.[LogEntry] = T2.[LogEntry] 	 " & vbCrLf &
                                     "										LEFT OUTER  JOIN [dbo].[OBTQ] T4 ON T4.[ItemCode] = T0.[ItemCode]	AND  T4.[SysNumber] = T0.[SysNumber]  	 " & vbCrLf &
                                     "																				AND  T4.[WhsCode] = T3.[LocCode]	 " & vbCrLf &
                                     "						WHERE T3.ApplyType = '20' 	 " & vbCrLf &
                                     "						GROUP BY T3.[TransId],T3.[ApplyEntry],T3.[ApplyLine],T3.[AppDocNum],T3.[LocCode]	 " & vbCrLf &
                                     "						) B ON A.DocEntry = B.ApplyEntry AND A.LineNum  = B.ApplyLine	 " & vbCrLf &
                                     "ORDER BY A.DocEntry,A.LineNum "
                            ElseIf Trim(oForm.DataSources.UserDataSources.Item("DocType").Value) = "A" Then
                                ' Plan detail query. It repeats the DataLoad conditions (PostType
                                ' A, Status C, remaining quantity above zero) and adds the key
                                ' filter. A line whose remaining quantity dropped to zero since
                                ' the search is silently left out.
                                strSql = "select '收货计划' 数据源,t0.U_CardCode 供应商代码,t0.U_CardName 供应商名称,t0.DocEntry 收货计划内部单号,t0.DocNum 收货计划单号,t1.LineId 行号,t1.U_BaseEntry 采购订单内部单号,t1.U_BaseLine 采购订单行号," & vbCrLf _
                                        & "t1.U_ItemCode 物料代码,t1.U_ItemName 物料名称,t1.U_ItemGG 规格型号,isnull(t1.U_BATCH,'') 批次编号,t1.U_WhsCode 仓库,t1.U_PlQty 数量,t1.U_PlQty-isnull(t1.U_CheckQty,0) 待送检数量,isnull(t1.U_UNIT,'') 采购计量单位" & vbCrLf _
                                        & "from [@SJ_REPL] t0 left join [@SJ_REPL1] t1 on t0.DocEntry=t1.DocEntry" & vbCrLf _
                                        & "where t0.U_PostType='A' and t0.U_Status='C' and t1.U_PlQty-isnull(t1.U_CheckQty,0)>0 AND cast(t1.DocEntry as nvarchar(20)) + '*' + cast(t1.LineId as nvarchar(20)) in	" & strFilterPD
                            ElseIf Trim(oForm.DataSources.UserDataSources.Item("DocType").Value) = "C" Then

                                ' Purchase order detail query. Its 行号 is the real LineNum, and
                                ' rows come back ordered by item code, so parent lines follow item
                                ' order rather than selection order.
                                strSql = "select isnull(t1.docentry,'') [内部编号], " & vbCrLf &
                                            "		isnull(t1.LineNum,'') [行号], " & vbCrLf &
                                                    "		isnull(t1.ItemCode,'') [物料代码], " & vbCrLf &
                                                  "		isnull(t2.ItemName,'') [物料名称], " & vbCrLf &
                                                  "		t1.WhsCode as [仓库], " & vbCrLf &
                                                  "		t1.Quantity  - ISNULL(t1.U_ChkQty,0) 待送检数量,  " & vbCrLf &
                                                  "		isnull(t1.unitMsr,'') 采购计量单位,  " & vbCrLf &
                                                  "		isnull(t3.CardCode,'') 供应商代码,  " & vbCrLf &
                                                  "		isnull(t3.CardName,'') 供应商名称, " & vbCrLf &
                                                  "		isnull(t2.U_ItemGG,'') 规格型号  " & vbCrLf &
                                             "from POR1 t1  " & vbCrLf &
                                                                      "	left join OITM t2 on t1.ItemCode = t2.ItemCode  " & vbCrLf &
                                              "	left join OPOR t3 on t1.DocEntry = t3.DocEntry  " & vbCrLf &
                                                "where cast(t1.DocEntry as nvarchar(20)) + '*' + cast(t1.LineNum as nvarchar(20)) in " & strFilterPDN & vbCrLf &
                                                "ORDER BY isnull(t1.ItemCode,'')"
                            End If


                            ' All three detail queries alias their columns to the names the copy
                            ' loop reads, such as 物料代码 and 待送检数量. Renaming an alias breaks the
                            ' matching SetValue.
                            RecordSet1 = PublicClass.PublicFun.Get_DataRow(strSql, Connection, "")

                            Dim oParentForm As SAPbouiCOM.Form
                            ' The popup's UID maps to the UID of the form that opened it; that
                            ' mapping is removed only when this popup closes.
                            oParentForm = SboApplication.Forms.Item(Module_FormModuleHas(pVal.FormUID))
                            ' The parent is frozen during the bulk update and must be unfrozen on
                            ' both exits, the error path and the success path below.
                            oParentForm.Freeze(True)
                            Dim oMatrix As SAPbouiCOM.Matrix = oParentForm.Items.Item("Mat1").Specific
                            ' The matrix and its line data source are both cleared, so Select
                            ' replaces any lines already on the parent form rather than appending
                            ' to them.
                            oMatrix.Clear()


                            Dim LoadSql As String = ""

                            ' @SJ_PURC1 holds the parent's line rows and @SJ_PURC its header; only
                            ' row 0 of the header is written.
                            Dim oDBDS_PRM1 As SAPbouiCOM.DBDataSource = oParentForm.DataSources.DBDataSources.Item("@SJ_PURC1")
                            Dim oDBDS_PRM As SAPbouiCOM.DBDataSource = oParentForm.DataSources.DBDataSources.Item("@SJ_PURC")

                            oDBDS_PRM1.Clear()
                            Try
                                ' When the detail query returns nothing, the parent keeps an empty
                                ' matrix and the popup still closes.
                                If RecordSet1.Length > 0 Then
                                    If Trim(oForm.DataSources.UserDataSources.Item("CardCode").Value) <> "" Then
                                        ' The partner's group code is copied into the header field
                                        ' U_CadsGroup; single quotes in the code are doubled to
                                        ' keep the SQL literal intact.
                                        LoadSql = "SELECT GroupCode FROM OCRD  WHERE CardCode = '" + Replace(Trim(oForm.DataSources.UserDataSources.Item("CardCode").Value), "'", "''") + "' "
                                        RecordSet = PublicClass.PublicFun.Get_DataRow(LoadSql, Connection, "")
                                        If RecordSet.Length > 0 Then
                                            oDBDS_PRM.SetValue("U_CadsGroup", 0, Trim(RecordSet(0)(0)))
                                        End If
                                    End If


                                    ' After Clear the data source is empty, so InsertRecord(i)
                                    ' adds rows in result order and SetValue(…, i, …) addresses
                                    ' the row just inserted.
                                    For i = 0 To RecordSet1.Length - 1
                                        oDBDS_PRM1.InsertRecord(i)
                                        oDBDS_PRM1.SetValue("U_ItemCode", i, Trim(RecordSet1(i)("物料代码")))
                                        oDBDS_PRM1.SetValue("U_ItemName", i, Trim(RecordSet1(i)("物料名称")))
                                        If Trim(oForm.DataSources.UserDataSources.Item("DocType").Value) = "B" Then
                                            oDBDS_PRM1.SetValue("U_BaseType", i, "B")
                                            ' For receipts, U_PurDoc and U_BaseEntry both hold the
                                            ' receipt DocEntry, and U_PurLine holds its line
                                            ' number.
                                            oDBDS_PRM1.SetValue("U_PurDoc", i, Trim(RecordSet1(i)("采购收货内部编号")))
                                            oDBDS_PRM1.SetValue("U_BaseEntry", i, Trim(RecordSet1(i)("采购收货内部编号")))
                                            ' The target warehouse prefers the warehouse on the
                                            ' base purchase order line and falls back to the
                                            ' item's default warehouse when that is empty.
                                            If Trim(RecordSet1(i)("订单仓库")) <> "" Then
                                                oDBDS_PRM1.SetValue("U_TWarehouse", i, Trim(RecordSet1(i)("订单仓库")))
                                            Else
                                                oDBDS_PRM1.SetValue("U_TWarehouse", i, Trim(RecordSet1(i)("默认仓库")))
                                            End If

                                            oDBDS_PRM1.SetValue("U_MWarehouse", i, Trim(RecordSet1(i)("MRB仓库")))
                                            ' The source warehouse is the batch's location when a
                                            ' batch exists, otherwise the receipt line's
                                            ' warehouse, as worked out in the CASE of the detail
                                            ' query.
                                            oDBDS_PRM1.SetValue("U_FWarehouse", i, Trim(RecordSet1(i)("收货仓库")))
                                            oDBDS_PRM1.SetValue("U_PurLine", i, Trim(RecordSet1(i)("行号")))
                                            oDBDS_PRM1.SetValue("U_BatchNo", i, Trim(RecordSet1(i)("批次编号")))
                                            ' The purchase order reference comes from the receipt
                                            ' line's BaseEntry and BaseLine, so it links back to
                                            ' the order the goods were received against.
                                            oDBDS_PRM1.SetValue("U_PODoc", i, Trim(RecordSet1(i)("采购订单内部单号")))
                                            oDBDS_PRM1.SetValue("U_POLine", i, Trim(RecordSet1(i)("采购订单行号")))
                                        ElseIf Trim(oForm.DataSources.UserDataSources.Item("DocType").Value) = "A" Then
                                            oDBDS_PRM1.SetValue("U_BaseType", i, "A")
                                            oDBDS_PRM1.SetValue("U_BaseEntry", i, Trim(RecordSet1(i)("收货计划内部单号")))
                                            oDBDS_PRM1.SetValue("U_TWarehouse", i, Trim(RecordSet1(i)("仓库")))
                                            oDBDS_PRM1.SetValue("U_BatchNo", i, Trim(RecordSet1(i)("批次编号")))
                                            oDBDS_PRM1.SetValue("U_PODoc", i, Trim(RecordSet1(i)("采购订单内部单号")))
                                            oDBDS_PRM1.SetValue("U_POLine", i, Trim(RecordSet1(i)("采购订单行号")))
                                        ElseIf Trim(oForm.DataSources.UserDataSources.Item("DocType").Value) = "C" Then
                                            oDBDS_PRM1.SetValue("U_BaseType", i, "C")

                                            ' For purchase orders the order itself is both the
                                            ' base document and the PO reference, so U_BaseEntry
                                            ' and U_PODoc get the same DocEntry.
                                            oDBDS_PRM1.SetValue("U_BaseEntry", i, Trim(RecordSet1(i)("内部编号")))
                                            oDBDS_PRM1.SetValue("U_TWarehouse", i, Trim(RecordSet1(i)("仓库")))

                                            oDBDS_PRM1.SetValue("U_PODoc", i, Trim(RecordSet1(i)("内部编号")))
                                            oDBDS_PRM1.SetValue("U_POLine", i, Trim(RecordSet1(i)("行号")))

                                        End If


                                        oDBDS_PRM1.SetValue("U_ItemGG", i, Trim(RecordSet1(i)("规格型号")))

                                        ' U_BaseLine takes each source's own 行号, which is LineId
                                        ' for A and LineNum for B and C.
                                        oDBDS_PRM1.SetValue("U_BaseLine", i, Trim(RecordSet1(i)("行号")))
                                        ' The pending quantity is the line's remaining quantity
                                        ' (Quantity minus already checked). For B it is line-level
                                        ' and repeats on each batch row of the same line; it is
                                        ' not the batch's own quantity.
                                        oDBDS_PRM1.SetValue("U_ChkQty", i, Trim(RecordSet1(i)("待送检数量")))
                                        oDBDS_PRM1.SetValue("U_Unit", i, Trim(RecordSet1(i)("采购计量单位")))
                                        oDBDS_PRM1.SetValue("U_CardCode", i, Trim(RecordSet1(i)("供应商代码")))
                                        oDBDS_PRM1.SetValue("U_CardName", i, Trim(RecordSet1(i)("供应商名称")))

                                    Next
                                    ' The matrix shows nothing until this call copies the data
                                    ' source rows into it.
                                    oMatrix.LoadFromDataSource()
                                End If


                            Catch ex As Exception
                                ' On failure the popup stays open so the user can retry, but the
                                ' parent matrix has already been cleared and may hold some rows in
                                ' its data source.
                                oParentForm.Freeze(False)
                                SboApplication.MessageBox(ex.Message, 1, "Ok", "", "")
                                Exit Sub
                            End Try
                            oParentForm.Freeze(False)
                            ' Closing the popup raises et_FORM_CLOSE, which removes the parent
                            ' mapping used above.
                            oForm.Close()
                        ElseIf oSelect.Count = 0 Then
                            SboApplication.SetStatusBarMessage("请选择数据!", SAPbouiCOM.BoMessageTime.bmt_Short)
                        End If

                    End If

                    ' DataLoad builds a filter from the partner code (exact match), the partner
                    ' name (contains) and the PDDoc entry. Every user value has its single quotes
                    ' doubled before being embedded as an N'' literal.
                    If pVal.ItemUID = "DataLoad" And pVal.BeforeAction = False Then
                        Dim LoadSql As String = ""
                        Dim RecordSet As DataRow()
                        Dim vSql As String = ""
                        Dim vDocType As String = oForm.DataSources.UserDataSources.Item("DocType").Value
                        ' At least one of code or name is required; PDDoc alone is not enough to
                        ' search.
                        If Trim(oForm.Items.Item("CardCode").Specific().String) = "" And Trim(oForm.Items.Item("CardName").Specific().String) = "" Then
                            SboApplication.SetStatusBarMessage("请录入要查询的客户编码或者包含的客户名称！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub

                        End If
                        If vDocType = "B" Then
                            If Trim(oForm.Items.Item("CardCode").Specific().String) <> "" Then
                                vSql = "AND T0.CardCode = N'" & Replace(Trim(oForm.Items.Item("CardCode").Specific().String), "'", "''") & "'"
                            End If
                            If Trim(oForm.Items.Item("CardName").Specific().String) <> "" Then
                                ' For receipts the name filter compares against the current
                                ' business partner name in OCRD, not the name stored on the
                                ' document.
                                vSql = vSql & " AND T3.CardName LIKE N'%" & Replace(Trim(oForm.Items.Item("CardName").Specific().String), "'", "''") & "%' "
                            End If
                            If Trim(oForm.Items.Item("PDDoc").Specific().String) <> "" Then
                                vSql = vSql & "AND T0.DocEntry = N'" & Replace(Trim(oForm.Items.Item("PDDoc").Specific().String), "'", "''") & "'"
                            End If
                            ' DISTINCT collapses identical batch rows. Part A keeps only
                            ' non-canceled inventory-item receipt lines in the whsCodeForTest
                            ' warehouse that still have quantity left to check; part B attaches
                            ' batch details the same way as the Select detail query.
                            LoadSql = "SELECT	DISTINCT '采购收货' 数据源,A.DocEntry '采购收货内部编号',	 " & vbCrLf &
                                     "		A.DocNum '采购收货单',	 " & vbCrLf &
                                     "		A.LineNum '行号',	 " & vbCrLf &
                                     "       A.采购订单内部单号,	 " & vbCrLf &
                                     "       A.采购订单行号,	 " & vbCrLf &
                                     "		A.ItemCode '物料代码',	 " & vbCrLf &
                                     "		A.ItemName '物料名称',	 " & vbCrLf &
                                     "		A.U_ItemGG '规格型号',	 " & vbCrLf &
                                     "		B.DistNumber '批次编号',	 " & vbCrLf &
                                     "		CASE  WHEN ISNULL(B.DistNumber,'') = ''  THEN A.WhsCode ELSE B.LocCode END '仓库',	 " & vbCrLf &
                                     "		CASE  WHEN ISNULL(B.DistNumber,'') = ''  THEN A.Quantity ELSE  B.Quantity END  '数量',	 " & vbCrLf &
                                     "		ISNULL(A.U_ChkQty,0)   '待送检数量',	 " & vbCrLf &
                                     "		B.AllocQty '已分配'	 " & vbCrLf &
                                     "FROM (	 " & vbCrLf &
                                     "		SELECT	T0.DocEntry ,	 " & vbCrLf &
                                     "				T0.DocNum,	 " & vbCrLf &
                                     "				t1.BaseEntry 采购订单内部单号,	 " & vbCrLf &
                                     "				t1.BaseLine  采购订单行号,	 " & vbCrLf &
                                     "				T0.CardCode,	 " & vbCrLf &
                                     "				T3.CardName, 	 " & vbCrLf &
                                     "				T1.LineNum,	 " & vbCrLf &
                                     "				T1.ItemCode,	 " & vbCrLf &
                                     "				T2.ItemName,	 " & vbCrLf &
                                     "				T2.U_ItemGG,	 " & vbCrLf &
                                     "				T1.WhsCode,	 " & vbCrLf &
                                     "				T1.Quantity, 	 " & vbCrLf &
                                     "				ISNULL(T1.Quantity,0)- ISNULL(T1.U_ChkQty,0) AS  	U_ChkQty  	 " & vbCrLf &
                                     "		FROM OPDN T0	INNER JOIN PDN1 T1 ON T0.DocEntry  = T1.DocEntry	 " & vbCrLf &
                                     "						INNER JOIN OITM T2 ON T1.ItemCode  = T2.ItemCode	 " & vbCrLf &
                                     "						INNER JOIN OCRD T3 ON T0.CardCode  = T3.CardCode 	 " & vbCrLf &
                                     "		WHERE T0.CANCELED <> N'Y' and t2.InvntItem = 'Y' AND T1.WhsCode = N'" & Trim(whsCodeForTest) & "' AND T1.Quantity > ISNULL(T1.U_ChkQty,0) " & vSql &
                                     "	   ) A 	 " & vbCrLf &
                                     "			LEFT JOIN (	 " & vbCrLf &
                                     "						SELECT	T3.[ApplyEntry],	 " & vbCrLf &
                                     "								T3.[AppDocNum]		,	 " & vbCrLf &
                                     "								T3.[ApplyLine],	 " & vbCrLf &
                                     "								MIN(T0.[ItemCode]) AS ItemCode,	 " & vbCrLf &
                                     "								MIN(T0.[DistNumber]) AS [DistNumber] ,	 " & vbCrLf &
                                     "								T3.[LocCode]	,	 " & vbCrLf &
                                     "								SUM(T2.[Quantity]) AS [Quantity],	 " & vbCrLf &
                                     "								SUM(T2.[AllocQty])	AS [AllocQty] 	 " & vbCrLf &
                                     "						FROM OBTN T0	INNER  JOIN [dbo].[ITL1] T2  ON  T2.[ItemCode] = T0.[ItemCode]  AND  T2.[SysNumber] = T0.[SysNumber]   	 " & vbCrLf &
                                     "										INNER  JOIN [dbo].[OITL] T3  ON  T3.[LogEntry] = T2.[LogEntry] 	 " & vbCrLf &
                                     "										LEFT OUTER  JOIN [dbo].[OBTQ] T4 ON T4.[ItemCode] = T0.[ItemCode]	AND  T4.[SysNumber] = T0.[SysNumber]  	 " & vbCrLf &
                                     "																				AND  T4.[WhsCode] = T3.[LocCode]	 " & vbCrLf &
                                     "						WHERE T3.ApplyType = N'20' 	 " & vbCrLf &
                                     "						GROUP BY T3.[TransId],T3.[ApplyEntry],T3.[ApplyLine],T3.[AppDocNum],T3.[LocCode]	 " & vbCrLf &
                                     "						) B ON A.DocEntry = B.ApplyEntry AND A.LineNum  = B.ApplyLine	 " & vbCrLf &
                                     "ORDER BY A.DocEntry,A.LineNum "
                        ElseIf vDocType = "A" Then
                            If Trim(oForm.Items.Item("CardCode").Specific().String) <> "" Then
                                ' Plan rows keep the partner on their own header fields U_CardCode
                                ' and U_CardName, so the filter targets those.
                                vSql = "AND T0.U_CardCode = N'" & Replace(Trim(oForm.Items.Item("CardCode").Specific().String), "'", "''") & "'"
                            End If
                            If Trim(oForm.Items.Item("CardName").Specific().String) <> "" Then
                                vSql = vSql & " AND T0.U_CardName LIKE N'%" & Replace(Trim(oForm.Items.Item("CardName").Specific().String), "'", "''") & "%' "
                            End If
                            If Trim(oForm.Items.Item("PDDoc").Specific().String) <> "" Then
                                vSql = vSql & "AND T0.DocEntry = N'" & Replace(Trim(oForm.Items.Item("PDDoc").Specific().String), "'", "''") & "'"
                            End If
                            ' Only plans with PostType 'A' and Status 'C' whose lines still have
                            ' planned quantity above the checked quantity are listed.
                            LoadSql = "select '收货计划' 数据源,t0.DocEntry 收货计划内部单号,t1.LineId 行号,t1.U_ItemCode 物料代码,t1.U_ItemName 物料名称,t1.U_ItemGG 规格型号,t1.U_BATCH 批次编号," & vbCrLf _
                                        & "t1.U_WhsCode 仓库,isnull(t1.U_PlQty,0) 数量,isnull(t1.U_PlQty,0)-isnull(t1.U_CheckQty,0) 待送检数量,t1.U_BaseEntry 采购订单内部单号,t1.U_BaseLine 采购订单行号" & vbCrLf _
                                        & "from [@SJ_REPL] t0 left join [@SJ_REPL1] t1 on t0.DocEntry=t1.DocEntry" & vbCrLf _
                                        & "where t0.U_PostType='A' and t0.U_Status='C' and t1.U_PlQty-isnull(t1.U_CheckQty,0)>0 " & vSql
                        ElseIf vDocType = "C" Then
                            If Trim(oForm.Items.Item("CardCode").Specific().String) <> "" Then
                                vSql = "AND T0.CardCode = N'" & Replace(Trim(oForm.Items.Item("CardCode").Specific().String), "'", "''") & "'"
                            End If
                            If Trim(oForm.Items.Item("CardName").Specific().String) <> "" Then
                                vSql = vSql & " AND T0.CardName LIKE N'%" & Replace(Trim(oForm.Items.Item("CardName").Specific().String), "'", "''") & "%' "
                            End If
                            If Trim(oForm.Items.Item("PDDoc").Specific().String) <> "" Then
                                vSql = vSql & "AND T0.DocEntry = N'" & Replace(Trim(oForm.Items.Item("PDDoc").Specific().String), "'", "''") & "'"
                            End If
                            ' Purchase orders are listed only when the document is not closed or
                            ' canceled, the line is open, quantity remains to be checked, and the
                            ' item has u_MaChk set to 'Y'. The hidden key columns 内部编号 and 内部行编号
                            ' are what Select reads.
                            LoadSql = "select	t0.DocNum as [采购订单], " & vbCrLf &
                                      "		t1.VisOrder + 1 as [行号], " & vbCrLf &
                                            "		t1.ItemCode as [物料代码], " & vbCrLf &
                                          "		isnull(t2.ItemName,'') as [物料描述], " & vbCrLf &
                                          "		isnull(t2.U_ItemGG,'') as [规格型号], " & vbCrLf &
                                          "		t1.Quantity as [订单数量], " & vbCrLf &
                                          "		t1.Quantity  - ISNULL(t1.U_ChkQty,0) as [剩余送检数量], " & vbCrLf &
                                          "		t1.WhsCode as [仓库], " & vbCrLf &
                                          "		isnull(t1.Currency,'') as [币种], " & vbCrLf &
                                          "		isnull(t1.unitMsr,'') as [采购计量单位], " & vbCrLf &
                                          "		t0.docdate as [过账日期], " & vbCrLf &
                                          "		t0.DocDueDate as [交货日期], " & vbCrLf &
                                          "		t0.DocEntry as [内部编号], " & vbCrLf &
                                          "		t1.LineNum as [内部行编号] " & vbCrLf &
                                     "from OPOR t0  " & vbCrLf &
                                     "    inner join POR1 t1 on t0.DocEntry = t1.DocEntry  " & vbCrLf &
                                       "	inner join OITM t2 on t1.ItemCode = t2.ItemCode " & vbCrLf &
                                     "where t0.DocStatus <> 'C' and t0.CANCELED <> 'Y' and t1.LineStatus = 'O' and t1.Quantity - ISNULL(t1.U_ChkQty,0) > 0 " & vSql & vbCrLf &
                                       "	and isnull(t2.u_MaChk,'N') = 'Y'" & vbCrLf &
                                     "order by t0.DocEntry,t1.VisOrder "
                        End If


                        ' The query is run once here only to test for rows, then a second time by
                        ' the DataTable, which the grid needs.
                        RecordSet = PublicClass.PublicFun.Get_DataRow(LoadSql, Connection, "")
                        If RecordSet.Length > 0 Then
                            oForm.Freeze(True)
                            Dim oGrid As SAPbouiCOM.Grid = oForm.Items.Item("Grid").Specific
                            Dim oDT_Temp As SAPbouiCOM.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            ' The query is executed on data table index 0 while the grid binds to
                            ' the table named DataTable, so this relies on that table being the
                            ' form's first data table.
                            oForm.DataSources.DataTables.Item(0).ExecuteQuery(LoadSql)
                            oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            ' All columns are read-only, so the grid serves only for choosing
                            ' rows; sorting stays possible because Select maps grid rows back to
                            ' DataTable rows.
                            For i As Integer = 0 To oGrid.Columns.Count - 1
                                oGrid.Columns.Item(i).Editable = False
                                oGrid.Columns.Item(i).TitleObject.Sortable = True

                            Next
                            If vDocType = "B" Then
                                ' The receipt key column is hidden by zero width rather than
                                ' removed, because Select still reads it from the DataTable.
                                oGrid.Columns.Item("采购收货内部编号").Width = 0
                                ' Setting LinkedObjectType puts a link arrow on the column so the
                                ' user can open the document or item from the grid.
                                CObj(oGrid.Columns.Item("采购收货单")).LinkedObjectType = "20"
                            ElseIf vDocType = "C" Then
                                CObj(oGrid.Columns.Item("内部编号")).LinkedObjectType = "22"
                            End If
                            CObj(oGrid.Columns.Item("物料代码")).LinkedObjectType = "4"
                            oForm.Freeze(False)
                        Else
                            SboApplication.SetStatusBarMessage("当前无满足条件数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            ' The grid is emptied when nothing matches, so rows from an earlier
                            ' search cannot be selected with the new criteria.
                            Dim oGrid As SAPbouiCOM.Grid = oForm.Items.Item("Grid").Specific
                            oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            oGrid.DataTable.Clear()
                        End If


                    End If
#End Region
                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    ' Cleanup runs before the close completes. It drops the entry in
                    ' Form_ModuleHas keyed by the parent UID and then this popup's own mapping,
                    ' and the ContainsKey guard makes a second close event harmless.
                    If pVal.BeforeAction = True Then
                        If Module_FormModuleHas.ContainsKey(pVal.FormUID) Then
                            Form_ModuleHas.Remove(Module_FormModuleHas(pVal.FormUID).ToString)
                            Module_FormModuleHas.Remove(pVal.FormUID)
                        End If
                    End If

            End Select
        Catch ex As Exception
            ' Any unhandled error in the handler is shown in full on the status bar instead of
            ' being raised to the caller.
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try

    End Sub
    ''' <summary>
    ''' The popup handles no menu commands; the override is empty.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

    End Sub
End Class
End Namespace
