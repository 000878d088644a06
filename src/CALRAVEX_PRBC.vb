' Lists inspection-request lines from the [@SJ_INVC] header and [@SJ_INVC1] line tables and writes
' inspection results back to the ticked ones. MenuEvent_FormCreate builds the form from an
' embedded XML resource and applies user rights. Set_FormData fills the creator filter combo. In
' ItemEvent, the DataLoad button fills the grid from the filter fields; double-clicking the
' inspector column copies or clears the inspector across ticked rows; Confirm updates each ticked,
' uninspected line and then clicks DataLoad again to reload. Every handler shares the form's
' DataTable "DataTable", so Confirm and the double-click depend on the column names the DataLoad
' query produces.
Namespace MMS
    Public Class CALRAVEX_PRBC
        Inherits BaseForm

        ''' <summary>
        ''' Reacts only to after-action events: a double-click on the grid's 质检员 column, and clicks
        ''' on the DataLoad and Confirm buttons. Any exception not caught further in, such as a
        ''' filter date that cannot be converted to Date, ends up in the outer handler and is shown
        ''' in the status bar.
        ''' </summary>
        Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
            Dim oForm As SAPbouiCOM.Form
            Dim grid As SAPbouiCOM.Grid
            Dim stringSql As String = ""
            oForm = GlobalObject.SboApplication.Forms.Item(FormUID)

            Try
                Select Case pVal.EventType
                    Case SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK

                        If pVal.BeforeAction = False Then
                            If pVal.ItemUID = "Grid" Then
                                grid = oForm.Items.Item("Grid").Specific
                                ' The value in the double-clicked row decides the action. If it is
                                ' blank, every ticked row's inspector is cleared; otherwise it is
                                ' copied. For example, if row 3 holds 张三 and rows 0 and 5 are
                                ' ticked, both get 张三. The double-clicked row is changed only if
                                ' it is ticked itself.
                                If pVal.ColUID = "质检员" Then
                                    If Trim(grid.DataTable.GetValue("质检员", pVal.Row)) = "" Then
                                        If PublicClass.PublicFun.Set_MsgBox(GlobalObject.SboApplication, GlobalObject.SBOLanguage, "是否清空当前选中行数据的质检员?", "Do you want to Create delivery?", "是", "否", "Yes", "No") = True Then
                                            ' Only rows whose 选择 cell is "Y" are touched. Nothing
                                            ' is saved here; the values reach the database only
                                            ' when Confirm writes U_CheckUser from this column.
                                            For R = 0 To grid.DataTable.Rows.Count - 1
                                                If Trim(grid.DataTable.GetValue("选择", R)) = "Y" Then
                                                    grid.DataTable.SetValue("质检员", R, "")
                                                End If
                                            Next
                                        End If
                                    Else
                                        If PublicClass.PublicFun.Set_MsgBox(GlobalObject.SboApplication, GlobalObject.SBOLanguage, "是否讲其他选中行设置为当前质检员 - " & "【" & Trim(grid.DataTable.GetValue("质检员", pVal.Row)) & "】?", "Do you want to Create delivery?", "是", "否", "Yes", "No") = True Then
                                            For R = 0 To grid.DataTable.Rows.Count - 1
                                                If Trim(grid.DataTable.GetValue("选择", R)) = "Y" Then
                                                    grid.DataTable.SetValue("质检员", R, Trim(grid.DataTable.GetValue("质检员", pVal.Row)))
                                                End If
                                            Next
                                        End If
                                    End If
                                End If
                            End If
                        End If

                    Case SAPbouiCOM.BoEventTypes.et_CLICK

                        If pVal.BeforeAction = False Then
                            If pVal.ItemUID = "DataLoad" Then
                                ' Each filter appends an " and ..." clause to the fixed where
                                ' clause of the query below. Text values are trimmed and have
                                ' single quotes doubled before they are embedded.
                                Dim WhereString As String = ""
                                '卡号
                                If Trim(oForm.Items.Item("CardCode").Specific.String) <> "" Then
                                    WhereString += " and t0.U_CardCode = '" & Replace(Trim(oForm.Items.Item("CardCode").Specific.String), "'", "''") & "'"
                                End If
                                '制单人
                                If Trim(oForm.DataSources.UserDataSources.Item("DocUser").Value) <> "" And Trim(oForm.DataSources.UserDataSources.Item("DocUser").Value) <> "-1" Then
                                    WhereString += " and t0.U_DocUser = '" & Replace(Trim(oForm.DataSources.UserDataSources.Item("DocUser").Value), "'", "''") & "'"
                                End If
                                '送检日期
                                If Trim(oForm.Items.Item("SDate").Specific.String) <> "" And Trim(oForm.Items.Item("TDate").Specific.String) <> "" Then
                                    WhereString += " and convert(nvarchar(10),t0.u_prtDate,112) >= '" & CType(oForm.Items.Item("SDate").Specific.String, Date).ToString("yyyyMMdd") & "'"
                                    WhereString += " and convert(nvarchar(10),t0.u_prtDate,112) <= '" & CType(oForm.Items.Item("TDate").Specific.String, Date).ToString("yyyyMMdd") & "'"
                                ElseIf Trim(oForm.Items.Item("SDate").Specific.String) = "" And Trim(oForm.Items.Item("TDate").Specific.String) <> "" Then
                                    WhereString += " and convert(nvarchar(10),t0.u_prtDate,112) <= '" & CType(oForm.Items.Item("TDate").Specific.String, Date).ToString("yyyyMMdd") & "'"
                                ElseIf Trim(oForm.Items.Item("SDate").Specific.String) <> "" And Trim(oForm.Items.Item("TDate").Specific.String) = "" Then
                                    WhereString += " and convert(nvarchar(10),t0.u_prtDate,112) >= '" & CType(oForm.Items.Item("SDate").Specific.String, Date).ToString("yyyyMMdd") & "'"
                                End If
                                'check单
                                If Trim(oForm.Items.Item("CkeckDoc").Specific.String) <> "" Then
                                    WhereString += " and t0.DocEntry = '" & Replace(Trim(oForm.Items.Item("CkeckDoc").Specific.String), "'", "''") & "'"
                                End If
                                '显示全部
                                If Not oForm.Items.Item("ShowAll").Specific.Checked Then
                                    WhereString += " and isnull(t1.U_IsCheck,'N') = 'N'"
                                End If
                                '仓库
                                If Trim(oForm.Items.Item("WhsCode").Specific.String) <> "" Then
                                    WhereString += " and t1.u_warehouse = '" & Replace(Trim(oForm.Items.Item("WhsCode").Specific.String), "'", "''") & "'"
                                End If

                                Try
                                    '冻结窗体
                                    oForm.Freeze(True)
                                    ' The aliases become the grid column titles that the other
                                    ' handlers read by name, so renaming one means changing every
                                    ' GetValue, SetValue and Columns.Item call that uses it. For
                                    ' uninspected lines, the acceptance, sample and good
                                    ' quantities default to the submitted U_ChkQty; after
                                    ' inspection the stored values are shown. Four-character HHMM
                                    ' times such as 1405 are shown as 14:05. 选择 starts empty, so
                                    ' no row is ticked.
                                    stringSql = "select
	'' as [选择] 
		,t1.U_CheckUser as [质检员] 
		,t0.DocEntry as [送检单号]  
		,t1.U_OWORNO as [生产订单] 
		,t0.U_PRTDate as [送检日期] 
		,t0.U_DocUser as [制单人]  
		,t1.U_ItemCode as [物料编号] 
		,t1.U_ItemName as [物料描述] 
		,t1.u_warehouse as [收货仓库] 
		,t1.U_ChkQty as [送检数量] 
		,case t1.U_IsCheck when 'Y' then t1.U_InQty else t1.U_ChkQty end  as [验收数量] 
		,case t1.U_IsCheck when 'Y' then t1.U_SQty  else t1.U_ChkQty end  as [抽检数量] 
		,case t1.U_IsCheck when 'Y' then t1.U_GoodQty  else t1.U_ChkQty end as [合格数量] 
		,t1.U_GoodQty2 as [让步接收] 
		,t1.U_LQty as [不合格] 
		, case t1.U_FResult when 'Y' THEN '合格' when 'N' THEN '不合格' end as [检验结果] 
		,t1.U_ClaimDate as [要求日期] 
		, case when len(t1.U_ClaimTime)>0 then convert(nvarchar(2),left(t1.U_ClaimTime,2))+':'+convert(nvarchar(2),right(t1.U_ClaimTime,2)) end as [要求时间] 
		,t1.U_DueDate as [完成日期] 
		, case when len(t1.U_DueTime)>0 then convert(nvarchar(2),left(t1.U_DueTime,2))+':'+convert(nvarchar(2),right(t1.U_DueTime,2)) end as [完成时间] 
		,t1.LineId as [送检单行] 
		,isnull(t1.U_IsCheck,'N') as [是否检验] 
