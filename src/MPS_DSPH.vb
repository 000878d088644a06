' Drives an SAP Business One form for documents whose header sits in @SJ_MMSDSPH. It sets the
' form's modes from the user's rights when the form is created, reacts to clicks and resizes, and
' fills grids on four panes from SQL built by joining strings. Items F1 to F4 switch PaneLevel.
' F2, F3 and F4 load report lines, material lines and @SJ_SCJL records into G1, G3 and G4, which
' all bind the one form data table named DataTable, and clicking a G1 row fills the detail grid G2
' from DataTable2. Clicking NormTime opens a second form seeded from the header, records the pair
' in GlobalObject.Form_ModuleHas and Module_FormModuleHas, and calls SetItemStatus to show the
' fields that match the row's team code. Link items open related master-data forms only after a
' lookup confirms their code exists.
Imports PublicClass.PublicFun
Namespace MMS
''' <summary>
''' ItemEvent and MenuEvent override BaseForm members. FormDataEvent, MenuEvent_FormCreate and the
''' public SetItemStatus are plain public methods. All state shared with other forms goes through
''' GlobalObject: the connection, the application, FormCount, RecordSet and the two UID maps.
''' </summary>
Public Class MPS_DSPH
    Inherits BaseForm
    ''' <summary>
    ''' Header table of the document this form edits; the same name is written out literally in the
    ''' data-source lookup and in the SQL strings below.
    ''' </summary>
    Private sTable As String = "@SJ_MMSDSPH"
    Private sUpdateStr As String
    ''' <summary>
    ''' 窗体自定义事件
    ''' </summary>
    Public Sub FormDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean)
        ' Handles form data events. It finds the form by the event's FormUID, freezes it and
        ' clicks WL_XL. In OK mode it also enables menu 1281 and counts rows in @SJ_MMSPRFB and
        ' @SJ_MMSFBAK1 whose U_SGDoc equals the DocNum shown. Any exception inside the Try is
        ' caught and discarded, and the Finally releases the freeze taken at the start.
        Dim oForm As SAPbouiCOM.Form
        oForm = GlobalObject.SboApplication.Forms.Item(BusinessObjectInfo.FormUID)
        Try
            ' Freeze(True) must stay paired with the Freeze(False) in Finally, or the form would
            ' stay frozen after the event.
            oForm.Freeze(True)
            oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
            ' Only a document shown in OK mode gets menu 1281 enabled and the count query; Add,
            ' Find and Update modes skip both.
            If oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                oForm.EnableMenu("1281", True)
                Dim sSql As String
                ' Single quotes in the DocNum text are doubled so the value stays inside its T-SQL
                ' literal: O'1 becomes 'O''1'. Every user value joined into SQL in this class is
                ' quoted the same way. UNION ALL returns one COUNT(*) row per table, so the result
                ' holds two rows even when nothing refers to the document; in that case each row
                ' holds 0.
                sSql = "SELECT COUNT(*) FROM [@SJ_MMSPRFB] " &
                      " WHERE U_SGDoc = '" & Replace(Trim(oForm.Items.Item("DocNum").Specific.String), "'", "''") & "'" & vbLf &
                       " UNION ALL" & vbLf &
                       " SELECT COUNT(*) FROM [@SJ_MMSFBAK1] WHERE U_SGDoc = '" & Replace(Trim(oForm.Items.Item("DocNum").Specific.String), "'", "''") & "' "
                Dim oRecordSet As DataRow()
                ' Get_DataRow runs the text on GlobalObject.Connection and returns the rows as a
                ' DataRow array. Callers in this class test its Length, then index it as row(0)(0)
                ' or by column alias.
                oRecordSet = Get_DataRow(sSql, GlobalObject.Connection, "")
                If oRecordSet.Length > 0 Then
                End If
            End If
        Catch ex As Exception
        Finally
            oForm.Freeze(False)
        End Try

    End Sub
    ''' <summary>
    ''' Central item-event handler. Every event on this form passes through here, and the branches
    ''' below sort it by EventType, BeforeAction and ItemUID. Matrix link presses and clicks are
    ''' handled only after the action, and resizes only on a visible form. Most work sits in Try
    ''' blocks whose Catch discards the exception and whose Finally unfreezes the form, so a failed
    ''' query leaves the form usable but shows no message.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        oForm = GlobalObject.SboApplication.Forms.Item(FormUID)
        ' Form_ModuleHas maps this form's UID to the UID of the form opened from NormTime (see the
        ' Add further down). While that entry exists, every event on this form is cancelled
        ' through BubbleEvent and the other form is brought to the front. Execution does not stop
        ' here, so the checks below still run for the same event.
        If GlobalObject.Form_ModuleHas.ContainsKey(pVal.FormUID) Then
            BubbleEvent = False
            GlobalObject.SboApplication.Forms.Item(GlobalObject.Form_ModuleHas(pVal.FormUID).ToString()).Select()
        End If
        Dim sSql As String
        If pVal.EventType = SAPbouiCOM.BoEventTypes.et_MATRIX_LINK_PRESSED Then
            ' Only after-action link presses on a matrix item reach this block. It resolves the
            ' matrix and, whatever happens inside the Try, unfreezes the form.
            If oForm.Items.Item(pVal.ItemUID).Type = SAPbouiCOM.BoFormItemTypes.it_MATRIX And pVal.BeforeAction = False Then
                Dim oMatrix As SAPbouiCOM.Matrix
                oMatrix = oForm.Items.Item(pVal.ItemUID).Specific
                Try
                Catch ex As Exception
                Finally
                    oForm.Freeze(False)
                End Try
            End If
        End If

        If pVal.EventType = SAPbouiCOM.BoEventTypes.et_FORM_RESIZE Then
            ' Layout is recomputed after every resize of a visible form, because it depends on
            ' where the form has just placed G1 and Remark.
            If pVal.BeforeAction = False And oForm.Visible = True Then
                ' Stretches the RECT frame so its right edge sits 15 pixels past the right edge of
                ' G1. With RECT.Left 10, G1.Left 20 and G1.Width 500, the width is 20 - 10 + 500 +
                ' 15 = 525, so the frame ends at 535 against G1's 520.
                oForm.Items.Item("RECT").Width = oForm.Items.Item("G1").Left - oForm.Items.Item("RECT").Left + oForm.Items.Item("G1").Width + 15
                ' Puts the frame's bottom 10 pixels above Remark: RECT.Top 100 and Remark.Top 400
                ' give a height of 290, so the frame ends at 390.
                oForm.Items.Item("RECT").Height = oForm.Items.Item("Remark").Top - oForm.Items.Item("RECT").Top - 10
            End If
        End If
        If pVal.EventType = SAPbouiCOM.BoEventTypes.et_CLICK Then
            If pVal.BeforeAction = False Then
                ' Linked buttons clicked outside Find mode open their target through
                ' LinkForm_Create. It receives the button's Description and the text of the item
                ' the button is linked to. FormCount goes up only when that call returns without
                ' an exception, because the increment follows it inside the Try.
                If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_FIND_MODE And pVal.ItemUID <> "" Then
                    If oForm.Items.Item(pVal.ItemUID).Type = SAPbouiCOM.BoFormItemTypes.it_LINKED_BUTTON And pVal.BeforeAction = False Then
                        If pVal.BeforeAction = False Then
                            Try
                                SysInit.LinkForm_Create.LinkForm_Create(oForm.Items.Item(pVal.ItemUID).Description, oForm.Items.Item(oForm.Items.Item(pVal.ItemUID).LinkTo).Specific.string, GlobalObject.FormCount, GlobalObject.SboApplication, GlobalObject.Connection)
                                GlobalObject.FormCount += 1
                            Catch ex As Exception
                            End Try
                        End If
                    End If
                End If
                ' This block runs for linked-button clicks in any mode, including those already
                ' handled just above, so a linked button clicked outside Find mode goes through
                ' both calls. Open_ItemLinkedButton gets the button's LinkedObjectType, the
                ' trimmed text of the linked item and BubbleEvent. It returns a type code, and
                ' FormCount is bumped only when that code is "U".
                If pVal.ItemUID <> "" Then
                    If oForm.Items.Item(pVal.ItemUID).Type = SAPbouiCOM.BoFormItemTypes.it_LINKED_BUTTON Then
                        Dim sType As String
                        Try
                            sType = Open_ItemLinkedButton(GlobalObject.SboApplication, Trim(oForm.Items.Item(pVal.ItemUID).Specific.LinkedObjectType), Trim(oForm.Items.Item(Trim(oForm.Items.Item(pVal.ItemUID).LinkTo)).Specific.String), BubbleEvent, GlobalObject.FormCount, GlobalObject.Connection)
                            If sType = "U" Then
                                GlobalObject.FormCount += 1
                            End If
                        Catch ex As Exception
                        End Try
                    End If
                End If
                ' NormTime opens the form from resource MMS.施工单标准工时计算.xml, but only when the
                ' NormTime item is enabled.
                If pVal.ItemUID = "NormTime" Then
                    If oForm.Items.Item("NormTime").Enabled = True Then
                        If pVal.BeforeAction = False Then
                            Dim oDBDataSource As SAPbouiCOM.DBDataSource
                            ' The data source is always read at offset 0, so every value copied
                            ' below comes from the header record currently loaded.
                            oDBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_MMSDSPH")
                            Dim oCalcForm As SAPbouiCOM.Form
                            ' The new form is created before any validation, so even when the
                            ' check further down fails the form is already open and stays on
                            ' screen.
                            oCalcForm = FormCreate(GlobalObject.SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.施工单标准工时计算.xml"), GlobalObject.FormCount, MMS_INIT.sTitleKeyName)
                            ' The UIDs are recorded both ways: Form_ModuleHas from this form to
                            ' the new one, and Module_FormModuleHas from the new one back. These
                            ' Add calls sit outside the Try below, so the pair is kept even if
                            ' filling fails or the validation exits early. While the entry exists,
                            ' the check at the top of this handler keeps redirecting events here
                            ' to the new form.
                            GlobalObject.Form_ModuleHas.Add(pVal.FormUID, oCalcForm.UniqueID)
                            GlobalObject.Module_FormModuleHas.Add(oCalcForm.UniqueID, pVal.FormUID)
                            Dim sCode As String = ""
                            Try
                                oCalcForm.Freeze(True)
                                ' Header values are copied into the new form's user data sources.
                                ' U_Shift becomes TeamCode, which later decides which fields
                                ' SetItemStatus shows. U_OPCode becomes ProCode, which keys the
                                ' OPTeam lookup.
                                oCalcForm.DataSources.UserDataSources.Item("TeamCode").Value = oDBDataSource.GetValue("U_Shift", 0)
                                oCalcForm.DataSources.UserDataSources.Item("TeamName").Value = oDBDataSource.GetValue("U_TeamName", 0)
                                oCalcForm.DataSources.UserDataSources.Item("ProCode").Value = oDBDataSource.GetValue("U_OPCode", 0)
                                oCalcForm.DataSources.UserDataSources.Item("ProName").Value = oDBDataSource.GetValue("U_OPName", 0)
                                oCalcForm.DataSources.UserDataSources.Item("OPOrder").Value = oDBDataSource.GetValue("U_OPOrder", 0)
                                oCalcForm.DataSources.UserDataSources.Item("ProDesc").Value = oDBDataSource.GetValue("U_OPDesc", 0)
                                oCalcForm.DataSources.UserDataSources.Item("NormTime").Value = oDBDataSource.GetValue("U_BaseTime", 0)
                                oCalcForm.DataSources.UserDataSources.Item("PlanTime").Value = oDBDataSource.GetValue("U_PTime", 0)
                                oCalcForm.DataSources.UserDataSources.Item("McCode").Value = oDBDataSource.GetValue("U_WCRes", 0)
                                oCalcForm.DataSources.UserDataSources.Item("McName").Value = oDBDataSource.GetValue("U_WCResName", 0)
                                oCalcForm.DataSources.UserDataSources.Item("Remark").Value = oDBDataSource.GetValue("U_Remark", 0)
                                ' BendNum starts at 1 and BendSide at "A", whatever the document
                                ' holds. Of the team codes SetItemStatus handles, only ZE01 makes
                                ' these two fields visible.
                                oCalcForm.DataSources.UserDataSources.Item("BendNum").Value = 1
                                oCalcForm.DataSources.UserDataSources.Item("BendSide").Value = "A"
                                oCalcForm.DataSources.UserDataSources.Item("DODCode").Value = oDBDataSource.GetValue("U_DODCode", 0)
                                oCalcForm.DataSources.UserDataSources.Item("ItemArea").Value = oDBDataSource.GetValue("U_ItemArea", 0)
                                ' ItemArea is first copied from the document's U_ItemArea, then
                                ' replaced by the item master's U_Acreage when OITM holds the
                                ' row's U_ItemCode. ISNULL turns a null acreage into 0, so a found
                                ' item with no acreage overwrites the document value with 0, while
                                ' an unknown item code leaves the document value in place.
                                Dim sAreaSql As String = "SELECT ISNULL(U_Acreage,0) From OITM WHERE ItemCode = '" & Replace(Trim(oDBDataSource.GetValue("U_ItemCode", 0)), "'", "''") & "'"
                                Dim oDataRow As DataRow()

                                oDataRow = Get_DataRow(sAreaSql, GlobalObject.Connection, "")
                                If oDataRow.Length > 0 Then
                                    ' oDataRow(0)(0) is the single ISNULL column. ItemCode is the
                                    ' key of OITM, so at most one row comes back.
                                    oCalcForm.DataSources.UserDataSources.Item("ItemArea").Value = oDataRow(0)(0)
                                End If
                                ' IsFocus starts as "N". IsOpen is set to "Y" or "N" by the
                                ' validation below, recording whether the field groups were opened
                                ' for a team.
                                oCalcForm.DataSources.UserDataSources.Item("IsFocus").Value = "N"
                                Try
                                    ' OPTeam is looked up only while it is blank. The query reads
                                    ' @SJ_MMSOPRE by the code copied into ProCode. If no row
                                    ' matches, or the query throws and this inner Catch swallows
                                    ' the error, OPTeam stays blank and the check below fails.
                                    If Trim(oCalcForm.DataSources.UserDataSources.Item("OPTeam").Value) = "" Then
                                        sSql = " SELECT  isnull(T0.U_Shift,'') 班组代码,isnull(T0.U_TeamName,'') 班组名称,isnull(T0.U_OPTeam,'') 工艺参数   " & vbLf &
                                           " From [@SJ_MMSOPRE] T0  " & vbLf &
                                           " WHERE Code = '" & Replace(Trim(oCalcForm.DataSources.UserDataSources.Item("ProCode").Value), "'", "''") & "' "

                                        oDataRow = Get_DataRow(sSql, GlobalObject.Connection, "")
                                        If oDataRow.Length > 0 Then
                                            ' The value is read by the column alias 工艺参数, so that
                                            ' alias and this lookup must change together.
                                            oCalcForm.DataSources.UserDataSources.Item("OPTeam").Value = oDataRow(0).Item("工艺参数")
                                        End If
                                    End If

                                Catch ex As Exception
                                End Try

                                ' TeamCode, ProCode and OPTeam must all be non-blank after Trim.
                                ' If they are, SetItemStatus shows the fields for that team code
                                ' and IsOpen becomes "Y". If not, every field group is hidden,
                                ' IsOpen becomes "N", a status bar message names the three values
                                ' to check, and the handler exits. In both paths WL_XL on this
                                ' form is clicked first.
                                If Trim(oCalcForm.DataSources.UserDataSources.Item("TeamCode").Value) <> "" And Trim(oCalcForm.DataSources.UserDataSources.Item("ProCode").Value) <> "" And Trim(oCalcForm.DataSources.UserDataSources.Item("OPTeam").Value) <> "" Then
                                    oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                    SetItemStatus(oCalcForm, Trim(oCalcForm.DataSources.UserDataSources.Item("TeamCode").Value), True)
                                    oCalcForm.DataSources.UserDataSources.Item("IsOpen").Value = "Y"
                                Else
                                    oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                    SetItemStatus(oCalcForm, Trim(oCalcForm.DataSources.UserDataSources.Item("TeamCode").Value), False)
                                    oCalcForm.DataSources.UserDataSources.Item("IsOpen").Value = "N"
                                    GlobalObject.SboApplication.SetStatusBarMessage("当前工序行，缺少必要信息! -请检查班组代码、工序代码、工艺参数是否为空。", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                    ' Exit Sub inside the Try still runs the Finally, so the new
                                    ' form is unfrozen. It stays open, and it stays registered in
                                    ' Form_ModuleHas.
                                    BubbleEvent = False
                                    Exit Sub
                                End If
                            Catch ex As Exception
                            Finally
                                oCalcForm.Freeze(False)
                            End Try
                        End If
                    End If
                ElseIf pVal.ItemUID = "G1" Then

                    Dim ogrid As SAPbouiCOM.Grid
                    ogrid = oForm.Items.Item("G1").Specific
                    Dim iCount As Integer
                    iCount = ogrid.Rows.Count
                    ' A G1 click is acted on only when the grid has rows and the click landed on a
                    ' data row, with pVal.Row at 0 or more; any other click is ignored.
                    If ogrid.Rows.Count > 0 Then
                        If pVal.Row >= 0 Then
                            Try
                                oForm.Freeze(True)
                                ' Adding the clicked row to SelectedRows highlights it, so G1
                                ' marks the report line whose records G2 is about to show.
                                ogrid.Rows.SelectedRows.Add(pVal.Row)
                                Dim sFB As String
                                Dim sFBLine As String
                                ' Both keys are read from G1's bound data table by the aliases the
                                ' F2 query produces. If G1 currently holds another result without
                                ' those columns, the call fails and the Catch below discards the
                                ' error, leaving G2 unchanged.
                                sFB = Trim(ogrid.DataTable.GetValue("报工单", pVal.Row))
                                sFBLine = Trim(ogrid.DataTable.GetValue("报工行", pVal.Row))
                                ' Builds the detail query for one report line. It starts at
                                ' @SJ_MMSFBAK1, goes through the QC record in @SJ_MMSQCLS, and
                                ' reaches the lines and header of @SJ_MMSFAIH, keeping only
                                ' headers with u_Status 'Y'. Every join is INNER, so a report line
                                ' without such a record yields no rows. U_HandType codes Z, B and
                                ' P become display text, and any other code an empty string.
                                sSql = "select t1.DocEntry as [报工单] " & vbLf &
                                         vbTab & ",t3.DocEntry as [检验单] " & vbLf &
                                         vbTab & ",t3.U_ChkQty as [检验数量] " & vbLf &
                                         vbTab & ",t3.U_QuaQty as [合格数量] " & vbLf &
                                         vbTab & ",t3.U_FaiQty as [不良数量] " & vbLf &
                                         vbTab & ",t4.DocEntry as [不良处理单] " & vbLf &
                                         vbTab & ",t4.U_HandQty as [处理数量] " & vbLf &
                                         vbTab & ",case t4.U_HandType when 'Z' then N'返修' when 'B' then '报废' when 'P' then '转良' else '' end as [处理方式] " & vbLf &
                                         "from [@SJ_MMSDSPH] t0  " & vbLf &
                                         vbTab & "inner join [@SJ_MMSFBAK1] t1 on t0.DocEntry = t1.U_SGDoc " & vbLf &
                                         vbTab & "inner join [@SJ_MMSFBAK] t2 on t2.DocEntry = t1.DocEntry " & vbLf &
                                         vbTab & "inner join [@SJ_MMSQCLS] t3 on t3.U_RWDoc = t1.DocEntry and t3.U_RWLineId = t1.LineId " & vbLf &
                                         vbTab & "inner join [@SJ_MMSFAIH1] t4 on t4.U_QCLSDoc = t3.DocEntry " & vbLf &
                                         vbTab & "inner join [@SJ_MMSFAIH] t5 on t5.DocEntry = t4.DocEntry " & vbLf &
                                         "where t5.u_Status = 'Y'" & vbLf &
                                         "   and t1.DocEntry = '" & Replace(sFB, "'", "''") & "'  " & vbLf &
                                         vbTab & "and t1.LineId = '" & Replace(sFBLine, "'", "''") & "'"

                                Dim oDataRow As DataRow()
                                ' The query runs twice: first through Get_DataRow only to test for
                                ' rows, then by ExecuteQuery into DataTable2, which G2 is bound
                                ' to. With rows, G1 shrinks to 90 pixels and G2 appears beneath
                                ' it. Without rows, G2 is hidden and G1 goes back to 175, the
                                ' height the F2 branch also sets.
                                oDataRow = Get_DataRow(sSql, GlobalObject.Connection, "")
                                If oDataRow.Length > 0 Then
                                    Dim og As SAPbouiCOM.Grid
                                    og = oForm.Items.Item("G2").Specific
                                    og.DataTable = oForm.DataSources.DataTables.Item("DataTable2")
                                    ' Clearing DataTable2 before the query removes what the
                                    ' previous row click loaded, so G2 never mixes the records of
                                    ' two lines.
                                    og.DataTable.Clear()
                                    oForm.DataSources.DataTables.Item("DataTable2").ExecuteQuery(sSql)
                                    If og.DataTable.Rows.Count > 0 Then
                                        ' Each column becomes sortable by its title, the row
                                        ' header is captioned "#", Set_GridRowNO from PublicFun is
                                        ' applied and the columns are auto-sized. All of this is
                                        ' repeated on every click, after the table is reloaded.
                                        For i As Integer = 0 To og.Columns.Count - 1
                                            og.Columns.Item(i).TitleObject.Sortable = True
                                        Next
                                        og.RowHeaders.TitleObject.Caption = "#"
                                        PublicClass.PublicFun.Set_GridRowNO(og)
                                        og.AutoResizeColumns()
                                        oForm.Items.Item("G1").Height = 90

                                        oForm.Items.Item("G2").Visible = True
                                    End If
                                Else
                                    oForm.Items.Item("G2").Visible = False
                                    oForm.Items.Item("G1").Height = 175
                                End If

                            Catch ex As Exception
                            Finally
                                oForm.Freeze(False)
                            End Try

                        End If
                    End If


                ElseIf pVal.ItemUID = "F1" Then
                    ' F1 only switches to pane 1 and loads nothing.
                    oForm.PaneLevel = 1
                ElseIf pVal.ItemUID = "F2" Then
                    ' F2 shows the report lines of the current document in G1. Before querying, it
                    ' hides G2 and restores G1's height, so detail records from an earlier row
                    ' click do not stay on screen beside the new list.
                    oForm.PaneLevel = 2
                    Dim ogrid As SAPbouiCOM.Grid
                    Dim og1 As SAPbouiCOM.Grid
                    ogrid = oForm.Items.Item("G1").Specific
                    og1 = oForm.Items.Item("G2").Specific
                    oForm.Items.Item("G2").Visible = False
                    oForm.Items.Item("G1").Height = 175

                    Try
                        oForm.Freeze(True)
                        ' G1 binds the form data table named DataTable, which G3 and G4 also bind
                        ' in the F3 and F4 branches. Each of F2, F3 and F4 therefore replaces the
                        ' data the others loaded, and each runs its own query again whenever its
                        ' item is clicked.
                        ogrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                        ogrid.DataTable.Clear()
                        ' A blank DocEntry means no document is loaded, so the branch warns and
                        ' exits. Exit Sub inside the Try still runs the Finally, so the form is
                        ' unfrozen.
                        If Trim(oForm.Items.Item("DocEntry").Specific.String) = "" Then
                            GlobalObject.SboApplication.SetStatusBarMessage("请导航或查找至有效单据进行此项操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        End If

                        ' Lists the distinct report lines whose U_SGDoc is the DocEntry of the
                        ' document with the DocNum shown. CreateTime is read as an HHMM number and
                        ' padded to hh:mm by its digit count: 5 gives 00:05, 45 gives 00:45, 930
                        ' gives 09:30 and 1430 gives 14:30. A null becomes 0 and so 00:00, and
                        ' five or more digits are shown unchanged. U_Flights D and E map to 白班 and
                        ' 晚班; any other value maps to an empty string.
                        sSql = " SELECT DISTINCT T1.U_SGDoc 施工单,  " & vbLf &
                        "       T0.DocEntry 报工单, " & vbLf &
                        "       T0.CreateDate 报工日期, " & vbLf &
                        vbTab & "    CASE LEN(ISNULL(T0.CreateTime,0)) WHEN  1 THEN '00:0'+CONVERT(VARCHAR(10),ISNULL(T0.CreateTime,0)) " & vbLf &
                        StrDup(10, vbTab) & "  WHEN  2 THEN '00:'+CONVERT(VARCHAR(10),ISNULL(T0.CreateTime,0)) " & vbLf &
                        StrDup(10, vbTab) & "  WHEN  3 THEN '0'+SUBSTRING(CONVERT(VARCHAR(10),ISNULL(T0.CreateTime,0)),1,1)+':'+SUBSTRING(CONVERT(VARCHAR(10),ISNULL(T0.CreateTime,0)),2,2) " & vbLf &
                        StrDup(10, vbTab) & "  WHEN  4 THEN SUBSTRING(CONVERT(VARCHAR(10),ISNULL(T0.CreateTime,0)),1,2)+':'+SUBSTRING(CONVERT(VARCHAR(10),ISNULL(T0.CreateTime,0)),3,2) " & vbLf &
                        vbTab & "                                      ELSE CONVERT(VARCHAR(10),ISNULL(T0.CreateTime,0)) END 时间,  " & vbLf &
                        "       T1.LineID 报工行,  " & vbLf &
                        vbTab & vbTab & "CASE ISNULL(T1.U_Flights,'') WHEN 'D' THEN '白班' WHEN 'E' THEN '晚班' ELSE '' END 班次, " & vbLf &
                        vbTab & vbTab & "ISNULL(T1.U_EplOneN,'')+';'+ISNULL(T1.U_EplTwoN,'')+';'+ISNULL(T1.U_EplThreeN,'')+';'+ISNULL(T1.U_EplFourN,'')+';'+ISNULL(T1.U_EplFiveN,'')+';'+ISNULL(T1.U_EplSixN,'')+';'+ISNULL(T1.U_EplSevenN,'') 员工, " & vbLf &
                        vbTab & vbTab & "T1.U_NFeeQty 报工数量,  " & vbLf &
                        vbTab & vbTab & "T1.U_QuaQty 合格数量 " & vbLf &
                        " FROM [@SJ_MMSFBAK] T0 INNER JOIN [@SJ_MMSFBAK1] T1 ON T0.DocEntry = T1.DocEntry  " & vbLf &
                        " WHERE U_SGDoc = (SELECT DocEntry From [@SJ_MMSDSPH] WHERE DocNum = '" & Replace(Trim(oForm.Items.Item("DocNum").Specific.string), "'", "''") & "') "

                        ' The 员工 column joins U_EplOneN through U_EplSevenN with ';' after ISNULL,
                        ' so blank names keep their separators: names A and B in the first two
                        ' fields give A;B;;;;;. The result fills the form's first data table, and
                        ' G1's row count then decides between laying out the grid and the no-data
                        ' exit.
                        oForm.DataSources.DataTables.Item(0).ExecuteQuery(sSql)
                        If ogrid.DataTable.Rows.Count > 0 Then
                            For i As Integer = 0 To ogrid.Columns.Count - 1
                                ogrid.Columns.Item(i).TitleObject.Sortable = True
                            Next
                            ' 报工行 is hidden from view only. It stays in the data table, where the
                            ' G1 click handler reads it together with 报工单 to find that line's
                            ' records.
                            ogrid.Columns.Item("报工行").Visible = False
                            ogrid.RowHeaders.TitleObject.Caption = "☑"
                            ogrid.AutoResizeColumns()

                        Else
                            GlobalObject.SboApplication.SetStatusBarMessage("未找到数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            ' With no report lines, a status bar message is shown and the branch
                            ' exits; the Finally still unfreezes the form.
                            BubbleEvent = False
                            Exit Sub
                        End If

                    Catch ex As Exception
                    Finally
                        oForm.Freeze(False)
                    End Try
                ElseIf pVal.ItemUID = "F3" Then
                    ' F3 lists material lines for the current document in G3. This Freeze(True)
                    ' pairs with the Freeze(False) at the end of the branch, and the inner
                    ' Freeze(True) on the data path pairs with the Freeze(False) inside that path.
                    oForm.Freeze(True)
                    oForm.PaneLevel = 3

                    ' Sums U_Quantity from @SJ_PROM1 per production document, line, item and
                    ' operation, counting only @SJ_PROM headers with U_Status 'R', and joins those
                    ' sums to this document by U_WODoc and U_OPCode. 剩余核料数量 is the sum minus
                    ' WOR1's U_HLQty, with a null U_HLQty taken as 0: a sum of 100 and U_HLQty 30
                    ' give 70, and no WOR1 match gives 100. OITM and WOR1 are left-joined, so
                    ' their columns come back null when unmatched.
                    sSql = "
                                select t1.U_ItemCode 物料编号,t1.U_ItemName 物料描述,t2.InvntryUom 单位,t3.PlannedQty 计划数量,t1.U_Quantity 已发料申请数量,
	                                isnull(t3.U_HLQty,0) 已核料数量,t1.U_Quantity-isnull(t3.U_HLQty,0) 剩余核料数量
                                from [@SJ_MMSDSPH] t0 inner join (
	                                select t1.U_ProDocNo,t1.U_ProLine,t1.U_ItemCode,t1.U_ItemName,t1.U_OP,sum(t1.U_Quantity)U_Quantity
	                                from [@SJ_PROM] t0 left join [@SJ_PROM1] t1 on t0.DocEntry=t1.DocEntry
	                                where t0.U_Status='R'
	                                group by t1.U_ProDocNo,t1.U_ProLine,t1.U_ItemCode,t1.U_ItemName,t1.U_OP
                                )t1 on t0.U_WODoc=t1.U_ProDocNo and t0.U_OPCode=t1.U_OP
                                left join OITM t2 on t1.U_ItemCode=t2.ItemCode 
                                left join WOR1 t3 on t0.U_WODoc=t3.DocEntry and t1.U_ItemCode=t3.ItemCode and t1.U_OP=t3.U_OP
                                where t0.DocEntry='" & Replace(Trim(oForm.Items.Item("DocEntry").Specific.string), "'", "''") & "'  "
                    Dim oDataRow As DataRow()
                    ' As with the G1 detail, Get_DataRow only tests whether rows exist;
                    ' ExecuteQuery then loads the same SQL into the form's first data table for
                    ' G3. With no rows, G3 is still bound to DataTable and cleared, so it does not
                    ' keep another pane's data.
                    oDataRow = Get_DataRow(sSql, GlobalObject.Connection, "")
                    If oDataRow.Length > 0 Then
                        oForm.Freeze(True)
                        Dim ogrid2 As SAPbouiCOM.Grid
                        ogrid2 = oForm.Items.Item("G3").Specific
                        Dim oDataTable As SAPbouiCOM.DataTable
                        oDataTable = oForm.DataSources.DataTables.Item("DataTable")
                        oForm.DataSources.DataTables.Item(0).ExecuteQuery(sSql)

                        ogrid2.DataTable = oForm.DataSources.DataTables.Item("DataTable")

                        ' Setting LinkedObjectType "4" on the 物料编号 column links its cells to item
                        ' master records, object type 4 being items in SAP Business One. CObj
                        ' makes the call late-bound, since only edit-text grid columns carry this
                        ' property. The column exists because its alias comes from the SQL above.
                        CObj(ogrid2.Columns.Item("物料编号")).LinkedObjectType = "4"
                        For i As Integer = 0 To ogrid2.Columns.Count - 1
                            ogrid2.Columns.Item(i).TitleObject.Sortable = True
                        Next
                        oForm.Freeze(False)
                    Else
                        GlobalObject.SboApplication.SetStatusBarMessage("无查询数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        Dim ogrid1 As SAPbouiCOM.Grid
                        ogrid1 = oForm.Items.Item("G3").Specific
                        ogrid1.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                        ogrid1.DataTable.Clear()
                    End If
                    oForm.Freeze(False)

                ElseIf pVal.ItemUID = "F4" Then
                    oForm.Freeze(True)
                    ' F4 makes G4 visible before querying, so even an empty result shows the
                    ' cleared grid on pane 4.
                    oForm.PaneLevel = 4
                    oForm.Items.Item("G4").Visible = True
                    ' Reads the @SJ_SCJL rows whose U_SGDoc equals the shown DocNum text and gives
                    ' each column a display alias.
                    sSql = "select 
                                U_SGDoc 施工单号,
                                U_ResCode 设备码,
                                U_ISXJJG 巡检结果,
                                U_ISKG  是否开工,
                                U_ISWG 是否完工,
                                U_ISFG  是否返工,
                                U_SJFrDate 实际开始日期,
                                U_SJFrTime 实际开始时间,
                                U_SJToDate 实际结束日期,
                                U_SJToTime  实际结束时间,
                                U_BoxNo  清洗框编码,
                                U_CZUser  操作人 ,
                                U_User 制单人,
                                U_CreDate 制单日期
                                from [@SJ_SCJL] where U_SGDoc='" & Replace(oForm.Items.Item("DocNum").Specific.string, "'", "''") & "'  "
                    Dim oDataRow As DataRow()
                    oDataRow = Get_DataRow(sSql, GlobalObject.Connection, "")
                    ' Same existence test, reload into the form's first data table and rebinding
                    ' of DataTable as in F3, with G4 as the target grid. There is no linked column
                    ' here, only sortable titles.
                    If oDataRow.Length > 0 Then
                        oForm.Freeze(True)
                        Dim ogrid2 As SAPbouiCOM.Grid
                        ogrid2 = oForm.Items.Item("G4").Specific
                        Dim oDataTable As SAPbouiCOM.DataTable
                        oDataTable = oForm.DataSources.DataTables.Item("DataTable")
                        oForm.DataSources.DataTables.Item(0).ExecuteQuery(sSql)


                        ogrid2.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                        For i As Integer = 0 To ogrid2.Columns.Count - 1
                            ogrid2.Columns.Item(i).TitleObject.Sortable = True
                        Next
                        oForm.Freeze(False)
                    Else
                        GlobalObject.SboApplication.SetStatusBarMessage("无查询数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        Dim ogrid1 As SAPbouiCOM.Grid
                        ogrid1 = oForm.Items.Item("G4").Specific
                        ogrid1.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                        ogrid1.DataTable.Clear()
                    End If
                    oForm.Freeze(False)
                    '工作中心
                ElseIf pVal.ItemUID = "LWCenter" And pVal.BeforeAction = False Then
                    Dim sCodeSql As String
                    ' WCenter must exist as a Code in @SJ_MMSRETM. Only when a row comes back is
                    ' the master form from MMS.工作中心及日历.xml opened on that code with key field
                    ' WCCode; an unknown code does nothing and shows no message.
                    sCodeSql = " select Code from [@SJ_MMSRETM] where Code = '" & Replace(oForm.Items.Item("WCenter").Specific.string, "'", "''") & "'  "

                    ' The lookup result goes into the shared GlobalObject.RecordSet, and its first
                    ' cell is passed on as the key, so the master form opens on the code exactly
                    ' as stored in the table.
                    GlobalObject.RecordSet = PublicClass.PublicFun.RecordSet(sCodeSql, GlobalObject.Connection, "")
                    If GlobalObject.RecordSet.Length > 0 Then
                        Dim oForm2 As SAPbouiCOM.Form
                        oForm2 = PublicClass.PublicFun.FormCreate_MasterUDO(GlobalObject.SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.工作中心及日历.xml"), GlobalObject.RecordSet(0).Item(0), GlobalObject.FormCount, "WCCode", MMS_INIT.sTitleKeyName)
                        ' From here oForm refers to the new master form, so the hl1 click and the
                        ' Visible change act on it, not on this form. The click happens before the
                        ' form is shown, and nothing later in this handler uses oForm.
                        oForm = oForm2
                        oForm.Items.Item("hl1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                        oForm.Visible = True

                    End If
                    '车间
                ElseIf pVal.ItemUID = "LDeptCode" And pVal.BeforeAction = False Then
                    Dim sCodeSql As String
                    ' DeptCode follows the same pattern: it must exist in @SJ_MMSPROM before the
                    ' form from MMS.车间主数据.xml opens on it with key field WorkCode.
                    sCodeSql = " select Code from [@SJ_MMSPROM] where Code = '" & Replace(oForm.Items.Item("DeptCode").Specific.string, "'", "''") & "'  "
                    GlobalObject.RecordSet = PublicClass.PublicFun.RecordSet(sCodeSql, GlobalObject.Connection, "")
                    If GlobalObject.RecordSet.Length > 0 Then
                        Dim oForm2 As SAPbouiCOM.Form
                        oForm2 = PublicClass.PublicFun.FormCreate_MasterUDO(GlobalObject.SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.车间主数据.xml"), GlobalObject.RecordSet(0).Item(0), GlobalObject.FormCount, "WorkCode", MMS_INIT.sTitleKeyName)
                        oForm = oForm2
                        oForm.Visible = True
                    End If
                    '工序代码
                ElseIf pVal.ItemUID = "LOPCode" And pVal.BeforeAction = False Then
                    Dim sCodeSql As String
                    ' OPCode must exist in @SJ_MMSOPRE, the table the NormTime branch reads OPTeam
                    ' from. The form from MMS.工序资源设置.xml then opens with key field OPCode.
                    sCodeSql = " select Code from [@SJ_MMSOPRE] where Code = '" & Replace(oForm.Items.Item("OPCode").Specific.string, "'", "''") & "'  "
                    GlobalObject.RecordSet = PublicClass.PublicFun.RecordSet(sCodeSql, GlobalObject.Connection, "")
                    If GlobalObject.RecordSet.Length > 0 Then
                        Dim oForm2 As SAPbouiCOM.Form
                        oForm2 = PublicClass.PublicFun.FormCreate_MasterUDO(GlobalObject.SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.工序资源设置.xml"), GlobalObject.RecordSet(0).Item(0), GlobalObject.FormCount, "OPCode", MMS_INIT.sTitleKeyName)
                        oForm = oForm2
                        oForm.Visible = True
                    End If
                    '标准工艺卡编号
                ElseIf pVal.ItemUID = "LRTCode" And pVal.BeforeAction = False Then
                    Dim sCodeSql As String
                    ' RTCode is trimmed before the lookup in @SJ_MMSROUM, and the form from
                    ' MMS.标准工艺卡.xml opens with key field RTCode.
                    sCodeSql = " select Code from [@SJ_MMSROUM] where Code = '" & Replace(Trim(oForm.Items.Item("RTCode").Specific.string), "'", "''") & "'  "
                    GlobalObject.RecordSet = PublicClass.PublicFun.RecordSet(sCodeSql, GlobalObject.Connection, "")
                    If GlobalObject.RecordSet.Length > 0 Then
                        Dim oForm2 As SAPbouiCOM.Form
                        oForm2 = PublicClass.PublicFun.FormCreate_MasterUDO(GlobalObject.SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.标准工艺卡.xml"), GlobalObject.RecordSet(0).Item(0), GlobalObject.FormCount, "RTCode", MMS_INIT.sTitleKeyName)
                        oForm = oForm2
                        oForm.Visible = True
                    End If
                    '设备编号
                ElseIf pVal.ItemUID = "LWcRes" And pVal.BeforeAction = False Then
                    Dim sCodeSql As String
                    ' WcRes must exist in @SJ_MMSWCGP. The form from MMS.资源.xml opens with key
                    ' field Code and, like the work center form, gets hl1 clicked before it is
                    ' shown.
                    sCodeSql = " select Code from [@SJ_MMSWCGP] where Code = '" & Replace(oForm.Items.Item("WcRes").Specific.string, "'", "''") & "'"
                    GlobalObject.RecordSet = PublicClass.PublicFun.RecordSet(sCodeSql, GlobalObject.Connection, "")
                    If GlobalObject.RecordSet.Length > 0 Then
                        Dim oForm2 As SAPbouiCOM.Form
                        oForm2 = PublicClass.PublicFun.FormCreate_MasterUDO(GlobalObject.SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.资源.xml"), GlobalObject.RecordSet(0).Item(0), GlobalObject.FormCount, "Code", MMS_INIT.sTitleKeyName)
                        oForm = oForm2
                        oForm.Items.Item("hl1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                        oForm.Visible = True
                    End If
                    '物料清单BOM
                ElseIf pVal.ItemUID = "LBOMCode" Then
                    Dim sCode As String
                    Dim ProCode As String
                    ' The BOM link needs the header ItemCode and the trimmed BOMCode to match a
                    ' row in @sj_mmsbomc. The first row's docnum is passed to FormCreate_Mgs with
                    ' key field DocNum. This branch has no BeforeAction test of its own, and the
                    ' enclosing after-action check covers it. When no row matches, the user gets a
                    ' status bar message.
                    sCode = Trim(oForm.Items.Item("BOMCode").Specific.String)
                    ProCode = oForm.Items.Item("ItemCode").Specific.String
                    sSql = " select docnum from [@sj_mmsbomc] where u_prdcode = '" & Replace(ProCode, "'", "''") & "' and u_bomcode = '" & Replace(sCode, "'", "''") & "'  "
                    GlobalObject.RecordSet = PublicClass.PublicFun.RecordSet(sSql, GlobalObject.Connection, "")
                    If GlobalObject.RecordSet.Length > 0 Then

                        Dim ofm As SAPbouiCOM.Form
                        ofm = PublicClass.PublicFun.FormCreate_Mgs(GlobalObject.SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.BOM版本管理.xml"), GlobalObject.RecordSet(0).Item(0), GlobalObject.FormCount, MMS_INIT.sTitleKeyName, "DocNum")
                        oForm = ofm
                        oForm.Visible = True
                    Else
                        '弹出提示
                        GlobalObject.SboApplication.SetStatusBarMessage("未找到当前版本物料清单，请检查主数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                    End If

                End If
            End If
        End If
    End Sub
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)


    End Sub
    ''' <summary>
    ''' During the before-action phase of the menu event, builds a form from the embedded resource
    ''' named by docFormXml, sets its modes from the user's rights and shows it; the after-action
    ''' phase does nothing. Super users, and users whose right on MPS_DSPH is "F", get Set_FormData.
    ''' The latter also get every mode allowed. Everyone else gets an OK-mode form limited to
    ''' viewing and finding.
    ''' </summary>
    Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, ByVal docFormXml As String, ByVal bModule As Boolean)
        Dim oXmlDoc As System.Xml.XmlDocument
        oXmlDoc = New System.Xml.XmlDocument
        If pVal.BeforeAction = True Then
            Dim oForm As SAPbouiCOM.Form
            ' The form number comes from GlobalObject.FormCount, and the stream is read from this
            ' assembly's manifest under the name in docFormXml.
            oForm = FormCreate(GlobalObject.SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(docFormXml), GlobalObject.FormCount, MMS_INIT.sTitleKeyName)
            ' Super users skip the rights lookup and get the same starting state as users with
            ' right "F".
            If PublicClass.PublicFun.Check_IsSuperUser(GlobalObject.SboApplication.Company.UserName, GlobalObject.Connection) = False Then

                ' Only the exact value "F" from Get_FormRight counts as full rights for the
                ' current company user; any other value leads to the read-only setup.
                If PublicClass.PublicFun.Get_FormRight("MPS_DSPH", GlobalObject.SboApplication.Company.UserName, GlobalObject.Connection) = "F" Then
                    '按 F
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_All
                    Set_FormData(oForm)
                Else
                    '其他只读
                    oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_View
                    ' Adding afm_Find to afm_View combines the two mode flags, so these users can
                    ' still search for documents while no other mode is enabled.
                    oForm.SupportedModes += SAPbouiCOM.BoAutoFormMode.afm_Find
                End If
            Else
                Set_FormData(oForm)
            End If
            ' The form is made visible only after its modes and starting state are set.
            oForm.Visible = True
        End If

    End Sub
    ''' <summary>
    ''' The overload taking (Boolean, Form) only clicks WL_XL on the given form inside a freeze. The
    ''' NormTime branch passes (Form, String, Boolean), so its calls bind to the public overload
    ''' below, not this one.
    ''' </summary>
    Private Sub SetItemStatus(ByVal bBoolean As Boolean, ByVal oForm As SAPbouiCOM.Form)
        Try
            oForm.Freeze(True)
            oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
        Catch ex As Exception
        Finally
            oForm.Freeze(False)
        End Try
    End Sub
    ''' <summary>
    ''' Puts a new form into its starting state: report type A101, pane 1 and Find mode, so the user
    ''' begins by searching for a document.
    ''' </summary>
    Private Sub Set_FormData(ByVal oForm As SAPbouiCOM.Form)

        oForm.ReportType = "A101"
        oForm.PaneLevel = 1
        oForm.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE
    End Sub
    ''' <summary>
    ''' Shows or hides 29 field pairs on the form, each a value item with a partner whose name is
    ''' the same plus a leading T. With ISOpen False, every pair is hidden. With ISOpen True, each
    ''' of the ten team codes tested below sets all 29 pairs, so the result does not depend on
    ''' earlier calls; a code not in the list changes nothing. A missing item raises an exception
    ''' that the Catch discards, and the pairs after it keep their earlier state.
    ''' </summary>
    Public Sub SetItemStatus(ByVal uForm As SAPbouiCOM.Form, ByVal TeamCode As String, ByVal ISOpen As Boolean)
        Try
            If ISOpen Then '可见
                ' ZA01 hides every pair, the same result as ZK01 and as ISOpen False.
                If TeamCode = "ZA01" Then '上料班组
                    uForm.Items.Item("McCode").Visible = False
                    uForm.Items.Item("TMcCode").Visible = False
                    uForm.Items.Item("McName").Visible = False
                    uForm.Items.Item("TMcName").Visible = False
                    uForm.Items.Item("PITTime").Visible = False
                    uForm.Items.Item("TPITTime").Visible = False
                    uForm.Items.Item("ToolNum").Visible = False
                    uForm.Items.Item("TToolNum").Visible = False
                    uForm.Items.Item("ROUTNum").Visible = False
                    uForm.Items.Item("TROUTNum").Visible = False
                    uForm.Items.Item("BendNum").Visible = False
                    uForm.Items.Item("TBendNum").Visible = False
                    uForm.Items.Item("CutNum").Visible = False
                    uForm.Items.Item("TCutNum").Visible = False
                    uForm.Items.Item("JoinNum").Visible = False
                    uForm.Items.Item("TJoinNum").Visible = False
                    uForm.Items.Item("JoinLgth").Visible = False
                    uForm.Items.Item("TJoinLgth").Visible = False
                    uForm.Items.Item("TSowNum").Visible = False
                    uForm.Items.Item("SowNum").Visible = False
                    uForm.Items.Item("PolLgth").Visible = False
                    uForm.Items.Item("TPolLgth").Visible = False
                    uForm.Items.Item("PolNum").Visible = False
                    uForm.Items.Item("TPolNum").Visible = False
                    uForm.Items.Item("PuSdFace").Visible = False
                    uForm.Items.Item("TPuSdFace").Visible = False
                    uForm.Items.Item("DrawFace").Visible = False
                    uForm.Items.Item("TDrawFace").Visible = False
                    uForm.Items.Item("DrawView").Visible = False
                    uForm.Items.Item("TDrawView").Visible = False
                    uForm.Items.Item("Worklgth").Visible = False
                    uForm.Items.Item("TWorklgth").Visible = False
                    uForm.Items.Item("ByBitNum").Visible = False
                    uForm.Items.Item("TByBitNum").Visible = False
                    uForm.Items.Item("DODCode").Visible = False
                    uForm.Items.Item("TDODCode").Visible = False
                    uForm.Items.Item("RollView").Visible = False
                    uForm.Items.Item("TRollView").Visible = False
                    uForm.Items.Item("PackLay").Visible = False
                    uForm.Items.Item("TPackLay").Visible = False
                    uForm.Items.Item("SecShape").Visible = False
                    uForm.Items.Item("TSecShape").Visible = False
                    uForm.Items.Item("PackNorm").Visible = False
                    uForm.Items.Item("TPackNorm").Visible = False
                    uForm.Items.Item("AcTimes").Visible = False
                    uForm.Items.Item("TAcTimes").Visible = False
                    uForm.Items.Item("UpMold").Visible = False
                    uForm.Items.Item("TUpMold").Visible = False
                    uForm.Items.Item("LowMold").Visible = False
                    uForm.Items.Item("TLowMold").Visible = False
                    uForm.Items.Item("Specoef").Visible = False
                    uForm.Items.Item("TSpecoef").Visible = False
                    uForm.Items.Item("TScrView").Visible = False
                    uForm.Items.Item("ScrView").Visible = False
                    uForm.Items.Item("TBendSide").Visible = False
                    uForm.Items.Item("BendSide").Visible = False
                    uForm.Items.Item("TItemArea").Visible = False
                    uForm.Items.Item("ItemArea").Visible = False
                ElseIf TeamCode = "ZL01" Then '翻折班组
                    ' ZL01 shows only McCode, McName and PITTime with their T items and hides the
                    ' other 26 pairs.
                    uForm.Items.Item("McCode").Visible = True
                    uForm.Items.Item("TMcCode").Visible = True
                    uForm.Items.Item("McName").Visible = True
                    uForm.Items.Item("TMcName").Visible = True
                    uForm.Items.Item("PITTime").Visible = True
                    uForm.Items.Item("TPITTime").Visible = True
                    uForm.Items.Item("ToolNum").Visible = False
                    uForm.Items.Item("TToolNum").Visible = False
                    uForm.Items.Item("ROUTNum").Visible = False
                    uForm.Items.Item("TROUTNum").Visible = False
                    uForm.Items.Item("BendNum").Visible = False
                    uForm.Items.Item("TBendNum").Visible = False
                    uForm.Items.Item("CutNum").Visible = False
                    uForm.Items.Item("TCutNum").Visible = False
                    uForm.Items.Item("JoinNum").Visible = False
                    uForm.Items.Item("TJoinNum").Visible = False
                    uForm.Items.Item("JoinLgth").Visible = False
                    uForm.Items.Item("TJoinLgth").Visible = False
                    uForm.Items.Item("TSowNum").Visible = False
                    uForm.Items.Item("SowNum").Visible = False
                    uForm.Items.Item("PolLgth").Visible = False
                    uForm.Items.Item("TPolLgth").Visible = False
                    uForm.Items.Item("PolNum").Visible = False
                    uForm.Items.Item("TPolNum").Visible = False
                    uForm.Items.Item("PuSdFace").Visible = False
                    uForm.Items.Item("TPuSdFace").Visible = False
                    uForm.Items.Item("DrawFace").Visible = False
                    uForm.Items.Item("TDrawFace").Visible = False
                    uForm.Items.Item("DrawView").Visible = False
                    uForm.Items.Item("TDrawView").Visible = False
                    uForm.Items.Item("Worklgth").Visible = False
                    uForm.Items.Item("TWorklgth").Visible = False
                    uForm.Items.Item("ByBitNum").Visible = False
                    uForm.Items.Item("TByBitNum").Visible = False
                    uForm.Items.Item("DODCode").Visible = False
                    uForm.Items.Item("TDODCode").Visible = False
                    uForm.Items.Item("RollView").Visible = False
                    uForm.Items.Item("TRollView").Visible = False
                    uForm.Items.Item("PackLay").Visible = False
                    uForm.Items.Item("TPackLay").Visible = False
                    uForm.Items.Item("SecShape").Visible = False
                    uForm.Items.Item("TSecShape").Visible = False
                    uForm.Items.Item("PackNorm").Visible = False
                    uForm.Items.Item("TPackNorm").Visible = False
                    uForm.Items.Item("AcTimes").Visible = False
                    uForm.Items.Item("TAcTimes").Visible = False
                    uForm.Items.Item("UpMold").Visible = False
                    uForm.Items.Item("TUpMold").Visible = False
                    uForm.Items.Item("LowMold").Visible = False
                    uForm.Items.Item("TLowMold").Visible = False
                    uForm.Items.Item("Specoef").Visible = False
                    uForm.Items.Item("TSpecoef").Visible = False
                    uForm.Items.Item("TScrView").Visible = False
                    uForm.Items.Item("ScrView").Visible = False
                    uForm.Items.Item("TBendSide").Visible = False
                    uForm.Items.Item("BendSide").Visible = False
                    uForm.Items.Item("TItemArea").Visible = False
                    uForm.Items.Item("ItemArea").Visible = False
                ElseIf TeamCode = "ZB01" Then '下料班组
                    ' ZB01 hides 25 pairs and then shows McCode, McName, PITTime and ToolNum with
                    ' their T items. No item is set twice, so the order of the two groups does not
                    ' matter.
                    uForm.Items.Item("ROUTNum").Visible = False
                    uForm.Items.Item("TROUTNum").Visible = False
                    uForm.Items.Item("BendNum").Visible = False
                    uForm.Items.Item("TBendNum").Visible = False
                    uForm.Items.Item("CutNum").Visible = False
                    uForm.Items.Item("TCutNum").Visible = False
                    uForm.Items.Item("JoinNum").Visible = False
                    uForm.Items.Item("TJoinNum").Visible = False
                    uForm.Items.Item("JoinLgth").Visible = False
                    uForm.Items.Item("TJoinLgth").Visible = False
                    uForm.Items.Item("TSowNum").Visible = False
                    uForm.Items.Item("SowNum").Visible = False
                    uForm.Items.Item("PolLgth").Visible = False
                    uForm.Items.Item("TPolLgth").Visible = False
                    uForm.Items.Item("PolNum").Visible = False
                    uForm.Items.Item("TPolNum").Visible = False
                    uForm.Items.Item("PuSdFace").Visible = False
                    uForm.Items.Item("TPuSdFace").Visible = False
                    uForm.Items.Item("DrawFace").Visible = False
                    uForm.Items.Item("TDrawFace").Visible = False
                    uForm.Items.Item("DrawView").Visible = False
                    uForm.Items.Item("TDrawView").Visible = False
                    uForm.Items.Item("Worklgth").Visible = False
                    uForm.Items.Item("TWorklgth").Visible = False
                    uForm.Items.Item("ByBitNum").Visible = False
                    uForm.Items.Item("TByBitNum").Visible = False
                    uForm.Items.Item("DODCode").Visible = False
                    uForm.Items.Item("TDODCode").Visible = False
                    uForm.Items.Item("RollView").Visible = False
                    uForm.Items.Item("TRollView").Visible = False
                    uForm.Items.Item("PackLay").Visible = False
                    uForm.Items.Item("TPackLay").Visible = False
                    uForm.Items.Item("SecShape").Visible = False
                    uForm.Items.Item("TSecShape").Visible = False
                    uForm.Items.Item("PackNorm").Visible = False
                    uForm.Items.Item("TPackNorm").Visible = False
                    uForm.Items.Item("AcTimes").Visible = False
                    uForm.Items.Item("TAcTimes").Visible = False
                    uForm.Items.Item("UpMold").Visible = False
                    uForm.Items.Item("TUpMold").Visible = False
                    uForm.Items.Item("LowMold").Visible = False
                    uForm.Items.Item("TLowMold").Visible = False
                    uForm.Items.Item("Specoef").Visible = False
                    uForm.Items.Item("TSpecoef").Visible = False
                    uForm.Items.Item("TScrView").Visible = False
                    uForm.Items.Item("ScrView").Visible = False
                    uForm.Items.Item("TBendSide").Visible = False
                    uForm.Items.Item("BendSide").Visible = False
                    uForm.Items.Item("TItemArea").Visible = False
                    uForm.Items.Item("ItemArea").Visible = False

                    uForm.Items.Item("McCode").Visible = True
                    uForm.Items.Item("TMcCode").Visible = True
                    uForm.Items.Item("McName").Visible = True
                    uForm.Items.Item("TMcName").Visible = True
                    uForm.Items.Item("PITTime").Visible = True
                    uForm.Items.Item("TPITTime").Visible = True
                    uForm.Items.Item("ToolNum").Visible = True
                    uForm.Items.Item("TToolNum").Visible = True

                ElseIf TeamCode = "ZD01" Then '铆转班组
                    ' ZD01 shows McCode, McName and ROUTNum with their T items and hides the other
                    ' 26 pairs.
                    uForm.Items.Item("PITTime").Visible = False
                    uForm.Items.Item("TPITTime").Visible = False
                    uForm.Items.Item("ToolNum").Visible = False
                    uForm.Items.Item("TToolNum").Visible = False
                    uForm.Items.Item("AcTimes").Visible = False
                    uForm.Items.Item("TAcTimes").Visible = False
                    uForm.Items.Item("BendNum").Visible = False
                    uForm.Items.Item("TBendNum").Visible = False
                    uForm.Items.Item("CutNum").Visible = False
                    uForm.Items.Item("TCutNum").Visible = False
                    uForm.Items.Item("JoinNum").Visible = False
                    uForm.Items.Item("TJoinNum").Visible = False
                    uForm.Items.Item("JoinLgth").Visible = False
                    uForm.Items.Item("TJoinLgth").Visible = False
                    uForm.Items.Item("TSowNum").Visible = False
                    uForm.Items.Item("SowNum").Visible = False
                    uForm.Items.Item("PolLgth").Visible = False
                    uForm.Items.Item("TPolLgth").Visible = False
                    uForm.Items.Item("PolNum").Visible = False
                    uForm.Items.Item("TPolNum").Visible = False
                    uForm.Items.Item("PuSdFace").Visible = False
                    uForm.Items.Item("TPuSdFace").Visible = False
                    uForm.Items.Item("DrawFace").Visible = False
                    uForm.Items.Item("TDrawFace").Visible = False
                    uForm.Items.Item("DrawView").Visible = False
                    uForm.Items.Item("TDrawView").Visible = False
                    uForm.Items.Item("Worklgth").Visible = False
                    uForm.Items.Item("TWorklgth").Visible = False
                    uForm.Items.Item("ByBitNum").Visible = False
                    uForm.Items.Item("TByBitNum").Visible = False
                    uForm.Items.Item("DODCode").Visible = False
                    uForm.Items.Item("TDODCode").Visible = False
                    uForm.Items.Item("RollView").Visible = False
                    uForm.Items.Item("TRollView").Visible = False
                    uForm.Items.Item("PackLay").Visible = False
                    uForm.Items.Item("TPackLay").Visible = False
                    uForm.Items.Item("SecShape").Visible = False
                    uForm.Items.Item("TSecShape").Visible = False
                    uForm.Items.Item("PackNorm").Visible = False
                    uForm.Items.Item("TPackNorm").Visible = False
                    uForm.Items.Item("UpMold").Visible = False
                    uForm.Items.Item("TUpMold").Visible = False
                    uForm.Items.Item("LowMold").Visible = False
                    uForm.Items.Item("TLowMold").Visible = False
                    uForm.Items.Item("Specoef").Visible = False
                    uForm.Items.Item("TSpecoef").Visible = False
                    uForm.Items.Item("TScrView").Visible = False
                    uForm.Items.Item("ScrView").Visible = False
                    uForm.Items.Item("TBendSide").Visible = False
                    uForm.Items.Item("BendSide").Visible = False
                    uForm.Items.Item("TItemArea").Visible = False
                    uForm.Items.Item("ItemArea").Visible = False

                    uForm.Items.Item("McCode").Visible = True
                    uForm.Items.Item("TMcCode").Visible = True
                    uForm.Items.Item("McName").Visible = True
                    uForm.Items.Item("TMcName").Visible = True
                    uForm.Items.Item("ROUTNum").Visible = True
                    uForm.Items.Item("TROUTNum").Visible = True
                ElseIf TeamCode = "ZE01" Then '刺孔班组

                    ' ZE01 shows McCode, McName, BendNum, CutNum, UpMold, LowMold, Specoef and
                    ' BendSide with their T items and hides the other 21 pairs. It is the only
                    ' branch that shows BendNum and BendSide, whose starting values 1 and "A" are
                    ' set when the form is opened from NormTime.
                    uForm.Items.Item("PITTime").Visible = False
                    uForm.Items.Item("TPITTime").Visible = False
                    uForm.Items.Item("ToolNum").Visible = False
                    uForm.Items.Item("TToolNum").Visible = False
                    uForm.Items.Item("ROUTNum").Visible = False
                    uForm.Items.Item("TROUTNum").Visible = False
                    uForm.Items.Item("AcTimes").Visible = False
                    uForm.Items.Item("TAcTimes").Visible = False

                    uForm.Items.Item("JoinNum").Visible = False
                    uForm.Items.Item("TJoinNum").Visible = False
                    uForm.Items.Item("JoinLgth").Visible = False
                    uForm.Items.Item("TJoinLgth").Visible = False
                    uForm.Items.Item("TSowNum").Visible = False
                    uForm.Items.Item("SowNum").Visible = False
                    uForm.Items.Item("PolLgth").Visible = False
                    uForm.Items.Item("TPolLgth").Visible = False
                    uForm.Items.Item("PolNum").Visible = False
                    uForm.Items.Item("TPolNum").Visible = False
                    uForm.Items.Item("PuSdFace").Visible = False
                    uForm.Items.Item("TPuSdFace").Visible = False
                    uForm.Items.Item("DrawFace").Visible = False
                    uForm.Items.Item("TDrawFace").Visible = False
                    uForm.Items.Item("DrawView").Visible = False
                    uForm.Items.Item("TDrawView").Visible = False
                    uForm.Items.Item("Worklgth").Visible = False
                    uForm.Items.Item("TWorklgth").Visible = False
                    uForm.Items.Item("ByBitNum").Visible = False
                    uForm.Items.Item("TByBitNum").Visible = False
                    uForm.Items.Item("DODCode").Visible = False
                    uForm.Items.Item("TDODCode").Visible = False
                    uForm.Items.Item("RollView").Visible = False
                    uForm.Items.Item("TRollView").Visible = False
                    uForm.Items.Item("PackLay").Visible = False
                    uForm.Items.Item("TPackLay").Visible = False
                    uForm.Items.Item("SecShape").Visible = False
                    uForm.Items.Item("TSecShape").Visible = False
                    uForm.Items.Item("PackNorm").Visible = False
                    uForm.Items.Item("TPackNorm").Visible = False

                    uForm.Items.Item("TScrView").Visible = False
                    uForm.Items.Item("ScrView").Visible = False

                    uForm.Items.Item("TItemArea").Visible = False
                    uForm.Items.Item("ItemArea").Visible = False

                    uForm.Items.Item("McCode").Visible = True
                    uForm.Items.Item("TMcCode").Visible = True
                    uForm.Items.Item("McName").Visible = True
                    uForm.Items.Item("TMcName").Visible = True
                    uForm.Items.Item("BendNum").Visible = True
                    uForm.Items.Item("TBendNum").Visible = True
                    uForm.Items.Item("CutNum").Visible = True
                    uForm.Items.Item("TCutNum").Visible = True
                    uForm.Items.Item("UpMold").Visible = True
                    uForm.Items.Item("TUpMold").Visible = True
                    uForm.Items.Item("LowMold").Visible = True
                    uForm.Items.Item("TLowMold").Visible = True
                    uForm.Items.Item("Specoef").Visible = True
                    uForm.Items.Item("TSpecoef").Visible = True
                    uForm.Items.Item("TBendSide").Visible = True
                    uForm.Items.Item("BendSide").Visible = True

                ElseIf TeamCode = "ZF01" Then '卷料
                    ' ZF01 hides 16 pairs and shows 13: RollView, JoinNum, JoinLgth, SowNum,
                    ' PolLgth, PolNum, PuSdFace, DrawFace, DrawView, Worklgth, ByBitNum, AcTimes
                    ' and ItemArea.
                    uForm.Items.Item("McCode").Visible = False
                    uForm.Items.Item("TMcCode").Visible = False
                    uForm.Items.Item("McName").Visible = False
                    uForm.Items.Item("TMcName").Visible = False
                    uForm.Items.Item("PITTime").Visible = False
                    uForm.Items.Item("TPITTime").Visible = False
                    uForm.Items.Item("ToolNum").Visible = False
                    uForm.Items.Item("TToolNum").Visible = False
                    uForm.Items.Item("ROUTNum").Visible = False
                    uForm.Items.Item("TROUTNum").Visible = False
                    uForm.Items.Item("BendNum").Visible = False
                    uForm.Items.Item("TBendNum").Visible = False
                    uForm.Items.Item("CutNum").Visible = False
                    uForm.Items.Item("TCutNum").Visible = False
                    uForm.Items.Item("DODCode").Visible = False
                    uForm.Items.Item("TDODCode").Visible = False
                    uForm.Items.Item("PackLay").Visible = False
                    uForm.Items.Item("TPackLay").Visible = False
                    uForm.Items.Item("SecShape").Visible = False
                    uForm.Items.Item("TSecShape").Visible = False
                    uForm.Items.Item("PackNorm").Visible = False
                    uForm.Items.Item("TPackNorm").Visible = False
                    uForm.Items.Item("UpMold").Visible = False
                    uForm.Items.Item("TUpMold").Visible = False
                    uForm.Items.Item("LowMold").Visible = False
                    uForm.Items.Item("TLowMold").Visible = False
                    uForm.Items.Item("Specoef").Visible = False
                    uForm.Items.Item("TSpecoef").Visible = False
                    uForm.Items.Item("TScrView").Visible = False
                    uForm.Items.Item("ScrView").Visible = False
                    uForm.Items.Item("TBendSide").Visible = False
                    uForm.Items.Item("BendSide").Visible = False

                    uForm.Items.Item("RollView").Visible = True
                    uForm.Items.Item("TRollView").Visible = True
                    uForm.Items.Item("JoinNum").Visible = True
                    uForm.Items.Item("TJoinNum").Visible = True
                    uForm.Items.Item("JoinLgth").Visible = True
                    uForm.Items.Item("TJoinLgth").Visible = True

                    uForm.Items.Item("TSowNum").Visible = True
                    uForm.Items.Item("SowNum").Visible = True

                    uForm.Items.Item("PolLgth").Visible = True
                    uForm.Items.Item("TPolLgth").Visible = True
                    uForm.Items.Item("PolNum").Visible = True
                    uForm.Items.Item("TPolNum").Visible = True
                    uForm.Items.Item("PuSdFace").Visible = True
                    uForm.Items.Item("TPuSdFace").Visible = True
                    uForm.Items.Item("DrawFace").Visible = True
                    uForm.Items.Item("TDrawFace").Visible = True
                    uForm.Items.Item("DrawView").Visible = True
                    uForm.Items.Item("TDrawView").Visible = True

                    uForm.Items.Item("Worklgth").Visible = True
                    uForm.Items.Item("TWorklgth").Visible = True
                    uForm.Items.Item("ByBitNum").Visible = True
                    uForm.Items.Item("TByBitNum").Visible = True

                    uForm.Items.Item("AcTimes").Visible = True
                    uForm.Items.Item("TAcTimes").Visible = True

                    uForm.Items.Item("TItemArea").Visible = True
                    uForm.Items.Item("ItemArea").Visible = True
                ElseIf TeamCode = "ZH01" Then '排版打包班组
                    ' ZH01 shows only ItemArea and DODCode. Both are seeded when the form opens:
                    ' DODCode from the document's U_DODCode, and ItemArea from the document or
                    ' from the item's acreage.
                    uForm.Items.Item("McCode").Visible = False
                    uForm.Items.Item("TMcCode").Visible = False
                    uForm.Items.Item("McName").Visible = False
                    uForm.Items.Item("TMcName").Visible = False
                    uForm.Items.Item("PITTime").Visible = False
                    uForm.Items.Item("TPITTime").Visible = False
                    uForm.Items.Item("ToolNum").Visible = False
                    uForm.Items.Item("TToolNum").Visible = False
                    uForm.Items.Item("ROUTNum").Visible = False
                    uForm.Items.Item("TROUTNum").Visible = False
                    uForm.Items.Item("BendNum").Visible = False
                    uForm.Items.Item("TBendNum").Visible = False
                    uForm.Items.Item("CutNum").Visible = False
                    uForm.Items.Item("TCutNum").Visible = False
                    uForm.Items.Item("JoinNum").Visible = False
                    uForm.Items.Item("TJoinNum").Visible = False
                    uForm.Items.Item("JoinLgth").Visible = False
                    uForm.Items.Item("TJoinLgth").Visible = False
                    uForm.Items.Item("TSowNum").Visible = False
                    uForm.Items.Item("SowNum").Visible = False
                    uForm.Items.Item("PolLgth").Visible = False
                    uForm.Items.Item("TPolLgth").Visible = False
                    uForm.Items.Item("PolNum").Visible = False
                    uForm.Items.Item("TPolNum").Visible = False
                    uForm.Items.Item("PuSdFace").Visible = False
                    uForm.Items.Item("TPuSdFace").Visible = False
                    uForm.Items.Item("DrawFace").Visible = False
                    uForm.Items.Item("TDrawFace").Visible = False
                    uForm.Items.Item("DrawView").Visible = False
                    uForm.Items.Item("TDrawView").Visible = False
                    uForm.Items.Item("Worklgth").Visible = False
                    uForm.Items.Item("TWorklgth").Visible = False
                    uForm.Items.Item("ByBitNum").Visible = False
                    uForm.Items.Item("TByBitNum").Visible = False
                    uForm.Items.Item("AcTimes").Visible = False
                    uForm.Items.Item("TAcTimes").Visible = False
                    uForm.Items.Item("RollView").Visible = False
                    uForm.Items.Item("TRollView").Visible = False
                    uForm.Items.Item("PackLay").Visible = False
                    uForm.Items.Item("TPackLay").Visible = False
                    uForm.Items.Item("SecShape").Visible = False
                    uForm.Items.Item("TSecShape").Visible = False
                    uForm.Items.Item("PackNorm").Visible = False
                    uForm.Items.Item("TPackNorm").Visible = False
                    uForm.Items.Item("UpMold").Visible = False
                    uForm.Items.Item("TUpMold").Visible = False
                    uForm.Items.Item("LowMold").Visible = False
                    uForm.Items.Item("TLowMold").Visible = False
                    uForm.Items.Item("Specoef").Visible = False
                    uForm.Items.Item("TSpecoef").Visible = False
                    uForm.Items.Item("TScrView").Visible = False
                    uForm.Items.Item("ScrView").Visible = False
                    uForm.Items.Item("TBendSide").Visible = False
                    uForm.Items.Item("BendSide").Visible = False

                    uForm.Items.Item("TItemArea").Visible = True
                    uForm.Items.Item("ItemArea").Visible = True
                    uForm.Items.Item("DODCode").Visible = True
                    uForm.Items.Item("TDODCode").Visible = True

                ElseIf TeamCode = "ZP01" Then '粘合班组
                    ' ZP01 shows only PackLay, SecShape and PackNorm with their T items.
                    uForm.Items.Item("PITTime").Visible = False
                    uForm.Items.Item("TPITTime").Visible = False
                    uForm.Items.Item("ToolNum").Visible = False
                    uForm.Items.Item("TToolNum").Visible = False
                    uForm.Items.Item("ROUTNum").Visible = False
                    uForm.Items.Item("TROUTNum").Visible = False
                    uForm.Items.Item("BendNum").Visible = False
                    uForm.Items.Item("TBendNum").Visible = False
                    uForm.Items.Item("CutNum").Visible = False
                    uForm.Items.Item("TCutNum").Visible = False
                    uForm.Items.Item("JoinNum").Visible = False
                    uForm.Items.Item("TJoinNum").Visible = False
                    uForm.Items.Item("JoinLgth").Visible = False
                    uForm.Items.Item("TJoinLgth").Visible = False
                    uForm.Items.Item("TSowNum").Visible = False
                    uForm.Items.Item("SowNum").Visible = False
                    uForm.Items.Item("PolLgth").Visible = False
                    uForm.Items.Item("TPolLgth").Visible = False
                    uForm.Items.Item("PolNum").Visible = False
                    uForm.Items.Item("TPolNum").Visible = False
                    uForm.Items.Item("PuSdFace").Visible = False
                    uForm.Items.Item("TPuSdFace").Visible = False
                    uForm.Items.Item("DrawFace").Visible = False
                    uForm.Items.Item("TDrawFace").Visible = False
                    uForm.Items.Item("DrawView").Visible = False
                    uForm.Items.Item("TDrawView").Visible = False
                    uForm.Items.Item("Worklgth").Visible = False
                    uForm.Items.Item("TWorklgth").Visible = False
                    uForm.Items.Item("ByBitNum").Visible = False
                    uForm.Items.Item("TByBitNum").Visible = False
                    uForm.Items.Item("DODCode").Visible = False
                    uForm.Items.Item("TDODCode").Visible = False
                    uForm.Items.Item("AcTimes").Visible = False
                    uForm.Items.Item("TAcTimes").Visible = False
                    uForm.Items.Item("UpMold").Visible = False
                    uForm.Items.Item("TUpMold").Visible = False
                    uForm.Items.Item("LowMold").Visible = False
                    uForm.Items.Item("TLowMold").Visible = False
                    uForm.Items.Item("Specoef").Visible = False
                    uForm.Items.Item("TSpecoef").Visible = False
                    uForm.Items.Item("TScrView").Visible = False
                    uForm.Items.Item("ScrView").Visible = False
                    uForm.Items.Item("TBendSide").Visible = False
                    uForm.Items.Item("BendSide").Visible = False
                    uForm.Items.Item("TItemArea").Visible = False
                    uForm.Items.Item("ItemArea").Visible = False

                    uForm.Items.Item("McCode").Visible = False
                    uForm.Items.Item("TMcCode").Visible = False
                    uForm.Items.Item("McName").Visible = False
                    uForm.Items.Item("TMcName").Visible = False
                    uForm.Items.Item("RollView").Visible = False
                    uForm.Items.Item("TRollView").Visible = False
                    uForm.Items.Item("PackLay").Visible = True
                    uForm.Items.Item("TPackLay").Visible = True
                    uForm.Items.Item("SecShape").Visible = True
                    uForm.Items.Item("TSecShape").Visible = True
                    uForm.Items.Item("PackNorm").Visible = True
                    uForm.Items.Item("TPackNorm").Visible = True
                ElseIf TeamCode = "ZJ01" Then '丝印班组
                    ' ZJ01 shows only ScrView and TScrView.
                    uForm.Items.Item("PITTime").Visible = False
                    uForm.Items.Item("TPITTime").Visible = False
                    uForm.Items.Item("ToolNum").Visible = False
                    uForm.Items.Item("TToolNum").Visible = False
                    uForm.Items.Item("ROUTNum").Visible = False
                    uForm.Items.Item("TROUTNum").Visible = False
                    uForm.Items.Item("BendNum").Visible = False
                    uForm.Items.Item("TBendNum").Visible = False
                    uForm.Items.Item("CutNum").Visible = False
                    uForm.Items.Item("TCutNum").Visible = False
                    uForm.Items.Item("JoinNum").Visible = False
                    uForm.Items.Item("TJoinNum").Visible = False
                    uForm.Items.Item("JoinLgth").Visible = False
                    uForm.Items.Item("TJoinLgth").Visible = False
                    uForm.Items.Item("TSowNum").Visible = False
                    uForm.Items.Item("SowNum").Visible = False
                    uForm.Items.Item("PolLgth").Visible = False
                    uForm.Items.Item("TPolLgth").Visible = False
                    uForm.Items.Item("PolNum").Visible = False
                    uForm.Items.Item("TPolNum").Visible = False
                    uForm.Items.Item("PuSdFace").Visible = False
                    uForm.Items.Item("TPuSdFace").Visible = False
                    uForm.Items.Item("DrawFace").Visible = False
                    uForm.Items.Item("TDrawFace").Visible = False
                    uForm.Items.Item("DrawView").Visible = False
                    uForm.Items.Item("TDrawView").Visible = False
                    uForm.Items.Item("Worklgth").Visible = False
                    uForm.Items.Item("TWorklgth").Visible = False
                    uForm.Items.Item("ByBitNum").Visible = False
                    uForm.Items.Item("TByBitNum").Visible = False
                    uForm.Items.Item("DODCode").Visible = False
                    uForm.Items.Item("TDODCode").Visible = False
                    uForm.Items.Item("AcTimes").Visible = False
                    uForm.Items.Item("TAcTimes").Visible = False
                    uForm.Items.Item("UpMold").Visible = False
                    uForm.Items.Item("TUpMold").Visible = False
                    uForm.Items.Item("LowMold").Visible = False
                    uForm.Items.Item("TLowMold").Visible = False
                    uForm.Items.Item("Specoef").Visible = False
                    uForm.Items.Item("TSpecoef").Visible = False
                    uForm.Items.Item("McCode").Visible = False
                    uForm.Items.Item("TMcCode").Visible = False
                    uForm.Items.Item("McName").Visible = False
                    uForm.Items.Item("TMcName").Visible = False
                    uForm.Items.Item("RollView").Visible = False
                    uForm.Items.Item("TRollView").Visible = False
                    uForm.Items.Item("PackLay").Visible = False
                    uForm.Items.Item("TPackLay").Visible = False
                    uForm.Items.Item("SecShape").Visible = False
                    uForm.Items.Item("TSecShape").Visible = False
                    uForm.Items.Item("PackNorm").Visible = False
                    uForm.Items.Item("TPackNorm").Visible = False
                    uForm.Items.Item("TBendSide").Visible = False
                    uForm.Items.Item("BendSide").Visible = False
                    uForm.Items.Item("TItemArea").Visible = False
                    uForm.Items.Item("ItemArea").Visible = False
                    uForm.Items.Item("TScrView").Visible = True
                    uForm.Items.Item("ScrView").Visible = True

                ElseIf TeamCode = "ZK01" Then '半蚀刻班组
                    ' ZK01 hides every pair, like ZA01.
                    uForm.Items.Item("McCode").Visible = False
                    uForm.Items.Item("TMcCode").Visible = False
                    uForm.Items.Item("McName").Visible = False
                    uForm.Items.Item("TMcName").Visible = False
                    uForm.Items.Item("PITTime").Visible = False
                    uForm.Items.Item("TPITTime").Visible = False
                    uForm.Items.Item("ToolNum").Visible = False
                    uForm.Items.Item("TToolNum").Visible = False
                    uForm.Items.Item("ROUTNum").Visible = False
                    uForm.Items.Item("TROUTNum").Visible = False
                    uForm.Items.Item("BendNum").Visible = False
                    uForm.Items.Item("TBendNum").Visible = False
                    uForm.Items.Item("CutNum").Visible = False
                    uForm.Items.Item("TCutNum").Visible = False
                    uForm.Items.Item("JoinNum").Visible = False
                    uForm.Items.Item("TJoinNum").Visible = False
                    uForm.Items.Item("JoinLgth").Visible = False
                    uForm.Items.Item("TJoinLgth").Visible = False
                    uForm.Items.Item("TSowNum").Visible = False
                    uForm.Items.Item("SowNum").Visible = False
                    uForm.Items.Item("PolLgth").Visible = False
                    uForm.Items.Item("TPolLgth").Visible = False
                    uForm.Items.Item("PolNum").Visible = False
                    uForm.Items.Item("TPolNum").Visible = False
                    uForm.Items.Item("PuSdFace").Visible = False
                    uForm.Items.Item("TPuSdFace").Visible = False
                    uForm.Items.Item("DrawFace").Visible = False
                    uForm.Items.Item("TDrawFace").Visible = False
                    uForm.Items.Item("DrawView").Visible = False
                    uForm.Items.Item("TDrawView").Visible = False
                    uForm.Items.Item("Worklgth").Visible = False
                    uForm.Items.Item("TWorklgth").Visible = False
                    uForm.Items.Item("ByBitNum").Visible = False
                    uForm.Items.Item("TByBitNum").Visible = False
                    uForm.Items.Item("DODCode").Visible = False
                    uForm.Items.Item("TDODCode").Visible = False
                    uForm.Items.Item("RollView").Visible = False
                    uForm.Items.Item("TRollView").Visible = False
                    uForm.Items.Item("PackLay").Visible = False
                    uForm.Items.Item("TPackLay").Visible = False
                    uForm.Items.Item("SecShape").Visible = False
                    uForm.Items.Item("TSecShape").Visible = False
                    uForm.Items.Item("PackNorm").Visible = False
                    uForm.Items.Item("TPackNorm").Visible = False
                    uForm.Items.Item("AcTimes").Visible = False
                    uForm.Items.Item("TAcTimes").Visible = False
                    uForm.Items.Item("UpMold").Visible = False
                    uForm.Items.Item("TUpMold").Visible = False
                    uForm.Items.Item("LowMold").Visible = False
                    uForm.Items.Item("TLowMold").Visible = False
                    uForm.Items.Item("Specoef").Visible = False
                    uForm.Items.Item("TSpecoef").Visible = False
                    uForm.Items.Item("TScrView").Visible = False
                    uForm.Items.Item("ScrView").Visible = False
                    uForm.Items.Item("TBendSide").Visible = False
                    uForm.Items.Item("BendSide").Visible = False
                    uForm.Items.Item("TItemArea").Visible = False
                    uForm.Items.Item("ItemArea").Visible = False
                End If
            Else
                ' This path runs when the NormTime validation fails, so the form opened there
                ' shows none of these 29 pairs.
                uForm.Items.Item("McCode").Visible = False
                uForm.Items.Item("TMcCode").Visible = False
                uForm.Items.Item("McName").Visible = False
                uForm.Items.Item("TMcName").Visible = False
                uForm.Items.Item("PITTime").Visible = False
                uForm.Items.Item("TPITTime").Visible = False
                uForm.Items.Item("ToolNum").Visible = False
                uForm.Items.Item("TToolNum").Visible = False
                uForm.Items.Item("ROUTNum").Visible = False
                uForm.Items.Item("TROUTNum").Visible = False
                uForm.Items.Item("BendNum").Visible = False
                uForm.Items.Item("TBendNum").Visible = False
                uForm.Items.Item("CutNum").Visible = False
                uForm.Items.Item("TCutNum").Visible = False
                uForm.Items.Item("JoinNum").Visible = False
                uForm.Items.Item("TJoinNum").Visible = False
                uForm.Items.Item("JoinLgth").Visible = False
                uForm.Items.Item("TJoinLgth").Visible = False
                uForm.Items.Item("TSowNum").Visible = False
                uForm.Items.Item("SowNum").Visible = False
                uForm.Items.Item("PolLgth").Visible = False
                uForm.Items.Item("TPolLgth").Visible = False
                uForm.Items.Item("PolNum").Visible = False
                uForm.Items.Item("TPolNum").Visible = False
                uForm.Items.Item("PuSdFace").Visible = False
                uForm.Items.Item("TPuSdFace").Visible = False
                uForm.Items.Item("DrawFace").Visible = False
                uForm.Items.Item("TDrawFace").Visible = False
                uForm.Items.Item("DrawView").Visible = False
                uForm.Items.Item("TDrawView").Visible = False
                uForm.Items.Item("Worklgth").Visible = False
                uForm.Items.Item("TWorklgth").Visible = False
                uForm.Items.Item("ByBitNum").Visible = False
                uForm.Items.Item("TByBitNum").Visible = False
                uForm.Items.Item("DODCode").Visible = False
                uForm.Items.Item("TDODCode").Visible = False
                uForm.Items.Item("RollView").Visible = False
                uForm.Items.Item("TRollView").Visible = False
                uForm.Items.Item("PackLay").Visible = False
                uForm.Items.Item("TPackLay").Visible = False
                uForm.Items.Item("SecShape").Visible = False
                uForm.Items.Item("TSecShape").Visible = False
                uForm.Items.Item("PackNorm").Visible = False
                uForm.Items.Item("TPackNorm").Visible = False
                uForm.Items.Item("AcTimes").Visible = False
                uForm.Items.Item("TAcTimes").Visible = False
                uForm.Items.Item("UpMold").Visible = False
                uForm.Items.Item("TUpMold").Visible = False
                uForm.Items.Item("LowMold").Visible = False
                uForm.Items.Item("TLowMold").Visible = False
                uForm.Items.Item("Specoef").Visible = False
                uForm.Items.Item("TSpecoef").Visible = False
                uForm.Items.Item("TScrView").Visible = False
                uForm.Items.Item("ScrView").Visible = False
                uForm.Items.Item("TBendSide").Visible = False
                uForm.Items.Item("BendSide").Visible = False
                uForm.Items.Item("TItemArea").Visible = False
                uForm.Items.Item("ItemArea").Visible = False
            End If
        Catch ex As Exception
        End Try
    End Sub
End Class
End Namespace
