' Handles a production work-report form in SAP Business One: the user scans or picks an order
' DocEntry into Barcode, ScanLoca copies that order's row from @SJ_MMSDSPH into the form's
' @SJ_MMSPRFB data source, and pressing item 1 in add mode runs a chain of checks that also
' assembles UPDATE statements for the order's reported, WIP, rework and time totals. ItemEvent
' sends each UI event to one handler by event type, while MenuEvent keeps menus 1281 and 1282 and
' the two print menus in step with the form mode. Helper forms for order selection and sample-time
' entry are opened as children and recorded in Form_ModuleHas and Module_FormModuleHas; while a
' child is registered, the parent pushes focus to it. The fields OnlyStr and sItemUID carry state
' between events: the pending SQL batch and the last clicked item, which decides whether closing
' asks for confirmation.
Imports SAPbouiCOM
Imports System.Xml
Imports System.IO
Imports PublicClass
Imports PublicClass.PublicFun
Namespace MMS
Public Class MPS_PRFB_SELDAREX
    Inherits BaseForm
    ''' <summary>
    ''' Holds the SQL batch built by the item 1 check in add mode; it is cleared at the start of
    ''' every such check and only filled at its very end, so a rejected attempt leaves it empty
    ''' instead of carrying an earlier batch.
    ''' </summary>
    Dim OnlyStr As String = ""
    ''' <summary>
    ''' Last item UID seen by Item_Click; et_FORM_CLOSE lets a close through without a prompt only
    ''' when this is "2", and sets it back to empty after a confirmed close.
    ''' </summary>
    Dim sItemUID As String = ""
    ''' <summary>
    ''' Works on the active form, so it assumes the menu event arrives while this form is in front;
    ''' each branch reacts to one menu UID in one phase, mostly toggling menus 1281 and 1282 as the
    ''' form enters add or find mode.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.ActiveForm
        If pVal.MenuUID = "1292" And pVal.BeforeAction = False Then

            oForm = SboApplication.Forms.ActiveForm
        ElseIf pVal.MenuUID = "1293" Then
            oForm = SboApplication.Forms.ActiveForm
        ElseIf pVal.MenuUID = "1282" And pVal.BeforeAction = False Then
            ' After menu 1282 has run and left the form in add mode, the defaults are refilled,
            ' 1282 is greyed out and 1281 is offered, so only the other mode can be chosen from
            ' here.
            If oForm.Mode = BoFormMode.fm_ADD_MODE Then
                Set_FormData(oForm)
                oForm.EnableMenu("1282", False)
                oForm.EnableMenu("1281", True)
            End If
        ElseIf pVal.MenuUID = "1281" And pVal.BeforeAction = False Then
            ' Mirror of the branch above: once the form is in find mode, 1281 is disabled and 1282
            ' is enabled again.
            If oForm.Mode = BoFormMode.fm_FIND_MODE Then
                oForm.EnableMenu("1282", True)
                oForm.EnableMenu("1281", False)
            End If
        ElseIf (pVal.MenuUID = "1288" Or pVal.MenuUID = "1289" Or pVal.MenuUID = "1290" Or pVal.MenuUID = "1291") And pVal.BeforeAction = True Then
            oForm.EnableMenu("1282", True)
            oForm.EnableMenu("1281", True)
        ElseIf (pVal.MenuUID = "1288" Or pVal.MenuUID = "1289" Or pVal.MenuUID = "1290" Or pVal.MenuUID = "1291") And pVal.BeforeAction = False Then
            ' After navigation lands on a record in OK mode, both menus stay enabled and
            ' AutoManaged is switched off, all under one freeze so the form does not redraw
            ' between the changes.
            If oForm.Mode = BoFormMode.fm_OK_MODE Then
                oForm.Freeze(True)
                oForm.EnableMenu("1282", True)
                oForm.EnableMenu("1281", True)
                oForm.AutoManaged = False
                oForm.Freeze(False)
            End If
        ElseIf pVal.MenuUID = "519" And pVal.BeforeAction = True Then
            If oForm.Mode <> BoFormMode.fm_OK_MODE Then
                SboApplication.SetStatusBarMessage("请查找到自己报工对应的单号并在确定模式下进行打印预览！", BoMessageTime.bmt_Short, True)
                BubbleEvent = False
                Exit Sub
            End If

        ElseIf pVal.MenuUID = "520" And pVal.BeforeAction = True Then
            ' Same rule for direct printing (520): any mode other than OK cancels the menu with a
            ' status-bar message.
            If oForm.Mode <> BoFormMode.fm_OK_MODE Then
                SboApplication.SetStatusBarMessage("请查找到自己报工对应的单号并在确定模式下进行打印！", BoMessageTime.bmt_Short, True)
                BubbleEvent = False
                Exit Sub
            End If
        End If

    End Sub

    ''' <summary>
    ''' Before dispatching, checks whether this form has an open child registered in Form_ModuleHas;
    ''' if so, BubbleEvent is set to False, the child is selected, and a child of type "2014123114"
    ''' is also moved just under the SampEntry button and made visible. The Select Case below still
    ''' runs afterwards, so the matching handler is called even when the event has been cancelled
    ''' here.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)

        If Form_ModuleHas.ContainsKey(pVal.FormUID) Then
            BubbleEvent = False
            If SboApplication.Forms.Item(Form_ModuleHas.Item(pVal.FormUID).ToString).Type = "2014123114" Then
                Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.Item(FormUID)
                Dim msgForm As SAPbouiCOM.Form = SboApplication.Forms.Item(Form_ModuleHas.Item(pVal.FormUID).ToString)
                ' Screen position is the item offset inside the form plus the form's own position,
                ' then 5 right and 25 down; e.g. SampEntry at Left 100 in a form at Left 50 gives
                ' 155. SampEntry uses the same offsets when it first opens the child, so the child
                ' reappears in the same place.
                Dim LeftAl As Double = oForm.Items.Item("SampEntry").Left + oForm.Left + 5
                Dim TopAl As Double = oForm.Items.Item("SampEntry").Top + oForm.Items.Item("SampEntry").Height + oForm.Top + 25
                msgForm.Left = LeftAl
                msgForm.Top = TopAl
                msgForm.Visible = True
            End If

            SboApplication.Forms.Item(Form_ModuleHas.Item(pVal.FormUID).ToString).Select()
        End If

        ' Each event type goes to exactly one handler; event types not listed pass through
        ' untouched.
        Select Case pVal.EventType
            Case SAPbouiCOM.BoEventTypes.et_CLICK
                Item_Click(FormUID, pVal, BubbleEvent)
            Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                Item_CHOOSE_FROM_LIST(FormUID, pVal, BubbleEvent)
            Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                et_ITEM_PRESSED(FormUID, pVal)
            Case SAPbouiCOM.BoEventTypes.et_VALIDATE
                et_VALIDATE(FormUID, pVal, BubbleEvent)
            Case SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK
                et_DOUBLE_CLICK(FormUID, pVal, BubbleEvent)
            Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                et_FORM_CLOSE(FormUID, pVal, BubbleEvent)
        End Select
    End Sub

    ''' <summary>
    ''' Supplies the layout key for printing from the trimmed DocNum field of the active form; any
    ''' exception is swallowed and the key is left as it was.
    ''' </summary>
    Public Sub LayoutKeyInfo(ByRef BOInfo As SAPbouiCOM.LayoutKeyInfo, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.ActiveForm
        Try
            BOInfo.LayoutKey = Trim(oForm.Items.Item("DocNum").Specific.string)
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Intercepts the close in the before phase unless the last click was item 2: the close is
    ''' cancelled, the form is made visible and the user must confirm. On confirmation the form is
    ''' hidden and item 2 is clicked to close it, then sItemUID is cleared so a later close prompts
    ''' again; errors in this path are swallowed.
    ''' </summary>
    Private Sub et_FORM_CLOSE(ByVal FormUID As String, ByRef pVal As ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.Item(FormUID)
        If sItemUID <> "2" And pVal.BeforeAction = True Then

            BubbleEvent = False

            Try

                oForm.Visible = True
                If SboApplication.MessageBox("是否关闭当前窗体?", 1, "是", "取消") = 1 Then
                    oForm.Visible = False
                    oForm.Items.Item("2").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                    sItemUID = ""
                End If

            Catch ex As Exception

            End Try
        End If
    End Sub
    ''' <summary>
    ''' Double-click shortcuts that act only after the event and only in add mode.
    ''' </summary>
    Private Sub et_DOUBLE_CLICK(ByVal FormUID As String, ByRef pVal As ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.Item(FormUID)
        If pVal.ItemUID = "NFeeQty" Then
            If pVal.BeforeAction = False And oForm.Mode = BoFormMode.fm_ADD_MODE Then
                ' Fills NFeeQty with the quantity still to report, ProQty minus FeeQty; e.g. 100
                ' processed with 30 already reported gives 70. CDbl throws when either field is
                ' empty or not numeric, and nothing here catches it.
                oForm.Items.Item("NFeeQty").Specific.String = CDbl(oForm.Items.Item("ProQty").Specific.String) - CDbl(oForm.Items.Item("FeeQty").Specific.String)
            End If
        ElseIf pVal.ItemUID = "FrDate" Then
            If pVal.BeforeAction = False And oForm.Mode = BoFormMode.fm_ADD_MODE Then
                ' Fills FrDate with today in the yyyyMMdd form used by the other date fields.
                oForm.Items.Item("FrDate").Specific.String = Now.Date.ToString("yyyyMMdd")
            End If
        End If
    End Sub
    ''' <summary>
    ''' After a Choose From List selection, copies the chosen column from row 0 of the selection
    ''' into the field that opened the list. Every write sits in its own Try, so a failed lookup or
    ''' item only skips that one write.
    ''' </summary>
    Private Sub Item_CHOOSE_FROM_LIST(ByVal FormUID As String, ByRef pVal As ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.Item(FormUID)
        If pVal.BeforeAction = False Then
            If pVal.ItemUID = "Barcode" Then
                Try
                    ' Barcode takes the DocEntry of the chosen row, which ScanLoca later uses to
                    ' load the order.
                    oForm.Items.Item("Barcode").Specific.String = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "DocEntry", 0)
                Catch ex As Exception

                End Try
            ElseIf pVal.ItemUID = "NWCRes" Then
                Try
                    oForm.Items.Item("NWCRes").Specific.String = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Code", 0)
                Catch ex As Exception

                End Try
            ElseIf pVal.ItemUID = "EplOne" Then
                ' Operator slots EplOne to EplSeven share one pattern: the slot gets empID, its
                ' name field gets lastName followed directly by firstName with no separator, and
                ' focus moves on to the next slot so several operators can be picked in a row.
                Try
                    oForm.Items.Item("EplOne").Specific.String = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "empID", 0)
                Catch ex As Exception

                End Try
                Try
                    oForm.Items.Item("EplOneN").Specific.String = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "lastName", 0) & Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "firstName", 0)
                Catch ex As Exception

                End Try
                Try
                    oForm.Items.Item("EplTwo").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                Catch ex As Exception

                End Try
            ElseIf pVal.ItemUID = "EplTwo" Then
                Try
                    oForm.Items.Item("EplTwo").Specific.String = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "empID", 0)
                Catch ex As Exception

                End Try
                Try
                    oForm.Items.Item("EplTwoN").Specific.String = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "lastName", 0) & Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "firstName", 0)
                Catch ex As Exception

                End Try
                Try
                    oForm.Items.Item("EplThree").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                Catch ex As Exception

                End Try
            ElseIf pVal.ItemUID = "EplThree" Then
                Try
                    oForm.Items.Item("EplThree").Specific.String = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "empID", 0)
                Catch ex As Exception

                End Try
                Try
                    oForm.Items.Item("EplThreeN").Specific.String = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "lastName", 0) & Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "firstName", 0)
                Catch ex As Exception

                End Try
                Try
                    oForm.Items.Item("EplFour").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                Catch ex As Exception

                End Try
            ElseIf pVal.ItemUID = "EplFour" Then
                Try
                    oForm.Items.Item("EplFour").Specific.String = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "empID", 0)
                Catch ex As Exception

                End Try
                Try
                    oForm.Items.Item("EplFourN").Specific.String = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "lastName", 0) & Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "firstName", 0)
                Catch ex As Exception

                End Try
                Try
                    oForm.Items.Item("EplFive").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                Catch ex As Exception

                End Try
            ElseIf pVal.ItemUID = "EplFive" Then
                Try
                    oForm.Items.Item("EplFive").Specific.String = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "empID", 0)
                Catch ex As Exception

                End Try
                Try
                    oForm.Items.Item("EplFiveN").Specific.String = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "lastName", 0) & Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "firstName", 0)
                Catch ex As Exception

                End Try
                Try
                    oForm.Items.Item("EplSix").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                Catch ex As Exception

                End Try

            ElseIf pVal.ItemUID = "EplSix" Then
                Try
                    oForm.Items.Item("EplSix").Specific.String = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "empID", 0)
                Catch ex As Exception

                End Try
                Try
                    oForm.Items.Item("EplSixN").Specific.String = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "lastName", 0) & Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "firstName", 0)
                Catch ex As Exception

                End Try
                Try
                    oForm.Items.Item("EplSeven").Click(SAPbouiCOM.BoCellClickType.ct_Regular)

                Catch ex As Exception

                End Try
            ElseIf pVal.ItemUID = "EplSeven" Then
                Try
                    oForm.Items.Item("EplSeven").Specific.String = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "empID", 0)
                Catch ex As Exception

                End Try
                Try
                    oForm.Items.Item("EplSevenN").Specific.String = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "lastName", 0) & Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "firstName", 0)
                Catch ex As Exception

                End Try
                Try
                    ' EplSeven has no following slot, so focus is sent back to EplSeven itself.
                    oForm.Items.Item("EplSeven").Click(SAPbouiCOM.BoCellClickType.ct_Regular)

                Catch ex As Exception

                End Try
            ElseIf pVal.ItemUID = "PLDoc" Then
                Try
                    ' PLDoc takes Code; et_VALIDATE turns an empty PLDoc into 0 before passing it
                    ' to the time calculation.
                    oForm.Items.Item("PLDoc").Specific.String = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Code", 0)
                Catch ex As Exception

                End Try

            End If

        End If

    End Sub

    ''' <summary>
    ''' Recomputes working time (NSumTime) and cost (AccCost) when NFeeQty is validated in add mode
    ''' with an order loaded, and blanks an operator's name when its ID is cleared. The NFeeQty
    ''' branch does not test BeforeAction, so it runs in both phases of the event.
    ''' </summary>
    Private Sub et_VALIDATE(ByVal FormUID As String, ByRef pVal As ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.Item(FormUID)
        If pVal.ItemUID = "NFeeQty" And oForm.Mode = BoFormMode.fm_ADD_MODE Then
            If Trim(oForm.Items.Item("SGDoc").Specific.String) <> "" Then
                If pVal.ItemChanged Then
                    ' When the value has just changed, focus is only moved to WL_XL; the checks
                    ' and calculations run in a pass where ItemChanged is false.
                    oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                Else
                    '20200117 新增增加判断，正面输入负数导致按Next/Pre 访问不到数据行的问题
                    '修改当输入数量小于0时，直接弹窗提示 报工数量要大于0
                    If oForm.Items.Item("NFeeQty").Specific.String < 0 Then
                        ' A negative quantity resets both NFeeQty and NSumTime to 0 and cancels
                        ' the validation, so the user stays on the field.
                        SboApplication.SetStatusBarMessage("报工数量必须大于0！", BoMessageTime.bmt_Short)
                        oForm.Items.Item("NFeeQty").Specific.string = 0
                        oForm.Items.Item("NSumTime").Specific.string = 0

                        BubbleEvent = False
                        Exit Sub
                    ElseIf oForm.Items.Item("NFeeQty").Specific.String = 0 Then
                        oForm.Items.Item("NSumTime").Specific.string = 0

                        Exit Sub
                    End If

                    Dim sSql As String
                    ' Time is computed only when IsCheck is unticked or FirsttestFeedback is set;
                    ' in every other case NSumTime is forced to 0 by the final Else.
                    If oForm.Items.Item("IsCheck").Specific.Checked = False Or FirsttestFeedback = True Then
                        Dim Shift As String = Trim(oForm.Items.Item("Shift").Specific.String)
                        Dim RTCode As String = Trim(oForm.Items.Item("RTCode").Specific.String)
                        ' Empty OPOrder and PLDoc become 0 so the numeric arguments of the
                        ' procedure call are never blank.
                        Dim OPOrder As Integer = IIf(Trim(oForm.Items.Item("OPOrder").Specific.String) = "", 0, oForm.Items.Item("OPOrder").Specific.String)
                        Dim OPCode As String = Trim(oForm.Items.Item("OPCode").Specific.String)
                        Dim PLDoc As Integer = IIf(Trim(oForm.Items.Item("PLDoc").Specific.String) = "", 0, oForm.Items.Item("PLDoc").Specific.String)
                        ' These Double assignments convert the field text implicitly; an empty or
                        ' non-numeric field throws here and the exception is not caught in this
                        ' method.
                        Dim NFeeQty As Double = oForm.Items.Item("NFeeQty").Specific.String
                        Dim ProQty As Double = oForm.Items.Item("ProQty").Specific.String
                        Dim STime As Double = oForm.Items.Item("STime").Specific.String
                        Dim PTime As Double = oForm.Items.Item("PTime").Specific.String
                        Dim SGDoc As String = Trim(oForm.Items.Item("SGDoc").Specific.String)
                        Dim DODCode As String = Trim(oForm.Items.Item("DODCode").Specific.String)
                        Dim ItemArea As Double = oForm.Items.Item("ItemArea").Specific.String
                        ' Numbers are concatenated in their default string form and text arguments
                        ' are quoted through SqlText; the argument order must match the procedure:
                        ' ProQty, NFeeQty, STime, PTime, PLDoc, then SGDoc, Shift, RTCode,
                        ' OPOrder, OPCode, DODCode and ItemArea.
                        sSql = "EXEC SJ_MMS_SumTime " & ProQty & "," & NFeeQty & "," & STime & "," & PTime & "," & PLDoc & ",'" & SqlText(SGDoc) & "','" & SqlText(Shift) & "','" & SqlText(RTCode) & "'," & OPOrder & ",'" & SqlText(OPCode) & "','" & SqlText(DODCode) & "'," & ItemArea & ""
                        ' Only the first column of the first returned row is used as NSumTime; an
                        ' empty result sets it to 0.
                        Dim oRds() As DataRow = Get_DataRow(sSql, Connection, "")
                        If oRds.Length > 0 Then
                            oForm.Items.Item("NSumTime").Specific.String = oRds(0)(0)

                        Else
                            oForm.Items.Item("NSumTime").Specific.string = 0

                        End If
                        ' Any error in the cost lookup or arithmetic is swallowed, leaving AccCost
                        ' as it was while NSumTime keeps its new value.
                        Try
                            ' Reads the billing settings of the order; the ISNULL defaults make a
                            ' missing mode count as A and a missing rate, base quantity or time
                            ' count as 0.
                            sSql = " SELECT TOP 1 ISNULL(U_PTime,0) 准备时间, 
        ISNULL(U_BaseQty,0) 基准量, 
        ISNULL(U_AccMode,'A') 计费模式, 
        ISNULL(U_AccRate,0) 费率, 
        ISNULL(U_BaseTime,0) 基准时间, 
        ISNULL(U_TType,'') 时间单位   
 FROM   [@SJ_MMSDSPH] 
 WHERE  DocEntry = '" & SqlText(Trim(oForm.Items.Item("SGDoc").Specific.string)) & "' "
                            RecordSet = PublicFun.RecordSet(sSql, Connection, "")
                            If RecordSet.Length > 0 Then

                                ' Mode A: cost is NFeeQty times the rate; e.g. 20 × 1.5 = 30.
                                If Trim(RecordSet(0)("计费模式")) = "A" Then
                                    oForm.Items.Item("AccCost").Specific.String = oForm.Items.Item("NFeeQty").Specific.String * Convert.ToDouble(CDec(RecordSet(0)("费率")))
                                ElseIf Trim(RecordSet(0)("计费模式")) = "B" Then

                                    ' Mode B charges time: (STime × NFeeQty + PTime) × rate, with
                                    ' the rate divided by 86400, 3600, 60 or 1 for time unit A, B,
                                    ' C or D. E.g. STime 2, NFeeQty 10, PTime 5, rate 36, unit B:
                                    ' (20 + 5) × 36 / 3600 = 0.25. Any other unit leaves AccCost
                                    ' unchanged.
                                    If Trim(RecordSet(0)("时间单位")) = "A" Then
                                        oForm.Items.Item("AccCost").Specific.String = ((oForm.Items.Item("STime").Specific.String * oForm.Items.Item("NFeeQty").Specific.String + oForm.Items.Item("PTime").Specific.String) * Convert.ToDouble(Convert.ToDecimal(RecordSet(0)("费率")) / New Decimal(86400)))
                                    ElseIf Trim(RecordSet(0)("时间单位")) = "B" Then
                                        oForm.Items.Item("AccCost").Specific.String = ((oForm.Items.Item("STime").Specific.String * oForm.Items.Item("NFeeQty").Specific.String + oForm.Items.Item("PTime").Specific.String) * Convert.ToDouble(Convert.ToDecimal(RecordSet(0)("费率")) / New Decimal(3600)))
                                    ElseIf Trim(RecordSet(0)("时间单位")) = "C" Then
                                        oForm.Items.Item("AccCost").Specific.String = ((oForm.Items.Item("STime").Specific.String * oForm.Items.Item("NFeeQty").Specific.String + oForm.Items.Item("PTime").Specific.String) * Convert.ToDouble(Convert.ToDecimal(RecordSet(0)("费率")) / New Decimal(60)))
                                    ElseIf Trim(RecordSet(0)("时间单位")) = "D" Then
                                        oForm.Items.Item("AccCost").Specific.String = ((oForm.Items.Item("STime").Specific.String * oForm.Items.Item("NFeeQty").Specific.String + oForm.Items.Item("PTime").Specific.String) * Convert.ToDouble(Convert.ToDecimal(RecordSet(0)("费率"))))
                                    End If
                                ElseIf Trim(RecordSet(0)("计费模式")) = "C" Then
                                    ' Mode C: cost is NFeeQty times the base quantity times the
                                    ' rate; e.g. 10 × 4 × 0.5 = 20.
                                    oForm.Items.Item("AccCost").Specific.String = (oForm.Items.Item("NFeeQty").Specific.String * Convert.ToDouble(Convert.ToDecimal(RecordSet(0)("基准量"))) * Convert.ToDouble(Convert.ToDecimal(RecordSet(0)("费率"))))
                                Else
                                    ' Reached only by a non-null mode other than A, B or C,
                                    ' because ISNULL turns a null into A; the validation is
                                    ' cancelled so the message stays in front of the user.
                                    SboApplication.SetStatusBarMessage("施工单【" & Trim(oForm.Items.Item("SGDoc").Specific.string) & "】计费模式丢失,请检查相关数据!", BoMessageTime.bmt_Short)
                                    BubbleEvent = False
                                    Exit Sub
                                End If
                            End If
                        Catch ex As Exception

                        End Try
                    Else
                        ' IsCheck is ticked and FirsttestFeedback is not set, so no time is
                        ' credited for this report.
                        oForm.Items.Item("NSumTime").Specific.string = 0
                    End If
                End If
            End If
        ElseIf pVal.ItemUID = "EplOne" Then
            If pVal.BeforeAction = False Then
                If pVal.ItemChanged Then
                    ' Clearing an operator ID after the event also blanks the matching name field,
                    ' keeping ID and name paired; the same rule repeats for all seven slots below.
                    If Trim(oForm.Items.Item(pVal.ItemUID).Specific.String) = "" Then
                        oForm.Items.Item("EplOneN").Specific.String = ""
                    End If
                End If
            End If
        ElseIf pVal.ItemUID = "EplTwo" Then
            If pVal.BeforeAction = False Then
                If pVal.ItemChanged Then
                    If Trim(oForm.Items.Item(pVal.ItemUID).Specific.String) = "" Then
                        oForm.Items.Item("EplTwoN").Specific.String = ""
                    End If
                End If
            End If
        ElseIf pVal.ItemUID = "EplThree" Then
            If pVal.BeforeAction = False Then
                If pVal.ItemChanged Then
                    If Trim(oForm.Items.Item(pVal.ItemUID).Specific.String) = "" Then
                        oForm.Items.Item("EplThreeN").Specific.String = ""
                    End If
                End If
            End If
        ElseIf pVal.ItemUID = "EplFour" Then
            If pVal.BeforeAction = False Then
                If pVal.ItemChanged Then
                    If Trim(oForm.Items.Item(pVal.ItemUID).Specific.String) = "" Then
                        oForm.Items.Item("EplFourN").Specific.String = ""
                    End If
                End If
            End If
        ElseIf pVal.ItemUID = "EplFive" Then
            If pVal.BeforeAction = False Then
                If pVal.ItemChanged Then
                    If Trim(oForm.Items.Item(pVal.ItemUID).Specific.String) = "" Then
                        oForm.Items.Item("EplFiveN").Specific.String = ""
                    End If
                End If
            End If
        ElseIf pVal.ItemUID = "EplSix" Then
            If pVal.BeforeAction = False Then
                If pVal.ItemChanged Then
                    If Trim(oForm.Items.Item(pVal.ItemUID).Specific.String) = "" Then
                        oForm.Items.Item("EplSixN").Specific.String = ""
                    End If
                End If
            End If
        ElseIf pVal.ItemUID = "EplSeven" Then
            If pVal.BeforeAction = False Then
                If pVal.ItemChanged Then
                    If Trim(oForm.Items.Item(pVal.ItemUID).Specific.String) = "" Then
                        oForm.Items.Item("EplSevenN").Specific.String = ""
                    End If
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Handles clicks by item UID. Item 1 runs the pre-add checks, ScanLoca loads an order, Rollup
    ''' and SampEntry open child forms, ScanDY queues a label print, and LSGDoc and LQCTemp open
    ''' related documents. An exception from any branch is shown on the status bar and cancels the
    ''' click.
    ''' </summary>
    Private Sub Item_Click(ByVal FormUID As String, ByRef pVal As ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        Dim sSql As String = ""
        Dim sRepaWkSql As String = ""
        Dim sSumTimeSql As String = ""
        oForm = SboApplication.Forms.Item(FormUID)
        ' Recorded before anything else, even for clicks that later fail, so et_FORM_CLOSE always
        ' sees the most recent click.
        sItemUID = pVal.ItemUID
        Try

            If pVal.ItemUID = "1" Then
                If oForm.Mode = BoFormMode.fm_ADD_MODE Then
                    If pVal.BeforeAction = True Then

                        ' Cleared first so a rejected add never leaves an older batch behind.
                        OnlyStr = ""

                        ' Moving focus to WL_XL first makes any field still being edited lose
                        ' focus before the values are read.
                        oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                        ' The checks run in this order and the first failure cancels the add:
                        ' Barcode filled, order loaded into SGDoc, Barcode equal to SGDoc
                        ' (catching a re-scan without reloading), quantity above 0, a shift
                        ' chosen, at least one operator, first inspection passed when required,
                        ' and quantity within what remains.
                        If Trim(oForm.Items.Item("Barcode").Specific.string) = "" Then
                            SboApplication.SetStatusBarMessage("请录入需要报工的施工单号，并加载数据！", BoMessageTime.bmt_Short)
                            oForm.Items.Item("Barcode").Click(SAPbouiCOM.BoCellClickType.ct_Regular)

                            BubbleEvent = False
                            Exit Sub
                        End If
                        If Trim(oForm.Items.Item("SGDoc").Specific.string) = "" Then
                            SboApplication.SetStatusBarMessage("请点击【加载数据】加载工单信息数据！", BoMessageTime.bmt_Short)

                            BubbleEvent = False
                            Exit Sub


                        End If

                        If Trim(oForm.Items.Item("Barcode").Specific.string) <> Trim(oForm.Items.Item("SGDoc").Specific.string) Then
                            SboApplication.SetStatusBarMessage("录入的单号和界面施工单号不一致，请点击【加载数据】重新加载工单信息数据！", BoMessageTime.bmt_Short)
                            oForm.Items.Item("Barcode").Click(SAPbouiCOM.BoCellClickType.ct_Regular)

                            BubbleEvent = False
                            Exit Sub


                        End If

                        ' The comparison converts the field text to a number; an empty NFeeQty
                        ' cannot be converted and reaches the outer Catch, which also cancels the
                        ' click.
                        If oForm.Items.Item("NFeeQty").Specific.String <= 0 Then
                            ' 20150723  修改提示信息改为：报工数量必须大于0！
                            SboApplication.SetStatusBarMessage("报工数量必须大于0！", BoMessageTime.bmt_Short)
                            BubbleEvent = False
                            Exit Sub
                        End If

                        ' A selected value of "N" in Flights counts as no shift chosen.
                        If Trim(oForm.Items.Item("Flights").Specific.Selected.Value) = "N" Then
                            SboApplication.SetStatusBarMessage("请在【班次】字段选择当前报工属于白班还是晚班！", BoMessageTime.bmt_Short)
                            BubbleEvent = False
                            Exit Sub
                        End If

                        '20141231 首次报工 要校验工单操作人
                        '20170314 添加操作人判断 低于5个为否操作人必须填写 直到5个都为空的情况下不能报工
                        If Trim(oForm.Items.Item("EplOne").Specific.String) = "" And Trim(oForm.Items.Item("EplTwo").Specific.String) = "" And Trim(oForm.Items.Item("EplThree").Specific.String) = "" And Trim(oForm.Items.Item("EplFour").Specific.String) = "" And Trim(oForm.Items.Item("EplFive").Specific.String) = "" Then
                            ' Only the first five slots are tested; an entry in EplSix or EplSeven
                            ' alone does not satisfy this check.
                            SboApplication.SetStatusBarMessage("请录入工单操作人！", BoMessageTime.bmt_Short)
                            BubbleEvent = False
                            Exit Sub
                        End If

                        '20150722 当前生产订单所有工单完成入库，则此工单需要完成首检且合格才可以报工！！！
                        Dim oRds As DataRow()

                        '20151008 屏蔽当生成模版工单时工单数量丢失情况下无法报工的问题
                        If DocTotal <> 0 Then
                            ' When DocTotal is non-zero and the sales line total from
                            ' Get_RDR1LineTotal reaches it, the order needs a row in @SJ_MMSTFAI
                            ' with U_EndResult 'Y'; with DocTotal 0 the inspection check is
                            ' skipped entirely.
                            If Get_RDR1LineTotal(Trim(oForm.Items.Item("SalesDoc").Specific.string), Trim(oForm.Items.Item("SalesLine").Specific.string), Connection) >= DocTotal Then
                                sSql = "SELECT DocEntry FROM [@SJ_MMSTFAI] WHERE U_SGDoc = '" & SqlText(Trim(oForm.Items.Item("SGDoc").Specific.string)) & "' AND U_EndResult = 'Y' "
                                oRds = Get_DataRow(sSql, Connection, "")
                                If oRds.Length <= 0 Then
                                    SboApplication.SetStatusBarMessage("当前施工单必须首检并且合格才可以报工！", BoMessageTime.bmt_Short)

                                    BubbleEvent = False
                                    Exit Sub
                                End If
                            End If
                        End If


                        ' Remaining is U_SQty minus U_FeeQty for an order in status A, a null
                        ' status counting as A. E.g. 100 − 80 = 20: a report of 25 is rejected and
                        ' 20 passes, while a remaining of 0 or less means fully reported. No row
                        ' means the order is missing or not in status A.
                        sSql = "SELECT ISNULL(U_SQty,0) - ISNULL(U_FeeQty,0) FROM [@SJ_MMSDSPH] WHERE DocEntry = '" & SqlText(Trim(oForm.Items.Item("SGDoc").Specific.string)) & "' AND  ISNULL(U_DocStatus,'A') = 'A' "
                        Dim ods() As DataRow = Get_DataRow(sSql, Connection, "")

                        If ods.Length > 0 Then
                            If ods(0)(0) <= 0 Then
                                SboApplication.SetStatusBarMessage("当前工单已报工完毕！", BoMessageTime.bmt_Short)
                                oForm.Items.Item("Barcode").Click(SAPbouiCOM.BoCellClickType.ct_Regular)

                                BubbleEvent = False
                                Exit Sub
                            ElseIf oForm.Items.Item("NFeeQty").Specific.string > ods(0)(0) Then
                                SboApplication.SetStatusBarMessage("当前报工数量超出了剩余报工数量【" & ods(0)(0) & "】！", BoMessageTime.bmt_Short)
                                BubbleEvent = False

                                Exit Sub

                            End If

                        Else
                            SboApplication.SetStatusBarMessage("未找到当前工单，或者当前工单已经被关闭或者报工完毕！", BoMessageTime.bmt_Short)

                            BubbleEvent = False
                            Exit Sub
                        End If

                        '160311 判断工时 未录入样品默认为0 所需委外不做判断

                        Dim sItemGroupSql As String = "SELECT TOP 1 ISNULL(ItmsGrpCod,'')  FROM OITM where ItemCode = '" & SqlText(Trim(oForm.Items.Item("ItemCode").Specific.string)) & "' "
                        Dim dr() As DataRow = Get_DataRow(sItemGroupSql, Connection, "")
                        If dr.Length > 0 Then

                            ' For item group 121 with a Shift other than ZL01 and ZB01, the
                            ' reported time must be at least 1; otherwise SampEntry is shown, all
                            ' four time fields are zeroed and the add is cancelled. When it
                            ' passes, the time is queued to be added to U_SumTime.
                            If Trim(dr(0)(0)) = "121" Then ' 如果是主件
                                If Trim(oForm.Items.Item("Shift").Specific.string) <> "ZL01" Then
                                    If Trim(oForm.Items.Item("Shift").Specific.string) <> "ZB01" Then ' 非总装零件不做判断

                                        If oForm.Items.Item("NSumTime").Specific.string < 1 Then

                                            SboApplication.SetStatusBarMessage("本工单产品为样品物料，请点击【样品工时录入】录入本次工时，并确保工时≥1！", BoMessageTime.bmt_Short)

                                            oForm.Items.Item("SampEntry").Visible = True

                                            oForm.Items.Item("NSumTime").Specific.string = 0
                                            oForm.Items.Item("Hour").Specific.string = 0
                                            oForm.Items.Item("Second").Specific.string = 0
                                            oForm.Items.Item("Minute").Specific.string = 0
                                            BubbleEvent = False
                                            Exit Sub
                                        End If

                                        ' sSumTimeSql stays empty for every other item group or
                                        ' shift, so no time is added to the order then.
                                        sSumTimeSql = "UPDATE [@SJ_MMSDSPH] SET U_SumTime = ISNULL(U_SumTime,0)+" & CDbl(oForm.Items.Item("NSumTime").Specific.String) & vbLf & "WHERE DocEntry = '" & SqlText(Trim(oForm.Items.Item("SGDoc").Specific.string)) & "'"

                                    End If

                                End If
                            End If
                        End If

                        Try
                            ' The two UPDATEs must stay in this order, because U_WIPQty is
                            ' recomputed from the U_FeeQty just raised. E.g. SQty 100, FeeQty 30
                            ' and a report of 20 give FeeQty 50 and WIPQty 50.
                            sSql = "UPDATE [@SJ_MMSDSPH] SET U_FeeQty = ISNULL(U_FeeQty,0)+" & CDbl(oForm.Items.Item("NFeeQty").Specific.string) & vbLf & "WHERE DocEntry = '" & SqlText(Trim(oForm.Items.Item("SGDoc").Specific.string)) & "' " &
                                "UPDATE [@SJ_MMSDSPH] SET U_WIPQty = ISNULL(U_SQty,0)-ISNULL(U_FeeQty,0)" & vbLf & "WHERE DocEntry = '" & SqlText(Trim(oForm.Items.Item("SGDoc").Specific.string)) & "'"

                            ' For DocType B the quantity is also added to U_RepaWkQty, but on the
                            ' order named in DSPHDoc rather than SGDoc.
                            If Trim(oForm.Items.Item("DocType").Specific.selected.value) = "B" Then
                                sRepaWkSql = "UPDATE [@SJ_MMSDSPH] SET U_RepaWkQty = ISNULL( U_RepaWkQty,0) +" & CDbl(oForm.Items.Item("NFeeQty").Specific.string) & vbLf & "WHERE DocEntry = '" & SqlText(Trim(oForm.Items.Item("DSPHDoc").Specific.string)) & "'"
                            Else
                                sRepaWkSql = ""
                            End If

                            ' sSumTimeSql is empty unless the sample-time rule applied, and sRepaWkSql is
                            ' empty unless this is a rework report.
                            OnlyStr = sSql & sRepaWkSql & sSumTimeSql

                        Catch ex As Exception
                            ' A failure while building the batch cancels the add with a message
                            ' box rather than a status-bar message.
                            SboApplication.MessageBox("报工失败！", 1, "Ok")
                            BubbleEvent = False

                        End Try

                    End If

                ElseIf oForm.Mode = BoFormMode.fm_UPDATE_MODE Then
                    ' Saved reports cannot be edited: pressing item 1 in update mode is cancelled
                    ' in the before phase.
                    If pVal.BeforeAction = True Then
                        SboApplication.SetStatusBarMessage("单据不允许更新！", BoMessageTime.bmt_Short)

                        BubbleEvent = False
                        Exit Sub
                    End If
                End If

            ElseIf pVal.ItemUID = "ScanLoca" Then  '扫描数据
                ' Loads the order in Barcode after the click; the guards run before anything is
                ' written: add mode, a non-empty Barcode, the production order status check and
                ' the subcontract check.
                If pVal.BeforeAction = False Then
                    Dim OTable As DBDataSource

                    OTable = oForm.DataSources.DBDataSources.Item("@SJ_MMSPRFB")

                    If oForm.Mode <> BoFormMode.fm_ADD_MODE Then

                        SboApplication.SetStatusBarMessage("请在添加模式下操作!", BoMessageTime.bmt_Short)
                        BubbleEvent = False
                        Exit Sub


                    End If

                    If Trim(oForm.Items.Item("Barcode").Specific.string) = "" Then
                        SboApplication.SetStatusBarMessage("请选择或者扫描录入施工单号!", BoMessageTime.bmt_Short)
                        oForm.Items.Item("Barcode").Click(SAPbouiCOM.BoCellClickType.ct_Regular)

                        BubbleEvent = False
                        Exit Sub
                    End If

                    Dim docentry As String = Trim(oForm.Items.Item("Barcode").Specific.string)

                    ' The INNER JOIN means an order with no matching OWOR row passes; only a
                    ' linked production order whose Status is not 'R' blocks the load.
                    sSql = "select 1 " & vbLf &
                                    "from [@SJ_MMSDSPH] t0  " & vbLf &
                                    vbTab & "inner join OWOR t1 on t0.U_WODoc = t1.DocEntry " & vbLf &
                                    "where t0.DocEntry = '" & SqlText(docentry) & "'  " + vbLf +
                                    vbTab & "and t1.Status <> 'R' "
                    Dim oRds_1 As DataRow() = Get_DataRow(sSql, Connection, "")
                    If oRds_1.Length > 0 Then
                        SboApplication.SetStatusBarMessage("当前施工单对应的生产订单 状态已不支持报工，请检查!", BoMessageTime.bmt_Short)
                        BubbleEvent = False
                        Return
                    End If

                    ' Orders with U_Subcont 'Y' are refused here and are not loaded.
                    sSql = "select 1 from [@SJ_MMSDSPH] where DocEntry = '" & SqlText(docentry) & "' and U_Subcont = 'Y'"
                    oRds_1 = Get_DataRow(sSql, Connection, "")
                    If oRds_1.Length > 0 Then
                        SboApplication.SetStatusBarMessage("委外工单不需要在本模块进行报工操作!", BoMessageTime.bmt_Short)
                        BubbleEvent = False
                        Return
                    End If


                    ' sTitleKeyName is spliced in as a column alias and later used to read that
                    ' column back, so both uses must give the same name.
                    sSql = " SELECT T0.DocEntry 施工单号, 
        ISNULL(T0.U_DocType,'A') 单据类型, 
        ISNULL(T0.U_OPType2,'M') 工序位置, 
        ISNULL(T0.U_CardCodeC,'') 客户编号, 
        ISNULL(T0.U_CardNameC,'') 客户名称, 
        ISNULL(T0.U_ItemCode,'') 产品编号, 
        ISNULL(T0.U_ItemName,'') 产品名称 , 
        ISNULL(T0.U_ORNO,'') " & sTitleKeyName & ", 
        ISNULL(T0.U_DTL010,'') 关键字明细 , 
        ISNULL(T0.U_RTCode,'') 工艺代码, 
        ISNULL(T0.U_RTName,'') 工艺名称, 
        ISNULL(T0.U_Shift,'') 班组编码, 
        ISNULL(T0.U_TeamName,'') 班组名称, 
        ISNULL(T0.U_WcRes,'') 机群编码, 
        ISNULL(T0.U_WcResName,'') 机群名称, 
        ISNULL(T0.U_DeptCode,'') 车间代码, 
        ISNULL(T0.U_WCenter,'') 工作中心, 
        ISNULL(T0.U_OPOrder,0) 工序序号, 
        ISNULL(T0.U_OPCode,'') 工序代码, 
        ISNULL(T0.U_OPName,'') 工序描述, 
        ISNULL(T0.U_OPDesc,'') 工序内容, 
        ISNULL(T0.U_DODCode,'') 难度系数, 
        ISNULL(T0.U_ItemArea,0) 工件面积, 
        ISNULL(T0.U_NOPCode,'') 下道工序代码, 
        ISNULL(T0.U_Subcont,'N') 需委外, 
        ISNULL(T0.U_CardCode,'') 委外商代码, 
        ISNULL(T0.U_CardName,'') 委外商名称, 
        ISNULL(T0.U_IsCheck,'N') 需检验, 
        ISNULL(T0.U_CheckDoc,'') 检验模版单号, 
        ISNULL(T0.U_SalesDoc,'') 销售单号, 
        ISNULL(T0.U_SalesLine,'') 销售行号, 
        ISNULL(T0.U_PerDoc,'') 执行单号, 
        ISNULL(T0.U_WODoc,'') 生产单号, 
        ISNULL(T0.U_FAIHDoc,'') 不良品单号, 
        ISNULL(T0.U_FAIHLine,'') 不良品行号, 
        ISNULL(T0.U_RepaDoc,'') 返修工单号, 
        ISNULL(T0.U_SQty,0) 加工数量, 
        ISNULL(T0.U_WIPQty,0) WIPQty, 
        ISNULL(T0.U_FeeQty,0) 本工序转出数量, 
        ISNULL(T0.U_BaseTime,0) 标准单件工时, 
        ISNULL(T0.U_PTime,0) 准备时间, 
        ISNULL(CONVERT(varchar(12),T0.U_FrDate,112),'') 计划开工日期, 
        ISNULL(T0.U_FrTime,'') 计划开工时间, 
        ISNULL(CONVERT(varchar(12),T0.U_ToDate,112),'') 计划完工日期, 
        ISNULL(T0.U_ToTime,0) 计划完工时间, 
        ISNULL(T0.U_Remark,'')  备注 
 FROM [@SJ_MMSDSPH] T0 LEFT JOIN OITM T1 ON T0.U_ItemCode = T1.ItemCode  WHERE T0.DocEntry = '" & SqlText(Trim(oForm.Items.Item("Barcode").Specific.string)) & "'"
                    Dim ods() As DataRow = Get_DataRow(sSql, Connection, "")
                    If ods.Length > 0 Then
                        Try
                            oForm.Freeze(True)

                            ' Every value goes into row 0 of the @SJ_MMSPRFB data source under one
                            ' freeze; a failing SetValue skips the rest without a message, but
                            ' Finally still unfreezes the form.
                            OTable.SetValue("U_DocType", 0, ods(0)("单据类型"))
                            OTable.SetValue("U_OPType2", 0, ods(0)("工序位置"))
                            OTable.SetValue("U_NOPCode", 0, ods(0)("下道工序代码"))
                            OTable.SetValue("U_SGDoc", 0, ods(0)("施工单号"))
                            OTable.SetValue("U_CardCodeC", 0, ods(0)("客户编号"))
                            OTable.SetValue("U_CardNameC", 0, ods(0)("客户名称"))
                            OTable.SetValue("U_ItemCode", 0, ods(0)("产品编号"))
                            OTable.SetValue("U_ItemName", 0, ods(0)("产品名称"))
                            OTable.SetValue("U_ORNO", 0, ods(0)(sTitleKeyName & ""))
                            OTable.SetValue("U_DTL010", 0, ods(0)("关键字明细"))
                            OTable.SetValue("U_RTCode", 0, ods(0)("工艺代码"))
                            OTable.SetValue("U_RTName", 0, ods(0)("工艺名称"))
                            OTable.SetValue("U_Shift", 0, ods(0)("班组编码"))
                            OTable.SetValue("U_TeamName", 0, ods(0)("班组名称"))
                            OTable.SetValue("U_DeptCode", 0, ods(0)("车间代码"))
                            OTable.SetValue("U_WCenter", 0, ods(0)("工作中心"))
                            OTable.SetValue("U_WCRes", 0, ods(0)("机群编码"))
                            OTable.SetValue("U_WCResName", 0, ods(0)("机群名称"))
                            OTable.SetValue("U_OPOrder", 0, ods(0)("工序序号"))
                            OTable.SetValue("U_OPCode", 0, ods(0)("工序代码"))
                            OTable.SetValue("U_OPName", 0, ods(0)("工序描述"))
                            OTable.SetValue("U_OPDesc", 0, ods(0)("工序内容"))
                            OTable.SetValue("U_Subcont", 0, ods(0)("需委外"))
                            OTable.SetValue("U_CardCode", 0, ods(0)("委外商代码"))
                            OTable.SetValue("U_CardName", 0, ods(0)("委外商名称"))
                            OTable.SetValue("U_IsCheck", 0, ods(0)("需检验"))
                            OTable.SetValue("U_CheckDoc", 0, ods(0)("检验模版单号"))
                            OTable.SetValue("U_SalesDoc", 0, ods(0)("销售单号"))
                            OTable.SetValue("U_SalesLine", 0, ods(0)("销售行号"))
                            OTable.SetValue("U_PerDoc", 0, ods(0)("执行单号"))
                            OTable.SetValue("U_WODoc", 0, ods(0)("生产单号"))
                            OTable.SetValue("U_FAIHDoc", 0, ods(0)("不良品单号"))
                            OTable.SetValue("U_FAIHLine", 0, ods(0)("不良品行号"))
                            ' The order's U_RepaDoc is stored as U_DSPHDoc, which the item 1 check
                            ' uses as the target of the rework quantity update.
                            OTable.SetValue("U_DSPHDoc", 0, ods(0)("返修工单号"))
                            OTable.SetValue("U_ProQty", 0, ods(0)("加工数量"))
                            OTable.SetValue("U_WIPQty", 0, ods(0)("WIPQty"))
                            OTable.SetValue("U_FeeQty", 0, ods(0)("本工序转出数量"))
                            OTable.SetValue("U_STime", 0, ods(0)("标准单件工时"))
                            OTable.SetValue("U_PTime", 0, ods(0)("准备时间"))
                            OTable.SetValue("U_DODCode", 0, ods(0)("难度系数"))
                            OTable.SetValue("U_ItemArea", 0, ods(0)("工件面积"))
                            OTable.SetValue("U_PlanFDate", 0, ods(0)("计划开工日期"))
                            OTable.SetValue("U_PlanFTime", 0, ods(0)("计划开工时间"))
                            OTable.SetValue("U_PlanTDate", 0, ods(0)("计划完工日期"))
                            OTable.SetValue("U_PlanTTime", 0, ods(0)("计划完工时间"))
                            OTable.SetValue("U_Remark", 0, ods(0)("备注"))
                            ' ToDate comes from the client clock, while EndTime is read through
                            ' Get_NowTime with the database connection.
                            OTable.SetValue("U_ToDate", 0, Now.Date.ToString("yyyyMMdd"))
                            OTable.SetValue("U_EndTime", 0, Get_NowTime(Connection))

                            ' Entry fields from an earlier report are reset so a newly loaded
                            ' order never carries over a quantity, a time or a PLDoc.
                            OTable.SetValue("U_PLDoc", 0, "")
                            OTable.SetValue("U_NFeeQty", 0, 0)
                            OTable.SetValue("U_NSumTime", 0, 0)
                            OTable.SetValue("U_Hour", 0, 0)
                            OTable.SetValue("U_Minute", 0, 0)
                            OTable.SetValue("U_Second", 0, 0)
                        Catch ex As Exception

                        Finally
                            oForm.Freeze(False)

                        End Try

                        ' The same group-121 and shift rule as the item 1 check decides whether
                        ' SampEntry is offered; the Shift tested is the value just loaded into the
                        ' form.
                        Dim sItemGroupSql As String = "SELECT TOP 1 ItmsGrpCod  FROM OITM where ItemCode = '" & SqlText(Trim(ods(0)("产品编号"))) & "' "
                        Dim dr() As DataRow = Get_DataRow(sItemGroupSql, Connection, "")
                        If dr.Length > 0 AndAlso dr(0)(0) = "121" AndAlso Trim(oForm.Items.Item("Shift").Specific.string) <> "ZL01" AndAlso Trim(oForm.Items.Item("Shift").Specific.string) <> "ZB01" Then ' 非总装零件不做判断
                            oForm.Items.Item("SampEntry").Visible = True
                        Else
                            oForm.Items.Item("SampEntry").Visible = False
                        End If
                        ' Focus returns to Barcode, ready for the next scan.
                        oForm.Items.Item("Barcode").Click(SAPbouiCOM.BoCellClickType.ct_Regular)


                    End If

                End If

            ElseIf pVal.ItemUID = "Rollup" Then '获取窗体
                ' Opens the order-selection form only in add mode and only when at least one open
                ' order still has quantity to report or rework quantity to finish; otherwise the
                ' click shows nothing.
                If pVal.BeforeAction = False Then
                    If oForm.Mode <> BoFormMode.fm_ADD_MODE Then

                        SboApplication.SetStatusBarMessage("请在添加模式下操作!", BoMessageTime.bmt_Short)
                        BubbleEvent = False
                        Exit Sub
                    Else
                        sSql = " SELECT DocEntry 
 From [@SJ_MMSDSPH]  
 WHERE ISNULL(U_DocStatus,'A') = 'A' AND ((ISNULL(U_SQty,0) - ISNULL(U_FeeQty,0) > 0) OR  (ISNULL(U_RepaQty,0) - ISNULL(U_RepaWkQty,0) > 0)) "

                        Dim ods() As DataRow = Get_DataRow(sSql, Connection, "")
                        If ods.Length > 0 Then
                            oForm = FormCreate(SboApplication, [GetType].Assembly.GetManifestResourceStream("MMS.生产反馈_选择_SELDAREX.xml"), FormCount, sTitleKeyName)

                            ' Linking parent and child both ways lets ItemEvent push the parent's
                            ' events to the child, and lets the child find the form that opened
                            ' it.
                            Form_ModuleHas.Add(pVal.FormUID, oForm.UniqueID)
                            Module_FormModuleHas.Add(oForm.UniqueID, pVal.FormUID)
                            oForm.Items.Item("OP1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)

                        End If

                    End If

                End If

            ElseIf pVal.ItemUID = "ScanDY" Then

                ' Queues a label print for the order in Barcode; a label count and a printer must
                ' be filled first.
                If pVal.BeforeAction = False Then
                    '生成发送队列
                    Dim wlType As String = "101"
                    '191114 判断物料类型为半成品的时候必须输入标签页数，否则不能打印
                    If Trim(oForm.Items.Item("BQQTY").Specific.string) = "" Then
                        SboApplication.SetStatusBarMessage("请输入标签数量!", BoMessageTime.bmt_Short)
                        BubbleEvent = False
                        Exit Sub
                    End If
                    If Trim(oForm.Items.Item("Wprint").Specific.string) = "" Then
                        SboApplication.SetStatusBarMessage("请选择打印机!", BoMessageTime.bmt_Short)
                        BubbleEvent = False
                        Exit Sub
                    End If
                    sSql = "select t0.U_WODoc 生产订单,t0.DocEntry  流程卡号,t0.U_ItemCode 物料编号,t1.ItmsGrpCod 物料类型 from [@SJ_MMSDSPH] t0 " & vbLf &
                            " left join OITM t1 on t0.U_ItemCode=t1.ItemCode" & vbLf &
                            " where t0.DocEntry='" & SqlText(Trim(oForm.Items.Item("Barcode").Specific.string)) & "'"
                    Dim ds() As DataRow = Get_DataRow(sSql, Connection, "")
                    If ds.Length > 0 Then
                        '零件模版
                        If ds(0)("物料类型") = "101" Then
                            ' wlType starts as "101" and no branch sets another value, so the
                            ' print block below runs for every item group; this lookup only
                            ' repeats the label-count check for group 101.
                            wlType = "101"
                            If oForm.Items.Item("BQQTY").Specific.String = "" Then
                                SboApplication.SetStatusBarMessage("半成品标签打印时，请录入标签张数!", BoMessageTime.bmt_Short)
                                BubbleEvent = False
                                Exit Sub
                            End If
                        End If
                    End If
                    Try
                        oForm.Freeze(True)
                        '零件
                        If wlType = "101" Then
                            ' Finds the order only if it is flagged U_ISDY 'Y' and its item is in
                            ' group 101.
                            sSql = "select t0.U_WODoc 生产订单,t0.DocEntry  流程卡号,t0.U_ItemCode 物料编号,t0.U_ItemName 物料名称,
 t0.U_RTCode 工艺编号 ,t0.U_oporder 工序编号,t0.U_OPType2 工序位置,t0.U_OPName 工序名称,t1.U_ItemGG 规格,t0.U_Remark 备注
 from [@SJ_MMSDSPH] t0 
 left join OITM t1 on t0.U_ItemCode=t1.ItemCode
 left join OWOR t2 on t0.U_WODoc=t2.DocNum
 where t0.U_ISDY='Y' and t1.ItmsGrpCod=101 and t0.DocEntry='" & SqlText(Trim(oForm.Items.Item("Barcode").Specific.string)) & "'"
                            ds = Get_DataRow(sSql, Connection, "")
                            If ds.Length > 0 Then
                                Dim FkhQty As Integer = 0
                                FkhQty = 0
                                ' This UPDATE has no WHERE, so every row gets U_ISDY 'Y'; the next
                                ' statement sets this order alone to 'N' with the printer, label
                                ' count and U_FKHQTY 0, leaving it as the single 'N' row.
                                sSql = "update [@SJ_MMSDSPH] Set U_ISDY = 'Y'"
                                ds = Get_DataRow(sSql, Connection, "")

                                sSql = "update [@SJ_MMSDSPH] Set U_ISDY = 'N',U_Wprint='" & SqlText(Trim(oForm.Items.Item("Wprint").Specific.string)) & "',U_BQQTY = '" & SqlText(Trim(oForm.Items.Item("BQQTY").Specific.string)) + "',U_FKHQTY = " & FkhQty & " WHERE DocEntry = '" & SqlText(Trim(oForm.Items.Item("Barcode").Specific.string)) & "'"
                                ds = Get_DataRow(sSql, Connection, "")

                                ' Menu 1304 is activated once the flags are written, followed by a
                                ' confirmation message.
                                SboApplication.ActivateMenuItem(1304)
                                SboApplication.MessageBox("发送成功，正在打印半成品标签...请稍等!", 1, "Ok")
                            Else
                                ' When the lookup fails, for example because this order is still
                                ' 'N' from an earlier send, all rows are reset to 'Y' and the user
                                ' is told to retry, so the next press can find the order again.
                                sSql = "update [@SJ_MMSDSPH] Set U_ISDY = 'Y'"
                                ds = Get_DataRow(sSql, Connection, "")
                                SboApplication.SetStatusBarMessage("检查半成品物料信息正确，或者正在打印中，后再打印!", BoMessageTime.bmt_Short)
                                BubbleEvent = False
                                Exit Sub
                            End If
                        End If
                    Catch ex As Exception

                    Finally
                        oForm.Freeze(False)
                    End Try
                End If

            ElseIf pVal.ItemUID = "SampEntry" Then  '样品工时录入
                ' Opens the sample-time entry form, in add mode only, seeded with the current
                ' Hour, Minute and Second and placed just under the button with the same offsets
                ' ItemEvent uses when refocusing it.
                If pVal.BeforeAction = False Then

                    If oForm.Mode <> BoFormMode.fm_ADD_MODE Then
                        SboApplication.SetStatusBarMessage("请在添加模式下操作!", BoMessageTime.bmt_Short)
                        BubbleEvent = False
                        Exit Sub

                    End If

                    ' The values are read before FormCreate because oForm is then reassigned to
                    ' the child form.
                    Dim oldH As Double = oForm.Items.Item("Hour").Specific.String
                    Dim oldM As Double = oForm.Items.Item("Minute").Specific.String
                    Dim oldS As Double = oForm.Items.Item("Second").Specific.String

                    Dim leftAl As Double = oForm.Items.Item(pVal.ItemUID).Left + oForm.Left + 5
                    Dim topAl As Double = oForm.Items.Item(pVal.ItemUID).Top + oForm.Items.Item(pVal.ItemUID).Height + oForm.Top + 25
                    oForm = FormCreate(SboApplication, [GetType].Assembly.GetManifestResourceStream("MMS.样品工时录入.xml"), FormCount, sTitleKeyName)
                    Form_ModuleHas.Add(pVal.FormUID, oForm.UniqueID)
                    Module_FormModuleHas.Add(oForm.UniqueID, pVal.FormUID)
                    oForm.Items.Item("Hour").Specific.String = oldH
                    oForm.Items.Item("Minute").Specific.String = oldM
                    oForm.Items.Item("Second").Specific.String = oldS
                    oForm.Left = leftAl
                    oForm.Top = topAl
                    oForm.Visible = True

                End If


            ElseIf pVal.ItemUID = "LSGDoc" And pVal.BeforeAction = False Then  '显示生产施工单
                ' Looks the order up by DocNum using the SGDoc text and opens it as a master UDO
                ' form on its F1 folder; nothing happens when no row matches.
                sSql = " select DocNum from [@SJ_MMSDSPH] where DocNum = '" & SqlText(oForm.Items.Item("SGDoc").Specific.string) & "'  "
                RecordSet = PublicFun.RecordSet(sSql, Connection, "")
                If RecordSet.Length > 0 Then
                    oForm = FormCreate_MasterUDO(SboApplication, [GetType].Assembly.GetManifestResourceStream("MMS.生产施工单.xml"), RecordSet(0)(0), FormCount, "DocNum", "")
                    oForm.Items.Item("F1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                    oForm.Visible = True
                End If

            ElseIf pVal.ItemUID = "LQCTemp" And pVal.BeforeAction = False Then  '显示质检模版单
                ' Opens the @SJ_MMSMMTS record whose DocEntry equals QCTemp through FormCreate_NC,
                ' which runs a find on that key.
                Dim QCTemp As String = Trim(oForm.Items.Item("QCTemp").Specific.string)

                sSql = " select DocEntry from [@SJ_MMSMMTS] where DocEntry = '" & SqlText(QCTemp) & "'"
                RecordSet = PublicFun.RecordSet(sSql, Connection, "")
                If RecordSet.Length > 0 Then
                    oForm = FormCreate_NC(SboApplication, [GetType].Assembly.GetManifestResourceStream("MMS.检验记录_模版.xml"), RecordSet(0)(0), FormCount, sTitleKeyName, "DocEntry")
                    oForm.Items.Item("F1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                    oForm.Visible = True
                End If

            End If

        Catch ex As Exception
            ' Every error from the click branches ends here: its message goes to the status bar
            ' and the click is cancelled.
            SboApplication.SetStatusBarMessage(ex.Message, BoMessageTime.bmt_Short, True)
            BubbleEvent = False
        End Try

    End Sub

    ''' <summary>
    ''' Loads a form definition from an embedded XML stream, gives it a unique UID and opens it on
    ''' one record by running a find on a key field. The sItemUID parameter hides the class field of
    ''' the same name inside this function.
    ''' </summary>
    Private Function FormCreate_NC(SBO_Application As SAPbouiCOM.Application, FileStream As Stream,
                                         sDoc As String, ByRef FormCount As Integer, Optional sTitleKeyName As String = "", Optional sItemUID As String = "DocEntry") As SAPbouiCOM.Form

        Dim xDoc As New XmlDocument
        Dim FormID As String
        Dim xText As String
        Dim SBSRead As New StreamReader(FileStream)
        xText = SBSRead.ReadToEnd()
        SBSRead.Close()
        xDoc.LoadXml(xText)
        ' _FormCount is appended to the form UID so repeated opens do not clash; e.g. uid X with
        ' FormCount 3 becomes X_3, and FormCount returns to the caller as 4 because it is ByRef.
        FormID = xDoc.SelectSingleNode("Application/forms/action/form/@uid").InnerText & "_" & FormCount
        xDoc.SelectSingleNode("Application/forms/action/form/@uid").InnerText = FormID
        FormCount = FormCount + 1
        SBO_Application.LoadBatchActions(xDoc.InnerXml)
        Dim oForm As SAPbouiCOM.Form = SBO_Application.Forms.Item(FormID)
        ' Find mode, then the key written into the enabled key field, then item 1 clicked to run
        ' the find; the field is disabled again afterwards so the key cannot be changed on the
        ' opened record.
        oForm.Mode = BoFormMode.fm_FIND_MODE
        oForm.Items.Item(sItemUID).Enabled = True
        oForm.Items.Item(sItemUID).Specific.string = sDoc
        oForm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
        oForm.Items.Item(sItemUID).Enabled = False
        Return oForm
    End Function

    ''' <summary>
    ''' Runs after item 1 has finished. A successful add that leaves the form in add mode gets fresh
    ''' defaults from Set_FormData and a reminder to print the slip; a successful press in OK mode
    ''' enables menus 1281 and 1282 again.
    ''' </summary>
    Private Sub et_ITEM_PRESSED(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent)
        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.Item(FormUID)
        If pVal.BeforeAction = False Then
            If pVal.ItemUID = "1" And pVal.ActionSuccess = True And oForm.Mode = BoFormMode.fm_ADD_MODE Then
                Try
                    oForm.Freeze(True)
                    Set_FormData(oForm)

                    SboApplication.MessageBox("报工完毕，请打印小票,否则无法检验和计算工时！！！", 1, "Ok")
                Catch ex As Exception

                Finally
                    oForm.Freeze(False)
                End Try
            ElseIf pVal.ItemUID = "1" And pVal.ActionSuccess = True And oForm.Mode = BoFormMode.fm_OK_MODE Then
                oForm.EnableMenu("1281", True)
                oForm.EnableMenu("1282", True)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Creates and shows the form in the before phase of its menu. Superusers and users whose right
    ''' from Get_FormRight is "F" get every mode plus the add defaults; anyone else gets the form in
    ''' OK mode with restricted SupportedModes and no add defaults.
    ''' </summary>
    Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, ByVal docFormXml As String, ByVal bModule As Boolean)
        If pVal.BeforeAction = True Then

            Dim oForm As SAPbouiCOM.Form = FormCreate(SboApplication, [GetType].Assembly.GetManifestResourceStream(docFormXml), FormCount, sTitleKeyName)

            If Check_IsSuperUser(SboApplication.Company.UserName, Connection) = False Then
                If Get_FormRight("MPS_PRFB_SELDAREX", SboApplication.Company.UserName, Connection) = "F" Then

                    oForm.SupportedModes = BoAutoFormMode.afm_All
                    Set_FormData(oForm)
                Else
                    oForm.Mode = BoFormMode.fm_OK_MODE
                    ' 4 + 4 is assigned first and afm_Find is then added to it, so find stays
                    ' available next to the modes that value enables.
                    oForm.SupportedModes = 4 + 4
                    oForm.SupportedModes += SAPbouiCOM.BoAutoFormMode.afm_Find
                End If
            Else
                Set_FormData(oForm)
            End If
            oForm.Visible = True

        End If

    End Sub

    ''' <summary>
    ''' Prepares the header for a new report: ReportType A003, the current user and date through
    ''' Set_ItemValue, FrDate and ToDate set to today, SampEntry hidden until a matching order is
    ''' loaded, and focus on Barcode. Errors are swallowed, and Finally always releases the freeze.
    ''' </summary>
    Private Sub Set_FormData(oForm As SAPbouiCOM.Form)
        Try
            oForm.Freeze(True)
            oForm.ReportType = "A003"
            PublicFun.Set_ItemValue("DocUser", oForm, sSysUserName, "WL_XL")
            PublicFun.Set_ItemValue("DocDate", oForm, 0, "WL_XL")
            oForm.Items.Item("ToDate").Specific.String = Now.Date.ToString("yyyyMMdd")
            oForm.Items.Item("FrDate").Specific.String = Now.Date.ToString("yyyyMMdd")
            oForm.Items.Item("SampEntry").Visible = False
            oForm.Items.Item("Barcode").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
        Catch ex As Exception

        Finally
            oForm.Freeze(False)
        End Try
    End Sub

    ''' <summary>
    ''' Doubles every single quote so a value can sit inside a '...' SQL literal; e.g. a'b becomes
    ''' a''b. Numeric values in the queries are concatenated without it.
    ''' </summary>
    Private Function SqlText(ByVal sValue As Object) As String
        Return Replace(CStr(sValue), "'", "''")
    End Function

End Class
End Namespace
