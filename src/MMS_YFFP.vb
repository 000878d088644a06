' Adds a selection button to the form on load and, when it is clicked, fills payable amounts into
' matching rows of matrix "20" for one supplier. The click path first requires a code in item "5"
' and the form in add mode. It then runs a two-part query over [@SJ_OPCH] and [@SJ_OPCH1], joined
' to OPCH and ORPC, to check that any open amounts exist at all. Only then does it walk the
' matrix, re-querying per row and writing a single matched amount into column "24". Any exception
' is reported in the status bar instead of being thrown.
Imports SAPbouiCOM

Namespace MMS
Public Class MMS_YFFP
    Inherits BaseForm

    Public sUpdateStr As String

    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        ' The live form is looked up once by the event's FormUID, so every branch below works on
        ' the same form object.
        Dim oForm As SAPbouiCOM.Form = GlobalObject.SboApplication.Forms.Item(FormUID)
        Try
            Select Case pVal.EventType

                Case SAPbouiCOM.BoEventTypes.et_FORM_LOAD
                    ' The button is added after the form has loaded, when item "2" exists and its
                    ' position can be copied.
                    If pVal.BeforeAction = False Then
                        ' The new button sits to the right of item "2" with a 5-pixel gap, shares
                        ' its top and height, and is 20 wider; for example, if "2" has Left 80 and
                        ' Width 65, the button gets Left 150 and Width 85.
                        Dim oItem As Item = oForm.Items.Add("Select", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
                        oItem.Top = oForm.Items.Item("2").Top
                        oItem.Width = oForm.Items.Item("2").Width + 20
                        oItem.Left = oForm.Items.Item("2").Left + oForm.Items.Item("2").Width + 5
                        oItem.Height = oForm.Items.Item("2").Height
                        oItem.Visible = True
                        Dim oButton As Button = oItem.Specific
                        oButton.Caption = "选择对账"
                    End If
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    ' Only the after-action click on the added "Select" button is handled; other
                    ' items and the before-action pass fall through untouched.
                    If pVal.BeforeAction = False Then
                        If pVal.ItemUID = "Select" Then
                            Dim SqlStr As String = ""
                            ' The supplier code is the display string of item "5"; an empty string
                            ' ends the handler with a warning before any query runs.
                            Dim CardCode As String = oForm.Items.Item("5").Specific.string
                            If CardCode = "" Then
                                GlobalObject.SboApplication.SetStatusBarMessage("先选择供应商代码!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If

                            ' Outside add mode the handler also stops before querying.
                            If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                                GlobalObject.SboApplication.SetStatusBarMessage("请在添加状态下执行此操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If
                            ' Each half groups selected lines (U_Select = 'Y') of headers with
                            ' U_Status 'R' for this supplier by linked document and subtracts what
                            ' is already paid: PaidToDate when DocCur is 'RMB', otherwise PaidFC.
                            ' The first half links through U_SBODoc to OPCH and keeps positive
                            ' remainders; the second links through U_THDoc to ORPC and keeps
                            ' negative ones. Example: lines of 300 and 200 on an RMB document with
                            ' PaidToDate 120 give 380, kept by the first half. If the left join
                            ' finds no document, DocCur is null, the CASE yields null and the
                            ' group drops out.
                            SqlStr = "select t1.U_CardCode 客户代码,t3.DocNum 发票编号, " & vbLf &
                                "	sum(t2.U_PayTotal) - case when T3.[DocCur] = 'RMB' then T3.[PaidToDate] when T3.[DocCur] <>'RMB' then T3.[PaidFC] end 可付款金额,t2.U_Currency 币种,t1.U_Comments 备注  " & vbLf &
                                "from [@SJ_OPCH] t1 left join [@SJ_OPCH1] t2 on t1.DocEntry = t2.DocEntry " & vbLf &
                                "	left join OPCH t3 on t2.U_SBODoc=t3.DocEntry " & vbLf &
                                "where t1.U_Status  = 'R' and t2.U_Select = 'Y' and t1.U_CardCode = '" & Replace(CardCode, "'", "''") & "' " & vbLf &
                                "group by t1.U_CardCode,t1.U_CardName,t3.DocNum,T3.[DocCur],T3.[PaidToDate],T3.[PaidFC],t2.U_Currency,t1.U_Comments" & vbLf &
                                "having  sum(t2.U_PayTotal) - case when T3.[DocCur] = 'RMB' then T3.[PaidToDate] when T3.[DocCur] <>'RMB' then T3.[PaidFC] end > 0 " & vbLf &
                                " union all " & vbLf &
                                "select t1.U_CardCode 客户代码,t3.DocNum 发票编号, " & vbLf &
                                "	sum(t2.U_PayTotal) - case when T3.[DocCur] = 'RMB' then T3.[PaidToDate] when T3.[DocCur] <>'RMB' then T3.[PaidFC] end 可付款金额,t2.U_Currency 币种,t1.U_Comments 备注  " & vbLf &
                                "from [@SJ_OPCH] t1 left join [@SJ_OPCH1] t2 on t1.DocEntry = t2.DocEntry " & vbLf &
                                "	left join ORPC t3 on t2.U_THDoc=t3.DocEntry " & vbLf &
                                "where t1.U_Status  = 'R' and t2.U_Select = 'Y' and t1.U_CardCode = '" & Replace(CardCode, "'", "''") & "' " & vbLf &
                                "group by t1.U_CardCode,t1.U_CardName,t3.DocNum,T3.[DocCur],T3.[PaidToDate],T3.[PaidFC],t2.U_Currency,t1.U_Comments" & vbLf &
                                "having  sum(t2.U_PayTotal) - case when T3.[DocCur] = 'RMB' then T3.[PaidToDate] when T3.[DocCur] <>'RMB' then T3.[PaidFC] end < 0 " & vbLf
                            ' This result acts only as a gate: with no rows, a warning is shown
                            ' and the matrix is not scanned; otherwise oData is overwritten inside
                            ' the loop and these rows are not read.
                            Dim oData() As DataRow = PublicClass.PublicFun.Get_DataRow(SqlStr, GlobalObject.Connection, "")
                            If oData.Length = 0 Then
                                GlobalObject.SboApplication.SetStatusBarMessage("当前供应商无对账数据!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If
                            ' Matrix rows are 1-based, so the loop runs from 1 through
                            ' VisualRowCount inclusive.
                            Dim oMatrix As Matrix = oForm.Items.Item("20").Specific

                            For i As Integer = 1 To oMatrix.VisualRowCount
                                ' A progress message with the current row index and the row total
                                ' is shown for every row, including rows that are then skipped.
                                GlobalObject.SboApplication.SetStatusBarMessage("正在分析第 " & i & " / " & oMatrix.VisualRowCount & " 行", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                ' Only rows whose column "45" reads "18" or "19" are re-queried;
                                ' every other row is left as it is.
                                If oMatrix.Columns.Item("45").Cells.Item(i).Specific.string = "18" Or oMatrix.Columns.Item("45").Cells.Item(i).Specific.String = "19" Then
                                    ' Same two-part query as above, narrowed to the document
                                    ' number in column "1" of this row and to the half whose
                                    ' table matches the row's type in column "45".
                                    SqlStr = "select t1.U_CardCode 客户代码,t3.DocNum 发票编号, " & vbLf &
                                        "	sum(t2.U_PayTotal) - case when T3.[DocCur] = 'RMB' then T3.[PaidToDate] when T3.[DocCur] <>'RMB' then T3.[PaidFC] end 可付款金额,t2.U_Currency 币种,t1.U_Comments 备注" & vbLf &
                                        "from [@SJ_OPCH] t1 left join [@SJ_OPCH1] t2 on t1.DocEntry = t2.DocEntry " & vbLf &
                                        "	left join OPCH t3 on t2.U_SBODoc=t3.DocEntry " & vbLf &
                                        "where t1.U_Status  = 'R' and t2.U_Select = 'Y' and t1.U_CardCode = '" & Replace(CardCode, "'", "''") & "'  " & vbLf &
                                        " and t3.DocNum = '" & Replace(CStr(oMatrix.Columns.Item("1").Cells.Item(i).Specific.string), "'", "''") & "'  " & vbLf &
                                        " and '" & Replace(CStr(oMatrix.Columns.Item("45").Cells.Item(i).Specific.string), "'", "''") & "' = '18' " & vbLf &
                                        "group by t1.U_CardCode,t1.U_CardName,t3.DocNum,T3.[DocCur],T3.[PaidToDate],T3.[PaidFC],t2.U_Currency,t1.U_Comments " & vbLf &
                                        "having  sum(t2.U_PayTotal) - case when T3.[DocCur] = 'RMB' then T3.[PaidToDate] when T3.[DocCur] <>'RMB' then T3.[PaidFC] end > 0 " & vbLf &
                                        "union all" & vbLf &
                                        "select t1.U_CardCode 客户代码,t3.DocNum 发票编号, " & vbLf &
                                        "	sum(t2.U_PayTotal) - case when T3.[DocCur] = 'RMB' then T3.[PaidToDate] when T3.[DocCur] <>'RMB' then T3.[PaidFC] end 可付款金额,t2.U_Currency 币种,t1.U_Comments 备注" & vbLf &
                                        "from [@SJ_OPCH] t1 left join [@SJ_OPCH1] t2 on t1.DocEntry = t2.DocEntry " & vbLf &
                                        "	left join ORPC t3 on t2.U_THDoc=t3.DocEntry " & vbLf &
                                        "where t1.U_Status  = 'R' and t2.U_Select = 'Y' and t1.U_CardCode = '" & Replace(CardCode, "'", "''") & "'  " & vbLf &
                                         " and t3.DocNum = '" & Replace(CStr(oMatrix.Columns.Item("1").Cells.Item(i).Specific.string), "'", "''") & "'  " & vbLf &
                                         " and '" & Replace(CStr(oMatrix.Columns.Item("45").Cells.Item(i).Specific.string), "'", "''") & "' = '19' " & vbLf &
                                        "group by t1.U_CardCode,t1.U_CardName,t3.DocNum,T3.[DocCur],T3.[PaidToDate],T3.[PaidFC],t2.U_Currency,t1.U_Comments " & vbLf &
                                        "having  sum(t2.U_PayTotal) - case when T3.[DocCur] = 'RMB' then T3.[PaidToDate] when T3.[DocCur] <>'RMB' then T3.[PaidFC] end < 0 " & vbLf
                                    ' oData is replaced on every matching row, so the length check
                                    ' below sees only this row's result.
                                    oData = PublicClass.PublicFun.Get_DataRow(SqlStr, GlobalObject.Connection, "")

                                    ' A row is filled only when exactly one result comes back. No
                                    ' match, or several matches, leaves the row untouched.
                                    If oData.Length = 1 Then
                                        ' The cell in column "10000127" of the row is clicked
                                        ' before the amount is written into column "24"; the
                                        ' amount comes from the 可付款金额 column of the single
                                        ' returned row.
                                        oMatrix.Columns.Item("10000127").Cells.Item(i).Click(BoCellClickType.ct_Regular)
                                        oMatrix.Columns.Item("24").Cells.Item(i).Specific.string = oData(0)("可付款金额")
                                    End If
                                End If
                            Next
                        End If
                    End If
            End Select
        Catch ex As Exception
            ' Any exception raised above ends the handler with the full exception text in the
            ' status bar for a medium duration, so rows already written before the failure keep
            ' their new values.
            GlobalObject.SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

    End Sub
End Class
End Namespace
