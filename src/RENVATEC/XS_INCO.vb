' Implements a reconciliation screen over the [@SJ_OINV] header and [@SJ_OINV1] line user tables,
' with two modes picked in the Total combo: "A" confirms received amounts and payment dates, and
' "B" confirms invoiced amounts. MenuEvent_FormCreate builds the form, applies user rights and
' preselects mode A. A click on Find calls Find_data_, which loads released, selected lines with
' an outstanding balance into the grid. A click on Lock calls Lock, which writes the entered
' amounts back to the user table and to the matching standard document lines, then reloads through
' Find_data_. The Total value is shared state that every step reads again, and the validate and
' click handlers keep the PaySum and ActPaySum fields as running totals of the checked rows.
Imports System.Reflection
Imports SAPbouiCOM
Imports System.Xml

Namespace RENVATEC
Public Class XS_INCO : Inherits BaseForm

    ''' <summary>
    ''' Rebuilds the grid from the current filters and mode. When nothing matches, it shows a status
    ''' message and empties the grid instead of leaving the previous result in place.
    ''' </summary>
    Private Sub Find_data_(ByVal oForm As SAPbouiCOM.Form)
        Dim SQLString As String = ""
        Dim Condition As String = ""

        Dim Query_Sql As String
        Dim Rs As Data.DataRow()

        Dim CardName As String = oForm.Items.Item("CardName").Specific.string
        Dim SlpName As String = oForm.Items.Item("SlpName").Specific.string
        Dim OIVNNO As String = oForm.Items.Item("OIVNNO").Specific.String
        Dim DocDate As String = oForm.Items.Item("DocDate").Specific.string

        ' Each filter fragment starts with "and" because it is appended after a fixed where
        ' clause. Single quotes are doubled so that a name containing an apostrophe stays inside
        ' the LIKE literal, and the % wildcards on both sides make this a substring match.
        If CardName <> "" Then Condition = Condition & "and t1.U_CardName like '%" + Replace(CardName, "'", "''") + "%' "
        If SlpName <> "" Then Condition = Condition & "and t2.U_SlpName like '%" + Replace(SlpName, "'", "''") + "%'  "

        ' Mode A outstanding is U_PayTotal minus U_ActPay. It is selected twice: once as a
        ' read-only column and once as the editable receipt column, which starts prefilled with
        ' the full remainder. For example, PayTotal 1000 and ActPay 300 show 700 in both columns.
        ' Lines already fully received, and lines whose U_InvDoc is empty or '0', are excluded.
        If oForm.Items.Item("Total").Specific.selected.value = "A" Then
            Query_Sql = "select '' 选择,t1.U_CardCode 客户代码,t1.U_CardName 客户名称,t2.U_SlpName 业务员,t2.U_PurDate 交货日期,t2.U_Total 总计,t2.U_PayTotal 对账金额,isnull(t2.U_Remarks,'') 对账备注,
isnull(t2.U_PayTotal,0)-isnull(t2.U_ActPay,0) '待到账/开票金额',isnull(t2.U_PayTotal,0)-isnull(t2.U_ActPay,0) 到账金额,isnull(t2.U_Comment,'') 备注,t2.U_PayDate 实际付款日期,
 getdate() '收款确认日期',t1.U_DocDate 对账日期,t2.U_ItemCode 物料代码,t2.U_ItemName 物料描述, t2.U_Quantity 数量,t2.U_Price 单价,t2.U_Currency 币种,t2.U_InvDoc '发票/凭证编号',t2.U_SBODoc 发票内部单号,t2.U_DXDoc 凭证内部单号,
t2.U_SBOLine '发票/凭证行号',t2.U_SalDoc '交/退货单号',t2.U_SalNum 交货内部单号,t2.U_THDoc '退货内部单号',t2.U_SalLine '交/退货行号',t1.DocEntry 对账订单编号,t2.LineId 对账单行号
   from [@SJ_OINV] t1 left join [@SJ_OINV1] t2 on t1.DocEntry = t2.DocEntry 
   where t1.U_Status  = 'R' and t2.U_Select = 'Y' and isnull(t2.U_ActPay,0)<>t2.U_PayTotal and (Isnull(t2.U_InvDoc,'') <> '0' and Isnull(t2.U_InvDoc,'') <> '')  " + Condition + ""
        ElseIf oForm.Items.Item("Total").Specific.selected.value = "B" Then
            ' Mode B outstanding is U_PayTotal minus U_PaidTotal. INV1 is joined on the invoice
            ' entry and line so lines with VatGroup 'X0' can be dropped. Because the where clause
            ' tests t3.VatGroup, a line with no matching INV1 row yields NULL and is dropped as
            ' well, despite the left join.
            Query_Sql = "select '' 选择,t1.U_CardCode 客户代码,t1.U_CardName 客户名称,t2.U_SlpName 业务员,t2.U_PurDate 交货日期,t2.U_Total 总计,t2.U_PayTotal 对账金额,isnull(t2.U_Remarks,'') 对账备注,
