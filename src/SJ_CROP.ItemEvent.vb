Imports PublicClass

Namespace MMS
Partial Public Class SJ_CROP
    Inherits BaseForm

#Region "ItemEvent"
    ''' <summary>
    ''' Handles every item event raised on the cutting-plan form and branches on pVal.EventType.
    ''' Double-clicks and link presses open child forms (batch setting, inspection record, batch
    ''' pickers) prefilled from the clicked row. Clicks switch panes and fill summary grids, change
    ''' the header status with direct SQL, or post stock transfers, goods issues and goods receipts
    ''' through the DI API. Choose-from-list, lost-focus and validate events fill and recalculate
    ''' matrix cells. Child forms are registered in GlobalObject.Form_ModuleHas and
    ''' Module_FormModuleHas, and the first block below uses that map to send focus to an open
    ''' child.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)

        Dim oForm As SAPbouiCOM.Form
        Dim oMatrix As SAPbouiCOM.Matrix
        Dim oMatrix_Temp As SAPbouiCOM.Matrix
        Dim oDBDataSource_Temp As SAPbouiCOM.DBDataSource
        Dim sSQL As String = ""
        Dim NowDate As String = ""
        ' oForm starts as the form that raised the event. Several branches later reassign it to a
        ' newly created child form, so every oForm reference after such a reassignment targets the
        ' child, not this cutting-plan form.
        oForm = GlobalObject.SboApplication.Forms.Item(FormUID)
        '处理在连续窗体中 工具栏中关闭与前进按钮 会引起的cookie丢失
        If GlobalObject.Form_ModuleHas.ContainsKey(pVal.FormUID) Then
            ' Form_ModuleHas maps this form's UID to the UID of a child form it opened; the
            ' double-click handlers below add that entry. While the entry exists, the event is
            ' cancelled and focus moves to the child. The method does not return here, so the
            ' Select Case below still runs for the same event.
            BubbleEvent = False
            ' The stored value is the child form's UniqueID, converted with ToString and passed to
            ' Forms.Item. Selecting that form brings the child to the front.
            GlobalObject.SboApplication.Forms.Item(GlobalObject.Form_ModuleHas.Item(pVal.FormUID).ToString).Select()
        End If
        ' Any exception thrown inside this Try reaches the single Catch at the end of the method.
        ' That Catch writes the exception text to the status bar, so failed conversions or empty
        ' result arrays in any branch end the handler with a message.
        Try
            Select Case pVal.EventType

                Case SAPbouiCOM.BoEventTypes.et_MATRIX_LINK_PRESSED

                    ' The link press is handled only after the platform has processed it
                    ' (BeforeAction False).
                    If pVal.BeforeAction = False Then

                        Dim oGrid As SAPbouiCOM.Grid
                        ' Grid7 is the inspection-record grid that the F7 pane click fills from
                        ' [@SJ_CRIR]. Its 检验记录单号 column is given the SJ_CRIR link type there,
                        ' which is why a link arrow appears on it.
                        oGrid = oForm.Items.Item("Grid7").Specific
                        ' 点击 单据编号
                        If pVal.ColUID = "检验记录单号" And pVal.ItemUID = "Grid7" Then
                            ' GetDataTableRowIndex turns the visual grid row into the DataTable
                            ' row, so the lookup still hits the correct record after the user
                            ' sorts the grid. A value of 0 is treated as having no record to open.
                            If oGrid.DataTable.GetValue("检验记录单号", oGrid.GetDataTableRowIndex(pVal.Row)) <> 0 Then
                                Dim NewForm As SAPbouiCOM.Form
                                ' The shared form counter is copied into a local, passed to the
                                ' helper, and then written back. Whatever value the local holds
                                ' after the call becomes the new GlobalObject.FormCount.
                                Dim NewFormCount As Integer = GlobalObject.FormCount
                                ' Builds the inspection-record form from the embedded XML resource
                                ' and passes the clicked document number together with "DocNum",
                                ' so the helper can load that existing record instead of opening a
                                ' blank one.
                                NewForm = PublicFun.FormCreate_Mgs(GlobalObject.SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.裁切检验记录.xml"), oGrid.DataTable.GetValue("检验记录单号", oGrid.GetDataTableRowIndex(pVal.Row)), NewFormCount, "", "DocNum")
                                GlobalObject.FormCount = NewFormCount
                                oForm = NewForm
                                Dim oMatrix1 As SAPbouiCOM.Matrix
                                oMatrix1 = oForm.Items.Item("Mat1").Specific
                                ' When the loaded record has no lines, a first empty row is added.
                                ' Otherwise Menu_Add_MatrixRow appends to the @SJ_CRIR1 lines
                                ' keyed on DetePro, so the user gets an entry row either way.
                                If oMatrix1.RowCount = 0 Then
                                    Menu_Add_MatrixNewRow("Mat1", oForm)
                                Else
                                    Menu_Add_MatrixRow("@SJ_CRIR1", "Mat1", oForm, "DetePro", "")
                                End If
                                ' The form is made visible only after its rows are prepared, so
                                ' the user never sees the half-built matrix.
                                oForm.Visible = True
                                oMatrix1.AutoResizeColumns()
                            End If
                        End If

                    End If


                Case SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK
                    ' 母件数量 点击 分配批次
                    If pVal.ItemUID = "Mat2" And pVal.BeforeAction = False Then
                        oMatrix_Temp = oForm.Items.Item("Mat2").Specific
                        ' Row 0 is the column header and rows past VisualRowCount do not exist.
                        ' Both are excluded before any cell is read.
                        If oMatrix_Temp.VisualRowCount > 0 Then
                            If pVal.ColUID = "Count" Then
                                If pVal.Row > 0 Then
                                    If pVal.Row <= oMatrix_Temp.VisualRowCount Then
                                        ' An empty Count cell leaves the event without any message
                                        ' or action.
                                        If Trim(oMatrix_Temp.Columns.Item("Count").Cells.Item(pVal.Row).Specific.String) <> "" Then
                                            ' OK mode means the document has no unsaved edits.
                                            ' Requiring it ensures that DocNum and LineId below
                                            ' match what is stored in the database, because the
                                            ' lookups that follow query the saved tables.
                                            If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                                                GlobalObject.SboApplication.SetStatusBarMessage("请在确定模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                                Exit Sub
                                            Else
                                                ' The cutting warehouse (Entrepot) must be filled
                                                ' before batches can be set for the row.
                                                If Trim(oMatrix_Temp.Columns.Item("Entrepot").Cells.Item(pVal.Row).Specific.String) = "" Then
                                                    GlobalObject.SboApplication.SetStatusBarMessage("请先选择裁切仓!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                                    Exit Sub
                                                Else
                                                    Dim CRItemCode As String = ""
                                                    Dim CRWhsCode As String = ""
                                                    Dim MCRItemCode As String = ""
                                                    Dim MCRItemName As String = ""
                                                    Dim MQtyCode As Double = 0.0
                                                    Dim sDocNum As String = ""
                                                    Dim sLineId As String = ""
                                                    ' All row values are read into locals now, because
                                                    ' oForm is replaced by the child form further down
                                                    ' and the matrix would no longer be reachable
                                                    ' through it.
                                                    MCRItemCode = Trim(oMatrix_Temp.Columns.Item("MatCode").Cells.Item(pVal.Row).Specific.string)
                                                    MCRItemName = Trim(oMatrix_Temp.Columns.Item("MatName").Cells.Item(pVal.Row).Specific.string)
                                                    ' CDbl on the cell text throws when the text is not
                                                    ' numeric. That exception is caught by the outer
                                                    ' handler.
                                                    MQtyCode = CDbl(oMatrix_Temp.Columns.Item("Count").Cells.Item(pVal.Row).Specific.string)
                                                    sDocNum = Trim(oForm.Items.Item("DocNum").Specific.string)
                                                    sLineId = Trim(oMatrix_Temp.Columns.Item("LineId").Cells.Item(pVal.Row).Specific.string)

                                                    Dim SelectDistNumber As String = ""
                                                    Dim SelectInToDate As String = ""
                                                    ' Looks up the parent batch for this row's
                                                    ' MItemCode. The inner query keeps a document and
                                                    ' item only when its 母件转储 selections in
                                                    ' SJ_BatchSelect hold exactly one DistNumber, so a
                                                    ' batch is returned only when the parent was
                                                    ' transferred from a single batch. The OBTN
                                                    ' admission date is formatted with style 112, which
                                                    ' gives yyyymmdd text.
                                                    sSQL = "select t0.DistNumber,convert(nvarchar(10),t2.InDate ,112)
                                    from SJ_BatchSelect t0 
                                    inner join (
	                                    select t0.DocEntry,t1.ItemCode,t1.BaseType
	                                    from [@SJ_CROP1] t0 inner join SJ_BatchSelect t1 on t0.DocEntry=t1.DocEntry and t0.LineId=t1.LineId and t1.DocType=t0.Object 
	                                    where t1.DocType='SJ_CROP' and t1.BaseType='母件转储'
	                                    group by t0.DocEntry,t1.ItemCode,t1.BaseType
	                                    having COUNT(t1.DistNumber)=1
                                    )t1 on t0.DocEntry=t1.DocEntry and t1.ItemCode=t0.ItemCode and t0.BaseType=t1.BaseType
                                    left join OBTN t2 on t0.DistNumber=t2.DistNumber and t0.ItemCode=t2.ItemCode
                                    where   DocType='SJ_CROP' and t0.ItemCode='" & Trim(oMatrix_Temp.Columns.Item("MItemCode").Cells.Item(pVal.Row).Specific.string) & "'  
                                    and t0.DocEntry=" & Trim(oForm.Items.Item("DocNum").Specific.string) & " "

                                                    Dim RecordSet_Temp_DistNumber As System.Data.DataRow() = Get_DataRow(sSQL, GlobalObject.Connection, "")
                                                    ' With no matching row, both values stay empty, and
                                                    ' the new batch-setting line gets an empty batch and
                                                    ' date.
                                                    If RecordSet_Temp_DistNumber.Length > 0 Then
                                                        SelectDistNumber = RecordSet_Temp_DistNumber(0).Item(0)
                                                        SelectInToDate = RecordSet_Temp_DistNumber(0).Item(1)
                                                    End If

                                                    ' [@SJ_CRBA] records are linked back to the plan
                                                    ' through U_ChkPDoc and U_ChkPLine. A hit means a
                                                    ' batch-setting record already exists for this
                                                    ' document line, and it is reopened instead of being
                                                    ' created twice.
                                                    sSQL = " select DocNum from [@SJ_CRBA] where U_ChkPDoc = '" & sDocNum & "' and U_ChkPLine = '" & sLineId & "' "
                                                    Dim RecordSet_Temp As System.Data.DataRow() = PublicFun.Get_DataRow(sSQL, GlobalObject.Connection, "")

                                                    If RecordSet_Temp.Length > 0 Then
                                                        Dim oForm_Temp As SAPbouiCOM.Form
                                                        Dim FormCount_Temp As Integer = GlobalObject.FormCount
                                                        ' The first column of the first result row is the
                                                        ' stored DocNum, which is handed to FormCreate_Mgs
                                                        ' so the existing record is loaded.
                                                        oForm_Temp = FormCreate_Mgs(GlobalObject.SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.裁切计划批次设定.xml"), RecordSet_Temp(0).Item(0), FormCount_Temp, "", "DocNum")
                                                        GlobalObject.FormCount = FormCount_Temp
                                                        oForm = oForm_Temp
                                                        ' Registers the parent→child mapping used at the top
                                                        ' of this handler to redirect focus, plus the
                                                        ' reverse child→parent mapping in
                                                        ' Module_FormModuleHas. Both are keyed by form UID,
                                                        ' so each child opened from here is tracked in both
                                                        ' directions.
                                                        GlobalObject.Form_ModuleHas.Add(pVal.FormUID, oForm.UniqueID)
                                                        GlobalObject.Module_FormModuleHas.Add(oForm.UniqueID, pVal.FormUID)
                                                        oForm.ReportType = "A001"
                                                        oForm.Visible = True
                                                    Else
                                                        Dim oForm_Temp As SAPbouiCOM.Form
                                                        Dim FormCount_Temp As Integer = GlobalObject.FormCount
                                                        ' No existing record was found, so a blank
                                                        ' batch-setting form is created and its header and
                                                        ' single line are prefilled from the clicked row.
                                                        oForm_Temp = FormCreate(GlobalObject.SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.裁切计划批次设定.xml"), FormCount_Temp, "")
                                                        GlobalObject.FormCount = FormCount_Temp
                                                        oForm = oForm_Temp
                                                        GlobalObject.Form_ModuleHas.Add(pVal.FormUID, oForm.UniqueID)
                                                        GlobalObject.Module_FormModuleHas.Add(oForm.UniqueID, pVal.FormUID)
                                                        ' Freezing stops redraws while the data sources are
                                                        ' filled. It is released before the form is shown.
                                                        oForm.Freeze(True)
                                                        oForm.ReportType = "A001"
                                                        Dim odbdsHeader As SAPbouiCOM.DBDataSource
                                                        Dim odbds_CRITR As SAPbouiCOM.DBDataSource
                                                        odbdsHeader = oForm.DataSources.DBDataSources.Item("@SJ_CRBA")
                                                        odbds_CRITR = oForm.DataSources.DBDataSources.Item("@SJ_CRBA1")
                                                        ' Header fields copy the item, quantity and the
                                                        ' plan's document number and line id. The U_ChkPDoc
                                                        ' and U_ChkPLine values are what the lookup above
                                                        ' searches, so saving this form makes the next
                                                        ' double-click reopen it.
                                                        odbdsHeader.SetValue("U_ItemCode", 0, MCRItemCode)
                                                        odbdsHeader.SetValue("U_ItemName", 0, MCRItemName)
                                                        odbdsHeader.SetValue("U_ChkPDoc", 0, sDocNum)
                                                        odbdsHeader.SetValue("U_ChkPLine", 0, sLineId)
                                                        odbdsHeader.SetValue("U_Qty", 0, MQtyCode)

                                                        ' The date comes from the database connection rather
                                                        ' than the client clock. The same value is written
                                                        ' to the header date and to the line's U_ZInDate
                                                        ' below.
                                                        NowDate = Get_NowDate(GlobalObject.Connection)
                                                        Dim User As String = GlobalObject.SboApplication.Company.UserName
                                                        Set_ItemValue_DBS("U_Date", oForm, NowDate, "@SJ_CRBA", "WL_XL")
                                                        Set_ItemValue_DBS("U_User", oForm, User, "@SJ_CRBA", "WL_XL")

                                                        oMatrix_Temp = oForm.Items.Item("Mat1").Specific
                                                        ' Both the matrix and its data source are cleared
                                                        ' first, so rows left over from the form definition
                                                        ' cannot mix with the prefilled line.
                                                        oMatrix_Temp.Clear()
                                                        odbds_CRITR.Clear()
                                                        Dim i As Integer
                                                        ' The loop runs exactly once (0 To 0) and produces a
                                                        ' single line that carries the full quantity with
                                                        ' the batch and date found earlier.
                                                        For i = 0 To 0
                                                            odbds_CRITR.InsertRecord(i)
                                                            odbds_CRITR.SetValue("U_Qty", i, MQtyCode)
                                                            odbds_CRITR.SetValue("U_Batch", i, SelectDistNumber)
                                                            ' U_MInDate receives the parent batch's admission
                                                            ' date in yyyymmdd form, and U_ZInDate receives the
                                                            ' current server date.
                                                            odbds_CRITR.SetValue("U_MInDate", i, SelectInToDate)
                                                            odbds_CRITR.SetValue("U_ZInDate", i, NowDate)

                                                        Next
                                                        ' Inserting at Size appends one more empty record
                                                        ' after the filled line, which gives the user a
                                                        ' blank row to type into.
                                                        odbds_CRITR.InsertRecord(odbds_CRITR.Size)
                                                        ' Data source changes are not visible until
                                                        ' LoadFromDataSource copies them into the matrix, so
                                                        ' this must follow the last SetValue.
                                                        oMatrix_Temp.LoadFromDataSource()
                                                        oForm.Freeze(False)
                                                        oForm.Visible = True
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If

                    '分配检验
                    If pVal.ItemUID = "Mat2" And (pVal.ColUID = "MatCode" Or pVal.ColUID = "MatName") And pVal.BeforeAction = False Then
                        ' Double-clicking the item code or name of a Mat2 row opens the inspection
                        ' record for that row. Unlike the Count double-click, this branch has no
                        ' OK-mode check.
                        oMatrix_Temp = oForm.Items.Item("Mat2").Specific
                        Dim MItemCode As String = Trim(oMatrix_Temp.Columns.Item("MatCode").Cells.Item(pVal.Row).Specific.string)
                        Dim MItemName As String = Trim(oMatrix_Temp.Columns.Item("MatName").Cells.Item(pVal.Row).Specific.string)
                        ' The Count cell is converted with CDbl, so an empty or non-numeric count
                        ' raises an exception that the outer handler reports.
                        Dim MQty As Double = CDbl(oMatrix_Temp.Columns.Item("Count").Cells.Item(pVal.Row).Specific.string)
                        Dim sDocNum As String = Trim(oForm.Items.Item("DocNum").Specific.string)
                        Dim LineId As String = Trim(oMatrix_Temp.Columns.Item("LineId").Cells.Item(pVal.Row).Specific.string)
                        ' [@SJ_CRIR] inspection records point back to the plan through U_ChkPDoc
                        ' and U_ChkPLine. An existing record for this document line is reopened by
                        ' its DocNum.
                        sSQL = " select DocNum from [@SJ_CRIR] where  U_ChkPDoc = '" & sDocNum & "' and  U_ChkPLine = '" & LineId & "' "
                        Dim RecordSet_Temp As System.Data.DataRow() = PublicFun.Get_DataRow(sSQL, GlobalObject.Connection, "")

                        If RecordSet_Temp.Length > 0 Then
                            Dim oForm_Temp As SAPbouiCOM.Form
                            Dim FormCount_Temp As Integer = GlobalObject.FormCount
                            oForm_Temp = FormCreate_Mgs(GlobalObject.SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.裁切检验记录.xml"), RecordSet_Temp(0).Item(0), FormCount_Temp, "", "DocNum")
                            GlobalObject.FormCount = FormCount_Temp
                            oForm = oForm_Temp
                            GlobalObject.Form_ModuleHas.Add(pVal.FormUID, oForm.UniqueID)
                            GlobalObject.Module_FormModuleHas.Add(oForm.UniqueID, pVal.FormUID)
                            oForm.Visible = True
                        Else
                            Dim oForm_Temp As SAPbouiCOM.Form
                            Dim FormCount_Temp As Integer = GlobalObject.FormCount
                            ' No inspection record exists yet, so a blank form is created and
                            ' prefilled: header quantities, the sampling quantity, the inspection
                            ' date and time, and default inspection items.
                            oForm_Temp = FormCreate(GlobalObject.SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.裁切检验记录.xml"), FormCount_Temp, "")
                            GlobalObject.FormCount = FormCount_Temp
                            oForm = oForm_Temp
                            GlobalObject.Form_ModuleHas.Add(pVal.FormUID, oForm.UniqueID)
                            GlobalObject.Module_FormModuleHas.Add(oForm.UniqueID, pVal.FormUID)
                            oForm.Freeze(True)
                            Dim odbds_CRIR1 As SAPbouiCOM.DBDataSource
                            Dim odbds_CRIR As SAPbouiCOM.DBDataSource
                            odbds_CRIR1 = oForm.DataSources.DBDataSources.Item("@SJ_CRIR1")
                            odbds_CRIR = oForm.DataSources.DBDataSources.Item("@SJ_CRIR")

                            ' U_ChkQty, the quantity sent for inspection, takes the row's Count
                            ' value.
                            odbds_CRIR.SetValue("U_ItemCode", 0, MItemCode)
                            odbds_CRIR.SetValue("U_ItemName", 0, MItemName)
                            odbds_CRIR.SetValue("U_ChkQty", 0, MQty)

                            ' Computes the sample size from [@SJ_PRCJ] bands where U_From <
                            ' quantity <= U_To. @planQty is U_PRT percent of the quantity,
                            ' @planQty2 is the band's U_Lower, and @lower is the U_Lower of a row
                            ' flagged U_IsLower = 'Y'. A positive @planQty2 is compared with
                            ' @lower, otherwise @planQty is, and the larger value is returned.
                            ' Example: quantity 500, band U_PRT 2 and U_Lower 0, flagged lower 20
                            ' gives @planQty 10, which loses to 20, so 20 is returned.
                            Dim sSQL_CHECK As String = "declare @cjQty as numeric(18,6),  
		@lower as numeric(18,6), 
		@planQty as numeric(18,6),
		@planQty2 as numeric(18,6) 

set @cjQty = " & MQty & " 
 
select top 1 @planQty = isnull(U_PRT,0)*@cjQty/100.00  
from [@SJ_PRCJ] t0  
where t0.U_From < @cjQty and t0.U_To >= @cjQty and isnull(U_PRT,0) > 0
" & "
select top 1 @planQty2 = ISNULL(U_Lower,0) 
from [@SJ_PRCJ] t0  
where t0.U_From < @cjQty and t0.U_To >= @cjQty  
 
select top 1 @lower = ISNULL(U_Lower,0) 
from [@SJ_PRCJ] t0 
where U_IsLower = 'Y' 
" & "
if @planQty2 >0
begin
	if isnull(@planQty2,0) >= isnull(@lower,0) 
	select isnull(@planQty2,0) 
	else 
	select isnull(@lower,0) 
end
else
begin
	if isnull(@planQty,0) >= isnull(@lower,0) 
	select isnull(@planQty,0) 
	else 
	select isnull(@lower,0) 
end "

                            Dim sRecordSet_CHECK As System.Data.DataRow() = PublicFun.Get_DataRow(sSQL_CHECK, GlobalObject.Connection, "")
                            If sRecordSet_CHECK.Length > 0 Then
                                ' A result of 0 means no band or minimum applied. The whole
                                ' quantity is then sampled and counted as good, and a status
                                ' message says so.
                                If sRecordSet_CHECK(0).Item(0) = 0 Then
                                    GlobalObject.SboApplication.SetStatusBarMessage("无法获取抽检规则，默认抽检数量与送检数量相同!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                    odbds_CRIR.SetValue("U_SQty", 0, MQty)
                                    odbds_CRIR.SetValue("U_GoodQty", 0, MQty)
                                Else
                                    ' The sample cannot exceed the quantity sent. With rule 20: a
                                    ' quantity of 15 samples 15, and a quantity of 500 samples 20.
                                    ' U_GoodQty starts equal to the sample size.
                                    If MQty < CDbl(sRecordSet_CHECK(0).Item(0)) Then
                                        odbds_CRIR.SetValue("U_SQty", 0, MQty)
                                        odbds_CRIR.SetValue("U_GoodQty", 0, MQty)
                                    Else
                                        odbds_CRIR.SetValue("U_SQty", 0, CDbl(sRecordSet_CHECK(0).Item(0)))
                                        odbds_CRIR.SetValue("U_GoodQty", 0, CDbl(sRecordSet_CHECK(0).Item(0)))
                                    End If
                                End If
                            Else
                                ' An empty result is handled the same way as a zero rule: sample
                                ' and good quantity both equal the quantity sent.
                                GlobalObject.SboApplication.SetStatusBarMessage("无法获取抽检规则，默认抽检数量与送检数量相同!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                odbds_CRIR.SetValue("U_SQty", 0, MQty)
                                odbds_CRIR.SetValue("U_GoodQty", 0, MQty)
                            End If

                            ' The received quantity starts at the full quantity and the pass rate
                            ' at 100, as if the whole lot passed. The document and line ids link
                            ' the record back to this plan line.
                            odbds_CRIR.SetValue("U_ComQty", 0, MQty)
                            odbds_CRIR.SetValue("U_PassRate", 0, 100)
                            odbds_CRIR.SetValue("U_ChkPDoc", 0, sDocNum)
                            odbds_CRIR.SetValue("U_ChkPLine", 0, LineId)

                            ' The print date uses the database date from Get_NowDate, while the
                            ' check time further down uses the client clock (Now).
                            NowDate = Get_NowDate(GlobalObject.Connection)
                            Dim User As String = GlobalObject.SboApplication.Company.UserName
                            Set_ItemValue_DBS("U_PrtDate", oForm, NowDate, "@SJ_CRIR", "WL_XL")
                            Set_ItemValue_DBS("U_DocUser", oForm, User, "@SJ_CRIR", "WL_XL")
                            Dim SetHour As String = ""
                            Dim SetMinute As String = ""
                            ' Hour and minute are zero-padded to two digits and joined, so 9:05
                            ' becomes "0905" and 14:30 becomes "1430" in U_ChkTime.
                            If Len(CStr(Now.Hour)) = 1 Then
                                SetHour = "0" & Now.Hour
                            Else
                                SetHour = Now.Hour
                            End If
                            If Len(CStr(Now.Minute)) = 1 Then
                                SetMinute = "0" & Now.Minute
                            Else
                                SetMinute = Now.Minute
                            End If
                            odbds_CRIR.SetValue("U_ChkDate", 0, NowDate)
                            odbds_CRIR.SetValue("U_ChkTime", 0, SetHour & SetMinute)
                            '获取默认的检验项
                            oMatrix = oForm.Items.Item("Mat1").Specific
                            ' Picks the default inspection items from the [@SJ_QC0] templates in
                            ' priority order. First a template for this exact item code; otherwise
                            ' one matching the item's group (U_InspeGrop) with a non-empty
                            ' U_ItemType; otherwise a group template whose U_ItemType is '全部'.
                            ' Each branch returns the lines of one template from [@SJ_QC01]. 默认值
                            ' is '符合' when U_FieldType is 'C' and empty otherwise.
                            sSQL = "IF EXISTS(SELECT TOP 1 1 FROM [@SJ_QC0] WHERE U_ItemCode = '" & MItemCode & "') 
	SELECT	ISNULL(t2.U_DetePro,'') 检验代码,
			ISNULL(t2.U_DeteType,'') 检验类别,
			ISNULL(t2.U_DeteName,'') 检验内容,
			ISNULL(t2.U_DeteDesc,'') 技术要求,
			ISNULL(t2.U_FieldType,'') 结果确认方式,   
			CASE ISNULL(t2.U_FieldType,'') WHEN N'C' THEN '符合' ELSE '' END AS 默认值   
	FROM [@SJ_QC0] t1 left join [@SJ_QC01] t2 on t1.DocEntry = t2.DocEntry 
	WHERE T2.DocEntry = (SELECT TOP 1 DocEntry FROM [@SJ_QC0] WHERE U_ItemCode  = N'" & MItemCode & "') 
ELSE IF EXISTS(	SELECT TOP 1 1 
				FROM [@SJ_QC0] T0 LEFT JOIN OITM T1 ON T0.U_InspeGrop = T1.ItmsGrpCod AND T0.U_ItemType = T1.U_CateA 
				WHERE T1.ItemCode  = '" & MItemCode & "')
	SELECT	ISNULL(t2.U_DetePro,'')   AS 检验代码,
			ISNULL(t2.U_DeteType,'')  AS 检验类别,
			ISNULL(t2.U_DeteName,'')  AS 检验内容,
			ISNULL(t2.U_DeteDesc,'')  AS 技术要求,
			ISNULL(t2.U_FieldType,'') AS 结果确认方式 ,   
			CASE ISNULL(t2.U_FieldType,'') WHEN N'C' THEN '符合' ELSE '' END AS 默认值   
	FROM [@SJ_QC0] t1 left join [@SJ_QC01] t2 on t1.DocEntry = t2.DocEntry  
	WHERE   T2.DocEntry = ( SELECT TOP 1 DocEntry   
							FROM [@SJ_QC0] T1  
							WHERE   ISNULL(T1.U_InspeGrop,'') = (SELECT CAST(ItmsGrpCod as nvarchar(20)) FROM OITM WHERE ItemCode = '" & MItemCode & "' )  
								AND  ISNULL(T1.U_ItemType,'') <> ''  
								AND  ISNULL(T1.U_InspeGrop,'') <> '' )  
ELSE IF EXISTS(	SELECT TOP 1 1   
				FROM [@SJ_QC0] T0 LEFT JOIN OITM T1 ON T0.U_InspeGrop = T1.ItmsGrpCod AND T0.U_ItemType = N'全部'   
				WHERE T1.ItemCode  = '" & MItemCode & "')  
	SELECT 	ISNULL(t2.U_DetePro,'')   AS 检验代码,  
			ISNULL(t2.U_DeteType,'')  AS 检验类别,  
			ISNULL(t2.U_DeteName,'')  AS 检验内容,  
			ISNULL(t2.U_DeteDesc,'')  AS 技术要求,  
			ISNULL(t2.U_FieldType,'') AS 结果确认方式  ,   
			CASE ISNULL(t2.U_FieldType,'') WHEN N'C' THEN '符合' ELSE '' END AS 默认值   
	FROM [@SJ_QC0] t1 left join [@SJ_QC01] t2 on t1.DocEntry = t2.DocEntry  
	WHERE   T2.DocEntry = ( SELECT TOP 1 DocEntry   
							FROM [@SJ_QC0] T1  
							WHERE ISNULL(T1.U_ItemType,'') = N'全部'  
								AND  ISNULL(T1.U_InspeGrop,'') = (SELECT CAST(ItmsGrpCod as nvarchar(20)) FROM OITM WHERE ItemCode = '" & MItemCode & "' )  
								AND  ISNULL(T1.U_ItemType,'') <> ''  
								AND  ISNULL(T1.U_InspeGrop,'') <> '' ) "

                            ' RecordSet_Temp is reused here; its earlier contents (the empty
                            ' lookup of an existing record) are no longer needed.
                            RecordSet_Temp = PublicFun.Get_DataRow(sSQL, GlobalObject.Connection, "")

                            If RecordSet_Temp.Length > 0 Then
                                oMatrix = oForm.Items.Item("Mat1").Specific
                                oMatrix.Clear()
                                odbds_CRIR1.Clear()
                                ' Copies each template line into @SJ_CRIR1 in the order returned.
                                ' The 默认值 column becomes U_Data, so check-type items start out
                                ' filled.
                                For i As Integer = 0 To RecordSet_Temp.Length - 1
                                    odbds_CRIR1.InsertRecord(i)
                                    odbds_CRIR1.SetValue("U_DetePro", i, Trim(RecordSet_Temp(i).Item("检验代码")))
                                    odbds_CRIR1.SetValue("U_DeteName", i, Trim(RecordSet_Temp(i).Item("检验内容")))
                                    odbds_CRIR1.SetValue("U_DeteType", i, Trim(RecordSet_Temp(i).Item("检验类别")))
                                    odbds_CRIR1.SetValue("U_DeteDesc", i, Trim(RecordSet_Temp(i).Item("技术要求")))
                                    odbds_CRIR1.SetValue("U_FieldType", i, Trim(RecordSet_Temp(i).Item("结果确认方式")))
                                    odbds_CRIR1.SetValue("U_Data", i, Trim(RecordSet_Temp(i).Item("默认值")))
                                Next
                                ' An extra empty record is appended after the template lines,
                                ' giving the user a blank row.
                                odbds_CRIR1.InsertRecord(odbds_CRIR1.Size)
                            End If
                            ' Runs even when no template matched, so the matrix still reflects the
                            ' data source.
                            oMatrix.LoadFromDataSource()
                            oForm.Freeze(False)
                        End If
                    End If

                    '实际数量的
                    If pVal.ItemUID = "Mat1" And pVal.ColUID = "Quantity" And pVal.BeforeAction = False Then

                        ' The batch picker reads the saved line id and the stored selections, so
                        ' it is refused while the plan has unsaved edits.
                        If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                            GlobalObject.SboApplication.SetStatusBarMessage("请在确定模式下执行此操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            BubbleEvent = False
                            Exit Sub
                        Else
                            Dim odbds_CRLC As SAPbouiCOM.DBDataSource
                            ' Line ids come from the @SJ_CROP1 data source rather than from the
                            ' matrix.
                            odbds_CRLC = oForm.DataSources.DBDataSources.Item("@SJ_CROP1")

                            oMatrix_Temp = oForm.Items.Item("Mat1").Specific
                            ' The item, planned quantity and from-warehouse of the clicked Mat1
                            ' row are read before oForm is switched to the picker.
                            Dim CropCode As String = oMatrix_Temp.Columns.Item("ProtCode").Cells.Item(pVal.Row).Specific.string
                            Dim sQuantity As String = oMatrix_Temp.Columns.Item("Quantity").Cells.Item(pVal.Row).Specific.string
                            Dim WareCode As String = oMatrix_Temp.Columns.Item("WareCode").Cells.Item(pVal.Row).Specific.string

                            Dim sDocNum As String = oForm.Items.Item("DocNum").Specific.string
                            ' Matrix rows are 1-based and data source records 0-based, hence
                            ' pVal.Row - 1. This works only while the matrix and the data source
                            ' hold the rows in the same order.
                            Dim sLineId As String = odbds_CRLC.GetValue("LineId", pVal.Row - 1)
                            ' The clicked row number is kept in the shared
                            ' GlobalObject.IsSelectRow.
                            GlobalObject.IsSelectRow = pVal.Row
                            Dim oForm_Pro As SAPbouiCOM.Form
                            Dim FormCount_Pro As Integer = GlobalObject.FormCount
                            ' Opens the parent batch-selection form for the transfer quantity.
                            ' MMS_INIT.sTitleKeyName is passed as the last argument.
                            oForm_Pro = FormCreate(GlobalObject.SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.裁切计划单_批次_选择.xml"), FormCount_Pro, MMS_INIT.sTitleKeyName)
                            GlobalObject.FormCount = FormCount_Pro
                            oForm = oForm_Pro
                            ' Registers the picker as a child of this form, so events on the plan
                            ' are redirected to the picker until the entry is removed.
                            GlobalObject.Form_ModuleHas.Add(pVal.FormUID, oForm.UniqueID)
                            GlobalObject.Module_FormModuleHas.Add(oForm.UniqueID, pVal.FormUID)

                            Dim oGrid_Sampe As SAPbouiCOM.Grid
                            oGrid_Sampe = oForm.Items.Item("Grid").Specific
                            ' The picker's header fields receive the item, quantity, document
                            ' number, line id and warehouse, so the picker has the context of the
                            ' plan line it serves.
                            oForm.Items.Item("ItemCode").Specific.string = CropCode
                            oForm.Items.Item("Quantity").Specific.string = sQuantity
                            oForm.Items.Item("DocEntry").Specific.string = sDocNum
                            oForm.Items.Item("LineId").Specific.string = sLineId
                            oForm.Items.Item("WhsCode").Specific.string = WareCode
                            oForm.Freeze(True)
                            ' Lists every batch of the item that has a positive quantity in the
                            ' row's warehouse, ordered by admission date and internal number.
                            ' 已分配数量(所有) sums SJ_BatchSelect rows with DocStatus 'Y' across all
                            ' documents. 已分配数量(本单) is this line's own SJ_CROP selection. 可分配数量 is
                            ' stock minus the all-documents total: 100 on hand with 30 allocated
                            ' gives 70. 分配数量 starts at this line's current selection.
                            sSQL = "select t1.InDate 入库日期,t1.SysNumber 内部批次,t1.DistNumber 批次号
                                , t1.ItemCode 物料代码,t3.U_ItemXH 物料型号 ,t1.U_TCardCode 锁定客户代码
                                ,t1.U_TCardName 锁定客户,t1.U_WhsName 仓库名称,t1.U_SlpName 业务员,t2.Quantity 数量
                                , t4.Quantity  [已分配数量(所有)] , Isnull(t5.Quantity,0) [已分配数量(本单)], Isnull(t2.Quantity,0) - Isnull(t4.Quantity,0) 可分配数量
                                , Isnull(t5.Quantity,0) 分配数量
                                from OBTN t1 left join OBTQ t2 on t1.SysNumber = t2.SysNumber and t1.ItemCode = t2.ItemCode
                                left join OITM t3 on t1.ItemCode = t3.ItemCode  
		                        left join  (
                                            select ItemCode,SysNumber , Sum(Quantity)  Quantity
											from SJ_BatchSelect t1 
                                            where Isnull(DocStatus,'N') = 'Y'
											group by ItemCode,SysNumber  
                                        ) t4 on t1.ItemCode = t4.ItemCode and t1.SysNumber = t4.SysNumber  
								left join (
                                            select ItemCode, SysNumber,Quantity from SJ_BatchSelect 
                                            where DocEntry = '" & sDocNum & "' 
                                            and LineId = '" & sLineId & "' and Isnull(DocStatus,'N') = 'Y' and DocType = 'SJ_CROP'
                                        ) t5 on t1.ItemCode = t5.ItemCode and t1.SysNumber = t5.SysNumber       
                                left join OWHS t6 on t2.WhsCode = t6.WhsCode                                   
                            where t1.ItemCode = '" & CropCode & "' and t2.Quantity > 0  and t2.WhsCode = '" & WareCode & "'
                            order by t1.InDate, t1.SysNumber "
                            ' The query runs once through Get_DataRow only to test whether any
                            ' rows exist. The grid is filled by a second execution below.
                            Dim BatchSelectRecordSet_Temp As System.Data.DataRow() = PublicFun.Get_DataRow(sSQL, GlobalObject.Connection, "")

                            If BatchSelectRecordSet_Temp.Length > 0 Then
                                oForm.Freeze(True)
                                oGrid_Sampe = oForm.Items.Item("Grid").Specific
                                Dim odt_01 As SAPbouiCOM.DataTable
                                odt_01 = oForm.DataSources.DataTables.Item("DataTable")
                                ' DataTables.Item(0) is expected to be the same table as the one
                                ' named "DataTable", because the grid is bound to that name right
                                ' after the query runs.
                                oForm.DataSources.DataTables.Item(0).ExecuteQuery(sSQL)
                                oGrid_Sampe.DataTable = oForm.DataSources.DataTables.Item("DataTable")

                                ' Sets a link type on the item column so each code shows a link
                                ' arrow.
                                oGrid_Sampe.Columns.Item("物料代码").LinkedObjectType = "4"
                                ' Every column header becomes sortable.
                                For i As Integer = 0 To oGrid_Sampe.Columns.Count - 1
                                    oGrid_Sampe.Columns.Item(i).TitleObject.Sortable = True
                                Next
                                ' Every column except 分配数量 is locked below, so the allocated
                                ' quantity is the only value the user can type.
                                oGrid_Sampe.Columns.Item("业务员").Editable = False
                                oGrid_Sampe.Columns.Item("锁定客户代码").Editable = False
                                oGrid_Sampe.Columns.Item("可分配数量").Editable = False
                                oGrid_Sampe.Columns.Item("物料型号").Editable = False
                                oGrid_Sampe.Columns.Item("锁定客户").Editable = False
                                oGrid_Sampe.Columns.Item("仓库名称").Editable = False
                                oGrid_Sampe.Columns.Item("入库日期").Editable = False
                                ' A width of 0 hides the internal batch number from view while
                                ' keeping it in the DataTable for the picker's own code.
                                oGrid_Sampe.Columns.Item("内部批次").Width = 0
                                oGrid_Sampe.Columns.Item("物料代码").Editable = False
                                oGrid_Sampe.Columns.Item("数量").Editable = False
                                oGrid_Sampe.Columns.Item("批次号").Editable = False
                                oGrid_Sampe.Columns.Item("内部批次").Editable = False
                                oGrid_Sampe.Columns.Item("已分配数量(所有)").Editable = False
                                oGrid_Sampe.Columns.Item("已分配数量(本单)").Editable = False
                                ' The automatic sum shows the total being allocated under the 分配数量
                                ' column.
                                oGrid_Sampe.Columns.Item("分配数量").ColumnSetting.SumType = SAPbouiCOM.BoColumnSumType.bst_Auto
                                oForm.Freeze(False)

                            Else
                                ' With no batches available, the grid is still bound to its
                                ' DataTable and then cleared, so it opens empty rather than
                                ' showing stale rows.
                                GlobalObject.SboApplication.SetStatusBarMessage("无批次数量", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                oGrid_Sampe = oForm.Items.Item("Grid").Specific
                                oGrid_Sampe.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                                oGrid_Sampe.DataTable.Clear()
                            End If
                            oForm.Freeze(False)
                        End If
                    End If


                    '出货的
                    If pVal.ItemUID = "Mat1" And pVal.ColUID = "ActQty" And pVal.BeforeAction = False Then

                        ' The issue-batch picker also requires a saved plan, for the same reason
                        ' as the Quantity picker above.
                        If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                            GlobalObject.SboApplication.SetStatusBarMessage("请在确定模式下执行此操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            BubbleEvent = False
                            Exit Sub
                        Else
                            Dim odbdsLines As SAPbouiCOM.DBDataSource
                            odbdsLines = oForm.DataSources.DBDataSources.Item("@SJ_CROP1")
                            oMatrix_Temp = oForm.Items.Item("Mat1").Specific

                            Dim CropCode As String = oMatrix_Temp.Columns.Item("ProtCode").Cells.Item(pVal.Row).Specific.string
                            Dim sQuantity As String = oMatrix_Temp.Columns.Item("ActQty").Cells.Item(pVal.Row).Specific.string
                            ' The picker header's warehouse is the row's to-warehouse (TWhsCode),
                            ' which is where the parent sits after the transfer. The query below
                            ' filters SJ_BatchSelect by the row's WareCode instead.
                            Dim WareCode As String = oMatrix_Temp.Columns.Item("TWhsCode").Cells.Item(pVal.Row).Specific.string

                            Dim sDocNum As String = oForm.Items.Item("DocNum").Specific.string
                            Dim sLineId As String = odbdsLines.GetValue("LineId", pVal.Row - 1)
                            GlobalObject.IsSelectRow = pVal.Row
                            Dim oForm_Pro As SAPbouiCOM.Form
                            Dim FormCount_Pro As Integer = GlobalObject.FormCount
                            ' Opens the shipment batch-selection form, a different XML resource
                            ' from the Quantity picker, and registers it as a child form in the
                            ' same way.
                            oForm_Pro = FormCreate(GlobalObject.SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.裁切计划单_出货批次_选择.xml"), FormCount_Pro, MMS_INIT.sTitleKeyName)
                            GlobalObject.FormCount = FormCount_Pro
                            oForm = oForm_Pro
                            GlobalObject.Form_ModuleHas.Add(pVal.FormUID, oForm.UniqueID)
                            GlobalObject.Module_FormModuleHas.Add(oForm.UniqueID, pVal.FormUID)

                            Dim oGrid_Sampe As SAPbouiCOM.Grid
                            oGrid_Sampe = oForm.Items.Item("Grid").Specific
                            oForm.Items.Item("ItemCode").Specific.string = CropCode
                            oForm.Items.Item("Quantity").Specific.string = sQuantity
                            oForm.Items.Item("DocEntry").Specific.string = sDocNum
                            oForm.Items.Item("LineId").Specific.string = sLineId
                            oForm.Items.Item("WhsCode").Specific.string = WareCode
                            oForm.Freeze(True)
                            ' Offers only the batches already chosen for this line's 母件转储
                            ' transfer, not general stock. 可分配数量 equals the transferred quantity,
                            ' and 已分配数量(本单) and 分配数量 show this line's current 母件出库 selection,
                            ' matched by item and internal batch number. Quantities are rounded to
                            ' 2 decimals for display.
                            sSQL = "select t1.InDate 入库日期,t1.SysNumber 内部批次,t1.DistNumber 批次号, t1.ItemCode 物料代码,t3.U_ItemXH 物料型号,
	                                t1.U_TCardCode 锁定客户代码,t1.U_TCardName 锁定客户,t4.WhsName 仓库名称,t1.U_SlpName 业务员,round(t0.Quantity,2) 母件转储数量,
	                                round(Isnull(t5.Quantity,0),2) [已分配数量(本单)],round(t0.Quantity,2) 可分配数量,round(Isnull(t5.Quantity,0),2) 分配数量
                                from SJ_BatchSelect t0 left join OBTN t1 on t1.DistNumber=t0.DistNumber and t1.ItemCode=t0.ItemCode
                                left join OITM t3 on t0.ItemCode=t3.ItemCode
								left join OWHS t4 on t0.WhsCode=t4.WhsCode
                                left join (
                                    select ItemCode, SysNumber,Quantity from SJ_BatchSelect 
                                    where DocEntry =  '" & sDocNum & "' 
                                    and LineId = '" & sLineId & "' and Isnull(DocStatus,'N') = 'Y' and DocType = 'SJ_CROP' and BaseType='母件出库'
                                    ) t5 on t1.ItemCode = t5.ItemCode and t1.SysNumber = t5.SysNumber 
                                where t0.DocType='SJ_CROP' and t0.BaseType='母件转储' and t0.DocEntry = '" & sDocNum & "'  and t0.LineId='" & sLineId & "'
                                and t0.ItemCode = '" & CropCode & "' and t0.WhsCode = '" & oMatrix_Temp.Columns.Item("WareCode").Cells.Item(pVal.Row).Specific.string & "'
                                order by t1.InDate, t1.SysNumber "
                            ' As in the Quantity picker, the first execution only checks for rows
                            ' and the grid is filled by ExecuteQuery.
                            Dim BatchSelectRecordSet_Temp As System.Data.DataRow() = PublicFun.Get_DataRow(sSQL, GlobalObject.Connection, "")

                            If BatchSelectRecordSet_Temp.Length > 0 Then
                                oForm.Freeze(True)
                                oGrid_Sampe = oForm.Items.Item("Grid").Specific
                                Dim odt_01 As SAPbouiCOM.DataTable
                                odt_01 = oForm.DataSources.DataTables.Item("DataTable")
                                oForm.DataSources.DataTables.Item(0).ExecuteQuery(sSQL)
                                oGrid_Sampe.DataTable = oForm.DataSources.DataTables.Item("DataTable")

                                oGrid_Sampe.Columns.Item("物料代码").LinkedObjectType = "4"
                                For i As Integer = 0 To oGrid_Sampe.Columns.Count - 1
                                    oGrid_Sampe.Columns.Item(i).TitleObject.Sortable = True
                                Next
                                ' All informational columns are locked, leaving 分配数量 as the only
                                ' editable value. The internal batch number is hidden with width
                                ' 0.
                                oGrid_Sampe.Columns.Item("入库日期").Editable = False
                                oGrid_Sampe.Columns.Item("内部批次").Width = 0
                                oGrid_Sampe.Columns.Item("内部批次").Editable = False
                                oGrid_Sampe.Columns.Item("批次号").Editable = False
                                oGrid_Sampe.Columns.Item("物料代码").Editable = False
                                oGrid_Sampe.Columns.Item("物料型号").Editable = False
                                oGrid_Sampe.Columns.Item("锁定客户代码").Editable = False
                                oGrid_Sampe.Columns.Item("锁定客户").Editable = False
                                oGrid_Sampe.Columns.Item("仓库名称").Editable = False
                                oGrid_Sampe.Columns.Item("业务员").Editable = False
                                oGrid_Sampe.Columns.Item("母件转储数量").Editable = False
                                oGrid_Sampe.Columns.Item("已分配数量(本单)").Editable = False
                                oGrid_Sampe.Columns.Item("可分配数量").Editable = False
                                oGrid_Sampe.Columns.Item("分配数量").ColumnSetting.SumType = SAPbouiCOM.BoColumnSumType.bst_Auto
                                oForm.Freeze(False)
                            Else
                                ' No transfer batches for this line means there is nothing to
                                ' issue, and the grid is cleared.
                                GlobalObject.SboApplication.SetStatusBarMessage("无批次数量", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                oGrid_Sampe = oForm.Items.Item("Grid").Specific
                                oGrid_Sampe.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                                oGrid_Sampe.DataTable.Clear()
                            End If
                            oForm.Freeze(False)
                        End If
                    End If

                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    ' The clicked item UID is stored in spValItemUID on every click, in both the
                    ' before and the after phase.
                    spValItemUID = pVal.ItemUID
                    ' Tab clicks F1–F7 are handled after the platform acts. All other buttons in
                    ' this Case are reached through the ElseIf chain only when BeforeAction is
                    ' True, so they run before the platform's own click handling, and setting
                    ' BubbleEvent False stops it.
                    If pVal.BeforeAction = False Then

                        '点击 M F FH FZ 表头
                        If pVal.BeforeAction = False And pVal.ItemUID = "F1" Then
                            ' F1 and F2 only switch the visible pane. F3–F7 also run a query to
                            ' fill that pane's grid.
                            oForm.PaneLevel = 1
                        ElseIf pVal.BeforeAction = False And pVal.ItemUID = "F2" Then
                            oForm.PaneLevel = 2
                        ElseIf pVal.BeforeAction = False And pVal.ItemUID = "F3" Then
                            ' The summary panes need a document number. Without one the click is
                            ' cancelled with the OK-mode message.
                            If Trim(oForm.Items.Item("DocNum").Specific.string) <> "" Then
                                oForm.Freeze(True)
                                oForm.PaneLevel = 3

                                ' Compares planned with batch-allocated quantities per line for
                                ' three kinds. 母件转储 uses the U_Quantity total against 母件转储
                                ' selections; 母件出库 uses U_ActQty against 母件出库 selections; 子件 uses
                                ' the [@SJ_CROP2] U_Count total against every SJ_CROP selection
                                ' for that line and item. 差异 is planned minus allocated, so 100
                                ' planned with 60 allocated shows 40.
                                sSQL = "
                                select '母件转储' '类型',t1.LineId 行号,t1.U_ProtCode 物料代码,t3.ItemName 物料名称,t3.U_ItemGG 规格型号,t1.U_Qty 裁切数量,
                                    Isnull(t2.Quantity,0) 已分配数量,t1.U_Qty - Isnull(t2.Quantity,0) 差异
                                from
	                                (select t1.DocEntry ,t2.LineId  ,t2.U_ProtCode ,Sum(t2.U_Quantity)  U_Qty
	                                from  [@SJ_CROP] t1 left join [@SJ_CROP1] t2 on t1.DocEntry = t2.DocEntry 
	                                where t1.DocEntry ='" & oForm.Items.Item("DocNum").Specific.string & "'
	                                group by t1.DocEntry ,t2.LineId  ,t2.U_ProtCode ) t1 
                                left join 
	                                (select t1.DocEntry,t1.LineId,t1.ItemCode,Sum(t1.Quantity) Quantity
	                                from SJ_BatchSelect t1
	                                where DocType='SJ_CROP' and BaseType='母件转储' and DocEntry ='" & oForm.Items.Item("DocNum").Specific.string & "'  
	                                group by t1.DocEntry,t1.LineId,t1.ItemCode ) t2
                                on t1.DocEntry = t2.DocEntry and t1.LineId = t2.LineId and t1.U_ProtCode = t2.ItemCode
                                left join OITM t3 on t1.U_ProtCode=t3.ItemCode 
                                union all
                                select '母件出库' '类型',t1.LineId 行号,t1.U_ProtCode 物料代码,t3.ItemName 物料名称,t3.U_ItemGG 规格型号,t1.U_Qty 裁切数量,
                                    Isnull(t2.Quantity,0) 已分配数量,t1.U_Qty - Isnull(t2.Quantity,0) 差异
                                from
	                                (select t1.DocEntry ,t2.LineId  ,t2.U_ProtCode ,Sum(t2.U_ActQty)  U_Qty
	                                from  [@SJ_CROP] t1 left join [@SJ_CROP1] t2 on t1.DocEntry = t2.DocEntry 
	                                where t1.DocEntry ='" & oForm.Items.Item("DocNum").Specific.string & "'
	                                group by t1.DocEntry ,t2.LineId  ,t2.U_ProtCode ) t1 
                                left join 
	                                (select t1.DocEntry,t1.LineId,t1.ItemCode,Sum(t1.Quantity) Quantity
	                                from SJ_BatchSelect t1
	                                where DocType='SJ_CROP' and BaseType='母件出库' and DocEntry ='" & oForm.Items.Item("DocNum").Specific.string & "'  
	                                group by t1.DocEntry,t1.LineId,t1.ItemCode ) t2
                                on t1.DocEntry = t2.DocEntry and t1.LineId = t2.LineId and t1.U_ProtCode = t2.ItemCode
                                left join OITM t3 on t1.U_ProtCode=t3.ItemCode
                                union all
                                select '子件' '类型',t1.LineId 行号,t1.U_MatCode 物料代码,t3.ItemName 物料名称,t3.U_ItemGG 规格型号,t1.U_Qty 裁切数量,
                                    Isnull(t2.Quantity,0) 已分配数量,t1.U_Qty - Isnull(t2.Quantity,0) 差异
                                from
	                                (select t1.DocEntry ,t2.LineId  ,t2.U_MatCode ,Sum(t2.U_Count)  U_Qty
	                                from  [@SJ_CROP] t1 left join [@SJ_CROP2] t2 on t1.DocEntry = t2.DocEntry 
	                                where t1.DocEntry =  '" & oForm.Items.Item("DocNum").Specific.string & "'
	                                group by t1.DocEntry ,t2.LineId  ,t2.U_MatCode ) t1 
                                left join 
	                                (select t1.DocEntry,t1.LineId,t1.ItemCode,Sum(t1.Quantity)  Quantity
	                                from SJ_BatchSelect t1
	                                where DocType='SJ_CROP' and DocEntry = '" & oForm.Items.Item("DocNum").Specific.string & "'
	                                group by t1.DocEntry,t1.LineId,t1.ItemCode) t2
                                on t1.DocEntry = t2.DocEntry and t1.LineId = t2.LineId and t1.U_MatCode = t2.ItemCode
                                left join OITM t3 on t1.U_MatCode=t3.ItemCode "

                                ' The rows fetched here only decide between filling the grid and
                                ' clearing it. The grid data comes from ExecuteQuery.
                                Dim DGazeRecord As System.Data.DataRow() = PublicFun.Get_DataRow(sSQL, GlobalObject.Connection, "")
                                If DGazeRecord.Length > 0 Then
                                    oForm.Freeze(True)
                                    Dim oGrid_Temp As SAPbouiCOM.Grid
                                    Dim odt_01 As SAPbouiCOM.DataTable

                                    oGrid_Temp = oForm.Items.Item("Grid3").Specific
                                    odt_01 = oForm.DataSources.DataTables.Item("DataTable")
                                    ' Executing into the named DataTable and then binding Grid3 to
                                    ' it replaces whatever an earlier pane left in that shared
                                    ' table.
                                    oForm.DataSources.DataTables.Item(0).ExecuteQuery(sSQL)
                                    oGrid_Temp.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                                    ' The link type makes item codes open through their link
                                    ' arrow. The loop then makes every column sortable.
                                    oGrid_Temp.Columns.Item("物料代码").LinkedObjectType = "4"


                                    For i As Integer = 0 To oGrid_Temp.Columns.Count - 1
                                        oGrid_Temp.Columns.Item(i).TitleObject.Sortable = True
                                    Next
                                    oForm.Freeze(False)
                                Else
                                    ' An empty result clears the shared DataTable, so Grid3 cannot
                                    ' show data left from a previous query.
                                    GlobalObject.SboApplication.SetStatusBarMessage("无查询数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                    Dim oGrid As SAPbouiCOM.Grid
                                    oGrid = oForm.Items.Item("Grid3").Specific
                                    oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                                    oGrid.DataTable.Clear()
                                End If
                                oForm.Freeze(False)
                            Else
                                ' This message is also what appears when DocNum is empty on a new,
                                ' unsaved form.
                                GlobalObject.SboApplication.SetStatusBarMessage("请在确定模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If
                        ElseIf pVal.BeforeAction = False And pVal.ItemUID = "F4" Then
                            If Trim(oForm.Items.Item("DocNum").Specific.string) <> "" Then
                                oForm.PaneLevel = 4
                                ' Lists each batch row selected for the document, tagged by kind:
                                ' parent transfer, parent issue (both joined to [@SJ_CROP1] on
                                ' line and item), and child (joined to [@SJ_CROP2]). The child
                                ' part has no BaseType filter, so any SJ_CROP selection whose line
                                ' and item match a child line is listed there.
                                sSQL = "
                                    select '母件转储' '类型',t1.ItemCode 物料编号,t4.ItemName 物料名称,t4.U_ItemGG 规格型号,t1.DistNumber 批次 ,t1.Quantity 数量 ,t1.WhsCode 仓库代码,t3.WhsName 仓库名称
                                    from SJ_BatchSelect t1 inner join [@SJ_CROP1] t2 on t1.DocEntry =t2.DocEntry and t1.LineId = t2.LineId and t1.ItemCode=t2.U_ProtCode
                                    left join OWHS t3 on t1.WhsCode=t3.WhsCode 
                                    left join OITM t4 on t1.ItemCode=t4.ItemCode 
                                    where t1.DocType='SJ_CROP' and BaseType='母件转储' and t1.DocEntry = '" & oForm.Items.Item("DocNum").Specific.string & "'
                                    union all
                                    select '母件出库' '类型',t1.ItemCode 物料编号,t4.ItemName 物料名称,t4.U_ItemGG 规格型号,t1.DistNumber 批次 ,t1.Quantity 数量 ,t1.WhsCode 仓库代码,t3.WhsName 仓库名称
                                    from SJ_BatchSelect t1 inner join [@SJ_CROP1] t2 on t1.DocEntry =t2.DocEntry and t1.LineId = t2.LineId and t1.ItemCode=t2.U_ProtCode
                                    left join OWHS t3 on t1.WhsCode=t3.WhsCode 
                                    left join OITM t4 on t1.ItemCode=t4.ItemCode 
                                    where t1.DocType='SJ_CROP' and BaseType='母件出库' and t1.DocEntry = '" & oForm.Items.Item("DocNum").Specific.string & "'
                                    union all
                                    select '子件' '类型',t1.ItemCode 物料编号,t4.ItemName 物料名称,t4.U_ItemGG 规格型号,t1.DistNumber 批次 ,t1.Quantity 数量 ,t1.WhsCode 仓库代码,t3.WhsName 仓库名称
                                    from SJ_BatchSelect t1 inner join [@SJ_CROP2] t2 on t1.DocEntry =t2.DocEntry and t1.LineId = t2.LineId  and t1.ItemCode=t2.U_MatCode
                                    left join OWHS t3 on t1.WhsCode=t3.WhsCode 
                                    left join OITM t4 on t1.ItemCode=t4.ItemCode 
                                    where t1.DocType='SJ_CROP' and t1.DocEntry = '" & oForm.Items.Item("DocNum").Specific.string & "' "

                                Dim DGazeRecord As System.Data.DataRow() = PublicFun.Get_DataRow(sSQL, GlobalObject.Connection, "")
                                If DGazeRecord.Length > 0 Then
                                    Dim oGrid_Temp As SAPbouiCOM.Grid
                                    Dim odt_01 As SAPbouiCOM.DataTable
                                    oGrid_Temp = oForm.Items.Item("Grid4").Specific
                                    odt_01 = oForm.DataSources.DataTables.Item("DataTable")
                                    oForm.DataSources.DataTables.Item(0).ExecuteQuery(sSQL)
                                    oGrid_Temp.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                                    ' Item and warehouse codes get link types so each row can be
                                    ' opened through its link arrow.
                                    oGrid_Temp.Columns.Item("物料编号").LinkedObjectType = "4"
                                    oGrid_Temp.Columns.Item("仓库代码").LinkedObjectType = "64"
                                    For i As Integer = 0 To oGrid_Temp.Columns.Count - 1
                                        oGrid_Temp.Columns.Item(i).TitleObject.Sortable = True
                                    Next
                                    oForm.Freeze(False)
                                Else
                                    GlobalObject.SboApplication.SetStatusBarMessage("无查询数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                    Dim oGrid As SAPbouiCOM.Grid
                                    oGrid = oForm.Items.Item("Grid4").Specific
                                    oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                                    oGrid.DataTable.Clear()
                                End If
                                oForm.Freeze(False)
                            Else
                                GlobalObject.SboApplication.SetStatusBarMessage("请在确定模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If
                        ElseIf pVal.BeforeAction = False And pVal.ItemUID = "F5" Then
                            ' Pane 5 is the child-only version of the F3 difference summary, with
                            ' the same planned-minus-allocated 差异.
                            If Trim(oForm.Items.Item("DocNum").Specific.string) <> "" Then
                                oForm.PaneLevel = 5
                                ' Child planned quantities are U_Count totals per line and item,
                                ' compared with all SJ_CROP selections for the same line and item.
                                sSQL = "
                                select t1.LineId 行号,t1.U_MatCode 物料代码,t3.ItemName 物料名称,t3.U_ItemGG 规格型号,t1.U_Qty 裁切数量,
                                    Isnull(t2.Quantity,0) 已分配数量,t1.U_Qty - Isnull(t2.Quantity,0) 差异
                                from
	                                (select t1.DocEntry ,t2.LineId  ,t2.U_MatCode ,Sum(t2.U_Count)  U_Qty
	                                from  [@SJ_CROP] t1 left join [@SJ_CROP2] t2 on t1.DocEntry = t2.DocEntry 
	                                where t1.DocEntry =  '" & oForm.Items.Item("DocNum").Specific.string & "' 
	                                group by t1.DocEntry ,t2.LineId  ,t2.U_MatCode ) t1 
                                left join 
	                                (select t1.DocEntry,t1.LineId,t1.ItemCode,Sum(t1.Quantity)  Quantity
	                                from SJ_BatchSelect t1
	                                where DocType='SJ_CROP' and DocEntry = '" & oForm.Items.Item("DocNum").Specific.string & "'  
	                                group by t1.DocEntry,t1.LineId,t1.ItemCode) t2
                                on t1.DocEntry = t2.DocEntry and t1.LineId = t2.LineId and t1.U_MatCode = t2.ItemCode
                                left join OITM t3 on t1.U_MatCode=t3.ItemCode "

                                Dim DGazeRecord As System.Data.DataRow() = PublicFun.Get_DataRow(sSQL, GlobalObject.Connection, "")
                                If DGazeRecord.Length > 0 Then
                                    Dim oGrid_Temp As SAPbouiCOM.Grid
                                    Dim odt_01 As SAPbouiCOM.DataTable
                                    oGrid_Temp = oForm.Items.Item("Grid5").Specific
                                    odt_01 = oForm.DataSources.DataTables.Item("DataTable")
                                    oForm.DataSources.DataTables.Item(0).ExecuteQuery(sSQL)
                                    oGrid_Temp.DataTable = oForm.DataSources.DataTables.Item("DataTable")

                                    oGrid_Temp.Columns.Item("物料代码").LinkedObjectType = "4"
                                    For i As Integer = 0 To oGrid_Temp.Columns.Count - 1
                                        oGrid_Temp.Columns.Item(i).TitleObject.Sortable = True
                                    Next
                                    oForm.Freeze(False)
                                Else
                                    GlobalObject.SboApplication.SetStatusBarMessage("无查询数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                    Dim oGrid As SAPbouiCOM.Grid
                                    oGrid = oForm.Items.Item("Grid5").Specific
                                    oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                                    oGrid.DataTable.Clear()
                                End If
                                oForm.Freeze(False)
                            Else
                                GlobalObject.SboApplication.SetStatusBarMessage("请在确定模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If
                        ElseIf pVal.BeforeAction = False And pVal.ItemUID = "F6" Then
                            ' Pane 6 lists the individual child batch selections with warehouse
                            ' names, in the same shape as the child part of F4.
                            If Trim(oForm.Items.Item("DocNum").Specific.string) <> "" Then
                                oForm.PaneLevel = 6
                                sSQL = "
                                 select t1.ItemCode 物料编号,t4.ItemName 物料名称,t4.U_ItemGG 规格型号,t1.DistNumber 批次 ,t1.Quantity 数量 ,t1.WhsCode 仓库代码,t3.WhsName 仓库名称
                                    from SJ_BatchSelect t1 inner join [@SJ_CROP2] t2 on t1.DocEntry =t2.DocEntry and t1.LineId = t2.LineId  and t1.ItemCode=t2.U_MatCode
                                    left join OWHS t3 on t1.WhsCode=t3.WhsCode 
								    left join OITM t4 on t1.ItemCode=t4.ItemCode 
	                                where t1.DocType='SJ_CROP' and t1.DocEntry =  '" & oForm.Items.Item("DocNum").Specific.string & "' "

                                Dim DGazeRecord As System.Data.DataRow() = PublicFun.Get_DataRow(sSQL, GlobalObject.Connection, "")
                                If DGazeRecord.Length > 0 Then
                                    Dim oGrid_Temp As SAPbouiCOM.Grid
                                    Dim odt_01 As SAPbouiCOM.DataTable
                                    oGrid_Temp = oForm.Items.Item("Grid6").Specific
                                    odt_01 = oForm.DataSources.DataTables.Item("DataTable")
                                    oForm.DataSources.DataTables.Item(0).ExecuteQuery(sSQL)
                                    oGrid_Temp.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                                    oGrid_Temp.Columns.Item("物料编号").LinkedObjectType = "4"
                                    oGrid_Temp.Columns.Item("仓库代码").LinkedObjectType = "64"
                                    For i As Integer = 0 To oGrid_Temp.Columns.Count - 1
                                        oGrid_Temp.Columns.Item(i).TitleObject.Sortable = True
                                    Next
                                    oForm.Freeze(False)
                                Else
                                    GlobalObject.SboApplication.SetStatusBarMessage("无查询数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                    Dim oGrid As SAPbouiCOM.Grid
                                    oGrid = oForm.Items.Item("Grid6").Specific
                                    oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                                    oGrid.DataTable.Clear()
                                End If
                                oForm.Freeze(False)
                            Else
                                GlobalObject.SboApplication.SetStatusBarMessage("请在确定模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If

                        ElseIf pVal.BeforeAction = False And pVal.ItemUID = "F7" Then
                            ' Pane 7 lists every inspection record whose U_ChkPDoc is this
                            ' document, ordered by plan line, item and record number.
                            If Trim(oForm.Items.Item("DocNum").Specific.string) <> "" Then
                                oForm.PaneLevel = 7
                                ' The same query is reused by the Create2 button as a check that
                                ' inspection records exist.
                                sSQL = "select t0.U_ChkPLine 送检单行号,t0.DocNum 检验记录单号,t0.U_ItemCode 物料编号,t0.U_ItemName 物料描述,t3.U_ItemGG 规格型号,t0.U_BatchNo 批次号,t0.U_ChkQty 送检数量,
	                                t0.U_SQty 抽检数量,t0.U_GoodQty 合格数,t0.U_GoodQty2 让步合格,t0.U_LQty 不合格数,t0.U_ComQty 收货数量,t0.U_PassRate 合格率,t0.U_ChkDate 检验日期,
	                                t0.U_ChkTime 检验时间,t0.U_FResult 检验结论,t0.U_BResult 备注
                                from [@SJ_CRIR] t0 left join OITM t3 on t0.U_ItemCode=t3.ItemCode
                                where t0.U_ChkPDoc='" & oForm.Items.Item("DocNum").Specific.string & "'
                                order by t0.U_ChkPLine,t0.U_ItemCode,t0.DocNum" & vbLf

                                Dim DGazeRecord As System.Data.DataRow() = PublicFun.Get_DataRow(sSQL, GlobalObject.Connection, "")

                                If DGazeRecord.Length > 0 Then
                                    oForm.Freeze(True)
                                    Dim oGrid_Temp As SAPbouiCOM.Grid
                                    Dim odt_01 As SAPbouiCOM.DataTable
                                    oGrid_Temp = oForm.Items.Item("Grid7").Specific
                                    odt_01 = oForm.DataSources.DataTables.Item("DataTable")
                                    oForm.DataSources.DataTables.Item(0).ExecuteQuery(sSQL)
                                    oGrid_Temp.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                                    ' The SJ_CRIR link type on the record number is what raises
                                    ' the et_MATRIX_LINK_PRESSED handling at the top of this
                                    ' method.
                                    oGrid_Temp.Columns.Item("检验记录单号").LinkedObjectType = "SJ_CRIR"
                                    oGrid_Temp.Columns.Item("物料编号").LinkedObjectType = "4"
                                    For i As Integer = 0 To oGrid_Temp.Columns.Count - 1
                                        oGrid_Temp.Columns.Item(i).TitleObject.Sortable = True
                                        ' All Grid7 columns are read-only. Records are edited in
                                        ' their own form, opened through the link.
                                        oGrid_Temp.Columns.Item(i).Editable = False

                                    Next
                                    oForm.Freeze(False)
                                Else
                                    ' When F7 finds no rows, the grid is cleared and no message
                                    ' about the missing DocNum is given, unlike F3–F6.
                                    GlobalObject.SboApplication.SetStatusBarMessage("当前查询无数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                    Dim oGrid As SAPbouiCOM.Grid
                                    oGrid = oForm.Items.Item("Grid7").Specific
                                    oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                                    oGrid.DataTable.Clear()

                                End If

                            End If
                        End If

                    ElseIf pVal.ItemUID = "App" Then
                        ' Reached only in the before-action phase (see the F-tab test above).
                        ' Cancelling with BubbleEvent False here keeps the platform from
                        ' processing the button.
                        If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                            GlobalObject.SboApplication.SetStatusBarMessage("请在确定模式下执行此操作！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        Else
                            Try
                                oForm.Freeze(True)
                                ' Writes status 'A' straight to the database by DocNum, bypassing
                                ' the form's data source. The menu activation that follows reloads
                                ' the form so it shows the new status.
                                PublicFun.RecordSet("update [@SJ_CROP] Set u_Docstatus = 'A' WHERE DocNum = '" & Trim(oForm.Items.Item("DocNum").Specific.String) & "'", GlobalObject.Connection, "")
                                GlobalObject.SboApplication.ActivateMenuItem(CStr(1304))
                                ' Any exception in the Try is swallowed by the empty Catch.
                                ' Finally still unfreezes the form.
                                GlobalObject.SboApplication.SetStatusBarMessage("PMC确认成功！", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            Catch ex As Exception

                            Finally
                                oForm.Freeze(False)

                            End Try
                        End If

                    ElseIf pVal.ItemUID = "CQApp" Then
                        If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                            GlobalObject.SboApplication.SetStatusBarMessage("请在确定模式下执行此操作！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        Else
                            Try
                                oForm.Freeze(True)
                                ' Same pattern as the App button, but writes status 'C'.
                                PublicFun.RecordSet("update [@SJ_CROP] Set u_Docstatus = 'C' WHERE DocNum = '" & Trim(oForm.Items.Item("DocNum").Specific.String) & "'", GlobalObject.Connection, "")
                                GlobalObject.SboApplication.ActivateMenuItem(CStr(1304))
                                GlobalObject.SboApplication.SetStatusBarMessage("裁切确认成功！", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            Catch ex As Exception

                            Finally
                                oForm.Freeze(False)

                            End Try
                        End If

                    ElseIf pVal.ItemUID = "Check" Then
                        If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                            GlobalObject.SboApplication.SetStatusBarMessage("请在确定模式下执行此操作！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        Else
                            Try
                                oForm.Freeze(True)
                                ' Same pattern again, writing status 'D'.
                                PublicFun.RecordSet("update [@SJ_CROP] Set u_Docstatus = 'D' WHERE DocNum = '" & Trim(oForm.Items.Item("DocNum").Specific.String) & "'", GlobalObject.Connection, "")
                                GlobalObject.SboApplication.ActivateMenuItem(CStr(1304))
                                GlobalObject.SboApplication.SetStatusBarMessage("检验确认成功！", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            Catch ex As Exception

                            Finally
                                oForm.Freeze(False)

                            End Try
                        End If

                    ElseIf pVal.ItemUID = "Batch" Then
                        If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                            GlobalObject.SboApplication.SetStatusBarMessage("请在确定模式下执行此操作！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        Else
                            Try
                                oForm.Freeze(True)

                                ' These values are declared once outside the loop and are not
                                ' reset per row. A row whose query returns nothing therefore
                                ' receives the previous row's batch and date.
                                Dim SelectDistNumber As String = ""
                                Dim SelectInToDate As String = ""
                                sSQL = ""
                                ' The batch values go into the @SJ_CROP2 data source, one record
                                ' for each visible Mat2 row, using index i - 1.
                                oDBDataSource_Temp = oForm.DataSources.DBDataSources.Item("@SJ_CROP2")
                                oMatrix_Temp = oForm.Items.Item("Mat2").Specific
                                NowDate = PublicFun.Get_NowDate(GlobalObject.Connection)
                                ' For each child row, the same single-batch query as the Count
                                ' double-click is run, keyed on the row's U_MItemCode from the
                                ' data source.
                                For i As Integer = 1 To oMatrix_Temp.VisualRowCount
                                    sSQL = "select t0.DistNumber,convert(nvarchar(10),t2.InDate ,112)
                                            from SJ_BatchSelect t0 
                                            inner join (
	                                            select t0.DocEntry,t1.ItemCode,t1.BaseType
	                                            from [@SJ_CROP1] t0 inner join SJ_BatchSelect t1 on t0.DocEntry=t1.DocEntry and t0.LineId=t1.LineId and t1.DocType=t0.Object 
	                                            where t1.DocType='SJ_CROP' and t1.BaseType='母件转储'
	                                            group by t0.DocEntry,t1.ItemCode,t1.BaseType
	                                            having COUNT(t1.DistNumber)=1
                                            )t1 on t0.DocEntry=t1.DocEntry and t1.ItemCode=t0.ItemCode and t0.BaseType=t1.BaseType
                                            left join OBTN t2 on t0.DistNumber=t2.DistNumber and t0.ItemCode=t2.ItemCode
                                            where   DocType='SJ_CROP' and t0.ItemCode='" & oDBDataSource_Temp.GetValue("U_MItemCode", i - 1) & "'  
                                            and t0.DocEntry=" & Trim(oForm.Items.Item("DocNum").Specific.String) & " "

                                    Dim RecordSet_Temp_DistNumber As System.Data.DataRow() = Get_DataRow(sSQL, GlobalObject.Connection, "")
                                    If RecordSet_Temp_DistNumber.Length > 0 Then
                                        SelectDistNumber = RecordSet_Temp_DistNumber(0).Item(0)
                                        SelectInToDate = RecordSet_Temp_DistNumber(0).Item(1)
                                    End If
                                    ' U_MInDate receives the parent batch's admission date as
                                    ' yyyymmdd text, and U_ZInDate receives the server date
                                    ' fetched once before the loop.
                                    oDBDataSource_Temp.SetValue("U_Batch", i - 1, SelectDistNumber)
                                    oDBDataSource_Temp.SetValue("U_MInDate", i - 1, SelectInToDate)
                                    oDBDataSource_Temp.SetValue("U_ZInDate", i - 1, NowDate)

                                Next
                                ' After the matrix is refreshed, the form is switched to update
                                ' mode, so the new batch values are stored only when the user
                                ' saves.
                                oMatrix_Temp.LoadFromDataSource()
                                If oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                                    oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                                End If

                                oForm.Freeze(False)
                            Catch ex As Exception

                            Finally
                                oForm.Freeze(False)
                            End Try
                        End If

                    ElseIf pVal.ItemUID = "CreateScan" Then
                        If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                            GlobalObject.SboApplication.SetStatusBarMessage("请在确定模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            BubbleEvent = False
                            Exit Sub
                        Else
                            Dim MDocNum As String = ""
                            MDocNum = oForm.Items.Item("DocNum").Specific.string
                            ' Label printing needs at least one chosen child line with positive
                            ' label quantity (U_BQQty) and label count (U_ZS). The DocNum text is
                            ' concatenated unquoted as the DocEntry value.
                            sSQL = "select * from  [@SJ_CROP2] where ISNULL(U_Choose,'N') ='Y' and ISNULL(U_BQQty,0)>0  and  ISNULL(U_ZS,0)>0 and DocEntry =" & MDocNum & ""
                            Dim oRecordSet_Temp_P10 As System.Data.DataRow() = PublicFun.Get_DataRow(sSQL, GlobalObject.Connection, "")
                            If oRecordSet_Temp_P10.Length <= 0 Then
                                GlobalObject.SboApplication.SetStatusBarMessage("请选则打印勾选，或者标签数量为0，再操作打印！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If
                            ' A printer must be chosen in the Wprint field.
                            If Trim(oForm.Items.Item("Wprint").Specific.String) = "" Then
                                GlobalObject.SboApplication.SetStatusBarMessage("请您先选择打印机在操作！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If
                            MDocNum = oForm.Items.Item("DocNum").Specific.string
                            ' No printing happens in this method. It resets U_ISDY to 'N',
                            ' increments the print counter U_DYqty, sets U_DYtype 'A' and stores
                            ' the printer name on the header row.
                            sSQL = "update [@SJ_CROP] Set U_ISDY = 'N', U_DYqty=isnull(U_DYqty,0)+1,U_DYtype = 'A',U_Wprint= '" & Trim(oForm.Items.Item("Wprint").Specific.String) & "' WHERE DocEntry =" & MDocNum & ""
                            oRecordSet_Temp_P10 = PublicFun.Get_DataRow(sSQL, GlobalObject.Connection, "")

                            ' The menu activation reloads the form so the changed header fields
                            ' are shown, and the message box then tells the user the request was
                            ' sent.
                            GlobalObject.SboApplication.ActivateMenuItem(CStr(1304))
                            GlobalObject.SboApplication.MessageBox("发送成功，正在打印标签...请稍等!", 1, "Ok", "", "")

                        End If

                    ElseIf pVal.ItemUID = "CreateTL" Then
                        If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                            GlobalObject.SboApplication.SetStatusBarMessage("请在确定模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            BubbleEvent = False
                            Exit Sub
                        Else
                            Dim MDocNum As String = ""
                            MDocNum = oForm.Items.Item("DocNum").Specific.string
                            ' Return labels need at least one chosen parent line with a positive
                            ' return quantity (U_TLQty).
                            sSQL = "select * from  [@SJ_CROP1] where ISNULL(U_Choose,'N') ='Y' and ISNULL(U_TLQty,0)>0  and DocEntry =" & MDocNum & ""
                            Dim oRecordSet_Temp_P10 As System.Data.DataRow() = PublicFun.Get_DataRow(sSQL, GlobalObject.Connection, "")
                            If oRecordSet_Temp_P10.Length <= 0 Then
                                GlobalObject.SboApplication.SetStatusBarMessage("请选则打印勾选，或者母件没有退料数量，再操作打印！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If
                            If Trim(oForm.Items.Item("Wprint").Specific.String) = "" Then
                                GlobalObject.SboApplication.SetStatusBarMessage("请您先选择打印机在操作！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If
                            MDocNum = oForm.Items.Item("DocNum").Specific.string
                            ' Same flags as CreateScan, but increments U_DYqty2 and sets U_DYtype
                            ' 'B'.
                            sSQL = "update [@SJ_CROP] Set U_ISDY = 'N', U_DYqty2=isnull(U_DYqty2,0)+1,U_DYtype = 'B',U_Wprint= '" & Trim(oForm.Items.Item("Wprint").Specific.String) & "' WHERE DocEntry =" & MDocNum & ""
                            oRecordSet_Temp_P10 = PublicFun.Get_DataRow(sSQL, GlobalObject.Connection, "")

                            GlobalObject.SboApplication.ActivateMenuItem(CStr(1304))
                            GlobalObject.SboApplication.MessageBox("发送成功，正在打印标签...请稍等!", 1, "Ok", "", "")

                        End If

                        '一键转储
                    ElseIf pVal.ItemUID = "ZCCreate" Then
                        ' The header data source is read from the loaded form, so the U_MSTDoc
                        ' check reflects the saved record, because OK mode is required first.
                        Dim odbdsHeader As SAPbouiCOM.DBDataSource
                        odbdsHeader = oForm.DataSources.DBDataSources.Item("@SJ_CROP")
                        If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                            GlobalObject.SboApplication.SetStatusBarMessage("请在确定模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            BubbleEvent = False
                            Exit Sub
                        End If
                        ' A stored transfer number blocks a second parent transfer for the same
                        ' plan. The check is on the header field only.
                        If Trim(odbdsHeader.GetValue("U_MSTDoc", 0)) <> "" Then
                            GlobalObject.SboApplication.SetStatusBarMessage("该单据已经创建母件转储单，操作终止！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            Exit Sub
                        End If

                        ' Finds the first parent line whose planned quantity (U_Quantity) or
                        ' batch-allocated quantity (U_FPQty) is zero. VisOrder is 0-based, so
                        ' adding 1 gives the row number the user sees.
                        sSQL = "select TOP 1 VisOrder+1 VisOrder,isnull(U_ProtCode,'') u_itemcode from  [@SJ_CROP1] 
                                where   DocEntry = '" & Trim(oForm.Items.Item("DocNum").Specific.String) & "' 
                                AND  (ISNULL(U_Quantity,0) = 0 or ISNULL(U_FPQty,0) = 0) ORDER BY VisOrder"
                        Dim oRecord_CHCK As System.Data.DataRow() = PublicFun.Get_DataRow(sSQL, GlobalObject.Connection, "")
                        If oRecord_CHCK.Length > 0 Then
                            GlobalObject.SboApplication.SetStatusBarMessage("行 - [" & Trim(oRecord_CHCK(0).Item(0)) & "] 对应物料 - [" & Trim(oRecord_CHCK(0).Item(1)) & "] 的计划数量未填或者转储数量未分配批次，请检查数据！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        End If

                        ' Both the from-warehouse (U_WareCode) and the to-warehouse (U_TWhsCode)
                        ' must be set on every parent line.
                        sSQL = "select TOP 1 VisOrder+1 VisOrder,isnull(U_ProtCode,'') u_itemcode from  [@SJ_CROP1] 
                                where DocEntry = '" & Trim(oForm.Items.Item("DocNum").Specific.String) & "' 
                                AND  (ISNULL(U_WareCode,'') = '' or ISNULL(U_TWhsCode,'') = '') ORDER BY VisOrder"
                        oRecord_CHCK = PublicFun.Get_DataRow(sSQL, GlobalObject.Connection, "")
                        If oRecord_CHCK.Length > 0 Then
                            GlobalObject.SboApplication.SetStatusBarMessage("母件行 - [" & Trim(oRecord_CHCK(0).Item(0)) & "] 仓库或者到仓库不能为空！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        End If

                        Dim MDocNum As String = oForm.Items.Item("DocNum").Specific.string
                        ' SetCompany is called with True before GlobalObject.SboCompany is used to
                        ' create the DI object.
                        SetCompany(True, GlobalObject.SboApplication, GlobalObject.SboCompany)

                        Dim oDocument As SAPbobsCOM.StockTransfer
                        ' A single stock transfer document holds one line for each parent line of
                        ' the plan.
                        oDocument = GlobalObject.SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oStockTransfer)
                        oDocument.DocDate = Now
                        ' Lines are read from the saved [@SJ_CROP1] table in LineId order, not
                        ' from the matrix.
                        sSQL = " select U_ProtCode, LineId, U_Quantity,U_WareCode,U_TWhsCode from [@SJ_CROP1] " &
                                " where DocEntry = '" & MDocNum & "' order by LineId "
                        Dim RecordSet_Temp As System.Data.DataRow() = PublicFun.Get_DataRow(sSQL, GlobalObject.Connection, "")
                        If RecordSet_Temp.Length > 0 Then
                            For i As Integer = 0 To RecordSet_Temp.Length - 1
                                ' Each transfer line moves U_Quantity of the parent item from
                                ' U_WareCode to U_TWhsCode. U_BaseEntry, U_BaseNum, U_BaseLine and
                                ' U_BaseType record the source plan and line on the posted
                                ' document.
                                oDocument.Lines.ItemCode = CStr(RecordSet_Temp(i)("U_ProtCode"))
                                oDocument.Lines.FromWarehouseCode = CStr(RecordSet_Temp(i)("U_WareCode"))
                                oDocument.Lines.WarehouseCode = CStr(RecordSet_Temp(i)("U_TWhsCode"))
                                oDocument.Lines.Quantity = CDbl(RecordSet_Temp(i)("U_Quantity"))
                                oDocument.Lines.UserFields.Fields.Item("U_BaseEntry").Value = MDocNum
                                oDocument.Lines.UserFields.Fields.Item("U_BaseNum").Value = MDocNum
                                oDocument.Lines.UserFields.Fields.Item("U_BaseLine").Value = CStr(RecordSet_Temp(i)("LineId"))
                                oDocument.Lines.UserFields.Fields.Item("U_BaseType").Value = "SJ_CROP"

                                ' Batch rows come from this line's 母件转储 selections in the
                                ' from-warehouse. Their quantities are not compared with
                                ' U_Quantity here; the earlier check only required U_FPQty to be
                                ' non-zero.
                                sSQL = " select DistNumber,Quantity   from SJ_BatchSelect where DocType='SJ_CROP' and BaseType='母件转储'
                                         and DocEntry = '" & MDocNum & "' " & " and LineId = '" & RecordSet_Temp(i)("LineId") & "' " & " and WhsCode= '" & RecordSet_Temp(i)("U_WareCode") & "' "
                                Dim RecordSet_Batch As System.Data.DataRow() = PublicFun.Get_DataRow(sSQL, GlobalObject.Connection, "")
                                If RecordSet_Batch.Length > 0 Then
                                    For k As Integer = 0 To RecordSet_Batch.Length - 1
                                        ' Each selected batch becomes a batch entry on the current
                                        ' line. BatchNumbers.Add starts the next entry.
                                        oDocument.Lines.BatchNumbers.BatchNumber = RecordSet_Batch(k)("DistNumber")
                                        oDocument.Lines.BatchNumbers.Quantity = CDbl(RecordSet_Batch(k)("Quantity"))
                                        oDocument.Lines.BatchNumbers.Add()
                                    Next
                                End If
                                ' Lines.Add moves to a new line after the current one is complete.
                                oDocument.Lines.Add()
                            Next
                            Dim lRetCode As Integer
                            ' DI Add returns 0 on success. On failure, GetLastError supplies the
                            ' platform's message, which is shown, and the header is left
                            ' unchanged.
                            If oDocument.Add <> 0 Then
                                Dim sErrMsg As String = ""
                                GlobalObject.SboCompany.GetLastError(lRetCode, sErrMsg)
                                GlobalObject.SboApplication.MessageBox("创建失败!  " & sErrMsg, 1, "Ok", "", "")
                                Exit Sub
                            Else
                                Dim sNewDocEntry As String = ""
                                ' GetNewObjectCode returns the key of the document just added. It
                                ' is stored in U_MSTDoc so the duplicate check above blocks a
                                ' second transfer.
                                GlobalObject.SboCompany.GetNewObjectCode(sNewDocEntry)
                                ' The header update runs only while the DI connection is still
                                ' open. If it is not, the reference is dropped and the header
                                ' keeps an empty U_MSTDoc.
                                If GlobalObject.SboCompany.Connected = True Then
                                    GlobalObject.SboCompany.Disconnect()
                                    ' sSQL still holds the last batch query text, so the batch
                                    ' sent runs that select followed by the update. The update
                                    ' sets status 'B' and records the transfer number.
                                    sSQL = sSQL & " update [@SJ_CROP] set U_DocStatus='B',U_MSTDoc='" & sNewDocEntry & "' where DocEntry= '" & Trim(oForm.Items.Item("DocNum").Specific.String) & "'"
                                    PublicFun.Get_DataRow(sSQL, GlobalObject.Connection, "")
                                    GlobalObject.SboApplication.MessageBox("一键转储创建成功！", 1, "Ok")
                                    GlobalObject.SboApplication.ActivateMenuItem("1304")
                                    ' Cancelling the bubble and exiting here means the generic
                                    ' "创建成功" message below appears only in the disconnected case.
                                    BubbleEvent = False
                                    Exit Sub
                                Else
                                    GlobalObject.SboCompany = Nothing
                                    System.GC.Collect()
                                End If
                            End If
                            ' Reached only when the DI connection was already closed after a
                            ' successful Add.
                            GlobalObject.SboApplication.MessageBox("创建成功!", 1, "Ok", "", "")
                            GlobalObject.SboCompany = Nothing
                            System.GC.Collect()
                        End If

                        '一键发货
                    ElseIf pVal.ItemUID = "Create" Then
                        Dim odbdsHeader As SAPbouiCOM.DBDataSource
                        odbdsHeader = oForm.DataSources.DBDataSources.Item("@SJ_CROP")
                        If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                            GlobalObject.SboApplication.SetStatusBarMessage("请在确定模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            BubbleEvent = False
                            Exit Sub
                        End If
                        ' The goods issue is created once per plan. The U_MOutDoc check blocks a
                        ' repeat.
                        If Trim(odbdsHeader.GetValue("U_MOutDoc", 0)) <> "" Then
                            GlobalObject.SboApplication.SetStatusBarMessage("该单据已经创建母件出库单，操作终止！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            Exit Sub
                        End If
                        ' The parent transfer must exist first, giving the order transfer, then
                        ' issue, then child receipt, then child transfer.
                        If Trim(odbdsHeader.GetValue("U_MSTDoc", 0)) = "" Then
                            GlobalObject.SboApplication.SetStatusBarMessage("请先创建母件转储单！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            Exit Sub
                        End If

                        ' Every parent line needs a non-zero actual quantity (U_ActQty) and a
                        ' non-zero issue batch allocation (U_ActFPQty).
                        sSQL = "select TOP 1 VisOrder+1 VisOrder,isnull(U_ProtCode,'') u_itemcode from  [@SJ_CROP1] 
                                where   DocEntry = '" & Trim(oForm.Items.Item("DocNum").Specific.String) & "' 
                                AND  (ISNULL(U_ActQty,0) = 0 or ISNULL(U_ActFPQty,0) = 0) ORDER BY VisOrder"
                        Dim oRecord_CHCK As System.Data.DataRow() = PublicFun.Get_DataRow(sSQL, GlobalObject.Connection, "")
                        If oRecord_CHCK.Length > 0 Then
                            GlobalObject.SboApplication.SetStatusBarMessage("行 - [" & Trim(oRecord_CHCK(0).Item(0)) & "] 对应物料 - [" & Trim(oRecord_CHCK(0).Item(1)) & "] 的实际数量未填或者实际数量未分配批次，请检查数据！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        End If


                        sSQL = "select TOP 1 VisOrder+1 VisOrder,isnull(U_ProtCode,'') u_itemcode from  [@SJ_CROP1] 
                                where DocEntry = '" & Trim(oForm.Items.Item("DocNum").Specific.String) & "' 
                                AND  (ISNULL(U_WareCode,'') = '' or ISNULL(U_TWhsCode,'') = '') ORDER BY VisOrder"
                        oRecord_CHCK = PublicFun.Get_DataRow(sSQL, GlobalObject.Connection, "")
                        If oRecord_CHCK.Length > 0 Then
                            GlobalObject.SboApplication.SetStatusBarMessage("母件行 - [" & Trim(oRecord_CHCK(0).Item(0)) & "] 仓库或者到仓库不能为空！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        End If

                        ' Builds the error text inside SQL for the first line whose actual and
                        ' allocated quantities are both positive but differ. For example, U_ActQty
                        ' 80 with U_ActFPQty 75 stops the issue.
                        sSQL = "select
                                TOP 1 t1.VisOrder+1 VisOrder, '母件的实际数量['+cast (t1.U_ActQty as varchar)+']，与批次分配数量['+cast (t1.U_ActFPQty as varchar)+']，不一致！' as AA
                                from [@SJ_CROP] t0 
                                left join [@SJ_CROP1] t1 on t0.DocEntry=t1.DocEntry 
                                where t0.DocEntry = '" & Trim(oForm.Items.Item("DocNum").Specific.String) & "' 
                                and t1.U_ActQty>0 and t1.U_ActFPQty>0 
                                and t1.U_ActQty<>t1.U_ActFPQty order by t1.VisOrder"

                        oRecord_CHCK = PublicFun.Get_DataRow(sSQL, GlobalObject.Connection, "")
                        If oRecord_CHCK.Length > 0 Then
                            GlobalObject.SboApplication.SetStatusBarMessage("行 - " & Trim(oRecord_CHCK(0).Item(0)) & "- " & Trim(oRecord_CHCK(0).Item(1)) & "", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        End If

                        ' SetCompany prepares the DI connection as in the transfer branches.
                        SetCompany(True, GlobalObject.SboApplication, GlobalObject.SboCompany)

                        Dim oInventoryGenExit As SAPbobsCOM.Documents
                        ' A goods issue removes the parent items from stock.
                        oInventoryGenExit = GlobalObject.SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oInventoryGenExit)
                        ' Reads every line of the plan through a left join. The issued quantity is
                        ' U_ActFPQty, and the warehouse is U_TWhsCode, the transfer's
                        ' to-warehouse.
                        sSQL = "select t1.LineID as 裁切计划单行号,"
                        sSQL = sSQL & "t0.DocEntry as 裁切计划单号,"
                        sSQL = sSQL & "t0.U_TaxDate as 裁切计划日期,"
                        sSQL = sSQL & "t1.U_WhsName As 仓库名称,"
                        sSQL = sSQL & "t1.U_TWhsCode As 仓库编号,"
                        sSQL = sSQL & "t1.U_WareCode As 从仓库编号,"
                        sSQL = sSQL & "t1.U_ProtCode As 物料编号,"
                        sSQL = sSQL & "isnull(t1.U_AcctCode,'') As 科目代码,"
                        sSQL = sSQL & "isnull(t1.U_ActFPQty,0) As 出库数量 "
                        sSQL = sSQL & " FROM [@SJ_CROP] t0 left join [@SJ_CROP1] t1  On t0.DocEntry=t1.DocEntry where  t0.DocEntry= '" & Trim(oForm.Items.Item("DocNum").Specific.String) & "'"
                        Dim RecordSet_Temp As System.Data.DataRow() = PublicFun.Get_DataRow(sSQL, GlobalObject.Connection, "")

                        ' The document date is the plan header's U_TaxDate. Indexing row 0 throws
                        ' when the query returns nothing, and the outer handler reports that.
                        oInventoryGenExit.DocDate = RecordSet_Temp(0)("裁切计划日期")
                        For i As Integer = 0 To RecordSet_Temp.Length - 1
                            oInventoryGenExit.Lines.ItemCode = RecordSet_Temp(i)("物料编号")
                            oInventoryGenExit.Lines.Quantity = RecordSet_Temp(i)("出库数量")
                            oInventoryGenExit.Lines.WarehouseCode = RecordSet_Temp(i)("仓库编号")
                            ' The account code is set only when the line has one, leaving the
                            ' platform's default account otherwise.
                            If RecordSet_Temp(i)("科目代码") <> "" Then
                                oInventoryGenExit.Lines.AccountCode = RecordSet_Temp(i)("科目代码")
                            End If

                            ' U_BaseEntry, U_BaseLine, U_BaseNum and U_BaseType link each issue
                            ' line back to the plan line.
                            oInventoryGenExit.Lines.UserFields.Fields.Item("U_BaseEntry").Value = RecordSet_Temp(i)("裁切计划单号").ToString
                            oInventoryGenExit.Lines.UserFields.Fields.Item("U_BaseLine").Value = RecordSet_Temp(i)("裁切计划单行号").ToString
                            oInventoryGenExit.Lines.UserFields.Fields.Item("U_BaseNum").Value = RecordSet_Temp(i)("裁切计划单号").ToString
                            oInventoryGenExit.Lines.UserFields.Fields.Item("U_BaseType").Value = "SJ_CROP"

                            ' Batches come from the line's 母件出库 selections for the same item in
                            ' the to-warehouse, matching the warehouse the line issues from.
                            sSQL = "select DistNumber as 批次编号,Quantity as 批次数量 from  SJ_BatchSelect 
                                    where DocType='SJ_CROP' and DocEntry=" & CDbl(RecordSet_Temp(i)("裁切计划单号")) & " and LineId=" & CDbl(RecordSet_Temp(i)("裁切计划单行号")) & " 
                                    and ItemCode='" & RecordSet_Temp(i)("物料编号") & "' and WhsCode='" & RecordSet_Temp(i)("仓库编号") & "' and BaseType='母件出库'"
                            Dim RecordSet_Batch As System.Data.DataRow() = PublicFun.Get_DataRow(sSQL, GlobalObject.Connection, "")
                            If RecordSet_Batch.Length > 0 Then
                                For k As Integer = 0 To RecordSet_Batch.Length - 1
                                    oInventoryGenExit.Lines.BatchNumbers.BatchNumber = RecordSet_Batch(k)("批次编号")
                                    oInventoryGenExit.Lines.BatchNumbers.Quantity = CDbl(RecordSet_Batch(k)("批次数量"))
                                    oInventoryGenExit.Lines.BatchNumbers.Add()
                                Next
                            End If
                            ' Lines.Add after each line, as in the transfer branches.
                            oInventoryGenExit.Lines.Add()
                        Next
                        Dim lRetCode As Integer
                        ' On failure the DI error is shown and the plan is left unchanged.
                        If oInventoryGenExit.Add <> 0 Then
                            Dim sErrMsg As String = ""
                            GlobalObject.SboCompany.GetLastError(lRetCode, sErrMsg)
                            GlobalObject.SboApplication.MessageBox("创建失败!  " & sErrMsg, 1, "Ok", "", "")
                            Exit Sub
                        Else
                            Dim sNewDocEntry As String = ""
                            GlobalObject.SboCompany.GetNewObjectCode(sNewDocEntry)
                            ' Only in the connected case are the status and the issue number
                            ' written back.
                            If GlobalObject.SboCompany.Connected = True Then
                                GlobalObject.SboCompany.Disconnect()
                                ' Status 'E' and U_MOutDoc mark the issue as done, and the Create2
                                ' receipt checks U_MOutDoc.
                                sSQL = "update[@SJ_CROP] set U_DocStatus='E',U_MOutDoc='" & sNewDocEntry & "' where DocEntry= '" & Trim(oForm.Items.Item("DocNum").Specific.String) & "'"

                                RecordSet_Temp = PublicFun.Get_DataRow(sSQL, GlobalObject.Connection, "")

                                ' Sets U_ISTl 'Y' on the header when at least one of its lines has
                                ' a positive return quantity.
                                sSQL = "UPDATE t0 SET t0.U_ISTl='Y' FROM [@SJ_CROP] t0 
                                       LEFT JOIN [@SJ_CROP1] t1 ON t0.DocEntry = t1.DocEntry  
                                       where  t1.U_TLQty>0 and t0.DocEntry= '" & Trim(oForm.Items.Item("DocNum").Specific.String) & "'"
                                RecordSet_Temp = PublicFun.Get_DataRow(sSQL, GlobalObject.Connection, "")

                                GlobalObject.SboApplication.MessageBox("一键发货创建成功！", 1, "Ok")
                                GlobalObject.SboApplication.ActivateMenuItem("1304")
                                ' The form has already been reloaded through the menu, so the
                                ' click is cancelled.
                                BubbleEvent = False
                                Exit Sub
                            Else
                                ' In the disconnected case no message is shown and the header is
                                ' not updated.
                                GlobalObject.SboCompany = Nothing
                                System.GC.Collect()
                            End If

                        End If

                        '一键退料
                    ElseIf pVal.ItemUID = "Return" Then
                        Dim odbdsHeader As SAPbouiCOM.DBDataSource
                        odbdsHeader = oForm.DataSources.DBDataSources.Item("@SJ_CROP")
                        If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                            GlobalObject.SboApplication.SetStatusBarMessage("请在确定模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            BubbleEvent = False
                            Exit Sub
                        End If
                        ' The parent return is created once per plan. The U_MTLDoc check blocks a
                        ' repeat.
                        If Trim(odbdsHeader.GetValue("U_MTLDoc", 0)) <> "" Then
                            GlobalObject.SboApplication.SetStatusBarMessage("该单据已经创建母件退料单，操作终止！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            Exit Sub
                        End If

                        ' Every parent line needs non-zero actual, issue-allocated and return
                        ' quantities. A line with nothing to return also blocks the whole return.
                        sSQL = "select TOP 1 VisOrder+1 VisOrder,isnull(U_ProtCode,'') u_itemcode from  [@SJ_CROP1] 
                                where   DocEntry = '" & Trim(oForm.Items.Item("DocNum").Specific.String) & "' 
                                AND  (ISNULL(U_ActQty,0) = 0 or ISNULL(U_ActFPQty,0) = 0 or ISNULL(U_TLQty,0) = 0) ORDER BY VisOrder"
                        Dim oRecord_CHCK As System.Data.DataRow() = PublicFun.Get_DataRow(sSQL, GlobalObject.Connection, "")
                        If oRecord_CHCK.Length > 0 Then
                            GlobalObject.SboApplication.SetStatusBarMessage("行 - [" & Trim(oRecord_CHCK(0).Item(0)) & "] 对应物料 - [" & Trim(oRecord_CHCK(0).Item(1)) & "] 的实际数量\退料数量为空或者实际数量未分配批次，请检查数据！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        End If

                        ' Unlike the issue, there is no check that the transfer or the issue
                        ' exists; only the line quantities are checked.
                        Dim MDocNum As String = oForm.Items.Item("DocNum").Specific.string
                        SetCompany(True, GlobalObject.SboApplication, GlobalObject.SboCompany)

                        Dim oDocument As SAPbobsCOM.StockTransfer
                        oDocument = GlobalObject.SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oStockTransfer)
                        oDocument.DocDate = Now
                        ' The return quantity is planned minus actual (U_Quantity − U_ActQty), and
                        ' only lines where this is positive become transfer lines. Example:
                        ' planned 100, actual 70 gives 30 to return.
                        sSQL = " select U_ProtCode, LineId, U_Quantity-isnull(U_ActQty,0) 退料数量,U_WareCode,U_TWhsCode from [@SJ_CROP1]  
                                 where DocEntry = '" & MDocNum & "' and U_Quantity-isnull(U_ActQty,0) >0
                                 order by LineId "
                        Dim RecordSet_Temp As System.Data.DataRow() = PublicFun.Get_DataRow(sSQL, GlobalObject.Connection, "")
                        If RecordSet_Temp.Length > 0 Then
                            For i As Integer = 0 To RecordSet_Temp.Length - 1
                                oDocument.Lines.ItemCode = CStr(RecordSet_Temp(i)("U_ProtCode"))
                                ' The direction is the reverse of the parent transfer: from the
                                ' to-warehouse U_TWhsCode back to the original U_WareCode.
                                oDocument.Lines.FromWarehouseCode = CStr(RecordSet_Temp(i)("U_TWhsCode"))
                                oDocument.Lines.WarehouseCode = CStr(RecordSet_Temp(i)("U_WareCode"))
                                oDocument.Lines.Quantity = CDbl(RecordSet_Temp(i)("退料数量"))
                                oDocument.Lines.UserFields.Fields.Item("U_BaseEntry").Value = MDocNum
                                oDocument.Lines.UserFields.Fields.Item("U_BaseNum").Value = MDocNum
                                oDocument.Lines.UserFields.Fields.Item("U_BaseLine").Value = CStr(RecordSet_Temp(i)("LineId"))
                                oDocument.Lines.UserFields.Fields.Item("U_BaseType").Value = "SJ_CROP"

                                ' For each batch transferred on this line, the return quantity is
                                ' the transferred quantity minus the quantity issued from the same
                                ' internal batch. Batch B1 transferred 60 with 40 issued returns
                                ' 20, and B2 transferred 40 with 30 issued returns 10, matching
                                ' the line's 30.
                                sSQL = " select DistNumber,t0.Quantity -isnull(t1.Quantity,0) 退料数量 
                                        from SJ_BatchSelect t0 left join (
	                                        select ItemCode, SysNumber,Quantity 
	                                        from SJ_BatchSelect 
	                                        where DocEntry =  '" & MDocNum & "' 
	                                        and LineId = '" & RecordSet_Temp(i)("LineId") & "' and DocType = 'SJ_CROP' and BaseType='母件出库' 
                                        ) t1 on t1.ItemCode = t0.ItemCode and t1.SysNumber = t0.SysNumber
                                        where t0.DocType='SJ_CROP' and t0.BaseType='母件转储' and t0.DocEntry = '" & MDocNum & "'  and t0.LineId = '" & RecordSet_Temp(i)("LineId") & "' " & " and WhsCode= '" & RecordSet_Temp(i)("U_WareCode") & "' "
                                Dim RecordSet_Batch As System.Data.DataRow() = PublicFun.Get_DataRow(sSQL, GlobalObject.Connection, "")
                                If RecordSet_Batch.Length > 0 Then
                                    For k As Integer = 0 To RecordSet_Batch.Length - 1
                                        oDocument.Lines.BatchNumbers.BatchNumber = RecordSet_Batch(k)("DistNumber")
                                        ' A batch that was fully issued yields 0 and is still
                                        ' added as a batch entry.
                                        oDocument.Lines.BatchNumbers.Quantity = CDbl(RecordSet_Batch(k)("退料数量"))
                                        oDocument.Lines.BatchNumbers.Add()
                                    Next
                                End If
                                oDocument.Lines.Add()
                            Next
                            Dim lRetCode As Integer
                            If oDocument.Add <> 0 Then
                                Dim sErrMsg As String = ""
                                GlobalObject.SboCompany.GetLastError(lRetCode, sErrMsg)
                                GlobalObject.SboApplication.MessageBox("创建失败!  " & sErrMsg, 1, "Ok", "", "")
                                Exit Sub
                            Else
                                Dim sNewDocEntry As String = ""
                                GlobalObject.SboCompany.GetNewObjectCode(sNewDocEntry)
                                ' As in the other DI branches, the header is updated only while
                                ' the connection is open.
                                If GlobalObject.SboCompany.Connected = True Then
                                    GlobalObject.SboCompany.Disconnect()
                                    ' sSQL again still holds the last batch query, so that select
                                    ' runs before the update. The update sets U_IsTL 'S' and
                                    ' stores the return document number.
                                    sSQL = sSQL & " update [@SJ_CROP] set U_IsTL='S',U_MTLDoc='" & sNewDocEntry & "' where DocEntry= '" & Trim(oForm.Items.Item("DocNum").Specific.String) & "'"
                                    PublicFun.Get_DataRow(sSQL, GlobalObject.Connection, "")
                                    GlobalObject.SboApplication.MessageBox("一键母件退料创建成功！", 1, "Ok", "", "")
                                    GlobalObject.SboApplication.ActivateMenuItem("1304")
                                    BubbleEvent = False
                                    Exit Sub
                                Else
                                    GlobalObject.SboCompany = Nothing
                                    System.GC.Collect()
                                End If

                            End If
                            ' Reached only when the connection was already closed after a
                            ' successful Add.
                            GlobalObject.SboApplication.MessageBox("创建成功!", 1, "Ok", "", "")
                            GlobalObject.SboCompany = Nothing
                            System.GC.Collect()
                        End If

                        '一键收货创建
                    ElseIf pVal.ItemUID = "Create2" Then
                        Dim odbdsHeader As SAPbouiCOM.DBDataSource
                        odbdsHeader = oForm.DataSources.DBDataSources.Item("@SJ_CROP")
                        If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                            GlobalObject.SboApplication.SetStatusBarMessage("请在确定模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            BubbleEvent = False
                            Exit Sub
                        End If
                        ' The child receipt is created once per plan. The U_ZInDoc check blocks a
                        ' repeat.
                        If Trim(odbdsHeader.GetValue("U_ZInDoc", 0)) <> "" Then
                            GlobalObject.SboApplication.SetStatusBarMessage("该单据已经创建子件入库单，操作终止！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            Exit Sub
                        End If
                        ' The parent issue must already be posted before the child items can be
                        ' received.
                        If Trim(odbdsHeader.GetValue("U_MOutDoc", 0)) = "" Then
                            GlobalObject.SboApplication.SetStatusBarMessage("请先创建母件出库单！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            Exit Sub
                        End If

                        ' Every child line needs both its cutting warehouse (U_Entrepot) and its
                        ' destination warehouse (U_TWhsCode).
                        sSQL = "select TOP 1 VisOrder+1 VisOrder,U_Entrepot, U_TWhsCode from  [@SJ_CROP2] 
                                where DocEntry = '" & Trim(oForm.Items.Item("DocNum").Specific.String) & "' 
                                AND  (ISNULL(U_Entrepot,'') = '' or ISNULL(U_TWhsCode,'') = '') ORDER BY VisOrder"
                        Dim oRecord_CHCK As System.Data.DataRow() = PublicFun.Get_DataRow(sSQL, GlobalObject.Connection, "")
                        If oRecord_CHCK.Length > 0 Then
                            GlobalObject.SboApplication.SetStatusBarMessage("子件行数据 - [" & Trim(oRecord_CHCK(0).Item(0)) & "] 仓库或者原材料到仓库不能为空！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        End If

                        ' The query is the F7 inspection list. Only its row count is used: at
                        ' least one inspection record for the document is required, not one per
                        ' line.
                        sSQL = "select t0.U_ChkPLine 送检单行号,t0.DocNum 检验记录单号,t0.U_ItemCode 物料编号,t0.U_ItemName 物料描述,t3.U_ItemGG 规格型号,t0.U_BatchNo 批次号,t0.U_ChkQty 送检数量,
	                                t0.U_SQty 抽检数量,t0.U_GoodQty 合格数,t0.U_GoodQty2 让步合格,t0.U_LQty 不合格数,t0.U_ComQty 收货数量,t0.U_PassRate 合格率,t0.U_ChkDate 检验日期,
	                                t0.U_ChkTime 检验时间,t0.U_FResult 检验结论,t0.U_BResult 备注
                                from [@SJ_CRIR] t0 left join OITM t3 on t0.U_ItemCode=t3.ItemCode
                                where t0.U_ChkPDoc='" & oForm.Items.Item("DocNum").Specific.string & "'
                                order by t0.U_ChkPLine,t0.U_ItemCode,t0.DocNum" & vbLf
                        Dim DGazeRecord_check As System.Data.DataRow() = PublicFun.Get_DataRow(sSQL, GlobalObject.Connection, "")
                        If DGazeRecord_check.Length <= 0 Then
                            GlobalObject.SboApplication.SetStatusBarMessage("子件行数据，没有检验记录不能入库！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub

                        End If

                        ' The F5 difference query, filtered to planned minus allocated > 0. Any
                        ' child line with fewer batch quantities than its U_Count blocks the
                        ' receipt. Over-allocated lines, with a negative difference, pass.
                        sSQL = "select t1.LineId 行号,t1.U_MatCode 物料代码,t3.ItemName 物料名称,t3.U_ItemGG 规格型号,t1.U_Qty 裁切数量,
                                    Isnull(t2.Quantity,0) 已分配数量,t1.U_Qty - Isnull(t2.Quantity,0) 差异
                                from
	                                (select t1.DocEntry ,t2.LineId  ,t2.U_MatCode ,Sum(t2.U_Count)  U_Qty
	                                from  [@SJ_CROP] t1 left join [@SJ_CROP2] t2 on t1.DocEntry = t2.DocEntry 
	                                where t1.DocEntry =  '" & oForm.Items.Item("DocNum").Specific.string & "'
	                                group by t1.DocEntry ,t2.LineId  ,t2.U_MatCode ) t1 
                                left join 
	                                (select t1.DocEntry,t1.LineId,t1.ItemCode,Sum(t1.Quantity)  Quantity
	                                from SJ_BatchSelect t1
	                                where DocType='SJ_CROP' and DocEntry = '" & oForm.Items.Item("DocNum").Specific.string & "'
	                                group by t1.DocEntry,t1.LineId,t1.ItemCode) t2
                                on t1.DocEntry = t2.DocEntry and t1.LineId = t2.LineId and t1.U_MatCode = t2.ItemCode
                                left join OITM t3 on t1.U_MatCode=t3.ItemCode
                                where t1.U_Qty - Isnull(t2.Quantity,0)>0 "
                        Dim DGazeRecord As System.Data.DataRow() = PublicFun.Get_DataRow(sSQL, GlobalObject.Connection, "")

                        If DGazeRecord.Length > 0 Then
                            GlobalObject.SboApplication.SetStatusBarMessage("子件行数据，物料批次数量有差异不能入库！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        End If

                        SetCompany(True, GlobalObject.SboApplication, GlobalObject.SboCompany)

                        Dim oInventoryGenEntry As SAPbobsCOM.Documents
                        ' A goods receipt brings the child items into stock, one line for each
                        ' child line.
                        oInventoryGenEntry = GlobalObject.SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oInventoryGenEntry)
                        sSQL = "select t1.LineID as 裁切计划单行号,"
                        sSQL = sSQL & "t0.DocEntry as 裁切计划单号,"
                        sSQL = sSQL & "t0.U_TaxDate as 裁切计划日期,"
                        sSQL = sSQL & "t1.U_WhsName As 仓库名称,"
                        ' Each child is received into its cutting warehouse U_Entrepot. The later
                        ' child transfer moves it from there to U_TWhsCode.
                        sSQL = sSQL & "t1.U_Entrepot As 仓库编号,"
                        sSQL = sSQL & "t1.U_MatCode As 物料编号,"
                        sSQL = sSQL & "isnull(t1.U_MatPrice,0) As 物料成本,"
                        sSQL = sSQL & "isnull(t1.U_AcctCode,'') As 科目代码,"
                        ' The received quantity is good plus conditionally accepted (U_GoodQty +
                        ' U_GoodQty2), with missing values counted as 0. For example, 90 good and
                        ' 5 conditionally accepted gives 95.
                        sSQL = sSQL & "isnull(t1.U_GoodQty,0)+isnull(t1.U_GoodQty2,0) As 入库数量 "
                        sSQL = sSQL & " FROM [@SJ_CROP] t0 left join [@SJ_CROP2] t1  On t0.DocEntry=t1.DocEntry where  t0.DocEntry= '" & Trim(oForm.Items.Item("DocNum").Specific.String) & "'"

                        Dim RecordSet_Temp As System.Data.DataRow() = PublicFun.Get_DataRow(sSQL, GlobalObject.Connection, "")
                        ' The document date is the plan's U_TaxDate. An empty result throws here
                        ' and is reported by the outer handler.
                        oInventoryGenEntry.DocDate = RecordSet_Temp(0)("裁切计划日期")
                        For i As Integer = 0 To RecordSet_Temp.Length - 1
                            oInventoryGenEntry.Lines.ItemCode = RecordSet_Temp(i)("物料编号")
                            oInventoryGenEntry.Lines.Quantity = RecordSet_Temp(i)("入库数量")
                            oInventoryGenEntry.Lines.WarehouseCode = RecordSet_Temp(i)("仓库编号")
                            ' The unit price comes from the child line's U_MatPrice (0 when
                            ' missing).
                            oInventoryGenEntry.Lines.Price = RecordSet_Temp(i)("物料成本")
                            If RecordSet_Temp(i)("科目代码") <> "" Then
                                oInventoryGenEntry.Lines.AccountCode = RecordSet_Temp(i)("科目代码")
                            End If

                            oInventoryGenEntry.Lines.UserFields.Fields.Item("U_BaseEntry").Value = RecordSet_Temp(i)("裁切计划单号").ToString
                            oInventoryGenEntry.Lines.UserFields.Fields.Item("U_BaseLine").Value = RecordSet_Temp(i)("裁切计划单行号").ToString
                            oInventoryGenEntry.Lines.UserFields.Fields.Item("U_BaseNum").Value = RecordSet_Temp(i)("裁切计划单号").ToString
                            oInventoryGenEntry.Lines.UserFields.Fields.Item("U_BaseType").Value = "SJ_CROP"

                            ' Batches are the line's 子件入库 selections, each with quantity minus its
                            ' checked amount (Quantity − ChkQty). The OBTN admission date is
                            ' selected but not used, because the admission date is set from Now
                            ' below.
                            sSQL = " select t2.InDate 入库日期,t1.DistNumber 批次编号,t1.Quantity-isnull(t1.ChkQty,0) 批次数量 
                                     from SJ_BatchSelect t1 left join OBTN t2 on t1.ItemCode=t2.ItemCode and t1.DistNumber=t2.DistNumber
                                     where t1.DocType='SJ_CROP' and BaseType='子件入库' and  t1.DocEntry = '" & Trim(oForm.Items.Item("DocNum").Specific.String) & "'  
                                     and t1.LineId = '" & Trim(RecordSet_Temp(i)("裁切计划单行号").ToString) & "'
                                     and t1.ItemCode = '" & Trim(RecordSet_Temp(i)("物料编号").ToString) & "' "
                            Dim RecordSet_Batch As System.Data.DataRow() = PublicFun.Get_DataRow(sSQL, GlobalObject.Connection, "")
                            If RecordSet_Batch.Length > 0 Then
                                For k As Integer = 0 To RecordSet_Batch.Length - 1
                                    ' Each received batch gets the client's current time as its
                                    ' admission date.
                                    oInventoryGenEntry.Lines.BatchNumbers.AddmisionDate = Now
                                    oInventoryGenEntry.Lines.BatchNumbers.BatchNumber = RecordSet_Batch(k)("批次编号")
                                    oInventoryGenEntry.Lines.BatchNumbers.Quantity = CDbl(RecordSet_Batch(k)("批次数量"))
                                    oInventoryGenEntry.Lines.BatchNumbers.Add()
                                Next
                            End If
                            oInventoryGenEntry.Lines.Add()
                        Next
                        Dim lRetCode As Integer
                        If oInventoryGenEntry.Add <> 0 Then
                            Dim sErrMsg As String = ""
                            GlobalObject.SboCompany.GetLastError(lRetCode, sErrMsg)
                            GlobalObject.SboApplication.MessageBox("创建失败!  " & sErrMsg, 1, "Ok", "", "")
                            Exit Sub
                        Else
                            Dim sNewDocEntry As String = ""
                            GlobalObject.SboCompany.GetNewObjectCode(sNewDocEntry)
                            ' As in the other DI branches, status 'F' and U_ZInDoc are written
                            ' only while connected.
                            If GlobalObject.SboCompany.Connected = True Then
                                GlobalObject.SboCompany.Disconnect()
                                ' The update is appended to the last batch query text and runs
                                ' after it. ZCCreate2 checks the U_ZInDoc it stores.
                                sSQL = sSQL & "   update [@SJ_CROP] set U_DocStatus='F',U_ZInDoc='" & sNewDocEntry & "' where DocEntry= '" & Trim(oForm.Items.Item("DocNum").Specific.String) & "'"
                                RecordSet_Temp = PublicFun.Get_DataRow(sSQL, GlobalObject.Connection, "")
                                GlobalObject.SboApplication.MessageBox("一键收货创建成功！", 1, "Ok")
                                GlobalObject.SboApplication.ActivateMenuItem("1304")
                                BubbleEvent = False
                                Exit Sub
                            Else
                                GlobalObject.SboCompany = Nothing
                                System.GC.Collect()
                            End If
                        End If

                        '一键转储
                    ElseIf pVal.ItemUID = "ZCCreate2" Then
                        Dim odbdsHeader As SAPbouiCOM.DBDataSource
                        odbdsHeader = oForm.DataSources.DBDataSources.Item("@SJ_CROP")
                        If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                            GlobalObject.SboApplication.SetStatusBarMessage("请在确定模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            BubbleEvent = False
                            Exit Sub
                        End If
                        ' The child transfer is created once per plan. The U_ZSTDoc check blocks a
                        ' repeat.
                        If Trim(odbdsHeader.GetValue("U_ZSTDoc", 0)) <> "" Then
                            GlobalObject.SboApplication.SetStatusBarMessage("该单据已经创建子件转储单，操作终止！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            Exit Sub
                        End If
                        ' The child receipt must exist first, since this transfer moves the
                        ' received batches.
                        If Trim(odbdsHeader.GetValue("U_ZInDoc", 0)) = "" Then
                            GlobalObject.SboApplication.SetStatusBarMessage("请先创建子件入库单！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            Exit Sub
                        End If

                        Dim MDocNum As String = oForm.Items.Item("DocNum").Specific.string
                        SetCompany(True, GlobalObject.SboApplication, GlobalObject.SboCompany)

                        Dim oDocument As SAPbobsCOM.StockTransfer
                        oDocument = GlobalObject.SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oStockTransfer)
                        oDocument.DocDate = Now
                        ' The quantity per child line is good plus conditionally accepted, the
                        ' same amount the receipt brought in.
                        sSQL = " select U_MatCode, LineId, isnull(t1.U_GoodQty,0)+isnull(t1.U_GoodQty2,0) 合格数量,U_Entrepot,U_TWhsCode from [@SJ_CROP2] t1 " &
                                " where DocEntry = '" & MDocNum & "' order by LineId "
                        Dim RecordSet_Temp As System.Data.DataRow() = PublicFun.Get_DataRow(sSQL, GlobalObject.Connection, "")

                        If RecordSet_Temp.Length > 0 Then
                            For i As Integer = 0 To RecordSet_Temp.Length - 1
                                oDocument.Lines.ItemCode = CStr(RecordSet_Temp(i)("U_MatCode"))
                                ' Moves from the cutting warehouse U_Entrepot to the destination
                                ' U_TWhsCode, the reverse of the roles these fields have in the
                                ' receipt.
                                oDocument.Lines.FromWarehouseCode = CStr(RecordSet_Temp(i)("U_Entrepot"))
                                oDocument.Lines.WarehouseCode = CStr(RecordSet_Temp(i)("U_TWhsCode"))
                                oDocument.Lines.Quantity = CDbl(RecordSet_Temp(i)("合格数量"))
                                oDocument.Lines.UserFields.Fields.Item("U_BaseEntry").Value = MDocNum
                                oDocument.Lines.UserFields.Fields.Item("U_BaseNum").Value = MDocNum
                                oDocument.Lines.UserFields.Fields.Item("U_BaseLine").Value = CStr(RecordSet_Temp(i)("LineId"))
                                oDocument.Lines.UserFields.Fields.Item("U_BaseType").Value = "SJ_CROP"

                                ' Uses the same 子件入库 batch rows and the same Quantity − ChkQty
                                ' amounts as the receipt, restricted to the cutting warehouse and
                                ' the child item.
                                sSQL = " select DistNumber,t1.Quantity-isnull(t1.ChkQty,0) 批次数量  from SJ_BatchSelect t1
                                        where DocType='SJ_CROP' and BaseType='子件入库' and DocEntry = '" & MDocNum & "' " & " and LineId = '" & RecordSet_Temp(i)("LineId") & "' " &
                                        " and WhsCode= '" & RecordSet_Temp(i)("U_Entrepot") & "' and ItemCode= '" & RecordSet_Temp(i)("U_MatCode") & "'"
                                Dim RecordSet_Batch As System.Data.DataRow() = PublicFun.Get_DataRow(sSQL, GlobalObject.Connection, "")
                                If RecordSet_Batch.Length > 0 Then
                                    For k As Integer = 0 To RecordSet_Batch.Length - 1
                                        ' As in the receipt, the admission date is set to the
                                        ' client's current time.
                                        oDocument.Lines.BatchNumbers.AddmisionDate = Now
                                        oDocument.Lines.BatchNumbers.BatchNumber = CStr(RecordSet_Batch(k)("DistNumber"))
                                        oDocument.Lines.BatchNumbers.Quantity = CDbl(RecordSet_Batch(k)("批次数量"))
                                        oDocument.Lines.BatchNumbers.Add()
                                    Next
                                End If
                                oDocument.Lines.Add()

                            Next

                            Dim lRetCode As Integer

                            If oDocument.Add <> 0 Then
                                Dim sErrMsg As String = ""
                                GlobalObject.SboCompany.GetLastError(lRetCode, sErrMsg)
                                GlobalObject.SboApplication.MessageBox("创建失败!  " & sErrMsg, 1, "Ok", "", "")
                                Exit Sub
                            Else
                                Dim sNewDocEntry As String = ""
                                GlobalObject.SboCompany.GetNewObjectCode(sNewDocEntry)
                                If GlobalObject.SboCompany.Connected = True Then
                                    GlobalObject.SboCompany.Disconnect()
                                    ' Sets status 'G' and stores the transfer number in U_ZSTDoc.
                                    ' Unlike the other branches, the query text is replaced, not
                                    ' appended.
                                    sSQL = "update [@SJ_CROP] set U_DocStatus='G',U_ZSTDoc='" & sNewDocEntry & "' where DocEntry= '" & Trim(oForm.Items.Item("DocNum").Specific.String) & "'"
                                    PublicFun.Get_DataRow(sSQL, GlobalObject.Connection, "")
                                    GlobalObject.SboApplication.MessageBox("一键转储创建成功！", 1, "Ok")
                                    GlobalObject.SboApplication.ActivateMenuItem("1304")
                                    BubbleEvent = False
                                    Exit Sub
                                Else
                                    GlobalObject.SboCompany = Nothing
                                    System.GC.Collect()
                                End If

                            End If

                            ' Reached only when the connection was already closed after a
                            ' successful Add.
                            GlobalObject.SboApplication.MessageBox("创建成功!", 1, "Ok", "", "")
                            GlobalObject.SboCompany = Nothing
                            System.GC.Collect()
                        End If

                    ElseIf pVal.ItemUID = "MCount" Then
                        ' Recomputing actual parent quantities requires a saved plan, because the
                        ' area totals are read from the database.
                        If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                            GlobalObject.SboApplication.SetStatusBarMessage("请在确定模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            BubbleEvent = False
                            Exit Sub
                        Else
                            oForm.Freeze(True)
                            Dim sActQty As String
                            oMatrix = oForm.Items.Item("Mat1").Specific
                            oDBDataSource_Temp = oForm.DataSources.DBDataSources.Item("@SJ_CROP1")
                            ' The shared row helper runs on Mat1 keyed by U_ProtCode before
                            ' VisualRowCount is read, so the loop works on the rows that remain.
                            Menu_Del_MatErrRow("Mat1", "@SJ_CROP1", oForm, "U_ProtCode", "", "", "")
                            For i As Integer = 1 To oMatrix.VisualRowCount
                                ' For a parent line, sums U_Area over the saved child lines whose
                                ' U_MItemCode equals the line's U_ProtCode, then divides by 1000
                                ' and rounds to 2 decimals. Child areas 1200 and 800 give 2.00.
                                sSQL = "select round(t1.子件总面积/1000,2)
                                from [@SJ_CROP1] t0 left join (
	                                select t0.DocEntry,t0.U_MItemCode,sum(isnull(U_Area,0)) 子件总面积
	                                from [@SJ_CROP2] t0 
	                                where t0.DocEntry='" & Trim(oForm.Items.Item("DocNum").Specific.String) & "'
	                                group by t0.DocEntry,t0.U_MItemCode
                                )t1 on t0.DocEntry=t1.DocEntry and t0.U_ProtCode=t1.U_MItemCode
                                where t0.DocEntry='" & Trim(oForm.Items.Item("DocNum").Specific.String) & "'
                                and t0.LineId='" & oDBDataSource_Temp.GetValue("LineId", i - 1) & "'"
                                Dim RecordSet_CHECK As System.Data.DataRow() = PublicFun.Get_DataRow(sSQL, GlobalObject.Connection, "")
                                ' With no matching child lines the sum is NULL, and the actual
                                ' quantity becomes "0".
                                sActQty = If(IsDBNull(RecordSet_CHECK(0).Item(0)), "0", CStr(RecordSet_CHECK(0).Item(0)))
                                oDBDataSource_Temp.SetValue("U_ActQty", i - 1, sActQty)
                                ' The return quantity here is U_FPQty − U_ActFPQty (allocated
                                ' minus issue-allocated). The ActQty validate handler derives it
                                ' from U_Quantity − U_ActQty instead.
                                oDBDataSource_Temp.SetValue("U_TLQty", i - 1, CDbl(oDBDataSource_Temp.GetValue("U_FPQty", i - 1)) - CDbl(oDBDataSource_Temp.GetValue("U_ActFPQty", i - 1)))
                            Next
                            oMatrix.LoadFromDataSource()
                            ' Switching to update mode makes the user save to keep the
                            ' recalculated values.
                            If oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                                oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                            End If

                            oForm.Freeze(False)
                        End If
                    ElseIf pVal.ItemUID = "Count" Then
                        ' dCount sums the parent planned quantities. This branch has no OK-mode
                        ' check, so it runs in any mode.
                        Dim dCount As Double = 0.0

                        oForm.Freeze(True)
                        oMatrix = oForm.Items.Item("Mat1").Specific
                        oMatrix_Temp = oForm.Items.Item("Mat2").Specific
                        oDBDataSource_Temp = oForm.DataSources.DBDataSources.Item("@SJ_CROP1")
                        Dim DBS_Lines As SAPbouiCOM.DBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_CROP2")

                        ' The shared row helper runs on both matrices before their rows are
                        ' counted, keyed by U_ProtCode and U_MatCode.
                        Menu_Del_MatErrRow("Mat1", "@SJ_CROP1", oForm, "U_ProtCode", "", "", "")
                        For i As Integer = 1 To oMatrix.VisualRowCount
                            dCount = dCount + CDbl(oDBDataSource_Temp.GetValue("U_Quantity", i - 1))
                        Next

                        Menu_Del_MatErrRow("Mat2", "@SJ_CROP2", oForm, "U_MatCode", "", "", "")
                        For z As Integer = 1 To oMatrix_Temp.VisualRowCount
                            ' Child count = U_PQty × U_MQty, for example 4 × 50 = 200. The result
                            ' is stored as text, because SetValue takes strings.
                            DBS_Lines.SetValue("U_Count", z - 1, CStr(CDbl(DBS_Lines.GetValue("U_PQty", z - 1)) * CDbl(DBS_Lines.GetValue("U_MQty", z - 1))))

                            ' U_Rate = U_Count / U_MJQty, reading the count just written. With
                            ' count 200 and U_MJQty 100 the rate is 2.
                            DBS_Lines.SetValue("U_Rate", z - 1, CStr(CDbl(DBS_Lines.GetValue("U_Count", z - 1)) / CDbl(DBS_Lines.GetValue("U_MJQty", z - 1))))

                            ' U_Area = U_Count × U_CQKD (cutting width). With count 200 and width
                            ' 1.5 the area is 300, and the MCount button later sums these areas.
                            DBS_Lines.SetValue("U_Area", z - 1, CStr(CDbl(DBS_Lines.GetValue("U_Count", z - 1)) * CDbl(DBS_Lines.GetValue("U_CQKD", z - 1))))

                        Next
                        ' Only Mat2 is reloaded, because only @SJ_CROP2 values changed.
                        oMatrix_Temp.LoadFromDataSource()
                        If oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                            oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                        End If

                        oForm.Freeze(False)

                    ElseIf pVal.ItemUID = "COPY" Then
                        ' The copy runs in the before phase and only from a saved record.
                        ' Copy_CurrentData receives BubbleEvent and can set it.
                        If pVal.BeforeAction = True Then
                            If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                                GlobalObject.SboApplication.SetStatusBarMessage("请在确定模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            Else
                                Copy_CurrentData(oForm, BubbleEvent)
                            End If
                        End If
                    ElseIf pVal.BeforeAction = True Then
                        ' Before the platform adds or updates the document with button "1", the
                        ' shared row helper runs on both matrices, keyed by U_ProtCode and
                        ' U_MatCode, so the save sees the adjusted rows.
                        If pVal.ItemUID = "1" And (oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Or oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE) Then
                            oForm.Freeze(True)
                            Menu_Del_MatErrRow("Mat1", "@SJ_CROP1", oForm, "U_ProtCode", "", "", "")
                            Menu_Del_MatErrRow("Mat2", "@SJ_CROP2", oForm, "U_MatCode", "", "", "")
                            oMatrix = oForm.Items.Item("Mat1").Specific
                            oForm.Freeze(False)
                        End If
                    End If

                Case SAPbouiCOM.BoEventTypes.et_LOST_FOCUS
                    ' Leaving the key cell of the last row adds a new empty row, so there is
                    ' always an entry row at the bottom.
                    If pVal.Before_Action = False Then
                        oMatrix = oForm.Items.Item("Mat1").Specific
                        ' Applies only when the key cell of the last visible Mat1 row holds a
                        ' value; earlier rows do not add rows.
                        If pVal.ColUID = "ProtCode" And pVal.ItemUID = "Mat1" And pVal.Row = oMatrix.VisualRowCount Then
                            If oMatrix.Columns.Item("ProtCode").Cells.Item(pVal.Row).Specific.string <> "" Then
                                Menu_Add_MatrixRow("@SJ_CROP1", "Mat1", oForm, "ProtCode", "")
                            End If
                        End If

                        ' Same rule for Mat2 keyed on MatCode, appending to @SJ_CROP2.
                        oMatrix = oForm.Items.Item("Mat2").Specific
                        If pVal.ColUID = "MatCode" And pVal.ItemUID = "Mat2" And pVal.Row = oMatrix.VisualRowCount Then
                            If oMatrix.Columns.Item("MatCode").Cells.Item(pVal.Row).Specific.string <> "" Then
                                Menu_Add_MatrixRow("@SJ_CROP2", "Mat2", oForm, "MatCode", "")
                            End If
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST

                    ' Choose-from-list results are applied after the selection. Each cell write
                    ' sits in its own empty Try, so one failing write, such as an empty result
                    ' array, does not stop the rest.
                    If pVal.BeforeAction = False Then


                        '获取裁切的默认仓库

                        If pVal.ItemUID = "CRWhsCode" Then


                            Try
                                ' The chosen warehouse code is read again from the CFL result for
                                ' the name lookup below.
                                oForm.Items.Item("CRWhsCode").Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "WhsCode", 0)

                            Catch ex As Exception

                            End Try

                            sSQL = "select WhsName  from OWHS t0 where t0.WhsCode='" & Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "WhsCode", 0) & "'"
                            Dim RecordSet_Temp As System.Data.DataRow() = PublicFun.Get_DataRow(sSQL, GlobalObject.Connection, "")
                            Try
                                ' With no matching warehouse the name stays unchanged, because the
                                ' index error is swallowed.
                                oForm.Items.Item("CRWhsName").Specific.string = RecordSet_Temp(0).Item(0)
                            Catch ex As Exception

                            End Try

                        End If

                        ' The header cutting warehouse is read on every CFL event. When set, it
                        ' overrides the item's own cutting warehouse in the Mat1 ProtCode and Mat2
                        ' MatCode branches below.
                        Dim DWhsCode As String = ""
                        Dim DWhsName As String = ""

                        If Not oForm.Items.Item("CRWhsCode").Specific.string = "" Then

                            DWhsCode = oForm.Items.Item("CRWhsCode").Specific.string
                            DWhsName = oForm.Items.Item("CRWhsName").Specific.string

                        End If

                        If pVal.ItemUID = "Mat1" And pVal.ColUID = "ProtCode" Then
                            oMatrix = oForm.Items.Item("Mat1").Specific

                            Try
                                ' Writing the chosen item code into the cell; the item's master
                                ' data is then looked up to fill the other columns of the same
                                ' row.
                                oMatrix.Columns.Item("ProtCode").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "ItemCode", 0)
                            Catch ex As Exception

                            End Try
                            ' Returns the item's description, default warehouse and name, cutting
                            ' warehouse (U_CRWhsCode) and name, specification and inventory unit.
                            ' NULLs become '' except the default warehouse name.
                            sSQL = "select ItemName 物料描述,isnull(DfltWH,'')默认仓库,t1.WhsName 默认仓库名称,isnull(t0.U_CRWhsCode,'') 裁切仓,
                                    isnull(t2.WhsName,'')裁切仓名称,isnull(t0.U_ItemGG,'') 规格型号,isnull(t0.InvntryUom,'') 库存单位 
                                    from OITM t0 left join OWHS t1 on t0.DfltWH=t1.WhsCode 
                                    left join OWHS t2 on t0.U_CRWhsCode=t2.WhsCode
                                    where t0.ItemCode='" & Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "ItemCode", 0) & "'"
                            Dim RecordSet_Temp As System.Data.DataRow() = PublicFun.Get_DataRow(sSQL, GlobalObject.Connection, "")
                            Try
                                oMatrix.Columns.Item("ProtName").Cells.Item(pVal.Row).Specific.string = RecordSet_Temp(0).Item("物料描述")
                            Catch ex As Exception

                            End Try

                            Try
                                oMatrix.Columns.Item("ItemGG").Cells.Item(pVal.Row).Specific.string = RecordSet_Temp(0).Item("规格型号")
                            Catch ex As Exception

                            End Try

                            Try
                                oMatrix.Columns.Item("Unit").Cells.Item(pVal.Row).Specific.string = RecordSet_Temp(0).Item("库存单位")
                            Catch ex As Exception

                            End Try

                            Try
                                ' A parent line's from-warehouse defaults to the item's default
                                ' warehouse.
                                oMatrix.Columns.Item("WareCode").Cells.Item(pVal.Row).Specific.string = RecordSet_Temp(0).Item("默认仓库")
                            Catch ex As Exception

                            End Try

                            Try
                                oMatrix.Columns.Item("WhsName").Cells.Item(pVal.Row).Specific.string = RecordSet_Temp(0).Item("默认仓库名称")
                            Catch ex As Exception

                            End Try

                            ' The to-warehouse comes from the header cutting warehouse when one is
                            ' set, otherwise from the item's own cutting warehouse.
                            If DWhsCode <> "" Then
                                Try
                                    oMatrix.Columns.Item("TWhsCode").Cells.Item(pVal.Row).Specific.string = DWhsCode
                                Catch ex As Exception

                                End Try

                                Try
                                    oMatrix.Columns.Item("TWhsName").Cells.Item(pVal.Row).Specific.string = DWhsName
                                Catch ex As Exception

                                End Try
                            Else

                                Try
                                    oMatrix.Columns.Item("TWhsCode").Cells.Item(pVal.Row).Specific.string = RecordSet_Temp(0).Item("裁切仓")
                                Catch ex As Exception

                                End Try

                                Try
                                    oMatrix.Columns.Item("TWhsName").Cells.Item(pVal.Row).Specific.string = RecordSet_Temp(0).Item("裁切仓名称")
                                Catch ex As Exception

                                End Try

                            End If

                        End If
                        '选择仓位
                        '仓库
                        If pVal.ItemUID = "Mat1" And pVal.ColUID = "WareCode" Then
                            oMatrix = oForm.Items.Item("Mat1").Specific

                            Try
                                ' Picking a from-warehouse also fills its name from OWHS.
                                oMatrix.Columns.Item("WareCode").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "WhsCode", 0)

                            Catch ex As Exception

                            End Try

                            ' The name lookup uses the CFL value, not the cell text, so it matches
                            ' the chosen code even if the cell write failed.
                            sSQL = "select WhsName  from OWHS t0 where t0.WhsCode='" & Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "WhsCode", 0) & "'"
                            Dim RecordSet_Temp As System.Data.DataRow() = PublicFun.Get_DataRow(sSQL, GlobalObject.Connection, "")
                            Try
                                oMatrix.Columns.Item("WhsName").Cells.Item(pVal.Row).Specific.string = RecordSet_Temp(0).Item(0)
                            Catch ex As Exception

                            End Try
                        ElseIf pVal.ItemUID = "Mat1" And pVal.ColUID = "TWhsCode" Then
                            oMatrix = oForm.Items.Item("Mat1").Specific

                            Try
                                ' Picking a to-warehouse fills TWhsName in the same way.
                                oMatrix.Columns.Item("TWhsCode").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "WhsCode", 0)

                            Catch ex As Exception

                            End Try

                            sSQL = "select WhsName  from OWHS t0 where t0.WhsCode='" & Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "WhsCode", 0) & "'"
                            Dim RecordSet_Temp As System.Data.DataRow() = PublicFun.Get_DataRow(sSQL, GlobalObject.Connection, "")
                            Try
                                oMatrix.Columns.Item("TWhsName").Cells.Item(pVal.Row).Specific.string = RecordSet_Temp(0).Item(0)
                            Catch ex As Exception

                            End Try

                        End If

                        If pVal.ItemUID = "Mat2" And pVal.ColUID = "MatCode" Then
                            oMatrix = oForm.Items.Item("Mat2").Specific

                            Try

                                ' Picking a child item fills its description, specification,
                                ' cutting width, cutting spec, parent item and unit, then its
                                ' warehouses.
                                oMatrix.Columns.Item("MatCode").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "ItemCode", 0)
                            Catch ex As Exception

                            End Try
                            ' The parent item is found by joining OITM to itself where another
                            ' item's U_ItemGG equals this item's U_CRItemGG. The query has no
                            ' ORDER BY, so when several items match, which one arrives first is
                            ' not fixed, and only row 0 is used.
                            sSQL = "select t0.ItemName 物料描述,isnull(t0.DfltWH,'')默认仓库,t1.WhsName 默认仓库名称,isnull(t0.U_CRWhsCode,'') 裁切仓,isnull(t2.WhsName,'')裁切仓名称 ,
	                                    isnull(t0.U_ItemGG,'') 规格型号,isnull(t0.InvntryUom,'') 库存单位,isnull(t0.U_CQKD,0) 裁切宽度,isnull(t0.U_CRItemGG,'') 裁切规格,
	                                    isnull(t3.ItemCode,'') 母件编号,isnull(t3.ItemName,'') 母件描述,isnull(t3.U_ItemGG,'') 母件规格--,isnull(t4.U_Quantity,0) 母件数量 
                                    from OITM t0 left join OWHS t1 on t0.DfltWH=t1.WhsCode 
                                    left join OWHS t2 on t0.U_CRWhsCode=t2.WhsCode
                                    left join OITM t3 on t0.U_CRItemGG=t3.U_ItemGG and t3.ItemCode<>t0.ItemCode
                                    --left join [@SJ_CROP1] t4 on t3.ItemCode=t4.U_ProtCode 
                                    where t0.ItemCode='" & Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "ItemCode", 0) & "'"
                            Dim RecordSet_Temp As System.Data.DataRow() = PublicFun.Get_DataRow(sSQL, GlobalObject.Connection, "")
                            Try
                                oMatrix.Columns.Item("MatName").Cells.Item(pVal.Row).Specific.string = RecordSet_Temp(0).Item("物料描述")
                            Catch ex As Exception

                            End Try
                            Try
                                oMatrix.Columns.Item("ItemGG").Cells.Item(pVal.Row).Specific.string = RecordSet_Temp(0).Item("规格型号")
                            Catch ex As Exception

                            End Try


                            Try
                                oMatrix.Columns.Item("CQKD").Cells.Item(pVal.Row).Specific.string = RecordSet_Temp(0).Item("裁切宽度")
                            Catch ex As Exception

                            End Try

                            Try
                                oMatrix.Columns.Item("CRItemGG").Cells.Item(pVal.Row).Specific.string = RecordSet_Temp(0).Item("裁切规格")
                            Catch ex As Exception

                            End Try

                            Try
                                ' Fills the parent item code from the lookup. The Count
                                ' double-click and the Batch button later use MItemCode to find
                                ' the parent batch.
                                oMatrix.Columns.Item("MItemCode").Cells.Item(pVal.Row).Specific.string = RecordSet_Temp(0).Item("母件编号")
                                BubbleEvent = False
                            Catch ex As Exception

                            End Try

                            Try
                                oMatrix.Columns.Item("MItemName").Cells.Item(pVal.Row).Specific.string = RecordSet_Temp(0).Item("母件描述")
                            Catch ex As Exception

                            End Try

                            Try
                                oMatrix.Columns.Item("MItemGG").Cells.Item(pVal.Row).Specific.string = RecordSet_Temp(0).Item("母件规格")
                            Catch ex As Exception

                            End Try

                            Try
                                oMatrix.Columns.Item("Unit").Cells.Item(pVal.Row).Specific.string = RecordSet_Temp(0).Item("库存单位")
                            Catch ex As Exception

                            End Try
                            ' The child's cutting warehouse (Entrepot) follows the same rule as
                            ' the parent to-warehouse: header value first, item cutting warehouse
                            ' otherwise.
                            If DWhsCode <> "" Then
                                Try
                                    oMatrix.Columns.Item("Entrepot").Cells.Item(pVal.Row).Specific.string = DWhsCode
                                Catch ex As Exception

                                End Try

                                Try
                                    oMatrix.Columns.Item("WhsName").Cells.Item(pVal.Row).Specific.string = DWhsName
                                Catch ex As Exception

                                End Try
                            Else

                                Try
                                    oMatrix.Columns.Item("Entrepot").Cells.Item(pVal.Row).Specific.string = RecordSet_Temp(0).Item("裁切仓")
                                Catch ex As Exception

                                End Try

                                Try
                                    oMatrix.Columns.Item("WhsName").Cells.Item(pVal.Row).Specific.string = RecordSet_Temp(0).Item("裁切仓名称")
                                Catch ex As Exception

                                End Try
                            End If
                            Try
                                ' The child's destination warehouse defaults to the item's default
                                ' warehouse.
                                oMatrix.Columns.Item("TWhsCode").Cells.Item(pVal.Row).Specific.string = RecordSet_Temp(0).Item("默认仓库")
                            Catch ex As Exception

                            End Try

                            Try
                                oMatrix.Columns.Item("TWhsName").Cells.Item(pVal.Row).Specific.string = RecordSet_Temp(0).Item("默认仓库名称")
                            Catch ex As Exception

                            End Try

                        End If

                        If pVal.ItemUID = "Mat2" And pVal.ColUID = "MItemCode" Then
                            oMatrix = oForm.Items.Item("Mat2").Specific

                            Try

                                ' Choosing the parent item directly fills only its name and
                                ' specification.
                                oMatrix.Columns.Item("MItemCode").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "ItemCode", 0)
                            Catch ex As Exception

                            End Try
                            sSQL = "select ItemName 物料描述,isnull(t0.U_ItemGG,'') 规格型号
                                    from OITM t0 
                                    where t0.ItemCode='" & Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "ItemCode", 0) & "'"
                            Dim RecordSet_Temp As System.Data.DataRow() = PublicFun.Get_DataRow(sSQL, GlobalObject.Connection, "")
                            Try
                                oMatrix.Columns.Item("MItemName").Cells.Item(pVal.Row).Specific.string = RecordSet_Temp(0).Item("物料描述")
                            Catch ex As Exception

                            End Try
                            Try
                                oMatrix.Columns.Item("MItemGG").Cells.Item(pVal.Row).Specific.string = RecordSet_Temp(0).Item("规格型号")
                            Catch ex As Exception

                            End Try
                        End If

                        '选择库存地点
                        '仓库
                        If pVal.ItemUID = "Mat2" And pVal.ColUID = "Entrepot" Then
                            oMatrix = oForm.Items.Item("Mat2").Specific

                            Try
                                ' Picking the child's cutting warehouse fills its name from OWHS.
                                oMatrix.Columns.Item("Entrepot").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "WhsCode", 0)

                            Catch ex As Exception

                            End Try

                            sSQL = "select WhsName  from OWHS t0 where t0.WhsCode='" & Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "WhsCode", 0) & "'"
                            Dim RecordSet_Temp As System.Data.DataRow() = PublicFun.Get_DataRow(sSQL, GlobalObject.Connection, "")
                            Try
                                oMatrix.Columns.Item("WhsName").Cells.Item(pVal.Row).Specific.string = RecordSet_Temp(0).Item(0)
                            Catch ex As Exception

                            End Try
                        ElseIf pVal.ItemUID = "Mat2" And pVal.ColUID = "TWhsCode" Then
                            oMatrix = oForm.Items.Item("Mat2").Specific

                            Try
                                ' Picking the child's destination warehouse fills TWhsName.
                                oMatrix.Columns.Item("TWhsCode").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "WhsCode", 0)

                            Catch ex As Exception

                            End Try

                            sSQL = "select WhsName  from OWHS t0 where t0.WhsCode='" & Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "WhsCode", 0) & "'"
                            Dim RecordSet_Temp As System.Data.DataRow() = PublicFun.Get_DataRow(sSQL, GlobalObject.Connection, "")
                            Try
                                oMatrix.Columns.Item("TWhsName").Cells.Item(pVal.Row).Specific.string = RecordSet_Temp(0).Item(0)
                            Catch ex As Exception

                            End Try
                        End If
                        If pVal.ItemUID = "Mat1" And pVal.ColUID = "AcctCode" Then
                            oMatrix = oForm.Items.Item("Mat1").Specific

                            Try
                                ' The account name is looked up in OACT after the code is written.
                                oMatrix.Columns.Item("AcctCode").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "AcctCode", 0)

                            Catch ex As Exception

                            End Try
                            sSQL = "select AcctName from OACT t0 where t0.AcctCode='" & Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "AcctCode", 0) & "'"
                            ' The result is stored in the shared GlobalObject.RecordSet,
                            ' overwriting whatever that field held before.
                            GlobalObject.RecordSet = PublicFun.Get_DataRow(sSQL, GlobalObject.Connection, "")
                            Try
                                oMatrix.Columns.Item("AcctName").Cells.Item(pVal.Row).Specific.string = GlobalObject.RecordSet(0).Item(0)
                            Catch ex As Exception

                            End Try

                        End If
                        If pVal.ItemUID = "Mat2" And pVal.ColUID = "AcctCode" Then
                            oMatrix = oForm.Items.Item("Mat2").Specific

                            Try
                                oMatrix.Columns.Item("AcctCode").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "AcctCode", 0)

                            Catch ex As Exception

                            End Try
                            sSQL = "select AcctName from OACT t0 where t0.AcctCode='" & Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "AcctCode", 0) & "'"
                            GlobalObject.RecordSet = PublicFun.Get_DataRow(sSQL, GlobalObject.Connection, "")
                            Try
                                oMatrix.Columns.Item("AcctName").Cells.Item(pVal.Row).Specific.string = GlobalObject.RecordSet(0).Item(0)
                            Catch ex As Exception

                            End Try

                        End If

                    End If
                Case SAPbouiCOM.BoEventTypes.et_VALIDATE

                    ' Validate handlers run after the value is accepted and only when it changed,
                    ' so re-confirming an unchanged cell does nothing.
                    If pVal.BeforeAction = False And pVal.ItemChanged = True Then
                        If pVal.ItemUID = "Mat1" And pVal.ColUID = "ActQty" Then
                            oForm.Freeze(True)
                            oMatrix = oForm.Items.Item("Mat1").Specific
                            Dim oDBS = oForm.DataSources.DBDataSources.Item("@SJ_CROP1")
                            Dim MFinishCount As Double = 0.0
                            ' The typed actual quantity is converted with CDbl. Non-numeric text
                            ' throws and is reported by the outer handler.
                            MFinishCount = CDbl(oMatrix.Columns.Item("ActQty").Cells.Item(pVal.Row).Specific.String)
                            oDBS.SetValue("U_ActQty", pVal.Row - 1, CStr(MFinishCount))
                            ' Return quantity = planned U_Quantity − actual quantity. Planned 100
                            ' with actual 80 gives U_TLQty 20.
                            oDBS.SetValue("U_TLQty", pVal.Row - 1, CStr(CDbl(oDBS.GetValue("U_Quantity", pVal.Row - 1)) - MFinishCount))
                            ' The matrix is reloaded so the recomputed return quantity shows, and
                            ' OK mode changes to update mode so the change must be saved.
                            oMatrix.LoadFromDataSource()
                            If oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                                oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                            End If
                            oForm.Freeze(False)
                        End If
                    End If

                    If pVal.BeforeAction = False And pVal.ItemChanged = True Then
                        ' Changing the header cutting warehouse copies it, with its name, to every
                        ' parent line's to-warehouse and every child line's cutting warehouse.
                        If pVal.ItemUID = "CRWhsCode" Then
                            Dim nCount As Double = 0.0

                            oForm.Freeze(True)
                            oMatrix = oForm.Items.Item("Mat1").Specific
                            oMatrix_Temp = oForm.Items.Item("Mat2").Specific
                            oDBDataSource_Temp = oForm.DataSources.DBDataSources.Item("@SJ_CROP")
                            Dim DBS_Lines As SAPbouiCOM.DBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_CROP1")
                            Dim DBS_Lines2 As SAPbouiCOM.DBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_CROP2")

                            ' The shared row helper runs first, so VisualRowCount matches the
                            ' records being overwritten.
                            Menu_Del_MatErrRow("Mat1", "@SJ_CROP1", oForm, "U_ProtCode", "", "", "")
                            For i As Integer = 1 To oMatrix.VisualRowCount

                                ' Values are taken from the @SJ_CROP header data source row 0, not
                                ' from the edit text.
                                DBS_Lines.SetValue("U_TWhsCode", i - 1, oDBDataSource_Temp.GetValue("U_CRWhsCode", 0))
                                DBS_Lines.SetValue("U_TWhsName", i - 1, oDBDataSource_Temp.GetValue("U_CRWhsName", 0))

                            Next

                            Menu_Del_MatErrRow("Mat2", "@SJ_CROP2", oForm, "U_MatCode", "", "", "")
                            For z As Integer = 1 To oMatrix_Temp.VisualRowCount
                                ' Child lines receive the header warehouse as U_Entrepot and its
                                ' name as U_WhsName.
                                DBS_Lines2.SetValue("U_Entrepot", z - 1, oDBDataSource_Temp.GetValue("U_CRWhsCode", 0))
                                DBS_Lines2.SetValue("U_WhsName", z - 1, oDBDataSource_Temp.GetValue("U_CRWhsName", 0))
                            Next
                            oMatrix.LoadFromDataSource()
                            oMatrix_Temp.LoadFromDataSource()
                            ' Both matrices are reloaded first; the switch to update mode then
                            ' keeps the user from leaving without saving.
                            If oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                                oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                            End If

                            oForm.Freeze(False)


                        End If
                    End If


                    '裁切计划分配标签

                    '数量或者标签数量发生变化，更新ZS 和缺数
                    If pVal.BeforeAction = False And pVal.ItemChanged = True Then
                        ' A change to the label quantity (BQQty) recomputes the number of labels
                        ' (ZS) and the remainder (WXQty) for that child row.
                        If pVal.ItemUID = "Mat2" And pVal.ColUID = "BQQty" Then
                            Dim DBS_Lines As SAPbouiCOM.DBDataSource
                            oMatrix = oForm.Items.Item("Mat2").Specific
                            DBS_Lines = oForm.DataSources.DBDataSources.Item("@SJ_CROP2")
                            Dim CEindex As Integer = 0
                            Dim ZS As Integer = 1
                            Dim SL As Integer = 0
                            Dim BQCount As Integer = 0
                            Dim CPCount As Integer = 0
                            ' Both cells are converted with CInt, which rounds to whole numbers.
                            ' Non-numeric text throws.
                            SL = CInt(oMatrix.Columns.Item("Count").Cells.Item(pVal.Row).Specific.String)
                            BQCount = CInt(oMatrix.Columns.Item("BQQty").Cells.Item(pVal.Row).Specific.String)
                            ' A label quantity of 0 is replaced by the total, which means one
                            ' label for the whole amount.
                            If BQCount = 0 Then BQCount = SL
                            ' The remainder is what is left after full labels. A total of 25 with
                            ' 10 per label leaves 5.
                            CEindex = CInt(SL Mod BQCount)
                            ' More per label than the total is refused: ZS is set to 0 and a
                            ' message box is shown.
                            If BQCount > SL Then
                                oMatrix.Columns.Item("ZS").Cells.Item(pVal.Row).Specific.String = 0
                                GlobalObject.SboApplication.MessageBox("标签数量不能大于总数量!", 1, "Ok", "", "")
                                BubbleEvent = False
                                Exit Sub

                            ElseIf BQCount <= SL Then
                                ' Integer division (\) of the two cell values gives the number of
                                ' full labels, so 25 \ 10 = 2.
                                ZS = CInt(oMatrix.Columns.Item("Count").Cells.Item(pVal.Row).Specific.String \ oMatrix.Columns.Item("BQQty").Cells.Item(pVal.Row).Specific.String)
                                ' A remainder adds one more label for the rest: 25 with 10 per
                                ' label gives ZS 3 and WXQty 5, while 20 with 10 gives ZS 2 and
                                ' WXQty 0.
                                If CEindex > 0 Then
                                    oMatrix.Columns.Item("ZS").Cells.Item(pVal.Row).Specific.String = ZS + 1
                                    oMatrix.Columns.Item("WXQty").Cells.Item(pVal.Row).Specific.String = CEindex
                                ElseIf CEindex = 0 Then
                                    oMatrix.Columns.Item("ZS").Cells.Item(pVal.Row).Specific.String = ZS
                                    oMatrix.Columns.Item("WXQty").Cells.Item(pVal.Row).Specific.String = 0
                                End If
                            End If
                        End If

                    End If



                ' Combo selections and matrix collapse presses are received here without further
                ' action.
                Case SAPbouiCOM.BoEventTypes.et_COMBO_SELECT

                Case SAPbouiCOM.BoEventTypes.et_MATRIX_COLLAPSE_PRESSED

            End Select
        Catch ex As Exception
            ' Reports any exception from the branches above as its full ToString text on the
            ' status bar, marked as an error, instead of letting it leave the event handler.
            GlobalObject.SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try

    End Sub




#End Region

End Class
End Namespace
