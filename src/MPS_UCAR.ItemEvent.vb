Imports System.Xml
Imports PublicClass
Imports PublicClass.PublicFun

Namespace MMS
Partial Public Class MPS_UCAR : Inherits BaseForm

    ''' <summary>
    ''' One handler serves every item event of this form and dispatches on pVal.EventType. Resize
    ''' keeps the frame and the vehicle matrix in proportion. Clicks switch panes, open the vehicle
    ''' and delivery-request pick lists, validate before add or update, cancel the document, and
    ''' post deliveries from CreateST. Double-click opens an order summary; item-pressed adjusts
    ''' enabled states after a save or find. Got-focus and choose-from-list on Mat2 swap
    ''' vehicle-trip fields between the header and the selected row, and validate recomputes volume
    ''' and box totals. Any exception that escapes a branch ends up on the status bar.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
#Region ""
        Dim sPath As String
        Dim oForm As SAPbouiCOM.Form
        ' The form is looked up once here so that every branch below can use it; branches that
        ' open a child form reassign oForm to that child.
        oForm = SboApplication.Forms.Item(FormUID)
        ' Form_ModuleHas maps a parent form UID to the UID of a child it opened. While such a
        ' child is registered, the parent's event is suppressed and the child is brought to the
        ' front, so the child behaves like a modal dialog. There is no Return here, so the Select
        ' below still runs for the same event, with BubbleEvent already False.
        If Form_ModuleHas.ContainsKey(pVal.FormUID) Then
            BubbleEvent = False
            ' The stored value is the child's UniqueID. It is converted to a string because
            ' Hashtable returns Object.
            SboApplication.Forms.Item(Form_ModuleHas.Item(pVal.FormUID).ToString).Select()
        End If
