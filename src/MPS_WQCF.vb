' Runs a custom document form whose header lives in @SJ_MMSTDIS and whose lines live in
' @SJ_MMSTDIS1. The form locks or unlocks fields by status and user, lets the user pick source
' documents in a child picker form, sends the document into an approval workflow, cancels it, and
' turns an approved document into a service purchase invoice. ItemEvent, MenuEvent and
' FormDataEvent are the entry points; they share the SboApplication, SboCompany and Connection
' globals and rely on App_ItemStatus and SetItemStatus for field editability. The header field
' U_Status carries the lifecycle the handlers test: N or R allow sending for approval, sending
' sets Z, Create requires Y and sets C, and cancelling sets D. Reads and writes go through OleDb
' SQL strings escaped by SqlValue, while the invoice is added inside a DI API transaction.
Imports System.Xml
Imports System.Data.OleDb
Imports System.Reflection
Imports SAPbouiCOM
Imports SAPbobsCOM
Imports PublicClass.PublicFun
Imports SysInit.Init
Namespace MMS
Public Class MPS_WQCF
    Inherits MMS.BaseForm
    ''' <summary>
    ''' Acts only after a record has loaded and decides which fields and approval buttons the
    ''' current user gets. For status N or R, a matching approval template hands the decision to
    ''' SetItemStatus; without one, only the user named in User gets editable fields and Approve2.
    ''' Any other status goes straight to SetItemStatus(False).
    ''' </summary>
    Public Sub FormDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean)
        If BusinessObjectInfo.BeforeAction = False Then
            Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.Item(BusinessObjectInfo.FormUID)

            If oForm.Items.Item("Status").Specific.selected.value = "N" Or oForm.Items.Item("Status").Specific.selected.value = "R" Then
                ' The filter on t2.U_AUcode turns the left join into an inner join, so a template
                ' counts only when one of its @SJ_MMSappr2 rows names the document's User for this
                ' form type.
                Dim sSql As String = " select t1.DocEntry from " & vbLf & " [@SJ_MMSappr] t1 left join [@SJ_MMSappr2] t2 on t1.docentry = t2.docentry " & vbLf &
                                     " where isnull(t1.u_active,'') = 'Y' and  t1.u_formtype = '" & oForm.TypeEx & "' and t2.U_AUcode = N'" & SqlValue(oForm.Items.Item("User").Specific.string) & "' "
                RecordSet = PublicClass.PublicFun.RecordSet(sSql, Connection, "")
                If RecordSet.Length > 0 Then
                    SetItemStatus(False, oForm)
                Else
                    ' This is an exact text comparison with the logged-in user. On a mismatch
                    ' Approve2 is hidden, so a document without a matching template can only be
                    ' approved by the user who owns it.
                    If oForm.Items.Item("User").Specific.string = sSysUserName Then
                        oForm.Items.Item("Approve2").Visible = True
                        App_ItemStatus(True, oForm)
                    Else
                        App_ItemStatus(False, oForm)
                        oForm.Items.Item("Approve2").Visible = False
                    End If
                End If
            Else
                SetItemStatus(False, oForm)
            End If

            ' This runs after the status branch and overrides it. For a document waiting on
            ' approval (Z), the user named in APUser ends with Approve2 visible and the fields
            ' locked.
            If oForm.Items.Item("APUser").Specific.string = sSysUserName And Trim(oForm.Items.Item("Status").Specific.selected.value) = "Z" Then
                oForm.Items.Item("Approve2").Visible = True
                App_ItemStatus(False, oForm)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Handles every item event of the form. The same click arrives twice, once before and once
    ''' after SAP's own processing, so each branch filters on BeforeAction as well as on ItemUID.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim sSQL As String = ""
        Dim oForm = SboApplication.Forms.Item(FormUID)
        Dim oMatrix As SAPbouiCOM.Matrix
        Dim oGrid As SAPbouiCOM.Grid
        Dim oDBDataSource As SAPbouiCOM.DBDataSource
        Dim oDT_Temp As SAPbouiCOM.DataTable

        Dim oInvoice As SAPbobsCOM.Documents

        Dim oRows As DataRow()

        ' Form_ModuleHas maps this form's UID to an open child picker, registered in the CopyFrom
        ' branch. While the picker is open, SAP's handling of every event on this form is
        ' cancelled and focus returns to the picker. The Select Case below still runs, because
        ' BubbleEvent only stops SAP's own processing.
        If GlobalObject.Form_ModuleHas.ContainsKey(pVal.FormUID) = True Then
            BubbleEvent = False
            SboApplication.Forms.Item(GlobalObject.Form_ModuleHas(pVal.FormUID).ToString).Select()
        End If

        Select Case pVal.EventType
            Case BoEventTypes.et_MATRIX_LINK_PRESSED
                ' Matrix rows are 1-based while DBDataSource records are 0-based, so clicking row
                ' 3 reads record 2. U_TranType chooses which standard document form opens for the
                ' key in U_SOrder. A type outside A to G opens nothing.
                If pVal.ItemUID = "Mat" Then
                    oDBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_MMSTDIS1")
                    If pVal.BeforeAction = False AndAlso pVal.ColUID = "SOrder" Then
                        Select Case Trim(oDBDataSource.GetValue("U_TranType", pVal.Row - 1))
                            Case "A"
                                SboApplication.OpenForm(BoFormObjectEnum.fo_DeliveryNotes, "15", Trim(oDBDataSource.GetValue("U_SOrder", pVal.Row - 1)))
                            Case "B"
                                SboApplication.OpenForm(BoFormObjectEnum.fo_DeliveryNotesReturns, "16", Trim(oDBDataSource.GetValue("U_SOrder", pVal.Row - 1)))
                            Case "C"
                                SboApplication.OpenForm(BoFormObjectEnum.fo_GoodsReturns, "21", Trim(oDBDataSource.GetValue("U_SOrder", pVal.Row - 1)))
                            Case "D"
                                SboApplication.OpenForm(BoFormObjectEnum.fo_StockTransfers, "67", Trim(oDBDataSource.GetValue("U_SOrder", pVal.Row - 1)))
                            Case "E"
                                SboApplication.OpenForm(BoFormObjectEnum.fo_GoodsReceipt, "59", Trim(oDBDataSource.GetValue("U_SOrder", pVal.Row - 1)))
                            Case "F"
                                SboApplication.OpenForm(BoFormObjectEnum.fo_GoodsIssue, "60", Trim(oDBDataSource.GetValue("U_SOrder", pVal.Row - 1)))
                            Case "G"
                                SboApplication.OpenForm(BoFormObjectEnum.fo_GoodsIssue, "20", Trim(oDBDataSource.GetValue("U_SOrder", pVal.Row - 1)))
                        End Select
                    End If
                End If
            Case BoEventTypes.et_FORM_RESIZE
                oForm = SboApplication.Forms.Item(FormUID)

                ' Stretches the RECT frame to enclose Mat with a 5-pixel right margin and a
                ' 10-pixel bottom margin. Example: RECT.Left 5, Mat.Left 10, Mat.Width 500 give a
                ' width of 10 - 5 + 500 + 5 = 510, so RECT ends at 515, five pixels past Mat's
                ' right edge at 510.
                If pVal.BeforeAction = False And oForm.Visible = True Then
                    oForm.Items.Item("RECT").Width = oForm.Items.Item("Mat").Left - oForm.Items.Item("RECT").Left + oForm.Items.Item("Mat").Width + 5
                    oForm.Items.Item("RECT").Height = oForm.Items.Item("Mat").Top - oForm.Items.Item("RECT").Top + oForm.Items.Item("Mat").Height + 10
                End If
            Case BoEventTypes.et_CHOOSE_FROM_LIST
                ' After a business partner is chosen, code, name and contact are copied from the
                ' first selected row. Each copy has its own Try, so a failure on one field does
                ' not stop the other two.
                If pVal.ItemUID = "CardCode" AndAlso pVal.BeforeAction = False Then
                    Try
                        oForm.Items.Item("CardCode").Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CardCode", 0)
                    Catch ex As Exception

                    End Try
                    Try
                        oForm.Items.Item("CardName").Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CardName", 0)
                    Catch ex As Exception

                    End Try
                    Try
                        oForm.Items.Item("CntctCode").Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CntctPrsn", 0)
                    Catch ex As Exception

                    End Try
                End If
            Case BoEventTypes.et_CLICK
                ' Every click first binds oMatrix to Mat; branches that need another matrix
                ' reassign it.
                oMatrix = oForm.Items.Item("Mat").Specific
                '选择需要调整的单据
                If pVal.BeforeAction = False AndAlso pVal.ItemUID = "CopyFrom" Then
                    ' Picking source documents is allowed only in Add mode and only with a
                    ' customer code, because the picker's query filters by CardCode and TrnspCode.
                    If oForm.Mode <> BoFormMode.fm_ADD_MODE Then
                        SboApplication.SetStatusBarMessage("请在添加模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        BubbleEvent = False
                        Exit Sub
                    Else
                        If Trim(oForm.Items.Item("CardCode").Specific.String) = "" Then
                            SboApplication.SetStatusBarMessage("客户编码不能为空!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            oForm.Items.Item("CardCode").Click(BoCellClickType.ct_Regular)
                            BubbleEvent = False
                            Exit Sub
                        Else
                            Dim sCardcode1 As String = Trim(oForm.Items.Item("CardCode").Specific.String)
                            Dim sTrancode1 As String = Trim(oForm.Items.Item("TrnspCode").Specific.Selected.Value)

                            oDBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_MMSTDIS")
                            ' The stored procedure gets the card and transport codes plus a fixed
                            ' range from 1900-01-01 to 9999-01-01, so dates never narrow the
                            ' result. SqlValue doubles quotes, so a quote inside a code stays
                            ' inside the literal.
                            sSQL = " EXEC DJ_GetDocsByCardCode '" & SqlValue(sCardcode1) & "' ,'" & SqlValue(sTrancode1) & "','1900-01-01','9999-01-01'"
                            ' From here on oForm refers to the new picker form built from the
                            ' embedded XML resource, not to the document form. The writes that
                            ' follow in this branch land on the picker.
                            oForm = PublicClass.PublicFun.FormCreate(SboApplication, Assembly.GetExecutingAssembly().GetManifestResourceStream("MMS.第三方运费应付_单据选择.xml"), FormCount, "")
                            ' The pair is registered both ways: parent to child for the blocking
                            ' check at the top of ItemEvent, and child to parent in
                            ' Module_FormModuleHas.
                            Form_ModuleHas.Add(pVal.FormUID, oForm.UniqueID)
                            Module_FormModuleHas.Add(oForm.UniqueID, pVal.FormUID)
                            oForm.Items.Item("CardCode").Specific.String = sCardcode1
                            oForm.Items.Item("TrnspCode").Specific.String = sTrancode1
                            ' The procedure runs once through OleDb only to learn whether it
                            ' returns rows. When it does, it runs again through the grid's
                            ' DataTable to fill the picker, so it executes twice per CopyFrom
                            ' click. With no rows, the grid is cleared and a message shown.
                            oRows = Get_DataRow(sSQL, Connection, "")
                            oGrid = oForm.Items.Item("Grid").Specific
                            oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                            If oRows.Length > 0 Then
                                oDT_Temp = oForm.DataSources.DataTables.Item("DataTable")
                                oForm.DataSources.DataTables.Item(0).ExecuteQuery(sSQL)
                                ' The three internal columns are hidden by their result-set
                                ' captions. The Try keeps the picker usable when the result lacks
                                ' any of them.
                                Try
                                    oGrid.Columns.Item("类型编码").Visible = False
                                    oGrid.Columns.Item("单据日期").Visible = False
                                    oGrid.Columns.Item("单据内部编号").Visible = False
                                Catch ex As Exception

                                End Try
                            Else
                                SboApplication.SetStatusBarMessage("当前条件未找到数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                oGrid.DataTable.Clear()
                                BubbleEvent = False
                            End If
                        End If
                    End If
                ElseIf pVal.ItemUID = "Mat1" AndAlso pVal.BeforeAction = False Then
                    oMatrix = oForm.Items.Item("Mat1").Specific
                    ' A click on the column title reports row 0, and a click below the last line
                    ' reports a row past VisualRowCount. Only real lines reach
                    ' Item_Click_MatrixRow.
                    If pVal.Row > 0 And pVal.Row <= oMatrix.VisualRowCount Then
                        Item_Click_MatrixRow("Mat1", oForm, pVal.Row)
                    End If
                ElseIf pVal.ItemUID = "Approve2" Then
                    ' Final approval requires OK mode, meaning the form holds no unsaved edits, so
                    ' the approval applies to the saved record.
                    If oForm.Mode <> BoFormMode.fm_OK_MODE Then
                        SboApplication.SetStatusBarMessage("请在确定模式下执行此操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        BubbleEvent = False
                        Exit Sub
                    End If
                    oForm.Freeze(True)
                    ' LastAPPItem records the approval through Last_Approve. Only when it yields
                    ' True does App_LastAPPItem update @SJ_MMSTDIS and the fields get locked. The
                    ' freeze pair suppresses redraws while this happens.
                    If LastAPPItem(oForm) Then
                        App_LastAPPItem(SboApplication, oForm, "@SJ_MMSTDIS", Connection)
                        App_ItemStatus(False, oForm)
                    End If
                    oForm.Freeze(False)
                ElseIf pVal.ItemUID = "Approve" Then
                    If oForm.Mode <> BoFormMode.fm_OK_MODE Then
                        SboApplication.SetStatusBarMessage("请在确定模式下执行此操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        BubbleEvent = False
                        Exit Sub
                    End If

                    ' Ordinary approval step for the current approver. The fields are locked
                    ' afterwards whatever App_ApproveItem did.
                    PublicClass.PublicFun.App_ApproveItem(SboApplication, oForm, "@SJ_MMSTDIS", Connection, "")
                    App_ItemStatus(False, oForm)
                ElseIf pVal.ItemUID = "APSend" Then
                    ' The mode check runs in the before phase, where clearing BubbleEvent also
                    ' prevents the after phase. The send itself runs only after the click.
                    If pVal.BeforeAction = True Then
                        If oForm.Mode <> BoFormMode.fm_OK_MODE Then
                            SboApplication.SetStatusBarMessage("请在确定模式下执行此操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            BubbleEvent = False
                            Exit Sub
                        End If

                    End If
                    If pVal.BeforeAction = False Then
                        ' The fields lock only when APP_APSendItem reports that a workflow was
                        ' started or resumed.
                        If APP_APSendItem(SboApplication, oForm, "@SJ_MMSTDIS", Connection) Then
                            App_ItemStatus(False, oForm)
                        End If
                    End If
                ElseIf pVal.ItemUID = "REJ" Then
                    If oForm.Mode <> BoFormMode.fm_OK_MODE Then
                        SboApplication.SetStatusBarMessage("请在确定模式下执行此操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        BubbleEvent = False
                        Exit Sub
                    End If
                    ' Rejection is handled by APP_REJItem, and the fields are then locked, as with
                    ' Approve.
                    PublicClass.PublicFun.APP_REJItem(SboApplication, oForm, "@SJ_MMSTDIS", Connection)
                    App_ItemStatus(False, oForm)
                ElseIf pVal.BeforeAction = False AndAlso pVal.ItemUID = "Create" Then
                    ' Three checks run in order against the saved header row, not the screen:
                    ' status C means an invoice already exists, any status other than Y means the
                    ' document is not approved, and a U_DocUser other than the current user blocks
                    ' everyone but the creator. A null status becomes A through ISNULL, so it
                    ' passes the first check and fails the second.
                    sSQL = "SELECT TOP 1 1 FROM [@SJ_MMSTDIS]  WHERE DocEntry = '" & SqlValue(Trim(oForm.Items.Item("DocEntry").Specific.String)) & "' AND ISNULL(U_Status,'A') = 'C' "
                    RecordSet = PublicClass.PublicFun.Get_DataRow(sSQL, Connection, "")
                    If RecordSet.Length > 0 Then
                        SboApplication.SetStatusBarMessage("单据已创建发票，不允许执行此操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        BubbleEvent = False
                        Exit Sub
                    End If
                    sSQL = "SELECT TOP 1 1 FROM [@SJ_MMSTDIS]  WHERE DocEntry = '" & SqlValue(Trim(oForm.Items.Item("DocEntry").Specific.String)) & "' AND ISNULL(U_Status,'A') <> 'Y' "
                    RecordSet = PublicClass.PublicFun.Get_DataRow(sSQL, Connection, "")
                    If RecordSet.Length > 0 Then
                        SboApplication.SetStatusBarMessage("只有已批准的单据才可以创建发票!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        BubbleEvent = False
                        Exit Sub
                    End If
                    sSQL = "SELECT TOP 1 1 FROM [@SJ_MMSTDIS]  WHERE DocEntry = '" & SqlValue(Trim(oForm.Items.Item("DocEntry").Specific.String)) & "' AND ISNULL(U_DocUser,'') <> '" & SqlValue(Trim(sSysUserName)) & "' "
                    RecordSet = PublicClass.PublicFun.Get_DataRow(sSQL, Connection, "")
                    If RecordSet.Length > 0 Then
                        SboApplication.SetStatusBarMessage("只有单据的创建者才可以生成发票!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        BubbleEvent = False
                        Exit Sub
                    End If
                    If oForm.Mode <> BoFormMode.fm_OK_MODE Then
                        SboApplication.SetStatusBarMessage("请在确定模式下执行此操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        BubbleEvent = False
                        Exit Sub
                    Else
                        ' The invoice is created only when the user answers Yes in the
                        ' confirmation box built by Set_MsgBox.
                        Dim sInfo_Title = "确认费用并创建应收发票?"
                        Dim sInfo_Title1 = "Do you want to delete this record?"
                        If PublicClass.PublicFun.Set_MsgBox(SboApplication, SBOLanguage, sInfo_Title, sInfo_Title1 _
                            , "是", "否", "Yes", "No") = True Then
                            '需要选择相关的 供应商编号，供应商类型，及对应的物料信息
                            '获取当前业务伙伴的
                            sSQL = "select isnull(ECVatGroup,'') 税码 ,isnull(PlngGroup,'') [服务科目] from OCRD where CardCode = '" & SqlValue(Trim(oForm.Items.Item("CardCode").Specific.string)) & "'"
                            ' Reads the partner's ECVatGroup as the line's tax code and PlngGroup
                            ' as its G/L account. If either is blank, creation stops. If no OCRD
                            ' row matches CardCode, the Else below reports an invalid code.
                            oRows = PublicClass.PublicFun.Get_DataRow(sSQL, Connection, "")
                            If oRows.Length > 0 Then
                                If Trim(oRows(0)(0)) = "" Or Trim(oRows(0)(1)) = "" Then
                                    SboApplication.SetStatusBarMessage("请在业务伙伴主数据维护当前业务伙伴的税码，及 对应的服务科目!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                    BubbleEvent = False
                                    Exit Sub
                                End If
                                ' SetCompany(True, …) runs before StartTransaction so the DI
                                ' company is available. The same connection is closed and released
                                ' after the commit below.
                                PublicClass.PublicFun.SetCompany(True, SboApplication, SboCompany)
                                SboCompany.StartTransaction()
                                Try
                                    ' Builds a service-type purchase invoice dated now, with a
                                    ' single line. The line's tax-inclusive price is the form's
                                    ' DocTotal text, converted by Visual Basic, so a DocTotal of
                                    ' 200.5 becomes a gross line price of 200.5.
                                    oInvoice = SboCompany.GetBusinessObject(BoObjectTypes.oPurchaseInvoices)
                                    oInvoice.CardCode = Trim(oForm.Items.Item("CardCode").Specific.string)
                                    oInvoice.DocType = BoDocumentTypes.dDocument_Service
                                    oInvoice.DocDate = Now
                                    oInvoice.DocDueDate = Now
                                    oInvoice.TaxDate = Now
                                    oInvoice.Comments = "基于 第三方应付 " & Trim(oForm.Items.Item("DocEntry").Specific.String) & "."
                                    oMatrix = oForm.Items.Item("Mat").Specific
                                    oInvoice.Lines.ItemDescription = "第三方运费"
                                    oInvoice.Lines.PriceAfterVAT = oForm.Items.Item("DocTotal").Specific.string
                                    ' These user fields link the invoice line back to this
                                    ' document. U_BaseLine is fixed at -1 because the one line is
                                    ' built from the header total, not from any row of Mat.
                                    oInvoice.Lines.UserFields.Fields.Item("U_BaseEntry").Value = Trim(oForm.Items.Item("DocEntry").Specific.String)
                                    oInvoice.Lines.UserFields.Fields.Item("U_BaseLine").Value = "-1"
                                    oInvoice.Lines.UserFields.Fields.Item("U_BaseType").Value = "SJ_MMSTDIS"
                                    oInvoice.Lines.AccountCode = Trim(oRows(0)(1))
                                    oInvoice.Lines.VatGroup = Trim(oRows(0)(0))
                                    oInvoice.Lines.Add()
                                    Dim iErrorCode As Integer, sErrorMsg As String
                                    Dim sMaxDocEntry As String = "", sQuery As String = ""
                                    ' Add returns 0 on success; on failure, GetLastError supplies
                                    ' the message shown. On success, GetNewObjectCode gives the
                                    ' new invoice key, which is stored in U_PurInvo together with
                                    ' status C. A later Create click then stops at the status C
                                    ' check.
                                    If oInvoice.Add <> 0 Then
                                        sErrorMsg = ""
                                        SboCompany.GetLastError(iErrorCode, sErrorMsg)
                                        SboApplication.SetStatusBarMessage("创建失败!  " & sErrorMsg, BoMessageTime.bmt_Short, True)
                                        Exit Sub
                                    Else
                                        SboCompany.GetNewObjectCode(sMaxDocEntry)
                                        sQuery = "UPDATE [@SJ_MMSTDIS] SET U_Status = 'C',U_PurInvo = '" & SqlValue(sMaxDocEntry) & "' WHERE DocEntry = '" & SqlValue(Trim(oForm.Items.Item("DocEntry").Specific.String)) & "'"
                                        PublicClass.PublicFun.RecordSet(sQuery, Connection, "")
                                    End If

                                    ' After the commit, SboCompany is disconnected and set to
                                    ' Nothing, so any later DI call needs SetCompany again. Menu
                                    ' 1304 reloads the record so the form shows status C.
                                    SboCompany.EndTransaction(BoWfTransOpt.wf_Commit)

                                    If SboCompany.Connected Then
                                        SboCompany.Disconnect()
                                    End If
                                    SboCompany = Nothing
                                    GC.Collect()
                                    SboApplication.ActivateMenuItem(1304)
                                    SboApplication.MessageBox("操作完毕!", 1, "Ok", "", "")
                                Catch ex As Exception
                                    ' Any exception thrown after StartTransaction rolls back the
                                    ' DI transaction, shows the exception text and cancels the
                                    ' event.
                                    SboCompany.EndTransaction(BoWfTransOpt.wf_RollBack)
                                    SboApplication.SetStatusBarMessage("ex - " & ex.Message & "!", BoMessageTime.bmt_Short, True)
                                    BubbleEvent = False
                                End Try
                            Else
                                SboApplication.SetStatusBarMessage("无效的供应商编码!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If
                        End If
                    End If
                End If
        End Select

    End Sub
    ''' <summary>
    ''' Dispatches standard menu IDs for the active form. 1282 (Add), 1281 (Find), 1293 (Delete Row)
    ''' and 1284 (Cancel) get custom handling, 1292 (Add Row) returns at once, and other menus pass
    ''' through. Every branch works on Forms.ActiveForm.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.ActiveForm
        If pVal.MenuUID = "1282" Then
            Menu_Add(pVal)
        ElseIf pVal.MenuUID = "1281" Then
            Menu_Find(pVal)
        ElseIf pVal.MenuUID = "1292" Then
            Exit Sub
        ElseIf pVal.MenuUID = "1293" Then
            Menu_DelRow(pVal, BubbleEvent)
        ElseIf pVal.MenuUID = "1284" Then
            Dim sSQL As String = ""
            ' When the user picks Cancel directly rather than through an inner event, SAP's
            ' standard cancel is suppressed. Only the custom steps below then change the record,
            ' and all of them run in the before phase.
            If Not pVal.InnerEvent Then BubbleEvent = False
            If pVal.BeforeAction Then
                If oForm.Mode <> BoFormMode.fm_OK_MODE Then
                    SboApplication.SetStatusBarMessage("请在确定模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                    BubbleEvent = False
                    Exit Sub
                End If
                ' Before the prompt, three statuses block cancelling: C (invoice created), D
                ' (already cancelled) and Y (approved). Any other status, such as N, R or Z, may
                ' be cancelled.
                sSQL = "SELECT TOP 1 1 FROM [@SJ_MMSTDIS]  WHERE DocEntry = '" & SqlValue(Trim(oForm.Items.Item("DocEntry").Specific.String)) & "' AND ISNULL(U_Status,'N') = 'C' "
                RecordSet = PublicClass.PublicFun.Get_DataRow(sSQL, Connection, "")
                If RecordSet.Length > 0 Then
                    SboApplication.SetStatusBarMessage("单据已结算，不允许执行此操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                    BubbleEvent = False
                    Exit Sub
                End If
                sSQL = "SELECT TOP 1 DocEntry FROM [@SJ_MMSTDIS] WHERE DocEntry = '" & SqlValue(Trim(oForm.Items.Item("DocEntry").Specific.String)) & "' AND U_Status = 'D'"
                RecordSet = PublicClass.PublicFun.Get_DataRow(sSQL, Connection, "")
                If RecordSet.Length > 0 Then
                    SboApplication.SetStatusBarMessage("当单据已经取消，不允许重复操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                    BubbleEvent = False
                    Exit Sub
                End If
                sSQL = "SELECT TOP 1 DocEntry FROM [@SJ_MMSTDIS] WHERE DocEntry = '" & SqlValue(Trim(oForm.Items.Item("DocEntry").Specific.String)) & "' AND U_Status = 'Y'"
                RecordSet = PublicClass.PublicFun.Get_DataRow(sSQL, Connection, "")
                If RecordSet.Length > 0 Then
                    SboApplication.SetStatusBarMessage("当单据已经审批，不允许重复操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                    BubbleEvent = False
                    Exit Sub
                End If
                ' Cancelling proceeds only on Yes; No clears BubbleEvent and stops.
                Dim sInfo_Title = "确认要取消改单据?"
                Dim sInfo_Title1 = "Do you want to delete this record?"
                If PublicClass.PublicFun.Set_MsgBox(SboApplication, SBOLanguage, sInfo_Title, sInfo_Title1 _
                    , "是", "否", "Yes", "No") = True Then
                Else
                    BubbleEvent = False
                    Exit Sub
                End If
                Try
                    oForm.Freeze(True)
                    Dim sDocNum As String = Trim(oForm.Items.Item("DocNum").Specific.String)
                    Dim DocEntry As String = Trim(oForm.Items.Item("DocEntry").Specific.String)
                    ' One batch sets the header status to D and resets u_IsZY to N on every source
                    ' document listed in the lines. The table follows U_TranType: A ODLN, B ORDN,
                    ' C ORPD, D OWTR, E OIGN, F OIGE, G OPDN. Example: a line with type A and
                    ' U_SOrder 105 resets ODLN row 105. Lines with a null U_SOrder are skipped.
                    sSQL = "UPDATE [@SJ_MMSTDIS]  SET U_Status = 'D' WHERE DocEntry = '" & SqlValue(DocEntry) & "' "

                    sSQL = sSQL + "update ODLN set u_IsZY = 'N' where DocEntry in (select U_SOrder from [@SJ_MMSTDIS1] where DocEntry = '" & SqlValue(DocEntry) & "' and U_TranType = 'A' and U_SOrder is Not null) " + vbCrLf +
                                    "update ORDN set u_IsZY = 'N' where DocEntry in (select U_SOrder from [@SJ_MMSTDIS1] where DocEntry = '" & SqlValue(DocEntry) & "' and U_TranType = 'B' and U_SOrder is Not null)" + vbCrLf +
                                    "update ORPD set u_IsZY = 'N' where DocEntry in (select U_SOrder from [@SJ_MMSTDIS1] where DocEntry = '" & SqlValue(DocEntry) & "' and U_TranType = 'C' and U_SOrder is Not null)" + vbCrLf +
                                    "update OWTR set u_IsZY = 'N' where DocEntry in (select U_SOrder from [@SJ_MMSTDIS1] where DocEntry = '" & SqlValue(DocEntry) & "' and U_TranType = 'D' and U_SOrder is Not null)" + vbCrLf +
                                    "update OIGN set u_IsZY = 'N' where DocEntry in (select U_SOrder from [@SJ_MMSTDIS1] where DocEntry = '" & SqlValue(DocEntry) & "' and U_TranType = 'E' and U_SOrder is Not null)" + vbCrLf +
                                    "update OIGE set u_IsZY = 'N' where DocEntry in (select U_SOrder from [@SJ_MMSTDIS1] where DocEntry = '" & SqlValue(DocEntry) & "' and U_TranType = 'F' and U_SOrder is Not null)" + vbCrLf +
                                    "update OPDN set u_IsZY = 'N' where DocEntry in (select U_SOrder from [@SJ_MMSTDIS1] where DocEntry = '" & SqlValue(DocEntry) & "' and U_TranType = 'G' and U_SOrder is Not null)"

                    ' A failing batch is only reported with a generic message. Finally always
                    ' unfreezes and activates 1304, so the form reloads and shows whatever status
                    ' was saved.
                    PublicClass.PublicFun.RecordSet(sSQL, Connection, "")
                    SboApplication.SetStatusBarMessage("取消单据成功!", SAPbouiCOM.BoMessageTime.bmt_Short, False)

                Catch Ex As Exception
                    SboApplication.SetStatusBarMessage("取消失败，请核对取消结果!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                Finally
                    oForm.Freeze(False)
                    SboApplication.ActivateMenuItem("1304")

                End Try
            End If
        End If
    End Sub
    ''' <summary>
    ''' Once Find mode is active, Add is enabled and Find disabled. Menu_Add does the reverse, so
    ''' only one of the two is offered at a time.
    ''' </summary>
    Private Sub Menu_Find(ByRef pVal As SAPbouiCOM.MenuEvent)
        If pVal.BeforeAction = False Then
            Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.ActiveForm
            oForm.EnableMenu("1282", True)
            oForm.EnableMenu("1281", False)
        End If
    End Sub
    ''' <summary>
    ''' After the blank record appears, the fields are unlocked and Set_FormData fills the defaults,
    ''' all inside one freeze.
    ''' </summary>
    Private Sub Menu_Add(ByRef pVal As SAPbouiCOM.MenuEvent)
        If pVal.BeforeAction = False Then
            Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.ActiveForm
            oForm.Freeze(True)
            oForm.EnableMenu("1282", False)
            oForm.EnableMenu("1281", True)
            App_ItemStatus(True, oForm)
            Set_FormData(oForm)
            oForm.Freeze(False)
        End If
    End Sub
    ''' <summary>
    ''' Inserts a blank line right after the first selected matrix row. Example: selecting row 2
    ''' inserts data-source record 2, shown as matrix row 3, whose CardCode cell then receives
    ''' focus.
    ''' </summary>
    Private Sub Menu_AddRow(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.ActiveForm
        If pVal.BeforeAction = False Then
            Dim SelectedRow As Integer
            Dim oMatrix As SAPbouiCOM.Matrix
            Dim oDBDataSource As SAPbouiCOM.DBDataSource
            oMatrix = oForm.Items.Item("Mat").Specific
            ' The matrix is flushed first so that on-screen edits survive the LoadFromDataSource
            ' in Finally.
            oMatrix.FlushToDataSource()
            SelectedRow = oMatrix.GetNextSelectedRow(0, BoOrderType.ot_SelectionOrder)
            ' GetNextSelectedRow returns -1 when nothing is selected, so the user is asked to
            ' select a row first.
            If SelectedRow > 0 Then
                oDBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_MMSWQCF1")

                Try
                    oForm.Freeze(True)
                    ' The new record's text fields are set to empty strings and its amount and
                    ' quantity fields to 0, so it starts blank.
                    oDBDataSource.InsertRecord(SelectedRow)
                    oDBDataSource.SetValue("U_CateA", SelectedRow, "")
                    oDBDataSource.SetValue("U_CateB", SelectedRow, "")
                    oDBDataSource.SetValue("U_CardCode", SelectedRow, "")
                    oDBDataSource.SetValue("U_CardName", SelectedRow, "")
                    oDBDataSource.SetValue("U_BZFee", SelectedRow, 0)
                    oDBDataSource.SetValue("U_Qty", SelectedRow, 0)
                    oDBDataSource.SetValue("U_SVolume", SelectedRow, 0)
                    oDBDataSource.SetValue("U_SFee", SelectedRow, 0)
                    oDBDataSource.SetValue("U_ESFee", SelectedRow, 0)
                Catch ex As Exception

                Finally
                    oMatrix.LoadFromDataSource()
                    Try
                        oMatrix.Columns.Item("CardCode").Cells.Item(SelectedRow + 1).Click(BoCellClickType.ct_Regular, 0)
                    Catch ex As Exception

                    End Try
                    ' Changing lines on a saved record switches the form to Update mode, so the
                    ' main button saves the change.
                    If oForm.Mode = BoFormMode.fm_OK_MODE Then
                        oForm.Mode = BoFormMode.fm_UPDATE_MODE
                    End If
                    oForm.Freeze(False)
                End Try
            Else
                SboApplication.SetStatusBarMessage("请先选中一行!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                BubbleEvent = False
            End If
        End If
    End Sub
    Private Sub Menu_DelRow(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.ActiveForm
        Dim oMatrix As SAPbouiCOM.Matrix
        oMatrix = oForm.Items.Item("Mat").Specific

        ' In the before phase the user confirms, and only a document in status N may lose lines.
        ' Either refusal clears BubbleEvent, which stops the standard delete.
        If pVal.BeforeAction = True Then
            If PublicClass.PublicFun.Set_MsgBox(SboApplication, SBOLanguage, "确认要删除该行?", "Do you want to delete this record?" _
                , "是", "否", "Yes", "No") = True Then

                If Trim(oForm.Items.Item("Status").Specific.Selected.value) <> "N" Then
                    SboApplication.SetStatusBarMessage("只能删除计划状态的单据行!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                    BubbleEvent = False
                    Exit Sub
                End If

            Else
                BubbleEvent = False
            End If
        Else
            Try
                oForm.Freeze(True)
                ' The after phase removes the selected line from @SJ_MMSTDIS1 through
                ' Menu_Del_MatRow, passing U_SOrder as its column argument.
                PublicClass.PublicFun.Menu_Del_MatRow("@SJ_MMSTDIS1", "Mat", oForm, "U_SOrder", True, "")
                Try
                    ' DocTotal is rebuilt as the sum of DocFee over the remaining rows, skipping
                    ' blank cells: 120.5, blank and 79.5 give 200. A non-numeric cell makes CDbl
                    ' throw; the Catch swallows it and DocTotal keeps its old value.
                    Dim dblTotalFee As Double = 0
                    Dim iCount As Integer
                    iCount = oMatrix.VisualRowCount
                    For i As Integer = 1 To iCount
                        If Trim(oMatrix.Columns.Item("DocFee").Cells.Item(i).Specific.String) <> "" Then
                            dblTotalFee = dblTotalFee + CDbl(oMatrix.Columns.Item("DocFee").Cells.Item(i).Specific.String)
                        End If
                    Next
                    oForm.Items.Item("DocTotal").Specific.String = dblTotalFee.ToString
                Catch ex As Exception

                End Try
            Catch ex As Exception

            Finally
                oForm.Freeze(False)
            End Try

        End If

    End Sub
    ''' <summary>
    ''' Builds the form from the embedded XML resource named by docFormXml in the before phase of
    ''' the menu event, then shows it. Superusers always get defaults.
    ''' </summary>
    Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean,
                       ByVal docFormXml As String, ByVal bModule As Boolean)
        Dim oXmlDoc As New XmlDocument()
        Dim oForm As SAPbouiCOM.Form
        If pVal.BeforeAction = True Then
            oForm = PublicClass.PublicFun.FormCreate(SboApplication, Assembly.GetExecutingAssembly().GetManifestResourceStream(docFormXml), FormCount, "")

            ' For other users, the MPS_WQCF right decides. F gives all modes plus defaults. Any
            ' other value opens the form in OK mode limited to View and Find, and skips
            ' Set_FormData, so no defaults are filled.
            If PublicClass.PublicFun.Check_IsSuperUser(SboApplication.Company.UserName, Connection) = False Then
                '开始检查当前用户的权限
                If PublicClass.PublicFun.Get_FormRight("MPS_WQCF", SboApplication.Company.UserName, Connection) = "F" Then
                    oForm.SupportedModes = BoAutoFormMode.afm_All
                    Set_FormData(oForm)
                Else
                    oForm.Mode = BoFormMode.fm_OK_MODE
                    oForm.SupportedModes = BoAutoFormMode.afm_View
                    oForm.SupportedModes += BoAutoFormMode.afm_Find
                End If
            Else
                Set_FormData(oForm)
            End If
            oForm.Visible = True
        End If
    End Sub
    ''' <summary>
    ''' Resets the form for a new document. It clears the lines, puts the logged-in user into User,
    ''' sets TaxDate through Set_ItemValue with 0, and refills the TrnspCode choices from OSHP rows
    ''' with U_Type A or B. It also hides all five workflow buttons and returns to folder F1 and
    ''' pane 1. Errors are swallowed, and the freeze is always released.
    ''' </summary>
    Private Sub Set_FormData(ByVal oForm As SAPbouiCOM.Form)
        Dim sSQL As String = ""
        Try
            oForm.Freeze(True)
            Dim oMatrix As SAPbouiCOM.Matrix
            oMatrix = oForm.Items.Item("Mat").Specific
            oMatrix.Clear()
            PublicClass.PublicFun.Set_ItemValue("User", oForm, sSysUserName, "WL_XL")
            PublicClass.PublicFun.Set_ItemValue("TaxDate", oForm, 0, "WL_XL")
            sSQL = "SELECT TrnspCode,TrnspName FROM OSHP WHERE U_Type = 'A' or  U_Type = 'B' "
            PublicClass.PublicFun.Set_ComboxValue(sSQL, oForm, "TrnspCode", Connection, "")
            oForm.Items.Item("Approve").Visible = False
            oForm.Items.Item("Approve2").Visible = False
            oForm.Items.Item("Cancel").Visible = False
            oForm.Items.Item("APSend").Visible = False
            oForm.Items.Item("REJ").Visible = False
            oForm.Items.Item("F1").Click(BoCellClickType.ct_Regular)
            oForm.PaneLevel = 1
        Catch ex As Exception

        Finally
            oForm.Freeze(False)
        End Try
    End Sub
    ''' <summary>
    ''' Enables or disables the matrix and the header fields together. Focus moves to WL_XL first
    ''' because the UI API will not disable the item that currently has focus.
    ''' </summary>
    Private Sub App_ItemStatus(ByVal bBoolean As Boolean, ByVal oForm As SAPbouiCOM.Form)
        oForm.Freeze(True)
        oForm.Items.Item("WL_XL").Click(BoCellClickType.ct_Regular)
        oForm.Items.Item("Mat").Enabled = bBoolean
        oForm.Items.Item("CardCode").Enabled = bBoolean
        oForm.Items.Item("CardName").Enabled = bBoolean
        oForm.Items.Item("TrnspCode").Enabled = bBoolean
        oForm.Items.Item("DueDate").Enabled = bBoolean
        oForm.Items.Item("DocDate").Enabled = bBoolean
        oForm.Items.Item("Remark").Enabled = bBoolean
        oForm.Items.Item("APUser").Enabled = bBoolean
        oForm.Items.Item("CntctCode").Enabled = bBoolean
        oForm.Freeze(False)
    End Sub
    ''' <summary>
    ''' Records the final approval and reports success to the Approve2 branch. Unless Last_Approve
    ''' throws, the result is True, so App_LastAPPItem always follows.
    ''' </summary>
    Private Function LastAPPItem(ByVal oForm As SAPbouiCOM.Form) As Boolean
        Dim oDBDataSource As SAPbouiCOM.DBDataSource
        Dim oMatrix As SAPbouiCOM.Matrix
        Dim sRemark As String = ""

        LastAPPItem = True
        oForm.Freeze(True)
        oMatrix = oForm.Items.Item("Mat").Specific
        oDBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_MMSTDIS1")
        ' Flushing copies pending matrix edits into @SJ_MMSTDIS1 before Last_Approve runs.
        oMatrix.FlushToDataSource()
        Last_Approve(oForm.TypeEx, oForm.Items.Item("DocNum").Specific.string, sSysUserName _
                              , sRemark, Connection)
        oForm.Freeze(False)

        LastAPPItem = LastAPPItem
    End Function
    ''' <summary>
    ''' bBoolean is applied to the header fields first. App_Approve_SetItemStatus then decides for
    ''' the current user, and App_ItemStatus sets most of the same items again. The final state of
    ''' the overlapping items therefore comes from that check, not from bBoolean.
    ''' </summary>
    Private Sub SetItemStatus(ByVal bBoolean As Boolean, ByVal oForm As SAPbouiCOM.Form)
        oForm.Items.Item("WL_XL").Click(BoCellClickType.ct_Regular)
        oForm.Items.Item("Mat").Enabled = bBoolean
        oForm.Items.Item("CardCode").Enabled = bBoolean
        oForm.Items.Item("CardName").Enabled = bBoolean
        oForm.Items.Item("TrnspCode").Enabled = bBoolean
        oForm.Items.Item("DueDate").Enabled = bBoolean
        oForm.Items.Item("DocDate").Enabled = bBoolean
        oForm.Items.Item("Remark").Enabled = bBoolean
        ' App_ItemStatus also covers APUser and CntctCode, which the lines above do not touch.
        If PublicClass.PublicFun.App_Approve_SetItemStatus(sSysUserName, oForm, Connection) = True Then
            App_ItemStatus(True, oForm)
        Else
            App_ItemStatus(False, oForm)
        End If
    End Sub
    ''' <summary>
    ''' Starts a new approval flow for status N or resumes a rejected one for status R. Any other
    ''' status changes nothing and returns False. True means workflow rows were written and U_Status
    ''' set to Z.
    ''' </summary>
    Private Function APP_APSendItem(ByVal SBO_Application As SAPbouiCOM.Application, ByVal oForm As SAPbouiCOM.Form, ByVal sTableName As String,
                                               ByVal Connection As OleDb.OleDbConnection) As Boolean
        Dim sSql, sSql1 As String
        Dim iDocEntry As Integer = oForm.Items.Item("DocNum").Specific.string
        Dim RecordSet1 As System.Data.DataRow()
        Dim oDBDataSource As SAPbouiCOM.DBDataSource
        Dim isApprove As Boolean = False
        Dim APLevel As String = ""
        Dim sAPUser As String = ""
        Dim sHead As String = ""
        Dim sApprover As String = ""


        APP_APSendItem = False
        Dim sUserID As String = PublicClass.PublicFun.Get_UserID(SBO_Application.Company.UserName, Connection)
        oDBDataSource = oForm.DataSources.DBDataSources.Item(sTableName)

        If Trim(oDBDataSource.GetValue("U_Status", 0)) = "N" Then
            ' Any line with U_DiffPerc above 30 selects the template for the wider approval;
            ' otherwise the other template is used. Example: lines at 12 and 35 pick the first
            ' template, while lines at 12 and 30 pick the second. Both templates must also list
            ' the document's User in @sj_mmsappr2.
            sSql1 = "select top 1 1 from [@SJ_MMSTDIS1] where docentry = '" & SqlValue(Trim(oForm.Items.Item("DocEntry").Specific.String)) & "' and U_DiffPerc > 30"
            RecordSet1 = PublicClass.PublicFun.RecordSet(sSql1, Connection, "")
            If RecordSet1.Length > 0 Then
                sSql = "select top 1 t1.DocEntry, t1.U_AppName from " & vbLf &
                    " [@sj_mmsappr] t1 left join [@sj_mmsappr2] t2 on t1.docentry = t2.docentry " & vbLf &
                    " where  isnull(t1.u_active,'') = 'Y' and  t1.u_formtype = '" & oForm.TypeEx & "' and t2.U_AUcode = N'" & SqlValue(oForm.Items.Item("User").Specific.string) & _
                        "' and t1.u_appName = '第三方运费储运+财务审批' "
            Else
                sSql = "select top 1 t1.DocEntry, t1.U_AppName from " & vbLf &
                    " [@sj_mmsappr] t1 left join [@sj_mmsappr2] t2 on t1.docentry = t2.docentry " & vbLf &
                    " where  isnull(t1.u_active,'') = 'Y' and  t1.u_formtype = '" & oForm.TypeEx & "' and t2.U_AUcode = N'" & SqlValue(oForm.Items.Item("User").Specific.string) & _
                        "' and t1.u_appName = '第三方运费储运审批' "
            End If

            RecordSet1 = PublicClass.PublicFun.RecordSet(sSql, Connection, "")
            If RecordSet1.Length > 0 Then
                ' The template key and name are kept for the TempleCode and TempleName columns of
                ' the workflow rows written later.
                sHead = RecordSet1(0)(0)
                sApprover = RecordSet1(0)(1)
                sSql = " select   isnull(t2.U_AUcode,''), t2.u_aplevel,t2.u_aukey, t2.U_APType ,t2.U_APSQL from " & vbLf &
                " [@sj_mmsappr] t1 left join [@sj_mmsappr1] t2 on t1.docentry = t2.docentry " & vbLf &
                " where  isnull(t1.u_active,'') = 'Y' and  t1.u_formtype = '" & oForm.TypeEx & "' and t2.U_AUcode <> '' and t2.u_aplevel >  ''" & _
                    " and t1.DocEntry = '" & SqlValue(RecordSet1(0)(0)) & "'" & " order by t2.u_aplevel "

                ' Loads the template's level lines that have both an approver code and a level,
                ' ordered by level.
                RecordSet1 = PublicClass.PublicFun.RecordSet(sSql, Connection, "")
                If RecordSet1.Length > 0 Then
                    ' Collects the approvers of the first qualifying level only. Example: rows
                    ' (u1, level 1), (u2, level 1), (u3, level 2) give APUser "u1,u2," and APLevel
                    ' 1. Reaching u3 writes these values and exits. Lines whose APType is neither
                    ' Y nor N are ignored.
                    For i As Integer = 0 To RecordSet1.Length - 1
                        '有效的 审批体系
                        If RecordSet1(i)(3) = "Y" Then
                            If APLevel = "" Then
                                sAPUser = sAPUser + RecordSet1(i)(0) + ","
                                APLevel = RecordSet1(i)(1)
                                oForm.Items.Item("APUser").Specific.string = sAPUser
                                oForm.Items.Item("APLevel").Specific.string = APLevel
                                isApprove = True
                            Else
                                If APLevel <> "" Then

                                    If APLevel <> RecordSet1(i)(1) Then
                                        oForm.Items.Item("APUser").Specific.string = sAPUser
                                        oForm.Items.Item("APLevel").Specific.string = APLevel
                                        isApprove = True
                                        Exit For
                                    Else
                                        If APLevel = RecordSet1(i)(1) Then
                                            sAPUser = sAPUser + RecordSet1(i)(0) + ","
                                            APLevel = RecordSet1(i)(1)
                                            oForm.Items.Item("APUser").Specific.string = sAPUser
                                            oForm.Items.Item("APLevel").Specific.string = APLevel
                                            isApprove = True
                                        End If
                                    End If
                                End If
                            End If
                        ElseIf RecordSet1(i)(3) = "N" Then

                            ' A conditional line (APType N) runs its U_APSQL with every $ replaced
                            ' by DocNum. The line qualifies only when the first column of the
                            ' first row reads true, ignoring case. If the query fails, Approve2 is
                            ' shown and the function returns False with nothing written.
                            Dim sSQL_temp As String = RecordSet1(i)(4)
                            sSQL_temp = sSQL_temp.Replace("$", oForm.Items.Item("DocNum").Specific.string)
                            Dim rows As System.Data.DataRow()
                            Try
                                rows = PublicClass.PublicFun.RecordSet(sSQL_temp, Connection, "")
                            Catch ex As Exception
                                oForm.Items.Item("Approve2").Visible = True
                                Exit Function
                            End Try
                            If rows(0)(0).ToString.ToLower = "true" Then
                                If APLevel = "" Then
                                    sAPUser = sAPUser + RecordSet1(i)(0) + ","
                                    APLevel = RecordSet1(i)(1)
                                    oForm.Items.Item("APUser").Specific.string = sAPUser
                                    oForm.Items.Item("APLevel").Specific.string = APLevel
                                    isApprove = True
                                Else
                                    If APLevel <> "" Then
                                        If APLevel <> RecordSet1(i)(1) Then
                                            oForm.Items.Item("APUser").Specific.string = sAPUser
                                            oForm.Items.Item("APLevel").Specific.string = APLevel
                                            isApprove = True
                                            Exit For
                                        Else
                                            If APLevel = RecordSet1(i)(1) Then
                                                sAPUser = sAPUser + RecordSet1(i)(0) + ","
                                                APLevel = RecordSet1(i)(1)
                                                oForm.Items.Item("APUser").Specific.string = sAPUser
                                                oForm.Items.Item("APLevel").Specific.string = APLevel
                                                isApprove = True
                                            End If
                                        End If
                                    End If

                                End If
                            End If
                        End If

                    Next

                    If isApprove Then
                        ' AppDoc is computed in the same batch as the current maximum plus one.
                        ' That AppDoc number goes into both the SJ_MMSAPPS row and the
                        ' SJ_MMSAPPSLogo row, as do approvers, level, creator, template and
                        ' remark.
                        sSql = " declare @MaxID as int  " & vbLf &
                               " select @MaxID = isnull(max([AppDoc]),0) + 1 from  [SJ_MMSAPPS]  " & vbLf &
                               "INSERT INTO [SJ_MMSAPPS]([AppDoc],[CrtDate],[ObjType],[BaseEntry],[BaseStatus] " & vbLf &
                               " ,[AppUser],[AppLevel],[CrtUser],[TempleCode],[TempleName],[Memo],[AppDsc],[IsOpen]) " & vbLf &
                               " values(@MaxID,GetDate(), '" & SqlValue(oForm.TypeEx) & "','" & SqlValue(oForm.Items.Item("DocNum").Specific.string) & "',N'待审批' " & vbLf &
                               " , N'" & SqlValue(oForm.Items.Item("APUser").Specific.string) & "' , '" & SqlValue(oForm.Items.Item("APLevel").Specific.string) & "'" & vbLf &
                               " , N'" & SqlValue(oForm.Items.Item("User").Specific.string) & "','" & SqlValue(sHead) & "' ,N'" & SqlValue(sApprover) & "', N'" & SqlValue(oForm.Items.Item("Remark").Specific.string) & "', N'" & SqlValue(oForm.Title & "-审批") & "',N'N') " & vbLf &
                               "INSERT INTO [SJ_MMSAPPSLogo]([AppDoc],[CrtDate],[ObjType],[BaseEntry],[BaseStatus] " & vbLf &
                               " ,[AppUser],[AppLevel],[CrtUser],[TempleCode],[TempleName],[Memo],[AppDsc],[IsOpen]) " & vbLf &
                               " values(@MaxID,GetDate(), '" & SqlValue(oForm.TypeEx) & "','" & SqlValue(oForm.Items.Item("DocNum").Specific.string) & "',N'待审批' " & vbLf &
                               " , N'" & SqlValue(oForm.Items.Item("APUser").Specific.string) & "' , '" & SqlValue(oForm.Items.Item("APLevel").Specific.string) & "'" & vbLf &
                               " , N'" & SqlValue(oForm.Items.Item("User").Specific.string) & "','" & SqlValue(sHead) & "' ,N'" & SqlValue(sApprover) & "', N'" & SqlValue(oForm.Items.Item("Remark").Specific.string) & "', N'" & SqlValue(oForm.Title & "-审批") & "',N'N') "
                        PublicClass.PublicFun.RecordSet(sSql, Connection, "")
                        ' The status is changed on the data source. Switching to Update mode and
                        ' clicking item 1 then saves it, so Z reaches the database.
                        oDBDataSource.SetValue("U_Status", 0, "Z")
                        SBO_Application.MessageBox("单据已触发审批流程!", 1, "确定", "", "")
                        oForm.Items.Item("APSend").Visible = False
                        oForm.Items.Item("Approve").Visible = False
                        oForm.Mode = BoFormMode.fm_UPDATE_MODE
                        oForm.Items.Item("1").Click(BoCellClickType.ct_Regular)
                        SBO_Application.SetStatusBarMessage("单据已触发审批流程!", BoMessageTime.bmt_Short, False)
                        APP_APSendItem = True
                    Else
                        ' When no level qualified, no workflow rows are written. APSend is hidden
                        ' and Approve2 shown so the document can be approved directly, and False
                        ' is returned, so the caller does not lock the fields.
                        SBO_Application.MessageBox("当前单据无法追踪到审批人员，单据可以直接审批!", 1, "确定", "", "")
                        oForm.Items.Item("APSend").Visible = False
                        oForm.Items.Item("Approve2").Visible = True
                    End If
                End If
            End If
        ElseIf Trim(oDBDataSource.GetValue("U_Status", 0)) = "R" Then
            '如果是己拒绝的单据再次发送审批时，需要将单据审批标识为 待处理的单据
            sUserID = PublicClass.PublicFun.Get_UserID(SBO_Application.Company.UserName, Connection)
            ' The batch does three things. The master row's rejected status is set back to
            ' pending. Log rows rejected by the creator, where AppUser equals CrtUser, get a
            ' resend status. Log rows of the master's current AppUser go back to pending. The
            ' subquery must yield at most one row, or SQL Server raises an error.
            sSql = " update [SJ_MMSAPPS] set BaseStatus = N'待审批' where ObjType = '" & SqlValue(oForm.TypeEx) & "' and BaseEntry = '" & SqlValue(oForm.Items.Item("DocNum").Specific.string) &
                "' and BaseStatus = N'拒绝' " & vbLf &
                   " update [SJ_MMSAPPSLOGO] set BaseStatus = N'已结算(已重发审批)' where ObjType = '" & SqlValue(oForm.TypeEx) & "' and BaseEntry =  '" & SqlValue(oForm.Items.Item("DocNum").Specific.string) &
                   "' and AppUser = CrtUser and BaseStatus = N'拒绝' " & vbLf &
                   " update [SJ_MMSAPPSLOGO] set BaseStatus = N'待审批' where ObjType = '" & SqlValue(oForm.TypeEx) & "' and BaseEntry =  '" & SqlValue(oForm.Items.Item("DocNum").Specific.string) &
                   "' and AppUser = (select AppUser from [SJ_MMSAPPS]  where ObjType = '" & SqlValue(oForm.TypeEx) & "' and BaseEntry = '" & SqlValue(oForm.Items.Item("DocNum").Specific.string) &
                   "')  and BaseStatus = N'已拒绝' "
            PublicClass.PublicFun.RecordSet(sSql, Connection, "")
            ' As in the N branch, Z is saved through Update mode and a click on item 1.
            oDBDataSource.SetValue("U_Status", 0, "Z")
            SBO_Application.MessageBox("单据已触发审批流程!", 1, "确定", "", "")
            oForm.Items.Item("APSend").Visible = False
            oForm.Mode = BoFormMode.fm_UPDATE_MODE
            oForm.Items.Item("1").Click(BoCellClickType.ct_Regular)
            SBO_Application.SetStatusBarMessage("单据已触发审批流程!", BoMessageTime.bmt_Short, False)
            APP_APSendItem = True

        End If
        Return APP_APSendItem
    End Function
    ''' <summary>
    ''' Doubles single quotes so a value can sit inside a SQL string literal: O'Neil becomes
    ''' O''Neil.
    ''' </summary>
    Private Shared Function SqlValue(ByVal oValue As Object) As String
        Return Replace(CStr(oValue), "'", "''")
    End Function

End Class
End Namespace
