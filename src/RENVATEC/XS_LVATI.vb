' Lets the user pick delivery and return documents and copies their open invoice and credit memo
' lines into the parent form's matrix. Clicking "DataLoad" queries the current customer's
' deliveries and returns with the optional filters and shows them in "Grid". Clicking "Select"
' turns the selected grid rows into key lists, runs a detailed line query, fills the parent's
' "Mat1" and closes this form. Module_FormModuleHas maps this form's UID to its parent's UID. That
' mapping is read before the close and removed by the FORM_CLOSE handler, so "Select" must find
' the parent before it closes the form.
Imports PublicClass
Imports SAPbouiCOM

Namespace RENVATEC
''' <summary>
'''        带出可申请的可开票应收记录
''' </summary>
Public Class XS_LVATI
    Inherits BaseForm

    Private sTable As String = "@SJ_VATI1"
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Handles only after-action clicks on "Select" and "DataLoad" and the before-action form
    ''' close; every other event falls through untouched. Any exception not caught inside a branch
    ''' reaches the outer handler and is shown as a status bar error.
    ''' </summary>
    Public Overrides Sub ItemEvent(FormUID As String, ByRef pVal As ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.Item(FormUID)
        Try
            Select Case pVal.EventType
                Case BoEventTypes.et_CLICK
                    If pVal.ItemUID = "Select" And pVal.BeforeAction = False Then
                        Dim oGrid As Grid
                        Dim ords As SAPbouiCOM.SelectedRows
                        Dim i As Integer
                        ' Each key list starts with "(" and gets one quoted value plus a comma per
                        ' selected row, so it can be appended directly after "in" in the SQL.
                        Dim sDeliveryKeys As String = "("
                        Dim sReturnKeys As String = "("
                        Dim sql As String
                        Dim XSDoc As String = ""
                        Dim PurDoc As String = ""

                        oGrid = oForm.Items.Item("Grid").Specific
                        ords = oGrid.Rows.SelectedRows()
                        If ords.Count > 0 Then
                            For i = 0 To ords.Count - 1
                                ' Rows are read in selection order and mapped through
                                ' GetDataTableRowIndex, so sorting or filtering the grid does not
                                ' change which data rows are used. A return row adds its blank
                                ' "出货单号" value here as well.
                                sDeliveryKeys = sDeliveryKeys & "'" & oGrid.DataTable.GetValue("出货单号", oGrid.GetDataTableRowIndex(ords.Item(i, BoOrderType.ot_SelectionOrder))) & "',"
                                XSDoc = oGrid.DataTable.GetValue("出货单号", oGrid.GetDataTableRowIndex(ords.Item(i, BoOrderType.ot_SelectionOrder)))
                                PurDoc = oGrid.DataTable.GetValue("外部编号", oGrid.GetDataTableRowIndex(ords.Item(i, BoOrderType.ot_SelectionOrder)))

                            Next
                            ' The final "''" closes the list after the trailing comma, so two
                            ' selected deliveries 5 and 7 give ('5','7','').
                            sDeliveryKeys = sDeliveryKeys & "'')"
                            For i = 0 To ords.Count - 1
                                sReturnKeys = sReturnKeys & "'" & oGrid.DataTable.GetValue("退货单号", oGrid.GetDataTableRowIndex(ords.Item(i, BoOrderType.ot_SelectionOrder))) & "',"
                                XSDoc = oGrid.DataTable.GetValue("退货单号", oGrid.GetDataTableRowIndex(ords.Item(i, BoOrderType.ot_SelectionOrder)))
                                PurDoc = oGrid.DataTable.GetValue("外部编号", oGrid.GetDataTableRowIndex(ords.Item(i, BoOrderType.ot_SelectionOrder)))
                            Next
                            sReturnKeys = sReturnKeys & "'')"
                            ' The first half reads A/R invoice lines (INV1/OINV) based on the
                            ' selected delivery lines; the second reads A/R credit memo lines
                            ' (RIN1/ORIN) with BaseType 16, based on the selected return lines.
                            ' The open quantity is the invoice quantity less U_KPQty, so Quantity
                            ' 10, U_KPQty 4 and PriceAfVAT 2.5 give 6 and a total of 15. In the
                            ' return half the quantity is negated first, so Quantity 3 and U_KPQty
                            ' 0 give -3. A line is kept only while its RMB or foreign-currency
                            ' gross total, less U_KPTotal, is above zero. Return lines reach their
                            ' sales order through return, then delivery, then order.
                            sql = "SELECT t0.DocEntry '出货内部单号',''退货内部单号,t0.DocNum '出/退货单号',t1.LineNum '出/退货行号',convert(nvarchar(10),t0.DocDate,112) 交货日期,t2.SlpName 业务员," &
                            vbLf & "t10.ItemCode 物料代码,t10.Dscription 规格型号,t10.Quantity-isnull(t10.U_KPQty,0) '出货数量(PCS)',t10.PriceAfVAT '出货单价(RMB)'," &
                            vbLf & "(t10.Quantity-isnull(t10.U_KPQty,0))*t10.PriceAfVAT '出货总额',isnull(t3.docnum,0) 销售订单,isnull(t3.docentry,0) 订单内部单号,isnull(t4.linenum,0) 销售订单行号,isnull(t4.quantity,0) 订单数量," &
                            vbLf & "t11.DocNum '发票/凭证单号',t11.DocEntry 发票内部单号,'' 凭证内部单号,t10.LineNum '发票/凭证行号'" &
                            vbLf & "FROM ODLN T0  INNER JOIN DLN1 T1 ON T0.DocEntry = T1.DocEntry " &
                            vbLf & "left outer join inv1 T10 on T0.[DocEntry] = T10.[BaseEntry] and T1.[LineNum] = T10.[BaseLine] " &
                            vbLf & " left  outer join oinv T11 on T10.DocEntry = T11.DocEntry " &
                            vbLf & " left join oslp t2 on t0.SlpCode=t2.SlpCode " &
                            vbLf & " left join ordr t3 on t1.baseref = t3.docnum " &
                            vbLf & " left join rdr1 t4 on t3.docentry = t4.docentry and t1.baseline = t4.linenum " &
                            vbLf & " where isnull(t10.U_PayTotal,0)<>0  and t10.VatGroup <> 'X0' " &
                            vbLf & " and  case when t11.DocCur = 'RMB' then  t10.GTotal - Isnull(t10.U_KPTotal,0) else  t10.GTotalFC - Isnull(t10.U_KPTotal,0) end > 0  " &
                            vbLf & " and isnull(t10.U_IsApply,'')<>'一次申请' and t1.DocEntry in" & sDeliveryKeys & " union all  " &
                            vbLf & "SELECT '' 出货内部单号,t0.DocEntry 退货内部单号,t0.DocNum '出/退货单号',t1.LineNum '出/退货行号',convert(nvarchar(10),t0.DocDate,112) 交货日期,t2.SlpName 业务员," &
                            vbLf & "t10.ItemCode 物料代码,t10.Dscription 规格型号,-t10.Quantity-isnull(t10.U_KPQty,0) '出货数量(PCS)',t10.PriceAfVAT '出货单价(RMB)'," &
                            vbLf & "(-t10.Quantity-isnull(t10.U_KPQty,0))*t10.PriceAfVAT '出货总额',isnull(t5.docnum,0) 销售订单,isnull(t5.docentry,0) 订单内部单号,isnull(t6.linenum,0) 销售订单行号,isnull(t6.quantity,0) 订单数量," &
                            vbLf & "t11.DocNum '发票/凭证单号','' 发票内部单号,t11.DocEntry 凭证内部单号,t10.LineNum '发票/凭证行号'" &
                            vbLf & "FROM ORDN T0  INNER JOIN RDN1 T1 ON T0.DocEntry = T1.DocEntry " &
                            vbLf & "left outer join RIN1 T10 on T0.[DocEntry] = T10.[BaseEntry] and T1.[LineNum] = T10.[BaseLine] and t10.BaseType = 16" &
                            vbLf & " left  outer join ORIN T11 on T10.DocEntry = T11.DocEntry " &
                            vbLf & " left join oslp t2 on t0.SlpCode=t2.SlpCode " &
                            vbLf & " left join ODLN t3 on t1.baseref = t3.docnum " &
                            " left join DLN1 t4 on t3.docentry = t4.docentry and t1.baseline = t4.linenum " &
                            vbLf & " left join ordr t5 on t4.baseref = t5.docnum " &
                            " left join rdr1 t6 on t5.docentry = t6.docentry and t4.baseline = t6.linenum " &
                            vbLf & " where isnull(t10.U_PayTotal,0)<>0  and t10.VatGroup <> 'X0' " &
                            vbLf & " and  case when t11.DocCur = 'RMB' then  t10.GTotal - Isnull(t10.U_KPTotal,0) else  t10.GTotalFC - Isnull(t10.U_KPTotal,0) end > 0  " &
                            vbLf & " and isnull(t10.U_IsApply,'')<>'一次申请' and t1.DocEntry in" & sReturnKeys
                            Dim oRows As Data.DataRow()
                            ' Get_DataRow returns the result as an array of DataRow, read by
                            ' column alias below.
                            oRows = PublicFun.Get_DataRow(sql, Connection, "")
                            Dim oParentForm As SAPbouiCOM.Form
                            ' The parent must be looked up before oForm.Close(), because the close
                            ' handler removes this form's entry from Module_FormModuleHas.
                            oParentForm = SboApplication.Forms.Item(Module_FormModuleHas(pVal.FormUID))
                            ' Freezing the parent avoids a repaint per cell while many rows are
                            ' written; it is released at the end whatever the loading outcome.
                            oParentForm.Freeze(True)

                            Dim oMatrix As Matrix
                            oMatrix = oParentForm.Items.Item("Mat1").Specific
                            ' Clearing first makes the matrix show only this selection, and makes
                            ' row i+1 line up with oRows(i).
                            oMatrix.Clear()
                            ' Closing here raises FORM_CLOSE on this form before any rows are
                            ' written, so the parent mapping is already gone at that point.
                            oForm.Close()
                            ' A failure while filling rows only shows a status message, so the
                            ' parent still gets unfrozen below.
                            Try
                                If oRows.Length > 0 Then
                                    Dim dblDiff As Double = 0

                                    For i = 0 To oRows.Length - 1
                                        ' AddRow(1, -1) appends one empty row at the end, which
                                        ' becomes the 1-based row i+1.
                                        oMatrix.AddRow(1, -1)

                                        Try
                                            ' ItemCode is set through the cell's edit control, so
                                            ' the UI's own validation and dependent fills run. An
                                            ' error there is ignored so the remaining cells are
                                            ' still written.
                                            oMatrix.Columns.Item("ItemCode").Cells.Item(i + 1).Specific.string = oRows(i)("物料代码")
                                        Catch ex As Exception

                                        End Try


                                        ' The remaining cells are set without validation, so
                                        ' events that writing to the edit control could raise are
                                        ' skipped. The date arrives as yyyyMMdd text from convert
                                        ' style 112.
                                        oMatrix.SetCellWithoutValidation(i + 1, "PurDate", oRows(i)("交货日期"))
                                        oMatrix.SetCellWithoutValidation(i + 1, "SlpName", oRows(i)("业务员"))

                                        ' Exactly one of SalNum and THDoc gets a document entry,
                                        ' depending on whether the row came from the delivery half
                                        ' or the return half. SBONum and DXDoc below follow the
                                        ' same split.
                                        oMatrix.SetCellWithoutValidation(i + 1, "SalNum", oRows(i)("出货内部单号"))
                                        oMatrix.SetCellWithoutValidation(i + 1, "THDoc", oRows(i)("退货内部单号"))
                                        oMatrix.SetCellWithoutValidation(i + 1, "SalDoc", oRows(i)("出/退货单号"))
                                        oMatrix.SetCellWithoutValidation(i + 1, "SalLine", oRows(i)("出/退货行号"))
                                        oMatrix.SetCellWithoutValidation(i + 1, "Dscription", oRows(i)("规格型号"))
                                        oMatrix.SetCellWithoutValidation(i + 1, "Quantity", oRows(i)("出货数量(PCS)"))
                                        oMatrix.SetCellWithoutValidation(i + 1, "Price", oRows(i)("出货单价(RMB)"))
                                        oMatrix.SetCellWithoutValidation(i + 1, "Total", oRows(i)("出货总额"))
                                        oMatrix.SetCellWithoutValidation(i + 1, "XSNum", oRows(i)("订单内部单号"))
                                        oMatrix.SetCellWithoutValidation(i + 1, "XSDoc", oRows(i)("销售订单"))
                                        oMatrix.SetCellWithoutValidation(i + 1, "XSLine", oRows(i)("销售订单行号"))
                                        oMatrix.SetCellWithoutValidation(i + 1, "XSQuty", oRows(i)("订单数量"))
                                        oMatrix.SetCellWithoutValidation(i + 1, "SBODoc", oRows(i)("发票/凭证单号"))
                                        oMatrix.SetCellWithoutValidation(i + 1, "SBONum", oRows(i)("发票内部单号"))
                                        oMatrix.SetCellWithoutValidation(i + 1, "DXDoc", oRows(i)("凭证内部单号"))
                                        oMatrix.SetCellWithoutValidation(i + 1, "SBOLine", oRows(i)("发票/凭证行号"))
                                    Next
                                End If

                            Catch ex As Exception
                                SboApplication.SetStatusBarMessage("数据加载失败!" & ex.Message, BoMessageTime.bmt_Short, False)
                            End Try
                            oParentForm.Freeze(False)
                        ElseIf ords.Count = 0 Then
                            SboApplication.SetStatusBarMessage("请选择数据!", BoMessageTime.bmt_Short, False)
                        End If
                    ElseIf pVal.ItemUID = "DataLoad" And pVal.BeforeAction = False Then
                        '数据筛选
                        Dim oGrid As Grid
                        ' Each filter value is read as the text shown in its edit field.
                        Dim DocEntry As String = oForm.Items.Item("DocEntry").Specific.string
                        Dim FrDate As String = oForm.Items.Item("FrDate").Specific.string
                        Dim ToDate As String = oForm.Items.Item("ToDate").Specific.string
                        Dim SlpName As String = oForm.Items.Item("SlpName").Specific.string
                        Dim CardCode As String = oForm.Items.Item("CardCode").Specific.String
                        Dim sql As String
                        Dim sql1 As String
                        sql = ""
                        ' Each non-empty filter adds one AND condition, with single quotes
                        ' doubled. The same fragment is appended to both halves of the union, so
                        ' t0 and t2 refer to each half's own header and sales employee.
                        If DocEntry <> "" Then
                            sql = sql & " and t0.DocEntry = '" & Replace(DocEntry, "'", "''") & "'  "
                        End If
                        If SlpName <> "" Then
                            ' The sales employee name matches as a substring through LIKE '%...%'.
                            sql = sql & " and t2.SlpName like '%" & Replace(SlpName, "'", "''") & "%'  "
                        End If
                        If FrDate <> "" Then
                            sql = sql & " and t0.DocDate >= '" & Replace(FrDate, "'", "''") & "'  "
                        End If
                        If ToDate <> "" Then
                            sql = sql & "and  t0.DocDate <='" & Replace(ToDate, "'", "''") & "'  "
                        End If
                        ' The delivery half checks the delivery line's own U_PayTotal, U_KPTotal
                        ' and U_IsApply, and uses its header currency to choose between GTotal and
                        ' GTotalFC. The return half checks those fields on the linked credit memo
                        ' line instead. Both halves are limited to the customer in CardCode. The
                        ' aliases "出货单号", "退货单号" and "外部编号" are the columns that "Select" reads
                        ' back from the grid.
                        sql1 = "SELECT t0.DocEntry 出货单号,''退货单号,t0.DocNum 外部编号,t0.DocDate 交货日期,t2.SlpName 业务员," &
                        vbLf & " t10.ItemCode 物料代码,t10.Dscription 规格型号,t10.Quantity*t10.PriceAfVAT '出货总额'" &
                        vbLf & "FROM ODLN T0  INNER JOIN DLN1 T1 ON T0.DocEntry = T1.DocEntry " &
                        vbLf & "left outer join inv1 T10 on T0.[DocEntry] = T10.[BaseEntry] and T1.[LineNum] = T10.[BaseLine] " &
                        vbLf & " left  outer join oinv T11 on T10.DocEntry = T11.DocEntry " &
                        vbLf & " left join oslp t2 on t0.SlpCode=t2.SlpCode " &
                        vbLf & " where t0.CardCode = '" & Replace(CardCode, "'", "''") & "' and isnull(t1.U_PayTotal,0)<>0 " &
                        vbLf & " and  case when t0.DocCur = 'RMB' then  t1.GTotal - Isnull(t1.U_KPTotal,0) else  t1.GTotalFC - Isnull(t1.U_KPTotal,0) end > 0  " &
                        vbLf & " and t10.VatGroup <> 'X0' and isnull(t1.U_IsApply,'')<>'一次申请'" & sql & " union all " &
                        vbLf & "SELECT '' 出货单号,t0.DocEntry 退货单号,t0.DocNum 外部编号,t0.DocDate 交货日期,t2.SlpName 业务员," &
                        vbLf & " t10.ItemCode 物料代码,t10.Dscription 规格型号,-t10.Quantity*t10.PriceAfVAT '出货总额'" &
                        vbLf & "FROM ORDN T0  INNER JOIN RDN1 T1 ON T0.DocEntry = T1.DocEntry " &
                        vbLf & "left outer join RIN1 T10 on T0.[DocEntry] = T10.[BaseEntry] and T1.[LineNum] = T10.[BaseLine] and t10.BaseType = 16" &
                        vbLf & " left  outer join ORIN T11 on T10.DocEntry = T11.DocEntry " &
                        vbLf & " left join oslp t2 on t0.SlpCode=t2.SlpCode " &
                        vbLf & " where t0.CardCode = '" & Replace(CardCode, "'", "''") & "' and isnull(t10.U_PayTotal,0)<>0 " &
                        vbLf & " and  case when t11.DocCur = 'RMB' then  t10.GTotal - Isnull(t10.U_KPTotal,0) else  t10.GTotalFC - Isnull(t10.U_KPTotal,0) end > 0  " &
                        vbLf & " and t10.VatGroup <> 'X0' and isnull(t10.U_IsApply,'')<>'一次申请'" & sql

                        Dim oRows As Data.DataRow()
                        ' The query runs once here only to find out whether it returns any rows;
                        ' the grid is filled by a second run below.
                        oRows = PublicFun.Get_DataRow(sql1, Connection, "")
                        If oRows.Length > 0 Then
                            oForm.Freeze(True)
                            oGrid = oForm.Items.Item("Grid").Specific
                            Dim odatatable1 As SAPbouiCOM.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            ' The form's first data table runs the query and is then bound to the
                            ' grid as "DataTable".
                            oForm.DataSources.DataTables.Item(0).ExecuteQuery(sql1)
                            oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")

                            ' Object types 15 and 16 are deliveries and returns, so each column
                            ' gets a link arrow that opens the matching document.
                            oGrid.Columns.Item("出货单号").LinkedObjectType = "15"
                            oGrid.Columns.Item("退货单号").LinkedObjectType = "16"
                            oForm.Freeze(False)
                        Else
                            SboApplication.SetStatusBarMessage("当前无满足条件数据!", BoMessageTime.bmt_Short, False)
                            ' With no result the grid is still bound and cleared, so rows from an
                            ' earlier load cannot be selected later.
                            oGrid = oForm.Items.Item("Grid").Specific
                            oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            oGrid.DataTable.Clear()
                        End If
                    End If

                ' Cleanup happens before the close so the entries are still readable.
                ' Form_ModuleHas loses the entry keyed by the parent's UID, and
                ' Module_FormModuleHas loses this form's mapping.
                Case BoEventTypes.et_FORM_CLOSE
                    If pVal.BeforeAction = True Then
                        If Module_FormModuleHas.ContainsKey(pVal.FormUID) Then
                            Form_ModuleHas.Remove(Module_FormModuleHas(pVal.FormUID).ToString)
                            Module_FormModuleHas.Remove(pVal.FormUID)
                        End If
                    End If
            End Select
        Catch ex As Exception
            ' The full exception text, including the stack trace, is shown as an error in the
            ' status bar.
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub


    ''' <summary>
    ''' No menu events are handled for this form.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

    End Sub
End Class
End Namespace
