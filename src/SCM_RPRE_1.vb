' Lets a user search open internal sales order lines, pick some of them in a grid, and copy them
' into the line table and header of the form that opened this picker. A click on DataLoad builds a
' filtered query over the sales orders here and the matching purchase orders in the database named
' by ADM1.GlblLocNum. It fills the grid from that query and makes its columns sortable. A click on
' Select validates the chosen rows, appends them to the target form's line data source, renumbers
' and totals the lines, reloads the matrix and closes the picker.
' GlobalObject.Module_FormModuleHas links this form's UID to the target form, and closing this
' form removes that link.
Namespace MMS
''' <summary>
''' Picker form handler. All of its work is in ItemEvent, which dispatches on event type and item
''' UID. It acts only after the action (BeforeAction = False), except on form close.
''' </summary>
Public Class SCM_RPRE_1 : Inherits BaseForm
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oFmsForm As SAPbouiCOM.Form
        Dim Sql As String
        Dim dtres As System.Data.DataRow()
        Dim Where As String = ""
        Dim GlblLocNum As String = ""
        ' The linked database name is looked up on every item event, before the event type is
        ' checked. With no ADM1 row, a status message asks for that database to be chosen and the
        ' handler returns, so neither loading, selecting nor the close cleanup below runs.
        Sql = " select GlblLocNum from ADM1 "
        dtres = PublicClass.PublicFun.Get_DataRow(Sql, GlobalObject.Connection, "")
        If dtres.Length > 0 Then GlblLocNum = dtres(0)(0) Else GlobalObject.SboApplication.SetStatusBarMessage("请选择维护内部交易的数据库名！", SAPbouiCOM.BoMessageTime.bmt_Short, True) : Exit Sub


        ' The grid is resolved here once per event; the Select branch reads it again from the same
        ' form.
        oFmsForm = GlobalObject.SboApplication.Forms.Item(FormUID)
        Dim MGrid As SAPbouiCOM.Grid

        MGrid = oFmsForm.Items.Item("Grid").Specific
        Select Case pVal.EventType
            Case SAPbouiCOM.BoEventTypes.et_CLICK
                If pVal.ItemUID = "DataLoad" And pVal.BeforeAction = False Then
                    ' Filter values come from the picker's edit fields, trimmed; an empty field
                    ' adds no condition.
                    Dim DocEntry_M, DocEntry_O, ItemCode_M, SubCatNum_M, CardCode As String
                    Dim ItemGG_M, CardName As String
                    '获取条件值
                    DocEntry_M = Trim(oFmsForm.Items.Item("DocEntry").Specific.String)
                    DocEntry_O = Trim(oFmsForm.Items.Item("FDocEntry").Specific.String)
                    ItemCode_M = Trim(oFmsForm.Items.Item("ItemCode").Specific.String)
                    SubCatNum_M = Trim(oFmsForm.Items.Item("SubCatNum").Specific.String)
                    ItemGG_M = Trim(oFmsForm.Items.Item("ItemGG").Specific.String)
                    CardCode = Trim(oFmsForm.Items.Item("CardCode").Specific.String)
                    CardName = Trim(oFmsForm.Items.Item("CardName").Specific.String)
                    '拼接查询条件
                    If DocEntry_M <> "" Then
                        ' Each filled field appends an " and ..." clause, with single quotes
                        ' doubled so the value stays inside its literal. The document number must
                        ' match exactly, while every other field is a contains match; e.g.
                        ' ItemCode "A1" becomes t1.ItemCode like '%A1%'. The clauses are appended
                        ' after a WHERE that already has conditions, so the leading "and" always
                        ' joins cleanly.
                        Where = Where & " and t0.DocNum = '" & Replace(DocEntry_M, "'", "''") & "'"
                    End If
                    If DocEntry_O <> "" Then
                        Where = Where & " and t1.U_CardSO like '%" & Replace(DocEntry_O, "'", "''") & "%'"
                    End If
                    If ItemCode_M <> "" Then
                        Where = Where & " and t1.ItemCode like '%" & Replace(ItemCode_M, "'", "''") & "%'"
                    End If
                    If SubCatNum_M <> "" Then
                        Where = Where & " and t1.SubCatNum like '%" & Replace(SubCatNum_M, "'", "''") & "%'"
                    End If
                    If ItemGG_M <> "" Then
                        Where = Where & " and t5.U_ItemGG like '%" & Replace(ItemGG_M, "'", "''") & "%'"
                    End If
                    If CardCode <> "" Then
                        Where = Where & " and t0.U_CCardCode like '%" & Replace(CardCode, "'", "''") & "%'"
                    End If
                    If CardName <> "" Then
                        Where = Where & " and t0.U_CCardName like '%" & Replace(CardName, "'", "''") & "%'"
                    End If
                    ' Rows are internal (U_IsNB = 'Y'), uncancelled sales order lines with
                    ' OpenCreQty above zero. The purchase order line in the GlblLocNum database is
                    ' matched on U_BaseNum, U_BaseLine and U_BaseType; because t3i.CANCELED = 'N'
                    ' is tested in the WHERE, only lines with an uncancelled matching purchase
                    ' order are listed. 可交订单数量 = Quantity − U_YNBQty, 可交备品数量 = U_YPQTY −
                    ' U_YNBYPQty, and 数量 is their sum. For example, Quantity 100, U_YPQTY 5,
                    ' U_YNBQty 30 and U_YNBYPQty 2 give 70, 3 and 73. Stock comes from the
                    ' customer's U_NBWhsCode warehouse.
                    Sql = "select isnull(t0.U_CCardCode,'') 外部客户代码,isnull(t0.U_CCardName,'') 外部客户名称,isnull(t1.U_CardSO,'') 客户销售订单,isnull(t1.U_CardPO,'') 客户采购订单,t1.U_Remark 备注,t0.DocNum 内部销售订单,
                                isnull(t1.U_TP,'') 终端客户,isnull(t1.SubCatNum,'') 对应代码,t1.ItemCode 物料编号,isnull(t5.U_ItemGG,'') 规格型号,t1.Dscription 物料描述,t1.Quantity 订单数量,--t1.OpenCreQty 未清数量,
                                t1.Quantity + Isnull(t1.U_YPQTY,0)- Isnull(t1.U_YNBQty,0) - isnull(t1.U_YNBYPQty,0) '数量',t1.Quantity - Isnull(t1.U_YNBQty,0)  '可交订单数量',Isnull(t1.U_YPQTY,0)  - Isnull(t1.U_YNBYPQty,0) '可交备品数量',
                                t4.OnHand 内部交易仓库存量,t1.Price 内部销售未税单价,t1.VatGroup 税码,t1.PriceAfVAT 内部销售含税单价 ,t0.DocDate 订单日期,t1.ShipDate 交货日期,isnull(t0.U_SalDoc,'') 外部销售订单,
                                isnull(t0.NumAtCard,'') 外部客户订单编号,isnull(t1.U_BaseLine,'') 外部销售行,t1.LineNum 内部销售行,isnull(t3.DocEntry,'') 内部采购订单,isnull(t3.LineNum,'') 内部采购行,
                                t0.CardCode 内部客户代码,t0.CardName 内部客户名称,isnull(t0.U_SCardCode,'') 内部供应商代码,isnull(t0.U_SCardName,'') 内部供应商名称,isnull(t2.U_NBWhsCode,'') 仓库
                            from ORDR t0 left join RDR1 t1 on t0.DocEntry=t1.DocEntry
                            left join [" & GlblLocNum & "].dbo.POR1 t3 on t3.U_BaseNum=t1.U_BaseNum and t1.U_BaseLine=t3.U_BaseLine and t3.U_BaseType=t1.U_BaseType
                            left join [" & GlblLocNum & "].dbo.OPOR t3i on t3.DocEntry=t3i.DocEntry 
                            left join OCRD t2 on t0.CardCode=t2.CardCode
                            left join OITW t4 on t1.ItemCode=t4.ItemCode and t4.WhsCode=t2.U_NBWhsCode
                            left join OITM t5 on t1.ItemCode=t5.ItemCode
                            where isnull(t0.U_IsNB,'N')='Y' and t0.CANCELED='N' and t3i.CANCELED='N' and t1.OpenCreQty>0    " & Where

                    dtres = PublicClass.PublicFun.Get_DataRow(Sql, GlobalObject.Connection, "")
                    ' The query runs once through Get_DataRow only to test for rows; the grid is
                    ' filled by a second run of the same text.
                    If dtres.Length > 0 Then
                        Try
                            ' Freezing stops the form from redrawing while the grid is rebuilt;
                            ' the Finally below always unfreezes it, even when loading throws.
                            oFmsForm.Freeze(True)
                            ' The grid is bound to the form's "DataTable" before ExecuteQuery runs
                            ' on data table 0. The result columns therefore carry the query's
                            ' aliases, which the Select branch reads by name.
                            MGrid.DataTable = oFmsForm.DataSources.DataTables.Item("DataTable")
                            oFmsForm.DataSources.DataTables.Item(0).ExecuteQuery(Sql)

                            ' Column setup errors are swallowed, so a missing column does not
                            ' discard rows that are already loaded.
                            Try
                                ' Object type 17 gives the internal sales order number a link
                                ' arrow to the sales order.
                                CObj(MGrid.Columns.Item("内部销售订单")).LinkedObjectType = "17"
                                MGrid.Columns.Item("外部客户代码").Visible = "2"
                                MGrid.Columns.Item("内部客户代码").Visible = "2"
                                Dim x As Int32
                                ' Every column is made sortable from its header.
                                For x = 0 To MGrid.Columns.Count - 1
                                    MGrid.Columns.Item(x).TitleObject.Sortable = True '设置排序
                                Next
                            Catch ex As Exception

                            End Try
                        Catch ex As Exception
                            GlobalObject.SboApplication.MessageBox(ex.ToString, 1, "Ok", "", "")
                        Finally
                            oFmsForm.Freeze(False)
                        End Try
                    Else
                        ' When nothing matches, the grid keeps its previous contents and
                        ' BubbleEvent is set to False.
                        GlobalObject.SboApplication.SetStatusBarMessage("当前条件未找到数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        BubbleEvent = False
                    End If
                ElseIf pVal.ItemUID = "Select" And pVal.BeforeAction = False Then
                    Dim dbRow As Integer
                    Dim ItemCodeString As String = ""
                    Dim oform As SAPbouiCOM.Form '定义表单
                    Dim M_DataSource, M_DataSource1 As SAPbouiCOM.DBDataSource '定义数据源
                    Dim Matrix As SAPbouiCOM.Matrix '定义矩阵
                    Dim mRows As SAPbouiCOM.SelectedRows
                    Dim ItemList As New Hashtable
                    Dim Price_Dic As New Hashtable
                    Dim BaseLine_Dic As New Hashtable
                    Dim BasePrice As String = "("
                    Dim Index As Integer
                    Dim CardCode As String = ""
                    Dim CardName As String = ""
                    ' The target form UID comes from the map entry keyed by this picker's UID.
                    ' @SJ_MMSRPRE1 receives the copied lines, and @SJ_MMSRPRE holds the header.
                    oform = GlobalObject.SboApplication.Forms.Item(GlobalObject.Module_FormModuleHas(pVal.FormUID)) '获取新窗体UID
                    M_DataSource = oform.DataSources.DBDataSources.Item("@SJ_MMSRPRE1") '获取数据源
                    M_DataSource1 = oform.DataSources.DBDataSources.Item("@SJ_MMSRPRE") '获取数据源
                    Matrix = oform.Items.Item("Mat").Specific '获取矩阵
                    MGrid = oFmsForm.Items.Item("Grid").Specific
                    ' Rows are read in selection order and converted with GetDataTableRowIndex, so
                    ' sorting the grid does not change which data table row gets copied.
                    mRows = MGrid.Rows.SelectedRows '获取选中的行
                    If mRows.Count > 0 Then
                        GlobalObject.SboApplication.SetStatusBarMessage("正在加载数据，请稍后...!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        ' Validation runs before anything is written. Every selected row must
                        ' carry an internal sales order and share the external customer code of
                        ' the first selected row. A failure returns without touching the target
                        ' form and leaves the picker open.
                        For Index = 0 To mRows.Count - 1 '遍历选中行索引
                            If Trim(MGrid.DataTable.GetValue("内部销售订单", MGrid.GetDataTableRowIndex(mRows.Item(Index, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))) = "" Then
                                GlobalObject.SboApplication.SetStatusBarMessage("您选择的行数据中，未发现有效的内部销售订单，请检查数据!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If
                            If Trim(MGrid.DataTable.GetValue("外部客户代码", MGrid.GetDataTableRowIndex(mRows.Item(Index, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))) <> Trim(MGrid.DataTable.GetValue("外部客户代码", MGrid.GetDataTableRowIndex(mRows.Item(0, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))) Then
                                GlobalObject.SboApplication.SetStatusBarMessage("您选择的行数据中，发现有多个外部客户，请检查数据!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If
                        Next
                        Try
                            '到入之前验证客户档案是否一致
                            Dim MNum As Integer = 0
                            Dim mRow As Integer
                            If Matrix.VisualRowCount = 1 Then
                                If Matrix.Columns.Item("ItemCode").Cells.Item(1).Specific.string = "" Then
                                    mRow = 1
                                Else
                                    mRow = Matrix.VisualRowCount + 1
                                End If
                            Else
                                mRow = Matrix.VisualRowCount + 1
                            End If
                            ' The loop bounds are fixed at entry from the current Size. For
                            ' example, with Size 3 and two selected rows, Index runs from 3 to 4,
                            ' even though InsertRecord grows Size inside the loop.
                            For Index = M_DataSource.Size To M_DataSource.Size + mRows.Count - 1 '加载到矩阵
                                ' If the table is empty, or its last record has an item code, a
                                ' record is appended first. A last record with a blank item code
                                ' is left in place. The cleanup pass after the loop removes blank
                                ' records that are not last.
                                If M_DataSource.Size = 0 Then
                                    M_DataSource.InsertRecord(M_DataSource.Size)
                                ElseIf M_DataSource.Size > 0 Then
                                    If M_DataSource.GetValue("U_ItemCode", M_DataSource.Size - 1) = "" Then

                                    Else
                                        M_DataSource.InsertRecord(M_DataSource.Size)
                                    End If
                                End If
                                ' Customer code and name are carried through the loop, so the
                                ' header gets the values of the last copied row. The comparison
                                ' against the previous row repeats the validation done earlier.
                                CardCode = Trim(MGrid.DataTable.GetValue("外部客户代码", MGrid.GetDataTableRowIndex(mRows.Item(MNum, SAPbouiCOM.BoOrderType.ot_SelectionOrder))))
                                CardName = Trim(MGrid.DataTable.GetValue("外部客户名称", MGrid.GetDataTableRowIndex(mRows.Item(MNum, SAPbouiCOM.BoOrderType.ot_SelectionOrder))))
                                If MNum = 0 Then
                                    CardCode = Trim(MGrid.DataTable.GetValue("外部客户代码", MGrid.GetDataTableRowIndex(mRows.Item(MNum, SAPbouiCOM.BoOrderType.ot_SelectionOrder))))
                                    CardName = Trim(MGrid.DataTable.GetValue("外部客户名称", MGrid.GetDataTableRowIndex(mRows.Item(MNum, SAPbouiCOM.BoOrderType.ot_SelectionOrder))))
                                Else
                                    If CardCode <> Trim(MGrid.DataTable.GetValue("外部客户代码", MGrid.GetDataTableRowIndex(mRows.Item(MNum, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))) Then
                                        GlobalObject.SboApplication.SetStatusBarMessage("您选择的行数据中，发现有多个外部客户，请检查数据!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                        BubbleEvent = False
                                        Exit Sub
                                    End If
                                    CardCode = Trim(MGrid.DataTable.GetValue("外部客户代码", MGrid.GetDataTableRowIndex(mRows.Item(MNum, SAPbouiCOM.BoOrderType.ot_SelectionOrder))))
                                    CardName = Trim(MGrid.DataTable.GetValue("外部客户名称", MGrid.GetDataTableRowIndex(mRows.Item(MNum, SAPbouiCOM.BoOrderType.ot_SelectionOrder))))
                                End If
                                ' Each SetValue copies one named grid column into the new record.
                                ' U_Qty takes the combined quantity, U_DocQty and U_ODLNQty both
                                ' take the order quantity, and U_DocYPQty and U_ODLNYPQty both
                                ' take the spare quantity.
                                M_DataSource.InsertRecord(Index)
                                M_DataSource.SetValue("U_ItemCode", Index, Trim(MGrid.DataTable.GetValue("物料编号", MGrid.GetDataTableRowIndex(mRows.Item(MNum, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))))  '物料号
                                M_DataSource.SetValue("U_ItemName", Index, Trim(MGrid.DataTable.GetValue("物料描述", MGrid.GetDataTableRowIndex(mRows.Item(MNum, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))))  '物料描述
                                M_DataSource.SetValue("U_ItemGG", Index, Trim(MGrid.DataTable.GetValue("规格型号", MGrid.GetDataTableRowIndex(mRows.Item(MNum, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))))   '规格
                                M_DataSource.SetValue("U_SItemCode", Index, Trim(MGrid.DataTable.GetValue("对应代码", MGrid.GetDataTableRowIndex(mRows.Item(MNum, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))))
                                M_DataSource.SetValue("U_CardSO", Index, Trim(MGrid.DataTable.GetValue("客户销售订单", MGrid.GetDataTableRowIndex(mRows.Item(MNum, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))))
                                M_DataSource.SetValue("U_Qty", Index, Trim(MGrid.DataTable.GetValue("数量", MGrid.GetDataTableRowIndex(mRows.Item(MNum, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))))   '数量
                                M_DataSource.SetValue("U_ODLNQty", Index, Trim(MGrid.DataTable.GetValue("可交订单数量", MGrid.GetDataTableRowIndex(mRows.Item(MNum, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))))   '数量
                                M_DataSource.SetValue("U_ODLNYPQty", Index, Trim(MGrid.DataTable.GetValue("可交备品数量", MGrid.GetDataTableRowIndex(mRows.Item(MNum, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))))   '数量
                                M_DataSource.SetValue("U_DocQty", Index, Trim(MGrid.DataTable.GetValue("可交订单数量", MGrid.GetDataTableRowIndex(mRows.Item(MNum, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))))   '数量
                                M_DataSource.SetValue("U_DocYPQty", Index, Trim(MGrid.DataTable.GetValue("可交备品数量", MGrid.GetDataTableRowIndex(mRows.Item(MNum, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))))   '数量
                                M_DataSource.SetValue("U_Price", Index, Trim(MGrid.DataTable.GetValue("内部销售含税单价", MGrid.GetDataTableRowIndex(mRows.Item(MNum, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))))   '单价
                                M_DataSource.SetValue("U_PriceBefDi", Index, Trim(MGrid.DataTable.GetValue("内部销售未税单价", MGrid.GetDataTableRowIndex(mRows.Item(MNum, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))))   '单价
                                M_DataSource.SetValue("U_VatGroup", Index, Trim(MGrid.DataTable.GetValue("税码", MGrid.GetDataTableRowIndex(mRows.Item(MNum, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))))
                                M_DataSource.SetValue("U_WhsCode", Index, Trim(MGrid.DataTable.GetValue("仓库", MGrid.GetDataTableRowIndex(mRows.Item(MNum, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))))
                                ' U_BaseEntry and U_BaseNum both receive the internal sales order
                                ' DocNum. U_BaseLine takes the sales order LineNum, and U_BaseType
                                ' is fixed to 17.
                                M_DataSource.SetValue("U_BaseEntry", Index, Trim(MGrid.DataTable.GetValue("内部销售订单", MGrid.GetDataTableRowIndex(mRows.Item(MNum, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))))
                                M_DataSource.SetValue("U_BaseNum", Index, Trim(MGrid.DataTable.GetValue("内部销售订单", MGrid.GetDataTableRowIndex(mRows.Item(MNum, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))))
                                M_DataSource.SetValue("U_BaseLine", Index, Trim(MGrid.DataTable.GetValue("内部销售行", MGrid.GetDataTableRowIndex(mRows.Item(MNum, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))))
                                M_DataSource.SetValue("U_BaseType", Index, "17")
                                ' The matched purchase order and line from the linked database,
                                ' and the external sales order and line, are stored with each
                                ' record.
                                M_DataSource.SetValue("U_PODoc", Index, Trim(MGrid.DataTable.GetValue("内部采购订单", MGrid.GetDataTableRowIndex(mRows.Item(MNum, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))))
                                M_DataSource.SetValue("U_POLine", Index, Trim(MGrid.DataTable.GetValue("内部采购行", MGrid.GetDataTableRowIndex(mRows.Item(MNum, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))))
                                M_DataSource.SetValue("U_SalDoc", Index, Trim(MGrid.DataTable.GetValue("外部销售订单", MGrid.GetDataTableRowIndex(mRows.Item(MNum, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))))
                                M_DataSource.SetValue("U_SalLine", Index, Trim(MGrid.DataTable.GetValue("外部销售行", MGrid.GetDataTableRowIndex(mRows.Item(MNum, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))))
                                M_DataSource.SetValue("U_CCardCode", Index, Trim(MGrid.DataTable.GetValue("外部客户代码", MGrid.GetDataTableRowIndex(mRows.Item(MNum, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))))
                                M_DataSource.SetValue("U_CCardName", Index, Trim(MGrid.DataTable.GetValue("外部客户名称", MGrid.GetDataTableRowIndex(mRows.Item(MNum, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))))
                                MNum = MNum + 1
                            Next
                            ' Header record 0 gets the external customer; since all copied rows
                            ' share one code, the last row's values serve for all.
                            M_DataSource1.SetValue("U_CCardCode", 0, CardCode)
                            M_DataSource1.SetValue("U_CCardName", 0, CardName)

                            ' In the cleanup pass, records with a blank item code are removed
                            ' unless they are last, and dbRow advances only on kept records so the
                            ' next record shifts into its place. VisOrder is renumbered from 1,
                            ' and BuydocTotal sums the tax-inclusive price times U_Qty; e.g. 11.3
                            ' × 73 = 824.9 for one line.
                            Dim BuydocTotal As Double = 0
                            dbRow = 0
                            If M_DataSource.Size > 0 Then '删除值为空的行
                                While dbRow < M_DataSource.Size
                                    If dbRow <> M_DataSource.Size - 1 AndAlso Trim(M_DataSource.GetValue("U_ItemCode", dbRow)) = "" Then
                                        M_DataSource.RemoveRecord(dbRow)
                                    Else
                                        '重新构建Line ID
                                        M_DataSource.SetValue("VisOrder", dbRow, dbRow + 1)
                                        BuydocTotal += M_DataSource.GetValue("U_Price", dbRow) * M_DataSource.GetValue("U_Qty", dbRow)
                                        dbRow = dbRow + 1
                                    End If
                                End While
                            ElseIf M_DataSource.Size = 1 Then
                                M_DataSource.SetValue("VisOrder", Index - 1, 1)
                            End If
                            ' The matrix shows only what is loaded from the data source, so this
                            ' reload must follow all record edits.
                            Matrix.LoadFromDataSource()
                            Try

                                ' A failure to set the header total is ignored, so the loaded
                                ' lines still stand.
                                M_DataSource1.SetValue("U_DocTotal", 0, BuydocTotal)
                            Catch ex As Exception

                            End Try
                            GlobalObject.SboApplication.SetStatusBarMessage("加载完毕!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        Catch ex As Exception
                            ' Errors during loading are shown in the status bar; records already
                            ' inserted stay in the data source.
                            GlobalObject.SboApplication.SetStatusBarMessage("ex - " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        Finally
                            ' The picker closes after both a successful and a failed copy,
                            ' including the Exit Sub in Catch; errors from closing are ignored.
                            Try
                                oFmsForm.Close()
                            Catch ex As Exception

                            End Try
                        End Try
                    ElseIf mRows.Count = 0 Then
                        ' With no selection, only a status message is shown and the picker stays
                        ' open.
                        GlobalObject.SboApplication.SetStatusBarMessage("请选择数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                    Else
                    End If
                Else
                End If
            Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                ' Before this form closes, both map entries are removed. The Form_ModuleHas entry
                ' is keyed by the target form's UID, which is read from Module_FormModuleHas, so
                ' it must be removed before that entry goes.
                If pVal.BeforeAction = True Then
                    If GlobalObject.Module_FormModuleHas.ContainsKey(pVal.FormUID) Then
                        GlobalObject.Form_ModuleHas.Remove(GlobalObject.Module_FormModuleHas(pVal.FormUID).ToString)
                        GlobalObject.Module_FormModuleHas.Remove(pVal.FormUID)
                    End If
                End If

        End Select
    End Sub
    ''' <summary>
    ''' Menu events are accepted without action, leaving BubbleEvent as passed in.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

    End Sub
End Class
End Namespace
