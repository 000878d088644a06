' Manages an invoice application document: a header with a customer and a line matrix, where each
' line has a Select tick, quantity, price and total. ItemEvent keeps line totals and the sum of
' ticked lines up to date, and Copy opens a linked selection form. On App, ticked lines of a
' pending document add their amounts and quantities into matching delivery, return, A/R invoice
' and A/R credit memo lines, and the document is then saved with status R. Cancel saves status C
' instead. MenuEvent_FormCreate builds the form and applies user rights, and Set_FormData fills
' defaults. FormDataEvent locks or unlocks the form from the stored status after each data event.
Namespace RENVATEC
''' <summary>
''' Form handler built on BaseForm. SboApplication, Connection, FormCount and the two form-link
''' dictionaries come from there. Form_ModuleHas maps this form's UID to its open selection form,
''' and Module_FormModuleHas holds the reverse link.
''' </summary>
Public Class XS_VATI

    Inherits BaseForm

    ''' <summary>
    ''' Takes the DocNum of whichever form is active, not a form passed in. This relies on the
    ''' active form being this document when the layout key is requested.
    ''' </summary>
    Public Sub LayoutKeyInfo(ByRef BOInfo As SAPbouiCOM.LayoutKeyInfo, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.ActiveForm

        BOInfo.LayoutKey = Trim(oForm.Items.Item("DocNum").Specific.string)
    End Sub
    ''' <summary>
    ''' Handles only validate, click and choose-from-list events for this form. Any exception from
    ''' the branches is caught at the end and its full text is shown in the status bar, so a failing
    ''' step leaves the rest of that branch undone without reporting it through BubbleEvent.
    ''' </summary>
    Public Overrides Sub ItemEvent(FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.Item(FormUID)
        ' While a selection form opened from Copy is registered for this form, the event is
        ' cancelled and focus moves to that selection form. The handling below is skipped.
        If Form_ModuleHas.ContainsKey(pVal.FormUID) Then
            BubbleEvent = False
            SboApplication.Forms.Item(Form_ModuleHas(pVal.FormUID).ToString).Select()
            Exit Sub
        End If
        ' Holds the SQL text for the approval statements in the App branch.
        Try
            Dim sSql As String
            Select Case pVal.EventType

                Case SAPbouiCOM.BoEventTypes.et_VALIDATE '验证
                    If pVal.BeforeAction = False Then
                        ' After a line total is edited, the header TotalSum is rebuilt from
                        ' scratch rather than adjusted. Rows whose Select box is unticked add
                        ' nothing.
                        If pVal.ItemUID = "Mat1" And pVal.ColUID = "Total" And pVal.ItemChanged = True Then
                            Dim oMat As SAPbouiCOM.Matrix = oForm.Items.Item("Mat1").Specific
                            oForm.Freeze(True)
                            Try
                            ' Each Total cell string is converted to Double as it is added. For
                            ' example, ticked rows with totals 100 and 50 and an unticked row with
                            ' 30 give a TotalSum of 150. An empty or non-numeric cell in a ticked
                            ' row throws and lands in the outer Catch, while Finally still
                            ' unfreezes the form.
                            Dim All_Total As Double = 0
                            For i = 1 To oMat.RowCount
                                If oMat.Columns.Item("Select").Cells.Item(i).Specific.Checked = True Then
                                    All_Total = All_Total + oMat.Columns.Item("Total").Cells.Item(i).Specific.string
                                End If
                            Next
                            oForm.Items.Item("TotalSum").Specific.string = All_Total
                            Finally
                                oForm.Freeze(False)
                            End Try
                        End If
                    End If


                    ' The matrix is fetched for every validate event, before and after the action,
                    ' and not only for Mat1. So the form must always contain an item named Mat1.
                    Dim oMat_Mat1 As SAPbouiCOM.Matrix = oForm.Items.Item("Mat1").Specific
                    If pVal.BeforeAction = False Then
                        ' Quantity and Price edits recompute only the edited row's Total.
                        If pVal.ItemUID = "Mat1" And (pVal.ColUID = "Quantity" Or pVal.ColUID = "Price") And pVal.ItemChanged = True Then
                            ' Both cell strings are converted to numbers by the multiplication.
                            ' For example, Quantity "3" and Price "2.5" give a Total of 7.5.
                            ' TotalSum is not refreshed by this step itself.
                            oMat_Mat1.Columns.Item("Total").Cells.Item(pVal.Row).Specific.string = oMat_Mat1.Columns.Item("Quantity").Cells.Item(pVal.Row).Specific.string * oMat_Mat1.Columns.Item("Price").Cells.Item(pVal.Row).Specific.string
                        End If
                    End If

                Case SAPbouiCOM.BoEventTypes.et_CLICK '单击
                    If pVal.BeforeAction = True Then    '在事件发生之前
                        ' Runs before item 1 saves the form in add or update mode, so setting
                        ' BubbleEvent to False here stops the save.
                        If pVal.ItemUID = "1" And (oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Or oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE) Then
                            oForm.Freeze(True)
                            ' Error rows are removed from Mat1 before the empty check, so that
                            ' check sees only the rows that remain.
                            Call PublicClass.PublicFun.Menu_Del_MatErrRow("Mat1", "@SJ_VATI1", oForm, "U_ItemCode", "", "", "")
                            Dim oMat As SAPbouiCOM.Matrix = oForm.Items.Item("Mat1").Specific
                            ' A save is refused only when exactly one visible row is left and its
                            ' ItemCode is blank. The form is unfrozen before leaving because the
                            ' normal unfreeze further down is skipped.
                            If oMat.VisualRowCount = 1 And oMat.Columns.Item("ItemCode").Cells.Item(1).Specific.string = "" Then
                                SboApplication.SetStatusBarMessage("不允许添加空数据!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                oForm.Freeze(False)
                                Exit Sub
                            End If
                            oForm.Freeze(False)
                        End If
                    ElseIf pVal.BeforeAction = False Then
                        ' Copy needs a customer first, because the selection form is opened
                        ' already filtered to that CardCode.
                        If pVal.ItemUID = "Copy" Then
                            Dim sCode As String = Trim(oForm.Items.Item("CardCode").Specific.string)
                            If sCode = "" Then
                                SboApplication.SetStatusBarMessage("先选择客户代码!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            Else
                                ' oForm now refers to the new selection form, built from an
                                ' embedded form resource. From here on, this branch works on that
                                ' form and not on the document.
                                oForm = PublicClass.PublicFun.FormCreate(SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("RENVATEC.增值税票_选择.xml"), FormCount, "")
                                ' Links the two forms in both directions. While this entry exists,
                                ' every later item event on the document is cancelled and
                                ' redirected to the selection form.
                                Form_ModuleHas.Add(pVal.FormUID, oForm.UniqueID)
                                Module_FormModuleHas.Add(oForm.UniqueID, pVal.FormUID)
                                oForm.Items.Item("CardCode").Specific.String = sCode
                            End If
                        ElseIf pVal.ItemUID = "Mat1" And pVal.ColUID = "Select" Then
                            Dim oMat As SAPbouiCOM.Matrix = oForm.Items.Item("Mat1").Specific
                            oForm.Freeze(True)
                            Try
                            Dim All_Total As Double = 0
                            For i = 1 To oMat.RowCount
                                If oMat.Columns.Item("Select").Cells.Item(i).Specific.Checked = True Then
                                    All_Total = All_Total + oMat.Columns.Item("Total").Cells.Item(i).Specific.string
                                End If
                            Next
                            oForm.Items.Item("TotalSum").Specific.string = All_Total
                            Finally
                                oForm.Freeze(False)
                            End Try
                        ElseIf (pVal.ItemUID = "App") Then

                            ' Approval is allowed only in OK mode, meaning a saved document with
                            ' no pending edits. The SQL below reads the stored rows and not the
                            ' values on screen.
                            If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                                SboApplication.SetStatusBarMessage("请在确定模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                BubbleEvent = False
                                Exit Sub
                            End If
                            Dim obds As SAPbouiCOM.DBDataSource
                            ' U_Status is read from the header data source. R and C both block a
                            ' second approval, with their own messages.
                            obds = oForm.DataSources.DBDataSources.Item("@SJ_VATI")
                            If Trim(obds.GetValue("U_Status", 0)) = "R" Then
                                SboApplication.SetStatusBarMessage("申请单已批准,无法执行此操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                BubbleEvent = False
                                Exit Sub
                            End If
                            If Trim(obds.GetValue("U_Status", 0)) = "C" Then
                                SboApplication.SetStatusBarMessage("申请单已取消,无法执行此操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                BubbleEvent = False
                                Exit Sub
                            End If

                            oForm.Freeze(True)
                            Try
                            ' The document number goes into the SQL as a quoted literal, so single
                            ' quotes are doubled. For example, 12'3 becomes 12''3.
                            Dim sDocNum As String = Replace(CStr(oForm.Items.Item("DocNum").Specific.string), "'", "''")
                            ' Approval first stamps U_IsApply on delivery rows whose remaining
                            ' amount after this approval is zero. Rows are matched on a "DocEntry*LineNum" key, e.g.
                            ' "125*3". Header U_SQCS 'A' gives the first-application label and any
                            ' other value gives the second. RMB lines compare GTotal with
                            ' U_KPTotal, and other currencies compare GTotalFC.
                            sSql = "	update [DLN1] set U_IsApply = SQCS  " & ControlChars.Lf &
                                    "	from [DLN1] t1   " & ControlChars.Lf &
                                    "		Right join (select cast(t2.U_SalNum  as nvarchar(10)) + '*' + CAST(t2.U_SalLine  as nvarchar(10)) Doc,case when t1.U_SQCS = 'A' then '一次申请' else  '二次申请' end  SQCS, t2.U_Total  Total" & ControlChars.Lf &
                                    "					from [@SJ_VATI] t1 left join [@SJ_VATI1]  t2 on t1.DocEntry = t2.DocEntry  " & ControlChars.Lf &
                                    "					where t1.DocNum = '" & sDocNum & "' and t1.U_Status = 'P' and t2.U_Select = 'Y'  " & ControlChars.Lf &
                                    "					) t2   " & ControlChars.Lf &
                                    "		on cast(t1.DocEntry  as nvarchar(10)) + '*' + CAST(t1.LineNum  as nvarchar(10)) = t2.Doc  " & ControlChars.Lf &
                                    " where case when t1.Currency = 'RMB' then  t1.GTotal - Isnull(t1.U_KPTotal,0) else  t1.GTotalFC - Isnull(t1.U_KPTotal,0) end - t2.Total = 0 " & ControlChars.Lf
                            ' The four U_IsApply statements follow one pattern: the delivery,
                            ' return, A/R invoice and A/R credit memo line tables. Each table is
                            ' keyed through its own pair of line columns: U_SalNum/U_SalLine,
                            ' U_THDoc/U_SalLine, U_SBONum/U_SBOLine and U_DXDoc/U_SBOLine. Worked
                            ' case: GTotal 1000, prior U_KPTotal 600 and this Total 400 leave 0,
                            ' so the line is stamped. A Total of 300 leaves 100, so the line is
                            ' not stamped, although its U_KPTotal still grows.
                            Call PublicClass.PublicFun.Get_DataRow(sSql, Connection, "")

                            sSql = "	update [RDN1] set U_IsApply = SQCS  " & ControlChars.Lf &
                                  "	from [RDN1] t1   " & ControlChars.Lf &
                                  "		Right join (select cast(t2.U_THDoc as nvarchar(10)) + '*' + CAST(t2.U_SalLine  as nvarchar(10)) Doc,case when t1.U_SQCS = 'A' then '一次申请' else  '二次申请' end  SQCS, t2.U_Total  Total" & ControlChars.Lf &
                                  "					from [@SJ_VATI] t1 left join [@SJ_VATI1]  t2 on t1.DocEntry = t2.DocEntry  " & ControlChars.Lf &
                                  "					where t1.DocNum = '" & sDocNum & "' and t1.U_Status = 'P' and t2.U_Select = 'Y'  " & ControlChars.Lf &
                                  "					) t2   " & ControlChars.Lf &
                                  "		on cast(t1.DocEntry  as nvarchar(10)) + '*' + CAST(t1.LineNum  as nvarchar(10)) = t2.Doc  " & ControlChars.Lf &
                                  " where case when t1.Currency = 'RMB' then  t1.GTotal - Isnull(t1.U_KPTotal,0) else  t1.GTotalFC - Isnull(t1.U_KPTotal,0) end - t2.Total = 0 " & ControlChars.Lf
                            Call PublicClass.PublicFun.Get_DataRow(sSql, Connection, "")

                            sSql = "	update [INV1] set U_IsApply = SQCS  " & ControlChars.Lf &
                                  "	from [INV1] t1   " & ControlChars.Lf &
                                  "		Right join (select cast(t2.U_SBONum  as nvarchar(10)) + '*' + CAST(t2.U_SBOLine  as nvarchar(10)) Doc,case when t1.U_SQCS = 'A' then '一次申请' else  '二次申请' end  SQCS, t2.U_Total  Total" & ControlChars.Lf &
                                  "					from [@SJ_VATI] t1 left join [@SJ_VATI1]  t2 on t1.DocEntry = t2.DocEntry  " & ControlChars.Lf &
                                  "					where t1.DocNum = '" & sDocNum & "' and t1.U_Status = 'P' and t2.U_Select = 'Y'  " & ControlChars.Lf &
                                  "					) t2   " & ControlChars.Lf &
                                  "		on cast(t1.DocEntry  as nvarchar(10)) + '*' + CAST(t1.LineNum  as nvarchar(10)) = t2.Doc  " & ControlChars.Lf &
                                  " where case when t1.Currency = 'RMB' then  t1.GTotal - Isnull(t1.U_KPTotal,0) else  t1.GTotalFC - Isnull(t1.U_KPTotal,0) end - t2.Total = 0 " & ControlChars.Lf
                            Call PublicClass.PublicFun.Get_DataRow(sSql, Connection, "")

                            sSql = "	update [RIN1] set U_IsApply = SQCS  " & ControlChars.Lf &
                                  "	from [RIN1] t1   " & ControlChars.Lf &
                                  "		Right join (select cast(t2.U_DXDoc  as nvarchar(10)) + '*' + CAST(t2.U_SBOLine  as nvarchar(10)) Doc,case when t1.U_SQCS = 'A' then '一次申请' else  '二次申请' end  SQCS, t2.U_Total  Total" & ControlChars.Lf &
                                  "					from [@SJ_VATI] t1 left join [@SJ_VATI1]  t2 on t1.DocEntry = t2.DocEntry  " & ControlChars.Lf &
                                  "					where t1.DocNum = '" & sDocNum & "' and t1.U_Status = 'P' and t2.U_Select = 'Y'  " & ControlChars.Lf &
                                  "					) t2   " & ControlChars.Lf &
                                  "		on cast(t1.DocEntry  as nvarchar(10)) + '*' + CAST(t1.LineNum  as nvarchar(10)) = t2.Doc  " & ControlChars.Lf &
                                  " where case when t1.Currency = 'RMB' then  t1.GTotal - Isnull(t1.U_KPTotal,0) else  t1.GTotalFC - Isnull(t1.U_KPTotal,0) end - t2.Total = 0 " & ControlChars.Lf
                            Call PublicClass.PublicFun.Get_DataRow(sSql, Connection, "")

                            ' Sets the status on the form's data source only. Every statement here
                            ' filters on a stored U_Status of 'P', so they rely on the header
                            ' being saved only later, by the click on item 1.
                            Call PublicClass.PublicFun.Set_ItemValue_DBS("U_Status", oForm, "R", "@SJ_VATI", "WL_XL")

                            ' The U_IsApply statements above run before these U_KPTotal
                            ' increments. So their zero-remaining test subtracts this approval's
                            ' amount from U_KPTotal as it stood before the increments.
                            sSql = "	update [DLN1] set U_KPTotal =Isnull(U_KPTotal,0) + t2.Total  " & ControlChars.Lf &
                                    "	from [DLN1] t1   " & ControlChars.Lf &
                                    "		Right join (select cast(t2.U_SalNum  as nvarchar(10)) + '*' + CAST(t2.U_SalLine  as nvarchar(10)) Doc, t2.U_Total  Total " & ControlChars.Lf &
                                    "					from [@SJ_VATI] t1 left join [@SJ_VATI1]  t2 on t1.DocEntry = t2.DocEntry  " & ControlChars.Lf &
                                    "					where t1.DocNum = '" & sDocNum & "' and t1.U_Status = 'P' and t2.U_Select = 'Y'  " & ControlChars.Lf &
                                    "					) t2   " & ControlChars.Lf &
                                    "		on cast(t1.DocEntry  as nvarchar(10)) + '*' + CAST(t1.LineNum  as nvarchar(10)) = t2.Doc  " & ControlChars.Lf
                            ' U_KPTotal rises by each ticked line's U_Total. In the example above,
                            ' 600 becomes 1000. The same Doc key pattern as the U_IsApply step is
                            ' used for each table.
                            Call PublicClass.PublicFun.Get_DataRow(sSql, Connection, "")

                            sSql = "	update [RDN1] set U_KPTotal =Isnull(U_KPTotal,0) + t2.Total  " & ControlChars.Lf &
                                  "	from [RDN1] t1   " & ControlChars.Lf &
                                  "		Right join (select cast(t2.U_THDoc  as nvarchar(10)) + '*' + CAST(t2.U_SalLine  as nvarchar(10)) Doc, t2.U_Total  Total " & ControlChars.Lf &
                                  "					from [@SJ_VATI] t1 left join [@SJ_VATI1]  t2 on t1.DocEntry = t2.DocEntry  " & ControlChars.Lf &
                                  "					where t1.DocNum = '" & sDocNum & "' and t1.U_Status = 'P' and t2.U_Select = 'Y'  " & ControlChars.Lf &
                                  "					) t2   " & ControlChars.Lf &
                                  "		on cast(t1.DocEntry  as nvarchar(10)) + '*' + CAST(t1.LineNum  as nvarchar(10)) = t2.Doc  " & ControlChars.Lf
                            Call PublicClass.PublicFun.Get_DataRow(sSql, Connection, "")

                            sSql = "	update [INV1] set U_KPTotal =Isnull(U_KPTotal,0) + t2.Total  " & ControlChars.Lf &
                                  "	from [INV1] t1   " & ControlChars.Lf &
                                  "		Right join (select cast(t2.U_SBONum  as nvarchar(10)) + '*' + CAST(t2.U_SBOLine  as nvarchar(10)) Doc, t2.U_Total  Total " & ControlChars.Lf &
                                  "					from [@SJ_VATI] t1 left join [@SJ_VATI1]  t2 on t1.DocEntry = t2.DocEntry  " & ControlChars.Lf &
                                  "					where t1.DocNum = '" & sDocNum & "' and t1.U_Status = 'P' and t2.U_Select = 'Y'  " & ControlChars.Lf &
                                  "					) t2   " & ControlChars.Lf &
                                  "		on cast(t1.DocEntry  as nvarchar(10)) + '*' + CAST(t1.LineNum  as nvarchar(10)) = t2.Doc  " & ControlChars.Lf
                            Call PublicClass.PublicFun.Get_DataRow(sSql, Connection, "")

                            sSql = "	update [RIN1] set U_KPTotal =Isnull(U_KPTotal,0) + t2.Total  " & ControlChars.Lf &
                                 "	from [RIN1] t1   " & ControlChars.Lf &
                                 "		Right join (select cast(t2.U_DXDoc  as nvarchar(10)) + '*' + CAST(t2.U_SBOLine  as nvarchar(10)) Doc, t2.U_Total  Total " & ControlChars.Lf &
                                 "					from [@SJ_VATI] t1 left join [@SJ_VATI1]  t2 on t1.DocEntry = t2.DocEntry  " & ControlChars.Lf &
                                 "					where t1.DocNum = '" & sDocNum & "' and t1.U_Status = 'P' and t2.U_Select = 'Y'  " & ControlChars.Lf &
                                 "					) t2   " & ControlChars.Lf &
                                 "		on cast(t1.DocEntry  as nvarchar(10)) + '*' + CAST(t1.LineNum  as nvarchar(10)) = t2.Doc  " & ControlChars.Lf
                            Call PublicClass.PublicFun.Get_DataRow(sSql, Connection, "")

                            ' Adds each ticked line's U_Quantity to U_KPQty in the four line
                            ' tables, with a null count treated as 0. Only amounts, not
                            ' quantities, decide the U_IsApply stamp.
                            sSql = "	update [DLN1] set U_KPQty =Isnull(U_KPQty,0) + t2.Qty  " & ControlChars.Lf &
                                   "	from [DLN1] t1   " & ControlChars.Lf &
                                   "		Right join (select cast(t2.U_SalNum  as nvarchar(10)) + '*' + CAST(t2.U_SalLine  as nvarchar(10)) Doc, t2.U_Quantity  Qty " & ControlChars.Lf &
                                   "					from [@SJ_VATI] t1 left join [@SJ_VATI1]  t2 on t1.DocEntry = t2.DocEntry  " & ControlChars.Lf &
                                   "					where t1.DocNum = '" & sDocNum & "' and t1.U_Status = 'P' and t2.U_Select = 'Y'  " & ControlChars.Lf &
                                   "					) t2   " & ControlChars.Lf &
                                   "		on cast(t1.DocEntry  as nvarchar(10)) + '*' + CAST(t1.LineNum  as nvarchar(10)) = t2.Doc  " & ControlChars.Lf
                            Call PublicClass.PublicFun.Get_DataRow(sSql, Connection, "")

                            sSql = "	update [RDN1] set U_KPQty =Isnull(U_KPQty,0) + t2.Qty  " & ControlChars.Lf &
                               "	from [RDN1] t1   " & ControlChars.Lf &
                               "		Right join (select cast(t2.U_THDoc  as nvarchar(10)) + '*' + CAST(t2.U_SalLine  as nvarchar(10)) Doc, t2.U_Quantity  Qty " & ControlChars.Lf &
                               "					from [@SJ_VATI] t1 left join [@SJ_VATI1]  t2 on t1.DocEntry = t2.DocEntry  " & ControlChars.Lf &
                               "					where t1.DocNum = '" & sDocNum & "' and t1.U_Status = 'P' and t2.U_Select = 'Y'  " & ControlChars.Lf &
                               "					) t2   " & ControlChars.Lf &
                               "		on cast(t1.DocEntry  as nvarchar(10)) + '*' + CAST(t1.LineNum  as nvarchar(10)) = t2.Doc  " & ControlChars.Lf
                            Call PublicClass.PublicFun.Get_DataRow(sSql, Connection, "")

                            sSql = "	update [INV1] set U_KPQty =Isnull(U_KPQty,0) + t2.Qty  " & ControlChars.Lf &
                                  "	from [INV1] t1   " & ControlChars.Lf &
                                  "		Right join (select cast(t2.U_SBONum  as nvarchar(10)) + '*' + CAST(t2.U_SBOLine  as nvarchar(10)) Doc, t2.U_Quantity  Qty " & ControlChars.Lf &
                                  "					from [@SJ_VATI] t1 left join [@SJ_VATI1]  t2 on t1.DocEntry = t2.DocEntry  " & ControlChars.Lf &
                                  "					where t1.DocNum = '" & sDocNum & "' and t1.U_Status = 'P' and t2.U_Select = 'Y'  " & ControlChars.Lf &
                                  "					) t2   " & ControlChars.Lf &
                                  "		on cast(t1.DocEntry  as nvarchar(10)) + '*' + CAST(t1.LineNum  as nvarchar(10)) = t2.Doc  " & ControlChars.Lf
                            Call PublicClass.PublicFun.Get_DataRow(sSql, Connection, "")

                            sSql = "	update [RIN1] set U_KPQty =Isnull(U_KPQty,0) + t2.Qty  " & ControlChars.Lf &
                                 "	from [RIN1] t1   " & ControlChars.Lf &
                                 "		Right join (select cast(t2.U_DXDoc  as nvarchar(10)) + '*' + CAST(t2.U_SBOLine  as nvarchar(10)) Doc, t2.U_Quantity  Qty " & ControlChars.Lf &
                                 "					from [@SJ_VATI] t1 left join [@SJ_VATI1]  t2 on t1.DocEntry = t2.DocEntry  " & ControlChars.Lf &
                                 "					where t1.DocNum = '" & sDocNum & "' and t1.U_Status = 'P' and t2.U_Select = 'Y'  " & ControlChars.Lf &
                                 "					) t2   " & ControlChars.Lf &
                                 "		on cast(t1.DocEntry  as nvarchar(10)) + '*' + CAST(t1.LineNum  as nvarchar(10)) = t2.Doc  " & ControlChars.Lf
                            Call PublicClass.PublicFun.Get_DataRow(sSql, Connection, "")

                            ' WL_XL is clicked before the mode change and the save, the same order
                            ' Cancel uses.
                            oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            ' Forcing update mode lets the following click on item 1 save the
                            ' status change, because the form was in OK mode when App was pressed.
                            oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                            oForm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            ' After a successful approval the form is locked and all three action
                            ' buttons are hidden. This matches what FormDataEvent does for a
                            ' document whose status is R.
                            oForm.Items.Item("CardCode").Enabled = False
                            oForm.Items.Item("CardName").Enabled = False
                            oForm.Items.Item("Mat1").Enabled = False
                            oForm.Items.Item("App").Visible = False
                            oForm.Items.Item("Cancel").Visible = False
                            oForm.Items.Item("Copy").Visible = False
                            Finally
                                oForm.Freeze(False)
                            End Try
                            ' The message box is shown outside the Try, after the form is
                            ' unfrozen. An exception in any step above skips it and goes to the
                            ' outer Catch.
                            SboApplication.MessageBox("申请完毕!", 1, "确认", "", "")
                        ElseIf (pVal.ItemUID = "Cancel") Then
                            ' Cancel sets status C and saves in the same way as App, but it does
                            ' not check the form mode or the current status. It also leaves the
                            ' four line tables untouched.
                            oForm.Freeze(True)
                            Call PublicClass.PublicFun.Set_ItemValue_DBS("U_Status", oForm, "C", "@SJ_VATI", "WL_XL")
                            oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                            oForm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            oForm.Items.Item("CardCode").Enabled = False
                            oForm.Items.Item("CardName").Enabled = False
                            oForm.Items.Item("Mat1").Enabled = False
                            oForm.Items.Item("App").Visible = False
                            oForm.Items.Item("Cancel").Visible = False
                            oForm.Items.Item("Copy").Visible = False
                            oForm.Freeze(False)
                        End If
                    End If

                ' Copies values from the choose-from-list selection into the triggering field. It
                ' runs only after the user has picked a row.
                Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST '选择列表事件
                    If pVal.BeforeAction = False Then
                        If pVal.ItemUID = "CardCode" Then
                            ' Each field has its own Try, so if one value cannot be fetched or
                            ' written, the next field is still filled. Failures are ignored
                            ' silently.
                            Try
                                oForm.Items.Item("CardCode").Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CardCode", 0)
                            Catch ex As Exception

                            End Try
                            Try
                                oForm.Items.Item("CardName").Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CardName", 0)
                            Catch ex As Exception

                            End Try
                        ElseIf pVal.ItemUID = "Mat1" And pVal.ColUID = "ItemCode" Then
                            ' In the matrix, the chosen item's code and description go into the
                            ' row that raised the event, pVal.Row.
                            Dim oMatr As SAPbouiCOM.Matrix = oForm.Items.Item("Mat1").Specific
                            Try
                                oMatr.Columns.Item("ItemCode").Cells.Item(pVal.Row).Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "ItemCode", 0)
                            Catch ex As Exception

                            End Try
                            Try
                                oMatr.Columns.Item("Dscription").Cells.Item(pVal.Row).Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Dscription", 0)
                            Catch ex As Exception

                            End Try

                        End If
                    End If

            End Select
        Catch ex As Exception
            ' Shows the complete exception text, stack included, for a medium period and as an
            ' error.
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' Works on the active form rather than a form passed in, so it assumes this document is the
    ''' active form when the menu fires.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.ActiveForm
        Try

            ' After menu 1282 has run, the form is filled with defaults and unlocked. Copy is
            ' shown and App stays hidden, so lines can be pulled in but not yet approved.
            If pVal.MenuUID = "1282" And pVal.BeforeAction = False Then
                oForm.Freeze(True)
                Call Set_FormData(oForm)
                Call App_ItemStatus(True, oForm)
                oForm.Items.Item("Copy").Visible = True
                oForm.Items.Item("App").Visible = False
                oForm.Freeze(False)
            ElseIf pVal.MenuUID = "1292" And pVal.BeforeAction = False Then
                oForm = SboApplication.Forms.ActiveForm
                Call PublicClass.PublicFun.Menu_Add_MatrixRow("@SJ_VATI1", "Mat1", oForm, "ItemCode", "")
            End If
        Catch ex As Exception
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub
    ''' <summary>
    ''' Acts only before the menu action. It builds the form from the embedded resource named by
    ''' docFormXml and gives it the next FormCount.
    ''' </summary>
    Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, ByVal docFormXml As String, bModule As Boolean)
        Dim oXMLDoc_Form As New Xml.XmlDocument
        Dim oForm As SAPbouiCOM.Form

        If pVal.BeforeAction = True Then
            oForm = PublicClass.PublicFun.FormCreate(SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(docFormXml), FormCount, "")
            ' Superusers skip the rights check and keep the modes the form was built with.
            If Not PublicClass.PublicFun.Check_IsSuperUser(SboApplication.Company.UserName, Connection) Then
                ' A right of "F" allows every mode. Any other value opens the form in OK mode with
                ' view-only support, so the user can browse but not add or change.
                If PublicClass.PublicFun.Get_FormRight("XS_VATI", SboApplication.Company.UserName, Connection) = "F" Then
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_All
                Else
                    oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_View
                End If
            End If
            ' Defaults are written even in the view-only case, before the form is shown.
            Call Set_FormData(oForm)

            ' The report type is set before the form becomes visible, together with the layout key
            ' from LayoutKeyInfo.
            oForm.ReportType = "A100"
            oForm.Visible = True
        End If
    End Sub

    Private Sub Set_FormData(oForm As SAPbouiCOM.Form)
        ' The date is obtained through the database connection, not from the local clock.
        Dim NowDate As String = PublicClass.PublicFun.Get_NowDate(Connection)
        Dim NowUserName As String = SboApplication.Company.UserName
        Dim omtx As SAPbouiCOM.Matrix = oForm.Items.Item("Mat1").Specific
        oForm.Freeze(True)
        Call PublicClass.PublicFun.Set_ItemValue_DBS("U_DocDate", oForm, NowDate, "@SJ_VATI", "WL_XL")
        Call PublicClass.PublicFun.Set_ItemValue_DBS("U_User", oForm, NowUserName, "@SJ_VATI", "WL_XL")
        Call PublicClass.PublicFun.Menu_Add_MatrixRest("@SJ_VATI1", "Mat1", oForm)
        ' App stays hidden until FormDataEvent shows it for a stored document whose status is
        ' neither R nor C.
        oForm.Items.Item("App").Visible = False
        omtx.AutoResizeColumns()
        oForm.Freeze(False)
    End Sub

    ''' <summary>
    ''' Runs after every form data event, whatever its type. It sets locks and buttons from the
    ''' Status combo's selected value.
    ''' </summary>
    Public Sub FormDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean)
        If BusinessObjectInfo.BeforeAction = False Then
            Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.Item(BusinessObjectInfo.FormUID)

            ' R and C are final states. Header and matrix are locked and App, Cancel and Copy are
            ' hidden, so neither approval nor copying can run again.
            If oForm.Items.Item("Status").Specific.selected.value = "R" Or oForm.Items.Item("Status").Specific.selected.value = "C" Then
                Call App_ItemStatus(False, oForm)
                oForm.Items.Item("App").Visible = False
                oForm.Items.Item("Cancel").Visible = False
                oForm.Items.Item("Copy").Visible = False
            Else
                Call App_ItemStatus(True, oForm)
                oForm.Items.Item("App").Visible = True
                oForm.Items.Item("Cancel").Visible = True
                oForm.Items.Item("Copy").Visible = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Enables or disables CardCode, CardName and Mat1 together, so header and lines are always
    ''' either editable or locked as a group.
    ''' </summary>
    Private Sub App_ItemStatus(bBoolean As Boolean, oForm As SAPbouiCOM.Form)
        oForm.Freeze(True)
        oForm.Items.Item("CardCode").Enabled = bBoolean
        oForm.Items.Item("CardName").Enabled = bBoolean
        oForm.Items.Item("Mat1").Enabled = bBoolean
        oForm.Freeze(False)
    End Sub

End Class
End Namespace
