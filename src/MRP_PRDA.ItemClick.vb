Imports SAPbouiCOM
Imports PublicClass

Namespace MMS
Partial Public Class MRP_PRDA
    Inherits BaseForm
#Region "Item Event"
    ''' <summary>
    ''' Handles item clicks on this form, both before and after the platform processes them. After
    ''' the action, it branches on the clicked item's UID. "DataLoad" opens a selection form.
    ''' "Cancel" voids the document. "List" runs the demand calculation. "App" and "Create" release
    ''' or create production orders, each in two variants chosen by MMS_INIT.EnableCustomMod.
    ''' "TStatus" releases custom orders, and "F1" to "F4" switch panes. Before the action, it
    ''' handles only button "1" in Update or Add mode, to tidy matrix rows and prepare the plan-line
    ''' flags.
    ''' </summary>
    Private Sub Item_Click(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        ' Loop counters shared across branches. i drives the Cancel loop and the loss-rate loop
        ' after order creation, j drives the fill loop of the calculation, and k drives the
        ' TStatus and before-action loops. None keeps a value from one click to the next.
        Dim i, j, k As Integer
        Dim sQuery As String
        Dim mForm As SAPbouiCOM.Form


        ' The form is looked up again on every event. In the DataLoad branch this variable is
        ' later pointed at the newly created selection form, so later code in that branch works on
        ' the child, not on this form.
        mForm = SboApplication.Forms.Item(FormUID)
        ' Form_ModuleHas maps this form's UID to the UID of a child form it opened; the DataLoad
        ' branch fills it. When a child is open, the event is cancelled and the child is brought
        ' to the front. The method does not return here, so the after-action branches below still
        ' run for the same click.
        If Form_ModuleHas.ContainsKey(pVal.FormUID) Then
            BubbleEvent = False
            SboApplication.Forms.Item(Form_ModuleHas(pVal.FormUID).ToString).Select()
        End If
        ' After-action work: the platform has already processed the click, so every change below
        ' acts on the result of that click.
        If pVal.BeforeAction = False Then
            ' DataLoad opens a second form from an embedded layout and pairs it with this one. It
            ' is allowed only in Add mode; in any other mode a short status-bar message is shown
            ' and nothing is opened.
            If pVal.ItemUID = "DataLoad" Then
                If mForm.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                    PublicClass.PublicFun.Set_StatusBarMessage(SboApplication, SBOLanguage, "请在添加模式下操作!", "", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                    Return
                End If

                Dim oForm As SAPbouiCOM.Form
                ' The layout of the selection form is read from an XML resource embedded in this
                ' assembly. FormCount and the title key are handed to the shared FormCreate helper
                ' together with the stream.
                oForm = PublicClass.PublicFun.FormCreate(SboApplication, _
                                                System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.生产需求分析_选择.xml"), _
                                                FormCount, MMS_INIT.sTitleKeyName)

                ' From here on mForm refers to the child form, so the UniqueID stored below is the
                ' child's.
                mForm = oForm
                ' Both maps are written so that each side can find the other. Form_ModuleHas goes
                ' from parent to child and is used by the focus check at the top of this method;
                ' Module_FormModuleHas goes from child to parent. Adding a key that is already
                ' present raises an exception in the standard .NET collections.
                Form_ModuleHas.Add(pVal.FormUID, mForm.UniqueID)
                Module_FormModuleHas.Add(mForm.UniqueID, pVal.FormUID)
            ElseIf pVal.ItemUID = "Cancel" Then
                Dim SQLUpDate As String
                Dim mMat1 As SAPbouiCOM.Matrix
                Dim mDBDa100L As DBDataSource

                SQLUpDate = ""
                ' A document still being added has nothing saved to cancel, so Add mode is refused
                ' with a message box before anything is frozen or changed.
                If mForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                    SboApplication.MessageBox("添加状态不可执行此操作!", 1, "Ok", "", "")
                    Return
                ElseIf mForm.Items.Item("Status").Specific.selected.value = "Y" Or mForm.Items.Item("Status").Specific.selected.value = "C" Then
                    SboApplication.MessageBox("已结算或已取消单据不可需求取消操作!", 1, "Ok", "", "")
                    Return
                End If
                ' The form is frozen so the matrix reloads do not repaint row by row. Every exit
                ' after this point has to call Freeze(False), as the early return below does.
                mForm.Freeze(True)
                mDBDa100L = mForm.DataSources.DBDataSources.Item("@SJ_MMS100L")
                mMat1 = mForm.Items.Item("Mat1").Specific
                ' Copies the Mat1 cells into @SJ_MMS100L first, because the loop reads the data
                ' source, not the grid. Without this step, edits not yet saved in Mat1 would be
                ' ignored.
                mMat1.FlushToDataSource()
                ' One UPDATE is appended per line. Lines with U_MNO "M" point into @SJ_MMS200L,
                ' and every other value, blank included, goes to @SJ_MMS300L. Example: a line with
                ' U_MNO "M", U_MPSNO 12 and U_MPSLN 3 adds an update of @SJ_MMS200L where DocEntry
                ' '12' and LineID '3'. Both keys pass through SqlText, which doubles any single
                ' quote.
                For i = 0 To mDBDa100L.Size - 1
                    If Trim(mDBDa100L.GetValue("U_MNO", i)) = "M" Then
                        SQLUpDate = SQLUpDate & " update [@SJ_MMS200L] " & _
                            " set U_SJ_Lot = 'N' " & _
                            vbCrLf & " where DocEntry = '" & SqlText(Trim(mDBDa100L.GetValue("U_MPSNO", i))) & "' " & _
                        " and LineID = '" & SqlText(Trim(mDBDa100L.GetValue("U_MPSLN", i))) & "' "
                    Else
                        SQLUpDate = SQLUpDate & " update [@SJ_MMS300L] " & _
                                   " set U_SJ_Lot = 'N' " & _
                            vbCrLf & " where DocEntry = '" & SqlText(Trim(mDBDa100L.GetValue("U_MPSNO", i))) & "' " & _
                            " and LineID = '" & SqlText(Trim(mDBDa100L.GetValue("U_MPSLN", i))) & "' "
                    End If
                Next
                ' Every row appends text, so the batch is empty only when @SJ_MMS100L has no rows
                ' at all. In that case the form is unfrozen before the message.
                If SQLUpDate = "" Then
                    mForm.Freeze(False)
                    SboApplication.MessageBox("无可取消的生产计划!", 1, "Ok", "", "")
                    Return
                End If

                ' The grid is reloaded from the flushed source so grid and source agree before the
                ' save. The variable is then reused for the header source @SJ_MMS100H, whose
                ' status is set to "C" in memory only.
                mMat1.LoadFromDataSource()
                mDBDa100L = mForm.DataSources.DBDataSources.Item("@SJ_MMS100H")
                mDBDa100L.SetValue("U_Status", 0, "C")
                ' The source plan lines are reset through the direct database connection before
                ' the form is saved. They therefore change even if the save that follows does not
                ' go through.
                PublicFun.RecordSet(SQLUpDate, Connection, "")
                ' Update mode plus a click on button "1" saves the header, with its new "C"
                ' status, through the normal form save path. Mat1 is then locked so the cancelled
                ' lines cannot be edited.
                mForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                mForm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                mForm.Items.Item("Mat1").Enabled = False
                mForm.Freeze(False)
            ElseIf pVal.ItemUID = "F3" Then
                mForm.PaneLevel = 3
                If mForm.Items.Item("Status").Specific.selected.value <> "Y" Then
                    Dim oMatrix As SAPbouiCOM.Matrix
                    oMatrix = mForm.Items.Item("Mat2").Specific
                    oMatrix.Clear()
                End If
            ElseIf pVal.ItemUID = "List" Then
                Dim sStr As String
                Dim mDBDa100H, mDBDa100K As SAPbouiCOM.DBDataSource
                Dim mMat2, mMat4 As SAPbouiCOM.Matrix

                sStr = ""
                mDBDa100H = mForm.DataSources.DBDataSources.Item("@SJ_MMS100H")
                ' Here the status comes from the header data source, trimmed, while the Cancel
                ' branch reads the combo.
                If Trim(mDBDa100H.GetValue("U_Status", 0)) = "Y" Or Trim(mDBDa100H.GetValue("U_Status", 0)) = "C" Then
                    SboApplication.MessageBox("单据已结算或已取消!", 1, "Ok", "", "")
                    BubbleEvent = False
                Else

                    ' From here on mDBDa100H holds the line source @SJ_MMS100T, not the header, so
                    ' every SetValue below writes Mat2's rows. mDBDa100K is the source behind
                    ' Mat4.
                    mDBDa100H = mForm.DataSources.DBDataSources.Item("@SJ_MMS100T")
                    mDBDa100K = mForm.DataSources.DBDataSources.Item("@SJ_MMS100K")
                    mMat2 = mForm.Items.Item("Mat2").Specific
                    ' Mat2 is flushed before its rows are cleaned. Mat4 is emptied and flushed so
                    ' that @SJ_MMS100K starts with no rows for the cancel list built later.
                    mMat2.FlushToDataSource()
                    mMat4 = mForm.Items.Item("Mat4").Specific
                    mMat4.Clear()
                    mMat4.FlushToDataSource()

                    ' Shared helper, called with Mat2, its source @SJ_MMS100T and the key column
                    ' U_ItemCode before the new result is loaded.
                    PublicFun.Menu_Del_MatErrRow("Mat2", "@SJ_MMS100T", mForm, "U_ItemCode", "", "", "")

                    ' Looks for lines of this document whose item and BOM code match a BOM header
                    ' with status "N". The filter on t2 in WHERE drops lines without a matching
                    ' BOM, so only lines tied to an unapproved version count. Any hit aborts the
                    ' calculation before the batch touches any table.
                    sStr = " select u_Status " & _
                                    " from [@SJ_MMS100L] t1 left join [@SJ_MMSBOMC] t2 " & _
                                    " on t1.U_ItemCode = t2.U_PrdCode and t1.U_BOM = t2.U_BOMCode" & _
                                    " where t2.u_Status = 'N' and t1.DocEntry = '" & SqlText(mForm.Items.Item("DocNum").Specific.string) & "' "
                    RecordSet = PublicFun.RecordSet(sStr, Connection, "")
                    If RecordSet.Length > 0 Then
                        PublicFun.Set_StatusBarMessage(SboApplication, SBOLanguage, "存在未批准的BOM版本，请确认分析的BOM版本都已批准!", "", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        BubbleEvent = False
                        Exit Sub
                    End If
                    ' The batch reads this document's lines, OITW stock and the custom BOM tables.
                    ' It writes three permanent tables: SJ_MMSPOQTY (free stock still open to this
                    ' run, per item), SJ_MMSPOQTY2, and SJ_MMSResult (one row per item to produce,
                    ' with parent, level, quantities and dates). SJ_MMSPOQTY and SJ_MMSPOQTY2 are
                    ' emptied first, so after the run they hold this run's figures only.
                    SboApplication.SetStatusBarMessage("开始计算需求，可能需要较长时间，请耐心等待!", SAPbouiCOM.BoMessageTime.bmt_Long, False)
                    ' Cursor GET_m walks the lines whose sales-order line is open or absent,
                    ' ordered by document type, sales-order level (descending) and finish date, so
                    ' earlier lines draw on free stock first. Items with U_IsMrp "B" get a level-0
                    ' row in @WL_parent. With U_ChkWs "Y" the whole quantity is demand. Otherwise
                    ' free stock F sets the demand: F is on hand plus on order minus committed in
                    ' U_MRP warehouses, less U_YPQty, less the line's own quantity for U_MNO "S".
                    ' F of 0 or more gives 0; F = -30 with QTY 100 gives 30; F = -150 gives 100.
                    mForm.Freeze(True)
                    ' Each round, cursor GET_0 explodes every @WL_parent row one level into
                    ' @WL_child. If SJ_MMSBOMC1 holds a lot copy keyed prefix + PO + "*" + ROLine,
                    ' its rows are used at parent QTY × U_QTY; the prefix is "S" for U_MNO "M" and
                    ' blank for "S". Otherwise the approved BOM with this line's BOM code is used.
                    ' It supplies only make items (PrcrmntMtd "M") that have their own BOM under
                    ' that code, at child U_QTY / BOM base × parent QTY; base 2, child 6 and
                    ' parent 10 give 30. A child's date is the parent's date less the parent's
                    ' lead time and the child's QC days.
                    sStr = "" & _
                           " DECLARE @Leadtime int    " & ControlChars.NewLine & _
                           "  declare @ORNO as int      " & ControlChars.NewLine & _
                           "  declare @MPSNO as int      " & ControlChars.NewLine & _
                           "  declare @MPSLN as int      " & ControlChars.NewLine & _
                           "  declare @ORLN as int      " & ControlChars.NewLine & _
                           "  declare @ItemCode as nvarchar(30)      " & ControlChars.NewLine & _
                           "  declare @PO as nvarchar(20)      " & ControlChars.NewLine & _
                           "  declare @ROLine as nvarchar(20)      " & ControlChars.NewLine & _
                           "  declare @RQty as float       " & ControlChars.NewLine & _
                           "  declare @ReRQty as float       " & ControlChars.NewLine & _
                           "  declare @BOM as nvarchar(20)        " & ControlChars.NewLine & _
                           "  declare @Qty as float       " & ControlChars.NewLine & _
                           "  declare @DocDate as datetime      " & ControlChars.NewLine & _
                           "  declare @PFDate as datetime      " & ControlChars.NewLine & _
                           "  declare @RecordCount int         " & ControlChars.NewLine & _
                           "  declare  @DocEntry as int      " & ControlChars.NewLine & _
                           "  declare  @DocLine as int       " & ControlChars.NewLine & _
                           "  declare @PAR as nvarchar(30)   " & ControlChars.NewLine & _
                           "  declare @Count as int      " & ControlChars.NewLine & _
                           "  declare @COM as nvarchar(30)      " & ControlChars.NewLine & _
                           "  declare @FQty as float      " & ControlChars.NewLine & _
                           "  DECLARE @QTYHAND numeric(19,6)        " & ControlChars.NewLine & _
                           "  DECLARE @WL_PURQ numeric(19,6)      " & ControlChars.NewLine & _
                           "  DECLARE @WL_WOQ numeric(19,6)      " & ControlChars.NewLine & _
                           "  DECLARE @WL_NEED numeric(19,6)     " & ControlChars.NewLine & _
                           "  DECLARE @WL_MINQ numeric(19,6)      " & ControlChars.NewLine & _
                           "  DECLARE @WL_MAXQ numeric(19,6)      " & ControlChars.NewLine & _
                           "  DECLARE @WL_OQTY numeric(19,6)      " & ControlChars.NewLine & _
                           "  DECLARE @PreBOMType as nvarchar(4)     " & ControlChars.NewLine & _
                           "  DECLARE @WL_MQTY numeric(19,6)         " & ControlChars.NewLine & _
                           "  declare @SJ_MMSNO as nvarchar(10)      " & ControlChars.NewLine & _
                           "  declare @SJ_MMSLN as nvarchar(10)    " & ControlChars.NewLine & _
                           "  declare @BOMType as nvarchar(10)       " & ControlChars.NewLine & _
                           "  declare @PAR2 as nvarchar(30)    " & ControlChars.NewLine & _
                           "  declare @BOMLevel as int   " & ControlChars.NewLine & _
                           "  declare @MODEL as nvarchar(50)             " & ControlChars.NewLine & _
                           "  declare @SOType as nvarchar(20)  --如果是物料申请类型,不考虑备料数据    " & ControlChars.NewLine & _
                           "  declare @MRPType as nvarchar(20)     " & ControlChars.NewLine & _
                           "  delete  SJ_MMSPOQTY     " & ControlChars.NewLine & _
                           "  delete  SJ_MMSPOQTY2     " & ControlChars.NewLine & _
                           "  --建立临时表     " & ControlChars.NewLine & _
                           "  declare  @SJ_MMSPOQTY2 TABLE(     " & ControlChars.NewLine & _
                           "	[PONO] [nvarchar](50) NULL,     " & ControlChars.NewLine & _
                           "	[ItemCode] [nvarchar](50) NULL,     " & ControlChars.NewLine & _
                           "	[WhsCode] [nvarchar](50) NULL,     " & ControlChars.NewLine & _
                           "	[QTY] Float NULL,     " & ControlChars.NewLine & _
                           "	[OWORNO] [nvarchar](50) NULL,     " & ControlChars.NewLine & _
                           "	[MPSDoc] [nvarchar](10) NULL,    " & ControlChars.NewLine & _
                           "	[MPSLin] [nvarchar](10) NULL     " & ControlChars.NewLine & _
                            ")       " & ControlChars.NewLine & _
                            "  declare @WL_result table (BOMLevel int, MODEL nvarchar(50),MPSNO nvarchar(10),MPSLN nvarchar(10), PAR nvarchar(30),COMP nvarchar(30),QTY numeric(19,6), RQTY numeric(19,6), " & vbCrLf & _
                           " ReRQTY numeric(19,6), " & vbCrLf & _
                           "	DocDate datetime,Leadtime int, PO nvarchar(20),ROLine nvarchar(20),Lot nvarchar(20),DocDate1 datetime,BOM nvarchar(20))       " & ControlChars.NewLine & _
                           "  declare @WL_result1 table (BOMLevel int, MODEL nvarchar(50),MPSNO nvarchar(10),MPSLN nvarchar(10), PAR nvarchar(30),COMP nvarchar(30),QTY numeric(19,6), RQTY numeric(19,6), ReRQTY numeric(19,6), " & vbCrLf & _
                           "	DocDate datetime,Leadtime int, PO nvarchar(20),ROLine nvarchar(20),Lot nvarchar(20),DocDate1 datetime,BOM nvarchar(20))       " & ControlChars.NewLine & _
                           "  declare @WL_parent table (BOMLevel int, MODEL nvarchar(50),MPSNO nvarchar(10),MPSLN nvarchar(10), PAR nvarchar(30),COMP nvarchar(30),QTY numeric(19,6), RQTY numeric(19,6), ReRQTY numeric(19,6), " & vbCrLf & _
                           "	DocDate datetime,Leadtime int, PO nvarchar(20),ROLine nvarchar(20),Lot nvarchar(20),DocDate1 datetime,BOM nvarchar(20),BOMType nvarchar(10))         " & ControlChars.NewLine & _
                           "  declare @WL_child table (BOMLevel int, MODEL nvarchar(50),MPSNO nvarchar(10),MPSLN nvarchar(10), PAR nvarchar(30),COMP nvarchar(30),QTY numeric(19,6), RQTY numeric(19,6), ReRQTY numeric(19,6), " & vbCrLf & _
                           "	DocDate datetime,Leadtime int, PO nvarchar(20),ROLine nvarchar(20),Lot nvarchar(20),DocDate1 datetime,BOM nvarchar(20))          " & ControlChars.NewLine & _
                           "  DELETE @WL_result          " & ControlChars.NewLine & _
                           "  DELETE @WL_result1       " & ControlChars.NewLine & _
                           "  delete @SJ_MMSPOQTY2     " & ControlChars.NewLine & _
                           "  --insert into @SJ_MMSPOQTY2 ( PONO,ItemCode,WhsCode,QTY,OWORNO)      " & ControlChars.NewLine & _
                           "  --select PONO,ItemCode,WhsCode,QTY,OWORNO from SJ_MMSPOQTY where ISNULL(PONO,'') = '' and ISNULL(OWORNO,'') = ''     " & ControlChars.NewLine & _
                           "  --update SJ_MMSPOQTY set LOT  = 'N' where ISNULL(PONO,'') = '' and ISNULL(OWORNO,'') = ''      " & ControlChars.NewLine & _
                           "  DECLARE GET_m CURSOR           " & ControlChars.NewLine & _
                           "  FOR select t1.DocEntry, t1.LineId, U_ItemCode,t1.u_ORNO,sum(t1.U_QTY),U_PFDate,isnull(t2.leadTime ,0),U_Bom,U_DocDate   " & ControlChars.NewLine & _
                           "		,T1.U_DTL010,t1.U_ORLN ,t1.U_MNO,Isnull(t2.U_IsMrp,'B'),U_MPSNO,U_MPSLN        " & ControlChars.NewLine & _
                           "  from  [@SJ_MMS100L] t1 left join oitm t2 on t1.u_itemcode = t2.itemcode left join ORDR t3 on t1.U_ORNO = cast(t3.DocEntry as nvarchar(10)) left join RDR1 t4 on t1.U_ORNO = cast(t4.DocEntry as nvarchar(10)) and t1.U_ORLN = cast(t4.LineNum as nvarchar(10))  where t1.DocEntry =  '" & SqlText(mForm.Items.Item("DocNum").Specific.string) & "'  and  isnull(T4.LINESTATUS,'O') = 'O'    " & ControlChars.NewLine & _
                           "		group by t1.DocEntry, t1.LineId, u_itemcode, t1.u_ORNO,U_PFDate,isnull(t2.leadTime ,0),U_Bom,U_DocDate,T1.U_DTL010,t1.U_ORLN,t1.U_MNO,t3.U_Level,t1.U_DocType,t2.U_IsMrp,U_MPSNO,U_MPSLN   order by t1.U_DocType ,  t3.U_Level desc,  U_PFDate -- sum(U_QTY)    " & ControlChars.NewLine & _
                           "  OPEN GET_m          " & ControlChars.NewLine & _
                           "  FETCH NEXT FROM GET_m          " & ControlChars.NewLine & _
                           "  INTO @SJ_MMSNO,@SJ_MMSLN,@ItemCode,@PO,@Qty,@PFDate,@Leadtime,@BOM,@DocDate,@Model  ,@ROLine ,@SOType,@MRPType,@MPSNO,@MPSLN    " & ControlChars.NewLine & _
                           "  WHILE @@fetch_status=0         " & ControlChars.NewLine & _
                           "  begin               " & ControlChars.NewLine & _
                           "  	if EXISTS(SELECT itemcode from oitm where  Itemcode=@Itemcode)     " & ControlChars.NewLine & _
                           "  	begin	     " & ControlChars.NewLine & _
                           "        exec @Leadtime  = SJ_F_Get_LeadTime @ItemCode, @Qty     " & ControlChars.NewLine & _
                           "        if @Leadtime is null set @Leadtime = 0     " & ControlChars.NewLine & _
                           "        declare @LeadDay as int       " & ControlChars.NewLine & _
                           "        declare @ChkWs as nvarchar(2)    " & ControlChars.NewLine & _
                           "        select @ChkWs = isnull(U_ChkWs,'')  from [@SJ_MMS100H] where DocEntry =  '" & SqlText(mForm.Items.Item("DocNum").Specific.string) & "'     " & ControlChars.NewLine & _
                           "        if @ChkWs is null set @ChkWs = 'N'     " & ControlChars.NewLine & _
                           "		 set @FQty = 0      " & ControlChars.NewLine & _
                           "		 if @MrpType = 'B'     " & ControlChars.NewLine & _
                           "					begin     " & ControlChars.NewLine & _
                           "						if @ChkWs = 'Y' " & ControlChars.NewLine & _
                           "							begin " & ControlChars.NewLine & _
                           "								insert into @WL_parent(BOMLevel,PAR,COMP,QTY,RQTY,DocDate,Leadtime,PO,DocDate1,MODEL,ROLine,BOMType  )       " & ControlChars.NewLine & _
                           "								values(0,@Itemcode,'',@QTY,0,@PFDate,@Leadtime,@PO,@DocDate,@MODEL,@ROLine,'F'  )  " & ControlChars.NewLine & _
                           "							end " & ControlChars.NewLine & _
                           "						else " & ControlChars.NewLine & _
                           "						    begin " & ControlChars.NewLine & _
                           "						        declare @YPQty as int " & ControlChars.NewLine & _
                           "						        select @YPQty = Isnull(U_YPQty,0) from [@sj_mms200l] where DocEntry = @MPSNO and lineid = @MPSLN " & ControlChars.NewLine & _
                           "								select @FQty = sum(Onhand + OnOrder - IsCommited) - Isnull(@YPQty,0) from oitw where ItemCode =@Itemcode and WhsCode in (select WhsCode  from OWHS where isnull(U_MRP,'')='Y')  " & ControlChars.NewLine & _
                           "						    if @SOType = 'S' set @FQty = @FQty - @QTY  --如果是备料申请，则可用量减去申请数量" & ControlChars.NewLine & _
                           "	                             IF  @FQty >= 0  and @ChkWs <> 'Y'        " & ControlChars.NewLine & _
                           "								--当需求数量大于等于自由数量时，扣减需求数量并删除自由数量         " & ControlChars.NewLine & _
                           "									begin         " & ControlChars.NewLine & _
                           "										  insert into @WL_parent(BOMLevel,PAR,COMP,QTY,RQTY,ReRQTY,DocDate,Leadtime,PO,DocDate1,MODEL,ROLine,BOMType   ) " & ControlChars.NewLine & _
                           "										  values(0,@Itemcode,'',0, @QTY,@QTY ,@PFDate,@Leadtime,@PO,@DocDate,@MODEL,@ROLine,'F'   )       " & ControlChars.NewLine & _
                           "									end         " & ControlChars.NewLine & _
                           "								 else  if @FQty < 0    and @ChkWs <> 'Y'      " & ControlChars.NewLine & _
                           "									begin " & ControlChars.NewLine & _
                           "										if -@FQty >= @QTY " & ControlChars.NewLine & _
                           "											begin " & ControlChars.NewLine & _
                           "												insert into @WL_parent(BOMLevel,PAR,COMP,QTY,RQTY,ReRQTY,DocDate,Leadtime,PO,DocDate1,MODEL,ROLine,BOMType  )  " & ControlChars.NewLine & _
                           "												values(0,@Itemcode,'',@QTY,0,@QTY,@PFDate,@Leadtime,@PO,@DocDate,@MODEL,@ROLine,'F'  )  " & ControlChars.NewLine & _
                           "											end " & ControlChars.NewLine & _
                           "										else if -@FQty < @QTY " & ControlChars.NewLine & _
                           "											begin " & ControlChars.NewLine & _
                           "												insert into @WL_parent(BOMLevel,PAR,COMP,QTY,RQTY,ReRQTY,DocDate,Leadtime,PO,DocDate1,MODEL,ROLine,BOMType  )  " & ControlChars.NewLine & _
                           "												values(0,@Itemcode,'',-@FQty,0,@QTY,@PFDate,@Leadtime,@PO,@DocDate,@MODEL,@ROLine,'F'  )  " & ControlChars.NewLine & _
                           "											end " & ControlChars.NewLine & _
                           "									end   " & ControlChars.NewLine & _
                           "						    end " & ControlChars.NewLine & _
                           "					end " & ControlChars.NewLine & _
                           " 		select @RecordCount = COUNT(t1.U_Father )from [@SJ_MMSBOMC1] t1 left join [@SJ_MMSBOMC] t2 on t1.DocEntry  = t2.DocEntry  where t2.U_PrdCode = @ItemCode	   " & ControlChars.NewLine & _
                           "  		delete @WL_child             " & ControlChars.NewLine & _
                           "  		set @PAR2 = @ItemCode      " & ControlChars.NewLine & _
                           " 		while @RecordCount <> 0              " & ControlChars.NewLine & _
                           " 		begin             " & ControlChars.NewLine & _
                           " 			DECLARE GET_0 CURSOR            " & ControlChars.NewLine & _
                           " 			FOR SELECT PAR,COMP,QTY,DocDate,Leadtime,PO,DocDate1,Model,RQty ,ReRQty,BOMType,BOMLevel    " & ControlChars.NewLine & _
                           " 			FROM @WL_parent      " & ControlChars.NewLine & _
                           " 			OPEN GET_0           " & ControlChars.NewLine & _
                           " 			FETCH GET_0 INTO @PAR,@COM,@QTY,@PFDate,@Leadtime,@PO,@DocDate,@Model,@RQty,@ReRQty,@BOMType,@BOMLevel      " & ControlChars.NewLine & _
                           " 			WHILE @@fetch_status=0          " & ControlChars.NewLine & _
                           " 			begin      " & ControlChars.NewLine & _
                           " 				 declare @BOMDocEntry as nvarchar(20)   " & ControlChars.NewLine & _
                           " 				 declare @BOMLot as nvarchar(10)     " & ControlChars.NewLine & _
                           " 				 select  @BOMDocEntry = isnull(DocEntry,'')  from [@SJ_MMSBOMC] where u_prdcode =@PAR and u_bomcode = @Bom    " & ControlChars.NewLine & _
                           "                set @BOMLot = NULL    " & ControlChars.NewLine & _
                           " 				 IF @SOType = 'M'     " & ControlChars.NewLine & _
                           " 						set @PreBOMType = 'S'    " & ControlChars.NewLine & _
                           "				 ELSE IF @SOType = 'S'     " & ControlChars.NewLine & _
                           "				        set @PreBOMType = ''     " & ControlChars.NewLine & _
                           "				 select  @BOMLot = ISNULL( Lot,'') from [SJ_MMSBOMC1] WHERE DocEntry = @BOMDocEntry      " & ControlChars.NewLine & _
                           "						and lot = @PreBOMType+ CAST(@PO as nvarchar(10))+'*'+CAST(@ROLine as nvarchar(10))     " & ControlChars.NewLine & _
                           " 				 IF (@BOMType IS NULL or @BOMLot = '')  or @BOMLot is null     " & ControlChars.NewLine & _
                           " 					 insert into @WL_child(BOMLevel,PAR,COMP,QTY,ReRQty,DocDate,Leadtime,PO,DocDate1,MODEL,ROLine  )     " & ControlChars.NewLine & _
                           " 					 select @BOMLevel,i.U_Father  ,i.U_ItemCode ,(i.U_QTY /o.U_QTY )*@QTY,(i.U_QTY /o.U_QTY )*@QTY,dateadd(day,-@Leadtime-Isnull(C.U_QcDays,0),@PFDate)    " & ControlChars.NewLine & _
                           "					 ,DBO.SJ_F_Get_LeadTime (i.U_ItemCode,(i.U_QTY /o.U_QTY )*@QTY) ,@PO  ,@DocDate,@MODEL  ,@ROLine         " & ControlChars.NewLine & _
                           "					 from   [@SJ_MMSBOMC1] i left join  [@SJ_MMSBOMC] o on i.DocEntry = o.DocEntry left join OITM C   on  i.U_ItemCode =c.itemcode     " & ControlChars.NewLine & _
                           "					 where  (i.U_Father =@PAR)and(o.U_PrdCode  =@PAR)and(i.U_Father =o.U_PrdCode)         " & ControlChars.NewLine & _
                           "						and o.U_BOMCode = @BOM and isnull(o.U_Status,'') = 'Y'    and C.PrcrmntMtd = 'M'           " & ControlChars.NewLine & _
                           "						and i.U_ItemCode in (select U_PrdCode from [@SJ_MMSBOMC]          " & ControlChars.NewLine & _
                           "						where [@SJ_MMSBOMC].U_PrdCode =i.U_ItemCode and  [@SJ_MMSBOMC].U_BOMCode = @BOM )     " & ControlChars.NewLine & _
                           "				  else      " & ControlChars.NewLine & _
                           "					 begin     " & ControlChars.NewLine & _
                           "						 insert into @WL_child(BOMLevel,PAR,COMP,QTY,ReRQty,DocDate,Leadtime,PO,DocDate1,MODEL,ROLine  )   " & ControlChars.NewLine & _
                           "						 select @BOMLevel,U_Father,U_ItemCode,@QTY * U_QTY,@QTY * U_QTY,dateadd(day,-@Leadtime-Isnull(t2.U_QcDays,0),@PFDate) ,DBO.SJ_F_Get_LeadTime (U_ItemCode,@QTY * U_QTY),@PO,     " & ControlChars.NewLine & _
                           "							@DocDate,@MODEL  ,@ROLine from [SJ_MMSBOMC1] t1 left join OITM t2 on t1.U_ItemCode = t2.ItemCode where Lot= @BOMLot and t1.DocEntry = @BOMDocEntry	     " & ControlChars.NewLine & _
                           "					 end      " & ControlChars.NewLine & _
                           "  			     --开始-- 分解表数据，匹配自由产品数据      " & ControlChars.NewLine & _
                           " 			    DECLARE GET_T CURSOR            " & ControlChars.NewLine & _
                           "				FOR select COMP,QTY,ReRQty,PO,Model from @WL_child where isnull(LOT,'') = '' 	and COMP in (select distinct U_PRDCODE from [@SJ_MMSBOMC])    " & ControlChars.NewLine & _
                           "				OPEN GET_T           " & ControlChars.NewLine & _
                           "				FETCH GET_T INTO  @COM,@QTY,@ReRQty,@PO,@Model     " & ControlChars.NewLine & _
                           "				WHILE @@fetch_status=0          " & ControlChars.NewLine & _
                           "				begin             " & ControlChars.NewLine & _
                           "					 select @MrpType = Isnull(U_IsMrp,'B') from OITM where ItemCode = @COM     " & ControlChars.NewLine & _
                           "					 set @FQty = 0        " & ControlChars.NewLine & _
                           "					 --开始 把需要匹配的自由库存数据转移到临时表中       " & ControlChars.NewLine & _
                           "					 if @MrpType = 'B'     " & ControlChars.NewLine & _
                           "						begin     " & ControlChars.NewLine
                    ' For each new child that has its own BOM and U_IsMrp "B", free stock is
                    ' matched through SJ_MMSPOQTY. The first time this run meets an item, its free
                    ' OITW quantity in U_MRP warehouses is stored, and each match draws that
                    ' balance down. Example: balance 40 and need 100 give QTY 60, RQTY 40 and
                    ' balance 0, so the next need for the item keeps its full quantity. With
                    ' U_ChkWs "Y" no matching happens. Each update hits every unprocessed child
                    ' row of that item, not just the current one.
                    sStr = sStr & "						 if not exists(select ItemCode from SJ_MMSPOQTY where ItemCode = @COM) " & vbCrLf & _
                               "							 begin " & vbCrLf & _
                               "								select @FQty = sum(Onhand + OnOrder - IsCommited) from oitw  " & vbCrLf & _
                               "								where ItemCode =@COM and WhsCode in (select WhsCode  from OWHS where isnull(U_MRP,'')='Y')   " & vbCrLf & _
                               "								insert into SJ_MMSPOQTY(ItemCode,QTY) " & vbCrLf & _
                               "								select @COM,@FQty 				 " & vbCrLf & _
                               "							 end " & vbCrLf & _
                               "				 	     select @FQty = Qty  from SJ_MMSPOQTY where ItemCode = @COM	 " & vbCrLf & _
                               "						 IF  @FQty -  @Qty >= 0  and @ChkWs <> 'Y'       " & vbCrLf & _
                               "							--当需求数量大于等于自由数量时，扣减需求数量并删除自由数量    " & vbCrLf & _
                               "							begin      " & vbCrLf & _
                               "								update @WL_child set QTY = 0, RQTY = @Qty where isnull(LOT,'') = '' and  COMP = @COM  " & vbCrLf & _
                               "								update SJ_MMSPOQTY set Qty = Qty - @Qty where  ItemCode = @COM " & vbCrLf & _
                               "							end         " & vbCrLf & _
                               "						 else if  @FQty -  @Qty < 0  and @ChkWs <> 'Y'   " & vbCrLf & _
                               "							--当需求数量小于自由数量时，扣减需求数量并删除自由数量    " & vbCrLf & _
                               "							begin    " & vbCrLf & _
                               "								if @FQty >= 0  " & vbCrLf & _
                               "									begin " & vbCrLf & _
                               "										update @WL_child set QTY = @Qty - @FQty, RQTY = @FQty where isnull(LOT,'') = '' and  COMP = @COM " & vbCrLf & _
                               "										update SJ_MMSPOQTY set Qty = Qty - @FQty where  ItemCode = @COM " & vbCrLf & _
                               "									end " & vbCrLf & _
                               "								else if @FQty < 0  " & vbCrLf & _
                               "									begin  " & vbCrLf & _
                               "										if @Qty = 0    " & vbCrLf & _
                               "											begin   " & vbCrLf & _
                               "												if abs(@FQty) >= @ReRQty    " & vbCrLf & _
                               "													begin " & vbCrLf & _
                               "														update @WL_child set QTY = @ReRQty , RQTY = 0 where isnull(LOT,'') = '' and  COMP = @COM  " & vbCrLf & _
                               "													end  " & vbCrLf & _
                               "												else " & vbCrLf & _
                               "													begin " & vbCrLf & _
                               "														update @WL_child set QTY =  abs(@FQty), RQTY = 0 where isnull(LOT,'') = '' and  COMP = @COM   " & vbCrLf & _
                               "													end " & vbCrLf & _
                               "											end   " & vbCrLf & _
                               "										else if @Qty > 0    " & vbCrLf & _
                               "											begin   " & vbCrLf & _
                               "												update @WL_child set QTY = @Qty , RQTY = 0 where isnull(LOT,'') = '' and  COMP = @COM   " & vbCrLf & _
                               "											end   " & vbCrLf & _
                               "									end    " & vbCrLf & _
                               "							end      " & vbCrLf
                    ' A negative stored balance is never changed. The row keeps QTY with RQTY 0,
                    ' or, when QTY is already 0, takes the smaller of ReRQty and the shortfall.
                    ' Every child row then gets LOT "N" so that later parents in the same round
                    ' skip it. GET_1 writes one @WL_result row for each parent that has a BOM, at
                    ' that row's level plus one. PAR holds the parent item (blank for the top
                    ' line) and COMP holds the item, so a single top item lands at level 1, its
                    ' components at 2, and so on.
                    sStr = sStr & "						end		     " & vbCrLf & _
                               "					 FETCH next from GET_T INTO @COM,@QTY,@ReRQTY,@PO,@Model      " & vbCrLf & _
                               "				end       " & vbCrLf & _
                               "				CLOSE GET_T         " & vbCrLf & _
                               "				DEALLOCATE GET_T 	   " & vbCrLf & _
                               " 				UPDATE @WL_child SET LOT = 'N'    " & vbCrLf & _
                               " 			-- 分解表数据，匹配自由产品数据      " & vbCrLf & _
                               "  			     FETCH next from GET_0 INTO @PAR,@COM,@QTY,@PFDate,@Leadtime,@PO ,@DocDate ,@Model,@RQty,@ReRQty,@BOMType ,@BOMLevel    " & vbCrLf & _
                               "  			end       " & vbCrLf & _
                               "  			CLOSE GET_0         " & vbCrLf & _
                               "  			DEALLOCATE GET_0 	   " & vbCrLf & _
                               "  			--select * from @WL_child     " & vbCrLf & _
                               "  			DECLARE GET_1 CURSOR          " & vbCrLf & _
                               "  			FOR SELECT PAR,COMP,QTY,DocDate,Leadtime,PO ,DocDate1,Model,RQty,ReRQTY ,BOMLevel   " & vbCrLf & _
                               "  			FROM @WL_parent where PAR in  (select distinct U_PRDCODE from [@SJ_MMSBOMC])    " & vbCrLf & _
                               "  			OPEN GET_1           " & vbCrLf & _
                               "  			FETCH GET_1 INTO @PAR,@COM,@QTY,@PFDate,@Leadtime,@PO  ,@DocDate  ,@Model,@RQty,@ReRQty,@BOMLevel     " & vbCrLf & _
                               "  			WHILE @@fetch_status=0          " & vbCrLf & _
                               "  			begin          " & vbCrLf & _
                               "  				    " & vbCrLf & _
                               "  				 select @BOMLevel =  @BOMLevel + 1    " & vbCrLf & _
                               "  			     SELECT @Count=COUNT(PAR) FROM @WL_child WHERE PAR=@PAR      " & vbCrLf & _
                               "					 if not exists(select U_FType from  [@SJ_MMSBOMC] where U_BOMCode = @BOM and U_PrdCode = @PAR and U_FType = 'X')   " & vbCrLf & _
                               "						begin     " & vbCrLf & _
                               "  							 insert into @WL_result(BOMLevel,PAR,COMP,QTY,RQTY,ReRQTY,DocDate,Leadtime,PO ,DocDate1,MODEL,ROLine   )    " & vbCrLf & _
                               "  							 VALUES(@BOMLevel,@COM,@PAR,@QTY,@RQTY,@ReRQty,@PFDate,@Leadtime,@PO ,@DocDate,@MODEL,@ROLine  )  	   " & vbCrLf & _
                               "						end     " & vbCrLf & _
                               "					 else     " & vbCrLf & _
                               "						begin     " & vbCrLf & _
                               "							insert into @WL_result(BOMLevel,PAR,COMP,QTY,RQTY,ReRQTY,DocDate,Leadtime,PO ,DocDate1,MODEL,ROLine   )    " & vbCrLf & _
                               "  							VALUES(@BOMLevel,@COM,@PAR,@QTY,@RQTY,@ReRQty,@PFDate,@Leadtime,@PO ,@DocDate,@MODEL,@ROLine  )       " & vbCrLf & _
                               "                           select @BOMDocEntry = isnull(t2.DocEntry,'')      " & vbCrLf & _
                               "  							   from [@SJ_MMSBOMC1] t1 left join  [@SJ_MMSBOMC]  t2 on t1.DocEntry = t2.DocEntry     " & vbCrLf & _
                               "  								where t1.U_Father = @PAR  and t2.U_BOMCode = @BOM      " & vbCrLf & _
                               "  							delete [SJ_MMSBOMC1] where Lot =@PreBOMType + CAST(@PO as nvarchar(10))+'*'+CAST(@ROLine as nvarchar(10))    " & vbCrLf & _
                               "  								and U_Father = @COM and DocEntry = @BOMDocEntry       " & vbCrLf & _
                               "  							update [SJ_MMSBOMC1] set U_BOMCode = 'U'  where Lot =@PreBOMType + CAST(@PO as nvarchar(10))+'*'+CAST(@ROLine as nvarchar(10))     " & vbCrLf & _
                               "  								and U_Father = @COM and U_ItemCode = @PAR and Lot =@PreBOMType + CAST(@PO as nvarchar(10))+'*'+CAST(@ROLine as nvarchar(10))   " & vbCrLf & _
                               "  							insert into [SJ_MMSBOMC1](Lot,DocEntry,U_Father,U_ItemCode,U_QTY ,U_LeadTime,U_LossRate,U_BItemCode,U_Warehouse ,u_IMethod)    " & vbCrLf & _
                               "  							select @PreBOMType + CAST(@PO as nvarchar(10))+'*'+CAST(@ROLine as nvarchar(10)),@BOMDocEntry,@COM,U_ItemCode,    " & vbCrLf & _
                               "  							t1.U_QTY*(select top 1 T1.U_QTY from [@SJ_MMSBOMC1] T1 LEFT JOIN [@SJ_MMSBOMC] T2 ON T1.DOCENTRY = T2.DOCENTRY WHERE T2.U_BOMCODE = @BOM AND T1.U_FATHER = @COM AND T1.U_ITEMCODE = @PAR)   " & vbCrLf & _
                               "                              ,DBO.SJ_F_Get_LeadTime (t1.U_ItemCode,t1.U_QTY*(select top 1 T1.U_QTY from [@SJ_MMSBOMC1] T1 LEFT JOIN [@SJ_MMSBOMC] T2 ON T1.DOCENTRY = T2.DOCENTRY WHERE T2.U_BOMCODE = @BOM AND T1.U_FATHER = @COM AND T1.U_ITEMCODE = @PAR)) ,t1.U_LossRate,t1.U_BItemCode,t1.U_Warehouse,t1.U_IMethod     " & vbCrLf & _
                               "  							from [@SJ_MMSBOMC1] t1 left join  [@SJ_MMSBOMC]  t2 on t1.DocEntry = t2.DocEntry     " & vbCrLf & _
                               "  								where t1.U_Father = @PAR  and t2.U_BOMCode = @BOM      " & vbCrLf & _
                               "						end     " & vbCrLf & _
                               "  					 set @PAR2 = @COM              " & vbCrLf & _
                               "  			     FETCH next from GET_1 INTO @PAR,@COM,@QTY,@PFDate,@Leadtime,@PO ,@DocDate ,@Model,@RQty,@ReRQty ,@BOMLevel    " & vbCrLf & _
                               "  			end       " & vbCrLf & _
                               "  			CLOSE GET_1          " & vbCrLf & _
                               "  			DEALLOCATE GET_1        " & vbCrLf & _
                               "  			DELETE @WL_parent          " & vbCrLf & _
                               "  			insert into @WL_parent(BOMLevel,PAR,COMP,QTY,RQTY,ReRQTY,DocDate,Leadtime,PO,DocDate1,MODEL,ROLine   )   " & vbCrLf & _
                               "  			select @BOMLevel,COMP,PAR,QTY,RQTY,ReRQTY,DocDate,Leadtime,PO  ,DocDate1,model,@ROLine     " & vbCrLf & _
                               "  			from   @WL_child	   " & vbCrLf & _
                               "  			delete @WL_child				         " & vbCrLf & _
                               "  			select @RecordCount = COUNT(PAR) from @WL_parent     " & vbCrLf & _
                               "  		end               " & vbCrLf & _
                               "		 insert into @WL_result1(BOMLevel,MPSNO, MPSLN, PAR,COMP,QTY,RQTY,ReRQTY,DocDate,Leadtime,PO,DocDate1,BOM,MODEL,ROLine   )    " & vbCrLf & _
                               "		  select BOMLevel, @SJ_MMSNO,@SJ_MMSLN,PAR,COMP,QTY,RQTY,ReRQTY,DocDate,Leadtime,PO,DocDate1,@BOM,model ,@ROLine     " & vbCrLf & _
                               "		  from @WL_result     " & vbCrLf & _
                               "		 DELETE @WL_result  	         " & vbCrLf & _
                               "	  end         " & vbCrLf & _
                               "	  FETCH next from GET_m INTO @SJ_MMSNO,@SJ_MMSLN,@ItemCode,@PO,@Qty,@PFDate,@Leadtime,@BOM,@DocDate,@Model ,@ROLine ,@SOType ,@MRPType,@MPSNO,@MPSLN     " & vbCrLf & _
                               "  end      " & vbCrLf & _
                               "  CLOSE GET_m         " & vbCrLf & _
                               "  DEALLOCATE GET_m       " & vbCrLf & _
                               " insert into SJ_MMSPOQTY2([PONO],[ItemCode], [WhsCode],[QTY], [OWORNO], [MPSDoc],[MPSLin] ) select [PONO],[ItemCode], [WhsCode],[QTY], [OWORNO], [MPSDoc],[MPSLin] from  @SJ_MMSPOQTY2     " & vbCrLf & _
                               "  delete SJ_MMSResult   insert into SJ_MMSResult   select * from @WL_result1    "
                    ' For a phantom parent (U_FType "X" under the same BOM code), GET_1 also
                    ' rewrites the line's lot copy in SJ_MMSBOMC1 under the father. The phantom's
                    ' own components go in there, scaled by the phantom's quantity in the father's
                    ' BOM; lot rows marked U_BOMCode "U" are left out when orders are built. Each
                    ' round moves @WL_child into @WL_parent with PAR and COMP swapped and ends
                    ' when no children remain. Results of all lines, tagged with plan DocEntry,
                    ' LineId and BOM, replace SJ_MMSResult. The whole batch runs in one call and
                    ' its output is not read.
                    PublicFun.RecordSet(sStr, Connection, "")
                    Dim mTure As Boolean

                    mTure = True
                    Dim iLoop As Integer

                    iLoop = 0

                    ' Rebuilds Plan_PrdOrder from the distinct result rows and gives each row an
                    ' outline number in OrderID; the table is created on first use and emptied
                    ' otherwise. Top rows (Father blank) are numbered across the table by Code:
                    ' "1.", "2.". Then, level by level from 1 up to one below the deepest level,
                    ' the children of each row within the same plan line get the parent's number
                    ' plus their own position by Code. Example: top A with children B and C gives
                    ' "1.", "1.1." and "1.2.", and a child of C gets "1.2.1.".
                    sStr = "if not exists (select * from sysobjects where id = object_id('Plan_PrdOrder')) " & ControlChars.NewLine & _
                           "create table [dbo].[Plan_PrdOrder]( " & ControlChars.NewLine & _
                           "	[DocEntry] [int] NULL, " & ControlChars.NewLine & _
                           "	[LineNum] [int] NULL, " & ControlChars.NewLine & _
                           "	[Father] [nvarchar](50) NULL, " & ControlChars.NewLine & _
                           "	[Code] [nvarchar](50) NULL, " & ControlChars.NewLine & _
                           "	[OrderID] [nvarchar](50) NULL, " & ControlChars.NewLine & _
                           "	[BomLevel] [int] NULL " & ControlChars.NewLine & _
                           ") ON [PRIMARY] " & ControlChars.NewLine & _
                           "else delete  Plan_PrdOrder" & vbCrLf & _
                           " Insert into Plan_PrdOrder (DocEntry,LineNum,Father,Code,BOMLevel) select distinct MPSNO,MPSLN,PAR,COMP,BOMLevel  from SJ_MMSResult" & vbCrLf & _
                           "update  Plan_PrdOrder set OrderID = cast( Row_OrderID as nvarchar(10)) + '.'  " & vbCrLf & _
                           "from Plan_PrdOrder t1 Right join   " & vbCrLf & _
                           "	(select row_number() OVER (order by  Code) Row_OrderID,DocEntry,LineNum,Father,Code from Plan_PrdOrder where Father = '') t2  " & vbCrLf & _
                           "on t1.DocEntry = t2.DocEntry and t1.LineNum = t2.LineNum and t1.Father = t2.Father and t1.Code  =t2.Code    " & vbCrLf & _
                           "	declare @DocEntry as int  " & vbCrLf & _
                           "	declare @LineNum as int  " & vbCrLf & _
                           "	declare @Father as nvarchar(30)  " & vbCrLf & _
                           "	declare @Code as nvarchar(30)  " & vbCrLf & _
                           "	declare @OrderID as nvarchar(30)  " & vbCrLf & _
                           "	declare @BOMLevel as int  " & vbCrLf & _
                           "	declare @iLoop as int  " & vbCrLf & _
                           "   declare @MaxiLoop as int" & vbCrLf & _
                           "	set @iLoop = 1  " & vbCrLf & _
                           "	select @MaxiLoop = max(BOMLevel) from  Plan_PrdOrder" & vbCrLf & _
                           "	while @iLoop < @MaxiLoop  " & vbCrLf & _
                           "		begin  " & vbCrLf & _
                           "			declare cursor1 cursor for        " & vbCrLf & _
                           "					select DocEntry,LineNum,Father,Code,BOMLevel,OrderID from Plan_PrdOrder where BOMLevel = @iLoop order by DocEntry,LineNum ,BOMLevel  " & vbCrLf & _
                           "			open cursor1                         " & vbCrLf & _
                           "			fetch next from cursor1 into @DocEntry,@LineNum,@Father,@Code,@BOMLevel,@OrderID  " & vbCrLf & _
                           "			while @@fetch_status=0             " & vbCrLf & _
                           "				begin  " & vbCrLf & _
                           "						update  Plan_PrdOrder set OrderID =@OrderID + cast( Row_OrderID as nvarchar(10)) + '.'  " & vbCrLf & _
                           "  " & vbCrLf & _
                           "						from Plan_PrdOrder t1 Right join   " & vbCrLf & _
                           "							(select row_number() OVER (order by  Code) Row_OrderID,DocEntry,LineNum,Father,Code from Plan_PrdOrder where Father = @Code  and DocEntry = @DocEntry and LineNum = @LineNum) t2  " & vbCrLf & _
                           "						on t1.DocEntry = t2.DocEntry and t1.LineNum = t2.LineNum and t1.Father = t2.Father and t1.Code  =t2.Code   " & vbCrLf & _
                           "  " & vbCrLf & _
                           "					fetch next from cursor1 into @DocEntry,@LineNum,@Father,@Code,@BOMLevel,@OrderID " & vbCrLf & _
                           "				end  " & vbCrLf & _
                           "			close cursor1           " & vbCrLf & _
                           "			deallocate cursor1 " & vbCrLf & _
                           "			set @iLoop = @iLoop + 1 " & vbCrLf & _
                           "		end " & vbCrLf & _
                           "	 " & vbCrLf

                    ' The numbering batch is run through Get_DataRow only for its side effects;
                    ' the returned rows are discarded.
                    PublicFun.Get_DataRow(sStr, Connection, "")
                    ' Columns are read by position below, so their order has to stay: 0 item, 1
                    ' name, 2 QTY, 3 finish date (yyyymmdd, style 112), 4 PO, 5 start date (finish
                    ' less lead time), 6 BOM, 7 MODEL, 8/9 plan line, 10 lead time, 11 RQty, 12
                    ' PAR, 13 ROLine, 14 line U_PO, 15/16 customer, 17 U_FType, 18 U_ReType, 19
                    ' U_MNO, 20 U_DocType. A row whose item already has orders for the same PO and
                    ' ROLine is kept only for planned or released orders, once per such order.
                    ' Rows are sorted by the Plan_PrdOrder outline number.
                    sStr = "select COMP ItemCode,t2.ItemName ,QTY,CONVERT(varchar(12),DocDate,112) DocDate,PO,   " & vbCrLf & _
                                    " CONVERT(varchar(12),DATEADD(day,-isnull(t1.Leadtime,0),DocDate),112),BOM," & _
                           "	t1.MODEL  ,t1.MPSNO, " & vbCrLf & _
                           "t1.MPSLN ,t1.Leadtime, isnull(RQty,0),T1.PAR,t1.ROLine,t3.U_PO,t3.U_CardCode,t3.U_CardName,t4.U_FType,t4.U_ReType," & vbCrLf & _
                           " t3.U_MNO,t3.U_DocType, '' DocEntry ,T4.U_RTCode RTCode,t3.U_ItemCode FItem,t1.BOMLevel,t1.ReRQTY,t2.U_ItemGG 规格型号 " & vbCrLf & _
                           " FROM SJ_MMSResult t1 left join OITM t2 on t1.COMP = t2.ItemCode 		" & vbCrLf & _
                           "left join [@SJ_MMS100L] t3 on t1.MPSNO = t3.DocEntry and t1.MPSLN = t3.LineId left join [@SJ_MMSBOMC] t4 " & vbCrLf & _
                           "on t1.COMP = t4.U_PrdCode and t1.BOM = t4.U_BOMCode left join OWOR t5 ON t1.COMP = t5.ItemCode and t1.PO = t5.U_NumAtCard " & vbCrLf & _
                           "and t1.ROLine = t5.U_ORLN left join Plan_PrdOrder t6 on t1.MPSNO = t6.DocEntry and t1.MPSLN = t6.LineNum and t1.COMP = t6.Code and t1.PAR = t6.Father and t1.BomLevel = t6.BomLevel " & vbCrLf & _
                            "where isnull(t5.Status,'') in ('R','P','')  " & _
                            " order by t6.OrderID  for browse"
                    ' Drops every row of @SJ_MMS100T so that the new result replaces the previous
                    ' calculation instead of adding to it.
                    mDBDa100H.Clear()
                    Dim Oitems() As DataRow
                    Oitems = PublicFun.Get_DataRow(sStr, Connection, "")

                    Dim iRow As Integer
                    ' An empty result does not mean failure: the batch found every need covered by
                    ' free stock, and the message tells the user to settle the document instead.
                    If Oitems.Length > 0 Then
                        iRow = 0
                        ' Each result row becomes one @SJ_MMS100T record inserted at position
                        ' iRow, which counts up from 0 in step with j.
                        For j = 0 To Oitems.Length - 1
                            mDBDa100H.InsertRecord(iRow)
                            ' Every computed row starts selected. The Create branches act only on
                            ' rows whose U_Select is still "Y".
                            mDBDa100H.SetValue("U_Select", iRow, "Y")
                            ' DBNull values become empty strings because SetValue takes text.
                            ' ReRQTY, BOMLevel and the later named columns are read by alias, the
                            ' rest by position.
                            mDBDa100H.SetValue("U_ReRQty", iRow, IIf(IsDBNull(Oitems(j)("ReRQTY")) = True, "", IIf(IsDBNull(Oitems(j)("ReRQTY")) = True, "", Oitems(j)("ReRQTY"))))
                            mDBDa100H.SetValue("U_BOMLevel", iRow, IIf(IsDBNull(Oitems(j)("BOMLevel")) = True, "", IIf(IsDBNull(Oitems(j)("BOMLevel")) = True, "", Oitems(j)("BOMLevel"))))
                            mDBDa100H.SetValue("U_ItemCode", iRow, IIf(IsDBNull(Oitems(j)(0)) = True, "", IIf(IsDBNull(Oitems(j)(0)) = True, "", Oitems(j)(0))))
                            mDBDa100H.SetValue("U_ItemName", iRow, IIf(IsDBNull(Oitems(j)(1)) = True, "", IIf(IsDBNull(Oitems(j)(1)) = True, "", Oitems(j)(1))))
                            ' U_NQTY and U_QTY both start with the computed demand QTY. The Create
                            ' branches read U_QTY when they size orders and components.
                            mDBDa100H.SetValue("U_NQTY", iRow, IIf(IsDBNull(Oitems(j)(2)) = True, "", IIf(IsDBNull(Oitems(j)(2)) = True, "", Oitems(j)(2))))
                            mDBDa100H.SetValue("U_QTY", iRow, IIf(IsDBNull(Oitems(j)(2)) = True, "", IIf(IsDBNull(Oitems(j)(2)) = True, "", Oitems(j)(2))))
                            mDBDa100H.SetValue("U_FinDate", iRow, IIf(IsDBNull(Oitems(j)(3)) = True, "", IIf(IsDBNull(Oitems(j)(3)) = True, "", Oitems(j)(3))))
                            mDBDa100H.SetValue("U_PO", iRow, IIf(IsDBNull(Oitems(j)(4)) = True, "", IIf(IsDBNull(Oitems(j)(4)) = True, "", Oitems(j)(4))))
                            mDBDa100H.SetValue("U_DcoDate", iRow, IIf(IsDBNull(Oitems(j)(5)) = True, "", IIf(IsDBNull(Oitems(j)(5)) = True, "", Oitems(j)(5))))
                            mDBDa100H.SetValue("U_BOM", iRow, IIf(IsDBNull(Oitems(j)(6)) = True, "", IIf(IsDBNull(Oitems(j)(6)) = True, "", Oitems(j)(6))))
                            mDBDa100H.SetValue("U_DTL010", iRow, IIf(IsDBNull(Oitems(j)(7)) = True, "", IIf(IsDBNull(Oitems(j)(7)) = True, "", Oitems(j)(7))))
                            mDBDa100H.SetValue("U_MPSNO", iRow, IIf(IsDBNull(Oitems(j)(8)) = True, "", IIf(IsDBNull(Oitems(j)(8)) = True, "", Oitems(j)(8))))
                            mDBDa100H.SetValue("U_MPSLN", iRow, IIf(IsDBNull(Oitems(j)(9)) = True, "", IIf(IsDBNull(Oitems(j)(9)) = True, "", Oitems(j)(9))))
                            mDBDa100H.SetValue("U_LeadTime", iRow, IIf(IsDBNull(Oitems(j)(10)) = True, "", IIf(IsDBNull(Oitems(j)(10)) = True, "", Oitems(j)(10))))
                            mDBDa100H.SetValue("U_RQty", iRow, IIf(IsDBNull(Oitems(j)(11)) = True, "", IIf(IsDBNull(Oitems(j)(11)) = True, "", Oitems(j)(11))))
                            ' U_FItemCode gets PAR, the parent item, which is blank only for a
                            ' top-level row. The standard Create branch relies on this to pick top
                            ' rows.
                            mDBDa100H.SetValue("U_FItemCode", iRow, IIf(IsDBNull(Oitems(j)(12)) = True, "", IIf(IsDBNull(Oitems(j)(12)) = True, "", Oitems(j)(12))))
                            mDBDa100H.SetValue("U_ORLN", iRow, IIf(IsDBNull(Oitems(j)(13)) = True, "", IIf(IsDBNull(Oitems(j)(13)) = True, "", Oitems(j)(13))))
                            ' ROLine (column 13) fills U_ORLN and the line's own U_PO (column 14)
                            ' fills U_ORNO, while the result's PO (column 4) went into U_PO above.
                            mDBDa100H.SetValue("U_ORNO", iRow, IIf(IsDBNull(Oitems(j)(14)) = True, "", IIf(IsDBNull(Oitems(j)(14)) = True, "", Oitems(j)(14))))
                            mDBDa100H.SetValue("U_CardCode", iRow, IIf(IsDBNull(Oitems(j)(15)) = True, "", IIf(IsDBNull(Oitems(j)(15)) = True, "", Oitems(j)(15))))
                            mDBDa100H.SetValue("U_CardName", iRow, IIf(IsDBNull(Oitems(j)(16)) = True, "", IIf(IsDBNull(Oitems(j)(16)) = True, "", Oitems(j)(16))))
                            mDBDa100H.SetValue("U_BOMType", iRow, IIf(IsDBNull(Oitems(j)(17)) = True, "", IIf(IsDBNull(Oitems(j)(17)) = True, "", Oitems(j)(17))))
                            mDBDa100H.SetValue("U_ReType", iRow, IIf(IsDBNull(Oitems(j)(18)) = True, "", IIf(IsDBNull(Oitems(j)(18)) = True, "", Oitems(j)(18))))
                            mDBDa100H.SetValue("U_MNO", iRow, IIf(IsDBNull(Oitems(j)(19)) = True, "", IIf(IsDBNull(Oitems(j)(19)) = True, "", Oitems(j)(19))))
                            mDBDa100H.SetValue("U_DocType", iRow, IIf(IsDBNull(Oitems(j)(20)) = True, "", IIf(IsDBNull(Oitems(j)(20)) = True, "", Oitems(j)(20))))
                            mDBDa100H.SetValue("U_OWORNO", iRow, IIf(IsDBNull(Oitems(j)(20)) = True, "", IIf(IsDBNull(Oitems(j)("DocEntry")) = True, "", Oitems(j)("DocEntry"))))
                            mDBDa100H.SetValue("U_RTCode", iRow, IIf(IsDBNull(Oitems(j)("RTCode")) = True, "", IIf(IsDBNull(Oitems(j)("RTCode")) = True, "", Oitems(j)("RTCode"))))
                            mDBDa100H.SetValue("U_FItem", iRow, IIf(IsDBNull(Oitems(j)("FItem")) = True, "", IIf(IsDBNull(Oitems(j)("FItem")) = True, "", Oitems(j)("FItem"))))
                            mDBDa100H.SetValue("U_ItemGG", iRow, IIf(IsDBNull(Oitems(j)("规格型号")) = True, "", IIf(IsDBNull(Oitems(j)("规格型号")) = True, "", Oitems(j)("规格型号"))))
                            Dim iLevel As Integer
                            iLevel = IIf(IsDBNull(Oitems(j)("BOMLevel")) = True, "", IIf(IsDBNull(Oitems(j)("BOMLevel")) = True, "", Oitems(j)("BOMLevel")))
                            Dim sTree As String
                            Dim c As Integer

                            ' Builds an indented label from BOMLevel: a dot, three spaces for each
                            ' level above 1, then "|_" for levels above 1, then the item name.
                            ' Example: level 1 gives "." + name; level 3 gives "." + six spaces +
                            ' "|_" + name. The label is copied to U_TREELINE when orders are
                            ' created.
                            sTree = "."
                            For c = 2 To iLevel
                                sTree = sTree & "   "
                            Next
                            If iLevel > 1 Then
                                sTree = sTree & "|_"
                            End If

                            ' Column 1 is the item name from OITM, so the label shows names, not
                            ' codes.
                            mDBDa100H.SetValue("U_Tree", iRow, sTree & Oitems(j)(1))

                            iLoop = iLoop + 1
                            iRow = iRow + 1
                        Next
                        ' iLoop is reset after the fill, so the cancel rows below are inserted
                        ' from position 0 and the computed rows move down behind them.
                        iLoop = 0
                    ElseIf Oitems.Length = 0 Then
                        ' Shown through the shared helper with confirm and cancel captions; the
                        ' result is not read, so either answer just returns to the form.
                        PublicFun.Set_MsgBox(SboApplication, SBOLanguage, "自由库存已存在足够的需求，当前需求计算未生成任何数据，如果已确认数据准确性，通过结算按钮结算此单据!", "", "确定", "取消", "", "")
                    End If
                    ' In standard mode, finds production orders tied to a PO and ROLine of this
                    ' result through U_NumAtCard and U_ORLN. It keeps those that are planned or
                    ' released but matched by no result row, so they can be listed for
                    ' cancellation. Orders with an issued status are never picked.
                    If MMS_INIT.EnableCustomMod = False Then
                        sStr = "select t1.DocEntry  " & vbCrLf & _
                              "from OWOR t1 right join (select distinct PO, ROLine from SJ_MMSResult) T2  " & vbCrLf & _
                              "	on t1.U_NumAtCard  = t2.PO and t1.U_ORLN  = t2.ROLine   " & vbCrLf & _
                              "where t1.DocEntry not in (SELECT distinct t5.DocEntry  FROM SJ_MMSResult t1  " & vbCrLf & _
                              "left join [@SJ_MMS100L] t3 on t1.MPSNO = t3.DocEntry and t1.MPSLN = t3.LineId left join [@SJ_MMSBOMC] t4   " & vbCrLf & _
                              "on t1.COMP = t4.U_PrdCode and t1.BOM = t4.U_BOMCode left join OWOR t5 ON t1.COMP = t5.ItemCode and t1.PO = t5.U_NumAtCard   " & vbCrLf & _
                              "and t1.ROLine = t5.U_ORLN  where t5.DocEntry is not null) and  t1.Status in ('P','R') "
                        Oitems = PublicFun.Get_DataRow(sStr, Connection, "")
                    Else
                        ' In custom mode no cancel candidates are looked up; an empty array makes
                        ' both loops below do nothing.
                        Oitems = New DataRow() {}
                    End If

                    ' Each candidate becomes a row with U_DocType "C" and the order's DocEntry in
                    ' U_OWORNO. The Create branches cancel rows marked this way.
                    If Oitems.Length > 0 Then
                        Dim j2 As Integer
                        For j2 = 0 To Oitems.Length - 1
                            Dim iRowm As Integer

                            iRowm = iLoop + j2
                            mDBDa100H.InsertRecord(iRowm)

                            mDBDa100H.SetValue("U_DocType", iRowm, "C")
                            mDBDa100H.SetValue("U_OWORNO", iRowm, IIf(IsDBNull(Oitems(j2)("DocEntry")) = True, "", IIf(IsDBNull(Oitems(j2)("DocEntry")) = True, "", Oitems(j2)("DocEntry"))))

                        Next
                    End If
                    ' QTY gets an automatic column total before the grid is reloaded with the
                    ' computed and cancel rows.
                    mMat2.Columns.Item("QTY").ColumnSetting.SumType = BoColumnSumType.bst_Auto
                    mMat2.LoadFromDataSource()

                    ' The same cancel rows go into @SJ_MMS100K behind Mat4, at the same positions
                    ' as in Mat2.
                    If Oitems.Length > 0 Then

                        Dim j2 As Integer
                        For j2 = 0 To Oitems.Length - 1
                            Dim iRowm As Integer

                            iRowm = iLoop + j2
                            mDBDa100K.InsertRecord(iRowm)
                            mDBDa100K.SetValue("U_DocType", iRowm, "C")
                            mDBDa100K.SetValue("U_OWORNO", iRowm, IIf(IsDBNull(Oitems(j2)("DocEntry")) = True, "", IIf(IsDBNull(Oitems(j2)("DocEntry")) = True, "", Oitems(j2)("DocEntry"))))
                        Next
                    End If
                    mMat4.Columns.Item("QTY").ColumnSetting.SumType = BoColumnSumType.bst_Auto
                    mMat4.LoadFromDataSource()

                    ' A document in OK mode is switched to Update mode, so the next click on
                    ' button "1" saves the new rows. Add mode is left as it is.
                    If mForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                        mForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                    End If
                    ' The form is unfrozen only on this path; the two earlier exits in this branch
                    ' happen before the freeze.
                    SboApplication.SetStatusBarMessage("计算需求完毕!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                    mForm.Freeze(False)
                End If
            ElseIf pVal.ItemUID = "App" And MMS_INIT.EnableCustomMod = True Then
                Dim mMat3 As SAPbouiCOM.Matrix
                Dim mDBDa100H2 As SAPbouiCOM.DBDataSource
                Dim RSMatSql As String
                RSMatSql = ""
                ' Only a saved, unchanged document (OK mode) may be released, so the lines on
                ' screen match what is stored.
                If mForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                    SboApplication.SetStatusBarMessage("请在确定模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                    BubbleEvent = False
                    Exit Sub
                End If
                Try
                    mForm.Freeze(True)
                    mMat3 = mForm.Items.Item("Mat2").Specific
                    ' A single row with a blank ItemCode counts as an empty grid. The form is
                    ' unfrozen here and again by Finally, since Exit Sub inside Try still runs
                    ' Finally.
                    If mMat3.RowCount = 1 And mMat3.Columns.Item("ItemCode").Cells.Item(1).Specific.string = "" Then
                        SboApplication.MessageBox("请先创建生产订单再执行此操作！", 1, "确定", "", "")
                        mForm.Freeze(False)
                        BubbleEvent = False
                        Exit Sub
                    End If
                    SboApplication.SetStatusBarMessage("开始批量批准!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                    mDBDa100H2 = mForm.DataSources.DBDataSources.Item("@SJ_MMS100H")
                    ' Release needs status "Y"; other statuses only get a status-bar message, and
                    ' RSMatSql stays empty.
                    If Trim(mDBDa100H2.GetValue("U_Status", 0)) = "Y" Then
                        mDBDa100H2 = mForm.DataSources.DBDataSources.Item("@SJ_MMS100T")
                        mMat3.FlushToDataSource()

                        Dim sString As String
                        sString = "("
                        Dim c As Integer
                        For c = 0 To mDBDa100H2.Size - 1
                            ' Rows with a blank U_OWORNO are skipped. The custom order is matched
                            ' on DocNum here, while the TStatus branch matches on DocEntry.
                            If Trim(mDBDa100H2.GetValue("U_OWORNO", c)) <> "" Then
                                RSMatSql = RSMatSql & " update [@SJ_MMSOWOR] set U_Status = 'R'  where DocNum = '" & SqlText(Trim(mDBDa100H2.GetValue("U_OWORNO", c))) & "' "
                            End If
                        Next

                    Else
                        SboApplication.SetStatusBarMessage("请在已结算状态下执行此操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                    End If
                    ' All collected updates run in one call, and the completion message appears
                    ' only if at least one row had an order number.
                    If RSMatSql <> "" Then
                        PublicFun.RecordSet(RSMatSql, Connection, "")
                        SboApplication.SetStatusBarMessage("批量批准结束!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                    End If
                Catch er As Exception
                    ' Any exception is shown in full on the status bar, and Finally unfreezes the
                    ' form.
                    PublicFun.Set_StatusBarMessage(SboApplication, SBOLanguage, er.ToString, "", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                Finally
                    mForm.Freeze(False)
                End Try

            ElseIf pVal.ItemUID = "App" And MMS_INIT.EnableCustomMod = False Then
                If mForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                    SboApplication.SetStatusBarMessage("请在确定模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                    BubbleEvent = False
                    Exit Sub
                End If
                Try
                    mForm.Freeze(True)
                    Dim mMat3 As SAPbouiCOM.Matrix
                    Dim mDBDa100H2 As SAPbouiCOM.DBDataSource
                    mMat3 = mForm.Items.Item("Mat2").Specific
                    If mMat3.RowCount = 1 And mMat3.Columns.Item("ItemCode").Cells.Item(1).Specific.string = "" Then
                        SboApplication.MessageBox("请先创建生产订单再执行此操作！", 1, "确定", "", "")
                        mForm.Freeze(False)
                        BubbleEvent = False
                        Exit Sub
                    End If
                    SboApplication.SetStatusBarMessage("开始批量批准!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                    mDBDa100H2 = mForm.DataSources.DBDataSources.Item("@SJ_MMS100H")
                    If Trim(mDBDa100H2.GetValue("U_Status", 0)) = "Y" Then
                        ' The shared helper connects SboCompany for the DI calls. Every exit below
                        ' disconnects it and sets it to Nothing, so it is connected only while
                        ' this loop runs.
                        PublicFun.SetCompany(True, SboApplication, SboCompany)
                        mDBDa100H2 = mForm.DataSources.DBDataSources.Item("@SJ_MMS100T")
                        mMat3.FlushToDataSource()
                        Dim mProductionOrders As SAPbobsCOM.ProductionOrders
                        Dim sString As String
                        sString = "("
                        Dim c As Integer
                        ' There is no transaction here, so orders released before a failure stay
                        ' released.
                        For c = 0 To mDBDa100H2.Size - 1
                            If Trim(mDBDa100H2.GetValue("U_OWORNO", c)) <> "" Then
                                ' Progress is shown as position over total; both numbers count all
                                ' rows, including rows without an order.
                                SboApplication.SetStatusBarMessage("开始批准 " & c + 1 & "/" & mDBDa100H2.Size, SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                ' A fresh ProductionOrders object is fetched for each row, so no
                                ' values carry over from the previous order.
                                mProductionOrders = SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oProductionOrders)
                                ' U_OWORNO holds an OWOR document number. The helper turns it into
                                ' the DocEntry that GetByKey expects.
                                mProductionOrders.GetByKey(PublicFun.Get_DocEntryByDocNum("OWOR", Trim(mDBDa100H2.GetValue("U_OWORNO", c)), Connection))
                                mProductionOrders.ProductionOrderStatus = SAPbobsCOM.BoProductionOrderStatusEnum.boposReleased
                                ' On the first failed update, the DI error text is shown with the
                                ' row position, the company is disconnected and the method leaves;
                                ' Finally still unfreezes the form.
                                If mProductionOrders.Update() <> 0 Then
                                    Dim iErr As Integer
                                    Dim msg As String
                                    msg = ""
                                    SboCompany.GetLastError(iErr, msg)
                                    SboApplication.MessageBox("第 " & c + 1 & "/" & mDBDa100H2.Size & " 单据批准出错：" & msg, 1, "确定", "", "")
                                    If SboCompany.Connected = True Then SboCompany.Disconnect()
                                    SboCompany = Nothing
                                    System.GC.Collect()
                                    Exit Sub
                                End If
                            End If
                            ' On every 20th row (20, 40 and so on, row 0 excluded), pending timer
                            ' messages are removed from the UI message queue.
                            If c Mod 20 = 0 AndAlso 0 <> c Then
                                SboApplication.RemoveWindowsMessage(BoWindowsMessageType.bo_WM_TIMER, True)
                            End If
                        Next
                        SboApplication.SetStatusBarMessage("批量批准完毕", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        ' After the loop the DI connection is closed, and both matrices are locked
                        ' so the released plan cannot be edited.
                        If SboCompany.Connected = True Then SboCompany.Disconnect()
                        SboCompany = Nothing
                        System.GC.Collect()
                        SboApplication.SetStatusBarMessage("批量批准结束!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        mForm.Items.Item("Mat1").Enabled = False
                        mForm.Items.Item("Mat2").Enabled = False


                    Else
                        SboApplication.SetStatusBarMessage("请在已结算状态下执行此操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                    End If
                Catch ex As Exception
                    PublicFun.Set_StatusBarMessage(SboApplication, SBOLanguage, ex.ToString, "", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                Finally
                    mForm.Freeze(False)
                End Try

            ElseIf pVal.ItemUID = "Create" And MMS_INIT.EnableCustomMod = False Then
                Try
                    ' Creation reads saved data, so only OK mode is accepted.
                    If mForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                        SboApplication.SetStatusBarMessage("请在确定模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        BubbleEvent = False
                        Exit Sub
                    End If
                    Dim mMat3 As SAPbouiCOM.Matrix
                    Dim mDBDa100H2 As SAPbouiCOM.DBDataSource
                    mDBDa100H2 = mForm.DataSources.DBDataSources.Item("@SJ_MMS100H")
                    ' Settled or cancelled documents already had their orders handled, so both are
                    ' refused.
                    If Trim(mDBDa100H2.GetValue("U_Status", 0)) = "Y" Or Trim(mDBDa100H2.GetValue("U_Status", 0)) = "C" Then
                        SboApplication.MessageBox("单据已结算或已取消!", 1, "Ok", "", "")
                        BubbleEvent = False
                        Exit Sub
                    End If

                    mMat3 = mForm.Items.Item("Mat2").Specific
                    ' An empty grid, or one with a single blank row, means no calculation has been
                    ' loaded yet.
                    If mMat3.RowCount = 0 OrElse mMat3.RowCount = 1 And mMat3.Columns.Item("ItemCode").Cells.Item(1).Specific.string = "" Then
                        SboApplication.MessageBox("无计划数据，请先计算需求再执行此操作！", 1, "确定", "", "")
                        BubbleEvent = False
                        Exit Sub
                    End If
                    Dim sQuery3 As String
                    ' Drift check. SJ_MMSPOQTY rows with Lot "N" are compared with the per-item
                    ' totals in SJ_MMSPOQTY2, and any difference aborts the creation. An item with
                    ' no SJ_MMSPOQTY2 total compares against NULL and is not reported.
                    sQuery = "select  t1.ItemCode  from [SJ_MMSPOQTY] t1 left join  " & vbCrLf & _
                                "(select ItemCode, sum(qty) qty from [SJ_MMSPOQTY2] group by ItemCode ) t2 on t1.ItemCode = t2.ItemCode  " & vbCrLf & _
                                " where ISNULL(Lot,'') = 'N' and t1.QTY <> t2.QTY   "

                    RecordSet = PublicFun.RecordSet(sQuery, Connection, "")
                    If RecordSet.Length > 0 Then
                        SboApplication.MessageBox("创建订单失败，计算需求时的物料库存与创建订单时出现异动，请重新计算需求！", 1, "确定", "", "")
                        Exit Sub
                    End If

                    ' Rows are flushed from Mat2 first so that the loop sees the user's edits to
                    ' U_Select and U_QTY.
                    mDBDa100H2 = mForm.DataSources.DBDataSources.Item("@SJ_MMS100T")
                    mMat3.FlushToDataSource()
                    Dim intRow, intTotalDI As Integer
                    Dim bMatch As Boolean
                    Dim sLType As String
                    Dim FJType As String
                    Dim sString As String
                    Dim m_RecordSetIO As SAPbobsCOM.Recordset
                    Dim mProductionOrders As SAPbobsCOM.ProductionOrders
                    Dim m_Str As String
                    intRow = 0
                    ' intTotalDI is only used for progress text. The loop bound re-reads Size on
                    ' every pass.
                    intTotalDI = mDBDa100H2.Size
                    Dim intcounter As Integer = 1

                    bMatch = False
                    FJType = ""
                    sQuery3 = ""
                    sString = ""
                    sLType = ""
                    ' Connects the DI company, then opens a transaction. Every DI add, update and
                    ' cancel below is undone together if the Catch at the end runs.
                    PublicFun.SetCompany(True, SboApplication, SboCompany)
                    SboCompany.StartTransaction()
                    bMatch = True
                    Do While intRow <= mDBDa100H2.Size - 1
                        ' A row is processed only if it is selected, is not a cancel row, is not a
                        ' phantom (U_BOMType "X") and has no parent item. In this branch only
                        ' top-level rows become orders; their components are handled through the
                        ' order lines.
                        If Trim(mDBDa100H2.GetValue("U_Select", intRow)) = "Y" And Trim(mDBDa100H2.GetValue("U_DocType", intRow)) <> "C" And Trim(mDBDa100H2.GetValue("U_BOMType", intRow)) <> "X" And Trim(mDBDa100H2.GetValue("U_FItemCode", intRow)) = "" Then
                            ' A blank item code or a quantity of zero or less is skipped without a
                            ' message.
                            If Trim(mDBDa100H2.GetValue("U_ItemCode", intRow)) <> "" And mDBDa100H2.GetValue("U_QTY", intRow) > 0 Then
                                PublicFun.Set_StatusBarMessage(SboApplication, SBOLanguage, "正在创建第 " & intRow + 1 & "/" & intTotalDI & " 数据", "", SAPbouiCOM.BoMessageTime.bmt_Medium, False)
                                mProductionOrders = SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oProductionOrders)
                                m_RecordSetIO = SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                                ' A row that already names an order reuses that order instead of
                                ' creating a new one.
                                If Trim(mDBDa100H2.GetValue("U_OWORNO", intRow)) <> "" Then
                                    ' If any line of the existing order has an issued quantity,
                                    ' the row is skipped and the order keeps its lines and
                                    ' quantities.
                                    m_Str = "select 1 from wor1 t1 where t1.docentry = '" & SqlText(Trim(mDBDa100H2.GetValue("U_OWORNO", intRow))) & "' and IssuedQty > 0 "
                                    m_RecordSetIO.DoQuery(m_Str)
                                    ' Both counters are advanced before Continue Do, because the
                                    ' increments at the end of the loop body are skipped.
                                    If m_RecordSetIO.RecordCount > 0 Then
                                        intRow = intRow + 1
                                        intcounter = intcounter + 1
                                        Continue Do

                                    End If

                                    ' These statements are queued, not run. After the commit they
                                    ' remove this order number from other plan documents' lines
                                    ' and stamp the order with this row's plan line.
                                    sQuery3 = sQuery3 & " update [@SJ_MMS100T] set U_OWORNO = '' where U_OWORNO = '" & SqlText(Trim(mDBDa100H2.GetValue("U_OWORNO", intRow))) & "' and  DocEntry <> '" & SqlText(mForm.Items.Item("DocNum").Specific.string) & "' " & vbCrLf & _
                                                              " update OWOR set U_MPSNO = '" & SqlText(Trim(mDBDa100H2.GetValue("U_MPSNO", intRow))) & "', U_MPSLN = '" & SqlText(Trim(mDBDa100H2.GetValue("U_MPSLN", intRow))) & "' " & vbCrLf & _
                                                              " where DocEntry = '" & SqlText(Trim(mDBDa100H2.GetValue("U_OWORNO", intRow))) & "' " & vbCrLf
                                    ' The existing order is loaded by U_OWORNO as its key.
                                    mProductionOrders.GetByKey(Trim(mDBDa100H2.GetValue("U_OWORNO", intRow)))
                                    Dim Icount As Integer
                                    For Icount = 0 To mProductionOrders.Lines.Count - 1
                                        mProductionOrders.Lines.SetCurrentLine(0)
                                        mProductionOrders.Lines.Delete()
                                    Next
                                    sLType = "UpDate"
                                Else
                                    ' A new order gets its item here. An existing order keeps its
                                    ' item.
                                    mProductionOrders.ItemNo = Trim(mDBDa100H2.GetValue("U_ItemCode", intRow))
                                    sLType = "Add"
                                End If
                                ' U_FinDate is yyyymmdd text and is cut into 4, 2 and 2 characters
                                ' joined by dots before CDate. A value shorter than eight
                                ' characters makes Substring throw, which lands in the Catch and
                                ' rolls back.
                                mProductionOrders.DueDate = CDate(mDBDa100H2.GetValue("U_FinDate", intRow).Substring(0, 4) & "." & mDBDa100H2.GetValue("U_FinDate", intRow).Substring(4, 2) & "." & mDBDa100H2.GetValue("U_FinDate", intRow).Substring(6, 2))
                                ' The start date is the due date minus U_LeadTime days, computed
                                ' by SQL Server. A lead time of 5 yields "dateadd(day,-5,...)",
                                ' five days earlier.
                                sQuery = "select dateadd(day," & -CDbl(mDBDa100H2.GetValue("U_LeadTime", intRow)) & ",'" & mDBDa100H2.GetValue("U_FinDate", intRow).Substring(0, 4) & "." & mDBDa100H2.GetValue("U_FinDate", intRow).Substring(4, 2) & "." & mDBDa100H2.GetValue("U_FinDate", intRow).Substring(6, 2) & "')"
                                RecordSet = PublicFun.RecordSet(sQuery, Connection, "")
                                mProductionOrders.StartDate = CDate(RecordSet(0)(0))
                                ' U_QTY gives both the planned quantity and U_MRPQty.
                                mProductionOrders.PlannedQuantity = CDbl(mDBDa100H2.GetValue("U_QTY", intRow))
                                mProductionOrders.UserFields.Fields.Item("U_DocType").Value = Trim(mDBDa100H2.GetValue("U_DocType", intRow))
                                mProductionOrders.UserFields.Fields.Item("U_NumAtCard").Value = Trim(mDBDa100H2.GetValue("U_PO", intRow))
                                mProductionOrders.UserFields.Fields.Item("U_ORNO").Value = Trim(mDBDa100H2.GetValue("U_ORNO", intRow))
                                mProductionOrders.UserFields.Fields.Item("U_BOM").Value = Trim(mDBDa100H2.GetValue("U_BOM", intRow))
                                mProductionOrders.UserFields.Fields.Item("U_DTL010").Value = Trim(mDBDa100H2.GetValue("U_DTL010", intRow))
                                mProductionOrders.UserFields.Fields.Item("U_BOMLevel").Value = Trim(mDBDa100H2.GetValue("U_BOMLevel", intRow))
                                mProductionOrders.UserFields.Fields.Item("U_FatherCode").Value = Trim(mDBDa100H2.GetValue("U_FItemCode", intRow))
                                mProductionOrders.UserFields.Fields.Item("U_Rout").Value = Trim(mDBDa100H2.GetValue("U_RTCode", intRow))
                                mProductionOrders.UserFields.Fields.Item("U_MRPQty").Value = CDbl(mDBDa100H2.GetValue("U_QTY", intRow))
                                ' U_MNO picks the lot prefix used to find the line's BOM copy: "M"
                                ' gives "S" (as in the calculation) and also sets the origin to
                                ' the sales order found from U_PO, while "S" gives "W".
                                If Trim(Trim(mDBDa100H2.GetValue("U_MNO", intRow))) = "M" Then
                                    FJType = "S"
                                    mProductionOrders.ProductionOrderOriginEntry = PublicFun.Get_DocEntryByDocNum("ORDR", Trim(mDBDa100H2.GetValue("U_PO", intRow)), Connection)
                                ElseIf Trim(Trim(mDBDa100H2.GetValue("U_MNO", intRow))) = "S" Then
                                    FJType = "W"
                                End If
                                mProductionOrders.UserFields.Fields.Item("U_TREELINE").Value = Trim(mDBDa100H2.GetValue("U_Tree", intRow))
                                mProductionOrders.UserFields.Fields.Item("U_MPSNO").Value = Trim(mDBDa100H2.GetValue("U_MPSNO", intRow))
                                mProductionOrders.UserFields.Fields.Item("U_MPSLN").Value = Trim(mDBDa100H2.GetValue("U_MPSLN", intRow))
                                mProductionOrders.UserFields.Fields.Item("U_WOType").Value = "M"
                                mProductionOrders.UserFields.Fields.Item("U_Approve").Value = "Y"
                                mProductionOrders.UserFields.Fields.Item("U_LeadTime").Value = CDbl(mDBDa100H2.GetValue("U_LeadTime", intRow))
                                mProductionOrders.UserFields.Fields.Item("U_ReType").Value = Trim(mDBDa100H2.GetValue("U_ReType", intRow))
                                ' Only U_ReType "O" and "W" set U_OMType ("B" and "C"); other
                                ' values leave it unset.
                                If Trim(mDBDa100H2.GetValue("U_ReType", intRow)) = "O" Then
                                    mProductionOrders.UserFields.Fields.Item("U_OMType").Value = "B"
                                ElseIf Trim(mDBDa100H2.GetValue("U_ReType", intRow)) = "W" Then
                                    mProductionOrders.UserFields.Fields.Item("U_OMType").Value = "C"
                                End If
                                ' Overwrites the "M" set above, so the saved U_WOType is always
                                ' the row's U_MNO.
                                mProductionOrders.UserFields.Fields.Item("U_WOType").Value = Trim(Trim(mDBDa100H2.GetValue("U_MNO", intRow)))
                                mProductionOrders.UserFields.Fields.Item("U_ORLN").Value = Trim(Trim(mDBDa100H2.GetValue("U_ORLN", intRow)))
                                mProductionOrders.CustomerCode = Trim(mDBDa100H2.GetValue("U_CardCode", intRow))
                                ' The project code is taken from U_DTL010 only when
                                ' MMS_INIT.IsPrjCode is on.
                                If MMS_INIT.IsPrjCode = True Then
                                    mProductionOrders.Project = Trim(mDBDa100H2.GetValue("U_DTL010", intRow))
                                End If
                                ' Orders are saved as planned; the App branch releases them later.
                                mProductionOrders.ProductionOrderStatus = SAPbobsCOM.BoProductionOrderStatusEnum.boposPlanned
                                sQuery = "if exists(select U_CType from [@SJ_MMSBOMC] where U_PrdCode = N'" & SqlText(Trim(mDBDa100H2.GetValue("U_ItemCode", intRow))) & "' and U_BOMCode = N'" & SqlText(Trim(mDBDa100H2.GetValue("U_BOM", intRow))) & "' and U_CType <> N'A') " & vbCrLf & _
                                        "	select	isnull(t1.u_itemcode,N'') as u_itemcode,isnull(t1.u_qty,0) as u_baseQty,isnull(t1.u_qty,0)*" & CDbl(mDBDa100H2.GetValue("U_QTY", intRow)) & " as u_plannedQty, " & vbCrLf & _
                                        "			isnull(t1.u_warehouse,N'') as u_warehouse,isnull(t1.u_bitemcode,N'') as u_bitemcode,isnull(t1.u_bcardcode,N'') as u_bcardcode, " & vbCrLf & _
                                        "			isnull(t1.u_lossrate,0) as u_lossrate,isnull(t1.u_LeadTime,0) as u_LeadTime,isnull(t1.u_imethod,N'') as u_imethod, " & vbCrLf & _
                                        "			isnull(t1.u_site,N'') as u_site,N'' as u_father,isnull(t1.u_isint,N'A') as u_isint, " & vbCrLf & _
                                        "			isnull(t1.U_OP,N'') as U_OP,isnull(t1.U_OPName,N'') as U_OPName  " & vbCrLf & _
                                        "	from [SJ_MMSbomc1] t1 " & vbCrLf & _
                                        "	where isnull(t1.U_BOMCode,N'') <> N'U'  " & vbCrLf & _
                                        "		and t1.Lot = cast(N'" & FJType & SqlText(Trim(Trim(mDBDa100H2.GetValue("U_PO", intRow)))) & "' as nvarchar(20)) + N'*' + cast(N'" & SqlText(Trim(Trim(mDBDa100H2.GetValue("U_ORLN", intRow)))) & "' as nvarchar(20))  " & vbCrLf & _
                                        "		and t1.U_Father = N'" & SqlText(Trim(mDBDa100H2.GetValue("U_ItemCode", intRow))) & "'  " & vbCrLf & _
                                        "else " & vbCrLf & _
                                        "	select *  " & vbCrLf & _
                                        "	from ( select top 10000000  " & vbCrLf & _
                                        "				isnull(t0.itemcode,N'') as u_itemcode,isnull(t0.baseqty,0) as u_qty,isnull(t0.plannedQty,0) as u_plannedQty, " & vbCrLf & _
                                        "				isnull(t0.warehouse,N'') as u_warehouse,isnull(t0.bitemcode,N'') as u_bitemcode,isnull(t0.bcardcode,N'') as u_bcardcode, " & vbCrLf & _
                                        "				isnull(t0.lossrate,0) as u_lossrate,isnull(t0.LeadTime,0) as u_LeadTime,isnull(t0.imethod,N'') as u_imethod, " & vbCrLf & _
                                        "				isnull(t0.site,N'') as u_site,isnull(t0.father,N'') as u_father,isnull(t0.isint,N'A') as u_isint, " & vbCrLf & _
                                        "				isnull(t0.OP,N'') as U_OP,isnull(t0.OPName,N'') as U_OPName   " & vbCrLf & _
                                        "		  from  DJ_F_GetBomTreeForPO(N'" & SqlText(Trim(mDBDa100H2.GetValue("U_ItemCode", intRow))) & "',N'" & SqlText(Trim(mDBDa100H2.GetValue("U_BOM", intRow))) & "'," & CDbl(mDBDa100H2.GetValue("U_QTY", intRow)) & ") t0  " & vbCrLf & _
                                        "		  order by sort   " & vbCrLf & _
                                        "		  ) t0 " & vbCrLf & _
                                        " " & vbCrLf & _
                                        "	union all  " & vbCrLf & _
                                        " " & vbCrLf & _
                                        "	select	isnull(t1.u_itemcode,N'') as u_itemcode,sum(isnull(t1.u_qty,0)) as u_baseQty,sum(isnull(t1.u_qty,0)*" & CDbl(mDBDa100H2.GetValue("U_QTY", intRow)) & ") as u_plannedQty, " & vbCrLf & _
                                        "			isnull(t1.u_warehouse,N'') as u_warehouse,isnull(t1.u_bitemcode,N'') as u_bitemcode,isnull(t1.u_bcardcode,N'') as u_bcardcode, " & vbCrLf & _
                                        "			isnull(t1.u_lossrate,0) as u_lossrate,isnull(t1.u_LeadTime,0) as u_LeadTime,isnull(t1.u_imethod,N'') as u_imethod, " & vbCrLf & _
                                        "			isnull(t1.u_site,N'') as u_site,N'' as u_father,isnull(t1.u_isint,N'A') as u_isint, " & vbCrLf & _
                                        "			isnull(t1.U_OP,N'') as U_OP,isnull(t1.U_OPName,N'') as U_OPName  " & vbCrLf & _
                                        "	from [SJ_MMSbomc1] t1 " & vbCrLf & _
                                        "	where 1=2 and isnull(t1.U_BOMCode,N'') <> N'U'  " & vbCrLf & _
                                        "		and t1.Lot = cast(N'" & FJType & SqlText(Trim(Trim(mDBDa100H2.GetValue("U_PO", intRow)))) & "' as nvarchar(20)) + N'*' + cast(N'" & SqlText(Trim(Trim(mDBDa100H2.GetValue("U_ORLN", intRow)))) & "' as nvarchar(20))  " & vbCrLf & _
                                        "		and t1.U_Father = N'" & SqlText(Trim(mDBDa100H2.GetValue("U_ItemCode", intRow))) & "'  " & vbCrLf & _
                                        "	group by isnull(t1.u_itemcode,N''),isnull(t1.u_warehouse,N''),isnull(t1.u_bitemcode,N''),  " & vbCrLf & _
                                        "			 isnull(t1.u_bcardcode,N''),isnull(t1.u_lossrate,0),isnull(t1.u_LeadTime,0), " & vbCrLf & _
                                        "			 isnull(t1.u_imethod,N''),isnull(t1.u_site,N''),isnull(t1.u_isint,N'A'), " & vbCrLf & _
                                        "			 isnull(t1.U_OP,N'') , isnull(t1.U_OPName,N'') "
                                ' The query runs on the DI company connection. Fields are then
                                ' read by position, so the column order above has to stay.
                                m_RecordSetIO.DoQuery(sQuery)
                                ' A row without any component line gets no order: counters advance
                                ' and the loop moves on without saving.
                                If m_RecordSetIO.RecordCount > 0 Then
                                    Dim iRow As Integer
                                    Dim Ibol As Boolean
                                    Ibol = True
                                    iRow = 0
                                    ' The first record fills the line the order object already
                                    ' holds. Ibol keeps Lines.Add from running until the second
                                    ' record.
                                    m_RecordSetIO.MoveFirst()
                                    Do Until m_RecordSetIO.EoF
                                        If m_RecordSetIO.BoF = False AndAlso Ibol = False Then
                                            mProductionOrders.Lines.Add()
                                        End If
                                        ' Field 2 is the planned quantity and field 3 the
                                        ' warehouse; field 1 (base quantity) is not copied.
                                        mProductionOrders.Lines.ItemNo = m_RecordSetIO.Fields(0).Value
                                        mProductionOrders.Lines.PlannedQuantity = m_RecordSetIO.Fields(2).Value
                                        mProductionOrders.Lines.Warehouse = m_RecordSetIO.Fields(3).Value
                                        mProductionOrders.Lines.UserFields.Fields.Item("U_BItemCode").Value = m_RecordSetIO.Fields(4).Value
                                        mProductionOrders.Lines.UserFields.Fields.Item("U_BCardCode").Value = m_RecordSetIO.Fields(5).Value
                                        mProductionOrders.Lines.UserFields.Fields.Item("U_LossRate").Value = CDbl(m_RecordSetIO.Fields(6).Value)
                                        mProductionOrders.Lines.UserFields.Fields.Item("U_LeadTime").Value = CDbl(m_RecordSetIO.Fields(7).Value)
                                        mProductionOrders.Lines.UserFields.Fields.Item("U_Site").Value = m_RecordSetIO.Fields(9).Value
                                        mProductionOrders.Lines.UserFields.Fields.Item("U_XItem").Value = m_RecordSetIO.Fields(10).Value
                                        ' A blank or null U_IsInt is stored as "A", matching the
                                        ' default the query applies.
                                        If IIf(IsDBNull(m_RecordSetIO.Fields(11).Value), "", m_RecordSetIO.Fields(11).Value) = "" Then
                                            mProductionOrders.Lines.UserFields.Fields.Item("U_IsInt").Value = "A"
                                        Else
                                            mProductionOrders.Lines.UserFields.Fields.Item("U_IsInt").Value = IIf(IsDBNull(m_RecordSetIO.Fields(11).Value), "", m_RecordSetIO.Fields(11).Value)
                                        End If
                                        mProductionOrders.Lines.UserFields.Fields.Item("U_OP").Value = IIf(IsDBNull(m_RecordSetIO.Fields(12).Value), "", m_RecordSetIO.Fields(12).Value)
                                        mProductionOrders.Lines.UserFields.Fields.Item("U_OPName").Value = IIf(IsDBNull(m_RecordSetIO.Fields(13).Value), "", m_RecordSetIO.Fields(13).Value)
                                        ' Issue method "B" maps to backflush and "M" to manual;
                                        ' any other value keeps the line's default.
                                        If Trim(m_RecordSetIO.Fields(8).Value) = "B" Then
                                            mProductionOrders.Lines.ProductionOrderIssueType = SAPbobsCOM.BoIssueMethod.im_Backflush
                                        ElseIf Trim(m_RecordSetIO.Fields(8).Value) = "M" Then
                                            mProductionOrders.Lines.ProductionOrderIssueType = SAPbobsCOM.BoIssueMethod.im_Manual
                                        End If
                                        iRow = iRow + 1
                                        ' Every 20th component line drops pending timer messages,
                                        ' as in the outer loop.
                                        If iRow Mod 20 = 0 AndAlso 0 <> intRow Then
                                            SboApplication.RemoveWindowsMessage(BoWindowsMessageType.bo_WM_TIMER, True)
                                        End If
                                        m_RecordSetIO.MoveNext()
                                        Ibol = False
                                    Loop
                                Else
                                    intRow = intRow + 1
                                    intcounter = intcounter + 1
                                    Continue Do
                                End If


                                ' sLType says whether this row refreshed an existing order or
                                ' builds a new one.
                                If sLType = "UpDate" Then
                                    If mProductionOrders.Update() = 0 Then
                                        ' The row is stamped with the user, the date as yyyyMMdd
                                        ' and the time as HHmm. Hour 9 becomes "009" and Right
                                        ' keeps "09".
                                        mDBDa100H2.SetValue("U_User", intRow, PublicFun.Get_UserName(SboApplication.Company.UserName, Connection))
                                        mDBDa100H2.SetValue("U_CreDate", intRow, Now.ToString("yyyyMMdd"))
                                        mDBDa100H2.SetValue("U_Cretime", intRow, Right(("00" & Now.Hour), 2) & Right(("00" & Now.Minute), 2))
                                        ' Ledger rows of this plan line and item get the order
                                        ' number that was just saved.
                                        sQuery = " update SJ_MMSPOQTY2 set OWORNO =  '" & SqlText(Trim(Trim(mDBDa100H2.GetValue("U_OWORNO", intRow)))) & "' where isnull(MPSDOC,'') = '" & SqlText(Trim(mDBDa100H2.GetValue("U_MPSNO", intRow))) & "' " & vbCrLf & _
                                            " and  isnull(MPSLIN,'') = '" & SqlText(Trim(mDBDa100H2.GetValue("U_MPSLN", intRow))) & "' and ItemCode = '" & SqlText(Trim(mDBDa100H2.GetValue("U_ItemCode", intRow))) & "' "
                                        RecordSet = PublicFun.RecordSet(sQuery, Connection, "")
                                        If Trim(mDBDa100H2.GetValue("U_ReType", intRow)) = "O" Then

                                        End If
                                    Else
                                        ' On a failed save, the sales order, line, item and DI
                                        ' error are shown, and the connection is closed without
                                        ' committing.
                                        Dim iErr As Integer
                                        Dim msg As String
                                        msg = ""
                                        bMatch = False
                                        SboCompany.GetLastError(iErr, msg)
                                        SboApplication.MessageBox("销售订单 " & Trim(mDBDa100H2.GetValue("U_PO", intRow)) & ", 行 " & Trim(mDBDa100H2.GetValue("U_ORLN", intRow)) & ", 产品 " & Trim(mDBDa100H2.GetValue("U_ItemCode", intRow)) & ", 错误:" & msg, 1, "确定", "", "")
                                        If SboCompany.Connected = True Then SboCompany.Disconnect()
                                        SboCompany = Nothing
                                        System.GC.Collect()
                                        Exit Sub
                                    End If
                                ElseIf sLType = "Add" Then
                                    ' New orders are added, and their new key becomes the row's
                                    ' U_OWORNO.
                                    If mProductionOrders.Add() = 0 Then
                                        Dim OWORNO As String = ""
                                        ' GetNewObjectCode returns the key of the object just
                                        ' added, so it has to follow Add directly.
                                        SboCompany.GetNewObjectCode(OWORNO)
                                        mDBDa100H2.SetValue("U_OWORNO", intRow, OWORNO)
                                        mDBDa100H2.SetValue("U_User", intRow, PublicFun.Get_UserName(SboApplication.Company.UserName, Connection))
                                        mDBDa100H2.SetValue("U_CreDate", intRow, Now.ToString("yyyyMMdd"))
                                        mDBDa100H2.SetValue("U_Cretime", intRow, Right(("00" & Now.Hour), 2) & Right(("00" & Now.Minute), 2))
                                        sQuery = " update SJ_MMSPOQTY2 set OWORNO = '" & SqlText(OWORNO) & "' where isnull(MPSDOC,'') = '" & SqlText(Trim(mDBDa100H2.GetValue("U_MPSNO", intRow))) & "' " & vbCrLf & _
                                            " and  isnull(MPSLIN,'') = '" & SqlText(Trim(mDBDa100H2.GetValue("U_MPSLN", intRow))) & "' and ItemCode = '" & SqlText(Trim(mDBDa100H2.GetValue("U_ItemCode", intRow))) & "' "
                                        RecordSet = PublicFun.RecordSet(sQuery, Connection, "")
                                        If Trim(mDBDa100H2.GetValue("U_ReType", intRow)) = "O" Then

                                        End If
                                    Else
                                        Dim iErr As Integer
                                        Dim msg As String
                                        msg = ""
                                        bMatch = False
                                        SboCompany.GetLastError(iErr, msg)
                                        SboApplication.MessageBox("销售订单 " & Trim(mDBDa100H2.GetValue("U_PO", intRow)) & ", 行 " & Trim(mDBDa100H2.GetValue("U_ORLN", intRow)) & ", 产品 " & Trim(mDBDa100H2.GetValue("U_ItemCode", intRow)) & ", 错误:" & msg, 1, "确定", "", "")
                                        If SboCompany.Connected = True Then SboCompany.Disconnect()
                                        SboCompany = Nothing
                                        System.GC.Collect()
                                        Exit Sub
                                    End If
                                End If
                            End If
                        ElseIf Trim(mDBDa100H2.GetValue("U_DocType", intRow)) = "C" And Trim(mDBDa100H2.GetValue("U_OWORNO", intRow)) <> "" Then
                            mProductionOrders = SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oProductionOrders)
                            ' If the order cannot be loaded, the row is skipped silently.
                            If mProductionOrders.GetByKey(Trim(mDBDa100H2.GetValue("U_OWORNO", intRow))) Then
                                ' A failed cancel rolls back the whole transaction, including
                                ' orders added earlier in this loop, before the message.
                                If mProductionOrders.Cancel() <> 0 Then
                                    Dim iErr As Integer
                                    Dim msg As String
                                    msg = ""
                                    SboCompany.GetLastError(iErr, msg)
                                    If SboCompany.InTransaction Then SboCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                                    SboApplication.MessageBox("生产订单 " & Trim(mDBDa100H2.GetValue("U_OWORNO", intRow)) & " 取消错误:" & msg.ToString, 1, "确定", "", "")
                                    If SboCompany.Connected = True Then SboCompany.Disconnect()
                                    SboCompany = Nothing
                                    System.GC.Collect()
                                    Exit Sub
                                End If
                            End If
                        End If
                        ' Every 20th plan row (row 0 excluded) drops pending timer messages.
                        If intRow Mod 20 = 0 AndAlso 0 <> intRow Then
                            SboApplication.RemoveWindowsMessage(BoWindowsMessageType.bo_WM_TIMER, True)
                        End If
                        intRow = intRow + 1
                        intcounter = intcounter + 1
                    Loop
                    ' The transaction is committed before any queued SQL runs, so the database
                    ' updates below see the saved orders.
                    If bMatch = True Then
                        SboCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit)
                        If sString <> "" Then
                            RecordSet = PublicFun.RecordSet(sString, Connection, "")
                        End If
                        ' Runs the queued unlink and stamp statements for reused orders.
                        If sQuery3 <> "" Then
                            RecordSet = PublicFun.RecordSet(sQuery3, Connection, "")
                        End If
                        ' Reloads Mat2 with the new U_OWORNO values, then sets the header status
                        ' to "Y" for the save below.
                        mMat3.LoadFromDataSource()
                        PublicFun.Set_StatusBarMessage(SboApplication, SBOLanguage, "正在创建结束!", "", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        mDBDa100H2 = mForm.DataSources.DBDataSources.Item("@SJ_MMS100H")
                        mDBDa100H2.SetValue("U_Status", 0, "Y")

                        ' The document number is captured before the mode changes, because the
                        ' find step below needs it.
                        Dim sDocNum As String = mForm.Items.Item("DocNum").Specific.string
                        mForm.Freeze(True)
                        ' Update mode plus a click on the first item saves the rows and the "Y"
                        ' status.
                        mForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                        mForm.Items.Item(1).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                        ' Rewrites this document's U_OWORNO values from OWOR DocEntry to OWOR
                        ' DocNum. A value that matches no order is set to NULL.
                        sQuery = "  Update [@SJ_MMS100T] set U_OWORNO = t2.DocNum from [@SJ_MMS100T] t1 left join OWOR t2 on t1.U_OWORNO = t2.DocEntry " & _
                                 " left join [@SJ_MMS100H] t3 on t1.DocEntry = t3.DocEntry " & _
                                 " where  t3.DocNum = '" & SqlText(sDocNum) & "'  "
                        PublicFun.RecordSet(sQuery, Connection, "")
                        ' Switching to Find mode and searching by the saved number reloads the
                        ' document so the grid shows the rewritten numbers.
                        mForm.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE
                        mForm.Items.Item("DocNum").Specific.string = sDocNum
                        mForm.Items.Item(1).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                        mForm.Freeze(False)

                        ' When MMS_INIT.WasteRate is on, each linked order has its component
                        ' quantities grossed up by their loss rates.
                        If MMS_INIT.WasteRate = True Then
                            PublicFun.Set_StatusBarMessage(SboApplication, SBOLanguage, "开始调整损耗率!", "", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            ' Collects every distinct non-blank order number on this document.
                            sQuery = " select distinct U_OWORNO from [@SJ_MMS100T] where isnull(U_OWORNO,'') <> '' and DocEntry = '" & SqlText(mForm.Items.Item("DocNum").Specific.string) & "'  "
                            Dim Rset As DataRow() = PublicFun.RecordSet(sQuery, Connection, "")
                            Dim i2 As Integer
                            For i = 0 To Rset.Length - 1
                                mProductionOrders = SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oProductionOrders)
                                If mProductionOrders.GetByKey(Rset(i)(0)) Then
                                    ' For each line of the order, reads its LineNum, planned
                                    ' quantity × (loss rate + 100) / 100 and its U_IsInt value.
                                    sQuery = " select  t1.LineNum,  (t1.PlannedQty*(isnull(t1.U_LossRate,0) + 100)/100), isnull(t1.u_IsInt,'A') from WOR1 t1 left join oitm t2 on t1.itemcode = t2.itemcode where t1.DocEntry = '" & SqlText(Rset(i)(0)) & "'"
                                    Dim Rset1 As DataRow() = PublicFun.RecordSet(sQuery, Connection, "")
                                    For i2 = 0 To Rset1.Length - 1
                                        ' The line is selected by its LineNum.
                                        mProductionOrders.Lines.SetCurrentLine(Rset1(i2)(0))
                                        ' Lines with U_IsInt "B" keep the fractional quantity, and
                                        ' the others are rounded up. Example: 10 with a 5 percent
                                        ' loss gives 10.5, or 11 when rounded.
                                        If Rset1(i2)(2) = "B" Then
                                            mProductionOrders.Lines.PlannedQuantity = Rset1(i2)(1)
                                        Else
                                            mProductionOrders.Lines.PlannedQuantity = Math.Ceiling(Rset1(i2)(1))
                                        End If
                                    Next
                                    ' A failed update only shows a message, and the loop goes on
                                    ' with the next order.
                                    If mProductionOrders.Update() <> 0 Then
                                        Dim iErr As Integer
                                        Dim msg As String
                                        msg = ""
                                        SboCompany.GetLastError(iErr, msg)
                                        SboApplication.MessageBox("生产订单 " & Rset(i)(0) & " 调整损耗率错误:" & msg.ToString, 1, "确定", "", "")
                                    End If
                                End If
                            Next
                            PublicFun.Set_StatusBarMessage(SboApplication, SBOLanguage, "调整结束!", "", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        End If
                        ' Two updates. The first finds, through the BOM, the parent on this
                        ' document that uses each ledger row's item and gives the ledger row that
                        ' parent's order number. The second gives every purchase order line whose
                        ' U_OUTLot equals "MPSNO*MPSLN*FItemCode*ItemCode" of an outsourced ("O")
                        ' row that row's order number and PO.
                        sQuery = " update SJ_MMSPOQTY2 set OWORNO = T2.U_OWORNO   " & vbCrLf & _
                                " FROM SJ_MMSPOQTY2 T1 RIGHT join   " & vbCrLf & _
                                " (select A.U_OWORNO,B.U_ItemCode,B.U_MPSNO,B.U_MPSLN  from  " & vbCrLf & _
                                "(select U_OWORNO,U_ItemCode,U_MPSNO,U_MPSLN,U_BOM  from [@SJ_MMS100T] where DocEntry = '" & SqlText(mForm.Items.Item("DocNum").Specific.string) & "') A  " & vbCrLf & _
                                " RIGHT join  " & vbCrLf & _
                                " (select T2.U_OWORNO,T2.U_ItemCode,T2.U_BOM ,T2.U_MPSNO,T2.U_MPSLN ,  " & vbCrLf & _
                                " (select DISTINCT TOP 1 A.U_PrdCode  from [@SJ_MMSBOMC] A left join [@SJ_MMSBOMC1] B  " & vbCrLf & _
                                " 	on A.DocEntry = B.DocEntry where A.U_BOMCode = T2.U_BOM and B.U_ItemCode = T2.U_ItemCode and A.U_PrdCode in (select U_ItemCode  from [@SJ_MMS100T] where DocEntry = '" & SqlText(mForm.Items.Item("DocNum").Specific.string) & "' and T1.MPSDoc = U_MPSNO  and T1.MPSLin = U_MPSLN) ) U_ItemCode2  " & vbCrLf & _
                                " from  SJ_MMSPOQTY2 T1 left join   " & vbCrLf & _
                                "  (select U_OWORNO,U_ItemCode,U_MPSNO,U_MPSLN,U_BOM  from [@SJ_MMS100T] where DocEntry = '" & SqlText(mForm.Items.Item("DocNum").Specific.string) & "') T2  " & vbCrLf & _
                                "  on T1.MPSDoc = T2.U_MPSNO  and T1.MPSLin = T2.U_MPSLN and T1.ItemCode = T2.U_ItemCode   " & vbCrLf & _
                                "  ) B  " & vbCrLf & _
                                "  on A.U_ItemCode = B.U_ItemCode2 and A.U_MPSNO = B.U_MPSNO  AND A.U_MPSLN = B.U_MPSLN  AND A.U_BOM = B.U_BOM where isnull(A.U_OWORNO,'') <> ''  ) T2  " & vbCrLf & _
                                "  ON T1.ItemCode = T2.U_ItemCode and T1.MPSDoc = T2.U_MPSNO  and T1.MPSLin = T2.U_MPSLN   " & vbCrLf & _
                                "  Update POR1 set U_OWORNO = A.U_OWORNO  , U_NumAtCard  = A.U_PO  " & vbCrLf & _
                                 " from POR1 left join  " & vbCrLf & _
                                 " (select U_OWORNO ,U_PO, LTRIM(RTRIM(U_MPSNO)) + '*' + LTRIM(RTRIM(U_MPSLN)) + '*' +  " & vbCrLf & _
                                 " LTRIM(RTRIM(U_FItemCode)) + '*' + LTRIM(RTRIM(U_ItemCode)) OUTLot  " & vbCrLf & _
                                 " from [@SJ_MMS100T] where DocEntry =  '" & SqlText(mForm.Items.Item("DocNum").Specific.string) & "' and U_ReType = 'O') A " & vbCrLf & _
                                 " ON isnull(POR1.U_OUTLot,'') = A.OUTLot where isnull(POR1.U_OUTLot,'') <> '' "
                        RecordSet = PublicFun.RecordSet(sQuery, Connection, "")


                        ' Moves the ledger on: rows with Lot "N" are deleted, this run's
                        ' SJ_MMSPOQTY2 rows are copied in, and SJ_MMSPOQTY2 is emptied. The drift
                        ' check at the start of Create compares these two tables.
                        sQuery = " delete SJ_MMSPOQTY where isnull(lot,'') = 'N' " & vbCrLf & _
                                    " insert into  SJ_MMSPOQTY (PONO,ItemCode,WhsCode,QTY,OWORNO,MPSDOC,MPSLIN)  select PONO,ItemCode,WhsCode,QTY,OWORNO,MPSDOC,MPSLIN from SJ_MMSPOQTY2 " & vbCrLf & _
                                    " delete SJ_MMSPOQTY2 "
                        RecordSet = PublicFun.RecordSet(sQuery, Connection, "")

                        ' Closes the DI connection opened for this branch.
                        If SboCompany.Connected = True Then SboCompany.Disconnect()
                        SboCompany = Nothing
                        System.GC.Collect()
                    Else
                        PublicFun.Set_StatusBarMessage(SboApplication, SBOLanguage, "系统无数据可创建!", "", SAPbouiCOM.BoMessageTime.bmt_Medium, False)
                    End If
                Catch ex As Exception
                    ' Any exception shows its full text, rolls back an open transaction and
                    ' disconnects; orders added so far are undone by the rollback.
                    PublicFun.Set_StatusBarMessage(SboApplication, SBOLanguage, ex.ToString, "", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                    If SboCompany IsNot Nothing AndAlso SboCompany.InTransaction Then SboCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                    If SboCompany IsNot Nothing AndAlso SboCompany.Connected = True Then SboCompany.Disconnect()
                    SboCompany = Nothing
                    System.GC.Collect()
                End Try


            ElseIf pVal.ItemUID = "Create" And MMS_INIT.EnableCustomMod = True Then
                Dim mMat3 As SAPbouiCOM.Matrix
                Dim mDBDa1002 As SAPbouiCOM.DBDataSource
                Dim mDBDa1004 As SAPbouiCOM.DBDataSource
                Dim RSTSqr As String
                Dim RSMatSql As String
                RSMatSql = ""
                Try
                    mDBDa1002 = mForm.DataSources.DBDataSources.Item("@SJ_MMS100H")
                    ' Settled or cancelled documents are refused, as in standard mode.
                    If Trim(mDBDa1002.GetValue("U_Status", 0)) = "Y" Or Trim(mDBDa1002.GetValue("U_Status", 0)) = "C" Then
                        SboApplication.MessageBox("单据已结算或已取消!", 1, "Ok", "", "")
                        BubbleEvent = False
                        Exit Sub
                    End If

                    mMat3 = mForm.Items.Item("Mat2").Specific
                    ' A single blank row means no calculation has been loaded.
                    If mMat3.RowCount = 1 And mMat3.Columns.Item("ItemCode").Cells.Item(1).Specific.string = "" Then
                        SboApplication.MessageBox("先计算需求再执行此操作！", 1, "确定", "", "")
                        BubbleEvent = False
                        Exit Sub
                    End If

                    ' The same drift check as in standard mode: any difference between the Lot "N"
                    ' ledger and the SJ_MMSPOQTY2 totals aborts.
                    RSTSqr = "select  t1.ItemCode  from [SJ_MMSPOQTY] t1 left join  " & vbCrLf & _
                                "(select ItemCode, sum(qty) qty from [SJ_MMSPOQTY2] group by ItemCode ) t2 on t1.ItemCode = t2.ItemCode  " & vbCrLf & _
                                " where ISNULL(Lot,'') = 'N' and t1.QTY <> t2.QTY   "

                    RecordSet = PublicFun.RecordSet(RSTSqr, Connection, "")
                    If RecordSet.Length > 0 Then
                        SboApplication.MessageBox("创建订单失败，计算需求时的物料库存与创建订单时出现异动，请重新计算需求！", 1, "确定", "", "")
                        Exit Sub
                    End If


                    ' Rows are flushed from Mat2 first so that the user's edits are read.
                    mDBDa1004 = mForm.DataSources.DBDataSources.Item("@SJ_MMS100T")
                    mMat3.FlushToDataSource()
                    Dim iRow, iTotalDI As Integer
                    Dim bMatch As Boolean
                    Dim sLType As String
                    Dim FJType As String
                    Dim sString As String
                    Dim sQuery3 As String
                    Dim iFJEntry, iFJNum As Integer
                    Dim m_Str As String
                    Dim Items As DataRow()
                    iRow = 0
                    iTotalDI = mDBDa1004.Size
                    Dim intcounter As Integer = 1

                    bMatch = False
                    FJType = ""
                    sString = ""
                    sQuery3 = ""
                    sLType = ""
                    ' Keys for new orders. Each new order adds 1 to both before inserting, so the
                    ' values returned here count as already taken.
                    iFJEntry = PublicFun.Get_MaxEntry("@SJ_MMSOWOR", "DocEntry", Connection)
                    iFJNum = PublicFun.Get_MaxNum("SJ_OWOR", Connection)
                    bMatch = True
                    Do While iRow <= mDBDa1004.Size - 1
                        Dim sBatch, OUTBatch As String
                        PublicFun.Set_StatusBarMessage(SboApplication, SBOLanguage, "正在创建第 " & iRow + 1 & "/" & iTotalDI & " 数据", "", SAPbouiCOM.BoMessageTime.bmt_Medium, False)
                        ' Same filter as standard mode but without the parent-item test, so rows
                        ' at every BOM level become orders here.
                        If Trim(mDBDa1004.GetValue("U_Select", iRow)) = "Y" And Trim(mDBDa1004.GetValue("U_DocType", iRow)) <> "C" And Trim(mDBDa1004.GetValue("U_BOMType", iRow)) <> "X" Then
                            ' A blank item code or a quantity of zero or less is skipped.
                            If mDBDa1004.GetValue("U_ItemCode", iRow) <> "" And mDBDa1004.GetValue("U_QTY", iRow) > 0 Then
                                sBatch = ""
                                OUTBatch = ""
                                ' With MMS_INIT.IsPrjCode on, U_DTL010 is stored as the order's
                                ' project.
                                If MMS_INIT.IsPrjCode = True Then
                                    sBatch = Trim(mDBDa1004.GetValue("U_DTL010", iRow))
                                End If
                                ' U_MNO sets the lot prefix as in standard mode; "M" also keeps
                                ' the PO as the origin number.
                                If Trim(Trim(mDBDa1004.GetValue("U_MNO", iRow))) = "M" Then
                                    FJType = "S"
                                    OUTBatch = Trim(mDBDa1004.GetValue("U_PO", iRow))
                                ElseIf Trim(Trim(mDBDa1004.GetValue("U_MNO", iRow))) = "S" Then
                                    FJType = "W"
                                End If
                                ' For an existing order, clean-up statements are queued in
                                ' sString, while the old lines are deleted at once.
                                If Trim(mDBDa1004.GetValue("U_OWORNO", iRow)) <> "" Then
                                    sString = sString & " update [@SJ_MMS100T] set U_OWORNO = '' where U_OWORNO = '" & SqlText(Trim(mDBDa1004.GetValue("U_OWORNO", iRow))) & "' and  DocEntry <> '" & SqlText(mForm.Items.Item("DocNum").Specific.string) & "' " & vbCrLf & _
                                                              " update [@SJ_MMSOWOR] set U_MPSNO = '" & SqlText(Trim(mDBDa1004.GetValue("U_MPSNO", iRow))) & "', U_MPSLN = '" & SqlText(Trim(mDBDa1004.GetValue("U_MPSLN", iRow))) & "' " & vbCrLf & _
                                                              " where DocEntry = '" & SqlText(Trim(mDBDa1004.GetValue("U_OWORNO", iRow))) & "' " & vbCrLf
                                    ' This delete runs immediately, so the old lines are gone even
                                    ' if the inserts below fail.
                                    m_Str = " delete  [@SJ_MMSWOR1] where DocEntry = '" & SqlText(Trim(Trim(mDBDa1004.GetValue("U_OWORNO", iRow)))) & "'  "
                                    RecordSet = PublicFun.Get_DataRow(m_Str, Connection, "")
                                    sLType = "UpDate"
                                Else
                                    sLType = "Add"
                                End If
                                Dim Qty1 As Double = 0
                                ' Qty1 is the order quantity that component quantities are
                                ' multiplied by.
                                If sLType = "Add" Then
                                    Qty1 = mDBDa1004.GetValue("U_QTY", iRow)
                                    iFJEntry = iFJEntry + 1
                                    iFJNum = iFJNum + 1
                                    ' New header row. Period is the current month, Series is the
                                    ' default series of SJ_OWOR, dates use style 112 (yyyymmdd),
                                    ' and times use style 108 with the colon removed, so 14:05
                                    ' becomes "1405". The due date is written as yyyy.mm.dd from
                                    ' U_FinDate. Quantity and lead time go in unquoted.
                                    RSMatSql = "" &
                                                "	INSERT INTO [@SJ_MMSOWOR] ([DocEntry], [DocNum], [Period], [Instance], [Series], [Handwrtten],     " & vbCrLf & _
                                                "	[Canceled], [Object], [LogInst],[UserSign], [Transfered], [Status], [CreateDate], [CreateTime],      " & vbCrLf & _
                                                "	[UpdateDate], [UpdateTime], [DataSource],           " & vbCrLf & _
                                                "	U_ItemCode,U_DueDate,U_PlannedQty,U_DocType,   " & vbCrLf & _
                                                "	U_NumAtCard,U_ORNO,U_BOM,U_DTL010,   " & vbCrLf & _
                                                "	U_Rout,U_MPSNO,U_MPSLN,U_WOType,   " & vbCrLf & _
                                                "	U_Approve,U_LeadTime,U_ReType,U_UserSign,   " & vbCrLf & _
                                                "	U_ORLN,U_CardCode,U_Status,U_Warehouse,    " & vbCrLf & _
                                                "	U_OriginNum,U_Project,U_ItemName,U_SType,     " & vbCrLf & _
                                                "	U_PostDate,U_Uom,U_BOMLevel,U_FatherCode)     " & vbCrLf & _
                                                "	select " & iFJEntry & "," & iFJNum & ",MONTH(GETDATE()),0,(select DfltSeries from ONNM where ObjectCode = 'SJ_OWOR'),'N','N','SJ_OWOR',NULL,'1', 'N','O',convert(nvarchar(10),getdate() ,112),  " & vbCrLf & _
                                                "			replace(convert(varchar(5),getdate() ,108),':','' ),                                              " & vbCrLf & _
                                                "			convert(nvarchar(10),getdate() ,112),replace(convert(varchar(5),getdate() ,108),':','' ),'I',  " & vbCrLf & _
                                                " '" & SqlText(Trim(mDBDa1004.GetValue("U_ItemCode", iRow))) & "','" & mDBDa1004.GetValue("U_FinDate", iRow).Substring(0, 4) & "." & mDBDa1004.GetValue("U_FinDate", iRow).Substring(4, 2) & "." & mDBDa1004.GetValue("U_FinDate", iRow).Substring(6, 2) & "'," & mDBDa1004.GetValue("U_QTY", iRow) & ",'" & SqlText(Trim(mDBDa1004.GetValue("U_DocType", iRow))) & "',  " & vbCrLf & _
                                                " '" & SqlText(Trim(mDBDa1004.GetValue("U_PO", iRow))) & "','" & SqlText(Trim(mDBDa1004.GetValue("U_ORNO", iRow))) & "','" & SqlText(Trim(mDBDa1004.GetValue("U_BOM", iRow))) & "','" & SqlText(Trim(mDBDa1004.GetValue("U_DTL010", iRow))) & "',  " & vbCrLf & _
                                                " '" & SqlText(Trim(mDBDa1004.GetValue("U_RTCode", iRow))) & "','" & SqlText(Trim(mDBDa1004.GetValue("U_MPSNO", iRow))) & "','" & SqlText(Trim(mDBDa1004.GetValue("U_MPSLN", iRow))) & "','M',  " & vbCrLf & _
                                                " 'Y', " & mDBDa1004.GetValue("U_LeadTime", iRow) & ",'" & SqlText(Trim(mDBDa1004.GetValue("U_ReType", iRow))) & "', '" & SqlText(PublicFun.Get_UserName(SboApplication.Company.UserName, Connection)) & "'," & vbCrLf & _
                                                " '" & SqlText(Trim(Trim(mDBDa1004.GetValue("U_ORLN", iRow)))) & "','" & SqlText(Trim(mDBDa1004.GetValue("U_CardCode", iRow))) & "', 'P', '" & SqlText(PublicFun.Get_ItemDefWhsCode(Trim(mDBDa1004.GetValue("U_ItemCode", iRow)), Connection)) & "', " & vbCrLf & _
                                                " '" & SqlText(OUTBatch) & "','" & SqlText(sBatch) & "','" & SqlText(PublicFun.Get_ItemName(Trim(mDBDa1004.GetValue("U_ItemCode", iRow)), Connection)) & "','B', " & vbCrLf & _
                                                " CONVERT(varchar(12),getdate(),112), '" & SqlText(PublicFun.Get_ItemUnit(Trim(mDBDa1004.GetValue("U_ItemCode", iRow)), Connection)) & "','" & SqlText(Trim(mDBDa1004.GetValue("U_BOMLevel", iRow))) & "','" & SqlText(Trim(mDBDa1004.GetValue("U_FItemCode", iRow))) & "' "
                                    ' The row's U_OWORNO takes the new document number.
                                    mDBDa1004.SetValue("U_OWORNO", iRow, iFJNum)
                                ElseIf sLType = "UpDate" Then
                                    Qty1 = mDBDa1004.GetValue("U_QTY", iRow)
                                    ' An existing order gets its header fields rewritten, matched
                                    ' by U_OWORNO as DocEntry, and its lines deleted.
                                    RSMatSql = " Update [@SJ_MMSOWOR] set U_PlannedQty = " & mDBDa1004.GetValue("U_QTY", iRow) & ",    " & vbCrLf & _
                                                "	U_NumAtCard = '" & SqlText(Trim(mDBDa1004.GetValue("U_PO", iRow))) & "',U_ORNO = '" & SqlText(Trim(mDBDa1004.GetValue("U_ORNO", iRow))) & "',U_BOM = '" & SqlText(Trim(mDBDa1004.GetValue("U_BOM", iRow))) & "',U_DTL010 = '" & SqlText(Trim(mDBDa1004.GetValue("U_DTL010", iRow))) & "',   " & vbCrLf & _
                                                "	U_Rout = '" & SqlText(Trim(mDBDa1004.GetValue("U_RTCode", iRow))) & "',U_MPSNO = '" & SqlText(Trim(mDBDa1004.GetValue("U_MPSNO", iRow))) & "',U_MPSLN = '" & SqlText(Trim(mDBDa1004.GetValue("U_MPSLN", iRow))) & "',U_WOType = 'M',   " & vbCrLf & _
                                                "	U_Approve = 'Y',U_LeadTime =  " & mDBDa1004.GetValue("U_LeadTime", iRow) & ",U_ReType = '" & SqlText(Trim(mDBDa1004.GetValue("U_ReType", iRow))) & "',   " & vbCrLf & _
                                                "	U_ORLN =  '" & SqlText(Trim(Trim(mDBDa1004.GetValue("U_ORLN", iRow)))) & "' ,U_CardCode = '" & SqlText(Trim(mDBDa1004.GetValue("U_CardCode", iRow))) & "',U_Status = 'P',    " & vbCrLf & _
                                                "	U_FatherCode =  '" & SqlText(Trim(Trim(mDBDa1004.GetValue("U_FItemCode", iRow)))) & "', U_OriginNum =  '" & SqlText(OUTBatch) & "',U_Project = '" & SqlText(sBatch) & "',U_SType = 'B', U_PostDate = CONVERT(varchar(12),getdate(),112)  where DocEntry = '" & SqlText(Trim(mDBDa1004.GetValue("U_OWORNO", iRow))) & "'" & vbCrLf & _
                                                " Delete [@SJ_MMSWOR1] where DocEntry =  '" & SqlText(Trim(mDBDa1004.GetValue("U_OWORNO", iRow))) & "' "
                                End If

                                ' Component list. If the BOM has a U_CType other than "A", it
                                ' comes from the line's lot copy (rows not marked "U"). Otherwise
                                ' it is the standard BOM without components whose own BOM is a
                                ' phantom ("X"), plus the lot copy rows summed by item and
                                ' attributes. Columns are read by name below.
                                m_Str = "if exists(select U_CType  from [@SJ_MMSBOMC] where U_PrdCode = '" & SqlText(Trim(mDBDa1004.GetValue("U_ItemCode", iRow))) & "' and  U_BOMCode = '" & SqlText(Trim(mDBDa1004.GetValue("U_BOM", iRow))) & "'  and U_CType <> 'A')" & vbCrLf & _
                                        "   select u_itemcode, u_qty, u_warehouse,isnull(u_bitemcode,'') u_bitemcode, isnull(u_bcardcode,'') u_bcardcode,  " & vbCrLf & _
                                        "   u_lossrate,u_LeadTime, isnull(u_imethod,'') u_imethod ,isnull(u_site,'') u_site, '', isnull(u_isint,'A') u_isint, isnull(U_OP,'') U_OP, isnull(U_OPName,'') U_OPName from [SJ_MMSbomc1] where isnull(U_BOMCode,'') <> 'U' and Lot = cast('" & FJType & SqlText(Trim(Trim(mDBDa1004.GetValue("U_PO", iRow)))) & "' as nvarchar(20)) + '*' +  cast('" & SqlText(Trim(Trim(mDBDa1004.GetValue("U_ORLN", iRow)))) & "' as nvarchar(20))  and  U_Father = '" & SqlText(Trim(mDBDa1004.GetValue("U_ItemCode", iRow))) & "' " & vbCrLf & _
                                        "else  " & vbCrLf & _
                                        "   select t2.u_itemcode, t2.u_qty  , t2.u_warehouse,isnull(t2.u_bitemcode,'') u_bitemcode, isnull(t2.u_bcardcode,'') u_bcardcode, t2.u_lossrate,t2.u_LeadTime,isnull(t2.u_imethod,'') u_imethod,isnull(t2.u_site,'') u_site,'',isnull(u_isint,'A')  u_isint, isnull(t2.U_OP,'') U_OP, isnull(t2.U_OPName,'') U_OPName from " & vbCrLf & _
                                        "       [@SJ_MMSbomc] t1 left join [@SJ_MMSbomc1] t2 on t1.DocEntry = t2.DocEntry " & vbCrLf & _
                                        "        left join [@SJ_MMSbomc] t4 on t2.U_ItemCode = t4.U_PrdCode and t1.U_BOMCode = t4.U_BOMCode     " & vbCrLf & _
                                        "       where   isnull(t4.U_FType,'') <> 'X' and t1.u_prdcode = '" & SqlText(mDBDa1004.GetValue("U_ItemCode", iRow)) & "' and t1.U_BOMCode = '" & SqlText(Trim(mDBDa1004.GetValue("U_BOM", iRow))) & "' " & vbCrLf & _
                                        "   union all " & vbCrLf & _
                                        "   select u_itemcode, sum(u_qty), u_warehouse,isnull(u_bitemcode,''), isnull(u_bcardcode,''),  " & vbCrLf & _
                                        "       u_lossrate,u_LeadTime,u_imethod,isnull(u_site,'') u_site, '',isnull(u_isint,'A') u_isint, isnull(U_OP,'') U_OP, isnull(U_OPName,'') U_OPName from [SJ_MMSbomc1] where  isnull(U_BOMCode,'') <> 'U' and Lot = cast('" & FJType & SqlText(Trim(Trim(mDBDa1004.GetValue("U_PO", iRow)))) & "' as nvarchar(20)) + '*' +  cast('" & SqlText(Trim(Trim(mDBDa1004.GetValue("U_ORLN", iRow)))) & "' as nvarchar(20))  and  U_Father = '" & SqlText(Trim(mDBDa1004.GetValue("U_ItemCode", iRow))) & "'  " & vbCrLf & _
                                        " group by u_itemcode, u_warehouse,isnull(u_bitemcode,''), isnull(u_bcardcode,''),  " & vbCrLf & _
                                        "       u_lossrate,u_LeadTime,u_imethod,isnull(u_site,''),isnull(u_isint,'A') , isnull(U_OP,'') , isnull(U_OPName,'') "

                                Items = PublicFun.Get_DataRow(m_Str, Connection, "")
                                Dim XItem As String

                                ' intcounter is reused as the line index, so LineId and VisOrder
                                ' start at 1.
                                For intcounter = 0 To Items.Length - 1
                                    Dim Qty As Double

                                    ' A blank or null U_IsInt is stored as "A".
                                    If IIf(IsDBNull(Items(intcounter)("u_isint")) = True, "", Items(intcounter)("u_isint")) = "" Then
                                        XItem = "A"
                                    Else
                                        XItem = IIf(IsDBNull(Items(intcounter)("u_isint")) = True, "", Items(intcounter)("u_isint"))
                                    End If

                                    ' With MMS_INIT.WasteRate on, the loss rate is applied here
                                    ' instead of after creation. Example: base 2, order 50 and
                                    ' loss 4 give 2 × 50 × 104 / 100 = 104; without it the result
                                    ' is 100.
                                    If MMS_INIT.WasteRate = True Then
                                        Qty = Items(intcounter)("u_qty") * Qty1 * (Items(intcounter)("u_lossrate") + 100) / 100
                                    Else
                                        Qty = Items(intcounter)("u_qty") * Qty1
                                    End If


                                    ' An existing order keeps U_OWORNO as its DocEntry, while a
                                    ' new one uses iFJEntry. Both take U_Warehouse from the row's
                                    ' own item and the name and unit from the component.
                                    If sLType = "UpDate" Then
                                        RSMatSql = RSMatSql & "	INSERT INTO [@SJ_MMSWOR1]([DocEntry],[LineId],[VisOrder],[Object]   " & vbCrLf & _
                                                "	,[U_ItemCode],U_BaseQty,U_PlannedQty,U_BItemCode,  " & vbCrLf & _
                                                "	U_BCardCode,U_LossRate,U_LeadTime,U_Site,  " & vbCrLf & _
                                                "	U_XItem,U_IsInt,U_OP,U_OPName,  " & vbCrLf & _
                                                "	U_IssueType,U_ItemName,U_Warehouse,   " & vbCrLf & _
                                                "   U_InvntryUom)   " & vbCrLf & _
                                                " values('" & SqlText(Trim(mDBDa1004.GetValue("U_OWORNO", iRow))) & "'," & intcounter + 1 & "," & intcounter + 1 & ",'SJ_BOMC',   " & vbCrLf & _
                                                " '" & SqlText(Items(intcounter)("u_itemcode")) & "', " & Items(intcounter)("u_qty") & "," & Qty & ", '" & SqlText(Items(intcounter)("u_bitemcode")) & "',   " & vbCrLf & _
                                                " '" & SqlText(Items(intcounter)("u_bcardcode")) & "', " & Items(intcounter)("u_lossrate") & ", " & Items(intcounter)("u_LeadTime") & ", '" & SqlText(Items(intcounter)("U_Site")) & "',  " & vbCrLf & _
                                                " '', '" & SqlText(XItem) & "', '" & SqlText(Items(intcounter)("U_OP")) & "', '" & SqlText(Items(intcounter)("U_OPName")) & "', " & vbCrLf & _
                                                " '" & SqlText(Trim(Items(intcounter)("u_imethod"))) & "','" & SqlText(PublicFun.Get_ItemName(Trim(Items(intcounter)("u_itemcode")), Connection)) & "', '" & SqlText(PublicFun.Get_ItemDefWhsCode(Trim(mDBDa1004.GetValue("U_ItemCode", iRow)), Connection)) & "',  " & vbCrLf & _
                                                " '" & SqlText(PublicFun.Get_ItemUnit(Trim(Items(intcounter)("u_itemcode")), Connection)) & "')  "
                                    ElseIf sLType = "Add" Then
                                        RSMatSql = RSMatSql & "	INSERT INTO [@SJ_MMSWOR1]([DocEntry],[LineId],[VisOrder],[Object]   " & vbCrLf & _
                                                "	,[U_ItemCode],U_BaseQty,U_PlannedQty,U_BItemCode,  " & vbCrLf & _
                                                "	U_BCardCode,U_LossRate,U_LeadTime,U_Site,  " & vbCrLf & _
                                                "	U_XItem,U_IsInt,U_OP,U_OPName,  " & vbCrLf & _
                                                "	U_IssueType,U_ItemName,U_Warehouse,   " & vbCrLf & _
                                                "   U_InvntryUom)   " & vbCrLf & _
                                                " values(" & iFJEntry & "," & intcounter + 1 & "," & intcounter + 1 & ",'SJ_BOMC',   " & vbCrLf & _
                                                " '" & SqlText(Items(intcounter)("u_itemcode")) & "', " & Items(intcounter)("u_qty") & "," & Qty & ", '" & SqlText(Items(intcounter)("u_bitemcode")) & "',   " & vbCrLf & _
                                                " '" & SqlText(Items(intcounter)("u_bcardcode")) & "', " & Items(intcounter)("u_lossrate") & ", " & Items(intcounter)("u_LeadTime") & ", '" & SqlText(Items(intcounter)("U_Site")) & "',  " & vbCrLf & _
                                                " '', '" & SqlText(XItem) & "', '" & SqlText(Items(intcounter)("U_OP")) & "', '" & SqlText(Items(intcounter)("U_OPName")) & "', " & vbCrLf & _
                                                " '" & SqlText(Trim(Items(intcounter)("u_imethod"))) & "','" & SqlText(PublicFun.Get_ItemName(Trim(Items(intcounter)("u_itemcode")), Connection)) & "', '" & SqlText(PublicFun.Get_ItemDefWhsCode(Trim(mDBDa1004.GetValue("U_ItemCode", iRow)), Connection)) & "',  " & vbCrLf & _
                                                " '" & SqlText(PublicFun.Get_ItemUnit(Trim(Items(intcounter)("u_itemcode")), Connection)) & "')  "
                                    End If

                                Next

                                ' The header and all lines for this row are sent in one call. A
                                ' failure shows the error and leaves; earlier rows keep their
                                ' orders and the document stays unsettled.
                                Try
                                    PublicFun.RecordSet(RSMatSql, Connection, "")
                                Catch oe As Exception
                                    SboApplication.MessageBox("销售订单 " & Trim(mDBDa1004.GetValue("U_PO", iRow)) & ", 行 " & Trim(mDBDa1004.GetValue("U_ORLN", iRow)) & ", 产品 " & Trim(mDBDa1004.GetValue("U_ItemCode", iRow)) & ", 错误:" & oe.ToString, 1, "确定", "", "")
                                    Exit Sub

                                End Try
                                Dim seroutkey As String
                                seroutkey = ""
                                mDBDa1004.SetValue("U_User", iRow, PublicFun.Get_UserName(SboApplication.Company.UserName, Connection))
                                m_Str = "  select CONVERT(varchar(12),getdate(),112) "
                                RecordSet = PublicFun.RecordSet(m_Str, Connection, "")
                                ' The creation date comes from the database server's clock in
                                ' yyyymmdd.
                                mDBDa1004.SetValue("U_CreDate", iRow, RecordSet(0)(0))
                                ' seroutkey is empty, so the ledger rows of this plan line and
                                ' item get a blank order number. The update after the loop fills
                                ' them in through the BOM.
                                m_Str = " update SJ_MMSPOQTY2 set OWORNO = '" & SqlText(seroutkey) & "' where isnull(MPSDOC,'') = '" & SqlText(Trim(mDBDa1004.GetValue("U_MPSNO", iRow))) & "' " & vbCrLf & _
                                    " and  isnull(MPSLIN,'') = '" & SqlText(Trim(mDBDa1004.GetValue("U_MPSLN", iRow))) & "' and ItemCode = '" & SqlText(Trim(mDBDa1004.GetValue("U_ItemCode", iRow))) & "' "
                                RecordSet = PublicFun.RecordSet(m_Str, Connection, "")
                                ' Outsourced rows ("O") get purchase orders from the @SJ_MMSOUT
                                ' records for the same item, parent and plan line, one for each
                                ' parent-item and supplier pair.
                                If Trim(mDBDa1004.GetValue("U_ReType", iRow)) = "O" Then
                                    m_Str = " select t1.U_FItemCode, t2.U_CardCode, sum(t2.U_Qty) from [@SJ_MMSOUT] t1 left join [@SJ_MMSOUT1] t2 on t1.DocEntry = t2.DocEntry where t1.U_ItemCode = '" & SqlText(Trim(mDBDa1004.GetValue("U_ItemCode", iRow))) & "' " & _
                                            "and t1.U_Father = '" & SqlText(Trim(mDBDa1004.GetValue("U_FItemCode", iRow))) & "'  and t1.U_Doc = '" & SqlText(Trim(mDBDa1004.GetValue("U_MPSNO", iRow))) & "' " & _
                                            "and t1.U_LineID = '" & SqlText(Trim(mDBDa1004.GetValue("U_MPSLN", iRow))) & " ' group by  t1.U_FItemCode, t2.U_CardCode "
                                    RecordSet = PublicFun.RecordSet(m_Str, Connection, "")
                                    If RecordSet.Length > 0 Then
                                        Dim iPO As Integer

                                        For iPO = 0 To RecordSet.Length - 1
                                            Dim PO_DatEntry As SAPbobsCOM.Documents
                                            ' Each purchase order has a single line for the parent
                                            ' item, dated now, for the summed quantity.
                                            PO_DatEntry = SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oPurchaseOrders)

                                            PO_DatEntry.CardCode = RecordSet(iPO)(1)
                                            PO_DatEntry.DocDate = Now()
                                            PO_DatEntry.Lines.ItemCode = RecordSet(iPO)(0)
                                            PO_DatEntry.Lines.Quantity = RecordSet(iPO)(2)
                                            ' The U_OUTLot key is
                                            ' "MPSNO*MPSLN*FItemCode*ItemCode", for example
                                            ' "12*3*P1*C1". It is the same key the POR1 update
                                            ' after the loop matches on.
                                            PO_DatEntry.Lines.UserFields.Fields.Item("U_OUTLot").Value = Trim(mDBDa1004.GetValue("U_MPSNO", iRow)) & "*" & Trim(mDBDa1004.GetValue("U_MPSLN", iRow)) & "*" & Trim(mDBDa1004.GetValue("U_FItemCode", iRow)) & "*" & Trim(mDBDa1004.GetValue("U_ItemCode", iRow))
                                            PO_DatEntry.Lines.UserFields.Fields.Item("U_FreeWhs").Value = "N"
                                            ' A failed purchase order only shows a message; the
                                            ' production order stays, and the next supplier is
                                            ' tried.
                                            If PO_DatEntry.Add <> 0 Then
                                                Dim iErr As Integer
                                                Dim msg As String
                                                msg = ""
                                                SboCompany.GetLastError(iErr, msg)
                                                SboApplication.MessageBox("销售订单 " & Trim(mDBDa1004.GetValue("U_PO", iRow)) & ", 行 " & Trim(mDBDa1004.GetValue("U_ORLN", iRow)) & ", 产品 " & Trim(mDBDa1004.GetValue("U_ItemCode", iRow)) & ", 采购订单错误:" & msg.ToString, 1, "确定", "", "")
                                            End If

                                        Next

                                    End If
                                End If
                            End If

                        ElseIf Trim(mDBDa1004.GetValue("U_DocType", iRow)) = "C" And Trim(mDBDa1004.GetValue("U_OWORNO", iRow)) <> "" Then
                            ' Cancel rows are queued as status "C" updates on the custom order.
                            sString = sString & " update [@SJ_MMSOWOR] set U_Status = 'C' where DocEntry = '" & SqlText(Trim(mDBDa1004.GetValue("U_OWORNO", iRow))) & "'"
                        End If

                        iRow = iRow + 1
                        intcounter = intcounter + 1
                    Loop
                    ' The queued statements in sString run only after every row has been handled.
                    If bMatch = True Then
                        If sQuery3 <> "" Then
                            RecordSet = PublicFun.RecordSet(sQuery3, Connection, "")
                        End If
                        If sString <> "" Then
                            RecordSet = PublicFun.RecordSet(sString, Connection, "")
                        End If


                        ' Reloads Mat2 with the new order numbers, then sets the header status to
                        ' "Y".
                        mMat3.LoadFromDataSource()
                        PublicFun.Set_StatusBarMessage(SboApplication, SBOLanguage, "正在创建结束!", "", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        mDBDa1004 = mForm.DataSources.DBDataSources.Item("@SJ_MMS100H")
                        mDBDa1004.SetValue("U_Status", 0, "Y")

                        ' Update mode plus a click on the first item saves the rows and the "Y"
                        ' status.
                        mForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                        mForm.Items.Item(1).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                        ' The same two linking updates as in standard mode, for ledger rows and
                        ' outsourced purchase order lines.
                        m_Str = " update SJ_MMSPOQTY2 set OWORNO = T2.U_OWORNO   " & vbCrLf & _
                                " FROM SJ_MMSPOQTY2 T1 RIGHT join   " & vbCrLf & _
                                " (select A.U_OWORNO,B.U_ItemCode,B.U_MPSNO,B.U_MPSLN  from  " & vbCrLf & _
                                "(select U_OWORNO,U_ItemCode,U_MPSNO,U_MPSLN,U_BOM  from [@SJ_MMS100T] where DocEntry = '" & SqlText(mForm.Items.Item("DocNum").Specific.string) & "') A  " & vbCrLf & _
                                " RIGHT join  " & vbCrLf & _
                                " (select T2.U_OWORNO,T2.U_ItemCode,T2.U_BOM ,T2.U_MPSNO,T2.U_MPSLN ,  " & vbCrLf & _
                                " (select DISTINCT TOP 1 A.U_PrdCode  from [@SJ_MMSBOMC] A left join [@SJ_MMSBOMC1] B  " & vbCrLf & _
                                " 	on A.DocEntry = B.DocEntry where A.U_BOMCode = T2.U_BOM and B.U_ItemCode = T2.U_ItemCode and A.U_PrdCode in (select U_ItemCode  from [@SJ_MMS100T] where DocEntry = '" & SqlText(mForm.Items.Item("DocNum").Specific.string) & "' and T1.MPSDoc = U_MPSNO  and T1.MPSLin = U_MPSLN) ) U_ItemCode2  " & vbCrLf & _
                                " from  SJ_MMSPOQTY2 T1 left join   " & vbCrLf & _
                                "  (select U_OWORNO,U_ItemCode,U_MPSNO,U_MPSLN,U_BOM  from [@SJ_MMS100T] where DocEntry = '" & SqlText(mForm.Items.Item("DocNum").Specific.string) & "') T2  " & vbCrLf & _
                                "  on T1.MPSDoc = T2.U_MPSNO  and T1.MPSLin = T2.U_MPSLN and T1.ItemCode = T2.U_ItemCode   " & vbCrLf & _
                                "  ) B  " & vbCrLf & _
                                "  on A.U_ItemCode = B.U_ItemCode2 and A.U_MPSNO = B.U_MPSNO  AND A.U_MPSLN = B.U_MPSLN  AND A.U_BOM = B.U_BOM where isnull(A.U_OWORNO,'') <> ''  ) T2  " & vbCrLf & _
                                "  ON T1.ItemCode = T2.U_ItemCode and T1.MPSDoc = T2.U_MPSNO  and T1.MPSLin = T2.U_MPSLN   " & vbCrLf & _
                                "  Update POR1 set U_OWORNO = A.U_OWORNO  , U_NumAtCard  = A.U_PO  " & vbCrLf & _
                                " from POR1 left join  " & vbCrLf & _
                                " (select U_OWORNO ,U_PO, LTRIM(RTRIM(U_MPSNO)) + '*' + LTRIM(RTRIM(U_MPSLN)) + '*' +  " & vbCrLf & _
                                " LTRIM(RTRIM(U_FItemCode)) + '*' + LTRIM(RTRIM(U_ItemCode)) OUTLot  " & vbCrLf & _
                                " from [@SJ_MMS100T] where DocEntry =  '" & SqlText(mForm.Items.Item("DocNum").Specific.string) & "' and U_ReType = 'O') A " & vbCrLf & _
                                " ON isnull(POR1.U_OUTLot,'') = A.OUTLot where isnull(POR1.U_OUTLot,'') <> '' "
                        RecordSet = PublicFun.RecordSet(m_Str, Connection, "")

                        ' Moves the ledger on exactly as in standard mode.
                        m_Str = " delete SJ_MMSPOQTY where isnull(lot,'') = 'N' " & vbCrLf & _
                                    " insert into  SJ_MMSPOQTY (PONO,ItemCode,WhsCode,QTY,OWORNO,MPSDOC,MPSLIN)  select PONO,ItemCode,WhsCode,QTY,OWORNO,MPSDOC,MPSLIN from SJ_MMSPOQTY2 " & vbCrLf & _
                                    " delete SJ_MMSPOQTY2 "
                        RecordSet = PublicFun.RecordSet(m_Str, Connection, "")

                        ' Sets NNM1.NextNumber for the default series and ONNM.AutoKey of SJ_OWOR
                        ' to the highest DocNum plus 1, so that numbering through the UI continues
                        ' after the numbers inserted directly.
                        m_Str = "declare @DocEntry as int  " & vbCrLf & _
                                "declare @DocNum as int  " & vbCrLf & _
                                "select @DocEntry = isnull(max(DocEntry),1) + 1 from  [@SJ_MMSOWOR] " & vbCrLf & _
                                "select @DocNum = max(DocNum) + 1 from  [@SJ_MMSOWOR] " & vbCrLf & _
                                " update nnm1 set nextnumber =  @DocNum  where objectcode = 'SJ_OWOR' and Series in (select DfltSeries from ONNM where ObjectCode = 'SJ_OWOR')   update onnm set autokey = @DocNum  where objectcode = 'SJ_OWOR' "
                        PublicFun.RecordSet(m_Str, Connection, "")

                    Else
                        PublicFun.Set_StatusBarMessage(SboApplication, SBOLanguage, "系统无数据可创建!", "", SAPbouiCOM.BoMessageTime.bmt_Medium, False)
                    End If

                Catch ex As Exception
                    ' Any exception shows its full text; the rollback acts only if a DI
                    ' transaction is open.
                    PublicFun.Set_StatusBarMessage(SboApplication, SBOLanguage, ex.ToString, "", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                    If SboCompany IsNot Nothing AndAlso SboCompany.InTransaction Then SboCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                    If SboCompany IsNot Nothing AndAlso SboCompany.Connected = True Then SboCompany.Disconnect()
                    SboCompany = Nothing
                    System.GC.Collect()
                End Try
            ElseIf pVal.ItemUID = "TStatus" Then
                Try
                    Dim mMat1 As SAPbouiCOM.Matrix
                    Dim m_Str As String
                    Dim mDBDa100T As DBDataSource
                    Dim sWhere As String

                    mForm.Freeze(True)
                    mMat1 = mForm.Items.Item("Mat1").Specific
                    mDBDa100T = mForm.DataSources.DBDataSources.Item("@SJ_MMS100T")
                    mMat1.FlushToDataSource()
                    ' Builds a quoted IN list from U_OWORNO of every row, blanks included; rows 5
                    ' and 7 give ('5','7','').
                    sWhere = "("
                    For k = 0 To mDBDa100T.Size - 1
                        sWhere = sWhere & "'" & SqlText(Trim(mDBDa100T.GetValue("U_OWORNO", k))) & "',"
                    Next
                    ' The closing '' keeps the list valid when there are no rows: ('') instead of
                    ' ().
                    sWhere = sWhere & "'')"
                    m_Str = "update [@SJ_MMSOWOR] set U_Status='R' where DocEntry in " & sWhere
                    PublicFun.RecordSet(m_Str, Connection, "")
                Catch ex As Exception
                    ' On error the method leaves; Finally still unfreezes the form, and no success
                    ' message is shown.
                    PublicFun.Set_StatusBarMessage(SboApplication, SBOLanguage, ex.ToString, "", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                    Exit Sub
                Finally
                    mForm.Freeze(False)
                End Try


                PublicFun.Set_StatusBarMessage(SboApplication, SBOLanguage, "操作成功!", "", SAPbouiCOM.BoMessageTime.bmt_Short, False)
            ElseIf pVal.ItemUID = "F1" Then
                ' Pane switches are done under freeze so the tab change draws once.
                mForm.Freeze(True)
                mForm.PaneLevel = 1
                mForm.Freeze(False)
            ElseIf pVal.ItemUID = "F4" Then
                mForm.Freeze(True)
                mForm.PaneLevel = 4
                mForm.Freeze(False)
            ElseIf pVal.ItemUID = "F2" Then
                ' Pane 2 needs a saved document, so Add mode only gets a message.
                If mForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                    PublicFun.Set_StatusBarMessage(SboApplication, SBOLanguage, "请在确定模式下操作!", "", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                    Exit Sub
                Else
                    mForm.Freeze(True)
                    mForm.PaneLevel = 2
                    ' With MMS_INIT.IsGoodsIssue on, the App button is hidden on this pane.
                    If MMS_INIT.IsGoodsIssue = True Then
                        mForm.Items.Item("App").Visible = False
                    End If
                    mForm.Freeze(False)
                End If
            End If
        ElseIf pVal.BeforeAction = True Then
            ' Before the save in Update mode, Mat2 rows are tidied through the helper keyed on
            ' U_ItemCode.
            If pVal.ItemUID = "1" And mForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE Then
                PublicFun.Menu_Del_MatErrRow("Mat2", "@SJ_MMS100T", mForm, "U_ItemCode", "", "", "")
                Dim oMat2 As SAPbouiCOM.Matrix
                oMat2 = mForm.Items.Item("Mat2").Specific
                ' If no row is left, one empty row is appended, so Mat2 never reaches the save
                ' with zero rows.
                If oMat2.RowCount = 0 Then
                    oMat2.AddRow(1, -1)
                End If
            ElseIf pVal.ItemUID = "1" And mForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                ' Before the add, the helper is run on Mat1 keyed on U_MPSNO and on Mat2 keyed on
                ' U_ItemCode.
                PublicFun.Menu_Del_MatErrRow("Mat1", "@SJ_MMS100L", mForm, "U_MPSNO", "", "", "")
                PublicFun.Menu_Del_MatErrRow("Mat2", "@SJ_MMS100T", mForm, "U_ItemCode", "", "", "")

                Dim mMat1 As SAPbouiCOM.Matrix
                Dim mDBDa100L As DBDataSource

                Try
                    mForm.Freeze(True)
                    mMat1 = mForm.Items.Item("Mat1").Specific
                    ' An add with no visible lines is cancelled through BubbleEvent; Exit Sub
                    ' inside Try still runs Finally and unfreezes.
                    If mMat1.VisualRowCount = 0 Then
                        PublicFun.Set_StatusBarMessage(SboApplication, SBOLanguage, "不允许添加空数据!", "", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        BubbleEvent = False
                        Exit Sub
                    Else
                        mDBDa100L = mForm.DataSources.DBDataSources.Item("@SJ_MMS100L")
                        mMat1.FlushToDataSource()
                        ' The shared field sUpdateStr is reset and filled with the "Y" flag
                        ' updates for the source plan lines; this method never runs it. Unlike
                        ' Cancel, only U_MNO "M" and "S" lines get a statement.
                        sUpdateStr = ""
                        For k = 0 To mDBDa100L.Size - 1
                            If Trim(mDBDa100L.GetValue("U_MNO", k)) = "M" Then
                                sUpdateStr = sUpdateStr & "update [@SJ_MMS200L] set U_SJ_Lot='Y' where DocEntry='" & SqlText(Trim(mDBDa100L.GetValue("U_MPSNO", k))) & "' and LineId='" & SqlText(Trim(mDBDa100L.GetValue("U_MPSLN", k))) & "'" & vbNewLine
                            ElseIf Trim(mDBDa100L.GetValue("U_MNO", k)) = "S" Then
                                sUpdateStr = sUpdateStr & "update [@SJ_MMS300L] set U_SJ_Lot='Y' where DocEntry='" & SqlText(Trim(mDBDa100L.GetValue("U_MPSNO", k))) & "' and LineId='" & SqlText(Trim(mDBDa100L.GetValue("U_MPSLN", k))) & "'" & vbNewLine
                            End If
                        Next
                    End If
                Catch
                Finally
                    ' Runs on every path; the empty Catch swallows any error, so the add itself is
                    ' not blocked by one.
                    mForm.Freeze(False)
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Turns a value into text for a single-quoted SQL literal. Nothing and DBNull give an empty
    ''' string, and every single quote is doubled, so ab'c becomes ab''c.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As Object) As String
        If value Is Nothing OrElse IsDBNull(value) Then Return ""
        Return CStr(value).Replace("'", "''")
    End Function
#End Region

End Class
End Namespace
