' Drives a Business One user-defined document form whose header is bound to @SJ_QCPS and whose
' lines are bound to @SJ_QCPS1, reacting to the form-data, item, menu and layout events the UI API
' raises. Saving is gated by per-line quantity rules on the nonconforming quantity. The Create
' button turns unprocessed lines into one stock transfer and/or one purchase return through the DI
' API inside one transaction, then writes the new document keys and the U_IsCreate/U_IsReturn
' flags back to the lines. After loads, saves and Create, the same refresh locks header fields,
' sets the Create button from the user's OUSR.U_PurStor flag and makes processed rows read-only,
' while Set_FormData seeds header defaults whenever a new document starts.
Imports System.Reflection
Imports System.Xml
Imports System.Data
Imports PublicClass.PublicFun
Namespace MMS
''' <summary>
''' Event handler class for the form. Each handler reads its state from SboApplication, the matrix
''' "Mat1" and the two DB data sources rather than from instance fields, so any instance can serve
''' any open copy of the form.
''' </summary>
Public Class SJ_QCPS
    Inherits BaseForm

    Public Shared sProCode As String

#Region "FormDataEvent"
    ''' <summary>
    ''' Runs the post-load refresh. Only the after-action pass does work, so the data sources
    ''' already hold the loaded document when the row flags are read.
    ''' </summary>
    Public Sub FormDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.Item(BusinessObjectInfo.FormUID)
        Dim oMatrix As SAPbouiCOM.Matrix = CType(oForm.Items.Item("Mat1").Specific, SAPbouiCOM.Matrix)
        Dim rowcount As Integer
        Dim sql As String
        Dim oDBDataSource As SAPbouiCOM.DBDataSource
        ' Line data source. Its offsets are 0-based while matrix rows are 1-based, so matrix row n
        ' maps to offset n-1 below.
        oDBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_QCPS1")
        ' The before-action pass is ignored entirely; nothing here can cancel a load.
        If Not BusinessObjectInfo.BeforeAction Then
            Try
                oForm.Freeze(True)
                oForm.Items.Item("DocNum").Enabled = False
                oForm.Items.Item("Status").Enabled = False

                ' Clicks WL_XL first so that focus is not left on an item that was just disabled.
                oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                Dim s As String = ""
                ' Reads the current user's U_PurStor flag, with NULL read as 'N'. 'N' disables
                ' Create and any other value enables it. If the user row is missing, the button
                ' keeps its current state.
                s = "SELECT ISNULL(U_PurStor,'N') FROM OUSR WHERE USER_CODE = N'" & Sql_Text(Trim(sSysUserName)) & "' "
                RecordSet = Get_DataRow(s, Connection)
                ' An empty result leaves Create untouched, so its state depends on whatever was
                ' set before this event.
                If RecordSet.Length > 0 Then
                    If Trim(RecordSet(0)(0)) = "N" Then
                        oForm.Items.Item("Create").Enabled = False
                    Else
                        oForm.Items.Item("Create").Enabled = True
                    End If
                End If
                ' Rows whose line was already moved by a stock transfer (U_IsCreate = 'Y') or
                ' returned (U_IsReturn = 'Y') are locked, so posted quantities cannot be edited.
                ' Other rows are left as they are.
                If oMatrix.VisualRowCount > 0 Then
                    For intRow As Integer = 1 To oMatrix.VisualRowCount
                        ' Offset intRow - 1 aligns the 1-based matrix row with the 0-based data
                        ' source row. For example, matrix row 1 reads offset 0.
                        If Trim(oDBDataSource.GetValue("U_IsCreate", intRow - 1)) = "Y" Or Trim(oDBDataSource.GetValue("U_IsReturn", intRow - 1)) = "Y" Then
                            oMatrix.CommonSetting.SetRowEditable(intRow, False)
                        Else
                        End If
                    Next
                End If
            Catch ex As Exception


            Finally
                oForm.Freeze(False)
            End Try

        End If
    End Sub
#End Region

#Region "ItemEvent"
    ''' <summary>
    ''' Central item-event dispatcher for choose-from-list fills, header date propagation, the save
    ''' checks on "1", the CopyFrom, ISOK and Create buttons, and the post-save refresh. Any
    ''' exception escaping the Select Case is shown in the status bar instead of reaching the UI
    ''' API.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String,
                                    ByRef pVal As SAPbouiCOM.ItemEvent,
                                    ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        Dim oMatrix As SAPbouiCOM.Matrix
        oForm = SboApplication.Forms.Item(FormUID)
        ' When this form has a child form registered in Form_ModuleHas (set by CopyFrom), the
        ' event is cancelled and the child form is brought to front. Processing still continues
        ' into the Select Case below.
        If Form_ModuleHas.ContainsKey(pVal.FormUID) Then
            BubbleEvent = False
            SboApplication.Forms.Item(Form_ModuleHas(pVal.FormUID).ToString).Select()
        End If
        ' Every branch below tests BeforeAction itself, because the same event arrives once before
        ' and once after the UI API handles it.
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                    oMatrix = CType(oForm.Items.Item("Mat1").Specific, SAPbouiCOM.Matrix)
                    If Not pVal.BeforeAction Then
                        ' Choose-from-list results are copied into the chosen row. DetePro fills
                        ' the inspection columns and stamps DeteDate with the server date.
                        ' TWarehouse fills the warehouse code only.
                        If pVal.ItemUID = "Mat1" Then
                            If pVal.ColUID = "DetePro" Then
                                Try
                                    ' Each column is filled in its own Try, so a field missing
                                    ' from the chosen record or a read-only cell skips only that
                                    ' column and the rest still fill.
                                    oMatrix.Columns.Item("DetePro").Cells.Item(pVal.Row).Specific.String = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Code", 0)
                                Catch ex As Exception
                                End Try
                                Try
                                    oMatrix.Columns.Item("DeteDesc").Cells.Item(pVal.Row).Specific.String = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Name", 0)
                                Catch ex As Exception
                                End Try
                                Try
                                    ' DeteType is a combo box, so the chosen value is selected by
                                    ' value rather than typed as text.
                                    oMatrix.Columns.Item("DeteType").Cells.Item(pVal.Row).Specific.Select(Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_DeteType", 0), SAPbouiCOM.BoSearchKey.psk_ByValue)
                                Catch ex As Exception
                                End Try
                                Try
                                    oMatrix.Columns.Item("DeteTool").Cells.Item(pVal.Row).Specific.String = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_DeteTool", 0)
                                Catch ex As Exception
                                End Try
                                Try
                                    oMatrix.Columns.Item("PassCaps").Cells.Item(pVal.Row).Specific.String = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_PassCaps", 0)
                                Catch ex As Exception
                                End Try
                                Try
                                    oMatrix.Columns.Item("PassLow").Cells.Item(pVal.Row).Specific.String = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_PassLow", 0)
                                Catch ex As Exception
                                End Try
                                Try
                                    oMatrix.Columns.Item("DeteLevl").Cells.Item(pVal.Row).Specific.String = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_DeteLevl", 0)
                                Catch ex As Exception
                                End Try
                                Try
                                    ' DeteDate is taken from Get_NowDate(Connection), the date
                                    ' reported through the database connection, not the client
                                    ' clock.
                                    oMatrix.Columns.Item("DeteDate").Cells.Item(pVal.Row).Specific.String = Get_NowDate(Connection)
                                Catch ex As Exception
                                End Try
                            ElseIf pVal.ColUID = "TWarehouse" Then
                                Try
                                    oMatrix.Columns.Item("TWarehouse").Cells.Item(pVal.Row).Specific.String = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "WhsCode", 0)
                                Catch ex As Exception
                                End Try
                            End If
                        ElseIf pVal.ItemUID = "CardCode" Then
                            Try
                                oForm.Items.Item("CardCode").Specific.String = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CardCode", 0)
                            Catch ex As Exception
                            End Try
                            Try
                                oForm.Items.Item("CardName").Specific.String = Get_CardName(oForm.Items.Item("CardCode").Specific.String, Connection)
                            Catch ex As Exception
                            End Try
                        ElseIf pVal.ItemUID = "CardName" Then
                            Try
                                oForm.Items.Item("CardCode").Specific.String = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CardCode", 0)
                            Catch ex As Exception
                            End Try
                            Try
                                oForm.Items.Item("CardName").Specific.String = Get_CardName(oForm.Items.Item("CardCode").Specific.String, Connection)
                            Catch ex As Exception
                            End Try
                        ElseIf pVal.ItemUID = "CheckUser" Then
                            Try
                                oForm.Items.Item("CheckUser").Specific.String = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Code", 0)
                            Catch ex As Exception
                            End Try
                        End If
                        ' Any after-action choose-from-list, on any item, moves an OK-mode form
                        ' into update mode so the filled values can be saved.
                        If oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                    End If
                Case SAPbouiCOM.BoEventTypes.et_VALIDATE
                    ' Only a real change to DocDate or DocTime, after the UI API has accepted it,
                    ' rewrites the claim date and time on every line.
                    If (pVal.ItemUID = "DocDate" Or pVal.ItemUID = "DocTime") And Not pVal.BeforeAction And pVal.ItemChanged Then
                        oMatrix = CType(oForm.Items.Item("Mat1").Specific, SAPbouiCOM.Matrix)
                        SboApplication.SetStatusBarMessage("开始刷新!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        oForm.Freeze(True)
                        Try
                            ' RowCount covers every matrix row. For example, a change of DocDate
                            ' on a 5-row document writes ClaimDate and ClaimTime five times while
                            ' the form is frozen.
                            For iRow As Integer = 1 To oMatrix.RowCount
                                oMatrix.Columns.Item("ClaimDate").Cells.Item(iRow).Specific.String = oForm.Items.Item("DocDate").Specific.String
                                oMatrix.Columns.Item("ClaimTime").Cells.Item(iRow).Specific.String = oForm.Items.Item("DocTime").Specific.String
                            Next
                        Finally
                            oForm.Freeze(False)
                        End Try
                        SboApplication.SetStatusBarMessage("刷新结束!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                    End If
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    ' Before-action checks on "1" in add or update mode. Setting BubbleEvent to
                    ' False and leaving the Sub cancels the save, and the first failing rule wins.
                    If pVal.BeforeAction Then
                        If pVal.ItemUID = "1" And (oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE OrElse oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE) Then
                            Dim ods As SAPbouiCOM.DBDataSource
                            ods = oForm.DataSources.DBDataSources.Item("@SJ_QCPS")
                            ' Header U_Status 'Y' marks a document whose postings are complete, so
                            ' edits are refused from here on.
                            If Trim(ods.GetValue("U_Status", 0)) = "Y" Then
                                SboApplication.SetStatusBarMessage("已经创建完成，不允许执行此操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If
                            If Trim(oForm.Items.Item("CardCode").Specific.String) = "" Then
                                SboApplication.SetStatusBarMessage("供应商代码缺失，字段供应商!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If
                            ' Menu_Del_MatErrRow runs before the matrix is read again, so every
                            ' check below sees the rows it leaves keyed on U_ItemCode.
                            Menu_Del_MatErrRow("Mat1", "@SJ_QCPS1", oForm, "U_ItemCode")
                            oMatrix = CType(oForm.Items.Item("Mat1").Specific, SAPbouiCOM.Matrix)
                            If oMatrix.VisualRowCount > 0 Then
                                ' Rules per visible row: item, purchase document and purchase line
                                ' must be set; OutQty + RBQty must equal LQty; both must not be 0;
                                ' and a non-zero OutQty needs an OResult.
                                For i As Integer = 1 To oMatrix.VisualRowCount
                                    If Trim(oMatrix.Columns.Item("ItemCode").Cells.Item(i).Specific.String) = "" Then
                                        SboApplication.SetStatusBarMessage("不允许添加空数据!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                        BubbleEvent = False
                                        Exit Sub
                                    End If
                                    If Trim(oMatrix.Columns.Item("PchkDoc").Cells.Item(i).Specific.String) = "" Then
                                        SboApplication.SetStatusBarMessage("第[" & i & "]行采购订单不能为空!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                        BubbleEvent = False
                                        Exit Sub
                                    End If
                                    If Trim(oMatrix.Columns.Item("PchkLine").Cells.Item(i).Specific.String) = "" Then
                                        SboApplication.SetStatusBarMessage("第[" & i & "]行采购订单行不能为空!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                        BubbleEvent = False
                                        Exit Sub
                                    End If
                                    ' Blank cells count as 0. Example: LQty 10 passes with OutQty
                                    ' 4 and RBQty 6, but fails with OutQty 4 and RBQty 5 because 9
                                    ' <> 10.
                                    If CDbl(IIf(Trim(oMatrix.Columns.Item("OutQty").Cells.Item(i).Specific.String) = "", 0, oMatrix.Columns.Item("OutQty").Cells.Item(i).Specific.String)) + CDbl(IIf(Trim(oMatrix.Columns.Item("RBQty").Cells.Item(i).Specific.String) = "", 0, oMatrix.Columns.Item("RBQty").Cells.Item(i).Specific.String)) <> CDbl(IIf(Trim(oMatrix.Columns.Item("LQty").Cells.Item(i).Specific.String) = "", 0, oMatrix.Columns.Item("LQty").Cells.Item(i).Specific.String)) Then
                                        SboApplication.SetStatusBarMessage("第[" & i & "]其他处理数量和让步接收数量之和必须等于不合格数量!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                        BubbleEvent = False
                                        Exit Sub
                                    End If
                                    ' Rejects a row that splits nothing. With LQty 0, OutQty 0 and
                                    ' RBQty 0 the previous sum check passes, so this check is what
                                    ' stops the row.
                                    If CDbl(IIf(Trim(oMatrix.Columns.Item("OutQty").Cells.Item(i).Specific.String) = "", 0, oMatrix.Columns.Item("OutQty").Cells.Item(i).Specific.String)) = 0 AndAlso CDbl(IIf(Trim(oMatrix.Columns.Item("RBQty").Cells.Item(i).Specific.String) = "", 0, oMatrix.Columns.Item("RBQty").Cells.Item(i).Specific.String)) = 0 Then
                                        SboApplication.SetStatusBarMessage("第[" & i & "]其他处理数量和让步接收数量不能同时为0!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                        BubbleEvent = False
                                        Exit Sub
                                    End If
                                    ' A blank OResult is treated as "X", so blank and "X" both
                                    ' count as no handling chosen. Example: OutQty 3 with OResult
                                    ' blank is refused, while OutQty 0 with OResult blank passes.
                                    If Trim(IIf(Trim(oMatrix.Columns.Item("OResult").Cells.Item(i).Specific.Value.ToString()) = "", "X", oMatrix.Columns.Item("OResult").Cells.Item(i).Specific.Value.ToString())) = "X" Then
                                        If CDbl(IIf(Trim(oMatrix.Columns.Item("OutQty").Cells.Item(i).Specific.String) = "", 0, oMatrix.Columns.Item("OutQty").Cells.Item(i).Specific.String)) <> 0 Then
                                            SboApplication.SetStatusBarMessage("第[" & i & "]当其他处理数量不等于0时，必须确认其他处理方式!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                            BubbleEvent = False
                                            Exit Sub
                                        End If
                                    End If
                                Next
                            Else
                                ' An empty matrix is refused as well, so a document cannot be
                                ' saved without lines.
                                SboApplication.SetStatusBarMessage("不允许添加空数据!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If
                        End If
                    End If
                    ' CopyFrom opens a loading form tied to this one. It works only in add mode,
                    ' and the supplier code already on the header is carried over.
                    If Not pVal.BeforeAction AndAlso pVal.ItemUID = "CopyFrom" Then
                        If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                            SboApplication.SetStatusBarMessage("请在添加模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            Exit Sub
                        End If
                        Dim sCardCode As String = ""
                        If oForm.Items.Item("CardCode").Specific.String <> "" Then
                            sCardCode = oForm.Items.Item("CardCode").Specific.String
                        End If
                        ' oForm is reassigned here, so from this point every reference in this
                        ' branch addresses the new loading form, not the document form.
                        oForm = FormCreate(SboApplication, Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.不合格评审_加载.xml"), FormCount)
                        oForm.Items.Item("Type").Specific.Select("S", SAPbouiCOM.BoSearchKey.psk_ByValue)
                        ' Registers the link in both directions: this form to the loading form,
                        ' and the loading form back to this form. The entry in Form_ModuleHas is
                        ' what makes the check at the top of ItemEvent redirect events to the
                        ' child.
                        Form_ModuleHas.Add(pVal.FormUID, oForm.UniqueID)
                        Module_FormModuleHas.Add(oForm.UniqueID, pVal.FormUID)
                        ' CardCode is set after the Type selection and registration. sCardCode is
                        ' "" when the header had no supplier.
                        oForm.Items.Item("CardCode").Specific.String = sCardCode
                    ElseIf Not pVal.BeforeAction AndAlso pVal.ItemUID = "ISOK" AndAlso oForm.Items.Item("ISOK").Enabled Then
                        Dim strUpdate As String = ""
                        ' DocEntry comes from the form item, and Sql_Text doubles any quote before
                        ' it is embedded in the SQL literal.
                        strUpdate = "UPDATE [@SJ_QCPS] SET U_Status = 'Y' WHERE DocEntry = '" & Sql_Text(Trim(oForm.Items.Item("DocEntry").Specific.string)) & "' "
                        PublicClass.PublicFun.RecordSet(strUpdate, Connection)
                        SboApplication.SetStatusBarMessage("评审确认成功！", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        ' Menu item 1304 is activated after the direct update. It does not go
                        ' through the form's data sources.
                        SboApplication.ActivateMenuItem("1304")
                    ElseIf Not pVal.BeforeAction AndAlso pVal.ItemUID = "Create" AndAlso oForm.Items.Item("Create").Enabled Then
                        ' Requires OK mode, so the document is saved and the data sources match
                        ' the database rows that the queries below read.
                        If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                            SboApplication.SetStatusBarMessage("请在确定模式下操作！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        End If
                        If Trim(oForm.Items.Item("CardCode").Specific.String) = "" Then
                            SboApplication.SetStatusBarMessage("客户编码不能为空，请检查！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        End If
                        Dim sql1 As String = ""
                        ' Checks status in the database rather than on the form. 'Y' means already
                        ' posted and 'C' means cancelled, and both stop Create.
                        sql1 = "select DocEntry from  [@SJ_QCPS] where   DocEntry = '" & Sql_Text(Trim(oForm.Items.Item("DocEntry").Specific.String)) & "' AND  ISNULL(U_Status,'') = 'Y' "
                        Dim dr() As System.Data.DataRow = Get_DataRow(sql1, Connection)
                        If dr.Length > 0 Then
                            SboApplication.SetStatusBarMessage("当前单据内容已经过账完毕，操作终止！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        End If
                        sql1 = "select DocEntry from  [@SJ_QCPS] where   DocEntry = '" & Sql_Text(Trim(oForm.Items.Item("DocEntry").Specific.String)) & "' AND  ISNULL(U_Status,'') = 'C' "
                        dr = Get_DataRow(sql1, Connection)
                        If dr.Length > 0 Then
                            SboApplication.SetStatusBarMessage("当前单据已经取消，操作终止！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        End If
                        ' Finds the first line, in VisOrder order, whose LQty differs from TgdQty
                        ' + OutQty. VisOrder is 0-based, so VisOrder + 1 gives the row number
                        ' shown to the user; for example, VisOrder 2 is reported as row 3.
                        sql1 = "select TOP 1 VisOrder+1 VisOrder,isnull(u_itemcode,'') u_itemcode from  [@SJ_QCPS1] where   DocEntry = '" & Sql_Text(Trim(oForm.Items.Item("DocEntry").Specific.String)) & "' AND  ISNULL(U_LQty,0) <> ISNULL(U_TgdQty,0)+ISNULL(U_OutQty,0) ORDER BY VisOrder "
                        dr = Get_DataRow(sql1, Connection)
                        If dr.Length > 0 Then
                            SboApplication.SetStatusBarMessage("行 - [" & Trim(dr(0)(0)) & "] 对应物料 - [" & Trim(dr(0)(1)) & "] 的转良数量+其他处理数量<>不合格数，清确认分配的值！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        End If
                        ' Set_MsgBox asks for confirmation. Anything other than a positive answer
                        ' cancels with nothing posted.
                        If Set_MsgBox(SboApplication, SBOLanguage, "确认要进行交易过账?", "Do you want to Create delivery?", "是", "否", "Yes", "No") Then
                        Else
                            BubbleEvent = False
                            Exit Sub
                        End If
                        '目的在于 发生不合格，需要转储创建转储单，不需要退货的行依然能转储创建转储单，相反也可以
                        Dim sCheckVal As String = ""
                        Dim IsTgd As Boolean = False
                        Dim IsTH As Boolean = False
                        ' Returns two flags over the document's lines. The first is TRUE when a
                        ' not-yet-transferred line has TgdQty > 0 or OResult 'A' with OutQty > 0.
                        ' The second is TRUE when a not-yet-returned line has OResult 'B' with
                        ' OutQty > 0. As an aggregate, the query always yields one row.
                        sCheckVal = "select case when sum( case when isnull(t0.U_IsCreate,N'N') <> N'Y' then isnull(t0.U_TgdQty,0) else 0 end)>0 " & vbLf & _
                                    "				  or sum( case when isnull(t0.U_IsCreate,N'N') <> N'Y' and isnull(t0.U_OResult,'N') = N'A' then t0.U_OutQty else 0 end)>0 " & vbLf & _
                                    "			then 'TRUE' else 'FALSE' end ,   " & vbLf & _
                                    "		case when sum( case when isnull(t0.U_IsReturn,N'N') <> N'Y' and isnull(t0.U_OResult,'N') = N'B' then t0.U_OutQty else 0 end)>0 then 'TRUE' else 'FALSE' end   " & vbLf & _
                                    "from [@SJ_QCPS1] t0  " & vbLf & _
                                    "where t0.DocEntry = N'" & Sql_Text(Trim(oForm.Items.Item("DocEntry").Specific.String)) & "' "
                        RecordSet = Get_DataRow(sCheckVal, Connection)
                        If RecordSet.Length > 0 Then
                            ' The four combinations set IsTgd and IsTH. Both FALSE means nothing
                            ' is left to post, so Create stops before any DI object is built.
                            If CBool(RecordSet(0)(0)) And CBool(RecordSet(0)(1)) Then
                                IsTgd = True : IsTH = True
                            ElseIf Not CBool(RecordSet(0)(0)) And Not CBool(RecordSet(0)(1)) Then
                                IsTgd = False : IsTH = False
                                SboApplication.SetStatusBarMessage("未找到需要转储或退货的单据信息，请检查！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            ElseIf CBool(RecordSet(0)(0)) And Not CBool(RecordSet(0)(1)) Then
                                IsTgd = True : IsTH = False
                            ElseIf Not CBool(RecordSet(0)(0)) And CBool(RecordSet(0)(1)) Then
                                IsTgd = False : IsTH = True
                            End If
                        End If
                        Dim oDBDataSource As SAPbouiCOM.DBDataSource
                        Dim oDBDataSource1 As SAPbouiCOM.DBDataSource
                        oDBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_QCPS")
                        oDBDataSource1 = oForm.DataSources.DBDataSources.Item("@SJ_QCPS1")
                        ' SetCompany is called before any business object is requested, because
                        ' every DI object below is created from SBOCompany.
                        SetCompany(True, SboApplication, SBOCompany)
                        ' Both document objects are always created, but only the ones flagged by
                        ' IsTgd and IsTH get lines and are added.
                        Dim StockTransfer As SAPbobsCOM.StockTransfer = SBOCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oStockTransfer)
                        Dim oPurchaseReturn As SAPbobsCOM.Documents = SBOCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oPurchaseReturns)
                        Dim oRecordSet, oRecordSet1 As SAPbobsCOM.Recordset
                        oRecordSet = SBOCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                        oRecordSet1 = SBOCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                        ' Everything from StartTransaction to the commit runs as one DI
                        ' transaction. Each failure path rolls back, so neither document and none
                        ' of the line-flag updates remain after an error.
                        Try
                            SBOCompany.StartTransaction()
                            ' Header fields are set only on the documents that will be added, and
                            ' both use the client's current time.
                            If IsTgd Then
                                StockTransfer.CardCode = oForm.Items.Item("CardCode").Specific.String
                                StockTransfer.DocDate = Now
                                StockTransfer.TaxDate = Now
                            End If
                            If IsTH Then
                                oPurchaseReturn.CardCode = oForm.Items.Item("CardCode").Specific.String
                                oPurchaseReturn.DocDate = Now
                                oPurchaseReturn.TaxDate = Now
                                oPurchaseReturn.DocDueDate = Now
                            End If
                            oMatrix = CType(oForm.Items.Item("Mat1").Specific, SAPbouiCOM.Matrix)
                            Dim sTgdLineId As String = ""
                            Dim RTLineId As String = ""
                            Dim DocEntry As String = ""
                            ' Walks every line of the data source by 0-based offset and skips rows
                            ' with no item code. The same row can feed the transfer and the return
                            ' in one pass.
                            For i As Integer = 0 To oDBDataSource1.Size - 1
                                If Trim(oDBDataSource1.GetValue("U_ItemCode", i)) <> "" Then
                                    If IsTgd Then
                                        If Trim(oDBDataSource1.GetValue("U_IsCreate", i)) <> "Y" Then
                                            ' A row joins the transfer when it is not yet
                                            ' transferred and has either a TgdQty or an OResult
                                            ' 'A' OutQty. Both conditions can hold, producing two
                                            ' transfer lines for one row.
                                            If CDbl(oDBDataSource1.GetValue("U_TgdQty", i)) > 0 OrElse (Trim(oDBDataSource1.GetValue("U_OResult", i)) = "A" AndAlso CDbl(oDBDataSource1.GetValue("U_OutQty", i)) > 0) Then
                                                SboApplication.SetStatusBarMessage("正在转储第 " & i + 1 & " 行", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                                ' TgdQty moves from U_MWhsCode to U_GWhsCode.
                                                ' Example: TgdQty 6 creates one 6-unit transfer
                                                ' line, with a 6-unit batch entry when the item is
                                                ' batch-managed.
                                                If CDbl(oDBDataSource1.GetValue("U_TgdQty", i)) > 0 Then
                                                    StockTransfer.Lines.ItemCode = Trim(oDBDataSource1.GetValue("U_ItemCode", i))
                                                    StockTransfer.Lines.Quantity = CDbl(oDBDataSource1.GetValue("U_TgdQty", i))
                                                    StockTransfer.Lines.FromWarehouseCode = Trim(oDBDataSource1.GetValue("U_MWhsCode", i))
                                                    StockTransfer.Lines.WarehouseCode = Trim(oDBDataSource1.GetValue("U_GWhsCode", i))
                                                    ' Batch-managed items take U_BatchNo for the full
                                                    ' TgdQty. When U_GWhsCode has bins, the whole
                                                    ' quantity goes to the bin found from U_TLocation.
                                                    If Item_IsManBtchNum(Trim(IIf(IsDBNull(oDBDataSource1.GetValue("U_ItemCode", i)), 0, oDBDataSource1.GetValue("U_ItemCode", i)))) Then
                                                        ' Index 0 addresses the batch line the current
                                                        ' transfer line starts with.
                                                        StockTransfer.Lines.BatchNumbers.SetCurrentLine(0)
                                                        StockTransfer.Lines.BatchNumbers.BatchNumber = Trim(oDBDataSource1.GetValue("U_BatchNo", i))
                                                        StockTransfer.Lines.BatchNumbers.Quantity = CDbl(IIf(IsDBNull(oDBDataSource1.GetValue("U_TgdQty", i)), 0, oDBDataSource1.GetValue("U_TgdQty", i)))
                                                        StockTransfer.Lines.BatchNumbers.Add()
                                                        If If_WarehouseBinActivat(Trim(oDBDataSource1.GetValue("U_GWhsCode", i))) Then
                                                            StockTransfer.Lines.BinAllocations.SetCurrentLine(0)
                                                            StockTransfer.Lines.BinAllocations.BinActionType = SAPbobsCOM.BinActionTypeEnum.batToWarehouse
                                                            StockTransfer.Lines.BinAllocations.AllowNegativeQuantity = SAPbobsCOM.BoYesNoEnum.tNO
                                                            StockTransfer.Lines.BinAllocations.SerialAndBatchNumbersBaseLine = 0
                                                            ' Get_BinAbsEntryByLocation turns the row's
                                                            ' U_TLocation into the bin key the DI API expects.
                                                            StockTransfer.Lines.BinAllocations.BinAbsEntry = Get_BinAbsEntryByLocation(Trim(oDBDataSource1.GetValue("U_TLocation", i)))
                                                            StockTransfer.Lines.BinAllocations.Quantity = CDbl(IIf(IsDBNull(oDBDataSource1.GetValue("U_TgdQty", i)), 0, oDBDataSource1.GetValue("U_TgdQty", i)))
                                                            StockTransfer.Lines.BinAllocations.Add()
                                                        End If
                                                    Else
                                                        If If_WarehouseBinActivat(Trim(oDBDataSource1.GetValue("U_GWhsCode", i))) Then
                                                            StockTransfer.Lines.BinAllocations.SetCurrentLine(0)
                                                            StockTransfer.Lines.BinAllocations.BinActionType = SAPbobsCOM.BinActionTypeEnum.batToWarehouse
                                                            StockTransfer.Lines.BinAllocations.AllowNegativeQuantity = SAPbobsCOM.BoYesNoEnum.tNO
                                                            StockTransfer.Lines.BinAllocations.SerialAndBatchNumbersBaseLine = 0
                                                            StockTransfer.Lines.BinAllocations.BinAbsEntry = Get_BinAbsEntryByLocation(Trim(oDBDataSource1.GetValue("U_TLocation", i)))
                                                            StockTransfer.Lines.BinAllocations.Quantity = CDbl(IIf(IsDBNull(oDBDataSource1.GetValue("U_TgdQty", i)), 0, oDBDataSource1.GetValue("U_TgdQty", i)))
                                                            StockTransfer.Lines.BinAllocations.Add()
                                                        End If
                                                    End If
                                                    ' Lines.Add appends a fresh current line, so the
                                                    ' OResult 'A' branch below writes a separate
                                                    ' transfer line instead of overwriting this one.
                                                    StockTransfer.Lines.Add()
                                                End If
                                                '目的在于 发生不合格，需要转储创建转储单，不需要退货的行依然能转储创建转储单，相反也可以
                                                If Trim(oDBDataSource1.GetValue("U_OResult", i)) = "A" AndAlso CDbl(oDBDataSource1.GetValue("U_OutQty", i)) > 0 Then
                                                    StockTransfer.Lines.ItemCode = Trim(oDBDataSource1.GetValue("U_ItemCode", i))
                                                    StockTransfer.Lines.Quantity = CDbl(oDBDataSource1.GetValue("U_OutQty", i))
                                                    StockTransfer.Lines.FromWarehouseCode = Trim(oDBDataSource1.GetValue("U_MWhsCode", i))
                                                    StockTransfer.Lines.WarehouseCode = Trim(oDBDataSource1.GetValue("U_SWhsCode", i))
                                                    If Item_IsManBtchNum(Trim(IIf(IsDBNull(oDBDataSource1.GetValue("U_ItemCode", i)), 0, oDBDataSource1.GetValue("U_ItemCode", i)))) Then
                                                        StockTransfer.Lines.BatchNumbers.BatchNumber = Trim(oDBDataSource1.GetValue("U_BatchNo", i))
                                                        StockTransfer.Lines.BatchNumbers.Quantity = CDbl(oDBDataSource1.GetValue("U_OutQty", i))
                                                    End If
                                                    StockTransfer.Lines.Add()
                                                End If
                                                ' The row's LineId is collected once per transferred
                                                ' row, even when it produced two transfer lines, for
                                                ' the U_IsCreate update after posting.
                                                sTgdLineId = sTgdLineId & Trim(oDBDataSource1.GetValue("LineId", i)) & ","
                                            End If

                                        End If
                                    End If
                                    If IsTH Then
                                        If Trim(oDBDataSource1.GetValue("U_IsReturn", i)) <> "Y" Then
                                            ' A row joins the return only when it is not yet
                                            ' returned, has OResult 'B' and a positive OutQty.
                                            ' OResult 'A' rows never reach a return.
                                            If Trim(oDBDataSource1.GetValue("U_OResult", i)) = "B" AndAlso CDbl(oDBDataSource1.GetValue("U_OutQty", i)) > 0 Then
                                                SboApplication.SetStatusBarMessage("正在退货第 " & i + 1 & " 行", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                                oPurchaseReturn.Lines.ItemCode = Trim(oDBDataSource1.GetValue("U_ItemCode", i))
                                                oPurchaseReturn.Lines.Quantity = CDbl(oDBDataSource1.GetValue("U_OutQty", i))
                                                ' Unless MMS_INIT.NoSourceForPR is set, the return
                                                ' line is based on the goods receipt line in
                                                ' U_PurDoc/U_PurLine. Otherwise it is posted without
                                                ' a base document.
                                                If Not MMS_INIT.NoSourceForPR Then
                                                    oPurchaseReturn.Lines.BaseEntry = Trim(oDBDataSource1.GetValue("U_PurDoc", i))
                                                    oPurchaseReturn.Lines.BaseLine = Trim(oDBDataSource1.GetValue("U_PurLine", i))
                                                    oPurchaseReturn.Lines.BaseType = SAPbobsCOM.BoObjectTypes.oPurchaseDeliveryNotes
                                                End If
                                                oPurchaseReturn.Lines.WarehouseCode = Trim(oDBDataSource1.GetValue("U_MWhsCode", i))
                                                If Item_IsManBtchNum(Trim(IIf(IsDBNull(oDBDataSource1.GetValue("U_ItemCode", i)), 0, oDBDataSource1.GetValue("U_ItemCode", i)))) Then
                                                    oPurchaseReturn.Lines.BatchNumbers.BatchNumber = Trim(oDBDataSource1.GetValue("U_BatchNo", i))
                                                    oPurchaseReturn.Lines.BatchNumbers.Quantity = CDbl(oDBDataSource1.GetValue("U_OutQty", i))
                                                End If
                                                ' The user fields record which document, number and
                                                ' line the return came from, so return lines can be
                                                ' traced back to this document.
                                                oPurchaseReturn.Lines.UserFields.Fields.Item("U_BaseType").Value = "SJ_QCPS"
                                                oPurchaseReturn.Lines.UserFields.Fields.Item("U_BaseEntry").Value = Trim(oDBDataSource.GetValue("DocEntry", 0))
                                                oPurchaseReturn.Lines.UserFields.Fields.Item("U_BaseNum").Value = Trim(oDBDataSource.GetValue("DocNum", 0))
                                                oPurchaseReturn.Lines.UserFields.Fields.Item("U_BaseLine").Value = Trim(oDBDataSource1.GetValue("LineId", i))
                                                RTLineId = RTLineId & Trim(oDBDataSource1.GetValue("LineId", i)) & ","
                                                oPurchaseReturn.Lines.Add()
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                            ' Closes each comma list with '' so the IN clause stays valid even
                            ' when nothing was collected. Example: LineIds 3 and 5 give
                            ' "(3,5,'')".
                            sTgdLineId = "(" & sTgdLineId & "'')"
                            RTLineId = "(" & RTLineId & "'')"
                            ' The transfer is added before the return. A failed transfer rolls
                            ' back and stops before the return is attempted.
                            If IsTgd And IsTH Then

                                ' In the DI API, Add returns a non-zero error code on failure, so
                                ' a true result here means the add failed.
                                If StockTransfer.Add() Then
                                    Dim errCode3 As Integer
                                    Dim errMsg3 As String = ""
                                    SBOCompany.GetLastError(errCode3, errMsg3)
                                    If SBOCompany.InTransaction Then SBOCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                                    Dim sMessage As String = ""
                                    SboApplication.MessageBox("添加库存转储单\采购退货单 失败！" & errMsg3.ToString, 1, "Ok", "", "")
                                    Exit Sub
                                Else
                                    Dim sPatch As String = ""
                                    ' GetNewObjectCode returns the key of the most recently added
                                    ' object. The transfer's DocEntry must therefore go into
                                    ' sPatch before oPurchaseReturn.Add runs. DocEntry is then
                                    ' overwritten with the return's key.
                                    SBOCompany.GetNewObjectCode(DocEntry)
                                    ' Marks the transferred lines with U_IsCreate = 'Y' and stores
                                    ' the transfer's key in U_IMEntry. The query is only built
                                    ' here and runs after the return succeeds.
                                    sPatch = " update [@SJ_QCPS1] set u_iscreate = N'Y',U_IMEntry = '" & DocEntry & "' where   docentry = '" & Sql_Text(Trim(oForm.Items.Item("DocEntry").Specific.String)) & "' and LineId in " & sTgdLineId & " "
                                    Dim errCode2 As Integer
                                    Dim errMsg2 As String = ""
                                    If oPurchaseReturn.Add() Then
                                        SBOCompany.GetLastError(errCode2, errMsg2)
                                        If SBOCompany.InTransaction Then SBOCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                                        Dim sMessage As String = ""
                                        SboApplication.MessageBox("添加库存转储单\采购退货单 失败！" & errMsg2.ToString, 1, "Ok", "", "")
                                        Exit Sub
                                    Else
                                        Dim sPatch2 As String = ""
                                        SBOCompany.GetNewObjectCode(DocEntry)
                                        sPatch2 = " update [@SJ_QCPS1] set U_IsReturn = N'Y',U_PREntry = '" & DocEntry & "' where   docentry = '" & Sql_Text(Trim(oForm.Items.Item("DocEntry").Specific.String)) & "' and LineId in " & RTLineId & " "
                                        ' The IF EXISTS part makes the batch return a TRUE/FALSE
                                        ' row. It does not change any data.
                                        sPatch2 = sPatch2 & "   IF EXISTS(SELECT TOP 1 1  FROM [@SJ_QCPS1] WHERE DocEntry = '" & Sql_Text(Trim(oForm.Items.Item("DocEntry").Specific.String)) & "' AND ISNULL(U_IsCreate,'N') <> N'N' AND ISNULL(U_IsReturn,'N') <> N'N')  " & vbLf & _
                                                  "SELECT 'TRUE'  " & vbLf & _
                                                  "ELSE  " & vbLf & _
                                                  "SELECT 'FALSE' "
                                        sPatch2 = sPatch2 & "IF NOT EXISTS(SELECT TOP 1 1  FROM [@SJ_QCPS1] WHERE DocEntry = '" & Sql_Text(Trim(oForm.Items.Item("DocEntry").Specific.String)) & "' AND ISNULL(U_IsCreate,'N') = N'N'  AND ISNULL(U_IsReturn,'N') = N'N') " & vbLf & _
                                         "UPDATE [@SJ_QCPS] SET U_Status = 'Y' WHERE DocEntry = '" & Sql_Text(Trim(oForm.Items.Item("DocEntry").Specific.String)) & "' "
                                        ' Both updates run through SBOCompany recordsets before
                                        ' the commit, so the line flags are written in the same
                                        ' transaction as the documents.
                                        oRecordSet.DoQuery(sPatch)
                                        oRecordSet1.DoQuery(sPatch2)
                                        ' Commit happens only after both documents and both update
                                        ' batches succeed.
                                        SBOCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit)
                                        SboApplication.SetStatusBarMessage("添加库存转储单\采购退货单 成功！", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                    End If

                                End If
                            ElseIf IsTgd And Not IsTH Then
                                ' Transfer only: the same flag and header-close updates as above,
                                ' without the return's U_IsReturn update.
                                If StockTransfer.Add() Then
                                    Dim errCode3 As Integer
                                    Dim errMsg3 As String = ""
                                    SBOCompany.GetLastError(errCode3, errMsg3)
                                    If SBOCompany.InTransaction Then SBOCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                                    Dim sMessage As String = ""
                                    SboApplication.MessageBox("添加库存转储单\采购退货单 失败！" & errMsg3.ToString, 1, "Ok", "", "")
                                    Exit Sub
                                Else
                                    Dim sPatch As String = ""
                                    Dim sPatch2 As String = ""
                                    SBOCompany.GetNewObjectCode(DocEntry)
                                    sPatch = " update [@SJ_QCPS1] set u_iscreate = N'Y',U_IMEntry = '" & DocEntry & "' where   docentry = '" & Sql_Text(Trim(oForm.Items.Item("DocEntry").Specific.String)) & "' and LineId in " & sTgdLineId & " "
                                    sPatch2 = sPatch2 & "   IF EXISTS(SELECT TOP 1 1  FROM [@SJ_QCPS1] WHERE DocEntry = '" & Sql_Text(Trim(oForm.Items.Item("DocEntry").Specific.String)) & "' AND ISNULL(U_IsCreate,'N') <> N'N' AND ISNULL(U_IsReturn,'N') <> N'N')  " & vbLf & _
                                             "SELECT 'TRUE'  " & vbLf & _
                                             "ELSE  " & vbLf & _
                                             "SELECT 'FALSE' "
                                    sPatch2 = sPatch2 & "IF NOT EXISTS(SELECT TOP 1 1  FROM [@SJ_QCPS1] WHERE DocEntry = '" & Sql_Text(Trim(oForm.Items.Item("DocEntry").Specific.String)) & "' AND ISNULL(U_IsCreate,'N') = N'N'  AND ISNULL(U_IsReturn,'N') = N'N') " & vbLf & _
                                     "UPDATE [@SJ_QCPS] SET U_Status = 'Y' WHERE DocEntry = '" & Sql_Text(Trim(oForm.Items.Item("DocEntry").Specific.String)) & "' "
                                    oRecordSet.DoQuery(sPatch)
                                    oRecordSet1.DoQuery(sPatch2)
                                    SBOCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit)
                                    SboApplication.SetStatusBarMessage("添加库存转储单\采购退货单 成功！", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                End If
                            ElseIf Not IsTgd And IsTH Then
                                ' Return only: a single batch marks the returned lines, stores the
                                ' return's key in U_PREntry and closes the header when no
                                ' untouched line remains.
                                If oPurchaseReturn.Add() Then
                                    Dim errCode3 As Integer
                                    Dim errMsg3 As String = ""
                                    SBOCompany.GetLastError(errCode3, errMsg3)
                                    If SBOCompany.InTransaction Then SBOCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                                    Dim sMessage As String = ""
                                    SboApplication.MessageBox("添加库存转储单\采购退货单 失败！" & errMsg3.ToString, 1, "Ok", "", "")
                                    Exit Sub
                                Else
                                    Dim sPatch As String = ""
                                    SBOCompany.GetNewObjectCode(DocEntry)
                                    sPatch = " update [@SJ_QCPS1] set U_IsReturn = N'Y',U_PREntry = '" & DocEntry & "' where   docentry = '" & Sql_Text(Trim(oForm.Items.Item("DocEntry").Specific.String)) & "' and LineId in " & RTLineId & " "
                                    sPatch = sPatch & " IF EXISTS(SELECT TOP 1 1  FROM [@SJ_QCPS1] WHERE DocEntry = '" & Sql_Text(Trim(oForm.Items.Item("DocEntry").Specific.String)) & "' AND ISNULL(U_IsCreate,'N') <> N'N' AND ISNULL(U_IsReturn,'N') <> N'N')  " & vbLf & _
                                     "SELECT 'TRUE'  " & vbLf & _
                                     "ELSE  " & vbLf & _
                                     "SELECT 'FALSE' "
                                    sPatch = sPatch & "IF NOT EXISTS(SELECT TOP 1 1  FROM [@SJ_QCPS1] WHERE DocEntry = '" & Sql_Text(Trim(oForm.Items.Item("DocEntry").Specific.String)) & "' AND ISNULL(U_IsCreate,'N') = N'N'  AND ISNULL(U_IsReturn,'N')  =  N'N') " & vbLf & _
                                     "UPDATE [@SJ_QCPS] SET U_Status = 'Y' WHERE DocEntry = '" & Sql_Text(Trim(oForm.Items.Item("DocEntry").Specific.String)) & "' "
                                    oRecordSet.DoQuery(sPatch)
                                    SBOCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit)
                                    SboApplication.SetStatusBarMessage("添加库存转储单\采购退货单 成功！", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                End If
                            End If
                        Catch ex As Exception
                            ' Any exception from building or adding the documents rolls the
                            ' transaction back and stops before the form is reloaded.
                            SBOCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                            SboApplication.MessageBox("添加库存转储单\采购退货单 失败！" & ex.Message, 1, "Ok", "", "")
                            Exit Sub
                        End Try
                        ' The DI connection is released after a successful post, and GC.Collect
                        ' pushes the release of the COM objects created above.
                        If SBOCompany.Connected Then
                            SBOCompany.Disconnect()
                        End If
                        SBOCompany = Nothing
                        GC.Collect()
                        ' Reloads the document: it switches to find mode, puts the remembered
                        ' DocNum back, and clicks "1" to search. The form then shows the flags and
                        ' status just written.
                        Try
                            oForm.Freeze(True)
                            Dim DocNumber As String = oForm.Items.Item("DocNum").Specific.String
                            ' DocNum is read before the mode change, because entering find mode
                            ' clears the form.
                            oForm.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE
                            oForm.Items.Item("DocNum").Enabled = True
                            oForm.Items.Item("DocNum").Specific.String = DocNumber
                            oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            oForm.Items.Item("DocNum").Enabled = False
                            ' The click on WL_XL comes before DocNum is disabled, so focus is
                            ' already elsewhere.
                            oForm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                        Catch ex As Exception
                        Finally
                            oForm.Freeze(False)
                        End Try
                    ElseIf Not pVal.BeforeAction AndAlso pVal.ItemUID = "Mat1" Then
                        oMatrix = CType(oForm.Items.Item("Mat1").Specific, SAPbouiCOM.Matrix)
                        ' Only clicks on real rows are passed on. Header clicks (row 0) and clicks
                        ' below the last visible row are ignored.
                        If pVal.Row > 0 And pVal.Row <= oMatrix.VisualRowCount Then
                            Item_Click_MatrixRow("Mat1", oForm, pVal.Row)
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED

                    ' After a successful add, Set_FormData seeds defaults for the next new
                    ' document the form opens in.
                    If pVal.ItemUID = "1" And Not pVal.BeforeAction And pVal.ActionSuccess And oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                        Set_FormData(oForm)
                    ElseIf pVal.ItemUID = "1" And Not pVal.BeforeAction And pVal.ActionSuccess And oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                        Try
                            oMatrix = CType(oForm.Items.Item("Mat1").Specific, SAPbouiCOM.Matrix)
                            Dim oDBDataSource As SAPbouiCOM.DBDataSource
                            oDBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_QCPS1")
                            oForm.Freeze(True)
                            oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            Dim s As String = ""
                            s = "SELECT ISNULL(U_PurStor,'N') FROM OUSR WHERE USER_CODE = N'" & Sql_Text(Trim(sSysUserName)) & "' "
                            RecordSet = Get_DataRow(s, Connection)
                            If RecordSet.Length > 0 Then
                                If Trim(RecordSet(0)(0)) = "N" Then
                                    oForm.Items.Item("Create").Enabled = False
                                Else
                                    oForm.Items.Item("Create").Enabled = True
                                End If
                            End If
                            ' Unlike the FormDataEvent refresh, this loop also reopens cells on
                            ' rows that are not processed, undoing any earlier per-cell lock on
                            ' those two columns.
                            If oMatrix.VisualRowCount > 0 Then
                                For intRow As Integer = 1 To oMatrix.VisualRowCount
                                    If Trim(oDBDataSource.GetValue("U_IsCreate", intRow - 1)) = "Y" Or Trim(oDBDataSource.GetValue("U_IsReturn", intRow - 1)) = "Y" Then
                                        oMatrix.CommonSetting.SetRowEditable(intRow, False)
                                    Else
                                        oMatrix.CommonSetting.SetCellEditable(intRow, 1, True)
                                        oMatrix.CommonSetting.SetCellEditable(intRow, 10, True)

                                    End If
                                Next
                            End If
                        Catch ex As Exception
                        Finally
                            oForm.Freeze(False)
                        End Try

                    End If
            End Select
        Catch ex As Exception
            ' The full exception text, stack included, is shown in the status bar and the event
            ' continues as normal.
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub
#End Region

#Region "MenuEvent"
    ''' <summary>
    ''' Adjusts the form for menu actions. Menus 1288 to 1291, 1282 and 1281 are handled after the
    ''' action; 1292 adds a line; 1293 confirms before deleting a line and handles the result after.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        oForm = SboApplication.Forms.ActiveForm
        ' After one of menus 1288 to 1291, 1282 and 1281 are both enabled, and in OK mode DocNum,
        ' Status and PrtDate are locked again.
        If (pVal.MenuUID = "1288" Or pVal.MenuUID = "1289" Or pVal.MenuUID = "1290" Or pVal.MenuUID = "1291") And Not pVal.BeforeAction Then
            Try
                oForm.Freeze(True)
                oForm.EnableMenu("1282", True)
                oForm.EnableMenu("1281", True)
                If oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                    oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                    oForm.Items.Item("DocNum").Enabled = False
                    oForm.Items.Item("Status").Enabled = False
                    oForm.Items.Item("PrtDate").Enabled = False
                End If
                ' The form is reset to pane 1 after these menus.
                oForm.PaneLevel = 1
            Catch ex As Exception
            Finally
                oForm.Freeze(False)
            End Try


        ElseIf pVal.MenuUID = "1282" And Not pVal.BeforeAction Then
            ' After menu 1282, 1282 is disabled and 1281 enabled. Set_FormData seeds defaults, and
            ' in add mode the system-filled header fields are locked.
            Try
                oForm.Freeze(True)
                oForm.EnableMenu("1282", False)
                oForm.EnableMenu("1281", True)
                Set_FormData(oForm)
                If oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                    oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                    oForm.Items.Item("DocNum").Enabled = False
                    oForm.Items.Item("Status").Enabled = False
                    oForm.Items.Item("PrtDate").Enabled = False

                End If
            Catch ex As Exception
            Finally
                oForm.Freeze(False)
            End Try

        ElseIf pVal.MenuUID = "1281" And Not pVal.BeforeAction Then
            ' After menu 1281, the enablement of the two menus is reversed. In find mode DocNum,
            ' Status and PrtDate are opened so they can be used as search criteria.
            Try
                oForm.Freeze(True)
                oForm.EnableMenu("1282", True)
                oForm.EnableMenu("1281", False)
                If oForm.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE Then
                    oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                    oForm.Items.Item("DocNum").Enabled = True
                    oForm.Items.Item("Status").Enabled = True
                    oForm.Items.Item("PrtDate").Enabled = True
                End If
            Catch ex As Exception
            Finally
                oForm.Freeze(False)
            End Try


        ElseIf pVal.MenuUID = "1292" And Not pVal.BeforeAction Then
            oForm = SboApplication.Forms.ActiveForm
            Menu_Add_MatrixRow("", "Mat1", oForm, "DetePro")

        ElseIf pVal.MenuUID = "1293" Then
            ' Menu 1293 is handled in both passes: the before pass confirms and may cancel, and
            ' the after pass saves.
            If Not pVal.BeforeAction Then
                ' Outside add mode, after a row is deleted, "1" is pressed so the deletion is
                ' saved at once.
                If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then oForm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
            ElseIf pVal.BeforeAction Then
                ' A confirmed delete outside add mode puts the form into update mode, so the after
                ' pass can save. Declining cancels the delete.
                If Set_MsgBox(SboApplication, SBOLanguage, "确认要删除该行?", "Do you want to delete this record?", "是", "否", "Yes", "No") Then
                    If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                        oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                    End If
                Else
                    BubbleEvent = False
                End If
            End If
        Else
        End If
    End Sub
#End Region

#Region "LayoutKeyInfo"
    ''' <summary>
    ''' The layout key is the document's DocEntry, so layouts printed from this form are keyed to
    ''' the current document.
    ''' </summary>
    Public Sub LayoutKeyInfo(ByRef BOInfo As SAPbouiCOM.LayoutKeyInfo, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        oForm = SboApplication.Forms.ActiveForm
        ' The form used is whichever form is active, not one taken from BOInfo.
        BOInfo.LayoutKey = oForm.Items.Item("DocEntry").Specific.String
    End Sub
#End Region
#Region "MenuEvent_FormCreate"
    ''' <summary>
    ''' Builds the form from the embedded XML resource docFormXml, during the before-action pass of
    ''' the menu that opens it. The form's rights are applied and its defaults seeded before it
    ''' becomes visible. bModule is not read.
    ''' </summary>
    Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, docFormXml As String, bModule As Boolean)

        ' Only the before-action pass builds the form, so it is created once per menu click.
        If pVal.BeforeAction Then
            Dim oForm As SAPbouiCOM.Form
            oForm = FormCreate_AddFields(SboApplication, Assembly.GetExecutingAssembly.GetManifestResourceStream(docFormXml), FormCount, Connection)

            ' Superusers skip the rights check and keep the modes the form was created with.
            If Not Check_IsSuperUser(SboApplication.Company.UserName, Connection) Then
                ' Right "F" on CALRAVEX_PPDW gives every form mode. Any other value opens the form
                ' in OK mode with restricted modes.
                If Get_FormRight("CALRAVEX_PPDW", SboApplication.Company.UserName, Connection) = "F" Then
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_All
                Else
                    ' OK mode is set before SupportedModes is narrowed. afm_View is then extended
                    ' by adding 4 to the flag value.
                    oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_View
                    oForm.SupportedModes += 4
                End If
            End If

            ' Defaults are seeded before the form is shown, so the first render already has them.
            Set_FormData(oForm)

            oForm.Visible = True
        End If
    End Sub
#End Region
#Region "奇怪的方法"
    Private Sub Set_FormData(ByVal oForm As SAPbouiCOM.Form)
        Dim NowDate As String = Get_NowDate(Connection)
        Dim sUserName As String = SboApplication.Company.UserName
        Dim sCardCode As String = ""
        Dim sql As String = ""
        Try

            oForm.Freeze(True)
            ' The report type is set on every call, so each new document keeps it.
            oForm.ReportType = "A020"
            ' The date and user are read once at the top, so both fields get values from the same
            ' moment.
            Set_ItemValue_DBS("U_PrtDate", oForm, NowDate, "@SJ_QCPS", "WL_XL")
            Set_ItemValue_DBS("U_DocUser", oForm, sUserName, "@SJ_QCPS", "WL_XL")
        Catch ex As Exception
        Finally
            oForm.Freeze(False)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Doubles single quotes so a value can sit inside a SQL string literal. For example, a'b
    ''' becomes a''b, which SQL reads back as a'b.
    ''' </summary>
    Private Shared Function Sql_Text(ByVal value As String) As String
        Return Replace(value, "'", "''")
    End Function
End Class
End Namespace
