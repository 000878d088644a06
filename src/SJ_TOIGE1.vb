' Lets the user pick open shipment-request lines in a grid and copies them into matrix "13" of the
' form that opened this one. Clicking "DataLoad" builds optional filters and fills the grid with
' lines of [@SJ_OIGE]/[@SJ_OIGE1] whose quantity exceeds the shipped quantity. Only the
' remaining-quantity column is editable. Clicking "Select" re-reads the chosen lines and writes
' them, with the edited quantities, into the opener's matrix. GlobalObject.Module_FormModuleHas
' maps this form's UID to the opener's UID; "Select" needs that entry, and closing the form
' removes it.
Imports SAPbouiCOM

Namespace MMS
Public Class SJ_TOIGE1
    Inherits BaseForm

    ''' <summary>
    ''' Handles only after-action clicks on "Select" and "DataLoad" and the before-action close; any
    ''' other event falls through the Select Case untouched.
    ''' </summary>
    Public Overrides Sub ItemEvent(FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = GlobalObject.SboApplication.Forms.Item(FormUID)
        Dim oSourceForm As SAPbouiCOM.Form
        Dim oMatrix As Matrix
        Dim userId As String = ""
        Dim oGrid As SAPbouiCOM.Grid
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    ' "Select" reads the grid's DataTable, so "DataLoad" must have bound one
                    ' first.
                    If pVal.ItemUID = "Select" And pVal.BeforeAction = False Then
                        Dim oRows As SAPbouiCOM.SelectedRows
                        ' Maps each chosen line's "DocEntry*LineId" key to the quantity shown in
                        ' the grid. That value may have been edited, so it is kept apart from what
                        ' the database returns.
                        Dim hshTab = New Hashtable
                        Dim sqlin As String = "("
                        Dim aSql As String
                        oGrid = oForm.Items.Item("Grid").Specific
                        oRows = oGrid.Rows.SelectedRows
                        If oRows.Count > 0 Then
                            For i = 0 To oRows.Count - 1
                                ' Each selected row adds a quoted key such as '12*3', and quotes
                                ' inside the values are doubled. Rows are read in selection order.
                                sqlin = sqlin & "'" & Replace(CType(oGrid.DataTable.GetValue("发货申请单号", oGrid.GetDataTableRowIndex(oRows.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder))), String), "'", "''") & "*" & Replace(CType(oGrid.DataTable.GetValue("行", oGrid.GetDataTableRowIndex(oRows.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder))), String), "'", "''") & "',"
                                ' Keys are built the same way as the query's
                                ' cast(DocEntry)+'*'+cast(LineId) and the lookup on 56, so all
                                ' three must stay identical. Hashtable.Add throws if the same key
                                ' is added twice.
                                hshTab.Add(CType(oGrid.DataTable.GetValue("发货申请单号", oGrid.GetDataTableRowIndex(oRows.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder))), String) & "*" & CType(oGrid.DataTable.GetValue("行", oGrid.GetDataTableRowIndex(oRows.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder))), String), CType(oGrid.DataTable.GetValue("剩余发货申请数量", oGrid.GetDataTableRowIndex(oRows.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder))), String))
                            Next
                            ' The trailing '' closes the list after the last comma. Two picks give
                            ' ('12*3','12*4',''), and the empty entry matches no line.
                            sqlin = sqlin & "'')"
                            ' Unlike the "DataLoad" query, "仓库" here returns the warehouse code
                            ' rather than its name, because the code is what goes into matrix
                            ' column "15". The quantity filter is applied again, so a line shipped
                            ' in full since loading is dropped.
                            aSql = "select isnull(t0.U_OutType,'')发货类型,t0.U_DocDate 单据日期,t0.DocEntry 发货申请单号,t1.LineId 行,isnull(t0.U_CardCode,'') '供应商/客户代码',isnull(t0.U_CardName,'') '供应商/客户名称',
                                        t1.U_ItemCode 物料编号,t1.U_ItemName 物料描述,t1.U_ItemCode 发货物料编号,t2.U_ItemGG 规格,t2.U_ItemXH 型号,t2.U_PP 品牌,
	                                    t1.U_Qty-isnull(t1.U_OutQty,0) 发货申请数量,t1.U_Qty-isnull(t1.U_OutQty,0) 剩余发货申请数量,t3.WhsCode 仓库,t1.U_Price 未税单价,t1.U_LineTotal 未税总计
                                    from [@SJ_OIGE] t0 left join [@SJ_OIGE1] t1 on t0.DocEntry=t1.DocEntry
                                    left join OITM t2 on t1.U_ItemCode=t2.ItemCode
                                    left join OWHS t3 on t1.U_WhsCode=t3.WhsCode
                                    where t1.U_Qty> isnull(t1.U_OutQty,0)
                                    and  cast(t0.DocEntry as nvarchar(20))+'*'+cast(t1.LineId as nvarchar(20)) in " & sqlin & vbLf & " order by t0.DocEntry,t1.LineId  "
                            Dim Rs() As DataRow = PublicClass.PublicFun.Get_DataRow(aSql, GlobalObject.Connection, "")
                            ' Finds the opener through the UID mapping. This throws if the mapping
                            ' is missing, and the outer Catch reports it.
                            oSourceForm = GlobalObject.SboApplication.Forms.Item(GlobalObject.Module_FormModuleHas(pVal.FormUID))
                            oMatrix = oSourceForm.Items.Item("13").Specific
                            ' The matrix is cleared even when the query returns nothing. In that
                            ' case it stays empty and no status message is shown.
                            oMatrix.Clear()
                            ' From here on only oSourceForm and oMatrix are used. The status bar
                            ' reports the outcome.
                            oForm.Close()
                            ' Freezing stops repaints while rows are added. The inner Catch keeps
                            ' the unfreeze on 79 reachable when filling fails.
                            oSourceForm.Freeze(True)
                            Try
                                If Rs.Length > 0 Then
                                    For i = 0 To Rs.Length - 1
                                        ' Matrix rows are 1-based, so row i of Rs goes to matrix
                                        ' row i + 1.
                                        oMatrix.AddRow(1)
                                        GlobalObject.SboApplication.SetStatusBarMessage("正在加载数据[" & i.ToString() & "/" & Rs.Length.ToString() & "]，请稍后...!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                        Try
                                            ' A failure writing the item code is ignored, and the
                                            ' rest of the row is still filled.
                                            oMatrix.Columns.Item("1").Cells().Item(i + 1).Specific.string = IIf(IsDBNull(Rs(i)("物料编号")), "", Rs(i)("物料编号"))
                                        Catch ex As Exception

                                        End Try
                                        Dim key As String = CType(Rs(i)("发货申请单号"), String) & "*" & CType(Rs(i)("行"), String)
                                        ' The quantity comes from the grid via the hashtable, not
                                        ' from the database, so the user's edit wins. For example,
                                        ' a grid value of 4 on a line with 10 remaining writes 4.
                                        oMatrix.Columns.Item("9").Cells().Item(i + 1).Specific.string = hshTab(key)
                                        oMatrix.Columns.Item("10").Cells().Item(i + 1).Specific.string = IIf(IsDBNull(Rs(i)("未税单价")), "", Rs(i)("未税单价"))
                                        ' Line total is unit price times chosen quantity, for
                                        ' example 2.5 × 4 = 10. Both are strings multiplied
                                        ' late-bound. A null price leaves the total empty.
                                        oMatrix.Columns.Item("14").Cells().Item(i + 1).Specific.string = If(IsDBNull(Rs(i)("未税单价")), "", Rs(i)("未税单价") * hshTab(key))
                                        oMatrix.Columns.Item("15").Cells().Item(i + 1).Specific.string = IIf(IsDBNull(Rs(i)("仓库")), "", Rs(i)("仓库"))
                                        oMatrix.Columns.Item("U_ZD").Cells().Item(i + 1).Specific.string = IIf(IsDBNull(Rs(i)("供应商/客户代码")), "", Rs(i)("供应商/客户代码"))

                                        oMatrix.Columns.Item("U_TP").Cells().Item(i + 1).Specific.string = IIf(IsDBNull(Rs(i)("供应商/客户名称")), "", Rs(i)("供应商/客户名称"))
                                        oMatrix.Columns.Item("U_BaseType").Cells().Item(i + 1).Specific.string = IIf(IsDBNull(Rs(i)("发货类型")), "", Rs(i)("发货类型"))
                                        ' U_BaseEntry and U_BaseLine record the source request and
                                        ' line for each matrix row.
                                        oMatrix.Columns.Item("U_BaseEntry").Cells().Item(i + 1).Specific.string = IIf(IsDBNull(Rs(i)("发货申请单号")), "", Rs(i)("发货申请单号"))
                                        oMatrix.Columns.Item("U_BaseLine").Cells().Item(i + 1).Specific.string = IIf(IsDBNull(Rs(i)("行")), "", Rs(i)("行"))

                                    Next
                                    GlobalObject.SboApplication.SetStatusBarMessage("数据加载成功!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                End If
                            Catch ex As Exception
                                ' Any failure while filling empties the whole matrix, so no
                                ' partial list remains.
                                oMatrix.Clear()
                                GlobalObject.SboApplication.SetStatusBarMessage("数据加载失败，请重新加载! 原因 - " & ex.Message & "", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            End Try

                            oSourceForm.Freeze(False)
                        ElseIf oRows.Count = 0 Then
                            ' Nothing is selected, so the form stays open and nothing is copied.
                            GlobalObject.SboApplication.SetStatusBarMessage("请选择数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            Exit Sub
                        End If

                    End If
                    If pVal.ItemUID = "DataLoad" And pVal.BeforeAction = False Then
                        Dim sql1 As String = ""
                        ' All four filters are trimmed, and an empty one adds no condition.
                        Dim DocEntry As String = Trim(oForm.Items.Item("DocEntry").Specific.string)
                        Dim InType As String = Trim(oForm.Items.Item("InType").Specific.string)
                        Dim FrDate As String = Trim(oForm.Items.Item("FrDate").Specific.string)
                        Dim ToDate As String = Trim(oForm.Items.Item("ToDate").Specific.string)
                        oSourceForm = GlobalObject.SboApplication.Forms.Item(GlobalObject.Module_FormModuleHas(pVal.FormUID))

                        If InType <> "" Then
                            ' Each non-empty filter appends an "and" clause with its quotes
                            ' doubled. DocEntry and the dates are compared as N'' literals that
                            ' SQL Server converts.
                            sql1 = sql1 + "  and Isnull(t0.U_OutType,'') = '" + Replace(InType, "'", "''") + "'  "
                        End If
                        If DocEntry <> "" Then
                            sql1 = sql1 + "  and t0.DocEntry = N'" + Replace(DocEntry, "'", "''") + "'  "
                        End If
                        If FrDate <> "" Then
                            sql1 = sql1 + " and t0.U_DocDate >= N'" + Replace(FrDate, "'", "''") + "'  "
                        End If
                        If ToDate <> "" Then
                            sql1 = sql1 + " and t0.U_DocDate <= N'" + Replace(ToDate, "'", "''") + "'  "
                        End If
                        ' "仓库" here is the warehouse name, for display only.
                        Dim sql = "select isnull(t0.U_OutType,'')发货类型,t0.U_DocDate 单据日期,t0.DocEntry 发货申请单号,t1.LineId 行,isnull(t0.U_CardCode,'') '供应商/客户代码',isnull(t0.U_CardName,'') '供应商/客户名称',
                                    t1.U_ItemCode 物料编号,t1.U_ItemName 物料描述,t1.U_ItemCode 发货物料编号,t2.U_ItemGG 规格,t2.U_ItemXH 型号,t2.U_PP 品牌,
	                                t1.U_Qty-isnull(t1.U_OutQty,0) 发货申请数量,t1.U_Qty-isnull(t1.U_OutQty,0) 剩余发货申请数量,t3.WhsName 仓库,t1.U_Price 未税单价,t1.U_LineTotal 未税总计
                                from [@SJ_OIGE] t0 left join [@SJ_OIGE1] t1 on t0.DocEntry=t1.DocEntry
                                left join OITM t2 on t1.U_ItemCode=t2.ItemCode
                                left join OWHS t3 on t1.U_WhsCode=t3.WhsCode
                                where t1.U_Qty> isnull(t1.U_OutQty,0)    " + sql1 + "order by t0.DocEntry,t1.LineId  "
                        ' The query first runs only to test for rows. When there are rows, it runs
                        ' a second time through the form's DataTable on 118.
                        Dim Rs() As DataRow = PublicClass.PublicFun.Get_DataRow(sql, GlobalObject.Connection, "")
                        If Rs.Length > 0 Then
                            oForm.Freeze(True)
                            oGrid = oForm.Items.Item("Grid").Specific
                            Dim udt As SAPbouiCOM.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            oForm.DataSources.DataTables.Item(0).ExecuteQuery(sql)
                            oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            ' Makes the item-code column a linked column so the user can open the
                            ' item.
                            CType(oGrid.Columns.Item("物料编号"), Object).LinkedObjectType = "4"
                            ' All columns become sortable and read-only.
                            For i = 0 To oGrid.Columns.Count - 1
                                oGrid.Columns.Item(i).TitleObject.Sortable = True
                                oGrid.Columns.Item(i).Editable = False
                            Next
                            ' The remaining-quantity column is left editable because its value
                            ' becomes the copied quantity in "Select".
                            oGrid.Columns.Item("剩余发货申请数量").Editable = True
                            oForm.Freeze(False)
                        Else
                            GlobalObject.SboApplication.SetStatusBarMessage("当前无满足条件数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            ' With no rows, the grid stays bound but is emptied, so old results
                            ' don't remain visible.
                            oGrid = oForm.Items.Item("Grid").Specific
                            oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            oGrid.DataTable.Clear()
                        End If
                    End If


                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    ' Before the form closes, both lookup entries are removed: the opener's entry
                    ' in Form_ModuleHas, keyed by the opener's UID, and this form's entry in
                    ' Module_FormModuleHas. The ContainsKey check avoids a lookup failure when the
                    ' mapping is already gone.
                    If pVal.BeforeAction = True Then
                        If GlobalObject.Module_FormModuleHas.ContainsKey(pVal.FormUID) Then
                            GlobalObject.Form_ModuleHas.Remove(GlobalObject.Module_FormModuleHas(pVal.FormUID).ToString())
                            GlobalObject.Module_FormModuleHas.Remove(pVal.FormUID)
                        End If
                    End If

            End Select
        Catch ex As Exception
            ' Every error not caught inside a handler is shown in full on the status bar.
            GlobalObject.SboApplication.SetStatusBarMessage(ex.ToString(), SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try

    End Sub
    ''' <summary>
    ''' Menu events are not handled by this form.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
    End Sub
    ''' <summary>
    ''' Sets the editable state of columns 1 and 2 in a single matrix row and changes their colours
    ''' to match.
    ''' </summary>
    Private Sub Set_MatrixCell(ByRef oMat As SAPbouiCOM.Matrix, ByVal iRow As Integer, ByVal Editable As Boolean)
        If Editable = True Then
            oMat.CommonSetting.SetCellEditable(iRow, 1, True)
            oMat.CommonSetting.SetCellEditable(iRow, 2, True)

            ' Passing -1 returns the cell back colour and the row font colour to their defaults.
            oMat.CommonSetting.SetCellBackColor(iRow, 1, -1)
            oMat.CommonSetting.SetCellBackColor(iRow, 2, -1)
            oMat.CommonSetting.SetRowFontColor(iRow, -1)
        Else
            oMat.CommonSetting.SetCellEditable(iRow, 1, False)
            oMat.CommonSetting.SetCellEditable(iRow, 2, False)
            ' Locked cells get the fixed back and font colours given here.
            oMat.CommonSetting.SetCellBackColor(iRow, 1, 16448250)
            oMat.CommonSetting.SetCellFontColor(iRow, 2, 8421504)
            oMat.CommonSetting.SetCellFontColor(iRow, 1, 8421504)
            oMat.CommonSetting.SetCellBackColor(iRow, 2, 16448250)
        End If

    End Sub

End Class
End Namespace
