' Implements a pick-list form that finds purchase-inspection lines with an unqualified quantity
' and copies the chosen ones into the matrix of a parent form. A click on DataLoad filters
' inspection lines by supplier code, purchase order, or both, and shows them in a grid. A click on
' Select reads the selected grid rows, re-queries them by key and writes header and line values
' into the parent's data sources, then closes this form. The two forms are tied through
' Module_FormModuleHas, which maps this form's UID to the parent's UID. That entry is removed when
' this form closes, so DataLoad has to run before Select and the entry must exist when Select is
' clicked.
Namespace MMS
''' <summary>
''' Event handler for the selection form; item events do all the work and menu events are ignored.
''' </summary>
Public Class SJ_QCPS1
    Inherits BaseForm
    ''' <summary>
    ''' Dispatches on event type; every branch except form close acts only after the action
    ''' (BeforeAction False), so it reads values the client has already committed. Any exception
    ''' that escapes the inner handlers is shown as the full exception text on the status bar.
    ''' </summary>
    Public Overrides Sub ItemEvent(FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.Item(FormUID)
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                    If pVal.BeforeAction = False AndAlso pVal.ItemUID = "CardCode" Then
                        Try
                            ' Code and name are both refreshed from the chosen record whichever
                            ' field opened the list, so the pair stays consistent; each assignment
                            ' has its own Try so a failed read leaves the other value as it was.
                            oForm.DataSources.UserDataSources.Item("CardCode").Value = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CardCode", 0)
                        Catch ex As Exception
                        End Try
                        Try
                            oForm.DataSources.UserDataSources.Item("CardName").Value = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CardName", 0)
                        Catch ex As Exception
                        End Try
                    ElseIf pVal.BeforeAction = False AndAlso pVal.ItemUID = "CardName" Then
                        Try
                            ' Same pair update as for CardCode, here started from the name field.
                            oForm.DataSources.UserDataSources.Item("CardCode").Value = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CardCode", 0)
                        Catch ex As Exception

                        End Try

                        Try
                            oForm.DataSources.UserDataSources.Item("CardName").Value = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CardName", 0)
                        Catch ex As Exception

                        End Try

                    ElseIf pVal.BeforeAction = False AndAlso pVal.ItemUID = "PDDoc" Then
                        Try
                            ' The PO filter stores the chosen document's DocEntry, which the load
                            ' query compares with t1.U_PurDoc.
                            oForm.DataSources.UserDataSources.Item("PDDoc").Value = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "DocEntry", 0)
                        Catch ex As Exception

                        End Try
                    End If
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    ' Select needs a supplier code because that code becomes the supplier on the
                    ' parent's header.
                    If pVal.ItemUID = "Select" And pVal.BeforeAction = False Then
                        Dim SqlStr As String
                        Dim Docs As String
                        ' Docs becomes a SQL IN list; it starts with the opening parenthesis and
                        ' is closed by a trailing empty-string item, so the last comma is absorbed
                        ' and the list is never empty.
                        Docs = "("
                        If Trim(oForm.Items.Item("CardCode").Specific.String) = "" Then
                            SboApplication.SetStatusBarMessage("客户编码不能为空，请重新查询数据！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        End If
                        Dim oGrid As SAPbouiCOM.Grid = oForm.Items.Item("Grid").Specific
                        Dim oRows As SAPbouiCOM.SelectedRows = oGrid.Rows.SelectedRows
                        Dim oRow As Integer
                        If oRows.Count > 0 Then
                            ' Type "S" means the rows come from the inspection grid built by
                            ' DataLoad; any other value reads the 单号 column and queries a
                            ' different source.
                            If oForm.DataSources.UserDataSources.Item("Type").Value = "S" Then
                                For oRow = 0 To oRows.Count - 1
                                    Docs = Docs & "'" & oGrid.DataTable.GetValue("内部编号", oGrid.GetDataTableRowIndex(oRows.Item(oRow, SAPbouiCOM.BoOrderType.ot_SelectionOrder))) & "*" & oGrid.DataTable.GetValue("内部行编号", oGrid.GetDataTableRowIndex(oRows.Item(oRow, SAPbouiCOM.BoOrderType.ot_SelectionOrder))) & "',"
                                Next
                                Docs = Docs & "'')"
                                ' Rebuilds the full line data for the chosen keys with the same
                                ' quantity rule as DataLoad; the scrap warehouse is a constant
                                ' from MMS_INIT, with quotes doubled before it is inlined.
                                SqlStr = "select	t0.DocNum as [采购送检单], 
        case when t1.U_BaseType='A' then '收货计划' when t1.U_BaseType='B' then '采购收货' end  检验数据源, 
		t1.VisOrder + 1 as [行次],  
		isnull(t1.U_PODoc,'') as [采购订单],  
		isnull(t1.U_POLine,'') as [采购订单行],  
		isnull(t1.U_ItemCode,'') as [物料编码],  
		isnull(t2.ItemName,'') as [物料描述],  
		isnull(t1.U_ChkQty,0) as [送检数量],  
		case when isnull(U_FResult,'Y') = 'N' and isnull(U_InQty,0) = 0 then t1.U_ChkQty else t1.U_LQty end  as [不合格数量],  
		isnull(t1.U_Unit,'')  as [采购计量单位],  
		isnull(t1.U_BatchNo,'')  as [批次编号],  
		isnull(t1.U_MWarehouse,'') as [MRB仓],  
		isnull(t1.U_TWarehouse,'') as [目标仓],  
		'" & Replace(MMS_INIT.whsCodeForSRC, "'", "''") & "' as [废品仓],  
		isnull(t1.U_MWarehouse,'') as [仓库],  
		t0.U_PrtDate as [送检日期],  
		t1.U_DueDate as [检验日期],  
		isnull(t0.u_cardCode,'') as [供应商编号],  
		isnull(t0.u_cardName,'') as [供应商名称],  
		t0.DocEntry as [内部编号],  
		t1.LineId as [内部行编号]  
from [@SJ_PURC] t0 inner join [@SJ_PURC1] t1 on t0.DocEntry = t1.DocEntry   
	inner join OITM t2 on t2.ItemCode = t1.U_ItemCode 
where t0.U_Status <> 'C'   
	and t1.U_IsCheck = 'Y'  
	and t1.U_IsCreate = 'Y'  
	and ((t1.U_LQty >0 and isnull(U_FResult,'Y') = 'Y') or (isnull(U_FResult,'Y') = 'N' and isnull(U_InQty,0) = 0)) 
    and cast(t1.DocEntry as nvarchar(20)) + '*' + cast(t1.LineId as nvarchar(20)) in " & Docs & "
order by t0.DocEntry,t1.VisOrder "
                                'WSP/WBO检验类型对应的逻辑处理
                            Else
                                ' Other types key each row by the 单号 value alone.
                                For oRow = 0 To oRows.Count - 1
                                    ' Numbers are quoted with embedded apostrophes doubled because
                                    ' they are spliced straight into the SQL text.
                                    Docs = Docs & "'" & Replace(CStr(oGrid.DataTable.GetValue("单号", oGrid.GetDataTableRowIndex(oRows.Item(oRow, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))), "'", "''") & "',"
                                Next
                                Docs = Docs & "'')"
                                SqlStr = " select 'WBO' 数据类型, Isnull(t1.PONUM,'') 采购单号, Isnull(t1.LineNum,'') 行号,Isnull(t1.ItemCode,'') 产品代码, Isnull(t1.ItemName,'') 名称型号,Isnull(t1.SQty,0) 待送检数量,Isnull(t1.UM,'') 单位, Isnull(t1.ID,'') 单号, Isnull(t1.shipId,'') 送货通知单,Isnull( t2.CardCode,'') 供应商代码, Isnull(t2.CardName,'') 供应商名称 from CYRIVIK..shiptzd t1 left join OPOR t2 on t1.PONUM = t2.DocEntry where t1.ID in   " & Docs
                            End If

                            Dim oRecordSet() As DataRow
                            Dim strSql As String
                            ' Result rows are later read by the Chinese column aliases, so the
                            ' aliases in the query and the lookups in the loop below must match.
                            oRecordSet = PublicClass.PublicFun.Get_DataRow(SqlStr, Connection, "")
                            Dim UDOForm As SAPbouiCOM.Form
                            ' The parent form is found through the UID map entry created for this
                            ' form.
                            UDOForm = SboApplication.Forms.Item(Module_FormModuleHas(pVal.FormUID))
                            ' Frozen so that the clear and the row-by-row inserts repaint only
                            ' once.
                            UDOForm.Freeze(True)
                            '刷新的时候应当同时刷新矩阵中的数据
                            Dim oMatrix As SAPbouiCOM.Matrix
                            oMatrix = CType(UDOForm.Items.Item("Mat1").Specific, SAPbouiCOM.Matrix)
                            ' Matrix and line data source are both cleared, so Select replaces
                            ' existing lines rather than appending; an empty result leaves the
                            ' parent with no lines.
                            oMatrix.Clear()

                            strSql = ""
                            Dim oDBDataSource1 As SAPbouiCOM.DBDataSource
                            Dim oDBDataSource As SAPbouiCOM.DBDataSource
                            oDBDataSource1 = UDOForm.DataSources.DBDataSources.Item("@SJ_QCPS1")
                            oDBDataSource = UDOForm.DataSources.DBDataSources.Item("@SJ_QCPS")
                            oDBDataSource1.Clear()
                            Try
                                ' The header supplier is written only when at least one row comes
                                ' back.
                                If oRecordSet.Length > 0 Then
                                    oDBDataSource.SetValue("U_CardCode", 0, Trim(oForm.DataSources.UserDataSources.Item("CardCode").Value))
                                    oDBDataSource.SetValue("U_CardName", 0, Trim(oForm.DataSources.UserDataSources.Item("CardName").Value))
                                    If Trim(oForm.DataSources.UserDataSources.Item("CardCode").Value) <> "" Then
                                        ' The supplier's business-partner group is copied to the
                                        ' header; an unknown code leaves U_CadsGroup unchanged.
                                        strSql = "SELECT GroupCode FROM OCRD  WHERE CardCode = '" & Replace(Trim(oForm.DataSources.UserDataSources.Item("CardCode").Value), "'", "''") & "' "
                                        RecordSet = PublicClass.PublicFun.Get_DataRow(strSql, Connection, "")
                                        If RecordSet.Length > 0 Then
                                            oDBDataSource.SetValue("U_CadsGroup", 0, Trim(RecordSet(0)(0)))
                                        End If
                                    End If
                                    ' Rows are inserted at index oRow in ascending order, so the
                                    ' data source keeps the query's DocEntry, VisOrder order.
                                    For oRow = 0 To oRecordSet.Length - 1
                                        oDBDataSource1.InsertRecord(oRow)
                                        oDBDataSource1.SetValue("U_PchkDoc", oRow, Trim(oRecordSet(oRow)("采购送检单")))
                                        oDBDataSource1.SetValue("U_PchkType", oRow, Trim(oRecordSet(oRow)("检验数据源")))
                                        oDBDataSource1.SetValue("U_PchkLine", oRow, Trim(oRecordSet(oRow)("内部行编号")))
                                        oDBDataSource1.SetValue("U_PurDoc", oRow, Trim(oRecordSet(oRow)("采购订单")))
                                        oDBDataSource1.SetValue("U_PurLine", oRow, Trim(oRecordSet(oRow)("采购订单行")))
                                        oDBDataSource1.SetValue("U_ItemCode", oRow, Trim(oRecordSet(oRow)("物料编码")))
                                        oDBDataSource1.SetValue("U_ItemName", oRow, Trim(oRecordSet(oRow)("物料描述")))
                                        oDBDataSource1.SetValue("U_ChkQty", oRow, Trim(oRecordSet(oRow)("送检数量")))
                                        ' U_LQty and U_OutQty both start from the unqualified
                                        ' quantity: a failed line with InQty 0 and ChkQty 100
                                        ' gives 100 for both, while a passed line with U_LQty 7
                                        ' gives 7.
                                        oDBDataSource1.SetValue("U_LQty", oRow, Trim(oRecordSet(oRow)("不合格数量")))
                                        oDBDataSource1.SetValue("U_OutQty", oRow, Trim(oRecordSet(oRow)("不合格数量")))
                                        oDBDataSource1.SetValue("U_BatchNo", oRow, Trim(oRecordSet(oRow)("批次编号")))
                                        oDBDataSource1.SetValue("U_Unit", oRow, Trim(oRecordSet(oRow)("采购计量单位")))
                                        oDBDataSource1.SetValue("U_MWhsCode", oRow, Trim(oRecordSet(oRow)("MRB仓")))
                                        oDBDataSource1.SetValue("U_GWhsCode", oRow, Trim(oRecordSet(oRow)("目标仓")))
                                        oDBDataSource1.SetValue("U_SWhsCode", oRow, Trim(oRecordSet(oRow)("废品仓")))
                                        oDBDataSource1.SetValue("U_CardCode", oRow, Trim(oRecordSet(oRow)("供应商编号")))
                                        oDBDataSource1.SetValue("U_CardName", oRow, Trim(oRecordSet(oRow)("供应商名称")))
                                    Next
                                    ' The matrix is reloaded only after every record is set, which
                                    ' is when the new lines appear.
                                    oMatrix.LoadFromDataSource()
                                End If
                            Catch ex As Exception
                                ' The parent is unfrozen before the message box appears, so the
                                ' box and the form stay usable.
                                UDOForm.Freeze(False)
                                '在取基础数据的时候要进行异常处理
                                SboApplication.MessageBox(ex.Message, 1, "Ok", "", "")
                            End Try
                            UDOForm.Freeze(False)
                            ' This form closes after any Select that had rows selected, including
                            ' one that hit an error.
                            oForm.Close()
                        ElseIf oRows.Count = 0 Then
                            ' With nothing selected the form stays open so the user can pick rows.
                            SboApplication.SetStatusBarMessage("请选择数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        End If
                    End If
                    ' DataLoad needs at least one filter; when both are given they are combined
                    ' with AND.
                    If pVal.ItemUID = "DataLoad" And pVal.BeforeAction = False Then
                        Dim strSql As String
                        Dim oRecordSet() As DataRow
                        Dim subsql As String
                        subsql = ""
                        If Trim(oForm.Items.Item("CardCode").Specific.String) = "" AndAlso Trim(oForm.Items.Item("PDDoc").Specific.String) = "" Then
                            SboApplication.SetStatusBarMessage("请录入要查询的客户编码或采购订单编号！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        End If
                        If Trim(oForm.Items.Item("CardCode").Specific.String) <> "" Then
                            ' Filters are appended after the fixed WHERE conditions; each value is
                            ' trimmed and its quotes doubled.
                            subsql = "AND T0.U_CardCode = '" & Replace(Trim(oForm.Items.Item("CardCode").Specific.String), "'", "''") & "'"
                        End If
                        If Trim(oForm.Items.Item("PDDoc").Specific.String) <> "" Then
                            subsql = subsql & "AND t1.U_PurDoc = '" & Replace(Trim(oForm.Items.Item("PDDoc").Specific.String), "'", "''") & "'"
                        End If

                        ' Lists open inspection lines (header status not 'C') that were checked,
                        ' created and not returned, and that have an unqualified quantity: either
                        ' U_LQty above zero on a passed result (null counts as 'Y'), or a failed
                        ' result with nothing received, where the whole U_ChkQty counts as
                        ' unqualified.
                        strSql = "select	t0.DocNum as [采购送检单], 
		t1.VisOrder + 1 as [行次],  
		t1.U_PurDoc as [采购订单],  
		t1.U_ItemCode as [物料编码],  
		isnull(t2.ItemName,'') as [物料描述],  
		case when isnull(U_FResult,'Y') = 'N' and isnull(U_InQty,0) = 0 then t1.U_ChkQty else t1.U_LQty end  as [不合格数量],  
		t1.U_TWarehouse as [仓库],  
		t0.U_PrtDate as [送检日期],  
		t1.U_DueDate as [检验日期],  
		t0.DocEntry as [内部编号],  
		t1.LineId as [内部行编号]  
from [@SJ_PURC] t0 inner join [@SJ_PURC1] t1 on t0.DocEntry = t1.DocEntry   
	inner join OITM t2 on t2.ItemCode = t1.U_ItemCode 
where t0.U_Status <> 'C'   
	and t1.U_IsCheck = 'Y'  
	and t1.U_IsCreate = 'Y'  
	and isnull(t1.U_IsReturn,'N') = 'N'  
	and ((t1.U_LQty >0 and isnull(U_FResult,'Y') = 'Y') or (isnull(U_FResult,'Y') = 'N' and isnull(U_InQty,0) = 0)) 
" & subsql & "
order by t0.DocEntry,t1.VisOrder "
                        ' Runs the query through Get_DataRow only to learn whether any rows match;
                        ' the grid itself is filled by a second execution of the same SQL.
                        oRecordSet = PublicClass.PublicFun.Get_DataRow(strSql, Connection, "")
                        If oRecordSet.Length > 0 Then
                            Try
                                oForm.Freeze(True)
                                Dim oGrid As SAPbouiCOM.Grid
                                oGrid = CType(oForm.Items.Item("Grid").Specific, SAPbouiCOM.Grid)
                                Dim DataTable As SAPbouiCOM.DataTable
                                DataTable = oForm.DataSources.DataTables.Item("DataTable")
                                ' ExecuteQuery replaces the table's columns and rows with the
                                ' query result, so the grid columns follow the aliases in strSql.
                                oForm.DataSources.DataTables.Item(0).ExecuteQuery(strSql)
                                oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                                ' All columns are read-only; sorting is allowed because Select
                                ' maps view rows back to DataTable rows.
                                For i As Integer = 0 To oGrid.Columns.Count - 1
                                    oGrid.Columns.Item(i).Editable = False
                                    'set column order by user
                                    oGrid.Columns.Item(i).TitleObject.Sortable = True
                                Next
                                ' The key columns stay in the DataTable for Select to read but are
                                ' hidden from the user.
                                oGrid.Columns.Item("内部编号").Visible = False
                                oGrid.Columns.Item("内部行编号").Visible = False

                                ' Link arrows open the purchase order, item and warehouse master
                                ' records (SAP Business One object types 22, 4 and 64).
                                oGrid.Columns.Item("采购订单").LinkedObjectType = "22"
                                oGrid.Columns.Item("物料编码").LinkedObjectType = "4"
                                oGrid.Columns.Item("仓库").LinkedObjectType = "64"
                            Catch ex As Exception

                            Finally
                                ' Unfreezing in Finally releases the form even if grid setup
                                ' fails; such failures are otherwise silently ignored.
                                oForm.Freeze(False)
                            End Try
                        Else
                            ' With no match the grid is emptied, so stale rows from an earlier
                            ' load cannot be selected.
                            SboApplication.SetStatusBarMessage("当前无满足条件数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            Dim oGrid As SAPbouiCOM.Grid
                            oGrid = CType(oForm.Items.Item("Grid").Specific, SAPbouiCOM.Grid)
                            oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            oGrid.DataTable.Clear()
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    ' Before the close, both registry entries are dropped: the parent UID's entry
                    ' in Form_ModuleHas and this form's entry in Module_FormModuleHas. The parent
                    ' lookup must come first because it reads the entry that the next line
                    ' removes.
                    If pVal.BeforeAction = True Then
                        If Module_FormModuleHas.ContainsKey(pVal.FormUID) Then
                            Form_ModuleHas.Remove(Module_FormModuleHas(pVal.FormUID).ToString)
                            Module_FormModuleHas.Remove(pVal.FormUID)
                        End If
                    End If
            End Select
        Catch ex As Exception
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' Menu events pass through with no effect on this form.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

    End Sub
End Class
End Namespace
