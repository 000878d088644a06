' Handles the UI events of a related-party transaction document whose header is stored in
' @SJ_MMSRPRE and whose lines are stored in @SJ_MMSRPRE1, and turns a saved document into SAP
' Business One documents through the DI API. ItemEvent checks input, scales component rows and
' opens a batch-selection child form. On button clicks it builds a sales delivery in the current
' company, or a sales delivery or purchase goods receipt in a second company reached with
' credentials from @SJ_CONF. Each posting writes the new document key back to a header field
' (U_SalDoc, U_SalDoc2 or U_PODoc), and a non-empty field blocks a repeat of that posting. Batch
' quantities come from SJ_BatchSelect rows that the batch-selection form works with. MenuEvent
' covers navigation, add, cancel and row add/delete, Set_FormData lays down defaults for a new
' document, and parent and child forms are tied together through the Form_ModuleHas and
' Module_FormModuleHas maps.
Imports SAPbouiCOM
Imports PublicClass
Namespace MMS
''' <summary>
''' Event handler for the related-party document form. ItemEvent and MenuEvent override BaseForm
''' members, while RightClickEvent, LayoutKeyInfo, MenuEvent_FormCreate and FormDataEvent are public
''' entry points for the matching events.
''' </summary>
Public Class SCM_RPRE
    Inherits BaseForm
    ''' <summary>
    ''' Identity of the matrix row whose Qty cell last received focus, built in the GOT_FOCUS case
    ''' as "BaseEntry*BaseLine*ItemCode*TreeType*Row". The Qty VALIDATE case splits it on "*" and
    ''' compares all five parts, so component scaling only runs for the same row that was focused.
    ''' </summary>
    Private matKey As String = ""
    ''' <summary>
    ''' Qty of that row at the moment it got focus. It is the old quantity that component rows are
    ''' divided by when the parent quantity changes.
    ''' </summary>
    Private matKeybfQty As Double = 0.0

    ''' <summary>
    ''' Receives every item event of the form. Work is chosen by pVal.EventType and, inside each
    ''' case, by BeforeAction, ItemUID and ColUID. Before-action paths veto the event by setting
    ''' BubbleEvent to False. Exceptions raised inside the Select are caught at the bottom and shown
    ''' in full in the status bar, while the settings query, form lookup and child-form check above
    ''' the Try are outside that Catch.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        Dim oForm1, oForm2 As SAPbouiCOM.Form
        Dim oMatrix As SAPbouiCOM.Matrix
        Dim oMatrix1 As SAPbouiCOM.Matrix
        Dim oDBSource As SAPbouiCOM.DBDataSource
        Dim oDBSource_Line As SAPbouiCOM.DBDataSource
        Dim sSQL As String
        Dim sSQL_Str0 As String
        Dim sSQL_Str1 As String
        Dim sSQL_Str2 As String
        Dim oRecordSet As DataRow()
        Dim ProductFDA As String = ""
        Dim PDASql As String = ""
        Dim FDARecordSet As DataRow()

        ' Reads U_SpField6 from the first row of @SJ_MMSNSET on every event, with NULL read as
        ' 'N'. If the table has no rows, ProductFDA stays an empty string.
        PDASql = " select isnull(U_SpField6,'N') from [@SJ_MMSNSET] "
        FDARecordSet = PublicFun.Get_DataRow(PDASql, Connection, "")
        If FDARecordSet.Length > 0 Then
            ProductFDA = FDARecordSet(0)(0)
        End If

        '赋值oForm成相应的id
        oForm = SboApplication.Forms.Item(FormUID)

        ' When this form already has a child form registered in Form_ModuleHas, the event is
        ' vetoed and the child, looked up by this form's UID, is brought to the front, so the
        ' child acts like a modal window over this form. Processing still goes on into the Select
        ' below.
        If Form_ModuleHas.ContainsKey(pVal.FormUID) = True Then
            BubbleEvent = False
            SboApplication.Forms.Item(Form_ModuleHas(pVal.FormUID).ToString()).Select()
        End If
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK '双击事件
                    ' Double-click on the Qty cell of the line matrix, after the click has been
                    ' handled, opens batch selection for that line.
                    If pVal.ItemUID = "Mat" And pVal.ColUID = "Qty" And pVal.BeforeAction = False Then
                        ' Batch selection is keyed on the saved DocEntry and LineId, so it is
                        ' refused while the form holds unsaved changes or a new document.
                        If oForm.Mode <> BoFormMode.fm_OK_MODE Then
                            SboApplication.SetStatusBarMessage("请在确定模式下执行此操作!", BoMessageTime.bmt_Short, False)
                            BubbleEvent = False
                            Exit Sub
                        End If
                        sSQL_Str0 = ""
                        oMatrix = oForm.Items.Item("Mat").Specific
                        Dim ItemCode As String
                        Dim ItemQty As String
                        Dim ItemWhse As String
                        Dim ItemCardCode As String
                        Dim DocEntry As String
                        Dim LineId As String

                        ' Cells are read from the clicked row; pVal.Row is the 1-based matrix row
                        ' number.
                        ItemCode = oMatrix.Columns.Item("ItemCode").Cells.Item(pVal.Row).Specific.string
                        ItemQty = oMatrix.Columns.Item("Qty").Cells.Item(pVal.Row).Specific.string
                        ItemWhse = oMatrix.Columns.Item("WhsCode").Cells.Item(pVal.Row).Specific.string
                        ItemCardCode = oForm.Items.Item("CardCode").Specific.string
                        DocEntry = oForm.Items.Item("DocEntry").Specific.string
                        LineId = oMatrix.Columns.Item("LineId").Cells.Item(pVal.Row).Specific.string

                        GlobalObject.IsSelectRow = pVal.Row
                        ' The child form is built from an XML resource embedded in this assembly.
                        ' The two map entries link parent to child and child to parent, and while
                        ' the parent entry exists the check at the top of ItemEvent keeps the
                        ' parent blocked.
                        oForm1 = PublicFun.FormCreate(SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.关联方交货_批次_选择.xml"), FormCount, MMS_INIT.sTitleKeyName)
                        Form_ModuleHas.Add(pVal.FormUID, oForm1.UniqueID)
                        Module_FormModuleHas.Add(oForm1.UniqueID, pVal.FormUID)
                        Dim oGrid As SAPbouiCOM.Grid
                        oGrid = oForm1.Items.Item("Grid").Specific
                        ' The child's header fields receive the line's item, quantity, warehouse,
                        ' document number, line id and the header's customer, which gives the
                        ' batch form the context of the line being allocated.
                        oForm1.Items.Item("ItemCode").Specific.string = ItemCode
                        oForm1.Items.Item("Quantity").Specific.string = ItemQty
                        oForm1.Items.Item("DocEntry").Specific.string = DocEntry
                        oForm1.Items.Item("LineId").Specific.string = LineId
                        oForm1.Items.Item("CardCode").Specific.string = ItemCardCode
                        oForm1.Items.Item("WhsCode").Specific.string = ItemWhse
                        oForm1.Freeze(True)
                        ' Lists every batch of the item that has stock above zero in the line's
                        ' warehouse, oldest InDate first. t4 sums active (DocStatus 'Y')
                        ' SJ_BatchSelect allocations in that warehouse across all documents, t5 is
                        ' this line's own active allocation, and 可分配数量 is stock minus t4 with
                        ' NULLs as 0. Example: stock 100 and allocations of 30 in total, 10 of
                        ' them on this line, give 已分配(所有) 30, 已分配(本单) 10, 可分配数量 70, and 分配数量
                        ' starts at 10. The locked-customer condition sits on a line starting with
                        ' --, so SQL treats it as a comment and it filters nothing.
                        sSQL_Str0 = "select t1.InDate 入库日期,t1.SysNumber 内部批次,t1.DistNumber 批次号
                                , t1.ItemCode 物料代码,t3.U_ItemXH 物料型号 ,t1.U_TCardCode 锁定客户代码
                                ,t1.U_TCardName 锁定客户,t6.WhsName 仓库名称,t1.U_SlpName 业务员,t2.Quantity 数量
                                , t4.Quantity  [已分配数量(所有)] , Isnull(t5.Quantity,0) [已分配数量(本单)], Isnull(t2.Quantity,0) - Isnull(t4.Quantity,0) 可分配数量
                                , Isnull(t5.Quantity,0) 分配数量
                                from OBTN t1 left join OBTQ t2 on t1.SysNumber = t2.SysNumber and t1.ItemCode = t2.ItemCode
                                left join OITM t3 on t1.ItemCode = t3.ItemCode  
		                        left join  (
                                            select ItemCode,SysNumber , Sum(Quantity)  Quantity
											from SJ_BatchSelect t1 
                                            where Isnull(DocStatus,'N') = 'Y' and t1.WhsCode = '" & Replace(ItemWhse, "'", "''") & "'
											group by ItemCode,SysNumber  
                                            ) t4 on t1.ItemCode = t4.ItemCode and t1.SysNumber = t4.SysNumber  
								left join (
                                           select ItemCode, SysNumber,Quantity from SJ_BatchSelect 
                                           where DocEntry = '" & Replace(DocEntry, "'", "''") & "' and LineId = '" & Replace(LineId, "'", "''") & "' 
                                           and Isnull(DocStatus,'N') = 'Y' and DocType = 'SJ_RPRE'
                                           ) t5 on t1.ItemCode = t5.ItemCode and t1.SysNumber = t5.SysNumber            
                                left join OWHS t6 on t2.WhsCode = t6.WhsCode                                    
                                where t1.ItemCode = '" & Replace(ItemCode, "'", "''") & "' and t2.Quantity > 0  and t2.WhsCode = '" & Replace(ItemWhse, "'", "''") & "'
                                  --and (t1.U_TCardCode = '" & Replace(ItemCardCode, "'", "''") & "' or Isnull(t1.U_TCardCode,'') = '')
                                order by t1.InDate"
                        ' The query runs once through Get_DataRow only to learn whether any batch
                        ' row exists. The grid is then filled by running the same text again
                        ' through the form's DataTable.
                        oRecordSet = PublicFun.Get_DataRow(sSQL_Str0, Connection, "")
                        If oRecordSet.Length > 0 Then
                            oForm1.Freeze(True)
                            oGrid = oForm1.Items.Item("Grid").Specific
                            oForm1.DataSources.DataTables.Item("DataTable")
                            ' ExecuteQuery loads the result into the form's first DataTable, and
                            ' binding it to the grid makes the Chinese column aliases from the SQL
                            ' become the grid column titles used below.
                            oForm1.DataSources.DataTables.Item(0).ExecuteQuery(sSQL_Str0)
                            oGrid.DataTable = oForm1.DataSources.DataTables.Item("DataTable")


                            oGrid.Columns.Item("物料代码").LinkedObjectType = "4"
                            ' Every column gets a sortable title so the user can reorder batches
                            ' by clicking a header.
                            For columns As Integer = 0 To oGrid.Columns.Count - 1
                                oGrid.Columns.Item(columns).TitleObject.Sortable = True
                            Next
                            ' Thirteen of the fourteen result columns are locked, leaving 分配数量 as
                            ' the only column the user types into.
                            oGrid.Columns.Item("业务员").Editable = False
                            oGrid.Columns.Item("锁定客户代码").Editable = False
                            oGrid.Columns.Item("可分配数量").Editable = False
                            oGrid.Columns.Item("物料型号").Editable = False
                            oGrid.Columns.Item("锁定客户").Editable = False
                            oGrid.Columns.Item("仓库名称").Editable = False
                            oGrid.Columns.Item("入库日期").Editable = False
                            ' Width 0 hides the internal batch number while keeping it in the
                            ' DataTable, where the grid row still carries it.
                            oGrid.Columns.Item("内部批次").Width = 0
                            oGrid.Columns.Item("物料代码").Editable = False
                            oGrid.Columns.Item("数量").Editable = False
                            oGrid.Columns.Item("批次号").Editable = False
                            oGrid.Columns.Item("内部批次").Editable = False
                            oGrid.Columns.Item("已分配数量(所有)").Editable = False
                            oGrid.Columns.Item("已分配数量(本单)").Editable = False
                            ' Automatic summing shows the total allocated across all batches,
                            ' which the user can compare with the line quantity passed into the
                            ' form's Quantity field.
                            oGrid.Columns.Item("分配数量").ColumnSetting.SumType = BoColumnSumType.bst_Auto
                            oForm1.Freeze(False)
                        Else
                            ' With no batch in stock, the grid is still bound to the DataTable and
                            ' emptied so it shows no rows left from earlier.
                            SboApplication.SetStatusBarMessage("无批次数量", BoMessageTime.bmt_Short, False)
                            oGrid = oForm1.Items.Item("Grid").Specific
                            oGrid.DataTable = oForm1.DataSources.DataTables.Item("DataTable")
                            oGrid.DataTable.Clear()
                        End If
                        oForm1.Freeze(False)
                    End If
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    If pVal.BeforeAction = False Then
                        ' The F1 and F2 tabs switch the form between pane 1 and pane 2.
                        If pVal.ItemUID = "F1" Then '选项卡1
                            oForm.PaneLevel = 1
                        ElseIf pVal.ItemUID = "F2" Then '选项卡2
                            oForm.PaneLevel = 2
                        ElseIf pVal.ItemUID = "CopyFrom" Then
                            ' A blank CardCode vetoes the click and puts focus on that field.
                            If Trim(oForm.Items.Item("CardCode").Specific.string) = "" Then
                                SboApplication.SetStatusBarMessage("缺少业务伙伴编号!", BoMessageTime.bmt_Short)
                                oForm.Items.Item("CardCode").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                BubbleEvent = False
                                Exit Sub
                            End If

                            oDBSource = oForm.DataSources.DBDataSources.Item("@SJ_MMSRPRE")
                            oForm1 = PublicFun.FormCreate(SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.关联方收货_1.xml"), FormCount, MMS_INIT.sTitleKeyName)
                            Form_ModuleHas.Add(pVal.FormUID, oForm1.UniqueID)
                            Module_FormModuleHas.Add(oForm1.UniqueID, pVal.FormUID)
                            SboApplication.SetStatusBarMessage("正在加载数据!", BoMessageTime.bmt_Short, False)
                            ' The child's CardCode is filled from this form's CCardCode field, not
                            ' from CardCode.
                            oForm1.Items.Item("CardCode").Specific.String = oForm.Items.Item("CCardCode").Specific.String
                            SboApplication.SetStatusBarMessage("未清数据加载完成!", BoMessageTime.bmt_Short, False)

                        ElseIf pVal.ItemUID = "NBCreate2" Then '同步创建销售交货单
                            ' NBCreate2 posts a sales delivery into a second company database over
                            ' a new DI API connection; the guards below must all pass before
                            ' anything is created.
                            Dim oSboCompany As SAPbobsCOM.Company
                            oSboCompany = New SAPbobsCOM.Company
                            sSql = ""
                            Dim oRecordSet2 As DataRow()
                            Dim sSql2 As String = ""
                            Dim oRecordSet_conn As DataRow()
                            Dim sConnectSql As String = ""
                            Dim sConnectSql2 As String = ""
                            ' The external customer code (CCardCode) must be filled, because it
                            ' becomes the delivery's business partner.
                            If Trim(oForm.Items.Item("CCardCode").Specific.String) = "" Then
                                SboApplication.SetStatusBarMessage("请填写外部客户编号!", BoMessageTime.bmt_Short)
                                oForm.Items.Item("CCardCode").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                BubbleEvent = False
                                Exit Sub

                            End If
                            oDBSource = oForm.DataSources.DBDataSources.Item("@SJ_MMSRPRE")
                            oDBSource_Line = oForm.DataSources.DBDataSources.Item("@SJ_MMSRPRE1")
                            ' Posting reads the saved lines from the database, so the form must be
                            ' in OK mode with nothing unsaved.
                            If oForm.Mode <> BoFormMode.fm_OK_MODE Then
                                SboApplication.SetStatusBarMessage("请在确认模式下操作!", BoMessageTime.bmt_Short)
                                BubbleEvent = False
                                Exit Sub
                            End If
                            ' A non-empty U_SalDoc2 means this document was already delivered in
                            ' the second company; this header field is written after a successful
                            ' post and blocks a second one.
                            If Trim(oDBSource.GetValue("U_SalDoc2", 0)) <> "" Then
                                SboApplication.MessageBox("该单据已同步交货，请勿重复操作！")
                                Exit Sub
                            End If
                            ' Any saved line that has an item but no warehouse stops the post;
                            ' rows without an item code are ignored by this check.
                            sSql = " select 1 from [@SJ_MMSRPRE1] t0 where isnull(t0.u_whscode,'') = '' and isnull(t0.u_itemcode,'') <> '' and t0.DocEntry = '" & Replace(Trim(oForm.Items.Item("DocEntry").Specific.string), "'", "''") & "'"
                            oRecordSet2 = PublicFun.Get_DataRow(sSql, Connection, "")
                            If oRecordSet2.Length > 0 Then
                                SboApplication.SetStatusBarMessage("仓库不允许为空，请检查!", BoMessageTime.bmt_Short)
                                BubbleEvent = False
                                Exit Sub
                            End If
                            SboApplication.SetStatusBarMessage("开始同步交货...！", BoMessageTime.bmt_Short, False)
                            ' A freshly created Company object is not connected, so this block
                            ' runs on every click.
                            If oSboCompany.Connected = False Then
                                ' With U_IsGY 'Y' on the header, the shared account row
                                ' (U_IsGY='Y') of @SJ_CONF is used; otherwise it uses the row
                                ' whose U_UserName equals the logged-in SAP user. Only the first
                                ' matching row is taken.
                                If Trim(oDBSource.GetValue("U_IsGY", 0)) = "Y" Then
                                    sSql = "  select top 1 Name,U_DbUser,U_DbPwd,U_UserName,U_Password,U_Server,U_CompanyDB,U_LicenseS 
                                          from [@SJ_CONF]  where U_IsGY='Y' "
                                    oRecordSet_conn = PublicFun.Get_DataRow(sSql, Connection, "")
                                Else
                                    sSql = "  select top 1 Name,U_DbUser,U_DbPwd,U_UserName,U_Password,U_Server,U_CompanyDB,U_LicenseS 
                                          from [@SJ_CONF]  where U_UserName='" & Replace(Trim(SboApplication.Company.UserName), "'", "''") & "' "
                                    oRecordSet_conn = PublicFun.Get_DataRow(sSql, Connection, "")
                                End If

                                ' A missing row, or a row with an empty Name, ends the action with
                                ' a message asking to maintain the user's account or use the
                                ' shared account.
                                If oRecordSet_conn.Length > 0 Then
                                    If Trim(oRecordSet_conn(0)(0)) <> "" Then

                                        ' Server, company database, SAP user and password, and
                                        ' database user and password come from the @SJ_CONF row.
                                        ' The language is fixed to Chinese and the database server
                                        ' type to MSSQL 2016.
                                        oSboCompany.Server = oRecordSet_conn(0)("U_Server")
                                        oSboCompany.CompanyDB = oRecordSet_conn(0)("U_CompanyDB")
                                        oSboCompany.UserName = Trim(oRecordSet_conn(0)("U_UserName"))
                                        oSboCompany.Password = Trim(oRecordSet_conn(0)("U_Password"))
                                        oSboCompany.DbUserName = oRecordSet_conn(0)("U_DbUser")
                                        oSboCompany.DbPassword = oRecordSet_conn(0)("U_DbPwd")
                                        oSboCompany.language = SAPbobsCOM.BoSuppLangs.ln_Chinese
                                        oSboCompany.DbServerType = SAPbobsCOM.BoDataServerTypes.dst_MSSQL2016
                                    Else
                                        SboApplication.MessageBox("没有维护当前用户 - [" & Trim(SboApplication.Company.UserName) & "]，对应的账号信息，请在同步用户清单检查或者选择使用共用账号同步！")
                                        Exit Sub
                                    End If
                                Else
                                    SboApplication.MessageBox("没有维护当前用户 - [" & Trim(SboApplication.Company.UserName) & "]，对应的账号信息，请在同步用户清单检查或者选择使用共用账号同步！")
                                    Exit Sub
                                End If

                                Dim errString3 As String = ""
                                Dim errCode3 As Integer

                                ' Connect returns a non-zero code on failure, and GetLastError
                                ' then supplies the message shown to the user.
                                If oSboCompany.Connect() <> 0 Then
                                    oSboCompany.GetLastError(errCode3, errString3)
                                    SboApplication.MessageBox("服务器连接失败失败：" & errString3)
                                    BubbleEvent = False
                                    Exit Sub
                                End If
                                ' The Finally at the end of this Try disconnects the second
                                ' company on every exit path, including the Exit Sub after a
                                ' failed Add and any exception.
                                Try

                                Dim iLine As Integer
                                Dim oPurchaseOrderQ As SAPbobsCOM.Documents
                                ' Despite the variable name, the object is a delivery note created
                                ' through the second company's connection.
                                oPurchaseOrderQ = oSboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oDeliveryNotes)
                                oMatrix = oForm.Items.Item("Mat").Specific
                                ' Joins header and lines for this DocEntry. The customer is the
                                ' header's U_CCardCode, and the warehouse is U_NBWhsCode of the
                                ' business partner in U_SCardCode, with '' when absent. Header
                                ' values repeat on every joined row, so only row 0 is read, and a
                                ' document with no line rows returns nothing and indexing row 0
                                ' throws into the outer Catch.
                                sSql = "select t0.U_CCardCode as [客户代码],  " & vbLf &
                                    vbTab & "t0.U_CCardName as [客户名称], " & vbLf &
                                    vbTab & "t1.U_ItemCode as [物料编号], " & vbLf &
                                    vbTab & "t1.U_Price as [单价], " & vbLf &
                                    vbTab & "t1.U_Qty as [数量], " & vbLf &
                                    vbTab & "t1.U_VatGroup as [税码], " & vbLf &
                                    vbTab & "isnull(t2.U_NBWhsCode,'') 内部交易仓库 " & vbLf &
                                    "from [@SJ_MMSRPRE] t0  " & vbLf &
                                    vbTab & "inner join [@SJ_MMSRPRE1] t1 on t0.DocEntry = t1.DocEntry " & vbLf &
                                    vbTab & "left join OCRD t2 on t0.U_SCardCode=t2.CardCode " & vbLf &
                                    "where t0.DocEntry = '" & Replace(Trim(oForm.Items.Item("DocEntry").Specific.string), "'", "''") & "' "
                                oRecordSet2 = PublicFun.Get_DataRow(sSql, Connection, "")

                                oPurchaseOrderQ.CardCode = oRecordSet2(0)("客户代码")
                                ' Posting, document and due dates are passed as the form's display
                                ' strings.
                                oPurchaseOrderQ.DocDate = oForm.Items.Item("DocDate").Specific.string '过账日期
                                oPurchaseOrderQ.TaxDate = oForm.Items.Item("TaxDate").Specific.string '单据日期
                                oPurchaseOrderQ.DocDueDate = oForm.Items.Item("DueDate").Specific.string '到期日期
                                oPurchaseOrderQ.Comments = "基于 关联方交易单号: " & Trim(oForm.Items.Item("DocEntry").Specific.string) & ""

                                Dim otmplentry As String = "(''"
                                Dim mbollnull As Boolean = False '行是否有效
                                Dim HaveData As Boolean = False '是否有行可收货
                                ' Walks every row of the line data source. A row becomes a
                                ' document line only when it has an item code and U_Qty above 0,
                                ' so blank rows and zero quantities are skipped. U_IsCreate is not
                                ' consulted on this path.
                                For iLine = 0 To oDBSource_Line.Size - 1
                                    If Trim(oDBSource_Line.GetValue("U_ItemCode", iLine)) <> "" And oDBSource_Line.GetValue("U_Qty", iLine) > 0 Then
                                        HaveData = True
                                        '交货单行
                                        SboApplication.SetStatusBarMessage("正在交货第 " & iLine + 1 & " 行", BoMessageTime.bmt_Short, False)
                                        ' Each line is based on line U_SalLine of document
                                        ' U_SalDoc with base type 17, and the same pair is copied
                                        ' into U_ROWDoc and U_ROWLine.
                                        oPurchaseOrderQ.Lines.ItemCode = Trim(oDBSource_Line.GetValue("U_ItemCode", iLine))
                                        oPurchaseOrderQ.Lines.Quantity = IIf(IsDBNull(oDBSource_Line.GetValue("U_Qty", iLine)) = True, 0, oDBSource_Line.GetValue("U_Qty", iLine))
                                        oPurchaseOrderQ.Lines.BaseEntry = Trim(oDBSource_Line.GetValue("U_SalDoc", iLine))
                                        oPurchaseOrderQ.Lines.BaseLine = Trim(oDBSource_Line.GetValue("U_SalLine", iLine))
                                        oPurchaseOrderQ.Lines.BaseType = 17
                                        oPurchaseOrderQ.Lines.UserFields.Fields.Item("U_ROWDoc").Value = Trim(oDBSource_Line.GetValue("U_SalDoc", iLine))
                                        oPurchaseOrderQ.Lines.UserFields.Fields.Item("U_ROWLine").Value = Trim(oDBSource_Line.GetValue("U_SalLine", iLine))

                                        ' Every line gets the single internal-trade warehouse from
                                        ' row 0 of the header query, not the line's own U_WhsCode.
                                        oPurchaseOrderQ.Lines.WarehouseCode = oRecordSet2(0)("内部交易仓库")

                                        'Add Fields
                                        oPurchaseOrderQ.Lines.UserFields.Fields.Item("U_ODLNQty").Value = CDbl(IIf(IsDBNull(oDBSource_Line.GetValue("U_ODLNQty", iLine)) = True, 0, oDBSource_Line.GetValue("U_ODLNQty", iLine)))
                                        oPurchaseOrderQ.Lines.UserFields.Fields.Item("U_ODLNYPQty").Value = CDbl(IIf(IsDBNull(oDBSource_Line.GetValue("U_ODLNYPQty", iLine)) = True, 0, oDBSource_Line.GetValue("U_ODLNYPQty", iLine)))
                                        oPurchaseOrderQ.Lines.UserFields.Fields.Item("U_Price").Value = CDbl(IIf(IsDBNull(oDBSource_Line.GetValue("U_Price", iLine)) = True, 0, oDBSource_Line.GetValue("U_Price", iLine)))
                                        ' These user fields point back to this related-party
                                        ' document: U_BaseEntry and U_BaseNum both hold its
                                        ' DocEntry, U_BaseLine holds the row's LineId and
                                        ' U_BaseType holds 'SJ_RPRE'.
                                        oPurchaseOrderQ.Lines.UserFields.Fields.Item("U_BaseEntry").Value = Trim(oForm.Items.Item("DocEntry").Specific.string)
                                        oPurchaseOrderQ.Lines.UserFields.Fields.Item("U_BaseNum").Value = Trim(oForm.Items.Item("DocEntry").Specific.string)
                                        oPurchaseOrderQ.Lines.UserFields.Fields.Item("U_BaseLine").Value = Trim(oDBSource_Line.GetValue("LineId", iLine))
                                        oPurchaseOrderQ.Lines.UserFields.Fields.Item("U_BaseType").Value = "SJ_RPRE"

                                        Dim sSql_batchSelect As String = ""
                                        Dim oRecordSet_batchSelect As DataRow()

                                        ' Batch-managed items get their batches from
                                        ' SJ_BatchSelect rows of this document, line and item. All
                                        ' such rows are taken, whatever their DocStatus.
                                        If PublicClass.PublicFun.Item_IsManBtchNum(Trim(IIf(IsDBNull(oDBSource_Line.GetValue("U_ItemCode", iLine)) = True, 0, oDBSource_Line.GetValue("U_ItemCode", iLine)))) Then

                                            sSql_batchSelect = "select DistNumber as 批次编号,Quantity as 批次数量 from  SJ_BatchSelect 
                                                        where DocType='SJ_RPRE' and DocEntry='" & Replace(Trim(oForm.Items.Item("DocEntry").Specific.string), "'", "''") & "' and LineId='" & Replace(Trim(oDBSource_Line.GetValue("LineId", iLine)), "'", "''") & "' and ItemCode='" & Replace(Trim(oDBSource_Line.GetValue("U_ItemCode", iLine)), "'", "''") & "'  "
                                            oRecordSet_batchSelect = PublicFun.Get_DataRow(sSql_batchSelect, Connection, "")

                                            If oRecordSet_batchSelect.Length > 0 Then
                                                For i As Integer = 0 To oRecordSet_batchSelect.Length - 1
                                                    ' For each selected batch, admission date, number
                                                    ' and quantity are set on the current batch line,
                                                    ' then Add appends it. Example: batches B1 of 4 and
                                                    ' B2 of 6 produce two batch entries totalling 10.
                                                    oPurchaseOrderQ.Lines.BatchNumbers.AddmisionDate = Now()
                                                    oPurchaseOrderQ.Lines.BatchNumbers.BatchNumber = oRecordSet_batchSelect(i)("批次编号")
                                                    oPurchaseOrderQ.Lines.BatchNumbers.Quantity = oRecordSet_batchSelect(i)("批次数量")
                                                    oPurchaseOrderQ.Lines.BatchNumbers.Add()
                                                Next
                                            End If
                                        End If

                                        ' sSql2 collects the LineId of each row turned into a
                                        ' document line as a comma-separated list; rows 1 and 3
                                        ' give "1,3,".
                                        sSql2 = sSql2 & Trim(oDBSource_Line.GetValue("LineId", iLine)) & ","
                                        ' Lines.Add appends a new document line and makes it
                                        ' current, so the next qualifying row fills a fresh line.
                                        oPurchaseOrderQ.Lines.Add()
                                    End If
                                Next

                                Dim err2 As Integer

                                ' A non-zero result from Add means the second company rejected the
                                ' document. The DI error text is shown, and Exit Sub leaves
                                ' through the Finally, which disconnects.
                                If oPurchaseOrderQ.Add() <> 0 Then
                                    Dim errString As String = ""
                                    oSboCompany.GetLastError(err2, errString)
                                    SboApplication.MessageBox("同步销售交货单 失败：" & errString)
                                    Exit Sub
                                Else
                                    Dim sSql_Update As String = ""
                                    Dim str_SaleDocNum As String = ""
                                    Dim oUpdateRecordSet As DataRow()
                                    ' GetNewObjectCode returns the key of the document just added.
                                    ' It is called twice, and the value in str_PurchDocEntry is
                                    ' the one written back.
                                    oSboCompany.GetNewObjectCode(str_SaleDocNum)
                                    Dim str_PurchDocEntry As String = ""

                                    oSboCompany.GetNewObjectCode(str_PurchDocEntry)
                                    ' The second company is disconnected before the write-back,
                                    ' which runs on this add-on's own Connection against the
                                    ' current database.
                                    oSboCompany.Disconnect()

                                    ' Storing the new key in U_SalDoc2 is what arms the duplicate
                                    ' guard at the start of this branch.
                                    sSql_Update = "update [@SJ_MMSRPRE] set U_SalDoc2='" & Replace(str_PurchDocEntry, "'", "''") & "' where DocEntry= '" & Replace(Trim(oForm.Items.Item("DocEntry").Specific.String), "'", "''") & "'"
                                    oUpdateRecordSet = PublicFun.Get_DataRow(sSql_Update, Connection, "")
                                End If
                                Finally
                                    ' Connected is tested first, so a connection already closed
                                    ' after a successful Add is not closed twice.
                                    If oSboCompany.Connected Then oSboCompany.Disconnect()
                                End Try
                                ' After a successful post the form is switched to update mode and
                                ' its button 1 is clicked. This runs the before-action checks for
                                ' button 1 and the standard save of the form.
                                oForm.Freeze(True)
                                oForm.Mode = BoFormMode.fm_UPDATE_MODE
                                oForm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                oForm.Freeze(False)

                                ' The user gets a success message and menu 1304 is activated. The
                                ' shared SboCompany reference is then set to Nothing and a garbage
                                ' collection is forced.
                                SboApplication.MessageBox("同步成功！")
                                SboApplication.ActivateMenuItem("1304")
                                SboCompany = Nothing
                                System.GC.Collect()
                            End If
                        ElseIf pVal.ItemUID = "NBCreate" Then '同步创建采购收货单
                            ' NBCreate mirrors NBCreate2 but posts a purchase goods receipt in the
                            ' second company, guarded by U_PODoc instead of U_SalDoc2, and it does
                            ' not require CCardCode.
                            Dim oSboCompany As SAPbobsCOM.Company
                            oSboCompany = New SAPbobsCOM.Company
                            sSql = ""
                            Dim oRecordSet2 As DataRow()
                            Dim sSql2 As String = ""
                            Dim oRecordSet_conn As DataRow()
                            Dim sConnectSql As String = ""
                            Dim sConnectSql2 As String = ""

                            oDBSource = oForm.DataSources.DBDataSources.Item("@SJ_MMSRPRE")
                            oDBSource_Line = oForm.DataSources.DBDataSources.Item("@SJ_MMSRPRE1")
                            If oForm.Mode <> BoFormMode.fm_OK_MODE Then
                                SboApplication.SetStatusBarMessage("请在确认模式下操作!", BoMessageTime.bmt_Short)
                                BubbleEvent = False
                                Exit Sub
                            End If
                            ' A non-empty U_PODoc means the goods receipt was already created; the
                            ' write-back at the end of this branch fills it.
                            If Trim(oDBSource.GetValue("U_PODoc", 0)) <> "" Then
                                SboApplication.MessageBox("该单据已同步收货，请勿重复操作！")
                                Exit Sub
                            End If
                            sSql = " select 1 from [@SJ_MMSRPRE1] t0 where isnull(t0.u_whscode,'') = '' and isnull(t0.u_itemcode,'') <> '' and t0.DocEntry = '" & Replace(Trim(oForm.Items.Item("DocEntry").Specific.string), "'", "''") & "'"
                            oRecordSet2 = PublicFun.Get_DataRow(sSql, Connection, "")
                            If oRecordSet2.Length > 0 Then
                                SboApplication.SetStatusBarMessage("仓库不允许为空，请检查!", BoMessageTime.bmt_Short)
                                BubbleEvent = False
                                Exit Sub
                            End If
                            SboApplication.SetStatusBarMessage("开始同步收货...！", BoMessageTime.bmt_Short, False)
                            If oSboCompany.Connected = False Then
                                If Trim(oDBSource.GetValue("U_IsGY", 0)) = "Y" Then
                                    sSql = "  select top 1 Name,U_DbUser,U_DbPwd,U_UserName,U_Password,U_Server,U_CompanyDB,U_LicenseS 
                                          from [@SJ_CONF]  where U_IsGY='Y' "
                                    oRecordSet_conn = PublicFun.Get_DataRow(sSql, Connection, "")
                                Else
                                    sSql = "  select top 1 Name,U_DbUser,U_DbPwd,U_UserName,U_Password,U_Server,U_CompanyDB,U_LicenseS 
                                          from [@SJ_CONF]  where U_UserName='" & Replace(Trim(SboApplication.Company.UserName), "'", "''") & "' "
                                    oRecordSet_conn = PublicFun.Get_DataRow(sSql, Connection, "")
                                End If

                                If oRecordSet_conn.Length > 0 Then
                                    If Trim(oRecordSet_conn(0)(0)) <> "" Then

                                        oSboCompany.Server = oRecordSet_conn(0)("U_Server")
                                        oSboCompany.CompanyDB = oRecordSet_conn(0)("U_CompanyDB")
                                        oSboCompany.UserName = Trim(oRecordSet_conn(0)("U_UserName"))
                                        oSboCompany.Password = Trim(oRecordSet_conn(0)("U_Password"))
                                        oSboCompany.DbUserName = oRecordSet_conn(0)("U_DbUser")
                                        oSboCompany.DbPassword = oRecordSet_conn(0)("U_DbPwd")
                                        oSboCompany.language = SAPbobsCOM.BoSuppLangs.ln_Chinese
                                        oSboCompany.DbServerType = SAPbobsCOM.BoDataServerTypes.dst_MSSQL2016
                                    Else
                                        SboApplication.MessageBox("没有维护当前用户 - [" & Trim(SboApplication.Company.UserName) & "]，对应的账号信息，请在同步用户清单检查或者选择使用共用账号同步！")
                                        Exit Sub
                                    End If
                                Else
                                    SboApplication.MessageBox("没有维护当前用户 - [" & Trim(SboApplication.Company.UserName) & "]，对应的账号信息，请在同步用户清单检查或者选择使用共用账号同步！")
                                    Exit Sub
                                End If

                                Dim errString3 As String = ""
                                Dim errCode3 As Integer

                                If oSboCompany.Connect() <> 0 Then
                                    oSboCompany.GetLastError(errCode3, errString3)
                                    SboApplication.MessageBox("服务器连接失败失败：" & errString3)
                                    BubbleEvent = False
                                    Exit Sub
                                End If
                                Try
                                Dim iLine As Integer
                                Dim oPurchaseOrderQ As SAPbobsCOM.Documents
                                ' Despite the variable name, the object created through the second
                                ' company is a purchase delivery note (goods receipt).
                                oPurchaseOrderQ = oSboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oPurchaseDeliveryNotes)
                                oMatrix = oForm.Items.Item("Mat").Specific
                                ' The vendor is the header's U_SCardCode, and the internal-trade
                                ' warehouse is that same partner's U_NBWhsCode. Only row 0 is
                                ' read, so the document needs at least one line row.
                                sSql = "select t0.U_SCardCode as [供应商代码],  " & vbLf &
                                    vbTab & "t0.U_SCardName as [供应商名称], " & vbLf &
                                    vbTab & "t1.U_ItemCode as [物料编号], " & vbLf &
                                    vbTab & "t1.U_Price as [单价], " & vbLf &
                                    vbTab & "t1.U_Qty as [数量], " & vbLf &
                                    vbTab & "t1.U_VatGroup as [税码], " & vbLf &
                                    vbTab & "isnull(t2.U_NBWhsCode,'') 内部交易仓库 " & vbLf &
                                    "from [@SJ_MMSRPRE] t0  " & vbLf &
                                    vbTab & "inner join [@SJ_MMSRPRE1] t1 on t0.DocEntry = t1.DocEntry " & vbLf &
                                    vbTab & "left join OCRD t2 on t0.U_SCardCode=t2.CardCode " & vbLf &
                                    "where t0.DocEntry = '" & Replace(Trim(oForm.Items.Item("DocEntry").Specific.string), "'", "''") & "' "
                                oRecordSet2 = PublicFun.Get_DataRow(sSql, Connection, "")

                                oPurchaseOrderQ.CardCode = oRecordSet2(0)("供应商代码")
                                oPurchaseOrderQ.DocDate = oForm.Items.Item("DocDate").Specific.string '过账日期
                                oPurchaseOrderQ.TaxDate = oForm.Items.Item("TaxDate").Specific.string '单据日期
                                oPurchaseOrderQ.DocDueDate = oForm.Items.Item("DueDate").Specific.string '到期日期
                                oPurchaseOrderQ.Comments = "基于 关联方交易单号: " & Trim(oForm.Items.Item("DocEntry").Specific.string) & ""

                                Dim otmplentry As String = "(''"
                                Dim mbollnull As Boolean = False '行是否有效
                                Dim HaveData As Boolean = False '是否有行可收货
                                ' Row selection matches the delivery path: an item code and U_Qty
                                ' above 0, with U_IsCreate not checked.
                                For iLine = 0 To oDBSource_Line.Size - 1
                                    If Trim(oDBSource_Line.GetValue("U_ItemCode", iLine)) <> "" And oDBSource_Line.GetValue("U_Qty", iLine) > 0 Then
                                        HaveData = True
                                        SboApplication.SetStatusBarMessage("正在收货第 " & iLine + 1 & " 行", BoMessageTime.bmt_Short, False)
                                        oPurchaseOrderQ.Lines.ItemCode = Trim(oDBSource_Line.GetValue("U_ItemCode", iLine))
                                        oPurchaseOrderQ.Lines.Quantity = IIf(IsDBNull(oDBSource_Line.GetValue("U_Qty", iLine)) = True, 0, oDBSource_Line.GetValue("U_Qty", iLine))
                                        ' Each receipt line is based on line U_POLine of document
                                        ' U_PODoc with base type 22, mirrored into U_ROWDoc and
                                        ' U_ROWLine.
                                        oPurchaseOrderQ.Lines.BaseEntry = Trim(oDBSource_Line.GetValue("U_PODoc", iLine))
                                        oPurchaseOrderQ.Lines.BaseLine = Trim(oDBSource_Line.GetValue("U_POLine", iLine))
                                        oPurchaseOrderQ.Lines.BaseType = 22

                                        '交付仓库设置
                                        oPurchaseOrderQ.Lines.WarehouseCode = oRecordSet2(0)("内部交易仓库")

                                        'Add Fields
                                        oPurchaseOrderQ.Lines.UserFields.Fields.Item("U_ODLNQty").Value = CDbl(IIf(IsDBNull(oDBSource_Line.GetValue("U_ODLNQty", iLine)) = True, 0, oDBSource_Line.GetValue("U_ODLNQty", iLine)))
                                        oPurchaseOrderQ.Lines.UserFields.Fields.Item("U_ODLNYPQty").Value = CDbl(IIf(IsDBNull(oDBSource_Line.GetValue("U_ODLNYPQty", iLine)) = True, 0, oDBSource_Line.GetValue("U_ODLNYPQty", iLine)))
                                        oPurchaseOrderQ.Lines.UserFields.Fields.Item("U_Price").Value = CDbl(IIf(IsDBNull(oDBSource_Line.GetValue("U_Price", iLine)) = True, 0, oDBSource_Line.GetValue("U_Price", iLine)))
                                        oPurchaseOrderQ.Lines.UserFields.Fields.Item("U_BaseEntry").Value = Trim(oForm.Items.Item("DocEntry").Specific.string)
                                        oPurchaseOrderQ.Lines.UserFields.Fields.Item("U_BaseNum").Value = Trim(oForm.Items.Item("DocEntry").Specific.string)
                                        oPurchaseOrderQ.Lines.UserFields.Fields.Item("U_BaseLine").Value = Trim(oDBSource_Line.GetValue("LineId", iLine))
                                        oPurchaseOrderQ.Lines.UserFields.Fields.Item("U_BaseType").Value = "SJ_RPRE"
                                        oPurchaseOrderQ.Lines.UserFields.Fields.Item("U_ROWDoc").Value = Trim(oDBSource_Line.GetValue("U_PODoc", iLine))
                                        oPurchaseOrderQ.Lines.UserFields.Fields.Item("U_ROWLine").Value = Trim(oDBSource_Line.GetValue("U_POLine", iLine))

                                        Dim sSql_batchSelect As String = ""
                                        Dim oRecordSet_batchSelect As DataRow()

                                        If PublicClass.PublicFun.Item_IsManBtchNum(Trim(IIf(IsDBNull(oDBSource_Line.GetValue("U_ItemCode", iLine)) = True, 0, oDBSource_Line.GetValue("U_ItemCode", iLine)))) Then

                                            sSql_batchSelect = "select DistNumber as 批次编号,Quantity as 批次数量 from  SJ_BatchSelect 
                                                        where DocType='SJ_RPRE' and DocEntry='" & Replace(Trim(oForm.Items.Item("DocEntry").Specific.string), "'", "''") & "' and LineId='" & Replace(Trim(oDBSource_Line.GetValue("LineId", iLine)), "'", "''") & "' and ItemCode='" & Replace(Trim(oDBSource_Line.GetValue("U_ItemCode", iLine)), "'", "''") & "'  "
                                            oRecordSet_batchSelect = PublicFun.Get_DataRow(sSql_batchSelect, Connection, "")

                                            If oRecordSet_batchSelect.Length > 0 Then
                                                For i As Integer = 0 To oRecordSet_batchSelect.Length - 1
                                                    oPurchaseOrderQ.Lines.BatchNumbers.AddmisionDate = Now()
                                                    oPurchaseOrderQ.Lines.BatchNumbers.BatchNumber = oRecordSet_batchSelect(i)("批次编号")
                                                    oPurchaseOrderQ.Lines.BatchNumbers.Quantity = oRecordSet_batchSelect(i)("批次数量")
                                                    oPurchaseOrderQ.Lines.BatchNumbers.Add()
                                                Next
                                            End If
                                        Else
                                            ' Items without batch management get a single bin
                                            ' allocation when the row's own U_WhsCode has bins
                                            ' enabled. The bin test uses that line warehouse,
                                            ' while the document line itself is posted to the
                                            ' internal-trade warehouse.
                                            If PublicClass.PublicFun.If_WarehouseBinActivat(Trim(oDBSource_Line.GetValue("U_WhsCode", iLine)), "") = True Then
                                                oPurchaseOrderQ.Lines.BinAllocations.SetCurrentLine(0)
                                                oPurchaseOrderQ.Lines.BinAllocations.AllowNegativeQuantity = SAPbobsCOM.BoYesNoEnum.tNO
                                                oPurchaseOrderQ.Lines.BinAllocations.SerialAndBatchNumbersBaseLine = 0
                                                ' The bin entry is looked up from the row's
                                                ' U_FLocation and receives the whole line quantity.
                                                ' A row of 12 produces one allocation of 12 to that
                                                ' bin.
                                                oPurchaseOrderQ.Lines.BinAllocations.BinAbsEntry = PublicClass.PublicFun.Get_BinAbsEntryByLocation(Trim(oDBSource_Line.GetValue("U_FLocation", iLine)), "")
                                                oPurchaseOrderQ.Lines.BinAllocations.Quantity = IIf(IsDBNull(oDBSource_Line.GetValue("U_Qty", iLine)) = True, 0, oDBSource_Line.GetValue("U_Qty", iLine))
                                                oPurchaseOrderQ.Lines.BinAllocations.Add()

                                            End If


                                        End If

                                        sSql2 = sSql2 & Trim(oDBSource_Line.GetValue("LineId", iLine)) & ","
                                        oPurchaseOrderQ.Lines.Add()
                                    End If
                                Next


                                Dim err2 As Integer

                                If oPurchaseOrderQ.Add() <> 0 Then
                                    Dim errString As String = ""
                                    oSboCompany.GetLastError(err2, errString)
                                    SboApplication.MessageBox("同步采购收货单 失败：" & errString)
                                    Exit Sub
                                Else
                                    Dim sSql_Update As String = ""
                                    Dim str_SaleDocNum As String = ""
                                    Dim oUpdateRecordSet As DataRow()
                                    oSboCompany.GetNewObjectCode(str_SaleDocNum)
                                    Dim str_PurchDocEntry As String = ""

                                    oSboCompany.GetNewObjectCode(str_PurchDocEntry)
                                    oSboCompany.Disconnect()

                                    ' The new receipt key goes into U_PODoc through
                                    ' GlobalObject.Connection, which arms the duplicate guard of
                                    ' this branch.
                                    sSql_Update = "update[@SJ_MMSRPRE] set U_PODoc='" & Replace(str_PurchDocEntry, "'", "''") & "' where DocEntry= '" & Replace(Trim(oForm.Items.Item("DocEntry").Specific.String), "'", "''") & "'"
                                    oUpdateRecordSet = PublicFun.Get_DataRow(sSql_Update, GlobalObject.Connection, "")
                                End If
                                Finally
                                    If oSboCompany.Connected Then oSboCompany.Disconnect()
                                End Try
                                oForm.Freeze(True)
                                oForm.Mode = BoFormMode.fm_UPDATE_MODE
                                oForm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                oForm.Freeze(False)

                                SboApplication.MessageBox("同步成功！")
                                SboApplication.ActivateMenuItem("1304")
                                SboCompany = Nothing
                                System.GC.Collect()
                            End If
                        ElseIf pVal.ItemUID = "submit" Then '创建内部销售交货单
                            ' The submit button posts an internal sales delivery in the company
                            ' the user is logged into, through the shared SboCompany rather than a
                            ' second connection.
                            Dim oSboCompany As SAPbobsCOM.Company
                            oSboCompany = New SAPbobsCOM.Company
                            sSql = ""
                            Dim oRecordSet2 As DataRow()
                            Dim sSql2 As String = ""
                            Dim sConnectSql As String = ""
                            Dim sConnectSql2 As String = ""

                            If oForm.Mode <> BoFormMode.fm_OK_MODE Then
                                SboApplication.SetStatusBarMessage("请在确认模式下操作!", BoMessageTime.bmt_Short)
                                BubbleEvent = False
                                Exit Sub
                            End If

                            ' The header's saved U_Status must be 'N', with NULL read as 'N'. Any
                            ' other status means the document is finished and the action stops.
                            sSql = " select isnull(U_Status,'N') U_Status from [@SJ_MMSRPRE] t0 where t0.DocEntry = '" & Replace(Trim(oForm.Items.Item("DocEntry").Specific.string), "'", "''") & "'"
                            oRecordSet2 = PublicFun.Get_DataRow(sSql, Connection, "")
                            If Trim(oRecordSet2(0)(0)) <> "N" Then
                                SboApplication.SetStatusBarMessage("该订单已经完成，操作终止!", BoMessageTime.bmt_Short)
                                BubbleEvent = False
                                Exit Sub
                            End If
                            oDBSource = oForm.DataSources.DBDataSources.Item("@SJ_MMSRPRE")
                            ' A non-empty U_SalDoc means the internal delivery was already
                            ' created; the success path below fills it.
                            If Trim(oDBSource.GetValue("U_SalDoc", 0)) <> "" Then
                                SboApplication.MessageBox("该单据已内部交货，请勿重复操作！")
                                Exit Sub
                            End If

                            sSql = " select 1 from [@SJ_MMSRPRE1] t0 where isnull(t0.u_whscode,'') = '' and isnull(t0.u_itemcode,'') <> '' and t0.DocEntry = '" & Replace(Trim(oForm.Items.Item("DocEntry").Specific.string), "'", "''") & "'"
                            oRecordSet2 = PublicFun.Get_DataRow(sSql, Connection, "")
                            If oRecordSet2.Length > 0 Then
                                SboApplication.SetStatusBarMessage("仓库不允许为空，请检查!", BoMessageTime.bmt_Short)
                                BubbleEvent = False
                                Exit Sub
                            End If

                            ' oSboCompany is newly created and never connected, so this block
                            ' always runs; the posting itself goes through SboCompany.
                            If oSboCompany.Connected = False Then
                                oMatrix = oForm.Items.Item("Mat").Specific
                                ' Only the customer code in column 0 of the first joined row is
                                ' used; the header's U_CardCode becomes the delivery's business
                                ' partner.
                                sSql = "select t0.U_CardCode as [客户编号],  " & vbLf &
                                    vbTab & "t0.U_CardName as [客户名称], " & vbLf &
                                    vbTab & "t1.U_ItemCode as [物料编号], " & vbLf &
                                    vbTab & "t1.U_Price as [单价], " & vbLf &
                                    vbTab & "t1.U_Qty as [数量], " & vbLf &
                                    vbTab & "t1.U_VatGroup as [税码] " & vbLf &
                                    "from [@SJ_MMSRPRE] t0  " & vbLf &
                                    vbTab & "inner join [@SJ_MMSRPRE1] t1 on t0.DocEntry = t1.DocEntry " & vbLf &
                                    "where t0.DocEntry = '" & Replace(Trim(oForm.Items.Item("DocEntry").Specific.string), "'", "''") & "' "
                                oRecordSet2 = PublicFun.Get_DataRow(sSql, Connection, "")

                                ' PublicFun.SetCompany prepares the shared SboCompany before
                                ' GetBusinessObject is called on it.
                                PublicFun.SetCompany(True, SboApplication, SboCompany)


                                Dim oDeliveryNotes As SAPbobsCOM.Documents
                                oDeliveryNotes = SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oDeliveryNotes)
                                SboApplication.SetStatusBarMessage("开始创建销售交货...！", BoMessageTime.bmt_Short, False)


                                oDBSource = oForm.DataSources.DBDataSources.Item("@SJ_MMSRPRE")
                                oDBSource_Line = oForm.DataSources.DBDataSources.Item("@SJ_MMSRPRE1")

                                oDeliveryNotes.CardCode = oRecordSet2(0)("客户编号")  '获取数据源信息
                                oDeliveryNotes.DocDate = oForm.Items.Item("DocDate").Specific.string '过账日期
                                oDeliveryNotes.TaxDate = oForm.Items.Item("TaxDate").Specific.string '单据日期
                                oDeliveryNotes.DocDueDate = oForm.Items.Item("DueDate").Specific.string '到期日期
                                oDeliveryNotes.Comments = "基于 关联方交易单号: " & Trim(oForm.Items.Item("DocEntry").Specific.string) & ""

                                Dim otmplentry As String = "(''"
                                Dim mbollnull As Boolean = False '行是否有效
                                Dim HaveData As Boolean = False '是否有行可收货
                                Dim iLine As Integer
                                For iLine = 0 To oDBSource_Line.Size - 1
                                    ' Besides an item code and U_Qty above 0, a row must not be
                                    ' flagged U_IsCreate = 'Y', so rows marked as created are left
                                    ' out.
                                    If Trim(oDBSource_Line.GetValue("U_ItemCode", iLine)) <> "" And Trim(oDBSource_Line.GetValue("U_IsCreate", iLine)) <> "Y" And oDBSource_Line.GetValue("U_Qty", iLine) > 0 Then
                                        HaveData = True
                                        SboApplication.SetStatusBarMessage("正在交货第 " & iLine + 1 & " 行", BoMessageTime.bmt_Short, False)
                                        oDeliveryNotes.Lines.ItemCode = Trim(oDBSource_Line.GetValue("U_ItemCode", iLine))
                                        oDeliveryNotes.Lines.Quantity = IIf(IsDBNull(oDBSource_Line.GetValue("U_Qty", iLine)) = True, 0, oDBSource_Line.GetValue("U_Qty", iLine))

                                        ' Base document and line come from the row's U_BaseEntry
                                        ' and U_BaseLine with base type 17, mirrored into U_ROWDoc
                                        ' and U_ROWLine.
                                        oDeliveryNotes.Lines.BaseEntry = Trim(oDBSource_Line.GetValue("U_BaseEntry", iLine))
                                        oDeliveryNotes.Lines.BaseLine = Trim(oDBSource_Line.GetValue("U_BaseLine", iLine))
                                        oDeliveryNotes.Lines.BaseType = 17
                                        oDeliveryNotes.Lines.UserFields.Fields.Item("U_ROWDoc").Value = Trim(oDBSource_Line.GetValue("U_BaseEntry", iLine))
                                        oDeliveryNotes.Lines.UserFields.Fields.Item("U_ROWLine").Value = Trim(oDBSource_Line.GetValue("U_BaseLine", iLine))
                                        ' Unlike the two second-company paths, each line ships
                                        ' from the warehouse on its own row.
                                        oDeliveryNotes.Lines.WarehouseCode = Trim(oDBSource_Line.GetValue("U_WhsCode", iLine))
                                        'Add Fields
                                        oDeliveryNotes.Lines.UserFields.Fields.Item("U_ODLNQty").Value = CDbl(IIf(IsDBNull(oDBSource_Line.GetValue("U_ODLNQty", iLine)) = True, 0, oDBSource_Line.GetValue("U_ODLNQty", iLine)))
                                        oDeliveryNotes.Lines.UserFields.Fields.Item("U_ODLNYPQty").Value = CDbl(IIf(IsDBNull(oDBSource_Line.GetValue("U_ODLNYPQty", iLine)) = True, 0, oDBSource_Line.GetValue("U_ODLNYPQty", iLine)))
                                        oDeliveryNotes.Lines.UserFields.Fields.Item("U_Price").Value = CDbl(IIf(IsDBNull(oDBSource_Line.GetValue("U_Price", iLine)) = True, 0, oDBSource_Line.GetValue("U_Price", iLine)))
                                        oDeliveryNotes.Lines.UserFields.Fields.Item("U_BaseEntry").Value = Trim(oForm.Items.Item("DocEntry").Specific.string)
                                        oDeliveryNotes.Lines.UserFields.Fields.Item("U_BaseNum").Value = Trim(oForm.Items.Item("DocEntry").Specific.string)
                                        oDeliveryNotes.Lines.UserFields.Fields.Item("U_BaseLine").Value = Trim(oDBSource_Line.GetValue("LineId", iLine))
                                        oDeliveryNotes.Lines.UserFields.Fields.Item("U_BaseType").Value = "SJ_RPRE"

                                        Dim sSql_batchSelect As String = ""
                                        Dim oRecordSet_batchSelect As DataRow()

                                        ' Batch items take their batches from SJ_BatchSelect.
                                        ' Other items get a whole-quantity bin allocation from
                                        ' U_FLocation when the line warehouse uses bins.
                                        If PublicClass.PublicFun.Item_IsManBtchNum(Trim(IIf(IsDBNull(oDBSource_Line.GetValue("U_ItemCode", iLine)) = True, 0, oDBSource_Line.GetValue("U_ItemCode", iLine)))) Then

                                            sSql_batchSelect = "select DistNumber as 批次编号,Quantity as 批次数量 from  SJ_BatchSelect 
                                                        where DocType='SJ_RPRE' and DocEntry='" & Replace(Trim(oForm.Items.Item("DocEntry").Specific.string), "'", "''") & "' and LineId='" & Replace(Trim(oDBSource_Line.GetValue("LineId", iLine)), "'", "''") & "' and ItemCode='" & Replace(Trim(oDBSource_Line.GetValue("U_ItemCode", iLine)), "'", "''") & "'  "
                                            oRecordSet_batchSelect = PublicFun.Get_DataRow(sSql_batchSelect, Connection, "")

                                            If oRecordSet_batchSelect.Length > 0 Then
                                                For i As Integer = 0 To oRecordSet_batchSelect.Length - 1
                                                    oDeliveryNotes.Lines.BatchNumbers.AddmisionDate = Now()
                                                    oDeliveryNotes.Lines.BatchNumbers.BatchNumber = oRecordSet_batchSelect(i)("批次编号")
                                                    oDeliveryNotes.Lines.BatchNumbers.Quantity = oRecordSet_batchSelect(i)("批次数量")
                                                    oDeliveryNotes.Lines.BatchNumbers.Add()
                                                Next
                                            End If
                                        Else
                                            If PublicClass.PublicFun.If_WarehouseBinActivat(Trim(oDBSource_Line.GetValue("U_WhsCode", iLine)), "") = True Then
                                                oDeliveryNotes.Lines.BinAllocations.SetCurrentLine(0)
                                                oDeliveryNotes.Lines.BinAllocations.AllowNegativeQuantity = SAPbobsCOM.BoYesNoEnum.tNO
                                                oDeliveryNotes.Lines.BinAllocations.SerialAndBatchNumbersBaseLine = 0
                                                oDeliveryNotes.Lines.BinAllocations.BinAbsEntry = PublicClass.PublicFun.Get_BinAbsEntryByLocation(Trim(oDBSource_Line.GetValue("U_FLocation", iLine)), "")
                                                oDeliveryNotes.Lines.BinAllocations.Quantity = IIf(IsDBNull(oDBSource_Line.GetValue("U_Qty", iLine)) = True, 0, oDBSource_Line.GetValue("U_Qty", iLine))
                                                oDeliveryNotes.Lines.BinAllocations.Add()
                                            End If
                                        End If

                                        sSql2 = sSql2 & Trim(oDBSource_Line.GetValue("LineId", iLine)) & ","
                                        oDeliveryNotes.Lines.Add()
                                    ElseIf Trim(oDBSource_Line.GetValue("U_ItemCode", iLine)) <> "" And Trim(oDBSource_Line.GetValue("U_IsCreate", iLine)) <> "Y" And oDBSource_Line.GetValue("U_Qty", iLine) <= 0 Then
                                        sSql2 = sSql2 & Trim(oDBSource_Line.GetValue("LineId", iLine)) & ","
                                    End If
                                Next

                                ' otmplentry ends as "('')", since no entries are appended inside
                                ' the loop.
                                otmplentry = otmplentry & ")"

                                ' This Add has no Finally around it. On failure the DI error from
                                ' SboCompany goes to the status bar and the handler exits with the
                                ' header untouched.
                                If oDeliveryNotes.Add() <> 0 Then
                                    Dim errString9 As String = ""
                                    Dim err9 As Integer
                                    SboCompany.GetLastError(err9, errString9)
                                    SboApplication.SetStatusBarMessage("创建失败!  " & errString9, BoMessageTime.bmt_Short, True)
                                    Exit Sub
                                Else
                                    Dim sSql_Update As String = ""
                                    Dim str_DocEntry As String = ""
                                    Dim str_DocNum As String = ""
                                    ' The key from the first GetNewObjectCode call is what gets
                                    ' stored in U_SalDoc.
                                    SboCompany.GetNewObjectCode(str_DocNum)
                                    SboCompany.GetNewObjectCode(str_DocEntry)

                                    ' One batch of two statements. The first closes the header
                                    ' (U_Status 'C') and records the new delivery in U_SalDoc. The
                                    ' second turns every active SJ_BatchSelect row of this
                                    ' document to DocStatus 'N', which drops those allocations
                                    ' from the per-warehouse totals the batch-selection query adds
                                    ' up.
                                    sSql_Update = " update [@SJ_MMSRPRE] set u_status = N'C',U_SalDoc='" & Replace(str_DocNum, "'", "''") & "' where " _
                                                   & "  DocEntry = '" & Replace(Trim(oForm.Items.Item("DocEntry").Specific.string), "'", "''") & "'  "
                                    '更新batchselect的未创建标志
                                    sSql_Update = sSql_Update & "update [SJ_BatchSelect] set DocStatus = 'N' 
                                                     where DocType = 'SJ_RPRE' and DocStatus = 'Y'
                                                     and DocEntry ='" & Replace(Trim(oForm.Items.Item("DocEntry").Specific.string), "'", "''") & "' "

                                    ' PublicFun.RecordSet runs both statements in a single call.
                                    PublicFun.RecordSet(sSql_Update, Connection, "")

                                    SboApplication.SetStatusBarMessage("创建销售交货 成功！", BoMessageTime.bmt_Short, False)
                                    oForm.Freeze(True)

                                    oForm.Freeze(False)
                                    ' A success box is shown, then menu 1304 is activated.
                                    SboApplication.MessageBox("交货成功！")
                                    SboApplication.ActivateMenuItem("1304")


                                End If
                            End If
                        End If
                    Else
                        ' Before-action path for button 1. Activating WL_XL first moves focus out
                        ' of the cell being edited, and any failure of that is ignored.
                        If pVal.ItemUID = "1" Then
                            Try
                                oForm.Items.Item("WL_XL").Specific.Active = True
                            Catch ex As Exception
                            End Try
                            ' Posting, due and document dates are checked in that order; the first
                            ' empty one gets focus and the save is vetoed.
                            If Trim(oForm.Items.Item("DocDate").Specific.String) = "" Then
                                oForm.Items.Item("DocDate").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                SboApplication.SetStatusBarMessage("过账日期不允许为空！", BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If
                            If Trim(oForm.Items.Item("DueDate").Specific.String) = "" Then
                                oForm.Items.Item("DueDate").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                SboApplication.SetStatusBarMessage("到期日期不允许为空！", BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If
                            If Trim(oForm.Items.Item("TaxDate").Specific.String) = "" Then
                                oForm.Items.Item("TaxDate").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                SboApplication.SetStatusBarMessage("单据日期不允许为空！", BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If
                        End If
                        ' In add mode, matrix rows without U_ItemCode are removed before saving.
                        If pVal.ItemUID = "1" And oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                            PublicFun.Menu_Del_MatErrRow("Mat", "@SJ_MMSRPRE1", oForm, "U_ItemCode", "", "", "")
                            oMatrix = oForm.Items.Item("Mat").Specific
                            ' If removal leaves no visible rows, an empty document would be added,
                            ' so the save is refused.
                            If oMatrix.VisualRowCount = 0 Then
                                SboApplication.SetStatusBarMessage("不允许添加空数据!", BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If
                        ElseIf pVal.ItemUID = "1" And oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE Then
                            ' In update mode the same row cleanup runs. SetItemStatus is then
                            ' called with False for Status 'Y' and True for Status 'N', and any
                            ' other status skips it.
                            PublicFun.Menu_Del_MatErrRow("Mat", "@SJ_MMSRPRE1", oForm, "U_ItemCode", "", "", "")
                            If oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE Then
                                If oForm.Items.Item("Status").Specific.selected.value = "Y" Then
                                    SetItemStatus(False, oForm)
                                ElseIf oForm.Items.Item("Status").Specific.selected.value = "N" Then
                                    SetItemStatus(True, oForm)
                                End If
                            End If
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                    ' After button 1 has successfully added a document, the form is still in add
                    ' mode, and Set_FormData lays down fresh defaults for the next entry.
                    If pVal.ItemUID = "1" And Not pVal.BeforeAction And pVal.ActionSuccess Then
                        If oForm.Mode = BoFormMode.fm_ADD_MODE Then
                            Set_FormData(oForm)
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                    ' The line matrix is fetched for every choose-from-list event, even ones on
                    ' header fields.
                    oMatrix = oForm.Items.Item("Mat").Specific
                    If pVal.ItemUID = "CardCode" Then
                        If pVal.BeforeAction = True Then

                        Else
                            Try
                                ' After the choice, the selection's CardCode column (row 0) is
                                ' written to CardCode. Any exception from reading the selection or
                                ' writing the field is swallowed.
                                oForm.Items.Item("CardCode").Specific.string = PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CardCode", 0)
                            Catch ex As Exception
                            End Try
                            Try
                                ' The name shown next to the code is looked up from the database
                                ' for whatever code now sits in CardCode.
                                oForm.Items.Item("CardName").Specific.string = PublicFun.Get_CardName(oForm.Items.Item("CardCode").Specific.string, Connection)
                            Catch ex As Exception
                            End Try
                        End If
                    ElseIf pVal.ItemUID = "SCardCode" Then
                        If pVal.BeforeAction = True Then

                        Else
                            Try
                                ' SCardCode uses the same pattern, reading the selection's
                                ' CardCode column into SCardCode and filling SCardName from it.
                                oForm.Items.Item("SCardCode").Specific.string = PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CardCode", 0)
                            Catch ex As Exception
                            End Try
                            Try
                                oForm.Items.Item("SCardName").Specific.string = PublicFun.Get_CardName(oForm.Items.Item("SCardCode").Specific.string, Connection)
                            Catch ex As Exception
                            End Try
                        End If
                    ElseIf pVal.ItemUID = "Mat" And (pVal.ColUID = "ItemName" Or pVal.ColUID = "ItemCode") Then
                        If pVal.BeforeAction = False Then
                            Try
                                ' Picking from either the ItemName or ItemCode cell fills both
                                ' cells of that row from the selected item. Each write fails
                                ' silently on its own.
                                oMatrix.Columns.Item("ItemName").Cells.Item(pVal.Row).Specific.string = PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "ItemName", 0)
                            Catch ex As Exception
                            End Try
                            Try
                                oMatrix.Columns.Item("ItemCode").Cells.Item(pVal.Row).Specific.string = PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "ItemCode", 0)
                            Catch ex As Exception
                            End Try
                        End If
                    ElseIf pVal.ItemUID = "Mat" And pVal.ColUID = "WhsCode" Then
                        If pVal.BeforeAction = False Then
                            Try
                                ' The chosen warehouse code is written into the row's WhsCode
                                ' cell.
                                oMatrix.Columns.Item("WhsCode").Cells.Item(pVal.Row).Specific.string = PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "WhsCode", 0)
                            Catch ex As Exception
                            End Try
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_VALIDATE
                    Dim dQuantity As Double = 0
                    ' After an edit of the order quantity (ODLNQty) or spare quantity (ODLNYPQty)
                    ' on a line, both limits are checked and U_Qty is recomputed as their sum.
                    If pVal.BeforeAction = False And pVal.ItemChanged = True And pVal.ItemUID = "Mat" And (pVal.ColUID = "ODLNQty" Or pVal.ColUID = "ODLNYPQty") Then
                        oMatrix = oForm.Items.Item("Mat").Specific
                        oForm.Freeze(True)
                        oDBSource_Line = oForm.DataSources.DBDataSources.Item("@SJ_MMSRPRE1")
                        ' The matrix is flushed first so the data source holds the value just
                        ' typed. Data-source offsets are 0-based, hence Row - 1.
                        oMatrix.FlushToDataSource()
                        ' An order quantity above U_DocQty is reset to the DocQty cell. Example:
                        ' DocQty 10 and a typed 12 become 10, and U_Qty becomes 10 plus the spare
                        ' quantity.
                        If CDbl(oDBSource_Line.GetValue("U_ODLNQty", pVal.Row - 1)) > CDbl(oDBSource_Line.GetValue("U_DocQty", pVal.Row - 1)) Then
                            SboApplication.SetStatusBarMessage("交货订单数量不能超过可交订单数量", BoMessageTime.bmt_Short, True)
                            oDBSource_Line.SetValue("U_ODLNQty", pVal.Row - 1, oMatrix.Columns.Item("DocQty").Cells.Item(pVal.Row).Specific.string)
                            oDBSource_Line.SetValue("U_Qty", pVal.Row - 1, CDbl(oDBSource_Line.GetValue("U_ODLNQty", pVal.Row - 1)) + CDbl(oDBSource_Line.GetValue("U_ODLNYPQty", pVal.Row - 1)))
                            oMatrix.LoadFromDataSource()
                            ' After reloading the matrix, the edited cell is clicked again so
                            ' focus returns to it.
                            oMatrix.Columns.Item(pVal.ColUID).Cells.Item(pVal.Row).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            oForm.Freeze(False)
                            Exit Sub
                        End If

                        ' The same limit applies to the spare quantity against U_DocYPQty.
                        ' Example: ODLNQty 8 (DocQty 10) passes the first check, and ODLNYPQty 2
                        ' against DocYPQty 1 is cut to 1, giving U_Qty 9.
                        If CDbl(oDBSource_Line.GetValue("U_ODLNYPQty", pVal.Row - 1)) > CDbl(oDBSource_Line.GetValue("U_DocYPQty", pVal.Row - 1)) Then
                            SboApplication.SetStatusBarMessage("交货备品数量不能超过可交备品数量!", BoMessageTime.bmt_Short, True)
                            oDBSource_Line.SetValue("U_ODLNYPQty", pVal.Row - 1, oMatrix.Columns.Item("DocYPQty").Cells.Item(pVal.Row).Specific.string)
                            oDBSource_Line.SetValue("U_Qty", pVal.Row - 1, CDbl(oDBSource_Line.GetValue("U_ODLNQty", pVal.Row - 1)) + CDbl(oDBSource_Line.GetValue("U_ODLNYPQty", pVal.Row - 1)))
                            oMatrix.LoadFromDataSource()
                            oMatrix.Columns.Item(pVal.ColUID).Cells.Item(pVal.Row).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            oForm.Freeze(False)
                            Exit Sub
                        End If

                        ' When both limits hold, only U_Qty is refreshed. For example, 8 and 1
                        ' give 9.
                        oDBSource_Line.SetValue("U_Qty", pVal.Row - 1, CDbl(oDBSource_Line.GetValue("U_ODLNQty", pVal.Row - 1)) + CDbl(oDBSource_Line.GetValue("U_ODLNYPQty", pVal.Row - 1)))
                        oMatrix.LoadFromDataSource()
                        oMatrix.Columns.Item(pVal.ColUID).Cells.Item(pVal.Row).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                        oForm.Freeze(False)
                    End If

                    ' After a Qty edit on a row of TreeType 'S', the following rows of TreeType
                    ' 'I' are rescaled by the same ratio.
                    If pVal.BeforeAction = False AndAlso pVal.ItemChanged = True AndAlso pVal.ItemUID = "Mat" AndAlso pVal.ColUID = "Qty" Then
                        oMatrix = oForm.Items.Item("Mat").Specific
                        oDBSource_Line = oForm.DataSources.DBDataSources.Add("@SJ_MMSRPRE1")
                        If Trim(oMatrix.Columns.Item("TreeType").Cells.Item(pVal.Row).Specific.String) = "S" Then
                            Dim sKeyParts() As String
                            sKeyParts = matKey.Split("*")
                            ' All five parts of matKey must still match this row. This ties the
                            ' old quantity saved at focus time to the row being validated.
                            If Trim(oMatrix.Columns.Item("BaseEntry").Cells.Item(pVal.Row).Specific.String) = Trim(sKeyParts(0)) _
                                        AndAlso Trim(oMatrix.Columns.Item("BaseLine").Cells.Item(pVal.Row).Specific.String) = Trim(sKeyParts(1)) _
                                        AndAlso Trim(oMatrix.Columns.Item("ItemCode").Cells.Item(pVal.Row).Specific.String) = Trim(sKeyParts(2)) _
                                        AndAlso Trim(oMatrix.Columns.Item("TreeType").Cells.Item(pVal.Row).Specific.String) = Trim(sKeyParts(3)) _
                                        AndAlso Trim(pVal.Row) = Trim(sKeyParts(4)) Then
                                dQuantity = oMatrix.Columns.Item("Qty").Cells.Item(pVal.Row).Specific.String
                                If oMatrix.VisualRowCount > pVal.Row Then
                                    Try
                                        oForm.Freeze(True)
                                        ' The loop walks down from the next row and stops at the
                                        ' first row whose TreeType is not 'I', so only the block
                                        ' directly beneath the parent is scaled.
                                        For i As Integer = pVal.Row + 1 To oMatrix.VisualRowCount Step 1
                                            If Trim(oMatrix.Columns.Item("TreeType").Cells.Item(i).Specific.String) = "I" Then
                                                ' New component quantity = old component quantity /
                                                ' old parent quantity × new parent quantity. A
                                                ' parent changed from 2 to 3 turns a component of 10
                                                ' into 15. SetCellWithoutValidation writes the cell
                                                ' without running its validation.
                                                Call oMatrix.SetCellWithoutValidation(i, "Qty", CDbl(oMatrix.Columns.Item("Qty").Cells.Item(i).Specific.String) / matKeybfQty * dQuantity)
                                            Else
                                                Exit For
                                            End If
                                        Next
                                    Catch ex As Exception
                                        ' A failure while scaling reports the reason in the status
                                        ' bar, and the Finally always unfreezes the form.
                                        SboApplication.SetStatusBarMessage("自动更新组件数量失败，请检查行数量! 原因：" & ex.Message, BoMessageTime.bmt_Short, True)
                                    Finally
                                        oForm.Freeze(False)
                                    End Try
                                End If
                            End If
                        End If

                    End If
                Case SAPbouiCOM.BoEventTypes.et_GOT_FOCUS
                    If pVal.BeforeAction = False Then
                        If pVal.ItemUID = "Mat" Then
                            oMatrix = oForm.Items.Item("Mat").Specific
                            oDBSource_Line = oForm.DataSources.DBDataSources.Add("@SJ_MMSRPRE1")
                            If pVal.ColUID = "Qty" Then
                                ' Captures the row identity and its current Qty when the Qty cell
                                ' gains focus. Row 4 with BaseEntry 123, BaseLine 0, item A100 and
                                ' TreeType S gives "123*0*A100*S*4".
                                matKey = Trim(oMatrix.Columns.Item("BaseEntry").Cells.Item(pVal.Row).Specific.String) & "*" & Trim(oMatrix.Columns.Item("BaseLine").Cells.Item(pVal.Row).Specific.String) & "*" & Trim(oMatrix.Columns.Item("ItemCode").Cells.Item(pVal.Row).Specific.String) & "*" & Trim(oMatrix.Columns.Item("TreeType").Cells.Item(pVal.Row).Specific.String) & "*" & Trim(pVal.Row)
                                matKeybfQty = oMatrix.Columns.Item("Qty").Cells.Item(pVal.Row).Specific.String
                            End If
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_KEY_DOWN
                Case SAPbouiCOM.BoEventTypes.et_LOST_FOCUS
                Case SAPbouiCOM.BoEventTypes.et_COMBO_SELECT
            End Select
        Catch ex As Exception
            ' Any exception from the handlers above is shown as full exception text in the status
            ' bar.
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub


    ''' <summary>
    ''' Handles menu commands on whichever form is active. Each branch is keyed on a menu UID and on
    ''' whether the command is about to run or has run.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        oForm = SboApplication.Forms.ActiveForm
        Try
            ' After moving to another record with menus 1288–1291, add (1282) and find (1281) are
            ' enabled again and the first pane is shown.
            If (pVal.MenuUID = "1288" Or pVal.MenuUID = "1289" Or pVal.MenuUID = "1290" Or pVal.MenuUID = "1291") And pVal.BeforeAction = False Then '点击前后导航条
                oForm.EnableMenu("1282", True) '添加
                oForm.EnableMenu("1281", True) '查找
                oForm.PaneLevel = 1
            ElseIf pVal.MenuUID = "1282" And pVal.BeforeAction = False Then '点击添加菜单时
                ' After add is chosen, add is disabled, find enabled and the new-document defaults
                ' applied.
                oForm.EnableMenu("1282", False)
                oForm.EnableMenu("1281", True)
                Set_FormData(oForm)
            ElseIf pVal.MenuUID = "1284" And pVal.BeforeAction = True Then
                Dim sSQL As String = ""
                ' Unless the command came from an inner event, the standard action is always
                ' vetoed, so only the custom update below takes effect.
                If pVal.InnerEvent = False Then
                    BubbleEvent = False
                End If
                If pVal.BeforeAction = True Then
                    ' Cancelling is allowed only in OK mode, so the saved status checked below
                    ' matches what is shown.
                    If oForm.Mode <> BoFormMode.fm_OK_MODE Then
                        SboApplication.SetStatusBarMessage("请在确定模式下操作!", BoMessageTime.bmt_Short, True)
                        BubbleEvent = False
                        Exit Sub
                    End If
                    ' A document already in status 'D' cannot be cancelled again.
                    sSQL = "SELECT TOP 1 DocEntry FROM [@SJ_MMSRPRE] WHERE DocEntry = '" & Replace(Trim(oForm.Items.Item("DocEntry").Specific.String), "'", "''") & "' AND U_Status = 'D'"
                    GlobalObject.RecordSet = PublicFun.Get_DataRow(sSQL, Connection, "")
                    If GlobalObject.RecordSet.Length > 0 Then
                        SboApplication.SetStatusBarMessage("当单据已经取消，不允许重复操作!", BoMessageTime.bmt_Short, True)
                        BubbleEvent = False
                        Exit Sub
                    Else
                        ' Only 'N' ([已计划]) and 'R' ([已拒绝]) may be cancelled, with NULL read as
                        ' 'N'; any other status blocks the command.
                        sSQL = "SELECT TOP 1 1 FROM [@SJ_MMSRPRE] " _
                                & " WHERE DocEntry = '" & Replace(Trim(oForm.Items.Item("DocEntry").Specific.String), "'", "''") & "' AND ISNULL(U_Status,'N') not in( N'N',N'R') "
                        GlobalObject.RecordSet = PublicFun.Get_DataRow(sSQL, Connection, "")
                        If GlobalObject.RecordSet.Length > 0 Then
                            SboApplication.SetStatusBarMessage("单据只有在[已计划]和[已拒绝]状态才允许执行此操作!", BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        End If

                    End If
                    ' Nothing changes unless the user confirms the dialog, which is shown in
                    ' Chinese or English according to SBOLanguage.
                    If PublicFun.Set_MsgBox(SboApplication, SBOLanguage, "确认要取消改单据?", "Do you want to delete this record?", "是", "否", "Yes", "No") = True Then
                        Try
                            oForm.Freeze(True)
                            Dim DocNum As String = Trim(oForm.Items.Item("DocNum").Specific.String)
                            Dim DocEntry As String = Trim(oForm.Items.Item("DocEntry").Specific.String)
                            ' Sets the header status to 'D'. It also marks rows in SJ_MMSAPPSLogo
                            ' whose ObjType is this form's type and whose BaseEntry is its DocNum
                            ' as 已结算.
                            sSQL = "UPDATE [@SJ_MMSRPRE] " _
                                    & " SET U_Status = 'D'" _
                                    & " WHERE DocEntry = '" & Replace(DocEntry, "'", "''") & "' " & vbLf _
                                    & " update [SJ_MMSAPPSLogo] set BaseStatus = N'已结算' " & vbLf _
                                    & " where ObjType = '" & Replace(oForm.TypeEx, "'", "''") & "' and BaseEntry = '" & Replace(oForm.Items.Item("DocNum").Specific.string, "'", "''") & "' "
                            PublicFun.RecordSet(sSQL, Connection, "")
                            SboApplication.SetStatusBarMessage("取消单据成功!", BoMessageTime.bmt_Short, False)
                        Catch ex As Exception
                            ' A failure only shows a message asking the user to check the result,
                            ' since it is not clear how much of the SQL ran.
                            SboApplication.SetStatusBarMessage("取消失败，请核对取消结果!", BoMessageTime.bmt_Short, True)
                        Finally
                            oForm.Freeze(False)
                            ' Whatever happened, the form is unfrozen and menu 1304 is activated.
                            SboApplication.ActivateMenuItem("1304")
                        End Try
                    Else
                        BubbleEvent = False
                        Exit Sub
                    End If
                End If
            ElseIf pVal.MenuUID = "1281" And pVal.BeforeAction = False Then
                ' After find mode is entered, add is enabled and find disabled.
                oForm.EnableMenu("1282", True)
                oForm.EnableMenu("1281", False)
            ElseIf pVal.MenuUID = "1292" And pVal.BeforeAction = False Then
                '----------------------------------------------------------------  加行
                oForm = SboApplication.Forms.ActiveForm
                ' After add-row, Menu_Add_MatrixRow appends a row to the matrix bound to
                ' @SJ_MMSRPRE1, with ItemCode passed as the key column.
                PublicFun.Menu_Add_MatrixRow("@SJ_MMSRPRE1", "Mat", oForm, "ItemCode", "")
            ElseIf pVal.MenuUID = "1293" Then
                If pVal.BeforeAction = False Then
                    ' Outside add mode, after a row is deleted, button 1 is pressed. In update mode
                    ' this saves the deletion at once.
                    If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then oForm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                ElseIf pVal.BeforeAction = True Then
                    '----------------------------------------------------------------  删除行
                    If PublicFun.Set_MsgBox(SboApplication, SBOLanguage, "确认要删除该行?", "Do you want to delete this record?", "是", "否", "Yes", "No") = True Then
                        ' Before a row is deleted the user must confirm. Outside add mode the form
                        ' is set to update mode so the deletion counts as a change, and declining
                        ' vetoes the deletion.
                        If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                            oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                        End If
                    Else
                        BubbleEvent = False
                        Exit Sub
                    End If

                End If
            End If
        Catch ex As Exception
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub
    ''' <summary>
    ''' Right-clicking enables the add-row and delete-row menus only while Status is 'N', and
    ''' disables them for every other status. Each menu is touched only when its state differs.
    ''' </summary>
    Public Sub RightClickEvent(ByRef eventInfo As SAPbouiCOM.ContextMenuInfo, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        '赋值oForm成相应的id
        oForm = SboApplication.Forms.Item(eventInfo.FormUID)
        If oForm.Items.Item("Status").Specific.selected.value = "N" Then
            If SboApplication.Menus.Item("1292").Enabled = False Then SboApplication.Menus.Item("1292").Enabled = True
            If SboApplication.Menus.Item("1293").Enabled = False Then SboApplication.Menus.Item("1293").Enabled = True
        Else
            If SboApplication.Menus.Item("1292").Enabled = True Then SboApplication.Menus.Item("1292").Enabled = False
            If SboApplication.Menus.Item("1293").Enabled = True Then SboApplication.Menus.Item("1293").Enabled = False
        End If
    End Sub
    ''' <summary>
    ''' Puts defaults on a form for a new document. Any exception inside is swallowed, and the form
    ''' is always unfrozen.
    ''' </summary>
    Private Sub Set_FormData(ByVal oForm As SAPbouiCOM.Form)
        ' The current date comes from the database, not the client clock, and is used for all
        ' three dates.
        Dim sNowDate As String = PublicFun.Get_NowDate(Connection)
        Dim sUserName As String = SboApplication.Company.UserName
        Dim sSql As String = ""
        Dim oMatrix As SAPbouiCOM.Matrix
        oMatrix = oForm.Items.Item("Mat").Specific
        Try
            oForm.Freeze(True)
            ' Menu_Add_MatrixRest resets the matrix rows bound to @SJ_MMSRPRE1.
            PublicFun.Menu_Add_MatrixRest("@SJ_MMSRPRE1", "Mat", oForm)
            ' The sales-employee combo is filled from OSLP ordered by SlpCode and shows
            ' descriptions only.
            sSql = "select SlpCode,SlpName from OSLp order by SlpCode "
            PublicFun.Set_ComboxValue(sSql, oForm, "SlpCode", Connection, "")
            oForm.Items.Item("SlpCode").Specific.ExpandType = BoExpandType.et_DescriptionOnly
            Try
                ' The last visible row's VirSplit is set to "0", and a failure, for example with
                ' no rows, is ignored.
                oMatrix.Columns.Item("VirSplit").Cells.Item(oMatrix.VisualRowCount).Specific.String = "0"
            Catch ex As Exception
            End Try
            ' Clicking the F1 tab returns the form to its first pane.
            oForm.Items.Item("F1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
            oForm.Items.Item("Status").Specific.ExpandType = BoExpandType.et_DescriptionOnly
            ' Posting, due and document dates all default to the database's current date, which
            ' satisfies the non-empty date checks made on save.
            oForm.Items.Item("DocDate").Specific.String = sNowDate
            oForm.Items.Item("DueDate").Specific.String = sNowDate
            oForm.Items.Item("TaxDate").Specific.String = sNowDate
            ' The creator field takes the logged-in user name.
            oForm.Items.Item("User").Specific.String = sUserName '制单人
            ' The Approve, Approve2, Cancel, APSend and REJ items are hidden on a new document.
            oForm.Items.Item("Approve").Visible = False '不审核
            oForm.Items.Item("Approve2").Visible = False '不审核
            oForm.Items.Item("Cancel").Visible = False '不审核
            oForm.Items.Item("APSend").Visible = False '不审核
            oForm.Items.Item("REJ").Visible = False '不审核

            ' Focus is placed on CardCode, the first field the user must fill.
            oForm.Items.Item("CardCode").Specific.Active = True
            oForm.Visible = True
        Catch ex As Exception
        Finally
            oForm.Freeze(False)
        End Try
    End Sub
    ''' <summary>
    ''' Supplies the print layout key: the DocEntry of the active form.
    ''' </summary>
    Public Sub LayoutKeyInfo(ByRef BOInfo As SAPbouiCOM.LayoutKeyInfo, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        oForm = SboApplication.Forms.ActiveForm
        BOInfo.LayoutKey = Trim(oForm.Items.Item("DocEntry").Specific.string)
    End Sub
    ''' <summary>
    ''' Before its menu action runs, builds the form from the embedded resource named by docFormXml
    ''' and applies the user's rights. bModule and xmlDoc are not used in the shown body.
    ''' </summary>
    Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, docFormXml As String, bModule As Boolean)
        Dim oForm As SAPbouiCOM.Form
        Dim xmlDoc As New System.Xml.XmlDocument
        If pVal.BeforeAction = True Then
            oForm = PublicFun.FormCreate(SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(docFormXml), FormCount, "")
            '设置表单状态
            If PublicFun.Check_IsSuperUser(SboApplication.Company.UserName, Connection) = False Then
                ' A non-superuser with right "F" gets every form mode. Any other right gives an
                ' OK-mode form with view-only modes plus the mode value 4, and a superuser keeps
                ' the resource's modes.
                If PublicFun.Get_FormRight("SCM_RPRE", SboApplication.Company.UserName, Connection) = "F" Then
                    oForm.SupportedModes = BoAutoFormMode.afm_All
                    Set_FormData(oForm)
                Else
                    oForm.Mode = BoFormMode.fm_OK_MODE
                    oForm.SupportedModes = BoAutoFormMode.afm_View
                    oForm.SupportedModes += 4
                End If

            Else
                '超级用户
            End If

            ' SetItemStatus loads the branch combo, then report type, first tab and new-document
            ' defaults are applied. Set_FormData runs here for every user, so a user with right
            ' "F" gets it twice.
            SetItemStatus(True, oForm)
            '设置报表类型
            oForm.ReportType = "A028"
            '点击第一个选项卡
            oForm.Items.Item("F1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
            Set_FormData(oForm)
            '显示窗体
            oForm.Visible = True
        End If
    End Sub
    ''' <summary>
    ''' Enables or disables the matrix, CardCode, Status, DocDate and Remark together under one
    ''' freeze.
    ''' </summary>
    Private Sub App_ItemStatus(ByVal bBoolean As Boolean, ByVal oForm As SAPbouiCOM.Form)

        oForm.Freeze(True)
        ' Focus moves to WL_XL first, so none of the toggled items holds focus while its Enabled
        ' changes.
        oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
        oForm.Items.Item("Mat").Enabled = bBoolean
        oForm.Items.Item("CardCode").Enabled = bBoolean
        oForm.Items.Item("Status").Enabled = bBoolean
        oForm.Items.Item("DocDate").Enabled = bBoolean
        oForm.Items.Item("Remark").Enabled = bBoolean
        oForm.Freeze(False)

        Dim oCombo As SAPbouiCOM.ComboBox
    End Sub
    ''' <summary>
    ''' Moves focus to WL_XL and loads the branch combo BPLId once. When the combo already has
    ''' values, nothing else happens, and bBoolean is not read.
    ''' </summary>
    Private Sub SetItemStatus(ByVal bBoolean As Boolean, ByVal oForm As SAPbouiCOM.Form)
        Dim sSql_Str0 As String = ""
        oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
        '加载公司
        If oForm.Items.Item("BPLId").Specific.ValidValues.Count = 0 Then
            ' Only branches not marked Disabled 'Y' are loaded, ordered by BPLId.
            sSql_Str0 = "select t0.BPLId,t0.BPLName from OBPL t0 where t0.Disabled <> 'Y' order by t0.BPLId "
            Dim oRds As DataRow() = PublicFun.Get_DataRow(sSql_Str0, Connection, "")
            If oRds.Length > 0 Then
                For i As Integer = 0 To oRds.Length - 1
                    Try
                        ' A value that cannot be added, such as a duplicate, is skipped without
                        ' stopping the loop.
                        oForm.Items.Item("BPLId").Specific.ValidValues.Add(Trim(oRds(i)(0)), Trim(oRds(i)(1)))
                    Catch ex As Exception
                    End Try
                Next
                ' psk_Index is zero-based, so the second branch in BPLId order is preselected,
                ' or the only branch when there is just one.
                oForm.Items.Item("BPLId").Specific.Select(If(oRds.Length > 1, 1, 0), BoSearchKey.psk_Index)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs only after a data action, looks up the form by FormUID and tests whether it is in OK or
    ''' update mode.
    ''' </summary>
    Public Sub FormDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        If BusinessObjectInfo.BeforeAction = False Then
            '赋值oForm成相应的id
            oForm = SboApplication.Forms.Item(BusinessObjectInfo.FormUID)
            If oForm.Mode = BoFormMode.fm_OK_MODE Or oForm.Mode = BoFormMode.fm_UPDATE_MODE Then
            End If
        End If
        Dim sSql As String
    End Sub

End Class
End Namespace
