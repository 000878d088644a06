' Implements a selection dialog that copies lines from outsourcing receipt documents into a parent
' form's line table. The parent form is found through GlobalObject.Module_FormModuleHas, keyed by
' this dialog's UID. Clicking DataLoad fills the grid with receipt lines for the parent header's
' supplier, narrowed by the document-number, date and ViewAll filters. Clicking Select reads the
' grid's selected rows, queries their details, and appends them to the parent's @SJ_MMSOUDE1
' records. It then recomputes the line order and the header total and closes the dialog. DataLoad
' must run before Select, because Select only reads what DataLoad put in the grid.
Imports SAPbouiCOM

Namespace MMS
Public Class MPS_OUDE2
    Inherits BaseForm


    Public Shared WsType As String
    Public Shared TransType As String
    ''' <summary>
    ''' Acts only on after-action clicks of Select and DataLoad and on the before-action form close.
    ''' Any exception not caught inside a branch ends up in the outer Catch and is shown in the
    ''' status bar.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        ' oForm is this selection dialog; the form being filled is looked up separately as
        ' oForm_Jz.
        oForm = SboApplication.Forms.Item(FormUID)
        Try
            Select Case pVal.EventType
                Case BoEventTypes.et_CLICK
                    Dim oGrid As SAPbouiCOM.Grid
                    If pVal.ItemUID = "Select" And pVal.BeforeAction = False Then
                        Dim j, k As Integer
                        Dim sql_Line As String = "("
                        Dim oForm_Jz As SAPbouiCOM.Form
                        Dim oMatrix_Jz As SAPbouiCOM.Matrix
                        Dim oDBDataSource_Jz1, oDBDataSource_Jz2 As SAPbouiCOM.DBDataSource
                        Dim sql, CardCode As String
                        ' If this dialog has no entry in the mapping, Item throws and the outer
                        ' Catch reports it.
                        oForm_Jz = SboApplication.Forms.Item(GlobalObject.Module_FormModuleHas.Item(pVal.FormUID))
                        oMatrix_Jz = oForm_Jz.Items.Item("Mat").Specific
                        oDBDataSource_Jz1 = oForm_Jz.DataSources.DBDataSources.Item("@SJ_MMSOUDE1")
                        oDBDataSource_Jz2 = oForm_Jz.DataSources.DBDataSources.Item("@SJ_MMSOUDE")
                        CardCode = Trim(oDBDataSource_Jz2.GetValue("U_CardCode", 0))
                        oGrid = oForm.Items.Item("Grid").Specific
                        Dim oSelectRows As SAPbouiCOM.SelectedRows
                        oSelectRows = oGrid.Rows.SelectedRows
                        If oSelectRows.Count > 0 Then
                            For k = 0 To oSelectRows.Count - 1
                                sql_Line = sql_Line & "'" & CStr(oGrid.DataTable.GetValue("委外收货单号", oGrid.GetDataTableRowIndex(oSelectRows.Item(k, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))).Replace("'", "''") & "*" & CStr(oGrid.DataTable.GetValue("委外收货单行号", oGrid.GetDataTableRowIndex(oSelectRows.Item(k, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))).Replace("'", "''") & "',"
                            Next

                            ' The closing '' makes the trailing comma valid SQL and matches no
                            ' key, so the list becomes ('12*3','15*1','').
                            sql_Line = sql_Line & "'')"

                            ' The WHERE clause rebuilds the same DocEntry*LineId key per receipt
                            ' line. T4 pulls price, settlement, weight and account data from the
                            ' outsourcing line that the receipt line points to via
                            ' U_OutDoc/U_OutLine, defaulting to 0 or '' when absent. The reject
                            ' quantity is checked minus good minus returned, floored at zero:
                            ' 10-7-1 gives 2, while 10-9-2 gives -1 and so 0.
                            sql = "SELECT DISTINCT T0.DocEntry 委外收货单号, 
        T0.LineId 委外收货行号,  
        ISNULL(T4.U_PriceBefDi,0) 单价,  
        ISNULL(T4.U_SetWay,'') 结算方式,  
        ISNULL(T4.U_Weight,0) 重量,  
        ISNULL(T4.U_Acreage,0) 表面积,  
        ISNULL(T4.U_BaseTime,0) 标准单件工时,  
        ISNULL(T4.U_AffiType,'') 表面处理方式,  
        ISNULL(T4.U_CtlAccount,'') 科目,  
        ISNULL(T4.U_CostType,'') 费用类型,  
        ISNULL(T0.U_SGDoc,'') 施工单,  
        ISNULL(T1.U_DocType,'') 工单类型,  
        ISNULL(T0.U_WODoc,'') 生产订单,  
        ISNULL(T0.U_SalesDoc,'') 销售订单,  
        ISNULL(T0.U_SalesLine,'') 销售订单行,  
        ISNULL(T0.U_ItemCode,'') 物料代码,  
        ISNULL(T0.U_ItemName,'') 物料描述,  
        ISNULL(T0.U_RTCode,'') 工艺代码,  
        ISNULL(T0.U_RTName,'') 工艺描述,  
        ISNULL(T0.U_OPCode,'') 工序代码,  
        ISNULL(T0.U_OPName,'') 工序描述,  
        ISNULL(T0.U_SQty ,0)加工数量,  
        ISNULL(T0.U_NInQty,0) 本单收货数量,  
        ISNULL(T0.U_GoodQty,0) 合格数量,  
       CASE  WHEN ISNULL(T0.U_HCkQty,0) - ISNULL(T0.U_GoodQty,0)-ISNULL(U_NBackQty,0) <= 0 THEN 0 ELSE ISNULL(T0.U_HCkQty,0) - ISNULL(T0.U_GoodQty,0) - ISNULL(U_NBackQty,0) END 不合格数量,  
        ISNULL(T0.U_CardCode,'') 供应商代码 ,  
        ISNULL(T0.U_CardName,'') 供应商描述  
 FROM [@SJ_MMSOURE1]  T0 LEFT JOIN [@SJ_MMSDSPH] T1 ON T0.U_SGDoc = T1.DocEntry  
                        JOIN [@SJ_MMSOURE] T3 ON T0.DocEntry = T3.DocEntry 
                        LEFT JOIN [@SJ_MMSOUDE1] T4 ON T0.U_OutDoc = T4.DocEntry AND T0.U_OutLine = T4.LineId  
 WHERE (CAST(T0.DocEntry AS Nvarchar(30))  + '*' + CAST(T0.lineID AS Nvarchar(30))) in " & sql_Line & ""

                            Dim oDataRow() As DataRow
                            oDataRow = PublicClass.PublicFun.Get_DataRow(sql, Connection, "")
                            k = 0
                            Try
                                ' With no matching rows, the parent is left untouched, but the
                                ' dialog still closes below.
                                If oDataRow.Length > 0 Then
                                    With oDBDataSource_Jz1
                                        For k = 0 To oDataRow.Length - 1
                                            ' A trailing record whose U_OutReDoc is blank (such as
                                            ' a matrix's empty entry line) is overwritten instead
                                            ' of appended after, so it is not left as a blank
                                            ' line. Otherwise a new record is appended.
                                            If .Size = 0 Then
                                                .InsertRecord(.Size)
                                            ElseIf .Size > 0 Then
                                                If .GetValue("U_OutReDoc", .Size - 1) <> "" Then
                                                    .InsertRecord(.Size)
                                                End If
                                            End If
                                            ' Every SetValue targets Size - 1, the record just
                                            ' inserted or reused.
                                            .SetValue("U_OutReDoc", .Size - 1, oDataRow(k).Item("委外收货单号"))
                                            .SetValue("U_OutReLine", .Size - 1, oDataRow(k).Item("委外收货行号"))
                                            .SetValue("U_SGDoc", .Size - 1, oDataRow(k).Item("施工单"))
                                            .SetValue("U_CtlAccount", .Size - 1, oDataRow(k).Item("科目"))
                                            .SetValue("U_CostType", .Size - 1, oDataRow(k).Item("费用类型"))
                                            .SetValue("U_DocType", .Size - 1, oDataRow(k).Item("工单类型"))
                                            .SetValue("U_WODoc", .Size - 1, oDataRow(k).Item("生产订单"))
                                            .SetValue("U_SalesDoc", .Size - 1, oDataRow(k).Item("销售订单"))
                                            .SetValue("U_SalesLine", .Size - 1, oDataRow(k).Item("销售订单行"))
                                            .SetValue("U_ItemCode", .Size - 1, oDataRow(k).Item("物料代码"))
                                            .SetValue("U_ItemName", .Size - 1, oDataRow(k).Item("物料描述"))
                                            .SetValue("U_RTCode", .Size - 1, oDataRow(k).Item("工艺代码"))
                                            .SetValue("U_RTName", .Size - 1, oDataRow(k).Item("工艺描述"))
                                            .SetValue("U_OPCode", .Size - 1, oDataRow(k).Item("工序代码"))
                                            .SetValue("U_OPName", .Size - 1, oDataRow(k).Item("工序描述"))
                                            .SetValue("U_SQty", .Size - 1, oDataRow(k).Item("加工数量"))
                                            .SetValue("U_RInQty", .Size - 1, oDataRow(k).Item("本单收货数量"))
                                            .SetValue("U_NOutQty", .Size - 1, oDataRow(k).Item("不合格数量"))
                                            .SetValue("U_CardCode", .Size - 1, oDataRow(k).Item("供应商代码"))
                                            .SetValue("U_CardName", .Size - 1, oDataRow(k).Item("供应商描述"))
                                            .SetValue("U_PriceBefDi", .Size - 1, oDataRow(k).Item("单价"))
                                            .SetValue("U_SetWay", .Size - 1, oDataRow(k).Item("结算方式"))
                                            .SetValue("U_Weight", .Size - 1, oDataRow(k).Item("重量"))
                                            .SetValue("U_Acreage", .Size - 1, oDataRow(k).Item("表面积"))
                                            .SetValue("U_BaseTime", .Size - 1, oDataRow(k).Item("标准单件工时"))
                                            .SetValue("U_AffiType", .Size - 1, oDataRow(k).Item("表面处理方式"))

                                            ' The line total is reject quantity times unit price,
                                            ' for example 2 × 15.5 = 31.
                                            .SetValue("U_LineTotal", .Size - 1, oDataRow(k).Item("不合格数量") * oDataRow(k).Item("单价"))
                                        Next
                                    End With
                                    ' The document total is summed over every record that survives
                                    ' the cleanup below, including lines that existed before this
                                    ' selection.
                                    Dim dbRowTotal As Double = 0
                                    Dim z As Integer = 0
                                    If oDBDataSource_Jz1.Size > 1 Then
                                        While z < oDBDataSource_Jz1.Size
                                            ' RemoveRecord shifts the later records down, so z
                                            ' only advances when a record is kept. Every record
                                            ' except the last is removed if U_SGDoc and U_OutReDoc
                                            ' are both blank. The last one is always kept and counted.
                                            If z <> oDBDataSource_Jz1.Size - 1 AndAlso Trim(oDBDataSource_Jz1.GetValue("U_SGDoc", z)) = "" AndAlso Trim(oDBDataSource_Jz1.GetValue("U_OutReDoc", z)) = "" Then
                                                oDBDataSource_Jz1.RemoveRecord(z)
                                            Else
                                                ' VisOrder is rewritten as 1, 2, 3… over the kept
                                                ' records. Records [blank, A, B] end as [A=1, B=2].
                                                oDBDataSource_Jz1.SetValue("VisOrder", z, z + 1)
                                                dbRowTotal = dbRowTotal + CDbl(oDBDataSource_Jz1.GetValue("U_LineTotal", z))
                                                z = z + 1
                                            End If
                                        End While
                                    ElseIf oDBDataSource_Jz1.Size = 1 Then
                                        ' With a single record, no cleanup is done, even if it is
                                        ' blank.
                                        oDBDataSource_Jz1.SetValue("VisOrder", 0, 1)
                                        dbRowTotal = dbRowTotal + CDbl(oDBDataSource_Jz1.GetValue("U_LineTotal", 0))
                                    End If
                                    ' The parent matrix is reloaded from the data source so that
                                    ' the inserted and removed records appear.
                                    oMatrix_Jz.LoadFromDataSource()
                                    oDBDataSource_Jz2.SetValue("U_DocTotal", 0, dbRowTotal)
                                    ' Type B marks the document as a repair type; the DataLoad
                                    ' query lists only receipts whose type is A or null.
                                    oDBDataSource_Jz2.SetValue("U_OutType", 0, "B")
                                    ' The remark names only the first returned receipt, even when
                                    ' lines from several receipts were selected.
                                    oDBDataSource_Jz2.SetValue("U_Remark", 0, "基于 委外收货 " & Trim(oDataRow(0).Item("委外收货单号")) & ".")
                                End If
                            Catch ex As Exception
                                ' Errors during the copy are reported here so that the close below
                                ' still runs.
                                SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                            End Try

                            ' The picker closes whether or not the copy above raised an error;
                            ' such an error is shown in the status bar.
                            oForm.Close()

                        ElseIf oSelectRows.Count = 0 Then
                            ' With nothing selected, the dialog stays open so the user can pick
                            ' rows.
                            SboApplication.SetStatusBarMessage("请选择数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            Exit Sub
                        End If

                    ElseIf pVal.ItemUID = "DataLoad" And pVal.BeforeAction = False Then
                        Dim sql, sql2 As String
                        sql = ""
                        sql2 = ""
                        Dim oForm_Jz As SAPbouiCOM.Form
                        Dim oDBDataSource_Jz1, oDBDataSource_Jz2 As SAPbouiCOM.DBDataSource
                        Dim CardCode As String

                        ' This is the same parent lookup as in Select; the supplier code read from
                        ' the parent header restricts the grid query below.
                        oForm_Jz = SboApplication.Forms.Item(GlobalObject.Module_FormModuleHas.Item(pVal.FormUID))
                        oDBDataSource_Jz1 = oForm_Jz.DataSources.DBDataSources.Item("@SJ_MMSOUDE1")
                        oDBDataSource_Jz2 = oForm_Jz.DataSources.DBDataSources.Item("@SJ_MMSOUDE")
                        CardCode = Trim(oDBDataSource_Jz2.GetValue("U_CardCode", 0))

                        Dim OutReDoc As String = Trim(oForm.Items.Item("OutReDoc").Specific.string)
                        Dim PlFFDate As String = Trim(oForm.Items.Item("PlFFDate").Specific.String)
                        Dim PlFTDate As String = Trim(oForm.Items.Item("PlFTDate").Specific.string)

                        ' ViewAll is a user data source bound on the form; only the exact value Y
                        ' disables the inspection filter.
                        Dim ViewAll As String = Trim(oForm.DataSources.UserDataSources.Item("ViewAll").Value)

                        CardCode = Trim(oDBDataSource_Jz2.GetValue("U_CardCode", 0))
                        ' The value 0 means no filter.
                        If OutReDoc <> "" AndAlso OutReDoc <> "0" Then
                            ' The document number is compared as text, with quotes doubled.
                            sql2 = sql2 & " and  CAST(T0.DocEntry AS Nvarchar(30)) = '" & OutReDoc.Replace("'", "''") & "'  "
                        End If
                        ' Either date bound may be given alone or with the other; bounds are
                        ' inclusive. The header date is converted with style 112 to yyyyMMdd so it
                        ' lines up with the CDate-formatted input. Text that CDate cannot parse
                        ' throws and is reported by the outer Catch.
                        If PlFFDate <> "" AndAlso PlFTDate = "" Then
                            ''单头日期范围 开始
                            sql2 = sql2 & " and  CONVERT(varchar(12),T0.U_DocDate,112) >= " & CDate(oForm.Items.Item("PlFFDate").Specific.String).ToString("yyyyMMdd") & " "
                        ElseIf PlFFDate = "" AndAlso PlFTDate <> "" Then
                            ''单头日期范围 止日期
                            sql2 = sql2 & " and  CONVERT(varchar(12),T0.U_DocDate,112) <= " & CDate(oForm.Items.Item("PlFTDate").Specific.String).ToString("yyyyMMdd") & " "
                        ElseIf PlFFDate <> "" AndAlso PlFTDate <> "" Then
                            sql2 = sql2 & " and  CONVERT(varchar(12),T0.U_DocDate,112) >= " & CDate(oForm.Items.Item("PlFFDate").Specific.string).ToString("yyyyMMdd") & " and   CONVERT(varchar(12),U_DocDate,112) <= " & CDate(oForm.Items.Item("PlFTDate").Specific.string).ToString("yyyyMMdd") & ""
                        End If

                        ' Unless ViewAll is Y, only receipts referenced by some line in
                        ' @SJ_MMSOICK1 with U_FaiQty above zero are listed.
                        If ViewAll <> "Y" Then
                            sql2 = sql2 & " and t0.docentry in (    select t1.U_OutReDoc 
                                                                    from [@SJ_MMSOICK] t0 
                                                                    inner join [@SJ_MMSOICK1] t1 on t0.docentry = t1.docentry 
                                                                    where t1.U_FaiQty > 0) "
                        End If

                        sql = " SELECT DISTINCT T0.DocNum 委外收货单长编号,  
                 T0.DocEntry 委外收货单号,   
                 T1.LineId 委外收货单行号,   
                 T1.U_WODoc 生产订单,  
                 T1.U_SGDoc 施工单,  
                 T1.U_ItemCode 物料代码,  
                 T1.U_ItemName 物料名称,  
                 [dbo].[ClearZero](CAST(ISNULL(T1.U_Length,0) AS Nvarchar(30)))  
				   +'*'+[dbo].[ClearZero](CAST(ISNULL(T1.U_Width,0) AS Nvarchar(30)))  
				   +'*'+'T'+[dbo].[ClearZero](CAST(ISNULL(T1.U_Tikn,0) AS Nvarchar(30))) 规格 , 
				 T1.U_NInQty 收货数量 ,     
				 T1.U_NBackQty 已退数量 ,     
				 T1.U_Weight 单件重量 ,     
				 T1.U_Acreage 单件面积 ,     
				 T1.U_CardCode 供应商代码 ,     
				 T1.U_CardName 供应商名称 ,     
				 T1.U_NowDueDate 收货日期,     
				 CASE T0.U_OutType WHEN 'A' THEN '正常订单' WHEN 'B' THEN '委外返修' ELSE '' END 委外类型    
 FROM [@SJ_MMSOURE] T0 
   LEFT JOIN (  SELECT A.DocEntry,A.LineId,A.U_WODoc,A.U_SGDoc,A.U_ItemCode,A.U_ItemName,A.U_CardCode,A.U_CardName,A.U_NInQty,A.U_NBackQty,A.U_Weight,A.U_Acreage,A.U_NowDueDate,B.U_Length,B.U_Width,B.U_Tikn 
                FROM [@SJ_MMSOURE1] A 
                    LEFT JOIN OITM B ON A.U_ItemCode = B.ItemCode
                )  T1 ON T0.DocEntry = t1.DocEntry   
 WHERE ISNULL(T0.U_OutType,'A') = 'A' 
   AND ( ISNULL(T0.U_Status,'') = 'Y' OR ISNULL(T0.U_Status,'') = 'I' ) 
   AND ISNULL(T1.U_NInQty,0) > ISNULL(T1.U_NBackQty,0)  
   and ISNULL(t0.U_cardcode,'') = '" & CardCode.Replace("'", "''") & "'
   " & sql2 & " "
                        Dim oDataRow() As DataRow
                        ' The query first runs here only to test for rows; the grid's DataTable
                        ' then runs the same SQL again to fill itself.
                        oDataRow = PublicClass.PublicFun.Get_DataRow(sql, Connection, "")
                        If oDataRow.Length > 0 Then
                            ' Freezing stops the form from redrawing while the DataTable is
                            ' replaced.
                            oForm.Freeze(True)
                            Dim dt As SAPbouiCOM.DataTable
                            oGrid = oForm.Items.Item("Grid").Specific
                            dt = oForm.DataSources.DataTables.Item("DataTable")
                            ' The first DataTable runs the query, and the grid is then bound to
                            ' the table named DataTable.
                            oForm.DataSources.DataTables.Item(0).ExecuteQuery(sql)
                            oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")


                            ' Sortable columns change the on-screen row order, which is why Select
                            ' goes through GetDataTableRowIndex.
                            For i As Integer = 0 To oGrid.Columns.Count - 1
                                oGrid.Columns.Item(i).TitleObject.Sortable = True
                            Next
                            oForm.Freeze(False)
                        Else
                            SboApplication.SetStatusBarMessage("当前无可委外数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            ' Clearing the grid on an empty result stops rows from an earlier load
                            ' from staying visible and selectable.
                            oGrid = oForm.Items.Item("Grid").Specific
                            oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            oGrid.DataTable.Clear()
                        End If
                        Exit Sub

                    End If
                ' Before the dialog closes, both registry entries are dropped. The parent UID must
                ' be read from Module_FormModuleHas before that key is removed, because
                ' Form_ModuleHas is keyed by it.
                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    If pVal.BeforeAction = True Then
                        If GlobalObject.Module_FormModuleHas.ContainsKey(pVal.FormUID) = True Then
                            GlobalObject.Form_ModuleHas.Remove(GlobalObject.Module_FormModuleHas.Item(pVal.FormUID).ToString)
                            GlobalObject.Module_FormModuleHas.Remove(pVal.FormUID)
                        End If
                    End If
            End Select
        Catch ex As Exception
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' Menu events get no handling on this dialog.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

    End Sub
End Class
End Namespace
