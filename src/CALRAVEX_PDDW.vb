' Drives an SAP Business One inspection form whose header is bound to @SJ_PDDW and whose lines in
' matrix Mat1 are bound to @SJ_PDDW1, reacting to the data, item and menu events the UI API
' raises. Loading a document, or a successful press of item 1 in OK mode, sets the Create button
' from the user's OUSR.U_PurStor and locks rows that are already transferred or returned. Confirm
' copies checked quantities onto the linked purchase lines in POR1 and marks the chosen rows
' confirmed. Create then posts a stock transfer, a purchase return or both through the DI API in
' one transaction and writes the new keys back onto the rows. Both actions need the saved document
' in OK mode, re-read their guards from the database, and end by reloading the same DocNum through
' find mode. Set_FormData holds the header defaults and is reused by form creation, the add menu
' and a successful add.
Imports PublicClass.PublicFun

Namespace MMS
Public Class CALRAVEX_PDDW
    Inherits BaseForm

    Public Shared sProCode As String

    ''' <summary>
    ''' Doubles every single quote so a value can sit inside a quoted SQL literal. For example
    ''' O'Brien becomes O''Brien. The user name and each DocEntry taken from the form pass through
    ''' this before they are spliced into the queries below.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As String) As String
        Return Replace(value, "'", "''")
    End Function

    ''' <summary>
    ''' Runs only once BeforeAction is False, so the loaded values are already in the data sources.
    ''' It applies the same user and row restrictions as the OK-mode branch of et_ITEM_PRESSED in
    ''' ItemEvent, so a change to one should be mirrored in the other. Any exception is swallowed,
    ''' so a failure here never blocks the load itself.
    ''' </summary>
    Public Sub FormDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        Dim oMat As SAPbouiCOM.Matrix
        Dim oDbDs_ap1 As SAPbouiCOM.DBDataSource
        Dim sSQL As String
        oForm = GlobalObject.SboApplication.Forms.Item(BusinessObjectInfo.FormUID)
        oMat = oForm.Items.Item("Mat1").Specific
        oDbDs_ap1 = oForm.DataSources.DBDataSources.Item("@SJ_PDDW1")
        If BusinessObjectInfo.BeforeAction = False Then
            Try
                ' The form stays frozen for the whole batch of UI changes, and the Finally thaws
                ' it even when a step throws.
                oForm.Freeze(True)
                ' Clicking WL_XL moves focus away first, because an item that holds focus cannot
                ' be disabled, and Create may be disabled just below.
                oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)

                sSQL = ""

                ' OUSR.U_PurStor controls the Create button. A value of 'N', or NULL (which ISNULL
                ' turns into 'N'), disables it, and any other value enables it. If no OUSR row
                ' matches the user name, the button keeps whatever state it had.
                sSQL = "SELECT ISNULL(U_PurStor,'N') FROM OUSR WHERE USER_CODE = N'" & SqlText(Trim(GlobalObject.sSysUserName)) & "' "
                GlobalObject.RecordSet = Get_DataRow(sSQL, GlobalObject.Connection, "")
                If GlobalObject.RecordSet.Length > 0 Then
                    If Trim(GlobalObject.RecordSet(0)(0)) = "N" Then
                        oForm.Items.Item("Create").Enabled = False
                    Else
                        oForm.Items.Item("Create").Enabled = True
                    End If
                End If
                ' Matrix rows are 1-based while DBDataSource offsets are 0-based, so matrix row i
                ' reads offset i-1; this relies on visual order matching data-source order. Create
                ' sets U_IsCreate or U_IsReturn to 'Y' once it has posted a row, so such rows are
                ' made read-only here. Nothing in this method makes a row editable again; only the
                ' OK-mode branch of et_ITEM_PRESSED re-enables cells.
                If oMat.VisualRowCount > 0 Then
                    For i = 1 To oMat.VisualRowCount
                        If Trim(oDbDs_ap1.GetValue("U_IsCreate", i - 1)) = "Y" Or Trim(oDbDs_ap1.GetValue("U_IsReturn", i - 1)) = "Y" Then
                            oMat.CommonSetting.SetRowEditable(i, False)
                        End If
                    Next
                End If
            Catch ex As Exception
            Finally
                oForm.Freeze(False)
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Handles choose-from-list results, clicks and item presses for this form. Every branch runs
    ''' inside one outer Try, whose Catch prints the full exception text in the status bar.
    ''' BubbleEvent set to False in a before-action branch cancels the UI action.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)

        Dim oForm As SAPbouiCOM.Form
        oForm = GlobalObject.SboApplication.Forms.Item(FormUID)
        ' Form_ModuleHas maps a parent form UID to the list form that CopyFrom opened from it.
        ' While such an entry exists, the event is cancelled and the list form is brought to the
        ' front, but the Select Case below still runs for the event.
        If GlobalObject.Form_ModuleHas.ContainsKey(pVal.FormUID) Then
            BubbleEvent = False
            GlobalObject.SboApplication.Forms.Item(GlobalObject.Form_ModuleHas.Item(pVal.FormUID).ToString).Select()
        End If
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                    Dim oMat As SAPbouiCOM.Matrix
                    oMat = oForm.Items.Item("Mat1").Specific
                    ' Values are read after the choose-from-list has closed. For the DetePro
                    ' column, the chosen record's Code, Name and U_ fields fill the neighbouring
                    ' cells of the same row, and DeteDate receives Get_NowDate's value. Each
                    ' assignment has its own Try, so a missing field or column skips only that one
                    ' cell.
                    If pVal.BeforeAction = False Then
                        If pVal.ItemUID = "Mat1" Then
                            If pVal.ColUID = "DetePro" Then
                                Try
                                    oMat.Columns.Item("DetePro").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Code", 0)
                                Catch ex As Exception
                                End Try
                                Try
                                    oMat.Columns.Item("DeteDesc").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Name", 0)
                                Catch ex As Exception
                                End Try
                                Try
                                    ' DeteType is a combo cell, so the chosen record's U_DeteType
                                    ' is selected by its stored value instead of being typed as
                                    ' text.
                                    oMat.Columns.Item("DeteType").Cells.Item(pVal.Row).Specific.Select(Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_DeteType", 0), SAPbouiCOM.BoSearchKey.psk_ByValue)
                                Catch ex As Exception
                                End Try
                                Try
                                    oMat.Columns.Item("DeteTool").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_DeteTool", 0)
                                Catch ex As Exception
                                End Try
                                Try
                                    oMat.Columns.Item("PassCaps").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_PassCaps", 0)
                                Catch ex As Exception
                                End Try
                                Try
                                    oMat.Columns.Item("PassLow").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_PassLow", 0)
                                Catch ex As Exception
                                End Try
                                Try
                                    oMat.Columns.Item("DeteLevl").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_DeteLevl", 0)
                                Catch ex As Exception
                                End Try
                                Try
                                    oMat.Columns.Item("DeteDate").Cells.Item(pVal.Row).Specific.string = Get_NowDate(GlobalObject.Connection)
                                Catch ex As Exception
                                End Try
                            ElseIf pVal.ColUID = "TWarehouse" Then
                                Try
                                    ' The TWarehouse cell takes the WhsCode of the chosen record.
                                    oMat.Columns.Item("TWarehouse").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "WhsCode", 0)
                                Catch ex As Exception
                                End Try
                            End If
                        ElseIf pVal.ItemUID = "CardCode" Then
                            Try
                                ' Choosing from either CardCode or CardName fills both fields from
                                ' the same chosen record. This keeps the code and the name
                                ' consistent whichever field the user opened the list from.
                                oForm.Items.Item("CardCode").Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CardCode", 0)
                            Catch ex As Exception
                            End Try
                            Try
                                oForm.Items.Item("CardName").Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CardName", 0)
                            Catch ex As Exception
                            End Try
                        ElseIf pVal.ItemUID = "CardName" Then
                            Try
                                oForm.Items.Item("CardCode").Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CardCode", 0)
                            Catch ex As Exception
                            End Try
                            Try
                                oForm.Items.Item("CardName").Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CardName", 0)
                            Catch ex As Exception
                            End Try
                        ElseIf pVal.ItemUID = "CheckUser" Then
                            Try
                                oForm.Items.Item("CheckUser").Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Code", 0)
                            Catch ex As Exception
                            End Try
                        End If
                        ' After any choose-from-list result, an OK-mode form is put into update
                        ' mode, so the newly filled values count as a pending change to be saved.
                        If oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                            oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    If pVal.BeforeAction = True Then
                        ' Before a click on item 1 in add or update mode, the document is
                        ' validated. Any failure sets BubbleEvent to False and stops the click.
                        If pVal.ItemUID = "1" And (oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE Or oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE) Then
                            Dim oDbDs_ap As SAPbouiCOM.DBDataSource
                            Dim oMat1 As SAPbouiCOM.Matrix
                            oDbDs_ap = oForm.DataSources.DBDataSources.Item("@SJ_PDDW")
                            ' Header U_Status 'Y' is written by Confirm or Create once all rows
                            ' are handled. From then on, edits to the document are refused.
                            If Trim(oDbDs_ap.GetValue("U_Status", 0)) = "Y" Then
                                GlobalObject.SboApplication.SetStatusBarMessage("已经创建完成，不允许执行此操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If
                            ' Menu_Del_MatErrRow is called first, with U_ItemCode as its key
                            ' column. After that, any visible row that still has an empty ItemCode
                            ' cell cancels the save. A matrix with no visible rows is also
                            ' refused.
                            Menu_Del_MatErrRow("Mat1", "@SJ_PDDW1", oForm, "U_ItemCode", "", "", "")
                            oMat1 = oForm.Items.Item("Mat1").Specific
                            If oMat1.VisualRowCount > 0 Then
                                For i = 1 To oMat1.VisualRowCount
                                    If Trim(oMat1.Columns.Item("ItemCode").Cells.Item(i).Specific.string) = "" Then
                                        GlobalObject.SboApplication.SetStatusBarMessage("不允许添加空数据!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                        BubbleEvent = False
                                        Exit Sub
                                    End If
                                Next
                            Else
                                GlobalObject.SboApplication.SetStatusBarMessage("不允许添加空数据!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If
                        End If
                    End If
                    If pVal.BeforeAction = False Then
                        If pVal.ItemUID = "CopyFrom" Then
                            ' CopyFrom only works on a new document in add mode. In any other mode
                            ' it just shows a message and lets the click proceed.
                            If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                                GlobalObject.SboApplication.SetStatusBarMessage("请在添加模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                Exit Sub
                            End If
                            Dim sType As String
                            sType = ""
                            ' The Type selection is captured before oForm is reassigned. From the
                            ' FormCreate call onwards, oForm refers to the new list form, not to
                            ' this one.
                            If Trim(oForm.Items.Item("Type").Specific.selected.value) <> "" Then
                                sType = Trim(oForm.Items.Item("Type").Specific.selected.value)
                            End If

                            ' The list form is built from an embedded XML resource. The link is
                            ' recorded in both directions: parent to child in Form_ModuleHas, and
                            ' child to parent in Module_FormModuleHas. The parent-to-child entry
                            ' is what makes the check at the top of this method redirect later
                            ' events to the list form.
                            oForm = FormCreate(GlobalObject.SboApplication, System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("MMS.生产送检单清单.xml"), GlobalObject.FormCount, "")
                            GlobalObject.Form_ModuleHas.Add(pVal.FormUID, oForm.UniqueID)
                            GlobalObject.Module_FormModuleHas.Add(oForm.UniqueID, pVal.FormUID)
                            ' The list form starts with the parent's Type value, or an empty
                            ' string when nothing was selected.
                            oForm.Items.Item("Type").Specific.string = sType
                        ElseIf pVal.ItemUID = "Confirm" Then
                            ' The Enabled check is repeated here, so a click on a disabled Confirm
                            ' button ends without doing anything.
                            If oForm.Items.Item("Confirm").Enabled = False Then Exit Sub

                            Dim strSQL As String
                            Dim oRows As DataRow()

                            ' Confirm works on the saved document, so it requires OK mode. The
                            ' status guards query [@SJ_PDDW] instead of reading the form, so a
                            ' status saved from elsewhere is seen. Both status 'Y' and status 'C'
                            ' stop the action.
                            If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                                GlobalObject.SboApplication.SetStatusBarMessage("请在确定模式下操作！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If
                            '检查是否已过账
                            strSQL = "select DocEntry from  [@SJ_PDDW] where   DocEntry = '" & SqlText(Trim(oForm.Items.Item("DocEntry").Specific.string)) & "' AND  ISNULL(U_Status,'') = 'Y' "
                            oRows = Get_DataRow(strSQL, GlobalObject.Connection, "")
                            If oRows.Length > 0 Then
                                GlobalObject.SboApplication.SetStatusBarMessage("当前单据内容已确认检验结果，操作终止！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If
                            '检查单据是否已取消
                            strSQL = "select DocEntry from  [@SJ_PDDW] where   DocEntry = '" & SqlText(Trim(oForm.Items.Item("DocEntry").Specific.string)) & "' AND  ISNULL(U_Status,'') = 'C' "
                            oRows = Get_DataRow(strSQL, GlobalObject.Connection, "")
                            If oRows.Length > 0 Then
                                GlobalObject.SboApplication.SetStatusBarMessage("当前单据已经取消，操作终止！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If

                            ' Any chosen row (U_Choose 'Y') that is not yet checked blocks
                            ' confirmation. The message names the first such row in VisOrder order
                            ' as VisOrder+1, so the row with VisOrder 0 is reported as row 1.
                            strSQL = "select TOP 1 VisOrder+1 VisOrder,isnull(u_itemcode,'') u_itemcode from  [@SJ_PDDW1] where   DocEntry = '" & SqlText(Trim(oForm.Items.Item("DocEntry").Specific.string)) & "' AND  ISNULL(U_IsCheck,'N') <> 'Y' AND ISNULL(U_Choose,'N') = 'Y' ORDER BY VisOrder "
                            oRows = Get_DataRow(strSQL, GlobalObject.Connection, "")
                            If oRows.Length > 0 Then
                                GlobalObject.SboApplication.SetStatusBarMessage("行 - [" & Trim(oRows(0)(0)) & "] 对应物料 - [" & Trim(oRows(0)(1)) & "] 还未检验完成，请先检验完成或取消选中此行物料再执行此操作，操作终止！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If

                            ' At least one chosen and checked row must still be unconfirmed,
                            ' otherwise there is nothing to confirm.
                            strSQL = "select TOP 1 1 VisOrder from  [@SJ_PDDW1] where   DocEntry = '" & SqlText(Trim(oForm.Items.Item("DocEntry").Specific.string)) & "' AND  ISNULL(U_IsCheck,'N') = 'Y' AND ISNULL(U_Choose,'N') = 'Y' AND ISNULL(U_IsConfirm,'N') <> 'Y'    "
                            oRows = Get_DataRow(strSQL, GlobalObject.Connection, "")
                            If oRows.Length <= 0 Then
                                GlobalObject.SboApplication.SetStatusBarMessage("未选中有效的未转储/退货物料行，操作终止！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If

                            ' The confirmation only proceeds when a chosen, checked row with
                            ' U_IsConfirm 'N' or NULL has U_InQty above zero. When no such row
                            ' exists, the click ends here silently, without any message.
                            strSQL = "select DocEntry from  [@SJ_PDDW1] where   DocEntry = '" & SqlText(Trim(oForm.Items.Item("DocEntry").Specific.string)) & "' AND  ISNULL(U_InQty,0) > 0 AND ISNULL(U_Choose,'N') = 'Y' AND ISNULL(U_IsCheck,'N') = 'Y' AND ISNULL(U_IsConfirm,'N') = 'N'  "
                            oRows = Get_DataRow(strSQL, GlobalObject.Connection, "")
                            If oRows.Length > 0 Then
                                If Set_MsgBox(GlobalObject.SboApplication, GlobalObject.SBOLanguage, "是否确认前选中行的检验结果，并确认?", "Do you want to Create delivery?", "是", "否", "Yes", "No") = False Then
                                    BubbleEvent = False
                                    Exit Sub
                                End If

                                Dim strSql_1 As String
                                ' Groups this document's chosen, checked rows by purchase document
                                ' and line, and compares the summed U_ChkQty with the summed POR1
                                ' quantity of that line. Any line returned means more was checked
                                ' than was ordered, so the action is cancelled. For example, a
                                ' purchase line of 10 with two rows checking 6 and 5 gives 11,
                                ' which is more than 10, so the action is blocked.
                                strSql_1 = "select top 1 t0.U_PurDoc,t0.U_PurLine ,t0.ItemCode " & vbLf &
                                            "from (	select	t1.DocEntry, " & vbLf &
                                            "				t1.U_PurDoc, " & vbLf &
                                            "				t1.U_PurLine, " & vbLf &
                                            "				min(t1.U_ItemCode) as ItemCode, " & vbLf &
                                            "				SUM(t1.U_ChkQty) ChkQty, " & vbLf &
                                            "				SUM(isnull(t1.U_GoodQty,0)+isnull(t1.U_GoodQty2,0)) as GoodQty " & vbLf &
                                            "		from [@SJ_PDDW1] t1 " & vbLf &
                                            "		where t1.DocEntry = '" & SqlText(Trim(oForm.Items.Item("DocEntry").Specific.String)) & "' and t1.U_IsCheck = 'Y' and t1.U_Choose = 'Y'  " & vbLf &
                                            "		group by  t1.DocEntry,t1.U_PurDoc ,t1.U_PurLine " & vbLf &
                                            "		) t0  " & vbLf &
                                            "		 " & vbLf &
                                            "		inner join (	select	t1.DocEntry, " & vbLf &
                                            "						t1.LineNum, " & vbLf &
                                            "						SUM(t1.Quantity) Quantity " & vbLf &
                                            "				from POR1 t1 " & vbLf &
                                            "				where t1.DocEntry in (select U_PurDoc from [@SJ_PDDW1] where DocEntry = '" & SqlText(Trim(oForm.Items.Item("DocEntry").Specific.String)) & "') " & vbLf &
                                            "				group by  t1.DocEntry,t1.LineNum " & vbLf &
                                            "				) t1 on t0.U_PurDoc = t1.DocEntry and t0.U_PurLine = t1.LineNum " & vbLf &
                                            "where t1.Quantity < t0.ChkQty "

                                GlobalObject.RecordSet = Get_DataRow(strSql_1, GlobalObject.Connection, "")
                                If GlobalObject.RecordSet.Length > 0 Then
                                    GlobalObject.SboApplication.SetStatusBarMessage("未选中有效的未转储/退货物料行，操作终止！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                    BubbleEvent = False
                                    Exit Sub
                                End If


                                ' Rewrites the quantity fields of each purchase line in POR1 with
                                ' sums from @SJ_PDDW1. The rows are matched through a text key
                                ' built as doc*line, for example U_PurDoc 15 and U_PurLine 2 give
                                ' '15*2'. The grouping covers every @SJ_PDDW1 row carrying that
                                ' key, so the totals span all inspection documents for the
                                ' purchase line, not only this one.
                                strSQL = "update POR1  " & vbLf &
                                        "set   U_ComQty = t2.U_InQty, " & vbLf &
                                        "      U_ChkQty = t2.U_ChkQty, " & vbLf &
                                        "      U_SChkQty = t2.U_SQty, " & vbLf &
                                        "	    U_GoodQty = t2.U_GoodQty, " & vbLf &
                                        "	    U_GoodQty2 = t2.U_GoodQty2, " & vbLf &
                                        "	    U_LQty = t2.U_LQty  " & vbLf &
                                        "from POR1 t1 right  join 	 " & vbLf &
                                        "			(	SELECT	CAST(U_PurDoc as nvarchar(10)) + '*' + CAST(U_PurLine as nvarchar(10)) Doc , " & vbLf &
                                        "						SUM(ISNULL(U_InQty,0)) U_InQty, " & vbLf &
                                        "						SUM(ISNULL(U_SQty,0)) U_SQty, " & vbLf &
                                        "						SUM(ISNULL(U_ChkQty,0)) U_ChkQty, " & vbLf &
                                        "						SUM(ISNULL(U_GoodQty,0)) U_GoodQty, " & vbLf &
                                        "						SUM(ISNULL(U_GoodQty2,0)) U_GoodQty2, " & vbLf &
                                        "						SUM(ISNULL(U_LQty,0)) U_LQty " & vbLf &
                                        "				FROM [@SJ_PDDW1]   " & vbLf &
                                        "				GROUP BY CAST(U_PurDoc as nvarchar(10)) + '*' + CAST(U_PurLine as nvarchar(10)) " & vbLf &
                                        "			) T2  " & vbLf &
                                        "			on CAST(t1.DocEntry  as nvarchar(10)) + '*' + CAST(t1.LineNum  as nvarchar(10))  " & vbLf &
                                        "			= t2.Doc "

                                ' These statements are appended without separators and sent as one
                                ' batch. The chosen, checked rows of this document are marked
                                ' confirmed. Once no row of the document has U_IsConfirm 'N' or
                                ' NULL, the header status becomes 'Y'. Unchosen rows stay
                                ' unconfirmed, so the header stays open while any of them remain.
                                strSQL = strSQL & "update [@SJ_PDDW1] set U_IsConfirm = 'Y' where  U_Choose = 'Y' and U_IsCheck = 'Y' and docentry = '" & SqlText(Trim(oForm.Items.Item("DocEntry").Specific.String)) & "' "

                                strSQL = strSQL & "if not exists(select * from [@SJ_PDDW1] where DocEntry = '" & SqlText(Trim(oForm.Items.Item("DocEntry").Specific.String)) & "' and isnull(U_IsConfirm,'N') = 'N') " & vbLf &
                                            "begin " & vbLf &
                                            "	update [@SJ_PDDW] set U_Status = 'Y' where DocEntry = '" & SqlText(Trim(oForm.Items.Item("DocEntry").Specific.String)) & "' " & vbLf &
                                            "end "

                                Try

                                    ' The whole batch is one call. If it throws, only the status
                                    ' bar reports the failure, and the reload below still runs.
                                    PublicClass.PublicFun.RecordSet(strSQL, GlobalObject.Connection, "")
                                    GlobalObject.SboApplication.SetStatusBarMessage("检验结果确认完成！", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                Catch ex As Exception
                                    GlobalObject.SboApplication.SetStatusBarMessage("检验结果确认失败！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                End Try

                                Try
                                    oForm.Freeze(True)
                                    Dim oldDoc As String
                                    ' The reload keeps the displayed DocNum and switches to find
                                    ' mode. It enables DocNum long enough to re-enter the number,
                                    ' moves focus to WL_XL so DocNum can be disabled, and then
                                    ' clicks item 1. The form is thus searched again by the same
                                    ' number, showing the values just written.
                                    oldDoc = oForm.Items.Item("DocNum").Specific.string
                                    oForm.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE
                                    oForm.Items.Item("DocNum").Enabled = True
                                    oForm.Items.Item("DocNum").Specific.string = oldDoc
                                    oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                    oForm.Items.Item("DocNum").Enabled = False
                                    oForm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                Catch ex As Exception

                                Finally
                                    oForm.Freeze(False)
                                End Try
                            End If
                        ElseIf pVal.ItemUID = "Create" Then
                            ' Create posts documents, so it repeats the button-state check and the
                            ' OK-mode and status guards used by Confirm. The status checks again
                            ' read the database.
                            If oForm.Items.Item("Create").Enabled = False Then Exit Sub

                            Dim strSQL As String
                            Dim DocTgd As String
                            Dim DocThd As String
                            Dim DocTG As Boolean
                            Dim DocTH As Boolean
                            Dim oRows As DataRow()

                            DocTgd = ""
                            DocThd = ""
                            DocTG = False
                            DocTH = False
                            If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                                GlobalObject.SboApplication.SetStatusBarMessage("请在确定模式下操作！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If
                            '检查是否已过账
                            strSQL = "select DocEntry from  [@SJ_PDDW] where   DocEntry = '" & SqlText(Trim(oForm.Items.Item("DocEntry").Specific.string)) & "' AND  ISNULL(U_Status,'') = 'Y' "
                            oRows = Get_DataRow(strSQL, GlobalObject.Connection, "")
                            If oRows.Length > 0 Then
                                GlobalObject.SboApplication.SetStatusBarMessage("当前单据内容已经过账完毕，操作终止！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If
                            '检查单据是否已取消
                            strSQL = "select DocEntry from  [@SJ_PDDW] where   DocEntry = '" & SqlText(Trim(oForm.Items.Item("DocEntry").Specific.string)) & "' AND  ISNULL(U_Status,'') = 'C' "
                            oRows = Get_DataRow(strSQL, GlobalObject.Connection, "")
                            If oRows.Length > 0 Then
                                GlobalObject.SboApplication.SetStatusBarMessage("当前单据已经取消，操作终止！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If
                            '检测选中行是否已适配数量
                            strSQL = "select TOP 1 VisOrder+1 VisOrder,isnull(u_itemcode,'') u_itemcode from  [@SJ_PDDW1] where   DocEntry = '" & SqlText(Trim(oForm.Items.Item("DocEntry").Specific.string)) & "' AND  ISNULL(U_LQty,0) <> ISNULL(U_TgdQty,0)+ISNULL(U_OutQty,0) ORDER BY VisOrder "
                            oRows = Get_DataRow(strSQL, GlobalObject.Connection, "")
                            If oRows.Length > 0 Then
                                GlobalObject.SboApplication.SetStatusBarMessage("行 - [" & Trim(oRows(0)(0)) & "] 对应物料 - [" & Trim(oRows(0)(1)) & "] 的转良数量+其他处理数量<>不合格数，清确认分配的值！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If
                            If Set_MsgBox(GlobalObject.SboApplication, GlobalObject.SBOLanguage, "确认要进行交易过账?", "Do you want to Create delivery?", "是", "否", "Yes", "No") = False Then
                                BubbleEvent = False
                                Exit Sub
                            End If

                            Dim oDbDs_ap As SAPbouiCOM.DBDataSource
                            Dim oSTOCK As SAPbobsCOM.StockTransfer
                            Dim oPRT As SAPbobsCOM.Documents
                            Dim oRecordSet As SAPbobsCOM.Recordset
                            Dim oRecordSet1 As SAPbobsCOM.Recordset
                            Dim sMessage As String
                            Dim nErr As Integer
                            Dim oMat As SAPbouiCOM.Matrix
                            Dim strSql1 As String
                            Dim sDoc As String

                            sDoc = ""
                            ' Column 0 is TRUE when some row that is not yet transferred has
                            ' U_TgdQty above zero, or has U_OResult 'A' with U_OutQty above zero.
                            ' Column 1 is TRUE when some row that is not yet returned has
                            ' U_OResult 'B' with U_OutQty above zero. For example, a single row
                            ' with TgdQty 3 and OResult 'B' with OutQty 2 makes both columns TRUE.
                            strSql1 = "select case when sum( case when isnull(t0.U_IsCreate,N'N') <> N'Y' then isnull(t0.U_TgdQty,0) else 0 end)>0 " & vbLf &
                                            "				  or sum( case when isnull(t0.U_IsCreate,N'N') <> N'Y' and isnull(t0.U_OResult,'N') = N'A' then t0.U_OutQty else 0 end)>0 " & vbLf &
                                            "			then 'TRUE' else 'FALSE' end ,   " & vbLf &
                                            "		case when sum( case when isnull(t0.U_IsReturn,N'N') <> N'Y' and isnull(t0.U_OResult,'N') = N'B' then t0.U_OutQty else 0 end)>0 then 'TRUE' else 'FALSE' end   " & vbLf &
                                            "from [@SJ_PDDW1] t0  " & vbLf &
                                            "where t0.DocEntry = N'" & SqlText(Trim(oForm.Items.Item("DocEntry").Specific.String)) & "' "


                            GlobalObject.RecordSet = Get_DataRow(strSql1, GlobalObject.Connection, "")
                            If GlobalObject.RecordSet.Length > 0 Then
                                ' Column 0 sets DocTG, which means a stock transfer is built.
                                ' Column 1 sets DocTH, which means a purchase return is built. The
                                ' query aggregates without GROUP BY, so it returns exactly one row
                                ' even for a document with no lines, and both columns are then
                                ' FALSE. When both are FALSE, the action ends with a message.
                                If CBool(GlobalObject.RecordSet(0)(0)) And CBool(GlobalObject.RecordSet(0)(1)) Then
                                    DocTG = True
                                    DocTH = True
                                ElseIf Not CBool(GlobalObject.RecordSet(0)(0)) And Not CBool(GlobalObject.RecordSet(0)(1)) Then
                                    DocTG = False
                                    DocTH = False
                                    GlobalObject.SboApplication.SetStatusBarMessage("未找到需要转储或退货的单据信息，请检查！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                    BubbleEvent = False
                                    Exit Sub
                                ElseIf CBool(GlobalObject.RecordSet(0)(0)) And Not CBool(GlobalObject.RecordSet(0)(1)) Then
                                    DocTG = True
                                    DocTH = False
                                ElseIf Not CBool(GlobalObject.RecordSet(0)(0)) And CBool(GlobalObject.RecordSet(0)(1)) Then
                                    DocTG = False
                                    DocTH = True
                                End If
                            End If
                            oDbDs_ap = oForm.DataSources.DBDataSources.Item("@SJ_PDDW1")
                            ' SetCompany must run before GetBusinessObject. The Finally below
                            ' disconnects the DI company and sets GlobalObject.SboCompany to
                            ' Nothing, so every Create goes through this call again.
                            Call SetCompany(True, GlobalObject.SboApplication, GlobalObject.SboCompany)

                            oSTOCK = GlobalObject.SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oStockTransfer)
                            oPRT = GlobalObject.SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oPurchaseReturns)

                            oRecordSet = GlobalObject.SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                            oRecordSet1 = GlobalObject.SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                            Try
                                ' Everything from here until commit or rollback belongs to one DI
                                ' transaction. That includes the row updates run through
                                ' oRecordSet and oRecordSet1.
                                GlobalObject.SboCompany.StartTransaction()
                                If DocTG = True Then
                                    oSTOCK.DocDate = Now
                                    oSTOCK.TaxDate = Now
                                End If

                                If DocTH = True Then
                                    oPRT.CardCode = oForm.Items.Item("CardCode").Specific.String
                                    oPRT.DocDate = Now
                                    oPRT.TaxDate = Now
                                    oPRT.DocDueDate = Now
                                End If

                                oMat = oForm.Items.Item("Mat1").Specific

                                ' The loop walks the data source by 0-based offset, not the
                                ' matrix, and skips rows with an empty U_ItemCode. Rows already
                                ' transferred or returned are skipped by the U_IsCreate and
                                ' U_IsReturn checks.
                                For i = 0 To oDbDs_ap.Size - 1
                                    If Trim(oDbDs_ap.GetValue("U_ItemCode", i)) <> "" Then
                                        If DocTG = True Then
                                            If Trim(oDbDs_ap.GetValue("U_IsCreate", i)) <> "Y" Then
                                                ' A row can add up to two transfer lines, both taken
                                                ' from U_MWhsCode. For example, TgdQty 3 plus
                                                ' OResult 'A' with OutQty 2 sends 3 units to
                                                ' U_GWhsCode and 2 units to U_SWhsCode.
                                                If oDbDs_ap.GetValue("U_TgdQty", i) > 0 OrElse (Trim(oDbDs_ap.GetValue("U_OResult", i)) = "A" AndAlso oDbDs_ap.GetValue("U_OutQty", i) > 0) Then

                                                    GlobalObject.SboApplication.SetStatusBarMessage("正在转储第 " & i + 1 & " 行", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                                    If oDbDs_ap.GetValue("U_TgdQty", i) > 0 Then
                                                        oSTOCK.Lines.ItemCode = Trim(oDbDs_ap.GetValue("U_ItemCode", i))
                                                        oSTOCK.Lines.Quantity = oDbDs_ap.GetValue("U_TgdQty", i)
                                                        oSTOCK.Lines.FromWarehouseCode = Trim(oDbDs_ap.GetValue("U_MWhsCode", i))
                                                        oSTOCK.Lines.WarehouseCode = Trim(oDbDs_ap.GetValue("U_GWhsCode", i))
                                                        ' Batch data is set only when Item_IsManBtchNum
                                                        ' reports the item as batch-managed. The whole line
                                                        ' quantity is then put on the single batch
                                                        ' U_BatchNo.
                                                        If PublicClass.PublicFun.Item_IsManBtchNum(Trim(IIf(IsDBNull(oDbDs_ap.GetValue("U_ItemCode", i)), 0, oDbDs_ap.GetValue("U_ItemCode", i)))) = True Then
                                                            oSTOCK.Lines.BatchNumbers.BatchNumber = Trim(oDbDs_ap.GetValue("U_BatchNo", i))
                                                            oSTOCK.Lines.BatchNumbers.Quantity = oDbDs_ap.GetValue("U_TgdQty", i)
                                                        End If
                                                        oSTOCK.Lines.Add()
                                                    End If
                                                    If Trim(oDbDs_ap.GetValue("U_OResult", i)) = "A" AndAlso oDbDs_ap.GetValue("U_OutQty", i) > 0 Then
                                                        oSTOCK.Lines.ItemCode = Trim(oDbDs_ap.GetValue("U_ItemCode", i))
                                                        oSTOCK.Lines.Quantity = oDbDs_ap.GetValue("U_OutQty", i)
                                                        oSTOCK.Lines.FromWarehouseCode = Trim(oDbDs_ap.GetValue("U_MWhsCode", i))
                                                        oSTOCK.Lines.WarehouseCode = Trim(oDbDs_ap.GetValue("U_SWhsCode", i))
                                                        If PublicClass.PublicFun.Item_IsManBtchNum(Trim(IIf(IsDBNull(oDbDs_ap.GetValue("U_ItemCode", i)), 0, oDbDs_ap.GetValue("U_ItemCode", i)))) = True Then
                                                            oSTOCK.Lines.BatchNumbers.BatchNumber = Trim(oDbDs_ap.GetValue("U_BatchNo", i))
                                                            oSTOCK.Lines.BatchNumbers.Quantity = oDbDs_ap.GetValue("U_OutQty", i)
                                                        End If
                                                        oSTOCK.Lines.Add()
                                                    End If
                                                    ' The row's LineId is collected once, however many
                                                    ' transfer lines the row produced. For example,
                                                    ' LineIds 2 and 5 give the string '2,5,'.
                                                    DocTgd = DocTgd & Trim(oDbDs_ap.GetValue("LineId", i)) & ","
                                                End If
                                            End If
                                        End If

                                        If DocTH = True Then
                                            If Trim(oDbDs_ap.GetValue("U_IsReturn", i)) <> "Y" Then
                                                ' A row joins the return only if it is not yet
                                                ' returned and has U_OResult 'B' with U_OutQty above
                                                ' zero. The quantity is U_OutQty, and each line is
                                                ' tied to the purchase line in U_PurDoc and
                                                ' U_PurLine.
                                                If Trim(oDbDs_ap.GetValue("U_OResult", i)) = "B" AndAlso oDbDs_ap.GetValue("U_OutQty", i) > 0 Then

                                                    GlobalObject.SboApplication.SetStatusBarMessage("正在退货第 " & i + 1 & " 行", SAPbouiCOM.BoMessageTime.bmt_Short, False)

                                                    oPRT.Lines.ItemCode = Trim(oDbDs_ap.GetValue("U_ItemCode", i))
                                                    oPRT.Lines.Quantity = oDbDs_ap.GetValue("U_OutQty", i)
                                                    ' BaseEntry, BaseLine and BaseType together link the
                                                    ' return line to its base purchase document line.
                                                    ' CardCode on the header is taken from the form's
                                                    ' CardCode item.
                                                    oPRT.Lines.BaseEntry = Trim(oDbDs_ap.GetValue("U_PurDoc", i))
                                                    oPRT.Lines.BaseLine = Trim(oDbDs_ap.GetValue("U_PurLine", i))
                                                    oPRT.Lines.BaseType = 20

                                                    If PublicClass.PublicFun.Item_IsManBtchNum(Trim(IIf(IsDBNull(oDbDs_ap.GetValue("U_ItemCode", i)), 0, oDbDs_ap.GetValue("U_ItemCode", i)))) = True Then
                                                        oPRT.Lines.BatchNumbers.BatchNumber = Trim(oDbDs_ap.GetValue("U_BatchNo", i))
                                                        oPRT.Lines.BatchNumbers.Quantity = oDbDs_ap.GetValue("U_OutQty", i)
                                                    End If
                                                    DocThd = DocThd & Trim(oDbDs_ap.GetValue("LineId", i)) & ","
                                                    oPRT.Lines.Add()
                                                End If
                                            End If
                                        End If
                                    End If
                                Next
                                ' Adding '' after the comma-terminated list closes it. For
                                ' example, '2,5,' becomes (2,5,''), which can be used directly in
                                ' an IN clause.
                                DocTgd = "(" & DocTgd & "'')"
                                DocThd = "(" & DocThd & "'')"
                                ' When both documents are needed, the transfer is added first and
                                ' the return only after it succeeds. If the return then fails, the
                                ' rollback also discards the transfer, so either both documents
                                ' are kept or neither is.
                                If DocTG = True And DocTH = True Then
                                    If oSTOCK.Add <> 0 Then
                                        sMessage = ""
                                        GlobalObject.SboCompany.GetLastError(nErr, sMessage)
                                        If GlobalObject.SboCompany.InTransaction Then GlobalObject.SboCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                                        GlobalObject.SboApplication.MessageBox("生成库存过账 失败！" & sMessage, 1, "Ok", "", "")
                                        Exit Sub
                                    Else
                                        Dim strSqlUpd As String
                                        strSqlUpd = ""
                                        ' The transfer's key is read right after its Add, and
                                        ' strSqlUpd is built at once. The later GetNewObjectCode
                                        ' call for the return overwrites sDoc, but strSqlUpd
                                        ' already holds the transfer key.
                                        GlobalObject.SboCompany.GetNewObjectCode(sDoc)
                                        strSqlUpd = " update [@SJ_PDDW1] set u_iscreate = N'Y',U_IMEntry = '" & sDoc & "' where   docentry = '" & SqlText(Trim(oForm.Items.Item("DocEntry").Specific.string)) & "' and LineId in " & DocTgd & " "
                                        If oPRT.Add <> 0 Then
                                            sMessage = ""
                                            GlobalObject.SboCompany.GetLastError(nErr, sMessage)
                                            If GlobalObject.SboCompany.InTransaction Then GlobalObject.SboCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                                            GlobalObject.SboApplication.MessageBox("生成库存过账 失败！" & sMessage, 1, "Ok", "", "")
                                            Exit Sub
                                        Else
                                            Dim strSql1_1 As String
                                            strSql1_1 = ""
                                            GlobalObject.SboCompany.GetNewObjectCode(sDoc)
                                            strSql1_1 = " update [@SJ_PDDW1] set U_IsReturn = N'Y',U_PREntry = '" & sDoc & "' where   docentry = '" & SqlText(Trim(oForm.Items.Item("DocEntry").Specific.string)) & "' and LineId in " & DocThd & " "
                                            ' The IF EXISTS ... SELECT part only returns a result
                                            ' set and changes nothing. The header status becomes
                                            ' 'Y' only when no row of the document has both
                                            ' U_IsCreate and U_IsReturn at 'N' or NULL. For
                                            ' example, a row with only U_IsCreate 'Y' already
                                            ' counts as handled.
                                            strSql1_1 = strSql1_1 & "   IF EXISTS(SELECT TOP 1 1  FROM [@SJ_PDDW1] WHERE DocEntry = '" & SqlText(Trim(oForm.Items.Item("DocEntry").Specific.string)) & "' AND ISNULL(U_IsCreate,'N') <> N'N' AND ISNULL(U_IsReturn,'N') <> N'N')  " & vbLf &
                                                            "SELECT 'TRUE'  " & vbLf &
                                                            "ELSE  " & vbLf &
                                                            "SELECT 'FALSE' "

                                            strSql1_1 = strSql1_1 & "IF NOT EXISTS(SELECT TOP 1 1  FROM [@SJ_PDDW1] WHERE DocEntry = '" & SqlText(Trim(oForm.Items.Item("DocEntry").Specific.string)) & "' AND ISNULL(U_IsCreate,'N') = N'N'  AND ISNULL(U_IsReturn,'N') = N'N') " & vbLf &
                                                                  "UPDATE [@SJ_PDDW] SET U_Status = 'Y' WHERE DocEntry = '" & SqlText(Trim(oForm.Items.Item("DocEntry").Specific.string)) & "' "


                                            ' The transfer rows are marked first, then the return
                                            ' rows and the header. Both statements run inside the
                                            ' open transaction, so the commit saves them together
                                            ' with the posted documents.
                                            oRecordSet.DoQuery(strSqlUpd)
                                            oRecordSet1.DoQuery(strSql1_1)
                                            GlobalObject.SboCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit)
                                            GlobalObject.SboApplication.SetStatusBarMessage("生成库存过账 成功！", SAPbouiCOM.BoMessageTime.bmt_Short, False)

                                        End If
                                    End If

                                ElseIf DocTG = True And DocTH = False Then
                                    ' This is the transfer-only path. The flag updates and the
                                    ' header check are the same as in the combined path, but only
                                    ' U_IsCreate and U_IMEntry are written.
                                    If oSTOCK.Add <> 0 Then
                                        sMessage = ""
                                        GlobalObject.SboCompany.GetLastError(nErr, sMessage)
                                        If GlobalObject.SboCompany.InTransaction Then GlobalObject.SboCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                                        GlobalObject.SboApplication.MessageBox("生成库存过账 失败！" & sMessage, 1, "Ok", "", "")
                                        Exit Sub
                                    Else

                                        Dim strSqlUpd As String
                                        Dim strSql1_1 As String
                                        strSqlUpd = ""
                                        strSql1_1 = ""
                                        GlobalObject.SboCompany.GetNewObjectCode(sDoc)
                                        strSqlUpd = " update [@SJ_PDDW1] set u_iscreate = N'Y',U_IMEntry = '" & sDoc & "' where   docentry = '" & SqlText(Trim(oForm.Items.Item("DocEntry").Specific.string)) & "' and LineId in " & DocTgd & " "

                                        strSql1_1 = strSql1_1 & "   IF EXISTS(SELECT TOP 1 1  FROM [@SJ_PDDW1] WHERE DocEntry = '" & SqlText(Trim(oForm.Items.Item("DocEntry").Specific.string)) & "' AND ISNULL(U_IsCreate,'N') <> N'N' AND ISNULL(U_IsReturn,'N') <> N'N')  " & vbLf &
                                                        "SELECT 'TRUE'  " & vbLf &
                                                        "ELSE  " & vbLf &
                                                        "SELECT 'FALSE' "

                                        strSql1_1 = strSql1_1 & "IF NOT EXISTS(SELECT TOP 1 1  FROM [@SJ_PDDW1] WHERE DocEntry = '" & SqlText(Trim(oForm.Items.Item("DocEntry").Specific.string)) & "' AND ISNULL(U_IsCreate,'N') = N'N'  AND ISNULL(U_IsReturn,'N') = N'N') " & vbLf &
                                                              "UPDATE [@SJ_PDDW] SET U_Status = 'Y' WHERE DocEntry = '" & SqlText(Trim(oForm.Items.Item("DocEntry").Specific.string)) & "' "

                                        oRecordSet.DoQuery(strSqlUpd)
                                        oRecordSet1.DoQuery(strSql1_1)
                                        GlobalObject.SboCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit)
                                        GlobalObject.SboApplication.SetStatusBarMessage("添加库存过账 成功！", SAPbouiCOM.BoMessageTime.bmt_Short, False)


                                    End If


                                ElseIf DocTG = False And DocTH = True Then
                                    ' This is the return-only path. The row update and the header
                                    ' check are joined into one batch and run through oRecordSet
                                    ' alone.
                                    If oPRT.Add <> 0 Then
                                        sMessage = ""
                                        GlobalObject.SboCompany.GetLastError(nErr, sMessage)
                                        If GlobalObject.SboCompany.InTransaction Then GlobalObject.SboCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                                        GlobalObject.SboApplication.MessageBox("生成库存过账 失败！" & sMessage, 1, "Ok", "", "")
                                        Exit Sub
                                    Else
                                        Dim strSqlUpd As String
                                        strSqlUpd = ""
                                        GlobalObject.SboCompany.GetNewObjectCode(sDoc)

                                        strSqlUpd = " update [@SJ_PDDW1] set U_IsReturn = N'Y',U_PREntry = '" & sDoc & "' where   docentry = '" & SqlText(Trim(oForm.Items.Item("DocEntry").Specific.string)) & "' and LineId in " & DocThd & " "

                                        strSqlUpd = strSqlUpd & " IF EXISTS(SELECT TOP 1 1  FROM [@SJ_PDDW1] WHERE DocEntry = '" & SqlText(Trim(oForm.Items.Item("DocEntry").Specific.string)) & "' AND ISNULL(U_IsCreate,'N') <> N'N' AND ISNULL(U_IsReturn,'N') <> N'N')  " & vbLf &
                                                        "SELECT 'TRUE'  " & vbLf &
                                                        "ELSE  " & vbLf &
                                                        "SELECT 'FALSE' "

                                        strSqlUpd = strSqlUpd & "IF NOT EXISTS(SELECT TOP 1 1  FROM [@SJ_PDDW1] WHERE DocEntry = '" & SqlText(Trim(oForm.Items.Item("DocEntry").Specific.string)) & "' AND ISNULL(U_IsCreate,'N') = N'N'  AND ISNULL(U_IsReturn,'N')  =  N'N') " & vbLf &
                                                          "UPDATE [@SJ_PDDW] SET U_Status = 'Y' WHERE DocEntry = '" & SqlText(Trim(oForm.Items.Item("DocEntry").Specific.string)) & "' "

                                        oRecordSet.DoQuery(strSqlUpd)
                                        GlobalObject.SboCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit)
                                        GlobalObject.SboApplication.SetStatusBarMessage("添加库存转储单\采购退货单 成功！", SAPbouiCOM.BoMessageTime.bmt_Short, False)

                                    End If
                                End If
                            Catch ex As Exception
                                ' Any exception ends the transaction with a rollback. This Exit
                                ' Sub, like those in the failure branches above, still passes
                                ' through the Finally, and it skips the reload that follows.
                                GlobalObject.SboCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                                GlobalObject.SboApplication.MessageBox("生成库存过账 失败！" & ex.Message, 1, "Ok", "", "")
                                Exit Sub
                            Finally
                                ' The DI company is disconnected if it is connected, and
                                ' GlobalObject.SboCompany is cleared on every path out of the Try.
                                ' Code that uses GlobalObject.SboCompany afterwards must call
                                ' SetCompany first. GC.Collect is meant to release the COM
                                ' wrappers promptly.
                                If GlobalObject.SboCompany.Connected = True Then
                                    GlobalObject.SboCompany.Disconnect()
                                End If
                                GlobalObject.SboCompany = Nothing
                                System.GC.Collect()
                            End Try

                            Try

                                ' Reached only after a successful commit. It uses the same
                                ' find-mode reload as Confirm, so the form shows the new flags and
                                ' locked rows.
                                oForm.Freeze(True)
                                Dim oldDoc As String
                                oldDoc = oForm.Items.Item("DocNum").Specific.string
                                oForm.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE
                                oForm.Items.Item("DocNum").Enabled = True
                                oForm.Items.Item("DocNum").Specific.string = oldDoc
                                oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                oForm.Items.Item("DocNum").Enabled = False
                                oForm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            Catch ex As Exception

                            Finally
                                oForm.Freeze(False)
                            End Try
                        ElseIf pVal.ItemUID = "Mat1" Then
                            Dim oMat As SAPbouiCOM.Matrix
                            oMat = oForm.Items.Item("Mat1").Specific
                            ' Row 0 is the column header, so only clicks on existing data rows are
                            ' passed to Item_Click_MatrixRow.
                            If pVal.Row > 0 And pVal.Row <= oMat.VisualRowCount Then
                                Call Item_Click_MatrixRow("Mat1", oForm, pVal.Row)
                            End If
                        End If

                    End If
                Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                    ' After a successful press of item 1 in add mode, Set_FormData writes the
                    ' defaults again for the next new document.
                    If pVal.ItemUID = "1" And pVal.BeforeAction = False And pVal.ActionSuccess = True And oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                        Call Set_FormData(oForm)
                    ElseIf pVal.ItemUID = "1" And pVal.BeforeAction = False And pVal.ActionSuccess = True And oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                        Dim oMat As SAPbouiCOM.Matrix
                        Dim oDbDs_ap1 As SAPbouiCOM.DBDataSource
                        Dim sSQL As String

                        Try
                            oMat = oForm.Items.Item("Mat1").Specific
                            oDbDs_ap1 = oForm.DataSources.DBDataSources.Item("@SJ_PDDW1")
                            oForm.Freeze(True)
                            oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)

                            sSQL = ""

                            sSQL = "SELECT ISNULL(U_PurStor,'N') FROM OUSR WHERE USER_CODE = N'" & SqlText(Trim(GlobalObject.sSysUserName)) & "' "
                            GlobalObject.RecordSet = Get_DataRow(sSQL, GlobalObject.Connection, "")
                            If GlobalObject.RecordSet.Length > 0 Then
                                If Trim(GlobalObject.RecordSet(0)(0)) = "N" Then
                                    oForm.Items.Item("Create").Enabled = False
                                Else
                                    oForm.Items.Item("Create").Enabled = True
                                End If
                            End If
                            If oMat.VisualRowCount > 0 Then
                                For i = 1 To oMat.VisualRowCount
                                    If Trim(oDbDs_ap1.GetValue("U_IsCreate", i - 1)) = "Y" Or Trim(oDbDs_ap1.GetValue("U_IsReturn", i - 1)) = "Y" Then
                                        oMat.CommonSetting.SetRowEditable(i, False)
                                    Else
                                        ' These cells are addressed by column index, 1 and 10, not
                                        ' by UID. Reordering the matrix columns in the form XML
                                        ' changes which cells become editable.
                                        oMat.CommonSetting.SetCellEditable(i, 1, True)
                                        oMat.CommonSetting.SetCellEditable(i, 10, True)
                                    End If
                                Next
                            End If
                        Catch ex As Exception
                        Finally
                            oForm.Freeze(False)
                        End Try
                    End If

            End Select
        Catch ex As Exception
            GlobalObject.SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try

    End Sub

    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

        ' Every branch acts on the active form, so it assumes the menu was raised while this form
        ' was in front.
        Dim oForm As SAPbouiCOM.Form = GlobalObject.SboApplication.Forms.ActiveForm


        ' For these menu IDs, after the action, the add and find menus are enabled again. In OK
        ' mode, DocNum, Status and PrtDate are locked, with focus first moved to WL_XL so they can
        ' be disabled. Every branch that changes the form freezes it and thaws it in a Finally.
        If (pVal.MenuUID = "1288" Or pVal.MenuUID = "1289" Or pVal.MenuUID = "1290" Or pVal.MenuUID = "1291") And pVal.BeforeAction = False Then
            Try
                oForm.Freeze(True)
                oForm.EnableMenu("1282", True) '--添加
                oForm.EnableMenu("1281", True) '--查找

                If oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                    oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                    oForm.Items.Item("DocNum").Enabled = False
                    oForm.Items.Item("Status").Enabled = False
                    oForm.Items.Item("PrtDate").Enabled = False
                End If
                oForm.PaneLevel = 1
            Catch ex As Exception

            Finally
                oForm.Freeze(False)
            End Try
        ElseIf pVal.MenuUID = "1282" And pVal.BeforeAction = False Then  '--添加
            Try
                oForm.Freeze(True)
                ' On add, the add menu is disabled and Set_FormData refills the header defaults.
                ' DocNum, Status and PrtDate are locked when the form is in add mode.
                oForm.EnableMenu("1282", False) '--添加
                oForm.EnableMenu("1281", True) '--查找
                Call Set_FormData(oForm)
                If oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                    oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                    oForm.Items.Item("DocNum").Enabled = False
                    oForm.Items.Item("Status").Enabled = False
                    oForm.Items.Item("PrtDate").Enabled = False
                End If
            Catch ex As Exception

            Finally
                oForm.Freeze(False)
            End Try
        ElseIf pVal.MenuUID = "1281" And pVal.BeforeAction = False Then '--查找
            Try
                oForm.Freeze(True)
                oForm.EnableMenu("1282", True) '--添加
                ' In find mode, DocNum, Status and PrtDate are enabled so they can be used as
                ' search fields. The other menu branches lock them again.
                oForm.EnableMenu("1281", False) '--查找
                If oForm.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE Then
                    oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                    oForm.Items.Item("DocNum").Enabled = True
                    oForm.Items.Item("Status").Enabled = True
                    oForm.Items.Item("PrtDate").Enabled = True
                End If
            Catch ex As Exception
            Finally
                oForm.Freeze(False)
            End Try
        ElseIf pVal.MenuUID = "1292" And pVal.BeforeAction = False Then
            oForm = GlobalObject.SboApplication.Forms.ActiveForm
            ' A new matrix row is added through Menu_Add_MatrixRow, with DetePro passed as the
            ' column argument.
            Call Menu_Add_MatrixRow("", "Mat1", oForm, "DetePro", "")
        ElseIf pVal.MenuUID = "1293" Then
            ' Outside Add mode, after the row is removed, pressing 1 saves the deletion straight away.
            If pVal.BeforeAction = False Then '删除行
                If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then oForm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
            ElseIf pVal.BeforeAction = True Then
                ' Deleting a row must be confirmed first. If the user accepts outside add mode,
                ' the form moves to update mode so the deletion is saved. If the user declines,
                ' BubbleEvent False cancels the menu action.
                If Set_MsgBox(GlobalObject.SboApplication, GlobalObject.SBOLanguage, "确认要删除该行?", "Do you want to delete this record?", "是", "否", "Yes", "No") = True Then
                    If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                        oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                    End If
                Else
                    BubbleEvent = False
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Supplies the active form's DocEntry as the layout key, so a printed layout is tied to the
    ''' document being shown.
    ''' </summary>
    Public Sub LayoutKeyInfo(ByRef BOInfo As SAPbouiCOM.LayoutKeyInfo, ByRef BubbleEvent As Boolean)

        Dim oForm As SAPbouiCOM.Form = GlobalObject.SboApplication.Forms.ActiveForm
        BOInfo.LayoutKey = oForm.Items.Item("DocEntry").Specific.string
    End Sub

    ''' <summary>
    ''' Builds the form before the menu action completes, using FormCreate_AddFields on the embedded
    ''' XML resource named by docFormXml. It then applies the user's rights, writes the defaults,
    ''' and only then shows the form.
    ''' </summary>
    Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, ByVal docFormXml As String, ByVal bModule As Boolean)
        If pVal.BeforeAction = True Then
            Dim oForm As SAPbouiCOM.Form

            oForm = FormCreate_AddFields(GlobalObject.SboApplication, System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(docFormXml), GlobalObject.FormCount, GlobalObject.Connection, "", "")
            ' Superusers keep the modes defined in the form. Other users with right "F" from
            ' Get_FormRight get every mode. Any other right opens the form in OK mode with view
            ' support, and 4 is added to SupportedModes.
            If Check_IsSuperUser(GlobalObject.SboApplication.Company.UserName, GlobalObject.Connection) = False Then
                If Get_FormRight("CALRAVEX_PDDW", GlobalObject.SboApplication.Company.UserName, GlobalObject.Connection) = "F" Then
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_All

                Else
                    oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_View
                    oForm.SupportedModes += 4
                End If
            End If
            Call Set_FormData(oForm)
            oForm.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' Writes the header defaults and leaves the form on pane 1. The same method is used by form
    ''' creation, the add menu and a successful add, so every new document starts from the same
    ''' values.
    ''' </summary>
    Private Sub Set_FormData(ByVal oForm As SAPbouiCOM.Form)
        Dim dTime As String
        Dim sUser As String
        dTime = Get_NowDate(GlobalObject.Connection)

        sUser = GlobalObject.SboApplication.Company.UserName

        Try
            oForm.Freeze(True)
            oForm.ReportType = "A022"
            ' U_PrtDate and U_DocUser on @SJ_PDDW receive Get_NowDate's value and the logged-in
            ' user name through Set_ItemValue_DBS, with WL_XL passed as the last argument.
            Set_ItemValue_DBS("U_PrtDate", oForm, dTime, "@SJ_PDDW", "WL_XL")
            Set_ItemValue_DBS("U_DocUser", oForm, sUser, "@SJ_PDDW", "WL_XL")
            oForm.Items.Item("F1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
            oForm.PaneLevel = 1

        Catch ex As Exception
        Finally
            ' As elsewhere in this class, the Catch swallows errors and the Finally always thaws
            ' the form.
            oForm.Freeze(False)
        End Try

    End Sub
End Class
End Namespace
