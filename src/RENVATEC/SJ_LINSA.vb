' Drives a batch pick-list form whose selected rows become records of the data source "@SJ_INTSA1"
' behind a parent form's matrix "Mat1". "DataLoad" lists batches with stock above zero from OBTN
' and OBTQ, with optional substring filters, and shows per-warehouse quantity, already-allocated
' quantity and price. "Select" re-reads the chosen batch/warehouse pairs and writes one
' data-source record per result. The parent is located through GlobalObject.Module_FormModuleHas.
' That entry, together with the matching GlobalObject.Form_ModuleHas entry, is removed when this
' form closes, so the lookup must happen before SAPForm.Close.
Namespace RENVATEC
Public Class SJ_LINSA
    Inherits BaseForm

    ''' <summary>
    ''' Reacts only to after-action clicks on "Select" and "DataLoad" and to the before-action
    ''' close. Exceptions are shown in full as errors in the status bar.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim SAPForm As SAPbouiCOM.Form
        Dim RForm As SAPbouiCOM.Form
        Dim ObjMatrix As SAPbouiCOM.Matrix
        Dim ObjDBSource As SAPbouiCOM.DBDataSource
        Dim Grid As SAPbouiCOM.Grid

        Dim WHERE As String = ""
        SAPForm = GlobalObject.SboApplication.Forms.Item(FormUID)
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    If pVal.ItemUID = "Select" And Not pVal.BeforeAction Then
                        Grid = SAPForm.Items.Item("Grid").Specific
                        Dim selectedRows As SAPbouiCOM.SelectedRows
                        selectedRows = Grid.Rows.SelectedRows()
                        Dim RDR As DataRow()

                        Dim Value_NotFound_Count As Double = 0
                        Dim Value_InitLastPrice_Count As Double = 0
                        ' The IN list pairs the internal batch number with the warehouse code,
                        ' because one batch can appear once per warehouse. Quotes are doubled, so
                        ' AbsEntry 5 in warehouse W1 gives '5*W1'.
                        Dim IDOC As String = "("
                        Dim i As Integer
                        ' With no selection, the click does nothing and the form stays open.
                        If selectedRows.Count > 0 Then
                            For i = 0 To selectedRows.Count - 1
                                IDOC = IDOC & "'" & Replace(Grid.DataTable.GetValue("内部编号", Grid.GetDataTableRowIndex(selectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder))), "'", "''") & "*" & Replace(Grid.DataTable.GetValue("仓库代码", Grid.GetDataTableRowIndex(selectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder))), "'", "''") & "',"
                            Next
                            ' Dropping the last character removes the trailing comma, so
                            ' ('5*W1','6*W2', becomes ('5*W1','6*W2'). A selection count above
                            ' zero guarantees at least one value in the list.
                            IDOC = Strings.Left(IDOC, Strings.Len(IDOC) - 1) & ")"

                            Dim Sql As String
                            ' Matching on AbsEntry*WhsCode text ties each result to one OBTQ row.
                            ' LineTotal prices only the uncommitted part, so quantity 10 with 4
                            ' committed at price 2.5 gives 15. Nulls fall back to empty text or 0.
                            Sql = "SELECT Isnull(ob.U_SlpCode,'') SlpCode, Isnull(ob.[ItemCode],'') [ItemCode],Isnull(ob.[DistNumber],'')  [DistNumber],Isnull(tq.Quantity,0)  Quantity,ISNULL([U_SlpName],'') Sales
                                    ,ISNULL([U_NPurPrice],0) Price,(Isnull(tq.Quantity,0) - Isnull(tq.CommitQty,0))*ISNULL([U_NPurPrice],0) LineTotal
                                    ,ISNULL([U_CardCode],'') CardCode,ISNULL([U_CardName],'') CardName,Isnull(tq.WhsCode,'') WhsCode
                                    FROM [OBTN] AS ob LEFT JOIN OBTQ AS tq  ON tq.[SysNumber]=ob.[SysNumber] AND ob.ItemCode = tq.ItemCode 
											left join (select t1.ItemCode,Sum(t1.Quantity)  Quantity,DistNumber 
											from SJ_BatchSelect t1 
											where DocStatus = 'Y'
											group by t1.ItemCode,DistNumber
											having Sum(t1.Quantity) > 0) t2 on  ob.ItemCode = t2.ItemCode and ob.DistNumber = t2.DistNumber 	
                                    WHERE cast(ob.AbsEntry as nvarchar(30)) +'*'+ cast(Isnull(tq.WhsCode,'') as nvarchar(30)) IN" + IDOC
                            RDR = PublicClass.PublicFun.Get_DataRow(Sql, GlobalObject.Connection, "")

                            ' Fetched before SAPForm.Close, because the close handler removes this
                            ' form's entry from Module_FormModuleHas.
                            RForm = GlobalObject.SboApplication.Forms.Item(GlobalObject.Module_FormModuleHas(pVal.FormUID))
                            ObjMatrix = RForm.Items.Item("Mat1").Specific
                            ObjMatrix.Clear()
                            ' Both the matrix and its data source are cleared, so the selection
                            ' replaces existing lines rather than adding to them.
                            ObjDBSource = RForm.DataSources.DBDataSources.Item("@SJ_INTSA1")
                            ObjDBSource.Clear()
                            If RDR.Length > 0 Then
                                For i = 0 To RDR.Length - 1
                                    ' Inserting at position i on a cleared source keeps record i
                                    ' aligned with result row i.
                                    ObjDBSource.InsertRecord(i)
                                    ObjDBSource.SetValue("U_ItemCode", i, Strings.Trim(RDR(i)("ItemCode")))
                                    ObjDBSource.SetValue("U_BatchNum", i, Strings.Trim(RDR(i)("DistNumber")))
                                    ObjDBSource.SetValue("U_BatchQty", i, Strings.Trim(RDR(i)("Quantity")))
                                    ObjDBSource.SetValue("U_WhsCodeOut", i, Strings.Trim(RDR(i)("WhsCode")))
                                    ' The outgoing and incoming warehouses both start as the
                                    ' source warehouse. The new-batch fields start from the old
                                    ' values, with the new batch number blank and the new quantity
                                    ' equal to the batch quantity.
                                    ObjDBSource.SetValue("U_WhsCodeIn", i, Strings.Trim(RDR(i)("WhsCode")))
                                    ObjDBSource.SetValue("U_CardCode", i, Strings.Trim(RDR(i)("CardCode")))
                                    ObjDBSource.SetValue("U_CardName", i, Strings.Trim(RDR(i)("CardName")))

                                    ObjDBSource.SetValue("U_NBatchNum", i, "")
                                    ObjDBSource.SetValue("U_NBatchQty", i, Strings.Trim(RDR(i)("Quantity")))
                                    ObjDBSource.SetValue("U_NSales", i, Strings.Trim(RDR(i)("Sales")))
                                    ObjDBSource.SetValue("U_NCardCode", i, Strings.Trim(RDR(i)("CardCode")))
                                    ObjDBSource.SetValue("U_NCardName", i, Strings.Trim(RDR(i)("CardName")))

                                Next
                            End If
                            ' Records written to the data source appear in the matrix only after
                            ' this load.
                            ObjMatrix.LoadFromDataSource()
                            RForm.Freeze(False)
                            SAPForm.Close()
                        End If
                    ElseIf pVal.ItemUID = "DataLoad" And Not pVal.BeforeAction Then
                        ' Each filled field adds a LIKE '%value%' condition with quotes doubled.
                        ' Values are used as typed, without trimming, so a stray space becomes
                        ' part of the pattern.
                        Dim Sqlstr As String = ""
                        Dim BatchNum As String = SAPForm.Items.Item("BatchNum").Specific.string
                        Dim Sales As String = SAPForm.Items.Item("Sales").Specific.string
                        Dim ItenXH As String = SAPForm.Items.Item("ItenXH").Specific.string
                        Dim ItenGG As String = SAPForm.Items.Item("ItenGG").Specific.string
                        Dim WhsCode As String = SAPForm.Items.Item("WhsCode").Specific.string
                        Dim CardCode As String = SAPForm.Items.Item("CardCode").Specific.string
                        Dim CardName As String = SAPForm.Items.Item("CardName").Specific.string
                        Dim ItemCode As String = SAPForm.Items.Item("ItemCode").Specific.string


                        If BatchNum <> "" Then
                            Sqlstr = Sqlstr + " And ob.[DistNumber] like'%" + Replace(BatchNum, "'", "''") + "%'  "
                        End If
                        If Sales <> "" Then
                            Sqlstr = Sqlstr + " And  [U_SlpName] like'%" + Replace(Sales, "'", "''") + "%'  "
                        End If
                        If ItenXH <> "" Then
                            ' t1 here is the outer query's OITM alias, not the alias inside the
                            ' subquery.
                            Sqlstr = Sqlstr + " And  t1.U_ItemXH like'%" + Replace(ItenXH, "'", "''") + "%'  "
                        End If
                        If ItenGG <> "" Then
                            Sqlstr = Sqlstr + " And  t1.U_ItemGG like'%" + Replace(ItenGG, "'", "''") + "%'  "
                        End If
                        If CardCode <> "" Then
                            Sqlstr = Sqlstr + " And  [U_CardCode] like'%" + Replace(CardCode, "'", "''") + "%'  "
                        End If
                        If CardName <> "" Then
                            Sqlstr = Sqlstr + " And  [U_CardName] like'%" + Replace(CardName, "'", "''") + "%'  "
                        End If
                        If ItemCode <> "" Then
                            Sqlstr = Sqlstr + " And  ob.[ItemCode] like'%" + Replace(ItemCode, "'", "''") + "%'  "
                        End If
                        ' The SQL is a multi-line literal, so each -- comment ends at its line
                        ' break. The vbLf before the filters matters because the where line ends
                        ' in a comment that would otherwise swallow them. Allocated quantity adds
                        ' the OBTQ committed quantity to the positive DocStatus 'Y' totals from
                        ' SJ_BatchSelect per item and batch, so 3 committed plus 2 selected shows
                        ' 5.
                        Sqlstr = "SELECT isnull(ob.AbsEntry,'') 内部编号,isnull(ob.[ItemCode],'')  物料代码, isnull(t1.U_ItemGG,'') 规格--, isnull(t1.U_ItemXH ,'') 型号,isnull(t1.U_PP,'') 品牌
                            ,isnull(ob.[DistNumber],'') 批号,isnull(tq.Quantity,0)  批次数量
		                    ,Isnull(tq.CommitQty,0) + Isnull(t2.Quantity,0)   已分配数量
                            ,isnull(tq.WhsCode,'') 仓库代码 ,isnull([U_SlpName],'') 销售员,ISNULL([U_NPurPrice],0) 单价
                            ,Isnull(ob.U_CardCode,'') 客户代码,Isnull(ob.U_CardName,'') 客户名称 --, tq.Quantity ,tq.CommitQty
                            FROM [OBTN] AS ob LEFT JOIN OBTQ AS tq  ON tq.[SysNumber] = ob.[SysNumber] AND ob.ItemCode = tq.ItemCode 
                            left join OITM t1 on ob.ItemCode = t1.ItemCode 
		                    left join (select t1.ItemCode,Sum(t1.Quantity)  Quantity,DistNumber 
				                    from SJ_BatchSelect t1 
				                    where DocStatus = 'Y'
				                    group by t1.ItemCode,DistNumber
				                    having Sum(t1.Quantity) > 0) t2 on  ob.ItemCode = t2.ItemCode and ob.DistNumber = t2.DistNumber 		
		                    where tq.Quantity > 0 -- tq.Quantity - (Isnull(tq.CommitQty,0) + Isnull(t2.Quantity,0)) > 0   
                                    " + vbLf + Sqlstr
                        ' Only tests whether any rows exist; the grid is filled by running the
                        ' same text again into the form's first data table.
                        Dim QueryRDR As DataRow() = PublicClass.PublicFun.Get_DataRow(Sqlstr, GlobalObject.Connection, "")

                        If QueryRDR.Length > 0 Then
                            SAPForm.Freeze(True)
                            Grid = SAPForm.Items.Item("Grid").Specific
                            SAPForm.DataSources.DataTables.Item("DataTable")
                            SAPForm.DataSources.DataTables.Item(0).ExecuteQuery(Sqlstr)
                            Grid.DataTable = SAPForm.DataSources.DataTables.Item("DataTable")
                            ' Giving the item-code column a linked object type lets its cells act
                            ' as links. All columns are then made sortable and widened to fit
                            ' their content.
                            CObj(Grid.Columns.Item("物料代码")).LinkedObjectType = "4"
                            Dim i As Integer
                            For i = 0 To Grid.Columns.Count - 1
                                Grid.Columns.Item(i).TitleObject.Sortable = True
                            Next
                            Grid.AutoResizeColumns()
                            SAPForm.Freeze(False)
                        Else
                            ' Clearing the bound table removes results left over from an earlier
                            ' load.
                            GlobalObject.SboApplication.SetStatusBarMessage("无查询数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)

                            Grid = SAPForm.Items.Item("Grid").Specific
                            Grid.DataTable = SAPForm.DataSources.DataTables.Item("DataTable")
                            Grid.DataTable.Clear()
                        End If

                    End If
                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    ' Runs before the close, while the mapping is still readable. The
                    ' Form_ModuleHas key comes from Module_FormModuleHas, so Form_ModuleHas is
                    ' cleaned first.
                    If pVal.BeforeAction = True Then
                        If GlobalObject.Module_FormModuleHas.ContainsKey(pVal.FormUID) Then
                            GlobalObject.Form_ModuleHas.Remove(GlobalObject.Module_FormModuleHas(pVal.FormUID).ToString)
                            GlobalObject.Module_FormModuleHas.Remove(pVal.FormUID)
                        End If
                    End If
            End Select
        Catch ex As Exception
            GlobalObject.SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
    End Sub
End Class
End Namespace
