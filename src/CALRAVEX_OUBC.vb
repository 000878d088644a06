' Lets inspectors confirm inspection lines in a SAP Business One form. A grid is filled from the
' [@SJ_MMSOUCK] header and [@SJ_MMSOUCK1] line tables, filtered by the fields on the form, and the
' checked rows are written back as passed. MenuEvent_FormCreate builds the form from an embedded
' XML resource. For superusers and users with right "F" it calls Set_FormData, which fills the
' DocUser combo whose "-1" entry the load filter treats as no filter. ItemEvent acts after each
' event: DataLoad reloads the grid, a double-click on 质检员 copies or clears the inspector across
' checked rows, and Confirm updates checked lines and then clicks DataLoad to refresh.
Imports SAPbouiCOM

Namespace MMS
Public Class CALRAVEX_OUBC
    Inherits BaseForm
    ''' <summary>
    ''' Reacts only when BeforeAction is False, so the grid and database are changed after the
    ''' platform has handled the event. Any exception not caught by an inner Try ends up in the
    ''' outer handler as a status bar error.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim queryString As String = ""
        Dim oForm As SAPbouiCOM.Form
        Dim oGrid As SAPbouiCOM.Grid

        ' The form is looked up before the Try, so a failed lookup is not reported by the handler
        ' at the end of this method.
        oForm = GlobalObject.SboApplication.Forms.Item(FormUID)
        Try
            Select Case pVal.EventType
                Case BoEventTypes.et_DOUBLE_CLICK
                    If (pVal.BeforeAction = False) Then
                        If (pVal.ItemUID = "Grid") Then
                            oGrid = oForm.Items.Item("Grid").Specific
                            ' The double-clicked cell decides the action: an empty 质检员 clears the
                            ' inspector on every checked row, and a filled one copies its trimmed
                            ' value to every checked row. Unchecked rows are never touched, and
                            ' nothing is written to the database until Confirm.
                            If (pVal.ColUID = "质检员") Then
                                If (Trim(oGrid.DataTable.GetValue("质检员", pVal.Row)) = "") Then
                                    If (PublicClass.PublicFun.Set_MsgBox(GlobalObject.SboApplication, GlobalObject.SBOLanguage, "是否清空当前选中行数据的质检员?", "Do you want to Create delivery?", "是", "否", "Yes", "No", ) = True) Then
                                        For i = 0 To oGrid.DataTable.Rows.Count - 1
                                            If (Trim(oGrid.DataTable.GetValue("选择", i)) = "Y") Then
                                                oGrid.DataTable.SetValue("质检员", i, "")
                                            End If
                                        Next
                                    End If
                                Else
                                    If (PublicClass.PublicFun.Set_MsgBox(GlobalObject.SboApplication, GlobalObject.SBOLanguage, "是否讲其他选中行设置为当前质检员 - 【" & Trim(oGrid.DataTable.GetValue("质检员", pVal.Row)) & "】?", "Do you want to Create delivery?", "是", "否", "Yes", "No", ) = True) Then
                                        For i = 0 To oGrid.DataTable.Rows.Count - 1
                                            If (Trim(oGrid.DataTable.GetValue("选择", i)) = "Y") Then
                                                oGrid.DataTable.SetValue("质检员", i, Trim(oGrid.DataTable.GetValue("质检员", pVal.Row)))
                                            End If
                                        Next
                                    End If

                                End If
                            End If
                        End If
                    End If
                Case BoEventTypes.et_CLICK
                    If (pVal.BeforeAction = False) Then
                        ' Each filter below adds its own " and ..." clause to Extand, which is
                        ' appended after the fixed where clause. Empty fields add nothing, so with
                        ' every field blank the query returns all lines the fixed conditions
                        ' allow.
                        If (pVal.ItemUID = "DataLoad") Then
                            Dim Extand As String = ""
                            If (Trim(oForm.Items.Item("CardCode").Specific.String) <> "") Then
                                Extand = Extand & " and t0.U_CardCode = '" & Trim(oForm.Items.Item("CardCode").Specific.String).Replace("'", "''") & "'"
                            End If

                            ' "-1" is the 全部 entry that Set_FormData adds to the combo, so picking
                            ' it behaves like an empty selection.
                            If (Trim(oForm.DataSources.UserDataSources.Item("DocUser").Value) <> "" AndAlso Trim(oForm.DataSources.UserDataSources.Item("DocUser").Value) <> "-1") Then
                                Extand = Extand & " and t0.U_DocUser = '" & Trim(oForm.DataSources.UserDataSources.Item("DocUser").Value).Replace("'", "''") & "'"
                            End If
                            ' The print date is converted with style 112 to eight-digit yyyyMMdd
                            ' text, so comparing text sorts the same as comparing dates. Both
                            ' bounds are inclusive, and either one can be used alone. CDate runs
                            ' outside the inner Try, so a date that cannot be parsed is reported
                            ' by the outer handler and the grid keeps its old rows.
                            If (Trim(oForm.Items.Item("SDate").Specific.String) <> "" And Trim(oForm.Items.Item("TDate").Specific.String) <> "") Then
                                Extand = Extand & " and convert(nvarchar(10),t0.u_prtDate,112) >= '" & CDate(oForm.Items.Item("SDate").Specific.String).ToString("yyyyMMdd") & "'"
                                Extand = Extand & " and convert(nvarchar(10),t0.u_prtDate,112) <= '" & CDate(oForm.Items.Item("TDate").Specific.String).ToString("yyyyMMdd") & "'"
                            ElseIf (Trim(oForm.Items.Item("SDate").Specific.String) = "" And Trim(oForm.Items.Item("TDate").Specific.String) <> "") Then
                                Extand = Extand & " and convert(nvarchar(10),t0.u_prtDate,112) <= '" & CDate(oForm.Items.Item("TDate").Specific.String).ToString("yyyyMMdd") & "'"
                            ElseIf (Trim(oForm.Items.Item("SDate").Specific.String) <> "" And Trim(oForm.Items.Item("TDate").Specific.String) = "") Then
                                Extand = Extand & " and convert(nvarchar(10),t0.u_prtDate,112) >= '" & CDate(oForm.Items.Item("SDate").Specific.String).ToString("yyyyMMdd") & "'"
                            End If
                            ' Narrows the result to a single inspection document, compared with
                            ' DocEntry as quoted text.
                            If (Trim(oForm.Items.Item("CkeckDoc").Specific.String) <> "") Then
                                Extand = Extand & " and t0.DocEntry = '" & Trim(oForm.Items.Item("CkeckDoc").Specific.String).Replace("'", "''") & "'"
                            End If
                            ' With ShowAll unchecked, lines already inspected are hidden, and a
                            ' null U_IsCheck counts as not inspected.
                            If (oForm.Items.Item("ShowAll").Specific.Checked = False) Then
                                Extand = Extand & " and isnull(t1.U_IsCheck,'N') = 'N'"
                            End If

                            Try
                                ' The Finally below unfreezes the form on every path, including
                                ' the Exit Sub taken when no rows are found.
                                oForm.Freeze(True)
                                ' 选择 is selected as an empty string, so every row starts unchecked
                                ' after each load. For lines not yet inspected, the three quantity
                                ' columns all show U_CheckQty; inspected lines show U_OUFBQty.
                                ' Times stored as HHmm text are shown with a colon, so "0905"
                                ' becomes "09:05". Lines whose U_IsCreate is null are dropped as
                                ' well, because comparing NULL with 'Y' is not true.
                                queryString = "select	'' as [选择] 
		,t1.U_CheckUser as [质检员] 
		,t0.DocEntry as [送检单号]  
		,t1.U_PurDoc as [采购订单] 
		,t0.U_CardCode as [供应商编号] 
		,t0.U_CardName as [供应商名称] 
		,t0.U_DocDate as [送检日期] 
		,t0.U_DocUser as [制单人]  
		,t1.U_ItemCode as [物料编号] 
		,t1.U_ItemName as [物料描述] 
		,t1.U_CheckQty as [送检数量] 
		,case t1.U_IsCheck when 'Y' then t1.U_OUFBQty else t1.U_CheckQty end  as [验收数量] 
		,case t1.U_IsCheck when 'Y' then t1.U_OUFBQty else t1.U_CheckQty end  as [抽检数量] 
		,case t1.U_IsCheck when 'Y' then t1.U_OUFBQty else t1.U_CheckQty end as [合格数量] 
		,t1.U_GoodQty2 as [让步接收] 
		,t1.U_FaiQty as [不合格] 
		, case t1.U_FResult when 'Y' THEN '合格' when 'N' THEN '不合格' end as [检验结果] 
		,t1.U_ClaimDate as [要求日期] 
		, case when len(t1.U_ClaimTime)>0 then convert(nvarchar(2),left(t1.U_ClaimTime,2))+':'+convert(nvarchar(2),right(t1.U_ClaimTime,2)) end as [要求时间] 
		,t1.U_DueDate as [完成日期] 
		, case when len(t1.U_DueTime)>0 then convert(nvarchar(2),left(t1.U_DueTime,2))+':'+convert(nvarchar(2),right(t1.U_DueTime,2)) end as [完成时间] 
		,t1.U_PurLine as [采购订单行] 
		,t1.LineId as [送检单行] 
		,isnull(t1.U_IsCheck,'N') as [是否检验] 
