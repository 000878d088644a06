' Handles a work-time allocation grid. A click on "Select" sums the "分配数量" column and stops unless
' the rounded total matches the "Qty" field. When they match, it builds one batch of
' delete-then-insert statements against UserWorkTime and runs it through
' PublicClass.PublicFun.Get_DataRow. Closing the form drops its entries from
' GlobalObject.Module_FormModuleHas and GlobalObject.Form_ModuleHas.
Namespace MMS
Public Class MMS_LMHS
    Inherits BaseForm
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim sSQL1 As String = ""

        Dim thisForm As SAPbouiCOM.Form
        Dim oGrid As SAPbouiCOM.Grid

        thisForm = GlobalObject.SboApplication.Forms.Item(FormUID)

        Try

            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    ' Only the after-action pass of a click on the "Select" item is handled.
                    If pVal.ItemUID = "Select" And pVal.BeforeAction = False Then
                        Dim QTY As Double = 0
                        Dim row As Integer
                        Dim Find_DataRow As DataRow()
                        oGrid = thisForm.Items.Item("Grid").Specific
                        ' Each grid row is mapped to its DataTable row with GetDataTableRowIndex,
                        ' so a sorted grid still reads the right record.
                        For row = 0 To oGrid.Rows.Count - 1
                            QTY += oGrid.DataTable.GetValue("分配数量", oGrid.GetDataTableRowIndex(row))
                        Next
                        ' The sum is rounded to two places before comparing, e.g. rows of 1.333
                        ' and 2.667 give 4, which matches a Qty of 4.
                        If Math.Round(QTY, 2) <> thisForm.Items.Item("Qty").Specific.string Then
                            GlobalObject.SboApplication.MessageBox("当前分配汇总数量为：" & thisForm.Items.Item("Qty").Specific.string & _
                            "  " & vbCrLf & _
                            "                                        不等于研发工时 " & Math.Round(QTY, 2) & "，请修正！", 1, "Ok", "", "")
                            ' Returning here means no statement is built or run while the totals
                            ' differ.
                            BubbleEvent = False
                            Exit Sub
                        End If

                        ' Each row adds a delete of the record whose ID is in "唯一标识", then an
                        ' insert of that row's values into usercode, username, project, dueDate
                        ' and TimeByDP; single quotes in the text values are doubled for the SQL
                        ' literals.
                        For row = 0 To oGrid.Rows.Count - 1
                            sSQL1 = sSQL1 + " delete UserWorkTime where ID = '" & Replace(CStr(oGrid.DataTable.GetValue("唯一标识", oGrid.GetDataTableRowIndex(row))), "'", "''") & "' " & vbCrLf & _
                                     "                                     Insert into UserWorkTime(usercode,username,project,dueDate,TimeByDP)" & vbCrLf & _
                                     "                                     values('" & Replace(CStr(oGrid.DataTable.GetValue("人员代码", oGrid.GetDataTableRowIndex(row))), "'", "''") & "'" & vbCrLf & _
                                            "                                            ,'" & Replace(CStr(oGrid.DataTable.GetValue("人员名称", oGrid.GetDataTableRowIndex(row))), "'", "''") & "'" & vbCrLf & _
                                             "                                             ,'" & Replace(CStr(oGrid.DataTable.GetValue("项目编号", oGrid.GetDataTableRowIndex(row))), "'", "''") & "'" & vbCrLf & _
                                            "                                            ,'" & Replace(CStr(oGrid.DataTable.GetValue("研发日期", oGrid.GetDataTableRowIndex(row))), "'", "''") & "'" & vbCrLf & _
                                             "                                             ," & oGrid.DataTable.GetValue("分配数量", oGrid.GetDataTableRowIndex(row)) & ")"
                        Next
                        ' The whole batch goes through one Get_DataRow call, and its returned rows
                        ' are not used.
                        PublicClass.PublicFun.Get_DataRow(sSQL1, GlobalObject.Connection, "")
                        ' The grid is emptied once written, so it must be reloaded before another write.
                        oGrid.DataTable.Clear()
                        GlobalObject.SboApplication.MessageBox("写入完毕！", 1, "Ok", "", "")
                    End If

                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    If pVal.BeforeAction = True Then
                        '移除Form_ModuleHas的数据
                        Dim sUID As String

                        If GlobalObject.Module_FormModuleHas.ContainsKey(pVal.FormUID) = True Then
                            ' The mapped UID is read before the mapping is removed, because it is
                            ' the key of the Form_ModuleHas entry.
                            sUID = GlobalObject.Module_FormModuleHas(pVal.FormUID).ToString
                            GlobalObject.Form_ModuleHas.Remove(sUID)
                            GlobalObject.Module_FormModuleHas.Remove(pVal.FormUID)
                        End If
                    End If
            End Select

        Catch ex As Exception
            ' Any exception in the handler is shown in full on the status bar as an error instead
            ' of leaving the method.
            GlobalObject.SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try


    End Sub

    ''' <summary>
    ''' Menu events reach this form but are not acted on.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

    End Sub

End Class
End Namespace
