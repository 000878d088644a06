Imports System.IO
Imports System.Reflection
Imports System.Xml
Imports PublicClass

Namespace MMS
''' <summary>
''' Quality inspection form for one work-report line. Save is allowed only in add mode, and it adds
''' the inspection's quantities, time and cost to the report line, the task and the job order.
''' </summary>
Public Class MPS_QCLS
    Inherits BaseForm

    Public Shared sProCode As String
    ''' <summary>
    ''' Holds the update batch built before the add and run after the add succeeds. It is empty when
    ''' nothing is to be run.
    ''' </summary>
    Private OnlyStr As String = ""
    ''' <summary>
    ''' The item last clicked. The close handler uses it to tell a close through item 2 from any
    ''' other close.
    ''' </summary>
    Private sItemUID As String = ""

    ''' <summary>
    ''' Handles every UI event of the inspection form by switching on pVal.EventType and, inside
    ''' each case, on pVal.BeforeAction. Before-action branches validate and can cancel through
    ''' BubbleEvent = False. After-action branches load data, compute time or open linked forms. The
    ''' save spans two events: the item-1 click builds the update batch in OnlyStr, and the item-1
    ''' press after a successful add executes it. Any exception that escapes a branch reaches the
    ''' outer Catch, which shows its full text on the status bar.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        ' The form is fetched once here. The link branches later reassign it to the form they
        ' open, so from that point in a case it no longer refers to the inspection form.
        Dim oForm As SAPbouiCOM.Form
        Dim oMatrix As SAPbouiCOM.Matrix
        ' orow holds report-line rows during validation and loading. The load branches then reuse
        ' it for the SJ_MMS_SumTime result, once the report-line values have already been copied
        ' to the header.
        Dim orow As DataRow()
        ' orow1 is reused for three lookups: the duplicate-inspection check, the template lines,
        ' and the task existence check. Each lookup overwrites the previous result.
        Dim orow1 As DataRow()
        Dim sSQL As String = ""
        ' Sql first holds the template query during a load. In the save path it holds the
        ' report-line UPDATE, which is left empty when billing mode B has an unrecognised time
        ' unit.
        Dim Sql As String = ""
        ' Sql1 is the task UPDATE. It stays empty when FrPRFB is blank or the task row is not
        ' found, and then the concatenated batch simply lacks it.
        Dim Sql1 As String = ""
        ' Sql2 is the job-order UPDATE. It is built whenever the job-order lookup returns a row.
        Dim Sql2 As String = ""
        Dim sCHK As String = ""
        '根据窗体唯一标识获取窗体实例
        oForm = SboApplication.Forms.Item(FormUID)

        '控制窗体的单一性，仅打开一个窗体
        If Form_ModuleHas.ContainsKey(pVal.FormUID) Then
            ' Form_ModuleHas maps this form's UID to another form. When a mapping exists, the
            ' event is cancelled and that other form is brought to the front. The Select below
            ' still runs for this event.
            BubbleEvent = False
            SboApplication.Forms.Item(Form_ModuleHas(pVal.FormUID).ToString).Select()
        End If

        ' A single Try covers every case. A failing SDK call or conversion anywhere below
        ' therefore ends the handler and shows ex.ToString instead of propagating.
        Try
            Select Case pVal.EventType
                ' Resize is handled only after the action, because the new sizes of Mat1 are known
                ' only then.
                Case SAPbouiCOM.BoEventTypes.et_FORM_RESIZE
                    ' The Visible test skips resize events raised while the form is still being
                    ' built and hidden.
                    If pVal.BeforeAction = False And oForm.Visible = True Then
                        ' RECT is stretched to enclose Mat1, with 5 px to the right and 10 px
                        ' below. Example: RECT.Left 10, Mat1.Left 15, Mat1.Width 500 → width 15 −
                        ' 10 + 500 + 5 = 510.
                        oForm.Items.Item("RECT").Width = oForm.Items.Item("Mat1").Left - oForm.Items.Item("RECT").Left + oForm.Items.Item("Mat1").Width + 5 '550
                        ' The height follows the same rule with 10 px of margin. Example: RECT.Top
                        ' 20, Mat1.Top 30, Mat1.Height 300 gives 30 − 20 + 300 + 10 = 320.
                        oForm.Items.Item("RECT").Height = oForm.Items.Item("Mat1").Top - oForm.Items.Item("RECT").Top + oForm.Items.Item("Mat1").Height + 10
                    End If
                ' Choose-from-list results are applied only after the action, once
                ' pVal.SelectedObjects holds the chosen rows.
                Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                    oMatrix = oForm.Items.Item("Mat1").Specific()
                    ' SelectedObjects is Nothing when the list is closed without a choice. The
                    ' InspeCode branch tests for that, while the ChkUser and BadRes branches rely
                    ' on their Try blocks instead.
                    Dim oDataTable As SAPbouiCOM.DataTable = pVal.SelectedObjects
                    If pVal.BeforeAction = False Then
                        ' Three targets are handled: the InspeCode column of Mat1, and the ChkUser
                        ' and BadRes header fields. Choices from any other list are ignored.
                        If pVal.ItemUID = "Mat1" And pVal.ColUID = "InspeCode" And oDataTable IsNot Nothing Then

                            Dim odbds_Det As SAPbouiCOM.DBDataSource
                            ' This is the line data source bound to Mat1. Values are written to it
                            ' directly and then shown by reloading the matrix.
                            odbds_Det = oForm.DataSources.DBDataSources.Item("@SJ_MMSQCLS1")
                            oMatrix = oForm.Items.Item("Mat1").Specific
                            ' Flushing first keeps other edited cells, which LoadFromDataSource
                            ' would otherwise overwrite with stale values.
                            oMatrix.FlushToDataSource()

                            Try
                                ' pVal.Row is 1-based while data-source offsets are 0-based, hence
                                ' Row − 1. Each field has its own Try, so a column missing from
                                ' the selection does not stop the others.
                                odbds_Det.SetValue("U_InspeCode", pVal.Row - 1, PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Code", 0)) '检验项代码
                            Catch ex As Exception
                            End Try
                            Try
                                ' Each value is read from the first selected row (index 0). A
                                ' multi-row selection therefore fills only the clicked matrix row,
                                ' from its first entry.
                                odbds_Det.SetValue("U_InspeName", pVal.Row - 1, PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Name", 0)) '检验项名称
                            Catch ex As Exception
                            End Try
                            Try
                                odbds_Det.SetValue("U_InspeType", pVal.Row - 1, PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_InspeType", 0)) '检验类别
                            Catch ex As Exception
                            End Try
                            Try
                                odbds_Det.SetValue("U_FieldType", pVal.Row - 1, PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_FieldType", 0)) '检验值类型
                            Catch ex As Exception
                            End Try
                            Try
                                ' The list's U_Remark column is stored in the line's U_SubRemark
                                ' field. The two names differ on purpose of mapping, so a rename
                                ' must change both sides.
                                odbds_Det.SetValue("U_SubRemark", pVal.Row - 1, PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_Remark", 0)) '备注
                            Catch ex As Exception
                            End Try

                            ' Reloading pushes the values just set into the visible matrix,
                            ' together with the cells flushed before.
                            oMatrix.LoadFromDataSource()
                            ' Clicking the InspeCode cell of the same row puts focus back where
                            ' the user was working.
                            oMatrix.Columns.Item("InspeCode").Cells.Item(pVal.Row).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                        ElseIf pVal.ItemUID = "ChkUser" Then
                            Try
                                ' ChkUser receives the lastName column of the chosen user, so the
                                ' header stores that name text rather than a user code.
                                oForm.Items.Item("ChkUser").Specific.string = PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "lastName", 0)
                            Catch ex As Exception
                            End Try
                        ElseIf pVal.ItemUID = "BadRes" Then
                            Try
                                ' BadRes receives the Code column of the chosen entry.
                                oForm.Items.Item("BadRes").Specific.string = PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Code", 0)
                            Catch ex As Exception
                            End Try
                        End If

                    End If
                ' Click events arrive twice, before and after the action. The branches below
                ' select the phase they need through pVal.BeforeAction.
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    ' Every click in both phases overwrites sItemUID, including matrix and folder
                    ' clicks. So only a click on item 2 immediately before a close lets that close
                    ' through.
                    sItemUID = pVal.ItemUID
                    '查询模式下，不可修改
                    If oForm.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE Then
                        ' In find mode JobDoc is enabled so it can be used as a search criterion.
                        oForm.Items.Item("JobDoc").Enabled = True
                    End If
                    ' The three link buttons act after the click and open a related document or
                    ' master record in a new form. Each one first checks that the referenced row
                    ' exists.
                    If pVal.ItemUID = "LJobDoc" And pVal.BeforeAction = False Then '超链接
                        ' A link opens only when the referenced record exists. The job-order form
                        ' is opened in find mode by FormCreate_NC.
                        sSQL = " select DocNum from [@SJ_MMSDSPH] where DocEntry = '" & SqlText(oForm.Items.Item("JobDoc").Specific.string) & "'"
                        ' RecordSet is an array of rows. When it is empty, no form is opened and
                        ' the click has no effect.
                        RecordSet = PublicFun.RecordSet(sSQL, Connection, "")
                        If RecordSet.Length > 0 Then
                            ' The embedded form definition is read from the assembly resources.
                            ' The value returned by the query is passed as the key placed in the
                            ' new form's DocEntry field before its search runs.
                            Call FormCreate_NC(SboApplication, [Assembly].GetExecutingAssembly.GetManifestResourceStream("MMS.生产施工单.xml"), RecordSet(0)(0), FormCount, MMS_INIT.sTitleKeyName, "DocEntry")
                        End If


                    ElseIf pVal.ItemUID = "LRTCode" And pVal.BeforeAction = False Then
                        ' The route code in RTCode must exist in SJ_MMSROUM, otherwise nothing
                        ' opens.
                        sSQL = " select Code from [@SJ_MMSROUM] where Code = '" & SqlText(oForm.Items.Item("RTCode").Specific.string) & "'"
                        Dim RT As SAPbouiCOM.Form
                        RecordSet = PublicFun.RecordSet(sSQL, Connection, "")
                        If RecordSet.Length > 0 Then
                            ' The route master form is opened with the found code placed in its
                            ' RTCode item.
                            RT = PublicFun.FormCreate_MasterUDO(SboApplication, [Assembly].GetExecutingAssembly.GetManifestResourceStream("MMS.工艺设置.xml"), RecordSet(0)(0), FormCount, "RTCode", MMS_INIT.sTitleKeyName)
                            ' From here to the end of this Click case, oForm is the route form.
                            ' The later item tests in this case cannot match LRTCode, so they do
                            ' not act on it.
                            oForm = RT
                            oForm.Visible = True
                        End If
                    ElseIf pVal.ItemUID = "LOPCode" And pVal.BeforeAction = False Then
                        ' The operation code must exist in SJ_MMSOPRE before its master form is
                        ' opened.
                        sSQL = " select Code from [@SJ_MMSOPRE] where Code = '" & SqlText(oForm.Items.Item("OPCode").Specific.string) & "'"
                        Dim OP As SAPbouiCOM.Form
                        RecordSet = PublicFun.RecordSet(sSQL, Connection, "")
                        If RecordSet.Length > 0 Then
                            OP = PublicFun.FormCreate_MasterUDO(SboApplication, [Assembly].GetExecutingAssembly.GetManifestResourceStream("MMS.工序资源设置.xml"), RecordSet(0)(0), FormCount, "OPCode", MMS_INIT.sTitleKeyName)
                            oForm = OP
                            ' The opened operation form has its F1 folder clicked so that it shows
                            ' its first pane when made visible.
                            oForm.Items.Item("F1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            oForm.Visible = True
                        End If
                    End If

                    ' Item 1 is the form's add/update button. Its click runs the full validation
                    ' and batch building before SAP performs the add.
                    If pVal.ItemUID = "1" Then '保存更新
                        oMatrix = oForm.Items.Item("Mat1").Specific
                        Dim odbds_Head As SAPbouiCOM.DBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_MMSQCLS")
                        ' Only the before-action phase can cancel the add, so every check that
                        ' refuses the save sits inside this branch.
                        If pVal.BeforeAction = True Then
                            ' Cleared on every save attempt, so a batch from an earlier attempt
                            ' that was refused can never run after a later add.
                            OnlyStr = ""
                            ' Checks and batch building happen only when adding. Update mode is
                            ' refused below, and other modes pass the click through unchanged.
                            If oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                                ' The matrix, its line table and the key column U_InspeCode are
                                ' handed over before any header check, so this runs even when a
                                ' later check cancels the save.
                                Call PublicFun.Menu_Del_MatErrRow("Mat1", "@SJ_MMSQCLS1", oForm, "U_InspeCode", "", "", "")

                                ' Each refusal follows the same pattern: a status-bar error,
                                ' BubbleEvent = False so SAP does not add, and Exit Sub so OnlyStr
                                ' stays empty.
                                If Trim(oForm.Items.Item("RWDoc").Specific.String) = "" Then
                                    SboApplication.SetStatusBarMessage("字段信息缺失！字段： [报工单编号]", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                    BubbleEvent = False
                                    Exit Sub
                                End If
                                ' RWLineId is filled only by DataLoad or typed by the user. A
                                ' blank value means no single report line was chosen.
                                If Trim(oForm.Items.Item("RWLineId").Specific.String) = "" Then
                                    SboApplication.SetStatusBarMessage("字段信息缺失！字段： [报工单行号]，请重新加载数据！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                    BubbleEvent = False
                                    Exit Sub
                                End If
                                ' SRWDoc and SRWLine hold the document and line that DataLoad last
                                ' loaded. If either field was edited afterwards, the header no
                                ' longer matches the loaded line, and saving is refused until the
                                ' data is reloaded.
                                If Not Trim(oForm.DataSources.UserDataSources.Item("SRWDoc").Value) = Trim(oForm.Items.Item("RWDoc").Specific.String) OrElse Not Trim(oForm.DataSources.UserDataSources.Item("SRWLine").Value) = Trim(oForm.Items.Item("RWLineId").Specific.String) Then
                                    SboApplication.SetStatusBarMessage("请重新加载数据进行检验！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                    BubbleEvent = False
                                    Exit Sub
                                End If
                                ' JobDoc is filled from the report line's U_SGDoc during the load.
                                ' It is blank when the form was not loaded.
                                If Trim(oForm.Items.Item("JobDoc").Specific.String) = "" Then
                                    SboApplication.SetStatusBarMessage("字段信息缺失！字段： 【施工单号】", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                    BubbleEvent = False
                                    Exit Sub
                                End If
                                Dim sResult As Boolean = PublicFun.Get_ItemIsMRP(Trim(oForm.Items.Item("ItemCode").Specific.string), Connection)
                                ' Only one inspection may exist per report document and line. A
                                ' second one is refused and the message names the existing
                                ' DocEntry.
                                sSQL = "SELECT DocEntry From [@SJ_MMSQCLS] WHERE U_RWDoc = '" & SqlText(Trim(oForm.Items.Item("RWDoc").Specific.String)) & "' and U_RWLineId = '" & SqlText(Trim(oForm.Items.Item("RWLineId").Specific.String)) & "'"
                                ' Any existing inspection row for the same pair blocks the add.
                                ' The first DocEntry found is quoted in the message.
                                orow1 = PublicFun.Get_DataRow(sSQL, Connection, "")
                                If orow1.Length > 0 Then
                                    SboApplication.SetStatusBarMessage("当前单据已经存在【" & Trim(orow1(0).Item(0)) & "】，不能重复检验!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                    BubbleEvent = False
                                    Exit Sub
                                End If
                                ' This reads the job order's remaining quantity, U_SQty minus
                                ' U_FeeQty, with nulls as 0. The job order is matched by DocNum
                                ' using the JobDoc text.
                                Dim sSQL1 As String = "SELECT ISNULL(U_SQty,0) - ISNULL(U_FeeQty,0) FROM [@SJ_MMSDSPH] WHERE DocNum = '" & SqlText(Trim(oForm.Items.Item("JobDoc").Specific.String)) & "'"
                                Dim orow2 As DataRow() = PublicFun.Get_DataRow(sSQL1, Connection, "")
                                ' If the job order is not found by DocNum, this limit is skipped
                                ' and the checks go on.
                                If orow2.Length > 0 Then
                                    ' This time's reported quantity NFeeQty may not exceed that
                                    ' remainder. Example: SQty 100, FeeQty 90, remainder 10,
                                    ' NFeeQty 12 → refused, and the message quotes 10.
                                    If orow2(0).Item(0) < CDbl(oForm.Items.Item("NFeeQty").Specific.String) Then
                                        SboApplication.SetStatusBarMessage("当前单据检验数量超出【" & Trim(orow2(0).Item(0)) & "】，停止操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                        BubbleEvent = False
                                        Exit Sub
                                    End If
                                End If
                                ' These are the current totals of the report line. The limit
                                ' checks below compare the entered quantities against them.
                                sSQL = " select IsNull(U_ProQty,0) [加工件数],IsNull(U_WIPQty,0) [WIP数量],IsNull(U_FeeQty,0) [已报工数量], " + vbCrLf + _
                                      "        IsNull(U_QuaQty,0) [合格数量],IsNull(U_FaiQty,0) [不合格数量],IsNull(U_ScrQty,0) [报废数量] " + vbCrLf + _
                                      " From [@SJ_MMSFBAK1] where DocEntry = '" & SqlText(Trim(oForm.Items.Item("RWDoc").Specific.string)) & "' and LineId = '" & SqlText(Trim(oForm.Items.Item("RWLineId").Specific.string)) & "'"
                                ' The report line is identified by DocEntry and LineId together.
                                ' orow(0) then supplies the totals used by the limits below.
                                orow = PublicFun.Get_DataRow(sSQL, Connection, "")
                                If orow.Length > 0 Then
                                    ' OPType D is the full-inspection case, with one piece per
                                    ' inspection. A result of Y allows no scrap. A result of N
                                    ' allows a scrap quantity of at most 1. The offending scrap
                                    ' value is corrected in the data source before the save is
                                    ' cancelled, so the user sees the allowed value on retry.
                                    If Trim(odbds_Head.GetValue("U_OPType", 0)) = "D" Then
                                        ' Example: OPType D, result Y, ScrQty 2 → message, ScrQty
                                        ' set back to 0, save cancelled. Pressing save again then
                                        ' passes this test.
                                        If Trim(odbds_Head.GetValue("U_EndResult", 0)) = "Y" And CDbl(odbds_Head.GetValue("U_ScrQty", 0)) <> 0 Then
                                            SboApplication.SetStatusBarMessage("全检工序，检验结论为合格状态，产品不能做报废处理!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                            odbds_Head.SetValue("U_ScrQty", 0, CDbl(0))
                                            BubbleEvent = False
                                            Exit Sub
                                        ElseIf Trim(odbds_Head.GetValue("U_EndResult", 0)) = "N" And CDbl(odbds_Head.GetValue("U_ScrQty", 0)) > 1 Then
                                            SboApplication.SetStatusBarMessage("全检工序，报废处理数量不能大于1!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                            odbds_Head.SetValue("U_ScrQty", 0, CDbl(1))
                                            BubbleEvent = False
                                            Exit Sub
                                        End If
                                    ElseIf Trim(odbds_Head.GetValue("U_OPType", 0)) = "E" Then
                                        ' For OPType E, scrap is a subset of the failed quantity
                                        ' and may not exceed it. Example: FaiQty 3, ScrQty 4 →
                                        ' refused and ScrQty reset to 0.
                                        If CDbl(odbds_Head.GetValue("U_ScrQty", 0)) > CDbl(odbds_Head.GetValue("U_FaiQty", 0)) Then
                                            SboApplication.SetStatusBarMessage("报废处理数量不能大于不合格数量!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                            odbds_Head.SetValue("U_ScrQty", 0, CDbl(0))
                                            BubbleEvent = False
                                            Exit Sub
                                        End If
                                    End If
                                    ' Empty quantity fields count as 0. An empty check quantity
                                    ' therefore always fails the first test.
                                    If CDbl(IIf(Trim(oForm.Items.Item("ChkQty").specific.string) = "", 0, oForm.Items.Item("ChkQty").specific.string)) < 1 _
                                        OrElse CDbl(IIf(Trim(oForm.Items.Item("QuaQty").specific.string) = "", 0, oForm.Items.Item("QuaQty").specific.string)) < 0 _
                                        OrElse CDbl(IIf(Trim(oForm.Items.Item("FaiQty").specific.string) = "", 0, oForm.Items.Item("FaiQty").specific.string)) < 0 _
                                        OrElse CDbl(IIf(Trim(oForm.Items.Item("ScrQty").specific.string) = "", 0, oForm.Items.Item("ScrQty").specific.string)) < 0 Then
                                        ' The message covers all four conditions at once. Example:
                                        ' ChkQty 0.5 fails the first test even though it is
                                        ' positive.
                                        SboApplication.SetStatusBarMessage("【检验数量】必须大于1!【合格数量/不合格数量/报废数量】 必须大于等于0，请检查!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                        BubbleEvent = False
                                        Exit Sub
                                    End If

                                    ' The check quantity must equal qualified plus failed. Scrap
                                    ' is not part of the sum. Example: ChkQty 10 = QuaQty 8 +
                                    ' FaiQty 2 passes whatever ScrQty is.
                                    If CDbl(IIf(Trim(oForm.Items.Item("ChkQty").specific.string) = "", 0, oForm.Items.Item("ChkQty").specific.string)) <> (CDbl(IIf(Trim(oForm.Items.Item("QuaQty").specific.string) = "", 0, oForm.Items.Item("QuaQty").specific.string)) + CDbl(IIf(Trim(oForm.Items.Item("FaiQty").specific.string) = "", 0, oForm.Items.Item("FaiQty").specific.string))) Then
                                        SboApplication.SetStatusBarMessage("当前报工数量和（不合格数量+合格数量）不相等，请检查!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                        BubbleEvent = False
                                        Exit Sub
                                    End If
                                    ' The already reported quantity on the report line plus this
                                    ' qualified quantity may not exceed the line's processed
                                    ' count. Example: ProQty 100, FeeQty 80, QuaQty 25 → 105 >
                                    ' 100, refused.
                                    If CDbl(orow(0)("已报工数量")) + CDbl(IIf(Trim(oForm.Items.Item("QuaQty").specific.string) = "", 0, oForm.Items.Item("QuaQty").specific.string)) > CDbl(orow(0)("加工件数")) Then
                                        ' The report line's U_ProQty caps the running qualified
                                        ' total, while failed and scrap quantities are not counted
                                        ' against it.
                                        SboApplication.SetStatusBarMessage("当前报工数量超出了剩余报工数量!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                        BubbleEvent = False
                                        Exit Sub
                                    End If

                                Else
                                    ' Reached when the report line named by RWDoc and RWLineId no
                                    ' longer exists. The add is refused before any batch is built.
                                    SboApplication.SetStatusBarMessage("未找到报工单信息，请检查报工单该明细行是否存在!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                    BubbleEvent = False
                                    Exit Sub
                                End If


                                '============更新报工单明细行上已检验数量、已发生工时=============
                                Dim CheckQty As Double = CDbl(IIf(Trim(oForm.Items.Item("NFeeQty").specific.string) = "", 0, oForm.Items.Item("NFeeQty").specific.string)) '本次检验数量
                                ' These Doubles are concatenated into the UPDATE text as bare
                                ' numbers. Empty fields become 0 and add nothing to the running
                                ' totals.
                                Dim QuaQty As Double = CDbl(IIf(Trim(oForm.Items.Item("QuaQty").specific.string) = "", 0, oForm.Items.Item("QuaQty").specific.string)) '合格数量
                                Dim FaiQty As Double = CDbl(IIf(Trim(oForm.Items.Item("FaiQty").specific.string) = "", 0, oForm.Items.Item("FaiQty").specific.string)) '不合格数量
                                Dim ScrQty As Double = CDbl(IIf(Trim(oForm.Items.Item("ScrQty").specific.string) = "", 0, oForm.Items.Item("ScrQty").specific.string)) '报废数量 
                                ' ChkQty1, the total checked in this inspection, is added to
                                ' U_CheckQty on both the report line and the job order. The load
                                ' queries use U_CheckQty to decide when a line is fully checked.
                                Dim ChkQty1 As Double = CDbl(IIf(Trim(oForm.Items.Item("ChkQty").specific.string) = "", 0, oForm.Items.Item("ChkQty").specific.string)) '总检验数量
                                ' NSumTime is the labour time last filled in from SJ_MMS_SumTime,
                                ' or typed by the user. It is added as-is to the report line, the
                                ' task and the job order.
                                Dim NSumTime As Double = CDbl(IIf(Trim(oForm.Items.Item("NSumTime").specific.string) = "", 0, oForm.Items.Item("NSumTime").specific.string)) '总工时


                                ' A null or blank billing mode reads as 'A'. A null time unit goes
                                ' through ISNULL(...,'A'), which is not '', so it falls to the
                                ' ELSE branch and also becomes 'D'. Null and blank time units
                                ' therefore both read as 'D'.
                                sSQL = " SELECT TOP 1 ISNULL(U_PTime,0) 准备时间, " + vbCrLf + _
                                      "        ISNULL(U_BaseQty,0) 基准量, " + vbCrLf + _
                                      "        CASE ISNULL(U_AccMode,'A') WHEN '' THEN 'A' ELSE ISNULL(U_AccMode,'A') END 计费模式, " + vbCrLf + _
                                      "        ISNULL(U_AccRate,0) 费率, " + vbCrLf + _
                                      "        ISNULL(U_BaseTime,0) 基准时间, " + vbCrLf + _
                                      "         CASE ISNULL(U_TType,'A') WHEN '' THEN 'D' ELSE ISNULL(U_TType,'D') END  时间单位 " + vbCrLf + _
                                      " FROM   [@SJ_MMSDSPH] " + vbCrLf + _
                                      " WHERE  DocEntry = '" & SqlText(Trim(oForm.Items.Item("JobDoc").Specific.string)) & "' "

                                ' The job order is looked up by DocEntry using the JobDoc value.
                                ' If no row comes back, the save is refused below.
                                RecordSet = PublicFun.RecordSet(sSQL, Connection, "")
                                ' The job order is found here by DocEntry. No row means the save
                                ' is refused at the Else below and no statement is kept.
                                If RecordSet.Length > 0 Then
                                    If Trim(RecordSet(0)("计费模式")) = "A" Then
                                        ' The SQL Server UPDATE reads the old column values on its
                                        ' right-hand side. So U_QuaQty + QuaQty here is the new
                                        ' running total. U_AccCost is recomputed in full from that
                                        ' total rather than incremented. Billing mode A: cost =
                                        ' total qualified × rate. Example: 40 qualified before, 10
                                        ' now, rate 2 → (40+10)×2 = 100.
                                        Sql = "  UpDate  [@SJ_MMSFBAK1] Set  U_CheckQty =   ISNULL(U_CheckQty,0) + " & ChkQty1 & "," & vbCrLf & _
                                                "          U_NSumTime =  ISNULL(U_NSumTime,0) + " & NSumTime & " ,  " & vbCrLf & _
                                                "          U_QuaQty =   ISNULL(U_QuaQty,0) + " & QuaQty & " ,  " & vbCrLf & _
                                                "          U_FaiQty =   ISNULL(U_FaiQty,0) + " & FaiQty & " ," & vbCrLf & _
                                                "          U_ScrQty =   ISNULL(U_ScrQty,0) +" & ScrQty & ", " & vbCrLf & _
                                                "          U_AccCost =  ((ISNULL(U_QuaQty,0) + " & QuaQty & ")*" & CDec(RecordSet(0)("费率")) & ") " & vbCrLf & _
                                                "  where DocEntry = '" & SqlText(Trim(oForm.Items.Item("RWDoc").Specific.string)) & "' and LineID = '" & SqlText(Trim(oForm.Items.Item("RWLineId").Specific.String)) & "'"

                                    ElseIf Trim(RecordSet(0)("计费模式")) = "B" Then
                                        ' A time unit other than A–D leaves Sql as "". Only the
                                        ' task and job-order statements then run, and the report
                                        ' line is not updated.
                                        If Trim(RecordSet(0)("时间单位")) = "A" Then
                                            ' Billing mode B with time unit A: cost = (U_STime ×
                                            ' new qualified total + U_PTime) × rate / 86400. Units
                                            ' B, C and D use the same formula with divisors 3600,
                                            ' 60 and 1. Example: STime 30, total 10, PTime 60,
                                            ' unit B, rate 36 → (300+60)×36/3600 = 3.6.
                                            Sql = "  UpDate  [@SJ_MMSFBAK1] Set  U_CheckQty =   ISNULL(U_CheckQty,0) + " & ChkQty1 & "," & vbCrLf & _
                                                   "          U_NSumTime =  ISNULL(U_NSumTime,0) + " & NSumTime & " ,  " & vbCrLf & _
                                                   "          U_QuaQty =  ISNULL(U_QuaQty,0) +  " & QuaQty & " ,  " & vbCrLf & _
                                                   "          U_FaiQty =  ISNULL(U_FaiQty,0) + " & FaiQty & " ," & vbCrLf & _
                                                   "          U_ScrQty =   ISNULL(U_ScrQty,0) + " & ScrQty & ", " & vbCrLf & _
                                                   "          U_AccCost =  ((ISNULL(U_STime,0) * (ISNULL(U_QuaQty,0) + " & QuaQty & ") + ISNULL(U_PTime,0) )*(" & CDec(RecordSet(0)("费率")) & "/86400.0)) " & vbCrLf & _
                                                   "  where DocEntry = '" & SqlText(Trim(oForm.Items.Item("RWDoc").Specific.string)) & "' and LineID = '" & SqlText(Trim(oForm.Items.Item("RWLineId").Specific.String)) & "'"
                                        ElseIf Trim(RecordSet(0)("时间单位")) = "B" Then
                                            ' Time unit B divides by 3600. Example: STime 30, new
                                            ' total 10, PTime 60, rate 36 → (30×10 + 60) × 36 /
                                            ' 3600 = 3.6.
                                            Sql = "  UpDate  [@SJ_MMSFBAK1] Set  U_CheckQty =   ISNULL(U_CheckQty,0) + " & ChkQty1 & "," & vbCrLf & _
                                                   "          U_NSumTime =  ISNULL(U_NSumTime,0) + " & NSumTime & " ,  " & vbCrLf & _
                                                   "          U_QuaQty =   ISNULL(U_QuaQty,0) + " & QuaQty & " ,  " & vbCrLf & _
                                                   "          U_FaiQty =  ISNULL(U_FaiQty,0) + " & FaiQty & " ," & vbCrLf & _
                                                   "          U_ScrQty =   ISNULL(U_ScrQty,0) + " & ScrQty & ", " & vbCrLf & _
                                                   "          U_AccCost =  ((ISNULL(U_STime,0) * (ISNULL(U_QuaQty,0) + " & QuaQty & ") + ISNULL(U_PTime,0) )*(" & CDec(RecordSet(0)("费率")) & "/3600.0)) " & vbCrLf & _
                                                   "  where DocEntry = '" & SqlText(Trim(oForm.Items.Item("RWDoc").Specific.string)) & "' and LineID = '" & SqlText(Trim(oForm.Items.Item("RWLineId").Specific.String)) & "'"
                                        ElseIf Trim(RecordSet(0)("时间单位")) = "C" Then
                                            ' Time unit C divides by 60. Example: STime 2, new
                                            ' total 10, PTime 5, rate 60 → (2×10 + 5) × 60 / 60 =
                                            ' 25.
                                            Sql = "  UpDate  [@SJ_MMSFBAK1] Set  U_CheckQty =   ISNULL(U_CheckQty,0) + " & ChkQty1 & "," & vbCrLf & _
                                                   "          U_NSumTime =  ISNULL(U_NSumTime,0) + " & NSumTime & " ,  " & vbCrLf & _
                                                   "          U_QuaQty =   ISNULL(U_QuaQty,0) + " & QuaQty & " ,  " & vbCrLf & _
                                                   "          U_FaiQty =  ISNULL(U_FaiQty,0) + " & FaiQty & " ," & vbCrLf & _
                                                   "          U_ScrQty =   ISNULL(U_ScrQty,0) + " & ScrQty & ", " & vbCrLf & _
                                                   "          U_AccCost =  ((ISNULL(U_STime,0) * (ISNULL(U_QuaQty,0) + " & QuaQty & ") + ISNULL(U_PTime,0) )*(" & CDec(RecordSet(0)("费率")) & "/60.0)) " & vbCrLf & _
                                                   "  where DocEntry = '" & SqlText(Trim(oForm.Items.Item("RWDoc").Specific.string)) & "' and LineID = '" & SqlText(Trim(oForm.Items.Item("RWLineId").Specific.String)) & "'"
                                        ElseIf Trim(RecordSet(0)("时间单位")) = "D" Then

                                            ' Time unit D applies the rate with no divisor.
                                            ' Example: STime 2, new total 10, PTime 5, rate 3 →
                                            ' (20 + 5) × 3 = 75.
                                            Sql = "  UpDate  [@SJ_MMSFBAK1] Set  U_CheckQty =   ISNULL(U_CheckQty,0) + " & ChkQty1 & "," & vbCrLf & _
                                                   "          U_NSumTime =  ISNULL(U_NSumTime,0) + " & NSumTime & " ,  " & vbCrLf & _
                                                   "          U_QuaQty =   ISNULL(U_QuaQty,0) + " & QuaQty & " ,  " & vbCrLf & _
                                                   "          U_FaiQty =  ISNULL(U_FaiQty,0) + " & FaiQty & " ," & vbCrLf & _
                                                   "          U_ScrQty =   ISNULL(U_ScrQty,0) + " & ScrQty & ", " & vbCrLf & _
                                                   "          U_AccCost =  ((ISNULL(U_STime,0) * (ISNULL(U_QuaQty,0) + " & QuaQty & ") + ISNULL(U_PTime,0) )*(" & CDec(RecordSet(0)("费率")) & ")) " & vbCrLf & _
                                                   "  where DocEntry = '" & SqlText(Trim(oForm.Items.Item("RWDoc").Specific.string)) & "' and LineID = '" & SqlText(Trim(oForm.Items.Item("RWLineId").Specific.String)) & "'"

                                        End If
                                    ElseIf Trim(RecordSet(0)("计费模式")) = "C" Then
                                        ' Billing mode C: cost = new qualified total × base
                                        ' quantity × rate. Example: total 50, base quantity 2,
                                        ' rate 1.5 → 150.
                                        Sql = "  UpDate  [@SJ_MMSFBAK1] Set  U_CheckQty =   ISNULL(U_CheckQty,0) + " & ChkQty1 & "," & vbCrLf & _
                                               "          U_NSumTime =  ISNULL(U_NSumTime,0) + " & NSumTime & " ,  " & vbCrLf & _
                                               "          U_QuaQty =   ISNULL(U_QuaQty,0) + " & QuaQty & " ,  " & vbCrLf & _
                                               "          U_FaiQty =  ISNULL(U_FaiQty,0) + " & FaiQty & " ," & vbCrLf & _
                                               "          U_ScrQty =   ISNULL(U_ScrQty,0) + " & ScrQty & ", " & vbCrLf & _
                                               "          U_AccCost =  (((ISNULL(U_QuaQty,0) + " & QuaQty & ")*" & CDec(RecordSet(0)("基准量")) & ")*" & CDec(RecordSet(0)("费率")) & ") " & vbCrLf & _
                                               "  where DocEntry = '" & SqlText(Trim(oForm.Items.Item("RWDoc").Specific.string)) & "' and LineID = '" & SqlText(Trim(oForm.Items.Item("RWLineId").Specific.String)) & "'"
                                    Else
                                        ' An unknown billing mode blocks the save, so no partial
                                        ' batch is built.
                                        SboApplication.SetStatusBarMessage("施工单【" & Trim(oForm.Items.Item("RWDoc").Specific.string) & "】计费模式丢失,请检查相关数据!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                        ' BubbleEvent = False here keeps SAP from adding the
                                        ' inspection, so the missing billing mode cannot leave a
                                        ' saved inspection whose source documents were never
                                        ' updated.
                                        BubbleEvent = False
                                        Exit Sub
                                    End If
                                    '======更新分配任务单上的工时 数量======
                                    If Trim(oForm.Items.Item("FrPRFB").Specific.String) <> "" Then
                                        sSQL = "SELECT DocEntry From [@SJ_MMSPRFB] WHERE DocEntry = '" & SqlText(Trim(oForm.Items.Item("FrPRFB").Specific.String)) & "'"
                                        orow1 = PublicFun.Get_DataRow(sSQL, Connection, "")
                                        If orow1.Length > 0 Then
                                            ' The task gets labour time and qualified quantity
                                            ' only. Failed, scrap and checked quantities are added
                                            ' to the report line and job order, not to the task.
                                            Sql1 = "UpDate [@SJ_MMSPRFB] SET " & _
                                               "U_NSumTime =  ISNULL(U_NSumTime,0) + " & NSumTime & " , " & vbCrLf & _
                                               " U_QuaQty = ISNULL(U_QuaQty,0) + " & QuaQty & " " & vbCrLf & _
                                               " WHERE DocEntry = '" & SqlText(Trim(oForm.Items.Item("FrPRFB").Specific.String)) & "'"
                                        Else

                                            ' A task number that no longer exists drops only the
                                            ' task statement. The report-line and job-order
                                            ' statements are still kept.
                                            Sql1 = ""
                                        End If
                                    End If
                                    '======更新施工单上的工时 数量======
                                    Sql2 = "  update [@SJ_MMSDSPH] set " & _
                                              " " & _
                                              " U_SumTime =  ISNULL(U_SumTime,0) + " & NSumTime & " ,  " & _
                                              "u_quaqty = isnull(u_quaqty,0) + " & QuaQty & ", " & vbCrLf & _
                                              "  u_faiqty = isnull(u_faiqty,0) + " & FaiQty & "," & _
                                              "u_Scrqty = isnull(u_Scrqty,0) + " & ScrQty & "," & _
                                              "u_CheckQty = isnull(u_CheckQty,0) + " & ChkQty1 & "," & _
                                              "U_AProgress = ((isnull(u_quaqty,0) + " & QuaQty & ")/isnull(u_sqty,0))*100 ," & _
                                              "U_NProgress = (((isnull(u_quaqty,0) + " & QuaQty & ")/(isnull(u_sqty,0)))*isnull(U_HowMany,1))*100 where docentry = '" & SqlText(Trim(oForm.Items.Item("JobDoc").Specific.string)) & "'   " & vbCrLf
                                Else
                                    ' This refusal covers a JobDoc whose DocEntry has no job-order
                                    ' row. Nothing is stored in OnlyStr.
                                    SboApplication.SetStatusBarMessage("未找到施工工单信息，请检查施工单是否存在!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                    BubbleEvent = False
                                    Exit Sub
                                End If
                                ' The three statements are joined into one batch and kept in
                                ' OnlyStr. They run only after SAP reports the add as successful,
                                ' so a refused or failed add never touches the source documents.
                                ' Sql2 adds time and every quantity to the job order. It sets
                                ' U_AProgress = new qualified total / u_sqty × 100 and U_NProgress
                                ' = the same ratio × U_HowMany (null read as 1) × 100. Example: 40
                                ' before, 10 now, sqty 200 → AProgress 25; with HowMany 2 →
                                ' NProgress 50.
                                OnlyStr = Sql & Sql1 & Sql2

                            ElseIf oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE Then
                                ' Saved inspections cannot be edited, because the quantities were
                                ' already added to the source documents and editing would count
                                ' them twice.
                                SboApplication.SetStatusBarMessage("单据不允许更新!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                ' Cancelling here stops SAP's own update of the inspection, while
                                ' any other mode is passed through without checks.
                                BubbleEvent = False
                                Exit Sub
                            End If
                        End If

                    ElseIf pVal.ItemUID = "F1" And pVal.BeforeAction = False Then
                        ' Each folder button sets the matching pane level. Items placed on that
                        ' pane become visible and the others are hidden.
                        oForm.PaneLevel = 1
                    ElseIf pVal.ItemUID = "F2" And pVal.BeforeAction = False Then
                        oForm.PaneLevel = 2
                    ElseIf pVal.ItemUID = "F3" And pVal.BeforeAction = False Then
                        oForm.PaneLevel = 3
                    ElseIf pVal.ItemUID = "DataLoad" And pVal.BeforeAction = False Then
                        ' Loading writes into the header data source, so it is refused outside add
                        ' mode, where existing records would otherwise be overwritten on screen.
                        If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                            SboApplication.SetStatusBarMessage("请在添加模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            BubbleEvent = False
                            Exit Sub
                        End If
                        oMatrix = oForm.Items.Item("Mat1").Specific
                        Dim odbds_Head As SAPbouiCOM.DBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_MMSQCLS")
                        ' The header and line data sources are both written by the load. The
                        ' matrix is then refreshed from the line source.
                        Dim odbds_Det As SAPbouiCOM.DBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_MMSQCLS1")

                        ' A document with no line number loads every line of that report that
                        ' still has reported quantity not yet checked (U_NFeeQty − U_CheckQty >
                        ' 0).
                        If Trim(oForm.Items.Item("RWDoc").Specific.String) <> "" And Trim(oForm.Items.Item("RWLineId").Specific.String) = "" Then
                            ' The query joins the report line to its header for the document
                            ' status and layout number. Only lines with open quantity, NFeeQty
                            ' minus CheckQty above 0, are returned.
                            sSQL = " SELECT ISNULL(T1.DocEntry,'') 报工单号, " & vbCrLf & _
                                   vbTab & "   ISNULL(T1.U_PLDoc,'') 排版单号, " & vbCrLf & _
                                   vbTab & "   ISNULL(T1.U_Status,'') 单据状态, " & vbCrLf & _
                                   vbTab & "   ISNULL(T0.LineId,'') 报工行号, " & vbCrLf & _
                                   "       ISNULL(T0.U_SGDoc,'') 施工单号, " & vbCrLf & _
                                   "       ISNULL(T0.U_DocType,'') 施工单类型, " & vbCrLf & _
                                   "       ISNULL(T0.U_WODoc,'') 生产单号,  " & vbCrLf & _
                                   "       ISNULL(T0.U_ProQty,0) 加工数量, " & vbCrLf & _
                                   "       ISNULL(T0.U_NFeeQty,0) 本次报工数量, " & vbCrLf & _
                                   "       ISNULL(T0.U_ItemCode,'') 物料代码, " & vbCrLf & _
                                   "       ISNULL(T0.U_ItemName,'') 物料描述, " & vbCrLf & _
                                   "       ISNULL(T0.U_ModeSpec,'') 规格型号, " & vbCrLf & _
                                   "       ISNULL(T0.U_RTCode,'') 工艺代码, " & vbCrLf & _
                                   "       ISNULL(T0.U_RTName,'') 工艺名称, " & vbCrLf & _
                                   "       ISNULL(T0.U_OPOrder,'') 工序序号, " & vbCrLf & _
                                   "       ISNULL(T0.U_OPCode,'') 工序代码, " & vbCrLf & _
                                   "       ISNULL(T0.U_OPName,'') 工序名称, " & vbCrLf & _
                                   "       ISNULL(T0.U_OPDesc,'') 工序内容, " & vbCrLf & _
                                   "       ISNULL(T0.U_Shift,'') 班组编码, " & vbCrLf & _
                                   "       ISNULL(T0.U_WCRes,'') 机群代码, " & vbCrLf & _
                                   "       ISNULL(T0.U_IsCheck,'N') 是否检验, " & vbCrLf & _
                                   "       ISNULL(T0.U_CheckDoc,'') 检验模版, " & vbCrLf & _
                                   "       ISNULL(T0.U_OPType,'E') 检验类型, " & vbCrLf & _
                                   "       ISNULL(T0.U_FrPRFB,'') 来源报工单,ISNULL(T0.U_STime,0)  单件标准工时, ISNULL(T0.U_PTime,0)  准备时间 " & vbCrLf & _
                                   " FROM [@SJ_MMSFBAK1] T0 JOIN [@SJ_MMSFBAK] T1 ON T0.DocEntry = T1.DocEntry WHERE ISNULL(T0.U_NFeeQty,0) - ISNULL(T0.U_CheckQty,0) > 0 And T0.DocEntry = '" & SqlText(Trim(oForm.Items.Item("RWDoc").Specific.String)) & "' "

                            ' Each returned row stands for one open line of the given report.
                            orow = PublicFun.Get_DataRow(sSQL, Connection, "")
                            If orow.Length > 0 Then
                                ' Inspection is allowed only on a report whose status is Y. The
                                ' status is read from the header join, so the first row stands for
                                ' all rows.
                                If Trim(orow(0)("单据状态")) <> "Y" Then
                                    SboApplication.SetStatusBarMessage("当前报工单未确认,请在报工模块确认后再进行质检操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                    ' Enabling RWLineId here lets the user type a line number even
                                    ' though the report is unconfirmed. Loading again still hits
                                    ' the same status check on the two-field path.
                                    oForm.Items.Item("RWLineId").Enabled = True
                                    BubbleEvent = False
                                    Exit Sub
                                End If
                                ' More than one open line cannot be chosen automatically. RWLineId
                                ' is enabled so the user can enter the line and load again through
                                ' the two-field path below.
                                If orow.Length > 1 Then
                                    SboApplication.SetStatusBarMessage("当前报工单关联施工单超过一个，请选择行号!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                    oForm.Items.Item("RWLineId").Enabled = True
                                    BubbleEvent = False
                                    Exit Sub
                                End If
                                Try
                                    ' Freezing the form suppresses redraws while many fields
                                    ' change. The matching Freeze(False) is in the Finally below,
                                    ' so the form is always unfrozen.
                                    oForm.Freeze(True)
                                    odbds_Det.Clear() '清空原有缓存数据
                                    If orow.Length > 0 Then
                                        ' Every header field is written to row 0 of the header
                                        ' data source. The bound edit texts show the new values
                                        ' once the form is unfrozen.
                                        odbds_Head.SetValue("U_ItemCode", 0, CStr(orow(0)("物料代码"))) '物料代码
                                        odbds_Head.SetValue("U_ItemName", 0, CStr(orow(0)("物料描述"))) '物料描述
                                        odbds_Head.SetValue("U_ModeSpec", 0, CStr(orow(0)("规格型号"))) '规格型号
                                        odbds_Head.SetValue("U_WODoc", 0, CStr(orow(0)("生产单号"))) '生产单号
                                        odbds_Head.SetValue("U_JobDoc", 0, CStr(orow(0)("施工单号"))) '施工单号
                                        ' U_RWDoc is rewritten from the query's DocEntry. It
                                        ' therefore matches the typed report number, which the
                                        ' save check compares with SRWDoc.
                                        odbds_Head.SetValue("U_RWDoc", 0, CStr(orow(0)("报工单号"))) '任务单号
                                        ' The single open line fills RWLineId automatically, which
                                        ' lets the save check on that field pass without user
                                        ' input.
                                        odbds_Head.SetValue("U_RWLineId", 0, CStr(orow(0)("报工行号"))) '任务行号
                                        odbds_Head.SetValue("U_DocType", 0, CStr(orow(0)("施工单类型"))) '施工单类型
                                        odbds_Head.SetValue("U_SQty", 0, CStr(orow(0)("加工数量"))) '加工数量
                                        odbds_Head.SetValue("U_NFeeQty", 0, CStr(orow(0)("本次报工数量"))) '本次报工数量
                                        odbds_Head.SetValue("U_RTCode", 0, CStr(orow(0)("工艺代码"))) '工艺代码
                                        odbds_Head.SetValue("U_RTName", 0, CStr(orow(0)("工艺名称"))) '工艺名称
                                        odbds_Head.SetValue("U_OPOrder", 0, CStr(orow(0)("工序序号"))) '工序序号
                                        odbds_Head.SetValue("U_OPCode", 0, CStr(orow(0)("工序代码"))) '工序代码
                                        odbds_Head.SetValue("U_OPName", 0, CStr(orow(0)("工序名称"))) '工序名称
                                        odbds_Head.SetValue("U_FrPRFB", 0, CStr(orow(0)("来源报工单"))) '来源报工单
                                        odbds_Head.SetValue("U_IsCheck", 0, CStr(orow(0)("是否检验"))) '是否检验
                                        ' OPType defaults to E in the query when the line has
                                        ' none. The Finally below and the save checks branch on
                                        ' this value.
                                        odbds_Head.SetValue("U_OPType", 0, CStr(orow(0)("检验类型"))) '检验类型
                                        odbds_Head.SetValue("U_STime", 0, CStr(orow(0)("单件标准工时")))
                                        odbds_Head.SetValue("U_PTime", 0, CStr(orow(0)("准备时间")))
                                        odbds_Head.SetValue("U_Shift", 0, CStr(orow(0)("班组编码"))) '班组编码
                                        odbds_Head.SetValue("U_WCRes", 0, CStr(orow(0)("机群代码"))) '机群代码
                                        odbds_Head.SetValue("U_PLDoc", 0, CStr(orow(0)("排版单号"))) '排版单号
                                        ' SRWDoc is taken from the field text and SRWLine from the
                                        ' query row. Both are trimmed because the save check
                                        ' compares trimmed values.
                                        oForm.DataSources.UserDataSources.Item("SRWDoc").Value = Trim(oForm.Items.Item("RWDoc").Specific.String) '报工单暂存
                                        oForm.DataSources.UserDataSources.Item("SRWLine").Value = Trim(orow(0)("报工行号")) '报工行号暂存

                                        ' The template query is a LEFT JOIN on the header. A
                                        ' template with no item lines still returns one row, which
                                        ' becomes a single blank matrix row.
                                        If Trim(orow(0)("检验模版")) <> "" Then
                                            ' The template header provides the image name and
                                            ' path, and its lines provide the inspection items.
                                            ' Numeric tolerances come back as 0 when null.
                                            Sql = " SELECT  ISNULL(T0.U_ImageName,'') 检图名称, " + vbCrLf + _
                                                  " " + vbTab + vbTab + "ISNULL(T0.U_ImageTT,'') 检图路径, " + vbCrLf + _
                                                  " " + vbTab + vbTab + "ISNULL(T1.U_CheckPoint,'') 检验点, " + vbCrLf + _
                                                  " " + vbTab + vbTab + "ISNULL(T1.U_InspeCode,'') 检验项代码, " + vbCrLf + _
                                                  " " + vbTab + vbTab + "ISNULL(T1.U_InspeName,'') 检验项描述, " + vbCrLf + _
                                                  " " + vbTab + vbTab + "ISNULL(T1.U_InspeType,'') 检验类别, " + vbCrLf + _
                                                  " " + vbTab + vbTab + "ISNULL(T1.U_FieldType,'') 检验值类型, " + vbCrLf + _
                                                  " " + vbTab + vbTab + "ISNULL(T1.U_TolUpLim,0) 公差上限, " + vbCrLf + _
                                                  " " + vbTab + vbTab + "ISNULL(T1.U_TolLowLim,0) 公差下限, " + vbCrLf + _
                                                  " " + vbTab + vbTab + "ISNULL(T1.U_RequirVal,0) 要求数值, " + vbCrLf + _
                                                  " " + vbTab + vbTab + "ISNULL(T1.U_SubRemark,'') 备注 " + vbCrLf + _
                                                  " FROM [@SJ_MMSMMTS] T0 LEFT JOIN [@SJ_MMSMMTS1] T1 ON T0.DocEntry = T1.DocEntry " + vbCrLf + _
                                                  " WHERE T0.DocEntry = '" & SqlText(Trim(orow(0)("检验模版"))) & "'"
                                            orow1 = PublicFun.Get_DataRow(Sql, Connection, "")
                                            If orow1.Length > 0 Then
                                                ' Header columns repeat on every joined row, so the
                                                ' first row supplies the image name for the whole
                                                ' template.
                                                odbds_Head.SetValue("U_ImageName", 0, Trim(orow1(0)("检图名称"))) '检图名称
                                                For i As Integer = 0 To orow1.Length - 1
                                                    ' odbds_Det was cleared above, so each template line
                                                    ' is inserted at its own index in template order.
                                                    odbds_Det.InsertRecord(i)
                                                    ' SetValue takes text, so every value, numeric
                                                    ' tolerances included, is passed through CStr.
                                                    odbds_Det.SetValue("U_CheckPoint", i, CStr(orow1(i)("检验点")))
                                                    odbds_Det.SetValue("U_InspeCode", i, CStr(orow1(i)("检验项代码")))
                                                    odbds_Det.SetValue("U_InspeName", i, CStr(orow1(i)("检验项描述")))
                                                    odbds_Det.SetValue("U_InspeType", i, CStr(orow1(i)("检验类别")))
                                                    odbds_Det.SetValue("U_FieldType", i, CStr(orow1(i)("检验值类型")))
                                                    odbds_Det.SetValue("U_TolUpLim", i, CStr(orow1(i)("公差上限"))) '公差上限
                                                    odbds_Det.SetValue("U_TolLowLim", i, CStr(orow1(i)("公差下限"))) '公差下限
                                                    odbds_Det.SetValue("U_RequirVal", i, CStr(orow1(i)("要求数值"))) '要求数值
                                                    odbds_Det.SetValue("U_SubRemark", i, CStr(orow1(i)("备注"))) '备注
                                                Next
                                                ' The matrix shows the template lines only after
                                                ' this reload. Before it, they exist only in the
                                                ' data source.
                                                oMatrix.LoadFromDataSource()
                                                ' The picture item is pointed at the path stored on
                                                ' the template header. An empty path leaves no
                                                ' image.
                                                oForm.Items.Item("ImageTT").Specific.Picture = Trim(orow1(0)("检图路径"))
                                            Else
                                                ' When no template row is found, the matrix is
                                                ' emptied and given one blank row for manual entry.
                                                oMatrix.Clear()
                                                ' Clearing the matrix also drops any lines from a
                                                ' previous load, and the added row gives the user a
                                                ' place to enter items.
                                                oMatrix.AddRow(1)
                                            End If
                                        Else
                                            ' No template on the report line is handled like a
                                            ' template with no rows: one blank row for manual
                                            ' entry.
                                            oMatrix.Clear()
                                            oMatrix.AddRow(1)
                                        End If
                                    End If
                                Catch ex As Exception

                                Finally
                                    ' This sits in Finally, so quantities are reset even when
                                    ' loading the template throws. For OPType D, check and
                                    ' qualified quantities are fixed at 1 and the three quantity
                                    ' fields are locked. Otherwise both default to this time's
                                    ' reported quantity. Example: NFeeQty 12 → ChkQty 12, QuaQty
                                    ' 12, FaiQty 0, ScrQty 0.
                                    If orow(0)("检验类型") = "D" Then
                                        ' The fixed value of 1 matches the combo logic for OPType
                                        ' D, where each inspection covers exactly one piece.
                                        odbds_Head.SetValue("U_ChkQty", 0, CStr(1)) '检验数量
                                        odbds_Head.SetValue("U_QuaQty", 0, CStr(1)) '合格数量
                                        ' Locking the three quantity fields means that for OPType
                                        ' D only the result combo can change them.
                                        oForm.Items.Item("QuaQty").Enabled = False
                                        oForm.Items.Item("FaiQty").Enabled = False
                                        oForm.Items.Item("ScrQty").Enabled = False
                                    Else
                                        ' For other types the check and qualified quantities start
                                        ' equal to this time's reported quantity, so the save-time
                                        ' sum rule holds until the user edits them.
                                        odbds_Head.SetValue("U_ChkQty", 0, CStr(orow(0)("本次报工数量"))) '检验数量
                                        odbds_Head.SetValue("U_QuaQty", 0, CStr(orow(0)("本次报工数量"))) '合格数量
                                        oForm.Items.Item("QuaQty").Enabled = True
                                        oForm.Items.Item("FaiQty").Enabled = True
                                        oForm.Items.Item("ScrQty").Enabled = True
                                    End If

                                    ' Failed and scrap quantities always start at 0 after a load,
                                    ' so figures from a previous line cannot carry over.
                                    odbds_Head.SetValue("U_FaiQty", 0, CStr(0)) '不合格数量
                                    odbds_Head.SetValue("U_ScrQty", 0, CStr(0)) '报废数量
                                    ' Resetting the time to 0 before the proc call below means a
                                    ' failed call leaves 0 rather than a stale figure.
                                    odbds_Head.SetValue("U_NSumTime", 0, CStr(0))
                                    ' Unfreezing here, after all field values are set, shows the
                                    ' loaded data in one redraw.
                                    oForm.Freeze(False)
                                End Try
                                '显示总工时 数量 
                                Try
                                    ' Time is computed when the qualified quantity is above 0, or
                                    ' always when FirsttestFeedback is False. If the proc or a
                                    ' conversion throws, the exception is swallowed and NSumTime
                                    ' keeps the 0 set just above.
                                    If CDbl(oForm.Items.Item("QuaQty").Specific.String) > 0 OrElse MMS_INIT.FirsttestFeedback = False Then
                                        ' Every proc argument is read back from the form fields
                                        ' just filled, not from orow, so these values match what
                                        ' the user sees.
                                        Dim sBan As String = Trim(oForm.Items.Item("Shift").Specific.String)
                                        Dim sPGroupCode As String = Trim(oForm.Items.Item("RTCode").Specific.String)
                                        ' OPOrder is converted to an Integer and a blank field
                                        ' becomes 0. The value is passed unquoted to the proc.
                                        Dim iResNum As Integer = IIf(Trim(oForm.Items.Item("OPOrder").Specific.String) = "", 0, oForm.Items.Item("OPOrder").Specific.String)
                                        Dim sResCode As String = Trim(oForm.Items.Item("OPCode").Specific.String)
                                        Dim ItemCode As String = Trim(oForm.Items.Item("ItemCode").Specific.String)
                                        Dim JLID As String = Trim(Trim(oForm.Items.Item("PLDoc").Specific.String))
                                        ' IIf returns an Object, and assigning it to a Double
                                        ' converts the field text. A blank field becomes 0.
                                        Dim SQty As Double = IIf(Trim(oForm.Items.Item("SQty").specific.string) = "", 0, oForm.Items.Item("SQty").specific.string)
                                        Dim QuaQty As Double = IIf(Trim(oForm.Items.Item("QuaQty").specific.string) = "", 0, oForm.Items.Item("QuaQty").specific.string)
                                        Dim STime As Double = IIf(Trim(oForm.Items.Item("STime").specific.string) = "", 0, oForm.Items.Item("STime").specific.string)
                                        Dim PTime As Double = IIf(Trim(oForm.Items.Item("PTime").specific.string) = "", 0, oForm.Items.Item("PTime").specific.string)
                                        Dim JOBDocNum As String = Trim(oForm.Items.Item("JobDoc").Specific.String)
                                        ' DODCode and ItemArea are not set by this one-field load.
                                        ' They keep whatever the header held before, typically
                                        ' empty and 0.
                                        Dim DoDCode As String = Trim(oForm.Items.Item("DODCode").Specific.String)
                                        Dim ItemArea As Double = IIf(Trim(oForm.Items.Item("ItemArea").specific.string) = "", 0, oForm.Items.Item("ItemArea").specific.string)

                                        ' SJ_MMS_SumTime takes its arguments in this order: SQty,
                                        ' QuaQty, STime, PTime, PLDoc, JobDoc, shift, route code,
                                        ' operation order, operation code, DODCode, ItemArea. Text
                                        ' arguments are quoted through SqlText and numbers are
                                        ' inserted bare. The first column of the first returned
                                        ' row becomes NSumTime, and no row gives 0.
                                        sSQL = "EXEC SJ_MMS_SumTime " & SQty & "," & QuaQty & "," & STime & "," & PTime & ",'" & SqlText(JLID) & "','" & SqlText(JOBDocNum) & "','" & SqlText(sBan) & "','" & SqlText(sPGroupCode) & "'," & iResNum & ",'" & SqlText(sResCode) & "','" & SqlText(DoDCode) & "'," & ItemArea & ""

                                        ' The report-line rows in orow are no longer needed, so
                                        ' the variable is reused for the proc result.
                                        orow = PublicFun.Get_DataRow(sSQL, Connection, "")
                                        If orow.Length > 0 Then
                                            ' The first column of the first row is written as the
                                            ' time shown in NSumTime. The save later adds this
                                            ' value to all three documents.
                                            oForm.Items.Item("NSumTime").Specific.String = orow(0)(0)
                                        Else
                                            oForm.Items.Item("NSumTime").Specific.String = 0
                                        End If
                                    Else
                                        oForm.Items.Item("NSumTime").Specific.String = 0 '总工时
                                    End If
                                Catch ex As Exception

                                End Try
                            Else
                                ' No open line was found, or every line is already fully checked.
                                ' The loaded data is cleared but RWDoc is kept.
                                SboApplication.SetStatusBarMessage("未找到当前报工单数据或当前选择已经检验完成!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                ' Clear_FormData keeps the typed report number, so the user can
                                ' correct the line or wait for confirmation and load again.
                                Clear_FormData(oForm)
                                BubbleEvent = False
                                Exit Sub
                            End If
                        ElseIf Trim(oForm.Items.Item("RWDoc").Specific.String) <> "" And Trim(oForm.Items.Item("RWLineId").Specific.String) <> "" Then
                            ' This query is the same as the one above, restricted to one LineId.
                            ' It also fetches DODCode and ItemArea, which the proc receives, and
                            ' it checks the report status as above.
                            sSQL = " SELECT ISNULL(T1.DocEntry,'') 报工单号, " & vbCrLf & _
                                   vbTab & "   ISNULL(T1.U_PLDoc,'') 排版单号, " & vbCrLf & _
                                   vbTab & "   ISNULL(T1.U_Status,'') 单据状态, " & vbCrLf & _
                                   vbTab & "   ISNULL(T0.LineId,'') 报工行号, " & vbCrLf & _
                                   "       ISNULL(T0.U_SGDoc,'') 施工单号, " & vbCrLf & _
                                   "       ISNULL(T0.U_DocType,'') 施工单类型, " & vbCrLf & _
                                   "       ISNULL(T0.U_WODoc,'') 生产单号,  " & vbCrLf & _
                                   "       ISNULL(T0.U_ProQty,0) 加工数量, " & vbCrLf & _
                                   "       ISNULL(T0.U_NFeeQty,0) 本次报工数量, " & vbCrLf & _
                                   "       ISNULL(T0.U_ItemCode,'') 物料代码, " & vbCrLf & _
                                   "       ISNULL(T0.U_ItemName,'') 物料描述, " & vbCrLf & _
                                   "       ISNULL(T0.U_ModeSpec,'') 规格型号, " & vbCrLf & _
                                   "       ISNULL(T0.U_RTCode,'') 工艺代码, " & vbCrLf & _
                                   "       ISNULL(T0.U_RTName,'') 工艺名称, " & vbCrLf & _
                                   "       ISNULL(T0.U_OPOrder,'') 工序序号, " & vbCrLf & _
                                   "       ISNULL(T0.U_OPCode,'') 工序代码, " & vbCrLf & _
                                   "       ISNULL(T0.U_OPName,'') 工序名称, " & vbCrLf & _
                                   "       ISNULL(T0.U_OPDesc,'') 工序内容, " & vbCrLf & _
                                   "       ISNULL(T0.U_Shift,'') 班组编码, " & vbCrLf & _
                                   "       ISNULL(T0.U_WCRes,'') 机群代码, " & vbCrLf & _
                                   "       ISNULL(T0.U_IsCheck,'N') 是否检验, " & vbCrLf & _
                                   "       ISNULL(T0.U_CheckDoc,'') 检验模版, " & vbCrLf & _
                                   "       ISNULL(T0.U_OPType,'E') 检验类型, " & vbCrLf & _
                                   "       ISNULL(T0.U_DODCode,'') 难度等级, " & vbCrLf & _
                                   "       ISNULL(T0.U_ItemArea,0) 工件面积, " & vbCrLf & _
                                   "       ISNULL(T0.U_FrPRFB,'') 来源报工单,ISNULL(T0.U_STime,0)  单件标准工时, ISNULL(T0.U_PTime,0)  准备时间 " & vbCrLf & _
                                   " FROM [@SJ_MMSFBAK1] T0 JOIN [@SJ_MMSFBAK] T1 ON T0.DocEntry = T1.DocEntry WHERE ISNULL(T0.U_NFeeQty,0) - ISNULL(T0.U_CheckQty,0) > 0 And T0.DocEntry = '" & SqlText(Trim(oForm.Items.Item("RWDoc").Specific.String)) & "' And T0.LineId = '" & SqlText(Trim(oForm.Items.Item("RWLineId").Specific.String)) & "' "

                            ' At most one row can come back, since DocEntry and LineId identify a
                            ' single report line.
                            orow = PublicFun.Get_DataRow(sSQL, Connection, "")
                            If orow.Length > 0 Then
                                ' The status check precedes any write to the form, so an
                                ' unconfirmed report leaves the header untouched.
                                If Trim(orow(0)("单据状态")) <> "Y" Then
                                    SboApplication.SetStatusBarMessage("当前报工单未确认,请在报工模块确认后再进行质检操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                    BubbleEvent = False
                                    Exit Sub
                                End If

                                ' This Try mirrors the one-line load above. Its Finally applies
                                ' the same quantity defaults and unfreezes the form.
                                Try
                                    oForm.Freeze(True)
                                    odbds_Det.Clear() '清空原有缓存数据
                                    odbds_Head.SetValue("U_ItemCode", 0, CStr(orow(0)("物料代码"))) '物料代码
                                    odbds_Head.SetValue("U_ItemName", 0, CStr(orow(0)("物料描述"))) '物料描述
                                    odbds_Head.SetValue("U_ModeSpec", 0, CStr(orow(0)("规格型号"))) '规格型号
                                    odbds_Head.SetValue("U_WODoc", 0, CStr(orow(0)("生产单号"))) '生产单号
                                    odbds_Head.SetValue("U_JobDoc", 0, CStr(orow(0)("施工单号"))) '施工单号
                                    odbds_Head.SetValue("U_RWDoc", 0, CStr(orow(0)("报工单号"))) '任务单号
                                    odbds_Head.SetValue("U_RWLineId", 0, CStr(orow(0)("报工行号"))) '任务行号
                                    odbds_Head.SetValue("U_DocType", 0, CStr(orow(0)("施工单类型"))) '施工单类型
                                    odbds_Head.SetValue("U_SQty", 0, CStr(orow(0)("加工数量"))) '加工数量
                                    odbds_Head.SetValue("U_NFeeQty", 0, CStr(orow(0)("本次报工数量"))) '本次报工数量
                                    odbds_Head.SetValue("U_RTCode", 0, CStr(orow(0)("工艺代码"))) '工艺代码
                                    odbds_Head.SetValue("U_RTName", 0, CStr(orow(0)("工艺名称"))) '工艺名称
                                    odbds_Head.SetValue("U_OPOrder", 0, CStr(orow(0)("工序序号"))) '工序序号
                                    odbds_Head.SetValue("U_OPCode", 0, CStr(orow(0)("工序代码"))) '工序代码
                                    odbds_Head.SetValue("U_OPName", 0, CStr(orow(0)("工序名称"))) '工序名称
                                    odbds_Head.SetValue("U_FrPRFB", 0, CStr(orow(0)("来源报工单"))) '来源报工单
                                    odbds_Head.SetValue("U_IsCheck", 0, CStr(orow(0)("是否检验"))) '是否检验
                                    odbds_Head.SetValue("U_OPType", 0, CStr(orow(0)("检验类型"))) '检验类型
                                    odbds_Head.SetValue("U_STime", 0, CStr(orow(0)("单件标准工时")))
                                    odbds_Head.SetValue("U_PTime", 0, CStr(orow(0)("准备时间")))
                                    odbds_Head.SetValue("U_Shift", 0, CStr(orow(0)("班组编码"))) '班组编码
                                    odbds_Head.SetValue("U_WCRes", 0, CStr(orow(0)("机群代码"))) '机群代码
                                    odbds_Head.SetValue("U_PLDoc", 0, CStr(orow(0)("排版单号"))) '排版单号
                                    ' Difficulty code and item area are loaded only on this path,
                                    ' so the proc call below receives real values for them.
                                    odbds_Head.SetValue("U_DODCode", 0, CStr(orow(0)("难度等级")))
                                    odbds_Head.SetValue("U_ItemArea", 0, CStr(orow(0)("工件面积")))
                                    oForm.DataSources.UserDataSources.Item("SRWDoc").Value = Trim(oForm.Items.Item("RWDoc").Specific.String) '报工单暂存
                                    ' Here SRWLine copies the typed RWLineId text, so the save
                                    ' check compares the field with itself as loaded.
                                    oForm.DataSources.UserDataSources.Item("SRWLine").Value = Trim(oForm.Items.Item("RWLineId").Specific.String) '报工行号暂存


                                    If Trim(orow(0)("检验模版")) <> "" Then
                                        Sql = " SELECT  ISNULL(T0.U_ImageName,'') 检图名称, " + vbCrLf + _
                                              " " + vbTab + vbTab + "ISNULL(T0.U_ImageTT,'') 检图路径, " + vbCrLf + _
                                              " " + vbTab + vbTab + "ISNULL(T1.U_CheckPoint,'') 检验点, " + vbCrLf + _
                                              " " + vbTab + vbTab + "ISNULL(T1.U_InspeCode,'') 检验项代码, " + vbCrLf + _
                                              " " + vbTab + vbTab + "ISNULL(T1.U_InspeName,'') 检验项描述, " + vbCrLf + _
                                              " " + vbTab + vbTab + "ISNULL(T1.U_InspeType,'') 检验类别, " + vbCrLf + _
                                              " " + vbTab + vbTab + "ISNULL(T1.U_FieldType,'') 检验值类型, " + vbCrLf + _
                                              " " + vbTab + vbTab + "ISNULL(T1.U_TolUpLim,0) 公差上限, " + vbCrLf + _
                                              " " + vbTab + vbTab + "ISNULL(T1.U_TolLowLim,0) 公差下限, " + vbCrLf + _
                                              " " + vbTab + vbTab + "ISNULL(T1.U_RequirVal,0) 要求数值, " + vbCrLf + _
                                              " " + vbTab + vbTab + "ISNULL(T1.U_SubRemark,'') 备注 " + vbCrLf + _
                                              " FROM [@SJ_MMSMMTS] T0 LEFT JOIN [@SJ_MMSMMTS1] T1 ON T0.DocEntry = T1.DocEntry " + vbCrLf + _
                                              " WHERE T0.DocEntry = '" & SqlText(Trim(orow(0)("检验模版"))) & "'"
                                        ' An empty result means the template header row was not
                                        ' found, and the matrix gets a single blank row.
                                        orow1 = PublicFun.Get_DataRow(Sql, Connection, "")
                                        If orow1.Length > 0 Then
                                            odbds_Head.SetValue("U_ImageName", 0, Trim(orow1(0)("检图名称"))) '检图名称
                                            For i As Integer = 0 To orow1.Length - 1
                                                odbds_Det.InsertRecord(i)
                                                odbds_Det.SetValue("U_CheckPoint", i, CStr(orow1(i)("检验点")))
                                                odbds_Det.SetValue("U_InspeCode", i, CStr(orow1(i)("检验项代码")))
                                                odbds_Det.SetValue("U_InspeName", i, CStr(orow1(i)("检验项描述")))
                                                odbds_Det.SetValue("U_InspeType", i, CStr(orow1(i)("检验类别")))
                                                odbds_Det.SetValue("U_FieldType", i, CStr(orow1(i)("检验值类型")))
                                                odbds_Det.SetValue("U_TolUpLim", i, CStr(orow1(i)("公差上限"))) '公差上限
                                                odbds_Det.SetValue("U_TolLowLim", i, CStr(orow1(i)("公差下限"))) '公差下限
                                                odbds_Det.SetValue("U_RequirVal", i, CStr(orow1(i)("要求数值"))) '要求数值
                                                odbds_Det.SetValue("U_SubRemark", i, CStr(orow1(i)("备注"))) '备注
                                            Next
                                            ' The matrix reload follows the loop, so all template
                                            ' lines show together.
                                            oMatrix.LoadFromDataSource()
                                            oForm.Items.Item("ImageTT").Specific.Picture = Trim(orow1(0)("检图路径"))
                                        Else
                                            oMatrix.Clear()
                                            oMatrix.AddRow(1)
                                        End If
                                    Else
                                        oMatrix.Clear()
                                        oMatrix.AddRow(1)
                                    End If
                                Catch ex As Exception

                                Finally
                                    ' OPType D fixes check and qualified quantities at 1 as in the
                                    ' other path. The result combo then moves that piece between
                                    ' qualified and failed.
                                    If orow(0)("检验类型") = "D" Then
                                        odbds_Head.SetValue("U_ChkQty", 0, CStr(1)) '检验数量
                                        odbds_Head.SetValue("U_QuaQty", 0, CStr(1)) '合格数量
                                        oForm.Items.Item("QuaQty").Enabled = False
                                        oForm.Items.Item("FaiQty").Enabled = False
                                        oForm.Items.Item("ScrQty").Enabled = False
                                    Else
                                        odbds_Head.SetValue("U_ChkQty", 0, CStr(orow(0)("本次报工数量"))) '检验数量
                                        odbds_Head.SetValue("U_QuaQty", 0, CStr(orow(0)("本次报工数量"))) '合格数量
                                        oForm.Items.Item("QuaQty").Enabled = True
                                        oForm.Items.Item("FaiQty").Enabled = True
                                        oForm.Items.Item("ScrQty").Enabled = True
                                    End If

                                    odbds_Head.SetValue("U_FaiQty", 0, CStr(0)) '不合格数量
                                    odbds_Head.SetValue("U_ScrQty", 0, CStr(0)) '报废数量
                                    odbds_Head.SetValue("U_NSumTime", 0, CStr(0))
                                    oForm.Freeze(False)
                                End Try
                                '显示总工时 数量
                                Try
                                    ' A blank QuaQty makes CDbl throw, so the time stays at the 0
                                    ' set in the Finally above.
                                    If CDbl(oForm.Items.Item("QuaQty").Specific.String) > 0 OrElse MMS_INIT.FirsttestFeedback = False Then
                                        Dim sBan As String = Trim(oForm.Items.Item("Shift").Specific.String)
                                        Dim sPGroupCode As String = Trim(oForm.Items.Item("RTCode").Specific.String)
                                        Dim iResNum As Integer = IIf(Trim(oForm.Items.Item("OPOrder").Specific.String) = "", 0, oForm.Items.Item("OPOrder").Specific.String)
                                        Dim sResCode As String = Trim(oForm.Items.Item("OPCode").Specific.String)
                                        Dim ItemCode As String = Trim(oForm.Items.Item("ItemCode").Specific.String)
                                        Dim JLID As String = Trim(Trim(oForm.Items.Item("PLDoc").Specific.String))
                                        Dim SQty As Double = IIf(Trim(oForm.Items.Item("SQty").specific.string) = "", 0, oForm.Items.Item("SQty").specific.string)
                                        Dim QuaQty As Double = IIf(Trim(oForm.Items.Item("QuaQty").specific.string) = "", 0, oForm.Items.Item("QuaQty").specific.string)
                                        Dim STime As Double = IIf(Trim(oForm.Items.Item("STime").specific.string) = "", 0, oForm.Items.Item("STime").specific.string)
                                        Dim PTime As Double = IIf(Trim(oForm.Items.Item("PTime").specific.string) = "", 0, oForm.Items.Item("PTime").specific.string)
                                        Dim JOBDocNum As String = Trim(oForm.Items.Item("JobDoc").Specific.String)
                                        Dim DoDCode As String = Trim(oForm.Items.Item("DODCode").Specific.String)
                                        Dim ItemArea As Double = IIf(Trim(oForm.Items.Item("ItemArea").specific.string) = "", 0, oForm.Items.Item("ItemArea").specific.string)

                                        sSQL = "EXEC SJ_MMS_SumTime " & SQty & "," & QuaQty & "," & STime & "," & PTime & ",'" & SqlText(JLID) & "','" & SqlText(JOBDocNum) & "','" & SqlText(sBan) & "','" & SqlText(sPGroupCode) & "'," & iResNum & ",'" & SqlText(sResCode) & "','" & SqlText(DoDCode) & "'," & ItemArea & ""
                                        ' The proc receives the same twelve arguments in the same
                                        ' order as in the one-line load.
                                        orow = PublicFun.Get_DataRow(sSQL, Connection, "")
                                        If orow.Length > 0 Then
                                            ' The proc's result replaces the 0 written in the
                                            ' Finally, and the user can still overwrite it before
                                            ' saving.
                                            oForm.Items.Item("NSumTime").Specific.String = orow(0)(0)
                                        Else
                                            oForm.Items.Item("NSumTime").Specific.String = 0
                                        End If
                                    Else
                                        oForm.Items.Item("NSumTime").Specific.String = 0 '总工时
                                    End If
                                Catch ex As Exception

                                End Try
                            Else
                                SboApplication.SetStatusBarMessage("未找到当前报工单数据或当前选择已经检验完成!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                Clear_FormData(oForm)
                                BubbleEvent = False
                                Exit Sub
                            End If
                        End If
                    ElseIf pVal.ItemUID = "SumTime" And pVal.BeforeAction = False Then
                        ' Recomputing time writes to NSumTime, so it is allowed only in add mode,
                        ' like the load.
                        If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                            SboApplication.SetStatusBarMessage("请在添加模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            BubbleEvent = False
                            Exit Sub
                        End If
                        ' Focus is moved to WL_XL before QuaQty is read.
                        oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                        ' A negative qualified quantity is reset to 0 together with the time. Zero
                        ' gives time 0. A positive value calls the proc only when
                        ' FirsttestFeedback is False; otherwise the time field is left as it is.
                        If IIf(Trim(oForm.Items.Item("QuaQty").specific.string) = "", 0, oForm.Items.Item("QuaQty").specific.string) < 0 Then
                            ' The status bar shows an error, and both QuaQty and NSumTime are
                            ' reset to 0 before exiting.
                            SboApplication.SetStatusBarMessage("计算定额，合格数量必须大于0！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            oForm.Items.Item("QuaQty").Specific.string = 0
                            oForm.Items.Item("NSumTime").Specific.string = 0
                            BubbleEvent = False
                            Exit Sub
                        ElseIf IIf(Trim(oForm.Items.Item("QuaQty").specific.string) = "", 0, oForm.Items.Item("QuaQty").specific.string) = 0 Then
                            ' A qualified quantity of 0 yields no time, and the proc is not
                            ' called.
                            oForm.Items.Item("NSumTime").Specific.string = 0
                        Else
                            ' These locals mirror the proc arguments used by the load branches and
                            ' are filled only when the proc will be called.
                            Dim sBan As String
                            Dim sPGroupCode As String
                            Dim iResNum As Integer
                            Dim sResCode As String
                            Dim ItemCode As String
                            Dim JLID As String
                            Dim SQty As Double
                            Dim QuaQty As Double
                            Dim STime As Double
                            Dim PTime As Double
                            Dim JOBDocNum As String
                            Dim DoDCode As String
                            Dim ItemArea As Double
                            ' With FirsttestFeedback True, a positive quantity leaves NSumTime
                            ' unchanged, so the value from the load or typed by the user is kept.
                            If MMS_INIT.FirsttestFeedback = False Then
                                sBan = Trim(oForm.Items.Item("Shift").Specific.String)
                                sPGroupCode = Trim(oForm.Items.Item("RTCode").Specific.String)
                                iResNum = IIf(Trim(oForm.Items.Item("OPOrder").Specific.String) = "", 0, oForm.Items.Item("OPOrder").Specific.String)
                                sResCode = Trim(oForm.Items.Item("OPCode").Specific.String)
                                ItemCode = Trim(oForm.Items.Item("ItemCode").Specific.String)
                                JLID = Trim(Trim(oForm.Items.Item("PLDoc").Specific.String))
                                SQty = IIf(Trim(oForm.Items.Item("SQty").specific.string) = "", 0, oForm.Items.Item("SQty").specific.string)
                                QuaQty = IIf(Trim(oForm.Items.Item("QuaQty").specific.string) = "", 0, oForm.Items.Item("QuaQty").specific.string)
                                STime = IIf(Trim(oForm.Items.Item("STime").specific.string) = "", 0, oForm.Items.Item("STime").specific.string)
                                PTime = IIf(Trim(oForm.Items.Item("PTime").specific.string) = "", 0, oForm.Items.Item("PTime").specific.string)
                                JOBDocNum = Trim(oForm.Items.Item("JobDoc").Specific.String)
                                DoDCode = Trim(oForm.Items.Item("DODCode").Specific.String)
                                ItemArea = IIf(Trim(oForm.Items.Item("ItemArea").specific.string) = "", 0, oForm.Items.Item("ItemArea").specific.string)

                                ' The EXEC text is built exactly as in the load branches, so all
                                ' three call sites must change together if the proc's arguments
                                ' change.
                                sSQL = "EXEC SJ_MMS_SumTime " & SQty & "," & QuaQty & "," & STime & "," & PTime & ",'" & SqlText(JLID) & "','" & SqlText(JOBDocNum) & "','" & SqlText(sBan) & "','" & SqlText(sPGroupCode) & "'," & iResNum & ",'" & SqlText(sResCode) & "','" & SqlText(DoDCode) & "'," & ItemArea & ""

                                orow = PublicFun.Get_DataRow(sSQL, Connection, "")
                                ' No returned row gives 0 rather than keeping the previous time.
                                If orow.Length > 0 Then
                                    oForm.Items.Item("NSumTime").Specific.String = orow(0)(0)
                                Else
                                    oForm.Items.Item("NSumTime").Specific.String = 0
                                End If
                            End If

                        End If

                    End If
                ' Validate fires when a field loses focus after editing. pVal.ItemChanged limits
                ' the work below to real changes.
                Case SAPbouiCOM.BoEventTypes.et_VALIDATE
                    ' The form is fetched again by FormUID, because the Click case may have
                    ' reassigned oForm for an earlier event.
                    oForm = SboApplication.Forms.Item(FormUID)
                    ' Changing the report number clears everything loaded for the previous report.
                    ' This keeps the header from mixing two reports before the save-time SRWDoc
                    ' check.
                    If pVal.ItemUID = "RWDoc" And pVal.ItemChanged Then
                        ' Clear_FormData runs on every changed RWDoc, so the line number,
                        ' quantities and matrix from the previous report are gone before the next
                        ' load.
                        Clear_FormData(oForm)
                    ElseIf pVal.ItemUID = "QuaQty" And pVal.ItemChanged Then
                        ' Focus moves to WL_XL before QuaQty is read here too, as in the SumTime
                        ' button branch.
                        oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                        ' Editing the qualified quantity recomputes the time by the same rules as
                        ' the SumTime button.
                        If IIf(Trim(oForm.Items.Item("QuaQty").specific.string) = "", 0, oForm.Items.Item("QuaQty").specific.string) < 0 Then
                            ' In this event BubbleEvent = False refuses the validation, so the
                            ' cursor stays on QuaQty after it has been reset to 0.
                            SboApplication.SetStatusBarMessage("计算定额，合格数量必须大于0！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            oForm.Items.Item("QuaQty").Specific.string = 0
                            oForm.Items.Item("NSumTime").Specific.string = 0
                            BubbleEvent = False
                            Exit Sub
                        ElseIf IIf(Trim(oForm.Items.Item("QuaQty").specific.string) = "", 0, oForm.Items.Item("QuaQty").specific.string) = 0 Then
                            oForm.Items.Item("NSumTime").Specific.string = 0
                        Else
                            Dim sBan As String
                            Dim sPGroupCode As String
                            Dim iResNum As Integer
                            Dim sResCode As String
                            Dim ItemCode As String
                            Dim JLID As String
                            Dim SQty As Double
                            Dim QuaQty As Double
                            Dim STime As Double
                            Dim PTime As Double
                            Dim JOBDocNum As String
                            Dim DoDCode As String
                            Dim ItemArea As Double
                            ' With FirsttestFeedback True, editing QuaQty does not recompute the
                            ' time, and NSumTime keeps its last value.
                            If MMS_INIT.FirsttestFeedback = False Then
                                sBan = Trim(oForm.Items.Item("Shift").Specific.String)
                                sPGroupCode = Trim(oForm.Items.Item("RTCode").Specific.String)
                                iResNum = IIf(Trim(oForm.Items.Item("OPOrder").Specific.String) = "", 0, oForm.Items.Item("OPOrder").Specific.String)
                                sResCode = Trim(oForm.Items.Item("OPCode").Specific.String)
                                ItemCode = Trim(oForm.Items.Item("ItemCode").Specific.String)
                                JLID = Trim(Trim(oForm.Items.Item("PLDoc").Specific.String))
                                SQty = IIf(Trim(oForm.Items.Item("SQty").specific.string) = "", 0, oForm.Items.Item("SQty").specific.string)
                                QuaQty = IIf(Trim(oForm.Items.Item("QuaQty").specific.string) = "", 0, oForm.Items.Item("QuaQty").specific.string)
                                STime = IIf(Trim(oForm.Items.Item("STime").specific.string) = "", 0, oForm.Items.Item("STime").specific.string)
                                PTime = IIf(Trim(oForm.Items.Item("PTime").specific.string) = "", 0, oForm.Items.Item("PTime").specific.string)
                                JOBDocNum = Trim(oForm.Items.Item("JobDoc").Specific.String)
                                DoDCode = Trim(oForm.Items.Item("DODCode").Specific.String)
                                ItemArea = IIf(Trim(oForm.Items.Item("ItemArea").specific.string) = "", 0, oForm.Items.Item("ItemArea").specific.string)

                                ' The result of this call overwrites NSumTime, so editing QuaQty
                                ' after typing a time replaces the typed time.
                                sSQL = "EXEC SJ_MMS_SumTime " & SQty & "," & QuaQty & "," & STime & "," & PTime & ",'" & SqlText(JLID) & "','" & SqlText(JOBDocNum) & "','" & SqlText(sBan) & "','" & SqlText(sPGroupCode) & "'," & iResNum & ",'" & SqlText(sResCode) & "','" & SqlText(DoDCode) & "'," & ItemArea & ""

                                orow = PublicFun.Get_DataRow(sSQL, Connection, "")
                                If orow.Length > 0 Then
                                    oForm.Items.Item("NSumTime").Specific.String = orow(0)(0)
                                Else
                                    oForm.Items.Item("NSumTime").Specific.String = 0
                                End If
                            End If

                        End If
                    End If
                ' The pressed event with ActionSuccess True occurs only after SAP has stored the
                ' inspection, which is why the batch runs here and not at the click.
                Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                    ' This branch runs after the add has succeeded. The batch built before the add
                    ' is executed here. Any exception is shown on the status bar; if the batch fails the
                    ' inspection stays saved while the report line, task and job order keep their
                    ' old values. Set_FormData then restamps date, user and time for the next
                    ' entry.
                    If pVal.ItemUID = "1" And pVal.BeforeAction = False And pVal.ActionSuccess = True Then
                        '保存数据后更新源单
                        If oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                            Try
                                If OnlyStr <> "" Then
                                    ' The three statements run as one command text through
                                    ' PublicFun.RecordSet. Its rows are not read.
                                    Call PublicFun.RecordSet(OnlyStr, Connection, "")
                                End If
                                ' Restamping happens only when the batch did not throw, because an
                                ' exception jumps straight to the Catch.
                                Set_FormData(oForm)
                            Catch ex As Exception
                                ' The message quotes the exception text. OnlyStr is not cleared
                                ' here, and the next click on item 1 clears it.
                                SboApplication.SetStatusBarMessage("源单更新失败：" & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                            End Try
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_COMBO_SELECT
                    ' The header data source is read and written directly here, so the bound
                    ' quantity fields update without separate item writes.
                    Dim odbds_Head As SAPbouiCOM.DBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_MMSQCLS")
                    ' For OPType D the result combo drives the one-piece quantities. Y gives 1
                    ' qualified, 0 failed and scrap locked at 0. N gives 0 qualified and 1 failed,
                    ' with scrap editable. Either way, ChkQty 1 = QuaQty + FaiQty still holds for
                    ' the save check.
                    If pVal.ItemUID = "EndResult" And pVal.BeforeAction = False Then
                        Try
                            oForm.Freeze(True)
                            ' Result Y for OPType D: one qualified piece, nothing failed, and
                            ' scrap locked at 0 so the save check on scrap cannot fire.
                            If Trim(odbds_Head.GetValue("U_EndResult", 0)) = "Y" And Trim(odbds_Head.GetValue("U_OPType", 0)) = "D" Then
                                odbds_Head.SetValue("U_QuaQty", 0, CStr(1))
                                odbds_Head.SetValue("U_FaiQty", 0, CStr(0))
                                odbds_Head.SetValue("U_ScrQty", 0, CStr(0))
                                oForm.Items.Item("ScrQty").Enabled = False
                            ElseIf Trim(odbds_Head.GetValue("U_EndResult", 0)) = "N" And Trim(odbds_Head.GetValue("U_OPType", 0)) = "D" Then
                                ' Result N for OPType D: one failed piece. Scrap is enabled so the
                                ' user can enter 0 or 1, and the save check refuses more than 1.
                                odbds_Head.SetValue("U_QuaQty", 0, CStr(0))
                                odbds_Head.SetValue("U_FaiQty", 0, CStr(1))
                                oForm.Items.Item("ScrQty").Enabled = True
                            End If
                        Catch ex As Exception

                        Finally
                            ' The Finally guarantees the form is unfrozen even when a SetValue
                            ' throws and the exception is swallowed.
                            oForm.Freeze(False)
                        End Try
                    End If
                ' The close confirmation runs only in the before-action phase, where cancelling
                ' through BubbleEvent is possible.
                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    ' Any close not preceded by a click on item 2 is cancelled and the user is
                    ' asked to confirm. Clicking item 2 goes through the click handler, which
                    ' stores "2" in sItemUID, so the close it triggers passes. sItemUID is then
                    ' emptied for the next time.
                    If sItemUID <> "2" And pVal.BeforeAction = True Then
                        ' The close is cancelled first. A confirmed close is then repeated through
                        ' item 2 instead of letting this event go through.
                        BubbleEvent = False
                        Try
                            ' The form is shown so the message box appears over a visible form.
                            oForm.Visible = True
                            ' MessageBox returns the 1-based number of the button pressed. 1 is
                            ' the first button, which confirms the close.
                            If SboApplication.MessageBox("是否关闭当前窗体?", 1, "是", "取消") = 1 Then
                                ' The form is hidden before the programmatic click on item 2. That
                                ' click passes through the Click case, sets sItemUID to "2", and
                                ' lets the resulting close through.
                                oForm.Visible = False
                                oForm.Items.Item("2").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                ' Emptying sItemUID means the next close attempt asks again.
                                sItemUID = ""
                            End If
                        Catch ex As Exception

                        End Try
                    End If
                ' A link arrow in the InspeCode column opens the inspection-item master form for
                ' that row's code.
                Case SAPbouiCOM.BoEventTypes.et_MATRIX_LINK_PRESSED
                    If pVal.ItemUID = "Mat1" Then
                        If pVal.ColUID = "InspeCode" And pVal.BeforeAction = False Then
                            oMatrix = oForm.Items.Item("Mat1").Specific()
                            ' The cell text of the clicked row (pVal.Row) is looked up in
                            ' SJ_MMSINIS. Nothing opens when the code is unknown.
                            sSQL = " select Code from [@SJ_MMSINIS] where Code = '" & SqlText(Trim(oMatrix.Columns.Item("InspeCode").Cells.Item(pVal.Row).Specific.string)) & "'"
                            RecordSet = PublicFun.RecordSet(sSQL, Connection, "")
                            If RecordSet.Length > 0 Then
                                Dim oInspeForm As SAPbouiCOM.Form
                                ' The master form opens with the found code placed in its
                                ' InspeCode item.
                                oInspeForm = PublicFun.FormCreate_MasterUDO(SboApplication, [Assembly].GetExecutingAssembly.GetManifestResourceStream("MMS.检验项目.xml"), RecordSet(0)(0), FormCount, "InspeCode", MMS_INIT.sTitleKeyName)
                                oForm = oInspeForm
                                oForm.Visible = True
                            End If
                        End If
                    End If
            End Select
        Catch ex As Exception
            ' This catch covers every case, so no exception from this handler reaches the caller.
            SboApplication.SetStatusBarMessage(ex.ToString(), SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try

    End Sub

    ''' <summary>
    ''' Only menu 1292, after the action, is handled. Every other menu event passes through
    ''' untouched.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        If pVal.MenuUID = "1292" And pVal.BeforeAction = False Then
            Dim oForm As SAPbouiCOM.Form
            ' The active form is used because menu events carry no form UID. The menu is assumed
            ' to act on this inspection form when it is in front.
            oForm = SboApplication.Forms.ActiveForm()
            ' A row is added to Mat1 backed by the line data source, with InspeCode given as the
            ' key column.
            Call PublicFun.Menu_Add_MatrixRow("@SJ_MMSQCLS1", "Mat1", oForm, "InspeCode", "")
        End If
    End Sub

    ''' <summary>
    ''' The layout key is the DocEntry of the active form, so printing uses the current inspection.
    ''' </summary>
    Public Sub LayoutKeyInfo(ByRef BOInfo As SAPbouiCOM.LayoutKeyInfo, ByRef BubbleEvent As Boolean)

        Dim oForm As SAPbouiCOM.Form

        ' The active form is read rather than a stored reference, so the key follows whichever
        ' inspection form is in front.
        oForm = SboApplication.Forms.ActiveForm()
        ' When DocEntry is empty, as on an unsaved form, the layout key is empty.
        BOInfo.LayoutKey = oForm.Items.Item("DocEntry").Specific.string

    End Sub

    ''' <summary>
    ''' Non-superusers whose right for MPS_QCLS is "F" get all modes. Other non-superusers get view
    ''' and find only, opening in OK mode. Superusers keep the modes defined in the form XML.
    ''' </summary>
    Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, ByVal docFormXml As String, ByVal bModule As Boolean)

        Dim oForm As SAPbouiCOM.Form
        ' The form is built during the before-action phase of the menu event, and the after-action
        ' phase does nothing here.
        If pVal.BeforeAction = True Then
            ' The XML resource named by docFormXml is loaded with added fields. FormCount is
            ' passed so each opened copy gets its own UID.
            oForm = PublicFun.FormCreate_AddFields(SboApplication, [Assembly].GetExecutingAssembly.GetManifestResourceStream(docFormXml), FormCount, Connection, "", MMS_INIT.sTitleKeyName)
            ' Superusers skip the rights lookup and keep the modes the form XML defines.
            If PublicFun.Check_IsSuperUser(SboApplication.Company.UserName, Connection) = False Then
                ' Only a right value of exactly "F" grants every mode, and any other value falls
                ' to the view-and-find branch.
                If PublicFun.Get_FormRight("MPS_QCLS", SboApplication.Company.UserName, Connection) = "F" Then
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_All
                Else
                    ' The mode is set to OK before restricting the supported modes, so the form
                    ' does not open in add mode.
                    oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_View
                    ' The mode flags combine by addition, so the form supports view plus find.
                    oForm.SupportedModes += SAPbouiCOM.BoAutoFormMode.afm_Find
                End If
            Else

            End If
            ' The date, user and time stamps are set before the form is shown, so they appear on
            ' the first view.
            Call Set_FormData(oForm)
            oForm.Visible = True
        End If

    End Sub
    ''' <summary>
    ''' This stamps the document date, user, check date and check time, then shows pane 1 and puts
    ''' the cursor in RWDoc. It runs at form creation and again after each successful add.
    ''' </summary>
    Private Sub Set_FormData(oForm As SAPbouiCOM.Form)
        ' Date and time come from PublicFun.Get_NowDate and Get_NowTime with the database
        ' connection, not from the client clock.
        Dim sDate As String = PublicFun.Get_NowDate(Connection)
        Dim sUser As String = SboApplication.Company.UserName
        Dim sTime As String = PublicFun.Get_NowTime(Connection)

        oForm.Freeze(True)
        ' ReportType selects the print layout type that goes with the layout key set in
        ' LayoutKeyInfo.
        oForm.ReportType = "A016"
        ' Each stamp goes through Set_ItemValue_DBS with the header table and WL_XL as arguments.
        ' The check date reuses the same date value as the document date.
        Call PublicFun.Set_ItemValue_DBS("U_DocDate", oForm, sDate, "@SJ_MMSQCLS", "WL_XL")
        Call PublicFun.Set_ItemValue_DBS("U_DocUser", oForm, sUser, "@SJ_MMSQCLS", "WL_XL")
        Call PublicFun.Set_ItemValue_DBS("U_ChkDate", oForm, sDate, "@SJ_MMSQCLS", "WL_XL")
        Call PublicFun.Set_ItemValue_DBS("U_ChkTime", oForm, sTime, "@SJ_MMSQCLS", "WL_XL")
        ' Clicking F1 returns the form to its first pane after a save made on another pane.
        oForm.Items.Item("F1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
        ' The cursor lands in RWDoc, the field where the next inspection starts.
        oForm.Items.Item("RWDoc").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
        ' The freeze spans all stamps and clicks, so the form redraws once.
        oForm.Freeze(False)
    End Sub

    ''' <summary>
    ''' Resets every field filled by DataLoad and empties the matrix, but leaves U_RWDoc so the
    ''' entered report number survives. The quantity fields stay locked until the next load enables
    ''' them.
    ''' </summary>
    Private Sub Clear_FormData(oForm As SAPbouiCOM.Form)
        ' The matrix, header source and line source are each reset, all within one freeze.
        Dim oMatrix As SAPbouiCOM.Matrix
        Dim oDBDS_H As SAPbouiCOM.DBDataSource
        Dim oDBDS_D As SAPbouiCOM.DBDataSource
        oMatrix = oForm.Items.Item("Mat1").Specific
        oDBDS_H = oForm.DataSources.DBDataSources.Item("@SJ_MMSQCLS")
        oDBDS_D = oForm.DataSources.DBDataSources.Item("@SJ_MMSQCLS1")
        Try
            oForm.Freeze(True)
            ' Text fields are emptied and numeric fields set to "0", matching what a fresh
            ' add-mode form shows.
            oDBDS_H.SetValue("U_ItemCode", 0, "") '物料代码
            oDBDS_H.SetValue("U_ItemName", 0, "") '物料描述
            oDBDS_H.SetValue("U_ModeSpec", 0, "") '规格型号
            oDBDS_H.SetValue("U_WODoc", 0, "") '生产单号
            oDBDS_H.SetValue("U_JobDoc", 0, "") '施工单号
            ' Clearing RWLineId makes the save check on a blank line number fire until a new load
            ' fills it.
            oDBDS_H.SetValue("U_RWLineId", 0, "") '任务行号
            oDBDS_H.SetValue("U_DocType", 0, "") '施工单类型
            oDBDS_H.SetValue("U_SQty", 0, CStr(0)) '加工数量
            oDBDS_H.SetValue("U_NFeeQty", 0, CStr(0)) '本次报工数量
            oDBDS_H.SetValue("U_RTCode", 0, "") '工艺代码
            oDBDS_H.SetValue("U_RTName", 0, "") '工艺名称
            oDBDS_H.SetValue("U_OPOrder", 0, "") '工序序号
            oDBDS_H.SetValue("U_OPCode", 0, "") '工序代码
            oDBDS_H.SetValue("U_OPName", 0, "") '工序名称
            oDBDS_H.SetValue("U_FrPRFB", 0, "") '来源报工单
            ' Emptying OPType means the OPType D and E branches of the save checks and the combo
            ' handler do not apply until the next load.
            oDBDS_H.SetValue("U_OPType", 0, "") '检验类型
            oDBDS_H.SetValue("U_STime", 0, CStr(0)) '定额工时
            oDBDS_H.SetValue("U_PTime", 0, CStr(0))
            oDBDS_H.SetValue("U_Shift", 0, "")
            oDBDS_H.SetValue("U_WCRes", 0, "")
            oDBDS_H.SetValue("U_PLDoc", 0, "")
            oDBDS_H.SetValue("U_ImageName", 0, "")
            oDBDS_H.SetValue("U_OPName", 0, "")
            ' The quantity fields are zeroed, so an empty check quantity fails the save rule that
            ' ChkQty be at least 1.
            oDBDS_H.SetValue("U_ChkQty", 0, CStr(0))
            oDBDS_H.SetValue("U_QuaQty", 0, CStr(0))
            oDBDS_H.SetValue("U_FaiQty", 0, CStr(0))
            oDBDS_H.SetValue("U_ScrQty", 0, CStr(0))
            oDBDS_H.SetValue("U_NSumTime", 0, CStr(0))
            ' Clearing the line source and then reloading the matrix leaves it with no rows.
            oDBDS_D.Clear()
            oMatrix.LoadFromDataSource()
            ' The quantity fields are locked until a load re-enables them, or keeps them locked
            ' for OPType D.
            oForm.Items.Item("QuaQty").Enabled = False
            oForm.Items.Item("FaiQty").Enabled = False
            oForm.Items.Item("ScrQty").Enabled = False
        Catch ex As Exception

        Finally
            ' The form is unfrozen in Finally, since the Catch swallows any SetValue error.
            oForm.Freeze(False)

        End Try

    End Sub

    ''' <summary>
    ''' The form UID from the XML gets "_" plus FormCount appended, and FormCount is incremented by
    ''' reference, so several copies can be open. The form opens in find mode with sDoc in the key
    ''' field. Clicking item 1 runs the search, and the key field is disabled afterwards.
    ''' </summary>
    Private Sub FormCreate_NC(ByVal SBO_Application As SAPbouiCOM.Application, ByVal FileStream As IO.Stream, ByVal sDoc As String, ByRef FormCount As Integer, Optional ByVal sTitleKeyName As String = "", Optional ByVal sItemUID As String = "DocEntry")

        ' The XML is parsed into an XmlDocument so the form UID attribute can be rewritten before
        ' SAP loads it.
        Dim objXml As New Xml.XmlDocument
        Dim sXml As String
        Dim sNewUniqueID As String
        Dim Ostream As IO.StreamReader
        ' The whole resource stream is read as text. The reader is not closed in this method.
        Ostream = New IO.StreamReader(FileStream)
        sXml = Ostream.ReadToEnd
        objXml.LoadXml(sXml)
        ' Example: XML uid "ABC" with FormCount 3 gives "ABC_3", and FormCount becomes 4 on
        ' return.
        sNewUniqueID = objXml.SelectSingleNode("Application/forms/action/form/@uid").InnerText & "_" & FormCount

        ' The rewritten UID is what LoadBatchActions sees, so SAP creates the form under the new
        ' name.
        objXml.SelectSingleNode("Application/forms/action/form/@uid").InnerText = sNewUniqueID
        FormCount += 1
        ' LoadBatchActions creates the form from the modified XML. The form is then looked up by
        ' its new UID.
        SBO_Application.LoadBatchActions(objXml.InnerXml)
        Dim oForm As SAPbouiCOM.Form
        oForm = SBO_Application.Forms.Item(sNewUniqueID)

        ' Freezing hides the mode switch and search while they run.
        oForm.Freeze(True)
        If Not SBO_Application.Forms.ActiveForm Is Nothing Then
            If SBO_Application.Forms.ActiveForm.UniqueID = sNewUniqueID Then
            End If
        End If
        ' Find mode turns the key field into a search criterion, and clicking item 1 then runs the
        ' search.
        oForm.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE
        ' The key item is enabled so its text can be set. It is disabled again after the search.
        oForm.Items.Item(sItemUID).Enabled = True
        ' sDoc is written as text into the key item, here the value returned by the caller's
        ' lookup.
        oForm.Items.Item(sItemUID).Specific.string = sDoc
        ' In find mode item 1 is the find button. The click retrieves the record matching sDoc.
        oForm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
        ' Disabling the key item after the search keeps the user from changing which record is
        ' shown.
        oForm.Items.Item(sItemUID).Enabled = False
        oForm.Freeze(False)
        ' The form is made visible only after the record is loaded and the form unfrozen.
        oForm.Visible = True
    End Sub

    ''' <summary>
    ''' Doubles single quotes so a value can sit inside a T-SQL string literal. Example: A'B → A''B.
    ''' Numbers concatenated unquoted do not pass through here.
    ''' </summary>
    Private Function SqlText(ByVal sValue As String) As String
        Return Replace(sValue, "'", "''")
    End Function

End Class
End Namespace
