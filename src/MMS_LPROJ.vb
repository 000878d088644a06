' Checks and saves one person's split of hours across projects for one date. The grid's 分配数量
' values must add up to the Qty field before any row is written to UserWorkTime, and the grid is
' cleared after the write. Closing the form drops its entries from Form_ModuleHas and
' Module_FormModuleHas, the lookups MMS_MHS fills when it opens its allocation form.
Namespace MMS
Public Class MMS_LPROJ
    Inherits BaseForm

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Doubles single quotes so the value can sit inside a quoted SQL literal, so a'b becomes a''b;
    ''' Nothing becomes an empty string.
    ''' </summary>
    Private Function SqlText(ByVal value As Object) As String
        Return Replace(CStr(value & ""), "'", "''")
    End Function

    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        Dim dt_Temp As DataRow()
        Dim strSQL As String = ""

        oForm = SboApplication.Forms.Item(FormUID)

        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    If pVal.ItemUID = "Select" And pVal.BeforeAction = False Then
                        Dim oGrid As SAPbouiCOM.Grid
                        Dim _sumQty As Double = 0

                        oGrid = oForm.Items.Item("Grid").Specific
                        For i As Integer = 0 To oGrid.Rows.Count - 1 Step 1
                            ' GetDataTableRowIndex maps each grid row to its data table row, so a
                            ' sorted grid still reads the right values. The rounded sum is then
                            ' compared with the Qty text as a number, so rows 2.5 and 5.5 pass
                            ' against a Qty of 8.
                            _sumQty += CDbl(oGrid.DataTable.GetValue("分配数量", oGrid.GetDataTableRowIndex(i)))
                        Next

                        '2019-07-08 Add
                        If Math.Round(_sumQty, 2) <> oForm.Items.Item("Qty").Specific.string Then
                            SboApplication.MessageBox("当前分配汇总数量为：" & Math.Round(_sumQty, 2) & "  
                                        不等于研发工时 " & oForm.Items.Item("Qty").Specific.string & "，请修正！")
                            BubbleEvent = False
                            Exit Sub
                        End If

                        For i As Integer = 0 To oGrid.Rows.Count - 1 Step 1

                            ' Each row becomes a delete by 唯一标识 followed by an insert, so a saved
                            ' split is replaced rather than duplicated. The invariant culture
                            ' writes 2.5 rather than 2,5, which would break the values list.
                            strSQL = strSQL & " delete UserWorkTime where ID = '" & SqlText(oGrid.DataTable.GetValue("唯一标识", oGrid.GetDataTableRowIndex(i))) & "' 
                                     Insert into UserWorkTime(usercode,username,project,dueDate,TimeByDP)
                                     values('" & SqlText(oGrid.DataTable.GetValue("人员代码", oGrid.GetDataTableRowIndex(i))) & "'
                                            ,'" & SqlText(oGrid.DataTable.GetValue("人员名称", oGrid.GetDataTableRowIndex(i))) & "'
                                             ,'" & SqlText(oGrid.DataTable.GetValue("项目编号", oGrid.GetDataTableRowIndex(i))) & "'
                                            ,'" & SqlText(oGrid.DataTable.GetValue("研发日期", oGrid.GetDataTableRowIndex(i))) & "'
                                             ," & CDbl(oGrid.DataTable.GetValue("分配数量", oGrid.GetDataTableRowIndex(i))).ToString(Globalization.CultureInfo.InvariantCulture) & ")"
                        Next

                        ' All rows go to the database in one batch, and only after the sum check
                        ' has passed.
                        PublicClass.PublicFun.Get_DataRow(strSQL, Connection, "")
                        ' The grid is emptied once written, so it must be reloaded before another write.
                        oGrid.DataTable.Clear()

                        SboApplication.MessageBox("写入完毕！")
                    End If
                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    ' The parent UID is read from Module_FormModuleHas and used as the key to
                    ' remove from Form_ModuleHas, so that read must come before the second Remove.
                    If pVal.BeforeAction = True Then
                        If Module_FormModuleHas.ContainsKey(pVal.FormUID) = True Then
                            Form_ModuleHas.Remove(Module_FormModuleHas.Item(pVal.FormUID).ToString)
                            Module_FormModuleHas.Remove(pVal.FormUID)
                        End If
                    End If
            End Select
        Catch ex As Exception
            ' Errors, such as a blank 分配数量 cell that CDbl cannot convert, end up on the status bar
            ' with the full stack trace instead of leaving the event.
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try

    End Sub

    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

    End Sub


End Class
End Namespace
