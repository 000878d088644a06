' Extends a document form whose line matrix is item "38". On load it adds a "Select" button that
' opens a selection form for the customer in item "4". It copies the header project in field "157"
' into each row's column "31" when that field is cleared or picked from a list. Double-clicks on
' matrix columns open a BOM option form (U_BOMS), copy or look up a BOM version (U_BOMV), or
' spread one row's project to all rows ("31"). Child forms are linked back through paired UID
' maps, and typing and the context menu are blocked on four matrix columns.
Imports SAPbouiCOM
Imports PublicClass

Namespace MMS
Public Class SYS_SALE
    Inherits BaseForm

    ''' <summary>
    ''' Doubles every single quote so the value stays one SQL string literal, e.g. ab'c becomes
    ''' ab''c.
    ''' </summary>
    Private Shared Function SqlQuote(ByVal value As Object) As String
        Return Replace(CStr(value), "'", "''")
    End Function

    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.Item(FormUID)
        ' This lookup runs before the Try for every event, so every event on this form needs item
        ' "38" to exist, and a failure here is not caught below.
        Dim oMatrix As SAPbouiCOM.Matrix = oForm.Items.Item("38").Specific
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_FORM_LOAD
                    If pVal.BeforeAction = False Then
                        Dim oItem As SAPbouiCOM.Item
                        Dim oButton As SAPbouiCOM.Button

                        '取消按钮"2"右侧排在 SYS_ORDRL 的 CopyPur、SYS_ORDR 的 Copy 之后（Copy 左边距 = "2".Left + 2 * "2".Width + 40，宽 "2".Width + 5）
                        oItem = oForm.Items.Add("Select", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
                        oItem.Top = oForm.Items.Item("2").Top
                        oItem.Width = oForm.Items.Item("2").Width + 20
                        ' With "2" at Left 100 and Width 65, this gives 100+65+30+5+65+5+65+5+5 =
                        ' 345. Copy starts at 270 and is 70 wide, so Select begins 5 past Copy's
                        ' right edge.
                        oItem.Left = oForm.Items.Item("2").Left + oForm.Items.Item("2").Width + 30 + 5 + oForm.Items.Item("2").Width + 5 + oForm.Items.Item("2").Width + 5 + 5
                        oItem.Height = oForm.Items.Item("2").Height
                        oButton = oItem.Specific
                        oButton.Caption = "销售预测"
                    End If
                Case SAPbouiCOM.BoEventTypes.et_VALIDATE
                    ' Only a changed field that is now blank is handled here; a picked project
                    ' arrives through the choose-from-list case, which runs the same row update.
                    If pVal.BeforeAction = False AndAlso pVal.ItemUID = "157" And pVal.ItemChanged Then
                        Dim sItem As String = Trim(oForm.Items.Item("157").Specific.String)
                        If sItem = "" Then
                            ' MessageBox returns the 1-based number of the pressed button, so 1 is
                            ' "是".
                            Dim result As Integer = SboApplication.MessageBox("是否将现有行的[项目]字段更新为新值？", 1, "是", "否", "")
                            If result = 1 Then
                                Dim tmpPaneLevel As Integer
                                Try
                                    ' The Finally undoes the freeze and the pane switch, and it
                                    ' also runs on the Exit Sub inside the loop and on rethrown
                                    ' errors.
                                    oForm.Freeze(True)
                                    tmpPaneLevel = oForm.PaneLevel
                                    oForm.PaneLevel = 1
                                    ' The row count is read once, rows are 1-based, and a row with
                                    ' an empty column "1" is skipped.
                                    Dim intVisualRowCount As Integer = oMatrix.VisualRowCount
                                    For J As Integer = 1 To intVisualRowCount
                                        ' The counter uses the live VisualRowCount, e.g. "[3/10]"
                                        ' while row 3 of 10 is written.
                                        SboApplication.SetStatusBarMessage("正在更新行项目[" & J.ToString & "/" & oMatrix.VisualRowCount & "]...！", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                        If oMatrix.Columns.Item("1").Cells.Item(J).Specific.string <> "" Then
                                            Try
                                                oMatrix.Columns.Item("31").Cells.Item(J).Specific.string = sItem
                                            Catch ex As Exception
                                                ' Only "not editable" errors prompt the user. Any
                                                ' other error is raised to the Catch below, which
                                                ' shows it and ends the update.
                                                If ex.Message.Contains("Item - Form item is not editable") Then
                                                    ' "是" moves on to the next row; any other answer
                                                    ' cancels the event and leaves at once, and rows
                                                    ' before J stay changed.
                                                    Dim resultJ As Integer = SboApplication.MessageBox("当前行[" & J.ToString & "]项目不可见或不可编辑，是否继续尝试更新其他行!？", 1, "是", "否", "")
                                                    If resultJ = 1 Then

                                                    Else
                                                        BubbleEvent = False
                                                        Exit Sub
                                                    End If
                                                Else
                                                    Throw
                                                End If
                                            End Try
                                        End If
                                    Next
                                    ' This message is reached only when the loop ends without a
                                    ' stop or an error.
                                    SboApplication.StatusBar.SetText("行项目更新完成。", SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Success)
                                Catch ex As Exception
                                    SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                                Finally
                                    oForm.PaneLevel = tmpPaneLevel
                                    oForm.Freeze(False)
                                End Try
                                Try
                                    ' Returns focus to field "157"; a failing click is ignored and
                                    ' does not touch the updated rows.
                                    oForm.Items.Item("157").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                Catch ex As Exception

                                End Try
                            Else
                                ' Declining leaves every row unchanged and sets BubbleEvent to
                                ' False.
                                BubbleEvent = False
                                Exit Sub
                            End If
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                    If pVal.BeforeAction = False AndAlso pVal.ItemUID = "157" Then
                        Dim oCFL As SAPbouiCOM.ChooseFromList = oForm.ChooseFromLists.Item(pVal.ChooseFromListUID)
                        Dim oDataTable As SAPbouiCOM.DataTable = pVal.SelectedObjects
                        ' SelectedObjects is Nothing when the list closes without a choice, and
                        ' then nothing is done.
                        If oDataTable Is Nothing Then
                            Exit Sub
                        End If
                        Dim sValue As String = ""
                        ' Only the first selected row's PrjCode is used, even if several rows were
                        ' picked.
                        sValue = oDataTable.Columns.Item("PrjCode").Cells.Item(0).Value
                        Dim result As Integer = SboApplication.MessageBox("是否将现有行的[项目]字段更新为新值？", 1, "是", "否", "")
                        If result = 1 Then
                            Dim tmpPaneLevel As Integer
                            Try
                                oForm.Freeze(True)
                                tmpPaneLevel = oForm.PaneLevel
                                oForm.PaneLevel = 1
                                Dim intVisualRowCount As Integer = oMatrix.VisualRowCount
                                For J As Integer = 1 To intVisualRowCount
                                    SboApplication.SetStatusBarMessage("正在更新行项目[" & J.ToString & "/" & oMatrix.VisualRowCount & "]...！", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                    If oMatrix.Columns.Item("1").Cells.Item(J).Specific.string <> "" Then
                                        Try
                                            oMatrix.Columns.Item("31").Cells.Item(J).Specific.string = sValue
                                        Catch ex As Exception
                                            If ex.Message.Contains("Item - Form item is not editable") Then
                                                Dim resultJ As Integer = SboApplication.MessageBox("当前行[" & J.ToString & "]项目不可见或不可编辑，是否继续尝试更新其他行!？", 1, "是", "否", "")
                                                If resultJ = 1 Then

                                                Else
                                                    BubbleEvent = False
                                                    Exit Sub
                                                End If
                                            Else
                                                Throw
                                            End If
                                        End Try
                                    End If
                                Next
                                SboApplication.StatusBar.SetText("行项目更新完成。", SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Success)
                            Catch ex As Exception
                                SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                            Finally
                                oForm.PaneLevel = tmpPaneLevel
                                oForm.Freeze(False)
                            End Try
                            Try
                                oForm.Items.Item("157").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            Catch ex As Exception

                            End Try
                        Else
                            BubbleEvent = False
                            Exit Sub
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    If pVal.ItemUID = "Select" And pVal.BeforeAction = False Then
                        ' The selection form opens only in add mode and only with a customer code
                        ' in item "4"; a failed check shows a message and cancels the event.
                        If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                            SboApplication.SetStatusBarMessage("请在添加模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            BubbleEvent = False
                            Exit Sub
                        End If

                        If oForm.Items.Item("4").Specific.string = "" Then
                            SboApplication.SetStatusBarMessage("请输入客户代码!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        End If

                        Dim sClient As String = oForm.Items.Item("4").Specific.string

                        Dim oForm2 As SAPbouiCOM.Form
                        oForm2 = PublicFun.FormCreate(SboApplication, System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("MMS.销售预测_选择.xml"), FormCount, MMS_INIT.sTitleKeyName)
                        ' The new form starts with this document's customer code.
                        oForm2.Items.Item("CardCode").Specific.string = sClient
                        ' Registers the link both ways: for this form P and new form C,
                        ' Form_ModuleHas(P) = C and Module_FormModuleHas(C) = P, so C can find P
                        ' from its own UID.
                        Form_ModuleHas.Add(pVal.FormUID, oForm2.UniqueID)
                        Module_FormModuleHas.Add(oForm2.UniqueID, pVal.FormUID)
                    End If
                Case SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK
                    ' pVal.Row > 0 limits this to data rows. OK mode is required because the sales
                    ' line is read from the database by the document number in item "8".
                    If pVal.ItemUID = "38" And pVal.BeforeAction = False And pVal.ColUID = "U_BOMS" And pVal.Row > 0 Then
                        oMatrix = oForm.Items.Item("38").Specific
                        If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                            SboApplication.SetStatusBarMessage("请在确认状态下设置BOM配选方案！", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            BubbleEvent = False
                            Exit Sub
                        End If

                        ' A row with no item code is ignored silently, while a row with an item
                        ' but no U_BOMV gets a message.
                        If oMatrix.Columns.Item("1").Cells.Item(pVal.Row).Specific.string <> "" Then
                            If oMatrix.Columns.Item("U_BOMV").Cells.Item(pVal.Row).Specific.string <> "" Then
                                Dim sItemCode As String = oMatrix.Columns.Item("1").Cells.Item(pVal.Row).Specific.string
                                Dim sItemName As String = oMatrix.Columns.Item("3").Cells.Item(pVal.Row).Specific.string
                                Dim sBOMV As String = oMatrix.Columns.Item("U_BOMV").Cells.Item(pVal.Row).Specific.string

                                ' Builds "DocEntry*LineNum" for the RDR1 line with this item on
                                ' the order whose DocNum is in item "8", e.g. DocEntry 15 and
                                ' LineNum 2 give "15*2".
                                Dim strsqld As String = "select cast(t1.DocEntry as nvarchar(20))+'*'+cast(t1.LineNum as nvarchar(20)) from rdr1 t1 left join ordr t2 on t1.docentry = t2.docentry   " & _
                                                                        " where t2.docnum = '" & SqlQuote(oForm.Items.Item("8").Specific.string) & "' and t1.ItemCode = '" & SqlQuote(sItemCode) & "'  "
                                RecordSet = PublicFun.RecordSet(strsqld, Connection, "")
                                ' Takes the first returned row, so an item on several lines uses
                                ' whichever line comes first, and at least one match is needed.
                                Dim sDocEntry As String = CStr(RecordSet(0)(0))
                                ' Records in IsSelectRow the matrix row this BOM form was opened
                                ' for.
                                IsSelectRow = pVal.Row
                                Dim oForm2 As SAPbouiCOM.Form
                                oForm2 = PublicFun.FormCreate(SboApplication, System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("MMS.销售订单_BOM选配.xml"), FormCount, MMS_INIT.sTitleKeyName)


                                oForm2.DataSources.UserDataSources.Item("ItemCode").Value = sItemCode
                                oForm2.DataSources.UserDataSources.Item("ItemName").Value = sItemName
                                oForm2.DataSources.UserDataSources.Item("Ver").Value = sBOMV
                                ' The key gets an "S" prefix, e.g. "S15*2".
                                oForm2.DataSources.UserDataSources.Item("DocEntry").Value = "S" & sDocEntry

                                ' The procedure receives item, version, the literal 'F' and the
                                ' new form's DocEntry text. The same SQL runs twice: once to test
                                ' for rows and once to fill the grid.
                                Dim strsql As String = "exec SJ_MMSBOMSet '" & SqlQuote(sItemCode) & "','" & SqlQuote(sBOMV) & "','F','" & SqlQuote(oForm2.Items.Item("DocEntry").Specific.string) & "'"
                                Dim row() As DataRow = PublicFun.Get_DataRow(strsql, Connection, "")
                                ' With rows, the grid is filled inside a freeze; with none, a
                                ' message is shown and the Update button is hidden.
                                If row.Length > 0 Then

                                    oForm2.Freeze(True)
                                    Dim oGrid As SAPbouiCOM.Grid = oForm2.Items.Item("Grid1").Specific
                                    oForm2.DataSources.DataTables.Item("DataTable")
                                    oForm2.DataSources.DataTables.Item(0).ExecuteQuery(strsql)
                                    oGrid.DataTable = oForm2.DataSources.DataTables.Item("DataTable")
                                    oGrid.Columns.Item(1).LinkedObjectType = "4"
                                    oForm2.Freeze(False)

                                Else
                                    SboApplication.SetStatusBarMessage("不存在选配的物料清单!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                    oForm2.Items.Item("Update").Visible = False
                                End If

                                ' Uses a separate pair of maps from the selection form, which also
                                ' keys Form_ModuleHas by this form's UID. The pair is registered
                                ' even when no rows were found.
                                Form_ModuleHas2.Add(pVal.FormUID, oForm2.UniqueID)
                                Module_FormModuleHas2.Add(oForm2.UniqueID, pVal.FormUID)
                            Else
                                SboApplication.SetStatusBarMessage("请输入产品的BOM版本号!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                BubbleEvent = False
                                Exit Sub

                            End If
                        End If

                    ElseIf pVal.ItemUID = "38" And pVal.BeforeAction = False And pVal.ColUID = "U_BOMV" And pVal.Row > 0 Then
                        oMatrix = oForm.Items.Item("38").Specific
                        Dim sBomCode As String = oMatrix.Columns.Item("U_BOMV").Cells.Item(pVal.Row).Specific.string
                        If sBomCode <> "" Then
                            ' The three buttons return 1, 2 or 3, and 3 ("取消") does nothing.
                            Dim iNum As Integer = SboApplication.MessageBox("请选择要执行的操作", 1, "修改版本号", "查看BOM", "取消")
                            If iNum = 1 Then    '字段赋值
                                oMatrix = oForm.Items.Item("38").Specific
                                ' Copies the version downward only: clicking row 3 of 6 writes
                                ' rows 4 to 6, skipping rows that have no item code.
                                Dim j As Integer = pVal.Row + 1
                                Dim intVisualRowCount As Integer = oMatrix.VisualRowCount
                                For iStart As Integer = j To intVisualRowCount
                                    If oMatrix.Columns.Item("1").Cells.Item(iStart).Specific.string <> "" Then
                                        oMatrix.Columns.Item("U_BOMV").Cells.Item(iStart).Specific.string = sBomCode
                                    End If
                                Next
                            ElseIf iNum = 2 Then  '查看
                                ' Finds the version document by the row's item code and version;
                                ' with no match nothing opens and no message is shown.
                                Dim strsqld As String = " select docnum from [@sj_mmsbomc] where u_prdcode = '" & SqlQuote(oMatrix.Columns.Item("1").Cells.Item(pVal.Row).Specific.string) & "' and u_bomcode = '" & SqlQuote(sBomCode) & "'  "
                                RecordSet = PublicFun.RecordSet(strsqld, Connection, "")
                                If RecordSet.Length > 0 Then
                                    Dim oForm2 As SAPbouiCOM.Form
                                    ' Opens the version form on the first matching DocNum, passing
                                    ' "DocNum" as the key field.
                                    oForm2 = PublicFun.FormCreate_Mgs(SboApplication, System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("MMS.BOM版本管理.xml"), CStr(RecordSet(0)(0)), FormCount, MMS_INIT.sTitleKeyName, "DocNum")
                                    oForm2.Visible = True
                                End If
                            End If
                        End If
                    ElseIf pVal.ItemUID = "38" AndAlso pVal.BeforeAction = False AndAlso pVal.ColUID = "31" AndAlso pVal.Row > 0 Then
                        ' Copies the clicked row's project to every row with an item code,
                        ' including the clicked row. There is no freeze, pane switch or per-row
                        ' prompt here, so an error ends the loop at the outer Catch.
                        Dim result As Integer = SboApplication.MessageBox("是否自动将当前项目更新到其他行？", 1, "是", "否", "取消")
                        If result = 1 Then
                            oMatrix = oForm.Items.Item("38").Specific
                            Dim sProject As String = oMatrix.Columns.Item(pVal.ColUID).Cells.Item(pVal.Row).Specific.string
                            Dim intVisualRowCount As Integer = oMatrix.VisualRowCount
                            For i As Integer = 1 To intVisualRowCount
                                If oMatrix.Columns.Item("1").Cells.Item(i).Specific.string <> "" Then
                                    oMatrix.Columns.Item(pVal.ColUID).Cells.Item(i).Specific.string = sProject
                                End If
                            Next
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_KEY_DOWN
                    ' Key presses in these four columns are cancelled before they act.
                    ' RightClickEvent blocks the context menu on the same columns, so both lists
                    ' must be changed together.
                    If pVal.ItemUID = "38" And pVal.BeforeAction = True Then
                        If pVal.ColUID = "11" Or pVal.ColUID = "U_OWORNO" Or pVal.ColUID = "U_PLDoc" Or pVal.ColUID = "U_PLLin" Then
                            BubbleEvent = False
                            Exit Sub
                        End If
                    End If
                ' Both events are matched and do nothing.
                Case SAPbouiCOM.BoEventTypes.et_MATRIX_LINK_PRESSED
                Case SAPbouiCOM.BoEventTypes.et_MATRIX_COLLAPSE_PRESSED
            End Select
        Catch ex As Exception
            ' Other errors show their full exception text for a medium time, and BubbleEvent keeps
            ' its current value.
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

    End Sub

    Public Sub RightClickEvent(ByRef eventInfo As SAPbouiCOM.ContextMenuInfo, ByRef BubbleEvent As Boolean)
        If eventInfo.ItemUID = "38" And eventInfo.BeforeAction = True Then
            If eventInfo.ColUID = "11" Or eventInfo.ColUID = "U_OWORNO" Or eventInfo.ColUID = "U_PLDoc" Or eventInfo.ColUID = "U_PLLin" Then
                BubbleEvent = False
                Exit Sub
            End If
        End If
    End Sub
End Class

End Namespace
