Option Strict Off
Option Explicit On

Imports SAPbouiCOM
Imports PublicClass.PublicFun
Namespace MMS
Public Class MPS_FBAK
    Inherits BaseForm
    ''' <summary>
    ''' Holds the batched UPDATE statements built while the add is checked. They run only once the
    ''' add has succeeded, in the ITEM_PRESSED handler. It is emptied at the start of each check so
    ''' a rejected attempt leaves nothing behind.
    ''' </summary>
    Dim OnlyStr As String = ""
    ''' <summary>
    ''' The item of the last CLICK. The close handler reads it to tell a Cancel click from other
    ''' ways of closing.
    ''' </summary>
    Dim spValItemUID As String = ""
    Public Sub FormDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean)
        ' The form is looked up by the UID carried in the event, so a copy of the form with a
        ' numbered UID is handled the same way.
        Dim objForm As SAPbouiCOM.Form = GlobalObject.SboApplication.Forms.Item(BusinessObjectInfo.FormUID)
        Dim oMat As SAPbouiCOM.Matrix
        ' Header data source: the report's status and report type are read from its record 0.
        Dim oDtTemp As SAPbouiCOM.DBDataSource = objForm.DataSources.DBDataSources.Item("@SJ_MMSFBAK")
        ' Line data source: one record per matrix row, read here for the step type U_OPType.
        Dim oDtTemp1 As SAPbouiCOM.DBDataSource = objForm.DataSources.DBDataSources.Item("@SJ_MMSFBAK1")
        Try

            ' A saved report (Status Y) makes the whole matrix read-only.
            If Trim(oDtTemp.GetValue("U_Status", 0)) = "Y" Then
                ' SetItemStatus disables the whole Mat item, so no cell can be edited, whatever
                ' its step type.
                SetItemStatus(False, objForm)
            ElseIf Trim(oDtTemp.GetValue("U_Status", 0)) = "N" Then
                oMat = objForm.Items.Item("Mat").Specific
                ' With no visible rows there is nothing to lock, and the loop is skipped.
                If oMat.VisualRowCount > 0 Then
                    ' Data-source records are 0-based and matrix rows 1-based, hence i + 1.
                    For i As Integer = 0 To oMat.RowCount - 1 Step 1
                        ' Steps of type D or E get columns 27 to 30 locked. All other steps get
                        ' them unlocked.
                        If Trim(oDtTemp1.GetValue("U_OPType", i)) = "D" Or Trim(oDtTemp1.GetValue("U_OPType", i)) = "E" Then
                            ' 27 to 30 are column positions, not column UIDs, so moving or adding
                            ' columns in the form definition changes which cells these calls lock.
                            oMat.CommonSetting.SetCellEditable(i + 1, 27, False)
                            oMat.CommonSetting.SetCellEditable(i + 1, 28, False)
                            oMat.CommonSetting.SetCellEditable(i + 1, 29, False)
                            oMat.CommonSetting.SetCellEditable(i + 1, 30, False)
                        Else
                            ' Unlocking here undoes a lock left from a record shown earlier, since
                            ' the same matrix is reused as the user moves between records.
                            oMat.CommonSetting.SetCellEditable(i + 1, 27, True)
                            oMat.CommonSetting.SetCellEditable(i + 1, 28, True)
                            oMat.CommonSetting.SetCellEditable(i + 1, 29, True)
                            oMat.CommonSetting.SetCellEditable(i + 1, 30, True)
                        End If

                    Next
                End If
            End If

            ' The report type can only be chosen while adding, because saved quantities were
            ' posted under the type in force at that time.
            If objForm.Mode = BoFormMode.fm_ADD_MODE Then
                ' In any mode other than add, the report type stays disabled, including find mode.
                objForm.Items.Item("RepotType").Enabled = True
            Else
                objForm.Items.Item("RepotType").Enabled = False
            End If

        Catch ex As Exception
            ' Errors are only shown in the status bar. The event is not cancelled.
            GlobalObject.SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub
    ''' <summary>
    ''' Supplies the key of the print layout. The form is taken from ActiveForm and not from BOInfo,
    ''' so this assumes the print was started while this form had focus.
    ''' </summary>
    Public Sub LayoutKeyInfo(ByRef BOInfo As SAPbouiCOM.LayoutKeyInfo, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        oForm = GlobalObject.SboApplication.Forms.ActiveForm
        Try

            ' The print layout is keyed by document number. Errors are ignored and printing
            ' continues without a key.
            BOInfo.LayoutKey = oForm.Items.Item("DocNum").Specific.string

        Catch ex As Exception
        End Try

    End Sub
    Public Sub S_SBO_Application_MenuEvent(ByRef pVal As SAPbouiCOM.IMenuEvent, ByRef BubbleEvent As Boolean)
        Try

        Catch ex As Exception
            GlobalObject.SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub
    ''' <summary>
    ''' Main event handler for the form. It dispatches on the event type, and each Case tests
    ''' BeforeAction itself. The check for an open child form runs first and does not return, so the
    ''' Select below still runs for the event even after BubbleEvent has been set to False.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        ' The form is looked up by FormUID. Some branches reassign objForm to a child form they
        ' open, so after such a line objForm no longer means this form.
        Dim objForm As SAPbouiCOM.Form = GlobalObject.SboApplication.Forms.Item(FormUID)
        ' While a selection child form is open for this form, bubbling is cancelled and the child
        ' is brought to the front.
        If GlobalObject.Form_ModuleHas.ContainsKey(pVal.FormUID) Then
            BubbleEvent = False
            ' Form_ModuleHas maps this form's UID to the child's UID. The DataLoad branch below
            ' adds the pair.
            GlobalObject.SboApplication.Forms.Item(GlobalObject.Form_ModuleHas.Item(pVal.FormUID).ToString).Select()
        End If

        ' oMat is reassigned in each branch that needs the matrix. It is never carried over from
        ' one event to the next.
        Dim oMat As SAPbouiCOM.Matrix
        ' oRow receives the rows returned by Get_DataRow. The add check, the DataLoad branch and
        ' the labour-time branch all reuse it, and each one fills it before reading it.
        Dim oRow() As System.Data.DataRow
        ' Every exception raised inside the Select is caught here and shown in the status bar.
        Try
            Select Case pVal.EventType

                Case SAPbouiCOM.BoEventTypes.et_FORM_RESIZE
                    ' The frame is resized after the framework's own resize, and only while the
                    ' form is visible.
                    If pVal.BeforeAction = False And objForm.Visible = True Then
                        ' Stretches the RECT frame around the matrix: width = Mat.Left − RECT.Left
                        ' + Mat.Width + 5. For example, 10 − 5 + 600 + 5 = 610, which leaves a
                        ' 5-pixel margin on the right and 10 pixels below.
                        objForm.Items.Item("RECT").Width = objForm.Items.Item("Mat").Left - objForm.Items.Item("RECT").Left + objForm.Items.Item("Mat").Width + 5
                        ' Height follows the same pattern with a 10-pixel margin: Mat.Top −
                        ' RECT.Top + Mat.Height + 10. For example, 40 − 30 + 300 + 10 = 320.
                        objForm.Items.Item("RECT").Height = objForm.Items.Item("Mat").Top - objForm.Items.Item("RECT").Top + objForm.Items.Item("Mat").Height + 10
                    End If
                ' The add is checked on CLICK rather than ITEM_PRESSED, so setting BubbleEvent to
                ' False here stops the add before it happens.
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    ' Every click is recorded, on both the before and the after pass. So a click
                    ' on any other item after Cancel makes the next close ask again.
                    spValItemUID = pVal.ItemUID
                    ' Item "1" is the form's add or OK button, so this branch is the save check.
                    If pVal.ItemUID = "1" Then
                        ' qty is the reported quantity of the row being checked. It drives both
                        ' the limit checks and the amounts written into the UPDATE text.
                        Dim qty As Double = 0, dFQuanlity As Double = 0, dFNQuanlity As Double = 0, dScrQuanlity As Double = 0, dFaiInQty As Double = 0, dHFaiQty As Double = 0
                        ' strOPdoc collects the progress updates and strRepaOPdoc the repair
                        ' updates. Both start empty on each click and are joined into OnlyStr only
                        ' if every row passes.
                        Dim strOperationType As String = "", sgdoc As String = "", strOPdoc As String = "", strRepaOPdoc As String = ""
                        Dim sSQL As String = "", sSQL1 As String = ""
                        oMat = objForm.Items.Item("Mat").Specific
                        Dim oDtTemp As SAPbouiCOM.DBDataSource = objForm.DataSources.DBDataSources.Item("@SJ_MMSFBAK")
                        Dim oDtTemp1 As SAPbouiCOM.DBDataSource = objForm.DataSources.DBDataSources.Item("@SJ_MMSFBAK1")

                        ' Only the before pass validates. The after-add work is in the
                        ' ITEM_PRESSED case, which fires after this click.
                        If pVal.BeforeAction Then
                            OnlyStr = ""
                            ' Add mode is the only mode that is checked. Update mode is refused
                            ' below, and other modes, such as OK or find, pass through with
                            ' nothing collected.
                            If objForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                                ' The report type decides which checks and updates apply, so it
                                ' must be set before anything else is checked.
                                If Trim(IIf(IsDBNull(oDtTemp.GetValue("U_RepotType", 0)), "", oDtTemp.GetValue("U_RepotType", 0))) = "" Then
                                    ' The message says the report type is missing and asks the
                                    ' user to check the data or add the referenced data again.
                                    GlobalObject.SboApplication.SetStatusBarMessage("报工类型缺失，请检查数据或者重新添加引用数据报工!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                    BubbleEvent = False
                                    Exit Sub
                                End If
                                ' A matrix with no visible rows goes to the else branch and is
                                ' refused as empty data.
                                If oMat.VisualRowCount > 0 Then
                                    ' With exactly one row, only the work-order cell is checked.
                                    ' The per-field checks in the loop apply when there are two or
                                    ' more rows.
                                    If oMat.VisualRowCount = 1 Then
                                        ' Cells are indexed from 1. Even in this one-row case, the
                                        ' quantity loop below still runs for the row after the
                                        ' flush.
                                        If Trim(oMat.Columns.Item("SGDoc").Cells.Item(1).Specific.string) = "" Then
                                            GlobalObject.SboApplication.SetStatusBarMessage("不允许添加空数据!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                            BubbleEvent = False
                                            Exit Sub
                                        End If
                                    Else
                                        ' Rows are checked in display order, and each row goes
                                        ' through the ElseIf chain from the top. The first failing
                                        ' test shows its message, moves focus where one is given,
                                        ' cancels the add and leaves. Reordering the branches
                                        ' therefore changes which problem the user is told about
                                        ' first.
                                        For i As Integer = 1 To oMat.VisualRowCount Step 1
                                            ' Flushes the matrix so the data-source reads in this
                                            ' loop, such as U_Flights, see what the user typed.
                                            oMat.FlushToDataSource()

                                            ' The team code (Shift column) must be filled on every
                                            ' row.
                                            If Trim(oMat.Columns.Item("Shift").Cells.Item(i).Specific.String) = "" Then
                                                GlobalObject.SboApplication.SetStatusBarMessage("施工单【" & CDbl(oMat.Columns.Item("SGDoc").Cells.Item(i).Specific.String) & "】班组代码缺失!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                                oMat.Columns.Item("Shift").Cells.Item(i).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                                BubbleEvent = False
                                                Exit Sub
                                            ElseIf Trim(oDtTemp.GetValue("U_PLDoc", 0)) = "" AndAlso CDbl(oMat.Columns.Item("STime").Cells.Item(i).Specific.String) = 0 Then
                                                GlobalObject.SboApplication.SetStatusBarMessage("施工单【" & CDbl(oMat.Columns.Item("SGDoc").Cells.Item(i).Specific.String) & "】  标准单件工时缺失!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                                oMat.Columns.Item("NFeeQty").Cells.Item(i).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                                BubbleEvent = False
                                                Exit Sub
                                            ElseIf Trim(oDtTemp.GetValue("U_PLDoc", 0)) <> "" AndAlso CDbl(oMat.Columns.Item("NowBsTime").Cells.Item(i).Specific.String) = 0 Then
                                                GlobalObject.SboApplication.SetStatusBarMessage("施工单【" & CDbl(oMat.Columns.Item("SGDoc").Cells.Item(i).Specific.String) & "】  标准单件工时缺失!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                                oMat.Columns.Item("NFeeQty").Cells.Item(i).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                                BubbleEvent = False
                                                Exit Sub
                                            ElseIf CDbl(oMat.Columns.Item("NFeeQty").Cells.Item(i).Specific.string) = 0 Then
                                                GlobalObject.SboApplication.SetStatusBarMessage("施工单【" & CDbl(oMat.Columns.Item("SGDoc").Cells.Item(i).Specific.String) & "】 报工数量不能为0!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                                oMat.Columns.Item("NFeeQty").Cells.Item(i).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                                BubbleEvent = False
                                                Exit Sub
                                            ElseIf MMS_INIT.FirsttestFeedback AndAlso oMat.Columns.Item("IsCheck").Cells.Item(i).Specific.Checked = True AndAlso CDec(oMat.Columns.Item("NFeeQty").Cells.Item(i).Specific.string) <> CDec(oMat.Columns.Item("QuaQty").Cells.Item(i).Specific.string) + CDec(oMat.Columns.Item("FaiQty").Cells.Item(i).Specific.string) Then
                                                GlobalObject.SboApplication.SetStatusBarMessage("施工单【" & CInt(oMat.Columns.Item("SGDoc").Cells.Item(i).Specific.String) & "】 报工数量与（合格+不合格）数量和不相等请检查!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                                oMat.Columns.Item("NFeeQty").Cells.Item(i).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                                BubbleEvent = False
                                                Exit Sub
                                            ElseIf MMS_INIT.FirsttestFeedback AndAlso oMat.Columns.Item("IsCheck").Cells.Item(i).Specific.Checked = True AndAlso (Trim(objForm.Items.Item("RepotType").Specific.Selected.Value) = "B" Or Trim(objForm.Items.Item("RepotType").Specific.Selected.Value) = "C") And CDec(oMat.Columns.Item("FaiQty").Cells.Item(i).Specific.string) <> CDec(oMat.Columns.Item("ScrQty").Cells.Item(i).Specific.string) Then
                                                objForm.AutoManaged = False
                                                GlobalObject.SboApplication.SetStatusBarMessage("返修/手工订单报工不合格数量必须与报废数量一致！施工单【" & CDbl(oMat.Columns.Item("SGDoc").Cells.Item(i).Specific.String) & "】 ", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                                oMat.Columns.Item("NFeeQty").Cells.Item(i).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                                BubbleEvent = False
                                                Exit Sub
                                            ElseIf IIf(Trim(oDtTemp1.GetValue("U_Flights", i - 1)) = "", "N", Trim(oDtTemp1.GetValue("U_Flights", i - 1))) = "N" Then
                                                GlobalObject.SboApplication.SetStatusBarMessage("请选择施工单【" & CInt(oMat.Columns.Item("SGDoc").Cells.Item(i).Specific.String) & "】 对应班次!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                                oMat.Columns.Item("Flights").Cells.Item(i).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                                BubbleEvent = False
                                                Exit Sub
                                            ElseIf Trim(oMat.Columns.Item("EplOne").Cells.Item(i).Specific.String) = "" AndAlso Trim(oMat.Columns.Item("EplTwo").Cells.Item(i).Specific.String) = "" AndAlso Trim(oMat.Columns.Item("EplThree").Cells.Item(i).Specific.String) = "" AndAlso Trim(oMat.Columns.Item("EplFour").Cells.Item(i).Specific.String) = "" AndAlso Trim(oMat.Columns.Item("EplFive").Cells.Item(i).Specific.String) = "" AndAlso Trim(oMat.Columns.Item("EplSix").Cells.Item(i).Specific.String) = "" AndAlso Trim(oMat.Columns.Item("EplSeven").Cells.Item(i).Specific.String) = "" Then
                                                GlobalObject.SboApplication.SetStatusBarMessage("施工单【" & CDbl(oMat.Columns.Item("SGDoc").Cells.Item(i).Specific.String) & "】 必须录入一个操作人!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                                BubbleEvent = False
                                                Exit Sub
                                            ElseIf CDbl(oMat.Columns.Item("NSumTime").Cells.Item(i).Specific.String) = 0 Then
                                                If (CDbl(oMat.Columns.Item("STime").Cells.Item(i).Specific.String) <> 0 OrElse CDbl(oMat.Columns.Item("PTime").Cells.Item(i).Specific.String) <> 0) AndAlso (oMat.Columns.Item("IsCheck").Cells.Item(i).Specific.Checked = False OrElse MMS_INIT.FirsttestFeedback = True) Then
                                                    GlobalObject.SboApplication.SetStatusBarMessage("非检验工序或根据系统设置本工单报工工时不能为0，请检查!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                                    oMat.Columns.Item("SGDoc").Cells.Item(i).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                                    BubbleEvent = False
                                                    Exit Sub
                                                End If

                                            End If

                                        Next
                                    End If

                                    ' This flush also covers the one-row case, which skips the
                                    ' per-row flushes, so the quantity loop reads what was last
                                    ' typed.
                                    oMat.FlushToDataSource()
                                    ' Quantity checks use the data source, 0-based, up to its
                                    ' Size, and compare against the stored totals of @SJ_MMSDSPH.
                                    ' Each row is checked against those stored totals alone. Two
                                    ' rows for the same work order are therefore not added
                                    ' together before the check.
                                    For j As Integer = 0 To oDtTemp1.Size - 1 Step 1
                                        ' The query reads the stored totals of the row's work
                                        ' order, found by DocNum = U_SGDoc. Each one-word column
                                        ' name is an alias the code below reads by name.
                                        sSQL = " SELECT isnull(U_SQty,0) [加工数量],isnull(U_FeeQty,0) [已报工数量], " & vbLf _
                                             & "       isnull(U_QuaQty,0) [合格数量],isnull(U_FaiQty,0) [不合格数量], " & vbLf _
                                             & "       ISNULL(U_HPLQty,0) [排版数量], ISNULL(U_HFPlQty,0) [排版报工], " & vbLf _
                                             & "       isnull(U_ScrQty,0) [报废数量], isnull(U_FaiInQty,0) [转入不良品数量], " & vbLf _
                                             & "       isnull(U_HFaiQty,0) [处理不良品数量] " & vbLf _
                                             & " FROM [@SJ_MMSDSPH] WHERE DocNum =  '" & SqlText(Trim(oDtTemp1.GetValue("U_SGDoc", j))) & "' "

                                        ' An empty array means no work order matched. That is
                                        ' handled by the else branch, which stops the add.
                                        oRow = Get_DataRow(sSQL, GlobalObject.Connection, "")
                                        If oRow.Length > 0 Then
                                            ' Row values come from the data source, already
                                            ' flushed from the matrix, and not from the cells.
                                            dFQuanlity = oDtTemp1.GetValue("U_QuaQty", j)
                                            dFNQuanlity = oDtTemp1.GetValue("U_FaiQty", j)
                                            qty = oDtTemp1.GetValue("U_NFeeQty", j)
                                            dScrQuanlity = oDtTemp1.GetValue("U_ScrQty", j)
                                            dFaiInQty = oDtTemp1.GetValue("U_FaiInQty", j)
                                            dHFaiQty = oDtTemp1.GetValue("U_HFaiQty", j)
                                            ' The limit depends on whether the form's PLDoc field
                                            ' holds a nesting program. The two branches compute
                                            ' different remaining quantities and write different
                                            ' updates.
                                            If Trim(objForm.Items.Item("PLDoc").Specific.String) <> "" Then
                                                ' With a nesting program, the work-order limit is
                                                ' its nested quantity minus what was already
                                                ' reported through nesting (U_HPLQty − U_HFPlQty).
                                                ' For example, 100 − 60 = 40, so an entry of 50 is
                                                ' rejected.
                                                If (CDbl(oRow(0)("排版数量")) - CDbl(oRow(0)("排版报工"))) < qty Then
                                                    GlobalObject.SboApplication.SetStatusBarMessage("施工单-【" & Trim(oDtTemp1.GetValue("U_SGDoc", j)) & "】所录入的报工数量超出当前施工单排版剩余报工数量【" & CDbl(oRow(0)("排版数量")) - CDbl(oRow(0)("排版报工")) & "】，请检查!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                                    BubbleEvent = False
                                                    Exit Sub
                                                Else
                                                    ' A second check against the nesting-program line
                                                    ' itself: U_PlProQty − U_PlFeeQty for this Code and
                                                    ' LineID. The row passes only if both the work-order
                                                    ' limit and the line limit cover qty. If the line is
                                                    ' not found, neither this check nor the update below
                                                    ' runs for the row.
                                                    sSQL1 = "SELECT ISNULL(U_PlProQty,0)-ISNULL(U_PlFeeQty,0) FROM [@SJ_MMSPRLO1] WHERE Code = '" & SqlText(Trim(objForm.Items.Item("PLDoc").Specific.String)) & "' and LineID = '" & SqlText(Trim(oDtTemp1.GetValue("U_PLLineId", j))) & "'"
                                                    ' The line's remaining quantity comes back as a
                                                    ' single unnamed column, read as oRow2(0)(0).
                                                    Dim oRow2() As System.Data.DataRow = Get_DataRow(sSQL1, GlobalObject.Connection, "")
                                                    If oRow2.Length > 0 Then
                                                        ' For example, U_PlProQty 50 and U_PlFeeQty 45 leave
                                                        ' 5 on the line, so qty 6 is refused even if the
                                                        ' work order still has 40 left.
                                                        If CDbl(oRow2(0)(0)) < qty Then
                                                            GlobalObject.SboApplication.SetStatusBarMessage("施工单-【" & Trim(oDtTemp1.GetValue("U_SGDoc", j)) & "】的报工数量超出当前排版单行未报工数量【" & CDbl(oRow2(0)(0)) & "】，请检查!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                                            BubbleEvent = False
                                                            Exit Sub
                                                        Else
                                                            ' These statements are only collected here. They run
                                                            ' after the add has succeeded. Each one adds qty to
                                                            ' the work order's reported total and its nesting
                                                            ' total, and to the nesting line's reported total.
                                                            strOPdoc = strOPdoc & "  update [@SJ_MMSDSPH] set  u_feeqty = isnull(u_feeqty,0) + " & qty & ",u_HFPlQty = isnull(u_HFPlQty,0) + " & qty & " where DocNum = '" & SqlText(Trim(oDtTemp1.GetValue("U_SGDoc", j))) & "'  update [@SJ_MMSPRLO1] set U_PlFeeQty = isnull(U_PlFeeQty,0) + " & qty & " where Code = '" & SqlText(Trim(objForm.Items.Item("PLDoc").Specific.string)) & "' and lineId = '" & SqlText(Trim(oDtTemp1.GetValue("U_PLLineId", j))) & "'"
                                                        End If
                                                    End If
                                                End If
                                            ElseIf Trim(objForm.Items.Item("PLDoc").Specific.String) = "" Then
                                                ' Without a nesting program, the limit is the part
                                                ' of the work order not given to nesting minus what
                                                ' was reported outside nesting: (U_SQty − U_HPLQty)
                                                ' − (U_FeeQty − U_HFPlQty). For example, with 100
                                                ' ordered, 40 nested, 50 reported and 30 of those
                                                ' through nesting, the limit is 60 − 20 = 40, so 41
                                                ' is rejected.
                                                If (CDbl(oRow(0)("加工数量")) - CDbl(oRow(0)("排版数量"))) - (CDbl(oRow(0)("已报工数量")) - CDbl(oRow(0)("排版报工"))) < qty Then
                                                    GlobalObject.SboApplication.SetStatusBarMessage("施工单-【" & Trim(oDtTemp1.GetValue("U_SGDoc", j)) & "】所录入的报工数量超出剩余报工数量【" & (CDbl(oRow(0)("加工数量")) - CDbl(oRow(0)("排版数量"))) - (CDbl(oRow(0)("已报工数量")) - CDbl(oRow(0)("排版报工"))) & "】，请检查!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                                    BubbleEvent = False
                                                    Exit Sub
                                                Else
                                                    ' Outside nesting, only the work order's reported
                                                    ' total grows.
                                                    strOPdoc = strOPdoc & "  update [@SJ_MMSDSPH] set  u_feeqty = isnull(u_feeqty,0) + " & qty & " where DocNum = '" & SqlText(Trim(oDtTemp1.GetValue("U_SGDoc", j))) & "'"
                                                End If
                                            End If
                                            ' The report type is read from the combo's selected
                                            ' value. These statements are kept apart and put after
                                            ' all the progress updates in OnlyStr, so they run
                                            ' last in the batch.
                                            If Trim(objForm.Items.Item("RepotType").Specific.selected.value) = "B" Then
                                                ' Repair reports (type B) also add qty to the work
                                                ' order's repair-reported quantity.
                                                strRepaOPdoc = strRepaOPdoc & "  update [@SJ_MMSDSPH] set   U_RepaWkQty = isnull(U_RepaWkQty,0) + " & qty & " where DocNum = '" & SqlText(Trim(oDtTemp1.GetValue("U_SGDoc", j))) & "'"
                                            End If
                                        Else
                                            ' A row whose work order no longer exists stops the
                                            ' whole add.
                                            GlobalObject.SboApplication.SetStatusBarMessage("施工单未找到数据，请在【施工单】模块中查找当前单号【" & Trim(oDtTemp1.GetValue("U_SGDoc", j)) & "】是否存在!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                            BubbleEvent = False
                                            Exit Sub
                                        End If
                                    Next

                                    ' OnlyStr now holds every progress update for the document. If
                                    ' any row failed a check above, the method exits before this
                                    ' line and OnlyStr stays empty.
                                    OnlyStr = strOPdoc & strRepaOPdoc
                                Else
                                    ' The message says adding empty data is not allowed.
                                    GlobalObject.SboApplication.SetStatusBarMessage("不允许添加空数据!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                    BubbleEvent = False
                                    Exit Sub
                                End If
                            ElseIf objForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE Then
                                ' A saved report cannot be changed through "1". The
                                ' choose-from-list branch puts a saved document into update mode
                                ' after a pick, and its save then ends here.
                                GlobalObject.SboApplication.SetStatusBarMessage("当前单据不允许更新!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If
                        End If
                    ElseIf pVal.ItemUID = "DataLoad" And pVal.BeforeAction = False Then
                        ' DataLoad acts only after the click and only in add mode. Outside add
                        ' mode the message is shown as a warning and not as an error.
                        If objForm.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                            GlobalObject.SboApplication.SetStatusBarMessage("请在添加模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            Exit Sub
                        Else
                            ' Without a nesting program, a selection form is opened. It is
                            ' registered in both lookup maps, parent to child and child to parent,
                            ' so this form can send the user back to it.
                            If Trim(objForm.Items.Item("PLDoc").Specific.string) = "" Then
                                ' From here on objForm refers to the selection child form, not to
                                ' this report form. The following lines register and focus the
                                ' child.
                                objForm = FormCreate(GlobalObject.SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.车间反馈_选择.xml"), GlobalObject.FormCount, MMS_INIT.sTitleKeyName)
                                ' Parent UID to child UID. This entry is what the check at the top
                                ' of ItemEvent looks for.
                                GlobalObject.Form_ModuleHas.Add(pVal.FormUID, objForm.UniqueID)
                                ' Child UID to parent UID, so the child can find this form again.
                                GlobalObject.Module_FormModuleHas.Add(objForm.UniqueID, pVal.FormUID)
                                ' Focus starts on the child's PLDoc field.
                                objForm.Items.Item("PLDoc").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            Else
                                ' Loads every line of the chosen nesting program, provided the
                                ' program is not closed (U_Status 'C') and the linked work order
                                ' still has quantity left to report. One column alias comes from
                                ' MMS_INIT.sTitleKeyName and is read back under the same name when
                                ' the rows are copied.
                                Dim sSQL As String = " SELECT ISNULL(T0.U_PlSumTime,0) 单张总耗时, " & vbLf _
                                                     & "       ISNULL(T0.U_IsMoldRT,'N') 是否成型工艺, " & vbLf _
                                                     & "       ISNULL(T1.U_SGDoc,'') 施工单号, " & vbLf _
                                                     & "       T1.Code 排版程式号, " & vbLf _
                                                     & "       T1.LineId 排版行号, " & vbLf _
                                                     & "       ISNULL(T2.U_SalesDoc,'')  [销售订单], " & vbLf _
                                                     & "       ISNULL(T2.U_SalesLine,'')  [销售订单行], " & vbLf _
                                                     & "       ISNULL(T2.U_DODCode,'')  [难度等级], " & vbLf _
                                                     & "       ISNULL(T2.U_ItemArea,0)  [工件面积], " & vbLf _
                                                     & "       ISNULL(T2.U_WODoc,'')  [生产订单], " & vbLf _
                                                     & "       ISNULL(T2.DocEntry,'')  施工单号,  " & vbLf _
                                                     & "		ISNULL(T2.U_ORNO,'')  " & MMS_INIT.sTitleKeyName & ", " & vbLf _
                                                     & "		ISNULL(T2.U_DTL010,'')  关键字明细, " & vbLf _
                                                     & "		ISNULL(T2.U_ItemCode,'') 物料代码,  " & vbLf _
                                                     & "		ISNULL(T2.U_ItemName,'') 物料描述,  " & vbLf _
                                                     & "		ISNULL(T2.U_DocType,'') 单据类型,   " & vbLf _
                                                     & "		ISNULL(T2.U_SQty,0) - ISNULL(T2.U_FeeQty,0) 剩余报工数量 , " & vbLf _
                                                     & "		ISNULL(T2.U_RTCode,'') 工艺代码, " & vbLf _
                                                     & "		ISNULL(T2.U_RTName,'') 工艺名称,  " & vbLf _
                                                     & "		ISNULL(T2.U_OPOrder,'') 报工工序, " & vbLf _
                                                     & "		ISNULL(T2.U_OPCode,'') 工序代码,  " & vbLf _
                                                     & "		ISNULL(T2.U_OPName,'') 工序描述, " & vbLf _
                                                     & "		ISNULL(T2.U_OPDesc,'') 工序内容, " & vbLf _
                                                     & "		ISNULL(T2.U_OPType2,'') 工序位置,  " & vbLf _
                                                     & "		ISNULL(T2.U_NOPCode,'') 下道转入工序,  " & vbLf _
                                                     & "		ISNULL(T2.U_OPType,'E') 检验类型,  " & vbLf _
                                                     & "		ISNULL(T2.U_Subcont,'N') 是否委外, " & vbLf _
                                                     & "		ISNULL(T2.U_CardCode,'') 委外商代码, " & vbLf _
                                                     & "		ISNULL(T2.U_CardName,'') 委外商名称,  " & vbLf _
                                                     & "		ISNULL(T2.U_DeptCode,'') 车间代码, " & vbLf _
                                                     & "		ISNULL(T2.U_WcRes,'') 机群代码,  " & vbLf _
                                                     & "		ISNULL(T2.U_WcResName,'') 机群名称, " & vbLf _
                                                     & "		ISNULL(T2.U_Wcenter,'') 工作中心,  " & vbLf _
                                                     & "		ISNULL(T2.U_Shift,'') 操作方代码, " & vbLf _
                                                     & "		ISNULL(T2.U_TeamName,'') 操作方名称,  " & vbLf _
                                                     & "		ISNULL(T2.U_CheckDoc,'') 检验模板, " & vbLf _
                                                     & "		ISNULL(T3.U_BluePrintCode,'') 执行单号, " & vbLf _
                                                     & "		ISNULL(T2.U_IsCheck,'N') 是否检验, " & vbLf _
                                                     & "		isnull(CONVERT(varchar(12),T2.U_FrDate,112),'') 生产开始日期,  " & vbLf _
                                                     & "		isnull(CONVERT(varchar(12),T2.U_FrTime,108),'') 生产开始时间,  " & vbLf _
                                                     & "		isnull(CONVERT(varchar(12),T2.U_ToDate,112),'') 生产结束日期,  " & vbLf _
                                                     & "		isnull(CONVERT(varchar(12),T2.U_ToTime,108),'') 生产结束时间,  " & vbLf _
                                                     & "		ISNULL(T2.U_SQty,0) 加工件数,  " & vbLf _
                                                     & "		ISNULL(T2.U_Remark,'') 备注,  " & vbLf _
                                                     & "		ISNULL(T2.U_WIPQty,0) [WIP数量], " & vbLf _
                                                     & "		ISNULL(T2.U_FeeQty,0) [工单已报工], " & vbLf _
                                                     & "		ISNULL(T1.U_PlProQty,0) [排版数量], " & vbLf _
                                                     & "		ISNULL(T1.U_PlFeeQty,0) [排版单已报工], " & vbLf _
                                                     & "		ISNULL(T1.U_BaseTime,0) [标准单件工时], " & vbLf _
                                                     & "		ISNULL(T1.U_NowBsTime,0) [排版单件工时], " & vbLf _
                                                     & "		ISNULL(T2.U_RepaDoc,'') [返修施工工单号], " & vbLf _
                                                     & "		ISNULL(T2.U_PTime,0) [准备时间], " & vbLf _
                                                     & "		ISNULL(T2.U_FAIHDoc,'') [不良品处理单号], " & vbLf _
                                                     & "		ISNULL(T2.U_FAIHLine,'') [不良品处理行号],  " & vbLf _
                                                     & "		ISNULL(T2.U_AccMode,'') [计费模式], " & vbLf _
                                                     & "		ISNULL(T2.U_AccRate,0) [费率]  " & vbLf _
                                                     & " FROM [@SJ_MMSPRLO] T0 LEFT JOIN [@SJ_MMSPRLO1] T1 ON T0.Code = T1.Code  " & vbLf _
                                                     & "                      LEFT JOIN [@SJ_MMSDSPH] T2 ON T1.U_SGDoc = T2.DocEntry " & vbLf _
                                                     & "                      Left JOIN OITM T3 ON T1.U_ItemCode = T3.ItemCode " & vbLf _
                                                     & " WHERE T0.Code = '" & SqlText(Trim(objForm.Items.Item("PLDoc").Specific.string)) & "' AND T0.U_Status <> 'C' AND ISNULL(T2.U_SQty,0) - ISNULL(T2.U_FeeQty,0) >0 "

                                ' The WHERE tests T2's quantities, so a line whose work order is
                                ' missing gives 0 − 0 > 0, which is false, and drops out even
                                ' though the joins are LEFT. A work order with 100 to make and 100
                                ' reported drops out too.
                                oRow = Get_DataRow(sSQL, GlobalObject.Connection, "")
                                ' No rows means the program is fully reported or cancelled.
                                If oRow.Length > 0 Then
                                    ' Mat and @SJ_MMSFBAK1 belong to this report form here,
                                    ' because objForm was not reassigned on this path.
                                    oMat = objForm.Items.Item("Mat").Specific

                                    Dim oDtMain As SAPbouiCOM.DBDataSource = objForm.DataSources.DBDataSources.Item("@SJ_MMSFBAK")
                                    Dim oDtTem1 As SAPbouiCOM.DBDataSource = objForm.DataSources.DBDataSources.Item("@SJ_MMSFBAK1")
                                    ' Header values come from the nesting-program header T0, which
                                    ' is the same on every returned row, so row 0 is enough.
                                    oDtMain.SetValue("U_PlSumTime", 0, oRow(0)("单张总耗时"))
                                    oDtMain.SetValue("U_IsMoldRT", 0, oRow(0)("是否成型工艺"))
                                    ' Replaces any lines already on the form rather than appending
                                    ' to them.
                                    oDtTem1.Clear()
                                    ' Finally always reloads the matrix and unfreezes the form. If
                                    ' an insert throws, the rows copied so far still show and the
                                    ' form is not left frozen.
                                    objForm.Freeze(True)
                                    ' Any exception raised while copying is swallowed here without
                                    ' a message. The Finally block still runs.
                                    Try
                                        If oRow.Length > 0 Then
                                            ' After Clear, inserting at n appends each returned
                                            ' row in query order, so record n and matrix row n + 1
                                            ' match, as FormDataEvent and the save check expect.
                                            ' T1 and T2 must exist for a row to pass the WHERE, so
                                            ' the unwrapped Code and LineId values are present.
                                            For n As Int32 = 0 To oRow.Length - 1
                                                oDtTem1.InsertRecord(n)
                                                oDtTem1.SetValue("U_SalesDoc", n, oRow(n)("销售订单"))
                                                oDtTem1.SetValue("U_SalesLine", n, oRow(n)("销售订单行"))
                                                oDtTem1.SetValue("U_WODoc", n, oRow(n)("生产订单"))
                                                ' Every line gets the nesting-program code and its
                                                ' line ID. The save check uses both to find the
                                                ' @SJ_MMSPRLO1 line it limits and updates.
                                                oDtTem1.SetValue("U_PLDoc", n, oRow(n)("排版程式号"))
                                                oDtTem1.SetValue("U_PLLineId", n, oRow(n)("排版行号"))
                                                ' U_SGDoc is the work-order key that the save check,
                                                ' the labour-time call and the SGDoc link all read
                                                ' from this line.
                                                oDtTem1.SetValue("U_SGDoc", n, oRow(n)("施工单号"))
                                                ' The value is read under the alias built from
                                                ' MMS_INIT.sTitleKeyName, so the query and this line
                                                ' must use the same setting. Appending "" makes the
                                                ' column key a string.
                                                oDtTem1.SetValue("U_ORNO", n, oRow(n)(MMS_INIT.sTitleKeyName & ""))
                                                oDtTem1.SetValue("U_DTL010", n, oRow(n)("关键字明细"))
                                                oDtTem1.SetValue("U_ItemCode", n, oRow(n)("物料代码"))
                                                oDtTem1.SetValue("U_ItemName", n, oRow(n)("物料描述"))
                                                oDtTem1.SetValue("U_DocType", n, oRow(n)("单据类型"))
                                                oDtTem1.SetValue("U_RTCode", n, oRow(n)("工艺代码"))
                                                oDtTem1.SetValue("U_RTName", n, oRow(n)("工艺名称"))
                                                oDtTem1.SetValue("U_OPOrder", n, oRow(n)("报工工序"))
                                                oDtTem1.SetValue("U_OPCode", n, oRow(n)("工序代码"))
                                                oDtTem1.SetValue("U_OPName", n, oRow(n)("工序描述"))
                                                oDtTem1.SetValue("U_OPDesc", n, oRow(n)("工序内容"))
                                                oDtTem1.SetValue("U_OPType2", n, oRow(n)("工序位置"))
                                                oDtTem1.SetValue("U_NOPCode", n, oRow(n)("下道转入工序"))
                                                ' The query gives 'E' when the step type is null,
                                                ' and FormDataEvent locks columns 27 to 30 for type
                                                ' E. Such rows therefore open locked once the form
                                                ' is in status N.
                                                oDtTem1.SetValue("U_OPType", n, oRow(n)("检验类型"))
                                                oDtTem1.SetValue("U_DODCode", n, oRow(n)("难度等级"))
                                                oDtTem1.SetValue("U_ItemArea", n, oRow(n)("工件面积"))
                                                oDtTem1.SetValue("U_Subcont", n, oRow(n)("是否委外"))
                                                oDtTem1.SetValue("U_CardCode", n, oRow(n)("委外商代码"))
                                                oDtTem1.SetValue("U_CardName", n, oRow(n)("委外商名称"))
                                                oDtTem1.SetValue("U_DeptCode", n, oRow(n)("车间代码"))
                                                oDtTem1.SetValue("U_WCenter", n, oRow(n)("工作中心"))
                                                oDtTem1.SetValue("U_Shift", n, oRow(n)("操作方代码"))
                                                oDtTem1.SetValue("U_TeamName", n, oRow(n)("操作方名称"))
                                                oDtTem1.SetValue("U_WCRes", n, oRow(n)("机群代码"))
                                                oDtTem1.SetValue("U_WCResName", n, oRow(n)("机群名称"))
                                                ' The dates come from CONVERT style 112 (yyyymmdd)
                                                ' and the times from style 108 (hh:mi:ss), so they
                                                ' arrive as text in fixed formats.
                                                oDtTem1.SetValue("U_PlanFDate", n, oRow(n)("生产开始日期"))
                                                oDtTem1.SetValue("U_PlanFTime", n, oRow(n)("生产开始时间"))
                                                oDtTem1.SetValue("U_PlanTDate", n, oRow(n)("生产结束日期"))
                                                oDtTem1.SetValue("U_PlanTTime", n, oRow(n)("生产结束时间"))
                                                oDtTem1.SetValue("U_PerDoc", n, oRow(n)("执行单号"))
                                                ' The work order's quantity to make becomes ProQty.
                                                ' The labour-time call reads it back from the ProQty
                                                ' column as its first argument.
                                                oDtTem1.SetValue("U_ProQty", n, oRow(n)("加工件数"))
                                                oDtTem1.SetValue("U_WIPQty", n, oRow(n)("WIP数量"))
                                                oDtTem1.SetValue("U_FeeQty", n, oRow(n)("工单已报工"))
                                                ' PlProQty and PlFeeQty are the line's nested and
                                                ' already-reported counts. Double-clicking NFeeQty
                                                ' fills in their difference.
                                                oDtTem1.SetValue("U_PlProQty", n, oRow(n)("排版数量"))
                                                oDtTem1.SetValue("U_PlFeeQty", n, oRow(n)("排版单已报工"))
                                                ' U_STime is the standard unit time and U_NowBsTime
                                                ' the nesting unit time. The save check requires one
                                                ' or the other depending on U_PLDoc.
                                                oDtTem1.SetValue("U_STime", n, oRow(n)("标准单件工时"))
                                                oDtTem1.SetValue("U_NowBsTime", n, oRow(n)("排版单件工时"))
                                                oDtTem1.SetValue("U_PTime", n, oRow(n)("准备时间"))
                                                oDtTem1.SetValue("U_CheckDoc", n, oRow(n)("检验模板"))
                                                ' The query gives 'N' when no inspection flag is
                                                ' set, so such rows count as not inspected in the
                                                ' time and quantity checks.
                                                oDtTem1.SetValue("U_IsCheck", n, oRow(n)("是否检验"))
                                                oDtTem1.SetValue("U_AccMode", n, oRow(n)("计费模式"))
                                                oDtTem1.SetValue("U_AccRate", n, oRow(n)("费率"))
                                                oDtTem1.SetValue("U_Memo", n, oRow(n)("备注"))
                                                ' The work order's U_RepaDoc is stored on the line
                                                ' as U_DSPHDoc.
                                                oDtTem1.SetValue("U_DSPHDoc", n, oRow(n)("返修施工工单号"))
                                                oDtTem1.SetValue("U_FAIHDoc", n, oRow(n)("不良品处理单号"))
                                                oDtTem1.SetValue("U_FAIHLine", n, oRow(n)("不良品处理行号"))
                                            Next
                                        End If
                                    Catch ex As Exception

                                    Finally
                                        oMat.LoadFromDataSource()
                                        objForm.Freeze(False)
                                    End Try

                                Else
                                    ' The message says the program has already been fully reported
                                    ' or was cancelled.
                                    GlobalObject.SboApplication.SetStatusBarMessage("当前程式号已经报工完毕或者被取消，请检查!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                    BubbleEvent = False
                                    Exit Sub
                                End If

                            End If
                        End If

                    End If
                Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                    ' Runs only after the framework reports a successful add. If the add fails,
                    ' ActionSuccess is false and the stock updates in OnlyStr are never sent.
                    ' Errors here are shown in the status bar. The document can still exist while
                    ' the progress update did not apply.
                    If pVal.ItemUID = "1" And pVal.BeforeAction = False And pVal.ActionSuccess And objForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                        Try
                            If OnlyStr <> "" Then
                                ' Sends all collected UPDATE statements as one batch text.
                                PublicClass.PublicFun.RecordSet(OnlyStr, GlobalObject.Connection, "")
                            End If
                            ' Resets the form for the next entry: report type, user, date and
                            ' pane.
                            Set_FormData(objForm)
                            ' The modal message tells the user to print the ticket, since
                            ' inspection and time calculation depend on it. It is shown after the
                            ' updates are sent and the form has been reset.
                            GlobalObject.SboApplication.MessageBox("报工完毕，请打印小票,否则无法检验和计算工时！！！")
                        Catch ex As Exception
                            ' A failure here leaves the document saved while some or all of the
                            ' batched updates may not have been applied.
                            GlobalObject.SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)

                        End Try
                    End If
                ' Each operator column fills the ID and the name (lastName directly followed by
                ' firstName), then moves focus to the next operator column. EplSeven keeps focus
                ' on itself.
                Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                    ' The form is fetched again by FormUID, so objForm is this form even if an
                    ' earlier branch had changed it.
                    objForm = GlobalObject.SboApplication.Forms.Item(FormUID)
                    oMat = objForm.Items.Item("Mat").Specific
                    ' Picked values are written only after the list closes. The before pass does
                    ' nothing here.
                    If pVal.BeforeAction = False Then
                        If pVal.ItemUID = "Mat" And oMat.VisualRowCount > 0 Then
                            If pVal.ColUID = "Shift" Then
                                Try
                                    ' Each value is read with row argument 0 in every call of this
                                    ' handler, so a selection of several entries gives only the
                                    ' first one. Each Try is separate, so a failing field does not
                                    ' stop the next one.
                                    oMat.SetCellWithoutValidation(pVal.Row, "Shift", Get_CHOOSE_FROM_LIST_Value(objForm, pVal, "Code", 0))
                                Catch ex As Exception

                                End Try
                                Try
                                    ' The team name is filled from the picked record's Name next
                                    ' to the code.
                                    oMat.SetCellWithoutValidation(pVal.Row, "TeamName", Get_CHOOSE_FROM_LIST_Value(objForm, pVal, "Name", 0))
                                Catch ex As Exception

                                End Try
                                Try
                                    ' Focus stays on Shift after a team is picked.
                                    oMat.Columns.Item("Shift").Cells.Item(pVal.Row).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                Catch ex As Exception

                                End Try
                            ElseIf pVal.ColUID = "EplOne" Then
                                Try
                                    ' empID becomes the operator ID in the row the list was opened
                                    ' from (pVal.Row).
                                    oMat.SetCellWithoutValidation(pVal.Row, "EplOne", Get_CHOOSE_FROM_LIST_Value(objForm, pVal, "empID", 0))
                                Catch ex As Exception

                                End Try
                                Try
                                    ' For example, lastName X and firstName Y give the name XY,
                                    ' with no space between them.
                                    oMat.SetCellWithoutValidation(pVal.Row, "EplOneN", Get_CHOOSE_FROM_LIST_Value(objForm, pVal, "lastName", 0) & Get_CHOOSE_FROM_LIST_Value(objForm, pVal, "firstName", 0))
                                Catch ex As Exception

                                End Try
                                Try
                                    ' Moving focus to EplTwo lets the user pick the next operator
                                    ' at once.
                                    oMat.Columns.Item("EplTwo").Cells.Item(pVal.Row).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                Catch ex As Exception

                                End Try
                            ElseIf pVal.ColUID = "EplTwo" Then
                                Try
                                    oMat.SetCellWithoutValidation(pVal.Row, "EplTwo", Get_CHOOSE_FROM_LIST_Value(objForm, pVal, "empID", 0))
                                Catch ex As Exception

                                End Try
                                Try
                                    oMat.SetCellWithoutValidation(pVal.Row, "EplTwoN", Get_CHOOSE_FROM_LIST_Value(objForm, pVal, "lastName", 0) & Get_CHOOSE_FROM_LIST_Value(objForm, pVal, "firstName", 0))
                                Catch ex As Exception

                                End Try
                                Try
                                    oMat.Columns.Item("EplThree").Cells.Item(pVal.Row).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                Catch ex As Exception

                                End Try
                            ElseIf pVal.ColUID = "EplThree" Then
                                Try
                                    oMat.SetCellWithoutValidation(pVal.Row, "EplThree", Get_CHOOSE_FROM_LIST_Value(objForm, pVal, "empID", 0))
                                Catch ex As Exception

                                End Try
                                Try
                                    oMat.SetCellWithoutValidation(pVal.Row, "EplThreeN", Get_CHOOSE_FROM_LIST_Value(objForm, pVal, "lastName", 0) & Get_CHOOSE_FROM_LIST_Value(objForm, pVal, "firstName", 0))
                                Catch ex As Exception

                                End Try
                                Try
                                    oMat.Columns.Item("EplFour").Cells.Item(pVal.Row).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                Catch ex As Exception

                                End Try
                            ElseIf pVal.ColUID = "EplFour" Then
                                Try
                                    oMat.SetCellWithoutValidation(pVal.Row, "EplFour", Get_CHOOSE_FROM_LIST_Value(objForm, pVal, "empID", 0))
                                Catch ex As Exception

                                End Try
                                Try
                                    oMat.SetCellWithoutValidation(pVal.Row, "EplFourN", Get_CHOOSE_FROM_LIST_Value(objForm, pVal, "lastName", 0) & Get_CHOOSE_FROM_LIST_Value(objForm, pVal, "firstName", 0))
                                Catch ex As Exception

                                End Try
                                Try
                                    oMat.Columns.Item("EplFive").Cells.Item(pVal.Row).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                Catch ex As Exception

                                End Try
                            ElseIf pVal.ColUID = "EplFive" Then
                                Try
                                    oMat.SetCellWithoutValidation(pVal.Row, "EplFive", Get_CHOOSE_FROM_LIST_Value(objForm, pVal, "empID", 0))
                                Catch ex As Exception

                                End Try
                                Try
                                    oMat.SetCellWithoutValidation(pVal.Row, "EplFiveN", Get_CHOOSE_FROM_LIST_Value(objForm, pVal, "lastName", 0) & Get_CHOOSE_FROM_LIST_Value(objForm, pVal, "firstName", 0))
                                Catch ex As Exception

                                End Try
                                Try
                                    oMat.Columns.Item("EplSix").Cells.Item(pVal.Row).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                Catch ex As Exception

                                End Try
                            ElseIf pVal.ColUID = "EplSix" Then
                                Try
                                    oMat.SetCellWithoutValidation(pVal.Row, "EplSix", Get_CHOOSE_FROM_LIST_Value(objForm, pVal, "empID", 0))
                                Catch ex As Exception

                                End Try
                                Try
                                    oMat.SetCellWithoutValidation(pVal.Row, "EplSixN", Get_CHOOSE_FROM_LIST_Value(objForm, pVal, "lastName", 0) & Get_CHOOSE_FROM_LIST_Value(objForm, pVal, "firstName", 0))
                                Catch ex As Exception

                                End Try
                                Try
                                    oMat.Columns.Item("EplSeven").Cells.Item(pVal.Row).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                Catch ex As Exception

                                End Try
                            ElseIf pVal.ColUID = "EplSeven" Then
                                Try
                                    oMat.SetCellWithoutValidation(pVal.Row, "EplSeven", Get_CHOOSE_FROM_LIST_Value(objForm, pVal, "empID", 0))
                                Catch ex As Exception

                                End Try
                                Try
                                    oMat.SetCellWithoutValidation(pVal.Row, "EplSevenN", Get_CHOOSE_FROM_LIST_Value(objForm, pVal, "lastName", 0) & Get_CHOOSE_FROM_LIST_Value(objForm, pVal, "firstName", 0))
                                Catch ex As Exception

                                End Try
                                Try
                                    oMat.Columns.Item("EplSeven").Cells.Item(pVal.Row).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                Catch ex As Exception

                                End Try
                            End If
                            ' Cells set without validation are not yet in the data source.
                            ' Flushing here keeps the data-source reads on save in step with them.
                            oMat.FlushToDataSource()
                        ElseIf pVal.ItemUID = "PLDoc" And pVal.BeforeAction = False Then
                            Try
                                ' For the header's PLDoc field, the picked Code is written as the
                                ' field's text.
                                objForm.Items.Item("PLDoc").Specific.String = Get_CHOOSE_FROM_LIST_Value(objForm, pVal, "Code", 0)
                            Catch ex As Exception

                            End Try
                        End If
                        ' A change made through a choose-from-list on a saved document puts the
                        ' form into update mode. Saving is then refused by the update-mode check.
                        If objForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                            objForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                        End If
                    End If
                ' Recomputes labour time when the reported quantity changes. This is done only for
                ' rows outside inspection, or for all rows when first-test feedback is on, which
                ' mirrors the zero-time check on save.
                Case SAPbouiCOM.BoEventTypes.et_VALIDATE
                    objForm = GlobalObject.SboApplication.Forms.Item(FormUID)
                    ' Despite its name, oDtMain here is the line data source, @SJ_MMSFBAK1.
                    Dim oDtMain As SAPbouiCOM.DBDataSource = objForm.DataSources.DBDataSources.Item("@SJ_MMSFBAK1")
                    oMat = objForm.Items.Item("Mat").Specific

                    If pVal.ItemUID = "Mat" And oMat.VisualRowCount > 0 Then
                        ' The quantity branch has no BeforeAction test, so it runs on both passes
                        ' of the validate event. It needs a work order on the row, and the row
                        ' must not be inspected unless first-test feedback is on, the same rule as
                        ' the zero-time check on save.
                        If pVal.ColUID = "NFeeQty" AndAlso Trim(oMat.Columns.Item("SGDoc").Cells.Item(pVal.Row).Specific.String) <> "" AndAlso (oMat.Columns.Item("IsCheck").Cells.Item(pVal.Row).Specific.Checked = False OrElse MMS_INIT.FirsttestFeedback = True) Then
                            Dim Shift As String = Trim(oMat.Columns.Item("Shift").Cells.Item(pVal.Row).Specific.String)
                            Dim RTCode As String = Trim(oMat.Columns.Item("RTCode").Cells.Item(pVal.Row).Specific.String)
                            ' An empty step order is passed as 0.
                            Dim OPOrder As Integer = IIf(Trim(oMat.Columns.Item("OPOrder").Cells.Item(pVal.Row).Specific.String) = "", 0, oMat.Columns.Item("OPOrder").Cells.Item(pVal.Row).Specific.String)
                            Dim OPCode As String = Trim(oMat.Columns.Item("OPCode").Cells.Item(pVal.Row).Specific.String)
                            Dim ItemCode As String = Trim(oMat.Columns.Item("ItemCode").Cells.Item(pVal.Row).Specific.String)
                            Dim PLDoc As String = Trim(oMat.Columns.Item("PLDoc").Cells.Item(pVal.Row).Specific.String)
                            ' The numeric cells are converted from their text by implicit
                            ' conversion to Double.
                            Dim qty As Double = oMat.Columns.Item("NFeeQty").Cells.Item(pVal.Row).Specific.String
                            Dim ProQty As Double = oMat.Columns.Item("ProQty").Cells.Item(pVal.Row).Specific.String
                            Dim Stime As Double = oMat.Columns.Item("STime").Cells.Item(pVal.Row).Specific.String
                            Dim PTime As Double = oMat.Columns.Item("PTime").Cells.Item(pVal.Row).Specific.String
                            Dim SGDoc As String = Trim(oMat.Columns.Item("SGDoc").Cells.Item(pVal.Row).Specific.String)
                            Dim DODCode As String = Trim(oMat.Columns.Item("DODCode").Cells.Item(pVal.Row).Specific.String)
                            Dim ItemArea As Double = oMat.Columns.Item("ItemArea").Cells.Item(pVal.Row).Specific.String

                            ' Argument order for SJ_MMS_SumTime: planned qty, reported qty,
                            ' standard time, preparation time, nesting program, work order, team,
                            ' routing, step order, step code, difficulty, area. Text values are
                            ' quoted and escaped. Numbers are inserted as typed.
                            Dim sSQL As String = "EXEC SJ_MMS_SumTime " & ProQty & "," & qty & "," & Stime & "," & PTime & ",'" & SqlText(PLDoc) & "','" & SqlText(SGDoc) & "','" & SqlText(Shift) & "','" & SqlText(RTCode) & "'," & OPOrder & ",'" & SqlText(OPCode) & "','" & SqlText(DODCode) & "'," & ItemArea & ""
                            ' The procedure is run as text through Get_DataRow, and only its first
                            ' result set is read.
                            oRow = Get_DataRow(sSQL, GlobalObject.Connection, "")
                            If oRow.Length > 0 Then
                                ' The first column of the first result row is the labour time. No
                                ' result gives 0, which the save check then rejects unless both
                                ' time inputs are zero.
                                oMat.SetCellWithoutValidation(pVal.Row, "NSumTime", oRow(0)(0))
                            Else
                                oMat.SetCellWithoutValidation(pVal.Row, "NSumTime", 0)
                            End If
                        ElseIf pVal.ColUID = "EplOne" AndAlso pVal.BeforeAction = False AndAlso pVal.ItemChanged = True AndAlso Trim(oMat.Columns.Item(pVal.ColUID).Cells.Item(pVal.Row).Specific.String) = "" Then
                            ' Only an ID that was emptied clears its name. Typing a new ID by hand
                            ' leaves the old name in place, because names are set only by the
                            ' choose-from-list branch.
                            oMat.SetCellWithoutValidation(pVal.Row, "EplOneN", "")
                        ElseIf pVal.ColUID = "EplTwo" AndAlso pVal.BeforeAction = False AndAlso pVal.ItemChanged = True AndAlso Trim(oMat.Columns.Item(pVal.ColUID).Cells.Item(pVal.Row).Specific.String) = "" Then
                            oMat.SetCellWithoutValidation(pVal.Row, "EplTwoN", "")
                        ElseIf pVal.ColUID = "EplThree" AndAlso pVal.BeforeAction = False AndAlso pVal.ItemChanged = True AndAlso Trim(oMat.Columns.Item(pVal.ColUID).Cells.Item(pVal.Row).Specific.String) = "" Then
                            oMat.SetCellWithoutValidation(pVal.Row, "EplThreeN", "")
                        ElseIf pVal.ColUID = "EplFour" AndAlso pVal.BeforeAction = False AndAlso pVal.ItemChanged = True AndAlso Trim(oMat.Columns.Item(pVal.ColUID).Cells.Item(pVal.Row).Specific.String) = "" Then
                            oMat.SetCellWithoutValidation(pVal.Row, "EplFourN", "")
                        ElseIf pVal.ColUID = "EplFive" AndAlso pVal.BeforeAction = False AndAlso pVal.ItemChanged = True AndAlso Trim(oMat.Columns.Item(pVal.ColUID).Cells.Item(pVal.Row).Specific.String) = "" Then
                            oMat.SetCellWithoutValidation(pVal.Row, "EplFiveN", "")
                        ElseIf pVal.ColUID = "EplSix" AndAlso pVal.BeforeAction = False AndAlso pVal.ItemChanged = True AndAlso Trim(oMat.Columns.Item(pVal.ColUID).Cells.Item(pVal.Row).Specific.String) = "" Then
                            oMat.SetCellWithoutValidation(pVal.Row, "EplSixN", "")
                        ElseIf pVal.ColUID = "EplSeven" AndAlso pVal.BeforeAction = False AndAlso pVal.ItemChanged = True AndAlso Trim(oMat.Columns.Item(pVal.ColUID).Cells.Item(pVal.Row).Specific.String) = "" Then
                            oMat.SetCellWithoutValidation(pVal.Row, "EplSevenN", "")
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_MATRIX_LINK_PRESSED
                    If pVal.ItemUID = "Mat" Then
                        oMat = objForm.Items.Item("Mat").Specific
                        ' Each link column acts only on the after pass, and each link first checks
                        ' that the key exists. An unknown key opens nothing.
                        If pVal.ColUID = "SGDoc" And pVal.BeforeAction = False Then
                            ' The grid stores the work order's DocEntry. Its DocNum is looked up
                            ' and then searched for in the work-order form.
                            Dim st_sql As String = " select DocNum from [@SJ_MMSDSPH] where DocEntry = '" & SqlText(oMat.Columns.Item("SGDoc").Cells.Item(pVal.Row).Specific.string) & "'"
                            ' GlobalObject.RecordSet is shared and is overwritten by every link
                            ' lookup. The value used is row 0, column 0.
                            GlobalObject.RecordSet = PublicClass.PublicFun.RecordSet(st_sql, GlobalObject.Connection, "")
                            If GlobalObject.RecordSet.Length > 0 Then
                                ' FormCreate_NC opens the work-order form and searches its
                                ' "DocEntry" item for the value looked up here.
                                FormCreate_NC(GlobalObject.SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.生产施工单.xml"), GlobalObject.RecordSet(0)(0), GlobalObject.FormCount, MMS_INIT.sTitleKeyName, "DocEntry")
                            End If
                        ElseIf pVal.ColUID = "RTCode" And pVal.BeforeAction = False Then
                            ' For RTCode, the routing is looked up by Code, and the link does
                            ' nothing if no such routing exists.
                            Dim st_sql As String = " select Code from [@SJ_MMSROUM] where Code = '" & SqlText(oMat.Columns.Item("RTCode").Cells.Item(pVal.Row).Specific.string) & "'"
                            GlobalObject.RecordSet = PublicClass.PublicFun.RecordSet(st_sql, GlobalObject.Connection, "")
                            If GlobalObject.RecordSet.Length > 0 Then
                                ' The routing form is opened keyed on its RTCode field and is made
                                ' visible on the next line.
                                objForm = FormCreate_MasterUDO(GlobalObject.SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.工艺设置.xml"), GlobalObject.RecordSet(0)(0), GlobalObject.FormCount, "RTCode", MMS_INIT.sTitleKeyName)
                                objForm.Visible = True
                            End If
                        ElseIf pVal.ColUID = "OPCode" And pVal.BeforeAction = False Then
                            Dim st_sql As String = " select Code from [@SJ_MMSOPRE] where Code = '" & SqlText(oMat.Columns.Item("OPCode").Cells.Item(pVal.Row).Specific.string) & "'"
                            GlobalObject.RecordSet = PublicClass.PublicFun.RecordSet(st_sql, GlobalObject.Connection, "")
                            If GlobalObject.RecordSet.Length > 0 Then
                                ' The step-resource form is opened keyed on OPCode.
                                objForm = FormCreate_MasterUDO(GlobalObject.SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.工序资源设置.xml"), GlobalObject.RecordSet(0)(0), GlobalObject.FormCount, "OPCode", MMS_INIT.sTitleKeyName)
                                ' Switches the opened form to its first tab before it is shown.
                                objForm.Items.Item("F1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                objForm.Visible = True
                            End If
                        ElseIf pVal.ColUID = "WCenter" And pVal.BeforeAction = False Then
                            Dim st_sql As String = " select Code from [@SJ_MMSRETM] where Code = '" & SqlText(oMat.Columns.Item("WCenter").Cells.Item(pVal.Row).Specific.string) & "'  "
                            GlobalObject.RecordSet = PublicClass.PublicFun.RecordSet(st_sql, GlobalObject.Connection, "")
                            If GlobalObject.RecordSet.Length > 0 Then
                                objForm = FormCreate_MasterUDO(GlobalObject.SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.工作中心及日历.xml"), GlobalObject.RecordSet(0)(0), GlobalObject.FormCount, "WCCode", MMS_INIT.sTitleKeyName)
                                ' On the work-centre form, item hl1 is clicked before the form is
                                ' shown.
                                objForm.Items.Item("hl1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                objForm.Visible = True
                            End If
                        ElseIf pVal.ColUID = "DeptCode" And pVal.BeforeAction = False Then
                            Dim st_sql As String = " select Code from [@SJ_MMSPROM] where Code = '" & SqlText(oMat.Columns.Item("DeptCode").Cells.Item(pVal.Row).Specific.string) & "'  "
                            GlobalObject.RecordSet = PublicClass.PublicFun.RecordSet(st_sql, GlobalObject.Connection, "")
                            If GlobalObject.RecordSet.Length > 0 Then
                                ' The workshop form is keyed on WorkCode.
                                objForm = FormCreate_MasterUDO(GlobalObject.SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.车间主数据.xml"), GlobalObject.RecordSet(0)(0), GlobalObject.FormCount, "WorkCode", MMS_INIT.sTitleKeyName)
                                objForm.Visible = True
                            End If
                        ElseIf pVal.ColUID = "CheckDoc" And pVal.BeforeAction = False Then
                            Dim st_sql As String = " select DocEntry from [@SJ_MMSMMTS] where DocEntry = '" & SqlText(oMat.Columns.Item("CheckDoc").Cells.Item(pVal.Row).Specific.string) & "'  "
                            GlobalObject.RecordSet = PublicClass.PublicFun.RecordSet(st_sql, GlobalObject.Connection, "")
                            If GlobalObject.RecordSet.Length > 0 Then
                                ' The inspection template is looked up by DocEntry and opened
                                ' keyed on the same field.
                                objForm = FormCreate_MasterUDO(GlobalObject.SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.检验记录_模版.xml"), GlobalObject.RecordSet(0)(0), GlobalObject.FormCount, "DocEntry", MMS_INIT.sTitleKeyName)
                                objForm.Items.Item("F1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                ' The template is opened read-only for routing and step fields.
                                objForm.Items.Item("CraftCode").Enabled = False
                                objForm.Items.Item("ProCode").Enabled = False
                                objForm.Items.Item("ProName").Enabled = False
                                ' The form is taken out of auto-management, so the framework does
                                ' not re-enable the fields just disabled when its mode changes.
                                objForm.AutoManaged = False
                                objForm.Visible = True
                            End If

                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_COMBO_SELECT
                    ' Loaded rows depend on the report type, so changing it drops them.
                    If pVal.ItemUID = "RepotType" And pVal.BeforeAction = False And pVal.ItemChanged Then
                        oMat = objForm.Items.Item("Mat").Specific
                        If oMat.VisualRowCount > 0 Then
                            ' Freeze keeps the clear to one redraw.
                            objForm.Freeze(True)
                            oMat.Clear()
                            objForm.Freeze(False)
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK
                    If pVal.BeforeAction = False Then
                        ' The row must be greater than 0, so a double-click on the column title is
                        ' ignored.
                        If pVal.ItemUID = "Mat" AndAlso pVal.Row > 0 Then
                            oMat = objForm.Items.Item("Mat").Specific
                            If pVal.ColUID = "NFeeQty" Then
                                ' Double-clicking the quantity fills in what is left on the
                                ' nesting line: PlProQty − PlFeeQty, for example 50 − 20 = 30.
                                oMat.Columns.Item("NFeeQty").Cells.Item(pVal.Row).Specific.string = CDbl(oMat.Columns.Item("PlProQty").Cells.Item(pVal.Row).Specific.string) - CDbl(oMat.Columns.Item("PlFeeQty").Cells.Item(pVal.Row).Specific.string)
                            End If
                        End If
                    End If
                ' Closing is intercepted unless the last click was Cancel ("2"). After the user
                ' confirms, Cancel is clicked. The click handler records "2", so the close that
                ' follows passes this check, and the field is then reset.
                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    If spValItemUID <> "2" And pVal.BeforeAction = True Then
                        ' Cancelling the bubble stops this close. The form closes only through the
                        ' Cancel click below.
                        BubbleEvent = False
                        Try
                            ' The form is made visible before the question so the box appears over
                            ' it.
                            objForm.Visible = True
                            ' 1 is the first button ("是", yes). Any other answer keeps the form
                            ' open and spValItemUID unchanged.
                            If GlobalObject.SboApplication.MessageBox("是否关闭当前窗体?", , "是", "取消") = 1 Then
                                ' The form is hidden before Cancel is clicked, so the user does
                                ' not see the close as it happens.
                                objForm.Visible = False
                                objForm.Items.Item("2").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                spValItemUID = ""
                            End If
                        Catch ex As Exception
                        End Try
                    End If
            End Select
        Catch ex As Exception
            GlobalObject.SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try

    End Sub
    ''' <summary>
    ''' Handles the standard menus while this form is active: record navigation 1288 to 1291, add
    ''' 1282, find 1281, print preview 519, print 520 and delete row 1293. Each one uses ActiveForm
    ''' as this form.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Dim objForm As SAPbouiCOM.Form = GlobalObject.SboApplication.Forms.ActiveForm
        ' Record navigation menus: the matrix is enabled or disabled to match the Status of the
        ' record now shown.
        If (pVal.MenuUID = "1288" Or pVal.MenuUID = "1289" Or pVal.MenuUID = "1290" Or pVal.MenuUID = "1291") And pVal.BeforeAction = False Then
            ' After moving to another record, both add and find are offered again.
            objForm.EnableMenu("1282", True)
            objForm.EnableMenu("1281", True)
            ' The state comes from the Status combo's selected value, while FormDataEvent reads
            ' U_Status from the data source. Any other value leaves the matrix as it was.
            If objForm.Items.Item("Status").Specific.selected.value = "Y" Then
                '网格置为灰色
                SetItemStatus(False, objForm)
            ElseIf objForm.Items.Item("Status").Specific.selected.value = "N" Then
                '网格置为绿色
                SetItemStatus(True, objForm)
            End If
        ElseIf pVal.MenuUID = "1282" And pVal.BeforeAction = False Then
            ' Freeze covers the menu changes and the reset of the defaults, so they draw once.
            objForm.Freeze(True)
            objForm.EnableMenu("1282", False)
            objForm.EnableMenu("1281", True)
            ' New-document menu: the form is reset to its defaults.
            Set_FormData(objForm)
            objForm.Freeze(False)
        ElseIf pVal.MenuUID = "1281" And pVal.BeforeAction = False Then
            ' In find mode the find menu is greyed and add is offered.
            objForm.EnableMenu("1282", True)
            objForm.EnableMenu("1281", False)
        ElseIf pVal.MenuUID = "519" And pVal.BeforeAction = True Then

            ' Preview is allowed only in OK mode and only when the header's U_Status is Y. Either
            ' failure cancels the menu with the same hint to find one's own report number.
            Dim oDt As SAPbouiCOM.DBDataSource = objForm.DataSources.DBDataSources.Item("@SJ_MMSFBAK")
            ' Printing and preview are allowed only for a saved report (OK mode, Status Y).
            If objForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                GlobalObject.SboApplication.SetStatusBarMessage("请查找到自己报工对应的单号并在确定模式下进行打印！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                BubbleEvent = False
            Else
                If Trim(oDt.GetValue("U_Status", 0)) <> "Y" Then
                    GlobalObject.SboApplication.SetStatusBarMessage("请查找到自己报工对应的单号并在确定模式下进行打印!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                    BubbleEvent = False
                Else

                End If
            End If
        ElseIf pVal.MenuUID = "520" And pVal.BeforeAction = True Then

            ' Printing repeats the preview rule: OK mode, and U_Status must be Y.
            Dim oDt As SAPbouiCOM.DBDataSource = objForm.DataSources.DBDataSources.Item("@SJ_MMSFBAK")
            If objForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                GlobalObject.SboApplication.SetStatusBarMessage("请查找到自己报工对应的单号并在确定模式下进行打印！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                BubbleEvent = False
            Else
                If Trim(oDt.GetValue("U_Status", 0)) <> "Y" Then
                    GlobalObject.SboApplication.SetStatusBarMessage("请查找到自己报工对应的单号并在确定模式下进行打印!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                    BubbleEvent = False
                Else

                End If
            End If
        ElseIf pVal.MenuUID = "1293" Then
            ' Both passes of the delete-row menu reach this branch. The before pass asks and may
            ' cancel, and the after pass removes the row.
            Dim oDt As SAPbouiCOM.DBDataSource = objForm.DataSources.DBDataSources.Item("@SJ_MMSFBAK")
            If pVal.BeforeAction Then
                ' Rows can be deleted only before the document is saved, because saved rows have
                ' already changed work-order totals.
                If objForm.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                    GlobalObject.SboApplication.SetStatusBarMessage("只能在添加状态下进行- 【删除行】 操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                    BubbleEvent = False
                Else
                    ' Set_MsgBox picks the Chinese or English text by GlobalObject.SBOLanguage. A
                    ' True result lets the delete go on, and False cancels it.
                    If Set_MsgBox(GlobalObject.SboApplication, GlobalObject.SBOLanguage, _
                           "确认要删除该行?", "Do you want to delete this record?", _
                           "是", "否", "Yes", "No") Then

                    Else
                        BubbleEvent = False
                    End If
                End If
            Else
                ' Removes the selected row from Mat and from @SJ_MMSFBAK1. U_SGDoc is passed as
                ' the key column.
                Call Menu_Del_MatErrRow("Mat", "@SJ_MMSFBAK1", objForm, "U_SGDoc", "", "", "")

            End If
        End If

    End Sub

    ''' <summary>
    ''' Defaults for a new entry: report type A004, current user, date, report type and nesting
    ''' program editable, first pane.
    ''' </summary>
    Private Sub Set_FormData(ByVal oForm As SAPbouiCOM.Form)
        ' The form's report type is what print layouts are chosen by, and LayoutKeyInfo then gives
        ' DocNum as the key.
        oForm.ReportType = "A004"

        ' The current user name is written into the User field. The name WL_XL is also passed to
        ' Set_ItemValue.
        Call Set_ItemValue("User", oForm, GlobalObject.sSysUserName, "WL_XL")
        Call Set_ItemValue("Date", oForm, 0, "WL_XL")
        ' After a reset the report type and nesting program are editable again, undoing the lock
        ' FormDataEvent applies outside add mode.
        oForm.Items.Item("RepotType").Enabled = True
        oForm.Items.Item("PLDoc").Enabled = True

        ' Pane 1 shows the first tab's items.
        oForm.PaneLevel = 1

    End Sub
    ''' <summary>
    ''' Superusers and users whose form right is "F" get every mode (−1) and a ready new entry. All
    ''' others open in OK mode with modes 8 + 4 = 12, the view and find flags, so they cannot add.
    ''' </summary>
    Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, ByVal docFormXml As String, ByVal bModule As Boolean)
        ' Creates the form on the before pass of its menu. Rights are checked so that only
        ' superusers and users with right "F" get the defaults and add mode.
        Dim objForm As SAPbouiCOM.Form
        Dim oXMLDoc As New Xml.XmlDocument
        If pVal.BeforeAction Then
            ' The form XML comes from the resource named by docFormXml, and FormCount is passed
            ' along with it.
            objForm = FormCreate(GlobalObject.SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(docFormXml), GlobalObject.FormCount, MMS_INIT.sTitleKeyName)

            ' Superusers skip the rights lookup and go straight to a new entry.
            If Not Check_IsSuperUser(GlobalObject.SboApplication.Company.UserName, GlobalObject.Connection) Then
                ' The right is looked up under the form key "MPS_FBAK" for the signed-in user.
                If Get_FormRight("MPS_FBAK", GlobalObject.SboApplication.Company.UserName, GlobalObject.Connection) = "F" Then
                    objForm.SupportedModes = BoAutoFormMode.afm_All
                    Set_FormData(objForm)
                Else
                    ' The mode is set to OK before the supported modes are narrowed, so the form
                    ' does not start in add mode.
                    objForm.Mode = BoFormMode.fm_OK_MODE
                    objForm.SupportedModes = BoAutoFormMode.afm_View
                    objForm.SupportedModes = objForm.SupportedModes + 4
                End If
            Else
                Set_FormData(objForm)
            End If
            ' The form is shown only after its mode and supported modes are set, so the user never
            ' sees it in an unchecked state.
            objForm.Visible = True
        End If

    End Sub

    ''' <summary>
    ''' Focus is moved to WL_XL first so the matrix does not hold focus while its Enabled state
    ''' changes. Freeze is always released in Finally.
    ''' </summary>
    Private Sub SetItemStatus(ByVal bBoolean As Boolean, ByVal oForm As SAPbouiCOM.Form)
        Try
            oForm.Freeze(True)
            ' WL_XL is clicked first so that focus is on it and not on the matrix.
            oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
            ' True enables the whole matrix and False disables it, cell rules aside.
            oForm.Items.Item("Mat").Enabled = bBoolean
        Catch ex As Exception
        Finally
            oForm.Freeze(False)
        End Try
    End Sub

    ''' <summary>
    ''' Opens a form from an embedded XML definition and searches it for sDoc in the sItemUID field.
    ''' </summary>
    Private Sub FormCreate_NC( _
ByVal SBO_Application As SAPbouiCOM.Application, _
ByVal FileStream As System.IO.Stream, _
ByVal sDoc As String, _
ByRef FormCount As Integer, _
Optional ByVal sTitleKeyName As String = "", _
Optional ByVal sItemUID As String = "DocEntry" _
)
        Dim oXMLDoc As New Xml.XmlDocument
        Dim oText As String
        Dim sNewUniqueID As String
        Dim objForm As SAPbouiCOM.Form
        ' 表单XML
        Dim oStreamReader As System.IO.StreamReader

        ' The whole embedded XML is read as text. Closing the reader also closes the resource
        ' stream.
        oStreamReader = New System.IO.StreamReader(FileStream)
        oText = oStreamReader.ReadToEnd()
        oStreamReader.Close()
        oXMLDoc.LoadXml(oText)

        '修改UID
        sNewUniqueID = oXMLDoc.SelectSingleNode("Application/forms/action/form/@uid").InnerText + "_" + CStr(FormCount)
        oXMLDoc.SelectSingleNode("Application/forms/action/form/@uid").InnerText = sNewUniqueID

        ' FormCount is ByRef, so the caller's counter moves on and the next form gets a new
        ' suffix.
        FormCount = FormCount + 1

        'Load Form
        SBO_Application.LoadBatchActions(oXMLDoc.InnerXml)
        objForm = SBO_Application.Forms.Item(sNewUniqueID)

        ' The form stays frozen while the search runs and is shown only after it has been
        ' unfrozen.
        objForm.Freeze(True)
        If Not SBO_Application.Forms.ActiveForm Is Nothing Then
            If SBO_Application.Forms.ActiveForm.UniqueID = sNewUniqueID Then
            End If
        End If
        ' The form is searched in find mode by typing the key and clicking "1". The key field is
        ' then locked so the loaded record cannot be re-searched by mistake.
        objForm.Mode = BoFormMode.fm_FIND_MODE
        objForm.Items.Item(sItemUID).Enabled = True
        ' Item sItemUID is enabled so it can take sDoc, and it is disabled again after "1" runs
        ' the find.
        objForm.Items.Item(sItemUID).Specific.string = sDoc

        objForm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
        objForm.Items.Item(sItemUID).Enabled = False
        objForm.Freeze(False)
        ' Visible is set last, after the record has been found and the form unfrozen.
        objForm.Visible = True
    End Sub

    ''' <summary>
    ''' Doubles single quotes for use inside quoted SQL literals, for example O'Neil becomes
    ''' O''Neil. It only makes sense inside quotes. Numbers built into SQL elsewhere do not pass
    ''' through it.
    ''' </summary>
    Private Function SqlText(ByVal value As Object) As String
        ' CStr lets callers pass either cell text or a data-source value. The result is meant only
        ' for use inside single-quoted SQL literals.
        Return Replace(CStr(value), "'", "''")
    End Function
End Class
End Namespace
