' Drives an SAP Business One form whose header lives in @SJ_MMSREPO and whose lines fill the
' matrix "Mat" from @SJ_MMSREPO1. It also turns the checked matrix rows into purchase orders.
' ItemEvent handles the user actions: choose-from-list picks fill a row and look up its price in
' @SJ_MMSPOUT, and link presses open related forms. The "Create" button first validates every
' checked row. It then adds one purchase order per distinct supplier inside a single DI
' transaction and writes the new order numbers back by SQL. The Form_ModuleHas and
' Module_FormModuleHas maps pair this form with the selection form opened by "CopyFrom". MenuEvent
' and SetItemStatus lock or unlock the matrix according to the header's DocType flag.
Imports PublicClass.PublicFun
Namespace MMS
Public Class MRP_REPO : Inherits BaseForm


    Public oCompany As SAPbobsCOM.Company
    Dim sTable As String = "", sCol As String = ""

    Public Shared sCardCode As String
    Sub New()

    End Sub
    ''' <summary>
    ''' Handles every UI event for this form. Any exception thrown inside the Try rolls back an open
    ''' DI transaction and puts the exception text in the status bar, so a failure part-way through
    ''' Create leaves no purchase orders behind.
    ''' </summary>
    Public Overrides Sub ItemEvent(FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.Item(FormUID)
        ' When a selection form has been registered for this form, bubbling is cancelled and focus
        ' moves to that child form. Execution still continues into the Select below, because the
        ' method does not exit here.
        If Form_ModuleHas.ContainsKey(pVal.FormUID) Then
            BubbleEvent = False
            SboApplication.Forms.Item(Form_ModuleHas(pVal.FormUID).ToString).Select()
        End If
        Try


            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                    Dim oMatrix As SAPbouiCOM.Matrix = oForm.Items.Item("Mat").Specific
                    If Not pVal.BeforeAction Then
                        If pVal.ItemUID = "Mat" Then
                            If pVal.ColUID = "CardCode" Then
                                Try
                                    ' Each choose-from-list value is written in its own Try, so a
                                    ' missing field in the pick leaves that cell unchanged without
                                    ' stopping the price lookup.
                                    oMatrix.Columns.Item("CardCode").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CardCode", 0)
                                Catch ex As Exception

                                End Try
                                Try
                                    oMatrix.Columns.Item("CardName").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CardName", 0)
                                Catch ex As Exception

                                End Try
                                ' The price key is supplier, item, routing code and operation
                                ' code, all read from the same row, and SqlStr doubles any quotes.
                                ' Chr(10) only adds a line break inside the WHERE clause.
                                Dim strsql As String = "select U_AccRate  from [@SJ_MMSPOUT] where  U_CardCode = '" & SqlStr(oMatrix.Columns.Item("CardCode").Cells.Item(pVal.Row).Specific.string) & "' and  " & Chr(10) & "U_ItemCode = '" & SqlStr(oMatrix.Columns.Item("ItemCode").Cells.Item(pVal.Row).Specific.string) & "' and U_RTCode = '" & SqlStr(oMatrix.Columns.Item("RTCode").Cells.Item(pVal.Row).Specific.string) & "' and U_OPCode = '" & SqlStr(oMatrix.Columns.Item("OPCode").Cells.Item(pVal.Row).Specific.string) & "'"
                                RecordSet = Get_DataRow(strsql, Connection, "")
                                ' Only the first column of the first matching row is used. With no
                                ' match, the existing TaxPrice is kept.
                                If RecordSet.Length > 0 Then
                                    oMatrix.Columns.Item("TaxPrice").Cells.Item(pVal.Row).Specific.string = RecordSet(0)(0)
                                End If
                            ElseIf pVal.ColUID = "CItemCode" Then
                                Try
                                    oMatrix.Columns.Item("CItemCode").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "ItemCode", 0)
                                Catch ex As Exception

                                End Try
                                Try
                                    oMatrix.Columns.Item("CItemName").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "ItemName", 0)
                                Catch ex As Exception

                                End Try
                                ' The lookup reads the ItemCode column, not CItemCode, so picking
                                ' a component item only refreshes the price for the row's current
                                ' supplier and item.
                                Dim strsql As String = "select U_AccRate  from [@SJ_MMSPOUT] where  U_CardCode = '" & SqlStr(oMatrix.Columns.Item("CardCode").Cells.Item(pVal.Row).Specific.string) & "' and  " & Chr(10) & "U_ItemCode = '" & SqlStr(oMatrix.Columns.Item("ItemCode").Cells.Item(pVal.Row).Specific.string) & "' and U_RTCode = '" & SqlStr(oMatrix.Columns.Item("RTCode").Cells.Item(pVal.Row).Specific.string) & "' and U_OPCode = '" & SqlStr(oMatrix.Columns.Item("OPCode").Cells.Item(pVal.Row).Specific.string) & "'"
                                RecordSet = Get_DataRow(strsql, Connection, "")
                                If RecordSet.Length > 0 Then
                                    oMatrix.Columns.Item("TaxPrice").Cells.Item(pVal.Row).Specific.string = RecordSet(0)(0)
                                End If
                            End If
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    If Not pVal.BeforeAction Then
                        Dim oMatrix As SAPbouiCOM.Matrix = oForm.Items.Item("Mat").Specific
                        ' A selection form can only be opened in add mode. Its pairing is stored
                        ' in both directions, and the Form_ModuleHas entry is what redirects later
                        ' events on this form to the child.
                        If pVal.ItemUID = "CopyFrom" Then
                            If Not oForm.Mode() = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                                SboApplication.SetStatusBarMessage("请在添加模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                Exit Sub
                            End If
                            ' oForm is reassigned here, so anything after this line in the branch
                            ' refers to the new selection form.
                            oForm = FormCreate(SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.委外订单_选择.xml"), FormCount, sTitleKeyName)
                            Form_ModuleHas.Add(pVal.FormUID, oForm.UniqueID)
                            Module_FormModuleHas.Add(oForm.UniqueID, pVal.FormUID)
                        ElseIf pVal.ItemUID = "Create" Then
                            oForm.PaneLevel = 1
                            Dim sPurDoc As String = ""
                            Dim STAXRATE_J As String = ""
                            Dim iQty As Integer = 0
                            Dim s As String = ""
                            Dim oDBSource As SAPbouiCOM.DBDataSource = oForm.DataSources.DBDataSources("@SJ_MMSREPO")

                            ' An empty matrix makes Create a silent no-op.
                            If Not oMatrix.RowCount > 0 Then
                                BubbleEvent = False
                                Exit Sub
                            End If
                            ' OK mode is required, so purchase orders are only built from a saved
                            ' document with no unsaved edits.
                            If Not oForm.Mode() = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                                SboApplication.SetStatusBarMessage("请在确定模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If

                            If Trim(oDBSource.GetValue("U_DocType", 0)) = "Y" Then
                                SboApplication.SetStatusBarMessage("当前单据已下达采购，操作终止!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If
                            Dim oPODocument As SAPbobsCOM.Documents
                            ' First pass, validation only. The first checked row that fails a
                            ' check stops Create, puts focus on the offending cell and creates
                            ' nothing. An empty RMQty makes CDbl throw, which reaches the outer
                            ' Catch. Val returns 0 for empty or non-numeric text, so such a
                            ' TaxPrice is rejected here.
                            For i = 1 To oMatrix.RowCount
                                If oMatrix.Columns.Item("Choose").Cells.Item(i).Specific.Checked = True Then
                                    If oMatrix.Columns.Item("CardCode").Cells.Item(i).Specific.string = "" Then
                                        SboApplication.SetStatusBarMessage("请选择供应商代码!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                        oMatrix.Columns.Item("CardCode").Cells.Item(i).Click(SAPbouiCOM.BoCellClickType.ct_Regular, 0)
                                        BubbleEvent = False
                                        Exit Sub
                                    End If
                                    If CDbl(oMatrix.Columns.Item("RMQty").Cells.Item(i).Specific.string) = 0 Then
                                        SboApplication.SetStatusBarMessage("实际采购数量不能为空!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                        oMatrix.Columns.Item("RMQty").Cells.Item(i).Click(SAPbouiCOM.BoCellClickType.ct_Regular, 0)
                                        BubbleEvent = False
                                        Exit Sub
                                    End If
                                    If oMatrix.Columns.Item("RDueDate").Cells.Item(i).Specific.string = "" Then
                                        SboApplication.SetStatusBarMessage("交货日期不能为空!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                        oMatrix.Columns.Item("RDueDate").Cells.Item(i).Click(SAPbouiCOM.BoCellClickType.ct_Regular, 0)
                                        BubbleEvent = False
                                        Exit Sub
                                    End If
                                    If Val(oMatrix.Columns.Item("TaxPrice").Cells.Item(i).Specific.string) = 0 Then
                                        SboApplication.SetStatusBarMessage("请维护实际采购含税价格!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                        oMatrix.Columns.Item("TaxPrice").Cells.Item(i).Click(SAPbouiCOM.BoCellClickType.ct_Regular, 0)
                                        BubbleEvent = False
                                        Exit Sub
                                    End If
                                    iQty += 1
                                End If
                            Next
                            ' iQty counts only checked rows that passed every check, so zero means
                            ' no row was checked.
                            If iQty = 0 Then
                                SboApplication.SetStatusBarMessage("请选择要创建的行物料!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If
                            Dim strsqlRE As String = ""
                            Dim strsqlUP As String = ""
                            Dim strsqlUP2 As String = ""
                            Dim DocNo1 As String = ""
                            Dim strsqlUP1 As String = ""
                            Dim strsqlUP4 As String = ""
                            ' dResult holds each distinct supplier code once, and one purchase
                            ' order is built per key. For example, checked rows with suppliers A,
                            ' B, A give two orders, and A's order gets two lines. The order in
                            ' which a Hashtable is enumerated is not defined, so the order of
                            ' creation is not fixed either.
                            Dim dResult As New Hashtable
                            For i = 1 To oMatrix.RowCount
                                If oMatrix.Columns.Item("Choose").Cells.Item(i).Specific.Checked = True Then
                                    If Not oMatrix.Columns.Item("CardCode").Cells.Item(i).Specific.string = "" Then
                                        If Not dResult.ContainsKey(oMatrix.Columns.Item("CardCode").Cells.Item(i).Specific.string) Then
                                            dResult.Add(oMatrix.Columns.Item("CardCode").Cells.Item(i).Specific.string, oMatrix.Columns.Item("CardCode").Cells.Item(i).Specific.string)
                                        End If
                                    End If
                                End If
                            Next
                            Call SetCompany(True, SboApplication, SboCompany)
                            ' All purchase orders are added under one DI transaction, so a failure
                            ' on any supplier also undoes the orders already added for earlier
                            ' suppliers.
                            SboCompany.StartTransaction()
                            For Each de As DictionaryEntry In dResult
                                Dim oDBSource1 As SAPbouiCOM.DBDataSource
                                ' Matrix rows are 1-based and DBDataSource offsets are 0-based,
                                ' hence the z1 - 1 below. This relies on matrix row n showing
                                ' data-source record n - 1.
                                oDBSource1 = oForm.DataSources.DBDataSources.Item("@SJ_MMSREPO1")
                                oPODocument = SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oPurchaseOrders)
                                oPODocument.CardCode = Trim(de.Value)
                                oPODocument.DocDate = Now
                                oPODocument.DocDueDate = Now
                                oPODocument.TaxDate = Now
                                STAXRATE_J = ""
                                Dim LinId1 As String = "(''"
                                For z1 As Integer = 1 To oMatrix.RowCount
                                    If oMatrix.Columns.Item("Choose").Cells.Item(z1).Specific.Checked = True Then

                                        If de.Value = oMatrix.Columns.Item("CardCode").Cells.Item(z1).Specific.string Then

                                            ' The string cell values are assigned to typed DI
                                            ' properties and rely on VB's implicit conversion. A
                                            ' date or number text that cannot convert throws and
                                            ' reaches the outer Catch.
                                            oPODocument.Lines.ItemCode = oMatrix.Columns.Item("CItemCode").Cells.Item(z1).Specific.string
                                            oPODocument.Lines.ShipDate = oMatrix.Columns.Item("RDueDate").Cells.Item(z1).Specific.string
                                            oPODocument.Lines.PriceAfterVAT = oMatrix.Columns.Item("TaxPrice").Cells.Item(z1).Specific.string
                                            oPODocument.Lines.Quantity = oMatrix.Columns.Item("RMQty").Cells.Item(z1).Specific.string

                                            oPODocument.Lines.UserFields.Fields.Item("U_ORNO").Value = Trim(oMatrix.Columns.Item("ORNO").Cells.Item(z1).Specific.string)
                                            oPODocument.Lines.UserFields.Fields.Item("U_DTL010").Value = Trim(oMatrix.Columns.Item("DTL010").Cells.Item(z1).Specific.string)
                                            oPODocument.Lines.UserFields.Fields.Item("U_SGDoc").Value = Trim(oMatrix.Columns.Item("SGDoc").Cells.Item(z1).Specific.string)
                                            ' U_REPODoc and U_REPOLine store the source document
                                            ' entry and line id on each purchase order line,
                                            ' linking it back to this document.
                                            oPODocument.Lines.UserFields.Fields.Item("U_REPODoc").Value = oForm.Items.Item("DocEntry").Specific.string
                                            oPODocument.Lines.UserFields.Fields.Item("U_REPOLine").Value = Trim(oDBSource1.GetValue("LineId", z1 - 1))

                                            LinId1 = LinId1 + ",'" + Trim(oDBSource1.GetValue("LineId", z1 - 1)) + "'"
                                            oPODocument.Lines.Add()
                                        End If
                                    End If
                                Next

                                ' A nonzero result from Add means failure. The DI error text is
                                ' shown and the transaction rolled back before leaving.
                                If (oPODocument.Add <> 0) Then
                                    Dim iErrCode As Integer
                                    Dim sErrMsg As String = ""
                                    SboCompany.GetLastError(iErrCode, sErrMsg)
                                    SboApplication.SetStatusBarMessage("创建失败!  " + sErrMsg, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                    If SboCompany.InTransaction Then SboCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                                    Exit Sub
                                Else
                                    ' sPurDoc is overwritten for each supplier, so the success
                                    ' message at the end shows only the last order's key.
                                    SboCompany.GetNewObjectCode(sPurDoc)
                                End If
                                ' The UPDATE statements for every supplier are concatenated here
                                ' and run together later as one batch.
                                strsqlUP4 = strsqlUP4 + " UPDATE [@SJ_MMSREPO1] SET U_oPurDoc =  '" + Trim(sPurDoc) + "' where DocEntry = '" & SqlStr(oForm.Items.Item("DocEntry").Specific.string) & "' and LineId in " & LinId1 & ")"
                            Next

                            ' Deletes every line not flagged U_Choose = 'Y', with NULL treated as
                            ' empty. This runs in the same batch as the header flag update and,
                            ' after it, the purchase order number updates. strsqlUP2 stays empty
                            ' and adds nothing.
                            strsqlUP = "Delete [@SJ_MMSREPO1] where DocEntry = '" & SqlStr(oForm.Items.Item("DocEntry").Specific.string) & "' and IsNUll(U_Choose,'') <> 'Y'"
                            strsqlUP1 = strsqlUP + "  UpDate [@SJ_MMSREPO] Set U_DocType = 'Y' Where  DocEntry = '" & SqlStr(oForm.Items.Item("DocEntry").Specific.string) & "'"
                            PublicClass.PublicFun.RecordSet(strsqlUP1 + strsqlUP4 + strsqlUP2, Connection, "")
                            oDBSource.SetValue("U_DocType", 0, "Y")
                            ' The commit happens only after every purchase order was added and the
                            ' SQL batch returned without throwing.
                            SboCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit)
                            oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            SboApplication.MessageBox("创建成功,委外采购单号为： " & sPurDoc, 1, "Ok", "", "")
                            ' The matrix is locked after a successful issue, matching what
                            ' SetItemStatus(False) does when a document with DocType "Y" is
                            ' browsed.
                            oForm.Items.Item("Mat").Enabled = False
                        End If
                    End If

                Case SAPbouiCOM.BoEventTypes.et_VALIDATE
                    If Not pVal.Before_Action Then
                        Dim oMatrix As SAPbouiCOM.Matrix = oForm.Items.Item("Mat").Specific
                        ' ItemChanged limits this to a real edit of DueDate. Answering yes copies
                        ' the header date into RDueDate on every row.
                        If pVal.ItemUID = "DueDate" And pVal.ItemChanged Then
                            If oMatrix.RowCount > 0 Then
                                If Set_MsgBox(SboApplication, SBOLanguage, "是否根据新交货日期更新现有表行，?", "Do you want to update on the new delivery date?", "是", "否", "Yes", "No") Then
                                    ' Freezing avoids a redraw for each row that gets updated.
                                    oForm.Freeze(True)
                                    For i = 1 To oMatrix.RowCount
                                        oMatrix.Columns.Item("RDueDate").Cells.Item(i).Specific.string = oForm.Items.Item("DueDate").Specific.string
                                    Next
                                    oForm.Freeze(False)
                                Else
                                    ' Declining sets BubbleEvent to False even though this is the
                                    ' after-action event.
                                    BubbleEvent = False
                                    Exit Sub
                                End If
                            End If
                        End If
                    End If

                Case SAPbouiCOM.BoEventTypes.et_MATRIX_LINK_PRESSED
                    Dim oMatrix As SAPbouiCOM.Matrix = oForm.Items.Item("Mat").Specific
                    Dim strSQL As String
                    If pVal.ItemUID = "Mat" Then
                        ' Every link column works the same way: it looks up the row's key in a
                        ' table and opens the matching form only when the key is found.
                        If pVal.ColUID = "SGDoc" And pVal.BeforeAction = False Then
                            ' The DocNum found by DocEntry is typed into the "DocEntry" item of
                            ' the opened form while it is in find mode (see FormCreate_NC).
                            strSQL = " select DocNum from [@SJ_MMSDSPH] where DocEntry = '" & SqlStr(oMatrix.Columns.Item("SGDoc").Cells.Item(pVal.Row).Specific.string) & "'"
                            RecordSet = PublicClass.PublicFun.RecordSet(strSQL, Connection, "")

                            If RecordSet.Length > 0 Then
                                FormCreate_NC(SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.生产施工单.xml"), RecordSet(0)(0), FormCount, sTitleKeyName, "DocEntry")
                            End If
                        ElseIf pVal.ColUID = "RTCode" And pVal.BeforeAction = False Then
                            strSQL = " select Code from [@SJ_MMSROUM] where Code = '" & SqlStr(oMatrix.Columns.Item("RTCode").Cells.Item(pVal.Row).Specific.string) & "'"
                            RecordSet = PublicClass.PublicFun.RecordSet(strSQL, Connection, "")

                            If RecordSet.Length > 0 Then
                                oForm = FormCreate_MasterUDO(SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.工艺设置.xml"), RecordSet(0)(0), FormCount, "RTCode", sTitleKeyName)
                                oForm.Visible = True
                            End If
                        ElseIf pVal.ColUID = "OPCode" And pVal.BeforeAction = False Then
                            strSQL = " select Code from [@SJ_MMSOPRE] where Code = '" & SqlStr(oMatrix.Columns.Item("OPCode").Cells.Item(pVal.Row).Specific.string) & "'"
                            RecordSet = PublicClass.PublicFun.RecordSet(strSQL, Connection, "")

                            If RecordSet.Length > 0 Then
                                ' Item "F1" is clicked before the form is shown.
                                oForm = FormCreate_MasterUDO(SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.工序资源设置.xml"), RecordSet(0)(0), FormCount, "OPCode", sTitleKeyName)
                                oForm.Items.Item("F1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                oForm.Visible = True
                            End If
                        ElseIf pVal.ColUID = "NOPCode" And pVal.BeforeAction = False Then
                            ' NOPCode opens the same operation form as OPCode and passes it the
                            ' same "OPCode" item name.
                            strSQL = " select Code from [@SJ_MMSOPRE] where Code = '" & SqlStr(oMatrix.Columns.Item("NOPCode").Cells.Item(pVal.Row).Specific.string) & "'"
                            RecordSet = PublicClass.PublicFun.RecordSet(strSQL, Connection, "")

                            If RecordSet.Length > 0 Then
                                oForm = FormCreate_MasterUDO(SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.工序资源设置.xml"), RecordSet(0)(0), FormCount, "OPCode", sTitleKeyName)
                                oForm.Items.Item("F1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                oForm.Visible = True
                            End If
                        End If
                    End If


                Case SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK

                Case SAPbouiCOM.BoEventTypes.et_MATRIX_COLLAPSE_PRESSED

            End Select
        Catch ex As Exception
            ' SboCompany may be Nothing when no DI connection was made, hence the check before
            ' reading InTransaction.
            If SboCompany IsNot Nothing AndAlso SboCompany.InTransaction Then SboCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
            SboApplication.SetStatusBarMessage(ex.ToString(), SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' Acts on the active form rather than a form UID. It only responds after the action, and menu
    ''' IDs other than the listed ones pass through untouched.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        oForm = SboApplication.Forms.ActiveForm

        If (pVal.MenuUID = "1288" Or pVal.MenuUID = "1289" Or pVal.MenuUID = "1290" Or pVal.MenuUID = "1291") And pVal.BeforeAction = False Then

            oForm.EnableMenu("1282", True)
            oForm.EnableMenu("1281", True)
            ' DocType "Y" locks the matrix and "N" unlocks it. Any other value leaves its current
            ' state.
            If oForm.Items.Item("DocType").Specific.selected.value = "Y" Then
                SetItemStatus(False, oForm)
            ElseIf oForm.Items.Item("DocType").Specific.selected.value = "N" Then
                SetItemStatus(True, oForm)
            End If

        ElseIf pVal.MenuUID = "1282" And pVal.BeforeAction = False Then
            oForm.EnableMenu("1282", False)
            oForm.EnableMenu("1281", True)
            ' Refills the default header values and re-enables the matrix for a new document.
            Set_FormData(oForm)


        ElseIf pVal.MenuUID = "1281" And pVal.BeforeAction = False Then
            oForm.EnableMenu("1282", True)
            oForm.EnableMenu("1281", False)

        End If
    End Sub

    ''' <summary>
    ''' Builds the form before the menu action runs. A superuser gets the defaults filled. Other
    ''' users get all modes and defaults only when Get_FormRight returns "F", and otherwise are
    ''' limited to OK and update modes.
    ''' </summary>
    Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, docFormXml As String, ByVal bModule As Boolean)
        Dim oXmlDoc As New Xml.XmlDocument
        Dim oForm As SAPbouiCOM.Form

        If pVal.BeforeAction Then
            oForm = FormCreate(SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(docFormXml), FormCount, sTitleKeyName)


            If Not Check_IsSuperUser(SboApplication.Company.UserName, Connection) Then
                If Get_FormRight("MRP_REPO", SboApplication.Company.UserName, Connection) = "F" Then
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_All
                    Set_FormData(oForm)
                Else
                    ' The mode is set before SupportedModes narrows the allowed set, so the form
                    ' opens in OK mode.
                    oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_Ok + SAPbouiCOM.BoAutoFormMode.afm_Update
                End If
            Else
                Set_FormData(oForm)
            End If
            oForm.PaneLevel = 1
            oForm.Visible = True
        End If
    End Sub
    ''' <summary>
    ''' Sets DocUser to sSysUserName, sets DocDate through Set_ItemValue and re-enables the matrix.
    ''' Freeze keeps these changes from redrawing one by one.
    ''' </summary>
    Private Sub Set_FormData(oForm As SAPbouiCOM.Form)
        oForm.Freeze(True)
        Set_ItemValue("DocUser", oForm, sSysUserName, "WL_XL")
        Set_ItemValue("DocDate", oForm, 0, "WL_XL")
        oForm.Items.Item("Mat").Enabled = True
        oForm.Freeze(False)
    End Sub
    Private Sub SetItemStatus(bBoolean As Boolean, oForm As SAPbouiCOM.Form)
        Try
            oForm.Freeze(True)
            ' Focus moves to "WL_XL" before the matrix is disabled.
            oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
            oForm.Items.Item("Mat").Enabled = bBoolean
        Catch ex As Exception
        Finally
            ' Finally unfreezes the form even when an item lookup fails, and the empty Catch
            ' swallows that error.
            oForm.Freeze(False)
        End Try
    End Sub
    ''' <summary>
    ''' Opens a form from an XML resource and loads one record by searching for sDoc in item
    ''' sItemUID.
    ''' </summary>
    Private Sub FormCreate_NC(SBO_Application As SAPbouiCOM.Application, FileStream As System.IO.Stream, sDoc As String, ByRef FormCount As Integer, Optional sTitleKeyName As String = "", Optional sItemUID As String = "DocEntry")
        Dim oForm As SAPbouiCOM.Form
        Dim sNewUid As String
        Dim oXmlDoc As New Xml.XmlDocument
        Dim sFormXml As String
        Using oStreamReader As New System.IO.StreamReader(FileStream)
            sFormXml = oStreamReader.ReadToEnd
        End Using
        oXmlDoc.LoadXml(sFormXml)

        ' The form uid gets "_" plus the current count, so repeated opens do not collide. For
        ' example, uid "F" with FormCount 4 gives "F_4", and the ByRef counter then becomes 5.
        sNewUid = oXmlDoc.SelectSingleNode("Application/forms/action/form/@uid").InnerText & "_" & FormCount
        oXmlDoc.SelectSingleNode("Application/forms/action/form/@uid").InnerText = sNewUid
        FormCount += 1

        SBO_Application.LoadBatchActions(oXmlDoc.InnerXml)

        oForm = SBO_Application.Forms.Item(sNewUid)

        oForm.Freeze(True)
        If Not SBO_Application.Forms.ActiveForm Is Nothing Then
            If SBO_Application.Forms.ActiveForm.UniqueID = sNewUid Then
            End If
        End If
        ' In find mode the key field is enabled just long enough to type sDoc. Clicking item "1"
        ' runs the search, and the field is then disabled again so the key cannot be edited.
        oForm.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE
        oForm.Items.Item(sItemUID).Enabled = True

        oForm.Items.Item(sItemUID).Specific.string = sDoc
        oForm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
        oForm.Items.Item(sItemUID).Enabled = False
        oForm.Freeze(False)
        oForm.Visible = True
    End Sub

    ''' <summary>
    ''' Doubles each single quote so a value can sit inside a quoted SQL literal. For example, ab'c
    ''' becomes ab''c.
    ''' </summary>
    Private Shared Function SqlStr(value As Object) As String
        Return Replace(CStr(value), "'", "''")
    End Function

End Class
End Namespace
