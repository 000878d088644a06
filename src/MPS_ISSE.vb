' Runs a material-issue form in the SAP Business One UI. A query button reads the day's planned
' raw-material totals into matrix Mat1 and the matching open production-order component lines into
' Mat2, and the user then fills in used and returned quantities for each row. ItemEvent handles
' clicks, cell validation, resizing and arrow-key navigation. FormDataEvent enables the matrices
' by document status after a record loads, and MenuEvent reacts to menu commands and compacts
' blank rows. MenuEvent_FormCreate builds the form from an embedded XML resource and calls
' Set_FormData to set it up when the user's rights allow. Every value spliced into the SQL strings
' first passes through SqlText.
Imports System.Xml
Imports SAPbouiCOM
Imports PublicClass.PublicFun


Namespace MMS
Public Class MPS_ISSE
    Inherits BaseForm
    Private sTable As String = "@SJ_MMSPRCV1"
    Private sCol As String = "U_FrSGDoc"

    ''' <summary>
    ''' Single entry point for UI events on this form, branching first on event type and then on
    ''' item UID and BeforeAction. Any exception not caught by an inner block ends in the outer
    ''' Catch, which shows the exception text in the status bar.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        Dim oMatrix As SAPbouiCOM.Matrix
        Dim dtResult As DataRow()
        Dim sSQL As String = ""
        oForm = SboApplication.Forms.Item(FormUID)
        ' When this form UID is a key in Form_ModuleHas, the event is blocked and the form mapped
        ' to it is brought to the front. Execution still continues into the handlers below.
        If Form_ModuleHas.ContainsKey(pVal.FormUID) Then
            BubbleEvent = False
            SboApplication.Forms.Item(Form_ModuleHas.Item(pVal.FormUID).ToString).Select()
        End If
        Try
            If pVal.EventType = BoEventTypes.et_CLICK Then
                ' Query runs after the click has been processed. It fills Mat1 first and Mat2
                ' second, and it returns early if either result set is empty.
                If pVal.ItemUID = "Query" And pVal.BeforeAction = False Then
                    Dim sEffQtySql As String = ""
                    Dim s_getPro As String = ""
                    Dim s_getKit As String = ""
                    Dim dtPro As DataRow()
                    Dim dtEffQty As DataRow()
                    Dim sWhere As String = ""

                    oMatrix = oForm.Items.Item("Mat1").Specific
                    Dim dsHeader1 As SAPbouiCOM.DBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_MMSISSE1")
                    ' Queries may only fill a new document, so the button does nothing outside Add
                    ' mode.
                    If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                        SboApplication.SetStatusBarMessage("请在添加模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        BubbleEvent = False
                        Exit Sub
                    End If
                    If CStr(oForm.Items.Item("PostDate").Specific.String) = "" Then
                        SboApplication.SetStatusBarMessage("请录入需要原料领料的生产日期!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        BubbleEvent = False
                        Exit Sub
                    End If

                    '查询仓库
                    If Trim(SboApplication.Company.DatabaseName) <> "GALMETOR" Then
                        ' The warehouse filter on @SJ_INVC2 is applied for every company database
                        ' except one specific name. That database gets totals across all
                        ' warehouses.
                        sWhere = " and t1.U_FWarehouse = '" & SqlText(oForm.Items.Item("Workshop").Specific.selected.value) & "' "
                    End If

                    ' Sums U_PlanQty per item code over lines whose header has the entered posting
                    ' date, workshop and BanDo value, whose header status is not 'C', and whose
                    ' linked OWOR order is not closed. The result gives one row per item, ordered
                    ' by item code.
                    s_getPro = "SELECT	t1.U_ItemCode, t1.U_ItemName,     " & vbCrLf & _
                               "		Sum(ISNULL(t1.U_PlanQty,0)) U_PlanQty      " & vbCrLf & _
                               "FROM [@SJ_INVC2] t1 left join   [@SJ_INVC] t2 on t1.DocEntry = t2.DocEntry left join OWOR t3 on t1.U_OWORNO = t3.DocEntry   " & vbCrLf & _
                               " where t2.U_PostDate = '" & SqlText(CType(oForm.Items.Item("PostDate").Specific, SAPbouiCOM.EditText).String) & "'  " & vbCrLf & _
                               " " & sWhere & "" & vbCrLf & _
                               " and T2.U_Status <> 'C' and ISNULL(t1.U_ItemCode,'') <> '' " & _
                               " and t3.Status <> 'C' " & _
                               " AND T2.U_WorkShop = '" & SqlText(Trim(CStr(oForm.Items.Item("Worksp").Specific.String))) & "' and t2.U_BanDo = '" & SqlText(oForm.Items.Item("BanDo").Specific.selected.value) & "' " & vbCrLf & _
                               " group by t1.U_ItemCode , t1.U_ItemName  order by t1.U_ItemCode  "
                    dtPro = PublicClass.PublicFun.Get_DataRow(s_getPro, Connection, "")
                    ' The data source is cleared before inserting, so repeated queries replace the
                    ' rows instead of adding to them.
                    dsHeader1.Clear()
                    If dtPro.Length > 0 Then
                        For i = 0 To dtPro.Length - 1
                            dsHeader1.InsertRecord(i)
                            dsHeader1.SetValue("U_ItemCode", i, Trim(dtPro(i).Item("U_ItemCode")))
                            dsHeader1.SetValue("U_ItemName", i, Trim(dtPro(i).Item("U_ItemName")))
                            ' Passing the value through CDbl normalizes the summed quantity before
                            ' it is stored back as text.
                            dsHeader1.SetValue("U_PlanQty", i, CStr(CDbl(dtPro(i).Item("U_PlanQty"))))
                            ' Each row takes the warehouse that Get_WarehouseCode returns for "D".
                            ' The same code is used below to read stock levels.
                            dsHeader1.SetValue("U_Warehouse", i, Get_WarehouseCode("D", ""))
                            Try
                                ' Available quantity is OnHand + OnOrder - IsCommited for this
                                ' item in that warehouse. For example, 100 on hand, 20 on order
                                ' and 30 committed gives 90.
                                sEffQtySql = " SELECT ISNULL(OnHand,0)+ISNULL(OnOrder,0)-ISNULL(IsCommited,0) " & vbCrLf & _
                                          " FROM  OITW  " & vbCrLf & _
                                          " WHERE ItemCode = '" & SqlText(Trim(dtPro(i).Item("U_ItemCode"))) & "' AND WhsCode = '" & SqlText(Trim(Get_WarehouseCode("D", ""))) & "' "
                                ' Any failure while reading or writing the available quantity is
                                ' swallowed. The row keeps a blank U_EffQty, and the loop moves on
                                ' to the next item.
                                dtEffQty = PublicClass.PublicFun.Get_DataRow(sEffQtySql, Connection, "")
                                If dtEffQty.Length > 0 Then
                                    Try
                                        dsHeader1.SetValue("U_EffQty", i, Trim(dtEffQty(0)(0)))
                                    Catch ex As Exception
                                    End Try
                                End If
                            Catch ex As Exception
                            End Try
                        Next
                    Else
                        ' Reloading from the cleared source empties the matrix, so stale rows do
                        ' not stay on screen before the early exit.
                        oMatrix.LoadFromDataSource()
                        SboApplication.SetStatusBarMessage("未找到当前日期+车间的生产领料记录!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        BubbleEvent = False
                        Exit Sub

                    End If
                    oMatrix.LoadFromDataSource()

                    Dim oMatrix2 As SAPbouiCOM.Matrix
                    oMatrix2 = oForm.Items.Item("Mat2").Specific
                    Dim dsHeader2 As SAPbouiCOM.DBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_MMSISSE2")
                    ' Selects WOR1 component lines of the production orders linked from @SJ_INVC1
                    ' lines. It uses the same date, workshop, BanDo and open-status filters,
                    ' requires the component warehouse to equal the selected Workshop, and keeps
                    ' only item codes that also appear among the planned items. The finished
                    ' item's name becomes the cost-object column, and the default warehouse code
                    ' is returned as a constant column.
                    s_getKit = "select t6.ItemName 成本对象, t3.DocEntry,t3.LineNum,t3.ItemCode,t4.ItemName,'" & SqlText(Get_WarehouseCode("D", "")) & "' Warehouse  " & vbCrLf & _
                               "from [@SJ_INVC1] t1 left join   [@SJ_INVC] t2 on t1.DocEntry = t2.DocEntry   " & vbCrLf & _
                               "	left join WOR1 t3 on t1.U_OWORNO = t3.DocEntry  " & vbCrLf & _
                               "	left join OITM t4 on t3.ItemCode = t4.ItemCode  " & vbCrLf & _
                               "	left join OWOR t5 on t3.DocEntry = t5.DocEntry  " & vbCrLf & _
                               "	left join OITM t6 on t5.ItemCode = t6.ItemCode  left join OWOR t7 on t1.U_OWORNO = t7.DocEntry   " & vbCrLf & _
                               "where t2.U_PostDate ='" & SqlText(CType(oForm.Items.Item("PostDate").Specific, SAPbouiCOM.EditText).String) & "'    " & vbCrLf & _
                                 "and t3.warehouse = '" & SqlText(oForm.Items.Item("Workshop").Specific.selected.value) & "'   " & vbCrLf & _
                               "and T2.U_Status <> 'C' and ISNULL(t3.ItemCode,'') <> '' AND T2.U_WorkShop = '" & SqlText(Trim(CStr(oForm.Items.Item("Worksp").Specific.String))) & "' and t2.U_BanDo = '" & SqlText(oForm.Items.Item("BanDo").Specific.selected.value) & "'   " & vbCrLf & _
                               "and t3.ItemCode in (select t1.U_ItemCode       " & vbCrLf & _
                               "	from [@SJ_INVC2] t1 left join   [@SJ_INVC] t2 on t1.DocEntry = t2.DocEntry   " & vbCrLf & _
                               "	where t2.U_PostDate = '" & SqlText(CType(oForm.Items.Item("PostDate").Specific, SAPbouiCOM.EditText).String) & "'    " & vbCrLf & _
                               "	and t1.U_FWarehouse = '" & SqlText(oForm.Items.Item("Workshop").Specific.selected.value) & "'   " & vbCrLf & _
                               "	and T2.U_Status <> 'C'   and t7.Status <> 'C'  and ISNULL(t1.U_ItemCode,'') <> '' AND T2.U_WorkShop = '" & SqlText(Trim(CStr(oForm.Items.Item("Worksp").Specific.String))) & "' and t2.U_BanDo = '" & SqlText(oForm.Items.Item("BanDo").Specific.selected.value) & "'  " & vbCrLf & _
                               "	group by t1.U_ItemCode,t1.U_ItemName)  order by t3.ItemCode "

                    dtResult = PublicClass.PublicFun.Get_DataRow(s_getKit, Connection, "")
                    ' Cleared for the same reason as dsHeader1, so each query fully replaces Mat2.
                    dsHeader2.Clear()
                    If dtResult.Length > 0 Then
                        For j = 0 To dtResult.Length - 1
                            dsHeader2.InsertRecord(j)
                            ' DocEntry and LineNum identify the exact WOR1 line each Mat2 row came
                            ' from.
                            dsHeader2.SetValue("U_DocEntry", j, Trim(dtResult(j).Item("DocEntry")))
                            dsHeader2.SetValue("U_DocName", j, Trim(dtResult(j).Item("成本对象")))
                            dsHeader2.SetValue("U_LineNum", j, Trim(dtResult(j).Item("LineNum")))
                            dsHeader2.SetValue("U_ItemCode", j, Trim(dtResult(j).Item("ItemCode")))
                            dsHeader2.SetValue("U_ItemName", j, Trim(dtResult(j).Item("ItemName")))
                            dsHeader2.SetValue("U_WhsCode", j, Trim(dtResult(j).Item("Warehouse")))
                        Next
                    Else
                        ' Mat1 has already been filled at this point. Only Mat2 is emptied before
                        ' the message.
                        oMatrix2.LoadFromDataSource()
                        SboApplication.SetStatusBarMessage("当前未找到对应的未清生产订单数据!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        BubbleEvent = False
                        Exit Sub
                    End If
                    oMatrix2.LoadFromDataSource()
                ElseIf pVal.BeforeAction = False And pVal.ItemUID = "F1" Then
                    ' F1 and F2 switch between the two panes of the form.
                    oForm.PaneLevel = 1
                ElseIf pVal.BeforeAction = False And pVal.ItemUID = "F2" Then
                    oForm.PaneLevel = 2
                ElseIf pVal.BeforeAction = False And pVal.ItemUID = "Cancel" Then
                    Dim dtData As DataRow()
                    ' Cancelling applies only to a saved document shown unchanged, which is OK
                    ' mode.
                    If oForm.Mode <> BoFormMode.fm_OK_MODE Then
                        SboApplication.SetStatusBarMessage("请在确定模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        BubbleEvent = False
                        Exit Sub
                    End If
                    ' First check uses the Status combo on screen: 'Y' means the document is
                    ' registered in the merged-issue module, and 'C' means it is already
                    ' cancelled.
                    If Trim(CStr(oForm.Items.Item("Status").Specific.selected.value)) = "Y" Then
                        SboApplication.SetStatusBarMessage("该单据已在合并发料模块登记，不允许取消！ ", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        BubbleEvent = False
                        Exit Sub
                    End If
                    If Trim(CStr(oForm.Items.Item("Status").Specific.selected.value)) = "C" Then
                        SboApplication.SetStatusBarMessage("该单据已经取消，不允许重复操作！ ", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        BubbleEvent = False
                        Exit Sub
                    End If
                    ' The same two checks are repeated against the database by DocNum. This
                    ' catches a status that changed after the form was loaded.
                    sSQL = "select DocNum from  [@SJ_MMSISSE] where " & _
                                                "  DocNum = '" & SqlText(Trim(oForm.Items.Item("DocNum").Specific.string)) & "' " & _
                                                " AND  U_Status = N'Y' "
                    dtData = PublicClass.PublicFun.Get_DataRow(sSQL, Connection, "")
                    If dtData.Length > 0 Then
                        SboApplication.SetStatusBarMessage("该单据已在合并发料模块登记，不允许取消！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        BubbleEvent = False
                        Exit Sub
                    End If
                    sSQL = "select DocNum from  [@SJ_MMSISSE] where " & _
                                                "  DocNum = '" & SqlText(Trim(oForm.Items.Item("DocNum").Specific.string)) & "' " & _
                                                " AND  U_Status = N'C' "
                    dtData = PublicClass.PublicFun.Get_DataRow(sSQL, Connection, "")
                    If dtData.Length > 0 Then
                        SboApplication.SetStatusBarMessage("该单据已经取消，不允许重复操作！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        BubbleEvent = False
                        Exit Sub
                    End If
                    ' The status change cannot be reversed, so the user must confirm. Declining
                    ' blocks the event.
                    If PublicClass.PublicFun.Set_MsgBox(SboApplication, SBOLanguage, "当前操作完成后不能返回，确认要取消当前原料登记?", "Do you want to Create delivery?", "是", "否", "Yes", "No") = True Then
                    Else
                        BubbleEvent = False
                        Exit Sub
                    End If
                    Try
                        oForm.Freeze(True)
                        ' Cancelling only sets U_Status to 'C' on the header row, identified by
                        ' DocEntry. No line data is changed.
                        sSQL = "UPDATE [@SJ_MMSISSE] SET U_Status = N'C' WHERE DocEntry = '" & SqlText(Trim(CType(oForm.Items.Item("DocEntry").Specific, EditText).String)) & "'"
                        PublicClass.PublicFun.RecordSet(sSQL, Connection, "")

                        Dim sItem As String = Trim(oForm.Items.Item("DocNum").Specific.String)
                        ' The form is switched to Find mode, the DocNum is restored and item "1"
                        ' is clicked. This re-reads the document so the screen shows the new
                        ' status.
                        oForm.Mode = BoFormMode.fm_FIND_MODE
                        oForm.Items.Item("DocNum").Enabled = True
                        oForm.Items.Item("DocNum").Specific.String = sItem
                        oForm.Items.Item("1").Click(BoCellClickType.ct_Regular)
                    Catch ex As Exception
                        SboApplication.SetStatusBarMessage("取消失败，请检查单据状态后重复此操作！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        BubbleEvent = False
                        Exit Sub
                    Finally
                        ' The Finally block unfreezes the form even when the update or the reload
                        ' fails.
                        oForm.Freeze(False)
                    End Try
                    SboApplication.SetStatusBarMessage("单据 取消成功！", SAPbouiCOM.BoMessageTime.bmt_Short, False)

                ElseIf pVal.BeforeAction = True And pVal.ItemUID = "1" Then
                    oMatrix = oForm.Items.Item("Mat1").Specific
                    Dim dsHeader As SAPbouiCOM.DBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_MMSISSE")
                    Dim dsHeader1 As SAPbouiCOM.DBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_MMSISSE1")
                    ' Validation before item "1" runs for new documents and for edits whose stored
                    ' status is not 'Y'. Edits of 'Y' documents are refused in the ElseIf below.
                    If oForm.Mode = BoFormMode.fm_ADD_MODE Or (oForm.Mode = BoFormMode.fm_UPDATE_MODE And Trim(dsHeader.GetValue("U_Status", 0)) <> "Y") Then
                        If Trim(CStr(oForm.Items.Item("PostDate").Specific.String)) = "" Then
                            SboApplication.SetStatusBarMessage("订单日期不能为空!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        End If
                        ' Converting PostDate text to DateTime happens here. Text that cannot be
                        ' parsed throws into the outer Catch.
                        Dim sDate As String = CType(oForm.Items.Item("PostDate").Specific.String, DateTime).ToString("yyyyMMdd")
                        ' Flushing first makes the data source match what the user typed in the
                        ' matrix.
                        oMatrix.FlushToDataSource()
                        For i = 1 To oMatrix.VisualRowCount
                            If Trim(oMatrix.Columns.Item("ItemCode").Cells.Item(i).Specific.String) <> "" Then
                                ' Blank cells count as 0, and each quantity is rounded to 2
                                ' decimals before the comparison.
                                Dim dActUseQty As Double = Math.Round(CDbl(IIf(Trim(oMatrix.Columns.Item("ActUseQty").Cells.Item(i).Specific.String) = "", 0, oMatrix.Columns.Item("ActUseQty").Cells.Item(i).Specific.String)), 2)
                                Dim dReturnQty As Double = Math.Round(CDbl(IIf(Trim(oMatrix.Columns.Item("ReturnQty").Cells.Item(i).Specific.String) = "", 0, oMatrix.Columns.Item("ReturnQty").Cells.Item(i).Specific.String)), 2)
                                Dim dIssuedQty As Double = Math.Round(CDbl(IIf(Trim(oMatrix.Columns.Item("IssuedQty").Cells.Item(i).Specific.String) = "", 0, oMatrix.Columns.Item("IssuedQty").Cells.Item(i).Specific.String)), 2)
                                ' A row passes only when used equals returned plus issued. For
                                ' example, ActUseQty 10, ReturnQty 2.5 and IssuedQty 7.5 passes,
                                ' but IssuedQty 7 gives 9.5 and blocks the save at the first bad
                                ' row.
                                If Math.Round(dActUseQty, 4) <> Math.Round(dReturnQty + dIssuedQty, 4) Then
                                    SboApplication.SetStatusBarMessage("物料- [" & Trim(oMatrix.Columns.Item("ItemCode").Cells.Item(i).Specific.String) & "]，实际发料 <> 实际领用 - 实际退料，请检查!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                    BubbleEvent = False
                                    Exit Sub
                                End If
                            End If
                        Next
                        ' A matrix with no rows at all cannot be saved.
                        If oMatrix.RowCount = 0 Then
                            SboApplication.SetStatusBarMessage("不允许添加空数据!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        ElseIf oMatrix.RowCount > 0 Then
                            Dim insql As String = ""
                            Dim istr As String = ""
                            For i = 1 To oMatrix.RowCount
                            Next
                        End If
                    ElseIf oForm.Mode = BoFormMode.fm_UPDATE_MODE And Trim(dsHeader.GetValue("U_Status", 0)) = "Y" Then
                        ' Documents with stored status 'Y' are already referenced by an issue and
                        ' cannot be changed.
                        SboApplication.SetStatusBarMessage("单据已经发料引用，不允许执行此操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        BubbleEvent = False
                        Exit Sub
                    End If
                End If
            ElseIf pVal.EventType = BoEventTypes.et_VALIDATE Then
                ' After a used or returned quantity changes in Mat1, IssuedQty is recalculated.
                ' This keeps the row consistent with the check made on save.
                If pVal.BeforeAction = False And pVal.ItemUID = "Mat1" And (pVal.ColUID = "ActUseQty" Or pVal.ColUID = "ReturnQty") Then
                    If pVal.ItemChanged Then
                        oMatrix = oForm.Items.Item("Mat1").Specific
                        ' Issued = used - returned, with blanks as 0, rounded to 4 decimals. For
                        ' example, 10 - 2.5 gives 7.5.
                        Dim ActUseQty As Double = Math.Round(CDbl(IIf(Trim(oMatrix.Columns.Item("ActUseQty").Cells.Item(pVal.Row).Specific.string) = "", 0, oMatrix.Columns.Item("ActUseQty").Cells.Item(pVal.Row).Specific.string)) - CDbl(IIf(Trim(oMatrix.Columns.Item("ReturnQty").Cells.Item(pVal.Row).Specific.string) = "", 0, oMatrix.Columns.Item("ReturnQty").Cells.Item(pVal.Row).Specific.string)), 4)
                        oMatrix.Columns.Item("IssuedQty").Cells.Item(pVal.Row).Specific.string = ActUseQty
                        If pVal.ColUID = "ActUseQty" Then
                            ' Focus moves to the next column, so entering used quantity leads to
                            ' returned quantity and then to issued quantity.
                            oMatrix.Columns.Item("ReturnQty").Cells.Item(pVal.Row).Click(BoCellClickType.ct_Regular, 0)
                        ElseIf pVal.ColUID = "ReturnQty" Then
                            oMatrix.Columns.Item("IssuedQty").Cells.Item(pVal.Row).Click(BoCellClickType.ct_Regular, 0)
                        End If
                    End If
                End If

                If pVal.BeforeAction = False And pVal.ItemUID = "Mat2" And (pVal.ColUID = "ActUseQty" Or pVal.ColUID = "ReturnQty") Then
                    If pVal.ItemChanged Then
                        oMatrix = oForm.Items.Item("Mat2").Specific
                        ' Same calculation for Mat2, except the result goes into the Quantity
                        ' column.
                        Dim ActUseQty As Double = Math.Round(CDbl(IIf(Trim(oMatrix.Columns.Item("ActUseQty").Cells.Item(pVal.Row).Specific.string) = "", 0, oMatrix.Columns.Item("ActUseQty").Cells.Item(pVal.Row).Specific.string)) - CDbl(IIf(Trim(oMatrix.Columns.Item("ReturnQty").Cells.Item(pVal.Row).Specific.string) = "", 0, oMatrix.Columns.Item("ReturnQty").Cells.Item(pVal.Row).Specific.string)), 4)
                        oMatrix.Columns.Item("Quantity").Cells.Item(pVal.Row).Specific.string = ActUseQty
                        If pVal.ColUID = "ActUseQty" Then
                            oMatrix.Columns.Item("ReturnQty").Cells.Item(pVal.Row).Click(BoCellClickType.ct_Regular, 0)
                        ElseIf pVal.ColUID = "ReturnQty" Then
                            oMatrix.Columns.Item("Quantity").Cells.Item(pVal.Row).Click(BoCellClickType.ct_Regular, 0)
                        End If
                    End If
                End If
            ElseIf pVal.EventType = SAPbouiCOM.BoEventTypes.et_FORM_RESIZE Then
                oForm = SboApplication.Forms.Item(FormUID)
                If pVal.BeforeAction = False And oForm.Visible = True Then
                    ' Stretches the RECT frame to enclose Mat1 with a 5-pixel right margin and a
                    ' 10-pixel bottom margin. For example, RECT.Left 10, Mat1.Left 20 and
                    ' Mat1.Width 500 give a width of 515.
                    oForm.Items.Item("RECT").Width = oForm.Items.Item("Mat1").Left - oForm.Items.Item("RECT").Left + oForm.Items.Item("Mat1").Width + 5
                    oForm.Items.Item("RECT").Height = oForm.Items.Item("Mat1").Top - oForm.Items.Item("RECT").Top + oForm.Items.Item("Mat1").Height + 10
                End If
            ElseIf pVal.EventType = SAPbouiCOM.BoEventTypes.et_KEY_DOWN Then
                ' Arrow-key navigation applies to Mat1 only. The inline comments mark 40, 37, 38
                ' and 39 as down, left, up and right.
                Dim ln As Integer = 0
                oMatrix = oForm.Items.Item("Mat1").Specific
                If pVal.CharPressed = "40" And pVal.BeforeAction = False Then
                    '下
                    Try
                        Try
                            ' If no cell has focus, reading the focus throws. The handler then
                            ' clicks the first row's ActUseQty cell and stops.
                            ln = oMatrix.GetCellFocus.rowIndex
                        Catch ex As Exception
                            If oMatrix.VisualRowCount > 0 Then
                                oMatrix.Columns.Item("ActUseQty").Cells.Item(1).Click(BoCellClickType.ct_Regular, 0)
                                BubbleEvent = False
                                Exit Sub
                            End If
                        End Try
                        ' Down on the last row wraps to the top. With 5 rows and focus on row 5,
                        ' ln becomes 0 and row 1 is clicked.
                        If IsDBNull(ln) Or ln = oMatrix.VisualRowCount Then
                            ln = 0
                        End If
                        ' Column indexes 4, 5 and 6 are mapped to ActUseQty, ReturnQty and
                        ' IssuedQty, so vertical moves stay in the same column. Any other column
                        ' falls back to ActUseQty.
                        If oMatrix.GetCellFocus.ColumnIndex = 4 Then
                            oMatrix.Columns.Item("ActUseQty").Cells.Item(ln + 1).Click(BoCellClickType.ct_Regular, 0)
                        ElseIf oMatrix.GetCellFocus.ColumnIndex = 5 Then
                            oMatrix.Columns.Item("ReturnQty").Cells.Item(ln + 1).Click(BoCellClickType.ct_Regular, 0)
                        ElseIf oMatrix.GetCellFocus.ColumnIndex = 6 Then
                            oMatrix.Columns.Item("IssuedQty").Cells.Item(ln + 1).Click(BoCellClickType.ct_Regular, 0)
                        Else
                            oMatrix.Columns.Item("ActUseQty").Cells.Item(ln + 1).Click(BoCellClickType.ct_Regular, 0)
                        End If
                    Catch ex As Exception
                    End Try
                ElseIf pVal.CharPressed = "37" And pVal.BeforeAction = False Then
                    '左
                    Try
                        Try
                            ln = oMatrix.GetCellFocus.rowIndex
                        Catch ex As Exception
                            If oMatrix.VisualRowCount > 0 Then
                                oMatrix.Columns.Item("ActUseQty").Cells.Item(1).Click(BoCellClickType.ct_Regular, 0)
                                BubbleEvent = False
                                Exit Sub
                            End If
                        End Try
                        If IsDBNull(ln) Then
                            ln = 0
                        End If
                        ' Left in the first of the three columns is stopped. In the other two
                        ' columns, focus moves one column left on the same row.
                        If oMatrix.GetCellFocus.ColumnIndex = 4 Then
                            BubbleEvent = False
                            Exit Sub
                        ElseIf oMatrix.GetCellFocus.ColumnIndex = 5 Then
                            oMatrix.Columns.Item("ActUseQty").Cells.Item(ln).Click(BoCellClickType.ct_Regular, 0)
                        ElseIf oMatrix.GetCellFocus.ColumnIndex = 6 Then
                            oMatrix.Columns.Item("ReturnQty").Cells.Item(ln).Click(BoCellClickType.ct_Regular, 0)
                        End If
                    Catch ex As Exception
                    End Try
                ElseIf pVal.CharPressed = "38" And pVal.BeforeAction = False Then
                    '上
                    Try
                        Try
                            ln = oMatrix.GetCellFocus.rowIndex
                        Catch ex As Exception
                            If oMatrix.VisualRowCount > 0 Then
                                oMatrix.Columns.Item("ActUseQty").Cells.Item(oMatrix.VisualRowCount).Click(BoCellClickType.ct_Regular, 0)
                                BubbleEvent = False
                                Exit Sub
                            End If
                        End Try

                        ' Up on the first row wraps to the bottom. ln becomes VisualRowCount + 1,
                        ' so the click lands on the last row.
                        If IsDBNull(ln) Or ln = 1 Then
                            ln = oMatrix.VisualRowCount + 1
                        End If
                        If oMatrix.GetCellFocus.ColumnIndex = 4 Then
                            oMatrix.Columns.Item("ActUseQty").Cells.Item(ln - 1).Click(BoCellClickType.ct_Regular, 0)
                        ElseIf oMatrix.GetCellFocus.ColumnIndex = 5 Then
                            oMatrix.Columns.Item("ReturnQty").Cells.Item(ln - 1).Click(BoCellClickType.ct_Regular, 0)
                        ElseIf oMatrix.GetCellFocus.ColumnIndex = 6 Then
                            oMatrix.Columns.Item("IssuedQty").Cells.Item(ln - 1).Click(BoCellClickType.ct_Regular, 0)
                        Else
                            oMatrix.Columns.Item("ActUseQty").Cells.Item(ln - 1).Click(BoCellClickType.ct_Regular, 0)
                        End If
                    Catch ex As Exception
                    End Try
                ElseIf pVal.CharPressed = "39" And pVal.BeforeAction = False Then
                    '右
                    Try
                        Try
                            ln = oMatrix.GetCellFocus.rowIndex
                        Catch ex As Exception
                            If oMatrix.VisualRowCount > 0 Then
                                oMatrix.Columns.Item("ActUseQty").Cells.Item(1).Click(BoCellClickType.ct_Regular, 0)
                                BubbleEvent = False
                                Exit Sub
                            End If
                        End Try
                        If IsDBNull(ln) Then
                            ln = 0
                        End If
                        ' Right moves one column right on the same row. In the last of the three
                        ' columns it is stopped.
                        If oMatrix.GetCellFocus.ColumnIndex = 4 Then
                            oMatrix.Columns.Item("ReturnQty").Cells.Item(ln).Click(BoCellClickType.ct_Regular, 0)
                        ElseIf oMatrix.GetCellFocus.ColumnIndex = 5 Then
                            oMatrix.Columns.Item("IssuedQty").Cells.Item(ln).Click(BoCellClickType.ct_Regular, 0)
                        ElseIf oMatrix.GetCellFocus.ColumnIndex = 6 Then
                            BubbleEvent = False
                            Exit Sub
                        End If
                    Catch ex As Exception
                    End Try
                ElseIf (pVal.CharPressed = "37" Or pVal.CharPressed = "39") And pVal.BeforeAction = True Then
                    Try
                        ' Before the event, Left in column 4 and Right in column 6 are blocked, so
                        ' the default cursor move does not leave the three quantity columns.
                        If (pVal.CharPressed = "37" And oMatrix.GetCellFocus.ColumnIndex = 4) Or (pVal.CharPressed = "39" And oMatrix.GetCellFocus.ColumnIndex = 6) Then
                            BubbleEvent = False
                        End If
                    Catch ex As Exception
                    End Try
                End If

            End If
        Catch ex As Exception
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' After a record loads, the Status combo decides which matrices can be edited: 'P' enables
    ''' both, 'A' only Mat1, and 'B' neither. Any other value leaves them as they were.
    ''' </summary>
    Public Sub FormDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        oForm = SboApplication.Forms.Item(BusinessObjectInfo.FormUID)
        If BusinessObjectInfo.BeforeAction = False And BusinessObjectInfo.EventType = SAPbouiCOM.BoEventTypes.et_FORM_DATA_LOAD Then
            If oForm.Items.Item("Status").Specific.selected.value = "P" Then
                oForm.Items.Item("Mat1").Enabled = True
                oForm.Items.Item("Mat2").Enabled = True
            ElseIf oForm.Items.Item("Status").Specific.selected.value = "A" Then
                oForm.Items.Item("Mat1").Enabled = True
                oForm.Items.Item("Mat2").Enabled = False
            ElseIf oForm.Items.Item("Status").Specific.selected.value = "B" Then
                oForm.Items.Item("Mat1").Enabled = False
                oForm.Items.Item("Mat2").Enabled = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Acts on the active form, so it assumes this form is the one in front when the menu fires.
    ''' Each branch runs only after the menu action.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Dim objForm As SAPbouiCOM.Form
        objForm = SboApplication.Forms.ActiveForm
        ' After any of menus 1288 to 1291, both 1282 and 1281 are enabled again.
        If (pVal.MenuUID = "1288" Or pVal.MenuUID = "1289" Or pVal.MenuUID = "1290" Or pVal.MenuUID = "1291") And pVal.BeforeAction = False Then
            objForm.EnableMenu("1282", True)
            objForm.EnableMenu("1281", True)
        ElseIf pVal.MenuUID = "1282" And pVal.BeforeAction = False Then
            ' Menus 1282 and 1281 toggle each other off. Choosing 1282 also resets the form
            ' through Set_FormData.
            objForm.EnableMenu("1282", False)
            objForm.EnableMenu("1281", True)
            Set_FormData(objForm)
        ElseIf pVal.MenuUID = "1281" And pVal.BeforeAction = False Then
            objForm.EnableMenu("1282", True)
            objForm.EnableMenu("1281", False)
        ElseIf pVal.MenuUID = "1293" And pVal.BeforeAction = False Then
            Try
                Dim oMatrix As SAPbouiCOM.Matrix
                Dim oDBDataSource As SAPbouiCOM.DBDataSource
                oMatrix = objForm.Items.Item("Mat1").Specific
                ' Pending edits are flushed so the compaction below works on current row values.
                oMatrix.FlushToDataSource()
                oDBDataSource = objForm.DataSources.DBDataSources.Item("@SJ_MMSISSE1")
                Dim i As Integer
                i = 0
                ' Blank rows (no U_ItemCode) are removed, except the last one. The VisOrder of the
                ' remaining rows is renumbered from 1 so the matrix shows them in sequence.
                If oDBDataSource.Size > 1 Then
                    ' The index is not advanced after a removal, because the next record shifts
                    ' into position i. For example, rows A, blank, B, blank give A=1, remove, B=2,
                    ' and the final blank kept as 3.
                    Do While i < oDBDataSource.Size
                        If i <> oDBDataSource.Size - 1 AndAlso Trim(oDBDataSource.GetValue("U_ItemCode", i)) = "" Then
                            oDBDataSource.RemoveRecord(i)
                        Else
                            oDBDataSource.SetValue("VisOrder", i, i + 1)
                            i = i + 1
                        End If
                    Loop
                ElseIf oDBDataSource.Size = 1 Then
                    ' A single row is only numbered and never removed.
                    oDBDataSource.SetValue("VisOrder", i, i + 1)
                End If
                ' Reloading shows the compacted and renumbered rows.
                oMatrix.LoadFromDataSource()
            Catch ex As Exception
            End Try
        End If
    End Sub


    ''' <summary>
    ''' Resets the form for a new document: it empties Mat1, enables it, fills DocUser with the
    ''' current user name and sets PrtDate to 0. Errors are swallowed.
    ''' </summary>
    Private Sub Set_FormData(oForm As SAPbouiCOM.Form)
        '设置窗体数据
        Try
            oForm.Freeze(True)
            Dim oMatrix As SAPbouiCOM.Matrix
            oMatrix = oForm.Items.Item("Mat1").Specific
            oMatrix.Clear()
            oMatrix.AutoResizeColumns()
            oForm.Items.Item("Mat1").Enabled = True

            PublicClass.PublicFun.Set_ItemValue("DocUser", oForm, SboApplication.Company.UserName, "WL_XL")
            PublicClass.PublicFun.Set_ItemValue("PrtDate", oForm, 0, "WL_XL")
        Catch ex As Exception
        Finally
            ' Runs even after an error, so the form is always unfrozen and shown.
            oForm.Freeze(False)
            oForm.Visible = True
        End Try

    End Sub

    ''' <summary>
    ''' Creates the form only in the before-action pass of the menu event. docFormXml names the
    ''' embedded XML resource that defines the form.
    ''' </summary>
    Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, ByVal docFormXml As String, ByVal bModule As Boolean)
        '菜单事件窗体创建
        Dim oXmlDoc, oNode As Xml.XmlDocument
        Dim oForm As SAPbouiCOM.Form
        oXmlDoc = New XmlDocument
        If pVal.BeforeAction Then
            oForm = PublicClass.PublicFun.FormCreate(SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(docFormXml), FormCount, "")
            ' Superusers always get an initialized form. Other users are checked against the
            ' rights stored for "MPS_MEIS".
            If PublicClass.PublicFun.Check_IsSuperUser(SboApplication.Company.UserName, Connection) = False Then

                Dim btnRight As String = ""
                btnRight = PublicClass.PublicFun.Get_FormRight("MPS_MEIS", SboApplication.Company.UserName, Connection)
                If btnRight = "F" Then
                    ' Right "F" allows all modes and initializes the form the same way a
                    ' superuser's is.
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_All
                    Set_FormData(oForm)
                Else
                    ' Any other right value opens the form in OK mode with view-only modes, plus
                    ' the extra mode value 4 added to SupportedModes.
                    oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_View
                    oForm.SupportedModes = oForm.SupportedModes + 4
                End If
            Else
                Set_FormData(oForm)
            End If


            ' Always opens on the first pane.
            oForm.PaneLevel = 1
            oForm.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' Doubles each single quote so the value can sit inside a quoted SQL literal. For example, a'b
    ''' becomes a''b.
    ''' </summary>
    Private Function SqlText(ByVal value As Object) As String
        Dim text As String = CStr(value)
        ' When converting the value yields Nothing, an empty string is returned in place of an
        ' exception from Replace.
        If text Is Nothing Then
            Return ""
        End If
        Return text.Replace("'", "''")
    End Function

End Class
End Namespace