#End Region
        'Grid'
        Dim GD1, GD2 As SAPbouiCOM.Grid
        'PaneLevel'
        Dim oStaticText As SAPbouiCOM.StaticText
        Dim oEditText As SAPbouiCOM.EditText
        Dim oCombo As SAPbouiCOM.ComboBox
        ' oMatrix1 is reused for whichever matrix a branch needs, Mat2 on resize and Mat1
        ' elsewhere. oMatrix2 always refers to Mat2.
        Dim oMatrix1, oMatrix2 As SAPbouiCOM.Matrix
        ' dbd1 is usually the header table @SJ_MMSUCAR, but in the VALIDATE branch it is rebound
        ' to the line table @SJ_MMSUCAR1. dbd2 is the lines and dbd3 is @SJ_MMSUCAR2, read row by
        ' row for Mat2.
        Dim dbd1, dbd2, dbd3 As SAPbouiCOM.DBDataSource
        Dim strSQL As String
        ' rsrow1 receives query results whose only use is a Length test for "row exists" checks.
        Dim rsrow1() As DataRow
        Dim MatStr As String
        ' intRow holds the Mat2 row number stored in the header field U_MatRow, which is the row
        ' whose values currently sit in the header fields.
        Dim intRow As Integer
        ' Any exception in the branches below that is not caught locally is shown on the status
        ' bar by the outer Catch, and the event then continues with whatever BubbleEvent value was
        ' set by then.
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_FORM_RESIZE
                    oForm = SboApplication.Forms.Item(FormUID)
                    ' Sizes are recalculated only after SBO has applied the new form size, so the
                    ' Mat1 and F1 positions read here are the final ones.
                    If pVal.BeforeAction = False Then
                        ' The rectangle's right edge is set 5 px past Mat1's right edge. Example:
                        ' RECT.Left 10, Mat1.Left 20, Mat1.Width 500 gives a width of 20 - 10 +
                        ' 500 + 5 = 515, so RECT ends at 525 against Mat1's 520.
                        oForm.Items.Item("RECT").Width = oForm.Items.Item("Mat1").Left - oForm.Items.Item("RECT").Left + oForm.Items.Item("Mat1").Width + 5
                        ' The same rule applies vertically with a 10 px margin below Mat1's bottom
                        ' edge.
                        oForm.Items.Item("RECT").Height = oForm.Items.Item("Mat1").Top - oForm.Items.Item("RECT").Top + oForm.Items.Item("Mat1").Height + 10

                        ' Mat2 keeps a fixed 120 px width and stretches down to 10 px above F1.
                        ' Example: F1.Top 400 and Mat2.Top 100 give a height of 290.
                        oForm.Items.Item("Mat2").Width = 120
                        oForm.Items.Item("Mat2").Height = oForm.Items.Item("F1").Top - oForm.Items.Item("Mat2").Top - 10

                        oMatrix1 = oForm.Items.Item("Mat2").Specific
                        ' The columns are refitted because the matrix height changed while its
                        ' width stayed at 120.
                        oMatrix1.AutoResizeColumns()

                        ' Item "130" is forced back to a height of 2 on every resize.
                        oForm.Items.Item("130").Height = 2
                    End If
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    ' F1 and F2 switch the form's PaneLevel, which shows only the items assigned
                    ' to pane 1 or pane 2.
                    If pVal.BeforeAction = False And pVal.ItemUID = "F1" Then
                        oForm.PaneLevel = 1
                    ElseIf pVal.BeforeAction = False And pVal.ItemUID = "F2" Then
                        oForm.PaneLevel = 2
                    ElseIf pVal.BeforeAction = False And pVal.ItemUID = "CarLoad" Then
                        strSQL = ""
                        ' The alias 车牌号码 becomes the grid column header, because the same SQL is
                        ' later run into the grid's DataTable.
                        strSQL = "SELECT CODE AS 车牌号码 FROM [@SJ_CARN] "
                        ' This first query only tests whether any vehicle exists before a
                        ' pick-list form is opened. Its rows go into the shared global RecordSet.
                        RecordSet = Get_DataRow(strSQL, Connection, "")
                        If RecordSet.Length > 0 Then
                            ' FormCount is passed so that FormCreate can give the new form a
                            ' unique UID (XML uid & "_" & FormCount, as described in
                            ' GlobalObject).
                            oForm = FormCreate(SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.车辆选择清单.xml"), FormCount, "")
                            ' Both directions are registered. Parent to child makes the check at
                            ' the top of this handler redirect the parent's events to the list;
                            ' child to parent lets the list find its parent. Hashtable.Add throws
                            ' on a duplicate key, and the outer Catch reports it.
                            Form_ModuleHas.Add(pVal.FormUID, oForm.UniqueID)
                            Module_FormModuleHas.Add(oForm.UniqueID, pVal.FormUID)
                            rsrow1 = Get_DataRow(strSQL, Connection, "")
                            GD1 = oForm.Items.Item("Grid").Specific
                            ' The grid is bound to the form's own DataTable first, so that
                            ' ExecuteQuery refreshes what the grid shows.
                            GD1.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            Dim DT2 = oForm.DataSources.DataTables.Item("DataTable")
                            ' ExecuteQuery replaces the DataTable's columns and rows with the
                            ' vehicle codes.
                            DT2.ExecuteQuery(strSQL)
                        Else
                            SboApplication.SetStatusBarMessage("未找到车辆信息，请检查主数据!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            ' When [@SJ_CARN] is empty, no form is opened and the user only sees
                            ' the status message.
                            Return
                        End If
                    ElseIf pVal.BeforeAction = False And pVal.ItemUID = "DataLoad" Then

                        ' Loading delivery requests is allowed only while a new document is being
                        ' added. Existing documents cannot be refilled this way.
                        If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                            SboApplication.SetStatusBarMessage("请在添加模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Return
                        End If
                        ' This opens the delivery-request selection form, registered as a child in
                        ' the same way as the vehicle list so that the parent is locked until the
                        ' child closes.
                        oForm = FormCreate(SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.用车申请单_交货请求.xml"), FormCount, "")
                        Form_ModuleHas.Add(pVal.FormUID, oForm.UniqueID)
                        Module_FormModuleHas.Add(oForm.UniqueID, pVal.FormUID)
                        ' These simulated clicks on the new form's DataLoad and CardCode items run
                        ' before the form is made visible.
                        oForm.Items.Item("DataLoad").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                        oForm.Items.Item("CardCode").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                        oForm.Visible = True

                    ElseIf pVal.BeforeAction = True And pVal.ItemUID = "1" Then

                        dbd1 = oForm.DataSources.DBDataSources.Item("@SJ_MMSUCAR")
                        dbd2 = oForm.DataSources.DBDataSources.Item("@SJ_MMSUCAR1")
                        oMatrix1 = oForm.Items.Item("Mat1").Specific
                        ' Validation only applies when data is about to be written. In OK or find
                        ' mode the press passes through unchecked.
                        If oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Or oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE Then
                            ' A blank transport code and "-1" are both treated as "nothing
                            ' chosen".
                            If Trim(dbd1.GetValue("U_TrnspCode", 0)) = "" Or Trim(dbd1.GetValue("U_TrnspCode", 0)) = "-1" Then
                                ' An empty transport code is rejected only when the combo offers
                                ' more than one valid value. Example: with a single valid value
                                ' the save goes on, and the type-specific checks in the Else
                                ' branch are also skipped.
                                If oForm.Items.Item("TrnspCode").Specific.ValidValues.Count > 1 Then
                                    SboApplication.SetStatusBarMessage("请选择派车类型，字段-【装运类型】!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                    oForm.Items.Item("TrnspCode").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                    BubbleEvent = False
                                    Return
                                End If
                            Else
                                ' The transport code's U_Type in OSHP decides whether the vehicle
                                ' fields below are mandatory. A NULL type becomes '' and so
                                ' requires nothing.
                                strSQL = "select isnull(U_Type,'') from OSHP t0 where TrnspCode = '" & Trim(dbd1.GetValue("U_TrnspCode", 0)) & "'"
                                RecordSet = PublicFun.RecordSet(strSQL, Connection, "")
                                If RecordSet.Length > 0 Then
                                    ' Only type "D" requires vehicle, driver, dispatcher and
                                    ' supervisor. The fields are checked in this order, and the
                                    ' first missing one gets focus and ends the save.
                                    If Trim(RecordSet(0)(0)) = "D" Then
                                        If Trim(oForm.Items.Item("CarNO").Specific.String) = "" Then
                                            SboApplication.SetStatusBarMessage("车辆号牌缺失，字段-【车号】!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                            oForm.Items.Item("CarNO").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                            BubbleEvent = False
                                            Return
                                        End If
                                        If Trim(oForm.Items.Item("Driver").Specific.String) = "" Then
                                            SboApplication.SetStatusBarMessage("请选择司机姓名，字段-【司机姓名】!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                            oForm.Items.Item("Driver").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                            BubbleEvent = False
                                            Return
                                        End If
                                        ' Driver is already known to be non-empty at this point,
                                        ' so equal trimmed strings mean the same person was
                                        ' entered as driver and companion. Example: "Zhang" and "
                                        ' Zhang " are rejected.
                                        If Trim(oForm.Items.Item("Driver").Specific.String) = Trim(oForm.Items.Item("Partners").Specific.String) Then
                                            SboApplication.SetStatusBarMessage("司机和同行人重复，请检查!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                            oForm.Items.Item("Partners").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                            BubbleEvent = False
                                            Return
                                        End If
                                        If Trim(oForm.Items.Item("CallName").Specific.String) = "" Then
                                            SboApplication.SetStatusBarMessage("请选择派车人，字段-【派车人】!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                            oForm.Items.Item("CallName").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                            BubbleEvent = False
                                            Return
                                        End If
                                        If Trim(oForm.Items.Item("Competent").Specific.String) = "" Then
                                            SboApplication.SetStatusBarMessage("请选择部门主管，字段-【部门主管】!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                            oForm.Items.Item("Competent").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                            BubbleEvent = False
                                            Return
                                        End If
                                    End If
                                End If
                            End If

                            ' The posting date is required for every transport type, and it is
                            ' checked only after the type-specific fields.
                            If Trim(oForm.Items.Item("DueDate").Specific.String) = "" Then
                                SboApplication.SetStatusBarMessage("实际过账日期不能为空，字段-【过账日期】!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                oForm.Items.Item("DueDate").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                BubbleEvent = False
                                Return
                            End If

                            oMatrix2 = oForm.Items.Item("Mat2").Specific
                            ' A document with no lines is rejected outright. A single line counts
                            ' as empty when its U_SoEntry is blank. With two or more lines,
                            ' U_SoEntry is not checked here.
                            If dbd2.Size = 0 Then
                                SboApplication.SetStatusBarMessage("不允许添加空数据，请选择对应的订单信息!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Return
                            ElseIf dbd2.Size = 1 Then
                                ' IIf evaluates both arguments, so GetValue is called twice. The
                                ' test only turns a DBNull into "" before trimming.
                                If Trim(IIf(IsDBNull(dbd2.GetValue("U_SoEntry", 0)) = True, "", dbd2.GetValue("U_SoEntry", 0))) = "" Then
                                    SboApplication.SetStatusBarMessage("不允许添加空数据，请选择对应的订单信息!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                    BubbleEvent = False
                                    Return
                                End If
                            End If

                        End If
                    ElseIf pVal.BeforeAction = False And pVal.ItemUID = "Cancel" Then

                        ' Cancelling works only on a saved, unmodified document (OK mode), because
                        ' the checks below read the stored rows by DocEntry.
                        If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                            SboApplication.SetStatusBarMessage("请在确定模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Return
                        Else
                            ' Set_MsgBox picks the Chinese or English text by SBOLanguage. Only a
                            ' True result continues; anything else cancels the action.
                            If Set_MsgBox(SboApplication, SBOLanguage, "确认要取消单据?", "Do you want to delete this record?", "是", "否", "Yes", "No") = True Then

                                ' Status B or C (a NULL status counts as A) means the document
                                ' already produced deliveries, so cancelling stops here.
                                strSQL = "select DocEntry from  [@SJ_MMSUCAR] where   DocEntry = '" & Trim(oForm.Items.Item("DocEntry").Specific.string) & "' AND  (ISNULL(U_Status,'A') = N'B' OR ISNULL(U_Status,'A') = N'C') "
                                rsrow1 = Get_DataRow(strSQL, Connection, "")
                                If rsrow1.Length > 0 Then
                                    SboApplication.SetStatusBarMessage("此单据已交货,操作终止!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                    BubbleEvent = False
                                    Return
                                End If

                                ' Any line flagged as delivered (U_IsCreate) or transferred
                                ' (U_IsInvened) also blocks cancelling, even while the header
                                ' status is still A.
                                strSQL = "select DocEntry from  [@SJ_MMSUCAR1] where   DocEntry = '" & Trim(oForm.Items.Item("DocEntry").Specific.string) & "' " & Chr(10) & _
                                         "AND  (ISNULL(U_IsCreate,'N') = N'Y' OR ISNULL(U_IsInvened,'N') = N'Y')  "
                                rsrow1 = Get_DataRow(strSQL, Connection, "")
                                If rsrow1.Length > 0 Then
                                    SboApplication.SetStatusBarMessage("此单据明细数据已经生成过账,操作终止!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                    BubbleEvent = False
                                    Return
                                End If

                                ' Status D means the document is already cancelled. Cancelling
                                ' twice is refused so that the pick quantities below are not
                                ' recalculated again.
                                strSQL = "select DocEntry from  [@SJ_MMSUCAR] where   DocEntry = '" & Trim(oForm.Items.Item("DocEntry").Specific.string) & "' AND  ISNULL(U_Status,'A') = N'D'   "
                                rsrow1 = Get_DataRow(strSQL, Connection, "")
                                If rsrow1.Length > 0 Then
                                    SboApplication.SetStatusBarMessage("此单据已取消完成,不能重复取消!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                    BubbleEvent = False
                                    Return
                                End If

                                Dim StrSQL3 As String = ""
                                StrSQL3 = "update t1 " & Chr(10) & _
                                          "set t1.U_PickQty = isnull(t2.U_Qty,0)   " & Chr(10) & _
                                          "from [@SJ_MMSSDLR1] t1      " & Chr(10) & _
                                          "	inner join [@SJ_MMSSDLR] t0 on t0.DocEntry = t1.DocEntry     " & Chr(10) & _
                                          "	right  join (	select	cast(iat0.U_BaseEntry as nvarchar(30)) + '*' + cast(iat0.U_BaseLine as nvarchar(30)) Doc ,   " & Chr(10) & _
                                          "                        	sum(case when iat1.U_Status = N'D' or iat0.DocEntry = '" & Trim(oForm.Items.Item("DocEntry").Specific.String) & "' then 0  else ISNULL(iat0.U_Qty,0) end ) U_Qty      " & Chr(10) & _
                                          "					from [@SJ_MMSUCAR1] iat0    " & Chr(10) & _
                                          "						inner join [@SJ_MMSUCAR] iat1 on iat0.DocEntry = iat1.DocEntry   " & Chr(10) & _
                                          "					where cast(iat0.U_BaseEntry as nvarchar(30)) + '*' + cast(iat0.U_BaseLine as nvarchar(30))    " & Chr(10) & _
                                          "						in (	select cast(ict0.U_BaseEntry as nvarchar(30)) + '*' + cast(ict0.U_BaseLine as nvarchar(30))  " & Chr(10) & _
                                          "                        		from [@SJ_MMSUCAR1] ict0    " & Chr(10) & _
                                          "                        		where ict0.DocEntry =  '" & Trim(oForm.Items.Item("DocEntry").Specific.String) & "'    " & Chr(10) & _
                                          "                        			and ict0.U_BaseEntry is not null  " & Chr(10) & _
                                          "									and ict0.U_BaseEntry <> ''  " & Chr(10) & _
                                          "                        			and ict0.U_BaseLine is not null " & Chr(10) & _
                                          "									and ict0.U_BaseLine <> ''  " & Chr(10) & _
                                          "								)   " & Chr(10) & _
                                          "						and iat0.U_BaseType = N'SJ_SDLR' " & Chr(10) & _
                                          "					group by cast(iat0.U_BaseEntry as nvarchar(30)) + '*' + cast(iat0.U_BaseLine as nvarchar(30))   " & Chr(10) & _
                                          "					) T2 on cast(t1.DocEntry  as nvarchar(30)) + '*' + cast(t1.LineId  as nvarchar(30)) = t2.Doc  "

                                ' The status update is appended to the same batch, so the pick
                                ' quantities and the cancelled flag are sent in one call.
                                StrSQL3 += " UPDATE [@SJ_MMSUCAR] SET U_Status = 'D' WHERE DocEntry = '" & Trim(oForm.Items.Item("DocEntry").Specific.String) & "'"

                                ' The batch runs over the OleDb connection, not through the DI
                                ' API. The returned rows are ignored.
                                PublicFun.RecordSet(StrSQL3, Connection, "")
                                Try
                                    ' A failure while activating menu item 1304 is swallowed, so
                                    ' the success message still appears.
                                    SboApplication.ActivateMenuItem(CStr(1304))
                                Catch ex As Exception
                                End Try
                                SboApplication.SetStatusBarMessage("派车单取消成功!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            Else
                                BubbleEvent = False
                                Return
                            End If

                        End If

                    ElseIf pVal.BeforeAction = False And pVal.ItemUID = "Mat1" Then

                        oMatrix1 = oForm.Items.Item("Mat1").Specific
                        ' Row 0 is the column title, and rows past VisualRowCount are not real
                        ' lines, so only clicks on existing data rows are passed to
                        ' Item_Click_MatrixRow.
                        If pVal.Row > 0 And pVal.Row <= oMatrix1.VisualRowCount Then
                            Call Item_Click_MatrixRow("Mat1", oForm, pVal.Row)
                        End If

                    ElseIf pVal.BeforeAction = False And pVal.ItemUID = "CreateST" Then

                        ' CreateST's Enabled state is set from the user's U_ProPost flag in the
                        ' ITEM_PRESSED branch, so this is the per-user permission gate for
                        ' posting.
                        If oForm.Items.Item("CreateST").Enabled Then
                            Dim strSQL1 As String = ""
                            Dim htColumn As New Hashtable
                            ' ItemHT maps an item code to True when the item is batch-managed.
                            Dim ItemHT As New Hashtable
                            Dim whsHT As New Hashtable
                            Dim marketHT As New Hashtable
                            Dim Competent1 As String = ""
                            Dim rsrow2() As DataRow
                            Dim rsrow5() As DataRow
                            Dim rsrow6() As DataRow
                            Dim rsrow7() As DataRow
                            Dim rsrow8() As DataRow
                            Dim StrSQL2 As String = ""
                            Dim srr1 As SAPbobsCOM.Recordset
                            ' srr2 is a DI recordset, so the line-flag UPDATEs it runs take part
                            ' in the DI transaction opened for each delivery.
                            Dim srr2 As SAPbobsCOM.Recordset
                            Dim oDelivery, oInvoice, oInvoice1 As SAPbobsCOM.Documents
                            Dim oTrfDP As SAPbobsCOM.StockTransfer
                            Dim MaxLine As Double = 0
                            Dim CreateQty As Double = 0
                            Dim sql As String = ""
                            Dim sqlMore As String = ""
                            Dim sqlLine As String = ""
                            ' Posting reads the saved rows by DocEntry, so unsaved edits would be
                            ' ignored. The form must therefore be in OK mode.
                            If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                                SboApplication.SetStatusBarMessage("请在确定模式下操作！ ", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Return
                            End If
                            ' Status B is checked on the combo first, and then again in the
                            ' database below.
                            If Trim(oForm.Items.Item("Status").Specific.Selected.Value) = "B" Then
                                SboApplication.SetStatusBarMessage("该单据已创建交货，不允许进行此操作！ ", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Return
                            End If
                            If Trim(oForm.Items.Item("Status").Specific.Selected.Value) = "C" Then
                                SboApplication.SetStatusBarMessage("该单据已经交货且已进行费用确认，不允许进行此操作！  ", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Return
                            End If

                            ' The same statuses are re-read from [@SJ_MMSUCAR] by DocNum, so a
                            ' stored status that differs from what the form displays still stops
                            ' the posting.
                            sql = "select DocNum from  [@SJ_MMSUCAR] where   DocNum = '" & Trim(oForm.Items.Item("DocNum").Specific.string) & "' AND  U_Status = N'B' "
                            rsrow5 = Get_DataRow(sql, Connection, "")
                            If rsrow5.Length > 0 Then
                                SboApplication.SetStatusBarMessage("该单据已创建交货,操作终止!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Return
                            End If

                            sql = "select DocNum from  [@SJ_MMSUCAR] where   DocNum = '" & Trim(oForm.Items.Item("DocNum").Specific.string) & "' AND  U_Status = N'C' "
                            rsrow6 = Get_DataRow(sql, Connection, "")
                            If rsrow6.Length > 0 Then
                                SboApplication.SetStatusBarMessage("该单据已经生成交货且已进行费用确认,操作终止!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Return
                            End If

                            sql = "select DocNum from  [@SJ_MMSUCAR] where   DocNum = '" & Trim(oForm.Items.Item("DocNum").Specific.string) & "' AND  U_Status = N'D' "
                            rsrow7 = Get_DataRow(sql, Connection, "")
                            If rsrow7.Length > 0 Then
                                SboApplication.SetStatusBarMessage("该单据已已取消,操作终止!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Return
                            End If

                            ' The posting date becomes the delivery's DocDate, so it must be
                            ' filled before anything is created.
                            If Trim(oForm.Items.Item("DueDate").Specific.String) = "" Then
                                SboApplication.SetStatusBarMessage("实际过账日期不能为空，字段-【过账日期】!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                oForm.Items.Item("DueDate").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                BubbleEvent = False
                                Return
                            End If

                            ' For each item and warehouse, sums the quantities of lines not yet
                            ' delivered (excluding sales-BOM parents, TreeType S) and compares the
                            ' total with OnHand for stock items only. Example: lines of 30 and 25
                            ' against OnHand 50 give 55 > 50, so posting is blocked. Pairs with no
                            ' OITW row drop out of the INNER JOIN and are not checked.
                            sql = "SELECT TOP 1 ISNULL(T0.U_ItemCode,'') U_ItemCode,ISNULL(T0.U_WhsCode,'') U_WhsCode,ISNULL(T0.SUMQty,0) SUMFrQty,ISNULL(T1.OnHand,'') OnHand  " & Chr(10) & _
                                  "FROM (  " & Chr(10) & _
                                  "		SELECT U_ItemCode ,U_WhsCode ,SUM(U_Qty) SUMQty    " & Chr(10) & _
                                  "		FROM [@SJ_MMSUCAR1]  " & Chr(10) & _
                                  "		WHERE DocEntry = " & Trim(oForm.Items.Item("DocEntry").Specific.String) & "  " & _
                                  "AND ISNULL(U_IsCreate,N'N') = N'N' AND ISNULL(U_TreeType,N'N') <> N'S' and isnull(U_ItemCode,'')<>''" & Chr(10) & _
                                  "		GROUP BY  U_ItemCode,U_WhsCode  " & Chr(10) & _
                                  "	   ) T0   " & Chr(10) & _
                                  "	   INNER JOIN   " & Chr(10) & _
                                  "	   (  " & Chr(10) & _
                                  "		SELECT ItemCode,WhsCode,OnHand   " & Chr(10) & _
                                  "		FROM OITW  " & Chr(10) & _
                                  "		) T1 ON T0.U_ItemCode = T1.ItemCode AND T0.U_WhsCode = T1.WhsCode  " & Chr(10) & _
                                  "		inner join OITM t2 on t2.itemcode = t0.U_ItemCode  " & Chr(10) & _
                                  "WHERE T0.SUMQty>T1.OnHand and t2.InvntItem = 'Y' "
                            RecordSet = Get_DataRow(sql, Connection, "")
                            If RecordSet.Length > 0 Then
                                ' Only the first shortfall found (TOP 1) is reported. The user
                                ' fixes it and retries to see any further one.
                                SboApplication.SetStatusBarMessage("物料-[" & Trim(RecordSet(0).Item("U_ItemCode")) & "]在仓库[" & Trim(RecordSet(0).Item("U_WhsCode")) & "]中的存货量[" & CDbl(RecordSet(0).Item("OnHand")) & "] 小于本次出货数量[" & CDbl(RecordSet(0).Item("SUMFrQty")) & "]！  ", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Return
                            End If

                            ' The confirmation comes after every validation, so the user is only
                            ' asked about a document that can actually be posted. Declining leaves
                            ' everything unchanged.
                            If Set_MsgBox(SboApplication, SBOLanguage, "当前操作完成后不能返回，确认要创建交货?", "Do you want to Create delivery?", "是", "否", "Yes", "No") = True Then

                            Else
                                BubbleEvent = False
                                Return
                            End If

                            oMatrix1 = oForm.Items.Item("Mat1").Specific
                            dbd1 = oForm.DataSources.DBDataSources.Item("@SJ_MMSUCAR")
                            dbd2 = oForm.DataSources.DBDataSources.Item("@SJ_MMSUCAR1")


                            ' Without line rows there is nothing to deliver, and the "no detail
                            ' data" message further down is shown.
                            If dbd2.Size > 0 Then

                                '检查交货日期  检查行数据是否符合交货条件! 
                                sqlLine = "SELECT TOP 1 T0.U_CardCode   " & Chr(10) & _
                                            "FROM [@SJ_MMSUCAR1] T0     " & Chr(10) & _
                                            "WHERE T0.DocEntry = '" & Trim(oForm.Items.Item("DocEntry").Specific.String) & "' AND   ISNULL(T0.U_Qty,0) >0 AND ISNULL(U_IsCreate,'N') <> 'Y' "
                                ' Posting continues only if some line still has a positive
                                ' quantity and is not yet flagged as delivered.
                                rsrow8 = Get_DataRow(sqlLine, Connection, "")

                                If rsrow8.Length > 0 Then

                                    SboApplication.SetStatusBarMessage("开始创建销售交货，请稍等... ...！ ", SAPbouiCOM.BoMessageTime.bmt_Short, False)

                                    ''检查物料是否存在批次    制作交货的时候,检查库存值 
                                    sql = "SELECT DISTINCT T0.U_ItemCode, " & Chr(10) & _
                                            "				CASE	WHEN ISNULL(T1.MngMethod,'R') = 'A' AND ISNULL(ManBtchNum,'N') = 'Y' THEN 'True' " & Chr(10) & _
                                            "						ELSE 'False'  " & Chr(10) & _
                                            "						END 'IsBath' " & Chr(10) & _
                                            "FROM [@SJ_MMSUCAR1] T0  LEFT JOIN OITM T1 ON T0.U_ItemCode = T1.ItemCode " & Chr(10) & _
                                            "WHERE T0.DocEntry = '" & Trim(oForm.Items.Item("DocEntry").Specific.String) & "' AND ISNULL(T0.U_ItemCode,'') <> '' "
                                    ' DISTINCT on item and flag yields one row per item. An item
                                    ' counts as batch-managed only when MngMethod is 'A' and
                                    ' ManBtchNum is 'Y'.
                                    RecordSet = Get_DataRow(sql, Connection, "")
                                    If RecordSet.Length > 0 Then
                                        For L As Integer = 0 To RecordSet.Length - 1
                                            ' The ContainsKey test keeps Hashtable.Add from
                                            ' throwing if an item code appears twice after
                                            ' trimming.
                                            If ItemHT.ContainsKey(Trim(RecordSet(L).Item("U_ItemCode"))) = False Then
                                                ItemHT.Add(Trim(RecordSet(L).Item("U_ItemCode")), CBool(RecordSet(L).Item("IsBath")))
                                            End If
                                        Next
                                    End If

                                    '==================================================================================================接口制作单据================================================================================================================
                                    sql = "SELECT DISTINCT T1.DocEntry as [销售订单] " & Chr(10) & _
                                          "FROM [@SJ_MMSUCAR1] T0   " & Chr(10) & _
                                          "	inner join RDR1 T1 ON T0.U_SoEntry = T1.DocEntry  " & Chr(10) & _
                                          "WHERE T0.DocEntry = '" & Trim(oForm.Items.Item("DocEntry").Specific.String) & "' AND ISNULL(T1.TreeType,'') = 'S' "
                                    rsrow5 = Get_DataRow(sql, Connection, "")
                                    If rsrow5.Length > 0 Then
                                        For K As Integer = 0 To rsrow5.Length - 1
                                            If marketHT.ContainsKey(Trim(rsrow5(K).Item("销售订单"))) = False Then
                                                marketHT.Add(Trim(rsrow5(K).Item("销售订单")), 1)
                                            End If
                                        Next
                                    End If

                                    ' SboCompany is reconnected before any DI business object is
                                    ' requested, so the documents below are created on a live
                                    ' company connection.
                                    PublicFun.SetCompany(True, SboApplication, SboCompany)
                                    ' j counts processed customer/order groups for the progress
                                    ' text. DocNum receives the key of each newly added document.
                                    Dim j As Integer = 0
                                    Dim DocNum As String = ""
                                    Dim isSuccess2 As Boolean = False
                                    ' uSoEntryString collects quoted "SoEntry*SoLine" keys of the
                                    ' order lines put on the current delivery. It is reset for
                                    ' every group.
                                    Dim uSoEntryString As String = ""
                                    Dim Stock_Str As String = ""
                                    Dim U_SDOrder As String = ""
                                    ' One delivery is created per customer and sales order.
                                    ' Example: lines for order 100 (qty 5 and 3) and order 101
                                    ' (qty 2), all for the same customer, give two groups and two
                                    ' deliveries.
                                    StrSQL2 = "SELECT	T0.U_CardCode, " & Chr(10) & _
                                              "		ISNULL(T0.U_SoEntry,'') as '销售订单', " & Chr(10) & _
                                              "		SUM(ISNULL(T0.U_Qty,0)) '交货数量'  " & Chr(10) & _
                                              "FROM [@SJ_MMSUCAR1] T0 LEFT JOIN ORDR T1 ON T0.U_SoEntry = T1.DocEntry   " & Chr(10) & _
                                              "WHERE T0.DocEntry	= '" & Trim(oForm.Items.Item("DocEntry").Specific.String) & "'  " & Chr(10) & _
                                              "	AND ISNULL(T0.U_SoEntry,'') <> N''  " & Chr(10) & _
                                              "	AND ISNULL(T0.U_SoLine,'') <> N''  " & Chr(10) & _
                                              "	AND ISNULL(T0.U_Qty,0) >0  " & Chr(10) & _
                                              "	AND ISNULL(t0.U_IsCreate,'N') <> 'Y' " & Chr(10) & _
                                              "GROUP BY T0.U_CardCode,T0.U_SoEntry  "
                                    rsrow2 = Get_DataRow(StrSQL2, Connection, "")
                                    If rsrow2.Length > 0 Then
                                        For n As Integer = 0 To rsrow2.Count - 1

                                            ' Each group has its own Try and transaction. A
                                            ' failure rolls back only the current group and
                                            ' returns, while deliveries already committed for
                                            ' earlier groups remain.
                                            Try
                                                ' Fresh DI objects are fetched for every group, so
                                                ' lines added for one delivery never carry over into
                                                ' the next.
                                                oDelivery = SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oDeliveryNotes)
                                                oTrfDP = SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oStockTransfer)
                                                srr1 = SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                                                srr2 = SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

                                                ' The delivery add and the line-flag UPDATE run
                                                ' through srr2 inside this transaction, so both are
                                                ' committed or rolled back together.
                                                SboCompany.StartTransaction()

                                                Dim rs_Sale As Boolean = False
                                                Dim rs_Stock As Boolean = False
                                                Stock_Str = ""
                                                uSoEntryString = ""
                                                U_SDOrder = ""

                                                ' rs_Sale becomes True when the group's summed
                                                ' quantity is positive, which the grouping query's
                                                ' U_Qty > 0 filter already ensures for every row it
                                                ' returns.
                                                If CDbl(rsrow2(n).Item("交货数量")) > 0 Then
                                                    rs_Sale = True
                                                    rs_Stock = False
                                                End If

                                                j = j + 1
                                                ' The progress reads like 2/3 for the second of
                                                ' three customer/order groups.
                                                SboApplication.SetStatusBarMessage("正在创建 销售交货【" & j & "/" & rsrow2.Count & "】！ ", SAPbouiCOM.BoMessageTime.bmt_Short, False)

                                                If rs_Sale = True Then
                                                    oDelivery.CardCode = Trim(rsrow2(n).Item("U_CardCode"))
                                                    ' DocDate takes the form's displayed posting-date
                                                    ' string. Due date and tax date use the current
                                                    ' time.
                                                    oDelivery.DocDate = oForm.Items.Item("DueDate").Specific.String
                                                    oDelivery.DocDueDate = Now()
                                                    oDelivery.TaxDate = Now()
                                                End If

                                                If rs_Stock = True Then
                                                    ''业务伙伴编码不一样---针对仓改销调拨单
                                                    ''代码要改的地方却是在仓库编码那里  调拨的部分
                                                    If rsrow2(n).Item("源公司") = "陈村" Then
                                                        oTrfDP.CardCode = "CCCX"
                                                    Else
                                                        oTrfDP.CardCode = Trim(rsrow2(n).Item("U_CardCode"))
                                                    End If
                                                    oTrfDP.DocDate = oForm.Items.Item("DueDate").Specific.String
                                                    oTrfDP.TaxDate = Now()
                                                End If

                                                ' The first half of the union sums plain order lines
                                                ' (TreeType not S or I) per order line, taking
                                                ' VisOrder and VatGroup from RDR1. The second half
                                                ' full-joins the car's BOM lines with every S/I line
                                                ' of the order, if that order still has an open S/I
                                                ' line, so each kit line appears with SUMQty 0 where
                                                ' the car has none. The result is sorted by order
                                                ' and VisOrder, so delivery lines follow the order's
                                                ' sequence.
                                                sql = "select  t0.U_CardCode,t0.U_SoEntry,t0.U_SoLine,t1.VisOrder,t0.U_ItemCode,sum(isnull(t0.U_Qty,0)) SUMQty,t1.VatGroup  " & Chr(10) & _
                                                      "from [@SJ_MMSUCAR1] t0   " & Chr(10) & _
                                                      "	inner join RDR1 t1 on t1.DocEntry = t0.U_SoEntry and t1.LineNum = t0.U_SoLine    " & Chr(10) & _
                                                      "where convert(nvarchar(30),t0.DocEntry) = N'" & Trim(oForm.Items.Item("DocEntry").Specific.String) & "'    " & Chr(10) & _
                                                      "	and isnull(t0.U_SoEntry,N'') <> N''    " & Chr(10) & _
                                                      "	and isnull(t0.U_SoLine,N'') <> N''   " & Chr(10) & _
                                                      "	and isnull(t0.U_CardCode,N'') = N'" & Trim(rsrow2(n).Item("U_CardCode")) & "'   " & Chr(10) & _
                                                      "	and isnull(t0.U_SoEntry,N'') = N'" & Trim(rsrow2(n).Item("销售订单")) & "'   " & Chr(10) & _
                                                      "	and isnull(t0.U_TreeType,N'') not in ( N'S',N'I')  " & Chr(10) & _
                                                      "group by t0.U_CardCode,t0.U_ItemCode,t0.U_SoEntry,t0.U_SoLine,t1.VisOrder,t1.VatGroup      " & Chr(10) & _
                                                      "union all  " & Chr(10) & _
                                                      "select	t1.CardCode,  " & Chr(10) & _
                                                      "		t1.DocEntry,  " & Chr(10) & _
                                                      "		t1.LineNum,  " & Chr(10) & _
                                                      "		t1.VisOrder,  " & Chr(10) & _
                                                      "		case when t0.U_ItemCode is not null then t0.U_ItemCode else t1.ItemCode end as U_ItemCode,  " & Chr(10) & _
                                                      "		case when t0.SUMQty is null then 0 else t0.SUMQty end as SUMQty,t1.VatGroup  " & Chr(10) & _
                                                      "from (	select	iat0.U_CardCode,iat0.U_ItemCode,iat0.U_SoEntry,iat0.U_SoLine,  " & Chr(10) & _
                                                      "				sum(isnull(iat0.U_Qty,0)) SUMQty    " & Chr(10) & _
                                                      "		from [@SJ_MMSUCAR1] iat0     " & Chr(10) & _
                                                      "		where convert(nvarchar(30),iat0.DocEntry) = N'" & Trim(oForm.Items.Item("DocEntry").Specific.String) & "'    " & Chr(10) & _
                                                      "			and isnull(iat0.U_SoEntry,N'') <> N''    " & Chr(10) & _
                                                      "			and isnull(iat0.U_SoLine,N'') <> N''   " & Chr(10) & _
                                                      "			and isnull(iat0.U_CardCode,N'') = N'" & Trim(rsrow2(n).Item("U_CardCode")) & "'    " & Chr(10) & _
                                                      "			and isnull(iat0.U_SoEntry,N'') = N'" & Trim(rsrow2(n).Item("销售订单")) & "'   " & Chr(10) & _
                                                      "			and isnull(iat0.U_TreeType,N'')  IN ( N'S',N'I')   " & Chr(10) & _
                                                      "		group by iat0.U_CardCode,iat0.U_ItemCode,iat0.U_SoEntry,iat0.U_SoLine   " & Chr(10) & _
                                                      "		) t0  " & Chr(10) & _
                                                      "		full join   " & Chr(10) & _
                                                      "		(	select iat0.CardCode,iat0.DocEntry,iat1.LineNum,iat1.VisOrder,iat1.ItemCode,iat1.VatGroup  " & Chr(10) & _
                                                      "			from ORDR iat0 inner join rdr1 iat1 on iat0.docentry = iat1.docentry  " & Chr(10) & _
                                                      "			where iat0.DocEntry = '" & Trim(rsrow2(n).Item("销售订单")) & "'  and  iat1.TreeType  IN ( N'S',N'I')   " & Chr(10) & _
                                                      "			and exists ( select 1 from RDR1 iat1 where iat1.DocEntry = '" & Trim(rsrow2(n).Item("销售订单")) & "' and iat1.LineStatus = 'O' and iat1.TreeType  IN ( N'S',N'I'))   " & Chr(10) & _
                                                      "			) t1 on t0.U_SoEntry = t1.DocEntry  and t0.U_SoLine = t1.LineNum  " & Chr(10) & _
                                                      "order by t0.U_SoEntry,t1.VisOrder "


                                                rsrow6 = Get_DataRow(sql, Connection, "")
                                                If rsrow6.Length > 0 Then

                                                    Dim strLine As String = ""

                                                    For m As Integer = 0 To rsrow6.Length - 1


                                                        ' Rows with a positive quantity go through stock
                                                        ' handling (batch or plain). Rows at zero, typically
                                                        ' unrequested kit lines from the second half of the
                                                        ' query, are still added further down as base-linked
                                                        ' lines.
                                                        If rsrow6(m).Item("SUMQty") > 0 Then

                                                            ''==============================创建库存转储字段======================================================================================================
                                                            StrSQL2 = "SELECT ISNULL(U_SoEntry,'') AS U_SoEntry,ISNULL(U_SoLine,'') AS U_SoLine,MAX(DocEntry) AS DocEntry,MAX(LineId) AS LineId,MAX(ISNULL(U_FrWhsCode,'')) AS U_FrWhsCode ,MAX(ISNULL(U_WhsCode,'')) AS U_WhsCode ,SUM(ISNULL(U_Qty,0)) SUMQty ,SUM(ISNULL(U_FrQty,0))-SUM(ISNULL(U_Qty,0)) SUMBackQty    " & Chr(10) & _
                                                                      "FROM [@SJ_MMSUCAR1]    " & Chr(10) & _
                                                                      "WHERE DocEntry	= '" & Trim(oForm.Items.Item("DocEntry").Specific.String) & "'  " & Chr(10) & _
                                                                      "AND ISNULL(U_SoEntry,'') <> N'' AND ISNULL(U_SoLine,'') <> N''  " & Chr(10) & _
                                                                      "AND ISNULL(U_CardCode,'') = '" & Trim(rsrow2(n).Item("U_CardCode")) & "'  " & Chr(10) & _
                                                                      "AND ISNULL(U_ItemCode,'') = '" & Trim(rsrow6(m).Item("U_ItemCode")) & "'  " & Chr(10) & _
                                                                      "AND ISNULL(U_SoEntry,'') = '" & Trim(rsrow6(m).Item("U_SoEntry")) & "'  " & Chr(10) & _
                                                                      "AND ISNULL(U_SoLine,'') = '" & Trim(rsrow6(m).Item("U_SoLine")) & "'  " & Chr(10) & _
                                                                      "GROUP BY U_ItemCode,U_SoEntry,U_SoLine ORDER BY U_ItemCode "
                                                            ' The aggregate is grouped by the same
                                                            ' item/order/line keys it filters on. It returns the
                                                            ' summed quantity, the largest DocEntry and LineId,
                                                            ' warehouse codes and SUMBackQty = U_FrQty - U_Qty.
                                                            ' Example: FrQty 10 and Qty 7 give SUMBackQty 3.
                                                            rsrow7 = Get_DataRow(StrSQL2, Connection, "")

                                                            Dim rsrow8B() As DataRow             ''批次库存 )
                                                            ' IsAppend is declared with an initializer inside
                                                            ' the loop, so it starts as False again for every
                                                            ' order row.
                                                            Dim IsAppend As Boolean = False          '是否已Append  处理过了
                                                            Dim Qty As Double = 0                ''批次数量 )
                                                            Dim Qty1 As Double = 0               ''批次数量 )
                                                            sql = "SELECT ISNULL(MngMethod,'R'),ISNULL(ManBtchNum,'N')  FROM OITM where ItemCode = '" & Trim(rsrow6(m).Item("U_ItemCode")) & "'"
                                                            RecordSet = Get_DataRow(sql, Connection, "")
                                                            If RecordSet.Length > 0 Then
                                                                ' Batch handling applies only when the item is both
                                                                ' managed by method 'A' and flagged ManBtchNum 'Y'.
                                                                ' Every other item takes the plain path further
                                                                ' down.
                                                                If Trim(RecordSet(0)(0)) = "A" AndAlso Trim(RecordSet(0)(1)) = "Y" Then

                                                                    ' Lists the batches with positive stock in the
                                                                    ' warehouse that Get_WarehouseCode("B", "") returns,
                                                                    ' sorted by batch number, so allocation starts with
                                                                    ' the lowest batch number.
                                                                    sql = " select t2.DistNumber, t1.Quantity from OBTQ t1 left join OBTN t2 on t1.ItemCode = t2.ItemCode and t1.SysNumber = t2.SysNumber " & Chr(10) & _
                                                                          " where t1.Quantity > 0 and t1.WhsCode = '" & Get_WarehouseCode("B", "") & "' and t1.ItemCode = '" & Trim(rsrow6(m).Item("U_ItemCode")) & "' Order by t2.DistNumber "
                                                                    rsrow8B = Get_DataRow(sql, Connection, "")
                                                                    ''====================================================================================================================================================================================================================
                                                                    Dim BatIndex As Integer = 0
                                                                    ' BatchQuantity is the amount already taken from the
                                                                    ' current batch by earlier allocations, so the next
                                                                    ' line starts with what is left of that batch.
                                                                    Dim BatchQuantity As Double = 0
                                                                    ' When this warehouse holds no batch stock for the
                                                                    ' item, no delivery line is written for it at all.
                                                                    If rsrow8B.Length > 0 Then
                                                                        If rs_Sale = True Then
                                                                            For kc = 0 To rsrow7.Length - 1
                                                                                '销售交货'
                                                                                If IsAppend = False Then
                                                                                    ' Only aggregates with a positive quantity become
                                                                                    ' delivery lines.
                                                                                    If CDbl(rsrow7(kc).Item("SUMQty")) > 0 Then
                                                                                        ' The key is recorded before the line is built, so
                                                                                        ' that after a successful add the matching car lines
                                                                                        ' can be flagged as delivered.
                                                                                        uSoEntryString &= "'" & Trim(rsrow7(kc).Item("U_SoEntry")) & "*" & Trim(rsrow7(kc).Item("U_SoLine")) & "',"
                                                                                        ' BaseType 17 with BaseEntry/BaseLine links the
                                                                                        ' delivery line to the sales-order line given by
                                                                                        ' U_SoEntry/U_SoLine, the same line the query joined
                                                                                        ' in RDR1.
                                                                                        oDelivery.Lines.BaseEntry = Trim(rsrow7(kc).Item("U_SoEntry"))
                                                                                        oDelivery.Lines.BaseLine = Trim(rsrow7(kc).Item("U_SoLine"))
                                                                                        oDelivery.Lines.BaseType = "17"
                                                                                        oDelivery.Lines.ItemCode = Trim(rsrow6(m).Item("U_ItemCode"))
                                                                                        oDelivery.Lines.VatGroup = Trim(rsrow6(m).Item("VatGroup"))
                                                                                        ' Batch lines always ship from the same warehouse
                                                                                        ' the batch query used, not from the car line's
                                                                                        ' U_WhsCode.
                                                                                        oDelivery.Lines.WarehouseCode = Get_WarehouseCode("B", "")
                                                                                        oDelivery.Lines.Quantity = rsrow7(kc).Item("SUMQty")
                                                                                        Qty = rsrow7(kc).Item("SUMQty")

                                                                                        ' Allocation walks the batches, taking whole batches
                                                                                        ' until the rest fits. Example: batches A=5, B=10
                                                                                        ' and Qty 8 take all 5 of A (Qty 3, move to B), then
                                                                                        ' 3 of B (BatchQuantity 3) and add the line. A later
                                                                                        ' line then continues from B with 7 left.
                                                                                        For BatIndex2 As Integer = BatIndex To rsrow8B.Length - 1

                                                                                            ' The remaining quantity fits into what is left of
                                                                                            ' the current batch. It is assigned, the line is
                                                                                            ' completed with Lines.Add, and the loop ends.
                                                                                            If Qty <= (rsrow8B(BatIndex).Item("Quantity") - BatchQuantity) AndAlso Qty > 0 Then
                                                                                                oDelivery.Lines.BatchNumbers.BatchNumber = rsrow8B(BatIndex).Item(0)
                                                                                                oDelivery.Lines.BatchNumbers.Quantity = Qty
                                                                                                BatchQuantity += Qty
                                                                                                Qty = 0
                                                                                                oDelivery.Lines.Add()
                                                                                                Exit For
                                                                                            ElseIf Qty > (rsrow8B(BatIndex).Item("Quantity") - BatchQuantity) Then
                                                                                                oDelivery.Lines.BatchNumbers.BatchNumber = rsrow8B(BatIndex).Item(0)
                                                                                                oDelivery.Lines.BatchNumbers.Quantity = rsrow8B(BatIndex).Item("Quantity") - BatchQuantity
                                                                                                Qty = Qty - (rsrow8B(BatIndex).Item("Quantity") - BatchQuantity)
                                                                                                BatchQuantity = 0
                                                                                                ' A new batch row is opened only while quantity is
                                                                                                ' still unassigned. The row for the next batch is
                                                                                                ' then filled on the next pass.
                                                                                                If Qty <> 0 Then oDelivery.Lines.BatchNumbers.Add()
                                                                                                BatIndex = BatIndex + 1
                                                                                            End If

                                                                                        Next

                                                                                        ''===================================================================================================================
                                                                                    End If
                                                                                End If
                                                                            Next
                                                                        End If
                                                                        IsAppend = True
                                                                        If rs_Stock = True Then
                                                                            For q1 As Integer = 0 To rsrow7.Length - 1
                                                                                '调拨'
                                                                                If IsAppend = True Then
                                                                                    If CDbl(rsrow7(q1).Item("SUMBackQty")) > 0 Then
                                                                                        Stock_Str &= "'" & Trim(rsrow7(q1).Item("U_SoEntry")) & "*" & Trim(rsrow7(q1).Item("U_SoLine")) & "',"
                                                                                        oTrfDP.Lines.ItemCode = Trim(rsrow6(m).Item("U_ItemCode"))
                                                                                        oTrfDP.Lines.Quantity = rsrow7(q1).Item("SUMBackQty")
                                                                                        oTrfDP.Lines.FromWarehouseCode = Get_WarehouseCode("B", "")
                                                                                        oTrfDP.Lines.WarehouseCode = Trim(rsrow7(q1).Item("U_FrWhsCode"))
                                                                                        oTrfDP.Lines.UserFields.Fields.Item("U_BaseRef").Value = Trim(rsrow7(q1).Item("U_SoEntry"))
                                                                                        oTrfDP.Lines.UserFields.Fields.Item("U_BaseLine").Value = Trim(rsrow7(q1).Item("U_SoLine"))
                                                                                        Qty1 = rsrow7(q1).Item("SUMBackQty")

                                                                                        For BatIndex2 As Integer = BatIndex To rsrow8B.Length - 1
                                                                                            If Qty1 <= (rsrow8B(BatIndex).Item("Quantity") - BatchQuantity) AndAlso Qty1 > 0 Then
                                                                                                oTrfDP.Lines.BatchNumbers.BatchNumber = rsrow8B(BatIndex).Item(0)
                                                                                                oTrfDP.Lines.BatchNumbers.Quantity = Qty1
                                                                                                BatchQuantity += Qty1
                                                                                                Qty1 = 0
                                                                                                oTrfDP.Lines.Add()
                                                                                                Exit For
                                                                                            ElseIf Qty1 > (rsrow8B(BatIndex).Item("Quantity") - BatchQuantity) Then
                                                                                                oTrfDP.Lines.BatchNumbers.BatchNumber = rsrow8B(BatIndex).Item(0)
                                                                                                oTrfDP.Lines.BatchNumbers.Quantity = rsrow8B(BatIndex).Item("Quantity") - BatchQuantity
                                                                                                Qty1 = Qty1 - (rsrow8B(BatIndex).Item("Quantity") - BatchQuantity)
                                                                                                BatchQuantity = 0
                                                                                                If Qty1 <> 0 Then oTrfDP.Lines.BatchNumbers.Add()
                                                                                                BatIndex = BatIndex + 1
                                                                                            End If
                                                                                        Next

                                                                                    End If
                                                                                End If
                                                                            Next
                                                                        End If


                                                                        BatIndex = 0
                                                                        ''==========================================================================================================================================================================================

                                                                    End If

                                                                Else
                                                                    'OtherITEM

                                                                    For q As Integer = 0 To rsrow7.Length - 1

                                                                        '转储
                                                                        If rs_Sale = True Then
                                                                            If IsAppend = False Then
                                                                                ' Plain-item lines ship from the car line's own
                                                                                ' U_WhsCode, unlike batch lines, which use the fixed
                                                                                ' warehouse.
                                                                                If CDbl(rsrow7(q).Item("SUMQty")) > 0 Then
                                                                                    uSoEntryString &= "'" & Trim(rsrow7(q).Item("U_SoEntry")) & "*" & Trim(rsrow7(q).Item("U_SoLine")) & "',"

                                                                                    oDelivery.Lines.BaseEntry = Trim(rsrow7(q).Item("U_SoEntry"))
                                                                                    oDelivery.Lines.BaseLine = Trim(rsrow7(q).Item("U_SoLine"))
                                                                                    oDelivery.Lines.BaseType = "17"
                                                                                    oDelivery.Lines.ItemCode = Trim(rsrow6(m).Item("U_ItemCode"))
                                                                                    oDelivery.Lines.VatGroup = Trim(rsrow6(m).Item("VatGroup"))
                                                                                    oDelivery.Lines.WarehouseCode = Trim(rsrow7(q).Item("U_WhsCode"))
                                                                                    oDelivery.Lines.Quantity = rsrow7(q).Item("SUMQty")

                                                                                    ' The user fields point back to the car document and
                                                                                    ' its line (largest DocEntry and LineId of the
                                                                                    ' aggregate), with U_BaseType "SJ_MMSUCAR" naming
                                                                                    ' the source table.
                                                                                    oDelivery.Lines.UserFields.Fields.Item("U_BaseEntry").Value = Trim(rsrow7(q).Item("DocEntry"))
                                                                                    oDelivery.Lines.UserFields.Fields.Item("U_BaseLine").Value = Trim(rsrow7(q).Item("LineId"))
                                                                                    oDelivery.Lines.UserFields.Fields.Item("U_BaseNum").Value = Trim(rsrow7(q).Item("DocEntry"))
                                                                                    oDelivery.Lines.UserFields.Fields.Item("U_BaseType").Value = "SJ_MMSUCAR"

                                                                                    ' Lines.Add closes the current line, so the next
                                                                                    ' iteration fills a new one.
                                                                                    oDelivery.Lines.Add()
                                                                                End If
                                                                            End If
                                                                        End If

                                                                        If rs_Stock = True Then
                                                                            If CDbl(rsrow7(q).Item("SUMBackQty")) > 0 Then
                                                                                Stock_Str &= "'" & Trim(rsrow7(q).Item("U_SoEntry")) & "*" & Trim(rsrow7(q).Item("U_SoLine")) & "',"

                                                                                oTrfDP.Lines.ItemCode = Trim(rsrow6(m).Item("U_ItemCode"))
                                                                                oTrfDP.Lines.Quantity = rsrow7(q).Item("SUMBackQty")
                                                                                oTrfDP.Lines.FromWarehouseCode = Get_WarehouseCode("B", "")
                                                                                oTrfDP.Lines.WarehouseCode = Trim(rsrow7(q).Item("U_FrWhsCode"))

                                                                                oTrfDP.Lines.UserFields.Fields.Item("U_BaseRef").Value = Trim(rsrow7(q).Item("U_SoEntry"))
                                                                                oTrfDP.Lines.UserFields.Fields.Item("U_BaseLine").Value = Trim(rsrow7(q).Item("U_SoLine"))

                                                                                oTrfDP.Lines.Add()
                                                                            End If
                                                                        End If

                                                                    Next
                                                                End If
                                                            End If

                                                            '无库存处理
                                                        Else

                                                            '开始处理调拨/销售交货---没有批次
                                                            If rs_Sale = True Then
                                                                ' Zero-quantity rows are still added as lines based
                                                                ' on the order. Because no single car line stands
                                                                ' behind them, U_BaseEntry takes the form's DocEntry
                                                                ' and U_BaseLine is "-1". No warehouse is set here.
                                                                uSoEntryString &= "'" & Trim(rsrow6(m).Item("U_SoEntry")) & "*" & Trim(rsrow6(m).Item("U_SoLine")) & "',"
                                                                oDelivery.Lines.BaseEntry = Trim(rsrow6(m).Item("U_SoEntry"))
                                                                oDelivery.Lines.BaseLine = Trim(rsrow6(m).Item("U_SoLine"))
                                                                oDelivery.Lines.BaseType = "17"
                                                                oDelivery.Lines.ItemCode = Trim(rsrow6(m).Item("U_ItemCode"))
                                                                oDelivery.Lines.VatGroup = Trim(rsrow6(m).Item("VatGroup"))
                                                                oDelivery.Lines.Quantity = rsrow6(m).Item("SUMQty")
                                                                oDelivery.Lines.UserFields.Fields.Item("U_BaseEntry").Value = Trim(oForm.Items.Item("DocEntry").Specific.String)
                                                                oDelivery.Lines.UserFields.Fields.Item("U_BaseLine").Value = "-1"
                                                                oDelivery.Lines.UserFields.Fields.Item("U_BaseNum").Value = Trim(oForm.Items.Item("DocEntry").Specific.String)
                                                                oDelivery.Lines.UserFields.Fields.Item("U_BaseType").Value = "SJ_MMSUCAR"
                                                                oDelivery.Lines.Add()
                                                            End If
                                                        End If

                                                    Next
                                                End If

                                                '结束循环'
                                                uSoEntryString = "(" & uSoEntryString & "'')"
                                                Stock_Str = "(" & Stock_Str & "'')"

                                                ''同时创建交货和转储
                                                If rs_Sale = True AndAlso rs_Stock = True Then
                                                    If oDelivery.Add() <> 0 Then
                                                        Dim errCode As Integer
                                                        Dim errmsg As String = ""
                                                        isSuccess2 = False
                                                        SboCompany.GetLastError(errCode, errmsg)
                                                        SboCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                                                        SboApplication.MessageBox("客户-[" & Trim(rsrow2(n).Item("U_CardCode")) & "]对应的销售订单[" & Trim(rsrow2(n).Item("U_SoEntry")) & "]在本公司的应收交货,创建失败！ " & errmsg, 1, "Ok", "", "")
                                                        BubbleEvent = False
                                                        Return
                                                    Else
                                                        Try
                                                            isSuccess2 = True
                                                            SboCompany.GetNewObjectCode(DocNum)
                                                            U_SDOrder = "UPDATE [@SJ_MMSUCAR1] SET U_IsCreate = 'Y',U_SDOrder = '" & DocNum & "' WHERE cast(U_SoEntry as nvarchar(30)) + '*' + cast(U_SoLine as nvarchar(30)) IN " & uSoEntryString & " AND DocEntry = '" & Trim(oForm.Items.Item("DocEntry").Specific.String) & "'"
                                                            uSoEntryString = ""
                                                            SboApplication.SetStatusBarMessage("客户-[" & Trim(rsrow2(n).Item("U_CardCode")) & "]对应销售订单[" & Trim(rsrow2(n).Item("U_SoEntry")) & "]在本公司的应收交货,创建成功！ ", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                                        Catch ex As Exception
                                                            SboCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                                                            SboApplication.SetStatusBarMessage("客户-[" & Trim(rsrow2(n).Item("U_CardCode")) & "]对应销售订单[" & Trim(rsrow2(n).Item("U_SoEntry")) & "]在本公司的应收交货,创建失败！  ", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                                                            BubbleEvent = False
                                                            Return
                                                        End Try
                                                    End If
                                                    If oTrfDP.Add() <> 0 Then
                                                        Dim Retcode5 As Integer
                                                        Dim errMsg5 As String = ""
                                                        isSuccess2 = False
                                                        SboCompany.GetLastError(Retcode5, errMsg5)
                                                        SboCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                                                        SboApplication.MessageBox("客户-[" & Trim(rsrow2(n).Item("U_CardCode")) & "]对应销售订单[" & Trim(rsrow2(n).Item("U_SoEntry")) & "]的库存转储,创建失败!  " & errMsg5, 1, "Ok", "", "")

                                                        BubbleEvent = False
                                                        Return
                                                    Else
                                                        Try
                                                            isSuccess2 = True
                                                            SboCompany.GetNewObjectCode(DocNum)
                                                            U_SDOrder = U_SDOrder & "UPDATE [@SJ_MMSUCAR1] SET U_IsInvened = 'Y',U_InvenDoc = '" & DocNum & "' WHERE cast(U_SoEntry as nvarchar(30)) + '*' + cast(U_SoLine as nvarchar(30)) IN " & Stock_Str & " AND DocEntry = '" & Trim(oForm.Items.Item("DocEntry").Specific.String) & "'"
                                                            SboApplication.SetStatusBarMessage("客户-[" & Trim(rsrow2(n).Item("U_CardCode")) & "]对应销售订单[" & Trim(rsrow2(n).Item("U_SoEntry")) & "]的库存转储,创建成功!  ", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                                        Catch ex As Exception
                                                            SboCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                                                            SboApplication.MessageBox("客户-[" & Trim(rsrow2(n).Item("U_CardCode")) & "]对应销售订单[" & Trim(rsrow2(n).Item("U_SoEntry")) & "]的库存转储,创建失败!  ", 1, "Ok", "", "")
                                                            BubbleEvent = False
                                                            Return
                                                        End Try

                                                        ''确定行数据的源公司(如果是源公司是陈村,则创建关联公司的销售入库/采购出库单)

                                                        '获取单据头的源公司

                                                        If Trim(rsrow2(n).Item("源公司")) = "陈村" Then
                                                            Try

                                                                Dim rsHead As String = ""
                                                                Dim rsSales As String = ""
                                                                Dim rs_line As String = ""
                                                                Dim rs_Sale1() As DataRow
                                                                Dim rs_Sale2() As DataRow
                                                                Dim rs_CopyCompany() As DataRow
                                                                Dim oComp As SAPbobsCOM.Company = New SAPbobsCOM.Company

                                                                rs_line = "SELECT TOP 1	Code,U_DcCNFull,U_SBOName,U_ListNum,U_OutputTax, " & Chr(10) & _
                                                                                    "				U_InputTax,U_DBType,U_UserName,U_Password , " & Chr(10) & _
                                                                                    "				U_DBServer,U_SBOUser,U_SBOPasswd " & Chr(10) & _
                                                                                    "FROM [@SJ_COMP]  " & Chr(10) & _
                                                                                    "WHERE ISNULL(U_SBOName,'')<>''  " & Chr(10) & _
                                                                                        "	AND ISNULL(U_ListNum,'')<>''  " & Chr(10) & _
                                                                                        "	AND ISNULL(U_OutputTax,'')<>''  " & Chr(10) & _
                                                                                        "	AND ISNULL(U_InputTax,'')<>''  " & Chr(10) & _
                                                                                        "	AND ISNULL(U_DBType,'')<>''  " & Chr(10) & _
                                                                                        "	AND ISNULL(U_UserName,'')<>''  " & Chr(10) & _
                                                                                        "	AND ISNULL(U_Password,'')<>''  " & Chr(10) & _
                                                                                        "	AND ISNULL(U_DBServer,'')<>''  " & Chr(10) & _
                                                                                        "	AND ISNULL(U_SBOUser,'')<>''  " & Chr(10) & _
                                                                                        "	AND ISNULL(U_SBOPasswd,'')<>''  " & Chr(10) & _
                                                                                        "	AND U_Available = 1 "
                                                                rs_CopyCompany = Get_DataRow(rs_line, Connection, "")
                                                                If rs_CopyCompany.Length = 0 Then
                                                                    SboApplication.SetStatusBarMessage("目标同步公司的基础数据未维护或信息不完整!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                                                    SboCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                                                                    BubbleEvent = False
                                                                    Return
                                                                End If

                                                                oComp = New SAPbobsCOM.Company ' Creating a new object
                                                                Dim lRetCode As Integer
                                                                If oComp.Connected = False Then
                                                                    oComp.Server = rs_CopyCompany(0).Item("U_DBServer")
                                                                    oComp.CompanyDB = rs_CopyCompany(0).Item("U_SBOName")
                                                                    oComp.UserName = rs_CopyCompany(0).Item("U_SBOUser")
                                                                    oComp.Password = rs_CopyCompany(0).Item("U_SBOPasswd")

                                                                    oComp.DbUserName = rs_CopyCompany(0).Item("U_UserName")
                                                                    oComp.DbPassword = rs_CopyCompany(0).Item("U_Password")
                                                                    oComp.language = SAPbobsCOM.BoSuppLangs.ln_Chinese
                                                                    oComp.DbServerType = CInt(rs_CopyCompany(0).Item("U_DBType"))
                                                                    If oComp.Connect() <> 0 Then
                                                                        Dim ErrCode As Integer
                                                                        Dim ErrMsg As String = ""
                                                                        SboCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                                                                        oComp.GetLastError(ErrCode, ErrMsg)
                                                                        SboApplication.SetStatusBarMessage("连接目标公司服务器失败！" & ErrMsg, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                                                        BubbleEvent = False
                                                                        Return
                                                                    End If
                                                                    oComp.StartTransaction() '事务开始 
                                                                End If

                                                                Try

                                                                    oInvoice = oComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oPurchaseInvoices)
                                                                    oInvoice1 = oComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oInvoices)
                                                                    Dim puEntryString As String = ""
                                                                    Dim dnEntryString As String = ""

                                                                    '======================================先创建目标公司的采购发票======================================================================
                                                                    rsSales = "SELECT U_CardCode,ISNULL(U_AsLocalSO,'') U_AsLocalSO,ISNULL(U_AsLocalSL,'') U_AsLocalSL,U_ItemCode,SUM(ISNULL(U_FrQty,0)) SUMFrQty,SUM(ISNULL(U_Qty,0)) SUMQty  " & Chr(10) & _
                                                                                "FROM [@SJ_MMSUCAR1]    " & Chr(10) & _
                                                                                "WHERE DocEntry	= '" & Trim(oForm.Items.Item("DocEntry").Specific.String) & "' AND ISNULL(U_SoEntry,'') <> N'' AND ISNULL(U_SoLine,'') <> N'' " & Chr(10) & _
                                                                               "   AND ISNULL(U_CardCode,'') = '" & Trim(rsrow2(n).Item("U_CardCode")) & "'  " & Chr(10) & _
                                                                               "   AND ISNULL(U_SoEntry,'') = '" & Trim(rsrow2(n).Item("U_SoEntry")) & "'  AND ISNULL(U_FromDB,'') = '陈村' " & Chr(10) & _
                                                                               "GROUP BY U_CardCode,U_AsLocalSO ,U_ItemCode ,U_AsLocalSL,U_FromDB" & Chr(10) & _
                                                                               "HAVING SUM(ISNULL(U_Qty,0)) >0"
                                                                    rs_Sale2 = Get_DataRow(rsSales, Connection, "")


                                                                    For k = 0 To rs_Sale2.Length - 1
                                                                        If whsHT.ContainsKey(Trim(rs_Sale2(k).Item("U_ItemCode"))) = False Then
                                                                            whsHT.Add(Trim(rs_Sale2(k).Item("U_ItemCode")), Get_DefaultWarehouse(Trim(rs_Sale2(k).Item("U_ItemCode")), Trim(rs_CopyCompany(0).Item("U_SBOName"))))
                                                                        End If
                                                                    Next

                                                                    '先做单据头，再行行数据
                                                                    rsHead = "SELECT U_CardCode,ISNULL(U_SoEntry,'') U_SoEntry,ISNULL(U_SoLine,'') U_SoLine,U_ItemCode,SUM(ISNULL(U_FrQty,0)) SUMFrQty,SUM(ISNULL(U_Qty,0)) SUMQty  " & Chr(10) & _
                                                                           "FROM [@SJ_MMSUCAR1]    " & Chr(10) & _
                                                                           "WHERE DocEntry	= '" & Trim(oForm.Items.Item("DocEntry").Specific.String) & "' AND ISNULL(U_SoEntry,'') <> N'' AND ISNULL(U_SoLine,'') <> N'' " & Chr(10) & _
                                                                          "   AND ISNULL(U_CardCode,'') = '" & Trim(rsrow2(n).Item("U_CardCode")) & "'  " & Chr(10) & _
                                                                          "   AND ISNULL(U_SoEntry,'') = '" & Trim(rsrow2(n).Item("U_SoEntry")) & "' AND ISNULL(U_FromDB,'') = '陈村' " & Chr(10) & _
                                                                          "GROUP BY U_CardCode,U_SoEntry ,U_SoLine,U_ItemCode,U_FromDB " & Chr(10) & _
                                                                          "HAVING SUM(ISNULL(U_Qty,0)) >0"
                                                                    rs_Sale1 = Get_DataRow(rsHead, Connection, "")
                                                                    If rs_Sale1.Length > 0 Then


                                                                        oInvoice.CardCode = rs_CopyCompany(0).Item("Code")
                                                                        oInvoice.DocDate = oForm.Items.Item("DueDate").Specific.String
                                                                        oInvoice.DocDueDate = Now()
                                                                        oInvoice.TaxDate = Now()
                                                                        oInvoice.UserFields.Fields.Item("U_SBODoc").Value = Trim(rsrow2(n).Item("U_SoEntry"))
                                                                        Dim rsDocEntry As String

                                                                        For k = 0 To rs_Sale1.Length - 1
                                                                            SboApplication.SetStatusBarMessage("正在基于销售订单[" & Trim(rsrow2(n).Item("U_SoEntry")) & "]的目标公司应付交货明细【" & CStr(k + 1) & "/" & CStr(rs_Sale1.Length) & "】!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                                                            puEntryString &= "'" & Trim(rs_Sale1(k).Item("U_SoEntry")) & "*" & Trim(rs_Sale1(k).Item("U_SoLine")) & "',"
                                                                            oInvoice.Lines.ItemCode = rs_Sale1(k).Item("U_ItemCode")
                                                                            oInvoice.Lines.Quantity = rs_Sale1(k).Item("SUMQty")
                                                                            oInvoice.Lines.WarehouseCode = Get_DefaultWarehouse(Trim(rs_Sale1(k).Item("U_ItemCode")), Trim(rs_CopyCompany(0).Item("U_SBOName")))
                                                                            oInvoice.Lines.UserFields.Fields.Item("U_BaseRef").Value = rs_Sale1(k).Item("U_SoEntry")
                                                                            oInvoice.Lines.UserFields.Fields.Item("U_BaseLine").Value = rs_Sale1(k).Item("U_SoLine")

                                                                            If ItemHT(Trim(rs_Sale1(k).Item("U_ItemCode"))) = True Then
                                                                                '有批次-按照数量自动生成批次号 -和自定义的采购入库批次设置的数字范围重复,那这边就明确标记-001
                                                                                oInvoice.Lines.BatchNumbers.BatchNumber = Now.ToString("yyyyMMdd") & "-001"
                                                                                oInvoice.Lines.BatchNumbers.Quantity = rs_Sale1(k).Item("SUMQty")
                                                                            End If

                                                                            oInvoice.Lines.Add()
                                                                        Next

                                                                        puEntryString = "(" & puEntryString & "'')"

                                                                        rsDocEntry = ""
                                                                        If oInvoice.Add() <> 0 Then
                                                                            Dim ErrCode2 As Integer
                                                                            Dim ErrMsg2 As String = ""
                                                                            isSuccess2 = False

                                                                            oComp.GetLastError(ErrCode2, ErrMsg2)
                                                                            SboCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                                                                            SboApplication.MessageBox("客户-【" & Trim(rsrow2(n).Item("U_CardCode")) & "】销售订单[" & Trim(rsrow2(n).Item("U_SoEntry")) & "]对应的目标公司应付交货,创建失败!  " & ErrMsg2, 1, "Ok", "", "")
                                                                            BubbleEvent = False
                                                                            Return
                                                                        Else
                                                                            oComp.GetNewObjectCode(rsDocEntry)
                                                                            U_SDOrder &= "  UPDATE [@SJ_MMSUCAR1] SET U_IsFrdPU = 'Y',U_FrdPUDoc = '" & rsDocEntry & "' WHERE cast(U_SoEntry as nvarchar(30)) + '*' + cast(U_SoLine as nvarchar(30)) IN " & puEntryString & " AND DocEntry = '" & Trim(oForm.Items.Item("DocEntry").Specific.String) & "'"

                                                                            If rs_Sale2.Length > 0 Then
                                                                                oInvoice1.CardCode = Trim(rsrow2(n).Item("U_CardCode"))
                                                                                oInvoice1.DocDate = oForm.Items.Item("DueDate").Specific.String
                                                                                oInvoice1.DocDueDate = Now()
                                                                                oInvoice1.TaxDate = Now()

                                                                                For k = 0 To rs_Sale2.Length - 1
                                                                                    SboApplication.SetStatusBarMessage("正在基于销售订单[" & Trim(rsrow2(n).Item("源销售订单")) & "]创建目标公司的应收交货【" & CStr(k + 1) & "/" & CStr(rs_Sale1.Length) & "】!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                                                                    dnEntryString &= "'" & Trim(rs_Sale2(k).Item("U_AsLocalSO")) & "*" & Trim(rs_Sale2(k).Item("U_AsLocalSL")) & "',"
                                                                                    If ItemHT(Trim(rs_Sale2(k).Item("U_ItemCode"))) = True Then

                                                                                        oInvoice1.Lines.BaseEntry = Trim(rs_Sale2(k).Item("U_AsLocalSO"))
                                                                                        oInvoice1.Lines.BaseLine = Trim(rs_Sale2(k).Item("U_AsLocalSL"))
                                                                                        oInvoice1.Lines.BaseType = "17"
                                                                                        oInvoice1.Lines.ItemCode = Trim(rs_Sale2(k).Item("U_ItemCode"))
                                                                                        oInvoice1.Lines.WarehouseCode = whsHT(Trim(rs_Sale2(k).Item("U_ItemCode")))
                                                                                        oInvoice1.Lines.Quantity = rs_Sale2(k).Item("SUMQty")
                                                                                        oInvoice1.Lines.BatchNumbers.BatchNumber = Now.ToString("yyyyMMdd") & "-001"
                                                                                        oInvoice1.Lines.BatchNumbers.Quantity = rs_Sale2(k).Item("SUMQty")
                                                                                        oInvoice1.Lines.Add()

                                                                                    Else
                                                                                        oInvoice1.Lines.BaseEntry = Trim(rs_Sale2(k).Item("U_AsLocalSO"))
                                                                                        oInvoice1.Lines.BaseLine = Trim(rs_Sale2(k).Item("U_AsLocalSL"))
                                                                                        oInvoice1.Lines.BaseType = "17"
                                                                                        oInvoice1.Lines.ItemCode = Trim(rs_Sale2(k).Item("U_ItemCode"))
                                                                                        oInvoice1.Lines.WarehouseCode = whsHT(Trim(rs_Sale2(k).Item("U_ItemCode")))
                                                                                        oInvoice1.Lines.Quantity = rs_Sale2(k).Item("SUMQty")
                                                                                        oInvoice1.Lines.Add()
                                                                                    End If
                                                                                Next

                                                                                dnEntryString = "(" & dnEntryString & "'')"

                                                                                If oInvoice1.Add() <> 0 Then
                                                                                    Dim ErrCode2 As Integer
                                                                                    Dim ErrMsg2 As String = ""
                                                                                    isSuccess2 = False

                                                                                    oComp.GetLastError(ErrCode2, ErrMsg2)
                                                                                    SboCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                                                                                    SboApplication.MessageBox("客户-【" & Trim(rsrow2(n).Item("U_CardCode")) & "】对应的应付交货,创建失败!  " & ErrMsg2, 1, "Ok", "", "")
                                                                                    BubbleEvent = False
                                                                                    Return
                                                                                Else
                                                                                    oComp.GetNewObjectCode(rsDocEntry)
                                                                                    U_SDOrder &= "  UPDATE [@SJ_MMSUCAR1] SET U_IsFrdDN = 'Y',U_FrdDNDoc = '" & rsDocEntry & "' WHERE cast(U_AsLocalSO as nvarchar(30)) + '*' + cast(U_AsLocalSL as nvarchar(30)) IN " & dnEntryString & " AND DocEntry = '" & Trim(oForm.Items.Item("DocEntry").Specific.String) & "'"
                                                                                    srr2.DoQuery(U_SDOrder)
                                                                                    U_SDOrder = ""

                                                                                    oComp.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit)
                                                                                    SboCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit)

                                                                                    SboApplication.SetStatusBarMessage("客户-【" & Trim(rsrow2(n).Item("U_CardCode")) & "】在目标公司的应收交货创建完毕!  ", SAPbouiCOM.BoMessageTime.bmt_Short, False)

                                                                                End If
                                                                            End If
                                                                        End If

                                                                    End If

                                                                Catch ex As Exception
                                                                    oComp.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                                                                    SboCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                                                                    SboApplication.MessageBox("客户-【" & Trim(rsrow2(n).Item("U_CardCode")) & "】销售订单[" & Trim(rsrow2(n).Item("U_SoEntry")) & "]对应的目标公司应收/应付交货,创建失败！  ", 1, "Ok", "", "")
                                                                    BubbleEvent = False
                                                                    Return

                                                                End Try
                                                                lRetCode = 0

                                                            Catch ex As Exception
                                                                SboCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)

                                                                SboApplication.MessageBox("客户-【" & Trim(rsrow2(n).Item("U_CardCode")) & "】销售订单[" & Trim(rsrow2(n).Item("U_SoEntry")) & "]对应的目标公司应付交货,创建失败！ ", 1, "Ok", "", "")
                                                                BubbleEvent = False
                                                                Return
                                                            End Try

                                                        Else
                                                            srr2.DoQuery(U_SDOrder)
                                                            SboCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit)
                                                            U_SDOrder = ""
                                                            SboApplication.SetStatusBarMessage("客户-【" & Trim(rsrow2(n).Item("U_CardCode")) & "】在目标公司应收/应付交货创建完毕!  ", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                                        End If

                                                    End If

                                                ElseIf rs_Sale = True AndAlso rs_Stock = False Then

                                                    ' A failed add rolls back this group only, shows the
                                                    ' DI error text and stops processing any remaining
                                                    ' groups.
                                                    If oDelivery.Add() <> 0 Then
                                                        Dim errCode As Integer
                                                        Dim errmsg As String = ""
                                                        isSuccess2 = False
                                                        SboCompany.GetLastError(errCode, errmsg)
                                                        SboCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                                                        SboApplication.MessageBox("客户-【" & Trim(rsrow2(n).Item("U_CardCode")) & "】对应的应收交货,创建失败!  " & errmsg, 1, "Ok", "", "")
                                                        BubbleEvent = False
                                                        Return
                                                    Else
                                                        Try
                                                            isSuccess2 = True
                                                            ' GetNewObjectCode returns the key of the delivery
                                                            ' just added, which is written to the car lines as
                                                            ' U_SDOrder.
                                                            SboCompany.GetNewObjectCode(DocNum)
                                                            ' Marks every car line whose "SoEntry*SoLine" key
                                                            ' was put on this delivery. Example: keys '100*0'
                                                            ' and '100*1' give IN ('100*0','100*1',''). The
                                                            ' trailing '' closes the comma left by the last
                                                            ' append and keeps the IN list valid when no key was
                                                            ' collected.
                                                            U_SDOrder = "UPDATE [@SJ_MMSUCAR1] SET U_IsCreate = 'Y',U_SDOrder = '" & DocNum & "' WHERE cast(U_SoEntry as nvarchar(30)) + '*' + cast(U_SoLine as nvarchar(30)) IN " & uSoEntryString & " AND DocEntry = '" & Trim(oForm.Items.Item("DocEntry").Specific.String) & "'"
                                                            SboApplication.SetStatusBarMessage(" 新的应收销售交货【" & DocNum & "】创建成功！ ", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                                        Catch ex As Exception
                                                            SboCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                                                            SboApplication.MessageBox("客户-【" & Trim(rsrow2(n).Item("U_CardCode")) & "】对应的应收交货,创建失败!  ", 1, "Ok", "", "")
                                                            BubbleEvent = False
                                                            Return
                                                        End Try
                                                        ' The flag update runs through srr2 before the
                                                        ' commit, so the delivery and its
                                                        ' U_IsCreate/U_SDOrder flags are saved together. If
                                                        ' DoQuery throws, the outer Catch rolls both back.
                                                        srr2.DoQuery(U_SDOrder)
                                                        SboCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit)
                                                        U_SDOrder = ""
                                                        SboApplication.SetStatusBarMessage("客户-【" & Trim(rsrow2(n).Item("U_CardCode")) & "】在目标公司应收交货创建完毕!  ", SAPbouiCOM.BoMessageTime.bmt_Short, False)

                                                    End If

                                                ElseIf rs_Sale = False AndAlso rs_Stock = True Then

                                                    If oTrfDP.Add() <> 0 Then
                                                        Dim Retcode5 As Integer
                                                        Dim errMsg5 As String = ""
                                                        isSuccess2 = False
                                                        SboCompany.GetLastError(Retcode5, errMsg5)
                                                        SboCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                                                        SboApplication.MessageBox("客户-【" & Trim(rsrow2(n).Item("U_CardCode")) & "】对应的转储,创建失败!  " & errMsg5, 1, "Ok", "", "")
                                                        BubbleEvent = False
                                                        Return
                                                    Else
                                                        Try
                                                            isSuccess2 = True
                                                            SboCompany.GetNewObjectCode(DocNum)
                                                            U_SDOrder = "UPDATE [@SJ_MMSUCAR1] SET U_IsInvened = 'Y',U_InvenDoc = '" & DocNum & "' WHERE cast(U_SoEntry as nvarchar(30)) + '*' + cast(U_SoLine as nvarchar(30)) IN " & Stock_Str & " AND DocEntry = '" & Trim(oForm.Items.Item("DocEntry").Specific.String) & "'"
                                                            srr2.DoQuery(U_SDOrder)
                                                            U_SDOrder = ""
                                                            SboCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit)
                                                            SboApplication.SetStatusBarMessage(" 库存转储单【 " & DocNum & "】创建成功！ ", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                                        Catch ex As Exception
                                                            SboCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                                                            SboApplication.MessageBox("客户-【" & Trim(rsrow2(n).Item("U_CardCode")) & "】对应的转储,创建失败!  ", 1, "Ok", "", "")
                                                            BubbleEvent = False
                                                            Return
                                                        End Try

                                                    End If

                                                End If

                                            Catch ex As Exception
                                                ' Any exception while building or adding a group
                                                ' rolls back that group's transaction and ends the
                                                ' posting for the remaining groups.
                                                SboCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                                                SboApplication.MessageBox("客户-【" & Trim(rsrow2(n).Item("U_CardCode")) & "】对应的应收交货/转储,创建失败!  ", 1, "Ok", "", "")
                                                BubbleEvent = False
                                                Return
                                            End Try
                                        Next
                                    Else
                                        ' With no qualifying customer/order group there is nothing
                                        ' to post, even though the earlier existence check found
                                        ' lines.
                                        SboApplication.SetStatusBarMessage("未找到符合条件的数据进行交货单生成！ ", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                        BubbleEvent = False
                                        Return
                                    End If

                                    ' The header moves to status B only when no line is left
                                    ' pending. A line is pending when it has quantity but no
                                    ' U_IsCreate flag, or when U_FrQty exceeds U_Qty without a
                                    ' U_IsInvened flag. Example: FrQty 10, Qty 10, created counts
                                    ' as done; FrQty 10, Qty 7, created but not transferred keeps
                                    ' the status unchanged.
                                    sql = "IF NOT EXISTS(	SELECT TOP 1 1  " & Chr(10) & _
                                          "			FROM [@SJ_MMSUCAR1] T0 " & Chr(10) & _
                                          "			WHERE DocEntry = '" & Trim(oForm.Items.Item("DocEntry").Specific.String) & "'  " & Chr(10) & _
                                          "				AND ISNULL(T0.U_SoEntry,'') <> N''  " & Chr(10) & _
                                          "				AND ISNULL(T0.U_SoLine,'') <> N''  " & Chr(10) & _
                                          "				AND  ( " & Chr(10) & _
                                          "						(	ISNULL(T0.U_FrQty,0) > 0 AND ISNULL(T0.U_Qty,0) >0 AND ISNULL(U_IsCreate,'N') <> 'Y')  " & Chr(10) & _
                                          "						OR  " & Chr(10) & _
                                          "						(	ISNULL(T0.U_FrQty,0) > 0 AND ISNULL(T0.U_FrQty,0) > ISNULL(T0.U_Qty,0) AND   ISNULL(U_IsInvened,'N') <> 'Y') ) " & Chr(10) & _
                                          "					  ) " & Chr(10) & _
                                          "UPDATE [@SJ_MMSUCAR] SET U_Status = 'B' WHERE  DocEntry = '" & Trim(oForm.Items.Item("DocEntry").Specific.String) & "' "
                                    ' The status update runs over OleDb after all DI transactions
                                    ' have ended, so a rollback earlier never reaches this point.
                                    PublicFun.RecordSet(sql, Connection, "")

                                    Try
                                        ' The form is frozen while it is switched to find mode and
                                        ' reloaded, so the user does not see the intermediate
                                        ' states.
                                        oForm.Freeze(True)
                                        oForm.Refresh()
                                        ' DocNum is read before the mode change, because find mode
                                        ' clears the fields.
                                        Dim DocNum1 As String = Trim(oForm.Items.Item("DocNum").Specific.String)
                                        oForm.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE
                                        oForm.Items.Item("DocNum").Enabled = True
                                        oForm.Items.Item("DocNum").Specific.String = DocNum1
                                        ' Clicking "1" in find mode searches by the restored
                                        ' DocNum and reloads the saved document, including the
                                        ' statuses and flags just written.
                                        oForm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                    Catch ex As Exception
                                    Finally
                                        ' Unfreezing in Finally keeps the form usable even if the
                                        ' reload throws.
                                        oForm.Freeze(False)
                                    End Try

                                    Try
                                        ' The references are dropped and GC.Collect is called so
                                        ' the DI and recordset objects can be reclaimed promptly
                                        ' after a long posting.
                                        sql = Nothing
                                        oInvoice1 = Nothing
                                        oInvoice = Nothing
                                        htColumn = Nothing
                                        ItemHT = Nothing
                                        whsHT = Nothing
                                        marketHT = Nothing
                                        rsrow8 = Nothing
                                        rsrow2 = Nothing
                                        rsrow6 = Nothing
                                        rsrow7 = Nothing
                                        rsrow5 = Nothing
                                        srr1 = Nothing
                                        srr2 = Nothing
                                        oDelivery = Nothing
                                        oTrfDP = Nothing
                                    Catch ex As Exception
                                    Finally
                                        GC.Collect()
                                    End Try


                                    ' This message appears only when every group has been
                                    ' processed without a Return.
                                    SboApplication.MessageBox("派车交货完毕!  ", 1, "Ok", "", "")
                                Else
                                    SboApplication.SetStatusBarMessage("未找到符合条件的数据进行交货单生成！ ", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                    BubbleEvent = False
                                    Return
                                End If

                            Else
                                SboApplication.SetStatusBarMessage("未找到单据明细数据！ ", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Return
                            End If

                        End If

                    End If
                Case SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK
                    ' Row 0 is the column title, so only double-clicks on real rows of the SOrder
                    ' column open the summary.
                    If pVal.BeforeAction = False And pVal.ItemUID = "Mat1" And pVal.Row > 0 Then
                        If pVal.ColUID = "SOrder" Then
                            ' The summary reads the saved rows by DocEntry, so it is refused while
                            ' the form has unsaved changes.
                            If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                                SboApplication.SetStatusBarMessage("请在确定模式下查看汇总数据！ ", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                BubbleEvent = False
                                Return
                            End If

                            Dim SumSQL As String = ""
                            ' Totals transferred quantity, shipped quantity and volume per sales
                            ' order, customer and delivery number. A line without a delivery shows
                            ' 0 as its delivery number.
                            SumSQL = "SELECT ISNULL(T1.U_SOrder,'') AS '销售订单', " & Chr(10) & _
                                     "		ISNULL(T1.U_CardCode,'') AS '客户代码', " & Chr(10) & _
                                     "		MAX(ISNULL(T1.U_CardName,'')) AS '客户名称', " & Chr(10) & _
                                     "		SUM(ISNULL(T1.U_FrQty,0)) AS '转入数量'," & Chr(10) & _
                                     "		SUM(ISNULL(T1.U_Qty,0)) AS '实发数量', " & Chr(10) & _
                                     "		SUM(ISNULL(T1.U_Volume,0)) AS '体积', " & Chr(10) & _
                                     "		ISNULL(T1.U_SDOrder,0) AS '交货单号' " & Chr(10) & _
                                     "FROM [@SJ_MMSUCAR1] T1 " & Chr(10) & _
                                     "WHERE T1.DocEntry   = '" & Trim(oForm.Items.Item("DocEntry").Specific.String) & "' " & Chr(10) & _
                                     "GROUP BY T1.U_SOrder,T1.U_CardCode,T1.U_SDOrder "

                            ' Same pattern as the vehicle list: test for rows first, then open a
                            ' child form whose grid DataTable runs the same SQL.
                            RecordSet = Get_DataRow(SumSQL, Connection, "")
                            If RecordSet.Length > 0 Then
                                oForm = FormCreate(SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.按定单的汇总清单.xml"), FormCount, "")
                                Form_ModuleHas.Add(pVal.FormUID, oForm.UniqueID)
                                Module_FormModuleHas.Add(oForm.UniqueID, pVal.FormUID)
                                rsrow1 = Get_DataRow(SumSQL, Connection, "")
                                GD1 = oForm.Items.Item("Grid").Specific
                                GD1.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                                Dim DT2 = oForm.DataSources.DataTables.Item("DataTable")
                                DT2.ExecuteQuery(SumSQL)
                            Else
                                SboApplication.SetStatusBarMessage("未找到需要汇总的数据!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Return
                            End If
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                    ' After a successful add the form is still in add mode, and Set_FormData
                    ' prepares it for the next document.
                    If pVal.ItemUID = "1" And pVal.BeforeAction = False And pVal.ActionSuccess = True And oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                        Call Set_FormData(oForm)
                    ElseIf pVal.ItemUID = "1" And pVal.BeforeAction = False And pVal.ActionSuccess = True And oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                        Try
                            oForm.Freeze(True)
                            'First Expansion
                            oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)

                            strSQL = ""
                            ' Users whose U_ProPost is 'N' cannot post deliveries. When OUSR
                            ' returns no row, CreateST keeps its current state.
                            strSQL = "SELECT ISNULL(U_ProPost,'N') FROM OUSR WHERE USER_CODE = N'" & Trim(sSysUserName) & "' "
                            RecordSet = Get_DataRow(strSQL, Connection, "")
                            If RecordSet.Length > 0 Then
                                If Trim(RecordSet(0)(0)) = "N" Then
                                    oForm.Items.Item("CreateST").Enabled = False
                                Else
                                    oForm.Items.Item("CreateST").Enabled = True
                                End If
                            End If

                            ' Once the stored status is anything other than A, the line matrix is
                            ' disabled so that posted or cancelled lines cannot be edited.
                            strSQL = "SELECT TOP 1 1FROM [@SJ_MMSUCAR] WHERE DocEntry = N'" & Trim(oForm.Items.Item("DocEntry").Specific.String) & "' AND ISNULL(U_Status,'A')  <> 'A'"
                            RecordSet = Get_DataRow(strSQL, Connection, "")
                            If RecordSet.Length > 0 Then
                                oForm.Items.Item("Mat1").Enabled = False
                            Else
                                oForm.Items.Item("Mat1").Enabled = True
                            End If
                        Catch ex As Exception
                        Finally
                            ' Unfreezing in Finally keeps the form responsive even when the pane
                            ' click or a query throws.
                            oForm.Freeze(False)
                        End Try
                    End If
                Case SAPbouiCOM.BoEventTypes.et_GOT_FOCUS
                    ' Mat2 rows hold vehicle-trip records. Only one row at a time is edited
                    ' through the header fields, and U_MatRow remembers which row that is.
                    If pVal.BeforeAction = False And pVal.ItemUID = "Mat2" Then
                        dbd2 = oForm.DataSources.DBDataSources.Item("@SJ_MMSUCAR1")
                        dbd1 = oForm.DataSources.DBDataSources.Item("@SJ_MMSUCAR")
                        dbd3 = oForm.DataSources.DBDataSources.Item("@SJ_MMSUCAR2")
                        oMatrix2 = oForm.Items.Item("Mat2").Specific
                        ' Flushing first copies pending Mat2 edits into @SJ_MMSUCAR2 (dbd3), which
                        ' is read below by row index.
                        oMatrix2.FlushToDataSource()
                        If pVal.ColUID = "CarNO" Then
                            Try
                                oForm.Freeze(True)
                                ' An empty U_MatRow means no row is loaded yet (intRow 0). A
                                ' non-numeric value cannot be converted, so the user gets an error
                                ' and the swap is abandoned.
                                If Trim(IIf(IsDBNull(dbd1.GetValue("U_MatRow", 0)) = True, 0, dbd1.GetValue("U_MatRow", 0))) = "" Then
                                    intRow = 0
                                Else
                                    Try
                                        intRow = Trim(IIf(IsDBNull(dbd1.GetValue("U_MatRow", 0)) = True, 0, dbd1.GetValue("U_MatRow", 0)))
                                    Catch ex As Exception
                                        oForm.Freeze(False)
                                        SboApplication.SetStatusBarMessage("获取行号错误，请取消后重新做单！ ", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                        BubbleEvent = False
                                        Return
                                    End Try

                                End If
                                Try
                                    ' Matrix rows are 1-based and data-source rows 0-based, hence
                                    ' pVal.Row - 1. Example: focusing row 3 reads dbd3 row 2.
                                    dbd1.SetValue("U_CarNO", 0, dbd3.GetValue("U_CarNO", pVal.Row - 1))
                                Catch ex As Exception
                                End Try
                                ' With a row already loaded, the header values are first written
                                ' back into that row (intRow) and flushed, and only then are the
                                ' focused row's values loaded into the header. Example: U_MatRow 2
                                ' and focus on row 3 save the header into row 2, load row 3, and
                                ' set U_MatRow to 3.
                                If intRow > 0 Then
                                    Try
                                        ' SetCellWithoutValidation writes cells without raising
                                        ' VALIDATE events, so dozens of cell writes do not
                                        ' re-enter this handler. CarNO is not written back, so the
                                        ' loaded row keeps its own vehicle number.
                                        oMatrix2.SetCellWithoutValidation(intRow, "Driver", Trim(dbd1.GetValue("U_Driver", 0)))
                                        oMatrix2.SetCellWithoutValidation(intRow, "Partners", Trim(dbd1.GetValue("U_Partners", 0)))
                                        oMatrix2.SetCellWithoutValidation(intRow, "CallName", Trim(dbd1.GetValue("U_CallName", 0)))
                                        oMatrix2.SetCellWithoutValidation(intRow, "Competent", Trim(dbd1.GetValue("U_Competent", 0)))
                                        oMatrix2.SetCellWithoutValidation(intRow, "SMiles", Trim(dbd1.GetValue("U_SMiles", 0)))
                                        oMatrix2.SetCellWithoutValidation(intRow, "TMiles", Trim(dbd1.GetValue("U_TMiles", 0)))
                                        oMatrix2.SetCellWithoutValidation(intRow, "GoDate", Trim(dbd1.GetValue("U_GoDate", 0)))
                                        oMatrix2.SetCellWithoutValidation(intRow, "GoTime", Trim(dbd1.GetValue("U_GoTime", 0)))
                                        oMatrix2.SetCellWithoutValidation(intRow, "BackDate", Trim(dbd1.GetValue("U_BackDate", 0)))
                                        oMatrix2.SetCellWithoutValidation(intRow, "BackTime", Trim(dbd1.GetValue("U_BackTime", 0)))
                                        oMatrix2.SetCellWithoutValidation(intRow, "SSecName", Trim(dbd1.GetValue("U_SSecName", 0)))
                                        oMatrix2.SetCellWithoutValidation(intRow, "TSecName", Trim(dbd1.GetValue("U_TSecName", 0)))
                                        oMatrix2.SetCellWithoutValidation(intRow, "BaseTime", Trim(dbd1.GetValue("U_BaseTime", 0)))
                                        oMatrix2.SetCellWithoutValidation(intRow, "GBTime", Trim(dbd1.GetValue("U_GBTime", 0)))
                                        oMatrix2.SetCellWithoutValidation(intRow, "CarTime", Trim(dbd1.GetValue("U_CarTime", 0)))
                                        oMatrix2.SetCellWithoutValidation(intRow, "WaitTime", Trim(dbd1.GetValue("U_WaitTime", 0)))
                                        oMatrix2.SetCellWithoutValidation(intRow, "WorkTime", Trim(dbd1.GetValue("U_WorkTime", 0)))
                                        oMatrix2.SetCellWithoutValidation(intRow, "PayTime", Trim(dbd1.GetValue("U_PayTime", 0)))
                                        oMatrix2.SetCellWithoutValidation(intRow, "EatTime", Trim(dbd1.GetValue("U_EatTime", 0)))
                                        oMatrix2.SetCellWithoutValidation(intRow, "ALLTime", Trim(dbd1.GetValue("U_ALLTime", 0)))
                                        oMatrix2.SetCellWithoutValidation(intRow, "SumMiles", Trim(dbd1.GetValue("U_SumMiles", 0)))
                                        oMatrix2.SetCellWithoutValidation(intRow, "FuelCon", Trim(dbd1.GetValue("U_FuelCon", 0)))
                                        oMatrix2.SetCellWithoutValidation(intRow, "BestMpg", Trim(dbd1.GetValue("U_BestMpg", 0)))
                                        oMatrix2.SetCellWithoutValidation(intRow, "BaseBrPay", Trim(dbd1.GetValue("U_BaseBrPay", 0)))
                                        oMatrix2.SetCellWithoutValidation(intRow, "BrPay", Trim(dbd1.GetValue("U_BrPay", 0)))
                                        oMatrix2.SetCellWithoutValidation(intRow, "Volation", Trim(dbd1.GetValue("U_Volation", 0)))
                                        oMatrix2.SetCellWithoutValidation(intRow, "ParkFee", Trim(dbd1.GetValue("U_ParkFee", 0)))
                                        oMatrix2.SetCellWithoutValidation(intRow, "FuelCost", Trim(dbd1.GetValue("U_FuelCost", 0)))
                                        oMatrix2.SetCellWithoutValidation(intRow, "MealCost", Trim(dbd1.GetValue("U_MealCost", 0)))
                                        oMatrix2.SetCellWithoutValidation(intRow, "RepCost", Trim(dbd1.GetValue("U_RepCost", 0)))
                                        oMatrix2.SetCellWithoutValidation(intRow, "Other", Trim(dbd1.GetValue("U_Other", 0)))
                                        oMatrix2.SetCellWithoutValidation(intRow, "SumTotal", Trim(dbd1.GetValue("U_SumTotal", 0)))
                                        oMatrix2.SetCellWithoutValidation(intRow, "One", Trim(dbd1.GetValue("U_One", 0)))
                                        oMatrix2.SetCellWithoutValidation(intRow, "Two", Trim(dbd1.GetValue("U_Two", 0)))
                                        oMatrix2.SetCellWithoutValidation(intRow, "Three", Trim(dbd1.GetValue("U_Three", 0)))
                                        oMatrix2.SetCellWithoutValidation(intRow, "Four", Trim(dbd1.GetValue("U_Four", 0)))
                                        oMatrix2.SetCellWithoutValidation(intRow, "Five", Trim(dbd1.GetValue("U_Five", 0)))
                                        oMatrix2.SetCellWithoutValidation(intRow, "Six", Trim(dbd1.GetValue("U_Six", 0)))
                                        oMatrix2.SetCellWithoutValidation(intRow, "Seven", Trim(dbd1.GetValue("U_Seven", 0)))
                                        oMatrix2.SetCellWithoutValidation(intRow, "Eight", Trim(dbd1.GetValue("U_Eight", 0)))
                                        oMatrix2.SetCellWithoutValidation(intRow, "Nine", Trim(dbd1.GetValue("U_Nine", 0)))
                                        oMatrix2.SetCellWithoutValidation(intRow, "Ten", Trim(dbd1.GetValue("U_Ten", 0)))
                                        oMatrix2.SetCellWithoutValidation(intRow, "Eleven", Trim(dbd1.GetValue("U_Eleven", 0)))
                                        oMatrix2.SetCellWithoutValidation(intRow, "Twelve", Trim(dbd1.GetValue("U_Twelve", 0)))
                                        oMatrix2.SetCellWithoutValidation(intRow, "Remark", Trim(dbd1.GetValue("U_Remark", 0)))
                                        ' The flush must come before the reads below, so that dbd3
                                        ' holds the values just written back. If the focused row
                                        ' is the same as intRow, the header reloads exactly what
                                        ' it saved.
                                        oMatrix2.FlushToDataSource()
                                        dbd1.SetValue("U_Driver", 0, dbd3.GetValue("U_Driver", pVal.Row - 1))
                                        dbd1.SetValue("U_Partners", 0, dbd3.GetValue("U_Partners", pVal.Row - 1))
                                        dbd1.SetValue("U_CallName", 0, dbd3.GetValue("U_CallName", pVal.Row - 1))
                                        dbd1.SetValue("U_Competent", 0, dbd3.GetValue("U_Competent", pVal.Row - 1))
                                        dbd1.SetValue("U_SMiles", 0, dbd3.GetValue("U_SMiles", pVal.Row - 1))
                                        dbd1.SetValue("U_TMiles", 0, dbd3.GetValue("U_TMiles", pVal.Row - 1))
                                        dbd1.SetValue("U_GoDate", 0, dbd3.GetValue("U_GoDate", pVal.Row - 1))
                                        dbd1.SetValue("U_GoTime", 0, dbd3.GetValue("U_GoTime", pVal.Row - 1))
                                        dbd1.SetValue("U_BackDate", 0, dbd3.GetValue("U_BackDate", pVal.Row - 1))
                                        dbd1.SetValue("U_BackTime", 0, dbd3.GetValue("U_BackTime", pVal.Row - 1))
                                        dbd1.SetValue("U_SSecName", 0, dbd3.GetValue("U_SSecName", pVal.Row - 1))
                                        dbd1.SetValue("U_TSecName", 0, dbd3.GetValue("U_TSecName", pVal.Row - 1))
                                        dbd1.SetValue("U_BaseTime", 0, dbd3.GetValue("U_BaseTime", pVal.Row - 1))
                                        dbd1.SetValue("U_GBTime", 0, dbd3.GetValue("U_GBTime", pVal.Row - 1))
                                        dbd1.SetValue("U_CarTime", 0, dbd3.GetValue("U_CarTime", pVal.Row - 1))
                                        dbd1.SetValue("U_WaitTime", 0, dbd3.GetValue("U_WaitTime", pVal.Row - 1))
                                        dbd1.SetValue("U_WorkTime", 0, dbd3.GetValue("U_WorkTime", pVal.Row - 1))
                                        dbd1.SetValue("U_PayTime", 0, dbd3.GetValue("U_PayTime", pVal.Row - 1))
                                        dbd1.SetValue("U_EatTime", 0, dbd3.GetValue("U_EatTime", pVal.Row - 1))
                                        dbd1.SetValue("U_ALLTime", 0, dbd3.GetValue("U_ALLTime", pVal.Row - 1))
                                        dbd1.SetValue("U_SumMiles", 0, dbd3.GetValue("U_SumMiles", pVal.Row - 1))
                                        dbd1.SetValue("U_FuelCon", 0, dbd3.GetValue("U_FuelCon", pVal.Row - 1))
                                        dbd1.SetValue("U_BestMpg", 0, dbd3.GetValue("U_BestMpg", pVal.Row - 1))
                                        dbd1.SetValue("U_BaseBrPay", 0, dbd3.GetValue("U_BaseBrPay", pVal.Row - 1))
                                        dbd1.SetValue("U_BrPay", 0, dbd3.GetValue("U_BrPay", pVal.Row - 1))
                                        dbd1.SetValue("U_Volation", 0, dbd3.GetValue("U_Volation", pVal.Row - 1))
                                        dbd1.SetValue("U_ParkFee", 0, dbd3.GetValue("U_ParkFee", pVal.Row - 1))
                                        dbd1.SetValue("U_FuelCost", 0, dbd3.GetValue("U_FuelCost", pVal.Row - 1))
                                        dbd1.SetValue("U_MealCost", 0, dbd3.GetValue("U_MealCost", pVal.Row - 1))
                                        dbd1.SetValue("U_RepCost", 0, dbd3.GetValue("U_RepCost", pVal.Row - 1))
                                        dbd1.SetValue("U_Other", 0, dbd3.GetValue("U_Other", pVal.Row - 1))
                                        dbd1.SetValue("U_SumTotal", 0, dbd3.GetValue("U_SumTotal", pVal.Row - 1))
                                        dbd1.SetValue("U_One", 0, dbd3.GetValue("U_One", pVal.Row - 1))
                                        dbd1.SetValue("U_Two", 0, dbd3.GetValue("U_Two", pVal.Row - 1))
                                        dbd1.SetValue("U_Three", 0, dbd3.GetValue("U_Three", pVal.Row - 1))
                                        dbd1.SetValue("U_Four", 0, dbd3.GetValue("U_Four", pVal.Row - 1))
                                        dbd1.SetValue("U_Five", 0, dbd3.GetValue("U_Five", pVal.Row - 1))
                                        dbd1.SetValue("U_Six", 0, dbd3.GetValue("U_Six", pVal.Row - 1))
                                        dbd1.SetValue("U_Seven", 0, dbd3.GetValue("U_Seven", pVal.Row - 1))
                                        dbd1.SetValue("U_Eight", 0, dbd3.GetValue("U_Eight", pVal.Row - 1))
                                        dbd1.SetValue("U_Nine", 0, dbd3.GetValue("U_Nine", pVal.Row - 1))
                                        dbd1.SetValue("U_Ten", 0, dbd3.GetValue("U_Ten", pVal.Row - 1))
                                        dbd1.SetValue("U_Eleven", 0, dbd3.GetValue("U_Eleven", pVal.Row - 1))
                                        dbd1.SetValue("U_Twelve", 0, dbd3.GetValue("U_Twelve", pVal.Row - 1))
                                        dbd1.SetValue("U_Remark", 0, dbd3.GetValue("U_Remark", pVal.Row - 1))
                                        ' U_MatRow records the focused row as the one now mirrored
                                        ' by the header, for the next swap.
                                        dbd1.SetValue("U_MatRow", 0, pVal.Row)
                                    Catch ex As Exception
                                    End Try
                                Else
                                    ' With no previous row loaded there is nothing to save back,
                                    ' so the focused row is only copied into the header.
                                    Try
                                        dbd1.SetValue("U_Driver", 0, dbd3.GetValue("U_Driver", pVal.Row - 1))
                                        dbd1.SetValue("U_Partners", 0, dbd3.GetValue("U_Partners", pVal.Row - 1))
                                        dbd1.SetValue("U_CallName", 0, dbd3.GetValue("U_CallName", pVal.Row - 1))
                                        dbd1.SetValue("U_Competent", 0, dbd3.GetValue("U_Competent", pVal.Row - 1))
                                        dbd1.SetValue("U_SMiles", 0, dbd3.GetValue("U_SMiles", pVal.Row - 1))
                                        dbd1.SetValue("U_TMiles", 0, dbd3.GetValue("U_TMiles", pVal.Row - 1))
                                        dbd1.SetValue("U_GoDate", 0, dbd3.GetValue("U_GoDate", pVal.Row - 1))
                                        dbd1.SetValue("U_GoTime", 0, dbd3.GetValue("U_GoTime", pVal.Row - 1))
                                        dbd1.SetValue("U_BackDate", 0, dbd3.GetValue("U_BackDate", pVal.Row - 1))
                                        dbd1.SetValue("U_BackTime", 0, dbd3.GetValue("U_BackTime", pVal.Row - 1))
                                        dbd1.SetValue("U_SSecName", 0, dbd3.GetValue("U_SSecName", pVal.Row - 1))
                                        dbd1.SetValue("U_TSecName", 0, dbd3.GetValue("U_TSecName", pVal.Row - 1))
                                        dbd1.SetValue("U_BaseTime", 0, dbd3.GetValue("U_BaseTime", pVal.Row - 1))
                                        dbd1.SetValue("U_GBTime", 0, dbd3.GetValue("U_GBTime", pVal.Row - 1))
                                        dbd1.SetValue("U_CarTime", 0, dbd3.GetValue("U_CarTime", pVal.Row - 1))
                                        dbd1.SetValue("U_WaitTime", 0, dbd3.GetValue("U_WaitTime", pVal.Row - 1))
                                        dbd1.SetValue("U_WorkTime", 0, dbd3.GetValue("U_WorkTime", pVal.Row - 1))
                                        dbd1.SetValue("U_PayTime", 0, dbd3.GetValue("U_PayTime", pVal.Row - 1))
                                        dbd1.SetValue("U_EatTime", 0, dbd3.GetValue("U_EatTime", pVal.Row - 1))
                                        dbd1.SetValue("U_ALLTime", 0, dbd3.GetValue("U_ALLTime", pVal.Row - 1))
                                        dbd1.SetValue("U_SumMiles", 0, dbd3.GetValue("U_SumMiles", pVal.Row - 1))
                                        dbd1.SetValue("U_FuelCon", 0, dbd3.GetValue("U_FuelCon", pVal.Row - 1))
                                        dbd1.SetValue("U_BestMpg", 0, dbd3.GetValue("U_BestMpg", pVal.Row - 1))
                                        dbd1.SetValue("U_BaseBrPay", 0, dbd3.GetValue("U_BaseBrPay", pVal.Row - 1))
                                        dbd1.SetValue("U_BrPay", 0, dbd3.GetValue("U_BrPay", pVal.Row - 1))
                                        dbd1.SetValue("U_Volation", 0, dbd3.GetValue("U_Volation", pVal.Row - 1))
                                        dbd1.SetValue("U_ParkFee", 0, dbd3.GetValue("U_ParkFee", pVal.Row - 1))
                                        dbd1.SetValue("U_FuelCost", 0, dbd3.GetValue("U_FuelCost", pVal.Row - 1))
                                        dbd1.SetValue("U_MealCost", 0, dbd3.GetValue("U_MealCost", pVal.Row - 1))
                                        dbd1.SetValue("U_RepCost", 0, dbd3.GetValue("U_RepCost", pVal.Row - 1))
                                        dbd1.SetValue("U_Other", 0, dbd3.GetValue("U_Other", pVal.Row - 1))
                                        dbd1.SetValue("U_SumTotal", 0, dbd3.GetValue("U_SumTotal", pVal.Row - 1))
                                        dbd1.SetValue("U_One", 0, dbd3.GetValue("U_One", pVal.Row - 1))
                                        dbd1.SetValue("U_Two", 0, dbd3.GetValue("U_Two", pVal.Row - 1))
                                        dbd1.SetValue("U_Three", 0, dbd3.GetValue("U_Three", pVal.Row - 1))
                                        dbd1.SetValue("U_Four", 0, dbd3.GetValue("U_Four", pVal.Row - 1))
                                        dbd1.SetValue("U_Five", 0, dbd3.GetValue("U_Five", pVal.Row - 1))
                                        dbd1.SetValue("U_Six", 0, dbd3.GetValue("U_Six", pVal.Row - 1))
                                        dbd1.SetValue("U_Seven", 0, dbd3.GetValue("U_Seven", pVal.Row - 1))
                                        dbd1.SetValue("U_Eight", 0, dbd3.GetValue("U_Eight", pVal.Row - 1))
                                        dbd1.SetValue("U_Nine", 0, dbd3.GetValue("U_Nine", pVal.Row - 1))
                                        dbd1.SetValue("U_Ten", 0, dbd3.GetValue("U_Ten", pVal.Row - 1))
                                        dbd1.SetValue("U_Eleven", 0, dbd3.GetValue("U_Eleven", pVal.Row - 1))
                                        dbd1.SetValue("U_Twelve", 0, dbd3.GetValue("U_Twelve", pVal.Row - 1))
                                        dbd1.SetValue("U_Remark", 0, dbd3.GetValue("U_Remark", pVal.Row - 1))
                                        dbd1.SetValue("U_MatRow", 0, pVal.Row)
                                    Catch ex As Exception
                                    End Try
                                End If
                            Catch ex As Exception
                            Finally
                                oForm.Freeze(False)
                                ' BubbleEvent is cleared in Finally, so it is False for every
                                ' focus event on the CarNO column, even when the swap failed.
                                BubbleEvent = False
                            End Try

                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                    ' Each header choose-from-list field follows the same pattern: after the
                    ' selection, the value Get_CHOOSE_FROM_LIST_Value returns for "Code", row 0,
                    ' is written into the field, and any failure is ignored.
                    If pVal.ItemUID = "CarNO" And pVal.BeforeAction = False Then
                        Try
                            oForm.Items.Item("CarNO").Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Code", 0)
                        Catch ex As Exception
                        End Try

                        ' Writing the field in code does not change the mode by itself here, so an
                        ' OK-mode form is switched to update mode to allow the change to be saved.
                        If oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                            oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                        End If

                    ElseIf pVal.ItemUID = "Driver" And pVal.BeforeAction = False Then
                        Try
                            oForm.Items.Item("Driver").Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Code", 0)
                        Catch ex As Exception
                        End Try

                        If oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                            oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                        End If

                    ElseIf pVal.ItemUID = "Partners" And pVal.BeforeAction = False Then
                        Try
                            oForm.Items.Item("Partners").Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Code", 0)
                        Catch ex As Exception
                        End Try

                        If oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                            oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                        End If

                    ElseIf pVal.ItemUID = "CallName" And pVal.BeforeAction = False Then
                        Try
                            oForm.Items.Item("CallName").Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Code", 0)
                        Catch ex As Exception
                        End Try

                        If oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                            oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                        End If

                    ElseIf pVal.ItemUID = "Competent" And pVal.BeforeAction = False Then
                        Try
                            oForm.Items.Item("Competent").Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Code", 0)
                        Catch ex As Exception
                        End Try

                        If oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                            oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                        End If

                    ElseIf pVal.ItemUID = "SSecName" And pVal.BeforeAction = False Then
                        Try
                            oForm.Items.Item("SSecName").Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Code", 0)
                        Catch ex As Exception
                        End Try

                        If oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                            oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                        End If

                    ElseIf pVal.ItemUID = "TSecName" And pVal.BeforeAction = False Then
                        Try
                            oForm.Items.Item("TSecName").Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Code", 0)
                        Catch ex As Exception
                        End Try

                        If oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                            oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                        End If

                    ElseIf pVal.ItemUID = "Mat2" And pVal.BeforeAction = False Then
                        dbd2 = oForm.DataSources.DBDataSources.Item("@SJ_MMSUCAR1")
                        dbd1 = oForm.DataSources.DBDataSources.Item("@SJ_MMSUCAR")
                        dbd3 = oForm.DataSources.DBDataSources.Item("@SJ_MMSUCAR2")
                        oMatrix2 = oForm.Items.Item("Mat2").Specific
                        ' Choosing a vehicle in Mat2 writes the code into row intRow (the row
                        ' recorded in U_MatRow) and into the header. It then performs the same
                        ' header/row swap as the got-focus branch.
                        If pVal.ColUID = "CarNO" Then
                            Try
                                oForm.Freeze(True)
                                If Trim(IIf(IsDBNull(dbd1.GetValue("U_MatRow", 0)) = True, 0, dbd1.GetValue("U_MatRow", 0))) = "" Then
                                    intRow = 0
                                Else
                                    Try
                                        intRow = Trim(IIf(IsDBNull(dbd1.GetValue("U_MatRow", 0)) = True, 0, dbd1.GetValue("U_MatRow", 0)))
                                    Catch ex As Exception
                                        oForm.Freeze(False)
                                        SboApplication.SetStatusBarMessage("获取行号错误，请取消后重新做单！ ", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                        BubbleEvent = False
                                        Return
                                    End Try

                                End If
                                Try
                                    ' A failure here, such as intRow 0 when no row is recorded
                                    ' yet, is swallowed, and the header value is still set below.
                                    oMatrix2.SetCellWithoutValidation(intRow, "CarNO", Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Code", 0))
                                Catch ex As Exception
                                End Try
                                Try
                                    dbd1.SetValue("U_CarNO", 0, Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Code", 0))
                                Catch ex As Exception
                                End Try
                                If intRow > 0 Then
                                    Try
                                        oMatrix2.SetCellWithoutValidation(intRow, "Driver", Trim(dbd1.GetValue("U_Driver", 0)))
                                        oMatrix2.SetCellWithoutValidation(intRow, "Partners", Trim(dbd1.GetValue("U_Partners", 0)))
                                        oMatrix2.SetCellWithoutValidation(intRow, "CallName", Trim(dbd1.GetValue("U_CallName", 0)))
                                        oMatrix2.SetCellWithoutValidation(intRow, "Competent", Trim(dbd1.GetValue("U_Competent", 0)))
                                        oMatrix2.SetCellWithoutValidation(intRow, "SMiles", Trim(dbd1.GetValue("U_SMiles", 0)))
                                        oMatrix2.SetCellWithoutValidation(intRow, "TMiles", Trim(dbd1.GetValue("U_TMiles", 0)))
                                        oMatrix2.SetCellWithoutValidation(intRow, "GoDate", Trim(dbd1.GetValue("U_GoDate", 0)))
                                        oMatrix2.SetCellWithoutValidation(intRow, "GoTime", Trim(dbd1.GetValue("U_GoTime", 0)))
                                        oMatrix2.SetCellWithoutValidation(intRow, "BackDate", Trim(dbd1.GetValue("U_BackDate", 0)))
                                        oMatrix2.SetCellWithoutValidation(intRow, "BackTime", Trim(dbd1.GetValue("U_BackTime", 0)))
                                        oMatrix2.SetCellWithoutValidation(intRow, "SSecName", Trim(dbd1.GetValue("U_SSecName", 0)))
                                        oMatrix2.SetCellWithoutValidation(intRow, "TSecName", Trim(dbd1.GetValue("U_TSecName", 0)))
                                        oMatrix2.SetCellWithoutValidation(intRow, "BaseTime", Trim(dbd1.GetValue("U_BaseTime", 0)))
                                        oMatrix2.SetCellWithoutValidation(intRow, "GBTime", Trim(dbd1.GetValue("U_GBTime", 0)))
                                        oMatrix2.SetCellWithoutValidation(intRow, "CarTime", Trim(dbd1.GetValue("U_CarTime", 0)))
                                        oMatrix2.SetCellWithoutValidation(intRow, "WaitTime", Trim(dbd1.GetValue("U_WaitTime", 0)))
                                        oMatrix2.SetCellWithoutValidation(intRow, "WorkTime", Trim(dbd1.GetValue("U_WorkTime", 0)))
                                        oMatrix2.SetCellWithoutValidation(intRow, "PayTime", Trim(dbd1.GetValue("U_PayTime", 0)))
                                        oMatrix2.SetCellWithoutValidation(intRow, "EatTime", Trim(dbd1.GetValue("U_EatTime", 0)))
                                        oMatrix2.SetCellWithoutValidation(intRow, "ALLTime", Trim(dbd1.GetValue("U_ALLTime", 0)))
                                        oMatrix2.SetCellWithoutValidation(intRow, "SumMiles", Trim(dbd1.GetValue("U_SumMiles", 0)))
                                        oMatrix2.SetCellWithoutValidation(intRow, "FuelCon", Trim(dbd1.GetValue("U_FuelCon", 0)))
                                        oMatrix2.SetCellWithoutValidation(intRow, "BestMpg", Trim(dbd1.GetValue("U_BestMpg", 0)))
                                        oMatrix2.SetCellWithoutValidation(intRow, "BaseBrPay", Trim(dbd1.GetValue("U_BaseBrPay", 0)))
                                        oMatrix2.SetCellWithoutValidation(intRow, "BrPay", Trim(dbd1.GetValue("U_BrPay", 0)))
                                        oMatrix2.SetCellWithoutValidation(intRow, "Volation", Trim(dbd1.GetValue("U_Volation", 0)))
                                        oMatrix2.SetCellWithoutValidation(intRow, "ParkFee", Trim(dbd1.GetValue("U_ParkFee", 0)))
                                        oMatrix2.SetCellWithoutValidation(intRow, "FuelCost", Trim(dbd1.GetValue("U_FuelCost", 0)))
                                        oMatrix2.SetCellWithoutValidation(intRow, "MealCost", Trim(dbd1.GetValue("U_MealCost", 0)))
                                        oMatrix2.SetCellWithoutValidation(intRow, "RepCost", Trim(dbd1.GetValue("U_RepCost", 0)))
                                        oMatrix2.SetCellWithoutValidation(intRow, "Other", Trim(dbd1.GetValue("U_Other", 0)))
                                        oMatrix2.SetCellWithoutValidation(intRow, "SumTotal", Trim(dbd1.GetValue("U_SumTotal", 0)))
                                        oMatrix2.SetCellWithoutValidation(intRow, "One", Trim(dbd1.GetValue("U_One", 0)))
                                        oMatrix2.SetCellWithoutValidation(intRow, "Two", Trim(dbd1.GetValue("U_Two", 0)))
                                        oMatrix2.SetCellWithoutValidation(intRow, "Three", Trim(dbd1.GetValue("U_Three", 0)))
                                        oMatrix2.SetCellWithoutValidation(intRow, "Four", Trim(dbd1.GetValue("U_Four", 0)))
                                        oMatrix2.SetCellWithoutValidation(intRow, "Five", Trim(dbd1.GetValue("U_Five", 0)))
                                        oMatrix2.SetCellWithoutValidation(intRow, "Six", Trim(dbd1.GetValue("U_Six", 0)))
                                        oMatrix2.SetCellWithoutValidation(intRow, "Seven", Trim(dbd1.GetValue("U_Seven", 0)))
                                        oMatrix2.SetCellWithoutValidation(intRow, "Eight", Trim(dbd1.GetValue("U_Eight", 0)))
                                        oMatrix2.SetCellWithoutValidation(intRow, "Nine", Trim(dbd1.GetValue("U_Nine", 0)))
                                        oMatrix2.SetCellWithoutValidation(intRow, "Ten", Trim(dbd1.GetValue("U_Ten", 0)))
                                        oMatrix2.SetCellWithoutValidation(intRow, "Eleven", Trim(dbd1.GetValue("U_Eleven", 0)))
                                        oMatrix2.SetCellWithoutValidation(intRow, "Twelve", Trim(dbd1.GetValue("U_Twelve", 0)))
                                        oMatrix2.SetCellWithoutValidation(intRow, "Remark", Trim(dbd1.GetValue("U_Remark", 0)))
                                        oMatrix2.FlushToDataSource()
                                        dbd1.SetValue("U_Driver", 0, dbd3.GetValue("U_Driver", pVal.Row - 1))
                                        dbd1.SetValue("U_Partners", 0, dbd3.GetValue("U_Partners", pVal.Row - 1))
                                        dbd1.SetValue("U_CallName", 0, dbd3.GetValue("U_CallName", pVal.Row - 1))
                                        dbd1.SetValue("U_Competent", 0, dbd3.GetValue("U_Competent", pVal.Row - 1))
                                        dbd1.SetValue("U_SMiles", 0, dbd3.GetValue("U_SMiles", pVal.Row - 1))
                                        dbd1.SetValue("U_TMiles", 0, dbd3.GetValue("U_TMiles", pVal.Row - 1))
                                        dbd1.SetValue("U_GoDate", 0, dbd3.GetValue("U_GoDate", pVal.Row - 1))
                                        dbd1.SetValue("U_GoTime", 0, dbd3.GetValue("U_GoTime", pVal.Row - 1))
                                        dbd1.SetValue("U_BackDate", 0, dbd3.GetValue("U_BackDate", pVal.Row - 1))
                                        dbd1.SetValue("U_BackTime", 0, dbd3.GetValue("U_BackTime", pVal.Row - 1))
                                        dbd1.SetValue("U_SSecName", 0, dbd3.GetValue("U_SSecName", pVal.Row - 1))
                                        dbd1.SetValue("U_TSecName", 0, dbd3.GetValue("U_TSecName", pVal.Row - 1))
                                        dbd1.SetValue("U_BaseTime", 0, dbd3.GetValue("U_BaseTime", pVal.Row - 1))
                                        dbd1.SetValue("U_GBTime", 0, dbd3.GetValue("U_GBTime", pVal.Row - 1))
                                        dbd1.SetValue("U_CarTime", 0, dbd3.GetValue("U_CarTime", pVal.Row - 1))
                                        dbd1.SetValue("U_WaitTime", 0, dbd3.GetValue("U_WaitTime", pVal.Row - 1))
                                        dbd1.SetValue("U_WorkTime", 0, dbd3.GetValue("U_WorkTime", pVal.Row - 1))
                                        dbd1.SetValue("U_PayTime", 0, dbd3.GetValue("U_PayTime", pVal.Row - 1))
                                        dbd1.SetValue("U_EatTime", 0, dbd3.GetValue("U_EatTime", pVal.Row - 1))
                                        dbd1.SetValue("U_ALLTime", 0, dbd3.GetValue("U_ALLTime", pVal.Row - 1))
                                        dbd1.SetValue("U_SumMiles", 0, dbd3.GetValue("U_SumMiles", pVal.Row - 1))
                                        dbd1.SetValue("U_FuelCon", 0, dbd3.GetValue("U_FuelCon", pVal.Row - 1))
                                        dbd1.SetValue("U_BestMpg", 0, dbd3.GetValue("U_BestMpg", pVal.Row - 1))
                                        dbd1.SetValue("U_BaseBrPay", 0, dbd3.GetValue("U_BaseBrPay", pVal.Row - 1))
                                        dbd1.SetValue("U_BrPay", 0, dbd3.GetValue("U_BrPay", pVal.Row - 1))
                                        dbd1.SetValue("U_Volation", 0, dbd3.GetValue("U_Volation", pVal.Row - 1))
                                        dbd1.SetValue("U_ParkFee", 0, dbd3.GetValue("U_ParkFee", pVal.Row - 1))
                                        dbd1.SetValue("U_FuelCost", 0, dbd3.GetValue("U_FuelCost", pVal.Row - 1))
                                        dbd1.SetValue("U_MealCost", 0, dbd3.GetValue("U_MealCost", pVal.Row - 1))
                                        dbd1.SetValue("U_RepCost", 0, dbd3.GetValue("U_RepCost", pVal.Row - 1))
                                        dbd1.SetValue("U_Other", 0, dbd3.GetValue("U_Other", pVal.Row - 1))
                                        dbd1.SetValue("U_SumTotal", 0, dbd3.GetValue("U_SumTotal", pVal.Row - 1))
                                        dbd1.SetValue("U_One", 0, dbd3.GetValue("U_One", pVal.Row - 1))
                                        dbd1.SetValue("U_Two", 0, dbd3.GetValue("U_Two", pVal.Row - 1))
                                        dbd1.SetValue("U_Three", 0, dbd3.GetValue("U_Three", pVal.Row - 1))
                                        dbd1.SetValue("U_Four", 0, dbd3.GetValue("U_Four", pVal.Row - 1))
                                        dbd1.SetValue("U_Five", 0, dbd3.GetValue("U_Five", pVal.Row - 1))
                                        dbd1.SetValue("U_Six", 0, dbd3.GetValue("U_Six", pVal.Row - 1))
                                        dbd1.SetValue("U_Seven", 0, dbd3.GetValue("U_Seven", pVal.Row - 1))
                                        dbd1.SetValue("U_Eight", 0, dbd3.GetValue("U_Eight", pVal.Row - 1))
                                        dbd1.SetValue("U_Nine", 0, dbd3.GetValue("U_Nine", pVal.Row - 1))
                                        dbd1.SetValue("U_Ten", 0, dbd3.GetValue("U_Ten", pVal.Row - 1))
                                        dbd1.SetValue("U_Eleven", 0, dbd3.GetValue("U_Eleven", pVal.Row - 1))
                                        dbd1.SetValue("U_Twelve", 0, dbd3.GetValue("U_Twelve", pVal.Row - 1))
                                        dbd1.SetValue("U_Remark", 0, dbd3.GetValue("U_Remark", pVal.Row - 1))
                                        dbd1.SetValue("U_MatRow", 0, pVal.Row)
                                    Catch ex As Exception
                                    End Try
                                Else
                                    ' Without a recorded row, the focused row's values are only
                                    ' copied into the header. U_MatRow is not updated in this
                                    ' branch.
                                    Try
                                        dbd1.SetValue("U_Driver", 0, dbd3.GetValue("U_Driver", pVal.Row - 1))
                                        dbd1.SetValue("U_Partners", 0, dbd3.GetValue("U_Partners", pVal.Row - 1))
                                        dbd1.SetValue("U_CallName", 0, dbd3.GetValue("U_CallName", pVal.Row - 1))
                                        dbd1.SetValue("U_Competent", 0, dbd3.GetValue("U_Competent", pVal.Row - 1))
                                        dbd1.SetValue("U_SMiles", 0, dbd3.GetValue("U_SMiles", pVal.Row - 1))
                                        dbd1.SetValue("U_TMiles", 0, dbd3.GetValue("U_TMiles", pVal.Row - 1))
                                        dbd1.SetValue("U_GoDate", 0, dbd3.GetValue("U_GoDate", pVal.Row - 1))
                                        dbd1.SetValue("U_GoTime", 0, dbd3.GetValue("U_GoTime", pVal.Row - 1))
                                        dbd1.SetValue("U_BackDate", 0, dbd3.GetValue("U_BackDate", pVal.Row - 1))
                                        dbd1.SetValue("U_BackTime", 0, dbd3.GetValue("U_BackTime", pVal.Row - 1))
                                        dbd1.SetValue("U_SSecName", 0, dbd3.GetValue("U_SSecName", pVal.Row - 1))
                                        dbd1.SetValue("U_TSecName", 0, dbd3.GetValue("U_TSecName", pVal.Row - 1))
                                        dbd1.SetValue("U_BaseTime", 0, dbd3.GetValue("U_BaseTime", pVal.Row - 1))
                                        dbd1.SetValue("U_GBTime", 0, dbd3.GetValue("U_GBTime", pVal.Row - 1))
                                        dbd1.SetValue("U_CarTime", 0, dbd3.GetValue("U_CarTime", pVal.Row - 1))
                                        dbd1.SetValue("U_WaitTime", 0, dbd3.GetValue("U_WaitTime", pVal.Row - 1))
                                        dbd1.SetValue("U_WorkTime", 0, dbd3.GetValue("U_WorkTime", pVal.Row - 1))
                                        dbd1.SetValue("U_PayTime", 0, dbd3.GetValue("U_PayTime", pVal.Row - 1))
                                        dbd1.SetValue("U_EatTime", 0, dbd3.GetValue("U_EatTime", pVal.Row - 1))
                                        dbd1.SetValue("U_ALLTime", 0, dbd3.GetValue("U_ALLTime", pVal.Row - 1))
                                        dbd1.SetValue("U_SumMiles", 0, dbd3.GetValue("U_SumMiles", pVal.Row - 1))
                                        dbd1.SetValue("U_FuelCon", 0, dbd3.GetValue("U_FuelCon", pVal.Row - 1))
                                        dbd1.SetValue("U_BestMpg", 0, dbd3.GetValue("U_BestMpg", pVal.Row - 1))
                                        dbd1.SetValue("U_BaseBrPay", 0, dbd3.GetValue("U_BaseBrPay", pVal.Row - 1))
                                        dbd1.SetValue("U_BrPay", 0, dbd3.GetValue("U_BrPay", pVal.Row - 1))
                                        dbd1.SetValue("U_Volation", 0, dbd3.GetValue("U_Volation", pVal.Row - 1))
                                        dbd1.SetValue("U_ParkFee", 0, dbd3.GetValue("U_ParkFee", pVal.Row - 1))
                                        dbd1.SetValue("U_FuelCost", 0, dbd3.GetValue("U_FuelCost", pVal.Row - 1))
                                        dbd1.SetValue("U_MealCost", 0, dbd3.GetValue("U_MealCost", pVal.Row - 1))
                                        dbd1.SetValue("U_RepCost", 0, dbd3.GetValue("U_RepCost", pVal.Row - 1))
                                        dbd1.SetValue("U_Other", 0, dbd3.GetValue("U_Other", pVal.Row - 1))
                                        dbd1.SetValue("U_SumTotal", 0, dbd3.GetValue("U_SumTotal", pVal.Row - 1))
                                        dbd1.SetValue("U_One", 0, dbd3.GetValue("U_One", pVal.Row - 1))
                                        dbd1.SetValue("U_Two", 0, dbd3.GetValue("U_Two", pVal.Row - 1))
                                        dbd1.SetValue("U_Three", 0, dbd3.GetValue("U_Three", pVal.Row - 1))
                                        dbd1.SetValue("U_Four", 0, dbd3.GetValue("U_Four", pVal.Row - 1))
                                        dbd1.SetValue("U_Five", 0, dbd3.GetValue("U_Five", pVal.Row - 1))
                                        dbd1.SetValue("U_Six", 0, dbd3.GetValue("U_Six", pVal.Row - 1))
                                        dbd1.SetValue("U_Seven", 0, dbd3.GetValue("U_Seven", pVal.Row - 1))
                                        dbd1.SetValue("U_Eight", 0, dbd3.GetValue("U_Eight", pVal.Row - 1))
                                        dbd1.SetValue("U_Nine", 0, dbd3.GetValue("U_Nine", pVal.Row - 1))
                                        dbd1.SetValue("U_Ten", 0, dbd3.GetValue("U_Ten", pVal.Row - 1))
                                        dbd1.SetValue("U_Eleven", 0, dbd3.GetValue("U_Eleven", pVal.Row - 1))
                                        dbd1.SetValue("U_Twelve", 0, dbd3.GetValue("U_Twelve", pVal.Row - 1))
                                        dbd1.SetValue("U_Remark", 0, dbd3.GetValue("U_Remark", pVal.Row - 1))
                                    Catch ex As Exception
                                    End Try
                                End If
                                ' Keeps one empty row at the bottom of Mat2. As soon as the last
                                ' row has a vehicle number, a new row is added and every column of
                                ' the new row is set to empty.
                                If oMatrix2.VisualRowCount > 0 Then
                                    If Trim(oMatrix2.Columns.Item("CarNO").Cells.Item(oMatrix2.VisualRowCount).Specific.String) <> "" Then
                                        oMatrix2.AddRow(1)
                                        oMatrix2.SetCellWithoutValidation(oMatrix2.VisualRowCount, "CarNO", "")
                                        oMatrix2.SetCellWithoutValidation(oMatrix2.VisualRowCount, "Driver", "")
                                        oMatrix2.SetCellWithoutValidation(oMatrix2.VisualRowCount, "Partners", "")
                                        oMatrix2.SetCellWithoutValidation(oMatrix2.VisualRowCount, "CallName", "")
                                        oMatrix2.SetCellWithoutValidation(oMatrix2.VisualRowCount, "Competent", "")
                                        oMatrix2.SetCellWithoutValidation(oMatrix2.VisualRowCount, "SMiles", "")
                                        oMatrix2.SetCellWithoutValidation(oMatrix2.VisualRowCount, "TMiles", "")
                                        oMatrix2.SetCellWithoutValidation(oMatrix2.VisualRowCount, "GoDate", "")
                                        oMatrix2.SetCellWithoutValidation(oMatrix2.VisualRowCount, "GoTime", "")
                                        oMatrix2.SetCellWithoutValidation(oMatrix2.VisualRowCount, "BackDate", "")
                                        oMatrix2.SetCellWithoutValidation(oMatrix2.VisualRowCount, "BackTime", "")
                                        oMatrix2.SetCellWithoutValidation(oMatrix2.VisualRowCount, "SSecName", "")
                                        oMatrix2.SetCellWithoutValidation(oMatrix2.VisualRowCount, "TSecName", "")
                                        oMatrix2.SetCellWithoutValidation(oMatrix2.VisualRowCount, "BaseTime", "")
                                        oMatrix2.SetCellWithoutValidation(oMatrix2.VisualRowCount, "GBTime", "")
                                        oMatrix2.SetCellWithoutValidation(oMatrix2.VisualRowCount, "CarTime", "")
                                        oMatrix2.SetCellWithoutValidation(oMatrix2.VisualRowCount, "WaitTime", "")
                                        oMatrix2.SetCellWithoutValidation(oMatrix2.VisualRowCount, "WorkTime", "")
                                        oMatrix2.SetCellWithoutValidation(oMatrix2.VisualRowCount, "PayTime", "")
                                        oMatrix2.SetCellWithoutValidation(oMatrix2.VisualRowCount, "EatTime", "")
                                        oMatrix2.SetCellWithoutValidation(oMatrix2.VisualRowCount, "ALLTime", "")
                                        oMatrix2.SetCellWithoutValidation(oMatrix2.VisualRowCount, "SumMiles", "")
                                        oMatrix2.SetCellWithoutValidation(oMatrix2.VisualRowCount, "FuelCon", "")
                                        oMatrix2.SetCellWithoutValidation(oMatrix2.VisualRowCount, "BestMpg", "")
                                        oMatrix2.SetCellWithoutValidation(oMatrix2.VisualRowCount, "BaseBrPay", "")
                                        oMatrix2.SetCellWithoutValidation(oMatrix2.VisualRowCount, "BrPay", "")
                                        oMatrix2.SetCellWithoutValidation(oMatrix2.VisualRowCount, "Volation", "")
                                        oMatrix2.SetCellWithoutValidation(oMatrix2.VisualRowCount, "ParkFee", "")
                                        oMatrix2.SetCellWithoutValidation(oMatrix2.VisualRowCount, "FuelCost", "")
                                        oMatrix2.SetCellWithoutValidation(oMatrix2.VisualRowCount, "MealCost", "")
                                        oMatrix2.SetCellWithoutValidation(oMatrix2.VisualRowCount, "RepCost", "")
                                        oMatrix2.SetCellWithoutValidation(oMatrix2.VisualRowCount, "Other", "")
                                        oMatrix2.SetCellWithoutValidation(oMatrix2.VisualRowCount, "SumTotal", "")
                                        oMatrix2.SetCellWithoutValidation(oMatrix2.VisualRowCount, "One", "")
                                        oMatrix2.SetCellWithoutValidation(oMatrix2.VisualRowCount, "Two", "")
                                        oMatrix2.SetCellWithoutValidation(oMatrix2.VisualRowCount, "Three", "")
                                        oMatrix2.SetCellWithoutValidation(oMatrix2.VisualRowCount, "Four", "")
                                        oMatrix2.SetCellWithoutValidation(oMatrix2.VisualRowCount, "Five", "")
                                        oMatrix2.SetCellWithoutValidation(oMatrix2.VisualRowCount, "Six", "")
                                        oMatrix2.SetCellWithoutValidation(oMatrix2.VisualRowCount, "Seven", "")
                                        oMatrix2.SetCellWithoutValidation(oMatrix2.VisualRowCount, "Eight", "")
                                        oMatrix2.SetCellWithoutValidation(oMatrix2.VisualRowCount, "Nine", "")
                                        oMatrix2.SetCellWithoutValidation(oMatrix2.VisualRowCount, "Ten", "")
                                        oMatrix2.SetCellWithoutValidation(oMatrix2.VisualRowCount, "Eleven", "")
                                        oMatrix2.SetCellWithoutValidation(oMatrix2.VisualRowCount, "Twelve", "")
                                        oMatrix2.SetCellWithoutValidation(oMatrix2.VisualRowCount, "Remark", "")
                                        ' VisOrder is renumbered 1..RowCount after the insert.
                                        ' Example: three rows get 1, 2, 3. Rows without a vehicle
                                        ' number have their LineId cleared.
                                        For k = 1 To oMatrix2.RowCount
                                            oMatrix2.Columns.Item("VisOrder").Cells.Item(k).Specific.String = k
                                            If Trim(oMatrix2.Columns.Item("CarNO").Cells.Item(k).Specific.String) = "" Then
                                                oMatrix2.Columns.Item("LineId").Cells.Item(k).Specific.String = ""
                                            End If
                                        Next
                                        oMatrix2.FlushToDataSource()
                                        ' Adding a row counts as a change, so an OK-mode form is
                                        ' moved to update mode.
                                        If oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                                            oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                                        End If
                                    End If
                                End If
                            Catch ex As Exception
                            Finally
                                ' The Finally block flushes Mat2, unfreezes the form and returns
                                ' the cursor to the CarNO cell of the row the user picked from,
                                ' whether or not the swap succeeded.
                                oMatrix2.FlushToDataSource()
                                oForm.Freeze(False)
                                oMatrix2.Columns.Item("CarNO").Cells.Item(pVal.Row).Click(SAPbouiCOM.BoCellClickType.ct_Regular, 0)
                            End Try

                        End If
                    ElseIf pVal.ItemUID = "Mat1" And pVal.BeforeAction = False Then
                        oMatrix1 = oForm.Items.Item("Mat1").Specific
                        If pVal.ColUID = "WhsCode" Then
                            Try
                                ' The warehouse chosen in Mat1 is written into the cell of the row
                                ' that raised the event. Errors are ignored.
                                oMatrix1.Columns.Item("WhsCode").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "WhsCode", 0)
                            Catch ex As Exception
                            End Try
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_VALIDATE
                    ' dbd1 is rebound to the line table here, so its row indexes match Mat1 rows
                    ' minus 1.
                    If pVal.BeforeAction = False And pVal.ItemUID = "Mat1" Then
                        oMatrix1 = oForm.Items.Item("Mat1").Specific
                        dbd1 = oForm.DataSources.DBDataSources.Item("@SJ_MMSUCAR1")
                        ' Volume is recomputed only when Qty, AVolume or GVolume actually changed.
                        ' Flushing first makes the edited value readable from the data source.
                        If pVal.ItemChanged And (pVal.ColUID = "Qty" Or pVal.ColUID = "AVolume" Or pVal.ColUID = "GVolume") Then
                            oMatrix1.FlushToDataSource()
                            '数量*长宽高
                            Try
                                oForm.Freeze(True)
                                ' U_Volume = U_Qty * U_AVolume + U_GVolume. Example: Qty 4,
                                ' AVolume 0.5, GVolume 0.2 give 2.2. A value CDbl cannot parse
                                ' throws, and U_Volume is left unchanged.
                                dbd1.SetValue("U_Volume", pVal.Row - 1, (CDbl(IIf(IsDBNull(dbd1.GetValue("U_Qty", pVal.Row - 1)) = True, 0, dbd1.GetValue("U_Qty", pVal.Row - 1))) * CDbl(IIf(IsDBNull(dbd1.GetValue("U_AVolume", pVal.Row - 1)) = True, 0, dbd1.GetValue("U_AVolume", pVal.Row - 1))) + CDbl(IIf(IsDBNull(dbd1.GetValue("U_GVolume", pVal.Row - 1)) = True, 0, dbd1.GetValue("U_GVolume", pVal.Row - 1))))) '体积
                            Catch ex As Exception
                            Finally
                                ' Reloading from the data source shows the new volume, and it runs
                                ' in Finally so the form is always unfrozen afterwards.
                                oMatrix1.LoadFromDataSource()
                                oForm.Freeze(False)
                            End Try
                            ' The reload rewrites every row, so the cursor is put back on the cell
                            ' that was just edited.
                            If pVal.ColUID = "Qty" Then
                                oMatrix1.Columns.Item("Qty").Cells.Item(pVal.Row).Click(SAPbouiCOM.BoCellClickType.ct_Regular, 0)
                            ElseIf pVal.ColUID = "AVolume" Then
                                oMatrix1.Columns.Item("AVolume").Cells.Item(pVal.Row).Click(SAPbouiCOM.BoCellClickType.ct_Regular, 0)
                            Else
                                oMatrix1.Columns.Item("GVolume").Cells.Item(pVal.Row).Click(SAPbouiCOM.BoCellClickType.ct_Regular, 0)
                            End If
                        ElseIf pVal.ItemChanged And pVal.ColUID = "BoxQty" Then
                            ' The header BoxQty is the sum of U_BoxQty over all lines, recomputed
                            ' from the flushed data source on every change. Example: 3, 5 and 2
                            ' give 10.
                            oMatrix1.FlushToDataSource()
                            Dim totalBoxQ As Double = 0
                            For k = 0 To dbd1.Size - 1
                                totalBoxQ += CDbl(IIf(IsDBNull(dbd1.GetValue("U_BoxQty", k)), 0, dbd1.GetValue("U_BoxQty", k)))
                            Next
                            oForm.Items.Item("BoxQty").Specific.String = totalBoxQ
                        End If
                    End If
            End Select
        Catch ex As Exception
            ' The full exception text, including the stack, goes to the status bar as an error.
            ' The event then continues with the BubbleEvent value set so far.
            SboApplication.SetStatusBarMessage("" & ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

End Class
End Namespace
