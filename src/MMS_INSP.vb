' Builds a review grid of VAT invoice application lines that are in status R, marked selected and
' still have no approval state, each joined to its delivery line and the batch record behind it to
' show a purchase cost and margin. Find_data_ fills the grid named Grid through the form data
' table DataTable, and every later step reads cells by the SQL column aliases it defines. Ticking
' the 选择 checkbox or changing 出货总额 recomputes the sum of ticked totals into PaySum. Lock writes
' the ticked rows' approval and cost fields back to [@SJ_VATI1] and then reruns Find_data_, so it
' expects the grid to have been filled first.
Imports PublicClass.PublicFun
Imports SAPbouiCOM


Namespace MMS
Public Class MMS_INSP
    Inherits BaseForm

    ''' <summary>
    ''' Rebuilds the grid from scratch on every call, so any ticks or edits made in it are
    ''' discarded; Lock relies on this to show only what is still unapproved.
    ''' </summary>
    Private Sub Find_data_(ByVal oForm As SAPbouiCOM.Form)
        Dim StrSql As String
        Dim dr() As DataRow
        Dim oGrid As Grid
        Dim strSql_ As String = ""
        Dim FrDate As String = oForm.Items.Item("FrDate").Specific.string 
        Dim ToDate As String = oForm.Items.Item("ToDate").Specific.string
        Dim CardName As String = oForm.Items.Item("CardName").Specific.string

        ' Each filter is appended only when its field is non-empty, with single quotes doubled so
        ' the text stays inside the SQL literal; for example a customer name of A'B becomes the
        ' fragment and t0.U_CardName like '%A''B%'. Dates are compared as text against U_PurDate
        ' in the form the FrDate and ToDate fields return them.
        If CardName <> "" Then strSql_ = strSql_ & "and t0.U_CardName like '%" & Replace(CardName, "'", "''") & "%' "

        If FrDate <> "" Then strSql_ = strSql_ & " and t1.U_PurDate >= '" & Replace(FrDate, "'", "''") & "'  "

        If ToDate <> "" Then strSql_ = strSql_ & "and t1.U_PurDate <='" & Replace(ToDate, "'", "''") & "'  "

        ' The aliases are the grid column UIDs; Lock and the event handlers read cells by these
        ' names, so renaming one here breaks them. Margin is (price − cost) / price, e.g. price 10
        ' and cost 8 give 0.2. Cost is NULL when the batch warehouse matches neither pattern,
        ' which makes margin NULL too. A zero U_Price also leaves the margin NULL.
        ' DISTINCT collapses only identical rows, so a line drawn from batches with
        ' different costs still shows once per batch.
        StrSql = "select distinct ''选择,t0.U_DocDate 申请日期,t2.U_NAME 申请人,case when t0.U_SQCS ='A' then '一次申请' else '二次申请' end 申请次数,t0.U_Remarks 申请备注,t0.U_EndDate 客户要求到票日期," & vbLf &
            "t0.U_CardCode 客户代码,t0.U_CardName 客户名称,t1.U_PurDate 交货日期,t1.U_SlpName 业务员,t1.U_SalNum 交货内部单号,t1.U_THDoc 退货内部单号,t1.U_SalDoc '出/退货单号'," & vbLf &
            "U_SalLine '出/退货行号',t1.U_Itemcode 物料代码,t1.U_ItemName 货物名称,t1.U_Dscription 规格型号,t1.U_JPM 假品名,t1.U_Quantity 数量,t1.U_Price 出货单价,t1.U_Total 出货总额,isnull(t1.U_Comments,'') 客服备注," & vbLf &
             "t1.U_XSDOC 销售订单,t1.U_XSNum 订单内部单号,t1.U_XSLine 销售订单行号,t1.U_XSQuty 订单数量,t0.DocNum 申请单号,t1.LineId 申请单行号,t5.U_Currency 进货币别," & vbLf &
            "cast(t5.U_VatGroup as varchar(4))+ '%' 进货税率,case when t5.U_WhsCode like '%HC%' then t5.U_PurPrice when t5.U_WhsCode like '%QY%' then t5.U_PurPrice*t5.U_Rate*1.16*1.003 end 成本," & vbLf &
            "(t1.U_Price-(case when t5.U_WhsCode like '%HC%' then t5.U_PurPrice when t5.U_WhsCode like '%QY%' then t5.U_PurPrice*t5.U_Rate*1.16*1.003 end))/nullif(t1.U_Price,0) 毛利率," & vbLf &
            "isnull(t1.U_InvDoc,'') 进项发票号码,ISNULL(t1.U_Remarks,'')采购备注,ISNULL(t1.U_IsApproval,'') 审批状态" & vbLf &
            "from  [@SJ_VATI] t0 left join [@SJ_VATI1] t1 on t0.DocEntry = t1.DocEntry  left join OUSR t2 on t0.U_User = t2.USER_CODE " & vbLf &
            "inner join DLN1 t6 on t1.U_SalNum = t6.DocEntry and t1.U_SalLine = t6.LineNum " & vbLf &
            "left join OITL t3 on t6.DocEntry = t3.DocEntry and t6.LineNum = t3.DocLine and t3.DocType=15 and t3.DefinedQty <> 0" & vbLf &
            "left join ITL1 t4 on t3.LogEntry = t4.LogEntry left join OBTN t5 on t4.MdAbsEntry  = t5.AbsEntry " & vbLf &
            "where ISNULL(t1.U_IsApproval,'')='' and t0.U_Status ='R' and t1.U_Select = 'Y'" & strSql_
        ' Because DLN1 is inner-joined on the line's U_SalNum and U_SalLine, lines with no
        ' matching delivery line are left out. The OITL, ITL1 and OBTN chain, limited to log
        ' entries of document type 15 with a non-zero quantity, supplies the batch warehouse,
        ' purchase price and rate behind the cost. This first run only decides between filling and
        ' clearing; the same query runs again below to load the data table.
        dr = Get_DataRow(StrSql, Connection, "")
            If dr.Length > 0 Then
                ' Freezing stops the grid from redrawing while the data table is reloaded and its
                ' columns are reconfigured, and it is released at the end of this branch.
                oForm.Freeze(True)
                oGrid = oForm.Items.Item("Grid").Specific
                oForm.DataSources.DataTables.Item("DataTable")
                ' The grid is rebound to the freshly loaded data table, so the column settings
                ' below are applied again after each load.
                oForm.DataSources.DataTables.Item(0).ExecuteQuery(StrSql)
                oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                ' Column 0 is the 选择 alias, the first in the SELECT; as a checkbox it holds Y when
                ' ticked, which is the value Lock and the PaySum loops test for.
                oGrid.Columns.Item(0).Editable = True
                oGrid.Columns.Item("选择").Type = BoGridColumnType.gct_CheckBox
                ' LinkedObjectType gives these cells link arrows to the business object with the
                ' given type code, and SJ_VATI links the application number to the user-defined
                ' object of that name.
                oGrid.Columns.Item("交货内部单号").LinkedObjectType = "15"
                oGrid.Columns.Item("退货内部单号").LinkedObjectType = "16"
                oGrid.Columns.Item("订单内部单号").LinkedObjectType = "17"
                oGrid.Columns.Item("物料代码").LinkedObjectType = "4"
                oGrid.Columns.Item("客户代码").LinkedObjectType = "2"
                oGrid.Columns.Item("申请单号").LinkedObjectType = "SJ_VATI"
                ' The source columns are locked here. Columns not listed, such as cost, tax rate,
                ' margin, invoice number, purchasing remark and approval state, keep their default
                ' editability, and those are the values Lock writes back.
                oGrid.Columns.Item("申请日期").Editable = False
                oGrid.Columns.Item("申请人").Editable = False
                oGrid.Columns.Item("申请次数").Editable = False
                oGrid.Columns.Item("申请备注").Editable = False
                oGrid.Columns.Item("客户要求到票日期").Editable = False
                oGrid.Columns.Item("客户代码").Editable = False
                oGrid.Columns.Item("客户名称").Editable = False
                oGrid.Columns.Item("交货日期").Editable = False
                oGrid.Columns.Item("业务员").Editable = False
                oGrid.Columns.Item("交货内部单号").Editable = False
                oGrid.Columns.Item("退货内部单号").Editable = False
                oGrid.Columns.Item("出/退货单号").Editable = False
                oGrid.Columns.Item("出/退货行号").Editable = False
                oGrid.Columns.Item("物料代码").Editable = False
                oGrid.Columns.Item("货物名称").Editable = False
                oGrid.Columns.Item("规格型号").Editable = False
                oGrid.Columns.Item("假品名").Editable = False
                oGrid.Columns.Item("数量").Editable = False
                oGrid.Columns.Item("出货单价").Editable = False
                oGrid.Columns.Item("出货总额").Editable = False
                oGrid.Columns.Item("客服备注").Editable = False
                oGrid.Columns.Item("销售订单").Editable = False
                oGrid.Columns.Item("订单内部单号").Editable = False
                oGrid.Columns.Item("销售订单行号").Editable = False
                oGrid.Columns.Item("订单数量").Editable = False
                oGrid.Columns.Item("申请单号").Editable = False
                oGrid.Columns.Item("申请单行号").Editable = False
                oForm.Freeze(False)

            Else
                ' With no rows, the data table is cleared so results of an earlier search do not
                ' stay visible under the new filters.
                SboApplication.SetStatusBarMessage("无查询数据!", BoMessageTime.bmt_Short, False)
                oGrid = oForm.Items.Item("Grid").Specific
                oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                oGrid.DataTable.Clear()
            End If
    End Sub
    Private Sub Lock(ByVal oform As SAPbouiCOM.Form)
        Dim strSql As String = ""
        Dim oGrid As Grid
        oGrid = oform.Items.Item("Grid").Specific
        For i As Integer = 0 To oGrid.Rows.Count - 1
            ' Only rows whose checkbox reads Y are written; unticked rows are skipped even if
            ' their cells were edited.
            If Trim(oGrid.DataTable.GetValue("选择", i)) = "Y" Then
                ' If the 审批状态 cell was non-empty, the refresh at the end drops the row, because
                ' the query keeps only lines with an empty approval state. A row saved with an
                ' empty state stays listed.
                strSql = " update [@SJ_VATI1] set U_IsApproval = '" & Replace(Trim(oGrid.DataTable.GetValue("审批状态", i)), "'", "''") & "'" & vbLf &
                    "where DocEntry = (select DocEntry from [@SJ_VATI] where DocNum = '" & Replace(Trim(oGrid.DataTable.GetValue("申请单号", i)), "'", "''") & "') and  LineId ='" & Replace(Trim(oGrid.DataTable.GetValue("申请单行号", i)), "'", "''") & "'" & vbLf
                ' Get_DataRow is used here only to execute the statement; its returned rows are
                ' ignored.
                Get_DataRow(strSql, Connection, "")

                strSql = "update [@SJ_VATI1] set U_Cost = '" & Replace(Trim(oGrid.DataTable.GetValue("成本", i)), "'", "''") & "'" & vbLf &
                    "where DocEntry = (select DocEntry from [@SJ_VATI] where DocNum = '" & Replace(Trim(oGrid.DataTable.GetValue("申请单号", i)), "'", "''") & "') and  LineId ='" & Replace(Trim(oGrid.DataTable.GetValue("申请单行号", i)), "'", "''") & "'" & vbLf
                Get_DataRow(strSql, Connection, "")

                strSql = "update [@SJ_VATI1] set U_VatGroup = '" & Replace(Trim(oGrid.DataTable.GetValue("进货税率", i)), "'", "''") & "'" & vbLf &
                    "where DocEntry = (select DocEntry from [@SJ_VATI] where DocNum = '" & Replace(Trim(oGrid.DataTable.GetValue("申请单号", i)), "'", "''") & "') and  LineId ='" & Replace(Trim(oGrid.DataTable.GetValue("申请单行号", i)), "'", "''") & "'" & vbLf
                Get_DataRow(strSql, Connection, "")

                strSql = "update [@SJ_VATI1] set U_Rate = '" & Replace(Trim(oGrid.DataTable.GetValue("毛利率", i)), "'", "''") & "'" & vbLf &
                    "where DocEntry = (select DocEntry from [@SJ_VATI] where DocNum = '" & Replace(Trim(oGrid.DataTable.GetValue("申请单号", i)), "'", "''") & "') and  LineId ='" & Replace(Trim(oGrid.DataTable.GetValue("申请单行号", i)), "'", "''") & "'" & vbLf
                Get_DataRow(strSql, Connection, "")

                strSql = "update [@SJ_VATI1] set U_InvDoc = '" & Replace(Trim(oGrid.DataTable.GetValue("进项发票号码", i)), "'", "''") & "'" & vbLf &
                    "where DocEntry = (select DocEntry from [@SJ_VATI] where DocNum = '" & Replace(Trim(oGrid.DataTable.GetValue("申请单号", i)), "'", "''") & "') and  LineId ='" & Replace(Trim(oGrid.DataTable.GetValue("申请单行号", i)), "'", "''") & "'" & vbLf
                Get_DataRow(strSql, Connection, "")

                strSql = "update [@SJ_VATI1] set U_Remarks = '" & Replace(Trim(oGrid.DataTable.GetValue("采购备注", i)), "'", "''") & "'" & vbLf &
                    "where DocEntry = (select DocEntry from [@SJ_VATI] where DocNum = '" & Replace(Trim(oGrid.DataTable.GetValue("申请单号", i)), "'", "''") & "') and  LineId ='" & Replace(Trim(oGrid.DataTable.GetValue("申请单行号", i)), "'", "''") & "'" & vbLf
                Get_DataRow(strSql, Connection, "")
            End If
        Next

        ' The message appears whether or not any row was ticked. An exception in an earlier UPDATE
        ' skips this message and the refresh, is caught by ItemEvent and shown in the status bar,
        ' and leaves any fields already written in place.
        SboApplication.MessageBox("申请审批完毕!")
        ' Requerying discards all ticks, but PaySum keeps its last value until the next tick or
        ' total change recomputes it.
        Find_data_(oform)

    End Sub
    ''' <summary>
    ''' Every action runs after the UI has applied the event. Any exception from the handlers,
    ''' including from Find_data_ and Lock, is shown in the status bar instead of being propagated.
    ''' </summary>
    Public Overrides Sub ItemEvent(FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oform As SAPbouiCOM.Form = SboApplication.Forms.Item(FormUID)
        Try
            Select Case pVal.EventType

                Case SAPbouiCOM.BoEventTypes.et_VALIDATE
                    If pVal.BeforeAction = False Then
                        ' Runs when a 出货总额 cell was edited and left. The total is recomputed from
                        ' every ticked row instead of being adjusted by the difference; for
                        ' example, ticked rows of 100 and 250 give 350.
                        If pVal.ItemUID = "Grid" And pVal.ColUID = "出货总额" And pVal.ItemChanged = True Then
                            Dim oGrid As Grid
                            oGrid = oform.Items.Item("Grid").Specific
                            oform.Freeze(True)
                            Dim PaySum As Double = 0
                            For i As Integer = 0 To oGrid.Rows.Count - 1
                                If Trim(oGrid.DataTable.GetValue("选择", i)) = "Y" Then
                                    PaySum = PaySum + CDbl(oGrid.DataTable.GetValue("出货总额", i))
                                End If
                            Next
                            ' The Double is converted to text when it is assigned to the PaySum
                            ' edit text.
                            oform.Items.Item("PaySum").Specific.string = PaySum
                            oform.Freeze(False)
                        End If
                    End If

                Case BoEventTypes.et_CLICK
                    If pVal.BeforeAction = False Then
                        If pVal.ItemUID = "Find" Then
                            Find_data_(oform)
                        ElseIf pVal.ItemUID = "Lock" Then
                            Lock(oform)
                        ElseIf pVal.ItemUID = "Grid" And pVal.ColUID = "选择" Then
                            Dim oGrid As Grid
                            oGrid = oform.Items.Item("Grid").Specific
                            oform.Freeze(True)
                            Dim PaySum As Double = 0
                            For i As Integer = 0 To oGrid.Rows.Count - 1
                                If Trim(oGrid.DataTable.GetValue("选择", i)) = "Y" Then
                                    PaySum = PaySum + CDbl(oGrid.DataTable.GetValue("出货总额", i))
                                End If
                            Next
                            oform.Items.Item("PaySum").Specific.string = PaySum
                            oform.Freeze(False)
                        End If
                    End If
                ' Acts only when the event's item is Find, and opens the form described by the
                ' embedded 增值税票.xml resource when the DocEntry item's value converts to True.
                Case BoEventTypes.et_MATRIX_LINK_PRESSED
                    Dim oGrid As Grid
                    oGrid = oform.Items.Item("Grid").Specific
                    If pVal.BeforeAction = False Then
                        If pVal.ItemUID = "Find" Then
                            Find_data_(oGrid)
                            If oform.Items.Item("DocEntry").Specific Then
                                ' GetManifestResourceStream looks up the resource by its exact
                                ' manifest name and returns Nothing when none matches.
                                oform = FormCreate_Mgs(SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("增值税票.xml"), "DocEntry", FormCount, , "DocNum")
                                oform.Visible = True

                            End If
                        End If


                    End If
            End Select
        Catch ex As Exception
                SboApplication.SetStatusBarMessage(ex.ToString, BoMessageTime.bmt_Medium, True)
            End Try
    End Sub
    Public Sub FormDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean)
        If BusinessObjectInfo.BeforeAction = False Then
            Dim oform As SAPbouiCOM.Form = SboApplication.Forms.Item(BusinessObjectInfo.FormUID)
        End If
    End Sub

    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

    End Sub
    ''' <summary>
    ''' Creates the form from the named embedded XML before the menu action proceeds. Superusers
    ''' skip the rights check and keep the modes defined by the form. Other users get every mode
    ''' only when Get_FormRight returns F for MMS_INSP; otherwise the form opens in OK mode limited
    ''' to viewing.
    ''' </summary>
    Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, docFormXml As String, bModule As Boolean)
        Dim objForm As SAPbouiCOM.Form
        If pVal.BeforeAction = True Then
            objForm = FormCreate(SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(docFormXml), FormCount)
            If Check_IsSuperUser(SboApplication.Company.UserName, Connection) = False Then
                If Get_FormRight("MMS_INSP", SboApplication.Company.UserName, Connection) = "F" Then
                    objForm.SupportedModes = BoAutoFormMode.afm_All
                Else
                    objForm.Mode = BoFormMode.fm_OK_MODE
                    objForm.SupportedModes = BoAutoFormMode.afm_View
                End If
            End If
            objForm.Visible = True
        End If
    End Sub

End Class
End Namespace
