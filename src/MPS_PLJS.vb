' Lets the user look up construction orders with their production order, sales order, item and
' schedule and then close the ticked ones. A click on DataLoad builds a filtered SQL query from
' three text fields, checks that it returns rows and fills the grid from the form's "DataTable"
' data source. A click on Close runs updates for each ticked grid row and then clicks DataLoad
' again, so the grid is rebuilt with the same filters. MenuEvent_FormCreate opens the form and
' sets its allowed modes from the user's rights.
Imports SAPbouiCOM
Namespace MMS
Public Class MPS_PLJS
    Inherits BaseForm

    ''' <summary>
    ''' Only the after-action CLICK on the "DataLoad" and "Close" items is handled. All other events
    ''' fall through, and any exception is shown on the status bar.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        Dim oGrid As SAPbouiCOM.Grid
        Dim strSQL As String = ""
        oForm = GlobalObject.SboApplication.Forms.Item(FormUID)
        Try
            Select Case pVal.EventType
                Case BoEventTypes.et_CLICK
                    If pVal.BeforeAction = False Then
                        If pVal.ItemUID = "DataLoad" Then
                            Dim strWhere As String = ""
                            ' A search with no filters is refused. The user is asked to enter at
                            ' least one condition, so the query never runs over every construction
                            ' order.
                            If Trim(oForm.Items.Item("PCDDoc").Specific.String) = "" And Trim(oForm.Items.Item("WODoc").Specific.String) = "" And Trim(oForm.Items.Item("ItemCode").Specific.String) = "" Then
                                GlobalObject.SboApplication.SetStatusBarMessage("请至少录入一个查询条件！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            Else
                                Try
                                    oForm.Freeze(True)
                                    Dim strPCDDoc As String = "", strWODoc As String = "", strItemCode As String = ""
                                    strPCDDoc = Trim(oForm.Items.Item("PCDDoc").Specific.String)
                                    strWODoc = Trim(oForm.Items.Item("WODoc").Specific.String)
                                    strItemCode = Trim(oForm.Items.Item("ItemCode").Specific.String)
                                    ' Each non-empty field adds one "and" clause, and single
                                    ' quotes are doubled inside the literal. For example, PCDDoc
                                    ' "12" gives " and t2.DocEntry = '12'". Note that the ItemCode
                                    ' field is matched against t0.U_SalesDoc.
                                    If strPCDDoc <> "" Then
                                        strWhere &= " and t2.DocEntry = '" & Replace(strPCDDoc, "'", "''") & "'"
                                    End If
                                    If strWODoc <> "" Then
                                        strWhere &= " and t0.U_WODoc  = '" & Replace(strWODoc, "'", "''") & "'"
                                    End If
                                    If strItemCode <> "" Then
                                        strWhere &= " and t0.U_SalesDoc = '" & Replace(strItemCode, "'", "''") & "'"
                                    End If
                                    ' The "选择" column is an empty placeholder that later becomes
                                    ' the grid's checkbox. The inner join to OITM drops any
                                    ' construction order whose work order or item is not found.
                                    ' The IsNull test keeps rows with no schedule match and
                                    ' removes rows whose schedule is cancelled, so orders closed
                                    ' earlier disappear on reload.
                                    strSQL = "select '' as [选择] 
	,t0.U_WODoc as [生产订单] 
	,t0.U_SalesDoc as [销售订单] 
	,t0.DocEntry as [施工单] 
	,t1.ItemCode as [物料编码] 
	,t3.ItemName as [物料描述] 
	,t3.U_BluePrintCode as [图号] 
	,t2.DocEntry as [排程单] 
from [@SJ_MMSDSPH] t0  
	left join OWOR t1 on t0.U_WODoc = t1.DocEntry 
	left join [@SJ_MMSWOPAT] t2 on t2.U_DEPTNO = t0.DocEntry 
	inner join OITM t3 on t3.ItemCode = t1.ItemCode 
where 1=1 and isnull(t2.U_IsCancel,'') <> 'Y' 
 " & strWhere & "
order by t2.DocEntry,t1.DocEntry,t0.DocEntry "
                                    Dim oDataRows() As DataRow
                                    ' The same SQL is run twice. It runs here only to count the
                                    ' rows, and then again through ExecuteQuery to fill the grid's
                                    ' DataTable.
                                    oDataRows = PublicClass.PublicFun.Get_DataRow(strSQL, GlobalObject.Connection, "")

                                    If oDataRows.Length > 0 Then
                                        oGrid = oForm.Items.Item("Grid").Specific
                                        oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                                        oGrid.DataTable.Clear()
                                        oForm.DataSources.DataTables.Item("DataTable").ExecuteQuery(strSQL)
                                        oGrid.Columns.Item("选择").Type = BoGridColumnType.gct_CheckBox
                                        oGrid.Columns.Item("物料编码").LinkedObjectType = "4"
                                        Dim iColCount As Integer = oGrid.Columns.Count
                                        ' The loop starts at index 1, so column 0 ("选择") stays
                                        ' editable as a checkbox. Every other column is read-only
                                        ' and sortable.
                                        For i As Integer = 1 To iColCount - 1 Step 1
                                            oGrid.Columns.Item(i).Editable = False
                                            oGrid.Columns.Item(i).TitleObject.Sortable = True
                                        Next
                                    Else
                                        ' With no result the grid is still bound and cleared, so
                                        ' rows from an earlier search are not left on screen.
                                        oGrid = oForm.Items.Item("Grid").Specific
                                        oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                                        oGrid.DataTable.Clear()
                                        GlobalObject.SboApplication.SetStatusBarMessage("当前条件未发现有效单据！", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                        BubbleEvent = False
                                        Exit Sub
                                    End If

                                Catch ex As Exception
                                    GlobalObject.SboApplication.SetStatusBarMessage(ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                Finally
                                    oForm.Freeze(False)
                                End Try
                            End If

                        ElseIf pVal.ItemUID = "Close" Then
                            ' Nothing is changed unless the user confirms the bilingual prompt.
                            If PublicClass.PublicFun.Set_MsgBox(GlobalObject.SboApplication, GlobalObject.SBOLanguage, "确认要关闭选择施工单?", "Whether to close selected order?", _
                                "是", "否", "Yes", "No") = False Then
                                BubbleEvent = False
                                Exit Sub
                            End If

                            oGrid = oForm.Items.Item("Grid").Specific
                            ' Close does nothing when the grid has no DataTable or no rows, for
                            ' example before any search has been run.
                            If oGrid.DataTable Is Nothing = False Then
                                If oGrid.DataTable.Rows.Count > 0 Then
                                    Dim iCount As Integer = 1
                                    Dim strSQL_Update As String = ""
                                    ' SetCompany is called before the DI recordset is taken from
                                    ' SboCompany, and that one recordset is reused for every row.
                                    PublicClass.PublicFun.SetCompany(True, GlobalObject.SboApplication, GlobalObject.SboCompany)
                                    Dim oRecordSet_Update As SAPbobsCOM.Recordset
                                    oRecordSet_Update = GlobalObject.SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                                    Dim strPPMaxCode As String = ""
                                    For i = 0 To oGrid.DataTable.Rows.Count - 1 Step 1
                                        ' A row is processed only when its checkbox value is "Y".
                                        ' Unticked rows just update the progress text, which
                                        ' counts all rows, for example "[3/40]".
                                        If Trim(oGrid.DataTable.GetValue("选择", i)) = "Y" Then
                                            Dim strMSG As String = "正在关闭施工单 - [" & Trim(oGrid.DataTable.GetValue("施工单", i)) & "] 请稍等, 进度 - [" & (i + 1).ToString & "/" & oGrid.DataTable.Rows.Count.ToString & "]"
                                            GlobalObject.SboApplication.SetStatusBarMessage(strMSG, SAPbouiCOM.BoMessageTime.bmt_Short, False)

                                            ' Two statements are sent in one DoQuery for each
                                            ' ticked row. The first marks every schedule row whose
                                            ' U_DEPTNO equals the construction order as cancelled.
                                            ' The second sets that order's U_DocStatus to 'B'. The
                                            ' rows are not grouped into a shared transaction, so
                                            ' if an exception stops the loop, the rows already
                                            ' updated keep their changes.
                                            strSQL_Update = " update [@SJ_MMSWOPAT] set U_IsCancel = 'Y' WHERE U_DEPTNO = '" & Replace(Trim(oGrid.DataTable.GetValue("施工单", i)), "'", "''") & "'"
                                            strSQL_Update &= " UPDATE [@SJ_MMSDSPH] SET U_DocStatus = 'B' WHERE DocEntry = '" & Replace(Trim(oGrid.DataTable.GetValue("施工单", i)), "'", "''") & "'"

                                            oRecordSet_Update.DoQuery(strSQL_Update)
                                        Else
                                            Dim strMSG As String = "执行数据检查 进度 - [" & (i + 1).ToString & "/" & oGrid.DataTable.Rows.Count.ToString & "]"
                                            GlobalObject.SboApplication.SetStatusBarMessage(strMSG, SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                        End If
                                        ' Every 20th row after the first, pending timer messages
                                        ' are removed during the long loop.
                                        If i Mod 20 = 0 Then
                                            If i <> 0 Then
                                                GlobalObject.SboApplication.RemoveWindowsMessage(SAPbouiCOM.BoWindowsMessageType.bo_WM_TIMER, True)
                                            End If
                                        End If
                                    Next
                                    GlobalObject.SboApplication.SetStatusBarMessage("选择施工单关闭成功！", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                    ' The simulated DataLoad click re-runs the search with the
                                    ' current filter fields. Because closed orders now carry
                                    ' U_IsCancel = 'Y' on their schedule rows, they drop out of
                                    ' the grid. If the filters were cleared meanwhile, the "enter
                                    ' a condition" warning appears instead.
                                    oForm.Items.Item("DataLoad").Click(BoCellClickType.ct_Regular)
                                End If
                            End If
                        End If
                    End If
                Case Else

            End Select
        Catch ex As Exception
            GlobalObject.SboApplication.SetStatusBarMessage(ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
        End Try
    End Sub

    ''' <summary>
    ''' Empty, so menu events reach this form without any handling and BubbleEvent is left
    ''' unchanged.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

    End Sub

    ''' <summary>
    ''' The form is built only in the before-action phase, from the embedded resource named by
    ''' docFormXml, using the global form counter.
    ''' </summary>
    Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, ByVal docFormXml As String, ByVal bModule As Boolean)
        Dim oXmlDoc As New Xml.XmlDocument
        Dim oForm As SAPbouiCOM.Form

        If pVal.BeforeAction = True Then
            oForm = PublicClass.PublicFun.FormCreate(GlobalObject.SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(docFormXml), GlobalObject.FormCount, "")
            '通过数据库控制权限
            If PublicClass.PublicFun.Check_IsSuperUser(GlobalObject.SboApplication.Company.UserName, GlobalObject.Connection) = False Then
                ' Superusers skip this check and keep the form's default modes. Other users get
                ' all modes only when their "CXSP_PWCL" right is "F". Any other value opens the
                ' form in OK mode limited to viewing.
                If PublicClass.PublicFun.Get_FormRight("CXSP_PWCL", GlobalObject.SboApplication.Company.UserName, GlobalObject.Connection) = "F" Then
                    oForm.SupportedModes = BoAutoFormMode.afm_All
                Else
                    oForm.Mode = BoFormMode.fm_OK_MODE
                    oForm.SupportedModes = BoAutoFormMode.afm_View
                End If
            End If
            ' The form is shown only after its modes are set, so the user never sees it with
            ' rights that are not yet applied.
            oForm.Visible = True
        End If
    End Sub

End Class
End Namespace
