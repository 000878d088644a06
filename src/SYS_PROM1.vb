' Handles a picker that lists request documents with status 'R' and copies the open lines of one
' chosen document into matrix "13" of the form that opened it. "DataLoad" fills the grid,
' optionally filtered by the value in item "DocEntry". "Select" takes the first selected row and
' queries that document's lines whose remaining quantity is positive. It writes one matrix row per
' line, including base-document references, and closes the picker on success. The parent is found
' through Module_FormModuleHas, and closing the picker removes both map entries.
Namespace MMS
Public Class SYS_PROM1
    Inherits BaseForm
    Private sTable As String = ""
    Private sCol As String = ""


    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim moForm As SAPbouiCOM.Form = SboApplication.Forms.Item(FormUID)

        Try
            Select Case pVal.EventType

                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    If pVal.BeforeAction = True Then
                        ' The parent key is looked up through the picker's own entry, so the two
                        ' removals must stay in this order.
                        If Module_FormModuleHas.ContainsKey(pVal.FormUID) Then
                            Form_ModuleHas.Remove(Module_FormModuleHas(pVal.FormUID).ToString)
                            Module_FormModuleHas.Remove(pVal.FormUID)
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    If pVal.ItemUID = "Select" And pVal.BeforeAction = False Then
                        Dim moGrid As SAPbouiCOM.Grid = moForm.Items.Item("Grid").Specific
                        Dim smRow As SAPbouiCOM.SelectedRows = moGrid.Rows.SelectedRows

                        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.Item(Module_FormModuleHas(pVal.FormUID))
                        Dim oMat As SAPbouiCOM.Matrix = oForm.Items.Item("13").Specific
                        Dim i As Integer
                        Dim sDoc As String = ""
                        Dim sSQL As String
                        Dim oRecord() As DataRow


                        ' Nothing is copied without a selection, and the matrix is left as it was.
                        If smRow.Count = 0 Then
                            SboApplication.SetStatusBarMessage("请选择明细数据!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        End If
                        Try
                            ' The parent form stays frozen while its matrix is rebuilt. The
                            ' Finally below unfreezes it whether loading succeeds, finds nothing
                            ' or fails.
                            oForm.Freeze(True)
                            oMat.Clear()
                            oMat.AddRow(1)
                            If smRow.Count > 0 Then
                                ' Only the first row in selection order is used; any further
                                ' selected rows are ignored. Its request number is trimmed, and
                                ' any single quotes in it are doubled so it stays inside the SQL
                                ' literal.
                                sDoc = Trim(moGrid.DataTable.GetValue("申请单号", moGrid.GetDataTableRowIndex(smRow.Item(0, SAPbouiCOM.BoOrderType.ot_SelectionOrder))))

                                ' Each line's remaining quantity is U_Quantity - U_NCmpltQty, with
                                ' nulls counted as 0, and only positive results are returned:
                                ' U_Quantity 10 and U_NCmpltQty 3 give 7. Acctcode is OutsAcctCode
                                ' when the joined OWOR row has U_omtype 'A' or 'B', and empty
                                ' otherwise. Lines with no matching OWOR row drop out of the inner
                                ' join. Rows are sorted by item code, then document, then visual
                                ' order.
                                sSQL = "select	t1.U_ProDocNo, 
		isnull(t1.U_ProLine,'') U_ProLine, 
		isnull(t1.U_ItemCode,'') U_ItemCode, 
		isnull(t1.U_ItemName,'') U_ItemName , 
		isnull(t1.U_Quantity,0)-isnull(t1.U_NCmpltQty,0) as U_Quantity , 
		isnull(t1.U_WhsCode,'') U_WhsCode, 
		case  when isnull(t2.U_omtype,'') = 'B' or isnull(t2.U_omtype,'') = 'A' then '" & OutsAcctCode & "' else '' end Acctcode, 
		t1.DocEntry, 
		t0.DocNum, 
		t1.LineId 
from [@SJ_PROM1] t1   
   inner join [@SJ_PROM] t0 on t0.docentry = t1.docentry
  inner join owor t2 on t2.docentry = t1.U_ProDocNo
where t1.DocEntry = '" & Replace(sDoc, "'", "''") & "' and isnull(t1.U_Quantity,0) - isnull(t1.U_NCmpltQty,0) > 0 
order by t1.U_ItemCode,t0.docentry,t1.VisOrder"

                                oRecord = PublicClass.PublicFun.Get_DataRow(sSQL, Connection, "")
                                If oRecord.Length > 0 Then
                                    ' Record i - 1 is written to matrix row i. Only row 1 is added
                                    ' here, so rows 2 and later must already exist on the matrix
                                    ' when they are reached.
                                    For i = 1 To oRecord.Length
                                        ' The status bar shows progress as position over total,
                                        ' for example 3/12, while the parent stays frozen.
                                        SboApplication.SetStatusBarMessage("窗体冻结，正在加载数据[" & i.ToString & "/" & oRecord.Length.ToString & "]，请稍候... !", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                        ' A record whose quantity is not positive leaves its
                                        ' matrix row untouched.
                                        If CDbl(oRecord(i - 1).Item("U_Quantity")) > 0 Then
                                            oMat.Columns.Item("60").Cells.Item(i).Specific.string = Trim(oRecord(i - 1).Item("U_ProLine"))
                                            oMat.Columns.Item("61").Cells.Item(i).Specific.string = Trim(oRecord(i - 1).Item("U_ProDocNo"))
                                            oMat.Columns.Item("9").Cells.Item(i).Specific.String = CDbl(oRecord(i - 1).Item("U_Quantity"))
                                            oMat.Columns.Item("15").Cells.Item(i).Specific.String = Trim(oRecord(i - 1).Item("U_WhsCode"))
                                            ' The account column is written only when the query
                                            ' returned an account; other rows keep their own value
                                            ' in column 59.
                                            If Trim(oRecord(i - 1).Item("Acctcode")) <> "" Then
                                                oMat.Columns.Item("59").Cells.Item(i).Specific.string = Trim(oRecord(i - 1).Item("Acctcode"))
                                            End If
                                            ' U_BaseType, U_BaseEntry, U_BaseNum and U_BaseLine
                                            ' record which [@SJ_PROM1] line each matrix row came
                                            ' from.
                                            oMat.Columns.Item("U_BaseType").Cells.Item(i).Specific.String = "SJ_PROM"
                                            oMat.Columns.Item("U_BaseEntry").Cells.Item(i).Specific.String = Trim(oRecord(i - 1).Item("DocEntry"))
                                            oMat.Columns.Item("U_BaseNum").Cells.Item(i).Specific.String = Trim(oRecord(i - 1).Item("DocNum"))
                                            oMat.Columns.Item("U_BaseLine").Cells.Item(i).Specific.String = Trim(oRecord(i - 1).Item("LineId"))
                                        End If
                                    Next
                                    ' If the last visible row has no U_BaseLine, it was not filled
                                    ' from a record, so its column 61 value is blanked.
                                    If oMat.Columns.Item("U_BaseLine").Cells.Item(oMat.VisualRowCount).Specific.String = "" Then
                                        oMat.Columns.Item("61").Cells.Item(oMat.VisualRowCount).Specific.string = ""
                                    End If
                                    SboApplication.SetStatusBarMessage("数据加载成功!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                    ' The picker closes only after a successful load. When no
                                    ' lines are found it stays open for another choice.
                                    moForm.Close()
                                Else
                                    SboApplication.SetStatusBarMessage("当前未查出数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                End If
                            Else
                                SboApplication.SetStatusBarMessage("请选择需要数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                BubbleEvent = False
                            End If
                        Catch ex As Exception
                            ' Any exception while filling ends here. The message asks that the
                            ' order number, line, quantity, warehouse, account and the four base
                            ' columns be visible and editable on the matrix.
                            SboApplication.SetStatusBarMessage("请确保行字段 订单编号、行号、数量、仓库、科目、U_基本类型、U_基本代码、U_基本参考、U_基本行 可见并可编辑状态!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        Finally
                            oForm.Freeze(False)
                        End Try


                    ElseIf pVal.ItemUID = "DataLoad" And pVal.BeforeAction = False Then
                        Dim sSQL As String
                        sSQL = " "
                        ' The optional filter is built first and appended after the main query's
                        ' WHERE clause. Entering 123 in item "DocEntry" adds " and t1.U_ProDocNo =
                        ' '123'", keeping only documents that have a line for that value. If the
                        ' field is left empty, only a space is appended.
                        Dim sDocEntry As String = moForm.Items.Item("DocEntry").Specific.string
                        If sDocEntry <> "" Then
                            sSQL = sSQL + " and t1.U_ProDocNo = '" & Replace(sDocEntry, "'", "''") & "'  "
                        End If
                        ' DISTINCT collapses the header row that the join repeats once per line.
                        ' The t2 subquery joins each 'R' document's distinct U_ProDocNo values
                        ' with '.', and STUFF drops the leading dot, so values 5001 and 5002 give
                        ' "5001.5002". The remark column puts that list after U_Remark and a
                        ' space. NULLIF turns an empty remark into null so no space comes first:
                        ' '' gives "5001.5002" and 'abc' gives "abc 5001.5002".
                        sSQL = "select distinct	t0.DocEntry as [申请单号], 
		t0.U_DocUser as [制单人],
		t0.U_DocDate as [过账日期],
		t0.U_Ref2 as [参考2],
		isnull(nullif(t0.U_Remark,'') + ' ','') + isnull(t2.生产订单,'') as [备注],
		t0.U_JrnlMemo as [日记账备注]
from [@SJ_PROM] t0 inner join [@SJ_PROM1] t1 on t0.DocEntry = t1.DocEntry 
 left join ( SELECT  DocEntry ,
 生产订单= ( STUFF(( SELECT  distinct  '.' + U_ProDocNo
 FROM (select t0.DocEntry,t1.U_ProDocNo from [@SJ_PROM] t0 inner join [@SJ_PROM1] t1 on t0.DocEntry = t1.DocEntry where t0.U_Status = 'R') A
 WHERE DocEntry = Test.DocEntry
 FOR XML PATH('')
  ), 1, 1, '') )
 FROM (select t0.DocEntry,t1.U_ProDocNo from [@SJ_PROM] t0 inner join [@SJ_PROM1] t1 on t0.DocEntry = t1.DocEntry where t0.U_Status = 'R') AS Test
 GROUP BY DocEntry)t2 on t0.DocEntry = t2.DocEntry
where t0.U_Status = 'R' " & sSQL

                        Dim oRecord() As DataRow
                        ' These rows are fetched only to test whether any exist. The grid then
                        ' runs the same text through DataTables.Item(0), which must be the table
                        ' named "DataTable" that the grid binds.
                        oRecord = PublicClass.PublicFun.Get_DataRow(sSQL, Connection, "")
                        If oRecord.Length > 0 Then
                            moForm.Freeze(True)

                            Dim moGrid As SAPbouiCOM.Grid = moForm.Items.Item("Grid").Specific
                            Dim oDataTable1 As SAPbouiCOM.DataTable = moForm.DataSources.DataTables.Item("DataTable")
                            moForm.DataSources.DataTables.Item(0).ExecuteQuery(sSQL)
                            moGrid.DataTable = moForm.DataSources.DataTables.Item("DataTable")
                            ' Columns are read-only because the grid is for choosing rows, not
                            ' editing them.
                            For i As Integer = 0 To moGrid.Columns.Count - 1
                                moGrid.Columns.Item(i).Editable = False
                            Next
                            moForm.Freeze(False)
                        Else
                            ' With no match, the grid is bound and emptied, and the picker is
                            ' still shown below.
                            SboApplication.SetStatusBarMessage("无满足当前条件数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            Dim moGrid As SAPbouiCOM.Grid = moForm.Items.Item("Grid").Specific
                            moGrid.DataTable = moForm.DataSources.DataTables.Item("DataTable")
                            moGrid.DataTable.Clear()
                        End If
                        moForm.Visible = True

                    End If
            End Select
        Catch ex As Exception
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub


    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

    End Sub
End Class
End Namespace
