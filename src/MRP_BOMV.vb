' Runs an SAP Business One add-on form that keeps BOM versions: a header in @SJ_MMSBOMC and
' component lines in @SJ_MMSBOMC1, shown in the "Matrix" item. ItemEvent, MenuEvent, FormDataEvent
' and RightClickEvent are the entry points. Each one dispatches by event type, item UID or menu ID
' to private handlers. These handlers validate before a save, fill lines from the product's
' existing OITT tree or from OITM, and run the approval buttons. Set_FormData resets the form to
' add mode with defaults, and App_ItemStatus locks or unlocks the editable fields according to the
' approval state of the loaded document. Final approval also creates the OITT product tree through
' the DI API.
Imports SAPbouiCOM
Imports SAPbobsCOM
Imports MMS
Imports System.Xml
Imports System.Reflection
Imports PublicClass

Namespace MMS
''' <summary>
''' Handler class for one form type. It uses SboApplication, Connection, RecordSet and the other
''' shared members inherited from BaseForm, and reads and writes the form only through item UIDs and
''' the two DB data sources named above.
''' </summary>
Public Class MRP_BOMV
    Inherits BaseForm

    ''' <summary>
    ''' Freezes the form, routes the event by type, and unfreezes it at the end so that the many
    ''' item writes inside the handlers redraw once. For the "1" button, Set_FormData runs only
    ''' after a successful press that left the form in add mode, so the fresh add form gets its
    ''' defaults again.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        ' The form is looked up again from FormUID on every event; no form reference is kept
        ' between events.
        Dim Fm As SAPbouiCOM.Form = SboApplication.Forms.Item(FormUID)
        Fm.Freeze(True)
        Select Case pVal.EventType
            Case BoEventTypes.et_CLICK
                '单击事件
                Call Item_Click(FormUID, pVal, BubbleEvent)
            Case BoEventTypes.et_CHOOSE_FROM_LIST
                '选择物料
                Call Item_CHOOSE_FROM_LIST(FormUID, pVal, BubbleEvent)
            Case BoEventTypes.et_KEY_DOWN
                '键盘事件
                Call et_KEY_DOWN(FormUID, pVal, BubbleEvent)
            Case BoEventTypes.et_ITEM_PRESSED
                ' Only the after-action press is handled here, because ActionSuccess is only
                ' meaningful after the system has processed the add.
                If pVal.ItemUID = "1" And pVal.BeforeAction = False Then
                    If pVal.ActionSuccess = True Then
                        If Fm.Mode = BoFormMode.fm_ADD_MODE Then
                            Call Set_FormData(Fm)
                        End If
                    End If
                End If
        End Select
        Fm.Freeze(False)
    End Sub
