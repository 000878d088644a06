' Manages a batch adjustment document: the header is held in @SJ_INTSA and the rows are held in
' @SJ_INTSA1, which is shown in matrix Mat1. ItemEvent checks the rows before the form is saved,
' opens a linked batch selection form, and fills partner, sales employee and warehouse cells from
' choose-from-list picks. On the TrBatch button, ItemEvent posts a goods issue from each row's old
' batch and a goods receipt into its new batch, both inside one company transaction. MenuEvent
' routes the add, find and browse menus to helpers that switch menu states and reset the matrix.
' MenuEvent_FormCreate builds the form, applies the user's rights and fills in the default date
' and user. Form_ModuleHas and Module_FormModuleHas pair this form with the child form it opened.
Namespace RENVATEC
    Public Class SJ_INSA
        Inherits BaseForm

        ''' <summary>
        ''' The constructor does nothing; the form is built and filled in MenuEvent_FormCreate.
        ''' </summary>
        Public Sub New()

        End Sub

        ''' <summary>
        ''' Runs for every item event on this form, both before and after the action.
        ''' pVal.BeforeAction picks which branch acts, and setting BubbleEvent to False in a
        ''' before-action branch stops SAP from completing that action.
        ''' </summary>
        Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
            Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.Item(FormUID)
            Dim oMatrix As SAPbouiCOM.Matrix = oForm.Items.Item("Mat1").Specific
            Dim bHasLines As Boolean
            Dim sStockPriceSql, str2, str3, sNewDocEntry, str5, Code As String
            Dim str As String
            Dim rs As SAPbobsCOM.Recordset
            Dim ErrCod As Integer
            Dim Descr As String

            ' If this form already has an open child form, the event is blocked and focus moves to
            ' the child. The method does not exit here, so the Select Case below still runs for
            ' the same event.
            If Form_ModuleHas.ContainsKey(pVal.FormUID) Then
                BubbleEvent = False
                SboApplication.Forms.Item(Form_ModuleHas(pVal.FormUID).ToString()).Select()
            End If

            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_VALIDATE

                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    If pVal.BeforeAction = False Then
                        ' DataLoad acts only after the click and only in add mode, so the child
                        ' form is opened for a document that has not been saved yet.
                        If pVal.ItemUID = "DataLoad" Then
                            If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then

                                PublicClass.PublicFun.Set_StatusBarMessage(SboApplication, SBOLanguage, "请在添加模式下操作!", , SAPbouiCOM.BoMessageTime.bmt_Short)

                                Exit Sub
                            End If

                            ' oForm now points to the new child form. The TrBatch test further
                            ' down checks a different item UID, so it cannot act on this same
                            ' click with the replaced form.
                            oForm = PublicClass.PublicFun.FormCreate(SboApplication, System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("RENVATEC.批次选择.xml"), FormCount, "")

                            ' The pairing is recorded in both directions, parent UID to child UID
                            ' and child UID back to parent UID, so either form can find the other.
                            Form_ModuleHas.Add(pVal.FormUID, oForm.UniqueID)
                            Module_FormModuleHas.Add(oForm.UniqueID, pVal.FormUID)
                        End If
                    Else
                        If pVal.BeforeAction = True Then
                            ' Before item 1 acts in add or update mode, Menu_Del_MatErrRow is
                            ' given Mat1, @SJ_INTSA1 and U_ItemCode. The save is then blocked if
                            ' the matrix is left with no usable row.
                            If pVal.ItemUID = "1" And (oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Or oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE) Then

                                oForm.Freeze(True)

                                PublicClass.PublicFun.Menu_Del_MatErrRow("Mat1", "@SJ_INTSA1", oForm, "U_ItemCode", , , )

                                ' The matrix is fetched again because the call above may have
                                ' changed its rows.
                                oMatrix = oForm.Items.Item("Mat1").Specific
                                ' A single visible row with an empty item code, or no rows at all,
                                ' blocks the save. Every exit unfreezes the form first, because a
                                ' frozen form does not redraw.
                                If oMatrix.VisualRowCount = 1 AndAlso oMatrix.Columns.Item("ItemCode").Cells.Item(1).Specific.string = "" Then
                                    SboApplication.SetStatusBarMessage("请选择物料编号!", SAPbouiCOM.BoMessageTime.bmt_Short, True)

                                    BubbleEvent = False
                                    oForm.Freeze(False)
                                    Exit Sub
                                Else
                                    If oMatrix.VisualRowCount = 0 Then
                                        SboApplication.SetStatusBarMessage("不允许添加空数据!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                        BubbleEvent = False
                                        oForm.Freeze(False)
                                        Exit Sub
                                    End If
                                End If

                                oForm.Freeze(False)
                            End If
                        End If


                    End If

                    ' TrBatch needs OK mode, which means the document is saved and unchanged. That
                    ' way the rows read from @SJ_INTSA1 match the stored record and DocEntry holds
                    ' its number.
                    If pVal.BeforeAction = False Then
                        If pVal.ItemUID = "TrBatch" Then
                            Code = ""
                            bHasLines = False
                            sStockPriceSql = ""
                            str2 = ""
                            str3 = ""
                            sNewDocEntry = ""
                            str5 = ""
                            If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                                SboApplication.SetStatusBarMessage("请在确定模式下操作！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            Else
                                str = SboApplication.Company.UserName
                                Dim oDBSource As SAPbouiCOM.DBDataSource
                                Dim bTrans As Boolean = False
                                ' The rows are read from the DB data source, not from the matrix
                                ' cells, so row values come from the record the form holds.
                                oDBSource = oForm.DataSources.DBDataSources.Item("@SJ_INTSA1")
                                Try

                                    ' Both documents are created between StartTransaction and
                                    ' EndTransaction, so the goods issue and goods receipt are
                                    ' committed together.
                                    PublicClass.PublicFun.SetCompany(True, SboApplication, SboCompany)
                                    '开始事物
                                    SboCompany.StartTransaction()
                                    ' bTrans marks that the transaction has started, so the Catch
                                    ' block rolls back only after this point.
                                    bTrans = True

                                    '===========================出=============================================
                                    '生成 库存发货
                                    '-----------------------------------------------------------
                                    Dim Documents As SAPbobsCOM.Documents
                                    Documents = SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oInventoryGenExit)

                                    Documents.Comments = "批次调整： " & Trim(oForm.Items.Item("DocEntry").Specific.String) & ",转换批次出库"    '备注
                                    Documents.DocDate = Now
                                    Documents.DocDueDate = Now
                                    Documents.UserFields.Fields.Item("U_Type").Value = "批次调整出库"
                                    oMatrix = oForm.Items.Item("Mat1").Specific

                                    ' A row qualifies only if it has an item code, a new batch
                                    ' number and a quantity above zero. The quantity string is
                                    ' converted to a number for the test. The receipt loop uses
                                    ' the same test, so both documents get lines for the same rows
                                    ' in the same order. For example, a row with quantity 0 is
                                    ' skipped by both.
                                    For ji = 0 To oDBSource.Size - 1
                                        If Trim(oDBSource.GetValue("U_ItemCode", ji)) <> "" And Trim(oDBSource.GetValue("U_NBatchNum", ji)) <> "" AndAlso oDBSource.GetValue("U_NBatchQty", ji) > 0 Then
                                            Documents.Lines.ItemCode = Trim(oDBSource.GetValue("U_ItemCode", ji))
                                            Documents.Lines.Quantity = oDBSource.GetValue("U_NBatchQty", ji)
                                            Documents.Lines.AccountCode = "190101"
                                            Documents.Lines.UserFields.Fields.Item("U_DNDoc").Value = oForm.Items.Item("DocEntry").Specific.string
                                            Documents.Lines.UserFields.Fields.Item("U_DNLine").Value = oDBSource.GetValue("LineID", ji)

                                            Documents.Lines.UserFields.Fields.Item("U_BaseEntry").Value = oForm.Items.Item("DocEntry").Specific.string
                                            Documents.Lines.UserFields.Fields.Item("U_BaseLine").Value = oDBSource.GetValue("LineID", ji)
                                            Documents.Lines.UserFields.Fields.Item("U_BaseNum").Value = oForm.Items.Item("DocEntry").Specific.string
                                            Documents.Lines.UserFields.Fields.Item("U_BaseType").Value = "SJ_INTSA"
                                            ' The issue takes stock from U_WhsCodeOut and the old
                                            ' batch in U_BatchNum. The receipt later puts it into
                                            ' U_WhsCodeIn under the new batch.
                                            Documents.Lines.WarehouseCode = oDBSource.GetValue("U_WhsCodeOut", ji)
                                            ' Each line carries one batch entry whose quantity
                                            ' equals the line quantity, so the whole row quantity
                                            ' leaves that single batch.
                                            Documents.Lines.BatchNumbers.SetCurrentLine(0)
                                            Documents.Lines.BatchNumbers.BatchNumber = Trim(oDBSource.GetValue("U_BatchNum", ji))
                                            Documents.Lines.BatchNumbers.AddmisionDate = Now
                                            Documents.Lines.BatchNumbers.Quantity = oDBSource.GetValue("U_NBatchQty", ji)
                                            Documents.Lines.BatchNumbers.Add()
                                            Documents.Lines.Add()
                                            bHasLines = True
                                        End If
                                    Next

                                    ' bHasLines is not reset before the receipt loop. Because both
                                    ' loops use the same row test, it is true for both documents
                                    ' or for neither. When no row qualifies, nothing is posted,
                                    ' but the transaction is still committed and the form is still
                                    ' saved below.
                                    If bHasLines Then
                                        ' Add returns 0 on success. Any other value means the
                                        ' error text is fetched from the company, shown to the
                                        ' user, and the transaction is rolled back before leaving.
                                        If Documents.Add() <> 0 Then
                                            Descr = ""
                                            SboCompany.GetLastError(ErrCod, Descr)
                                            SboApplication.MessageBox("创建失败!  " & Descr, 1, "Ok", "", "")
                                            If SboCompany.InTransaction Then SboCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                                            Exit Sub
                                        Else
                                            ' sNewDocEntry is reused for both new document numbers. It is
                                            ' written to the form straight away, before the
                                            ' receipt overwrites it.
                                            SboCompany.GetNewObjectCode(sNewDocEntry)

                                            '转储到提示
                                            oForm.Items.Item("OutWHNO").Specific.string = sNewDocEntry
                                        End If
                                    End If

                                    ''入
                                    '--------------------------------------------------
                                    ' 生成库存收货
                                    Documents = SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oInventoryGenEntry)
                                    Documents.Comments = "批次调整： " & Trim(oForm.Items.Item("DocEntry").Specific.String) & ",转换批次入库"    '备注
                                    Documents.DocDate = Now
                                    Documents.DocDueDate = Now
                                    Documents.GroupNumber = 10
                                    Documents.UserFields.Fields.Item("U_Type").Value = "批次调整入库"
                                    oMatrix = oForm.Items.Item("Mat1").Specific

                                    ' This loop builds receipt lines in the same row order as the
                                    ' issue. Each line's value comes from the matching issue line
                                    ' through the query below.
                                    For ji = 0 To oDBSource.Size - 1
                                        If Trim(oDBSource.GetValue("U_ItemCode", ji)) <> "" And Trim(oDBSource.GetValue("U_NBatchNum", ji)) <> "" AndAlso oDBSource.GetValue("U_NBatchQty", ji) > 0 Then

                                            If oDBSource.GetValue("U_NBatchNum", ji) <> "" Then

                                                Documents.Lines.ItemCode = Trim(oDBSource.GetValue("U_ItemCode", ji))
                                                Documents.Lines.Quantity = oDBSource.GetValue("U_NBatchQty", ji)
                                                Documents.Lines.AccountCode = "190101"
                                                rs = SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                                                ' The receipt line's value is read back from the
                                                ' issue just posted, matched by item and by U_DNLine
                                                ' (the matrix LineID stored with the issue line), so the new
                                                ' batch takes over the old batch's stock value. For
                                                ' example, 5 units issued at a stock price of 12
                                                ' give a LineTotal of 60. This only works because
                                                ' the issue is added first and its number is written
                                                ' to OutWHNO.
                                                sStockPriceSql = "select StockPrice*Quantity StockPrice from IGE1 
                                        where DocEntry = '" & Replace(oForm.Items.Item("OutWHNO").Specific.string, "'", "''") & "' and ItemCode = '" & Replace(Trim(oDBSource.GetValue("U_ItemCode", ji)), "'", "''") & "' 
                                           and U_DNLine = '" & Replace(oDBSource.GetValue("LineID", ji), "'", "''") & "'"

                                                ' Single quotes in each value are doubled before
                                                ' they go into the SQL literals, so A'1 becomes A''1
                                                ' and the string still parses.
                                                rs.DoQuery(sStockPriceSql)

                                                Documents.Lines.UserFields.Fields.Item("U_DNDoc").Value = oForm.Items.Item("DocEntry").Specific.string
                                                Documents.Lines.UserFields.Fields.Item("U_DNLine").Value = oDBSource.GetValue("LineID", ji)
                                                Documents.Lines.LineTotal = rs.Fields.Item("StockPrice").Value
                                                Documents.Lines.UserFields.Fields.Item("U_BaseEntry").Value = oForm.Items.Item("DocEntry").Specific.string
                                                Documents.Lines.UserFields.Fields.Item("U_BaseLine").Value = oDBSource.GetValue("LineID", ji)
                                                Documents.Lines.UserFields.Fields.Item("U_BaseNum").Value = oForm.Items.Item("DocEntry").Specific.string
                                                Documents.Lines.UserFields.Fields.Item("U_BaseType").Value = "SJ_INTSA"
                                                ' The receipt books into U_WhsCodeIn under
                                                ' U_NBatchNum, which mirrors the issue side.
                                                Documents.Lines.WarehouseCode = oDBSource.GetValue("U_WhsCodeIn", ji)
                                                Documents.Lines.BatchNumbers.SetCurrentLine(0)
                                                Documents.Lines.BatchNumbers.BatchNumber = Trim(oDBSource.GetValue("U_NBatchNum", ji))
                                                Documents.Lines.BatchNumbers.AddmisionDate = Now
                                                Documents.Lines.BatchNumbers.Quantity = oDBSource.GetValue("U_NBatchQty", ji)
                                                Documents.Lines.BatchNumbers.Add()
                                                Documents.Lines.Add()
                                                bHasLines = True
                                            End If

                                        End If
                                    Next
                                    If bHasLines Then
                                        ' A failed receipt is reported the same way, and the
                                        ' commit below is not reached.
                                        If Documents.Add() <> 0 Then
                                            ' Separate error variables are used for the receipt
                                            ' failure path.
                                            Dim ErrCod1 As Integer
                                            Dim Descr1 As String = ""
                                            SboCompany.GetLastError(ErrCod1, Descr1)
                                            SboApplication.MessageBox("创建失败!  " & Descr1, 1, "Ok", "", "")
                                            ' Rolling back also undoes the goods issue added
                                            ' above. OutWHNO, however, keeps the number already
                                            ' written to it, because form fields are not part of
                                            ' the company transaction.
                                            If SboCompany.InTransaction Then SboCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                                            Exit Sub
                                        Else
                                            SboCompany.GetNewObjectCode(sNewDocEntry)

                                            '转储到提示
                                            oForm.Items.Item("IntWHNO").Specific.string = sNewDocEntry
                                        End If
                                    End If

                                    ' The commit is reached only after both Add calls succeed, or
                                    ' when neither document had lines.
                                    SboCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit)

                                    '更新状态
                                    '-------------------------------------------------
                                    oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                                    ' Once the form is in update mode, clicking item 1 saves the
                                    ' record, so the OutWHNO and IntWHNO numbers written above are
                                    ' stored with the document.
                                    oForm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)

                                    ' The company connection is disconnected and released only on
                                    ' this success path. The failure exits above and the Catch
                                    ' block leave it as it is.
                                    If SboCompany.Connected = True Then
                                        SboCompany.Disconnect()
                                    End If
                                    SboCompany = Nothing
                                    GC.Collect()
                                Catch ex As Exception
                                    ' The full exception text is shown on the status bar. A
                                    ' rollback happens only if the transaction was started and is
                                    ' still open, so an error after the commit leaves both
                                    ' documents posted.
                                    SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                                    If bTrans AndAlso SboCompany.InTransaction Then SboCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                                End Try
                            End If
                        End If
                    End If


                Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                    ' After a pick in the header NCardCode field, the chosen CardCode and CardName
                    ' are copied into NCardCode and NCardName.
                    If pVal.ItemUID = "NCardCode" And pVal.BeforeAction = False Then
                        Try
                            ' Each value is set in its own Try, so a failure on CardCode does not
                            ' stop CardName from being set. Errors here are dropped without a
                            ' message.
                            oForm.Items.Item("NCardCode").Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CardCode")
                            BubbleEvent = False
                        Catch ex As Exception
                        End Try

                        Try
                            oForm.Items.Item("NCardName").Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CardName")
                            BubbleEvent = False
                        Catch ex As Exception
                        End Try
                    End If
                    If pVal.ItemUID = "Mat1" Then
                        ' After a pick in the NCardCode column, the partner code, name and sales
                        ' employee are filled for the picked row only.
                        If pVal.ColUID = "NCardCode" And pVal.BeforeAction = False Then
                            oMatrix = oForm.Items.Item(pVal.ItemUID).Specific
                            Try
                                oMatrix.Columns.Item("NCardCode").Cells.Item(pVal.Row).Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CardCode")
                                BubbleEvent = False
                            Catch ex As Exception
                            End Try

                            ' This lookup is outside the Try, so the name and sales employee are
                            ' found from whatever code is in the cell, even if the pick above
                            ' failed.
                            oMatrix.Columns.Item("NCardName").Cells.Item(pVal.Row).Specific.string = PublicClass.PublicFun.Get_CardName(oMatrix.Columns.Item("NCardCode").Cells.Item(pVal.Row).Specific.string, Connection)
                            ' The left join still returns a row when the partner has no sales
                            ' employee, and the code is quote-doubled before it goes into the
                            ' literal.
                            str = "select t1.SlpCode,t2.SlpName  from OCRD t1 left join OSLP t2 on t1.SlpCode = t2.SlpCode 
                                    where t1.CardCode = '" & Replace(oMatrix.Columns.Item("NCardCode").Cells.Item(pVal.Row).Specific.string, "'", "''") & "' "
                            RecordSet = PublicClass.PublicFun.Get_DataRow(str, Connection)
                            ' Only the first result row is used. When the query returns nothing,
                            ' NSales and NSalCode keep their previous values.
                            If RecordSet.Length > 0 Then
                                oMatrix.Columns.Item("NSales").Cells.Item(pVal.Row).Specific.string = RecordSet(0).Item("SlpName")
                                oMatrix.Columns.Item("NSalCode").Cells.Item(pVal.Row).Specific.string = RecordSet(0).Item("SlpCode")
                            End If
                        ElseIf pVal.ColUID = "WhsCodeIn" And pVal.BeforeAction = False Then
                            oMatrix = oForm.Items.Item("Mat1").Specific
                            Try
                                ' A warehouse pick in the WhsCodeIn column fills only that cell,
                                ' and any error is ignored.
                                oMatrix.Columns.Item("WhsCodeIn").Cells.Item(pVal.Row).Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "WhsCode")
                            Catch ex As Exception
                            End Try

                        End If

                    End If
            End Select

        End Sub
        ''' <summary>
        ''' Routes menus by UID. Add is handled after the action only, while find and browse are
        ''' passed in both phases and their helpers check BeforeAction themselves. Any exception is
        ''' shown on the status bar.
        ''' </summary>
        Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
            Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.ActiveForm

            Try

                If pVal.MenuUID = "1282" And pVal.BeforeAction = False Then
                    '添加 
                    Menu_Add(pVal)
                ElseIf pVal.MenuUID = "1281" Then
                    '查找
                    Menu_Find(pVal)
                ElseIf pVal.MenuUID = "1290" Or pVal.MenuUID = "1288" Or pVal.MenuUID = "1289" Or pVal.MenuUID = "1291" Then
                    '浏览
                    Menu_Navigate(pVal)
                End If
            Catch ex As Exception
                SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
            End Try
        End Sub
        ''' <summary>
        ''' Prepares a new document after the Add menu runs: it sets the user and date fields and
        ''' resets the matrix, all under one freeze.
        ''' </summary>
        Private Sub Menu_Add(ByRef pVal As SAPbouiCOM.MenuEvent)
            Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.ActiveForm

            If pVal.BeforeAction = False Then

                oForm.Freeze(True)
                ' While adding, the Add menu is disabled and Find is enabled. Menu_Find and
                ' Menu_Navigate switch them back.
                oForm.EnableMenu("1282", False)
                oForm.EnableMenu("1281", True)

                '行数据无UID 不需添加
                PublicClass.PublicFun.Set_ItemValue("DocUser", oForm, sSysUserName, "WL_XL")
                PublicClass.PublicFun.Set_ItemValue("DocDate", oForm, 0, "WL_XL")

                ' Menu_Add_MatrixRest is called with @SJ_INTSA1 and Mat1, the same call
                ' Set_FormData makes when the form is first built.
                PublicClass.PublicFun.Menu_Add_MatrixRest("@SJ_INTSA1", "Mat1", oForm)

                oForm.Freeze(False)
            End If
        End Sub
        ''' <summary>
        ''' After a Find, Add is enabled again and Find is disabled.
        ''' </summary>
        Private Sub Menu_Find(ByRef pVal As SAPbouiCOM.MenuEvent)
            If pVal.BeforeAction = False Then
                Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.ActiveForm

                oForm.EnableMenu("1282", True)
                oForm.EnableMenu("1281", False)

            End If
        End Sub
        ''' <summary>
        ''' Both menus are enabled in both phases of a record move. Menu_Add_MatrixNewRow is called
        ''' on Mat1 only after the move completes.
        ''' </summary>
        Private Sub Menu_Navigate(ByRef pVal As SAPbouiCOM.MenuEvent)
            Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.ActiveForm

            oForm.EnableMenu("1282", True) '/***添加记录***/
            oForm.EnableMenu("1281", True) '/***查找记录***/

            If pVal.BeforeAction = False Then
                PublicClass.PublicFun.Menu_Add_MatrixNewRow("Mat1", oForm)
            End If
        End Sub
        ''' <summary>
        ''' Acts only in the before-action phase. It builds the form from the embedded resource
        ''' named in docFormXml, applies rights and defaults, and shows the form last so the user
        ''' does not see it being filled.
        ''' </summary>
        Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, ByVal docFormXml As String, ByVal bModule As Boolean)
            If pVal.BeforeAction = True Then
                Dim oForm As SAPbouiCOM.Form = PublicClass.PublicFun.FormCreate_AddFields(SboApplication, System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(docFormXml), FormCount, Connection, , )

                '设置 FORM权限
                If PublicClass.PublicFun.Check_IsSuperUser(SboApplication.Company.UserName, Connection) = False Then
                    ' Superusers keep the modes defined in the form resource. Other users with
                    ' right F get all modes, and any other right opens the form in OK mode,
                    ' limited to view plus the value the code adds to SupportedModes.
                    If PublicClass.PublicFun.Get_FormRight("SJ_INSA", SboApplication.Company.UserName, Connection) = "F" Then
                        '完全控制
                        oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_All
                    Else
                        ' The mode is set to OK before SupportedModes is narrowed.
                        oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
                        oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_View      '自己
                        oForm.SupportedModes += 4    '-更新



                    End If
                End If
                Set_FormData(oForm)
                oForm.Visible = True
            End If
        End Sub
        Private Sub Set_FormData(ByVal oForm As SAPbouiCOM.Form)
            Dim sNowDate As String = PublicClass.PublicFun.Get_NowDate(Connection)  '获取 系统日期
            Dim user As String = SboApplication.Company.UserName
            Dim oMatrix As SAPbouiCOM.Matrix

            oMatrix = oForm.Items.Item("Mat1").Specific
            oForm.Freeze(True)

            ' Column widths are fitted to their content before the matrix is reset.
            oMatrix.AutoResizeColumns()
            ''物料默认内容太长，超出框了
            '行UID自动增涨 无需新建
            PublicClass.PublicFun.Menu_Add_MatrixRest("@SJ_INTSA1", "Mat1", oForm)

            PublicClass.PublicFun.Set_ItemValue_DBS("U_DocDate", oForm, sNowDate, "@SJ_INTSA", "WL_XL")
            PublicClass.PublicFun.Set_ItemValue_DBS("U_DocUser", oForm, user, "@SJ_INTSA", "WL_XL")

            oForm.Freeze(False)
        End Sub

        ''' <summary>
        ''' Gives print layouts the DocEntry of the active form as the key, so a layout prints the
        ''' document currently shown. This relies on this form being the active one.
        ''' </summary>
        Public Sub LayoutKeyInfo(ByRef BOInfo As SAPbouiCOM.LayoutKeyInfo, ByRef BubbleEvent As Boolean)
            Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.ActiveForm
            BOInfo.LayoutKey = oForm.Items.Item("DocEntry").Specific.string
        End Sub
    End Class
End Namespace
