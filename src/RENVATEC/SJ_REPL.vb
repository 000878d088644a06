' Handles a plan for receiving goods in the SAP Business One client: header @SJ_REPL with lines
' @SJ_REPL1 shown in matrix Mat1, which can be posted into a Purchase Delivery Notes document
' through the DI API. ItemEvent is the hub: validation keeps line and header totals in step, and
' buttons assign date-based batch numbers, flag the document for printing, confirm it or post it.
' Both confirm and post finish by re-summing quantities back onto the referenced POR1 and
' @SJ_ORDR1 lines. Child forms opened from here are tracked in Form_ModuleHas and
' Module_FormModuleHas, which make the parent hand focus to an open child. MenuEvent and its
' helpers set defaults and menu states, and FormDataEvent locks or unlocks items from Status and
' PostType after each load; the hashing and Base64 helpers stand apart from this flow.
Imports System.Text
Imports System.Security.Cryptography
Namespace RENVATEC
Public Class SJ_REPL : Inherits BaseForm

    ''' <summary>
    ''' Runs for both phases of every UI event, and each branch tests BeforeAction itself. Most work
    ''' happens after the action. The exception is the check on item 1, which runs before the action
    ''' so that BubbleEvent False can cancel the save. Several branches reassign oForm to a newly
    ''' created child form, so any code after such an assignment works on the child, not on the form
    ''' that raised the event.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        Dim oMatrix As SAPbouiCOM.Matrix
        Dim oGrid As SAPbouiCOM.Grid
        Dim dtTemp As SAPbouiCOM.DataTable
        Dim oDataSrc_Line As SAPbouiCOM.DBDataSource
        Dim oDataSrc_Line2 As SAPbouiCOM.DBDataSource


        Dim StrSql As String = ""
        Dim RowVal() As DataRow

        ' Every event handled here reads Mat1 before the Select Case, so any form routed to this
        ' class needs an item with that UID or Items.Item fails at once.
        oForm = SboApplication.Forms.Item(FormUID)
        oMatrix = oForm.Items.Item("Mat1").Specific
        ' Form_ModuleHas maps a form's UID to the UID of a child form it opened, and
        ' Module_FormModuleHas holds the reverse pair; both are filled wherever a child is created
        ' below. While a child is registered, the parent's event is marked not to bubble and the
        ' child is brought to the front. The Select Case below still runs for the same event.
        If Form_ModuleHas.ContainsKey(pVal.FormUID) = True Then
            BubbleEvent = False
            SboApplication.Forms.Item(Form_ModuleHas(pVal.FormUID).ToString).Select()
        End If

        Select Case pVal.EventType
            Case SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK
                ' Opens the batch setup child for one matrix row. This happens only after a
                ' double-click on the Qty or PlQty cell of an existing row whose PlQty is not
                ' blank. The document must also be in OK mode, since the child is keyed by this
                ' document's DocEntry and the row's LineId.
                If pVal.ItemUID = "Mat1" And pVal.BeforeAction = False Then
                    oMatrix = oForm.Items.Item("Mat1").Specific
                    If oMatrix.VisualRowCount > 0 Then
                        If pVal.ColUID = "Qty" Or pVal.ColUID = "PlQty" Then
                            If pVal.Row > 0 And pVal.Row <= oMatrix.VisualRowCount Then
                                If Not Trim(oMatrix.Columns.Item("PlQty").Cells.Item(pVal.Row).Specific.String) = "" Then
                                    If Not oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                                        SboApplication.SetStatusBarMessage("请在确定模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                        Return
                                    End If
                                    Dim sqlstr As String
                                    Dim U_BaseEntry As String
                                    Dim U_BaseLine As String
                                    Dim U_ItemCode As String
                                    Dim U_ItemName As String
                                    Dim U_Qty As Double
                                    Dim K_CardCode As String
                                    Dim K_CardName As String

                                    Dim DocEntry As String
                                    Dim LineId As String

                                    U_BaseEntry = ""
                                    U_BaseLine = ""
                                    U_BaseEntry = Trim(oMatrix.Columns.Item("BaseEntry").Cells.Item(pVal.Row).Specific.string)
                                    U_BaseLine = Trim(oMatrix.Columns.Item("BaseLine").Cells.Item(pVal.Row).Specific.string)
                                    U_ItemCode = Trim(oMatrix.Columns.Item("ItemCode").Cells.Item(pVal.Row).Specific.string)
                                    U_ItemName = Trim(oMatrix.Columns.Item("ItemName").Cells.Item(pVal.Row).Specific.string)
                                    U_Qty = 0
                                    ' The quantity handed to the child is Qty when that is
                                    ' non-zero, otherwise PlQty. For example, Qty 5 with PlQty 8
                                    ' gives 5, and Qty 0 with PlQty 8 gives 8.
                                    If Trim(oMatrix.Columns.Item("Qty").Cells.Item(pVal.Row).Specific.String) <> 0 Then
                                        U_Qty = oMatrix.Columns.Item("Qty").Cells.Item(pVal.Row).Specific.string
                                    Else
                                        U_Qty = oMatrix.Columns.Item("PlQty").Cells.Item(pVal.Row).Specific.string
                                    End If

                                    K_CardCode = Trim(oForm.Items.Item("CardCode").Specific.string)
                                    K_CardName = Trim(oForm.Items.Item("CardName").Specific.string)

                                    DocEntry = Trim(oForm.Items.Item("DocEntry").Specific.string)
                                    LineId = Trim(oMatrix.Columns.Item("LineId").Cells.Item(pVal.Row).Specific.string)

                                    ' Looks for an @SJ_REBA record tied to this exact plan line
                                    ' through U_ChkPDoc and U_ChkPLine. Only the first returned
                                    ' row is used, so the lookup expects at most one record per
                                    ' DocEntry/LineId pair.
                                    sqlstr = " select DocNum from [@SJ_REBA] where U_ChkPDoc = '" & SqlText(DocEntry) & "' and U_ChkPLine = '" & SqlText(LineId) & "' "
                                    RowVal = PublicClass.PublicFun.Get_DataRow(sqlstr, Connection, "")
                                    If RowVal.Length > 0 Then
                                        ' An existing record is opened by the value in the first
                                        ' column of the first row (DocNum), passed with the key
                                        ' name DocNum, so repeated double-clicks reopen the same
                                        ' batch record instead of creating another. The child is
                                        ' registered in both maps so that this parent redirects
                                        ' focus to it.
                                        oForm = PublicClass.PublicFun.FormCreate_Mgs(SboApplication, System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("RENVATEC.收货计划批次设定.xml"), RowVal(0).Item(0), FormCount, "", "DocNum")
                                        Form_ModuleHas.Add(pVal.FormUID, oForm.UniqueID)
                                        Module_FormModuleHas.Add(oForm.UniqueID, pVal.FormUID)
                                        oForm.ReportType = "A001"
                                        oForm.Visible = True
                                    Else
                                        ' When no record exists yet, a blank child is created and
                                        ' row 0 of its header source is prefilled. The values are
                                        ' the item, the link back to this plan line, the line's
                                        ' base entry and base line, the business partner and the
                                        ' chosen quantity. Freeze stops repainting during the many
                                        ' SetValue calls and is released before the form is shown.
                                        oForm = PublicClass.PublicFun.FormCreate(SboApplication, System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("RENVATEC.收货计划批次设定.xml"), FormCount, "")
                                        Form_ModuleHas.Add(pVal.FormUID, oForm.UniqueID)
                                        Module_FormModuleHas.Add(oForm.UniqueID, pVal.FormUID)
                                        oForm.Freeze(True)
                                        oForm.ReportType = "A001"
                                        oDataSrc_Line = oForm.DataSources.DBDataSources.Item("@SJ_REBA")
                                        oDataSrc_Line2 = oForm.DataSources.DBDataSources.Item("@SJ_REBA1")
                                        oDataSrc_Line.SetValue("U_ItemCode", 0, U_ItemCode)
                                        oDataSrc_Line.SetValue("U_ItemName", 0, U_ItemName)
                                        oDataSrc_Line.SetValue("U_ChkPDoc", 0, DocEntry)
                                        oDataSrc_Line.SetValue("U_ChkPLine", 0, LineId)
                                        oDataSrc_Line.SetValue("U_PODoc", 0, U_BaseEntry)
                                        oDataSrc_Line.SetValue("U_POLine", 0, U_BaseLine)
                                        oDataSrc_Line.SetValue("U_CardName", 0, K_CardName)
                                        oDataSrc_Line.SetValue("U_CardCode", 0, K_CardCode)
                                        oDataSrc_Line.SetValue("U_Qty", 0, CStr(U_Qty))

                                        ' The date comes from Get_NowDate over the database
                                        ' Connection; the user is the name logged on in the UI.
                                        ' Both are written into the child's @SJ_REBA source
                                        ' through Set_ItemValue_DBS.
                                        Dim DateNow As String = PublicClass.PublicFun.Get_NowDate(Connection)  '得到系统时间
                                        Dim UserNo As String = SboApplication.Company.UserName
                                        Call PublicClass.PublicFun.Set_ItemValue_DBS("U_Date", oForm, DateNow, "@SJ_REBA", "WL_XL")
                                        Call PublicClass.PublicFun.Set_ItemValue_DBS("U_User", oForm, UserNo, "@SJ_REBA", "WL_XL")

                                        oMatrix = oForm.Items.Item("Mat1").Specific
                                        ' The matrix and the line source are cleared so the child
                                        ' starts with exactly the rows added next. One line
                                        ' carrying the quantity goes in at index 0, then an empty
                                        ' record is appended at Size, which is 1 at that point, so
                                        ' it lands at index 1. LoadFromDataSource then shows both
                                        ' rows.
                                        oMatrix.Clear()
                                        oDataSrc_Line2.Clear()


                                        For i As Integer = 0 To 0
                                            oDataSrc_Line2.InsertRecord(i)
                                            oDataSrc_Line2.SetValue("U_Qty", i, CStr(U_Qty))

                                        Next
                                        oDataSrc_Line2.InsertRecord(oDataSrc_Line2.Size)
                                        oMatrix.LoadFromDataSource()
                                        oForm.Freeze(False)
                                        oForm.Visible = True
                                    End If
                                End If
                            End If
                        End If
                    End If

                End If
            Case SAPbouiCOM.BoEventTypes.et_VALIDATE
                If pVal.BeforeAction = False And pVal.ItemChanged = True Then
                    If pVal.ItemUID = "Mat1" Then
                        ' Recomputes the edited row, then re-sums all visible rows into the
                        ' header. Example: row 1 with Qty 3, Price 10 and PriceAfVAT 11.3 gives
                        ' LineTotal 30 and DocTotalAT 33.9. With row 2 at 20 and 22.6, DocTotal
                        ' becomes 50 and TotalAT 56.5. Only a change to Qty triggers this, so
                        ' editing a price alone leaves all totals as they were.
                        If pVal.ColUID = "Qty" Then
                            Dim DocTotal As Double = 0
                            Dim TotalAT As Double = 0
                            oMatrix = oForm.Items.Item("Mat1").Specific
                            oDataSrc_Line = oForm.DataSources.DBDataSources.Item("@SJ_REPL1")

                            ' Cell texts are multiplied through late binding, so VB converts each
                            ' to a number, and the product is written back into the cell as text.
                            oMatrix.Columns.Item("LineTotal").Cells.Item(pVal.Row).Specific.string = oMatrix.Columns.Item("Qty").Cells.Item(pVal.Row).Specific.String * oMatrix.Columns.Item("Price").Cells.Item(pVal.Row).Specific.String
                            oMatrix.Columns.Item("DocTotalAT").Cells.Item(pVal.Row).Specific.string = oMatrix.Columns.Item("Qty").Cells.Item(pVal.Row).Specific.String * oMatrix.Columns.Item("PriceAfVAT").Cells.Item(pVal.Row).Specific.String
                            '更新总金额
                            For i = 1 To oMatrix.VisualRowCount
                                DocTotal += oMatrix.Columns.Item("LineTotal").Cells.Item(i).Specific.String
                                TotalAT += oMatrix.Columns.Item("DocTotalAT").Cells.Item(i).Specific.String
                            Next
                            oForm.Items.Item("DocTotal").Specific.string = DocTotal
                            oForm.Items.Item("TotalAT").Specific.string = TotalAT
                        End If
                    End If
                End If
            Case SAPbouiCOM.BoEventTypes.et_CLICK
                If pVal.BeforeAction = False Then
                    If pVal.ItemUID = "DataLoad" Then
                        ' Loading lines from the selection child is allowed only on a document in
                        ' add mode that already has a business partner code. That code is copied
                        ' into the child's CardCode field before the child is shown, and it is the
                        ' only value this branch passes to the child.
                        If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                            PublicClass.PublicFun.Set_StatusBarMessage(SboApplication, SBOLanguage, "请在添加模式下操作!", "", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            Return
                        End If
                        Dim CardCode As String = oForm.Items.Item("CardCode").Specific.string
                        If CardCode = "" Then
                            SboApplication.SetStatusBarMessage("请选择供应商!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            oForm.Freeze(False)
                            Exit Sub
                        End If
                        ' From here on oForm is the child. Registering it in both maps makes
                        ' further events on the parent redirect focus to it while the entry stays
                        ' in Form_ModuleHas.
                        oForm = PublicClass.PublicFun.FormCreate(SboApplication, System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("RENVATEC.选择采购订单.xml"), FormCount, "")
                        Form_ModuleHas.Add(pVal.FormUID, oForm.UniqueID)
                        Module_FormModuleHas.Add(oForm.UniqueID, pVal.FormUID)
                        ' Both status messages are set synchronously around showing the child, so
                        ' the second replaces the first almost at once.
                        SboApplication.SetStatusBarMessage("正在加载数据，请稍后...！", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        oForm.Items.Item("CardCode").Specific.string = CardCode
                        oForm.Visible = True
                        SboApplication.SetStatusBarMessage("数据加载完成！", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                    ElseIf pVal.ItemUID = "F1" Then
                        ' F1 and F2 switch panes. Pane 2 shows a grid of the batches recorded for
                        ' this document, queried fresh on every click of F2.
                        oForm.PaneLevel = 1
                    ElseIf pVal.ItemUID = "F2" Then
                        oForm.Freeze(True)
                        oForm.PaneLevel = 2
                        ' Joins SJ_BatchSelect rows of DocType SJ_REPL to this document's lines on
                        ' DocEntry and LineId, taking WhsName from OWHS and ItemName and U_ItemGG
                        ' from OITM. The WHERE on t2.DocEntry drops batch rows that have no
                        ' matching line, so the left join to @SJ_REPL1 acts like an inner join.
                        ' The column aliases become the grid's column titles.
                        Dim SelectSql As String = "select  t2.U_BaseEntry 采购订单,t2.U_BaseLine 采购单行号, t1.ItemCode 物料编号,t4.ItemName 物料名称,t4.U_ItemGG 规格型号,
                                    t1.DistNumber 批次 ,t1.Quantity 数量,t2.U_WhsCode 仓库代码,t3.WhsName 仓库名称
                                from SJ_BatchSelect t1 left join [@SJ_REPL1] t2 on t1.DocEntry =t2.DocEntry and t1.LineId = t2.LineId 
                                left join OWHS t3 on t3.WhsCode =t2.U_WhsCode 
								    left join OITM t4 on t1.ItemCode=t4.ItemCode 
                                where t1.DocType='SJ_REPL' and t2.DocEntry='" & SqlText(oForm.Items.Item("DocEntry").Specific.string) & "'
                                order by t2.LineId,t2.U_ItemCode,t1.DistNumber " & vbLf
                        Dim GridRows() As DataRow
                        ' The query runs twice. Get_DataRow decides whether any row exists, and
                        ' ExecuteQuery then fills the form's DataTable so the grid can bind to it.
                        GridRows = PublicClass.PublicFun.Get_DataRow(SelectSql, Connection, "")
                        If GridRows.Length > 0 Then
                            oForm.Freeze(True)
                            oGrid = oForm.Items.Item("Grid").Specific
                            dtTemp = oForm.DataSources.DataTables.Item("DataTable")
                            ' ExecuteQuery targets DataTables index 0 while the grid binds the
                            ' table named DataTable. The form definition must therefore list that
                            ' table first for the grid to show these results.
                            oForm.DataSources.DataTables.Item(0).ExecuteQuery(SelectSql)
                            oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            ' Link arrows are attached to grid columns by their alias names, so
                            ' renaming either alias in the query requires the same change on these
                            ' two lines.
                            CObj(oGrid.Columns.Item("采购订单")).LinkedObjectType = "22"
                            CObj(oGrid.Columns.Item("物料编号")).LinkedObjectType = "4"
                            For i As Integer = 0 To oGrid.Columns.Count - 1
                                oGrid.Columns.Item(i).TitleObject.Sortable = True
                            Next
                            oForm.Freeze(False)
                        Else
                            ' With no rows the grid is still bound and then cleared, so results
                            ' from an earlier click do not stay on screen.
                            SboApplication.SetStatusBarMessage("无查询数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            oGrid = oForm.Items.Item("Grid").Specific
                            oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            oGrid.DataTable.Clear()
                        End If
                        oForm.Freeze(False)
                    ElseIf pVal.ItemUID = "CreBNum" Then
                        ' Gives every visible matrix row a batch number: today's date as yyyymmdd
                        ' (style 112) followed by a three-digit suffix. The suffix continues from
                        ' the highest one used today on other documents' lines. Example: if that
                        ' highest batch ends in 007, Num is 1007, and three rows receive suffixes
                        ' 008, 009 and 010 after the date.
                        Dim strAct As String = ""
                        If oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then strAct = "Add"
                        oForm.Freeze(True)
                        Try
                            Dim BatchSql As String
                            ' The max has no GROUP BY, so SQL Server returns one row even when
                            ' nothing matches. In that case max is NULL, Isnull yields 0, Num is
                            ' 1000 and numbering starts at 001. This document's own lines are
                            ' excluded, so regenerating reuses its earlier suffixes rather than
                            ' continuing past them.
                            BatchSql = "select  convert(nvarchar(10),getdate() ,112) Batch, Isnull(Right(max(U_Batch),3),0)+1000 Num 
                                from [@SJ_REPL1]  where left(U_Batch,8) =  convert(nvarchar(10),getdate() ,112)
                                  and DocEntry <> '" & SqlText(oForm.Items.Item("DocEntry").Specific.string) & "'"
                            RecordSet = PublicClass.PublicFun.Get_DataRow(BatchSql, Connection, "")
                            oMatrix = oForm.Items.Item("Mat1").Specific
                            If RecordSet.Length > 0 Then
                                Dim BatchSeq As Integer = RecordSet(0).Item("Num")
                                For i1 = 1 To oMatrix.VisualRowCount
                                    ' Right(BatchSeq, 3) keeps the last three digits of the
                                    ' counter, so 1008 gives 008. Past 999 batches in a day the
                                    ' counter reaches 2000, which gives 000, and suffixes repeat.
                                    BatchSeq = BatchSeq + 1
                                    oMatrix.Columns.Item("BATCH").Cells.Item(i1).Specific.string = RecordSet(0).Item("Batch") + Right(BatchSeq, 3)
                                Next
                            ElseIf RecordSet.Length = 0 Then
                                ' The date is queried again for each row here, and numbering
                                ' starts at 001 just as in the one-row case.
                                Dim BatchSeq As Integer = 1000
                                For i1 = 1 To oMatrix.VisualRowCount
                                    BatchSeq = BatchSeq + 1
                                    BatchSql = "select  convert(nvarchar(10),getdate() ,112) BATCH"
                                    RecordSet = PublicClass.PublicFun.Get_DataRow(BatchSql, Connection, "")
                                    oMatrix.Columns.Item("BATCH").Cells.Item(i1).Specific.string = RecordSet(0).Item("Batch") + Right(BatchSeq, 3)
                                Next
                            End If
                            ' Writing the cells moves a saved document from OK to update mode, so
                            ' clicking item 1 saves the new batches at once. A document that was
                            ' in add mode when the click arrived is left for the user to add.
                            If strAct <> "Add" Then
                                If oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE Then
                                    oForm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                End If
                            End If
                        Catch ex As Exception
                            ' On failure the form keeps its mode, so unsaved edits stay
                            ' visible.
                            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                        Finally
                            oForm.Freeze(False)
                        End Try
                    ElseIf pVal.ItemUID = "CreScan" Then
                        ' Requires a saved document and a printer chosen in Wprint. The header row
                        ' is then changed directly in the database, with U_ISDY set to N and
                        ' U_Wprint set to the chosen printer. Because this bypasses the form's
                        ' data source, the fields on screen keep their old values until the record
                        ' is read again.
                        If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                            SboApplication.SetStatusBarMessage("请在确定模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            BubbleEvent = False
                            Exit Sub
                        End If
                        Dim DocEntry As String = ""
                        Dim UpdateSql As String = ""
                        If Trim(oForm.Items.Item("Wprint").Specific.String) = "" Then
                            SboApplication.SetStatusBarMessage("请您先选择打印机在操作！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        End If

                        DocEntry = oForm.Items.Item("DocEntry").Specific.string
                        UpdateSql = "update [@SJ_REPL] Set U_ISDY = 'N',U_Wprint= '" & SqlText(Trim(oForm.Items.Item("Wprint").Specific.String)) & "' WHERE DocEntry ='" & SqlText(DocEntry) & "'"
                        ' Get_DataRow carries UPDATE statements as well as queries here; the
                        ' returned array is not read afterwards.
                        Dim Rowsl() As DataRow = PublicClass.PublicFun.Get_DataRow(UpdateSql, Connection, "")
                        SboApplication.ActivateMenuItem(1304)
                        SboApplication.MessageBox("发送成功，正在打印标签...请稍等!", 1, "Ok", "", "")

                    ElseIf pVal.ItemUID = "DataPostOK" Then
                        Dim UserId As String = ""
                        UserId = SboApplication.Company.UserName
                        ' Confirmation needs a saved document and refuses one whose PostType is
                        ' already A. Order matters here. The header is set to PostType A and
                        ' Status C first, and only then do the two rollups sum planned quantities
                        ' over plans with PostType A. Because that filter reads the value just
                        ' written, swapping the steps would leave this plan out of its own totals.
                        If Not oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                            SboApplication.SetStatusBarMessage("请在确定模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            BubbleEvent = False
                            Exit Sub
                        End If
                        If oForm.Items.Item("PostType").Specific.selected.value = "A" Then
                            SboApplication.SetStatusBarMessage("已确认,不能重复执行此操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            BubbleEvent = False
                            oForm.Freeze(False)
                            Exit Sub
                        End If

                        StrSql = "update[@SJ_REPL] set  U_PostType='A',U_Status='C' where DocEntry= '" & SqlText(Trim(oForm.Items.Item("DocEntry").Specific.String)) & "'"
                        RowVal = PublicClass.PublicFun.Get_DataRow(StrSql, Connection, "")
                        StrSql = "update t1 set t1.U_DelReqQty = isnull(t2.U_Qty,0)  
			                                        from POR1 t1  
					                                                                           Right join 
						                                    (select t2.Doc,Isnull(t3.U_Qty,0) U_Qty from
								                                     (select cast(t1.U_BaseEntry as nvarchar(30)) + '*' + cast(t1.U_BaseLine as nvarchar(30))  Doc
								                                     from [@SJ_REPL1] t1 left  join [@SJ_REPL] t2  on t1.DocEntry = t2.DocEntry   
								                                     where t1.DocEntry = '" & SqlText(Trim(oForm.Items.Item("DocEntry").Specific.String)) & "' 
								                                     and t1.U_BaseEntry is not null   
								                                     and t1.U_BaseLine is not null) t2
							                                    left join 
								                                    (select cast(t1.U_BaseEntry as nvarchar(30)) + '*' + cast(t1.U_BaseLine as nvarchar(30))  Doc
								                                      ,sum(isnull(t1.U_PlQty,0)) U_Qty 
								                                      from [@SJ_REPL1] t1 left  join [@SJ_REPL] t2  on t1.DocEntry = t2.DocEntry   
								                                      where t2.U_PostType = 'A'
								                                      and t1.U_BaseEntry is not null   
								                                      and t1.U_BaseLine is not null
								                                      group by cast(t1.U_BaseEntry as nvarchar(30)) + '*' + cast(t1.U_BaseLine as nvarchar(30)))  t3
							                                    on  t2.Doc = t3.Doc) t2
				                                    on cast(t1.DocEntry  as nvarchar(30)) + '*' + cast(t1.LineNum  as nvarchar(30)) = t2.Doc "
                        RowVal = PublicClass.PublicFun.Get_DataRow(StrSql, Connection, "")
                        ' Sets U_OKQty on @SJ_ORDR1 lines keyed by U_DHEntry*U_DHLine against
                        ' DocEntry*LineId. As for U_DelReqQty above, the sum counts U_PlQty from
                        ' plans with U_PostType 'A' only, this plan included.
                        StrSql = "update t1 set t1.U_OKQty = isnull(t2.U_Qty,0)  
			                            from [@SJ_ORDR1] t1  
					                                                               Right join 
						                        (select t2.Doc,Isnull(t3.U_Qty,0) U_Qty from
								                         (select cast(t1.U_DHEntry as nvarchar(30)) + '*' + cast(t1.U_DHLine as nvarchar(30))  Doc
								                         from [@SJ_REPL1] t1 left  join [@SJ_REPL] t2  on t1.DocEntry = t2.DocEntry   
								                         where t1.DocEntry =  '" & SqlText(Trim(oForm.Items.Item("DocEntry").Specific.String)) & "' 
								                         and t1.U_DHEntry is not null   
								                         and t1.U_DHLine is not null) t2
							                        left join 
								                        (select cast(t1.U_DHEntry as nvarchar(30)) + '*' + cast(t1.U_DHLine as nvarchar(30))  Doc
								                          ,sum(isnull(t1.U_PlQty,0)) U_Qty 
								                          from [@SJ_REPL1] t1 left  join [@SJ_REPL] t2  on t1.DocEntry = t2.DocEntry   
								                          where t2.U_PostType = 'A'
								                          and t1.U_DHEntry is not null   
								                          and t1.U_DHLine is not null
								                          group by cast(t1.U_DHEntry as nvarchar(30)) + '*' + cast(t1.U_DHLine as nvarchar(30)))  t3
							                        on  t2.Doc = t3.Doc) t2
				                        on cast(t1.DocEntry  as nvarchar(30)) + '*' + cast(t1.LineId  as nvarchar(30)) = t2.Doc "
                        RowVal = PublicClass.PublicFun.Get_DataRow(StrSql, Connection, "")
                        SboApplication.MessageBox("确认成功！", 1, "Ok", "", "")
                        SboApplication.ActivateMenuItem("1304")
                        BubbleEvent = False
                        Exit Sub

                    ElseIf pVal.ItemUID = "DataPostIN" Then

                        Dim UserId As String = ""
                        UserId = SboApplication.Company.UserName
                        ' Posting needs a saved document whose PostType is neither A nor D. It
                        ' builds one delivery-notes document from all lines whose U_Status is not
                        ' C, then marks the plan and rebuilds the rollups. Nothing in the plan
                        ' tables or in POR1 is written by this branch unless the DI Add succeeds.
                        If Not oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                            SboApplication.SetStatusBarMessage("请在确定模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            BubbleEvent = False
                            Exit Sub
                        End If
                        If oForm.Items.Item("PostType").Specific.selected.value = "A" Or oForm.Items.Item("PostType").Specific.selected.value = "D" Then
                            SboApplication.SetStatusBarMessage("收货计划已发送仓库，或者已取消,不能重复执行此操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            BubbleEvent = False
                            oForm.Freeze(False)
                            Exit Sub
                        End If

                        ' SetCompany(True, ...) runs before the DI business object is requested.
                        ' SboCompany is disconnected only on the path where Add has succeeded.
                        PublicClass.PublicFun.SetCompany(True, SboApplication, SboCompany)
                        Dim oDocument As SAPbobsCOM.Documents = SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oPurchaseDeliveryNotes)
                        Dim BatchSql As String
                        ' Fields are read back through the Chinese aliases built here, and the
                        ' loop below looks columns up by those same aliases, so an alias must
                        ' never change on one side only.
                        StrSql = "select t0.DocEntry As 收货通知单号,"
                        StrSql += "t0.U_Knd As 单据类型,"
                        StrSql += "isnull(t0.U_ASN,'') As 单据编号,"
                        StrSql += "t0.U_CardCode As 供应商代码,"
                        StrSql += "t0.U_PostType As 发送类型,"
                        StrSql += "t0.U_DueDate As 到货日期,"
                        StrSql += "t0.U_Inwhs As 到货仓库,"
                        StrSql += "t0.U_LISTCODE As 运单号,"
                        StrSql += "t0.U_INVOICE As 发票号码,"
                        StrSql += "(select U_name from OUSR where USER_CODE=t0.U_User) As 制单人,"
                        StrSql += "t0.U_Remark as 订单备注,"
                        StrSql += "t1.LineID As 收货通知单明细行号,"
                        StrSql += "t1.U_WhsName As 仓库名称,"
                        StrSql += "t1.U_WhsCode As 仓库编号,"
                        StrSql += "t1.U_BaseEntry As 采购订单单号,"
                        StrSql += "t1.U_BaseLine As 采购订单行号,"
                        StrSql += "t1.U_BaseType As SAP来源类型,"
                        StrSql += "t1.U_ItemPP As 品牌,"
                        StrSql += "t1.U_ItemName As 物料名称,"
                        StrSql += "t1.U_ItemCode As 物料编号,"
                        StrSql += "t1.U_ItemXH As 型号,"
                        StrSql += "t1.U_ItemGG As 规格,"
                        StrSql += "t1.U_UNIT as 单位名称,"
                        StrSql += "t1.U_BATCH As 库存批号,"
                        StrSql += "t1.U_Qty As 进货数量,"
                        StrSql += "t1.U_Price As 进货单价,"
                        StrSql += "t1.U_KHMC As 锁定出货客户,"
                        StrSql += "t1.U_KHBH As 锁货客户编号,"
                        StrSql += " t1.U_Remark As 明细行备注"
                        StrSql += " from [@SJ_REPL] t0 left join [@SJ_REPL1] t1 On t0.DocEntry=t1.DocEntry  
                                where t1.U_Status<>'C' and t0.DocEntry= '" & SqlText(Trim(oForm.Items.Item("DocEntry").Specific.String)) & "'"
                        RowVal = PublicClass.PublicFun.Get_DataRow(StrSql, Connection, "")
                        ' Header values come from the first row, so at least one line with a
                        ' status other than C must exist. The document date is the plan's
                        ' U_DueDate, and NumAtCard is its U_ASN, which is blank when null.
                        oDocument.CardCode = RowVal(0).Item("供应商代码")
                        oDocument.DocDate = RowVal(0).Item("到货日期")
                        oDocument.NumAtCard = RowVal(0).Item("单据编号")
                        ' Each plan line becomes one DI line based on its stored entry and line,
                        ' carrying the plan's quantity and warehouse. User fields point back to
                        ' the plan: U_BaseEntry and U_BaseNum both receive the plan's DocEntry,
                        ' U_BaseLine its LineId, and U_BaseType the text SJ_REPL.
                        For i As Integer = 0 To RowVal.Length - 1
                            oDocument.Lines.BaseEntry = RowVal(i).Item("采购订单单号")
                            oDocument.Lines.BaseLine = RowVal(i).Item("采购订单行号")
                            oDocument.Lines.BaseType = "22"
                            oDocument.Lines.Quantity = RowVal(i).Item("进货数量")
                            oDocument.Lines.WarehouseCode = RowVal(i).Item("仓库编号")
                            oDocument.Lines.UserFields.Fields.Item("U_BaseEntry").Value = RowVal(i).Item("收货通知单号").ToString
                            oDocument.Lines.UserFields.Fields.Item("U_BaseLine").Value = RowVal(i).Item("收货通知单明细行号").ToString
                            oDocument.Lines.UserFields.Fields.Item("U_BaseNum").Value = RowVal(i).Item("收货通知单号").ToString
                            oDocument.Lines.UserFields.Fields.Item("U_BaseType").Value = "SJ_REPL"
                            ' Batches come from SJ_BatchSelect for this plan line. Each one is
                            ' written to the current batch entry and followed by BatchNumbers.Add,
                            ' and Lines.Add after the loop moves on to the next line. This follows
                            ' the DI pattern of filling the current entry before adding. Batch
                            ' totals are not compared with the line quantity here.
                            BatchSql = " select DistNumber,t1.Quantity from SJ_BatchSelect t1 where DocType='SJ_REPL' and  DocEntry = '" & SqlText(Trim(oForm.Items.Item("DocEntry").Specific.String)) & "'  and LineId = '" & SqlText(Trim(RowVal(i).Item("收货通知单明细行号").ToString)) & "' "
                            Dim BatchVal() As DataRow = PublicClass.PublicFun.Get_DataRow(BatchSql, Connection, "")
                            If BatchVal.Length > 0 Then
                                For J As Integer = 0 To BatchVal.Length - 1
                                    ' The admission date is the client clock at posting time, not
                                    ' any date stored on the plan.
                                    oDocument.Lines.BatchNumbers.AddmisionDate = Now
                                    oDocument.Lines.BatchNumbers.BatchNumber = BatchVal(J).Item("DistNumber")
                                    oDocument.Lines.BatchNumbers.Quantity = BatchVal(J).Item("Quantity")
                                    oDocument.Lines.BatchNumbers.Add()
                                Next
                            End If
                            oDocument.Lines.Add()
                        Next

                        ' On failure the DI error text is shown and the method returns before any
                        ' plan table is touched, so the user can correct the data and click again.
                        If oDocument.Add() <> 0 Then
                            Dim lErrCode As Integer
                            Dim sErrMsg As String = ""
                            SboCompany.GetLastError(lErrCode, sErrMsg)
                            SboApplication.MessageBox("添加采购收货单 失败!  " & sErrMsg, 1, "Ok", "", "")
                            Exit Sub
                        Else
                            If SboCompany.Connected = True Then
                                Dim sCode As String = ""
                                ' GetNewObjectCode returns the key of the document just added. It
                                ' is stored in the header's U_ASN, and every line not already at C
                                ' moves to status P.
                                SboCompany.GetNewObjectCode(sCode)
                                SboCompany.Disconnect()
                                StrSql = "update [@SJ_REPL] set  U_PostType='A',U_Status='C',U_ASN='" & sCode & "' where DocEntry= '" & SqlText(Trim(oForm.Items.Item("DocEntry").Specific.String)) & "'"
                                RowVal = PublicClass.PublicFun.Get_DataRow(StrSql, Connection, "")
                                ' Lines are set to P before the rollups run. The rollups exclude
                                ' only C, so lines now at P are still counted.
                                StrSql = "update [@SJ_REPL1] set U_Status='P' where U_Status<>'C' and DocEntry= '" & SqlText(Trim(oForm.Items.Item("DocEntry").Specific.String)) & "'"
                                RowVal = PublicClass.PublicFun.Get_DataRow(StrSql, Connection, "")
                                ' Uses the same key scheme as the confirmation rollup, but sums
                                ' U_Qty instead of U_PlQty and leaves out lines at C. Both actions
                                ' write U_DelReqQty, so its value reflects whichever of the two
                                ' last ran for any plan that references that PO line.
                                StrSql = "update t1 set t1.U_DelReqQty = isnull(t2.U_Qty,0)  
			                                        from POR1 t1  
					                                                                           Right join 
						                                    (select t2.Doc,Isnull(t3.U_Qty,0) U_Qty from
								                                     (select cast(t1.U_BaseEntry as nvarchar(30)) + '*' + cast(t1.U_BaseLine as nvarchar(30))  Doc
								                                     from [@SJ_REPL1] t1 left  join [@SJ_REPL] t2  on t1.DocEntry = t2.DocEntry   
								                                     where t1.DocEntry = '" & SqlText(Trim(oForm.Items.Item("DocEntry").Specific.String)) & "' 
								                                     and t1.U_BaseEntry is not null   and t1.U_Status<>'C' 
								                                     and t1.U_BaseLine is not null) t2
							                                    left join 
								                                    (select cast(t1.U_BaseEntry as nvarchar(30)) + '*' + cast(t1.U_BaseLine as nvarchar(30))  Doc
								                                      ,sum(isnull(t1.U_Qty,0)) U_Qty 
								                                      from [@SJ_REPL1] t1 left  join [@SJ_REPL] t2  on t1.DocEntry = t2.DocEntry   
								                                      where t2.U_PostType = 'A' and t1.U_Status<>'C'
								                                      and t1.U_BaseEntry is not null   
								                                      and t1.U_BaseLine is not null
								                                      group by cast(t1.U_BaseEntry as nvarchar(30)) + '*' + cast(t1.U_BaseLine as nvarchar(30)))  t3
							                                    on  t2.Doc = t3.Doc) t2
				                                    on cast(t1.DocEntry  as nvarchar(30)) + '*' + cast(t1.LineNum  as nvarchar(30)) = t2.Doc "
                                RowVal = PublicClass.PublicFun.Get_DataRow(StrSql, Connection, "")
                                ' Same rebuild for @SJ_ORDR1.U_OKQty, with the U_PostType 'A' and
                                ' non-'C' filters.
                                StrSql = "update t1 set t1.U_OKQty = isnull(t2.U_Qty,0)  
			                            from [@SJ_ORDR1] t1  
					                                                               Right join 
						                        (select t2.Doc,Isnull(t3.U_Qty,0) U_Qty from
								                         (select cast(t1.U_DHEntry as nvarchar(30)) + '*' + cast(t1.U_DHLine as nvarchar(30))  Doc
								                         from [@SJ_REPL1] t1 left  join [@SJ_REPL] t2  on t1.DocEntry = t2.DocEntry   
								                         where t1.DocEntry =  '" & SqlText(Trim(oForm.Items.Item("DocEntry").Specific.String)) & "' 
								                         and t1.U_DHEntry is not null    and t1.U_Status<>'C'
								                         and t1.U_DHLine is not null) t2
							                        left join 
								                        (select cast(t1.U_DHEntry as nvarchar(30)) + '*' + cast(t1.U_DHLine as nvarchar(30))  Doc
								                          ,sum(isnull(t1.U_Qty,0)) U_Qty 
								                          from [@SJ_REPL1] t1 left  join [@SJ_REPL] t2  on t1.DocEntry = t2.DocEntry   
								                          where t2.U_PostType = 'A'  and t1.U_Status<>'C'
								                          and t1.U_DHEntry is not null   
								                          and t1.U_DHLine is not null
								                          group by cast(t1.U_DHEntry as nvarchar(30)) + '*' + cast(t1.U_DHLine as nvarchar(30)))  t3
							                        on  t2.Doc = t3.Doc) t2
				                        on cast(t1.DocEntry  as nvarchar(30)) + '*' + cast(t1.LineId  as nvarchar(30)) = t2.Doc "
                                RowVal = PublicClass.PublicFun.Get_DataRow(StrSql, Connection, "")
                                SboApplication.MessageBox("SAP一键收货成功！", 1, "Ok", "", "")
                                SboApplication.ActivateMenuItem("1304")
                                BubbleEvent = False
                                Exit Sub
                            End If
                            ' This point is reached only when Connected is False after a
                            ' successful Add, because the connected branch ends in Exit Sub. In
                            ' that case the plan tables and rollups are left unchanged.
                            SboCompany = Nothing
                            GC.Collect()
                        End If
                    End If
                Else
                    ' Runs before the form's own add or update. Rows are first passed through
                    ' Menu_Del_MatErrRow with U_ItemCode as the column argument. The save is then
                    ' cancelled if the matrix is empty or holds a single row without an item code.
                    ' Freeze is released on every exit path of this block.
                    If pVal.ItemUID = "1" And (oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Or oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE) Then
                        oForm.Freeze(True)
                        PublicClass.PublicFun.Menu_Del_MatErrRow("Mat1", "@SJ_REPL1", oForm, "U_ItemCode", "", "", "")
                        oMatrix = oForm.Items.Item("Mat1").Specific
                        If oMatrix.VisualRowCount = 1 And oMatrix.Columns.Item("ItemCode").Cells.Item(1).Specific.string = "" Then
                            SboApplication.SetStatusBarMessage("请选择物料编号!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            oForm.Freeze(False)
                            Exit Sub
                        End If
                        If oMatrix.VisualRowCount = 0 Then
                            SboApplication.SetStatusBarMessage("不允许添加空数据!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            oForm.Freeze(False)
                            Exit Sub
                        End If

                        oForm.Freeze(False)

                    End If
                End If

            Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                If pVal.BeforeAction = False Then
                    If pVal.ItemUID = "CardCode" Then
                        Try
                            ' Any exception from reading the chosen value is swallowed, so the
                            ' name and currency lookups below still run on whatever code the field
                            ' then holds.
                            oForm.Items.Item(pVal.ItemUID).Specific.String = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CardCode", 0)
                            BubbleEvent = False
                        Catch ex As Exception

                        End Try
                        ' The name and currency are refreshed from the code now in the field. If
                        ' the currency query returns no row, CurrCode and CUR keep their earlier
                        ' values.
                        oForm.Items.Item("CardName").Specific.string = PublicClass.PublicFun.Get_CardName(oForm.Items.Item("CardCode").Specific.string, Connection)
                        Dim CurrSql As String
                        CurrSql = "select CurrCode,CurrName from OCRD t0 left join OCRN t1 on t0.Currency=t1.CurrCode " & _
                                 " where CardCode= '" & SqlText(oForm.Items.Item("CardCode").Specific.string) & "' "
                        RowVal = PublicClass.PublicFun.Get_DataRow(CurrSql, Connection, "")
                        If RowVal.Length > 0 Then
                            oForm.Items.Item("CurrCode").Specific.string = RowVal(0).Item("CurrCode")
                            oForm.Items.Item("CUR").Specific.string = RowVal(0).Item("CurrName")
                        End If
                        BubbleEvent = False
                    End If
                    If pVal.ItemUID = "Mat1" Then
                        If pVal.ColUID = "ItemCode" Then
                            If pVal.BeforeAction = False Then
                                oMatrix = oForm.Items.Item(pVal.ItemUID).Specific
                                Try
                                    ' ItemName and ItemCode are read in separate Try blocks, so a
                                    ' failure in the first does not stop the second.
                                    oMatrix.Columns.Item("ItemName").Cells.Item(pVal.Row).Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "ItemName", 0)
                                    BubbleEvent = False
                                Catch ex As Exception
                                End Try
                                Try
                                    oMatrix.Columns.Item("ItemCode").Cells.Item(pVal.Row).Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "ItemCode", 0)
                                    ' Four OITM fields are copied into the row. The whole block
                                    ' shares one Try, so if any step fails, including a missing
                                    ' OITM row, the remaining cells keep their old values and no
                                    ' message appears.
                                    Dim ItemSql As String = "select U_PP,U_PPCode,U_ItemGG,U_ItemXH,U_ItemGGCS,BuyUnitMsr from OITM where ItemCode = '" & SqlText(oMatrix.Columns.Item("ItemCode").Cells.Item(pVal.Row).Specific.string) & "' "
                                    RecordSet = PublicClass.PublicFun.Get_DataRow(ItemSql, Connection, "")
                                    oMatrix.Columns.Item("ItemPP").Cells.Item(pVal.Row).Specific.string = RecordSet(0).Item("U_PP")
                                    oMatrix.Columns.Item("ItemGG").Cells.Item(pVal.Row).Specific.string = RecordSet(0).Item("U_ItemGG")
                                    oMatrix.Columns.Item("ItemXH").Cells.Item(pVal.Row).Specific.string = RecordSet(0).Item("U_ItemXH")
                                    oMatrix.Columns.Item("UNIT").Cells.Item(pVal.Row).Specific.string = RecordSet(0).Item("BuyUnitMsr")
                                Catch ex As Exception
                                End Try
                            End If
                        End If
                        If pVal.ColUID = "WhsCode" Then
                            If pVal.BeforeAction = False Then
                                oMatrix = oForm.Items.Item(pVal.ItemUID).Specific
                                Try
                                    oMatrix.Columns.Item("WhsCode").Cells.Item(pVal.Row).Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "WhsCode", 0)
                                    BubbleEvent = False
                                Catch ex As Exception
                                End Try
                                ' Warehouse name is looked up from whatever code ends up in the
                                ' cell. If the code is not in OWHS (e.g. a cancelled choice left
                                ' the cell empty), the name stays unchanged.
                                Dim WhsSql As String = " select WhsName from OWHS where WhsCode = '" & SqlText(oMatrix.Columns.Item("WhsCode").Cells.Item(pVal.Row).Specific.string) & "' "
                                RecordSet = PublicClass.PublicFun.Get_DataRow(WhsSql, Connection, "")
                                If RecordSet.Length > 0 Then
                                    oMatrix.Columns.Item("WhsName").Cells.Item(pVal.Row).Specific.string = RecordSet(0).Item("WhsName")
                                End If
                                BubbleEvent = False
                            End If
                        End If
                    End If

                End If
            ' These two event types are matched only so that they leave the Select Case without
            ' action.
            Case SAPbouiCOM.BoEventTypes.et_MATRIX_LINK_PRESSED
            Case SAPbouiCOM.BoEventTypes.et_MATRIX_COLLAPSE_PRESSED
        End Select
    End Sub

    ''' <summary>
    ''' Prepares a value for embedding between single quotes in the SQL built above. Each quote is
    ''' doubled, so a'b becomes a''b, and a value that CStr turns into Nothing yields an empty
    ''' string.
    ''' </summary>
    Private Function SqlText(ByVal value As Object) As String
        Dim text As String = CStr(value)
        If text Is Nothing Then Return ""
        Return text.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Hashes the UTF-8 bytes of strSource with MD5 and returns the 16-byte digest as 32 lowercase
    ''' hex characters, two per byte; format x2 turns byte 10 into 0a. The return type is Object but
    ''' the value returned is a String, and the ByRef argument is never modified.
    ''' </summary>
    Friend Function creatMD5(ByRef strSource As String) As Object
        Dim byteMd5() As Byte
        Dim byteSource() As Byte
        'Md5转换
        byteSource = System.Text.Encoding.UTF8.GetBytes(strSource)
        byteMd5 = System.Security.Cryptography.HashAlgorithm.Create("MD5").ComputeHash(byteSource)
        '二进制转换为十六进制
        Dim s As New System.Text.StringBuilder
        Dim i As Integer
        For i = 0 To byteMd5.Length - 1
            s.Append(byteMd5(i).ToString("x2"))
        Next
        Return s.ToString     '返回十六进制MD5值
    End Function

    ''' <summary>
    ''' USERNAME+':'+PWD  =>Base64
    ''' </summary>
    ''' <param name="username"></param>
    ''' <param name="password"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function encryptBASE64(username As String, password As String) As String
        ' The parts are joined with a colon before UTF-8 encoding. For example, user a with
        ' password b encodes a:b as YTpi.
        Return Convert.ToBase64String(Encoding.UTF8.GetBytes(username + ":" + password))
    End Function

    ''' <summary>
    ''' 将value按照UTF-8编码=> Base64
    ''' </summary>
    ''' <param name="value"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function useUTF(value As String) As String
        ' Encodes like encryptBASE64 but without the colon join: abc gives YWJj. GetBytes adds no
        ' byte-order mark, so the output matches Encoding.UTF8.
        Dim bytes As Byte() = System.Text.Encoding.GetEncoding("UTF-8").GetBytes(value)
        Return Convert.ToBase64String(bytes)
    End Function

    ''' <summary>
    ''' 将value按照Charset编码=> MD5
    ''' </summary>
    ''' <param name="value"></param>
    ''' <param name="charset"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function USEPWD(value As String, charset As String) As Byte()
        ' Returns the raw 16-byte MD5 digest of value encoded in the named charset, the same bytes
        ' Md5Encrypt gives for the same inputs. An unknown charset name makes GetEncoding throw
        ' ArgumentException before anything is hashed.
        Dim provider As MD5CryptoServiceProvider = New MD5CryptoServiceProvider()
        Dim bytes As Byte() = System.Text.Encoding.GetEncoding(charset).GetBytes(value)
        Return provider.ComputeHash(bytes)
    End Function

    Public Function Md5EncryptToUtf8(ByVal value As String) As Byte()
        ' For the same text, this returns the bytes that creatMD5 renders as hex.
        Return Md5Encrypt(value, "UTF-8")
    End Function

    Public Function Md5Encrypt(ByVal value As String, ByVal charset As String) As Byte()
        ' The digest depends on the charset as well as the text, because a character outside ASCII
        ' may encode to different bytes in different charsets.
        Dim provider As MD5CryptoServiceProvider = New MD5CryptoServiceProvider()
        Dim bytes As Byte() = Encoding.GetEncoding(charset).GetBytes(value)

        Return provider.ComputeHash(bytes)
    End Function


    ''' <summary>
    ''' Acts on whichever form is active, so it expects the menu to be raised while a form of this
    ''' class is in front. Add (1282) is handled only after the action. Find and navigation are
    ''' passed on in both phases, and their helpers check the phase themselves. Any exception is
    ''' shown on the status bar instead of propagating.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        Try
            oForm = SboApplication.Forms.ActiveForm
            If pVal.MenuUID = "1282" And pVal.BeforeAction = False Then '新增记录
                Menu_Add(pVal)
                ' These are the same defaults that Set_FormData fills: the date from Get_NowDate
                ' goes into DocDate, DueDate, TaxDate and OINVDate, and User receives the
                ' logged-on name.
                Dim DateNow As String = PublicClass.PublicFun.Get_NowDate(Connection)  '得到系统时间
                Dim UserNo As String = SboApplication.Company.UserName
                oForm.Items.Item("DocDate").Specific.String = DateNow
                oForm.Items.Item("DueDate").Specific.String = DateNow
                oForm.Items.Item("TaxDate").Specific.String = DateNow
                oForm.Items.Item("User").Specific.String = UserNo
                oForm.Items.Item("OINVDate").Specific.String = DateNow
            ElseIf pVal.MenuUID = "1281" Then '查找记录
                Menu_Find(pVal)
            ElseIf pVal.MenuUID = "1290" Or pVal.MenuUID = "1288" Or _
            pVal.MenuUID = "1289" Or pVal.MenuUID = "1291" Then '导航按钮
                Menu_Navigate(pVal)
            End If
        Catch ex As Exception
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    '新增记录数据
    Private Sub Menu_Add(ByRef pVal As SAPbouiCOM.MenuEvent)
        ' Disables Add and enables Find, so Add cannot be raised again on the blank record. The
        ' line table and matrix are then handed to Menu_Add_MatrixRest.
        If pVal.BeforeAction = False Then
            Dim oForm As SAPbouiCOM.Form
            oForm = SboApplication.Forms.ActiveForm
            oForm.Freeze(True)
            oForm.EnableMenu("1282", False)
            oForm.EnableMenu("1281", True)
            PublicClass.PublicFun.Menu_Add_MatrixRest("@SJ_REPL1", "Mat1", oForm)
            oForm.Freeze(False)
        End If
    End Sub

    '查找记录数据
    Private Sub Menu_Find(ByRef pVal As SAPbouiCOM.MenuEvent)
        ' Mirrors Menu_Add: Add is enabled and Find disabled, so from find mode the user can
        ' return to adding.
        If pVal.BeforeAction = False Then
            Dim oForm As SAPbouiCOM.Form
            oForm = SboApplication.Forms.ActiveForm
            oForm.EnableMenu("1282", True)
            oForm.EnableMenu("1281", False)
        End If
    End Sub

    '导航按钮
    Private Sub Menu_Navigate(ByRef pVal As SAPbouiCOM.MenuEvent)
        Dim oForm As SAPbouiCOM.Form
        oForm = SboApplication.Forms.ActiveForm
        ' The menu toggles run in both phases, ahead of the phase check. Menu_Add_MatrixNewRow
        ' runs only after the move to another record.
        oForm.EnableMenu("1282", True)
        oForm.EnableMenu("1281", True)
        If pVal.BeforeAction = False Then
            PublicClass.PublicFun.Menu_Add_MatrixNewRow("Mat1", oForm)
        End If
    End Sub

    Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, ByVal docFormXml As String, ByVal bModule As Boolean)
        ' Creates the form in the before phase of its custom menu. docFormXml must name a resource
        ' embedded in this assembly, and the form starts on pane 1 with the defaults from
        ' Set_FormData.
        If pVal.BeforeAction = True Then  '自定义菜单响应入口
            Dim oForm As SAPbouiCOM.Form
            oForm = PublicClass.PublicFun.FormCreate_AddFields(SboApplication, System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(docFormXml), FormCount, Connection, "", "")
            ' Superusers keep the form's default modes. For everyone else, Get_FormRight on
            ' SJ_REPL decides: F allows every mode, and any other value opens the form in OK mode
            ' with the view mode set plus 4.
            If PublicClass.PublicFun.Check_IsSuperUser(SboApplication.Company.UserName, Connection) = False Then  '检查是否为管理员用户
                If PublicClass.PublicFun.Get_FormRight("SJ_REPL", SboApplication.Company.UserName, Connection) = "F" Then  '检查是否有查看和下载的权限
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_All
                Else
                    oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_View
                    oForm.SupportedModes += 4
                End If
            Else  '管理员不加控制
            End If
            Set_FormData(oForm)
            oForm.PaneLevel = 1
            oForm.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' Fills the same defaults as the Add menu handler. On any error the form is unfrozen and the
    ''' error is dropped, so a failed default never stops the form from opening.
    ''' </summary>
    Private Sub Set_FormData(ByVal oForm As SAPbouiCOM.Form)
        Try
            Dim DateNow As String = PublicClass.PublicFun.Get_NowDate(Connection)
            Dim UserNo As String = SboApplication.Company.UserName
            Dim oMatrix As SAPbouiCOM.Matrix
            oMatrix = oForm.Items.Item("Mat1").Specific
            oForm.Freeze(True)
            oForm.Items.Item("DocDate").Specific.String = DateNow
            oForm.Items.Item("DueDate").Specific.String = DateNow
            oForm.Items.Item("TaxDate").Specific.String = DateNow
            oForm.Items.Item("User").Specific.String = UserNo
            oForm.Items.Item("OINVDate").Specific.String = DateNow
            oForm.Freeze(False)
        Catch ex As Exception
            oForm.Freeze(False)
        End Try
    End Sub

    ''' <summary>
    ''' After a record is loaded or saved, and only in OK or update mode, item enablement is set
    ''' from Status and PostType. The blocks run in order and only the last one enables. So Status C
    ''' with PostType O first disables everything, then the O block enables it all again. Values
    ''' that match no block leave items as the previous record set them.
    ''' </summary>
    Public Sub FormDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean)
        If BusinessObjectInfo.BeforeAction = False Then
            Dim oForm As SAPbouiCOM.Form
            oForm = SboApplication.Forms.Item(BusinessObjectInfo.FormUID)
            If oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Or oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE Then
                If oForm.Items.Item("Status").Specific.selected.value = "B" Or oForm.Items.Item("Status").Specific.selected.value = "C" Then
                    oForm.Items.Item("DataLoad").Enabled = False
                    oForm.Items.Item("DataPostIN").Enabled = False
                    oForm.Items.Item("DataPostOK").Enabled = False
                    oForm.Items.Item("1").Enabled = False
                    oForm.Items.Item("CardCode").Enabled = False
                    oForm.Items.Item("CardName").Enabled = False
                    oForm.Items.Item("INVOICE").Enabled = False
                    oForm.Items.Item("LISTCODE").Enabled = False
                    oForm.Items.Item("Inwhs").Enabled = False
                    oForm.Items.Item("ASN").Enabled = False
                    oForm.Items.Item("CUR").Enabled = False
                    oForm.Items.Item("OINVDate").Enabled = False
                    oForm.Items.Item("DocDate").Enabled = False
                    oForm.Items.Item("DueDate").Enabled = False
                    oForm.Items.Item("TaxDate").Enabled = False
                    oForm.Items.Item("UserDep").Enabled = False
                    oForm.Items.Item("Remark").Enabled = False
                    oForm.Items.Item("Mat1").Enabled = False
                End If

                If oForm.Items.Item("PostType").Specific.selected.value = "D" Then
                    oForm.Items.Item("DataLoad").Enabled = False
                    oForm.Items.Item("1").Enabled = False
                    oForm.Items.Item("DataPostIN").Enabled = False
                    oForm.Items.Item("DataPostOK").Enabled = False
                    oForm.Items.Item("CardCode").Enabled = False
                    oForm.Items.Item("CardName").Enabled = False
                    oForm.Items.Item("INVOICE").Enabled = False
                    oForm.Items.Item("LISTCODE").Enabled = False
                    oForm.Items.Item("Inwhs").Enabled = False
                    oForm.Items.Item("ASN").Enabled = False
                    oForm.Items.Item("CUR").Enabled = False
                    oForm.Items.Item("OINVDate").Enabled = False
                    oForm.Items.Item("DocDate").Enabled = False
                    oForm.Items.Item("DueDate").Enabled = False
                    oForm.Items.Item("TaxDate").Enabled = False
                    oForm.Items.Item("UserDep").Enabled = False
                    oForm.Items.Item("Remark").Enabled = False
                    oForm.Items.Item("Mat1").Enabled = False
                End If

                If oForm.Items.Item("PostType").Specific.selected.value = "A" And (oForm.Items.Item("Status").Specific.selected.value = "A" Or oForm.Items.Item("Status").Specific.selected.value = "N") Then
                    oForm.Items.Item("DataLoad").Enabled = False
                    oForm.Items.Item("1").Enabled = False
                    oForm.Items.Item("DataPostIN").Enabled = False
                    oForm.Items.Item("DataPostOK").Enabled = False
                    oForm.Items.Item("CardCode").Enabled = False
                    oForm.Items.Item("CardName").Enabled = False
                    oForm.Items.Item("INVOICE").Enabled = False
                    oForm.Items.Item("LISTCODE").Enabled = False
                    oForm.Items.Item("DocDate").Enabled = False
                    oForm.Items.Item("Inwhs").Enabled = False
                    oForm.Items.Item("ASN").Enabled = False
                    oForm.Items.Item("CUR").Enabled = False
                    oForm.Items.Item("OINVDate").Enabled = False
                    oForm.Items.Item("DocDate").Enabled = False
                    oForm.Items.Item("DueDate").Enabled = False
                    oForm.Items.Item("TaxDate").Enabled = False
                    oForm.Items.Item("UserDep").Enabled = False
                    oForm.Items.Item("Remark").Enabled = False
                    oForm.Items.Item("Mat1").Enabled = False
                End If

                If oForm.Items.Item("PostType").Specific.selected.value = "O" Then
                    oForm.Items.Item("DataLoad").Enabled = True
                    oForm.Items.Item("1").Enabled = True
                    oForm.Items.Item("DataPostIN").Enabled = True
                    oForm.Items.Item("DataPostOK").Enabled = True
                    oForm.Items.Item("CardCode").Enabled = True
                    oForm.Items.Item("CardName").Enabled = True
                    oForm.Items.Item("INVOICE").Enabled = True
                    oForm.Items.Item("LISTCODE").Enabled = True
                    oForm.Items.Item("DocDate").Enabled = True
                    oForm.Items.Item("Inwhs").Enabled = True
                    oForm.Items.Item("ASN").Enabled = True
                    oForm.Items.Item("CUR").Enabled = True
                    oForm.Items.Item("OINVDate").Enabled = True
                    oForm.Items.Item("DocDate").Enabled = True
                    oForm.Items.Item("DueDate").Enabled = True
                    oForm.Items.Item("TaxDate").Enabled = True
                    oForm.Items.Item("UserDep").Enabled = True
                    oForm.Items.Item("Remark").Enabled = True
                    oForm.Items.Item("Mat1").Enabled = True
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Supplies the active form's DocEntry as the layout key, so a layout printed from this form is
    ''' filled for the document on screen.
    ''' </summary>
    Public Sub LayoutKeyInfo(ByRef BOInfo As SAPbouiCOM.LayoutKeyInfo, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        oForm = SboApplication.Forms.ActiveForm
        BOInfo.LayoutKey = oForm.Items.Item("DocEntry").Specific.string
    End Sub

End Class
End Namespace
