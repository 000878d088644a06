' Extends an SAP Business One form with a button that fills in each matrix row's amount from
' reconciliation records for the chosen customer. On form load a "Select" button is placed beside
' item "2". Clicking it checks that item "5" holds a customer code and that the form is in add
' mode. It then runs a query to confirm there is any open amount at all, and re-runs it for each
' matrix row, restricted to that row's document number and type. Rows typed "13" are matched
' against OINV and rows typed "14" against ORIN, and any error goes to the status bar.
Namespace MMS
Public Class MMS_YSFP
    Inherits BaseForm
    Public sUpdateStr As String
    ''' <summary>
    ''' Handles only form load and click, both after the action (BeforeAction False), so the form's
    ''' own handling has already run; every other event type falls through the Select Case
    ''' untouched.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)

        Dim oForm As SAPbouiCOM.Form = GlobalObject.SboApplication.Forms.Item(FormUID)
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_FORM_LOAD
                    If pVal.BeforeAction = False Then
                        ' The button's UID "Select" is what the click branch tests for. It copies
                        ' the top and height of item "2", is 20 wider and sits 5 to its right; for
                        ' example, item "2" at Left 75 and Width 65 gives Left 145 and Width 85.
                        Dim BtnItem = oForm.Items.Add("Select", SAPbouiCOM.BoFormItemTypes.it_BUTTON) : Dim BtnButton = BtnItem.Specific
                        BtnItem.Top = oForm.Items.Item("2").Top
                        BtnItem.Width = oForm.Items.Item("2").Width + 20
                        BtnItem.Left = oForm.Items.Item("2").Left + oForm.Items.Item("2").Width + 5
                        BtnItem.Height = oForm.Items.Item("2").Height
                        BtnItem.Visible = True
                        BtnButton.Caption = "选择对账"
                    End If
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    If pVal.BeforeAction = False Then
                        If pVal.ItemUID = "Select" Then
                            Dim sqlstr As String = ""
                            Dim sBpCode As String = oForm.Items.Item("5").Specific.string
                            ' An empty customer code stops the click here with a message, before
                            ' any query runs; the add-mode test below stops it the same way.
                            If sBpCode = "" Then
                                SboApplication.SetStatusBarMessage("先选择客户代码!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False : Exit Sub
                            End If
                            If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                                SboApplication.SetStatusBarMessage("请在添加状态下执行此操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False : Exit Sub
                            End If
                            ' Single quotes are doubled before the code is spliced into the SQL
                            ' literals, so a code such as A'B becomes A''B and stays inside its
                            ' quotes.
                            Dim sBpCodeSql As String = Replace(sBpCode, "'", "''")
                            ' Sums U_ActPay over lines with U_Select 'Y' of records with status
                            ' 'R' for this customer, per invoice number and currency, then
                            ' subtracts what the document has already been paid: PaidToDate when
                            ' DocCur is 'RMB', otherwise PaidFC. Invoices are kept only for a
                            ' positive remainder and credit notes only for a negative one; for
                            ' example, a sum of 1000 against PaidToDate 600 gives 400. Documents
                            ' without matching records give a NULL remainder, so the WHERE drops
                            ' them despite the left join.
                            sqlstr = " select t1.客户代码,t0.DocNum 发票编号,t1.到账金额-(case when T0.[DocCur] = 'RMB' then T0.[PaidToDate] when T0.[DocCur] <>'RMB' then T0.[PaidFC] end) 可收款金额,t1.币种 " & vbCrLf _
                                     & " from OINV t0 left join  " & vbCrLf _
                                     & " (select  t1.U_CardCode 客户代码,t2.U_InvDoc,sum(t2.U_ActPay) 到账金额,t2.U_Currency 币种 " & vbCrLf _
                                     & " from [@SJ_OINV] t1 left join [@SJ_OINV1] t2 on t1.DocEntry = t2.DocEntry " & vbCrLf _
                                     & "where t1.U_Status  = 'R' and t2.U_Select = 'Y' and t1.U_CardCode = '" & sBpCodeSql & "' " & vbCrLf _
                                     & "group by t1.U_CardCode,t2.U_InvDoc,t2.U_Currency) t1 on t0.DocNum = t1.U_InvDoc " & vbCrLf _
                                     & "where (t1.到账金额-(case when T0.[DocCur] = 'RMB' then T0.[PaidToDate] when T0.[DocCur] <>'RMB' then T0.[PaidFC] end))>0 " & vbCrLf _
                                     & " union all" & vbCrLf _
                                     & "select t1.客户代码,t0.DocNum 发票编号,t1.到账金额-(case when T0.[DocCur] = 'RMB' then T0.[PaidToDate] when T0.[DocCur] <>'RMB' then T0.[PaidFC] end) 可收款金额,t1.币种 " & vbCrLf _
                                     & "from ORIN t0 left join  " & vbCrLf _
                                     & "(select  t1.U_CardCode 客户代码,t2.U_InvDoc,sum(t2.U_ActPay) 到账金额,t2.U_Currency 币种" & vbCrLf _
                                     & "from [@SJ_OINV] t1 left join [@SJ_OINV1] t2 on t1.DocEntry = t2.DocEntry " & vbCrLf _
                                     & "where t1.U_Status  = 'R' and t2.U_Select = 'Y' and t1.U_CardCode = '" & sBpCodeSql & "' " & vbCrLf _
                                     & "group by t1.U_CardCode,t2.U_InvDoc,t2.U_Currency) t1 on t0.DocNum = t1.U_InvDoc" & vbCrLf _
                                     & "where (t1.到账金额-(case when T0.[DocCur] = 'RMB' then T0.[PaidToDate] when T0.[DocCur] <>'RMB' then T0.[PaidFC] end))<0" & vbCrLf
                            ' This first run only decides whether to continue; its rows are not
                            ' read afterwards, and dataRows is reused for the per-row lookups.
                            Dim dataRows As System.Data.DataRow() = PublicClass.PublicFun.Get_DataRow(sqlstr, GlobalObject.Connection)

                            If dataRows.Length = 0 Then
                                SboApplication.SetStatusBarMessage("当前客户无对账数据!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False : Exit Sub
                            End If

                            '生成选择数据SQL
                            Dim oMatrix As SAPbouiCOM.Matrix = oForm.Items.Item("20").Specific
                            ' Rows are addressed from 1 up to VisualRowCount, and a progress
                            ' message is shown for each one.
                            For i As Integer = 1 To oMatrix.VisualRowCount
                                SboApplication.SetStatusBarMessage("正在分析第 " & i & " / " & oMatrix.VisualRowCount & " 行", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                ' Only rows whose column "45" reads "13" or "14" are looked up;
                                ' any other row is skipped without a query.
                                If oMatrix.Columns.Item("45").Cells.Item(i).Specific.string = "13" Or oMatrix.Columns.Item("45").Cells.Item(i).Specific.string = "14" Then
                                    Dim sDocNumSql As String = Replace(CStr(oMatrix.Columns.Item("1").Cells.Item(i).Specific.string), "'", "''")
                                    Dim sRowType As String = oMatrix.Columns.Item("45").Cells.Item(i).Specific.string
                                    ' The same query, narrowed to this row's document number. The
                                    ' constant test '13' = '13' or '14' = '14' enables only the
                                    ' invoice half or only the credit-note half, so a type-13 row
                                    ' never matches a credit note with the same number.
                                    sqlstr = " select t1.客户代码,t0.DocNum 发票编号,t1.到账金额-(case when T0.[DocCur] = 'RMB' then T0.[PaidToDate] when T0.[DocCur] <>'RMB' then T0.[PaidFC] end) 可收款金额,t1.币种 " & vbCrLf _
                                         & " from OINV t0 left join  " & vbCrLf _
                                         & " (select  t1.U_CardCode 客户代码,t2.U_InvDoc,sum(t2.U_ActPay) 到账金额,t2.U_Currency 币种 " & vbCrLf _
                                         & " from [@SJ_OINV] t1 left join [@SJ_OINV1] t2 on t1.DocEntry = t2.DocEntry " & vbCrLf _
                                         & "where t1.U_Status  = 'R' and t2.U_Select = 'Y' and t1.U_CardCode = '" & sBpCodeSql & "' " & vbCrLf _
                                         & "group by t1.U_CardCode,t2.U_InvDoc,t2.U_Currency) t1 on t0.DocNum = t1.U_InvDoc " & vbCrLf _
                                         & "where (t1.到账金额-(case when T0.[DocCur] = 'RMB' then T0.[PaidToDate] when T0.[DocCur] <>'RMB' then T0.[PaidFC] end))>0 " & vbCrLf _
                                         & " and t0.DocNum = '" & sDocNumSql & "' and '" & sRowType & "' = '13' " & vbCrLf _
                                         & " union all" & vbCrLf _
                                         & "select t1.客户代码,t0.DocNum 发票编号,t1.到账金额-(case when T0.[DocCur] = 'RMB' then T0.[PaidToDate] when T0.[DocCur] <>'RMB' then T0.[PaidFC] end) 可收款金额,t1.币种 " & vbCrLf _
                                         & "from ORIN t0 left join  " & vbCrLf _
                                         & "(select  t1.U_CardCode 客户代码,t2.U_InvDoc,sum(t2.U_ActPay) 到账金额,t2.U_Currency 币种" & vbCrLf _
                                         & "from [@SJ_OINV] t1 left join [@SJ_OINV1] t2 on t1.DocEntry = t2.DocEntry " & vbCrLf _
                                         & "where t1.U_Status  = 'R' and t2.U_Select = 'Y' and t1.U_CardCode = '" & sBpCodeSql & "' " & vbCrLf _
                                         & "group by t1.U_CardCode,t2.U_InvDoc,t2.U_Currency) t1 on t0.DocNum = t1.U_InvDoc" & vbCrLf _
                                         & "where (t1.到账金额-(case when T0.[DocCur] = 'RMB' then T0.[PaidToDate] when T0.[DocCur] <>'RMB' then T0.[PaidFC] end))<0" & vbCrLf _
                                         & " and t0.DocNum = '" & sDocNumSql & "' and '" & sRowType & "' = '14' " & vbCrLf
                                    dataRows = PublicClass.PublicFun.Get_DataRow(sqlstr, GlobalObject.Connection)
                                    ' A row is filled only when exactly one record matches. No
                                    ' match, or several matches for the same document number (two
                                    ' currencies), leaves the row untouched.
                                    If dataRows.Length = 1 Then
                                        ' Column "10000127" of the row is clicked before the
                                        ' amount goes into column "24". The amount is the computed
                                        ' remainder, for example 400 for an invoice or a negative
                                        ' value for a credit note.
                                        oMatrix.Columns.Item("10000127").Cells.Item(i).Click()
                                        oMatrix.Columns.Item("24").Cells.Item(i).Specific.string = dataRows(0).Item("可收款金额")
                                    End If
                                End If
                            Next
                        End If
                    End If
            End Select
        Catch ex As Exception
            ' Any exception, such as one from a query or from a missing item UID, is shown in full
            ' on the status bar instead of reaching the caller.
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try

    End Sub
    ''' <summary>
    ''' Empty, so this form handles no menu events and BubbleEvent keeps the value it came in with.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

    End Sub
End Class
End Namespace
