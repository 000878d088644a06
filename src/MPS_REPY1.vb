' Drives a selection dialog that lists outsourcing receipt documents and copies the lines of the
' chosen ones into the form that opened it. The DataLoad button builds a filtered header query,
' limited to the outsourcing type on the opener's header, and shows the result in the grid. The
' Select button reads the selected grid rows, queries their line details and writes them into the
' opener's line data source, header total and remark, then closes the dialog. The opener is found
' through Module_FormModuleHas, keyed by this dialog's UID. Closing the dialog removes that entry
' and the matching one in Form_ModuleHas.
Imports PublicClass.PublicFun
Imports PublicClass.LanguageName

Namespace MMS
Public Class MPS_REPY1 : Inherits BaseForm
    Public Shared WsType As String, TransType As String
    Public Sub New()

    End Sub
    ''' <summary>
    ''' Handles clicks on the Select and DataLoad buttons and the close of this dialog. Each branch
    ''' runs only after the action, except the close cleanup, which runs before it. Any exception
    ''' from any branch ends in the catch at the bottom and is shown in the status bar.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        oForm = SboApplication.Forms.Item(FormUID)
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    ' Select depends on DataLoad having filled the grid, because it reads the
                    ' 委外收货单 column that the DataLoad query produces.
                    If pVal.ItemUID = "Select" And pVal.BeforeAction = False Then
                        Dim oGrid As SAPbouiCOM.Grid, OutReDocList As String = "("
                        Dim oRows As SAPbouiCOM.SelectedRows
                        Dim oDataRow() As System.Data.DataRow, SqlStr As String
                        oGrid = oForm.Items.Item("Grid").Specific
                        oRows = oGrid.Rows.SelectedRows
                        Dim Count As Integer
                        If oRows.Count > 0 Then
                            For Count = 0 To oRows.Count - 1
                                ' Builds an SQL IN list from the selected rows in selection order,
                                ' mapping each grid row to its data table row first. For example,
                                ' selected documents 5 and 8 give "('5','8',", and the next line
                                ' closes it as "('5','8','')".
                                OutReDocList = OutReDocList & "'" & oGrid.DataTable.GetValue("委外收货单", oGrid.GetDataTableRowIndex(oRows.Item(Count, SAPbouiCOM.BoOrderType.ot_SelectionOrder))) & "',"
                            Next
                            ' The empty literal closes the list after the trailing comma, so the
                            ' IN clause stays valid however many rows were picked.
                            OutReDocList &= "'')"
                            ' Returns one row per receipt line of the chosen documents, with every
                            ' column defaulted by ISNULL. The Chinese aliases are the names the
                            ' loop below reads, so renaming an alias means changing that loop too.
                            ' The LEFT JOIN keeps lines with no matching T1 record. The inner join
                            ' to OITM drops lines whose item code is not in the item master.
                            SqlStr = " SELECT T0.DocEntry 委外收货单号,
         T0.LineId 委外收货行号, 
         ISNULL(T2.U_OutType,'')  委外类型, 
         CONVERT(varchar(12),ISNULL(T2.U_DocDueDate,''),112) 表头交货日期, 
         ISNULL(T0.U_SGDoc,'') 施工单, 
         ISNULL(T0.U_OutDoc,'') 委外发货单号, 
         ISNULL(T0.U_OutLine,'') 委外发货行号, 
         ISNULL(T0.U_DocType,'') 工单类型, 
         ISNULL(T0.U_SetWay ,'') 结算类型, 
         ISNULL(T0.U_PriceBefDi,0) 单价, 
         ISNULL(T0.U_PriceBefDi,0)*ISNULL(T0.U_GoodQty,0) 总计,--ISNULL(T0.U_LineTotal,0) 总计, 
         ISNULL(T0.U_WODoc,'') 生产订单, 
         ISNULL(T0.U_SalesDoc,'') 销售订单, 
         ISNULL(T0.U_SalesLine,'') 销售订单行, 
         ISNULL(T0.U_ItemCode,'') 物料代码, 
         ISNULL(T0.U_ItemName,'') 物料描述, 
         ISNULL(T0.U_Weight,0) 重量, 
         ISNULL(T0.U_Acreage,0) 表面积, 
         ISNULL(T0.U_BaseTime,0) 标准单件工时, 
         ISNULL(T0.U_AffiType,'') 表面处理方式, 
         ISNULL(T0.U_RTCode,'') 工艺代码, 
         ISNULL(T0.U_RTName,'') 工艺描述, 
         ISNULL(T0.U_OPCode,'') 工序代码, 
         ISNULL(T0.U_OPName,'') 工序描述, 
         ISNULL(T0.U_SQty ,0)加工数量, 
         ISNULL(T1.U_FeeQty,0) 已收货总数量, 
         ISNULL(T0.U_HInQty,0) 本单已收货数量, 
         ISNULL(T0.U_NInQty,0) 本次收货数量, 
         ISNULL(T0.U_HCkQty,0) 检验数量, 
         ISNULL(T0.U_GoodQty,0) 合格数量, 
         ISNULL(T0.U_CardCode,'') 供应商代码 , 
         ISNULL(T0.U_CardName,'') 供应商描述, 
         ISNULL(T2.U_CardCode,'') 主表供应商代码 , 
         ISNULL(T2.U_CardName,'') 主表供应商描述, 
         ISNULL(T0.U_NOutQty,0) 委外发出数量, 
         CONVERT(varchar(12),ISNULL(T0.U_DocDueDate,''),112) 计划交货日期, 
         CONVERT(varchar(12),ISNULL(T0.U_NowDueDate,''),112) 实际交货日期, 
         ISNULL(T0.U_Remark,'') 备注 
 FROM [@SJ_MMSOURE1] T0 LEFT JOIN [@SJ_MMSDSPH] T1 ON T0.U_SGDoc = T1.DocEntry 
                      JOIN [@SJ_MMSOURE] T2 ON T0.DocEntry = T2.DocEntry 
                      JOIN OITM T3 ON T0.U_ItemCode = T3.ItemCode 
 WHERE T0.DocEntry in " & OutReDocList & ""
                            oDataRow = Get_DataRow(SqlStr, Connection, "")
                            Dim MatrixForm As SAPbouiCOM.Form, oMatrix As SAPbouiCOM.Matrix
                            Dim RowCount As Integer, AllTotal As Double = 0
                            Dim dbds_CMLine, dbds_CM As SAPbouiCOM.DBDataSource
                            ' The dialog's UID maps to the UID of the opening form, whose matrix
                            ' Mat and data sources @SJ_MMSOUPY1 (lines) and @SJ_MMSOUPY (header)
                            ' receive the copied data.
                            MatrixForm = SboApplication.Forms.Item(Module_FormModuleHas(pVal.FormUID))
                            oMatrix = MatrixForm.Items.Item("Mat").Specific
                            RowCount = 0
                            dbds_CMLine = MatrixForm.DataSources.DBDataSources.Item("@SJ_MMSOUPY1")
                            dbds_CM = MatrixForm.DataSources.DBDataSources.Item("@SJ_MMSOUPY")
                            ' Existing lines in the opener are discarded, so each Select replaces
                            ' the lines rather than appending to them.
                            dbds_CMLine.Clear()
                            Try
                                If oDataRow.Length > 0 Then
                                    For RowCount = 0 To oDataRow.Length - 1
                                        ' Each new record is appended at the end of the cleared
                                        ' source, so Size - 1 in the following calls addresses the
                                        ' record just inserted, which is the same as RowCount.
                                        dbds_CMLine.InsertRecord(RowCount)
                                        dbds_CMLine.SetValue("U_OutReDoc", dbds_CMLine.Size - 1, oDataRow(RowCount).Item("委外收货单号"))
                                        dbds_CMLine.SetValue("U_OutReLine", dbds_CMLine.Size - 1, oDataRow(RowCount).Item("委外收货行号"))
                                        dbds_CMLine.SetValue("U_ItemCode", dbds_CMLine.Size - 1, oDataRow(RowCount).Item("物料代码"))
                                        dbds_CMLine.SetValue("U_ItemName", dbds_CMLine.Size - 1, oDataRow(RowCount).Item("物料描述"))
                                        dbds_CMLine.SetValue("U_OUFBQty", dbds_CMLine.Size - 1, oDataRow(RowCount).Item("本次收货数量"))
                                        dbds_CMLine.SetValue("U_CheckQty", dbds_CMLine.Size - 1, oDataRow(RowCount).Item("检验数量"))
                                        dbds_CMLine.SetValue("U_GoodQty", dbds_CMLine.Size - 1, oDataRow(RowCount).Item("合格数量")) '合格数量
                                        ' The failed quantity is the inspected quantity minus the
                                        ' good quantity. For example, 50 inspected and 47 good
                                        ' store 3.
                                        dbds_CMLine.SetValue("U_FaiQty", dbds_CMLine.Size - 1, oDataRow(RowCount).Item("检验数量") - oDataRow(RowCount).Item("合格数量"))
                                        dbds_CMLine.SetValue("U_SetWay", dbds_CMLine.Size - 1, oDataRow(RowCount).Item("结算类型"))
                                        dbds_CMLine.SetValue("U_Weight", dbds_CMLine.Size - 1, oDataRow(RowCount).Item("重量"))
                                        dbds_CMLine.SetValue("U_Acreage", dbds_CMLine.Size - 1, oDataRow(RowCount).Item("表面积"))
                                        dbds_CMLine.SetValue("U_BaseTime", dbds_CMLine.Size - 1, oDataRow(RowCount).Item("标准单件工时"))
                                        dbds_CMLine.SetValue("U_AffiType", dbds_CMLine.Size - 1, oDataRow(RowCount).Item("表面处理方式"))
                                        dbds_CMLine.SetValue("U_PriceBefDi", dbds_CMLine.Size - 1, oDataRow(RowCount).Item("单价"))
                                        dbds_CMLine.SetValue("U_LineTotal", dbds_CMLine.Size - 1, oDataRow(RowCount).Item("总计"))
                                        dbds_CMLine.SetValue("U_PlanTDate", dbds_CMLine.Size - 1, oDataRow(RowCount).Item("计划交货日期"))
                                        dbds_CMLine.SetValue("U_DueDate", dbds_CMLine.Size - 1, oDataRow(RowCount).Item("实际交货日期"))
                                        dbds_CMLine.SetValue("U_OutDoc", dbds_CMLine.Size - 1, oDataRow(RowCount).Item("委外发货单号"))
                                        dbds_CMLine.SetValue("U_OutQty", dbds_CMLine.Size - 1, oDataRow(RowCount).Item("委外发出数量"))
                                        dbds_CMLine.SetValue("U_CardCode", dbds_CMLine.Size - 1, oDataRow(RowCount).Item("供应商代码"))
                                        dbds_CMLine.SetValue("U_CardName", dbds_CMLine.Size - 1, oDataRow(RowCount).Item("供应商描述"))
                                        dbds_CMLine.SetValue("U_SalesDoc", dbds_CMLine.Size - 1, oDataRow(RowCount).Item("销售订单"))
                                        dbds_CMLine.SetValue("U_SalesLine", dbds_CMLine.Size - 1, oDataRow(RowCount).Item("销售订单行"))
                                        dbds_CMLine.SetValue("U_OWORNO", dbds_CMLine.Size - 1, oDataRow(RowCount).Item("生产订单"))
                                        dbds_CMLine.SetValue("U_SGDoc", dbds_CMLine.Size - 1, oDataRow(RowCount).Item("施工单"))
                                        ' The document total uses the good quantity times the
                                        ' price, the same as the line total.
                                        ' At price 2 and good quantity 47, the header and the
                                        ' line both get 94.
                                        AllTotal += CDbl(oDataRow(RowCount).Item("合格数量")) * CDbl(oDataRow(RowCount).Item("单价"))
                                    Next
                                    ' Numbers the visible order from 1, so three copied lines get
                                    ' 1, 2 and 3.
                                    For i As Integer = 0 To dbds_CMLine.Size - 1
                                        dbds_CMLine.SetValue("VisOrder", i, i + 1)
                                    Next
                                    ' Loaded only after every value is set, so the matrix shows
                                    ' the complete new lines.
                                    oMatrix.LoadFromDataSource()

                                    ' Record 0 is the opener's current header, which receives the
                                    ' sum built in the loop.
                                    dbds_CM.SetValue("U_DocToTal", 0, AllTotal) '总计
                                    dbds_CM.SetValue("U_Remark", 0, "基于 委外收货检验单.")

                                End If
                            Catch ex As Exception
                                ' Rethrows to the outer handler, which skips the Close below.
                                Throw
                            End Try
                            ' The dialog closes whether or not any row came back. An error in
                            ' the fill is shown by the outer handler and the dialog stays open.
                            oForm.Close()
                        ElseIf oRows.Count = 0 Then
                            ' With nothing selected, the dialog stays open and the opener is left
                            ' untouched.
                            SboApplication.SetStatusBarMessage("请选择数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        End If
                    ElseIf pVal.ItemUID = "DataLoad" And pVal.BeforeAction = False Then
                        Dim oGrid As SAPbouiCOM.Grid, SqlStr As String, Wherestr As String = ""
                        Dim oDataRow() As System.Data.DataRow
                        SqlStr = "" : Wherestr = ""
                        Dim OutReDoc As String, CardCode As String, DocDateF As String, DocDateT As String
                        ' Filter values are read as trimmed text from the dialog's fields. An
                        ' empty field adds no condition.
                        OutReDoc = Trim(oForm.Items.Item("OutReDoc").Specific.string)    '委外单号
                        CardCode = Trim(oForm.Items.Item("CardCode").Specific.string) '供应商代码
                        DocDateF = Trim(oForm.Items.Item("PlFFDate").Specific.String) '日期从 
                        DocDateT = Trim(oForm.Items.Item("PlFTDate").Specific.string)
                        Dim oForm1 As SAPbouiCOM.Form, dbds_CM As SAPbouiCOM.DBDataSource, OutType As String
                        oForm1 = SboApplication.Forms.Item(Module_FormModuleHas(pVal.FormUID))
                        dbds_CM = oForm1.DataSources.DBDataSources.Item("@SJ_MMSOUPY")
                        ' The outsourcing type comes from the opener's header, so only receipts of
                        ' that same type are listed.
                        OutType = Trim(dbds_CM.GetValue("U_OutType", 0))
                        If Not OutReDoc = "" Then
                            ' A document number equal to 0 adds no document filter.
                            If Not OutReDoc = 0 Then
                                Wherestr = Wherestr & " and  ISNULL(T0.DocEntry,'') = '" & Replace(OutReDoc, "'", "''") & "'  "
                            End If
                        End If
                        If Not CardCode = "" Then
                            Wherestr = Wherestr & " and  ISNULL(T0.U_CardCode,'') = '" & Replace(CardCode, "'", "''") & "'  "
                        End If
                        ' Only a from date gives a lower bound, only a to date gives an upper
                        ' bound, and both give a range. Each typed date is parsed and written as
                        ' eight digits (year, month, day) to match CONVERT style 112 of U_DocDate.
                        If Not DocDateF = "" AndAlso DocDateT = "" Then
                            Wherestr = Wherestr & " and  CONVERT(varchar(12),T0.U_DocDate,112) >= " & CType(oForm.Items.Item("PlFFDate").Specific.String, DateTime).ToString("yyyyMMdd") & " "
                        ElseIf DocDateF = "" AndAlso Not DocDateT = "" Then
                            Wherestr = Wherestr & " and  CONVERT(varchar(12),T0.U_DocDate,112) <= " & CType(oForm.Items.Item("PlFTDate").Specific.String, DateTime).ToString("yyyyMMdd") & " "
                        ElseIf Not DocDateF = "" AndAlso Not DocDateT = "" Then
                            Wherestr = Wherestr & " and  CONVERT(varchar(12),T0.U_DocDate,112) >= " & CType(oForm.Items.Item("PlFFDate").Specific.string, DateTime).ToString("yyyyMMdd") & " and " & "  CONVERT(varchar(12),U_DocDate,112) <= " & CType(oForm.Items.Item("PlFTDate").Specific.string, DateTime).ToString("yyyyMMdd") & ""
                        End If
                        ' DISTINCT is needed because the join to the line table yields one row per
                        ' line. The list keeps headers whose U_Status is 'Y' and whose U_PurQuote
                        ' is not 'Y', and it shows type codes A and B as text.
                        SqlStr = " SELECT Distinct T0.DocNum 委外收货单长编号,T0.DocEntry 委外收货单, 
       CASE T0.U_OutType WHEN 'A' THEN '正常订单' WHEN 'B' THEN '委外返修' ELSE '' END 委外类型, 
       T0.U_DocDate 委外日期 ,T0.U_CardCode 供应商代码 ,T0.U_CardName 供应商名称
 FROM [@SJ_MMSOURE] T0 JOIN [@SJ_MMSOURE1] T1 ON T0.DocEntry = T1.DocEntry 
 WHERE ISNULL(T0.U_Status,'') = 'Y' AND ISNULL(T0.U_PurQuote,'') <> 'Y' " & " and ISNULL(T0.U_OutType,'') = '" & Replace(OutType, "'", "''") & "'" & Wherestr & "" & ""
                        Dim oDataTable As SAPbouiCOM.DataTable
                        ' This fetch only decides whether any rows exist. The grid itself is
                        ' filled by rerunning the same SQL through the form's data table.
                        oDataRow = Get_DataRow(SqlStr, Connection, "")
                        If oDataRow.Length > 0 Then
                            ' Freezing stops the form redrawing while the table is refilled and
                            ' every column is made sortable.
                            oForm.Freeze(True)
                            oGrid = oForm.Items.Item("Grid").Specific
                            oDataTable = oForm.DataSources.DataTables.Item("DataTable")
                            oForm.DataSources.DataTables.Item(0).ExecuteQuery(SqlStr)
                            oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            For i As Integer = 0 To oGrid.Columns.Count - 1
                                oGrid.Columns.Item(i).TitleObject.Sortable = True
                            Next
                            oForm.Freeze(False)
                        Else
                            '未找到处理数据
                            SboApplication.SetStatusBarMessage("未找到数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            ' On an empty result the grid is cleared, so rows from an earlier
                            ' search do not stay selectable.
                            oGrid = oForm.Items.Item("Grid").Specific
                            oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            oGrid.DataTable.Clear()
                        End If

                    End If
                ' Runs for every close, including the Close that Select issues. The key check
                ' makes a close without a mapping entry do nothing.
                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    If pVal.BeforeAction Then
                        If Module_FormModuleHas.ContainsKey(pVal.FormUID) Then
                            ' The opener's entry in Form_ModuleHas is removed first, because its
                            ' key is read from the entry in Module_FormModuleHas that is removed
                            ' next.
                            Form_ModuleHas.Remove(Module_FormModuleHas(pVal.FormUID).ToString)
                            Module_FormModuleHas.Remove(pVal.FormUID)
                        End If
                    End If
            End Select
        Catch ex As Exception
            ' BubbleEvent is never changed, so the client's own handling of the event always
            ' continues after an error.
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try

    End Sub
    ''' <summary>
    ''' Menu events reach this form but have no effect.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

    End Sub
End Class
End Namespace
