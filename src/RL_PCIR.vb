' Drives an SAP Business One form whose header is bound to the @SJ_PCIR table and whose Mat1
' matrix is bound to @SJ_PCIR1 lines. ItemEvent keeps the good, concession and bad quantities
' consistent and stamps the check date and time when a result is chosen. It also fills matrix rows
' from choose-from-list picks, moves cell focus with the arrow keys, and opens linked forms.
' Parent and child forms are tied through the two GlobalObject link dictionaries, and the close
' handler uses those links to refresh and re-find the parent. MenuEvent_FormCreate builds the
' form, applies the user's rights, and seeds defaults through Set_FormData.
Imports PublicClass.PublicFun

Namespace MMS
Public Class RL_PCIR
    Inherits BaseForm

    Public Shared sProCode, sPvalRow As String
    ''' <summary>
    ''' Maps a form UniqueID to the PvalRow text that form held when it last saved. It is filled in
    ''' the before-save click and read in the close handler, so each form keeps its own row even
    ''' though sPvalRow is shared by all instances.
    ''' </summary>
    Private Shared PvalRows As New System.Collections.Generic.Dictionary(Of String, String)

    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)

        Dim oForm As SAPbouiCOM.Form
        ' Every branch below works on this form, apart from the branches that later point oForm at
        ' a newly created form.
        oForm = GlobalObject.SboApplication.Forms.Item(FormUID)

        '-----Form已打开时给特殊标记
        If GlobalObject.Form_ModuleHas.ContainsKey(pVal.FormUID) Then
            BubbleEvent = False
            GlobalObject.SboApplication.Forms.Item(GlobalObject.Form_ModuleHas(pVal.FormUID).ToString).Select()
        End If

        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_VALIDATE
                    If Not pVal.BeforeAction Then
                        If pVal.ItemChanged Then
                            '-----合格数量+让步数量≤生产数量  不合格数量 = 生产数量-合格数量-让步数量
                            If pVal.ItemUID = "GoodQty" Or pVal.ItemUID = "GoodQty2" Then
                                With oForm.DataSources.DBDataSources.Item("@SJ_PCIR")
                                    ' Bad = produced − (good + concession). For example, SQty 100,
                                    ' GoodQty 90 and GoodQty2 5 give U_LQty 5. CDbl on an empty or
                                    ' non-numeric box throws, and the outer Catch shows that error
                                    ' on the status bar. Division by zero is not raised for
                                    ' Double, so an SQty of 0 gives a rate of Infinity or NaN.
                                    .SetValue("U_LQty", 0, CDbl(oForm.Items.Item("SQty").Specific.string) - (CDbl(oForm.Items.Item("GoodQty").Specific.string) + CDbl(oForm.Items.Item("GoodQty2").Specific.string)))
                                    ' The rate uses the good quantity alone, not good plus
                                    ' concession, so the example above stores 90.
                                    .SetValue("U_PassRate", 0, CDbl(oForm.Items.Item("GoodQty").Specific.string) / CDbl(oForm.Items.Item("SQty").Specific.string) * 100)
                                End With
                            ElseIf pVal.ItemUID = "LQty" Then
                                With oForm.DataSources.DBDataSources.Item("@SJ_PCIR")
                                    ' This is the reverse case: editing the bad quantity rederives
                                    ' the good one. With SQty 100, GoodQty2 5 and LQty 10,
                                    ' U_GoodQty becomes 85.
                                    .SetValue("U_GoodQty", 0, CDbl(oForm.Items.Item("SQty").Specific.string) - (CDbl(oForm.Items.Item("GoodQty2").Specific.string) + CDbl(oForm.Items.Item("LQty").Specific.string)))
                                    .SetValue("U_PassRate", 0, CDbl(oForm.Items.Item("GoodQty").Specific.string) / CDbl(oForm.Items.Item("SQty").Specific.string) * 100)
                                End With
                            End If
                        End If
                    End If

                Case SAPbouiCOM.BoEventTypes.et_COMBO_SELECT
                    Dim oDBS_Head As SAPbouiCOM.DBDataSource, sHour As String = "", sMinute As String = ""
                    ' The hour and minute are padded to two digits so that the stored time is
                    ' always HHMM; 9:05 gives "0905". This runs on every combo select, even when
                    ' the combo is not FResult.
                    If Len(CStr(Now.Hour)) = 1 Then
                        sHour = "0" & CStr(Now.Hour)
                    Else
                        sHour = Now.Hour
                    End If
                    If Len(CStr(Now.Minute)) = 1 Then
                        sMinute = "0" & CStr(Now.Minute)
                    Else
                        sMinute = Now.Minute
                    End If
                    oDBS_Head = oForm.DataSources.DBDataSources.Item("@SJ_PCIR") '-----标题
                    If pVal.BeforeAction = False And pVal.ItemUID = "FResult" Then
                        ' Either result value stamps the current check time and the server-side
                        ' date, and any other value leaves both untouched.
                        If Trim(oDBS_Head.GetValue("U_FResult", 0)) = "N" Then '-----不合格时手动输入合格数量  
                            Dim sdate As String, oDBSource As SAPbouiCOM.DBDataSource
                            sdate = Get_NowDate(GlobalObject.Connection) ''--获取系统日期
                            oForm.Freeze(True)
                            Set_ItemValue_DBS("U_ChkTime", oForm, sHour + sMinute, "@SJ_PCIR")
                            Set_ItemValue_DBS("U_ChkDate", oForm, sdate, "@SJ_PCIR")
                            oDBSource = oForm.DataSources.DBDataSources.Item("@SJ_PCIR")
                            oForm.Freeze(False)
                        ElseIf Trim(oDBS_Head.GetValue("U_FResult", 0)) = "Y" Then '-----合格时自动带出合格数+让步的数量
                            Dim sdate As String, oDBSource As SAPbouiCOM.DBDataSource
                            sdate = Get_NowDate(GlobalObject.Connection) ''--获取系统日期
                            oForm.Freeze(True)
                            ' Finally unfreezes the form even when ChkQty cannot be converted, so
                            ' the form is not left frozen.
                            Try
                            Set_ItemValue_DBS("U_ChkTime", oForm, sHour + sMinute, "@SJ_PCIR")
                            Set_ItemValue_DBS("U_ChkDate", oForm, sdate, "@SJ_PCIR")
                            With oForm.DataSources.DBDataSources.Item("@SJ_PCIR") '-----标题
                                .SetValue("U_GoodQty", 0, CStr(CDbl(oForm.Items.Item("ChkQty").Specific.string)))
                                Set_ItemValue_DBS("U_ChkDate", oForm, sdate, "@SJ_PCIR")
                            End With
                            Finally
                            oForm.Freeze(False)
                            End Try
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                    Dim oMatJudge As SAPbouiCOM.Matrix
                    oMatJudge = oForm.Items.Item("Mat1").Specific
                    If Not pVal.BeforeAction Then

                        ' Each column is filled in its own Try, so a field that is missing from
                        ' the chosen record leaves only that cell empty and does not stop the
                        ' rest.
                        If pVal.ItemUID = "Mat1" And pVal.ColUID = "DetePro" Then
                            Try '------判定说明
                                oMatJudge.Columns.Item("DetePro").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Code")
                            Catch ex As Exception
                            End Try
                            Try '------检验标准
                                oMatJudge.Columns.Item("DeteName").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Name")
                            Catch ex As Exception
                            End Try
                            Try '------检验类别
                                oMatJudge.Columns.Item("DeteType").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_InspeType")
                            Catch ex As Exception
                            End Try
                            Try '------检验描述
                                oMatJudge.Columns.Item("DeteDesc").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_Remark")
                            Catch ex As Exception
                            End Try
                            Try '------结果类型
                                ' The result type column is a combo, so it is set by selecting the
                                ' chosen value instead of writing text into the cell.
                                oMatJudge.Columns.Item("FieldType").Cells.Item(pVal.Row).Specific.select(Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_FieldType"), SAPbouiCOM.BoSearchKey.psk_ByValue)
                            Catch ex As Exception
                            End Try

                            Try
                                ' After a pick that gives the row a code, one blank row is added
                                ' and the matrix is flushed to @SJ_PCIR1, so the next item can be
                                ' entered at once. The Finally puts focus back on the picked cell
                                ' whether or not the row was added.
                                If oMatJudge.VisualRowCount > 0 Then
                                    If Trim(oMatJudge.Columns.Item("DetePro").Cells.Item(pVal.Row).Specific.string) <> "" Then
                                        oMatJudge.AddRow(1)
                                        oMatJudge.FlushToDataSource()
                                    End If
                                End If
                            Catch ex As Exception
                            Finally
                                oMatJudge.Columns.Item("DetePro").Cells.Item(pVal.Row).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            End Try

                        ElseIf pVal.ItemUID = "CheckUser" Then '--------------------------检验员
                            Try
                                ' The inspector and defect-reason boxes take only the Code of the
                                ' chosen record, and a failure here is ignored.
                                oForm.Items.Item("CheckUser").Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Code")
                            Catch ex As Exception
                            End Try

                        ElseIf pVal.ItemUID = "BadRes" Then '--------------------------不合格原因
                            Try
                                oForm.Items.Item("BadRes").Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Code")
                            Catch ex As Exception
                            End Try

                        End If
                    End If

                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    If pVal.ItemUID = "CopyFrom" And pVal.BeforeAction = False Then
                        ' Copying from another document is allowed only while a new document is
                        ' being added; in any other mode the user gets a status message and
                        ' nothing opens.
                        If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                            GlobalObject.SboApplication.SetStatusBarMessage("请在添加模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            Exit Sub
                        Else
                            oForm = FormCreate(GlobalObject.SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("DRATETEC.采购订单列表.xml"), GlobalObject.FormCount, "")

                            ' Both directions of the link are recorded: parent to child, which
                            ' blocks the parent at the top of this handler, and child to parent,
                            ' which is used when the child closes. Dictionary.Add throws if the
                            ' parent already has a child, and the outer Catch reports that.
                            GlobalObject.Form_ModuleHas.Add(pVal.FormUID, oForm.UniqueID)
                            GlobalObject.Module_FormModuleHas.Add(oForm.UniqueID, pVal.FormUID)
                        End If
                    ElseIf pVal.ItemUID = "LChkPDoc" And pVal.BeforeAction = False Then

                        ' Single quotes in the typed document number are doubled before they are
                        ' placed in the SQL literal. The query returns at most one DocEntry, and
                        ' the linked form opens only when a matching row exists.
                        Dim sql As String = " select TOP 1 DocEntry from [@SJ_PURC] where DocEntry = '" & Replace(CStr(oForm.Items.Item("ChkPDoc").Specific.string), "'", "''") & "'"
                        GlobalObject.RecordSet = PublicClass.PublicFun.RecordSet(sql, GlobalObject.Connection)
                        If GlobalObject.RecordSet.Length > 0 Then
                            ' RecordSet(0)(0) is the first column of the first row, so the
                            ' DocEntry found above is passed to FormCreate_Mgs together with the
                            ' DocNum item name.
                            oForm = FormCreate_Mgs(GlobalObject.SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("DRATETEC.采购送检单.xml"), GlobalObject.RecordSet(0)(0), GlobalObject.FormCount, "", "DocNum")
                            oForm.Visible = True
                        End If

                    End If

                    ' This runs for the before-action click of any item, apart from the
                    ' after-action branches above, so oForm here is always the clicked form.
                    If pVal.BeforeAction = True Then
                        If pVal.ItemUID = "1" And ((oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE) Or (oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE)) Then
                            ' sPvalRow is Shared, so all open instances share one saved row. A
                            ' copy is kept per form, and the close handler of this form reads
                            ' that copy to reselect the row in its parent.
                            sPvalRow = Trim(oForm.Items.Item("PvalRow").Specific.String) '----选择行
                            PvalRows(oForm.UniqueID) = sPvalRow
                            ' Menu_Del_MatErrRow is given Mat1, its @SJ_PCIR1 table and the
                            ' U_DetePro field before the add or update goes ahead.
                            Menu_Del_MatErrRow("Mat1", "@SJ_PCIR1", oForm, "U_DetePro")
                        End If
                    End If

                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    If pVal.BeforeAction = True Then
                        ' This applies only when the closing form was opened as a child, meaning
                        ' it is listed in Module_FormModuleHas. Forms opened from the menu close
                        ' without touching any other form.
                        If GlobalObject.Module_FormModuleHas.ContainsKey(pVal.FormUID) Then
                            Dim MainForm As SAPbouiCOM.Form
                            Dim oMat As SAPbouiCOM.Matrix
                            Dim sTxt As String
                            ' The parent is looked up before the links are removed, because the
                            ' removal at the next steps needs that same entry.
                            MainForm = GlobalObject.SboApplication.Forms.Item(GlobalObject.Module_FormModuleHas(pVal.FormUID))
                            oMat = MainForm.Items.Item("Mat1").Specific
                            sTxt = Trim(MainForm.Items.Item("DocNum").Specific.String)
                            Dim sRow As String = ""
                            ' sRow stays empty when the closing form never saved a row, and the
                            ' reselect step is then skipped.
                            PvalRows.TryGetValue(pVal.FormUID, sRow)
                            ' The parent's entry is removed first because its key is read from
                            ' Module_FormModuleHas(pVal.FormUID), which is deleted on the
                            ' following line.
                            GlobalObject.Form_ModuleHas.Remove(GlobalObject.Module_FormModuleHas(pVal.FormUID).ToString)
                            GlobalObject.Module_FormModuleHas.Remove(pVal.FormUID)
                            Try
                                MainForm.Freeze(True)
                                MainForm.Refresh()
                                ' With no DocNum the parent is only refreshed. With a DocNum it is
                                ' reloaded by a find on that number, and the row saved by the closing
                                ' form is reselected.
                                If sTxt <> "" Then
                                    MainForm.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE
                                    MainForm.Items.Item("DocNum").Enabled = True
                                    MainForm.Items.Item("DocNum").Specific.String = sTxt
                                    ' Clicking button 1 while in find mode runs the search, which
                                    ' reloads the parent with the document whose DocNum was just
                                    ' typed in.
                                    MainForm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                    If sRow <> "" Then
                                        ' The saved row is text and is converted to the row number
                                        ' that SelectRow needs. If the conversion or selection
                                        ' fails, the empty Catch ignores it.
                                        oMat.SelectRow(sRow, True, True)
                                    End If
                                End If
                            Catch ex As Exception
                            Finally
                                ' The parent is always unfrozen here, even if the find or the row
                                ' selection failed.
                                MainForm.Freeze(False)
                            End Try
                        End If
                    End If

                Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                    If pVal.ItemUID = "1" And pVal.BeforeAction = False Then
                        ' After a successful add, a form without an ItemCode is closed instead of
                        ' staying open for the next entry.
                        If oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                            If Trim(oForm.Items.Item("ItemCode").Specific.String) = "" Then
                                oForm.Close()
                            End If
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_KEY_DOWN
                    '键盘-上下行
                    Dim row As Integer = 0
                    Dim mat As SAPbouiCOM.Matrix
                    mat = oForm.Items.Item("Mat1").Specific
                    ' Arrow keys arrive as key codes: 40 down, 37 left, 38 up and 39 right. Matrix
                    ' columns 6, 7 and 8 are Data, Result and Remark. Each key moves focus within
                    ' those three columns.
                    If pVal.CharPressed = "40" And pVal.BeforeAction = False Then '向下
                        Try
                            Try
                                ' GetCellFocus throws when no matrix cell has focus. In that case
                                ' the first Data cell is focused and the key is consumed.
                                row = mat.GetCellFocus.rowIndex
                            Catch ex As Exception
                                If mat.VisualRowCount > 0 Then '行数大于0，聚焦第一行 
                                    mat.Columns.Item("Data").Cells.Item(1).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                    BubbleEvent = False
                                    Exit Sub
                                End If
                            End Try
                            ' On the last row the index wraps to 0, so the +1 below lands on row
                            ' 1. With 5 visible rows, Down on row 5 goes to row 1.
                            If IsDBNull(row) = True OrElse row = mat.VisualRowCount Then
                                row = 0
                            End If

                            ' Down keeps the current column. A focus outside columns 6 to 8 falls
                            ' back to the Data column.
                            If mat.GetCellFocus.ColumnIndex = 6 Then
                                mat.Columns.Item("Data").Cells.Item(row + 1).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            ElseIf mat.GetCellFocus.ColumnIndex = 7 Then
                                mat.Columns.Item("Result").Cells.Item(row + 1).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            ElseIf mat.GetCellFocus.ColumnIndex = 8 Then
                                mat.Columns.Item("Remark").Cells.Item(row + 1).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            Else
                                mat.Columns.Item("Data").Cells.Item(row + 1).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            End If
                        Catch ex As Exception

                        End Try
                    ElseIf pVal.CharPressed = "37" And pVal.BeforeAction = False Then '向左
                        Try
                            Try
                                ' Left stays on the same row and steps one column left: Result
                                ' goes to Data and Remark goes to Result.
                                row = mat.GetCellFocus.rowIndex
                            Catch ex As Exception
                                If mat.VisualRowCount > 0 Then '行数大于0，聚焦第一行 
                                    mat.Columns.Item("Data").Cells.Item(1).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                    BubbleEvent = False
                                    Exit Sub
                                End If
                            End Try
                            If IsDBNull(row) = True Then
                                row = 0
                            End If

                            If mat.GetCellFocus.ColumnIndex = 6 Then
                                ' Data is the leftmost of the three, so Left is cancelled there.
                                BubbleEvent = False
                            ElseIf mat.GetCellFocus.ColumnIndex = 7 Then
                                mat.Columns.Item("Data").Cells.Item(row).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            ElseIf mat.GetCellFocus.ColumnIndex = 8 Then
                                mat.Columns.Item("Result").Cells.Item(row).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            End If
                        Catch ex As Exception

                        End Try
                    ElseIf pVal.CharPressed = "38" And pVal.BeforeAction = False Then '向上
                        Try
                            Try
                                row = mat.GetCellFocus.rowIndex
                            Catch ex As Exception
                                ' With no focused cell, Up starts from the bottom and focuses the
                                ' Data cell of the last visible row.
                                If mat.VisualRowCount > 0 Then '行数大于0，聚焦第一行 
                                    mat.Columns.Item("Data").Cells.Item(mat.VisualRowCount).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                    BubbleEvent = False
                                    Exit Sub
                                End If
                            End Try
                            ' On row 1, the row is first set to VisualRowCount + 1 before the minus
                            ' one is applied.
                            If IsDBNull(row) = True OrElse row = 1 Then
                                row = mat.VisualRowCount + 1
                            End If

                            ' For example, with 5 rows and focus on row 1, row becomes 6, so the
                            ' cell on row 5 is clicked.
                            If mat.GetCellFocus.ColumnIndex = 6 Then
                                mat.Columns.Item("Data").Cells.Item(row - 1).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            ElseIf mat.GetCellFocus.ColumnIndex = 7 Then
                                mat.Columns.Item("Result").Cells.Item(row - 1).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            ElseIf mat.GetCellFocus.ColumnIndex = 8 Then
                                mat.Columns.Item("Remark").Cells.Item(row - 1).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            Else
                                mat.Columns.Item("Data").Cells.Item(row - 1).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            End If
                        Catch ex As Exception

                        End Try
                    ElseIf pVal.CharPressed = "39" And pVal.BeforeAction = False Then '向右
                        Try
                            Try
                                row = mat.GetCellFocus.rowIndex
                            Catch ex As Exception
                                If mat.VisualRowCount > 0 Then '行数大于0，聚焦第一行 
                                    mat.Columns.Item("Remark").Cells.Item(1).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                    BubbleEvent = False
                                    Exit Sub
                                End If
                            End Try
                            If IsDBNull(row) = True Then
                                row = 0
                            End If

                            ' Right mirrors Left: Data goes to Result, Result goes to Remark, and
                            ' Remark, the rightmost, cancels the key.
                            If mat.GetCellFocus.ColumnIndex = 6 Then
                                mat.Columns.Item("Result").Cells.Item(row).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            ElseIf mat.GetCellFocus.ColumnIndex = 7 Then
                                mat.Columns.Item("Remark").Cells.Item(row).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            ElseIf mat.GetCellFocus.ColumnIndex = 8 Then
                                BubbleEvent = False
                            End If
                        Catch ex As Exception

                        End Try
                    ElseIf (pVal.CharPressed = "37" Or pVal.CharPressed = "39") And pVal.BeforeAction = True Then
                        Try
                            ' The before-action pass cancels Left on Data and Right on Remark, so
                            ' the matrix's own navigation cannot move focus out of the three
                            ' columns.
                            If (pVal.CharPressed = "37" And mat.GetCellFocus.ColumnIndex = 6) Or (pVal.CharPressed = "39" And mat.GetCellFocus.ColumnIndex = 8) Then
                                BubbleEvent = False
                            End If
                        Catch ex As Exception

                        End Try
                    End If

            End Select
        Catch ex As Exception
            ' Any error that no inner Catch handles is shown as an error on the status bar instead
            ' of being raised to the caller.
            GlobalObject.SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try


    End Sub

    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

        Dim oForm As SAPbouiCOM.Form
        ' Menu 1292 is handled after its default action, and one row is added to Mat1 of whichever
        ' form is active at that moment.
        If pVal.MenuUID = "1292" And pVal.BeforeAction = False Then
            oForm = GlobalObject.SboApplication.Forms.ActiveForm
            Menu_Add_MatrixRow("@SJ_PCIR1", "Mat1", oForm, "DetePro")
        End If

    End Sub

    ''' <summary>
    ''' Printing uses the active form's DocNum as the layout key, so the report is filtered to the
    ''' document on screen.
    ''' </summary>
    Public Sub LayoutKeyInfo(ByRef BOInfo As SAPbouiCOM.LayoutKeyInfo, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form

        oForm = GlobalObject.SboApplication.Forms.ActiveForm
        '----修改打印条件
        BOInfo.LayoutKey = oForm.Items.Item("DocNum").Specific.string
    End Sub


    Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, ByVal docFormXml As String, ByVal bModule As Boolean)
        ' The form is built only in the before-action pass, from the embedded form XML named by
        ' docFormXml, and it stays hidden until its defaults are set.
        If pVal.BeforeAction Then
            Dim oform As SAPbouiCOM.Form
            oform = FormCreate_AddFields(GlobalObject.SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(docFormXml), GlobalObject.FormCount, GlobalObject.Connection)
            ' Super users skip this block and keep the modes that the form XML defines. Other
            ' users get every mode only when their right for RL_PCIR is "F". Otherwise the form
            ' opens in OK mode, limited to viewing plus the flag value 4, which the code's own
            ' note marks as find.
            If Check_IsSuperUser(GlobalObject.SboApplication.Company.UserName, GlobalObject.Connection) = False Then
                If Get_FormRight("RL_PCIR", GlobalObject.SboApplication.Company.UserName, GlobalObject.Connection) = "F" Then
                    oform.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_All
                Else
                    oform.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
                    oform.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_View
                    oform.SupportedModes += 4 '查找
                End If
            End If

            Set_FormData(oform)
            oform.Visible = True

        End If

    End Sub

    Private Sub Set_FormData(ByVal oForm As SAPbouiCOM.Form)
        Dim sdate As String, sUser As String
        sdate = Get_NowDate(GlobalObject.Connection) ''--获取系统日期时间
        sUser = GlobalObject.SboApplication.Company.UserName
        oForm.Freeze(True)
        oForm.ReportType = "A001"
        Set_ItemValue_DBS("U_PrtDate", oForm, sdate, "@SJ_PCIR")
        Set_ItemValue_DBS("U_DocUser", oForm, sUser, "@SJ_PCIR")

        Menu_Add_MatrixRest("@SJ_PCIR1", "Mat1", oForm)

        oForm.Freeze(False)
    End Sub

End Class
End Namespace
