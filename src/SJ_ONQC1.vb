' Implements a SAP Business One picker dialog that lists batch stock for one warehouse and copies
' the rows the user selects into the matrix of the form that opened it. A choose-from-list fills
' the warehouse field, "DataLoad" queries batches whose expiry date (type A) or recheck date (type
' B) is past or within 30 days and shows them in the grid, and "Select" re-queries the chosen
' item/batch pairs and writes them into the parent's "@SJ_ONQC1" data source. The grid must be
' loaded before "Select" can work, because selection reads the grid's item, batch and warehouse
' columns. The Module_FormModuleHas dictionary links this dialog's UID to its parent form's UID,
' and closing the dialog removes that link.
Imports SAPbobsCOM
Imports PublicClass
Imports Sys

Namespace MMS
''' <summary>
''' Dialog form class; all of its behaviour is in ItemEvent.
''' </summary>
Public Class SJ_ONQC1
    Inherits BaseForm
    ''' <summary>
    ''' Dispatches on event type: the warehouse choose-from-list, the "Select" and "DataLoad" button
    ''' clicks, and cleanup on close. Each branch acts only after the event, except the close
    ''' cleanup.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oform As SAPbouiCOM.Form
        oform = SboApplication.Forms.Item(FormUID)
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                    '***************************
                    '*选择仓库代码时 看 CFL是否进行赋值
                    '***************************
                    If pVal.BeforeAction = False Then
                        ' Only the warehouse field has a choose-from-list, so no other field is
                        ' written back here.
                        If pVal.ItemUID = "WhsCode" Then '仓库代码CFL
                            Try

                                ' Column 0 of the chosen choose-from-list row is written into the
                                ' field. Any failure while reading it is ignored, so the field
                                ' simply stays unchanged.
                                oform.Items.Item("WhsCode").Specific.string = PublicFun.Get_CHOOSE_FROM_LIST_Value(oform, pVal, "WhsCode", 0) '获取CFL选择的仓库代码
                            Catch ex As Exception

                            End Try

                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    ' "Select" copies the grid rows the user highlighted into the parent form and
                    ' then closes this dialog.
                    If pVal.ItemUID = "Select" And Not pVal.BeforeAction Then
                        Dim item As Integer, sbo_Grid As SAPbouiCOM.Grid, sbo_rows As SAPbouiCOM.SelectedRows
                        Dim i As Integer, nArr() As DataRow
                        ' Builds a SQL IN list whose entries are ItemCode*BatchNo keys, matching
                        ' the key built in the query's WHERE clause.
                        Dim itemstr As String = "("
                        Dim itemstr2 As String = "("

                        sbo_Grid = oform.Items.Item("Grid").Specific
                        sbo_rows = sbo_Grid.Rows.SelectedRows
                        If sbo_rows.Count > 0 Then
                            For item = 0 To sbo_rows.Count - 1
                                ' Rows are read in the order the user selected them, mapped from
                                ' grid row to data-table row. Single quotes are doubled so codes
                                ' that contain quotes stay valid SQL. Example: rows A1/B01 and
                                ' A2/B02 give ('A1*B01','A2*B02',.
                                itemstr += "'" + Replace(CStr(sbo_Grid.DataTable.GetValue("物料代码", sbo_Grid.GetDataTableRowIndex(sbo_rows.Item(item, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))), "'", "''") + "*" + Replace(CStr(sbo_Grid.DataTable.GetValue("批次号", sbo_Grid.GetDataTableRowIndex(sbo_rows.Item(item, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))), "'", "''") + "',"
                            Next
                            ' Appending '' closes the list after the trailing comma. Example: the
                            ' list above becomes ('A1*B01','A2*B02',''). The empty entry matches
                            ' no real key.
                            itemstr += "'')"
                            Dim sqlstr As String
                            ' Type A bases dates on the batch expiry date, and type B bases them
                            ' on the batch recheck date. The warehouse comes from the first
                            ' selected row only, since the grid was loaded for a single warehouse.
                            ' The adjusted date adds the item's U_CKPeriod days, using 0 when it
                            ' is null, to that base date.
                            If Trim(oform.Items.Item("ChkType").Specific.selected.value) = "A" Then '效期检验
                                sqlstr = "select  isnull(convert(nvarchar(10),T2.U_DocDate,112),'')  入库日期,isnull(convert(nvarchar(10),T2.MnfDate,112),'') 制造日期,
                                            isnull(convert(nvarchar(10),T2.ExpDate,112),'') 到期日,isnull(convert(nvarchar(10), dateadd(day,Isnull((t3.U_CKPeriod),0), t2.ExpDate),112),'') 调整日期, Datediff(day,T2.ExpDate,getdate())  到期天数
                                            ,t1.WhsCode 仓库代码,t4.WhsName 仓库名称
	                                        ,t3.ItemCode 物料代码,t3.ItemName 物料描述 ,t3.U_ItemGG 规格,(t1.Quantity) 数量,(t3.InvntryUom) 单位,t2.DistNumber 批次号
                                        from OBTQ t1
	                                        left join OBTN t2 on t1.ItemCode = t2.ItemCode and t1.SysNumber = t2.SysNumber
                                            left join OITM t3 on t2.ItemCode = t3.ItemCode 
                                            left join OWHS t4 on t1.WhsCode = t4.WhsCode
                                        where t1.Quantity > 0  and t1.WhsCode = '" & Replace(CStr(sbo_Grid.DataTable.GetValue("仓库代码", sbo_Grid.GetDataTableRowIndex(sbo_rows.Item(0, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))), "'", "''") & "'
                                              and cast(t2.ItemCode as nvarchar(100)) + '*' + cast(t2.DistNumber as nvarchar(100)) in	 " & itemstr & Chr(10) & "
                                        order by Datediff(day,t2.ExpDate,getdate()) desc "
                            ElseIf Trim(oform.Items.Item("ChkType").Specific.selected.value) = "B" Then '重检日
                                ' Same query as type A, but it uses U_CheckDate for the base date,
                                ' the adjusted date and the day count.
                                sqlstr = "select  isnull(convert(nvarchar(10),T2.U_DocDate,112),'')  入库日期,isnull(convert(nvarchar(10),T2.MnfDate,112),'') 制造日期,
                                            isnull(convert(nvarchar(10),T2.U_CheckDate,112),'') 到期日,isnull(convert(nvarchar(10), dateadd(day,Isnull((t3.U_CKPeriod),0), t2.U_CheckDate),112),'') 调整日期, Datediff(day,T2.U_CheckDate,getdate())  到期天数
                                            ,t1.WhsCode 仓库代码,t4.WhsName 仓库名称
	                                        ,t3.ItemCode 物料代码,t3.ItemName 物料描述 ,t3.U_ItemGG 规格,(t1.Quantity) 数量,(t3.InvntryUom) 单位,t2.DistNumber 批次号
                                        from OBTQ t1
	                                        left join OBTN t2 on t1.ItemCode = t2.ItemCode and t1.SysNumber = t2.SysNumber
                                            left join OITM t3 on t2.ItemCode = t3.ItemCode 
                                            left join OWHS t4 on t1.WhsCode = t4.WhsCode
                                        where t1.Quantity > 0  and t1.WhsCode = '" & Replace(CStr(sbo_Grid.DataTable.GetValue("仓库代码", sbo_Grid.GetDataTableRowIndex(sbo_rows.Item(0, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))), "'", "''") & "'
                                            and cast(t2.ItemCode as nvarchar(100)) + '*' + cast(t2.DistNumber as nvarchar(100)) in	 " & itemstr & Chr(10) & "
                                        order by Datediff(day,t2.U_CheckDate,getdate()) desc "

                            End If

                            ' Re-queries by the selected keys rather than copying grid cells,
                            ' which also yields the adjusted date that the grid query omits.
                            nArr = Get_DataRow(sqlstr, Connection, "")
                            Dim oParentForm As SAPbouiCOM.Form
                            ' The parent form's UID was stored against this dialog's UID, so the
                            ' lookup depends on that entry still being present.
                            oParentForm = SboApplication.Forms.Item(Module_FormModuleHas(pVal.FormUID))
                            ' Freezing stops the parent form from repainting on every inserted
                            ' row.
                            oParentForm.Freeze(True)
                            Dim oMatrix As SAPbouiCOM.Matrix
                            Dim oDBDataSource1 As SAPbouiCOM.DBDataSource
                            Dim oDBDataSource2 As SAPbouiCOM.DBDataSource
                            Dim WhsCodes As String
                            oMatrix = oParentForm.Items.Item("Mat1").Specific
                            ' Clearing both the matrix and the data source means a new selection
                            ' replaces earlier lines instead of appending to them.
                            oMatrix.Clear()
                            WhsCodes = ""
                            oDBDataSource1 = oParentForm.DataSources.DBDataSources.Item("@SJ_ONQC1")
                            oDBDataSource2 = oParentForm.DataSources.DBDataSources.Item("@SJ_ONQC")
                            oDBDataSource1.Clear()
                            Try
                                If nArr.Length > 0 Then
                                    For i = 0 To nArr.Length - 1
                                        ' Rows are inserted at consecutive positions 0..n-1, so
                                        ' record i matches result row i.
                                        oDBDataSource1.InsertRecord(i)
                                        oDBDataSource1.SetValue("U_ItemCode", i, Trim(nArr(i).Item("物料代码")))
                                        oDBDataSource1.SetValue("U_ItemName", i, Trim(nArr(i).Item("物料描述")))
                                        oDBDataSource1.SetValue("U_ItemGG", i, Trim(nArr(i).Item("规格")))
                                        ' The batch's on-hand quantity becomes the quantity to
                                        ' check.
                                        oDBDataSource1.SetValue("U_ChkQty", i, Trim(nArr(i).Item("数量")))
                                        oDBDataSource1.SetValue("U_BatchNo", i, Trim(nArr(i).Item("批次号")))
                                        oDBDataSource1.SetValue("U_FWarehouse", i, Trim(nArr(i).Item("仓库代码")))
                                        oDBDataSource1.SetValue("U_DocDate", i, Trim(nArr(i).Item("入库日期")))
                                        oDBDataSource1.SetValue("U_MnfDate", i, Trim(nArr(i).Item("制造日期")))
                                        oDBDataSource1.SetValue("U_ExpDate", i, Trim(nArr(i).Item("到期日")))
                                        oDBDataSource1.SetValue("U_NChkDate", i, Trim(nArr(i).Item("调整日期")))
                                        ' The day count is today minus the base date. Example: a
                                        ' date 10 days ago gives 10, and one 5 days ahead gives
                                        ' -5.
                                        oDBDataSource1.SetValue("U_ExpDay", i, Trim(nArr(i).Item("到期天数")))
                                        oDBDataSource1.SetValue("U_Unit", i, Trim(nArr(i).Item("单位")))
                                    Next
                                    ' The matrix shows the new records only after it reloads from
                                    ' the data source.
                                    oMatrix.LoadFromDataSource()
                                End If
                            Catch ex As Exception
                                ' The form is unfrozen before the message box so the parent stays
                                ' usable while the error is shown.
                                oParentForm.Freeze(False)
                                SboApplication.MessageBox(ex.Message)
                            End Try

                            ' Also runs after a successful copy. The dialog then closes, which
                            ' fires the close cleanup below.
                            oParentForm.Freeze(False)
                            oform.Close()
                        Else
                            ' Reached when nothing is selected, so the user is prompted instead of
                            ' the form being closed.
                            If sbo_rows.Count = 0 Then
                                SboApplication.SetStatusBarMessage("请选择数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            End If
                        End If
                    End If

                    ' "DataLoad" fills the grid with candidate batches for the entered warehouse.
                    If pVal.ItemUID = "DataLoad" And Not pVal.BeforeAction Then
                        Dim wCode As String = ""
                        Dim sqlstr As String
                        ' A warehouse is required. The status message is raised as an error, and
                        ' the event is not passed on.
                        If Trim(oform.Items.Item("WhsCode").Specific.String) = "" Then
                            SboApplication.SetStatusBarMessage("请录入要查询仓库！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        End If
                        ' The condition ">= -30" keeps batches already expired or expiring within
                        ' 30 days. Example: 20 days ahead gives -20 and is kept, while 40 ahead
                        ' gives -40 and is dropped. Sorting by that value descending lists the
                        ' most overdue first.
                        If Trim(oform.Items.Item("ChkType").Specific.selected.value) = "A" Then '效期检验
                            sqlstr = "select  isnull(convert(nvarchar(10),T2.U_DocDate,112),'')  入库日期,isnull(convert(nvarchar(10),T2.MnfDate,112),'') 制造日期,
                                            isnull(convert(nvarchar(10),T2.ExpDate,112),'') 到期日
                                            --,isnull(convert(nvarchar(10), dateadd(day,Isnull(t3.U_CKPeriod,0), t2.ExpDate),112),'') 
                                            , Datediff(day,T2.ExpDate,getdate())  到期天数
                                            ,t1.WhsCode 仓库代码,t4.WhsName 仓库名称
	                                        ,t3.ItemCode 物料代码,t3.ItemName 物料描述 ,t3.U_ItemGG 规格,t1.Quantity 数量,(t3.InvntryUom) 单位,t2.DistNumber 批次号
                                        from OBTQ t1
	                                        left join OBTN t2 on t1.ItemCode = t2.ItemCode and t1.SysNumber = t2.SysNumber
                                            left join OITM t3 on t2.ItemCode = t3.ItemCode 
                                            left join OWHS t4 on t1.WhsCode = t4.WhsCode
                                        where t1.Quantity > 0 
                                         and  Datediff(day,t2.ExpDate,getdate()) >= -30  and t1.WhsCode = '" & Replace(CStr(oform.Items.Item("WhsCode").Specific.string), "'", "''") & "'                          
                                        order by Datediff(day,t2.ExpDate,getdate()) desc "
                        ElseIf Trim(oform.Items.Item("ChkType").Specific.selected.value) = "B" Then '重检日
                            ' Type B also skips items whose code starts with 02 or 03. Its date
                            ' column is named 重检日期 rather than 到期日, which affects only the grid's
                            ' heading, because "Select" runs its own query.
                            sqlstr = "select  isnull(convert(nvarchar(10),T2.U_DocDate,112),'')  入库日期,isnull(convert(nvarchar(10),T2.MnfDate,112),'') 制造日期,
                                            isnull(convert(nvarchar(10),T2.U_CheckDate,112),'') 重检日期
                                            --,isnull(convert(nvarchar(10), dateadd(day,Isnull(t3.U_CKPeriod,0), T2.U_CheckDate),112),'') 下一次重检日期
                                            , Datediff(day,T2.U_CheckDate,getdate())  到期天数
                                            ,t1.WhsCode 仓库代码,t4.WhsName 仓库名称
	                                        ,t3.ItemCode 物料代码,t3.ItemName 物料描述 ,t3.U_ItemGG 规格,t1.Quantity 数量,(t3.InvntryUom) 单位,t2.DistNumber 批次号
                                        from OBTQ t1
	                                        left join OBTN t2 on t1.ItemCode = t2.ItemCode and t1.SysNumber = t2.SysNumber
                                            left join OITM t3 on t2.ItemCode = t3.ItemCode 
                                            left join OWHS t4 on t1.WhsCode = t4.WhsCode
                                        where t1.Quantity > 0 and Left(t1.ItemCode,2) not in ('02','03')
                                         and  Datediff(day,t2.U_CheckDate,getdate()) >= -30  and t1.WhsCode = '" & Replace(CStr(oform.Items.Item("WhsCode").Specific.string), "'", "''") & "'  
                                        order by Datediff(day,T2.U_CheckDate,getdate()) desc "
                        End If

                        Dim nArr() As DataRow
                        ' The query is run once here only to test for rows; the grid's data table
                        ' then runs it again itself.
                        nArr = Get_DataRow(sqlstr, Connection, "")
                        If nArr.Length > 0 Then
                            oform.Freeze(True)
                            Dim oGrid As SAPbouiCOM.Grid
                            Dim oDataTable As SAPbouiCOM.DataTable
                            oGrid = oform.Items.Item("Grid").Specific
                            oDataTable = oform.DataSources.DataTables.Item("DataTable")
                            ' This replaces the previous assignment with the first data table on
                            ' the form, and that table is the one that executes the query.
                            oDataTable = oform.DataSources.DataTables.Item(0)
                            oDataTable.ExecuteQuery(sqlstr)
                            oGrid.DataTable = oform.DataSources.DataTables.Item("DataTable")
                            ' Columns are made read-only so the grid serves only for picking, and
                            ' they are made sortable by clicking a heading.
                            For j As Integer = 0 To oGrid.Columns.Count - 1
                                oGrid.Columns.Item(j).Editable = False
                                oGrid.Columns.Item(j).TitleObject.Sortable = True
                            Next
                            ' Linked types 4 (item master) and 64 (warehouse) turn the code cells
                            ' into link arrows that open those records.
                            CObj(oGrid.Columns.Item("物料代码")).LinkedObjectType = "4"
                            CObj(oGrid.Columns.Item("仓库代码")).LinkedObjectType = "64"
                            oform.Freeze(False)
                        Else
                            ' When nothing matches, the grid is emptied so stale rows from an
                            ' earlier load cannot be selected.
                            SboApplication.SetStatusBarMessage("当前无满足条件数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            Dim oGrid As SAPbouiCOM.Grid
                            oGrid = oform.Items.Item("Grid").Specific
                            oGrid.DataTable = oform.DataSources.DataTables.Item("DataTable")
                            oGrid.DataTable.Clear()
                        End If
                    End If
                ' Before the dialog closes, its parent entry is removed from Form_ModuleHas (keyed
                ' by the parent UID) and its own mapping is removed too. The check avoids a
                ' missing-key error on a second close.
                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    If pVal.BeforeAction = True Then
                        If Module_FormModuleHas.ContainsKey(pVal.FormUID) Then
                            Form_ModuleHas.Remove(Module_FormModuleHas(pVal.FormUID).ToString)
                            Module_FormModuleHas.Remove(pVal.FormUID)
                        End If
                    End If
            End Select
        Catch ex As Exception
            ' Any unhandled error in the handler is reported in the status bar with its full stack
            ' text rather than being rethrown.
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try

    End Sub
    ''' <summary>
    ''' Menu events need no handling on this dialog.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

    End Sub

End Class
End Namespace
