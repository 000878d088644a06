' Manages re-check documents that extend the expiry dates of already expired batches. SJ_CKCJ
' drives the main form, whose Mat1 matrix holds the lines and whose header and line tables are
' [@SJ_CKCJ] and [@SJ_CKCJ1]. In add mode, DataLoad opens a selection form from an embedded XML
' resource and links the two forms in the Form_ModuleHas and Module_FormModuleHas dictionaries.
' SJ_CKCJ_L1 handles that selection form: it lists expired batches from OBTN joined to OITM, and
' on Select it copies the chosen batches into the main form's matrix and closes itself. In OK
' mode, UpDate writes the new dates through the DI API batch service and sets status 'Y' on the
' lines and the header, after which the document is locked.
Imports PublicClass
Imports SAPbouiCOM

'重检管理
Namespace MMS
''' <summary>
''' Main re-check form. It gates each action on the form mode and on the approval status, so loading
''' happens only while adding and batch updates only on a saved document.
''' </summary>
Public Class SJ_CKCJ
    Inherits BaseForm
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Handles clicks and choose-from-list events for the main form. The DataLoad and UpDate
    ''' handlers run after the click, while the status check on item "1" runs before it, so only
    ''' that check can cancel the click through BubbleEvent.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim sDocNum As String = ""
        Dim formX As SAPbouiCOM.Form = SboApplication.Forms.Item(FormUID)
        Select Case pVal.EventType
            Case SAPbouiCOM.BoEventTypes.et_CLICK
                If pVal.BeforeAction = False Then
                    If pVal.ItemUID = "DataLoad" Then
                        ' Lines may only be loaded into a new document. The loaded rows are saved
                        ' together with it, and only a saved document can later be updated.
                        If formX.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                            SboApplication.SetStatusBarMessage("请在添加模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Return
                        Else
                            ' The selection form is built from the embedded resource, and its UID
                            ' is recorded both ways. Main UID maps to selection UID in
                            ' Form_ModuleHas, and selection UID maps back to main UID in
                            ' Module_FormModuleHas. SJ_CKCJ_L1 relies on the reverse map to find
                            ' which matrix to fill, and it removes both entries when the selection
                            ' form closes.
                            formX = FormCreate(SboApplication, System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("MMS.重检管理_加载.xml"), FormCount, sTitleKeyName)
                            Form_ModuleHas.Add(pVal.FormUID, formX.UniqueID)
                            Module_FormModuleHas.Add(formX.UniqueID, pVal.FormUID)
                            SboApplication.SetStatusBarMessage("正在加载数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            ' Clicking DataLoad on the new form runs its own item event straight
                            ' away. That fills the grid with all expired batches before the user
                            ' has set any filter, because the filter fields are still empty.
                            formX.Items.Item("DataLoad").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            SboApplication.SetStatusBarMessage("加载完成!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        End If
                    ElseIf pVal.ItemUID = "UpDate" Then
                        ' Updating needs a saved, unmodified document, because the DocEntry it
                        ' reads must already exist in [@SJ_CKCJ].
                        If formX.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                            SboApplication.SetStatusBarMessage("请在确定模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Return
                        Else
                            ' A header whose U_Status is NULL counts as 'P', so only an explicit
                            ' 'Y' blocks the update. Single quotes in DocEntry are doubled so the
                            ' value stays inside its SQL literal.
                            Dim strSQL As String = "SELECT TOP 1 1 FROM [@SJ_CKCJ] WHERE ISNULL(U_Status,'P') = 'Y' AND DocEntry  = '" & Trim(formX.Items.Item("DocEntry").Specific.String).Replace("'", "''") & "' "
                            Dim MyDR() As System.Data.DataRow = Get_DataRow(strSQL, Connection, "")
                            If MyDR.Length > 0 Then
                                SboApplication.SetStatusBarMessage("已批准的单据不能进行次操作，操作终止!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                            Else
                                ' The company connection is set up here because the batch service
                                ' below needs SboCompany.
                                SetCompany(True, SboApplication, SboCompany)
                                Dim sResult As String = ""
                                Dim IsUpdate As Boolean = False
                                Dim oCompanyService As SAPbobsCOM.CompanyService = SboCompany.GetCompanyService
                                ' Each batch's expiry date is changed through
                                ' BatchNumberDetailsService. The DocEntry in the params is the
                                ' batch's OBTN AbsEntry, which the loader stores in the matrix's
                                ' AbsEntry column.
                                Dim oBatchNumService As SAPbobsCOM.BatchNumberDetailsService = oCompanyService.GetBusinessService(SAPbobsCOM.ServiceTypes.BatchNumberDetailsService)
                                Dim oBatchNumParams As SAPbobsCOM.BatchNumberDetailParams = oBatchNumService.GetDataInterface(SAPbobsCOM.BatchNumberDetailsServiceDataInterfaces.bndsBatchNumberDetailParams)
                                Dim oBatchNumInfo As SAPbobsCOM.BatchNumberDetail
                                SboApplication.SetStatusBarMessage("开始更新重检日期，请稍等……!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                Dim Mat As SAPbouiCOM.Matrix = formX.Items.Item("Mat1").Specific
                                Dim sLineIds As String = ""
                                ' Matrix rows are 1-based. A row is processed only if it is ticked
                                ' and has a non-blank PExpDate.
                                For i = 1 To Mat.VisualRowCount
                                    SboApplication.SetStatusBarMessage("正在更新重检日期……! 进度[" & i.ToString & "/" & Mat.VisualRowCount.ToString & "]", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                    If Trim(Mat.Columns.Item("Checked").Cells.Item(i).Specific.Checked) = True And Trim(Mat.Columns.Item("PExpDate").Cells.Item(i).Specific.String) <> "" Then
                                        oBatchNumParams.DocEntry = Trim(Mat.Columns.Item("AbsEntry").Cells.Item(i).Specific.String)
                                        ' The batch record is fetched, its date changed and
                                        ' written back once per row. Each Update takes effect on
                                        ' its own, and this loop sits outside the Try below, so an
                                        ' exception part way through keeps the batches already
                                        ' updated and skips the status updates.
                                        oBatchNumInfo = oBatchNumService.Get(oBatchNumParams)
                                        oBatchNumInfo.ExpirationDate = Mat.Columns.Item("PExpDate").Cells.Item(i).Specific.String
                                        oBatchNumService.Update(oBatchNumInfo)
                                        ' Collects the LineId of each updated row as a quoted,
                                        ' comma-terminated list. For example, rows with LineId 1
                                        ' and 3 give '1','3',
                                        sLineIds = sLineIds & "'" & Trim(Mat.Columns.Item("LineId").Cells.Item(i).Specific.String).Replace("'", "''") & "',"
                                    End If
                                Next
                                Dim sql As String = ""
                                Try
                                    ' This runs after the loop, so when no row qualified, no batch
                                    ' was touched and both status updates are skipped.
                                    If sLineIds = "" Then
                                        SboApplication.SetStatusBarMessage("请选中一行有效数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                        BubbleEvent = False
                                        Exit Sub
                                    End If

                                    ' The trailing comma is closed with an empty literal. With
                                    ' '1','3', the clause becomes LineId in ('1','3',''), and the
                                    ' empty value matches no line.
                                    sql = " update [@SJ_CKCJ1] set u_status = 'Y' where docentry = '" & Trim(formX.Items.Item("DocEntry").Specific.String).Replace("'", "''") & "' and LineId in   (" & sLineIds & "'')"
                                    PublicFun.RecordSet(sql, Connection, "")
                                    ' The header is marked 'Y' even when only some lines were
                                    ' updated. From then on, both the query above and the check on
                                    ' item "1" refuse further changes.
                                    sql = "update [@SJ_CKCJ] set u_status = 'Y' " & _
                                        "WHERE docentry  = '" & Trim(formX.Items.Item("DocEntry").Specific.String).Replace("'", "''") & "'"

                                    PublicFun.RecordSet(sql, Connection, "")
                                    SboApplication.SetStatusBarMessage("更新成功!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                Catch ex As Exception
                                    SboApplication.SetStatusBarMessage("Err - " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                End Try
                            End If
                        End If
                    Else

                    End If
                Else

                    ' Before the item "1" button acts, a header status of 'Y' cancels the click,
                    ' so an approved document cannot be saved again.
                    If pVal.ItemUID = "1" Then
                        If Trim(formX.Items.Item("Status").Specific.Selected.Value) = "Y" Then
                            SboApplication.SetStatusBarMessage("已请单据不允许更新!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        Else

                        End If
                    Else

                    End If
                End If

            ' Each field is copied in its own Try, so a value missing from the choose-from-list
            ' result leaves that field unchanged without stopping the others. Index 0 takes the
            ' first selected row, and OriginOf reads the user field U_OriginOf.
            Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                If pVal.BeforeAction = False And pVal.ItemUID = "ItemCode" Then
                    Try
                        formX.Items.Item("ItemCode").Specific.String = Get_CHOOSE_FROM_LIST_Value(formX, pVal, "ItemCode", 0)
                    Catch ex As Exception
                    End Try

                    Try
                        formX.Items.Item("ItemName").Specific.String = Get_CHOOSE_FROM_LIST_Value(formX, pVal, "ItemName", 0)
                    Catch ex As Exception
                    End Try

                    Try
                        formX.Items.Item("Spec").Specific.String = Get_CHOOSE_FROM_LIST_Value(formX, pVal, "Spec", 0)
                    Catch ex As Exception
                    End Try

                    Try
                        formX.Items.Item("OriginOf").Specific.String = Get_CHOOSE_FROM_LIST_Value(formX, pVal, "U_OriginOf", 0)
                    Catch ex As Exception
                    End Try


                End If
        End Select
    End Sub


    ''' <summary>
    ''' Adjusts the menus of the active form after navigation, add and find menu events. For the add
    ''' menu it also refills the default header values.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.ActiveForm
        Try
            ' After any of these four menus, both add and find are enabled again and the form
            ' returns to pane 1.
            If (pVal.MenuUID = "1288" Or pVal.MenuUID = "1289" Or pVal.MenuUID = "1290" Or pVal.MenuUID = "1291") And pVal.BeforeAction = False Then
                oForm.EnableMenu("1282", True)  '数据添加
                oForm.EnableMenu("1281", True)  '数据查找
                oForm.PaneLevel = 1
            ElseIf pVal.MenuUID = "1282" And pVal.BeforeAction = False Then '加载
                oForm.EnableMenu("1282", False)
                oForm.EnableMenu("1281", True)
                Try
                    ' A new document needs today's date, the current user and focus on ItemCode. A
                    ' failure here asks the user to reopen the form.
                    Set_FormData(oForm)
                Catch ex As Exception
                    SboApplication.SetStatusBarMessage("出错了，请重新打开当前窗体!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                End Try
            ElseIf pVal.MenuUID = "1281" And pVal.BeforeAction = False Then '查找
                oForm.EnableMenu("1282", True)
                oForm.EnableMenu("1281", False)
            End If
        Catch ex As Exception
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the main form from the named embedded resource during the before-action phase of the
    ''' menu event. How it is set up depends on the user's rights.
    ''' </summary>
    Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, docFormXml As String, _
                ByVal bModule As Boolean)
        Dim oForm As SAPbouiCOM.Form
        Dim oXmlDoc As New Xml.XmlDocument
        If pVal.BeforeAction = True Then
            oForm = FormCreate(SboApplication, System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(docFormXml), FormCount, "")
            ' Super users, and users whose right for SJ_CKCJ is "F", get all modes and a prefilled
            ' new document. Any other user gets the form in OK mode with restricted supported
            ' modes.
            If Check_IsSuperUser(SboApplication.Company.UserName, Connection) = False Then
                If Get_FormRight("SJ_CKCJ", SboApplication.Company.UserName, Connection) = "F" Then
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_All
                    Set_FormData(oForm)
                Else
                    oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
                    oForm.SupportedModes = 4 + 4
                    oForm.SupportedModes += 4
                End If
            Else
                Set_FormData(oForm)
            End If
            oForm.Visible = True
        End If

    End Sub

    ''' <summary>
    ''' Fills the header defaults, with DocDate as yyyyMMdd and DocUser as the trimmed user name,
    ''' then moves focus to ItemCode. Errors are ignored, and the Finally block always unfreezes and
    ''' shows the form so it is never left frozen or hidden.
    ''' </summary>
    Private Sub Set_FormData(ByVal oForm As SAPbouiCOM.Form)
        Try
            oForm.Freeze(True)
            oForm.Items.Item("DocDate").Specific.String = DateTime.Now.ToString("yyyyMMdd")
            oForm.Items.Item("DocUser").Specific.String = Trim(SboApplication.Company.UserName)
            oForm.Items.Item("ItemCode").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
        Catch ex As Exception
        Finally
            oForm.Freeze(False)
            oForm.Visible = True
        End Try

    End Sub
End Class
End Namespace
Namespace MMS
''' <summary>
''' Selection form opened from the main form's DataLoad. It queries expired batches into a grid and
''' pushes the chosen rows into the linked main form's Mat1 matrix.
''' </summary>
Public Class SJ_CKCJ_L1
    Inherits BaseForm
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Handles the Select and DataLoad clicks and the close event. Every step sits in one Try, and
    ''' errors are shown in the status bar.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim sDocNum As String = ""
        Dim formX, DataForm As SAPbouiCOM.Form
        Dim Mat As SAPbouiCOM.Matrix
        Dim ogrid As SAPbouiCOM.Grid

        formX = SboApplication.Forms.Item(FormUID)

        Try
            Select Case pVal.EventType

                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    If pVal.ItemUID = "Select" And pVal.BeforeAction = False Then
                        Dim MyDr() As System.Data.DataRow
                        Dim ItemCodeDetail As String = "("

                        ogrid = formX.Items.Item("Grid").Specific

                        ' Rows are read in the order the user selected them. GetDataTableRowIndex
                        ' turns each grid row into its DataTable row, so the right values are read
                        ' even after the grid has been sorted by a column title.
                        Dim Rows As SAPbouiCOM.SelectedRows = ogrid.Rows.SelectedRows
                        Dim sql_Batch As String
                        If Rows.Count > 0 Then
                            For i = 0 To Rows.Count - 1
                                ' Each selected batch becomes an item code and batch number joined
                                ' by an asterisk. For example, item A01 with batch B7 gives
                                ' 'A01*B7', the same form that the query below builds from
                                ' t0.ItemCode+'*'+t0.DistNumber.
                                ItemCodeDetail = ItemCodeDetail & "'" & Convert.ToString(ogrid.DataTable.GetValue("物料编码", ogrid.GetDataTableRowIndex(Rows.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))).Replace("'", "''") & "*" & Convert.ToString(ogrid.DataTable.GetValue("批次编号", ogrid.GetDataTableRowIndex(Rows.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))).Replace("'", "''") & "',"
                            Next
                            ItemCodeDetail = ItemCodeDetail & "'')"
                            ' Re-reads the chosen batches, still limited to expired ones. CONVERT
                            ' style 112 returns yyyyMMdd strings for the matrix cells. The
                            ' suggested expiry adds the item's U_WarPeriod days, so 30 gives the
                            ' expiry plus 30 days, and NULL counts as 0, which leaves the date
                            ' unchanged.
                            sql_Batch = "select	t0.AbsEntry as [AbsEntry], " & vbLf & _
                                                    "		t0.ItemCode as [物料编码], " & vbLf & _
                                                    "		t0.ItemName as [物料描述], " & vbLf & _
                                                    "		t0.DistNumber as [批次编号], " & vbLf & _
                                                    "		CONVERT(varchar(100), t0.MnfDate, 112)  as [制造日期], " & vbLf & _
                                                    "		CONVERT(varchar(100), t0.InDate, 112) as [准入日期], " & vbLf & _
                                                    "		CONVERT(varchar(100), t0.ExpDate, 112) as [过期日期], " & vbLf & _
                                                    "		CONVERT(varchar(100), DATEADD(DAY,isnull(t1.U_WarPeriod,0),t0.ExpDate), 112) as [建议过期日期] " & vbLf & _
                                                    " from  OBTN t0  " & vbLf & _
                                                    " inner join OITM t1 on t0.ItemCode = t1.ItemCode  " & vbLf & _
                                                    " where t0.ExpDate <= GETDATE() " & vbLf & _
                                                    " and  t0.ItemCode+'*'+t0.DistNumber in " & ItemCodeDetail & vbLf & _
                                                    " order by t0.ItemCode,t0.DistNumber  "
                            MyDr = Get_DataRow(sql_Batch, Connection, "")
                            ' The main form must be looked up before formX.Close below, because
                            ' closing fires the FORM_CLOSE handler, which deletes this mapping.
                            DataForm = SboApplication.Forms.Item(Module_FormModuleHas(pVal.FormUID))
                            '添加行
                            Mat = DataForm.Items.Item("Mat1").Specific
                            ' Clearing first means a new selection replaces the existing lines
                            ' rather than adding to them.
                            Mat.Clear()
                            formX.Close()
                            DataForm.Freeze(True)
                            Try
                                If MyDr.Length > 0 Then
                                    For i = 0 To MyDr.Length - 1
                                        SboApplication.SetStatusBarMessage("正在加载数据[" & i.ToString & "/" & MyDr.Length.ToString & "]，请稍后...!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                        Mat.AddRow(1)
                                        ' Matrix cells are 1-based while the DataRow array is
                                        ' 0-based, hence i + 1.
                                        Mat.Columns.Item("VisOrder").Cells.Item(i + 1).Specific.string = i + 1
                                        Mat.SetCellWithoutValidation(i + 1, "AbsEntry", MyDr(i).Item("AbsEntry"))
                                        Mat.SetCellWithoutValidation(i + 1, "ItemCode", MyDr(i).Item("物料编码"))
                                        Mat.SetCellWithoutValidation(i + 1, "itemName", MyDr(i).Item("物料描述"))
                                        Mat.SetCellWithoutValidation(i + 1, "DistNumber", MyDr(i).Item("批次编号"))
                                        Mat.SetCellWithoutValidation(i + 1, "MnfDate", MyDr(i).Item("制造日期"))
                                        Mat.SetCellWithoutValidation(i + 1, "InDate", MyDr(i).Item("准入日期"))
                                        Mat.SetCellWithoutValidation(i + 1, "ExpDate", MyDr(i).Item("过期日期"))
                                        ' PExpDate and CKxpDate both start as the suggested date.
                                        ' PExpDate is the value the main form's UpDate writes back
                                        ' to the batch.
                                        Mat.SetCellWithoutValidation(i + 1, "PExpDate", MyDr(i).Item("建议过期日期"))
                                        Mat.SetCellWithoutValidation(i + 1, "CKxpDate", MyDr(i).Item("建议过期日期"))
                                    Next
                                End If
                            Catch ex As Exception
                                DataForm.Freeze(False)
                                SboApplication.SetStatusBarMessage("Err - " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                Exit Sub
                            End Try
                            ' The Catch also unfreezes the form, so it unfreezes even if a row
                            ' fails. Rows after the failing one are not added.
                            DataForm.Freeze(False)
                            SboApplication.SetStatusBarMessage("数据加载成功!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        ElseIf Rows.Count = 0 Then
                            SboApplication.SetStatusBarMessage("请选择数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            Exit Sub
                        End If


                    ElseIf pVal.ItemUID = "DataLoad" And pVal.BeforeAction = False Then
                        Dim sql As String = ""
                        Dim MyDr() As System.Data.DataRow
                        Dim ItemCode As String = Trim(formX.Items.Item("ItemCode").Specific.string)
                        Dim frDate As String = Trim(formX.Items.Item("FrDate").Specific.string)
                        Dim toDate As String = Trim(formX.Items.Item("ToDate").Specific.string)
                        DataForm = SboApplication.Forms.Item(Module_FormModuleHas(pVal.FormUID))

                        ' Each non-empty filter adds one AND clause, which is then spliced into
                        ' the base query after the expired-only condition. The item code uses a
                        ' substring match, so "A1" also finds "XA12".
                        If ItemCode <> "" Then
                            sql = sql & "  and t0.ItemCode like '%" & ItemCode.Replace("'", "''") & "%' "
                        End If

                        If frDate <> "" Then
                            ' The date filters compare ExpDate with the raw field text as a string
                            ' literal, which SQL Server converts to a date.
                            sql = sql & " and t0.ExpDate >= N'" & frDate.Replace("'", "''") & "' "
                        End If

                        If toDate <> "" Then
                            sql = sql & " and t0.ExpDate <= N'" & toDate.Replace("'", "''") & "'  "
                        End If

                        ' This query leaves the dates unconverted, so the grid shows them as
                        ' dates, whereas Select re-queries by item and batch with converted
                        ' strings.
                        sql = "select	t0.AbsEntry as [AbsEntry], " & vbLf & _
                                        "		t0.ItemCode as [物料编码], " & vbLf & _
                                        "		t0.ItemName as [物料描述], " & vbLf & _
                                        "		t0.DistNumber as [批次编号], " & vbLf & _
                                        "		t0.MnfDate  as [制造日期], " & vbLf & _
                                        "		t0.InDate as [准入日期], " & vbLf & _
                                        "		t0.ExpDate as [过期日期], " & vbLf & _
                                        "		DATEADD(DAY,isnull(t1.U_WarPeriod,0),t0.ExpDate) as [建议过期日期] " & vbLf & _
                                        " from  OBTN t0  " & vbLf & _
                                        " inner join OITM t1 on t0.ItemCode = t1.ItemCode  " & vbLf & _
                                        " where t0.ExpDate <= GETDATE() " & vbLf & _
                                        "	" & sql & "  " & vbLf & _
                                        "order by t0.ItemCode "
                        ' Runs the query once only to test for rows. The grid itself is filled by
                        ' ExecuteQuery on the form's DataTable, which runs it a second time.
                        MyDr = Get_DataRow(sql, Connection, "")


                        If MyDr.Length > 0 Then

                            formX.Freeze(True)
                            '将数据添加到矩阵
                            ogrid = formX.Items.Item("Grid").Specific
                            Dim otb As SAPbouiCOM.DataTable = formX.DataSources.DataTables.Item("DataTable")
                            formX.DataSources.DataTables.Item(0).ExecuteQuery(sql)
                            ogrid.DataTable = formX.DataSources.DataTables.Item("DataTable")
                            ' Making every column title sortable works together with the
                            ' GetDataTableRowIndex lookup in Select.
                            For i = 0 To ogrid.Columns.Count - 1
                                ogrid.Columns.Item(i).TitleObject.Sortable = True
                            Next
                            formX.Freeze(False)
                        Else
                            SboApplication.SetStatusBarMessage("当前无满足条件数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            ' With no matches, the grid is bound to the same DataTable and
                            ' emptied, so results from an earlier search do not stay on screen.
                            ogrid = formX.Items.Item("Grid").Specific
                            ogrid.DataTable = formX.DataSources.DataTables.Item("DataTable")
                            ogrid.DataTable.Clear()
                        End If
                    End If

                ' Before the selection form closes, both dictionary entries that link it to its
                ' main form are removed, so the main form can open a new selection form later.
                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    If pVal.BeforeAction = True Then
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



    ''' <summary>
    ''' The selection form handles no menu events.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
    End Sub

    'RowColor
    Private Sub Set_MatrixCell(ByRef oMat As SAPbouiCOM.Matrix, ByVal iRow As Integer, ByVal Editable As Boolean)
        ' Toggles editing on matrix columns 1 and 2 of the given row. When enabled, -1 resets the
        ' background and font colours; when disabled, the fixed colour values below are applied.
        If Editable = True Then
            oMat.CommonSetting.SetCellEditable(iRow, 1, True)
            oMat.CommonSetting.SetCellEditable(iRow, 2, True)
            '重置
            oMat.CommonSetting.SetCellBackColor(iRow, 1, -1)
            oMat.CommonSetting.SetCellBackColor(iRow, 2, -1)
            oMat.CommonSetting.SetRowFontColor(iRow, -1)
        Else
            oMat.CommonSetting.SetCellEditable(iRow, 1, False)
            oMat.CommonSetting.SetCellEditable(iRow, 2, False)
            oMat.CommonSetting.SetCellBackColor(iRow, 1, 16448250) '设置不可编辑的行颜色
            oMat.CommonSetting.SetCellFontColor(iRow, 2, 8421504)
            oMat.CommonSetting.SetCellFontColor(iRow, 1, 8421504)
            oMat.CommonSetting.SetCellBackColor(iRow, 2, 16448250)
        End If

    End Sub

End Class
End Namespace
