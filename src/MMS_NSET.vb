Imports SAPbouiCOM
Imports SAPbobsCOM
Imports System.Xml

Namespace MMS
Public Class MMS_NSET
    Inherits BaseForm
    Dim sTable As String = ""
    Dim sCol As String = ""
    Public Shared sCardCode As String
    ''' <summary>
    ''' Shared across every instance of the form, so a second settings window sees the same value.
    ''' It is set to True in the click handler just before a table-update thread starts. It is set
    ''' back to False in the Finally block of Update_Tables or IncrementalUpdate_Tables, so it stays
    ''' raised for the whole time the background thread works with the DI company.
    ''' </summary>
    Private Shared bDIBusy As Boolean = False

    ''' <summary>
    ''' Reports and returns the busy state in one call. While an update thread runs, it shows an
    ''' error-style status bar message and returns True, and each caller then leaves its handler
    ''' without touching the DI company. When idle, it returns False and shows nothing.
    ''' </summary>
    Private Shared Function Check_DIBusy() As Boolean
        If bDIBusy Then GlobalObject.SboApplication.SetStatusBarMessage("后台正在更新表结构，请稍后再试", SAPbouiCOM.BoMessageTime.bmt_Short, True)
        Return bDIBusy
    End Function

    ''' <summary>
    ''' Handles clicks and choose-from-list results for the settings form. The item UID and the
    ''' before/after phase pick the branch. The save button validates and copies options before the
    ''' save, the maintenance buttons act after the click, and the tab buttons act in both phases.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        ' The form is looked up by the UID the event came with, so the same handler serves any
        ' open copy of this form.
        oForm = GlobalObject.SboApplication.Forms.Item(FormUID)

        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    ' This runs before the form is saved in update mode. Returning with
                    ' BubbleEvent False stops the save.
                    If pVal.ItemUID = "1" And oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE And pVal.BeforeAction = True Then
                        Try
                            ' Routing versions can only be made mandatory while no row in
                            ' @SJ_MMSNSET's routing table @SJ_MMSROUM has an empty U_BOMVer. The
                            ' first such Code is reported and the box is unchecked again.
                            If oForm.Items.Item("RTCtrl").Specific.checked = True Then
                                Dim sStr As String
                                sStr = "SELECT TOP 1 Code FROM [@SJ_MMSROUM] WHERE ISNULL(U_BOMVer,'') = '' "
                                ' The result goes into the shared GlobalObject.RecordSet, which
                                ' the field check further down also reuses. Its Length is the
                                ' number of rows returned, so any value above 0 means at least one
                                ' routing has no version.
                                GlobalObject.RecordSet = PublicClass.PublicFun.RecordSet(sStr, GlobalObject.Connection, "")
                                If GlobalObject.RecordSet.Length > 0 Then
                                    GlobalObject.SboApplication.MessageBox("存在未挂版本号工艺－" & GlobalObject.RecordSet(0)(0) & "，请检查后 勾选【工艺代码必须根据物料版本设定】！", 1, "Ok", "", "")
                                    oForm.Items.Item("RTCtrl").Specific.checked = False
                                    ' Cancelling here with Exit Sub also skips every assignment
                                    ' below, so none of the MMS_INIT options change when the save
                                    ' is refused.
                                    BubbleEvent = False
                                    Exit Sub
                                End If
                            End If
                            ' The screen values are copied into the shared MMS_INIT fields before
                            ' the save goes ahead. The running add-on then uses the new options
                            ' without reloading them.
                            MMS_INIT.sSysFields = Trim(oForm.Items.Item("ORNO").Specific.string)
                            MMS_INIT.sSysFields_Detail = Trim(oForm.Items.Item("DTL010").Specific.string)
                            ' Trim applied to the checked Boolean turns it into the text "True" or
                            ' "False" before it is assigned. Every check box below is read the
                            ' same way.
                            MMS_INIT.ConDI = Trim(oForm.Items.Item("ConDI").Specific.checked)
                            MMS_INIT.RTCtrl = Trim(oForm.Items.Item("RTCtrl").Specific.checked)
                            MMS_INIT.IsPrjCode = Trim(oForm.Items.Item("IsPrjCode").Specific.checked)
                            MMS_INIT.IsLockIssue = Trim(oForm.Items.Item("IsLockSk").Specific.checked)
                            MMS_INIT.IsGoodsIssue = Trim(oForm.Items.Item("EnoughPro").Specific.checked)
                            MMS_INIT.ReleaseWO = Trim(oForm.Items.Item("ReleaseWO").Specific.checked)
                            MMS_INIT.CreatePO = Trim(oForm.Items.Item("CreatePO").Specific.checked)
                            MMS_INIT.WasteRate = Trim(oForm.Items.Item("WasteRate").Specific.checked)
                            MMS_INIT.BOMControl = Trim(oForm.Items.Item("BOMOnly").Specific.checked)
                            MMS_INIT.GoodsReturn = Trim(oForm.Items.Item("GoodsRT").Specific.checked)
                            MMS_INIT.PrdReNIssue = Trim(oForm.Items.Item("EnoughDel").Specific.checked)
                            MMS_INIT.EnableCustomMod = Trim(oForm.Items.Item("ConUserAd").Specific.checked)
                            ' An empty amount is stored as 0. Any other text is passed on as
                            ' typed.
                            MMS_INIT.DocTotal = IIf(Trim(oForm.Items.Item("DocTotal").Specific.string) = "", 0, oForm.Items.Item("DocTotal").Specific.string)
                        Catch ex As Exception
                            ' A failure while reading the options is only reported. BubbleEvent
                            ' stays True, so the save still goes ahead.
                            GlobalObject.SboApplication.MessageBox("设置失败!" & ex.ToString, 1, "Ok", "", "")
                        End Try
                    ElseIf pVal.ItemUID = "ImODLN" And pVal.BeforeAction = False Then
                        ' Each action that uses the DI company connects it first, because the
                        ' permission and table updates disconnect it and set it to Nothing when
                        ' they finish.
                        If Check_DIBusy() Then Exit Sub
                        PublicClass.PublicFun.SetCompany(True, GlobalObject.SboApplication, GlobalObject.SboCompany)
                        Dim sstr As String
                        ' Only the three currency texts listed are mapped to codes. Any other
                        ' value gives a NULL currency, which is then passed to DocCurrency.
                        sstr = "select distinct  单据编号,客户代码, 日期 ,case when 币别 = '人民币' then 'RMB' 
                                when 币别= '美元' then 'USD' when 币别= 'HKD' then 'HKD' end 币别 ,汇率  from 销售出库 
                                where Isnull(单据编号,'') <> '' and Isnull(单据编号,'')  not in (select U_ODocEntry  from ODLN where U_ODocEntry is not null) "
                        ' Recordset1 holds one row per shipment header. Recordset2 is refilled for
                        ' each header and holds that shipment's line rows.
                        Dim Recordset1, Recordset2 As DataRow()
                        ' The query leaves out shipment numbers already stored in U_ODocEntry on a
                        ' delivery, so clicking again only picks up shipments not yet imported. A
                        ' shipment whose transaction was rolled back is offered again next time.
                        ' Distinct gives one row per differing combination of number, customer,
                        ' date, currency and rate, so a shipment whose rows differ in those values
                        ' is listed more than once.
                        Recordset1 = PublicClass.PublicFun.RecordSet(sstr, GlobalObject.Connection, "")
                        If Recordset1.Length > 0 Then
                            For i As Integer = 0 To Recordset1.Length - 1
                                ' Each shipment number is shown on the status bar as it starts, so
                                ' a long import shows its progress.
                                GlobalObject.SboApplication.SetStatusBarMessage("正在创建 【" & Recordset1(i).Item("单据编号") & "】", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                ' Product codes are matched to items through OITM.U_ItemCodeS.
                                ' With the left join, a row with no matching item keeps an empty
                                ' item code. Batch numbers are cut to their first 36 characters.
                                sstr = "select t1.序号,  t1.产品长代码, t1.日期,t2.ItemCode 物料编号,left(t1.批号,36) 批号,t1.未开票数量
                                        ,Round(t1.单位成本,6) 单位成本 ,t1.不含税单价,t1.价税合计金额
                                        from 销售出库 t1 left join OITM t2 on t1.产品长代码 = t2.U_ItemCodeS  
                                        where Isnull(t1.产品长代码,'') <> '' and 单据编号 = '" & Recordset1(i).Item("单据编号").ToString.Replace("'", "''") & "'"
                                ' Rows with an empty product code are left out. When no rows
                                ' remain, the shipment is skipped without a transaction or message
                                ' and is offered again on the next click.
                                Recordset2 = PublicClass.PublicFun.RecordSet(sstr, GlobalObject.Connection, "")
                                If Recordset2.Length > 0 Then
                                    ' The goods receipt and the delivery run in one transaction.
                                    ' If the delivery fails, the rollback also removes the
                                    ' receipt, so nothing is kept for that shipment number. Commit
                                    ' happens only after both documents are added.
                                    GlobalObject.SboCompany.StartTransaction()

                                    '创建收货单
                                    Dim oDoc As SAPbobsCOM.Documents = GlobalObject.SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oInventoryGenEntry)
                                    ' The receipt date and every batch admission date come from
                                    ' the first line row. The delivery date comes from the header
                                    ' row. Slashes are turned into dots, so "2020/05/01" is sent
                                    ' as "2020.05.01".
                                    oDoc.DocDate = Recordset2(0).Item("日期").ToString.Replace("/", ".")
                                    ' The receipt carries the same shipment number in U_ODocEntry
                                    ' as the delivery, which ties both documents to the source
                                    ' rows. Only the delivery's copy is checked by the header
                                    ' query.
                                    oDoc.UserFields.Fields.Item("U_ODocEntry").Value = Recordset1(i).Item("单据编号")
                                    oDoc.GroupNumber = 10
                                    ' Each line row becomes one document line with one batch
                                    ' entry: the current line is filled, then Lines.Add opens the
                                    ' next one. If any assignment here throws, the outer Catch of
                                    ' ItemEvent rolls back the open transaction and the remaining
                                    ' shipments are not processed.
                                    For j As Integer = 0 To Recordset2.Length - 1
                                        oDoc.Lines.ItemCode = Recordset2(j).Item("物料编号")
                                        oDoc.Lines.WarehouseCode = "18"
                                        ' The un-invoiced quantity is used both as the line
                                        ' quantity and as the batch quantity, so the single batch
                                        ' always covers the whole line.
                                        oDoc.Lines.Quantity = Recordset2(j).Item("未开票数量")
                                        ' The receipt is valued at unit cost rounded to 6
                                        ' decimals. The delivery below is priced at the net unit
                                        ' price instead.
                                        oDoc.Lines.UnitPrice = Recordset2(j).Item("单位成本")
                                        oDoc.Lines.AccountCode = "6999"
                                        ' The row's sequence number is stored as text in
                                        ' U_ItemZJM. The delivery lines get the same value from
                                        ' the same row, so receipt and delivery lines pair up one
                                        ' to one.
                                        oDoc.Lines.UserFields.Fields.Item("U_ItemZJM").Value = CStr(Recordset2(j).Item("序号"))
                                        oDoc.Lines.BatchNumbers.AddmisionDate = Recordset2(0).Item("日期").ToString.Replace("/", ".")
                                        ' The batch number is the source batch cut to 36
                                        ' characters by the line query. The delivery below reuses
                                        ' the same number in the same warehouse.
                                        oDoc.Lines.BatchNumbers.BatchNumber = Recordset2(j).Item("批号")
                                        oDoc.Lines.BatchNumbers.Quantity = Recordset2(j).Item("未开票数量")
                                        oDoc.Lines.Add()
                                    Next
                                    ' Add returns 0 on success. On any other value the receipt is
                                    ' refused, nothing is kept for this shipment, and the loop
                                    ' goes on to the next one after the message is closed.
                                    If oDoc.Add <> 0 Then
                                        Dim iError As Integer
                                        Dim sError As String = ""
                                        GlobalObject.SboCompany.GetLastError(iError, sError)
                                        If GlobalObject.SboCompany.InTransaction Then GlobalObject.SboCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                                        GlobalObject.SboApplication.MessageBox("创建失败!  " & sError, 1, "Ok", "", "")
                                    Else

                                        ' The same variable is reused for the delivery. It is only
                                        ' built after the receipt was added inside the open
                                        ' transaction, so the batches it ships were received just
                                        ' before in the same transaction.
                                        oDoc = GlobalObject.SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oDeliveryNotes)
                                        ' Customer, date, currency and rate come from the header
                                        ' row. Items, quantities, prices and batches come from the
                                        ' line rows.
                                        oDoc.CardCode = Recordset1(i).Item("客户代码")
                                        oDoc.DocDate = Recordset1(i).Item("日期").ToString.Replace("/", ".")
                                        oDoc.UserFields.Fields.Item("U_ODocEntry").Value = Recordset1(i).Item("单据编号")

                                        ' The currency comes as the header query mapped it. For
                                        ' example, a row with 币别 '美元' arrives here as 'USD'.
                                        oDoc.DocCurrency = Recordset1(i).Item("币别")
                                        oDoc.DocRate = Recordset1(i).Item("汇率")
                                        ' Always True here, since the same count was checked
                                        ' before the transaction began. Both documents therefore
                                        ' get the same lines in the same order.
                                        If Recordset2.Length > 0 Then
                                            For j As Integer = 0 To Recordset2.Length - 1
                                                oDoc.Lines.ItemCode = Recordset2(j).Item("物料编号")
                                                oDoc.Lines.WarehouseCode = "18"
                                                oDoc.Lines.Quantity = Recordset2(j).Item("未开票数量")
                                                ' Priced at the net unit price and posted to a fixed
                                                ' account, unlike the receipt line built from the
                                                ' same row.
                                                oDoc.Lines.UnitPrice = Recordset2(j).Item("不含税单价")
                                                oDoc.Lines.AccountCode = "600101"
                                                oDoc.Lines.UserFields.Fields.Item("U_ItemZJM").Value = CStr(Recordset2(j).Item("序号"))
                                                oDoc.Lines.BatchNumbers.AddmisionDate = Recordset2(0).Item("日期").ToString.Replace("/", ".")
                                                oDoc.Lines.BatchNumbers.BatchNumber = Recordset2(j).Item("批号")
                                                oDoc.Lines.BatchNumbers.Quantity = Recordset2(j).Item("未开票数量")
                                                oDoc.Lines.Add()
                                            Next
                                        End If
                                        If oDoc.Add <> 0 Then
                                            Dim iError As Integer
                                            Dim sError As String = ""
                                            GlobalObject.SboCompany.GetLastError(iError, sError)
                                            ' The error text is read before the rollback. After a
                                            ' rollback no commit is attempted, and the loop moves
                                            ' on to the next shipment number.
                                            If GlobalObject.SboCompany.InTransaction Then GlobalObject.SboCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                                            GlobalObject.SboApplication.MessageBox("创建失败!  " & sError, 1, "Ok", "", "")
                                        Else
                                            ' Commit is reached only when both Add calls returned
                                            ' 0, so each shipment ends with either both documents
                                            ' or neither.
                                            GlobalObject.SboCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit)
                                            GlobalObject.SboApplication.SetStatusBarMessage("创建 【" & Recordset1(i).Item("单据编号") & "】成功！", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                        End If
                                    End If

                                End If
                            Next
                            ' Shown once after every pending shipment was tried, whether each
                            ' succeeded or failed; failures were already reported one by one. When
                            ' no shipment is pending, nothing is shown.
                            GlobalObject.SboApplication.MessageBox("创建完毕", 1, "Ok", "", "")
                        End If
                    ElseIf pVal.ItemUID = "ChkFldBtn" And pVal.BeforeAction Then
                        ' Checks the typed key fields against the database: ORNO must name a
                        ' column of ORDR, and DTL010 a column of RDR1. Both are looked up in
                        ' syscolumns by exact name.
                        Dim sStr As String
                        Dim bCheck1 As Boolean = False
                        Dim bCheck2 As Boolean = False
                        ' The header check runs first. Not found: message, field cleared, stop.
                        ' Found with an empty detail field: success message, stop. Found with a
                        ' filled detail field: bCheck2 is set and the detail check decides the
                        ' message. For example, ORNO and DTL010 both filled and found gives the
                        ' combined success message. ORNO empty with DTL010 found gives the
                        ' detail-only one.
                        If Trim(oForm.Items.Item("ORNO").Specific.string) <> "" Then
                            bCheck1 = True
                            ' Single quotes are doubled so the typed field name stays a string
                            ' literal.
                            sStr = "select * from syscolumns where id=object_id('ORDR') and name='" & Replace(Trim(oForm.Items.Item("ORNO").Specific.string), "'", "''") & "'"
                            ' A failing query is swallowed without a message. The code then goes
                            ' on to the detail check with bCheck2 still False.
                            Try
                                GlobalObject.RecordSet = PublicClass.PublicFun.RecordSet(sStr, GlobalObject.Connection, "")
                                If GlobalObject.RecordSet.Length <= 0 Then
                                    GlobalObject.SboApplication.MessageBox(MMS_INIT.sTitleKeyName & "_字段设置错误，不存在字段-" & Trim(oForm.Items.Item("ORNO").Specific.string) & "，请检查！", 1, "Ok", "", "")
                                    oForm.Items.Item("ORNO").Specific.string = ""
                                    Exit Sub
                                Else
                                    bCheck2 = True
                                    If Trim(oForm.Items.Item("DTL010").Specific.string) = "" Then
                                        GlobalObject.SboApplication.MessageBox(MMS_INIT.sTitleKeyName & "_字段设置正确！", 1, "Ok", "", "")
                                        Exit Sub
                                    End If
                                End If
                            Catch ex As Exception
                            End Try
                        End If
                        ' Runs whenever the detail field is filled, whatever happened to the
                        ' header field. When both fields are empty, the click shows no message at
                        ' all.
                        If Trim(oForm.Items.Item("DTL010").Specific.string) <> "" Then
                            sStr = "select * from syscolumns where id=object_id('RDR1') and name='" & Replace(Trim(oForm.Items.Item("DTL010").Specific.string), "'", "''") & "'"
                            Try
                                GlobalObject.RecordSet = PublicClass.PublicFun.RecordSet(sStr, GlobalObject.Connection, "")
                                If GlobalObject.RecordSet.Length > 0 Then
                                    ' Both flags are True only when the header field was filled
                                    ' and found. This picks the combined message over the
                                    ' detail-only one.
                                    If bCheck1 And bCheck2 Then
                                        GlobalObject.SboApplication.MessageBox("字段设置正确！", 1, "Ok", "", "")
                                        Exit Sub
                                    Else
                                        GlobalObject.SboApplication.MessageBox("关键字(明细)_字段设置正确！", 1, "Ok", "", "")
                                        Exit Sub
                                    End If
                                Else
                                    GlobalObject.SboApplication.MessageBox("关键字(明细)_字段设置错误，不存在字段-【" & Trim(oForm.Items.Item("DTL010").Specific.string) & "】，请检查！", 1, "Ok", "", "")
                                    oForm.Items.Item("DTL010").Specific.string = ""
                                    Exit Sub
                                End If
                            Catch ex As Exception
                            End Try
                        End If

                    ElseIf Not (pVal.BeforeAction) AndAlso pVal.ItemUID = "ChkUpAuth" AndAlso oForm.Items.Item(pVal.ItemUID).Enabled Then
                        ' Rebuilds the add-on's permission tree from the embedded
                        ' Authorization.xml. It runs only after the click and while the button is
                        ' enabled. The user check, the busy check and a confirm dialog come first,
                        ' in that order.
                        Try
                            ' Only these two user names may run the maintenance buttons. They are
                            ' compared after trimming and lower-casing.
                            If Trim(GlobalObject.SboApplication.Company.UserName).ToLower() <> "manager" And Trim(GlobalObject.SboApplication.Company.UserName).ToLower() <> "sysop1" Then
                                GlobalObject.SboApplication.SetStatusBarMessage("无操作权限，仅 manager 用户可执行此操作", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If
                            If Check_DIBusy() Then Exit Sub
                            ' MessageBox returns the number of the button pressed, 1 for the
                            ' first. Any other answer cancels and sets BubbleEvent to False.
                            If GlobalObject.SboApplication.MessageBox("您当前的操作是【更新操作权限】,是否继续?", 2, "继续", "取消") = 1 Then
                                Dim doc As XmlDocument
                                doc = New XmlDocument()
                                ' Each AuthorID node must carry desc, FormType and FatherID
                                ' attributes. If one is missing, .Value throws, the loop stops,
                                ' and the permissions added so far remain.
                                doc.LoadXml(Get_AuthFile("Authorization.xml", "MMS"))
                                ' The resource must have an AddonConfig root with an InitLot
                                ' attribute. Otherwise SelectSingleNode returns Nothing, reading
                                ' InnerText throws, and the Catch shows the exception before any
                                ' permission is added.
                                Dim InitLotValue = doc.SelectSingleNode("AddonConfig/@InitLot").InnerText    ' 获取属性值
                                Dim AuthNodesList As XmlNodeList = doc.GetElementsByTagName("AuthorID") '获取节点集合
                                ' The DI company is connected only once the XML has loaded,
                                ' because AddUserPermission creates its objects through
                                ' GlobalObject.SboCompany.
                                PublicClass.PublicFun.SetCompany(True, GlobalObject.SboApplication, GlobalObject.SboCompany)
                                For Each AuthNode As XmlNode In AuthNodesList
                                    Dim PermissionIdValue = AuthNode.InnerText
                                    Dim Name = AuthNode.Attributes("desc")
                                    Dim NameValue = Name.Value
                                    Dim FormType = AuthNode.Attributes("FormType")
                                    Dim FormTypeValue = FormType.Value
                                    Dim FathID = AuthNode.Attributes("FatherID")
                                    Dim FathIDValue = FathID.Value
                                    ' Each AuthorID node becomes one permission. Its text is the
                                    ' ID, desc is the name, FormType is the linked form and
                                    ' FatherID is the parent, all with the FullReadNone option.
                                    ' Nodes are handled in document order.
                                    AddUserPermission(PermissionIdValue, NameValue, FormTypeValue, FathIDValue, BoUPTOptions.bou_FullReadNone)
                                    FathID.Value = FathIDValue
                                    FormType.Value = FormTypeValue
                                    Name.Value = NameValue
                                    AuthNode.InnerText = PermissionIdValue
                                Next
                                ' The DI company is disconnected and released after the update, so
                                ' the next DI action must connect again.
                                If GlobalObject.SboCompany.Connected Then
                                    GlobalObject.SboCompany.Disconnect()
                                End If
                                GlobalObject.SboCompany = Nothing
                                ' GC.Collect lets the released COM wrappers be finalized now, not
                                ' at some later collection.
                                GC.Collect()
                                GlobalObject.SboApplication.MessageBox("执行完毕!", 1, "Ok", "", "")
                            Else
                                BubbleEvent = False
                                Exit Sub
                            End If
                        Catch ex As Exception
                            GlobalObject.SboApplication.MessageBox(ex.ToString, 1, "Ok", "", "")
                        End Try
                    ElseIf Not (pVal.BeforeAction) AndAlso pVal.ItemUID = "ChkUpBtn" AndAlso oForm.Items.Item(pVal.ItemUID).Enabled Then
                        ' Calls CreateDB.CreatePreSql for MMS, behind the same user check as the
                        ' permission button and a confirm dialog.
                        Try
                            If Trim(GlobalObject.SboApplication.Company.UserName).ToLower() <> "manager" And Trim(GlobalObject.SboApplication.Company.UserName).ToLower() <> "sysop1" Then
                                GlobalObject.SboApplication.SetStatusBarMessage("无操作权限，仅 manager 用户可执行此操作", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            Else
                                If GlobalObject.SboApplication.MessageBox("您当前的操作是【更新后台存储过程】,是否继续?", 2, "继续", "取消") = 1 Then
                                    CreateDB.CreatePreSql("MMS")
                                    GlobalObject.SboApplication.MessageBox("执行完毕!", 1, "Ok", "", "")
                                Else
                                    BubbleEvent = False
                                    Exit Sub
                                End If
                            End If

                        Catch ex As Exception
                            GlobalObject.SboApplication.MessageBox(ex.ToString, 1, "Ok", "", "")
                        End Try
                    ElseIf Not (pVal.BeforeAction) AndAlso pVal.ItemUID = "ChkUpData" AndAlso oForm.Items.Item(pVal.ItemUID).Enabled Then
                        Try
                            If Trim(GlobalObject.SboApplication.Company.UserName).ToLower() <> "manager" And Trim(GlobalObject.SboApplication.Company.UserName).ToLower() <> "sysop1" Then
                                GlobalObject.SboApplication.SetStatusBarMessage("无操作权限，仅 manager 用户可执行此操作", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            Else
                                If GlobalObject.SboApplication.MessageBox("您当前的操作是【建立测试数据】,是否继续?", 2, "继续", "取消") = 1 Then

                                Else
                                    BubbleEvent = False
                                    Exit Sub
                                End If
                            End If
                        Catch ex As Exception
                            GlobalObject.SboApplication.MessageBox(ex.ToString, 1, "Ok", "", "")
                        End Try
                    ElseIf Not (pVal.BeforeAction) AndAlso pVal.ItemUID = "ChkUpTable" AndAlso oForm.Items.Item(pVal.ItemUID).Enabled Then
                        ' Refreshes the add-on's tables on a background thread. After the user
                        ' check and the busy check, a three-button dialog picks between the
                        ' incremental and the full update.
                        Try
                            If Trim(GlobalObject.SboApplication.Company.UserName).ToLower() <> "manager" And Trim(GlobalObject.SboApplication.Company.UserName).ToLower() <> "sysop1" Then
                                GlobalObject.SboApplication.SetStatusBarMessage("无操作权限，仅 manager 用户可执行此操作", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            Else
                                ' 1 starts the incremental update, 2 the full update, and any
                                ' other answer cancels.
                                If Check_DIBusy() Then Exit Sub
                                ' The dialog returns 1, 2 or 3 for its three buttons, which the
                                ' cases below match.
                                Select Case GlobalObject.SboApplication.MessageBox("请选择您需要执行的操作！", 3, "增量更新", "全局更新", "取消")
                                    Case 1
                                        ' The update runs on its own STA thread so this click
                                        ' handler returns at once. STA is set before Start, as COM
                                        ' objects are used on that thread.
                                        Dim m_thread As New System.Threading.Thread(AddressOf IncrementalUpdate_Tables)
                                        m_thread.SetApartmentState(Threading.ApartmentState.STA)
                                        ' The flag is raised before Start, so a click that arrives
                                        ' while the thread is starting is already refused by
                                        ' Check_DIBusy. The thread method lowers it again in its
                                        ' Finally block.
                                        bDIBusy = True
                                        m_thread.Start()
                                    Case 2
                                        ' Same start sequence as the incremental case, but it runs
                                        ' Update_Tables.
                                        Dim m_thread As New System.Threading.Thread(AddressOf Update_Tables)
                                        m_thread.SetApartmentState(Threading.ApartmentState.STA)
                                        bDIBusy = True
                                        m_thread.Start()
                                    Case Else
                                        BubbleEvent = False
                                        Exit Sub
                                End Select
                            End If
                        Catch ex As Exception
                            GlobalObject.SboApplication.MessageBox(ex.ToString, 1, "Ok", "", "")
                        End Try

                    ElseIf pVal.ItemUID = "F1" Then
                        ' Before the tab changes, focus is moved to WL_XL. After it changes, the
                        ' matching pane is shown.
                        If pVal.BeforeAction = True Then
                            oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                        ElseIf pVal.BeforeAction = False Then
                            ' PaneLevel 1 shows the items of the first tab. MenuEvent_FormCreate
                            ' clicks F1 when the form opens, so the form starts on this pane.
                            oForm.PaneLevel = 1
                        End If
                    ElseIf pVal.ItemUID = "F2" Then
                        If pVal.BeforeAction = True Then
                            oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                        ElseIf pVal.BeforeAction = False Then
                            ' PaneLevel 2 shows the items of the second tab.
                            oForm.PaneLevel = 2
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                    ' The chosen warehouse code is written to the field. An OK-mode form is then
                    ' switched to update mode so the choice gets saved. If reading the chosen
                    ' value fails, the mode is still switched.
                    If pVal.BeforeAction = False AndAlso pVal.ItemUID = "WhsCodeT" Then
                        Try
                            oForm.Items.Item("WhsCodeT").Specific.String = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "WhsCode", 0)
                        Catch ex As Exception

                        End Try
                        If oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                            oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                        End If
                    ElseIf pVal.BeforeAction = False AndAlso pVal.ItemUID = "WhsCodeM" Then
                        Try
                            oForm.Items.Item("WhsCodeM").Specific.String = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "WhsCode", 0)
                        Catch ex As Exception

                        End Try
                        If oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                            oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                        End If
                    ElseIf pVal.BeforeAction = False AndAlso pVal.ItemUID = "WhsCodeS" Then
                        Try
                            oForm.Items.Item("WhsCodeS").Specific.String = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "WhsCode", 0)
                        Catch ex As Exception

                        End Try
                        If oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                            oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                        End If
                    ElseIf pVal.BeforeAction = False AndAlso pVal.ItemUID = "OutsAcct" Then
                        Try
                            ' Same pattern as the warehouse fields, but AcctCode is taken from the
                            ' chosen row.
                            oForm.Items.Item("OutsAcct").Specific.String = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "AcctCode", 0)
                        Catch ex As Exception

                        End Try
                        If oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                            oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                        End If

                    End If
            End Select
        Catch ex As Exception
            ' Any error not caught inside a handler ends up here and is shown on the status bar.
            ' BubbleEvent is left unchanged.
            If GlobalObject.SboCompany IsNot Nothing AndAlso GlobalObject.SboCompany.InTransaction Then GlobalObject.SboCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
            ' ex.ToString includes the stack trace, so the status bar shows where the error was
            ' raised.
            GlobalObject.SboApplication.SetStatusBarMessage(ex.ToString(), BoMessageTime.bmt_Medium, True)
        End Try
    End Sub


    ''' <summary>
    ''' 添加用户权限的函数
    ''' </summary>
    ''' <param name="PermissionId">权限编号-唯一标识</param>
    ''' <param name="PermissionName">权限名称</param>
    ''' <param name="FormType">Form编号</param>
    ''' <param name="ParentID">上层节点的编号</param>
    ''' <param name="Options">权限项</param>
    ''' <remarks></remarks>
    Public Shared Sub AddUserPermission(ByRef PermissionId As String, ByRef PermissionName As String, Optional ByRef FormType As String = "", Optional ByRef ParentID As String = "", Optional ByRef Options As BoUPTOptions = BoUPTOptions.bou_FullReadNone)
        ' Creates one node in the user permission tree through the DI API. A failed Add does not
        ' throw: the error code and text are only read into local variables, so callers go on with
        ' the next node. The Finally block releases the COM object whether or not Add succeeded.
        Dim oUP As SAPbobsCOM.UserPermissionTree
        Dim lRetCode As Integer
        Dim sErrMsg As String = ""
        Try
            oUP = GlobalObject.SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserPermissionTree)
            oUP.PermissionID = PermissionId
            oUP.Name = PermissionName
            oUP.Options = Options
            oUP.ParentID = ParentID
            ' The form type is set only when one is given. An empty FormType adds the node without
            ' a linked form.
            If FormType <> "" Then oUP.UserPermissionForms.FormType = FormType '如新增UDO界面，可以设置FormType
            ' Add returns 0 when the node is stored. The return code is only used to decide
            ' whether to fetch the last error.
            If oUP.Add() <> 0 Then GlobalObject.SboCompany.GetLastError(lRetCode, sErrMsg)
        Finally
            '释放指定控件的COM对象
            If System.Runtime.InteropServices.Marshal.IsComObject(oUP) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oUP)
            oUP = Nothing
            GC.Collect()
        End Try
    End Sub

    ''' <summary>
    ''' 获取授权文件信息
    ''' </summary>
    ''' <param name="sFileName"></param>
    ''' <param name="sPrdName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function Get_AuthFile(ByRef sFileName As String, ByVal sPrdName As String) As String
        ' The resource name joins the prefix and the file name, so "MMS" and "Authorization.xml"
        ' give "MMS.Authorization.xml". If no resource has that name, the stream is Nothing and
        ' the StreamReader constructor throws ArgumentNullException.
        Dim sResName As String = sPrdName & "." & sFileName
        Dim stream As System.IO.Stream
        stream = System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(sResName)
        Dim reader As System.IO.StreamReader
        ' The resource text is decoded as GB2312. The file must be stored in that encoding for the
        ' Chinese attribute values to read correctly.
        reader = New System.IO.StreamReader(stream, System.Text.Encoding.GetEncoding("GB2312"))
        Dim docFormXml As String
        docFormXml = reader.ReadToEnd()
        Return docFormXml
    End Function

    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
    End Sub

    ''' <summary>
    ''' Opens the settings form in the before phase of the menu event. It builds the form from the
    ''' embedded resource named docFormXml, limits modes by user rights, makes sure record 1 exists,
    ''' and fills the item group list. It then loads record 1 through a find. Nothing happens in the
    ''' after phase.
    ''' </summary>
    Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, ByVal docFormXml As String, bModule As Boolean)
        Dim oXmlDoc As XmlDocument
        Dim oNodeLst As XmlNodeList
        Dim oNode As XmlNode
        Dim oAtt As XmlAttribute
        oXmlDoc = New XmlDocument()
        If pVal.BeforeAction = True Then
            Dim oForm As SAPbouiCOM.Form
            Dim stream As System.IO.Stream
            Dim reader As System.IO.StreamReader
            Dim ODBDSHeader As SAPbouiCOM.DBDataSource

            Try
                Dim RecordSetArr As DataRow()
                oForm = PublicClass.PublicFun.FormCreate(GlobalObject.SboApplication, System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(docFormXml), GlobalObject.FormCount, MMS_INIT.sTitleKeyName)
                Dim sStr As String
                ' For non-superusers, a right of "F" allows every form mode. Any other right opens
                ' the form in OK mode with supported modes limited to 8.
                If PublicClass.PublicFun.Check_IsSuperUser(GlobalObject.SboApplication.Company.UserName, GlobalObject.Connection) = False Then  '非超级用户时
                    If PublicClass.PublicFun.Get_FormRight("MMS_NSET", GlobalObject.SboApplication.Company.UserName, GlobalObject.Connection) = "F" Then
                        oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_All
                    Else
                        oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
                        ' afm_View limits the form to viewing. With OK mode set just before, users
                        ' without the "F" right can read the settings but not switch into an
                        ' editing mode.
                        oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_View
                    End If
                Else
                    ' This branch is for superusers. It makes sure the single settings row,
                    ' DocEntry 1, exists before the form looks it up.
                    sStr = "Select ISNULL(DocNum,0) From  [@SJ_MMSNSET] WHERE DocEntry = 1 "
                    GlobalObject.RecordSet = PublicClass.PublicFun.RecordSet(sStr, GlobalObject.Connection, "")
                    If GlobalObject.RecordSet.Length <= 0 Then
                        ' Record 1 is inserted with fixed DocEntry and DocNum. Style 112 gives the
                        ' date as yyyymmdd. Style 108 cut to five characters gives "hh:mi", and
                        ' removing the colon turns 14:35 into "1435". NNM1 and ONNM are then moved
                        ' to max(DocEntry)+1, so with only row 1 present both become 2, and the
                        ' next record added through the object does not collide with row 1.
                        sStr = "INSERT INTO [@SJ_MMSNSET] 
           ([DocEntry],[DocNum],[Period],[Instance],[Series],[Handwrtten] 
           ,[Canceled],[Object],[LogInst],[UserSign],[Transfered],[Status] 
           ,[CreateDate],[CreateTime],[UpdateDate],[UpdateTime],[DataSource],[U_MgsTime]) 
 values('1','1',MONTH(GETDATE()),0,0,'N','N','SJ_NSET',NULL,'1', 'N','O',convert(nvarchar(10),getdate() ,112),    
 replace(convert(varchar(5),getdate() ,108),':','' ),                                                                          
 convert(nvarchar(10),getdate() ,112),replace(convert(varchar(5),getdate() ,108),':','' ),'I',99)
declare @DocEntry as int  
select @DocEntry = isnull(max(DocEntry),1) + 1 from  [@SJ_MMSNSET] 
 update nnm1 set nextnumber =  @DocEntry  where objectcode = 'SJ_NSET'  update onnm set autokey = @DocEntry  where objectcode = 'SJ_NSET'"
                        ' RecordSet runs the insert and update batch here, and its return value is
                        ' ignored.
                        PublicClass.PublicFun.RecordSet(sStr, GlobalObject.Connection, "")
                    End If
                End If
                    ' This part runs for every user, whatever branch above ran. The tab between
                    ' the table alias and order by acts as whitespace in the SQL, and groups come
                    ' sorted by name.
                    sStr = "select t0.ItmsGrpCod,t0.ItmsGrpNam from OITB t0" & vbTab & "order by t0.ItmsGrpNam"
                    RecordSetArr = PublicClass.PublicFun.Get_DataRow(sStr, GlobalObject.Connection, "")
                    If RecordSetArr.Length > 0 Then
                        For i As Integer = 0 To RecordSetArr.Length - 1
                            ' An item group that cannot be added to the list is skipped without a
                            ' message.
                            Try
                                ' Each value is stored with the group code as key and the group
                                ' name as description.
                                oForm.Items.Item("OutsItmg").Specific.ValidValues.Add(Trim(RecordSetArr(i).Item(0)), Trim(RecordSetArr(i).Item(1)))
                            Catch ex As Exception
                            End Try
                        Next
                    End If
                    ' With DescriptionOnly, the combo box shows the group names while the stored
                    ' value stays the code.
                    oForm.Items.Item("OutsItmg").Specific.ExpandType = BoExpandType.et_DescriptionOnly
                    ' The form is opened on record 1 by searching in find mode. DocNum is made
                    ' visible only long enough to be clicked and filled, and is hidden again after
                    ' the search.
                    oForm.Mode = BoFormMode.fm_FIND_MODE
                    oForm.Items.Item("DocNum").Visible = True
                    oForm.Items.Item("DocNum").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                    ' The value "1" is written into the DocNum column of the header data source at
                    ' row 0, and the find below searches with it.
                    oForm.DataSources.DBDataSources.Item("@SJ_MMSNSET").SetValue("DocNum", 0, "1")
                    ' Clicking button 1 while in find mode runs the search for record 1.
                    oForm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                    oForm.Items.Item("DocNum").Visible = False
                    ' Clicking F1 runs the tab branch in ItemEvent, which sets PaneLevel to 1.
                    oForm.Items.Item("F1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                    oForm.Visible = True

            Catch ex As Exception
                GlobalObject.SboApplication.SetStatusBarMessage("ex - " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' 全局更新
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub Update_Tables()
        ' Runs on the background thread started by the full-update choice. The steps run in a
        ' fixed order: connect, base tables, core tables, APS tables when MMS_INIT.IsPM is set,
        ' categories, alarms, query reports, stored SQL, then the permission tree. The Finally
        ' block lowers bDIBusy whether the steps finish or throw, so the maintenance buttons work
        ' again afterwards.
        Try
        ' Each run connects at its start, since every run ends by releasing the company object.
        PublicClass.PublicFun.SetCompany(True, GlobalObject.SboApplication, GlobalObject.SboCompany)

        Dim sStr As String = ""
        Call CreateDB.Base_Table("MMS")
        Call CreateDB.Core_Table("MMS")
        If MMS_INIT.IsPM Then
            Call CreateDB.APS_Table("MMS")
        End If
        Call CreateDB.CreateCategories("MMS")
        Call CreateDB.CreateAlarm("MMS")
        Call CreateDB.CreateQueryReport("MMS")
        CreateDB.CreatePreSql("MMS")
        '添加管理员权限
        Dim doc As XmlDocument
        Dim AuthNodesList As XmlNodeList
        doc = New XmlDocument()
        ' Same permission pass as the ChkUpAuth button, reading the same embedded resource, so a
        ' full update also refreshes the permission tree.
        doc.LoadXml(Get_AuthFile("Authorization.xml", "MMS"))
        Dim InitLotValue = doc.SelectSingleNode("AddonConfig/@InitLot").InnerText    ' 获取属性值
        AuthNodesList = doc.GetElementsByTagName("AuthorID") '获取节点集合
        For Each AuthNode As XmlNode In AuthNodesList
            Dim PermissionIdValue = AuthNode.InnerText
            Dim Name = AuthNode.Attributes("desc")
            Dim NameValue = Name.Value
            Dim FormType = AuthNode.Attributes("FormType")
            Dim FormTypeValue = FormType.Value
            Dim FathID = AuthNode.Attributes("FatherID")
            Dim FathIDValue = FathID.Value
            AddUserPermission(PermissionIdValue, NameValue, FormTypeValue, FathIDValue, BoUPTOptions.bou_FullReadNone)
            FathID.Value = FathIDValue
            FormType.Value = FormTypeValue
            Name.Value = NameValue
            AuthNode.InnerText = PermissionIdValue
        Next
        ' The completion message is shown before the company is disconnected. A step that throws
        ' skips both the message and the disconnect.
        GlobalObject.SboApplication.MessageBox("执行完毕!", 1, "Ok", "", "")

        If GlobalObject.SboCompany.Connected Then
            GlobalObject.SboCompany.Disconnect()
        End If
        GlobalObject.SboCompany = Nothing
        GC.Collect()
        Finally
            bDIBusy = False
        End Try
    End Sub
    ''' <summary>
    ''' 增量更新
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub IncrementalUpdate_Tables()
        ' Runs on the thread started by the incremental choice: connect,
        ' CreateDB.Incremental_Table for MMS, a completion message, then disconnect and release.
        ' Unlike the full update, it does not touch permissions or stored SQL.
        Try
        PublicClass.PublicFun.SetCompany(True, GlobalObject.SboApplication, GlobalObject.SboCompany)
        CreateDB.Incremental_Table("MMS")
        GlobalObject.SboApplication.MessageBox("【增量更新】执行完毕!", 1, "Ok", "", "")
        If GlobalObject.SboCompany.Connected = True Then GlobalObject.SboCompany.Disconnect()
        GlobalObject.SboCompany = Nothing
        GC.Collect()
        Finally
            bDIBusy = False
        End Try
    End Sub

End Class
End Namespace
