Namespace MMS
Public Class MPS_MEIS
    Inherits BaseForm

    Private sTable As String = "@SJ_MMSPRCV1"
    Private sCol As String = "U_FrSGDoc"

    ''' <summary>
    ''' Single item-event handler for the combined issue form. It branches on the event type:
    ''' choose-from-list, validate, resize, key-down and click. Most of the logic sits in the click
    ''' branch, keyed by the item clicked: save validation, DataLoad, Query, Refresh, Receive,
    ''' Apportion, Issue, Cancel and row selection. Any exception that escapes a branch is shown on
    ''' the status bar by the outer catch, so a failing step only ends the current event.
    ''' </summary>
    Public Overrides Sub ItemEvent(FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)

        Dim oForm As SAPbouiCOM.Form
        ' The form is looked up from FormUID once here and reused by every branch. The resize
        ' branch fetches it again before touching its layout.
        oForm = GlobalObject.SboApplication.Forms.Item(FormUID)

        ' Form_ModuleHas maps a parent form UID to the selection form that DataLoad or Refresh
        ' opened from it. While such a child is registered, every event on the parent is marked
        ' not to bubble and the child is brought forward. The Select Case below still runs for the
        ' same event.
        If GlobalObject.Form_ModuleHas.ContainsKey(pVal.FormUID) Then
            BubbleEvent = False
            GlobalObject.SboApplication.Forms.Item(GlobalObject.Form_ModuleHas(pVal.FormUID).ToString).Select()
        End If

        Dim oMat As SAPbouiCOM.Matrix
        Dim oMat2 As SAPbouiCOM.Matrix
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                    ' Both choose-from-list cases work on Mat2. The matrix object is taken before
                    ' the BeforeAction test, so it is fetched even for before-action events that
                    ' do nothing.
                    oMat = oForm.Items.Item("Mat2").Specific
                    If pVal.BeforeAction = False Then
                        If pVal.ItemUID = "Mat2" Then
                            Dim sSql As String = ""
                            ' Only a pick in the Warehouse column writes the chosen WhsCode, read
                            ' as field "WhsCode" at index 0 of the selection, into the cell. A
                            ' failure to write is swallowed so the quantity refresh below still
                            ' runs.
                            If pVal.ColUID = "Warehouse" Then
                                Try
                                    oMat.Columns.Item("Warehouse").Cells.Item(pVal.Row).Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "WhsCode", 0)
                                Catch ex As Exception

                                End Try
                            End If

                            ' This refresh runs after any choose-from-list on Mat2, not only the
                            ' Warehouse column. It reads whatever warehouse the row holds at that
                            ' moment.
                            If Trim(oMat.Columns.Item("Warehouse").Cells.Item(pVal.Row).Specific.string) <> "" Then
                                ' The effective quantity is OnHand plus OnOrder minus IsCommited
                                ' for the row's item in the row's warehouse. For example, 100 on
                                ' hand, 20 on order and 30 committed gives 90. Single quotes in
                                ' both codes are doubled so they stay inside the SQL string
                                ' literals.
                                sSql = " SELECT ISNULL(OnHand,0)+ISNULL(OnOrder,0)-ISNULL(IsCommited,0) " & vbLf _
                                    & " FROM  OITW  " & vbLf _
                                    & " WHERE ItemCode = '" & Trim(oMat.Columns.Item("ItemCode").Cells.Item(pVal.Row).Specific.string).Replace("'", "''") & "' AND WhsCode = '" & Trim(oMat.Columns.Item("Warehouse").Cells.Item(pVal.Row).Specific.string).Replace("'", "''") & "' "
                                Dim oRec() As System.Data.DataRow
                                oRec = PublicClass.PublicFun.Get_DataRow(sSql, GlobalObject.Connection, "")
                                ' When OITW has no row for the item and warehouse pair, EffQty
                                ' keeps its previous value instead of being reset.
                                If oRec.Length > 0 Then
                                    Try
                                        oMat.Columns.Item("EffQty").Cells.Item(pVal.Row).Specific.string = oRec(0)(0)
                                    Catch ex As Exception
                                    End Try
                                End If
                            Else
                                ' A blank warehouse always forces EffQty to 0, so a cleared
                                ' warehouse never shows a stale quantity.
                                Try
                                    oMat.Columns.Item("EffQty").Cells.Item(pVal.Row).Specific.string = 0
                                Catch ex As Exception
                                End Try
                            End If
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_VALIDATE
                    If pVal.BeforeAction = False Then
                        ' Recalculation only happens after the user actually changed ActUseQty or
                        ' ReturnQty on a Mat2 row. The ItemChanged test skips validations where
                        ' the value was left as it was.
                        If pVal.ItemUID = "Mat2" And (pVal.ColUID = "ActUseQty" Or pVal.ColUID = "ReturnQty") And pVal.ItemChanged Then
                            oMat = oForm.Items.Item("Mat2").Specific
                            Dim DQty As Double
                            ' IssueQty is ActUseQty minus ReturnQty rounded to four decimals, with
                            ' a blank cell counted as 0. For example, 10.5 used and 2.25 returned
                            ' gives 8.25, and 7 with a blank return gives 7. No lower bound is
                            ' applied, so 3 used and 5 returned gives -2.
                            DQty = Math.Round(IIf(Trim(oMat.Columns.Item("ActUseQty").Cells.Item(pVal.Row).Specific.string) = "", 0, oMat.Columns.Item("ActUseQty").Cells.Item(pVal.Row).Specific.string) - IIf(Trim(oMat.Columns.Item("ReturnQty").Cells.Item(pVal.Row).Specific.string) = "", 0, oMat.Columns.Item("ReturnQty").Cells.Item(pVal.Row).Specific.string), 4)

                            oMat.Columns.Item("IssueQty").Cells.Item(pVal.Row).Specific.string = DQty
                            ' After the write, focus moves one column to the right. It goes from
                            ' ActUseQty to ReturnQty and from ReturnQty to IssueQty, so quantities
                            ' can be typed across a row in order.
                            If pVal.ColUID = "ActUseQty" Then
                                oMat.Columns.Item("ReturnQty").Cells.Item(pVal.Row).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            ElseIf pVal.ColUID = "ReturnQty" Then
                                oMat.Columns.Item("IssueQty").Cells.Item(pVal.Row).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            End If

                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_FORM_RESIZE
                    oForm = GlobalObject.SboApplication.Forms.Item(FormUID)
                    ' Layout is only recomputed after the resize and while the form is visible.
                    ' Items of a hidden form may not have settled positions yet.
                    If pVal.BeforeAction = False And oForm.Visible = True Then
                        ' Mat1 takes 35% of the space between the bottom of tab F1 and the top of
                        ' button "1", less a 5-pixel gap. For example, button top 500, F1 top 100
                        ' and F1 height 20 gives (500-100-20-5)*0.35 = 131.25.
                        oForm.Items.Item("Mat1").Height = (oForm.Items.Item("1").Top - oForm.Items.Item("F1").Top - oForm.Items.Item("F1").Height - 5) * 0.35
                        oForm.Items.Item("Mat1").Width = oForm.Width - 25
                        ' The layout is a vertical stack. RECT1 sits 10 pixels below Mat1, Mat2
                        ' starts 5 pixels into RECT1, and Mat2 fills down to 20 pixels above
                        ' button "1". RECT2 follows 10 pixels below Mat2. Each of these widths is
                        ' the form width minus 25.
                        oForm.Items.Item("RECT1").Top = oForm.Items.Item("Mat1").Top + oForm.Items.Item("Mat1").Height + 10
                        oForm.Items.Item("RECT1").Width = oForm.Width - 25

                        oForm.Items.Item("Mat2").Top = oForm.Items.Item("RECT1").Top + 5
                        oForm.Items.Item("Mat2").Height = oForm.Items.Item("1").Top - oForm.Items.Item("RECT1").Top - 20
                        oForm.Items.Item("Mat2").Width = oForm.Width - 25
                        oForm.Items.Item("RECT2").Top = oForm.Items.Item("Mat2").Top + oForm.Items.Item("Mat2").Height + 10
                        oForm.Items.Item("RECT2").Width = oForm.Width - 25

                        ' Column widths are refitted only after both matrices have their new
                        ' sizes, because AutoResizeColumns works from the current item width.
                        oMat = oForm.Items.Item("Mat1").Specific
                        oMat.AutoResizeColumns()

                        oMat2 = oForm.Items.Item("Mat2").Specific
                        oMat2.AutoResizeColumns()
                    End If
                ' Arrow-key navigation always acts on Mat2, whatever item raised the key event.
                ' Each arrow moves the focus between the ActUseQty, ReturnQty and IssueQty cells
                ' and wraps at the ends of the matrix.
                Case SAPbouiCOM.BoEventTypes.et_KEY_DOWN
                    Dim oRow As Integer
                    oRow = 0
                    oMat = oForm.Items.Item("Mat2").Specific
                    ' Key code 40 is the down arrow. It is handled after the default action, so
                    ' the code overrides wherever the matrix moved the focus.
                    If pVal.CharPressed = "40" And pVal.BeforeAction = False Then

                        Try
                            Try
                                ' GetCellFocus throws when no Mat2 cell has focus. The catch then
                                ' puts the cursor on ActUseQty of row 1 and stops handling,
                                ' provided the matrix has rows.
                                oRow = oMat.GetCellFocus.rowIndex
                            Catch ex As Exception
                                If oMat.VisualRowCount > 0 Then
                                    oMat.Columns.Item("ActUseQty").Cells.Item(1).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                    BubbleEvent = False
                                    Exit Sub
                                End If
                            End Try
                            ' When the focused row is the last visible one, oRow becomes 0, so the
                            ' click on oRow + 1 wraps to row 1. For example, with 5 rows, focus on
                            ' row 5 moves to row 1 and focus on row 2 moves to row 3.
                            If IsDBNull(oRow) = True Or oRow = oMat.VisualRowCount Then oRow = 0
                            ' Column indexes 4, 5 and 6 are treated as ActUseQty, ReturnQty and
                            ' IssueQty. Moving down keeps the same column, and any other column
                            ' lands on ActUseQty.
                            If oMat.GetCellFocus.ColumnIndex = 4 Then
                                oMat.Columns.Item("ActUseQty").Cells.Item(oRow + 1).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            ElseIf oMat.GetCellFocus.ColumnIndex = 5 Then
                                oMat.Columns.Item("ReturnQty").Cells.Item(oRow + 1).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            ElseIf oMat.GetCellFocus.ColumnIndex = 6 Then
                                oMat.Columns.Item("IssueQty").Cells.Item(oRow + 1).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            Else
                                oMat.Columns.Item("ActUseQty").Cells.Item(oRow + 1).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            End If
                        Catch ex As Exception

                        End Try
                    ElseIf pVal.CharPressed = "37" And pVal.BeforeAction = False Then 'left
                        ' Left arrow (37) after the default action moves focus one of these three
                        ' columns to the left on the same row. A missing focus again falls back to
                        ' row 1, ActUseQty.
                        Try
                            Try
                                oRow = oMat.GetCellFocus.rowIndex
                            Catch ex As Exception
                                If oMat.VisualRowCount > 0 Then
                                    oMat.Columns.Item("ActUseQty").Cells.Item(1).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                    BubbleEvent = False
                                    Exit Sub
                                End If
                            End Try
                            If IsDBNull(oRow) = True Then oRow = 0
                            ' Column 4 is the leftmost editable column here, so left from it is
                            ' cancelled instead of leaving the quantity columns.
                            If oMat.GetCellFocus.ColumnIndex = 4 Then
                                BubbleEvent = False
                                Exit Sub
                            ElseIf oMat.GetCellFocus.ColumnIndex = 5 Then
                                ' Column 5 goes back to ActUseQty and column 6 goes back to
                                ' ReturnQty. Any other column is left to the default behaviour.
                                oMat.Columns.Item("ActUseQty").Cells.Item(oRow).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            ElseIf oMat.GetCellFocus.ColumnIndex = 6 Then
                                oMat.Columns.Item("ReturnQty").Cells.Item(oRow).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            End If
                        Catch ex As Exception

                        End Try
                    ElseIf pVal.CharPressed = "38" And pVal.BeforeAction = False Then 'up
                        ' Up arrow (38). Without focus the cursor goes to ActUseQty of the last
                        ' visible row instead of the first.
                        Try
                            Try
                                oRow = oMat.GetCellFocus.rowIndex
                            Catch ex As Exception
                                If oMat.VisualRowCount > 0 Then
                                    oMat.Columns.Item("ActUseQty").Cells.Item(oMat.VisualRowCount).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                    BubbleEvent = False
                                    Exit Sub
                                End If
                            End Try
                            ' Row 1 is mapped to VisualRowCount + 1, so the click on oRow - 1
                            ' wraps to the last row. For example, with 5 rows, up from row 1 lands
                            ' on row 5 and up from row 3 lands on row 2.
                            If IsDBNull(oRow) = True Or oRow = 1 Then oRow = oMat.VisualRowCount + 1
                            If oMat.GetCellFocus.ColumnIndex = 4 Then
                                oMat.Columns.Item("ActUseQty").Cells.Item(oRow - 1).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            ElseIf oMat.GetCellFocus.ColumnIndex = 5 Then
                                oMat.Columns.Item("ReturnQty").Cells.Item(oRow - 1).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            ElseIf oMat.GetCellFocus.ColumnIndex = 6 Then
                                oMat.Columns.Item("IssueQty").Cells.Item(oRow - 1).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            Else
                                oMat.Columns.Item("ActUseQty").Cells.Item(oRow - 1).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            End If
                        Catch ex As Exception

                        End Try
                    ElseIf pVal.CharPressed = "39" And pVal.BeforeAction = False Then 'right
                        ' Right arrow (39) moves from ActUseQty to ReturnQty and from ReturnQty to
                        ' IssueQty on the same row. On column 6, the rightmost, the event is
                        ' cancelled.
                        Try
                            Try
                                oRow = oMat.GetCellFocus.rowIndex
                            Catch ex As Exception
                                If oMat.VisualRowCount > 0 Then
                                    oMat.Columns.Item("ActUseQty").Cells.Item(1).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                    BubbleEvent = False
                                    Exit Sub
                                End If
                            End Try
                            If IsDBNull(oRow) = True Then oRow = 0
                            If oMat.GetCellFocus.ColumnIndex = 4 Then
                                oMat.Columns.Item("ReturnQty").Cells.Item(oRow).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            ElseIf oMat.GetCellFocus.ColumnIndex = 5 Then
                                oMat.Columns.Item("IssueQty").Cells.Item(oRow).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            ElseIf oMat.GetCellFocus.ColumnIndex = 6 Then
                                BubbleEvent = False
                                Exit Sub
                            End If
                        Catch ex As Exception

                        End Try
                    ElseIf (pVal.CharPressed = "37" Or pVal.CharPressed = "39") And pVal.BeforeAction = True Then
                        ' Before the default action, left on column 4 and right on column 6 are
                        ' cancelled. The matrix's own movement then cannot carry focus out of the
                        ' three quantity columns before the after-action handling above runs.
                        Try
                            If (pVal.CharPressed = "37" And oMat.GetCellFocus.ColumnIndex = 4) Or (pVal.CharPressed = "39" And oMat.GetCellFocus.ColumnIndex = 6) Then
                                BubbleEvent = False
                            End If
                        Catch ex As Exception

                        End Try
                    End If
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    Dim sSql As String = ""
                    ' Clicking button "1" is validated before the form saves. Setting BubbleEvent
                    ' False in this block stops the add or update from happening.
                    If pVal.BeforeAction = True And pVal.ItemUID = "1" Then
                        oMat = oForm.Items.Item("Mat1").Specific

                        Dim oDBDataSource As SAPbouiCOM.DBDataSource
                        Dim oDBDataSource1 As SAPbouiCOM.DBDataSource
                        Dim oDBDataSource2 As SAPbouiCOM.DBDataSource
                        oDBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_MMSMEIS")
                        oDBDataSource1 = oForm.DataSources.DBDataSources.Item("@SJ_MMSMEIS1")
                        oDBDataSource2 = oForm.DataSources.DBDataSources.Item("@SJ_MMSMEIS2")
                        ' Only adding, or updating a document whose header U_Status is not "Y", is
                        ' checked here. Updating a "Y" document is refused outright in the ElseIf
                        ' below.
                        If oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Or (oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE And Trim(oDBDataSource.GetValue("U_Status", 0)) <> "Y") Then
                            ' One combined issue document may exist per registration number
                            ' (U_SFDoc). Any other document, found by excluding the current
                            ' DocEntry, already holding the same SFDoc blocks the save and its
                            ' DocEntry is shown.
                            sSql = "SELECT TOP 1 DocEntry FROM [@SJ_MMSMEIS] WHERE U_SFDoc = '" & Trim(oForm.Items.Item("SFDoc").Specific.String).Replace("'", "''") & "' AND DocEntry <> '" & Trim(oForm.Items.Item("DocEntry").Specific.String) & "'"
                            GlobalObject.RecordSet = PublicClass.PublicFun.Get_DataRow(sSql, GlobalObject.Connection, "")
                            If GlobalObject.RecordSet.Length > 0 Then
                                GlobalObject.SboApplication.SetStatusBarMessage("当前界面的 [收发登记单] 已在合并发料单 [" & Trim(GlobalObject.RecordSet(0)(0)) & "] 登记，不能重复维护!", SAPbouiCOM.BoMessageTime.bmt_Short)
                                BubbleEvent = False
                                Exit Sub
                            End If

                            ' The registration number must still match the one kept in sSFDoc when
                            ' the data was loaded. This stops a document from being saved with
                            ' lines loaded for a different number.
                            If Trim(oForm.Items.Item("SFDoc").Specific.String) <> Trim(oForm.Items.Item("sSFDoc").Specific.String) Then
                                GlobalObject.SboApplication.SetStatusBarMessage("当前界面的 [收发登记单] 和之前加载数据时候录入的单号 [" & Trim(oForm.Items.Item("sSFDoc").Specific.String) & "] 不一致!", SAPbouiCOM.BoMessageTime.bmt_Short)
                                BubbleEvent = False
                                Exit Sub
                            End If
                            ' Mat1 rows are cleaned up with U_ProDoc as the key column before the
                            ' row count test. The count therefore reflects the cleaned matrix.
                            PublicClass.PublicFun.Menu_Del_MatErrRow("Mat1", "@SJ_MMSMEIS1", oForm, "U_ProDoc", "", "", "")

                            ' A document with no production order lines in Mat1 cannot be saved.
                            If oMat.RowCount = 0 Then
                                GlobalObject.SboApplication.SetStatusBarMessage("请选择需要合并发料的订单!", SAPbouiCOM.BoMessageTime.bmt_Short)
                                BubbleEvent = False
                                Exit Sub
                            End If

                            If oMat.RowCount > 0 Then
                                Dim Document_No As String = ""
                                Dim ItemCode As String = ""
                                Dim ItemName As String = ""

                                For i As Integer = 1 To oMat.RowCount
                                Next
                            End If

                        ElseIf oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE And Trim(oDBDataSource.GetValue("U_Status", 0)) = "Y" Then
                            ' A confirmed document (status "Y") cannot be updated through button
                            ' "1".
                            GlobalObject.SboApplication.SetStatusBarMessage("单据已经确认，不能执行此操作!", SAPbouiCOM.BoMessageTime.bmt_Short)
                            BubbleEvent = False
                            Exit Sub
                        End If

                    ElseIf pVal.ItemUID = "DataLoad" And pVal.BeforeAction = False Then
                        ' DataLoad only works in add mode. The order-selection form it opens fills
                        ' a document that has not yet been created.
                        If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                            GlobalObject.SboApplication.SetStatusBarMessage("请在添加模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            Exit Sub
                        End If

                        Dim oForm1 As SAPbouiCOM.Form
                        ' The selection form is built from an XML layout embedded in this assembly
                        ' as a manifest resource, and numbered through GlobalObject.FormCount.
                        oForm1 = PublicClass.PublicFun.FormCreate(GlobalObject.SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.合并发料_生产订单_选择.xml"), GlobalObject.FormCount, "")

                        oForm = oForm1
                        ' Parent and child are registered in both directions. Form_ModuleHas
                        ' (parent to child) drives the redirect at the top of this handler, and
                        ' Module_FormModuleHas (child to parent) links the child back.
                        GlobalObject.Form_ModuleHas.Add(pVal.FormUID, oForm.UniqueID)
                        GlobalObject.Module_FormModuleHas.Add(oForm.UniqueID, pVal.FormUID)
                    ElseIf pVal.ItemUID = "Query" And pVal.BeforeAction = False Then
                        ' Query rebuilds Mat1 and Mat2 from the database for the date in PrtDate.
                        ' It runs only in add mode and only after the duplicate and
                        ' pending-receipt checks below pass.
                        Dim PlanSql As String = ""
                        Dim ActuSql As String = ""
                        Dim EffQtySql As String = ""
                        Dim oMat1 As SAPbouiCOM.Matrix
                        Dim oDBDataSource1 As SAPbouiCOM.DBDataSource
                        Dim oDBDataSource2 As SAPbouiCOM.DBDataSource

                        oMat1 = oForm.Items.Item("Mat1").Specific
                        oMat2 = oForm.Items.Item("Mat2").Specific

                        oDBDataSource1 = oForm.DataSources.DBDataSources.Item("@SJ_MMSMEIS1")
                        oDBDataSource2 = oForm.DataSources.DBDataSources.Item("@SJ_MMSMEIS2")
                        If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                            GlobalObject.SboApplication.SetStatusBarMessage("请在添加模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short)
                            BubbleEvent = False
                            Exit Sub
                        End If

                        ' An empty PrtDate would make every date filter below meaningless, so it
                        ' is required before any query runs.
                        If oForm.Items.Item("PrtDate").Specific.String = "" Then
                            GlobalObject.SboApplication.SetStatusBarMessage("请录入需要合并发料的收发日期!", SAPbouiCOM.BoMessageTime.bmt_Short)
                            BubbleEvent = False
                            Exit Sub
                        End If
                        ' Replacement issues and normal issues are registered separately. For the
                        ' chosen date and the same Replace flag, only one document that is not
                        ' cancelled (status other than "C") may exist, apart from the current one.
                        If oForm.Items.Item("Replace").Specific.Checked = True Then
                            sSql = "SELECT TOP 1 DocEntry FROM [@SJ_MMSMEIS] WHERE U_PrtDate = '" & CDate(oForm.Items.Item("PrtDate").Specific.String) & "' AND U_Status <> 'C' AND ISNULL(U_Replace,'N') = 'Y' AND DocEntry <> '" & Trim(oForm.Items.Item("DocEntry").Specific.String) & "'"
                            GlobalObject.RecordSet = PublicClass.PublicFun.Get_DataRow(sSql, GlobalObject.Connection, "")
                            If GlobalObject.RecordSet.Length > 0 Then
                                GlobalObject.SboApplication.SetStatusBarMessage("当前日期的补料单， 已在合并发料单 [" & Trim(GlobalObject.RecordSet(0)(0)) & "] 登记，不能重复登记!", SAPbouiCOM.BoMessageTime.bmt_Short)
                                BubbleEvent = False
                                Exit Sub
                            End If
                        Else
                            sSql = "SELECT TOP 1 DocEntry FROM [@SJ_MMSMEIS] WHERE U_PrtDate = '" & CDate(oForm.Items.Item("PrtDate").Specific.String) & "' AND U_Status <> 'C' AND ISNULL(U_Replace,'N') <> 'Y' AND DocEntry <> '" & Trim(oForm.Items.Item("DocEntry").Specific.String) & "'"
                            GlobalObject.RecordSet = PublicClass.PublicFun.Get_DataRow(sSql, GlobalObject.Connection, "")
                            If GlobalObject.RecordSet.Length > 0 Then
                                GlobalObject.SboApplication.SetStatusBarMessage("当前日期的发料 已在合并发料单 [" & Trim(GlobalObject.RecordSet(0)(0)) & "] 登记，不能重复登记!", SAPbouiCOM.BoMessageTime.bmt_Short)
                                BubbleEvent = False
                                Exit Sub
                            End If
                        End If

                        ' Receiving registrations for the date are checked for a header or line
                        ' still in status "P" or "Z", with missing status counted as "P". Any such
                        ' document blocks loading until its receipt is confirmed, and the first
                        ' DocEntry found is reported.
                        sSql = "SELECT TOP 1 T0.DocEntry FROM [@SJ_INVC] T0 INNER JOIN [@SJ_INVC1] T1 ON T0.DocEntry = T1.DocEntry  " &
                               "WHERE T0.U_Postdate = '" & CDate(oForm.Items.Item("PrtDate").Specific.String) & "' AND (ISNULL(T0.U_Status,'P') = 'P' " &
                               "OR ISNULL(T0.U_Status,'P') = 'Z')  AND (ISNULL(T1.U_Status,'P') = 'P' OR ISNULL(T1.U_Status,'P') = 'Z') "
                        GlobalObject.RecordSet = PublicClass.PublicFun.Get_DataRow(sSql, GlobalObject.Connection, "")
                        If GlobalObject.RecordSet.Length > 0 Then
                            GlobalObject.SboApplication.SetStatusBarMessage("当前日期对应的收发登记单 - [" & Trim(GlobalObject.RecordSet(0)(0)) & "] 单据或行状态为 [已计划]，请先确认收货再进行合并发料登记!", SAPbouiCOM.BoMessageTime.bmt_Short)
                            BubbleEvent = False
                            Exit Sub
                        End If
                        GlobalObject.SboApplication.SetStatusBarMessage("正在加载相关订单及领料信息，请稍候 ... ...!", SAPbouiCOM.BoMessageTime.bmt_Medium, False)
                        ' sAdd1 narrows the requisition query to replacement (Replace "Y") or
                        ' normal (Replace "N") requisitions, matching the Replace checkbox.
                        Dim sAdd1 As String = ""
                        If oForm.Items.Item("Replace").Specific.Checked = True Then
                            sAdd1 = "AND ISNULL(U_Replace,'N') = 'Y'"
                        Else
                            sAdd1 = "AND ISNULL(U_Replace,'N') = 'N'"
                        End If

                        ' Planned lines come from confirmed (status "Y") receiving registration
                        ' lines posted on PrtDate that carry a production order, grouped per
                        ' order, item and production line name. Planned quantity takes the MAX of
                        ' the repeated per-line value, while the checked quantity is SUMmed across
                        ' the registration lines.
                        PlanSql = "SELECT	ISNULL(T2.Name,'') Name, " & vbLf _
                                  & "		ISNULL(T0.U_OWORNO,'') U_OWORNO, " & vbLf _
                                  & "		ISNULL(T0.U_ItemCode,'') U_ItemCode, " & vbLf _
                                  & "		ISNULL(T0.U_ItemName,'') U_ItemName, " & vbLf _
                                  & "		ISNULL(MAX(T0.U_PlanQty),0) U_PlanQty, " & vbLf _
                                  & "		ISNULL(SUM(T0.U_ChkQty),0) U_ChkQty " & vbLf _
                                  & "FROM [@SJ_INVC1] T0 left join [@SJ_INVC] t1 on t1.DocEntry = t0.DocEntry   " & vbLf _
                                  & "    INNER JOIN (SELECT IA0.DocEntry,IA1.Name FROM OWOR IA0 LEFT JOIN [@SJ_PRDL] IA1 ON IA0.U_PrdLine = IA1.Code)  T2  ON T2.DocEntry = T0.U_OWORNO  " & vbLf _
                                  & "WHERE ISNULL(T1.U_Status,'P') = 'Y' AND ISNULL(T0.U_Status,'P') = 'Y' and T1.U_Postdate = '" & Trim(oForm.Items.Item("PrtDate").Specific.String).Replace("'", "''") & "' AND ISNULL(U_OWORNO,'') <> '' " & vbLf _
                                  & "GROUP BY T0.U_OWORNO,T0.U_OWORNO,T0.U_ItemName,T0.U_ItemCode,T2.Name " & vbLf _
                                  & "ORDER BY  U_OWORNO,T2.Name "
                        Dim oDT() As System.Data.DataRow
                        oDT = PublicClass.PublicFun.Get_DataRow(PlanSql, GlobalObject.Connection, "")
                        ' The lines data source is emptied first, so a repeated Query replaces the
                        ' previous rows instead of appending to them.
                        oDBDataSource1.Clear()
                        If oDT.Length > 0 Then
                            For i As Integer = 0 To oDT.Length - 1
                                ' InsertRecord at index i followed by SetValue on index i appends
                                ' each result row in query order, the order being production order
                                ' then line name.
                                oDBDataSource1.InsertRecord(i)
                                oDBDataSource1.SetValue("U_WorkShop", i, Trim(oDT(i)("Name")))
                                oDBDataSource1.SetValue("U_ProDoc", i, Trim(oDT(i)("U_OWORNO")))
                                oDBDataSource1.SetValue("U_ItemCode", i, Trim(oDT(i)("U_ItemCode")))
                                oDBDataSource1.SetValue("U_ItemName", i, Trim(oDT(i)("U_ItemName")))
                                oDBDataSource1.SetValue("U_PlanQty", i, CDbl(oDT(i)("U_PlanQty")))
                                ' The summed checked quantity is stored as U_NFeeQty, the column
                                ' Receive later reads to decide whether a goods receipt is made
                                ' for the row.
                                oDBDataSource1.SetValue("U_NFeeQty", i, CDbl(oDT(i)("U_ChkQty")))
                            Next
                        Else
                            ' With no receiving data, Mat1 is reloaded from the now empty data
                            ' source so the screen is cleared too, then loading stops before the
                            ' requisition lines.
                            oMat1.LoadFromDataSource()
                            GlobalObject.SboApplication.SetStatusBarMessage("未找到当前日期的生产收货记录!", SAPbouiCOM.BoMessageTime.bmt_Short)
                            BubbleEvent = False
                            Exit Sub
                        End If

                        ' Actual requisition lines are requisition rows posted on PrtDate whose
                        ' header is still "P", filtered by the Replace flag. They are grouped per
                        ' workshop, item and warehouse, with the used, returned and issued
                        ' quantities summed and the planned quantity taken as MAX.
                        ActuSql = "SELECT	ISNULL(T1.U_Worksp,'') U_Worksp,     " & vbLf _
                                  & "		ISNULL(T0.U_ItemCode,'') U_ItemCode,   " & vbLf _
                                  & "		ISNULL(T0.U_ItemName,'') U_ItemName, " & vbLf _
                                  & "		ISNULL(T0.U_Warehouse,'') U_Warehouse,    " & vbLf _
                                  & "		ISNULL(MAX(T0.U_PlanQty),0) U_PlanQty, " & vbLf _
                                  & "		Isnull(SUM(T0.U_ActUseQty),0) 实际领用, " & vbLf _
                                  & "		Isnull(SUM(T0.U_ReturnQty),0) 实际退回, " & vbLf _
                                  & "		Isnull(SUM(T0.U_IssuedQty),0) 实际发料    " & vbLf _
                                  & "FROM [@SJ_MMSISSE1] T0  left join [@SJ_MMSISSE] T1 ON T1.DocEntry = t0.DocEntry " & vbLf _
                                  & "WHERE T1.U_PostDate  = '" & CStr(oForm.Items.Item("PrtDate").Specific.String).Replace("'", "''") & "'   AND ISNULL(T1.U_Status,'P') = 'P'   " & sAdd1 & " " & vbLf _
                                  & "GROUP BY T1.U_Worksp,T0.U_ItemCode,T0.U_ItemName ,T0.U_Warehouse "
                        Dim oDT2() As System.Data.DataRow
                        oDT2 = PublicClass.PublicFun.Get_DataRow(ActuSql, GlobalObject.Connection, "")
                        oDBDataSource2.Clear()
                        If oDT2.Length > 0 Then

                            For i As Integer = 0 To oDT2.Length - 1
                                oDBDataSource2.InsertRecord(i)
                                oDBDataSource2.SetValue("U_WorkShop", i, Trim(oDT2(i)("U_Worksp")))
                                oDBDataSource2.SetValue("U_ItemCode", i, Trim(oDT2(i)("U_ItemCode")))
                                oDBDataSource2.SetValue("U_ItemName", i, Trim(oDT2(i)("U_ItemName")))
                                oDBDataSource2.SetValue("U_PlanQty", i, CDbl(oDT2(i)("U_PlanQty")))
                                oDBDataSource2.SetValue("U_ActUseQty", i, CDbl(oDT2(i)("实际领用")))
                                oDBDataSource2.SetValue("U_ReturnQty", i, CDbl(oDT2(i)("实际退回")))
                                oDBDataSource2.SetValue("U_IssueQty", i, CDbl(oDT2(i)("实际发料")))
                                ' The warehouse is written without Trim, unlike the other text
                                ' fields.
                                oDBDataSource2.SetValue("U_Warehouse", i, oDT2(i)("U_Warehouse"))
                                Try
                                    ' Effective quantity here is read from the warehouse returned
                                    ' by Get_WarehouseCode("D", ""), not from the row's own
                                    ' U_Warehouse, with the same OnHand + OnOrder − IsCommited
                                    ' formula. Any failure leaves U_EffQty empty for that row
                                    ' only.
                                    EffQtySql = " SELECT ISNULL(OnHand,0)+ISNULL(OnOrder,0)-ISNULL(IsCommited,0) " & vbLf _
                                        & " FROM  OITW  " & vbLf _
                                        & " WHERE ItemCode = '" & Trim(oDT2(i)("U_ItemCode")) & "' AND WhsCode = '" & Trim(PublicClass.PublicFun.Get_WarehouseCode("D", "")) & "' "
                                    Dim oRec() As System.Data.DataRow
                                    oRec = PublicClass.PublicFun.Get_DataRow(EffQtySql, GlobalObject.Connection, "")
                                    If oRec.Length > 0 Then
                                        Try
                                            oDBDataSource2.SetValue("U_EffQty", i, Trim(oRec(0)(0)))
                                        Catch ex As Exception
                                        End Try
                                    End If
                                Catch ex As Exception

                                End Try

                            Next
                        Else
                            ' As with Mat1, an empty result clears Mat2 on screen and stops. Mat1
                            ' has already been refilled in its data source but is not reloaded
                            ' onto the screen in this case.
                            oMat2.LoadFromDataSource()
                            GlobalObject.SboApplication.SetStatusBarMessage("未找到当前日期的生产领料记录!", SAPbouiCOM.BoMessageTime.bmt_Short)
                            BubbleEvent = False
                            Exit Sub
                        End If
                        ' Both matrices are loaded from their data sources only after both queries
                        ' succeeded, so the screen never shows one half of a load.
                        oMat1.LoadFromDataSource()
                        oMat2.LoadFromDataSource()
                        GlobalObject.SboApplication.SetStatusBarMessage("加载完毕!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                    ElseIf pVal.ItemUID = "Delete" And pVal.BeforeAction = False Then
                        ' Clearing the matrix and then flushing pushes the empty state into its
                        ' data source, so a later save or flush does not bring the old rows back.
                        oMat = oForm.Items.Item("Mat1").Specific
                        oMat.Clear()
                        oMat.FlushToDataSource()
                    ElseIf pVal.ItemUID = "Delete2" And pVal.BeforeAction = False Then
                        oMat2 = oForm.Items.Item("Mat2").Specific
                        oMat2.Clear()
                        oMat2.FlushToDataSource()
                    ElseIf pVal.ItemUID = "Refresh" And pVal.BeforeAction = False Then
                        ' Refresh opens a material-summary form for the production orders
                        ' currently in the lines data source. It runs only in add mode.
                        Try
                            If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                                GlobalObject.SboApplication.SetStatusBarMessage("请在添加模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If
                            Dim ProDocList As String = "("
                            Dim ProSql As String = ""
                            Dim oDBDataSource1 As SAPbouiCOM.DBDataSource
                            Dim oDBDataSource2 As SAPbouiCOM.DBDataSource

                            oMat2 = oForm.Items.Item("Mat2").Specific
                            ' Mat2 edits are flushed to their data source before the child form
                            ' takes over.
                            oMat2.FlushToDataSource()
                            oDBDataSource1 = oForm.DataSources.DBDataSources.Item("@SJ_MMSMEIS1")
                            oDBDataSource2 = oForm.DataSources.DBDataSources.Item("@SJ_MMSMEIS2")
                            ''拼接ABCD 形式的生产订单
                            For i As Integer = 0 To oDBDataSource1.Size - 1
                                ' Each order number is quoted and followed by a comma to build an
                                ' SQL IN list.
                                ProDocList = ProDocList & "'" & Trim(oDBDataSource1.GetValue("U_ProDoc", i)) & "',"
                            Next
                            ' The closing '' entry absorbs the trailing comma and keeps the list
                            ' valid when there are no orders. For example, orders 101 and 102 give
                            ' ('101','102',''), and no rows gives ('').
                            ProDocList = ProDocList & "'')"

                            ' From here on oForm is the new summary form, so the Grid and
                            ' DataTable lookups below refer to the child, not to this form.
                            oForm = PublicClass.PublicFun.FormCreate(GlobalObject.SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.汇总物料_选择.xml"), GlobalObject.FormCount, "")

                            GlobalObject.Form_ModuleHas.Add(pVal.FormUID, oForm.UniqueID)
                            GlobalObject.Module_FormModuleHas.Add(oForm.UniqueID, pVal.FormUID)
                            Dim oGrid As SAPbouiCOM.Grid
                            oGrid = oForm.Items.Item("Grid").Specific

                            oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            oGrid.DataTable.Clear()
                            ' The summary sums planned and issued quantities of the production
                            ' order component lines (WOR1) whose IssueType is 'M', per component
                            ' item. Orders are matched through OWOR.DocNum against the IN list,
                            ' and the result is sorted by the last two characters of the item
                            ' name.
                            ProSql = "SELECT A.ItemCode 物料代码,A.ItemName 物料名称,SUM(A.PlannedQty) 计划数量,SUM(A.IssuedQty) 已发货数量 FROM ( " & vbLf _
                                & "				SELECT T1.ItemCode  ,T2.ItemName , T1.PlannedQty, T1.IssuedQty   " & vbLf _
                                & "				FROM OWOR T0 LEFT JOIN WOR1 T1 ON T0.DocEntry = T1.DocEntry " & vbLf _
                                & "                            LEFT JOIN OITM T2 ON T1.ItemCode = T2.ItemCode " & vbLf _
                                & "				WHERE T1.DocEntry IN (SELECT DocEntry FROM OWOR WHERE DocNum IN " & ProDocList & ") " & vbLf _
                                & "				    AND T1.IssueType = 'M' " & vbLf _
                                & "				) A " & vbLf _
                                & "GROUP BY A.ItemCode,A.ItemName ORDER BY RIGHT(A.ItemName,2)"

                            Dim oDT() As System.Data.DataRow
                            ' The SQL is run once through Get_DataRow only to test for rows. The
                            ' grid itself is filled by ExecuteQuery on the form's DataTable with
                            ' the same statement.
                            oDT = PublicClass.PublicFun.Get_DataRow(ProSql, GlobalObject.Connection, "")

                            If oDT.Length > 0 Then
                                oForm.DataSources.DataTables.Item("DataTable")
                                oForm.DataSources.DataTables.Item(0).ExecuteQuery(ProSql)

                                ' LinkedObjectType "4" is set on the item code column so each code
                                ' shows as a linked object in the grid.
                                CObj(oGrid.Columns.Item("物料代码")).LinkedObjectType = "4"

                            Else
                                GlobalObject.SboApplication.SetStatusBarMessage("当前条件未找到数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                Exit Sub
                            End If


                        Catch ex As Exception

                        End Try
                    ElseIf pVal.ItemUID = "Receive" And pVal.BeforeAction = False Then
                        ' Receiving is refused when the Status combo shows "B" or "P". Only other
                        ' statuses reach the receipt creation.
                        If Trim(oForm.Items.Item("Status").Specific.selected.value) = "B" Then
                            GlobalObject.SboApplication.MessageBox("该单据已收货!", 1, "Ok", "", "")
                            Exit Sub
                        ElseIf Trim(oForm.Items.Item("Status").Specific.selected.value) = "P" Then
                            GlobalObject.SboApplication.MessageBox("该单据需先领料才能收货!", 1, "Ok", "", "")
                            Exit Sub
                        End If
                        oMat = oForm.Items.Item("Mat1").Specific
                        ' The loop runs over the visible rows of Mat1, taking quantities and order
                        ' numbers from the cell strings.
                        Dim RowCount As Integer = oMat.VisualRowCount
                        Dim oGenEntry As SAPbobsCOM.Documents

                        For i As Integer = 1 To RowCount
                            ' Only rows whose NFeeQty cell is greater than zero produce a receipt.
                            ' The cell string is converted to a number for the comparison.
                            If oMat.Columns.Item("NFeeQty").Cells.Item(i).Specific.string > 0 Then
                                ' SetCompany is called with True before every business object is
                                ' requested from GlobalObject.SboCompany.
                                PublicClass.PublicFun.SetCompany(True, GlobalObject.SboApplication, GlobalObject.SboCompany)
                                ' Each qualifying Mat1 row creates its own goods receipt
                                ' (oInventoryGenEntry), based on the row's production order and
                                ' dated with the client's current time.
                                oGenEntry = GlobalObject.SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oInventoryGenEntry)
                                oGenEntry.DocDate = Now
                                oGenEntry.Lines.BaseEntry = oMat.Columns.Item("ProDoc").Cells.Item(i).Specific.string
                                ' The batch number is built from the SQL Server date in yyyymmdd
                                ' form (CONVERT style 112), a hyphen and the production order. For
                                ' example, order 1502 yields <yyyymmdd>-1502. Receipts of the same
                                ' order on one day therefore share a batch.
                                Dim aSql As String = "select convert(nvarchar(10),getdate() ,112)"
                                Dim oRecordDate() As System.Data.DataRow
                                oRecordDate = PublicClass.PublicFun.Get_DataRow(aSql, GlobalObject.Connection, "")
                                oGenEntry.Lines.BatchNumbers.BatchNumber = Trim(oRecordDate(0)(0)) & "-" & Trim(oMat.Columns.Item("ProDoc").Cells.Item(i).Specific.string)
                                oGenEntry.Lines.BatchNumbers.Quantity = oMat.Columns.Item("NFeeQty").Cells.Item(i).Specific.string
                                oGenEntry.Lines.Quantity = oMat.Columns.Item("NFeeQty").Cells.Item(i).Specific.string
                                ' Receipts are added one by one outside a transaction. A failure
                                ' stops at that row with the error text, while receipts already
                                ' added for earlier rows remain.
                                If oGenEntry.Add() <> 0 Then
                                    Dim etString As String = ""
                                    Dim errCode As Integer = 0
                                    GlobalObject.SboCompany.GetLastError(errCode, etString)
                                    GlobalObject.SboApplication.MessageBox("创建失败!  " & etString, 1, "Ok", "", "")
                                    Exit Sub
                                End If
                            End If
                        Next

                        Dim oDBDataSource As SAPbouiCOM.DBDataSource
                        oDBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_MMSMEIS")
                        ' After all receipts the header status becomes "B". Switching to update
                        ' mode and clicking "1" saves it, and the WL_XL click runs after the save.
                        oDBDataSource.SetValue("U_Status", 0, "B")
                        oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                        oForm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                        oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)

                        ' Mat1 is locked after receiving, matching what FormDataEvent does for
                        ' status "B".
                        oForm.Items.Item("Mat1").Enabled = False
                    ElseIf pVal.ItemUID = "Apportion" And pVal.BeforeAction = False Then
                        Dim QuerySql As String = ""
                        ' Apportion works only on a saved, unchanged document (OK mode). It
                        ' rewrites the Mat3 lines and then leaves the form in update mode for the
                        ' user to save.
                        If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                            GlobalObject.SboApplication.SetStatusBarMessage("请在确定模式下进行此操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        End If


                        ' Both the stored header status and the Status combo must not be "Y". The
                        ' database check catches a completion not yet shown on screen.
                        QuerySql = "SELECT TOP 1 1 From [@SJ_MMSMEIS] WHERE DocEntry = '" & Trim(oForm.Items.Item("DocEntry").Specific.String) & "' AND ISNULL(U_Status,'P')= 'Y' "
                        GlobalObject.RecordSet = PublicClass.PublicFun.Get_DataRow(QuerySql, GlobalObject.Connection, "")
                        If GlobalObject.RecordSet.Length > 0 Then
                            GlobalObject.SboApplication.SetStatusBarMessage("该单据已发料完成!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        End If
                        If Trim(oForm.Items.Item("Status").Specific.selected.value) = "Y" Then
                            GlobalObject.SboApplication.SetStatusBarMessage("该单据已发料完成!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        End If
                        ' Once any Mat3 line has been issued (U_HasPick "Y"), the apportionment
                        ' cannot be rebuilt, because that would replace lines that already have an
                        ' issue document.
                        QuerySql = "SELECT TOP 1 1 From [@SJ_MMSMEIS3] WHERE DocEntry = '" & Trim(oForm.Items.Item("DocEntry").Specific.String) & "' AND   ISNULL(U_HasPick,'N')  = 'Y' "
                        GlobalObject.RecordSet = PublicClass.PublicFun.Get_DataRow(QuerySql, GlobalObject.Connection, "")
                        If GlobalObject.RecordSet.Length > 0 Then
                            GlobalObject.SboApplication.SetStatusBarMessage("已有部分物料发料成功，请检查行数据!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        End If
                        ''检查实发数量为0的物料
                        QuerySql = "SELECT TOP 1 1 From [@SJ_MMSMEIS2] T0 LEFT JOIN OITM T1 ON T0.U_ItemCode = T1.ItemCode WHERE T0.DocEntry = '" & Trim(oForm.Items.Item("DocEntry").Specific.String) & "' AND ISNULL(T0.U_IssueQty,0)= 0 AND (ISNULL(T1.U_CateA,'') <> '粉块' OR  (ISNULL(T1.U_CateA,'') = '粉块'  AND T1.PrcrmntMtd = 'B')) "
                        GlobalObject.RecordSet = PublicClass.PublicFun.Get_DataRow(QuerySql, GlobalObject.Connection, "")
                        ' The user is asked to confirm before apportioning. Answering no cancels
                        ' the whole operation.
                        If PublicClass.PublicFun.Set_MsgBox(GlobalObject.SboApplication, GlobalObject.SBOLanguage, "领料内容有实领数量为0的 非生产粉块物料，是否继续分摊?", _
                                                               "Do you want to Create delivery?", _
                                                               "是", "否", "Yes", "No") Then
                        Else
                            BubbleEvent = False
                            Exit Sub
                        End If

                        Dim Mat2 As SAPbouiCOM.Matrix
                        Dim Mat3 As SAPbouiCOM.Matrix
                        Dim oDBDataSource1 As SAPbouiCOM.DBDataSource
                        Dim oDBDataSource2 As SAPbouiCOM.DBDataSource
                        Dim oDBDataSource3 As SAPbouiCOM.DBDataSource
                        Mat2 = oForm.Items.Item("Mat2").Specific
                        Mat3 = oForm.Items.Item("Mat3").Specific

                        oDBDataSource1 = oForm.DataSources.DBDataSources.Item("@SJ_MMSMEIS1")
                        oDBDataSource2 = oForm.DataSources.DBDataSources.Item("@SJ_MMSMEIS2")
                        oDBDataSource3 = oForm.DataSources.DBDataSources.Item("@SJ_MMSMEIS3")

                        ' Apportionment only runs when the lines data source holds at least one
                        ' record. Otherwise nothing happens and no message is shown.
                        If oDBDataSource1.Size > 0 Then
                            GlobalObject.SboApplication.SetStatusBarMessage("开始分摊!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            Dim AddSql As String = ""
                            If oForm.Items.Item("Replace").Specific.Checked = True Then
                                AddSql = "AND ISNULL(U_Replace,'N') = 'Y'"
                            Else
                                AddSql = "AND ISNULL(U_Replace,'N') = 'N'"
                            End If

                            ' Prd_Issue is emptied entirely and refilled in one batch. It gets the
                            ' per-order-line quantities (U_DocEntry, U_LineNum, U_Quantity) of
                            ' requisition detail rows from confirmed ("Y") requisitions for
                            ' PrtDate with the matching Replace flag and a non-empty U_WhsCode.
                            ' Every row is tagged with the warehouse from Get_WarehouseCode("D",
                            ' ""), so the table only ever holds the latest run.
                            QuerySql = " delete Prd_Issue " & vbLf _
                                       & " Insert into Prd_Issue([ProDoc],[ProLine],[ItemCode] ,[IssueQty],[WareHouse]) " & vbLf _
                                       & " SELECT  t0.U_DocEntry,t0.U_LineNum,t0.U_ItemCode,t0.U_Quantity ,'" & PublicClass.PublicFun.Get_WarehouseCode("D", "") & "'   " & vbLf _
                                       & " FROM [@SJ_MMSISSE2] T0  left join [@SJ_MMSISSE] T1 ON T1.DocEntry = t0.DocEntry   " & vbLf _
                                       & " WHERE T1.U_PostDate  = '" & CStr(oForm.Items.Item("PrtDate").Specific.String).Replace("'", "''") & "'   AND ISNULL(T1.U_Status,'P') = 'Y' " & AddSql _
                                       & " and Isnull(t0.U_WhsCode,'') <> ''  "
                            PublicClass.PublicFun.Get_DataRow(QuerySql, GlobalObject.Connection, "")
                            GlobalObject.SboApplication.SetStatusBarMessage("统计完成，正在加载数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            ' Prd_Issue is read back joined to OITM for the item name and to WOR1
                            ' on order and line for the planned quantity, ordered by order and
                            ' line. That order becomes the Mat3 line order.
                            QuerySql = "SELECT	ISNULL(t0.[ProDoc],'') AS ProDoc, " & vbLf _
                                     & "		ISNULL(t0.[ProLine],'') AS ProLine, " & vbLf _
                                     & "		ISNULL(t0.[ItemCode],'') AS ItemCode , " & vbLf _
                                     & "		ISNULL(t1.[ItemName],'') AS ItemName , " & vbLf _
                                     & "		ISNULL(t0.[IssueQty],0) AS IssueQty , " & vbLf _
                                     & "		ISNULL(t2.[PlannedQty],0) AS PlannedQty , " & vbLf _
                                     & "		ISNULL(t0.[WareHouse],'') AS WareHouse  " & vbLf _
                                     & "FROM Prd_Issue t0   left JOIN oitm t1 ON t0.ItemCode = t1.ItemCode   " & vbLf _
                                     & "					LEFT JOIN WOR1 T2 ON T0.ProDoc = T2.DocEntry AND T0.ProLine = T2.LineNum  " & vbLf _
                                     & "ORDER BY ProDoc,ProLine "
                            Dim oDT1() As System.Data.DataRow
                            oDT1 = PublicClass.PublicFun.Get_DataRow(QuerySql, GlobalObject.Connection, "")

                            ' When Prd_Issue comes back empty, the current Mat3 lines are kept
                            ' unchanged and no message is shown.
                            If oDT1.Length > 0 Then
                                ' Mat3's data source is cleared only when there are new rows, so
                                ' an empty result cannot wipe existing apportion lines.
                                oDBDataSource3.Clear()
                                For i As Integer = 0 To oDT1.Length - 1
                                    oDBDataSource3.InsertRecord(i)
                                    oDBDataSource3.SetValue("U_ProDoc", i, Trim(oDT1(i)("ProDoc")))
                                    oDBDataSource3.SetValue("U_ProLine", i, Trim(oDT1(i)("ProLine")))
                                    oDBDataSource3.SetValue("U_ItemCode", i, Trim(oDT1(i)("ItemCode")))
                                    oDBDataSource3.SetValue("U_ItemName", i, Trim(oDT1(i)("ItemName")))
                                    oDBDataSource3.SetValue("U_PlanUseQty", i, CDbl(oDT1(i)("PlannedQty")))
                                    ' The apportioned quantity from Prd_Issue becomes U_ActUseQty,
                                    ' the quantity the Issue button later posts for each order
                                    ' line.
                                    oDBDataSource3.SetValue("U_ActUseQty", i, CDbl(oDT1(i)("IssueQty")))
                                    oDBDataSource3.SetValue("U_Warehouse", i, Trim(oDT1(i)("WareHouse")))
                                Next
                                Mat3.LoadFromDataSource()
                                ' Moving from OK to update mode marks the form as changed, so the
                                ' new Mat3 lines are only stored when the user saves.
                                If oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                                    oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                                End If
                                GlobalObject.SboApplication.SetStatusBarMessage("分摊完成，加载成功!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            End If
                        End If

                    ElseIf pVal.ItemUID = "Issue" And pVal.BeforeAction = False Then
                        ' Issue posts one goods issue per production order from the saved Mat3
                        ' lines that are not yet issued. It runs a series of checks first, each of
                        ' which aborts with a message.
                        Dim UseQtySqlstr As String = ""
                        Dim oDoc As SAPbobsCOM.Documents
                        Dim oDataRow() As System.Data.DataRow
                        Dim oBON() As System.Data.DataRow
                        Dim oRows() As System.Data.DataRow
                        Dim oLines() As System.Data.DataRow
                        Dim QuerySql As String = ""
                        Dim sql As String = ""
                        Dim ProIssStr As String = ""
                        Dim itemLS As String = ""
                        Dim oDBDataSource1 As SAPbouiCOM.DBDataSource
                        Dim oDBDataSource2 As SAPbouiCOM.DBDataSource
                        Dim oDBDataSource3 As SAPbouiCOM.DBDataSource
                        ''检查订单是否取消，是否收货
                        If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                            GlobalObject.SboApplication.SetStatusBarMessage("请在确定模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        End If

                        ' No line with a positive quantity may point at a production order whose
                        ' OWOR status is "C". The first such order is reported.
                        QuerySql = "select distinct top 1 U_ProDoc  " & vbLf _
                                   & "from [@SJ_MMSMEIS3] t1 left join OWOR t2 on t1.U_ProDoc = t2.DocEntry  " & vbLf _
                                   & "where t1.DocEntry = '" & Trim(oForm.Items.Item("DocEntry").Specific.String) & "' and t2.Status = 'C' and t1.U_ActUseQty > 0 "
                        GlobalObject.RecordSet = PublicClass.PublicFun.Get_DataRow(QuerySql, GlobalObject.Connection, "")
                        If GlobalObject.RecordSet.Length > 0 Then
                            GlobalObject.SboApplication.SetStatusBarMessage("合并发料存在取消的生产订单：【'" & GlobalObject.RecordSet(0)(0) & "'】!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        End If

                        ' Every production order with a positive quantity must already have
                        ' received output (CmpltQty not 0).
                        QuerySql = "select distinct top 1 U_ProDoc   " & vbLf _
                                   & "from [@SJ_MMSMEIS3] t1 left join OWOR t2 on t1.U_ProDoc = t2.DocEntry  " & vbLf _
                                   & "where t1.DocEntry = '" & Trim(oForm.Items.Item("DocEntry").Specific.String) & "' and t2.CmpltQty  = 0  and t1.U_ActUseQty > 0 "
                        GlobalObject.RecordSet = PublicClass.PublicFun.Get_DataRow(QuerySql, GlobalObject.Connection, "")
                        If GlobalObject.RecordSet.Length > 0 Then
                            GlobalObject.SboApplication.SetStatusBarMessage("合并发料存在收货数量为0的生产订单：【'" & GlobalObject.RecordSet(0)(0) & "'】!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        End If

                        ''检查重复的生产订单
                        QuerySql = "select " & vbLf _
                                   & "cast(U_ProDoc as nvarchar(10)) + '*' +   cast(U_ProLine as nvarchar(10))" & vbLf _
                                   & "from [@SJ_MMSMEIS3] t1 left join OWOR t2 on t1.U_ProDoc = t2.DocEntry " & vbLf _
                                   & "where t1.DocEntry = '" & Trim(oForm.Items.Item("DocEntry").Specific.String) & "' and t1.U_ActUseQty > 0" & vbLf _
                                   & "group by cast(U_ProDoc as nvarchar(10)) + '*' +   cast(U_ProLine as nvarchar(10))" & vbLf _
                                   & "having  count(cast(U_ProDoc as nvarchar(10)) + '*' +   cast(U_ProLine as nvarchar(10))) > 1"
                        ' The same order and line pair may appear only once among the positive
                        ' lines. Pairs are compared as text of the form order*line, so 101*2
                        ' listed twice is rejected.
                        GlobalObject.RecordSet = PublicClass.PublicFun.Get_DataRow(QuerySql, GlobalObject.Connection, "")
                        If GlobalObject.RecordSet.Length > 0 Then
                            GlobalObject.SboApplication.SetStatusBarMessage("合并发料存在重复生产订单：【'" & GlobalObject.RecordSet(0)(0) & "'】!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        End If

                        ' PrtDate is required because it becomes the posting date of every goods
                        ' issue.
                        If (Trim(oForm.Items.Item("PrtDate").Specific.String) = "") Then
                            GlobalObject.SboApplication.SetStatusBarMessage("收发登记日期不能为空!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        End If
                        ' A document already completed ("Y") or cancelled ("C") in the database
                        ' cannot be issued again. The Status combo is also checked for "Y".
                        QuerySql = "SELECT TOP 1 1 From [@SJ_MMSMEIS] WHERE DocEntry = '" & Trim(oForm.Items.Item("DocEntry").Specific.String) & "' AND ISNULL(U_Status,'P')= 'Y' "
                        GlobalObject.RecordSet = PublicClass.PublicFun.Get_DataRow(QuerySql, GlobalObject.Connection, "")
                        If GlobalObject.RecordSet.Length > 0 Then
                            GlobalObject.SboApplication.SetStatusBarMessage("该单据已发料完成!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        End If

                        QuerySql = "SELECT TOP 1 1 From [@SJ_MMSMEIS] WHERE DocEntry = '" & Trim(oForm.Items.Item("DocEntry").Specific.String) & "' AND ISNULL(U_Status,'P')= 'C' "
                        GlobalObject.RecordSet = PublicClass.PublicFun.Get_DataRow(QuerySql, GlobalObject.Connection, "")
                        If GlobalObject.RecordSet.Length > 0 Then
                            GlobalObject.SboApplication.SetStatusBarMessage("该单据已取消不能进行发料!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        End If

                        If Trim(oForm.Items.Item("Status").Specific.selected.value) = "Y" Then
                            GlobalObject.SboApplication.SetStatusBarMessage("该单据已发料完成!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        End If


                        ' Stock is checked before posting. For lines not yet issued and of an item
                        ' category that is issued (not 粉块, or 粉块 with PrcrmntMtd "B"), quantities
                        ' are summed per item and warehouse and compared with OITW.OnHand. The
                        ' first pair where the sum exceeds stock is reported. For example, 60 + 50
                        ' needed against 100 on hand fails.
                        QuerySql = "SELECT TOP 1 T0.U_ItemCode,T0.U_Warehouse   " & vbLf _
                                   & "FROM (      " & vbLf _
                                   & "		SELECT U_ItemCode ,U_Warehouse ,SUM(ISNULL(U_ActUseQty,0)) SUMActUseQty     " & vbLf _
                                   & "		FROM [@SJ_MMSMEIS3]  IT0 INNER JOIN OITM IT1 ON IT0.U_ItemCode = IT1.ItemCode    " & vbLf _
                                   & "		WHERE IT0.DocEntry =  '" & Trim(oForm.Items.Item("DocEntry").Specific.string) & "' AND ISNULL(IT0.U_HasPick,'N') = 'N'  AND (ISNULL(IT1.U_CateA,'') <> '粉块' OR  (ISNULL(IT1.U_CateA,'') = '粉块'  AND IT1.PrcrmntMtd = 'B')) AND  ISNULL(U_ItemCode,'') <> '' AND ISNULL(U_Warehouse,'') <> ''   " & vbLf _
                                   & "		GROUP BY  U_ItemCode,U_Warehouse      " & vbLf _
                                   & "	   ) T0       " & vbLf _
                                   & "	   INNER JOIN       " & vbLf _
                                   & "	   (      " & vbLf _
                                   & "		SELECT ItemCode,WhsCode,OnHand       " & vbLf _
                                   & "		FROM OITW      " & vbLf _
                                   & "		) T1 ON T0.U_ItemCode = T1.ItemCode AND T0.U_Warehouse = T1.WhsCode      " & vbLf _
                                   & "WHERE T0.SUMActUseQty > T1.OnHand "
                        oRows = PublicClass.PublicFun.Get_DataRow(QuerySql, GlobalObject.Connection, "")
                        If oRows.Length > 0 Then
                            GlobalObject.SboApplication.SetStatusBarMessage("库存不足!  物料[" & Trim(oRows(0)(0)) & "]在仓库[" & Trim(oRows(0)(1)) & "]库存不足以支持本次发料所需总数量!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        End If
                        ' A final confirmation is asked. Answering no leaves the document
                        ' untouched.
                        If PublicClass.PublicFun.Set_MsgBox(GlobalObject.SboApplication, GlobalObject.SBOLanguage, "数据效验完毕，是确定发料?", _
                                     "Do you want to Create delivery?", _
                                     "是", "否", "Yes", "No") Then
                        Else
                            BubbleEvent = False
                            Exit Sub
                        End If
                        oMat = oForm.Items.Item("Mat2").Specific

                        oDBDataSource1 = oForm.DataSources.DBDataSources.Item("@SJ_MMSMEIS1")
                        oDBDataSource2 = oForm.DataSources.DBDataSources.Item("@SJ_MMSMEIS2")
                        oDBDataSource3 = oForm.DataSources.DBDataSources.Item("@SJ_MMSMEIS3")

                        ' The distinct production orders that still have positive, not yet issued
                        ' lines and are not cancelled drive the outer loop, in ascending order.
                        ProIssStr = "SELECT DISTINCT t1.U_ProDoc  " & vbLf _
                                    & "FROM [@SJ_MMSMEIS3] t1 left join OWOR t2 on t1.U_ProDoc = t2.DocEntry    " & vbLf _
                                    & "WHERE t1.DocEntry  = '" & Trim(oForm.Items.Item("DocEntry").Specific.String) & "'  " & vbLf _
                                    & "	AND ISNULL(U_ProDoc,'') <> ''  AND ISNULL(U_ActUseQty,0)>0   AND ISNULL(U_HasPick,'N') = 'N' and t2.Status <> 'C'  " & vbLf _
                                    & "ORDER BY U_ProDoc "
                        oDataRow = PublicClass.PublicFun.Get_DataRow(ProIssStr, GlobalObject.Connection, "")
                        If oDataRow.Length > 0 Then
                            ' SetCompany is called once for the whole run. The Recordset is reused
                            ' for the status updates made inside each order's transaction.
                            PublicClass.PublicFun.SetCompany(True, GlobalObject.SboApplication, GlobalObject.SboCompany)

                            Dim oRecordsSetFirst As SAPbobsCOM.Recordset = GlobalObject.SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

                            Try

                                For i As Integer = 0 To oDataRow.Length - 1
                                    ' Each order runs in its own transaction. If a later order
                                    ' fails, earlier orders stay issued and their lines stay
                                    ' flagged, so a new Issue run only picks up the lines still at
                                    ' U_HasPick "N".
                                    GlobalObject.SboCompany.StartTransaction()
                                    GlobalObject.SboApplication.SetStatusBarMessage("正在基于订单 - [" & Trim(oDataRow(i)("U_ProDoc")) & "]  发料  进度 - 【" & (i + 1).ToString & "/" & oDataRow.Length.ToString & "】!", SAPbouiCOM.BoMessageTime.bmt_Short, False)

                                    ' Within an order, lines are grouped by item. Each distinct
                                    ' item not yet issued with a positive quantity is processed in
                                    ' turn.
                                    QuerySql = "SELECT DISTINCT U_ItemCode  FROM [@SJ_MMSMEIS3] 	WHERE DocEntry =  '" & Trim(oForm.Items.Item("DocEntry").Specific.string) & "' AND U_ProDoc = '" & Trim(oDataRow(i)("U_ProDoc")) & "'  AND ISNULL(U_ItemCode,'') <> ''  AND ISNULL(U_HasPick,'N') = 'N' AND ISNULL(U_ActUseQty,0)>0 "
                                    oRows = PublicClass.PublicFun.Get_DataRow(QuerySql, GlobalObject.Connection, "")

                                    If oRows.Length > 0 Then
                                        ' One goods issue (oInventoryGenExit) document collects
                                        ' the lines of every item of this order. It is dated
                                        ' PrtDate and its comment names the combined issue
                                        ' DocEntry.
                                        oDoc = GlobalObject.SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oInventoryGenExit)

                                        oDoc.DocDate = CDate(oForm.Items.Item("PrtDate").Specific.String)
                                        oDoc.Comments = "基于 合并发料单 " & Trim(oForm.Items.Item("DocEntry").Specific.String) & "."
                                        itemLS = ""
                                        Dim DocNo As Integer
                                        For j As Integer = 0 To oRows.Length - 1
                                            ' Each item's management method (MngMethod), category
                                            ' (U_CateA) and procurement method (PrcrmntMtd) decide
                                            ' how it is issued. 粉块 items not bought ("B") are
                                            ' skipped entirely, leaving their lines unflagged.
                                            QuerySql = "select ISNULL(MngMethod,''),ISNULL(U_CateA,''),ISNULL(PrcrmntMtd,'') from oitm where ItemCode = '" & Trim(oRows(j)("U_ItemCode")) & "'"
                                            GlobalObject.RecordSet = PublicClass.PublicFun.Get_DataRow(QuerySql, GlobalObject.Connection, "")
                                            If (Trim(GlobalObject.RecordSet(0)(1)) <> "粉块" OrElse (Trim(GlobalObject.RecordSet(0)(1)) = "粉块" AndAlso Trim(GlobalObject.RecordSet(0)(2)) = "B")) AndAlso Trim(GlobalObject.RecordSet(0)(0)) = "A" Then
                                                ' Items whose MngMethod is "A" take the batch path.
                                                ' All not-yet-issued lines of this order and item
                                                ' are read with their LineId, so they can be flagged
                                                ' after posting.
                                                UseQtySqlstr = "SELECT U_ItemCode,U_ProDoc,U_ProLine,U_ActUseQty,U_Warehouse,LineId FROM [@SJ_MMSMEIS3]	WHERE DocEntry = '" & Trim(oForm.Items.Item("DocEntry").Specific.string) & "' AND U_ProDoc = '" & Trim(oDataRow(i)("U_ProDoc")) & "' AND U_ItemCode =  '" & Trim(oRows(j)("U_ItemCode")) & "'  AND ISNULL(U_HasPick,'N') = 'N' "
                                                oLines = PublicClass.PublicFun.Get_DataRow(UseQtySqlstr, GlobalObject.Connection, "")
                                                If oLines.Length > 0 Then
                                                    Dim BatchIndex As Integer = 0
                                                    Dim SumBO As Double = 0
                                                    Dim Inquan As Double = 0
                                                    ' Available batches of the item are read from the
                                                    ' warehouse given by Get_WarehouseCode("D", ""),
                                                    ' with quantity > 0 and ordered by batch number.
                                                    ' They are consumed in that order across all lines
                                                    ' of the item.
                                                    sql = " select t2.DistNumber, t1.Quantity from OBTQ t1 left join OBTN t2 on t1.ItemCode = t2.ItemCode and t1.SysNumber = t2.SysNumber " & vbLf _
                                                        & " where t1.Quantity > 0 and t1.WhsCode = '" & Trim(PublicClass.PublicFun.Get_WarehouseCode("D", "")) & "' and t1.ItemCode = '" & Trim(oRows(j)("U_ItemCode")) & "' Order by t2.DistNumber "
                                                    oBON = PublicClass.PublicFun.Get_DataRow(sql, GlobalObject.Connection, "")
                                                    ' Each line is based on its production order line,
                                                    ' with BaseType "202", using the apportioned
                                                    ' quantity and the line's warehouse.
                                                    For k As Integer = 0 To oLines.Length - 1
                                                        oDoc.Lines.BaseEntry = Trim(oLines(k)("U_ProDoc"))
                                                        oDoc.Lines.BaseLine = Trim(oLines(k)("U_ProLine"))
                                                        oDoc.Lines.BaseType = "202"
                                                        oDoc.Lines.Quantity = oLines(k)("U_ActUseQty")
                                                        oDoc.Lines.WarehouseCode = Trim(oLines(k)("U_Warehouse"))
                                                        Inquan = oLines(k)("U_ActUseQty")
                                                        ' BatchIndex is the current batch and SumBO the
                                                        ' amount already taken from it, both carried across
                                                        ' lines. With batches A=5 and B=10 and lines needing
                                                        ' 3 then 4: the first line takes 3 from A (SumBO 3).
                                                        ' The second line finds only 2 left in A, takes 2,
                                                        ' moves on to B and takes the remaining 2 there.
                                                        For m As Integer = BatchIndex To oBON.Length - 1
                                                            If Inquan <= (oBON(BatchIndex)("Quantity") - SumBO) AndAlso Inquan > 0 Then
                                                                oDoc.Lines.BatchNumbers.BatchNumber = oBON(BatchIndex)(0)
                                                                oDoc.Lines.BatchNumbers.Quantity = Inquan
                                                                SumBO = Inquan + SumBO
                                                                Inquan = 0
                                                                ' The line is closed with Lines.Add only once its
                                                                ' whole quantity is covered by batches, which starts
                                                                ' a fresh line for the next order line.
                                                                oDoc.Lines.Add()
                                                                Exit For
                                                            ElseIf Inquan > (oBON(BatchIndex)("Quantity") - SumBO) Then
                                                                oDoc.Lines.BatchNumbers.BatchNumber = oBON(BatchIndex)(0)
                                                                oDoc.Lines.BatchNumbers.Quantity = oBON(BatchIndex)("Quantity") - SumBO
                                                                Inquan = Math.Round(Inquan - (oBON(BatchIndex)("Quantity") - SumBO), 6)
                                                                SumBO = 0
                                                                If Inquan <> 0 Then
                                                                    oDoc.Lines.BatchNumbers.Add()
                                                                End If
                                                                BatchIndex += 1
                                                            End If
                                                        Next
                                                        ' Each handled line's LineId is collected for the
                                                        ' U_HasPick update after the document posts.
                                                        itemLS = itemLS & Trim(oLines(k)("LineId")) & ","
                                                    Next
                                                End If
                                            ElseIf (Trim(GlobalObject.RecordSet(0)(1)) <> "粉块" OrElse (Trim(GlobalObject.RecordSet(0)(1)) = "粉块" AndAlso Trim(GlobalObject.RecordSet(0)(2)) = "B")) AndAlso Trim(GlobalObject.RecordSet(0)(0)) <> "A" Then
                                                ' Items whose MngMethod is not "A" get one plain
                                                ' document line per Mat3 line, with no batch
                                                ' assignment.
                                                UseQtySqlstr = "SELECT U_ItemCode,U_ProDoc,U_ProLine,U_ActUseQty,U_Warehouse,LineId FROM [@SJ_MMSMEIS3]	WHERE DocEntry = '" & Trim(oForm.Items.Item("DocEntry").Specific.string) & "' AND U_ProDoc = '" & Trim(oDataRow(i)("U_ProDoc")) & "' AND U_ItemCode =  '" & Trim(oRows(j)("U_ItemCode")) & "'  AND ISNULL(U_HasPick,'N') = 'N' "
                                                oLines = PublicClass.PublicFun.Get_DataRow(UseQtySqlstr, GlobalObject.Connection, "")
                                                If oLines.Length > 0 Then
                                                    For k As Integer = 0 To oLines.Length - 1
                                                        oDoc.Lines.BaseEntry = Trim(oLines(k)("U_ProDoc"))
                                                        oDoc.Lines.BaseLine = Trim(oLines(k)("U_ProLine"))
                                                        oDoc.Lines.BaseType = "202"
                                                        oDoc.Lines.Quantity = oLines(k)("U_ActUseQty")
                                                        oDoc.Lines.WarehouseCode = Trim(oLines(k)("U_Warehouse"))
                                                        oDoc.Lines.Add()
                                                        itemLS = itemLS & Trim(oLines(k)("LineId")) & ","
                                                    Next
                                                End If
                                            End If
                                        Next
                                        ' The LineIds become an SQL IN list closed by '' so the
                                        ' trailing comma stays valid. For example, LineIds 3 and 4
                                        ' give (3,4,'').
                                        itemLS = "(" & itemLS & "'')"
                                        DocNo = 0

                                        ' If the document fails, the current order's transaction
                                        ' is rolled back and the run stops. Orders already
                                        ' committed stay issued.
                                        If oDoc.Add <> 0 Then
                                            Dim etString As String = ""
                                            Dim errCode As Integer = 0
                                            GlobalObject.SboCompany.GetLastError(errCode, etString)
                                            GlobalObject.SboCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                                            GlobalObject.SboApplication.MessageBox("创建失败!  " & etString, 1, "Ok", "", "")
                                            Exit Sub
                                        End If

                                        Try
                                            ' GetNewObjectCode returns the key of the issue just
                                            ' added, which is stored as U_PickDoc on the flagged
                                            ' lines.
                                            GlobalObject.SboCompany.GetNewObjectCode(DocNo)

                                            oForm.Freeze(True)

                                            Dim DocEntry1 As String = Trim(oForm.Items.Item("DocNum").Specific.String)
                                            Dim oDBDataSource As SAPbouiCOM.DBDataSource
                                            oDBDataSource = oForm.DataSources.DBDataSources.Add("@SJ_MMSMEIS")
                                            ' Within the same transaction, the lines just posted
                                            ' are marked U_HasPick "Y" with their issue document
                                            ' number. This is how later checks and runs recognise
                                            ' lines already issued.
                                            QuerySql = "UPDATE [@SJ_MMSMEIS3] SET U_HasPick = 'Y', U_PickDoc = '" & DocNo.ToString & "' WHERE DocEntry = '" & DocEntry1.Replace("'", "''") & "' AND LineId IN " & itemLS & " "
                                            oRecordsSetFirst.DoQuery(QuerySql)
                                            GlobalObject.SboCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit)
                                        Catch ex As Exception
                                            GlobalObject.SboCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                                            GlobalObject.SboApplication.MessageBox("发料失败！" & ex.Message, 1, "Ok", "", "")
                                        Finally
                                            oForm.Freeze(False)
                                        End Try
                                    End If
                                Next
                                ' After all orders, the header is set to "Y" in the database. The
                                ' form is reopened through find mode on its DocNum so the updated
                                ' data and status are shown, and both matrices are locked.
                                Dim DocNum As String = Trim(oForm.Items.Item("DocNum").Specific.String)
                                QuerySql = "UPDATE [@SJ_MMSMEIS] SET U_Status = 'Y' WHERE DocNum = '" & DocNum.Replace("'", "''") & "' "
                                PublicClass.PublicFun.RecordSet(QuerySql, GlobalObject.Connection, "")
                                oForm.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE
                                oForm.Items.Item("DocNum").Enabled = True
                                oForm.Items.Item("DocNum").Specific.String = DocNum
                                oForm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                oForm.Items.Item("Mat2").Enabled = False
                                oForm.Items.Item("Mat1").Enabled = False
                                GlobalObject.SboApplication.MessageBox("发料完成!  ", 1, "Ok", "", "")
                            Catch ex As Exception
                                ' Any exception that escapes the per-order block ends the run with
                                ' a rollback call and an error message, and cancels the click.
                                GlobalObject.SboCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                                GlobalObject.SboApplication.MessageBox("发料失败！" & ex.Message, 1, "Ok", "", "")
                                BubbleEvent = False
                                Exit Sub
                            End Try
                        Else
                            GlobalObject.SboApplication.SetStatusBarMessage("无可发料数据!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        End If
                    ElseIf pVal.BeforeAction = False And pVal.ItemUID = "Mat1" Then
                        Dim oMat1 As SAPbouiCOM.Matrix
                        oMat1 = oForm.Items.Item("Mat1").Specific
                        oMat2 = oForm.Items.Item("Mat2").Specific

                        ' Clicking a row within the visible range of Mat1 selects that row and
                        ' clears any selection in Mat2, so one row is highlighted across the two
                        ' matrices.
                        If pVal.Row > 0 And pVal.Row <= oMat1.VisualRowCount Then
                            PublicClass.PublicFun.Item_Click_MatrixRow("Mat1", oForm, pVal.Row)
                            oMat2.ClearSelections()
                        End If

                    ElseIf pVal.BeforeAction = False And pVal.ItemUID = "Mat2" Then
                        Dim oMat1 As SAPbouiCOM.Matrix
                        oMat1 = oForm.Items.Item("Mat1").Specific
                        oMat2 = oForm.Items.Item("Mat2").Specific

                        ' The same rule holds in reverse: a Mat2 row selection clears the Mat1
                        ' selection.
                        If pVal.Row > 0 And pVal.Row <= oMat2.VisualRowCount Then
                            PublicClass.PublicFun.Item_Click_MatrixRow("Mat2", oForm, pVal.Row)
                            oMat1.ClearSelections()
                        End If
                    ElseIf pVal.BeforeAction = False And pVal.ItemUID = "Mat3" Then
                        Dim omat3 As SAPbouiCOM.Matrix
                        omat3 = oForm.Items.Item("Mat3").Specific
                        ' Mat3 row clicks only select the row, leaving the other matrices as they
                        ' are.
                        If pVal.Row > 0 And pVal.Row <= omat3.VisualRowCount Then
                            PublicClass.PublicFun.Item_Click_MatrixRow("Mat3", oForm, pVal.Row)
                        End If
                    ElseIf pVal.BeforeAction = False And pVal.ItemUID = "F1" Then
                        ' Tabs F1 and F2 switch the form between pane levels 1 and 2, which
                        ' decides which items are shown.
                        oForm.PaneLevel = 1
                    ElseIf pVal.BeforeAction = False And pVal.ItemUID = "F2" Then
                        oForm.PaneLevel = 2
                    ElseIf pVal.BeforeAction = False And pVal.ItemUID = "Cancel" Then
                        Dim QuerySql As String = ""
                        ' Cancel is refused for a document already cancelled ("C") or completed
                        ' ("Y"), and for one with any Mat3 line already issued.
                        QuerySql = "SELECT TOP 1 1 From [@SJ_MMSMEIS] WHERE DocEntry = '" & Trim(oForm.Items.Item("DocEntry").Specific.String).Replace("'", "''") & "' AND ISNULL(U_Status,'P')= 'C' "
                        GlobalObject.RecordSet = PublicClass.PublicFun.Get_DataRow(QuerySql, GlobalObject.Connection, "")
                        If GlobalObject.RecordSet.Length > 0 Then
                            GlobalObject.SboApplication.SetStatusBarMessage("该单据已取消不能重复取消!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        End If
                        QuerySql = "SELECT TOP 1 1 From [@SJ_MMSMEIS] WHERE DocEntry = '" & Trim(oForm.Items.Item("DocEntry").Specific.String).Replace("'", "''") & "' AND ISNULL(U_Status,'P')= 'Y' "
                        GlobalObject.RecordSet = PublicClass.PublicFun.Get_DataRow(QuerySql, GlobalObject.Connection, "")
                        If GlobalObject.RecordSet.Length > 0 Then
                            GlobalObject.SboApplication.SetStatusBarMessage("该单据已发料完成，不能取消!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        End If
                        ''检查是否已发料，有发料不允许取消，重新选择数据


                        QuerySql = "SELECT TOP 1 1 From [@SJ_MMSMEIS3] WHERE DocEntry = '" & Trim(oForm.Items.Item("DocEntry").Specific.String).Replace("'", "''") & "' AND ISNULL(U_HasPick,'N')= 'Y' "
                        GlobalObject.RecordSet = PublicClass.PublicFun.Get_DataRow(QuerySql, GlobalObject.Connection, "")
                        If GlobalObject.RecordSet.Length > 0 Then
                            GlobalObject.SboApplication.SetStatusBarMessage("该单据已发料，请检查行数据!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        End If

                        ' After confirmation the cancel runs as one SQL batch made of two UPDATE
                        ' statements.
                        If PublicClass.PublicFun.Set_MsgBox(GlobalObject.SboApplication, GlobalObject.SBOLanguage, "是否要取消当前发料单?", _
                                                               "Do you want to Create delivery?", _
                                                               "是", "否", "Yes", "No") Then
                            Try
                                oForm.Freeze(True)

                                Dim DocNum As String = Trim(oForm.Items.Item("DocNum").Specific.String)
                                ' The header becomes "C". The requisitions of the same posting
                                ' date and Replace flag that are not cancelled are set back to
                                ' "P", so they can be loaded into a new combined issue.
                                QuerySql = "UPDATE  [@SJ_MMSMEIS] SET    U_Status = 'C' WHERE  DocNum = '" & DocNum.Replace("'", "''") & "' "
                                If oForm.Items.Item("Replace").Specific.Checked = True Then
                                    QuerySql = QuerySql & "UPDATE [@SJ_MMSISSE] SET U_Status = 'P' WHERE U_PostDate = (SELECT U_PrtDate FROM [@SJ_MMSMEIS] WHERE  DocNum = '" & DocNum.Replace("'", "''") & "') AND U_Status <> 'C' AND ISNULL(U_Replace,'N') = 'Y'"
                                Else
                                    QuerySql = QuerySql & "UPDATE [@SJ_MMSISSE] SET U_Status = 'P' WHERE U_PostDate = (SELECT U_PrtDate FROM [@SJ_MMSMEIS] WHERE  DocNum = '" & DocNum.Replace("'", "''") & "') AND U_Status <> 'C' AND ISNULL(U_Replace,'N') <> 'Y'"
                                End If

                                PublicClass.PublicFun.RecordSet(QuerySql, GlobalObject.Connection, "")
                                ' The document is reloaded through find mode on its DocNum so the
                                ' form shows the cancelled state. The freeze is always released in
                                ' the Finally block, even on failure.
                                oForm.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE
                                oForm.Items.Item("DocNum").Enabled = True
                                oForm.Items.Item("DocNum").Specific.String = DocNum
                                oForm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                GlobalObject.SboApplication.SetStatusBarMessage("取消成功!", SAPbouiCOM.BoMessageTime.bmt_Short, False)

                            Catch ex As Exception
                            Finally
                                oForm.Freeze(False)
                            End Try
                        Else
                            BubbleEvent = False
                            Exit Sub
                        End If
                    End If
            End Select
        Catch ex As Exception
            GlobalObject.SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub
    ''' <summary>
    ''' After a document is loaded, the editable matrices follow the Status combo. "P" leaves both
    ''' editable, "A" only Mat1, and "B" neither. Any other status keeps whatever state the matrices
    ''' had.
    ''' </summary>
    Sub FormDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        oForm = GlobalObject.SboApplication.Forms.Item(BusinessObjectInfo.FormUID)

        If Not BusinessObjectInfo.BeforeAction And BusinessObjectInfo.EventType = SAPbouiCOM.BoEventTypes.et_FORM_DATA_LOAD Then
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
    ''' Menu handler for this form, acting on the active form. It toggles menus 1282 and 1281
    ''' against each other and resets the form through Set_FormData after 1282. After 1293 it tidies
    ''' Mat1 rows.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        oForm = GlobalObject.SboApplication.Forms.ActiveForm

        ' After menus 1288 to 1291 both 1282 and 1281 are enabled again.
        If (pVal.MenuUID = "1288" Or pVal.MenuUID = "1289" Or pVal.MenuUID = "1290" Or pVal.MenuUID = "1291") And pVal.BeforeAction = False Then
            oForm.EnableMenu("1282", True)
            oForm.EnableMenu("1281", True)
        ElseIf pVal.MenuUID = "1282" And pVal.BeforeAction = False Then
            ' After menu 1282 that menu is disabled and 1281 enabled, and Set_FormData clears the
            ' matrices and fills the default header fields.
            oForm.EnableMenu("1282", False)
            oForm.EnableMenu("1281", True)
            Set_FormData(oForm)
        ElseIf pVal.MenuUID = "1281" And pVal.BeforeAction = False Then
            oForm.EnableMenu("1282", True)
            oForm.EnableMenu("1281", False)
        ElseIf pVal.MenuUID = "1293" And pVal.BeforeAction = False Then
            Try
                Dim oDBDataSource1 As SAPbouiCOM.DBDataSource
                Dim Mat1 As SAPbouiCOM.Matrix
                Mat1 = oForm.Items.Item("Mat1").Specific
                ' Mat1 is flushed first so that edits made on screen are part of the cleanup.
                Mat1.FlushToDataSource()
                oDBDataSource1 = oForm.DataSources.DBDataSources.Item("@SJ_MMSMEIS1")
                Dim i As Integer = 0
                ' Records with an empty U_ProDoc are removed, except the last record, and the rest
                ' are renumbered through VisOrder from 1. For example, four records 101, empty,
                ' 102, empty become 101, 102, empty with VisOrder 1, 2, 3. i only advances when a
                ' record is kept, because removal shifts the next record into place i.
                If oDBDataSource1.Size > 1 Then
                    While (i < oDBDataSource1.Size)
                        If i <> (oDBDataSource1.Size - 1) AndAlso Trim(oDBDataSource1.GetValue("U_ProDoc", i)) = "" Then
                            oDBDataSource1.RemoveRecord(i)
                        Else
                            oDBDataSource1.SetValue("VisOrder", i, i + 1)
                            i = i + 1
                        End If
                    End While
                ElseIf oDBDataSource1.Size = 1 Then
                    ' A single record is only renumbered, even if its order is empty.
                    oDBDataSource1.SetValue("VisOrder", i, i + 1)
                End If

                ' The matrix is reloaded so the screen matches the cleaned data source.
                Mat1.LoadFromDataSource()
            Catch ex As Exception

            End Try
        End If
    End Sub
    ''' <summary>
    ''' Resets the form for a new entry: empty matrices, both editable, the current user name and
    ''' date written through Set_ItemValue, and the first pane with tab F1 clicked. The Finally
    ''' block always unfreezes and shows the form, even if a step fails.
    ''' </summary>
    Private Sub Set_FormData(ByVal oForm As SAPbouiCOM.Form)
        Try
            oForm.Freeze(True)
            Dim oMat1 As SAPbouiCOM.Matrix
            Dim oMat2 As SAPbouiCOM.Matrix
            oMat1 = oForm.Items.Item("Mat1").Specific
            oMat2 = oForm.Items.Item("Mat2").Specific
            oMat1.Clear()
            oMat2.Clear()
            oMat1.AutoResizeColumns()
            oMat2.AutoResizeColumns()
            oForm.Items.Item("Mat1").Enabled = True
            oForm.Items.Item("Mat2").Enabled = True
            ' The user name of the company session fills DocUser and the client's current time
            ' fills DocDate. Both calls pass "WL_XL" to Set_ItemValue.
            PublicClass.PublicFun.Set_ItemValue("DocUser", oForm, GlobalObject.SboApplication.Company.UserName, "WL_XL")
            PublicClass.PublicFun.Set_ItemValue("DocDate", oForm, DateTime.Now, "WL_XL")
            oForm.PaneLevel = 1
            oForm.Items.Item("F1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
        Catch ex As Exception
        Finally
            oForm.Freeze(False)
            oForm.Visible = True
        End Try
    End Sub
    ''' <summary>
    ''' Opens the form from the embedded XML resource named by docFormXml, before the menu's default
    ''' action, and sets its modes from the user's rights.
    ''' </summary>
    Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, docFormXml As String, bModule As Boolean)
        Dim oForm As SAPbouiCOM.Form
        Dim xmlDoc As New Xml.XmlDocument
        If pVal.BeforeAction Then
            oForm = PublicClass.PublicFun.FormCreate(GlobalObject.SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(docFormXml), GlobalObject.FormCount, "")

            ' Super users, and other users whose MPS_MEIS right is "F", get every form mode and a
            ' reset form. Any other user gets the form in OK mode with view-only modes plus mode
            ' value 4.
            If PublicClass.PublicFun.Check_IsSuperUser(GlobalObject.SboApplication.Company.UserName, GlobalObject.Connection) = False Then
                If PublicClass.PublicFun.Get_FormRight("MPS_MEIS", GlobalObject.SboApplication.Company.UserName, GlobalObject.Connection) = "F" Then
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_All
                    Set_FormData(oForm)
                Else
                    oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_View
                    oForm.SupportedModes += 4
                End If
            Else
                Set_FormData(oForm)
            End If

            ' The form is made visible in every case, after its modes have been set.
            oForm.Visible = True
        End If
    End Sub
End Class
End Namespace
