' Runs an SAP Business One form for inspecting outsourced production receipts, with header data in
' @SJ_MMSOUCK and lines in @SJ_MMSOUCK1 shown in matrix Mat1. ItemEvent dispatches on the event
' type. It fills rows from choose-from-list picks and opens child forms for copy-from, line split
' and inspection record. Each pairing is stored in Form_ModuleHas and Module_FormModuleHas so the
' parent stays blocked while the child is open. The Create button posts a goods receipt against
' production orders through the DI API, then marks the lines it used and, once no line is left,
' the header. MenuEvent and Menu_Cancel handle defaults, browsing and cancellation; FormDataEvent
' and Set_FormData reapply button state and row editability after each load.
Imports PublicClass.PublicFun

Namespace MMS
''' <summary>
''' Handles events for the forms routed to it. The two private fields below keep their values
''' between calls, so a value set by one event is seen by later events.
''' </summary>
Public Class MPS_OUCK
    Inherits BaseForm
    Shared Public sProCode As String
    ''' <summary>
    ''' Holds SQL text that ITEM_PRESSED runs after a successful add. The OK/Add click handler
    ''' resets it to empty before each press, so it runs only if something fills it between the
    ''' press and the add.
    ''' </summary>
    Dim OnlyStr As String = ""
    ''' <summary>
    ''' Holds the UID of the last clicked item, whether the click was before or after the action.
    ''' FORM_CLOSE reads it to tell a close through button "2" apart from any other close.
    ''' </summary>
    Private spValItemUID As String = ""
#Region "ItemEvent"
    ''' <summary>
    ''' Routes every item event of this form through one Select Case on the event type. Any
    ''' exception raised in a branch reaches the single Catch at the end and appears on the status
    ''' bar, so a failing step stops the rest of that branch.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        oForm = SboApplication.Forms.Item(FormUID)
        ' When this form has an open child form, the event is cancelled and the child is brought
        ' to the front. The parent then acts as if modal. The Select Case below still runs for
        ' this event; only the platform's default processing is suppressed.
        If Form_ModuleHas.ContainsKey(pVal.FormUID) Then
            BubbleEvent = False
            SboApplication.Forms.Item(Form_ModuleHas.Item(pVal.FormUID).ToString).Select()
        End If
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                    Dim oMatrix As SAPbouiCOM.Matrix
                    oMatrix = oForm.Items.Item("Mat1").Specific
                    ' Runs only after the pick is applied, so the chosen values can be read back
                    ' through Get_CHOOSE_FROM_LIST_Value from row 0 of the selection.
                    If pVal.BeforeAction = False Then
                        ' Picking an inspection item copies its code, name, type, tool, limits and
                        ' level into the same matrix row. Each assignment sits in its own Try, so
                        ' a missing field or an empty selection skips only that cell and leaves
                        ' the others filled.
                        If pVal.ItemUID = "Mat1" And pVal.ColUID = "DetePro" Then
                            Try : oMatrix.Columns.Item("DetePro").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Code", 0) : Catch ex As Exception : End Try
                            Try : oMatrix.Columns.Item("DeteDesc").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Name", 0) : Catch ex As Exception : End Try
                            ' DeteType is a combo cell, so it is set by selecting the matching
                            ' value instead of assigning text.
                            Try : oMatrix.Columns.Item("DeteType").Cells.Item(pVal.Row).Specific.Select(Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_DeteType", 0), SAPbouiCOM.BoSearchKey.psk_ByValue) : Catch ex As Exception : End Try
                            Try : oMatrix.Columns.Item("DeteTool").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_DeteTool", 0) : Catch ex As Exception : End Try
                            Try : oMatrix.Columns.Item("PassCaps").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_PassCaps", 0) : Catch ex As Exception : End Try
                            Try : oMatrix.Columns.Item("PassLow").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_PassLow", 0) : Catch ex As Exception : End Try
                            Try : oMatrix.Columns.Item("DeteLevl").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_DeteLevl", 0) : Catch ex As Exception : End Try
                            ' Stamps the row with the current date from Get_NowDate(Connection)
                            ' rather than from the local clock.
                            Try : oMatrix.Columns.Item("DeteDate").Cells.Item(pVal.Row).Specific.string = Get_NowDate(Connection) : Catch ex As Exception : End Try
                        ElseIf pVal.ItemUID = "CardCode" Then
                            Try : oForm.Items.Item("CardCode").Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CardCode", 0) : Catch ex As Exception : End Try
                            Try : oForm.Items.Item("CardName").Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CardName", 0) : Catch ex As Exception : End Try
                        ElseIf pVal.ItemUID = "CheckUser" Then
                            Try : oForm.Items.Item("CheckUser").Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Code", 0) : Catch ex As Exception : End Try
                        End If
                        ' A value set in code on a form in OK mode would not otherwise be offered
                        ' for saving, so the form is moved to update mode.
                        If oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                            oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                        End If
                    End If
                ' Keeps the RECT frame around the matrix after a resize. Only visible forms are
                ' adjusted, and only after the resize has happened, because the item positions are
                ' final only then.
                Case SAPbouiCOM.BoEventTypes.et_FORM_RESIZE
                    oForm = SboApplication.Forms.Item(FormUID)
                    If pVal.BeforeAction = False And oForm.Visible = True Then
                        ' Width runs from RECT's left edge to 5 past Mat1's right edge. For
                        ' example, RECT.Left 10, Mat1.Left 20 and Mat1.Width 500 give 20 − 10 +
                        ' 500 + 5 = 515. The height uses the same idea with a margin of 10.
                        oForm.Items.Item("RECT").Width = oForm.Items.Item("Mat1").Left - oForm.Items.Item("RECT").Left + oForm.Items.Item("Mat1").Width + 5
                        oForm.Items.Item("RECT").Height = oForm.Items.Item("Mat1").Top - oForm.Items.Item("RECT").Top + oForm.Items.Item("Mat1").Height + 10
                    End If
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    spValItemUID = pVal.ItemUID
                    ' Copy-from is allowed only in add mode and needs a customer code. It opens
                    ' the selection form and passes the code to it through that form's CardCode
                    ' user data source.
                    If pVal.ItemUID = "CopyFrom" And pVal.BeforeAction = False Then
                        If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                            SboApplication.SetStatusBarMessage("请在添加模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            Exit Sub
                        End If
                        ' This failing check sets BubbleEvent after the action has already
                        ' happened, so it only stops the rest of this branch.
                        If Trim(oForm.Items.Item("CardCode").Specific.String) = "" Then
                            SboApplication.SetStatusBarMessage("请选择客户编码！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        End If
                        Dim VendorCardCode As String = Trim(oForm.Items.Item("CardCode").Specific.string)
                        ' From here oForm refers to the new child form, not to the inspection
                        ' document.
                        oForm = FormCreate(SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.委外收货检验_选择.xml"), FormCount, "")
                        ' Records the pairing both ways: parent to child, which the check at the
                        ' top of ItemEvent uses to block the parent, and child to parent. Add
                        ' fails on a key that is already present, and the outer Catch then reports
                        ' it.
                        Form_ModuleHas.Add(pVal.FormUID, oForm.UniqueID)
                        Module_FormModuleHas.Add(oForm.UniqueID, pVal.FormUID)
                        oForm.DataSources.UserDataSources.Item("CardCode").Value = VendorCardCode
                    ElseIf pVal.BeforeAction = False And pVal.ItemUID = "SplitLine" Then
                        ' A disabled button still raises a click event, so the Enabled state is
                        ' checked here.
                        If oForm.Items.Item("SplitLine").Enabled = False Then Exit Sub
                        Dim SplitLineNum As Integer = 0
                        Dim oMatrix As SAPbouiCOM.Matrix
                        oMatrix = oForm.Items.Item("Mat1").Specific
                        Dim VisualRowCount As Integer = oMatrix.VisualRowCount
                        ' Walks every visible row. SplitLineNum ends as the last selected row; for
                        ' example, with rows 2 and 4 selected and neither inspected, row 4 is
                        ' split. If any selected row has IsCheck "Y", the whole split is refused.
                        For i As Integer = 1 To VisualRowCount Step 1
                            If oMatrix.IsRowSelected(i) = True Then
                                If Trim(oMatrix.Columns.Item("IsCheck").Cells.Item(i).Specific.Selected.Value) = "Y" Then
                                    SboApplication.SetStatusBarMessage("已检验的行不允许拆分!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                    Exit Sub
                                Else
                                    SplitLineNum = i
                                End If
                            End If
                        Next
                        If SplitLineNum > 0 Then
                            ' Find mode is the case rejected here; add, OK and update modes may
                            ' split.
                            If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE And oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE And oForm.Mode <> SAPbouiCOM.BoFormMode.fm_UPDATE_MODE Then
                                SboApplication.SetStatusBarMessage("请在确定模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                Exit Sub
                            End If
                            Dim ItemCode As String = Trim(oMatrix.Columns.Item("ItemCode").Cells.Item(SplitLineNum).Specific.String)
                            Dim ItemName As String = Trim(oMatrix.Columns.Item("ItemName").Cells.Item(SplitLineNum).Specific.String)
                            ' CDbl throws on an empty or non-numeric cell, which ends the split
                            ' through the outer Catch. The result is held as a string because it
                            ' is only written into a text field.
                            Dim CheckQty As String = CDbl(oMatrix.Columns.Item("CheckQty").Cells.Item(SplitLineNum).Specific.String)
                            Dim PvalRow As String = SplitLineNum.ToString

                            '打开拆分页面
                            oForm = FormCreate(SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.委外收货检验_拆分行.xml"), FormCount, "")
                            Form_ModuleHas.Add(pVal.FormUID, oForm.UniqueID)
                            Module_FormModuleHas.Add(oForm.UniqueID, pVal.FormUID)
                            oForm.Items.Item("ItemCode").Specific.string = ItemCode
                            oForm.Items.Item("ItemName").Specific.string = ItemName
                            oForm.Items.Item("PvalRow").Specific.string = PvalRow
                            oForm.Items.Item("Qty").Specific.string = CheckQty
                        Else
                            SboApplication.SetStatusBarMessage("请选中需要拆分的行！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        End If
                    ElseIf pVal.ItemUID = "1" Then
                        Dim odbds_Form As SAPbouiCOM.DBDataSource
                        odbds_Form = oForm.DataSources.DBDataSources.Item("@SJ_MMSOUCK")
                        Dim oMatrix As SAPbouiCOM.Matrix
                        oMatrix = oForm.Items.Item("Mat1").Specific
                        Dim odbds_Detail As SAPbouiCOM.DBDataSource
                        Dim SqlStr As String = ""
                        Dim DocNum As String = ""
                        Dim ErrMessage As String = "("
                        Dim DocInfoHada As New Hashtable
                        If pVal.BeforeAction = True Then
                            ' Clears any SQL from an earlier press so that the after-action
                            ' ITEM_PRESSED step does not run stale text.
                            OnlyStr = ""
                            If oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                                ' Removes rows whose U_OWORNO is empty before the add goes
                                ' through, through Menu_Del_MatErrRow with U_OWORNO as the key
                                ' column.
                                Menu_Del_MatErrRow("Mat1", "@SJ_MMSOUCK1", oForm, "U_OWORNO", "", "", "")
                                ' After that cleanup, a single remaining row without an OWORNO
                                ' means the document has no real lines, so the add is refused.
                                If oMatrix.VisualRowCount = 1 Then
                                    If oMatrix.Columns.Item("OWORNO").Cells.Item(1).Specific.string = "" Then
                                        SboApplication.SetStatusBarMessage("不允许添加空数据!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                        BubbleEvent = False
                                        Exit Sub
                                    End If
                                End If
                            ElseIf oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE And Trim(odbds_Form.GetValue("U_Status", 0)) = "Y" Then
                                SboApplication.SetStatusBarMessage("已生成【采购收货】，不允许修改数据！", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                BubbleEvent = False
                                Exit Sub
                            End If
                        End If
                    ElseIf pVal.BeforeAction = False And pVal.ItemUID = "Create" Then
                        If oForm.Items.Item("Create").Enabled = False Then Exit Sub
                        If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                            SboApplication.SetStatusBarMessage("请在确定模式下操作！ ", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        Else
                            '检查是否有交货日期，没有交货日期则提示
                            If Trim(oForm.Items.Item("DueDate").Specific.String) = "" Then
                                SboApplication.SetStatusBarMessage("收货过账日期不能为空，字段- [过账日期]!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If
                            '检查是不是已取消的单据，不允许取消
                            Dim strSQL As String = "select DocNum from  [@SJ_MMSOUCK] where   DocNum = '" & EscSql(Trim(oForm.Items.Item("DocNum").Specific.string)) & "' AND  U_Status = N'C' "
                            Dim RSet() As System.Data.DataRow
                            RSet = Get_DataRow(strSQL, Connection, "")
                            If RSet.Length > 0 Then
                                SboApplication.SetStatusBarMessage("该单据已已取消,操作终止!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If
                            '检查是不是已收货单据，不允许取消
                            strSQL = "select DocNum from  [@SJ_MMSOUCK] where   DocNum = '" & EscSql(Trim(oForm.Items.Item("DocNum").Specific.string)) & "' AND  U_Status = N'Y' "
                            RSet = Get_DataRow(strSQL, Connection, "")
                            If RSet.Length > 0 Then
                                SboApplication.SetStatusBarMessage("该单据已创建交货单,操作终止!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If
                            ' Finds a line that is chosen but not yet inspected; its VisOrder
                            ' appears in the message, and one such line is enough to block
                            ' posting.
                            strSQL = "select TOP 1 VisOrder  from  [@SJ_MMSOUCK1] where   DocEntry = '" & EscSql(Trim(oForm.Items.Item("DocEntry").Specific.string)) & "' AND  ISNULL(U_IsCheck,'N') = 'N' AND  ISNULL(U_Choose,'N') = 'Y'     "
                            RSet = Get_DataRow(strSQL, Connection, "")
                            If RSet.Length > 0 Then
                                SboApplication.SetStatusBarMessage("行[" & Trim(RSet(0)(0)) & "]并未检验完成，请检验完成之后再进行此操作！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If
                            ' Lines with a NULL or zero receipt quantity change only the wording
                            ' of the confirmation. Set_MsgBox returning True means the user
                            ' agreed, and any other answer cancels.
                            strSQL = "select DocEntry from  [@SJ_MMSOUCK1] where   DocEntry = '" & EscSql(Trim(oForm.Items.Item("DocEntry").Specific.string)) & "' AND  ISNULL(U_OUFBQty,0) = 0 "
                            RSet = Get_DataRow(strSQL, Connection, "")
                            If RSet.Length > 0 Then
                                If Set_MsgBox(SboApplication, SBOLanguage, "有收货数量为0的生产订单，您确定要继续进行收货吗?", _
                                                   "Do you want to Create delivery?", "是", "否", "Yes", "No") = True Then
                                Else
                                    BubbleEvent = False
                                    Exit Sub
                                End If
                            Else
                                If Set_MsgBox(SboApplication, SBOLanguage, "确认要进行生产收货?", _
                                                   "Do you want to Create delivery?", "是", "否", "Yes", "No") = True Then
                                Else
                                    BubbleEvent = False
                                    Exit Sub
                                End If
                            End If
                        End If

                        Dim SqlStr As String
                        Dim ITEMLINE As String = ""
                        Dim LinesAdded As Boolean = False
                        Dim odbds_Detail As SAPbouiCOM.DBDataSource
                        Dim oInvGenEntry As SAPbobsCOM.Documents
                        Dim intRetCode As Integer
                        Dim strDocEntry As String
                        Dim oMatrix As SAPbouiCOM.Matrix

                        odbds_Detail = oForm.DataSources.DBDataSources.Item("@SJ_MMSOUCK1")
                        ' Connects the DI API company object used to post the receipt. It is
                        ' disconnected and released after posting below, so each Create press
                        ' works on its own connection.
                        SetCompany(True, SboApplication, SboCompany)
                        ' The receipt is an inventory goods-receipt document. Each of its lines is
                        ' based on a production order and completes that order's transaction.
                        oInvGenEntry = SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oInventoryGenEntry)
                        '  单头信息
                        oInvGenEntry.DocDate = oForm.Items.Item("DueDate").Specific.String
                        oMatrix = oForm.Items.Item("Mat1").Specific
                        ' Iterates the detail data source by record index from 0, not the matrix
                        ' by visual row, so the values are the ones loaded from the database.
                        For n As Integer = 0 To odbds_Detail.Size - 1 Step 1
                            ' U_OWORNO holds the production order's DocEntry (the picker writes
                            ' OWOR.DocEntry), so the order is looked up by it here for each row.
                            Dim SQLStr1 As String = " select DocEntry from OWOR where DocEntry = '" & EscSql(Trim(odbds_Detail.GetValue("U_OWORNO", n))) & "' "
                            RecordSet = Get_DataRow(SQLStr1, Connection, "")
                            ' A line is posted only when its production order exists, it is chosen
                            ' (U_Choose Y), it has no receipt yet (U_IsCreate not Y), it is
                            ' inspected (U_IsCheck Y) and its receipt quantity is above zero. The
                            ' ElseIf below takes the same lines with quantity 0.
                            If Trim(RecordSet(0).Item("DocEntry")) <> "" And Trim(odbds_Detail.GetValue("U_Choose", n)) = "Y" And Trim(odbds_Detail.GetValue("U_IsCreate", n)) <> "Y" And Trim(odbds_Detail.GetValue("U_IsCheck", n)) = "Y" And odbds_Detail.GetValue("U_OUFBQty", n) > 0 Then
                                ' Shows the 1-based line number as progress while the document is
                                ' built.
                                SboApplication.SetStatusBarMessage("正在收货第 " & n + 1 & " 行", SAPbouiCOM.BoMessageTime.bmt_Short, False)

                                '添加行
                                oInvGenEntry.Lines.BaseEntry = RecordSet(0).Item("DocEntry")
                                oInvGenEntry.Lines.TransactionType = SAPbobsCOM.BoTransactionTypeEnum.botrntComplete

                                ' When OutsAcctCode is set, it replaces the default account on
                                ' each posted line.
                                If OutsAcctCode <> "" Then
                                    oInvGenEntry.Lines.AccountCode = OutsAcctCode '委外收货 外协 会计科目
                                End If
                                oInvGenEntry.Lines.Quantity = odbds_Detail.GetValue("U_OUFBQty", n)
                                oInvGenEntry.Lines.WarehouseCode = Trim(odbds_Detail.GetValue("U_WhsCode", n))
                                ' These user fields link the receipt line back to this inspection
                                ' document and line. U_BaseNum also receives the DocEntry field's
                                ' value.
                                oInvGenEntry.Lines.UserFields.Fields.Item("U_BaseType").Value = "SJ_OUCK"
                                oInvGenEntry.Lines.UserFields.Fields.Item("U_BaseEntry").Value = Trim(oForm.Items.Item("DocEntry").Specific.String)
                                oInvGenEntry.Lines.UserFields.Fields.Item("U_BaseNum").Value = Trim(oForm.Items.Item("DocEntry").Specific.String)
                                oInvGenEntry.Lines.UserFields.Fields.Item("U_BaseLine").Value = Trim(odbds_Detail.GetValue("LineId", n))

                                ' Batch-managed items get exactly one batch per line, with today
                                ' as admission date and an expiry suggested by
                                ' Get_SuggestExpDateByItemBatch. The batch quantity equals the
                                ' line quantity.
                                If Item_IsManBtchNum(Trim(IIf(IsDBNull(odbds_Detail.GetValue("U_ItemCode", n)), 0, odbds_Detail.GetValue("U_ItemCode", n)))) = True Then
                                    oInvGenEntry.Lines.BatchNumbers.SetCurrentLine(0)
                                    oInvGenEntry.Lines.BatchNumbers.BatchNumber = Get_BathByItemCode(Trim(odbds_Detail.GetValue("U_ItemCode", n)), "", "")
                                    oInvGenEntry.Lines.BatchNumbers.AddmisionDate = Now
                                    oInvGenEntry.Lines.BatchNumbers.ExpiryDate = Get_SuggestExpDateByItemBatch(Trim(odbds_Detail.GetValue("U_ItemCode", n)), Now, "")
                                    oInvGenEntry.Lines.BatchNumbers.Quantity = CDbl(IIf(IsDBNull(odbds_Detail.GetValue("U_OUFBQty", n)), 0, odbds_Detail.GetValue("U_OUFBQty", n)))
                                    oInvGenEntry.Lines.BatchNumbers.Add()

                                    ' When the warehouse uses bins, the whole quantity goes to the
                                    ' single bin resolved from the line's U_Location.
                                    ' SerialAndBatchNumbersBaseLine 0 ties that allocation to the
                                    ' one batch entry set above.
                                    If If_WarehouseBinActivat(Trim(odbds_Detail.GetValue("U_WhsCode", n)), "") = True Then
                                        oInvGenEntry.Lines.BinAllocations.SetCurrentLine(0)
                                        oInvGenEntry.Lines.BinAllocations.AllowNegativeQuantity = SAPbobsCOM.BoYesNoEnum.tNO
                                        oInvGenEntry.Lines.BinAllocations.SerialAndBatchNumbersBaseLine = 0
                                        oInvGenEntry.Lines.BinAllocations.BinAbsEntry = Get_BinAbsEntryByLocation(Trim(odbds_Detail.GetValue("U_Location", n)), "")
                                        oInvGenEntry.Lines.BinAllocations.Quantity = CDbl(IIf(IsDBNull(odbds_Detail.GetValue("U_OUFBQty", n)), 0, odbds_Detail.GetValue("U_OUFBQty", n)))
                                        oInvGenEntry.Lines.BinAllocations.Add()
                                    End If
                                Else
                                    ' Items without batches get the same single-bin allocation
                                    ' whenever the warehouse uses bins.
                                    If If_WarehouseBinActivat(Trim(odbds_Detail.GetValue("U_WhsCode", n)), "") = True Then
                                        oInvGenEntry.Lines.BinAllocations.SetCurrentLine(0)
                                        oInvGenEntry.Lines.BinAllocations.AllowNegativeQuantity = SAPbobsCOM.BoYesNoEnum.tNO
                                        oInvGenEntry.Lines.BinAllocations.SerialAndBatchNumbersBaseLine = 0
                                        oInvGenEntry.Lines.BinAllocations.BinAbsEntry = Get_BinAbsEntryByLocation(Trim(odbds_Detail.GetValue("U_Location", n)), "")
                                        oInvGenEntry.Lines.BinAllocations.Quantity = CDbl(IIf(IsDBNull(odbds_Detail.GetValue("U_OUFBQty", n)), 0, odbds_Detail.GetValue("U_OUFBQty", n)))
                                        oInvGenEntry.Lines.BinAllocations.Add()
                                    End If
                                End If
                                ' Collects the LineIds of handled lines as "3,5," for the status
                                ' update after posting.
                                ITEMLINE = ITEMLINE & Trim(odbds_Detail.GetValue("LineId", n)) & ","

                                ' Lines.Add opens a new current line for the next pass. LinesAdded
                                ' records that at least one real line was written.
                                oInvGenEntry.Lines.Add()
                                LinesAdded = True
                            ElseIf Trim(RecordSet(0).Item("DocEntry")) <> "" And Trim(odbds_Detail.GetValue("U_Choose", n)) = "Y" And Trim(odbds_Detail.GetValue("U_IsCreate", n)) <> "Y" And Trim(odbds_Detail.GetValue("U_IsCheck", n)) = "Y" And odbds_Detail.GetValue("U_OUFBQty", n) = 0 Then
                                ITEMLINE = ITEMLINE & Trim(odbds_Detail.GetValue("LineId", n)) & ","
                            End If
                        Next
                        ' When no line qualified, there is nothing to post or mark, so the handler
                        ' stops before touching the DI document.
                        If ITEMLINE = "" Then
                            SboApplication.SetStatusBarMessage("未发现有效的行物料，请确认列表中包含已检验未收货的数据行！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        Else
                            ' Turns the list into an SQL IN list. The quoted empty string absorbs
                            ' the trailing comma, so "3,5," becomes (3,5,'').
                            ITEMLINE = "(" & ITEMLINE & "'')"
                        End If
                        ' The document is posted only when it has real lines. When only
                        ' zero-quantity lines qualified, the Else branch just marks them.
                        If LinesAdded = True Then
                            intRetCode = oInvGenEntry.Add
                            ' On failure, the DI API's last error text goes to the status bar. No
                            ' line or header status is changed, and the form is still reloaded
                            ' below.
                            If intRetCode <> 0 Then
                                Dim errCode As Integer
                                Dim errMsg As String = ""
                                SboCompany.GetLastError(errCode, errMsg)
                                Dim CINVENTORYGENENT As String = ""
                                SboApplication.SetStatusBarMessage(errMsg, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            Else
                                Dim iDocEntrys As Integer = 0
                                ' GetNewObjectCode returns the key of the receipt just posted. It
                                ' is stored on each marked line as U_PurFBDoc.
                                SboCompany.GetNewObjectCode(iDocEntrys)
                                '跟新状态已创建收货
                                SqlStr = " update [@SJ_MMSOUCK1] set U_IsCreate = N'Y',U_PurFBDoc = N'" & iDocEntrys & "' where   docentry = '" & EscSql(Trim(oForm.Items.Item("DocEntry").Specific.string)) & "' and LineId in " & ITEMLINE & " "
                                PublicClass.PublicFun.RecordSet(SqlStr, Connection, "")
                                SqlStr = "IF EXISTS(SELECT TOP 1 1 " & _
                                            " FROM [@SJ_MMSOUCK1] " & _
                                            "WHERE DocEntry = '" & EscSql(Trim(oForm.Items.Item("DocEntry").Specific.string)) & "' " & _
                                            "AND ISNULL(U_IsCreate,'N') <> N'N')  " & vbLf & _
                                          "SELECT 'TRUE'  " & vbLf & _
                                           "ELSE  " & vbLf & _
                                          "SELECT 'FALSE' "
                                ' The header becomes Y only when no line is left with U_IsCreate N, so a
                                ' partly received document stays open for its other lines.
                                SqlStr = "IF not EXISTS(SELECT TOP 1 1 " & _
                                            " FROM [@SJ_MMSOUCK1] " & _
                                            "WHERE DocEntry = '" & EscSql(Trim(oForm.Items.Item("DocEntry").Specific.string)) & "' " & _
                                            "AND ISNULL(U_IsCreate,'N') = N'N') " & vbLf & _
                                    "UPDATE [@SJ_MMSOUCK] SET U_Status = 'Y' WHERE DocEntry = '" & EscSql(Trim(oForm.Items.Item("DocEntry").Specific.string)) & "' "
                                ' Runs the conditional header update: the status becomes Y only
                                ' when no line is left with U_IsCreate N.
                                PublicClass.PublicFun.RecordSet(SqlStr, Connection, "")
                                SboApplication.MessageBox("生产收货完成！")
                            End If
                        Else
                            ' With nothing to post, the zero-quantity lines are marked created
                            ' without a receipt key. The header rule is then applied the same way
                            ' as after a posting.
                            SqlStr = " update [@SJ_MMSOUCK1] set U_IsCreate = N'Y'  where   docentry = '" & EscSql(Trim(oForm.Items.Item("DocEntry").Specific.string)) & "' and LineId in " & ITEMLINE & " "
                            PublicClass.PublicFun.RecordSet(SqlStr, Connection, "")
                            SqlStr = "IF EXISTS(SELECT TOP 1 1 " & _
                                            " FROM [@SJ_MMSOUCK1] " & _
                                            "WHERE DocEntry = '" & EscSql(Trim(oForm.Items.Item("DocEntry").Specific.string)) & "' " & _
                                            "AND ISNULL(U_IsCreate,'N') <> N'N')  " & vbLf & _
                                          "SELECT 'TRUE'  " & vbLf & _
                                           "ELSE  " & vbLf & _
                                          "SELECT 'FALSE' "
                            SqlStr = "IF not EXISTS(SELECT TOP 1 1 " & _
                                            " FROM [@SJ_MMSOUCK1] " & _
                                            "WHERE DocEntry = '" & EscSql(Trim(oForm.Items.Item("DocEntry").Specific.string)) & "' " & _
                                            "AND ISNULL(U_IsCreate,'N') = N'N') " & vbLf & _
                                    "UPDATE [@SJ_MMSOUCK] SET U_Status = 'Y' WHERE DocEntry = '" & EscSql(Trim(oForm.Items.Item("DocEntry").Specific.string)) & "' "
                            PublicClass.PublicFun.RecordSet(SqlStr, Connection, "")
                            SboApplication.MessageBox("生产收货完成！")
                        End If
                        ' Releases the DI connection opened by SetCompany for this Create press.
                        If SboCompany.Connected Then
                            SboCompany.Disconnect()
                        End If
                        SboCompany = Nothing
                        GC.Collect()
                        ' Reloads the document so the screen shows the new line flags and header
                        ' status. The form switches to find mode with the DocNum filled in; WL_XL
                        ' takes focus so DocNum can be disabled again, and pressing "1" runs the
                        ' find.
                        Dim Docnum As String = oForm.Items.Item("DocNum").Specific.String
                        oForm.Freeze(True)
                        oForm.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE
                        oForm.Items.Item("DocNum").Enabled = True
                        oForm.Items.Item("DocNum").Specific.String = Docnum
                        oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                        oForm.Items.Item("DocNum").Enabled = False
                        oForm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                        oForm.Freeze(False)
                    End If

                Case SAPbouiCOM.BoEventTypes.et_COMBO_SELECT
                    Dim odbds_Detail As SAPbouiCOM.DBDataSource
                    odbds_Detail = oForm.DataSources.DBDataSources.Item("@SJ_MMSOUCK1")
                    Dim oMatrix As SAPbouiCOM.Matrix
                    oMatrix = oForm.Items.Item("Mat1").Specific
                    ' Changing OutType discards every detail line, because the existing lines no
                    ' longer match the new type. Freeze is released in Finally even if clearing
                    ' fails.
                    If pVal.ItemUID = "OutType" And pVal.BeforeAction = False Then
                        Try
                            oForm.Freeze(True)
                            odbds_Detail.Clear()
                            oMatrix.LoadFromDataSource()
                        Catch ex As Exception
                        Finally
                            oForm.Freeze(False)
                        End Try
                    End If
                ' Keeps good and failed quantities summing to the check quantity. With CheckQty
                ' 100, typing GoodQty 95 sets FaiQty to 5, and typing FaiQty 5 sets GoodQty to 95.
                Case SAPbouiCOM.BoEventTypes.et_VALIDATE
                    If pVal.ItemUID = "Mat1" Then
                        Dim oMatrix As SAPbouiCOM.Matrix
                        oMatrix = oForm.Items.Item("Mat1").Specific
                        ' ItemChanged limits the update to a real edit, so the value written by
                        ' code into the other column does not set off the reverse calculation.
                        If pVal.ColUID = "GoodQty" And pVal.ItemChanged = True Then
                            Try
                                oForm.Freeze(True)
                                ' An empty or non-numeric cell makes CDbl throw. The empty Catch
                                ' then leaves the other column unchanged.
                                oMatrix.Columns.Item("FaiQty").Cells.Item(pVal.Row).Specific.string = CDbl(oMatrix.Columns.Item("CheckQty").Cells.Item(pVal.Row).Specific.string) - CDbl(oMatrix.Columns.Item("GoodQty").Cells.Item(pVal.Row).Specific.string)
                            Catch ex As Exception
                            Finally
                                oForm.Freeze(False)
                            End Try
                        ElseIf pVal.ColUID = "FaiQty" And pVal.ItemChanged = True Then
                            Try
                                oForm.Freeze(True)
                                oMatrix.Columns.Item("GoodQty").Cells.Item(pVal.Row).Specific.string = CDbl(oMatrix.Columns.Item("CheckQty").Cells.Item(pVal.Row).Specific.string) - CDbl(oMatrix.Columns.Item("FaiQty").Cells.Item(pVal.Row).Specific.string)
                            Catch ex As Exception
                            Finally
                                oForm.Freeze(False)
                            End Try
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                    ' After a successful add, the form stays in add mode for the next document.
                    ' Any pending OnlyStr SQL runs, and Set_FormData puts the defaults back.
                    If pVal.ItemUID = "1" And pVal.BeforeAction = False And pVal.ActionSuccess = True And oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                        Try
                            If OnlyStr <> "" Then
                                PublicClass.PublicFun.RecordSet(OnlyStr, Connection, "")
                            End If
                            Set_FormData(oForm)
                        Catch ex As Exception
                            Exit Sub
                        End Try
                    End If
                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    ' A close started by anything other than button "2" is cancelled and confirmed
                    ' first. On yes, the form is hidden and "2" is clicked; that click sets
                    ' spValItemUID to "2", so the close it raises passes through this check.
                    If spValItemUID <> "2" And pVal.BeforeAction = True Then
                        BubbleEvent = False
                        Try
                            oForm.Visible = True
                            If SboApplication.MessageBox("是否关闭当前窗体?", 1, "是", "取消") = 1 Then
                                oForm.Visible = False
                                oForm.Items.Item("2").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                spValItemUID = ""
                            End If
                        Catch ex As Exception
                        End Try
                    End If
                Case SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK
                    ' Double-clicking a line opens its outsourcing inspection record. An existing
                    ' record is found by this document's DocEntry and the row's LineId; otherwise
                    ' a new record is prefilled.
                    If pVal.ItemUID = "Mat1" And pVal.BeforeAction = False Then
                        Dim oMatrix As SAPbouiCOM.Matrix
                        oMatrix = oForm.Items.Item("Mat1").Specific
                        ' A received document (status Y) cannot get new inspection results.
                        If oForm.Items.Item("Status").Specific.selected.Value = "Y" Then
                            SboApplication.SetStatusBarMessage("已收货确认的单据不能登记检验结果，请重新做单!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            Exit Sub
                        End If
                        ' Ignores header and out-of-range clicks and rows without an item code.
                        If oMatrix.VisualRowCount > 0 And pVal.Row > 0 And pVal.Row <= oMatrix.VisualRowCount Then
                            If Trim(oMatrix.Columns.Item("ItemCode").Cells.Item(pVal.Row).Specific.String) <> "" Then

                                If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                                    SboApplication.SetStatusBarMessage("请在确定模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                    Exit Sub
                                End If
                                Dim OWONO As String = Trim(oMatrix.Columns.Item("OWORNO").Cells.Item(pVal.Row).Specific.String)
                                Dim ItemCode As String = Trim(oMatrix.Columns.Item("ItemCode").Cells.Item(pVal.Row).Specific.string)
                                Dim ItemName As String = Trim(oMatrix.Columns.Item("ItemName").Cells.Item(pVal.Row).Specific.string)
                                ' CDbl throws on an empty check quantity, which ends the handler
                                ' through the outer Catch before any form is opened.
                                Dim CheckQty As Double = CDbl(oMatrix.Columns.Item("CheckQty").Cells.Item(pVal.Row).Specific.string)
                                Dim Vendor As String = Trim(oMatrix.Columns.Item("CardCode").Cells.Item(pVal.Row).Specific.string)
                                Dim VendorName As String = Trim(oMatrix.Columns.Item("CardName").Cells.Item(pVal.Row).Specific.string)
                                Dim sInspDoc As String = Trim(oForm.Items.Item("DocEntry").Specific.string)
                                Dim sInspLine As String = Trim(oMatrix.Columns.Item("LineId").Cells.Item(pVal.Row).Specific.string)
                                Dim BatchNo As String = Trim(oMatrix.Columns.Item("BatchNo").Cells.Item(pVal.Row).Specific.String)
                                ' The link between an inspection record and a line is the pair
                                ' U_ChkPDoc/U_ChkPLine in @SJ_OULG.
                                Dim strSQL As String = " select DocNum from [@SJ_OULG] where  U_ChkPDoc = '" & EscSql(sInspDoc) & "' and  U_ChkPLine = '" & EscSql(sInspLine) & "' "
                                Dim RSet1() As System.Data.DataRow
                                RSet1 = Get_DataRow(strSQL, Connection, "")
                                If RSet1.Length > 0 Then
                                    ' FormCreate_Mgs opens the inspection form on the record whose
                                    ' DocNum was found.
                                    oForm = FormCreate_Mgs(SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.外协检验记录.xml"), RSet1(0)(0), FormCount, "", "DocNum")
                                    Form_ModuleHas.Add(pVal.FormUID, oForm.UniqueID)
                                    Module_FormModuleHas.Add(oForm.UniqueID, pVal.FormUID)
                                    oForm.Visible = True
                                Else
                                    oForm = FormCreate(SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.外协检验记录.xml"), FormCount, "")
                                    Form_ModuleHas.Add(pVal.FormUID, oForm.UniqueID)
                                    Module_FormModuleHas.Add(oForm.UniqueID, pVal.FormUID)
                                    oForm.Freeze(True)
                                    Dim H As String = ""
                                    Dim M As String = ""
                                    ' Pads the hour and minute to two digits. At 9:05, H is "09"
                                    ' and M is "05", so U_ChkTime becomes "0905".
                                    If Len(CStr(Now.Hour)) = 1 Then
                                        H = "0" & Now.Hour
                                    Else
                                        H = Now.Hour
                                    End If
                                    If Len(CStr(Now.Minute)) = 1 Then
                                        M = "0" & Now.Minute
                                    Else
                                        M = Now.Minute
                                    End If
                                    Dim odbds_Detail As SAPbouiCOM.DBDataSource
                                    Dim odbds_Detail2 As SAPbouiCOM.DBDataSource
                                    odbds_Detail = oForm.DataSources.DBDataSources.Item("@SJ_OULG1")
                                    odbds_Detail2 = oForm.DataSources.DBDataSources.Item("@SJ_OULG")
                                    odbds_Detail2.SetValue("U_ItemCode", 0, ItemCode)
                                    odbds_Detail2.SetValue("U_ItemName", 0, ItemName)
                                    odbds_Detail2.SetValue("U_ProDoc", 0, OWONO)
                                    odbds_Detail2.SetValue("U_ChkQty", 0, CheckQty)

                                    ' Computes the sample size from @SJ_PRCJ, using the range row
                                    ' where U_From < qty ≤ U_To. @planQty is that row's U_PRT
                                    ' percent of the quantity, and only counts rows with U_PRT
                                    ' above 0. @planQty2 is that row's U_Lower, and @lower is
                                    ' U_Lower of the row flagged U_IsLower Y.
                                    Dim strSqlLower As String = "declare @cjQty as numeric(18,6),  " & vbLf & _
                                                                        "		@lower as numeric(18,6), " & vbLf & _
                                                                        "		@planQty as numeric(18,6)," & vbLf & _
                                                                         "		@planQty2 as numeric(18,6) " & vbLf & vbLf & _
                                                                        "set @cjQty = " & CheckQty & " " & vbLf & " " & vbLf & _
                                                                        "select top 1 @planQty = isnull(U_PRT,0)*@cjQty/100.00  " & vbLf & _
                                                                        "from [@SJ_PRCJ] t0  " & vbLf & _
                                                                        "where t0.U_From < @cjQty and t0.U_To >= @cjQty and isnull(U_PRT,0) > 0" & vbLf & _
                                                                          vbLf & _
                                                                        "select top 1 @planQty2 = ISNULL(U_Lower,0) " & vbLf & _
                                                                        "from [@SJ_PRCJ] t0  " & vbLf & _
                                                                        "where t0.U_From < @cjQty and t0.U_To >= @cjQty  " & vbLf & _
                                                                        " " & vbLf & _
                                                                        "select top 1 @lower = ISNULL(U_Lower,0) " & vbLf & _
                                                                        "from [@SJ_PRCJ] t0 " & vbLf & _
                                                                        "where U_IsLower = 'Y' " & vbLf & _
                                                                        ""
                                    ' Takes the range's own minimum when it is positive, otherwise
                                    ' the percentage result, and never goes below the global
                                    ' minimum. For example, qty 200 with U_PRT 5, range U_Lower 0
                                    ' and a global lower of 8 gives 10, since 10 is at least 8.
                                    strSqlLower = strSqlLower & vbLf & _
                                                  "if @planQty2 >0" & vbLf & _
                                                  "begin" & vbLf & _
                                                  "	if isnull(@planQty2,0) >= isnull(@lower,0) " & vbLf & _
                                                    "	select isnull(@planQty2,0) " & vbLf & _
                                                    "	else " & vbLf & _
                                                    "	select isnull(@lower,0) " & vbLf & _
                                                    "end" & vbLf & _
                                                    "else" & vbLf & _
                                                    "begin" & vbLf & _
                                                     "	if isnull(@planQty,0) >= isnull(@lower,0) " & vbLf & _
                                                        "	select isnull(@planQty,0) " & vbLf & _
                                                        "	else " & vbLf & _
                                                        "	select isnull(@lower,0) " & vbLf & _
                                                        "end "
                                    Dim RSetLower() As System.Data.DataRow
                                    RSetLower = Get_DataRow(strSqlLower, Connection, "")
                                    If RSetLower.Length > 0 Then
                                        ' A result of 0, or no row at all, means no sampling rule
                                        ' matched, so the whole check quantity is sampled and
                                        ' counted as good.
                                        If RSetLower(0)(0) = 0 Then
                                            SboApplication.SetStatusBarMessage("无法获取抽检规则，默认抽检数量与送检数量相同!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                            odbds_Detail2.SetValue("U_SQty", 0, CheckQty)
                                            odbds_Detail2.SetValue("U_GoodQty", 0, CheckQty)
                                        Else
                                            ' The sample never exceeds the quantity inspected.
                                            ' With CheckQty 5 and a computed sample of 8, both the
                                            ' sample and the good quantity become 5.
                                            If CheckQty < CDbl(RSetLower(0)(0)) Then
                                                odbds_Detail2.SetValue("U_SQty", 0, CheckQty)
                                                odbds_Detail2.SetValue("U_GoodQty", 0, CheckQty)
                                            Else
                                                odbds_Detail2.SetValue("U_SQty", 0, CDbl(RSetLower(0)(0)))  '设置抽检数量
                                                odbds_Detail2.SetValue("U_GoodQty", 0, CDbl(RSetLower(0)(0)))   '设置质检合格数量
                                            End If
                                        End If
                                    Else
                                        SboApplication.SetStatusBarMessage("无法获取抽检规则，默认抽检数量与送检数量相同!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                        odbds_Detail2.SetValue("U_SQty", 0, CheckQty)
                                        odbds_Detail2.SetValue("U_GoodQty", 0, CheckQty)
                                    End If
                                    ' Starts the record fully passed: the completed quantity is
                                    ' the check quantity and the pass rate is 100. The user then
                                    ' adjusts these on the record form.
                                    odbds_Detail2.SetValue("U_ComQty", 0, CheckQty)
                                    odbds_Detail2.SetValue("U_PassRate", 0, 100)
                                    odbds_Detail2.SetValue("U_BatchNo", 0, BatchNo)
                                    odbds_Detail2.SetValue("U_ChkPDoc", 0, sInspDoc)
                                    odbds_Detail2.SetValue("U_ChkPLine", 0, sInspLine)
                                    ' The date is stored as yyyyMMdd text and the time as the HHmm
                                    ' string built above.
                                    odbds_Detail2.SetValue("U_ChkDate", 0, Now.ToString("yyyyMMdd"))
                                    odbds_Detail2.SetValue("U_ChkTime", 0, H & M)
                                    Set_ItemValue_DBS("U_PrtDate", oForm, Get_NowDate(Connection), "@SJ_OULG", "WL_XL")
                                    Set_ItemValue_DBS("U_DocUser", oForm, SboApplication.Company.UserName, "@SJ_OULG", "WL_XL")
                                    oMatrix = oForm.Items.Item("Mat1").Specific
                                    ' Chooses the inspection template in three steps. First, a
                                    ' template whose U_ItemCode is the item. Next, one matching
                                    ' the item's group with a non-empty U_ItemType. Last, one
                                    ' matching the group with U_ItemType 全部. Each selected row
                                    ' gets the default 符合 when its field type is C.
                                    strSQL = "IF EXISTS(SELECT TOP 1 1 FROM [@SJ_QC0] WHERE U_ItemCode = '" & EscSql(ItemCode) & "') " & vbLf & _
                                            "	SELECT	ISNULL(t2.U_DetePro,'') 检验代码," & vbLf & _
                                            "			ISNULL(t2.U_DeteType,'') 检验类别," & vbLf & _
                                            "			ISNULL(t2.U_DeteName,'') 检验内容," & vbLf & _
                                            "			ISNULL(t2.U_DeteDesc,'') 技术要求," & vbLf & _
                                            "			ISNULL(t2.U_FieldType,'') 结果确认方式,   " & vbLf & _
                                            "			CASE ISNULL(t2.U_FieldType,'') WHEN N'C' THEN '符合' ELSE '' END AS 默认值   " & vbLf & _
                                            "	FROM [@SJ_QC0] t1 left join [@SJ_QC01] t2 on t1.DocEntry = t2.DocEntry " & vbLf & _
                                            "	WHERE T2.DocEntry = (SELECT TOP 1 DocEntry FROM [@SJ_QC0] WHERE U_ItemCode  = N'" & EscSql(ItemCode) & "') " & vbLf & _
                                            "ELSE IF EXISTS(	SELECT TOP 1 1 " & vbLf & _
                                                            "				FROM [@SJ_QC0] T0 LEFT JOIN OITM T1 ON T0.U_InspeGrop = T1.ItmsGrpCod --AND T0.U_ItemType = T1.U_CateA " & vbLf & _
                                                            "				WHERE T1.ItemCode  = '" & EscSql(ItemCode) & "')" & vbLf & _
                                                "	SELECT	ISNULL(t2.U_DetePro,'')   AS 检验代码," & vbLf & _
                                            "			ISNULL(t2.U_DeteType,'')  AS 检验类别," & vbLf & _
                                            "			ISNULL(t2.U_DeteName,'')  AS 检验内容," & vbLf & _
                                            "			ISNULL(t2.U_DeteDesc,'')  AS 技术要求," & vbLf & _
                                            "			ISNULL(t2.U_FieldType,'') AS 结果确认方式 ,   " & vbLf & _
                                            "			CASE ISNULL(t2.U_FieldType,'') WHEN N'C' THEN '符合' ELSE '' END AS 默认值   " & vbLf & _
                                            "	FROM [@SJ_QC0] t1 left join [@SJ_QC01] t2 on t1.DocEntry = t2.DocEntry  " & vbLf & _
                                            "	WHERE   T2.DocEntry = ( SELECT TOP 1 DocEntry   " & vbLf & _
                                            "							FROM [@SJ_QC0] T1  " & vbLf & _
                                            "							WHERE   ISNULL(T1.U_InspeGrop,'') = (SELECT CAST(ItmsGrpCod as nvarchar(20)) FROM OITM WHERE ItemCode = '" & EscSql(ItemCode) & "' )  " & vbLf & _
                                            "								AND  ISNULL(T1.U_ItemType,'') <> ''  " & vbLf & _
                                            "								AND  ISNULL(T1.U_InspeGrop,'') <> '' )  " & vbLf & _
                                            "ELSE IF EXISTS(	SELECT TOP 1 1   " & vbLf & _
                                            "				FROM [@SJ_QC0] T0 LEFT JOIN OITM T1 ON T0.U_InspeGrop = T1.ItmsGrpCod AND T0.U_ItemType = N'全部'   " & vbLf & _
                                            "				WHERE T1.ItemCode  = '" & EscSql(ItemCode) & "')  " & vbLf & _
                                            "	SELECT 	ISNULL(t2.U_DetePro,'')   AS 检验代码,  " & vbLf & _
                                            "			ISNULL(t2.U_DeteType,'')  AS 检验类别,  " & vbLf & _
                                            "			ISNULL(t2.U_DeteName,'')  AS 检验内容,  " & vbLf & _
                                            "			ISNULL(t2.U_DeteDesc,'')  AS 技术要求,  " & vbLf & _
                                            "			ISNULL(t2.U_FieldType,'') AS 结果确认方式  ,   " & vbLf & _
                                            "			CASE ISNULL(t2.U_FieldType,'') WHEN N'C' THEN '符合' ELSE '' END AS 默认值   " & vbLf & _
                                            "	FROM [@SJ_QC0] t1 left join [@SJ_QC01] t2 on t1.DocEntry = t2.DocEntry  " & vbLf & _
                                            "	WHERE   T2.DocEntry = ( SELECT TOP 1 DocEntry   " & vbLf & _
                                                                    "							FROM [@SJ_QC0] T1  " & vbLf & _
                                                                    "							WHERE ISNULL(T1.U_ItemType,'') = N'全部'  " & vbLf & _
                                                                    "								AND  ISNULL(T1.U_InspeGrop,'') = (SELECT CAST(ItmsGrpCod as nvarchar(20)) FROM OITM WHERE ItemCode = '" & EscSql(ItemCode) & "' )  " & vbLf & _
                                                                    "								AND  ISNULL(T1.U_ItemType,'') <> ''  " & vbLf & _
                                                                    "								AND  ISNULL(T1.U_InspeGrop,'') <> '' ) "

                                    Dim mRecordSet() As System.Data.DataRow
                                    mRecordSet = Get_DataRow(strSQL, Connection, "")
                                    ' Replaces the record's lines with the template rows and then
                                    ' appends one empty record for manual entry. When no template
                                    ' is found, the matrix is simply reloaded from what the data
                                    ' source already holds.
                                    If mRecordSet.Length > 0 Then
                                        oMatrix = oForm.Items.Item("Mat1").Specific
                                        oMatrix.Clear()
                                        odbds_Detail.Clear()
                                        For i As Integer = 0 To mRecordSet.Length - 1 Step 1
                                            odbds_Detail.InsertRecord(i)
                                            odbds_Detail.SetValue("U_DetePro", i, Trim(mRecordSet(i).Item("检验代码")))
                                            odbds_Detail.SetValue("U_DeteName", i, Trim(mRecordSet(i).Item("检验内容")))
                                            odbds_Detail.SetValue("U_DeteType", i, Trim(mRecordSet(i).Item("检验类别")))
                                            odbds_Detail.SetValue("U_DeteDesc", i, Trim(mRecordSet(i).Item("技术要求")))
                                            odbds_Detail.SetValue("U_FieldType", i, Trim(mRecordSet(i).Item("结果确认方式")))
                                            odbds_Detail.SetValue("U_Data", i, Trim(mRecordSet(i).Item("默认值")))
                                        Next
                                        odbds_Detail.InsertRecord(odbds_Detail.Size)
                                    End If
                                    oMatrix.LoadFromDataSource()
                                    oForm.Freeze(False)
                                End If
                            End If
                        End If
                    End If
            End Select
        Catch ex As Exception
            ' Shows the full exception text, including the stack trace, for any failure in the
            ' branches above.
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub
#End Region

#Region "菜单事件"
    ''' <summary>
    ''' Acts on menu events for the active form. Menus 1281 and 1282 switch each other's enabled
    ''' state. Menus 1282 and 1288–1291 reapply the defaults through Set_FormData. Menu 1284 asks
    ''' before running Menu_Cancel.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Dim oForm, newForm As SAPbouiCOM.Form
        Dim Forms As SAPbouiCOM.Form
        oForm = SboApplication.Forms.ActiveForm
        ' Runs after the menu has acted, so the defaults land on the form the menu produced.
        If pVal.MenuUID = "1282" And pVal.BeforeAction = False Then
            Try
                oForm.Freeze(True)
                oForm.EnableMenu("1282", False)
                oForm.EnableMenu("1281", True)
                Set_FormData(oForm)
            Catch ex As Exception
            Finally
                oForm.Freeze(False)
            End Try
        ElseIf pVal.MenuUID = "1281" Then
            Try
                oForm.Freeze(True)
                oForm.EnableMenu("1282", True)
                oForm.EnableMenu("1281", False)
            Catch ex As Exception
            Finally
                oForm.Freeze(False)
            End Try
        ElseIf pVal.MenuUID = "1290" Or pVal.MenuUID = "1288" Or pVal.MenuUID = "1289" Or pVal.MenuUID = "1291" Then
            Try
                oForm.Freeze(True)
                oForm.EnableMenu("1282", True)
                oForm.EnableMenu("1281", True)
                Set_FormData(oForm)
            Catch ex As Exception
            Finally
                oForm.Freeze(False)
            End Try
        ElseIf pVal.MenuUID = "1284" Then
            ' The confirmation is asked for both the before and the after pass of the menu event,
            ' but Menu_Cancel does its work only in the before pass. Answering no cancels the
            ' event.
            If Set_MsgBox(SboApplication, SBOLanguage, "确认要取消单据?", _
                          "Do you want to delete this record?", "是", "否", "Yes", "No") = True Then
                Menu_Cancel(pVal, BubbleEvent)
            Else
                BubbleEvent = False
            End If
        End If
    End Sub
    '取消单据
    Private Sub Menu_Cancel(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        Dim odbds_Form As SAPbouiCOM.DBDataSource
        Dim odbds_Detail As SAPbouiCOM.DBDataSource
        Dim strSQL As String = ""
        Dim strCancelSQL As String = ""
        Dim STRSJ As String = ""
        Dim CreatedRows() As System.Data.DataRow
        Dim oMatrix As SAPbouiCOM.Matrix
        Dim boolCancel As Boolean = False
        oForm = SboApplication.Forms.ActiveForm
        odbds_Form = oForm.DataSources.DBDataSources.Item("@SJ_MMSOUCK")
        odbds_Detail = oForm.DataSources.DBDataSources.Item("@SJ_MMSOUCK1")
        oMatrix = oForm.Items.Item("Mat1").Specific
        ' For a menu event the user started, the platform's own handling is always suppressed, so
        ' the SQL below is the whole cancellation.
        If pVal.InnerEvent = False Then
            BubbleEvent = False
        End If
        If pVal.BeforeAction = True Then
            If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                SboApplication.SetStatusBarMessage("请在确定模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                BubbleEvent = False
                Exit Sub
            End If
            If Trim(odbds_Form.GetValue("U_Status", 0)) = "C" Then
                SboApplication.SetStatusBarMessage("当前单据已经取消,操作终止!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                BubbleEvent = False
                Exit Sub
            End If
            If Trim(odbds_Form.GetValue("U_Status", 0)) = "Y" Then
                SboApplication.SetStatusBarMessage("单据已清不允许取消!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                BubbleEvent = False
                Exit Sub
            Else
                ' A single line with U_IsCreate Y is enough to refuse cancellation, because a
                ' receipt already exists for it.
                strSQL = "SELECT top 1 1 FROM [@SJ_MMSOUCK1] WHERE DocEntry = '" & EscSql(Trim(oForm.Items.Item("DocEntry").Specific.String)) & "' and isnull(U_IsCreate,'N') = 'Y' "
                CreatedRows = Get_DataRow(strSQL, Connection, "")
                If CreatedRows.Length > 0 Then
                    SboApplication.SetStatusBarMessage("已经基于当前单据生成收货，不允许取消!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                    BubbleEvent = False
                    Exit Sub
                Else
                    ' Recomputes OWOR.U_ChkQty for each production order this document references.
                    ' The new value is the sum over all inspection lines of that order, with this
                    ' document's lines counting 0. Other lines count U_OUFBQty when they have
                    ' failures and are returned, and U_CheckQty otherwise. For example, this
                    ' document 40 plus another line with CheckQty 60, FaiQty 5, returned and
                    ' OUFBQty 55 gives 55.
                    strCancelSQL = "update OWOR set U_ChkQty = t2.U_CheckQty  " & vbLf & _
                                "from OWOR t1 Right  join 	  " & vbLf & _
                                "	(	select	CAST(t1.U_OWORNO as nvarchar(10)) Doc,  " & vbLf & _
                                "				Sum(case when t0.DocEntry = '" & EscSql(Trim(oForm.Items.Item("DocEntry").Specific.String)) & "' " & vbLf & _
                                "                        then 0  " & vbLf & _
                                "                        else case when isnull(U_FaiQty,0)>0 and isnull(t1.U_IsReturn,'N')='N'    " & vbLf & _
                                "						      then t1.U_CheckQty  " & vbLf & _
                                "						      when isnull(U_FaiQty,0)>0 and isnull(t1.U_IsReturn,'N')='Y'   " & vbLf & _
                                "						      then isnull(U_OUFBQty,0)  " & vbLf & _
                                "						      else t1.U_CheckQty  " & vbLf & _
                                "						      end " & vbLf & _
                                "                        end) as U_CheckQty  " & vbLf & _
                                    "		from [@SJ_MMSOUCK] T0 " & vbLf & _
                                "			inner join [@SJ_MMSOUCK1] t1 on t0.DocEntry = t1.DocEntry  " & vbLf & _
                                "		where CAST(U_OWORNO as nvarchar(10))  " & vbLf & _
                                "			in (	select CAST(U_OWORNO as nvarchar(10))  " & vbLf & _
                                "					FROM [@SJ_MMSOUCK1]  " & vbLf & _
                                "					where DocEntry = '" & EscSql(Trim(oForm.Items.Item("DocEntry").Specific.String)) & "'  AND U_OWORNO IS NOT NULL AND U_OWORNO <> ''  " & vbLf & _
                                "					)" & vbLf & _
                                "		GROUP BY CAST(t1.U_OWORNO as nvarchar(10))  " & vbLf & _
                                "	) T2   " & vbLf & _
                                "	on CAST(t1.DocEntry  as nvarchar(10)) = t2.Doc  "


                    ' The text was assigned just above, so this branch always runs.
                    If strCancelSQL <> "" Then
                        Try
                            oForm.Freeze(True)
                            ' Appends the header status update to the same batch, so the order
                            ' quantities and the C status are sent in one call.
                            strCancelSQL = strCancelSQL & " UPDATE [@SJ_MMSOUCK] SET U_Status = 'C' WHERE DocEntry = '" & EscSql(Trim(oForm.Items.Item("DocEntry").Specific.String)) & "'"
                            PublicClass.PublicFun.RecordSet(strCancelSQL, Connection, "")
                            ' Activates menu 1304 after the update and reports success.
                            SboApplication.ActivateMenuItem(CStr(1304))
                            SboApplication.SetStatusBarMessage("单据取消成功!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        Catch ex As Exception
                        Finally
                            oForm.Freeze(False)
                        End Try
                    End If
                End If
            End If
        End If
    End Sub
#End Region

#Region "FormDataEvent"
    ''' <summary>
    ''' Supplies the print layout key as the active form's DocEntry, so printing uses the saved
    ''' document being shown.
    ''' </summary>
    Public Sub LayoutKeyInfo(ByRef BOInfo As SAPbouiCOM.LayoutKeyInfo, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        oForm = SboApplication.Forms.ActiveForm()
        BOInfo.LayoutKey = oForm.Items.Item("DocEntry").Specific.string
    End Sub
#End Region

#Region "窗体创建"
    ''' <summary>
    ''' Builds the form from the embedded XML named by docFormXml, in the before pass of the opening
    ''' menu. Superusers and users whose right for MPS_OUCK is "F" get all modes and the defaults.
    ''' Everyone else gets view and find only, starting in OK mode.
    ''' </summary>
    Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, docFormXml As String, bModule As Boolean)
        Dim oForm As SAPbouiCOM.Form
        If pVal.BeforeAction = True Then
            oForm = FormCreate_AddFields(SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(docFormXml), FormCount, Connection, "", "")
            If Check_IsSuperUser(SboApplication.Company.UserName, Connection) = False Then
                If Get_FormRight("MPS_OUCK", SboApplication.Company.UserName, Connection) = "F" Then
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_All
                    Set_FormData(oForm)
                Else
                    oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_View
                    ' The mode values are combined as flags, so adding afm_Find keeps afm_View.
                    oForm.SupportedModes += SAPbouiCOM.BoAutoFormMode.afm_Find
                End If
            Else
                Set_FormData(oForm)
            End If
            oForm.ReportType = "A011"
            oForm.Visible = True
        End If
    End Sub