from [@SJ_INVC] t0 inner join [@SJ_INVC1] t1 on t0.DocEntry = t1.DocEntry 
where  t0.u_status <> 'C' and t1.U_OWORNO <> '' and t1.U_IsCreate <> 'Y'" & WhereString & " 
order by t0.DocEntry,t1.LineId"

                                    ' Get_DataRow runs the query first only to test whether it
                                    ' returns rows. If it does, the form's DataTable runs the same
                                    ' SQL again to fill the grid.
                                    Dim rs() As DataRow = PublicClass.PublicFun.Get_DataRow(stringSql, GlobalObject.Connection, "")
                                    If rs.Length > 0 Then
                                        grid = oForm.Items.Item("Grid").Specific
                                        ' Rebinding to the form's "DataTable" and clearing it
                                        ' drops the previous rows before ExecuteQuery refills it.
                                        grid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                                        grid.DataTable.Clear()
                                        oForm.DataSources.DataTables.Item("DataTable").ExecuteQuery(stringSql)

                                        ' The checkbox type and link types are set after each
                                        ' load, on the columns the query has just produced.
                                        grid.Columns.Item("选择").Type = SAPbouiCOM.BoGridColumnType.gct_CheckBox
                                        CType(grid.Columns.Item("生产订单"), Object).LinkedObjectType = "202"
                                        CType(grid.Columns.Item("物料编号"), Object).LinkedObjectType = "4"
                                        CType(grid.Columns.Item("收货仓库"), Object).LinkedObjectType = "64"

                                        ' Starting at index 2 leaves 选择 (index 0) and 质检员 (index
                                        ' 1) editable, so the user can tick rows and enter an
                                        ' inspector. All later columns, including the quantities
                                        ' Confirm writes back, are read-only and sortable.
                                        For E = 2 To grid.Columns.Count - 1
                                            grid.Columns.Item(E).Editable = False
                                            grid.Columns.Item(E).TitleObject.Sortable = True
                                        Next

                                        ' 是否检验 is hidden but kept, because Confirm reads it to
                                        ' skip lines that are already inspected.
                                        grid.Columns.Item("是否检验").Visible = False
                                        grid.AutoResizeColumns()
                                    Else
                                        ' With no matching rows, the grid is emptied and the event
                                        ' is cancelled. Exit Sub inside the Try still runs the
                                        ' Finally, so the form is unfrozen.
                                        grid = oForm.Items.Item("Grid").Specific
                                        grid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                                        grid.DataTable.Clear()

                                        GlobalObject.SboApplication.SetStatusBarMessage("当前日期未发现有效单据！", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                        BubbleEvent = False
                                        Exit Sub
                                    End If

                                Catch ex As Exception
                                    ' A failed query also leaves an empty grid. The Finally block
                                    ' still unfreezes the form.
                                    grid = oForm.Items.Item("Grid").Specific
                                    grid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                                    grid.DataTable.Clear()

                                    GlobalObject.SboApplication.SetStatusBarMessage("查询数据失败，请联系管理员！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                Finally
                                    '解冻窗体
                                    oForm.Freeze(False)
                                End Try
                            ElseIf pVal.ItemUID = "Confirm" Then
                                grid = oForm.Items.Item("Grid").Specific
                                ' An empty grid makes Confirm do nothing, with no message.
                                If grid.DataTable.Rows.Count > 0 Then
                                    ' iProgress is the 1-based position among ticked rows for the progress
                                    ' message; iChecked is the total number ticked.
                                    Dim iProgress As Integer = 1
                                    Dim iChecked As Integer = 0
                                    ' The first pass only counts ticked rows. The total feeds the
                                    ' [n/total] progress text, and a zero count stops before the
                                    ' confirmation dialog.
                                    For i = 0 To grid.DataTable.Rows.Count - 1
                                        If Trim(grid.DataTable.GetValue("选择", i)) = "Y" Then
                                            iChecked = iChecked + 1
                                        End If
                                    Next

                                    If iChecked > 0 Then
                                        If PublicClass.PublicFun.Set_MsgBox(GlobalObject.SboApplication, GlobalObject.SBOLanguage, "是否确认前选中行的检验结果，并立即确认?", "Do you want to Create delivery?", "是", "否", "Yes", "No") = True Then
                                            ' The second pass walks every row. Unticked rows hit
                                            ' Continue For; ticked rows run the update test and
                                            ' advance iProgress.
                                            For i = 0 To grid.DataTable.Rows.Count - 1
                                                If GlobalObject.Logger.IsDebugEnabled = True Then
                                                    GlobalObject.Logger.Debug("日志信息: 反馈入库检验结果;改变行颜色成功;第" & CType(GlobalObject.CurrentRow, String) & "行;")
                                                End If

                                                GlobalObject.SboApplication.SetStatusBarMessage("正在反馈检验结果，单号 - [" & Trim(grid.DataTable.GetValue("送检单号", i)) & "] 物料 - [" & Trim(grid.DataTable.GetValue("物料描述", i)) & "], 进度[" & iProgress.ToString & "/" & iChecked.ToString & "]... ...！", SAPbouiCOM.BoMessageTime.bmt_Short, False)

                                                If Trim(grid.DataTable.GetValue("选择", i)) = "Y" Then
                                                    GlobalObject.Logger.Warn("日志信息1：" & Trim(grid.DataTable.GetValue("质检员", i)))
                                                    GlobalObject.Logger.Warn("日志信息2：" & Trim(grid.DataTable.GetValue("是否检验", i)))
                                                    ' Only lines whose hidden 是否检验 is still N are
                                                    ' written; checked lines already inspected are
                                                    ' skipped but still advance the iProgress counter.
                                                    ' The date is stamped from the database server clock
                                                    ' as yyyyMMdd and the time as HHMM, so 14:05 becomes
                                                    ' '1405', the form the query shows as HH:MM. A
                                                    ' failing update is reported; Yes goes on to the next
                                                    ' row, No stops with the grid not reloaded.
                                                    If Trim(grid.DataTable.GetValue("是否检验", i)) = "N" Then
                                                        Try
                                                            ' The quantities come from the grid cells converted
                                                            ' to Double and are concatenated into the SQL. The
                                                            ' line is found by its 送检单号 and hidden 送检单行 values.
                                                            ' U_FResult is always set to 'Y', which the query
                                                            ' shows as 合格.
                                                            stringSql = "update [@SJ_INVC1] 
set U_IsCheck = 'Y' 
	,U_IsDefault ='Y' 
	,U_SQty = " & CType(grid.DataTable.GetValue("抽检数量", i), Double) & " 
	,U_InQty = " & CType(grid.DataTable.GetValue("验收数量", i), Double) & " 
	,U_GoodQty = " & CType(grid.DataTable.GetValue("合格数量", i), Double) & " 
	,U_GoodQty2 = " & CType(grid.DataTable.GetValue("让步接收", i), Double) & " 
	,U_LQty = " & CType(grid.DataTable.GetValue("不合格", i), Double) & " 
	,U_CheckUser = '" & Replace(Trim(grid.DataTable.GetValue("质检员", i)), "'", "''") & "' 
	,U_FResult = 'Y' 
	,U_DueDate = CONVERT(nvarchar(10),GETDATE(),112) 
	,U_DueTime = right(('00'+convert(nvarchar(2),DATEPART(HH,GETDATE()))),2)+right(('00'+convert(nvarchar(2),DATEPART(MI,GETDATE()))),2)
where DocEntry = '" & Replace(Trim(grid.DataTable.GetValue("送检单号", i)), "'", "''") & "' and LineId = '" & Replace(Trim(grid.DataTable.GetValue("送检单行", i)), "'", "''") & "'"
                                                            ' An exception from this call is caught below, where
                                                            ' the user chooses whether to continue.
                                                            PublicClass.PublicFun.RecordSet(stringSql, GlobalObject.Connection, "")

                                                        Catch ex As Exception
                                                            If PublicClass.PublicFun.Set_MsgBox(GlobalObject.SboApplication, GlobalObject.SBOLanguage, "送检单 - [" & Trim(grid.DataTable.GetValue("送检单号", i)) & "]对应 物料 - [" & Trim(grid.DataTable.GetValue("物料描述", i)) & "]，检验结果确认失败！" & vbLf & "，原因：" & ex.Message & vbLf & "是否继续确认其他选择行", "Do you want to Create delivery?", "是", "否", "Yes", "No") = False Then
                                                                BubbleEvent = False
                                                                Exit Sub
                                                            End If
                                                        End Try
                                                    End If

                                                    iProgress = iProgress + 1
                                                Else
                                                    Continue For
                                                End If
                                            Next

                                            ' Clicking DataLoad from code reruns the query with
                                            ' the current filters, so lines just confirmed drop
                                            ' out unless ShowAll is ticked.
                                            GlobalObject.SboApplication.SetStatusBarMessage("检验结果反馈完成！", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                            oForm.Items.Item("DataLoad").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                        Else
                                            ' Answering No to the confirmation cancels without
                                            ' writing anything.
                                            BubbleEvent = False
                                            Exit Sub
                                        End If
                                    Else
                                        ' At least one ticked row is required. The event is
                                        ' cancelled and an error-styled status message is shown.
                                        GlobalObject.SboApplication.SetStatusBarMessage("请至少勾选一行需要反馈检验结果的数据行！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                        BubbleEvent = False
                                        Exit Sub
                                    End If
                                Else
                                    Exit Sub
                                End If
                            End If
                        End If

                End Select

            Catch ex As Exception
                ' Only the exception message is shown. Grid changes made before the failure stay
                ' on screen.
                GlobalObject.SboApplication.SetStatusBarMessage(ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
            End Try
        End Sub

        ''' <summary>
        ''' Empty; this class does no menu handling here.
        ''' </summary>
        Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        End Sub

        ''' <summary>
        ''' Acts only on the before-action pass. It builds the form from the embedded resource named
        ''' by docFormXml, then applies rights. Superusers and users whose right is "F" get all
        ''' modes plus the filter setup. Users with "N" get OK mode with view-only modes, and
        ''' Set_FormData is not run, so the DocUser combo stays unfilled. Any other right value
        ''' changes no modes and also skips Set_FormData. The form is made visible in every case.
        ''' </summary>
        Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, ByVal docFormXml As String, ByVal bModule As Boolean)
            Dim oForm As SAPbouiCOM.Form
            Dim XMLDoc As New Xml.XmlDocument

            If pVal.BeforeAction = True Then
                oForm = PublicClass.PublicFun.FormCreate(GlobalObject.SboApplication, Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(docFormXml), GlobalObject.FormCount, "")

                If PublicClass.PublicFun.Check_IsSuperUser(GlobalObject.SboApplication.Company.UserName, GlobalObject.Connection) = False Then
                    ' Get_FormRight is called separately in each branch, so a user with "N" causes
                    ' two lookups.
                    If PublicClass.PublicFun.Get_FormRight("CALRAVEX_PRBC", GlobalObject.SboApplication.Company.UserName, GlobalObject.Connection) = "F" Then
                        oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_All
                        Call Set_FormData(oForm)     '生成窗体后设置窗体选项
                    ElseIf PublicClass.PublicFun.Get_FormRight("CALRAVEX_PRBC", GlobalObject.SboApplication.Company.UserName, GlobalObject.Connection) = "N" Then
                        oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
                        oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_View
                        oForm.SupportedModes += 4
                    End If
                Else
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_All
                    Call Set_FormData(oForm)     '生成窗体后设置窗体选项
                End If

                oForm.Visible = True
            End If
        End Sub

        ''' <summary>
        ''' Prepares an editable form for filtering. It fills the DocUser combo and selects the 全部
        ''' entry, so the first DataLoad applies no creator filter.
        ''' </summary>
        Private Sub Set_FormData(ByVal oForm As SAPbouiCOM.Form)
            oForm.EnableMenu("1282", False)     '添加
            oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE

            ' Lists only users who appear as U_DocUser on at least one [@SJ_INVC] header. The user
            ' code is shown when U_NAME is blank, and the fixed '-1' row is appended last as 全部.
            Dim stringSql As String = "select distinct USER_CODE,case when isnull(U_NAME,'') = '' then USER_CODE else U_NAME end  as U_NAME  
from OUSR t0   
inner join [@SJ_INVC] t1 on t0.USER_CODE = t1.U_DocUser  
union all 
select '-1','全部'"
            PublicClass.PublicFun.Set_ComboxValue(stringSql, oForm, "DocUser", GlobalObject.Connection, "")
            oForm.Items.Item("DocUser").Specific.Select("-1", SAPbouiCOM.BoSearchKey.psk_ByValue)
        End Sub

    End Class
End Namespace
