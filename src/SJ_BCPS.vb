' Drives a production-receipt request form whose header lives in @SJ_BCPS, whose lines live in
' @SJ_BCPS1, and whose per-line batch allocations live in the SJ_BatchSelect table, keyed by
' DocType 'SJ_BCPS', DocEntry and LineId. ItemEvent handles the buttons and grid actions.
' FormDataEvent and MenuEvent adjust which buttons and fields are enabled according to
' U_WddStatus, U_DocType and U_SHDoc. Set_FormData resets the defaults on every path that starts a
' new document. The status moves from 'R' to 'Y' when approved, back to 'R' when unapproved, and
' to 'C' when cancelled. ZCCreate turns the batch rows of an approved document into one inventory
' goods receipt and stores its key in U_SHDoc.
Imports SAPbobsCOM
Imports SAPbouiCOM
Namespace MMS
''' <summary>
''' Form controller for the request document; GlobalObject supplies the application, company,
''' connection and the parent/child form maps shared with the popup forms this class opens.
''' </summary>
Public Class SJ_BCPS
    Inherits BaseForm
    ''' <summary>
    ''' Menu identifiers used with EnableMenu; of these, only add is referenced in the shown code.
    ''' </summary>
    Enum MenuCode
        add = 1282
        first = 1290
        last = 2
    End Enum
    ''' <summary>
    ''' Handles every item event for the form; each branch checks BeforeAction itself, so the same
    ''' branch can run before or after the platform's own handling.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        Dim oMatrix As SAPbouiCOM.Matrix
        Dim oDbds As SAPbouiCOM.DBDataSource
        Dim aRow As DataRow()
        Dim Str_Sql As String = ""
        ' The matrix is fetched up front because the CHOOSE_FROM_LIST and COMBO_SELECT branches
        ' reuse this variable.
        oForm = GlobalObject.SboApplication.Forms.Item(FormUID)
        oMatrix = oForm.Items.Item("Mat1").Specific
        ' Form_ModuleHas maps a parent form to the child form it opened. While a child is
        ' registered, the event is marked not to bubble and the child is brought to the front.
        If GlobalObject.Form_ModuleHas.ContainsKey(pVal.FormUID) Then
            BubbleEvent = False
            GlobalObject.SboApplication.Forms.Item(GlobalObject.Form_ModuleHas.Item(pVal.FormUID).ToString).Select()
        End If
        Select Case pVal.EventType
            Case SAPbouiCOM.BoEventTypes.et_VALIDATE
            Case SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK
                ' Double-clicking a Qty cell after the click has been processed opens the batch
                ' selection popup for that line.
                If pVal.ItemUID = "Mat1" And pVal.ColUID = "Qty" And pVal.BeforeAction = False Then
                    ' Batches can only be edited on a saved, unchanged document that has no
                    ' receipt yet; a non-empty SHDoc means ZCCreate has already run.
                    If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                        GlobalObject.SboApplication.SetStatusBarMessage("请在确定模式下执行此操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        BubbleEvent = False
                        Exit Sub
                    ElseIf oForm.Items.Item("SHDoc").Specific.string <> "" Then
                        GlobalObject.SboApplication.SetStatusBarMessage("已创建收货单，禁止再次调整!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        BubbleEvent = False
                        Exit Sub
                    End If
                    GlobalObject.IsSelectRow = pVal.Row
                    Dim Str_ItemCode, Str_Qty, Str_WhsCode, Str_DocEntry, Str_LineId, Str_WODoc, Str_DocType As String
                    Dim oGrid As SAPbouiCOM.Grid

                    oDbds = oForm.DataSources.DBDataSources.Item("@SJ_BCPS")
                    oMatrix = oForm.Items.Item("Mat1").Specific

                    ' The row values are read before FormCreate runs, because oForm is reassigned
                    ' to the popup below and the parent is no longer reachable through it.
                    Str_ItemCode = oMatrix.Columns.Item("ItemCode").Cells.Item(pVal.Row).Specific.string
                    Str_Qty = oMatrix.Columns.Item("Qty").Cells.Item(pVal.Row).Specific.string
                    Str_WhsCode = oMatrix.Columns.Item("WareCode").Cells.Item(pVal.Row).Specific.string
                    Str_DocEntry = oForm.Items.Item("DocEntry").Specific.string
                    Str_LineId = oMatrix.Columns.Item("LineId").Cells.Item(pVal.Row).Specific.string
                    Str_WODoc = oMatrix.Columns.Item("WODOC").Cells.Item(pVal.Row).Specific.string
                    Str_DocType = oForm.Items.Item("DocType").Specific.selected.value
                    GlobalObject.IsSelectRow = pVal.Row
                    ' sDocType and IsSelectRow are globals left for the popup to read; the popup
                    ' has no other link to the clicked line.
                    GlobalObject.sDocType = oForm.Items.Item("DocType").Specific.selected.value
                    oForm = PublicClass.PublicFun.FormCreate(GlobalObject.SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.生产收货_申请_批次_选择.xml"), GlobalObject.FormCount, MMS_INIT.sTitleKeyName)
                    ' Both maps are registered so that parent events are redirected to the child
                    ' (see the check at the top) and the child can find its parent.
                    GlobalObject.Form_ModuleHas.Add(pVal.FormUID, oForm.UniqueID)
                    GlobalObject.Module_FormModuleHas.Add(oForm.UniqueID, pVal.FormUID)
                    oGrid = oForm.Items.Item("Grid").Specific

                    oForm.Items.Item("ItemCode").Specific.string = Str_ItemCode
                    oForm.Items.Item("Quantity").Specific.string = Str_Qty
                    oForm.Items.Item("DocEntry").Specific.string = Str_DocEntry
                    oForm.Items.Item("LineId").Specific.string = Str_LineId
                    oForm.Freeze(True)
                    oForm.Items.Item("WhsCode").Specific.string = Str_WhsCode '已存入库

                    ' Loads the already saved batch rows for the whole document, not just the
                    ' clicked line. Doubling single quotes keeps DocEntry inside the SQL string
                    ' literal.
                    Str_Sql = "select ItemCode 物料编号,DistNumber 批次号, Quantity 数量  from [SJ_BatchSelect] where DocType = 'SJ_BCPS' and DocEntry = '" & Replace(Str_DocEntry, "'", "''") & "' "
                    ' Get_DataRow is used only to test whether rows exist; the grid itself is
                    ' filled by the DataTable's own ExecuteQuery on the same SQL.
                    aRow = PublicClass.PublicFun.Get_DataRow(Str_Sql, GlobalObject.Connection, "")
                    Dim j As Integer
                    If aRow.Length > 0 Then

                        oForm.Freeze(True)
                        oGrid = oForm.Items.Item("Grid").Specific
                        oForm.DataSources.DataTables.Item("DataTable")
                        oForm.DataSources.DataTables.Item(0).ExecuteQuery(Str_Sql)
                        oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                        ' Every column gets a sortable header, and the batch number column is made
                        ' read-only so that only the quantity can be changed in the popup.
                        For j = 0 To oGrid.Columns.Count - 1
                            oGrid.Columns.Item(j).TitleObject.Sortable = True
                        Next
                        oGrid.Columns.Item("批次号").Editable = False
                        oForm.Freeze(False)

                    Else
                        ' When there are no saved batches, the popup still opens with an empty
                        ' grid bound to the same DataTable.
                        GlobalObject.SboApplication.SetStatusBarMessage("无批次数量", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        oGrid = oForm.Items.Item("Grid").Specific
                        oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                        oGrid.DataTable.Clear()
                    End If
                    oForm.Freeze(False)

                End If
            Case SAPbouiCOM.BoEventTypes.et_CLICK
                ' F1 and F2 switch panes; pane 2 is a read-only summary of all batch allocations
                ' for this document.
                If pVal.BeforeAction = False And pVal.ItemUID = "F1" Then
                    oForm.PaneLevel = 1

                ElseIf pVal.BeforeAction = False And pVal.ItemUID = "F2" Then
                    oForm.PaneLevel = 2
                    Dim oGrid As SAPbouiCOM.Grid
                    oForm.Freeze(True)
                    ' Batch rows are the driving table. They are joined to the request lines on
                    ' DocEntry plus LineId, and to the warehouse and item masters for their names.
                    ' A batch row without a matching line still appears, with empty line and
                    ' warehouse columns.
                    Str_Sql = "select  t2.DocEntry  收货申请单号,
                            t2.LineId   收货申请行号,
                            t1.ItemCode 物料编号,t4.ItemName 物料名称,t4.U_ItemGG 规格型号,t1.DistNumber 批次 ,t1.Quantity 数量 ,t2.U_WareCode 仓库代码,t3.WhsName 仓库名称
                            from SJ_BatchSelect t1 left join [@SJ_BCPS1] t2 on t1.DocEntry =t2.DocEntry and t1.LineId = t2.LineId 
                            left join OWHS t3 on t3.WhsCode =t2.U_WareCode
							left join OITM t4 on t1.ItemCode=t4.ItemCode 
                            where t1.DocType='SJ_BCPS' and t1.DocEntry='" & Replace(oForm.Items.Item("DocEntry").Specific.string, "'", "''") & "' "

                    aRow = PublicClass.PublicFun.Get_DataRow(Str_Sql, GlobalObject.Connection, "")
                    If aRow.Length > 0 Then
                        oForm.Freeze(True)
                        oGrid = oForm.Items.Item("Grid").Specific
                        oForm.DataSources.DataTables.Item("DataTable")
                        oForm.DataSources.DataTables.Item(0).ExecuteQuery(Str_Sql)
                        oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                        ' Linked object types make the item and warehouse codes clickable link
                        ' buttons in the grid.
                        oGrid.Columns.Item("物料编号").LinkedObjectType = "4"
                        oGrid.Columns.Item("仓库代码").LinkedObjectType = "64"
                        For j As Integer = 0 To oGrid.Columns.Count - 1
                            oGrid.Columns.Item(j).TitleObject.Sortable = True
                        Next
                        oForm.Freeze(False)
                    Else
                        GlobalObject.SboApplication.SetStatusBarMessage("无查询数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        oGrid = oForm.Items.Item("Grid").Specific
                        oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                        oGrid.DataTable.Clear()

                    End If
                    oForm.Freeze(False)

                ElseIf pVal.ItemUID = "1" And (oForm.Mode = BoFormMode.fm_UPDATE_MODE Or oForm.Mode = BoFormMode.fm_ADD_MODE) Then
                    oDbds = oForm.DataSources.DBDataSources.Item("@SJ_BCPS")
                    ' A header with U_Status 'Y' is treated as finished, and saving it is refused.
                    If Trim(oDbds.GetValue("U_Status", 0)) = "Y" Then
                        GlobalObject.SboApplication.SetStatusBarMessage("已经创建完成，不允许执行此操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        BubbleEvent = False
                        Exit Sub
                    End If
                    ' Rows are first pruned through Menu_Del_MatErrRow using U_ItemCode as its key
                    ' column, so the loop below only sees the rows that remain.
                    PublicClass.PublicFun.Menu_Del_MatErrRow("Mat1", "@SJ_BCPS1", oForm, "U_ItemCode", "", "", "")
                    oMatrix = oForm.Items.Item("Mat1").Specific
                    If oMatrix.VisualRowCount > 0 Then
                        Dim rowcount, i As Integer
                        rowcount = oMatrix.VisualRowCount
                        ' Matrix rows are 1-based. The first row with an empty item or warehouse
                        ' stops the save; for example, a blank warehouse on row 3 reports row 3.
                        For i = 1 To rowcount
                            If Trim(oMatrix.Columns.Item("ItemCode").Cells.Item(i).Specific.string) = "" Then
                                GlobalObject.SboApplication.SetStatusBarMessage("不允许添加空数据!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            ElseIf Trim(oMatrix.Columns.Item("WareCode").Cells.Item(i).Specific.string) = "" Then
                                GlobalObject.SboApplication.SetStatusBarMessage("第[" & i & "]行仓不能为空!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If
                        Next

                    Else
                        ' A document with no visible rows is refused as well.
                        GlobalObject.SboApplication.SetStatusBarMessage("不允许添加空数据!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        BubbleEvent = False

                    End If
                ElseIf pVal.BeforeAction = False And pVal.ItemUID = "ProReceipt" Then
                    ' Pulling lines from the selection list is only allowed on a new document,
                    ' before it is first saved.
                    If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                        GlobalObject.SboApplication.SetStatusBarMessage("请在添加模式下执行此操作！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        BubbleEvent = False
                        Exit Sub
                    End If
                    Dim odb As SAPbouiCOM.DBDataSource

                    odb = oForm.DataSources.DBDataSources.Item("@SJ_BCPS")
                    ' Only types 'D' and 'B' have a selection list; the default set by
                    ' Set_FormData is 'D'.
                    If Trim(odb.GetValue("U_DocType", 0)) = "D" Or Trim(odb.GetValue("U_DocType", 0)) = "B" Then
                        Dim oListForm As SAPbouiCOM.Form
                        GlobalObject.sDocType = oForm.Items.Item("DocType").Specific.selected.value
                        oListForm = PublicClass.PublicFun.FormCreate(GlobalObject.SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.生产收货_申请_选择清单.xml"), GlobalObject.FormCount, "")
                        GlobalObject.Form_ModuleHas.Add(pVal.FormUID, oListForm.UniqueID)
                        GlobalObject.Module_FormModuleHas.Add(oListForm.UniqueID, pVal.FormUID)
                        GlobalObject.SboApplication.SetStatusBarMessage("正在加载数据，请稍后...！", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        ' Clicking DataLoad fills the list before it is shown, so the user never
                        ' sees it empty.
                        oListForm.Items.Item("DataLoad").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                        oListForm.Visible = True
                        GlobalObject.SboApplication.SetStatusBarMessage("数据加载完成！", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                    Else
                        GlobalObject.SboApplication.SetStatusBarMessage("请选择对应类型，生产完工线边或者化学品收货，再执行此操作！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        BubbleEvent = False
                        Exit Sub
                    End If

                ElseIf pVal.BeforeAction = False And pVal.ItemUID = "ZCCreate" Then

                    ' Approval is checked twice: once on the WddStatus combo the user sees, and
                    ' once on the U_WddStatus value held in the data source. Both must be 'Y'.
                    If Trim(oForm.Items.Item("WddStatus").Specific.selected.value) <> "Y" Then

                        GlobalObject.SboApplication.SetStatusBarMessage("单据未批准，请先批准再执行此操作！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        BubbleEvent = False
                        Exit Sub
                    End If
                    oDbds = oForm.DataSources.DBDataSources.Item("@SJ_BCPS")
                    If Trim(oDbds.GetValue("U_WddStatus", 0)) <> "Y" Then

                        GlobalObject.SboApplication.SetStatusBarMessage("单据必须批准，才能执行此操作！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        BubbleEvent = False
                        Exit Sub
                    End If
                    ' One request produces at most one receipt; U_SHDoc holds the key of the
                    ' receipt created earlier.
                    If oForm.Items.Item("SHDoc").Specific.string <> "" Then
                        GlobalObject.SboApplication.SetStatusBarMessage("已创建收货单，禁止再次创建!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        BubbleEvent = False
                        Exit Sub
                    End If
                    Dim sDocNum As String
                    sDocNum = oForm.Items.Item("DocNum").Specific.string
                    ' SetCompany is called before any DI API object is requested from SboCompany.
                    PublicClass.PublicFun.SetCompany(True, GlobalObject.SboApplication, GlobalObject.SboCompany)

                    ' Type 'A' documents never create a receipt; their buttons are hidden by the
                    ' COMBO_SELECT branch.
                    If oForm.Items.Item("DocType").Specific.selected.value <> "A" Then
                        Dim IsRemark As Boolean = False
                        Dim CrStr_Str_Sql As String = "", U_StrSql As String = ""
                        Dim Doc_DBDataSource, Doc_Mrx_DBDataSource As SAPbouiCOM.DBDataSource

                        If Trim(oForm.Items.Item("WddStatus").Specific.selected.value) <> "Y" Then

                            GlobalObject.SboApplication.SetStatusBarMessage("单据未批准状态，请先批准！", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            BubbleEvent = False
                            Exit Sub
                        End If

                        Dim WLY_User As String
                        WLY_User = GlobalObject.SboApplication.Company.UserName

                        ' Creating receipts also requires the current user to have U_InCreate =
                        ' 'Y' in OUSR; users without it get a message box and the handler stops.
                        Str_Sql = "select USER_CODE  from OUSR where USER_CODE = '" & Replace(WLY_User, "'", "''") & "' and Isnull(U_InCreate,'')  = 'Y'"
                        GlobalObject.RecordSet = PublicClass.PublicFun.Get_DataRow(Str_Sql, GlobalObject.Connection, "")

                        If GlobalObject.RecordSet.Count = 0 Then
                            GlobalObject.SboApplication.MessageBox("当前用户没有执行权限！")
                            Exit Sub
                        End If


                        Doc_DBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_BCPS")
                        Doc_Mrx_DBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_BCPS1")
                        ' A single goods-receipt document collects lines from every request line.
                        ' It is added once, after the loop.
                        Dim oDocs_ProductionGenEntry As SAPbobsCOM.Documents = GlobalObject.SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oInventoryGenEntry)


                        oMatrix = oForm.Items.Item("Mat1").Specific
                        ' Doc_Mrx_DBDataSource is 0-based over all loaded lines, unlike the
                        ' 1-based matrix rows used in the save check.
                        For ii As Integer = 0 To Doc_Mrx_DBDataSource.Size - 1 '创建收货

                            GlobalObject.SboApplication.SetStatusBarMessage("正在收货 " & (ii + 1) & " 行", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            ' Fetches the batch rows allocated to this one request line, using
                            ' DocEntry from the header and LineId from the line.
                            Str_Sql = " select t0.DocEntry, t0.Quantity   ,WhsCode  ,DistNumber
                                        from SJ_BatchSelect t0 --inner join [@SJ_BCPS1] t1 on t0.DocEntry=t1.DocEntry and t0.LineId=t1.LineId and t0.DocType=t1.Object 
                                        where t0.DocEntry = '" & Replace(Trim(oForm.Items.Item("DocEntry").Specific.String), "'", "''") & "' 
                                        and t0.LineId = '" & Replace(Trim(Doc_Mrx_DBDataSource.GetValue("LineId", ii)), "'", "''") & " ' and DocType='SJ_BCPS'  "
                            Dim aBatchSet As DataRow()
                            aBatchSet = PublicClass.PublicFun.Get_DataRow(Str_Sql, GlobalObject.Connection, "")

                            ' Lines whose U_Qty is not above zero add nothing and do not set
                            ' IsRemark.
                            If Doc_Mrx_DBDataSource.GetValue("U_Qty", ii) > 0 Then
                                If aBatchSet.Length > 0 Then
                                    ' Each batch row becomes its own receipt line with that
                                    ' batch's quantity and warehouse. For example, a line with
                                    ' batches of 6 and 4 gives two receipt lines, of 6 and 4.
                                    For kk As Integer = 0 To aBatchSet.Length - 1
                                        ' Every receipt line is based on the line's U_WODOC
                                        ' document with base type "202".
                                        oDocs_ProductionGenEntry.Lines.BaseEntry = Trim(Doc_Mrx_DBDataSource.GetValue("U_WODOC", ii))
                                        oDocs_ProductionGenEntry.Lines.Quantity = aBatchSet(kk)("Quantity")
                                        oDocs_ProductionGenEntry.Lines.BaseType = "202"
                                        oDocs_ProductionGenEntry.Lines.WarehouseCode = aBatchSet(kk)("WhsCode")

                                        '------------------------------用户自己添加
                                        oDocs_ProductionGenEntry.Lines.UserFields.Fields.Item("U_BaseEntry").Value = Trim(Doc_DBDataSource.GetValue("DocEntry", 0))
                                        ' The user fields on each receipt line record which
                                        ' request document and line it came from.
                                        oDocs_ProductionGenEntry.Lines.UserFields.Fields.Item("U_BaseLine").Value = Trim(Doc_Mrx_DBDataSource.GetValue("LineId", ii))
                                        oDocs_ProductionGenEntry.Lines.UserFields.Fields.Item("U_BaseNum").Value = Trim(Doc_DBDataSource.GetValue("DocNum", 0))
                                        oDocs_ProductionGenEntry.Lines.UserFields.Fields.Item("U_BaseType").Value = "SJ_BCPS"
                                        ' A batch number is attached only when Item_IsManBtchNum
                                        ' reports the item as batch managed; a DBNull item code is
                                        ' passed as 0.
                                        If PublicClass.PublicFun.Item_IsManBtchNum(Trim(IIf(IsDBNull(Doc_Mrx_DBDataSource.GetValue("U_ItemCode", ii)) = True, 0, Doc_Mrx_DBDataSource.GetValue("U_ItemCode", ii)))) = True Then
                                            oDocs_ProductionGenEntry.Lines.BatchNumbers.BatchNumber = aBatchSet(kk)("DistNumber")
                                            oDocs_ProductionGenEntry.Lines.BatchNumbers.Quantity = aBatchSet(kk)("Quantity")
                                            oDocs_ProductionGenEntry.Lines.BatchNumbers.Add()

                                        End If

                                        ' Lines.Add moves to a fresh line after the current one
                                        ' has been filled.
                                        oDocs_ProductionGenEntry.Lines.Add()
                                    Next
                                End If

                                ' IsRemark records that at least one line had a positive quantity.
                                ' The receipt is added only when this is set.
                                IsRemark = True


                            End If

                        Next
                        '-----------  交易
                        If IsRemark = True Then
                            ' A non-zero return from Add means failure; GetLastError supplies the
                            ' DI API message that is shown.
                            If oDocs_ProductionGenEntry.Add() <> 0 Then
                                Dim lErrCode As Integer
                                Dim sErrMsg As String = ""
                                GlobalObject.SboCompany.GetLastError(lErrCode, sErrMsg)
                                GlobalObject.SboApplication.MessageBox("生产收货创建失败！ -  " + sErrMsg)
                            Else
                                Dim SCDoc As Integer = 0
                                ' GetNewObjectCode returns the key of the receipt just added. It
                                ' is written into U_SHDoc, which then blocks ZCCreate, batch
                                ' edits, cancelling and unapproval.
                                GlobalObject.SboCompany.GetNewObjectCode(SCDoc)

                                U_StrSql = "update [@SJ_BCPS] set U_SHDoc='" & SCDoc & "' where DocEntry= '" & Replace(Trim(oForm.Items.Item("DocEntry").Specific.String), "'", "''") & "'"
                                PublicClass.PublicFun.RecordSet(U_StrSql, GlobalObject.Connection, "")

                                ' The batch rows of this document are set to DocStatus 'N' once
                                ' the receipt exists.
                                U_StrSql = "  update SJ_BatchSelect set DocStatus = 'N' where DocType = 'SJ_BCPS' and  DocEntry= '" & Replace(Trim(oForm.Items.Item("DocEntry").Specific.String), "'", "''") & "'"
                                PublicClass.PublicFun.Get_DataRow(U_StrSql, GlobalObject.Connection, "")
                                GlobalObject.SboApplication.ActivateMenuItem("1304")
                                GlobalObject.SboApplication.MessageBox("生产收货创建成功！")

                            End If
                        End If
                        ' The shared company reference is released after the receipt attempt,
                        ' whether it succeeded or failed.
                        GlobalObject.SboCompany = Nothing : GC.Collect()

                    End If
                ElseIf pVal.BeforeAction = False And pVal.ItemUID = "AppDoc" Then '批准
                    ' Approval runs on a saved, unchanged document and asks for confirmation
                    ' first.
                    If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                        GlobalObject.SboApplication.SetStatusBarMessage("请在确定模式下执行此操作！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        BubbleEvent = False
                        Exit Sub
                    End If
                    If PublicClass.PublicFun.Set_MsgBox(GlobalObject.SboApplication, GlobalObject.SBOLanguage, "是否确认当前收货申请内容，并批准确认?", "Whether To close selected order?", "是", "否", "Yes", "No") = True Then
                    Else
                        BubbleEvent = False
                        Exit Sub
                    End If
                    oForm.Freeze(True)

                    ' The approval flag is written straight to the table with SQL, not through the
                    ' form's data source.
                    PublicClass.PublicFun.RecordSet("update [@SJ_BCPS] Set U_WddStatus = 'Y' WHERE docentry = '" & Replace(Trim(oForm.Items.Item("DocEntry").Specific.String), "'", "''") & "'", GlobalObject.Connection, "")
                    GlobalObject.SboApplication.ActivateMenuItem(1304)
                    GlobalObject.SboApplication.SetStatusBarMessage("确认成功！", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                    oForm.Freeze(False)

                ElseIf pVal.BeforeAction = False And pVal.ItemUID = "UnApp" Then
                    ' A disabled UnApp button skips all handling by jumping to Line_1.
                    If oForm.Items.Item(pVal.ItemUID).Enabled = False Then
                        GoTo Line_1
                    End If

                    If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                        GlobalObject.SboApplication.SetStatusBarMessage("请在确定模式下执行此操作！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        BubbleEvent = False
                        Exit Sub
                    End If
                    If PublicClass.PublicFun.Set_MsgBox(GlobalObject.SboApplication, GlobalObject.SBOLanguage, "是否确认反审核当前单据到计划状态?", "is go on", "是", "否", "Yes", "No") = True Then
                    Else
                        BubbleEvent = False
                        Exit Sub
                    End If

                    ' Unapproval puts the status back to 'R'. FormDataEvent then treats the
                    ' document as editable, with AppDoc visible again.
                    Str_Sql = " update [@SJ_BCPS] set U_WddStatus = 'R' where DocEntry = '" & Replace(oForm.Items.Item("DocEntry").Specific.string, "'", "''") & "'" & Chr(10)
                    PublicClass.PublicFun.Get_DataRow(Str_Sql, GlobalObject.Connection, "")

                    oForm.Items.Item("DocType").Enabled = False
                    oForm.Items.Item("Mat1").Enabled = False
                    oForm.Items.Item("AppDoc").Visible = True
                    GlobalObject.SboApplication.ActivateMenuItem(1304)
                    oForm.Freeze(False)
                    GlobalObject.SboApplication.MessageBox("反审核确认完毕!", 1, "确认")

                End If
Line_1:

            ' Changing DocType rebuilds the line matrix. Both branches clear all lines first, so
            ' switching type discards any lines already entered.
            Case SAPbouiCOM.BoEventTypes.et_COMBO_SELECT
                Dim oDbds_item As SAPbouiCOM.DBDataSource
                oDbds = oForm.DataSources.DBDataSources.Item("@SJ_BCPS")
                oDbds_item = oForm.DataSources.DBDataSources.Item("@SJ_BCPS1")
                oMatrix = oForm.Items.Item("Mat1").Specific
                If pVal.ItemUID = "DocType" And pVal.BeforeAction = False Then
                    ' Type 'A' hides all action buttons and locks the matrix.
                    If Trim(oDbds.GetValue("U_DocType", 0)) = "A" Then
                        Try
                            oForm.Freeze(True)
                            oDbds_item.Clear()
                            oForm.Items.Item("1").Visible = False
                            oForm.Items.Item("AppDoc").Visible = False
                            oForm.Items.Item("ZCCreate").Visible = False
                            oForm.Items.Item("ProReceipt").Visible = False
                            oForm.Items.Item("UnApp").Visible = False
                            oMatrix.LoadFromDataSource()
                            oForm.Items.Item("Mat1").Enabled = False
                        Catch ex As Exception
                        Finally
                            oForm.Freeze(False)
                        End Try

                    ElseIf Trim(oDbds.GetValue("U_DocType", 0)) <> "A" Then

                        Try
                            oForm.Freeze(True)
                            oDbds_item.Clear()
                            oForm.Items.Item("1").Visible = True
                            oForm.Items.Item("AppDoc").Visible = True
                            oForm.Items.Item("ZCCreate").Visible = True
                            oForm.Items.Item("ProReceipt").Visible = True
                            oMatrix.LoadFromDataSource()
                            oForm.Items.Item("Mat1").Enabled = True
                            oMatrix.AddRow(1)
                        Catch ex As Exception
                        Finally
                            oForm.Freeze(False)
                        End Try

                    End If
                End If
            Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                Dim ChooseStr_Sql As String
                If pVal.ItemUID = "Mat1" Then
                    ' After an item is picked in the ItemCode column, its code, name, U_ItemGG and
                    ' default warehouse are copied into the row.
                    If pVal.ColUID = "ItemCode" And pVal.BeforeAction = False Then
                        oMatrix = oForm.Items.Item(pVal.ItemUID).Specific
                        Try
                            ' Each field is copied inside its own Try, so one missing field does
                            ' not stop the others from being copied.
                            oMatrix.Columns.Item("ItemCode").Cells.Item(pVal.Row).Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "ItemCode", 0)
                        Catch ex As Exception
                        End Try

                        Try
                            ' Empty values are not copied, so an existing name, spec or warehouse
                            ' in the row is kept when the picked item has none.
                            If PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "ItemName", 0) <> "" Then
                                oMatrix.Columns.Item("ItemName").Cells.Item(pVal.Row).Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "ItemName", 0)
                            End If

                        Catch ex As Exception

                        End Try

                        Try
                            If PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_ItemGG", 0) <> "" Then
                                oMatrix.Columns.Item("ItemGG").Cells.Item(pVal.Row).Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_ItemGG", 0)
                            End If

                        Catch ex As Exception

                        End Try


                        Try
                            If PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "DfltWH", 0) <> "" Then
                                oMatrix.Columns.Item("WareCode").Cells.Item(pVal.Row).Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "DfltWH", 0)
                            End If

                        Catch ex As Exception

                        End Try
                        '2021.3.15 增加仓库
                        ChooseStr_Sql = "select WhsName from OWHS where WhsCode= '" & Replace(oMatrix.Columns.Item("WareCode").Cells.Item(pVal.Row).Specific.string, "'", "''") & "' "
                        ' The warehouse name is looked up for whatever warehouse code the row
                        ' holds after the copy, whether it came from the item's default or was
                        ' already there.
                        aRow = PublicClass.PublicFun.Get_DataRow(ChooseStr_Sql, GlobalObject.Connection, "")

                        If aRow.Length > 0 Then
                            oMatrix.Columns.Item("WhsName").Cells.Item(pVal.Row).Specific.string = aRow(0)("WhsName")
                        End If
                    End If

                End If

            Case SAPbouiCOM.BoEventTypes.et_MATRIX_LINK_PRESSED

            Case SAPbouiCOM.BoEventTypes.et_MATRIX_COLLAPSE_PRESSED
        End Select
    End Sub
    ''' <summary>
    ''' Runs after a document has been loaded or saved and sets the form's controls from the stored
    ''' header values.
    ''' </summary>
    Public Overloads Sub FormDataEvent(ByRef BusinessObjectInfo As BusinessObjectInfo, ByRef BubbleEvent As Boolean)
        ' Only the after-action phase is handled, so the data source already holds the loaded
        ' record.
        If BusinessObjectInfo.BeforeAction = False Then
            Dim oForm As SAPbouiCOM.Form
            oForm = GlobalObject.SboApplication.Forms.Item(BusinessObjectInfo.FormUID)

            Dim oMatrix As SAPbouiCOM.Matrix
            Dim odbm As SAPbouiCOM.DBDataSource
            oMatrix = oForm.Items.Item("Mat1").Specific
            odbm = oForm.DataSources.DBDataSources.Item("@SJ_BCPS")
            Try
                oForm.Freeze(True)
                ' Clicking WL_XL is done first, before the mode-specific changes below.
                oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                ' In ADD mode the defaults are reapplied, so a just-saved document is followed by
                ' a fresh one with the same defaults.
                If oForm.Mode = BoFormMode.fm_ADD_MODE Then
                    Set_FormData(oForm)
                ElseIf oForm.Mode = BoFormMode.fm_OK_MODE Then
                    oForm.EnableMenu(MenuCode.add, True)
                    oForm.EnableMenu(1281, True)
                    ' Status 'R' (new or unapproved) leaves the document editable and offers
                    ' approval and line selection; ZCCreate stays hidden until approval.
                    If Trim(odbm.GetValue("U_WddStatus", 0)) = "R" Then
                        oForm.Items.Item("AppDoc").Visible = True
                        oForm.Items.Item("ZCCreate").Visible = False
                        oForm.Items.Item("ProReceipt").Visible = True
                        oForm.Items.Item("Mat1").Enabled = True
                        oForm.Items.Item("DocType").Enabled = True
                        oForm.Items.Item("DocDate").Enabled = True
                        oForm.Items.Item("Remark").Enabled = True
                    ElseIf Trim(odbm.GetValue("U_WddStatus", 0)) <> "R" Or Trim(odbm.GetValue("U_DocType", 0)) = "A" Then

                        oForm.Items.Item("AppDoc").Visible = False
                        oForm.Items.Item("ProReceipt").Visible = False
                        If Trim(odbm.GetValue("U_WddStatus", 0)) = "C" Then
                            oForm.Items.Item("ZCCreate").Visible = False
                        ElseIf Trim(odbm.GetValue("U_SHDoc", 0)) <> "" Then
                            oForm.Items.Item("ZCCreate").Visible = False
                        Else
                            oForm.Items.Item("ZCCreate").Visible = True

                        End If


                        oForm.Items.Item("Mat1").Enabled = False
                        oForm.Items.Item("DocType").Enabled = False
                        oForm.Items.Item("DocDate").Enabled = False
                        oForm.Items.Item("Remark").Enabled = False
                    End If
                    ' Unapproval is offered only on an approved document that has no receipt yet.
                    If Trim(odbm.GetValue("U_WddStatus", 0)) = "Y" And Trim(odbm.GetValue("U_SHDoc", 0)) = "" Then
                        oForm.Items.Item("UnApp").Visible = True
                    Else
                        oForm.Items.Item("UnApp").Visible = False
                    End If
                End If
            Catch ex As Exception
            Finally
                oForm.Freeze(False)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Handles menu actions on the active form, mainly toggling the availability of menus 1282 and
    ''' 1281 and resetting defaults for a new document.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

        Dim oForm As SAPbouiCOM.Form
        oForm = GlobalObject.SboApplication.Forms.ActiveForm
        ' After any of menus 1288 to 1291, both menus are enabled again.
        If (pVal.MenuUID = "1288" Or pVal.MenuUID = "1289" Or pVal.MenuUID = "1290" Or pVal.MenuUID = "1291") And pVal.BeforeAction = False Then
            oForm.EnableMenu(MenuCode.add, True)
            oForm.EnableMenu(1281, True)
        ElseIf pVal.MenuUID = "1282" And pVal.BeforeAction = False Then
            oForm.EnableMenu(MenuCode.add, False)
            oForm.EnableMenu(1281, True)
            Set_FormData(oForm)
        ElseIf pVal.MenuUID = "1281" And pVal.BeforeAction = False Then
            oForm.EnableMenu(MenuCode.add, True)
            oForm.EnableMenu(1281, False)
        ElseIf pVal.MenuUID = "1292" And pVal.BeforeAction = False Then

            ' Menu 1292 appends a matrix row through Menu_Add_MatrixRow, keyed on the ItemCode
            ' column.
            PublicClass.PublicFun.Menu_Add_MatrixRow("@SJ_BCPS1", "Mat1", oForm, "ItemCode", "")

        ElseIf pVal.MenuUID = "1284" And pVal.BeforeAction = True Then
            ' Menu 1284 asks for confirmation before the action is processed. Declining sets
            ' BubbleEvent to False, which stops the menu action.
            If PublicClass.PublicFun.Set_MsgBox(GlobalObject.SboApplication, GlobalObject.SBOLanguage, "确认要取消单据?", "Do you want to delete this record?", "是", "否", "Yes", "No") Then
                Menu_Cancel(pVal, BubbleEvent)
            Else
                BubbleEvent = False
                Exit Sub
            End If
        End If
    End Sub
    ''' <summary>
    ''' Cancels a document by setting U_WddStatus to 'C', after checking its mode and status.
    ''' </summary>
    Private Sub Menu_Cancel(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        Dim oDbds As SAPbouiCOM.DBDataSource
        Dim strSql As String = ""
        oForm = GlobalObject.SboApplication.Forms.ActiveForm
        oDbds = oForm.DataSources.DBDataSources.Item("@SJ_BCPS")
        ' Only the before-action phase does anything; MenuEvent calls this only in that phase.
        If pVal.BeforeAction = True Then
            If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                GlobalObject.SboApplication.SetStatusBarMessage("请在确定模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                BubbleEvent = False
                Exit Sub
            End If
            ' Cancelling is refused when the document is already cancelled, when it is approved
            ' (the user must unapprove first), or when it already has a receipt.
            If Trim(oDbds.GetValue("U_WddStatus", 0)) = "C" Then
                GlobalObject.SboApplication.SetStatusBarMessage("当前单据已经取消,操作终止!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                BubbleEvent = False
                Exit Sub
            ElseIf Trim(oDbds.GetValue("U_WddStatus", 0)) = "Y" Then
                GlobalObject.SboApplication.SetStatusBarMessage("单据已批准不允许取消，需要取消请先反审!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                BubbleEvent = False
                Exit Sub
            ElseIf Trim(oDbds.GetValue("U_SHDoc", 0)) <> "" Then
                GlobalObject.SboApplication.SetStatusBarMessage("单据创建单据，不允许取消!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                BubbleEvent = False
                Exit Sub
            Else
                ' The status is written to the table with SQL. BubbleEvent is left unchanged on
                ' success.
                strSql = "update [@SJ_BCPS] set U_WddStatus ='C' where DocEntry = '" & Replace(oForm.Items.Item("DocEntry").Specific.string, "'", "''") & "'"
                PublicClass.PublicFun.RecordSet(strSql, GlobalObject.Connection, "")
                GlobalObject.SboApplication.ActivateMenuItem(1304)
                GlobalObject.SboApplication.SetStatusBarMessage("单据取消成功!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
            End If

        End If
    End Sub
    ''' <summary>
    ''' Opens the form from an embedded XML resource named by docFormXml when its menu is chosen.
    ''' bModule is not used here.
    ''' </summary>
    Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, ByVal docFormXml As String, ByVal bModule As Boolean)
        Dim oform As SAPbouiCOM.Form
        If pVal.BeforeAction = True Then

            ' FormCreate_AddFields receives the connection in addition to the resource stream and
            ' form counter.
            oform = PublicClass.PublicFun.FormCreate_AddFields(GlobalObject.SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(docFormXml), GlobalObject.FormCount, GlobalObject.Connection, "", "")
            ' Super users get full access. Other users get full access only when Get_FormRight
            ' returns "F"; otherwise the form opens in OK mode and allows only view and find.
            If PublicClass.PublicFun.Check_IsSuperUser(GlobalObject.SboApplication.Company.UserName, GlobalObject.Connection) = False Then
                '获取用户权限
                If PublicClass.PublicFun.Get_FormRight("SJ_BCPS", GlobalObject.SboApplication.Company.UserName, GlobalObject.Connection) = "F" Then
                    oform.SupportedModes = BoAutoFormMode.afm_All
                Else
                    oform.Mode = BoFormMode.fm_OK_MODE
                    oform.SupportedModes = BoAutoFormMode.afm_View
                    oform.SupportedModes += BoAutoFormMode.afm_Find
                End If
            Else
            End If
            ' Defaults are applied before the form is shown, so it opens on pane 1 with user, date
            ' and type already filled.
            Set_FormData(oform)
            oform.ReportType = "A026"
            oform.PaneLevel = 1
            oform.Visible = True
        End If
    End Sub
    ''' <summary>
    ''' Fills the defaults for a new document: the current user, today's date taken from Get_NowDate
    ''' over the connection, and type 'D'.
    ''' </summary>
    Private Sub Set_FormData(ByVal oForm As SAPbouiCOM.Form)
        Dim Str_Now As String = PublicClass.PublicFun.Get_NowDate(GlobalObject.Connection)
        Dim WLY_User As String
        WLY_User = GlobalObject.SboApplication.Company.UserName

        Dim oMatrix As SAPbouiCOM.Matrix

        oMatrix = oForm.Items.Item("Mat1").Specific
        oForm.Freeze(True)
        ' Menu_Add_MatrixRest runs first, and then the header values are written through
        ' Set_ItemValue_DBS against @SJ_BCPS with WL_XL.
        PublicClass.PublicFun.Menu_Add_MatrixRest("@SJ_BCPS", "Mat1", oForm)
        PublicClass.PublicFun.Set_ItemValue_DBS("U_User", oForm, WLY_User, "@SJ_BCPS", "WL_XL")
        PublicClass.PublicFun.Set_ItemValue_DBS("U_DocDate", oForm, Str_Now, "@SJ_BCPS", "WL_XL")
        PublicClass.PublicFun.Set_ItemValue_DBS("U_DocType", oForm, "D", "@SJ_BCPS", "WL_XL")
        ' The line columns and action buttons are re-enabled, because FormDataEvent and the
        ' unapprove handler may have locked them on the previous document.
        oMatrix.Columns.Item("ItemCode").Editable = True
        oMatrix.Columns.Item("Qty").Editable = True
        oMatrix.Columns.Item("WareCode").Editable = True
        oForm.Items.Item("AppDoc").Enabled = True
        oForm.Items.Item("ZCCreate").Enabled = True
        oForm.Items.Item("ProReceipt").Enabled = True

        oForm.Freeze(False)
    End Sub
End Class
End Namespace
