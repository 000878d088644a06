' Drives a user-defined document form in the SAP Business One UI API, with header table
' @SJ_MMS300H and line matrix Mat1 on @SJ_MMS300L. ItemEvent checks the lines before a save,
' routes the approval buttons, fills line fields after a choose-from-list and opens a BOM option
' child form on a double click. FormDataEvent runs after each record load and decides which items
' stay editable from the approval setup and the document's user. MenuEvent and
' MenuEvent_FormCreate set up the form, its supported modes and its defaults through Set_FormData.
' State is shared through the sTable and sCol fields and through GlobalObject.RecordSet,
' IsSelectRow and the two form-pairing collections.
Imports PublicClass.PublicFun
Namespace MMS
Public Class MRP_SAMA
    Inherits BaseForm

    ''' <summary>
    ''' Line table name and key column given to the matrix helpers. They are set once in the
    ''' constructor and read by ItemEvent and Set_FormData.
    ''' </summary>
    Dim sTable, sCol As String
    Sub New()
        sTable = "@SJ_MMS300L"
        sCol = "U_ItemCode"
    End Sub

    ''' <summary>
    ''' Doubles each single quote so a value can sit inside a quoted SQL literal; for example O'Neil
    ''' becomes O''Neil. Every user or form value placed in a query string in this class goes
    ''' through it.
    ''' </summary>
    Private Shared Function SqlText(value As Object) As String
        Return Replace(CStr(value), "'", "''")
    End Function

    ''' <summary>
    ''' Each event is handled in its own Case branch. Any exception that reaches the outer Catch is
    ''' shown in the status bar, but BubbleEvent is left unchanged there, so the event still goes
    ''' on.
    ''' </summary>
    Public Overrides Sub ItemEvent(FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.Item(FormUID)
        Try
            Select Case (pVal.EventType)
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    If pVal.BeforeAction Then
                        ' Before the standard button "1" saves in add or update mode, the lines
                        ' are checked. Any failed check sets BubbleEvent to False, which cancels
                        ' the save.
                        If pVal.ItemUID = "1" And (oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE Or oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE) Then
                            ' Called before the row count is read, so the empty check sees the
                            ' matrix as it is after this call.
                            Menu_Del_MatErrRow("Mat1", sTable, oForm, sCol)
                            Dim oMatrix As SAPbouiCOM.Matrix
                            oMatrix = oForm.Items.Item("Mat1").Specific
                            If oMatrix.RowCount = 0 Then
                                SboApplication.SetStatusBarMessage("样品和申请数据不能为空!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If
                            ' Any exception raised by these checks is caught below. The error is
                            ' shown and BubbleEvent is set to False, so the save is
                            ' cancelled.
                            Try
                                Dim dbData As SAPbouiCOM.DBDataSource
                                Dim sCode As String = ""
                                Dim sSql As String
                                Dim dt As DataRow()

                                oMatrix = oForm.Items.Item("Mat1").Specific
                                dbData = oForm.DataSources.DBDataSources.Item("@SJ_MMS300L")
                                ' Copies the cell edits into the data source. Without it, GetValue
                                ' would return the values last loaded, not what the user typed.
                                oMatrix.FlushToDataSource()
                                ' Data source offsets start at 0, so the messages show i + 1 as
                                ' the row the user sees; offset 0 is reported as row 1.
                                For i As Integer = 0 To oMatrix.VisualRowCount - 1
                                    ' Only lines whose U_PORB is "P" need a BOM version, and that
                                    ' version must exist for the line's item in [@sj_mmsbomc].
                                    If Trim(dbData.GetValue("U_PORB", i)) = "P" Then
                                        If Trim(dbData.GetValue("U_Version", i)) = "" Then
                                            SboApplication.SetStatusBarMessage("第" & i + 1 & "行 BOM版本号不能为空!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                            BubbleEvent = False
                                            Exit Sub
                                        End If

                                        ' Example: item A100 with version V2 looks for a row with
                                        ' u_prdcode 'A100' and U_BomCode 'V2'. An empty result
                                        ' means that pair is unknown, and the save is stopped.
                                        sSql = " select docnum from [@sj_mmsbomc] where u_prdcode = '" & SqlText(Trim(dbData.GetValue("U_ItemCode", i))) & "' and U_BomCode = '" & SqlText(Trim(dbData.GetValue("U_Version", i))) & "' "
                                        dt = Get_DataRow(sSql, Connection)
                                        If dt.Length = 0 Then
                                            SboApplication.SetStatusBarMessage("第" & i + 1 & "行 输入的BOM版本号与产品代码不匹配!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                            BubbleEvent = False
                                            Exit Sub
                                        End If
                                    End If
                                    ' OrElse stops at an empty string, so the numeric comparison
                                    ' runs only on a non-empty value. A value such as "0.00"
                                    ' converts to 0 and is rejected like an empty one.
                                    If Trim(dbData.GetValue("U_QTY", i)) = "" OrElse Trim(dbData.GetValue("U_QTY", i)) = 0 Then
                                        SboApplication.SetStatusBarMessage("第" & i + 1 & "行 领用数量不能为0!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                        BubbleEvent = False
                                        Exit Sub
                                    End If
                                    ' The requested issue date is required on every line, whatever
                                    ' its U_PORB value.
                                    If Trim(dbData.GetValue("U_PFDate", i)) = "" Then
                                        SboApplication.SetStatusBarMessage("第" & i + 1 & "行 要求领用日期不能为空!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                        BubbleEvent = False
                                        Exit Sub
                                    End If

                                Next
                            Catch ex As Exception
                                SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                                BubbleEvent = False
                            End Try
                        End If
                    Else
                        ' These approval actions run after the click and only in OK mode, so
                        ' unsaved edits cannot be mixed into an approval.
                        If pVal.ItemUID = "Approve2" Or pVal.ItemUID = "APSend" Or pVal.ItemUID = "REJ" Or pVal.ItemUID = "Approve" Then
                            If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                                SboApplication.SetStatusBarMessage("请在确定模式下执行此操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                BubbleEvent = False
                                Exit Sub
                            End If
                            ' Final approval first sets the pending records to settled, then runs
                            ' App_LastAPPItem, and then locks Mat1 and Remark.
                            If pVal.ItemUID = "Approve2" Then
                                LastAPPItem(oForm, "@SJ_MMS300L")
                                App_LastAPPItem(SboApplication, oForm, "@SJ_MMS300H", Connection)
                                App_ItemStatus(False, oForm)
                            ElseIf pVal.ItemUID = "Approve" Then
                                App_ApproveItem(SboApplication, oForm, "@SJ_MMS300H", Connection)
                                App_ItemStatus(False, oForm)
                            ElseIf pVal.ItemUID = "APSend" Then
                                ' The form is locked only when the submit call returns True;
                                ' otherwise it stays as it was.
                                If APP_APSendItem(SboApplication, oForm, "@SJ_MMS300H", Connection) Then
                                    App_ItemStatus(False, oForm)
                                End If
                            ElseIf pVal.ItemUID = "REJ" Then
                                APP_REJItem(SboApplication, oForm, "@SJ_MMS300H", Connection)
                                App_ItemStatus(False, oForm)
                            End If
                        ElseIf pVal.ItemUID = "Cancel" Then
                            ' Cancel unlocks the items, resets the header to status N and clears
                            ' the approver user and level. It then switches to update mode and
                            ' clicks "1" so that these header values are saved. The values must be
                            ' set before the click, or the save would not include them.
                            Dim dbData As SAPbouiCOM.DBDataSource
                            dbData = oForm.DataSources.DBDataSources.Item("@SJ_MMS300H")
                            App_ItemStatus(True, oForm)
                            dbData.SetValue("U_Status", 0, "N")
                            dbData.SetValue("U_APUser", 0, "")
                            dbData.SetValue("U_APLevel", 0, "")
                            oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                            oForm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_LOST_FOCUS
                    If Not pVal.BeforeAction Then
                        If pVal.ItemUID = "Mat1" Then
                            If pVal.ColUID = "ItemCode" Then
                                Menu_Add_MatrixRow(sTable, "Mat1", oForm, "ItemCode")
                            End If
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK
                    ' Opens the BOM option child form for the double-clicked line. This is allowed
                    ' only in OK mode and only while the header status is N.
                    If pVal.ItemUID = "Mat1" And Not pVal.BeforeAction And pVal.ColUID = "BOMS" Then
                        Dim oForm2 As SAPbouiCOM.Form = Nothing
                        Dim oMatrix As SAPbouiCOM.Matrix
                        oMatrix = oForm.Items.Item("Mat1").Specific
                        If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                            SboApplication.SetStatusBarMessage("请在确认状态下设置BOM配选方案！", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            BubbleEvent = False
                            Exit Sub
                        End If
                        If oForm.Items.Item("Status").Specific.selected.value <> "N" Then
                            SboApplication.SetStatusBarMessage("单据只能在计划状态才能执行此操作！", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            BubbleEvent = False
                            Exit Sub
                        End If
                        ' A line with no item code is ignored silently. A line with an item code
                        ' but no version gets a message and stops here.
                        If oMatrix.Columns.Item("ItemCode").Cells.Item(pVal.Row).Specific.string <> "" Then
                            If oMatrix.Columns.Item("Version").Cells.Item(pVal.Row).Specific.string <> "" Then
                                Dim ItemCode, ItemName, BomVer, iEntry, sSql As String
                                ItemCode = oMatrix.Columns.Item("ItemCode").Cells.Item(pVal.Row).Specific.string
                                ItemName = oMatrix.Columns.Item("ItemName").Cells.Item(pVal.Row).Specific.string
                                BomVer = oMatrix.Columns.Item("Version").Cells.Item(pVal.Row).Specific.string
                                Dim dt As System.Data.DataRow()
                                Dim oGrid As SAPbouiCOM.Grid
                                ' Builds the key "DocEntry*LineID", for example 15*3, for the
                                ' clicked line of this document with this item code. Only the first
                                ' returned row is used. If there is no row, the index throws and
                                ' the outer handler shows the error.
                                Dim sLineId As String = Trim(oForm.DataSources.DBDataSources.Item("@SJ_MMS300L").GetValue("LineId", pVal.Row - 1))
                                ' The clicked matrix row is 1-based while the data source offset
                                ' is 0-based, so row 3 reads LineId at offset 2.
                                sSql = "select cast(t1.DocEntry as nvarchar(20))+'*'+cast(t1.LineID as nvarchar(20)) from [@SJ_MMS300L] t1 left join [@SJ_MMS300H] t2 on t1.docentry = t2.docentry    where t2.docnum = '" & SqlText(oForm.Items.Item("DocNum").Specific.string) & "' and t1.U_ItemCode = '" & SqlText(ItemCode) & "' and t1.LineID = '" & SqlText(sLineId) & "'  "
                                GlobalObject.RecordSet = PublicClass.PublicFun.RecordSet(sSql, Connection)
                                iEntry = GlobalObject.RecordSet(0)(0)
                                ' Keeps the parent row that was clicked, for later code that works
                                ' with the child form.
                                IsSelectRow = pVal.Row
                                ' Creates the child form from an XML resource embedded in this
                                ' assembly. From here on, oForm refers to the child form, not the
                                ' document.
                                oForm2 = PublicClass.PublicFun.FormCreate(SboApplication, System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("MMS.销售订单_BOM选配.xml"), FormCount, sTitleKeyName)
                                oForm = oForm2
                                oForm.DataSources.UserDataSources.Item("ItemCode").Value = ItemCode
                                oForm.DataSources.UserDataSources.Item("ItemName").Value = ItemName
                                oForm.DataSources.UserDataSources.Item("Ver").Value = BomVer
                                ' Prefixes the key with W; for example 15*3 becomes W15*3.
                                oForm.DataSources.UserDataSources.Item("DocEntry").Value = "W" & iEntry
                                ' The stored procedure gets the item, the version, the flag 'F'
                                ' and the child form's DocEntry item text. It is run once to check
                                ' for rows, and then again through the DataTable to fill Grid1.
                                sSql = "exec SJ_MMSBOMSet '" & SqlText(ItemCode) & "','" & SqlText(BomVer) & "','F','" & SqlText(oForm.Items.Item("DocEntry").Specific.string) & "'"
                                dt = Get_DataRow(sSql, Connection)
                                If dt.Length > 0 Then
                                    oForm.Freeze(True)
                                    Dim odt As SAPbouiCOM.DataTable
                                    oGrid = oForm.Items.Item("Grid1").Specific
                                    odt = oForm.DataSources.DataTables.Item("DataTable")
                                    odt = oForm.DataSources.DataTables.Item(0)
                                    odt.ExecuteQuery(sSql)
                                    oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                                    ' Object type "4" is the item master, so column 1 of the grid
                                    ' shows a link arrow to the item.
                                    oGrid.Columns.Item(1).LinkedObjectType = "4"
                                    oForm.Freeze(False)
                                Else
                                    SboApplication.SetStatusBarMessage("不存在选配的物料清单!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                    ' With no BOM rows there is nothing to save, so the child
                                    ' form's Update button is hidden.
                                    oForm.Items.Item("Update").Visible = False
                                End If

                                ' Records the pairing both ways: parent form ID to child form ID,
                                ' and child form ID to parent form ID.
                                Form_ModuleHas.Add(pVal.FormUID, oForm.UniqueID)
                                Module_FormModuleHas.Add(oForm.UniqueID, pVal.FormUID)
                            Else
                                SboApplication.SetStatusBarMessage("请输入产品的BOM版本号!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                BubbleEvent = False
                                Exit Sub
                            End If
                        End If

                    End If
                ' After a choose-from-list on the item column, each step has its own Try. A
                ' failure in one step, such as an item without a spec row, does not stop the steps
                ' after it. The item code is written first because the name and version lookups
                ' read it back from the cell.
                Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                    If Not pVal.BeforeAction Then
                        If pVal.ItemUID = "Mat1" And pVal.ColUID = "ItemCode" Then
                            oForm = SboApplication.Forms.Item(FormUID)
                            Dim oMatrix As SAPbouiCOM.Matrix
                            oMatrix = oForm.Items.Item("Mat1").Specific
                            Try
                                oMatrix.Columns.Item(pVal.ColUID).Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "ItemCode")
                            Catch ex As Exception
                            End Try
                            Try
                                oMatrix.Columns.Item("ItemName").Cells.Item(pVal.Row).Specific.string = Get_ItemName(oMatrix.Columns.Item(pVal.ColUID).Cells.Item(pVal.Row).Specific.string, Connection)
                            Catch ex As Exception
                            End Try
                            Try
                                Dim sSql As String
                                sSql = "select isnull(t0.U_ItemGG,'') 规格型号" & vbCrLf &
                                    "                                    from OITM t0 " & vbCrLf &
                                    "                                    where t0.ItemCode='" & SqlText(Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "ItemCode")) & "'"
                                Dim dt As System.Data.DataRow()
                                dt = Get_DataRow(sSql, Connection)
                                ' When the item is not in OITM, dt(0) throws and the Catch leaves
                                ' ItemGG unchanged.
                                oMatrix.Columns.Item("ItemGG").Cells.Item(pVal.Row).Specific.string = dt(0).Item("规格型号")
                            Catch ex As Exception
                            End Try
                            Try
                                Dim str As String
                                Dim dt As System.Data.DataRow()
                                ' The default version is filled in only when the item has exactly
                                ' one active BOM. With none or with several, Version is left for
                                ' the user to enter.
                                str = " select  u_bomcode from [@SJ_MMSbomc] where u_prdcode = '" & SqlText(oMatrix.Columns.Item(pVal.ColUID).Cells.Item(pVal.Row).Specific.string) & "' and u_status = 'Y' order by  U_Date desc "
                                dt = PublicClass.PublicFun.RecordSet(str, Connection)
                                If dt.Length = 1 Then
                                    oMatrix.Columns.Item("Version").Cells.Item(pVal.Row).Specific.string = Get_BOMLastVer(oMatrix.Columns.Item(pVal.ColUID).Cells.Item(pVal.Row).Specific.string, Connection)
                                End If
                            Catch ex As Exception
                            End Try
                        ElseIf pVal.ItemUID = "Mat1" And pVal.ColUID = "CardCode" Then
                            ' The customer column works the same way: the code is written first,
                            ' and then the name is looked up from the code in the cell.
                            oForm = SboApplication.Forms.Item(FormUID)
                            Dim oMatrix As SAPbouiCOM.Matrix
                            oMatrix = oForm.Items.Item("Mat1").Specific
                            Try
                                oMatrix.Columns.Item(pVal.ColUID).Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CardCode")
                            Catch ex As Exception
                            End Try
                            Try
                                oMatrix.Columns.Item("CardName").Cells.Item(pVal.Row).Specific.string = Get_CardName(oMatrix.Columns.Item(pVal.ColUID).Cells.Item(pVal.Row).Specific.string, Connection)
                            Catch ex As Exception
                            End Try
                        End If
                    End If

                Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                    ' After a successful add, the form stays in add mode. A blank line is added
                    ' and the defaults are filled again for the next document.
                    If pVal.ItemUID = "1" And Not pVal.BeforeAction And pVal.ActionSuccess Then
                        If (oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE) Then

                            Dim oMatrix As SAPbouiCOM.Matrix
                            oMatrix = oForm.Items.Item("Mat1").Specific
                            oMatrix.AddRow(1)
                            Set_FormData(oForm)

                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_KEY_DOWN
                Case SAPbouiCOM.BoEventTypes.et_GOT_FOCUS
                Case SAPbouiCOM.BoEventTypes.et_COMBO_SELECT
            End Select
        Catch ex As Exception
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try

    End Sub

    ''' <summary>
    ''' Menu events act on the active form, which may not be this document if another form has
    ''' focus.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.ActiveForm
        Try
            If pVal.MenuUID = "MPS300" Then
            ElseIf (pVal.MenuUID = "1288" Or pVal.MenuUID = "1289" Or pVal.MenuUID = "1290" Or pVal.MenuUID = "1291") And Not pVal.BeforeAction Then
                oForm.EnableMenu("1282", True)
                oForm.EnableMenu("1281", True)
            ElseIf pVal.MenuUID = "1282" And Not pVal.BeforeAction Then
                ' In add mode, Add is disabled, Find is enabled and the user, date and matrix
                ' defaults are reset.
                oForm.EnableMenu("1282", False)
                oForm.EnableMenu("1281", True)
                Set_FormData(oForm)
            ElseIf pVal.MenuUID = "1281" And Not pVal.BeforeAction Then
                oForm.EnableMenu("1282", True)
                oForm.EnableMenu("1281", False)
            ElseIf pVal.MenuUID = "6913" Then
                ' Only the before-action of this menu is handled; Hide_UFormItem runs before the
                ' menu opens.
                If pVal.BeforeAction Then
                    Hide_UFormItem(SboApplication, oForm)
                End If
            End If

        Catch ex As Exception
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the form when its menu is chosen, before the menu's own action runs. Super users and
    ''' users whose right for MRP_SAMA is "F" get all modes and default values. Other users start in
    ''' OK mode with view support plus the flag value 4. The form is shown only after this setup.
    ''' </summary>
    Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, docFormXml As String, bModule As Boolean)
        Dim xmldocument As New System.Xml.XmlDocument
        Dim oform As SAPbouiCOM.Form
        If pVal.BeforeAction Then
            oform = PublicClass.PublicFun.FormCreate(SboApplication, System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(docFormXml), FormCount, sTitleKeyName)


            If Not Check_IsSuperUser(SboApplication.Company.UserName, Connection) Then
                If Get_FormRight("MRP_SAMA", SboApplication.Company.UserName, Connection) = "F" Then
                    oform.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_All
                    Set_FormData(oform)
                Else
                    oform.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
                    oform.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_View
                    oform.SupportedModes += 4
                End If
            Else
                Set_FormData(oform)
            End If
            oform.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' Freezes the form while it sets the report type, resets the line matrix and fills the User
    ''' and Date items. The form is unfrozen at the end, so the user never sees it half filled.
    ''' </summary>
    Private Sub Set_FormData(oForm As SAPbouiCOM.Form)
        oForm.Freeze(True)
        oForm.ReportType = "A007"
        Menu_Add_MatrixRest(sTable, "Mat1", oForm)
        Dim oMatrix As SAPbouiCOM.Matrix
        Set_ItemValue("User", oForm, SboApplication.Company.UserName, "WL_XL")
        Set_ItemValue("Date", oForm, 0, "WL_XL")
        oMatrix = oForm.Items.Item("Mat1").Specific

        oForm.Freeze(False)
    End Sub

    ''' <summary>
    ''' Uses the document's DocEntry as the key for print layouts.
    ''' </summary>
    Public Sub LayoutKeyInfo(ByRef BOInfo As SAPbouiCOM.LayoutKeyInfo, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.ActiveForm
        BOInfo.LayoutKey = Trim(oForm.Items.Item("DocEntry").Specific.string)
    End Sub

    ''' <summary>
    ''' The bBoolean value is applied first, but App_ItemStatus then sets Mat1 and Remark again from
    ''' App_Approve_SetItemStatus. So the final enabled state depends on that call, not on bBoolean.
    ''' Focus moves to WL_XL first because the UI API cannot disable the item that has focus.
    ''' </summary>
    Private Sub SetItemStatus(bBoolean As Boolean, oForm As SAPbouiCOM.Form)
        oForm.Freeze(True)
        oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
        oForm.Items.Item("Mat1").Enabled = bBoolean
        oForm.Items.Item("Remark").Enabled = bBoolean
        If App_Approve_SetItemStatus(sSysUserName, oForm, Connection) Then
            App_ItemStatus(True, oForm)
        Else
            App_ItemStatus(False, oForm)
        End If
        oForm.Freeze(False)
    End Sub

    ''' <summary>
    ''' Moves focus off the matrix and then enables or disables the line matrix and the remark
    ''' together.
    ''' </summary>
    Private Sub App_ItemStatus(bBoolean As Boolean, oForm As SAPbouiCOM.Form)
        oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
        oForm.Items.Item("Mat1").Enabled = bBoolean
        oForm.Items.Item("Remark").Enabled = bBoolean
    End Sub

    ''' <summary>
    ''' After each record load, status N or R checks whether an active approval setup for this form
    ''' type lists the document's user. If one does, the approval rules decide. If none does, only
    ''' the document's own user may edit and see Approve2. Any other status goes straight to the
    ''' approval rules.
    ''' </summary>
    Public Sub FormDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.Item(BusinessObjectInfo.FormUID)
        Dim sSql As String
        If Not BusinessObjectInfo.BeforeAction And BusinessObjectInfo.EventType = SAPbouiCOM.BoEventTypes.et_FORM_DATA_LOAD Then
            If oForm.Items.Item("Status").Specific.selected.value = "N" Or oForm.Items.Item("Status").Specific.selected.value = "R" Then
                sSql = " select t1.DocEntry from " & vbLf &
                       " [@SJ_MMSappr] t1 left join [@SJ_MMSappr2] t2 on t1.docentry = t2.docentry " & vbLf &
                       " where  isnull(t1.u_active,'') = 'Y' and  t1.u_formtype = '" & oForm.TypeEx & "' and t2.U_AUcode = N'" & SqlText(oForm.Items.Item("User").Specific.string) & "' "
                GlobalObject.RecordSet = PublicClass.PublicFun.RecordSet(sSql, Connection)
                If GlobalObject.RecordSet.Length > 0 Then
                    SetItemStatus(False, oForm)
                Else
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
        End If
    End Sub
    ''' <summary>
    ''' Marks the approval records of this document as settled. The first update covers every record
    ''' still pending for the DocNum. The second covers only the log rows of the current user. Both
    ''' statements are sent in one batch.
    ''' </summary>
    Private Sub LastAPPItem(oForm As SAPbouiCOM.Form, sTableName As String)
        oForm.Freeze(True)
        Dim oMatrix As SAPbouiCOM.Matrix
        Dim dbData As SAPbouiCOM.DBDataSource
        Dim sSql As String
        oMatrix = oForm.Items.Item("Mat1").Specific
        ' Adds the line table as a data source and flushes the matrix into it before the updates
        ' run.
        dbData = oForm.DataSources.DBDataSources.Add(sTableName)
        oMatrix.FlushToDataSource()

        sSql = " update [SJ_MMSAPPS] set BaseStatus = N'已结算' where ObjType = '" & oForm.TypeEx & "' and BaseEntry = '" & SqlText(oForm.Items.Item("DocNum").Specific.string) & "' and BaseStatus = N'待确认' " & vbLf _
               & " update [SJ_MMSAPPSLOGO] set BaseStatus = N'已结算' where ObjType = '" & oForm.TypeEx & "' and BaseEntry =  '" & SqlText(oForm.Items.Item("DocNum").Specific.string) & "' and AppUser = N'" & SqlText(sSysUserName) & "' and BaseStatus = N'待确认' "


        PublicClass.PublicFun.RecordSet(sSql, Connection)

        oForm.Freeze(False)
    End Sub

End Class
End Namespace
