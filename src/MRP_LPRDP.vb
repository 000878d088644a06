' Lets the user pick open sales order lines for MRP and copy them into a calling form's matrix.
' Clicking DataLoad filters open order lines in MRP warehouses into the grid. Clicking Select
' reads each chosen row's order number and line, re-queries those lines with extra fields, and
' fills the @SJ_MMS200L data source of the form mapped to this one in
' GlobalObject.Module_FormModuleHas, then closes this form. DataLoad must run first because Select
' reads the grid's DataTable, and closing removes this form from the shared mapping dictionaries.
Imports SAPbobsCOM
Imports SAPbouiCOM
Namespace MMS
Public Class MRP_LPRDP
    Inherits BaseForm
    Private sTable As String = ""
    Private sCol As String = "U_ItemCode"
    ''' <summary>
    ''' Dispatches on event type and never sets BubbleEvent, so no event is cancelled here; any
    ''' exception from a branch ends up in the status bar.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim fMain As SAPbouiCOM.Form = GlobalObject.SboApplication.Forms.Item(FormUID)
        Try
            Select Case pVal.EventType
                Case BoEventTypes.et_MATRIX_LINK_PRESSED
                    ' Grid rows can be sorted, so pVal.Row is turned into a DataTable row before
                    ' reading the key; the column's LinkedObjectType, set during DataLoad, chooses
                    ' what kind of object opens.
                    Dim oGrid As SAPbouiCOM.Grid = fMain.Items.Item("Grid").Specific
                    If Not pVal.BeforeAction Then
                        SysInit.LinkForm_Create.LinkForm_Create(oGrid.Columns.Item(pVal.ColUID).LinkedObjectType, oGrid.DataTable.GetValue(pVal.ColUID, oGrid.GetDataTableRowIndex(pVal.Row)), GlobalObject.FormCount, GlobalObject.SboApplication, GlobalObject.Connection)
                        ' Advanced after each opened form so the next linked form gets a different
                        ' count.
                        GlobalObject.FormCount += 1
                    End If
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    If pVal.ItemUID = "Select" And Not pVal.BeforeAction Then
                        ' Collects keys such as ('1001*0','1001*2','') for an IN list; the final
                        ' '' absorbs the comma left after the last key.
                        Dim sKeyList As String = "("
                        Dim GridData As SAPbouiCOM.Grid = fMain.Items.Item("Grid").Specific
                        Dim oRows As SAPbouiCOM.SelectedRows = GridData.Rows.SelectedRows
                        If oRows.Count > 0 Then
                            For i = 0 To oRows.Count - 1
                                ' Keys are DocNum and LineNum joined by "*", matching the
                                ' cast-and-concatenate expression in the query below.
                                sKeyList += "'" & GridData.DataTable.GetValue("销售订单", GridData.GetDataTableRowIndex(oRows.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder))) & "*" & _
                                GridData.DataTable.GetValue("销售行", GridData.GetDataTableRowIndex(oRows.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder))) & "',"
                            Next
                            sKeyList += "'')"
                            ' Later code reads several columns by position (0 header system field,
                            ' 5 line detail, 9 to 15), so column order here must not change. Dates
                            ' become yyyymmdd text through style 112; a null ShipDate becomes
                            ' 19990101; the line's U_PMCDate, when set, replaces the header
                            ' DocDueDate as the planned finish date; procurement method M is
                            ' reported as P.
                            Dim sql As String = " select isnull(T0." & MMS_INIT.sSysFields & ",''), isnull(t0.DocNum,'') 销售订单号,isnull(t1.LineNum,'') 行号,isnull(t1.ItemCode,'') 物料号,isnull(t3.ItemName,'') 物料描述,isnull(t1." & MMS_INIT.sSysFields_Detail & ",'') 关键字明细," & vbLf & " isnull(t0.NumAtCard,'') as '客户参考编号',isnull(t1.Quantity,0)-isnull(t1.U_SJ_Lot,0) 数量,isnull(t1.u_boms,'') 选配设置, Case when Isnull(t1.U_PMCDate,'') = '' then CONVERT(varchar(12),t0.DocDueDate,112) else CONVERT(varchar(12),t1.U_PMCDate,112) end  计划完工日期,CONVERT(varchar(12),t0.DocDate,112) 订单过帐日期," & vbLf & " CONVERT(varchar(12),isnull(t1.ShipDate,'1999.01.01'),112) 订单行交货日期,t0.CardCode 客户代码,isnull(t0.CardName,'') 客户名称, t0.U_DocType,  isnull(t1.U_BOMV,''),case isnull(t3.PrcrmntMtd,'') when 'M' then 'P' else isnull(t3.PrcrmntMtd,'') end  补给方式,isnull(t1.U_YPQTY,0) 备用数量,isnull(t3.U_ItemGG,'') 规格型号 from ordr t0 inner" & vbLf & " join RDR1 t1 on t0.DocEntry=t1.DocEntry inner join OITM t3 on t1.ItemCode=t3.ItemCode  where" & vbLf & " t1.WhsCode in (select WhsCode  from OWHS where isnull(U_MRP,'') = 'Y') and  cast(t0.DocNum as nvarchar(20)) + '*' + cast(t1.LineNum as nvarchar(20)) in " & sKeyList

                            Dim drSelected As DataRow() = PublicClass.PublicFun.Get_DataRow(sql, GlobalObject.Connection, "")
                            ' The target is the form registered against this picker's UID, so this
                            ' form must have been opened with that mapping in place.
                            Dim FrmCalc As SAPbouiCOM.Form = GlobalObject.SboApplication.Forms.Item(GlobalObject.Module_FormModuleHas(pVal.FormUID))
                            FrmCalc.Freeze(True)
                            Dim matrix As SAPbouiCOM.Matrix = FrmCalc.Items.Item("Mat1").Specific
                            ' Both matrix and data source are cleared, so each selection replaces
                            ' earlier lines instead of appending to them.
                            matrix.Clear()
                            Dim oda As SAPbouiCOM.DBDataSource = FrmCalc.DataSources.DBDataSources.Item("@SJ_MMS200L")
                            oda.Clear()
                            ' Unfreezes the target form before rethrowing, so a failed copy does
                            ' not leave it frozen; the outer handler then reports the error and
                            ' the close below is skipped.
                            Try
                                If drSelected.Length > 0 Then
                                    For j = 0 To drSelected.Length - 1
                                        ' The data source starts empty, so record j lines up with
                                        ' result row j.
                                        oda.InsertRecord(j)
                                        oda.SetValue("U_ORNO", j, Trim(drSelected(j)("销售订单号")))
                                        oda.SetValue("U_ORLN", j, Trim(drSelected(j)("行号")))
                                        oda.SetValue("U_ItemCode", j, drSelected(j)("物料号"))
                                        oda.SetValue("U_ItemName", j, drSelected(j)("物料描述"))
                                        oda.SetValue("U_ItemGG", j, drSelected(j)("规格型号"))
                                        oda.SetValue("U_PORB", j, drSelected(j)("补给方式"))
                                        oda.SetValue("U_DTL010", j, drSelected(j)(5))
                                        oda.SetValue("U_PO", j, drSelected(j)(0))
                                        oda.SetValue("U_Qty", j, drSelected(j)("数量"))
                                        oda.SetValue("U_YPQTY", j, drSelected(j)("备用数量"))
                                        oda.SetValue("U_BOMS", j, drSelected(j)("选配设置"))
                                        ' Columns 11 (line ship date) and 9 (planned finish) are
                                        ' copied only when column 10 differs from 19990101;
                                        ' otherwise those two fields are left unset.
                                        If drSelected(j)(10) <> "19990101" Then
                                            oda.SetValue("U_PlanShipDate", j, drSelected(j)(11))
                                            oda.SetValue("U_PFDate", j, drSelected(j)(9))
                                        End If
                                        ' Column 10 is the order posting date, 12 and 13 the
                                        ' customer code and name, 14 the header U_DocType.
                                        oda.SetValue("U_DocDate", j, drSelected(j)(10))
                                        oda.SetValue("U_CardCode", j, drSelected(j)(12))
                                        oda.SetValue("U_CardName", j, drSelected(j)(13))
                                        oda.SetValue("U_DocType", j, drSelected(j)(14))
                                        ' When the line carries no BOM version (column 15), the
                                        ' item's active BOM with the highest code is used; top 1
                                        ' means a match gives exactly one row, and no match leaves
                                        ' U_Version unset.
                                        If (Trim(drSelected(j)(15)) = "") Then
                                            sql = " select top 1 Isnull(u_bomcode,'') from [@SJ_MMSbomc] where u_prdcode = '" & Replace(Trim(drSelected(j)(3)), "'", "''") & "' and u_status = 'Y' and Isnull(u_bomcode,'') <> '' order by u_bomcode desc  "
                                            Dim oList As DataRow() = PublicClass.PublicFun.RecordSet(sql, GlobalObject.Connection, "")
                                            If oList.Length = 1 Then
                                                oda.SetValue("U_Version", j, Trim(oList(0)(0)))
                                            End If
                                        Else
                                            oda.SetValue("U_Version", j, drSelected(j)(15))
                                        End If
                                    Next
                                    ' Loaded once after all records are written, so the matrix
                                    ' redraws a single time.
                                    matrix.LoadFromDataSource()
                                End If
                            Catch ex As Exception
                                FrmCalc.Freeze(False)
                                Throw
                            End Try
                            FrmCalc.Freeze(False)
                            ' Closing raises et_FORM_CLOSE, which removes this form's entries from
                            ' the module mappings. An error in the copy is passed on to the outer
                            ' handler, which reports it and leaves this form open.
                            fMain.Close()
                        ElseIf oRows.Count = 0 Then
                            ' With nothing selected only a short message appears and the form
                            ' stays open.
                            GlobalObject.SboApplication.SetStatusBarMessage("请选择数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        End If
                    ElseIf pVal.ItemUID = "DataLoad" And Not pVal.BeforeAction Then
                        Dim strsql As String
                        ' Base condition: only lines whose quantity exceeds U_SJ_Lot still have an
                        ' open amount.
                        Dim strWhere As String = " where t1.Quantity-isnull(t1.U_SJ_Lot,0)> 0  " & vbLf
                        ' strsql first holds the text of the DocEntry field, which is matched
                        ' exactly against DocNum; it is overwritten with the full query further
                        ' down.
                        strsql = fMain.Items.Item("DocEntry").Specific.string
                        Dim strOrderFrDate As String = fMain.Items.Item("FrDate").Specific.string
                        Dim strOrderToDate As String = fMain.Items.Item("ToDate").Specific.string
                        Dim SOCardSO As String = fMain.Items.Item("CardSO").Specific.string
                        Dim SOCardName As String = fMain.Items.Item("CardName").Specific.string
                        Dim SOTP As String = fMain.Items.Item("TP").Specific.string
                        Dim ItemCode As String = fMain.Items.Item("ItemCode").Specific.string
                        Dim ItemGG As String = fMain.Items.Item("ItemGG").Specific.string
                        Dim ItemSN As String = fMain.Items.Item("SubCatNum").Specific.string
                        If strsql <> "" Then
                            strWhere += " and t0.DocNum = '" & Replace(strsql, "'", "''") & "'  "
                        End If
                        ' Date texts go straight into string comparisons with DocDate, so they
                        ' must be in a form SQL Server can convert.
                        If strOrderFrDate <> "" Then
                            strWhere += " and t0.DocDate >= '" + Replace(strOrderFrDate, "'", "''") + "'  "
                        End If
                        If strOrderToDate <> "" Then
                            strWhere += " and t0.DocDate <='" + Replace(strOrderToDate, "'", "''") + "'  "
                        End If
                        If SOCardSO <> "" Then
                            ' Text filters match anywhere in the value through LIKE '%...%';
                            ' quotes are doubled, but % and _ typed by the user still act as
                            ' wildcards.
                            strWhere += " and t1.U_CardSO like '%" + Replace(SOCardSO, "'", "''") + "%' "
                        End If
                        If SOCardName <> "" Then
                            strWhere += " and  t0.CardName like '%" + Replace(SOCardName, "'", "''") + "%'  "
                        End If
                        If SOTP <> "" Then
                            strWhere += " and t1.U_TP like '%" + Replace(SOTP, "'", "''") + "%'  "
                        End If
                        If ItemCode <> "" Then
                            strWhere += " and t1.ItemCode like '%" + Replace(ItemCode, "'", "''") + "%'  "
                        End If
                        If ItemSN <> "" Then
                            strWhere += " and t1.SubCatNum like '%" + Replace(ItemSN, "'", "''") + "%'  "
                        End If
                        If ItemGG <> "" Then
                            strWhere += " and t3.U_ItemGG like '%" + Replace(ItemGG, "'", "''") + "%'  "
                        End If
                        ' Conditions always applied: U_IsMRP is 'A', the warehouse is flagged
                        ' U_MRP, and the order is neither cancelled nor closed. Text after -- is
                        ' an SQL comment, so this clause must stay at the end of the WHERE.
                        strWhere += " and isnull(t1.U_IsMRP,'') = 'A' and t1.WhsCode in (select WhsCode  from OWHS where isnull(U_MRP,'') = 'Y') " & vbLf & " and   t0.CANCELED = 'N' and t0.DocStatus = 'O'  --and Isnull(t1.U_PMCDate,'') <> '' "
                        ' The aliases for DocNum and LineNum are the names Select reads back, and
                        ' the item and customer code aliases receive link types below.
                        strsql = " select  t0.DocNum 销售订单,t1.LineNum 销售行,t1.ItemCode 物料编码,t3.ItemName 物料描述,t3.U_ItemGG 规格型号,isnull(t1.SubCatNum,'') 对应代码," & vbLf & " isnull(t0.NumAtCard,'') as '客户参考编号',t1.Quantity-isnull(t1.U_SJ_Lot,0) 数量,isnull(t1.U_YPQTY,0) 备用数量,t1.u_boms 选配设置,t0.DocDueDate 计划完工日期,t0.DocDate 订单过帐日期," & vbLf & " t1.ShipDate 订单行交货日期,t0.CardCode 客户编号,t0.CardName 客户名称,isnull(t1.U_CardSO,'') as '客户销售订单',isnull(t1.U_TP,'') as '终端客户名称', case when isnull(t0.U_DocType,'') = 'A' then N'紧急订单' else N'' end 单据类型," & vbLf & " t4.SlpName 销售员,isnull(T0." & MMS_INIT.sSysFields & ",'') " & MMS_INIT.sTitleKeyName & ",isnull(t1." & MMS_INIT.sSysFields_Detail & ",'') 关键字明细,t5.U_BOMCode BOM版本 from ordr t0 left" & vbLf & " join RDR1 t1 on t0.DocEntry=t1.DocEntry left join OITM t3 on t1.ItemCode=t3.ItemCode left join OSLP t4 on t1.SlpCode = t4.SlpCode   left join [@SJ_MMSBOMC] t5 on t1.ItemCode = t5.U_PrdCode   " & strWhere
                        ' The query runs once here only to test for rows; the grid data comes from
                        ' a second run through ExecuteQuery.
                        Dim drCheck As DataRow() = PublicClass.PublicFun.Get_DataRow(strsql, GlobalObject.Connection, "")
                        If Not drCheck.Length = 0 Then
                            fMain.Freeze(True)
                            Dim lvGrid As SAPbouiCOM.Grid = fMain.Items.Item("Grid").Specific
                            Dim dt As SAPbouiCOM.DataTable = fMain.DataSources.DataTables.Item("DataTable")
                            ' DataTables.Item(0) is taken to be the table named "DataTable" that
                            ' the grid is bound to on the next line.
                            fMain.DataSources.DataTables.Item(0).ExecuteQuery(strsql)
                            lvGrid.DataTable = fMain.DataSources.DataTables.Item("DataTable")
                            ' These link types are what the link-pressed branch reads to decide
                            ' which object to open.
                            lvGrid.Columns.Item("物料编码").LinkedObjectType = "4"
                            lvGrid.Columns.Item("客户编号").LinkedObjectType = "2"
                            PublicClass.PublicFun.Set_GirdLinkedButtom(lvGrid, GlobalObject.Connection)
                            ' Every column becomes sortable, which is why other handlers map grid
                            ' rows through GetDataTableRowIndex.
                            For i As Integer = 0 To lvGrid.Columns.Count - 1
                                lvGrid.Columns.Item(i).TitleObject.Sortable = True
                            Next
                            fMain.Freeze(False)
                        Else
                            GlobalObject.SboApplication.SetStatusBarMessage("当前无需下达生产计划数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            ' An empty result clears the grid so rows from an earlier load cannot
                            ' be selected.
                            Dim lvGrid As SAPbouiCOM.Grid = Nothing
                            lvGrid = fMain.Items.Item("Grid").Specific
                            lvGrid.DataTable = fMain.DataSources.DataTables.Item("DataTable")
                            lvGrid.DataTable.Clear()
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    ' Runs before the close so both mappings still exist: Form_ModuleHas is keyed
                    ' by the mapped value and Module_FormModuleHas by this form's UID. The
                    ' ContainsKey check makes a close for an unregistered form do nothing.
                    If pVal.BeforeAction Then
                        If GlobalObject.Module_FormModuleHas.ContainsKey(pVal.FormUID) Then
                            GlobalObject.Form_ModuleHas.Remove(GlobalObject.Module_FormModuleHas(pVal.FormUID).ToString)
                            GlobalObject.Module_FormModuleHas.Remove(pVal.FormUID)
                        End If
                    End If
            End Select
        Catch ex As Exception
            ' Shows the full exception text as an error message; the form stays open.
            GlobalObject.SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub
    ''' <summary>
    ''' No menu commands are handled for this form.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

    End Sub
End Class
End Namespace
