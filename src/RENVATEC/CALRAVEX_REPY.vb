' Handles the events of a settlement form whose header is stored in @SJ_MMSOUDP and whose lines
' are stored in @SJ_MMSOUDP1, and turns a saved form into a service-type purchase goods receipt
' through the SAPbobsCOM company object. ItemEvent does most of the work. It fills fields from
' choose-from-list picks, reprices lines and re-sums DocTotal, and validates before a save. On the
' Create button it adds the receipt and then flags the source lines and header inside the same
' transaction. MenuEvent and MenuEvent_FormCreate set menus, modes and rights, and they share
' Set_FormData for the default dates, user and tax code. The instance fields carry state between
' separate event calls, chiefly the last clicked item that the close confirmation depends on.
Imports System.Xml
Imports System.Reflection

Namespace RENVATEC
''' <summary>
''' Receives this form type's item and menu events through the BaseForm overrides. The fields below
''' keep state from one event call to the next.
''' </summary>
Public Class CALRAVEX_REPY
    Inherits BaseForm

    Public Shared sProCode As String
    Private OnlyStr As String = ""
    ''' <summary>
    ''' UID of the most recently clicked item, written by every et_CLICK in both phases. The
    ''' et_FORM_CLOSE branch skips its confirmation only when this is "2", which lets the scripted
    ''' click on "2" close the form without a second prompt.
    ''' </summary>
    Private spValItemUID As String = ""
    ''' <summary>
    ''' Dispatches on pVal.EventType, and BeforeAction picks the pre- or post-phase inside each
    ''' branch. Setting BubbleEvent to False in a pre-phase stops the platform's own handling, such
    ''' as the save behind item "1". Exceptions not caught inside a branch reach the final Catch and
    ''' are shown on the status bar instead of being rethrown.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim sSQL As String = ""
        Dim oForm As SAPbouiCOM.Form = GlobalObject.SboApplication.Forms.Item(FormUID)

        '判断是否已经打开其他窗体
        If GlobalObject.Form_ModuleHas.ContainsKey(pVal.FormUID) Then
            ' An entry here means CopyFrom opened a child list form for this one, so the event is
            ' cancelled and the child is brought to the front. There is no Exit Sub, so the Select
            ' Case below still runs.
            BubbleEvent = False
            GlobalObject.SboApplication.Forms.Item(GlobalObject.Form_ModuleHas.Item(pVal.FormUID).ToString).Select()
        End If

        Try
            Select Case pVal.EventType
                ' Only the post-phase acts, once the user's pick is available. Each field write
                ' has its own empty Catch, so a column or data field that fails does not stop the
                ' remaining ones from being filled.
                Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                    Dim oMatrix As SAPbouiCOM.Matrix = CType(oForm.Items.Item("Mat").Specific, SAPbouiCOM.Matrix)
                    If pVal.BeforeAction = False Then
                        ' A pick in the DetePro column copies the chosen record's code, name,
                        ' type, tool, pass limits and level into the same row. It then stamps
                        ' DeteDate with the date from Get_NowDate.
                        If pVal.ItemUID = "Mat" And pVal.ColUID = "DetePro" Then
                            Try
                                oMatrix.Columns.Item("DetePro").Cells.Item(pVal.Row).Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Code", 0)
                            Catch ex As Exception
                            End Try

                            Try
                                oMatrix.Columns.Item("DeteDesc").Cells.Item(pVal.Row).Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Name", 0)
                            Catch ex As Exception
                            End Try

                            Try
                                ' DeteType is a combo box, so it is set by selecting the matching
                                ' valid value rather than by writing a string. psk_ByValue matches
                                ' on the value, not on the description.
                                oMatrix.Columns.Item("DeteType").Cells.Item(pVal.Row).Specific.Select(PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_DeteType", 0), SAPbouiCOM.BoSearchKey.psk_ByValue)
                            Catch ex As Exception
                            End Try

                            Try
                                oMatrix.Columns.Item("DeteTool").Cells.Item(pVal.Row).Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_DeteTool", 0)
                            Catch ex As Exception
                            End Try

                            Try
                                oMatrix.Columns.Item("PassCaps").Cells.Item(pVal.Row).Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_PassCaps", 0)
                            Catch ex As Exception
                            End Try

                            Try
                                oMatrix.Columns.Item("PassLow").Cells.Item(pVal.Row).Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_PassLow", 0)
                            Catch ex As Exception
                            End Try

                            Try
                                oMatrix.Columns.Item("DeteLevl").Cells.Item(pVal.Row).Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_DeteLevl", 0)
                            Catch ex As Exception
                            End Try

                            Try
                                oMatrix.Columns.Item("DeteDate").Cells.Item(pVal.Row).Specific.string = PublicClass.PublicFun.Get_NowDate(GlobalObject.Connection)
                            Catch ex As Exception
                            End Try
                        ElseIf pVal.ItemUID = "CardCode" Then
                            Try
                                oForm.Items.Item("CardCode").Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CardCode", 0)
                            Catch ex As Exception
                            End Try

                            Try
                                oForm.Items.Item("CardName").Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CardName", 0)
                            Catch ex As Exception
                            End Try

                            ' The tax code and its name are overwritten only when the chosen
                            ' partner has a non-empty ECVatGroup; otherwise the current TaxCode
                            ' stays.
                            If Trim(PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "ECVatGroup", 0)) <> "" Then
                                Try
                                    oForm.Items.Item("TaxCode").Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "ECVatGroup", 0)
                                Catch ex As Exception
                                End Try

                                Try
                                    ' Looks up the OVTG row with Category 'I' for the partner's
                                    ' group code, with single quotes doubled for the SQL literal.
                                    ' If no row matches, TaxName keeps its old text.
                                    Dim sSql_Tax As String = "select isnull(Name,'') Name from OVTG where Category = 'I' and Code = '" & Replace(Trim(PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "ECVatGroup", 0)), "'", "''") & "'"
                                    Dim oDataRow As DataRow() = PublicClass.PublicFun.Get_DataRow(sSql_Tax, GlobalObject.Connection, "")
                                    If oDataRow.Length > 0 Then
                                        Try
                                            oForm.Items.Item("TaxName").Specific.string = Trim(oDataRow(0).Item(0))
                                        Catch ex As Exception
                                        End Try
                                    End If
                                Catch ex As Exception
                                End Try
                            End If
                        ElseIf pVal.ItemUID = "TaxCode" Then
                            If pVal.BeforeAction = False Then
                                Try
                                    oForm.Items.Item("TaxCode").Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Code", 0)
                                Catch ex As Exception
                                End Try

                                Try
                                    oForm.Items.Item("TaxName").Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Name", 0)
                                Catch ex As Exception
                                End Try
                            End If
                        End If
                    End If

                Case SAPbouiCOM.BoEventTypes.et_FORM_RESIZE
                    oForm = GlobalObject.SboApplication.Forms.Item(FormUID)
                    ' Runs only after the platform has resized the form and while it is visible,
                    ' so the matrix position and size read below are the new ones.
                    If pVal.BeforeAction = False And oForm.Visible = True Then
                        ' Stretches the RECT frame so its right edge sits 5 pixels past the matrix
                        ' and its bottom 10 pixels below it. Example: RECT.Left 5, Mat.Left 10 and
                        ' Mat.Width 500 give a width of 10 - 5 + 500 + 5 = 510, so the frame ends
                        ' at 515 while the matrix ends at 510.
                        oForm.Items.Item("RECT").Width = oForm.Items.Item("Mat").Left - oForm.Items.Item("RECT").Left + oForm.Items.Item("Mat").Width + 5
                        oForm.Items.Item("RECT").Height = oForm.Items.Item("Mat").Top - oForm.Items.Item("RECT").Top + oForm.Items.Item("Mat").Height + 10
                    End If

                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    ' Stored for every item in both phases, so the value is always the latest
                    ' click when the close branch reads it.
                    spValItemUID = pVal.ItemUID

                    ' Opens the list form for picking source lines, only in add mode and only with
                    ' a partner chosen. The two dictionaries link the forms both ways: parent to
                    ' child, which the check at the top of ItemEvent uses to block this form, and
                    ' child to parent.
                    If pVal.ItemUID = "CopyFrom" And pVal.BeforeAction = False Then
                        '基于采购订单创建
                        If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                            GlobalObject.SboApplication.SetStatusBarMessage("请在添加模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            Exit Sub
                        End If


                        If Trim(oForm.Items.Item("CardCode").Specific.String) = "" Then
                            GlobalObject.SboApplication.SetStatusBarMessage("请选择客户编码！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        End If

                        Dim sCardCode As String = Trim(oForm.Items.Item("CardCode").Specific.string)

                        ' The list form is built from an embedded XML resource, and its CardCode
                        ' user data source is seeded with this header's partner code.
                        Dim oListForm As SAPbouiCOM.Form = PublicClass.PublicFun.FormCreate(GlobalObject.SboApplication, Assembly.GetExecutingAssembly.GetManifestResourceStream("RENVATEC.外协结算单_清单.xml"), GlobalObject.FormCount, "")
                        ' From here on, oForm refers to the new list form, not to this one.
                        oForm = oListForm
                        GlobalObject.Form_ModuleHas.Add(pVal.FormUID, oForm.UniqueID)
                        GlobalObject.Module_FormModuleHas.Add(oForm.UniqueID, pVal.FormUID)
                        oForm.DataSources.UserDataSources.Item("CardCode").Value = sCardCode
                    ElseIf pVal.ItemUID = "Create" And pVal.BeforeAction = False Then
                        ' Runs after the Create click. It checks mode, status and header fields,
                        ' asks for confirmation and validates every line. It then adds the goods
                        ' receipt, updates the source tables and reloads the form. Each rejection
                        ' shows a status message and leaves before anything is written.
                        Dim sCreateNum As String = ""
                        ' Becomes a quoted, comma-separated IN list of distinct OWORNO values,
                        ' closed with '0' after the loop. For example, rows A1, A1 and B2 give
                        ' ('A1','B2','0').
                        Dim sPurchaseNum As String = "("
                        Dim oCardCodeHash As New Hashtable
                        Dim oPurchaseNumHash As New Hashtable

                        Dim oMatrix As SAPbouiCOM.Matrix = CType(oForm.Items.Item("Mat").Specific, SAPbouiCOM.Matrix)
                        Dim oMainDBSource As SAPbouiCOM.DBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_MMSOUDP")
                        Dim oChildDBSource As SAPbouiCOM.DBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_MMSOUDP1")

                        ' The form must be in OK mode, that is saved and unchanged, so the data
                        ' source values read below match the stored document.
                        If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                            GlobalObject.SboApplication.SetStatusBarMessage("在确定模式下操作！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        End If

                        ' U_Status 'Y' is set by the SQL batch below once no line is left without
                        ' U_IsCreate = 'Y', so a fully processed document cannot be sent again.
                        ' 'C' stops a cancelled one.
                        If Trim(oMainDBSource.GetValue("U_Status", 0)) = "Y" Then
                            GlobalObject.SboApplication.SetStatusBarMessage("当前单据已创建【采购收货单】，操作终止！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        End If

                        If Trim(oMainDBSource.GetValue("U_Status", 0)) = "C" Then
                            GlobalObject.SboApplication.SetStatusBarMessage("当前单据已经取消，不允许执行此操作！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        End If


                        If Trim(oMainDBSource.GetValue("U_CardCode", 0)) = "" Then
                            GlobalObject.SboApplication.SetStatusBarMessage("供应商代码缺失！", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            BubbleEvent = False
                            Exit Sub
                        End If

                        If Trim(oMainDBSource.GetValue("U_DueDate", 0)) = "" Then
                            GlobalObject.SboApplication.SetStatusBarMessage("过账日期不能为空！", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            BubbleEvent = False
                            Exit Sub
                        End If

                        If Trim(oMainDBSource.GetValue("U_TaxDate", 0)) = "" Then
                            GlobalObject.SboApplication.SetStatusBarMessage("到期日不能为空！", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            BubbleEvent = False
                            Exit Sub
                        End If

                        ' A True result is taken as confirmation; any other answer cancels.
                        If PublicClass.PublicFun.Set_MsgBox(GlobalObject.SboApplication, GlobalObject.SBOLanguage, "是否确认当前单据内容，并创建采购收货?", "Whether to close selected order?", "是", "否", "Yes", "No") = True Then
                        Else : BubbleEvent = False : Exit Sub
                        End If

                        ' The check loop covers all rows before anything is written. The cell
                        ' strings are multiplied through late binding and converted to numbers, so
                        ' a row with quantity 3 and price 0 gives 0 and stops the whole operation,
                        ' naming that row's OWORNO. A cell that cannot be converted throws and
                        ' lands in this Try's empty Catch.
                        Try
                            '采购订单必须有单头！+++
                            '以下循环的判断作用仅仅是不允许金额总计为 0，且需要选中费用类型！+++
                            '--------------------------------------------------
                            For i As Integer = 1 To oMatrix.RowCount
                                '金额总计小于等于0 则不允许生成采购订单
                                '注意判断类型！！！
                                If oMatrix.Columns.Item("GoodQty").Cells.Item(i).Specific.string * oMatrix.Columns.Item("PriceBefDi").Cells.Item(i).Specific.string > 0 Then
                                    If Trim(oForm.Items.Item("CardCode").Specific.string) <> "" Then
                                        If oCardCodeHash.ContainsKey(Trim(oForm.Items.Item("CardCode").Specific.string)) = False Then
                                            oCardCodeHash.Add(Trim(oForm.Items.Item("CardCode").Specific.string), Trim(oForm.Items.Item("CardCode").Specific.string))
                                        End If
                                    End If

                                    '采购订单！
                                    If Trim(oMatrix.Columns.Item("OWORNO").Cells.Item(i).Specific.string) <> "" Then
                                        If oPurchaseNumHash.ContainsKey(oMatrix.Columns.Item("OWORNO").Cells.Item(i).Specific.string) = False Then
                                            oPurchaseNumHash.Add(oMatrix.Columns.Item("OWORNO").Cells.Item(i).Specific.string, oMatrix.Columns.Item("OWORNO").Cells.Item(i).Specific.string)
                                            sPurchaseNum += "'" & Trim(oMatrix.Columns.Item("OWORNO").Cells.Item(i).Specific.string) & "',"
                                        End If
                                    End If
                                Else
                                    '金额总计小于等于0 则不允许生成采购订单
                                    GlobalObject.SboApplication.SetStatusBarMessage("订单单号【" & oMatrix.Columns.Item("OWORNO").Cells.Item(i).Specific.string & "】行总计不能为0！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                    BubbleEvent = False
                                    Exit Sub
                                End If

                                ' A row without CtlAccount is rejected and its CostType cell is
                                ' clicked, because CtlAccount is filled from the cost type by the
                                ' validate branch.
                                If Trim(oMatrix.Columns.Item("CtlAccount").Cells.Item(i).Specific.string) = "" Then
                                    GlobalObject.SboApplication.SetStatusBarMessage("请选择对应的费用类型，系统会自动获取对应科目!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                    oMatrix.Columns.Item("CostType").Cells.Item(i).Click(SAPbouiCOM.BoCellClickType.ct_Regular, 0)
                                    BubbleEvent = False
                                    Exit Sub
                                End If
                            Next
                            sPurchaseNum += "'0')"
                            '--------------------------------------------------
                            PublicClass.PublicFun.SetCompany(True, GlobalObject.SboApplication, GlobalObject.SboCompany)

                            ' oCardCodeHash only ever holds the header supplier, so this loop runs
                            ' once and produces one goods-receipt document. Each pass has its own
                            ' transaction covering both the document Add and the SQL that marks
                            ' the lines, so the two commit or roll back together.
                            For Each item As DictionaryEntry In oCardCodeHash
                                Try
                                    GlobalObject.SboCompany.StartTransaction()
                                    Dim oRset As SAPbobsCOM.Recordset = GlobalObject.SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                                    Dim oRset_Num As SAPbobsCOM.Recordset = GlobalObject.SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

                                    ' A service-type document: each line carries a description,
                                    ' account, total and tax group instead of an item code. The
                                    ' real item data goes into the U_S* user fields.
                                    Dim PurchaseDeliveryObject As SAPbobsCOM.Documents = GlobalObject.SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oPurchaseDeliveryNotes) '采购收货单
                                    PurchaseDeliveryObject.CardCode = Trim(item.Value)
                                    PurchaseDeliveryObject.DocDate = oForm.Items.Item("TaxDate").Specific.string
                                    PurchaseDeliveryObject.DocDueDate = oForm.Items.Item("DueDate").Specific.string
                                    ' TaxDate is the moment of creation on the client clock, while
                                    ' DocDate and DocDueDate come from the header's TaxDate and
                                    ' DueDate fields.
                                    PurchaseDeliveryObject.TaxDate = Now
                                    PurchaseDeliveryObject.DocType = SAPbobsCOM.BoDocumentTypes.dDocument_Service
                                    PurchaseDeliveryObject.Comments = "基于 外协结算单 " & Trim(oForm.Items.Item("DocNum").Specific.string) & "."


                                    '储存行ID
                                    Dim sLineID As String = "(''"
                                    Dim bCheck As Boolean = False

                                    For i As Integer = 1 To oMatrix.RowCount
                                        If Trim(oMatrix.Columns.Item("LineTotal").Cells.Item(i).Specific.string) > 0 Then
                                            If Trim(oChildDBSource.GetValue("U_IsCreate", i - 1)) <> "Y" Then
                                                If item.Value = Trim(oForm.Items.Item("CardCode").Specific.string) Then
                                                    GlobalObject.SboApplication.SetStatusBarMessage("正在创建第 " & i & " 行", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                                    ' The row's LineId, with quotes doubled, joins the
                                                    ' IN list used to flag it afterwards. Below, the
                                                    ' description is ItemName followed by CostType, cut
                                                    ' to 100 characters. The line total is OUFBQty times
                                                    ' PriceBefDi, not the GoodQty product checked in the
                                                    ' first loop.
                                                    sLineID += ",'" & Replace(Trim(oMatrix.Columns.Item("LineId").Cells.Item(i).Specific.string), "'", "''") & "'"

                                                    'ItemDescription会随着ItemCode的写入，而改变值，但是可以更改！！！
                                                    'CostType是不可更改的一个属性！
                                                    PurchaseDeliveryObject.Lines.ItemDescription = Left(Trim(oMatrix.Columns.Item("ItemName").Cells.Item(i).Specific.string) & Trim(oMatrix.Columns.Item("CostType").Cells.Item(i).Specific.string), 100)
                                                    '20160718暂时技术需求修改修改行总计的逻辑
                                                    PurchaseDeliveryObject.Lines.LineTotal = oMatrix.Columns.Item("OUFBQty").Cells.Item(i).Specific.string * oMatrix.Columns.Item("PriceBefDi").Cells.Item(i).Specific.string
                                                    '增加科目-20161102
                                                    PurchaseDeliveryObject.Lines.AccountCode = Trim(oMatrix.Columns.Item("CtlAccount").Cells.Item(i).Specific.string)
                                                    PurchaseDeliveryObject.Lines.VatGroup = Trim(oForm.Items.Item("TaxCode").Specific.string) '加上税码2016-11-04
                                                    ' U_SQty and U_SPrice keep GoodQty and PriceBefDi,
                                                    ' the quantity and price that passed the validation
                                                    ' loop.
                                                    PurchaseDeliveryObject.Lines.UserFields.Fields.Item("U_SItemCode").Value = Trim(oMatrix.Columns.Item("ItemCode").Cells.Item(i).Specific.string)
                                                    PurchaseDeliveryObject.Lines.UserFields.Fields.Item("U_SItemName").Value = Trim(oMatrix.Columns.Item("ItemName").Cells.Item(i).Specific.string)
                                                    PurchaseDeliveryObject.Lines.UserFields.Fields.Item("U_SQty").Value = oMatrix.Columns.Item("GoodQty").Cells.Item(i).Specific.string
                                                    PurchaseDeliveryObject.Lines.UserFields.Fields.Item("U_SPrice").Value = oMatrix.Columns.Item("PriceBefDi").Cells.Item(i).Specific.string
                                                    PurchaseDeliveryObject.Lines.UserFields.Fields.Item("U_CostType").Value = Trim(oMatrix.Columns.Item("CostType").Cells.Item(i).Specific.string)
                                                    PurchaseDeliveryObject.Lines.UserFields.Fields.Item("U_OWORNO").Value = Trim(oMatrix.Columns.Item("OWORNO").Cells.Item(i).Specific.string)

                                                    '添加基于数据！
                                                    PurchaseDeliveryObject.Lines.UserFields.Fields.Item("U_BaseType").Value = "SJ_OUDP"
                                                    ' U_BaseType, U_BaseEntry, U_BaseNum and U_BaseLine
                                                    ' link each receipt line back to this document and
                                                    ' its LineId.
                                                    PurchaseDeliveryObject.Lines.UserFields.Fields.Item("U_BaseEntry").Value = Trim(oForm.Items.Item("DocEntry").Specific.string)
                                                    PurchaseDeliveryObject.Lines.UserFields.Fields.Item("U_BaseNum").Value = Trim(oForm.Items.Item("DocNum").Specific.string)
                                                    PurchaseDeliveryObject.Lines.UserFields.Fields.Item("U_BaseLine").Value = Trim(oMatrix.Columns.Item("LineId").Cells.Item(i).Specific.string)

                                                    ' Lines.Add appends a new line and makes it the
                                                    ' current one, so the next qualifying row fills that
                                                    ' line.
                                                    PurchaseDeliveryObject.Lines.Add()

                                                    '第一个循环的 check 虽然通过了，但是第二个循环可能没有通过，这种情况需要判断
                                                    bCheck = True
                                                End If
                                            End If
                                        End If
                                    Next
                                    sLineID += ")"

                                    ' Add returns 0 on success. Any other code is reported with
                                    ' the text from GetLastError, and the transaction is rolled
                                    ' back. Exit Sub still runs the outer Finally, so the form is
                                    ' unfrozen, but the disconnect and the reload below are
                                    ' skipped.
                                    If PurchaseDeliveryObject.Add() <> 0 Then
                                        Dim ErrMsg As String = ""
                                        Dim nErr As System.Int32
                                        GlobalObject.SboCompany.GetLastError(nErr, ErrMsg)

                                        GlobalObject.SboApplication.SetStatusBarMessage("创建失败!  " & ErrMsg, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                        If GlobalObject.SboCompany.InTransaction Then GlobalObject.SboCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                                        Exit Sub
                                    Else
                                        Dim sOrignentry As String = ""
                                        Dim sSql_Num As String = ""

                                        ' GetNewObjectCode returns the new receipt's DocEntry, and
                                        ' OPDN is then read for its DocNum. If that read finds no
                                        ' row, both updates store the DocEntry instead.
                                        GlobalObject.SboCompany.GetNewObjectCode(sCreateNum)
                                        sSql_Num = "SELECT DocNum FROM OPDN WHERE DocEntry = '" & sCreateNum & "'"

                                        oRset_Num.DoQuery(sSql_Num)
                                        ' With exactly one partner in the hash, the header's
                                        ' U_PurFBDoc gets the receipt number. The line updates are
                                        ' appended to the same SQL string after this.
                                        If oCardCodeHash.Count = 1 And oRset_Num.RecordCount > 0 Then
                                            sSQL = " update [@SJ_MMSOUDP] set U_PurFBDoc = '" & Trim(oRset_Num.Fields.Item(0).Value) & "' where DocEntry = '" & Replace(Trim(oForm.Items.Item("DocEntry").Specific.string), "'", "''") & "' "
                                        ElseIf oCardCodeHash.Count = 1 And oRset_Num.RecordCount = 0 Then
                                            sSQL = " update [@SJ_MMSOUDP] set U_PurFBDoc = '" & Trim(sCreateNum) & "' where DocEntry = '" & Replace(Trim(oForm.Items.Item("DocEntry").Specific.string), "'", "''") & "' "
                                        End If
                                        '备注：如果单头的供应商代码有两个选择基于创建的话，更新这个基于创建的数字段会败了！！！

                                        If oRset_Num.RecordCount > 0 Then
                                            '2016-09-06
                                            sSQL += " update [@SJ_MMSOUDP1] set U_IsCreate = N'Y', U_PurFBDoc = '" & Trim(oRset_Num.Fields.Item(0).Value) & "' where DocEntry = '" & Replace(Trim(oForm.Items.Item("DocEntry").Specific.string), "'", "''") & "' and LineId in " & sLineID & vbLf & " DECLARE @IsPur AS BIT = 1  " & vbLf & " IF (SELECT COUNT(*) FROM [@SJ_MMSOUDP1] WHERE ISNULL(U_IsCreate,'N') <> 'Y' and DocEntry = '" & Replace(Trim(oForm.Items.Item("DocEntry").Specific.string), "'", "''") & "') = 0 " & vbLf & " SET @IsPur = 0 " & vbLf & " ELSE " & vbLf & " SET @IsPur = 1 " & vbLf & " IF @IsPur = 0 " & vbLf & " UPDATE [@SJ_MMSOUDP] SET U_Status = 'Y' WHERE DocEntry = '" & Replace(Trim(oForm.Items.Item("DocEntry").Specific.string), "'", "''") & "' "
                                        Else
                                            ' Reached only when OPDN returned no row for the new
                                            ' DocEntry.
                                            GlobalObject.SboApplication.SetStatusBarMessage("第二波查询完成 else！", SAPbouiCOM.BoMessageTime.bmt_Short, False)

                                            sSQL += " update [@SJ_MMSOUDP1] set U_IsCreate = N'Y', U_PurFBDoc = '" & Trim(sCreateNum) & "'  where DocEntry = '" & Replace(Trim(oForm.Items.Item("DocEntry").Specific.string), "'", "''") & "' and LineId in " & sLineID & vbLf & " DECLARE @IsPur AS BIT = 1  " & vbLf & " IF (SELECT COUNT(*) FROM [@SJ_MMSOUDP1] WHERE ISNULL(U_IsCreate,'N') <> 'Y' and DocEntry = '" & Replace(Trim(oForm.Items.Item("DocEntry").Specific.string), "'", "''") & "') = 0 " & vbLf & " SET @IsPur = 0 " & vbLf & " ELSE " & vbLf & " SET @IsPur = 1 " & vbLf & " IF @IsPur = 0 " & vbLf & " UPDATE [@SJ_MMSOUDP] SET U_Status = 'Y' WHERE DocEntry = '" & Replace(Trim(oForm.Items.Item("DocEntry").Specific.string), "'", "''") & "' "
                                        End If


                                        ' Runs the header update, the line update and the status
                                        ' check as one batch inside the transaction, so they
                                        ' commit together with the receipt. The batch flags the
                                        ' chosen LineIds with U_IsCreate = 'Y' and counts this
                                        ' DocEntry's lines still not 'Y', with NULL counted as
                                        ' 'N'. Only a count of 0 sets the header U_Status to 'Y'.
                                        ' Example: three lines, two flagged now and one earlier,
                                        ' gives 0.
                                        oRset.DoQuery(sSQL + sOrignentry)

                                        GlobalObject.SboCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit)

                                    End If
                                Catch ex As Exception
                                    ' Any exception in a pass, such as a cell that cannot be
                                    ' converted, rolls back that pass's receipt and updates
                                    ' together.
                                    GlobalObject.SboCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                                    GlobalObject.SboApplication.SetStatusBarMessage("创建失败!  " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                End Try
                            Next

                            ' The company is disconnected if connected, and the global reference
                            ' is cleared. Later code must obtain a company again before using
                            ' GlobalObject.SboCompany.
                            If GlobalObject.SboCompany.Connected Then GlobalObject.SboCompany.Disconnect()
                            GlobalObject.SboCompany = Nothing
                            GC.Collect()
                            GlobalObject.SboApplication.MessageBox("操作完毕!", 1, "Ok", "", "")

                            ' The document is reloaded by its DocNum so the screen shows the new
                            ' line flags and status.
                            Dim sDocNum As String = oForm.Items.Item("DocNum").Specific.string

                            oForm.Freeze(True)
                            oForm.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE
                            oForm.Items.Item("DocNum").Enabled = True
                            oForm.Items.Item("DocNum").Specific.string = sDocNum
                            ' WL_XL is clicked so that focus leaves DocNum before it is disabled
                            ' again. Clicking "1" in find mode then searches for that number.
                            oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            oForm.Items.Item("DocNum").Enabled = False
                            oForm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                        Catch ex As Exception
                        Finally
                            oForm.Freeze(False)
                        End Try

                    ElseIf pVal.ItemUID = "1" Then
                        '添加模式下
                        Dim sOrign As String = ""
                        Dim sSql_Save As String = ""
                        Dim oCardCodeHash As New Hashtable
                        Dim sPurchaseNum As String = ""

                        Dim oMainDBSource As SAPbouiCOM.DBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_MMSOUDP")
                        Dim oMatrix As SAPbouiCOM.Matrix = CType(oForm.Items.Item("Mat").Specific, SAPbouiCOM.Matrix)
                        ' Pre-save checks run only before the platform acts, so setting
                        ' BubbleEvent to False stops the add or update. In add mode the partner,
                        ' tax code and both dates must be filled, and an empty date field gets the
                        ' focus.
                        If pVal.BeforeAction = True Then
                            OnlyStr = ""
                            sPurchaseNum = "("
                            If oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                                If Trim(oForm.Items.Item("CardCode").Specific.String) = "" Then
                                    GlobalObject.SboApplication.SetStatusBarMessage("请选择供应商代码!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                    BubbleEvent = False
                                    Exit Sub
                                End If

                                If Trim(oForm.Items.Item("TaxCode").Specific.String) = "" Then
                                    GlobalObject.SboApplication.SetStatusBarMessage("税码不能为空!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                    BubbleEvent = False
                                    Exit Sub
                                End If

                                If Trim(oForm.Items.Item("TaxDate").Specific.String) = "" Then
                                    GlobalObject.SboApplication.SetStatusBarMessage("到日不能为空!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                    oForm.Items.Item("TaxDate").Specific.Active = True
                                    BubbleEvent = False
                                    Exit Sub
                                End If

                                If Trim(oForm.Items.Item("DueDate").Specific.String) = "" Then
                                    GlobalObject.SboApplication.SetStatusBarMessage("过账日期不能为空!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                    oForm.Items.Item("DueDate").Specific.Active = True
                                    BubbleEvent = False
                                    Exit Sub
                                End If


                                ' Called with U_OWORNO as the column to test, before the checks
                                ' below. Those checks then read the matrix as this call leaves it.
                                PublicClass.PublicFun.Menu_Del_MatErrRow("Mat", "@SJ_MMSOUDP1", oForm, "U_OWORNO", "", "", "")

                                '不允许添加空数据
                                If oMatrix.VisualRowCount = 1 Then
                                    If oMatrix.Columns.Item("OWORNO").Cells.Item(1).Specific.string = "" Then
                                        GlobalObject.SboApplication.SetStatusBarMessage("不允许添加空数据!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                        BubbleEvent = False
                                        Exit Sub
                                    End If
                                End If

                                ' Every visible row needs CtlAccount, the same rule the Create
                                ' button enforces later.
                                For i As Integer = 1 To oMatrix.VisualRowCount
                                    GlobalObject.SboApplication.SetStatusBarMessage("正在验证行数据规范，请稍后... [" & i.ToString & "/" & oMatrix.VisualRowCount.ToString & "]!", SAPbouiCOM.BoMessageTime.bmt_Short, False)

                                    If Trim(oMatrix.Columns.Item("CtlAccount").Cells.Item(i).Specific.string) = "" Then
                                        GlobalObject.SboApplication.SetStatusBarMessage("请选择对应的费用类型，系统会自动获取对应科目!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                        oMatrix.Columns.Item("CostType").Cells.Item(i).Click(SAPbouiCOM.BoCellClickType.ct_Regular, 0)
                                        BubbleEvent = False
                                        Exit Sub
                                    End If

                                Next
                            ElseIf oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE Then
                                '判断单据状态是否为Y如果是Y的话，则不允许更新单据--始终操作！
                                If Trim(oMainDBSource.GetValue("U_Status", 0)) = "Y" Then
                                    ' In update mode only U_Status 'Y' blocks the save. A document
                                    ' in status 'C' can still be updated here.
                                    GlobalObject.SboApplication.SetStatusBarMessage("当前单据已经收货完成，不允许修改数据！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                    BubbleEvent = False
                                    Exit Sub
                                End If

                            End If
                        End If


                    End If


                Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                    ' When the form is still in add mode after a successful add, the defaults are
                    ' written again for the next document.
                    If (pVal.ItemUID = "1" And pVal.BeforeAction = False And pVal.ActionSuccess = True) Then
                        If oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                            Set_FormData(oForm)
                        End If
                    End If

                Case SAPbouiCOM.BoEventTypes.et_COMBO_SELECT
                    Dim oChildDBSource As SAPbouiCOM.DBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_MMSOUDP1")
                    Dim oChildMatrix As SAPbouiCOM.Matrix = oForm.Items.Item("Mat").Specific
                    ' Changing OutType empties every line in the data source and reloads the
                    ' matrix, so lines entered under the old type are dropped.
                    If pVal.ItemUID = "OutType" And pVal.BeforeAction = False Then
                        '委外类型
                        Try
                            oForm.Freeze(True)
                            oChildDBSource.Clear()
                            oChildMatrix.LoadFromDataSource()
                        Catch ex As Exception
                        Finally
                            oForm.Freeze(False)
                        End Try
                    ElseIf pVal.ItemUID = "Mat" And pVal.BeforeAction = False Then
                        ' The matrix is flushed first, so the data source already holds the
                        ' selected SetWay and the other row values read below.
                        oChildMatrix.FlushToDataSource()

                        ' Repricing runs only when the SetWay combo really changed and now holds a
                        ' non-empty value.
                        If (pVal.ColUID = "SetWay" AndAlso Trim(oChildDBSource.GetValue("U_SetWay", pVal.Row - 1)) <> "") And pVal.ItemChanged = True Then
                            Try
                                oForm.Freeze(True)
                                ' SJ_SetOutPrice gets the partner, item, operation, SetWay and
                                ' AffiType as quoted strings, and Acreage, Weight, NOutQty and
                                ' BaseTime as bare numbers. CDbl throws on a value it cannot
                                ' convert, and the empty Catch of this Try then skips the
                                ' repricing.
                                Dim sSql_getprice As String = "EXEC SJ_SetOutPrice '" & Replace(Trim(oForm.Items.Item("CardCode").Specific.String), "'", "''") & "','" & Replace(Trim(oChildDBSource.GetValue("U_ItemCode", pVal.Row - 1)), "'", "''") & "','" & Replace(Trim(oChildDBSource.GetValue("U_OPCode", pVal.Row - 1)), "'", "''") & "','" & Replace(Trim(oChildDBSource.GetValue("U_SetWay", pVal.Row - 1)), "'", "''") & "','" & Replace(Trim(oChildDBSource.GetValue("U_AffiType", pVal.Row - 1)), "'", "''") & "'," & CDbl(oChildDBSource.GetValue("U_Acreage", pVal.Row - 1)) & "," & CDbl(oChildDBSource.GetValue("U_Weight", pVal.Row - 1)) & "," & CDbl(oChildDBSource.GetValue("U_NOutQty", pVal.Row - 1)) & "," & CDbl(oChildDBSource.GetValue("U_BaseTime", pVal.Row - 1)) & "" & ""
                                Dim oDataRow_getprice As DataRow() = PublicClass.PublicFun.Get_DataRow(sSql_getprice, GlobalObject.Connection, "")

                                Try
                                    ' The first result row is used. Column 0 must be non-empty and
                                    ' column 1 non-zero for column 1 to become the price;
                                    ' otherwise, including when no row comes back, the price is
                                    ' reset to 0.
                                    If oDataRow_getprice.Length > 0 AndAlso Trim(oDataRow_getprice(0).Item(0)) <> "" AndAlso CDbl(oDataRow_getprice(0).Item(1)) <> 0 Then
                                        oChildDBSource.SetValue("U_PriceBefDi", pVal.Row - 1, CDbl(oDataRow_getprice(0).Item(1)))
                                    Else
                                        oChildDBSource.SetValue("U_PriceBefDi", pVal.Row - 1, 0)
                                    End If
                                Catch ex As Exception

                                End Try

                                ' LoadFromDataSource shows the new price. LineTotal is then set to
                                ' NOutQty times that price without raising another validate event.
                                oChildMatrix.LoadFromDataSource()
                                oChildMatrix.SetCellWithoutValidation(pVal.Row, "LineTotal", oChildMatrix.Columns.Item("NOutQty").Cells.Item(pVal.Row).Specific.string * oChildMatrix.Columns.Item("PriceBefDi").Cells.Item(pVal.Row).Specific.string)

                                '汇总金额
                                Dim TotalPrice As Double = 0
                                ' DocTotal is the sum of every visible LineTotal; for example,
                                ' lines of 120.5 and 79.5 give 200.
                                For i As Integer = 1 To oChildMatrix.VisualRowCount
                                    TotalPrice += CDbl(oChildMatrix.Columns.Item("LineTotal").Cells.Item(i).Specific.string)
                                Next
                                oForm.Items.Item("DocTotal").Specific.String = TotalPrice
                            Catch ex As Exception

                            Finally
                                oForm.Freeze(False)
                            End Try
                        End If
                    End If


                Case SAPbouiCOM.BoEventTypes.et_VALIDATE
                    Dim oMatrix As SAPbouiCOM.Matrix = oForm.Items.Item("Mat").Specific
                    ' Flushed on every validate, in both phases and for any item, so the data
                    ' source reads below see the edited value.
                    oMatrix.FlushToDataSource()
                    If pVal.ItemUID = "Mat" Then
                        Dim oChildDBSource As SAPbouiCOM.DBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_MMSOUDP1")
                        If pVal.BeforeAction = False Then
                            '字段验证事件
                            If pVal.ColUID = "CostType" And pVal.ItemChanged = True Then
                                ' The first [@SJ_MMSFEET] row whose Name equals the chosen cost
                                ' type supplies its U_AccCrd column as CtlAccount. With no match,
                                ' CtlAccount keeps its value.
                                Dim sSql_GetAcc As String = "SELECT TOP 1  ISNULL(U_AccCrd,'') 借方总账科目,ISNULL(U_ACCDBT,'') 贷方总账科目 FROM [@SJ_MMSFEET] WHERE Name = '" & Replace(Trim(oMatrix.Columns.Item("CostType").Cells.Item(pVal.Row).Specific.string), "'", "''") & "'"
                                Dim oDataRow_GetAcc As DataRow() = PublicClass.PublicFun.Get_DataRow(sSql_GetAcc, GlobalObject.Connection, "")
                                If oDataRow_GetAcc.Length > 0 Then
                                    oMatrix.Columns.Item("CtlAccount").Cells.Item(pVal.Row).Specific.string = oDataRow_GetAcc(0).Item(0)
                                End If
                            ElseIf pVal.ColUID = "PriceBefDi" And pVal.ItemChanged = True Then
                                ' A price edit recomputes the row as OUFBQty times PriceBefDi, so
                                ' 10 and 2.5 give 25, and then re-sums DocTotal.
                                oMatrix.SetCellWithoutValidation(pVal.Row, "LineTotal", oMatrix.Columns.Item("OUFBQty").Cells.Item(pVal.Row).Specific.string * oMatrix.Columns.Item("PriceBefDi").Cells.Item(pVal.Row).Specific.string)

                                '汇总金额
                                Dim TotalPrice As Double = 0
                                For i As Integer = 1 To oMatrix.VisualRowCount
                                    TotalPrice += CDbl(oMatrix.Columns.Item("LineTotal").Cells.Item(i).Specific.string)
                                Next
                                oForm.Items.Item("DocTotal").Specific.String = TotalPrice
                            ElseIf pVal.ColUID = "NOutQty" And pVal.ItemChanged = True Then
                                ' An NOutQty edit uses the same OUFBQty product, so the edited
                                ' NOutQty itself does not enter this LineTotal.
                                oMatrix.SetCellWithoutValidation(pVal.Row, "LineTotal", oMatrix.Columns.Item("OUFBQty").Cells.Item(pVal.Row).Specific.string * oMatrix.Columns.Item("PriceBefDi").Cells.Item(pVal.Row).Specific.string)

                                '汇总金额
                                Dim TotalPrice As Double = 0
                                For i As Integer = 1 To oMatrix.VisualRowCount
                                    TotalPrice += CDbl(oMatrix.Columns.Item("LineTotal").Cells.Item(i).Specific.string)
                                Next
                                oForm.Items.Item("DocTotal").Specific.String = TotalPrice
                            ElseIf (pVal.ColUID = "Acreage" Or pVal.ColUID = "Weight") And pVal.ItemChanged = True Then
                                ' Acreage and Weight are inputs to the price procedure. Changing
                                ' either reprices the row the same way a SetWay change does, but
                                ' only when SetWay is already set.
                                If Trim(oChildDBSource.GetValue("U_SetWay", pVal.Row - 1)) <> "" Then
                                    Try
                                        oForm.Freeze(True)
                                        Dim sSql_getprice As String = "EXEC SJ_SetOutPrice '" & Replace(Trim(oForm.Items.Item("CardCode").Specific.String), "'", "''") & "','" & Replace(Trim(oChildDBSource.GetValue("U_ItemCode", pVal.Row - 1)), "'", "''") & "','" & Replace(Trim(oChildDBSource.GetValue("U_OPCode", pVal.Row - 1)), "'", "''") & "','" & Replace(Trim(oChildDBSource.GetValue("U_SetWay", pVal.Row - 1)), "'", "''") & "','" & Replace(Trim(oChildDBSource.GetValue("U_AffiType", pVal.Row - 1)), "'", "''") & "'," & CDbl(oChildDBSource.GetValue("U_Acreage", pVal.Row - 1)) & "," & CDbl(oChildDBSource.GetValue("U_Weight", pVal.Row - 1)) & "," & CDbl(oChildDBSource.GetValue("U_NOutQty", pVal.Row - 1)) & "," & CDbl(oChildDBSource.GetValue("U_BaseTime", pVal.Row - 1)) & "" & ""
                                        Dim oDataRow_getprice As DataRow() = PublicClass.PublicFun.Get_DataRow(sSql_getprice, GlobalObject.Connection, "")

                                        Try
                                            If oDataRow_getprice.Length > 0 AndAlso Trim(oDataRow_getprice(0).Item(0)) <> "" AndAlso CDbl(oDataRow_getprice(0).Item(1)) <> 0 Then
                                                oChildDBSource.SetValue("U_PriceBefDi", pVal.Row - 1, CDbl(oDataRow_getprice(0).Item(1)))
                                            Else
                                                oChildDBSource.SetValue("U_PriceBefDi", pVal.Row - 1, 0)
                                            End If
                                        Catch ex As Exception

                                        End Try

                                        oMatrix.LoadFromDataSource()
                                        oMatrix.SetCellWithoutValidation(pVal.Row, "LineTotal", oMatrix.Columns.Item("NOutQty").Cells.Item(pVal.Row).Specific.string * oMatrix.Columns.Item("PriceBefDi").Cells.Item(pVal.Row).Specific.string)

                                        '汇总金额
                                        Dim TotalPrice As Double = 0
                                        For i As Integer = 1 To oMatrix.VisualRowCount
                                            TotalPrice += CDbl(oMatrix.Columns.Item("LineTotal").Cells.Item(i).Specific.string)
                                        Next
                                        oForm.Items.Item("DocTotal").Specific.String = TotalPrice
                                    Catch ex As Exception

                                    Finally
                                        oForm.Freeze(False)
                                    End Try

                                End If
                            End If
                        End If
                    End If

                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    ' A close by any route other than item "2" is cancelled and replaced by a
                    ' confirmation. On "是" the form is hidden and "2" is clicked. That click
                    ' stores "2" in spValItemUID, so the close it triggers is not asked again, and
                    ' the field is cleared afterwards.
                    If spValItemUID <> "2" And pVal.BeforeAction = True Then
                        BubbleEvent = False
                        Try
                            oForm.Visible = True
                            If GlobalObject.SboApplication.MessageBox("是否关闭当前窗体?", 1, "是", "取消", "") = 1 Then
                                oForm.Visible = False
                                oForm.Items.Item("2").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                spValItemUID = ""
                            End If
                        Catch ex As Exception

                        End Try

                    End If

            End Select

        Catch ex As Exception
            GlobalObject.SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' Acts on the active form and keeps the Add and Find menus in step. After Add (1282) the
    ''' defaults are written. Find (1281) is handled in both phases because BeforeAction is not
    ''' checked there. The four navigation menus enable both.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = GlobalObject.SboApplication.Forms.ActiveForm
        If pVal.MenuUID = "1282" And pVal.BeforeAction = False Then
            '新建
            Try
                oForm.Freeze(True)
                oForm.EnableMenu("1282", False) '添加
                oForm.EnableMenu("1281", True) '查找
                '初始化日期

                Set_FormData(oForm)
            Catch ex As Exception
            Finally
                oForm.Freeze(False)
            End Try
        ElseIf pVal.MenuUID = "1281" Then
            '查找
            Try
                oForm.Freeze(True)
                oForm.EnableMenu("1282", True) '添加
                oForm.EnableMenu("1281", False) '查找
            Catch ex As Exception
            Finally
                oForm.Freeze(False)
            End Try
        ElseIf pVal.MenuUID = "1290" Or pVal.MenuUID = "1288" Or pVal.MenuUID = "1289" Or pVal.MenuUID = "1291" Then
            '第一条、上一条、下一条、最后一条
            Try
                oForm.Freeze(True)
                oForm.EnableMenu("1282", True) '添加
                oForm.EnableMenu("1281", True) '查找

            Catch ex As Exception
            Finally
                oForm.Freeze(False)
            End Try
        End If



    End Sub

    ''' <summary>
    ''' Uses the current DocEntry as the layout key, so a print layout is bound to the document on
    ''' screen.
    ''' </summary>
    Public Sub LayoutKeyInfo(ByRef BOInfo As SAPbouiCOM.LayoutKeyInfo, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = GlobalObject.SboApplication.Forms.ActiveForm
        BOInfo.LayoutKey = oForm.Items.Item("DocEntry").Specific.string
    End Sub
    ''' <summary>
    ''' Only the pre-phase builds the form, from the embedded XML resource named by docFormXml.
    ''' </summary>
    Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, ByVal docFormXml As String, ByVal bModule As Boolean)
        If pVal.BeforeAction = True Then
            Dim objForm As SAPbouiCOM.Form
            objForm = PublicClass.PublicFun.FormCreate_AddFields(GlobalObject.SboApplication, Assembly.GetExecutingAssembly.GetManifestResourceStream(docFormXml), GlobalObject.FormCount, GlobalObject.Connection, "", "")

            '--------------
            If PublicClass.PublicFun.Check_IsSuperUser(GlobalObject.SboApplication.Company.UserName, GlobalObject.Connection) = False Then
                Select Case PublicClass.PublicFun.Get_FormRight("CALRAVEX_REPY", GlobalObject.SboApplication.Company.UserName, GlobalObject.Connection)
                    Case "F"
                        ' 		F = 不允许 (完全受限制)
                        objForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_All
                    Case Else
                        ' 		O = 仅查看 只能 FIND CANCEL 2
                        objForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
                        objForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_Ok + SAPbouiCOM.BoAutoFormMode.afm_Find
                End Select
            Else
            End If

            ' Defaults are written before the form is made visible.
            Set_FormData(objForm)
            objForm.Visible = True
        End If

    End Sub

    ''' <summary>
    ''' Writes the defaults for a new document: DueDate from the client clock as yyyyMMdd, U_DocDate
    ''' from the server date, U_DocUser as the logged-in user and TaxCode "J0". It runs when the
    ''' form is created, after the Add menu and after each successful add.
    ''' </summary>
    Private Sub Set_FormData(ByVal oForm As SAPbouiCOM.Form)
        Dim sNowDate As String = PublicClass.PublicFun.Get_NowDate(GlobalObject.Connection)
        Dim sUserName As String = GlobalObject.SboApplication.Company.UserName

        oForm.Freeze(True)

        oForm.Items.Item("DueDate").Specific.string = Now.ToString("yyyyMMdd")
        PublicClass.PublicFun.Set_ItemValue_DBS("U_DocDate", oForm, sNowDate, "@SJ_MMSOUDP", "WL_XL")
        PublicClass.PublicFun.Set_ItemValue_DBS("U_DocUser", oForm, sUserName, "@SJ_MMSOUDP", "WL_XL")
        oForm.Items.Item("TaxCode").Specific.string = "J0"

        oForm.Freeze(False)

    End Sub

End Class
End Namespace