#Region "单击事件"
    ''' <summary>
    ''' Before-action clicks on "1" validate the document and cancel the save through BubbleEvent.
    ''' After-action clicks drive the approval buttons, copy the document, and open the routing and
    ''' BOM-tree forms.
    ''' </summary>
    Private Sub Item_Click(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim Fm As SAPbouiCOM.Form = SboApplication.Forms.Item(FormUID)
        Dim sSQL As String

        ' Before-action checks return at the first failure, so the user sees one message per
        ' attempt, in the order written below.
        If pVal.BeforeAction = True Then
            '事件之前
            Select Case pVal.ItemUID
                Case "1"
                    '添加或更新时触发

                    If Fm.Mode = BoFormMode.fm_ADD_MODE Or Fm.Mode = BoFormMode.fm_UPDATE_MODE Then
                        ' A BOM version code is required before any other check runs.
                        If Fm.Items.Item("BOMCode").Specific.string = "" Then
                            PublicFun.Set_StatusBarMessage(SboApplication, SBOLanguage, "请维护BOM版本号!", "", BoMessageTime.bmt_Short, False)
                            BubbleEvent = False
                            Exit Sub
                        End If

                        If Fm.Items.Item("PrdCode").Specific.string = "" Then
                            PublicFun.Set_StatusBarMessage(SboApplication, SBOLanguage, "请维护产品代码!", "", BoMessageTime.bmt_Short, False)
                            BubbleEvent = False
                            Exit Sub
                        Else
                            ' Returns a row only when the product is flagged Phantom = 'Y' in
                            ' OITM. Such a product must use FType "X"; otherwise the save is
                            ' cancelled and the FType combo is clicked so the user lands on it.
                            sSQL = " select Phantom  from oitm where ItemCode = '" & SqlText(Fm.Items.Item("PrdCode").Specific.string) & "' and Phantom = 'Y'  "
                            RecordSet = PublicFun.RecordSet(sSQL, Connection, "")
                            If RecordSet.Length > 0 And Fm.Items.Item("FType").Specific.selected.value <> "X" Then
                                SboApplication.MessageBox("虚拟物料须设置为虚拟BOM!")
                                Fm.Items.Item("FType").Click(BoCellClickType.ct_Regular)
                                BubbleEvent = False
                                Exit Sub
                            End If
                        End If


                        ' Combination rule between the two combos. With FType "P" or "X", CType
                        ' may not be "Q" or "M". With FType "S", CType may not be "A". Any other
                        ' pair passes.
                        If Fm.Items.Item("FType").Specific.selected.value = "P" Or Fm.Items.Item("FType").Specific.selected.value = "X" Then
                            If Fm.Items.Item("CType").Specific.selected.value = "Q" Or Fm.Items.Item("CType").Specific.selected.value = "M" Then
                                PublicFun.Set_StatusBarMessage(SboApplication, SBOLanguage, "只有类型为配选BOM的时候，子健类型才能为单选或者多选", "", BoMessageTime.bmt_Short, False)
                                BubbleEvent = False
                                Exit Sub
                            End If
                        End If

                        If Fm.Items.Item("FType").Specific.selected.value = "S" Then
                            If Fm.Items.Item("CType").Specific.selected.value = "A" Then
                                PublicFun.Set_StatusBarMessage(SboApplication, SBOLanguage, "类型为配选BOM的时候，子健类型不能为全选！", "", BoMessageTime.bmt_Short, False)
                                BubbleEvent = False
                                Exit Sub
                            End If
                        End If

                        Dim dbSource As DBDataSource
                        Dim oMatrix As Matrix
                        ' Uniqueness check: another document, one whose DocNum differs from the
                        ' one shown, with the same BOMCode and PrdCode blocks the save. The branch
                        ' does not exit, but BubbleEvent is already False, so the save still
                        ' stops.
                        sSQL = " select u_prdcode from [@SJ_MMSBOMC] where U_BomCode = '" & SqlText(Fm.Items.Item("BOMCode").Specific.string) & "' and u_prdcode = '" & SqlText(Fm.Items.Item("PrdCode").Specific.string) & "' and DocNum <> '" & SqlText(Fm.Items.Item("DocNum").Specific.string) & "' "
                        RecordSet = PublicFun.RecordSet(sSQL, Connection, "")
                        If RecordSet.Length > 0 Then
                            PublicFun.Set_StatusBarMessage(SboApplication, SBOLanguage, "同一BOM版本号同一产品只能维护一次!", "", BoMessageTime.bmt_Short, False)
                            BubbleEvent = False
                        Else
                            dbSource = Fm.DataSources.DBDataSources.Item("@SJ_MMSBOMC1")
                            oMatrix = Fm.Items.Item("Matrix").Specific

                            ' Only when the header is unique, the matrix rows are handed to
                            ' PublicFun.Menu_Del_MatErrRow with U_ItemCode as the key column. The
                            ' matrix is then reloaded from the data source so the grid matches
                            ' what will be saved.
                            Call PublicFun.Menu_Del_MatErrRow("Matrix", "@SJ_MMSBOMC1", Fm, "U_ItemCode", "", "", "")
                            oMatrix.LoadFromDataSource()
                        End If

                    End If

            End Select
        ElseIf pVal.BeforeAction = False Then
            '事件之后
            Select Case pVal.ItemUID
                ' The four approval buttons act only on a saved, unchanged document. In add,
                ' update or find mode they show a message and do nothing.
                Case "Approve2", "APSend", "REJ", "Approve"
                    If Fm.Mode <> BoFormMode.fm_OK_MODE Then
                        SboApplication.SetStatusBarMessage("请在确定模式下执行此操作!")
                        BubbleEvent = False
                        Exit Sub
                    End If

                    If pVal.ItemUID = "Approve2" Then
                        '最终审批
                        Call LastAPPItem(Fm, "@SJ_MMSBOMC1")
                        sSQL = " select Code from OITT where Code = '" & SqlText(Fm.Items.Item("PrdCode").Specific.string) & "' "
                        RecordSet = PublicFun.RecordSet(sSQL, Connection, "")
                        If RecordSet.Length = 0 Then Exit Sub
                        Call PublicFun.App_LastAPPItem(SboApplication, Fm, "@SJ_MMSBOMC", Connection)
                        Call App_ItemStatus(False, Fm)
                        Fm.Items.Item("Cancel").Visible = True
                    ElseIf pVal.ItemUID = "Approve" Then
                        ' After each approval action the header and lines are locked again with
                        ' App_ItemStatus(False, ...), whatever state the shared helper left them
                        ' in.
                        Call PublicFun.App_ApproveItem(SboApplication, Fm, "@SJ_MMSBOMC", Connection, "")
                        Call App_ItemStatus(False, Fm)
                    ElseIf pVal.ItemUID = "APSend" Then
                        '发送
                        If PublicFun.APP_APSendItem(SboApplication, Fm, "@SJ_MMSBOMC", Connection) = True Then
                            Call App_ItemStatus(False, Fm)
                        End If
                    ElseIf pVal.ItemUID = "REJ" Then
                        '拒绝
                        Call PublicFun.APP_REJItem(SboApplication, Fm, "@SJ_MMSBOMC", Connection)
                        Call App_ItemStatus(False, Fm)
                    End If
                ' Cancel reopens an approved document. The fields are unlocked, the status goes
                ' back to "N", the approver and level are cleared, and the form is forced into
                ' update mode and saved through "1". Only after that save are the approval records
                ' for this document removed.
                Case "Cancel"
                    Dim oDBSource As DBDataSource
                    oDBSource = Fm.DataSources.DBDataSources.Item("@SJ_MMSBOMC")
                    Call App_ItemStatus(True, Fm)
                    oDBSource.SetValue("U_Status", 0, "N")
                    oDBSource.SetValue("U_APUser", 0, "")
                    oDBSource.SetValue("U_APLevel", 0, "")
                    Fm.Mode = BoFormMode.fm_UPDATE_MODE
                    Fm.Items.Item("1").Click(BoCellClickType.ct_Regular)
                    Call PublicFun.App_Approve_SetItemStatus(sSysUserName, Fm, Connection)
                    ' Every approval document raised for this BOM is found by BaseEntry = DocNum
                    ' and the fixed ObjType 'MMS_MRP100'. The rows of all three approval tables
                    ' for that AppDoc are then deleted in one batch of three DELETE statements
                    ' sent through Get_DataRow.
                    sSQL = "select  [AppDoc] from [SJ_MMSAPPS] where [BaseEntry] = '" & SqlText(Fm.Items.Item("DocNum").Specific.string) & "' and [ObjType] = 'MMS_MRP100'"
                    Dim sArr As DataRow() = PublicFun.Get_DataRow(sSQL, Connection, "")
                    If sArr.Length > 0 Then
                        For n As Integer = 0 To sArr.Length - 1 Step 1
                            sSQL = "delete [SJ_MMSAPPS] where AppDoc = '" & SqlText(sArr(n)(0)) & "' " &
                            "delete[SJ_MMSAPPSLogo]where AppDoc = '" & SqlText(sArr(n)(0)) & "' " &
                            "delete [SJ_MMSAPPS1]where AppDoc = '" & SqlText(sArr(n)(0)) & "' "
                            Call PublicFun.Get_DataRow(sSQL, Connection, "")
                        Next
                    End If

                ' Copy needs OK mode because Duplicate reads DocEntry from the loaded record
                ' before it switches the form to add mode.
                Case "Copy"
                    If Fm.Mode = BoFormMode.fm_OK_MODE Then
                        Call Duplicate(Fm)
                    Else
                        PublicFun.Set_StatusBarMessage(SboApplication, SBOLanguage, "请在确定模式下执行此操作!", "", BoMessageTime.bmt_Short, False)
                    End If

                Case "LRTCode"
                    ' The routing master form opens only when RTCode matches a Code in
                    ' @SJ_MMSROUM. Fm is rebound to the new form, so the original form is no
                    ' longer referenced after this point.
                    sSQL = " select Code from [@SJ_MMSROUM] where Code = '" & SqlText(Fm.Items.Item("RTCode").Specific.string) & "'  "
                    RecordSet = PublicFun.RecordSet(sSQL, Connection, "")
                    If RecordSet.Length > 0 Then
                        Fm = PublicFun.FormCreate_MasterUDO(SboApplication, Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.工艺设置.xml"), RecordSet(0)(0), FormCount, "RTCode", MMS_INIT.sTitleKeyName)
                        Fm.Visible = True
                    End If
                Case "BomTree"
                    Dim sItemCode As String
                    ' The product code is read before Fm is rebound to the new BOM-tree form,
                    ' because after that Fm no longer points at this form.
                    sItemCode = Trim(Fm.Items.Item("PrdCode").Specific.string)
                    Fm = PublicFun.FormCreate(SboApplication, Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.BOM树.xml"), FormCount, MMS_INIT.sTitleKeyName)
                    ' Links the two forms in both directions: this form's UID maps to the tree
                    ' form's UID in Form_ModuleHas, and the reverse in Module_FormModuleHas.
                    Form_ModuleHas.Add(pVal.FormUID, Fm.UniqueID)
                    Module_FormModuleHas.Add(Fm.UniqueID, pVal.FormUID)
                    Dim oGrid As Grid
                    oGrid = Fm.Items.Item("Grid").Specific
                    ' The stored procedure SJ_BOMlist receives the product code. Its result set is
                    ' loaded into the form's data table and bound to the grid.
                    sSQL = "EXEC SJ_BOMlist '" & SqlText(sItemCode) & "'"
                    Call Fm.DataSources.DataTables.Item("DataTable")
                    Fm.DataSources.DataTables.Item(0).ExecuteQuery(sSQL)
                    oGrid.DataTable = Fm.DataSources.DataTables.Item("DataTable")
            End Select

        End If


    End Sub
#End Region
#Region "单据审核状态"
    ''' <summary>
    ''' Enables or disables every editable header field and the line matrix together. A value of
    ''' True makes the document editable and False makes it read-only.
    ''' </summary>
    Private Sub App_ItemStatus(ByVal bBoolean As Boolean, ByVal oForm As SAPbouiCOM.Form)
        oForm.Freeze(True)
        ' Focus moves to WL_XL first, so that none of the items about to be disabled holds the
        ' focus.
        oForm.Items.Item("WL_XL").Click(BoCellClickType.ct_Regular)

        oForm.Items.Item("BOMCode").Enabled = bBoolean
        oForm.Items.Item("PrdCode").Enabled = bBoolean
        oForm.Items.Item("QTY").Enabled = bBoolean
        oForm.Items.Item("FType").Enabled = bBoolean
        oForm.Items.Item("Matrix").Enabled = bBoolean
        oForm.Items.Item("CType").Enabled = bBoolean
        oForm.Items.Item("Remark").Enabled = bBoolean
        oForm.Items.Item("SDate").Enabled = bBoolean
        oForm.Items.Item("EDate").Enabled = bBoolean
        oForm.Items.Item("ReType").Enabled = bBoolean
        oForm.Items.Item("ChkBOM").Enabled = bBoolean


        oForm.Freeze(False)


    End Sub

#End Region

    ''' <summary>
    ''' Creates the OITT product tree through the DI API, only if no tree exists yet for PrdCode.
    ''' The tree gets quantity 1 and the first component line of this document. When Add returns 0,
    ''' this user's pending (待确认) log row for the document is set to 已结算. On a nonzero RetCode the
    ''' log row stays 待确认 and the DI API error is shown. If a tree already exists, only the log row is
    ''' updated.
    ''' </summary>
    Private Sub LastAPPItem(ByVal oForm As SAPbouiCOM.Form, ByVal sTableName As String)
        Dim oProductTree As ProductTrees
        Dim RetCode As Integer
        Dim sSQL As String

        ' The OITT lookup comes first so that a tree that already exists is never re-created. In
        ' that case only the pending log row is marked settled.
        sSQL = " select Code from OITT where Code = '" & SqlText(oForm.Items.Item("PrdCode").Specific.string) & "' "
        RecordSet = PublicFun.RecordSet(sSQL, Connection, "")

        If RecordSet.Length = 0 Then
            ' PublicFun.SetCompany is called with True before a business object is requested from
            ' SboCompany, because the tree is written through the DI API and not through SQL.
            Call PublicFun.SetCompany(True, SboApplication, SboCompany)

            oProductTree = SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oProductTrees)

            ' A second existence check is made through the DI object itself, using the same
            ' PrdCode key, before any property is set.
            If oProductTree.GetByKey(oForm.Items.Item("PrdCode").Specific.string) = False Then
                oProductTree.TreeCode = oForm.Items.Item("PrdCode").Specific.string
                oProductTree.Quantity = 1


                ' Without ORDER BY, "top 1" takes whichever component line the server returns
                ' first. That single item code becomes the only line of the new tree.
                sSQL = " select top 1 U_ItemCode from [@SJ_MMSBOMC1] where DocEntry = '" & SqlText(oForm.Items.Item("DocNum").Specific.string) & "' "
                RecordSet = PublicFun.RecordSet(sSQL, Connection, "")
                If RecordSet.Length > 0 Then oProductTree.Items.ItemCode = RecordSet(0)(0)

                RetCode = oProductTree.Add()
                If RetCode = 0 Then
                    ' Only the current user's row for this form type and document is updated, and
                    ' only while its status is still 待确认. A second run therefore finds nothing
                    ' left to change.
                    sSQL = " update [SJ_MMSAPPSLOGO] set BaseStatus = N'已结算' where ObjType = '" & SqlText(oForm.TypeEx) & "' and BaseEntry =  '" & SqlText(oForm.Items.Item("DocNum").Specific.string) & "' and AppUser = N'" & SqlText(sSysUserName) & "' and BaseStatus = N'待确认' "
                    Call PublicFun.RecordSet(sSQL, Connection, "")
                Else
                    Dim iErrCode As Integer, sErrMsg As String = ""
                    ' On failure the DI error text goes to the status bar, and the log row keeps
                    ' its pending status.
                    SboCompany.GetLastError(iErrCode, sErrMsg)
                    SboApplication.SetStatusBarMessage(sErrMsg)
                End If

            End If


            ' The DI company is disconnected and released after every attempt, whether it
            ' succeeded or failed. The next approval reconnects through SetCompany.
            If SboCompany.Connected = True Then SboCompany.Disconnect()
            SboCompany = Nothing
            GC.Collect()
        Else
            sSQL = " update [SJ_MMSAPPSLOGO] set BaseStatus = N'已结算' where ObjType = '" & SqlText(oForm.TypeEx) & "' and BaseEntry =  '" & SqlText(oForm.Items.Item("DocNum").Specific.string) & "' and AppUser = N'" & SqlText(sSysUserName) & "' and BaseStatus = N'待确认' "
            Call PublicFun.RecordSet(sSQL, Connection, "")
        End If

    End Sub

    ''' <summary>
    ''' Copies only the lines of the current document into a new one. DocEntry is read before the add
    ''' menu ("1282", 添加) runs, because that switch clears the form and runs Set_FormData through
    ''' MenuEvent. Lines are fetched by the header's DocEntry, not by the DocNum shown.
    ''' Only these twelve columns are copied; price, IMethod, Father and PurType are
    ''' not.
    ''' </summary>
    Private Sub Duplicate(ByVal oForm As SAPbouiCOM.Form)
        Dim sDocNum As String
        Dim oMatrix As Matrix
        Dim sSQL As String
        Dim oLines As SAPbouiCOM.DBDataSource

        ' DocEntry is trimmed because DBDataSource.GetValue can return padded text. It must be
        ' read now, because the add menu below clears the header data source.
        sDocNum = Trim(oForm.DataSources.DBDataSources.Item("@SJ_MMSBOMC").GetValue("DocEntry", 0))


        ' Activating menu "1282" goes through MenuEvent to Menu_Add, which calls Set_FormData. The
        ' form is therefore in add mode with fresh defaults before the lines are filled.
        SboApplication.ActivateMenuItem("1282")
        oLines = oForm.DataSources.DBDataSources.Item("@SJ_MMSBOMC1")
        oMatrix = oForm.Items.Item("Matrix").Specific

        ' Both the grid and the line data source are emptied, so that the rows inserted below
        ' start at index 0.
        oMatrix.Clear()
        oLines.Clear()

        ' The isnull wrappers turn NULL text columns into empty strings before they reach
        ' SetValue. U_QTY, U_LossRate and U_LeadTime are copied as stored.
        sSQL = "SELECT  U_ItemCode, U_ItemName, U_QTY, U_LossRate,U_LeadTime,isnull(U_Unit,''), isnull(U_Warehouse,''), isnull(U_Site,''), isnull(U_BItemCode,''), isnull(U_BCardCode,''),isnull(U_CardCode,''), isnull(U_CardName,'') " &
        "FROM  [@SJ_MMSBOMC1] where DocEntry='" & SqlText(sDocNum) & "' "

        RecordSet = PublicFun.RecordSet(sSQL, Connection, "")
        If RecordSet.Length > 0 Then
            For i As Integer = 0 To RecordSet.Length - 1 Step 1
                ' InsertRecord(i) appends at the current end, so row i of the result ends up at
                ' data-source index i. For three source lines, indexes 0, 1 and 2 are filled in
                ' query order.
                oLines.InsertRecord(i)

                oLines.SetValue("U_ItemCode", i, RecordSet(i)(0))
                oLines.SetValue("U_ItemName", i, RecordSet(i)(1))
                oLines.SetValue("U_QTY", i, RecordSet(i)(2))
                oLines.SetValue("U_LossRate", i, RecordSet(i)(3))
                oLines.SetValue("U_LeadTime", i, RecordSet(i)(4))
                oLines.SetValue("U_Unit", i, RecordSet(i)(5))
                oLines.SetValue("U_Warehouse", i, RecordSet(i)(6))
                oLines.SetValue("U_Site", i, RecordSet(i)(7))
                oLines.SetValue("U_BItemCode", i, RecordSet(i)(8))
                oLines.SetValue("U_BCardCode", i, RecordSet(i)(9))
                oLines.SetValue("U_CardCode", i, RecordSet(i)(10))
                oLines.SetValue("U_CardName", i, RecordSet(i)(11))
            Next
            ' The grid is refreshed once, after all rows are written, and only when at least one
            ' line was found.
            oMatrix.LoadFromDataSource()
        End If
    End Sub

#Region "选择列表事件"
    ''' <summary>
    ''' After-action events write the chosen values into the header or the matrix. A before-action
    ''' event on the OP column narrows its list to the operations of the matching routing. The outer
    ''' Try swallows any error, and Finally always unfreezes the form, including on the early exits.
    ''' </summary>
    Private Sub Item_CHOOSE_FROM_LIST(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim Fm As SAPbouiCOM.Form = SboApplication.Forms.Item(FormUID)
        Dim sSQL As String
        Fm.Freeze(True)
        Try
            If pVal.BeforeAction = False Then
                '产品代码
                If pVal.ItemUID = "PrdCode" Then
                    Dim sItemCode As String
                    ' Column "ItemCode" of the first selected row. An empty value means nothing
                    ' usable was chosen, so the handler leaves without touching the form.
                    sItemCode = PublicFun.Get_CHOOSE_FROM_LIST_Value(Fm, pVal, "ItemCode", 0)
                    If sItemCode = "" Then
                        Fm.Freeze(False)
                        Exit Sub
                    End If

                    Dim oMatrix As Matrix
                    Dim dbSource As DBDataSource
                    oMatrix = Fm.Items.Item("Matrix").Specific

                    ' Reads the selected product's existing SAP tree: one row per ITT1 line,
                    ' ordered by ChildNum, with item master, price-list price and vendor name
                    ' joined in. Every row carries the same header quantity in the qauntity
                    ' column. With no OITT row for the product the array is empty.
                    sSQL = " select t2.code,t2.quantity,t3.itemname ,t4.price,t2.warehouse,t2.issuemthd,t1.qauntity," &
                    "isnull(t3.CardCode,'') CardCode,isnull(t5.CardName,'') CardName,t3.U_WasteRate WasteRate  ,t3.InvntryUom,isnull(t3.LeadTime,0) LeadTime,t3.PrcrmntMtd,isnull(t2.u_lossrate,0) lossrate," &
                    "  isnull(u_bitemcode,'') bitemcode,isnull(t2.u_site,'') site " &
                    " from oitt t1 left join itt1 t2 on t1.code = t2.father " &
                    " left join oitm t3 on t2.code = t3.itemcode " &
                    "left join itm1 t4 on t2.pricelist = t4.pricelist and t4.itemcode = t2.code " &
                    "left join ocrd t5 on t3.cardcode = t5.cardcode " &
                    " where  t1.code = '" & SqlText(sItemCode) & "'   order by t2.ChildNum  "
                    Dim sArr As DataRow() = PublicFun.Get_DataRow(sSQL, Connection, "")

                    Try
                        ' The write sits in its own Try so that a failure to set the edit text
                        ' does not stop the defaulting below.
                        Fm.Items.Item("PrdCode").Specific.string = PublicFun.Get_CHOOSE_FROM_LIST_Value(Fm, pVal, "ItemCode", 0)
                    Catch ex As Exception
                    End Try

                    Try
                        ' Every new product selection resets the version code to "V1".
                        Fm.Items.Item("BOMCode").Specific.string = "V1"
                    Catch ex As Exception
                    End Try


                    If Fm.Items.Item("PrdCode").Specific.string = "" Then
                        Exit Sub
                    End If


                    ' Answer 2 ("取消") keeps the existing lines. Only the product name, the header
                    ' quantity (the tree's quantity, or 1 when there is no tree) and U_Father on
                    ' every line change. For example, with three rows present, those three rows
                    ' stay and each gets the new product as U_Father. Answer 1 falls through and
                    ' rebuilds the lines.
                    If oMatrix.RowCount > 0 Then
                        If SboApplication.MessageBox("当前已有明细数据，是否要重新刷新？", 1, "确定", "取消") = 2 Then
                            dbSource = Fm.DataSources.DBDataSources.Item("@SJ_MMSBOMC")
                            dbSource.SetValue("U_PrdName", 0, PublicFun.Get_ItemName(Fm.Items.Item("PrdCode").Specific.string, Connection))
                            dbSource.SetValue("U_Qty", 0, If(sArr.Length > 0, sArr(0)(6), 1))
                            dbSource = Fm.DataSources.DBDataSources.Item("@SJ_MMSBOMC1")
                            ' The grid is flushed first, so that unsaved edits in the rows survive
                            ' the U_Father rewrite and the reload that follows.
                            oMatrix.FlushToDataSource()
                            For n As Integer = 0 To dbSource.Size - 1 Step 1
                                dbSource.SetValue("U_Father", n, Trim(Fm.Items.Item("PrdCode").Specific.string))
                            Next
                            oMatrix.LoadFromDataSource()
                            Fm.Freeze(False)
                            Exit Sub
                        End If
                    End If

                    dbSource = Fm.DataSources.DBDataSources.Item("@SJ_MMSBOMC1")
                    ' The matrix is cleared and one row is added before the loop, and each tree
                    ' line then adds one more row. Cells i + 1 are filled for i = 0 to n - 1, so a
                    ' tree with 3 lines leaves 4 rows, the last one blank.
                    oMatrix.Clear()
                    oMatrix.AddRow()
                    dbSource.Clear()


                    If sArr.Length > 0 Then
                        For i As Integer = 0 To sArr.Length - 1 Step 1
                            oMatrix.AddRow()
                            Try
                                ' ItemCode is set through the cell's edit text so that the
                                ' column's own validation runs. All other columns below bypass
                                ' validation with SetCellWithoutValidation.
                                oMatrix.Columns.Item("ItemCode").Cells.Item(i + 1).Specific.string = IIf(IsDBNull(sArr(i)("code")), "", sArr(i)("code"))
                            Catch ex As Exception
                            End Try
                            oMatrix.SetCellWithoutValidation(i + 1, "Father", Trim(Fm.Items.Item("PrdCode").Specific.string))
                            oMatrix.SetCellWithoutValidation(i + 1, "Price", IIf(IsDBNull(sArr(i)("price")), "", sArr(i)("price")))
                            oMatrix.SetCellWithoutValidation(i + 1, "QTY", IIf(IsDBNull(sArr(i)("quantity")), "", sArr(i)("quantity")))
                            oMatrix.SetCellWithoutValidation(i + 1, "Warehouse", IIf(IsDBNull(sArr(i)("warehouse")), "", sArr(i)("warehouse")))
                            oMatrix.SetCellWithoutValidation(i + 1, "IMethod", IIf(IsDBNull(sArr(i)("issuemthd")), "", sArr(i)("issuemthd")))
                            oMatrix.SetCellWithoutValidation(i + 1, "ItemName", IIf(IsDBNull(sArr(i)("itemname")), "", sArr(i)("itemname")))
                            ' The line loss rate is taken from the item master's U_WasteRate, not
                            ' from the tree line.
                            oMatrix.SetCellWithoutValidation(i + 1, "LossRate", IIf(IsDBNull(sArr(i)("WasteRate")), "", sArr(i)("WasteRate")))
                            oMatrix.SetCellWithoutValidation(i + 1, "CardCode", IIf(IsDBNull(sArr(i)("CardCode")), "", sArr(i)("CardCode")))
                            oMatrix.SetCellWithoutValidation(i + 1, "CardName", IIf(IsDBNull(sArr(i)("CardName")), "", sArr(i)("CardName")))
                            oMatrix.SetCellWithoutValidation(i + 1, "Unit", IIf(IsDBNull(sArr(i)("InvntryUom")), "", sArr(i)("InvntryUom")))
                            ' No DBNull test is needed here because the query already replaces a
                            ' null LeadTime with 0.
                            oMatrix.SetCellWithoutValidation(i + 1, "LeadTime", CInt(sArr(i)("LeadTime")))
                            oMatrix.SetCellWithoutValidation(i + 1, "PurType", IIf(IsDBNull(sArr(i)("PrcrmntMtd")), "", sArr(i)("PrcrmntMtd")))
                            oMatrix.SetCellWithoutValidation(i + 1, "BItemCode", IIf(IsDBNull(sArr(i)("bitemcode")), "", sArr(i)("bitemcode")))
                            oMatrix.SetCellWithoutValidation(i + 1, "Site", IIf(IsDBNull(sArr(i)("site")), "", sArr(i)("site")))
                        Next

                        dbSource = Fm.DataSources.DBDataSources.Item("@SJ_MMSBOMC")
                        dbSource.SetValue("U_PrdName", 0, PublicFun.Get_ItemName(Fm.Items.Item("PrdCode").Specific.string, Connection))
                        ' The header quantity comes from the first row. Since every row repeats
                        ' the same OITT header quantity, any row would give the same value.
                        dbSource.SetValue("U_Qty", 0, sArr(0)("qauntity"))

                    Else
                        dbSource = Fm.DataSources.DBDataSources.Item("@SJ_MMSBOMC")
                        dbSource.SetValue("U_PrdName", 0, PublicFun.Get_ItemName(Fm.Items.Item("PrdCode").Specific.string, Connection))
                        ' The product has no SAP tree, so the header quantity defaults to 1 and
                        ' the matrix keeps only its single blank row.
                        dbSource.SetValue("U_Qty", 0, 1)
                    End If

                ElseIf pVal.ItemUID = "Matrix" Then
                    If pVal.ColUID = "ItemCode" Then
                        Dim oMatrix As Matrix
                        oMatrix = Fm.Items.Item("Matrix").Specific
                        Try
                            ' Row indexes in the matrix start at 1 and indexes in the data source
                            ' start at 0. Further down, pVal.Row - 1 turns matrix row 2 into
                            ' record 1.
                            oMatrix.Columns.Item("ItemCode").Cells.Item(pVal.Row).Specific.string = PublicFun.Get_CHOOSE_FROM_LIST_Value(Fm, pVal, "ItemCode", 0)
                        Catch ex As Exception

                        End Try

                        If oMatrix.Columns.Item("ItemCode").Cells.Item(pVal.Row).Specific.string <> "" Then
                            Dim dbSource As DBDataSource
                            dbSource = Fm.DataSources.DBDataSources.Item("@SJ_MMSBOMC1")
                            ' The grid is flushed before the data source is edited, so that edits
                            ' in other rows are not lost when LoadFromDataSource redraws the grid.
                            oMatrix.FlushToDataSource()

                            sSQL = " select isnull(itemname,''),isnull(invntryuom,'') from oitm where itemcode = '" & SqlText(Trim(oMatrix.Columns.Item("ItemCode").Cells.Item(pVal.Row).Specific.string)) & "' "
                            Dim sArr As DataRow() = PublicFun.Get_DataRow(sSQL, Connection, "")

                            dbSource.SetValue("U_ItemName", pVal.Row - 1, sArr(0)(0))
                            dbSource.SetValue("U_Unit", pVal.Row - 1, sArr(0)(1))


                            ' The line defaults come from the item master: quantity 1, price 0,
                            ' default warehouse, issue method, waste rate as loss rate, vendor,
                            ' lead time, procurement method and U_DelPrint. U_Unit from the first
                            ' query is then overwritten with the same column from this one.
                            sSQL = " select t1.ItemCode,1,t1.ItemName,0,isnull(t1.DfltWH,''),t1.IssueMthd,isnull(t1.InvntryUom,''), " &
                            "isnull(t1.CardCode,''), isnull(t2.CardName,''),isnull(t1.U_WasteRate,0),t1.LeadTime,t1.PrcrmntMtd,isnull(t1.U_DelPrint,'') " &
                             " from OITM t1 left join OCRD t2 on t1.CardCode = t2.CardCode where t1.ItemCode = '" & SqlText(Trim(oMatrix.Columns.Item("ItemCode").Cells.Item(pVal.Row).Specific.string)) & "' "
                            sArr = PublicFun.Get_DataRow(sSQL, Connection, "")
                            dbSource.SetValue("U_Price", pVal.Row - 1, sArr(0)(3))
                            dbSource.SetValue("U_Qty", pVal.Row - 1, sArr(0)(1))
                            dbSource.SetValue("U_Unit", pVal.Row - 1, sArr(0)(6))
                            dbSource.SetValue("U_Warehouse", pVal.Row - 1, sArr(0)(4))
                            dbSource.SetValue("U_IMethod", pVal.Row - 1, sArr(0)(5))
                            dbSource.SetValue("U_LossRate", pVal.Row - 1, sArr(0)(9))
                            dbSource.SetValue("U_CardCode", pVal.Row - 1, sArr(0)(7))
                            dbSource.SetValue("U_CardName", pVal.Row - 1, sArr(0)(8))
                            dbSource.SetValue("U_LeadTime", pVal.Row - 1, IIf(IsDBNull(sArr(0)(10)), 0, sArr(0)(10)))
                            dbSource.SetValue("U_PurType", pVal.Row - 1, sArr(0)(11))
                            dbSource.SetValue("U_DelPrint", pVal.Row - 1, sArr(0)(12))
                            ' U_Father always follows the header PrdCode current at the moment of
                            ' the pick.
                            dbSource.SetValue("U_Father", pVal.Row - 1, Fm.Items.Item("PrdCode").Specific.string)

                            oMatrix.LoadFromDataSource()

                        End If

                    ElseIf pVal.ColUID = "Warehouse" Then
                        Dim oMatrix As Matrix
                        oMatrix = Fm.Items.Item("Matrix").Specific
                        Try
                            oMatrix.Columns.Item("Warehouse").Cells.Item(pVal.Row).Specific.string = PublicFun.Get_CHOOSE_FROM_LIST_Value(Fm, pVal, "WhsCode", 0)
                        Catch ex As Exception

                        End Try
                    ElseIf pVal.ColUID = "CardCode" Then
                        Dim oMatrix As Matrix
                        oMatrix = Fm.Items.Item("Matrix").Specific
                        Try
                            oMatrix.Columns.Item("CardCode").Cells.Item(pVal.Row).Specific.string = PublicFun.Get_CHOOSE_FROM_LIST_Value(Fm, pVal, "CardCode", 0)
                        Catch ex As Exception
                        End Try
                        Try
                            oMatrix.Columns.Item("CardName").Cells.Item(pVal.Row).Specific.string = PublicFun.Get_CHOOSE_FROM_LIST_Value(Fm, pVal, "CardName", 0)
                        Catch ex As Exception
                        End Try
                    ElseIf pVal.ColUID = "BCardCode" Then
                        Dim oMatrix As Matrix
                        oMatrix = Fm.Items.Item("Matrix").Specific
                        Try
                            oMatrix.Columns.Item("BCardCode").Cells.Item(pVal.Row).Specific.string = PublicFun.Get_CHOOSE_FROM_LIST_Value(Fm, pVal, "CardCode", 0)
                        Catch ex As Exception
                        End Try
                    ElseIf pVal.ColUID = "BSItemCode" Then
                        Dim oMatrix As Matrix
                        Dim sNewItemCode As String = ""
                        oMatrix = Fm.Items.Item("Matrix").Specific
                        ' The chosen items are split by U_IsMRP. When the line's own item has
                        ' U_IsMRP = 'B', only chosen items that are also 'B' are kept. When the
                        ' line's item is not 'B', only chosen items that are not 'B' are kept.
                        Dim oDataTable As SAPbouiCOM.DataTable = CObj(pVal).SelectedObjects
                        For i As Integer = 0 To oDataTable.Rows.Count - 1 Step 1
                            Try
                                sSQL = " select ItemCode from OITM where ItemCode = '" & SqlText(oMatrix.Columns.Item("ItemCode").Cells.Item(pVal.Row).Specific.string) & "' and isnull(U_IsMRP,'') = 'B' "
                                RecordSet = PublicFun.RecordSet(sSQL, Connection, "")
                                If RecordSet.Length > 0 Then
                                    sSQL = " select ItemCode from OITM where ItemCode = '" & SqlText(PublicFun.Get_CHOOSE_FROM_LIST_Value(Fm, pVal, "ItemCode", i)) & "' and isnull(U_IsMRP,'') = 'B' "
                                    RecordSet = PublicFun.RecordSet(sSQL, Connection, "")
                                    If RecordSet.Length > 0 Then
                                        ' A comma is added after each kept item except when it
                                        ' comes from the last selected row. Keeping A and B from a
                                        ' two-row selection gives "A,B". If the last selected row
                                        ' is not kept, the text ends with a comma, as in "A,".
                                        If i <> oDataTable.Rows.Count - 1 Then
                                            sNewItemCode = sNewItemCode + PublicFun.Get_CHOOSE_FROM_LIST_Value(Fm, pVal, "ItemCode", i) + ","
                                        ElseIf i = oDataTable.Rows.Count - 1 Then
                                            sNewItemCode = sNewItemCode + PublicFun.Get_CHOOSE_FROM_LIST_Value(Fm, pVal, "ItemCode", i)
                                        End If
                                    End If
                                ElseIf RecordSet.Length = 0 Then
                                    sSQL = " select ItemCode from OITM where ItemCode = '" & SqlText(PublicFun.Get_CHOOSE_FROM_LIST_Value(Fm, pVal, "ItemCode", i)) & "' and isnull(U_IsMRP,'') = 'B' "
                                    RecordSet = PublicFun.RecordSet(sSQL, Connection, "")
                                    If RecordSet.Length = 0 Then
                                        If i <> oDataTable.Rows.Count - 1 Then
                                            sNewItemCode = sNewItemCode + PublicFun.Get_CHOOSE_FROM_LIST_Value(Fm, pVal, "ItemCode", i) + ","
                                        ElseIf i = oDataTable.Rows.Count - 1 Then
                                            sNewItemCode = sNewItemCode + PublicFun.Get_CHOOSE_FROM_LIST_Value(Fm, pVal, "ItemCode", i)
                                        End If

                                    End If
                                End If

                            Catch ex As Exception
                            End Try
                        Next

                        ' An empty BItemCode cell takes the new list. Otherwise answer 1 ("保留")
                        ' appends the list after a comma and any other answer replaces the cell.
                        If oMatrix.Columns.Item("BItemCode").Cells.Item(pVal.Row).Specific.string = "" Then
                            oMatrix.Columns.Item("BItemCode").Cells.Item(pVal.Row).Specific.string = sNewItemCode
                        Else
                            If SboApplication.MessageBox("当前替代料已存在物料数据,是否保留原有数据?", 1, "保留", "删除", "") = 1 Then
                                oMatrix.Columns.Item("BItemCode").Cells.Item(pVal.Row).Specific.string = oMatrix.Columns.Item("BItemCode").Cells.Item(pVal.Row).Specific.string + "," + sNewItemCode
                            Else
                                oMatrix.Columns.Item("BItemCode").Cells.Item(pVal.Row).Specific.string = sNewItemCode
                            End If
                        End If


                    ElseIf pVal.ColUID = "BCardCode" Then
                        Dim oMatrix As Matrix
                        oMatrix = Fm.Items.Item("Matrix").Specific

                        Try
                            oMatrix.Columns.Item("BCardCode").Cells.Item(pVal.Row).Specific.string = PublicFun.Get_CHOOSE_FROM_LIST_Value(Fm, pVal, "CardCode", 0)
                        Catch ex As Exception

                        End Try

                    ElseIf pVal.ColUID = "OP" Then
                        Dim oMatrix As Matrix
                        oMatrix = Fm.Items.Item("Matrix").Specific

                        Try
                            oMatrix.Columns.Item("OP").Cells.Item(pVal.Row).Specific.string = PublicFun.Get_CHOOSE_FROM_LIST_Value(Fm, pVal, "Code", 0)
                        Catch ex As Exception

                        End Try

                        Try
                            oMatrix.Columns.Item("OPName").Cells.Item(pVal.Row).Specific.string = PublicFun.Get_CHOOSE_FROM_LIST_Value(Fm, pVal, "Name", 0)
                        Catch ex As Exception

                        End Try
                    End If
                ElseIf pVal.ItemUID = "RTCode" Then
                    Try
                        Fm.Items.Item("RTCode").Specific.string = PublicFun.Get_CHOOSE_FROM_LIST_Value(Fm, pVal, "Code", 0)
                    Catch ex As Exception
                    End Try
                End If

            Else
                '事件发生之前
                If pVal.ItemUID = "Matrix" Then
                    ' Builds CFL_8 conditions from the routing whose U_ItemCode and U_BOMVer
                    ' match the header. PrdCode and BOMCode decide which operations can be chosen.
                    If pVal.ColUID = "OP" Then

                        Dim pCFL As ChooseFromList
                        pCFL = Fm.ChooseFromLists.Item("CFL_8")

                        Dim oCon As SAPbouiCOM.Condition = Nothing

                        Dim oCons As SAPbouiCOM.Conditions
                        oCons = pCFL.GetConditions()
                        ' Collects the operation codes of the routing whose item and BOM version
                        ' match the header. When that routing is missing, no conditions are added
                        ' and the list keeps whatever conditions it already had.
                        sSQL = " select T1.U_OPCode  " & vbLf &
