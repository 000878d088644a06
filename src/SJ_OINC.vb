' Drives an SAP Business One add-on form for goods-receipt requests kept in the user tables
' @SJ_OINC (header) and @SJ_OINC1 (lines), with batch allocations held in SJ_BatchSelect.
' ItemEvent handles buttons and choose-from-list picks, MenuEvent handles the standard menus, and
' FormDataEvent decides which buttons and fields are usable after a record is loaded or saved. A
' request moves through U_WddStatus: approval writes 'Y', un-approval writes 'R' and cancellation
' writes 'C'. Posting creates an inventory goods receipt through the DI API and stores its key in
' U_ASN, which the posting, cancellation and visibility checks then test. Status changes are
' written with direct SQL through GlobalObject.Connection, not through the form's data source, and
' approval, un-approval and cancellation end by activating menu 1304.
Namespace MMS
''' <summary>
''' Inherits BaseForm and overrides its ItemEvent and MenuEvent; FormDataEvent, LayoutKeyInfo and
''' MenuEvent_FormCreate are public so they can be invoked from outside the class.
''' </summary>
Public Class SJ_OINC
    Inherits BaseForm
    ''' <summary>
    ''' Entry point for every item event of this form. Clicks are handled when pVal.BeforeAction is
    ''' False, except the save button '1', which is validated before the action so that setting
    ''' BubbleEvent = False can still stop the save. Choose-from-list results are written into the
    ''' Mat1 row given by pVal.Row.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        Dim mat1 As SAPbouiCOM.Matrix

        Dim dat As Date
        Dim oDBDataSource As SAPbouiCOM.DBDataSource
        Dim sqlstr As String = ""
        Dim sBatchSql As String = ""
        Dim DRows() As DataRow
        Dim Remark As String = ""
        oForm = GlobalObject.SboApplication.Forms.Item(FormUID)
        mat1 = oForm.Items.Item("Mat1").Specific
        ' Form_ModuleHas maps a form UID to the UID of a selection form opened from it, and
        ' DataLoad fills it. While such a child is registered, the event is marked not to bubble
        ' and focus moves to the child.
        If GlobalObject.Form_ModuleHas.ContainsKey(pVal.FormUID) Then
            BubbleEvent = False
            GlobalObject.SboApplication.Forms.Item(GlobalObject.Form_ModuleHas(pVal.FormUID).ToString).Select()
        End If
        Select Case pVal.EventType
            Case SAPbouiCOM.BoEventTypes.et_VALIDATE
            Case SAPbouiCOM.BoEventTypes.et_CLICK
                If pVal.BeforeAction = False Then
                    If pVal.ItemUID = "DataLoad" Then
                        ' Loading from the selection form is allowed only on a new, unsaved
                        ' request.
                        If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                            PublicClass.PublicFun.Set_StatusBarMessage(GlobalObject.SboApplication, GlobalObject.SBOLanguage, "请在添加模式下操作!", "", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            Exit Sub
                        End If
                        ' The business-partner code is copied into the selection form below, so an
                        ' empty code stops the action here.
                        Dim strCardCode As String = oForm.Items.Item("CardCode").Specific.string '卡号
                        If strCardCode = "" Then
                            GlobalObject.SboApplication.SetStatusBarMessage("请选择供应商!")
                            BubbleEvent = False
                            oForm.Freeze(False)
                            Exit Sub
                        End If
                        ' Creates the selection form from an XML resource embedded in this
                        ' assembly, passing GlobalObject.FormCount to the shared creation helper.
                        oForm = PublicClass.PublicFun.FormCreate(GlobalObject.SboApplication, System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("MMS.选择采购订单_OINC.xml"), GlobalObject.FormCount, "")
                        ' Registers the pair in both directions: parent to child here, and child
                        ' to parent on the next line. The first map lets the check at the top of
                        ' this method redirect events to the child, and the reverse map leads from
                        ' the child's UID back to this form.
                        GlobalObject.Form_ModuleHas.Add(pVal.FormUID, oForm.UniqueID)
                        GlobalObject.Module_FormModuleHas.Add(oForm.UniqueID, pVal.FormUID)
                        GlobalObject.SboApplication.SetStatusBarMessage("正在加载数据，请稍后...！", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        oForm.Items.Item("CardCode").Specific.string = strCardCode '商务伙伴
                        oForm.Visible = True
                        GlobalObject.SboApplication.SetStatusBarMessage("数据加载完成！", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        ' PostType is read from this (the parent) form; the selection form has none.
                        If GlobalObject.SboApplication.Forms.Item(pVal.FormUID).Items.Item("PostType").Specific.selected.value = "A" Then
                            ' When PostType is 'A' a message is shown and bubbling is stopped, but
                            ' the selection form has already been created and shown by this point.
                            GlobalObject.SboApplication.SetStatusBarMessage("已经收货完成不能,执行此操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            BubbleEvent = False
                            oForm.Freeze(False)
                        Else
                        End If
                    ElseIf pVal.ItemUID = "AppDoc" Then
                        ' Approval. The preconditions run in order and each failure exits. The
                        ' form must be in OK mode (saved and unchanged), and the current user must
                        ' be the creator stored in 'User' or be 'manager'. The user also needs
                        ' U_AppIG = 'Y' in OUSR, every batch-managed line needs a batch, and
                        ' 'Type' must be filled.
                        If pVal.BeforeAction = False Then
                            If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                                GlobalObject.SboApplication.SetStatusBarMessage("请在确定模式下执行此操作！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If
                            If Trim(GlobalObject.sSysUserName) <> oForm.Items.Item("User").Specific.string And Trim(GlobalObject.sSysUserName) <> "manager" Then
                                GlobalObject.SboApplication.SetStatusBarMessage("当前单据是由其他用户添加，不允许此操作！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If
                            ' Permission lookup: a row comes back only when the company user name
                            ' matches and the user-defined field U_AppIG is 'Y'. No row means the
                            ' user may not approve.
                            sqlstr = "select USER_CODE  from OUSR where USER_CODE = '" & QuoteSql(GlobalObject.SboApplication.Company.UserName) & "' and Isnull(U_AppIG,'')  = 'Y'"
                            GlobalObject.RecordSet = PublicClass.PublicFun.Get_DataRow(sqlstr, GlobalObject.Connection, "")
                            If GlobalObject.RecordSet.Count = 0 Then
                                GlobalObject.SboApplication.MessageBox("当前用户没有执行权限！")
                                Exit Sub
                            End If
                            '判断是否启用批次管理，并检查是否创建批次
                            sqlstr = " select LineId,t1.U_ItemCode from [@SJ_OINC1] t1 left join OITM t2  on t1.U_ItemCode=t2.ItemCode " _
                                   & "where t2.ManBtchNum='Y' and isnull(t1.U_BATCH,'')='' and t1.DocEntry='" & QuoteSql(oForm.Items.Item("DocEntry").Specific.string) & "'"
                            DRows = PublicClass.PublicFun.Get_DataRow(sqlstr, GlobalObject.Connection, "")
                            If DRows.Length > 0 Then
                                ' Only the first offending line is reported, because the loop body
                                ' exits the method on its first pass.
                                For J As Integer = 0 To DRows.Length - 1
                                    GlobalObject.SboApplication.MessageBox("当前行：【" & DRows(J).Item("LineId") & "】，物料编号：【" & DRows(J).Item("U_ItemCode") & "】物料启用批次管理，请选择或创建批次！")
                                    BubbleEvent = False
                                    oForm.Freeze(False)
                                    Exit Sub
                                Next
                            End If
                            If oForm.Items.Item("Type").Specific.string = "" Then
                                GlobalObject.SboApplication.SetStatusBarMessage("请维护收货类型！", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                BubbleEvent = False
                                oForm.Freeze(False)
                                Exit Sub
                            End If

                            ' A True result continues the approval; any other answer leaves the
                            ' document unchanged.
                            If PublicClass.PublicFun.Set_MsgBox(GlobalObject.SboApplication, GlobalObject.SBOLanguage, "是否确认当前收货内容，
                                并批准确认?", "Whether To close selected order?", "是", "否", "Yes", "No") Then
                            Else
                                BubbleEvent = False
                                Exit Sub
                            End If
                            ' Clicks WL_XL, then forces update mode and clicks button '1'. This
                            ' saves the form's current content before the status is written
                            ' directly in SQL below.
                            oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                            oForm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            ' Locks the header fields and the matrix on screen at once.
                            ' FormDataEvent applies the same locks again whenever a record whose
                            ' status is not 'R' is loaded.
                            oForm.Items.Item("Type").Enabled = False
                            oForm.Items.Item("Remark").Enabled = False
                            oForm.Items.Item("Mat1").Enabled = False
                            ' Writes the approved status 'Y' straight into the header table.
                            ' DataPostIN, UnApp and the cancel menu later test this value.
                            Dim sqlstrs As String _
                            = " update [@SJ_OINC] set U_WddStatus = 'Y' where DocEntry = '" & QuoteSql(oForm.Items.Item("DocEntry").Specific.string) & "'" & vbLf

                            PublicClass.PublicFun.Get_DataRow(sqlstrs, GlobalObject.Connection, "")
                            ' The form's data source is not updated by the direct SQL write
                            ' itself, so a menu is activated before the confirmation message.
                            GlobalObject.SboApplication.ActivateMenuItem("1304")
                            oForm.Freeze(False)
                            GlobalObject.SboApplication.MessageBox("确认完毕!", 1, "确认")
                        End If
                    ElseIf pVal.ItemUID = "UnApp" Then
                        ' Un-approval repeats the mode, ownership and U_AppIG checks of approval.
                        ' It then requires the stored status to be 'Y' and sets it to 'R', which
                        ' FormDataEvent treats as the editable state.
                        If pVal.BeforeAction = False Then
                            If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                                GlobalObject.SboApplication.SetStatusBarMessage("请在确定模式下执行此操作！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If
                            If Trim(GlobalObject.sSysUserName) <> oForm.Items.Item("User").Specific.string And Trim(GlobalObject.sSysUserName) <> "manager" Then
                                GlobalObject.SboApplication.SetStatusBarMessage("当前单据是由其他用户添加，不允许此操作！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If
                            sqlstr = "select USER_CODE  from OUSR where USER_CODE = '" & QuoteSql(GlobalObject.SboApplication.Company.UserName) & "' and Isnull(U_AppIG,'')  = 'Y'"
                            GlobalObject.RecordSet = PublicClass.PublicFun.Get_DataRow(sqlstr, GlobalObject.Connection, "")
                            If GlobalObject.RecordSet.Count = 0 Then
                                GlobalObject.SboApplication.MessageBox("当前用户没有执行权限！")
                                Exit Sub
                            End If
                            ' Reads the status from the database rather than from the form, so a
                            ' change made elsewhere since the form was loaded is respected.
                            sqlstr = "select 1  from [@SJ_OINC] where U_WddStatus = 'Y' and docentry = '" & QuoteSql(Trim(oForm.Items.Item("DocEntry").Specific.string)) & "'"
                            GlobalObject.RecordSet = PublicClass.PublicFun.Get_DataRow(sqlstr, GlobalObject.Connection, "")
                            If GlobalObject.RecordSet.Count = 0 Then
                                GlobalObject.SboApplication.MessageBox("仅在批准状态下才可以反审核单据！")
                                Exit Sub
                            End If
                            If PublicClass.PublicFun.Set_MsgBox(GlobalObject.SboApplication, GlobalObject.SBOLanguage, "是否反审核当前单据到申请状态?", "Whether To close selected order?", "是", "否", "Yes", "No") Then
                            Else
                                BubbleEvent = False
                                Exit Sub
                            End If
                            ' Unlike approval, no save is forced here; only the status column is
                            ' changed.
                            oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            Dim sqlstrs As String _
                            = " update [@SJ_OINC] set U_WddStatus = 'R' where DocEntry = '" & QuoteSql(oForm.Items.Item("DocEntry").Specific.string) & "'" & vbLf

                            PublicClass.PublicFun.Get_DataRow(sqlstrs, GlobalObject.Connection, "")
                            GlobalObject.SboApplication.ActivateMenuItem("1304")
                            oForm.Freeze(False)
                            GlobalObject.SboApplication.MessageBox("反审核确认完毕!", 1, "确认")
                        End If
                    ElseIf pVal.ItemUID = "F1" Then
                        ' Folder F1 shows pane 1, the pane the form opens on.
                        oForm.PaneLevel = 1
                    ElseIf pVal.ItemUID = "F3" Then
                        ' Both analysis panes need a saved document, identified by a non-empty
                        ' DocEntry; otherwise a mode message is shown.
                        If Trim(oForm.Items.Item("DocEntry").Specific.string) <> "" Then
                            oForm.Freeze(True)
                            oForm.PaneLevel = 3
                            Dim Grid3 As SAPbouiCOM.Grid
                            ' Compares each line's quantity with the quantity allocated to it in
                            ' SJ_BatchSelect for DocType 'SJ_OINC'. Example: a line of 10 with
                            ' allocations of 4 and 3 shows 7 allocated and a difference of 3. A
                            ' line with no allocations gets 0 through Isnull and a difference of
                            ' 10.
                            sqlstr = "
                                select t1.LineId 行号,t1.U_ItemCode 物料代码,t1.U_Qty 发料数量,Isnull(t2.Quantity,0) 已分配数量,t1.U_Qty - Isnull(t2.Quantity,0) 差异
                                from
	                                (select t1.DocEntry ,t2.LineId  ,t2.U_ItemCode ,Sum(t2.U_Qty)  U_Qty
	                                from  [@SJ_OINC] t1 left join [@SJ_OINC1] t2 on t1.DocEntry = t2.DocEntry 
	                                where t1.DocEntry =  '" & QuoteSql(oForm.Items.Item("DocEntry").Specific.string) & "' 
	                                group by t1.DocEntry ,t2.LineId  ,t2.U_ItemCode ) t1 
                                left join 
	                                (select t1.DocEntry,t1.LineId,t1.ItemCode,Sum(t1.Quantity)  Quantity
	                                from SJ_BatchSelect t1
	                                where DocType='SJ_OINC' and DocEntry = '" & QuoteSql(oForm.Items.Item("DocEntry").Specific.string) & "'  
	                                group by t1.DocEntry,t1.LineId,t1.ItemCode) t2
                                on t1.DocEntry = t2.DocEntry and t1.LineId = t2.LineId and t1.U_ItemCode = t2.ItemCode "
                            ' The query is first run through Get_DataRow only to learn whether it
                            ' returns rows. The grid is then filled by running the same text again
                            ' in the form's DataTable.
                            DRows = PublicClass.PublicFun.Get_DataRow(sqlstr, GlobalObject.Connection, "")
                            If DRows.Length > 0 Then
                                oForm.Freeze(True)
                                Dim oDa As SAPbouiCOM.DataTable
                                Grid3 = oForm.Items.Item("Grid3").Specific
                                oDa = oForm.DataSources.DataTables.Item("DataTable")
                                ' The query runs on DataTables.Item(0), but the grid is bound to
                                ' the table named 'DataTable', so both must refer to the same
                                ' table.
                                oForm.DataSources.DataTables.Item(0).ExecuteQuery(sqlstr)
                                Grid3.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                                ' Column titles are the Chinese aliases from the query, so
                                ' renaming an alias in the SQL requires changing these lookups as
                                ' well.
                                Grid3.Columns.Item("物料代码").LinkedObjectType = "4" '在列上创建一个链接
                                For i As Integer = 0 To Grid3.Columns.Count - 1
                                    Grid3.Columns.Item(i).TitleObject.Sortable = True
                                Next
                                oForm.Freeze(False)
                            Else
                                GlobalObject.SboApplication.SetStatusBarMessage("无查询数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                ' With no rows the grid is still bound and then cleared, so rows
                                ' from a previously shown document do not stay visible.
                                Grid3 = oForm.Items.Item("Grid3").Specific
                                Grid3.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                                Grid3.DataTable.Clear()
                            End If
                            oForm.Freeze(False)
                        Else
                            GlobalObject.SboApplication.SetStatusBarMessage("请在确定模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                        End If
                    ElseIf pVal.ItemUID = "F4" Then
                        If Trim(oForm.Items.Item("DocEntry").Specific.string) <> "" Then
                            oForm.Freeze(True)
                            oForm.PaneLevel = 4
                            Dim Grid As SAPbouiCOM.Grid
                            ' Lists each batch allocation of this document together with the
                            ' warehouse of the line it belongs to, joined on DocEntry and LineId.
                            sqlstr = "
                                 select t1.ItemCode 物料编号,t1.DistNumber 批次 ,t1.Quantity 数量 ,t2.U_WhsCode 仓库代码,t2.U_WhsName 仓库名称
                                    from SJ_BatchSelect t1 left join [@SJ_OINC1] t2 on t1.DocEntry =t2.DocEntry and t1.LineId = t2.LineId 
	                                where t1.DocType='SJ_OINC' and t1.DocEntry =  '" & QuoteSql(oForm.Items.Item("DocEntry").Specific.string) & "' "
                            DRows = PublicClass.PublicFun.Get_DataRow(sqlstr, GlobalObject.Connection, "")
                            If DRows.Length > 0 Then
                                oForm.Freeze(True)
                                Dim oDa As SAPbouiCOM.DataTable
                                Grid = oForm.Items.Item("Grid").Specific
                                oDa = oForm.DataSources.DataTables.Item("DataTable")
                                oForm.DataSources.DataTables.Item(0).ExecuteQuery(sqlstr)
                                Grid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                                ' The item-code and warehouse-code columns get link arrows to
                                ' their master records.
                                Grid.Columns.Item("物料编号").LinkedObjectType = "4" '在列上创建一个链接
                                Grid.Columns.Item("仓库代码").LinkedObjectType = "64" '在列上创建一个链接
                                For i As Integer = 0 To Grid.Columns.Count - 1
                                    Grid.Columns.Item(i).TitleObject.Sortable = True
                                Next
                                oForm.Freeze(False)
                            Else
                                GlobalObject.SboApplication.SetStatusBarMessage("无查询数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                Grid = oForm.Items.Item("Grid").Specific
                                Grid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                                Grid.DataTable.Clear()
                            End If
                            oForm.Freeze(False)
                        Else
                            GlobalObject.SboApplication.SetStatusBarMessage("请在确定模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                        End If
                    ElseIf pVal.ItemUID = "CreBNum" Then
                        ' Batch numbers can only be generated on a saved, unchanged document.
                        If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                            GlobalObject.SboApplication.SetStatusBarMessage("请添加或更新单据,请在【确认】模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            BubbleEvent = False
                            Exit Sub
                        End If
                        Dim Operation As String = ""
                        If oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                            Operation = "Add"
                        End If
                        oForm.Freeze(True)
                        Try
                            ' Builds today's batch prefix and a starting counter. Style 112 gives
                            ' the date as yyyymmdd. Num is the numeric value of the last three
                            ' characters of today's highest U_Batch in @SJ_REPL1, excluding this
                            ' DocEntry, plus 1000. MAX without GROUP BY always yields one row, and
                            ' Isnull turns "no batch today" into 0, which gives Num = 1000.
                            sqlstr = "select  convert(nvarchar(10),getdate() ,112) Batch, Isnull(Right(max(U_Batch),3),0)+1000 Num 
                                from [@SJ_REPL1]  where left(U_Batch,8) =  convert(nvarchar(10),getdate() ,112)
                                  and DocEntry <> '" & QuoteSql(oForm.Items.Item("DocEntry").Specific.string) & "'"
                            GlobalObject.RecordSet = PublicClass.PublicFun.Get_DataRow(sqlstr, GlobalObject.Connection, "")
                            mat1 = oForm.Items.Item("Mat1").Specific
                            If GlobalObject.RecordSet.Length > 0 Then
                                Dim num As Integer = GlobalObject.RecordSet(0)("Num")
                                Dim count As Integer = mat1.VisualRowCount
                                ' Each visible row gets the date followed by the last three digits
                                ' of an incrementing counter. Example: if today's highest batch
                                ' ends in '007', Num is 1007, and rows 1 and 2 receive date+'008'
                                ' and date+'009'. With no batch today they receive date+'001' and
                                ' date+'002'.
                                For i As Integer = 1 To count
                                    num = num + 1
                                    mat1.Columns.Item("BATCH").Cells.Item(i).Specific.String = GlobalObject.RecordSet(0)("Batch") + Right(num, 3)
                                Next
                            ElseIf GlobalObject.RecordSet.Length = 0 Then
                                ' This branch numbers from 1001 and queries the date again for
                                ' each row.
                                Dim num As Integer = 1000
                                Dim count As Integer = mat1.VisualRowCount
                                For i As Integer = 1 To count
                                    num = num + 1
                                    sqlstr = "select  convert(nvarchar(10),getdate() ,112) BATCH"
                                    GlobalObject.RecordSet = PublicClass.PublicFun.Get_DataRow(sqlstr, GlobalObject.Connection, "")
                                    mat1.Columns.Item("BATCH").Cells.Item(i).Specific.String = GlobalObject.RecordSet(0)("Batch") + Right(num, 3)
                                Next
                            End If
                            ' Filling the cells puts the form into update mode, and it is then
                            ' saved at once by clicking '1'; the comment below gives the reason.
                            If Operation <> "Add" Then
                                '报错：界面显示更新模式可以手工点保存，在入库回调函数中保存报错【更新数据时，标头发生了不可接受的更改】
                                If oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE Then
                                    oForm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                End If
                            End If
                        Catch ex As Exception
                            ' On failure the form keeps its mode, so unsaved edits stay
                            ' visible.
                            GlobalObject.SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                        Finally
                            ' Unfreezing in Finally keeps the form responsive whether or not the
                            ' generation succeeded.
                            oForm.Freeze(False)
                        End Try
                    ElseIf pVal.ItemUID = "DataPostIN" Then
                        ' Posting the goods receipt. The guards run in order. No receipt key may
                        ' be on the form, and the form's data source must show status 'Y'. The
                        ' user needs U_InCreate = 'Y', and batch-managed lines need batches. The
                        ' database must show status 'Y' and no U_ASN, and the form must be in OK
                        ' mode.
                        If oForm.Items.Item("ASN").Specific.string <> "" Then
                            GlobalObject.SboApplication.SetStatusBarMessage("已创建单据，禁止再次创建!", , True)
                            BubbleEvent = False
                            Exit Sub
                        End If
                        Dim oDBDataSource1 As SAPbouiCOM.DBDataSource

                        oDBDataSource1 = oForm.DataSources.DBDataSources.Item("@SJ_OINC")
                        If Trim(oDBDataSource1.GetValue("U_WddStatus", 0)) <> "Y" Then
                            GlobalObject.SboApplication.SetStatusBarMessage("单据必须批准，才能执行此操作！", , True)
                            BubbleEvent = False
                            Exit Sub
                        End If
                        sqlstr = "select USER_CODE  from OUSR where USER_CODE = '" & QuoteSql(GlobalObject.SboApplication.Company.UserName) & "' and Isnull(U_InCreate,'')  = 'Y'"
                        GlobalObject.RecordSet = PublicClass.PublicFun.Get_DataRow(sqlstr, GlobalObject.Connection, "")
                        If GlobalObject.RecordSet.Count = 0 Then
                            GlobalObject.SboApplication.MessageBox("当前用户没有执行权限！")
                            Exit Sub
                        End If
                        '判断是否启用批次管理，并检查是否创建批次
                        sqlstr = " select LineId,t1.U_ItemCode from [@SJ_OINC1] t1 left join OITM t2  on t1.U_ItemCode=t2.ItemCode " _
                               & "where t2.ManBtchNum='Y' and isnull(t1.U_BATCH,'')='' and t1.DocEntry='" & QuoteSql(oForm.Items.Item("DocEntry").Specific.string) & "'"
                        DRows = PublicClass.PublicFun.Get_DataRow(sqlstr, GlobalObject.Connection, "")
                        If DRows.Length > 0 Then
                            For J As Integer = 0 To DRows.Length - 1
                                GlobalObject.SboApplication.MessageBox("当前行：【" & DRows(J).Item("LineId") & "】，物料编号：【" & DRows(J).Item("U_ItemCode") & "】物料启用批次管理，请选择或创建批次！")
                                BubbleEvent = False
                                oForm.Freeze(False)
                                Exit Sub
                            Next
                        End If
                        ' Rechecks the approval in the database, because the data-source value
                        ' tested above reflects the record as it was loaded.
                        sqlstr = " select 1 from [@SJ_OINC] where U_WddStatus = 'Y' and DocEntry = '" & QuoteSql(oForm.Items.Item("DocEntry").Specific.string) & "'" & vbLf
                        DRows = PublicClass.PublicFun.Get_DataRow(sqlstr, GlobalObject.Connection, "")

                        If DRows.Length = 0 Then
                            GlobalObject.SboApplication.MessageBox("请先批准，再一键收货！")
                            BubbleEvent = False
                            oForm.Freeze(False)
                            Exit Sub
                        End If
                        '检查是否存在收货单
                        sqlstr = " select 1 from [@SJ_OINC] where isnull(U_ASN,'')<>'' and DocEntry='" & QuoteSql(oForm.Items.Item("DocEntry").Specific.string) & "'"
                        DRows = PublicClass.PublicFun.Get_DataRow(sqlstr, GlobalObject.Connection, "")
                        If DRows.Length > 0 Then
                            For J As Integer = 0 To DRows.Length - 1
                                GlobalObject.SboApplication.MessageBox("不能重复创建收货单！")
                                BubbleEvent = False
                                oForm.Freeze(False)
                                Exit Sub
                            Next
                        End If
                        If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                            GlobalObject.SboApplication.SetStatusBarMessage("请在确定模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            BubbleEvent = False
                            Exit Sub
                        End If
                        '创建收货单
                        PublicClass.PublicFun.SetCompany(True, GlobalObject.SboApplication, GlobalObject.SboCompany)
                        Dim oDocuments_IN As SAPbobsCOM.Documents
                        ' The goods receipt is built in memory through the DI API and is saved
                        ' only by the Add call after the line loop.
                        oDocuments_IN = GlobalObject.SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oInventoryGenEntry)

                        ' Returns one row per request line, with the header values repeated on
                        ' each row. The receipt's header fields are taken from the first row.
                        sqlstr = "select t1.U_ItemCode 物料编号,t1.U_WhsCode 仓库,t1.U_Qty 数量,t1.U_Price 单价,t0.U_DocDate 收货申请日期
                                ,t1.DocEntry 收货申请单号, t1.LineId 收货申请行号 ,Isnull(t1.U_Batch,'') 批次, Isnull(t0.U_Type,'')  收货类型 ,
                                isnull(t1.U_Depart,'')  部门,
                                isnull(t1.U_Project,'')  项目,
                                isnull(t1.U_AcctCode, '')  科目代码 
                                from [@SJ_OINC] t0 left join [@SJ_OINC1] t1 On t0.DocEntry=t1.DocEntry  
                                where t0.DocEntry= '" & QuoteSql(Trim(oForm.Items.Item("DocEntry").Specific.String)) & "'"
                        DRows = PublicClass.PublicFun.Get_DataRow(sqlstr, GlobalObject.Connection, "")

                        ' The receipt type and document date come from the request header, so the
                        ' receipt carries the request's date rather than today's.
                        oDocuments_IN.UserFields.Fields.Item("U_Type").Value = DRows(0).Item("收货类型") '收货类型
                        oDocuments_IN.DocDate = DRows(0).Item("收货申请日期")
                        Dim DRows_2() As DataRow
                        ' For each request line, the current Lines entry is filled and then
                        ' Lines.Add moves to the next one. Batch entries follow the same
                        ' fill-then-Add pattern inside the line.
                        For Index As Integer = 0 To DRows.Length - 1
                            oDocuments_IN.Lines.ItemCode = DRows(Index).Item("物料编号")
                            oDocuments_IN.Lines.WarehouseCode = DRows(Index).Item("仓库")
                            oDocuments_IN.Lines.Quantity = DRows(Index).Item("数量")
                            oDocuments_IN.Lines.AccountCode = DRows(Index).Item("科目代码")
                            oDocuments_IN.Lines.ProjectCode = DRows(Index).Item("项目")
                            oDocuments_IN.Lines.CostingCode = DRows(Index).Item("部门")

                            ' The base fields record which request and line each receipt line came
                            ' from. DocEntry is stored as both U_BaseEntry and U_BaseNum, and the
                            ' type is fixed to 'SJ_OINC'.
                            oDocuments_IN.Lines.UserFields.Fields.Item("U_BaseEntry").Value = CStr(DRows(Index).Item("收货申请单号"))
                            oDocuments_IN.Lines.UserFields.Fields.Item("U_BaseNum").Value = CStr(DRows(Index).Item("收货申请单号"))
                            oDocuments_IN.Lines.UserFields.Fields.Item("U_BaseLine").Value = CStr(DRows(Index).Item("收货申请行号"))
                            oDocuments_IN.Lines.UserFields.Fields.Item("U_BaseType").Value = "SJ_OINC"

                            ' Reads the batches allocated to this request line. DocEntry and
                            ' LineId go through CDbl and are inserted unquoted, while the item
                            ' code is quoted.
                            sBatchSql = "select DistNumber as 批次编号,Quantity as 批次数量 from  SJ_BatchSelect 
                                    where  DocType='SJ_OINC' and DocEntry=" & CDbl(DRows(Index).Item("收货申请单号")) & " 
                                    and LineId=" & CDbl(DRows(Index).Item("收货申请行号")) & " 
                                    and ItemCode='" & QuoteSql(DRows(Index).Item("物料编号")) & "'  "
                            DRows_2 = PublicClass.PublicFun.Get_DataRow(sBatchSql, GlobalObject.Connection, "")
                            If DRows_2.Length > 0 Then
                                For j As Integer = 0 To DRows_2.Length - 1
                                    ' Every batch gets the current time as its admission date.
                                    oDocuments_IN.Lines.BatchNumbers.AddmisionDate = Now '加入日期
                                    oDocuments_IN.Lines.BatchNumbers.BatchNumber = DRows_2(j).Item("批次编号")
                                    oDocuments_IN.Lines.BatchNumbers.Quantity = DRows_2(j).Item("批次数量")
                                    oDocuments_IN.Lines.BatchNumbers.Add()
                                Next
                            End If
                            oDocuments_IN.Lines.Add()
                        Next
                        Dim lErrCode As Integer
                        Dim sErrMsg As String
                        ' Add returns 0 on success. Otherwise GetLastError fills the code and
                        ' message, the message is shown and nothing is written back, so the
                        ' request stays unposted and can be posted again.
                        If oDocuments_IN.Add() <> 0 Then '执行失败
                            sErrMsg = ""
                            lErrCode = 0
                            GlobalObject.SboCompany.GetLastError(lErrCode, sErrMsg)
                            GlobalObject.SboApplication.MessageBox("创建失败!  " & sErrMsg)
                            Exit Sub
                        End If
                        Dim KeyValue As String = ""

                        ' GetNewObjectCode returns the key of the document just added, and that
                        ' key becomes the request's U_ASN.
                        GlobalObject.SboCompany.GetNewObjectCode(KeyValue)
                        If GlobalObject.SboCompany.Connected = True Then
                            ' The write-back uses GlobalObject.Connection, not the DI API
                            ' connection, so it still runs after Disconnect. U_ASN is then tested
                            ' by the posting and cancellation guards and by FormDataEvent. The
                            ' batch selections of this request are marked DocStatus 'N'.
                            GlobalObject.SboCompany.Disconnect()
                            sqlstr = "update [@SJ_OINC] set  U_ASN ='" & KeyValue & "' where DocEntry= '" & QuoteSql(Trim(oForm.Items.Item("DocEntry").Specific.String)) & "'"
                            DRows = PublicClass.PublicFun.Get_DataRow(sqlstr, GlobalObject.Connection, "")
                            sqlstr = "  update SJ_BatchSelect set DocStatus = 'N' where DocType = 'SJ_OINC' and  DocEntry= '" & QuoteSql(Trim(oForm.Items.Item("DocEntry").Specific.String)) & "'"
                            PublicClass.PublicFun.Get_DataRow(sqlstr, GlobalObject.Connection, "")
                            GlobalObject.SboApplication.MessageBox("收货成功！")
                            GlobalObject.SboApplication.ActivateMenuItem("1304")
                        End If
                        ' The company object is dropped and a collection is forced so the released
                        ' COM object can be freed. Code that uses GlobalObject.SboCompany
                        ' afterwards has to set it again.
                        GlobalObject.SboCompany = Nothing
                        GC.Collect()
                    End If
                Else
                    ' Before-action branch: validates the save button '1' in add or update mode,
                    ' where BubbleEvent = False stops the save.
                    If pVal.BeforeAction = True Then
                        If pVal.ItemUID = "1" And (oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Or oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE) Then
                            oForm.Freeze(True)
                            ' Menu_Del_MatErrRow runs with U_ItemCode as the key column before the
                            ' row checks, so the checks see the matrix as that helper leaves it.
                            PublicClass.PublicFun.Menu_Del_MatErrRow("Mat1", "@SJ_OINC1", oForm, "U_ItemCode", "", "", "")
                            mat1 = oForm.Items.Item("Mat1").Specific
                            ' The item and warehouse checks apply only when exactly one row
                            ' remains. With several rows, empty cells are not checked here.
                            If mat1.VisualRowCount = 1 And mat1.Columns.Item("ItemCode").Cells.Item(1).Specific.string = "" Then
                                GlobalObject.SboApplication.SetStatusBarMessage("请选择物料编号!", , True)
                                BubbleEvent = False
                                oForm.Freeze(False)
                                Exit Sub
                            End If
                            If mat1.VisualRowCount = 1 And mat1.Columns.Item("WhsCode").Cells.Item(1).Specific.string = "" Then
                                GlobalObject.SboApplication.SetStatusBarMessage("请选择明细行-仓库信息!", , True)
                                BubbleEvent = False
                                oForm.Freeze(False)
                                Exit Sub
                            End If
                            '不允许添加空行 
                            If mat1.VisualRowCount = 0 Then
                                GlobalObject.SboApplication.SetStatusBarMessage("不允许添加空数据!", , True)
                                BubbleEvent = False
                                oForm.Freeze(False)
                                Exit Sub
                            End If
                            oForm.Freeze(False)
                        End If
                    End If
                End If
            ' Choose-from-list results are applied only after the action, when the selection is
            ' available.
            Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                If pVal.ItemUID = "Mat1" Then
                    If pVal.ColUID = "ItemCode" AndAlso pVal.BeforeAction = False Then
                        mat1 = oForm.Items.Item(pVal.ItemUID).Specific
                        ' Each field is copied in its own Try with an empty Catch. A field missing
                        ' from the chosen record leaves its cell untouched without stopping the
                        ' rest. Name, specification and warehouse are written only when non-empty.
                        Try
                            mat1.Columns.Item("ItemCode").Cells.Item(pVal.Row).Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "ItemCode", 0)
                        Catch ex As Exception
                        End Try
                        Try
                            If PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "ItemName", 0) <> "" Then
                                mat1.Columns.Item("ItemName").Cells.Item(pVal.Row).Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "ItemName", 0)
                            End If
                        Catch ex As Exception
                        End Try
                        Try
                            If PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_ItemGG", 0) <> "" Then
                                mat1.Columns.Item("ItemGG").Cells.Item(pVal.Row).Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_ItemGG", 0)
                            End If
                        Catch ex As Exception
                        End Try
                        Try
                            ' The item's default warehouse (DfltWH) pre-fills WhsCode. The
                            ' warehouse name is then looked up in OWHS by whatever code the cell
                            ' holds, including a code that was already there.
                            If PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "DfltWH", 0) <> "" Then
                                mat1.Columns.Item("WhsCode").Cells.Item(pVal.Row).Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "DfltWH", 0)
                            End If
                        Catch ex As Exception
                        End Try

                        sqlstr = "select WhsName from OWHS where WhsCode= '" & QuoteSql(mat1.Columns.Item("WhsCode").Cells.Item(pVal.Row).Specific.string) & "' "
                        DRows = PublicClass.PublicFun.Get_DataRow(sqlstr, GlobalObject.Connection, "")
                        If DRows.Length > 0 Then
                            mat1.Columns.Item("WhsName").Cells.Item(pVal.Row).Specific.string = DRows(0).Item("WhsName")
                        End If
                    End If
                    ' Picking a warehouse directly copies its code and name from the selection.
                    If pVal.ColUID = "WhsCode" AndAlso pVal.BeforeAction = False Then
                        mat1 = oForm.Items.Item(pVal.ItemUID).Specific
                        Try
                            mat1.Columns.Item("WhsCode").Cells.Item(pVal.Row).Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "WhsCode", 0)
                        Catch ex As Exception
                        End Try
                        Try
                            If PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "WhsName", 0) <> "" Then
                                mat1.Columns.Item("WhsName").Cells.Item(pVal.Row).Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "WhsName", 0)
                            End If
                        Catch ex As Exception
                        End Try
                    End If
                End If
        End Select
    End Sub
    ''' <summary>
    ''' Menu handling for this form. The form is taken from ActiveForm, so this form must be the
    ''' active one when its menus fire. A single Try around all branches reports any exception in
    ''' the status bar.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = GlobalObject.SboApplication.Forms.ActiveForm()

        Try
            ' After a new document is started, the dates, OINVDate and creator name are filled.
            ' The creator stored in 'User' is what the ownership checks compare against.
            If pVal.MenuUID = "1282" And pVal.BeforeAction = False Then
                Menu_Add(pVal)
                Dim NowDate As String
                NowDate = PublicClass.PublicFun.Get_NowDate(GlobalObject.Connection)
                Dim UserName As String = GlobalObject.SboApplication.Company.UserName
                oForm.Items.Item("DocDate").Specific.String = NowDate
                oForm.Items.Item("TaxDate").Specific.String = NowDate
                oForm.Items.Item("User").Specific.String = UserName
                oForm.Items.Item("OINVDate").Specific.String = NowDate
            ElseIf pVal.MenuUID = "1281" Then
                Menu_Find(pVal)
            ElseIf pVal.MenuUID = "1290" Or pVal.MenuUID = "1288" Or pVal.MenuUID = "1289" Or pVal.MenuUID = "1291" Then
                ' Navigation menus reach Menu_Navigate in both the before and after phases.
                Menu_Navigate(pVal)
            ElseIf pVal.MenuUID = "1292" And pVal.BeforeAction = False Then
                '增加行
                oForm = GlobalObject.SboApplication.Forms.ActiveForm()
                ' Adds a matrix row through the shared helper, with ItemCode passed as its key
                ' column.
                PublicClass.PublicFun.Menu_Add_MatrixRow("@SJ_OINC1", "Mat1", oForm, "ItemCode", "")
            ElseIf pVal.MenuUID = "1284" And pVal.BeforeAction = True Then
                ' Cancellation runs only in the before-action phase and takes the place of the
                ' standard action.
                Dim sqlstr As String = ""
                ' When the menu is triggered directly rather than as an inner event, bubbling is
                ' turned off. The standard action then never runs, and only the steps below take
                ' effect.
                If pVal.InnerEvent = False Then
                    BubbleEvent = False
                End If
                If pVal.BeforeAction = True Then
                    If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                        GlobalObject.SboApplication.SetStatusBarMessage("请在确定模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        BubbleEvent = False
                        Exit Sub
                    End If
                    Dim oDBDataSource As SAPbouiCOM.DBDataSource
                    oDBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_OINC")
                    ' An approved ('Y') document cannot be cancelled. This value is read from the
                    ' form's data source, while the receipt check below reads the database.
                    If Trim(oDBDataSource.GetValue("U_WddStatus", 0)) = "Y" Then
                        GlobalObject.SboApplication.SetStatusBarMessage("单据已批准，不能取消！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        BubbleEvent = False
                        Exit Sub
                    End If
                    If Trim(GlobalObject.sSysUserName) <> oForm.Items.Item("User").Specific.string And Trim(GlobalObject.sSysUserName) <> "manager" Then
                        GlobalObject.SboApplication.SetStatusBarMessage("当前单据是由其他用户添加，不允许此操作！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        BubbleEvent = False
                        Exit Sub
                    End If
                    ' A document whose U_ASN holds a receipt key can no longer be cancelled.
                    sqlstr = "SELECT TOP 1 1 FROM [@SJ_OINC]  WHERE DocEntry = '" & QuoteSql(Trim(oForm.Items.Item("DocEntry").Specific.string)) & "' 
                                AND ISNULL(U_ASN,'') <> '' "
                    GlobalObject.RecordSet = PublicClass.PublicFun.Get_DataRow(sqlstr, GlobalObject.Connection, "")
                    If GlobalObject.RecordSet.Length > 0 Then
                        GlobalObject.SboApplication.SetStatusBarMessage("已创建单据，不允许取消！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        BubbleEvent = False
                        Exit Sub
                    End If
                    If PublicClass.PublicFun.Set_MsgBox(GlobalObject.SboApplication, GlobalObject.SBOLanguage, "确认要取消改单据?", "Do you want to delete this record?", "是", "否", "Yes", "No") Then
                        Try
                            oForm.Freeze(True)

                            Dim DocNum As String = Trim(oForm.Items.Item("DocNum").Specific.string)
                            Dim DocEntry As String = Trim(oForm.Items.Item("DocEntry").Specific.string)
                            ' One batch sets status 'C' and marks the matching SJ_MMSAPPSLogo
                            ' rows. The log rows are matched on the form's TypeEx and on DocNum,
                            ' not on DocEntry.
                            sqlstr = "UPDATE [@SJ_OINC]  SET U_WddStatus = 'C' WHERE DocEntry = '" & QuoteSql(DocEntry) & "' 
                                    update [SJ_MMSAPPSLogo] Set BaseStatus = N'已结算' 
                                    where ObjType = '" & oForm.TypeEx & "' 
                                    And BaseEntry = '" & QuoteSql(oForm.Items.Item("DocNum").Specific.string) & "' "
                            PublicClass.PublicFun.RecordSet(sqlstr, GlobalObject.Connection, "")
                            ' The cancelled document's batch allocations are deleted, so they no
                            ' longer show in the F4 pane or count as allocated in F3.
                            sqlstr = "delete  [SJ_BatchSelect]   where DocEntry = '" & QuoteSql(DocEntry) & "'  and DocType = 'SJ_OINC' "
                            PublicClass.PublicFun.RecordSet(sqlstr, GlobalObject.Connection, "")

                            GlobalObject.SboApplication.SetStatusBarMessage("取消单据成功!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        Catch ex As Exception
                            ' Any exception from either statement ends up here, after which the
                            ' user must check what was applied.
                            GlobalObject.SboApplication.SetStatusBarMessage("取消失败，请核对取消结果!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        Finally
                            ' Unfreezing and activating menu 1304 run in Finally, on success and
                            ' on failure alike.
                            oForm.Freeze(False)
                            GlobalObject.SboApplication.ActivateMenuItem("1304")
                        End Try
                    Else
                        ' Declining the confirmation keeps the standard action stopped.
                        BubbleEvent = False
                        Exit Sub
                    End If
                End If
            End If
        Catch ex As Exception
            GlobalObject.SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub
    ''' <summary>
    ''' After a new-document action, resets Mat1 through the shared helper inside a freeze; the menu
    ''' toggles follow the comment below.
    ''' </summary>
    Private Sub Menu_Add(ByRef pVal As SAPbouiCOM.MenuEvent)
        If pVal.BeforeAction = False Then
            Dim oForm As SAPbouiCOM.Form
            oForm = GlobalObject.SboApplication.Forms.ActiveForm
            oForm.Freeze(True)
            '添加时，禁用【添加】菜单，启用【查找】菜单
            oForm.EnableMenu("1282", False)
            oForm.EnableMenu("1281", True)
            PublicClass.PublicFun.Menu_Add_MatrixRest("@SJ_OINC1", "Mat1", oForm)
            oForm.Freeze(False)
        End If
    End Sub
    ''' <summary>
    ''' In find mode only the menu states change; the matrix is left as it is.
    ''' </summary>
    Private Sub Menu_Find(ByRef pVal As SAPbouiCOM.MenuEvent)
        If pVal.BeforeAction = False Then
            Dim oForm As SAPbouiCOM.Form
            oForm = GlobalObject.SboApplication.Forms.ActiveForm

            '查找时，启用【添加】菜单，禁用【查找】菜单
            oForm.EnableMenu("1282", True)
            oForm.EnableMenu("1281", False)

        End If
    End Sub
    ''' <summary>
    ''' Both menus are enabled in the before and after phases. Menu_Add_MatrixNewRow runs on Mat1
    ''' only after the move.
    ''' </summary>
    Private Sub Menu_Navigate(ByRef pVal As SAPbouiCOM.MenuEvent)

        Dim oForm As SAPbouiCOM.Form
        oForm = GlobalObject.SboApplication.Forms.ActiveForm
        oForm.EnableMenu("1282", True)
        oForm.EnableMenu("1281", True)

        If pVal.BeforeAction = False Then
            PublicClass.PublicFun.Menu_Add_MatrixNewRow("Mat1", oForm)
        End If
    End Sub

    ''' <summary>
    ''' Opens this form in the menu's before-action phase. It builds the form from the XML resource
    ''' named by docFormXml (FormCreate_AddFields also receives the connection), applies user
    ''' rights, fills the defaults and shows pane 1.
    ''' </summary>
    Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, ByVal docFormXml As String, ByVal bModule As Boolean)
        If pVal.BeforeAction = True Then
            Dim oForm As SAPbouiCOM.Form
            oForm = PublicClass.PublicFun.FormCreate_AddFields(GlobalObject.SboApplication, System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(docFormXml), GlobalObject.FormCount, GlobalObject.Connection, "", "")
            '检查是否为超级用户
            If PublicClass.PublicFun.Check_IsSuperUser(GlobalObject.SboApplication.Company.UserName, GlobalObject.Connection) = False Then
                If PublicClass.PublicFun.Get_FormRight("SJ_OINC", GlobalObject.SboApplication.Company.UserName, GlobalObject.Connection) = "F" Then
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_All
                Else
                    oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_View
                    oForm.SupportedModes += 4
                End If
            Else
            End If
            ' Defaults are set before the form is made visible, so it appears already filled.
            Set_FormData(oForm)

            oForm.PaneLevel = 1
            oForm.Visible = True
        End If
    End Sub
    ''' <summary>
    ''' Fills DocDate and TaxDate with the database date from Get_NowDate and stores the user name
    ''' as creator. Mat1 starts from a reset with one row. ReportType is set here, and LayoutKeyInfo
    ''' later supplies the key for printing.
    ''' </summary>
    Private Sub Set_FormData(ByVal oForm As SAPbouiCOM.Form)
        Dim nowDate As String = PublicClass.PublicFun.Get_NowDate(GlobalObject.Connection)
        Dim UserName As String = GlobalObject.SboApplication.Company.UserName
        Dim Mat As SAPbouiCOM.Matrix
        Mat = oForm.Items.Item("Mat1").Specific

        oForm.Freeze(True)
        oForm.ReportType = "A024"

        oForm.Items.Item("DocDate").Specific.String = nowDate
        oForm.Items.Item("TaxDate").Specific.String = nowDate
        oForm.Items.Item("User").Specific.String = UserName
        PublicClass.PublicFun.Menu_Add_MatrixRest("@SJ_OINC1", "Mat1", oForm)
        PublicClass.PublicFun.Menu_Add_MatrixRow("@SJ_OINC1", "Mat1", oForm, "ItemCode", "")
        Mat.AutoResizeColumns()
        oForm.Freeze(False)
    End Sub
    Public Sub FormDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        Dim oDBDataSource1 As SAPbouiCOM.DBDataSource
        If BusinessObjectInfo.BeforeAction = False Then
            oForm = GlobalObject.SboApplication.Forms.Item(BusinessObjectInfo.FormUID)
            oDBDataSource1 = oForm.DataSources.DBDataSources.Item("@SJ_OINC")
            ' Any status other than 'R' locks the header fields and the matrix and hides AppDoc.
            ' DataPostIN stays visible only while the document is neither cancelled ('C') nor
            ' posted (U_ASN set).
            If oForm.Items.Item("WddStatus").Specific.selected.value <> "R" Then
                oForm.Items.Item("AppDoc").Visible = False
                If Trim(oDBDataSource1.GetValue("U_WddStatus", 0)) = "C" Then
                    oForm.Items.Item("DataPostIN").Visible = False
                ElseIf Trim(oDBDataSource1.GetValue("U_ASN", 0)) <> "" Then
                    oForm.Items.Item("DataPostIN").Visible = False
                Else
                    oForm.Items.Item("DataPostIN").Visible = True
                End If
                oForm.Items.Item("DocDate").Enabled = False
                oForm.Items.Item("TaxDate").Enabled = False
                oForm.Items.Item("Type").Enabled = False
                oForm.Items.Item("Remark").Enabled = False
                oForm.Items.Item("Mat1").Enabled = False
                oForm.Items.Item("Depart").Enabled = False
                oForm.Items.Item("Project").Enabled = False
            ElseIf oForm.Items.Item("WddStatus").Specific.selected.value = "R" Then
                oForm.Items.Item("DataPostIN").Visible = True
                oForm.Items.Item("AppDoc").Visible = True
                oForm.Items.Item("DocDate").Enabled = True
                oForm.Items.Item("TaxDate").Enabled = True
                oForm.Items.Item("Type").Enabled = True
                oForm.Items.Item("Remark").Enabled = True
                oForm.Items.Item("Mat1").Enabled = True
                oForm.Items.Item("Depart").Enabled = True
                oForm.Items.Item("Project").Enabled = True
            End If
            ' UnApp appears only for an approved document without a receipt.
            If Trim(oDBDataSource1.GetValue("U_WddStatus", 0)) = "Y" And Trim(oDBDataSource1.GetValue("U_ASN", 0)) = "" Then
                oForm.Items.Item("UnApp").Visible = True
            Else
                oForm.Items.Item("UnApp").Visible = False
            End If
        End If
    End Sub
    ''' <summary>
    ''' Supplies the active form's DocEntry as the layout key, so printing is keyed to the current
    ''' document.
    ''' </summary>
    Public Sub LayoutKeyInfo(ByRef BOInfo As SAPbouiCOM.LayoutKeyInfo, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        oForm = GlobalObject.SboApplication.Forms.ActiveForm
        BOInfo.LayoutKey = oForm.Items.Item("DocEntry").Specific.string '设置定义排序的键值
    End Sub
    ''' <summary>
    ''' Doubles every single quote so a value can be placed inside a T-SQL string literal, and
    ''' Convert.ToString turns Nothing into an empty string. Example: a'b becomes a''b.
    ''' </summary>
    Private Shared Function QuoteSql(ByVal value As Object) As String
        Return Convert.ToString(value).Replace("'", "''")
    End Function
End Class
End Namespace
