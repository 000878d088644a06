' Runs a document form whose header lives in @SJ_MMSOUPY and whose lines live in @SJ_MMSOUPY1.
' Each line carries a fee charged against a source document kept in @SJ_MMSOURE. ItemEvent is the
' central dispatcher: it fills cells from choose-from-list picks, prices lines through
' SJ_SetOutPrice, keeps LineTotal and DocTotal in step, and checks data before an add. On the
' "Create" button it posts a service-type purchase delivery note through the DI API, then writes
' the new document number back to the lines, the header and the source documents. OnlyStr carries
' SQL from the before-action of the "1" click to the successful ITEM_PRESSED that follows it.
' spValItemUID carries the last clicked item into the close handling, and MenuEvent_FormCreate
' builds the form, sets rights and calls Set_FormData for defaults.
Imports System.Reflection
Imports SAPbouiCOM
Imports PublicClass
Imports PublicClass.PublicFun

Namespace MMS
''' <summary>
''' Form handler derived from BaseForm; SboApplication, Connection, FormCount, sTitleKeyName and the
''' two form registries used below come from that base or from the imported PublicClass members.
''' </summary>
Public Class MPS_REPY

    Inherits BaseForm
    Public Shared sProCode As String
    ''' <summary>
    ''' Holds one UPDATE statement for the source documents. It is cleared at each before-action
    ''' click on "1", set only when the add-mode checks all pass, and run only in the ITEM_PRESSED
    ''' branch after the add has succeeded, so a rejected or failed add leaves the source documents
    ''' untouched.
    ''' </summary>
    Dim OnlyStr As String = ""
    ''' <summary>
    ''' Set on every CLICK event to the clicked item's UID; the FORM_CLOSE branch reads it to let a
    ''' close that started from button "2" through without asking.
    ''' </summary>
    Private spValItemUID As String = ""
    ''' <summary>
    ''' 覆盖选择窗体事件
    ''' </summary>
    Public Overrides Sub ItemEvent(FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        ' The form is looked up by the event's FormUID, so each open instance of this form is
        ' handled on its own.
        oForm = SboApplication.Forms.Item(FormUID)
        ' While a chooser form opened from this form is registered, the event is not passed on and
        ' the chooser is brought to the front; the Select below still runs for this call, only the
        ' bubbling is stopped.
        If Form_ModuleHas.ContainsKey(pVal.FormUID) Then
            '该表单是被程式调用时，屏蔽其事件
            BubbleEvent = False
            SboApplication.Forms.Item(Form_ModuleHas.Item(pVal.FormUID).ToString).Select()
        End If

        ' Any exception raised in the branches below that is not caught locally ends at the outer
        ' Catch, which shows the full exception text in the status bar.
        Try
            Select Case pVal.EventType
                ' After the user picks a record, the chosen record's fields are copied into the
                ' matrix row or into the header fields, depending on which item raised the list.
                Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST

                    Dim oMatrix As SAPbouiCOM.Matrix
                    ' The matrix is fetched for every choose-from-list event, including those
                    ' raised by the header fields CardCode and TaxCode.
                    oMatrix = oForm.Items.Item("Mat").Specific
                    If pVal.BeforeAction = False Then
                        ' Each field below sits in its own Try, so a missing column or an empty
                        ' field skips only that one cell and the remaining cells are still filled.
                        If pVal.ItemUID = "Mat" And pVal.ColUID = "DetePro" Then

                            Try
                                ' Get_CHOOSE_FROM_LIST_Value is passed the source field name and
                                ' index 0, and its result is written straight into the cell text.
                                oMatrix.Columns.Item("DetePro").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Code", 0)
                            Catch ex As Exception

                            End Try
                            Try
                                oMatrix.Columns.Item("DeteDesc").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Name", 0)
                            Catch ex As Exception

                            End Try
                            Try
                                ' DeteType is a combo cell, so the value is chosen with
                                ' psk_ByValue, which matches the stored valid value rather than
                                ' its description.
                                oMatrix.Columns.Item("DeteType").Cells.Item(pVal.Row).Specific.Select(Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_DeteType", 0), SAPbouiCOM.BoSearchKey.psk_ByValue)
                            Catch ex As Exception

                            End Try
                            Try
                                oMatrix.Columns.Item("DeteTool").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_DeteTool", 0)
                            Catch ex As Exception

                            End Try
                            Try
                                oMatrix.Columns.Item("PassCaps").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_PassCaps", 0)
                            Catch ex As Exception

                            End Try
                            Try
                                oMatrix.Columns.Item("PassLow").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_PassLow", 0)
                            Catch ex As Exception

                            End Try
                            Try
                                oMatrix.Columns.Item("DeteLevl").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_DeteLevl", 0)
                            Catch ex As Exception

                            End Try
                            Try
                                ' The detection date is not taken from the picked record; it is
                                ' set to the date returned by Get_NowDate for the same connection.
                                oMatrix.Columns.Item("DeteDate").Cells.Item(pVal.Row).Specific.string = Get_NowDate(Connection)
                            Catch ex As Exception

                            End Try
                        ElseIf pVal.ItemUID = "CardCode" Then
                            Try
                                ' Picking a partner fills both the code and the name fields, which
                                ' the Create and add checks later read.
                                oForm.Items.Item("CardCode").Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CardCode", 0)
                            Catch ex As Exception

                            End Try
                            Try
                                oForm.Items.Item("CardName").Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CardName", 0)
                            Catch ex As Exception

                            End Try
                        ElseIf pVal.ItemUID = "TaxCode" Then
                            If pVal.BeforeAction = False Then
                                Try
                                    ' The tax code chosen here is copied by Create into VatGroup
                                    ' on every posted line.
                                    oForm.Items.Item("TaxCode").Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Code", 0)
                                Catch ex As Exception

                                End Try

                                Try
                                    oForm.Items.Item("TaxName").Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Name", 0)
                                Catch ex As Exception

                                End Try
                            End If

                        End If
                    End If

                Case SAPbouiCOM.BoEventTypes.et_FORM_RESIZE
                    oForm = SboApplication.Forms.Item(FormUID)
                    ' Sizes are adjusted only after the resize has finished and while the form is
                    ' shown, so the matrix metrics read below are final.
                    If pVal.BeforeAction = False And oForm.Visible = True Then

                        ' RECT is stretched to end 5 pixels past the matrix's right edge; e.g.
                        ' RECT.Left 10, Mat.Left 15, Mat.Width 500 gives 15 - 10 + 500 + 5 = 510,
                        ' so RECT ends at 520 against the matrix's 515.
                        oForm.Items.Item("RECT").Width = oForm.Items.Item("Mat").Left - oForm.Items.Item("RECT").Left + oForm.Items.Item("Mat").Width + 5
                        ' Height follows the same rule with a 10 pixel margin; e.g. RECT.Top 40,
                        ' Mat.Top 60, Mat.Height 300 gives 60 - 40 + 300 + 10 = 330, ending at 370
                        ' against 360.
                        oForm.Items.Item("RECT").Height = oForm.Items.Item("Mat").Top - oForm.Items.Item("RECT").Top + oForm.Items.Item("Mat").Height + 10

                    End If

                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    ' Recorded before any item check, so even clicks on the matrix or on labels
                    ' overwrite the value FORM_CLOSE relies on.
                    spValItemUID = pVal.ItemUID
                    ' "CopyFrom" opens the chooser form, which supplies the customer code that
                    ' limits the records it offers.
                    If (pVal.ItemUID = "CopyFrom") And (pVal.BeforeAction = False) Then

                        ' Copying is only offered while a new document is being entered; in any
                        ' other mode only a status message is shown.
                        If oForm.Mode <> BoFormMode.fm_ADD_MODE Then
                            SboApplication.SetStatusBarMessage("请在添加模式下操作!", BoMessageTime.bmt_Short, False)
                            Exit Sub
                        End If
                        ' A customer code must be present because it is handed to the chooser
                        ' below.
                        If Trim(oForm.Items.Item("CardCode").Specific.String) = "" Then
                            SboApplication.SetStatusBarMessage("请选择客户编码！", BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        End If
                        '初始化上游客户编码
                        Dim sUPCardCode As String = Trim(oForm.Items.Item("CardCode").Specific.string)
                        '加载选择窗体
                        Dim oChooseForm As SAPbouiCOM.Form
                        ' The chooser layout is read from an embedded resource whose name includes
                        ' the MMS root namespace prefix.
                        oChooseForm = PublicClass.PublicFun.FormCreate(SboApplication, Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.委外收货费用_选择.xml"), FormCount, sTitleKeyName)

                        Form_ModuleHas.Add(pVal.FormUID, oChooseForm.UniqueID) '对象调用添加至注册列表
                        Module_FormModuleHas.Add(oChooseForm.UniqueID, pVal.FormUID) '自身程式添加至被调用列表
                        '中转代码至选择窗体
                        oChooseForm.DataSources.UserDataSources.Item("CardCode").Value = sUPCardCode
                    ElseIf pVal.ItemUID = "Create" And pVal.BeforeAction = False Then
                        ' "Create" posts one purchase delivery note from the saved lines, then
                        ' marks those lines and the header in the database and reloads the form so
                        ' the new state is shown.
                        Dim oDoc As SAPbobsCOM.Documents
                        Dim sSql As String = ""
                        Dim sPurDocEntry As String = ""
                        Dim sOURContByDoc As String = "("
                        ' Partner codes to post for; each key produces one receipt in the loop at
                        ' 212.
                        Dim List_Cardcode As New Hashtable
                        ' Keyed by OutReDoc, so a source document used on several rows enters the
                        ' IN list only once.
                        Dim sDocContByRow As New Hashtable
                        Dim oMatrix As SAPbouiCOM.Matrix
                        oMatrix = oForm.Items.Item("Mat").Specific
                        Dim oDBHead As SAPbouiCOM.DBDataSource
                        Dim oDBDetail As SAPbouiCOM.DBDataSource
                        ' Header and line values are read from the DB data sources, which match
                        ' the stored record because the mode check below requires OK mode.
                        oDBHead = oForm.DataSources.DBDataSources.Item("@SJ_MMSOUPY")
                        oDBDetail = oForm.DataSources.DBDataSources.Item("@SJ_MMSOUPY1")
                        ' Only OK mode is accepted, meaning the document is saved and unchanged,
                        ' so the DocEntry and LineId values used in the updates below exist in the
                        ' database.
                        If (oForm.Mode <> BoFormMode.fm_OK_MODE) Then
                            SboApplication.SetStatusBarMessage("在确定模式下操作！", BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        End If
                        ' Status "Y" is set by the batch below once every line with a quantity is
                        ' posted; it blocks a second Create.
                        If Trim(oDBHead.GetValue("U_Status", 0)) = "Y" Then
                            SboApplication.SetStatusBarMessage("当前单据已创建【采购收货单】，操作终止！", BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        End If
                        If Trim(oDBHead.GetValue("U_CardCode", 0)) = "" Then
                            SboApplication.SetStatusBarMessage("供应商代码缺失！", BoMessageTime.bmt_Short, False)
                            BubbleEvent = False
                            Exit Sub
                        End If


                        ' First pass only validates and collects keys; any failing row leaves the
                        ' handler before the DI company is touched or a document is created.
                        For i As Integer = 1 To oMatrix.RowCount
                            '收货数量大于0
                            If CDbl(oMatrix.Columns.Item("OUFBQty").Cells.Item(i).Specific.string) * CDbl(oMatrix.Columns.Item("PriceBefDi").Cells.Item(i).Specific.string) > 0 Then
                                '里面记录了供应商，上游单据号，上游行
                                If Trim(oForm.Items.Item("CardCode").Specific.string) <> "" Then
                                    ' The key is always the header supplier, so List_Cardcode holds at
                                    ' most one entry and at most one receipt is created per run.
                                    If Not List_Cardcode.ContainsKey(Trim(oForm.Items.Item("CardCode").Specific.string)) Then
                                        ' Both key and value are the header partner code; the loop
                                        ' at 212 reads the value back.
                                        List_Cardcode.Add(Trim(oForm.Items.Item("CardCode").Specific.string), Trim(oForm.Items.Item("CardCode").Specific.string))
                                    End If
                                End If
                                '单号相等的取与下游单据相关系的行  
                                If Trim(oMatrix.Columns.Item("OutReDoc").Cells.Item(i).Specific.string) <> "" Then
                                    ' Only the first row of each source document is recorded;
                                    ' later rows with the same OutReDoc are skipped here.
                                    If Not sDocContByRow.ContainsKey(oMatrix.Columns.Item("OutReDoc").Cells.Item(i).Specific.string) Then
                                        sDocContByRow.Add(oMatrix.Columns.Item("OutReDoc").Cells.Item(i).Specific.string, oMatrix.Columns.Item("OutReLine").Cells.Item(i).Specific.string)
                                        ' Single quotes are doubled so the value stays inside its
                                        ' SQL string literal.
                                        sOURContByDoc = sOURContByDoc & "'" & Trim(oMatrix.Columns.Item("OutReDoc").Cells.Item(i).Specific.string).Replace("'", "''") & "',"
                                    End If

                                End If
                            Else
                                ' A row whose quantity times price is not positive stops the whole
                                ' run with this message.
                                SboApplication.SetStatusBarMessage("采购收货单号【" & CDbl(oMatrix.Columns.Item("OutReDoc").Cells.Item(i).Specific.string) & "】对应行号【" & Trim(oMatrix.Columns.Item("OutReLine").Cells.Item(i).Specific.string) & "】行总计不能为0！", BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub

                            End If


                            '必要条件
                            If Trim(oMatrix.Columns.Item("CtlAccount").Cells.Item(i).Specific.string) = "" Then
                                ' CtlAccount is filled from the cost type in the VALIDATE branch,
                                ' so focus is moved to the CostType cell of the failing row for
                                ' the user to pick one.
                                SboApplication.SetStatusBarMessage("请选择对应的费用类型，系统会自动获取对应科目!", BoMessageTime.bmt_Short, True)
                                oMatrix.Columns.Item("CostType").Cells.Item(i).Click()
                                BubbleEvent = False
                                Exit Sub
                            End If

                        Next
                        ' The closing '0' uses up the trailing comma and keeps the list non-empty:
                        ' docs 12 and 15 give ('12','15','0'), and no docs give ('0').
                        sOURContByDoc = sOURContByDoc & "'0')"
                        ' Defaults to "N", so when the partner has no price list row the line
                        ' amounts go in as net totals.
                        Dim sIsgrossPrc As String = "N"
                        ' Reads whether the partner's price list holds gross prices, with NULL
                        ' treated as "N".
                        sSql = "select isnull(t1.IsGrossPrc,'N')  " & vbLf & "from ocrd t0   " & vbLf & vbTab & "inner join OPLN t1 on t0.ListNum = t1.ListNum  " & vbLf & "where t0.CardCode = '" & Trim(oDBHead.GetValue("U_CardCode", 0)).Replace("'", "''") & "' "
                        Dim DRGross() As DataRow = Get_DataRow(sSql, Connection, "")
                        If DRGross.Length > 0 Then
                            ' Only the first column of the first row is used.
                            sIsgrossPrc = DRGross(0).Item(0)
                        End If
                        ' Called before any DI business object is requested from
                        ' GlobalObject.SboCompany.
                        PublicClass.PublicFun.SetCompany(True, SboApplication, GlobalObject.SboCompany)
                        For Each kvp1 As DictionaryEntry In List_Cardcode
                            oDoc = GlobalObject.SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oPurchaseDeliveryNotes)
                            oDoc.CardCode = Trim(kvp1.Value)
                            oDoc.DocDate = Now
                            oDoc.DocDueDate = Now
                            oDoc.TaxDate = Now
                            ' A service-type document has no item lines, so each line is described
                            ' by ItemDescription and booked to the G/L account in AccountCode.
                            oDoc.DocType = SAPbobsCOM.BoDocumentTypes.dDocument_Service
                            oDoc.Comments = "基于 委外收货-费用 " & Trim(oForm.Items.Item("DocNum").Specific.String) & "."
                            Dim sLineByDoc As String = "(''"
                            Dim itm_Bool As Boolean = False

                            ' Second pass builds the document lines, skipping any row that has no
                            ' amount, was already posted, or belongs to another partner.
                            For i As Integer = 1 To oMatrix.RowCount
                                '金额大于0
                                If CDbl(Trim(oMatrix.Columns.Item("LineTotal").Cells.Item(i).Specific.string)) <= 0 Then
                                    Continue For
                                End If
                                '1.未生成单据的
                                If Trim(oDBDetail.GetValue("U_IsCreate", i - 1)) = "Y" Then
                                    Continue For
                                End If
                                '2.是当前供应商的数据
                                If kvp1.Value <> Trim(oForm.Items.Item("CardCode").Specific.string) Then
                                    Continue For
                                End If

                                ' Progress shown in the status bar per posted row.
                                SboApplication.SetStatusBarMessage("正在收货第 " & i & " 行", BoMessageTime.bmt_Short, False)
                                ' Each included LineId is collected so that only these lines are
                                ' later marked as created.
                                sLineByDoc = sLineByDoc & ",'" & Trim(oMatrix.Columns.Item("LineId").Cells.Item(i).Specific.string) & "'"

                                ' The item code goes into the description, since a service line
                                ' carries no ItemCode.
                                oDoc.Lines.ItemDescription = Trim(oMatrix.Columns.Item("ItemCode").Cells.Item(i).Specific.string)

                                ' For a gross price list the amount is passed as PriceAfterVAT,
                                ' otherwise as the net LineTotal; GoodQty 4 at PriceBefDi 2.5
                                ' gives 10 either way.
                                If sIsgrossPrc = "Y" Then
                                    oDoc.Lines.PriceAfterVAT = CDbl(oMatrix.Columns.Item("GoodQty").Cells.Item(i).Specific.string) * CDbl(oMatrix.Columns.Item("PriceBefDi").Cells.Item(i).Specific.string)
                                Else
                                    oDoc.Lines.LineTotal = CDbl(oMatrix.Columns.Item("GoodQty").Cells.Item(i).Specific.string) * CDbl(oMatrix.Columns.Item("PriceBefDi").Cells.Item(i).Specific.string)
                                End If
                                oDoc.Lines.AccountCode = Trim(oMatrix.Columns.Item("CtlAccount").Cells.Item(i).Specific.string)
                                ' Every line uses the header tax code; the add check on "1"
                                ' requires it to be filled.
                                oDoc.Lines.VatGroup = Trim(oForm.Items.Item("TaxCode").Specific.string)
                                ' The user fields copy the item, quantity, price, cost type and
                                ' OWORNO of the source row onto the receipt line.
                                oDoc.Lines.UserFields.Fields.Item("U_SItemCode").Value = Trim(oMatrix.Columns.Item("ItemCode").Cells.Item(i).Specific.string)
                                oDoc.Lines.UserFields.Fields.Item("U_SItemName").Value = Trim(oMatrix.Columns.Item("ItemName").Cells.Item(i).Specific.string)
                                oDoc.Lines.UserFields.Fields.Item("U_SetQty").Value = CDbl(oMatrix.Columns.Item("GoodQty").Cells.Item(i).Specific.string)
                                oDoc.Lines.UserFields.Fields.Item("U_SPrice").Value = CDbl(oMatrix.Columns.Item("PriceBefDi").Cells.Item(i).Specific.string)
                                oDoc.Lines.UserFields.Fields.Item("U_CostType").Value = Trim(oMatrix.Columns.Item("CostType").Cells.Item(i).Specific.string)
                                oDoc.Lines.UserFields.Fields.Item("U_OWORNO").Value = Trim(oMatrix.Columns.Item("OWORNO").Cells.Item(i).Specific.string)

                                ' These four fields link each receipt line back to this form's
                                ' document and line (type SJ_OUPY, DocEntry, DocNum, LineId).
                                oDoc.Lines.UserFields.Fields.Item("U_BaseType").Value = "SJ_OUPY"
                                oDoc.Lines.UserFields.Fields.Item("U_BaseEntry").Value = Trim(oForm.Items.Item("DocEntry").Specific.String)
                                oDoc.Lines.UserFields.Fields.Item("U_BaseNum").Value = Trim(oForm.Items.Item("DocNum").Specific.String)
                                oDoc.Lines.UserFields.Fields.Item("U_BaseLine").Value = Trim(oMatrix.Columns.Item("LineId").Cells.Item(i).Specific.string)
                                ' Lines.Add starts the next line, so the following row's values go
                                ' to a new line instead of overwriting this one.
                                oDoc.Lines.Add()

                            Next
                            sLineByDoc = sLineByDoc & ")"
                            ' A failed Add shows the DI error and leaves the handler. The line and
                            ' source-document updates below, the disconnect and the form
                            ' reload are then skipped, so no line is marked as created.
                            If (oDoc.Add() <> 0) Then
                                Dim iErrCode As Integer
                                Dim sErrMsg As String = ""
                                GlobalObject.SboCompany.GetLastError(iErrCode, sErrMsg)
                                SboApplication.SetStatusBarMessage("创建失败!  " & sErrMsg, BoMessageTime.bmt_Short, True)
                                Exit Sub
                            Else

                                Dim sDocNumSql As String
                                Dim sUPdSql As String = ""
                                ' GetNewObjectCode returns the key of the document just added,
                                ' which is the OPDN DocEntry.
                                GlobalObject.SboCompany.GetNewObjectCode(sPurDocEntry)

                                ' Every source document collected in the first pass gets U_Status
                                ' 'I'.
                                sUPdSql = "UPDATE [@SJ_MMSOURE] SET U_Status = 'I' WHERE DocEntry in " & sOURContByDoc & ""
                                ' The DocNum of the new receipt is looked up so the users see the
                                ' document number they know rather than the internal key.
                                sDocNumSql = "SELECT DocNum FROM OPDN WHERE DocEntry = '" & sPurDocEntry & "'"
                                Dim DR() As DataRow = Get_DataRow(sDocNumSql, Connection, "")
                                If List_Cardcode.Count = 1 Then
                                    ' The header records the receipt number when there is a single
                                    ' partner, which the loop at 212 always gives here.
                                    sSql = " update [@SJ_MMSOUPY] set U_PurFBDoc = '" & Trim(DR(0).Item(0)) & "' where DocEntry = '" & Trim(oForm.Items.Item("DocEntry").Specific.String) & "' "
                                End If

                                ' One batch marks the posted lines as created with the receipt
                                ' number, then counts lines still open (not created and GoodQty >
                                ' 0); with none left the header becomes 'Y'. E.g. three lines, two
                                ' posted now and the third with GoodQty 0, gives a count of 0, so
                                ' the header status becomes Y.
                                sSql = sSql & " update [@SJ_MMSOUPY1] set U_IsCreate = N'Y', U_PurFBDoc = '" & Trim(DR(0).Item(0)) & "' where DocEntry = '" & Trim(oForm.Items.Item("DocEntry").Specific.String) & "' and LineId in " & sLineByDoc & "" & vbLf & _
                                " DECLARE @IsPur AS BIT = 1  " & vbLf & _
                                " IF (SELECT COUNT(*) FROM [@SJ_MMSOUPY1] WHERE ISNULL(U_IsCreate,'N') <> 'Y' and isnull(U_GoodQty,0) > 0 and DocEntry = '" & Trim(oForm.Items.Item("DocEntry").Specific.String) & "') = 0 " & vbLf & _
                                " SET @IsPur = 0 " & vbLf & _
                                " ELSE " & vbLf & _
                                " SET @IsPur = 1 " & vbLf & _
                                " IF @IsPur = 0 " & vbLf & _
                                " UPDATE [@SJ_MMSOUPY] SET U_Status = 'Y' WHERE DocEntry = '" & Trim(oForm.Items.Item("DocEntry").Specific.String) & "' "

                                ' Header and line updates and the source document update are sent
                                ' together in a single RecordSet call.
                                PublicFun.RecordSet(sSql & sUPdSql, Connection, "")

                            End If
                        Next

                        ' The DI connection is released after posting, and the object is dropped
                        ' and collected so its COM resources are freed.
                        If GlobalObject.SboCompany.Connected Then
                            GlobalObject.SboCompany.Disconnect()
                        End If
                        GlobalObject.SboCompany = Nothing
                        Call GC.Collect()
                        SboApplication.MessageBox("操作完毕!")
                        Dim sDocNum As String
                        ' DocNum is kept before the switch to find mode clears the form fields.
                        sDocNum = oForm.Items.Item("DocNum").Specific.string()

                        oForm.Freeze(True)
                        ' The form is reloaded by a find on DocNum, so the updated U_Status and
                        ' U_PurFBDoc values appear on screen.
                        oForm.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE
                        oForm.Items.Item("DocNum").Enabled = True
                        oForm.Items.Item("DocNum").Specific.string = sDocNum
                        ' Clicking WL_XL moves focus off DocNum before DocNum is disabled again.
                        oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                        oForm.Items.Item("DocNum").Enabled = False
                        ' Clicking "1" in find mode runs the search for the saved DocNum.
                        oForm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                        oForm.Freeze(False)
                    ElseIf pVal.ItemUID = "1" Then
                        ' Button "1" checks the data before the system add runs and, in update
                        ' mode, blocks edits to a finished document.
                        Dim sPurDocEntry As String = ""
                        Dim sPurLineNum As String = ""
                        Dim sDocContByRow As New Hashtable
                        Dim sOURContByDoc As String = "("

                        Dim oDBHead As SAPbouiCOM.DBDataSource
                        oDBHead = oForm.DataSources.DBDataSources.Item("@SJ_MMSOUPY")
                        Dim oMatrix As SAPbouiCOM.Matrix
                        oMatrix = oForm.Items.Item("Mat").Specific

                        If pVal.BeforeAction = True Then
                            ' Cleared at every before-action click so a statement built for an
                            ' earlier attempt cannot be run by a later add.
                            OnlyStr = ""
                            If oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                                ' Supplier and tax code are both required before a new document
                                ' may be added.
                                If Trim(oForm.Items.Item("CardCode").Specific.String) = "" Then
                                    SboApplication.SetStatusBarMessage("请选择供应商代码!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                    BubbleEvent = False
                                    Exit Sub
                                End If
                                If Trim(oForm.Items.Item("TaxCode").Specific.String) = "" Then
                                    SboApplication.SetStatusBarMessage("税码不能为空!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                    BubbleEvent = False
                                    Exit Sub
                                End If
                                ' Menu_Del_MatErrRow is given the matrix, its line table and
                                ' U_OutReDoc, and runs before the row checks below count the rows.
                                PublicFun.Menu_Del_MatErrRow("Mat", "@SJ_MMSOUPY1", oForm, "U_OutReDoc", "", "", "")
                                '【不允许添加空数据】
                                If oMatrix.VisualRowCount = 1 Then
                                    If oMatrix.Columns.Item("OutReDoc").Cells.Item(1).Specific.string = "" Then
                                        SboApplication.SetStatusBarMessage("不允许添加空数据!", BoMessageTime.bmt_Short, True)
                                        BubbleEvent = False
                                        Exit Sub
                                    End If
                                End If
                                ' Each row is keyed "OutReDoc*OutReLine", e.g. "12*3", with its
                                ' VisOrder as value, so a repeat of the same source line is
                                ' reported together with the row that first used it.
                                For i As Integer = 1 To oMatrix.VisualRowCount
                                    '不允许选择的行重复
                                    If Not sDocContByRow.ContainsKey(Trim(oMatrix.Columns.Item("OutReDoc").Cells.Item(i).Specific.string) & "*" & Trim(oMatrix.Columns.Item("OutReLine").Cells.Item(i).Specific.string)) Then
                                        sDocContByRow.Add(Trim(oMatrix.Columns.Item("OutReDoc").Cells.Item(i).Specific.string) & "*" & Trim(oMatrix.Columns.Item("OutReLine").Cells.Item(i).Specific.string), Trim(oMatrix.Columns.Item("VisOrder").Cells.Item(i).Specific.string))
                                        ' Rows without a source document still take part in the
                                        ' duplicate check but add nothing to the IN list.
                                        If Trim(oMatrix.Columns.Item("OutReDoc").Cells.Item(i).Specific.string) <> "" Then
                                            sOURContByDoc = sOURContByDoc & "'" & Trim(oMatrix.Columns.Item("OutReDoc").Cells.Item(i).Specific.string).Replace("'", "''") & "',"
                                        End If

                                    Else

                                        SboApplication.SetStatusBarMessage("行号-【" & sDocContByRow.Item(Trim(oMatrix.Columns.Item("OutReDoc").Cells.Item(i).Specific.string) & "*" & Trim(oMatrix.Columns.Item("OutReLine").Cells.Item(i).Specific.string)) & "】与【" & Trim(oMatrix.Columns.Item("VisOrder").Cells.Item(i).Specific.string) & "】所录入的收货单行数据重复，请检查!", BoMessageTime.bmt_Short, True)
                                        BubbleEvent = False
                                        Exit Sub
                                    End If

                                    '必要条件
                                    If Trim(oMatrix.Columns.Item("CtlAccount").Cells.Item(i).Specific.string) = "" Then
                                        SboApplication.SetStatusBarMessage("请选择对应的费用类型，系统会自动获取对应科目!", BoMessageTime.bmt_Short, True)
                                        oMatrix.Columns.Item("CostType").Cells.Item(i).Click()
                                        BubbleEvent = False
                                        Exit Sub
                                    End If


                                Next
                                ' Closed with '0' as in Create, so the IN list is never empty.
                                sOURContByDoc = sOURContByDoc & "'0')"
                                ' Source documents are flagged U_PurQuote 'Y' and U_Status 'O';
                                ' the statement waits in OnlyStr until ITEM_PRESSED confirms the
                                ' add succeeded.
                                OnlyStr = "UPDATE [@SJ_MMSOURE] SET U_PurQuote = 'Y' ,U_Status = 'O' WHERE DocEntry in " & sOURContByDoc & ""
                            ElseIf oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE Then
                                '不允许更改已被生成单据的数据
                                If Trim(oDBHead.GetValue("U_Status", 0)) = "Y" Then
                                    SboApplication.SetStatusBarMessage("当前单据已经收货完成，不允许修改数据！", BoMessageTime.bmt_Short, True)
                                    BubbleEvent = False
                                    Exit Sub
                                End If
                            End If
                        End If
                    End If

                Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                    ' Runs only after a successful add, while the form is back in add mode for the
                    ' next document.
                    If pVal.ItemUID = "1" And pVal.BeforeAction = False And pVal.ActionSuccess And oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                        If OnlyStr <> "" Then
                            PublicFun.RecordSet(OnlyStr, Connection, "")
                        End If
                        ' Refills the default header values for the next new document.
                        Call Set_FormData(oForm)

                    End If
                Case SAPbouiCOM.BoEventTypes.et_COMBO_SELECT
                    Dim oDBDetail As SAPbouiCOM.DBDataSource
                    oDBDetail = oForm.DataSources.DBDataSources.Item("@SJ_MMSOUPY1")
                    Dim oMat As SAPbouiCOM.Matrix
                    oMat = oForm.Items.Item("Mat").Specific
                    ' Changing OutType empties every line and redraws the matrix.
                    If (pVal.ItemUID = "OutType") And (pVal.BeforeAction = False) Then
                        Try
                            oForm.Freeze(True)
                            oDBDetail.Clear()
                            oMat.LoadFromDataSource()
                        Catch ex As Exception

                        Finally
                            ' Unfreezing in Finally keeps the form usable even if clearing fails.
                            oForm.Freeze(False)
                        End Try
                    ElseIf (pVal.ItemUID = "Mat") And (pVal.BeforeAction = False) Then

                        ' The matrix is flushed first so the data source holds the SetWay value
                        ' just chosen.
                        oMat.FlushToDataSource()
                        ' Repricing runs only when the selected value actually changed and SetWay
                        ' is not empty.
                        If (pVal.ColUID = "SetWay" AndAlso Trim(oDBDetail.GetValue("U_SetWay", pVal.Row - 1)) <> "") And pVal.ItemChanged = True Then
                            '基于调价单带出单价
                            Try

                                oForm.Freeze(True)

                                Try
                                    ' The price comes from SJ_SetOutPrice, called with the
                                    ' supplier, item, OPCode, SetWay, AffiType and the row's
                                    ' Acreage, Weight, NOutQty and BaseTime; text values have
                                    ' single quotes doubled.
                                    Dim sSql As String = "EXEC SJ_SetOutPrice '" & Trim(oForm.Items.Item("CardCode").Specific.String).Replace("'", "''") & "','" & Trim(oDBDetail.GetValue("U_ItemCode", pVal.Row - 1)).Replace("'", "''") & "','" & Trim(oDBDetail.GetValue("U_OPCode", pVal.Row - 1)).Replace("'", "''") & "','" & _
                                    Trim(oDBDetail.GetValue("U_SetWay", pVal.Row - 1)).Replace("'", "''") & "','" & Trim(oDBDetail.GetValue("U_AffiType", pVal.Row - 1)).Replace("'", "''") & "'," & CDbl(oDBDetail.GetValue("U_Acreage", pVal.Row - 1)) & "," & CDbl(oDBDetail.GetValue("U_Weight", pVal.Row - 1)) & "," & CDbl(oDBDetail.GetValue("U_NOutQty", pVal.Row - 1)) & "," & CDbl(oDBDetail.GetValue("U_BaseTime", pVal.Row - 1)) & ""

                                    Dim DR() As DataRow = Get_DataRow(sSql, Connection, "")
                                    ' The returned price is used only when the first column is
                                    ' non-empty and the second is non-zero; otherwise the row's
                                    ' price is set to 0.
                                    If DR.Length > 0 AndAlso Trim(DR(0).Item(0)) <> "" AndAlso CDbl(DR(0).Item(1)) <> 0 Then
                                        oDBDetail.SetValue("U_PriceBefDi", pVal.Row - 1, CDbl(DR(0).Item(1)))
                                    Else
                                        oDBDetail.SetValue("U_PriceBefDi", pVal.Row - 1, 0)
                                    End If
                                Catch ex As Exception
                                    '没获取到值，也需要更新出默认值0，不更新会带入上一行的数据
                                End Try


                                ' The matrix is reloaded from the data source so the new price is
                                ' visible in the cell that the LineTotal calculation reads next.
                                oMat.LoadFromDataSource()

                                ' SetCellWithoutValidation writes the total without raising
                                ' VALIDATE for LineTotal again. Here the total uses GoodQty, as
                                ' the VALIDATE branches and the posted lines do.
                                oMat.SetCellWithoutValidation(pVal.Row, "LineTotal", CDbl(oMat.Columns.Item("GoodQty").Cells.Item(pVal.Row).Specific.string) * CDbl(oMat.Columns.Item("PriceBefDi").Cells.Item(pVal.Row).Specific.string))

                                ' DocTotal is the sum of LineTotal over all visible rows; rows of
                                ' 10 and 20.5 give 30.5.
                                Dim dDocTotal As Double = 0
                                Dim oMatRowCount As Integer = oMat.VisualRowCount
                                For i As Integer = 1 To oMatRowCount
                                    dDocTotal = dDocTotal + CDbl(oMat.Columns.Item("LineTotal").Cells.Item(i).Specific.string)
                                Next
                                oForm.Items.Item("DocTotal").Specific.string = dDocTotal

                            Catch ex As Exception

                            Finally
                                oForm.Freeze(False)
                            End Try
                        End If

                    End If
                ' VALIDATE keeps the row account, LineTotal and DocTotal consistent after cell
                ' edits.
                Case SAPbouiCOM.BoEventTypes.et_VALIDATE
                    Dim oMat As SAPbouiCOM.Matrix
                    Dim oDBDetail As SAPbouiCOM.DBDataSource
                    oMat = oForm.Items.Item("Mat").Specific
                    ' The flush runs for every VALIDATE event, even outside the matrix, so data
                    ' source reads below see the edited cell.
                    oMat.FlushToDataSource()
                    If pVal.ItemUID = "Mat" Then

                        oDBDetail = oForm.DataSources.DBDataSources.Item("@SJ_MMSOUPY1")
                        If pVal.BeforeAction = False Then
                            ' The account is read from @SJ_MMSFEET by fee type name, and the first
                            ' column (U_AccCrd) goes into CtlAccount; with no matching row the
                            ' cell keeps its old value.
                            If pVal.ColUID = "CostType" AndAlso pVal.ItemChanged Then
                                Dim sSql As String = "SELECT TOP 1   ISNULL(U_AccCrd,'') 借方总账科目,ISNULL(U_ACCDBT,'') 贷方总账科目 FROM [@SJ_MMSFEET] WHERE Name = '" & Trim(oMat.Columns.Item("CostType").Cells.Item(pVal.Row).Specific.string).Replace("'", "''") & "'"
                                Dim DR() As DataRow = Get_DataRow(sSql, Connection, "")
                                If DR.Length > 0 Then
                                    oMat.Columns.Item("CtlAccount").Cells.Item(pVal.Row).Specific.string = DR(0).Item(0)
                                End If

                            ElseIf pVal.ColUID = "PriceBefDi" AndAlso pVal.ItemChanged Then
                                ' After a price change the row total is GoodQty × PriceBefDi, e.g.
                                ' 4 × 2.5 = 10, and DocTotal is summed again.
                                oMat.SetCellWithoutValidation(pVal.Row, "LineTotal", CDbl(oMat.Columns.Item("GoodQty").Cells.Item(pVal.Row).Specific.string) * CDbl(oMat.Columns.Item("PriceBefDi").Cells.Item(pVal.Row).Specific.string))

                                Dim dDocTotal As Double = 0
                                Dim oMatRowCount As Integer = oMat.VisualRowCount
                                For i As Integer = 1 To oMatRowCount
                                    dDocTotal = dDocTotal + CDbl(oMat.Columns.Item("LineTotal").Cells.Item(i).Specific.string)
                                Next
                                oForm.Items.Item("DocTotal").Specific.string = dDocTotal

                            ElseIf pVal.ColUID = "NOutQty" AndAlso pVal.ItemChanged Then

                                ' Changing NOutQty recomputes LineTotal from GoodQty and the
                                ' current price and refreshes DocTotal.
                                oMat.SetCellWithoutValidation(pVal.Row, "LineTotal", CDbl(oMat.Columns.Item("GoodQty").Cells.Item(pVal.Row).Specific.string) * CDbl(oMat.Columns.Item("PriceBefDi").Cells.Item(pVal.Row).Specific.string))

                                Dim dDocTotal As Double = 0
                                Dim oMatRowCount As Integer = oMat.VisualRowCount
                                For i As Integer = 1 To oMatRowCount
                                    dDocTotal = dDocTotal + CDbl(oMat.Columns.Item("LineTotal").Cells.Item(i).Specific.string)
                                Next
                                oForm.Items.Item("DocTotal").Specific.string = dDocTotal

                            ElseIf (pVal.ColUID = "Acreage" OrElse pVal.ColUID = "Weight") AndAlso pVal.ItemChanged AndAlso Trim(oDBDetail.GetValue("U_SetWay", pVal.Row - 1)) <> "" Then
                                Try

                                    oForm.Freeze(True)

                                    Try
                                        Dim sSql As String = "EXEC SJ_SetOutPrice '" & Trim(oForm.Items.Item("CardCode").Specific.String).Replace("'", "''") & "','" & Trim(oDBDetail.GetValue("U_ItemCode", pVal.Row - 1)).Replace("'", "''") & "','" & Trim(oDBDetail.GetValue("U_OPCode", pVal.Row - 1)).Replace("'", "''") & "','" & _
                                        Trim(oDBDetail.GetValue("U_SetWay", pVal.Row - 1)).Replace("'", "''") & "','" & Trim(oDBDetail.GetValue("U_AffiType", pVal.Row - 1)).Replace("'", "''") & "'," & CDbl(oDBDetail.GetValue("U_Acreage", pVal.Row - 1)) & "," & CDbl(oDBDetail.GetValue("U_Weight", pVal.Row - 1)) & "," & CDbl(oDBDetail.GetValue("U_NOutQty", pVal.Row - 1)) & "," & CDbl(oDBDetail.GetValue("U_BaseTime", pVal.Row - 1)) & ""
                                        Dim DR() As DataRow = Get_DataRow(sSql, Connection, "")
                                        If DR.Length > 0 AndAlso Trim(DR(0).Item(0)) <> "" AndAlso CDbl(DR(0).Item(1)) <> 0 Then
                                            oDBDetail.SetValue("U_PriceBefDi", pVal.Row - 1, CDbl(DR(0).Item(1)))
                                        Else
                                            ' Setting 0 when no price is found keeps the row from
                                            ' keeping a price that no longer applies.
                                            oDBDetail.SetValue("U_PriceBefDi", pVal.Row - 1, 0)
                                        End If

                                    Catch ex As Exception
                                        '没获取到值，也需要更新出默认值0，不更新会带入上一行的数据
                                    End Try

                                    oMat.LoadFromDataSource()

                                    oMat.SetCellWithoutValidation(pVal.Row, "LineTotal", CDbl(oMat.Columns.Item("GoodQty").Cells.Item(pVal.Row).Specific.string) * CDbl(oMat.Columns.Item("PriceBefDi").Cells.Item(pVal.Row).Specific.string))

                                    Dim dDocTotal As Double = 0
                                    Dim oMatRowCount As Integer = oMat.VisualRowCount
                                    For i As Integer = 1 To oMatRowCount
                                        dDocTotal = dDocTotal + CDbl(oMat.Columns.Item("LineTotal").Cells.Item(i).Specific.string)
                                    Next
                                    oForm.Items.Item("DocTotal").Specific.string = dDocTotal

                                Catch ex As Exception

                                Finally
                                    oForm.Freeze(False)
                                End Try
                            End If
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE

                    '该事件为窗体关闭事件，需要判断是否隐藏窗体或关闭
                    If spValItemUID <> "2" And pVal.BeforeAction Then
                        BubbleEvent = False


                        Try
                            ' The form is made visible so the question is shown over this form.
                            oForm.Visible = True
                            If SboApplication.MessageBox("是否关闭当前窗体?", , "是", "取消") = 1 Then
                                oForm.Visible = False
                                ' The click on "2" goes through the CLICK branch, which records
                                ' "2", so the close it leads to is not asked again.
                                oForm.Items.Item("2").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                spValItemUID = ""
                            End If

                        Catch ex As Exception
                        End Try
                    End If

                Case SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK

                    ' Row 0 is the column title, so only a double-click on a data cell of CostType
                    ' offers the copy.
                    If pVal.ItemUID = "Mat" AndAlso Not pVal.BeforeAction AndAlso pVal.ColUID = "CostType" AndAlso pVal.Row > 0 Then
                        If SboApplication.MessageBox("是否自动将当前费用类型更新到其他行？", , "是", "否", "取消") = 1 Then
                            '【将此单元格的值更新其他行】
                            Dim oMat As SAPbouiCOM.Matrix
                            oMat = oForm.Items.Item("Mat").Specific
                            ' The clicked cell's text is copied to every visible row that has an
                            ' ItemCode; rows without an item keep their value.
                            Dim sValue As String = oMat.Columns.Item(pVal.ColUID).Cells.Item(pVal.Row).Specific.string
                            For i As Integer = 1 To oMat.VisualRowCount
                                If Trim(oMat.Columns.Item("ItemCode").Cells.Item(i).Specific.string) <> "" Then
                                    oMat.Columns.Item(pVal.ColUID).Cells.Item(i).Specific.string = sValue
                                End If
                            Next
                        End If
                    End If
            End Select
        Catch ex As Exception
            ' Shows the whole exception text; BubbleEvent is left as it was set before the
            ' failure.
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' 覆盖菜单事件
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        ' Menu events carry no form ID, so the active form is used.
        oForm = SboApplication.Forms.ActiveForm
        ' 1282 is the standard Add menu: after it, Add is disabled, Find is enabled and the
        ' default values are filled in again.
        If pVal.MenuUID = "1282" And pVal.BeforeAction = False Then
            '创建新的对象，锁定工具栏
            Try
                oForm.Freeze(True)
                oForm.EnableMenu("1282", False)
                oForm.EnableMenu("1281", True)
                Call Set_FormData(oForm)
            Catch ex As Exception
            Finally
                oForm.Freeze(False)
            End Try


        ElseIf pVal.MenuUID = "1281" Then
            ' Entering Find mode (1281) enables Add and disables Find.
            Try
                oForm.Freeze(True)
                oForm.EnableMenu("1282", True)
                oForm.EnableMenu("1281", False)
            Catch ex As Exception
            Finally
                oForm.Freeze(False)
            End Try


        ElseIf pVal.MenuUID = "1290" Or pVal.MenuUID = "1288" Or pVal.MenuUID = "1289" Or pVal.MenuUID = "1291" Then
            '跳转至前后数据行，解锁工具栏
            Try
                ' The record navigation menus (1288–1291) enable both Add and Find again.
                oForm.Freeze(True)
                oForm.EnableMenu("1282", True)
                oForm.EnableMenu("1281", True)
            Catch ex As Exception
            Finally
                oForm.Freeze(False)
            End Try

        End If

    End Sub


    Public Sub LayoutKeyInfo(ByRef BOInfo As SAPbouiCOM.LayoutKeyInfo, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        oForm = SboApplication.Forms.ActiveForm
        ' The print layout key is the document's DocEntry, read from the active form.
        BOInfo.LayoutKey = oForm.Items.Item("DocEntry").Specific.string
    End Sub

    Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, docFormXml As String, bModule As Boolean)
        ' The form is built only in the before-action stage, from the layout resource named by
        ' docFormXml.
        If (pVal.BeforeAction = True) Then
            Dim oForm As SAPbouiCOM.Form
            oForm = PublicClass.PublicFun.FormCreate_AddFields(SboApplication, Assembly.GetExecutingAssembly.GetManifestResourceStream(docFormXml), FormCount, Connection, "", sTitleKeyName)
            ' Superusers keep the form's default modes; other users get all modes only with right
            ' "F" from Get_FormRight.
            If Not PublicClass.PublicFun.Check_IsSuperUser(SboApplication.Company.UserName, Connection) Then
                If PublicClass.PublicFun.Get_FormRight("MPS_REPY", SboApplication.Company.UserName, Connection) = "F" Then
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_All
                Else
                    ' Without full rights the form opens in OK mode with afm_View support, and the
                    ' mode flags are then raised by 4.
                    oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_View
                    oForm.SupportedModes += 4
                End If
            End If
            ' Defaults are filled before the form is shown.
            Call Set_FormData(oForm)
            oForm.Visible = True
        End If
    End Sub
    ''' <summary>
    ''' 设置窗体带出数据
    ''' </summary>
    Private Sub Set_FormData(oForm As SAPbouiCOM.Form)
        ' Fills the header defaults for a new document: today's date from Get_NowDate, the current
        ' user, and tax code "J0".
        Dim sNowDate As String
        Dim UserName As String
        sNowDate = Get_NowDate(Connection)
        UserName = SboApplication.Company.UserName
        oForm.Freeze(True)
        ' Set_ItemValue_DBS writes the value into the named @SJ_MMSOUPY field and is also given
        ' the item WL_XL.
        Set_ItemValue_DBS("U_DocDate", oForm, sNowDate, "@SJ_MMSOUPY", "WL_XL")
        Set_ItemValue_DBS("U_DocUser", oForm, UserName, "@SJ_MMSOUPY", "WL_XL")
        ' The default tax code is written into the edit field; the add check requires it to be
        ' non-empty.
        oForm.Items.Item("TaxCode").Specific.string = "J0"
        oForm.Freeze(False)
    End Sub


End Class
End Namespace
