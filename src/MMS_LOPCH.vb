' Lets the user pick goods-receipt and goods-return lines for the business partner in
' GlobalObject.sCardCode and copies them into matrix "Mat1" on another form. A "DataLoad" click
' queries lines that still have an amount left to reconcile and binds them to the grid. A later
' "Select" click rebuilds the chosen lines with their invoice or credit-memo links, fills the
' matrix, and closes this form. The other form is found through GlobalObject.Module_FormModuleHas,
' keyed by this form's UID. The before-action close handler removes that link and the matching
' Form_ModuleHas entry, so "DataLoad" must run before "Select" and the lookup must happen before
' the close.
Imports System.Windows.Forms
Imports System.Data.DataTable
Imports System.Data.SqlClient
Imports SAPbouiCOM
Imports PublicClass

Namespace MMS
Public Class MMS_LOPCH
    Inherits BaseForm
#Region "变量声明"
    Private sTable As String = "@SJ_OPCH1"
#End Region

#Region "   菜单事件"
    ''' <summary>
    ''' Menu events are ignored for this form, and BubbleEvent is left as passed, so the
    ''' application's own menu handling continues.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

    End Sub
#End Region

#Region "   ItemEvent事件"
    ''' <summary>
    ''' Handles only after-action clicks on "Select" and "DataLoad" and before-action form close.
    ''' Any exception inside the Try is shown on the status bar instead of being raised to the
    ''' caller.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        ' The form is fetched outside the Try, so an unknown FormUID raises an error that this
        ' method's Catch does not handle.
        oForm = GlobalObject.SboApplication.Forms.Item(FormUID)
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    ' Runs after the click has been processed, because BeforeAction is False, so
                    ' the grid selection already reflects this click.
                    If pVal.ItemUID = "Select" And pVal.BeforeAction = False Then
                        ' col_ID and col_ID2 become SQL IN lists of "DocEntry*LineNum" keys, one
                        ' for receipt lines and one for return lines. Both are built from the same
                        ' selected rows.
                        Dim col_ID As String = "("
                        Dim col_ID2 As String = "("
                        Dim oMatrix As SAPbouiCOM.Matrix
                        Dim oForm_a As SAPbouiCOM.Form
                        Dim sSql As String = ""
                        Dim i As Integer
                        Dim dtr As DataRow()
                        Dim sBaseCurrency As String = ""
                        Dim sDocCurrency As String = ""
                        Dim oGrid As SAPbouiCOM.Grid = oForm.Items.Item("Grid").Specific
                        Dim o_Rows As SAPbouiCOM.SelectedRows = oGrid.Rows.SelectedRows
                        If o_Rows.Count > 0 Then
                            For i = 0 To o_Rows.Count - 1
                                col_ID = col_ID & "'" & CStr(oGrid.DataTable.GetValue("收货单号", oGrid.GetDataTableRowIndex(o_Rows.Item(i, BoOrderType.ot_SelectionOrder)))) & "*" & CStr(oGrid.DataTable.GetValue("收货/退货行号", oGrid.GetDataTableRowIndex(o_Rows.Item(i, BoOrderType.ot_SelectionOrder)))) & "',"
                            Next
                            ' The closing '' entry makes the trailing comma valid SQL and keeps
                            ' the list non-empty. The SQL keys always contain '*', so '' never
                            ' matches a line.
                            col_ID = col_ID & "'')"

                            For i = 0 To o_Rows.Count - 1
                                col_ID2 = col_ID2 & "'" & CStr(oGrid.DataTable.GetValue("退货单号", oGrid.GetDataTableRowIndex(o_Rows.Item(i, BoOrderType.ot_SelectionOrder)))) & "*" & CStr(oGrid.DataTable.GetValue("收货/退货行号", oGrid.GetDataTableRowIndex(o_Rows.Item(i, BoOrderType.ot_SelectionOrder)))) & "',"
                            Next
                            col_ID2 = col_ID2 & "'')"
                            ' Receipt lines are kept only when their remaining amount is above
                            ' zero. Return lines are negated and kept when below zero, so returns
                            ' reduce the reconciled total. GTotal is used when the document
                            ' currency equals OADM.MainCurncy, and GTotalFC otherwise, with
                            ' U_PayTotal subtracted for receipts and added before negation for
                            ' returns. The left-joined t3 adds invoice or credit-memo numbers,
                            ' defaulting to ''.
                            sSql = "select  convert(nvarchar(10),t1.DocDate ,112)  收货日期, t2.ItemCode 物料代码, t2.Dscription 物料描述,t2.Quantity 数量,t2.Currency 币种,t2.PriceAfVat 含税单价,
 case when t1.DocCur = (select MainCurncy  from OADM) then t2.[GTotal] else t2.[GTotalFC] end 行总计,t1.DocNum '收货/退货单号',t1.DocEntry 收货内部单号,''退货内部单号,t2.LineNum '收货/退货行号',t5.SlpName 业务员, 
 case when t1.DocCur = (select MainCurncy  from OADM) then t2.[GTotal] - t2.[U_PayTotal]  else t2.[GTotalFC] - t2.[U_PayTotal] end 对账金额 ,Isnull(t3.DocNum,'') '发票/贷项单号',Isnull(t3.DocEntry,'')  发票内部单号,''贷项内部单号,Isnull(t3.LineNum,'') '发票/贷项行号' 
 from OPDN t1 left join PDN1 t2 on t1.DocEntry = t2.DocEntry left join oslp t5 on t1.SlpCode=t5.SlpCode 
left join (select distinct t1.DocEntry,t1.DocNum , t2.LineNum ,t2.BaseEntry, t2.BaseLine  from OPCH t1 left join PCH1 t2 on t1.DocEntry = t2.DocEntry where t2.BaseType = '15') t3 
                                          on t3.BaseEntry = t2.DocEntry and t3.BaseLine = t2.LineNum
                                where  case when t1.DocCur = (select MainCurncy  from OADM) then t2.[GTotal] - t2.[U_PayTotal]  else t2.[GTotalFC] - t2.[U_PayTotal] end   > 0 And 
                                cast(t1.DocEntry as nvarchar(20))+'*'+cast(t2.LineNum as nvarchar(20)) in" & col_ID & "   union all
                                select  convert(nvarchar(10),t1.DocDate ,112)  退货日期, t2.ItemCode 物料代码, t2.Dscription 物料描述,t2.Quantity 数量,t2.Currency 币种,t2.PriceAfVat 含税单价,
-case when t1.DocCur = (select MainCurncy  from OADM) then t2.[GTotal] else t2.[GTotalFC] end 行总计,t1.DocNum '收货/退货单号', '' 收货内部单号,t1.DocEntry 退货内部单号,t2.LineNum '收货/退货行号',t5.SlpName 业务员, 
-case when t1.DocCur = (select MainCurncy  from OADM) then t2.[GTotal] + t2.[U_PayTotal]  else t2.[GTotalFC] + t2.[U_PayTotal] end 对账金额, Isnull(t3.DocNum,'') '发票/贷项单号','' 发票内部单号,Isnull(t3.DocEntry,'')  贷项内部单号,Isnull(t3.LineNum,'') '发票/贷项行号' 
 from ORPD t1 left join RPD1 t2 on t1.DocEntry = t2.DocEntry left join oslp t5 on t1.SlpCode=t5.SlpCode 
left join (select distinct t1.DocEntry,t1.DocNum , t2.LineNum ,t2.BaseEntry, t2.BaseLine  from ORPC t1 left join RPC1 t2 on t1.DocEntry = t2.DocEntry where t2.BaseType = '16') t3 
                                          on t3.BaseEntry = t2.DocEntry and t3.BaseLine = t2.LineNum
                                where  -case when t1.DocCur = (select MainCurncy  from OADM) then t2.[GTotal] + t2.[U_PayTotal]  else t2.[GTotalFC] + t2.[U_PayTotal] end  < 0 And 
                                cast(t1.DocEntry as nvarchar(20))+'*'+cast(t2.LineNum as nvarchar(20)) in" & col_ID2
                            dtr = PublicFun.Get_DataRow(sSql, GlobalObject.Connection, "")
                            ' The other form's UID is looked up by this form's UID. A missing key
                            ' ends the handler through the outer Catch.
                            oForm_a = GlobalObject.SboApplication.Forms.Item(GlobalObject.Module_FormModuleHas(pVal.FormUID))
                            ' Freezing stops redraws while many cells are written. The matching
                            ' unfreeze comes after the inner Try, so fill errors do not leave the
                            ' form frozen.
                            oForm_a.Freeze(True)
                            oMatrix = oForm_a.Items.Item("Mat1").Specific
                            ' Clearing first makes matrix row i+1 correspond to dtr(i). The matrix
                            ' holds only the current selection and is not appended to.
                            oMatrix.Clear()
                            ' Closing here fires the before-action close branch below, which
                            ' deletes this form's mapping. That is why oForm_a must be resolved
                            ' before this line.
                            oForm.Close()
                            Try
                                If dtr.Length > 0 Then
                                    For i = 0 To dtr.Length - 1
                                        oMatrix.AddRow(1)
                                        Try
                                            ' ItemCode is set through the cell's Specific.string,
                                            ' which goes through the matrix's normal validation.
                                            ' Its errors are swallowed so the remaining columns of
                                            ' the row are still filled.
                                            oMatrix.Columns.Item("ItemCode").Cells.Item(i + 1).Specific.string = dtr(i)("物料代码")
                                        Catch ex As Exception
                                        End Try
                                        ' SetCellWithoutValidation writes raw values with 1-based
                                        ' row indexes and skips validation events.
                                        oMatrix.SetCellWithoutValidation(i + 1, "ItemName", CStr(dtr(i)("物料描述")))
                                        oMatrix.SetCellWithoutValidation(i + 1, "Quantity", CStr(dtr(i)("数量")))
                                        oMatrix.SetCellWithoutValidation(i + 1, "Price", CStr(dtr(i)("含税单价")))
                                        oMatrix.SetCellWithoutValidation(i + 1, "Total", CStr(dtr(i)("行总计")))
                                        oMatrix.SetCellWithoutValidation(i + 1, "PayTotal", CStr(dtr(i)("对账金额")))
                                        oMatrix.SetCellWithoutValidation(i + 1, "Currency", CStr(dtr(i)("币种")))
                                        oMatrix.SetCellWithoutValidation(i + 1, "InvDoc", CStr(dtr(i)("收货/退货单号")))
                                        ' Only one of SBODoc and THDoc is non-empty per row:
                                        ' receipt rows fill SBODoc, and return rows fill THDoc.
                                        oMatrix.SetCellWithoutValidation(i + 1, "SBODoc", CStr(dtr(i)("收货内部单号")))
                                        oMatrix.SetCellWithoutValidation(i + 1, "THDoc", CStr(dtr(i)("退货内部单号")))
                                        oMatrix.SetCellWithoutValidation(i + 1, "SBOLine", CStr(dtr(i)("收货/退货行号")))

                                    Next
                                End If

                            Catch ex As Exception
                                GlobalObject.SboApplication.MessageBox(ex.ToString, 1, "Ok", "", "")
                            End Try
                            oForm_a.Freeze(False)
                        ElseIf o_Rows.Count = 0 Then
                            ' With nothing selected the matrix and this form are left untouched.
                            GlobalObject.SboApplication.SetStatusBarMessage("请选择数据!", BoMessageTime.bmt_Short, False)
                        End If

                    ElseIf pVal.ItemUID = "DataLoad" And pVal.BeforeAction = False Then
                        Dim oGrid As SAPbouiCOM.Grid
                        Dim DocEntry As String = CStr(oForm.Items.Item("DocEntry").Specific.string)
                        Dim FrDate As String = CStr(oForm.Items.Item("FrDate").Specific.string)
                        Dim ToDate As String = CStr(oForm.Items.Item("ToDate").Specific.string)
                        Dim CardCode As String = CStr(oForm.Items.Item("CardCode").Specific.String)
                        Dim SSQL As String
                        Dim dtr As DataRow()
                        Dim Where As String

                        ' Starting with "1=1" lets every optional filter be appended with a
                        ' leading "and". The same Where text is reused in both union branches,
                        ' where t1 exists in each.
                        Where = " 1=1 "


                        If DocEntry <> "" Then
                            ' Single quotes are doubled so typed text stays inside the SQL string
                            ' literal. Empty fields add no condition.
                            Where = Where & " and t1.DocEntry = '" & Replace(DocEntry, "'", "''") & "'  "
                        End If
                        If FrDate <> "" Then
                            ' The date text is compared against t1.DocDate, so SQL Server must be
                            ' able to convert the entered format. Example: FrDate "20240101" adds
                            ' "and t1.DocDate >= '20240101'".
                            Where = Where & " and t1.DocDate >= '" & Replace(FrDate, "'", "''") & "'  "
                        End If
                        If ToDate <> "" Then
                            Where = Where & "and  t1.DocDate <='" & Replace(ToDate, "'", "''") & "'  "
                        End If


                        ' Lists each receipt and return line of GlobalObject.sCardCode, one row
                        ' per line, with the remaining amount ("待对账金额") positive for receipts and
                        ' negative for returns. The grid columns "收货单号", "退货单号" and "收货/退货行号" are
                        ' the ones "Select" later reads to build its keys.
                        SSQL = "  select distinct t1.DocEntry 收货单号,'' 退货单号,t1.DocNum 外部号码,t1.DocDate 过账日期,t1.DocCur 币种,t5.SlpName 业务员, 
                                   -- t2.[LineTotal]  总计
                                   -- ,t2.[LineTotal] - isnull(t2.U_PayTotal,0)  待对账金额
                                   -- ,isnull(t2.U_PayTotal,0)已对账总额
                                case when t1.DocCur = (select MainCurncy  from OADM) then t2.[GTotal] else t2.[GTotalFC] end 行总计,
                                case when t1.DocCur = (select MainCurncy  from OADM) then t2.[GTotal] - t2.[U_PayTotal]  else t2.[GTotalFC] - t2.[U_PayTotal] end 待对账金额,
                                isnull(t2.U_PayTotal,0) 已对账总额
                                ,Isnull(t2.LineNum,'') '收货/退货行号'
                                From OPDN t1 left Join PDN1 t2 On t1.DocEntry = t2.DocEntry
                                        left Join oslp t5 On t1.SlpCode=t5.SlpCode 
                               where t1.CardCode = '" & Replace(GlobalObject.sCardCode, "'", "''") & "' --and t1.DocStatus='O'
                                        And case when t1.DocCur = (select MainCurncy  from OADM) 
                                    then t2.[GTotal] - t2.[U_PayTotal]  else t2.[GTotalFC] - t2.[U_PayTotal] end > 0 and  " & Where & "
                               union all
                               select distinct '' 收货单号,t1.DocEntry 退货单号,t1.DocNum 外部号码,t1.DocDate 过账日期,t1.DocCur 币种,t5.SlpName 业务员, 
                              --     -t2.[LineTotal]  总计
                              -- ,  -t2.[LineTotal] - isnull(t2.U_PayTotal,0)  待对账金额
                            -case when t1.DocCur = (select MainCurncy  from OADM) then t2.[GTotal] else t2.[GTotalFC] end 行总计,
                            -case when t1.DocCur = (select MainCurncy  from OADM) then t2.[GTotal] + t2.[U_PayTotal]  else t2.[GTotalFC] + t2.[U_PayTotal] end 待对账金额
                               ,isnull(t2.U_PayTotal,0) 已对账总额                             
                               ,Isnull(t2.LineNum,'') '收货/退货行号'
                               From ORPD t1 left Join RPD1 t2 On t1.DocEntry = t2.DocEntry
                                        left Join oslp t5 On t1.SlpCode=t5.SlpCode 
                               where t1.CardCode = '" & Replace(GlobalObject.sCardCode, "'", "''") & "' --and t1.DocStatus='O'
                                    And -case when t1.DocCur = (select MainCurncy  from OADM) then t2.[GTotal] + t2.[U_PayTotal]  
            else t2.[GTotalFC] + t2.[U_PayTotal] end < 0  and  " & Where

                        dtr = PublicFun.Get_DataRow(SSQL, GlobalObject.Connection, "")
                        ' The query first runs through Get_DataRow only to test for rows, then
                        ' runs again through the form data table that the grid is bound to.
                        If dtr.Length > 0 Then
                            oForm.Freeze(True)
                            oGrid = oForm.Items.Item("Grid").Specific
                            oForm.DataSources.DataTables.Item("DataTable")
                            oForm.DataSources.DataTables.Item(0).ExecuteQuery(SSQL)
                            oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")

                            ' CObj makes these late-bound property sets, which gives the
                            ' document-number columns link arrows to their documents.
                            CObj(oGrid.Columns.Item("收货单号")).LinkedObjectType = "20"
                            CObj(oGrid.Columns.Item("退货单号")).LinkedObjectType = "21"
                            oForm.Freeze(False)
                        Else
                            ' When nothing matches, the bound data table is cleared so old results
                            ' do not stay selectable for "Select".
                            GlobalObject.SboApplication.SetStatusBarMessage("当前无满足条件数据!", BoMessageTime.bmt_Short, False)
                            oGrid = oForm.Items.Item("Grid").Specific
                            oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            oGrid.DataTable.Clear()
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    ' Cleanup runs before the close so the mappings are still present.
                    ' Form_ModuleHas is keyed by the other form's UID, so that entry is removed
                    ' first, and then this form's own key.
                    If pVal.BeforeAction Then
                        If GlobalObject.Module_FormModuleHas.ContainsKey(pVal.FormUID) Then
                            GlobalObject.Form_ModuleHas.Remove(GlobalObject.Module_FormModuleHas(pVal.FormUID).ToString)
                            GlobalObject.Module_FormModuleHas.Remove(pVal.FormUID)
                        End If
                    End If
            End Select
        Catch ex As Exception
            ' Errors from either click branch surface here as an error status-bar message. A
            ' failure during the fill can leave this form already closed.
            GlobalObject.SboApplication.SetStatusBarMessage(ex.ToString, BoMessageTime.bmt_Medium, True)
        End Try
    End Sub
#End Region

End Class
End Namespace