#End Region

#Region "设置窗体数据"
    ''' <summary>
    ''' Fills a new document's defaults. Document and due dates come from the database date and the
    ''' user from the company session. The Create button follows OUSR.U_ProStorc for sSysUserName,
    ''' where NULL counts as N; if no user row is found, the button keeps its state. Errors are
    ''' swallowed, and Freeze is always released.
    ''' </summary>
    Private Sub Set_FormData(ByVal oForm As SAPbouiCOM.Form)
        Dim NowDate As String = Get_NowDate(Connection)
        Dim strUserId As String = SboApplication.Company.UserName
        Dim strSQL As String = ""
        Try
            oForm.Freeze(True)
            strSQL = "SELECT ISNULL(U_ProStorc,'N') FROM OUSR WHERE USER_CODE = N'" & EscSql(Trim(sSysUserName)) & "' "
            RecordSet = Get_DataRow(strSQL, Connection, "")
            If RecordSet.Length > 0 Then
                If Trim(RecordSet(0)(0)) = "N" Then
                    oForm.Items.Item("Create").Enabled = False
                Else
                    oForm.Items.Item("Create").Enabled = True
                End If
            End If
            Set_ItemValue_DBS("U_DocDate", oForm, NowDate, "@SJ_MMSOUCK", "WL_XL")
            Set_ItemValue_DBS("U_DueDate", oForm, NowDate, "@SJ_MMSOUCK", "WL_XL")
            Set_ItemValue_DBS("U_DocUser", oForm, strUserId, "@SJ_MMSOUCK", "WL_XL")
            ' Puts the cursor in CardCode so entry starts at the customer.
            oForm.Items.Item("CardCode").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
        Catch ex As Exception
        Finally
            oForm.Freeze(False)
        End Try
    End Sub
