' Splits production orders listed on a document form into numbered batch rows in the @SJ_LHWO2
' table. MenuEvent_FormCreate builds the form and applies user rights, and Set_FormData fills
' defaults each time a blank document is started. FormDataEvent locks or unlocks controls from the
' header's U_Status after each load. In ItemEvent, Copy opens a linked selection form, while App
' (OK mode only) writes batch rows with direct SQL, flags the orders in OWOR, sets the status to
' 'R' and locks the form. Cancelling through MenuEvent and Menu_Cancel sets the status to 'C' and
' clears the OWOR flag again.
Imports System.Reflection
Imports System.Data.SqlClient

Namespace MMS
Public Class SJ_LHWO
    Inherits BaseForm
    ''' <summary>
    ''' Reacts to form data events after they complete: in add mode it reapplies defaults; in OK
    ''' mode it sets which controls can be edited from the header's U_Status.
    ''' </summary>
    Public Sub FormDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo,
                           ByRef BubbleEvent As Boolean)
        ' Before-action events pass through untouched, so the loaded header values are already
        ' present when U_Status is read below.
        If BusinessObjectInfo.BeforeAction = False Then
            Dim oForm = SboApplication.Forms.Item(BusinessObjectInfo.FormUID)
            Dim oMat As SAPbouiCOM.Matrix = oForm.Items.Item("Mat1").Specific
            Dim oDbdsHead As SAPbouiCOM.DBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_LHWO")
            Try
                oForm.Freeze(True)
                ' Moves focus to WL_XL first, so none of the items enabled or disabled below is
                ' the focused one.
                oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                If oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                    Set_FormData(oForm)
                ElseIf oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                    ' A saved document has just been shown, so menus 1282 and 1281 are both
                    ' offered again.
                    oForm.EnableMenu("1282", True)
                    oForm.EnableMenu("1281", True)
                    ' Only 'P' reopens App, Copy, DocDate and Mat1 for editing.
                    If Trim(oDbdsHead.GetValue("U_Status", 0)) = "P" Then
                        oForm.Items.Item("App").Visible = True
                        oForm.Items.Item("Copy").Enabled = True
                        oForm.Items.Item("DocDate").Enabled = True
                        oForm.Items.Item("Mat1").Enabled = True
                    ElseIf Trim(oDbdsHead.GetValue("U_Status", 0)) = "R" Then
                        ' 'R' and every other value, including 'C' and blank, give the same
                        ' result: App hidden and the matrix, Copy and DocDate locked.
                        oForm.Items.Item("App").Visible = False
                        oForm.Items.Item("Mat1").Enabled = False
                        oForm.Items.Item("Copy").Enabled = False
                        oForm.Items.Item("DocDate").Enabled = False
                        oForm.Items.Item("Mat1").Enabled = False
                    Else
                        oForm.Items.Item("App").Visible = False
                        oForm.Items.Item("Mat1").Enabled = False
                        oForm.Items.Item("Copy").Enabled = False
                        oForm.Items.Item("DocDate").Enabled = False
                        oForm.Items.Item("Mat1").Enabled = False
                    End If

                End If
            Catch ex As Exception
            Finally
                ' Runs even when the empty Catch has discarded an exception, so the form is never
                ' left frozen by this handler.
                oForm.Freeze(False)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Handles saving, pane tabs, the Copy selection form and the App split run; ITEM_PRESSED
    ''' resets the form after a successful add.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.Item(FormUID)
        ' Form_ModuleHas maps this form's UID to an open selection form; while that entry exists,
        ' the event is blocked and the selection form is brought to the front.
        If Form_ModuleHas.ContainsKey(pVal.FormUID) Then
            BubbleEvent = False
            SboApplication.Forms.Item(Form_ModuleHas(pVal.FormUID).ToString).Select()
        End If

        Select Case pVal.EventType
            Case SAPbouiCOM.BoEventTypes.et_CLICK
                If pVal.BeforeAction = True Then
                    ' Before a save in add mode, both matrices go through Menu_Del_MatErrRow, each
                    ' with its table and key column (U_ItemCode for Mat1, U_WODoc for Mat2).
                    If pVal.ItemUID = "1" And oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                        PublicClass.PublicFun.Menu_Del_MatErrRow("Mat1", "@SJ_LHWO1", oForm, "U_ItemCode")
                        PublicClass.PublicFun.Menu_Del_MatErrRow("Mat2", "@SJ_LHWO2", oForm, "U_WODoc")

                        Dim oMat As SAPbouiCOM.Matrix = oForm.Items.Item("Mat1").Specific
                        ' Counted after the cleanup above, so a matrix holding only discarded rows
                        ' also blocks the save.
                        If oMat.VisualRowCount = 0 Then
                            SboApplication.SetStatusBarMessage("不允许添加空数据!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        End If
                    ElseIf pVal.ItemUID = "1" And oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE Then
                        ' Updates get the same cleanup but no empty-matrix check.
                        PublicClass.PublicFun.Menu_Del_MatErrRow("Mat1", "@SJ_LHWO1", oForm, "U_ItemCode")
                        PublicClass.PublicFun.Menu_Del_MatErrRow("Mat2", "@SJ_LHWO2", oForm, "U_WODoc")
                    End If
                End If

                ' Tabs F1 and F2 switch the pane level; Set_FormData clicks F1 so new documents
                ' start on pane 1.
                If pVal.BeforeAction = False And pVal.ItemUID = "F1" Then
                    oForm.PaneLevel = 1
                ElseIf pVal.BeforeAction = False And pVal.ItemUID = "F2" Then
                    oForm.PaneLevel = 2
                ElseIf pVal.BeforeAction = False And pVal.ItemUID = "Copy" Then
                    ' The selection form only feeds a document that is still being entered.
                    If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                        SboApplication.SetStatusBarMessage("请在添加模式下执行此操作！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        BubbleEvent = False
                        Exit Sub
                    End If

                    ' From here on oForm is the newly created selection form, not the document
                    ' form.
                    oForm = PublicClass.PublicFun.FormCreate(SboApplication, Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.生产订单排单_选择.xml"), FormCount)
                    ' Links are stored both ways, parent to child and child to parent; the first
                    ' mapping is what makes the block above apply to the document form.
                    Form_ModuleHas.Add(pVal.FormUID, oForm.UniqueID)
                    Module_FormModuleHas.Add(oForm.UniqueID, pVal.FormUID)
                    SboApplication.SetStatusBarMessage("正在加载数据，请稍后...！", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                    ' Clicking DataLoad on the new form fills it before it is made visible.
                    oForm.Items.Item("DataLoad").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                    oForm.Visible = True
                    SboApplication.SetStatusBarMessage("数据加载完成！", SAPbouiCOM.BoMessageTime.bmt_Short, False)

                ElseIf pVal.BeforeAction = False And pVal.ItemUID = "App" Then
                    ' Splitting works on a saved, unchanged document, so the DocEntry shown
                    ' matches the database rows used below.
                    If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                        SboApplication.SetStatusBarMessage("请在确定模式下执行此操作！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        BubbleEvent = False
                        Exit Sub
                    End If
                    Dim oDbdsHead As SAPbouiCOM.DBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_LHWO")
                    ' Finds any line of this document whose production order already has U_IsCF =
                    ' 'Y'; the first hit is named in the rejection message.
                    Dim sqlstr As String = "SELECT top 1 t1.U_WODoc,t1.U_ItemCode,Isnull(t1.U_YPQty,0) U_YPQty " & vbLf &
                                            "FROM OWOR t0 inner join [@SJ_LHWO1] t1 on t0.DocEntry = t1.U_WODoc " & vbLf &
                                            "WHERE t1.DocEntry = " & SqlText(Trim(oForm.Items.Item("DocEntry").Specific.String)) & " and  isnull(t0.U_IsCF,'') = 'Y'  "
                    Dim dtValue As System.Data.DataRow() = PublicClass.PublicFun.Get_DataRow(sqlstr, GlobalObject.Connection)
                    If dtValue.Length > 0 Then
                        SboApplication.SetStatusBarMessage("订单编号 - [" & Trim(dtValue(0)(0)) & "] 中已经拆分订单，请检查数据！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        BubbleEvent = False
                        Exit Sub
                    End If
                    Dim Cyear As String = ""
                    Dim YearDate As String = ""
                    Dim oMat As SAPbouiCOM.Matrix = oForm.Items.Item("Mat1").Specific
                    Try
                        SboApplication.SetStatusBarMessage("开始拆分订单，请耐心等待... ...！", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        ' Matrix rows are 1-based; cf holds the number of batch rows written for
                        ' the current row and stays 0 when the row has no order.
                        For i As Integer = 1 To oMat.VisualRowCount
                            Dim cf As Integer = 0
                            If Trim(oMat.Columns.Item("WODoc").Cells.Item(i).Specific.String) = "" Then
                            Else
                                SboApplication.SetStatusBarMessage("正在拆分订单 - [" & i.ToString & "/" & oMat.VisualRowCount.ToString & "]！", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                ' PDay is the quantity still to allocate; CInt rounds halves to
                                ' even, so "12.5" becomes 12.
                                Dim PDay As Integer = CInt(CDbl(oMat.Columns.Item("PDay").Cells.Item(i).Specific.String))
                                ' The For bound is evaluated once, so setting cvalue = j later
                                ' does not shorten the loop; it only marks the final batch for the
                                ' check below. At most 1001 batches are written per row.
                                Dim cvalue As Integer = 1000
                                Dim Qty As Integer = 0
                                Dim onCount As Integer = 0
                                Dim Sqty As Double = 0
                                Dim oCode As String = ""
                                For j As Integer = 0 To cvalue
                                    ' Example: PDay 250, MaxPrdQty 100, YPQty 5. j=0 writes 100
                                    ' (150 left) and j=1 writes 100 (50 left). j=2 takes the other
                                    ' branch and writes 50 + 5 = 55, three batches in all.
                                    If PDay > CDbl(oMat.Columns.Item("MaxPrdQty").Cells.Item(i).Specific.String) Then
                                        Sqty = CDbl(oMat.Columns.Item("MaxPrdQty").Cells.Item(i).Specific.String)
                                        PDay = CInt(PDay - CDbl(oMat.Columns.Item("MaxPrdQty").Cells.Item(i).Specific.String))
                                    ElseIf PDay <= CDbl(oMat.Columns.Item("MaxPrdQty").Cells.Item(i).Specific.String) Then
                                        ' Only the last batch gets YPQty added; a PDay exactly
                                        ' equal to MaxPrdQty also lands here, giving one batch of
                                        ' PDay + YPQty.
                                        Sqty = PDay + CDbl(oMat.Columns.Item("YPQty").Cells.Item(i).Specific.String)
                                        cvalue = j
                                    End If
                                    ' Batch codes are the supply code plus 1001, 1002, …; with
                                    ' supply code S the example above yields S-1001, S-1002 and
                                    ' S-1003.
                                    oCode = Trim(oMat.Columns.Item("SupplCode").Cells.Item(i).Specific.String) & "-" & CStr(1000 + j + 1)
                                    ' LineId and VisOrder are both set to one past the highest
                                    ' LineId already stored for this DocEntry, computed inside the
                                    ' insert itself.
                                    sqlstr = "insert into [@SJ_LHWO2] (DocEntry,LineId,VisOrder,Object,U_WODoc,U_SupplCode,U_WOQty,U_PrdEntry,U_Qty)
                                                        select " + SqlText(Trim(oForm.Items.Item("DocEntry").Specific.String)) + ",
                                                        (select max(LineId)+1 from [@SJ_LHWO2] where DocEntry=" + SqlNumber(Trim(oForm.Items.Item("DocEntry").Specific.String)) + "),
                                                        (select max(LineId)+1 from [@SJ_LHWO2] where DocEntry=" + SqlNumber(Trim(oForm.Items.Item("DocEntry").Specific.String)) + "),
                                                        'SJ_LHWO',
                                                        " + SqlText(Trim(oMat.Columns.Item("WODoc").Cells.Item(i).Specific.String)) + ",	--生产订单
                                                        " + SqlText(Trim(oMat.Columns.Item("SupplCode").Cells.Item(i).Specific.String)) + ",	--补充代码
                                                        " + CStr(CDbl(oMat.Columns.Item("PlannedQty").Cells.Item(i).Specific.String)) + ",	--生产订单数量
                                                        " + SqlText(oCode) + ",	--流程单号
                                                        " + CStr(Sqty) + "	--数量"
                                    Dim dt As System.Data.DataRow() = PublicClass.PublicFun.Get_DataRow(sqlstr, GlobalObject.Connection)
                                    ' Updated after every insert, so after the last batch cf
                                    ' equals the number of batches (3 in the example).
                                    cf = j + 1
                                    If cvalue = j Then
                                        ' On the last batch, an order whose ItemCode starts with
                                        ' '02' gets one more row, coded S-1999 with quantity 1.
                                        sqlstr = " select DocEntry 
                                                        from OWOR where DocEntry = " + SqlText(Trim(oMat.Columns.Item("WODoc").Cells.Item(i).Specific.String)) + "
                                                        and Left(ItemCode,2) = '02'"
                                        RecordSet = PublicClass.PublicFun.Get_DataRow(sqlstr, GlobalObject.Connection)
                                        If RecordSet.Length > 0 Then
                                            oCode = Trim(oMat.Columns.Item("SupplCode").Cells.Item(i).Specific.String) & "-" & CStr(1999)
                                            sqlstr = "insert into [@SJ_LHWO2] (DocEntry,LineId,VisOrder,Object,U_WODoc,U_SupplCode,U_WOQty,U_PrdEntry,U_Qty)
                                                        select " + SqlText(Trim(oForm.Items.Item("DocEntry").Specific.String)) + ",
                                                        (select max(LineId)+1 from [@SJ_LHWO2] where DocEntry=" + SqlNumber(Trim(oForm.Items.Item("DocEntry").Specific.String)) + "),
                                                        (select max(LineId)+1 from [@SJ_LHWO2] where DocEntry=" + SqlNumber(Trim(oForm.Items.Item("DocEntry").Specific.String)) + "),
                                                        'SJ_LHWO',
                                                        " + SqlText(Trim(oMat.Columns.Item("WODoc").Cells.Item(i).Specific.String)) + ",	--生产订单
                                                        " + SqlText(Trim(oMat.Columns.Item("SupplCode").Cells.Item(i).Specific.String)) + ",	--补充代码
                                                        " + CStr(CDbl(oMat.Columns.Item("PlannedQty").Cells.Item(i).Specific.String)) + ",	--生产订单数量
                                                        " + SqlText(oCode) + ",	--流程单号
                                                        1	--数量"
                                            dt = PublicClass.PublicFun.Get_DataRow(sqlstr, GlobalObject.Connection)
                                        End If
                                        ' Leaves the batch loop once the last batch and any extra
                                        ' row are written.
                                        Exit For
                                    End If
                                Next
                            End If
                            ' This runs for every matrix row that has a production order. U_IsCF='Y' is what the check above
                            ' and Menu_Cancel use to tell split orders. U_MRPQty receives the
                            ' batch count.
                            If Trim(oMat.Columns.Item("WODoc").Cells.Item(i).Specific.String) <> "" Then
                            ' The extra 1999 row is not counted in cf, so in the example U_MRPQty
                            ' becomes 3.
                            sqlstr = "update t0 set  t0.U_IsCF='Y',U_MRPQty = " & CStr(cf) & vbCrLf &
                                        "                                    from OWOR t0 " & vbCrLf &
                                        "                                    where t0.DocEntry=" + SqlNumber(Trim(oMat.Columns.Item("WODoc").Cells.Item(i).Specific.String)) + " "
                            Dim dt1 As System.Data.DataRow() = PublicClass.PublicFun.Get_DataRow(sqlstr, GlobalObject.Connection)
                            End If
                        Next
                        ' Two statements go in one call: the header becomes 'R', then rows of this
                        ' document with a blank U_SupplCode are deleted. Generated rows copy the
                        ' matrix supply code, so they remain only where that code was filled in.
                        sqlstr = " update [@SJ_LHWO] set U_Status='R' where DocEntry=" + SqlNumber(Trim(oForm.Items.Item("DocEntry").Specific.String)) + " "
                        sqlstr = sqlstr & " delete [@SJ_LHWO2] where DocEntry=" + SqlNumber(Trim(oForm.Items.Item("DocEntry").Specific.String)) + " and Isnull(U_SupplCode,'') = '' "
                        Dim dt2 As System.Data.DataRow() = PublicClass.PublicFun.Get_DataRow(sqlstr, GlobalObject.Connection)
                        SboApplication.ActivateMenuItem(1304)
                        SboApplication.MessageBox("拆分完毕!")
                    Catch ex As Exception
                        ' On error the same menu and message run with the exception text, and the
                        ' exit skips the mode change and control locking below.
                        SboApplication.ActivateMenuItem(1304)
                        SboApplication.MessageBox("拆分完毕！ex - " & ex.Message)
                        Exit Sub
                    End Try
                    ' After a successful run, the matrix is locked and App and Copy are hidden,
                    ' matching what FormDataEvent shows for status 'R'.
                    oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                    SboApplication.ActivateMenuItem(1304)
                    oForm.Items.Item("Mat1").Enabled = False
                    oForm.Items.Item("App").Visible = False
                    oForm.Items.Item("Copy").Visible = False
                    oForm.Freeze(False)
                End If
            Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                ' After a document is added successfully, the form is still in add mode, so
                ' defaults and a fresh matrix row are laid down for the next entry.
                If pVal.ItemUID = "1" And pVal.BeforeAction = False And pVal.ActionSuccess = True _
                    And oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                    Set_FormData(oForm)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Keeps the 1282/1281 menu pair and the App/Copy buttons in step with the mode the user picks,
    ''' and routes menu 1284 through a confirmation and Menu_Cancel.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.ActiveForm()
        ' After moving between records with 1288–1291, both 1282 and 1281 become available again.
        If (pVal.MenuUID = "1288" Or pVal.MenuUID = "1289" Or pVal.MenuUID = "1290" Or pVal.MenuUID = "1291") And pVal.BeforeAction = False Then
            oForm.EnableMenu("1282", True)
            oForm.EnableMenu("1281", True)
        ElseIf pVal.MenuUID = "1282" And pVal.BeforeAction = False Then
            ' Menu 1282 leads to a blank document, so it is disabled while in use, App and Copy
            ' are shown, and defaults are applied.
            oForm.EnableMenu("1282", False)
            oForm.EnableMenu("1281", True)
            oForm.Items.Item("App").Visible = True
            oForm.Items.Item("Copy").Visible = True
            Set_FormData(oForm)
        ElseIf pVal.MenuUID = "1281" And pVal.BeforeAction = False Then
            ' Menu 1281 disables itself, re-enables 1282 and hides App and Copy.
            oForm.EnableMenu("1282", True)
            oForm.EnableMenu("1281", False)
            oForm.Items.Item("App").Visible = False
            oForm.Items.Item("Copy").Visible = False
        ElseIf pVal.MenuUID = "1284" And pVal.BeforeAction = True Then
            ' The confirmation text and button captions follow SBOLanguage; only a positive answer
            ' reaches Menu_Cancel.
            If PublicClass.PublicFun.Set_MsgBox(SboApplication, SBOLanguage, "确认要取消单据?", "Do you want to delete this record?", "是", "否", "Yes", "No") Then
                Menu_Cancel(pVal, BubbleEvent)
            Else
                ' Declining stops menu 1284 entirely.
                BubbleEvent = False
                Exit Sub
            End If
        End If
    End Sub

    ''' <summary>
    ''' Cancels the current document by direct SQL instead of the standard handler: status 'C' on
    ''' the header and U_IsCF = 'N' on its orders.
    ''' </summary>
    Private Sub Menu_Cancel(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        Dim oDBDSHead, oDBDSLine As SAPbouiCOM.DBDataSource
        Dim str_SQL As String = ""
        Dim oMat As SAPbouiCOM.Matrix
        Dim Acc_LineSuccess As Boolean = False
        oForm = SboApplication.Forms.ActiveForm
        oDBDSHead = oForm.DataSources.DBDataSources.Item("@SJ_LHWO")
        oDBDSLine = oForm.DataSources.DBDataSources.Item("@SJ_LHWO1")
        oMat = oForm.Items.Item("Mat1").Specific
        ' Unless the event is internal, the standard handling of the menu is stopped here, whether
        ' or not the checks below pass.
        If pVal.InnerEvent = False Then BubbleEvent = False
        If pVal.BeforeAction = True Then
            If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                SboApplication.SetStatusBarMessage("请在确定模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                BubbleEvent = False
                Exit Sub
            End If
            ' A document already at 'C' is not cancelled twice.
            If Trim(oDBDSHead.GetValue("U_Status", 0)) = "C" Then
                SboApplication.SetStatusBarMessage("当前单据已经取消,操作终止!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                BubbleEvent = False
                Exit Sub
            End If

            If Trim(oDBDSHead.GetValue("U_Status", 0)) = "R" Then
                ' A split document ('R') can only be cancelled while none of its batch rows has
                ' U_IsPC = 'Y'.
                str_SQL = "select * from [@SJ_LHWO2] where Isnull(U_IsPC,'') = 'Y' and DocEntry = " & SqlText(Trim(oForm.Items.Item("DocEntry").Specific.String))
                RecordSet = PublicClass.PublicFun.Get_DataRow(str_SQL, GlobalObject.Connection)
                If RecordSet.Length > 0 Then
                    SboApplication.SetStatusBarMessage("单据已排程不允许取消!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                    BubbleEvent = False
                    Exit Sub
                End If
            End If

            Try
                oForm.Freeze(True)
                ' Both updates go in one call; setting U_IsCF to 'N' means the App check on
                ' another document no longer rejects these orders.
                str_SQL = " UPDATE [@SJ_LHWO] SET U_Status = 'C' WHERE DocEntry = " & SqlText(Trim(oForm.Items.Item("DocEntry").Specific.String))
                str_SQL = str_SQL & " UPDATE OWOR set U_IsCF = 'N' where DocEntry in ( select U_WODoc  from [@SJ_LHWO1] WHERE DocEntry = " & SqlText(Trim(oForm.Items.Item("DocEntry").Specific.String)) & ")"
                PublicClass.PublicFun.RecordSet(str_SQL, GlobalObject.Connection)
                SboApplication.ActivateMenuItem(1304)
                SboApplication.SetStatusBarMessage("单据取消成功!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
            Catch ex As Exception
                SboApplication.SetStatusBarMessage("单据取消失败! " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
            Finally
                oForm.Freeze(False)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Passes the document's DocEntry as the layout key, so printing works on the record currently
    ''' shown.
    ''' </summary>
    Public Sub LayoutKeyInfo(ByRef BOInfo As SAPbouiCOM.LayoutKeyInfo, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.ActiveForm
        BOInfo.LayoutKey = Trim(oForm.Items.Item("DocEntry").Specific.string)
    End Sub

    ''' <summary>
    ''' Builds the form from the named embedded XML resource; the before-action pass is the one that
    ''' opens it.
    ''' </summary>
    Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, ByVal docFormXml As String, bModule As Boolean)
        If pVal.BeforeAction = True Then
            Dim oForm As SAPbouiCOM.Form
            oForm = PublicClass.PublicFun.FormCreate_AddFields(SboApplication, Assembly.GetExecutingAssembly.GetManifestResourceStream(docFormXml), FormCount, GlobalObject.Connection)
            ' Superusers skip the rights lookup and keep the modes set by the form definition.
            If PublicClass.PublicFun.Check_IsSuperUser(SboApplication.Company.UserName, GlobalObject.Connection) = False Then
                ' Right "F" allows every form mode; any other value forces OK mode with view-only
                ' modes plus the flag value 4.
                If PublicClass.PublicFun.Get_FormRight("SJ_LHWO", SboApplication.Company.UserName, GlobalObject.Connection) = "F" Then
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_All
                Else
                    oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_View
                    oForm.SupportedModes += 4
                End If
            End If
            ' Opens like a new document: 1282 is disabled and 1281 enabled, as in the 1282 menu
            ' branch.
            oForm.EnableMenu("1282", False)
            oForm.EnableMenu("1281", True)
            Set_FormData(oForm)
            oForm.Visible = True
        End If
    End Sub
    ''' <summary>
    ''' Lays down defaults for a blank document; it is called on form creation, menu 1282, add-mode
    ''' data events and after a successful add.
    ''' </summary>
    Private Sub Set_FormData(ByVal oForm As SAPbouiCOM.Form)
        ' The date comes from the database connection, not from the local clock.
        Dim Dates As String = PublicClass.PublicFun.Get_NowDate(GlobalObject.Connection)
        Dim User As String = SboApplication.Company.UserName
        '设置默认参数
        oForm.Freeze(True)
        oForm.ReportType = "A005"
        ' Writes the current user name into the header's U_DocUser through the helper, which also
        ' receives WL_XL.
        PublicClass.PublicFun.Set_ItemValue_DBS("U_DocUser", oForm, User, "@SJ_LHWO", "WL_XL")
        oForm.Items.Item("DocDate").Specific.string = Dates

        Dim oDBDSHead As SAPbouiCOM.DBDataSource
        Dim oDBDSLine As SAPbouiCOM.DBDataSource
        Dim oMat As SAPbouiCOM.Matrix

        oDBDSHead = oForm.DataSources.DBDataSources.Item("@SJ_LHWO")
        oDBDSLine = oForm.DataSources.DBDataSources.Item("@SJ_LHWO1")
        oMat = oForm.Items.Item("Mat1").Specific
        '添加一行
        PublicClass.PublicFun.Menu_Add_MatrixRest("@SJ_LHWO1", "Mat1", oForm)
        ' Clicking F1 puts the form back on pane 1.
        oForm.Items.Item("F1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
        oForm.Items.Item("DocDate").Enabled = True
        oForm.Visible = True
        oForm.Freeze(False)
    End Sub

    ''' <summary>
    ''' Quotes a value as a SQL string literal and doubles embedded quotes, so O'Neil becomes
    ''' 'O''Neil'; Nothing becomes ''.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As String) As String
        If value Is Nothing Then value = ""
        Return "'" & value.Replace("'", "''") & "'"
    End Function

    ''' <summary>
    ''' Accepts only an integer in invariant format (whitespace and a leading sign allowed, so "-7"
    ''' returns "-7"); "12.0" or "" throws FormatException, and values outside Long throw
    ''' OverflowException.
    ''' </summary>
    Private Shared Function SqlNumber(ByVal value As String) As String
        Return Long.Parse(value, System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture).ToString(System.Globalization.CultureInfo.InvariantCulture)
    End Function
End Class
End Namespace
