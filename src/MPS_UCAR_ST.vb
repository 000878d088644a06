' Runs a pick form that lists open request lines from [@SJ_MMSSDLR]/[@SJ_MMSSDLR1] and copies
' chosen ones into matrix "Mat1" of the form mapped to it in GlobalObject.Module_FormModuleHas.
' "DataLoad" queries lines with status Y and an unpicked quantity, optionally narrowed to the
' "CardCode" partner, and binds them to the grid. "Select" rejects lines already in the target,
' reloads the chosen ones with stock figures, and appends them to @SJ_MMSUCAR1. It then renumbers
' the rows, writes the distinct ship-to codes into U_Note and closes this form. Closing removes
' the form's mapping entries.
Namespace MMS
Public Class MPS_UCAR_ST
    Inherits BaseForm
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim thisForm As SAPbouiCOM.Form
        Dim sql As String = ""
        Dim oGrid As SAPbouiCOM.Grid
        Dim oSelRows As SAPbouiCOM.SelectedRows

        Dim ColBaseEntryArr As String = ""
        Dim ColCardCodeArr As String = ""
        thisForm = GlobalObject.SboApplication.Forms.Item(FormUID)
        ' The grid is looked up for every event type, before the Select Case.
        oGrid = TryCast(thisForm.Items.Item("Grid").Specific, SAPbouiCOM.Grid)
        Select Case pVal.EventType
            Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                If pVal.ItemUID = "CardCode" Then
                    If pVal.BeforeAction = False Then
                        Try
                            ' After the choose-from-list closes, the value at index 0 of the
                            ' selection is written into the "CardCode" field; any error here is
                            ' discarded.
                            thisForm.Items.Item("CardCode").Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(thisForm, pVal, "CardCode", 0)
                        Catch ex As Exception
                        End Try
                    End If
                End If
            Case SAPbouiCOM.BoEventTypes.et_CLICK
                If pVal.ItemUID = "DataLoad" Then
                    If pVal.BeforeAction = False Then
                        Dim SearchTerm3 As String = ""
                        ' A blank CardCode leaves the filter empty, so lines for every partner are
                        ' listed.
                        If Trim(thisForm.Items.Item("CardCode").Specific.string) <> "" Then
                            SearchTerm3 = " and t0.U_CardCode = '" & Replace(Trim(thisForm.Items.Item("CardCode").Specific.string), "'", "''") & "'"
                        End If

                        ' Lists lines whose requested quantity minus picked quantity is above zero
                        ' on headers with status N'Y'. For example, U_Qty 10 and U_PickQty 4 show
                        ' 6 as "未清数量". The constant N'SJ_SDLR' fills the base-type column.
                        sql = "select t0.DocEntry as [基本代码],t0.DocNum as [基本参考],t1.LineId as [基本行],N'SJ_SDLR' as [基本类型]  
		,isnull(t0.U_CardCode,'') as [业务伙伴编码],isnull(t0.U_CardName,'') as [业务伙伴名称]  
		,isnull(t1.U_BaseEntry,'') as [销售订单],t5.Name as [订单类型], isnull(t1.U_BaseLine,'') as [销售行]  
		,isnull(t1.U_ItemCode,'') as [物料编码],isnull(t1.U_ItemName,'') as [物料描述]  
		,isnull(t1.U_Qty,0) as [请求数量], isnull(t1.U_Qty,0) - isnull(t1.U_PickQty,0) as [未清数量]  
		,isnull(t1.U_WhsCode,0) as [仓库]
		,isnull(t6.OnHand,0) as [仓库中的数量]
		,isnull(t2.ShipToCode,'') as [送达到],isnull(t2.Address2,'') as [送达地址]  
from  [@SJ_MMSSDLR] t0   
	inner join [@SJ_MMSSDLR1] t1 on t0.DocEntry = t1.DocEntry  
	left join ORDR t2 on t2.DocEntry = t1.U_BaseEntry  
	left join RDR1 t3 on t3.docentry = t1.U_BaseEntry and t3.LineNum = t1.U_BaseLine  
	left join OITM t4 on t4.itemcode = t1.u_itemcode 
	left join [@SJ_DOCT] t5 on t5.Code = t2.U_RefType    
	left join OITW t6 on t6.ItemCode = t1.U_ItemCode and t6.WhsCode = t1.U_WhsCode   