isnull(t2.U_PayTotal,0)-isnull(t2.U_PaidTotal,0) '待到账/开票金额',isnull(t2.U_PayTotal,0)-isnull(t2.U_PaidTotal,0) 开票金额,isnull(t2.U_Comments,'') 备注,
 getdate() 收款确认日期,t1.U_DocDate 对账日期,t2.U_ItemCode 物料代码,t2.U_ItemName 物料描述, t2.U_Quantity 数量,t2.U_Price 单价,t2.U_Currency 币种,t2.U_InvDoc '发票/凭证编号',t2.U_SBODoc 发票内部单号,t2.U_DXDoc 凭证内部单号,
t2.U_SBOLine '发票/凭证行号',t2.U_SalDoc '交/退货单号',t2.U_SalNum 交货内部单号,t2.U_THDoc '退货内部单号',t2.U_SalLine '交/退货行号',t1.DocEntry 对账订单编号,t2.LineId 对账单行号
   from [@SJ_OINV] t1 left join [@SJ_OINV1] t2 on t1.DocEntry = t2.DocEntry left join INV1 t3 on t2.U_SBODoc = t3.DocEntry and t2.U_SBOLine = t3.LineNum
   where t1.U_Status  = 'R' and t2.U_Select = 'Y' and isnull(t2.U_PaidTotal,0) <>t2.U_PayTotal and t3.VatGroup <> 'X0'" + Condition + ""
        End If
        ' The query runs once here only to learn whether any rows exist. The grid itself is filled
        ' by the second run through the form's DataTable below.
        Rs = PublicClass.PublicFun.Get_DataRow(Query_Sql, GlobalObject.Connection, "")
        If Rs.Length > 0 Then
            ' Freezing suppresses redraws while columns are reconfigured one by one. It is
            ' released at the end of this branch, or in ItemEvent's catch if a column name is not
            ' found.
            oForm.Freeze(True)
            Dim oGrid As SAPbouiCOM.Grid
            Dim DataTable As SAPbouiCOM.DataTable
            oGrid = oForm.Items.Item("Grid").Specific
            DataTable = oForm.DataSources.DataTables.Item("DataTable")
            ' The query is executed on the first DataTable of the form, but the grid is bound to
            ' the table named "DataTable". The two must be the same table for the results to
            ' appear in the grid.
            oForm.DataSources.DataTables.Item(0).ExecuteQuery(Query_Sql)
            oGrid.DataTable = DataTable
            ' Column 0 is the empty 选择 placeholder, turned into an editable checkbox. Its checked
            ' value "Y" is what Lock and the total handlers test for.
            oGrid.Columns.Item(0).Editable = True
            oGrid.Columns.Item("选择").Type = SAPbouiCOM.BoGridColumnType.gct_CheckBox
            ' Linked object types make these cells navigable links to the corresponding SAP
            ' Business One objects. The last one points to the user-defined object SJ_OINV.
            CObj(oGrid.Columns.Item("发票内部单号")).LinkedObjectType = "13"
            CObj(oGrid.Columns.Item("交货内部单号")).LinkedObjectType = "15"
            CObj(oGrid.Columns.Item("凭证内部单号")).LinkedObjectType = "14"
            CObj(oGrid.Columns.Item("退货内部单号")).LinkedObjectType = "16"
            CObj(oGrid.Columns.Item("物料代码")).LinkedObjectType = "4"
            CObj(oGrid.Columns.Item("客户代码")).LinkedObjectType = "2"
            CObj(oGrid.Columns.Item("对账订单编号")).LinkedObjectType = "SJ_OINV"
            oForm.Visible = True
            ' Every listed column is locked. Only the checkbox, the amount column (到账金额 in A, 开票金额
            ' in B), 备注 and, in mode A, 实际付款日期 stay editable, since they are not listed. Every
            ' listed name exists in both query variants.
            oGrid.Columns.Item("对账订单编号").Editable = False
            oGrid.Columns.Item("客户代码").Editable = False
            oGrid.Columns.Item("客户名称").Editable = False
            oGrid.Columns.Item("交货日期").Editable = False
            oGrid.Columns.Item("业务员").Editable = False
            oGrid.Columns.Item("总计").Editable = False
            oGrid.Columns.Item("对账金额").Editable = False
            oGrid.Columns.Item("对账备注").Editable = False
            oGrid.Columns.Item("待到账/开票金额").Editable = False
            oGrid.Columns.Item("收款确认日期").Editable = False
            oGrid.Columns.Item("对账日期").Editable = False
            oGrid.Columns.Item("物料代码").Editable = False
            oGrid.Columns.Item("物料描述").Editable = False
            oGrid.Columns.Item("数量").Editable = False
            oGrid.Columns.Item("单价").Editable = False
            oGrid.Columns.Item("币种").Editable = False
            oGrid.Columns.Item("发票/凭证编号").Editable = False
            oGrid.Columns.Item("发票内部单号").Editable = False
            oGrid.Columns.Item("凭证内部单号").Editable = False
            oGrid.Columns.Item("发票/凭证行号").Editable = False
            oGrid.Columns.Item("交/退货单号").Editable = False
            oGrid.Columns.Item("交货内部单号").Editable = False
            oGrid.Columns.Item("退货内部单号").Editable = False
            oGrid.Columns.Item("交/退货行号").Editable = False
            oGrid.Columns.Item("对账订单编号").Editable = False
            oGrid.Columns.Item("对账单行号").Editable = False

            oForm.Freeze(False)
        Else
            GlobalObject.SboApplication.SetStatusBarMessage("无查询数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
            Dim oGrid As SAPbouiCOM.Grid
            oGrid = oForm.Items.Item("Grid").Specific
            oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
            oGrid.DataTable.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Commits the checked rows for the current mode. Each row that passes its checks sends its own
    ''' batch of statements, so rows already written stay written even if later rows fail their
    ''' checks. GoodsCheck only decides whether the final success box is shown.
    ''' </summary>
    Private Sub Lock(ByVal oForm As SAPbouiCOM.Form)
        Dim SQLString As String = ""
        Dim GoodsCheck As Boolean = True
        Dim oGrid As SAPbouiCOM.Grid
        oGrid = oForm.Items.Item("Grid").Specific
        If oForm.Items.Item("Total").Specific.selected.value = "A" Then
            For i As Integer = 0 To oGrid.Rows.Count - 1
                ' AndAlso short-circuits, so CDbl is reached only for checked rows with a
                ' non-empty amount. A row passes only when the entered amount does not exceed the
                ' outstanding amount and a payment date is given. For example, outstanding 700
                ' with 700 entered passes, while 800 entered is skipped.
                If Trim(oGrid.DataTable.GetValue("选择", i)) = "Y" AndAlso Trim(oGrid.DataTable.GetValue("到账金额", i)) <> "" AndAlso CDbl(oGrid.DataTable.GetValue("待到账/开票金额", i)) >= CDbl(oGrid.DataTable.GetValue("到账金额", i)) AndAlso Trim(oGrid.DataTable.GetValue("实际付款日期", i)) <> "" Then
                    ' The amount is added to the running U_ActPay total, not assigned, so repeated
                    ' partial receipts accumulate. It is embedded as a quoted literal, which SQL
                    ' Server converts to the column's numeric type for the addition.
                    SQLString = " update [@SJ_OINV1] set U_ActPay =Isnull(U_ActPay,0) +  '" & Replace(Trim(oGrid.DataTable.GetValue("到账金额", i)), "'", "''") & "'
where DocEntry = '" & Trim(oGrid.DataTable.GetValue("对账订单编号", i)) & "' and  LineId ='" & Trim(oGrid.DataTable.GetValue("对账单行号", i)) & "'
"
                    ' The same amount is mirrored onto INV1, RIN1, DLN1 and RDN1 lines, each keyed
                    ' by its own entry column and line number. Where a row has no key for a table,
                    ' that statement matches nothing and changes nothing.
                    SQLString = SQLString + " update INV1 set U_ActPay =Isnull(U_ActPay,0) +  '" & Replace(Trim(oGrid.DataTable.GetValue("到账金额", i)), "'", "''") & "'
where DocEntry = '" & Trim(oGrid.DataTable.GetValue("发票内部单号", i)) & "' and  LineNum ='" & Trim(oGrid.DataTable.GetValue("发票/凭证行号", i)) & "'
"
                    SQLString = SQLString + " update RIN1 set U_ActPay =Isnull(U_ActPay,0) +  '" & Replace(Trim(oGrid.DataTable.GetValue("到账金额", i)), "'", "''") & "'
where DocEntry = '" & Trim(oGrid.DataTable.GetValue("凭证内部单号", i)) & "' and  LineNum ='" & Trim(oGrid.DataTable.GetValue("发票/凭证行号", i)) & "'
"
                    SQLString = SQLString + " update DLN1 set U_ActPay =Isnull(U_ActPay,0) +  '" & Replace(Trim(oGrid.DataTable.GetValue("到账金额", i)), "'", "''") & "'
where DocEntry = '" & Trim(oGrid.DataTable.GetValue("交货内部单号", i)) & "' and  LineNum ='" & Trim(oGrid.DataTable.GetValue("交/退货行号", i)) & "'
"
                    SQLString = SQLString + " update RDN1 set U_ActPay =Isnull(U_ActPay,0) +  '" & Replace(Trim(oGrid.DataTable.GetValue("到账金额", i)), "'", "''") & "'
where DocEntry = '" & Trim(oGrid.DataTable.GetValue("退货内部单号", i)) & "' and  LineNum ='" & Trim(oGrid.DataTable.GetValue("交/退货行号", i)) & "'
"

                    ' The remark and payment date are assigned outright, overwriting earlier
                    ' values, unlike the amount, which accumulates.
                    SQLString = SQLString + "update [@SJ_OINV1] set U_Comment = '" & Replace(Trim(oGrid.DataTable.GetValue("备注", i)), "'", "''") & "'
where DocEntry = '" & Trim(oGrid.DataTable.GetValue("对账订单编号", i)) & "' and  LineId ='" & Trim(oGrid.DataTable.GetValue("对账单行号", i)) & "'
"
                    SQLString = SQLString + "update [@SJ_OINV1] set U_PayDate = '" & Replace(Trim(oGrid.DataTable.GetValue("实际付款日期", i)), "'", "''") & "'
where DocEntry = '" & Trim(oGrid.DataTable.GetValue("对账订单编号", i)) & "' and  LineId ='" & Trim(oGrid.DataTable.GetValue("对账单行号", i)) & "'
"
                    SQLString = SQLString + " update INV1 set U_PayDate = '" & Replace(Trim(oGrid.DataTable.GetValue("实际付款日期", i)), "'", "''") & "'
where DocEntry = '" & Trim(oGrid.DataTable.GetValue("发票内部单号", i)) & "' and  LineNum ='" & Trim(oGrid.DataTable.GetValue("发票/凭证行号", i)) & "'
"
                    SQLString = SQLString + " update RIN1 set U_PayDate = '" & Replace(Trim(oGrid.DataTable.GetValue("实际付款日期", i)), "'", "''") & "'
where DocEntry = '" & Trim(oGrid.DataTable.GetValue("凭证内部单号", i)) & "' and  LineNum ='" & Trim(oGrid.DataTable.GetValue("发票/凭证行号", i)) & "'
"
                    SQLString = SQLString + " update DLN1 set U_PayDate = '" & Replace(Trim(oGrid.DataTable.GetValue("实际付款日期", i)), "'", "''") & "'
where DocEntry = '" & Trim(oGrid.DataTable.GetValue("交货内部单号", i)) & "' and  LineNum ='" & Trim(oGrid.DataTable.GetValue("交/退货行号", i)) & "'
"
                    SQLString = SQLString + " update RDN1 set U_PayDate = '" & Replace(Trim(oGrid.DataTable.GetValue("实际付款日期", i)), "'", "''") & "'
where DocEntry = '" & Trim(oGrid.DataTable.GetValue("退货内部单号", i)) & "' and  LineNum ='" & Trim(oGrid.DataTable.GetValue("交/退货行号", i)) & "'
"
                    ' U_ActDate takes the getdate() value loaded by the last Find, so it records
                    ' when the grid was loaded rather than when Lock ran.
                    SQLString = SQLString + "update [@SJ_OINV1] set U_ActDate = '" & Trim(oGrid.DataTable.GetValue("收款确认日期", i)) & "'
where DocEntry = '" & Trim(oGrid.DataTable.GetValue("对账订单编号", i)) & "' and  LineId ='" & Trim(oGrid.DataTable.GetValue("对账单行号", i)) & "'
"
                    Dim Rs As Data.DataRow()
                    ' The whole batch of updates for this row goes out through one Get_DataRow
                    ' call. The returned rows are not used.
                    Rs = PublicClass.PublicFun.Get_DataRow(SQLString, GlobalObject.Connection, "")
                End If
                ' These checks run after the update step and only report problems. A checked row
                ' without a date was already skipped above, and this sets GoodsCheck so the
                ' success box is suppressed.
                If Trim(oGrid.DataTable.GetValue("选择", i)) = "Y" And Trim(oGrid.DataTable.GetValue("实际付款日期", i)) = "" Then
                    GoodsCheck = False
                    GlobalObject.SboApplication.SetStatusBarMessage("请填写实际付款日期!", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                End If
                ' Val is used here while the update condition uses CDbl. For ordinary numeric text
                ' both give the same comparison.
                If Trim(oGrid.DataTable.GetValue("选择", i)) = "Y" And Val(oGrid.DataTable.GetValue("待到账/开票金额", i)) < Val(oGrid.DataTable.GetValue("到账金额", i)) Then
                    GoodsCheck = False
                    GlobalObject.SboApplication.SetStatusBarMessage("到账金额大于对账金额!", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                End If
            Next
            If GoodsCheck = True Then
                GlobalObject.SboApplication.MessageBox("到账确认完毕!", 1, "Ok", "", "")
            End If
        ElseIf oForm.Items.Item("Total").Specific.selected.value = "B" Then
            For i As Integer = 0 To oGrid.Rows.Count - 1
                ' Mode B requires a non-empty remark as well as an amount no larger than the
                ' outstanding amount. No payment date is needed, and only U_PaidTotal and
                ' U_Comments are written.
                If Trim(oGrid.DataTable.GetValue("选择", i)) = "Y" And Trim(oGrid.DataTable.GetValue("开票金额", i)) <> "" And Trim(oGrid.DataTable.GetValue("备注", i)) <> "" And Val(oGrid.DataTable.GetValue("待到账/开票金额", i)) >= Val(oGrid.DataTable.GetValue("开票金额", i)) Then
                    SQLString = " update [@SJ_OINV1] set U_PaidTotal =Isnull(U_PaidTotal,0) + '" & Replace(Trim(oGrid.DataTable.GetValue("开票金额", i)), "'", "''") & "'
where DocEntry = '" & Trim(oGrid.DataTable.GetValue("对账订单编号", i)) & "' and  LineId ='" & Trim(oGrid.DataTable.GetValue("对账单行号", i)) & "'
"
                    SQLString = SQLString + " update INV1 set U_PaidTotal =Isnull(U_PaidTotal,0) +  '" & Replace(Trim(oGrid.DataTable.GetValue("开票金额", i)), "'", "''") & "'
where DocEntry = '" & Trim(oGrid.DataTable.GetValue("发票内部单号", i)) & "' and  LineNum ='" & Trim(oGrid.DataTable.GetValue("发票/凭证行号", i)) & "'
"
                    SQLString = SQLString + " update RIN1 set U_PaidTotal =Isnull(U_PaidTotal,0) +  '" & Replace(Trim(oGrid.DataTable.GetValue("开票金额", i)), "'", "''") & "'
where DocEntry = '" & Trim(oGrid.DataTable.GetValue("凭证内部单号", i)) & "' and  LineNum ='" & Trim(oGrid.DataTable.GetValue("发票/凭证行号", i)) & "'
"
                    SQLString = SQLString + " update DLN1 set U_PaidTotal =Isnull(U_PaidTotal,0) +  '" & Replace(Trim(oGrid.DataTable.GetValue("开票金额", i)), "'", "''") & "'
where DocEntry = '" & Trim(oGrid.DataTable.GetValue("交货内部单号", i)) & "' and  LineNum ='" & Trim(oGrid.DataTable.GetValue("交/退货行号", i)) & "'
"
                    SQLString = SQLString + " update RDN1 set U_PaidTotal =Isnull(U_PaidTotal,0) +  '" & Replace(Trim(oGrid.DataTable.GetValue("开票金额", i)), "'", "''") & "'
where DocEntry = '" & Trim(oGrid.DataTable.GetValue("退货内部单号", i)) & "' and  LineNum ='" & Trim(oGrid.DataTable.GetValue("交/退货行号", i)) & "'
"
                    SQLString = SQLString + "update [@SJ_OINV1] set U_Comments ='" & Replace(Trim(oGrid.DataTable.GetValue("备注", i)), "'", "''") & "'
where DocEntry = '" & Trim(oGrid.DataTable.GetValue("对账订单编号", i)) & "' and  LineId ='" & Trim(oGrid.DataTable.GetValue("对账单行号", i)) & "'
"
                    Dim Rs As Data.DataRow()
                    Rs = PublicClass.PublicFun.Get_DataRow(SQLString, GlobalObject.Connection, "")
                End If
                ' Only the over-amount case is reported in mode B. A checked row with an empty
                ' remark or amount is skipped without a message, and the success box still appears
                ' if nothing else failed.
                If Trim(oGrid.DataTable.GetValue("选择", i)) = "Y" And Val(oGrid.DataTable.GetValue("待到账/开票金额", i)) < Val(oGrid.DataTable.GetValue("开票金额", i)) Then
                    GoodsCheck = False
                    GlobalObject.SboApplication.SetStatusBarMessage("开票金额大于对账金额!", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                End If
            Next
            If GoodsCheck = True Then
                GlobalObject.SboApplication.MessageBox("开票确认完毕!", 1, "Ok", "", "")
            End If
        End If
        ' The reload lets confirmed amounts reduce the outstanding column and makes fully settled
        ' lines drop out through the query filters. It also discards any values still typed into
        ' rows that were not committed.
        Find_data_(oForm)
    End Sub

#Region "ItemEvent"
    ''' <summary>
    ''' Every branch acts only after the platform has processed the event. Any exception is caught,
    ''' so the form is unfrozen and the error text goes to the status bar.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = GlobalObject.SboApplication.Forms.Item(FormUID)
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_VALIDATE
                    If pVal.BeforeAction = False Then
                        ' After a receipt amount changes, ActPaySum is recomputed from scratch
                        ' over all checked rows, not adjusted by the difference. Two checked rows
                        ' holding 200 and 350 give 550, whichever row was edited.
                        If pVal.ItemUID = "Grid" And pVal.ColUID = "到账金额" And pVal.ItemChanged = True Then
                            Dim oGrid As SAPbouiCOM.Grid
                            oGrid = oForm.Items.Item("Grid").Specific
                            oForm.Freeze(True)
                            Dim ActPaySum As Double = 0
                            Dim i As Integer
                            For i = 0 To oGrid.Rows.Count - 1
                                If Trim(oGrid.DataTable.GetValue("选择", i)) = "Y" Then
                                    ActPaySum = ActPaySum + CDbl(oGrid.DataTable.GetValue("到账金额", i))
                                End If
                            Next
                            ' Assigning a Double to the string property relies on late-bound
                            ' implicit conversion to text.
                            oForm.Items.Item("ActPaySum").Specific.string = ActPaySum
                            oForm.Freeze(False)
                        ElseIf pVal.ItemUID = "Grid" And pVal.ColUID = "开票金额" And pVal.ItemChanged = True Then
                            Dim oGrid As SAPbouiCOM.Grid
                            oGrid = oForm.Items.Item("Grid").Specific
                            oForm.Freeze(True)
                            Dim PaySum As Double = 0
                            Dim i As Integer
                            For i = 0 To oGrid.Rows.Count - 1
                                If Trim(oGrid.DataTable.GetValue("选择", i)) = "Y" Then
                                    PaySum = PaySum + CDbl(oGrid.DataTable.GetValue("开票金额", i))
                                End If
                            Next
                            oForm.Items.Item("PaySum").Specific.string = PaySum
                            oForm.Freeze(False)
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    If pVal.BeforeAction = False Then
                        If pVal.ItemUID = "Find" Then
                            Find_data_(oForm)
                        ElseIf pVal.ItemUID = "Lock" Then
                            Lock(oForm)
                        ElseIf (pVal.ItemUID = "Grid" And pVal.ColUID = "选择" And oForm.Items.Item("Total").Specific.selected.value = "A") Then
                            Dim oGrid As SAPbouiCOM.Grid
                            oGrid = oForm.Items.Item("Grid").Specific
                            oForm.Freeze(True)
                            Dim ActPaySum As Double = 0
                            Dim i As Integer
                            For i = 0 To oGrid.Rows.Count - 1
                                If Trim(oGrid.DataTable.GetValue("选择", i)) = "Y" Then
                                    ActPaySum = ActPaySum + CDbl(oGrid.DataTable.GetValue("到账金额", i))
                                End If
                            Next
                            Dim PaySum As Double = 0
                            Dim q As Integer
                            For q = 0 To oGrid.Rows.Count - 1
                                If Trim(oGrid.DataTable.GetValue("选择", q)) = "Y" Then
                                    PaySum = PaySum + CDbl(oGrid.DataTable.GetValue("待到账/开票金额", q))
                                End If
                            Next
                            oForm.Items.Item("PaySum").Specific.string = PaySum
                            oForm.Items.Item("ActPaySum").Specific.string = ActPaySum
                            oForm.Freeze(False)
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_MATRIX_LINK_PRESSED
                    Dim oGrid As SAPbouiCOM.Grid
                    oGrid = oForm.Items.Item("Grid").Specific
                    If pVal.BeforeAction = False Then
                        If pVal.ItemUID = "Find" Then
                            Find_data_(oGrid)
                            If oForm.Items.Item("DocEntry").Specific Then
                                oForm = PublicClass.PublicFun.FormCreate_Mgs(GlobalObject.SboApplication, Assembly.GetExecutingAssembly.GetManifestResourceStream("销售对账.xml"), "DocEntry", GlobalObject.FormCount, "", "DocNum")
                                oForm.Visible = True
                            End If
                        End If
                    End If
            End Select
        Catch ex As Exception
            ' Unfreezing here keeps the form usable when an exception is thrown between
            ' Freeze(True) and Freeze(False), for example because a named column is missing.
            oForm.Freeze(False)
            GlobalObject.SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub 'ItemEven
#End Region '事件

#Region "DataEvent"
    Public Sub FormDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean)
        If BusinessObjectInfo.BeforeAction = False Then
            Dim oForm As SAPbouiCOM.Form = GlobalObject.SboApplication.Forms.Item(BusinessObjectInfo.FormUID)
        End If
    End Sub