" from [@SJ_MMSROUM]  T0 LEFT JOIN [@SJ_MMSROUT] T1 ON T0.Code = T1.Code  " & vbLf &
" where  T0.U_ItemCode = '" & SqlText(Fm.Items.Item("PrdCode").Specific.string) & "' And  T0.U_BOMVer = '" & SqlText(Fm.Items.Item("BOMCode").Specific.string) & "' "
                        Dim MArr As DataRow() = PublicFun.Get_DataRow(sSQL, Connection, "")
                        If MArr.Length > 0 Then
                            For i As Integer = 0 To MArr.Length - 1
                                ' Each code becomes a Code = value condition joined with OR to the
                                ' next one. After the loop the last condition's relationship is
                                ' reset to none, which closes the chain. Three codes give Code=a
                                ' OR Code=b OR Code=c.
                                oCon = oCons.Add()
                                oCon.Alias = "Code"
                                oCon.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL
                                oCon.CondVal = MArr(i)(0)
                                oCon.Relationship = SAPbouiCOM.BoConditionRelationship.cr_OR
                            Next
                            oCon.Relationship = SAPbouiCOM.BoConditionRelationship.cr_NONE
                        End If
                        pCFL = Fm.ChooseFromLists.Item("CFL_8")
                        ' The conditions take effect only once they are written back with
                        ' SetConditions before the list opens.
                        pCFL.SetConditions(oCons)
                    End If


                End If

            End If

        Catch ex As Exception

        Finally
            Fm.Freeze(False)
        End Try

    End Sub