#End Region

#Region "每个事件之后，触发的事件"
    ''' <summary>
    ''' Runs after each data operation on the form, such as load, add or update. It reapplies the
    ''' Create button rights and locks rows that are already processed.
    ''' </summary>
    Public Sub FormDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        oForm = SboApplication.Forms.Item(BusinessObjectInfo.FormUID)
        Dim oMatrix As SAPbouiCOM.Matrix
        oMatrix = oForm.Items.Item("Mat1").Specific

        Dim odbds_Detail As SAPbouiCOM.DBDataSource
        odbds_Detail = oForm.DataSources.DBDataSources.Item("@SJ_MMSOUCK1")

        If BusinessObjectInfo.BeforeAction = False Then
            Try
                oForm.Freeze(True)
                ' Moves focus to WL_XL before rows are locked, so the active cell is not one about
                ' to become read-only.
                oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)

                Dim strSQL As String = ""
                strSQL = "SELECT ISNULL(U_ProStorc,'N') FROM OUSR WHERE USER_CODE = N'" & EscSql(Trim(sSysUserName)) & "' "
                RecordSet = Get_DataRow(strSQL, Connection, "")
                If RecordSet.Length > 0 Then
                    If Trim(RecordSet(0)(0)) = "N" Then
                        oForm.Items.Item("Create").Enabled = False
                    Else
                        oForm.Items.Item("Create").Enabled = True
                    End If
                End If

                If oMatrix.VisualRowCount > 0 Then
                    ' Matrix row i matches data source record i − 1. Rows with a receipt created
                    ' or marked returned become read-only, while the others have columns 1, 10, 14
                    ' and 15 made editable.
                    For i As Integer = 1 To oMatrix.VisualRowCount
                        If Trim(odbds_Detail.GetValue("U_IsCreate", i - 1)) = "Y" Or Trim(odbds_Detail.GetValue("U_IsReturn", i - 1)) = "Y" Then
                            oMatrix.CommonSetting.SetRowEditable(i, False)
                        Else
                            oMatrix.CommonSetting.SetCellEditable(i, 1, True)
                            oMatrix.CommonSetting.SetCellEditable(i, 10, True)
                            oMatrix.CommonSetting.SetCellEditable(i, 14, True)
                            oMatrix.CommonSetting.SetCellEditable(i, 15, True)
                        End If

                    Next
                End If
            Catch ex As Exception
            Finally
                oForm.Freeze(False)
            End Try
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Doubles single quotes so a value can sit inside a quoted SQL literal, turning O'Neil into
    ''' O''Neil. It helps only where the value is placed between quotes.
    ''' </summary>
    Private Shared Function EscSql(ByVal value As String) As String
        Return Replace(value, "'", "''")
    End Function

End Class
End Namespace
