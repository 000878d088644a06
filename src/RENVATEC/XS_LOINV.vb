' Drives a selection popup that lists a customer's delivery and return lines still carrying an
' unreconciled gross amount, and copies the chosen lines into matrix Mat1 of the form that opened
' it. A DataLoad click builds optional filters from the popup's fields and loads the grid from a
' union of ODLN/DLN1 and ORDN/RDN1 rows, with return amounts negated. A Select click turns the
' selected grid rows into DocEntry*LineNum keys and requeries those lines with any invoice or
' credit-memo lines based on them. It then clears and refills the parent matrix and closes the
' popup. The parent is found through Module_FormModuleHas keyed by this form's UID, and the close
' handler removes that link.
Imports PublicClass
Imports SAPbouiCOM
Imports SAPbobsCOM

Namespace RENVATEC
Public Class XS_LOINV
    Inherits BaseForm
    Dim sTable As String = "@SJ_ODLN1"
    ''' <summary>
    ''' Handles clicks on the Select and DataLoad items and the before-close event. Any exception is
    ''' shown as an error in the status bar, and BubbleEvent is left unchanged, so normal processing
    ''' continues.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oform As SAPbouiCOM.Form
        oform = SboApplication.Forms.Item(FormUID)
        Try

            Select Case pVal.EventType

                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    Dim str As String
                    Dim dr() As DataRow
                    '单击匹配按钮，如果勾选了行，匹配详情
                    If pVal.ItemUID = "Select" And pVal.BeforeAction = False Then
                        Dim moGrid As SAPbouiCOM.Grid
                        Dim moSelectRow As SAPbouiCOM.SelectedRows
                        Dim i As Integer
                        ' The two lists are built separately because the grid puts a delivery's
                        ' DocEntry in 交货单号 and a return's in 退货单号, and the detail query filters
                        ' each half of its union by a different list.
                        Dim conStr1 As String = "("
                        Dim conStr2 As String = "("
                        Dim oParentForm As SAPbouiCOM.Form
                        Dim oMatrix As SAPbouiCOM.Matrix
                        Dim Inco As String = ""
                        Dim DXDoc As String = ""

                        moGrid = oform.Items.Item("Grid").Specific
                        moSelectRow = moGrid.Rows.SelectedRows
                        If moSelectRow.Count > 0 Then
                            For i = 0 To moSelectRow.Count - 1
                                conStr1 = conStr1 & "'" & moGrid.DataTable.GetValue("交货单号", moGrid.GetDataTableRowIndex(moSelectRow.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder))) & "*" & moGrid.DataTable.GetValue("交货/退货行号", moGrid.GetDataTableRowIndex(moSelectRow.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder))) & "',"
                            Next
                            ' Appending '' closes the list despite the trailing comma, giving
                            ' ('25*0',''). The extra empty key never matches a real line.
                            conStr1 = conStr1 + "'')"

                            For i = 0 To moSelectRow.Count - 1
                                conStr2 = conStr2 & "'" & moGrid.DataTable.GetValue("退货单号", moGrid.GetDataTableRowIndex(moSelectRow.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder))) & "*" & moGrid.DataTable.GetValue("交货/退货行号", moGrid.GetDataTableRowIndex(moSelectRow.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder))) & "',"
                            Next
                            conStr2 = conStr2 + "'')"



                            ' Only the first SELECT's aliases name the union's columns, so return
                            ' rows' 退货日期 values are read back later as 交货日期. Each half keeps only
                            ' lines whose outstanding amount still has the expected sign.
                            str = "select Isnull(t1.NumAtCard,'') 通知单号, " &
                                                " convert(nvarchar(10),t1.DocDate ,112)  交货日期, " &
                                                "t2.ItemCode 物料代码, t2.Dscription 物料描述,t2.U_ODLNQty 数量,t2.Currency 币种,t2.PriceAfVat 含税单价," & vbLf & " " &
                                                 "case when t1.DocCur = (select MainCurncy  from OADM) then t2.[GTotal] else t2.[GTotalFC] end 行总计," &
                                                 "t1.DocNum '交货/退货单号',t1.DocEntry 交货内部单号,''退货内部单号,t2.LineNum '交货/退货行号',t5.SlpName 业务员, " & vbLf & " " &
                                                 "case when t1.DocCur = (select MainCurncy  from OADM) then t2.[GTotal] - Isnull(t2.[U_PayTotal],0)  else t2.[GTotalFC] - Isnull(t2.[U_PayTotal],0) end 对账金额 ," &
                                                 "Isnull(t3.DocNum,'') '发票/贷项单号',Isnull(t3.DocEntry,'')  发票内部单号,''贷项内部单号,Isnull(t3.LineNum,'') '发票/贷项行号' " & vbLf & " " &
                                                 "from ODLN t1 left join DLN1 t2 on t1.DocEntry = t2.DocEntry left join oslp t5 on t1.SlpCode=t5.SlpCode " & vbLf &
                                                 "left join (select distinct t1.DocEntry,t1.DocNum , t2.LineNum ,t2.BaseEntry, t2.BaseLine  from OINV t1 left join INV1 t2 on t1.DocEntry = t2.DocEntry where t2.BaseType = '15') t3 " & vbCrLf &
                                          "                                          on t3.BaseEntry = t2.DocEntry and t3.BaseLine = t2.LineNum" & vbCrLf &
                                "                                where  case when t1.DocCur = (select MainCurncy  from OADM) then t2.[GTotal] -Isnull(t2.[U_PayTotal],0) else t2.[GTotalFC] -Isnull(t2.[U_PayTotal],0) end   > 0 And " & vbCrLf &
                                "                                cast(t1.DocEntry as nvarchar(20))+'*'+cast(t2.LineNum as nvarchar(20)) in" & conStr1 & "   union all" & vbCrLf &
                                "                                select  Isnull(t1.NumAtCard,'') 通知单号, convert(nvarchar(10),t1.DocDate ,112)  退货日期, t2.ItemCode 物料代码, t2.Dscription 物料描述,t2.Quantity 数量,t2.Currency 币种,t2.PriceAfVat 含税单价," & vbLf &
                                "-case when t1.DocCur = (select MainCurncy  from OADM) then t2.[GTotal] else t2.[GTotalFC] end 行总计,t1.DocNum '交货/退货单号', '' 交货内部单号,t1.DocEntry 退货内部单号,t2.LineNum '交货/退货行号',t5.SlpName 业务员, " & vbLf &
                                "-case when t1.DocCur = (select MainCurncy  from OADM) then t2.[GTotal] + Isnull(t2.[U_PayTotal],0) else t2.[GTotalFC] + Isnull(t2.[U_PayTotal],0) end 对账金额, Isnull(t3.DocNum,'') '发票/贷项单号','' 发票内部单号,Isnull(t3.DocEntry,'')  贷项内部单号,Isnull(t3.LineNum,'') '发票/贷项行号' " & vbLf & " " &
                                "from ORDN t1 left join RDN1 t2 on t1.DocEntry = t2.DocEntry left join oslp t5 on t1.SlpCode=t5.SlpCode " & vbLf &
                                "left join (select distinct t1.DocEntry,t1.DocNum , t2.LineNum ,t2.BaseEntry, t2.BaseLine  from ORIN t1 left join RIN1 t2 on t1.DocEntry = t2.DocEntry where t2.BaseType = '16') t3 " & vbCrLf &
                          "                                          on t3.BaseEntry = t2.DocEntry and t3.BaseLine = t2.LineNum" & vbCrLf &
                                "                                where  -case when t1.DocCur = (select MainCurncy  from OADM) then t2.[GTotal] + Isnull(t2.[U_PayTotal],0) else t2.[GTotalFC] + Isnull(t2.[U_PayTotal],0) end  < 0 And " & vbCrLf &
                                "                                cast(t1.DocEntry as nvarchar(20))+'*'+cast(t2.LineNum as nvarchar(20)) in" & conStr2


                            dr = PublicFun.Get_DataRow(str, Connection, "")

                            ' Resolves the opener before Close below, because the close handler
                            ' removes this form's entry from Module_FormModuleHas.
                            oParentForm = SboApplication.Forms.Item(Module_FormModuleHas(pVal.FormUID))
                            ' Freezing suppresses redraws while many rows are added. The inner Try
                            ' lets execution reach the matching Freeze(False) even if filling
                            ' fails.
                            oParentForm.Freeze(True)
                            oMatrix = oParentForm.Items.Item("Mat1").Specific
                            ' Selected lines replace the matrix's content rather than being
                            ' appended. After clearing, the row created by AddRow on pass i is row
                            ' i + 1.
                            oMatrix.Clear()

                            ' The popup closes before the matrix is filled. The parent form and
                            ' matrix references were already taken.
                            oform.Close()

                            Try
                                If dr.Length > 0 Then
                                    For i = 0 To dr.Length - 1
                                        oMatrix.AddRow()
                                        Try
                                            ' Setting String runs the cell's validation, unlike
                                            ' SetCellWithoutValidation. A failure there is ignored
                                            ' so the rest of the row is still filled. Matrix rows
                                            ' are 1-based, hence i + 1.
                                            oMatrix.Columns.Item("ItemCode").Cells.Item(i + 1).Specific.String = dr(i)("物料代码")
                                        Catch ex As Exception

                                        End Try

                                        ' The remaining cells are written without validation, so
                                        ' no column events fire for them.
                                        oMatrix.SetCellWithoutValidation(i + 1, "ItemName", dr(i)("物料描述"))
                                        oMatrix.SetCellWithoutValidation(i + 1, "Quantity", dr(i)("数量"))
                                        oMatrix.SetCellWithoutValidation(i + 1, "Price", dr(i)("含税单价"))
                                        oMatrix.SetCellWithoutValidation(i + 1, "Total", dr(i)("行总计"))
                                        oMatrix.SetCellWithoutValidation(i + 1, "PayTotal", dr(i)("对账金额"))
                                        oMatrix.SetCellWithoutValidation(i + 1, "Currency", dr(i)("币种"))
                                        oMatrix.SetCellWithoutValidation(i + 1, "InvDoc", dr(i)("发票/贷项单号"))
                                        ' Delivery rows fill SBODoc and SalNum, and return rows
                                        ' fill DXDoc and THDoc. The other pair receives the
                                        ' query's placeholders.
                                        oMatrix.SetCellWithoutValidation(i + 1, "SBODoc", dr(i)("发票内部单号"))
                                        oMatrix.SetCellWithoutValidation(i + 1, "DXDoc", dr(i)("贷项内部单号"))

                                        oMatrix.SetCellWithoutValidation(i + 1, "SBOLine", dr(i)("发票/贷项行号"))
                                        oMatrix.SetCellWithoutValidation(i + 1, "SalDoc", dr(i)("交货/退货单号"))
                                        oMatrix.SetCellWithoutValidation(i + 1, "SalNum", dr(i)("交货内部单号"))
                                        oMatrix.SetCellWithoutValidation(i + 1, "THDoc", dr(i)("退货内部单号"))
                                        oMatrix.SetCellWithoutValidation(i + 1, "SalLine", dr(i)("交货/退货行号"))

                                        ' PurDate receives DocDate as yyyymmdd text (style 112)
                                        ' for both deliveries and returns.
                                        oMatrix.SetCellWithoutValidation(i + 1, "PurDate", dr(i)("交货日期"))
                                        oMatrix.SetCellWithoutValidation(i + 1, "SlpName", dr(i)("业务员"))
                                        oMatrix.SetCellWithoutValidation(i + 1, "NumAtCard", dr(i)("通知单号"))

                                    Next
                                    ' Column widths are refit once after all rows are added.
                                    oMatrix.AutoResizeColumns()
                                End If

                            Catch ex As Exception

                            End Try

                            oParentForm.Freeze(False)

                        ElseIf moSelectRow.Count = 0 Then
                            ' Nothing was selected, so the parent matrix is left untouched and the
                            ' popup stays open.
                            SboApplication.SetStatusBarMessage("请选择数据!", BoMessageTime.bmt_Short, False)

                        End If
                        '单击查询按钮，数据筛选
                    ElseIf pVal.ItemUID = "DataLoad" And pVal.BeforeAction = False Then
                        ' The filter values are read as displayed text from the popup's edit
                        ' fields.
                        Dim DocNum As String = oform.Items.Item("DocEntry").Specific.String
                        Dim DocCur As String = oform.Items.Item("DocCur").Specific.String
                        Dim FrDate As String = oform.Items.Item("FrDate").Specific.String
                        Dim ToDate As String = oform.Items.Item("ToDate").Specific.String
                        Dim SlpName As String = oform.Items.Item("SlpName").Specific.String
                        Dim cardcode As String = oform.Items.Item("CardCode").Specific.String

                        Dim where As String
                        Dim moGrid As SAPbouiCOM.Grid
                        where = ""

                        ' Each non-empty field adds an AND clause with single quotes doubled. The
                        ' same where text is appended to both halves of the union, so filters
                        ' apply equally to deliveries and returns.
                        If DocNum <> "" Then
                            where = where + " and t1.DocNum = '" + Replace(DocNum, "'", "''") + "'  "
                        End If

                        '币种条件
                        If DocCur <> "" Then
                            where = where + " and t1.DocCur = '" + Replace(DocCur, "'", "''") + "'  "
                        End If

                        '业务员条件
                        If SlpName <> "" Then
                            ' The salesperson filter matches any name containing the entered text.
                            where = where + " and t5.SlpName like '%" + Replace(SlpName, "'", "''") + "%'  "
                        End If

                        '交货/退货日期条件
                        If FrDate <> "" Then
                            ' The dates are compared to DocDueDate as strings in whatever format
                            ' the fields display.
                            where = where + " and t1.DocDueDate >= '" + Replace(FrDate, "'", "''") + "'  "
                        End If

                        If ToDate <> "" Then
                            where = where + "and  t1.DocDueDate <='" + Replace(ToDate, "'", "''") + "'  "
                        End If

                        ' The grid query returns one row per document line. Deliveries put
                        ' DocEntry in 交货单号, and returns put it in 退货单号, leaving the other column
                        ' empty; that tells the Select handler which key list a row belongs to.
                        str = "  select distinct t1.NumAtCard 通知单号, t1.DocEntry 交货单号,'' 退货单号,t1.DocNum 外部号码,t1.DocDate 过账日期,t1.DocDueDate '交货/退货时间',t1.DocCur 币种,t5.SlpName 业务员, " & vbCrLf & _
                               "                                   -- t2.[LineTotal]  总计" & vbCrLf & _
                               "                                   -- ,t2.[LineTotal] - isnull(t2.U_PayTotal,0)  待对账金额" & vbCrLf & _
                               "                                   -- ,isnull(t2.U_PayTotal,0)已对账总额" & vbCrLf & _
                                "case when t1.DocCur = (select MainCurncy  from OADM) then t2.[GTotal] else t2.[GTotalFC] end 行总计," & vbCrLf & _
                                "case when t1.DocCur = (select MainCurncy  from OADM) then t2.[GTotal] - Isnull(t2.[U_PayTotal],0) else t2.[GTotalFC] - Isnull(t2.[U_PayTotal],0) end 待对账金额," & vbCrLf & _
                                "isnull(t2.U_PayTotal,0) 已对账总额" & vbCrLf & _
                               "                                ,Isnull(t2.LineNum,'') '交货/退货行号'" & vbCrLf & _
                               "                                From ODLN t1 left Join DLN1 t2 On t1.DocEntry = t2.DocEntry" & vbCrLf & _
                               "                                        left Join oslp t5 On t1.SlpCode=t5.SlpCode " & vbCrLf & _
                               "                               where t1.CardCode = '" & Replace(cardcode, "'", "''") & "' --and t1.DocStatus='O'" & vbCrLf & _
                                "                                        And case when t1.DocCur = (select MainCurncy  from OADM) then t2.[GTotal] - Isnull(t2.[U_PayTotal],0)  else t2.[GTotalFC] - Isnull(t2.[U_PayTotal],0) end > 0" & vbCrLf & _
                               "                                  " & where & "" & vbCrLf & _
                               "                               union all" & vbCrLf & _
                               "                               select distinct t1.NumAtCard 通知单号, '' 交货单号,t1.DocEntry 退货单号,t1.DocNum 外部号码,t1.DocDate 过账日期,t1.DocDueDate '交货/退货时间',t1.DocCur 币种,t5.SlpName 业务员, " & vbCrLf & _
                               "                              --     -t2.[LineTotal]  总计" & vbCrLf & _
                               "                              -- ,  -t2.[LineTotal] - isnull(t2.U_PayTotal,0)  待对账金额" & vbCrLf & _
                                "-case when t1.DocCur = (select MainCurncy  from OADM) then t2.[GTotal] else t2.[GTotalFC] end 行总计," & vbCrLf & _
                                "-case when t1.DocCur = (select MainCurncy  from OADM) then t2.[GTotal] + Isnull(t2.[U_PayTotal],0) else t2.[GTotalFC] + Isnull(t2.[U_PayTotal],0) end 待对账金额" & vbCrLf & _
                               "                               ,isnull(t2.U_PayTotal,0) 已对账总额                             " & vbCrLf & _
                               "                               ,Isnull(t2.LineNum,'') '交货/退货行号'" & vbCrLf & _
                               "                               From ORDN t1 left Join RDN1 t2 On t1.DocEntry = t2.DocEntry" & vbCrLf & _
                               "                                        left Join oslp t5 On t1.SlpCode=t5.SlpCode " & vbCrLf & _
                               "                               where t1.CardCode = '" & Replace(cardcode, "'", "''") & "' --and t1.DocStatus='O'" & vbCrLf & _
                                                "                                    And -case when t1.DocCur = (select MainCurncy  from OADM) then t2.[GTotal] + Isnull(t2.[U_PayTotal],0)  else t2.[GTotalFC] + Isnull(t2.[U_PayTotal],0) end < 0   " & vbCrLf & _
                               "                               " & where & ""

                        ' The query runs once here only to test whether it returns rows, and again
                        ' below into the form's data table.
                        dr = PublicFun.Get_DataRow(str, Connection, "")


                        If dr.Length > 0 Then
                            oform.Freeze(True)
                            ' The grid and the named data table are fetched here and below to load
                            ' results or clear the grid.
                            moGrid = oform.Items.Item("Grid").Specific
                            Dim DataTable = oform.DataSources.DataTables.Item("DataTable")
                            oform.DataSources.DataTables.Item(0).ExecuteQuery(str)
                            moGrid.DataTable = oform.DataSources.DataTables.Item("DataTable")

                            ' The link arrows open delivery (15) and return (16) documents by the
                            ' DocEntry held in these columns.
                            moGrid.Columns.Item("交货单号").LinkedObjectType = "15"
                            moGrid.Columns.Item("退货单号").LinkedObjectType = "16"

                            oform.Freeze(False)
                        Else
                            ' An empty result clears the grid so rows from an earlier search are
                            ' not left showing.
                            SboApplication.SetStatusBarMessage("当前无满足条件数据!", BoMessageTime.bmt_Short, False)
                            moGrid = oform.Items.Item("Grid").Specific
                            moGrid.DataTable = oform.DataSources.DataTables.Item("DataTable")
                            moGrid.DataTable.Clear()
                        End If


                    End If

                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    ' Runs before the form closes. This also fires when the Select handler calls
                    ' oform.Close().
                    If pVal.BeforeAction = True Then

                        ' Drops both entries that tie this popup to its parent: the Form_ModuleHas
                        ' entry keyed by the parent's UID and this form's own mapping.
                        If Module_FormModuleHas.ContainsKey(pVal.FormUID) Then '从LG表中查找
                            Form_ModuleHas.Remove(Module_FormModuleHas(pVal.FormUID).ToString) '移除
                            Module_FormModuleHas.Remove(pVal.FormUID)
                        End If

                    End If

            End Select
        Catch ex As Exception
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' This form handles no menu commands.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

    End Sub


End Class
End Namespace
