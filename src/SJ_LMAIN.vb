' Backs a selection dialog opened from the maintenance document form. DataLoad lists maintenance
' lines flagged U_IsBY = 'Y' whose last maintenance date plus cycle days lies before today. Select
' copies the chosen lines into the parent form's Mat1 matrix and closes the dialog. The dialog
' finds its parent through Module_FormModuleHas, which the parent fills when it opens the dialog.
' On close, both that entry and the reverse entry in Form_ModuleHas are removed, which releases
' the parent form.
Imports PublicClass

Namespace MMS
Public Class SJ_LMAIN
    Inherits BaseForm

    Private sTable As String = "@SJ_MMSMAIN1"

    ''' <summary>
    ''' Handles only the after-action clicks on Select and DataLoad and the before-action close; any
    ''' exception escaping these is shown on the status bar instead of being rethrown.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.Item(FormUID)
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    '选择
                    If pVal.ItemUID = "Select" And pVal.BeforeAction = False Then
                        Dim sSql As String
                        Dim oGrid As SAPbouiCOM.Grid = oForm.Items.Item("Grid").Specific
                        Dim sRows As SAPbouiCOM.SelectedRows = oGrid.Rows.SelectedRows
                        Dim sWhere As String = "("
                        Dim i As Integer
                        If sRows.Count > 0 Then
                            For i = 0 To sRows.Count - 1
                                sWhere = sWhere & "'" & Replace(oGrid.DataTable.GetValue("设备代码", oGrid.GetDataTableRowIndex(sRows.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder))), "'", "''") & "*" &
                                    Replace(oGrid.DataTable.GetValue("行次", oGrid.GetDataTableRowIndex(sRows.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder))), "'", "''") & "',"
                            Next
                            sWhere = sWhere & "'')"
                            ' Re-reads the chosen lines from the table rather than the grid,
                            ' matching on the same Code*LineId concatenation; the system date
                            ' comes back as yyyymmdd text (style 112) and becomes each copied
                            ' row's BYDate.
                            sSql = " select isnull(t1.Code,'') 设备代码,isnull(t2.Name,'') 设备名称,isnull(t1.U_BYLevel,'') 保养级别,isnull(t1.U_BYContent,'') 保养内容, " & vbNewLine &
                                " isnull(t1.U_Cycle,0) '周期(天)',t1.U_EndDate 最后一次保养时间,convert(nvarchar(10),getdate() ,112) 系统时间,t1.LineId 行次 " & vbNewLine &
                                " from [@SJ_MMSWCGP2] t1 left join [@SJ_MMSWCGP] t2 On t1.Code=t2.Code " & vbNewLine &
                                " where isnull(t1.U_IsBY,'N') = 'Y' and cast(t1.Code as nvarchar(30)) + '*' + cast(t1.LineId as nvarchar(20)) in" & sWhere
                            Dim oRows = Get_DataRow(sSql, Connection)
                            ' The parent must be looked up before oForm.Close, because closing
                            ' runs the FORM_CLOSE branch below, which deletes this form's entry
                            ' from Module_FormModuleHas.
                            Dim oParentForm As SAPbouiCOM.Form = SboApplication.Forms.Item(Module_FormModuleHas(pVal.FormUID))
                            oParentForm.Freeze(True)
                            Dim oMatrix As SAPbouiCOM.Matrix = oParentForm.Items.Item("Mat1").Specific
                            ' Existing rows are discarded, so Select replaces the parent's lines
                            ' rather than appending; matrix rows are 1-based, hence i + 1 below.
                            oMatrix.Clear()
                            oForm.Close()
                            ' Failures while filling rows are ignored so the parent still gets
                            ' unfrozen afterwards.
                            Try
                                If oRows.Length > 0 Then
                                    For i = 0 To oRows.Length - 1
                                        oMatrix.AddRow(1)
                                        oMatrix.SetCellWithoutValidation(i + 1, "Code", oRows(i)("设备代码"))
                                        oMatrix.SetCellWithoutValidation(i + 1, "Name", oRows(i)("设备名称"))
                                        oMatrix.SetCellWithoutValidation(i + 1, "BYLevel", oRows(i)("保养级别"))
                                        oMatrix.SetCellWithoutValidation(i + 1, "BYContent", oRows(i)("保养内容"))
                                        oMatrix.SetCellWithoutValidation(i + 1, "BYDate", oRows(i)("系统时间"))
                                        ' LineId goes into VisOrder; the parent's approval update
                                        ' pairs it with Code to find the source line again.
                                        oMatrix.SetCellWithoutValidation(i + 1, "VisOrder", oRows(i)("行次"))
                                    Next
                                End If
                            Catch ex As Exception
                            End Try
                            oParentForm.Freeze(False)
                        ElseIf sRows.Count = 0 Then
                            SboApplication.SetStatusBarMessage("请选择数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        End If
                        '加载
                    ElseIf pVal.ItemUID = "DataLoad" And pVal.BeforeAction = False Then
                        ' Each non-empty filter adds an AND clause with quotes doubled; code and
                        ' level must match exactly, while name and content match as substrings.
                        Dim sCode As String = oForm.Items.Item("Code").Specific.String
                        Dim sName As String = oForm.Items.Item("Name").Specific.String
                        Dim sBYLevel As String = oForm.DataSources.UserDataSources.Item("BYLevel").Value
                        Dim sBYContent As String = oForm.Items.Item("BYContent").Specific.string
                        Dim sSql As String = ""
                        If sCode <> "" Then
                            sSql = sSql & " and t1.Code = '" & Replace(sCode, "'", "''") & "'  "
                        End If
                        If sName <> "" Then
                            sSql = sSql & " and t2.Name like '%" & Replace(sName, "'", "''") & "%'  "
                        End If
                        If sBYLevel <> "" Then
                            sSql = sSql & " and t1.U_BYLevel = '" & Replace(sBYLevel, "'", "''") & "'  "
                        End If
                        If sBYContent <> "" Then
                            sSql = sSql & " and t1.U_BYContent like '%" & Replace(sBYContent, "'", "''") & "%'  "
                        End If
                        ' Overdue days are today minus (last date + cycle), and only positive
                        ' values qualify; e.g. a 30-day cycle last done 31 days ago gives 1 and is
                        ' listed, while one done 30 days ago gives 0 and is not.
                        sSql = " select t1.Code 设备代码,t2.Name 设备名称,t1.U_BYLevel 保养级别,t1.U_BYContent 保养内容,t1.U_Cycle '周期(天)', " & vbNewLine &
                            " t1.U_EndDate 最后一次保养时间,datediff(day,(T1.U_EndDate+isnull(t1.U_Cycle,0)),getdate()) 超期天数,t1.LineId 行次 " & vbNewLine &
                            " from [@SJ_MMSWCGP2] t1 left join [@SJ_MMSWCGP] t2 On t1.Code=t2.Code " & vbNewLine &
                            " where isnull(t1.U_IsBY,'N') = 'Y' and datediff(day,(T1.U_EndDate++isnull(t1.U_Cycle,0)),getdate())>0" & sSql

                        ' This run only counts the rows; the grid is filled by a second execution
                        ' of the same query through its DataTable.
                        Dim oRows = Get_DataRow(sSql, Connection)
                        Dim oGrid As SAPbouiCOM.Grid
                        If oRows.Length > 0 Then
                            oForm.Freeze(True)
                            oGrid = oForm.Items.Item("Grid").Specific
                            oForm.DataSources.DataTables.Item("DataTable")
                            oForm.DataSources.DataTables.Item(0).ExecuteQuery(sSql)
                            oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            oForm.Freeze(False)
                        Else
                            ' With no match the grid is emptied, so Select cannot act on stale
                            ' results.
                            SboApplication.SetStatusBarMessage("当前无满足条件数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            oGrid = oForm.Items.Item("Grid").Specific
                            oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            oGrid.DataTable.Clear()
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    If pVal.BeforeAction Then
                        ' Removes both directions of the parent/dialog link, so the parent form
                        ' stops redirecting its events to this dialog.
                        If Module_FormModuleHas.ContainsKey(pVal.FormUID) Then
                            Form_ModuleHas.Remove(Module_FormModuleHas(pVal.FormUID).ToString)
                            Module_FormModuleHas.Remove(pVal.FormUID)
                        End If
                    End If
            End Select
        Catch ex As Exception
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
    End Sub


End Class
End Namespace