#End Region

#Region "按键事件"
    ''' <summary>
    ''' On Tab (character 9) in an empty Father, PrdCode, matrix ItemCode or matrix Warehouse field,
    ''' the handler activates menu "7425" and cancels the key. When the field has a value, Tab
    ''' proceeds normally.
    ''' </summary>
    Private Sub et_KEY_DOWN(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim Fm As SAPbouiCOM.Form = SboApplication.Forms.Item(FormUID)
        If pVal.BeforeAction = True Then
            Select Case pVal.CharPressed
                Case 9
                    If pVal.ItemUID = "Father" Then
                        If Fm.Items.Item(pVal.ItemUID).Specific.string = "" Then
                            SboApplication.ActivateMenuItem("7425")
                            BubbleEvent = False
                        End If

                    ElseIf pVal.ItemUID = "PrdCode" Then
                        If Fm.Items.Item(pVal.ItemUID).Specific.string = "" Then
                            SboApplication.ActivateMenuItem("7425")
                            BubbleEvent = False
                        End If
                    ElseIf pVal.ItemUID = "Matrix" Then
                        If pVal.ColUID = "ItemCode" Then
                            Dim oMatrix As Matrix
                            oMatrix = Fm.Items.Item("Matrix").Specific
                            If oMatrix.Columns.Item("ItemCode").Cells.Item(pVal.Row).Specific.string = "" Then
                                '打开选择物料代码列表
                                SboApplication.ActivateMenuItem("7425")
                                BubbleEvent = False
                            Else
                            End If
                        ElseIf pVal.ColUID = "Warehouse" Then
                            Dim oMatrix As Matrix
                            oMatrix = Fm.Items.Item("Matrix").Specific
                            If oMatrix.Columns.Item("Warehouse").Cells.Item(pVal.Row).Specific.string = "" Then
                                '打开选择仓库代码列表
                                SboApplication.ActivateMenuItem("7425")
                                BubbleEvent = False
                            Else
                            End If
                        Else
                        End If


                    Else
                    End If

                Case Else

            End Select
        Else
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Whether the document is editable is decided by PublicFun.App_Approve_SetItemStatus for the
    ''' current user: True unlocks the fields and False locks them. The bBoolean argument does not
    ''' change that outcome.
    ''' </summary>
    Private Sub SetItemStatus(ByVal bBoolean As Boolean, ByVal oForm As SAPbouiCOM.Form)
        oForm.Freeze(True)
        oForm.Items.Item("WL_XL").Click(BoCellClickType.ct_Regular)

        If PublicFun.App_Approve_SetItemStatus(sSysUserName, oForm, Connection) Then
            Call App_ItemStatus(True, oForm)
        Else
            Call App_ItemStatus(False, oForm)
        End If
        oForm.Freeze(False)
    End Sub

    Public Sub FormDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean)
        Dim Fm As SAPbouiCOM.Form = SboApplication.Forms.Item(BusinessObjectInfo.FormUID)

        ' Runs after a record is loaded, so that the button visibility and editability match that
        ' record's approval status and creator.
        If BusinessObjectInfo.BeforeAction = False And BusinessObjectInfo.EventType = SAPbouiCOM.BoEventTypes.et_FORM_DATA_LOAD Then
            Try
                ' Statuses "N" and "R" are open for editing. The query looks for an active
                ' approval template for this form type that lists the document's creator as an
                ' approver code.
                If Fm.Items.Item("Status").Specific.selected.value = "N" Or Fm.Items.Item("Status").Specific.selected.value = "R" Then
                    Dim sApp As String
                    sApp = " select t1.DocEntry from " & vbLf &
