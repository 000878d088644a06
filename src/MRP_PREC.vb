' Handles a receipt-confirmation form whose header is bound to @SJ_MMSPREC and whose matrix "Mat"
' is bound to @SJ_MMSPREC1, and posts inventory documents through the DI API when the record is
' approved. ItemEvent routes matrix links, button clicks and choose-from-list results. Its Approve
' branch turns qualifying matrix lines into a goods receipt, and in one variant also into goods
' issues for work order components. It then raises U_HstQty in @SJ_MMSDSPH and locks the record.
' MenuEvent, MenuEvent_FormCreate, Set_FormData and SetItemStatus share one rule: header status
' "Y" disables the matrix, and a fresh record gets one blank row plus user and date.
Imports System.IO
Imports System.Xml

Namespace MMS
Public Class MRP_PREC
    Inherits BaseForm
#Region "MenuEvent"
    Public Sub S_SBO_Application_MenuEvent(ByRef pVal As SAPbouiCOM.IMenuEvent, ByRef BubbleEvent As Boolean)
        Try

        Catch ex As Exception
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub
#End Region


#Region "ItemEvent"
    ''' <summary>
    ''' Runs for every UI event of this form. BeforeAction separates the pass before SAP Business
    ''' One handles the event from the pass after it, and most branches act only after, so they read
    ''' the form state already updated.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        Dim oMatrix As SAPbouiCOM.Matrix
        Dim oDBSource As SAPbouiCOM.DBDataSource, oDBSource_01 As SAPbouiCOM.DBDataSource
        Dim oEdit As SAPbouiCOM.EditText
        Dim oCombo As SAPbouiCOM.ComboBox
        Dim oCFLEvento As SAPbouiCOM.IChooseFromListEvent
        Dim dQty As Double
        Dim sPODoc As String
        Dim j As Integer, z As Integer
        Dim i As Integer, x As Integer
        Dim dTmpWorkTime As Double, sStart As String, sEnd As String
        Dim sGrID As String
        Dim sTmpDate As String
        Dim iTmp As Integer = 0, dTmpEdPer As Double = 0, dWorkTime As Double = 0, iQty As Integer = 0
        Dim iTmp2 As Integer = 0, dTmpEdPer2 As Double = 0, dWorkTime2 As Double = 0, iQty2 As Integer = 0
        Dim oDoc As SAPbobsCOM.Documents, oDoc_Trn As SAPbobsCOM.Documents, lRetCode As Integer
        Dim sErr As String
        Dim sSQL As String
        Dim iDocEntry As Integer
        Dim dr() As DataRow

        Try
            oForm = SboApplication.Forms.Item(FormUID)
            '有模块，事件指向模块
            If Form_ModuleHas.ContainsKey(pVal.FormUID) Then
                ' While this form has an entry in Form_ModuleHas, every event on it is cancelled
                ' and the registered child form is brought to the front. The user therefore cannot
                ' work here until that entry is removed.
                BubbleEvent = False


                '获取当前页面
                SboApplication.Forms.Item(Form_ModuleHas(pVal.FormUID).ToString).Select()

                Exit Sub
            End If

            Select Case pVal.EventType

                Case SAPbouiCOM.BoEventTypes.et_MATRIX_LINK_PRESSED
                    ' Only matrix links after the action are handled. The column's Description and
                    ' the clicked cell's text are passed to LinkForm_Create. FormCount is raised
                    ' only when that call returns normally, because a thrown error skips the
                    ' increment and is silenced.
                    If oForm.Items.Item(pVal.ItemUID).Type = SAPbouiCOM.BoFormItemTypes.it_MATRIX _
                    And pVal.BeforeAction = False Then
                        oMatrix = oForm.Items.Item(pVal.ItemUID).Specific
                        If pVal.BeforeAction = False Then
                            Try
                                SysInit.LinkForm_Create.LinkForm_Create(oMatrix.Columns.Item(pVal.ColUID).Description, CType(oMatrix.Columns.Item(pVal.ColUID).Cells.Item(pVal.Row).Specific.string, String), FormCount, SboApplication, Connection)
                                FormCount = FormCount + 1
                            Catch ex As Exception

                            End Try
                        End If
                    End If

                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    ' Before the form's own add or update on button "1" runs, Menu_Del_MatErrRow
                    ' receives the matrix, its table and U_WODoc as the key column, so it acts on
                    ' the lines before they are saved.
                    If pVal.ItemUID = "1" And (oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE Or oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE) And pVal.BeforeAction = True Then
                        Call PublicClass.PublicFun.Menu_Del_MatErrRow("Mat", "@SJ_MMSPREC1", oForm, "U_WODoc", "", "", "")

                    ElseIf pVal.ItemUID = "Approve" And pVal.BeforeAction = False Then
                        '原版
                        If EnableCustomMod = False Then
                            ' Approval works only in OK mode, so the values read from the data
                            ' sources below match the saved record.
                            If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                                SboApplication.SetStatusBarMessage("请在确定模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                BubbleEvent = False
                                Exit Sub
                            End If

                            dQty = 0
                            sPODoc = ""
                            sSQL = ""
                            oDBSource = oForm.DataSources.DBDataSources.Item("@SJ_MMSPREC")
                            '状态
                            If Trim(oDBSource.GetValue("U_Status", 0)) = "Y" Then
                                SboApplication.SetStatusBarMessage("单据已收货,停止操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                BubbleEvent = False
                                Exit Sub
                            End If

                            oMatrix = oForm.Items.Item("Mat").Specific
                            oDBSource_01 = oForm.DataSources.DBDataSources.Item("@SJ_MMSPREC1")

                            SboApplication.SetStatusBarMessage("开始确认!", SAPbouiCOM.BoMessageTime.bmt_Short, False)

                            PublicClass.PublicFun.SetCompany(True, SboApplication, SboCompany)

                            ' The receipt object only collects lines inside the loop and is added
                            ' once after it.
                            oDoc = SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oInventoryGenEntry)

                            ' Each line with a non-zero U_NstQty and a non-blank U_WODoc becomes
                            ' one receipt line. For example, rows with quantities 5, 0 and 3 (all
                            ' with a work order) give two lines. The matching SQL, which adds the
                            ' same quantity to U_HstQty of the @SJ_MMSDSPH row named by U_SGDoc,
                            ' is only collected here.
                            For i = 0 To oDBSource_01.Size - 1
                                If CType(oDBSource_01.GetValue("U_NstQty", i), Double) <> 0 _
                                And Trim(oDBSource_01.GetValue("U_WODoc", i)) <> "" Then
                                    oDoc.Lines.BaseType = 202
                                    oDoc.Lines.BaseEntry = Trim(oDBSource_01.GetValue("U_WODoc", i))
                                    oDoc.Lines.Quantity = oDBSource_01.GetValue("U_NstQty", i)
                                    oDoc.Lines.Add()
                                    '生单后才更新
                                    sSQL = sSQL & " Update [@SJ_MMSDSPH] set U_HstQty = Isnull(U_HstQty,0) +" & CType(oDBSource_01.GetValue("U_NstQty", i), Double) & " Where DocEntry = '" & CType(oDBSource_01.GetValue("U_SGDoc", i), Double) & "'"
                                End If
                            Next


                            ' If Add fails, the method returns before running the collected SQL or
                            ' setting the status, so U_HstQty and the form stay as they were.
                            lRetCode = oDoc.Add

                            If lRetCode <> 0 Then
                                sErr = ""
                                SboCompany.GetLastError(lRetCode, sErr)
                                SboApplication.SetStatusBarMessage("创建失败!  " & sErr, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                Exit Sub
                            End If

                            If sSQL <> "" Then
                                PublicClass.PublicFun.RecordSet(sSQL, Connection, "")
                            End If


                            ' Marks the record received, forces update mode and clicks "1" so the
                            ' new status is saved. It then moves focus to WL_XL before the matrix
                            ' is disabled.
                            oDBSource.SetValue("U_Status", 0, "Y")
                            oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                            oForm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            oForm.Items.Item("Mat").Enabled = False
                            SboApplication.SetStatusBarMessage("收货确认完毕！", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        ElseIf EnableCustomMod = True Then
                            If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                                SboApplication.SetStatusBarMessage("请在确定模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                BubbleEvent = False
                                Exit Sub
                            End If

                            dQty = 0
                            sPODoc = ""
                            sSQL = ""
                            oDBSource = oForm.DataSources.DBDataSources.Item("@SJ_MMSPREC")
                            '状态
                            If Trim(oDBSource.GetValue("U_Status", 0)) = "Y" Then
                                SboApplication.SetStatusBarMessage("单据已收货,停止操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                BubbleEvent = False
                                Exit Sub
                            End If

                            Dim sqlstr As String = ""
                            oMatrix = oForm.Items.Item("Mat").Specific
                            oDBSource_01 = oForm.DataSources.DBDataSources.Item("@SJ_MMSPREC1")

                            SboApplication.SetStatusBarMessage("开始确认!", SAPbouiCOM.BoMessageTime.bmt_Short, False)

                            PublicClass.PublicFun.SetCompany(True, SboApplication, SboCompany)
                            ' The transaction starts before any Add, so a failed goods issue or
                            ' receipt rolls back every document already added in this approval.
                            SboCompany.StartTransaction()

                            oDoc = SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oInventoryGenEntry)

                            For i = 0 To oDBSource_01.Size - 1
                                If CType(oDBSource_01.GetValue("U_NstQty", i), Double) <> 0 _
                                And Trim(oDBSource_01.GetValue("U_WODoc", i)) <> "" Then
                                    oDoc.Lines.ItemCode = Trim(oDBSource_01.GetValue("U_ItemCode", i))
                                    oDoc.Lines.Quantity = oDBSource_01.GetValue("U_NstQty", i)
                                    oDoc.Lines.WarehouseCode = Trim(oDBSource_01.GetValue("U_WhsCode", i))
                                    oDoc.Lines.AccountCode = Trim(oDBSource_01.GetValue("U_AcctCode", i))
                                    oDoc.Lines.UserFields.Fields.Item("U_PLDoc").Value = Trim(oDBSource_01.GetValue("U_WODoc", i))
                                    oDoc.Lines.Add()
                                    '生单后才更新
                                    sSQL = sSQL & " Update [@SJ_MMSDSPH] set U_HstQty = Isnull(U_HstQty,0) +" & CType(oDBSource_01.GetValue("U_NstQty", i), Double) & " Where DocEntry = '" & CType(oDBSource_01.GetValue("U_SGDoc", i), Double) & "'"

                                    ' Reads the components of the line's work order whose
                                    ' U_IssueType is 'B'. Single quotes in U_WODoc are doubled to
                                    ' keep the SQL literal intact.
                                    sqlstr = " select U_ItemCode,U_WareHouse,U_PlannedQty from [@SJ_MMSWOR1] " & vbLf & " where DocEntry = '" & Replace(Trim(oDBSource_01.GetValue("U_WODoc", i)), "'", "''") & "' and U_IssueType = 'B' "
                                    dr = PublicClass.PublicFun.Get_DataRow(sqlstr, Connection, "")
                                    If dr.Length > 0 Then
                                        ' One goods issue is created per qualifying matrix line,
                                        ' dated now. Each component quantity is that line's
                                        ' U_NstQty times U_PlannedQty; for example, 4 received
                                        ' with a planned 2.5 gives 10. Every issue line is posted
                                        ' to account 141001.
                                        oDoc_Trn = SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oInventoryGenExit)
                                        oDoc_Trn.DocDate = Now
                                        oDoc_Trn.TaxDate = Now
                                        oDoc_Trn.DocDueDate = Now
                                        For j = 0 To dr.Length - 1
                                            oDoc_Trn.Lines.ItemCode = dr(j)("U_ItemCode")
                                            oDoc_Trn.Lines.Quantity = CType(oDBSource_01.GetValue("U_NstQty", i), Double) * dr(j)("U_PlannedQty")
                                            oDoc_Trn.Lines.WarehouseCode = dr(j)("U_WareHouse")
                                            oDoc_Trn.Lines.AccountCode = "141001"
                                            oDoc_Trn.Lines.Add()
                                        Next

                                        lRetCode = oDoc_Trn.Add

                                        ' A failed issue rolls back the issues already added for
                                        ' earlier lines and returns before the receipt is created.
                                        If lRetCode <> 0 Then
                                            sErr = ""
                                            SboCompany.GetLastError(lRetCode, sErr)
                                            SboApplication.SetStatusBarMessage("创建失败!  " & sErr, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                            SboCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                                            Exit Sub
                                        End If
                                    End If
                                End If
                            Next

                            ' The receipt is added last, after all goods issues, inside the same
                            ' transaction.
                            lRetCode = oDoc.Add

                            If lRetCode <> 0 Then
                                sErr = ""
                                SboCompany.GetLastError(lRetCode, sErr)
                                SboApplication.SetStatusBarMessage("创建失败!  " & sErr, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                SboCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                                Exit Sub
                            End If

                            ' The U_HstQty updates run through Connection after the commit, so
                            ' they are not part of the DI transaction.
                            SboCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit)

                            If sSQL <> "" Then
                                PublicClass.PublicFun.RecordSet(sSQL, Connection, "")
                            End If

                            oDBSource.SetValue("U_Status", 0, "Y")
                            oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                            oForm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            oForm.Items.Item("Mat").Enabled = False
                            SboApplication.SetStatusBarMessage("收货确认完毕！", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        End If
                    ElseIf pVal.ItemUID = "DataLoad" And pVal.BeforeAction = False Then
                        ' The selection form can only be opened while a new record is being added.
                        If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                            SboApplication.SetStatusBarMessage("请在添加模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            Exit Sub
                        End If

                        ' Replaces oForm with a selection form built from an embedded resource.
                        ' The two dictionaries link this form and that child in both directions.
                        oForm = PublicClass.PublicFun.FormCreate(SboApplication, _
                                                  System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("MMS.施工单入库工序_选择.xml"), _
                                                  FormCount, _
                                                  sTitleKeyName)


                        ' The Form_ModuleHas entry makes the check at the top of this method block
                        ' events here. Because events exit early while the key exists, this Add is
                        ' not reached twice for the same form.
                        Form_ModuleHas.Add(pVal.FormUID, oForm.UniqueID)
                        Module_FormModuleHas.Add(oForm.UniqueID, pVal.FormUID)

                    End If

                Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                    oForm = SboApplication.Forms.Item(FormUID)
                    oMatrix = oForm.Items.Item("Mat").Specific

                    If pVal.BeforeAction = False Then
                        ' Runs after the list closes and only when the matrix has rows. Each Try
                        ' stands alone, so a failure filling one cell does not stop the next.
                        If pVal.ItemUID = "Mat" And oMatrix.VisualRowCount > 0 Then
                            Select Case pVal.ColUID
                                ' Choosing from either warehouse column fills both the code and
                                ' the name from the selected record.
                                Case "WhsCode"
                                    Try
                                        oMatrix.Columns.Item("WhsCode").Cells.Item(pVal.Row).Specific.string = Trim(PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "WhsCode", 0))
                                    Catch ex As Exception
                                    End Try
                                    Try
                                        oMatrix.Columns.Item("WhsName").Cells.Item(pVal.Row).Specific.string = Trim(PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "WhsName", 0))
                                    Catch ex As Exception
                                    End Try
                                    '反填后点击表头才刷新,点击第一行
                                    oMatrix.Columns.Item("WhsCode").Cells.Item(pVal.Row).Click(SAPbouiCOM.BoCellClickType.ct_Regular, 0)
                                Case "WhsName"
                                    Try
                                        oMatrix.Columns.Item("WhsCode").Cells.Item(pVal.Row).Specific.string = Trim(PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "WhsCode", 0))
                                    Catch ex As Exception
                                    End Try
                                    Try
                                        oMatrix.Columns.Item("WhsName").Cells.Item(pVal.Row).Specific.string = Trim(PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "WhsName", 0))
                                    Catch ex As Exception
                                    End Try
                                    oMatrix.Columns.Item("WhsName").Cells.Item(pVal.Row).Click(SAPbouiCOM.BoCellClickType.ct_Regular, 0)
                                ' Only the code is filled for accounts. There is no name column
                                ' and no follow-up click.
                                Case "AcctCode"
                                    Try
                                        oMatrix.Columns.Item("AcctCode").Cells.Item(pVal.Row).Specific.string = Trim(PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "AcctCode", 0))
                                    Catch ex As Exception
                                    End Try
                            End Select

                            ' Copies the matrix cells into @SJ_MMSPREC1 so that Approve reads the
                            ' chosen warehouse and account codes from the data source.
                            oMatrix.FlushToDataSource()
                        End If
                    End If

            End Select


        Catch ex As Exception
            ' Any unexpected error is only shown on the status bar, and the event keeps its
            ' BubbleEvent value. A DI transaction left open by the failure is rolled back.
            If SboCompany IsNot Nothing AndAlso SboCompany.InTransaction Then SboCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub
#End Region
#Region "MenuEvent"
    ''' <summary>
    ''' Keeps matrix editability and menus 1281 and 1282 in step with the current record. The form
    ''' is taken from ActiveForm rather than from the event.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

        Dim oForm As SAPbouiCOM.Form

        oForm = SboApplication.Forms.ActiveForm

        ' After menus 1288–1291 move to another record, 1281 and 1282 are both re-enabled. The
        ' matrix is locked when Status is "Y" and unlocked when it is "N"; any other value leaves
        ' it unchanged.
        If (pVal.MenuUID = "1288" Or pVal.MenuUID = "1289" Or pVal.MenuUID = "1290" Or pVal.MenuUID = "1291") And pVal.BeforeAction = False Then
            oForm.EnableMenu("1282", True)
            oForm.EnableMenu("1281", True)

            If oForm.Items.Item("Status").Specific.selected.value = "Y" Then
                SetItemStatus(False, oForm)
            ElseIf oForm.Items.Item("Status").Specific.selected.value = "N" Then
                SetItemStatus(True, oForm)
            End If

        ElseIf pVal.MenuUID = "1282" And pVal.BeforeAction = False Then  '添加模式
            ' The form is frozen while it is reset so the cleared matrix and defaults repaint
            ' once. Menu 1282 is disabled while a new record is already being added.
            oForm.Freeze(True)
            oForm.EnableMenu("1282", False) '加键
            oForm.EnableMenu("1281", True) '删键
            Set_FormData(oForm)
            oForm.Freeze(False)

        ElseIf pVal.MenuUID = "1281" And pVal.BeforeAction = False Then
            oForm.EnableMenu("1282", True) '加
            oForm.EnableMenu("1281", False) '删键

        End If
    End Sub
    ''' <summary>
    ''' Prepares a new record. The matrix ends with exactly one blank row, then User is set to
    ''' sSysUserName and Date to 0, with WL_XL passed to Set_ItemValue.
    ''' </summary>
    Private Sub Set_FormData(ByVal oForm As SAPbouiCOM.Form)

        Dim oMatrix As SAPbouiCOM.Matrix

        oMatrix = oForm.Items.Item("Mat").Specific
        '清空 mat1数据
        oMatrix.Clear()
        oMatrix.AddRow()

        Call PublicClass.PublicFun.Set_ItemValue("User", oForm, sSysUserName, "WL_XL")
        Call PublicClass.PublicFun.Set_ItemValue("Date", oForm, 0, "WL_XL")

    End Sub
    ''' <summary>
    ''' Builds the form only in the before-action pass. Users who are not super users and whose
    ''' right for MRP_PREC is not "F" get OK mode with only OK and Update allowed, so they cannot
    ''' add records and Set_FormData is skipped. Super users and users with "F" get all modes and an
    ''' initialised new record.
    ''' </summary>
    Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, ByVal docFormXml As String, ByVal bModule As Boolean)

        Dim oForm As SAPbouiCOM.Form
        Dim xmlDoc As New XmlDocument

        If pVal.BeforeAction = True Then
            oForm = PublicClass.PublicFun.FormCreate(SboApplication, _
                                                  System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(docFormXml), _
                                                  FormCount, _
                                                  sTitleKeyName)

            '根据用户权限屏蔽菜单
            If PublicClass.PublicFun.Check_IsSuperUser(SboApplication.Company.UserName, Connection) = False Then
                If PublicClass.PublicFun.Get_FormRight("MRP_PREC", SboApplication.Company.UserName, Connection) = "F" Then
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_All
                    Call Set_FormData(oForm)
                Else
                    oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_Ok
                    ' The enum values are added together to allow both OK and Update modes.
                    oForm.SupportedModes = oForm.SupportedModes + SAPbouiCOM.BoAutoFormMode.afm_Update
                End If
            Else
                Call Set_FormData(oForm)
            End If
            oForm.Visible = True

        End If
    End Sub

#End Region
    ''' <summary>
    ''' Enables or disables the matrix. Focus moves to WL_XL first because the UI API does not let
    ''' the focused item be disabled. Errors are ignored, and Finally always unfreezes the form.
    ''' </summary>
    Private Sub SetItemStatus(ByVal bBoolean As Boolean, ByVal oForm As SAPbouiCOM.Form)
        Try
            oForm.Freeze(True)
            oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
            oForm.Items.Item("Mat").Enabled = bBoolean
        Catch ex As Exception
        Finally
            oForm.Freeze(False)
        End Try
    End Sub

    ''' <summary>
    ''' Opens a form from an XML stream and loads the record whose sItemUID field equals sDoc. The
    ''' form uid gets "_" &amp; FormCount appended; for example, uid "X" with FormCount 7 becomes
    ''' "X_7". FormCount is raised through ByRef so the next form gets a different uid.
    ''' </summary>
    Private Sub FormCreate_NC(ByVal SBO_Application As SAPbouiCOM.Application, ByVal FileStream As Stream, ByVal sDoc As String, ByRef FormCount As Integer, Optional ByVal sTitleKeyName As String = "", Optional ByVal sItemUID As String = "DocEntry")
        Dim oForm As SAPbouiCOM.Form
        Dim docFormRead As New StreamReader(FileStream)
        Dim docFormXml As String
        docFormXml = docFormRead.ReadToEnd
        Dim xmlDoc As New XmlDocument
        xmlDoc.LoadXml(docFormXml)

        Dim sFormID As String = xmlDoc.SelectSingleNode("Application/forms/action/form/@uid").InnerText & "_" & FormCount
        xmlDoc.SelectSingleNode("Application/forms/action/form/@uid").InnerText = sFormID

        FormCount = FormCount + 1

        SBO_Application.LoadBatchActions(xmlDoc.InnerXml)

        oForm = SBO_Application.Forms.Item(sFormID)

        oForm.Freeze(True)

        If SBO_Application.Forms.ActiveForm IsNot Nothing AndAlso SBO_Application.Forms.ActiveForm.UniqueID = sFormID Then

        End If

        ' Find mode plus a click on "1" runs the search for sDoc. The key field is enabled only
        ' long enough to write the value into it.
        oForm.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE
        oForm.Items.Item(sItemUID).Enabled = True
        oForm.Items.Item(sItemUID).Specific.string = sDoc

        oForm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
        oForm.Items.Item(sItemUID).Enabled = False
        oForm.Freeze(False)
        oForm.Visible = True

    End Sub

End Class
End Namespace
