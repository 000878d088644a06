' Implements a picker form for inspection records that still have rejected quantity left to
' handle. The DataLoad button queries job documents joined to inspection records and shows the
' result in a grid. The Select button copies the chosen inspection records and their one shared
' job document into the header and line data sources of another form, then closes the picker. That
' target form's UID is looked up in GlobalObject.Module_FormModuleHas under this form's UID, and
' the closing handler removes that entry and the matching Form_ModuleHas entry. Select relies on
' DataLoad having filled the grid first.
Namespace MMS
Public Class MPS_LFAIH : Inherits BaseForm
    Sub New()
        MyBase.New()
    End Sub

    Public Sub S_SBO_Application_ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.IItemEvent, ByRef BubbleEvent As Boolean)
    End Sub
    ''' <summary>
    ''' Handles every item event of this form. Only after-action clicks on the Select and DataLoad
    ''' buttons and the before-action form close are acted on. Any exception in a branch is shown on
    ''' the status bar by the outer Catch rather than propagated.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        ' This lookup sits outside the Try, so a failure to find the form is not reported by this
        ' handler's Catch.
        Dim oForm As SAPbouiCOM.Form = MMS.GlobalObject.SboApplication.Forms.Item(FormUID)
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    ' After-action only, so the grid already reflects the user's selection when it
                    ' is read.
                    If pVal.ItemUID = "Select" And pVal.BeforeAction = False Then
                        Dim oGrid As SAPbouiCOM.Grid
                        Dim oSbo_Rows As SAPbouiCOM.SelectedRows
                        Dim oKeyValue As String = ""
                        Dim oJobDoc As String = ""
                        Dim oRow As System.Data.DataRow()
                        Dim oCRow As System.Data.DataRow()
                        Dim oSelect As String
                        Dim j As Integer
                        Dim oKeys As String = "("
                        Dim oCount As Integer = 0
                        oGrid = oForm.Items.Item("Grid").Specific
                        oSbo_Rows = oGrid.Rows.SelectedRows
                        ' A count of zero falls through to the message at the ElseIf below. A
                        ' positive count does all the copying.
                        If oSbo_Rows.Count > 0 Then
                            Dim oData As SAPbouiCOM.DBDataSource
                            Dim oTemp As SAPbouiCOM.Matrix
                            ' The target form is the one registered for this picker's UID. Both of
                            ' its data sources and its matrix are fetched before any data is
                            ' changed.
                            Dim oForm1 As SAPbouiCOM.Form = GlobalObject.SboApplication.Forms.Item(GlobalObject.Module_FormModuleHas(pVal.FormUID))
                            Dim oMatrix As SAPbouiCOM.Matrix = oForm1.Items.Item("Mat1").Specific
                            Dim oDBSource As SAPbouiCOM.DBDataSource = oForm1.DataSources.DBDataSources.Item("@SJ_MMSFAIH")
                            Dim oDBSource1 As SAPbouiCOM.DBDataSource = oForm1.DataSources.DBDataSources.Item("@SJ_MMSFAIH1")
                            Try
                                ' Freezing the target form avoids a redraw for each SetValue. The
                                ' Finally below unfreezes it on every exit, including the Exit Sub
                                ' in the loop and any exception.
                                oForm1.Freeze(True)
                                ' GetDataTableRowIndex maps the visible row to the data table row.
                                ' This matters because DataLoad makes the columns sortable, so
                                ' grid order can differ from data table order. The first selected
                                ' row in selection order fixes the job document that every other
                                ' row must match.
                                oJobDoc = Trim(oGrid.DataTable.GetValue("施工单", oGrid.GetDataTableRowIndex(oSbo_Rows.Item(0, SAPbouiCOM.BoOrderType.ot_SelectionOrder))))
                                ' The loop starts at 0, so the first row is compared with itself
                                ' and its key is still appended.
                                For j = 0 To oSbo_Rows.Count - 1
                                    ' One row with a different job document aborts the whole
                                    ' selection before either data source is touched.
                                    If oJobDoc <> Trim(oGrid.DataTable.GetValue("施工单", oGrid.GetDataTableRowIndex(oSbo_Rows.Item(j, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))) Then
                                        GlobalObject.SboApplication.SetStatusBarMessage("选择的检验记录行对应的施工单必须唯一，请检查选择项!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                        BubbleEvent = False
                                        Exit Sub
                                    Else
                                        ' Each inspection record number is quoted, with single
                                        ' quotes doubled, and followed by a comma. For selected
                                        ' records 12 and 15 the loop builds "('12','15',".
                                        oKeys += "'" + Replace(Trim(oGrid.DataTable.GetValue("检验记录", oGrid.GetDataTableRowIndex(oSbo_Rows.Item(j, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))), "'", "''") + "',"
                                    End If
                                Next
                                ' This closes the list with an empty literal that absorbs the
                                ' trailing comma. The 12/15 example becomes "('12','15','')", a
                                ' valid IN list whose extra entry matches no record.
                                oKeys += "'')"

                                ' For each selected record, the pending quantity is rejected minus
                                ' scrapped minus handled. For example, 5 rejected, 1 scrapped and
                                ' 3 handled leaves 1.
                                oSelect = "select  DocEntry 检验记录, " & vbLf &
                                          "       isnull(U_SteelNo,'') 钢号," & vbLf &
                                          "       isnull(U_ChkQty,0) 检验数量 ," & vbLf &
                                          "       isnull(U_FaiQty,0) 不合格数量, " & vbLf &
                                          "       isnull(U_FaiQty,0) - isnull(U_ScrQty,0) - isnull(U_HFaiQty,0) 待处理数量 " & vbLf &
                                          "from [@SJ_MMSQCLS] where DocEntry in " & oKeys & " "
                                oCRow = PublicClass.PublicFun.Get_DataRow(oSelect, GlobalObject.Connection, "")
                                ' If no inspection rows come back, the line data source is left as
                                ' it was instead of being cleared.
                                If oCRow.Length > 0 Then
                                    ' The existing lines are cleared first, so the target form
                                    ' holds only this selection. InsertRecord(i) then appends one
                                    ' record per result row, in query order.
                                    oDBSource1.Clear()
                                    For i = 0 To oCRow.Length - 1
                                        oDBSource1.InsertRecord(i)
                                        oDBSource1.SetValue("U_QCLSDoc", i, oCRow(i)("检验记录"))
                                        oDBSource1.SetValue("U_SteelNo", i, oCRow(i)("钢号"))
                                        oDBSource1.SetValue("U_ChkQty", i, oCRow(i)("检验数量"))
                                        oDBSource1.SetValue("U_FaiQty", i, oCRow(i)("不合格数量"))
                                        oDBSource1.SetValue("U_Pending", i, oCRow(i)("待处理数量"))
                                        ' The handled quantity starts equal to the pending
                                        ' quantity, so by default the whole remainder is handled.
                                        oDBSource1.SetValue("U_HandQty", i, oCRow(i)("待处理数量"))
                                    Next
                                End If
                                ' This reads the single job document shared by all selected rows.
                                ' Its pending quantity also adds quantity transferred in as
                                ' defective: 5 rejected plus 2 transferred in, minus 1 scrapped
                                ' and 3 handled, gives 3, cast to int.
                                oSelect = " select isnull(t1.U_WODoc,'')  [生产订单],isnull(t1.DocEntry,'')  施工单号, " & vbLf &
                                         " isnull(t1.U_ORNO,'')  关键字标题,isnull(t1.U_DTL010,'')  关键字明细,isnull(t1.U_ItemCode,'') 物料代码, " & vbLf &
                                         " isnull(t1.U_ItemName,'') 物料描述, isnull(t1.U_DocType,'') 单据类型,  " & vbLf &
                                         " Convert(int,isnull(t1.U_FaiQty,0) + isnull(t1.U_FaiInQty,0) - " & vbLf &
                                         " isnull(t1.U_ScrQty,0) -isnull(t1.U_HFaiQty,0)) 待处理数量, " & vbLf &
                                         " isnull(t1.U_RTCode,'') 工艺代码,isnull(t1.U_RTName,'') 工艺描述, " & vbLf &
                                         " isnull(U_OPOrder,'') 报工工序,isnull(U_OPCode,'') 工序代码, " & vbLf &
                                         " isnull(U_OPName,'') 工序名称,isnull(U_OPType2,'') 工序位置, " & vbLf &
                                         " isnull(U_PTime,0) 准备时间,isnull(U_BaseTime,0) 单件标准工时, " & vbLf &
                                         " isnull(t1.U_NOPCode,'') 下道转入工序, isnull(t1.U_OPType,'') 工序类型, " & vbLf &
                                         " isnull(t1.U_CardCode,'') 委外商代码,isnull(t1.U_CardName,'') 委外商名称, " & vbLf &
                                         " isnull(t1.U_DeptCode,'') 车间代码,isnull(t1.U_Wcenter,'') 工作中心, " & vbLf &
                                         " isnull(t1.U_Shift,'') 班组, " & vbLf &
                                         " isnull(CONVERT(varchar(12),t1.U_FrDate,112),'') 生产开始日期, " & vbLf &
                                         " isnull(CONVERT(varchar(12),t1.U_FrTime,108),'') 生产开始时间, " & vbLf &
                                         " isnull(CONVERT(varchar(12),t1.U_ToDate,112),'') 生产结束日期, " & vbLf &
                                         " isnull(CONVERT(varchar(12),t1.U_ToTime,108),'') 生产结束时间, " & vbLf &
                                         " isnull(t1.U_SQty,0) 加工件数, isnull(t1.U_Remark,'') 备注, " & vbLf &
                                         " isnull(t1.U_FeeQty,0) [已报工数量],isnull(t1.U_FaiQty,0) [不合格数量],  " & vbLf &
                                         " isnull(t1.U_ScrQty,0) [报废数量],isnull(t1.U_FaiInQty,0) [转入不良品数量],  " & vbLf &
                                         " isnull(t1.U_HFaiQty,0) [处理不良品数量]   " & vbLf &
                                         " from [@SJ_MMSDSPH] t1    " & vbLf &
                                         " where cast(t1.DocEntry as nvarchar(30)) = '" & Replace(oJobDoc, "'", "''") & "'"

                                oRow = PublicClass.PublicFun.Get_DataRow(oSelect, GlobalObject.Connection, "")
                                ' The header is written at offset 0 only, since the target's
                                ' header source is treated as one record. If the job document is
                                ' not found, the header keeps its old values while the lines were
                                ' already replaced.
                                If oRow.Length > 0 Then
                                    oData = oDBSource
                                    oData.SetValue("U_ItemCode", 0, oRow(0)("物料代码"))
                                    oData.SetValue("U_ItemName", 0, oRow(0)("物料描述"))
                                    oData.SetValue("U_NFaiQty", 0, oRow(0)("待处理数量"))
                                    oData.SetValue("U_WODoc", 0, oRow(0)("生产订单"))
                                    ' The column name comes from MMS.MMS_INIT.sTitleKeyName rather
                                    ' than a literal alias. It works only when that value equals
                                    ' an alias in the query above; otherwise the lookup throws and
                                    ' the inner Catch reports it.
                                    oData.SetValue("U_ORNO", 0, oRow(0)(MMS.MMS_INIT.sTitleKeyName))
                                    oData.SetValue("U_DTL010", 0, oRow(0)("关键字明细"))
                                    oData.SetValue("U_SGDoc", 0, oRow(0)("施工单号"))
                                    oData.SetValue("U_OPCode", 0, oRow(0)("工序代码"))
                                    oData.SetValue("U_RTCode", 0, oRow(0)("工艺代码"))
                                    oData.SetValue("U_RTName", 0, oRow(0)("工艺描述"))
                                    oData.SetValue("U_OPName", 0, oRow(0)("工序名称"))
                                    oData.SetValue("U_PTime", 0, oRow(0)("准备时间"))
                                    oData.SetValue("U_BaseTime", 0, oRow(0)("单件标准工时"))
                                    oData.SetValue("U_OPOrder", 0, oRow(0)("报工工序"))
                                    oData.SetValue("U_OPType", 0, oRow(0)("工序类型"))
                                    oData.SetValue("U_OPType2", 0, oRow(0)("工序位置"))
                                    oData.SetValue("U_NextOP", 0, oRow(0)("下道转入工序"))
                                    oData.SetValue("U_SDate", 0, oRow(0)("生产开始日期"))
                                    oData.SetValue("U_STime", 0, oRow(0)("生产开始时间"))
                                    oData.SetValue("U_EDate", 0, oRow(0)("生产结束日期"))
                                    oData.SetValue("U_ETime", 0, oRow(0)("生产结束时间"))
                                    oData.SetValue("U_DeptCode", 0, oRow(0)("车间代码"))
                                    oData.SetValue("U_WCenter", 0, oRow(0)("工作中心"))
                                    oData.SetValue("U_Shift", 0, oRow(0)("班组"))
                                    oData.SetValue("U_SQty", 0, oRow(0)("加工件数"))
                                    oData.SetValue("U_FaiQty", 0, oRow(0)("不合格数量"))
                                    oData.SetValue("U_FeeQty", 0, oRow(0)("已报工数量"))
                                    oData.SetValue("U_ScrQty", 0, oRow(0)("报废数量"))
                                    oData.SetValue("U_FaiInQty", 0, oRow(0)("转入不良品数量"))
                                    oData.SetValue("U_HFaiQty", 0, oRow(0)("处理不良品数量"))

                                End If

                                ' The picker closes before the target matrix reloads. This
                                ' triggers the et_FORM_CLOSE branch below, which drops this form's
                                ' registration. The target form and its matrix were already
                                ' fetched above.
                                oForm.Close()
                                ' The matrix shows only what is in oDBSource1, so it must be
                                ' reloaded after the line records are written.
                                oMatrix.LoadFromDataSource()
                                oMatrix.AutoResizeColumns()
                            Catch ex As Exception
                                ' An error here leaves whatever SetValue calls already ran in
                                ' place on the target form.
                                GlobalObject.SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                            Finally
                                oForm1.Freeze(False)
                            End Try
                        ElseIf oSbo_Rows.Count = 0 Then
                            GlobalObject.SboApplication.SetStatusBarMessage("请选择数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        End If
                    ElseIf pVal.ItemUID = "DataLoad" And pVal.BeforeAction = False Then
                        Dim oSelect As String
                        Dim oWhere As String = ""
                        Dim oCheckDoc As String = ""
                        Dim oRow As System.Data.DataRow()
                        Dim oGrid As SAPbouiCOM.Grid
                        Dim oShowAll As Boolean
                        Dim oGridCol As SAPbouiCOM.GridColumn

                        ' CheckDoc is an optional inspection record number, and ShowAll widens how
                        ' that number is used.
                        oCheckDoc = Trim(oForm.Items.Item("CheckDoc").Specific.string)
                        oShowAll = oForm.Items.Item("ShowAll").Specific.Checked
                        oGrid = oForm.Items.Item("Grid").Specific
                        oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                        ' The grid is rebound to the named data table and emptied, so the previous
                        ' result disappears even when the new query finds nothing.
                        oGrid.DataTable.Clear()

                        ' With no CheckDoc there is no extra filter. With CheckDoc and ShowAll
                        ' off, only that one inspection record is shown. With ShowAll on, every
                        ' inspection record on the same job document as that record is shown.
                        If oCheckDoc <> "" Then
                            If oShowAll = False Then
                                oWhere = " and t2.docentry = '" & Replace(oCheckDoc, "'", "''") & "' "
                            Else
                                oWhere = " and t2.U_JobDoc = ( select U_JobDoc from [@SJ_MMSQCLS] where docentry = '" & Replace(oCheckDoc, "'", "''") & "' ) "
                            End If
                        End If

                        ' Automatic selection lets the user pick rows, which the Select button
                        ' then reads in selection order.
                        oGrid.SelectionMode = SAPbouiCOM.BoMatrixSelect.ms_Auto
                        ' Rows are restricted to document types A and C with pending quantity
                        ' above zero. They must also have rejected minus handled above zero. The
                        ' position codes F, M and E become display labels, and any other code
                        ' shows as blank.
                        oSelect = " select distinct t2.DocEntry 检验记录, " & vbLf &
                                  "                isnull(t1.DocEntry,'') 施工单,  " & vbLf &
                               "				 isnull(t1.U_WODoc,'')  生产订单,  " & vbLf &
                                  "                isnull(t1.U_ItemCode,'') 物料编号,   " & vbLf &
                               "				 isnull(t1.U_ItemName,'') 物料描述,   " & vbLf &
                               "				 isnull(t1.U_RTCode,'') 工艺代码,   " & vbLf &
                               "				 isnull(t1.U_OPCode,'') 工序编号,  " & vbLf &
                               "				 isnull(t1.U_OPName,'') 工序描述,   " & vbLf &
                               "				 isnull(t2.U_FaiQty,0) - isnull(t2.U_ScrQty,0) - isnull(t2.U_HFaiQty,0)  待处理数量,  " & vbLf &
                               "		  case when t1.U_OPType2 = 'F' then N'首工序'    " & vbLf &
                               "			   when t1.U_OPType2 = 'M' then N'中间工序'    " & vbLf &
                               "			   when t1.U_OPType2 = 'E' then N'入库工序'   " & vbLf &
                               "			   else ''    " & vbLf &
                               "			   end 工序位置, " & vbLf &
                                "		       isnull(t1.U_NOPCode,'') 下道工序   " & vbLf &
                               " from [@SJ_MMSDSPH] t1  " & vbLf &
                               "	inner Join [@SJ_MMSQCLS] t2 On t1.DocEntry = t2.U_JobDoc  " & vbLf &
                               " where 1 = 1  " & vbLf &
                               "	and (t1.U_DocType = 'A' or t1.U_DocType = 'C')    " & vbLf &
                               "	and isnull(t2.U_FaiQty,0) - isnull(t2.U_ScrQty,0) - isnull(t2.U_HFaiQty,0) > 0  " & vbLf &
                               "	and isnull(t2.U_FaiQty,0) - isnull(t2.U_HFaiQty,0) > 0 " & vbLf &
                               " " & oWhere & vbLf

                        ' This first run only tests whether any rows exist, so an empty result
                        ' gives a message instead of an empty grid.
                        oRow = PublicClass.PublicFun.Get_DataRow(oSelect, GlobalObject.Connection, "")

                        If oRow.Length > 0 Then
                            Dim oDT As SAPbouiCOM.DataTable
                            oDT = oForm.DataSources.DataTables.Item("DataTable")
                            ' The same query runs again through the form's first data table, which
                            ' fills the grid. Its columns exist only after this call, so the
                            ' column settings must come after it.
                            oForm.DataSources.DataTables.Item(0).ExecuteQuery(oSelect)
                            For i = 0 To oGrid.Columns.Count - 1
                                oGrid.Columns.Item(i).TitleObject.Sortable = True
                            Next
                            ' These link settings make the production-order and item-number
                            ' columns open the linked record. They use the column aliases from the
                            ' query, so renaming an alias breaks them.
                            CObj(oGrid.Columns.Item("生产订单")).LinkedObjectType = "202"
                            CObj(oGrid.Columns.Item("物料编号")).LinkedObjectType = "4"
                        Else
                            GlobalObject.SboApplication.SetStatusBarMessage("当前无待处理不良品数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            BubbleEvent = False
                            Exit Sub
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    ' Cleanup runs before the close, while pVal.FormUID is still the key of this
                    ' form's registration.
                    If pVal.BeforeAction = True Then
                        ' The check avoids a missing-key exception when no target was registered.
                        ' Form_ModuleHas is keyed by the target form's UID, so it must be cleared
                        ' before the entry that supplies that UID is removed.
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

    ''' <summary>
    ''' No menu handling exists for this form, so menu events pass through with BubbleEvent
    ''' unchanged.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

    End Sub

End Class
End Namespace
