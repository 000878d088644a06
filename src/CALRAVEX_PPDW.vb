' Runs a SAP Business One form for a user-defined document kept in the @SJ_PPDW header and
' @SJ_PPDW1 line tables, where each line's LQty must be split exactly into TgdQty and OutQty, and
' OutQty carries a result code. FormDataEvent, the OK-mode branch of ItemEvent and MenuEvent keep
' field locks and the Create button in step with the user's OUSR.U_PurStor flag and each line's
' U_IsCreate/U_IsReturn flags. Saving is gated by per-line checks in ItemEvent. Create re-reads
' the saved lines from the database, posts a stock transfer and/or a purchase return in one DI
' transaction, and writes the new keys and flags back by SQL. Set_FormData stamps print date and
' user whenever a fresh document starts, and the class-wide RecordSet, Connection and SboCompany
' are shared by every handler.
Imports PublicClass
Imports PublicClass.PublicFun
Namespace MMS
Public Class CALRAVEX_PPDW
    Inherits BaseForm

    Public Shared sProCode As String
    ''' <summary>
    ''' Does work only on the after-action pass of a data event, once a record has loaded. It locks
    ''' the key fields, sets Create from the user's flag and locks lines that were already posted.
    ''' Exceptions are swallowed, so a failing step just skips the rest, while Finally always thaws
    ''' the form.
    ''' </summary>
    Public Sub FormDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.Item(BusinessObjectInfo.FormUID)
        Dim oMat As SAPbouiCOM.Matrix = oForm.Items.Item("Mat1").Specific
        Dim oDBDatasourceLines As SAPbouiCOM.DBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_PPDW1")

        If BusinessObjectInfo.BeforeAction = False Then
            Try
                oForm.Freeze(True)
                oForm.Items.Item("DocNum").Enabled = False
                oForm.Items.Item("Status").Enabled = False

                ' Moves focus to WL_XL so neither of the two fields just disabled is left holding
                ' the cursor.
                oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)

                Dim sSql As String = ""

                ' Reads the current user's U_PurStor from OUSR, defaulting NULL to 'N', with
                ' single quotes in the user name doubled for the SQL literal. Example: NULL gives
                ' 'N', so Create is disabled, while any other value such as 'Y' enables it. If no
                ' OUSR row matches, Create keeps whatever state it already had.
                sSql = "SELECT ISNULL(U_PurStor,'N') FROM OUSR WHERE USER_CODE = N'" & Trim(sSysUserName).Replace("'", "''") & "' "
                RecordSet = PublicFun.Get_DataRow(sSql, Connection, "")

                If RecordSet.Length > 0 Then
                    If Trim(RecordSet(0)(0)) = "N" Then
                        oForm.Items.Item("Create").Enabled = False
                    Else
                        oForm.Items.Item("Create").Enabled = True
                    End If
                End If

                ' Matrix rows are 1-based and DBDataSource offsets are 0-based, hence
                ' GetValue(..., i - 1). A line with U_IsCreate or U_IsReturn 'Y' has already gone
                ' into a transfer or a return, so its whole row becomes read-only. Other rows keep
                ' their current editability.
                If oMat.VisualRowCount > 0 Then
                    For i As Integer = 1 To oMat.VisualRowCount
                        If Trim(oDBDatasourceLines.GetValue("U_IsCreate", i - 1)) = "Y" OrElse Trim(oDBDatasourceLines.GetValue("U_IsReturn", i - 1)) = "Y" Then
                            oMat.CommonSetting.SetRowEditable(i, False)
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
    ''' <summary>
    ''' Handles choose-from-list fills, propagation of header date and time to lines, save
    ''' validation, CopyFrom, the Create posting and matrix row clicks. Errors that escape the inner
    ''' Try blocks are shown in the status bar instead of being thrown to the caller.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        oForm = SboApplication.Forms.Item(FormUID)
        ' Form_ModuleHas maps this form to the list form that CopyFrom opened from it. While that
        ' entry exists, the event is cancelled and focus is sent back to the list form, so the
        ' pair acts like a modal dialog.
        If Form_ModuleHas.ContainsKey(pVal.FormUID) Then
            BubbleEvent = False
            SboApplication.Forms.Item(Form_ModuleHas(pVal.FormUID).ToString()).Select()
        End If
        Try
            Dim sCheckSql As String
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                    Dim oMat As SAPbouiCOM.Matrix = oForm.Items.Item("Mat1").Specific
                    If pVal.BeforeAction = False Then
                        If pVal.ItemUID = "Mat1" Then
                            ' Picking an entry in DetePro copies its Code, Name, type, tool, pass
                            ' limits and level into the row and stamps DeteDate with the date from
                            ' Get_NowDate. Each cell write has its own Try, so a missing column or
                            ' field skips only that cell.
                            If pVal.ColUID = "DetePro" Then
                                Try
                                    oMat.Columns.Item("DetePro").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Code", 0)
                                Catch ex As Exception
                                End Try
                                Try
                                    oMat.Columns.Item("DeteDesc").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Name", 0)
                                Catch ex As Exception
                                End Try

                                Try
                                    ' DeteType is filled through Select by value, not by writing
                                    ' text. A value the cell cannot select throws, and only that
                                    ' cell is left unchanged.
                                    oMat.Columns.Item("DeteType").Cells.Item(pVal.Row).Specific.Select(Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_DeteType", 0), SAPbouiCOM.BoSearchKey.psk_ByValue)
                                Catch ex As Exception
                                End Try
                                Try
                                    oMat.Columns.Item("DeteTool").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_DeteTool", 0)
                                Catch ex As Exception
                                End Try
                                Try
                                    oMat.Columns.Item("PassCaps").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_PassCaps", 0)
                                Catch ex As Exception
                                End Try
                                Try
                                    oMat.Columns.Item("PassLow").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_PassLow", 0)
                                Catch ex As Exception
                                End Try
                                Try
                                    oMat.Columns.Item("DeteLevl").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_DeteLevl", 0)
                                Catch ex As Exception
                                End Try
                                Try
                                    oMat.Columns.Item("DeteDate").Cells.Item(pVal.Row).Specific.string = Get_NowDate(Connection)
                                Catch ex As Exception
                                End Try
                            ElseIf pVal.ColUID = "TWarehouse" Then
                                Try
                                    oMat.Columns.Item("TWarehouse").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "WhsCode", 0)
                                Catch ex As Exception
                                End Try
                            End If
                        ElseIf pVal.ItemUID = "CardCode" Then
                            ' Picking from either CardCode or CardName fills both fields from the
                            ' same chosen record, so the code and the name stay paired.
                            Try
                                oForm.Items.Item("CardCode").Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CardCode", 0)
                            Catch ex As Exception
                            End Try
                            Try
                                oForm.Items.Item("CardName").Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CardName", 0)
                            Catch ex As Exception
                            End Try
                        ElseIf pVal.ItemUID = "CardName" Then
                            Try
                                oForm.Items.Item("CardCode").Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CardCode", 0)
                            Catch ex As Exception
                            End Try
                            Try
                                oForm.Items.Item("CardName").Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CardName", 0)
                            Catch ex As Exception
                            End Try
                        ElseIf pVal.ItemUID = "CheckUser" Then
                            Try
                                oForm.Items.Item("CheckUser").Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Code", 0)
                            Catch ex As Exception
                            End Try
                        End If

                        ' After any pick, an OK-mode form is switched to update mode so the user
                        ' can save the change with item 1.
                        If oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                            oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                        End If
                    End If

                Case SAPbouiCOM.BoEventTypes.et_VALIDATE
                    ' After a changed DocDate or DocTime passes validation, the header values are
                    ' copied into ClaimDate and ClaimTime on every line, and a matrix with no rows
                    ' is left alone. The form is frozen during the loop so the cell writes are
                    ' drawn at once.
                    If (pVal.ItemUID = "DocDate" Or pVal.ItemUID = "DocTime") And pVal.BeforeAction = False And pVal.ItemChanged = True Then
                        Dim oMat As SAPbouiCOM.Matrix = oForm.Items.Item("Mat1").Specific
                        SboApplication.SetStatusBarMessage("开始刷新!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        oForm.Freeze(True)
                        For i As Integer = 1 To oMat.RowCount
                            oMat.Columns.Item("ClaimDate").Cells.Item(i).Specific.string = oForm.Items.Item("DocDate").Specific.string
                            oMat.Columns.Item("ClaimTime").Cells.Item(i).Specific.string = oForm.Items.Item("DocTime").Specific.string
                        Next
                        oForm.Freeze(False)
                        SboApplication.SetStatusBarMessage("刷新结束!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                    End If

                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    ' Before item 1 adds or updates a document, the checks below run in order. The
                    ' first failure shows a status-bar error, cancels the event and returns, so
                    ' nothing is saved.
                    If pVal.BeforeAction = True Then
                        If pVal.ItemUID = "1" And (oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE OrElse oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE) Then
                            Dim oDBDatasourceHeader As SAPbouiCOM.DBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_PPDW")
                            ' U_Status 'Y' is the value the Create posting writes once no line has
                            ' both posted flags still 'N', so a fully posted document cannot be
                            ' saved again.
                            If Trim(oDBDatasourceHeader.GetValue("U_Status", 0)) = "Y" Then
                                SboApplication.SetStatusBarMessage("已经创建完成，不允许执行此操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Return
                            End If
                            If Trim(oForm.Items.Item("CardCode").Specific.String) = "" Then
                                SboApplication.SetStatusBarMessage("供应商代码缺失，字段供应商!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Return
                            End If
                            '.清除明细行中的空白行
                            PublicFun.Menu_Del_MatErrRow("Mat1", "@SJ_PPDW1", oForm, "U_ItemCode", "", "", "")
                            Dim oMat As SAPbouiCOM.Matrix = oForm.Items.Item("Mat1").Specific
                            ' A matrix left empty after the blank-row cleanup is refused in the
                            ' same way as a blank ItemCode.
                            If oMat.VisualRowCount > 0 Then
                                For i As Integer = 1 To oMat.VisualRowCount
                                    If Trim(oMat.Columns.Item("ItemCode").Cells.Item(i).Specific.string) = "" Then
                                        SboApplication.SetStatusBarMessage("不允许添加空数据!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                        BubbleEvent = False
                                        Return
                                    End If

                                    ' Each line must name its PchkDoc and PchkLine, and the
                                    ' message reports the 1-based row i.
                                    If Trim(oMat.Columns.Item("PchkDoc").Cells.Item(i).Specific.string) = "" Then
                                        SboApplication.SetStatusBarMessage("第[" & i & "]行采购订单不能为空!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                        BubbleEvent = False
                                        Return
                                    End If

                                    If Trim(oMat.Columns.Item("PchkLine").Cells.Item(i).Specific.string) = "" Then
                                        SboApplication.SetStatusBarMessage("第[" & i & "]行采购订单行不能为空!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                        BubbleEvent = False
                                        Return
                                    End If

                                    ' Per-line balance rule: TgdQty + OutQty must equal LQty, with
                                    ' blank cells read as 0. Example: LQty 10, TgdQty 6, OutQty 4
                                    ' passes; LQty 10, TgdQty 6, OutQty blank gives 6 <> 10 and
                                    ' cancels the save. CDbl parses the cell text with the current
                                    ' culture's number format.
                                    If CDbl(IIf(Trim(oMat.Columns.Item("TgdQty").Cells.Item(i).Specific.string) = "", 0, oMat.Columns.Item("TgdQty").Cells.Item(i).Specific.string)) + CDbl(IIf(Trim(oMat.Columns.Item("OutQty").Cells.Item(i).Specific.string) = "", 0, oMat.Columns.Item("OutQty").Cells.Item(i).Specific.string)) _
                                        <> CDbl(IIf(Trim(oMat.Columns.Item("LQty").Cells.Item(i).Specific.string) = "", 0, oMat.Columns.Item("LQty").Cells.Item(i).Specific.string)) Then
                                        SboApplication.SetStatusBarMessage("第[" & i & "]转良数量和其他处理数量之和必须等于不合格数量!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                        BubbleEvent = False
                                        Return
                                    End If
                                    ' A balanced line with both quantities at 0 is still refused.
                                    ' Example: LQty 0, TgdQty 0, OutQty 0 passes the previous
                                    ' check but fails here.
                                    If CDbl(IIf(Trim(oMat.Columns.Item("TgdQty").Cells.Item(i).Specific.string) = "", 0, oMat.Columns.Item("TgdQty").Cells.Item(i).Specific.string)) = 0 AndAlso CDbl(IIf(Trim(oMat.Columns.Item("OutQty").Cells.Item(i).Specific.string) = "", 0, oMat.Columns.Item("OutQty").Cells.Item(i).Specific.string)) = 0 Then
                                        SboApplication.SetStatusBarMessage("第[" & i & "]转良数量和其他处理数量不能同时为0!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                        BubbleEvent = False
                                        Return
                                    End If

                                    ' A blank OResult is treated as 'X', and 'X' counts as no
                                    ' handling chosen, so a non-zero OutQty needs another result.
                                    ' Example: OutQty 4 with OResult blank fails, and OutQty 0
                                    ' with OResult blank passes. Create later acts only on results
                                    ' 'A' and 'B'.
                                    If Trim(IIf(Trim(oMat.Columns.Item("OResult").Cells.Item(i).Specific.Value.ToString()) = "", "X", oMat.Columns.Item("OResult").Cells.Item(i).Specific.Value.ToString())) = "X" AndAlso CDbl(IIf(Trim(oMat.Columns.Item("OutQty").Cells.Item(i).Specific.string) = "", 0, oMat.Columns.Item("OutQty").Cells.Item(i).Specific.string)) <> 0 Then
                                        SboApplication.SetStatusBarMessage("第[" & i & "]当其他处理数量不等于0时，必须确认其他处理方式!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                        BubbleEvent = False
                                        Return
                                    End If
                                Next
                            Else
                                SboApplication.SetStatusBarMessage("不允许添加空数据!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Return
                            End If
                        End If
                    End If

                    ' CopyFrom works only in add mode. It opens the list form from an embedded XML
                    ' resource with Type preset to 'S' and this form's CardCode carried over.
                    ' oForm is reassigned to the new form, so the later Type and CardCode writes
                    ' go there. The pairing is recorded both ways: Form_ModuleHas points from this
                    ' form to the list, and Module_FormModuleHas points back.
                    If pVal.BeforeAction = False AndAlso pVal.ItemUID = "CopyFrom" Then
                        If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                            SboApplication.SetStatusBarMessage("请在添加模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            Return
                        End If

                        Dim sCustomer As String = ""
                        If oForm.Items.Item("CardCode").Specific.string <> "" Then
                            sCustomer = oForm.Items.Item("CardCode").Specific.string
                        End If

                        oForm = PublicFun.FormCreate(SboApplication, System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("MMS.采购送检单清单.xml"), FormCount, "")
                        oForm.Items.Item("Type").Specific.Select("S", SAPbouiCOM.BoSearchKey.psk_ByValue)
                        Form_ModuleHas.Add(pVal.FormUID, oForm.UniqueID)
                        Module_FormModuleHas.Add(oForm.UniqueID, pVal.FormUID)
                        oForm.Items.Item("CardCode").Specific.string = sCustomer
                    ElseIf pVal.BeforeAction = False AndAlso pVal.ItemUID = "Create" AndAlso oForm.Items.Item("Create").Enabled Then
                        If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                            SboApplication.SetStatusBarMessage("请在确定模式下操作！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Return
                        End If

                        ' The business partner code is needed again here because both the transfer
                        ' and the return take their CardCode from this field.
                        If Trim(oForm.Items.Item("CardCode").Specific.String) = "" Then
                            SboApplication.SetStatusBarMessage("客户编码不能为空，请检查！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Return
                        End If

                        Dim oRows As DataRow()
                        ' Status is re-read from the database, not from the form. 'Y' stops a
                        ' document that is already fully posted, and 'C' stops a cancelled one.
                        sCheckSql = "select DocEntry from  [@SJ_PPDW] where   DocEntry = '" + Trim(oForm.Items.Item("DocEntry").Specific.string).Replace("'", "''") + "' AND  ISNULL(U_Status,'') = 'Y' "
                        oRows = Get_DataRow(sCheckSql, Connection, "")
                        If oRows.Length > 0 Then
                            SboApplication.SetStatusBarMessage("当前单据内容已经过账完毕，操作终止！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Return
                        End If

                        sCheckSql = "select DocEntry from  [@SJ_PPDW] where   DocEntry = '" + Trim(oForm.Items.Item("DocEntry").Specific.string).Replace("'", "''") + "' AND  ISNULL(U_Status,'') = 'C' "
                        oRows = Get_DataRow(sCheckSql, Connection, "")
                        If oRows.Length > 0 Then
                            SboApplication.SetStatusBarMessage("当前单据已经取消，操作终止！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Return
                        End If

                        ' Re-checks the balance rule against the stored lines and reports the
                        ' first failing one. VisOrder is 0-based, so VisOrder + 1 is the row
                        ' number the user sees. Example: the third line (VisOrder 2) with LQty 10
                        ' and TgdQty + OutQty = 9 is reported as row 3 with its item code.
                        sCheckSql = "select TOP 1 VisOrder+1 VisOrder,isnull(u_itemcode,'') u_itemcode from  [@SJ_PPDW1] where   DocEntry = '" + Trim(oForm.Items.Item("DocEntry").Specific.string).Replace("'", "''") + "' AND  ISNULL(U_LQty,0) <> ISNULL(U_TgdQty,0)+ISNULL(U_OutQty,0) ORDER BY VisOrder "
                        oRows = Get_DataRow(sCheckSql, Connection, "")
                        If oRows.Length > 0 Then
                            SboApplication.SetStatusBarMessage("行 - [" & Trim(oRows(0)(0)) & "] 对应物料 - [" & Trim(oRows(0)(1).ToString()) & "] 的转良数量+其他处理数量<>不合格数，清确认分配的值！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Return
                        End If

                        ' Set_MsgBox returning True counts as confirmation. Any other answer
                        ' cancels before anything is posted.
                        If Set_MsgBox(SboApplication, SBOLanguage, "确认要进行交易过账?", "Do you want to Create delivery?", "是", "否", "Yes", "No") = True Then
                        Else
                            BubbleEvent = False
                            Return
                        End If

                        '第一步、查找更新类型
                        Dim sSql As String = ""
                        Dim BoolTGDoc As Boolean = False
                        Dim BoolTHDoc As Boolean = False
                        Dim UpdateType As Boolean = False
                        sSql = "select case when sum( case when isnull(t0.U_IsCreate,N'N') <> N'Y' then isnull(t0.U_TgdQty,0) else 0 end)>0 
				  or sum( case when isnull(t0.U_IsCreate,N'N') <> N'Y' and isnull(t0.U_OResult,'N') = N'A' then t0.U_OutQty else 0 end)>0 
			then 'TRUE' else 'FALSE' end ,   
		case when sum( case when isnull(t0.U_IsReturn,N'N') <> N'Y' and isnull(t0.U_OResult,'N') = N'B' then t0.U_OutQty else 0 end)>0 then 'TRUE' else 'FALSE' end   
from [@SJ_PPDW1] t0  
where t0.DocEntry = N'" + Trim(oForm.Items.Item("DocEntry").Specific.String).Replace("'", "''") + "' "
                        RecordSet = Get_DataRow(sSql, Connection, "")


                        If RecordSet.Length > 0 Then
                            ' CBool turns the 'TRUE'/'FALSE' text into Booleans. FALSE/FALSE means
                            ' nothing is left to post and stops here. The other three combinations
                            ' choose which of the two documents the loop below fills.
                            If CBool(RecordSet(0)(0)) = True And CBool(RecordSet(0)(1)) = True Then
                                '第一种：转储/收货前退单
                                BoolTGDoc = True
                                BoolTHDoc = True
                            ElseIf CBool(RecordSet(0)(0)) = False And CBool(RecordSet(0)(1)) = False Then
                                BoolTGDoc = False
                                BoolTHDoc = False
                                SboApplication.SetStatusBarMessage("未找到需要转储或退货的单据信息，请检查！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Return
                            ElseIf CBool(RecordSet(0)(0)) = True And CBool(RecordSet(0)(1)) = False Then
                                '第二种：转储/收货前
                                BoolTGDoc = True
                                BoolTHDoc = False
                            ElseIf CBool(RecordSet(0)(0)) = False And CBool(RecordSet(0)(1)) = True Then
                                '第三种：!收货前退货 
                                BoolTGDoc = False
                                BoolTHDoc = True
                            End If
                        End If

                        Dim sMessage As String = ""
                        Dim sSqlLine As String = ""
                        Dim sReturnLineId As String = ""
                        Dim sTransferLineId As String = ""
                        Dim oDBDatasourceHeader As SAPbouiCOM.DBDataSource
                        Dim oDBDatasourceLines As SAPbouiCOM.DBDataSource
                        oDBDatasourceHeader = oForm.DataSources.DBDataSources.Item("@SJ_PPDW")
                        oDBDatasourceLines = oForm.DataSources.DBDataSources.Item("@SJ_PPDW1")
                        ' SboCompany is prepared here before GetBusinessObject is used. Both
                        ' business documents and both recordsets are created up front, even when
                        ' only one document will be posted.
                        Call SetCompany(True, SboApplication, SboCompany)
                        Dim oStockTransfer As SAPbobsCOM.StockTransfer
                        Dim oPurchaseReturn As SAPbobsCOM.Documents
                        Dim oUpdateMaster As SAPbobsCOM.Recordset
                        Dim oUpdateDetail As SAPbobsCOM.Recordset
                        oStockTransfer = SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oStockTransfer)
                        oPurchaseReturn = SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oPurchaseReturns)
                        oUpdateMaster = SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                        oUpdateDetail = SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

                        Dim sSI_DocEntry As String



                        Try
                            ' Everything up to the commit runs in a single DI transaction: the
                            ' document Add calls and the SQL flag updates commit together, and an
                            ' exception rolls them all back in the Catch.
                            SboCompany.StartTransaction()

                            If BoolTGDoc = True Then
                                '生成转储单
                                oStockTransfer.CardCode = oForm.Items.Item("CardCode").Specific.string
                                ' Posting and tax dates come from the client clock through Now,
                                ' not from the form's DocDate.
                                oStockTransfer.DocDate = Now
                                oStockTransfer.TaxDate = Now
                            End If

                            If BoolTHDoc = True Then
                                '生成退货单
                                oPurchaseReturn.CardCode = oForm.Items.Item("CardCode").Specific.string
                                oPurchaseReturn.DocDate = Now
                                oPurchaseReturn.TaxDate = Now
                                oPurchaseReturn.DocDueDate = Now
                            End If

                            Dim oMat As SAPbouiCOM.Matrix = oForm.Items.Item("Mat1").Specific

                            ' Walks every DBDataSource offset and skips lines with a blank
                            ' U_ItemCode. Each line is tested against the same conditions as the
                            ' aggregate query, so a line already flagged is not posted twice.
                            ' GetValue returns text, and comparisons such as > 0 depend on VB
                            ' converting that text to a number.
                            For ival As Integer = 0 To oDBDatasourceLines.Size - 1

                                If Trim(oDBDatasourceLines.GetValue("U_ItemCode", ival)) <> "" Then
                                    '转储
                                    If BoolTGDoc = True Then
                                        If Trim(oDBDatasourceLines.GetValue("U_IsCreate", ival)) <> "Y" AndAlso (oDBDatasourceLines.GetValue("U_TgdQty", ival) > 0 OrElse (Trim(oDBDatasourceLines.GetValue("U_OResult", ival)) = "A" AndAlso oDBDatasourceLines.GetValue("U_OutQty", ival) > 0)) Then
                                            SboApplication.SetStatusBarMessage("正在转储第 " & ival + 1 & " 行", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                            ' One line can give up to two transfer lines. TgdQty
                                            ' moves from U_MWhsCode to U_GWhsCode, and an 'A'
                                            ' result's OutQty moves from U_MWhsCode to U_SWhsCode.
                                            ' Example: TgdQty 6 plus OutQty 4 with 'A' adds two
                                            ' lines, of 6 and 4, from the same source warehouse.
                                            If oDBDatasourceLines.GetValue("U_TgdQty", ival) > 0 Then
                                                oStockTransfer.Lines.ItemCode = Trim(oDBDatasourceLines.GetValue("U_ItemCode", ival))
                                                oStockTransfer.Lines.Quantity = oDBDatasourceLines.GetValue("U_TgdQty", ival)
                                                oStockTransfer.Lines.FromWarehouseCode = Trim(oDBDatasourceLines.GetValue("U_MWhsCode", ival))
                                                oStockTransfer.Lines.WarehouseCode = Trim(oDBDatasourceLines.GetValue("U_GWhsCode", ival))
                                                'ADD Batch
                                                If Item_IsManBtchNum(Trim(IIf(IsDBNull(oDBDatasourceLines.GetValue("U_ItemCode", ival)), 0, oDBDatasourceLines.GetValue("U_ItemCode", ival)))) = True Then
                                                    oStockTransfer.Lines.BatchNumbers.SetCurrentLine(0)
                                                    oStockTransfer.Lines.BatchNumbers.BatchNumber = Trim(oDBDatasourceLines.GetValue("U_BatchNo", ival))
                                                    oStockTransfer.Lines.BatchNumbers.Quantity = IIf(IsDBNull(oDBDatasourceLines.GetValue("U_TgdQty", ival)), 0, oDBDatasourceLines.GetValue("U_TgdQty", ival))
                                                    oStockTransfer.Lines.BatchNumbers.Add()

                                                    If If_WarehouseBinActivat(Trim(oDBDatasourceLines.GetValue("U_GWhsCode", ival)), "") = True Then '增加目标仓库仓位的设置 
                                                        oStockTransfer.Lines.BinAllocations.SetCurrentLine(0)
                                                        oStockTransfer.Lines.BinAllocations.BinActionType = SAPbobsCOM.BinActionTypeEnum.batToWarehouse
                                                        oStockTransfer.Lines.BinAllocations.AllowNegativeQuantity = SAPbobsCOM.BoYesNoEnum.tNO
                                                        oStockTransfer.Lines.BinAllocations.SerialAndBatchNumbersBaseLine = 0
                                                        oStockTransfer.Lines.BinAllocations.BinAbsEntry = Get_BinAbsEntryByLocation(Trim(oDBDatasourceLines.GetValue("U_TLocation", ival)), "")
                                                        oStockTransfer.Lines.BinAllocations.Quantity = IIf(IsDBNull(oDBDatasourceLines.GetValue("U_TgdQty", ival)), 0, oDBDatasourceLines.GetValue("U_TgdQty", ival))
                                                        oStockTransfer.Lines.BinAllocations.Add()
                                                    End If
                                                Else
                                                    '目标仓库存在仓位 2016-07-11
                                                    If If_WarehouseBinActivat(Trim(oDBDatasourceLines.GetValue("U_GWhsCode", ival)), "") = True Then '增加目标仓库仓位的设置 
                                                        oStockTransfer.Lines.BinAllocations.SetCurrentLine(0)
                                                        oStockTransfer.Lines.BinAllocations.BinActionType = SAPbobsCOM.BinActionTypeEnum.batToWarehouse
                                                        oStockTransfer.Lines.BinAllocations.AllowNegativeQuantity = SAPbobsCOM.BoYesNoEnum.tNO
                                                        oStockTransfer.Lines.BinAllocations.SerialAndBatchNumbersBaseLine = 0
                                                        oStockTransfer.Lines.BinAllocations.BinAbsEntry = Get_BinAbsEntryByLocation(Trim(oDBDatasourceLines.GetValue("U_TLocation", ival)), "")
                                                        oStockTransfer.Lines.BinAllocations.Quantity = IIf(IsDBNull(oDBDatasourceLines.GetValue("U_TgdQty", ival)), 0, oDBDatasourceLines.GetValue("U_TgdQty", ival))
                                                        oStockTransfer.Lines.BinAllocations.Add()
                                                    End If
                                                End If
                                                ' Lines.Add closes the filled line and opens a fresh
                                                ' one, so it must follow every field and
                                                ' sub-collection set for this line.
                                                oStockTransfer.Lines.Add()
                                            End If
                                            If Trim(oDBDatasourceLines.GetValue("U_OResult", ival)) = "A" AndAlso oDBDatasourceLines.GetValue("U_OutQty", ival) > 0 Then
                                                oStockTransfer.Lines.ItemCode = Trim(oDBDatasourceLines.GetValue("U_ItemCode", ival))
                                                oStockTransfer.Lines.Quantity = oDBDatasourceLines.GetValue("U_OutQty", ival)
                                                oStockTransfer.Lines.FromWarehouseCode = Trim(oDBDatasourceLines.GetValue("U_MWhsCode", ival))
                                                oStockTransfer.Lines.WarehouseCode = Trim(oDBDatasourceLines.GetValue("U_SWhsCode", ival))
                                                'ADD Batch
                                                If Item_IsManBtchNum(Trim(IIf(IsDBNull(oDBDatasourceLines.GetValue("U_ItemCode", ival)), 0, oDBDatasourceLines.GetValue("U_ItemCode", ival)))) = True Then
                                                    oStockTransfer.Lines.BatchNumbers.BatchNumber = Trim(oDBDatasourceLines.GetValue("U_BatchNo", ival))
                                                    oStockTransfer.Lines.BatchNumbers.Quantity = oDBDatasourceLines.GetValue("U_OutQty", ival)
                                                End If
                                                oStockTransfer.Lines.Add()
                                            End If
                                            ' LineId is collected once for each line that produced
                                            ' transfer lines, so the later update flags it
                                            ' U_IsCreate 'Y' even when it gave two transfer lines.
                                            sTransferLineId += Trim(oDBDatasourceLines.GetValue("LineId", ival)) + ","
                                        End If
                                    End If

                                    If BoolTHDoc = True Then
                                        '退货
                                        If Trim(oDBDatasourceLines.GetValue("U_IsReturn", ival)) <> "Y" AndAlso Trim(oDBDatasourceLines.GetValue("U_OResult", ival)) = "B" AndAlso oDBDatasourceLines.GetValue("U_OutQty", ival) > 0 Then
                                            SboApplication.SetStatusBarMessage("正在退货第 " & ival + 1 & " 行", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                            oPurchaseReturn.Lines.ItemCode = Trim(oDBDatasourceLines.GetValue("U_ItemCode", ival))
                                            oPurchaseReturn.Lines.Quantity = oDBDatasourceLines.GetValue("U_OutQty", ival)
                                            ' When NoSourceForPR is False, each return line is
                                            ' based on U_PurDoc and U_PurLine with BaseType 20.
                                            ' Otherwise the return line has no base document.
                                            If NoSourceForPR = False Then
                                                '调整为基于基础源单据
                                                oPurchaseReturn.Lines.BaseEntry = Trim(oDBDatasourceLines.GetValue("U_PurDoc", ival))
                                                oPurchaseReturn.Lines.BaseLine = Trim(oDBDatasourceLines.GetValue("U_PurLine", ival))
                                                oPurchaseReturn.Lines.BaseType = 20
                                            End If


                                            oPurchaseReturn.Lines.WarehouseCode = Trim(oDBDatasourceLines.GetValue("U_MWhsCode", ival))
                                            'ADD Batch
                                            If Item_IsManBtchNum(Trim(IIf(IsDBNull(oDBDatasourceLines.GetValue("U_ItemCode", ival)), 0, oDBDatasourceLines.GetValue("U_ItemCode", ival)))) = True Then
                                                oPurchaseReturn.Lines.BatchNumbers.BatchNumber = Trim(oDBDatasourceLines.GetValue("U_BatchNo", ival))
                                                oPurchaseReturn.Lines.BatchNumbers.Quantity = oDBDatasourceLines.GetValue("U_OutQty", ival)
                                            End If

                                            ' These user fields point each return line back to
                                            ' this document's DocEntry, DocNum and LineId, with
                                            ' U_BaseType fixed to 'SJ_PPDW'.
                                            oPurchaseReturn.Lines.UserFields.Fields.Item("U_BaseType").Value = "SJ_PPDW"
                                            oPurchaseReturn.Lines.UserFields.Fields.Item("U_BaseEntry").Value = Trim(oDBDatasourceHeader.GetValue("DocEntry", 0))
                                            oPurchaseReturn.Lines.UserFields.Fields.Item("U_BaseNum").Value = Trim(oDBDatasourceHeader.GetValue("DocNum", 0))
                                            oPurchaseReturn.Lines.UserFields.Fields.Item("U_BaseLine").Value = Trim(oDBDatasourceLines.GetValue("LineId", ival))
                                            sReturnLineId += Trim(oDBDatasourceLines.GetValue("LineId", ival)) + ","

                                            oPurchaseReturn.Lines.Add()
                                        End If

                                    End If

                                End If

                            Next
                            ' Each collected list ends with a comma, and the empty string literal
                            ' closes it into valid SQL. Example: LineIds 2 and 5 give (2,5,'').
                            ' With no qualifying lines the list is (''), which matches no LineId.
                            sTransferLineId = "(" + sTransferLineId + "'')"
                            sReturnLineId = "(" + sReturnLineId + "'')"
                            ' In the combined case the transfer is added first, and its key from
                            ' GetNewObjectCode is put into StrSql before the return is added. This
                            ' order matters because the second GetNewObjectCode call overwrites
                            ' sSI_DocEntry with the return's key. Both SQL batches run only after
                            ' both Adds succeed.
                            If BoolTGDoc = True And BoolTHDoc = True Then
                                '生成转储单+退货单
                                Dim lRetCodeTransfer As Integer
                                Dim sErrTransfer As String

                                If oStockTransfer.Add <> 0 Then
                                    SboCompany.GetLastError(lRetCodeTransfer, sErrTransfer)
                                    Dim strErr As String = ""
                                    SboApplication.MessageBox("添加库存转储单\采购退货单 失败！" & sErrTransfer, 1, "Ok", "", "")
                                    Exit Sub
                                End If
                                Dim StrSql As String = ""
                                SboCompany.GetNewObjectCode(sSI_DocEntry)
                                StrSql = " update [@SJ_PPDW1] set u_iscreate = N'Y',U_IMEntry = '" & sSI_DocEntry & "' where   docentry = '" & Trim(oForm.Items.Item("DocEntry").Specific.string).Replace("'", "''") & "' and LineId in " & sTransferLineId & " "

                                Dim lRetCodeReturn As Integer
                                Dim sErrReturn As String
                                If oPurchaseReturn.Add <> 0 Then
                                    SboCompany.GetLastError(lRetCodeReturn, sErrReturn)
                                    Dim strErr As String = ""
                                    SboApplication.MessageBox("添加库存转储单\采购退货单 失败！" & sErrReturn, 1, "Ok", "", "")
                                    Exit Sub
                                End If
                                Dim StrSql1 As String = ""
                                SboCompany.GetNewObjectCode(sSI_DocEntry)
                                StrSql1 = " update [@SJ_PPDW1] set U_IsReturn = N'Y',U_PREntry = '" & sSI_DocEntry & "' where   docentry = '" & Trim(oForm.Items.Item("DocEntry").Specific.string).Replace("'", "''") & "' and LineId in " & sReturnLineId & " "
                                StrSql1 = StrSql1 + "   IF EXISTS(SELECT TOP 1 1  FROM [@SJ_PPDW1] WHERE DocEntry = '" & Trim(oForm.Items.Item("DocEntry").Specific.string).Replace("'", "''") & "' AND ISNULL(U_IsCreate,'N') <> N'N' AND ISNULL(U_IsReturn,'N') <> N'N')  
SELECT 'TRUE'  
ELSE  
SELECT 'FALSE' "
                                StrSql1 = StrSql1 + "IF NOT EXISTS(SELECT TOP 1 1  FROM [@SJ_PPDW1] WHERE DocEntry = '" & Trim(oForm.Items.Item("DocEntry").Specific.string).Replace("'", "''") & "' AND ISNULL(U_IsCreate,'N') = N'N'  AND ISNULL(U_IsReturn,'N') = N'N') 
UPDATE [@SJ_PPDW] SET U_Status = 'Y' WHERE DocEntry = '" & Trim(oForm.Items.Item("DocEntry").Specific.string).Replace("'", "''") & "' "
                                ' StrSql flags the transferred lines first. StrSql1 flags the
                                ' returned lines and then re-evaluates the header, so it must run
                                ' second to see the U_IsCreate updates.
                                oUpdateMaster.DoQuery(StrSql)
                                oUpdateDetail.DoQuery(StrSql1)
                                SboCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit)
                                SboApplication.SetStatusBarMessage("添加库存转储单\采购退货单 成功！", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            ElseIf BoolTGDoc = True And BoolTHDoc = False Then
                                '生成转储单
                                Dim lRetCodeTransfer As Integer
                                Dim sErrTransfer As String

                                If oStockTransfer.Add <> 0 Then
                                    SboCompany.GetLastError(lRetCodeTransfer, sErrTransfer)
                                    Dim strErr As String = ""
                                    SboApplication.MessageBox("添加库存转储单\采购退货单 失败！" & sErrTransfer, 1, "Ok", "", "")
                                    Exit Sub
                                Else
                                    ' Transfer only: the same two batches as the combined case,
                                    ' with no return flags. The header check still runs after the
                                    ' U_IsCreate update.
                                    Dim StrSql As String = ""
                                    Dim StrSql1 As String = ""
                                    SboCompany.GetNewObjectCode(sSI_DocEntry)
                                    StrSql = " update [@SJ_PPDW1] set u_iscreate = N'Y',U_IMEntry = '" & sSI_DocEntry & "' where   docentry = '" & Trim(oForm.Items.Item("DocEntry").Specific.string).Replace("'", "''") & "' and LineId in " & sTransferLineId & " "
                                    StrSql1 = StrSql1 + "   IF EXISTS(SELECT TOP 1 1  FROM [@SJ_PPDW1] WHERE DocEntry = '" & Trim(oForm.Items.Item("DocEntry").Specific.string).Replace("'", "''") & "' AND ISNULL(U_IsCreate,'N') <> N'N' AND ISNULL(U_IsReturn,'N') <> N'N')  
SELECT 'TRUE'  
ELSE  
SELECT 'FALSE' "
                                    StrSql1 = StrSql1 + "IF NOT EXISTS(SELECT TOP 1 1  FROM [@SJ_PPDW1] WHERE DocEntry = '" & Trim(oForm.Items.Item("DocEntry").Specific.string).Replace("'", "''") & "' AND ISNULL(U_IsCreate,'N') = N'N'  AND ISNULL(U_IsReturn,'N') = N'N') 
UPDATE [@SJ_PPDW] SET U_Status = 'Y' WHERE DocEntry = '" & Trim(oForm.Items.Item("DocEntry").Specific.string).Replace("'", "''") & "' "
                                    oUpdateMaster.DoQuery(StrSql)
                                    oUpdateDetail.DoQuery(StrSql1)
                                    SboCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit)
                                    SboApplication.SetStatusBarMessage("添加库存转储单\采购退货单 成功！", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                End If
                            ElseIf BoolTGDoc = False And BoolTHDoc = True Then
                                '生成退货单
                                Dim lRetCodeReturn As Integer
                                Dim sErrReturn As String

                                If oPurchaseReturn.Add <> 0 Then
                                    SboCompany.GetLastError(lRetCodeReturn, sErrReturn)
                                    Dim strErr As String = ""
                                    SboApplication.MessageBox("添加库存转储单\采购退货单 失败！" & sErrReturn, 1, "Ok", "", "")
                                    Exit Sub
                                Else
                                    ' Return only: a single batch on oUpdateMaster sets the return
                                    ' flags and then re-evaluates the header status in that order.
                                    Dim StrSql As String = ""
                                    SboCompany.GetNewObjectCode(sSI_DocEntry)
                                    StrSql = " update [@SJ_PPDW1] set U_IsReturn = N'Y',U_PREntry = '" & sSI_DocEntry & "' where   docentry = '" & Trim(oForm.Items.Item("DocEntry").Specific.string).Replace("'", "''") & "' and LineId in " & sReturnLineId & " "
                                    StrSql = StrSql + " IF EXISTS(SELECT TOP 1 1  FROM [@SJ_PPDW1] WHERE DocEntry = '" & Trim(oForm.Items.Item("DocEntry").Specific.string).Replace("'", "''") & "' AND ISNULL(U_IsCreate,'N') <> N'N' AND ISNULL(U_IsReturn,'N') <> N'N')  
SELECT 'TRUE'  
ELSE  
SELECT 'FALSE' "
                                    StrSql = StrSql + "IF NOT EXISTS(SELECT TOP 1 1  FROM [@SJ_PPDW1] WHERE DocEntry = '" & Trim(oForm.Items.Item("DocEntry").Specific.string).Replace("'", "''") & "' AND ISNULL(U_IsCreate,'N') = N'N'  AND ISNULL(U_IsReturn,'N')  =  N'N') 
UPDATE [@SJ_PPDW] SET U_Status = 'Y' WHERE DocEntry = '" & Trim(oForm.Items.Item("DocEntry").Specific.string).Replace("'", "''") & "' "
                                    oUpdateMaster.DoQuery(StrSql)
                                    SboCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit)
                                    SboApplication.SetStatusBarMessage("添加库存转储单\采购退货单 成功！", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                End If
                            End If


                        Catch ex As Exception
                            ' The rollback undoes the Adds and any SQL flag updates together, and
                            ' the error text is shown in a message box.
                            SboCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                            SboApplication.MessageBox("添加库存转储单\采购退货单 失败！" & ex.Message, 1, "Ok", "", "")
                            Exit Sub
                        Finally
                            ' Drops the DI connection after every posting attempt, failed or
                            ' not.
                            If SboCompany.Connected Then
                                SboCompany.Disconnect()
                            End If
                            SboCompany = Nothing
                            GC.Collect()
                        End Try


                        ' After posting, the same document is reloaded. The form switches to find
                        ' mode, and DocNum is enabled just long enough to take the saved number.
                        ' Focus moves to WL_XL so DocNum can be disabled again, and clicking item
                        ' 1 runs the search, which brings back the updated flags and status.
                        Try
                            oForm.Freeze(True)
                            Dim sDocNum As String = oForm.Items.Item("DocNum").Specific.string
                            oForm.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE
                            oForm.Items.Item("DocNum").Enabled = True
                            oForm.Items.Item("DocNum").Specific.string = sDocNum
                            oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            oForm.Items.Item("DocNum").Enabled = False
                            oForm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                        Catch ex As Exception
                        Finally
                            oForm.Freeze(False)
                        End Try
                    ElseIf pVal.BeforeAction = False AndAlso pVal.ItemUID = "Mat1" Then
                        Dim oMat As SAPbouiCOM.Matrix = oForm.Items.Item("Mat1").Specific
                        ' Clicks on the header row (Row 0) or past the visible rows are ignored.
                        ' Only real rows go to Item_Click_MatrixRow.
                        If pVal.Row > 0 And pVal.Row <= oMat.VisualRowCount Then
                            Call Item_Click_MatrixRow("Mat1", oForm, pVal.Row)
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                    ' A successful add that leaves the form in add mode gets a fresh print date
                    ' and user from Set_FormData for the next document.
                    If pVal.ItemUID = "1" And pVal.BeforeAction = False And pVal.ActionSuccess = True And oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                        Set_FormData(oForm)
                    ElseIf pVal.ItemUID = "1" And pVal.BeforeAction = False And pVal.ActionSuccess = True And oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                        Try
                            Dim oMat As SAPbouiCOM.Matrix = oForm.Items.Item("Mat1").Specific
                            Dim oDBDatasourceLines As SAPbouiCOM.DBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_PPDW1")
                            oForm.Freeze(True)

                            oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)

                            Dim sSql As String = ""

                            sSql = "SELECT ISNULL(U_PurStor,'N') FROM OUSR WHERE USER_CODE = N'" & Trim(sSysUserName).Replace("'", "''") & "' "
                            RecordSet = PublicFun.Get_DataRow(sSql, Connection, "")

                            If RecordSet.Length > 0 Then
                                If Trim(RecordSet(0)(0)) = "N" Then
                                    oForm.Items.Item("Create").Enabled = False
                                Else
                                    oForm.Items.Item("Create").Enabled = True
                                End If
                            End If


                            If oMat.VisualRowCount > 0 Then
                                For i As Integer = 1 To oMat.VisualRowCount
                                    If Trim(oDBDatasourceLines.GetValue("U_IsCreate", i - 1)) = "Y" OrElse Trim(oDBDatasourceLines.GetValue("U_IsReturn", i - 1)) = "Y" Then
                                        oMat.CommonSetting.SetRowEditable(i, False)
                                    Else
                                        oMat.CommonSetting.SetCellEditable(i, 1, True)
                                        oMat.CommonSetting.SetCellEditable(i, 10, True)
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
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' Works on the active form and reacts by menu ID. Menus 1288 to 1291, 1281 and 1282 re-toggle
    ''' menus and header locks after their action, 1292 adds a matrix row, and 1293 confirms and
    ''' follows up a row deletion.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.ActiveForm
        ' Menus 1281 and 1282 are re-enabled. In OK mode, DocNum, Status and PrtDate are locked
        ' after focus moves to WL_XL. PaneLevel 1 returns the form to its first pane.
        If (pVal.MenuUID = "1288" Or pVal.MenuUID = "1289" Or pVal.MenuUID = "1290" Or pVal.MenuUID = "1291") And pVal.BeforeAction = False Then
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
                oForm.PaneLevel = 1
            Catch ex As Exception
            Finally
                oForm.Freeze(False)
            End Try
        ElseIf pVal.MenuUID = "1282" And pVal.BeforeAction = False Then
            Try
                oForm.Freeze(True)
                ' Menu 1282 disables itself and enables 1281. Set_FormData then fills print date
                ' and user before the add-mode locks are applied.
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
        ElseIf pVal.MenuUID = "1281" And pVal.BeforeAction = False Then
            Try
                oForm.Freeze(True)
                ' Menu 1281 mirrors 1282. In find mode, DocNum, Status and PrtDate are enabled so
                ' they can be typed into.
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
        ElseIf pVal.MenuUID = "1292" And pVal.BeforeAction = False Then
            oForm = SboApplication.Forms.ActiveForm
            Menu_Add_MatrixRow("", "Mat1", oForm, "DetePro", "")
        ElseIf pVal.MenuUID = "1293" Then
            If pVal.BeforeAction = False Then
                ' Outside add mode, presses 1 straight after the row is deleted.
                If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then oForm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
            ElseIf pVal.BeforeAction = True Then
                ' Deleting a row needs confirmation. A yes outside add mode switches the form to
                ' update mode so the removal counts as a change, and a no cancels the menu action.
                If Set_MsgBox(SboApplication, SBOLanguage, "确认要删除该行?", "Do you want to delete this record?", "是", "否", "Yes", "No") = True Then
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
    ''' <summary>
    ''' Supplies the active form's DocEntry text as the layout key, so the layout uses the record on
    ''' screen. An empty DocEntry is passed through as it is.
    ''' </summary>
    Public Sub LayoutKeyInfo(ByRef BOInfo As SAPbouiCOM.LayoutKeyInfo, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        oForm = SboApplication.Forms.ActiveForm()
        BOInfo.LayoutKey = oForm.Items.Item("DocEntry").Specific.string
    End Sub
    ''' <summary>
    ''' Builds the form from the named embedded XML before the menu action goes ahead. Superusers
    ''' keep the form's default modes. Other users whose Get_FormRight result is 'F' get every mode,
    ''' and all remaining users are put in OK mode with view support plus 4 added to SupportedModes.
    ''' Set_FormData runs before the form is made visible.
    ''' </summary>
    Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, ByVal docFormXml As String, ByVal bModule As Boolean)
        If pVal.BeforeAction = True Then
            Dim oForm As SAPbouiCOM.Form
            oForm = PublicFun.FormCreate_AddFields(SboApplication, System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(docFormXml), FormCount, Connection, "", "")

            If PublicFun.Check_IsSuperUser(SboApplication.Company.UserName, Connection) = False Then
                If PublicFun.Get_FormRight("CALRAVEX_PPDW", SboApplication.Company.UserName, Connection) = "F" Then
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_All
                Else
                    oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_View
                    oForm.SupportedModes += 4
                End If
            Else
            End If

            Set_FormData(oForm)
            'redisplay the form
            oForm.Visible = True
        End If
    End Sub
    Private Sub Set_FormData(oForm As SAPbouiCOM.Form)
        Dim dtNow As String = PublicFun.Get_NowDate(Connection)
        Dim sUserL As String = SboApplication.Company.UserName
        Dim strSQL As String = ""
        Dim sFrom As String = ""
        Try
            oForm.Freeze(True)
            oForm.ReportType = "A009"
            PublicFun.Set_ItemValue_DBS("U_PrtDate", oForm, dtNow, "@SJ_PPDW", "WL_XL")
            PublicFun.Set_ItemValue_DBS("U_DocUser", oForm, sUserL, "@SJ_PPDW", "WL_XL")
        Catch ex As Exception
        Finally
            oForm.Freeze(False)
        End Try
    End Sub
End Class
End Namespace