where isnull(t1.U_Qty,0) - isnull(t1.U_PickQty,0) >0 and t0.U_Status = N'Y' " & SearchTerm3 & " 
order by t2.DocEntry,t3.LineNum "
                        ' The query is run once through Get_DataRow only to test for rows; the
                        ' grid itself is filled by running the same SQL again on the form's
                        ' DataTable.
                        Dim Source As DataRow() = PublicClass.PublicFun.Get_DataRow(sql, GlobalObject.Connection, "")
                        If Source.Length > 0 Then
                            Try
                                thisForm.Freeze(True)
                                ' The grid is bound to the "DataTable" source, while ExecuteQuery
                                ' fills DataTables.Item(0). The grid shows the result only when
                                ' these are the same table.
                                oGrid.DataTable = thisForm.DataSources.DataTables.Item("DataTable")
                                thisForm.DataSources.DataTables.Item(0).ExecuteQuery(sql)
                                ' Links three columns to SAP object types and hides the key and
                                ' type columns. "基本代码" stays in the DataTable, where the Select
                                ' branch reads it.
                                oGrid.Columns.Item("销售订单").LinkedObjectType = "17"
                                oGrid.Columns.Item("业务伙伴编码").LinkedObjectType = "2"
                                oGrid.Columns.Item("仓库").LinkedObjectType = "64"
                                oGrid.Columns.Item("基本代码").Visible = False
                                oGrid.Columns.Item("基本类型").Visible = False
                                Dim i As Integer
                                ' Sorting is enabled on every column only when the query returned
                                ' rows.
                                If oGrid.DataTable.Rows.Count > 0 Then
                                    For i = 0 To oGrid.Columns.Count - 1
                                        oGrid.Columns.Item(i).TitleObject.Sortable = True
                                    Next
                                End If
                            Catch ex As Exception
                            Finally
                                ' Unfreezing in Finally keeps a failure while binding from leaving
                                ' the form frozen.
                                thisForm.Freeze(False)
                            End Try
                        Else
                            ' With no matching lines the grid is still bound and cleared, so
                            ' results from an earlier load do not remain.
                            oGrid.DataTable = thisForm.DataSources.DataTables.Item("DataTable")
                            oGrid.DataTable.Clear()
                            GlobalObject.SboApplication.SetStatusBarMessage("当前条件未找到数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            BubbleEvent = False
                        End If

                    End If
                ElseIf pVal.ItemUID = "Select" Then
                    If pVal.BeforeAction = False Then
                        ' SelectIndex becomes an SQL IN list of "DocEntry*LineId" keys. The
                        ' closing empty literal absorbs the trailing comma, e.g. two picks give
                        ' ('12*1','12*3','').
                        Dim SelectIndex As String = "("
                        ' hasSo holds the base entry/line pairs already in the target matrix,
                        ' keyed as "U_BaseEntry*U_BaseLine".
                        Dim hasSo As New Hashtable
                        Dim hasItem As New Hashtable
                        ' hasWhs holds the distinct ship-to codes already added to Note.
                        Dim hasWhs As New Hashtable
                        Dim sSQL As String
                        Dim Find_DataRow As DataRow()
                        Dim i As Integer = 0
                        Dim oMatrix As SAPbouiCOM.Matrix
                        oGrid = TryCast(thisForm.Items.Item("Grid").Specific, SAPbouiCOM.Grid)
                        oSelRows = oGrid.Rows.SelectedRows
                        If oSelRows.Count > 0 Then
                            GlobalObject.SboApplication.SetStatusBarMessage("正在准备数据，请稍后!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            ' The target form is the one whose UID is mapped to this form's UID in
                            ' Module_FormModuleHas.
                            Dim oform As SAPbouiCOM.Form = GlobalObject.SboApplication.Forms.Item(GlobalObject.Module_FormModuleHas(pVal.FormUID))
                            oMatrix = oform.Items.Item("Mat1").Specific
                            i = 0
                            Dim Note As String = ""
                            Dim UserCodes As String = ""
                            Dim dbMat As SAPbouiCOM.DBDataSource = oform.DataSources.DBDataSources.Item("@SJ_MMSUCAR1")
                            Dim dbMain As SAPbouiCOM.DBDataSource = oform.DataSources.DBDataSources.Item("@SJ_MMSUCAR")
                            ' Pending matrix edits are flushed into @SJ_MMSUCAR1 first, so the
                            ' duplicate scan and the appends below see current data.
                            oMatrix.FlushToDataSource()
                            Dim j As Integer
                            ' Records each base entry/line pair already in the target, skipping
                            ' rows where either part is blank.
                            For j = 0 To dbMat.Size - 1
                                If Trim(dbMat.GetValue("U_BaseEntry", j)) <> "" AndAlso Trim(dbMat.GetValue("U_BaseLine", j)) <> "" Then
                                    If hasSo.ContainsKey(Trim(dbMat.GetValue("U_BaseEntry", j)) & "*" & Trim(dbMat.GetValue("U_BaseLine", j))) = False Then
                                        hasSo.Add(Trim(dbMat.GetValue("U_BaseEntry", j)) & "*" & Trim(dbMat.GetValue("U_BaseLine", j)), 1)
                                    End If
                                End If
                            Next
                            For i = 0 To oSelRows.Count - 1
                                ' Selected rows are read in selection order. If any one is already
                                ' in the target, the whole selection is refused before anything is
                                ' added.
                                If hasSo.ContainsKey(Trim(oGrid.DataTable.GetValue("基本代码", oGrid.GetDataTableRowIndex(oSelRows.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))) & "*" & Trim(oGrid.DataTable.GetValue("基本行", oGrid.GetDataTableRowIndex(oSelRows.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder))))) = True Then
                                    GlobalObject.SboApplication.SetStatusBarMessage("请求单号 [" & Trim(oGrid.DataTable.GetValue("基本代码", oGrid.GetDataTableRowIndex(oSelRows.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))) & "] 行 [" & Trim(oGrid.DataTable.GetValue("基本行", oGrid.GetDataTableRowIndex(oSelRows.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))) & "]已经选择，不允许重复选择!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                    BubbleEvent = False
                                    Exit Sub
                                End If
                                SelectIndex += "'" & Trim(oGrid.DataTable.GetValue("基本代码", oGrid.GetDataTableRowIndex(oSelRows.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))) & "*" & Trim(oGrid.DataTable.GetValue("基本行", oGrid.GetDataTableRowIndex(oSelRows.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))) & "',"
                            Next
                            SelectIndex += "'')"

                            ' Reloads only the selected lines by matching DocEntry*LineId against
                            ' SelectIndex. Subquery t7 sums OnHand per item over the distinct
                            ' warehouses used by the selected lines, so "存货量" covers all of them
                            ' and "仓库中的数量" only the line's own warehouse. For example, 5 in W1 and
                            ' 3 in W2 give 8, and 5 or 3.
                            sSQL = "select t0.DocEntry as [基本代码],t0.DocNum as [基本参考],t1.LineId as [基本行],N'SJ_SDLR' as [基本类型]  
		,isnull(t0.U_CardCode,'') as [业务伙伴编码],isnull(t0.U_CardName,'') as [业务伙伴名称]    
		,isnull(t2.ShipToCode,'') as [送达到],isnull(t2.Address2,'') as [送达地址]    
		,isnull(t2.U_RefType,'') as [订单参考类型],isnull(t1.U_BaseEntry,'') as [销售订单],isnull(t1.U_BaseLine,'') as [销售行]    
		,isnull(t1.U_ItemCode,'') as [物料编码],isnull(t1.U_ItemName,'') as [物料描述]    
		,isnull(t1.U_Qty,0) as [请求数量], isnull(t1.U_Qty,0) - isnull(t1.U_PickQty,0) as [数量]    
		,isnull(t7.OnHand,0) as [存货量], isnull(t6.OnHand,0) as [仓库中的数量]    
		,isnull(t1.U_WhsCode,0) as [仓库],isnull(t1.U_TreeType,'') as [TreeType]    
from  [@SJ_MMSSDLR] t0     
	inner join [@SJ_MMSSDLR1] t1 on t0.DocEntry = t1.DocEntry    
	left join ORDR t2 on t2.DocEntry = t1.U_BaseEntry    
	left join RDR1 t3 on t3.docentry = t1.U_BaseEntry and t3.LineNum = t1.U_BaseLine    
	left join OITM t4 on t4.itemcode = t1.u_itemcode   
	left join [@SJ_DOCT] t5 on t5.Code = t2.U_RefType  
	left join OITW t6 on t6.WhsCode = t1.U_WhsCode and t6.ItemCode = t1.U_ItemCode  
	left join ( select it10.ItemCode,sum(it10.OnHand) as OnHand   
				from OITW it10   
					inner join ( select it20.U_WhsCode   
								 from [@SJ_MMSSDLR1] it20   
								 where convert(nvarchar(30),it20.DocEntry)+'*'+convert(nvarchar(30),it20.LineId) in " & SelectIndex & "  
									and it20.U_WhsCode is not null   
									and it20.U_WhsCode <> ''  
								 group by it20.U_WhsCode   
								 ) it11 on it10.WhsCode = it11.U_WhsCode  
				 group by it10.ItemCode  
				 ) t7 on t7.ItemCode = t1.U_ItemCode      
where isnull(t1.U_Qty,0) - isnull(t1.U_PickQty,0) >0   
	and t0.U_Status = N'Y'   
	and convert(nvarchar(30),t1.DocEntry)+'*'+convert(nvarchar(30),t1.LineId) in " & SelectIndex & "   "
                            Find_DataRow = PublicClass.PublicFun.Get_DataRow(sSQL, GlobalObject.Connection, "")
                            ' If the reload returns nothing, no rows are added, but the form still
                            ' closes below.
                            If Find_DataRow.Length > 0 Then
                                Try
                                    GlobalObject.SboApplication.SetStatusBarMessage("数据准备完成，开始加载数据...!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                    oform.Freeze(True)

                                    For i = 0 To Find_DataRow.Length - 1
                                        GlobalObject.SboApplication.SetStatusBarMessage("正在加载数据...[" & (i + 1).ToString & "/" & Find_DataRow.Length.ToString & "]!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                        ' A record is appended unless the last record has an empty
                                        ' U_BaseEntry, in which case that record is reused. Each
                                        ' loaded line sets U_BaseEntry, so every later line
                                        ' appends.
                                        If dbMat.Size = 0 OrElse (dbMat.Size > 0 AndAlso dbMat.GetValue("U_BaseEntry", dbMat.Size - 1) <> "") Then
                                            dbMat.InsertRecord(dbMat.Size)
                                        End If

                                        ' Every value goes to index Size - 1, the record just
                                        ' appended or reused.
                                        dbMat.SetValue("U_SoEntry", dbMat.Size - 1, Find_DataRow(i).Item("销售订单"))
                                        dbMat.SetValue("U_SoLine", dbMat.Size - 1, Find_DataRow(i).Item("销售行"))
                                        dbMat.SetValue("U_CardCode", dbMat.Size - 1, Find_DataRow(i).Item("业务伙伴编码"))
                                        dbMat.SetValue("U_CardName", dbMat.Size - 1, Find_DataRow(i).Item("业务伙伴名称"))
                                        dbMat.SetValue("U_ShipTo", dbMat.Size - 1, Find_DataRow(i).Item("送达到"))
                                        dbMat.SetValue("U_Address2", dbMat.Size - 1, Find_DataRow(i).Item("送达地址"))
                                        dbMat.SetValue("U_ItemCode", dbMat.Size - 1, Find_DataRow(i).Item("物料编码"))
                                        dbMat.SetValue("U_ItemName", dbMat.Size - 1, Find_DataRow(i).Item("物料描述"))
                                        dbMat.SetValue("U_WhsCode", dbMat.Size - 1, Find_DataRow(i).Item("仓库"))
                                        ' U_Qty receives the open quantity, requested minus
                                        ' picked, not the requested quantity.
                                        dbMat.SetValue("U_Qty", dbMat.Size - 1, Find_DataRow(i).Item("数量"))
                                        dbMat.SetValue("U_BaseEntry", dbMat.Size - 1, Find_DataRow(i).Item("基本代码"))
                                        dbMat.SetValue("U_BaseNum", dbMat.Size - 1, Find_DataRow(i).Item("基本参考"))
                                        dbMat.SetValue("U_BaseLine", dbMat.Size - 1, Find_DataRow(i).Item("基本行"))
                                        dbMat.SetValue("U_BaseType", dbMat.Size - 1, Find_DataRow(i).Item("基本类型"))
                                        dbMat.SetValue("U_TreeType", dbMat.Size - 1, Find_DataRow(i).Item("TreeType"))
                                        dbMat.SetValue("U_RefType", dbMat.Size - 1, Find_DataRow(i).Item("订单参考类型"))
                                        dbMat.SetValue("U_Onhand", dbMat.Size - 1, Find_DataRow(i).Item("存货量"))
                                        dbMat.SetValue("U_tOnHand", dbMat.Size - 1, Find_DataRow(i).Item("仓库中的数量"))
                                    Next

                                    Dim Qty As Double = 0
                                    If dbMat.Size > 0 Then
                                        ' Adds each distinct non-blank ship-to code from rows that
                                        ' have a sales order to Note, each followed by a
                                        ' full-width semicolon and a line break; errors on a row
                                        ' are ignored.
                                        For j = 0 To dbMat.Size - 1
                                            If Trim(dbMat.GetValue("U_SoEntry", j)) <> "" Then
                                                Try
                                                    If Trim(dbMat.GetValue("U_ShipTo", j)) <> "" Then
                                                        If hasWhs.ContainsKey(Trim(dbMat.GetValue("U_ShipTo", j))) = False Then
                                                            hasWhs.Add(Trim(dbMat.GetValue("U_ShipTo", j)), 1)
                                                            Note += Trim(dbMat.GetValue("U_ShipTo", j)) & "；" & vbLf & vbCr
                                                        End If
                                                    End If
                                                Catch ex As Exception
                                                End Try
                                            End If
                                        Next
                                    End If
                                    Dim c As Integer = 0
                                    ' Removes each row with a blank U_SoEntry except the last row,
                                    ' and numbers the kept rows 1, 2, 3 in VisOrder. c advances
                                    ' only when a row is kept, because RemoveRecord shifts later
                                    ' rows down. For example, [A, blank, B, blank] becomes [A, B,
                                    ' blank] with VisOrder 1, 2, 3.
                                    If dbMat.Size > 1 Then
                                        While (c < dbMat.Size)
                                            If c <> dbMat.Size - 1 AndAlso Trim(dbMat.GetValue("U_SoEntry", c)) = "" Then
                                                dbMat.RemoveRecord(c)
                                            Else
                                                dbMat.SetValue("VisOrder", c, c + 1)
                                                c += 1
                                            End If

                                        End While
                                    ElseIf dbMat.Size = 1 Then
                                        ' A single record can only follow loading exactly one
                                        ' line, so i is 1 after the For loop and i - 1 addresses
                                        ' record 0.
                                        dbMat.SetValue("VisOrder", i - 1, 1)
                                    End If
                                    ' Pushes the rebuilt data source back to the matrix so the
                                    ' added rows appear.
                                    oMatrix.LoadFromDataSource()
                                    Try
                                        ' U_Note on the header is replaced, not appended to, with
                                        ' the ship-to list built from all rows.
                                        dbMain.SetValue("U_Note", 0, Note)
                                    Catch ex As Exception
                                    End Try
                                    GlobalObject.SboApplication.SetStatusBarMessage("加载完毕!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                Catch ex As Exception
                                    ' Exiting here skips the Close below, so after a load error
                                    ' this form stays open.
                                    GlobalObject.SboApplication.SetStatusBarMessage("加载失败！ ex - " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                    BubbleEvent = False
                                    Exit Sub
                                Finally
                                    oform.Freeze(False)
                                End Try
                            Else
                            End If
                            ' Reached after a successful load or an empty reload, so the pick form
                            ' closes in both cases.
                            thisForm.Close()

                        ElseIf oSelRows.Count = 0 Then

                            ' With nothing selected, the user is only prompted and the form stays
                            ' open.
                            GlobalObject.SboApplication.SetStatusBarMessage("请选择数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)

                        Else
                        End If
                    End If
                Else

                End If
            Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                If pVal.BeforeAction = True Then
                    '移除Form_ModuleHas的数据
                    Dim sUID As String

                    If GlobalObject.Module_FormModuleHas.ContainsKey(pVal.FormUID) = True Then
                        ' The mapped UID is read before its mapping is removed, since it keys the
                        ' Form_ModuleHas entry.
                        sUID = GlobalObject.Module_FormModuleHas(pVal.FormUID).ToString

                        GlobalObject.Form_ModuleHas.Remove(sUID)
                        GlobalObject.Module_FormModuleHas.Remove(pVal.FormUID)

                    End If

                End If

        End Select
    End Sub

    ''' <summary>
    ''' Menu events are received but not acted on.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

    End Sub

End Class
End Namespace
