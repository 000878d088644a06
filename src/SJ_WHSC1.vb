' Drives a batch-stock picker form that fills another form's matrix. The DataLoad button queries
' non-zero batch balances per warehouse, item and batch into the grid, using optional filters. The
' Select button takes the highlighted grid rows and queries them again, adding a box number. It
' then writes them into the Mat1 matrix of the form this picker was opened for. Both forms are
' linked through the shared Module_FormModuleHas map, keyed by this form's UID, and
' Form_ModuleHas, keyed by the target form's UID; closing this form removes both entries.
Imports SAPbobsCOM
Imports SAPbouiCOM
Namespace MMS
Public Class SJ_WHSC1 : Inherits BaseForm

#Region "FormEvent"
    ''' <summary>
    ''' Handles the picker's clicks after the action has run, and clears its registry entries before
    ''' it closes; any uncaught error goes to the status bar instead of stopping the add-on.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.Item(FormUID)
        Try
            Select Case pVal.EventType
                Case BoEventTypes.et_CLICK
                    '--------------------------------------------------------------点击选择按钮-----------------------------------------------------------
                    If pVal.ItemUID = "Select" And pVal.BeforeAction = False Then
                        ' Both strings start as an open parenthesis; only strWhere is filled, into
                        ' a SQL IN list of warehouse*item*batch keys.
                        Dim strWhere As String = "("
                        Dim strCode = "("
                        Dim oGrid As SAPbouiCOM.Grid = oForm.Items.Item("Grid").Specific
                        Dim oSelected As SAPbouiCOM.SelectedRows = oGrid.Rows.SelectedRows
                        If oSelected.Count > 0 Then
                            For i As Integer = 0 To oSelected.Count - 1
                                ' Each selected row becomes one quoted key with its quotes
                                ' doubled, e.g. warehouse W1, item A1, batch B'7 gives
                                ' 'W1*A1*B''7', followed by a comma.
                                strWhere = strWhere & "'" & Replace(CStr(oGrid.DataTable.GetValue("仓库编号", oGrid.GetDataTableRowIndex(oSelected.Item(i, BoOrderType.ot_SelectionOrder)))), "'", "''") & "*" & Replace(CStr(oGrid.DataTable.GetValue("物料代码", oGrid.GetDataTableRowIndex(oSelected.Item(i, BoOrderType.ot_SelectionOrder)))), "'", "''") & "*" & Replace(CStr(oGrid.DataTable.GetValue("批次号", oGrid.GetDataTableRowIndex(oSelected.Item(i, BoOrderType.ot_SelectionOrder)))), "'", "''") & "',"
                            Next
                            ' Drops the trailing comma and closes the list, so two rows give
                            ' ('W1*A1*B1','W1*A2*B2'); with no selection the whole branch is
                            ' skipped.
                            strWhere = Left(strWhere, Len(strWhere) - 1) & ")"
                            ' The WHERE concatenates the same three columns with '*' so they can
                            ' match the IN list. The query returns each batch's net quantity per
                            ' warehouse and the sum allocated in SJ_BatchSelect. It also returns
                            ' the highest U_XH already stored in [@SJ_WHSC1] for that item and
                            ' batch, or 0. Dates use style 112 (yyyymmdd), and a blank supplier
                            ' name is replaced by a fixed label text.
                            Dim str As String = "select isnull(t7.WhsName,'') 仓库名称, isnull(Sum(t2.Quantity),0) 库存数量,isnull(max(t5.AllocQty),0) 已分配数量,isnull(t4.ItemCode,'') 物料代码,isnull(t4.ItemName,'') 物料描述 ,isnull(t4.U_ItemGG,'') 规格,isnull(t4.U_ItemCC,'') 尺寸, isnull(t4.U_Colour,'') 颜色,
                                        isnull(max(t4.InvntryUom),'') 单位, isnull(t3.DistNumber,'') 批次号,isnull(t6.CardCode,'') 供应商编号 ,(case when isnull(t6.CardName,'')='' then '补打标签' else t6.CardName end ) 供应商名称,isnull(t1.LocCode,'') 仓库编号,convert(nvarchar(10),ISNULL(t3.MnfDate,getdate()) ,112) 制造日期
                                        ,(select  isnull(max(t1.U_XH),0) XH from [@SJ_WHSC1] t1 where  cast(t1.U_ItemCode as nvarchar(100))+'*'+ cast(t1.U_Batch as nvarchar(100)) =cast(t4.ItemCode as nvarchar(100))+'*'+ cast(t3.DistNumber as nvarchar(100))) as 箱号
                                        from OITL t1 left join ITL1 t2 on t1.LogEntry = t2.LogEntry  
                                     left join OBTN t3 on t2.SysNumber = t3.SysNumber   and t1.ItemCode = t3.ItemCode 
                                        left join OITM t4 on t1.ItemCode = t4.ItemCode 
                                      left join OCRD t6 on t3.U_VendCode = t6.CardCode 
                                     left join (select ItemCode,SysNumber,Sum(Quantity) AllocQty
                                        from SJ_BatchSelect 
                                        where DocStatus = 'Y'
                                        group by ItemCode,SysNumber
                                       ) t5 on t3.ItemCode = t5.ItemCode and t3.SysNumber = t5.SysNumber  
                                     left join OWHS t7 on t1.LocCode = t7.WhsCode 
                                    where (Isnull(t2.Quantity,0) <> 0) 
                                    and cast(t1.LocCode as nvarchar(100))+'*'+ cast(t4.ItemCode as nvarchar(100))+'*'+ cast(t3.DistNumber as nvarchar(100)) IN " & strWhere & "
                                    group by   t1.LocCode ,t7.WhsName ,t3.MnfDate,t4.ItemCode ,t4.ItemName  ,t4.U_ItemGG ,t4.U_ItemCC ,t4.U_Colour,t3.DistNumber ,t3.U_VendCode,t6.CardCode,t6.CardName
                                    having Sum(t2.Quantity) <> 0 order by t4.ItemCode,t4.ItemName ,t3.MnfDate,t3.DistNumber,Sum(t2.Quantity)"
                            ' Rows come back as an array indexed by position and by the Chinese
                            ' column aliases used below.
                            Dim oRecordSet = PublicClass.PublicFun.Get_DataRow(str, Connection, "")

                            ' The target form and its matrix must be fetched before Close, because
                            ' closing this form fires FORM_CLOSE, which removes the map entry this
                            ' lookup needs.
                            Dim oFormTo As SAPbouiCOM.Form = SboApplication.Forms.Item(Module_FormModuleHas(pVal.FormUID))
                            Dim oMatrix As SAPbouiCOM.Matrix = oFormTo.Items.Item("Mat1").Specific
                            oForm.Close()
                            Dim intRowCount As Integer
                            oFormTo.Freeze(True)

                            ' A single row with an empty ItemCode is the matrix's blank starter
                            ' row and is overwritten from row 1. Otherwise new rows start after
                            ' the last visible one, e.g. 3 rows gives a start at row 4.
                            If oMatrix.VisualRowCount = 1 Then
                                If oMatrix.Columns.Item("ItemCode").Cells.Item(1).Specific.string = "" Then
                                    intRowCount = 1
                                Else
                                    intRowCount = oMatrix.VisualRowCount + 1
                                End If
                            Else
                                intRowCount = oMatrix.VisualRowCount + 1
                            End If
                            ' The inner handler keeps a failure while filling rows from skipping
                            ' the Freeze(False) below, which would leave the target form frozen.
                            Try
                                If oRecordSet.Length > 0 Then
                                    For i As Integer = 0 To oRecordSet.Length - 1
                                        ' The counter is zero-based, so three rows show [0/3],
                                        ' [1/3], [2/3].
                                        SboApplication.SetStatusBarMessage("正在加载数据[" & i.ToString() & "/" & oRecordSet.Length.ToString() & "]，请稍后...!", BoMessageTime.bmt_Short, False)
                                        ' A matrix row is added before each write, so row
                                        ' intRowCount + i exists when its cells are set.
                                        Call PublicClass.PublicFun.Menu_Add_MatrixRow("@SJ_WHSC1", "Mat1", oFormTo, "ItemCode", "")
                                        oMatrix.SetCellWithoutValidation(intRowCount + i, "ItemCode", oRecordSet(i)("物料代码"))
                                        oMatrix.SetCellWithoutValidation(intRowCount + i, "ItemName", oRecordSet(i)("物料描述"))
                                        oMatrix.SetCellWithoutValidation(intRowCount + i, "WHQty", oRecordSet(i)("库存数量"))
                                        ' The quantity to use starts out as the full batch balance
                                        ' in that warehouse.
                                        oMatrix.SetCellWithoutValidation(intRowCount + i, "Qty", oRecordSet(i)("库存数量"))
                                        ' ZS is always seeded with 1 for every loaded row.
                                        oMatrix.SetCellWithoutValidation(intRowCount + i, "ZS", "1")
                                        oMatrix.SetCellWithoutValidation(intRowCount + i, "SCDate", oRecordSet(i)("制造日期"))
                                        oMatrix.SetCellWithoutValidation(intRowCount + i, "ItemGG", oRecordSet(i)("规格"))
                                        oMatrix.SetCellWithoutValidation(intRowCount + i, "Unit", oRecordSet(i)("单位"))
                                        oMatrix.SetCellWithoutValidation(intRowCount + i, "SCardCode", oRecordSet(i)("供应商编号"))
                                        oMatrix.SetCellWithoutValidation(intRowCount + i, "SCardName", oRecordSet(i)("供应商名称"))
                                        oMatrix.SetCellWithoutValidation(intRowCount + i, "WhsCode", oRecordSet(i)("仓库编号"))
                                        oMatrix.SetCellWithoutValidation(intRowCount + i, "WhsName", oRecordSet(i)("仓库名称"))
                                        oMatrix.SetCellWithoutValidation(intRowCount + i, "Batch", oRecordSet(i)("批次号"))
                                        ' Box number is the highest one already recorded for this
                                        ' item and batch, 0 when none.
                                        oMatrix.SetCellWithoutValidation(intRowCount + i, "XH", oRecordSet(i)("箱号"))
                                        oMatrix.SetCellWithoutValidation(intRowCount + i, "ItemCC", oRecordSet(i)("尺寸"))
                                        oMatrix.SetCellWithoutValidation(intRowCount + i, "Colour", oRecordSet(i)("颜色"))
                                    Next
                                End If
                            Catch ex As Exception
                                ' Errors while filling are shown in a message box, and rows
                                ' written before the error stay in the matrix.
                                SboApplication.MessageBox(ex.ToString)
                            End Try
                            oFormTo.Freeze(False)
                            SboApplication.SetStatusBarMessage("正在加载数据完毕！", BoMessageTime.bmt_Short, False)
                        End If
                    ElseIf pVal.ItemUID = "DataLoad" And pVal.BeforeAction = False Then
                        ' Conditions are added to a base WHERE clause only for filter boxes that
                        ' are not empty.
                        Dim strWhere As String = ""
                        Dim strWHCode As String = oForm.Items.Item("WHCode").Specific.string
                        Dim strItemCode As String = oForm.Items.Item("ItenCode").Specific.string
                        Dim strItemName As String = oForm.Items.Item("ItenName").Specific.string
                        Dim strItemGG As String = oForm.Items.Item("ItenGG").Specific.string
                        Dim strBatch As String = oForm.Items.Item("Batch").Specific.string
                        Dim strFrDate As String = oForm.Items.Item("FrDate").Specific.string
                        Dim strToDate As String = oForm.Items.Item("ToDate").Specific.string
                        If Not strWHCode = "" Then
                            ' Warehouse must match exactly, while item code, name, spec and batch
                            ' below match as substrings via LIKE.
                            strWhere &= " and t7.WhsCode = '" & Replace(strWHCode, "'", "''") & "'  "
                        End If
                        If Not strItemCode = "" Then
                            strWhere &= " and t4.ItemCode like'%" & Replace(strItemCode, "'", "''") & "%'  "
                        End If
                        If Not strItemName = "" Then
                            strWhere &= " and t4.ItemName like'%" & Replace(strItemName, "'", "''") & "%'  "
                        End If
                        If Not strItemGG = "" Then
                            strWhere &= " and t4.U_ItemGG like'%" & Replace(strItemGG, "'", "''") & "%'  "
                        End If
                        If Not strBatch = "" Then
                            strWhere &= " and t3.DistNumber like'%" & Replace(strBatch, "'", "''") & "%'  "
                        End If
                        If Not strFrDate = "" Then
                            ' The dates are compared as strings typed in the form, so SQL Server
                            ' must be able to read their format as a date.
                            strWhere &= " and t3.MnfDate >= '" & Replace(strFrDate, "'", "''") & "'  "
                        End If
                        If Not strToDate = "" Then
                            strWhere &= " and  t3.MnfDate <='" & Replace(strToDate, "'", "''") & "'  "
                        End If
                        ' Same stock query as Select, but without the box-number column and the
                        ' blank-supplier label, and with dates in style 111 (yyyy/mm/dd). It must
                        ' keep the 仓库编号, 物料代码 and 批次号 aliases, because Select reads them from the
                        ' grid.
                        Dim str As String = "select isnull(t7.WhsName,'') 仓库名称, isnull(Sum(t2.Quantity),0) 库存数量,isnull(max(t5.AllocQty),0) 已分配数量,isnull(t4.ItemCode,'') 物料代码,isnull(t4.ItemName,'') 物料描述 ,isnull(t4.U_ItemGG,'') 规格,isnull(t4.U_ItemCC,'') 尺寸, isnull(t4.U_Colour,'') 颜色,
                                isnull(max(t4.InvntryUom),'') 单位, isnull(t3.DistNumber,'') 批次号,isnull(t6.CardCode,'') 供应商编号 ,isnull(t6.CardName,'') 供应商名称,isnull(t1.LocCode,'') 仓库编号,convert(nvarchar(10),ISNULL(t3.MnfDate,getdate()) ,111) 制造日期
                                from OITL t1 left join ITL1 t2 on t1.LogEntry = t2.LogEntry  
	                                left join OBTN t3 on t2.SysNumber = t3.SysNumber   and t1.ItemCode = t3.ItemCode 
                                    left join OITM t4 on t1.ItemCode = t4.ItemCode 
	                                 left join OCRD t6 on t3.U_VendCode = t6.CardCode 
	                                left join (select ItemCode,SysNumber,Sum(Quantity) AllocQty
				                                from SJ_BatchSelect 
				                                where DocStatus = 'Y'
				                                group by ItemCode,SysNumber
			                                ) t5 on t3.ItemCode = t5.ItemCode and t3.SysNumber = t5.SysNumber  
	                                left join OWHS t7 on t1.LocCode = t7.WhsCode 
                                where (Isnull(t2.Quantity,0) <> 0)  " & strWhere & "
                                group by   t1.LocCode ,t7.WhsName ,t3.MnfDate,t4.ItemCode ,t4.ItemName  ,t4.U_ItemGG ,t4.U_ItemCC ,t4.U_Colour,t3.DistNumber ,t3.U_VendCode,t6.CardCode,t6.CardName
                                having Sum(t2.Quantity) <> 0 order by t4.ItemCode,t4.ItemName ,t3.MnfDate,t3.DistNumber,Sum(t2.Quantity)"
                        ' The query is first run through Get_DataRow just to learn whether any
                        ' rows exist.
                        Dim oRecordSet = PublicClass.PublicFun.Get_DataRow(str, Connection, "")
                        If oRecordSet.Length > 0 Then
                            oForm.Freeze(True)
                            Dim oGrid As SAPbouiCOM.Grid = oForm.Items.Item("Grid").Specific
                            oForm.DataSources.DataTables.Item("DataTable")
                            ' The same SQL is then run again into the form's first data table,
                            ' which the grid is bound to next.
                            oForm.DataSources.DataTables.Item(0).ExecuteQuery(str)
                            oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            ' Makes every returned column sortable by clicking its header.
                            For i = 0 To oGrid.Columns.Count - 1
                                oGrid.Columns.Item(i).TitleObject.Sortable = True
                            Next
                            oForm.Freeze(False)
                            Return
                        Else
                            ' When nothing matches, the grid is rebound and emptied, so results
                            ' from an earlier search do not stay visible.
                            SboApplication.SetStatusBarMessage("无查询数据!", BoMessageTime.bmt_Short, False)
                            Dim oGrid As SAPbouiCOM.Grid = oForm.Items.Item("Grid").Specific
                            oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            oGrid.DataTable.Clear()
                        End If
                    End If
                Case BoEventTypes.et_FORM_CLOSE
                    ' Cleanup runs before the close, while this form's UID still maps to the
                    ' target form.
                    If pVal.BeforeAction = True Then
                        If Module_FormModuleHas.ContainsKey(pVal.FormUID) Then
                            ' Form_ModuleHas is keyed by the target form's UID, taken from this
                            ' form's map entry, so that entry is removed first.
                            Form_ModuleHas.Remove(Module_FormModuleHas(pVal.FormUID).ToString)
                            Module_FormModuleHas.Remove(pVal.FormUID)
                        End If
                    End If
            End Select
        Catch ex As Exception
            ' Any failure in this handler, including a missing item or form, is reported as an
            ' error in the status bar.
            SboApplication.SetStatusBarMessage(ex.ToString, BoMessageTime.bmt_Medium, True)
        End Try
    End Sub
    ''' <summary>
    ''' Locks or unlocks the first two columns of one matrix row and gives them a matching look.
    ''' </summary>
    Private Sub Set_MatrixCell(ByRef oMat As SAPbouiCOM.Matrix, iRow As Integer, Editable As Boolean)
        If Editable = True Then
            oMat.CommonSetting.SetCellEditable(iRow, 1, True)
            oMat.CommonSetting.SetCellEditable(iRow, 2, True)
            oMat.CommonSetting.SetCellBackColor(iRow, 1, -1)
            oMat.CommonSetting.SetCellBackColor(iRow, 2, -1)
            ' A value of -1 restores the default colours, and the font reset applies to the whole
            ' row, not only columns 1 and 2.
            oMat.CommonSetting.SetRowFontColor(iRow, -1)
        Else
            oMat.CommonSetting.SetCellEditable(iRow, 1, False)
            oMat.CommonSetting.SetCellEditable(iRow, 2, False)
            ' Locked cells get a light grey background (&HFAFAFA) and grey text (&H808080).
            oMat.CommonSetting.SetCellBackColor(iRow, 1, &HFAFAFA)
            oMat.CommonSetting.SetCellFontColor(iRow, 2, &H808080)
            oMat.CommonSetting.SetCellFontColor(iRow, 1, &H808080)
            oMat.CommonSetting.SetCellBackColor(iRow, 2, &HFAFAFA)
        End If
    End Sub

    ''' <summary>
    ''' Menu events on this form are left to the base handling and do nothing here.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
    End Sub
#End Region
End Class
End Namespace
