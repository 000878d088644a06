' Adds a sync button to an SAP Business One form and, when it is clicked, copies the item whose
' code is in field "5" from this company's OITM table into each company listed for the current
' user in the [@SJ_CONF] table. The click path runs in a fixed order: the form must be in OK mode,
' the item must be in group 102, and the user must have a complete [@SJ_CONF] row flagged
' U_IsGY='Y'. For each such row the code opens a DI API connection, creates the item there only
' when it does not already exist, and sets the shared flag k. After the loop, k decides whether
' the local item is marked U_ISTB='Y'. Any failure shows a message box and leaves the handler at
' once.
Namespace MMS
Public Class SYS_NOITM : Inherits BaseForm
    Public sUpdateStr As String
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Handles two events: form load, which adds the "Trans" button, and a click on that button,
    ''' which runs the whole sync. Every other event type falls through the Select untouched.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        Dim strSQL As String
        Dim oMatrix As SAPbouiCOM.Matrix
        Dim rows() As DataRow
        Dim strError As String = ""
        ' Flag for the whole click: 0 until any target company gets a newly added item, then 1. A
        ' target that already has the item leaves it unchanged.
        Dim k As Double = 0
        oForm = SboApplication.Forms.Item(FormUID)
        Dim oItem As SAPbouiCOM.Item
        Dim oButton As SAPbouiCOM.Button
        Dim i As Integer
        Dim sUser As String
        Select Case pVal.EventType
            Case SAPbouiCOM.BoEventTypes.et_FORM_LOAD
                ' Runs after load so that the standard item "2" already exists. The button copies
                ' its top and height, is 20 wider, and sits 5 to its right; with "2" at left 80
                ' and width 65, the button gets left 150 and width 85.
                If pVal.BeforeAction = False Then
                    oItem = oForm.Items.Add("Trans", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
                    oItem.Top = oForm.Items.Item("2").Top
                    oItem.Width = oForm.Items.Item("2").Width + 20
                    oItem.Left = oForm.Items.Item("2").Left + oForm.Items.Item("2").Width + 5
                    oItem.Height = oForm.Items.Item("2").Height
                    oItem.Visible = True
                    oButton = oItem.Specific
                    oButton.Caption = "同步"
                End If
            Case SAPbouiCOM.BoEventTypes.et_CLICK
                If pVal.ItemUID = "Trans" And pVal.BeforeAction = False Then
                    Dim oCompany As SAPbobsCOM.Company
                    sUser = SboApplication.Company.UserName
                    ' Outside OK mode the screen may hold unsaved edits. The values copied below
                    ' are read again from OITM in the database, so only saved data is synced.
                    If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                        SboApplication.MessageBox("必须在确认状态下进行同步！")

                        BubbleEvent = False
                        Exit Sub
                    End If
                    ' Single quotes in the item code are doubled so the code fits inside the SQL
                    ' literal. An empty result means the item is not in group 102, and nothing is
                    ' synced.
                    Dim SrcString = "select 1 From OITM Where ItmsGrpCod = 102 and ItemCode ='" & Replace(oForm.Items.Item("5").Specific.string, "'", "''") & "'"
                    Dim Sr1 = PublicClass.PublicFun.Get_DataRow(SrcString, Connection, "")
                    If Sr1.Length = 0 Then
                        SboApplication.MessageBox("只能同步成品物料信息，请您确认！")
                        SboApplication.SetStatusBarMessage("同步：" & oForm.Items.Item("5").Specific.string & "失败，请确认是否成品物料： 【" & oForm.Items.Item("5").Specific.string & "】!", SAPbouiCOM.BoMessageTime.bmt_Medium, False)
                        BubbleEvent = False
                        Exit Sub
                    End If

                    ' Acts as a permission gate. The user needs a row whose seven connection
                    ' columns are all non-empty and whose U_IsGY is 'Y'; a NULL in any of them
                    ' counts as empty through Isnull.
                    SrcString = "select U_Server,U_CompanyDB,U_DbUser,U_DbPwd,U_UserName,U_Password,U_LicenseS from [@SJ_CONF] 
                            where Isnull(U_Server,'') <> '' and Isnull(U_CompanyDB,'') <> '' and Isnull(U_DbUser,'') <> '' and Isnull(U_DbPwd ,'') <> '' and 
                            Isnull(U_UserName,'') <> '' and Isnull(U_Password,'') <> '' and Isnull(U_LicenseS,'') <> ''  and U_UserName= '" & Replace(sUser, "'", "''") & "' and U_IsGY='Y'"
                    Sr1 = PublicClass.PublicFun.Get_DataRow(SrcString, Connection, "")
                    If Sr1.Length = 0 Then
                        SboApplication.MessageBox("您的账户需要维护同步控制表权限，并且勾选为公共用户，才能执行此操作！")
                        BubbleEvent = False
                        Exit Sub
                    End If


                    ' Same filter, read again. Each returned row is one target company, handled in
                    ' turn by the loop below.
                    SrcString = "select U_Server,U_CompanyDB,U_DbUser,U_DbPwd,U_UserName,U_Password,U_LicenseS from [@SJ_CONF] 
                            where Isnull(U_Server,'') <> '' and Isnull(U_CompanyDB,'') <> '' and Isnull(U_DbUser,'') <> '' and Isnull(U_DbPwd ,'') <> '' and 
                            Isnull(U_UserName,'') <> '' and Isnull(U_Password,'') <> '' and Isnull(U_LicenseS,'') <> ''  and U_UserName= '" & Replace(sUser, "'", "''") & "' and U_IsGY='Y' "

                    Sr1 = PublicClass.PublicFun.Get_DataRow(SrcString, Connection, "")
                    If Sr1.Length > 0 Then


                        k = 0
                        For i = 0 To Sr1.Length - 1
                            ' A fresh Company object per row, so each target gets its own
                            ' connection and credentials taken from that row.
                            oCompany = New SAPbobsCOM.Company
                            SboApplication.SetStatusBarMessage("正在连接：" & Sr1(i).Item("U_CompanyDB") & "数据库, 请稍等！", SAPbouiCOM.BoMessageTime.bmt_Medium, False)

                            oCompany.Server = Sr1(i).Item("U_Server")
                            oCompany.CompanyDB = Sr1(i).Item("U_CompanyDB")
                            oCompany.DbUserName = Sr1(i).Item("U_DbUser")
                            oCompany.DbPassword = Sr1(i).Item("U_DbPwd")
                            oCompany.UserName = Sr1(i).Item("U_UserName")
                            oCompany.Password = Sr1(i).Item("U_Password")

                            oCompany.LicenseServer = Sr1(i).Item("U_LicenseS")
                            ' The database server type is fixed for every target and is not read
                            ' from the configuration row.
                            oCompany.DbServerType = SAPbobsCOM.BoDataServerTypes.dst_MSSQL2016
                            Dim iErrCode As Integer, sErrMsg As String = ""
                            Dim ColCode As String = ""

                            ' Connect returns 0 on success. On failure, GetLastError fills the
                            ' code and the text, and the sub exits, so no later rows are processed
                            ' and the final U_ISTB update is skipped.
                            If oCompany.Connect <> 0 Then
                                oCompany.GetLastError(iErrCode, sErrMsg)
                                SboApplication.MessageBox("服务器连接失败失败：" & sErrMsg)
                                BubbleEvent = False
                                Exit Sub
                            End If


                            SboApplication.SetStatusBarMessage("连接：" & Sr1(i).Item("U_CompanyDB") & "成功，开始同步物料主数据： 【" & oForm.Items.Item("5").Specific.string & "】!", SAPbouiCOM.BoMessageTime.bmt_Medium, False)


                            Dim oItemMaster As SAPbobsCOM.Items = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oItems)
                            ColCode = oForm.Items.Item("5").Specific.string
                            If oForm.Items.Item("5").Specific.string <> "" Then

                                ' Reads the source row with flags turned into 0/1 numbers.
                                ' ItemType maps I, L, T, F to 0, 1, 2, 3. The ELSE '' branch
                                ' becomes 0 in SQL Server's numeric CASE. Names are cut to 50
                                ' characters, and spec and model to 100.
                                SrcString = "select ItemCode 物料编号1,left(Isnull(ItemName,''),50) 物料名称2,
                                        (case when ItemType='I' then 0 when ItemType='L' then 1 when ItemType='T' then 2 when ItemType='F' then 3  else '' end) as 物料类别3
                                        ,Isnull(ItmsGrpCod,'') 物料组4,
                                        (case when PrchseItem='Y' then 1 when PrchseItem='N' then 0 else '' end ) 采购物料5, 
                                        (case when SellItem='Y' then 1 when SellItem='N' then 0 else '' end ) 销售物料6, 
                                        (case when InvntItem='Y' then 1 when InvntItem='N' then 0 else '' end ) 仓库物料7, 
                                        (case when AssetItem='Y' then 1 when AssetItem='N' then 0 else '' end ) 固定资产8, 
                                        Isnull(BuyUnitMsr,'') 采购计量单位9,
                                        Isnull(SalUnitMsr,'') 销售计量单位10,
                                        Isnull(InvntryUom,'') 库存计量单位11,
                                        (case when PrcrmntMtd='M' then 1 when PrcrmntMtd='B' then 0 else '' end ) 补给方式12, 
                                        (case when ManBtchNum='N' then 0 when ManBtchNum='Y' then 1 else '' end ) 批次管理13, 
                                        (case when MngMethod='A' then 0 when MngMethod='R' then 1 else '' end ) 每笔交易14, 
                                        Isnull(DfltWH,'')  默认仓库15,
                                        (case when validFor='N' then 0 when validFor='Y' then 1 else '' end ) 是否活跃16, 
                                        (case when frozenFor='N' then 0 when frozenFor='Y' then 1 else '' end ) 不可用17,
                                        left(Isnull(FrgnName,''),50)  英文名称18,
                                        left(Isnull(U_ItemGG,''),100)  规格19,left(Isnull(U_ItemXH,''),100) 型号20
                                        from OITM where ItmsGrpCod=102 and ItemCode='" & Replace(oForm.Items.Item("5").Specific.string, "'", "''") & "'"


                                Dim So = PublicClass.PublicFun.Get_DataRow(SrcString, Connection, "")
                                ' No row here means the item left group 102 or was removed after
                                ' the first check. That path shows an error and stops the loop.
                                If So.Count > 0 Then
                                    ' GetByKey returns False when the target has no item with this
                                    ' code, and only then is a new item built. Existing items in
                                    ' the target are never updated.
                                    If oItemMaster.GetByKey(oForm.Items.Item("5").Specific.string) = False Then

                                        k = 1
                                        oItemMaster.ItemCode = So(0).Item("物料编号1")
                                        oItemMaster.ItemName = So(0).Item("物料名称2")
                                        ' The values arrive as numbers from the query. CDbl then
                                        ' CInt turns them into the enum's integer; for ItemType
                                        ' 'I', the query gives 0 and CInt(CDbl(0)) gives 0.
                                        oItemMaster.ItemType = CInt(CDbl(So(0).Item("物料类别3")))
                                        oItemMaster.ItemsGroupCode = CInt(CDbl(So(0).Item("物料组4")))
                                        ' Purchase, sales and inventory flags, procurement method,
                                        ' batch management, manage method, warehouse "03" and
                                        ' moving-average costing are fixed values here, not the
                                        ' source row's columns.
                                        oItemMaster.PurchaseItem = SAPbobsCOM.BoYesNoEnum.tYES
                                        oItemMaster.SalesItem = SAPbobsCOM.BoYesNoEnum.tYES
                                        oItemMaster.InventoryItem = SAPbobsCOM.BoYesNoEnum.tYES

                                        oItemMaster.PurchaseUnit = So(0).Item("采购计量单位9")
                                        oItemMaster.SalesUnit = So(0).Item("销售计量单位10")
                                        oItemMaster.InventoryUOM = So(0).Item("库存计量单位11")
                                        oItemMaster.ProcurementMethod = SAPbobsCOM.BoProcurementMethod.bom_Buy
                                        oItemMaster.ManageBatchNumbers = SAPbobsCOM.BoYesNoEnum.tYES

                                        oItemMaster.SRIAndBatchManageMethod = SAPbobsCOM.BoManageMethod.bomm_OnEveryTransaction
                                        oItemMaster.DefaultWarehouse = "03"
                                        ' BoYesNoEnum uses tNO=0 and tYES=1, so validFor 'Y' gives
                                        ' 1, which is tYES, and frozenFor 'N' gives 0, which is
                                        ' tNO.
                                        oItemMaster.Valid = CInt(CDbl(So(0).Item("是否活跃16")))
                                        oItemMaster.Frozen = CInt(CDbl(So(0).Item("不可用17")))
                                        oItemMaster.ForeignName = So(0).Item("英文名称18")
                                        oItemMaster.CostAccountingMethod = SAPbobsCOM.BoInventorySystem.bis_MovingAverage
                                        oItemMaster.UserFields.Fields.Item("U_ItemGG").Value = So(0).Item("规格19")
                                        oItemMaster.UserFields.Fields.Item("U_ItemXH").Value = So(0).Item("型号20")

                                        ' Add returns non-zero on failure. Items already added to
                                        ' earlier targets stay there, and the local row is not
                                        ' marked, because the sub exits before the code after the
                                        ' loop.
                                        If oItemMaster.Add <> 0 Then
                                            oCompany.GetLastError(iErrCode, sErrMsg)
                                            SboApplication.MessageBox("同步失败：" & sErrMsg)
                                            BubbleEvent = False
                                            Exit Sub
                                        End If

                                        SboApplication.SetStatusBarMessage("同步物料主数据： 【" & oForm.Items.Item("5").Specific.string & "】 同步成功 !", SAPbouiCOM.BoMessageTime.bmt_Medium, False)

                                    End If
                                Else
                                    SboApplication.MessageBox("只能同步成品物料信息，请您确认！")
                                    SboApplication.SetStatusBarMessage("同步：" & Sr1(i).Item("U_CompanyDB") & "失败，请确认是否成品物料： 【" & oForm.Items.Item("5").Specific.string & "】!", SAPbouiCOM.BoMessageTime.bmt_Medium, False)
                                    BubbleEvent = False
                                    Exit Sub
                                End If
                            End If

                        Next
                        ' Reached only when every target connected and every lookup succeeded.
                        ' With k = 1, at least one target received the item, so the local OITM row
                        ' is marked U_ISTB='Y'.
                        If k = 1 Then
                            SboApplication.MessageBox("同步物料主数据:【" & oForm.Items.Item("5").Specific.string & "】成功！")

                            ' Get_DataRow is used here to run an UPDATE. The item code is trimmed
                            ' before quoting, unlike in the earlier queries.
                            strSQL = "update OITM  set  U_ISTB='Y'" & vbLf & " where ItemCode='" & Replace(Trim(oForm.Items.Item("5").Specific.String), "'", "''") & "'"
                            Sr1 = PublicClass.PublicFun.Get_DataRow(strSQL, Connection, "")
                        Else
                            ' With k = 0, every target already had the item, so nothing was added
                            ' and U_ISTB is left as it was.
                            SboApplication.MessageBox("更新物料主数据:【" & oForm.Items.Item("5").Specific.string & "】成功！")
                        End If

                    Else

                        ' Reached when the second [@SJ_CONF] query returns no rows for this user.
                        SboApplication.MessageBox("请维护同步配置表！")
                        BubbleEvent = False

                        Exit Sub
                    End If
                Else
                End If

        End Select
    End Sub

    ''' <summary>
    ''' Menu events are received but do nothing for this form.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

    End Sub
End Class
End Namespace
