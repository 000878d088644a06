' Drives a pick form that lists released production orders still short of inspection quantity and
' copies the rows the user selects into the line matrix of another open form. The "DataLoad" click
' runs one query into the grid, and the "Select" click reads the selected grid rows back into the
' "@SJ_INVC1" data source of the receiving form. The receiving form is found through
' Module_FormModuleHas, keyed by this form's UID. On close, this form's entries are removed from
' that map and from Form_ModuleHas. Load must happen before Select, since Select reads the grid's
' DataTable columns by name.
Imports PublicClass

Namespace MMS
''' <summary>
''' Only item events are handled; MenuEvent is empty.
''' </summary>
Public Class MMS_PRDC_PU
    Inherits BaseForm

    ''' <summary>
    ''' Handles clicks on "Select" and "DataLoad" after the action, and form close before the
    ''' action; any exception not caught inside is shown on the status bar.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.Item(FormUID)
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    '选择按钮
                    If pVal.ItemUID = "Select" And pVal.BeforeAction = False Then
                        Dim SQLStr As String
                        Dim WhereStr As String
                        SQLStr = "("

                        Dim oHasTable As New Hashtable
                        Dim oGrid As SAPbouiCOM.Grid
                        ' Rows are read in selection order, so matrix lines follow the order in
                        ' which the user clicked them.
                        oGrid = oForm.Items.Item("Grid").Specific
                        Dim oRows As SAPbouiCOM.SelectedRows
                        oRows = oGrid.Rows.SelectedRows

                        Dim oAfterForm As SAPbouiCOM.Form
                        Dim oMat1 As SAPbouiCOM.Matrix
                        Dim oMat2 As SAPbouiCOM.Matrix
                        ' The receiving form's UID is stored under this pick form's UID when the
                        ' two forms are linked.
                        oAfterForm = SboApplication.Forms.Item(Module_FormModuleHas(pVal.FormUID))
                        If oRows.Count > 0 Then
                            Try
                                ' Every path from here unfreezes the receiving form: the normal
                                ' end, each inner Catch and the outer Catch.
                                oAfterForm.Freeze(True)
                                oMat1 = oAfterForm.Items.Item("Mat1").Specific
                                ' Both matrices and the line data source are emptied, so a new
                                ' selection replaces earlier lines instead of adding to them.
                                oMat1.Clear()
                                oMat2 = oAfterForm.Items.Item("Mat2").Specific
                                oMat2.Clear()

                                Dim oDBDataSource As SAPbouiCOM.DBDataSource
                                Dim oDBDataSource1 As SAPbouiCOM.DBDataSource
                                Dim oDBDataSource2 As SAPbouiCOM.DBDataSource

                                oDBDataSource = oAfterForm.DataSources.DBDataSources.Item("@SJ_INVC")
                                oDBDataSource1 = oAfterForm.DataSources.DBDataSources.Item("@SJ_INVC1")
                                oDBDataSource2 = oAfterForm.DataSources.DBDataSources.Item("@SJ_INVC2")
                                oDBDataSource1.Clear()

                                Dim hh As Integer
                                Try
                                    ' Record hh is inserted and then filled at index hh. Each
                                    ' selected row becomes one line, numbered 0 to Count-1.
                                    For hh = 0 To oRows.Count - 1 Step 1
                                        oDBDataSource1.InsertRecord(hh)
                                        ' GetDataTableRowIndex maps the grid row to its DataTable
                                        ' row. This is needed because the columns are sortable, so
                                        ' the visible order can differ from the DataTable order.
                                        oDBDataSource1.SetValue("U_OWORNO", hh, Trim(oGrid.DataTable.GetValue("生产订单", oGrid.GetDataTableRowIndex(oRows.Item(hh, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))))
                                        oDBDataSource1.SetValue("U_ItemCode", hh, Trim(oGrid.DataTable.GetValue("物料代码", oGrid.GetDataTableRowIndex(oRows.Item(hh, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))))
                                        oDBDataSource1.SetValue("U_ItemName", hh, Trim(oGrid.DataTable.GetValue("物料描述", oGrid.GetDataTableRowIndex(oRows.Item(hh, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))))
                                        oDBDataSource1.SetValue("U_Check", hh, Trim(oGrid.DataTable.GetValue("需检验", oGrid.GetDataTableRowIndex(oRows.Item(hh, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))))
                                        oDBDataSource1.SetValue("U_CheckO", hh, Trim(oGrid.DataTable.GetValue("需外检", oGrid.GetDataTableRowIndex(oRows.Item(hh, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))))

                                        oDBDataSource1.SetValue("U_ProLine", hh, Trim(oGrid.DataTable.GetValue("线别", oGrid.GetDataTableRowIndex(oRows.Item(hh, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))))
                                        ' Planned and check quantity both start at the order's
                                        ' remaining quantity. For example, PlannedQty 100 and
                                        ' U_FQty 30 give 70.
                                        oDBDataSource1.SetValue("U_PlanQty", hh, CDbl(oGrid.DataTable.GetValue("待送检数量", oGrid.GetDataTableRowIndex(oRows.Item(hh, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))))
                                        oDBDataSource1.SetValue("U_ChkQty", hh, CDbl(oGrid.DataTable.GetValue("待送检数量", oGrid.GetDataTableRowIndex(oRows.Item(hh, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))))
                                        ' The batch number comes from the item code alone; the
                                        ' other two arguments are passed empty.
                                        oDBDataSource1.SetValue("U_BatchNo", hh, PublicClass.PublicFun.Get_BathByItemCode(Trim(oGrid.DataTable.GetValue("物料代码", oGrid.GetDataTableRowIndex(oRows.Item(hh, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))), "", ""))
                                        oDBDataSource1.SetValue("U_Warehouse", hh, Trim(oGrid.DataTable.GetValue("仓库编号", oGrid.GetDataTableRowIndex(oRows.Item(hh, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))))
                                        ' The bin location is looked up from the row's warehouse
                                        ' and item code.
                                        oDBDataSource1.SetValue("U_Location", hh, PublicClass.PublicFun.Get_LastBinLocation(Trim(oGrid.DataTable.GetValue("仓库编号", oGrid.GetDataTableRowIndex(oRows.Item(hh, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))), Trim(oGrid.DataTable.GetValue("物料代码", oGrid.GetDataTableRowIndex(oRows.Item(hh, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))), ""))

                                    Next
                                    ' Pushes the filled data source records into Mat1 so the
                                    ' receiving form shows the new lines.
                                    oMat1.LoadFromDataSource()
                                    Try

                                    Catch ex As Exception
                                        oAfterForm.Freeze(False)
                                        Exit Sub
                                    End Try
                                Catch ex As Exception
                                    ' A failure while filling lines unfreezes the form, reports
                                    ' the error and leaves the pick form open, so the user can
                                    ' retry.
                                    oAfterForm.Freeze(False)
                                    SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                                    Exit Sub
                                End Try

                                ' The receiving form is switched to pane 1 before this pick form
                                ' closes.
                                oAfterForm.PaneLevel = 1
                                oAfterForm.Freeze(False)
                                oForm.Close()

                            Catch ex As Exception
                                oAfterForm.Freeze(False)
                                SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                            End Try
                        ElseIf oRows.Count = 0 Then
                            ' With nothing selected, only a message is shown and both forms stay
                            ' as they are.
                            SboApplication.SetStatusBarMessage("请选择数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            Exit Sub
                        End If
                    End If

                    If pVal.ItemUID = "DataLoad" And pVal.BeforeAction = False Then
                        Dim str1 As String = ""
                        Dim Datefrom As String
                        Dim SQLText As String
                        Dim Multifrom As String
                        Dim MultiItem As String
                        Datefrom = oForm.DataSources.UserDataSources.Item("DateFrom").Value
                        ' Lists orders with Status 'R' and U_OMType 'A' whose remaining quantity,
                        ' PlannedQty minus U_FQty, is above zero. A null U_FQty counts as 0, so an
                        ' order with PlannedQty 50 and no U_FQty shows 50. A null U_Check defaults
                        ' to 'Y' and a null U_CheckO defaults to 'N'.
                        SQLText = " select t2.DocEntry  生产订单,
		isnull(t2.U_ProLine,'') [线别],  
       t2.ItemCode 物料代码,t1.ItemName 物料描述, 
       t2.PlannedQty 计划数量, t2.PlannedQty - Isnull(t2.U_FQty,0) 待送检数量,t2.Warehouse [仓库编号],
		isnull(t2.U_Check,'Y') [需检验],  
		isnull(t2.U_CheckO,'N') [需外检]  
 from OWOR t2 left join OITM t1 on t2.ItemCode = t1.ItemCode  
	left join  
		(select U_OWORNO,SUM(U_ChkQty) U_ChkQty from [@SJ_INVC1] 
		where Isnull(U_IsCreate,'') <> 'Y' and Isnull(U_OWORNO,'') <> '' 
		group by U_OWORNO 
		having SUM(U_ChkQty) > 0)  t3 on t2.DocEntry = t3.U_OWORNO  
 where t2.PlannedQty - Isnull(t2.U_FQty,0) > 0 and t2.Status = 'R' and Isnull(t2.U_OMType,'') = 'A' "

                        ' The query is first run through Get_DataRow only to test whether it
                        ' returns any row. The grid is then filled by running the same text in the
                        ' form's DataTable.
                        Dim oDataRow() As DataRow = PublicFun.Get_DataRow(SQLText, Connection, "")
                        If oDataRow.Length > 0 Then
                            oForm.Freeze(True)
                            Dim oGrid As SAPbouiCOM.Grid

                            oGrid = oForm.Items.Item("Grid").Specific
                            Dim tDatatable As SAPbouiCOM.DataTable
                            tDatatable = oForm.DataSources.DataTables.Item("DataTable")
                            oForm.DataSources.DataTables.Item(0).ExecuteQuery(SQLText)
                            oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")

                            ' Every column is made read-only and sortable; the grid serves only
                            ' for picking rows.
                            For i As Integer = 0 To oGrid.Columns.Count - 1
                                oGrid.Columns.Item(i).Editable = False
                                oGrid.Columns.Item(i).TitleObject.Sortable = True
                            Next
                            ' These flag columns are hidden but stay in the DataTable, where the
                            ' Select handler still reads them.
                            oGrid.Columns.Item("需检验").Visible = False
                            oGrid.Columns.Item("需外检").Visible = False
                            ' Setting a linked object type turns these columns into links to the
                            ' order and the item.
                            CObj(oGrid.Columns.Item("生产订单")).LinkedObjectType = "202"
                            CObj(oGrid.Columns.Item("物料代码")).LinkedObjectType = "4"
                            oForm.Freeze(False)
                        Else
                            ' With no matching rows, the grid is still rebound and cleared, so
                            ' results from an earlier load do not linger.
                            SboApplication.SetStatusBarMessage("当前无满足条件数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            Dim oGrid As SAPbouiCOM.Grid

                            oGrid = oForm.Items.Item("Grid").Specific
                            oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            oGrid.DataTable.Clear()
                        End If

                    End If

                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    If pVal.BeforeAction = True Then
                        '删除此窗体集合中的相关属性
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
    ''' Menu events for this form are received but ignored.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

    End Sub

End Class
End Namespace
