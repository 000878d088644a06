' Adds two actions to the SAP Business One sales order form that copy the current order into
' intercompany documents. On load, when the @SJ_MMSNSET setting U_SpField6 is 'Y', two buttons are
' added to the form. Clicking CopyPur creates a purchase order through SboCompany after
' PublicFun.SetCompany. Clicking CopySal logs a separate DI API Company in with credentials from
' @SJ_CONF and creates a sales order there. Both paths read the header from the ORDR data source
' and the lines from RDR1, then write the new document key back into U_PurDoc or U_SalDoc on ORDR,
' which stops the same order from being copied twice.
Imports System.Data.SqlClient
Imports SAPbouiCOM
Imports SAPbobsCOM
Imports System.Math

#Region "功能描述"
'****************************************************************
'功能：系统管理-销售订单
'开发日期:20170505
'****************************************************************

#End Region

Namespace MMS
''' <summary>
''' Event handler for the sales order form. Every value it copies comes from the form's ORDR and
''' RDR1 data sources, and from the text of items 8, 10, 12 and 46.
''' </summary>
Public Class SYS_ORDRL
    Inherits BaseForm
    ''' <summary>
    ''' Row number taken from the most recent context-menu event on this form, stored by
    ''' RightClickEvent.
    ''' </summary>
    Public iDeleteRow As Integer

    ''' <summary>
    ''' This override does no menu handling of its own.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

    End Sub

    ''' <summary>
    ''' Dispatches on the event type. Form load may add the two sync buttons. A click runs the
    ''' shared exchange-rate check and then, after the action, one of the two sync flows. Any
    ''' exception raised inside the Try ends up as a status-bar message instead of escaping the
    ''' handler.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        Dim sql As String
        Dim oItem As SAPbouiCOM.Item
        Dim oButton As SAPbouiCOM.Button
        Dim oItem1 As SAPbouiCOM.Item
        Dim oButton1 As SAPbouiCOM.Button
        Dim CompanyNB As SAPbobsCOM.Company
        Dim Rate() As System.Data.DataRow
        Dim dsHeader As SAPbouiCOM.DBDataSource
        Dim NB_Rate As String
        Dim aSJSqls As String
        Dim aSJCode() As System.Data.DataRow


        oForm = GlobalObject.SboApplication.Forms.Item(FormUID)
        ' When the form UID is registered in Form_ModuleHas, the event is cancelled and the mapped
        ' form is brought forward. The handler does not return here, so the Select Case below
        ' still runs for this event.
        If GlobalObject.Form_ModuleHas.ContainsKey(pVal.FormUID) Then
            BubbleEvent = False
            GlobalObject.SboApplication.Forms.Item(Form_ModuleHas(pVal.FormUID).ToString).Select()

        End If

        Try
            Select Case pVal.EventType
                ' Runs in both the before and after phases, so the settings query runs twice per
                ' load. The WHERE clause already keeps only 'Y' rows, so any returned row enables
                ' the buttons. The result is stored in the shared GlobalObject.RecordSet.
                Case SAPbouiCOM.BoEventTypes.et_FORM_LOAD
                    sql = ""
                    sql = "SELECT ISNULL(U_SpField6,'N') FROM [@SJ_MMSNSET] WHERE ISNULL(U_SpField6,'N') = 'Y'"
                    GlobalObject.RecordSet = PublicClass.PublicFun.Get_DataRow(sql, Connection, "")
                    If GlobalObject.RecordSet.Length > 0 Then
                        If Trim(GlobalObject.RecordSet(0).Item(0)) = "Y" Then
                            ' Buttons are added only after the action, once the system items they
                            ' are positioned against exist.
                            If pVal.BeforeAction = False Then
                                ' CopyPur sits just to the right of item 2 and is 5 wider. For
                                ' example, if item 2 has Left 80 and Width 65, CopyPur gets Left
                                ' 150 and Width 70, with the same Top and Height.
                                oItem = oForm.Items.Add("CopyPur", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
                                oItem.Top = oForm.Items.Item("2").Top
                                oItem.Width = oForm.Items.Item("2").Width + 5
                                oItem.Left = oForm.Items.Item("2").Left + oForm.Items.Item("2").Width + 5
                                oItem.Height = oForm.Items.Item("2").Height
                                oItem.Visible = True
                                oButton = oItem.Specific
                                oButton.Caption = "同步采购订单"

                                ' CopySal takes the size and Left of item 10000329 and is placed
                                ' one item height plus 5 above it. For example, Top 300 and Height
                                ' 14 give a Top of 281.
                                oItem1 = oForm.Items.Add("CopySal", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
                                oItem1.Top = oForm.Items.Item("10000329").Top - oForm.Items.Item("10000329").Height - 5
                                oItem1.Width = oForm.Items.Item("10000329").Width
                                oItem1.Left = oForm.Items.Item("10000329").Left
                                oItem1.Height = oForm.Items.Item("10000329").Height
                                oItem1.Visible = True
                                oButton1 = oItem1.Specific
                                oButton1.Caption = "同步销售订单"
                            End If
                        End If
                    End If

                ' Runs for every click on any item, in both phases, before the item is checked. If
                ' the document currency has no rate and is not RMB, every click on this form stops
                ' at the message below, the sync buttons included.
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    CompanyNB = New SAPbobsCOM.Company()
                    sql = ""
                    NB_Rate = ""
                    ' Currency and date are read from row 0 of the ORDR data source, the header
                    ' record of the form.
                    dsHeader = oForm.DataSources.DBDataSources.Item("ORDR")
                    ' Looks up the ORTT rate for the document currency on the document date.
                    ' Single quotes in both values are doubled so they stay inside the SQL
                    ' literals.
                    sql = "select isnull(t0.Rate,0)Rate
                                            from ORTT t0 
                                            where t0.Currency='" + Replace(Trim(dsHeader.GetValue("DocCur", 0)), "'", "''") + "' 
                                            and t0.RateDate='" + Replace(Trim(dsHeader.GetValue("DocDate", 0)), "'", "''") + "'"

                    Rate = PublicClass.PublicFun.Get_DataRow(sql, Connection, "")
                    If Rate.Length > 0 Then
                        NB_Rate = Rate(0).Item(0)
                    Else
                        ' With no ORTT row, RMB falls back to a rate of 1. Any other currency, for
                        ' example USD with no rate on that date, gets a status message and the
                        ' handler exits.
                        If Trim(dsHeader.GetValue("DocCur", 0)) = "RMB" Then
                            NB_Rate = 1
                        Else
                            GlobalObject.SboApplication.SetStatusBarMessage("外币汇率未维护！", BoMessageTime.bmt_Short, True)
                            Exit Sub
                        End If
                    End If

                    ' The purchase-order sync runs only after the click has been processed.
                    If pVal.ItemUID = "CopyPur" And pVal.BeforeAction = False Then
                        ' OK mode means the form shows saved data with no pending edits, so the
                        ' values copied below match the stored order. Otherwise the handler stops.
                        If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                            GlobalObject.SboApplication.SetStatusBarMessage("请在确认模式下操作!", BoMessageTime.bmt_Short, False)
                            BubbleEvent = False
                            Exit Sub
                        End If

                        ' The selected value of the combo in item 81 must be "1", which the
                        ' message calls the open state. Otherwise nothing is copied.
                        If Trim(oForm.Items.Item("81").Specific.Selected.Value) <> "1" Then
                            GlobalObject.SboApplication.SetStatusBarMessage("请在打开状态下操作", BoMessageTime.bmt_Short, True)
                            Exit Sub
                        End If

                        ' U_SCardCode becomes the purchase order's vendor, and U_VatGroup becomes
                        ' the tax group of every copied line. Both are required.
                        If Trim(dsHeader.GetValue("U_SCardCode", 0)) = "" Then
                            GlobalObject.SboApplication.SetStatusBarMessage("请选择内部交易供应商！", BoMessageTime.bmt_Short, True)
                            Exit Sub
                        End If

                        If Trim(dsHeader.GetValue("U_VatGroup", 0)) = "" Then
                            GlobalObject.SboApplication.SetStatusBarMessage("请选择内部交易采购税率！", BoMessageTime.bmt_Short, True)
                            Exit Sub
                        End If

                        ' Finds lines of this order whose internal net or gross price is null or
                        ' zero. Because of the left join, an order without lines also returns one
                        ' row, with NULL prices, so it triggers the same prompt.
                        sql = "select ItemCode from ORDR t0 left join RDR1 t1 on t0.DocEntry=t1.DocEntry 
                                where t0.DocNum = '" & Replace(oForm.Items.Item("8").Specific.string, "'", "''") & "' AND (ISNULL(t1.U_NBPrice,0) = 0 or ISNULL(t1.U_NBHPrice,0) = 0) "
                        Rate = PublicClass.PublicFun.Get_DataRow(sql, Connection, "")
                        If Rate.Length > 0 Then
                            ' Set_MsgBox returning True means the user chose to continue. Any
                            ' other answer cancels the event and exits.
                            If PublicClass.PublicFun.Set_MsgBox(SboApplication, SBOLanguage, "有内部交易价格为0的物料行，是否继续?", "Do you want to Create delivery?", "是", "否", "Yes", "No") Then
                            Else
                                BubbleEvent = False
                                Exit Sub
                            End If
                        End If

                        ' A non-empty U_PurDoc means this order was already copied, because the
                        ' success path below writes the new key there. The message is shown and
                        ' nothing else happens.
                        If Trim(dsHeader.GetValue("U_PurDoc", 0)) <> "" Then
                            SboApplication.MessageBox("该销售订单已同步采购订单或不属于内部交易单据，操作取消！")
                        Else
                            GlobalObject.SboApplication.SetStatusBarMessage("开始同步内部采购订单...！", BoMessageTime.bmt_Short, False)

                            ' CompanyNB is created new on every click and is never connected at
                            ' this point, so this branch always runs. This path itself works
                            ' through SboCompany, not CompanyNB.
                            If CompanyNB.Connected = False Then
                                Call PublicClass.PublicFun.SetCompany(True, SboApplication, SboCompany) '用登录用户登录内部交易公司

                                Dim aNBPurchaseOrder As SAPbobsCOM.Documents
                                aNBPurchaseOrder = SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oPurchaseOrders)

                                dsHeader = oForm.DataSources.DBDataSources.Item("ORDR")
                                Dim dsLine As SAPbouiCOM.DBDataSource = oForm.DataSources.DBDataSources.Item("RDR1")

                                ' The header is copied with a fixed RMB document currency. The
                                ' original currency goes into U_DocCur, and the sales order's
                                ' customer goes into U_CCardCode/U_CCardName.
                                aNBPurchaseOrder.CardCode = Trim(dsHeader.GetValue("U_SCardCode", 0))
                                ' CDate parses the displayed date text with the current culture.
                                ' Text it can't parse raises an exception, which the Catch below
                                ' shows in the status bar.
                                aNBPurchaseOrder.DocDate = CDate(oForm.Items.Item("10").Specific.string)
                                aNBPurchaseOrder.TaxDate = CDate(oForm.Items.Item("46").Specific.string)
                                aNBPurchaseOrder.DocDueDate = CDate(oForm.Items.Item("12").Specific.string)
                                aNBPurchaseOrder.NumAtCard = Trim(dsHeader.GetValue("NumAtCard", 0))
                                aNBPurchaseOrder.DocCurrency = "RMB"
                                aNBPurchaseOrder.UserFields.Fields.Item("U_DocCur").Value = Trim(dsHeader.GetValue("DocCur", 0))
                                aNBPurchaseOrder.UserFields.Fields.Item("U_Disc").Value = Trim(dsHeader.GetValue("U_Disc", 0))
                                aNBPurchaseOrder.UserFields.Fields.Item("U_CCardCode").Value = Trim(dsHeader.GetValue("CardCode", 0))
                                aNBPurchaseOrder.UserFields.Fields.Item("U_CCardName").Value = Trim(dsHeader.GetValue("CardName", 0))

                                aNBPurchaseOrder.UserFields.Fields.Item("U_IsNB").Value = "Y"

                                ' Item 8's text, the sales order number, is stored on the header
                                ' and in the comment so the purchase order can be traced back to
                                ' its source.
                                aNBPurchaseOrder.UserFields.Fields.Item("U_SalDoc").Value = oForm.Items.Item("8").Specific.string
                                aNBPurchaseOrder.Comments = "基于 关联交易外部销售订单：" + oForm.Items.Item("8").Specific.string

                                Dim UpdateSql As String = "(''"
                                Dim bNBPurchaseOrder As Boolean = False
                                Dim bNBsale As Boolean = False
                                Dim iNBsaleRow As Integer = 0

                                ' Walks every RDR1 row and skips rows with a blank ItemCode, such
                                ' as an empty trailing row. Each copied row is committed with
                                ' Lines.Add before the next one is filled.
                                For i = 0 To dsLine.Size - 1
                                    If Trim(dsLine.GetValue("ItemCode", i)) <> "" Then
                                        bNBsale = True
                                        GlobalObject.SboApplication.SetStatusBarMessage("正在创建内部采购订单第 " & i + 1 & " 行", BoMessageTime.bmt_Short, False)

                                        aNBPurchaseOrder.Lines.ItemCode = Trim(dsLine.GetValue("ItemCode", i))
                                        ' A DBNull quantity is sent as 0, and any other value is
                                        ' passed through as read.
                                        aNBPurchaseOrder.Lines.Quantity = IIf(IsDBNull(dsLine.GetValue("Quantity", i)), 0, dsLine.GetValue("Quantity", i))
                                        ' The internal prices U_NBPrice and U_NBHPrice become the
                                        ' line prices. The sales order's own Price and PriceAfVAT
                                        ' are kept in U_ActPrice and U_ActHPrice.
                                        aNBPurchaseOrder.Lines.Price = Trim(dsLine.GetValue("U_NBPrice", i))
                                        aNBPurchaseOrder.Lines.VatGroup = Trim(dsHeader.GetValue("U_VatGroup", 0))
                                        aNBPurchaseOrder.Lines.PriceAfterVAT = Trim(dsLine.GetValue("U_NBHPrice", i))
                                        aNBPurchaseOrder.Lines.UserFields.Fields.Item("U_ActPrice").Value = Trim(dsLine.GetValue("Price", i))
                                        aNBPurchaseOrder.Lines.UserFields.Fields.Item("U_ActHPrice").Value = Trim(dsLine.GetValue("PriceAfVAT", i))
                                        aNBPurchaseOrder.Lines.UserFields.Fields.Item("U_ItemGG").Value = Trim(dsLine.GetValue("U_ItemGG", i))

                                        aNBPurchaseOrder.Lines.UserFields.Fields.Item("U_ZD").Value = Trim(dsHeader.GetValue("CardCode", 0))
                                        aNBPurchaseOrder.Lines.UserFields.Fields.Item("U_TP").Value = Trim(dsHeader.GetValue("CardName", 0))
                                        aNBPurchaseOrder.Lines.UserFields.Fields.Item("U_CardPO").Value = Trim(dsLine.GetValue("U_CardPO", i))    '客方PO
                                        aNBPurchaseOrder.Lines.UserFields.Fields.Item("U_CardSO").Value = Trim(dsLine.GetValue("U_CardSO", i))
                                        aNBPurchaseOrder.Lines.UserFields.Fields.Item("U_Remark").Value = Trim(dsLine.GetValue("U_Remark", i))    '备注

                                        ' Both U_BaseEntry and U_BaseNum receive item 8's text.
                                        ' U_BaseLine and U_SalLine receive the RDR1 LineNum, so
                                        ' each purchase line points to its source sales line.
                                        aNBPurchaseOrder.Lines.UserFields.Fields.Item("U_BaseEntry").Value = Trim(oForm.Items.Item("8").Specific.string)
                                        aNBPurchaseOrder.Lines.UserFields.Fields.Item("U_BaseNum").Value = Trim(oForm.Items.Item("8").Specific.string)
                                        aNBPurchaseOrder.Lines.UserFields.Fields.Item("U_BaseLine").Value = Trim(dsLine.GetValue("LineNum", i))
                                        aNBPurchaseOrder.Lines.UserFields.Fields.Item("U_BaseType").Value = "销售订单"
                                        aNBPurchaseOrder.Lines.UserFields.Fields.Item("U_SalDoc").Value = Trim(oForm.Items.Item("8").Specific.string)
                                        aNBPurchaseOrder.Lines.UserFields.Fields.Item("U_SalLine").Value = Trim(dsLine.GetValue("LineNum", i))
                                        aNBPurchaseOrder.Lines.Add()
                                    End If
                                Next

                                Dim errCode As Integer

                                ' Add returns 0 on success. On failure, GetLastError supplies the
                                ' message and the sales order is left unchanged, so U_PurDoc stays
                                ' empty and the button can be used again.
                                If aNBPurchaseOrder.Add <> 0 Then
                                    Dim msg As String = ""
                                    SboCompany.GetLastError(errCode, msg)
                                    GlobalObject.SboApplication.SetStatusBarMessage("同步内部采购订单失败!  " & msg, BoMessageTime.bmt_Short, True)
                                    Exit Sub
                                Else
                                    Dim sqlUpdate As String = ""
                                    Dim msg1 As String = ""

                                    SboCompany.GetNewObjectCode(msg1)
                                    Dim Rates() As System.Data.DataRow

                                    Dim sNewEntry As String = ""
                                    ' GetNewObjectCode returns the key of the document just added.
                                    ' That key is what gets written into U_PurDoc.
                                    SboCompany.GetNewObjectCode(sNewEntry)

                                    ' The DI API session is closed before the write-back. The
                                    ' write-back goes through Connection, not SboCompany.
                                    SboCompany.Disconnect()

                                    ' Marks the sales order as synced by writing the new key into
                                    ' U_PurDoc for the row whose DocNum matches item 8. The check
                                    ' on U_PurDoc above relies on this value.
                                    sqlUpdate = "update ORDR set U_PurDoc='" & Replace(sNewEntry, "'", "''") & "' where DocNum= '" & Replace(Trim(oForm.Items.Item("8").Specific.String), "'", "''") & "'"
                                    Rates = PublicClass.PublicFun.Get_DataRow(sqlUpdate, Connection, "")

                                    ' Freeze suppresses redraws while the mode is switched and
                                    ' item 1 is clicked. Freeze(False) must follow, or the form
                                    ' stays frozen.
                                    oForm.Freeze(True)
                                    oForm.Mode = BoFormMode.fm_UPDATE_MODE
                                    oForm.Items.Item("1").Click(BoCellClickType.ct_Regular)
                                    oForm.Freeze(False)
                                    SboApplication.MessageBox("同步成功！")

                                    ' Clears SboCompany and forces a garbage collection, so the
                                    ' released COM wrapper is collected now rather than at a later
                                    ' collection.
                                    SboCompany = Nothing
                                    GC.Collect()

                                End If
                            End If
                        End If

                    ElseIf pVal.ItemUID = "CopySal" And pVal.BeforeAction = False Then

                        dsHeader = oForm.DataSources.DBDataSources.Item("ORDR")
                        Dim dsLine As SAPbouiCOM.DBDataSource = oForm.DataSources.DBDataSources.Item("RDR1")

                        If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                            GlobalObject.SboApplication.SetStatusBarMessage("请在确认模式下操作!", BoMessageTime.bmt_Short, False)
                            BubbleEvent = False
                            Exit Sub
                        End If

                        If Trim(oForm.Items.Item("81").Specific.Selected.Value) <> "1" Then
                            GlobalObject.SboApplication.SetStatusBarMessage("请在打开状态下操作", BoMessageTime.bmt_Short, True)
                            Exit Sub
                        End If

                        ' U_CCardCode is the customer of the new order, and U_VatGroup2 is the tax
                        ' group of every copied line. Both are required.
                        If Trim(dsHeader.GetValue("U_CCardCode", 0)) = "" Then
                            GlobalObject.SboApplication.SetStatusBarMessage("请选择内部交易客户！", BoMessageTime.bmt_Short, True)
                            Exit Sub
                        End If

                        If Trim(dsHeader.GetValue("U_VatGroup2", 0)) = "" Then
                            GlobalObject.SboApplication.SetStatusBarMessage("请选择内部交易销售税率！", BoMessageTime.bmt_Short, True)
                            Exit Sub
                        End If

                        sql = "select ItemCode from ORDR t0 left join RDR1 t1 on t0.DocEntry=t1.DocEntry 
                                where t0.DocNum = '" & Replace(oForm.Items.Item("8").Specific.string, "'", "''") & "' AND (ISNULL(t1.U_NBPrice,0) = 0 or ISNULL(t1.U_NBHPrice,0) = 0) "
                        Rate = PublicClass.PublicFun.Get_DataRow(sql, Connection, "")
                        If Rate.Length > 0 Then
                            If PublicClass.PublicFun.Set_MsgBox(SboApplication, SBOLanguage, "有内部交易价格为0的物料行，是否继续?", "Do you want to Create delivery?", "是", "否", "Yes", "No") Then
                            Else
                                BubbleEvent = False
                                Exit Sub
                            End If
                        End If
                        ' A non-empty U_SalDoc means this order was already copied, because the
                        ' success path below writes the new key there. The message is shown and
                        ' nothing else happens.
                        If Trim(dsHeader.GetValue("U_SalDoc", 0)) <> "" Then
                            SboApplication.MessageBox("该销售订单已同步销售订单或不属于内部交易单据，操作取消！")
                        Else
                            GlobalObject.SboApplication.SetStatusBarMessage("开始同步内部销售订单...！", BoMessageTime.bmt_Short, False)


                            If CompanyNB.Connected = False Then
                                If Trim(dsHeader.GetValue("U_IsGY", 0)) = "Y" Then     '使用公用账号
                                    ' Takes the first @SJ_CONF row flagged as shared. It supplies
                                    ' the server, company database, login and database credentials
                                    ' used for CompanyNB.
                                    sql = "  select top 1 Name,U_DbUser,U_DbPwd,U_UserName,U_Password,U_Server,U_CompanyDB,U_LicenseS 
                                          from [@SJ_CONF]  where U_IsGY='Y' "

                                    aSJCode = PublicClass.PublicFun.Get_DataRow(sql, Connection, "")

                                Else
                                    ' Without the shared flag, credentials are looked up by the
                                    ' current user name, with single quotes doubled for the SQL
                                    ' literal.
                                    sql = "  select top 1 Name,U_DbUser,U_DbPwd,U_UserName,U_Password,U_Server,U_CompanyDB,U_LicenseS 
                                          from [@SJ_CONF]  where U_UserName='" & Replace(Trim(SboApplication.Company.UserName), "'", "''") & "' "
                                    aSJCode = PublicClass.PublicFun.Get_DataRow(sql, Connection, "")
                                End If
                                ' Having no configuration row and having a row with a blank Name
                                ' both end in the same message and exit before any connection is
                                ' tried.
                                If aSJCode.Length > 0 Then
                                    If Trim(aSJCode(0).Item(0)) <> "" Then
                                        CompanyNB.Server = aSJCode(0)("U_Server")
                                        CompanyNB.CompanyDB = aSJCode(0)("U_CompanyDB")
                                        CompanyNB.UserName = Trim(aSJCode(0)("U_UserName"))
                                        CompanyNB.Password = Trim(aSJCode(0)("U_Password"))
                                        CompanyNB.DbUserName = aSJCode(0)("U_DbUser")
                                        CompanyNB.DbPassword = aSJCode(0)("U_DbPwd")
                                        ' The language is fixed to Chinese and the database server
                                        ' type to MSSQL2016. Only the connection values come from
                                        ' the configuration row.
                                        CompanyNB.language = SAPbobsCOM.BoSuppLangs.ln_Chinese
                                        CompanyNB.DbServerType = SAPbobsCOM.BoDataServerTypes.dst_MSSQL2016

                                    Else

                                        SboApplication.MessageBox("没有维护当前用户 - [" & Trim(SboApplication.Company.UserName) & "]，对应的账号信息，请在同步用户清单检查或者选择使用共用账号同步！")
                                        Exit Sub
                                    End If
                                Else
                                    SboApplication.MessageBox("没有维护当前用户 - [" & Trim(SboApplication.Company.UserName) & "]，对应的账号信息，请在同步用户清单检查或者选择使用共用账号同步！")
                                    Exit Sub
                                End If

                                Dim errCodeSQL As Integer

                                Dim msgSQL As String = ""


                                ' Connect returns 0 on success. On failure, GetLastError supplies
                                ' the text for the message and the event is cancelled.
                                If CompanyNB.Connect <> 0 Then
                                    CompanyNB.GetLastError(errCodeSQL, msgSQL)
                                    SboApplication.MessageBox("服务器连接失败失败：" & msgSQL)
                                    BubbleEvent = False
                                    Exit Sub

                                End If

                                Dim NBSaleOrder As SAPbobsCOM.Documents '建立DocObject
                                NBSaleOrder = CompanyNB.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oOrders)
                                ' Built like the purchase order, except that the header also
                                ' carries both the external and the internal partner, in
                                ' U_CCardCode/U_CCardName and U_SCardCode/U_SCardName.
                                NBSaleOrder.CardCode = Trim(dsHeader.GetValue("U_CCardCode", 0))
                                NBSaleOrder.DocDate = CDate(oForm.Items.Item("10").Specific.string)
                                NBSaleOrder.TaxDate = CDate(oForm.Items.Item("46").Specific.string)
                                NBSaleOrder.DocDueDate = CDate(oForm.Items.Item("12").Specific.string)
                                NBSaleOrder.NumAtCard = Trim(dsHeader.GetValue("NumAtCard", 0))
                                NBSaleOrder.DocCurrency = "RMB"
                                NBSaleOrder.UserFields.Fields.Item("U_DocCur").Value = Trim(dsHeader.GetValue("DocCur", 0))
                                NBSaleOrder.UserFields.Fields.Item("U_Disc").Value = Trim(dsHeader.GetValue("U_Disc", 0))
                                NBSaleOrder.UserFields.Fields.Item("U_CCardCode").Value = Trim(dsHeader.GetValue("CardCode", 0))
                                NBSaleOrder.UserFields.Fields.Item("U_CCardName").Value = Trim(dsHeader.GetValue("CardName", 0))
                                NBSaleOrder.UserFields.Fields.Item("U_SCardCode").Value = Trim(dsHeader.GetValue("U_SCardCode", 0))
                                NBSaleOrder.UserFields.Fields.Item("U_SCardName").Value = Trim(dsHeader.GetValue("U_SCardName", 0))
                                NBSaleOrder.UserFields.Fields.Item("U_IsNB").Value = "Y"

                                NBSaleOrder.UserFields.Fields.Item("U_SalDoc").Value = oForm.Items.Item("8").Specific.string
                                NBSaleOrder.Comments = "基于 关联交易外部销售订单：" + oForm.Items.Item("8").Specific.string

                                Dim UpdateSql As String = "(''"
                                Dim bNBsaleOrder As Boolean = False
                                Dim bNBsale As Boolean = False
                                Dim iNBsaleRow As Integer = 0

                                ' Same row walk as the purchase path: blank ItemCode rows are
                                ' skipped, and the lines take the internal prices together with
                                ' the U_VatGroup2 tax group.
                                For i = 0 To dsLine.Size - 1
                                    If Trim(dsLine.GetValue("ItemCode", i)) <> "" Then
                                        bNBsale = True
                                        GlobalObject.SboApplication.SetStatusBarMessage("正在创建内部销售订单第 " & i + 1 & " 行", BoMessageTime.bmt_Short, False)
                                        NBSaleOrder.Lines.ItemCode = Trim(dsLine.GetValue("ItemCode", i))
                                        NBSaleOrder.Lines.Quantity = IIf(IsDBNull(dsLine.GetValue("Quantity", i)), 0, dsLine.GetValue("Quantity", i))
                                        NBSaleOrder.Lines.Price = Trim(dsLine.GetValue("U_NBPrice", i))
                                        NBSaleOrder.Lines.VatGroup = Trim(dsHeader.GetValue("U_VatGroup2", 0))
                                        NBSaleOrder.Lines.PriceAfterVAT = Trim(dsLine.GetValue("U_NBHPrice", i))
                                        NBSaleOrder.Lines.UserFields.Fields.Item("U_ActPrice").Value = Trim(dsLine.GetValue("Price", i))
                                        NBSaleOrder.Lines.UserFields.Fields.Item("U_ActHPrice").Value = Trim(dsLine.GetValue("PriceAfVAT", i))
                                        NBSaleOrder.Lines.UserFields.Fields.Item("U_ItemGG").Value = Trim(dsLine.GetValue("U_ItemGG", i))

                                        NBSaleOrder.Lines.UserFields.Fields.Item("U_ZD").Value = Trim(dsHeader.GetValue("CardCode", 0))
                                        NBSaleOrder.Lines.UserFields.Fields.Item("U_TP").Value = Trim(dsHeader.GetValue("CardName", 0))
                                        NBSaleOrder.Lines.UserFields.Fields.Item("U_CardPO").Value = Trim(dsLine.GetValue("U_CardPO", i))
                                        NBSaleOrder.Lines.UserFields.Fields.Item("U_CardSO").Value = Trim(dsLine.GetValue("U_CardSO", i))
                                        NBSaleOrder.Lines.UserFields.Fields.Item("U_Remark").Value = Trim(dsLine.GetValue("U_Remark", i))

                                        NBSaleOrder.Lines.UserFields.Fields.Item("U_BaseEntry").Value = Trim(oForm.Items.Item("8").Specific.string)
                                        NBSaleOrder.Lines.UserFields.Fields.Item("U_BaseNum").Value = Trim(oForm.Items.Item("8").Specific.string)
                                        NBSaleOrder.Lines.UserFields.Fields.Item("U_BaseLine").Value = Trim(dsLine.GetValue("LineNum", i))
                                        NBSaleOrder.Lines.UserFields.Fields.Item("U_BaseType").Value = "销售订单"
                                        NBSaleOrder.Lines.UserFields.Fields.Item("U_SalDoc").Value = Trim(oForm.Items.Item("8").Specific.string)
                                        NBSaleOrder.Lines.UserFields.Fields.Item("U_SalLine").Value = Trim(dsLine.GetValue("LineNum", i))
                                        NBSaleOrder.Lines.Add()
                                    End If
                                Next
                                Dim errCode As Integer
                                ' On failure, the error comes from CompanyNB, the session that
                                ' attempted the Add, and U_SalDoc on the source order stays empty.
                                If NBSaleOrder.Add <> 0 Then
                                    Dim msg As String = ""
                                    CompanyNB.GetLastError(errCode, msg)
                                    SboApplication.MessageBox("同步内部销售订单 失败：" & msg)
                                    Exit Sub

                                Else
                                    Dim sql1 As String = ""
                                    Dim msg1 As String = ""
                                    CompanyNB.GetNewObjectCode(msg1)
                                    Dim Rates() As System.Data.DataRow

                                    Dim sNewEntry As String = ""
                                    ' The new key is read from CompanyNB before Disconnect, since
                                    ' it belongs to that session.
                                    CompanyNB.GetNewObjectCode(sNewEntry)
                                    CompanyNB.Disconnect()

                                    ' Writes the new key into U_SalDoc through Connection, in the
                                    ' database the form is working in. This is the value the check
                                    ' on U_SalDoc above reads.
                                    sql1 = "update ORDR set U_SalDoc='" & Replace(sNewEntry, "'", "''") & "' where DocNum= '" & Replace(Trim(oForm.Items.Item("8").Specific.String), "'", "''") & "'"
                                    Rates = PublicClass.PublicFun.Get_DataRow(sql1, Connection, "")

                                    ' Same form refresh as the purchase path: freeze, switch to
                                    ' update mode, click item 1, then unfreeze.
                                    oForm.Freeze(True)
                                    oForm.Mode = BoFormMode.fm_UPDATE_MODE
                                    oForm.Items.Item("1").Click(BoCellClickType.ct_Regular)
                                    oForm.Freeze(False)
                                    SboApplication.MessageBox("同步成功！")

                                    SboCompany = Nothing
                                    GC.Collect()

                                End If

                            End If
                        End If
                    End If
            End Select
        Catch ex As Exception
            ' Shows the full exception text in the status bar. BubbleEvent keeps whatever value it
            ' had when the exception was raised.
            GlobalObject.SboApplication.SetStatusBarMessage(ex.ToString, BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' Records the row under the cursor and enables two menu entries before the context menu opens.
    ''' </summary>
    Public Sub RightClickEvent(ByRef eventInfo As SAPbouiCOM.ContextMenuInfo, ByRef BubbleEvent As Boolean)
        iDeleteRow = eventInfo.Row
        Dim oForm As SAPbouiCOM.Form

        oForm = GlobalObject.SboApplication.Forms.ActiveForm

        Try
            ' Any exception from Menus.Item or Enabled is caught and ignored, so the right-click
            ' proceeds.
            GlobalObject.SboApplication.Menus.Item("1293").Enabled = True
            GlobalObject.SboApplication.Menus.Item("1292").Enabled = True
        Catch ex As Exception

        End Try

        If eventInfo.ItemUID = "38" And eventInfo.BeforeAction = True Then

        End If

    End Sub

End Class
End Namespace
