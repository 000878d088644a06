' A maintenance form for engineering change notices (ECN) works in two modes, chosen by the
' ECNType user data source. In mode "W", Find_data_BOMList lists unapplied product lines of ECN
' documents. Update_BOMList rewrites each ticked product's bill of materials, marks the ECN line
' as changed and flags that product's open production orders with the ECN number. In mode "S",
' Find_data lists exactly those flagged orders. Update replaces their component lines by the ECN
' lines, clears the flags and can then recompute planned quantities with each line's loss rate.
' ItemEvent routes the Search and Update buttons to the pair for the current mode, and each update
' ends by clicking Search again to refresh the grid.
Imports SAPbobsCOM

Namespace MMS
''' <summary>
''' Form handler built on BaseForm; all state lives in the SAP form and GlobalObject, and the class
''' keeps no fields of its own.
''' </summary>
Public Class MRP_ECNU
    Inherits BaseForm

    ''' <summary>
    ''' Doubles single quotes so a value can sit inside a quoted SQL literal, and turns Nothing into
    ''' an empty string; for example A'B becomes A''B. It does not escape % or _, so they still act
    ''' as wildcards where the value is used with LIKE.
    ''' </summary>
    Private Shared Function SqlQuote(ByVal value As String) As String
        Return If(value, "").Replace("'", "''")
    End Function

    '查询数据(当工程资料变更时查询该数据)  
    Private Sub Find_data(ByVal oForm As SAPbouiCOM.Form)
        ''取数据
        Dim in_dr As System.Data.DataRow()
        Dim objGrid As SAPbouiCOM.Grid ''定义传入参数
        Dim djbm, cpdm, ddbm, ecn As String
        ' Filter suffix for the where clause. It opens with "and", each filled field appends
        ' "<condition> and", and "1=1" closes the chain. With only ECN 12 entered it becomes "and
        ' ISNULL(t1.U_ECNDoc,'') = '12' and 1=1"; with no fields entered it is just "and 1=1".
        Dim tbm As String = "  and  "
        Dim s As String = ""

        ecn = Trim(oForm.Items.Item("ECNNO").Specific.string)
        ddbm = Trim(oForm.Items.Item("OWORNO").Specific.string)
        cpdm = Trim(oForm.Items.Item("ItemCode").Specific.string)
        djbm = Trim(oForm.Items.Item("ORDRNO").Specific.string)
        If ecn <> "" Then
            tbm = tbm & " ISNULL(t1.U_ECNDoc,'') = '" & SqlQuote(ecn) & "' and "
        End If
        If cpdm <> "" Then
            ' LIKE is used here, so an item code typed with % matches many products.
            tbm = tbm & "  t1.ItemCode like '" & SqlQuote(cpdm) & "' and  "
        End If
        If ddbm <> "" Then
            tbm = tbm & " t1.DocEntry = '" & SqlQuote(ddbm) & "' and "
        End If
        If djbm <> "" Then
            tbm = tbm & "t1.U_NumAtCard = '" & SqlQuote(djbm) & "' and "
        End If
        tbm = tbm & " 1=1 "
        ' The aliases are relied on elsewhere: Update reads the "选择", "生产订单编号" and "ECN变更单号"
        ' columns by name, and the column setup below links columns by alias. The where clause
        ' only returns orders that Update_BOMList flagged with U_ECNC = 'Y' and an ECN number, and
        ' that Update has not yet cleared.
        s = "select '' 选择, t1.U_EcnDoc ECN变更单号, t1.DocNum 生产订单编号, t1.ItemCode 产品代码,t2.ItemName 产品描述, " & _
            " t1.U_NumAtCard 销售订单编号 " & vbLf & _
            "  from  OWOR t1 left join OITM t2 on t1.ItemCode = t2.ItemCode -- " & _
            " left join WOR1 t3 on t1.DocEntry = t3.DocEntry   " & vbLf & _
            "where t1.U_ECNC = 'Y' and ISNULL(t1.U_ECNDoc,'') <> '' " & tbm
        ' The query runs once here only to learn whether any rows exist. When rows exist, it runs
        ' again below through the form's DataTable, which is what the grid shows.
        in_dr = PublicClass.PublicFun.Get_DataRow(s, GlobalObject.Connection, "")

        If in_dr.Length > 0 Then
            oForm.Freeze(True)
            objGrid = oForm.Items.Item("Grid").Specific
            oForm.DataSources.DataTables.Item("DataTable")
            ' Item(0) is used here as the same table that is bound to the grid by the name
            ' "DataTable" on the next line.
            oForm.DataSources.DataTables.Item(0).ExecuteQuery(s)  '执行查询，将查询语句放入DBDATASOURCE
            objGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
            ' Every column is sortable, but only column 0 (the selection checkbox) stays editable,
            ' so the user can only tick rows.
            For i As Integer = 0 To objGrid.Columns.Count - 1
                objGrid.Columns.Item(i).TitleObject.Sortable = True  '排序
                If i <> 0 Then
                    objGrid.Columns.Item(i).Editable = False
                End If
            Next
            objGrid.Columns.Item(0).Type = SAPbouiCOM.BoGridColumnType.gct_CheckBox
            ' 202, 4 and 17 are the SAP Business One object types for production order, item and
            ' sales order, which give these columns link arrows.
            objGrid.Columns.Item("生产订单编号").LinkedObjectType = "202"
            objGrid.Columns.Item("产品代码").LinkedObjectType = "4"
            objGrid.Columns.Item("销售订单编号").LinkedObjectType = "17"
            oForm.Freeze(False)
        Else
            ' Clearing the grid on an empty result keeps rows from an earlier search from being
            ' sent to Update by a later click.
            GlobalObject.SboApplication.SetStatusBarMessage("当前没有可变更的数据!")
            ' -> 数据表 -> Grid
            objGrid = oForm.Items.Item("Grid").Specific
            objGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
            objGrid.DataTable.Clear()
        End If


    End Sub


    ''BOM清单查询数据(查询工程不变更的数据然后处理成dataTable)
    Private Sub Find_data_BOMList(ByVal oForm As SAPbouiCOM.Form)
        ''取数据
        Dim in_dr As System.Data.DataRow()
        Dim objGrid As SAPbouiCOM.Grid
        Dim cpdm As String '定义传入参数   产品代码
        Dim s As String = ""
        ' Unlike Find_data, each condition here starts with "and" itself, so an empty tbm adds
        ' nothing to the fixed where clause.
        Dim tbm As String = ""
        Dim ecn As String
        cpdm = Trim(oForm.Items.Item("ItemCode").Specific.string)
        ecn = Trim(oForm.Items.Item("ECNNO").Specific.string)
        If cpdm <> "" Then
            tbm = tbm & " and  U_PrdCode like '" & SqlQuote(cpdm) & "' "
        End If
        If ecn <> "" Then
            ' The ECNNO field is compared with the ECN header's DocEntry, which is the same value
            ' this query shows as "ECN变更单号".
            tbm = tbm & " and  t1.DocEntry = '" & SqlQuote(ecn) & "' "
        End If

        ' Lists ECN product lines that are ticked (U_Select = 'Y') but not yet applied (U_Changed
        ' = 'N') on headers of type 'W'. Once Update_BOMList sets U_Changed to 'Y', the line drops
        ' out of this list. The aliases "选择", "ECN变更单号" and "变更产品代码" are read by name in
        ' Update_BOMList.
        s = "  select ' ' 选择,t1.DocEntry [ECN变更单号],t2.U_ItemCode  [变更产品代码], " & vbLf & _
            "      t2.U_ItemName [变更产品描述] ,t2.U_BOMDoc [BOM单号] ,t2.U_BOMVer [BOM版本], " & vbLf & _
            "      case when t1.U_FMemo = 'S' then '物料清单' else  '物料清单(版本)' end 变更类型 " & vbLf & _
            "  From [@SJ_MMS010H] t1 left join [@SJ_MMS010T] t2 on t1.DocEntry = t2.DocEntry " & vbLf & _
            "  Where   t2.U_Changed = 'N'  and Isnull(t2.U_ItemCode,'') <> '' and t2.U_Select = 'Y' and t1.U_FMemo = 'W' " & tbm
        in_dr = PublicClass.PublicFun.Get_DataRow(s, GlobalObject.Connection, "")

        If in_dr.Length > 0 Then

            oForm.Freeze(True)
            objGrid = oForm.Items.Item("Grid").Specific
            oForm.DataSources.DataTables.Item("DataTable")
            oForm.DataSources.DataTables.Item(0).ExecuteQuery(s)  '执行查询，将查询语句放入DBDATASOURCE
            objGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")

            For i As Integer = 0 To objGrid.Columns.Count - 1
                objGrid.Columns.Item(i).TitleObject.Sortable = True  '排序
                If i <> 0 Then
                    objGrid.Columns.Item(i).Editable = False
                End If

            Next

            objGrid.Columns.Item(0).Type = SAPbouiCOM.BoGridColumnType.gct_CheckBox
            ' The ECN column links to the SJ_010 object, and ItemEvent handles link presses on
            ' this column by opening the ECN request form.
            objGrid.Columns.Item("ECN变更单号").LinkedObjectType = "SJ_010"
            objGrid.Columns.Item("变更产品代码").LinkedObjectType = "4"

            oForm.Freeze(False)
        Else

            ' As in Find_data, the grid is emptied so no stale rows remain selectable.
            GlobalObject.SboApplication.SetStatusBarMessage("当条件前没有可变更的数据!")
            ' -> 数据表 -> Grid
            objGrid = oForm.Items.Item("Grid").Specific
            objGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
            objGrid.DataTable.Clear()
        End If

    End Sub

    '--------------------------------------------------------------------------------------
    '--函数名称：Update
    '--功能：    ECN变更单对应操作
    '--------------------------------------------------------------------------------------

    Private Sub Update(ByVal oForm As SAPbouiCOM.Form)

        Dim strSQL As String
        Dim objGrid As SAPbouiCOM.Grid
        Dim oProduction As ProductionOrders
        Dim oRs As Recordset

        objGrid = oForm.Items.Item("Grid").Specific
        ' Each update pass begins by calling SetCompany, and the Finally block disconnects
        ' GlobalObject.SboCompany and sets it to Nothing. The next Update or Update_BOMList call
        ' therefore calls SetCompany again.
        PublicClass.PublicFun.SetCompany(True, GlobalObject.SboApplication, GlobalObject.SboCompany)
        Try

        ' Only rows whose checkbox value is "Y" are processed. Each gets fresh production order
        ' and recordset objects, and the order is loaded by converting the grid's DocNum to its
        ' DocEntry.
        For i As Integer = 0 To objGrid.Rows.Count - 1
            If Trim(objGrid.DataTable.GetValue("选择", i)) = "Y" Then
                Dim ddbm As String = Trim(objGrid.DataTable.GetValue("生产订单编号", i)) '生产订单编号
                Dim ecnbm As String = Trim(objGrid.DataTable.GetValue("ECN变更单号", i)) 'ECN变更单号
                Dim ddzb As String = ""
                GlobalObject.SboApplication.SetStatusBarMessage("正在变更生产订单: " & Trim(objGrid.DataTable.GetValue("生产订单编号", i)), SAPbouiCOM.BoMessageTime.bmt_Short, False)
                oProduction = GlobalObject.SboCompany.GetBusinessObject(BoObjectTypes.oProductionOrders)
                oRs = GlobalObject.SboCompany.GetBusinessObject(BoObjectTypes.BoRecordset)

                If oProduction.GetByKey(PublicClass.PublicFun.Get_DocEntryByDocNum("OWOR", Trim(objGrid.DataTable.GetValue("生产订单编号", i)), GlobalObject.Connection)) Then

                    '删除ECN变更中将删除或替换的子项
                    Dim tmpDr As DataRow()
                    ' Finds the order's component lines whose item is an old item on an ECN line
                    ' of type C, B or D; these lines are deleted. Sorting by LineNum descending
                    ' deletes from the end first, so the VisOrder positions of lines still waiting
                    ' are not shifted. For example, with targets at 1 and 3, deleting 3 first
                    ' leaves 1 in place, while deleting 1 first would move 3 to 2.
                    strSQL = "Select t2.VisOrder,t2.ItemCode " & _
                        " From OWOR t1 left join WOR1 t2 on t1.DocEntry = t2.DocEntry " & vbLf & _
                        "Where t1.DocNum = '" & SqlQuote(Trim(ddbm)) & "' and t2.ItemCode in " & vbLf & _
                        " (select U_OItemCode from [@SJ_MMS010L] where  Isnull(U_OperType,'')  in ('C','B','D') and DocEntry = '" & SqlQuote(ecnbm) & "' and Isnull(U_OItemCode,'') <> '')  " & vbLf & _
                        "order by t2.LineNum desc"
                    tmpDr = PublicClass.PublicFun.Get_DataRow(strSQL, GlobalObject.Connection, "")
                    If tmpDr.Length > 0 Then
                        For x = 0 To tmpDr.Length - 1
                            oProduction.Lines.SetCurrentLine(tmpDr(x)("VisOrder"))
                            ' If the line at that position no longer holds the expected item, the
                            ' order changed after the ECN was raised. The whole batch then stops:
                            ' earlier rows stay updated, Finally still disconnects, and the
                            ' closing Search click is skipped.
                            If oProduction.Lines.ItemNo = Trim(tmpDr(x)("ItemCode")) Then
                                oProduction.Lines.Delete()
                            Else
                                GlobalObject.SboApplication.MessageBox("更新失败，请重新发起申请 - ECN变更申请发起后物料清单已经发生更改!")
                                Exit Sub
                            End If
                        Next
                    End If
                    '物料清单新增，将相应的子项新增进去。

                    oProduction.UserFields.Fields.Item("U_ECNDate").Value = Now
                    ' The where clause keeps only ECN lines of type C or D, so the CASE
                    ' expressions yield the new item code and new site. Quantity is U_NewQty
                    ' unless it is 0 or null, then U_Qty; for example, NewQty 0 and Qty 2 gives 2.
                    ' Columns are read by position below: 0 item, 1 quantity, 2 warehouse, 3 and 4
                    ' parent item and customer, 5 loss rate, 6 lead time, 7 issue method, 8 site,
                    ' 9 the empty literal, and 10 u_isint.
                    strSQL = " select  case when Isnull(U_OperType,'') IN  ('C','D')  then  U_NItemCode else U_OItemCode end  U_NItemCode, " & vbLf & _
                                      "  case when isnull(t2.U_NewQty,0) = 0 then isnull(t2.U_Qty,0) else t2.U_NewQty end  u_qty , t2.u_warehouse," & _
                                      "isnull(t2.u_bitemcode,''), " & vbLf & _
                                      " isnull(t2.u_bcardcode,''), t2.u_lossrate,t2.u_LeadTime,isnull(t2.u_imethod,''), " & vbLf & _
                                      "  case when Isnull(U_OperType,'') IN  ('C','D')  then isnull(t2.u_newsite,'') else  isnull(t2.u_site,'') end  " & vbLf & _
                                       " ,'',isnull(u_isint,'A')  u_isint  from [@SJ_MMS010L] t2 where U_OperType in ('C','D') " & vbLf & _
                                       " and t2.DocEntry =  '" & SqlQuote(Trim(objGrid.DataTable.GetValue("ECN变更单号", i))) & "' order by LineId "
                    tmpDr = PublicClass.PublicFun.Get_DataRow(strSQL, GlobalObject.Connection, "")
                    For x = 0 To tmpDr.Length - 1
                        ' A new line is appended unless the only line is still empty. Otherwise
                        ' the current line is written over.
                        If oProduction.Lines.Count = 1 Then oProduction.Lines.SetCurrentLine(0)
                        If oProduction.Lines.Count > 1 OrElse oProduction.Lines.ItemNo <> "" Then
                            oProduction.Lines.Add()
                        End If
                        oProduction.Lines.ItemNo = tmpDr(x)(0)
                        oProduction.Lines.BaseQuantity = IIf(IsDBNull(tmpDr(x)(1)), "", tmpDr(x)(1))
                        oProduction.Lines.Warehouse = IIf(IsDBNull(tmpDr(x)(2)), "", tmpDr(x)(2))
                        oProduction.Lines.UserFields.Fields.Item("U_BItemCode").Value = IIf(IsDBNull(tmpDr(x)(3)), "", tmpDr(x)(3)) '母件编号
                        oProduction.Lines.UserFields.Fields.Item("U_BCardCode").Value = IIf(IsDBNull(tmpDr(x)(4)), "", tmpDr(x)(4)) '母件编号对应客户
                        oProduction.Lines.UserFields.Fields.Item("U_LossRate").Value = CDbl(IIf(IsDBNull(tmpDr(x)(5)), 0, tmpDr(x)(5))) '损耗率
                        oProduction.Lines.UserFields.Fields.Item("U_LeadTime").Value = CDbl(IIf(IsDBNull(tmpDr(x)(6)), 0, tmpDr(x)(6))) '前置期(提前入库期)
                        oProduction.Lines.UserFields.Fields.Item("U_Site").Value = IIf(IsDBNull(tmpDr(x)(8)), "", tmpDr(x)(8)) '库位
                        ' Column 9 is the empty literal in the query, so U_XItem is written as an
                        ' empty string.
                        oProduction.Lines.UserFields.Fields.Item("U_XItem").Value = IIf(IsDBNull(tmpDr(x)(9)), "", tmpDr(x)(9)) '计划员
                        oProduction.Lines.UserFields.Fields.Item("U_LOT").Value = "Y"
                        ' The query already defaults a null u_isint to 'A'; this branch also maps
                        ' an empty value to 'A'.
                        If IIf(IsDBNull(tmpDr(x)("u_isint")), "", tmpDr(x)("u_isint")) = "" Then
                            oProduction.Lines.UserFields.Fields.Item("U_IsInt").Value = "A"
                        Else
                            oProduction.Lines.UserFields.Fields.Item("U_IsInt").Value = IIf(IsDBNull(tmpDr(x)("u_isint")), "", tmpDr(x)("u_isint")) ''整数
                        End If

                        ' Issue method defaults to manual. Only "B" switches it to backflush; "M"
                        ' and any other value leave it manual.
                        oProduction.Lines.ProductionOrderIssueType = BoIssueMethod.im_Manual
                        If Trim(tmpDr(x)(7)) = "B" Then
                            oProduction.Lines.ProductionOrderIssueType = BoIssueMethod.im_Backflush
                        ElseIf Trim(tmpDr(x)(7)) = "M" Then
                            oProduction.Lines.ProductionOrderIssueType = BoIssueMethod.im_Manual
                        End If
                    Next
                    ' The DI API returns 0 from Update on success. Only then are the order's ECN
                    ' flags cleared, which removes it from Find_data's result. On failure the
                    ' error is shown and the loop goes on to the next row, with the flags left in
                    ' place.
                    If oProduction.Update = 0 Then
                        strSQL = "  update owor set u_ecnc = 'N', u_ecndoc = '', u_ECNDr = 'N' where DocNum = '" & SqlQuote(Trim(objGrid.DataTable.GetValue("生产订单编号", i))) & "'  "
                        oRs.DoQuery(strSQL)

                    Else
                        Dim iErrCode As Integer
                        Dim sErrMsg As String
                        GlobalObject.SboCompany.GetLastError(iErrCode, sErrMsg)
                        GlobalObject.SboApplication.MessageBox(sErrMsg)
                    End If
                End If
            End If
        Next
        '----调整损耗率
        If MMS_INIT.WasteRate = True Then
            PublicClass.PublicFun.Set_StatusBarMessage(GlobalObject.SboApplication, GlobalObject.SBOLanguage, "开始调整损耗率!", "", SAPbouiCOM.BoMessageTime.bmt_Short, False)
            Dim DrItem As DataRow()
            Dim DrWarehouse As DataRow()
            Dim ir As Integer
            Dim ixx As Integer
            For ir = 0 To objGrid.Rows.Count - 1
                If Trim(objGrid.DataTable.GetValue("选择", ir)) = "Y" Then
                    oProduction = GlobalObject.SboCompany.GetBusinessObject(BoObjectTypes.oProductionOrders) '先初始化
                    If oProduction.GetByKey(PublicClass.PublicFun.Get_DocEntryByDocNum("OWOR", Trim(objGrid.DataTable.GetValue("生产订单编号", ir)), GlobalObject.Connection)) Then
                        strSQL = " select  t1.ItemCode from WOR1 t1 left join OWOR t2 on t1.DocEntry = t2.DocEntry where t2.DocNum = '" & SqlQuote(Trim(objGrid.DataTable.GetValue("生产订单编号", ir))) & "'"
                        DrItem = PublicClass.PublicFun.Get_DataRow(strSQL, GlobalObject.Connection, "")
                        ' Positions are taken as 0 to (line count − 1) from the WOR1 row count.
                        ' For the item at each position, the first matching WOR1 row supplies
                        ' PlannedQty × (LossRate + 100) / 100; for example, 50 with a loss rate of
                        ' 4 gives 52.
                        For ixx = 0 To DrItem.Length - 1
                            oProduction.Lines.SetCurrentLine(ixx)
                            strSQL = " select  t1.LineNum,  (t1.PlannedQty*(isnull(t1.U_LossRate,0) + 100)/100) PlannedQty, " & _
                                     "isnull(t1.u_IsInt,'A') U_IsInt from WOR1  t1 left join OWOR t2 on t1.DocEntry = t2.DocEntry where " & _
                                     "t2.DocNum = '" & SqlQuote(Trim(objGrid.DataTable.GetValue("生产订单编号", ir))) & "' and t1.ItemCode = '" & SqlQuote(oProduction.Lines.ItemNo) & "' "
                            DrWarehouse = PublicClass.PublicFun.Get_DataRow(strSQL, GlobalObject.Connection, "")
                            ' IsInt "B" keeps the fractional quantity. Any other value rounds up
                            ' to a whole number, so 10.3 becomes 11.
                            If DrWarehouse(0)("U_IsInt") = "B" Then
                                oProduction.Lines.PlannedQuantity = DrWarehouse(0)("PlannedQty")
                            Else
                                '向上取整数
                                oProduction.Lines.PlannedQuantity = Math.Ceiling(DrWarehouse(0)("PlannedQty"))
                            End If
                        Next
                        If oProduction.Update() <> 0 Then
                            Dim iErrCode As Integer
                            Dim sErrMsg As String
                            GlobalObject.SboCompany.GetLastError(iErrCode, sErrMsg)
                            GlobalObject.SboApplication.MessageBox(sErrMsg.ToString)
                        End If
                    End If
                End If
            Next
            PublicClass.PublicFun.Set_StatusBarMessage(GlobalObject.SboApplication, GlobalObject.SBOLanguage, "调整结束!", "", SAPbouiCOM.BoMessageTime.bmt_Short, False)
        End If
        '-----
        GlobalObject.SboApplication.MessageBox("更新操作成功!")

        Finally
        If GlobalObject.SboCompany.Connected Then
            GlobalObject.SboCompany.Disconnect()
        End If
        GlobalObject.SboCompany = Nothing
        GC.Collect()
        End Try
        ' Clicking Search reruns Find_data, so orders whose flags were cleared disappear from the
        ' grid. This line is reached only when the Try block completes, because the Exit Sub at
        ' the mismatch check leaves after Finally.
        oForm.Items.Item("Search").Click()

    End Sub

    '--------------------------------------------------------------------------------------
    '--函数名称：Update_BOMList
    '--功能：    ECN-BOM变更单对应操作
    '     1. 根据单据数据引入选中的数据选中行的项目(如果qty有大于0的直接进入下面的判断，否则跳过即可)

    Private Sub Update_BOMList(ByVal oForm As SAPbouiCOM.Form)
        Dim strSQL As String = ""

        Dim objGrid As SAPbouiCOM.Grid
        objGrid = oForm.Items.Item("Grid").Specific
        PublicClass.PublicFun.SetCompany(True, GlobalObject.SboApplication, GlobalObject.SboCompany)
        For i As Integer = 0 To objGrid.Rows.Count - 1
            ' Each ticked row names an ECN document and a product; the product code is the key
            ' used to load that product's bill of materials.
            If Trim(objGrid.DataTable.GetValue("选择", i)) = "Y" Then
                Dim bomno As String = Trim(objGrid.DataTable.GetValue("ECN变更单号", i)) 'ECN变更单号
                Dim cpdm As String = Trim(objGrid.DataTable.GetValue("变更产品代码", i))
                GlobalObject.SboApplication.SetStatusBarMessage("正在变更: " & cpdm, SAPbouiCOM.BoMessageTime.bmt_Short, False)
                Dim oRs As Recordset
                oRs = GlobalObject.SboCompany.GetBusinessObject(BoObjectTypes.BoRecordset)
                Dim oProductionTree As ProductTrees
                oProductionTree = GlobalObject.SboCompany.GetBusinessObject(BoObjectTypes.oProductTrees)
                If oProductionTree.GetByKey(Trim(cpdm)) Then
                    'Delete

                    strSQL = "Select t2.VisOrder,t2.Code " & _
                        " From OITT t1 left join ITT1 t2 on t1.Code = t2.Father " & vbLf & _
                        "Where t1.Code = '" & SqlQuote(Trim(cpdm)) & "' and t2.Code in " & vbLf & _
                        " (select U_OItemCode from [@SJ_MMS010L] where  Isnull(U_OperType,'') not in ('A','D') and DocEntry = '" & SqlQuote(bomno) & "' and Isnull(U_OItemCode,'') <> '')  " & vbLf & _
                        "order by t2.VisOrder desc "
                    Dim tmpDr As DataRow()
                    tmpDr = PublicClass.PublicFun.Get_DataRow(strSQL, GlobalObject.Connection, "")
                    If tmpDr.Length > 0 Then
                        Dim ii As Integer = tmpDr.Length - 1
                        For ik = 0 To tmpDr.Length - 1
                            oProductionTree.Items.SetCurrentLine(tmpDr(ik)("VisOrder"))
                            ' Unlike Update, a position whose item no longer matches is skipped
                            ' silently rather than stopping the batch.
                            If oProductionTree.Items.ItemCode = Trim(tmpDr(ik)("Code")) Then
                                oProductionTree.Items.Delete()
                                ii = ii - 1
                            End If
                        Next
                    End If
                    ''Add

                    strSQL = " select  case isnull(U_NItemCode,'') when '' then U_OItemCode else U_NItemCode end as [U_NItemCode], " & vbLf & _
                                  " case isnull(U_BItemCode,'') when '' then U_OBItemCode else U_BItemCode end as [U_BItemCode], " & vbLf & _
                                  " case when isnull(t2.U_NewQty,0) = 0 then isnull(t2.U_Qty,0) else t2.U_NewQty end as [U_NewQty],Isnull(t2.U_OperType,'') as U_OperType  " & vbLf & _
                                  " from [@SJ_MMS010L] t2 where Isnull(U_NItemCode,'') <> '' and t2.DocEntry =  '" & SqlQuote(Trim(objGrid.DataTable.GetValue("ECN变更单号", i))) & "'  and U_OperType <> 'B'  order by LineId "
                    tmpDr = PublicClass.PublicFun.Get_DataRow(strSQL, GlobalObject.Connection, "")

                    If tmpDr.Length > 0 Then
                        For ix = 0 To tmpDr.Length - 1
                            If oProductionTree.Items.Count > 0 Then
                                oProductionTree.Items.SetCurrentLine(0)
                                If oProductionTree.Items.ItemCode <> "" Then
                                    oProductionTree.Items.Add()
                                End If
                            End If
                            oProductionTree.Items.ItemCode = tmpDr(ix)("U_NItemCode")
                            oProductionTree.Items.Quantity = IIf(IsDBNull(tmpDr(ix)("U_NewQty")), "", tmpDr(ix)("U_NewQty"))
                            oProductionTree.Items.UserFields.Fields.Item("U_BItemCode").Value = IIf(IsDBNull(tmpDr(ix)("U_BItemCode")), "", tmpDr(ix)("U_BItemCode"))
                        Next
                    End If
                    If oProductionTree.Update = 0 Then
                        ' Marking this ECN product line as changed removes it from
                        ' Find_data_BOMList's result.
                        strSQL = " update [@SJ_MMS010T] set  U_Changed = 'Y' where DocEntry  = '" & SqlQuote(bomno) & "' and  Isnull(U_ItemCode,'') = '" & SqlQuote(Trim(cpdm)) & "' " & vbLf
                        oRs.DoQuery(strSQL)
                        ''更新工单ECN变更的情况
                        strSQL = " update  owor set u_ecnc = 'Y',u_ecndoc = '" & SqlQuote(bomno) & "' " & vbLf & _
                            " where ItemCode = '" & SqlQuote(cpdm) & "' and Status in ('R','P') and DocNum not in " & vbLf & _
                            " (select distinct Isnull(baseref,'') from IGE1 t1 left join OIGE t2 on t1.DocEntry = t2.DocEntry  where t2.DocDate >= '2017.10.01' ) and PostDate >=  '2017.10.01' " & vbLf
                        oRs.DoQuery(strSQL)
                        '更新ECN BOM的change 状态
                        strSQL = "if not exists( select * from [@SJ_MMS010T] where Isnull(U_Select,'')  <> Isnull(U_Changed,'') and DocEntry = '" & SqlQuote(bomno) & "' ) " & vbLf & _
                                     "  update [@SJ_MMS010H] set  U_ChaStatus = 'Y' where DocEntry  = '" & SqlQuote(bomno) & "'  " & vbLf
                        oRs.DoQuery(strSQL)
                    Else
                        Dim iErrCode As Integer
                        Dim sErrMsg As String
                        GlobalObject.SboCompany.GetLastError(iErrCode, sErrMsg)
                        GlobalObject.SboApplication.MessageBox(sErrMsg)
                    End If
                End If
            End If
        Next
        GlobalObject.SboApplication.MessageBox("更新操作成功!")

        ' Connection teardown mirrors Update's Finally block, but here it runs only when the loop
        ' finishes without an exception.
        If GlobalObject.SboCompany.Connected Then
            GlobalObject.SboCompany.Disconnect()
        End If
        GlobalObject.SboCompany = Nothing
        GC.Collect()
        oForm.Items.Item("Search").Click()
    End Sub


    ''' <summary>
    ''' Handles events after the action has taken place. Search and Update clicks call the query or
    ''' update method that matches the ECNType value "S" or "W"; any other value does nothing.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = GlobalObject.SboApplication.Forms.Item(FormUID)
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_CLICK   '单击事件处理
                    If pVal.BeforeAction = False Then
                        If pVal.ItemUID = "Search" Then

                            If oForm.DataSources.UserDataSources.Item("ECNType").Value = "S" Then
                                Find_data(oForm)
                            ElseIf oForm.DataSources.UserDataSources.Item("ECNType").Value = "W" Then
                                Find_data_BOMList(oForm)
                            End If

                        ElseIf pVal.ItemUID = "Update" Then
                            If oForm.DataSources.UserDataSources.Item("ECNType").Value = "S" Then
                                Update(oForm)  '进行选中行项目记录
                            ElseIf oForm.DataSources.UserDataSources.Item("ECNType").Value = "W" Then
                                Update_BOMList(oForm)  '进行选中行项目记录
                            End If
                        End If
                    End If


                Case SAPbouiCOM.BoEventTypes.et_COMBO_SELECT
                    ' Changing the mode empties the grid because the two modes show different
                    ' columns, and the update methods read columns by name. Mode "W" sets ECNDr to
                    ' "N" and disables the order and sales order filters, which only Find_data
                    ' uses.
                    If pVal.ItemUID = "ECNType" And pVal.BeforeAction = False And pVal.ItemChanged = True Then
                        Dim objGrid As SAPbouiCOM.Grid
                        Try
                            oForm.Freeze(True)
                            ' -> 数据表 -> Grid
                            objGrid = oForm.Items.Item("Grid").Specific
                            objGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            objGrid.DataTable.Clear()
                            If oForm.DataSources.UserDataSources.Item("ECNType").Value = "S" Then
                                oForm.Items.Item("ECNDr").Enabled = True
                                oForm.Items.Item("OWORNO").Enabled = True
                                oForm.Items.Item("ORDRNO").Enabled = True
                            ElseIf oForm.DataSources.UserDataSources.Item("ECNType").Value = "W" Then
                                oForm.DataSources.UserDataSources.Item("ECNDr").Value = "N"
                                oForm.Items.Item("ECNDr").Enabled = False
                                oForm.Items.Item("OWORNO").Enabled = False
                                oForm.Items.Item("ORDRNO").Enabled = False
                            End If
                        Catch ex As Exception
                        Finally
                            oForm.Freeze(False)
                        End Try
                    End If

                Case SAPbouiCOM.BoEventTypes.et_MATRIX_LINK_PRESSED
                    If pVal.BeforeAction = False Then

                        If pVal.ItemUID = "Grid" Then
                            ' A row of -1 means the header was pressed, not a cell.
                            If pVal.Row <> -1 Then
                                Dim objGrid As SAPbouiCOM.Grid
                                objGrid = oForm.Items.Item("Grid").Specific
                                If pVal.ColUID = "ECN变更单号" Then '跳转到ECN变更申请单
                                    If Trim(objGrid.DataTable.GetValue("ECN变更单号", pVal.Row)) <> "" Then
                                        Dim strSQL As String
                                        ' The ECN number is checked against the header table
                                        ' first, so a missing document gives a status message
                                        ' instead of an empty form.
                                        strSQL = " select DocEntry from [@SJ_MMS010H] where DocEntry = '" & SqlQuote(Trim(objGrid.DataTable.GetValue("ECN变更单号", pVal.Row))) & "'"
                                        GlobalObject.RecordSet = PublicClass.PublicFun.RecordSet(strSQL, GlobalObject.Connection, "")
                                        If GlobalObject.RecordSet.Length > 0 Then
                                            ' The ECN request form is built from an embedded XML
                                            ' resource and opened on the found DocEntry. Item F1
                                            ' is then clicked and the form made visible.
                                            oForm = PublicClass.PublicFun.FormCreate_MasterUDO(GlobalObject.SboApplication, Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.ECN变更申请.xml"), GlobalObject.RecordSet(0)(0), GlobalObject.FormCount, "DocNum", MMS_INIT.sTitleKeyName)  '有不同界面再调整
                                            '打开并设置窗体为可见状态
                                            oForm.Items.Item("F1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                            oForm.Visible = True
                                        Else
                                            GlobalObject.SboApplication.SetStatusBarMessage("当前变更单号不存在!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                            BubbleEvent = False
                                            Exit Sub
                                        End If
                                    End If
                                End If
                            End If
                        End If

                    End If


            End Select
        Catch ex As Exception
            ' Any exception in the handler is shown in full on the status bar rather than passed
            ' on to SAP.
            GlobalObject.SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' No menu handling is done in this override.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)


    End Sub
    ''' <summary>
    ''' Runs only before the menu action: it builds the form from the named resource and applies
    ''' rights. A non-superuser with right "F" gets all modes; any other right gives OK mode with
    ''' only view and find allowed, and superusers keep the form's own modes. The form opens in mode
    ''' "W" with ECNDr set to "W".
    ''' </summary>
    Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, ByVal docFormXml As String, ByVal bModule As Boolean)
        Dim oForm As SAPbouiCOM.Form
        Dim oFormXml As New Xml.XmlDocument
        If pVal.BeforeAction = True Then
            oForm = PublicClass.PublicFun.FormCreate(GlobalObject.SboApplication, Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(docFormXml), GlobalObject.FormCount, "")
            '加载当前登录用户的权限设置的菜单权限
            If PublicClass.PublicFun.Check_IsSuperUser(GlobalObject.SboApplication.Company.UserName, GlobalObject.Connection) = False Then
                If PublicClass.PublicFun.Get_FormRight("MRP_ECNU", GlobalObject.SboApplication.Company.UserName, GlobalObject.Connection) = "F" Then
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_All
                Else
                    oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_View
                    oForm.SupportedModes += SAPbouiCOM.BoAutoFormMode.afm_Find
                End If
            End If
            oForm.DataSources.UserDataSources.Item("ECNType").Value = "W"
            oForm.DataSources.UserDataSources.Item("ECNDr").Value = "W"
            '打开并设置窗体为可见状态
            oForm.Visible = True
        End If
    End Sub

End Class
End Namespace
