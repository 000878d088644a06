' Lists open sales order lines that still need production and turns the ticked rows into
' production orders through the DI API. Clicking "DataLoad" builds a filtered query from the
' form's fields and fills the grid, and it derives each row's remaining quantity from the order
' line's U_SJ_Lot field. Clicking "Select" walks the grid, adds one production order per
' qualifying row with component lines scaled from the item's BOM, and raises U_SJ_Lot on success.
' It then clicks "DataLoad" itself so the shrunken rows reappear. MenuEvent_FormCreate builds the
' form from an embedded XML resource and limits its modes by user rights.
Imports SAPbouiCOM
Imports PublicClass

Namespace MMS
Public Class MRP_TWOR
    Inherits BaseForm

    ''' <summary>
    ''' Dispatches on event type: the link and click branches act only after the action, and the
    ''' close branch acts only before it. BubbleEvent is never changed, and any exception is shown
    ''' in the status bar instead of being rethrown.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim sSql, sCheck As String
        Dim oNewDoc As SAPbobsCOM.ProductionOrders
        Dim oform As SAPbouiCOM.Form = SboApplication.Forms.Item(FormUID)
        Dim oGrid As SAPbouiCOM.Grid
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_MATRIX_LINK_PRESSED
                    oGrid = oform.Items.Item("Grid").Specific
                    If pVal.BeforeAction = False Then
                        ' GetDataTableRowIndex maps the visible row to its DataTable row, so the
                        ' cell value stays correct after the user sorts. FormCount is bumped
                        ' afterwards so the next linked form gets a distinct count.
                        SysInit.LinkForm_Create.LinkForm_Create(oGrid.Columns.Item(pVal.ColUID).LinkedObjectType, oGrid.DataTable.GetValue(pVal.ColUID, oGrid.GetDataTableRowIndex(
                                        pVal.Row)), FormCount, SboApplication, Connection)
                        FormCount = FormCount + 1
                    End If
                Case SAPbouiCOM.BoEventTypes.et_CLICK

                    '查询
                    If pVal.ItemUID = "Select" And pVal.BeforeAction = False Then
                        Dim sCheck01 As String = ""
                        SboApplication.SetStatusBarMessage("开始批量批准!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        '选择对象
                        oGrid = oform.Items.Item("Grid").Specific
                        Dim rs As System.Data.DataRow()
                        ' SboCompany is prepared here, before the loop, and it is disconnected and
                        ' released both on the "stop" path and after the loop ends.
                        Call SetCompany(True, SboApplication, SboCompany)
                        For I As Integer = 0 To oGrid.Rows.Count - 1
                            If Trim(oGrid.DataTable.GetValue("选择", I)) = "Y" And Trim(oGrid.DataTable.GetValue("BOM版本", I)) = "V1" Then
                                ' A new ProductionOrders object is made for each row, so every
                                ' qualifying row becomes its own document.
                                oNewDoc = SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oProductionOrders)
                                Call Set_StatusBarMessage(SboApplication, SBOLanguage, "正在创建第【 " & I + 1 & "】行数据", "", SAPbouiCOM.BoMessageTime.bmt_Medium, False)
                                oNewDoc.ItemNo = Trim(oGrid.DataTable.GetValue("物料编码", I))
                                ' The due date comes from the grid, where the delivery date column
                                ' is left editable, while the start date is always the current
                                ' time.
                                oNewDoc.DueDate = oGrid.DataTable.GetValue("交货日期", I)
                                oNewDoc.StartDate = Now()
                                oNewDoc.PlannedQuantity = oGrid.DataTable.GetValue("生产数量", I)
                                oNewDoc.UserFields.Fields.Item("U_NumAtCard").Value = Trim(oGrid.DataTable.GetValue("销售订单", I))
                                oNewDoc.UserFields.Fields.Item("U_ORLN").Value = Trim(oGrid.DataTable.GetValue("销售行", I))
                                oNewDoc.UserFields.Fields.Item("U_ORNO").Value = Trim(oGrid.DataTable.GetValue("销售订单", I))
                                oNewDoc.UserFields.Fields.Item("U_BOM").Value = Trim(oGrid.DataTable.GetValue("BOM版本", I))
                                ' Looks up the routing code for this item and BOM version, with
                                ' single quotes doubled. With no match U_Rout is left unset, and
                                ' with several matches the first row returned is used.
                                sCheck01 = "select Code from [@SJ_MMSROUM] where U_ItemCode = '" & Replace(Trim(oGrid.DataTable.GetValue("物料编码", I)), "'", "''") & "' and U_BOMVer = '" & Replace(Trim(oGrid.DataTable.GetValue("BOM版本", I)), "'", "''") & "'"
                                Recordset = Get_DataRow(sCheck01, Connection)
                                If Recordset.Length > 0 Then
                                    oNewDoc.UserFields.Fields.Item("U_Rout").Value = Recordset(0).Item("Code")
                                End If
                                oNewDoc.UserFields.Fields.Item("U_DocType").Value = "B"
                                oNewDoc.UserFields.Fields.Item("U_DTL010").Value = Trim(oGrid.DataTable.GetValue("规格型号", I))
                                oNewDoc.UserFields.Fields.Item("U_BOMLevel").Value = "1"
                                ' The grid shows the sales order DocNum, so it is resolved to the
                                ' DocEntry that the origin field needs. The same lookup is
                                ' repeated for the update below.
                                oNewDoc.ProductionOrderOriginEntry = Get_DocEntryByDocNum("ORDR", Trim(oGrid.DataTable.GetValue("销售订单", I)), Connection)
                                oNewDoc.UserFields.Fields.Item("U_WOType").Value = "Z" '普通生产
                                oNewDoc.UserFields.Fields.Item("U_Approve").Value = "Y" '已批准
                                oNewDoc.UserFields.Fields.Item("U_OMType").Value = "C" '标示创建时间
                                oNewDoc.UserFields.Fields.Item("U_MPSNO").Value = ""
                                oNewDoc.UserFields.Fields.Item("U_MPSLN").Value = ""
                                ' For each BOM line of the parent item, the per-unit quantity is
                                ' the line quantity divided by the BOM header quantity, rounded to
                                ' 4 decimals, then multiplied by the production quantity. U_IsInt
                                ' = 'A' rounds the result up. Example: 3 per header quantity 2
                                ' gives 1.5, and 1.5 × 5 = 7.5, which becomes 8 with 'A' and stays
                                ' 7.5 otherwise.
                                sCheck01 = "select t1.Code,Quantity,t2.U_IsInt,Warehouse,U_OP,U_OPName,
                                     case when t2.U_IsInt = 'A' then
		                                    CEILING(Round(Quantity /t3.Qauntity ,4) * cast(" & CDbl(oGrid.DataTable.GetValue("生产数量", I)) & "as float)) 
                                            else Round(Quantity /t3.Qauntity ,4) * cast(" & CDbl(oGrid.DataTable.GetValue("生产数量", I)) & "as float) end PlannQty
                                    from ITT1  t1 left join OITM t2 on t1.Code = t2.ItemCode
	                                    left join OITT t3 on t1.Father = t3.Code 
                                        where Father = '" & Replace(Trim(oGrid.DataTable.GetValue("物料编码", I)), "'", "''") & "' "

                                rs = PublicFun.RecordSet(sCheck01, Connection)
                                ' If the parent item has no BOM lines, the order is still added,
                                ' just without any component lines set here.
                                If rs.Length > 0 Then
                                    For J As Integer = 0 To rs.Length - 1
                                        oNewDoc.Lines.ItemNo = rs(J).Item("Code")
                                        oNewDoc.Lines.PlannedQuantity = rs(J).Item("PlannQty")
                                        oNewDoc.Lines.Warehouse = rs(J).Item("Warehouse")
                                        oNewDoc.Lines.UserFields.Fields.Item("U_IsInt").Value = rs(J).Item("U_IsInt")
                                        oNewDoc.Lines.UserFields.Fields.Item("U_OP").Value = rs(J).Item("U_OP")
                                        oNewDoc.Lines.UserFields.Fields.Item("U_OPName").Value = rs(J).Item("U_OPName")
                                        ' Add is called after each filled line so the lines cursor
                                        ' moves on to a fresh line for the next component.
                                        oNewDoc.Lines.Add()
                                    Next
                                End If
                                ' A nonzero return from Add means failure, and GetLastError
                                ' supplies the message. Choosing "继续" moves to the next row and
                                ' leaves U_SJ_Lot alone. Choosing "停止" (button 2) releases the
                                ' company and exits without reloading the grid, and orders already
                                ' added stay in place.
                                If oNewDoc.Add <> 0 Then
                                    Dim errCode As Integer
                                    Dim errMsg As String = ""
                                    SboCompany.GetLastError(errCode, errMsg)
                                    If SboApplication.MessageBox("销售订单 " & Trim(oGrid.DataTable.GetValue("销售订单", I)) & ", 行 " & Trim(oGrid.DataTable.GetValue("销售行", I)) & ", 产品 " & Trim(oGrid.DataTable.GetValue("物料编码", I)) & ", 错误:" & errMsg, 1, "继续", "停止") = 2 Then
                                        If SboCompany.Connected Then SboCompany.Disconnect()
                                        SboCompany = Nothing
                                        GC.Collect()
                                        Exit Sub
                                    End If
                                Else
                                    ' Adds the produced quantity to the order line's U_SJ_Lot,
                                    ' treating NULL as 0. Example: ordered 10, U_SJ_Lot 4,
                                    ' produced 6 gives U_SJ_Lot 10. The load filter Quantity −
                                    ' U_SJ_Lot > 0 then drops that line.
                                    sCheck01 = "update RDR1 set U_SJ_Lot = isnull(U_SJ_Lot,0)+'" & CDbl(oGrid.DataTable.GetValue("生产数量", I)) & "' 
                                            where DocEntry = '" & Get_DocEntryByDocNum("ORDR", Trim(oGrid.DataTable.GetValue("销售订单", I)), Connection) & "' 
                                            and LineNum='" & Replace(Trim(oGrid.DataTable.GetValue("销售行", I)), "'", "''") & "'" & vbLf
                                    ' Get_DataRow is used only to run the update, and its return
                                    ' value is ignored.
                                    Call Get_DataRow(sCheck01, Connection)
                                End If

                            End If
                        Next
                        SboApplication.MessageBox("创建完毕,系统将重新查询数据!", 1, "Ok", "")
                        Dim oItem As SAPbouiCOM.Item
                        oItem = oform.Items.Item("DataLoad")
                        ' Clicking "DataLoad" in code runs the load branch below, so the grid is
                        ' re-queried with the updated U_SJ_Lot values.
                        oItem.Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                        If SboCompany.Connected Then SboCompany.Disconnect()
                        SboCompany = Nothing
                        GC.Collect()
                    End If
                    '数据加载
                    If pVal.ItemUID = "DataLoad" And pVal.BeforeAction = False Then
                        ' The base filter keeps only item codes starting with "03" whose ordered
                        ' quantity still exceeds the scheduled quantity.
                        sCheck = " where left(t1.ItemCode,2) = '03' and t1.Quantity-isnull(t1.U_SJ_Lot,0)> 0  " & vbLf
                        ' Each filter field is read as text, and an empty field adds no condition.
                        ' DocNum must match exactly, and the dates bound DocDate inclusively. The
                        ' text fields match as substrings with LIKE, and every value has its
                        ' quotes doubled.
                        Dim sDocEntry As String = oform.Items.Item("DocEntry").Specific.string
                        Dim sDateF As String = oform.Items.Item("FrDate").Specific.string
                        Dim sDateT As String = oform.Items.Item("ToDate").Specific.string
                        Dim sCardSO As String = oform.Items.Item("CardSO").Specific.string
                        Dim sCardName As String = oform.Items.Item("CardName").Specific.string
                        Dim sTP As String = oform.Items.Item("TP").Specific.string
                        Dim sItem As String = oform.Items.Item("ItemCode").Specific.string
                        Dim sItemGG As String = oform.Items.Item("ItemGG").Specific.string
                        Dim sSub As String = oform.Items.Item("SubCatNum").Specific.string

                        If sDocEntry <> "" Then
                            sCheck = sCheck & " and t0.DocNum = '" & Replace(sDocEntry, "'", "''") & "'  "
                        End If
                        If sDateF <> "" Then
                            sCheck = sCheck & " and t0.DocDate >= '" & Replace(sDateF, "'", "''") & "'  "
                        End If
                        If sDateT <> "" Then
                            sCheck = sCheck & " and t0.DocDate <='" & Replace(sDateT, "'", "''") & "'  "
                        End If
                        If sCardSO <> "" Then
                            sCheck = sCheck & " and t1.U_CardSO like '%" & Replace(sCardSO, "'", "''") & "%' "
                        End If
                        If sCardName <> "" Then
                            sCheck = sCheck & " and  t0.CardName like '%" & Replace(sCardName, "'", "''") & "%'  "
                        End If
                        If sTP <> "" Then
                            sCheck = sCheck & " and t1.U_TP like '%" & Replace(sTP, "'", "''") & "%'  "
                        End If
                        If sItem <> "" Then
                            sCheck = sCheck & " and t1.ItemCode like '%" & Replace(sItem, "'", "''") & "%'  "
                        End If
                        If sSub <> "" Then
                            sCheck = sCheck & " and t1.SubCatNum like '%" & Replace(sSub, "'", "''") & "%'  "
                        End If
                        If sItemGG <> "" Then
                            sCheck = sCheck & " and t3.U_ItemGG like '%" & Replace(sItemGG, "'", "''") & "%'  "
                        End If
                        ' These conditions are always added: the line must be flagged U_IsMRP =
                        ' 'A', its warehouse must have U_MRP = 'Y', and the order must be open and
                        ' not cancelled. Results are ordered newest DocNum first.
                        sCheck = sCheck & " and isnull(t1.U_IsMRP,'') = 'A' and t1.WhsCode in (select WhsCode  from OWHS where isnull(U_MRP,'') = 'Y') " & vbLf & " and   t0.CANCELED = 'N' and t0.DocStatus = 'O'   order by t0.DocNum desc"
                        ' The Chinese column aliases are the names the "Select" branch reads, so
                        ' renaming an alias breaks creation. 生产数量 is ordered plus spare minus
                        ' scheduled, for example 10 + 2 − 4 = 8. The left join to @SJ_MMSBOMC
                        ' repeats an order line once for each matching product row. sSysFields,
                        ' sTitleKeyName and sSysFields_Detail are spliced in as the column and
                        ' alias names.
                        sSql = " select '' 选择,t1.Quantity + isnull(t1.U_YPQTY,0) - isnull(t1.U_SJ_Lot,0) 生产数量,t5.U_BOMCode BOM版本,t0.DocDate 订单过帐日期,t1.ShipDate 交货日期,isnull(t1.U_TP,'') as '终端客户名称', t0.DocNum 销售订单,t1.LineNum 销售行,t1.ItemCode 物料编码,t3.U_ItemGG 规格型号,t3.ItemName 物料描述,isnull(t1.U_CardSO,'') as '客户销售订单',isnull(t1.SubCatNum,'') 对应代码," & vbLf & " isnull(t0.NumAtCard,'') as '客户参考编号',t1.Quantity  订单数量,isnull(t1.U_YPQTY,0) 备用数量,isnull(t1.U_SJ_Lot,0) 已排数量,t1.u_boms 选配设置,t0.DocDueDate 计划完工日期," & vbLf & " t1.ShipDate 订单行交货日期,t0.CardCode 客户编号,t0.CardName 客户名称, case when isnull(t0.U_DocType,'') = 'A' then N'紧急订单' else N'' end 单据类型," & vbLf & " t4.SlpName 销售员,isnull(T0." & sSysFields & ",'') " & sTitleKeyName & ",isnull(t1." & sSysFields_Detail & ",'') 关键字明细 from ordr t0 left" & vbLf & " join RDR1 t1 on t0.DocEntry=t1.DocEntry left join OITM t3 on t1.ItemCode=t3.ItemCode left join OSLP t4 on t1.SlpCode = t4.SlpCode   left join [@SJ_MMSBOMC] t5 on t1.ItemCode = t5.U_PrdCode   " & sCheck
                        ' The query runs here only to test whether any rows exist. ExecuteQuery
                        ' runs it a second time to fill the grid's DataTable.
                        Dim rs01 As System.Data.DataRow() = Get_DataRow(sSql, Connection)
                        If rs01.Length > 0 Then
                            oform.Freeze(True)
                            oGrid = oform.Items.Item("Grid").Specific
                            oform.DataSources.DataTables.Item("DataTable")
                            oform.DataSources.DataTables.Item(0).ExecuteQuery(sSql)
                            oGrid.DataTable = oform.DataSources.DataTables.Item("DataTable")
                            ' The checkbox column supplies the "Y" that the "Select" branch tests
                            ' for.
                            oGrid.Columns.Item("选择").Type = BoGridColumnType.gct_CheckBox '添加复选框样式  
                            oGrid.Columns.Item("销售订单").LinkedObjectType = "17"
                            oGrid.Columns.Item("物料编码").LinkedObjectType = "4"
                            oGrid.Columns.Item("客户编号").LinkedObjectType = "2"
                            Call Set_GirdLinkedButtom(oGrid, Connection)
                            ' Only columns from index 2 onward become sortable and read-only, so
                            ' the first two columns (选择 and 生产数量) stay editable. That lets the
                            ' user tick rows and change the production quantity.
                            For i As Integer = 2 To oGrid.Columns.Count - 1
                                oGrid.Columns.Item(i).TitleObject.Sortable = True
                            Next
                            For i As Integer = 2 To oGrid.Columns.Count - 1
                                oGrid.Columns.Item(i).Editable = False
                            Next

                            ' The delivery date is made editable again because it feeds the
                            ' production order's DueDate.
                            oGrid.Columns.Item("交货日期").Editable = True
                            oform.Freeze(False)
                        Else
                            ' When nothing matches, the grid's table is cleared so rows from an
                            ' earlier load do not linger.
                            SboApplication.SetStatusBarMessage("当前无需下达生产计划数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            oGrid = oform.Items.Item("Grid").Specific
                            oGrid.DataTable = oform.DataSources.DataTables.Item("DataTable")
                            oGrid.DataTable.Clear()
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    If pVal.BeforeAction = True Then
                        ' Form_ModuleHas is cleaned first because its key is read from
                        ' Module_FormModuleHas, and that entry is then removed.
                        If Module_FormModuleHas.ContainsKey(pVal.FormUID) Then
                            Form_ModuleHas.Remove(Module_FormModuleHas(pVal.FormUID).ToString)
                            Module_FormModuleHas.Remove(pVal.FormUID)
                        End If
                    End If
            End Select
        Catch ex As Exception
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

    End Sub

    ''' <summary>
    ''' Runs only before the menu action. The form comes from the embedded resource named by
    ''' docFormXml, and FormCount is passed in for the new form. Super users keep the modes defined
    ''' in the XML.
    ''' </summary>
    Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, docFormXml As String, bModule As Boolean)
        Dim oLoadForm As SAPbouiCOM.Form
        Dim oxmldocSchema As New Xml.XmlDocument()

        If pVal.BeforeAction = True Then
            oLoadForm = FormCreate(SboApplication, System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(docFormXml), FormCount)
            If Check_IsSuperUser(SboApplication.Company.UserName, Connection) = False Then
                ' With right "F" every mode is allowed. Any other right puts the form in OK mode
                ' and allows view mode plus the added flag value.
                If Get_FormRight("MRP_TWOR", SboApplication.Company.UserName, Connection) = "F" Then
                    oLoadForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_All
                Else
                    oLoadForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
                    oLoadForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_View
                    oLoadForm.SupportedModes += 4
                End If
            End If
            oLoadForm.Visible = True

        End If
    End Sub

End Class
End Namespace
