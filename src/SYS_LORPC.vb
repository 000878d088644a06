' Works as a picker dialog that copies purchase invoice lines into the form that opened it.
' DataLoad lists lines of uncancelled invoices with a positive price from OPCH and PCH1 in a
' read-only grid, optionally limited by posting date. Select turns the grid's selected rows into
' DocEntry*LineNum keys and re-queries those lines. It writes them into matrix 38 of the parent
' form, tagging each row with base-document fields, and then closes the picker. The parent form is
' found through Module_FormModuleHas, keyed by this form's UID, and closing the picker removes
' that link along with the parent's entry in Form_ModuleHas. Line totals use the local-currency
' columns when the invoice currency equals the main currency in OADM, and the foreign-currency
' columns otherwise.
Imports SAPbouiCOM
Imports PublicClass.PublicFun

Namespace MMS
Public Class SYS_LORPC
    Inherits BaseForm
    ''' <summary>
    ''' Handles three cases: after-action clicks on Select and on DataLoad, and the before-action
    ''' form close. Any exception not caught inside is shown in full on the status bar.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As Form = SboApplication.Forms.Item(FormUID)
        Try
            Select Case pVal.EventType
                Case BoEventTypes.et_CLICK
                    If pVal.ItemUID = "Select" And pVal.BeforeAction = False Then
                        Dim sKeyList As String = "("
                        Dim i As Integer, j As Integer
                        Dim Grid0 As Grid = oForm.Items.Item("Grid").Specific
                        Dim oRows As SelectedRows = Grid0.Rows.SelectedRows
                        If oRows.Count > 0 Then
                            For i = 0 To oRows.Count - 1
                                ' Selected rows are read in selection order and mapped through
                                ' GetDataTableRowIndex, so sorting the grid does not change which
                                ' data row is read. Each key joins the DocEntry column and the
                                ' LineNum column with an asterisk.
                                sKeyList &= "'" & Replace(CStr(Grid0.DataTable.GetValue("内部单号", Grid0.GetDataTableRowIndex(oRows.Item(i, BoOrderType.ot_SelectionOrder)))), "'", "''") &
                          "*" & Replace(CStr(Grid0.DataTable.GetValue("行", Grid0.GetDataTableRowIndex(oRows.Item(i, BoOrderType.ot_SelectionOrder)))), "'", "''") &
                          "',"
                            Next
                            sKeyList += "'')"
                            ' Matches each invoice line against the same DocEntry*LineNum text
                            ' built above, so only the chosen lines come back, still limited to
                            ' uncancelled invoices with a positive price.
                            Dim sql As String = "select t0.DocNum 应付发票,t0.DocCur 币种,t1.LineNum 行,t1.ItemCode 物料编号,t1.Dscription 物料描述,
	                                t1.Quantity 数量,t1.WhsCode 仓库,t1.Price 未税单价,t1.PriceAfVAT 含税单价,t1.VatGroup 税码,
	                                case when t0.DocCur=t2.MainCurncy then t1.LineTotal else t1.TotalFrgn end 未税行总计,
	                                case when t0.DocCur=t2.MainCurncy then t1.GTotal else t1.GTotalFC end 含税行总计,
	                                t3.SlpCode 采购员,t0.DocDate 过账日期,t0.TaxDate 单据日期,t0.DocDueDate 到期日,t0.Comments 备注,t0.DocEntry 内部单号
                                from OPCH t0 left join PCH1 t1 on t0.DocEntry=t1.DocEntry
                                left join OSLP t3 on t0.SlpCode=t3.SlpCode,OADM t2
                                where t0.CANCELED='N' and t1.Price>0 and cast(t1.DocEntry as nvarchar(20)) + '*' + cast(t1.LineNum as nvarchar(20)) in " & sKeyList
                            Dim datarow() As DataRow = Get_DataRow(sql, Connection, "")
                            ' The target is the form that opened this picker, looked up by this
                            ' form's UID. These steps run outside the inner Try, so a failure here
                            ' reaches the outer handler instead.
                            Dim Form0 As Form = SboApplication.Forms.Item(Module_FormModuleHas(pVal.FormUID))
                            Dim Matrix0 As Matrix = Form0.Items.Item("38").Specific
                            ' Existing matrix lines are discarded, and the matrix starts again
                            ' from one empty row.
                            Matrix0.Clear()
                            Matrix0.AddRow(1)
                            Try
                                ' Freezing the parent suppresses redraws while the cells are
                                ' written. The freeze is released on both the normal path and the
                                ' error path.
                                Form0.Freeze(True)
                                If datarow.Length > 0 Then
                                    SboApplication.SetStatusBarMessage("正在加载已选择数据,界面被冻结,请稍等！",, False)
                                    ' Matrix rows are 1-based and the data rows are 0-based, so
                                    ' matrix row j receives datarow(j - 1).
                                    For j = 1 To datarow.Length
                                        Matrix0.Columns.Item("1").Cells.Item(j).Specific.string = datarow(j - 1)("物料编号")
                                        Matrix0.Columns.Item("3").Cells.Item(j).Specific.string = datarow(j - 1)("物料描述")
                                        Matrix0.Columns.Item("11").Cells.Item(j).Specific.string = datarow(j - 1)("数量")
                                        Matrix0.Columns.Item("24").Cells.Item(j).Specific.string = datarow(j - 1)("仓库")
                                        Matrix0.Columns.Item("14").Cells.Item(j).Specific.string = datarow(j - 1)("未税单价")
                                        Matrix0.Columns.Item("20").Cells.Item(j).Specific.string = datarow(j - 1)("含税单价")
                                        Matrix0.Columns.Item("21").Cells.Item(j).Specific.string = datarow(j - 1)("未税行总计")
                                        Matrix0.Columns.Item("U_BaseEntry").Cells.Item(j).Specific.string = datarow(j - 1)("内部单号")
                                        Matrix0.Columns.Item("U_BaseNum").Cells.Item(j).Specific.string = datarow(j - 1)("应付发票")
                                        Matrix0.Columns.Item("U_BaseLine").Cells.Item(j).Specific.string = datarow(j - 1)("行")
                                        ' Every row gets base type "18" next to the invoice
                                        ' DocEntry, DocNum and line number, so it can be traced
                                        ' back to its source invoice line.
                                        Matrix0.Columns.Item("U_BaseType").Cells.Item(j).Specific.string = "18"
                                    Next
                                End If
                                Form0.Freeze(False)
                            Catch ex As Exception
                                Form0.Freeze(False)
                                ' Reports any failure while filling as a column visibility or
                                ' activation problem. Rows written before the failure stay in the
                                ' matrix.
                                SboApplication.SetStatusBarMessage("请确保物料编号、物料描述、数量、仓库、未税单价、含税单价、税码、未税行总计、采购员、基本参考、基本代码、基本类型、基本行等字段处于可显示并且可激活状态！", , True)
                            End Try
                            ' The picker closes after the fill attempt whether or not every row
                            ' was written.
                            oForm.Close()
                        ElseIf oRows.Count = 0 Then
                            SboApplication.SetStatusBarMessage("请选择数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            ' With nothing selected, the grid is re-bound and emptied so the user
                            ' starts a fresh search.
                            Grid0 = oForm.Items.Item("Grid").Specific
                            Grid0.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            Grid0.DataTable.Clear()
                        End If
                    ElseIf pVal.ItemUID = "DataLoad" And pVal.BeforeAction = False Then
                        Dim sSql As String = ""
                        Dim CardCode As String = oForm.Items.Item("CardCode").Specific.string
                        Dim FrDate As String = oForm.Items.Item("FrDate").Specific.string
                        Dim ToDate As String = oForm.Items.Item("ToDate").Specific.string
                        ' Date filters are built first as fragments and then appended after the
                        ' fixed WHERE clause below. An empty date field adds no condition.
                        If FrDate <> "" Then
                            sSql += " and t0.DocDate >= '" & FrDate & "'  "
                        End If
                        If ToDate <> "" Then
                            sSql += "and  t0.DocDate <='" & ToDate & "'  "
                        End If
                        sSql = "select t0.DocNum 应付发票,t0.DocCur 币种,t1.LineNum 行,t1.ItemCode 物料编号,t1.Dscription 物料描述,
	                                t1.Quantity 数量,t1.WhsCode 仓库,t1.Price 未税单价,t1.PriceAfVAT 含税单价,t1.VatGroup 税码,
	                                case when t0.DocCur=t2.MainCurncy then t1.LineTotal else t1.TotalFrgn end 未税行总计,
	                                case when t0.DocCur=t2.MainCurncy then t1.GTotal else t1.GTotalFC end 含税行总计,
	                                t3.SlpName 采购员,t0.DocDate 过账日期,t0.TaxDate 单据日期,t0.DocDueDate 到期日,t0.Comments 备注,t0.DocEntry 内部单号
                                from OPCH t0 left join PCH1 t1 on t0.DocEntry=t1.DocEntry
                                left join OSLP t3 on t0.SlpCode=t3.SlpCode,OADM t2
                                where t0.CANCELED='N' and t1.Price>0        " & sSql
                        ' The query runs once here to test for rows and, when there are any, again
                        ' through the form's DataTable, which is what the grid displays.
                        Dim datarow() As DataRow = Get_DataRow(sSql, Connection, "")
                        If datarow.Length > 0 Then
                            oForm.Freeze(True)
                            Dim Grid0 As Grid = oForm.Items.Item("Grid").Specific
                            oForm.DataSources.DataTables.Item("DataTable")
                            oForm.DataSources.DataTables.Item(0).ExecuteQuery(sSql)
                            Grid0.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            ' All columns are sortable and read-only, so the grid serves only for
                            ' choosing rows.
                            For i As Integer = 0 To Grid0.Columns.Count - 1
                                Grid0.Columns.Item(i).TitleObject.Sortable = True
                                Grid0.Columns.Item(i).Editable = False
                            Next
                            ' CObj late-binds each column so LinkedObjectType can be set. This
                            ' gives the invoice, item and warehouse cells link arrows to objects
                            ' of types 18, 4 and 64.
                            CObj(Grid0.Columns.Item("应付发票")).LinkedObjectType = "18"
                            CObj(Grid0.Columns.Item("物料编号")).LinkedObjectType = "4"
                            CObj(Grid0.Columns.Item("仓库")).LinkedObjectType = "64"
                            oForm.Freeze(False)
                        Else
                            ' With no matching lines, the grid is emptied instead of keeping an
                            ' earlier result.
                            SboApplication.SetStatusBarMessage("当前无满足条件数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            Dim Grid0 As Grid = oForm.Items.Item("Grid").Specific
                            Grid0.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            Grid0.DataTable.Clear()
                        End If
                    End If
                Case BoEventTypes.et_FORM_CLOSE
                    ' Cleanup runs before the close while the mapping still exists. The parent key
                    ' is read from Module_FormModuleHas, so it must be used before that entry is
                    ' removed.
                    If pVal.BeforeAction = True Then
                        If Module_FormModuleHas.ContainsKey(pVal.FormUID) Then
                            Form_ModuleHas.Remove(Module_FormModuleHas(pVal.FormUID).ToString)
                            Module_FormModuleHas.Remove(pVal.FormUID)
                        End If
                    End If
            End Select
        Catch ex As Exception
            SboApplication.SetStatusBarMessage(ex.ToString, BoMessageTime.bmt_Medium, True)
        End Try
    End Sub
    ''' <summary>
    ''' No menu handling; BubbleEvent is left as received.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

    End Sub
End Class
End Namespace
