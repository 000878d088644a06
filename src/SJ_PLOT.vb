' Drives a print-request form bound to the @SJ_PLOT table inside the SAP Business One client,
' reacting to item clicks, choose-from-list picks, menu commands and print layout requests. When
' the form is created, MenuEvent_FormCreate loads its layout from an embedded resource, fills date
' and user defaults in add mode through Set_FormData, then narrows the allowed modes by user
' rights. In add mode the ScanLoca button looks up a source document by the number in FromDoc and
' copies one result row into the header data source, with AddType choosing which of two queries
' runs. In OK mode the Create button sets the saved record's U_ISDY flag to N. The menu handlers
' switch the add and find menus on and off to match the form's mode.
Imports PublicClass.PublicFun

Namespace MMS
''' <summary>
''' Each handler fetches its form again, either by UID or as the active form, so the class keeps no
''' per-form state of its own.
''' </summary>
Public Class SJ_PLOT
    Inherits BaseForm
    ''' <summary>
    ''' Called both before and after each item event. Only clicks in the before phase and
    ''' choose-from-list in the after phase are acted on, and setting BubbleEvent to False in the
    ''' before phase stops the client's own handling.
    ''' </summary>
    Public Overrides Sub ItemEvent(FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim P_Form As SAPbouiCOM.Form
        Dim oMatrix As SAPbouiCOM.Matrix
        Dim sqlstr As String = ""
        P_Form = SboApplication.Forms.Item(FormUID)
        '-------2015 03 16---窗体重复打开处理逻辑---------------------------------
        If Form_ModuleHas.ContainsKey(pVal.FormUID) = True Then
            BubbleEvent = False
            ' Form_ModuleHas maps this form's UID to another form's UID. When a mapping exists,
            ' the mapped form is brought to the front and the event is cancelled, but the Select
            ' Case below still runs.
            SboApplication.Forms.Item(Form_ModuleHas(pVal.FormUID).ToString).Select()
        End If
        '-------------------------------------------------------------------------------

        Select Case pVal.EventType
            Case SAPbouiCOM.BoEventTypes.et_CLICK
                If pVal.BeforeAction = False Then

                Else
                    If pVal.BeforeAction = True Then
                        ' Clicking item 1 in add or update mode only freezes and unfreezes the
                        ' form, so nothing is checked or changed before the client's own handling
                        ' goes on.
                        If pVal.ItemUID = "1" And (P_Form.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Or P_Form.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE) Then
                            P_Form.Freeze(True)
                            P_Form.Freeze(False)
                        Else
                            If pVal.ItemUID = "Create" Then
                                Dim DTR() As DataRow

                                ' Create works only on a saved, unchanged record in OK mode. In
                                ' any other mode it shows a message and returns without setting
                                ' BubbleEvent, so the click itself is not cancelled.
                                If P_Form.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                                    SboApplication.SetStatusBarMessage("请在确认模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                    Exit Sub
                                Else
                                    ' Single quotes in the DocEntry text are doubled before being
                                    ' placed inside the SQL literal, so an input of 12'3 becomes
                                    ' '12''3' and stays one string value.
                                    sqlstr = "update [@SJ_PLOT] set  U_ISDY='N'" & vbLf &
                                        " where DocEntry='" & Replace(Trim(P_Form.Items.Item("DocEntry").Specific.String), "'", "''") & "'"
                                    ' Get_DataRow is called here only to run the update, and the
                                    ' rows it returns are not read.
                                    DTR = Get_DataRow(sqlstr, Connection, "")
                                    ' The success box appears once the call returns, without
                                    ' checking how many rows were changed.
                                    SboApplication.MessageBox("发送打印编号:【" & P_Form.Items.Item("DocEntry").Specific.string & "】成功！", 1, "Ok", "", "")
                                End If
                            ElseIf pVal.ItemUID = "ScanLoca" Then
                                Dim DBD As SAPbouiCOM.DBDataSource
                                ' Lookup results are written straight into row 0 of the form's
                                ' @SJ_PLOT header data source, which the bound items display.
                                DBD = P_Form.DataSources.DBDataSources.Item("@SJ_PLOT")
                                Dim DTR() As DataRow

                                ' Scanning is allowed only while a new record is being added. Any
                                ' other mode cancels the click.
                                If P_Form.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                                    SboApplication.SetStatusBarMessage("请在添加模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                    BubbleEvent = False
                                    Exit Sub
                                End If
                                ' An empty or all-blank FromDoc cancels the click before any query
                                ' runs.
                                If Trim(P_Form.Items.Item("FromDoc").Specific.String) = "" Then
                                    SboApplication.SetStatusBarMessage("请选择或者扫描录来源单号!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                    BubbleEvent = False
                                    Exit Sub
                                End If


                                Dim FromDoc As String = Trim(P_Form.Items.Item("FromDoc").Specific.String)
                                ' The selected value of AddType picks the source. With A, FromDoc
                                ' holds a work order's U_PrdEntry value; with any other value,
                                ' FromDoc is treated as a DocEntry of @SJ_MMSDSPH.
                                Dim addtype As String = Trim(P_Form.Items.Item("AddType").Specific.selected.value)

                                If addtype = "A" Then

                                    ' The work order is joined through OriginNum to a sales order,
                                    ' and through the same item code to that order's lines. Every
                                    ' join is a left join, so a work order without a sales order
                                    ' still returns a row with blank order fields and the
                                    ' customer-label flag set to N.
                                    sqlstr = "  select t0.U_PrdEntry 流程卡号, " & vbLf &
                                        "        isnull(t0.DocEntry,'') 加工单号," & vbLf &
                                        "        isnull(cast(t1.DocEntry  as varchar),'') 销售订单号," & vbLf &
                                        "        case when   isnull(cast(t1.DocEntry  as varchar),'')<>'' then 'Y' else 'N' end 是否客户标签," & vbLf &
                                        "        isnull(cast(t2.LineNum  as varchar),'') 销售订单行号," & vbLf &
                                        "        isnull(cast(t1.NumAtCard  as varchar),'') 客户订单," & vbLf &
                                        "        isnull(t0.CardCode ,'') 客户编号, " & vbLf &
                                        "        isnull(t6.CardName,'') 客户名称, " & vbLf &
                                        "        isnull(t0.ItemCode,'') 物料编号, " & vbLf &
                                        "        isnull(t2.SubCatNum,'') 客户料号," & vbLf &
                                        "        isnull(t3.U_ItemGG,'') 规格, " & vbLf &
                                        "        '' 颜色,  " & vbLf &
                                        "        '' 尺寸,  " & vbLf &
                                        "        '' 客户料号, " & vbLf &
                                        "        isnull(t0.ProdName,'') 物料名称, " & vbLf &
                                        "        isnull(t0.PlannedQty,0) 订单数量," & vbLf &
                                        "        0 本次发出数量, isnull(t0.U_Batch,'') 批次, " & vbLf &
                                        "        CONVERT(varchar(100), t0.DueDate ,112) 生产日期, " & vbLf &
                                        "        CONVERT(varchar(100), t0.DueDate, 112) 标签日期 " & vbLf &
                                        "       from OWOR t0 " & vbLf &
                                        "       left join ORDR t1 on t0.OriginNum=t1.DocEntry " & vbLf &
                                        "       left join RDR1 t2 on  t1.DocEntry=t2.DocEntry and t0.ItemCode=t2.ItemCode" & vbLf &
                                        "       left join OITM t3 on t0.ItemCode=t3.ItemCode " & vbLf &
                                        "       left join ocrd  t6 on t0.CardCode=t6.CardCode " & vbLf &
                                        "       where t0.U_PrdEntry='" & Replace(Trim(P_Form.Items.Item("FromDoc").Specific.String), "'", "''") & "'"
                                    DTR = Get_DataRow(sqlstr, Connection, "")
                                    ' If the sales order holds several lines for the same item,
                                    ' several rows come back, and only the first row, DTR(0), is
                                    ' copied.
                                    If DTR.Length > 0 Then
                                        Try
                                            ' Freezing holds screen redraws while the fields are
                                            ' filled. The Finally block unfreezes even when a
                                            ' SetValue throws; the exception text goes to the
                                            ' status bar, and the fields set so far stay in place.
                                            P_Form.Freeze(True)
                                            DBD.SetValue("U_OWORNum", 0, DTR(0).Item("加工单号"))
                                            DBD.SetValue("U_FromDoc", 0, DTR(0).Item("流程卡号"))
                                            DBD.SetValue("U_CardCode", 0, DTR(0).Item("客户编号"))
                                            DBD.SetValue("U_CardName", 0, DTR(0).Item("客户名称"))
                                            DBD.SetValue("U_CardOD", 0, DTR(0).Item("销售订单号"))
                                            DBD.SetValue("U_CardODLin", 0, DTR(0).Item("销售订单行号"))
                                            DBD.SetValue("U_NumAtCard", 0, DTR(0).Item("客户订单"))
                                            DBD.SetValue("U_ItemCode", 0, DTR(0).Item("物料编号"))
                                            DBD.SetValue("U_SubCatNum", 0, DTR(0).Item("客户料号"))
                                            DBD.SetValue("U_ItemGG", 0, DTR(0).Item("规格"))
                                            ' The colour and size columns are constant empty
                                            ' strings in the query, so each scan clears these
                                            ' fields.
                                            DBD.SetValue("U_Color", 0, DTR(0).Item("颜色"))
                                            DBD.SetValue("U_SIZE", 0, DTR(0).Item("尺寸"))
                                            DBD.SetValue("U_ISCardBQ", 0, DTR(0).Item("是否客户标签"))
                                            DBD.SetValue("U_SubCatNum", 0, DTR(0).Item("客户料号"))
                                            ' U_Qty takes the work order's planned quantity, while
                                            ' U_LineQty always starts at 0 from the query's
                                            ' constant column.
                                            DBD.SetValue("U_Qty", 0, DTR(0).Item("订单数量"))
                                            DBD.SetValue("U_Batch", 0, DTR(0).Item("批次"))
                                            DBD.SetValue("U_LineQty", 0, DTR(0).Item("本次发出数量"))
                                            ' Both dates come from the work order's DueDate,
                                            ' formatted by style 112 as yyyymmdd text, which is
                                            ' the form DBDataSource.SetValue accepts for date
                                            ' fields.
                                            DBD.SetValue("U_SCDate", 0, DTR(0).Item("生产日期"))
                                            DBD.SetValue("U_BQDate", 0, DTR(0).Item("标签日期"))
                                        Catch ex As Exception
                                            SboApplication.SetStatusBarMessage(ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                        Finally
                                            P_Form.Freeze(False)
                                        End Try
                                    Else
                                        ' When no work order matches, the click is cancelled and
                                        ' the form is left unchanged.
                                        SboApplication.SetStatusBarMessage("没有获取到数据，请检查", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                        BubbleEvent = False
                                    End If
                                Else
                                    ' In this branch FromDoc is matched against the DocEntry of
                                    ' @SJ_MMSDSPH. ISNULL defaults give document type A and
                                    ' outsourcing flag N when those fields are empty. Of the
                                    ' selected columns, only document type, operation name and
                                    ' content, outsourcing flag, and supplier code and name are
                                    ' copied below.
                                    sqlstr = " Select T0.DocEntry 施工单号, " & vbLf &
                                        "        ISNULL(T0.U_DocType,'A') 单据类型, " & vbLf &
                                        "        ISNULL(T0.U_OPName,'') 工序描述, " & vbLf &
                                        "        ISNULL(T0.U_OPDesc,'') 工序内容, " & vbLf &
                                        "        ISNULL(T0.U_Subcont,'N') 需委外, " & vbLf &
                                        "        ISNULL(T0.U_CardCode,'') 委外商代码, " & vbLf &
                                        "        ISNULL(T0.U_CardName,'') 委外商名称, " & vbLf &
                                        "        ISNULL(T0.U_ItemArea,0) 工件面积, " & vbLf &
                                        "        ISNULL(CONVERT(varchar(12),T0.U_ToDate,112),'') 计划完工日期, " & vbLf &
                                        "        ISNULL(T0.U_ToTime,0) 计划完工时间, " & vbLf &
                                        "        ISNULL(T0.U_Remark,'')  备注 " & vbLf &
                                        " FROM [@SJ_MMSDSPH] T0 LEFT JOIN OITM T1 ON T0.U_ItemCode = T1.ItemCode  WHERE T0.DocEntry = '" & Replace(FromDoc, "'", "''") & "'"
                                    DTR = Get_DataRow(sqlstr, Connection, "")
                                    If DTR.Length > 0 Then
                                        Try
                                            P_Form.Freeze(True)
                                            DBD.SetValue("U_DocType", 0, DTR(0).Item("单据类型"))
                                            DBD.SetValue("U_OPName", 0, DTR(0).Item("工序描述"))
                                            DBD.SetValue("U_OPDesc", 0, DTR(0).Item("工序内容"))
                                            DBD.SetValue("U_Subcont", 0, DTR(0).Item("需委外"))
                                            DBD.SetValue("U_CardCode", 0, DTR(0).Item("委外商代码"))
                                            DBD.SetValue("U_CardName", 0, DTR(0).Item("委外商名称"))
                                        Catch ex As Exception
                                            SboApplication.SetStatusBarMessage(ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                        Finally
                                            P_Form.Freeze(False)
                                        End Try
                                    Else
                                        ' As in the work-order branch, no matching row cancels the
                                        ' click.
                                        SboApplication.SetStatusBarMessage("没有获取到数据，请检查", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                        BubbleEvent = False
                                    End If
                                End If
                            Else

                            End If

                        End If


                    End If
                End If
            Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                ' Choose-from-list results are read only after the selection has been made.
                If pVal.BeforeAction = False Then
                    If pVal.ItemUID = "CardCode" Then
                        Try
                            ' Code and name are set in separate Try blocks, so a failure reading
                            ' or writing one still lets the other be filled. Errors from either
                            ' are dropped without a message.
                            P_Form.Items.Item("CardCode").Specific.string = Get_CHOOSE_FROM_LIST_Value(P_Form, pVal, "CardCode", 0)
                        Catch ex As Exception

                        End Try
                        Try
                            P_Form.Items.Item("CardName").Specific.string = Get_CHOOSE_FROM_LIST_Value(P_Form, pVal, "CardName", 0)
                        Catch ex As Exception

                        End Try
                        ' Refresh redraws the form with the newly written values.
                        P_Form.Refresh()
                    End If
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Menu commands are resolved against the active form, not by UID, so each helper acts on
    ''' whichever form has focus. Menu 1282 is routed only after the action, while 1281 and the four
    ''' navigation IDs reach their helpers in both phases and each helper checks the phase itself.
    ''' Any exception is shown in full in the status bar instead of propagating.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Dim P_Form As SAPbouiCOM.Form
        P_Form = SboApplication.Forms.ActiveForm()
        Try
            If pVal.MenuUID = "1282" And pVal.BeforeAction = False Then
                Menu_Add(pVal)
            ElseIf pVal.MenuUID = "1281" Then
                Menu_Find(pVal)
            ElseIf pVal.MenuUID = "1290" Or pVal.MenuUID = "1288" Or pVal.MenuUID = "1289" Or pVal.MenuUID = "1291" Then
                Menu_Navigate(pVal)
            End If
        Catch ex As Exception
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub
    ''' <summary>
    ''' After the form switches to a new record, the menu that triggered this is disabled so it
    ''' cannot be re-entered while adding, and 1281 is enabled. User and Date are then filled, with
    ''' the value 0 passed for Date as given.
    ''' </summary>
    Private Sub Menu_Add(ByRef pVal As SAPbouiCOM.MenuEvent)
        If pVal.BeforeAction = False Then
            Dim P_Form As SAPbouiCOM.Form
            P_Form = SboApplication.Forms.ActiveForm
            P_Form.Freeze(True)
            P_Form.EnableMenu("1282", False)
            P_Form.EnableMenu("1281", True)
            Set_ItemValue("User", P_Form, sSysUserName, "WL_XL")
            Set_ItemValue("Date", P_Form, 0, "WL_XL")
            P_Form.Freeze(False)
        End If
    End Sub
    ''' <summary>
    ''' Works as the reverse of Menu_Add: once find mode is entered, 1282 becomes available again
    ''' and 1281 is disabled.
    ''' </summary>
    Private Sub Menu_Find(ByRef pVal As SAPbouiCOM.MenuEvent)
        'sub find
        If pVal.BeforeAction = False Then
            Dim P_Form As SAPbouiCOM.Form
            P_Form = SboApplication.Forms.ActiveForm
            P_Form.EnableMenu("1282", True)
            P_Form.EnableMenu("1281", False)
        End If
    End Sub
    ''' <summary>
    ''' Both menus are re-enabled in both phases, before the phase check, so after moving to any
    ''' record both add and find are open. The after-action branch does nothing.
    ''' </summary>
    Private Sub Menu_Navigate(ByRef pVal As SAPbouiCOM.MenuEvent)
        Dim P_Form As SAPbouiCOM.Form
        P_Form = SboApplication.Forms.ActiveForm
        P_Form.EnableMenu("1282", True)
        P_Form.EnableMenu("1281", True)
        If pVal.BeforeAction = False Then

        End If
    End Sub

    ''' <summary>
    ''' Runs only in the before phase. Superusers skip the rights check and keep every mode, as do
    ''' users whose right for SJ_PLOT is F. Other users are forced into OK mode with view-only
    ''' supported modes plus the flag value 4.
    ''' </summary>
    Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, ByVal docFormXml As String, ByVal bModule As Boolean)

        If pVal.BeforeAction = True Then
            Dim oForm As SAPbouiCOM.Form
            ' The form layout is read from the embedded resource named by docFormXml in the
            ' executing assembly, and FormCount is passed to FormCreate_AddFields.
            oForm = FormCreate_AddFields(SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(docFormXml), FormCount, Connection, "", "")
            ' Defaults are applied before the rights check, so the mode set below is kept.
            Set_FormData(oForm)
            If Check_IsSuperUser(SboApplication.Company.UserName, Connection) = False Then
                If Get_FormRight("SJ_PLOT", SboApplication.Company.UserName, Connection) = "F" Then
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_All
                Else
                    oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_View
                    oForm.SupportedModes += 4
                End If
            End If

            ' The form is shown only after its mode and rights are settled, so the user first sees
            ' it in its final mode.
            oForm.Visible = True
        End If
    End Sub
    Private Sub Set_FormData(oForm As SAPbouiCOM.Form)
        Dim sDate, sUser As String
        ' The date is taken through Get_NowDate with the database connection, not from the local
        ' clock.
        sDate = Get_NowDate(Connection)
        sUser = SboApplication.Company.UserName
        ' Add mode is set before the defaults are written, so U_Date and U_User land in the new
        ' record's header row of @SJ_PLOT.
        oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE
        oForm.EnableMenu("1282", False) '屏蔽窗体 添加新行
        ' The report type links the form to a print layout type, and LayoutKeyInfo then supplies
        ' which record is printed.
        oForm.ReportType = "A103"
        oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE
        Set_ItemValue_DBS("U_Date", oForm, sDate, "@SJ_PLOT", "WL_XL")
        Set_ItemValue_DBS("U_User", oForm, sUser, "@SJ_PLOT", "WL_XL")

    End Sub
    Public Sub LayoutKeyInfo(ByRef BOInfo As SAPbouiCOM.LayoutKeyInfo, ByRef BubbleEvent As Boolean)
        Dim P_Form As SAPbouiCOM.Form
        P_Form = SboApplication.Forms.ActiveForm
        ' The layout key is the DocEntry text shown on the active form, so printing targets the
        ' record currently on screen.
        BOInfo.LayoutKey = P_Form.Items.Item("DocEntry").Specific.string
    End Sub

End Class
End Namespace