" [@SJ_MMSappr] t1 left join [@SJ_MMSappr2] t2 on t1.docentry = t2.docentry " & vbLf &
" where isnull(t1.u_active,'') = 'Y' and   t1.u_formtype = '" & SqlText(Fm.TypeEx) & "' and t2.U_AUcode = N'" & SqlText(Fm.Items.Item("User").Specific.string) & "' "

                    RecordSet = PublicFun.RecordSet(sApp, Connection, "")
                    ' When such a template exists, the shared approval helper decides. Without
                    ' one, the creator can edit the document and sees Approve2 for direct final
                    ' approval, while anyone else sees the document locked with no approval
                    ' buttons.
                    If RecordSet.Length > 0 Then
                        SetItemStatus(False, Fm)
                    Else
                        If Fm.Items.Item("User").Specific.string = sSysUserName Then
                            Fm.Items.Item("Approve2").Visible = True
                            Fm.Items.Item("Cancel").Visible = False
                            Call App_ItemStatus(True, Fm)

                        Else
                            Call App_ItemStatus(False, Fm)
                            Fm.Items.Item("Cancel").Visible = False
                            Fm.Items.Item("Approve2").Visible = False
                        End If
                    End If
                Else
                    ' Any other status goes through the shared approval helper as well.
                    SetItemStatus(False, Fm)
                End If
            Catch ex As Exception

            End Try
        End If

    End Sub

    ''' <summary>
    ''' Before-action only: builds the form from the embedded XML resource with the extra line
    ''' fields and shows it. Superusers, and other users whose "MRP_BOMV" right is "F", get every
    ''' mode and an add form with defaults. Everyone else gets the form in OK mode, limited to view
    ''' and find.
    ''' </summary>
    Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, ByVal docFormXml As String, ByVal bModule As Boolean)
        Dim Fm As SAPbouiCOM.Form        '单头
        Dim cXMLDoc As XmlDocument = New XmlDocument()

        If pVal.BeforeAction = True Then

            Fm = PublicFun.FormCreate_AddFields(SboApplication, Assembly.GetExecutingAssembly.GetManifestResourceStream(docFormXml), FormCount, Connection, "@SJ_MMSBOMC1", MMS_INIT.sTitleKeyName)
            If Not PublicFun.Check_IsSuperUser(SboApplication.Company.UserName, Connection) Then
                If PublicFun.Get_FormRight("MRP_BOMV", SboApplication.Company.UserName, Connection) = "F" Then
                    Fm.SupportedModes = BoAutoFormMode.afm_All
                    Call Set_FormData(Fm)
                Else
                    Fm.Mode = BoFormMode.fm_OK_MODE
                    Fm.SupportedModes = BoAutoFormMode.afm_View
                    Fm.SupportedModes += BoAutoFormMode.afm_Find
                End If
            Else
                Call Set_FormData(Fm)
            End If
            Fm.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' Puts the form into add mode and writes the defaults: the current user into "User" and the
    ''' value 0 into "Date", both through Set_ItemValue with WL_XL as the focus item. It re-enables
    ''' the six fields needed for a new BOM and hides all approval buttons. Remark, SDate, EDate,
    ''' ReType and ChkBOM keep their current enabled state.
    ''' </summary>
    Private Sub Set_FormData(ByVal oForm As SAPbouiCOM.Form)
        Dim oMatrix As SAPbouiCOM.Matrix


        oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE

        oForm.Freeze(True)
        PublicFun.Set_ItemValue("User", oForm, SboApplication.Company.UserName, "WL_XL")

        PublicFun.Set_ItemValue("Date", oForm, 0, "WL_XL")


        oMatrix = oForm.Items.Item("Matrix").Specific
        oMatrix.AutoResizeColumns()
        oForm.Freeze(False)


        ' Focus moves to WL_XL before the items below change their enabled state.
        oForm.Items.Item("WL_XL").Click(BoCellClickType.ct_Regular)

        oForm.Items.Item("BOMCode").Enabled = True
        oForm.Items.Item("PrdCode").Enabled = True
        oForm.Items.Item("QTY").Enabled = True
        oForm.Items.Item("FType").Enabled = True
        oForm.Items.Item("Matrix").Enabled = True
        oForm.Items.Item("CType").Enabled = True


        oForm.Items.Item("Approve").Visible = False
        oForm.Items.Item("Approve2").Visible = False
        oForm.Items.Item("Cancel").Visible = False
        oForm.Items.Item("APSend").Visible = False
        oForm.Items.Item("REJ").Visible = False

    End Sub

    ''' <summary>
    ''' The menus "1292" and "1293", which MenuEvent routes to adding and deleting matrix rows, are
    ''' enabled only while the document status is "N". Each menu is changed only when its state
    ''' actually differs.
    ''' </summary>
    Public Sub RightClickEvent(ByRef eventInfo As SAPbouiCOM.ContextMenuInfo, ByRef BubbleEvent As Boolean)
        Dim Fm As SAPbouiCOM.Form
        Fm = SboApplication.Forms.Item(eventInfo.FormUID)

        If Fm.Items.Item("Status").Specific.selected.value = "N" Then
            If SboApplication.Menus.Item("1292").Enabled = False Then
                SboApplication.Menus.Item("1292").Enabled = True
            End If
            If SboApplication.Menus.Item("1293").Enabled = False Then
                SboApplication.Menus.Item("1293").Enabled = True
            End If
        Else
            If SboApplication.Menus.Item("1292").Enabled = True Then
                SboApplication.Menus.Item("1292").Enabled = False
            End If
            If SboApplication.Menus.Item("1293").Enabled = True Then
                SboApplication.Menus.Item("1293").Enabled = False
            End If
        End If

    End Sub

    ''' <summary>
    ''' Acts on the active form, not on pVal's form, so it assumes this form is the one in front.
    ''' Menus "1288" to "1291" are grouped as record navigation.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Dim Fm As SAPbouiCOM.Form
        Fm = SboApplication.Forms.ActiveForm

        Fm.Freeze(True)
        If pVal.MenuUID = "1282" Then
            '添加
            Call Menu_Add(pVal)

        ElseIf pVal.MenuUID = "1281" Then
            '查找
            Call Menu_Find(pVal)
        ElseIf pVal.MenuUID = "1292" Then
            Call Menu_AddRow(pVal)
        ElseIf pVal.MenuUID = "1293" Then
            Call Menu_DelRow(pVal, BubbleEvent)
        ElseIf pVal.MenuUID = "1290" Or pVal.MenuUID = "1288" Or pVal.MenuUID = "1289" Or pVal.MenuUID = "1291" Then
            '记录导航
            Call Menu_Navigate(pVal)
        End If
        Fm.Freeze(False)
    End Sub

    ''' <summary>
    ''' Navigating to a record makes both add and find available again.
    ''' </summary>
    Private Sub Menu_Navigate(ByRef pVal As SAPbouiCOM.MenuEvent)
        Dim oForm As SAPbouiCOM.Form
        oForm = SboApplication.Forms.ActiveForm
        oForm.EnableMenu("1282", True) '添加
        oForm.EnableMenu("1281", True) '查找

    End Sub

    Private Sub Menu_Find(ByRef pVal As SAPbouiCOM.MenuEvent)
        Dim Fm As SAPbouiCOM.Form
        ' After find mode is entered, Find is disabled so it cannot be chosen again, and Add is
        ' enabled.
        If pVal.BeforeAction = False Then
            Fm = SboApplication.Forms.ActiveForm
            Fm.EnableMenu("1282", True) '添加
            Fm.EnableMenu("1281", False) '查找
        End If

    End Sub

    Private Sub Menu_Add(ByRef pVal As SAPbouiCOM.MenuEvent)
        Dim Fm As SAPbouiCOM.Form

        ' After the system clears the form for a new record, Add is disabled, Find is enabled and
        ' Set_FormData applies the defaults. Duplicate depends on this path.
        If pVal.BeforeAction = False Then
            Fm = SboApplication.Forms.ActiveForm
            Fm.EnableMenu("1282", False) '添加
            Fm.EnableMenu("1281", True) '查找
            Call Set_FormData(Fm)

        End If
    End Sub

    Private Sub Menu_AddRow(ByRef pVal As SAPbouiCOM.MenuEvent)
        Dim Fm As SAPbouiCOM.Form
        If pVal.BeforeAction = False Then
            Fm = SboApplication.Forms.ActiveForm
            ' The row is added through the shared helper for "@SJ_MMSBOMC1", with ItemCode as the
            ' key column.
            Call PublicFun.Menu_Add_MatrixRow("@SJ_MMSBOMC1", "Matrix", Fm, "ItemCode", "")
        End If
    End Sub

    Private Sub Menu_DelRow(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Dim Fm As SAPbouiCOM.Form
        Fm = SboApplication.Forms.ActiveForm
        ' Outside add mode, after the row is deleted, pressing "1" commits the change at once.
        If pVal.BeforeAction = False Then
            If Fm.Mode <> BoFormMode.fm_ADD_MODE Then Fm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
        ElseIf pVal.BeforeAction = True Then
            ' Before the row is deleted the user must confirm. Outside add mode the form is
            ' switched to update mode so that the deletion can be saved. A "No" answer cancels the
            ' menu action.
            If PublicFun.Set_MsgBox(SboApplication, SBOLanguage, "确认要删除该行?", "Do you want to delete this record?", "是", "否", "Yes", "No") = True Then
                If Fm.Mode <> BoFormMode.fm_ADD_MODE Then
                    Fm.Mode = BoFormMode.fm_UPDATE_MODE
                End If
            Else
                BubbleEvent = False

            End If
        End If

    End Sub

    ''' <summary>
    ''' Converts any value, including Nothing, to text and doubles each single quote, so the result
    ''' can sit inside a quoted SQL literal. O'Brien becomes O''Brien. Every SQL string in this
    ''' class builds its literals through this function.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As Object) As String
        Return Convert.ToString(value).Replace("'", "''")
    End Function

End Class
End Namespace
