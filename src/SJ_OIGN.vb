' Drives an SAP Business One add-on form for a goods-receipt request stored in the user tables
' @SJ_OIGN (header) and @SJ_OIGN1 (lines). ItemEvent handles the form's buttons: approving and
' un-approving by writing U_WddStatus, numbering batches, filling batch-allocation grids, and
' posting an inventory goods receipt through the DI API, whose key is written back to U_ASN.
' MenuEvent and its helpers handle add, find, navigation, add-row and cancellation. FormDataEvent
' shows or hides buttons and locks fields according to the loaded status. The status moves from R
' to Y on approval, back to R on un-approval, and to C on cancellation; posting requires Y and an
' empty U_ASN.
Imports System.Reflection
Imports PublicClass
Imports PublicClass.PublicFun
Imports SAPbobsCOM
Imports SAPbouiCOM

Namespace MMS
''' <summary>
''' Handles the SJ_OIGN form's events through the overridden BaseForm hooks. RecordSet, Connection
''' and SboApplication are shared by all handlers, so each branch assigns RecordSet again before
''' reading it.
''' </summary>
Public Class SJ_OIGN
    Inherits BaseForm

    ''' <summary>
    ''' Escapes a value for use inside a single-quoted SQL literal by doubling each apostrophe, so
    ''' a'b becomes a''b. Nothing and DBNull become an empty string, and the literal then matches
    ''' only empty text. The surrounding quotes are not added here; every caller writes them itself.
    ''' </summary>
    Private Function QuoteSql(ByVal value As Object) As String
        If value Is Nothing OrElse IsDBNull(value) Then Return ""
        Return Replace(CStr(value), "'", "''")
    End Function

    ''' <summary>
    ''' Central item-event dispatcher. Clicks on buttons are handled after the action, and the
    ''' system Add/Update button before it; choose-from-list results for the matrix are applied
    ''' after the selection. Most branches check form mode, user rights in OUSR and document status
    ''' first, then run SQL through Get_DataRow on Connection.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        Dim objMatrix As SAPbouiCOM.Matrix
        Dim dDate As Date
        Dim sqlstr As String = ""
        Dim ShowStr As String = ""
        Dim ErrMessage As String = ""

        ' The matrix is fetched up front because the batch-numbering and choose-from-list branches
        ' write into its cells; those branches fetch it again before use.
        oForm = SboApplication.Forms.Item(FormUID)
        objMatrix = oForm.Items.Item("Mat1").Specific

        ' When this form has an open child selection form registered by the DataLoad branch, the
        ' event is cancelled and focus jumps to the child. This keeps the user on the selection
        ' form while the link exists.
        If Form_ModuleHas.ContainsKey(pVal.FormUID) Then
            BubbleEvent = False
            SboApplication.Forms.Item(Form_ModuleHas(pVal.FormUID).ToString).Select()
        End If

        Select Case pVal.EventType
            Case BoEventTypes.et_VALIDATE
            Case BoEventTypes.et_CLICK
                If pVal.BeforeAction = False Then
                    If pVal.ItemUID = "DataLoad" Then
                        ' Loading from purchase orders is only allowed while a new document is
                        ' being entered.
                        If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                            Set_StatusBarMessage(SboApplication, SBOLanguage, "请在添加模式下操作!")
                            Exit Sub
                        End If
                        ' The supplier code is read before the child form is created, because
                        ' oForm is reassigned to the child below and this value is copied into the
                        ' child's CardCode field.
                        Dim sCardCode As String = oForm.Items.Item("CardCode").Specific.string
                        If sCardCode = "" Then
                            SboApplication.SetStatusBarMessage("请选择供应商!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            oForm.Freeze(False)
                            Exit Sub
                        End If

                        ' The selection form's layout comes from an XML resource embedded in this
                        ' assembly. The two dictionary entries link parent UID to child UID and
                        ' back; the check at the top of this handler uses that link to redirect
                        ' focus.
                        oForm = FormCreate(SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.选择采购订单.xml"), FormCount, "")
                        Form_ModuleHas.Add(pVal.FormUID, oForm.UniqueID)
                        Module_FormModuleHas.Add(oForm.UniqueID, pVal.FormUID)

                        SboApplication.SetStatusBarMessage("正在加载数据，请稍后...！", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        oForm.Items.Item("CardCode").Specific.string = sCardCode
                        oForm.Visible = True
                        SboApplication.SetStatusBarMessage("数据加载完成！", SAPbouiCOM.BoMessageTime.bmt_Short, False)

                        ' PostType is read from this (the parent) form; the selection form has none.
                        If SboApplication.Forms.Item(pVal.FormUID).Items.Item("PostType").Specific.selected.value = "A" Then
                            SboApplication.SetStatusBarMessage("已经收货完成不能,执行此操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            BubbleEvent = False
                            oForm.Freeze(False)
                            Exit Sub
                        End If

                    ElseIf pVal.ItemUID = "AppDoc" Then
                        ' Approval works only on a saved document, so the form must be in OK mode
                        ' with no pending edits.
                        If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                            SboApplication.SetStatusBarMessage("请在确定模式下执行此操作！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        End If

                        ' The approval right is a flag on the user master. The current user's OUSR
                        ' row must have U_AppIG = 'Y'; otherwise a message box ends the branch
                        ' without touching the document.
                        sqlstr = "select USER_CODE  from OUSR where USER_CODE = '" & QuoteSql(SboApplication.Company.UserName) & "' and Isnull(U_AppIG,'')  = 'Y'"
                        RecordSet = Get_DataRow(sqlstr, Connection)
                        If RecordSet.Count = 0 Then
                            SboApplication.MessageBox("当前用户没有执行权限！", 1, "Ok", "", "")
                            Exit Sub
                        End If

                        ' A receipt type must be set before approval, since it is later copied
                        ' into the goods-receipt header as U_Type.
                        If oForm.Items.Item("Type").Specific.string = "" Then
                            SboApplication.SetStatusBarMessage("请维护收货类型！", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            BubbleEvent = False
                            oForm.Freeze(False)
                            Exit Sub
                        End If

                        ' Approval continues only when the user answers yes; a no answer cancels
                        ' the click.
                        If Set_MsgBox(SboApplication, SBOLanguage, "是否确认当前收货内容，
                                并批准确认?", "Whether To close selected order?", "是", "否", "Yes", "No") = True Then
                        Else
                            BubbleEvent = False
                            Exit Sub
                        End If

                        ' The form is pushed into update mode and system button 1 is clicked, so
                        ' on-screen values are saved before SQL changes the status. After that,
                        ' the editable fields are locked.
                        oForm.Items.Item("WL_XL").click(SAPbouiCOM.BoCellClickType.ct_Regular)
                        oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                        oForm.Items.Item("1").click(SAPbouiCOM.BoCellClickType.ct_Regular)

                        oForm.Items.Item("Type").Enabled = False
                        oForm.Items.Item("Remark").Enabled = False
                        oForm.Items.Item("Mat1").Enabled = False

                        ' Setting U_WddStatus to 'Y' marks the document approved. DataPostIN and
                        ' UnApp both require this value, and the cancel menu refuses it.
                        sqlstr = " update [@SJ_OIGN] set U_WddStatus = 'Y' where DocEntry = '" & QuoteSql(oForm.Items.Item("DocEntry").Specific.string) & "'" & vbLf

                        Get_DataRow(sqlstr, Connection)

                        SboApplication.ActivateMenuItem("1304")
                        oForm.Freeze(False)
                        SboApplication.MessageBox("确认完毕!", 1, "确认", "", "")

                    ElseIf pVal.ItemUID = "UnApp" Then
                        ' Un-approval uses the same OK-mode and U_AppIG checks as approval.
                        If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                            SboApplication.SetStatusBarMessage("请在确定模式下执行此操作！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        End If

                        sqlstr = "select USER_CODE  from OUSR where USER_CODE = '" & QuoteSql(SboApplication.Company.UserName) & "' and Isnull(U_AppIG,'')  = 'Y'"
                        RecordSet = Get_DataRow(sqlstr, Connection)
                        If RecordSet.Count = 0 Then
                            SboApplication.MessageBox("当前用户没有执行权限！", 1, "Ok", "", "")
                            Exit Sub
                        End If

                        ' The approved state is read from the database rather than the form, so a
                        ' document whose stored status is not Y cannot be un-approved from an
                        ' out-of-date screen.
                        sqlstr = "select 1  from [@SJ_OIGN] where U_WddStatus = 'Y' and docentry = '" & QuoteSql(Trim(oForm.Items.Item("DocEntry").Specific.string)) & "'"
                        RecordSet = Get_DataRow(sqlstr, Connection)

                        If RecordSet.Count = 0 Then
                            SboApplication.MessageBox("仅在批准状态下才可以反审核单据！", 1, "Ok", "", "")
                            Exit Sub
                        End If

                        oForm.Items.Item("WL_XL").click(SAPbouiCOM.BoCellClickType.ct_Regular)

                        ' Status 'R' returns the document to the editable state; FormDataEvent
                        ' shows AppDoc and unlocks the fields when the status combo shows R.
                        sqlstr = " update [@SJ_OIGN] set U_WddStatus = 'R' where DocEntry = '" & QuoteSql(oForm.Items.Item("DocEntry").Specific.string) & "'" & vbLf

                        Get_DataRow(sqlstr, Connection)

                        SboApplication.ActivateMenuItem("1304")
                        oForm.Freeze(False)
                        SboApplication.MessageBox("反审核确认完毕!", 1, "确认", "", "")

                    ElseIf pVal.ItemUID = "F1" Then
                        ' Tab F1 switches back to the main pane. F3 and F4 switch panes and fill a
                        ' grid.
                        oForm.PaneLevel = 1

                    ElseIf pVal.ItemUID = "F3" Then

                        ' The grids need a saved document, identified by a non-empty DocEntry.
                        If Trim(oForm.Items.Item("DocEntry").Specific.string) <> "" Then

                            oForm.Freeze(True)
                            oForm.PaneLevel = 3

                            ' Compares, for each matrix line, the issued quantity summed from
                            ' @SJ_OIGN1 with the quantity allocated to batches in SJ_BatchSelect
                            ' for the same DocEntry, LineId and item. For example, a line with
                            ' U_Qty 10 and batch rows of 4 and 3 shows allocated 7 and difference
                            ' 3. A line with no batch rows shows allocated 0 through Isnull.
                            sqlstr = "
                                select t1.LineId 行号,t1.U_ItemCode 物料代码,t1.U_Qty 发料数量,Isnull(t2.Quantity,0) 已分配数量,t1.U_Qty - Isnull(t2.Quantity,0) 差异
                                from
	                                (select t1.DocEntry ,t2.LineId  ,t2.U_ItemCode ,Sum(t2.U_Qty)  U_Qty
	                                from  [@SJ_OIGN] t1 left join [@SJ_OIGN1] t2 on t1.DocEntry = t2.DocEntry 
	                                where t1.DocEntry =  '" & QuoteSql(oForm.Items.Item("DocEntry").Specific.string) & "' 
	                                group by t1.DocEntry ,t2.LineId  ,t2.U_ItemCode ) t1 
                                left join 
	                                (select t1.DocEntry,t1.LineId,t1.ItemCode,Sum(t1.Quantity)  Quantity
	                                from SJ_BatchSelect t1
	                                where DocType='SJ_OIGN' and DocEntry = '" & QuoteSql(oForm.Items.Item("DocEntry").Specific.string) & "'  
	                                group by t1.DocEntry,t1.LineId,t1.ItemCode) t2
                                on t1.DocEntry = t2.DocEntry and t1.LineId = t2.LineId and t1.U_ItemCode = t2.ItemCode "

                            '执行查询
                            Dim dr() As DataRow = Get_DataRow(sqlstr, Connection)
                            ' The query runs twice: first through Get_DataRow only to test whether
                            ' any rows exist, then through the form's data table so the grid can
                            ' display them. With no rows, the grid is bound and cleared, so
                            ' results from a previous document do not remain on screen.
                            If dr.Length > 0 Then
                                oForm.Freeze(True)
                                '判断查询到的数据行数，只要大于0 查询成功
                                Dim oGrid As SAPbouiCOM.Grid
                                Dim oDataTable As SAPbouiCOM.DataTable
                                'Grid的数据
                                oGrid = oForm.Items.Item("Grid3").Specific
                                oDataTable = oForm.DataSources.DataTables.Item("DataTable")

                                oForm.DataSources.DataTables.Item(0).ExecuteQuery(sqlstr)
                                oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")

                                ' The item-code column gets linked-object type 4, which gives it a
                                ' link arrow, and every column title becomes sortable.
                                oGrid.Columns.Item("物料代码").LinkedObjectType = "4"
                                For i As Integer = 0 To oGrid.Columns.Count - 1
                                    oGrid.Columns.Item(i).TitleObject.Sortable = True
                                Next
                                oForm.Freeze(False)
                            Else
                                SboApplication.SetStatusBarMessage("无查询数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                Dim oGrid As SAPbouiCOM.Grid
                                oGrid = oForm.Items.Item("Grid3").Specific
                                oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                                oGrid.DataTable.Clear()
                            End If
                            oForm.Freeze(False)
                        Else
                            SboApplication.SetStatusBarMessage("请在确定模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                        End If

                    ElseIf pVal.ItemUID = "F4" Then

                        If Trim(oForm.Items.Item("DocEntry").Specific.string) <> "" Then

                            oForm.Freeze(True)
                            oForm.PaneLevel = 4

                            ' Lists every batch row chosen for this document with its quantity.
                            ' The warehouse code and name come from the matching @SJ_OIGN1 line,
                            ' joined by DocEntry and LineId.
                            sqlstr = "
                                 select t1.ItemCode 物料编号,t1.DistNumber 批次 ,t1.Quantity 数量 ,t2.U_WhsCode 仓库代码,t2.U_WhsName 仓库名称
                                    from SJ_BatchSelect t1 left join [@SJ_OIGN1] t2 on t1.DocEntry =t2.DocEntry and t1.LineId = t2.LineId 
	                                where t1.DocType='SJ_OIGN' and t1.DocEntry =  '" & QuoteSql(oForm.Items.Item("DocEntry").Specific.string) & "' "
                            '执行查询
                            Dim dr() As DataRow = Get_DataRow(sqlstr, Connection)
                            If dr.Length > 0 Then
                                oForm.Freeze(True)
                                '判断查询到的数据行数，只要大于0 查询成功
                                Dim oGrid As SAPbouiCOM.Grid
                                Dim oDataTable As SAPbouiCOM.DataTable
                                'Grid的数据
                                oGrid = oForm.Items.Item("Grid").Specific
                                oDataTable = oForm.DataSources.DataTables.Item("DataTable")

                                oForm.DataSources.DataTables.Item(0).ExecuteQuery(sqlstr)
                                oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")

                                ' Both the item column and the warehouse column get link arrows
                                ' here, with types 4 and 64.
                                oGrid.Columns.Item("物料编号").LinkedObjectType = "4"
                                oGrid.Columns.Item("仓库代码").LinkedObjectType = "64"
                                For i As Integer = 0 To oGrid.Columns.Count - 1
                                    oGrid.Columns.Item(i).TitleObject.Sortable = True
                                Next
                                oForm.Freeze(False)
                            Else
                                SboApplication.SetStatusBarMessage("无查询数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                Dim oGrid As SAPbouiCOM.Grid
                                oGrid = oForm.Items.Item("Grid").Specific
                                oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                                oGrid.DataTable.Clear()
                            End If
                            oForm.Freeze(False)
                        Else
                            SboApplication.SetStatusBarMessage("请在确定模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                        End If

                    ElseIf pVal.ItemUID = "CreBNum" Then
                        ' Batch numbers are generated only for a saved document in OK mode.
                        If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                            SboApplication.SetStatusBarMessage("请添加或更新单据,请在【确认】模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            BubbleEvent = False
                            Exit Sub
                        End If

                        ' IsAdd stays empty because the OK-mode check above has already excluded
                        ' add mode. Whether the save click below happens therefore depends only on
                        ' whether writing the cells switched the form to update mode.
                        Dim IsAdd As String = ""

                        If oForm.Mode = BoFormMode.fm_ADD_MODE Then
                            IsAdd = "Add"
                        End If

                        oForm.Freeze(True)
                        Try
                            Dim BatchSql As String

                            ' A batch number is yyyymmdd followed by a three-digit suffix. The
                            ' query takes today's date in style 112, plus the highest suffix among
                            ' today's batches in @SJ_REPL1 on other documents, plus 1000. The MAX
                            ' aggregate returns one row even when there are no batches today,
                            ' giving Num = 1000.
                            BatchSql = "select  convert(nvarchar(10),getdate() ,112) Batch, Isnull(Right(max(U_Batch),3),0)+1000 Num 
                                from [@SJ_REPL1]  where left(U_Batch,8) =  convert(nvarchar(10),getdate() ,112)
                                  and DocEntry <> '" & QuoteSql(oForm.Items.Item("DocEntry").Specific.string) & "'"
                            RecordSet = Get_DataRow(BatchSql, Connection)
                            objMatrix = oForm.Items.Item("Mat1").Specific
                            If RecordSet.Length > 0 Then
                                Dim iBatch As Integer = RecordSet(0).Item("Num")
                                ' Each visible row gets the next suffix. If today's highest is
                                ' 005, Num is 1005 and rows 1 and 2 receive 006 and 007; with
                                ' none, they receive 001 and 002. Right(iBatch, 3) drops the
                                ' leading 1 that the +1000 added to keep three digits.
                                For i As Integer = 1 To objMatrix.VisualRowCount
                                    iBatch = iBatch + 1
                                    objMatrix.Columns.Item("BATCH").Cells.Item(i).Specific.String = RecordSet(0).Item("Batch") + Right(iBatch, 3)
                                Next
                            Else
                                If RecordSet.Length = 0 Then
                                    Dim iBatch As Integer = 1000
                                    For i As Integer = 1 To objMatrix.VisualRowCount
                                        iBatch = iBatch + 1
                                        BatchSql = "select  convert(nvarchar(10),getdate() ,112) BATCH"
                                        RecordSet = Get_DataRow(BatchSql, Connection)
                                        objMatrix.Columns.Item("BATCH").Cells.Item(i).Specific.String = RecordSet(0).Item("Batch") + Right(iBatch, 3)
                                    Next
                                End If
                            End If
                            ' Writing the BATCH cells puts the form into update mode. Clicking
                            ' button 1 then saves the new numbers, so later checks against
                            ' @SJ_OIGN1.U_Batch see them.
                            If IsAdd <> "Add" Then
                                If oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE Then
                                    oForm.Items.Item("1").click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                End If
                            End If
                        Catch ex As Exception
                            ' On failure the form keeps its mode, so unsaved edits stay
                            ' visible.
                            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                        Finally
                            ' The Finally block unfreezes the form on both success and failure.
                            oForm.Freeze(False)
                        End Try
                    ElseIf pVal.ItemUID = "DataPostIN" Then
                        ' Posting is refused when the form already shows a goods-receipt key in
                        ' ASN.
                        If oForm.Items.Item("ASN").Specific.string <> "" Then
                            SboApplication.SetStatusBarMessage("已创建单据，禁止再次创建!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        End If

                        ' Approval is read from the form's header data source here and checked
                        ' again in the database below.
                        Dim oDBDataSource As SAPbouiCOM.DBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_OIGN")
                        If Trim(oDBDataSource.GetValue("U_WddStatus", 0)) <> "Y" Then
                            SboApplication.SetStatusBarMessage("单据必须批准，才能执行此操作！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        End If

                        ' Posting has its own right: U_InCreate = 'Y' on the current user's OUSR
                        ' row.
                        sqlstr = "select USER_CODE  from OUSR where USER_CODE = '" & QuoteSql(SboApplication.Company.UserName) & "' and Isnull(U_InCreate,'')  = 'Y'"
                        RecordSet = Get_DataRow(sqlstr, Connection)
                        If RecordSet.Count = 0 Then
                            SboApplication.MessageBox("当前用户没有执行权限！", 1, "Ok", "", "")
                            Exit Sub
                        End If

                        Dim dr() As DataRow
                        Dim recs() As DataRow
                        Dim sql As String

                        ' Finds lines whose item is batch-managed (OITM.ManBtchNum = 'Y') but
                        ' whose U_BATCH is empty. The loop below reports the first such line and
                        ' stops posting on its first pass.
                        sqlstr = " select LineId,t1.U_ItemCode from [@SJ_OIGN1] t1 left join OITM t2  on t1.U_ItemCode=t2.ItemCode where t2.ManBtchNum='Y' and isnull(t1.U_BATCH,'')='' and t1.DocEntry='" & QuoteSql(oForm.Items.Item("DocEntry").Specific.string) & "'"
                        dr = Get_DataRow(sqlstr, Connection)

                        If dr.Length > 0 Then
                            For Mn As Integer = 0 To dr.Length - 1
                                SboApplication.MessageBox("当前行：【" & dr(Mn).Item("LineId") & "】，物料编号：【" & dr(Mn).Item("U_ItemCode") & "】物料启用批次管理，请选择或创建批次！", 1, "Ok", "", "")
                                BubbleEvent = False
                                oForm.Freeze(False)
                                Exit Sub
                            Next
                        End If

                        ' The approval check is repeated against the stored row, since the earlier
                        ' check read only the form's data source.
                        sqlstr = " select 1 from [@SJ_OIGN] where U_WddStatus = 'Y' and DocEntry = '" & QuoteSql(oForm.Items.Item("DocEntry").Specific.string) & "'" & vbLf
                        dr = Get_DataRow(sqlstr, Connection)
                        If dr.Length = 0 Then
                            SboApplication.MessageBox("请先批准，再一键收货！", 1, "Ok", "", "")
                            BubbleEvent = False
                            oForm.Freeze(False)
                            Exit Sub
                        End If

                        ' U_ASN is read from the database, so a receipt already stored for this
                        ' request blocks a second posting even if this form has not been reloaded.
                        sqlstr = " select 1 from [@SJ_OIGN] where isnull(U_ASN,'')<>'' and DocEntry='" & QuoteSql(oForm.Items.Item("DocEntry").Specific.string) & "'"
                        dr = Get_DataRow(sqlstr, Connection)

                        If dr.Length > 0 Then
                            For r As Integer = 0 To dr.Length - 1
                                SboApplication.MessageBox("不能重复创建收货单！", 1, "Ok", "", "")
                                BubbleEvent = False
                                oForm.Freeze(False)
                                Exit Sub
                            Next
                        End If

                        ' OK mode is required last, so any pending edits must be saved before
                        ' anything is posted.
                        If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                            SboApplication.SetStatusBarMessage("请在确定模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            BubbleEvent = False
                            Exit Sub
                        End If

                        ' SetCompany is called with True before the DI company object creates the
                        ' business object. The connection is closed again after a successful
                        ' posting.
                        SetCompany(True, SboApplication, SboCompany)

                        ' The receipt is built as an inventory general entry (oInventoryGenEntry)
                        ' through the DI API.
                        Dim oDoc As Documents = SboCompany.GetBusinessObject(BoObjectTypes.oInventoryGenEntry)

                        ' Returns one row per @SJ_OIGN1 line joined to its header. Isnull turns a
                        ' missing batch, type, department, project or account into an empty string
                        ' before it is assigned to a DI field.
                        sqlstr = "select t1.U_ItemCode 物料编号,t1.U_WhsCode 仓库,t1.U_Qty 数量,t1.U_Price 单价,t0.U_DocDate 收货申请日期
                                ,t1.DocEntry 收货申请单号, t1.LineId 收货申请行号 ,Isnull(t1.U_Batch,'') 批次, Isnull(t0.U_Type,'')  收货类型 ,
                                isnull(t1.U_Depart,'')  部门,
                                isnull(t1.U_Project,'')  项目,
                                isnull(t1.U_AcctCode, '')  科目代码 
                                from [@SJ_OIGN] t0 left join [@SJ_OIGN1] t1 On t0.DocEntry=t1.DocEntry  
                                where t0.DocEntry= '" & QuoteSql(Trim(oForm.Items.Item("DocEntry").Specific.String)) & "'"

                        dr = Get_DataRow(sqlstr, Connection)
                        ' Header type and posting date are taken from the first row, since the
                        ' join repeats the same header values on every row.
                        oDoc.UserFields.Fields.Item("U_Type").Value = dr(0).Item("收货类型")
                        oDoc.DocDate = dr(0).Item("收货申请日期")

                        ' For each request line, the DI line is filled and then Lines.Add is
                        ' called. U_BaseEntry, U_BaseNum, U_BaseLine and U_BaseType = 'SJ_OIGN'
                        ' record which request line each receipt line came from.
                        For dm As Integer = 0 To dr.Length - 1
                            oDoc.Lines.ItemCode = dr(dm).Item("物料编号")
                            oDoc.Lines.WarehouseCode = dr(dm).Item("仓库")
                            oDoc.Lines.Quantity = dr(dm).Item("数量")
                            oDoc.Lines.AccountCode = dr(dm).Item("科目代码")
                            oDoc.Lines.ProjectCode = dr(dm).Item("项目")
                            oDoc.Lines.CostingCode = dr(dm).Item("部门")
                            oDoc.Lines.UserFields.Fields.Item("U_BaseEntry").Value = CStr(dr(dm).Item("收货申请单号"))
                            oDoc.Lines.UserFields.Fields.Item("U_BaseNum").Value = CStr(dr(dm).Item("收货申请单号"))
                            oDoc.Lines.UserFields.Fields.Item("U_BaseLine").Value = CStr(dr(dm).Item("收货申请行号"))
                            oDoc.Lines.UserFields.Fields.Item("U_BaseType").Value = "SJ_OIGN"

                            '判断是否是批次管理
                            sql = "select DistNumber as 批次编号,Quantity as 批次数量 from  SJ_BatchSelect 
                                    where  DocType='SJ_OIGN' and DocEntry=" & CDbl(dr(dm).Item("收货申请单号")) & " 
                                    and LineId=" & CDbl(dr(dm).Item("收货申请行号")) & " 
                                    and ItemCode='" & QuoteSql(dr(dm).Item("物料编号")) & "'  "
                            ' The batch rows selected for this line in SJ_BatchSelect are attached
                            ' as batch numbers, each with the current time as admission date.
                            ' BatchNumbers.Add after each one makes the next batch start a new
                            ' entry.
                            recs = Get_DataRow(sql, Connection)
                            If recs.Length > 0 Then
                                For j As Integer = 0 To recs.Length - 1
                                    oDoc.Lines.BatchNumbers.AddmisionDate = Now()
                                    oDoc.Lines.BatchNumbers.BatchNumber = recs(j).Item("批次编号")
                                    oDoc.Lines.BatchNumbers.Quantity = recs(j).Item("批次数量")
                                    oDoc.Lines.BatchNumbers.Add()
                                Next
                            End If
                            oDoc.Lines.Add()
                        Next

                        Dim ErrCode As Integer
                        Dim ErrMsg As String
                        ' A non-zero result from Add means the DI API rejected the document.
                        ' GetLastError supplies the message, and the request is left unchanged, so
                        ' U_ASN stays empty and posting can be tried again.
                        If oDoc.Add() <> 0 Then
                            ErrMsg = ""
                            SboCompany.GetLastError(ErrCode, ErrMsg)
                            SboApplication.MessageBox("创建失败!  " & ErrMsg, 1, "Ok", "", "")
                            Exit Sub
                        End If

                        Dim objKey As String = ""

                        ' GetNewObjectCode returns the key of the document just added. It is
                        ' stored in U_ASN, which blocks reposting, hides DataPostIN and UnApp, and
                        ' prevents cancellation.
                        SboCompany.GetNewObjectCode(objKey)

                        If SboCompany.Connected Then
                            SboCompany.Disconnect()

                            sqlstr = "update [@SJ_OIGN] set  U_ASN ='" & objKey & "' where DocEntry= '" & QuoteSql(Trim(oForm.Items.Item("DocEntry").Specific.String)) & "'"
                            dr = Get_DataRow(sqlstr, Connection)

                            ' After posting, the batch selections for this request are marked
                            ' DocStatus 'N'.
                            sqlstr = "  update SJ_BatchSelect set DocStatus = 'N' where DocType = 'SJ_OIGN' and  DocEntry= '" & QuoteSql(Trim(oForm.Items.Item("DocEntry").Specific.String)) & "'"
                            Get_DataRow(sqlstr, Connection)

                            SboApplication.MessageBox("收货成功！", 1, "Ok", "", "")
                            SboApplication.ActivateMenuItem("1304")
                        End If

                        ' The shared SboCompany reference is cleared and a garbage collection is
                        ' forced once this point is reached.
                        SboCompany = Nothing
                        GC.Collect()

                    End If
                Else
                    ' Before system button 1 runs an add or update, blank matrix lines are cleared
                    ' through Menu_Del_MatErrRow on U_ItemCode and the remaining lines are
                    ' checked. Setting BubbleEvent to False stops the save.
                    If pVal.BeforeAction = True Then
                        '==============添加之前检查是否有空白行---------
                        If pVal.ItemUID = "1" And (oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Or oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE) Then

                            oForm.Freeze(True)
                            Menu_Del_MatErrRow("Mat1", "@SJ_OIGN1", oForm, "U_ItemCode", "", "", "")

                            objMatrix = oForm.Items.Item("Mat1").Specific

                            ' A single remaining row must have both an item code and a warehouse,
                            ' and zero rows is rejected. These cell checks apply only when exactly
                            ' one row is left.
                            If objMatrix.VisualRowCount = 1 And objMatrix.Columns.Item("ItemCode").Cells.Item(1).Specific.string = "" Then
                                SboApplication.SetStatusBarMessage("请选择物料编号!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                oForm.Freeze(False)
                                Exit Sub
                            End If
                            If objMatrix.VisualRowCount = 1 And objMatrix.Columns.Item("WhsCode").Cells.Item(1).Specific.string = "" Then
                                SboApplication.SetStatusBarMessage("请选择明细行-仓库信息!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                oForm.Freeze(False)
                                Exit Sub
                            End If

                            If objMatrix.VisualRowCount = 0 Then
                                SboApplication.SetStatusBarMessage("不允许添加空数据!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                oForm.Freeze(False)
                                Exit Sub
                            End If

                            oForm.Freeze(False)
                        End If
                    End If
                End If
            ' Each value is written in its own Try, so a field missing from the chosen record does
            ' not stop the others.
            Case BoEventTypes.et_CHOOSE_FROM_LIST

                If pVal.ItemUID = "Mat1" Then
                    If pVal.ColUID = "ItemCode" AndAlso pVal.BeforeAction = False Then
                        objMatrix = oForm.Items.Item(pVal.ItemUID).Specific
                        Try
                            objMatrix.Columns.Item("ItemCode").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "ItemCode")
                        Catch ex As Exception
                        End Try
                        Try
                            ' Blank values from the chosen item do not overwrite what the cell
                            ' already holds.
                            If Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "ItemName") <> "" Then
                                objMatrix.Columns.Item("ItemName").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "ItemName")
                            End If
                        Catch ex As Exception
                        End Try
                        Try
                            If Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_ItemGG") <> "" Then
                                objMatrix.Columns.Item("ItemGG").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_ItemGG")
                            End If
                        Catch ex As Exception
                        End Try
                        Try
                            If Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "InvntryUom") <> "" Then
                                objMatrix.Columns.Item("UNIT").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "InvntryUom")
                            End If
                        Catch ex As Exception
                        End Try


                        Try
                            If Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "DfltWH") <> "" Then
                                objMatrix.Columns.Item("WhsCode").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "DfltWH")
                            End If
                        Catch ex As Exception
                        End Try


                        ' The warehouse name is looked up in OWHS for whatever code the warehouse
                        ' cell holds after the item choice: the item's default warehouse, or the
                        ' earlier value if the item had none.
                        Dim dr() As DataRow
                        '获取仓库名称
                        sqlstr = "select WhsName from OWHS where WhsCode= '" & QuoteSql(objMatrix.Columns.Item("WhsCode").Cells.Item(pVal.Row).Specific.string) & "' "
                        dr = Get_DataRow(sqlstr, Connection)
                        If dr.Length > 0 Then
                            objMatrix.Columns.Item("WhsName").Cells.Item(pVal.Row).Specific.string = dr(0).Item("WhsName")
                        End If

                    End If
                    ' Choosing a warehouse directly fills both code and name from the chosen
                    ' record, without a database lookup.
                    If pVal.ColUID = "WhsCode" AndAlso pVal.BeforeAction = False Then
                        objMatrix = oForm.Items.Item(pVal.ItemUID).Specific

                        Try
                            objMatrix.Columns.Item("WhsCode").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "WhsCode")
                        Catch ex As Exception
                        End Try
                        Try
                            If Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "WhsName") <> "" Then
                                objMatrix.Columns.Item("WhsName").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "WhsName")
                            End If
                        Catch ex As Exception
                        End Try

                    End If

                End If
        End Select
    End Sub
    ''' <summary>
    ''' Handles system menus on the active form: add, find, four navigation menus, add-row and
    ''' cancellation through menu 1284. Any exception is shown in the status bar instead of being
    ''' passed on.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.ActiveForm

        Try
            ' After a new document is started, Menu_Add resets the matrix. The date fields are
            ' then filled from Get_NowDate and the user field from the logged-on user.
            If pVal.MenuUID = "1282" And pVal.BeforeAction = False Then
                Menu_Add(pVal)
                Dim FormNowDate As String
                Dim UserName As String
                FormNowDate = Get_NowDate(Connection)
                UserName = SboApplication.Company.UserName
                oForm.Items.Item("DocDate").Specific.String = FormNowDate
                oForm.Items.Item("TaxDate").Specific.String = FormNowDate
                oForm.Items.Item("User").Specific.String = UserName
                oForm.Items.Item("OINVDate").Specific.String = FormNowDate
            ElseIf pVal.MenuUID = "1281" Then
                Menu_Find(pVal)
            ElseIf pVal.MenuUID = "1290" Or pVal.MenuUID = "1288" Or pVal.MenuUID = "1289" Or pVal.MenuUID = "1291" Then
                Menu_Navigate(pVal)
            ElseIf pVal.MenuUID = "1292" And pVal.BeforeAction = False Then
                oForm = SboApplication.Forms.ActiveForm
                Menu_Add_MatrixRow("@SJ_OIGN1", "Mat1", oForm, "ItemCode")
            ElseIf pVal.MenuUID = "1284" And pVal.BeforeAction = True Then
                ' Cancellation rejects unsaved forms, approved documents and documents that
                ' already have a receipt. It then asks for confirmation and cancels through SQL.
                Dim sqlstr As String = ""
                '**************************************
                '* 以下为删除控制-系统右键菜单功能添加
                '**************************************

                If pVal.InnerEvent = False Then BubbleEvent = False '内部事件直接过掉... 取消可能会导致多次时间触发

                ' BubbleEvent has already been set to False above for non-inner events, so the
                ' system action is suppressed and the steps below carry out the cancellation
                ' themselves.
                If pVal.BeforeAction = True Then
                    If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                        SboApplication.SetStatusBarMessage("请在确定模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        BubbleEvent = False
                        Exit Sub
                    End If

                    Dim oDBDataSource As SAPbouiCOM.DBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_OIGN")
                    If Trim(oDBDataSource.GetValue("U_WddStatus", 0)) = "Y" Then
                        SboApplication.SetStatusBarMessage("单据已批准，不能取消！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        BubbleEvent = False
                        Exit Sub
                    End If

                    ' U_ASN is checked in the database, so a request with a posted receipt cannot
                    ' be cancelled.
                    sqlstr = "SELECT TOP 1 1 FROM [@SJ_OIGN] " &
                                " WHERE DocEntry = '" & QuoteSql(Trim(oForm.Items.Item("DocEntry").Specific.String)) & "' 
                                AND ISNULL(U_ASN,'') <> '' "
                    RecordSet = Get_DataRow(sqlstr, Connection)
                    If RecordSet.Length > 0 Then
                        SboApplication.SetStatusBarMessage("已创建单据，不允许取消！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        BubbleEvent = False
                        Exit Sub
                    Else

                        If Set_MsgBox(SboApplication, SBOLanguage, "确认要取消改单据?", "Do you want to delete this record?", "是", "否", "Yes", "No") = True Then
                            Try
                                oForm.Freeze(True)
                                Dim DocNum As String = Trim(oForm.Items.Item("DocNum").Specific.String)
                                Dim DocEntry As String = Trim(oForm.Items.Item("DocEntry").Specific.String)
                                ' Both statements run as one batch. Status 'C' marks the request
                                ' cancelled, and SJ_MMSAPPSLogo rows for this form type and DocNum
                                ' get their BaseStatus set. The batch selections are deleted
                                ' afterwards, so they no longer count toward allocations.
                                sqlstr = "UPDATE [@SJ_OIGN]  SET U_WddStatus = 'C' WHERE DocEntry = '" & QuoteSql(DocEntry) & "' 
                                    update [SJ_MMSAPPSLogo] Set BaseStatus = N'已结算' 
                                    where ObjType = '" & QuoteSql(oForm.TypeEx) & "' 
                                    And BaseEntry = '" & QuoteSql(oForm.Items.Item("DocNum").Specific.string) & "' "
                                PublicFun.RecordSet(sqlstr, Connection)

                                sqlstr = "delete  [SJ_BatchSelect]   where DocEntry = '" & QuoteSql(DocEntry) & "'  and DocType = 'SJ_OIGN' "
                                PublicFun.RecordSet(sqlstr, Connection)

                                SboApplication.SetStatusBarMessage("取消单据成功!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            Catch ex As Exception
                                SboApplication.SetStatusBarMessage("取消失败，请核对取消结果!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            Finally
                                ' The form is unfrozen and menu 1304 is activated whether the SQL
                                ' succeeded or not.
                                oForm.Freeze(False)
                                SboApplication.ActivateMenuItem("1304")
                            End Try
                        Else
                            BubbleEvent = False
                            Exit Sub
                        End If

                    End If

                End If

            End If
        Catch ex As Exception
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try

    End Sub
    ''' <summary>
    ''' After the system add action, the add menu is disabled, find is enabled, and the matrix is
    ''' reset through Menu_Add_MatrixRest.
    ''' </summary>
    Private Sub Menu_Add(ByRef pVal As SAPbouiCOM.MenuEvent)
        If pVal.BeforeAction = False Then
            '可以理解为新建单据
            Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.ActiveForm
            oForm.Freeze(True)
            oForm.EnableMenu("1282", False)
            oForm.EnableMenu("1281", True)

            Menu_Add_MatrixRest("@SJ_OIGN1", "Mat1", oForm)  '清空矩阵_重置

            oForm.Freeze(False)
        End If
    End Sub
    ''' <summary>
    ''' After find mode is entered, add is enabled and find is disabled, the reverse of Menu_Add.
    ''' </summary>
    Private Sub Menu_Find(ByRef pVal As SAPbouiCOM.MenuEvent)
        If pVal.BeforeAction = False Then
            Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.ActiveForm
            oForm.EnableMenu("1282", True)
            oForm.EnableMenu("1281", False)
        End If
    End Sub
    ''' <summary>
    ''' Navigation enables both add and find. After the move, a new blank matrix row is appended
    ''' through Menu_Add_MatrixNewRow.
    ''' </summary>
    Private Sub Menu_Navigate(ByRef pVal As SAPbouiCOM.MenuEvent)
        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.ActiveForm
        oForm.EnableMenu("1282", True)
        oForm.EnableMenu("1281", True)

        If pVal.BeforeAction = False Then
            Menu_Add_MatrixNewRow("Mat1", oForm)
        End If

    End Sub
    '新建菜单
    Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, ByVal docFormXml As String, ByVal bModule As Boolean)
        ' Creates the form before the menu action runs, loading its layout from the embedded
        ' resource named by docFormXml.
        If pVal.BeforeAction = True Then

            Dim oForm As SAPbouiCOM.Form = FormCreate_AddFields(SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(docFormXml), FormCount, Connection)
            ' Superusers keep the modes the form defines. Other users get all modes only when
            ' Get_FormRight returns F for SJ_OIGN; otherwise the form opens in OK mode with
            ' SupportedModes limited to 8 plus 4.
            If Check_IsSuperUser(SboApplication.Company.UserName, Connection) = False Then
                If Get_FormRight("SJ_OIGN", SboApplication.Company.UserName, Connection) = "F" Then
                    oForm.SupportedModes = BoAutoFormMode.afm_All
                Else
                    oForm.Mode = BoFormMode.fm_OK_MODE
                    oForm.SupportedModes = 0 + 8
                    oForm.SupportedModes += 4
                End If
            End If
            ' Defaults are filled and the first pane is shown before the form becomes visible.
            Set_FormData(oForm)
            oForm.PaneLevel = 1
            oForm.Visible = True

        End If
    End Sub

    ''' <summary>
    ''' Fills a new form with today's date from Get_NowDate for the document and tax dates, the
    ''' logged-on user, report type A024, and a matrix reset to one empty row. The freeze avoids a
    ''' repaint for each change.
    ''' </summary>
    Private Sub Set_FormData(ByVal oForm As SAPbouiCOM.Form)
        Dim oMatrix As SAPbouiCOM.Matrix
        Dim FormNowDate As String
        Dim UserName As String
        FormNowDate = Get_NowDate(Connection)
        UserName = SboApplication.Company.UserName
        oMatrix = oForm.Items.Item("Mat1").Specific
        oForm.Freeze(True)
        oForm.ReportType = "A024"
        oForm.Items.Item("DocDate").Specific.String = FormNowDate
        oForm.Items.Item("TaxDate").Specific.String = FormNowDate
        oForm.Items.Item("User").Specific.String = UserName

        Menu_Add_MatrixRest("@SJ_OIGN1", "Mat1", oForm)  '清空矩阵_重置
        Menu_Add_MatrixRow("@SJ_OIGN1", "Mat1", oForm, "ItemCode")  '增加行

        oMatrix.AutoResizeColumns()
        oForm.Freeze(False)
    End Sub

    ''' <summary>
    ''' After a record is loaded, added or updated, buttons and locks are set from the status. The
    ''' WddStatus combo decides AppDoc and field locking, while the header data source decides
    ''' DataPostIN and UnApp.
    ''' </summary>
    Public Sub FormDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean)
        If BusinessObjectInfo.BeforeAction = False Then
            Dim oForm As SAPbouiCOM.Form
            oForm = SboApplication.Forms.Item(BusinessObjectInfo.FormUID)

            Dim oDBDataSource_OIGN As SAPbouiCOM.DBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_OIGN")
            ' Any status other than R hides AppDoc and locks the header and matrix. DataPostIN
            ' stays visible only when the status is not C and U_ASN is empty. Status R shows both
            ' buttons and unlocks everything.
            If oForm.Items.Item("WddStatus").Specific.selected.value <> "R" Then
                oForm.Items.Item("AppDoc").Visible = False
                If Trim(oDBDataSource_OIGN.GetValue("U_WddStatus", 0)) = "C" Then
                    oForm.Items.Item("DataPostIN").Visible = False
                ElseIf Trim(oDBDataSource_OIGN.GetValue("U_ASN", 0)) <> "" Then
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

            ' UnApp appears only for an approved document with no receipt. For example, Y with an
            ' empty U_ASN shows it, while Y with a stored key hides it.
            If Trim(oDBDataSource_OIGN.GetValue("U_WddStatus", 0)) = "Y" And Trim(oDBDataSource_OIGN.GetValue("U_ASN", 0)) = "" Then
                oForm.Items.Item("UnApp").Visible = True
            Else
                oForm.Items.Item("UnApp").Visible = False
            End If

        End If
    End Sub

    ''' <summary>
    ''' Supplies the print layout key as the DocEntry of the active form, so the report is filled
    ''' for the document on screen.
    ''' </summary>
    Public Sub LayoutKeyInfo(ByRef BOInfo As SAPbouiCOM.LayoutKeyInfo, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.ActiveForm
        BOInfo.LayoutKey = oForm.Items.Item("DocEntry").Specific.string
    End Sub

End Class
End Namespace