#End Region 'DataEvent

#Region "MenuEvent"
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

    End Sub
#End Region '菜单事件

#Region "菜单新建事件"
    ''' <summary>
    ''' Runs only on the before-action pass of the menu event. It builds the form from the embedded
    ''' resource whose name is passed in docFormXml.
    ''' </summary>
    Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, ByVal docFormXml As String, ByVal bModule As Boolean)
        Dim oXmlDoc As Xml.XmlDocument
        Dim oForm As SAPbouiCOM.Form
        oXmlDoc = New Xml.XmlDocument
        If pVal.BeforeAction = True Then

            oForm = PublicClass.PublicFun.FormCreate(GlobalObject.SboApplication, Assembly.GetExecutingAssembly.GetManifestResourceStream(docFormXml), GlobalObject.FormCount, "")
            ' Superusers keep the form's default modes. Other users get all modes only when their
            ' right for XS_INCO is "F"; any other value opens the form in OK mode, restricted to
            ' view.
            If PublicClass.PublicFun.Check_IsSuperUser(GlobalObject.SboApplication.Company.UserName, GlobalObject.Connection) = False Then
                If PublicClass.PublicFun.Get_FormRight("XS_INCO", GlobalObject.SboApplication.Company.UserName, GlobalObject.Connection) = "F" Then
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_All
                Else
                    oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_View
                End If
            End If

            ' Mode A is preselected so that Total always has a selected value before the first
            ' Find or Lock reads it.
            oForm.Items.Item("Total").Specific.Select("A", SAPbouiCOM.BoSearchKey.psk_ByValue)
            oForm.Visible = True
        End If
    End Sub
#End Region
End Class
End Namespace