from [@SJ_MMSOUCK] t0 inner join [@SJ_MMSOUCK1] t1 on t0.DocEntry = t1.DocEntry 
where t1.U_ItemCode <> '' and t1.U_IsCreate <> 'Y'" & Extand & " 
order by t0.DocEntry,t1.LineId"
                                ' The query runs here only to learn whether any row matches.
                                ' ExecuteQuery below runs the same text again to fill the
                                ' DataTable that backs the grid.
                                Dim oRow As DataRow() = PublicClass.PublicFun.Get_DataRow(queryString, GlobalObject.Connection, "")
                                If (oRow.Length > 0) Then
                                    oGrid = oForm.Items.Item("Grid").Specific
                                    ' The grid is bound to the form's "DataTable" source on every
                                    ' path, so the success, empty and error paths all leave it in
                                    ' the same table.
                                    oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                                    oGrid.DataTable.Clear()
                                    oForm.DataSources.DataTables.Item("DataTable").ExecuteQuery(queryString)
                                    oGrid.Columns.Item("选择").Type = BoGridColumnType.gct_CheckBox
                                    ' Columns.Item returns the base column type, so it is cast to
                                    ' Object to set LinkedObjectType through late binding.
                                    CType(oGrid.Columns.Item("采购订单"), Object).LinkedObjectType = "202"
                                    CType(oGrid.Columns.Item("物料编号"), Object).LinkedObjectType = "4"

                                    ' Starts at index 2, leaving 选择 and 质检员, the first two
                                    ' selected columns, editable. Every other column is read-only
                                    ' and sortable.
                                    For g As Integer = 2 To oGrid.Columns.Count - 1
                                        oGrid.Columns.Item(g).Editable = False
                                        oGrid.Columns.Item(g).TitleObject.Sortable = True
                                    Next
                                    ' Hidden but still read by Confirm to skip lines that were
                                    ' already inspected.
                                    oGrid.Columns.Item("是否检验").Visible = False
                                Else
                                    oGrid = oForm.Items.Item("Grid").Specific
                                    oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                                    oGrid.DataTable.Clear()
                                    ' With no matching rows, the grid is left empty, the event is
                                    ' cancelled and the method returns.
                                    GlobalObject.SboApplication.SetStatusBarMessage("当前日期未发现有效单据！")
                                    BubbleEvent = False
                                    Exit Sub
                                End If
                            Catch ex As Exception
                                ' A failed query also empties the grid, so stale rows are not left
                                ' on screen next to the error message.
                                oGrid = oForm.Items.Item("Grid").Specific
                                oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                                oGrid.DataTable.Clear()
                                GlobalObject.SboApplication.SetStatusBarMessage("查询数据失败，请联系管理员！", BoMessageTime.bmt_Short, True)
                            Finally
                                oForm.Freeze(False)
                            End Try
                        ElseIf (pVal.ItemUID = "Confirm") Then
                            oGrid = oForm.Items.Item("Grid").Specific
                            ' An empty grid makes Confirm do nothing, with no message shown.
                            If (oGrid.DataTable.Rows.Count > 0) Then
                                ' iProgress is the 1-based progress counter and iChecked is the number
                                ' of checked rows. With 3 rows checked, the progress shows 1/3,
                                ' 2/3, 3/3.
                                Dim iProgress As Integer = 1
                                Dim iChecked As Integer = 0
                                For o As Integer = 0 To oGrid.DataTable.Rows.Count - 1
                                    If (Trim(oGrid.DataTable.GetValue("选择", o)) = "Y") Then
                                        iChecked = iChecked + 1
                                    End If
                                Next
                                ' At least one checked row is needed before the confirmation
                                ' prompt. Otherwise an error is shown and the event is cancelled.
                                If (iChecked > 0) Then
                                    If (PublicClass.PublicFun.Set_MsgBox(GlobalObject.SboApplication, GlobalObject.SBOLanguage, "是否确认前选中行的检验结果，并立即确认?", "Do you want to Create delivery?", "是", "否", "Yes", "No", ) = True) Then
                                        For o As Integer = 0 To oGrid.DataTable.Rows.Count - 1
                                            ' This status message is written for every row,
                                            ' checked or not. The progress figure advances only on
                                            ' checked rows.
                                            GlobalObject.SboApplication.SetStatusBarMessage("正在反馈检验结果，单号 - [" & Trim(oGrid.DataTable.GetValue("送检单号", o)) & "] 物料 - [" & Trim(oGrid.DataTable.GetValue("物料描述", o)) & "], 进度[" & iProgress.ToString() & "/" & iChecked.ToString() & "]... ...！")
                                            If (Trim(oGrid.DataTable.GetValue("选择", o)) = "Y") Then
                                                ' Checked lines whose hidden 是否检验 is already "Y" are
                                                ' not updated again, but they still count toward the
                                                ' progress.
                                                If (Trim(oGrid.DataTable.GetValue("是否检验", o)) = "N") Then
                                                    Try
                                                        ' Every confirmed line is marked passed, with the
                                                        ' quantities and inspector taken from the grid. The
                                                        ' completion date and time come from the database
                                                        ' server clock, as yyyyMMdd text and zero-padded
                                                        ' HHmm, so 9:05 is stored as "0905". If one row
                                                        ' fails, it is reported; Yes goes on to the next
                                                        ' row, No stops with the grid not reloaded.
                                                        PublicClass.PublicFun.RecordSet("update [@SJ_MMSOUCK1]  " & vbLf &
                                                                                        "set U_IsCheck = 'Y'  " & vbLf &
                                                                                        vbTab & ",U_IsDefault ='Y'  " & vbLf &
                                                                                        vbTab & ",U_SQty = " & CDbl(oGrid.DataTable.GetValue("抽检数量", o)) & "  " & vbLf &
                                                                                        vbTab & ",U_OUFBQty = " & CDbl(oGrid.DataTable.GetValue("验收数量", o)) & "  " & vbLf &
                                                                                        vbTab & ",U_GoodQty = " & CDbl(oGrid.DataTable.GetValue("合格数量", o)) & "  " & vbLf &
                                                                                        vbTab & ",U_GoodQty2 = " & CDbl(oGrid.DataTable.GetValue("让步接收", o)) & "  " & vbLf &
                                                                                        vbTab & ",U_FaiQty = " & CDbl(oGrid.DataTable.GetValue("不合格", o)) & "  " & vbLf &
                                                                                        vbTab & ",U_CheckUser = '" & Trim(oGrid.DataTable.GetValue("质检员", o)).Replace("'", "''") & "'  " & vbLf &
                                                                                        vbTab & ",U_FResult = 'Y'  " & vbLf &
                                                                                        vbTab & ",U_DueDate = CONVERT(nvarchar(10),GETDATE(),112)  " & vbLf &
                                                                                        vbTab & ",U_DueTime = right(('00'+convert(nvarchar(2),DATEPART(HH,GETDATE()))),2)+right(('00'+convert(nvarchar(2),DATEPART(MI,GETDATE()))),2) " & vbLf &
                                                                                        "where DocEntry = '" & Trim(oGrid.DataTable.GetValue("送检单号", o)).Replace("'", "''") & "' and LineId = '" & Trim(oGrid.DataTable.GetValue("送检单行", o)).Replace("'", "''") & "'", GlobalObject.Connection, "")
                                                    Catch ex As Exception
                                                        ' A CDbl failure on a non-numeric grid value also
                                                        ' lands here, because the conversions are built
                                                        ' inside the Try. Rows updated before this one stay
                                                        ' updated when the user stops.
                                                        If PublicClass.PublicFun.Set_MsgBox(GlobalObject.SboApplication, GlobalObject.SBOLanguage, "送检单 - [" & Trim(oGrid.DataTable.GetValue("送检单号", o)) & "]对应 物料 - [" & Trim(oGrid.DataTable.GetValue("物料描述", o)) & "]，检验结果确认失败！" & vbLf & "，原因：" & ex.Message & vbLf & "是否继续确认其他选择行", "Do you want to Create delivery?", "是", "否", "Yes", "No") = False Then
                                                            BubbleEvent = False
                                                            Exit Sub
                                                        End If
                                                    End Try
                                                End If
                                                iProgress = iProgress + 1
                                            Else

                                            End If
                                        Next
                                        GlobalObject.SboApplication.SetStatusBarMessage("检验结果反馈完成！")
                                        ' Clicking DataLoad raises the CLICK handler above, so the
                                        ' grid is requeried with the current filters. With ShowAll
                                        ' unchecked, the lines just confirmed drop out of the
                                        ' list.
                                        oForm.Items.Item("DataLoad").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                    Else
                                        ' Answering No to the confirmation cancels the event and
                                        ' changes nothing.
                                        BubbleEvent = False
                                        Exit Sub
                                    End If
                                Else
                                    GlobalObject.SboApplication.SetStatusBarMessage("请至少勾选一行需要反馈检验结果的数据行！", BoMessageTime.bmt_Short, True)
                                    BubbleEvent = False
                                    Exit Sub
                                End If
                            End If
                        End If
                    End If
            End Select
        Catch ex As Exception
            ' Covers errors outside the inner handlers, such as a date that CDate cannot parse or
            ' a missing grid column.
            GlobalObject.SboApplication.SetStatusBarMessage(ex.Message, BoMessageTime.bmt_Short, True)
        End Try
    End Sub

    ''' <summary>
    ''' Menu events reach this form with no handling of their own.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

    End Sub
    ''' <summary>
    ''' Runs only on the before-action pass. The form is loaded from the manifest resource named by
    ''' docFormXml, and access depends on the user's rights.
    ''' </summary>
    Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, docFormXml As String, bModule As Boolean)
        Dim oForm As SAPbouiCOM.Form
        Dim oXmlDoc As System.Xml.XmlDocument

        oXmlDoc = New System.Xml.XmlDocument
        If pVal.BeforeAction = True Then
            oForm = PublicClass.PublicFun.FormCreate(GlobalObject.SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(docFormXml), GlobalObject.FormCount, "")
            ' Superusers skip the right check and always get the full setup from Set_FormData.
            If (PublicClass.PublicFun.Check_IsSuperUser(GlobalObject.SboApplication.Company.UserName, GlobalObject.Connection) = False) Then
                If (PublicClass.PublicFun.Get_FormRight("CALRAVEX_OUBC", GlobalObject.SboApplication.Company.UserName, GlobalObject.Connection) = "F") Then
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_All
                    Set_FormData(oForm)
                Else '仅查询
                    ' Users without right "F" get the form in OK mode with view-level modes.
                    ' Set_FormData is skipped on this path, so the DocUser combo is not filled and
                    ' menu "1282" stays enabled.
                    oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_View
                    oForm.SupportedModes += 4
                End If
            Else
                Set_FormData(oForm)
            End If
            ' The form is made visible only after its modes and data are set.
            oForm.Visible = True
        End If
    End Sub
    Private Sub Set_FormData(oForm As SAPbouiCOM.Form)
        ' Disabling menu "1282" keeps the user on this single query form instead of starting a new
        ' record.
        oForm.EnableMenu("1282", False) '新记录

        oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE

        ' Lists each user who appears as a document creator, showing the user code when the name
        ' is blank. A fixed "-1"/全部 row is appended, and the DataLoad filter ignores it.
        Dim SQLSCRIPT As String = "select distinct USER_CODE,case when isnull(U_NAME,'') = '' then USER_CODE else U_NAME end  as U_NAME  " & vbLf &
                        "from OUSR t0   " & vbLf &
                        "inner join [@SJ_MMSOUCK] t1 on t0.USER_CODE = t1.U_DocUser  " & vbLf &
                        "union all " & vbLf &
                        "select '-1','全部'"
        PublicClass.PublicFun.Set_ComboxValue(SQLSCRIPT, oForm, "DocUser", GlobalObject.Connection, "")
        ' Starts the combo on 全部, so the first load is not limited to one creator.
        oForm.Items.Item("DocUser").Specific.Select("-1", SAPbouiCOM.BoSearchKey.psk_ByValue)

    End Sub
End Class
End Namespace
