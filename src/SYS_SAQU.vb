' Handles events on an SAP Business One form so that a project value can be copied onto the lines
' of matrix "38". When header field "157" is cleared, or a project is picked for it from a
' choose-from-list, the user is asked whether to write that value into column "31" of each line.
' Only lines whose column "1" is non-empty are written. Double-clicking a cell in column "31"
' copies that cell's value to the other lines in the same way. Menu events are accepted but not
' handled.
Namespace MMS
Public Class SYS_SAQU
    Inherits BaseForm

    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        ' The form and matrix are looked up again on every event from the UID, so no form state is
        ' kept between calls.
        oForm = GlobalObject.SboApplication.Forms.Item(FormUID)
        Dim oMat As SAPbouiCOM.Matrix = oForm.Items.Item("38").Specific

        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_VALIDATE
                    ' Runs after the value is validated, and only if field "157" actually changed.
                    If Not pVal.BeforeAction AndAlso pVal.ItemUID = "157" And pVal.ItemChanged Then '文档头
                        Dim str_Prj As String = Trim(oForm.Items.Item("157").Specific.String)
                        ' Only a cleared value is copied here, so clearing the header blanks the
                        ' project on the lines; a non-empty project reaches the lines through the
                        ' choose-from-list branch below.
                        If str_Prj = "" Then
                            ' MessageBox returns the 1-based index of the pressed button, so 1
                            ' means the first ("是") button.
                            If GlobalObject.SboApplication.MessageBox("是否将现有行的[项目]字段更新为新值？", 1, "是", "否", "") = 1 Then
                                '修改默认项目
                                Dim PaneLevel As Integer
                                Try
                                    ' The form is frozen and switched to pane 1 so the matrix
                                    ' cells can be written without visible redraws; Finally
                                    ' restores the saved pane and unfreezes.
                                    oForm.Freeze(True)
                                    PaneLevel = oForm.PaneLevel
                                    oForm.PaneLevel = 1
                                    ' The loop bound is taken once, but the status text reads
                                    ' VisualRowCount afresh on each row.
                                    Dim int_row As Integer = oMat.VisualRowCount
                                    For r As Integer = 1 To int_row
                                        GlobalObject.SboApplication.SetStatusBarMessage("正在更新行项目[" & r.ToString & "/" & oMat.VisualRowCount & "]...！", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                        If oMat.Columns.Item("1").Cells.Item(r).Specific.string <> "" Then
                                            Try
                                                oMat.Columns.Item("31").Cells.Item(r).Specific.string = str_Prj
                                            Catch ex As Exception
                                                ' Any other failure is raised to the Catch below,
                                                ' which shows it and ends the update.
                                                If ex.Message.Contains("Item - Form item is not editable") Then
                                                    '["形式项不可编辑] 
                                                    If GlobalObject.SboApplication.MessageBox("当前行[" & r.ToString & "]项目不可见或不可编辑，是否继续尝试更新其他行!？", 1, "是", "否", "") = 1 Then
                                                        ' Skips only this line; the loop goes on with the
                                                        ' next one.
                                                        Continue For
                                                    Else
                                                        ' Exit Sub still runs the Finally block, so the pane
                                                        ' level is restored and the form unfrozen before
                                                        ' returning.
                                                        BubbleEvent = False : Exit Sub
                                                    End If
                                                Else
                                                    Throw
                                                End If
                                            End Try
                                        End If
                                    Next
                                    GlobalObject.SboApplication.StatusBar.SetText("行项目更新完成。", SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Success)
                                Catch ex As Exception
                                    ' Shows the full exception text as an error; the focus step
                                    ' below still runs.
                                    GlobalObject.SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                                Finally
                                    oForm.PaneLevel = PaneLevel
                                    oForm.Freeze(False)
                                End Try
                                Try
                                    ' Puts focus back on the header field; any error from the
                                    ' click is ignored.
                                    oForm.Items.Item("157").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                Catch ex As Exception
                                End Try
                            Else
                                ' Reached when the user declines the line update.
                                BubbleEvent = False : Exit Sub
                            End If
                        End If
                    End If

                Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                    If Not pVal.BeforeAction AndAlso pVal.ItemUID = "157" Then
                        ' CObj makes the call late-bound, so the choose-from-list members of the
                        ' event can be read from the general event object.
                        Dim oCFL As SAPbouiCOM.ChooseFromList = oForm.ChooseFromLists.Item(CObj(pVal).ChooseFromListUID)
                        Dim oDT As SAPbouiCOM.DataTable = CObj(pVal).SelectedObjects
                        ' No selection means nothing to copy.
                        If oDT Is Nothing Then Exit Sub
                        ' Takes the project code from the first selected row only.
                        Dim str_Prj As String = oDT.Columns.Item("PrjCode").Cells.Item(0).Value
                        If GlobalObject.SboApplication.MessageBox("是否将现有行的[项目]字段更新为新值？", 1, "是", "否", "") = 1 Then
                            '修改默认项目
                            Dim PaneLevel As Integer
                            Try
                                oForm.Freeze(True)
                                PaneLevel = oForm.PaneLevel
                                oForm.PaneLevel = 1
                                Dim int_row As Integer = oMat.VisualRowCount
                                ' Same line update as the validate branch, but with the chosen
                                ' code.
                                For r As Integer = 1 To int_row
                                    GlobalObject.SboApplication.SetStatusBarMessage("正在更新行项目[" & r.ToString & "/" & oMat.VisualRowCount & "]...！", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                    If oMat.Columns.Item("1").Cells.Item(r).Specific.string <> "" Then
                                        Try
                                            oMat.Columns.Item("31").Cells.Item(r).Specific.string = str_Prj
                                        Catch ex As Exception
                                            If ex.Message.Contains("Item - Form item is not editable") Then
                                                '["形式项不可编辑] 
                                                If GlobalObject.SboApplication.MessageBox("当前行[" & r.ToString & "]项目不可见或不可编辑，是否继续尝试更新其他行!？", 1, "是", "否", "") = 1 Then
                                                    Continue For
                                                Else
                                                    BubbleEvent = False : Exit Sub
                                                End If
                                            Else
                                                Throw
                                            End If
                                        End Try
                                    End If
                                Next
                                GlobalObject.SboApplication.StatusBar.SetText("行项目更新完成。", SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Success)
                            Catch ex As Exception
                                GlobalObject.SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                            Finally
                                oForm.PaneLevel = PaneLevel
                                oForm.Freeze(False)
                            End Try
                            Try
                                oForm.Items.Item("157").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            Catch ex As Exception
                            End Try
                        Else
                            BubbleEvent = False : Exit Sub
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK
                    ' Row > 0 limits this to a data line of project column "31" in matrix "38".
                    If pVal.ItemUID = "38" AndAlso Not pVal.BeforeAction AndAlso pVal.ColUID = "31" AndAlso pVal.Row > 0 Then '项目列
                        ' Three buttons; only the first ("是") continues, so both "否" and "取消"
                        ' leave the lines unchanged.
                        If GlobalObject.SboApplication.MessageBox("是否自动将当前项目更新到其他行？", 1, "是", "否", "取消") = 1 Then
                            oMat = oForm.Items.Item("38").Specific
                            ' The value of the double-clicked cell is the one spread to the other
                            ' lines.
                            Dim PRJ As String = oMat.Columns.Item(pVal.ColUID).Cells.Item(pVal.Row).Specific.string
                            Dim int_row As Integer = oMat.VisualRowCount
                            ' Unlike the header branches, there is no freeze, pane switch or
                            ' per-line error prompt here; the first failing write ends the loop
                            ' through the outer Catch.
                            For r As Integer = 1 To int_row
                                If oMat.Columns.Item("1").Cells.Item(r).Specific.string <> "" Then
                                    oMat.Columns.Item(pVal.ColUID).Cells.Item(r).Specific.string = PRJ
                                End If
                            Next
                        End If
                    End If
            End Select
        Catch ex As Exception
            ' Any error not handled inside a branch is shown here as a status-bar error.
            GlobalObject.SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

    End Sub

End Class
End Namespace
