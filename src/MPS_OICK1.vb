' Shows a chooser of outsourcing receipt documents and copies the lines of the ones picked into
' the matrix of the form that opened it. The opening form is found each time through
' Module_FormModuleHas, keyed by this chooser's form UID. Its header supplies the outsourcing type
' that limits the list. The DataLoad click fills the grid from the header and line tables using
' the filter fields. The Select click pulls every line of the selected documents into that form's
' line data source and then closes the chooser. Closing removes the shared mapping entries that
' tie the two forms together.
Imports PublicClass.PublicFun

Namespace MMS
Public Class MPS_OICK1
    Inherits BaseForm


    Public Shared WsType, TransType As String


    Public Sub New()

    End Sub

    ''' <summary>
    ''' Reacts only after the action for the Select and DataLoad clicks, and only before the action
    ''' for form close. Any exception escaping the branches is shown on the status bar by the outer
    ''' handler.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim i, j As Integer
        Dim objForm As SAPbouiCOM.Form
        objForm = SboApplication.Forms.Item(FormUID)
        Try

            If (pVal.EventType = SAPbouiCOM.BoEventTypes.et_CLICK) Then
                '选择
                If pVal.ItemUID = "Select" And pVal.BeforeAction = False Then
                    Dim oGrid As SAPbouiCOM.Grid
                    Dim oSelectedRows As SAPbouiCOM.SelectedRows
                    Dim DT_SQL As DataRow()
                    Dim SQL_Body As String
                    Dim pi As Integer
                    ' Collects the selected receipt numbers into a SQL IN list.
                    Dim DocEntry As String = "("
                    oGrid = objForm.Items.Item("Grid").Specific
                    oSelectedRows = oGrid.Rows.SelectedRows()

                    If oSelectedRows.Count > 0 Then
                        For i = 0 To oSelectedRows.Count - 1
                            ' Rows are read in selection order and mapped through
                            ' GetDataTableRowIndex, because the grid columns can be sorted by the
                            ' user. For example, two rows holding 12 and 15 give "('12','15',"
                            ' here, and the next line closes it as "('12','15','')". The closing
                            ' empty entry takes up the trailing comma.
                            DocEntry = DocEntry & "'" & CStr(oGrid.DataTable.GetValue("委外收货单", (oGrid.GetDataTableRowIndex(oSelectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder))))) & "',"
                        Next
                        DocEntry &= "'')"
                        ' Returns every line of the selected documents. The inner join requires a
                        ' header row, while the other joins may miss and fall back to ISNULL
                        ' defaults. The warehouse comes from the production order linked through
                        ' the construction document. Dates use style 112, which gives yyyyMMdd
                        ' text.
                        SQL_Body = " SELECT T0.DocEntry 委外收货单号,
         T0.LineId 委外收货行号, 
         ISNULL(T2.U_OutType,'')  委外类型, 
         CONVERT(varchar(12),ISNULL(T2.U_DocDueDate,''),112) 表头交货日期, 
         ISNULL(T0.U_SGDoc,'') 施工单, 
         ISNULL(T0.U_OutDoc,'') 委外发货单号, 
         ISNULL(T0.U_OutLine,'') 委外发货行号, 
         ISNULL(T0.U_DocType,'') 工单类型, 
         ISNULL(T0.U_SetWay ,'') 结算类型, 
         ISNULL(T0.U_PriceBefDi,0) 单价, 
         ISNULL(T0.U_LineTotal,0) 总计, 
         ISNULL(T0.U_WODoc,'') 生产订单, 
         ISNULL(T4.Warehouse,'') 仓库, 
         ISNULL(T0.U_SalesDoc,'') 销售订单, 
         ISNULL(T0.U_SalesLine,'') 销售订单行, 
         ISNULL(T0.U_ItemCode,'') 物料代码, 
         ISNULL(T0.U_ItemName,'') 物料描述, 
         ISNULL(T3.U_Weight,0) 重量, 
         ISNULL(T3.U_Acreage,0) 表面积, 
         ISNULL(T0.U_RTCode,'') 工艺代码, 
         ISNULL(T0.U_RTName,'') 工艺描述, 
         ISNULL(T0.U_OPCode,'') 工序代码, 
         ISNULL(T0.U_OPName,'') 工序描述, 
         ISNULL(T0.U_SQty ,0) 加工数量, 
         ISNULL(T1.U_FeeQty,0) 已收货总数量, 
         ISNULL(T0.U_HInQty,0) 本单已收货数量, 
         ISNULL(T0.U_NInQty,0) 本次收货数量, 
         ISNULL(T0.U_CardCode,'') 供应商代码 , 
         ISNULL(T0.U_CardName,'') 供应商描述, 
         ISNULL(T2.U_CardCode,'') 主表供应商代码 , 
         ISNULL(T2.U_CardName,'') 主表供应商描述, 
         ISNULL(T0.U_NOutQty,0) 委外发出数量, 
         CONVERT(varchar(12),ISNULL(T0.U_DocDueDate,''),112) 计划交货日期, 
         CONVERT(varchar(12),ISNULL(T0.U_NowDueDate,''),112) 实际交货日期, 
         ISNULL(T0.U_Remark,'') 备注 
 FROM [@SJ_MMSOURE1] T0 
   LEFT JOIN [@SJ_MMSDSPH] T1 ON T0.U_SGDoc = T1.DocEntry 
   inner JOIN [@SJ_MMSOURE] T2 ON T0.DocEntry = T2.DocEntry 
   left JOIN OITM T3 ON T0.U_ItemCode = T3.ItemCode 
   LEFT JOIN OWOR T4 ON T4.docentry = T1.U_WODoc 
 WHERE T0.DocEntry in " & DocEntry & ""

                        DT_SQL = Get_DataRow(SQL_Body, Connection, "")

                        Dim Form_Oper As SAPbouiCOM.Form

                        ' The target form is the one recorded for this chooser's UID, not the
                        ' chooser itself.
                        Form_Oper = SboApplication.Forms.Item(Module_FormModuleHas(pVal.FormUID))


                        Dim oMat_ICK1 As SAPbouiCOM.Matrix
                        oMat_ICK1 = Form_Oper.Items.Item("Mat").Specific
                        j = 0
                        Dim ODS_ICK1 As SAPbouiCOM.DBDataSource
                        Dim ODS_MMSOICK As SAPbouiCOM.DBDataSource
                        ODS_ICK1 = Form_Oper.DataSources.DBDataSources.Item("@SJ_MMSOICK1")
                        ODS_MMSOICK = Form_Oper.DataSources.DBDataSources.Item("@SJ_MMSOICK")
                        Try

                            If DT_SQL.Length > 0 Then
                                For j = 0 To DT_SQL.Length - 1
                                    ' A last record whose U_OutReDoc is empty is filled in place
                                    ' instead of adding a new one. For example, with one blank row
                                    ' (Size 1), the first result fills index 0 and the second
                                    ' inserts index 1. Every SetValue below writes to Size - 1, so
                                    ' this step decides which row each result lands in.
                                    If ODS_ICK1.Size = 0 OrElse (ODS_ICK1.Size > 0 AndAlso ODS_ICK1.GetValue("U_OutReDoc", ODS_ICK1.Size - 1) <> "") Then
                                        ODS_ICK1.InsertRecord(ODS_ICK1.Size)
                                    End If
                                    ODS_ICK1.SetValue("U_OutReDoc", ODS_ICK1.Size - 1, CStr(DT_SQL(j)("委外收货单号")))
                                    ODS_ICK1.SetValue("U_OutReLine", ODS_ICK1.Size - 1, CStr(DT_SQL(j)("委外收货行号")))
                                    ODS_ICK1.SetValue("U_ItemCode", ODS_ICK1.Size - 1, CStr(DT_SQL(j)("物料代码")))
                                    ODS_ICK1.SetValue("U_ItemName", ODS_ICK1.Size - 1, CStr(DT_SQL(j)("物料描述")))
                                    ' The same current receipt quantity seeds U_OUFBQty,
                                    ' U_CheckQty and U_GoodQty.
                                    ODS_ICK1.SetValue("U_OUFBQty", ODS_ICK1.Size - 1, CStr(DT_SQL(j)("本次收货数量")))
                                    ODS_ICK1.SetValue("U_CheckQty", ODS_ICK1.Size - 1, CStr(DT_SQL(j)("本次收货数量")))
                                    ODS_ICK1.SetValue("U_GoodQty", ODS_ICK1.Size - 1, CStr(DT_SQL(j)("本次收货数量")))
                                    ODS_ICK1.SetValue("U_PlanTDate", ODS_ICK1.Size - 1, CStr(DT_SQL(j)("计划交货日期")))
                                    ODS_ICK1.SetValue("U_DueDate", ODS_ICK1.Size - 1, CStr(DT_SQL(j)("实际交货日期")))
                                    ODS_ICK1.SetValue("U_OutDoc", ODS_ICK1.Size - 1, CStr(DT_SQL(j)("委外发货单号")))
                                    ODS_ICK1.SetValue("U_OutQty", ODS_ICK1.Size - 1, CStr(DT_SQL(j)("委外发出数量")))
                                    ODS_ICK1.SetValue("U_CardCode", ODS_ICK1.Size - 1, CStr(DT_SQL(j)("供应商代码")))
                                    ODS_ICK1.SetValue("U_CardName", ODS_ICK1.Size - 1, CStr(DT_SQL(j)("供应商描述")))
                                    ODS_ICK1.SetValue("U_SalesDoc", ODS_ICK1.Size - 1, CStr(DT_SQL(j)("销售订单")))
                                    ODS_ICK1.SetValue("U_SalesLine", ODS_ICK1.Size - 1, CStr(DT_SQL(j)("销售订单行")))
                                    ODS_ICK1.SetValue("U_OWORNO", ODS_ICK1.Size - 1, CStr(DT_SQL(j)("生产订单")))
                                    ODS_ICK1.SetValue("U_SGDoc", ODS_ICK1.Size - 1, CStr(DT_SQL(j)("施工单")))
                                    ODS_ICK1.SetValue("U_WhsCode", ODS_ICK1.Size - 1, CStr(DT_SQL(j)("仓库")))


                                Next
                                ' Renumbers VisOrder from 1 across all records, including rows
                                ' that were already there.
                                For pi = 0 To ODS_ICK1.Size - 1
                                    ODS_ICK1.SetValue("VisOrder", pi, CStr(pi + 1))
                                Next
                                ' Pushes the data source into the matrix. This must follow all
                                ' SetValue calls, or the matrix keeps showing the old rows.
                                oMat_ICK1.LoadFromDataSource()
                                ' Header record 0 gets a fixed remark.
                                ODS_MMSOICK.SetValue("U_Remark", 0, "基于 委外收货单.")

                            End If
                        Catch ex As Exception

                        End Try

                        ' The chooser closes after a selection whether or not the query returned
                        ' lines.
                        objForm.Close()
                    ElseIf oSelectedRows.Count = 0 Then
                        ' With nothing selected, the chooser stays open.
                        SboApplication.SetStatusBarMessage("请选择数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                    End If

                ElseIf pVal.ItemUID = "DataLoad" And pVal.BeforeAction = False Then


                    Dim sSQL_1, SQL_Str As String
                    SQL_Str = ""
                    Dim oGrid As SAPbouiCOM.Grid
                    Dim oDS_0 As SAPbouiCOM.DataTable

                    Dim DT_SQL As DataRow()
                    Dim OutType As String

                    Dim OutReDoc, CardCode, PlFFDate, PlFTDate As String
                    OutReDoc = Trim(objForm.Items.Item("OutReDoc").Specific.string)
                    CardCode = Trim(objForm.Items.Item("CardCode").Specific.string)
                    PlFFDate = Trim(objForm.Items.Item("PlFFDate").Specific.String)
                    PlFTDate = Trim(objForm.Items.Item("PlFTDate").Specific.string)

                    SQL_Str = ""
                    Dim Form_Receipt As SAPbouiCOM.Form
                    Form_Receipt = SboApplication.Forms.Item(Module_FormModuleHas(pVal.FormUID))
                    Dim ODS_OICK As SAPbouiCOM.DBDataSource
                    ODS_OICK = Form_Receipt.DataSources.DBDataSources.Item("@SJ_MMSOICK")
                    ' The list is limited to the outsourcing type already set on the target form's
                    ' header.
                    OutType = Trim(ODS_OICK.GetValue("U_OutType", 0))
                    ' Treats an empty entry or zero as no document filter. OrElse stops the
                    ' numeric comparison for empty text.
                    If Not (OutReDoc = "" OrElse OutReDoc = 0) Then
                        ' Embedded single quotes are doubled before being placed in the literal.
                        SQL_Str = SQL_Str & " and  T0.DocEntry = '" & Replace(OutReDoc, "'", "''") & "'  "
                    End If

                    If Not (CardCode = "") Then
                        SQL_Str = SQL_Str & " and  T0.U_CardCode = '" & Replace(CardCode, "'", "''") & "'  "
                    End If

                    ' Three cases: only a from date, only a to date, or both. Each date is parsed
                    ' with CDate and appended as an unquoted yyyyMMdd number. In that form,
                    ' ordering matches calendar ordering when compared against the style-112 text
                    ' of U_DocDate.
                    If Not (PlFFDate = "") AndAlso (PlFTDate = "") Then
                        SQL_Str = SQL_Str & " and  CONVERT(varchar(12),T0.U_DocDate,112) >= " & CDate(objForm.Items.Item("PlFFDate").Specific.String).ToString("yyyyMMdd") & " "
                    ElseIf (PlFFDate = "") AndAlso Not (PlFTDate = "") Then
                        SQL_Str = SQL_Str & " and  CONVERT(varchar(12),T0.U_DocDate,112) <= " & CDate(objForm.Items.Item("PlFTDate").Specific.string).ToString("yyyyMMdd") & " "
                    ElseIf Not (PlFFDate = "") AndAlso Not (PlFTDate = "") Then
                        ' Both bounds are inclusive.
                        SQL_Str = SQL_Str & " and  CONVERT(varchar(12),T0.U_DocDate,112) >= " & CDate(objForm.Items.Item("PlFFDate").Specific.string).ToString("yyyyMMdd") & " and   CONVERT(varchar(12),U_DocDate,112) <= " & CDate(objForm.Items.Item("PlFTDate").Specific.string).ToString("yyyyMMdd") & ""
                    End If


                    sSQL_1 = ""
                    ' Lists headers whose status is P, with a missing status counted as P, and
                    ' with at least one line where U_NInQty exceeds U_HCkQty. Distinct is needed
                    ' because the line join repeats a header once per qualifying line. The CASE
                    ' turns type A or B into a display label, and any other value into empty text.
                    sSQL_1 = " SELECT Distinct T0.DocNum 委外收货单长编号,T0.DocEntry 委外收货单, 
       CASE T0.U_OutType WHEN 'A' THEN '正常订单' WHEN 'B' THEN '委外返修' ELSE '' END 委外类型, 
       T0.U_DocDate 委外日期 ,T0.U_CardCode 供应商代码 ,T0.U_CardName 供应商名称
 FROM [@SJ_MMSOURE] T0 JOIN [@SJ_MMSOURE1] T1 ON T0.DocEntry = T1.DocEntry 
 WHERE ISNULL(T0.U_Status,'P') = 'P' and ISNULL(T1.U_NInQty,0) - ISNULL(T1.U_HCkQty,0) > 0 and T0.U_OutType = '" & Replace(OutType, "'", "''") & "'" & SQL_Str

                    ' This run only tests for rows. The grid is filled by running the same text
                    ' again through ExecuteQuery below.
                    DT_SQL = Get_DataRow(sSQL_1, Connection, "")


                    If DT_SQL.Length > 0 Then


                        ' Freezing prevents redraws while the grid is rebound. It is released
                        ' after the columns are set.
                        objForm.Freeze(True)
                        oGrid = objForm.Items.Item("Grid").Specific
                        oDS_0 = objForm.DataSources.DataTables.Item("DataTable")
                        objForm.DataSources.DataTables.Item(0).ExecuteQuery(sSQL_1)
                        oGrid.DataTable = objForm.DataSources.DataTables.Item("DataTable")
                        ' Sortable columns are why the Select branch maps grid rows through
                        ' GetDataTableRowIndex.
                        For j = 0 To oGrid.Columns.Count - 1
                            oGrid.Columns.Item(j).TitleObject.Sortable = True
                        Next
                        objForm.Freeze(False)

                    Else

                        ' With no results, the grid is cleared so rows from an earlier load do not
                        ' stay selectable.
                        SboApplication.SetStatusBarMessage("当前无待检验委外单据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        oGrid = objForm.Items.Item("Grid").Specific
                        oGrid.DataTable = objForm.DataSources.DataTables.Item("DataTable")
                        oGrid.DataTable.Clear()
                    End If
                End If
            ElseIf pVal.EventType = SAPbouiCOM.BoEventTypes.et_FORM_CLOSE Then
                ' Removes both registry entries before the chooser goes away. The target form's
                ' key must be read from Module_FormModuleHas before that entry is removed.
                If pVal.BeforeAction = True Then
                    If Module_FormModuleHas.ContainsKey(pVal.FormUID) Then
                        Form_ModuleHas.Remove(Module_FormModuleHas(pVal.FormUID).ToString())
                        Module_FormModuleHas.Remove(pVal.FormUID)
                    End If
                End If
            End If
        Catch ex As Exception
            ' Shows the full exception text as an error.
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)


        End Try
    End Sub
    ''' <summary>
    ''' Menu events need no handling here.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

    End Sub


End Class
End Namespace
