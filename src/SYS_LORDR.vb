' Drives a selection form for open purchase order lines. The DataLoad button fills the grid with
' lines whose U_IsCreate is not 'Y'-like (null or 'N'), filtered by the branch default customer
' and the document date. The Select button copies the chosen lines into matrix "38" of the form
' that opened this one. That parent is found through Module_FormModuleHas, keyed by this form's
' UID. When this form closes, that entry and the reverse entry in Form_ModuleHas are removed,
' which lets the parent form accept events again.
Namespace MMS
Public Class SYS_LORDR
    Inherits BaseForm

    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        oForm = SboApplication.Forms.Item(FormUID)
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    ' Only the after-action click is handled, so the grid selection is final when
                    ' it is read.
                    If (pVal.ItemUID = "Select") And (pVal.BeforeAction = False) Then
                        Dim m_strWhere As String
                        m_strWhere = "("
                        Dim oGrid As SAPbouiCOM.Grid
                        oGrid = CType(oForm.Items.Item("Grid").Specific, SAPbouiCOM.Grid)
                        Dim oSelected As SAPbouiCOM.SelectedRows
                        oSelected = oGrid.Rows.SelectedRows
                        If oSelected.Count > 0 Then
                            For i As Integer = 0 To oSelected.Count - 1
                                ' Selected rows are taken in selection order and mapped to
                                ' DataTable rows through GetDataTableRowIndex, so a sorted grid
                                ' still yields the right order and line numbers.
                                m_strWhere = m_strWhere & "'" & oGrid.DataTable.GetValue("采购订单号", oGrid.GetDataTableRowIndex(oSelected.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder))) & "*" & oGrid.DataTable.GetValue("采购订单行号", oGrid.GetDataTableRowIndex(oSelected.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder))) & "',"

                            Next
                            m_strWhere = m_strWhere & "'')"
                            Dim m_strSQL As String
                            ' Re-reads the chosen lines from the database instead of the grid and
                            ' again skips lines already flagged in U_IsCreate. The t4 subquery
                            ' maps each line's tax group to an active category 'O' code with the
                            ' same rate, taking the smallest code when several share that rate.
                            ' Totals come from the local currency columns when DocCur is 'RMB' and
                            ' from the foreign currency columns otherwise.
                            m_strSQL = " select t0.DocEntry 采购订单号,t1.LineNum 采购订单行号,t1.ItemCode 物料编号,t1.Dscription 物料描述,t1.Quantity 数量,t1.Price 单价, " & vbCrLf & _
                                      "     t4.Code 税码,t1.PriceAfVAT 含税单价,case when t0.DocCur='RMB' then t1.LineTotal else t1.TotalFrgn end 未税总计," & vbCrLf & _
                                      "     case when t0.DocCur='RMB' then t1.GTotal else t1.GTotalFC end 含税总计,t1.Currency 币种,t1.ShipDate 交货日期 " & vbCrLf & _
                                      " from OPOR t0 left join POR1 t1 on t0.DocEntry=t1.DocEntry " & vbCrLf & _
                                      " left join OVTG t3 on t1.VatGroup=t3.Code and t3.Inactive='N' " & vbCrLf & _
                                      " left join (select Rate, min(Code) Code from OVTG where Category='O' and Inactive='N' group by Rate) t4 on t3.Rate=t4.Rate " & vbCrLf & _
                                      " where isnull(t1.U_IsCreate,'N')='N' " & vbCrLf & _
                                      " and cast(t0.DocEntry as nvarchar(20)) + '*' + cast(t1.LineNum as nvarchar(20)) in " & m_strWhere
                            Dim m_drSelectRecord() As DataRow
                            ' This query has no ORDER BY, so the matrix rows need not follow the
                            ' order in which lines were selected.
                            m_drSelectRecord = PublicClass.PublicFun.Get_DataRow(m_strSQL, Connection, "")
                            Dim oParentForm As SAPbouiCOM.Form
                            ' The parent form is the one recorded for this form's UID when the
                            ' parent opened it.
                            oParentForm = SboApplication.Forms.Item(Module_FormModuleHas(pVal.FormUID))
                            Dim oMatrix As SAPbouiCOM.Matrix
                            oMatrix = oParentForm.Items.Item("38").Specific
                            ' Existing matrix lines are discarded, so Select replaces the parent's
                            ' lines rather than appending to them.
                            oMatrix.Clear()

                            ' Closing the list first runs the form-close branch below, which drops
                            ' both mapping entries so the parent stops redirecting its events to
                            ' this form.
                            oForm.Close()
                            oParentForm.Freeze(True)
                            Try
                                If m_drSelectRecord.Length > 0 Then
                                    For i As Integer = 0 To m_drSelectRecord.Length - 1
                                        ' Matrix rows are 1-based, so data row i is written to row
                                        ' i + 1, the row just added.
                                        oMatrix.AddRow(1)
                                        Try
                                            ' A failure on the item code cell is ignored so the
                                            ' remaining cells of the row are still written.
                                            oMatrix.Columns.Item("1").Cells.Item(i + 1).Specific.string = IIf(IsDBNull(m_drSelectRecord(i).Item("物料编号")), "", m_drSelectRecord(i).Item("物料编号"))
                                        Catch ex As Exception
                                        End Try
                                        
                                        oMatrix.Columns.Item("3").Cells.Item(i + 1).Specific.string = IIf(IsDBNull(m_drSelectRecord(i).Item("物料描述")), "", m_drSelectRecord(i).Item("物料描述"))
                                        oMatrix.Columns.Item("11").Cells.Item(i + 1).Specific.string = IIf(IsDBNull(m_drSelectRecord(i).Item("数量")), "", m_drSelectRecord(i).Item("数量"))
                                        oMatrix.Columns.Item("14").Cells.Item(i + 1).Specific.string = IIf(IsDBNull(m_drSelectRecord(i).Item("单价")), "", m_drSelectRecord(i).Item("单价"))
                                        ' The tax combo is set by value only when a nonblank code
                                        ' was mapped, and a code missing from the combo is
                                        ' ignored.
                                        If Not IsDBNull(m_drSelectRecord(i).Item("税码")) AndAlso Trim$(m_drSelectRecord(i).Item("税码")) <> "" Then
                                            Try
                                                oMatrix.Columns.Item("18").Cells.Item(i + 1).Specific.Select(IIf(IsDBNull(m_drSelectRecord(i).Item("税码")), "", m_drSelectRecord(i).Item("税码")), SAPbouiCOM.BoSearchKey.psk_ByValue)
                                            Catch ex As Exception
                                            End Try
                                            
                                        End If
                                        oMatrix.Columns.Item("20").Cells.Item(i + 1).Specific.string = IIf(IsDBNull(m_drSelectRecord(i).Item("含税单价")), "", m_drSelectRecord(i).Item("含税单价"))
                                        oMatrix.Columns.Item("21").Cells.Item(i + 1).Specific.string = IIf(IsDBNull(m_drSelectRecord(i).Item("未税总计")), "", m_drSelectRecord(i).Item("未税总计"))
                                        oMatrix.Columns.Item("25").Cells.Item(i + 1).Specific.string = IIf(IsDBNull(m_drSelectRecord(i).Item("交货日期")), "", m_drSelectRecord(i).Item("交货日期"))
                                        ' The source order number and line number go into user
                                        ' fields, keeping each new line traceable to its purchase
                                        ' order line.
                                        oMatrix.Columns.Item("U_PuDoc").Cells.Item(i + 1).Specific.string = IIf(IsDBNull(m_drSelectRecord(i).Item("采购订单号")), "", m_drSelectRecord(i).Item("采购订单号"))
                                        oMatrix.Columns.Item("U_PuLine").Cells.Item(i + 1).Specific.string = IIf(IsDBNull(m_drSelectRecord(i).Item("采购订单行号")), "", m_drSelectRecord(i).Item("采购订单行号"))
                                        
                                        
                                    Next
                                    SboApplication.SetStatusBarMessage("数据加载成功!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                   
                                End If
                            Catch ex As Exception
                                ' Any other failure empties the matrix so no partly filled lines
                                ' remain, and the message asks that the listed fields be visible
                                ' and editable.
                                oMatrix.Clear()
                                SboApplication.SetStatusBarMessage("请确保物料编号、物料描述、数量、单价、含税单价、未税总计、含税总计、交货日期、内部采购订单号、内部采购订单行号 等字段处于可显示并且可激活状态！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            Finally
                                ' The parent is always unfrozen, even after an error.
                                oParentForm.Freeze(False)

                            End Try


                        ElseIf oSelected.Count = 0 Then
                            ' With nothing selected, the grid is also emptied, so the user has to
                            ' load data again.
                            SboApplication.SetStatusBarMessage("请选择数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            oGrid = CType(oForm.Items.Item("Grid").Specific, SAPbouiCOM.Grid)
                            oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            oGrid.DataTable.Clear()
                        End If
                    ElseIf (pVal.ItemUID = "DataLoad") And (pVal.BeforeAction = False) Then
                        Dim oGrid As SAPbouiCOM.Grid

                        Dim m_strWhere As String
                        m_strWhere = ""

                        Dim m_strCardCode As String
                        Dim m_strDocDateF As String
                        Dim m_strDocDateT As String

                        ' Filters are read as raw text, and each empty field simply adds no
                        ' condition.
                        m_strCardCode = oForm.Items.Item("CardCode").Specific.string
                        m_strDocDateF = oForm.Items.Item("FrDate").Specific.string
                        m_strDocDateT = oForm.Items.Item("ToDate").Specific.string

                        If m_strCardCode <> "" Then
                            ' The customer filter matches the default customer of the order's
                            ' branch (OBPL joined on BPLId), with single quotes doubled inside the
                            ' literal.
                            m_strWhere = m_strWhere & " and  T2.DflCust = '" & Replace(m_strCardCode, "'", "''") & "'  "

                        End If

                        If m_strDocDateF <> "" Then
                            ' Dates are inserted as typed and compared in the query, so conversion
                            ' is left to the database.
                            m_strWhere = m_strWhere & " and  t0.DocDate >= '" & Replace(m_strDocDateF, "'", "''") & "'  "

                        End If

                        If m_strDocDateT <> "" Then
                            m_strWhere = m_strWhere & " and  t0.DocDate <= '" & Replace(m_strDocDateT, "'", "''") & "'  "

                        End If

                        Dim m_strSQL As String
                        ' Unlike the Select query, this one shows the tax group name and sorts by
                        ' order number.
                        m_strSQL = " select t0.DocEntry 采购订单号,t1.LineNum 采购订单行号,t1.ItemCode 物料编号,t1.Dscription 物料描述,t1.Quantity 数量,t1.Price 单价, " & vbCrLf & _
                                " t3.Name 税率,t1.PriceAfVAT 含税单价,case when t0.DocCur='RMB' then t1.LineTotal else t1.TotalFrgn end 未税总计," & vbCrLf & _
                                " case when t0.DocCur='RMB' then t1.GTotal else t1.GTotalFC end 含税总计,t1.Currency 币种,t1.ShipDate 交货日期 " & vbCrLf & _
                                " from OPOR t0 left join POR1 t1 on t0.DocEntry=t1.DocEntry " & vbCrLf & _
                                " left join OBPL t2 on t0.BPLId=t2.BPLId " & vbCrLf & _
                                " left join OVTG t3 on t1.VatGroup=t3.Code and t3.Inactive='N' " & vbCrLf & _
                                " where isnull(t1.U_IsCreate,'N')='N' " & m_strWhere & " order by t0.DocEntry "


                        Dim m_drSelectRecord() As DataRow
                        ' The query runs once here only to test for rows and again below through
                        ' ExecuteQuery to fill the grid.
                        m_drSelectRecord = PublicClass.PublicFun.Get_DataRow(m_strSQL, Connection, "")

                        If m_drSelectRecord.Length > 0 Then

                            oForm.Freeze(True)

                            oGrid = CType(oForm.Items.Item("Grid").Specific, SAPbouiCOM.Grid)
                            Dim DT As SAPbouiCOM.DataTable
                            DT = oForm.DataSources.DataTables.Item("DataTable")
                            DT = oForm.DataSources.DataTables.Item(0)
                            DT.ExecuteQuery(m_strSQL)
                            oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            ' All columns become sortable and read-only. The grid only serves for
                            ' picking rows, and sorting is harmless because Select maps rows
                            ' through GetDataTableRowIndex.
                            For i As Integer = 0 To oGrid.Columns.Count - 1
                                oGrid.Columns.Item(i).TitleObject.Sortable = True
                                oGrid.Columns.Item(i).Editable = False
                            Next
                            ' Sets link arrows on the item and order number columns.
                            CObj(oGrid.Columns.Item("物料编号")).LinkedObjectType = "4"
                            CObj(oGrid.Columns.Item("采购订单号")).LinkedObjectType = "22"
                            oForm.Freeze(False)

                        Else
                            ' An empty result clears any earlier grid contents and reports that no
                            ' data matches.
                            SboApplication.SetStatusBarMessage("当前无满足条件数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            oGrid = CType(oForm.Items.Item("Grid").Specific, SAPbouiCOM.Grid)
                            oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            oGrid.DataTable.Clear()
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    ' Before the close completes, both directions of the parent-child mapping are
                    ' removed, but only for a form that was registered.
                    If pVal.BeforeAction = True Then
                        If Module_FormModuleHas.ContainsKey(pVal.FormUID) Then
                            Form_ModuleHas.Remove(Module_FormModuleHas(pVal.FormUID).ToString)
                            Module_FormModuleHas.Remove(pVal.FormUID)
                        End If
                    End If
            End Select
        Catch ex As Exception
            ' Errors are shown with their full text in the status bar and are not rethrown.
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub




    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
    End Sub

   
End Class
End Namespace
