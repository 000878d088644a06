' Lets a user pick inspection-document lines in a grid and copies them into the "Mat1" matrix of
' the form that opened this picker. The "DataLoad" click fills the grid from the
' [@SJ_INVC]/[@SJ_INVC1] tables, filtered by the "Type" field and an optional document entry. The
' "Select" click turns the chosen grid rows into DocEntry*LineId keys, queries those lines again
' with extra columns, and writes them into the opener's @SJ_PDDW1 data source before closing the
' picker. The opener is found through the Module_FormModuleHas map, so that entry must exist
' before Select is pressed; the close handler removes it.
Imports System.Data.SqlClient
Namespace MMS
Public Class CALRAVEX_PDDW_SJ
    Inherits BaseForm
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Handles clicks on "Select" and "DataLoad" after the framework has acted, and the
    ''' before-close event; any exception ends up in the status bar.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        oForm = GlobalObject.SboApplication.Forms.Item(FormUID)
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    If pVal.ItemUID = "Select" And pVal.BeforeAction = False Then
                        Dim oGrid As SAPbouiCOM.Grid = oForm.Items.Item("Grid").Specific

                        Dim oSelects As SAPbouiCOM.SelectedRows = oGrid.Rows.SelectedRows

                        Dim sSql As String
                        Dim rowcount, j As Integer
                        Dim columnCount As Integer
                        Dim drs As DataRow()
                        Dim oForm1 As SAPbouiCOM.Form
                        Dim oMatrix As SAPbouiCOM.Matrix
                        ' Collects the quoted key list for the SQL IN clause; the loops below
                        ' append to it, and the closing step ends it.
                        Dim str As String = "("
                        Dim oDBDetail As SAPbouiCOM.DBDataSource, oDBHead As SAPbouiCOM.DBDataSource
                        Dim codeHasArray As New Hashtable
                        Dim MatrixId As String = ""
                        If oSelects.Count > 0 Then

                            ' Type "C" documents get extra batch and target-warehouse fields on
                            ' the copied lines; every other type takes the shorter branch.
                            If Trim(oForm.DataSources.UserDataSources.Item("Type").Value) = "C" Then

                                ' Rows are read in the order the user selected them, and each is
                                ' mapped back to its DataTable row so sorting the grid does not
                                ' change which lines are picked.
                                For i = 0 To oSelects.Count - 1
                                    str += "'" & oGrid.DataTable.GetValue("内部编号", oGrid.GetDataTableRowIndex(oSelects.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder))) & _
                                          "*" & oGrid.DataTable.GetValue("内部行编号", oGrid.GetDataTableRowIndex(oSelects.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder))) & "',"
                                Next
                                ' The trailing '' closes the last comma. Selecting (12,3) and
                                ' (12,4) gives ('12*3','12*4',''). Keys built in the query always
                                ' contain '*', so the empty entry never matches.
                                str = str & "'')"
                                ' Uses the same filters as the type "C" load query plus the IN
                                ' list. The MRB and scrap warehouses come from MMS_INIT settings
                                ' as constant columns. The ORDER BY puts matrix rows in document
                                ' and line order, not selection order.
                                sSql = "select	t0.DocNum as [生产送检单],  
		t1.VisOrder + 1 as [行次],      
		isnull(t1.U_OWORNO,'') as [生产订单],     
		isnull(t1.U_ItemCode,'') as [物料编码],    
		isnull(t2.ItemName,'') as [物料描述],      
		isnull(t1.U_ChkQty,0) as [送检数量],     
		case when isnull(t1.U_FResult,'Y') = 'N' and isnull(t1.U_InQty,0) = 0 then isnull(t1.U_ChkQty,0) else isnull(t1.U_LQty,0) end   as [不合格数量],     
		isnull(t1.U_BatchNo,'') as [批次编号],      
		isnull(t1.U_Warehouse,'') as [仓库],     
		'" & Trim(MMS_INIT.whsCodeForMRB) & "' as [MRB仓],     
		'" & Trim(MMS_INIT.whsCodeForSRC) & "' as [报废仓],     
		t0.U_DocDate as [送检日期],    
		t1.U_DueDate as [检验日期],   
		t0.DocEntry as [内部编号],    
		t1.LineId as [内部行编号]     
from [@SJ_INVC] t0 inner join [@SJ_INVC1] t1 on t0.DocEntry = t1.DocEntry    
	inner join OITM t2 on t2.ItemCode = t1.U_ItemCode     
where t0.U_Status <> 'C'       
	and t1.U_IsCheck = 'Y'      
	and t1.U_IsCreate = 'Y'    
	and t0.U_Type = 'C'    
	and isnull(t1.U_IsReturn,'N') = 'N'    
	and ((t1.U_LQty >0 and isnull(U_FResult,'Y') = 'Y') or (isnull(U_FResult,'Y') = 'N' and isnull(U_InQty,0) = 0))    
    and cast(t1.DocEntry as nvarchar(20)) + '*' + cast(t1.LineId as nvarchar(20)) in " & str & "
order by t0.DocEntry,t1.VisOrder "
                                ' Only lines that still pass the filters come back, so a line
                                ' changed since the grid was loaded is silently left out.
                                drs = PublicClass.PublicFun.Get_DataRow(sSql, GlobalObject.Connection)
                                If drs.Length > 0 Then
                                    Try
                                        ' Module_FormModuleHas maps this form's UID to the UID of
                                        ' the disposition form that opened it. The close handler
                                        ' removes both entries.
                                        oForm1 = GlobalObject.SboApplication.Forms.Item(Module_FormModuleHas.Item(pVal.FormUID))
                                        ' Freezing stops the opener from redrawing on each
                                        ' inserted row. The Finally below unfreezes it even when
                                        ' the copy fails.
                                        oForm1.Freeze(True)
                                        oMatrix = oForm1.Items.Item("Mat1").Specific
                                        oDBDetail = oForm1.DataSources.DBDataSources.Item("@SJ_PDDW1")
                                        oDBHead = oForm1.DataSources.DBDataSources.Item("@SJ_PDDW")
                                        ' Clearing both the matrix and its detail source first
                                        ' means the copy replaces any lines already on the opener
                                        ' instead of appending to them.
                                        oMatrix.Clear()
                                        oDBDetail.Clear()

                                        ' InsertRecord(i) adds records at positions 0, 1, 2 and so
                                        ' on, so each record index equals the result row index
                                        ' used in SetValue.
                                        For i = 0 To drs.Length - 1
                                            oDBDetail.InsertRecord(i)
                                            oDBDetail.SetValue("U_PchkDoc", i, Trim(drs(i).Item("内部编号")))
                                            oDBDetail.SetValue("U_PchkLine", i, Trim(drs(i).Item("内部行编号")))
                                            oDBDetail.SetValue("U_OWORNO", i, Trim(drs(i).Item("生产订单")))
                                            oDBDetail.SetValue("U_ItemCode", i, Trim(drs(i).Item("物料编码")))
                                            oDBDetail.SetValue("U_ItemName", i, Trim(drs(i).Item("物料描述")))
                                            oDBDetail.SetValue("U_ChkQty", i, Trim(drs(i).Item("送检数量")))
                                            oDBDetail.SetValue("U_LQty", i, Trim(drs(i).Item("不合格数量")))
                                            oDBDetail.SetValue("U_ChkQty", i, Trim(drs(i).Item("送检数量")))
                                            oDBDetail.SetValue("U_BatchNo", i, Trim(drs(i).Item("批次编号")))
                                            oDBDetail.SetValue("U_Warehouse", i, Trim(drs(i).Item("仓库")))
                                            oDBDetail.SetValue("U_MWhsCode", i, Trim(drs(i).Item("MRB仓")))
                                            ' The good-stock warehouse starts as the line's own
                                            ' warehouse, while rejected and scrapped stock get the
                                            ' configured MRB and scrap warehouses.
                                            oDBDetail.SetValue("U_GWhsCode", i, Trim(drs(i).Item("仓库")))
                                            oDBDetail.SetValue("U_SWhsCode", i, Trim(drs(i).Item("报废仓")))
                                        Next
                                        ' The matrix only shows the new records after this call
                                        ' pushes the data source into it.
                                        oMatrix.LoadFromDataSource()
                                    Catch ex As Exception
                                        Throw
                                    Finally
                                        oForm1.Freeze(False)
                                    End Try
                                End If
                            Else
                                ' Builds the key list the same way as the type "C" branch.
                                For i = 0 To oSelects.Count - 1
                                    str += "'" & oGrid.DataTable.GetValue("内部编号", oGrid.GetDataTableRowIndex(oSelects.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder))) & _
                                          "*" & oGrid.DataTable.GetValue("内部行编号", oGrid.GetDataTableRowIndex(oSelects.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder))) & "',"
                                Next
                                str = str & "'')"
                                ' Lines qualify when their header type is anything other than 'C'.
                                ' Batch is read from the item master. No warehouse constants are
                                ' added.
                                sSql = "select	t0.DocNum as [生产送检单],  
		t1.VisOrder + 1 as [行次],      
		isnull(t1.U_OWORNO,'') as [生产订单],     
		isnull(t1.U_ItemCode,'') as [物料编码],    
		isnull(t2.ItemName,'') as [物料描述],      
		isnull(t1.U_ChkQty,0) as [送检数量],     
		case when isnull(t1.U_FResult,'Y') = 'N' and isnull(t1.U_InQty,0) = 0 then isnull(t1.U_ChkQty,0) else isnull(t1.U_LQty,0) end   as [不合格数量],     
		isnull(t1.U_Warehouse,'') as [仓库],     
		isnull(t2.U_BatchNo,'') as [批次编号],      
		t0.U_DocDate as [送检日期],    
		t1.U_DueDate as [检验日期],   
		t0.DocEntry as [内部编号],    
		t1.LineId as [内部行编号]     
from [@SJ_INVC] t0 inner join [@SJ_INVC1] t1 on t0.DocEntry = t1.DocEntry    
	inner join OITM t2 on t2.ItemCode = t1.U_ItemCode     
where t0.U_Status <> 'C'       
	and t1.U_IsCheck = 'Y'      
	and t1.U_IsCreate = 'Y'    
	and isnull(t1.U_IsReturn,'N') = 'N'    
	and t0.U_Type <> 'C'    
	and ((t1.U_LQty >0 and isnull(U_FResult,'Y') = 'Y') or (isnull(U_FResult,'Y') = 'N' and isnull(U_InQty,0) = 0))    
    and cast(t1.DocEntry as nvarchar(20)) + '*' + cast(t1.LineId as nvarchar(20)) in " & str & "
order by t0.DocEntry,t1.VisOrder "
                                drs = PublicClass.PublicFun.Get_DataRow(sSql, GlobalObject.Connection)
                                If drs.Length > 0 Then
                                    Try
                                        oForm1 = GlobalObject.SboApplication.Forms.Item(Module_FormModuleHas.Item(pVal.FormUID))
                                        oForm1.Freeze(True)
                                        oMatrix = oForm1.Items.Item("Mat1").Specific
                                        oDBDetail = oForm1.DataSources.DBDataSources.Item("@SJ_PDDW1")
                                        oDBHead = oForm1.DataSources.DBDataSources.Item("@SJ_PDDW")
                                        oMatrix.Clear()
                                        oDBDetail.Clear()

                                        ' Only the source-line keys, item, quantities and
                                        ' warehouse are written here. The batch and
                                        ' target-warehouse fields stay as the new records leave
                                        ' them.
                                        For i = 0 To drs.Length - 1
                                            oDBDetail.InsertRecord(i)
                                            oDBDetail.SetValue("U_PchkDoc", i, Trim(drs(i).Item("内部编号")))
                                            oDBDetail.SetValue("U_PchkLine", i, Trim(drs(i).Item("内部行编号")))
                                            oDBDetail.SetValue("U_OWORNO", i, Trim(drs(i).Item("生产订单")))
                                            oDBDetail.SetValue("U_ItemCode", i, Trim(drs(i).Item("物料编码")))
                                            oDBDetail.SetValue("U_ItemName", i, Trim(drs(i).Item("物料描述")))
                                            oDBDetail.SetValue("U_ChkQty", i, Trim(drs(i).Item("送检数量")))
                                            oDBDetail.SetValue("U_LQty", i, Trim(drs(i).Item("不合格数量")))
                                            oDBDetail.SetValue("U_ChkQty", i, Trim(drs(i).Item("送检数量")))
                                            oDBDetail.SetValue("U_Warehouse", i, Trim(drs(i).Item("仓库")))
                                        Next
                                        oMatrix.LoadFromDataSource()
                                    Catch ex As Exception
                                        Throw
                                    Finally
                                        oForm1.Freeze(False) '添加行重画
                                    End Try
                                End If
                            End If


                            ' The picker closes after the copy, even if the query returned no
                            ' rows. An error in the copy is passed on to the outer handler, which
                            ' reports it and leaves the picker open.
                            oForm.Close() '关闭窗口

                        ElseIf oSelects.Count = 0 Then
                            ' With nothing selected, the picker stays open and no query runs.
                            GlobalObject.SboApplication.SetStatusBarMessage("请选择数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            Exit Sub

                        End If

                    End If

                    ' Loads candidate lines into the grid. "不合格数量" is the check quantity when the
                    ' result is 'N' and nothing was received in; otherwise it is U_LQty. For
                    ' example, ChkQty 50 with result N and InQty 0 gives 50, while result Y with
                    ' LQty 3 gives 3.
                    If pVal.ItemUID = "DataLoad" And pVal.BeforeAction = False Then
                        Dim oGrid As SAPbouiCOM.Grid    'Grid初始化
                        Dim sSql As String
                        Dim drs As DataRow()
                        Dim docFilter As String = "" '送检单条件
                        Dim condStr As String = ""
                        Dim sJDDoc As String = Trim(oForm.DataSources.UserDataSources.Item("sJDDoc").Value)
                        ' Doubling quotes keeps the typed document entry inside the SQL string
                        ' literal.
                        If sJDDoc <> "" Then docFilter = " and t0.docentry = '" & sJDDoc.Replace("'", "''") & "'"
                        ' Type "C" loads header type 'C' lines; any other Type value loads header
                        ' type 'A' lines.
                        If Trim(oForm.DataSources.UserDataSources.Item("Type").Value) = "C" Then
                            sSql = "select	t0.DocNum as [送检单],  
		t1.VisOrder + 1 as [行次],      
		t1.U_OWORNO as [生产订单],     
		t1.U_ItemCode as [物料编码],    
		isnull(t2.ItemName,'') as [物料描述],      
		case when isnull(t1.U_FResult,'Y') = 'N' and isnull(t1.U_InQty,0) = 0 then t1.U_ChkQty else t1.U_LQty end  as [不合格数量],     
		t1.U_Warehouse as [仓库],     
		t0.U_DocDate as [送检日期],    
		t1.U_DueDate as [检验日期],   
		t0.DocEntry as [内部编号],    
		t1.LineId as [内部行编号]     
from [@SJ_INVC] t0 inner join [@SJ_INVC1] t1 on t0.DocEntry = t1.DocEntry    
	inner join OITM t2 on t2.ItemCode = t1.U_ItemCode     
where t0.U_Status <> 'C'       
	and t1.U_IsCheck = 'Y'      
	and t1.U_IsCreate = 'Y'    
	and t0.U_Type = 'C'    
	and isnull(t1.U_IsReturn,'N') = 'N'    
	and ((t1.U_LQty >0 and isnull(U_FResult,'Y') = 'Y') or (isnull(U_FResult,'Y') = 'N' and isnull(U_InQty,0) = 0))    
   " & docFilter & "
order by t0.DocEntry,t1.VisOrder "
                        Else
                            sSql = "select	t0.DocNum as [送检单],  
		t1.VisOrder + 1 as [行次],      
		t1.U_OWORNO as [生产订单],     
		t1.U_ItemCode as [物料编码],    
		isnull(t2.ItemName,'') as [物料描述],      
		case when isnull(t1.U_FResult,'Y') = 'N' and isnull(t1.U_InQty,0) = 0 then t1.U_ChkQty else t1.U_LQty end as [不合格数量],     
		t1.U_Warehouse as [仓库],     
		t0.U_DocDate as [送检日期],    
		t1.U_DueDate as [检验日期],   
		t0.DocEntry as [内部编号],    
		t1.LineId as [内部行编号]     
from [@SJ_INVC] t0 inner join [@SJ_INVC1] t1 on t0.DocEntry = t1.DocEntry    
	inner join OITM t2 on t2.ItemCode = t1.U_ItemCode     
where t0.U_Status <> 'C'       
	and t1.U_IsCheck = 'Y'      
	and t1.U_IsCreate = 'Y'    
	and t0.U_Type = 'A'    
	and isnull(t1.U_IsReturn,'N') = 'N'    
	and ((t1.U_LQty >0 and isnull(U_FResult,'Y') = 'Y') or (isnull(U_FResult,'Y') = 'N' and isnull(U_InQty,0) = 0))    
   " & docFilter & "
order by t0.DocEntry,t1.VisOrder "
                        End If

                        drs = PublicClass.PublicFun.Get_DataRow(sSql, GlobalObject.Connection)

                        ' The rows from Get_DataRow are used only to test for an empty result.
                        If drs.Length > 0 Then
                            oForm.Freeze(True) '添加行重画
                            oGrid = oForm.Items.Item("Grid").Specific
                            Dim oDt As SAPbouiCOM.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            ' The query runs a second time through the form's data table so the
                            ' grid takes its columns and captions from the SQL aliases.
                            oForm.DataSources.DataTables.Item(0).ExecuteQuery(sSql)
                            oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")

                            'Grid设置
                            For c = 0 To oGrid.Columns.Count - 1
                                ' Columns are read-only and sortable. Sorting is safe for Select
                                ' because it maps grid rows back to DataTable rows.
                                oGrid.Columns.Item(c).Editable = False
                                oGrid.Columns.Item(c).TitleObject.Sortable = True
                            Next
                            oForm.Freeze(False)
                        Else
                            ' The grid is still bound and cleared so results from an earlier load
                            ' do not stay visible.
                            GlobalObject.SboApplication.SetStatusBarMessage("当前无满足条件数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            oGrid = oForm.Items.Item("Grid").Specific
                            oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            oGrid.DataTable.Clear()
                        End If
                    End If

                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    ' Runs before the form closes, while its UID is still valid as a map key.
                    If pVal.BeforeAction = True Then
                        If GlobalObject.Module_FormModuleHas.ContainsKey(pVal.FormUID) Then
                            ' The opener's entry in Form_ModuleHas is keyed by the value stored
                            ' for this form, so it must be removed before this form's own mapping
                            ' is deleted.
                            GlobalObject.Form_ModuleHas.Remove(GlobalObject.Module_FormModuleHas.Item(pVal.FormUID).ToString)
                            GlobalObject.Module_FormModuleHas.Remove(pVal.FormUID)
                        End If

                    End If

            End Select


        Catch ex As Exception
            ' Exceptions from either button, including those rethrown by the copy, are shown in
            ' full as an error, and the form stays open.
            GlobalObject.SboApplication.SetStatusBarMessage(ex.ToString(), SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' No menu actions are handled for this form.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

    End Sub



End Class
End Namespace
