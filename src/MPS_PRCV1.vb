' Backs an SAP Business One picking form that lists schedule lines from [@SJ_MMSWOPAT] whose
' linked [@SJ_MMSDSPH] record still has quantity left to convert, and copies the chosen ones into
' another form. DataLoad fills the grid, optionally filtered by the three header fields. Select
' re-queries full line data for the U_DEPTNO values of the selected grid rows, then writes it into
' the @SJ_MMSPRCV1 data source and Mat1 matrix of the form mapped in Module_FormModuleHas. It then
' closes itself, and closing removes that mapping.
Imports SAPbouiCOM
Imports SysInit
Imports PublicClass.PublicFun


Namespace MMS
Public Class MPS_PRCV1
    Inherits BaseForm


    Private sTable As String = "@ZW30L"

    Private sCol As String = "U_ItemCode"

    Public Shared WsType, TransType As String

    Public Overrides Sub ItemEvent(FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        ' The form object is looked up on every event, so each branch works on the form that
        ' raised it.
        Dim frm As Form = GlobalObject.SboApplication.Forms.Item(FormUID)
        Try
            Select Case pVal.EventType
                Case BoEventTypes.et_MATRIX_LINK_PRESSED
                    Dim oGrid As Grid = frm.Items.Item("Grid").Specific
                    If Not pVal.BeforeAction Then
                        ' Runs only after the click has been handled. The column UID picks the
                        ' kind of document opened, and the cell value is read through
                        ' GetDataTableRowIndex because grid rows and DataTable rows differ once
                        ' the grid is sorted.
                        LinkForm_Create.LinkForm_Create(pVal.ColUID, oGrid.DataTable.GetValue(pVal.ColUID, oGrid.GetDataTableRowIndex(pVal.Row)), FormCount, SboApplication, Connection)
                        ' Advances the shared counter passed in above, so the next linked form
                        ' gets a different value.
                        FormCount += 1
                    End If

                Case BoEventTypes.et_CLICK


                    If pVal.ItemUID = "Select" And pVal.BeforeAction = False Then
                        Dim oGrid As Grid
                        Dim oSelectedRows As SelectedRows
                        Dim strSGDocList As String = "("
                        Dim oMatrix As Matrix
                        Dim strSql As String
                        Dim aryDr As System.Data.DataRow()
                        Dim I As Integer
                        Dim strName As String = "From"

                        oGrid = frm.Items.Item("Grid").Specific
                        oSelectedRows = oGrid.Rows.SelectedRows
                        If oSelectedRows.Count > 0 Then
                            For I = 0 To oSelectedRows.Count - 1
                                ' Each selected row adds its U_DEPTNO value as a quoted literal
                                ' with single quotes doubled, so a value O'B becomes 'O''B'.
                                strSGDocList = strSGDocList & "'" & Replace(oGrid.DataTable.GetValue("生产施工单", oGrid.GetDataTableRowIndex(oSelectedRows.Item(I, BoOrderType.ot_SelectionOrder))), "'", "''") & "',"
                            Next
                            ' The closing '' absorbs the trailing comma. Two selected rows A and B
                            ' give ('A','B','').
                            strSGDocList = strSGDocList & "'')"

                            ' Remaining quantity is U_SQty minus U_FeeQty, with nulls read as 0.
                            ' For example, 10 and 4 give 6 and the line is kept; 4 and 4 give 0
                            ' and it is dropped. Style 112 turns dates into yyyymmdd text.
                            strSql = " select T0.docentry 排程单号, " & vbLf &
        "        T0.LineId 排程行号, " & vbLf &
        "        ISNULL(T0.U_SalesDoc,'') 销售订单, " & vbLf &
        "        ISNULL(T0.U_OWORNO,'') 生产订单," & vbLf &
        "        ISNULL(T0.U_DEPTNO,'') 施工单," & vbLf &
        "      ISNULL(T1.U_DocType,'') 工单类型," & vbLf &
        "        ISNULL(T0.U_ItemCode,'') 物料代码," & vbLf &
        "        ISNULL(T0.U_ItemName,'') 物料描述," & vbLf &
        "        ISNULL(T0.U_Rout,'') 工艺," & vbLf &
        "        ISNULL(T0.U_OPOrder,'') 工序序号," & vbLf &
        "        ISNULL(T0.U_OPCode,'') 工序代码," & vbLf &
        "        ISNULL(T0.U_OPName,'') 工序描述," & vbLf &
        "        ISNULL(T1.U_SQty,0) - ISNULL(T1.U_FeeQty,0) 可转产数量," & vbLf &
        "        isnull(CONVERT(varchar(12),T0.U_SDate,112),'') 计划开始日期," & vbLf &
        "        isnull(CONVERT(varchar(12),T0.U_EDate,112),'') 计划结束日期" & vbLf &
        "  FROM [@SJ_MMSWOPAT] T0  JOIN [@SJ_MMSDSPH] T1 ON T0.U_DEPTNO = T1.DocEntry where ISNULL(T1.U_SQty,0) - ISNULL(T1.U_FeeQty,0)> 0 and T0.U_DEPTNO in" & strSGDocList
                            aryDr = Get_DataRow(strSql, Connection, "")
                            Dim SboForm As Form
                            ' This form's UID is the key into Module_FormModuleHas, and the value
                            ' found is the UID of the form that receives the lines.
                            SboForm = GlobalObject.SboApplication.Forms.Item(Module_FormModuleHas.Item(pVal.FormUID))
                            oMatrix = SboForm.Items.Item("Mat1").Specific
                            I = 0
                            Dim ds As DBDataSource
                            ds = SboForm.DataSources.DBDataSources.Item("@SJ_MMSPRCV1")
                            ' Clearing first means Select replaces the target rows rather than
                            ' appending to them.
                            ds.Clear()
                            Try
                                If aryDr.Length > 0 Then
                                    For I = 0 To aryDr.Length - 1
                                        ' A record is inserted at offset I, and every SetValue
                                        ' below writes into that same offset.
                                        ds.InsertRecord(I)
                                        ds.SetValue("U_FrSDoc", I, IIf(IsDBNull(aryDr(I).Item(0)), "", aryDr(I).Item("销售订单")))
                                        ds.SetValue("U_FrWODoc", I, IIf(IsDBNull(aryDr(I).Item(1)), "", aryDr(I).Item("生产订单")))
                                        ds.SetValue("U_FrSCHDoc", I, IIf(IsDBNull(aryDr(I).Item(2)), "", aryDr(I).Item("排程单号")))
                                        ds.SetValue("U_FrSCHLine", I, IIf(IsDBNull(aryDr(I).Item(3)), "", aryDr(I).Item("排程行号")))
                                        ds.SetValue("U_FrSGDoc", I, IIf(IsDBNull(aryDr(I).Item(4)), "", aryDr(I).Item("施工单")))
                                        ds.SetValue("U_DocType", I, IIf(IsDBNull(aryDr(I).Item(4)), "", aryDr(I).Item("工单类型")))
                                        ds.SetValue("U_FrOPCode", I, IIf(IsDBNull(aryDr(I).Item(4)), "", aryDr(I).Item("工序代码")))
                                        ds.SetValue("U_HCVQty", I, IIf(IsDBNull(aryDr(I).Item(4)), "", aryDr(I).Item("可转产数量")))
                                        ds.SetValue("U_FrSGDoc", I, IIf(IsDBNull(aryDr(I).Item(4)), "", aryDr(I).Item("施工单")))
                                        ds.SetValue("U_ItemCode", I, IIf(IsDBNull(aryDr(I).Item(4)), "", aryDr(I).Item("物料代码")))
                                        ds.SetValue("U_ItemName", I, IIf(IsDBNull(aryDr(I).Item(4)), "", aryDr(I).Item("物料描述")))
                                        ds.SetValue("U_FrFDate", I, IIf(IsDBNull(aryDr(I).Item(4)), "", aryDr(I).Item("计划开始日期")))
                                        ds.SetValue("U_FrTDate", I, IIf(IsDBNull(aryDr(I).Item(4)), "", aryDr(I).Item("计划结束日期")))

                                    Next
                                    ' The matrix only shows the new rows after it is reloaded from
                                    ' the data source.
                                    oMatrix.LoadFromDataSource()
                                End If
                            Catch ex As Exception
                                ' The rethrow reaches the outer handler, so on failure the form
                                ' stays open and the error text goes to the status bar.
                                Throw
                            End Try

                            ' Closing raises et_FORM_CLOSE, which removes this form's mapping
                            ' entries.
                            frm.Close()
                        ElseIf oSelectedRows.Count = 0 Then
                            SboApplication.SetStatusBarMessage("请选择数据!", BoMessageTime.bmt_Short, False)
                        End If
                    ElseIf pVal.ItemUID = "DataLoad" And pVal.BeforeAction = False Then
                        Dim oGrid As Grid
                        Dim sSql As String = ""
                        Dim sWhere As String = ""
                        Dim oDt As DataTable
                        Dim aryDr As System.Data.DataRow()
                        ' Each filter field is optional. A blank field adds no condition, so with
                        ' all three blank every line with positive remaining quantity is listed.
                        Dim sDoc As String = Trim(frm.Items.Item("WODoc").Specific.string)
                        Dim sSCHDoc As String = Trim(frm.Items.Item("SCHDoc").Specific.string)
                        Dim sSGDoc As String = Trim(frm.Items.Item("SGDoc").Specific.string)

                        If sDoc <> "" Then
                            sWhere = sWhere & " and  T0.U_OWORNO = '" & Replace(sDoc, "'", "''") & "'  "
                        End If
                        If sSCHDoc <> "" Then
                            sWhere = sWhere & " and T0.docentry = '" & Replace(sSCHDoc, "'", "''") & "'  "
                        End If
                        If sSGDoc <> "" Then
                            sWhere = sWhere & " and  T0.U_DEPTNO = '" & Replace(sSGDoc, "'", "''") & "'  "
                        End If

                        ' Unlike the Select query, this one keeps null columns and raw dates,
                        ' because it only feeds the grid. Its 生产施工单 column is the one the Select
                        ' branch reads.
                        sSql = " select T0.docentry 排程计划单, " & vbLf &
        "        T0.U_SalesDoc 销售订单, " & vbLf &
        "        T0.U_OWORNO 生产订单," & vbLf &
        "        T0.U_DEPTNO 生产施工单," & vbLf &
        "        T0.U_ItemCode 物料代码," & vbLf &
        "        T0.U_ItemName 物料名称," & vbLf &
        "        T0.U_Rout 工艺," & vbLf &
        "        T0.U_OPOrder 工序序号," & vbLf &
        "        T0.U_OPCode 工序代码," & vbLf &
        "        T0.U_OPName 工序描述," & vbLf &
         "        ISNULL(T1.U_SQty,0) - ISNULL(T1.U_FeeQty,0) 可转产数量," & vbLf &
        "        T0.U_SDate 计划开始日期," & vbLf &
        "        T0.U_EDate 计划结束日期" & vbLf &
        "  FROM [@SJ_MMSWOPAT] T0  JOIN [@SJ_MMSDSPH] T1 ON T0.U_DEPTNO = T1.DocEntry " & vbLf &
" where ISNULL(T1.U_SQty,0) - ISNULL(T1.U_FeeQty,0)> 0  " & sWhere

                        ' This first run only tests whether any rows exist. The same SQL is then
                        ' executed again into the form's DataTable.
                        aryDr = Get_DataRow(sSql, Connection, "")

                        If aryDr.Length > 0 Then
                            ' Freezing stops the form from redrawing while the grid is rebound and
                            ' its link buttons are set.
                            frm.Freeze(True)
                            oGrid = frm.Items.Item("Grid").Specific
                            oDt = frm.DataSources.DataTables.Item("DataTable")
                            frm.DataSources.DataTables.Item(0).ExecuteQuery(sSql)
                            oGrid.DataTable = frm.DataSources.DataTables.Item("DataTable")
                            Set_GirdLinkedButtom(oGrid, Connection)
                            frm.Freeze(False)
                        Else
                            SboApplication.SetStatusBarMessage("当前无可转产数据!", BoMessageTime.bmt_Short, False)
                            oGrid = frm.Items.Item("Grid").Specific
                            ' The grid is rebound and emptied, so results from an earlier search
                            ' do not stay on screen.
                            oGrid.DataTable = frm.DataSources.DataTables.Item("DataTable")
                            oGrid.DataTable.Clear()
                        End If
                    End If

                Case BoEventTypes.et_FORM_CLOSE
                    If pVal.BeforeAction Then
                        ' Entries are removed before the close completes. The value stored for
                        ' this form is also the key removed from Form_ModuleHas, so both maps drop
                        ' the pair together.
                        If Module_FormModuleHas.ContainsKey(pVal.FormUID) Then
                            Form_ModuleHas.Remove(Module_FormModuleHas(pVal.FormUID).ToString)
                            Module_FormModuleHas.Remove(pVal.FormUID)
                        End If
                    End If


            End Select
        Catch ex As Exception
            ' Any exception from the branches above ends up here and is shown as an error on the
            ' status bar instead of propagating.
            SboApplication.SetStatusBarMessage(ex.ToString, BoMessageTime.bmt_Medium, True)
        End Try


    End Sub

    ''' <summary>
    ''' Menu events need no handling on this form.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

    End Sub

End Class
End Namespace
