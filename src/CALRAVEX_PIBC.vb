' Drives a grid-based screen that lists inspection lines from the [@SJ_PURC] header and
' [@SJ_PURC1] line tables and writes confirmed results back to them. MenuEvent_FormCreate builds
' the form from an embedded XML resource, checks the user's rights, and calls Set_FormData to fill
' the DocUser combo. After that, ItemEvent handles the screen. DataLoad builds a filtered query
' into the form's "DataTable". Double-clicking the 质检员 column copies or clears that value across
' the checked rows. Confirm updates each checked, not-yet-inspected line and then clicks DataLoad
' again so the grid is reloaded from the database.
Imports System.Runtime.InteropServices
Imports System.Xml

Namespace MMS
Public Class CALRAVEX_PIBC
    Inherits MMS.BaseForm
#Region "动态加载菜单"
    ''' <summary>
    ''' Every branch acts only after the UI has handled the event (BeforeAction = False). Grid edits
    ''' stay in the form's DataTable and reach the database only through the Confirm branch.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        Dim oGrid As SAPbouiCOM.Grid
        Dim sSql As String = ""
        oForm = MMS.GlobalObject.SboApplication.Forms.Item(FormUID)
        Try
            Dim oDR() As DataRow
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK
                    If pVal.BeforeAction = False Then
                        If pVal.ItemUID = "Grid" Then
                            oGrid = oForm.Items.Item("Grid").Specific
                            If pVal.ColUID = "质检员" Then
                                ' The clicked row's own 质检员 value picks the action. If it is
                                ' blank, the user is asked whether to blank 质检员 on every checked
                                ' row. Otherwise that value is copied to every checked row,
                                ' including the clicked row if it is checked.
                                If Trim(oGrid.DataTable.GetValue("质检员", pVal.Row)) = "" Then
                                    If PublicClass.PublicFun.Set_MsgBox(MMS.GlobalObject.SboApplication, MMS.GlobalObject.SBOLanguage, "是否清空当前选中行数据的质检员?", "Do you want to Create delivery?", "是", "否", "Yes", "No") = True Then
                                        For i As Integer = 0 To oGrid.DataTable.Rows.Count - 1
                                            ' The 选择 column is a checkbox grid column, so a
                                            ' checked row reads back as "Y".
                                            If Trim(oGrid.DataTable.GetValue("选择", i)) = "Y" Then
                                                oGrid.DataTable.SetValue("质检员", i, "")
                                            End If
                                        Next
                                    End If
                                Else
                                    If PublicClass.PublicFun.Set_MsgBox(MMS.GlobalObject.SboApplication, MMS.GlobalObject.SBOLanguage, "是否讲其他选中行设置为当前质检员 - 【" & Trim(oGrid.DataTable.GetValue("质检员", pVal.Row)) & "】?", "Do you want to Create delivery?", "是", "否", "Yes", "No") = True Then
                                        For i As Integer = 0 To oGrid.DataTable.Rows.Count - 1
                                            If Trim(oGrid.DataTable.GetValue("选择", i)) = "Y" Then
                                                oGrid.DataTable.SetValue("质检员", i, Trim(oGrid.DataTable.GetValue("质检员", pVal.Row)))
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

                            ' Each filter below is appended as an extra " and ..." clause after
                            ' the fixed where clause of the query. An empty Filters string
                            ' therefore means no extra restriction.
                            Dim Filters As String = "" '查询筛选

                            '筛选供应商
                            If Trim(oForm.Items.Item("CardCode").Specific.String) <> "" Then
                                ' Single quotes in user text are doubled, so the value stays
                                ' inside its SQL string literal.
                                Filters += " and t0.U_CardCode = '" & Replace(Trim(oForm.Items.Item("CardCode").Specific.String), "'", "''") & "'"
                            End If

                            '筛选制单人
                            If Trim(oForm.DataSources.UserDataSources.Item("DocUser").Value) <> "" AndAlso Trim(oForm.DataSources.UserDataSources.Item("DocUser").Value) <> "-1" Then
                                Filters += " and t0.U_DocUser = '" & Replace(Trim(oForm.DataSources.UserDataSources.Item("DocUser").Value), "'", "''") & "'"
                            End If

                            ' Both sides of the date filter are fixed-width 8-digit yyyyMMdd
                            ' strings, because SQL style 112 produces the same shape as the .NET
                            ' format. As strings, their order matches date order. Filling only one
                            ' of SDate or TDate gives an open-ended range. CDate throws on text it
                            ' cannot parse, and the inner Catch handles that.
                            If Trim(oForm.Items.Item("SDate").Specific.String) <> "" And Trim(oForm.Items.Item("TDate").Specific.String) <> "" Then
                                Filters += " and convert(nvarchar(10),t0.u_prtDate,112) >= '" & CDate(oForm.Items.Item("SDate").Specific.String).ToString("yyyyMMdd") & "'"
                                Filters += " and convert(nvarchar(10),t0.u_prtDate,112) <= '" & CDate(oForm.Items.Item("TDate").Specific.String).ToString("yyyyMMdd") & "'"
                            ElseIf Trim(oForm.Items.Item("SDate").Specific.String) = "" And Trim(oForm.Items.Item("TDate").Specific.String) <> "" Then
                                Filters += " and convert(nvarchar(10),t0.u_prtDate,112) <= '" & CDate(oForm.Items.Item("TDate").Specific.String).ToString("yyyyMMdd") & "'"
                            ElseIf Trim(oForm.Items.Item("SDate").Specific.String) <> "" And Trim(oForm.Items.Item("TDate").Specific.String) = "" Then
                                Filters += " and convert(nvarchar(10),t0.u_prtDate,112) >= '" & CDate(oForm.Items.Item("SDate").Specific.String).ToString("yyyyMMdd") & "'"
                            End If

                            '筛选送检单号
                            If Trim(oForm.Items.Item("CkeckDoc").Specific.String) <> "" Then
                                ' CkeckDoc narrows the result to a single document by its
                                ' DocEntry.
                                Filters += " and t0.DocEntry = '" & Replace(Trim(oForm.Items.Item("CkeckDoc").Specific.String), "'", "''") & "'"
                            End If

                            '筛选是否显示所有
                            If oForm.Items.Item("ShowAll").Specific.Checked = False Then
                                ' With ShowAll unchecked, only lines whose U_IsCheck is null or
                                ' 'N' are listed. After a confirm and reload, confirmed lines
                                ' therefore drop out of the grid.
                                Filters = Filters & " and isnull(t1.U_IsCheck,'N') = 'N'"
                            End If

                            Try
                                oForm.Freeze(True)
                                ' The 验收数量, 抽检数量 and 合格数量 columns fall back to U_ChkQty until a
                                ' line is inspected, so Confirm writes the full submitted quantity
                                ' unless the line already holds its own figures. The time columns
                                ' turn a 4-character HHMM value into HH:MM; for example, '0930'
                                ' becomes '09:30'. An empty time gives NULL. Lines with U_IsCreate
                                ' = 'Y' are always excluded.
                                sSql = "select	'' as [选择] 
		,t1.U_CheckUser as [质检员] 
		,t0.DocEntry as [送检单]  
		,t1.LineId as [送检行] 
		,t0.U_CardCode as [供应商编号] 
		,t0.U_CardName as [供应商名称] 
		,t0.U_PRTDate as [送检日期] 
		,t0.U_DocUser as [制单人]  
		,t1.U_ItemCode as [物料编号] 
		,t1.U_ItemName as [物料描述] 
		,t1.U_ChkQty as [送检数量] 
		,case t1.U_IsCheck when N'Y' then t1.U_InQty else t1.U_ChkQty end  as [验收数量] 
		,case t1.U_IsCheck when N'Y' then t1.U_SQty  else t1.U_ChkQty end  as [抽检数量] 
		,case t1.U_IsCheck when N'Y' then t1.U_GoodQty  else t1.U_ChkQty end as [合格数量] 
		,t1.U_GoodQty2 as [让步接收] 
		,t1.U_LQty as [不合格] 
		,isnull(t1.U_IsCheck,'N') as [是否检验] 
		, case t1.U_FResult when N'Y' THEN N'合格' when N'N' THEN N'不合格' end as [检验结果] 
		,t1.U_ClaimDate as [要求日期] 
		, case when len(t1.U_ClaimTime)>0 then convert(nvarchar(2),left(t1.U_ClaimTime,2))+':'+convert(nvarchar(2),right(t1.U_ClaimTime,2)) end as [要求时间] 
		,t1.U_DueDate as [完成日期] 
		, case when len(t1.U_DueTime)>0 then convert(nvarchar(2),left(t1.U_DueTime,2))+':'+convert(nvarchar(2),right(t1.U_DueTime,2)) end as [完成时间] 
		,t1.U_PurDoc as [采购收货] 
		,t1.U_PurLine as [采购收货行] 
from [@SJ_PURC] t0 inner join [@SJ_PURC1] t1 on t0.DocEntry = t1.DocEntry 
where t1.U_ItemCode <> '' and t1.U_IsCreate <> 'Y'" & Filters & " 
order by t0.DocEntry,t1.LineId"
                                ' The first run of the query only checks whether any row matches.
                                ' The same SQL is run again through ExecuteQuery to fill the grid.
                                oDR = PublicClass.PublicFun.Get_DataRow(sSql, MMS.GlobalObject.Connection, "")
                                If oDR.Length > 0 Then
                                    oGrid = oForm.Items.Item("Grid").Specific
                                    ' The grid is bound to the form's "DataTable" data source.
                                    ' Reads and writes elsewhere in this class go through that
                                    ' table.
                                    oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                                    oGrid.DataTable.Clear()

                                    oForm.DataSources.DataTables.Item("DataTable").ExecuteQuery(sSql)
                                    ' Column settings are applied after ExecuteQuery because the
                                    ' query defines the columns by their aliases.
                                    oGrid.Columns.Item("选择").Type = SAPbouiCOM.BoGridColumnType.gct_CheckBox
                                    ' Setting LinkedObjectType turns these cells into link arrows
                                    ' that open the object with that type code.
                                    CObj(oGrid.Columns.Item("采购收货")).LinkedObjectType = "20"
                                    CObj(oGrid.Columns.Item("物料编号")).LinkedObjectType = "4"
                                    CObj(oGrid.Columns.Item("供应商编号")).LinkedObjectType = "2"
                                    oGrid.Columns.Item("送检数量").RightJustified = True
                                    oGrid.Columns.Item("验收数量").RightJustified = True
                                    oGrid.Columns.Item("抽检数量").RightJustified = True
                                    oGrid.Columns.Item("合格数量").RightJustified = True
                                    oGrid.Columns.Item("让步接收").RightJustified = True
                                    oGrid.Columns.Item("不合格").RightJustified = True
                                    ' Columns 0 (选择) and 1 (质检员) stay editable. Every column after
                                    ' them becomes read-only and sortable.
                                    For i As Integer = 2 To oGrid.Columns.Count - 1
                                        oGrid.Columns.Item(i).Editable = False
                                        oGrid.Columns.Item(i).TitleObject.Sortable = True
                                    Next
                                Else
                                    oGrid = oForm.Items.Item("Grid").Specific
                                    oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                                    oGrid.DataTable.Clear()
                                    MMS.GlobalObject.SboApplication.SetStatusBarMessage("当前日期未发现有效单据！", SAPbouiCOM.BoMessageTime.bmt_Short)
                                    BubbleEvent = False
                                    ' Leaving through Exit Sub still runs the Finally block, so
                                    ' the form is always unfrozen.
                                    Exit Sub
                                End If
                            Catch ex As Exception
                                ' If the query or the grid setup fails, the grid is emptied rather
                                ' than left partly loaded.
                                oGrid = oForm.Items.Item("Grid").Specific
                                oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                                oGrid.DataTable.Clear()
                                MMS.GlobalObject.SboApplication.SetStatusBarMessage("查询数据失败，请联系管理员！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            Finally
                                oForm.Freeze(False)
                            End Try
                        ElseIf pVal.ItemUID = "Confirm" Then
                            oGrid = oForm.Items.Item("Grid").Specific
                            If oGrid.DataTable.Rows.Count > 0 Then
                                ' Index is the 1-based progress counter shown in the status bar,
                                ' and Total is the number of checked rows. Index advances only on
                                ' checked rows, so it ends at Total + 1.
                                Dim Index As Integer = 1, Total As Integer = 0
                                '选择行
                                For r As Integer = 0 To oGrid.DataTable.Rows.Count - 1
                                    If Trim(oGrid.DataTable.GetValue("选择", r)) = "Y" Then
                                        Total = Total + 1
                                    End If
                                Next

                                If Total > 0 Then
                                    If PublicClass.PublicFun.Set_MsgBox(MMS.GlobalObject.SboApplication, MMS.GlobalObject.SBOLanguage, "是否确认前选中行的检验结果，并立即确认?", "Do you want to Create delivery?", "是", "否", "Yes", "No") = True Then
                                        For r As Integer = 0 To oGrid.DataTable.Rows.Count - 1
                                            ' The progress message is set for each row in the
                                            ' loop, before the row is checked for selection.
                                            MMS.GlobalObject.SboApplication.SetStatusBarMessage("正在反馈检验结果，单号 - [" & Trim(oGrid.DataTable.GetValue("送检单", r)) & "] 物料 - [" & Trim(oGrid.DataTable.GetValue("物料描述", r)) & "], 进度[" & Index.ToString & "/" & Total.ToString & "]... ...！", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                            '反馈检验结果
                                            If Trim(oGrid.DataTable.GetValue("选择", r)) = "Y" Then
                                                ' Lines already marked inspected are counted in the
                                                ' progress but are not written again.
                                                If Trim(oGrid.DataTable.GetValue("是否检验", r)) = "N" Then
                                                    Try
                                                        ' Each line is updated on its own, matched by
                                                        ' DocEntry and LineId. There is no surrounding
                                                        ' transaction, so lines confirmed before a failure
                                                        ' stay updated. U_FResult is always set to 'Y'.
                                                        ' U_DueDate is today's date as yyyyMMdd. U_DueTime
                                                        ' is built as zero-padded HHMM; for example, hour 9
                                                        ' becomes right('009',2) = '09'.
                                                        PublicClass.PublicFun.RecordSet("update [@SJ_PURC1]  " & vbLf & "set U_IsCheck = 'Y'  " _
       & vbLf & vbTab & ",U_IsDefault ='Y'  " _
       & vbLf & vbTab & ",U_SQty = " & CDbl(oGrid.DataTable.GetValue("抽检数量", r)) & "  " _
       & vbLf & vbTab & ",U_InQty = " & CDbl(oGrid.DataTable.GetValue("验收数量", r)) & "  " _
       & vbLf & vbTab & ",U_GoodQty = " & CDbl(oGrid.DataTable.GetValue("合格数量", r)) & "  " _
       & vbLf & vbTab & ",U_GoodQty2 = " & CDbl(oGrid.DataTable.GetValue("让步接收", r)) & "  " _
       & vbLf & vbTab & ",U_LQty = " & CDbl(oGrid.DataTable.GetValue("不合格", r)) & "  " _
       & vbLf & vbTab & ",U_CheckUser = '" & Replace(Trim(oGrid.DataTable.GetValue("质检员", r)), "'", "''") & "'  " _
       & vbLf & vbTab & ",U_FResult = 'Y'  " _
       & vbLf & vbTab & ",U_DueDate = CONVERT(nvarchar(10),GETDATE(),112)  " _
       & vbLf & vbTab & ",U_DueTime = right(('00'+convert(nvarchar(2),DATEPART(HH,GETDATE()))),2)+right(('00'+convert(nvarchar(2),DATEPART(MI,GETDATE()))),2) " _
       & vbLf & "where DocEntry = '" & Trim(oGrid.DataTable.GetValue("送检单", r)) & "' and LineId = '" & Trim(oGrid.DataTable.GetValue("送检行", r)) & "'", MMS.GlobalObject.Connection, "")
                                                    Catch ex As Exception
                                                        ' A failed line lets the user either continue with
                                                        ' the remaining checked rows or stop the whole
                                                        ' confirm at once.
                                                        If PublicClass.PublicFun.Set_MsgBox(MMS.GlobalObject.SboApplication, MMS.GlobalObject.SBOLanguage, "送检单 - [" & Trim(oGrid.DataTable.GetValue("送检单", r)) & "]对应 物料 - [" & Trim(oGrid.DataTable.GetValue("物料描述", r)) & "]，检验结果确认失败！" & vbLf & "，原因：" & ex.Message & vbLf & "是否继续确认其他选择行", "Do you want to Create delivery?", "是", "否", "Yes", "No") = True Then
                                                            '继续确认其他选择行
                                                        Else
                                                            BubbleEvent = False
                                                            Exit Sub
                                                        End If
                                                    End Try
                                                End If
                                                Index = Index + 1
                                            End If
                                        Next
                                        MMS.GlobalObject.SboApplication.SetStatusBarMessage("检验结果反馈完成！", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                        ' Clicking DataLoad through code reloads the grid with the
                                        ' current filters, so it shows the updated database state.
                                        oForm.Items.Item("DataLoad").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                    Else
                                        BubbleEvent = False
                                        Exit Sub
                                    End If
                                Else
                                    ' Confirm needs at least one checked row. With no selection it
                                    ' only shows a status-bar message.
                                    MMS.GlobalObject.SboApplication.SetStatusBarMessage("请至少勾选一行需要反馈检验结果的数据行！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                    BubbleEvent = False
                                    Exit Sub
                                End If
                            End If
                        End If
                    End If
            End Select
        Catch ex As Exception
            ' Any exception that the inner handlers did not catch is shown as an error in the
            ' status bar.
            MMS.GlobalObject.SboApplication.SetStatusBarMessage(ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
        End Try
    End Sub
    ''' <summary>
    ''' This form handles no menu events of its own.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

    End Sub
    ''' <summary>
    ''' Work happens only in the before-action phase. docFormXml names a manifest resource in this
    ''' assembly that holds the form definition.
    ''' </summary>
    Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, ByVal docFormXml As String, ByVal bModule As Boolean)
        Dim oForm As SAPbouiCOM.Form
        Dim oXmlDoc As New System.Xml.XmlDocument
        If pVal.BeforeAction = True Then
            oForm = PublicClass.PublicFun.FormCreate(MMS.GlobalObject.SboApplication _
                                                 , System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(docFormXml) _
                                                 , MMS.GlobalObject.FormCount, "")
            ' Super users and users whose CALRAVEX_PIBC form right is "F" get all form modes and a
            ' populated DocUser combo. Any other right opens the form in OK mode with view-only
            ' support. In that case Set_FormData is not called, so the combo is not filled.
            If PublicClass.PublicFun.Check_IsSuperUser(MMS.GlobalObject.SboApplication.Company.UserName, MMS.GlobalObject.Connection) = False Then
                If PublicClass.PublicFun.Get_FormRight("CALRAVEX_PIBC", MMS.GlobalObject.SboApplication.Company.UserName, MMS.GlobalObject.Connection) = "F" Then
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
            oForm.Visible = True
        End If
    End Sub
    ''' <summary>
    ''' Prepares the form for an editing user. It turns off menu "1282", switches to add mode and
    ''' loads the creator filter combo.
    ''' </summary>
    Private Sub Set_FormData(ByVal oForm As SAPbouiCOM.Form)
        oForm.EnableMenu("1282", False)
        oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE

        ' The combo lists only users who appear as U_DocUser on some [@SJ_PURC] document. When a
        ' user's name is blank, the user code is shown instead. The UNION ALL appends the "-1"
        ' entry, which ItemEvent reads as no filter.
        Dim sSql As String = "select distinct USER_CODE,case when isnull(U_NAME,'') = '' then USER_CODE else U_NAME end  as U_NAME  " & vbLf &
            "from OUSR t0   " & vbLf &
            "inner join [@SJ_PURC] t1 on t0.USER_CODE = t1.U_DocUser  " & vbLf &
            "union all " & vbLf &
            "select '-1','全部'"


        PublicClass.PublicFun.Set_ComboxValue(sSql, oForm, "DocUser", MMS.GlobalObject.Connection, "")
        ' The combo starts on the "-1" entry, so the first load is not filtered by creator.
        oForm.Items.Item("DocUser").Specific.Select("-1", SAPbouiCOM.BoSearchKey.psk_ByValue)

    End Sub

#End Region

End Class
End Namespace
