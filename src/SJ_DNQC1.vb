' Lets a user look up open delivery notice lines for a customer, optionally narrowed to one
' notice, and copy chosen lines, split by batch, into the line matrix of a parent form. The user
' fills the customer fields by choose-from-list or by typing, clicks DataLoad to fill the grid,
' selects grid rows and clicks Select. Select re-runs the same query filtered to the chosen rows'
' keys, writes each result into the parent's line data source and closes this form. The parent is
' reached through Module_FormModuleHas, keyed by this form's UID, and that entry and its
' Form_ModuleHas counterpart are removed when the form closes.
Namespace MMS
''' <summary>
''' Search popup with no fields of its own; all state lives in its data sources, its grid and the
''' two shared form maps.
''' </summary>
Public Class SJ_DNQC1
    Inherits BaseForm

    ''' <summary>
    ''' Choose-from-list and click work runs only after the action (BeforeAction False), while close
    ''' cleanup runs before it; anything not caught locally ends in the status bar handler at the
    ''' bottom.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim odbdsRate As SAPbouiCOM.DBDataSource
        Dim MatrixRate As SAPbouiCOM.Matrix
        Dim RateItmLine As Integer
        Dim oForm As SAPbouiCOM.Form = Nothing

        ' Looked up once by UID and used by every branch; an unknown UID throws before the Try and
        ' is not caught here.
        oForm = SboApplication.Forms.Item(FormUID)

        Try
            Select Case pVal.EventType


                Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                    If pVal.BeforeAction = False Then
                        ' Each choose-from-list target writes both CardCode and CardName from the
                        ' chosen record, so the pair stays consistent whichever field the user
                        ' picked from. Every assignment has its own empty Try, so a field absent
                        ' from the chosen object leaves that source unchanged and the others still
                        ' run.
                        Select Case pVal.ItemUID
                            Case "CardCode"
                                Try
                                    oForm.DataSources.UserDataSources.Item("CardCode").Value = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CardCode", 0)
                                Catch ex As Exception
                                End Try
                                Try
                                    oForm.DataSources.UserDataSources.Item("CardName").Value = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CardName", 0)
                                Catch ex As Exception
                                End Try
                            Case "CardName"
                                Try
                                    oForm.DataSources.UserDataSources.Item("CardCode").Value = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CardCode", 0)
                                Catch ex As Exception
                                End Try
                                Try
                                    oForm.DataSources.UserDataSources.Item("CardName").Value = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CardName", 0)
                                Catch ex As Exception
                                End Try
                            ' Picking a notice also sets the customer, and its DocEntry goes into
                            ' PDDoc, which DataLoad later uses as the document filter.
                            Case "PDDoc"
                                Try
                                    oForm.DataSources.UserDataSources.Item("CardCode").Value = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CardCode", 0)
                                Catch ex As Exception
                                End Try
                                Try
                                    oForm.DataSources.UserDataSources.Item("CardName").Value = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CardName", 0)
                                Catch ex As Exception
                                End Try
                                Try
                                    oForm.DataSources.UserDataSources.Item("PDDoc").Value = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "DocEntry", 0)
                                Catch ex As Exception
                                End Try
                        End Select
                    End If


                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    ' Only CardCode is checked here, so after a search by name alone the code must
                    ' still be filled before rows can be transferred.
                    If pVal.ItemUID = "Select" And pVal.BeforeAction = False Then
                        Dim oGrid As SAPbouiCOM.Grid
                        Dim oRows As SAPbouiCOM.SelectedRows
                        Dim oRecords() As DataRow
                        Dim SqlStr As String, i As Integer
                        Dim oDBDataSource As SAPbouiCOM.DBDataSource
                        Dim oDBDataSource_Head As SAPbouiCOM.DBDataSource, LineStr As String
                        Dim oParentForm As SAPbouiCOM.Form
                        Dim oMatrix As SAPbouiCOM.Matrix
                        Dim oColumn As SAPbouiCOM.Column
                        Dim CodeStr As String = "("
                        ' SelectStr becomes a SQL IN list of row keys, opened here and closed
                        ' after the loop.
                        Dim SelectStr As String = "("

                        If Trim(oForm.Items.Item("CardCode").Specific.String) = "" Then
                            SboApplication.SetStatusBarMessage("客户编码不能为空，请重新查询数据！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        End If


                        oGrid = oForm.Items.Item("Grid").Specific
                        oRows = oGrid.Rows.SelectedRows
                        If oRows.Count > 0 Then

                            For i = 0 To oRows.Count - 1
                                SelectStr = SelectStr & "'" & Replace(CStr(oGrid.DataTable.GetValue("交货通知单号", oGrid.GetDataTableRowIndex(oRows.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))), "'", "''") & "*" & Replace(CStr(oGrid.DataTable.GetValue("交货通知行号", oGrid.GetDataTableRowIndex(oRows.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))), "'", "''") & "*" & Replace(CStr(oGrid.DataTable.GetValue("批次号", oGrid.GetDataTableRowIndex(oRows.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))), "'", "''") & "',"
                            Next
                            ' The trailing '' closes the list after the last comma, giving
                            ' ('12*1*B01','12*2*',''); the empty key never matches, because the
                            ' SQL key always contains two asterisks.
                            SelectStr = SelectStr + "'')"

                            ' Same selection as DataLoad, but filtered by a key built the same way
                            ' in SQL (casts, and isnull making a missing batch empty), so selected
                            ' rows are re-read from the database rather than copied from the grid.
                            ' With no SJ_BatchSelect row the quantity comparison is null, so the
                            ' remaining quantity is used.
                            SqlStr = "select   '交货通知' as 类别  ,Isnull(t0.U_NumAtCard,'') '客户订单编号', 
                                 isnull(t1.U_BaseEntry,'') as '销售单号', 
							     isnull(t1.U_BaseLine,'') as '销售行号', 
							     isnull(t0.U_CardCode,'') as '客户编号', 
							     isnull(t0.U_CardName,'') as '客户名称', 
		                         isnull(t1.DocEntry,'') as  '交货通知单号',    
								 isnull(t1.LineId,'') '交货通知行号',    
								 isnull(t0.U_IsBatch,'N') '是否指定批次', 
		                         isnull(t1.U_ItemCode,'') '物料代码',
		                         isnull(t4.ItemName,'') '物料名称', 
                                 isnull(t4.U_ItemGG,'') '规格', 
							     isnull(t1.U_WhsCode,'') '仓库编号',  
'" & Replace(MMS_INIT.whsCodeForTest, "'", "''") & "' '待检仓',
'" & Replace(MMS_INIT.whsCodeForMRB, "'", "''") & "' 'MRB仓库',		
                                 isnull(t1.U_Qty, 0)  '数量',  
                                 case when t5.Quantity < isnull(t1.U_Qty,0)- isnull(t1.U_CheckQty,0) then t5.Quantity else isnull(t1.U_Qty,0)- isnull(t1.U_CheckQty,0) end  '待送检数量',
								 isnull(t1.U_CheckQty,0)  '已检数量',
								isnull(t4.SalUnitMsr,'') 单位,
								isnull(t5.DistNumber,'')  批次号
                                from [@SJ_MMSSDLR] t0    
	                                inner join [@SJ_MMSSDLR1] t1 on t0.DocEntry = t1.DocEntry     
	                                left join OITW t3 on t3.WhsCode = t1.U_WhsCode and t3.ItemCode = t1.U_ItemCode   
	                                left join OITM t4 on t4.ItemCode = t1.U_ItemCode 
                                    left join SJ_BatchSelect t5 on t0.DocEntry=t5.DocEntry and t1.LineId=t5.LineId and t1.Object=t5.DocType  
                                where 1=1 
						        and t0.U_Status = N'Y'     
                                and t1.U_Qty-isnull(t1.U_CheckQty,0)>0 
	                            and t0.CANCELED <> N'Y' AND cast(t1.DocEntry as nvarchar(20)) + '*' + cast(t1.LineId as nvarchar(20))+ '*' + cast(isnull(t5.DistNumber,'') as nvarchar(100)) in	 " & SelectStr & "
"


                            oRecords = PublicClass.PublicFun.Get_DataRow(SqlStr, Connection, "")


                            ' The parent form's UID is looked up by this form's UID; a missing
                            ' entry throws and is reported by the outer handler.
                            oParentForm = SboApplication.Forms.Item(Module_FormModuleHas(pVal.FormUID))
                            ' Freezing avoids redrawing the parent for each inserted row; it is
                            ' released in the Catch and again after the Try.
                            oParentForm.Freeze(True)
                            oMatrix = oParentForm.Items.Item("Mat1").Specific
                            ' Matrix and line data source are both cleared, so Select replaces any
                            ' lines already on the parent rather than appending; with an empty
                            ' result the parent is left with no lines and this form still closes.
                            oMatrix.Clear()

                            Dim oCardCodeRecord() As DataRow
                            Dim SqlCardCodeStr As String = ""

                            oDBDataSource = oParentForm.DataSources.DBDataSources.Item("@SJ_DNQC1")
                            oDBDataSource_Head = oParentForm.DataSources.DBDataSources.Item("@SJ_DNQC")
                            oDBDataSource.Clear() ' 清空数据源

                            Try

                                If oRecords.Length > 0 Then

                                    ' The header's customer group comes from the business partner
                                    ' master (OCRD.GroupCode) and is set only when the code is
                                    ' non-empty and found.
                                    If Trim(oForm.DataSources.UserDataSources.Item("CardCode").Value) <> "" Then
                                        SqlCardCodeStr = "SELECT GroupCode FROM OCRD  WHERE CardCode = '" & Replace(Trim(oForm.DataSources.UserDataSources.Item("CardCode").Value), "'", "''") & "' "
                                        RecordSet = PublicClass.PublicFun.Get_DataRow(SqlCardCodeStr, Connection, "")
                                        If RecordSet.Length > 0 Then
                                            oDBDataSource_Head.SetValue("U_CadsGroup", 0, Trim(RecordSet(0)(0)))
                                        End If
                                    End If

                                    ' Rows are inserted at index i, so the matrix follows the
                                    ' query's row order; one line is added per returned row, that
                                    ' is, per batch of each notice line.
                                    For i = 0 To oRecords.Length - 1
                                        oDBDataSource.InsertRecord(i)
                                        oDBDataSource.SetValue("U_ItemCode", i, Trim(oRecords(i)("物料代码")))
                                        oDBDataSource.SetValue("U_ItemName", i, Trim(oRecords(i)("物料名称")))
                                        ' The MRB and from-warehouse values are the same MMS_INIT
                                        ' values on every line; only the to-warehouse comes from
                                        ' the notice line.
                                        oDBDataSource.SetValue("U_MWarehouse", i, Trim(oRecords(i)("MRB仓库")))
                                        oDBDataSource.SetValue("U_FWarehouse", i, Trim(oRecords(i)("待检仓")))
                                        oDBDataSource.SetValue("U_TWarehouse", i, Trim(oRecords(i)("仓库编号")))
                                        oDBDataSource.SetValue("U_ItemGG", i, Trim(oRecords(i)("规格")))
                                        ' The sales document and line that the notice line itself
                                        ' was based on are carried through into U_PurDoc and
                                        ' U_PurLine.
                                        oDBDataSource.SetValue("U_PurDoc", i, Trim(oRecords(i)("销售单号")))
                                        oDBDataSource.SetValue("U_PurLine", i, Trim(oRecords(i)("销售行号")))
                                        oDBDataSource.SetValue("U_IsBatch", i, Trim(oRecords(i)("是否指定批次")))
                                        oDBDataSource.SetValue("U_BatchNo", i, Trim(oRecords(i)("批次号")))
                                        ' Notice number, line and the fixed base type SJ_SDLR tie
                                        ' each new line back to its delivery notice line.
                                        oDBDataSource.SetValue("U_BaseEntry", i, Trim(oRecords(i)("交货通知单号")))
                                        oDBDataSource.SetValue("U_BaseLine", i, Trim(oRecords(i)("交货通知行号")))
                                        oDBDataSource.SetValue("U_BaseType", i, "SJ_SDLR")
                                        ' Quantity still to inspect is U_Qty minus U_CheckQty, for
                                        ' example 10 - 4 = 6, or the row's batch quantity when that
                                        ' is less, so a line of 10 in batches of 6 and 4 gives 6 and
                                        ' 4. Rows where the line's rest is 0 or less are already
                                        ' excluded by the query.
                                        oDBDataSource.SetValue("U_ChkQty", i, Trim(oRecords(i)("待送检数量")))
                                        oDBDataSource.SetValue("U_Unit", i, Trim(oRecords(i)("单位")))
                                        oDBDataSource.SetValue("U_CardCode", i, Trim(oRecords(i)("客户编号")))
                                        oDBDataSource.SetValue("U_CardName", i, Trim(oRecords(i)("客户名称")))


                                    Next
                                    ' The matrix shows data source rows only after this call;
                                    ' without it the inserted rows stay invisible.
                                    oMatrix.LoadFromDataSource()

                                End If
                            Catch ex As Exception
                                ' Unfreezes before the modal message box so the parent can redraw
                                ' while it is open.
                                oParentForm.Freeze(False)
                                SboApplication.MessageBox(ex.Message)
                            End Try

                            oParentForm.Freeze(False)

                            ' Closes whenever rows were selected, whether or not the transfer
                            ' succeeded, which triggers the et_FORM_CLOSE cleanup below.
                            oForm.Close()
                        ElseIf oRows.Count = 0 Then
                            ' With no rows selected the form stays open for another choice.
                            SboApplication.SetStatusBarMessage("请选择数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        End If
                    End If


                    If pVal.ItemUID = "DataLoad" And pVal.BeforeAction = False Then
                        Dim oGrid As SAPbouiCOM.Grid
                        Dim oRecords() As DataRow
                        Dim SqlStr As String, addStr As String = ""

                        ' DataLoad needs a code or a name; a code is matched exactly and takes
                        ' precedence, otherwise the name matches as a substring, e.g. abc gives
                        ' LIKE N'%abc%'.
                        If Trim(oForm.Items.Item("CardCode").Specific.String) = "" AndAlso Trim(oForm.Items.Item("CardName").Specific.String) = "" Then
                            SboApplication.SetStatusBarMessage("请录入要查询的客户编码或者包含的客户名称！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        End If

                        If Trim(oForm.Items.Item("CardCode").Specific.String) <> "" Then
                            addStr = "AND T0.U_CardCode = N'" & Replace(Trim(oForm.Items.Item("CardCode").Specific.String), "'", "''") & "'"
                        Else
                            addStr = " AND T0.U_CardName LIKE N'%" & Replace(Trim(oForm.Items.Item("CardName").Specific.String), "'", "''") & "%' "
                        End If

                        ' A notice number narrows the search to that DocEntry on top of the
                        ' customer filter.
                        If Trim(oForm.Items.Item("PDDoc").Specific.String) <> "" Then
                            addStr = addStr & "AND T0.DocEntry = N'" & Replace(Trim(oForm.Items.Item("PDDoc").Specific.String), "'", "''") & "'"
                        End If

                        ' Lists lines of notices with status Y, not cancelled, with quantity left
                        ' to inspect (U_Qty minus U_CheckQty above 0); the left join to
                        ' SJ_BatchSelect yields one row per batch, or one row with an empty batch
                        ' when none exist.
                        SqlStr = "select   '交货通知' as 类别  ,Isnull(t0.U_NumAtCard,'') '客户订单编号', 
                                 isnull(t1.U_BaseEntry,'') as '销售单号', 
							     isnull(t1.U_BaseLine,'') as '销售行号', 
							     isnull(t0.U_CardCode,'') as '客户编号', 
							     isnull(t0.U_CardName,'') as '客户名称', 
		                         isnull(t1.DocEntry,'') as  '交货通知单号',    
								 isnull(t1.LineId,'') '交货通知行号', 
								 isnull(t0.U_IsBatch,'N') '是否指定批次', 
		                         isnull(t1.U_ItemCode,'') '物料代码',
		                         isnull(t4.ItemName,'') '物料名称', 
                                 isnull(t4.U_ItemGG,'') '规格', 
							     isnull(t1.U_WhsCode,'') '仓库编号',  
'" & Replace(MMS_INIT.whsCodeForTest, "'", "''") & "' '待检仓',
'" & Replace(MMS_INIT.whsCodeForMRB, "'", "''") & "' 'MRB仓库',		
                                 isnull(t1.U_Qty, 0)  '数量',  
                                 case when t5.Quantity < isnull(t1.U_Qty,0)- isnull(t1.U_CheckQty,0) then t5.Quantity else isnull(t1.U_Qty,0)- isnull(t1.U_CheckQty,0) end  '待送检数量',
								 isnull(t1.U_CheckQty,0)  '已检数量',
								isnull(t4.SalUnitMsr,'') 单位,
								isnull(t5.DistNumber,'')  批次号
                                from [@SJ_MMSSDLR] t0    
	                                inner join [@SJ_MMSSDLR1] t1 on t0.DocEntry = t1.DocEntry     
	                                left join OITW t3 on t3.WhsCode = t1.U_WhsCode and t3.ItemCode = t1.U_ItemCode   
	                                left join OITM t4 on t4.ItemCode = t1.U_ItemCode   
                                    left join SJ_BatchSelect t5 on t0.DocEntry=t5.DocEntry and t1.LineId=t5.LineId and t1.Object=t5.DocType
                                where 1=1 
						        and t0.U_Status = N'Y'     
	                            and t0.CANCELED <> N'Y' and t1.U_Qty-isnull(t1.U_CheckQty,0)>0" & addStr & ""


                        ' The SQL runs once through Get_DataRow only to test for rows; the grid is
                        ' then filled by running it again through the form's data table.
                        oRecords = PublicClass.PublicFun.Get_DataRow(SqlStr, Connection, "")
                        If oRecords.Length > 0 Then
                            oForm.Freeze(True)
                            oGrid = oForm.Items.Item("Grid").Specific
                            oForm.DataSources.DataTables.Item("DataTable")
                            oForm.DataSources.DataTables.Item(0).ExecuteQuery(SqlStr)
                            oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            ' Every column is read-only and sortable; sorting does not upset
                            ' Select, which maps selected rows through GetDataTableRowIndex.
                            For i As Integer = 0 To oGrid.Columns.Count - 1
                                oGrid.Columns.Item(i).Editable = False
                                oGrid.Columns.Item(i).TitleObject.Sortable = True
                            Next

                            ' Object type 4 is the SDK's item master, so item codes get a link
                            ' arrow to the item.
                            oGrid.Columns.Item("物料代码").LinkedObjectType = "4"
                            oForm.Freeze(False)
                        Else
                            ' On no match the grid is rebound and cleared so rows from an earlier
                            ' search do not remain selectable.
                            SboApplication.SetStatusBarMessage("当前无满足条件数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            oGrid = oForm.Items.Item("Grid").Specific
                            oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            oGrid.DataTable.Clear()
                        End If
                    End If

                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    If pVal.BeforeAction = True Then
                        ' Form_ModuleHas is cleared with the value read from Module_FormModuleHas,
                        ' so it must go first; removing the map entry first would make that lookup
                        ' fail.
                        If Module_FormModuleHas.ContainsKey(pVal.FormUID) Then
                            Form_ModuleHas.Remove(Module_FormModuleHas(pVal.FormUID).ToString())
                            Module_FormModuleHas.Remove(pVal.FormUID)
                        End If
                    End If
            End Select
        Catch ex As Exception
            ' Full exception text, including the stack, is shown as an error in the status bar.
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' No menu handling; BubbleEvent is left untouched, so menu actions proceed normally.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

    End Sub

End Class
End Namespace
