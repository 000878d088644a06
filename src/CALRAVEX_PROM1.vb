' Drives a picker form that lists production-order component lines and copies the chosen ones into
' the detail rows of the requisition form that opened it. The "DataLoad" click builds SQL filters
' from the search fields and from the opener's "DocType" combo, then fills the grid. The "Select"
' click takes the highlighted grid rows and queries them again by a "DocEntry*LineNum" key. It
' writes those rows into the opener's "@SJ_PROM1" data source, either replacing or appending,
' reloads its matrix and closes the picker. The opener is found through the shared
' Module_FormModuleHas map, and both map entries are removed when the picker closes.
Imports SAPbobsCOM
Imports SAPbouiCOM

Namespace MMS
Public Class CALRAVEX_PROM1
    Inherits BaseForm
    Public Shared WsType, TransType As String
    ''' <summary>
    ''' Handles every item event of the picker. Apart from the close cleanup, each branch acts only
    ''' after the event (BeforeAction = False).
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.Item(FormUID)
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                    If pVal.ItemUID = "OPCode" And pVal.BeforeAction = False Then
                        Try
                            ' Writes the "Code" column of the chosen list entry into the operation
                            ' code field. The empty Catch discards any error from the lookup, so
                            ' the event goes on without a message.
                            oForm.Items.Item("OPCode").Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Code", 0)
                        Catch ex As Exception
                        End Try

                    End If
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    Dim oBaseForm As SAPbouiCOM.Form
                    ' "Select" copies the highlighted grid rows into the opener's detail data
                    ' source.
                    If pVal.ItemUID = "Select" And pVal.BeforeAction = False Then
                        Dim Mat As SAPbouiCOM.Matrix
                        Dim rowAdd As SAPbouiCOM.CheckBox
                        Dim Grid As SAPbouiCOM.Grid
                        Dim rs As SAPbouiCOM.SelectedRows
                        Dim ErpDr() As DataRow, strSQL As String
                        Dim ii As Integer, strbuf As String = "("
                        Dim rowCount As Integer
                        Dim dblC, PQty, AppQty, lnQty, Cal As Double
                        Dim dbs_Detail, dbs_Head As SAPbouiCOM.DBDataSource
                        Dim htable As New Hashtable
                        Dim RowAddVal As Boolean = False
                        ' oBaseForm is the requisition form that opened this picker, found through the map
                        ' from this form's UID.
                        oBaseForm = SboApplication.Forms.Item(Module_FormModuleHas(pVal.FormUID))
                        ' Mat, dbs_Detail and dbs_Head all belong to the opener, not to this
                        ' picker, so every write below changes the requisition form.
                        Mat = oBaseForm.Items.Item("Mat").Specific
                        dbs_Detail = oBaseForm.DataSources.DBDataSources.Item("@SJ_PROM1")
                        dbs_Head = oBaseForm.DataSources.DBDataSources.Item("@SJ_PROM")
                        ' The RowAdd checkbox picks the mode: checked appends to the existing
                        ' detail rows, unchecked replaces them.
                        RowAddVal = oForm.Items.Item("RowAdd").Specific.Checked
                        Grid = oForm.Items.Item("Grid").Specific
                        rs = Grid.Rows.SelectedRows
                        If rs.Count > 0 Then

                            If RowAddVal = True Then
                                ' Collects the "DocEntry*LineNum" keys already present in the
                                ' detail. Rows where either value is blank, such as an empty
                                ' trailing matrix row, add no key.
                                For i As Integer = 0 To dbs_Detail.Size - 1 Step +1
                                    If Trim(dbs_Detail.GetValue("U_ProDocNo", i)) <> "" And Trim(dbs_Detail.GetValue("U_ProLine", i)) <> "" Then
                                        ' The ContainsKey guard is needed because Hashtable.Add
                                        ' throws when the same order line appears twice in the
                                        ' detail.
                                        If Not htable.ContainsKey(Trim(dbs_Detail.GetValue("U_ProDocNo", i)) & "*" + Trim(dbs_Detail.GetValue("U_ProLine", i))) Then
                                            htable.Add(Trim(dbs_Detail.GetValue("U_ProDocNo", i)) & "*" + Trim(dbs_Detail.GetValue("U_ProLine", i)), 1)
                                        End If

                                    End If
                                Next
                                ' rs.Item gives grid row indexes in selection order.
                                ' GetDataTableRowIndex maps each one to its data-table row,
                                ' because sorting the grid makes the two differ.
                                For ii = 0 To rs.Count - 1 Step +1
                                    If htable.ContainsKey(Trim(Grid.DataTable.GetValue("订单编号", Grid.GetDataTableRowIndex(rs.Item(ii, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))) & "*" & Trim(Grid.DataTable.GetValue("行号", Grid.GetDataTableRowIndex(rs.Item(ii, SAPbouiCOM.BoOrderType.ot_SelectionOrder))))) Then
                                        ' A single already-present line stops the whole selection.
                                        ' Nothing is added and the picker stays open, so the user
                                        ' can deselect that line.
                                        SboApplication.SetStatusBarMessage("订单编号 [" & Trim(Grid.DataTable.GetValue("订单编号", Grid.GetDataTableRowIndex(rs.Item(ii, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))) & "] 行号 [" & Trim(Grid.DataTable.GetValue("行号", Grid.GetDataTableRowIndex(rs.Item(ii, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))) & "]已经选择，不允许重复选择!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                        BubbleEvent = False
                                        Return
                                    Else
                                        ' Adds a quoted key per selected row, building a string
                                        ' like ('15*0','15*3', with a trailing comma.
                                        strbuf = strbuf & "'" & Grid.DataTable.GetValue("订单编号", Grid.GetDataTableRowIndex(rs.Item(ii, SAPbouiCOM.BoOrderType.ot_SelectionOrder))) & "*" & Grid.DataTable.GetValue("行号", Grid.GetDataTableRowIndex(rs.Item(ii, SAPbouiCOM.BoOrderType.ot_SelectionOrder))) & "',"
                                    End If

                                Next
                            Else
                                For ii = 0 To rs.Count - 1 Step +1
                                    strbuf = strbuf & "'" & Grid.DataTable.GetValue("订单编号", Grid.GetDataTableRowIndex(rs.Item(ii, SAPbouiCOM.BoOrderType.ot_SelectionOrder))) & "*" & Grid.DataTable.GetValue("行号", Grid.GetDataTableRowIndex(rs.Item(ii, SAPbouiCOM.BoOrderType.ot_SelectionOrder))) & "',"
                                Next
                            End If

                            ' Closes the IN list with an empty literal so the trailing comma stays
                            ' valid, giving e.g. ('15*0','15*3',''). The empty entry cannot match,
                            ' because every generated key contains '*'.
                            strbuf = strbuf & "'')"

                            ' Reads the selected lines again from the database, so the values
                            ' written are current rather than copied from the grid. The WHERE
                            ' clause casts DocEntry and LineNum and joins them with '*', matching
                            ' the strbuf format. The suggested quantity is PlannedQty minus
                            ' U_AppQty, rounded up when U_IsINT is 'A'. For example, planned 10
                            ' and applied 2.5 gives 7.5, which becomes 8 for 'A' items and stays
                            ' 7.5 otherwise. Because OITW is an inner join, a line with no stock
                            ' record for its warehouse is dropped.
                            strSQL = "select isnull(t0.SupplCode,'') 流程单号,t0.DocEntry as [订单编号], " & vbLf & _
                                        "		t1.LineNum  as [行号], " & vbLf & _
                                        "		isnull(t1.U_OP,'') as [工序], " & vbLf & _
                                        "		isnull(t1.U_OPName,'') as [工序描述], " & vbLf & _
                                        "		isnull(t1.ItemCode,'') as [物料编码], " & vbLf & _
                                        "		isnull(t2.ItemName,'') as [物料描述], " & vbLf & _
                                        "		isnull(t2.U_ItemGG,'') 规格型号, " & vbLf & _
                                        "		isnull(t1.PlannedQty,0) as [数量], " & vbLf & _
                                        "		isnull(t5.OnHand,0) as [存货量], " & vbLf & _
                                        "		case isnull(t2.U_IsINT,'B') when 'A' then ceiling(t1.PlannedQty - isnull(t1.U_AppQty,0)) else t1.PlannedQty - isnull(t1.U_AppQty,0) end as [建议数量], " & vbLf & _
                                        "		isnull(t1.PlannedQty,0) as [计划数量], " & vbLf & _
                                        "		isnull(t1.IssuedQty,0) as [已发料], Isnull(t2.InvntryUom,'')  库存单位, " & vbLf & _
                                        "		isnull(t1.wareHouse,'') as [仓库],isnull(t2.U_PrdWhsCode,'') as [线边库] " & vbLf & _
                                        "from OWOR t0 " & vbLf & _
                                        "	inner join WOR1 t1 on t0.DocEntry = t1.DocEntry  " & vbLf & _
                                        "	inner join OITM t2 on t2.ItemCode = t1.ItemCode " & vbLf & _
                                        "	inner join OITW t5 on t5.itemcode = t1.ItemCode and t5.WhsCode = t1.wareHouse" & vbLf & _
                                        "where (t0.Type = 'P' OR t0.Type = 'S' ) and t2.InvntItem = 'Y'  and isnull(t1.U_PRType,'A')='A' " & _
                                        " and (CAST(T0.DocEntry AS Nvarchar(30)) " & " + '*' + " & "CAST(t1.LineNum  AS Nvarchar(30))) IN" & strbuf & vbLf & _
                                      "order by t0.DocEntry,t1.LineNum "
                            ' Returns the result as a DataRow array. An empty array leaves the
                            ' detail untouched, yet the picker still closes.
                            ErpDr = PublicClass.PublicFun.Get_DataRow(strSQL, Connection, "")
                            ii = 0
                            dblC = 0.0
                            Try
                                If ErpDr.Length > 0 Then
                                    If RowAddVal = False Then
                                        ' Replace mode clears the detail first, so the loop below
                                        ' starts with Size 0 and inserts every row.
                                        dbs_Detail.Clear()
                                    End If
                                    For ii = 0 To ErpDr.Length - 1 Step +1
                                        ' Inserts a new record only when the detail is empty or
                                        ' its last record already holds an order number. Otherwise
                                        ' the blank last record is reused, so each SetValue below
                                        ' writes to index Size - 1.
                                        If dbs_Detail.Size = 0 OrElse (dbs_Detail.Size > 0 AndAlso dbs_Detail.GetValue("U_ProDocNo", dbs_Detail.Size - 1) <> "") Then
                                            dbs_Detail.InsertRecord(dbs_Detail.Size)
                                        End If
                                        dbs_Detail.SetValue("U_PrdEntry", dbs_Detail.Size - 1, ErpDr(ii).Item("流程单号"))
                                        dbs_Detail.SetValue("U_ProDocNo", dbs_Detail.Size - 1, ErpDr(ii).Item("订单编号"))
                                        dbs_Detail.SetValue("U_ProLine", dbs_Detail.Size - 1, ErpDr(ii).Item("行号"))
                                        dbs_Detail.SetValue("U_ItemCode", dbs_Detail.Size - 1, ErpDr(ii).Item("物料编码"))
                                        dbs_Detail.SetValue("U_ItemName", dbs_Detail.Size - 1, ErpDr(ii).Item("物料描述"))
                                        dbs_Detail.SetValue("U_ItemGG", dbs_Detail.Size - 1, ErpDr(ii).Item("规格型号"))
                                        ' The detail quantity starts as the suggested remaining
                                        ' quantity computed in the query, not the planned
                                        ' quantity.
                                        dbs_Detail.SetValue("U_Quantity", dbs_Detail.Size - 1, ErpDr(ii).Item("建议数量"))
                                        dbs_Detail.SetValue("U_OnHand", dbs_Detail.Size - 1, ErpDr(ii).Item("存货量"))
                                        dbs_Detail.SetValue("U_PlannedQty", dbs_Detail.Size - 1, ErpDr(ii).Item("计划数量"))
                                        ' U_CmpltQty receives the issued quantity from
                                        ' WOR1.IssuedQty.
                                        dbs_Detail.SetValue("U_CmpltQty", dbs_Detail.Size - 1, ErpDr(ii).Item("已发料"))
                                        dbs_Detail.SetValue("U_WhsCode", dbs_Detail.Size - 1, ErpDr(ii).Item("仓库"))
                                        dbs_Detail.SetValue("U_TWhsCode", dbs_Detail.Size - 1, ErpDr(ii).Item("线边库"))
                                        dbs_Detail.SetValue("U_OP", dbs_Detail.Size - 1, ErpDr(ii).Item("工序"))
                                        dbs_Detail.SetValue("U_OPName", dbs_Detail.Size - 1, ErpDr(ii).Item("工序描述"))
                                        dbs_Detail.SetValue("U_UnitMsr", dbs_Detail.Size - 1, ErpDr(ii).Item("库存单位"))
                                    Next

                                    ' Renumbers VisOrder as 1..Size so the matrix row numbers stay
                                    ' continuous after an append or a clear.
                                    For i As Integer = 0 To dbs_Detail.Size - 1 Step +1
                                        dbs_Detail.SetValue("VisOrder", i, i + 1)
                                    Next
                                    ' The detail data source was edited directly, so the matrix
                                    ' has to be reloaded from it to show the rows.
                                    Mat.LoadFromDataSource()
                                    ' Marks header row 0 with a remark saying the document was
                                    ' built from the selected lines.
                                    dbs_Head.SetValue("U_Remark", 0, "基于 流程单号.")
                                End If
                            Catch ex As Exception
                                ' On failure the message is shown and the picker stays open,
                                ' because the Return skips the Close below.
                                SboApplication.SetStatusBarMessage("数据加载失败! - " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Return
                            End Try
                            ' Closing fires et_FORM_CLOSE, which removes this picker from the form
                            ' maps.
                            oForm.Close()
                        Else
                            If rs.Count = 0 Then
                                SboApplication.SetStatusBarMessage("请选择数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            End If
                        End If
                    ElseIf pVal.ItemUID = "DataLoad" And pVal.BeforeAction = False Then
                        ' "DataLoad" runs the search and binds the result to the grid.
                        Dim Sql, PSql, SlpSql As String
                        Sql = ""
                        PSql = ""
                        SlpSql = ""
                        Dim DocNum, QtyFilter, ItemGG, ItemCode, PlFFDate, PlFTDate, DocUser, UseSign, DocUserV, OPName, OPCode, ItemName As String
                        QtyFilter = ""
                        Dim WorkOrderDr() As DataRow
                        Dim DoType As String
                        DocNum = Trim(oForm.Items.Item("ProdEntry").Specific.String)
                        ItemGG = Trim(oForm.Items.Item("ItemGG").Specific.String)
                        ItemCode = Trim(oForm.Items.Item("ItemCode").Specific.String)
                        OPName = Trim(oForm.Items.Item("OPName").Specific.String)
                        ItemName = Trim(oForm.Items.Item("ItemName").Specific.String)
                        OPCode = Trim(oForm.Items.Item("OPCode").Specific.String)
                        PlFFDate = Trim(oForm.Items.Item("PlFFDate").Specific.String)
                        PlFTDate = Trim(oForm.Items.Item("PlFTDate").Specific.string)
                        ' The user filter comes from the selected combo value, not from typed
                        ' text.
                        DocUser = Trim(oForm.Items.Item("DocUser").Specific.Selected.Value)

                        oBaseForm = SboApplication.Forms.Item(Module_FormModuleHas(pVal.FormUID))
                        ' The opener's DocType sets the quantity filter. "B" keeps lines whose
                        ' applied quantity has reached the planned quantity, "A" keeps lines still
                        ' short of it, and any other value adds no quantity filter.
                        DoType = Trim(oBaseForm.Items.Item("DocType").Specific.Selected.Value)
                        If DoType = "B" Then
                            QtyFilter = " and  isnull(U_AppQty,0) >= t1.PlannedQty "
                        ElseIf DoType = "A" Then
                            QtyFilter = "  and isnull(U_AppQty,0) < t1.PlannedQty "
                        End If
                        ' "999" in the user combo counts as all users, the same as blank.
                        If DocUser <> "" And DocUser <> "999" Then
                            ' Each text filter doubles single quotes before being placed inside a
                            ' quoted SQL literal. Exact-match fields use "=" and the description
                            ' fields use LIKE with wildcards on both sides.
                            PSql = PSql & " and t0.UserSign= '" & Replace(DocUser, "'", "''") & "'"
                        End If
                        If DocNum <> "" Then
                            PSql = PSql & " and t0.DocEntry= '" & Replace(DocNum, "'", "''") & "'"
                        End If
                        If ItemGG <> "" Then
                            PSql = PSql & " and t2.U_ItemGG like '%" & Replace(ItemGG, "'", "''") & "%'"
                        End If
                        If ItemCode <> "" Then
                            ' The item code field filters on the order header's SupplCode, the
                            ' same column shown as 流程单号, and not on any ItemCode column.
                            PSql = PSql & " and t0.SupplCode = '" & Replace(ItemCode, "'", "''") & "'"
                        End If
                        If ItemName <> "" Then
                            PSql = PSql & " and t2.ItemName like '%" & Replace(ItemName, "'", "''") & "%'"
                        End If
                        If OPCode <> "" Then
                            PSql = PSql & " and t1.U_OP = '" & Replace(OPCode, "'", "''") & "'"
                        End If
                        If OPName <> "" Then
                            PSql = PSql & " and t1.U_OPName like '%" & Replace(OPName, "'", "''") & "%'"
                        End If
                        ' Lists component lines of released orders (Status 'R') of type P or S
                        ' that are stock items, manually issued and have U_PRType 'A' or null. The
                        ' "--" comments out only the rest of that SQL line. vbCrLf ends it, so
                        ' QtyFilter, PSql and the last condition still apply. When DoType is 'B',
                        ' the last condition reduces to 1>0 and the suggested quantity to 0.
                        ' Otherwise the remaining quantity must be positive. t10 takes the first
                        ' operation by u_oporder of the product's 'V1' routing, matched on
                        ' ItemCode + 'V1'. Rows are sorted newest order first.
                        Sql = "select t0.SupplCode 流程单号,t0.DocEntry as [订单编号], " & vbLf & _
                                    "		t1.LineNum as [行号], " & vbLf & _
                                    "		t4.USER_CODE as [制单], " & vbLf & _
                                    "		t1.U_OP as [工序], " & vbLf & _
                                    "		t1.U_OPName as [工序描述], " & vbLf & _
                                    "		t1.ItemCode as [物料编号], " & vbLf & _
                                    "		t2.ItemName as [物料描述], " & vbLf & _
                                    "		t2.U_ItemGG 规格型号, " & vbLf & _
                                    "		t2.U_OldCode as [参考编号], " & vbLf & _
                                  "		t3.Name as [负责人], " & vbLf & _
                                    "		case when '" & DoType & "' = 'B' then 0 else case isnull(t2.U_IsINT,'B') when 'A' then ceiling(t1.PlannedQty - isnull(t1.U_AppQty,0.00)) else t1.PlannedQty - isnull(t1.U_AppQty,0.00) end end as [建议数量], " & vbLf & _
                                    "		t5.OnHand as [存货量], " & vbLf & _
                                    "		t1.PlannedQty as [计划数量], " & vbLf & _
                                    "		t1.BaseQty as [基本数量], " & vbLf & _
                                    "		t1.IssuedQty as [已发料], " & vbLf & _
                                    "		t1.U_AppQty as [已申请], " & vbLf & _
                                    "		t10.U_OPName as [工序描述2], " & vbLf & _
                                    "		t1.wareHouse as [仓库], " & vbLf & _
                                    "		t1.U_PrdWhsCode as [线边库], " & vbLf & _
                                    "		t6.Name as [一级分类],  " & vbLf & _
                                    "		t7.Name as [二级分类],  " & vbLf & _
                                    "		t8.Name as [三级分类],  " & vbLf & _
                                    "		t9.Name as [参考分类],  " & vbLf & _
                                    "		t0.ItemCode as [产品编号], " & vbLf & _
                                    "		t11.ItemName as [产品描述] " & vbLf & _
                                "from OWOR t0 " & vbLf & _
                                    "	inner join WOR1 t1 on t0.DocEntry = t1.DocEntry  " & vbLf & _
                                    "	inner join OITM t2 on t2.ItemCode = t1.ItemCode " & vbLf & _
                                    "	left join [@SJ_ITPC] t3 on t3.Code = t2.U_ItpcCode " & vbLf & _
                                    "	left join OUSR t4 on t4.USERID = t0.UserSign  " & vbLf & _
                                    "	inner join OITW t5 on t5.itemcode = t1.ItemCode and t5.WhsCode = t1.wareHouse" & vbLf & _
                                    "	left join [@SJ_ICCA] t6 on t6.Code = t2.U_CateA " & vbLf & _
                                    "	left join [@SJ_ICCA] t7 on t7.Code = t2.U_CateB  " & vbLf & _
                                    "	left join [@SJ_ICCA] t8 on t8.Code = t2.U_CateC   " & vbLf & _
                                    "	left join [@SJ_BACT] t9 on t9.Code = t2.U_CardClas  " & vbLf & _
                                    "	left join (	select *  " & vbLf & _
                                                    "				from (	select iat0.Code,iat0.U_ItemCode,iat1.U_OPCode,iat1.U_OPName,ROW_NUMBER() over(partition by iat0.Code order by iat1.u_oporder) as rowNO  " & vbLf & _
                                                    "						from [@SJ_MMSROUM] iat0 inner join [@SJ_MMSROUT] iat1 on iat0.Code = iat1.Code  " & vbLf & _
                                                    "						where iat0.U_BOMVer = 'V1' " & vbLf & _
                                                    "						group by iat0.Code,iat0.U_ItemCode,iat1.U_OPCode,iat1.U_OPName,iat1.u_oporder " & vbLf & _
                                                    "						) ibt0  " & vbLf & _
                                                    "				where ibt0.rowNO = 1 " & vbLf & _
                                                    "				) t10 on t10.Code = t0.ItemCode + N'V1'  " & vbLf & _
                                    "	inner join OITM t11 on t11.ItemCode = t0.ItemCode " & vbLf & _
                                    "	left join [@SJ_MMSOPRE] t12 on t12.Code = t1.U_OP " & vbLf & _
                                "where (t0.Type = 'P' OR t0.Type = 'S' )  and t2.InvntItem = 'Y'  and t0.Status  ='R' and T1.IssueType = 'M'  and isnull(t1.U_PRType,'A')='A' -- and isnull(t12.U_IsPR,'N')='N' " & vbCrLf & _
                                "                                    " & QtyFilter & SlpSql & PSql & vbLf & _
                                " and case when '" & DoType & "' = 'B' then 1 else case isnull(t2.U_IsINT,'B') when 'A' then ceiling(t1.PlannedQty - isnull(t1.U_AppQty,0.00)) else t1.PlannedQty - isnull(t1.U_AppQty,0.00) end end>0" & vbLf & _
                                "order by t0.DocEntry DESC,t1.U_OP,t1.LineNum "
                        ' Runs the query once only to test for rows; the grid's data table then
                        ' runs the same SQL again to fill itself.
                        WorkOrderDr = PublicClass.PublicFun.Get_DataRow(Sql, Connection, "")
                        If WorkOrderDr.Length > 0 Then
                            ' Freezes the form so binding and column setup do not redraw it
                            ' repeatedly. It is unfrozen after the link setup.
                            oForm.Freeze(True)
                            Dim Grid As SAPbouiCOM.Grid
                            Grid = oForm.Items.Item("Grid").Specific
                            oForm.DataSources.DataTables.Item("DataTable")
                            oForm.DataSources.DataTables.Item(0).ExecuteQuery(Sql)
                            Grid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            For i As Integer = 0 To Grid.Columns.Count - 1 Step +1
                                ' Makes every column sortable. This is why the Select handler maps
                                ' grid rows to data-table rows.
                                Grid.Columns.Item(i).TitleObject.Sortable = True
                            Next
                            ' Adds link arrows using SAP Business One object types: 202 for
                            ' production orders, 4 for items, 64 for warehouses.
                            CObj(Grid.Columns.Item("订单编号")).LinkedObjectType = "202"
                            CObj(Grid.Columns.Item("产品编号")).LinkedObjectType = "4"
                            CObj(Grid.Columns.Item("物料编号")).LinkedObjectType = "4"
                            CObj(Grid.Columns.Item("仓库")).LinkedObjectType = "64"
                            CObj(Grid.Columns.Item("线边库")).LinkedObjectType = "64"
                            oForm.Freeze(False)

                        Else
                            ' With no match, the grid is bound and cleared so rows from an earlier
                            ' search are not left on screen to be selected.
                            SboApplication.SetStatusBarMessage("未找到数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            Dim grid As SAPbouiCOM.Grid
                            grid = oForm.Items.Item("Grid").Specific
                            grid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            grid.DataTable.Clear()
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    ' Cleans up before the form closes. It removes the entry keyed by the opener's
                    ' UID from Form_ModuleHas and this picker's own entry from
                    ' Module_FormModuleHas. The ContainsKey check skips cleanup when no mapping
                    ' was registered.
                    If pVal.BeforeAction = True Then
                        If Module_FormModuleHas.ContainsKey(pVal.FormUID) Then
                            Form_ModuleHas.Remove(Module_FormModuleHas(pVal.FormUID).ToString)
                            Module_FormModuleHas.Remove(pVal.FormUID)
                        End If
                    End If
            End Select
        Catch ex As Exception
            ' Any exception from the handlers above shows its full text in the status bar.
            ' BubbleEvent is left unchanged, so the event still proceeds.
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub
    ''' <summary>
    ''' The picker handles no menu events; the override exists only to satisfy BaseForm.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

    End Sub
End Class
End Namespace
