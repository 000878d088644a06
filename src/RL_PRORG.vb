Imports System.Xml
Imports PublicClass.PublicFun
Imports SAPbobsCOM
Namespace MMS
Public Class RL_PRORG : Inherits BaseForm

    '=======================窗体内事件========================================
    Public Overloads Sub FormDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean)
        ' Runs for the form's data events on both the before and the after pass. The status lock
        ' below is checked on both passes. Focus, the Create flag and row editability are set only
        ' on the after pass, when the loaded or saved values are already in the data sources.
        Dim oform As SAPbouiCOM.Form = SboApplication.Forms.Item(BusinessObjectInfo.FormUID)
        Dim row As Integer
        Dim oMatrix As SAPbouiCOM.Matrix '声明矩阵
        Dim oDBDS_D As SAPbouiCOM.DBDataSource '声明数据源
        '赋予数据
        oMatrix = oform.Items.Item("Mat1").Specific
        oDBDS_D = oform.DataSources.DBDataSources.Item("@SJ_PURC1")
        ' On every data event, a document whose status is Y or C has its header items, its buttons
        ' and its matrix disabled.
        If oform.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Or oform.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE Then
            ' Y is the value the Create path writes into U_Status once no line is left open, and C
            ' is the value Menu_Cancel writes, so both states stand for a finished document. In
            ' add or find mode this block disables nothing.
            If oform.Items.Item("Status").Specific.selected.value = "Y" Or oform.Items.Item("Status").Specific.selected.value = "C" Then
                oform.Items.Item("CopyFrom").Enabled = False
                oform.Items.Item("Create").Enabled = False
                oform.Items.Item("CardCode").Enabled = False
                oform.Items.Item("CardName").Enabled = False
                oform.Items.Item("CadsGroup").Enabled = False
                oform.Items.Item("DocDate").Enabled = False
                oform.Items.Item("DocTime").Enabled = False
                oform.Items.Item("CheckUser").Enabled = False
                oform.Items.Item("DocType").Enabled = False
                oform.Items.Item("ActDate").Enabled = False
                ' Mat1 is disabled as a whole here. The after-pass loop below still sets row and
                ' cell editability for each visible row.
                oform.Items.Item("Mat1").Enabled = False
            End If
        End If
        ' After a load or save, Create follows the user's U_PurStor flag in OUSR: N disables it,
        ' any other value enables it, and a missing row leaves it as it is. Rows already created
        ' or returned become read-only.
        If BusinessObjectInfo.BeforeAction = False Then
            ' Freeze and the Finally unfreeze bracket all the UI changes so they are painted once.
            ' The empty Catch discards any error, and the Finally still unfreezes the form.
            Try
                oform.Freeze(True)
                '新建状态 编辑被回填行
                oform.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                Dim strSql As String = ""
                ' ISNULL maps an unset U_PurStor to N, so an unset flag counts the same as an
                ' explicit N. The user name is trimmed and passed through SqlText before it goes
                ' into the N'...' literal.
                strSql = "SELECT ISNULL(U_PurStor,'N') FROM OUSR WHERE USER_CODE = N'" & SqlText(Trim(sSysUserName)) & "' "
                ' RecordSet is not declared in this method. It is assigned here and read on the
                ' next lines, and other handlers in this class assign the same name.
                RecordSet = Get_DataRow(strSql, Connection, "")
                If RecordSet.Length > 0 Then
                    If Trim(RecordSet(0)(0)) = "N" Then
                        oform.Items.Item("Create").Enabled = False
                    Else
                        oform.Items.Item("Create").Enabled = True

                    End If
                End If

                ' With no visible rows the loop is skipped, so an empty document only gets the
                ' Create update above.
                If oMatrix.VisualRowCount > 0 Then
                    For row = 1 To oMatrix.VisualRowCount
                        ' U_IsCreate is the flag the Create button sets after posting, and
                        ' U_IsReturn is checked alongside it. For example, rows flagged N/N, Y/N
                        ' and N/Y leave only row 1 editable.
                        If Trim(oDBDS_D.GetValue("U_IsCreate", row - 1)) = "Y" Or Trim(oDBDS_D.GetValue("U_IsReturn", row - 1)) = "Y" Then
                            oMatrix.CommonSetting.SetRowEditable(row, False)
                        Else
                            ' Open rows keep matrix columns 1, 10, 14 and 15 editable. These are
                            ' column positions, not UIDs.
                            oMatrix.CommonSetting.SetCellEditable(row, 1, True)
                            oMatrix.CommonSetting.SetCellEditable(row, 10, True)
                            oMatrix.CommonSetting.SetCellEditable(row, 14, True)
                            oMatrix.CommonSetting.SetCellEditable(row, 15, True)
                        End If
                    Next
                End If
            Catch ex As Exception
            Finally
                oform.Freeze(False)
            End Try
        End If
    End Sub
    '==========================================================================
    Public Shared sProCode As String
    ''' <summary>
    ''' Handles every item event for this form type on both passes. Cases are chosen by event type
    ''' and then filtered inside each case by ItemUID, ColUID and BeforeAction. Any exception not
    ''' caught by an inner Try reaches the outer Catch at the end and is shown in the status bar.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        '依附窗口
        Dim oform As SAPbouiCOM.Form = SboApplication.Forms.Item(FormUID)
        ' While this form has a child window open, as recorded in Form_ModuleHas, the event is
        ' cancelled and the child is brought forward. The cases below still run.
        If Form_ModuleHas.ContainsKey(pVal.FormUID) Then
            BubbleEvent = False
            SboApplication.Forms.Item(Form_ModuleHas(pVal.FormUID).ToString).Select()
        End If
        Try
            Select Case pVal.EventType

                Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                    Dim oMatrix As SAPbouiCOM.Matrix  '声明矩阵
                    oMatrix = oform.Items.Item("Mat1").Specific

                    ' Choose-from-list values are written only on the after pass, once a row has
                    ' been picked.
                    If pVal.BeforeAction = False Then
                        If pVal.ItemUID = "Mat1" Then
                            ' TWarehouse cells get the picked WhsCode and CheckUser cells get the
                            ' picked Code. A list opened from any other Mat1 column writes
                            ' nothing, but the form still moves into update mode below.
                            If pVal.ColUID = "TWarehouse" Then '目标仓库代码
                                ' Each write has its own Try, so a failure in one write does not
                                ' stop the mode switch that follows. The error itself is
                                ' discarded.
                                Try
                                    oMatrix.Columns.Item("TWarehouse").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(oform, pVal, "WhsCode", 0)
                                Catch ex As Exception
                                End Try
                            ElseIf pVal.ColUID = "CheckUser" Then '抽检人员
                                Try
                                    oMatrix.Columns.Item("CheckUser").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(oform, pVal, "Code", 0)
                                Catch ex As Exception
                                End Try
                            End If
                        ElseIf pVal.ItemUID = "CardCode" Then
                            Try
                                ' The name lookup in the next Try reads CardCode back from the
                                ' item, so the code has to be written first.
                                oform.Items.Item("CardCode").Specific.string = Get_CHOOSE_FROM_LIST_Value(oform, pVal, "CardCode", 0)
                            Catch ex As Exception
                            End Try
                            Try
                                ' After a code is picked, the name is looked up from that code
                                ' rather than taken from the list.
                                oform.Items.Item("CardName").Specific.string = Get_CardName(oform.Items.Item("CardCode").Specific.string, Connection)
                            Catch ex As Exception
                            End Try
                        ElseIf pVal.ItemUID = "CardName" Then
                            Try
                                ' Picking from the name list fills both code and name from the
                                ' chosen row.
                                oform.Items.Item("CardCode").Specific.string = Get_CHOOSE_FROM_LIST_Value(oform, pVal, "CardCode", 0)
                            Catch ex As Exception
                            End Try
                            Try
                                oform.Items.Item("CardName").Specific.string = Get_CHOOSE_FROM_LIST_Value(oform, pVal, "CardName", 0)
                            Catch ex As Exception
                            End Try
                        ElseIf pVal.ItemUID = "CheckUser" Then
                            Try
                                oform.Items.Item("CheckUser").Specific.string = Get_CHOOSE_FROM_LIST_Value(oform, pVal, "Code", 0)
                            Catch ex As Exception
                            End Try
                        End If
                        ' A changed selection on a saved document moves it to update mode, so item
                        ' 1 saves it.
                        If oform.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                            oform.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK
                    ' Only after-pass double clicks inside Mat1 act. The clicked column decides
                    ' the action: ChkQty opens batch settings, and ItemCode or ItemName opens a
                    ' new inspection record.
                    If pVal.ItemUID = "Mat1" And pVal.BeforeAction = False Then
                        Dim oMatrix As SAPbouiCOM.Matrix '声明矩阵
                        Dim oDBDS_COPR As SAPbouiCOM.DBDataSource '声明数据源
                        Dim oDBDS_COPR1 As SAPbouiCOM.DBDataSource
                        Dim Strsql As String
                        ' RecordSet1 holds the batch-settings lookup here and later the inspection
                        ' template rows.
                        Dim RecordSet1 As System.Data.DataRow()
                        oMatrix = oform.Items.Item("Mat1").Specific
                        If oMatrix.VisualRowCount > 0 Then
                            If pVal.ColUID = "ChkQty" Then
                                ' Row numbers outside 1 to VisualRowCount, such as 0, are ignored.
                                If pVal.Row > 0 And pVal.Row <= oMatrix.VisualRowCount Then
                                    If Trim(oMatrix.Columns.Item("ChkQty").Cells.Item(pVal.Row).Specific.String) <> "" Then
                                        ' Values are read from the saved document, so the form
                                        ' must be in OK mode. DocEntry and LineId then identify
                                        ' stored records.
                                        If oform.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                                            ' The message asks the user to work in OK mode. Exit
                                            ' Sub leaves the whole handler, so the ItemCode branch
                                            ' further down is skipped as well.
                                            SboApplication.SetStatusBarMessage("请在确定模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                            Exit Sub
                                        End If

                                        Dim PoDoc As String = ""
                                        Dim PoLine As String = ""
                                        Dim ItemCode As String = ""
                                        Dim ItemName As String = ""
                                        Dim ChkQty As Double
                                        Dim CardName As String = ""
                                        Dim ChkPDoc As String = ""
                                        Dim ChkPLine As String = ""

                                        ' PODoc and POLine tie the row to its purchase order line,
                                        ' and both are copied into a new batch-settings header
                                        ' below.
                                        PoDoc = Trim(oMatrix.Columns.Item("PODoc").Cells.Item(pVal.Row).Specific.string)
                                        PoLine = Trim(oMatrix.Columns.Item("POLine").Cells.Item(pVal.Row).Specific.string)
                                        ItemCode = Trim(oMatrix.Columns.Item("ItemCode").Cells.Item(pVal.Row).Specific.string)
                                        ItemName = Trim(oMatrix.Columns.Item("ItemName").Cells.Item(pVal.Row).Specific.string)
                                        ' The non-empty check above ensures this string-to-Double
                                        ' conversion has a value.
                                        ChkQty = (oMatrix.Columns.Item("ChkQty").Cells.Item(pVal.Row).Specific.string)
                                        CardName = Trim(oform.Items.Item("CardName").Specific.string)
                                        ' DocEntry and LineId together identify this line in the
                                        ' database. They are the key the batch-settings lookup
                                        ' filters on and the values written to U_ChkPDoc and
                                        ' U_ChkPLine.
                                        ChkPDoc = Trim(oform.Items.Item("DocEntry").Specific.string)
                                        ChkPLine = Trim(oMatrix.Columns.Item("LineId").Cells.Item(pVal.Row).Specific.string)

                                        ' One batch-settings record per document line. An existing
                                        ' one is reopened by DocNum; otherwise a new form is
                                        ' prefilled from this row.
                                        Strsql = " select DocNum from [@SJ_OPBA] where U_ChkPDoc = '" & SqlText(ChkPDoc) & "' and U_ChkPLine = '" & SqlText(ChkPLine) & "' "

                                        Dim RowsCount As Integer
                                        ' Get_DataRow returns the rows as an array. Length 0 means
                                        ' no batch-settings record exists yet for this document
                                        ' line.
                                        RecordSet1 = Get_DataRow(Strsql, Connection, "")
                                        If RecordSet1.Length > 0 Then
                                            ' FormCreate_Mgs builds the embedded form and loads
                                            ' the record whose DocNum equals the value found. The
                                            ' user therefore edits the existing settings rather
                                            ' than adding a second record for the same line.
                                            oform = FormCreate_Mgs(SboApplication, System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("MMS.采购送检批次设定.xml"), RecordSet1(0)(0), FormCount, "", "DocNum")
                                            ' Links parent and child both ways. The parent's entry
                                            ' makes the check at the top of ItemEvent hold further
                                            ' events on this form.
                                            Form_ModuleHas.Add(pVal.FormUID, oform.UniqueID)
                                            Module_FormModuleHas.Add(oform.UniqueID, pVal.FormUID)
                                            oform.ReportType = "A001"
                                            oform.Visible = True
                                        Else
                                            ' No record yet: a new batch-settings form is
                                            ' prefilled with item, document line, order line,
                                            ' supplier and ChkQty, and stamped with today's date
                                            ' and the current user.
                                            oform = FormCreate(SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.采购送检批次设定.xml"), FormCount, "")
                                            Form_ModuleHas.Add(pVal.FormUID, oform.UniqueID)
                                            Module_FormModuleHas.Add(oform.UniqueID, pVal.FormUID)
                                            oform.Freeze(True)
                                            oform.ReportType = "A001"
                                            ' Header values go to record 0 of @SJ_OPBA, and batch
                                            ' lines go to @SJ_OPBA1.
                                            oDBDS_COPR = oform.DataSources.DBDataSources.Item("@SJ_OPBA")
                                            oDBDS_COPR1 = oform.DataSources.DBDataSources.Item("@SJ_OPBA1")
                                            oDBDS_COPR.SetValue("U_ItemCode", 0, ItemCode)
                                            oDBDS_COPR.SetValue("U_ItemName", 0, ItemName)
                                            oDBDS_COPR.SetValue("U_ChkPDoc", 0, ChkPDoc)
                                            oDBDS_COPR.SetValue("U_ChkPLine", 0, ChkPLine)
                                            oDBDS_COPR.SetValue("U_PODoc", 0, PoDoc)
                                            oDBDS_COPR.SetValue("U_POLine", 0, PoLine)
                                            oDBDS_COPR.SetValue("U_CardName", 0, CardName)
                                            oDBDS_COPR.SetValue("U_Qty", 0, ChkQty)

                                            ' The date comes from Get_NowDate over Connection, and
                                            ' the user comes from the UI company's UserName. Both
                                            ' are written through Set_ItemValue_DBS into @SJ_OPBA.
                                            Dim NowDate As String = Get_NowDate(Connection)
                                            Dim NowUser As String = SboApplication.Company.UserName
                                            Set_ItemValue_DBS("U_Date", oform, NowDate, "@SJ_OPBA", "WL_XL")
                                            Set_ItemValue_DBS("U_User", oform, NowUser, "@SJ_OPBA", "WL_XL")

                                            oMatrix = oform.Items.Item("Mat1").Specific
                                            ' Both the matrix and its data source are cleared
                                            ' first, so the records inserted next are the only
                                            ' ones present when LoadFromDataSource runs.
                                            oMatrix.Clear()
                                            oDBDS_COPR1.Clear()
                                            ' A single batch line carrying the full ChkQty, then
                                            ' one empty trailing record, so the matrix shows one
                                            ' more blank row.
                                            For RowsCount = 0 To 0
                                                oDBDS_COPR1.InsertRecord(RowsCount)
                                                oDBDS_COPR1.SetValue("U_Qty", RowsCount, ChkQty)
                                            Next
                                            oDBDS_COPR1.InsertRecord(oDBDS_COPR1.Size)
                                            ' LoadFromDataSource copies the filled batch record
                                            ' and the empty trailing record into Mat1. The matrix
                                            ' itself was cleared above and shows nothing until
                                            ' this call.
                                            oMatrix.LoadFromDataSource()
                                            oform.Freeze(False)
                                            ' The form is shown only after it has been filled and
                                            ' unfrozen.
                                            oform.Visible = True
                                        End If
                                    End If
                                End If
                            End If
                            ' This check runs after the ChkQty branch has finished. Because it
                            ' needs ColUID ItemCode or ItemName, at most one of the two branches
                            ' acts on a single double click.
                            If oMatrix.VisualRowCount > 0 Then
                                If pVal.ColUID = "ItemCode" Or pVal.ColUID = "ItemName" Then
                                    If pVal.Row > 0 And pVal.Row <= oMatrix.VisualRowCount Then
                                        ' A row with no item code opens nothing.
                                        If Trim(oMatrix.Columns.Item("ItemCode").Cells.Item(pVal.Row).Specific.String) <> "" Then
                                            If oform.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                                                SboApplication.SetStatusBarMessage("请在确定模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                                Exit Sub
                                            End If

                                            Dim PurDoc As String = ""
                                            Dim PurLine As String = ""
                                            ' Type B takes the goods receipt from PurDoc and
                                            ' PurLine; other types take BaseEntry and BaseLine.
                                            ' The date lookup below searches OPDN with this value.
                                            If oform.Items.Item("DocType").Specific.selected.value = "B" Then
                                                PurDoc = Trim(oMatrix.Columns.Item("PurDoc").Cells.Item(pVal.Row).Specific.string)
                                                PurLine = Trim(oMatrix.Columns.Item("PurLine").Cells.Item(pVal.Row).Specific.string)
                                            Else
                                                PurDoc = Trim(oMatrix.Columns.Item("BaseEntry").Cells.Item(pVal.Row).Specific.string)
                                                PurLine = Trim(oMatrix.Columns.Item("BaseLine").Cells.Item(pVal.Row).Specific.string)
                                            End If
                                            Dim ItemCode As String = Trim(oMatrix.Columns.Item("ItemCode").Cells.Item(pVal.Row).Specific.string)
                                            Dim ItemName As String = Trim(oMatrix.Columns.Item("ItemName").Cells.Item(pVal.Row).Specific.string)
                                            ' The cell text is converted to Double implicitly.
                                            ' This value seeds the delivered quantity, the
                                            ' sampling rule and the received quantity below.
                                            Dim ChkQty As Double = (oMatrix.Columns.Item("ChkQty").Cells.Item(pVal.Row).Specific.string)
                                            Dim CardCode As String = Trim(oform.Items.Item("CardCode").Specific.string)
                                            Dim CardName As String = Trim(oform.Items.Item("CardName").Specific.string)
                                            ' ChkPDoc and ChkPLine point the inspection record
                                            ' back at this document line. The F2 grid later finds
                                            ' records by U_ChkPDoc.
                                            Dim ChkPDoc As String = Trim(oform.Items.Item("DocEntry").Specific.string)
                                            Dim ChkPLine As String = Trim(oMatrix.Columns.Item("LineId").Cells.Item(pVal.Row).Specific.string)
                                            Dim BatchNo As String = Trim(oMatrix.Columns.Item("BatchNo").Cells.Item(pVal.Row).Specific.string)


                                            ' Each double click on ItemCode or ItemName creates a
                                            ' new inspection record form. No existing record is
                                            ' looked up first.
                                            oform = FormCreate(SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.采购检验记录.xml"), FormCount, "")
                                            Form_ModuleHas.Add(pVal.FormUID, oform.UniqueID)
                                            Module_FormModuleHas.Add(oform.UniqueID, pVal.FormUID)
                                            ' Freeze stays on while the header and lines are
                                            ' filled. It is released after LoadFromDataSource at
                                            ' the end of this branch.
                                            oform.Freeze(True)
                                            oform.ReportType = "A001"
                                            Dim oDBDS_QC As SAPbouiCOM.DBDataSource
                                            Dim oDBDS_QC1 As SAPbouiCOM.DBDataSource
                                            ' @SJ_PCIR is the inspection record header, the same
                                            ' table the F2 grid queries, and @SJ_PCIR1 holds its
                                            ' inspection items.
                                            oDBDS_QC = oform.DataSources.DBDataSources.Item("@SJ_PCIR")
                                            oDBDS_QC1 = oform.DataSources.DBDataSources.Item("@SJ_PCIR1")
                                            oDBDS_QC.SetValue("U_ItemCode", 0, ItemCode)
                                            oDBDS_QC.SetValue("U_ItemName", 0, ItemName)
                                            oDBDS_QC.SetValue("U_PurDoc", 0, PurDoc)
                                            oDBDS_QC.SetValue("U_PurLine", 0, PurLine)
                                            ' U_ChkQty is the delivered quantity. U_SQty,
                                            ' U_GoodQty and U_ComQty are all derived from it
                                            ' further down.
                                            oDBDS_QC.SetValue("U_ChkQty", 0, ChkQty)

                                            ' Sample size for a delivered quantity. The first
                                            ' @SJ_PUCJ rule with U_From < qty <= U_To gives
                                            ' U_Lower when that is above zero, else U_PRT percent
                                            ' of qty. A rule flagged U_IsLower gives a floor
                                            ' worked out the same way, and the larger of the two
                                            ' is returned. With qty 200, a matching 5 percent rule
                                            ' and a floor of 20, the plan is 10 and 20 is
                                            ' returned. When no rows match at all, the result is
                                            ' 0.
                                            Strsql = "declare @cjQty as numeric(18,6),  
		@lower as numeric(18,6),   
		@planQty as numeric(18,6)   
  
set @cjQty = " & ChkQty & "   
   
select top 1 @planQty = case when isnull(U_Lower,0) >0 then  isnull(U_Lower,0) else isnull(U_PRT,0)*@cjQty/100.00 end  
from [@SJ_PUCJ] t0    
where t0.U_From < @cjQty and t0.U_To >= @cjQty   
   
select top 1 @lower = case when isnull(U_Lower,0) >0 then  isnull(U_Lower,0) else isnull(U_PRT,0)*@cjQty/100.00 end  
from [@SJ_PUCJ] t0   
where U_IsLower = 'Y'   
   
if isnull(@planQty,0) >= isnull(@lower,0)   
select isnull(@planQty,0)   
else   
select isnull(@lower,0)  "

                                            Dim RecordSet2 As System.Data.DataRow()
                                            ' The script is sent as one batch. Its assignments
                                            ' return no rows, and the final IF/ELSE SELECT returns
                                            ' one row with one value, which is read below as
                                            ' RecordSet2(0)(0).
                                            RecordSet2 = Get_DataRow(Strsql, Connection, "")
                                            If RecordSet2.Length > 0 Then
                                                ' Zero means no rule applied, so the whole delivered
                                                ' quantity is sampled. Otherwise the sample is
                                                ' capped at ChkQty: delivered 8 against a rule of 20
                                                ' samples 8, and delivered 200 samples 20. The good
                                                ' quantity always starts equal to the sample.
                                                If RecordSet2(0)(0) = 0 Then
                                                    SboApplication.SetStatusBarMessage("无法获取抽检规则，默认抽检数量与送检数量相同!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                                    oDBDS_QC.SetValue("U_SQty", 0, ChkQty)
                                                    oDBDS_QC.SetValue("U_GoodQty", 0, ChkQty)
                                                Else
                                                    If ChkQty < CDbl(RecordSet2(0)(0)) Then
                                                        oDBDS_QC.SetValue("U_SQty", 0, ChkQty)
                                                        oDBDS_QC.SetValue("U_GoodQty", 0, ChkQty)
                                                    Else
                                                        oDBDS_QC.SetValue("U_SQty", 0, CDbl(RecordSet2(0)(0)))
                                                        oDBDS_QC.SetValue("U_GoodQty", 0, CDbl(RecordSet2(0)(0)))
                                                    End If

                                                End If

                                            Else
                                                ' An empty result is treated the same as a zero
                                                ' rule.
                                                SboApplication.SetStatusBarMessage("无法获取抽检规则，默认抽检数量与送检数量相同!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                                oDBDS_QC.SetValue("U_SQty", 0, ChkQty)
                                                oDBDS_QC.SetValue("U_GoodQty", 0, ChkQty)
                                            End If


                                            ' New records start as fully passed: pass rate 100,
                                            ' good quantity equal to the sample, and received
                                            ' quantity equal to ChkQty.
                                            oDBDS_QC.SetValue("U_PassRate", 0, 100)
                                            ' Supplier code and name come from this form's header,
                                            ' not from the row.
                                            oDBDS_QC.SetValue("U_CardCode", 0, CardCode)
                                            oDBDS_QC.SetValue("U_CardName", 0, CardName)
                                            oDBDS_QC.SetValue("U_ChkPDoc", 0, ChkPDoc)
                                            oDBDS_QC.SetValue("U_ChkPLine", 0, ChkPLine)
                                            oDBDS_QC.SetValue("U_BatchNo", 0, BatchNo)
                                            oDBDS_QC.SetValue("U_ComQty", 0, ChkQty)
                                            ' A failure to set U_PvalRow is ignored.
                                            Try
                                                oDBDS_QC.SetValue("U_PvalRow", 0, pVal.Row)
                                            Catch ex As Exception
                                            End Try
                                            '获取当前时间
                                            Dim NowDate As String = Get_NowDate(Connection)
                                            Dim NowUser As String = SboApplication.Company.UserName
                                            Set_ItemValue_DBS("U_PrtDate", oform, NowDate, "@SJ_PCIR", "WL_XL")
                                            Set_ItemValue_DBS("U_DocUser", oform, NowUser, "@SJ_PCIR", "WL_XL")


                                            ' U_ChkTime is HHmm, zero-padded: 9:05 gives 0905.
                                            ' NowDate and NowUser are reused here for hour and
                                            ' minute, which works only because the date and user
                                            ' were already written above.
                                            If Len(CStr(Now.Hour)) = 1 Then
                                                NowDate = "0" & Now.Hour
                                            Else
                                                NowDate = Now.Hour
                                            End If

                                            If Len(CStr(Now.Minute)) = 1 Then
                                                NowUser = "0" & Now.Minute
                                            Else
                                                NowUser = Now.Minute
                                            End If

                                            ' Hour 14 and minute 7 become "14" and "07", which are
                                            ' stored as 1407.
                                            oDBDS_QC.SetValue("U_ChkTime", 0, NowDate & NowUser)

                                            ' The receipt header is looked up by the PurDoc chosen
                                            ' above. For type B rows the PurDoc column, and for
                                            ' other types the BaseEntry column, must hold an OPDN
                                            ' DocEntry for the dates to be filled.
                                            Strsql = "SELECT DocDate FROM OPDN  WHERE DocEntry  = '" & SqlText(PurDoc) & "'"
                                            RecordSet = Get_DataRow(Strsql, Connection, "")
                                            If RecordSet.Length > 0 Then
                                                ' DBDataSource takes dates as yyyyMMdd strings. Both
                                                ' the check date and the stock-in date default to
                                                ' the receipt's DocDate, and no OPDN row leaves them
                                                ' empty.
                                                oDBDS_QC.SetValue("U_ChkDate", 0, CDate(RecordSet(0)(0)).ToString("yyyyMMdd"))
                                                oDBDS_QC.SetValue("U_ItemInDt", 0, CDate(RecordSet(0)(0)).ToString("yyyyMMdd"))
                                            End If

                                            '生成检验项目,获取该物料指定检验项目
                                            oMatrix = oform.Items.Item("Mat1").Specific
                                            ' Inspection template lookup in three tiers, where the
                                            ' first hit wins. First, a template for this exact
                                            ' item. Next, one whose U_ItemType and U_InspeGrop
                                            ' match the item's U_CateA and item group. Last, one
                                            ' for the item group with type 全部. Within a tier, only
                                            ' the first DocEntry is used.
                                            Strsql = "IF EXISTS(SELECT TOP 1 1 FROM [@SJ_QC0] WHERE U_ItemCode = '" & SqlText(ItemCode) & "') 
	SELECT	ISNULL(t2.U_DetePro,'') 检验代码,
			ISNULL(t2.U_DeteType,'') 检验类别,
			ISNULL(t2.U_DeteName,'') 检验内容,
			ISNULL(t2.U_DeteDesc,'') 技术要求,
			ISNULL(t2.U_FieldType,'') 结果确认方式 ,   
			ISNULL(t2.U_Default,'') AS 默认值   
	FROM [@SJ_QC0] t1 left join [@SJ_QC01] t2 on t1.DocEntry = t2.DocEntry 
	WHERE T2.DocEntry = (SELECT TOP 1 DocEntry FROM [@SJ_QC0] WHERE U_ItemCode  = N'" & SqlText(ItemCode) & "') 
ELSE IF EXISTS(	SELECT TOP 1 1 
				FROM [@SJ_QC0] T0 LEFT JOIN OITM T1 ON T0.U_InspeGrop = T1.ItmsGrpCod AND T0.U_ItemType = T1.U_CateA 
				WHERE T1.ItemCode  = '" & SqlText(ItemCode) & "')
	SELECT	ISNULL(t2.U_DetePro,'')   AS 检验代码,
			ISNULL(t2.U_DeteType,'')  AS 检验类别,
			ISNULL(t2.U_DeteName,'')  AS 检验内容,
			ISNULL(t2.U_DeteDesc,'')  AS 技术要求,
			ISNULL(t2.U_FieldType,'') AS 结果确认方式,   
			ISNULL(t2.U_Default,'') AS 默认值   
	FROM [@SJ_QC0] t1 left join [@SJ_QC01] t2 on t1.DocEntry = t2.DocEntry  
	WHERE   T2.DocEntry = ( SELECT TOP 1 DocEntry   
							FROM [@SJ_QC0] T1  
							WHERE ISNULL(T1.U_ItemType,'') = (SELECT U_CateA FROM OITM WHERE ItemCode = '" & SqlText(ItemCode) & "')  
								AND  ISNULL(T1.U_InspeGrop,'') = (SELECT CAST(ItmsGrpCod as nvarchar(20)) FROM OITM WHERE ItemCode = '" & SqlText(ItemCode) & "' )  
								AND  ISNULL(T1.U_ItemType,'') <> ''  
								AND  ISNULL(T1.U_InspeGrop,'') <> '' )  
ELSE IF EXISTS(	SELECT TOP 1 1   
				FROM [@SJ_QC0] T0 LEFT JOIN OITM T1 ON T0.U_InspeGrop = T1.ItmsGrpCod AND T0.U_ItemType = N'全部'   
				WHERE T1.ItemCode  = '" & SqlText(ItemCode) & "')  
	SELECT 	ISNULL(t2.U_DetePro,'')   AS 检验代码,  
			ISNULL(t2.U_DeteType,'')  AS 检验类别,  
			ISNULL(t2.U_DeteName,'')  AS 检验内容,  
			ISNULL(t2.U_DeteDesc,'')  AS 技术要求,  
			ISNULL(t2.U_FieldType,'') AS 结果确认方式,   
			ISNULL(t2.U_Default,'') AS 默认值   
	FROM [@SJ_QC0] t1 left join [@SJ_QC01] t2 on t1.DocEntry = t2.DocEntry  
	WHERE   T2.DocEntry = ( SELECT TOP 1 DocEntry   
							FROM [@SJ_QC0] T1  
							WHERE ISNULL(T1.U_ItemType,'') = N'全部'  
								AND  ISNULL(T1.U_InspeGrop,'') = (SELECT CAST(ItmsGrpCod as nvarchar(20)) FROM OITM WHERE ItemCode = '" & SqlText(ItemCode) & "' )  
								AND  ISNULL(T1.U_ItemType,'') <> ''  
								AND  ISNULL(T1.U_InspeGrop,'') <> '' ) "

                                            Dim Index As Integer
                                            ' The IF/ELSE IF chain returns rows only from the
                                            ' first tier whose EXISTS test passes. The loop below
                                            ' reads those rows by the aliases in the SELECT lists,
                                            ' for example 检验代码 for U_DetePro.
                                            RecordSet1 = Get_DataRow(Strsql, Connection, "")
                                            ' Without a matching template the data source is not
                                            ' cleared, and the matrix is loaded with whatever the
                                            ' new form already holds.
                                            If RecordSet1.Length > 0 Then
                                                oMatrix = oform.Items.Item("Mat1").Specific
                                                ' The matrix and the line source are emptied before
                                                ' inserting, so the template items start at record
                                                ' 0.
                                                oMatrix.Clear()
                                                oDBDS_QC1.Clear()
                                                ' One record per template item, carrying its default
                                                ' value in U_Data, then one empty record at the end.
                                                For Index = 0 To RecordSet1.Length - 1
                                                    ' Record Index is inserted before its fields are
                                                    ' written. Each value is trimmed, and ISNULL in the
                                                    ' query has already turned missing fields into empty
                                                    ' strings.
                                                    oDBDS_QC1.InsertRecord(Index)
                                                    oDBDS_QC1.SetValue("U_DetePro", Index, Trim(RecordSet1(Index)("检验代码")))
                                                    oDBDS_QC1.SetValue("U_DeteName", Index, Trim(RecordSet1(Index)("检验内容")))
                                                    oDBDS_QC1.SetValue("U_DeteType", Index, Trim(RecordSet1(Index)("检验类别")))
                                                    oDBDS_QC1.SetValue("U_DeteDesc", Index, Trim(RecordSet1(Index)("技术要求")))
                                                    oDBDS_QC1.SetValue("U_FieldType", Index, Trim(RecordSet1(Index)("结果确认方式")))
                                                    oDBDS_QC1.SetValue("U_Data", Index, Trim(RecordSet1(Index)("默认值")))
                                                Next
                                                oDBDS_QC1.InsertRecord(oDBDS_QC1.Size)
                                            End If

                                            ' This runs whether or not a template was found, so
                                            ' the matrix shows whatever the line data source holds
                                            ' at this point.
                                            oMatrix.LoadFromDataSource()
                                            oform.Freeze(False)

                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                ' ItemChanged limits the refresh to real edits. Only the after pass acts, so the
                ' header values read below are already the new ones.
                Case SAPbouiCOM.BoEventTypes.et_VALIDATE
                    ' Changing the header date or time copies it to ClaimDate and ClaimTime on
                    ' every row, overwriting row values.
                    If (pVal.ItemUID = "DocDate" Or pVal.ItemUID = "DocTime") And pVal.BeforeAction = False And pVal.ItemChanged = True Then
                        Dim oMatrix As SAPbouiCOM.Matrix '声明矩阵
                        Dim RowCount As Integer
                        oMatrix = oform.Items.Item("Mat1").Specific
                        ' A start message and an end message are shown around the copy, with the
                        ' form frozen in between.
                        SboApplication.SetStatusBarMessage("开始刷新!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        oform.Freeze(True)
                        For RowCount = 1 To oMatrix.RowCount
                            ' Both columns are rewritten on each pass, so a change to DocTime
                            ' alone also rewrites ClaimDate with the current DocDate.
                            oMatrix.Columns.Item("ClaimDate").Cells.Item(RowCount).Specific.string = oform.Items.Item("DocDate").Specific.string
                            oMatrix.Columns.Item("ClaimTime").Cells.Item(RowCount).Specific.string = oform.Items.Item("DocTime").Specific.string
                        Next
                        oform.Freeze(False)
                        SboApplication.SetStatusBarMessage("刷新结束!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                    End If

                Case SAPbouiCOM.BoEventTypes.et_MATRIX_LINK_PRESSED
                    ' Link presses on the F2 grid open the inspection record for that row.
                    If pVal.BeforeAction = False Then
                        Dim oGrid As SAPbouiCOM.Grid
                        oGrid = oform.Items.Item("SGrid").Specific
                        If pVal.ColUID = "检验记录单号" And pVal.ItemUID = "SGrid" Then
                            ' F2 makes every column sortable, so the visual row is mapped back to
                            ' its DataTable row through GetDataTableRowIndex before the value is
                            ' read. A record number of 0 opens nothing.
                            If oGrid.DataTable.GetValue("检验记录单号", oGrid.GetDataTableRowIndex(pVal.Row)) <> 0 Then
                                ' The record is opened by the DocNum in the 检验记录单号 column. This
                                ' form is not added to Form_ModuleHas, so the check at the top of
                                ' ItemEvent does not hold this form's events while it is open.
                                oform = FormCreate_Mgs(SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.采购检验记录.xml"), oGrid.DataTable.GetValue("检验记录单号", oGrid.GetDataTableRowIndex(pVal.Row)), FormCount, "", "DocNum")
                                Dim oMatrix1 As SAPbouiCOM.Matrix '声明矩阵
                                oMatrix1 = oform.Items.Item("Mat1").Specific
                                ' A record with no lines goes through Menu_Add_MatrixNewRow. A
                                ' record with lines goes through Menu_Add_MatrixRow on @SJ_PCIR1
                                ' with DetePro as its column argument.
                                If oMatrix1.RowCount = 0 Then
                                    Menu_Add_MatrixNewRow("Mat1", oform)
                                Else
                                    Menu_Add_MatrixRow("@SJ_PCIR1", "Mat1", oform, "DetePro", "")
                                End If
                                oform.Visible = True
                                ' Columns are resized after the form is shown.
                                oMatrix1.AutoResizeColumns()
                            End If
                        End If
                    End If

                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    Dim oMatrix As SAPbouiCOM.Matrix '声明矩阵
                    ' Copying needs ADD mode and a chosen supplier. The order list form gets Type
                    ' S, the supplier and this form's DocType.
                    If pVal.BeforeAction = False AndAlso pVal.ItemUID = "CopyFrom" Then
                        If oform.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                            SboApplication.SetStatusBarMessage("请在添加模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        End If
                        Dim CardCode As String = ""

                        Dim DocType As String = ""
                        ' DocType and CardCode are read before the new form is created, because
                        ' oform is reassigned to the order list form further down.
                        DocType = oform.Items.Item("DocType").Specific.selected.value
                        If oform.Items.Item("CardCode").Specific.string <> "" Then
                            CardCode = oform.Items.Item("CardCode").Specific.string
                        Else
                            SboApplication.SetStatusBarMessage("请选择供应商!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        End If

                        ' From here on, oform is the order list form, and the values it gets were
                        ' captured from this form above.
                        oform = FormCreate(SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.采购订单列表.xml"), FormCount, "")
                        oform.Items.Item("Type").Specific.Select("S", SAPbouiCOM.BoSearchKey.psk_ByValue)
                        ' The link is recorded before the list's CardCode and DocType are set.
                        ' While the link exists, the check at the top of ItemEvent holds events on
                        ' this form.
                        Form_ModuleHas.Add(pVal.FormUID, oform.UniqueID)
                        Module_FormModuleHas.Add(oform.UniqueID, pVal.FormUID)
                        oform.Items.Item("CardCode").Specific.string = CardCode
                        oform.Items.Item("DocType").Specific.Select(DocType, SAPbouiCOM.BoSearchKey.psk_ByValue)

                    ElseIf pVal.ItemUID = "F1" Then

                        ' The tab buttons switch the pane, and F2 and F3 also requery. These
                        ' branches run on both the before and the after pass of the click.
                        oform.PaneLevel = 1

                    ElseIf pVal.ItemUID = "F2" Then
                        ' Pane 2 shows this document's inspection records in SGrid.
                        oform.PaneLevel = 2
                        Dim oGrid As SAPbouiCOM.Grid
                        Dim RecordSet As System.Data.DataRow()

                        ' Inspection records for this document, filtered by U_ChkPDoc against the
                        ' DocEntry item and ordered by line, item, then record.
                        Dim StrSql As String = "select t0.U_ChkPLine 送检单行号,t0.DocNum 检验记录单号,t0.U_ItemCode 物料编号,t0.U_ItemName 物料描述,t3.U_ItemGG 规格型号,t0.U_BatchNo 批次号,t0.U_ChkQty 送检数量,
	                                t0.U_SQty 抽检数量,t0.U_GoodQty 合格数,t0.U_GoodQty2 让步合格,t0.U_LQty 不合格数,t0.U_ComQty 收货数量,t0.U_PassRate 合格率,t0.U_ChkDate 检验日期,
	                                t0.U_ChkTime 检验时间,t0.U_FResult 检验结论,t0.U_BResult 备注
                                from [@SJ_PCIR] t0 left join OITM t3 on t0.U_ItemCode=t3.ItemCode
                                where t0.U_ChkPDoc='" & SqlText(oform.Items.Item("DocEntry").Specific.string) & "'
                                order by t0.U_ChkPLine,t0.U_ItemCode,t0.DocNum" & vbLf

                        ' The query runs twice. Get_DataRow first tests whether it returns any
                        ' rows, and then the DataTable runs it again to fill the grid.
                        RecordSet = Get_DataRow(StrSql, Connection, "")
                        If RecordSet.Length > 0 Then
                            oform.Freeze(True)
                            oGrid = oform.Items.Item("SGrid").Specific
                            oform.DataSources.DataTables.Item("DataTable")
                            oform.DataSources.DataTables.Item(0).ExecuteQuery(StrSql)
                            oGrid.DataTable = oform.DataSources.DataTables.Item("DataTable")
                            ' Makes the record number a link. Pressing it is handled in the
                            ' MATRIX_LINK_PRESSED case.
                            CObj(oGrid.Columns.Item("检验记录单号")).LinkedObjectType = "SJ_PCIR"
                            CObj(oGrid.Columns.Item("物料编号")).LinkedObjectType = "4"

                            ' Every column becomes sortable and read-only. Because of the sorting,
                            ' the link handler maps rows through GetDataTableRowIndex.
                            For col As Integer = 0 To oGrid.Columns.Count - 1
                                oGrid.Columns.Item(col).TitleObject.Sortable = True
                                oGrid.Columns.Item(col).Editable = False
                            Next
                            oform.Freeze(False)
                        Else
                            ' With no rows, the grid is still bound and cleared, so an earlier
                            ' document's results do not stay on screen.
                            SboApplication.SetStatusBarMessage("当前查询无数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            oGrid = oform.Items.Item("SGrid").Specific
                            oGrid.DataTable = oform.DataSources.DataTables.Item("DataTable")
                            oGrid.DataTable.Clear()
                        End If
                    ElseIf pVal.ItemUID = "F3" Then
                        ' Pane 3 shows the chosen batches in SGrid3. SGrid3 is bound to the same
                        ' DataTable as SGrid, so the table holds whichever of the two queries ran
                        ' last.
                        oform.PaneLevel = 3
                        Dim oGrid As SAPbouiCOM.Grid
                        Dim RecordSet As System.Data.DataRow()

                        ' Batches chosen per line. The qualified quantity is Quantity minus
                        ' ChkQty, with a NULL ChkQty counting as 0, e.g. 50 − 5 = 45.
                        Dim StrSql As String = "select  t2.U_PODoc 采购订单,t2.U_POLine 采购单行号, t1.ItemCode 物料编号,t4.ItemName 物料名称,t4.U_ItemGG 规格型号,t1.DistNumber 批次 ,
                                    t1.Quantity 数量,t1.Quantity-isnull(t1.ChkQty,0) 检验合格数量 ,t2.U_TWarehouse 仓库代码,t3.WhsName 仓库名称
                                from SJ_BatchSelect t1 left join [@SJ_PURC1] t2 on t1.DocEntry =t2.DocEntry and t1.LineId = t2.LineId 
                                left join OWHS t3 on t3.WhsCode =t2.U_TWarehouse 
								    left join OITM t4 on t1.ItemCode=t4.ItemCode 
                                where t1.DocType='SJ_PURC' and t2.DocEntry='" & SqlText(oform.Items.Item("DocEntry").Specific.string) & "'
                                order by t2.LineId,t2.U_ItemCode,t1.DistNumber " & vbLf

                        RecordSet = Get_DataRow(StrSql, Connection, "")
                        If RecordSet.Length > 0 Then
                            oform.Freeze(True)
                            oGrid = oform.Items.Item("SGrid3").Specific
                            oform.DataSources.DataTables.Item("DataTable")
                            oform.DataSources.DataTables.Item(0).ExecuteQuery(StrSql)
                            oGrid.DataTable = oform.DataSources.DataTables.Item("DataTable")
                            ' The order column links with object type 22, the same type the
                            ' receipt lines below use as BaseType for purchase orders.
                            CObj(oGrid.Columns.Item("采购订单")).LinkedObjectType = "22"
                            CObj(oGrid.Columns.Item("物料编号")).LinkedObjectType = "4"

                            For col As Integer = 0 To oGrid.Columns.Count - 1
                                oGrid.Columns.Item(col).TitleObject.Sortable = True
                                oGrid.Columns.Item(col).Editable = False
                            Next
                            oform.Freeze(False)
                        Else
                            SboApplication.SetStatusBarMessage("当前查询无数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            oGrid = oform.Items.Item("SGrid3").Specific
                            oGrid.DataTable = oform.DataSources.DataTables.Item("DataTable")
                            oGrid.DataTable.Clear()
                        End If

                    ElseIf pVal.BeforeAction = False AndAlso pVal.ItemUID = "Create" AndAlso oform.Items.Item("Create").Enabled Then
                        Dim oDBDS_QPR As SAPbouiCOM.DBDataSource
                        Dim Strsql As String = ""
                        Dim RecordSet As System.Data.DataRow()
                        Dim oStockInHead As SAPbobsCOM.StockTransfer
                        Dim CopyRecordSet As SAPbobsCOM.Recordset
                        Dim number As String = ""
                        Dim CheckNumber As String = ""
                        Dim CheckSchedule As String = ""
                        Dim CreateNum As String = ""
                        Dim IsOk As Boolean = False
                        ' Posting reads the saved lines from the data source and the database, so
                        ' the form must be in OK mode. A supplier code is also required, and a
                        ' missing one is reported as an empty customer code.
                        If oform.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                            SboApplication.SetStatusBarMessage("请在确定模式下操作！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        Else
                            If Trim(oform.Items.Item("CardCode").Specific.String) = "" Then
                                SboApplication.SetStatusBarMessage("客户编码不能为空，请检查！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If
                        End If
                        ' The status checks read the database rather than the form, so a status
                        ' saved after this form was loaded is also caught.
                        Strsql = "select DocEntry from  [@SJ_PURC] where   DocEntry = '" & SqlText(Trim(oform.Items.Item("DocEntry").Specific.string)) & "' AND  ISNULL(U_Status,'') = 'C' "

                        RecordSet = Get_DataRow(Strsql, Connection, "")
                        If RecordSet.Length > 0 Then
                            SboApplication.SetStatusBarMessage("当前单据已经取消，操作终止！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        End If

                        ' Y means every line has already been created or returned. The message
                        ' names receipt, transfer and return together.
                        Strsql = "select DocEntry from  [@SJ_PURC] where   DocEntry = '" & SqlText(Trim(oform.Items.Item("DocEntry").Specific.string)) & "' AND  ISNULL(U_Status,'') = 'Y' "
                        RecordSet = Get_DataRow(Strsql, Connection, "")
                        If RecordSet.Length > 0 Then
                            SboApplication.SetStatusBarMessage("当前单据内容已全部创建收货/转储/退货，操作终止！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        End If

                        ' Every chosen line must be inspected (U_IsCheck Y) before anything is
                        ' posted. The first chosen line that is still uninspected stops the
                        ' action, and its item code is shown in the message.
                        Strsql = "select TOP 1 1 VisOrder,isnull(u_itemcode,'') u_itemcode from  [@SJ_PURC1] where   DocEntry = '" & SqlText(Trim(oform.Items.Item("DocEntry").Specific.string)) & "' AND  ISNULL(U_IsCheck,'N') <> 'Y' AND ISNULL(U_Choose,'N') = 'Y' "
                        RecordSet = Get_DataRow(Strsql, Connection, "")
                        If RecordSet.Length > 0 Then
                            SboApplication.SetStatusBarMessage("行 - [" & Trim(RecordSet(0)(0)) & "] 对应物料 - [" & Trim(RecordSet(0)(1)) & "] 还未检验完成，请先检验完成或取消选中此行物料再执行此操作，操作终止！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        End If


                        ' At least one chosen, inspected line must be neither created nor
                        ' returned, or there is nothing to post.
                        Strsql = "select TOP 1 1 VisOrder from  [@SJ_PURC1] where   DocEntry = '" & SqlText(Trim(oform.Items.Item("DocEntry").Specific.string)) & "' AND  ISNULL(U_IsCheck,'N') = 'Y' AND ISNULL(U_Choose,'N') = 'Y' AND ISNULL(U_IsCreate,'N') <> 'Y'  AND ISNULL(U_IsReturn,'N') <> 'Y'  "
                        RecordSet = Get_DataRow(Strsql, Connection, "")
                        If Not RecordSet.Length > 0 Then
                            SboApplication.SetStatusBarMessage("未选中有效的未收货/转储/退货物料行，操作终止！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        End If

                        ' Type B posts a stock transfer. Types A and C post a goods receipt
                        ' against the purchase order. Any other type posts nothing.
                        If Trim(oform.Items.Item("DocType").Specific.selected.value) = "B" Then
                            ' ISNULL counts a NULL U_InQty as 0 here, so such lines also trigger
                            ' the warning below.
                            Strsql = "select DocEntry from  [@SJ_PURC1] where   DocEntry = '" & SqlText(Trim(oform.Items.Item("DocEntry").Specific.string)) & "' AND  ISNULL(U_InQty,0) = 0 AND ISNULL(U_Choose,'N') = 'Y' AND ISNULL(U_IsCreate,'N') <> 'Y'  AND ISNULL(U_IsReturn,'N') <> 'Y' "
                            RecordSet = Get_DataRow(Strsql, Connection, "")
                            If RecordSet.Length > 0 Then
                                ' Chosen lines with InQty 0 send their whole ChkQty to the
                                ' remainder warehouse, which this question warns about before
                                ' anything is posted.
                                If Set_MsgBox(SboApplication, SBOLanguage, "有收货数量为0的物料行，这部分物料将会自动转入MRB仓库，是否继续?", "Do you want to Create delivery?", "是", "否", "Yes", "No") Then
                                Else
                                    BubbleEvent = False
                                    Exit Sub
                                End If
                            Else
                                ' With no zero-quantity lines, the user confirms the inspection
                                ' result and the transfer. Declining ends the click before
                                ' anything is connected or posted.
                                If Set_MsgBox(SboApplication, SBOLanguage, "确认检验结果，并执行转储操作?", "Do you want to Create delivery?", "是", "否", "Yes", "No") Then
                                Else
                                    BubbleEvent = False
                                    Exit Sub
                                End If
                            End If

                            ' IsOk is set here and not changed again on this path, so every IsOk
                            ' guard below passes.
                            IsOk = True
                            ' SetCompany connects SboCompany, which the business objects and the
                            ' transaction below need. It is disconnected again after the posting.
                            SetCompany(True, SboApplication, SboCompany)

                            oDBDS_QPR = oform.DataSources.DBDataSources.Item("@SJ_PURC1")

                            ' CopyRecordSet comes from the same company connection as the
                            ' transfer, so its update can run inside the transaction started next.
                            oStockInHead = SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oStockTransfer)
                            CopyRecordSet = SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

                            Try
                                ' The transfer lines and the line-flag update share one DI
                                ' transaction. Any exception rolls it back in the Catch.
                                SboCompany.StartTransaction() '事务开始
                                If IsOk = True Then
                                    oStockInHead.CardCode = oform.Items.Item("CardCode").Specific.string
                                    ' Document and tax dates are today's date from the local
                                    ' clock, formatted as yyyy-MM-dd.
                                    oStockInHead.DocDate = Now.ToString("yyyy-MM-dd")
                                    oStockInHead.TaxDate = Now.ToString("yyyy-MM-dd")
                                    ' The header carries MMS_INIT.whsCodeForTest on both sides.
                                    ' Every line sets its own from and to warehouse.
                                    oStockInHead.FromWarehouse = MMS_INIT.whsCodeForTest
                                    oStockInHead.ToWarehouse = MMS_INIT.whsCodeForTest
                                End If


                                oMatrix = oform.Items.Item("Mat1").Specific
                                ' Every @SJ_PURC1 record is walked by zero-based index. The filter
                                ' on the next line skips blank records, lines with no ChkQty,
                                ' lines already created and lines not chosen.
                                For lRow As Integer = 0 To oDBDS_QPR.Size - 1
                                    If IsOk = True Then
                                        If Trim(oDBDS_QPR.GetValue("U_ItemCode", lRow)) <> "" And CDbl(oDBDS_QPR.GetValue("U_ChkQty", lRow)) > 0 And Trim(oDBDS_QPR.GetValue("U_IsCreate", lRow)) <> "Y" And Trim(oDBDS_QPR.GetValue("U_Choose", lRow)) = "Y" Then
                                            ' Type B line split. InQty moves from FWarehouse to
                                            ' TWarehouse here, and the rest of ChkQty moves to
                                            ' MWarehouse in a second line below. With ChkQty 100:
                                            ' InQty 80 gives lines of 80 and 20, InQty 0 gives
                                            ' only 100 to MWarehouse, and InQty 100 gives only
                                            ' this line. InQty above ChkQty matches neither
                                            ' branch, so the row adds no line.
                                            If CDbl(oDBDS_QPR.GetValue("U_InQty", lRow)) > 0 And CDbl(oDBDS_QPR.GetValue("U_InQty", lRow)) <= CDbl(oDBDS_QPR.GetValue("U_ChkQty", lRow)) Then
                                                ' The status bar counts rows from 1, so record 0
                                                ' shows as row 1.
                                                SboApplication.SetStatusBarMessage("正在转储第 " & lRow + 1 & " 行", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                                oStockInHead.Lines.ItemCode = Trim(oDBDS_QPR.GetValue("U_ItemCode", lRow))
                                                oStockInHead.Lines.Quantity = IIf(IsDBNull(oDBDS_QPR.GetValue("U_InQty", lRow)), 0, oDBDS_QPR.GetValue("U_InQty", lRow))
                                                oStockInHead.Lines.FromWarehouseCode = Trim(oDBDS_QPR.GetValue("U_FWarehouse", lRow))

                                                oStockInHead.Lines.WarehouseCode = Trim(oDBDS_QPR.GetValue("U_TWarehouse", lRow))
                                                ' These user fields link the transfer line back to
                                                ' this document by DocEntry, DocNum and LineId, with
                                                ' base type SJ_PURC.
                                                oStockInHead.Lines.UserFields.Fields.Item("U_BaseEntry").Value = Trim(oform.Items.Item("DocEntry").Specific.String)
                                                oStockInHead.Lines.UserFields.Fields.Item("U_BaseNum").Value = Trim(oform.Items.Item("DocNum").Specific.String)
                                                oStockInHead.Lines.UserFields.Fields.Item("U_BaseLine").Value = Trim(oDBDS_QPR.GetValue("LineId", lRow))
                                                oStockInHead.Lines.UserFields.Fields.Item("U_BaseType").Value = "SJ_PURC"

                                                ' For batch items, batches come from SJ_BatchSelect
                                                ' with Quantity − ChkQty each. One batch row and one
                                                ' bin allocation are added per SJ_BatchSelect row,
                                                ' inside the check that the target warehouse uses
                                                ' bins.
                                                If PublicClass.PublicFun.Item_IsManBtchNum(Trim(IIf(IsDBNull(oDBDS_QPR.GetValue("U_ItemCode", lRow)), 0, oDBDS_QPR.GetValue("U_ItemCode", lRow)))) = True Then
                                                    ' The query keys on this document's DocEntry and the
                                                    ' record's LineId, so only the batches picked for
                                                    ' this line are used.
                                                    Strsql = " select DistNumber,t1.Quantity-isnull(t1.ChkQty,0) ChkQty from SJ_BatchSelect t1 where DocType='SJ_PURC' and DocEntry = '" & SqlText(Trim(oform.Items.Item("DocEntry").Specific.String)) & "'  and LineId = '" & SqlText(Trim(oDBDS_QPR.GetValue("LineId", lRow))) & "' "
                                                    RecordSet = Get_DataRow(Strsql, Connection, "")
                                                    If RecordSet.Length > 0 Then
                                                        If PublicClass.PublicFun.If_WarehouseBinActivat(Trim(oDBDS_QPR.GetValue("U_TWarehouse", lRow)), "") = True Then
                                                            Dim Index As Integer
                                                            For Index = 0 To RecordSet.Length - 1
                                                                ' SetCurrentLine selects batch row Index, its fields
                                                                ' are set, and Add appends a fresh row. The bin
                                                                ' allocation below points at the same Index through
                                                                ' SerialAndBatchNumbersBaseLine.
                                                                oStockInHead.Lines.BatchNumbers.SetCurrentLine(Index)
                                                                oStockInHead.Lines.BatchNumbers.AddmisionDate = Now
                                                                oStockInHead.Lines.BatchNumbers.BatchNumber = RecordSet(Index)("DistNumber")
                                                                oStockInHead.Lines.BatchNumbers.Quantity = RecordSet(Index)("ChkQty")
                                                                oStockInHead.Lines.BatchNumbers.Add()

                                                                oStockInHead.Lines.BinAllocations.SetCurrentLine(Index)
                                                                oStockInHead.Lines.BinAllocations.BinActionType = SAPbobsCOM.BinActionTypeEnum.batToWarehouse
                                                                oStockInHead.Lines.BinAllocations.AllowNegativeQuantity = SAPbobsCOM.BoYesNoEnum.tNO
                                                                oStockInHead.Lines.BinAllocations.SerialAndBatchNumbersBaseLine = Index
                                                                ' The bin is resolved from the line's U_TLocation
                                                                ' through Get_BinAbsEntryByLocation.
                                                                oStockInHead.Lines.BinAllocations.BinAbsEntry = PublicClass.PublicFun.Get_BinAbsEntryByLocation(Trim(oDBDS_QPR.GetValue("U_TLocation", lRow)), "")
                                                                oStockInHead.Lines.BinAllocations.Quantity = RecordSet(Index)("ChkQty")
                                                                oStockInHead.Lines.BinAllocations.Add()
                                                            Next
                                                        End If
                                                    End If

                                                Else
                                                    ' A non-batch item gets one bin allocation of InQty
                                                    ' at U_TLocation when the target warehouse uses
                                                    ' bins.
                                                    If PublicClass.PublicFun.If_WarehouseBinActivat(Trim(oDBDS_QPR.GetValue("U_TWarehouse", lRow)), "") = True Then
                                                        oStockInHead.Lines.BinAllocations.SetCurrentLine(0)
                                                        oStockInHead.Lines.BinAllocations.BinActionType = SAPbobsCOM.BinActionTypeEnum.batToWarehouse
                                                        oStockInHead.Lines.BinAllocations.AllowNegativeQuantity = SAPbobsCOM.BoYesNoEnum.tNO
                                                        oStockInHead.Lines.BinAllocations.SerialAndBatchNumbersBaseLine = 0
                                                        oStockInHead.Lines.BinAllocations.BinAbsEntry = PublicClass.PublicFun.Get_BinAbsEntryByLocation(Trim(oDBDS_QPR.GetValue("U_TLocation", lRow)), "")
                                                        oStockInHead.Lines.BinAllocations.Quantity = IIf(IsDBNull(oDBDS_QPR.GetValue("U_InQty", lRow)), 0, oDBDS_QPR.GetValue("U_InQty", lRow))
                                                        oStockInHead.Lines.BinAllocations.Add()
                                                    End If
                                                End If

                                                oStockInHead.Lines.UserFields.Fields.Item("U_BaseEntry").Value = Trim(oform.Items.Item("DocEntry").Specific.String)
                                                oStockInHead.Lines.UserFields.Fields.Item("U_BaseNum").Value = Trim(oform.Items.Item("DocNum").Specific.String)
                                                oStockInHead.Lines.UserFields.Fields.Item("U_BaseLine").Value = Trim(oDBDS_QPR.GetValue("LineId", lRow))
                                                oStockInHead.Lines.UserFields.Fields.Item("U_BaseType").Value = "SJ_PURC"
                                                ' The LineId of each line added is collected for the
                                                ' flag update after the transfer is added. For
                                                ' example, LineIds 3 and 5 give "3,5,".
                                                CheckSchedule = CheckSchedule & Trim(oDBDS_QPR.GetValue("LineId", lRow)) & ","
                                                ' Lines.Add closes the current transfer line and
                                                ' starts a new one, so the remainder block below
                                                ' writes into a fresh line.
                                                oStockInHead.Lines.Add()
                                            End If

                                            ' Remainder line of ChkQty − InQty, e.g. 100 − 80 =
                                            ' 20, into MWarehouse at U_MLocation.
                                            If CDbl(oDBDS_QPR.GetValue("U_InQty", lRow)) < CDbl(oDBDS_QPR.GetValue("U_ChkQty", lRow)) Then
                                                oStockInHead.Lines.ItemCode = Trim(oDBDS_QPR.GetValue("U_ItemCode", lRow))
                                                oStockInHead.Lines.Quantity = CDbl(IIf(IsDBNull(oDBDS_QPR.GetValue("U_ChkQty", lRow)), 0, oDBDS_QPR.GetValue("U_ChkQty", lRow))) - CDbl(IIf(IsDBNull(oDBDS_QPR.GetValue("U_InQty", lRow)), 0, oDBDS_QPR.GetValue("U_InQty", lRow)))
                                                oStockInHead.Lines.FromWarehouseCode = Trim(oDBDS_QPR.GetValue("U_FWarehouse", lRow))
                                                oStockInHead.Lines.WarehouseCode = Trim(oDBDS_QPR.GetValue("U_MWarehouse", lRow))

                                                If PublicClass.PublicFun.Item_IsManBtchNum(Trim(IIf(IsDBNull(oDBDS_QPR.GetValue("U_ItemCode", lRow)), 0, oDBDS_QPR.GetValue("U_ItemCode", lRow)))) = True Then
                                                    Strsql = " select DistNumber,t1.Quantity-isnull(t1.ChkQty,0) ChkQty from SJ_BatchSelect t1 where DocType='SJ_PURC' and DocEntry = '" & SqlText(Trim(oform.Items.Item("DocEntry").Specific.String)) & "'  and LineId = '" & SqlText(Trim(oDBDS_QPR.GetValue("LineId", lRow))) & "' "
                                                    RecordSet = Get_DataRow(Strsql, Connection, "")
                                                    If RecordSet.Length > 0 Then
                                                        If PublicClass.PublicFun.If_WarehouseBinActivat(Trim(oDBDS_QPR.GetValue("U_TWarehouse", lRow)), "") = True Then
                                                            Dim Index As Integer
                                                            For Index = 0 To RecordSet.Length - 1
                                                                oStockInHead.Lines.BatchNumbers.SetCurrentLine(Index)
                                                                oStockInHead.Lines.BatchNumbers.AddmisionDate = Now
                                                                oStockInHead.Lines.BatchNumbers.BatchNumber = RecordSet(Index)("DistNumber")
                                                                oStockInHead.Lines.BatchNumbers.Quantity = RecordSet(Index)("ChkQty")
                                                                oStockInHead.Lines.BatchNumbers.Add()

                                                                oStockInHead.Lines.BinAllocations.SetCurrentLine(Index)
                                                                oStockInHead.Lines.BinAllocations.BinActionType = SAPbobsCOM.BinActionTypeEnum.batToWarehouse
                                                                oStockInHead.Lines.BinAllocations.AllowNegativeQuantity = SAPbobsCOM.BoYesNoEnum.tNO
                                                                oStockInHead.Lines.BinAllocations.SerialAndBatchNumbersBaseLine = Index
                                                                oStockInHead.Lines.BinAllocations.BinAbsEntry = PublicClass.PublicFun.Get_BinAbsEntryByLocation(Trim(oDBDS_QPR.GetValue("U_TLocation", lRow)), "")
                                                                oStockInHead.Lines.BinAllocations.Quantity = RecordSet(Index)("ChkQty")
                                                                oStockInHead.Lines.BinAllocations.Add()
                                                            Next
                                                        End If
                                                    End If
                                                Else
                                                    ' For non-batch items, the remainder bin comes from
                                                    ' U_MLocation when U_MWarehouse uses bins.
                                                    If PublicClass.PublicFun.If_WarehouseBinActivat(Trim(oDBDS_QPR.GetValue("U_MWarehouse", lRow)), "") = True Then
                                                        oStockInHead.Lines.BinAllocations.SetCurrentLine(0)
                                                        oStockInHead.Lines.BinAllocations.BinActionType = SAPbobsCOM.BinActionTypeEnum.batToWarehouse
                                                        oStockInHead.Lines.BinAllocations.AllowNegativeQuantity = SAPbobsCOM.BoYesNoEnum.tNO
                                                        oStockInHead.Lines.BinAllocations.SerialAndBatchNumbersBaseLine = 0
                                                        oStockInHead.Lines.BinAllocations.BinAbsEntry = PublicClass.PublicFun.Get_BinAbsEntryByLocation(Trim(oDBDS_QPR.GetValue("U_MLocation", lRow)), "")
                                                        oStockInHead.Lines.BinAllocations.Quantity = CDbl(IIf(IsDBNull(oDBDS_QPR.GetValue("U_ChkQty", lRow)), 0, oDBDS_QPR.GetValue("U_ChkQty", lRow))) - CDbl(IIf(IsDBNull(oDBDS_QPR.GetValue("U_InQty", lRow)), 0, oDBDS_QPR.GetValue("U_InQty", lRow)))
                                                        oStockInHead.Lines.BinAllocations.Add()
                                                    End If

                                                End If


                                                oStockInHead.Lines.UserFields.Fields.Item("U_BaseEntry").Value = Trim(oform.Items.Item("DocEntry").Specific.String)
                                                oStockInHead.Lines.UserFields.Fields.Item("U_BaseNum").Value = Trim(oform.Items.Item("DocNum").Specific.String)
                                                oStockInHead.Lines.UserFields.Fields.Item("U_BaseLine").Value = Trim(oDBDS_QPR.GetValue("LineId", lRow))
                                                oStockInHead.Lines.UserFields.Fields.Item("U_BaseType").Value = "SJ_PURC"
                                                ' A row that produced both lines adds its LineId
                                                ' twice, for example "4,4,", and the IN list below
                                                ' accepts the duplicate.
                                                CheckSchedule = CheckSchedule & Trim(oDBDS_QPR.GetValue("LineId", lRow)) & ","
                                                oStockInHead.Lines.Add()
                                            End If
                                        End If
                                    End If
                                Next
                                ' The trailing '' closes the list after the last comma, so "3,5,"
                                ' becomes (3,5,''). When no lines were added, the list is ('').
                                CheckSchedule = "(" & CheckSchedule & "'')"
                                If IsOk = True Then
                                    ' Add returns 0 on success. Any other value reads the DI error
                                    ' through GetLastError and shows it in a message box.
                                    If oStockInHead.Add() <> 0 Then
                                        Dim errcode As Integer
                                        Dim errmsg As String = ""
                                        SboCompany.GetLastError(errcode, errmsg)
                                        Dim msg As String = ""
                                        SboApplication.MessageBox("添加库存转储单\采购退货单 失败！" & errmsg, 1, "Ok", "", "")
                                        Exit Sub
                                    Else
                                        Dim StrSql1 As String = ""
                                        Dim StrSqlU As String = ""
                                        SboCompany.GetNewObjectCode(CreateNum)
                                        ' GetNewObjectCode returns the key of the transfer just
                                        ' added. It is written to U_STDoc on every listed line,
                                        ' together with U_IsCreate Y.
                                        StrSql1 = " update [@SJ_purc1] set u_iscreate = N'Y',U_STDoc = '" & SqlText(CreateNum) & "' where   docentry = '" & SqlText(Trim(oform.Items.Item("DocEntry").Specific.string)) & "' and LineId in " & CheckSchedule & " "
                                        StrSqlU = StrSqlU & "   IF EXISTS(SELECT TOP 1 1  FROM [@SJ_PURC1] WHERE DocEntry = '" & SqlText(Trim(oform.Items.Item("DocEntry").Specific.string)) & "' AND ISNULL(U_IsCreate,'N') <> N'N' AND ISNULL(U_IsReturn,'N') <> N'N')  " & vbLf & "SELECT 'TRUE'  " & vbLf & "ELSE  " & vbLf & "SELECT 'FALSE' "
                                        ' The header becomes Y only when no line is left with both
                                        ' U_IsCreate and U_IsReturn at N, so unchosen lines keep
                                        ' the document open.
                                        StrSqlU = StrSqlU & "IF NOT EXISTS(SELECT TOP 1 1  FROM [@SJ_PURC1] WHERE DocEntry = '" & SqlText(Trim(oform.Items.Item("DocEntry").Specific.string)) & "' AND ISNULL(U_IsCreate,'N') = N'N'  AND ISNULL(U_IsReturn,'N') = N'N') " & vbLf & "UPDATE [@SJ_PURC] SET U_Status = 'Y' WHERE DocEntry = '" & SqlText(Trim(oform.Items.Item("DocEntry").Specific.string)) & "' "
                                        ' This update goes through the DI recordset, so it belongs
                                        ' to the transaction started above and is committed
                                        ' together with the transfer.
                                        CopyRecordSet.DoQuery(StrSql1 & StrSqlU) '更新采购送验单行的创建状态
                                        ' The commit makes the transfer and the flag and status
                                        ' updates permanent together.
                                        SboCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit)
                                        SboApplication.SetStatusBarMessage("添加库存转储单 成功！", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                    End If
                                End If
                            Catch ex As Exception
                                ' An exception inside the Try rolls back the transfer together
                                ' with the recordset updates and shows the exception message.
                                SboCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                                SboApplication.MessageBox("添加库存转储单 失败！" & ex.Message, 1, "Ok", "", "")

                                Exit Sub
                            End Try
                            ' Each posting connects through SetCompany and disconnects here,
                            ' leaving SboCompany Nothing until the next posting connects again.
                            If SboCompany.Connected Then
                                SboCompany.Disconnect()
                            End If
                            SboCompany = Nothing
                            GC.Collect() '回收内存
                            Try
                                ' Reloads the document so the new flags and status show: find
                                ' mode, DocNum restored, then item 1 runs the search. Focus moves
                                ' to WL_XL before DocNum is disabled, because the item holding
                                ' focus cannot be disabled.
                                oform.Freeze(True)
                                Dim DocNum As String
                                DocNum = oform.Items.Item("DocNum").Specific.string
                                oform.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE
                                oform.Items.Item("DocNum").Enabled = True
                                oform.Items.Item("DocNum").Specific.string = DocNum
                                oform.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                oform.Items.Item("DocNum").Enabled = False
                                oform.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            Catch ex As Exception
                            Finally
                                oform.Freeze(False)
                            End Try
                        ElseIf Trim(oform.Items.Item("DocType").Specific.selected.value) = "A" Or Trim(oform.Items.Item("DocType").Specific.selected.value) = "C" Then
                            Dim SetPrit As Boolean = False

                            ' Declining the confirmation ends the click before any connection is
                            ' opened.
                            If Set_MsgBox(SboApplication, SBOLanguage, "确认检验结果，并执行收货操作?", "Do you want to Create delivery?", "是", "否", "Yes", "No") Then
                            Else
                                BubbleEvent = False
                                Exit Sub
                            End If
                            SetPrit = True
                            ' As on the transfer path, SboCompany is connected here and
                            ' disconnected after the posting.
                            SetCompany(True, SboApplication, SboCompany)
                            Dim oDocuments As SAPbobsCOM.Documents
                            ' oPurchaseDeliveryNotes is the DI object for purchase goods receipts.
                            oDocuments = SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oPurchaseDeliveryNotes)
                            oDBDS_QPR = oform.DataSources.DBDataSources.Item("@SJ_PURC1")
                            Try
                                SboCompany.StartTransaction()
                                If SetPrit = True Then
                                    oDocuments.CardCode = oform.Items.Item("CardCode").Specific.string
                                    oDocuments.DocDate = Now.ToString("yyyy-MM-dd")
                                    oDocuments.TaxDate = Now.ToString("yyyy-MM-dd")
                                    ' Document, tax and due dates are all set to today's date from
                                    ' the local clock.
                                    oDocuments.DocDueDate = Now.ToString("yyyy-MM-dd")
                                End If
                                oMatrix = oform.Items.Item("Mat1").Specific
                                For lRow As Integer = 0 To oDBDS_QPR.Size - 1
                                    If SetPrit = True Then
                                        ' This is the same line filter as on the transfer path: an
                                        ' item code, a positive ChkQty, not yet created, and
                                        ' chosen.
                                        If Trim(oDBDS_QPR.GetValue("U_ItemCode", lRow)) <> "" And CDbl(oDBDS_QPR.GetValue("U_ChkQty", lRow)) > 0 And Trim(oDBDS_QPR.GetValue("U_IsCreate", lRow)) <> "Y" And Trim(oDBDS_QPR.GetValue("U_Choose", lRow)) = "Y" Then
                                            ' Receipt lines are based on the purchase order line
                                            ' (BaseType 22) and take GoodQty into TWarehouse. A
                                            ' row with GoodQty 0 or above ChkQty adds no line.
                                            If CDbl(oDBDS_QPR.GetValue("U_GoodQty", lRow)) > 0 And CDbl(oDBDS_QPR.GetValue("U_GoodQty", lRow)) <= CDbl(oDBDS_QPR.GetValue("U_ChkQty", lRow)) Then
                                                SboApplication.SetStatusBarMessage("正在收货第 " & lRow + 1 & " 行", SAPbouiCOM.BoMessageTime.bmt_Short, False)

                                                ' BaseEntry and BaseLine come from U_PODoc and
                                                ' U_POLine, so each receipt line is based on that
                                                ' purchase order line.
                                                oDocuments.Lines.BaseEntry = Trim(oDBDS_QPR.GetValue("U_PODoc", lRow))
                                                oDocuments.Lines.BaseLine = Trim(oDBDS_QPR.GetValue("U_POLine", lRow))
                                                oDocuments.Lines.BaseType = 22 '采购订单
                                                oDocuments.Lines.ItemCode = Trim(oDBDS_QPR.GetValue("U_ItemCode", lRow))
                                                ' The received quantity is the inspected good
                                                ' quantity, not ChkQty.
                                                oDocuments.Lines.Quantity = IIf(IsDBNull(oDBDS_QPR.GetValue("U_GoodQty", lRow)), 0, oDBDS_QPR.GetValue("U_GoodQty", lRow))
                                                oDocuments.Lines.WarehouseCode = Trim(oDBDS_QPR.GetValue("U_TWarehouse", lRow))

                                                oDocuments.Lines.UserFields.Fields.Item("U_BaseEntry").Value = Trim(oform.Items.Item("DocEntry").Specific.String)
                                                oDocuments.Lines.UserFields.Fields.Item("U_BaseNum").Value = Trim(oform.Items.Item("DocNum").Specific.String)
                                                oDocuments.Lines.UserFields.Fields.Item("U_BaseLine").Value = Trim(oDBDS_QPR.GetValue("LineId", lRow))
                                                oDocuments.Lines.UserFields.Fields.Item("U_BaseType").Value = "SJ_PURC"

                                                ' For batch items, the base order line's NumPerMsr
                                                ' is fetched first, and then the batches chosen for
                                                ' this document line.
                                                If PublicClass.PublicFun.Item_IsManBtchNum(Trim(IIf(IsDBNull(oDBDS_QPR.GetValue("U_ItemCode", lRow)), 0, oDBDS_QPR.GetValue("U_ItemCode", lRow)))) = True Then
                                                    Strsql = "select t0.NumPerMsr from POR1 t0 where t0.DocEntry='" & SqlText(Trim(oDBDS_QPR.GetValue("U_PODoc", lRow))) & "' and t0.LineNum='" & SqlText(Trim(oDBDS_QPR.GetValue("U_POLine", lRow))) & "' "
                                                    RecordSet = Get_DataRow(Strsql, Connection, "")
                                                    ' The base order line's NumPerMsr scales each batch
                                                    ' quantity: a remainder of 5 with NumPerMsr 12 gives
                                                    ' 60. If the order line is not found, the empty
                                                    ' result makes this index throw, and the Catch rolls
                                                    ' the receipt back.
                                                    Dim NumPerMsr As Double = RecordSet(0)(0)
                                                    Strsql = " select DistNumber,t1.Quantity-isnull(t1.ChkQty,0) ChkQty from SJ_BatchSelect t1 where DocType='SJ_PURC' and  DocEntry = '" & SqlText(Trim(oform.Items.Item("DocEntry").Specific.String)) & "'  and LineId = '" & SqlText(Trim(oDBDS_QPR.GetValue("LineId", lRow))) & "' "
                                                    RecordSet = Get_DataRow(Strsql, Connection, "")
                                                    If RecordSet.Length > 0 Then
                                                        Dim Index As Integer
                                                        For Index = 0 To RecordSet.Length - 1
                                                            ' Each batch is filled and then appended with Add.
                                                            ' This path sets no bin allocations.
                                                            oDocuments.Lines.BatchNumbers.AddmisionDate = Now
                                                            oDocuments.Lines.BatchNumbers.BatchNumber = RecordSet(Index)("DistNumber")
                                                            oDocuments.Lines.BatchNumbers.Quantity = RecordSet(Index)("ChkQty") * NumPerMsr
                                                            oDocuments.Lines.BatchNumbers.Add()
                                                        Next
                                                    End If
                                                End If
                                                ' LineIds are collected as on the transfer path, for
                                                ' the U_PurDoc and U_IsCreate update below.
                                                CheckSchedule = CheckSchedule & Trim(oDBDS_QPR.GetValue("LineId", lRow)) & ","
                                                oDocuments.Lines.Add()
                                            End If
                                        End If
                                    End If
                                Next
                                ' Same list format as the transfer path, e.g. (4,7,'').
                                CheckSchedule = "(" & CheckSchedule & "'')"
                                If SetPrit = True Then
                                    ' A nonzero result from Add reads the DI error and shows it in
                                    ' a message box.
                                    If oDocuments.Add() <> 0 Then
                                        Dim errcode As Integer
                                        Dim errmsg As String = ""
                                        SboCompany.GetLastError(errcode, errmsg)
                                        Dim msg As String = ""
                                        SboApplication.MessageBox("添加采购收货单 失败！" & errmsg, 1, "Ok", "", "")

                                        Exit Sub
                                    Else
                                        Dim StrSql1 As String = ""
                                        SboCompany.GetNewObjectCode(CreateNum)
                                        ' The new receipt's key is written to U_PurDoc on every
                                        ' listed line, together with U_IsCreate Y.
                                        StrSql1 = " update [@SJ_purc1] set u_iscreate = N'Y',U_PurDoc = '" & SqlText(CreateNum) & "' where   docentry = '" & SqlText(Trim(oform.Items.Item("DocEntry").Specific.string)) & "' and LineId in " & CheckSchedule & " "
                                        ' The header is set to Y only when no line is left with both
                                        ' U_IsCreate and U_IsReturn at N.
                                        StrSql1 = StrSql1 & " IF NOT EXISTS(SELECT TOP 1 1  FROM [@SJ_PURC1] WHERE DocEntry = '" & SqlText(Trim(oform.Items.Item("DocEntry").Specific.string)) & "' AND ISNULL(U_IsCreate,'N') = N'N'  AND ISNULL(U_IsReturn,'N') = N'N') " & vbLf & "UPDATE [@SJ_PURC] SET U_Status = 'Y' WHERE DocEntry = '" & SqlText(Trim(oform.Items.Item("DocEntry").Specific.string)) & "' "
                                        ' This update runs through Get_DataRow on Connection, not
                                        ' through the DI recordset used on the transfer path.
                                        RecordSet = Get_DataRow(StrSql1, Connection, "") '更新采购送验单行的创建状态
                                        ' The commit ends the DI transaction around the receipt.
                                        SboCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit)
                                        SboApplication.SetStatusBarMessage("添加采购收货单 成功！", SAPbouiCOM.BoMessageTime.bmt_Short, False)

                                    End If
                                End If
                            Catch ex As Exception
                                ' An exception rolls back the receipt and shows the error message.
                                SboCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                                SboApplication.MessageBox("添加采购收货单 失败！" & ex.Message, 1, "Ok", "", "")
                                Exit Sub
                            End Try
                            If SboCompany.Connected Then
                                SboCompany.Disconnect()
                            End If
                            SboCompany = Nothing
                            GC.Collect() '回收内存
                            '更新单号更新单号
                            Try
                                ' Same reload as after a transfer, so the posted lines turn
                                ' read-only.
                                oform.Freeze(True)
                                Dim DocNum As String
                                DocNum = oform.Items.Item("DocNum").Specific.string
                                oform.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE
                                oform.Items.Item("DocNum").Enabled = True
                                oform.Items.Item("DocNum").Specific.string = DocNum
                                oform.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                oform.Items.Item("DocNum").Enabled = False
                                oform.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            Catch ex As Exception
                            Finally
                                oform.Freeze(False)
                            End Try

                        End If
                    ElseIf pVal.BeforeAction = False AndAlso pVal.ItemUID = "Mat1" Then
                        oMatrix = oform.Items.Item("Mat1").Specific
                        If pVal.Row > 0 And pVal.Row <= oMatrix.VisualRowCount Then
                            Item_Click_MatrixRow("Mat1", oform, pVal.Row)
                        End If
                    End If
                    If pVal.BeforeAction = True Then
                        ' Before saving: a posted document (U_Status Y) cannot change, and
                        ' Menu_Del_MatErrRow runs on U_ItemCode before the row checks. Every
                        ' remaining row then needs an item and a target warehouse, and at least
                        ' one row must exist.
                        If pVal.ItemUID = "1" And (oform.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE Or oform.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE) Then
                            Dim oDBDS_QP As SAPbouiCOM.DBDataSource
                            oDBDS_QP = oform.DataSources.DBDataSources.Item("@SJ_PURC")
                            If Trim(oDBDS_QP.GetValue("U_Status", 0)) = "Y" Then
                                SboApplication.SetStatusBarMessage("已经创建完成，不允许执行此操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If
                            Menu_Del_MatErrRow("Mat1", "@SJ_PURC1", oform, "U_ItemCode", "", "", "")
                            Dim RowCount As Integer
                            oMatrix = oform.Items.Item("Mat1").Specific
                            If oMatrix.VisualRowCount > 0 Then
                                For RowCount = 1 To oMatrix.VisualRowCount
                                    ' The first row with no item code stops the save with an
                                    ' empty-data message.
                                    If Trim(oMatrix.Columns.Item("ItemCode").Cells.Item(RowCount).Specific.string) = "" Then
                                        SboApplication.SetStatusBarMessage("不允许添加空数据!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                        BubbleEvent = False
                                        Exit Sub
                                    End If
                                    ' The first row without a target warehouse stops the save, and
                                    ' the message names its one-based row number.
                                    If Trim(oMatrix.Columns.Item("TWarehouse").Cells.Item(RowCount).Specific.string) = "" Then
                                        SboApplication.SetStatusBarMessage("第[" & RowCount & "]行目标仓不能为空!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                        BubbleEvent = False
                                        Exit Sub
                                    End If
                                Next
                            Else
                                ' A matrix with no visible rows is refused with the same
                                ' empty-data message.
                                SboApplication.SetStatusBarMessage("不允许添加空数据!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If
                        End If
                    End If


                Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                    Dim oMatrix As SAPbouiCOM.Matrix '声明矩阵
                    '新建状态 编辑被回填行
                    If pVal.ItemUID = "1" And pVal.BeforeAction = False And pVal.ActionSuccess And oform.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                        Set_FormData(oform)
                    ElseIf pVal.ItemUID = "1" And pVal.BeforeAction = False And pVal.ActionSuccess And oform.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                        Try
                            Dim oDBDS_QPR As SAPbouiCOM.DBDataSource
                            oMatrix = oform.Items.Item("Mat1").Specific
                            oDBDS_QPR = oform.DataSources.DBDataSources.Item("@SJ_PURC1")
                            oform.Freeze(True)
                            ' Focus moves to WL_XL before Create and the matrix cells change
                            ' state.
                            oform.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            Dim strSql As String = ""
                            strSql = "SELECT ISNULL(U_PurStor,'N') FROM OUSR WHERE USER_CODE = N'" & SqlText(Trim(sSysUserName)) & "' "
                            RecordSet = Get_DataRow(strSql, Connection, "")
                            If RecordSet.Length > 0 Then
                                If Trim(RecordSet(0)(0)) = "N" Then
                                    oform.Items.Item("Create").Enabled = False
                                Else
                                    oform.Items.Item("Create").Enabled = True
                                End If
                            End If
                            If oMatrix.VisualRowCount > 0 Then
                                Dim row As Integer
                                For row = 1 To oMatrix.VisualRowCount
                                    If Trim(oDBDS_QPR.GetValue("U_IsCreate", row - 1)) = "Y" Or Trim(oDBDS_QPR.GetValue("U_IsReturn", row - 1)) = "Y" Then
                                        oMatrix.CommonSetting.SetRowEditable(row, False)
                                    Else
                                        oMatrix.CommonSetting.SetCellEditable(row, 1, True)
                                        oMatrix.CommonSetting.SetCellEditable(row, 10, True)
                                    End If
                                Next
                            End If
                        Catch ex As Exception
                        Finally
                            oform.Freeze(False)
                        End Try
                    End If
                Case SAPbouiCOM.BoEventTypes.et_MATRIX_COLLAPSE_PRESSED

            End Select
        Catch ex As Exception
            ' Any exception that escapes the cases is shown in full through ToString, as an error
            ' message.
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub
    ''' <summary>
    ''' Handles menu events on both passes, and each branch checks BeforeAction itself.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        ' Menu events carry no form id, so the active form is used, and every branch assumes it is
        ' this form type.
        Dim oform As SAPbouiCOM.Form = SboApplication.Forms.ActiveForm

        ' On the before pass of menu 6913, the active form is passed to Hide_UFormItem before the
        ' menu's own action runs.
        If pVal.MenuUID = "6913" Then
            If pVal.BeforeAction Then
                Hide_UFormItem(SboApplication, oform)
            End If
        End If

        '本菜单处理添加/查找模式
        If (pVal.MenuUID = "1288" Or pVal.MenuUID = "1289" Or pVal.MenuUID = "1290" Or pVal.MenuUID = "1291") And pVal.BeforeAction = False Then
            ' Record navigation re-enables the Add and Find menus, locks DocNum, Status and
            ' PrtDate in OK mode, and shows the first pane.
            Try
                oform.Freeze(True)
                ' Navigation lands on a stored record, so both the Add and Find menus are enabled.
                oform.EnableMenu("1282", True)
                oform.EnableMenu("1281", True)
                If oform.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                    ' Focus leaves these fields before they are disabled.
                    oform.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                    oform.Items.Item("DocNum").Enabled = False
                    oform.Items.Item("Status").Enabled = False
                    oform.Items.Item("PrtDate").Enabled = False
                End If
                oform.PaneLevel = 1
            Catch ex As Exception
            Finally
                oform.Freeze(False)
            End Try

        ElseIf pVal.MenuUID = "1282" And pVal.BeforeAction = False Then
            '添加模式
            Try
                oform.Freeze(True)
                ' In add mode the Add menu is disabled, defaults are filled, and the key and
                ' status fields are locked.
                oform.EnableMenu("1282", False)
                oform.EnableMenu("1281", True)
                ' Set_FormData fills the print date, the user, the Create state and the supplier
                ' groups for the new document.
                Set_FormData(oform)
                If oform.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                    oform.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                    oform.Items.Item("DocNum").Enabled = False
                    oform.Items.Item("Status").Enabled = False
                    oform.Items.Item("PrtDate").Enabled = False
                End If
            Catch ex As Exception
            Finally
                oform.Freeze(False)
            End Try

        ElseIf pVal.MenuUID = "1281" And pVal.BeforeAction = False Then
            '查找模式
            Try
                oform.Freeze(True)
                ' Add stays available while Find is disabled, because the form is already in find
                ' mode.
                oform.EnableMenu("1282", True)
                ' Find mode unlocks DocNum, Status and PrtDate so they can serve as search values.
                oform.EnableMenu("1281", False)
                If oform.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE Then
                    oform.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                    oform.Items.Item("DocNum").Enabled = True
                    oform.Items.Item("Status").Enabled = True
                    oform.Items.Item("PrtDate").Enabled = True
                End If
            Catch ex As Exception
            Finally
                oform.Freeze(False)
            End Try

        ElseIf pVal.MenuUID = "1292" And pVal.BeforeAction = False Then '新行 
            oform = SboApplication.Forms.ActiveForm
            ' A row is added to Mat1 through Menu_Add_MatrixRow, with no data source name and with
            ' DetePro as the column argument.
            Menu_Add_MatrixRow("", "Mat1", oform, "DetePro", "")
        ElseIf pVal.MenuUID = "1293" Then '删除行
            If pVal.BeforeAction = False Then
                ' Outside add mode, once the row is deleted, the form is saved at once by
                ' pressing item 1, so a deletion is not left pending.
                If oform.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then oform.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
            ElseIf pVal.BeforeAction = True Then
                ' Declining cancels the deletion. Accepting it moves a saved document into update
                ' mode.
                If Set_MsgBox(SboApplication, SBOLanguage, "确认要删除该行?", "Do you want to delete this record?", "是", "否", "Yes", "No") Then
                    If oform.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                        oform.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                    End If
                Else
                    BubbleEvent = False
                End If
            End If

        ElseIf pVal.MenuUID = "1284" And pVal.BeforeAction = True Then
            ' Menu_Cancel runs on the before pass and cancels the built-in action itself.
            If Set_MsgBox(SboApplication, SBOLanguage, "确认要取消单据?", "Do you want to delete this record?", "是", "否", "Yes", "No") Then
                ' Menu_Cancel gets the same pVal and BubbleEvent, so its own checks can still stop
                ' the menu action.
                Menu_Cancel(pVal, BubbleEvent)
            Else
                BubbleEvent = False
            End If
        ElseIf pVal.MenuUID = "1299" And pVal.BeforeAction = True Then '关闭
            ' Declining stops the menu action.
            If Set_MsgBox(SboApplication, SBOLanguage, "确认要关闭选中的单据行?", "Do you want to Close document line?", "是", "否", "Yes", "No") Then
            Else
                BubbleEvent = False
            End If

        End If

    End Sub
    ''' <summary>
    ''' Runs the same checks and rollback SQL as Menu_Cancel, and likewise ends by setting the whole
    ''' document's U_Status to C.
    ''' </summary>
    Private Sub Menu_CloseLine(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        Dim oDBDS_QPR, oDBDS_QPR1 As SAPbouiCOM.DBDataSource
        Dim Strsql As String = ""
        Dim Strsql1 As String = ""
        Dim StrSqlU As String = ""
        Dim RecordSet As System.Data.DataRow()
        Dim oMatrix As SAPbouiCOM.Matrix
        Dim IsCreate As Boolean = False
        oForm = SboApplication.Forms.ActiveForm
        oDBDS_QPR = oForm.DataSources.DBDataSources.Item("@SJ_PURC")
        oDBDS_QPR1 = oForm.DataSources.DBDataSources.Item("@SJ_PURC1")
        oMatrix = oForm.Items.Item("Mat1").Specific
        ' As in Menu_Cancel, a user-triggered menu has its built-in action cancelled.
        If pVal.InnerEvent = False Then
            BubbleEvent = False
        End If
        Dim rowCounter As Integer
        rowCounter = oMatrix.GetNextSelectedRow(0, SAPbouiCOM.BoOrderType.ot_RowOrder)
        ' All checks and updates happen on the before pass. The after pass only gets the
        ' BubbleEvent handling above.
        If pVal.BeforeAction = True Then
            If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                SboApplication.SetStatusBarMessage("请在确定模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                BubbleEvent = False
                Exit Sub
            End If
            If Trim(oDBDS_QPR.GetValue("U_Status", 0)) = "C" Then
                SboApplication.SetStatusBarMessage("当前单据已经取消,操作终止!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                BubbleEvent = False
                Exit Sub
            End If
            If Trim(oDBDS_QPR.GetValue("U_Status", 0)) = "Y" Then
                SboApplication.SetStatusBarMessage("单据已清 不允许取消行数据!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                BubbleEvent = False
                Exit Sub
            End If


            Strsql = "SELECT top 1 1 FROM [@SJ_PURC1] WHERE DocEntry = '" & SqlText(Trim(oForm.Items.Item("DocEntry").Specific.String)) & "' and isnull(U_IsCreate,'N') = 'Y' and lineid = '' "

            RecordSet = Get_DataRow(Strsql, Connection, "")
            If RecordSet.Length > 0 Then
                SboApplication.SetStatusBarMessage("已经基于当前单据生成收货，不允许取消!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                BubbleEvent = False
                Exit Sub
            End If

            StrSqlU = StrSqlU & "update t1   " & vbLf & "" & _
                                "set U_ChkQty = t2.U_ChkQty     " & vbLf & "" & _
                                "from PDN1 t1       " & vbLf & "" & _
                                "	inner join OPDN t0 on t0.DocEntry = t1.DocEntry      " & vbLf & "" & _
                                "	right  join (	select	cast(iat0.U_PurDoc as nvarchar(30)) + '*' + cast(iat0.U_PurLine as nvarchar(30)) Doc ,   " & vbLf & "" & _
                                "                        	sum(	case when iat0.DocEntry = '" & SqlText(Trim(oForm.Items.Item("DocEntry").Specific.String)) & "' then 0   " & vbLf & "" & _
                                "											else case when iat1.U_Status = N'C' then 0   " & vbLf & "" & _
                                "												else   " & vbLf & "" & _
                                "												case when iat0.U_IsCreate = 'Y'   " & vbLf & "" & _
                                "														AND ((iat0.U_FResult = 'Y' AND iat0.U_IsReturn = 'Y' AND iat0.U_LQty > 0)  " & vbLf & "" & _
                                "														or (iat0.U_FResult = 'N' AND iat0.U_IsReturn = 'Y' ))  " & vbLf & "" & _
                                "														then isnull(iat0.U_InQty,0)   " & vbLf & "" & _
                                "														else isnull(iat0.U_ChkQty,0) end   " & vbLf & "" & _
                                "												end  " & vbLf & "" & _
                                "										end) U_ChkQty       " & vbLf & "" & _
                                "					from [@SJ_PURC1] iat0     " & vbLf & "" & _
                                "						inner join [@SJ_PURC] iat1 on iat0.DocEntry = iat1.DocEntry    " & vbLf & "" & _
                                "					where cast(iat0.U_PurDoc as nvarchar(30)) + '*' + cast(iat0.U_PurLine as nvarchar(30))     " & vbLf & "" & _
                                "						in (	select cast(ict0.U_PurDoc as nvarchar(30)) + '*' + cast(ict0.U_PurLine as nvarchar(30))     " & vbLf & "" & _
                                "                       		from [@SJ_PURC1] ict0     " & vbLf & "" & _
                                "                        		where ict0.DocEntry = '" & SqlText(Trim(oForm.Items.Item("DocEntry").Specific.String)) & "'     " & vbLf & "" & _
                                "                        			and ict0.U_PurDoc is not null     " & vbLf & "" & _
                                "                        			and ict0.U_PurLine is not null)    " & vbLf & "" & _
                                "						and iat1.U_Status <> N'C'  " & vbLf & "" & _
                                "					group by cast(iat0.U_PurDoc as nvarchar(30)) + '*' + cast(iat0.U_PurLine as nvarchar(30))    " & vbLf & "" & _
                                "					) T2 on cast(t1.DocEntry  as nvarchar(30)) + '*' + cast(t1.LineNum  as nvarchar(30)) = t2.Doc   " & vbLf & "" & _
                                "    " & vbLf & "" & _
                                " update  t1 set U_ChkQty = 0    " & vbLf & "" & _
                                "		from por1 t1    " & vbLf & "" & _
                                "			left join ( select CasT(t0.U_PurDoc as nvarchar(10)) + '*' + CasT(t0.U_PurLine as nvarchar(10)) Doc     " & vbLf & "" & _
                                "						from [@SJ_PURC1] t0 inner join [@SJ_PURC] t1 on t0.DocEntry = t1.DocEntry   " & vbLf & "" & _
                                "						where isnull(t0.U_PurDoc,'') <> '' and isnull(t0.U_PurLine,'') <> ''   " & vbLf & "" & _
                                "						and t1.U_Status <> 'C'   " & vbLf & "" & _
                                "						) t2 on CasT(t1.DocEntry  as nvarchar(10)) + '*' + CasT(t1.LineNum  as nvarchar(10)) = t2.Doc   " & vbLf & "" & _
                                "		where t2.Doc is null "

            If StrSqlU <> "" Then
                Try
                    oForm.Freeze(True)
                    ' As in Menu_Cancel, the status update is appended after the two recalculation
                    ' statements.
                    StrSqlU = StrSqlU & " UPDATE [@SJ_PURC] SET U_Status = 'C' WHERE DocEntry = '" & SqlText(Trim(oForm.Items.Item("DocEntry").Specific.String)) & "'"
                    ' The batch runs through PublicFun.RecordSet on Connection. Here an exception
                    ' is discarded without a message, and the form is still unfrozen.
                    PublicClass.PublicFun.RecordSet(StrSqlU, Connection, "")
                    SboApplication.ActivateMenuItem(1304)
                    SboApplication.SetStatusBarMessage("单据取消成功!", SAPbouiCOM.BoMessageTime.bmt_Short, False)

                Catch ex As Exception
                Finally
                    oForm.Freeze(False)
                End Try
            End If


        End If
    End Sub
    ''' <summary>
    ''' Cancels the whole document. MenuEvent calls it on the before pass of menu 1284 once the user
    ''' confirms. It reads the active form and refuses unless the mode, status and line rules below
    ''' hold. It then recomputes the quantities that other documents reference and sets U_Status to
    ''' C in one SQL batch.
    ''' </summary>
    Private Sub Menu_Cancel(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        Dim oDBDS_QPR, oDBDS_QPR1 As SAPbouiCOM.DBDataSource
        Dim Strsql As String = ""
        Dim Strsql1 As String = ""
        Dim StrSqlU As String = ""
        Dim RecordSet As System.Data.DataRow()
        Dim oMatrix As SAPbouiCOM.Matrix
        Dim IsCreate As Boolean = False
        oForm = SboApplication.Forms.ActiveForm
        oDBDS_QPR = oForm.DataSources.DBDataSources.Item("@SJ_PURC")
        oDBDS_QPR1 = oForm.DataSources.DBDataSources.Item("@SJ_PURC1")
        oMatrix = oForm.Items.Item("Mat1").Specific
        ' For a menu the user triggers, the built-in action is always cancelled. The cancel is
        ' carried out by the SQL below instead, and only on the before pass.
        If pVal.InnerEvent = False Then
            BubbleEvent = False
        End If

        If pVal.BeforeAction = True Then
            If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                SboApplication.SetStatusBarMessage("请在确定模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                BubbleEvent = False
                Exit Sub
            End If
            ' A cancelled (C) or fully posted (Y) document cannot be cancelled. Both states are
            ' read from the form's data source.
            If Trim(oDBDS_QPR.GetValue("U_Status", 0)) = "C" Then
                SboApplication.SetStatusBarMessage("当前单据已经取消,操作终止!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                BubbleEvent = False
                Exit Sub
            End If
            If Trim(oDBDS_QPR.GetValue("U_Status", 0)) = "Y" Then
                SboApplication.SetStatusBarMessage("单据已清不允许取消!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                BubbleEvent = False
                Exit Sub
            End If

            ' Cancelling is allowed only while no line carries U_IsCreate Y, the flag the Create
            ' button sets after posting.
            Strsql = "SELECT top 1 1 FROM [@SJ_PURC1] WHERE DocEntry = '" & SqlText(Trim(oForm.Items.Item("DocEntry").Specific.String)) & "' and isnull(U_IsCreate,'N') = 'Y' "

            ' Any row at all is enough to refuse, because the query returns a constant only to
            ' test existence.
            RecordSet = Get_DataRow(Strsql, Connection, "")
            If RecordSet.Length > 0 Then
                SboApplication.SetStatusBarMessage("已经基于当前单据生成收货，不允许取消!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                BubbleEvent = False
                Exit Sub
            End If

            ' Recomputes U_ChkQty on each goods receipt line (PDN1) this document points to, keyed
            ' as 'DocEntry*LineNum', such as '10*0'. The new value is the sum over every open
            ' document line on that key: this document counts 0, a created line that was returned
            ' counts U_InQty, and any other line counts U_ChkQty. With this document at 30 and
            ' another open one at 50 on the same line, the receipt line becomes 50. Headers whose
            ' U_Status is NULL fail <> N'C' and drop out of the sum as well. The second update
            ' sets U_ChkQty to 0 on order lines (POR1) whose key no open document line references.
            StrSqlU = StrSqlU & "update t1   " & vbLf & "" & _
                                "set U_ChkQty = t2.U_ChkQty     " & vbLf & "" & _
                                "from PDN1 t1       " & vbLf & "" & _
                                "	inner join OPDN t0 on t0.DocEntry = t1.DocEntry      " & vbLf & "" & _
                                "	right  join (	select	cast(iat0.U_PurDoc as nvarchar(30)) + '*' + cast(iat0.U_PurLine as nvarchar(30)) Doc ,   " & vbLf & "" & _
                                "                        	sum(	case when iat0.DocEntry = '" & SqlText(Trim(oForm.Items.Item("DocEntry").Specific.String)) & "' then 0   " & vbLf & "" & _
                                "											else case when iat1.U_Status = N'C' then 0   " & vbLf & "" & _
                                "												else   " & vbLf & "" & _
                                "												case when iat0.U_IsCreate = 'Y'   " & vbLf & "" & _
                                "														AND ((iat0.U_FResult = 'Y' AND iat0.U_IsReturn = 'Y' AND iat0.U_LQty > 0)  " & vbLf & "" & _
                                "														or (iat0.U_FResult = 'N' AND iat0.U_IsReturn = 'Y' ))  " & vbLf & "" & _
                                "														then isnull(iat0.U_InQty,0)   " & vbLf & "" & _
                                "														else isnull(iat0.U_ChkQty,0) end   " & vbLf & "" & _
                                "												end  " & vbLf & "" & _
                                "										end) U_ChkQty       " & vbLf & "" & _
                                "					from [@SJ_PURC1] iat0     " & vbLf & "" & _
                                "						inner join [@SJ_PURC] iat1 on iat0.DocEntry = iat1.DocEntry    " & vbLf & "" & _
                                "					where cast(iat0.U_PurDoc as nvarchar(30)) + '*' + cast(iat0.U_PurLine as nvarchar(30))     " & vbLf & "" & _
                                "						in (	select cast(ict0.U_PurDoc as nvarchar(30)) + '*' + cast(ict0.U_PurLine as nvarchar(30))     " & vbLf & "" & _
                                "                       		from [@SJ_PURC1] ict0     " & vbLf & "" & _
                                "                        		where ict0.DocEntry = '" & SqlText(Trim(oForm.Items.Item("DocEntry").Specific.String)) & "'     " & vbLf & "" & _
                                "                        			and ict0.U_PurDoc is not null     " & vbLf & "" & _
                                "                        			and ict0.U_PurLine is not null)    " & vbLf & "" & _
                                "						and iat1.U_Status <> N'C'  " & vbLf & "" & _
                                "					group by cast(iat0.U_PurDoc as nvarchar(30)) + '*' + cast(iat0.U_PurLine as nvarchar(30))    " & vbLf & "" & _
                                "					) T2 on cast(t1.DocEntry  as nvarchar(30)) + '*' + cast(t1.LineNum  as nvarchar(30)) = t2.Doc   " & vbLf & "" & _
                                "    " & vbLf & "" & _
                                " update  t1 set U_ChkQty = 0    " & vbLf & "" & _
                                "		from por1 t1    " & vbLf & "" & _
                                "			left join ( select CasT(t0.U_PurDoc as nvarchar(10)) + '*' + CasT(t0.U_PurLine as nvarchar(10)) Doc     " & vbLf & "" & _
                                "						from [@SJ_PURC1] t0 inner join [@SJ_PURC] t1 on t0.DocEntry = t1.DocEntry   " & vbLf & "" & _
                                "						where isnull(t0.U_PurDoc,'') <> '' and isnull(t0.U_PurLine,'') <> ''   " & vbLf & "" & _
                                "						and t1.U_Status <> 'C'   " & vbLf & "" & _
                                "						) t2 on CasT(t1.DocEntry  as nvarchar(10)) + '*' + CasT(t1.LineNum  as nvarchar(10)) = t2.Doc   " & vbLf & "" & _
                                "		where t2.Doc is null "

            If StrSqlU <> "" Then
                Try
                    oForm.Freeze(True)

                    ' The status change is appended last, so both updates above still see this
                    ' document as open. The CASE zeroes it explicitly, and its own order lines
                    ' still count as referenced in the POR1 step.
                    StrSqlU = StrSqlU & " UPDATE [@SJ_PURC] SET U_Status = 'C' WHERE DocEntry = '" & SqlText(Trim(oForm.Items.Item("DocEntry").Specific.String)) & "'"
                    ' All statements run as one batch through PublicFun.RecordSet. An exception is
                    ' reported, the success message is skipped, and the form is still unfrozen.
                    PublicClass.PublicFun.RecordSet(StrSqlU, Connection, "")
                    SboApplication.ActivateMenuItem(1304)
                    SboApplication.SetStatusBarMessage("单据取消成功!", SAPbouiCOM.BoMessageTime.bmt_Short, False)

                Catch ex As Exception
                    SboApplication.SetStatusBarMessage("单据取消失败!" & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                Finally
                    oForm.Freeze(False)
                End Try
            End If

        End If
    End Sub
    Public Sub LayoutKeyInfo(ByRef BOInfo As SAPbouiCOM.LayoutKeyInfo, ByRef BubbleEvent As Boolean)
        ' The key is taken from the active form, so the form asking for a layout must be the
        ' active one.
        Dim oform As SAPbouiCOM.Form = SboApplication.Forms.ActiveForm
        ' Print layouts are keyed by DocEntry.
        BOInfo.LayoutKey = oform.Items.Item("DocEntry").Specific.string
    End Sub
    ''' <summary>
    ''' Creates and shows the form on the before pass of its menu. docFormXml names the embedded
    ''' resource the form is built from.
    ''' </summary>
    Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, ByVal docFormXml As String, ByVal bModule As Boolean)
        If pVal.BeforeAction Then
            Dim oForm As SAPbouiCOM.Form
            ' FormCreate_AddFields builds the form from the manifest resource stream. The modes
            ' below then narrow it according to the user's rights.
            oForm = FormCreate_AddFields(SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(docFormXml), FormCount, Connection, "", "")
            ' Super users get the form as created. Others with right F get every mode (-1). Any
            ' other right opens the form in OK mode with supported modes 12 (8 plus 4).
            If Not Check_IsSuperUser(SboApplication.Company.UserName, Connection) Then
                If Get_FormRight("RL_PRORG", SboApplication.Company.UserName, Connection) = "F" Then
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_All
                Else
                    oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_View
                    oForm.SupportedModes += 4
                End If
            End If
            ' Defaults are filled after the modes are set, for every user.
            Set_FormData(oForm)
            oForm.Visible = True
        End If
    End Sub
    ''' <summary>
    ''' Fills defaults on a new or freshly added document: print date and document user, the first
    ''' pane, the Create state from U_PurStor, and the supplier group list. It is called at form
    ''' creation, from the Add menu and after each successful add.
    ''' </summary>
    Private Sub Set_FormData(ByVal oForm As SAPbouiCOM.Form)
        Dim NowDate As String = Get_NowDate(Connection)
        Dim NowUser As String = SboApplication.Company.UserName
        Dim strSql1 As String = ""
        Dim strSql As String = ""
        Dim RecordSet1 As System.Data.DataRow()

        ' Any error while filling defaults is swallowed, and the form is still unfrozen.
        Try
            oForm.Freeze(True)
            ' This form gets ReportType A009, while the child forms opened from it get A001.
            oForm.ReportType = "A009"
            Set_ItemValue_DBS("U_PrtDate", oForm, NowDate, "@SJ_PURC", "WL_XL")
            Set_ItemValue_DBS("U_DocUser", oForm, NowUser, "@SJ_PURC", "WL_XL")

            ' Clicking F1 goes through the click case in ItemEvent, which sets PaneLevel 1.
            oForm.Items.Item("F1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
            ' This is the same permission rule as in FormDataEvent, and the result goes to the
            ' RecordSet name declared outside this method.
            strSql = "SELECT ISNULL(U_PurStor,'N') FROM OUSR WHERE USER_CODE = N'" & SqlText(Trim(sSysUserName)) & "' "
            RecordSet = Get_DataRow(strSql, Connection, "")
            If RecordSet.Length > 0 Then
                If Trim(RecordSet(0)(0)) = "N" Then
                    oForm.Items.Item("Create").Enabled = False
                Else
                    oForm.Items.Item("Create").Enabled = True
                End If
            End If


            ' The supplier group combo is rebuilt from OCRG groups of type S. Removing index 0
            ' once per existing value empties it, and then the first group is selected. When no
            ' groups are found, the old values stay.
            strSql1 = "SELECT GroupCode,GroupName FROM OCRG WHERE GroupType = 'S' "
            RecordSet1 = Get_DataRow(strSql1, Connection, "")
            If RecordSet1.Length > 0 Then
                Dim oCombo As SAPbouiCOM.ComboBox
                oCombo = oForm.Items.Item("CadsGroup").Specific
                ' Index 0 is removed once per existing value, so three values need three removals.
                ' Removing by a growing index would skip entries, because the list shifts after
                ' each removal.
                For i As Integer = 0 To oCombo.ValidValues.Count - 1
                    oCombo.ValidValues.Remove(0, SAPbouiCOM.BoSearchKey.psk_Index)
                Next
                For iRow As Integer = 0 To RecordSet1.Length - 1
                    oCombo.ValidValues.Add(RecordSet1(iRow)(0), RecordSet1(iRow)(1))
                Next
                ' The first group in the order OCRG returns becomes the selection. The query sets
                ' no ORDER BY.
                oCombo.Select(0, SAPbouiCOM.BoSearchKey.psk_Index)
            End If

        Catch ex As Exception
        Finally
            oForm.Freeze(False)
        End Try

    End Sub
    ''' <summary>
    ''' Doubles single quotes so a value can sit inside a '...' literal: a'b becomes a''b. Nothing
    ''' else is escaped, so the result is meant only for quoted positions.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As Object) As String
        ' CStr turns a number into its text first, so numeric values such as LineId can also be
        ' passed.
        Return Replace(CStr(value), "'", "''")
    End Function
End Class
End Namespace
